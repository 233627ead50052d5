Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of the point, surface and parcel dialogs, clicked as a licensed user reaches them; drawing region X 80000..84999.</summary>
Public Class PointAndSurfaceButtonTests

    ' Appends the entity to model space and returns it.
    Private Shared Function AddEnt(Of T As Entity)(ByVal NewEnt As T) As T
        ' The entity is appended to model space and registered with the transaction before commit.
        ' Without AddNewlyCreatedDBObject the transaction would not track the new object.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt
    End Function

    ' A fresh folder of this class in the temp folder with the named files (name, text) written in it.
    Private Shared Function TmpFils(ByVal ParamArray FilArr() As String) As String
        ' Each call gets its own subfolder, named by the first eight hex digits of a new GUID ("N"
        ' format has no dashes). Tests therefore never see one another's files, and all of them
        ' sit under one folder named for this class.
        Dim TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "PointAndSurfaceButtonTests", Guid.NewGuid().ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(TmpDir)
        ' Arguments are read as name/text pairs, stepping by two. With no arguments the folder is
        ' left empty, as the reconstruction test uses it. With an odd count, FilIdx + 1 runs past
        ' the end of the array on the last name.
        For FilIdx As Integer = 0 To FilArr.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(TmpDir, FilArr(FilIdx)), FilArr(FilIdx + 1))
        Next
        ' The trailing separator lets callers append a bare file name, as in TmpFils() &
        ' "recon.stl".
        Return TmpDir & IO.Path.DirectorySeparatorChar
    End Function

