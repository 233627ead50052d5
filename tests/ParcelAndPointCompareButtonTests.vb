Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of the parcel manager, parcel report and point compare/difference dialogs, clicked as a licensed user reaches them; drawing region X 105000..109999.</summary>
Public Class ParcelAndPointCompareButtonTests

#Region "Helpers"

    ''' <summary>
    ''' Appends the entity to model space in its own committed transaction and hands back the same
    ''' object, so callers can later read its ObjectId, Handle or IsErased from the database.
    ''' </summary>
    Private Shared Function AddEnt(Of T As Entity)(ByVal NewEnt As T) As T
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            ' Registers the new entity with the transaction so the commit keeps it in the drawing.
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt
    End Function

    ' A closed rectangle polyline from (X, Y) of width W and height H.
    Private Shared Function AddBox(ByVal OrgX As Double, ByVal OrgY As Double, ByVal BoxWid As Double, ByVal BoxHgt As Double) As Polyline
        ' Corners run (X,Y), (X,Y+H), (X+W,Y+H), (X+W,Y), and Closed adds the edge back to the
        ' origin. Area is W*H and perimeter 2*(W+H). For example, a 30 by 10 box gives the 300 and
        ' 80 the report tests look for.
        Dim NewPln As New Polyline With {.Closed = True}
        NewPln.AddVertexAt(0, New Point2d(OrgX, OrgY), 0, 0, 0)
        NewPln.AddVertexAt(1, New Point2d(OrgX, OrgY + BoxHgt), 0, 0, 0)
        NewPln.AddVertexAt(2, New Point2d(OrgX + BoxWid, OrgY + BoxHgt), 0, 0, 0)
        NewPln.AddVertexAt(3, New Point2d(OrgX + BoxWid, OrgY), 0, 0, 0)
        Return AddEnt(NewPln)
    End Function

    ' A new parcel of a fresh name holding the objects; returns its name.
    Private Shared Function NewPar(ByVal ParamArray ObjIds() As ObjectId) As String
        ' "B5" plus six upper-case hex digits of a new GUID, so repeated runs do not meet parcels
        ' left in the drawing by earlier ones.
        Dim ParNam As String = "B5" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Created with the description "B5LOT", which the taken-name test reads back. Called
            ' with no ids, this leaves an empty parcel, as the empty-selection test needs.
            TorneTix.Parcels.AddByName(ParNam, "B5LOT")
            For Each ObjId In ObjIds
                TorneTix.Parcels.ObjectAdd(ParNam, ObjId)
            Next
            Trn.Commit()
        End Using
        Return ParNam
    End Function

    ' Runs the parcel job inside a transaction.
    Private Shared Function InTrn(Of T)(ByVal JobFun As Func(Of T)) As T
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The result is stored in the function's own return variable before the commit and
            ' returned once the Using block has closed the transaction.
            InTrn = JobFun()
            Trn.Commit()
        End Using
    End Function

    ' The live entities of type T the job added (prompts answered by the lines).
    Private Shared Function Added(Of T As Entity)(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of T)
        ' Snapshot of the ids before the job. The result is only what is new and still live
        ' afterwards, so entities the job creates and erases again are not counted, and a job that
        ' adds nothing yields an empty list.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(JobAct, LinArr)
        Return Db.StubObjects().OfType(Of T).Where(Function(e) Not OldIds.Contains(e.ObjectId) AndAlso Not e.IsErased).ToList()
    End Function

    ' Runs the job answering each visible form that fits, by a timer.
    Private Shared Sub Answer(ByVal FrmFit As Func(Of Windows.Forms.Form, Boolean), ByVal FrmAns As Action(Of Windows.Forms.Form), ByVal JobAct As Action)
        ' A Windows Forms timer ticks through the UI message loop, so it can answer a modal window
        ' while JobAct is blocked showing it. Disposing it after JobAct returns stops the
        ' answering.
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            ' The matching forms are copied to an array before acting, because answering can close
            ' forms and change OpenForms mid-enumeration. Each tick answers every visible match.
            AddHandler AnsTmr.Tick, Sub(s, e) Array.ForEach(Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Visible AndAlso FrmFit(f)).ToArray(), FrmAns)
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

    ' Runs the job typing the text into the input window of that title and pressing OK.
    Private Shared Sub Typing(ByVal DlgTtl As String, ByVal InpTxt As String, ByVal JobAct As Action)
        ' Only direct child controls are counted, and the form fits only with exactly one TextBox.
        ' The answer goes through the form's AcceptButton, as the OK key would.
        Answer(Function(f) f.Text = DlgTtl AndAlso f.Controls.OfType(Of Windows.Forms.TextBox).Count = 1,
               Sub(f)
                   f.Controls.OfType(Of Windows.Forms.TextBox).Single().Text = InpTxt
                   f.AcceptButton.PerformClick()
               End Sub, JobAct)
    End Sub

    ' Runs the job answering the message box of that title with the button of that text.
    Private Shared Sub Replying(ByVal DlgTtl As String, ByVal BtnTxt As String, ByVal JobAct As Action)
        ' Ampersands are stripped because mnemonic captions such as "&Yes" show without them. The
        ' first matching button is clicked.
        Answer(Function(f) f.Text = DlgTtl AndAlso f.Controls.OfType(Of Windows.Forms.Button).Any(Function(b) b.Text.Replace("&", "") = BtnTxt),
               Sub(f) f.Controls.OfType(Of Windows.Forms.Button).First(Function(b) b.Text.Replace("&", "") = BtnTxt).PerformClick(), JobAct)
    End Sub

    ' Makes the parcel's row current and the only one selected.
    Private Shared Function PikPar(ByVal Dlg As TorneTix.ParManager, ByVal ParNam As String) As Integer
        ' Single throws unless exactly one row carries the name in its first cell. The row index
        ' is the function's result.
        PikPar = Dlg.ParGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = ParNam).Index
        ' Setting CurrentCell can itself change the selection, so the clear-and-select is done
        ' again after it to leave this row as the only one selected.
        Dlg.ParGrd.ClearSelection()
        Dlg.ParGrd.Rows(PikPar).Selected = True
        Dlg.ParGrd.CurrentCell = Dlg.ParGrd(0, PikPar)
        Dlg.ParGrd.ClearSelection()
        Dlg.ParGrd.Rows(PikPar).Selected = True
    End Function

    ' A straight alignment from OrgX eastwards on Y 0, starting at station 0; returns its id.
    Private Shared Function AddAlign(ByVal AliNam As String, ByVal OrgX As Double, ByVal AliLen As Double) As ObjectId
        ' Two vertices at (OrgX,0) and (OrgX+AliLen,0). A point's station is thus its X less OrgX,
        ' and a length of 100 shows as the range 0.00 > 100.00.
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(OrgX, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(OrgX + AliLen, 0, 0), 0)}
        Return TorneTix.Alignments.CreateFromPoly(VtxLst, AliNam, 0).HorOid
    End Function

    ' A fresh file path in this class's temp folder.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ParcelAndPointCompareButtonTests")
        ' CreateDirectory does nothing if the folder already exists.
        IO.Directory.CreateDirectory(TmpDir)
        TmpFil = IO.Path.Combine(TmpDir, FilNam)
        ' Any earlier file is removed, so what a test later reads was written by this run.
        If IO.File.Exists(TmpFil) Then IO.File.Delete(TmpFil)
    End Function

    ' The report page the dialog's browser holds.
    Private Shared Function RepDoc(ByVal WebWin As Windows.Forms.WebBrowser) As String
        ' GetDocument is non-public and shared, so it is reached by reflection and invoked with
        ' Nothing as target and the browser as its one argument.
        Return GetType(TorneTix.SupExtWebReport).GetMethod("GetDocument", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {WebWin})
    End Function

