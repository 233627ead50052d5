Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Arcs
''' </summary>
Public Module SupExtArc

    ''' <summary>
    ''' Middle point of the arc
    ''' </summary>
    Public Function MidPoint(ByVal WrkArc As Arc) As Point3d
        Return WrkArc.GetPointAtParameter((WrkArc.StartParam + WrkArc.EndParam) / 2.0)
    End Function

End Module
