' Represents a 2D triangulation vertex built from an AutoCAD Point3d. It keeps only the X and Y of
' the point and marks the vertex as an input vertex, and an indexer lets code read a coordinate by
' axis number.
Imports Autodesk.AutoCAD.Geometry

Namespace TinFastIds
    Public Class Vertex

        Friend idv As Integer
        Friend xcd As Double
        Friend ycd As Double
        Friend hash As Integer
        Friend type As VertexType

        ''' <summary>
        ''' Index 0 gives X and index 1 gives Y, so v(0) and v(1) match v.X and v.Y. Any other index
        ''' throws.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal i As Integer) As Double
            Get
                If i = 0 Then Return X
                If i = 1 Then Return Y
                Throw New ArgumentOutOfRangeException("Index must be 0 or 1.")
            End Get
        End Property

        Public Property ID() As Integer
            Get
                Return idv
            End Get
            Set(ByVal Value As Integer)
                idv = Value
            End Set
        End Property

        Public Property X() As Double
            Set(ByVal Value As Double)
                xcd = Value
            End Set
            Get
                Return xcd
            End Get
        End Property

        Public Property Y() As Double
            Set(ByVal Value As Double)
                ycd = Value
            End Set
            Get
                Return ycd
            End Get
        End Property

        ''' <summary>
        ''' The Z value of the point is dropped here. The idv and hash fields keep their default of
        ''' 0 in this constructor.
        ''' </summary>
        Public Sub New(ByVal PntLoc As Point3d)

            xcd = PntLoc.X
            ycd = PntLoc.Y
            type = VertexType.InputVertex

        End Sub

    End Class

End Namespace