#Region "Surfaces"

    <Fact>
    Public Sub SurTinRecon_ExtSelTakesTargetFile()
        ' Only the folder exists; recon.stl itself is never written, because the test checks the
        ' path the dialog accepts, not a file.
        Dim TarFil As String = TmpFils() & "recon.stl"
        Using Dlg As New TorneTix.SurTinRecon
            Dlg.Show()
            Dlg.OutFil.Checked = True
            ' The click runs under Answering with the dialog title and the path to give. The
            ' assertion then requires the text box to hold exactly that path.
            Answering("Specify Target File", TarFil, Sub() Dlg.ExtSel.PerformClick())
            Assert.Equal(TarFil, Dlg.ExtFil.Text)
        End Using
    End Sub

    ' The volume grid with one row as CalVol leaves it (label, unadjusted, adjusted; the area column is hidden at load).
    Private Shared Function VolDlg(ByVal GrdTit As String) As TorneTix.SurVolumes
        Dim Dlg As New TorneTix.SurVolumes
        Dlg.Show()
        ' The Tag carries the title that later outputs are named by. B2VolExl shows up in the
        ' workbook name, B2VolWrd in the page name, and the table's first cell.
        Dlg.ResGrd.Tag = GrdTit
        ' The single row, in column order: label, unadjusted 120.00, adjusted 132.00.
        Dlg.ResGrd.Rows.Add("In Fill:", "120.00", "132.00")
        Return Dlg
    End Function

    ' The newest page the report outputs wrote to the temp folder under the title.
    Private Shared Function TmpPag(ByVal GrdTit As String) As String
        ' Files are matched as "<title> *.htm", sorted by last write time, and the newest is read.
        ' Pages left by earlier runs with the same title therefore do not count. With no match,
        ' Last throws InvalidOperationException.
        Return IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.GetTempPath(), GrdTit & " *.htm").OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last)
    End Function

    <Fact>
    Public Sub SurVolumes_ClpCpyCopiesSelectedCells()
        Using Dlg = VolDlg("B2VolClp")
            Dlg.ResGrd.SelectAll()
            Dlg.ClpCpy.PerformClick()
            ' Cells are joined by tabs. Contains rather than Equal lets the clipboard hold more
            ' than this row.
            Assert.Contains("In Fill:" & vbTab & "120.00" & vbTab & "132.00", Windows.Forms.Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub SurVolumes_ExpExlOpensGridAsWorkbook()
        Using Dlg = VolDlg("B2VolExl")
            Dlg.ExpExl.PerformClick()
        End Using
        ' The workbook is read after the dialog is disposed, so this check depends on the
        ' spreadsheet application still running, not on the form.
        Dim WrkSht = TorneTix.Office.ExcelApplication.Running.ActiveWorkbook.Worksheets(1)
        Assert.Contains("B2VolExl", TorneTix.Office.ExcelApplication.Running.ActiveWorkbook.FullName)
        ' Row 1 holds headers and row 2 the single grid row. Cell (2,3) is therefore the third
        ' grid column, the adjusted 132.00.
        Assert.Equal({"Type", "In Fill:", "132.00"}, {WrkSht.GetCell(1, 1), WrkSht.GetCell(2, 1), WrkSht.GetCell(2, 3)})
    End Sub

    <Fact>
    Public Sub SurVolumes_ExpWrdAndGrdPrtWritePage()
        Using Dlg = VolDlg("B2VolWrd")
            Dlg.ExpWrd.PerformClick()
            ' Matching ">132.00<" requires the value to be a whole element's text, not part of a
            ' longer number.
            Assert.Contains(">132.00<", TmpPag("B2VolWrd"))
            ' Retitling the grid gives the print page its own name, so TmpPag cannot pick up the
            ' Word page instead.
            Dlg.ResGrd.Tag = "B2VolPrt"
            ' Printing goes through the system browser: the page is written, then handed on (or its path echoed).
            RunJob(Sub() Dlg.GrdPrt.PerformClick())
            Assert.Contains(">In Fill:<", TmpPag("B2VolPrt"))
        End Using
    End Sub

    <Fact>
    Public Sub SurVolumes_DrwTblPlacesTableAtPick()
        ' Existing object ids are recorded first, so the table this test adds can be told apart.
        ' Single then fails if there is no new table or more than one.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Using Dlg = VolDlg("B2VolTbl")
            ' "80300,0" is the pick answer, which is why the table's position must come out as
            ' (80300, 0, 0).
            RunJob(Sub() Dlg.DrwTbl.PerformClick(), "80300,0")
        End Using
        Dim NewTbl = Db.StubObjects().OfType(Of Table).Single(Function(t) Not OldIds.Contains(t.ObjectId))
        Assert.True(NewTbl.Position.IsEqualTo(New Point3d(80300, 0, 0)))
        ' The title sits in cell (0,0). With a header row between, the data row is row 2, and
        ' zero-based column 2 is the adjusted 132.00.
        Assert.Equal("B2VolTbl", NewTbl.Cells(0, 0).TextString)
        Assert.Equal("132.00", NewTbl.Cells(2, 2).TextString)
    End Sub

#End Region

#Region "Point dialogs"

    <Fact>
    Public Sub PlcElevLabel_DoExitCloses()
        Using Dlg As New TorneTix.PlcElevLabel
            Dlg.Show()
            ' DoExit only has to hide the form; disposal is still left to the Using block.
            Dlg.DoExit.PerformClick()
            Assert.False(Dlg.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PntAddDialog_NxtNumGivesNextNumber()
        ' With point 2100000000 in the drawing, NxtNum must give 2100000001.
        AddPnts("", New Object() {"2100000000", 80000.0, 0.0, 1.0, "B2"})
        Using Dlg As New TorneTix.PntAddDialog
            Dlg.Show()
            Dlg.NxtNum.PerformClick()
            Assert.Equal("2100000001", Dlg.PntNum.Text)
            ' Mono's ComboBox loops on dispose unless its text is emptied (Process leaves it so).
            Dlg.PntElv.Text = "" : Dlg.PntGrp.Text = ""
        End Using
    End Sub

    <Fact>
    Public Sub PntAddDialog_PntPikFillsCoordinates()
        Dim PikTxt As String()
        Using Dlg As New TorneTix.PntAddDialog
            Dlg.Show()
            Dlg.PntElv.Text = ""
            ' The pick answer is x,y,z: east takes 80010.5, north 20.25 and elevation 3.5, the
            ' last shown to eight places.
            RunJob(Sub() Dlg.PntPik.PerformClick(), "80010.5,20.25,3.5")
            PikTxt = {Dlg.PntNor.Text, Dlg.PntEas.Text, Dlg.PntElv.Text}
            Dlg.PntElv.Text = "" : Dlg.PntGrp.Text = ""
        End Using
        ' North and east boxes are number boxes of four places.
        Assert.Equal({"20.2500", "80010.5000", "3.50000000"}, PikTxt)
    End Sub

    <Fact>
    Public Sub PntAddGrid_PntPikOrdersCorners()
        Using Dlg As New TorneTix.PntAddGrid
            Dlg.Show()
            Dlg.IntHor.Text = "5" : Dlg.IntVer.Text = "5"
            ' The corners are given high-east/low-north first, then low-east/high-north. The
            ' dialog must sort each axis separately: low north 50 and east 80020, high north 80
            ' and east 80100, to two places.
            RunJob(Sub() Dlg.PntPik.PerformClick(), "80100,50", "80020,80")
            Assert.Equal({"50.00", "80020.00", "80.00", "80100.00"}, {Dlg.LowNor.Text, Dlg.LowEas.Text, Dlg.HghNor.Text, Dlg.HghEas.Text})
        End Using
    End Sub

    <Fact>
    Public Sub PntAddRadial_AnglesAndDistancePickedFromHub()
        AddPnts("", New Object() {"B2HUB", 80000.0, 100.0, 5.0, "HUB"})
        Using Dlg As New TorneTix.PntAddRadial
            Dlg.Show()
            ' Worked from hub (80000,100). The begin point lies 10 due east, giving azimuth 90.
            ' The end point lies 10 due north, giving 0. From (80003,104) the offsets are 3 and 4,
            ' so the horizontal distance is 5; the z of 5 plays no part.
            RunJob(Sub() Dlg.HubPik.PerformClick(), "B2HUB")
            RunJob(Sub() Dlg.BegPik.PerformClick(), "80010,100")
            RunJob(Sub() Dlg.EndPik.PerformClick(), "80000,110")
            RunJob(Sub() Dlg.HorPik.PerformClick(), "80003,104,5")
            Assert.Equal({"90.0000", "0.0000", "5.0000"}, {Dlg.BegAzi.Text, Dlg.EndAzi.Text, Dlg.HorDis.Text})
        End Using
    End Sub

    <Fact>
    Public Sub PntConvBlock_PicksTakeBlockAndAttributeTags()
        Dim BlkRef As BlockReference, AtrRef As AttributeReference
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The reference is placed in model space before its attribute is attached. The
            ' attribute has tag NUM and text 7, and every new object is registered with the
            ' transaction.
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, "B2MON").GetObject(OpenMode.ForWrite)
            BlkRef = New BlockReference(New Point3d(80200, 0, 0), BlkRec.ObjectId)
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(BlkRef)
            Trn.AddNewlyCreatedDBObject(BlkRef, True)
            AtrRef = New AttributeReference(Point3d.Origin, "7", "NUM", ObjectId.Null)
            BlkRef.AttributeCollection.AppendAttribute(AtrRef)
            Trn.AddNewlyCreatedDBObject(AtrRef, True)
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.PntConvBlock
            Dlg.Show()
            ' The reference's handle string is the pick answer.
            RunJob(Sub() Dlg.BlkPik.PerformClick(), BlkRef.Handle.ToString())
            ' The pick adds the block to the list's selection ("*" stays selected).
            Assert.Contains("B2MON", Dlg.BlkLst.SelectedItems.Cast(Of String))
            ' The lists are seeded so each attribute pick below has to merge NUM into existing
            ' text.
            Dlg.BlkPnt.Text = "PN,POINT" : Dlg.BlkElv.Text = "ELEV" : Dlg.BlkDes.Text = "DESC"
            RunJob(Sub() Dlg.BlkPar.PerformClick(), AtrRef.Handle.ToString())
            RunJob(Sub() Dlg.BlkEar.PerformClick(), AtrRef.Handle.ToString())
            RunJob(Sub() Dlg.BlkDar.PerformClick(), AtrRef.Handle.ToString())
            ' Tags join their list sorted; a tag the list already holds is not added again.
            Assert.Equal({"NUM,PN,POINT", "ELEV,NUM", "DESC,NUM"}, {Dlg.BlkPnt.Text, Dlg.BlkElv.Text, Dlg.BlkDes.Text})
            RunJob(Sub() Dlg.BlkPar.PerformClick(), AtrRef.Handle.ToString())
            Assert.Equal("NUM,PN,POINT", Dlg.BlkPnt.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PntConvText_DistancePicks()
        Using Dlg As New TorneTix.PntConvText
            Dlg.Show()
            ' "2.345" is shown to two places as 2.35, and "12.5" as 12.50.
            RunJob(Sub() Dlg.DisPik.PerformClick(), "2.345")
            ' The length pick serves only the Lines option.
            Dlg.OthLin.Checked = True
            RunJob(Sub() Dlg.LenPik.PerformClick(), "12.5")
            Assert.Equal({"2.35", "12.50"}, {Dlg.MaxDis.Text, Dlg.LinLen.Text})
        End Using
    End Sub

    <Fact>
    Public Sub PntAddDiff_GrpTmpGroupsSelectedPoints()
        ' The dialog warns (MsgBox) on show when the drawing holds no surface.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(80400, 10, 1), New Point3d(80410, 10, 1), New Point3d(80410, 20, 2)}, "B2DIFF")
        Dim PntIds = AddPnts("", New Object() {"B2TMP1", 80400.0, 0.0, 1.0, "T"})
        Dim GrpTxt As String
        Using Dlg As New TorneTix.PntAddDiff
            Dlg.Show()
            ' The point's handle is the pick answer. The grouping fills the group box with
            ' TempPointGroup and stores the point in that group.
            RunJob(Sub() Dlg.GrpTmp.PerformClick(), PntIds(0).Handle.ToString())
            GrpTxt = Dlg.GrpLst.Text
            Dlg.GrpLst.Text = ""
        End Using
        Assert.Equal("TempPointGroup", GrpTxt)
        ' The group is read inside an open transaction, and each member's Point value is compared
        ' with the point name.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Contains("B2TMP1", TorneTix.Points.GetGroup("TempPointGroup").Select(Function(p) p.Point))
        End Using
    End Sub

    <Fact>
    Public Sub PntInqStakeout_PicksAndFieldOrder()
        AddPnts("B2STK", New Object() {"B2S1", 80500.0, 0.0, 10.0, "OCC"}, New Object() {"B2S2", 80500.0, 100.0, 10.0, "BS"})
        Using Dlg As New TorneTix.PntInqStakeout
            Dlg.Show()
            RunJob(Sub() Dlg.OccPik.PerformClick(), "B2S1")
            RunJob(Sub() Dlg.BakPik.PerformClick(), "B2S2")
            Assert.Equal({"B2S1", "B2S2"}, {Dlg.OccNam.Text, Dlg.BakNam.Text})
            ' OldOrd is the first column before any move. FldGrd(2, 1) is column 2 of row 1, so
            ' the second field is current.
            Dim OldOrd = GrdCol(Dlg.FldGrd, 0)
            Dlg.FldGrd.CurrentCell = Dlg.FldGrd(2, 1)
            ' Up swaps the first two rows and Down restores them. The current row follows the
            ' moved field, so Bottom and then Top both move OldOrd(1).
            Dlg.FldUpp.PerformClick()
            Assert.Equal({OldOrd(1), OldOrd(0)}, GrdCol(Dlg.FldGrd, 0).Take(2).ToArray)
            Dlg.FldDnn.PerformClick()
            Assert.Equal(OldOrd, GrdCol(Dlg.FldGrd, 0))
            Dlg.FldBot.PerformClick()
            Assert.Equal(OldOrd(1), GrdCol(Dlg.FldGrd, 0).Last)
            Dlg.FldTop.PerformClick()
            Assert.Equal(OldOrd(1), GrdCol(Dlg.FldGrd, 0).First)
        End Using
    End Sub

#End Region

#Region "Point files"

    <Fact>
    Public Sub PntFileConvert_PrcAddThenPrcClear()
        Dim TmpDir = TmpFils("cnv.csv", "1,100,200,10,A" & vbLf)
        Using Dlg As New TorneTix.PntFileConvert
            Dlg.Show()
            Answering("Select Data Files", TmpDir & "cnv.csv", Sub() Dlg.PrcAdd.PerformClick())
            Assert.Equal({"cnv.csv"}, GrdCol(Dlg.PrcGrd, 0))
            ' The grid keeps the folder ending in a backslash, so the expected value swaps the
            ' platform separator for "\".
            Assert.Equal(TmpDir.TrimEnd(IO.Path.DirectorySeparatorChar) & "\", GrdCol(Dlg.PrcGrd, 1)(0))
            Dlg.PrcClear.PerformClick()
            Assert.Empty(GrdCol(Dlg.PrcGrd, 0))
        End Using
    End Sub

    <Fact>
    Public Sub PntFileImport_OpenMoveAndNew()
        Dim TmpDir = TmpFils("a.csv", "1,100,200,10,A" & vbLf)
        Using Dlg As New TorneTix.PntFileImport
            Dlg.Show()
            Answering("Select Data Files", TmpDir & "a.csv", Sub() Dlg.TbrOpn.PerformClick())
            Assert.Equal({"a.csv"}, GrdCol(Dlg.PrcGrd, 0))
            Assert.True(Dlg.Accept.Enabled)
            ' Rows b and c are added directly, and CurrentCell (0, 2) makes c.csv current. Up
            ' gives a,c,b; Down, following c, gives a,b,c again; Top gives c,a,b.
            Dlg.PrcGrd.Rows.Add("b.csv", TmpDir) : Dlg.PrcGrd.Rows.Add("c.csv", TmpDir)
            Dlg.PrcGrd.CurrentCell = Dlg.PrcGrd(0, 2)
            Dlg.TbrMup.PerformClick()
            Assert.Equal({"a.csv", "c.csv", "b.csv"}, GrdCol(Dlg.PrcGrd, 0))
            Dlg.TbrMdn.PerformClick()
            Assert.Equal({"a.csv", "b.csv", "c.csv"}, GrdCol(Dlg.PrcGrd, 0))
            Dlg.TbrTop.PerformClick()
            Assert.Equal({"c.csv", "a.csv", "b.csv"}, GrdCol(Dlg.PrcGrd, 0))
            Dlg.TbrNew.PerformClick()
            Assert.Empty(GrdCol(Dlg.PrcGrd, 0))
            ' Emptying the list disables Accept, the reverse of one opened file enabling it.
            Assert.False(Dlg.Accept.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PntFileImport_WinPikSetsWindow()
        Using Dlg As New TorneTix.PntFileImport
            Dlg.Show()
            Dlg.MatApp.Checked = True
            RunJob(Sub() Dlg.WinPik.PerformClick(), "80000.12345,10", "80500,20.5")
            ' Each pick is rounded to four places, so 80000.12345 shows as 80000.1235. The window
            ' comes out as the lower corner (north 10, east 80000.1235) and the upper corner
            ' (north 20.5, east 80500).
            Assert.Equal({"10.0000", "80000.1235", "20.5000", "80500.0000"}, {Dlg.NorMin.Text, Dlg.EasMin.Text, Dlg.NorMax.Text, Dlg.EasMax.Text})
        End Using
    End Sub

    <Fact>
    Public Sub PntFileText_TypSpcAndSave()
        Dim TmpDir = TmpFils("raw.txt", "P1,100,200,5,IRON" & vbCrLf)
        Using Dlg As New TorneTix.PntFileText
            Dlg.Show()
            ' No header lines are skipped, so the single CRLF-ended line is the only record.
            Dlg.PriFil.Text = TmpDir & "raw.txt" : Dlg.HdrIgn.Text = "0"
            Dlg.Open.PerformClick()
            Dlg.PntFld.Text = "1" : Dlg.NorFld.Text = "2" : Dlg.EasFld.Text = "3" : Dlg.ElvFld.Text = "4" : Dlg.DesFld.Text = "5"
            Dlg.Process.PerformClick()
            Answering("Save Coordinate File", TmpDir & "out.csv", Sub() Dlg.Save.PerformClick())
            ' The fields are mapped one-based to columns 1 to 5 of "P1,100,200,5,IRON". Saving
            ' must write the record back unchanged, as point, north, east, elevation, description.
            Assert.Equal({"P1,100,200,5,IRON"}, IO.File.ReadAllLines(TmpDir & "out.csv"))
            ' Space mode works by columns: the field numbers gray out, the begin/width boxes open.
            Dlg.TypSpc.PerformClick()
            Assert.False(Dlg.PntFld.Enabled)
            Assert.True(Dlg.PntBeg.Enabled)
        End Using
    End Sub

#End Region

End Class
