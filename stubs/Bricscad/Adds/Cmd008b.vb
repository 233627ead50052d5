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
