' Stand-in for the LASzip command-line packer (LasZipCli.exe), written from the plug-in's calls
' (LidarWriter.SaveAs and LidarConverter.ProcessFile): it takes exactly their two forms,
'   -i "<text file>" -o "<out file>" -iparse <letters>   (rows of comma-separated values, one
'       column per letter: x y z coordinates, i intensity, c class, R G B colour)
'   -i "<las file>" -compatible -o "<out file>"          (a LAS file's points copied over)
' and writes the points through the LASzip.Net stand-in as plain LAS (compression is not available
' here, whatever the output's extension). Exit code 0 on success, 1 with a message on stderr.
Imports System.Globalization
Imports System.IO

Module LasZipCli

    Function Main(ByVal ArgArr() As String) As Integer
        Dim InpFil As String = Nothing, OutFil As String = Nothing, ColStr As String = Nothing, IsCmp As Boolean
        Dim ArgInd As Integer = 0
        Try
            While ArgInd < ArgArr.Length
                Select Case ArgArr(ArgInd)
                    Case "-i" : ArgInd += 1 : InpFil = ArgArr(ArgInd)
                    Case "-o" : ArgInd += 1 : OutFil = ArgArr(ArgInd)
                    Case "-iparse" : ArgInd += 1 : ColStr = ArgArr(ArgInd)
                    Case "-compatible" : IsCmp = True
                    Case Else : Throw New ArgumentException("unknown argument " & ArgArr(ArgInd))
                End Select
                ArgInd += 1
            End While
            If InpFil Is Nothing OrElse OutFil Is Nothing OrElse (ColStr Is Nothing) = Not IsCmp Then Throw New ArgumentException("usage: -i <in> -o <out> -iparse <xyzicRGB> | -i <in> -compatible -o <out>")
            If IsCmp Then CopyLas(InpFil, OutFil) Else PackTxt(InpFil, OutFil, ColStr)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("LasZipCli: " & ex.Message)
            Return 1
        End Try
    End Function

    ' Text rows to LAS: the header takes the count and extents, so the rows are read first.
    Private Sub PackTxt(ByVal TxtFil As String, ByVal LasFil As String, ByVal ColStr As String)
        For Each ColLet In ColStr
            If Not "xyzicRGB".Contains(ColLet) Then Throw New ArgumentException("unknown -iparse letter " & ColLet)
        Next
        Dim RowLst As New List(Of Double())
        For Each TxtLin In File.ReadLines(TxtFil)
            If TxtLin.Trim.Length = 0 Then Continue For
            Dim ValArr = TxtLin.Split(","c)
            If ValArr.Length < ColStr.Length Then Throw New InvalidDataException("row has fewer values than -iparse letters: " & TxtLin)
            RowLst.Add(ValArr.Take(ColStr.Length).Select(Function(v) Double.Parse(v.Trim, CultureInfo.InvariantCulture)).ToArray)
        Next
        Dim ColIdx = Function(ColLet As Char) ColStr.IndexOf(ColLet)
        Dim LasWrt As New LASzip.Net.laszip()
        With LasWrt.header
            .number_of_point_records = CUInt(RowLst.Count)
            If RowLst.Count > 0 Then
                .min_x = RowLst.Min(Function(r) r(ColIdx("x"c))) : .max_x = RowLst.Max(Function(r) r(ColIdx("x"c)))
                .min_y = RowLst.Min(Function(r) r(ColIdx("y"c))) : .max_y = RowLst.Max(Function(r) r(ColIdx("y"c)))
                .min_z = RowLst.Min(Function(r) r(ColIdx("z"c))) : .max_z = RowLst.Max(Function(r) r(ColIdx("z"c)))
                ' Offsets at the whole thousand below the extents keep the scaled integers small.
                .x_offset = Math.Floor(.min_x / 1000) * 1000 : .y_offset = Math.Floor(.min_y / 1000) * 1000 : .z_offset = Math.Floor(.min_z / 1000) * 1000
                ' The finest power of ten at which the rows above the offsets still fit the stored integers keeps the coordinates given.
                Dim ScaFor = Function(SpnVal As Double) Math.Pow(10, Math.Ceiling(Math.Log10(Math.Max(SpnVal, 1) / Integer.MaxValue)))
                .x_scale_factor = ScaFor(.max_x - .x_offset) : .y_scale_factor = ScaFor(.max_y - .y_offset) : .z_scale_factor = ScaFor(.max_z - .z_offset)
            End If
        End With
        If LasWrt.open_writer(LasFil, True) <> 0 Then Throw New IOException("cannot write " & LasFil)
        For Each RowArr In RowLst
            LasWrt.set_coordinates({RowArr(ColIdx("x"c)), RowArr(ColIdx("y"c)), RowArr(ColIdx("z"c))})
            With LasWrt.point
                If ColIdx("i"c) >= 0 Then .intensity = CUShort(RowArr(ColIdx("i"c)))
                If ColIdx("c"c) >= 0 Then .classification = CByte(RowArr(ColIdx("c"c)))
                ' Colour values are stored as given (the plug-in writes 0..255 and reads either range).
                If ColIdx("R"c) >= 0 Then .rgb(0) = CUShort(RowArr(ColIdx("R"c)))
                If ColIdx("G"c) >= 0 Then .rgb(1) = CUShort(RowArr(ColIdx("G"c)))
                If ColIdx("B"c) >= 0 Then .rgb(2) = CUShort(RowArr(ColIdx("B"c)))
            End With
            LasWrt.write_point()
        Next
        LasWrt.close_writer()
    End Sub

    ' LAS to LAS: the points are copied with their scale and offsets into a LAS 1.2 file.
    Private Sub CopyLas(ByVal SrcFil As String, ByVal TarFil As String)
        Dim LasRdr As New LASzip.Net.laszip()
        If LasRdr.open_reader(SrcFil, False) <> 0 Then Throw New IOException("cannot read " & SrcFil)
        Dim SrcHdr = LasRdr.header
        Dim LasWrt As New LASzip.Net.laszip()
        With LasWrt.header
            .number_of_point_records = CUInt(SrcHdr.extended_number_of_point_records)
            .x_scale_factor = SrcHdr.x_scale_factor : .y_scale_factor = SrcHdr.y_scale_factor : .z_scale_factor = SrcHdr.z_scale_factor
            .x_offset = SrcHdr.x_offset : .y_offset = SrcHdr.y_offset : .z_offset = SrcHdr.z_offset
            .min_x = SrcHdr.min_x : .max_x = SrcHdr.max_x : .min_y = SrcHdr.min_y : .max_y = SrcHdr.max_y : .min_z = SrcHdr.min_z : .max_z = SrcHdr.max_z
            .file_source_ID = SrcHdr.file_source_ID
        End With
        If LasWrt.open_writer(TarFil, True) <> 0 Then LasRdr.close_reader() : Throw New IOException("cannot write " & TarFil)
        For PntInd As ULong = 1 To SrcHdr.extended_number_of_point_records
            If LasRdr.read_point() <> 0 Then Exit For
            LasWrt.point = LasRdr.point
            LasWrt.write_point()
        Next
        LasWrt.close_writer()
        LasRdr.close_reader()
    End Sub

End Module
