' Holds one triangle of a triangulated surface as three vertex references and three neighbor
' links, and exposes only integer IDs through ITriangle.
Namespace TinFastIds

    Public Class TriangleFast : Implements ITriangle
        Friend hash As Integer
        Friend idv As Integer
        ''' <summary>
        ''' Each array has an upper bound of 2, so it holds three slots indexed 0 to 2, one per
        ''' corner or edge.
        ''' </summary>
        Friend neighbors(2) As Otri
        Friend vertices(2) As Vertex
        Friend infected As Boolean
        Public Property ID() As Integer Implements ITriangle.ID
            Get
                Return idv
            End Get
            Set(ByVal Value As Integer)
                idv = Value
            End Set
        End Property
        Public ReadOnly Property P0 As Integer Implements ITriangle.P0
            Get
                ' An unset corner returns -1, so callers can tell an unassigned corner from a real
                ' vertex ID, which would normally be zero or more.
                If vertices(0) IsNot Nothing Then Return vertices(0).ID
                Return -1
            End Get
        End Property
        Public ReadOnly Property P1 As Integer Implements ITriangle.P1
            Get
                If vertices(1) IsNot Nothing Then Return vertices(1).ID
                Return -1
            End Get
        End Property
        Public ReadOnly Property P2 As Integer Implements ITriangle.P2
            Get
                If vertices(2) IsNot Nothing Then Return vertices(2).ID
                Return -1
            End Get
        End Property
    End Class

End Namespace
