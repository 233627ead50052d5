Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Helpers for lists of segments: finding and adding sides once, cutting them at boundaries and
''' joining them end to end into point chains (contours, pipe runs, TIN borders).
''' </summary>
''' <remarks>Points are matched in plan, within MchTol.</remarks>
Public Module SegmentList

    ''' <summary>Plan distance under which two segment ends are the same point.</summary>
    Private Const MchTol As Double = 0.0001

#Region "Helpers"

    Private Function SamPnt(ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Boolean
        Return SupExtPoint3d.FuzzEquals(PntOne, PntTwo, False, MchTol)
    End Function

    ''' <summary>Grid key of a point in plan, so that ends can be looked up without a search.</summary>
    Private Function PntKey(ByVal KeyPnt As Point3d) As Tuple(Of Long, Long)
        Return Tuple.Create(CLng(Math.Round(KeyPnt.X / MchTol)), CLng(Math.Round(KeyPnt.Y / MchTol)))
    End Function

    ''' <summary>Where two plan segments cross: the factor along the first, or -1 when they do not.</summary>
    Private Function CrossFactor(ByVal BegOne As Point3d, ByVal EndOne As Point3d, ByVal BegTwo As Point3d, ByVal EndTwo As Point3d) As Double
        Dim DxOne As Double = EndOne.X - BegOne.X, DyOne As Double = EndOne.Y - BegOne.Y
        Dim DxTwo As Double = EndTwo.X - BegTwo.X, DyTwo As Double = EndTwo.Y - BegTwo.Y
        Dim DenVal As Double = DxOne * DyTwo - DyOne * DxTwo
        If Math.Abs(DenVal) < 0.000000000001 Then Return -1
        Dim FacOne As Double = ((BegTwo.X - BegOne.X) * DyTwo - (BegTwo.Y - BegOne.Y) * DxTwo) / DenVal
        Dim FacTwo As Double = ((BegTwo.X - BegOne.X) * DyOne - (BegTwo.Y - BegOne.Y) * DxOne) / DenVal
        If FacOne < 0 OrElse FacOne > 1 OrElse FacTwo < 0 OrElse FacTwo > 1 Then Return -1
        Return FacOne
    End Function

    ''' <summary>Takes the next unused segment that meets a point; FarPnt is the end it leads to.</summary>
    Private Function NextAt(ByVal SegLst As List(Of Segment), ByVal EndDic As Dictionary(Of Tuple(Of Long, Long), List(Of Integer)), ByVal UseFlg() As Boolean, ByVal AtPnt As Point3d, ByRef FarPnt As Point3d) As Boolean
        Dim AtKey = PntKey(AtPnt)
        ' The neighbouring cells too: ends within MchTol may fall either side of a cell edge.
        Dim SegIds = From KeyX In {AtKey.Item1 - 1, AtKey.Item1, AtKey.Item1 + 1} From KeyY In {AtKey.Item2 - 1, AtKey.Item2, AtKey.Item2 + 1}
                     Where EndDic.ContainsKey(Tuple.Create(KeyX, KeyY)) From SegIdx In EndDic(Tuple.Create(KeyX, KeyY)) Select SegIdx
        For Each SegIdx As Integer In SegIds.ToList()
            If UseFlg(SegIdx) Then Continue For
            Dim CurSeg As Segment = SegLst(SegIdx)
            If SamPnt(CurSeg.BegPnt, AtPnt) Then
                FarPnt = CurSeg.EndPnt
            ElseIf SamPnt(CurSeg.EndPnt, AtPnt) Then
                FarPnt = CurSeg.BegPnt
            Else
                Continue For
            End If
            UseFlg(SegIdx) = True
            Return True
        Next
        Return False
    End Function

#End Region

#Region "Search & Add"

    ''' <summary>True when a segment of the list joins the two points, either way round.</summary>
    Public Function Contains(ByVal SegLst As List(Of Segment), ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Boolean
        For Each CurSeg As Segment In SegLst
            If SamPnt(CurSeg.BegPnt, PntOne) AndAlso SamPnt(CurSeg.EndPnt, PntTwo) Then Return True
            If SamPnt(CurSeg.BegPnt, PntTwo) AndAlso SamPnt(CurSeg.EndPnt, PntOne) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Adds the segment unless the list already joins its two points.</summary>
    Public Sub CheckAdd(ByVal SegLst As List(Of Segment), ByVal NewSeg As Segment)
        If Not Contains(SegLst, NewSeg.BegPnt, NewSeg.EndPnt) Then SegLst.Add(NewSeg)
    End Sub

#End Region

#Region "Boundaries"

    ''' <summary>
    ''' Cuts every segment where it crosses a side of the ring, so that each piece lies wholly on
    ''' one side of it. Cut points take the segment's elevation at that place.
    ''' </summary>
    Public Sub BreakCrossing(ByVal SegLst As List(Of Segment), ByVal BndPts As List(Of Point3d))
        If BndPts Is Nothing OrElse BndPts.Count < 2 Then Exit Sub
        Dim NewLst As New List(Of Segment)(SegLst.Count)
        For Each CurSeg As Segment In SegLst
            Dim FacLst As New List(Of Double)
            For BndIdx As Integer = 0 To BndPts.Count - 2
                Dim CutFac As Double = CrossFactor(CurSeg.BegPnt, CurSeg.EndPnt, BndPts(BndIdx), BndPts(BndIdx + 1))
                ' Crossings at the very ends cut nothing off.
                If CutFac > 0.000001 AndAlso CutFac < 0.999999 AndAlso Not FacLst.Contains(CutFac) Then FacLst.Add(CutFac)
            Next
            If FacLst.Count = 0 Then
                NewLst.Add(CurSeg)
                Continue For
            End If
            FacLst.Sort()
            Dim PrvPnt As Point3d = CurSeg.BegPnt
            For Each CutFac As Double In FacLst
                Dim CutPnt As Point3d = SupExtPoint3d.PartWayTo(CurSeg.BegPnt, CurSeg.EndPnt, CutFac)
                NewLst.Add(New Segment(PrvPnt, CutPnt) With {.TagDbl = CurSeg.TagDbl, .EndInd = CurSeg.EndInd})
                PrvPnt = CutPnt
            Next
            NewLst.Add(New Segment(PrvPnt, CurSeg.EndPnt) With {.TagDbl = CurSeg.TagDbl, .EndInd = CurSeg.EndInd})
        Next
        SegLst.Clear()
        SegLst.AddRange(NewLst)
    End Sub

    ''' <summary>
    ''' Drops the segments that lie outside the outer boundaries (key 1) or inside an inner
    ''' boundary (key 2); each is judged by its middle point, so cut them first with BreakCrossing.
    ''' </summary>
    Public Sub CleanupBounds(ByVal SegLst As List(Of Segment), ByVal BndCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))))
        If BndCol Is Nothing OrElse BndCol.Count = 0 Then Exit Sub
        Dim OutLst As List(Of List(Of Point3d)) = BndCol.Where(Function(b) b.Key = 1).Select(Function(b) b.Value).ToList()
        Dim InnLst As List(Of List(Of Point3d)) = BndCol.Where(Function(b) b.Key = 2).Select(Function(b) b.Value).ToList()
        SegLst.RemoveAll(Function(CurSeg)
                             Dim MidPnt As Point3d = CurSeg.MidPnt
                             If OutLst.Count > 0 AndAlso Not OutLst.Any(Function(r) SupExtPoint3d.Encloses(r, MidPnt)) Then Return True
                             Return InnLst.Any(Function(r) SupExtPoint3d.Encloses(r, MidPnt))
                         End Function)
    End Sub

