' Tags drawing entities as section samples (DSMW_SECSMP) or sections (DSMW_SECSRC) by writing
' extended data, and finds them again by selecting all entities with that tag. Each tag stores the
' alignment's handle at item 2 and a series name at item 3, so every reader depends on the order
' that SetSampleInfo and SetSectionInfo write. GetSampleIds keys samples by station along the
' alignment. GetSectionInfo works out a section's station, offsets and elevation range from its
' vertices. ChooseSeriesName lets the user pick one of the series found on an alignment.
#Region "Imports"
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
#End Region

Module ComSections

#Region "Subroutines/Functions"

  Function GetSampleName(SmpOid As ObjectId) As String
    Return ""
  End Function

  ''' <summary>
  ''' Each sample whose alignment handle and series name (compared case-insensitively) match is
  ''' keyed by alignment start station plus the distance along the horizontal polyline to the
  ''' sample's second vertex. The SortedDictionary orders them by station, and two samples at the
  ''' same station make Add throw.
  ''' </summary>
  Function GetSampleIds(AliOid As ObjectId, SerNam As String, _
                       Optional SrtRev As Boolean = False) As Dictionary(Of Double, ObjectId)
    Dim RetVal As New SortedDictionary(Of Double, ObjectId)
    Dim ValLst As New List(Of TypedValue)
    ValLst.Add(New TypedValue(1001, "DSMW_SECSMP"))
    Dim SltFlt As New SelectionFilter(ValLst.ToArray)
    Dim SltRes As PromptSelectionResult = ActEdt().SelectAll(New SelectionFilter(ValLst.ToArray))
    If SltRes.Value IsNot Nothing Then
      Dim ObjInf As Alignments.AlignInfo = Alignments.GetInfo(AliOid)
      Dim AliPly As Polyline = ObjInf.HorOid.GetObject(OpenMode.ForRead)
      Dim FltCrv As Curve = Flattened(AliPly)
      For Each SmpOid As ObjectId In SltRes.Value.GetObjectIds()
        Dim SmpPly As Polyline = SmpOid.GetObject(OpenMode.ForRead)
        Dim RegApp As Array = SmpPly.GetXDataForApplication("DSMW_SECSMP").AsArray()
        If ObjInf.HorOid = ObjMix2Oid(CType(RegApp(2), TypedValue).Value) Then
          If SerNam.ToUpper = CType(RegApp(3), TypedValue).Value.ToString.ToUpper Then
            Dim SmpDst As Double = AliPly.GetDistAtPoint(SmpPly.GetPoint3dAt(1))
            RetVal.Add(ObjInf.BegSta + SmpDst, SmpOid)
          End If
        End If
      Next
    End If

    Dim SrtDic As New Dictionary(Of Double, ObjectId)
    Dim SrtLst As List(Of Double), OidLst As List(Of ObjectId)

    ' The stations are copied into a plain Dictionary in ascending order, or descending when
    ' SrtRev is set (10, 20, 30 becomes 30, 20, 10). Callers see that insertion order because a
    ' Dictionary that never has entries removed enumerates in insertion order.
    If Not SrtRev Then
      For Each KvpVal As KeyValuePair(Of Double, ObjectId) In RetVal
        SrtDic.Add(KvpVal.Key, KvpVal.Value)
      Next
    Else
      SrtLst = New List(Of Double)
      OidLst = New List(Of ObjectId)
      For Each KvpVal As KeyValuePair(Of Double, ObjectId) In RetVal
        SrtLst.Add(KvpVal.Key)
        OidLst.Add(KvpVal.Value)
      Next
      SrtLst.Reverse()
      OidLst.Reverse()

      For SrtInd As Integer = 0 To SrtLst.Count - 1
        SrtDic.Add(SrtLst(SrtInd), OidLst(SrtInd))
      Next
    End If

    Return SrtDic

  End Function

  Function GetSamplePoints(SmpOid As ObjectId, Optional FltPts As Boolean = False) As List(Of Point3d)
    Dim RetVal As New List(Of Point3d)
    Dim SmpPly As Polyline = SmpOid.GetObject(OpenMode.ForRead)
    RetVal.AddRange(SupExtCurve.Points(SmpPly))
    Return RetVal
  End Function

  ''' <summary>
  ''' Replaces the entity's DSMW_SECSMP extended data with the app name, version text "1.0", the
  ''' alignment handle and the series name, in that order. The entity must be open for write.
  ''' </summary>
  Sub SetSampleInfo(PrcEnt As Entity, SmpInf As SampleInfo)
    Using XtdBuf As New ResultBuffer
      XtdBuf.Add(New TypedValue(1001, "DSMW_SECSMP"))
      XtdBuf.Add(New TypedValue(1000, "1.0"))
      XtdBuf.Add(New TypedValue(1005, SmpInf.AliOid.Handle))
      XtdBuf.Add(New TypedValue(1000, SmpInf.SerNam))
      PrcEnt.XData = XtdBuf
    End Using
  End Sub

  Sub SetSampleName(SmpOid As ObjectId, NewNam As String)

  End Sub

  ''' <summary>
  ''' Returns every entity in the drawing that carries the section tag, or an empty list when
  ''' nothing is selected.
  ''' </summary>
  Function GetAllSectionIds(AliOid As ObjectId) As List(Of ObjectId)
    Dim RetVal As New List(Of ObjectId)
    Dim ValLst As New List(Of TypedValue)
    ValLst.Add(New TypedValue(1001, "DSMW_SECSRC"))
    Dim SltFlt As New SelectionFilter(ValLst.ToArray)
    Dim SltRes As PromptSelectionResult = ActEdt().SelectAll(New SelectionFilter(ValLst.ToArray))
    If SltRes.Value IsNot Nothing Then
      RetVal.AddRange(SltRes.Value.GetObjectIds)
    End If
    Return RetVal
  End Function

  ''' <summary>
  ''' Uses the same layout as SetSampleInfo with version text "2.0", so GetSectionInfo can read the
  ''' handle at item 2 and the series at item 3.
  ''' </summary>
  Sub SetSectionInfo(PrcEnt As Entity, SctInf As SectionInfo)
    Using XtdBuf As New ResultBuffer
      XtdBuf.Add(New TypedValue(1001, "DSMW_SECSRC"))
      XtdBuf.Add(New TypedValue(1000, "2.0"))
      XtdBuf.Add(New TypedValue(1005, SctInf.AliOid.Handle))
      XtdBuf.Add(New TypedValue(1000, SctInf.SerNam))
      PrcEnt.XData = XtdBuf
    End Using
  End Sub

  ''' <summary>
  ''' Reads back what SetSectionInfo wrote (alignment and series). With CalVal the station, offsets,
  ''' end points and elevation range come from the section's vertices against the alignment; the
  ''' station and centre are where the offsets change side (else the vertex nearest the alignment).
  ''' </summary>
  Function GetSectionInfo(PrcEnt As Entity, CalVal As Boolean) As SectionInfo
    Dim RetVal As New SectionInfo
    Dim XtdBuf As ResultBuffer = PrcEnt.GetXDataForApplication("DSMW_SECSRC")
    ' An entity without the section tag gets a default SectionInfo with a null alignment id.
    If XtdBuf Is Nothing Then Return RetVal
    Dim RegApp As Array = XtdBuf.AsArray()
    RetVal.AliOid = ObjMix2Oid(CType(RegApp(2), TypedValue).Value)
    RetVal.SerNam = CStr(CType(RegApp(3), TypedValue).Value)
    If CalVal AndAlso TypeOf PrcEnt Is Curve AndAlso RetVal.AliOid.IsValid Then
      Dim VtxLst As List(Of Point3d) = SupExtCurve.Points(CType(PrcEnt, Curve))
      Dim StaLst As New List(Of Double), OfsLst As New List(Of Double), PntLst As New List(Of Point3d)
      For Each CurPnt As Point3d In VtxLst
        Dim CurSta As Double, CurOfs As Double
        ' Arguments go in Y-then-X order. Vertices for which StationOffset reports failure are
        ' left out, so the begin and end values come from the first and last vertices that could
        ' be placed.
        If Alignments.StationOffset(RetVal.AliOid, CurPnt.Y, CurPnt.X, CurSta, CurOfs) Then
          StaLst.Add(CurSta) : OfsLst.Add(CurOfs) : PntLst.Add(CurPnt)
        End If
      Next
      If PntLst.Count = 0 Then Return RetVal
      RetVal.BegOfs = OfsLst(0) : RetVal.EndOfs = OfsLst(OfsLst.Count - 1)
      RetVal.BegPnt = PntLst(0) : RetVal.EndPnt = PntLst(PntLst.Count - 1)
      RetVal.MinElv = PntLst.Min(Function(p) p.Z) : RetVal.MaxElv = PntLst.Max(Function(p) p.Z)
      ' OrderBy is stable, so when two vertices are equally close to the alignment the earlier one
      ' becomes the fallback centre.
      Dim CenInx As Integer = Enumerable.Range(0, OfsLst.Count).OrderBy(Function(i) Math.Abs(OfsLst(i))).First
      RetVal.StaVal = StaLst(CenInx) : RetVal.CenPnt = PntLst(CenInx)
      For CurInx As Integer = 1 To OfsLst.Count - 1
        ' Only a strict change of sign counts as a crossing. A vertex lying exactly on the
        ' alignment has offset zero and has already been chosen as the fallback.
        If OfsLst(CurInx - 1) * OfsLst(CurInx) < 0 Then
          ' Offsets -4 and +6 put the centre 0.4 of the way along that segment.
          Dim CenFac As Double = OfsLst(CurInx - 1) / (OfsLst(CurInx - 1) - OfsLst(CurInx))
          ' Continuing that example with stations 100 and 110 gives a centre station of 100 + 10 ×
          ' 0.4 = 104. The centre point is interpolated the same way.
          RetVal.StaVal = StaLst(CurInx - 1) + (StaLst(CurInx) - StaLst(CurInx - 1)) * CenFac
          RetVal.CenPnt = PntLst(CurInx - 1) + (PntLst(CurInx) - PntLst(CurInx - 1)) * CenFac
          Exit For
        End If
      Next
    End If
    Return RetVal
  End Function

  ''' <summary>
  ''' Names are gathered from the tagged samples whose stored handle maps to the alignment, then
  ''' sorted.
  ''' </summary>
  Function GetSeriesNames(AliOid As ObjectId) As List(Of String)
    Dim RetVal As New List(Of String)
    Dim ValLst As New List(Of TypedValue)
    ValLst.Add(New TypedValue(1001, "DSMW_SECSMP"))
    Dim SltFlt As New SelectionFilter(ValLst.ToArray)
    Dim SltRes As PromptSelectionResult = ActEdt().SelectAll(New SelectionFilter(ValLst.ToArray))
    If SltRes.Value IsNot Nothing Then
      For Each Oid As ObjectId In SltRes.Value.GetObjectIds
        Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
        Dim RegApp As Array = Ent.GetXDataForApplication("DSMW_SECSMP").AsArray()
        If RegApp.Length > 0 AndAlso AliOid = ObjMix2Oid(CType(RegApp(2), TypedValue).Value) Then
          SupExtStrings.CheckAdd(RetVal, CStr(CType(RegApp(3), TypedValue).Value))
        End If
      Next
    End If
    ' Strings are sorted with the default culture-aware comparer.
    RetVal.Sort()
    Return RetVal
  End Function

  Function GetSeriesStations(CenNam As String, SerNam As String) As List(Of Double)
    Dim RetVal As New List(Of Double)
    Dim ValLst As New List(Of TypedValue)
    ValLst.Add(New TypedValue(1001, "DSMW_SECSRC"))
    Dim SltFlt As New SelectionFilter(ValLst.ToArray)
    Dim SltRes As PromptSelectionResult = ActEdt().SelectAll(New SelectionFilter(ValLst.ToArray))
    If SltRes.Value IsNot Nothing Then
      For Each Oid As ObjectId In SltRes.Value.GetObjectIds
        Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
        Dim RegApp As Array = Ent.GetXDataForApplication("DSMW_SECSRC").AsArray()
        If RegApp.Length > 0 Then
          If CenNam.ToUpper = CType(RegApp(2), TypedValue).Value.ToString.ToUpper Then
            If SerNam.ToUpper = CType(RegApp(3), TypedValue).Value.ToString.ToUpper Then
              SupGenDouble.CheckAdd(RetVal, CType(RegApp(4), TypedValue).Value.ToString.Replace("+", String.Empty).ToDouble)
            End If
          End If
        End If
      Next
    End If
    RetVal.Sort()
    Return RetVal
  End Function

  ''' <summary>
  ''' With a single series it is returned without asking. With none, or when the prompt is
  ''' cancelled, the result is an empty string.
  ''' </summary>
  Function ChooseSeriesName(AliOid As ObjectId) As String
    Dim RetVal As String = String.Empty, Cnt As Integer = 0
    Dim SerNams As List(Of String) = GetSeriesNames(AliOid)
    If SerNams.Count > 1 Then
      For Each SerNam As String In SerNams
        EchoString(ActEdt(), Format(Cnt + 1, "") + ". " + SerNam, True)
        Cnt += 1
      Next
      ' The list shown to the user is numbered from 1, so an entry of 2 picks SerNams(1). The
      ' prompt rejects zero and negative numbers, and a number above the count leaves the result
      ' empty.
      Dim GrpOpt As New PromptIntegerOptions(vbCrLf + "DS> Process Group:")
      GrpOpt.AllowZero = False
      GrpOpt.AllowNegative = False
      GrpOpt.DefaultValue = 1
      GrpOpt.UseDefaultValue = True
      Dim GrpRes As PromptIntegerResult = ActEdt().GetInteger(GrpOpt)
      If GrpRes.Status = PromptStatus.OK AndAlso GrpRes.Value <= SerNams.Count Then
        RetVal = SerNams(GrpRes.Value - 1)
      End If
    ElseIf SerNams.Count = 1 Then
      RetVal = SerNams(0)
    End If
    Return RetVal
  End Function

#End Region

#Region "Structures"

  ''' <summary>
  ''' SetSampleInfo stores only AliOid and SerNam. The other fields are never written to the
  ''' drawing.
  ''' </summary>
  Structure SampleInfo
    Dim AliOid As ObjectId
    Dim NamStr As String
    Dim DesStr As String
    Dim SerNam As String
    Dim StaVal As Double
    Dim BegOfs As Double
    Dim EndOfs As Double
    Dim BegPnt As Point3d
    Dim CenPnt As Point3d
    Dim EndPnt As Point3d
  End Structure

  ''' <summary>
  ''' GetSectionInfo fills AliOid and SerNam from the extended data. The station, offset, point and
  ''' elevation fields are filled only when values are calculated. NamStr and DesStr are not set
  ''' there.
  ''' </summary>
  Structure SectionInfo
    Dim AliOid As ObjectId
    Dim NamStr As String
    Dim DesStr As String
    Dim SerNam As String
    Dim StaVal As Double
    Dim BegOfs As Double
    Dim EndOfs As Double
    Dim BegPnt As Point3d
    Dim CenPnt As Point3d
    Dim EndPnt As Point3d
    Dim MinElv As Double
    Dim MaxElv As Double
  End Structure

#End Region

End Module
