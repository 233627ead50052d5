' Part of the stand-in for the BricsCAD host's Teigha.Geometry namespace, written from the plug-in's calls:
' Matrix3d (4x4 transform acting on column vectors: p' = M * p; element (row, column), translation in column 3).

Namespace Teigha.Geometry

    Partial Public Structure Matrix3d
        ' Row-major 16 values; Nothing (a default-made matrix) counts as identity.
        Private ReadOnly _M As Double()

        Public Sub New(data As Double())
            If data Is Nothing OrElse data.Length <> 16 Then Throw New ArgumentException("A Matrix3d needs 16 values.")
            _M = CType(data.Clone(), Double())
        End Sub

        Private ReadOnly Property M As Double()
            Get
                If _M Is Nothing Then Return IdentityData()
                Return _M
            End Get
        End Property

        Private Shared Function IdentityData() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(IdentityData())
            End Get
        End Property

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                Return M(row * 4 + column)
            End Get
        End Property

        Public Function ElementAt(row As Integer, column As Integer) As Double
            Return M(row * 4 + column)
        End Function

        Public Function ToArray() As Double()
            Return CType(M.Clone(), Double())
        End Function

        ''' <summary>Matrix from a 3x3 linear part (rows) and a translation.</summary>
        Private Shared Function Build(l As Double(,), t As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {l(0, 0), l(0, 1), l(0, 2), t.X,
                                              l(1, 0), l(1, 1), l(1, 2), t.Y,
                                              l(2, 0), l(2, 1), l(2, 2), t.Z,
                                              0, 0, 0, 1})
        End Function

        ''' <summary>Matrix whose columns are the three axes and the origin.</summary>
        Private Shared Function FromAxes(o As Point3d, x As Vector3d, y As Vector3d, z As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {x.X, y.X, z.X, o.X,
                                              x.Y, y.Y, z.Y, o.Y,
                                              x.Z, y.Z, z.Z, o.Z,
                                              0, 0, 0, 1})
        End Function

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return Build(New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}, vector)
        End Function

        ''' <summary>Rotation by an angle (radians, counter-clockwise looking down the axis) about an axis through a point.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim K As Vector3d = axis.GetNormal()
            Dim C As Double = Math.Cos(angle), S As Double = Math.Sin(angle), V As Double = 1 - C
            Dim L As Double(,) = {
                {C + K.X * K.X * V, K.X * K.Y * V - K.Z * S, K.X * K.Z * V + K.Y * S},
                {K.Y * K.X * V + K.Z * S, C + K.Y * K.Y * V, K.Y * K.Z * V - K.X * S},
                {K.Z * K.X * V - K.Y * S, K.Z * K.Y * V + K.X * S, C + K.Z * K.Z * V}}
            Return Build(L, Offset(L, center))
        End Function

        ''' <summary>Uniform scaling about a point.</summary>
        Public Shared Function Scaling(scaleAll As Double, center As Point3d) As Matrix3d
            Dim L As Double(,) = {{scaleAll, 0, 0}, {0, scaleAll, 0}, {0, 0, scaleAll}}
            Return Build(L, Offset(L, center))
        End Function

        ''' <summary>Reflection through a point.</summary>
        Public Shared Function Mirroring(point As Point3d) As Matrix3d
            Dim L As Double(,) = {{-1, 0, 0}, {0, -1, 0}, {0, 0, -1}}
            Return Build(L, Offset(L, point))
        End Function

        ''' <summary>Reflection in a plane.</summary>
        Public Shared Function Mirroring(mirrorPlane As Plane) As Matrix3d
            Dim N As Vector3d = mirrorPlane.Normal
            Dim L(2, 2) As Double
            For R As Integer = 0 To 2
                For Q As Integer = 0 To 2
                    L(R, Q) = If(R = Q, 1.0, 0.0) - 2 * N(R) * N(Q)
                Next
            Next
            Return Build(L, Offset(L, mirrorPlane.PointOnPlane))
        End Function

        ' Translation that keeps the point fixed under the linear part L: t = c - L c.
        Private Shared Function Offset(L As Double(,), c As Point3d) As Vector3d
            Return New Vector3d(c.X - (L(0, 0) * c.X + L(0, 1) * c.Y + L(0, 2) * c.Z),
                                c.Y - (L(1, 0) * c.X + L(1, 1) * c.Y + L(1, 2) * c.Z),
                                c.Z - (L(2, 0) * c.X + L(2, 1) * c.Y + L(2, 2) * c.Z))
        End Function

        ''' <summary>Maps the "from" coordinate system onto the "to" coordinate system.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromXAxis As Vector3d, fromYAxis As Vector3d, fromZAxis As Vector3d,
                                                     toOrigin As Point3d, toXAxis As Vector3d, toYAxis As Vector3d, toZAxis As Vector3d) As Matrix3d
            Return FromAxes(toOrigin, toXAxis, toYAxis, toZAxis) * FromAxes(fromOrigin, fromXAxis, fromYAxis, fromZAxis).Inverse()
        End Function

        ''' <summary>From the coordinates of the plane with this normal (through the origin) to world coordinates.</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Return FromAxes(Point3d.Origin, Plane.AxisX(normal), Plane.AxisY(normal), normal.GetNormal())
        End Function

        Public Shared Function PlaneToWorld(onPlane As Plane) As Matrix3d
            Return FromAxes(onPlane.PointOnPlane, Plane.AxisX(onPlane.Normal), Plane.AxisY(onPlane.Normal), onPlane.Normal)
        End Function

        Public Shared Function WorldToPlane(normal As Vector3d) As Matrix3d
            Return PlaneToWorld(normal).Inverse()
        End Function

        Public Shared Function WorldToPlane(onPlane As Plane) As Matrix3d
            Return PlaneToWorld(onPlane).Inverse()
        End Function

        ''' <summary>Origin and the images of the three unit axes.</summary>
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Dim A As Double() = M
                Return New CoordinateSystem3d(New Point3d(A(3), A(7), A(11)), New Vector3d(A(0), A(4), A(8)), New Vector3d(A(1), A(5), A(9)))
            End Get
        End Property

        Public ReadOnly Property Translation As Vector3d
            Get
                Dim A As Double() = M
                Return New Vector3d(A(3), A(7), A(11))
            End Get
        End Property

        Public Function Inverse() As Matrix3d
            ' Gauss-Jordan elimination with partial pivoting.
            Dim A As Double() = ToArray()
            Dim B As Double() = IdentityData()
            For Col As Integer = 0 To 3
                Dim Piv As Integer = Col
                For Row As Integer = Col + 1 To 3
                    If Math.Abs(A(Row * 4 + Col)) > Math.Abs(A(Piv * 4 + Col)) Then Piv = Row
                Next
                If A(Piv * 4 + Col) = 0 Then Throw New InvalidOperationException("Matrix3d is singular.")
                If Piv <> Col Then
                    For K As Integer = 0 To 3
                        Dim T As Double = A(Col * 4 + K) : A(Col * 4 + K) = A(Piv * 4 + K) : A(Piv * 4 + K) = T
                        T = B(Col * 4 + K) : B(Col * 4 + K) = B(Piv * 4 + K) : B(Piv * 4 + K) = T
                    Next
                End If
                Dim D As Double = A(Col * 4 + Col)
                For K As Integer = 0 To 3
                    A(Col * 4 + K) /= D : B(Col * 4 + K) /= D
                Next
                For Row As Integer = 0 To 3
                    If Row <> Col Then
                        Dim F As Double = A(Row * 4 + Col)
                        If F <> 0 Then
                            For K As Integer = 0 To 3
                                A(Row * 4 + K) -= F * A(Col * 4 + K)
                                B(Row * 4 + K) -= F * B(Col * 4 + K)
                            Next
                        End If
                    End If
                Next
            Next
            Return New Matrix3d(B)
        End Function

        Public Function Transpose() As Matrix3d
            Dim A As Double() = M
            Dim T(15) As Double
            For R As Integer = 0 To 3
                For C As Integer = 0 To 3
                    T(C * 4 + R) = A(R * 4 + C)
                Next
            Next
            Return New Matrix3d(T)
        End Function

        ''' <summary>Me * right (the right matrix acts first).</summary>
        Public Function PostMultiplyBy(rightSide As Matrix3d) As Matrix3d
            Return Me * rightSide
        End Function

        ''' <summary>left * Me (the left matrix acts last).</summary>
        Public Function PreMultiplyBy(leftSide As Matrix3d) As Matrix3d
            Return leftSide * Me
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim X As Double() = a.M, Y As Double() = b.M
            Dim P(15) As Double
            For R As Integer = 0 To 3
                For C As Integer = 0 To 3
                    Dim S As Double = 0
                    For K As Integer = 0 To 3
                        S += X(R * 4 + K) * Y(K * 4 + C)
                    Next
                    P(R * 4 + C) = S
                Next
            Next
            Return New Matrix3d(P)
        End Operator

        Friend Function Apply(p As Point3d) As Point3d
            Dim A As Double() = M
            Dim W As Double = A(12) * p.X + A(13) * p.Y + A(14) * p.Z + A(15)
            If W = 0 Then W = 1
            Return New Point3d((A(0) * p.X + A(1) * p.Y + A(2) * p.Z + A(3)) / W,
                               (A(4) * p.X + A(5) * p.Y + A(6) * p.Z + A(7)) / W,
                               (A(8) * p.X + A(9) * p.Y + A(10) * p.Z + A(11)) / W)
        End Function

        Friend Function Apply(v As Vector3d) As Vector3d
            Dim A As Double() = M
            Return New Vector3d(A(0) * v.X + A(1) * v.Y + A(2) * v.Z,
                                A(4) * v.X + A(5) * v.Y + A(6) * v.Z,
                                A(8) * v.X + A(9) * v.Y + A(10) * v.Z)
        End Function

        Public Function IsEqualTo(matrix As Matrix3d) As Boolean
            Dim A As Double() = M, B As Double() = matrix.M
            For I As Integer = 0 To 15
                If Math.Abs(A(I) - B(I)) > Tolerance.Global.EqualVector Then Return False
            Next
            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Matrix3d Then Return False
            Return IsEqualTo(DirectCast(obj, Matrix3d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim H As Integer = 17
            For Each V As Double In M
                H = (H << 5) Xor V.GetHashCode()
            Next
            Return H
        End Function

        Public Shared Operator =(a As Matrix3d, b As Matrix3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator

        Public Shared Operator <>(a As Matrix3d, b As Matrix3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Overrides Function ToString() As String
            Dim A As Double() = M
            Dim Rows As New List(Of String)
            For R As Integer = 0 To 3
                Rows.Add("(" & Num(A(R * 4)) & "," & Num(A(R * 4 + 1)) & "," & Num(A(R * 4 + 2)) & "," & Num(A(R * 4 + 3)) & ")")
            Next
            Return "(" & String.Join(",", Rows) & ")"
        End Function
    End Structure

End Namespace
