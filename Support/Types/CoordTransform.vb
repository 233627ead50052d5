Imports Teigha.Geometry

''' <summary>
''' A coordinate transformation from three points known in an old system (A) and a new system
''' (B). Interpolate works out the parameters by one of three methods, Transform applies them.
''' </summary>
''' <remarks>
''' Methods: 1 Affine (plan, exact through the three pairs: own X and Y scale), 2 Helmert (plan,
''' best-fit rotation, one scale and shift), 3 Sixparm (3D, best-fit rotation about the three
''' axes and shift, no scale). The plan methods shift Z by the mean Z difference. Scales are held
''' as offsets from 1 (0 = no change); rotations are radians, counter-clockwise.
''' </remarks>
Public Class CoordTransform

#Region "Points"
    ' Fields, so that they can be passed ByRef (SetByString).
    Public FirstPointSystemA As Point3d
    Public FirstPointSystemB As Point3d
    Public SecondPointSystemA As Point3d
    Public SecondPointSystemB As Point3d
    Public ThirdPointSystemA As Point3d
    Public ThirdPointSystemB As Point3d
#End Region

#Region "Parameters"
    Public Property ScaleX As Double
    Public Property ScaleY As Double
    Public Property ScaleZ As Double
    Public Property RotationX As Double
    Public Property RotationY As Double
    Public Property RotationZ As Double
    Public Property TranslationX As Double
    Public Property TranslationY As Double
    Public Property TranslationZ As Double

    ''' <summary>Rows of the 3 x 4 matrix: new = M * (old, 1). Identity until Interpolate runs.</summary>
    Private _MatVal(,) As Double = {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}}
#End Region

#Region "Helpers"
    Private ReadOnly Property OldPts As Point3d()
        Get
            Return {FirstPointSystemA, SecondPointSystemA, ThirdPointSystemA}
        End Get
    End Property

    Private ReadOnly Property NewPts As Point3d()
        Get
            Return {FirstPointSystemB, SecondPointSystemB, ThirdPointSystemB}
        End Get
    End Property

    Private Shared Function Mean(ByVal PntAry As Point3d()) As Point3d
        Return New Point3d(PntAry.Average(Function(p) p.X), PntAry.Average(Function(p) p.Y), PntAry.Average(Function(p) p.Z))
    End Function

    ''' <summary>Mean elevation change from the old to the new points.</summary>
    Private Function MeanRise() As Double
        Return (NewPts(0).Z - OldPts(0).Z + NewPts(1).Z - OldPts(1).Z + NewPts(2).Z - OldPts(2).Z) / 3
    End Function

    ''' <summary>Solves the 3 x 3 system by Cramer's rule; False when it is singular.</summary>
    Private Shared Function Solve3(ByVal CofMat(,) As Double, ByVal RhsVec() As Double, ByRef SolVec() As Double) As Boolean
        Dim Det3 = Function(M(,) As Double) M(0, 0) * (M(1, 1) * M(2, 2) - M(1, 2) * M(2, 1)) - M(0, 1) * (M(1, 0) * M(2, 2) - M(1, 2) * M(2, 0)) + M(0, 2) * (M(1, 0) * M(2, 1) - M(1, 1) * M(2, 0))
        Dim DetVal As Double = Det3(CofMat)
        If Math.Abs(DetVal) < 0.000000000001 Then Return False
        SolVec = New Double(2) {}
        For ColIdx As Integer = 0 To 2
            Dim TmpMat(2, 2) As Double
            For RowIdx As Integer = 0 To 2
                For CelIdx As Integer = 0 To 2
                    TmpMat(RowIdx, CelIdx) = If(CelIdx = ColIdx, RhsVec(RowIdx), CofMat(RowIdx, CelIdx))
                Next
            Next
            SolVec(ColIdx) = Det3(TmpMat) / DetVal
        Next
        Return True
    End Function

    ''' <summary>Eigenvector of the largest eigenvalue of a symmetric 4 x 4 matrix (cyclic Jacobi).</summary>
    Private Shared Function TopEigenVector(ByVal SymMat(,) As Double) As Double()
        Dim A(3, 3) As Double, V(3, 3) As Double
        For RowIdx As Integer = 0 To 3
            For ColIdx As Integer = 0 To 3
                A(RowIdx, ColIdx) = SymMat(RowIdx, ColIdx)
            Next
            V(RowIdx, RowIdx) = 1
        Next
        For SwpCnt As Integer = 1 To 50
            Dim OffSum As Double = 0
            For P As Integer = 0 To 2
                For Q As Integer = P + 1 To 3
                    OffSum += A(P, Q) * A(P, Q)
                Next
            Next
            If OffSum < 1.0E-22 Then Exit For
            For P As Integer = 0 To 2
                For Q As Integer = P + 1 To 3
                    If Math.Abs(A(P, Q)) < 1.0E-300 Then Continue For
                    ' Rotation that clears A(P, Q).
                    Dim Theta As Double = (A(Q, Q) - A(P, P)) / (2 * A(P, Q))
                    Dim T As Double = Math.Sign(Theta) / (Math.Abs(Theta) + Math.Sqrt(Theta * Theta + 1))
                    If Theta = 0 Then T = 1
                    Dim C As Double = 1 / Math.Sqrt(T * T + 1), S As Double = T * C
                    For K As Integer = 0 To 3
                        Dim Akp As Double = A(K, P), Akq As Double = A(K, Q)
                        A(K, P) = C * Akp - S * Akq
                        A(K, Q) = S * Akp + C * Akq
                    Next
                    For K As Integer = 0 To 3
                        Dim Apk As Double = A(P, K), Aqk As Double = A(Q, K)
                        A(P, K) = C * Apk - S * Aqk
                        A(Q, K) = S * Apk + C * Aqk
                    Next
                    For K As Integer = 0 To 3
                        Dim Vkp As Double = V(K, P), Vkq As Double = V(K, Q)
                        V(K, P) = C * Vkp - S * Vkq
                        V(K, Q) = S * Vkp + C * Vkq
                    Next
                Next
            Next
        Next
        Dim TopIdx As Integer = 0
        For K As Integer = 1 To 3
            If A(K, K) > A(TopIdx, TopIdx) Then TopIdx = K
        Next
        Return {V(0, TopIdx), V(1, TopIdx), V(2, TopIdx), V(3, TopIdx)}
    End Function