#End Region

#Region "Parcel manager"

    <Fact>
    Public Sub ParManager_ParCreThenParRenNameTheParcel()
        ' Only the name is made here; the dialog's create button makes the parcel.
        Dim ParNam As String = "B5" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            Typing("Create Parcel", ParNam, Sub() Dlg.ParCre.PerformClick())
            ' The new row is the one selected, its description cell current.
            Assert.Equal(ParNam, CStr(Dlg.ParGrd.SelectedRows.Cast(Of Windows.Forms.DataGridViewRow).Single().Cells(0).Value))
            Assert.Equal(2, Dlg.ParGrd.CurrentCell.ColumnIndex)
            ' The rename acts on the row the create step left selected.
            Typing("Rename Parcel", ParNam & "R", Sub() Dlg.ParRen.PerformClick())
            Assert.Contains(ParNam & "R", GrdCol(Dlg.ParGrd, 0))
        End Using
        ' The drawing's parcel list is checked as well as the grid, so the rename must reach the
        ' database.
        Dim ParLst = InTrn(Function() TorneTix.Parcels.List())
        Assert.Contains(ParNam & "R", ParLst)
        Assert.DoesNotContain(ParNam, ParLst)
        InTrn(Function() TorneTix.Parcels.Delete(ParNam & "R"))
    End Sub

    <Fact>
    Public Sub ParManager_ParCreRefusesTakenName()
        Dim ParNam = NewPar(AddBox(105000, 50, 10, 10).ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            Dim RowCnt = Dlg.ParGrd.RowCount
            ' Two answerers are nested around the click: the input box gets the taken name, then
            ' the message box titled like the manager is answered OK. An unchanged row count and
            ' the original description show the parcel was neither duplicated nor overwritten.
            Typing("Create Parcel", ParNam, Sub() Replying(Dlg.Text, "OK", Sub() Dlg.ParCre.PerformClick()))
            Assert.Equal(RowCnt, Dlg.ParGrd.RowCount)
        End Using
        Assert.Equal("B5LOT", InTrn(Function() TorneTix.Parcels.GetData(ParNam)).DesVal)
    End Sub

    <Fact>
    Public Sub ParManager_ParDelYesErasesParcelAndItsObjects()
        Dim BoxPln = AddBox(105000, 100, 10, 10)
        Dim ParNam = NewPar(BoxPln.ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            PikPar(Dlg, ParNam)
            ' The confirmation box carries the manager's own title and is answered Yes.
            Replying(Dlg.Text, "Yes", Sub() Dlg.ParDel.PerformClick())
            Assert.DoesNotContain(ParNam, GrdCol(Dlg.ParGrd, 0))
        End Using
        Assert.DoesNotContain(ParNam, InTrn(Function() TorneTix.Parcels.List()))
        ' The box object held since AddEnt reports the erasure, showing the parcel's members went
        ' with it.
        Assert.True(BoxPln.IsErased)
    End Sub

    <Fact>
    Public Sub ParManager_ObjAddThenObjRemPickedLine()
        Dim NewLin = AddEnt(New Line(New Point3d(105000, 200, 0), New Point3d(105010, 200, 0)))
        Dim ParNam = NewPar(AddBox(105000, 210, 10, 10).ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            Dim RowIdx = PikPar(Dlg, ParNam)
            ' The prompt is answered with the line's handle. Column 1 counts the parcel's objects,
            ' going from 1 (the box) to 2.
            RunJob(Sub() Dlg.ObjAdd.PerformClick(), NewLin.Handle.ToString())
            Assert.Equal(2, CInt(Dlg.ParGrd(1, RowIdx).Value))
            ' ObjectList reports member types, so the line shows as "Line".
            Assert.Contains("Line", InTrn(Function() TorneTix.Parcels.ObjectList(ParNam)))
            RunJob(Sub() Dlg.ObjRem.PerformClick(), NewLin.Handle.ToString())
            Assert.Equal(1, CInt(Dlg.ParGrd(1, RowIdx).Value))
            Assert.DoesNotContain("Line", InTrn(Function() TorneTix.Parcels.ObjectList(ParNam)))
        End Using
    End Sub

    <Fact>
    Public Sub ParManager_ParAudTellsMissingPointerAndFewSegments()
        Dim NewLin = AddEnt(New Line(New Point3d(105000, 300, 0), New Point3d(105010, 300, 0)))
        Dim ParNam = NewPar(NewLin.ObjectId)
        ' TwoPar holds two polylines, the case the audit flags, while ParNam holds a single line
        ' and no pointer.
        Dim TwoPar = NewPar(AddBox(105000, 310, 10, 10).ObjectId, AddBox(105020, 310, 10, 10).ObjectId)
        Dim OutTxt As String
        Try
            Using Dlg As New TorneTix.ParManager
                Dlg.Show()
                Dim OneIdx = PikPar(Dlg, ParNam)
                ' PikPar leaves only TwoPar selected, so ParNam's row is selected again afterwards
                ' and the audit runs over both.
                PikPar(Dlg, TwoPar)
                Dlg.ParGrd.Rows(OneIdx).Selected = True
                OutTxt = RunJob(Sub() Dlg.ParAud.PerformClick())
            End Using
        Finally
            ' Runs even when the audit throws.
            InTrn(Function() TorneTix.Parcels.Delete(ParNam))
        End Try
        Assert.Contains(ParNam & " has 0 lot pointers in the group!", OutTxt)
        Assert.Contains(ParNam & " has 1 only segments which could indicate a problem!", OutTxt)
        Assert.Contains(TwoPar & " has 2 polylines, only one allowed!", OutTxt)
    End Sub

    <Fact>
    Public Sub ParManager_ParShoZoomsToTheParcel()
        ' A 20 by 10 box at (105000,400) has its centre at (105010,405), the view centre asserted
        ' below.
        Dim ParNam = NewPar(AddBox(105000, 400, 20, 10).ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            PikPar(Dlg, ParNam)
            ' The "Press ENTER" prompt is answered with an empty line, after which the manager
            ' must be visible again.
            Assert.Contains("Press ENTER", RunJob(Sub() Dlg.ParSho.PerformClick(), ""))
            Assert.True(Dlg.Visible)
        End Using
        Dim CurViw = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
        Assert.Equal(105010.0, CurViw.CenterPoint.X, 6) : Assert.Equal(405.0, CurViw.CenterPoint.Y, 6)
        ' The asserted width of 22 exceeds the box's 20, leaving room around the parcel.
        Assert.Equal(22.0, CurViw.Width, 6)
    End Sub

    <Fact>
    Public Sub ParManager_PtrAddPlacesLotPointerAlongPick()
        Dim ParNam = NewPar(AddBox(105000, 500, 10, 10).ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            Dim RowIdx = PikPar(Dlg, ParNam)
            ' Picks run from (105000,500) straight up to (105000,510). The block is placed at the
            ' first pick, and the upward direction gives the rotation of π/2. The count then rises
            ' from 1 to 2.
            Dim NewRef = Added(Of BlockReference)(Sub() Dlg.PtrAdd.PerformClick(), "105000,500", "105000,510").Single()
            Assert.Equal(2, CInt(Dlg.ParGrd(1, RowIdx).Value))
            Assert.Equal("LOTPOINT", NewRef.Name)
            Assert.Equal("DEFPOINTS", NewRef.Layer)
            Assert.True(NewRef.Position.IsEqualTo(New Point3d(105000, 500, 0)))
            Assert.Equal(Math.PI / 2, NewRef.Rotation, 6)
            ' A parcel holds one pointer: a second click only warns.
            Assert.Empty(Added(Of BlockReference)(Sub() Replying(Dlg.Text, "OK", Sub() Dlg.PtrAdd.PerformClick()), "105000,500", "105000,510"))
            Assert.Equal(2, CInt(Dlg.ParGrd(1, RowIdx).Value))
        End Using
        Assert.Contains("LOTPOINT", InTrn(Function() TorneTix.Parcels.ObjectList(ParNam)))
    End Sub

    <Fact>
    Public Sub ParManager_PropertiesAddSortDeleteCopyAndSave()
        Dim ParNam = NewPar(AddBox(105000, 600, 10, 10).ObjectId)
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            PikPar(Dlg, ParNam)
            ' Each add appends a row, so rows 0, 1 and 2 are filled in the order added.
            Dlg.PrpAdd.PerformClick()
            Dlg.PrpGrd(0, 0).Value = "ZONE" : Dlg.PrpGrd(1, 0).Value = "R1"
            Dlg.PrpAdd.PerformClick()
            Dlg.PrpGrd(0, 1).Value = "OWNER" : Dlg.PrpGrd(1, 1).Value = "CITY"
            Dlg.PrpAdd.PerformClick()
            Dlg.PrpGrd(0, 2).Value = "AREA" : Dlg.PrpGrd(1, 2).Value = "5"
            Assert.Equal({"ZONE", "OWNER", "AREA"}, GrdCol(Dlg.PrpGrd, 0))
            ' Sorting orders the rows by the name column: AREA, OWNER, ZONE.
            Dlg.PrpSrt.PerformClick()
            Assert.Equal({"AREA", "OWNER", "ZONE"}, GrdCol(Dlg.PrpGrd, 0))
            ' Selects OWNER, now at index 1 after the sort, for deletion.
            Dlg.PrpGrd.ClearSelection() : Dlg.PrpGrd.CurrentCell = Dlg.PrpGrd(0, 1) : Dlg.PrpGrd(0, 1).Selected = True
            Dlg.PrpDel.PerformClick()
            Assert.Equal({"AREA", "ZONE"}, GrdCol(Dlg.PrpGrd, 0))
            ' The copy is tab-separated, name then value.
            Dlg.PrpCpy.PerformClick()
            Assert.Contains("ZONE" & vbTab & "R1", Windows.Forms.Clipboard.GetText())
            ' Saved data is read back after the dialog is gone, in the grid's sorted order and
            ' without the deleted OWNER.
            Dlg.PrpSav.PerformClick()
        End Using
        Dim ExtDic = InTrn(Function() TorneTix.Parcels.GetExtended(ParNam))
        Assert.Equal({"AREA=5", "ZONE=R1"}, ExtDic.Select(Function(k) k.Key & "=" & k.Value).ToArray)
    End Sub

    ' With a second parcel ctrl-picked, the properties still shown for the first are not saved onto it.
    <Fact>
    Public Sub ParManager_PrpSavWithTwoParcelsPickedLeavesTheSecondAlone()
        Dim FstPar = NewPar(AddBox(105000, 1000, 10, 10).ObjectId)
        Dim SecPar = NewPar(AddBox(105020, 1000, 10, 10).ObjectId)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Parcels.SetExtended(FstPar, New Dictionary(Of String, String) From {{"ZONE", "R1"}})
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            ' Picking the first parcel loads its saved ZONE into the property grid.
            Dim FstIdx = PikPar(Dlg, FstPar)
            Assert.Equal({"ZONE"}, GrdCol(Dlg.PrpGrd, 0))
            Dim SecIdx = Dlg.ParGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = SecPar).Index
            ' The second row becomes selected and current, and the first is selected again, so two
            ' rows are selected while the grid still shows the first parcel's properties.
            Dlg.ParGrd.Rows(SecIdx).Selected = True
            Dlg.ParGrd.CurrentCell = Dlg.ParGrd(0, SecIdx)
            Dlg.ParGrd.Rows(FstIdx).Selected = True
            ' The message box raised by saving is answered OK. Afterwards the second parcel must
            ' still have no extended data.
            Replying(Dlg.Text, "OK", Sub() Dlg.PrpSav.PerformClick())
        End Using
        Assert.Empty(InTrn(Function() TorneTix.Parcels.GetExtended(SecPar)))
    End Sub

    <Fact>
    Public Sub ParManager_SelAllThenSelEmpPicksEmptyParcels()
        Dim FulPar = NewPar(AddBox(105000, 700, 10, 10).ObjectId)
        ' No ids, so this parcel has no objects.
        Dim EmpPar = NewPar()
        Try
            Using Dlg As New TorneTix.ParManager
                Dlg.Show()
                Dlg.SelAll.PerformClick()
                Assert.Equal(Dlg.ParGrd.RowCount, Dlg.ParGrd.SelectedRows.Count)
                Dlg.SelEmp.PerformClick()
                Dim SelNam = Dlg.ParGrd.SelectedRows.Cast(Of Windows.Forms.DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToList
                Assert.Contains(EmpPar, SelNam)
                Assert.DoesNotContain(FulPar, SelNam)
            End Using
        Finally
            ' Only the empty parcel is removed, even when an assertion fails.
            InTrn(Function() TorneTix.Parcels.Delete(EmpPar))
        End Try
    End Sub

#End Region

#Region "Parcel report"

    ' The report dialog with only the parcel selected, Area and Perimeter fields on.
    Private Shared Function SumDlg(ByVal ParNam As String) As TorneTix.ParSumReport
        ' Field rows hold the field name in cell 0 and its on flag in cell 1. The caller owns the
        ' dialog and disposes it.
        Dim Dlg As New TorneTix.ParSumReport
        Dlg.Show()
        For Each FldRow As Windows.Forms.DataGridViewRow In Dlg.FldGrd.Rows
            If {"ParTotAre:", "ParTotPer:"}.Contains(CStr(FldRow.Cells(0).Value)) Then FldRow.Cells(1).Value = True
        Next
        Dlg.ParLst.ClearSelected()
        Dlg.ParLst.SelectedItem = ParNam
        Return Dlg
    End Function

    ' Where the report's header shows the two columns: True when Perimeter comes before Area.
    Private Shared Function PerFst(ByVal Dlg As TorneTix.ParSumReport) As Boolean
        Dim HtmStr = RepDoc(Dlg.WebWin)
        ' If a label is absent, its IndexOf is -1 and it counts as coming first.
        Return HtmStr.IndexOf("&nbsp;Perimeter&nbsp;") < HtmStr.IndexOf("&nbsp;Area&nbsp;")
    End Function

    <Fact>
    Public Sub ParSumReport_ParAllAndFieldMovesRegenerateReport()
        Dim ParNam = NewPar(AddBox(105000, 800, 30, 10).ObjectId)
        Using Dlg = SumDlg(ParNam)
            ' Selects every listed parcel; the selection is then narrowed back to the one parcel.
            Dlg.ParAll.PerformClick()
            Assert.Equal(Dlg.ParLst.Items.Count, Dlg.ParLst.SelectedItems.Count)
            Dlg.ParLst.ClearSelected() : Dlg.ParLst.SelectedItem = ParNam
            Dim PerIdx = GrdCol(Dlg.FldGrd, 0).ToList.IndexOf("ParTotPer:")
            Dlg.FldGrd.CurrentCell = Dlg.FldGrd(0, PerIdx)
            ' Moving a field regenerates the report with no ParGen click, as PerFst reads the page
            ' straight after.
            Dlg.FldTop.PerformClick()
            Assert.Equal("ParTotPer:", GrdCol(Dlg.FldGrd, 0)(0))
            Assert.True(PerFst(Dlg))
            Assert.Contains(ParNam, RepDoc(Dlg.WebWin))
            Dlg.FldBot.PerformClick()
            Assert.Equal("ParTotPer:", GrdCol(Dlg.FldGrd, 0).Last)
            Assert.False(PerFst(Dlg))
            ' From the bottom, one step up puts the field second to last, and one step down
            ' returns it to last.
            Dlg.FldUpp.PerformClick()
            Assert.Equal("ParTotPer:", GrdCol(Dlg.FldGrd, 0).Reverse.Skip(1).First)
            Dlg.FldDnn.PerformClick()
            Assert.Equal("ParTotPer:", GrdCol(Dlg.FldGrd, 0).Last)
            ' Area then Perimeter again, as the header shows.
            Dlg.FldGrd.CurrentCell = Dlg.FldGrd(0, GrdCol(Dlg.FldGrd, 0).ToList.IndexOf("ParTotAre:"))
            ' Moving Area to the top puts it ahead of Perimeter, wherever Perimeter sits.
            Dlg.FldTop.PerformClick()
            Assert.False(PerFst(Dlg))
        End Using
    End Sub

    <Fact>
    Public Sub ParSumReport_TbrExpAndTbrTblOutputReportTable()
        Dim ParNam = NewPar(AddBox(105000, 900, 30, 10).ObjectId)
        Dim CsvFil = TmpFil("parsum.csv")
        Using Dlg = SumDlg(ParNam)
            ' The report is generated before the export and the table are taken from it.
            Dlg.ParGen.PerformClick()
            ' The CSV path is supplied to the window titled "Save Report".
            Answering("Save Report", CsvFil, Sub() Dlg.TbrExp.PerformClick())
            ' The table's insertion point is picked at (105000,850), and its first column holds
            ' the parcel names.
            Dim NewTbl = Added(Of Table)(Sub() Dlg.TbrTbl.PerformClick(), "105000,850").Single()
            Assert.True(NewTbl.Position.IsEqualTo(New Point3d(105000, 850, 0)))
            Assert.Contains(Enumerable.Range(0, NewTbl.Rows.Count).Select(Function(r) NewTbl.Cells(r, 0).TextString), Function(t) t = ParNam)
        End Using
        Dim ParLin = IO.File.ReadAllLines(CsvFil).Single(Function(l) l.Contains(ParNam))
        ' The 30 by 10 box gives area 300 and perimeter 80.
        Assert.Contains("300", ParLin) : Assert.Contains("80", ParLin)
    End Sub

    <Fact>
    Public Sub ParSumReport_PercentGivesShareOfSelectedArea()
        Dim BigPar = NewPar(AddBox(105100, 800, 30, 10).ObjectId)
        Dim SmlPar = NewPar(AddBox(105200, 800, 10, 10).ObjectId)
        Using Dlg = SumDlg(BigPar)
            ' Adds the small parcel to the big one already selected by SumDlg.
            Dlg.ParLst.SetSelected(Dlg.ParLst.Items.IndexOf(SmlPar), True)
            Dlg.FldGrd(1, GrdCol(Dlg.FldGrd, 0).ToList.IndexOf("ParPerAre:")).Value = True
            Dlg.ParGen.PerformClick()
            ' Splitting on "<tr" yields one chunk per table row, so each parcel's figures are read
            ' from its own row.
            Dim RowLst = RepDoc(Dlg.WebWin).Split({"<tr"}, StringSplitOptions.None)
            ' Areas are 300 and 100, so the shares of the selected 400 are 75% and 25%.
            Assert.Contains("&nbsp;75.", RowLst.Single(Function(r) r.Contains(BigPar)))
            Assert.Contains("&nbsp;25.", RowLst.Single(Function(r) r.Contains(SmlPar)))
        End Using
    End Sub

#End Region

#Region "Point compare and difference"

    <Fact>
    Public Sub PntInqCompare_AliPikTurnsColumnsToStationOffset()
        Dim AliOid = AddAlign("B5CMPALI", 106000, 100)
        ' The two points are 0.3 apart in X and 0.4 apart in Y, 0.5 in all, inside the 1.0 entered
        ' in FndRad.
        AddPnts("B5CMP", New Object() {"B5C1", 106010.0, 5.0, 10.0, "A"}, New Object() {"B5C2", 106010.3, 5.4, 10.5, "B"})
        Using Dlg As New TorneTix.PntInqCompare
            Dlg.Show()
            Dlg.FndRad.Text = "1.0" : Dlg.FndLik.Text = ""
            Dlg.GrpLst.Text = "B5CMP"
            Assert.Equal("Northing", Dlg.WrkGrd.Columns(1).HeaderText)
            ' Picking the alignment by handle echoes its name and station range.
            Assert.Contains("DS> Alignment: B5CMPALI (0.00 > 100.00)", RunJob(Sub() Dlg.AliPik.PerformClick(), AliOid.Handle.ToString()))
            Assert.Equal("B5CMPALI", Dlg.AliLst.Text)
            Assert.Equal({"Station", "Offset", "StaDiff", "OfsDiff"}, {1, 2, 5, 6}.Select(Function(c) Dlg.WrkGrd.Columns(c).HeaderText).ToArray)
            ' Stations are X less 106000, so 10.000 and 10.300, and the station difference is
            ' 0.300.
            Assert.Equal({"10.000", "10.300", "0.300"}, {Dlg.WrkGrd(1, 0).Value, Dlg.WrkGrd(1, 1).Value, Dlg.WrkGrd(5, 1).Value})
            ' The offset difference is compared by magnitude, so its sign does not matter.
            Assert.Equal(0.4, Math.Abs(CDbl(Dlg.WrkGrd(6, 1).Value)), 6)
            ' Picking a line keeps the alignment that the next report rests on.
            RunJob(Sub() Dlg.AliPik.PerformClick(), AddEnt(New Line(New Point3d(106000, 30, 0), New Point3d(106050, 30, 0))).Handle.ToString())
            Dlg.GenRep.PerformClick()
            Assert.Equal("10.300", Dlg.WrkGrd(1, 1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub PntInqCompare_GrpTmpComparesPickedPoints()
        ' B5T3 lies 100 units from the others and is expected to be left out of the comparison.
        Dim PntIds = AddPnts("", New Object() {"B5T1", 106200.0, 0.0, 1.0, "T"}, New Object() {"B5T2", 106200.5, 0.0, 2.0, "T"}, New Object() {"B5T3", 106300.0, 0.0, 2.0, "T"})
        Using Dlg As New TorneTix.PntInqCompare
            Dlg.Show()
            Dlg.FndRad.Text = "1.0" : Dlg.FndLik.Text = ""
            ' All three handles are given as one space-separated answer to the selection prompt.
            RunJob(Sub() Dlg.GrpTmp.PerformClick(), String.Join(" ", PntIds.Select(Function(i) i.Handle.ToString())))
            Assert.Equal("TempPointGroup", Dlg.GrpLst.Text)
            Assert.Equal({"B5T1", "B5T2"}, GrdCol(Dlg.WrkGrd, 0))
            ' B5T1 and B5T2 are 0.5 apart in X and differ by 1.0 in elevation, the two values
            ' asserted.
            Assert.Equal({"0.500", "1.000"}, {CStr(Dlg.WrkGrd(9, 1).Value), CStr(Dlg.WrkGrd(7, 1).Value)})
        End Using
    End Sub

    <Fact>
    Public Sub PntAddDiff_AliPikShowsStationAndTbrExpWritesDifferences()
        Dim AliOid = AddAlign("B5DIFALI", 107000, 100)
        ' The TIN runs from elevation 100 along Y -50 to 110 along Y 50, so it stands at 105 at
        ' the point's spot, (107050,0).
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(107000, -50, 100), New Point3d(107100, -50, 100), New Point3d(107100, 50, 110), New Point3d(107000, 50, 110)}, "B5DIFSUR")
        AddPnts("B5DIF", New Object() {"B5D1", 107050.0, 0.0, 103.0, "SHOT"})
        Dim PntFil = TmpFil("diff.csv")
        Using Dlg As New TorneTix.PntAddDiff
            Dlg.Show()
            Assert.Contains("DS> Alignment: B5DIFALI (0.00 > 100.00)", RunJob(Sub() Dlg.AliPik.PerformClick(), AliOid.Handle.ToString()))
            Assert.Equal("B5DIFALI", Dlg.AliLst.Text)
            Assert.True(Dlg.ColSta.Visible) : Assert.True(Dlg.ColOfs.Visible)
            ' The calculation then gives each point its station and offset on the picked alignment.
            Dlg.SurNam.Text = "B5DIFSUR" : Dlg.GrpLst.Text = "B5DIF" : Dlg.OptSmp.Checked = True
            Dlg.CalGrd.PerformClick()
            ' Station 50 is 107050 less 107000, and offset is 0 on the line. The difference of 2.0
            ' matches the surface's 105 less the point's 103. Values are rounded to six places
            ' before comparing.
            Assert.Equal({50.0, 0.0, 2.0}, {"ColSta", "ColOfs", "ColDif"}.Select(Function(c) Math.Round(CDbl(Dlg.WrkGrd.Item(c, 0).Value), 6)).ToArray)
            Answering("Save Coordinate File", PntFil, Sub() Dlg.TbrExp.PerformClick())
            Dlg.GrpFld.Text = "" : Dlg.DesFld.Text = ""
        End Using
        ' The export holds one line for the one point, carrying the 2 difference and the SHOT
        ' description.
        Assert.Equal({"B5D1,0,107050,2,SHOT"}, IO.File.ReadAllLines(PntFil))
    End Sub

#End Region

End Class
