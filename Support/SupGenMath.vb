Imports Teigha.Geometry
Imports Teigha.DatabaseServices

''' <summary>
''' Generic Survey Math: Azimuths, Angles, Distances And Intersections
''' </summary>
''' <remarks>
''' Azimuths are surveyor bearings in degrees, clockwise from north (the +Y axis), 0 to 360.
''' Math angles are radians, counterclockwise from the +X axis, as the host's rotations are.
''' </remarks>
Public Module SupGenMath

#Region "Angles"

    ''' <summary>
    ''' Degrees To Radians
    ''' </summary>
    Public Function Deg2Rad(ByVal DegVal As Double) As Double
        Return DegVal * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' Azimuth From One Point To Another (degrees, clockwise from north)
    ''' </summary>
    ''' <remarks>Only X and Y count. Equal points give 0.</remarks>
    Public Function Azimuth(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Dim DltEas As Double = EndPnt.X - BegPnt.X
        Dim DltNor As Double = EndPnt.Y - BegPnt.Y
        If DltEas = 0.0 AndAlso DltNor = 0.0 Then Return 0.0
        ' Atan2 with east first gives the angle from north, positive toward east.
        Return AzimuthNormal(Math.Atan2(DltEas, DltNor) * 180.0 / Math.PI)
    End Function

    ''' <summary>
    ''' Fold An Azimuth Into 0 To 360 (e.g. -30 gives 330, 370 gives 10)
    ''' </summary>
    Public Function AzimuthNormal(ByVal AziVal As Double) As Double
        Dim RetVal As Double = AziVal Mod 360.0
        If RetVal < 0.0 Then RetVal += 360.0
        ' Mod of a tiny negative value can round up to 360 or just under it: that is due north, 0.
        If RetVal >= 360.0 - 0.0000000001 Then RetVal = 0.0
        Return RetVal
    End Function

    ''' <summary>
    ''' South Azimuth: The Same Direction Measured From South (north azimuth + 180)
    ''' </summary>
    Public Function AzimuthSouth(ByVal AziVal As Double) As Double
        Return AzimuthNormal(AziVal + 180.0)
    End Function

    ''' <summary>
    ''' Azimuth (degrees, clockwise from north) To Math Angle (radians, counterclockwise from east)
    ''' </summary>
    ''' <remarks>Result is 0 to 2π, e.g. azimuth 0 gives π/2 and azimuth 90 gives 0.</remarks>
    Public Function Azimuth2Math(ByVal AziVal As Double) As Double
        Return Deg2Rad(AzimuthNormal(90.0 - AziVal))
    End Function

    ''' <summary>
    ''' Math Angle (radians, counterclockwise from east) To Azimuth (degrees, clockwise from north)
    ''' </summary>
    ''' <remarks>Result is 0 to 360, e.g. 0 gives 90 and π/2 gives 0.</remarks>
    Public Function Math2Azimuth(ByVal AngVal As Double) As Double
        Return AzimuthNormal(90.0 - (AngVal * 180.0 / Math.PI))
    End Function

    ''' <summary>
    ''' Math Angle From One Point To Another (radians, counterclockwise from east, 0 to 2π)
    ''' </summary>
    Public Function AngleMath(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Dim DltX As Double = EndPnt.X - BegPnt.X
        Dim DltY As Double = EndPnt.Y - BegPnt.Y
        If DltX = 0.0 AndAlso DltY = 0.0 Then Return 0.0
        Dim RetVal As Double = Math.Atan2(DltY, DltX)
        If RetVal < 0.0 Then RetVal += 2.0 * Math.PI
        Return RetVal
    End Function

    ''' <summary>
    ''' Interior Angle At A Vertex Between Two Points (degrees, 0 to 180)
    ''' </summary>
    ''' <param name="VtxPnt">The vertex (e.g. the centre or the tangent intersection)</param>
    ''' <param name="PntOne">Point on the first leg</param>
    ''' <param name="PntTwo">Point on the second leg</param>
    ''' <remarks>The angle does not depend on the order of the legs; callers pick the side with Clockwise.</remarks>
    Public Function AngleInt(ByVal VtxPnt As Point3d, ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Double
        Dim AngDif As Double = Math.Abs(Azimuth(VtxPnt, PntTwo) - Azimuth(VtxPnt, PntOne))
        If AngDif > 180.0 Then AngDif = 360.0 - AngDif
        Return AngDif
    End Function

#End Region

#Region "Distances"

    ''' <summary>
    ''' Distance Between Two Points
    ''' </summary>
    ''' <param name="Use3D">True measures the slope distance, False the horizontal one</param>
    Public Function Distance(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, Optional ByVal Use3D As Boolean = False) As Double
        Dim DltX As Double = EndPnt.X - BegPnt.X
        Dim DltY As Double = EndPnt.Y - BegPnt.Y
        Dim DltZ As Double = If(Use3D, EndPnt.Z - BegPnt.Z, 0.0)
        Return Math.Sqrt(DltX * DltX + DltY * DltY + DltZ * DltZ)
    End Function

    ''' <summary>
    ''' Grade In Percent From One Point To Another (rise over horizontal run × 100)
    ''' </summary>
    ''' <remarks>Downhill is negative. Points on one plumb line give 0.</remarks>
    Public Function GradePerc(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Dim HrzDis As Double = Distance(BegPnt, EndPnt, False)
        If HrzDis = 0.0 Then Return 0.0
        Return (EndPnt.Z - BegPnt.Z) / HrzDis * 100.0
    End Function

#End Region

#Region "Points"

    ''' <summary>
    ''' Point At An Azimuth And Distance From A Base Point
    ''' </summary>
    ''' <param name="BasPnt">Base point</param>
    ''' <param name="AziVal">Azimuth in degrees, clockwise from north</param>
    ''' <param name="DisVal">Horizontal distance</param>
    ''' <param name="NewElv">Elevation of the result; Double.MinValue keeps the base point's</param>
    Public Function PntPolar(ByVal BasPnt As Point3d, ByVal AziVal As Double, ByVal DisVal As Double, Optional ByVal NewElv As Double = Double.MinValue) As Point3d
        Dim AziRad As Double = Deg2Rad(AziVal)
        Dim UseElv As Double = If(NewElv = Double.MinValue, BasPnt.Z, NewElv)
        Return New Point3d(BasPnt.X + DisVal * Math.Sin(AziRad), BasPnt.Y + DisVal * Math.Cos(AziRad), UseElv)
    End Function

    ''' <summary>
    ''' Compare Two Points Within A Tolerance
    ''' </summary>
    ''' <param name="Use3D">True compares Z as well, False only X and Y</param>
    Public Function PntEqual(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, Optional ByVal Use3D As Boolean = False, Optional ByVal TolVal As Double = 0.00000001) As Boolean
        Return Distance(PntOne, PntTwo, Use3D) <= TolVal
    End Function

    ''' <summary>
    ''' Foot Of The Perpendicular From A Point To The Line Through Two Points
    ''' </summary>
    ''' <remarks>The line is infinite; Z is interpolated along it.</remarks>
    Public Function PntPerpendicular(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal PrjPnt As Point3d) As Point3d
        Dim DltX As Double = EndPnt.X - BegPnt.X
        Dim DltY As Double = EndPnt.Y - BegPnt.Y
        Dim LenSqr As Double = DltX * DltX + DltY * DltY
        If LenSqr = 0.0 Then Return BegPnt
        Dim ParVal As Double = ((PrjPnt.X - BegPnt.X) * DltX + (PrjPnt.Y - BegPnt.Y) * DltY) / LenSqr
        Return New Point3d(BegPnt.X + ParVal * DltX, BegPnt.Y + ParVal * DltY, BegPnt.Z + ParVal * (EndPnt.Z - BegPnt.Z))
    End Function

    ''' <summary>
    ''' Point Inside A Polygon (plan view)
    ''' </summary>
    ''' <param name="ChkPnt">Point to test</param>
    ''' <param name="PlyExt">Extents of the polygon, used to reject far points quickly</param>
    ''' <param name="PlyPts">Polygon vertices, open or with the first point repeated at the end</param>
    ''' <param name="IncEdg">True counts points lying on an edge as inside</param>
    Public Function PntInPoly(ByVal ChkPnt As Point3d, ByVal PlyExt As Extents3d, ByVal PlyPts As List(Of Point3d), Optional ByVal IncEdg As Boolean = False) As Boolean
        If PlyPts Is Nothing OrElse PlyPts.Count < 3 Then Return False
        If ChkPnt.X < PlyExt.MinPoint.X OrElse ChkPnt.X > PlyExt.MaxPoint.X OrElse
           ChkPnt.Y < PlyExt.MinPoint.Y OrElse ChkPnt.Y > PlyExt.MaxPoint.Y Then Return False
        Dim IsIns As Boolean = False
        Dim PrvIdx As Integer = PlyPts.Count - 1
        For CurIdx As Integer = 0 To PlyPts.Count - 1
            Dim PntA As Point3d = PlyPts(PrvIdx)
            Dim PntB As Point3d = PlyPts(CurIdx)
            ' Edge test first, so an edge point is decided by IncEdg and not by the crossing count.
            If PntOnSeg(ChkPnt, PntA, PntB, 0.00000001) Then Return IncEdg
            ' Ray casting toward +X: each edge straddling the point's Y and crossing to its right flips the state.
            If (PntB.Y > ChkPnt.Y) <> (PntA.Y > ChkPnt.Y) Then
                Dim CrsX As Double = PntB.X + (ChkPnt.Y - PntB.Y) * (PntA.X - PntB.X) / (PntA.Y - PntB.Y)
                If ChkPnt.X < CrsX Then IsIns = Not IsIns
            End If
            PrvIdx = CurIdx
        Next
        Return IsIns
    End Function

    ''' <summary>
    ''' Point On A Segment In Plan, Within A Tolerance
    ''' </summary>
    Private Function PntOnSeg(ByVal ChkPnt As Point3d, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal TolVal As Double) As Boolean
        Dim DltX As Double = EndPnt.X - BegPnt.X
        Dim DltY As Double = EndPnt.Y - BegPnt.Y
        Dim LenSqr As Double = DltX * DltX + DltY * DltY
        If LenSqr = 0.0 Then Return Distance(ChkPnt, BegPnt, False) <= TolVal
        Dim ParVal As Double = ((ChkPnt.X - BegPnt.X) * DltX + (ChkPnt.Y - BegPnt.Y) * DltY) / LenSqr
        If ParVal < 0.0 OrElse ParVal > 1.0 Then Return False
        Dim FotPnt As New Point3d(BegPnt.X + ParVal * DltX, BegPnt.Y + ParVal * DltY, 0.0)
        Return Distance(ChkPnt, FotPnt, False) <= TolVal
    End Function

#End Region

#Region "Intersections"

    ''' <summary>
    ''' Intersection Of Two Lines (direction - direction)
    ''' </summary>
    ''' <param name="BegOne">First line, first point</param>
    ''' <param name="EndOne">First line, second point</param>
    ''' <param name="BegTwo">Second line, first point</param>
    ''' <param name="EndTwo">Second line, second point</param>
    ''' <param name="IntPnt">Receives the intersection; Z is interpolated along the first line</param>
    ''' <returns>0 parallel or degenerate (IntPnt unchanged), 1 crossing within both segments, 2 crossing on an extension</returns>
    Public Function PntIntDirDir(ByVal BegOne As Point3d, ByVal EndOne As Point3d, ByVal BegTwo As Point3d, ByVal EndTwo As Point3d, ByRef IntPnt As Point3d) As Integer
        Dim DirOneX As Double = EndOne.X - BegOne.X
        Dim DirOneY As Double = EndOne.Y - BegOne.Y
        Dim DirTwoX As Double = EndTwo.X - BegTwo.X
        Dim DirTwoY As Double = EndTwo.Y - BegTwo.Y
        Dim DenVal As Double = DirOneX * DirTwoY - DirOneY * DirTwoX
        Dim LenPrd As Double = Math.Sqrt((DirOneX * DirOneX + DirOneY * DirOneY) * (DirTwoX * DirTwoX + DirTwoY * DirTwoY))
        ' The cross product relative to the lengths is the sine of the angle between the lines.
        If LenPrd = 0.0 OrElse Math.Abs(DenVal) <= LenPrd * 0.000000000001 Then Return 0
        Dim OfsX As Double = BegTwo.X - BegOne.X
        Dim OfsY As Double = BegTwo.Y - BegOne.Y
        Dim ParOne As Double = (OfsX * DirTwoY - OfsY * DirTwoX) / DenVal
        Dim ParTwo As Double = (OfsX * DirOneY - OfsY * DirOneX) / DenVal
        IntPnt = New Point3d(BegOne.X + ParOne * DirOneX, BegOne.Y + ParOne * DirOneY, BegOne.Z + ParOne * (EndOne.Z - BegOne.Z))
        Const ParTol As Double = 0.000000001
        If ParOne >= -ParTol AndAlso ParOne <= 1.0 + ParTol AndAlso ParTwo >= -ParTol AndAlso ParTwo <= 1.0 + ParTol Then
            Return 1
        Else
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Intersection Of A Line And A Circle (direction - distance)
    ''' </summary>
    ''' <param name="BegPnt">Line, first point</param>
    ''' <param name="EndPnt">Line, second point (the line runs on past both points)</param>
    ''' <param name="CenPnt">Circle centre</param>
    ''' <param name="RadDis">Circle radius</param>
    ''' <param name="IntOne">First intersection met going from BegPnt toward EndPnt</param>
    ''' <param name="IntTwo">Second intersection (equal to the first for a tangent)</param>
    ''' <returns>Number of intersections: 0, 1 (tangent) or 2</returns>
    Public Function PntIntDirDis(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal CenPnt As Point3d, ByVal RadDis As Double, ByRef IntOne As Point3d, ByRef IntTwo As Point3d) As Integer
        Dim DirX As Double = EndPnt.X - BegPnt.X
        Dim DirY As Double = EndPnt.Y - BegPnt.Y
        Dim LenSqr As Double = DirX * DirX + DirY * DirY
        If LenSqr = 0.0 Then Return 0
        ' Solve |Beg + t·Dir - Cen|² = R² for t.
        Dim OfsX As Double = BegPnt.X - CenPnt.X
        Dim OfsY As Double = BegPnt.Y - CenPnt.Y
        Dim CofB As Double = 2.0 * (OfsX * DirX + OfsY * DirY)
        Dim CofC As Double = OfsX * OfsX + OfsY * OfsY - RadDis * RadDis
        Dim DisCrm As Double = CofB * CofB - 4.0 * LenSqr * CofC
        Dim TanTol As Double = 0.000000000001 * Math.Max(1.0, CofB * CofB)
        If DisCrm < -TanTol Then Return 0
        If Math.Abs(DisCrm) <= TanTol Then
            Dim ParTan As Double = -CofB / (2.0 * LenSqr)
            IntOne = New Point3d(BegPnt.X + ParTan * DirX, BegPnt.Y + ParTan * DirY, BegPnt.Z + ParTan * (EndPnt.Z - BegPnt.Z))
            IntTwo = IntOne
            Return 1
        End If
        Dim SqrDis As Double = Math.Sqrt(DisCrm)
        Dim ParOne As Double = (-CofB - SqrDis) / (2.0 * LenSqr)
        Dim ParTwo As Double = (-CofB + SqrDis) / (2.0 * LenSqr)
        IntOne = New Point3d(BegPnt.X + ParOne * DirX, BegPnt.Y + ParOne * DirY, BegPnt.Z + ParOne * (EndPnt.Z - BegPnt.Z))
        IntTwo = New Point3d(BegPnt.X + ParTwo * DirX, BegPnt.Y + ParTwo * DirY, BegPnt.Z + ParTwo * (EndPnt.Z - BegPnt.Z))
        Return 2
    End Function

    ''' <summary>
    ''' Intersection Of Two Circles (distance - distance)
    ''' </summary>
    ''' <param name="CenOne">First centre</param>
    ''' <param name="RadOne">First radius</param>
    ''' <param name="CenTwo">Second centre</param>
    ''' <param name="RadTwo">Second radius</param>
    ''' <param name="IntOne">Intersection to the right of the line from CenOne to CenTwo</param>
    ''' <param name="IntTwo">Intersection to the left (equal to the first when the circles touch)</param>
    ''' <returns>True when the circles meet; Z of both results is that of CenOne</returns>
    Public Function PntIntDisDis(ByVal CenOne As Point3d, ByVal RadOne As Double, ByVal CenTwo As Point3d, ByVal RadTwo As Double, ByRef IntOne As Point3d, ByRef IntTwo As Point3d) As Boolean
        Dim CenDis As Double = Distance(CenOne, CenTwo, False)
        If CenDis = 0.0 Then Return False
        Dim TolVal As Double = 0.000000001 * Math.Max(1.0, CenDis)
        If CenDis > RadOne + RadTwo + TolVal OrElse CenDis < Math.Abs(RadOne - RadTwo) - TolVal Then Return False
        ' Distance from CenOne along the centre line to the chord through both intersections.
        Dim AlgDis As Double = (CenDis * CenDis + RadOne * RadOne - RadTwo * RadTwo) / (2.0 * CenDis)
        Dim HlfChd As Double = Math.Sqrt(Math.Max(0.0, RadOne * RadOne - AlgDis * AlgDis))
        Dim AziCen As Double = Azimuth(CenOne, CenTwo)
        Dim ChdPnt As Point3d = PntPolar(CenOne, AziCen, AlgDis)
        IntOne = PntPolar(ChdPnt, AziCen + 90.0, HlfChd)
        IntTwo = PntPolar(ChdPnt, AziCen + 270.0, HlfChd)
        Return True
    End Function

#End Region

#Region "Angles"
    ''' <summary>
    ''' The angle turned clockwise at VtxPnt from the direction to BakPnt to the direction to ForPnt
    ''' (0 to 360 degrees, or radians when DegFlg is False); three points in a line give 180.
    ''' </summary>
    Public Function Angle3P(ByVal VtxPnt As Point3d, ByVal BakPnt As Point3d, ByVal ForPnt As Point3d, Optional ByVal DegFlg As Boolean = True) As Double
        Dim AngVal As Double = AzimuthNormal(Azimuth(VtxPnt, ForPnt) - Azimuth(VtxPnt, BakPnt))
        Return If(DegFlg, AngVal, AngVal * Math.PI / 180.0)
    End Function
#End Region

#Region "Fractions"
    ''' <summary>The fraction NumVal / DenVal nearest DblVal (continued fractions), the denominator kept to a
    ''' million and both within 32 bits; 0/1 for zero.</summary>
    Public Sub RationalEstimate(ByVal DblVal As Double, ByRef NumVal As Integer, ByRef DenVal As Integer)
        Dim SgnVal As Integer = If(DblVal < 0, -1, 1)
        Dim AbsVal As Double = Math.Abs(DblVal)
        ' Convergents h/k: h(n) = a(n) h(n-1) + h(n-2), k the same.
        Dim NumPrv As Long = 1, NumPpv As Long = 0, DenPrv As Long = 0, DenPpv As Long = 1
        Dim RemVal As Double = AbsVal
        NumVal = 0 : DenVal = 1
        For StpIdx As Integer = 1 To 64
            Dim TrmVal As Double = Math.Floor(RemVal)
            If TrmVal > Integer.MaxValue Then Exit For
            Dim NumNew As Long = CLng(TrmVal) * NumPrv + NumPpv
            Dim DenNew As Long = CLng(TrmVal) * DenPrv + DenPpv
            If NumNew > Integer.MaxValue OrElse DenNew > 1000000 Then Exit For
            NumPpv = NumPrv : NumPrv = NumNew
            DenPpv = DenPrv : DenPrv = DenNew
            NumVal = SgnVal * CInt(NumNew) : DenVal = CInt(DenNew)
            Dim FrcVal As Double = RemVal - TrmVal
            If Math.Abs(AbsVal - NumNew / DenNew) <= 0.000000001 * Math.Max(1.0, AbsVal) OrElse FrcVal < 0.000000000001 Then Exit For
            RemVal = 1.0 / FrcVal
        Next
    End Sub
#End Region

#Region "Elevations"
    ''' <summary>The elevation on the line BegPnt-EndPnt at the plan position of ChkPnt projected onto it.</summary>
    Public Function PntElevOnLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal ChkPnt As Point3d) As Double
        Dim DltX As Double = EndPnt.X - BegPnt.X, DltY As Double = EndPnt.Y - BegPnt.Y
        Dim LenSqr As Double = DltX * DltX + DltY * DltY
        If LenSqr = 0 Then Return BegPnt.Z
        Dim FacVal As Double = ((ChkPnt.X - BegPnt.X) * DltX + (ChkPnt.Y - BegPnt.Y) * DltY) / LenSqr
        Return BegPnt.Z + (EndPnt.Z - BegPnt.Z) * FacVal
    End Function

    ''' <summary>
    ''' Where the line through RayBeg and RayEnd meets the plane of the triangle A, B, C: 1 when
    ''' the point lies in the triangle, 2 when only on its plane, 0 when the line runs parallel.
    ''' </summary>
    Public Function RayPlaneIntersect(ByVal RayBeg As Point3d, ByVal RayEnd As Point3d, ByVal PntA As Point3d, ByVal PntB As Point3d, ByVal PntC As Point3d, ByRef HitPnt As Point3d) As Integer
        Dim NrmVec As Vector3d = (PntB - PntA).CrossProduct(PntC - PntA)
        Dim RayVec As Vector3d = RayEnd - RayBeg
        Dim DenVal As Double = NrmVec.DotProduct(RayVec)
        If Math.Abs(DenVal) < 0.000000000001 Then Return 0
        Dim FacVal As Double = NrmVec.DotProduct(PntA - RayBeg) / DenVal
        HitPnt = RayBeg + RayVec * FacVal
        Dim SidOne As Double = (PntB.X - PntA.X) * (HitPnt.Y - PntA.Y) - (PntB.Y - PntA.Y) * (HitPnt.X - PntA.X)
        Dim SidTwo As Double = (PntC.X - PntB.X) * (HitPnt.Y - PntB.Y) - (PntC.Y - PntB.Y) * (HitPnt.X - PntB.X)
        Dim SidThr As Double = (PntA.X - PntC.X) * (HitPnt.Y - PntC.Y) - (PntA.Y - PntC.Y) * (HitPnt.X - PntC.X)
        Dim HasNeg As Boolean = SidOne < 0 OrElse SidTwo < 0 OrElse SidThr < 0
        Dim HasPos As Boolean = SidOne > 0 OrElse SidTwo > 0 OrElse SidThr > 0
        Return If(HasNeg AndAlso HasPos, 2, 1)
    End Function
#End Region

End Module