#End Region

#Region "Methods"
    ''' <summary>Works out the parameters from the three point pairs: 1 Affine, 2 Helmert, 3 Sixparm.</summary>
    Public Sub Interpolate(ByVal CalOpt As Integer)
        ScaleX = 0 : ScaleY = 0 : ScaleZ = 0
        RotationX = 0 : RotationY = 0 : RotationZ = 0
        TranslationX = 0 : TranslationY = 0 : TranslationZ = 0
        _MatVal = New Double(,) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}}
        Select Case CalOpt
            Case 1 : CalcAffine()
            Case 2 : CalcHelmert()
            Case 3 : CalcSixParm()
        End Select
    End Sub

    ''' <summary>x' = a x + b y + c, y' = d x + e y + f through the three pairs.</summary>
    Private Sub CalcAffine()
        Dim OldAry As Point3d() = OldPts, NewAry As Point3d() = NewPts
        Dim CofMat(2, 2) As Double
        For RowIdx As Integer = 0 To 2
            CofMat(RowIdx, 0) = OldAry(RowIdx).X : CofMat(RowIdx, 1) = OldAry(RowIdx).Y : CofMat(RowIdx, 2) = 1
        Next
        Dim XsoVec() As Double = Nothing, YsoVec() As Double = Nothing
        ' Points on one line fix no affine; the parameters stay neutral.
        If Not Solve3(CofMat, {NewAry(0).X, NewAry(1).X, NewAry(2).X}, XsoVec) Then Exit Sub
        If Not Solve3(CofMat, {NewAry(0).Y, NewAry(1).Y, NewAry(2).Y}, YsoVec) Then Exit Sub
        TranslationZ = MeanRise()
        _MatVal = New Double(,) {{XsoVec(0), XsoVec(1), 0, XsoVec(2)}, {YsoVec(0), YsoVec(1), 0, YsoVec(2)}, {0, 0, 1, TranslationZ}}
        ScaleX = Math.Sqrt(XsoVec(0) ^ 2 + YsoVec(0) ^ 2) - 1
        ScaleY = Math.Sqrt(XsoVec(1) ^ 2 + YsoVec(1) ^ 2) - 1
        RotationZ = Math.Atan2(YsoVec(0), XsoVec(0))
        TranslationX = XsoVec(2)
        TranslationY = YsoVec(2)
    End Sub

    ''' <summary>Least squares x' = a x - b y + tx, y' = b x + a y + ty about the centroids.</summary>
    Private Sub CalcHelmert()
        Dim OldAry As Point3d() = OldPts, NewAry As Point3d() = NewPts
        Dim OldCen As Point3d = Mean(OldAry), NewCen As Point3d = Mean(NewAry)
        Dim SumAa As Double = 0, SumAb As Double = 0, SumDd As Double = 0
        For PntIdx As Integer = 0 To 2
            Dim Dx As Double = OldAry(PntIdx).X - OldCen.X, Dy As Double = OldAry(PntIdx).Y - OldCen.Y
            Dim DX2 As Double = NewAry(PntIdx).X - NewCen.X, DY2 As Double = NewAry(PntIdx).Y - NewCen.Y
            SumAa += Dx * DX2 + Dy * DY2
            SumAb += Dx * DY2 - Dy * DX2
            SumDd += Dx * Dx + Dy * Dy
        Next
        If SumDd = 0 Then Exit Sub
        Dim A As Double = SumAa / SumDd, B As Double = SumAb / SumDd
        TranslationX = NewCen.X - A * OldCen.X + B * OldCen.Y
        TranslationY = NewCen.Y - B * OldCen.X - A * OldCen.Y
        TranslationZ = MeanRise()
        _MatVal = New Double(,) {{A, -B, 0, TranslationX}, {B, A, 0, TranslationY}, {0, 0, 1, TranslationZ}}
        ScaleX = Math.Sqrt(A * A + B * B) - 1
        ScaleY = ScaleX
        RotationZ = Math.Atan2(B, A)
    End Sub

    ''' <summary>Best-fit 3D rotation and shift (Horn's quaternion method), no scale.</summary>
    Private Sub CalcSixParm()
        Dim OldAry As Point3d() = OldPts, NewAry As Point3d() = NewPts
        Dim OldCen As Point3d = Mean(OldAry), NewCen As Point3d = Mean(NewAry)
        ' Cross covariance S(i, j) = sum of old(i) * new(j) about the centroids.
        Dim S(2, 2) As Double
        For PntIdx As Integer = 0 To 2
            Dim OldVec As Vector3d = OldAry(PntIdx) - OldCen, NewVec As Vector3d = NewAry(PntIdx) - NewCen
            Dim OldCrd() As Double = {OldVec.X, OldVec.Y, OldVec.Z}, NewCrd() As Double = {NewVec.X, NewVec.Y, NewVec.Z}
            For RowIdx As Integer = 0 To 2
                For ColIdx As Integer = 0 To 2
                    S(RowIdx, ColIdx) += OldCrd(RowIdx) * NewCrd(ColIdx)
                Next
            Next
        Next
        Dim N(,) As Double = {
            {S(0, 0) + S(1, 1) + S(2, 2), S(1, 2) - S(2, 1), S(2, 0) - S(0, 2), S(0, 1) - S(1, 0)},
            {S(1, 2) - S(2, 1), S(0, 0) - S(1, 1) - S(2, 2), S(0, 1) + S(1, 0), S(2, 0) + S(0, 2)},
            {S(2, 0) - S(0, 2), S(0, 1) + S(1, 0), -S(0, 0) + S(1, 1) - S(2, 2), S(1, 2) + S(2, 1)},
            {S(0, 1) - S(1, 0), S(2, 0) + S(0, 2), S(1, 2) + S(2, 1), -S(0, 0) - S(1, 1) + S(2, 2)}}
        Dim Q() As Double = TopEigenVector(N)
        Dim W As Double = Q(0), X As Double = Q(1), Y As Double = Q(2), Z As Double = Q(3)
        Dim R(,) As Double = {
            {W * W + X * X - Y * Y - Z * Z, 2 * (X * Y - W * Z), 2 * (X * Z + W * Y)},
            {2 * (X * Y + W * Z), W * W - X * X + Y * Y - Z * Z, 2 * (Y * Z - W * X)},
            {2 * (X * Z - W * Y), 2 * (Y * Z + W * X), W * W - X * X - Y * Y + Z * Z}}
        TranslationX = NewCen.X - (R(0, 0) * OldCen.X + R(0, 1) * OldCen.Y + R(0, 2) * OldCen.Z)
        TranslationY = NewCen.Y - (R(1, 0) * OldCen.X + R(1, 1) * OldCen.Y + R(1, 2) * OldCen.Z)
        TranslationZ = NewCen.Z - (R(2, 0) * OldCen.X + R(2, 1) * OldCen.Y + R(2, 2) * OldCen.Z)
        _MatVal = New Double(,) {{R(0, 0), R(0, 1), R(0, 2), TranslationX}, {R(1, 0), R(1, 1), R(1, 2), TranslationY}, {R(2, 0), R(2, 1), R(2, 2), TranslationZ}}
        ' R = Rz * Ry * Rx.
        RotationY = -Math.Asin(Math.Max(-1.0, Math.Min(1.0, R(2, 0))))
        RotationX = Math.Atan2(R(2, 1), R(2, 2))
        RotationZ = Math.Atan2(R(1, 0), R(0, 0))
    End Sub
#End Region

#Region "Apply"
    ''' <summary>Moves every point of the list into the new system, in place.</summary>
    Public Sub Transform(ByVal PntLst As List(Of Point3d))
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim OldPnt As Point3d = PntLst(PntIdx)
            PntLst(PntIdx) = New Point3d(
                _MatVal(0, 0) * OldPnt.X + _MatVal(0, 1) * OldPnt.Y + _MatVal(0, 2) * OldPnt.Z + _MatVal(0, 3),
                _MatVal(1, 0) * OldPnt.X + _MatVal(1, 1) * OldPnt.Y + _MatVal(1, 2) * OldPnt.Z + _MatVal(1, 3),
                _MatVal(2, 0) * OldPnt.X + _MatVal(2, 1) * OldPnt.Y + _MatVal(2, 2) * OldPnt.Z + _MatVal(2, 3))
        Next
    End Sub
#End Region

End Class
