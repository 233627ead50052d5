Imports Teigha.Geometry

''' <summary>
''' Orders points by X, then Y (then Z), the order of SupExtPoint3d.Point3dByXY, so that a list
''' sorted with that can be searched with BinarySearch.
''' </summary>
Public Class Compare3dByXY
    Implements IComparer(Of Point3d)

    Public Function Compare(ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Integer Implements IComparer(Of Point3d).Compare
        Return SupExtPoint3d.Point3dByXY(PntOne, PntTwo)
    End Function

End Class
