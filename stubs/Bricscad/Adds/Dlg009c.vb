' Stand-in for the BricsCAD host: members added for the projection, profile and section dialogs
' (Dlg009c): a fence selection's object with its crossing points.
Imports Teigha.Geometry

Namespace Bricscad.EditorInput

    ''' <summary>One crossing of a fence with a selected object.</summary>
    Public Class PickPointDescriptor
        Public ReadOnly Property PointOnLine As Point3d
        Public Sub New(pnt As Point3d)
            PointOnLine = pnt
        End Sub
    End Class

    ''' <summary>An object picked by a fence, with the points where the fence crosses it.</summary>
    Public Class FenceSelectedObject
        Inherits SelectedObject
        Private ReadOnly m_Pts As List(Of Point3d)
        Public Sub New(id As Teigha.DatabaseServices.ObjectId, pts As IEnumerable(Of Point3d))
            MyBase.New(id)
            m_Pts = pts.ToList()
        End Sub
        Public Function GetIntersectionPoints() As PickPointDescriptor()
            Return m_Pts.Select(Function(p) New PickPointDescriptor(p)).ToArray()
        End Function
    End Class

End Namespace
