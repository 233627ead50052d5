' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' Point3dCollection and Point2dCollection (ordered lists of points).
Imports System.Collections.ObjectModel

Namespace Teigha.Geometry

    Partial Public Class Point3dCollection
        Inherits Collection(Of Point3d)
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(points As Point3d())
            For Each P As Point3d In points
                MyBase.Add(P)
            Next
        End Sub

        ''' <summary>Appends a point and returns its index.</summary>
        Public Shadows Function Add(value As Point3d) As Integer
            MyBase.Add(value)
            Return Count - 1
        End Function

        Public Function ToArray() As Point3d()
            Dim Arr(Count - 1) As Point3d
            CopyTo(Arr, 0)
            Return Arr
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Point2dCollection
        Inherits Collection(Of Point2d)
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(points As Point2d())
            For Each P As Point2d In points
                MyBase.Add(P)
            Next
        End Sub

        ''' <summary>Appends a point and returns its index.</summary>
        Public Shadows Function Add(value As Point2d) As Integer
            MyBase.Add(value)
            Return Count - 1
        End Function

        Public Function ToArray() As Point2d()
            Dim Arr(Count - 1) As Point2d
            CopyTo(Arr, 0)
            Return Arr
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
