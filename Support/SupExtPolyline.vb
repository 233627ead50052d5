Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For (Light Weight) Polylines
''' </summary>
Public Module SupExtPolyline

    ''' <summary>Twice the signed plan area: shoelace over the chords plus the arc segments
    ''' (positive counter-clockwise).</summary>
    Private Function DblAre(ByVal WrkPln As Polyline) As Double
        Dim AreSum As Double = 0
        Dim VtxCnt As Integer = WrkPln.NumberOfVertices
        Dim SegCnt As Integer = If(WrkPln.Closed, VtxCnt, VtxCnt - 1)
        For SegIdx As Integer = 0 To SegCnt - 1
            Dim BegPnt As Point2d = WrkPln.GetPoint2dAt(SegIdx), EndPnt As Point2d = WrkPln.GetPoint2dAt((SegIdx + 1) Mod VtxCnt)
            AreSum += BegPnt.X * EndPnt.Y - EndPnt.X * BegPnt.Y
            Dim BulFac As Double = WrkPln.GetBulgeAt(SegIdx)
            If BulFac <> 0 Then
                Dim SwpAng As Double = 4.0 * Math.Atan(BulFac)
                Dim ChdLen As Double = BegPnt.GetDistanceTo(EndPnt)
                Dim RadLen As Double = ChdLen / (2.0 * Math.Sin(Math.Abs(SwpAng) / 2.0))
                AreSum += RadLen * RadLen * (SwpAng - Math.Sin(SwpAng))
            End If
        Next
        ' An open polyline is closed by the chord back to its start.
        If Not WrkPln.Closed AndAlso VtxCnt > 1 Then
            Dim BegPnt As Point2d = WrkPln.GetPoint2dAt(VtxCnt - 1), EndPnt As Point2d = WrkPln.GetPoint2dAt(0)
            AreSum += BegPnt.X * EndPnt.Y - EndPnt.X * BegPnt.Y
        End If
        Return AreSum
    End Function

    ''' <summary>
    ''' Makes the polyline run clockwise (reversed when it runs counter-clockwise)
    ''' </summary>
    <Extension()>
    Public Sub Clockwise(ByVal WrkPln As Polyline)
        If DblAre(WrkPln) > 0 Then Reverse(WrkPln)
    End Sub

    ''' <summary>
    ''' Reverses the direction of the polyline (bulges follow)
    ''' </summary>
    <Extension()>
    Public Sub Reverse(ByVal WrkPln As Polyline)
        WrkPln.ReverseCurve()
    End Sub

    ''' <summary>
    ''' Vertices and bulges of the polyline, index for index
    ''' </summary>
    <Extension()>
    Public Sub GetData(ByVal WrkPln As Polyline, ByRef VtxLst As List(Of Point3d), ByRef BlgLst As List(Of Double))
        VtxLst = New List(Of Point3d)
        BlgLst = New List(Of Double)
        For VtxIdx As Integer = 0 To WrkPln.NumberOfVertices - 1
            VtxLst.Add(WrkPln.GetPoint3dAt(VtxIdx))
            BlgLst.Add(WrkPln.GetBulgeAt(VtxIdx))
        Next
    End Sub

    ''' <summary>
    ''' Makes the vertex at (or the point of the outline nearest to) the given point the start of
    ''' a closed polyline; a point between vertices becomes a new vertex
    ''' </summary>
    <Extension()>
    Public Sub SetOrigin(ByVal WrkPln As Polyline, ByVal OrgPnt As Point3d)
        Dim VtxCnt As Integer = WrkPln.NumberOfVertices
        If VtxCnt < 2 Then Exit Sub
        Dim OnePnt As Point3d = WrkPln.GetClosestPointTo(OrgPnt, False)
        Dim PrmVal As Double = WrkPln.GetParameterAtPoint(OnePnt)
        Dim SegIdx As Integer = CInt(Math.Floor(PrmVal))
        Dim FrcVal As Double = PrmVal - SegIdx
        Dim StaIdx As Integer
        If FrcVal < 0.000000001 Then
            StaIdx = SegIdx Mod VtxCnt
        ElseIf FrcVal > 1 - 0.000000001 Then
            StaIdx = (SegIdx + 1) Mod VtxCnt
        Else
            ' Split the segment: each part of an arc keeps its share of the sweep.
            Dim BulFac As Double = WrkPln.GetBulgeAt(SegIdx)
            Dim SwpAng As Double = 4.0 * Math.Atan(BulFac)
            WrkPln.SetBulgeAt(SegIdx, Math.Tan(SwpAng * FrcVal / 4.0))
            WrkPln.AddVertexAt(SegIdx + 1, New Point2d(OnePnt.X, OnePnt.Y), Math.Tan(SwpAng * (1 - FrcVal) / 4.0), 0, 0)
            VtxCnt += 1
            StaIdx = SegIdx + 1
        End If
        If StaIdx = 0 OrElse Not WrkPln.Closed Then Exit Sub
        ' Turn the vertex list round so that StaIdx comes first.
        Dim VtxPnt As New List(Of Point2d), VtxBlg As New List(Of Double), BegWid As New List(Of Double), EndWid As New List(Of Double)
        For VtxIdx As Integer = 0 To VtxCnt - 1
            Dim SrcIdx As Integer = (StaIdx + VtxIdx) Mod VtxCnt
            VtxPnt.Add(WrkPln.GetPoint2dAt(SrcIdx)) : VtxBlg.Add(WrkPln.GetBulgeAt(SrcIdx))
            BegWid.Add(WrkPln.GetStartWidthAt(SrcIdx)) : EndWid.Add(WrkPln.GetEndWidthAt(SrcIdx))
        Next
        For VtxIdx As Integer = VtxCnt - 1 To 0 Step -1
            WrkPln.RemoveVertexAt(VtxIdx)
        Next
        For VtxIdx As Integer = 0 To VtxCnt - 1
            WrkPln.AddVertexAt(VtxIdx, VtxPnt(VtxIdx), VtxBlg(VtxIdx), BegWid(VtxIdx), EndWid(VtxIdx))
        Next
    End Sub

#Region "Vertices"
    ''' <summary>The index of the vertex nearest ChkPnt in plan, or -1 when none lies within TolDis.</summary>
    <Extension>
    Public Function IndexOf(ByVal WrkPln As Polyline, ByVal ChkPnt As Point3d, ByVal TolDis As Double) As Integer
        Dim BstIdx As Integer = -1, BstDis As Double = Double.MaxValue
        For VtxIdx As Integer = 0 To WrkPln.NumberOfVertices - 1
            Dim VtxPnt As Point2d = WrkPln.GetPoint2dAt(VtxIdx)
            Dim VtxDis As Double = VtxPnt.GetDistanceTo(New Point2d(ChkPnt.X, ChkPnt.Y))
            If VtxDis <= TolDis AndAlso VtxDis < BstDis Then
                BstIdx = VtxIdx
                BstDis = VtxDis
            End If
        Next
        Return BstIdx
    End Function
#End Region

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
