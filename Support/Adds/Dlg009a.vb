Imports Teigha.DatabaseServices
Imports Teigha.Geometry

' Support members the Dlg009a dialogs call.

Partial Public Class GenCurve

#Region "Constructors"
    ''' <summary>Solves the arc from its begin and end point and the bulge of the begin vertex.</summary>
    Public Sub New(ByVal ArcBeg As Point3d, ByVal ArcEnd As Point3d, ByVal BulVal As Double)
        Me.New("BC", BulVal, SupGenMath.Distance(ArcBeg, ArcEnd, False))
        BegPnt = ArcBeg
        EndPnt = ArcEnd
        SolvePoints()
    End Sub
#End Region

#Region "Radial azimuths"
    ''' <summary>Azimuth from the begin point to the centre (radial in).</summary>
    Public ReadOnly Property BegCen As Double
        Get
            Return SupGenMath.Azimuth(BegPnt, CenPnt)
        End Get
    End Property
    ''' <summary>Azimuth from the centre to the end point (radial out).</summary>
    Public ReadOnly Property CenEnd As Double
        Get
            Return SupGenMath.Azimuth(CenPnt, EndPnt)
        End Get
    End Property
#End Region

End Class

Partial Public Module SupExtStrings

#Region "Mid"
    ''' <summary>Overwrites Length characters of Str from the 1-based Start with NewTxt, as the Mid statement; a start outside Str changes nothing.</summary>
    Public Sub SetMiddle(ByRef Str As String, ByVal Start As Integer, ByVal Length As Integer, ByVal NewTxt As String)
        If Start < 1 OrElse Start > Len(Str) OrElse Length < 1 Then Exit Sub
        Mid(Str, Start, Length) = NewTxt
    End Sub
#End Region

End Module

Partial Public Module SupExtPolyline

#Region "Vertices"
    ''' <summary>Removes the vertices that lie in line (plan view) with their neighbours between two straight segments.</summary>
    ''' <remarks>An open polyline keeps its end vertices; a closed one wraps round.</remarks>
    Public Sub RemoveInline(ByVal WrkPln As Polyline)
        Dim VtxIdx As Integer = If(WrkPln.Closed, 0, 1)
        While WrkPln.NumberOfVertices > 2 AndAlso VtxIdx < WrkPln.NumberOfVertices - If(WrkPln.Closed, 0, 1)
            Dim VtxCnt As Integer = WrkPln.NumberOfVertices
            Dim BakIdx As Integer = (VtxIdx - 1 + VtxCnt) Mod VtxCnt
            Dim ForIdx As Integer = (VtxIdx + 1) Mod VtxCnt
            If WrkPln.GetBulgeAt(BakIdx) = 0 AndAlso WrkPln.GetBulgeAt(VtxIdx) = 0 Then
                Dim CurPnt As Point3d = WrkPln.GetPoint3dAt(VtxIdx)
                Dim FotPnt As Point3d = SupGenMath.PntPerpendicular(WrkPln.GetPoint3dAt(BakIdx), WrkPln.GetPoint3dAt(ForIdx), CurPnt)
                If SupGenMath.Distance(FotPnt, CurPnt, False) <= 0.000001 Then
                    WrkPln.RemoveVertexAt(VtxIdx)
                    Continue While
                End If
            End If
            VtxIdx += 1
        End While
    End Sub
#End Region

End Module

Partial Public Module SupExtBlockRec

