' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' the curve family (Entity3d, Curve3d, LineSegment3d, CircularArc3d, PointOnCurve3d and their 2D kin
' Entity2d, Curve2d, LineSegment2d, PointOnCurve2d). Angles are radians; arcs run counter-clockwise
' about their normal, measured from their reference vector.

Namespace Teigha.Geometry

#Region "3D"

    Partial Public MustInherit Class Entity3d
        Implements IDisposable

        Public MustOverride Function TransformBy(transform As Matrix3d) As Entity3d

        Public Function ScaleBy(scaleFactor As Double, center As Point3d) As Entity3d
            Return TransformBy(Matrix3d.Scaling(scaleFactor, center))
        End Function

        Public Function RotateBy(angle As Double, axis As Vector3d, center As Point3d) As Entity3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, center))
        End Function

        Public Function Mirror(mirrorPlane As Plane) As Entity3d
            Return TransformBy(Matrix3d.Mirroring(mirrorPlane))
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub. In the host library, geometry objects wrap native
        ''' objects, and Dispose releases them.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public MustInherit Class Curve3d
        Inherits Entity3d

        Public MustOverride ReadOnly Property StartPoint As Point3d
        Public MustOverride ReadOnly Property EndPoint As Point3d
        Public MustOverride Function EvaluatePoint(parameter As Double) As Point3d
        Public MustOverride Function GetParameterOf(point As Point3d) As Double
        Public MustOverride Function GetClosestPointTo(point As Point3d) As PointOnCurve3d
        Public MustOverride Function GetLength(fromParameter As Double, toParameter As Double) As Double

        Public Function GetDistanceTo(point As Point3d) As Double
            Return GetClosestPointTo(point).Point.DistanceTo(point)
        End Function

        Public Function IsOn(point As Point3d) As Boolean
            Return IsOn(point, Tolerance.Global)
        End Function

        Public Function IsOn(point As Point3d, tolerance As Tolerance) As Boolean
            Return GetDistanceTo(point) <= tolerance.EqualPoint
        End Function
    End Class

    ''' <summary>A point of a curve with its parameter.</summary>
    Partial Public Class PointOnCurve3d
        Implements IDisposable

        Private ReadOnly _Crv As Curve3d
        Private ReadOnly _Prm As Double

        Public Sub New(curve As Curve3d, parameter As Double)
            _Crv = curve
            _Prm = parameter
        End Sub

        Public ReadOnly Property Curve As Curve3d
            Get
                Return _Crv
            End Get
        End Property

        Public ReadOnly Property Parameter As Double
            Get
                Return _Prm
            End Get
        End Property

        Public ReadOnly Property Point As Point3d
            Get
                Return _Crv.EvaluatePoint(_Prm)
            End Get
        End Property

        ''' <summary>
        ''' Dispose does nothing in this stub. In the host library, this object wraps a native one
        ''' that Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Straight segment; parameter 0 at the start point, 1 at the end point.</summary>
    Partial Public Class LineSegment3d
        Inherits Curve3d

        Private _Beg As Point3d
        Private _End As Point3d

        Public Sub New()
            Me.New(Point3d.Origin, New Point3d(1, 0, 0))
        End Sub

        Public Sub New(point1 As Point3d, point2 As Point3d)
            [Set](point1, point2)
        End Sub

        Public Sub [Set](point1 As Point3d, point2 As Point3d)
            _Beg = point1
            _End = point2
        End Sub

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return _Beg
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return _End
            End Get
        End Property

        Public ReadOnly Property MidPoint As Point3d
            Get
                Return EvaluatePoint(0.5)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _Beg.DistanceTo(_End)
            End Get
        End Property

        ''' <summary>Unit vector from start to end.</summary>
        Public ReadOnly Property Direction As Vector3d
            Get
                Return _Beg.GetVectorTo(_End).GetNormal()
            End Get
        End Property

        Public Overrides Function EvaluatePoint(parameter As Double) As Point3d
            Return _Beg + _Beg.GetVectorTo(_End) * parameter
        End Function

        ''' <summary>Parameter of the foot of the perpendicular from the point (not clamped).</summary>
        Public Overrides Function GetParameterOf(point As Point3d) As Double
            Dim Vec As Vector3d = _Beg.GetVectorTo(_End)
            If Vec.LengthSqrd = 0 Then Return 0
            Return _Beg.GetVectorTo(point).DotProduct(Vec) / Vec.LengthSqrd
        End Function

        Public Overrides Function GetClosestPointTo(point As Point3d) As PointOnCurve3d
            Return New PointOnCurve3d(Me, Math.Max(0.0, Math.Min(1.0, GetParameterOf(point))))
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return Math.Abs(toParameter - fromParameter) * Length
        End Function

        ''' <summary>Crossing point with another segment, or Nothing when they do not meet.</summary>
        Public Function IntersectWith(segment As LineSegment3d) As Point3d()
            Return IntersectWith(segment, Tolerance.Global)
        End Function

        Public Function IntersectWith(segment As LineSegment3d, tolerance As Tolerance) As Point3d()
            Dim D1 As Vector3d = _Beg.GetVectorTo(_End), D2 As Vector3d = segment.StartPoint.GetVectorTo(segment.EndPoint)
            Dim R As Vector3d = segment.StartPoint.GetVectorTo(_Beg)
            Dim A As Double = D1.DotProduct(D1), B As Double = D1.DotProduct(D2), C As Double = D2.DotProduct(D2)
            Dim D As Double = D1.DotProduct(R), E As Double = D2.DotProduct(R)
            Dim Den As Double = A * C - B * B
            If A = 0 OrElse C = 0 OrElse Math.Abs(Den) <= 0.000000000001 * A * C Then Return Nothing
            Dim S As Double = (B * E - C * D) / Den
            Dim T As Double = (A * E - B * D) / Den
            Dim TolS As Double = tolerance.EqualPoint / Math.Sqrt(A), TolT As Double = tolerance.EqualPoint / Math.Sqrt(C)
            If S < -TolS OrElse S > 1 + TolS OrElse T < -TolT OrElse T > 1 + TolT Then Return Nothing
            Dim P1 As Point3d = EvaluatePoint(S), P2 As Point3d = segment.EvaluatePoint(T)
            If P1.DistanceTo(P2) > tolerance.EqualPoint Then Return Nothing
            Return New Point3d() {P1}
        End Function

        Public Overrides Function TransformBy(transform As Matrix3d) As Entity3d
            _Beg = _Beg.TransformBy(transform)
            _End = _End.TransformBy(transform)
            Return Me
        End Function
    End Class

    ''' <summary>Circle or arc: center, unit normal, unit reference vector in its plane, radius and
    ''' start/end angles measured counter-clockwise about the normal from the reference vector.</summary>
    Partial Public Class CircularArc3d
        Inherits Curve3d

        Private _Cen As Point3d
        Private _Nrm As Vector3d
        Private _Ref As Vector3d
        Private _Rad As Double
        Private _Sta As Double
        Private _End As Double

        ''' <summary>Unit circle about the origin in the XY plane.</summary>
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis, 1.0)
        End Sub

        ''' <summary>Full circle.</summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            [Set](center, normal, radius)
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, referenceVector As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            [Set](center, normal, referenceVector, radius, startAngle, endAngle)
        End Sub

        ''' <summary>Arc from the start point through the middle point to the end point.</summary>
        Public Sub New(startPoint As Point3d, pointOnArc As Point3d, endPoint As Point3d)
            [Set](startPoint, pointOnArc, endPoint)
        End Sub

        Public Sub [Set](center As Point3d, normal As Vector3d, radius As Double)
            [Set](center, normal, Plane.AxisX(normal), radius, 0.0, 2 * Math.PI)
        End Sub

        Public Sub [Set](center As Point3d, normal As Vector3d, referenceVector As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            If normal.IsZeroLength() Then Throw New ArgumentException("Zero-length arc normal.")
            _Cen = center
            _Nrm = normal.GetNormal()
            ' The reference vector is kept in the arc's plane.
            Dim RefVec As Vector3d = referenceVector.Subtract(_Nrm * referenceVector.DotProduct(_Nrm))
            _Ref = If(RefVec.IsZeroLength(), Plane.AxisX(_Nrm), RefVec.GetNormal())
            _Rad = radius
            _Sta = startAngle
            _End = endAngle
            If _End < _Sta Then _End += 2 * Math.PI * Math.Ceiling((_Sta - _End) / (2 * Math.PI))
        End Sub

        ''' <summary>Arc through three points: reference vector towards the start point, start angle 0.</summary>
        Public Sub [Set](startPoint As Point3d, pointOnArc As Point3d, endPoint As Point3d)
            Dim A As Vector3d = endPoint.GetVectorTo(startPoint), B As Vector3d = endPoint.GetVectorTo(pointOnArc)
            Dim AxB As Vector3d = A.CrossProduct(B)
            If AxB.Length <= Tolerance.Global.EqualVector * A.Length * B.Length OrElse AxB.LengthSqrd = 0 Then
                Throw New ArgumentException("The three points are on one line.")
            End If
            ' Circumcenter of the triangle.
            Dim Cen As Point3d = endPoint + (B * A.LengthSqrd - A * B.LengthSqrd).CrossProduct(AxB) / (2 * AxB.LengthSqrd)
            ' Start -> middle -> end turns counter-clockwise about this normal.
            Dim Nrm As Vector3d = startPoint.GetVectorTo(pointOnArc).CrossProduct(pointOnArc.GetVectorTo(endPoint)).GetNormal()
            Dim RefVec As Vector3d = Cen.GetVectorTo(startPoint)
            Dim Swp As Double = RefVec.GetAngleTo(Cen.GetVectorTo(endPoint), Nrm)
            If Swp <= 0 Then Swp = 2 * Math.PI
            [Set](Cen, Nrm, RefVec, RefVec.Length, 0.0, Swp)
        End Sub

        Public ReadOnly Property Center As Point3d
            Get
                Return _Cen
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return _Nrm
            End Get
        End Property

        Public ReadOnly Property ReferenceVector As Vector3d
            Get
                Return _Ref
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _Rad
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return _Sta
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return _End
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return _End - _Sta >= 2 * Math.PI - 0.000000000001
            End Get
        End Property

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return EvaluatePoint(_Sta)
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return EvaluatePoint(_End)
            End Get
        End Property

        ''' <summary>Point at an angle (the parameter) from the reference vector.</summary>
        Public Overrides Function EvaluatePoint(parameter As Double) As Point3d
            Dim YVec As Vector3d = _Nrm.CrossProduct(_Ref)
            Return _Cen + (_Ref * Math.Cos(parameter) + YVec * Math.Sin(parameter)) * _Rad
        End Function

        ''' <summary>Angle of the point about the center, from StartAngle up to StartAngle + 2 pi.</summary>
        Public Overrides Function GetParameterOf(point As Point3d) As Double
            Dim Vec As Vector3d = _Cen.GetVectorTo(point)
            Dim Ang As Double = Math.Atan2(Vec.DotProduct(_Nrm.CrossProduct(_Ref)), Vec.DotProduct(_Ref))
            While Ang < _Sta
                Ang += 2 * Math.PI
            End While
            While Ang >= _Sta + 2 * Math.PI
                Ang -= 2 * Math.PI
            End While
            Return Ang
        End Function

        Public Overrides Function GetClosestPointTo(point As Point3d) As PointOnCurve3d
            Dim Prm As Double = GetParameterOf(point)
            If Prm > _End Then
                ' Outside the sweep: the nearer end.
                Prm = If(EvaluatePoint(_Sta).DistanceTo(point) <= EvaluatePoint(_End).DistanceTo(point), _Sta, _End)
            End If
            Return New PointOnCurve3d(Me, Prm)
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return Math.Abs(toParameter - fromParameter) * _Rad
        End Function

        Public Overrides Function TransformBy(transform As Matrix3d) As Entity3d
            If IsClosed Then
                Dim RefVec As Vector3d = _Ref.TransformBy(transform)
                Dim Nrm As Vector3d = RefVec.CrossProduct(_Nrm.CrossProduct(_Ref).TransformBy(transform))
                [Set](_Cen.TransformBy(transform), Nrm, RefVec, _Rad * RefVec.Length, _Sta, _End)
            Else
                [Set](StartPoint.TransformBy(transform), EvaluatePoint((_Sta + _End) / 2).TransformBy(transform), EndPoint.TransformBy(transform))
            End If
            Return Me
        End Function
    End Class

