' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' Vector3d and Vector2d.

Namespace Teigha.Geometry

    ''' <summary>Vector in 3D space (immutable).</summary>
    Partial Public Structure Vector3d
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

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_X * _X + _Y * _Y + _Z * _Z)
            End Get
        End Property

        Public ReadOnly Property LengthSqrd As Double
            Get
                Return _X * _X + _Y * _Y + _Z * _Z
            End Get
        End Property

        Public Function ToArray() As Double()
            Return New Double() {_X, _Y, _Z}
        End Function

        ''' <summary>Unit vector of the same direction (a zero vector stays zero).</summary>
        Public Function GetNormal() As Vector3d
            Dim Len As Double = Length
            If Len = 0 Then Return Me
            Return DivideBy(Len)
        End Function

        Public Function Normalize() As Vector3d
            Return GetNormal()
        End Function

        Public Function IsZeroLength() As Boolean
            Return IsZeroLength(Tolerance.Global)
        End Function

        Public Function IsZeroLength(tolerance As Tolerance) As Boolean
            Return Length <= tolerance.EqualVector
        End Function

        Public Function IsUnitLength() As Boolean
            Return Math.Abs(Length - 1.0) <= Tolerance.Global.EqualVector
        End Function

        Public Function Add(vector As Vector3d) As Vector3d
            Return New Vector3d(_X + vector.X, _Y + vector.Y, _Z + vector.Z)
        End Function

        Public Function Subtract(vector As Vector3d) As Vector3d
            Return New Vector3d(_X - vector.X, _Y - vector.Y, _Z - vector.Z)
        End Function

        Public Function MultiplyBy(factor As Double) As Vector3d
            Return New Vector3d(_X * factor, _Y * factor, _Z * factor)
        End Function

        Public Function DivideBy(factor As Double) As Vector3d
            Return New Vector3d(_X / factor, _Y / factor, _Z / factor)
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-_X, -_Y, -_Z)
        End Function

        Public Function DotProduct(vector As Vector3d) As Double
            Return _X * vector.X + _Y * vector.Y + _Z * vector.Z
        End Function

        Public Function CrossProduct(vector As Vector3d) As Vector3d
            Return New Vector3d(_Y * vector.Z - _Z * vector.Y, _Z * vector.X - _X * vector.Z, _X * vector.Y - _Y * vector.X)
        End Function

        ''' <summary>Angle between the two vectors, 0 to pi radians.</summary>
        Public Function GetAngleTo(vector As Vector3d) As Double
            Dim Crs As Double = CrossProduct(vector).Length
            Dim Dot As Double = DotProduct(vector)
            If Crs = 0 AndAlso Dot = 0 Then Return 0
            Return Math.Atan2(Crs, Dot)
        End Function

        ''' <summary>Angle from this vector to the other, 0 to 2 pi, counter-clockwise looking down the reference vector.</summary>
        Public Function GetAngleTo(vector As Vector3d, referenceVector As Vector3d) As Double
            Dim Ang As Double = GetAngleTo(vector)
            If CrossProduct(vector).DotProduct(referenceVector) < 0 Then Ang = 2 * Math.PI - Ang
            If Ang >= 2 * Math.PI Then Ang -= 2 * Math.PI
            Return Ang
        End Function

        ''' <summary>Angle of the vector projected onto the plane, 0 to 2 pi, counter-clockwise from the plane's X axis.</summary>
        Public Function AngleOnPlane(onPlane As Plane) As Double
            Dim Nrm As Vector3d = onPlane.Normal
            Dim Ang As Double = Math.Atan2(DotProduct(Plane.AxisY(Nrm)), DotProduct(Plane.AxisX(Nrm)))
            If Ang < 0 Then Ang += 2 * Math.PI
            Return Ang
        End Function

        Public Function IsParallelTo(vector As Vector3d) As Boolean
            Return IsParallelTo(vector, Tolerance.Global)
        End Function

        Public Function IsParallelTo(vector As Vector3d, tolerance As Tolerance) As Boolean
            If IsZeroLength(tolerance) OrElse vector.IsZeroLength(tolerance) Then Return False
            Return GetNormal().CrossProduct(vector.GetNormal()).Length <= tolerance.EqualVector
        End Function

        Public Function IsPerpendicularTo(vector As Vector3d) As Boolean
            Return IsPerpendicularTo(vector, Tolerance.Global)
        End Function

        Public Function IsPerpendicularTo(vector As Vector3d, tolerance As Tolerance) As Boolean
            If IsZeroLength(tolerance) OrElse vector.IsZeroLength(tolerance) Then Return False
            Return Math.Abs(GetNormal().DotProduct(vector.GetNormal())) <= tolerance.EqualVector
        End Function

        ''' <summary>A vector perpendicular to this one (the X axis of the plane with this normal).</summary>
        Public Function GetPerpendicularVector() As Vector3d
            If IsZeroLength() Then Return Me
            Return Plane.AxisX(Me)
        End Function

        Public Function TransformBy(matrix As Matrix3d) As Vector3d
            Return matrix.Apply(Me)
        End Function

        ''' <summary>Rotation by an angle (radians, counter-clockwise looking down the axis).</summary>
        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, Point3d.Origin))
        End Function

        Public Function IsEqualTo(vector As Vector3d) As Boolean
            Return IsEqualTo(vector, Tolerance.Global)
        End Function

        Public Function IsEqualTo(vector As Vector3d, tolerance As Tolerance) As Boolean
            Return Subtract(vector).Length <= tolerance.EqualVector
        End Function

        Public Function Convert2d(onPlane As Plane) As Vector2d
            Return New Vector2d(DotProduct(Plane.AxisX(onPlane.Normal)), DotProduct(Plane.AxisY(onPlane.Normal)))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector3d Then Return False
            Return IsEqualTo(DirectCast(obj, Vector3d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _X.GetHashCode() Xor (_Y.GetHashCode() << 7) Xor (_Z.GetHashCode() << 13)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Num(_X) & "," & Num(_Y) & "," & Num(_Z) & ")"
        End Function

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator

        Public Shared Operator *(a As Vector3d, f As Double) As Vector3d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(f As Double, a As Vector3d) As Vector3d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(m As Matrix3d, a As Vector3d) As Vector3d
            Return a.TransformBy(m)
        End Operator

        Public Shared Operator /(a As Vector3d, f As Double) As Vector3d
            Return a.DivideBy(f)
        End Operator
    End Structure

    ''' <summary>Vector in the plane (immutable).</summary>
    Partial Public Structure Vector2d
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

        Public Shared ReadOnly Property XAxis As Vector2d
            Get
                Return New Vector2d(1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector2d
            Get
                Return New Vector2d(0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_X * _X + _Y * _Y)
            End Get
        End Property

        ''' <summary>Direction angle, 0 to 2 pi, counter-clockwise from the X axis.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim Ang As Double = Math.Atan2(_Y, _X)
                If Ang < 0 Then Ang += 2 * Math.PI
                Return Ang
            End Get
        End Property

        Public Function ToArray() As Double()
            Return New Double() {_X, _Y}
        End Function

        Public Function GetNormal() As Vector2d
            Dim Len As Double = Length
            If Len = 0 Then Return Me
            Return DivideBy(Len)
        End Function

        Public Function IsZeroLength() As Boolean
            Return Length <= Tolerance.Global.EqualVector
        End Function

        Public Function Add(vector As Vector2d) As Vector2d
            Return New Vector2d(_X + vector.X, _Y + vector.Y)
        End Function

        Public Function Subtract(vector As Vector2d) As Vector2d
            Return New Vector2d(_X - vector.X, _Y - vector.Y)
        End Function

        Public Function MultiplyBy(factor As Double) As Vector2d
            Return New Vector2d(_X * factor, _Y * factor)
        End Function

        Public Function DivideBy(factor As Double) As Vector2d
            Return New Vector2d(_X / factor, _Y / factor)
        End Function

        Public Function Negate() As Vector2d
            Return New Vector2d(-_X, -_Y)
        End Function

        Public Function DotProduct(vector As Vector2d) As Double
            Return _X * vector.X + _Y * vector.Y
        End Function

        ''' <summary>Angle between the two vectors, 0 to pi radians.</summary>
        Public Function GetAngleTo(vector As Vector2d) As Double
            Return Math.Abs(Math.Atan2(_X * vector.Y - _Y * vector.X, DotProduct(vector)))
        End Function

        ''' <summary>Rotation by an angle (radians, counter-clockwise).</summary>
        Public Function RotateBy(angle As Double) As Vector2d
            Dim C As Double = Math.Cos(angle), S As Double = Math.Sin(angle)
            Return New Vector2d(_X * C - _Y * S, _X * S + _Y * C)
        End Function

        ''' <summary>The vector turned a quarter turn counter-clockwise.</summary>
        Public Function GetPerpendicularVector() As Vector2d
            Return New Vector2d(-_Y, _X)
        End Function

        Public Function IsEqualTo(vector As Vector2d) As Boolean
            Return Subtract(vector).Length <= Tolerance.Global.EqualVector
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector2d Then Return False
            Return IsEqualTo(DirectCast(obj, Vector2d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _X.GetHashCode() Xor (_Y.GetHashCode() << 7)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Num(_X) & "," & Num(_Y) & ")"
        End Function

        Public Shared Operator =(a As Vector2d, b As Vector2d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Vector2d, b As Vector2d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Shared Operator +(a As Vector2d, b As Vector2d) As Vector2d
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As Vector2d, b As Vector2d) As Vector2d
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As Vector2d) As Vector2d
            Return a.Negate()
        End Operator

        Public Shared Operator *(a As Vector2d, f As Double) As Vector2d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator *(f As Double, a As Vector2d) As Vector2d
            Return a.MultiplyBy(f)
        End Operator

        Public Shared Operator /(a As Vector2d, f As Double) As Vector2d
            Return a.DivideBy(f)
        End Operator
    End Structure

End Namespace
