' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' Tolerance, Plane and CoordinateSystem3d.
Imports System.Globalization

Namespace Teigha.Geometry

    ''' <summary>Distances under which two points or two vectors count as equal.</summary>
    Partial Public Structure Tolerance
        Private ReadOnly _EqPnt As Double
        Private ReadOnly _EqVec As Double
        Private Shared _Global As New Tolerance(0.0000000001, 0.0000000001)

        Public Sub New(equalVector As Double, equalPoint As Double)
            _EqVec = equalVector
            _EqPnt = equalPoint
        End Sub

        Public ReadOnly Property EqualPoint As Double
            Get
                Return _EqPnt
            End Get
        End Property

        Public ReadOnly Property EqualVector As Double
            Get
                Return _EqVec
            End Get
        End Property

        Public Shared Property [Global] As Tolerance
            Get
                Return _Global
            End Get
            Set(value As Tolerance)
                _Global = value
            End Set
        End Property
    End Structure

    ''' <summary>Infinite plane through a point with a normal; its X and Y axes follow the arbitrary axis rule.</summary>
    Partial Public Class Plane
        Implements IDisposable

        Private _Org As Point3d
        Private _Nrm As Vector3d

        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub

        Public Sub New(origin As Point3d, normal As Vector3d)
            [Set](origin, normal)
        End Sub

        ''' <summary>Plane through a point spanned by two vectors.</summary>
        Public Sub New(origin As Point3d, uAxis As Vector3d, vAxis As Vector3d)
            [Set](origin, uAxis.CrossProduct(vAxis))
        End Sub

        Public Sub [Set](origin As Point3d, normal As Vector3d)
            If normal.IsZeroLength() Then Throw New ArgumentException("Zero-length plane normal.")
            _Org = origin
            _Nrm = normal.GetNormal()
        End Sub

        Public ReadOnly Property PointOnPlane As Point3d
            Get
                Return _Org
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return _Nrm
            End Get
        End Property

        Public Function DistanceTo(point As Point3d) As Double
            Return Math.Abs(_Org.GetVectorTo(point).DotProduct(_Nrm))
        End Function

        Public Function GetCoordinateSystem() As CoordinateSystem3d
            Return New CoordinateSystem3d(_Org, AxisX(_Nrm), AxisY(_Nrm))
        End Function

        ''' <summary>X axis of a plane with this normal (arbitrary axis rule: Wy x N when N is near Z, else Wz x N).</summary>
        Friend Shared Function AxisX(normal As Vector3d) As Vector3d
            Dim N As Vector3d = normal.GetNormal()
            Const Lim As Double = 1.0 / 64.0
            If Math.Abs(N.X) < Lim AndAlso Math.Abs(N.Y) < Lim Then
                Return Vector3d.YAxis.CrossProduct(N).GetNormal()
            End If
            Return Vector3d.ZAxis.CrossProduct(N).GetNormal()
        End Function

        Friend Shared Function AxisY(normal As Vector3d) As Vector3d
            Dim N As Vector3d = normal.GetNormal()
            Return N.CrossProduct(AxisX(N)).GetNormal()
        End Function

        ''' <summary>
        ''' Dispose has an empty body in this stub and releases nothing, unlike the host's Plane,
        ''' which wraps a native geometry object and frees that object when disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Origin and three axes.</summary>
    Partial Public Structure CoordinateSystem3d
        Private ReadOnly _Org As Point3d
        Private ReadOnly _X As Vector3d
        Private ReadOnly _Y As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            _Org = origin
            _X = xAxis
            _Y = yAxis
        End Sub

        Public ReadOnly Property Origin As Point3d
            Get
                Return _Org
            End Get
        End Property

        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return _X
            End Get
        End Property

        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return _Y
            End Get
        End Property

        Public ReadOnly Property Zaxis As Vector3d
            Get
                Dim Z As Vector3d = _X.CrossProduct(_Y)
                If Z.IsZeroLength() Then Return Z
                Return Z.GetNormal()
            End Get
        End Property

        Public Shared ReadOnly Property Identity As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "(" & _Org.ToString() & "," & _X.ToString() & "," & _Y.ToString() & "," & Zaxis.ToString() & ")"
        End Function
    End Structure

    Friend Module GeoFmt
        Friend Function Num(v As Double) As String
            Return v.ToString(CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace
