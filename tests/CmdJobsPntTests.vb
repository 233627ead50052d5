Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Point and curve command jobs of 008 (PntCmdUtils, CrvCmdUtils), run behind their licence checks as a licensed user reaches them.</summary>
Public Class CmdJobsPntTests

    ' Posts survey points at the places (east, north) with the drawing's point symbol; returns their handles joined for a selection.
    Private Shared Function AddSurPnts(ByVal ParamArray XyArr() As Double) As String
        ' Takes an even count of values, paired as east, north. Each point gets elevation 10,
        ' description CJP and an "<Auto>" number.
        Dim PntLst As New List(Of SurveyPoint)
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            PntLst.Add(New SurveyPoint With {.Point = "<Auto>", .Easting = XyArr(Idx), .Northing = XyArr(Idx + 1), .Elevation = 10, .RawDescription = "CJP"})
        Next
        ' Handles follow the order of the ids Points.Add returns, so list positions match the
        ' order of the coordinates given.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OidLst = TorneTix.Points.Add(PntLst, True, "")
            Trn.Commit()
            Return String.Join(" ", OidLst.Select(Function(i) i.Handle.ToString()))
        End Using
    End Function

    ''' <summary>
    ''' Opens its own transaction, so it can be called after a job without one.
    ''' </summary>
    Private Shared Function RefAt(ByVal RefHnd As String) As Point3d
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return CType(TorneTix.SupExtObjectId.ObjMix2Oid(RefHnd).GetObject(OpenMode.ForRead), BlockReference).Position
        End Using
    End Function

    Private Shared Sub AtXY(ByVal ExpX As Double, ByVal ExpY As Double, ByVal ActPnt As Point3d)
        Assert.Equal(ExpX, ActPnt.X, 6) : Assert.Equal(ExpY, ActPnt.Y, 6)
    End Sub

#Region "Points"

    <Fact>
    Public Sub PntIsect4Points_TwoLinesMeetInTheNewPoint()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.Isect4Points, "12000,0", "12010,10", "12000,10", "12010,0", "7.5", "ISC").Single()
        AtXY(12005, 5, NewRef.Position)
        ' The symbol is scaled to the text size, and its attributes with it.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Only the first attribute is read; its height and place are checked against the scale
            ' factor.
            Dim AtrRef As AttributeReference = NewRef.AttributeCollection(0).GetObject(OpenMode.ForRead)
            ' The shipped symbol's POINT text: height 0.8 at 0.5,0.25 from the insert.
            Dim SymScl As Double = NewRef.ScaleFactors.X
            ' SymScl above 1 shows the symbol was scaled up. At scale s the text is 0.8s high and
            ' sits 0.5s east and 0.25s north of the insert.
            Assert.True(SymScl > 1) : Assert.Equal(0.8 * SymScl, AtrRef.Height, 6) : AtXY(12005 + 0.5 * SymScl, 5 + 0.25 * SymScl, AtrRef.Position)
        End Using
    End Sub

    ''' <summary>
    ''' The line from 12100,0 at 45 and the one from 12110,0 at 135 rise toward each other and meet
    ''' 5 units up, at 12105,5.
    ''' </summary>
    <Fact>
    Public Sub PntIsectBrgBrg_TwoBearingsMeetInTheNewPoint()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.IsectBrgBrg, "12100,0", "45", "12110,0", "135", "7.5", "ISC").Single()
        AtXY(12105, 5, NewRef.Position)
    End Sub

    ''' <summary>
    ''' Circles of radius 5 about 12200,0 and 12208,0 cross 4 along the base at ±3 (a 3-4-5
    ''' triangle), at 12204,3 and 12204,-3. The pick 12204,2 is nearer the upper crossing.
    ''' </summary>
    <Fact>
    Public Sub PntIsectDisDis_PickChoosesTheNearerCircleCrossing()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.IsectDisDis, "12200,0", "5", "12208,0", "5", "12204,2", "7.5", "ISC").Single()
        AtXY(12204, 3, NewRef.Position)
    End Sub

    ''' <summary>
    ''' The bearing 0 through 12300,0 runs along y=0. It cuts the circle of radius 3 about 12305,0
    ''' at 12302,0 and 12308,0, and the pick 12309,0 is nearer 12308,0.
    ''' </summary>
    <Fact>
    Public Sub PntIsectBrgDis_PickChoosesTheNearerCrossingOnTheBearing()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.IsectBrgDis, "12300,0", "0", "12305,0", "3", "12309,0", "7.5", "ISC").Single()
        AtXY(12308, 0, NewRef.Position)
    End Sub

    ''' <summary>
    ''' The square's extents run 14000 to 14010 and 0 to 10, so their middle is 14005,5.
    ''' </summary>
    <Fact>
    Public Sub PntCentroids_ExtentsPutsThePointInTheMiddleOfTheShape()
        Dim SqrPln As Polyline = ClosedPln(New Point2d(14000, 0), New Point2d(14010, 0), New Point2d(14010, 10), New Point2d(14000, 10))
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.Centroids, AddEnt(SqrPln), "Extents").Single()
        AtXY(14005, 5, NewRef.Position)
    End Sub

    ''' <summary>
    ''' A rise of 4 over a run of 80 is 0.05 per unit. Starting at 101 in steps of 1, elevations 101
    ''' to 104 lie 10, 30, 50 and 70 along from the 100.5 end. X is rounded to six places so float
    ''' noise does not break the comparison.
    ''' </summary>
    <Fact>
    Public Sub PntInterp_OnePointPerWholeElevationAlongTheGrade()
        Dim RefLst = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.Interp, "12400,0,100.5", "12480,0,104.5", "101", "1")
        Assert.Equal({12410.0, 12430.0, 12450.0, 12470.0}, RefLst.Select(Function(r) Math.Round(r.Position.X, 6)).OrderBy(Function(x) x))
        Assert.All(RefLst, Sub(r) Assert.Equal(0.0, r.Position.Y, 6))
    End Sub

    ''' <summary>
    ''' Along the 45-degree line, sqrt(32) is 4√2, which moves 4 in both X and Y.
    ''' </summary>
    <Fact>
    Public Sub PntOnLine_PointAtTheDistanceAlongTheLine()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.OnLine, "12500,0", "12510,10", Math.Sqrt(32).ToString(Globalization.CultureInfo.InvariantCulture), "").Single()
        AtXY(12504, 4, NewRef.Position)
    End Sub

    ''' <summary>
    ''' A run of 40 at 2.5 percent rises 1, so the end at 12640,0 gets elevation 101.
    ''' </summary>
    <Fact>
    Public Sub PntOnSlope_EndPointRisesByThePercentOfTheRun()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.OnSlope, "12600,0,100", "12640,0,100", "2.5").Single()
        AtXY(12640, 0, NewRef.Position)
        Assert.Equal(101.0, NewRef.Position.Z, 6)
    End Sub

    ''' <summary>
    ''' At station 4 along the line from 12700,0, the points sit 3 to the left (north) and 2 to the
    ''' right (south). The empty reply ends input.
    ''' </summary>
    <Fact>
    Public Sub PntOffset_LeftAndRightPointsBesideTheStation()
        Dim RefLst = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.Offset, "12700,0", "12710,0", "4", "3", "2", "")
        Assert.Equal(2, RefLst.Count)
        AtXY(12704, 3, RefLst.Single(Function(r) r.Position.Y > 0).Position)
        AtXY(12704, -2, RefLst.Single(Function(r) r.Position.Y < 0).Position)
    End Sub

    ''' <summary>
    ''' Scaling about 12800,0 by 2 doubles the offset 5,1 of 12805,1 to 10,2, giving 12810,2.
    ''' </summary>
    <Fact>
    Public Sub PntScale_CoordinatesScaleAboutTheBasePoint()
        Dim PntHnd = AddSurPnts(12805, 1)
        RunJob(AddressOf TorneTix.PntCmdUtils.Scale, "Drawing", PntHnd, "12800,0", "2", "No")
        AtXY(12810, 2, RefAt(PntHnd))
    End Sub

    ''' <summary>
    ''' The point at 12905,3 drops square onto the line y=0 and keeps its X.
    ''' </summary>
    <Fact>
    Public Sub PntSnap_LineMovesThePointOntoIt()
        Dim PntHnd = AddSurPnts(12905, 3)
        Dim LinHnd = AddEnt(New Line(New Point3d(12900, 0, 0), New Point3d(12910, 0, 0)))
        RunJob(AddressOf TorneTix.PntCmdUtils.Snap, "Drawing", PntHnd, "Line", LinHnd)
        AtXY(12905, 0, RefAt(PntHnd))
    End Sub

    ''' <summary>
    ''' The input is the four corners of a 10 by 10 square plus the inner point 13505,5, and
    ''' Graham's hull keeps only the corners. Distinct 2D vertices are counted, so a repeated
    ''' closing vertex does not change the count.
    ''' </summary>
    <Fact>
    Public Sub PntShrink_HullLeavesTheInnerPointOut()
        Dim PntHnd = AddSurPnts(13500, 0, 13510, 0, 13510, 10, 13500, 10, 13505, 5)
        Dim NewPln = NewEnts(Of Polyline3d)(AddressOf TorneTix.PntCmdUtils.Shrink, "Drawing", PntHnd, "Graham").Single()
        Assert.True(NewPln.Closed)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim VtxLst = TorneTix.SupExtEntity.Points(NewPln, -1.0)
            Assert.DoesNotContain(VtxLst, Function(v) Math.Abs(v.X - 13505) < 0.001 AndAlso Math.Abs(v.Y - 5) < 0.001)
            Assert.Equal(4, VtxLst.Select(Function(v) New Point2d(v.X, v.Y)).Distinct().Count())
        End Using
    End Sub

    ''' <summary>
    ''' GetNext is read in its own transaction before the job. The prompt offers that number in
    ''' angle brackets, and the empty reply accepts it.
    ''' </summary>
    <Fact>
    Public Sub PntSetNext_PromptOffersTheNumberAfterTheHighest()
        AddSurPnts(13700, 0)
        Dim NxtNum As Integer
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            NxtNum = TorneTix.Points.GetNext()
        End Using
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.SetNext, "")
        Assert.Contains("<" & NxtNum & ">", OutTxt)
    End Sub

    ''' <summary>
    ''' Three picks give three vertices and a length of 10 + 10 = 20. *cancel* ends the command.
    ''' </summary>
    <Fact>
    Public Sub PntDrawLinear_PolylineThroughThePicksUntilCancel()
        Dim NewPln = NewEnts(Of Polyline)(AddressOf TorneTix.PntCmdUtils.DrawLinear, "Polyline", "14200,0", "14210,0", "14210,10", "*cancel*").Single()
        Assert.Equal(3, NewPln.NumberOfVertices)
        Assert.Equal(20.0, NewPln.Length, 6)
    End Sub

    ''' <summary>
    ''' The first two points share 14300,0. Of that pair, the one with the higher number (the
    ''' second) is erased, and the point at 14305,0 stays.
    ''' </summary>
    <Fact>
    Public Sub PntDuplicates_HigherNumberAtTheSameSpotIsErased()
        Dim HndLst = AddSurPnts(14300, 0, 14300, 0, 14305, 0).Split(" "c)
        RunJob(AddressOf TorneTix.PntCmdUtils.Duplicates, "Drawing", String.Join(" ", HndLst), "Yes", "Yes")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim ErsLst = HndLst.Select(Function(h) TorneTix.SupExtObjectId.ObjMix2Oid(h).IsErased).ToList()
            Assert.Equal({False, True, False}, ErsLst)
        End Using
    End Sub

    ''' <summary>
    ''' AddSurPnts posts at elevation 10, so a vertical offset of 2.5 gives 12.5.
    ''' </summary>
    <Fact>
    Public Sub PntElevation_VerticalOffsetRaisesThePoint()
        Dim PntHnd = AddSurPnts(14400, 0)
        RunJob(AddressOf TorneTix.PntCmdUtils.Elevation, "Drawing", PntHnd, "Vertical", "2.5")
        Assert.Equal(12.5, RefAt(PntHnd).Z, 6)
    End Sub

    ''' <summary>
    ''' The horizontal courses are 50 (a 30,40 offset) and 10, adding to 60. The second course rises
    ''' 4 over 10, which is 40 percent or 2.5:1 run to rise.
    ''' </summary>
    <Fact>
    Public Sub PntInverseSequential_CoursesAddUpAndReportTheirSlope()
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.Inverse, "Sequential", "15000,0,100", "15030,40,100", "15030,50,104", "*cancel*")
        Assert.Contains("DS> Total Distance: 60", OutTxt)
        Assert.Contains("HD:50.0000", OutTxt)
        Assert.Contains("SL:40.0000%", OutTxt)
        Assert.Contains("2.5000:1", OutTxt)
    End Sub

