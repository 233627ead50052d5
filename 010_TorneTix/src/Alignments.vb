' Reads and creates horizontal alignments in the active drawing and converts between
' station/offset and plan coordinates. Creating an alignment writes a LandXML file from polyline
' vertices and imports it through the LANDXMLIMPORT command, then reads back the newest entity.
' Lookups by name, listing and user selection all go through selection filters on the alignment
' DXF name, and the resulting ids feed GetInfo, GetPolyLine, PointLocation and StationOffset.
' StationOffset relies on PointLocation to sample two points along the alignment when it decides
' the sign of an offset.
Imports System.IO
Imports System.Globalization
Imports System.Security
Imports System.Text
Imports Bricscad.ApplicationServices
Imports Bricscad.Civil
Imports Bricscad.EditorInput
Imports Bricscad.Internal
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Module Alignments
  ''' <summary>
  ''' Summary of one alignment as returned by the lookup functions; ValAli stays False unless an
  ''' alignment entity was actually read, so callers can test it before using the other fields.
  ''' </summary>
  Structure AlignInfo

    Dim AliNam As String
    Dim AliSit As String
    Dim AliDes As String
    ''' <summary>
    ''' Smallest start station and largest end station over all horizontal elements, not the
    ''' alignment's own start property.
    ''' </summary>
    Dim BegSta As Double
    Dim EndSta As Double
    ''' <summary>
    ''' Element count plus one, i.e. the number of element end points for a chain of elements.
    ''' </summary>
    Dim NumPts As Integer
    Dim BegPnt As Point3d
    Dim EndPnt As Point3d
    Dim ExtBox As Extents3d
    Dim TotLen As Double
    Dim HorOid As ObjectId
    ''' <summary>
    ''' Filled only when the import produced a 3D alignment; for a plain horizontal alignment these
    ''' stay ObjectId.Null.
    ''' </summary>
    Dim VerOid As ObjectId
    Dim XtrOid As ObjectId
    Dim ValAli As Boolean

  End Structure
  ''' <summary>
  ''' Builds an alignment from a vertex chain by round-tripping through a temporary LandXML file.
  ''' Returns an AlignInfo with ValAli False if the last entity after the import is neither a
  ''' horizontal nor a 3D alignment.
  ''' </summary>
  Public Function CreateFromPoly(VtxLst As List(Of Vertex3d), AliNam As String, BegSta As Double, Optional PviLst As List(Of Point2d) = Nothing) As AlignInfo

    Dim RetVal As New AlignInfo
    Dim XmlFil As String = Path.GetTempPath & "tempfile.xml"
    AlignmentWriteXml(XmlFil, VtxLst, AliNam, BegSta, PviLst)
    '-----Import Alignment---
    Application.SetSystemVariable("CMDECHO", 0)
    Application.SetSystemVariable("FILEDIA", 0)
    Dim RetOid As ObjectId
    Using ResBuf As New ResultBuffer From {New TypedValue(5005, "_LANDXMLIMPORT"), New TypedValue(5005, XmlFil)}
      SupExtEditor.RunCommand(ResBuf)
    End Using
    Application.SetSystemVariable("FILEDIA", 1)
    Application.SetSystemVariable("CMDECHO", 1)
    ' Takes the most recently created entity as the import result, so nothing else may be created
    ' between the command and this call.
    RetOid = Utils.EntLast
    '---------------------
    Using trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Using ent As Entity = RetOid.GetObject(OpenMode.ForWrite)

        If TypeOf ent Is AlignmentHorizontal Then
          RetVal = GetInfo(CType(ent, AlignmentHorizontal).ObjectId)
          RetVal.ValAli = True
        ElseIf TypeOf ent Is Alignment3d Then
          Dim Ali3d As Alignment3d = CType(ent, Alignment3d)
          Dim HorAli As ObjectId = Ali3d.BaseHorizontalAlignment
          Dim VerAli As ObjectId = Ali3d.VerticalAlignment
          Dim RetAli As ObjectId = CType(ent, DBObject).ObjectId
          RetVal = GetInfo(Ali3d.BaseHorizontalAlignment)
          RetVal.VerOid = Ali3d.VerticalAlignment
          RetVal.XtrOid = CType(ent, DBObject).ObjectId
          RetVal.ValAli = True
        End If

      End Using
      trans.Commit()
    End Using
    File.Delete(XmlFil)

    Return RetVal

  End Function
  ''' <summary>
  ''' Returns every alignment keyed by name, built in a SortedDictionary first so the keys are
  ''' inserted in the default string order.
  ''' </summary>
  Public Function GetDictionary() As Dictionary(Of String, ObjectId)
    '-----Start with a sorted dictionary
    Dim RetDic As New SortedDictionary(Of String, ObjectId)
    Dim FilLst As New List(Of TypedValue)
    FilLst.Add(New TypedValue(0, "BsysCvDbAlignment"))
    Dim Filter As New SelectionFilter(FilLst.ToArray)
    Dim Result As PromptSelectionResult
    Result = SupExtEditor.ActEdt.SelectAll(Filter)
    If Result.Status = PromptStatus.OK Then
      For Each RetOid As ObjectId In Result.Value.GetObjectIds
        Using AliHor As AlignmentHorizontal = RetOid.GetObject(OpenMode.ForRead)
          ' Add throws if two alignments share exactly the same name.
          RetDic.Add(AliHor.Name, RetOid)
        End Using
      Next
    End If
    '-----Copy the sorted dictionary
    Dim NewDic As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
    For Each kvp As KeyValuePair(Of String, ObjectId) In RetDic
      NewDic.Add(kvp.Key, kvp.Value)
    Next
    Return NewDic
  End Function

  ''' <summary>
  ''' Walks the linked list of horizontal elements from FirstHAElementId via NextElementId until
  ''' HAElement returns Nothing, widening the station range with each arc, line and spiral element.
  ''' An invalid id or a non-alignment entity returns a default AlignInfo with ValAli False.
  ''' </summary>
  Public Function GetInfo(AliOid As ObjectId) As AlignInfo

    Dim RetVal As New AlignInfo
    If AliOid.IsValid Then
      Using RetEnt As Entity = AliOid.GetObject(OpenMode.ForRead)
        If TypeOf RetEnt Is AlignmentHorizontal Then
          ' Sentinels so the first element always replaces them; with no elements the range stays
          ' at MaxValue/MinValue. Example: elements 0 to 120 and 120 to 250 give BegSta 0 and
          ' EndSta 250.
          RetVal.BegSta = Double.MaxValue
          RetVal.EndSta = Double.MinValue
          Dim RetAli As AlignmentHorizontal = RetEnt
          Dim RetEle As AlignmentHorizontalElement = RetAli.HAElement(RetAli.FirstHAElementId)
          While Not RetEle Is Nothing
            If RetEle.ElementType = HAElementType.ARC Then
              Dim RetArc As AlignmentHorizontalArc = RetEle
              RetVal.BegSta = Math.Min(RetVal.BegSta, RetArc.StartStation)
              RetVal.EndSta = Math.Max(RetVal.EndSta, RetArc.EndStation)
            ElseIf RetEle.ElementType = HAElementType.LINE Then
              Dim RetLin As AlignmentHorizontalLine = RetEle
              RetVal.BegSta = Math.Min(RetVal.BegSta, RetLin.StartStation)
              RetVal.EndSta = Math.Max(RetVal.EndSta, RetLin.EndStation)
            ElseIf RetEle.ElementType = HAElementType.SPIRAL Then
              Dim RetSco As AlignmentHorizontalSCS = RetEle
              RetVal.BegSta = Math.Min(RetVal.BegSta, RetSco.StartStation)
              RetVal.EndSta = Math.Max(RetVal.EndSta, RetSco.EndStation)
            End If
            RetEle = RetAli.HAElement(RetEle.NextElementId)
          End While
          RetVal.AliNam = RetAli.Name
          RetVal.AliSit = ""
          RetVal.AliDes = ""
          RetVal.NumPts = RetAli.HAElementCount + 1
          RetVal.BegPnt = RetAli.StartPoint
          RetVal.EndPnt = RetAli.EndPoint
          RetVal.ExtBox = RetAli.GeometricExtents
          RetVal.TotLen = RetAli.Length
          RetVal.HorOid = RetAli.ObjectId
          RetVal.ValAli = True
          RetAli.Dispose()
        End If
      End Using
    End If
    Return RetVal

  End Function
  ''' <summary>
  ''' Name lookup is case-insensitive through GetObjectId; an unknown name yields ObjectId.Null and
  ''' therefore an AlignInfo with ValAli False.
  ''' </summary>
  Public Function GetInfo(AliNam As String) As AlignInfo

    Return GetInfo(GetObjectId(AliNam))

  End Function
  Public Function GetList() As List(Of String)

    Dim RetVal As New List(Of String)
    Dim FilLst As New List(Of TypedValue)
    FilLst.Add(New TypedValue(0, "BsysCvDbAlignment"))
    Dim Filter As New SelectionFilter(FilLst.ToArray)
    Dim Result As PromptSelectionResult
    Result = SupExtEditor.ActEdt.SelectAll(Filter)
    If Result.Status = PromptStatus.OK Then
      For Each RetOid As ObjectId In Result.Value.GetObjectIds
        Using AliHor As AlignmentHorizontal = RetOid.GetObject(OpenMode.ForRead)
          RetVal.Add(AliHor.Name)
        End Using
      Next
    End If
    ' Sorted with the default string comparer so callers get a stable, alphabetical list.
    RetVal.Sort()
    Return RetVal

  End Function
  ''' <summary>
  ''' Scans all alignments and returns the first whose name matches ignoring case; an invalid name
  ''' or no match returns ObjectId.Null.
  ''' </summary>
  Public Function GetObjectId(AliNam As String) As ObjectId

    Dim RetOid As ObjectId = ObjectId.Null
    If SupExtStrings.IsValid(AliNam) Then
      Dim FilLst As New List(Of TypedValue)
      FilLst.Add(New TypedValue(0, "BsysCvDbAlignment"))
      Dim Filter As New SelectionFilter(FilLst.ToArray)
      Dim Result As PromptSelectionResult
      Result = SupExtEditor.ActEdt.SelectAll(Filter)
      If Result.Status = PromptStatus.OK Then
        For Each TemOid As ObjectId In Result.Value.GetObjectIds
          Using AliHor As AlignmentHorizontal = TemOid.GetObject(OpenMode.ForRead)
            If AliHor.Name.ToUpper.Equals(AliNam.ToUpper) Then
              RetOid = TemOid
              Exit For
            End If
          End Using
        Next
      End If
    End If
    Return RetOid

  End Function
  ''' <summary>
  ''' Converts the horizontal elements into a polyline, one segment per arc or line element, with
  ''' arcs carried as bulge factors.
  ''' </summary>
  Public Function GetPolyLine(AliOid As ObjectId) As Polyline

    Dim RetVal As Polyline = Nothing
    If AliOid.IsValid Then
      Dim RetAli As AlignmentHorizontal = AliOid.GetObject(OpenMode.ForRead)
      Dim RetEle As AlignmentHorizontalElement = RetAli.HAElement(RetAli.FirstHAElementId)
      Dim SegLst As New List(Of Segment)
      While Not RetEle Is Nothing
        If RetEle.ElementType = HAElementType.ARC Then
          Dim RetArc As AlignmentHorizontalArc = RetEle
          ' The arc is rebuilt from start, center and end so its bulge can be computed in the same
          ' form the polyline needs.
          Using Cir3d As CircularArc3d = CircularArcBy.CenterEnds(SupExtPoint2d.To3D(RetArc.StartPoint), SupExtPoint2d.To3D(RetArc.Center), SupExtPoint2d.To3D(RetArc.EndPoint))
            Dim NewSeg As New Segment
            NewSeg.BegPnt = Cir3d.StartPoint
            NewSeg.EndPnt = Cir3d.EndPoint
            NewSeg.BulFac = SupExtCircularArc.BulgeFactor(Cir3d)
            SegLst.Add(NewSeg)
          End Using
        ElseIf RetEle.ElementType = HAElementType.LINE Then
          Dim RetLin As AlignmentHorizontalLine = RetEle
          Dim NewSeg As New Segment
          NewSeg.BegPnt = SupExtPoint2d.To3D(RetLin.StartPoint)
          NewSeg.EndPnt = SupExtPoint2d.To3D(RetLin.EndPoint)
          ' Straight segments have bulge 0.
          NewSeg.BulFac = 0
          SegLst.Add(NewSeg)
        ElseIf RetEle.ElementType = HAElementType.SPIRAL Then
          Dim RetSco As AlignmentHorizontalSCS = RetEle
        End If
        RetEle = RetAli.HAElement(RetEle.NextElementId)
      End While
      RetVal = SegmentList.ToPolyline(SegLst)
      RetAli.Dispose()
    End If
    Return RetVal

  End Function
  ''' <summary>
  ''' Returns the plan point at a station, or at a perpendicular offset from it, as northing (Y) and
  ''' easting (X).
  ''' </summary>
  Public Function PointLocation(AliOid As ObjectId, StaVal As Double, OfsVal As Double, ByRef RetNor As Double, ByRef RetEas As Double) As Boolean
    Dim RetVal As Boolean = False
    Using RetAli As AlignmentHorizontal = AliOid.GetObject(OpenMode.ForRead)
      If OfsVal.Equals(0) Then
        '-----Return location on alignment
        Dim RetLoc As Point2d = RetAli.GetPointAtStation(StaVal)
        RetNor = RetLoc.Y
        RetEas = RetLoc.X
        RetVal = True
      Else
        '-----Return offset location
        Dim DeltaPrm As Double = 0.01
        Dim BrgAli As Double = 0
        Dim LocAli As Point3d = SupExtPoint2d.To3D(RetAli.GetPointAtStation(StaVal))
        Dim PrmAli As Double = RetAli.GetParameterAtPoint(LocAli)
        ' At the start there is nothing behind the station, so the sample point is taken ahead of
        ' it.
        If SupGenDouble.RoundTo(PrmAli, 2).Equals(0) Then '-is start
          Dim ParTmp As Double = PrmAli + DeltaPrm
          Dim PntTmp As Point3d = RetAli.GetPointAtParameter(ParTmp)
          BrgAli = SupGenMath.Azimuth(LocAli, PntTmp)
        ElseIf PrmAli + DeltaPrm > RetAli.EndParam Then '-is end
          Dim ParTmp As Double = PrmAli - DeltaPrm
          Dim PntTmp As Point3d = RetAli.GetPointAtParameter(ParTmp)
          BrgAli = SupGenMath.Azimuth(PntTmp, LocAli)
        Else
          Dim ParTmp As Double = PrmAli + DeltaPrm
          Dim PntTmp As Point3d = RetAli.GetPointAtParameter(ParTmp)
          BrgAli = SupGenMath.Azimuth(LocAli, PntTmp)
        End If
        ' Adding 90 to the forward bearing turns the offset perpendicular to the alignment;
        ' positive and negative OfsVal fall on opposite sides.
        Dim LocOfs As Point3d = SupExtPoint3d.PointPolar(LocAli, BrgAli + 90, OfsVal)
        RetNor = LocOfs.Y
        RetEas = LocOfs.X
        RetVal = True

      End If
    End Using

    Return RetVal

  End Function
  ''' <summary>
  ''' Finds polylines whose DSMW_CENREL extended data holds a handle pointing at this alignment,
  ''' keyed by the text in that same data.
  ''' </summary>
  Public Function RelatedFigures(AliOid As ObjectId) As Dictionary(Of String, ObjectId)

    Dim RetDic As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
    Dim FilLst As New List(Of TypedValue)
    FilLst.Add(New TypedValue(0, "POLYLINE,LWPOLYLINE"))
    ' Group code 1001 restricts the selection to entities that carry extended data for this
    ' application name.
    FilLst.Add(New TypedValue(1001, "DSMW_CENREL"))
    Dim Filter As New SelectionFilter(FilLst.ToArray)
    Dim Result As PromptSelectionResult
    Result = SupExtEditor.ActEdt.SelectAll(Filter)
    If Result.Status = PromptStatus.OK Then
      For Each RetOid As ObjectId In Result.Value.GetObjectIds
        Dim CenTxt As String = ""
        Dim CenOid As ObjectId = ObjectId.Null
        Dim RetEnt As Entity = RetOid.GetObject(OpenMode.ForRead)
        For Each RetTyp As TypedValue In RetEnt.GetXDataForApplication("DSMW_CENREL")
          ' Code 1000 holds the key text (the last one wins if several are present); code 1005
          ' holds a database handle, converted to an ObjectId for comparison.
          If RetTyp.TypeCode = 1000 Then
            CenTxt = CType(RetTyp.Value, String)
          ElseIf RetTyp.TypeCode = 1005 Then
            Dim TemOid As ObjectId = SupExtObjectId.ObjMix2Oid(RetTyp.Value)
            If TemOid.Equals(AliOid) Then
              CenOid = RetOid
            End If
          End If
        Next
        ' Only polylines with both a non-empty key and a matching handle are returned; a repeated
        ' key makes Add throw.
        If SupExtStrings.IsValid(CenTxt) AndAlso CenOid.IsValid Then
          RetDic.Add(CenTxt, CenOid)
        End If
        RetEnt.Dispose()
      Next
    End If

    Return RetDic

  End Function
  ''' <summary>
  ''' Asks the user to pick one horizontal alignment and echoes its name and station range with two
  ''' decimals; a cancelled prompt returns a default AlignInfo with ValAli False.
  ''' </summary>
  Public Function SelectAlignment() As AlignInfo

    Dim RetVal As New AlignInfo
    Dim CapSel As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
    CapSel.SetRejectMessage(vbLf & "DS> Selection Error !")
    CapSel.AddAllowedClass(GetType(AlignmentHorizontal), True)
    Dim CapRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(CapSel)
    If CapRes.Status = PromptStatus.OK Then
      Dim VorOid As ObjectId = CapRes.ObjectId
      Using trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        RetVal = GetInfo(VorOid)
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Alignment: " & RetVal.AliNam & " (" & RetVal.BegSta.ToString("0.00") & " > " & RetVal.EndSta.ToString("0.00") & ")", True)
      End Using
    End If

    Return RetVal

  End Function
  ''' <summary>
  ''' Lets the user select any number of alignments; when the selection returns no set the list
  ''' comes back empty.
  ''' </summary>
  Public Function SelectAlignments() As List(Of ObjectId)

    Dim RetVal As New List(Of ObjectId)
    Dim FilLst As New List(Of TypedValue)
    FilLst.Add(New TypedValue(0, "BsysCvDbAlignment"))
    Dim Filter As New SelectionFilter(FilLst.ToArray)
    Dim Result As PromptSelectionResult
    Result = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(FilLst.ToArray))
    If Not (Result.Value Is Nothing) Then
      RetVal.AddRange(Result.Value.GetObjectIds)
    End If
    Return RetVal

  End Function
  ''' <summary>
  ''' The alignment id is not used; every alignment gets the same default station format.
  ''' </summary>
  Public Function StationFormat(AliOid As ObjectId) As String

    Return MapDefault.AliStaFmt

  End Function
  ''' <summary>
  ''' Converts a plan point to station and signed offset, returning False if the alignment throws
  ''' InvalidOperationException.
  ''' </summary>
  Public Function StationOffset(AliOid As ObjectId, ChkNor As Double, ChkEas As Double, ByRef RetSta As Double, ByRef RetOfs As Double) As Boolean

    Dim RetVal As Boolean = False
    RetSta = 0
    RetOfs = 0
    Using RetAli As AlignmentHorizontal = AliOid.GetObject(OpenMode.ForRead)
      Try
        ' Points equal to the start or end point to six decimals are answered directly: station 0
        ' at the start and EndSta from GetInfo at the end, both with offset 0.
        If SupGenDouble.RoundTo(ChkEas, 6).Equals(SupGenDouble.RoundTo(RetAli.StartPoint.X, 6)) Then
          If SupGenDouble.RoundTo(ChkNor, 6).Equals(SupGenDouble.RoundTo(RetAli.StartPoint.Y, 6)) Then
            RetSta = 0
            RetOfs = 0
            RetVal = True
            Exit Try
          End If
        End If
        If SupGenDouble.RoundTo(ChkEas, 6).Equals(SupGenDouble.RoundTo(RetAli.EndPoint.X, 6)) Then
          If SupGenDouble.RoundTo(ChkNor, 6).Equals(SupGenDouble.RoundTo(RetAli.EndPoint.Y, 6)) Then
            Dim aliinf As AlignInfo = GetInfo(AliOid)
            RetSta = aliinf.EndSta
            RetOfs = 0
            RetVal = True
            Exit Try
          End If
        End If
        ' The offset from this call is then given its sign by testing which side of the alignment
        ' direction the point lies on.
        RetAli.GetStationOffsetAtPoint(New Point2d(ChkEas, ChkNor), RetSta, RetOfs)
        'Need to check the offset sign
        'Get point at station
        Dim ptnow As New Point3d(ChkEas, ChkNor, 0)
        Dim y1, x1 As Double
        Dim StaOne As Double = RetSta
        ' Two points 0.1 apart are sampled from the found station forward; if that would pass the
        ' end, the pair is shifted back. Example: EndSta 500 and RetSta 499.95 give samples at
        ' 499.85 and 499.95.
        If RetSta + 0.1 > GetInfo(AliOid).EndSta Then StaOne = RetSta - 0.1
        PointLocation(AliOid, StaOne + 0, 0, y1, x1)
        Dim pt1 As New Point3d(x1, y1, 0)
        PointLocation(AliOid, StaOne + 0.1, 0, y1, x1)
        Dim pt2 As New Point3d(x1, y1, 0)
        ' A result of -1 from WhichSide flips the offset to negative; any other result keeps it as
        ' returned.
        Dim k As Integer = SupExtPoint3d.WhichSide(ptnow, pt1, pt2)
        If k = -1 Then RetOfs = -RetOfs
        RetVal = True
      Catch ex As InvalidOperationException
        '-----Invalid Operation Exception (very sporadic: Point precedes alignment. Station must be GT start station)
      End Try
    End Using

    Return RetVal

  End Function
  ''' <summary>
  ''' Writes a minimal LandXML document with one alignment whose CoordGeom has a Line or Curve for
  ''' each consecutive vertex pair, plus an optional profile.
  ''' </summary>
  Private Sub AlignmentWriteXml(XmlFil As String, VtxLst As List(Of Vertex3d), AliNam As String, BegSta As Double, Optional PviLst As List(Of Point2d) = Nothing)

    Using trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Using writer As New StreamWriter(XmlFil, False, Encoding.Default)
        writer.WriteLine("<?xml version=" & SupExtStrings.InQuotes("1.0", Chr(34)) & "?>")
        writer.WriteLine("<LandXML xmlns=" & SupExtStrings.InQuotes("http://www.landxml.org/schema/LandXML-1.2", Chr(34)) & " xmlns:xsi=" & SupExtStrings.InQuotes("http://www.w3.org/2001/XMLSchema-instance", Chr(34)) & " xsi:schemaLocation=" & SupExtStrings.InQuotes("http://www.landxml.org/schema/LandXML-1.0/LandXML-1.0.Xsd", Chr(34)) & " version=" & SupExtStrings.InQuotes("1.0", Chr(34)) & " date=" & SupExtStrings.InQuotes("2005-03-01", Chr(34)) & " time=" & SupExtStrings.InQuotes("15:12:52", Chr(34)) & " readOnly=" & SupExtStrings.InQuotes("false", Chr(34)) & " language=" & SupExtStrings.InQuotes("English", Chr(34)) & ">")
        writer.WriteLine(StrDup(2, " ") & "<Alignments>")
        ' Escaped because the name goes into single-quoted attributes, where an apostrophe or
        ' angle bracket would break the XML.
        AliNam = SecurityElement.Escape(AliNam)
        ' Length is the total length of the vertex chain and staStart the given begin station,
        ' both written with invariant culture so the decimal separator is always a point.
        writer.WriteLine(StrDup(4, " ") & "<Alignment name='" & AliNam & "' staStart='" & BegSta.ToString(CultureInfo.InvariantCulture) & "' length='" & Vertex3dList.Length(VtxLst).ToString(CultureInfo.InvariantCulture) & "'>")
        writer.WriteLine(StrDup(6, " ") & "<CoordGeom>")
        ' Segment i runs from vertex i to vertex i+1 and takes the bulge of vertex i; n vertices
        ' give n-1 elements, e.g. 3 vertices give 2.
        For i = 0 To VtxLst.Count - 2
          Dim VtxBeg As Point3d = VtxLst(i + 0).Point
          Dim VtxEnd As Point3d = VtxLst(i + 1).Point
          Dim VtxBul As Double = VtxLst(i).Bulge
          If VtxBul.Equals(0) Then '-----Line
            writer.WriteLine(StrDup(8, " ") & "<Line>")
            ' Coordinates are written Y first then X, the northing-easting order LandXML expects.
            writer.WriteLine(StrDup(10, " ") & "<Start>" & VtxBeg.Y.ToString("F8", CultureInfo.InvariantCulture) & " " & VtxBeg.X.ToString("F8", CultureInfo.InvariantCulture) & "</Start>")
            writer.WriteLine(StrDup(10, " ") & "<End>" & VtxEnd.Y.ToString("F8", CultureInfo.InvariantCulture) & " " & VtxEnd.X.ToString("F8", CultureInfo.InvariantCulture) & "</End>")
            writer.WriteLine(StrDup(8, " ") & "</Line>")
          Else '-----Curve
            Using CirArc As CircularArc3d = CircularArcBy.ChordBulge(SupExtPoint2d.To3D(SupExtPoint3d.To2D(VtxBeg)), SupExtPoint2d.To3D(SupExtPoint3d.To2D(VtxEnd)), VtxBul, SupExtCircularArc.ArcDirFromBulge(VtxBul))
              ' Rotation comes from the arc's direction and the radius from the arc rebuilt from
              ' chord and bulge.
              writer.WriteLine(StrDup(8, " ") & "<Curve rot='" & IIf(SupExtCircularArc.Clockwise(CirArc), "cw", "ccw") & "' radius='" & CirArc.Radius.ToString(CultureInfo.InvariantCulture) & "' crvType='arc'>")
              writer.WriteLine(StrDup(10, " ") & "<Start>" & VtxBeg.Y.ToString("F8", CultureInfo.InvariantCulture) & " " & VtxBeg.X.ToString("F8", CultureInfo.InvariantCulture) & "</Start>")
              writer.WriteLine(StrDup(10, " ") & "<Center>" & CirArc.Center.Y.ToString("F8", CultureInfo.InvariantCulture) & " " & CirArc.Center.X.ToString("F8", CultureInfo.InvariantCulture) & "</Center>")
              writer.WriteLine(StrDup(10, " ") & "<End>" & VtxEnd.Y.ToString("F8", CultureInfo.InvariantCulture) & " " & VtxEnd.X.ToString("F8", CultureInfo.InvariantCulture) & "</End>")
              writer.WriteLine(StrDup(8, " ") & "</Curve>")
            End Using
          End If
        Next
        writer.WriteLine(StrDup(6, " ") & "</CoordGeom>")
        If Not PviLst Is Nothing Then '-----Add profile info
          ' The profile is written only when there is one PVI per vertex; otherwise it is silently
          ' left out.
          If PviLst.Count = VtxLst.Count Then '-----Add profile
            writer.WriteLine(StrDup(4, " ") & "<Profile name='" & AliNam & "'>")
            writer.WriteLine(StrDup(6, " ") & "<ProfAlign name='PVI List - " & AliNam & "'>")
            For Each VtxPnt As Point2d In PviLst
              ' PVI values are written X then Y, unlike the plan coordinates above.
              writer.WriteLine(StrDup(8, " ") & "<PVI>" & VtxPnt.X.ToString(CultureInfo.InvariantCulture) & " " & VtxPnt.Y.ToString(CultureInfo.InvariantCulture) & "</PVI>")
            Next
            writer.WriteLine(StrDup(6, " ") & "</ProfAlign>")
            writer.WriteLine(StrDup(4, " ") & "</Profile>")
          End If
        End If
        writer.WriteLine(StrDup(4, " ") & "</Alignment>")
        writer.WriteLine(StrDup(2, " ") & "</Alignments>")
        writer.WriteLine("</LandXML>")
        writer.Close()
      End Using
      trans.Commit()
    End Using

  End Sub
End Module
