Imports System.Runtime.CompilerServices
Imports Teigha.Geometry

''' <summary>
''' Helpers for lists of TIN triangles: which triangle holds a point, which ones border a
''' triangle, draping points on them and summary figures.
''' </summary>
Public Module TriangleList

    ''' <summary>The elevation given to a point that no triangle holds.</summary>
    Private Const NoElev As Double = -32767.0

#Region "Search"

    ''' <summary>The index of the first triangle that holds the point in plan, or -1.</summary>
    Public Function FindTriangleAt(ByVal TriLst As List(Of Triangle), ByVal ChkPnt As Point3d) As Integer
        For TriIdx As Integer = 0 To TriLst.Count - 1
            If TriLst(TriIdx).Encloses(ChkPnt) Then Return TriIdx
        Next
        Return -1
    End Function

    ''' <summary>The indexes of the triangles that share a side (two corners in plan) with triangle TriIdx.</summary>
    Public Function FindNeighbors(ByVal TriLst As List(Of Triangle), ByVal TriIdx As Integer) As List(Of Integer)
        Dim RetLst As New List(Of Integer)
        Dim CurPts As List(Of Point3d) = TriLst(TriIdx).Points
        For NgbIdx As Integer = 0 To TriLst.Count - 1
            If NgbIdx = TriIdx Then Continue For
            Dim ShrCnt As Integer = 0
            For Each NgbPnt As Point3d In TriLst(NgbIdx).Points
                If CurPts.Any(Function(p) SupExtPoint3d.FuzzEquals(p, NgbPnt, False, 0.000001)) Then ShrCnt += 1
            Next
            If ShrCnt >= 2 Then RetLst.Add(NgbIdx)
        Next
        Return RetLst
    End Function

#End Region

#Region "Elevations"

    ''' <summary>
    ''' Gives every point the elevation of the triangle under it. With SetNul a point off the
    ''' triangles gets -32767; without, it keeps its elevation.
    ''' </summary>
    ''' <remarks>The triangles are bucketed on a plan grid first, so each point only tests the
    ''' few triangles of its cell.</remarks>
    Public Sub ElevatePoints(ByVal TriLst As List(Of Triangle), ByVal PntLst As List(Of Point3d), ByVal SetNul As Boolean)
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Exit Sub
        If TriLst Is Nothing OrElse TriLst.Count = 0 Then
            If SetNul Then
                For PntIdx As Integer = 0 To PntLst.Count - 1
                    PntLst(PntIdx) = New Point3d(PntLst(PntIdx).X, PntLst(PntIdx).Y, NoElev)
                Next
            End If
            Exit Sub
        End If

        ' GRID OVER THE TRIANGLES' EXTENTS, ABOUT ONE TRIANGLE PER CELL
        Dim MinX As Double = Double.MaxValue, MinY As Double = Double.MaxValue
        Dim MaxX As Double = Double.MinValue, MaxY As Double = Double.MinValue
        For Each CurTri As Triangle In TriLst
            For Each TriPnt As Point3d In CurTri.Points
                MinX = Math.Min(MinX, TriPnt.X) : MaxX = Math.Max(MaxX, TriPnt.X)
                MinY = Math.Min(MinY, TriPnt.Y) : MaxY = Math.Max(MaxY, TriPnt.Y)
            Next
        Next
        Dim CelCnt As Integer = Math.Max(1, CInt(Math.Sqrt(TriLst.Count)))
        Dim CelWid As Double = Math.Max((MaxX - MinX) / CelCnt, 0.000001)
        Dim CelHgt As Double = Math.Max((MaxY - MinY) / CelCnt, 0.000001)
        Dim CelOf = Function(CrdVal As Double, MinVal As Double, CelSiz As Double) Math.Max(0, Math.Min(CelCnt - 1, CInt(Math.Floor((CrdVal - MinVal) / CelSiz))))

        Dim CelDic As New Dictionary(Of Integer, List(Of Triangle))
        For Each CurTri As Triangle In TriLst
            Dim TriPts As List(Of Point3d) = CurTri.Points
            Dim ColBeg As Integer = CelOf(TriPts.Min(Function(p) p.X), MinX, CelWid), ColEnd As Integer = CelOf(TriPts.Max(Function(p) p.X), MinX, CelWid)
            Dim RowBeg As Integer = CelOf(TriPts.Min(Function(p) p.Y), MinY, CelHgt), RowEnd As Integer = CelOf(TriPts.Max(Function(p) p.Y), MinY, CelHgt)
            For RowIdx As Integer = RowBeg To RowEnd
                For ColIdx As Integer = ColBeg To ColEnd
                    Dim CelKey As Integer = RowIdx * CelCnt + ColIdx
                    If Not CelDic.ContainsKey(CelKey) Then CelDic.Add(CelKey, New List(Of Triangle))
                    CelDic(CelKey).Add(CurTri)
                Next
            Next
        Next

        ' DRAPE EACH POINT
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim CurPnt As Point3d = PntLst(PntIdx)
            Dim NewElv As Double = If(SetNul, NoElev, CurPnt.Z)
            If CurPnt.X >= MinX AndAlso CurPnt.X <= MaxX AndAlso CurPnt.Y >= MinY AndAlso CurPnt.Y <= MaxY Then
                Dim CelKey As Integer = CelOf(CurPnt.Y, MinY, CelHgt) * CelCnt + CelOf(CurPnt.X, MinX, CelWid)
                If CelDic.ContainsKey(CelKey) Then
                    For Each CurTri As Triangle In CelDic(CelKey)
                        If CurTri.Encloses(CurPnt) Then
                            NewElv = CurTri.ElevationAt(CurPnt)
                            Exit For
                        End If
                    Next
                End If
            End If
            PntLst(PntIdx) = New Point3d(CurPnt.X, CurPnt.Y, NewElv)
        Next
    End Sub

#End Region

#Region "Statistics"

    ''' <summary>
    ''' Summary figures of the triangles by name: counts, plan and surface areas, side lengths
    ''' and slopes (percent), as text with two decimals.
    ''' </summary>
    Public Function Statistics(ByVal TriLst As List(Of Triangle)) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)
        RetDic.Add("TriangleCount", TriLst.Count.ToString)
        If TriLst.Count = 0 Then Return RetDic

        Dim AreLst As New List(Of Double), SidLst As New List(Of Double), SlpLst As New List(Of Double)
        Dim SurAre As Double = 0
        For Each CurTri As Triangle In TriLst
            AreLst.Add(CurTri.Area2D)
            SurAre += CurTri.Area3D
            SlpLst.Add(CurTri.Slope)
            SidLst.Add(SupGenMath.Distance(CurTri.PointA, CurTri.PointB, False))
            SidLst.Add(SupGenMath.Distance(CurTri.PointB, CurTri.PointC, False))
            SidLst.Add(SupGenMath.Distance(CurTri.PointC, CurTri.PointA, False))
        Next

        RetDic.Add("PlanArea", AreLst.Sum.ToString("F2"))
        RetDic.Add("SurfaceArea", SurAre.ToString("F2"))
        RetDic.Add("MinTriangleArea", AreLst.Min.ToString("F2"))
        RetDic.Add("MaxTriangleArea", AreLst.Max.ToString("F2"))
        RetDic.Add("AvgTriangleArea", AreLst.Average.ToString("F2"))
        RetDic.Add("MinSideLength", SidLst.Min.ToString("F2"))
        RetDic.Add("MaxSideLength", SidLst.Max.ToString("F2"))
        RetDic.Add("AvgSideLength", SidLst.Average.ToString("F2"))
        RetDic.Add("MinSlope", SlpLst.Min.ToString("F2"))
        RetDic.Add("MaxSlope", SlpLst.Max.ToString("F2"))
        RetDic.Add("AvgSlope", SlpLst.Average.ToString("F2"))
        ' Slope weighted by plan area: the mean grade of the whole surface.
        Dim AreSum As Double = AreLst.Sum
        If AreSum > 0 Then RetDic.Add("WeightedSlope", (Enumerable.Range(0, TriLst.Count).Sum(Function(i) SlpLst(i) * AreLst(i)) / AreSum).ToString("F2"))
        Return RetDic
    End Function

#End Region

#Region "Voronoi"

    ''' <summary>
    ''' The sides of the Voronoi (Thiessen) cells of a Delaunay triangulation: for every side two
    ''' triangles share, the segment joining their circle centres; for every outer side, a segment
    ''' from the triangle's circle centre square out through that side, as long as the side, marked
    ''' EndInd = -1 (open, to be extended). Centres are rounded to NumDec decimals.
    ''' </summary>
    <Extension()>
    Public Function Voronoi(ByVal TriLst As List(Of Triangle), ByVal NumDec As Integer) As List(Of Segment)
        Dim RetLst As New List(Of Segment)
        Dim CenLst As New List(Of Point3d)
        For Each CurTri As Triangle In TriLst
            CenLst.Add(SupExtPoint3d.Rounded(CircleCentre(CurTri), NumDec))
        Next

        ' Sides by their two corners (in plan, rounded), with the triangles that own them.
        Dim SidDic As New Dictionary(Of String, List(Of Integer))
        Dim SidKey = Function(PntOne As Point3d, PntTwo As Point3d)
                         Dim KeyOne As String = Math.Round(PntOne.X, 6).ToString("R") & "," & Math.Round(PntOne.Y, 6).ToString("R")
                         Dim KeyTwo As String = Math.Round(PntTwo.X, 6).ToString("R") & "," & Math.Round(PntTwo.Y, 6).ToString("R")
                         Return If(String.CompareOrdinal(KeyOne, KeyTwo) < 0, KeyOne & "|" & KeyTwo, KeyTwo & "|" & KeyOne)
                     End Function
        For TriIdx As Integer = 0 To TriLst.Count - 1
            Dim TriPts As List(Of Point3d) = TriLst(TriIdx).Points
            For SidIdx As Integer = 0 To 2
                Dim CurKey As String = SidKey(TriPts(SidIdx), TriPts((SidIdx + 1) Mod 3))
                If Not SidDic.ContainsKey(CurKey) Then SidDic.Add(CurKey, New List(Of Integer))
                SidDic(CurKey).Add(TriIdx)
            Next
        Next

        For TriIdx As Integer = 0 To TriLst.Count - 1
            Dim TriPts As List(Of Point3d) = TriLst(TriIdx).Points
            For SidIdx As Integer = 0 To 2
                Dim BegPnt As Point3d = TriPts(SidIdx), EndPnt As Point3d = TriPts((SidIdx + 1) Mod 3), OppPnt As Point3d = TriPts((SidIdx + 2) Mod 3)
                Dim OwnLst As List(Of Integer) = SidDic(SidKey(BegPnt, EndPnt))
                If OwnLst.Count > 1 Then
                    ' A shared side gives one segment, taken by its first owner.
                    If OwnLst(0) <> TriIdx Then Continue For
                    Dim NgbIdx As Integer = OwnLst(1)
                    If CenLst(TriIdx).IsEqualTo(CenLst(NgbIdx)) Then Continue For
                    RetLst.Add(New Segment(CenLst(TriIdx), CenLst(NgbIdx)))
                Else
                    ' An outer side: out from the centre, square to the side, away from the third corner.
                    Dim SidVec As Vector3d = New Vector3d(EndPnt.X - BegPnt.X, EndPnt.Y - BegPnt.Y, 0)
                    If SidVec.Length = 0 Then Continue For
                    Dim OutVec As New Vector3d(SidVec.Y, -SidVec.X, 0)
                    Dim MidPnt As Point3d = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)
                    If OutVec.DotProduct(New Vector3d(OppPnt.X - MidPnt.X, OppPnt.Y - MidPnt.Y, 0)) > 0 Then OutVec = OutVec.Negate()
                    Dim RayEnd As Point3d = CenLst(TriIdx) + OutVec.GetNormal() * SidVec.Length
                    RetLst.Add(New Segment(CenLst(TriIdx), RayEnd) With {.EndInd = -1})
                End If
            Next
        Next
        Return RetLst
    End Function

    ''' <summary>The centre of the circle through the three corners (plan), at their mean elevation.</summary>
    Private Function CircleCentre(ByVal CurTri As Triangle) As Point3d
        Dim Ax As Double = CurTri.PointA.X, Ay As Double = CurTri.PointA.Y
        Dim Bx As Double = CurTri.PointB.X, By As Double = CurTri.PointB.Y
        Dim Cx As Double = CurTri.PointC.X, Cy As Double = CurTri.PointC.Y
        Dim DetVal As Double = 2 * (Ax * (By - Cy) + Bx * (Cy - Ay) + Cx * (Ay - By))
        Dim AvgZ As Double = (CurTri.PointA.Z + CurTri.PointB.Z + CurTri.PointC.Z) / 3
        If DetVal = 0 Then Return New Point3d((Ax + Bx + Cx) / 3, (Ay + By + Cy) / 3, AvgZ)
        Dim SqA As Double = Ax * Ax + Ay * Ay, SqB As Double = Bx * Bx + By * By, SqC As Double = Cx * Cx + Cy * Cy
        Return New Point3d((SqA * (By - Cy) + SqB * (Cy - Ay) + SqC * (Ay - By)) / DetVal, (SqA * (Cx - Bx) + SqB * (Ax - Cx) + SqC * (Bx - Ax)) / DetVal, AvgZ)
    End Function

