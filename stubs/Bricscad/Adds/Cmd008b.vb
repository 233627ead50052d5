' Stand-in for the BricsCAD host: members added for the plug-in's surface and map modules (Cmd008b):
' the draw jig (SurPadDesJig) with its point prompt and world drawing, the polygon mesh and materials (SurDrape),
' raster display options (MapFile), dimension variables, leaders and nested fields (MapLabels).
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
        Public Sub New(pType As PolyMeshType, mSize As Integer, nSize As Integer, vertices As Point3dCollection, isMClosed As Boolean, isNClosed As Boolean)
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

    <Flags>
    Public Enum ImageDisplayOptions
        Show = 1
        ShowUnAligned = 2
        Clip = 4
        Transparent = 8
    End Enum

    Partial Public Class RasterImage
        Public Property DisplayOptions As ImageDisplayOptions = ImageDisplayOptions.Show
        Public Property ImageTransparency As Boolean
    End Class

    ''' <summary>The dimension variables the map labels set on a style.</summary>
    Partial Public Class DimStyleTableRecord
        Public Property Dimasz As Double = 0.18
        Public Property Dimcen As Double = 0.09
        Public Property Dimdec As Integer = 4
        Public Property Dimsd1 As Boolean
        Public Property Dimsd2 As Boolean
        Public Property Dimse1 As Boolean
        Public Property Dimse2 As Boolean
        Public Property Dimtad As Integer
        Public Property Dimtmove As Integer
        Public Property Dimscale As Double = 1.0
        Public Property Dimtih As Boolean = True
        Public Property Dimtoh As Boolean = True
    End Class

    Partial Public Class Database
        Private m_DimSty As ObjectId
        ''' <summary>The current dimension style (Standard until set).</summary>
        Public Property Dimstyle As ObjectId
            Get
                If m_DimSty.IsNull Then m_DimSty = SymbolTable.FindId(Me, DimStyleTableId, "Standard")
                Return m_DimSty
            End Get
            Set(value As ObjectId)
                m_DimSty = value
            End Set
        End Property
        Public Property Dimscale As Double = 1.0
        ''' <summary>Leaves in the collection only the ids nothing refers to (a block definition is
        ''' referred to by a block reference that is not erased).</summary>
        Public Sub Purge(ids As ObjectIdCollection)
            Dim UsdIds As New HashSet(Of ObjectId)
            For Each Obj In StubObjects()
                Dim BlkRef = TryCast(Obj, BlockReference)
                If BlkRef IsNot Nothing AndAlso Not BlkRef.IsErased Then UsdIds.Add(BlkRef.BlockTableRecord)
            Next
            For Idx = ids.Count - 1 To 0 Step -1
                If UsdIds.Contains(ids(Idx)) Then ids.RemoveAt(Idx)
            Next
        End Sub
    End Class

    Partial Public Class BlockReference
        ''' <summary>Adds the block's entities, placed as the reference shows them, to the space holding the reference.</summary>
        Public Sub ExplodeToOwnerSpace()
            Dim EntSet As New DBObjectCollection()
            Explode(EntSet)
            Dim OwnRec As BlockTableRecord = OwnerId.m_Obj
            Dim ActTrn = Database.TransactionManager.TopTransaction
            For Each Ent As Entity In EntSet
                OwnRec.AppendEntity(Ent)
                If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(Ent, True)
            Next
        End Sub
    End Class

    Partial Public Class Leader
        Public Property Dimscale As Double = 1.0
        ''' <summary>Recomputes the leader against its annotation; the stand-in keeps the vertices as given.</summary>
        Public Sub EvaluateLeader()
        End Sub
    End Class

    Partial Public Class AlignedDimension
        Public Property Elevation As Double
    End Class

    ''' <summary>A field code whose "%&lt;\_FldIdx n&gt;%" placeholders the child fields fill.</summary>
    Public Class FieldCodeWithChildren
        Public Property FieldCode As String = ""
        Friend ReadOnly Children As New SortedDictionary(Of Integer, Field)
        Public Sub Add(index As Integer, field As Field)
            Children(index) = field
        End Sub
    End Class

    Partial Public Class Field
        Private m_Chd As New SortedDictionary(Of Integer, Field)
        Public Property EvaluationOption As Integer
        ''' <summary>A field from a text holding field placeholders (textField True) or from a field code.</summary>
        Public Sub New(value As String, textField As Boolean)
            m_Cod = value
        End Sub
        Public Function GetFieldCodeWithChildren() As FieldCodeWithChildren
            Dim CodChd As New FieldCodeWithChildren With {.FieldCode = m_Cod}
            For Each KeyVal In m_Chd
                CodChd.Add(KeyVal.Key, KeyVal.Value)
            Next
            Return CodChd
        End Function
        Public Sub SetFieldCodeWithChildren(fieldCode As FieldCodeWithChildren)
            m_Cod = fieldCode.FieldCode
            m_Chd = New SortedDictionary(Of Integer, Field)(fieldCode.Children)
        End Sub
        ''' <summary>Evaluates the children, puts their values in place of their placeholders, then the object properties.</summary>
        Public Sub Evaluate(evalOption As Integer, db As Database)
            Dim SavCod As String = m_Cod
            For Each KeyVal In m_Chd
                KeyVal.Value.Evaluate(evalOption, db)
                m_Cod = m_Cod.Replace("%<\_FldIdx " & KeyVal.Key.ToString() & ">%", KeyVal.Value.Value)
            Next
            ' A bare child code ("\AcObjProp ...") is read as one field.
            If m_Cod.StartsWith("\") Then m_Cod = "%<" & m_Cod & ">%"
            Evaluate(db)
            m_Cod = SavCod
        End Sub
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    ''' <summary>Traits of what a jig draws next (only the colour is kept).</summary>
    Partial Public Class SubEntityTraits
        Public Property Color As Short
    End Class
    ''' <summary>What a jig or an overrule draws: each line is kept in StubDrawn (Regen.vb).</summary>
    Partial Public Class WorldGeometry
        Public Function WorldLine(startPoint As Point3d, endPoint As Point3d) As Boolean
            StubNote("line", startPoint, endPoint)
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

Namespace Teigha.Colors
    Partial Public Class EntityColor
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte
        ''' <summary>A true colour.</summary>
        Public Sub New(red As Byte, green As Byte, blue As Byte)
            Me.Red = red : Me.Green = green : Me.Blue = blue
        End Sub
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    Public Enum Projection
        kPlanar = 0
        kBox = 1
        kCylinder = 2
        kSphere = 3
    End Enum
    Public Enum Tiling
        kInheritTiling = 0
        kTile = 1
        kCrop = 2
        kClamp = 3
        kMirror = 4
    End Enum
    Public Enum AutoTransform
        kInheritAutoTransform = 0
        kNone = 1
        kObject = 2
        kModel = 4
    End Enum
    Public Enum Source
        kScene = 0
        kFile = 1
        kProcedural = 2
    End Enum
    Public Enum Method
        kInherit = 0
        kOverride = 1
    End Enum
    ''' <summary>How a material map is laid on an object.</summary>
    Public Class Mapper
        Public ReadOnly Property Projection As Projection
        Public ReadOnly Property UTiling As Tiling
        Public ReadOnly Property VTiling As Tiling
        Public ReadOnly Property AutoTransform As AutoTransform
        Public ReadOnly Property Transform As Matrix3d
        Public Sub New(projection As Projection, uTiling As Tiling, vTiling As Tiling, autoTransform As AutoTransform, transform As Matrix3d)
            Me.Projection = projection : Me.UTiling = uTiling : Me.VTiling = vTiling
            Me.AutoTransform = autoTransform : Me.Transform = transform
        End Sub
    End Class
    Public Class MaterialTexture
    End Class
    ''' <summary>An image map of a material: its source file, blend factor and mapper.</summary>
    Public Class MaterialMap
        Public ReadOnly Property Source As Source
        Public ReadOnly Property SourceFileName As String
        Public ReadOnly Property Texture As MaterialTexture
        Public ReadOnly Property BlendFactor As Double
        Public ReadOnly Property Mapper As Mapper
        Public Sub New(source As Source, fileName As String, texture As MaterialTexture, blendFactor As Double, mapper As Mapper)
            Me.Source = source : SourceFileName = fileName : Me.Texture = texture
            Me.BlendFactor = blendFactor : Me.Mapper = mapper
        End Sub
    End Class
    Public Class MaterialColor
        Public ReadOnly Property Method As Method
        Public ReadOnly Property Factor As Double
        Public ReadOnly Property Color As Teigha.Colors.EntityColor
        Public Sub New(method As Method, factor As Double, color As Teigha.Colors.EntityColor)
            Me.Method = method : Me.Factor = factor : Me.Color = color
        End Sub
    End Class
    Public Class MaterialDiffuseComponent
        Public ReadOnly Property Color As MaterialColor
        Public ReadOnly Property Map As MaterialMap
        Public Sub New(color As MaterialColor, map As MaterialMap)
            Me.Color = color : Me.Map = map
        End Sub
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    ''' <summary>A render material, kept in the drawing's material dictionary.</summary>
    Public Class Material
        Inherits DBObject
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Diffuse As Teigha.GraphicsInterface.MaterialDiffuseComponent
        Public Property Reflectivity As Double
        Public Property Reflection As Teigha.GraphicsInterface.MaterialMap
        Public Property SelfIllumination As Double
    End Class

    Partial Public Class Database
        ''' <summary>The ACAD_MATERIAL dictionary of the named objects (made on first use).</summary>
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
                If Not NodDic.Contains("ACAD_MATERIAL") Then NodDic.SetAt("ACAD_MATERIAL", New DBDictionary())
                Return NodDic.GetAt("ACAD_MATERIAL")
            End Get
        End Property
    End Class

    Partial Public Class Entity
        Public Property MaterialId As ObjectId
        ''' <summary>The entity's own coordinate system; the stand-in's entities lie in the world system.</summary>
        Public Overridable ReadOnly Property Ecs As Matrix3d
            Get
                Return Matrix3d.Identity
            End Get
        End Property
    End Class

    Partial Public Class Spline
        Public ReadOnly Property HasFitData As Boolean
            Get
                Return m_Fit.Count > 0
            End Get
        End Property
        Public Sub SetFitPointAt(index As Integer, point As Point3d)
            m_Fit(index) = point
        End Sub
    End Class
End Namespace
