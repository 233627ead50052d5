' Stand-in for the BricsCAD host: members added for the plug-in's surface and map modules (Cmd008b):
' the draw jig (SurPadDesJig) with its point prompt and world drawing, and the polygon mesh (SurDrape).
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface

Namespace Teigha.DatabaseServices
    Public Enum PolyMeshType
        SimpleMesh = 0
        QuadSurfaceMesh = 5
        CubicSurfaceMesh = 6
        BezierSurfaceMesh = 8
    End Enum

    ''' <summary>An M x N mesh of vertices, row-major (M rows of N points).</summary>
    Partial Public Class PolygonMesh
        Inherits Entity
        Private m_Pts As New List(Of Point3d)
        Public Property PolyMeshType As PolyMeshType = PolyMeshType.SimpleMesh
        Public Property MSize As Short
        Public Property NSize As Short
        Public Property IsMClosed As Boolean
        Public Property IsNClosed As Boolean
        Public Sub New()
        End Sub
        Public Sub New(pType As PolyMeshType, mSize As Short, nSize As Short, vertices As Point3dCollection, isMClosed As Boolean, isNClosed As Boolean)
            If vertices.Count <> CInt(mSize) * nSize Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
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
    End Class
    Partial Public Class Database
        ''' <summary>The id of layer "0".</summary>
        Public ReadOnly Property LayerZero As ObjectId
            Get
                Return SymbolTable.FindId(Me, LayerTableId, "0")
            End Get
        End Property
    End Class

    Partial Public Class BlockTableRecord
        ''' <summary>The block's thumbnail; the stand-in keeps none until one is set.</summary>
        Public Property PreviewIcon As System.Drawing.Bitmap
    End Class

    ''' <summary>A vertex of a 2D polyline, an object of its own owned by the polyline.</summary>
    Partial Public Class Vertex2d
        Inherits Entity
        Public Property Position As Point3d
        Public Property Bulge As Double
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, bulge As Double, startWidth As Double, endWidth As Double, tangent As Double)
            Me.Position = position : Me.Bulge = bulge
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>The old-style 2D polyline (straight pieces); enumerating it gives its vertex ids.</summary>
    Partial Public Class Polyline2d
        Inherits Curve
        Implements IEnumerable
        Private m_VtxObj As New List(Of Vertex2d)
        Private m_Closed As Boolean
        Public Sub New()
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        Public Function AppendVertex(vertexToAppend As Vertex2d) As ObjectId
            m_VtxObj.Add(vertexToAppend)
            If Database IsNot Nothing Then Return Database.AddObject(vertexToAppend, ObjectId)
            Return ObjectId.Null
        End Function
        Private Function VtxPnts() As List(Of Point3d)
            If Database IsNot Nothing Then
                For Each Vtx In m_VtxObj
                    If Vtx.Database Is Nothing Then Database.AddObject(Vtx, ObjectId)
                Next
            End If
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToList()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            VtxPnts()
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.ObjectId).ToList().GetEnumerator()
        End Function
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PntLst = VtxPnts()
            If PntLst.Count = 0 Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            Dim PcsLst As New List(Of CrvPiece)
            If PntLst.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(PntLst(0), PntLst(0), 0, 0))
                Return PcsLst
            End If
            Dim SegCnt = If(m_Closed, PntLst.Count, PntLst.Count - 1)
            For i = 0 To SegCnt - 1
                PcsLst.Add(CrvPiece.Line(PntLst(i), PntLst((i + 1) Mod PntLst.Count), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each Vtx In m_VtxObj
                Vtx.Position = Vtx.Position.TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_VtxObj = m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) New Vertex2d(v.Position, v.Bulge, 0, 0, 0)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return If(m_Closed, "closed ", "") & String.Join(" ", VtxPnts().Select(Function(p) StubFmt(p)))
        End Function
    End Class

    ''' <summary>A half-infinite line from its base point through its second point.</summary>
    Partial Public Class Ray
        Inherits Entity
        Public Property BasePoint As Point3d
        Public Property UnitDir As Vector3d = Vector3d.XAxis
        Public Property SecondPoint As Point3d
            Get
                Return BasePoint + UnitDir
            End Get
            Set(value As Point3d)
                UnitDir = (value - BasePoint).GetNormal()
            End Set
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {BasePoint}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim SecPnt = SecondPoint.TransformBy(transform)
            BasePoint = BasePoint.TransformBy(transform)
            SecondPoint = SecPnt
        End Sub
    End Class

    Partial Public Structure Extents2d
        ''' <summary>Grows the extents to take in the point (empty extents start at it).</summary>
        Public Sub AddPoint(point As Point2d)
            If m_Min = m_Max AndAlso m_Min = Point2d.Origin Then
                m_Min = point : m_Max = point
            Else
                m_Min = New Point2d(Math.Min(m_Min.X, point.X), Math.Min(m_Min.Y, point.Y))
                m_Max = New Point2d(Math.Max(m_Max.X, point.X), Math.Max(m_Max.Y, point.Y))
            End If
        End Sub
    End Structure
End Namespace

Namespace Teigha.GraphicsInterface
    ''' <summary>Traits of what a jig draws next (only the colour is kept).</summary>
    Partial Public Class SubEntityTraits
        Public Property Color As Short
    End Class
    ''' <summary>What a jig draws: the lines are kept, so the last frame can be read back.</summary>
    Partial Public Class WorldGeometry
        Public ReadOnly Lines As New List(Of Point3d())
        Public Function WorldLine(startPoint As Point3d, endPoint As Point3d) As Boolean
            Lines.Add({startPoint, endPoint})
            Return True
        End Function
    End Class
    Partial Public Class WorldDraw
        Public ReadOnly Property SubEntityTraits As New SubEntityTraits
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Partial Public Class JigPromptPointOptions
        Public Property Message As String = ""
        Public ReadOnly Property Keywords As New KeywordCollection()
        Public Property UserInputControls As UserInputControls
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Sub New()
        End Sub
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Partial Public Class JigPrompts
        ''' <summary>One point (or keyword) from one input line, as the editor's point prompt reads it.</summary>
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim Opt As New PromptPointOptions(options.Message)
            For Each KeyWrd As Keyword In options.Keywords
                Opt.Keywords.Add(KeyWrd.GlobalName, KeyWrd.LocalName, KeyWrd.DisplayName)
            Next
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Opt.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            Dim PntRes = m_Edt.GetPoint(Opt)
            StubLastStatus = PntRes.Status
            Return PntRes
        End Function
        ''' <summary>The status of the last acquisition (the jig ends when the input is cancelled).</summary>
        Friend StubLastStatus As PromptStatus = PromptStatus.OK
    End Class

    ''' <summary>A jig that draws for itself: each input line is one cursor sample.</summary>
    Partial Public MustInherit Class DrawJig
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function WorldDraw(draw As WorldDraw) As Boolean
        ''' <summary>The last frame drawn (stand-in hook).</summary>
        Public Property StubLastDraw As WorldDraw
        Friend Function StubSample(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function
        Friend Sub StubDraw()
            StubLastDraw = New WorldDraw()
            WorldDraw(StubLastDraw)
        End Sub
    End Class

    Partial Public Class Editor
        ''' <summary>
        ''' Runs a draw jig: samples until one sample is accepted (OK) or cancelled; a sample with no
        ''' change reads the next line. Each accepted sample is drawn once.
        ''' </summary>
        Public Function Drag(jig As DrawJig) As PromptResult
            Dim Pmt As New JigPrompts(Me)
            Do
                Select Case jig.StubSample(Pmt)
                    Case SamplerStatus.OK
                        jig.StubDraw()
                        Return New PromptResult(PromptStatus.OK, "")
                    Case SamplerStatus.Cancel
                        Return New PromptResult(PromptStatus.Cancel, "")
                End Select
                If Pmt.StubLastStatus = PromptStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel, "")
            Loop
        End Function
    End Class
End Namespace
