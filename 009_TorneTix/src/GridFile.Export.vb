Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Teigha.Geometry

''' <summary>
''' The writing side of GridFile: each format is written the way Import reads it back.
''' </summary>
Partial Public Class GridFile

#Region "Item"
    ''' <summary>
    ''' The valid nodes taking every StpVal-th row and column, as Points(StpVal) gives them.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal StpVal As Integer) As List(Of Point3d)
        Get
            ' The indexer only forwards its argument, so grid(2) and grid.Points(2) give the same
            ' list.
            Return Points(StpVal)
        End Get
    End Property
#End Region

#Region "Export"
    ''' <summary>
    ''' Writes the grid in the format of the file extension, the formats of
    ''' GridSupport.GrdExportFilters. For .grd, FilOpt picks the format as GrdOutputOption
    ''' gives it: 1 Carlson SurvCADD, 2 Surfer ascii, 3 or any other Surfer binary. Returns
    ''' False with no node data or an unknown extension.
    ''' </summary>
    Public Function Export(ByVal FilNam As String, Optional ByVal FilOpt As Integer = 0) As Boolean
        ' RetVal stays False unless a Case below matches, so an extension outside the listed ones
        ' writes no file and returns False.
        Dim RetVal As Boolean = False
        ' With no node array or an empty dimension there is nothing to write. This return comes
        ' before the culture switch, so nothing needs restoring.
        If _ElvDat Is Nothing OrElse _NumRow < 1 OrElse _NumCol < 1 Then Return RetVal

        Dim SavCul As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' With en-US, every number turned to text below uses a period as the decimal separator,
        ' whatever the user's settings. That covers & concatenation, WriteLine(Double),
        ' ToString("R") and String.Format. The saved culture is put back just before the return,
        ' so no Case may return early.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        ' ELEVATION RANGE OF THE VALID NODES
        Dim MinElv As Double = Double.MaxValue, MaxElv As Double = Double.MinValue
        For Each ElvVal As Double In _ElvDat
            ' For Each over a two-dimensional array visits every node. Null nodes are skipped, so
            ' the range covers valid elevations only.
            If ElvVal <> _NulVal Then MinElv = Math.Min(MinElv, ElvVal) : MaxElv = Math.Max(MaxElv, ElvVal)
        Next ElvVal
        ' If every node is null, MinElv is still Double.MaxValue and MaxElv is Double.MinValue.
        ' Both are then set to 0, so each header gets a finite range.
        If MinElv > MaxElv Then MinElv = 0.0 : MaxElv = 0.0
        ' Nodes sit at whole cell steps from the minimum, so the last one lies (count - 1) cells
        ' away. Example: 5 columns of width 10 from 1000 end at 1040.
        Dim MaxEas As Double = _MinEas + _CelWid * (_NumCol - 1)
        Dim MaxNor As Double = _MinNor + _CelHgt * (_NumRow - 1)

        ' The extension is compared in upper case, so ".grd" and ".GRD" both match.
        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".MSG"
                Dim GrdHdr As New GridSupport.GridHeader
                GrdHdr.HdrStr = GridSupport.GrdIds
                GrdHdr.HdrVer = 1
                GrdHdr.DesStr = If(_DesStr, "")
                ' Val reads the leading numeric part of the project code, so a code with no
                ' leading digits is stored as 0.
                GrdHdr.PrjCod = CInt(Val(_PrjCod))
                GrdHdr.CreNam = If(_CreNam, "")
                GrdHdr.DatTim = _DatTim
                GrdHdr.EasMin = _MinEas : GrdHdr.NorMin = _MinNor
                GrdHdr.EasMax = MaxEas : GrdHdr.NorMax = MaxNor
                GrdHdr.ElvMin = MinElv : GrdHdr.ElvMax = MaxElv
                GrdHdr.NumRow = _NumRow : GrdHdr.NumCol = _NumCol
                GrdHdr.CelWid = _CelWid : GrdHdr.CelHgt = _CelHgt
                GrdHdr.Rotate = _RotAng : GrdHdr.NulVal = _NulVal

                ' FileOpen in Binary mode writes over an existing file without shortening it.
                ' Deleting first stops a longer old file from leaving stale bytes at the end.
                If File.Exists(FilNam) Then File.Delete(FilNam)
                Dim FilNum As Integer = FreeFile()
                FileOpen(FilNum, FilNam, OpenMode.Binary)
                ' The header structure is written first and the node array follows directly after
                ' it, row and column counts taken from the header.
                FilePut(FilNum, GrdHdr)
                FilePut(FilNum, _ElvDat)
                FileClose(FilNum)
                RetVal = True

            Case ".ASC", ".FLT"
                ' Header lines as the ESRI readers take them; rows run north to south.
                Dim HdrFil As String = If(Path.GetExtension(FilNam).ToUpper = ".ASC", FilNam, Path.ChangeExtension(FilNam, ".hdr"))
                Using HdrWtr As New StreamWriter(HdrFil, False, New UTF8Encoding(False))
                    HdrWtr.WriteLine("ncols " & _NumCol)
                    HdrWtr.WriteLine("nrows " & _NumRow)
                    HdrWtr.WriteLine("xllcorner " & _MinEas)
                    HdrWtr.WriteLine("yllcorner " & _MinNor)
                    HdrWtr.WriteLine("cellsize " & _CelWid)
                    HdrWtr.WriteLine("nodata_value " & _NulVal)

                    ' HdrFil equals FilNam only for .ASC, so the values are appended to the same
                    ' text file after the header.
                    If HdrFil = FilNam Then
                        ' Row 0 is the southern row, at the minimum northing, so rows are written
                        ' from the last to the first.
                        For RowInd As Integer = _NumRow - 1 To 0 Step -1
                            Dim RowStr As New StringBuilder
                            For ColInd As Integer = 0 To _NumCol - 1
                                If ColInd > 0 Then RowStr.Append(" ")
                                ' The "R" format gives text that parses back to the same Double.
                                RowStr.Append(_ElvDat(RowInd, ColInd).ToString("R"))
                            Next ColInd
                            HdrWtr.WriteLine(RowStr.ToString)
                        Next RowInd
                    Else
                        ' BinaryWriter always writes little-endian, which is the byte order named
                        ' here.
                        HdrWtr.WriteLine("byteorder LSBFIRST")
                    End If
                End Using

                If HdrFil <> FilNam Then
                    Using BinWtr As New BinaryWriter(File.Open(FilNam, FileMode.Create))
                        For RowInd As Integer = _NumRow - 1 To 0 Step -1
                            For ColInd As Integer = 0 To _NumCol - 1
                                ' Values are narrowed to 4-byte floats. A null node is written as
                                ' the null value itself, which matches the header's nodata_value.
                                BinWtr.Write(CSng(_ElvDat(RowInd, ColInd)))
                            Next ColInd
                        Next RowInd
                    End Using
                End If
                RetVal = True

            Case ".GRD"
                ' FilOpt defaults to 0, so a .grd export with no option is written as Surfer
                ' binary.
                Select Case FilOpt
                    Case 1
                        ' Carlson: limits, column and row intervals, then one value a line,
                        ' N for a null node.
                        Using GrdWtr As New StreamWriter(FilNam, False, New UTF8Encoding(False))
                            GrdWtr.WriteLine(_MinNor)
                            GrdWtr.WriteLine(_MinEas)
                            GrdWtr.WriteLine(MaxNor)
                            GrdWtr.WriteLine(MaxEas)
                            ' These are interval counts, not node counts: 5 columns give 4.
                            GrdWtr.WriteLine(_NumCol - 1)
                            GrdWtr.WriteLine(_NumRow - 1)
                            For RowInd As Integer = 0 To _NumRow - 1
                                For ColInd As Integer = 0 To _NumCol - 1
                                    GrdWtr.WriteLine(If(_ElvDat(RowInd, ColInd) = _NulVal, "N", _ElvDat(RowInd, ColInd).ToString("R")))
                                Next ColInd
                            Next RowInd
                        End Using
                    Case 2
                        ' Surfer ascii: a null node is written above the Z range, which the
                        ' reader turns back into null.
                        Dim BlkVal As Double = MaxElv + 1.0
                        Using GrdWtr As New StreamWriter(FilNam, False, New UTF8Encoding(False))
                            GrdWtr.WriteLine("DSAA")
                            GrdWtr.WriteLine(_NumCol & " " & _NumRow)
                            GrdWtr.WriteLine(_MinEas & " " & MaxEas)
                            GrdWtr.WriteLine(_MinNor & " " & MaxNor)
                            GrdWtr.WriteLine(MinElv & " " & MaxElv)
                            ' Surfer rows start at the lowest Y, so row 0 is written first, unlike
                            ' in the ESRI branch.
                            For RowInd As Integer = 0 To _NumRow - 1
                                Dim RowStr As New StringBuilder
                                For ColInd As Integer = 0 To _NumCol - 1
                                    If ColInd > 0 Then RowStr.Append(" ")
                                    RowStr.Append(If(_ElvDat(RowInd, ColInd) = _NulVal, BlkVal, _ElvDat(RowInd, ColInd)).ToString("R"))
                                Next ColInd
                                GrdWtr.WriteLine(RowStr.ToString)
                            Next RowInd
                        End Using
                    Case Else
                        Dim BlkVal As Single = CSng(MaxElv + 1.0)
                        ' The ASCII encoding makes the char array take one byte per character,
                        ' giving a 4-byte DSBB tag.
                        Using BinWtr As New BinaryWriter(File.Open(FilNam, FileMode.Create), Encoding.ASCII)
                            BinWtr.Write("DSBB".ToCharArray)
                            ' CShort throws an OverflowException for counts above 32767, so larger
                            ' grids cannot be written in this format.
                            BinWtr.Write(CShort(_NumCol))
                            BinWtr.Write(CShort(_NumRow))
                            ' Each extent is written as an 8-byte Double, X range then Y range
                            ' then Z range.
                            BinWtr.Write(_MinEas) : BinWtr.Write(MaxEas)
                            BinWtr.Write(_MinNor) : BinWtr.Write(MaxNor)
                            BinWtr.Write(MinElv) : BinWtr.Write(MaxElv)
                            For RowInd As Integer = 0 To _NumRow - 1
                                For ColInd As Integer = 0 To _NumCol - 1
                                    ' Both branches of If are Single, so every node takes exactly
                                    ' 4 bytes.
                                    BinWtr.Write(If(_ElvDat(RowInd, ColInd) = _NulVal, BlkVal, CSng(_ElvDat(RowInd, ColInd))))
                                Next ColInd
                            Next RowInd
                        End Using
                End Select
                RetVal = True

            Case ".GXF"
                Using GxfWtr As New StreamWriter(FilNam, False, New UTF8Encoding(False))
                    ' Each GXF keyword line is followed by a line holding its value.
                    GxfWtr.WriteLine("#TITLE") : GxfWtr.WriteLine(If(_DesStr, ""))
                    GxfWtr.WriteLine("#POINTS") : GxfWtr.WriteLine(_NumCol)
                    GxfWtr.WriteLine("#ROWS") : GxfWtr.WriteLine(_NumRow)
                    GxfWtr.WriteLine("#PTSEPARATION") : GxfWtr.WriteLine(_CelWid)
                    GxfWtr.WriteLine("#RWSEPARATION") : GxfWtr.WriteLine(_CelHgt)
                    GxfWtr.WriteLine("#XORIGIN") : GxfWtr.WriteLine(_MinEas)
                    GxfWtr.WriteLine("#YORIGIN") : GxfWtr.WriteLine(_MinNor)
                    GxfWtr.WriteLine("#ROTATION") : GxfWtr.WriteLine(_RotAng)
                    GxfWtr.WriteLine("#DUMMY") : GxfWtr.WriteLine(_NulVal)
                    GxfWtr.WriteLine("#ZMINIMUM") : GxfWtr.WriteLine(MinElv)
                    GxfWtr.WriteLine("#ZMAXIMUM") : GxfWtr.WriteLine(MaxElv)
                    GxfWtr.WriteLine("#GRID")
                    For RowInd As Integer = 0 To _NumRow - 1
                        Dim RowStr As New StringBuilder
                        For ColInd As Integer = 0 To _NumCol - 1
                            If ColInd > 0 Then RowStr.Append(" ")
                            ' Null nodes are written as their stored value. The #DUMMY entry above
                            ' tells a reader which value that is.
                            RowStr.Append(_ElvDat(RowInd, ColInd).ToString("R"))
                        Next ColInd
                        GxfWtr.WriteLine(RowStr.ToString)
                    Next RowInd
                End Using
                RetVal = True

            Case ".BT"
                ' VTP binary terrain 1.3: 256-byte header, float nodes column by column.
                Using BinWtr As New BinaryWriter(File.Open(FilNam, FileMode.Create), Encoding.ASCII)
                    BinWtr.Write("binterr1.3".ToCharArray)
                    ' The column and row counts are written as 4-byte Integers.
                    BinWtr.Write(_NumCol)
                    BinWtr.Write(_NumRow)
                    BinWtr.Write(CShort(4))
                    BinWtr.Write(CShort(1))
                    BinWtr.Write(CShort(1))
                    BinWtr.Write(CShort(1))
                    BinWtr.Write(CShort(0))
                    BinWtr.Write(_MinEas) : BinWtr.Write(MaxEas)
                    BinWtr.Write(_MinNor) : BinWtr.Write(MaxNor)
                    BinWtr.Write(CShort(0))
                    BinWtr.Write(1.0F)
                    ' The new array holds 256 - Position zero bytes. The header fields above take
                    ' 66 bytes, so 190 bytes of padding follow and the nodes start at offset 256.
                    BinWtr.Write(New Byte(255 - CInt(BinWtr.BaseStream.Position)) {})
                    ' Nodes go column by column, each column from row 0, the south, upward. A null
                    ' node becomes -32768.
                    For ColInd As Integer = 0 To _NumCol - 1
                        For RowInd As Integer = 0 To _NumRow - 1
                            BinWtr.Write(If(_ElvDat(RowInd, ColInd) = _NulVal, -32768.0F, CSng(_ElvDat(RowInd, ColInd))))
                        Next RowInd
                    Next ColInd
                End Using
                RetVal = True

            Case ".CSV"
                Using CsvWtr As New StreamWriter(FilNam, False, New UTF8Encoding(False))
                    For RowInd As Integer = 0 To _NumRow - 1
                        For ColInd As Integer = 0 To _NumCol - 1
                            If _ElvDat(RowInd, ColInd) <> _NulVal Then
                                ' Only valid nodes are written. Node (row 2, column 3) with
                                ' minimum 1000/2000 and 10-unit cells gives 1030,2040,z. The en-US
                                ' culture keeps decimal commas from clashing with the field
                                ' separator.
                                CsvWtr.WriteLine(String.Format("{0},{1},{2}", _MinEas + ColInd * _CelWid, _MinNor + RowInd * _CelHgt, _ElvDat(RowInd, ColInd)))
                            End If
                        Next ColInd
                    Next RowInd
                End Using
                RetVal = True

            Case ".DXF"
                ' One POINT entity per valid node in an entities-only DXF.
                Using DxfWtr As New StreamWriter(FilNam, False, New UTF8Encoding(False))
                    ' DXF is written as pairs of lines: a group code, then its value.
                    DxfWtr.WriteLine("  0") : DxfWtr.WriteLine("SECTION")
                    DxfWtr.WriteLine("  2") : DxfWtr.WriteLine("ENTITIES")
                    For RowInd As Integer = 0 To _NumRow - 1
                        For ColInd As Integer = 0 To _NumCol - 1
                            If _ElvDat(RowInd, ColInd) <> _NulVal Then
                                DxfWtr.WriteLine("  0") : DxfWtr.WriteLine("POINT")
                                DxfWtr.WriteLine("  8") : DxfWtr.WriteLine("0")
                                ' Group codes 10, 20 and 30 hold the point's X, Y and Z.
                                DxfWtr.WriteLine(" 10") : DxfWtr.WriteLine(_MinEas + ColInd * _CelWid)
                                DxfWtr.WriteLine(" 20") : DxfWtr.WriteLine(_MinNor + RowInd * _CelHgt)
                                DxfWtr.WriteLine(" 30") : DxfWtr.WriteLine(_ElvDat(RowInd, ColInd))
                            End If
                        Next ColInd
                    Next RowInd
                    DxfWtr.WriteLine("  0") : DxfWtr.WriteLine("ENDSEC")
                    DxfWtr.WriteLine("  0") : DxfWtr.WriteLine("EOF")
                End Using
                RetVal = True
        End Select

        ' The caller's culture is restored once, whichever Case ran.
        Threading.Thread.CurrentThread.CurrentCulture = SavCul

        ' True means only that a format matched. A write failure surfaces as an exception from the
        ' writer rather than as False.
        Return RetVal
    End Function
#End Region

End Class
