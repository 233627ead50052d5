' Stand-in for the BricsCAD host: members added for the surface dialogs and lidar module (Dlg009d):
' the polyface mesh with its vertices and face records, the polygon mesh's vertex objects, the
' model space id lookup, and the regions' boolean operations (polygon work handed to Clipper2).
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Dim BlkTbl As BlockTable = db.BlockTableId.m_Obj
            Return BlkTbl(BlockTableRecord.ModelSpace)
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

    ''' <summary>The polygon mesh enumerates its vertices as objects (made in the drawing on demand).</summary>
    Partial Public Class PolygonMesh
        Implements IEnumerable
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

    ''' <summary>The linetype's dashes: length (negative = gap) and an optional text or shape in a style.</summary>
    Partial Public Class LinetypeTableRecord
        Private m_DshLen As New Dictionary(Of Integer, Double)
        Private m_DshTxt As New Dictionary(Of Integer, String)
        Private m_DshSty As New Dictionary(Of Integer, ObjectId)
        Private m_DshSca As New Dictionary(Of Integer, Double)
        Private m_DshOff As New Dictionary(Of Integer, Vector2d)
        Public Sub SetDashLengthAt(index As Integer, value As Double)
            m_DshLen(index) = value
        End Sub
        Public Function DashLengthAt(index As Integer) As Double
            Return If(m_DshLen.ContainsKey(index), m_DshLen(index), 0.0)
        End Function
        Public Sub SetTextAt(index As Integer, value As String)
            m_DshTxt(index) = value
        End Sub
        Public Function TextAt(index As Integer) As String
            Return If(m_DshTxt.ContainsKey(index), m_DshTxt(index), "")
        End Function
        Public Sub SetShapeStyleAt(index As Integer, value As ObjectId)
            m_DshSty(index) = value
        End Sub
        Public Sub SetShapeScaleAt(index As Integer, value As Double)
            m_DshSca(index) = value
        End Sub
        Public Sub SetShapeOffsetAt(index As Integer, value As Vector2d)
            m_DshOff(index) = value
        End Sub
    End Class

    ''' <summary>0 unites, as SurCmdUtils says of its BooleanOperation(0, ...).</summary>
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Partial Public Class Region
        ' Clipper2 works to this many decimals; arcs go in as chords of at most this many degrees.
        Private Const ClpDec As Integer = 6
        Private Const ArcStp As Double = 5.0
        ''' <summary>
        ''' Unites, intersects or subtracts the other region's area into this one; the loops of the
        ''' result (outlines and holes) replace this region's, and the other region is left empty.
        ''' </summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            Dim ClpTyp As Clipper2Lib.ClipType
            Select Case operation
                Case BooleanOperationType.BoolUnite : ClpTyp = Clipper2Lib.ClipType.Union
                Case BooleanOperationType.BoolIntersect : ClpTyp = Clipper2Lib.ClipType.Intersection
                Case Else : ClpTyp = Clipper2Lib.ClipType.Difference
            End Select
            Dim Elv = If(Loops.Count > 0, Loops(0).Elevation, If(otherRegion.Loops.Count > 0, otherRegion.Loops(0).Elevation, 0.0))
            ' A region's own loops do not cross, so even-odd makes holes of the inner ones.
            Dim ResSet = Clipper2Lib.Clipper.BooleanOp(ClpTyp, LoopPaths(Me), LoopPaths(otherRegion), Clipper2Lib.FillRule.EvenOdd, ClpDec)
            Loops.Clear()
            For Each ResPth In ResSet
                Dim Pln As New Polyline()
                For Idx = 0 To ResPth.Count - 1
                    Pln.AddVertexAt(Idx, New Point2d(ResPth(Idx).x, ResPth(Idx).y), 0, 0, 0)
                Next
                Pln.Elevation = Elv
                Pln.Closed = True
                Loops.Add(Pln)
            Next
            otherRegion.Loops.Clear()
        End Sub
        Private Shared Function LoopPaths(rgn As Region) As Clipper2Lib.PathsD
            Dim PthSet As New Clipper2Lib.PathsD()
            For Each Pln In rgn.Loops
                Dim Pth As New Clipper2Lib.PathD()
                For Each Pce In Pln.Pieces()
                    Dim NumStp = If(Pce.IsArc, Math.Max(1, CInt(Math.Ceiling(Math.Abs(Pce.Sweep) * 180 / Math.PI / ArcStp))), 1)
                    For Stp = 0 To NumStp - 1
                        Dim Pnt = Pce.PointAtFrac(Stp / NumStp)
                        Pth.Add(New Clipper2Lib.PointD(Pnt.X, Pnt.Y))
                    Next
                Next
                If Pth.Count >= 3 Then PthSet.Add(Pth)
            Next
            Return PthSet
        End Function
    End Class

End Namespace
