' Stand-in for the BricsCAD host's Teigha.Geometry Scale3d, and the number collections that the
' curves use. Written from the plug-in's calls.
Namespace Teigha.Geometry

    Partial Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Function GetMatrix() As Matrix3d
            ' Scales by X alone, ignoring Y and Z; the host scales each axis by its own factor.
            Return Matrix3d.Scaling(X, Point3d.Origin)
        End Function
    End Structure

    Partial Public Class DoubleCollection
        Inherits System.Collections.ObjectModel.Collection(Of Double)
        Public Sub New()
        End Sub
        Public Sub New(values As Double())
            For Each DblVal In values
                Add(DblVal)
            Next
        End Sub
        Public Function ToArray() As Double()
            Return Me.ToList().ToArray()
        End Function
    End Class

    Partial Public Class IntegerCollection
        Inherits System.Collections.ObjectModel.Collection(Of Integer)
    End Class

End Namespace
