Imports Teigha.Geometry

''' <summary>A grid cell: its four corner points in order round the cell.</summary>
Public Class Quadrangle

    Public Property PointA As Point3d
    Public Property PointB As Point3d
    Public Property PointC As Point3d
    Public Property PointD As Point3d

    ''' <summary>
    ''' Keeps the four corners in argument order as A to D; nothing checks that they differ or that
    ''' they run round the cell.
    ''' </summary>
    Public Sub New(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d, ByVal PntFou As Point3d)
        PointA = PntOne
        PointB = PntTwo
        PointC = PntThr
        PointD = PntFou
    End Sub

    ''' <summary>
    ''' Builds a new list on each read, in the order A, B, C, D, so changing that list leaves the
    ''' cell's corners as they were.
    ''' </summary>
    Public ReadOnly Property Points As List(Of Point3d)
        Get
            Return New List(Of Point3d) From {PointA, PointB, PointC, PointD}
        End Get
    End Property

End Class
