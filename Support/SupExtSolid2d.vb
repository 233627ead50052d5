Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For 2D Solids
''' </summary>
Public Module SupExtSolid2d

    ''' <summary>
    ''' The corners of the solid around its outline (stored order 0, 1, 3, 2), repeated corners
    ''' left out
    ''' </summary>
    <Extension()>
    Public Function UniquePoints(ByVal WrkSld As Solid) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        For Each VtxIdx As Short In New Short() {0, 1, 3, 2}
            Dim SldPnt As Point3d = WrkSld.GetPointAt(VtxIdx)
            If Not PntLst.Any(Function(p) p.IsEqualTo(SldPnt)) Then PntLst.Add(SldPnt)
        Next
        Return PntLst
    End Function

End Module
