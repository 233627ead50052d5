Imports Teigha.Geometry

''' <summary>A figure vertex: its point and the bulge of the segment that starts there.</summary>
Public Class Vertex3d

    Public Property Point As Point3d
    Public Property Bulge As Double

    Public Sub New()
    End Sub

    Public Sub New(ByVal VtxPnt As Point3d, ByVal VtxBul As Double)
        Point = VtxPnt
        Bulge = VtxBul
    End Sub

End Class
