' Stand-in for the BricsCAD host: members added for the plug-in's dialogs (Dlg009a):
' the drawing's pick-first selection change event (ExtDataEdit palette); ObjectId order (FigSubdivide).
Namespace Bricscad.ApplicationServices
    Partial Public Class Document
        ''' <summary>Raised when the drawing's pick-first (implied) selection changes.</summary>
        Public Event ImpliedSelectionChanged As EventHandler
        Friend Sub OnImpliedSelectionChanged()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Structure ObjectId
        ' Ids order as their handles, so a later object has the greater id.
        Public Shared Operator >(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) > 0
        End Operator
        Public Shared Operator <(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) < 0
        End Operator
    End Structure
End Namespace

' Hatch: a pattern over closed loops of vertices (ExtDataDraw, GeoBoreColumns).
Namespace Teigha.DatabaseServices
    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum
    Partial Public Class Hatch
        Inherits Entity
        Private m_Loops As New List(Of List(Of Geometry.Point3d))
        Public Property PatternName As String = ""
        Public Property PatternType As HatchPatternType
        Public Property PatternScale As Double = 1.0
        Public Property PatternAngle As Double
        Public Property Associative As Boolean
        Public Property Elevation As Double
        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            PatternType = patType
            PatternName = patName
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return m_Loops.Count
            End Get
        End Property
        ''' <summary>Adds a loop of straight-sided vertices (bulges other than zero are not kept).</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Geometry.Point2dCollection, bulges As Geometry.DoubleCollection)
            m_Loops.Add(vertices.Cast(Of Geometry.Point2d).Select(Function(p) New Geometry.Point3d(p.X, p.Y, Elevation)).ToList())
        End Sub
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub
        ''' <summary>The outer loop's area less the others' (plan view).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim TotAre As Double = 0
                For i = 0 To m_Loops.Count - 1
                    Dim LopAre As Double = 0
                    Dim Lop = m_Loops(i)
                    For j = 0 To Lop.Count - 1
                        Dim a = Lop(j), b = Lop((j + 1) Mod Lop.Count)
                        LopAre += a.X * b.Y - b.X * a.Y
                    Next
                    TotAre += If(i = 0, 1, -1) * Math.Abs(LopAre) / 2
                Next
                Return TotAre
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Geometry.Point3d)
            Return m_Loops.SelectMany(Function(l) l).ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Geometry.Matrix3d)
            m_Loops = m_Loops.Select(Function(l) l.Select(Function(p) p.TransformBy(transform)).ToList()).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Loops = m_Loops.Select(Function(l) New List(Of Geometry.Point3d)(l)).ToList()
        End Sub
    End Class
End Namespace

' Annotative flag (EpaSwmmImport); solid history flag (GeoBoreCylinders); double crosshatch (GeoBoreColumns).
Namespace Teigha.DatabaseServices
    Partial Public Class DBObject
        Public Property Annotative As Boolean
    End Class
    Partial Public Class Solid3d
        Public Property RecordHistory As Boolean
    End Class
    Partial Public Class Hatch
        Public Property PatternDouble As Boolean
    End Class
End Namespace
