' Stand-in for the BricsCAD host's Teigha.DatabaseServices meshes, with their own geometry.
' Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A mesh of faces over a list of vertices; the face list holds a count and that many vertex indices per face.</summary>
    Partial Public Class SubDMesh
        Inherits Entity
        ''' <summary>
        ''' Each enumeration wraps every stored point in a new PolygonMeshVertex and adds it to the
        ''' drawing. So ids differ between passes, and changing a vertex's Position leaves the mesh
        ''' as it was. In the host the vertices are lasting objects owned by the mesh, and editing
        ''' one moves the mesh.
        ''' </summary>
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

    Public Enum PolyMeshType
        SimpleMesh = 0
        QuadSurfaceMesh = 5
        CubicSurfaceMesh = 6
        BezierSurfaceMesh = 8
    End Enum

    ''' <summary>An M x N mesh of vertices, row-major (M rows of N points).</summary>
    Partial Public Class PolygonMesh
        Inherits Entity
        Implements IEnumerable
        Private m_Pts As New List(Of Point3d)
        Public Property PolyMeshType As PolyMeshType = PolyMeshType.SimpleMesh
        Public Property MSize As Short
        Public Property NSize As Short
        Public Property IsMClosed As Boolean
        Public Property IsNClosed As Boolean
        Public Sub New()
        End Sub
        Public Sub New(pType As PolyMeshType, mSize As Integer, nSize As Integer, vertices As Point3dCollection, isMClosed As Boolean, isNClosed As Boolean)
            If vertices.Count <> mSize * nSize Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            PolyMeshType = pType
            Me.MSize = mSize : Me.NSize = nSize
            Me.IsMClosed = isMClosed : Me.IsNClosed = isNClosed
            For Each Pnt As Point3d In vertices
                m_Pts.Add(Pnt)
            Next
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Pts.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i = 0 To m_Pts.Count - 1
                m_Pts(i) = m_Pts(i).TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_Pts = New List(Of Point3d)(m_Pts)
        End Sub
        Public Overrides Function ToString() As String
            Return MSize & "x" & NSize & " " & String.Join(" ", m_Pts.Select(Function(p) p.X.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "," & p.Y.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "," & p.Z.ToString("0.###", Globalization.CultureInfo.InvariantCulture)))
        End Function
        ''' <summary>The polygon mesh enumerates its vertices as objects (made in the drawing on demand).</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim OidLst As New List(Of ObjectId)
            For Each Pnt As Point3d In m_Pts
                Dim Vtx As New PolygonMeshVertex(Pnt)
                If Database IsNot Nothing Then Database.AddObject(Vtx, ObjectId)
                OidLst.Add(Vtx.ObjectId)
            Next
            Return OidLst.GetEnumerator()
        End Function
    End Class

    Public Class PolyFaceMeshVertex
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A face of a polyface mesh: four 1-based vertex numbers (0 = none, negative = hidden edge).</summary>
    Public Class FaceRecord
        Inherits Entity
        Private m_Idx(3) As Short
        Public Sub New()
        End Sub
        Public Sub New(vertexIndex0 As Short, vertexIndex1 As Short, vertexIndex2 As Short, vertexIndex3 As Short)
            m_Idx = {vertexIndex0, vertexIndex1, vertexIndex2, vertexIndex3}
        End Sub
        Public Function GetVertexAt(faceVertexIndex As Short) As Short
            Return m_Idx(faceVertexIndex)
        End Function
        Protected Overrides Sub CloneParts()
            m_Idx = CType(m_Idx.Clone(), Short())
        End Sub
    End Class

    ''' <summary>The polyface mesh; vertices and then face records are objects owned by it.</summary>
    Public Class PolyFaceMesh
        Inherits Entity
        Implements IEnumerable
        Private m_SubObj As New List(Of Entity)
        Public Sub New()
        End Sub
        Public Function AppendVertex(vertexToAppend As PolyFaceMeshVertex) As ObjectId
            Return AppendSub(vertexToAppend)
        End Function
        Public Function AppendFaceRecord(faceToAppend As FaceRecord) As ObjectId
            Return AppendSub(faceToAppend)
        End Function
        Private Function AppendSub(SubEnt As Entity) As ObjectId
            m_SubObj.Add(SubEnt)
            If Database IsNot Nothing Then Return Database.AddObject(SubEnt, ObjectId)
            Return ObjectId.Null
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_SubObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.ObjectId).ToList().GetEnumerator()
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_SubObj.OfType(Of PolyFaceMeshVertex)().Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each Vtx In m_SubObj.OfType(Of PolyFaceMeshVertex)()
                Vtx.Position = Vtx.Position.TransformBy(transform)
            Next
        End Sub
        Public Overrides Function ToString() As String
            Return m_SubObj.OfType(Of PolyFaceMeshVertex)().Count() & " vertices " & m_SubObj.OfType(Of FaceRecord)().Count() & " faces"
        End Function
    End Class

    Public Class PolygonMeshVertex
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
    End Class

End Namespace