#Region "Hatches"
    ''' <summary>Adds a hatch of the named pattern and scale over the outline of an object.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddHatch(ByVal BlkRec As BlockTableRecord, ByVal ObjOid As ObjectId, ByVal PatNam As String, ByVal PatSca As Double) As Hatch
        Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
        Dim BndPts As New Point2dCollection
        For Each BndPnt As Point3d In SupExtEntity.Points(ObjEnt, 0.0)
            BndPts.Add(New Point2d(BndPnt.X, BndPnt.Y))
        Next
        Dim NewHat As New Hatch()
        NewHat.SetDatabaseDefaults(BlkRec.Database)
        BlkRec.AppendEntity(NewHat)
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(NewHat, True)
        NewHat.SetHatchPattern(HatchPatternType.PreDefined, PatNam)
        If PatSca > 0 Then NewHat.PatternScale = PatSca
        NewHat.AppendLoop(HatchLoopTypes.Outermost, BndPts, New DoubleCollection(New Double(BndPts.Count - 1) {}))
        NewHat.EvaluateHatch(True)
        Return NewHat
    End Function

    ''' <summary>Adds a hatch of the named pattern, scale and angle (radians) over a closed outline of points.</summary>
    ''' <remarks>HatAsc marks it associative; HatDbl crosses the pattern (double hatch).</remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddHatch(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d), ByVal PatNam As String, ByVal PatSca As Double, ByVal PatRot As Double, ByVal HatAsc As Boolean, ByVal HatDbl As Boolean) As Hatch
        Dim BndPts As New Point2dCollection
        For Each BndPnt As Point3d In PntLst
            BndPts.Add(New Point2d(BndPnt.X, BndPnt.Y))
        Next
        Dim NewHat As New Hatch()
        NewHat.SetDatabaseDefaults(BlkRec.Database)
        BlkRec.AppendEntity(NewHat)
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(NewHat, True)
        NewHat.SetHatchPattern(HatchPatternType.PreDefined, PatNam)
        If PatSca > 0 Then NewHat.PatternScale = PatSca
        NewHat.PatternAngle = PatRot
        NewHat.PatternDouble = HatDbl
        NewHat.Associative = HatAsc
        NewHat.AppendLoop(HatchLoopTypes.Outermost, BndPts, New DoubleCollection(New Double(BndPts.Count - 1) {}))
        NewHat.EvaluateHatch(True)
        Return NewHat
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Draw Order"
    ''' <summary>Brings the model space objects to the front of the drawing order, over what was drawn under them.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ModelFloat(ByVal ActDbs As Database, ByVal OidLst As List(Of ObjectId))
        Using WrkTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            SupExtBlockRec.MoveToTop(ModelSpace(ActDbs, OpenMode.ForWrite), OidLst)
            WrkTrn.Commit()
        End Using
    End Sub
#End Region

End Module

Partial Public Module SupExtDataTable

#Region "Extended Data Fields"
    ''' <summary>The fields of the objects' extended data (AppNam), in the order first seen: "N" when every value of the field is a number, else "C"; length and decimals from the widest value.</summary>
    ''' <remarks>Needs an open transaction (the objects are read).</remarks>
    Public Function ExtendedFields(ByVal OidLst As List(Of ObjectId), Optional ByVal AppNam As String = "DSMW_XDATA") As List(Of DataField)
        Dim FldLst As New List(Of DataField)
        Dim FldDic As New Dictionary(Of String, DataField)(StringComparer.OrdinalIgnoreCase)
        For Each ObjOid As ObjectId In OidLst
            Dim XdtDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(ObjOid.GetObject(OpenMode.ForRead), AppNam)
            For Each XdtKvp As KeyValuePair(Of String, String) In XdtDic
                Dim WrkFld As DataField = Nothing
                If Not FldDic.TryGetValue(XdtKvp.Key, WrkFld) Then
                    WrkFld = New DataField With {.FldNam = XdtKvp.Key, .FldTyp = "N"}
                    FldDic.Add(XdtKvp.Key, WrkFld)
                    FldLst.Add(WrkFld)
                End If
                Dim ValStr As String = If(XdtKvp.Value, "").Trim
                Dim NumVal As Double
                If Not Double.TryParse(ValStr, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, NumVal) Then WrkFld.FldTyp = "C"
                WrkFld.FldLen = Math.Max(WrkFld.FldLen, ValStr.Length)
                If ValStr.Contains(".") Then WrkFld.FldDec = Math.Max(WrkFld.FldDec, ValStr.Length - ValStr.IndexOf(".") - 1)
            Next
        Next
        Return FldLst
    End Function
#End Region

End Module

Partial Public Module SupGenSystem

