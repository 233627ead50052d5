Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' Image helpers.
''' </summary>
Public Module SupExtImage

#Region " Loading "
    ''' <summary>
    ''' Loads an image file into a new Bitmap through a stream, so the file is not held open (it
    ''' can be replaced or deleted while the bitmap is in use). The caller disposes the bitmap.
    ''' </summary>
    Public Function LoadByStream(FilNam As String) As Bitmap
        Using FilStr As New FileStream(FilNam, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using MemStr As New MemoryStream
                FilStr.CopyTo(MemStr)
                MemStr.Position = 0
                ' A Bitmap keeps reading its stream; the copy below owns its pixels, so the
                ' memory stream can close.
                Using StrImg As Image = Image.FromStream(MemStr)
                    Return New Bitmap(StrImg)
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "Formats"
    ''' <summary>The image format that a file's extension names (bmp, gif, jpg/jpeg, png, tif/tiff); PNG for any other.</summary>
    Public Function FormatByExt(ByVal FilNam As String) As Imaging.ImageFormat
        Select Case IO.Path.GetExtension(FilNam).ToLower
            Case ".bmp" : Return Imaging.ImageFormat.Bmp
            Case ".gif" : Return Imaging.ImageFormat.Gif
            Case ".jpg", ".jpeg" : Return Imaging.ImageFormat.Jpeg
            Case ".tif", ".tiff" : Return Imaging.ImageFormat.Tiff
            Case Else : Return Imaging.ImageFormat.Png
        End Select
    End Function
#End Region

