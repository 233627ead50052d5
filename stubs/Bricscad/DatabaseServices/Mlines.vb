' Stand-in for the BricsCAD host's Teigha.DatabaseServices multilines and their styles. Written from
' the plug-in's calls.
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

    ''' <summary>One line of a multiline style: its offset from the middle, colour and linetype.</summary>
    Partial Public Class MlineStyleElement
        Public Property Offset As Double
        Public Property Color As Teigha.Colors.Color
        Public Property LinetypeId As ObjectId
        Public Sub New(offset As Double, color As Teigha.Colors.Color, linetypeId As ObjectId)
            Me.Offset = offset
            Me.Color = color
            Me.LinetypeId = linetypeId
        End Sub
    End Class

    Partial Public Class MlineStyleElementCollection
        Inherits System.Collections.ObjectModel.Collection(Of MlineStyleElement)
        ''' <summary>Adds an element; the lines stay sorted by offset, highest first.</summary>
        Public Overloads Function Add(element As MlineStyleElement, checkIfReferenced As Boolean) As Integer
            ' The checkIfReferenced argument is ignored and the element is always inserted; the
            ' host uses that flag to check whether multilines already use the style.
            Dim Idx = 0
            While Idx < Count AndAlso Item(Idx).Offset >= element.Offset
                Idx += 1
            End While
            Insert(Idx, element)
            Return Idx
        End Function
    End Class

    ''' <summary>A multiline style: its lines and how the ends are capped.</summary>
    Partial Public Class MlineStyle
        Inherits DBObject
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property StartAngle As Double = Math.PI / 2
        Public Property EndAngle As Double = Math.PI / 2
        Public Property StartInnerArcs As Boolean
        Public Property EndInnerArcs As Boolean
        Public Property StartSquareCap As Boolean
        Public Property EndSquareCap As Boolean
        Public Property StartRoundCap As Boolean
        Public Property EndRoundCap As Boolean
        Public Property Filled As Boolean
        Public ReadOnly Property Elements As New MlineStyleElementCollection()
        Public Sub New()
        End Sub
    End Class

End Namespace