#Region "Ini Files"
    ''' <summary>Reads the Key=Value lines of the [SecNam] section of an ini file into IniDic (a key already there is replaced). False when the file or section is missing.</summary>
    Public Function ReadIniFile(ByVal IniDic As Dictionary(Of String, String), ByVal FilNam As String, ByVal SecNam As String) As Boolean
        If Not IO.File.Exists(FilNam) Then Return False
        Dim InSec As Boolean = False, SecFnd As Boolean = False
        For Each IniLin As String In IO.File.ReadAllLines(FilNam)
            Dim CurLin As String = IniLin.Trim
            If CurLin.StartsWith("[") AndAlso CurLin.EndsWith("]") Then
                InSec = String.Equals(CurLin.Substring(1, CurLin.Length - 2).Trim, SecNam, StringComparison.OrdinalIgnoreCase)
                SecFnd = SecFnd OrElse InSec
            ElseIf InSec AndAlso CurLin.Contains("=") AndAlso Not CurLin.StartsWith(";") Then
                Dim EqlIdx As Integer = CurLin.IndexOf("=")
                IniDic(CurLin.Substring(0, EqlIdx).Trim) = CurLin.Substring(EqlIdx + 1).Trim
            End If
        Next
        Return SecFnd
    End Function

    ''' <summary>Writes IniDic as the Key=Value lines of the [SecNam] section of an ini file; the file's other sections are kept.</summary>
    Public Sub WriteIniFile(ByVal IniDic As Dictionary(Of String, String), ByVal FilNam As String, ByVal SecNam As String)
        Dim OutLst As New List(Of String)
        Dim InSec As Boolean = False
        If IO.File.Exists(FilNam) Then
            For Each IniLin As String In IO.File.ReadAllLines(FilNam)
                Dim CurLin As String = IniLin.Trim
                If CurLin.StartsWith("[") AndAlso CurLin.EndsWith("]") Then
                    InSec = String.Equals(CurLin.Substring(1, CurLin.Length - 2).Trim, SecNam, StringComparison.OrdinalIgnoreCase)
                End If
                If Not InSec Then OutLst.Add(IniLin)
            Next
        End If
        OutLst.Add("[" & SecNam & "]")
        For Each IniKvp As KeyValuePair(Of String, String) In IniDic
            OutLst.Add(IniKvp.Key & "=" & IniKvp.Value)
        Next
        IO.File.WriteAllLines(FilNam, OutLst)
    End Sub
#End Region

#Region "Drawing Files"
    ''' <summary>Properties of a drawing file read from its header: name, folder, format version, size and dates, one per line.</summary>
    Public Function DwgInformation(ByVal FilNam As String) As String
        If Not IO.File.Exists(FilNam) Then Return "File not found: " & FilNam
        Dim VerCod As String = ""
        Using DwgStr As New IO.FileStream(FilNam, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim VerBuf(5) As Byte
            Dim BytCnt As Integer = DwgStr.Read(VerBuf, 0, 6)
            VerCod = System.Text.Encoding.ASCII.GetString(VerBuf, 0, BytCnt)
        End Using
        Dim VerNam As String
        Select Case VerCod
            Case "AC1012" : VerNam = "R13"
            Case "AC1014" : VerNam = "R14"
            Case "AC1015" : VerNam = "2000"
            Case "AC1018" : VerNam = "2004"
            Case "AC1021" : VerNam = "2007"
            Case "AC1024" : VerNam = "2010"
            Case "AC1027" : VerNam = "2013"
            Case "AC1032" : VerNam = "2018"
            Case Else : VerNam = "unknown"
        End Select
        Dim FilInf As New IO.FileInfo(FilNam)
        Return "Name: " & FilInf.Name & vbCrLf &
               "Folder: " & FilInf.DirectoryName & vbCrLf &
               "Format: " & VerCod & " (" & VerNam & ")" & vbCrLf &
               "Size: " & FilInf.Length.ToString("#,##0") & " bytes" & vbCrLf &
               "Created: " & FilInf.CreationTime.ToString & vbCrLf &
               "Modified: " & FilInf.LastWriteTime.ToString
    End Function
#End Region

End Module

Partial Public Module SupExtImage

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

End Module

''' <summary>
''' Where and how a photo was taken, from its EXIF tags: GPS latitude and longitude in decimal
''' degrees (south and west negative), altitude (below sea level negative), camera orientation.
''' </summary>
Public Class ImageInfo
    Public LatVal As Double
    Public LngVal As Double
    Public AltVal As Double
    ''' <summary>EXIF orientation: 1 upright, 3 turned 180, 6 turned 90 clockwise, 8 turned 90 counter clockwise; 0 when untagged.</summary>
    Public CamOri As Integer