#Region "Drawing Previews"
    ''' <summary>The preview image stored in a drawing file (R13 and later), scaled by SclFac; Nothing when it holds none.</summary>
    ''' <remarks>Header byte 13 holds the address of the preview section: a 16-byte sentinel, the section size,
    ''' the image count, then per image a code (1 header, 2 device-independent bitmap, 3 metafile, 6 PNG), start and size.</remarks>
    Public Function DwgBitmap(ByVal FilNam As String, ByVal SclFac As Single) As Bitmap
        Try
            Dim ImgBmp As Bitmap = Nothing
            Using DwgStr As New IO.FileStream(FilNam, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using DwgRed As New IO.BinaryReader(DwgStr)
                    DwgStr.Seek(13, IO.SeekOrigin.Begin)
                    Dim PvwAdr As Integer = DwgRed.ReadInt32
                    If PvwAdr <= 0 OrElse PvwAdr + 21 > DwgStr.Length Then Return Nothing
                    DwgStr.Seek(PvwAdr + 16 + 4, IO.SeekOrigin.Begin)
                    Dim ImgCnt As Integer = DwgRed.ReadByte
                    For ImgIdx As Integer = 1 To ImgCnt
                        Dim ImgCod As Byte = DwgRed.ReadByte
                        Dim ImgBeg As Integer = DwgRed.ReadInt32
                        Dim ImgLen As Integer = DwgRed.ReadInt32
                        If ImgLen <= 0 OrElse ImgBeg + ImgLen > DwgStr.Length Then Continue For
                        Dim NxtPos As Long = DwgStr.Position
                        DwgStr.Seek(ImgBeg, IO.SeekOrigin.Begin)
                        Dim ImgBuf As Byte() = DwgRed.ReadBytes(ImgLen)
                        DwgStr.Seek(NxtPos, IO.SeekOrigin.Begin)
                        If ImgCod = 6 Then
                            ImgBmp = New Bitmap(New IO.MemoryStream(ImgBuf))
                        ElseIf ImgCod = 2 Then
                            ' A DIB: put a 14-byte file header in front, pixels after the info header and palette.
                            Dim HdrLen As Integer = BitConverter.ToInt32(ImgBuf, 0)
                            Dim BitCnt As Integer = BitConverter.ToInt16(ImgBuf, 14)
                            Dim ClrUsd As Integer = BitConverter.ToInt32(ImgBuf, 32)
                            If ClrUsd = 0 AndAlso BitCnt <= 8 Then ClrUsd = 1 << BitCnt
                            Dim BmpStr As New IO.MemoryStream
                            Using BmpWrt As New IO.BinaryWriter(BmpStr, System.Text.Encoding.ASCII, True)
                                BmpWrt.Write(CUShort(&H4D42))
                                BmpWrt.Write(14 + ImgBuf.Length)
                                BmpWrt.Write(0)
                                BmpWrt.Write(14 + HdrLen + ClrUsd * 4)
                                BmpWrt.Write(ImgBuf)
                            End Using
                            BmpStr.Position = 0
                            ImgBmp = New Bitmap(BmpStr)
                        End If
                        If ImgBmp IsNot Nothing Then Exit For
                    Next
                End Using
            End Using
            If ImgBmp Is Nothing OrElse SclFac <= 0 OrElse SclFac = 1 Then Return ImgBmp
            Dim SclWid As Integer = Math.Max(1, CInt(ImgBmp.Width * SclFac)), SclHgt As Integer = Math.Max(1, CInt(ImgBmp.Height * SclFac))
            Return New Bitmap(ImgBmp, SclWid, SclHgt)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "Exif"
    ''' <summary>The GPS position and camera orientation a photo's EXIF tags hold; all zero when the file has none or can not be read.</summary>
    ''' <remarks>Tags: 1/2 latitude reference (N/S) and value, 3/4 longitude reference (E/W) and value,
    ''' 5/6 altitude reference (0 above, 1 below sea level) and value, 274 orientation.</remarks>
    Public Function GetGeoInfo(ByVal ImgFil As String) As ImageInfo
        Dim ImgInf As New ImageInfo
        Try
            ' From the file itself: Mono's GDI+ reads no EXIF tags from a stream.
            Using ImgWrk As Image = Image.FromFile(ImgFil)
                Dim RefLat As String = "N", RefLng As String = "E", RefAlt As Integer = 0
                For Each PrpItm As Imaging.PropertyItem In ImgWrk.PropertyItems
                    Select Case PrpItm.Id
                        Case 1 : RefLat = System.Text.Encoding.ASCII.GetString(PrpItm.Value).Trim(vbNullChar, " "c).ToUpper
                        Case 2 : ImgInf.LatVal = DmsDegrees(PrpItm)
                        Case 3 : RefLng = System.Text.Encoding.ASCII.GetString(PrpItm.Value).Trim(vbNullChar, " "c).ToUpper
                        Case 4 : ImgInf.LngVal = DmsDegrees(PrpItm)
                        Case 5 : If PrpItm.Value.Length > 0 Then RefAlt = PrpItm.Value(0)
                        Case 6 : ImgInf.AltVal = PrpItm.ToDouble(0)
                        Case 274 : ImgInf.CamOri = CInt(PrpItm.ToDouble(0))
                    End Select
                Next
                If RefLat = "S" Then ImgInf.LatVal = -ImgInf.LatVal
                If RefLng = "W" Then ImgInf.LngVal = -ImgInf.LngVal
                If RefAlt = 1 Then ImgInf.AltVal = -ImgInf.AltVal
            End Using
        Catch ex As Exception
            Return New ImageInfo
        End Try
        Return ImgInf
    End Function

    ''' <summary>Decimal degrees of a degrees, minutes, seconds tag (one to three rationals).</summary>
    Private Function DmsDegrees(ByVal PrpItm As Imaging.PropertyItem) As Double
        Dim DmsLst As List(Of Double) = PrpItm.ToDoubleList
        Dim DegVal As Double = 0.0
        For DmsIdx As Integer = 0 To Math.Min(DmsLst.Count, 3) - 1
            DegVal += DmsLst(DmsIdx) / 60 ^ DmsIdx
        Next
        Return DegVal
    End Function

    ''' <summary>The tag's value at a byte offset by its type: 3 short, 4 long, 5 rational, 9 signed long,
    ''' 10 signed rational, 11 float, 12 double; a rational with a zero denominator is 0.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDouble(ByVal PrpItm As Imaging.PropertyItem, ByVal BytOff As Integer) As Double
        Dim ValByt As Byte() = PrpItm.Value
        Select Case PrpItm.Type
            Case 3 : Return BitConverter.ToUInt16(ValByt, BytOff)
            Case 4 : Return BitConverter.ToUInt32(ValByt, BytOff)
            Case 5
                Dim DenVal As UInteger = BitConverter.ToUInt32(ValByt, BytOff + 4)
                Return If(DenVal = 0, 0.0, BitConverter.ToUInt32(ValByt, BytOff) / DenVal)
            Case 9 : Return BitConverter.ToInt32(ValByt, BytOff)
            Case 10
                Dim DenVal As Integer = BitConverter.ToInt32(ValByt, BytOff + 4)
                Return If(DenVal = 0, 0.0, BitConverter.ToInt32(ValByt, BytOff) / DenVal)
            Case 11 : Return BitConverter.ToSingle(ValByt, BytOff)
            Case 12 : Return BitConverter.ToDouble(ValByt, BytOff)
            Case Else : Return ValByt(BytOff)
        End Select
    End Function

    ''' <summary>Saves the image in the format its extension names; a JPEG at the quality given (0-100).</summary>
    Public Sub SaveAs(ByVal ImgWrk As Image, ByVal FilNam As String, ByVal ImgQlt As Long)
        Dim ImgFmt As Imaging.ImageFormat = FormatByExt(FilNam)
        ' Written through a stream, so the path is read as the file system reads it.
        Using FilStm As New IO.FileStream(FilNam, IO.FileMode.Create)
            If ImgFmt.Equals(Imaging.ImageFormat.Jpeg) Then
                Dim JpgEnc As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders.First(Function(EncInf) EncInf.FormatID = ImgFmt.Guid)
                Using EncPrm As New Imaging.EncoderParameters(1)
                    EncPrm.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, ImgQlt)
                    ImgWrk.Save(FilStm, JpgEnc, EncPrm)
                End Using
            Else
                ImgWrk.Save(FilStm, ImgFmt)
            End If
        End Using
    End Sub

    ''' <summary>Every value of the tag (see ToDouble for the types).</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDoubleList(ByVal PrpItm As Imaging.PropertyItem) As List(Of Double)
        Dim ValLen As Integer
        Select Case PrpItm.Type
            Case 3 : ValLen = 2
            Case 4, 9, 11 : ValLen = 4
            Case 5, 10, 12 : ValLen = 8
            Case Else : ValLen = 1
        End Select
        Dim ValLst As New List(Of Double)
        For BytOff As Integer = 0 To PrpItm.Value.Length - ValLen Step ValLen
            ValLst.Add(PrpItm.ToDouble(BytOff))
        Next
        Return ValLst
    End Function
#End Region

#Region "Encoding"
    ''' <summary>The image as PNG bytes in base64 text (for data URIs, e.g. img src='data:image/png;base64,...').</summary>
    <Extension>
    Public Function ToBase64(ByVal WrkImg As System.Drawing.Image) As String
        If WrkImg Is Nothing Then Return ""
        Using ImgStm As New System.IO.MemoryStream
            WrkImg.Save(ImgStm, System.Drawing.Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(ImgStm.ToArray)
        End Using
    End Function
#End Region

    ''' <summary>The property's value bytes read as 16-bit little-endian integers.</summary>
    <Extension>
    Public Function ToInt16List(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As List(Of Short)
        Dim RetLst As New List(Of Short)
        For BytIdx As Integer = 0 To PrpItm.Value.Length - 2 Step 2
            RetLst.Add(BitConverter.ToInt16(PrpItm.Value, BytIdx))
        Next
        Return RetLst
    End Function

End Module
