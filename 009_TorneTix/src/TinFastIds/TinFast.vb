Namespace TinFastIds
    ''' <summary>
    ''' Members have no explicit values, so they number 0 to 4 in declaration order; reordering
    ''' them changes their integers.
    ''' </summary>
    Public Enum VertexType
        InputVertex
        SegmentVertex
        FreeVertex
        DeadVertex
        UndeadVertex
    End Enum
    Public Interface IPredicates
        Function CounterClockwise(a As Vertex, b As Vertex, c As Vertex) As Double
        Function InCircle(a As Vertex, b As Vertex, c As Vertex, p As Vertex) As Double
    End Interface

    ''' <summary>
    ''' Represents a triangle as a structure with a back reference
    ''' </summary>
    Public Interface ITriangle
        ''' <summary>
        ''' Corners are read-only Integer values; ID is the only member settable through this
        ''' interface.
        ''' </summary>
        Property ID As Integer
        ReadOnly Property P0 As Integer
        ReadOnly Property P1 As Integer
        ReadOnly Property P2 As Integer
    End Interface

    Public Interface IEdge
        ReadOnly Property P0 As Integer
        ReadOnly Property P1 As Integer
        ReadOnly Property Boundary As Integer
    End Interface

    ''' <summary>
    '''Applied to triangles created from the triangulation, it represents a segment as an edge subtype
    ''' </summary>
    Public Interface ISegment
        Inherits IEdge
        Function GetVertex(index As Integer) As Vertex
        Function GetTriangle(index As Integer) As ITriangle
    End Interface

    Public Interface ITriangulator
        Function Triangulate(Vertexs As IList(Of Vertex)) As IMesh
    End Interface
    Public Interface IMesh
        ReadOnly Property Vertices As ICollection(Of Vertex)
        ''' <summary>
        ''' Triangles are exposed as the concrete TriangleFast type, not through ITriangle.
        ''' </summary>
        ReadOnly Property Triangles As ICollection(Of TriangleFast)
    End Interface
End Namespace
