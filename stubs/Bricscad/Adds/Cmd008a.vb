' Stand-in for the BricsCAD host: members added for the plug-in's command modules (Cmd008a):
' the entity jig (CircleJig), removing ids from a group (Parcels), 2D extents and the text style of the graphics interface (Support.ExtentsBox).
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Partial Public Structure Extents2d
        Private m_Min As Point2d
        Private m_Max As Point2d
        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            m_Min = New Point2d(Math.Min(minX, maxX), Math.Min(minY, maxY))
            m_Max = New Point2d(Math.Max(minX, maxX), Math.Max(minY, maxY))
        End Sub
        Public ReadOnly Property MinPoint As Point2d
            Get
                Return m_Min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return m_Max
            End Get
        End Property
    End Structure
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class Group
        ''' <summary>Takes each of the ids out of the group (Parcels.ObjectRemove).</summary>
        Public Sub Remove(ids As ObjectIdCollection)
            For Each Oid As ObjectId In ids
                Remove(Oid)
            Next
        End Sub
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    Partial Public Class TextStyle
        Public Property TextSize As Double = 1.0
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Partial Public Class JigPromptDistanceOptions
        Public Property Message As String = ""
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>The jig's prompts: each acquisition is one editor prompt (one line of input).</summary>
    Partial Public Class JigPrompts
        Private ReadOnly m_Edt As Editor
        Friend Sub New(edt As Editor)
            m_Edt = edt
        End Sub
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim Opt As New PromptDistanceOptions(options.Message)
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Return m_Edt.GetDistance(Opt)
        End Function
    End Class

    Partial Public MustInherit Class EntityJig
        Private ReadOnly m_Ent As Entity
        Protected Sub New(entity As Entity)
            m_Ent = entity
        End Sub
        Protected ReadOnly Property Entity As Entity
            Get
                Return m_Ent
            End Get
        End Property
        Protected MustOverride Function Update() As Boolean
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
    End Class
End Namespace
