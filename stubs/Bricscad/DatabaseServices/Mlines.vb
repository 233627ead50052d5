' Stand-in for the BricsCAD host's Teigha.DatabaseServices multilines. Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum MlineJustification
        Top = 0
        Zero = 1
        Bottom = 2
    End Enum

    ''' <summary>A multiline: its vertices, scale and justification.</summary>
    Partial Public Class Mline
        Inherits Entity
        Private m_Vtx As New List(Of Point3d)
        Public Property Scale As Double = 1.0
        Public Property Justification As MlineJustification = MlineJustification.Zero
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property IsClosed As Boolean
        Public Property Style As ObjectId
        Public Sub AppendSegment(newVertex As Point3d)
            m_Vtx.Add(newVertex)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return m_Vtx.Count
            End Get
        End Property
        Public Function VertexAt(index As Integer) As Point3d
            Return m_Vtx(index)
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Vtx.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Vtx = m_Vtx.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Vtx = New List(Of Point3d)(m_Vtx)
        End Sub
    End Class

End Namespace
