' Stores alignment (centreline) data as extended data under the "DSMW_CENTAG" application on
' lightweight polylines, and reads it back as AlignInfo values. CreateFromPoly builds the polyline
' and hands it to SetInfo, which writes the tag; GetInfo reads the tag and derives end station,
' length and extents from the polyline itself. Name lookups, lists and dictionaries scan the whole
' drawing with filtered selections rather than keeping any index. Station/offset conversions
' translate between stations and curve distances through the stored begin station. Most methods
' open objects through ObjectId.GetObject, so the caller must already have a transaction open.
Imports System.Drawing
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Math

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.GraphicsInterface
Imports Bricscad.Runtime

Imports Teigha.Colors
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Module Alignments

  ''' <summary>
  ''' A value type, so each assignment copies it. A default instance, with ValAli False and null
  ''' strings, is what GetInfo returns when no tagged polyline is found.
  ''' </summary>
  Structure AlignInfo
    Dim AliNam As String    ' .Name of the alignment
    Dim AliSit As String    ' .Sita on which the alignment is located in
    Dim AliDes As String    ' .Longer description of the alignment
    Dim BegSta As Double    ' .Start station of the alignment
    Dim EndSta As Double    ' .End station of the alignment
    Dim NumPts As Integer   ' .Number of vertices of the alignment
    Dim BegPnt As Point3d   ' .Start point of the alignment
    Dim EndPnt As Point3d   ' .End point of the alignment
    Dim ExtBox As Extents3d ' .Extents
    Dim TotLen As Double    ' .Total Length of the alignment (EndSta - BegSta)

    Dim HorOid As ObjectId  ' .Polyline that represents the Horizontal Alignment
    Dim VerOid As ObjectId  ' .Drape/Profile that represents the Vertical Alignment
    Dim XtrOid As ObjectId  ' .Face that represents the Extruded Alignment

    Dim ValAli As Boolean   ' .Valid Alignment (EndSta > BegSta) and so far we know of no other issues
  End Structure

  ''' <summary>
  ''' Builds a flat polyline from the vertex list, appends it to model space in its own transaction,
  ''' tags it, then re-reads the tag so every derived field comes from the stored polyline.
  ''' </summary>
  Public Function CreateFromPoly(VtxLst As List(Of Vertex3d), AliNam As String, BegSta As Double, Optional PviLst As List(Of Point2d) = Nothing) As AlignInfo
    Dim RetAli As New AlignInfo
    Dim HorPol As Polyline   ' .Polyline with Horizontal Alignment (Stations, Curves, Bulges, ...)

    Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
      Dim BloTblRcd As BlockTableRecord = ModelSpace(ActDbs(), OpenMode.ForWrite)

      HorPol = New Polyline(VtxLst.Count)
      For i As Integer = 0 To VtxLst.Count - 1
        ' The vertex Z values are dropped, while each bulge is kept for the segment that starts at
        ' that vertex.
        HorPol.AddVertexAt(i, To2D(VtxLst(i).Point), VtxLst(i).Bulge, 0, 0)
      Next
      BloTblRcd.AppendEntity(HorPol)
      Trans.AddNewlyCreatedDBObject(HorPol, True)
      RetAli.HorOid = HorPol.ObjectId
      RetAli.AliNam = AliNam
      RetAli.AliDes = ""
      RetAli.BegSta = BegSta

      ' SetInfo opens HorOid for write, so it must run after the polyline is added to the database
      ' and the transaction.
      SetInfo(RetAli)
      ' RetAli is replaced as a whole, so the name and begin station survive only through the tag
      ' just written. For example, BegSta 1000 on a polyline 250.5 long gives EndSta 1250.5 and
      ' TotLen 250.5.
      RetAli = GetInfo(HorPol.ObjectId)
      RetAli.ValAli = True

      Trans.Commit()
    End Using

    Return RetAli
  End Function

  ''' <summary>
  ''' Maps each alignment name to the first entity found carrying it. The filter matches on the
  ''' application name only, so the tagged entity can be of any type.
  ''' </summary>
  Public Function GetDictionary() As Dictionary(Of String, ObjectId)
    Dim CenTagLst As New SortedDictionary(Of String, ObjectId)
    Dim TypValLst As New List(Of TypedValue)
    Dim AppFilter As SelectionFilter
    Dim PmpSelRes As PromptSelectionResult
    Dim CenTagEnt As Entity
    Dim CenTagOid As ObjectId
    Dim XdtTyp() As Short = Nothing
    Dim XdtVal() As Object = Nothing
    Dim RetDic As Dictionary(Of String, ObjectId)

    ' Group code 1001 is the extended-data application name, so the filter selects every entity
    ' that carries this application's data.
    TypValLst.Add(New TypedValue(1001, "DSMW_CENTAG"))

    AppFilter = New SelectionFilter(TypValLst.ToArray)
    ' Value is Nothing when nothing in the drawing matches, and the loop is then skipped.
    PmpSelRes = ActEdt.SelectAll(New SelectionFilter(TypValLst.ToArray))
    If PmpSelRes.Value IsNot Nothing Then
      For Each CenTagOid In PmpSelRes.Value.GetObjectIds
        ' Both arrays are cleared before each read so that values from the previous entity cannot
        ' leak into this one.
        XdtTyp = Nothing
        XdtVal = Nothing
        CenTagEnt = CenTagOid.GetObject(OpenMode.ForRead)
        ' Index 2 holds the name in both the "1.0" and "2.0" tag layouts read by GetInfo.
        If XdataGet(CenTagEnt, "DSMW_CENTAG", XdtTyp, XdtVal) Then
          ' A name that is already present is skipped, so only the first centreline with a given
          ' name is listed.
          If Not CenTagLst.ContainsKey(XdtVal(2)) Then
            CenTagLst.Add(XdtVal(2), CenTagOid)
          End If
        End If
      Next
    End If

    ' Sorted Dictionary > String Comparer > ..

    RetDic = New Dictionary(Of String, ObjectId)(System.StringComparer.OrdinalIgnoreCase)

    ' Names are copied in sorted order, so when two names differ only in case, the one that sorts
    ' first is the one kept.
    For Each CenTagKVP As KeyValuePair(Of String, ObjectId) In CenTagLst
      ' The target dictionary ignores case, so names that differ only in case are also skipped here.
      If Not RetDic.ContainsKey(CenTagKVP.Key) Then
        RetDic.Add(CenTagKVP.Key, CenTagKVP.Value)
      End If
    Next

    Return RetDic
  End Function

  ''' <summary>
  ''' Returns a filled AlignInfo only for a valid id of a polyline that carries the tag; in every
  ''' other case the default structure comes back.
  ''' </summary>
  Public Function GetInfo(AliOid As ObjectId) As AlignInfo
    Dim RetVal As New AlignInfo
    Dim AliEnt As Entity
    Dim AliPol As Polyline   ' .Polyline with Horizontal Alignment (Stations, Curves, Bulges, ...)
    Dim XdtTyp() As Short = Nothing
    Dim XdtVal() As Object = Nothing

    If AliOid.IsValid Then
      AliEnt = AliOid.GetObject(OpenMode.ForRead)

      If TypeOf (AliEnt) Is Polyline Then
        ' Initialisations ..
        RetVal.AliNam = ""
        RetVal.AliDes = ""
        RetVal.AliSit = ""
        RetVal.HorOid = AliOid

        If XdataGet(AliEnt, "DSMW_CENTAG", XdtTyp, XdtVal) Then
          AliPol = AliEnt
          ' Layout "1.0" stores the name and then the begin station. Layout "2.0", the one SetInfo
          ' writes, adds a description between them. Any other version string leaves the name
          ' empty and BegSta at zero.
          If XdtVal(1) = "1.0" Then
            RetVal.AliNam = XdtVal(2)
            RetVal.AliDes = ""
            RetVal.BegSta = XdtVal(3).ToString.ToDouble
          ElseIf XdtVal(1) = "2.0" Then
            RetVal.AliNam = XdtVal(2)
            RetVal.AliDes = XdtVal(3)
            RetVal.BegSta = XdtVal(4).ToString.ToDouble
          End If
          ' End station is begin station plus polyline length: BegSta 500 with a length of 120.25
          ' gives EndSta 620.25, so TotLen always equals the polyline length.
          RetVal.EndSta = RetVal.BegSta + AliPol.Length
          RetVal.NumPts = AliPol.NumberOfVertices
          RetVal.BegPnt = AliPol.StartPoint
          RetVal.EndPnt = AliPol.EndPoint
          ' GeometricExtents gives the bounding box of the polyline as drawn.
          RetVal.ExtBox = AliPol.GeometricExtents
          RetVal.HorOid = AliPol.ObjectId
          RetVal.TotLen = RetVal.EndSta - RetVal.BegSta
          RetVal.ValAli = True

        End If
      End If
    End If

    Return RetVal
  End Function

  ''' <summary>
  ''' An unknown name makes GetObjectId return ObjectId.Null, so the result is the default, invalid
  ''' structure.
  ''' </summary>
  Public Function GetInfo(AliNam As String) As AlignInfo
    Dim AliOid As ObjectId
    Dim RetVal As AlignInfo

    AliOid = GetObjectId(AliNam)
    RetVal = GetInfo(AliOid)

    Return RetVal
  End Function

  ''' <summary>
  ''' Collects the name from every tagged entity, of any type. Duplicates are kept, and the list is
  ''' sorted with the default string comparison.
  ''' </summary>
  Public Function GetList() As List(Of String)
    Dim RetLst As New List(Of String)
    Dim TypValLst As New List(Of TypedValue)
    Dim AppFilter As SelectionFilter
    Dim PmpSelRes As PromptSelectionResult
    Dim CenTagEnt As Entity
    Dim CenTagOid As ObjectId
    Dim XdtTyp() As Short = Nothing
    Dim XdtVal() As Object = Nothing

    TypValLst.Add(New TypedValue(1001, "DSMW_CENTAG"))

    AppFilter = New SelectionFilter(TypValLst.ToArray)
    PmpSelRes = ActEdt.SelectAll(New SelectionFilter(TypValLst.ToArray))
    If PmpSelRes.Value IsNot Nothing Then
      For Each CenTagOid In PmpSelRes.Value.GetObjectIds
        XdtTyp = Nothing
        XdtVal = Nothing
        CenTagEnt = CenTagOid.GetObject(OpenMode.ForRead)
        If XdataGet(CenTagEnt, "DSMW_CENTAG", XdtTyp, XdtVal) Then
          RetLst.Add(XdtVal(2))
        End If
      Next
    End If

    RetLst.Sort()

    Return RetLst
  End Function

  ''' <summary>
  ''' Only lightweight polylines carrying the tag are searched. Names are compared
  ''' case-insensitively through ToUpper, and the first match ends the scan.
  ''' </summary>
  Public Function GetObjectId(AliNam As String) As ObjectId
    Dim RetVal As ObjectId = ObjectId.Null
    Dim TypValLst As List(Of TypedValue)
    Dim AppFilter As SelectionFilter
    Dim PmpSelRes As PromptSelectionResult
    Dim AliInf As AlignInfo
    Dim AliOid As ObjectId

    If AliNam.IsValid Then
      TypValLst = New List(Of TypedValue)
      TypValLst.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
      TypValLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENTAG"))
      AppFilter = New SelectionFilter(TypValLst.ToArray)
      PmpSelRes = ActEdt.SelectAll(New SelectionFilter(TypValLst.ToArray))
      If PmpSelRes.Value IsNot Nothing Then
        For Each AliOid In PmpSelRes.Value.GetObjectIds
          ' Each candidate's tag is read in full through GetInfo just to compare its name.
          AliInf = GetInfo(AliOid)
          If AliInf.AliNam.ToUpper = AliNam.ToUpper Then
            RetVal = AliOid
            Exit For
          End If
        Next
      End If
    End If

    Return RetVal
  End Function

  ''' <summary>
  ''' Returns an in-memory clone that is not in the database, so the caller owns it and must add or
  ''' dispose it.
  ''' </summary>
  Public Function GetPolyLine(AliOid As ObjectId) As Polyline
    Dim RetPol As Polyline = Nothing

    If AliOid.IsValid Then
      RetPol = CType(AliOid.GetObject(OpenMode.ForRead), Polyline).Clone()
      ' The clone's extended data is replaced by a buffer that holds only the application name.
      RetPol.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENTAG"))
      If Not RetPol.Elevation.Equals(0) Then
        RetPol.Elevation = 0
      End If
    End If

    Return RetPol
  End Function

  ''' <summary>
  ''' Converts a station and offset into northing and easting. The station minus the begin station
  ''' gives a distance along the curve, and the offset is applied perpendicular to the local
  ''' direction.
  ''' </summary>
  Public Function PointLocation(AliOid As ObjectId, StaVal As Double, OfsVal As Double, ByRef RetNor As Double, ByRef RetEas As Double) As Boolean
    Dim RetVal As Boolean = False
    Dim AliInf As AlignInfo
    Dim AliCur As Curve
    Dim AliPnt As Point3d
    Dim AliDsc As Double
    Dim ReqPnt As Point3d

    AliInf = GetInfo(AliOid)
    AliDsc = StaVal - AliInf.BegSta

    ' Alignment Point on this particular station (Distance)
    AliCur = AliOid.GetObject(OpenMode.ForRead)
    ' The extend flag lets stations before the start or past the end resolve along the extended
    ' curve.
    AliPnt = AliCur.PointAtDist(AliDsc, True)

    ' At distance zero there is no earlier point, so the direction is taken towards a point 0.05
    ' ahead. Elsewhere it is taken towards a point 0.05 behind. That backward azimuth is reversed
    ' by 180 degrees, so +90 ahead and +270 behind both put a given offset sign on the same side.
    If AliDsc = 0 Then
      ' Actually ... when the station is the start, it is tricky to determine
      ' the direction the curve is "at" that point. So, we will get a slightly higher
      ' station, to see where that is sitting
      Dim AliPt2 As Point3d = AliCur.PointAtDist(AliDsc + 0.05, True)
      ReqPnt = PntPolar(AliPnt, Azimuth(AliPnt, AliPt2) + 90, OfsVal, Double.MinValue)
    Else
      ' Now .. (See note above on the reasoning why this one is a tick different)
      Dim AliPt2 As Point3d = AliCur.PointAtDist(AliDsc - 0.05, True)
      ReqPnt = PntPolar(AliPnt, Azimuth(AliPnt, AliPt2) + 270, OfsVal, Double.MinValue)
    End If

    ' Northing is returned from Y and easting from X.
    RetNor = ReqPnt.Y
    RetEas = ReqPnt.X

    ' Reaching this point always reports success; no failure path sets False.
    RetVal = True

    Return RetVal
  End Function

  ''' <summary>
  ''' Finds the figures linked to an alignment. Each polyline with "DSMW_CENREL" data supplies a tag
  ''' string (code 1000) and a handle (code 1005); the handle is converted to an id and compared
  ''' with AliOid.
  ''' </summary>
  Public Function RelatedFigures(AliOid As ObjectId) As Dictionary(Of String, ObjectId)
    Dim RetRcd As New Dictionary(Of String, ObjectId)(System.StringComparer.OrdinalIgnoreCase)
    Dim AppFilter As SelectionFilter
    Dim TypVal As New List(Of TypedValue)
    Dim PmpSelRes As PromptSelectionResult
    Dim RelTag As String
    Dim FigOid As ObjectId
    Dim FigEdt As Entity
    Dim EntOid As ObjectId
    Dim EntRet As ResultBuffer
    Dim AppTyp As TypedValue
    Dim AlgOid As ObjectId

    TypVal.Add(New TypedValue(DxfCode.Start, "POLYLINE,LWPOLYLINE"))
    TypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENREL"))

    AppFilter = New SelectionFilter(TypVal.ToArray)
    PmpSelRes = ActEdt.SelectAll(AppFilter)
    If PmpSelRes.Status = PromptStatus.OK Then
      For Each EntOid In PmpSelRes.Value.GetObjectIds
        RelTag = ""
        FigOid = ObjectId.Null

        FigEdt = EntOid.GetObject(OpenMode.ForRead)
        EntRet = FigEdt.GetXDataForApplication("DSMW_CENREL")
        ' When several code-1000 entries are present, the last one read becomes the tag.
        For Each AppTyp In EntRet
          If AppTyp.TypeCode = 1000 Then
            RelTag = AppTyp.Value
          ElseIf AppTyp.TypeCode = 1005 Then
            AlgOid = ObjMix2Oid(AppTyp.Value)
            If AlgOid.Equals(AliOid) Then
              FigOid = EntOid
            End If
          End If
        Next
        If RelTag.IsValid AndAlso FigOid.IsValid Then
          ' Tags are keyed case-insensitively, so a second matching figure with the same tag in
          ' any letter case makes Add throw.
          RetRcd.Add(RelTag, FigOid)
        End If

        EntRet.Dispose()
        FigEdt.Dispose()

      Next
    End If

    Return RetRcd
  End Function

  ''' <summary>
  ''' Prompts for a single polyline, or a class derived from it. An untagged polyline is accepted
  ''' too and yields the default structure, which is echoed with an empty name.
  ''' </summary>
  Public Function SelectAlignment() As AlignInfo
    Dim AliPmp As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
    Dim AliPmr As PromptEntityResult
    Dim AliOid As ObjectId
    Dim AliInf As New AlignInfo

    AliPmp.SetRejectMessage(vbLf & "DS> Selection Error !")
    AliPmp.AddAllowedClass(GetType(Polyline), True)

    AliPmr = ActEdt.GetEntity(AliPmp)

    If AliPmr.Status = PromptStatus.OK Then
      AliOid = AliPmr.ObjectId

      ' The transaction is disposed without a commit, which is enough here because the alignment
      ' is only read.
      Using Trans As Transaction = ActDbs().TransactionManager.StartTransaction
        AliInf = GetInfo(AliOid)
        EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
      End Using
    End If

    Return AliInf
  End Function

  ''' <summary>
  ''' Prompts interactively with the same filter as GetObjectId. When the user cancels or selects
  ''' nothing, the returned list is empty.
  ''' </summary>
  Public Function SelectAlignments() As List(Of ObjectId)
    Dim RetLst As New List(Of ObjectId)
    Dim TypVal As New List(Of TypedValue)
    Dim AppFilter As SelectionFilter
    Dim PmpSelRes As PromptSelectionResult
    Dim SelOid As ObjectId

    TypVal.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
    TypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENTAG"))
    AppFilter = New SelectionFilter(TypVal.ToArray)
    PmpSelRes = ActEdt.GetSelection(New SelectionFilter(TypVal.ToArray))
    If PmpSelRes.Value IsNot Nothing Then
      RetLst.AddRange(PmpSelRes.Value.GetObjectIds)
    End If

    Return RetLst
  End Function

  ''' <summary>
  ''' Always writes the "2.0" layout. For example, name "A1", an empty description and BegSta 1000
  ''' store "2.0", "A1", "", "1000" after the application name.
  ''' </summary>
  Public Sub SetInfo(AliInf As AlignInfo)
    Dim VerPol As Polyline

    Dim RegCod(4) As Short
    Dim RegVal(4) As String

    RegCod(0) = 1001
    RegVal(0) = "DSMW_CENTAG"
    RegCod(1) = 1000
    RegVal(1) = "2.0"             ' .Version Number
    RegCod(2) = 1000
    RegVal(2) = AliInf.AliNam     ' .Centerline Name
    RegCod(3) = 1000
    RegVal(3) = AliInf.AliDes     ' .Centerline Description
    RegCod(4) = 1000
    ' The begin station is stored as text and parsed back by GetInfo.
    RegVal(4) = AliInf.BegSta.ToString

    ' Opening for write needs a transaction the caller already has open.
    VerPol = AliInf.HorOid.GetObject(OpenMode.ForWrite)
    XdataSet(VerPol, RegCod, RegVal)
  End Sub

  ''' <summary>
  ''' The id is not used; every alignment shares the format from MapDefault.
  ''' </summary>
  Public Function StationFormat(AliOid As ObjectId) As String
    Return MapDefault.AliStaFmt
  End Function

  ''' <summary>
  ''' Converts a northing and easting into a station and offset. PointDistOffset supplies the
  ''' distance along the curve and the offset, and the station is that distance plus the begin
  ''' station; BegSta 1000 and a distance of 37.5 give 1037.5.
  ''' </summary>
  Public Function StationOffset(AliOid As ObjectId, ChkNor As Double, ChkEas As Double, ByRef RetSta As Double, ByRef RetOfs As Double) As Boolean
    Dim RetVal As Boolean = False
    Dim ChkPnt As Point3d
    Dim AliCrv As Curve
    Dim RetDsc As Double
    Dim ChkOfs As Double
    Dim AliInf As AlignInfo

    RetSta = 0
    RetOfs = 0

    ' When the point cannot be resolved, the caller sees station 0, offset NaN and a False result.
    RetSta = 0
    RetOfs = Double.NaN

    ' X is easting and Y is northing, the same convention PointLocation uses.
    ChkPnt = New Point3d(ChkEas, ChkNor, 0)
    AliCrv = AliOid.GetObject(OpenMode.ForRead)
    If PointDistOffset(AliCrv, ChkPnt, RetDsc, ChkOfs) Then
      AliInf = GetInfo(AliOid)
      RetSta = RetDsc + AliInf.BegSta
      RetOfs = ChkOfs
      RetVal = True
    End If

    Return RetVal
  End Function

  ''' <summary>
  ''' Writes one alignment as a LandXML file, overwriting any existing file. Each pair of
  ''' consecutive vertices becomes a Line or a Curve, and a PVI profile is added when one is
  ''' supplied.
  ''' </summary>
  Private Sub AlignmentWriteXml(XmlFil As String, VtxLst As List(Of Vertex3d), AliNam As String, BegSta As Double, Optional PviLst As List(Of Point2d) = Nothing)
    Dim SttPnt As Point3d
    Dim SttBlg As Double
    Dim EndPnt As Point3d
    Dim VtxInx As Integer
    Dim AliArc As CircularArc3d

    Using Trans As Transaction = ActDbs().TransactionManager.StartTransaction
      ' Start the Xml-File ..
      Using AliStm As New StreamWriter(XmlFil, False, System.Text.Encoding.Default)
        AliStm.WriteLine("<?xml version=" & InQuotes("1.0", """") & "?>")
        AliStm.WriteLine("<LandXML " & "xmlns=" & InQuotes("http://www.landxml.org/schema/LandXML-1.2", """") & _
                                       " xmlns:xsi=" & InQuotes("http://www.w3.org/2001/XMLSchema-instance", """") & _
                                       " xsi:schemaLocation=" & InQuotes("http://www.landxml.org/schema/LandXML-1.0/LandXML-1.0.Xsd", """") & _
                                       " version=" & InQuotes("1.0", """") & _
                                       " date=" & InQuotes("2005-03-01", """") & _
                                       " time=" & InQuotes("15:12:52", """") & _
                                       " readOnly=" & InQuotes("false", """") & _
                                       " language=" & InQuotes("English", """") & _
                         ">")
        AliStm.WriteLine(StrDup(2, " ") & "<Alignments>")
        AliStm.WriteLine(StrDup(4, " ") & "<Alignment name='" & AliNam & "' staStart='" & BegSta.ToString & "' length='" & Vertex3dList.Length(VtxLst).ToString & "'>")
        AliStm.WriteLine(StrDup(6, " ") & "<CoordGeom>")
        ' VERY IMPORTANT:
        ' '=======================================================================================================
        ' The XML Standard is always based on the ${Center Line} so, we are doing this export also from that line!
        ' '=======================================================================================================

        For VtxInx = 0 To VtxLst.Count - 2
          ' The last vertex only ends the final segment; its bulge is never read.
          SttPnt = VtxLst(VtxInx + 0).Point
          EndPnt = VtxLst(VtxInx + 1).Point
          SttBlg = VtxLst(VtxInx).Bulge
          ' A zero bulge on the start vertex means a straight segment; anything else is an arc
          ' rebuilt from chord and bulge to get its radius, centre and turning direction.
          If SttBlg.Equals(0.0) Then
            AliStm.WriteLine(StrDup(8, " ") & "<Line>")
            ' Coordinates are written northing (Y) first and then easting (X), with eight
            ' decimals.
            AliStm.WriteLine(StrDup(10, " ") & "<Start>" & SttPnt.Y.ToString("F8") & " " & SttPnt.X.ToString("F8") & "</Start>")
            AliStm.WriteLine(StrDup(10, " ") & "<End>" & EndPnt.Y.ToString("F8") & " " & EndPnt.X.ToString("F8") & "</End>")
            AliStm.WriteLine(StrDup(8, " ") & "</Line>")
          Else
            AliArc = CircularArcBy.ChordBulge(To3D(To2D(SttPnt)), To3D(To2D(EndPnt)), SttBlg, ArcDirFromBulge(SttBlg))
            Try
              AliStm.WriteLine(StrDup(8, " ") & "<Curve rot='" & _
                                                IIf(Clockwise(AliArc), "cw", "ccw") & "' radius='" & _
                                                AliArc.Radius.ToString & "' crvType='arc'>")
              AliStm.WriteLine(StrDup(10, " ") & "<Start>" & SttPnt.Y.ToString("F8") & " " & SttPnt.X.ToString("F8") & "</Start>")
              AliStm.WriteLine(StrDup(10, " ") & "<Center>" & AliArc.Center.Y.ToString("F8") & " " & AliArc.Center.X.ToString("F8") & "</Center>")
              AliStm.WriteLine(StrDup(10, " ") & "<End>" & EndPnt.Y.ToString("F8") & " " & EndPnt.X.ToString("F8") & "</End>")
              AliStm.WriteLine(StrDup(8, " ") & "</Curve>")
            Finally
              If AliArc IsNot Nothing Then
                AliArc.Dispose()
              End If
            End Try
          End If
        Next
        AliStm.WriteLine(StrDup(6, " ") & "</CoordGeom>")

        ' The profile is written only when there is exactly one PVI per vertex; otherwise it is
        ' left out without notice.
        If PviLst IsNot Nothing AndAlso PviLst.Count = VtxLst.Count Then
          AliStm.WriteLine(StrDup(4, " ") & "<Profile name='" & AliNam & "'>")
          AliStm.WriteLine(StrDup(6, " ") & "<ProfAlign name='PVI List - " & AliNam & "'>")
          For Each PviPnt As Point2d In PviLst
            AliStm.WriteLine(StrDup(8, " ") & "<PVI>" & PviPnt.X.ToString & " " & PviPnt.Y.ToString & "</PVI>")
          Next
          AliStm.WriteLine(StrDup(6, " ") & "</ProfAlign>")
          AliStm.WriteLine(StrDup(4, " ") & "</Profile>")
        End If

        AliStm.WriteLine(StrDup(4, " ") & "</Alignment>")
        AliStm.WriteLine(StrDup(2, " ") & "</Alignments>")
        AliStm.WriteLine("</LandXML>")
        AliStm.Close()
      End Using
      Trans.Commit()
    End Using
  End Sub

End Module
