Imports Teigha.Geometry

''' <summary>
''' Circular curve calculator. Two given parts (the code names them: B bulge, C chord, D delta,
''' L arc length, R radius, T tangent) or three points on the arc solve the curve; CrvSol tells
''' whether it solved. Azimuths are in degrees clockwise from north, BegAzi and EndAzi seen from
''' the centre.
''' </summary>
Public Class GenCurve
    Implements IDisposable

#Region "Parts"
    Public Property CrvSol As Boolean
    Public Property Radius As Double
    Public Property TotDeg As Double
    Public Property ClkWis As Boolean
    Public Property BegPnt As Point3d
    Public Property EndPnt As Point3d
    Public Property CenPnt As Point3d
    Public Property IntPnt As Point3d
    Public Property ArcMid As Point3d
    Public Property ChdMid As Point3d
    Public Property BegAzi As Double
    Public Property EndAzi As Double
    Public Property ChdAzi As Double
#End Region

#Region "Constructors"
    ''' <summary>Solves from two parts; the letters of CrvTyp give the order of the values.</summary>
    Public Sub New(ByVal CrvTyp As String, ByVal ValOne As Double, ByVal ValTwo As Double)
        Dim DelRad As Double = 0
        Select Case CrvTyp.ToUpper
            Case "BC"
                ' Bulge is tan(delta / 4); the chord then gives the radius.
                DelRad = 4 * Math.Atan(Math.Abs(ValOne))
                If DelRad > 0 Then Radius = ValTwo / (2 * Math.Sin(DelRad / 2))
                ClkWis = ValOne < 0
            Case "CD"
                DelRad = SupGenMath.Deg2Rad(ValTwo)
                If DelRad > 0 Then Radius = ValOne / (2 * Math.Sin(DelRad / 2))
            Case "DR"
                DelRad = SupGenMath.Deg2Rad(ValOne)
                Radius = ValTwo
            Case "DL"
                DelRad = SupGenMath.Deg2Rad(ValOne)
                If DelRad > 0 Then Radius = ValTwo / DelRad
            Case "DT"
                DelRad = SupGenMath.Deg2Rad(ValOne)
                If DelRad > 0 Then Radius = ValTwo / Math.Tan(DelRad / 2)
            Case "CR"
                Radius = ValTwo
                If ValOne > 0 AndAlso ValOne <= 2 * ValTwo Then DelRad = 2 * Math.Asin(ValOne / (2 * ValTwo))
            Case "LR"
                Radius = ValTwo
                If ValTwo > 0 Then DelRad = ValOne / ValTwo
            Case "RT"
                Radius = ValOne
                If ValOne > 0 Then DelRad = 2 * Math.Atan(ValTwo / ValOne)
        End Select
        TotDeg = SupGenConvert.Rad2Deg(DelRad)
        CrvSol = Radius > 0 AndAlso DelRad > 0 AndAlso DelRad < 2 * Math.PI AndAlso Not Double.IsNaN(Radius) AndAlso Not Double.IsInfinity(Radius)
    End Sub

    ''' <summary>Solves the circle through the begin, a middle and the end point of the arc.</summary>
    Public Sub New(ByVal ArcBeg As Point3d, ByVal ArcMidPnt As Point3d, ByVal ArcEnd As Point3d)
        BegPnt = ArcBeg
        EndPnt = ArcEnd
        ' The centre is where the perpendicular bisectors of the two chords meet.
        Dim Ax As Double = ArcBeg.X, Ay As Double = ArcBeg.Y
        Dim Bx As Double = ArcMidPnt.X, By As Double = ArcMidPnt.Y
        Dim Cx As Double = ArcEnd.X, Cy As Double = ArcEnd.Y
        Dim DetVal As Double = 2 * (Ax * (By - Cy) + Bx * (Cy - Ay) + Cx * (Ay - By))
        If Math.Abs(DetVal) < 0.000000000001 Then
            CrvSol = False
            Exit Sub
        End If
        Dim SqA As Double = Ax * Ax + Ay * Ay, SqB As Double = Bx * Bx + By * By, SqC As Double = Cx * Cx + Cy * Cy
        Dim CenX As Double = (SqA * (By - Cy) + SqB * (Cy - Ay) + SqC * (Ay - By)) / DetVal
        Dim CenY As Double = (SqA * (Cx - Bx) + SqB * (Ax - Cx) + SqC * (Bx - Ax)) / DetVal
        CenPnt = New Point3d(CenX, CenY, (ArcBeg.Z + ArcEnd.Z) / 2)
        Radius = Math.Sqrt((Ax - CenX) ^ 2 + (Ay - CenY) ^ 2)
        ' A negative cross product of the two chords means the arc turns right (clockwise).
        ClkWis = ((Bx - Ax) * (Cy - By) - (By - Ay) * (Cx - Bx)) < 0
        Dim AngBeg As Double = Math.Atan2(Ay - CenY, Ax - CenX)
        Dim AngEnd As Double = Math.Atan2(Cy - CenY, Cx - CenX)
        Dim DelRad As Double = If(ClkWis, AngBeg - AngEnd, AngEnd - AngBeg)
        While DelRad <= 0
            DelRad += 2 * Math.PI
        End While
        TotDeg = SupGenConvert.Rad2Deg(DelRad)
        CrvSol = True
        SolveRest()
    End Sub
#End Region

#Region "Derived parts"
    Private ReadOnly Property DelRad As Double
        Get
            Return SupGenMath.Deg2Rad(TotDeg)
        End Get
    End Property

    ''' <summary>tan(delta / 4), negative for a clockwise curve.</summary>
    Public ReadOnly Property BulFac As Double
        Get
            Return Math.Tan(DelRad / 4) * If(ClkWis, -1, 1)
        End Get
    End Property
    Public ReadOnly Property ArcLen As Double
        Get
            Return Radius * DelRad
        End Get
    End Property
    Public ReadOnly Property ChdDis As Double
        Get
            Return 2 * Radius * Math.Sin(DelRad / 2)
        End Get
    End Property
    Public ReadOnly Property TanLen As Double
        Get
            Return Radius * Math.Tan(DelRad / 2)
        End Get
    End Property
    Public ReadOnly Property ExtDis As Double
        Get
            Return Radius * (1 / Math.Cos(DelRad / 2) - 1)
        End Get
    End Property
    Public ReadOnly Property MidOrd As Double
        Get
            Return Radius * (1 - Math.Cos(DelRad / 2))
        End Get
    End Property
    ''' <summary>Degree of curve, arc definition: the delta of a 100 unit arc.</summary>
    Public ReadOnly Property DegCrv As Double
        Get
            If Radius = 0 Then Return 0
            Return SupGenConvert.Rad2Deg(100 / Radius)
        End Get
    End Property
    Public ReadOnly Property SecAre As Double
        Get
            Return Radius * Radius * DelRad / 2
        End Get
    End Property
    Public ReadOnly Property SegAre As Double
        Get
            Return Radius * Radius * (DelRad - Math.Sin(DelRad)) / 2
        End Get
    End Property
    ''' <summary>The cotangent of half the delta.</summary>
    Public ReadOnly Property ArcCot As Double
        Get
            Return 1 / Math.Tan(DelRad / 2)
        End Get
    End Property
    ''' <summary>The deflection of the tangents at the PI, which equals the delta.</summary>
    Public ReadOnly Property IntAng As Double
        Get
            Return TotDeg
        End Get
    End Property
#End Region

#Region "Points"
    ''' <summary>
    ''' Places a solved curve between BegPnt and EndPnt, running counter-clockwise from BegPnt
    ''' (clockwise when ClkWis), and works out its centre and other points.
    ''' </summary>
    Public Sub SolvePoints()
        If Not CrvSol Then Exit Sub
        Dim ChdLen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
        Dim ChdDir As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
        Dim MidChd As New Point3d((BegPnt.X + EndPnt.X) / 2, (BegPnt.Y + EndPnt.Y) / 2, (BegPnt.Z + EndPnt.Z) / 2)
        Dim CenOff As Double = Math.Sqrt(Math.Max(0, Radius * Radius - (ChdLen / 2) ^ 2))
        ' A counter-clockwise curve has its centre left of the chord; past 180 degrees the centre
        ' crosses to the other side.
        Dim SidAng As Double = If(ClkWis, 90, 270)
        If TotDeg > 180 Then CenOff = -CenOff
        CenPnt = SupGenMath.PntPolar(MidChd, ChdDir + SidAng, CenOff, MidChd.Z)
        SolveRest()
    End Sub

    Private Sub SolveRest()
        BegAzi = SupGenMath.Azimuth(CenPnt, BegPnt)
        EndAzi = SupGenMath.Azimuth(CenPnt, EndPnt)
        ChdAzi = SupGenMath.Azimuth(BegPnt, EndPnt)
        ChdMid = New Point3d((BegPnt.X + EndPnt.X) / 2, (BegPnt.Y + EndPnt.Y) / 2, (BegPnt.Z + EndPnt.Z) / 2)
        ' The middle of the arc lies half the delta round from the begin point.
        Dim MidAzi As Double = BegAzi + If(ClkWis, -1, 1) * -TotDeg / 2
        ArcMid = SupGenMath.PntPolar(CenPnt, MidAzi, Radius, ChdMid.Z)
        IntPnt = SupGenMath.PntPolar(CenPnt, MidAzi, Radius + ExtDis, ChdMid.Z)
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

#Region "Constructors"
    ''' <summary>Solves the arc from its begin and end point and the bulge of the begin vertex.</summary>
    Public Sub New(ByVal ArcBeg As Point3d, ByVal ArcEnd As Point3d, ByVal BulVal As Double)
        Me.New("BC", BulVal, SupGenMath.Distance(ArcBeg, ArcEnd, False))
        BegPnt = ArcBeg
        EndPnt = ArcEnd
        SolvePoints()
    End Sub
#End Region

#Region "Radial azimuths"
    ''' <summary>Azimuth from the begin point to the centre (radial in).</summary>
    Public ReadOnly Property BegCen As Double
        Get
            Return SupGenMath.Azimuth(BegPnt, CenPnt)
        End Get
    End Property
    ''' <summary>Azimuth from the centre to the end point (radial out).</summary>
    Public ReadOnly Property CenEnd As Double
        Get
            Return SupGenMath.Azimuth(CenPnt, EndPnt)
        End Get
    End Property
#End Region

End Class
