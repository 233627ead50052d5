' Stand-in for the BricsCAD host: members the plug-in's start and its surface engine use, added to
' the core classes. Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Partial Public Class Database
        ''' <summary>Linear units: 2 decimal.</summary>
        Public Property Lunits As Integer = 2
        ''' <summary>Decimal places of linear values.</summary>
        Public Property Luprec As Integer = 4
    End Class

    Partial Public Class Cell
        Public Property Style As String = ""
    End Class

    Partial Public Class MLeader
        ''' <summary>Vertex VertexIndex of leader line LeaderLineIndex.</summary>
        Public Function GetVertex(leaderLineIndex As Integer, vertexIndex As Integer) As Point3d
            Return m_Lns(leaderLineIndex)(vertexIndex)
        End Function
    End Class

    Partial Public Class DBDictionary
        ''' <summary>Renames an entry, keeping its object.</summary>
        Public Sub SetName(oldName As String, newName As String)
            If Contains(newName) Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.DuplicateKey)
            Dim Oid As ObjectId = GetAt(oldName)
            Remove(oldName)
            m_Ent.Add(New KeyValuePair(Of String, ObjectId)(newName, Oid))
        End Sub
    End Class

    ''' <summary>A dimension measured between two extension line points, its line through a third.</summary>
    Partial Public Class AlignedDimension
        Inherits Entity
        Public Property XLine1Point As Point3d
        Public Property XLine2Point As Point3d
        Public Property DimLinePoint As Point3d
        Public Property DimensionText As String = ""
        Public Property DimensionStyle As ObjectId
        Public Property TextPosition As Point3d
        Public Sub New()
        End Sub
        Public Sub New(xLine1Point As Point3d, xLine2Point As Point3d, dimLinePoint As Point3d, dimensionText As String, dimensionStyle As ObjectId)
            Me.XLine1Point = xLine1Point
            Me.XLine2Point = xLine2Point
            Me.DimLinePoint = dimLinePoint
            Me.DimensionText = dimensionText
            Me.DimensionStyle = dimensionStyle
        End Sub
        Public ReadOnly Property Measurement As Double
            Get
                Return XLine1Point.DistanceTo(XLine2Point)
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {XLine1Point, XLine2Point, DimLinePoint}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            XLine1Point = XLine1Point.TransformBy(transform)
            XLine2Point = XLine2Point.TransformBy(transform)
            DimLinePoint = DimLinePoint.TransformBy(transform)
        End Sub
        Public Overrides Function ToString() As String
            Return StubFmt(XLine1Point) & "-" & StubFmt(XLine2Point) & " """ & DimensionText & """"
        End Function
    End Class

    ''' <summary>A mesh of faces over a list of vertices; the face list holds a count and that many vertex indices per face.</summary>
    Partial Public Class SubDMesh
        Inherits Entity
        Private m_Vtx As New List(Of Point3d)
        Private m_Fac As New List(Of Integer)
        Public Property SmoothLevel As Integer
        Public Sub SetSubDMesh(vertexArray As Point3dCollection, indexArray As Int32Collection, smoothLevel As Integer)
            m_Vtx = vertexArray.Cast(Of Point3d)().ToList()
            m_Fac = indexArray.ToList()
            Me.SmoothLevel = smoothLevel
        End Sub
        Public ReadOnly Property Vertices As Point3dCollection
            Get
                Return New Point3dCollection(m_Vtx.ToArray())
            End Get
        End Property
        Public ReadOnly Property NumberOfFaces As Integer
            Get
                Dim FacCnt = 0, Idx = 0
                While Idx < m_Fac.Count
                    Idx += m_Fac(Idx) + 1
                    FacCnt += 1
                End While
                Return FacCnt
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Vtx
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Vtx = m_Vtx.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Vtx = New List(Of Point3d)(m_Vtx)
            m_Fac = New List(Of Integer)(m_Fac)
        End Sub
        Public Overrides Function ToString() As String
            Return m_Vtx.Count & " vertices, " & NumberOfFaces & " faces"
        End Function
    End Class

    Partial Public Class Int32Collection
        Inherits System.Collections.ObjectModel.Collection(Of Integer)
        Public Sub New()
        End Sub
        Public Sub New(capacity As Integer)
        End Sub
    End Class

End Namespace
