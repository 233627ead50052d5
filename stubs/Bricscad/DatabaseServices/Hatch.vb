' Stand-in for the BricsCAD host's Teigha.DatabaseServices hatch: a pattern over closed loops of
' vertices (ExtDataDraw, GeoBoreColumns). Written from the plug-in's calls.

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
            ' The loop type is ignored here, while the real hatch keeps it with the loop; vertices
            ' take the Elevation current at this call.
            m_Loops.Add(vertices.Cast(Of Geometry.Point2d).Select(Function(p) New Geometry.Point3d(p.X, p.Y, Elevation)).ToList())
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, whereas the real hatch computes its pattern lines from the
        ''' loops.
        ''' </summary>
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
        ' Double crosshatch (GeoBoreColumns).
        Public Property PatternDouble As Boolean
    End Class

End Namespace
