Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>The figure commands of FigCmdUtils, run behind their licence checks with prompt answers.</summary>
Public Class FigureCommandTests

    ' Runs a job with the prompts answered by the lines; returns the ids it added to the drawing.
    Private Shared Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of ObjectId)
        ' The ids present before the job are kept so that only curves the job itself adds are
        ' returned; a figure edited in place keeps its id and is left out.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        ' Each answer becomes one input line, in the order the job asks for them, and the trailing
        ' line feed ends the last one; an empty string gives an empty line, which several jobs
        ' read as "done".
        Console.SetIn(New IO.StringReader(String.Join(vbLf, LinArr) & vbLf))
        JobAct()
        ' Only new, unerased curves count, so a job that erases its input and draws a replacement
        ' returns just the replacement.
        Return Db.StubObjects().Where(Function(o) TypeOf o Is Curve AndAlso Not o.IsErased).Select(Function(o) o.ObjectId).Where(Function(i) Not OldIds.Contains(i)).ToList()
    End Function

    ' A figure in model space: a 2D polyline (bulges optional) or a 3D polyline, named by DSMW_XDATA.
    Private Shared Function AddFig(ByVal Is3d As Boolean, ByVal IsCls As Boolean, ByVal PntArr() As Point3d, Optional ByVal BlgArr() As Double = Nothing, Optional ByVal FigNam As String = "") As String
        ' The entity and its name are committed together; if anything throws first, the
        ' transaction is disposed without Commit and nothing is added.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            Dim NewEnt As Entity
            If Is3d Then
                ' A 3D polyline keeps each point's Z; BlgArr is ignored here because 3D polylines
                ' carry no bulges.
                NewEnt = New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection(PntArr), IsCls)
            Else
                Dim NewPln As New Polyline
                For VtxIdx As Integer = 0 To PntArr.Length - 1
                    ' Each vertex's bulge applies to the segment that starts at it, and widths are
                    ' zero; BlgArr, when given, needs at least as many entries as PntArr.
                    NewPln.AddVertexAt(VtxIdx, New Point2d(PntArr(VtxIdx).X, PntArr(VtxIdx).Y), If(BlgArr Is Nothing, 0, BlgArr(VtxIdx)), 0, 0)
                Next
                ' A 2D polyline has a single elevation, so only the first point's Z is kept and
                ' the other points' Z values are dropped.
                NewPln.Elevation = PntArr(0).Z
                NewPln.Closed = IsCls
                NewEnt = NewPln
            End If
            ' The entity must be appended to model space before it is registered with the
            ' transaction, and both must happen before the extended data is written.
            MdlSpc.AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            ' The name is stored under the key NAME in DSMW_XDATA, and only when one is given, so
            ' unnamed figures carry no such data.
            If FigNam <> "" Then SupExtEntity.SetExtended(NewEnt, New Dictionary(Of String, String) From {{"NAME", FigNam}}, "DSMW_XDATA")
            Trn.Commit()
            ' The handle is returned as a hexadecimal string; Data parses it back with base 16,
            ' and the tests also type it in as a prompt answer.
            Return NewEnt.Handle.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Z defaults to 0, so 2D test points lie at elevation 0.
    ''' </summary>
    Private Shared Function P(ByVal X As Double, ByVal Y As Double, Optional ByVal Z As Double = 0) As Point3d
        Return New Point3d(X, Y, Z)
    End Function

    ' The figure's vertices (with bulges) and closed flag, read back from the drawing.
    Private Shared Function Data(ByVal FigHnd As String, Optional ByRef IsCls As Boolean = False) As List(Of Vertex3d)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The hexadecimal handle text is turned back into a Handle to look up the object the
            ' job worked on.
            Dim FigEnt As Entity = Db.GetObjectId(False, New Handle(Convert.ToInt64(FigHnd, 16)), 0).GetObject(OpenMode.ForRead)
            ' IsCls is ByRef, so callers that pass a variable receive the closed flag; the cast
            ' fails on an entity that is not a Curve.
            IsCls = CType(FigEnt, Curve).Closed
            Return SupExtFigures.GetData(FigEnt)
        End Using
    End Function

    Private Shared Sub AssertPnt(ByVal ExpPnt As Point3d, ByVal ActPnt As Point3d)
        ' Each coordinate is compared after rounding to 6 decimal places, which absorbs
        ' floating-point noise from the jobs' geometry.
        Assert.Equal(ExpPnt.X, ActPnt.X, 6) : Assert.Equal(ExpPnt.Y, ActPnt.Y, 6) : Assert.Equal(ExpPnt.Z, ActPnt.Z, 6)
    End Sub

    ' Runs a job whose surface prompt may open the "Select Surface" list (more than one surface):
    ' the list is answered with the named surface.
    Private Shared Function RunOnSurface(ByVal SurNam As String, ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of ObjectId)
        Dim NewIds As List(Of ObjectId) = Nothing
        ' NewIds is set through the closure, so it stays Nothing unless Answering runs the lambda.
        Answering("Select Surface", SurNam, Sub() NewIds = RunJob(JobAct, LinArr))
        Return NewIds
    End Function

#Region "Jobs"

    <Fact>
    Public Sub Reverse_TurnsTheFigureAndItsArcs()
        ' The first segment, (0,0) to (10,0), has bulge 0.5. After reversal it runs (10,0) to
        ' (0,0) as the second segment, so its bulge must change sign to -0.5, and the new first
        ' segment is straight.
        Dim FigHnd = AddFig(False, False, {P(0, 0), P(10, 0), P(10, 5)}, {0.5, 0, 0})
        RunJob(AddressOf FigCmdUtils.Reverse, FigHnd)
        Dim VtxLst = Data(FigHnd)
        AssertPnt(P(10, 5), VtxLst(0).Point)
        AssertPnt(P(0, 0), VtxLst(2).Point)
        Assert.Equal(0.0, VtxLst(0).Bulge, 9)
        Assert.Equal(-0.5, VtxLst(1).Bulge, 9)
    End Sub

    <Fact>
    Public Sub Close_ClosesAndDropsTheRepeatedStart()
        ' The last point repeats the first, so closing has to drop it: four points become three
        ' vertices with the closed flag set.
        Dim FigHnd = AddFig(True, False, {P(0, 0, 1), P(10, 0, 2), P(10, 10, 3), P(0, 0, 1)})
        RunJob(AddressOf FigCmdUtils.Close, FigHnd)
        Dim IsCls As Boolean
        Dim VtxLst = Data(FigHnd, IsCls)
        Assert.True(IsCls)
        Assert.Equal(3, VtxLst.Count)
    End Sub

    <Fact>
    Public Sub Densify_SplitsLinesAndArcsToTheSpacing()
        ' A 25 long line and a half circle of radius 5 (length 15.7) at spacing 10: three and two parts.
        Dim FigHnd = AddFig(False, False, {P(0, 0, 4), P(25, 0, 4), P(35, 0, 4)}, {0, 1, 0})
        ' The line is cut into 3 parts of 25/3 and the arc into 2 quarter arcs, giving 0, 8.33,
        ' 16.67, 25, (30,-5), 35. The positive bulge runs counterclockwise from 25 to 35, so the
        ' arc passes below the axis, and each quarter arc has bulge tan(90°/4). Elevation 4 is
        ' kept on every vertex.
        RunJob(AddressOf FigCmdUtils.Densify, FigHnd, "10")
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(6, VtxLst.Count)
        AssertPnt(P(25 / 3, 0, 4), VtxLst(1).Point)
        AssertPnt(P(30, -5, 4), VtxLst(4).Point)
        Assert.Equal(Math.Tan(Math.PI / 8), VtxLst(3).Bulge, 9)
    End Sub

    <Fact>
    Public Sub Weed_DropsNearlyStraightVerticesButKeepsGradeBreaks()
        ' (5,0.004) lies 0.004 off the straight line through its neighbours, which is within 0.01,
        ' so it goes. (10,0,0), (15,0,1) and (20,0,0) change grade and stay, so six vertices
        ' become five.
        Dim FigHnd = AddFig(True, False, {P(0, 0), P(5, 0.004), P(10, 0), P(15, 0, 1), P(20, 0, 0), P(20, 10)})
        RunJob(AddressOf FigCmdUtils.Weed, FigHnd, "0.01")
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(5, VtxLst.Count)
        AssertPnt(P(10, 0), VtxLst(1).Point)
        AssertPnt(P(15, 0, 1), VtxLst(2).Point)
    End Sub

    <Fact>
    Public Sub Elevations_RaiseAddsTheDifferenceToEveryVertex()
        Dim FigHnd = AddFig(True, False, {P(0, 0, 1), P(10, 0, 2)})
        ' The answers are the mode, the difference, then the figure, so the Z values 1 and 2
        ' become 3.5 and 4.5.
        RunJob(AddressOf FigCmdUtils.Elevations, "Raise", "2.5", FigHnd)
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(3.5, VtxLst(0).Point.Z, 9)
        Assert.Equal(4.5, VtxLst(1).Point.Z, 9)
    End Sub

    <Fact>
    Public Sub Offsets_DrawsTheFigureToTheRightAndRaised()
        Dim FigHnd = AddFig(True, False, {P(0, 0, 5), P(10, 0, 5)})
        ' The figure runs toward +X, so its right side is -Y: offset 2 gives Y = -2, and a rise of
        ' -0.5 takes Z from 5 to 4.5. The copy is the only new curve.
        Dim NewIds = RunJob(AddressOf FigCmdUtils.Offsets, FigHnd, "2", "-0.5")
        Dim NewHnd = Assert.Single(NewIds).Handle.ToString()
        Dim VtxLst = Data(NewHnd)
        AssertPnt(P(0, -2, 4.5), VtxLst(0).Point)
        AssertPnt(P(10, -2, 4.5), VtxLst(1).Point)
    End Sub

    <Fact>
    Public Sub Scale_ScalesInPlanAboutTheBaseAndKeepsElevations()
        Dim FigHnd = AddFig(True, False, {P(100, 100, 7), P(110, 105, 9)})
        ' About base (100,100) with factor 2, the offset (10,5) becomes (20,10), giving (120,110);
        ' the Z values 7 and 9 are not scaled.
        RunJob(AddressOf FigCmdUtils.Scale, FigHnd, "100,100", "2")
        Dim VtxLst = Data(FigHnd)
        AssertPnt(P(100, 100, 7), VtxLst(0).Point)
        AssertPnt(P(120, 110, 9), VtxLst(1).Point)
    End Sub

    <Fact>
    Public Sub Delete_RemovesThePickedVertexAndStopsAtTheMinimum()
        Dim FigHnd = AddFig(False, False, {P(0, 0), P(5, 5), P(10, 0)}, {0.3, 0, 0})
        ' The pick at 5.2,4.9 is nearest (5,5), which is removed. The pick at 10,0 leaves the
        ' figure unchanged because only two vertices remain, and the empty answer ends the loop.
        RunJob(AddressOf FigCmdUtils.Delete, FigHnd, "5.2,4.9", "10,0", "")
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(2, VtxLst.Count)
        AssertPnt(P(10, 0), VtxLst(1).Point)
        ' The segment that replaces two is straight.
        Assert.Equal(0.0, VtxLst(0).Bulge, 9)
    End Sub

    <Fact>
    Public Sub Insert_AddsAVertexOnTheFigureAtTheInterpolatedElevation()
        Dim FigHnd = AddFig(True, False, {P(0, 0, 0), P(10, 0, 10)})
        ' The pick at 4,1 lands on the line at (4,0), 4 of 10 along, so Z is 0 + 0.4 × 10 = 4. The
        ' pick at 0,0 is on an existing vertex and adds nothing, so the count is 3.
        RunJob(AddressOf FigCmdUtils.Insert, FigHnd, "4,1", "0,0", "")
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(3, VtxLst.Count)
        AssertPnt(P(4, 0, 4), VtxLst(1).Point)
    End Sub

    <Fact>
    Public Sub Connect_JoinsFiguresWhoseEndsMeetAndClosesARing()
        Dim OneHnd = AddFig(False, False, {P(200, 0), P(210, 0), P(210, 10)}, FigNam:="EP")
        Dim TwoHnd = AddFig(False, False, {P(200, 0), P(200, 10.005), P(210, 10)})
        ' Both handles are given in one answer, separated by a space. The starts coincide at
        ' (200,0) and the ends at (210,10), so the joined figure runs
        ' (200,0),(210,0),(210,10),(200,10.005) and closes as a ring of four vertices, with the
        ' second figure erased.
        RunJob(AddressOf FigCmdUtils.Connect, OneHnd & " " & TwoHnd, "0.01")
        Dim IsCls As Boolean
        Dim VtxLst = Data(OneHnd, IsCls)
        Assert.True(IsCls)
        Assert.Equal(4, VtxLst.Count)
        Assert.True(Db.StubObjects().Single(Function(o) o.Handle.ToString() = TwoHnd).IsErased)
    End Sub

    <Fact>
    Public Sub Break_SplitsTheFigureAndBothPiecesKeepTheName()
        Dim FigHnd = AddFig(True, False, {P(300, 0, 0), P(310, 0, 10), P(310, 10, 10)}, FigNam:="CL")
        ' The break point is halfway along the first segment, so its Z is 5. The first piece keeps
        ' the original handle, the second is the only new curve, and both hold the break point.
        Dim NewHnd = Assert.Single(RunJob(AddressOf FigCmdUtils.Break, FigHnd, "305,0")).Handle.ToString()
        Assert.Equal({P(300, 0, 0), P(305, 0, 5)}, Data(FigHnd).Select(Function(v) v.Point).ToArray())
        Assert.Equal({P(305, 0, 5), P(310, 0, 10), P(310, 10, 10)}, Data(NewHnd).Select(Function(v) v.Point).ToArray())
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The name is read inside a transaction because reading extended data needs an open
            ' object.
            Assert.Equal("CL", SupExtFigures.GetName(Db.StubObjects().Single(Function(o) o.Handle.ToString() = NewHnd)))
        End Using
    End Sub

    <Fact>
    Public Sub AreaSlide_MovesTheSideUntilTheAreaFits()
        ' A 10 by 10 square; its top side slid up to hold 150.
        Dim FigHnd = AddFig(False, True, {P(0, 0), P(10, 0), P(10, 10), P(0, 10)})
        ' The top side is 10 wide, so the extra 50 of area moves it up by 5, putting vertices 2
        ' and 3 at Y = 15.
        RunJob(AddressOf FigCmdUtils.AreaSlide, FigHnd, "5,10", "150")
        Dim VtxLst = Data(FigHnd)
        AssertPnt(P(10, 15), VtxLst(2).Point)
        AssertPnt(P(0, 15), VtxLst(3).Point)
    End Sub

    <Fact>
    Public Sub Fillet_RoundsTheCornerWithTangentArc()
        Dim FigHnd = AddFig(False, False, {P(0, 0), P(10, 0), P(10, 10)})
        ' At a right-angle corner, the tangent length is radius × tan(45°) = 3, so the arc runs
        ' from (7,0) to (10,3), and the bulge on vertex 1 describes it.
        RunJob(AddressOf FigCmdUtils.Fillet, FigHnd, "10,0", "3")
        Dim VtxLst = Data(FigHnd)
        Assert.Equal(4, VtxLst.Count)
        AssertPnt(P(7, 0), VtxLst(1).Point)
        AssertPnt(P(10, 3), VtxLst(2).Point)
        ' A left turn of 90 degrees: bulge tan(22.5 degrees).
        Assert.Equal(Math.Tan(Math.PI / 8), VtxLst(1).Bulge, 9)
    End Sub

    <Fact>
    Public Sub RemoveArcs_ThenRestoreArcs_GivesTheBulgesBack()
        ' Straightening and then restoring must give back the exact bulges, including the negative
        ' one, in vertex order.
        Dim FigHnd = AddFig(False, False, {P(0, 0), P(10, 0), P(20, 0)}, {0.25, -0.4, 0})
        RunJob(AddressOf FigCmdUtils.RemoveArcs, FigHnd)
        Assert.All(Data(FigHnd), Sub(v) Assert.Equal(0.0, v.Bulge))
        RunJob(AddressOf FigCmdUtils.RestoreArcs, FigHnd)
        Assert.Equal({0.25, -0.4, 0.0}, Data(FigHnd).Select(Function(v) v.Bulge).ToArray())
    End Sub

    <Fact>
    Public Sub Grade_AndLinear_SetElevationsAlongTheFigure()
        ' Along the plan, the first segment is 50 long (a 30-40-50 triangle) and the second is 50,
        ' so at -2% from 100 the Z values are 100, 99 and 98.
        Dim FigHnd = AddFig(True, False, {P(0, 0, 0), P(30, 40, 0), P(30, 90, 0)})
        RunJob(AddressOf FigCmdUtils.Grade, FigHnd, "100", "-2")
        Assert.Equal({100.0, 99.0, 98.0}, Data(FigHnd).Select(Function(v) Math.Round(v.Point.Z, 9)).ToArray())
        ' Edit first raises the end vertex to 110. Linear then interpolates from 100 to 110
        ' between the picks, and vertex 1, halfway at 50 of 100, gets 105.
        RunJob(AddressOf FigCmdUtils.Edit, FigHnd, "30,90", "30,90,110")
        RunJob(AddressOf FigCmdUtils.Linear, FigHnd, "0,0", "30,90")
        Assert.Equal(105.0, Data(FigHnd)(1).Point.Z, 9)
    End Sub

    <Fact>
    Public Sub SetClkWise_ReversesOnlyCounterClockwiseFigures()
        Dim CcwHnd = AddFig(True, True, {P(0, 0), P(10, 0), P(10, 10)})
        Dim CwHnd = AddFig(True, True, {P(0, 0), P(10, 10), P(10, 0)})
        ' (0,0),(10,0),(10,10) turns left, so it is reversed and now starts at (10,10); the other
        ' figure is already clockwise and keeps (0,0) as its start.
        RunJob(AddressOf FigCmdUtils.SetClkWise, CcwHnd & " " & CwHnd)
        AssertPnt(P(10, 10), Data(CcwHnd)(0).Point)
        AssertPnt(P(0, 0), Data(CwHnd)(0).Point)
    End Sub

    <Fact>
    Public Sub Output_WritesOneLinePerVertex()
        Dim FigHnd = AddFig(True, False, {P(1, 2, 3), P(4, 5, 6)}, FigNam:="TOE")
        Dim FilNam = IO.Path.Combine(IO.Path.GetTempPath(), "FigureOut.csv")
        ' The answers are the figure, then the output file name.
        RunJob(AddressOf FigCmdUtils.Output, FigHnd, FilNam)
        ' Two vertices give three lines, so the third line is the second vertex, numbered 2, with
        ' its coordinates to 4 decimals.
        Dim LinArr = IO.File.ReadAllLines(FilNam)
        Assert.Equal(3, LinArr.Length)
        Assert.Equal("TOE,2,4.0000,5.0000,6.0000,0.000000,", LinArr(2))
    End Sub

    <Fact>
    Public Sub Daylight_AndProject_MeetTheSurface()
        ' Level ground at 10 round 900..1000; a figure at 5 is in cut: a 2:1 slope up meets it 10 out.
        Dim PntLst As New List(Of Point3d)
        ' This builds a 5 by 5 grid at 25 spacing, all at Z 10, to make level ground under the
        ' figure.
        For PntX As Double = 900 To 1000 Step 25
            For PntY As Double = -50 To 50 Step 25
                PntLst.Add(P(PntX, PntY, 10))
            Next
        Next
        Surfaces.QuickMakeTin(PntLst, "FigureGnd")
        ' The figure lies 5 below the ground along +X, so the daylight line on its right side
        ' falls at Y = -10.
        Dim FigHnd = AddFig(True, False, {P(920, 0, 5), P(980, 0, 5)}, FigNam:="DITCH")
        Dim DayHnd = Assert.Single(RunOnSurface("FigureGnd", AddressOf FigCmdUtils.Daylight, FigHnd, "Right", "2")).Handle.ToString()
        Dim DayLst = Data(DayHnd)
        ' The daylight point is rounded first because the surface intersection carries
        ' floating-point noise.
        AssertPnt(P(920, -10, 10), New Point3d(Math.Round(DayLst(0).Point.X, 6), Math.Round(DayLst(0).Point.Y, 6), Math.Round(DayLst(0).Point.Z, 6)))
        ' Project drapes each vertex onto the level surface, so every Z becomes 10.
        RunOnSurface("FigureGnd", AddressOf FigCmdUtils.Project, FigHnd)
        Assert.All(Data(FigHnd), Sub(v) Assert.Equal(10.0, v.Point.Z, 6))
    End Sub

    <Fact>
    Public Sub Traverse_DrawsTheCoursesAsANamedFigure()
        ' 90 gives +X and 45 gives equal +X and +Y, so directions are measured clockwise from +Y.
        ' 10 east gives (1110,0), and 10√2 at 45 gives (1120,10). The empty answer ends the
        ' courses, and LOT 4 names the figure.
        Dim NewHnd = Assert.Single(RunJob(AddressOf FigCmdUtils.Traverse, "1100,0", "90", "10", "45", "14.142135623731", "", "LOT 4")).Handle.ToString()
        Dim VtxLst = Data(NewHnd)
        Assert.Equal(3, VtxLst.Count)
        AssertPnt(P(1110, 0), VtxLst(1).Point)
        Assert.Equal(1120.0, VtxLst(2).Point.X, 6) : Assert.Equal(10.0, VtxLst(2).Point.Y, 6)
    End Sub

    <Fact>
    Public Sub Convert_MakesA3dFigureWithChordsAndTheSameName()
        ' Bulge 1 over a chord of 10 is a half circle of radius 5, bowing toward -Y, with the same
        ' elevation 3 on both ends.
        Dim FigHnd = AddFig(False, False, {P(1200, 0, 3), P(1210, 0, 3)}, {1, 0}, "CURB")
        Dim NewHnd = Assert.Single(RunJob(AddressOf FigCmdUtils.Convert, "3D", FigHnd)).Handle.ToString()
        Dim VtxLst = Data(NewHnd)
        ' A half circle at 5 degrees a chord: 36 chords, 37 vertices, the middle one 5 below.
        Assert.Equal(37, VtxLst.Count)
        ' Vertex 18 is the middle of 37. X and Y are rounded before comparing, and Z is compared
        ' as it is.
        AssertPnt(P(1205, -5, 3), New Point3d(Math.Round(VtxLst(18).Point.X, 9), Math.Round(VtxLst(18).Point.Y, 9), VtxLst(18).Point.Z))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("CURB", SupExtFigures.GetName(Db.StubObjects().Single(Function(o) o.Handle.ToString() = NewHnd)))
            Assert.True(Db.StubObjects().Single(Function(o) o.Handle.ToString() = FigHnd).IsErased)
        End Using
    End Sub

    <Fact>
    Public Sub SelectBy_AndTagEdit_WorkOnTheFigureTags()
        Dim FigHnd = AddFig(False, False, {P(1300, 0), P(1310, 0)}, FigNam:="FENCE")
        ' The answers are the figure, the tag, its value, and an empty line to stop.
        RunJob(AddressOf FigCmdUtils.TagEdit, FigHnd, "desc", "chain link", "")
        ' The stand-in keeps no implied selection: the count echoed tells what was selected.
        Dim OldOut = Console.Out, OutStr As New IO.StringWriter
        ' The output is restored in Finally so that a failing job does not leave later tests
        ' writing into this buffer.
        Console.SetOut(OutStr)
        Try
            ' The pattern is in upper case while the stored value is in lower case, yet one figure
            ' is expected to be selected.
            RunJob(AddressOf FigCmdUtils.SelectBy, "Description", "CHAIN*")
        Finally
            Console.SetOut(OldOut)
        End Try
        Assert.Contains("DS> 1 Figure(s) Selected.", OutStr.ToString())
    End Sub

    <Fact>
    Public Sub Commit_ThenSnap_PutsVerticesOnThePoints()
        Dim FigHnd = AddFig(True, False, {P(1400, 0, 1), P(1410, 0, 2)}, FigNam:="BOC")
        ' Committing adds one survey point per vertex, each with the figure's name as its raw
        ' description.
        RunJob(AddressOf FigCmdUtils.Commit, FigHnd)
        Dim SvyLst = Points.GetAll().Where(Function(p) p.RawDescription = "BOC").ToList()
        Assert.Equal(2, SvyLst.Count)
        ' (1400.05,0.05) is about 0.07 from the point at (1400,0,1), within 0.1, so it takes that
        ' point, including Z 1. (1405,5) is near no point and is unchanged.
        Dim NxtHnd = AddFig(True, False, {P(1400.05, 0.05, 0), P(1405, 5, 0)})
        RunJob(AddressOf FigCmdUtils.Snap, NxtHnd, "0.1")
        AssertPnt(P(1400, 0, 1), Data(NxtHnd)(0).Point)
        AssertPnt(P(1405, 5, 0), Data(NxtHnd)(1).Point)
    End Sub

    ' A 3D figure down 1 m over 10 m, then up 0.5 m over 20 m, labelled with everything and coloured
    ' from 5 % red, below green (the choices kept); DeleteLabels takes the labels off again.
    <Fact>
    Public Sub Labels_DrawnAtTheRegenAsChosen_AndDeleteLabelsTakesThemOff()
        ' The overrule object and the switch, as AppStartup sets them at load.
        If AppSupport.AppOvrObj Is Nothing Then AppSupport.AppOvrObj = New RegenOverrule
        ' Labels are drawn only when overruling is switched on.
        Teigha.Runtime.Overrule.Overruling = True
        ' The first segment's grade is (9 - 10) / 10 = -10%, coloured red because its size is 5 or
        ' more; the second's is 0.5 / 20 = 2.5%, coloured green.
        Dim FigHnd As String = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(900, 0, 10), New Point3d(910, 0, 9), New Point3d(910, 20, 9.5)}), False))
        ' One ending on its start, not flagged closed: four sides labelled, none of zero length.
        Dim CloHnd As String = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(1510, 10, 10), New Point3d(1610, 10, 12), New Point3d(1610, 20, 13), New Point3d(1510, 20, 11), New Point3d(1510, 10, 10)}), False))
        ' The dialog is modal, so it is filled from the Idle event, which runs while the dialog's
        ' message loop waits; ToArray copies the open forms so that clicking Accept can close one
        ' mid-loop.
        Dim IdlHnd As EventHandler = Sub(s, e)
                                         For Each LabDlg In Windows.Forms.Application.OpenForms.OfType(Of FigLabelOpt).ToArray()
                                             For Each ChkBox In {LabDlg.LabPl3, LabDlg.DrwCol, LabDlg.DrwSeg, LabDlg.SegArr, LabDlg.SegGrd, LabDlg.SegDis, LabDlg.DrwVtx, LabDlg.VtxTic, LabDlg.VtxSta, LabDlg.VtxElv}
                                                 ChkBox.Checked = True
                                             Next
                                             ' Each row is a grade threshold and a red, green and
                                             ' blue colour.
                                             LabDlg.WrkGrd.Rows.Add("0", 0, 255, 0) : LabDlg.WrkGrd.Rows.Add("5", 255, 0, 0)
                                             LabDlg.Accept.PerformClick()
                                         Next
                                     End Sub
        AddHandler Windows.Forms.Application.Idle, IdlHnd
        Try
            RunJob(AddressOf FigCmdUtils.Labels)
        Finally
            ' The handler is removed in Finally so that later tests' dialogs are not filled in and
            ' accepted.
            RemoveHandler Windows.Forms.Application.Idle, IdlHnd
        End Try
        ' The dialog's choices are saved to the registry and read back here.
        Assert.True(SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabPl3", False))
        Assert.True(SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "SegDis", False))
        ' The entries for this figure are picked out by their prefix.
        Dim DrwLst = Bricscad.EditorInput.Editor.StubRegenDrawn.Where(Function(d) d.StartsWith("Polyline3d " & FigHnd & ": ")).ToList
        Assert.Contains("Polyline3d " & FigHnd & ": line 900,0,10 - 910,0,9 colour 255,0,0", DrwLst)
        Assert.Contains("Polyline3d " & FigHnd & ": line 910,0,9 - 910,20,9.5 colour 0,255,0", DrwLst)
        For Each TxtStr In {"-10.00%", "2.50%", "10.00", "20.00", "0+00.00", "0+10.00", "0+30.00", "10.000", "9.000", "9.500"}
            Assert.Contains(DrwLst, Function(d) d.Contains(": text """ & TxtStr & """ at "))
        Next
        ' The vertex labels keep the figure's colour, not the last segment's.
        Assert.DoesNotContain(DrwLst, Function(d) d.Contains("""0+10.00""") AndAlso d.Contains(" colour "))
        ' Two segments, three ticks, two arrows of three strokes.
        Assert.Equal(11, DrwLst.Where(Function(d) d.Contains(": line ")).Count)
        ' The sides' grades are 2/100, 1/10, -2/100 and -1/10, giving four grade texts, and no
        ' text is drawn for the closing point's zero-length span.
        Dim CloLst = Bricscad.EditorInput.Editor.StubRegenDrawn.Where(Function(d) d.StartsWith("Polyline3d " & CloHnd & ": text ")).ToList
        Assert.Equal(4, CloLst.Where(Function(d) d.Contains("%"" at ")).Count)
        Assert.DoesNotContain(CloLst, Function(d) d.Contains(": text ""0.00"))
        RunJob(AddressOf FigCmdUtils.DeleteLabels)
        ' The stored value must be False even though the default here is True, so DeleteLabels
        ' wrote it.
        Assert.False(SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabPl3", True))
        Assert.DoesNotContain(Bricscad.EditorInput.Editor.StubRegenDrawn, Function(d) d.StartsWith("Polyline3d " & FigHnd & ": "))
    End Sub

#End Region

End Class