#End Region

#Region "Volumes"

    ''' <summary>
    ''' Cut and fill between these (base) triangles and the compared ones, pair by pair (the two
    ''' lists hold the same plan triangles in the same order). Compared above base is fill, below is
    ''' cut, within 0.001 flat. With SplTri a pair whose difference changes sign is split along the
    ''' line of no difference; without, it is judged by its mean difference.
    ''' </summary>
    <Extension()>
    Public Function Volumes(ByVal BasLst As List(Of Triangle), ByVal CmpLst As List(Of Triangle), ByVal SplTri As Boolean) As Triangulation.VolResults
        Dim RetVal As New Triangulation.VolResults
        For Each BasTri As Triangle In BasLst
            RetVal.PriAra += BasTri.Area2D
        Next
        For Each CmpTri As Triangle In CmpLst
            RetVal.SecAra += CmpTri.Area2D
        Next
        If BasLst.Count <> CmpLst.Count Then Return RetVal

        For TriIdx As Integer = 0 To BasLst.Count - 1
            Dim BasTri As Triangle = BasLst(TriIdx), CmpTri As Triangle = CmpLst(TriIdx)
            Dim TriAra As Double = BasTri.Area2D
            Dim DifLst() As Double = {CmpTri.PointA.Z - BasTri.PointA.Z, CmpTri.PointB.Z - BasTri.PointB.Z, CmpTri.PointC.Z - BasTri.PointC.Z}
            Dim AvgDif As Double = DifLst.Average
            Dim PosCnt As Integer = DifLst.Count(Function(d) d > 0.001), NegCnt As Integer = DifLst.Count(Function(d) d < -0.001)
            If SplTri AndAlso PosCnt > 0 AndAlso NegCnt > 0 Then
                ' The lone corner (on its own side of zero) with the other two: over a linear
                ' difference its part has area A d1^2 / ((d1 - d2)(d1 - d3)) and volume A d1^3 / (3 (d1 - d2)(d1 - d3)).
                Dim LonIdx As Integer = If(PosCnt = 1, Array.FindIndex(DifLst, Function(d) d > 0.001), Array.FindIndex(DifLst, Function(d) d < -0.001))
                Dim D1 As Double = DifLst(LonIdx), D2 As Double = DifLst((LonIdx + 1) Mod 3), D3 As Double = DifLst((LonIdx + 2) Mod 3)
                Dim LonAra As Double = TriAra * D1 * D1 / ((D1 - D2) * (D1 - D3))
                Dim LonVol As Double = TriAra * D1 * D1 * D1 / (3 * (D1 - D2) * (D1 - D3))
                Dim RstVol As Double = TriAra * AvgDif - LonVol
                If D1 > 0 Then
                    RetVal.FilVol += LonVol : RetVal.FilAra += LonAra
                    RetVal.CutVol += -RstVol : RetVal.CutAra += TriAra - LonAra
                Else
                    RetVal.CutVol += -LonVol : RetVal.CutAra += LonAra
                    RetVal.FilVol += RstVol : RetVal.FilAra += TriAra - LonAra
                End If
            ElseIf AvgDif > 0.001 Then
                RetVal.FilVol += AvgDif * TriAra : RetVal.FilAra += TriAra
            ElseIf AvgDif < -0.001 Then
                RetVal.CutVol += -AvgDif * TriAra : RetVal.CutAra += TriAra
            Else
                RetVal.FltAra += TriAra
            End If
        Next
        RetVal.ValRes = True
        Return RetVal
    End Function

#End Region

End Module
