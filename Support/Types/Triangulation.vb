Imports Teigha.Geometry

''' <summary>Surface comparison results.</summary>
Public Class Triangulation

    ''' <summary>Cut and fill volumes and areas between a base and a compared surface.</summary>
    Public Structure VolResults
        Public CutVol As Double
        Public FilVol As Double
        Public CutAra As Double
        Public FilAra As Double
        Public FltAra As Double
        Public PriAra As Double
        Public SecAra As Double
        Public ValRes As Boolean
    End Structure

    ''' <summary>
    ''' Delaunay triangles of the points in plan (Bowyer-Watson; repeated places are used once, Z
    ''' is kept). With ClpRin the points are taken as a ring in their order and the triangles
    ''' outside that ring are dropped (a concave outline keeps its shape); without, the triangles
    ''' fill the convex hull.
    ''' </summary>
    Public Shared Function Triangulate(ByVal PntLst As List(Of Point3d), ByVal ClpRin As Boolean) As List(Of Triangle)
        Dim RetLst As New List(Of Triangle)
        Dim VtxLst As New List(Of Point3d)
        For Each CurPnt As Point3d In PntLst
            If Not VtxLst.Any(Function(v) v.X = CurPnt.X AndAlso v.Y = CurPnt.Y) Then VtxLst.Add(CurPnt)
        Next
        If VtxLst.Count < 3 Then Return RetLst

        ' A super triangle well around all points; its corners are indexes Count .. Count + 2.
        Dim MinX As Double = VtxLst.Min(Function(v) v.X), MaxX As Double = VtxLst.Max(Function(v) v.X)
        Dim MinY As Double = VtxLst.Min(Function(v) v.Y), MaxY As Double = VtxLst.Max(Function(v) v.Y)
        Dim SpnVal As Double = Math.Max(Math.Max(MaxX - MinX, MaxY - MinY), 1.0) * 20
        Dim MidX As Double = (MinX + MaxX) / 2, MidY As Double = (MinY + MaxY) / 2
        Dim AllPts As New List(Of Point3d)(VtxLst)
        AllPts.Add(New Point3d(MidX - SpnVal, MidY - SpnVal, 0))
        AllPts.Add(New Point3d(MidX + SpnVal, MidY - SpnVal, 0))
        AllPts.Add(New Point3d(MidX, MidY + SpnVal, 0))
        Dim SupIdx As Integer = VtxLst.Count

        ' Working triangles: corner indexes and circle (centre X, Y, radius squared).
        Dim TriIds As New List(Of Integer())
        Dim TriCir As New List(Of Double())
        Dim AddTri = Sub(IdxOne As Integer, IdxTwo As Integer, IdxThr As Integer)
                         Dim A As Point3d = AllPts(IdxOne), B As Point3d = AllPts(IdxTwo), C As Point3d = AllPts(IdxThr)
                         Dim DetVal As Double = 2 * (A.X * (B.Y - C.Y) + B.X * (C.Y - A.Y) + C.X * (A.Y - B.Y))
                         Dim SqA As Double = A.X * A.X + A.Y * A.Y, SqB As Double = B.X * B.X + B.Y * B.Y, SqC As Double = C.X * C.X + C.Y * C.Y
                         Dim CenX As Double = (SqA * (B.Y - C.Y) + SqB * (C.Y - A.Y) + SqC * (A.Y - B.Y)) / DetVal
                         Dim CenY As Double = (SqA * (C.X - B.X) + SqB * (A.X - C.X) + SqC * (B.X - A.X)) / DetVal
                         TriIds.Add({IdxOne, IdxTwo, IdxThr})
                         TriCir.Add({CenX, CenY, (A.X - CenX) ^ 2 + (A.Y - CenY) ^ 2})
                     End Sub
        AddTri(SupIdx, SupIdx + 1, SupIdx + 2)

        For PntIdx As Integer = 0 To VtxLst.Count - 1
            Dim NewPnt As Point3d = VtxLst(PntIdx)
            ' The triangles whose circle holds the point make a hole; its outline is the sides
            ' that only one of them has.
            Dim BadLst As New List(Of Integer)
            For TriIdx As Integer = 0 To TriIds.Count - 1
                Dim CirVal As Double() = TriCir(TriIdx)
                If (NewPnt.X - CirVal(0)) ^ 2 + (NewPnt.Y - CirVal(1)) ^ 2 < CirVal(2) Then BadLst.Add(TriIdx)
            Next
            Dim SidCnt As New Dictionary(Of Long, Integer)
            Dim SidLst As New List(Of Integer())
            For Each TriIdx As Integer In BadLst
                For SidIdx As Integer = 0 To 2
                    Dim IdxOne As Integer = TriIds(TriIdx)(SidIdx), IdxTwo As Integer = TriIds(TriIdx)((SidIdx + 1) Mod 3)
                    Dim SidKey As Long = CLng(Math.Min(IdxOne, IdxTwo)) << 32 Or CLng(Math.Max(IdxOne, IdxTwo))
                    If SidCnt.ContainsKey(SidKey) Then
                        SidCnt(SidKey) += 1
                    Else
                        SidCnt.Add(SidKey, 1)
                        SidLst.Add({IdxOne, IdxTwo})
                    End If
                Next
            Next
            For Each TriIdx As Integer In BadLst.OrderByDescending(Function(i) i)
                TriIds.RemoveAt(TriIdx)
                TriCir.RemoveAt(TriIdx)
            Next
            For Each SidIds As Integer() In SidLst
                Dim SidKey As Long = CLng(Math.Min(SidIds(0), SidIds(1))) << 32 Or CLng(Math.Max(SidIds(0), SidIds(1)))
                If SidCnt(SidKey) = 1 Then AddTri(SidIds(0), SidIds(1), PntIdx)
            Next
        Next

        For Each CurIds As Integer() In TriIds
            ' Triangles on a corner of the super triangle lie outside the points' hull.
            If CurIds.Any(Function(i) i >= SupIdx) Then Continue For
            Dim NewTri As New Triangle(AllPts(CurIds(0)), AllPts(CurIds(1)), AllPts(CurIds(2)), CurIds(0), CurIds(1), CurIds(2))
            If NewTri.Area2D = 0 Then Continue For
            If ClpRin AndAlso Not SupExtPoint3d.Encloses(VtxLst, NewTri.Mass()) Then Continue For
            RetLst.Add(NewTri)
        Next
        Return RetLst
    End Function


End Class