#End Region

#Region "Curves"

    ''' <summary>
    ''' The arc has radius 5 and runs from 0 to PI/2. Its complement runs from PI/2 round to 2PI, so
    ''' the end angle taken mod 2PI is 0.
    ''' </summary>
    <Fact>
    Public Sub CrvComplement_CopyCoversTheRestOfTheCircle()
        Dim ArcHnd = AddEnt(New Arc(New Point3d(13000, 0, 0), 5, 0, Math.PI / 2))
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.Complement, ArcHnd).Single()
        Assert.Equal(Math.PI / 2, NewArc.StartAngle, 6)
        Assert.Equal(0.0, NewArc.EndAngle Mod (2 * Math.PI), 6)
        AtXY(13000, 0, NewArc.Center)
    End Sub

    ''' <summary>
    ''' With radius 10 and directions 90 and 0, the centre lies 10 north of the start. The arc ends
    ''' at 13110,10, a quarter turn round from 13100,0.
    ''' </summary>
    <Fact>
    Public Sub CrvRadDirDir_CentreOneRadiusAlongDirectionIn()
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.RadDirDir, "13100,0", "10", "90", "0").Single()
        AtXY(13100, 10, NewArc.Center)
        Assert.Equal(10.0, NewArc.Radius, 6)
        AtXY(13100, 0, NewArc.StartPoint)
        AtXY(13110, 10, NewArc.EndPoint)
    End Sub

    ''' <summary>
    ''' A chord of 10 with radius 10 has a half chord of 5, so the centre lies sqrt(100-25) =
    ''' sqrt(75) below the chord midpoint. The arc runs counter-clockwise from 13210,0 to 13200,0.
    ''' </summary>
    <Fact>
    Public Sub CrvRadPntPnt_ChordAndRadiusGiveTheArcSeenFromItsCentre()
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.RadPntPnt, "13200,0", "13210,0", "10").Single()
        AtXY(13205, -Math.Sqrt(75), NewArc.Center)
        Assert.Equal(10.0, NewArc.Radius, 6)
        AtXY(13210, 0, NewArc.StartPoint)
        AtXY(13200, 0, NewArc.EndPoint)
    End Sub

