Imports System.Runtime.CompilerServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Circular Arcs (survey curve elements)
''' </summary>
''' <remarks>Angles of the arc (delta) are radians; azimuths are degrees from north, clockwise.
''' An arc runs counter-clockwise about its normal, so a normal pointing down makes it clockwise
''' in plan.</remarks>
Public Module SupExtCircularArc

#Region "Helpers"

    ''' <summary>Azimuth in degrees (north 0, clockwise) of a plan vector.</summary>
    Private Function VecAzi(DirVec As Vector3d) As Double
        Dim AziDeg As Double = Math.Atan2(DirVec.X, DirVec.Y) * 180.0 / Math.PI
        If AziDeg < 0 Then AziDeg += 360.0
        If AziDeg >= 360.0 Then AziDeg -= 360.0 ' a tiny negative east part gives 360, not 0
        Return AziDeg
    End Function

    ''' <summary>Delta: the angle swept by the arc, radians.</summary>
    Private Function ArcDel(CirArc As CircularArc3d) As Double
        Return CirArc.EndAngle - CirArc.StartAngle
    End Function

    ''' <summary>Unit tangent at a point of the arc, in its direction of travel.</summary>
    Private Function TanVec(CirArc As CircularArc3d, ArcPnt As Point3d) As Vector3d
        Return CirArc.Normal.CrossProduct(CirArc.Center.GetVectorTo(ArcPnt)).GetNormal()
    End Function

#End Region

#Region "Direction"

    ''' <summary>
    ''' Clockwise in plan (the arc's normal points down)
    ''' </summary>
    <Extension()>
    Public Function Clockwise(ByVal CirArc As CircularArc3d) As Boolean
        Return CirArc.Normal.Z < 0
    End Function

    ''' <summary>
    ''' Turn of an arc from a polyline bulge: True (clockwise) for a negative bulge
    ''' </summary>
    Public Function ArcDirFromBulge(ByVal BulFac As Double) As Boolean
        Return BulFac < 0
    End Function

    ''' <summary>
    ''' Turn of an arc from a keyword: True (clockwise) for "Right", False for "Left"
    ''' </summary>
    Public Function TurnFromString(ByVal TurStr As String) As Boolean
        Return TurStr IsNot Nothing AndAlso TurStr.Trim.ToUpper.StartsWith("R")
    End Function

    ''' <summary>
    ''' Polyline bulge of the arc: tangent of a quarter of the delta, negative when clockwise
    ''' </summary>
    <Extension()>
    Public Function BulgeFactor(ByVal CirArc As CircularArc3d) As Double
        Dim BulFac As Double = Math.Tan(ArcDel(CirArc) / 4.0)
        Return If(Clockwise(CirArc), -BulFac, BulFac)
    End Function

#End Region

#Region "Lengths & Angles"

    ''' <summary>
    ''' Interior angle (delta) of the arc, radians
    ''' </summary>
    Public Function InteriorAngle(ByVal CirArc As CircularArc3d) As Double
        Return ArcDel(CirArc)
    End Function

    ''' <summary>
    ''' Length along the arc
    ''' </summary>
    Public Function ArcLength3D(ByVal CirArc As CircularArc3d) As Double
        Return CirArc.Radius * ArcDel(CirArc)
    End Function

    ''' <summary>
    ''' Length of the arc seen in plan (start, middle and end taken at zero elevation)
    ''' </summary>
    Public Function ArcLength2D(ByVal CirArc As CircularArc3d) As Double
        Dim BegPnt As Point3d = CirArc.StartPoint, EndPnt As Point3d = CirArc.EndPoint
        Dim MidPnt As Point3d = ArcMidPoint(CirArc)
        Dim BegFlt As New Point3d(BegPnt.X, BegPnt.Y, 0), EndFlt As New Point3d(EndPnt.X, EndPnt.Y, 0), MidFlt As New Point3d(MidPnt.X, MidPnt.Y, 0)
        ' An arc seen edge-on in plan is a straight line.
        If BegFlt.GetVectorTo(MidFlt).CrossProduct(MidFlt.GetVectorTo(EndFlt)).Length < 0.000000001 Then Return BegFlt.DistanceTo(EndFlt)
        Using FltArc As New CircularArc3d(BegFlt, MidFlt, EndFlt)
            Return ArcLength3D(FltArc)
        End Using
    End Function

    ''' <summary>
    ''' Chord length, start to end
    ''' </summary>
    Public Function ChordDistance(ByVal CirArc As CircularArc3d) As Double
        Return 2.0 * CirArc.Radius * Math.Sin(ArcDel(CirArc) / 2.0)
    End Function

    ''' <summary>
    ''' Tangent length, curve end to the point of intersection: R tan(delta/2)
    ''' </summary>
    Public Function TangentLength(ByVal CirArc As CircularArc3d) As Double
        Return CirArc.Radius * Math.Tan(ArcDel(CirArc) / 2.0)
    End Function

    ''' <summary>
    ''' External distance, arc middle to the point of intersection: R (sec(delta/2) - 1)
    ''' </summary>
    Public Function ExternalDistance(ByVal CirArc As CircularArc3d) As Double
        Return CirArc.Radius * (1.0 / Math.Cos(ArcDel(CirArc) / 2.0) - 1.0)
    End Function

    ''' <summary>
    ''' Middle ordinate, chord middle to arc middle: R (1 - cos(delta/2))
    ''' </summary>
    Public Function MiddleOrdinate(ByVal CirArc As CircularArc3d) As Double
        Return CirArc.Radius * (1.0 - Math.Cos(ArcDel(CirArc) / 2.0))
    End Function

    ''' <summary>
    ''' Cotangent of half the delta: the radius over the tangent length
    ''' </summary>
    Public Function ArcCotangent(ByVal CirArc As CircularArc3d) As Double
        Return 1.0 / Math.Tan(ArcDel(CirArc) / 2.0)
    End Function

    ''' <summary>
    ''' Degree of curve (arc definition), degrees: the angle of a 100 unit arc
    ''' </summary>
    Public Function DegreeOfCurve(ByVal CirArc As CircularArc3d) As Double
        Return 100.0 / CirArc.Radius * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Area of the sector, centre to arc: R² delta / 2
    ''' </summary>
    Public Function SecantArea(ByVal CirArc As CircularArc3d) As Double
        Return CirArc.Radius * CirArc.Radius * ArcDel(CirArc) / 2.0
    End Function

    ''' <summary>
    ''' Area of the segment between chord and arc: R² (delta - sin delta) / 2
    ''' </summary>
    Public Function SegmentArea(ByVal CirArc As CircularArc3d) As Double
        Dim DelAng As Double = ArcDel(CirArc)
        Return CirArc.Radius * CirArc.Radius * (DelAng - Math.Sin(DelAng)) / 2.0
    End Function