#End Region

#Region "Joining"

    ''' <summary>
    ''' Joins the segments end to end into chains of points. A chain ends where no other segment
    ''' meets it (a closed one repeats its first point at the end). The chains come longest first
    ''' in plan, so Item(0) is the main run or the outer ring.
    ''' </summary>
    Public Function JoinVectors(ByVal SegLst As List(Of Segment)) As List(Of List(Of Point3d))
        Dim RetLst As New List(Of List(Of Point3d))
        If SegLst Is Nothing OrElse SegLst.Count = 0 Then Return RetLst

        ' Ends by grid key: the segments that start or end there.
        Dim EndDic As New Dictionary(Of Tuple(Of Long, Long), List(Of Integer))
        For SegIdx As Integer = 0 To SegLst.Count - 1
            For Each EndPnt As Point3d In {SegLst(SegIdx).BegPnt, SegLst(SegIdx).EndPnt}
                Dim EndKey = PntKey(EndPnt)
                If Not EndDic.ContainsKey(EndKey) Then EndDic.Add(EndKey, New List(Of Integer))
                EndDic(EndKey).Add(SegIdx)
            Next
        Next

        Dim UseFlg(SegLst.Count - 1) As Boolean
        For SegIdx As Integer = 0 To SegLst.Count - 1
            If UseFlg(SegIdx) Then Continue For
            UseFlg(SegIdx) = True
            Dim ChnLst As New List(Of Point3d) From {SegLst(SegIdx).BegPnt, SegLst(SegIdx).EndPnt}
            Dim FarPnt As Point3d
            ' Forward from the end, then backward from the start.
            Do While Not (ChnLst.Count > 2 AndAlso SamPnt(ChnLst(0), ChnLst(ChnLst.Count - 1))) AndAlso NextAt(SegLst, EndDic, UseFlg, ChnLst(ChnLst.Count - 1), FarPnt)
                ChnLst.Add(FarPnt)
            Loop
            Do While Not (ChnLst.Count > 2 AndAlso SamPnt(ChnLst(0), ChnLst(ChnLst.Count - 1))) AndAlso NextAt(SegLst, EndDic, UseFlg, ChnLst(0), FarPnt)
                ChnLst.Insert(0, FarPnt)
            Loop
            RetLst.Add(ChnLst)
        Next

        Return RetLst.OrderByDescending(Function(c) SupExtPoint3d.Length(c, False)).ToList()
    End Function

    ''' <summary>
    ''' A polyline through the segments in their order: each segment's start with its bulge, then
    ''' the end of the last one; at the elevation of the first point.
    ''' </summary>
    Public Function ToPolyline(ByVal SegLst As List(Of Segment)) As Polyline
        If SegLst Is Nothing OrElse SegLst.Count = 0 Then Return Nothing
        Dim NewPln As New Polyline(SegLst.Count + 1)
        NewPln.SetDatabaseDefaults()
        For SegIdx As Integer = 0 To SegLst.Count - 1
            NewPln.AddVertexAt(SegIdx, SupExtPoint3d.To2D(SegLst(SegIdx).BegPnt), SegLst(SegIdx).BulFac, 0.0, 0.0)
        Next
        NewPln.AddVertexAt(SegLst.Count, SupExtPoint3d.To2D(SegLst(SegLst.Count - 1).EndPnt), 0.0, 0.0, 0.0)
        NewPln.Elevation = SegLst(0).BegPnt.Z
        Return NewPln
    End Function

#End Region

#Region "Crossings"
    ''' <summary>
    ''' True when two segments of the list cross in plan. Segments that only meet at their ends
    ''' (e.g. a fan of vectors from one vertex) do not count.
    ''' </summary>
    <Extension>
    Public Function HasIntersects(ByVal SegLst As List(Of Segment)) As Boolean
        For OneIdx As Integer = 0 To SegLst.Count - 2
            For TwoIdx As Integer = OneIdx + 1 To SegLst.Count - 1
                If SegCross(SegLst(OneIdx), SegLst(TwoIdx)) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>True when the two segments cross strictly inside both (plan).</summary>
    Private Function SegCross(ByVal SegOne As Segment, ByVal SegTwo As Segment) As Boolean
        Dim DltOne As Vector2d = New Point2d(SegOne.EndPnt.X, SegOne.EndPnt.Y) - New Point2d(SegOne.BegPnt.X, SegOne.BegPnt.Y)
        Dim DltTwo As Vector2d = New Point2d(SegTwo.EndPnt.X, SegTwo.EndPnt.Y) - New Point2d(SegTwo.BegPnt.X, SegTwo.BegPnt.Y)
        Dim DenVal As Double = DltOne.X * DltTwo.Y - DltOne.Y * DltTwo.X
        If Math.Abs(DenVal) < 0.000000000001 Then Return False
        Dim BegDx As Double = SegTwo.BegPnt.X - SegOne.BegPnt.X, BegDy As Double = SegTwo.BegPnt.Y - SegOne.BegPnt.Y
        Dim FacOne As Double = (BegDx * DltTwo.Y - BegDy * DltTwo.X) / DenVal
        Dim FacTwo As Double = (BegDx * DltOne.Y - BegDy * DltOne.X) / DenVal
        Dim EpsVal As Double = 0.000001
        Return FacOne > EpsVal AndAlso FacOne < 1 - EpsVal AndAlso FacTwo > EpsVal AndAlso FacTwo < 1 - EpsVal
    End Function
#End Region

End Module