End Class

Partial Public Module SupExtImage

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

End Module

Partial Public Module SupGenMath

#Region "Fractions"
    ''' <summary>The fraction NumVal / DenVal nearest DblVal (continued fractions), the denominator kept to a
    ''' million and both within 32 bits; 0/1 for zero.</summary>
    Public Sub RationalEstimate(ByVal DblVal As Double, ByRef NumVal As Integer, ByRef DenVal As Integer)
        Dim SgnVal As Integer = If(DblVal < 0, -1, 1)
        Dim AbsVal As Double = Math.Abs(DblVal)
        ' Convergents h/k: h(n) = a(n) h(n-1) + h(n-2), k the same.
        Dim NumPrv As Long = 1, NumPpv As Long = 0, DenPrv As Long = 0, DenPpv As Long = 1
        Dim RemVal As Double = AbsVal
        NumVal = 0 : DenVal = 1
        For StpIdx As Integer = 1 To 64
            Dim TrmVal As Double = Math.Floor(RemVal)
            If TrmVal > Integer.MaxValue Then Exit For
            Dim NumNew As Long = CLng(TrmVal) * NumPrv + NumPpv
            Dim DenNew As Long = CLng(TrmVal) * DenPrv + DenPpv
            If NumNew > Integer.MaxValue OrElse DenNew > 1000000 Then Exit For
            NumPpv = NumPrv : NumPrv = NumNew
            DenPpv = DenPrv : DenPrv = DenNew
            NumVal = SgnVal * CInt(NumNew) : DenVal = CInt(DenNew)
            Dim FrcVal As Double = RemVal - TrmVal
            If Math.Abs(AbsVal - NumNew / DenNew) <= 0.000000001 * Math.Max(1.0, AbsVal) OrElse FrcVal < 0.000000000001 Then Exit For
            RemVal = 1.0 / FrcVal
        Next
    End Sub
#End Region

End Module

Partial Public Module SupExtBlockRec

#Region "Images"
    ''' <summary>Places an image with its lower left corner at a point, ImgScl wide and as high as its pixels' ratio gives.</summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal InsPnt As Point3d, ByVal ImgScl As Double) As RasterImage
        Dim HgtRat As Double = If(ImgDef.Size.X > 0, ImgDef.Size.Y / ImgDef.Size.X, 1.0)
        Return AddImage(BlkRec, ImgDef, InsPnt, ImgScl, ImgScl * HgtRat)
    End Function

    ''' <summary>Places an image by its world file's six values: X pixel size, the two rotation terms,
    ''' Y pixel size (negative, rows run down), X and Y of the upper left pixel's centre.</summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal WldPrm As List(Of Double)) As RasterImage
        Dim ColVec As New Vector3d(WldPrm(0), WldPrm(1), 0)
        Dim RowVec As New Vector3d(WldPrm(2), WldPrm(3), 0)
        ' Upper left corner half a pixel out from the first pixel's centre; the lower left one the rows below.
        Dim UplPnt As Point3d = New Point3d(WldPrm(4), WldPrm(5), 0) - ColVec * 0.5 - RowVec * 0.5
        Dim NewImg As New RasterImage()
        NewImg.ImageDefId = ImgDef.ObjectId
        NewImg.Orientation = New CoordinateSystem3d(UplPnt + RowVec * ImgDef.Size.Y, ColVec * ImgDef.Size.X, -RowVec * ImgDef.Size.Y)
        AddEnt(BlkRec, NewImg)
        Return NewImg
    End Function
#End Region

End Module