#End Region

#Region "2D"

    Partial Public MustInherit Class Entity2d
        Implements IDisposable

        ''' <summary>
        ''' Dispose does nothing in this stub. In the host library, 2D geometry objects wrap native
        ''' objects, and Dispose releases them.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public MustInherit Class Curve2d
        Inherits Entity2d

        Public MustOverride ReadOnly Property StartPoint As Point2d
        Public MustOverride ReadOnly Property EndPoint As Point2d
        Public MustOverride Function EvaluatePoint(parameter As Double) As Point2d
        Public MustOverride Function GetParameterOf(point As Point2d) As Double
        Public MustOverride Function GetClosestPointTo(point As Point2d) As PointOnCurve2d

        Public Function GetDistanceTo(point As Point2d) As Double
            Return GetClosestPointTo(point).Point.GetDistanceTo(point)
        End Function

        Public Function IsOn(point As Point2d) As Boolean
            Return GetDistanceTo(point) <= Tolerance.Global.EqualPoint
        End Function
    End Class

    ''' <summary>A point of a 2D curve with its parameter.</summary>
    Partial Public Class PointOnCurve2d
        Implements IDisposable

        Private ReadOnly _Crv As Curve2d
        Private ReadOnly _Prm As Double

        Public Sub New(curve As Curve2d, parameter As Double)
            _Crv = curve
            _Prm = parameter
        End Sub

        Public ReadOnly Property Curve As Curve2d
            Get
                Return _Crv
            End Get
        End Property

        Public ReadOnly Property Parameter As Double
            Get
                Return _Prm
            End Get
        End Property

        Public ReadOnly Property Point As Point2d
            Get
                Return _Crv.EvaluatePoint(_Prm)
            End Get
        End Property

        ''' <summary>
        ''' Dispose does nothing in this stub. In the host library, this object wraps a native one
        ''' that Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Straight 2D segment; parameter 0 at the start point, 1 at the end point.</summary>
    Partial Public Class LineSegment2d
        Inherits Curve2d

        Private _Beg As Point2d
        Private _End As Point2d

        Public Sub New()
            Me.New(Point2d.Origin, New Point2d(1, 0))
        End Sub

        Public Sub New(point1 As Point2d, point2 As Point2d)
            [Set](point1, point2)
        End Sub

        Public Sub [Set](point1 As Point2d, point2 As Point2d)
            _Beg = point1
            _End = point2
        End Sub

        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return _Beg
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return _End
            End Get
        End Property

        Public ReadOnly Property MidPoint As Point2d
            Get
                Return EvaluatePoint(0.5)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _Beg.GetDistanceTo(_End)
            End Get
        End Property

        Public ReadOnly Property Direction As Vector2d
            Get
                Return _Beg.GetVectorTo(_End).GetNormal()
            End Get
        End Property

        Public Overrides Function EvaluatePoint(parameter As Double) As Point2d
            Return _Beg + _Beg.GetVectorTo(_End) * parameter
        End Function

        ''' <summary>Parameter of the foot of the perpendicular from the point (not clamped).</summary>
        Public Overrides Function GetParameterOf(point As Point2d) As Double
            Dim Vec As Vector2d = _Beg.GetVectorTo(_End)
            Dim Len2 As Double = Vec.DotProduct(Vec)
            If Len2 = 0 Then Return 0
            Return _Beg.GetVectorTo(point).DotProduct(Vec) / Len2
        End Function

        ''' <summary>Nearest point of the segment (parameter kept within 0..1).</summary>
        Public Overrides Function GetClosestPointTo(point As Point2d) As PointOnCurve2d
            Return New PointOnCurve2d(Me, Math.Max(0.0, Math.Min(1.0, GetParameterOf(point))))
        End Function

        ''' <summary>Crossing point with another segment, or Nothing when they do not meet.</summary>
        Public Function IntersectWith(segment As LineSegment2d) As Point2d()
            Dim D1 As Vector2d = _Beg.GetVectorTo(_End), D2 As Vector2d = segment.StartPoint.GetVectorTo(segment.EndPoint)
            Dim Den As Double = D1.X * D2.Y - D1.Y * D2.X
            If Den = 0 Then Return Nothing
            Dim R As Vector2d = _Beg.GetVectorTo(segment.StartPoint)
            Dim S As Double = (R.X * D2.Y - R.Y * D2.X) / Den
            Dim T As Double = (R.X * D1.Y - R.Y * D1.X) / Den
            Dim Tol As Double = Tolerance.Global.EqualPoint
            If S < -Tol / D1.Length OrElse S > 1 + Tol / D1.Length OrElse T < -Tol / D2.Length OrElse T > 1 + Tol / D2.Length Then Return Nothing
            Return New Point2d() {EvaluatePoint(S)}
        End Function
    End Class

#End Region

End Namespace
