Imports Teigha.Geometry

''' <summary>
''' Helpers for figure vertex lists (TorneTix.Vertex3d: a point and the bulge of the segment that
''' starts there): plan length and area with the arcs, closure and the bare points.
''' </summary>
Public Module Vertex3dList

#Region "Helpers"

    ''' <summary>Plan length of the segment from one vertex to the next: the arc when it bulges.</summary>
    Private Function SegLen(ByVal BegVtx As Vertex3d, ByVal EndPnt As Point3d) As Double
        Dim ChdLen As Double = SupGenMath.Distance(BegVtx.Point, EndPnt, False)
        If BegVtx.Bulge = 0 OrElse ChdLen = 0 Then Return ChdLen
        ' Bulge = tan(delta / 4); radius = chord / (2 sin(delta / 2)).
        Dim DelRad As Double = 4 * Math.Atan(Math.Abs(BegVtx.Bulge))
        Return ChdLen / (2 * Math.Sin(DelRad / 2)) * DelRad
    End Function

#End Region

#Region "Measures"

    ''' <summary>True when there are more than two vertices and the last lies on the first in plan.</summary>
    Public Function IsClosed(ByVal VtxLst As List(Of Vertex3d)) As Boolean
        If VtxLst Is Nothing OrElse VtxLst.Count < 3 Then Return False
        Return SupExtPoint3d.FuzzEquals(VtxLst(0).Point, VtxLst(VtxLst.Count - 1).Point, False)
    End Function

    ''' <summary>True when any segment bulges (is an arc).</summary>
    Public Function HasBulges(ByVal VtxLst As List(Of Vertex3d)) As Boolean
        Return VtxLst IsNot Nothing AndAlso VtxLst.Any(Function(v) v.Bulge <> 0)
    End Function

    ''' <summary>Plan length along the vertices, arcs measured along the curve.</summary>
    Public Function Length(ByVal VtxLst As List(Of Vertex3d)) As Double
        Dim RetVal As Double = 0
        For VtxIdx As Integer = 0 To VtxLst.Count - 2
            RetVal += SegLen(VtxLst(VtxIdx), VtxLst(VtxIdx + 1).Point)
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Plan area enclosed by the vertices (closed back to the first), with the circular segments
    ''' of the arcs added or taken off by their bulge sign.
    ''' </summary>
    Public Function Area(ByVal VtxLst As List(Of Vertex3d)) As Double
        If VtxLst Is Nothing OrElse VtxLst.Count < 3 Then Return 0
        Dim SumVal As Double = 0
        Dim ArcSum As Double = 0
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            Dim BegVtx As Vertex3d = VtxLst(VtxIdx)
            Dim EndPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
            SumVal += BegVtx.Point.X * EndPnt.Y - EndPnt.X * BegVtx.Point.Y
            If BegVtx.Bulge <> 0 Then
                ' Segment area r^2 (delta - sin delta) / 2; a positive bulge swells to the right of the chord.
                Dim ChdLen As Double = SupGenMath.Distance(BegVtx.Point, EndPnt, False)
                Dim DelRad As Double = 4 * Math.Atan(Math.Abs(BegVtx.Bulge))
                Dim RadLen As Double = ChdLen / (2 * Math.Sin(DelRad / 2))
                ArcSum += Math.Sign(BegVtx.Bulge) * RadLen * RadLen * (DelRad - Math.Sin(DelRad)) / 2
            End If
        Next
        ' A counter-clockwise ring has a positive sum and its right side is outside, so its positive bulges add.
        Return Math.Abs(SumVal / 2 + ArcSum)
    End Function

    ''' <summary>The vertex points.</summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function Points(ByVal VtxLst As List(Of Vertex3d)) As List(Of Point3d)
        Return VtxLst.Select(Function(v) v.Point).ToList()
    End Function

#End Region

End Module