''' <summary>
''' The segment runs north from 13300,0 to 13300,10, and turning right with radius 10 puts the
''' centre 10 east of its end, at 13310,10. A length of 5π over radius 10 is π/2, a quarter circle
''' to 13310,20. Because the arc is stored counter-clockwise, that far end is its start point.
''' </summary>
<Fact>
    Public Sub CrvDirRadLen_RightArcStartsTangentAtTheSegmentEnd()
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.DirRadLen, "13300,0", "13300,10", "Right", "10", (5 * Math.PI).ToString(Globalization.CultureInfo.InvariantCulture)).Single()
        AtXY(13310, 10, NewArc.Center)
        Assert.Equal(10.0, NewArc.Radius, 6)
        AtXY(13310, 20, NewArc.StartPoint)
        AtXY(13300, 10, NewArc.EndPoint)
    End Sub

    ''' <summary>
    ''' 13400,10, 13410,0 and 13400,-10 all lie 10 from 13400,0, which gives that centre and radius.
    ''' </summary>
    <Fact>
    Public Sub CrvQuickFit_PointsOnACircleGiveItsArc()
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.QuickFit, "13400,10", "13410,0", "13400,-10", "").Single()
        AtXY(13400, 0, NewArc.Center)
        Assert.Equal(10.0, NewArc.Radius, 6)
    End Sub

#End Region

End Class
