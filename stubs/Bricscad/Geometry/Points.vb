' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' Point3d and Point2d.

Namespace Teigha.Geometry

    ''' <summary>Point in 3D space (immutable).</summary>
    Partial Public Structure Point3d
        Private ReadOnly _X As Double
        Private ReadOnly _Y As Double
        Private ReadOnly _Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _X = x : _Y = y : _Z = z
        End Sub

        Public Sub New(xyz As Double())
            Me.New(xyz(0), xyz(1), xyz(2))
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _X
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _Y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _Z
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Double
            Get
                Select Case index
                    Case 0 : Return _X
                    Case 1 : Return _Y
                    Case 2 : Return _Z
                End Select
                Throw New IndexOutOfRangeException()
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function ToArray() As Double()
            Return New Double() {_X, _Y, _Z}
        End Function

        Public Function DistanceTo(point As Point3d) As Double
            Return GetVectorTo(point).Length
        End Function

        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return New Vector3d(point.X - _X, point.Y - _Y, point.Z - _Z)
        End Function

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(_X, _Y, _Z)
        End Function

        Public Function Add(vector As Vector3d) As Point3d
            Return New Point3d(_X + vector.X, _Y + vector.Y, _Z + vector.Z)
        End Function

        Public Function Subtract(vector As Vector3d) As Point3d
            Return New Point3d(_X - vector.X, _Y - vector.Y, _Z - vector.Z)
        End Function

        Public Function MultiplyBy(factor As Double) As Point3d
            Return New Point3d(_X * factor, _Y * factor, _Z * factor)
        End Function

        Public Function DivideBy(factor As Double) As Point3d
            Return New Point3d(_X / factor, _Y / factor, _Z / factor)
        End Function

        Public Function TransformBy(matrix As Matrix3d) As Point3d
            Return matrix.Apply(Me)
        End Function

        ''' <summary>Rotation by an angle (radians, counter-clockwise looking down the axis) about an axis through a point.</summary>
        Public Function RotateBy(angle As Double, axis As Vector3d, center As Point3d) As Point3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, center))
        End Function

        Public Function ScaleBy(factor As Double, center As Point3d) As Point3d
            Return TransformBy(Matrix3d.Scaling(factor, center))
        End Function

        Public Function IsEqualTo(point As Point3d) As Boolean
            Return IsEqualTo(point, Tolerance.Global)
        End Function

        Public Function IsEqualTo(point As Point3d, tolerance As Tolerance) As Boolean
            Return DistanceTo(point) <= tolerance.EqualPoint
        End Function

        ''' <summary>Coordinates of the point, projected onto the plane, in the plane's own axes.</summary>
        Public Function Convert2d(onPlane As Plane) As Point2d
            Dim Vec As Vector3d = onPlane.PointOnPlane.GetVectorTo(Me)
            Return New Point2d(Vec.DotProduct(Plane.AxisX(onPlane.Normal)), Vec.DotProduct(Plane.AxisY(onPlane.Normal)))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point3d Then Return False
            Return IsEqualTo(DirectCast(obj, Point3d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _X.GetHashCode() Xor (_Y.GetHashCode() << 7) Xor (_Z.GetHashCode() << 13)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Num(_X) & "," & Num(_Y) & "," & Num(_Z) & ")"
        End Function

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Point3d, b As Vector3d) As Point3d
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As Point3d, b As Vector3d) As Point3d
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator *(a As Point3d, f As Double) As Point3d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(f As Double, a As Point3d) As Point3d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(m As Matrix3d, a As Point3d) As Point3d
            Return a.TransformBy(m)
        End Operator

        Public Shared Operator /(a As Point3d, f As Double) As Point3d
            Return a.DivideBy(f)
        End Operator
    End Structure

    ''' <summary>Point in the plane (immutable).</summary>
    Partial Public Structure Point2d
        Private ReadOnly _X As Double
        Private ReadOnly _Y As Double

        Public Sub New(x As Double, y As Double)
            _X = x : _Y = y
        End Sub

        Public Sub New(xy As Double())
            Me.New(xy(0), xy(1))
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _X
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _Y
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Double
            Get
                Select Case index
                    Case 0 : Return _X
                    Case 1 : Return _Y
                End Select
                Throw New IndexOutOfRangeException()
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property

        Public Function ToArray() As Double()
            Return New Double() {_X, _Y}
        End Function

        Public Function GetDistanceTo(point As Point2d) As Double
            Return GetVectorTo(point).Length
        End Function

        Public Function GetVectorTo(point As Point2d) As Vector2d
            Return New Vector2d(point.X - _X, point.Y - _Y)
        End Function

        Public Function GetAsVector() As Vector2d
            Return New Vector2d(_X, _Y)
        End Function

        Public Function Add(vector As Vector2d) As Point2d
            Return New Point2d(_X + vector.X, _Y + vector.Y)
        End Function

        Public Function Subtract(vector As Vector2d) As Point2d
            Return New Point2d(_X - vector.X, _Y - vector.Y)
        End Function

        Public Function MultiplyBy(factor As Double) As Point2d
            Return New Point2d(_X * factor, _Y * factor)
        End Function

        Public Function DivideBy(factor As Double) As Point2d
            Return New Point2d(_X / factor, _Y / factor)
        End Function

        ''' <summary>Rotation by an angle (radians, counter-clockwise) about a point.</summary>
        Public Function RotateBy(angle As Double, center As Point2d) As Point2d
            Return center.Add(center.GetVectorTo(Me).RotateBy(angle))
        End Function

        Public Function ScaleBy(factor As Double, center As Point2d) As Point2d
            Return center.Add(center.GetVectorTo(Me).MultiplyBy(factor))
        End Function

        Public Function IsEqualTo(point As Point2d) As Boolean
            Return IsEqualTo(point, Tolerance.Global)
        End Function

        Public Function IsEqualTo(point As Point2d, tolerance As Tolerance) As Boolean
            Return GetDistanceTo(point) <= tolerance.EqualPoint
        End Function

        ''' <summary>The 3D point with these coordinates in the plane's axes.</summary>
        Public Function Convert3d(onPlane As Plane) As Point3d
            Return onPlane.PointOnPlane + Plane.AxisX(onPlane.Normal) * _X + Plane.AxisY(onPlane.Normal) * _Y
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point2d Then Return False
            Return IsEqualTo(DirectCast(obj, Point2d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _X.GetHashCode() Xor (_Y.GetHashCode() << 7)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Num(_X) & "," & Num(_Y) & ")"
        End Function

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Point2d, b As Vector2d) As Point2d
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As Point2d, b As Vector2d) As Point2d
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator *(a As Point2d, f As Double) As Point2d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(f As Double, a As Point2d) As Point2d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator /(a As Point2d, f As Double) As Point2d
            Return a.DivideBy(f)
        End Operator
    End Structure

End Namespace
