Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>The point, parcel and contour dialogs and commands, run behind their licence checks.</summary>
Public Class PointParcelAndContourDialogTests

    ''' <summary>
    ''' Each call gets a fresh GUID-based name in the temp folder, so a run never reads a file left
    ''' by another test. ExtStr must carry its own dot, e.g. ".csv".
    ''' </summary>
    Private Shared Function TmpFile(ByVal ExtStr As String) As String
        Return Path.Combine(Path.GetTempPath(), "PointDialog_" & Guid.NewGuid().ToString("N") & ExtStr)
    End Function

    ' Posts points (name, east, north, elevation, description) in a new group; returns the group.
    Private Shared Function AddPoints(ByVal ParamArray PntArr() As Object) As String
        ' The group name is "MP" plus the first eight hex digits of a new GUID, upper-cased, e.g.
        ' "MP3F9A0C12". Each test therefore works in its own group, and its counts see only its
        ' own points.
        Dim GrpNam As String = "MP" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
        Dim PntLst As New List(Of SurveyPoint)
        ' Arguments are read in records of five: name, east, north, elevation, description. The
        ' count must be a multiple of five, or the last partial record indexes past the array.
        For Idx As Integer = 0 To PntArr.Length - 1 Step 5
            ' East goes to Easting and north to Northing. The export tests below expect files to
            ' give northing before easting.
            PntLst.Add(New SurveyPoint With {.Point = PntArr(Idx), .Easting = PntArr(Idx + 1), .Northing = PntArr(Idx + 2), .Elevation = PntArr(Idx + 3), .RawDescription = PntArr(Idx + 4)})
        Next
        ' Posting runs through RunJob, the same wrapper the tests use for the dialogs' Accept
        ' clicks.
        RunJob(Sub()
                   Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                       ' The group is created before Points.Add is given its name.
                       Points.GroupAdd(GrpNam)
                       Points.Add(PntLst, False, GrpNam)
                       ' Without Commit the transaction rolls back on dispose, and neither the
                       ' group nor its points would stay.
                       Trn.Commit()
                   End Using
               End Sub)
        Return GrpNam
    End Function

    Private Shared Function GroupPoints(ByVal GrpNam As String) As List(Of SurveyPoint)
        ' Nothing is changed here, so the transaction is disposed without Commit. The list is
        ' returned from inside it.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return Points.GetGroup(GrpNam)
        End Using
    End Function

    Private Shared Function AddPline(ByVal ElvVal As Double, ByVal Closed As Boolean, ByVal ParamArray PntArr() As Point2d) As Polyline
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            Dim NewPln As New Polyline()
            For PntIdx As Integer = 0 To PntArr.Length - 1
                ' Each vertex goes in at its own index with zero bulge and widths, so all segments
                ' are straight.
                NewPln.AddVertexAt(PntIdx, PntArr(PntIdx), 0, 0, 0)
            Next
            ' Elevation is the polyline's single Z. The contour tests read and change it directly
            ' on the returned object after this transaction has closed.
            NewPln.Elevation = ElvVal
            NewPln.Closed = Closed
            MdlSpc.AppendEntity(NewPln)
            ' The new entity is registered with the transaction after AppendEntity, so it is
            ' committed with the model-space change.
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            Return NewPln
        End Using
    End Function

    ' A parcel of a closed square polyline; returns its name.
    Private Shared Function AddParcel(ByVal X As Double, ByVal Y As Double, ByVal Sid As Double) As String
        ' Parcel names use six GUID hex digits, two fewer than group names.
        Dim ParNam As String = "MP" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper
        ' Corners run up, across, then down: (X,Y), (X,Y+Sid), (X+Sid,Y+Sid), (X+Sid,Y). That is a
        ' clockwise square; Sid 50 gives area 2500.
        Dim NewPln As Polyline = AddPline(0, True, New Point2d(X, Y), New Point2d(X, Y + Sid), New Point2d(X + Sid, Y + Sid), New Point2d(X + Sid, Y))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The parcel is created by name, with description "Lot " and the name, before the
            ' polyline's id is attached to it.
            Parcels.AddByName(ParNam, "Lot " & ParNam)
            Parcels.ObjectAdd(ParNam, NewPln.ObjectId)
            Trn.Commit()
        End Using
        Return ParNam
    End Function

    <Fact>
    Public Sub PntFileExport_WritesGroupInRangeToCsv()
        ' Three points are posted; the range 8101-8102 below must leave 8103 out of the file.
        Dim GrpNam As String = AddPoints("8101", 100.0, 200.0, 10.5, "IP", "8102", 110.0, 210.0, 11.0, "CURB", "8103", 120.0, 220.0, 12.0, "TREE")
        Dim OutFil As String = TmpFile(".csv")
        Using Dlg As New PntFileExport
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            Dlg.NumRng.Text = "8101-8102"
            Dlg.OutFil.Text = OutFil
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim LinLst As String() = File.ReadAllLines(OutFil)
        Assert.Equal(2, LinLst.Length)
        ' Fields are point, northing, easting, elevation, description. 8101, posted at east 100
        ' and north 200, comes out "8101,200,100,10.5,IP", with no trailing zeros.
        Assert.Equal("8101,200,100,10.5,IP", LinLst(0))
        ' Only the start of the 8102 line is checked, so its elevation 11 passes with or without
        ' decimals.
        Assert.StartsWith("8102,210,110,11", LinLst(1))
    End Sub

    <Fact>
    Public Sub PntShapeWrite_WritesPointZShapeThatReadsBack()
        Dim GrpNam As String = AddPoints("8201", 500.0, 600.0, 7.25, "MH", "8202", 505.0, 606.0, 8.0, "INV")
        Dim OutFil As String = TmpFile(".shp")
        Using Dlg As New PntShapeWrite
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            ' An empty range exports every point in the group.
            Dlg.NumRng.Text = ""
            ' With UseElv checked the shapes carry Z, which is read back as 8.0 below.
            Dlg.UseElv.Checked = True
            Dlg.OutFil.Text = OutFil
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Assert.Equal(ShapeSupport.ShapeType.Point, ShapeSupport.CheckType(OutFil))
        Using ESR As New ShapeFile
            ESR.Open(OutFil)
            Assert.Equal(2UI, ESR.Count)
            ' Records are zero-based here, as record 0's data holds 8201. Record 1 is therefore
            ' 8202 at 505,606,8.
            Dim PntLoc As Point3d = ESR.ReadPoint(1)
            Assert.Equal(505.0, PntLoc.X, 6) : Assert.Equal(606.0, PntLoc.Y, 6) : Assert.Equal(8.0, PntLoc.Z, 6)
            Dim Dat = ESR.ReadData(0)
            ' DBF text fields come back padded to field width, hence Trim.
            Assert.Equal("8201", Dat("POINT").Trim)
            Assert.Equal("MH", Dat("DESC").Trim)
        End Using
    End Sub

    <Fact>
    Public Sub PntFileCompare_ListsMovedChangedAndUnmatchedPoints()
        Dim OneFil As String = TmpFile(".txt"), TwoFil As String = TmpFile(".txt")
        ' Second file versus first: point 1 shifts 0.005 east, inside the 0.01 tolerance. Point 2
        ' shifts 0.3 east and 0.4 north, and 3 changes description. 4 is only in the first file
        ' and 5 only in the second.
        File.WriteAllLines(OneFil, {"1,100,200,10,IP", "2,110,210,11,CURB", "3,120,220,12,TREE", "4,130,230,13,MH"})
        File.WriteAllLines(TwoFil, {"1,100.005,200,10,IP", "2,110.3,210.4,11,CURB", "3,120,220,12,SHRUB", "5,140,240,14,MH"})
        Using Dlg As New PntFileCompare
            Dlg.Show()
            Dlg.OneFil.Text = OneFil : Dlg.TwoFil.Text = TwoFil : Dlg.TolVal.Text = "0.01"
            ' Accept is clicked without RunJob. The results are read from the grid while the
            ' dialog is still open.
            Dlg.Accept.PerformClick()
            ' Each row becomes "point:status" from columns 0 and 5. Point 1 is within tolerance
            ' and has no row.
            Dim RowLst = Enumerable.Range(0, Dlg.WrkGrd.RowCount).Select(Function(r) CStr(Dlg.WrkGrd.Item(0, r).Value) & ":" & CStr(Dlg.WrkGrd.Item(5, r).Value)).ToList
            Assert.Equal({"2:Moved", "3:Description", "4:Only In First", "5:Only In Second"}, RowLst)
            ' Point 2 moved 0.3 north and 0.4 east: 0.5 in plan.
            Assert.Equal("0.500", Dlg.WrkGrd.Item(4, 0).Value)
            ' Points 1, 2 and 3 are in both files, giving three matched. The four rows listed
            ' above are the differences.
            Assert.Equal("(3) Matched, (4) Differences", Dlg.SumLbl.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PntFileView_ShowsFilePointsWithoutPosting()
        Dim FilNam As String = TmpFile(".txt")
        File.WriteAllLines(FilNam, {"71,1000,2000,50,A", "72,1001,2001,51,B", "73,1002,2002,52,C"})
        ' The object count is taken before the file is viewed, to show that FileShow posts
        ' nothing.
        Dim OldCnt As Integer = Db.StubObjects().Count
        Using Dlg As New PntFileView
            Dlg.Show()
            Dlg.FilNam.Text = FilNam
            Dlg.FileShow()
            Assert.Equal(3, Dlg.WrkGrd.RowCount)
            Assert.Equal("(3) Points", Dlg.CntLbl.Text)
            ' Column 1 holds the file's second field as a Double: 1001 for point 72 in row 1.
            Assert.Equal(1001.0, Dlg.WrkGrd.Item(1, 1).Value)
        End Using
        Assert.Equal(OldCnt, Db.StubObjects().Count)
    End Sub

    <Fact>
    Public Sub PntGroupMgr_NewCopyRenameDeleteGroups()
        Dim GrpNam As String = AddPoints("8301", 10.0, 20.0, 1.0, "A", "8302", 11.0, 21.0, 1.0, "B")
        Using Dlg As New PntGroupMgr
            Dlg.Show()
            Dlg.GrpLst.SelectedItem = GrpNam
            ' Selecting a group fills the name box from the selection and the range from its
            ' points, "8301-8302".
            Assert.Equal(GrpNam, Dlg.GrpNam.Text)
            Assert.Equal("8301-8302", Dlg.GrpRng.Text)
            Dlg.GrpNam.Text = GrpNam & "C"
            ' Copy takes the new name from GrpNam's text, and the copy becomes the selected item.
            Dlg.GrpCpy.PerformClick()
            Assert.Equal(GrpNam & "C", Dlg.GrpLst.SelectedItem)
            Assert.Equal(2, GroupPoints(GrpNam & "C").Count)
            Dlg.GrpDes.Text = "Copied" : Dlg.DesSet.PerformClick()
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                Assert.Equal("Copied", Points.GroupDescGet(GrpNam & "C"))
            End Using
            ' Rename acts on the selected group, still the copy, so the "C" name becomes the "R"
            ' name. The assertions below expect no "C" group afterwards.
            Dlg.GrpNam.Text = GrpNam & "R"
            Dlg.GrpRen.PerformClick()
            ' The original is reselected so that Delete removes it and not the renamed copy.
            Dlg.GrpLst.SelectedItem = GrpNam
            Dlg.GrpDel.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim GrpLst = Points.GroupNames
            Assert.DoesNotContain(GrpNam, GrpLst)
            Assert.DoesNotContain(GrpNam & "C", GrpLst)
            Assert.Contains(GrpNam & "R", GrpLst)
            Assert.Equal(2, Points.GetGroup(GrpNam & "R").Count)
        End Using
        ' The original group's points stay in the drawing.
        Assert.Equal(2, GroupPoints("_All Points").Where(Function(p) p.Point = "8301" OrElse p.Point = "8302").Count)
    End Sub

    <Fact>
    Public Sub PntInqReport_SavesPointsAndExtents()
        Dim GrpNam As String = AddPoints("8401", 300.0, 400.0, 5.0, "A,B", "8402", 310.0, 390.0, 6.0, "C")
        Dim OutFil As String = TmpFile(".csv")
        Using Dlg As New PntInqReport
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            Dlg.RepGen.PerformClick()
            Assert.Equal(2, Dlg.WrkGrd.RowCount)
            Dlg.OutFil.Text = OutFil
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim LinLst As String() = File.ReadAllLines(OutFil)
        Assert.Equal("Point,Northing,Easting,Elevation,Description", LinLst(0))
        Assert.Equal(5, LinLst(1).Split(","c).Length)
        Assert.StartsWith("(2) Points North 390", LinLst(4))
    End Sub

    <Fact>
    Public Sub PntInqTable_DrawsRowPerPointAtPickedCorner()
        Dim GrpNam As String = AddPoints("8501", 10.0, 20.0, 1.0, "IRON PIN", "8502", 11.0, 21.0, 2.0, "NAIL")
        ' Existing ids are recorded, so only entities drawn by the table command are checked.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Using Dlg As New PntInqTable
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            Dlg.TxtHgt.Text = "2" : Dlg.NumDec.Text = "2"
            ' Easting is left out, so the headings are POINT, NORTHING, ELEVATION, DESCRIPTION.
            ' With NumDec 2, northing 20 prints as "20.00".
            Dlg.ColNor.Checked = True : Dlg.ColEas.Checked = False : Dlg.ColElv.Checked = True : Dlg.ColDes.Checked = True
            ' "9000,9000" answers the command's corner prompt.
            RunJob(Sub() Dlg.Accept.PerformClick(), "9000,9000")
        End Using
        Dim NewEnt = Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).ToList
        Dim TxtLst = NewEnt.OfType(Of DBText).ToList
        Assert.Equal({"POINT TABLE", "POINT", "NORTHING", "ELEVATION", "DESCRIPTION", "8501", "20.00", "1.00", "IRON PIN", "8502", "21.00", "2.00", "NAIL"}, TxtLst.Select(Function(t) t.TextString))
        ' Five horizontal lines (top, title, heading, two rows) span the table.
        Assert.Equal(5, NewEnt.OfType(Of Line).Count(Function(l) l.StartPoint.Y = l.EndPoint.Y))
        ' The last text's Y must be 9000 - 16 + 1 = 8985 for a picked corner at Y 9000 and text
        ' height 2.
        Assert.Equal(9000 - 4 * 4 + 1, TxtLst.Last.Position.Y, 6)
    End Sub

    <Fact>
    Public Sub PntEditClusters_ChainsNearPointsAndMergesAtAverage()
        ' 8601 to 8603 are 0.08 apart east, each within 0.1 of its neighbour. 8604 is far from all
        ' three.
        Dim GrpNam As String = AddPoints("8601", 50.0, 50.0, 10.0, "A", "8602", 50.08, 50.0, 12.0, "B", "8603", 50.16, 50.0, 14.0, "C", "8604", 60.0, 60.0, 1.0, "D")
        Using Dlg As New PntEditClusters
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            ' With DelOth checked, the test expects 8602 and 8603 gone from the group after
            ' Accept, leaving 8601 and 8604.
            Dlg.TolVal.Text = "0.1" : Dlg.DelOth.Checked = True
            Dlg.CluFnd.PerformClick()
            ' 8601 and 8603 are 0.16 apart but chained through 8602.
            Assert.Equal(1, Dlg.WrkGrd.RowCount)
            Assert.Equal("8601-8603", Dlg.WrkGrd.Item(0, 0).Value)
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim PntLst = GroupPoints(GrpNam)
        Assert.Equal({"8601", "8604"}, PntLst.Select(Function(p) p.Point))
        ' The merged point lies at the cluster average: easting (50+50.08+50.16)/3 = 50.08,
        ' elevation (10+12+14)/3 = 12.
        Assert.Equal(50.08, PntLst(0).Easting, 6)
        Assert.Equal(12.0, PntLst(0).Elevation, 6)
    End Sub

    <Fact>
    Public Sub PntEditSpread_PutsCoincidentPointsOnCircle()
        ' 8701 and 8702 coincide at 70,70; 8703 stands alone at 80,80.
        Dim GrpNam As String = AddPoints("8701", 70.0, 70.0, 3.0, "A", "8702", 70.0, 70.0, 4.0, "B", "8703", 80.0, 80.0, 5.0, "C")
        Using Dlg As New PntEditSpread
            Dlg.Show()
            Dlg.GrpLst.Text = GrpNam
            ' Points within 0.01 count as coincident and are spread 2 units from their shared
            ' spot.
            Dlg.TolVal.Text = "0.01" : Dlg.SprDis.Text = "2"
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim PntLst = GroupPoints(GrpNam)
        ' 8701 moves 2 north to 72 and 8702 moves 2 south to 68. Both keep easting 70 and their
        ' own elevations, and 8703 does not move.
        Assert.Equal(72.0, PntLst(0).Northing, 6) : Assert.Equal(70.0, PntLst(0).Easting, 6)
        Assert.Equal(68.0, PntLst(1).Northing, 6) : Assert.Equal(4.0, PntLst(1).Elevation, 6)
        Assert.Equal(80.0, PntLst(2).Northing, 6)
    End Sub

    <Fact>
    Public Sub PlcElevEdit_SetsThenChangesSelectedContours()
        Dim OnePln As Polyline = AddPline(100, False, New Point2d(7000, 0), New Point2d(7100, 0))
        Dim TwoPln As Polyline = AddPline(101, False, New Point2d(7000, 10), New Point2d(7100, 10))
        Using Dlg As New PlcElevEdit
            Dlg.Show()
            ' Both handles answer the selection prompt, separated by a space. The empty string
            ' then ends the selection.
            RunJob(Sub() Dlg.SelPol.PerformClick(), OnePln.Handle.ToString() & " " & TwoPln.Handle.ToString(), "")
            ' SetRel shifts each current elevation by the value: 100 becomes 97.5 and 101 becomes
            ' 98.5.
            Dlg.SetRel.Checked = True : Dlg.ElvVal.Text = "-2.5"
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal(97.5, OnePln.Elevation, 6)
        Assert.Equal(98.5, TwoPln.Elevation, 6)
    End Sub

    <Fact>
    Public Sub PlcCmdUtils_SetElevationsInFenceOrderAndListsGroups()
        Dim PlnLst As New List(Of Polyline)
        ' The polylines are made out of X order (8030, 8010, 8020), so creation order differs from
        ' fence order.
        For Each PosX As Double In {8030.0, 8010.0, 8020.0}
            PlnLst.Add(AddPline(0, False, New Point2d(PosX, 5000), New Point2d(PosX, 5100)))
        Next
        ' The answers give start 250, interval 2, then a fence from 8000,5050 to 8040,5050. The
        ' fence crosses X 8010, 8020, 8030 in turn, setting 250, 252, 254. In creation order that
        ' reads 254, 250, 252.
        Dim OutTxt As String = RunJob(Sub() PlcCmdUtils.SetElevations(), "250", "2", "8000,5050", "8040,5050")
        Assert.Contains("(3) Contour Elevations Set", OutTxt)
        Assert.Equal({254.0, 250.0, 252.0}, PlnLst.Select(Function(p) p.Elevation))
        OutTxt = RunJob(Sub() PlcCmdUtils.ContourGroup(), "List")
        ' The group count is matched as any number, since earlier tests can leave more polylines
        ' at 252.
        Assert.Matches("DS> 252\.0*: \(\d+\) Polylines", OutTxt)
    End Sub

    ' ParShapeWrite run with the one parcel checked, written to the shapefile.
    Private Shared Sub ShpRun(ByVal ParNam As String, ByVal OutFil As String)
        Using Dlg As New ParShapeWrite
            Dlg.Show()
            ' ParNon clears every check first, so only ParNam is written even when the drawing
            ' holds parcels from other tests.
            Dlg.ParNon.PerformClick()
            Dlg.ParLst.SetItemChecked(Dlg.ParLst.Items.IndexOf(ParNam), True)
            Dlg.OutFil.Text = OutFil
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
    End Sub

    <Fact>
    Public Sub ParShapeWrite_WritesClockwiseClosedRings()
        Dim ParNam As String = AddParcel(4000, 4000, 50)
        Dim OutFil As String = TmpFile(".shp")
        ShpRun(ParNam, OutFil)
        Assert.Equal(ShapeSupport.ShapeType.Polygon, ShapeSupport.CheckType(OutFil))
        Using ESR As New ShapeFile
            ESR.Open(OutFil)
            Assert.Equal(1UI, ESR.Count)
            ' This is the first ring of the only shape.
            Dim RngPts = ESR.ReadPoints(0)(0)
            Assert.Equal(5, RngPts.Count)
            ' The ring is closed: four corners plus a repeat of the first, so points 0 and 4 are
            ' equal.
            Assert.Equal(RngPts(0), RngPts(4))
            ' Shoelace sum is negative for a clockwise ring.
            Dim SumVal As Double = 0
            For Idx As Integer = 0 To 3 : SumVal += RngPts(Idx).X * RngPts(Idx + 1).Y - RngPts(Idx + 1).X * RngPts(Idx).Y : Next
            ' The shoelace sum is twice the signed area. -5000 = -2 × 2500, so the ring is
            ' clockwise and encloses the 50 × 50 square.
            Assert.Equal(-5000.0, SumVal, 6)
            Dim Dat = ESR.ReadData(0)
            Assert.Equal(ParNam, Dat("NAME").Trim)
            ' AREA is parsed with the invariant culture, since the field is written with a decimal
            ' point.
            Assert.Equal(2500.0, Double.Parse(Dat("AREA"), Globalization.CultureInfo.InvariantCulture), 6)
        End Using
    End Sub

    ' Under a locale with a decimal comma the float fields are still written with a point.
    <Fact>
    Public Sub ParShapeWrite_FloatFieldsKeepPointUnderCommaLocale()
        ' The square sits at X 4200, clear of the 4000 square above.
        Dim ParNam As String = AddParcel(4200, 4000, 50)
        Dim OutFil As String = TmpFile(".shp")
        Dim OldCul = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' German culture formats decimals with a comma. It is restored in Finally, so a
            ' failing write cannot leave later tests under it.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ShpRun(ParNam, OutFil)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = OldCul
        End Try
        Using ESR As New ShapeFile
            ESR.Open(OutFil)
            ' The field is written with four decimals and a point, whatever the thread culture.
            Assert.Equal("2500.0000", ESR.ReadData(0)("AREA").Trim)
        End Using
    End Sub

    <Fact>
    Public Sub ParDetReport_ReportsCoursesAreaAndSaves()
        ' A 40-unit square: area 1600, perimeter 160.
        Dim ParNam As String = AddParcel(6000, 6000, 40)
        Dim OutFil As String = TmpFile(".txt")
        Using Dlg As New ParDetReport
            Dlg.Show()
            Dlg.ParNon.PerformClick()
            Dlg.ParLst.SetItemChecked(Dlg.ParLst.Items.IndexOf(ParNam), True)
            Dlg.OutFil.Text = OutFil
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim RepTxt As String = File.ReadAllText(OutFil)
        Assert.Contains("PARCEL: " & ParNam, RepTxt)
        Assert.Contains("Area: 1600.", RepTxt)
        Assert.Contains("Perimeter: 160.", RepTxt)
        ' Each of the four sides must appear as a course: a bearing from N or S in degrees, ending
        ' E or W, then two spaces and a distance of 40.
        Assert.Equal(4, System.Text.RegularExpressions.Regex.Matches(RepTxt, "[NS] \d+°.*[EW]  40\.").Count)
    End Sub

End Class
