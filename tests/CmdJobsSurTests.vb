Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Surface tag commands (AppCommand.PrjToGen), ComSupport's prompts and the DS_* drawing commands, run as a licensed user reaches them.</summary>
Public Class CmdJobsSurTests

    ' The line behind a handle, read in its own transaction: start and end point.
    Private Shared Function LinEnds(ByVal LinHnd As String) As Point3d()
        ' Each read opens a transaction of its own; Point3d is a structure, so the returned array
        ' keeps its coordinates after the transaction is disposed without a commit.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim WrkLin As Line = TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).GetObject(OpenMode.ForRead)
            Return {WrkLin.StartPoint, WrkLin.EndPoint}
        End Using
    End Function

    ' The XData an entity holds under an application name, or Nothing.
    Private Shared Function TagOf(ByVal EntHnd As String, ByVal AppNam As String) As TypedValue()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim WrkEnt As Entity = TorneTix.SupExtObjectId.ObjMix2Oid(EntHnd).GetObject(OpenMode.ForRead)
            ' GetXDataForApplication gives Nothing when the entity holds no XData under that name,
            ' so callers see a removed tag as Nothing rather than as an empty array.
            Dim RslBuf = WrkEnt.GetXDataForApplication(AppNam)
            Return If(RslBuf Is Nothing, Nothing, RslBuf.AsArray())
        End Using
    End Function

    ' Runs a job answering the "Select Surface" list (shown when the drawing holds several) with the surface.
    Private Shared Function RunOnSurface(ByVal SurNam As String, ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As String
        Dim OutTxt As String = Nothing
        ' The lambda writes the job's output to the captured local, so it is still there once
        ' Answering returns.
        Answering("Select Surface", SurNam, Sub() OutTxt = RunJob(JobAct, LinArr))
        Return OutTxt
    End Function

    <Fact>
    Public Sub SurTagBnd_AssignInteriorStoresSubTypeTwo()
        Dim LinHnd = AddEnt(New Line(New Point3d(9600, 0, 0), New Point3d(9610, 0, 0)))
        ' The answers are read in order: the action, the boundary kind, the line's handle as the
        ' selection, then eXit to leave the command.
        RunJob(Sub() TorneTix.SurCmdUtils.TagFigures("BND"), "Assign", "Interior", LinHnd, "eXit")
        Dim TagArr = TagOf(LinHnd, "DSMW_BOUNDTAG")
        Assert.NotNull(TagArr)
        ' The first XData value is the application name, so the subtype is the second; Interior is
        ' expected to store 2.
        Assert.Equal(2, CInt(TagArr(1).Value))
    End Sub

    <Fact>
    Public Sub SurTagBrk_AssignThenRemoveLeavesNoTag()
        Dim LinHnd = AddEnt(New Line(New Point3d(9620, 0, 0), New Point3d(9630, 0, 0)))
        RunJob(Sub() TorneTix.SurCmdUtils.TagFigures("BRK"), "Assign", "Hard", LinHnd, "eXit")
        ' A Hard break line stores 1 in the same place.
        Assert.Equal(1, CInt(TagOf(LinHnd, "DSMW_BREAKTAG")(1).Value))
        RunJob(Sub() TorneTix.SurCmdUtils.TagFigures("BRK"), "Remove", LinHnd, "eXit")
        ' After Remove the whole application entry is gone, not just its value.
        Assert.Null(TagOf(LinHnd, "DSMW_BREAKTAG"))
    End Sub

    <Fact>
    Public Sub ComGetSlope_RatioIsHorizontalToVertical()
        ' The starting 10 only shows, by the assertion, that GetSlope overwrote the value.
        Dim SlpVal As Double = 10
        ' GetSlope reads its reply from the console here, so the answer is queued on Console.In
        ' before the call.
        Console.SetIn(New IO.StringReader("2:1" & vbLf))
        Assert.True(TorneTix.ComSupport.GetSlope(TorneTix.SupExtEditor.ActEdt(), "Slope", SlpVal))
        ' 2:1 is two horizontal to one vertical, a rise of 1/2, which gives 50.
        Assert.Equal(50.0, SlpVal, 6)
    End Sub

    <Fact>
    Public Sub SurPointEdit_AbsoluteSetsTinPointsInsideTheOutline()
        ' Four corners at 100 around a centre at 101; only the centre (42050,50) lies inside the
        ' 20 by 20 outline below.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(42000, 0, 100), New Point3d(42100, 0, 100), New Point3d(42100, 100, 100), New Point3d(42000, 100, 100), New Point3d(42050, 50, 101)}, "CJSPE")
        Dim OutPln As Polyline = ClosedPln(New Point2d(42040, 40), New Point2d(42060, 40), New Point2d(42060, 60), New Point2d(42040, 60))
        Dim PlnHnd = AddEnt(OutPln)
        ' Boundary picks the points inside the outline; Absolute then sets each one's elevation to
        ' 120.
        RunOnSurface("CJSPE", AddressOf TorneTix.SurCmdUtils.PointEdit, "Boundary", PlnHnd, "Absolute", "120")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim SurTin As New TorneTix.TinSurface
            ' The surface is reloaded under its key, so the check reads what the edit stored.
            Assert.True(SurTin.LoadTin(TorneTix.Surfaces.KeyName("CJSPE")))
            Assert.Equal(120.0, SurTin.Points.Single(Function(p) p.X = 42050).Z, 6)
            ' The corners keep 100, so points outside the outline are left as they were.
            Assert.All(SurTin.Points.Where(Function(p) p.X <> 42050), Sub(p) Assert.Equal(100.0, p.Z, 6))
        End Using
    End Sub

    <Fact>
    Public Sub ComDrawDataSet_ClosedRingBecomesClosedPolylineOnItsTableLayer()
        ' _ALLPTS_ holds every vertex, _ALLPRJ_ names each feature table with its code and shape
        ' type, and each feature row points into _ALLPTS_ through _CRDBEG_ and _CRDEND_.
        Dim DatSet As New Data.DataSet
        Dim PtsTbl = DatSet.Tables.Add("_ALLPTS_")
        For Each ColNam In {"X", "Y", "Z"} : PtsTbl.Columns.Add(ColNam, GetType(Double)) : Next
        ' The first point is repeated as the fifth, making a closed 10 by 10 ring.
        For Each XyArr In {({9820.0, 0.0}), ({9830.0, 0.0}), ({9830.0, 10.0}), ({9820.0, 10.0}), ({9820.0, 0.0})}
            PtsTbl.Rows.Add(XyArr(0), XyArr(1), 0.0)
        Next
        Dim PrjTbl = DatSet.Tables.Add("_ALLPRJ_")
        For Each ColNam In {"TblNam", "EpsCod", "ShpTyp"} : PrjTbl.Columns.Add(ColNam) : Next
        PrjTbl.Rows.Add("CJSPLY", "0", "Polygon")
        Dim PlyTbl = DatSet.Tables.Add("CJSPLY")
        For Each ColNam In {"NAME", "_CRDBEG_", "_CRDEND_"} : PlyTbl.Columns.Add(ColNam) : Next
        PlyTbl.Rows.Add("LOT9", "1", "5")
        RunJob(Sub() TorneTix.ComSupport.DrawDataSet(DatSet, New List(Of String), True, False))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim NewPln = Db.StubObjects().OfType(Of Polyline).Single(Function(p) Not p.IsErased AndAlso p.Layer = "CJSPLY")
            Assert.True(NewPln.Closed)
            ' The repeated closing point is not kept as a vertex once the polyline is closed: four
            ' vertices, area 10 x 10 = 100.
            Assert.Equal(4, NewPln.NumberOfVertices)
            Assert.Equal(100.0, NewPln.Area, 6)
            ' The row's NAME value is carried into the polyline's XData.
            Assert.Contains("LOT9", TorneTix.SupExtEntity.GetExtended(NewPln, "DSMW_XDATA").Values)
        End Using
    End Sub

    ' A null attribute of a line row is left out of its XData, as for points; the line is still drawn.
    <Fact>
    Public Sub ComDrawDataSet_NullAttributeOfALineIsSkipped()
        Dim DatSet As New Data.DataSet
        Dim PtsTbl = DatSet.Tables.Add("_ALLPTS_")
        For Each ColNam In {"X", "Y", "Z"} : PtsTbl.Columns.Add(ColNam, GetType(Double)) : Next
        PtsTbl.Rows.Add(9840.0, 0.0, 0.0) : PtsTbl.Rows.Add(9850.0, 0.0, 0.0)
        Dim PrjTbl = DatSet.Tables.Add("_ALLPRJ_")
        For Each ColNam In {"TblNam", "EpsCod", "ShpTyp"} : PrjTbl.Columns.Add(ColNam) : Next
        PrjTbl.Rows.Add("CJSNUL", "0", "Polyline")
        Dim PlyTbl = DatSet.Tables.Add("CJSNUL")
        For Each ColNam In {"NAME", "OWNER", "_CRDBEG_", "_CRDEND_"} : PlyTbl.Columns.Add(ColNam) : Next
        ' OWNER is DBNull, the case this test is about.
        PlyTbl.Rows.Add("DITCH", DBNull.Value, "0", "1")
        RunJob(Sub() TorneTix.ComSupport.DrawDataSet(DatSet, New List(Of String), True, False))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim NewPln = Db.StubObjects().OfType(Of Polyline).Single(Function(p) Not p.IsErased AndAlso p.Layer = "CJSNUL")
            Dim XdtDic = TorneTix.SupExtEntity.GetExtended(NewPln, "DSMW_XDATA")
            Assert.Equal("DITCH", XdtDic("NAME"))
            ' The key is absent altogether, not stored as an empty string.
            Assert.False(XdtDic.ContainsKey("OWNER"))
        End Using
    End Sub

    <Fact>
    Public Sub GenRotateDwg_TurnsUnlockedModelSpaceFromSourceToTargetAboutTheBase()
        ' Only the test's layer stays open: every other layer is locked for the run, so the rest of
        ' the drawing is skipped and the job's message box (closed here) reports it.
        Dim LinEnt As New Line(New Point3d(9700, 0, 0), New Point3d(9710, 0, 0))
        ' Only the layers this test locks are recorded, so the Finally unlocks exactly those and
        ' leaves any layer that was already locked as it was.
        Dim LckIds As New List(Of ObjectId)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.LayerAdd(Db, "CJSROT", 1)
            LinEnt.Layer = "CJSROT"
            For Each LayId As ObjectId In CType(Db.LayerTableId.GetObject(OpenMode.ForRead), LayerTable)
                Dim LayRec As LayerTableRecord = LayId.GetObject(OpenMode.ForWrite)
                ' In a single-line If both statements after Then run only when the condition
                ' holds.
                If LayRec.Name <> "CJSROT" AndAlso Not LayRec.IsLocked Then LayRec.IsLocked = True : LckIds.Add(LayId)
            Next
            Trn.Commit()
        End Using
        Dim LinHnd = AddEnt(LinEnt)
        Dim BoxSee As Boolean = False
        Dim OutTxt As String
        ' A Windows.Forms.Timer ticks on the message loop, so it fires only while the job pumps
        ' messages, as it does while its message box is open.
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        For Each OpnFrm In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Text = "MapWorks" AndAlso f.Visible).ToArray()
                                            BoxSee = True : OpnFrm.Close()
                                        Next
                                    End Sub
            AnsTmr.Start()
            Try
                ' North (90 degrees) to azimuth 90 (0 degrees): a quarter turn clockwise.
                OutTxt = RunJob(AddressOf TorneTix.GenCmdUtils.RotateDwg, "North", "Azimuth", "90", "9700,0")
            Finally
                ' Unlocking sits in Finally, so a failing job still hands later tests their layers
                ' unlocked.
                Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                    For Each LayId In LckIds
                        CType(LayId.GetObject(OpenMode.ForWrite), LayerTableRecord).IsLocked = False
                    Next
                    Trn.Commit()
                End Using
            End Try
        End Using
        Dim EndArr = LinEnds(LinHnd)
        ' Turning the end (9710,0) a quarter turn clockwise about (9700,0) moves its offset (10,0)
        ' to (0,-10), giving (9700,-10); the start is the base and stays.
        Assert.Equal(9700.0, EndArr(1).X, 6) : Assert.Equal(-10.0, EndArr(1).Y, 6)
        ' The rotation is reported as -90 degrees, clockwise being negative.
        Assert.Contains("DD:[-90.000000]", OutTxt)
        Assert.True(BoxSee)
    End Sub

    <Fact>
    Public Sub GenScaleUnits_FeetToInchesScalesByTwelve()
        Dim LinHnd = AddEnt(New Line(New Point3d(9750, 0, 0), New Point3d(9751, 1, 0)))
        ' The factor is 12: the vector (1,1) from the base (9750,0) becomes (12,12), so the end
        ' goes to (9762,12) and the start, on the base, stays.
        RunJob(AddressOf TorneTix.GenCmdUtils.ScaleUnits, "2", "1", LinHnd, "9750,0")
        Dim EndArr = LinEnds(LinHnd)
        Assert.Equal(9750.0, EndArr(0).X, 6)
        Assert.Equal(9762.0, EndArr(1).X, 6) : Assert.Equal(12.0, EndArr(1).Y, 6)
    End Sub

    <Fact>
    Public Sub GenTransform_HelmertByPointsShiftsTheSelection()
        Dim LinHnd = AddEnt(New Line(New Point3d(9780, 0, 0), New Point3d(9790, 5, 0)))
        ' Source points (0,0), (10,0), (0,10) map to (100,200), (110,200), (100,210) with the same
        ' spacing and directions, so the fit is a plain shift of (100,200) with scale 1 and no
        ' turn.
        RunJob(AddressOf TorneTix.GenCmdUtils.Transform, "Helmert", "Points",
               "0,0", "10,0", "0,10", "100,200", "110,200", "100,210", LinHnd, "", "No")
        Dim EndArr = LinEnds(LinHnd)
        ' (9780,0) plus (100,200) is (9880,200), and (9790,5) becomes (9890,205).
        Assert.Equal(9880.0, EndArr(0).X, 6) : Assert.Equal(200.0, EndArr(0).Y, 6)
        Assert.Equal(9890.0, EndArr(1).X, 6) : Assert.Equal(205.0, EndArr(1).Y, 6)
    End Sub

End Class