#End Region

#Region "Azimuths"

    ''' <summary>
    ''' Azimuth of the tangent at the start, in the direction of travel
    ''' </summary>
    Public Function BeginAzimuth(ByVal CirArc As CircularArc3d) As Double
        Return VecAzi(TanVec(CirArc, CirArc.StartPoint))
    End Function

    ''' <summary>
    ''' Azimuth of the tangent at the end, in the direction of travel
    ''' </summary>
    Public Function EndAzimuth(ByVal CirArc As CircularArc3d) As Double
        Return VecAzi(TanVec(CirArc, CirArc.EndPoint))
    End Function

    ''' <summary>
    ''' Azimuth of the chord, start to end
    ''' </summary>
    Public Function ChordAzimuth(ByVal CirArc As CircularArc3d) As Double
        Return VecAzi(CirArc.StartPoint.GetVectorTo(CirArc.EndPoint))
    End Function

    ''' <summary>
    ''' Direction the curve bulges: azimuth from the centre through the arc middle
    ''' </summary>
    Public Function CurveDirection(ByVal CirArc As CircularArc3d) As Double
        Return VecAzi(CirArc.Center.GetVectorTo(ArcMidPoint(CirArc)))
    End Function

#End Region

#Region "Points"

    ''' <summary>
    ''' Middle of the arc
    ''' </summary>
    Public Function ArcMidPoint(ByVal CirArc As CircularArc3d) As Point3d
        Return CirArc.EvaluatePoint((CirArc.StartAngle + CirArc.EndAngle) / 2.0)
    End Function

    ''' <summary>
    ''' Middle of the chord
    ''' </summary>
    Public Function ChordMidPoint(ByVal CirArc As CircularArc3d) As Point3d
        Dim BegPnt As Point3d = CirArc.StartPoint, EndPnt As Point3d = CirArc.EndPoint
        Return New Point3d((BegPnt.X + EndPnt.X) / 2.0, (BegPnt.Y + EndPnt.Y) / 2.0, (BegPnt.Z + EndPnt.Z) / 2.0)
    End Function

    ''' <summary>
    ''' Point of intersection of the tangents at start and end (on the ray from the centre through
    ''' the arc middle, R sec(delta/2) from the centre)
    ''' </summary>
    Public Function PointOfIntersection(ByVal CirArc As CircularArc3d) As Point3d
        Dim MidDir As Vector3d = CirArc.Center.GetVectorTo(ArcMidPoint(CirArc)).GetNormal()
        Return CirArc.Center + MidDir * (CirArc.Radius / Math.Cos(ArcDel(CirArc) / 2.0))
    End Function

#End Region

#Region "Fitting"

    ''' <summary>
    ''' Best fit arc through weighted points: the circle of least weighted squares, run from the
    ''' first point to the last on the side of the middle points
    ''' </summary>
    ''' <param name="CirArc">Arc to set</param>
    ''' <param name="PntLst">Points along the arc, in order (three or more)</param>
    ''' <param name="WgtLst">One weight per point</param>
    <Extension()>
    Public Sub SetWeighted(ByVal CirArc As CircularArc3d, ByVal PntLst As List(Of Point3d), ByVal WgtLst As List(Of Double))
        If PntLst Is Nothing OrElse PntLst.Count < 3 Then Throw New ArgumentException("At least three points are needed.")
        ' Kasa fit in plan: minimise sum w (x² + y² + D x + E y + F)², solved from the normal
        ' equations about the weighted mean (for good conditioning).
        Dim SumWgt As Double = 0, MeaX As Double = 0, MeaY As Double = 0, MeaZ As Double = 0
        For Idx As Integer = 0 To PntLst.Count - 1
            Dim Wgt As Double = If(WgtLst IsNot Nothing AndAlso Idx < WgtLst.Count, WgtLst(Idx), 1.0)
            SumWgt += Wgt
            MeaX += Wgt * PntLst(Idx).X : MeaY += Wgt * PntLst(Idx).Y : MeaZ += Wgt * PntLst(Idx).Z
        Next
        MeaX /= SumWgt : MeaY /= SumWgt : MeaZ /= SumWgt
        Dim Mat(2, 3) As Double
        For Idx As Integer = 0 To PntLst.Count - 1
            Dim Wgt As Double = If(WgtLst IsNot Nothing AndAlso Idx < WgtLst.Count, WgtLst(Idx), 1.0)
            Dim U As Double = PntLst(Idx).X - MeaX, V As Double = PntLst(Idx).Y - MeaY
            Dim Row() As Double = {U, V, 1.0}
            Dim Rhs As Double = -(U * U + V * V)
            For RowIdx As Integer = 0 To 2
                For ColIdx As Integer = 0 To 2
                    Mat(RowIdx, ColIdx) += Wgt * Row(RowIdx) * Row(ColIdx)
                Next
                Mat(RowIdx, 3) += Wgt * Row(RowIdx) * Rhs
            Next
        Next
        ' Gaussian elimination with partial pivoting.
        For ColIdx As Integer = 0 To 2
            Dim PivIdx As Integer = ColIdx
            For RowIdx As Integer = ColIdx + 1 To 2
                If Math.Abs(Mat(RowIdx, ColIdx)) > Math.Abs(Mat(PivIdx, ColIdx)) Then PivIdx = RowIdx
            Next
            If Math.Abs(Mat(PivIdx, ColIdx)) < 1.0E-300 Then Throw New ArgumentException("The points are on one line.")
            For K As Integer = 0 To 3
                Dim Tmp As Double = Mat(ColIdx, K) : Mat(ColIdx, K) = Mat(PivIdx, K) : Mat(PivIdx, K) = Tmp
            Next
            For RowIdx As Integer = 0 To 2
                If RowIdx <> ColIdx Then
                    Dim Fac As Double = Mat(RowIdx, ColIdx) / Mat(ColIdx, ColIdx)
                    For K As Integer = ColIdx To 3
                        Mat(RowIdx, K) -= Fac * Mat(ColIdx, K)
                    Next
                End If
            Next
        Next
        Dim D As Double = Mat(0, 3) / Mat(0, 0), E As Double = Mat(1, 3) / Mat(1, 1), F As Double = Mat(2, 3) / Mat(2, 2)
        Dim CenU As Double = -D / 2.0, CenV As Double = -E / 2.0
        Dim RadSqr As Double = CenU * CenU + CenV * CenV - F
        If RadSqr <= 0 Then Throw New ArgumentException("No circle fits the points.")
        Dim Radius As Double = Math.Sqrt(RadSqr)
        Dim CenPnt As New Point3d(MeaX + CenU, MeaY + CenV, MeaZ)
        ' First, a middle and the last point are put on the fitted circle; the arc runs through them.
        Dim OnCircle = Function(SrcPnt As Point3d) As Point3d
                           Dim RadVec As New Vector3d(SrcPnt.X - CenPnt.X, SrcPnt.Y - CenPnt.Y, 0)
                           Return CenPnt + RadVec.GetNormal() * Radius
                       End Function
        Dim BegPnt As Point3d = OnCircle(PntLst(0))
        Dim MidPnt As Point3d = OnCircle(PntLst(PntLst.Count \ 2))
        Dim EndPnt As Point3d = OnCircle(PntLst(PntLst.Count - 1))
        CirArc.Set(BegPnt, MidPnt, EndPnt)
    End Sub

#End Region

#Region "Points"
    ''' <summary>
    ''' Points: The In-Between Points Of The Arc For A Middle Ordinate
    ''' </summary>
    ''' <remarks>
    ''' The arc is split into equal chords whose middle ordinate is no more than MidOrd; the points
    ''' between its start and end are returned (none when one chord serves or MidOrd is not positive).
    ''' </remarks>
    <Extension>
    Public Function Points(ByVal CirArc As CircularArc3d, ByVal MidOrd As Double) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim SwpAng As Double = CirArc.EndAngle - CirArc.StartAngle
        If MidOrd <= 0.0 OrElse CirArc.Radius <= 0.0 OrElse SwpAng <= 0.0 Then Return PntLst
        If MidOrd >= CirArc.Radius Then Return PntLst
        Dim ChdAng As Double = 2.0 * Math.Acos(1.0 - MidOrd / CirArc.Radius)
        Dim SegCnt As Integer = CInt(Math.Ceiling(SwpAng / ChdAng - 0.000000001))
        For SegIdx As Integer = 1 To SegCnt - 1
            PntLst.Add(CirArc.EvaluatePoint(CirArc.StartAngle + SwpAng * SegIdx / SegCnt))
        Next
        Return PntLst
    End Function
#End Region

End Module
