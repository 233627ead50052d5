Imports System.IO
Imports Xunit
Imports Microsoft.Win32
Imports Teigha.Geometry
Imports TorneTix
Imports CenMth = TorneTix.SupExtPoint3d.CentroidMethod
Imports CadApp = Bricscad.ApplicationServices.Application
Imports CirArx = TorneTix.SupExtCircularArc

''' <summary>Support rules the jobs rest on; expected values worked by hand.</summary>
Public Class SupportTests

    ' 45°30'15" = 45 + 30/60 + 15/3600.
    Private Const DmsAng As Double = 45.504166666666666

    Private Shared Function P3(ByVal XVal As Double, ByVal YVal As Double, ByVal ZVal As Double) As Point3d
        Return New Point3d(XVal, YVal, ZVal)
    End Function

    Private Shared Sub PntEqu(ByVal XVal As Double, ByVal YVal As Double, ByVal ZVal As Double, ByVal ActPnt As Point3d)
        Assert.Equal(XVal, ActPnt.X, 6)
        Assert.Equal(YVal, ActPnt.Y, 6)
        Assert.Equal(ZVal, ActPnt.Z, 6)
    End Sub

#Region "Numbers, angles and stations"

    <Fact>
    Public Sub ToDoubleReadsNumbersStationsAndBadText()
        Assert.Equal(1234.5, SupExtStrings.ToDouble("1,234.5")) ' thousands separator, invariant point
        Assert.Equal(200.0, SupExtStrings.ToDouble("2+00.00")) ' station 2+00.00 = 2*100 + 0
        Assert.Equal(-150.0, SupExtStrings.ToDouble("-1+50")) ' -(1*100 + 50)
        Assert.Equal(0.0, SupExtStrings.ToDouble("N12E")) ' not a number
        Assert.Equal(0.0, SupExtStrings.ToDouble("  "))
    End Sub

    <Fact>
    Public Sub FmtBearingWritesEachQuadrantInEachStyle()
        Assert.Equal("N 45°30'15"" E", SupGenFormat.FmtBearing(DmsAng, 0, 0)) ' NE: the azimuth
        ' SE: 180 - 134.4958333 = 45.5041667 -> DD.MMSS.
        Assert.Equal("S45.3015E", SupGenFormat.FmtBearing(180.0 - DmsAng, 0, 1))
        ' SW: 225.5041667 - 180 = 45.5041667 -> DD-MM-SS.
        Assert.Equal("S45-30-15W", SupGenFormat.FmtBearing(180.0 + DmsAng, 0, 2))
        ' Negative folds: -45.5041667 + 360 = 314.4958333, NW, 360 - 314.4958333.
        Assert.Equal("N 45°30'15.00"" W", SupGenFormat.FmtBearing(-DmsAng, 2, 0))
    End Sub

    <Fact>
    Public Sub Brg2AzReadsTheBearingStylesBack()
        Assert.Equal(DmsAng, SupGenConvert.Brg2Az("N 45°30'15"" E"), 9) ' NE as is
        Assert.Equal(180.0 - DmsAng, SupGenConvert.Brg2Az("S45.3015E"), 9) ' SE: 180 - a = 134.4958333
        Assert.Equal(180.0 + DmsAng, SupGenConvert.Brg2Az("S45-30-15W"), 9) ' SW: 180 + a = 225.5041667
        Assert.Equal(360.0 - DmsAng, SupGenConvert.Brg2Az("N453015W"), 9) ' joined DDMMSS, NW: 360 - a
        ' Style 1 with seconds decimals: 45.301550 = 45°30'15.50" = 45 + 0.5 + 15.5/3600.
        Assert.Equal(45.5 + 15.5 / 3600.0, SupGenConvert.Brg2Az(SupGenFormat.FmtBearing(45.5 + 15.5 / 3600.0, 2, 1)), 9)
    End Sub

    <Fact>
    Public Sub DmsTextsRoundAndCarry()
        ' 0.50417 * 60 = 30.2502 -> 30', 0.2502 * 60 = 15.012" -> 15.01.
        Assert.Equal("45°30'15.01""", SupGenFormat.FmtDmsAng(45.50417, 2))
        ' 0.99999 * 60 = 59.9994 -> 59', 0.9994 * 60 = 59.964" -> 60: carried to 60', then 11°.
        Assert.Equal("11°00'00""", SupGenFormat.FmtDmsAng(10.99999, 0))
        ' 0.5 * 60 = 30', sign in front.
        Assert.Equal("-33°30'00""", SupGenConvert.Dd2Dms(-33.5, 0))
    End Sub

    <Fact>
    Public Sub Dms2DDReadsMarkedPackedAndHemisphereTexts()
        Assert.Equal(DmsAng, SupGenConvert.Dms2DD("45°30'15"""), 9) ' 45 + 30/60 + 15/3600
        Assert.Equal(DmsAng, SupGenConvert.Dms2DD("45.3015"), 9) ' DDD.MMSS
        Assert.Equal(12.5, SupGenConvert.Dms2DD("12.5°"), 9) ' one number with a degree mark: decimal
        Assert.Equal(-33.5, SupGenConvert.Dms2DD("33 30 00 S"), 9) ' -(33 + 30/60)
    End Sub

    <Fact>
    Public Sub FmtStationSplitsHundredsAndRoundsUp()
        Assert.Equal("12+34.50", SupGenFormat.FmtStation(1234.5, 2)) ' 12*100 + 34.50
        Assert.Equal("2+00.00", SupGenFormat.FmtStation(199.996, 2)) ' 199.996 -> 200.00 = 2*100 + 0
        Assert.Equal("-1+50", SupGenFormat.FmtStation(-150.0, 0))
    End Sub

#End Region

#Region "Units"

    <Fact>
    Public Sub UnitScaleGoesThroughMetres()
        Assert.Equal(0.3048, SupGenUnits.UnitScale(2, 6), 12) ' feet -> metres
        Assert.Equal(1.0 / 0.3048, SupGenUnits.UnitScale(6, 2), 9) ' 3.2808399
        Assert.Equal(1200.0 / 3937.0, SupGenUnits.UnitScale(21, 6), 12) ' US foot 0.3048006
        Assert.Equal(1.000002, SupGenUnits.UnitScale(21, 2), 6) ' 0.3048006096 / 0.3048
        Assert.Equal(66.0, SupGenUnits.UnitScale(SupGenUnits.UnitAdvanced.eChain, 21), 9) ' chain = 66 US ft
        Assert.Equal(1.0, SupGenUnits.UnitScale(0, 6)) ' unitless: no scale
        ' PrjPrf (-1) is the drawing's INSUNITS, here feet.
        Dim OldUni As Object = CadApp.GetSystemVariable("INSUNITS")
        Try
            CadApp.SetSystemVariable("INSUNITS", 2)
            Assert.Equal(0.3048, SupGenUnits.UnitScale(SupGenUnits.UnitEnum.PrjPrf, 6), 12)
        Finally
            CadApp.SetSystemVariable("INSUNITS", OldUni)
        End Try
    End Sub

#End Region

#Region "Geometry"

    <Fact>
    Public Sub AzimuthRunsClockwiseFromNorth()
        Dim OrgPnt As Point3d = P3(0, 0, 0)
        Assert.Equal(45.0, SupGenMath.Azimuth(OrgPnt, P3(1, 1, 0)), 9) ' atan2(dE 1, dN 1)
        Assert.Equal(270.0, SupGenMath.Azimuth(OrgPnt, P3(-1, 0, 0)), 9) ' -90 folded to 270
        Assert.Equal(0.0, SupGenMath.Azimuth(OrgPnt, P3(0, 0, 5))) ' same plan point
        Assert.Equal(Math.PI / 2, SupGenMath.Azimuth2Math(0.0), 12) ' north = 90° math
        Assert.Equal(1.5 * Math.PI, SupGenMath.Azimuth2Math(180.0), 12) ' 90 - 180 = -90 -> 270°
        Assert.Equal(270.0, SupGenMath.Math2Azimuth(Math.PI), 9) ' 90 - 180 = -90 -> 270
    End Sub

    <Fact>
    Public Sub Point2dIsValidTestsEachCoordinate()
        Assert.True(SupExtPoint2d.IsValid(New Point2d(5, -5))) ' on Y = -X, sum 0
        Assert.True(SupExtPoint2d.IsValid(New Point2d(0, 3)))
        Assert.False(SupExtPoint2d.IsValid(Point2d.Origin)) ' unset, as the 3D check
        Assert.False(SupExtPoint2d.IsValid(New Point2d(1.0E+20, 1)))
    End Sub

    <Fact>
    Public Sub PntPolarAndPntIntDirDir()
        ' 10 + 2 sin 30 = 11, 20 + 2 cos 30 = 21.7320508; Z kept, then given.
        PntEqu(11.0, 20.0 + Math.Sqrt(3.0), 5.0, SupGenMath.PntPolar(P3(10, 20, 5), 30.0, 2.0))
        PntEqu(11.0, 20.0 + Math.Sqrt(3.0), 7.0, SupGenMath.PntPolar(P3(10, 20, 5), 30.0, 2.0, 7.0))
        ' Diagonals cross at (1,1), halfway along the first: Z = 10/2.
        Dim IntPnt As Point3d
        Assert.Equal(1, SupGenMath.PntIntDirDir(P3(0, 0, 0), P3(2, 2, 10), P3(0, 2, 0), P3(2, 0, 0), IntPnt))
        PntEqu(1, 1, 5, IntPnt)
        ' y = x meets x = 3 at (3,3), past both segments.
        Assert.Equal(2, SupGenMath.PntIntDirDir(P3(0, 0, 0), P3(1, 1, 0), P3(3, 0, 0), P3(3, 1, 0), IntPnt))
        PntEqu(3, 3, 0, IntPnt)
        ' Parallel: 0, the point untouched.
        IntPnt = P3(9, 9, 9)
        Assert.Equal(0, SupGenMath.PntIntDirDir(P3(0, 0, 0), P3(1, 0, 0), P3(0, 1, 0), P3(1, 1, 0), IntPnt))
        PntEqu(9, 9, 9, IntPnt)
    End Sub

    <Fact>
    Public Sub CentroidByEachMethod()
        ' Trapezoid, closing point repeated (ignored); Z 0, 4, 8, 0.
        Dim TrpLst As New List(Of Point3d) From {P3(0, 0, 0), P3(4, 0, 4), P3(4, 4, 8), P3(0, 1, 0), P3(0, 0, 0)}
        ' Mean: X 8/4, Y 5/4, Z 12/4.
        PntEqu(2, 1.25, 3, SupExtPoint3d.Centroid(TrpLst, CenMth.Average))
        ' Medians: X (0+4)/2, Y of 0,0,1,4 (0+1)/2, Z of 0,0,4,8 (0+4)/2.
        PntEqu(2, 0.5, 2, SupExtPoint3d.Centroid(TrpLst, CenMth.Median))
        ' Area 10: rectangle 4 at (2,0.5) + triangle 6 at (8/3,2): X (8+16)/10, Y (2+12)/10.
        PntEqu(2.4, 1.4, 3, SupExtPoint3d.Centroid(TrpLst, CenMth.Standard))
        ' Extents 0..4 both ways.
        PntEqu(2, 2, 3, SupExtPoint3d.Centroid(TrpLst, CenMth.Extents))
        ' (2.4,1.4) is inside (top edge at 1 + 0.75*2.4 = 2.8): kept.
        PntEqu(2.4, 1.4, 3, SupExtPoint3d.Centroid(TrpLst, CenMth.AlwaysInside))
        ' U: base 6 at (3,0.5), arms 3 at (0.5,2.5), 6 at (5,2.5): (49.5/15, 25.5/15) = (3.3,1.7), in the gap;
        ' y = 1.7 crosses x 0,1,4,6: the wider stretch 4..6, middle 5.
        Dim UshLst As New List(Of Point3d) From {P3(0, 0, 0), P3(6, 0, 0), P3(6, 4, 0), P3(4, 4, 0),
                                                 P3(4, 1, 0), P3(1, 1, 0), P3(1, 4, 0), P3(0, 4, 0)}
        PntEqu(3.3, 1.7, 0, SupExtPoint3d.Centroid(UshLst, CenMth.Standard))
        PntEqu(5, 1.7, 0, SupExtPoint3d.Centroid(UshLst, CenMth.AlwaysInside))
    End Sub

    <Fact>
    Public Sub ArcFromBulgeGivesTheCurveParts()
        ' Chord (0,0)-(2,0), bulge -tan 22.5°: clockwise, delta 90°, R = 2/(2 sin 45) = √2, centre (1,-1).
        Dim RtTwo As Double = Math.Sqrt(2.0)
        Dim CirArc As CircularArc3d = CircularArcBy.ChordBulge(P3(0, 0, 0), P3(2, 0, 0), -(RtTwo - 1.0), True)
        Assert.True(CirArx.Clockwise(CirArc))
        Assert.Equal(-(RtTwo - 1.0), CirArx.BulgeFactor(CirArc), 9) ' tan(90°/4), negative
        PntEqu(1, -1, 0, CirArc.Center)
        PntEqu(2, 0, 0, CirArc.EndPoint)
        PntEqu(1, RtTwo - 1.0, 0, CirArx.ArcMidPoint(CirArc)) ' -1 + √2, north of the chord
        Assert.Equal(RtTwo * Math.PI / 2, CirArx.ArcLength3D(CirArc), 9) ' R delta
        Assert.Equal(2.0, CirArx.ChordDistance(CirArc), 9) ' 2R sin 45
        Assert.Equal(RtTwo, CirArx.TangentLength(CirArc), 9) ' R tan 45
        Assert.Equal(2.0 - RtTwo, CirArx.ExternalDistance(CirArc), 9) ' √2(√2 - 1)
        Assert.Equal(RtTwo - 1.0, CirArx.MiddleOrdinate(CirArc), 9) ' √2(1 - 1/√2)
        PntEqu(1, 1, 0, CirArx.PointOfIntersection(CirArc)) ' tangents y = x and y = 2 - x
        Assert.Equal(45.0, CirArx.BeginAzimuth(CirArc), 9) ' heading (1,1)
        Assert.Equal(135.0, CirArx.EndAzimuth(CirArc), 9) ' heading (1,-1)
        Assert.Equal(0.0, CirArx.CurveDirection(CirArc), 9) ' centre to middle: north
    End Sub

    <Fact>
    Public Sub CircularArcByCentreAndTangentCalls()
        ' About (1,-1) from (0,0) to (2,0): vectors (-1,1), (1,1), cross -2 < 0: clockwise, 90°.
        Dim CenArc As CircularArc3d = CircularArcBy.CenterEnds(P3(0, 0, 0), P3(1, -1, 0), P3(2, 0, 0))
        Assert.True(CirArx.Clockwise(CenArc))
        Assert.Equal(Math.PI / 2, CirArx.InteriorAngle(CenArc), 9)
        PntEqu(2, 0, 0, CenArc.EndPoint)
        ' On from (10,0) heading east, right turn, R 5, 90°: centre (10,-5), end (15,-5) heading south.
        Dim DelArc As CircularArc3d = CircularArcBy.DeltaRadius(P3(10, 0, 0), P3(0, 0, 0), 90.0, 5.0, True)
        PntEqu(15, -5, 0, DelArc.EndPoint)
        Assert.Equal(90.0, CirArx.BeginAzimuth(DelArc), 9)
        Assert.Equal(180.0, CirArx.EndAzimuth(DelArc), 9)
        ' Left turn, chord 5√2 with R 5: delta 2 asin(√2/2) = 90°, centre (10,5), end (15,5).
        Dim ChdArc As CircularArc3d = CircularArcBy.ChordRadius(P3(10, 0, 0), P3(0, 0, 0), 5.0 * Math.Sqrt(2.0), 5.0, False)
        PntEqu(15, 5, 0, ChdArc.EndPoint)
    End Sub

    <Fact>
    Public Sub GenCurveSolvesFromEachPairOfParts()
        ' R 100, delta 90°: chord 100√2, length 50π, tangent 100 tan 45 = 100, bulge tan 22.5°.
        Dim ChdLen As Double = 100.0 * Math.Sqrt(2.0), ArcLen As Double = 50.0 * Math.PI, BulVal As Double = Math.Sqrt(2.0) - 1.0
        For Each CrvPar In {Tuple.Create("BC", BulVal, ChdLen), Tuple.Create("CD", ChdLen, 90.0), Tuple.Create("DR", 90.0, 100.0),
                            Tuple.Create("DL", 90.0, ArcLen), Tuple.Create("DT", 90.0, 100.0), Tuple.Create("CR", ChdLen, 100.0),
                            Tuple.Create("LR", ArcLen, 100.0), Tuple.Create("RT", 100.0, 100.0)}
            Dim GenCrv As New GenCurve(CrvPar.Item1, CrvPar.Item2, CrvPar.Item3)
            Assert.True(GenCrv.CrvSol, CrvPar.Item1)
            Assert.Equal(100.0, GenCrv.Radius, 6)
            Assert.Equal(90.0, GenCrv.TotDeg, 6)
        Next
        Dim DrCrv As New GenCurve("DR", 90.0, 100.0)
        Assert.Equal(ArcLen, DrCrv.ArcLen, 6)
        Assert.Equal(ChdLen, DrCrv.ChdDis, 6)
        Assert.Equal(100.0, DrCrv.TanLen, 6)
        Assert.Equal(100.0 * (Math.Sqrt(2.0) - 1.0), DrCrv.ExtDis, 6) ' R(sec 45 - 1) = 41.42
        Assert.Equal(100.0 * (1.0 - Math.Sqrt(0.5)), DrCrv.MidOrd, 6) ' R(1 - cos 45) = 29.29
        Assert.Equal(180.0 / Math.PI, DrCrv.DegCrv, 6) ' 100/R rad = 57.2958°
        Assert.Equal(BulVal, DrCrv.BulFac, 9)
        Assert.True(New GenCurve("BC", -BulVal, ChdLen).ClkWis) ' negative bulge turns right
        Assert.False(New GenCurve("CR", 250.0, 100.0).CrvSol) ' chord over 2R
    End Sub

    <Fact>
    Public Sub GenCurvePlacesItsPoints()
        Dim HlfRt As Double = 10.0 * Math.Sqrt(0.5) ' 7.0710678
        ' Through (10,0), (7.07,7.07), (0,10): centre (0,0), R 10, 90° left; PI at R sec 45 = 14.14 on azimuth 45: (10,10).
        Dim CcwCrv As New GenCurve(P3(10, 0, 0), P3(HlfRt, HlfRt, 0), P3(0, 10, 0))
        Assert.False(CcwCrv.ClkWis)
        Assert.Equal(10.0, CcwCrv.Radius, 9)
        Assert.Equal(90.0, CcwCrv.TotDeg, 9)
        PntEqu(0, 0, 0, CcwCrv.CenPnt)
        PntEqu(HlfRt, HlfRt, 0, CcwCrv.ArcMid)
        PntEqu(10, 10, 0, CcwCrv.IntPnt)
        ' The same points backwards turn right; the middle stays.
        Dim CwCrv As New GenCurve(P3(0, 10, 0), P3(HlfRt, HlfRt, 0), P3(10, 0, 0))
        Assert.True(CwCrv.ClkWis)
        Assert.Equal(90.0, CwCrv.TotDeg, 9)
        PntEqu(HlfRt, HlfRt, 0, CwCrv.ArcMid)
        Assert.False(New GenCurve(P3(0, 0, 0), P3(1, 1, 0), P3(2, 2, 0)).CrvSol)
        ' Two parts placed on (10,0)-(0,10): centre left of the chord, 7.07 from its middle (5,5): (0,0).
        Dim PrtCrv As New GenCurve("DR", 90.0, 10.0) With {.BegPnt = P3(10, 0, 0), .EndPnt = P3(0, 10, 0)}
        PrtCrv.SolvePoints()
        PntEqu(0, 0, 0, PrtCrv.CenPnt)
        PntEqu(HlfRt, HlfRt, 0, PrtCrv.ArcMid)
        ' 270° left: R = 14.14/(2 sin 135) = 10, centre across the chord (10,10); middle at azimuth 45.
        Dim BigCrv As New GenCurve("DR", 270.0, 10.0) With {.BegPnt = P3(10, 0, 0), .EndPnt = P3(0, 10, 0)}
        BigCrv.SolvePoints()
        PntEqu(10, 10, 0, BigCrv.CenPnt)
        PntEqu(10 + HlfRt, 10 + HlfRt, 0, BigCrv.ArcMid)
    End Sub

    <Fact>
    Public Sub TrianglePlaneAndContours()
        ' Plane z = 10 + y: normal (10,0,0) x (0,10,10) = (0,-100,100).
        Dim TriOne As New Triangle(P3(0, 0, 10), P3(10, 0, 10), P3(0, 10, 20), 0)
        Assert.Equal(13.0, TriOne.ElevationAt(P3(2, 3, 0)), 9) ' 10 + 3
        Assert.Equal(100.0, TriOne.Slope, 9) ' rise 1 per run 1
        Assert.Equal(180.0, TriOne.Aspect, 9) ' downhill toward -y: south
        ' Interval 4 from 10..20: levels 12, 16, 20. 12 cuts BC at 0.2 (8,2), CA at 0.8 (0,2); 16 cuts
        ' BC at 0.6 (4,6), CA at 0.4 (0,6); 20 touches only the corner C: no segment.
        Dim ConLst As List(Of Segment) = TriOne.Contours(4.0)
        Assert.Equal(2, ConLst.Count)
        PntEqu(8, 2, 12, ConLst(0).BegPnt) : PntEqu(0, 2, 12, ConLst(0).EndPnt)
        PntEqu(4, 6, 16, ConLst(1).BegPnt) : PntEqu(0, 6, 16, ConLst(1).EndPnt)
        Assert.Empty(TriOne.Contours(0.0))
    End Sub

    <Fact>
    Public Sub JoinVectorsChainsSegmentsLongestFirst()
        ' Run (0,0) (1,0) (1,1) (3,1) out of order, one reversed: length 4; closed triangle 2 + √2 = 3.41.
        Dim SegLst As New List(Of Segment) From {
            New Segment(P3(1, 0, 0), P3(1, 1, 0)), New Segment(P3(3, 1, 0), P3(1.00001, 1, 0)),
            New Segment(P3(10, 10, 0), P3(11, 10, 0)), New Segment(P3(0, 0, 0), P3(1, 0, 0)),
            New Segment(P3(11, 10, 0), P3(10, 11, 0)), New Segment(P3(10, 11, 0), P3(10, 10, 0))}
        Dim ChnLst As List(Of List(Of Point3d)) = SegmentList.JoinVectors(SegLst)
        Assert.Equal(2, ChnLst.Count)
        Assert.Equal(4, ChnLst(0).Count)
        PntEqu(0, 0, 0, ChnLst(0)(0)) : PntEqu(1, 0, 0, ChnLst(0)(1)) : PntEqu(1, 1, 0, ChnLst(0)(2)) : PntEqu(3, 1, 0, ChnLst(0)(3))
        Assert.Equal(4, ChnLst(1).Count) ' closed: first point repeated
        PntEqu(10, 10, 0, ChnLst(1)(0)) : PntEqu(10, 10, 0, ChnLst(1)(3))
        ' Ends 2E-12 apart on either side of a 0.0001 grid line (x = 0.00005) still join: one chain of 3.
        Dim GrdLst As New List(Of Segment) From {New Segment(P3(-1, 0, 0), P3(0.00005 - 0.000000000001, 0, 0)),
                                                 New Segment(P3(0.00005 + 0.000000000001, 0, 0), P3(1, 0, 0))}
        Assert.Equal(3, SegmentList.JoinVectors(GrdLst).Single().Count)
    End Sub

    <Fact>
    Public Sub LocationOfFindsByTrimmedName()
        Dim PntLst As New List(Of SurveyPoint) From {
            New SurveyPoint With {.Point = "100", .Easting = 1.0, .Northing = 2.0, .Elevation = 3.0},
            New SurveyPoint With {.Point = "101", .Easting = 5000.0, .Northing = 2000.0, .Elevation = 100.0}}
        PntEqu(5000, 2000, 100, PointList.LocationOf(PntLst, " 101 ")) ' X easting, Y northing
        Assert.Equal(Point3d.Origin, PointList.LocationOf(PntLst, "999"))
    End Sub

#End Region

#Region "Registry and binary records"

    <Fact>
    Public Sub RegGetValueGivesDefaultOrStoredValueOfItsType()
        Const AppNam As String = "MapWorks"
        Dim SecNam As String = "SupTst" & Guid.NewGuid().ToString("N")
        Try
            Assert.Equal(2.5, SupExtRegistry.RegGetValue(AppNam, SecNam, "TxtHgt", 2.5)) ' no section
            SupExtRegistry.RegPutValue(AppNam, SecNam, "ElvInc", 0.25)
            Assert.Equal("ZLT-", SupExtRegistry.RegGetValue(AppNam, SecNam, "PreStr", "ZLT-")) ' no value
            Dim ElvInc As Object = SupExtRegistry.RegGetValue(AppNam, SecNam, "ElvInc", 1.0)
            Assert.IsType(Of Double)(ElvInc)
            Assert.Equal(0.25, CDbl(ElvInc))
            SupExtRegistry.RegPutValue(AppNam, SecNam, "BlkRot", False)
            Assert.False(SupExtRegistry.RegGetValue(AppNam, SecNam, "BlkRot", True))
            SupExtRegistry.RegPutValue(AppNam, SecNam, "NumDec", "two")
            Assert.Equal(2, SupExtRegistry.RegGetValue(AppNam, SecNam, "NumDec", 2)) ' not a number: default
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\MapWorks\" & SecNam, False)
        End Try
        Assert.Equal(7, SupExtRegistry.RegGetValue(AppNam, SecNam, "NumDec", 7)) ' gone
    End Sub

    <Fact>
    Public Sub BinaryRecordsReadBackAsWritten()
        Using MemStr As New MemoryStream()
            Using BinWrt As New BinaryWriter(MemStr, System.Text.Encoding.ASCII, True)
                SupExtBinary.WriteInt32(BinWrt, 9994, -1) ' shape file code, big-endian: 00 00 27 0A
                SupExtBinary.WriteInt32(BinWrt, 0, 5) ' five unused words: 20 bytes
                SupExtBinary.WriteInt32(BinWrt, 50, -1) ' file length in words, big-endian
                SupExtBinary.WriteInt32(BinWrt, 1000, 1) ' version, little-endian
                SupExtBinary.WriteDouble(BinWrt, -12.5, 1)
                SupExtBinary.WriteString(BinWrt, "ELEV", 11, False) ' dbf field name: 11 bytes, NUL padded
                SupExtBinary.WriteInt16(BinWrt, 70000, 1) ' low two bytes: 70000 - 65536 = 4464
                SupExtBinary.WriteString(BinWrt, "CL3_0.7", 0, True)
            End Using
            ' 4 + 20 + 4 + 4 + 8 + 11 + 2 + 7 + 1 = 61 bytes.
            Assert.Equal(61L, MemStr.Length)
            Dim BytAry As Byte() = MemStr.ToArray()
            Assert.Equal(New Byte() {0, 0, &H27, &HA}, BytAry.Take(4).ToArray())
            MemStr.Position = 0
            Using BinRdr As New BinaryReader(MemStr)
                Assert.Equal(9994, SupExtBinary.ReadInt32(BinRdr, True))
                BinRdr.ReadBytes(20)
                Assert.Equal(50, SupExtBinary.ReadInt32(BinRdr, True))
                Assert.Equal(1000, SupExtBinary.ReadInt32(BinRdr, False))
                Assert.Equal(-12.5, SupExtBinary.ReadDouble(BinRdr, False))
                Assert.Equal("ELEV", SupExtBinary.ReadString(BinRdr, 11, True))
                Assert.Equal(CUShort(4464), BinRdr.ReadUInt16())
                Assert.Equal("CL3_0.7" & ControlChars.NullChar, SupExtBinary.ReadString(BinRdr, 8, False))
                Assert.Throws(Of EndOfStreamException)(Sub() SupExtBinary.ReadInt32(BinRdr, False))
            End Using
        End Using
        ' A big-endian double reads back through BigEnd.
        Using MemStr As New MemoryStream()
            Dim BinWrt As New BinaryWriter(MemStr)
            SupExtBinary.WriteDouble(BinWrt, 1234.5, -1)
            BinWrt.Flush() : MemStr.Position = 0
            Assert.Equal(1234.5, SupExtBinary.ReadDouble(New BinaryReader(MemStr), True))
        End Using
    End Sub

#End Region

End Class
