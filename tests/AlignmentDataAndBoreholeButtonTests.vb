Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of the alignment, slope line, DMS, map settings, extended data, borehole, export and figure report dialogs, clicked as a licensed user reaches them (drawing region X 70000..74999).</summary>
Public Class AlignmentDataAndBoreholeButtonTests

    ' A straight alignment from OrgX eastwards on Y 0, starting at station 0; returns its id.
    Private Shared Function AddAlign(AliNam As String, OrgX As Double, AliLen As Double) As ObjectId
        ' The two vertices have bulge 0, so the alignment is one straight segment from OrgX to
        ' OrgX + AliLen and its end station equals AliLen: the tests that pass 80 then expect
        ' "0.00 > 80.00" in the pick message and "80.00" in the grid.
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(OrgX, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(OrgX + AliLen, 0, 0), 0)}
        Return TorneTix.Alignments.CreateFromPoly(VtxLst, AliNam, 0).HorOid
    End Function

    ' The live entities of type T the action added.
    Private Shared Function Added(Of T As Entity)(JobAct As Action) As List(Of T)
        ' The ids are taken before the action runs, so only objects the action created pass the
        ' filter; erased ones are dropped as well, which keeps an entity the job makes and then
        ' erases from being counted. Callers that use Single() rely on this to assert that exactly
        ' one such entity was added.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        JobAct()
        Return Db.StubObjects().OfType(Of T).Where(Function(e) Not OldIds.Contains(e.ObjectId) AndAlso Not e.IsErased).ToList()
    End Function

    Private Shared Function Click(BtnObj As Object, ParamArray LinArr() As String) As String
        ' PerformClick is late bound on Object, so any control with that method can be passed; the
        ' lines in LinArr are the answers for the prompts the click raises, and the text that
        ' comes back is what tests search for messages such as "Report Saved As: ".
        Return RunJob(Sub() BtnObj.PerformClick(), LinArr)
    End Function

    ' A polyline through the x,y pairs; returns its handle text.
    Private Shared Function AddPln(IsClo As Boolean, ParamArray XyArr() As Double) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim NewPln As New Polyline With {.Closed = IsClo}
            ' XyIdx steps by 2, so vertex XyIdx \ 2 takes the pair at XyIdx and XyIdx + 1. For
            ' example, (70000, 20, 70050, 20) gives vertex 0 at (70000, 20) and vertex 1 at
            ' (70050, 20). The values must come in whole pairs, because a trailing odd value makes
            ' XyIdx + 1 fall outside the array.
            For XyIdx As Integer = 0 To XyArr.Length - 1 Step 2
                NewPln.AddVertexAt(XyIdx \ 2, New Point2d(XyArr(XyIdx), XyArr(XyIdx + 1)), 0, 0, 0)
            Next
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewPln)
            ' The new polyline is made known to the transaction before Commit, so the entity stays
            ' in model space after the Using block ends.
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            Return NewPln.Handle.ToString()
        End Using
    End Function

#Region "Alignments"
    ' The newest report page of that title the job left in the temporary folder.
    Private Shared Function NewPage(RepTit As String) As String
        ' The name that sorts last is taken, and it is the newest page only while the part after
        ' the title sorts in time order; Last throws when no page of that title exists.
        Return IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.GetTempPath(), RepTit & " *.htm").OrderBy(Function(f) f).Last())
    End Function

    <Fact>
    Public Sub AliStation_PickThenGridToTableClipboardExcelWordAndPage()
        Dim AliOid = AddAlign("B0AST", 70000, 80)
        Using Dlg As New TorneTix.AliStation
            Dlg.Show()
            Assert.Contains("DS> Alignment: B0AST (0.00 > 80.00)", Click(Dlg.AliPik, AliOid.Handle.ToString()))
            Assert.Equal("B0AST", Dlg.AliLst.Text)
            ' The DataGridView indexer takes (column, row), so this is column 1 of row 4.
            Assert.Equal("80.00", Dlg.WrkGrd(1, 4).Value)
            Dim TblEnt = Added(Of Table)(Sub() Click(Dlg.TbrTbl, "70000,-50")).Single()
            Assert.Equal(70000.0, TblEnt.Position.X, 6)
            ' Table.Cells takes (row, column), the opposite order to the grid indexer above.
            Assert.Equal("B0AST", TblEnt.Cells(2, 1).TextString)
            ' Copy puts the selected cells on the clipboard and keeps the rows.
            Dlg.WrkGrd.ClearSelection() : Dlg.WrkGrd(1, 0).Selected = True
            Dim RowCnt = Dlg.WrkGrd.RowCount
            Dlg.TbrCpy.PerformClick()
            Assert.Equal(RowCnt, Dlg.WrkGrd.RowCount)
            Assert.Equal("B0AST", Clipboard.GetText().Trim())
            Click(Dlg.TbrExl)
            ' The Excel export must leave a row of exactly the two cells "Name:" and "B0AST" on
            ' the active sheet of the running Excel instance.
            Assert.Contains(TorneTix.Office.ExcelApplication.Running.ActiveSheet.RowList, Function(r) r.SequenceEqual({"Name:", "B0AST"}))
            Click(Dlg.TbrWrd)
            Assert.Contains(">B0AST<", NewPage(Dlg.Text))
            ' No browser here: the page is kept and its path told.
            Dim PrtTxt = Click(Dlg.TbrPrt)
            Assert.Contains("Report Saved As: ", PrtTxt)
            ' The saved path is the text after "As: ", which is 4 characters long, trimmed of the
            ' line end.
            Assert.Contains(">B0AST<", IO.File.ReadAllText(PrtTxt.Substring(PrtTxt.IndexOf("As: ") + 4).Trim()))
            ' Picking what is no alignment (a plain polyline, a line) keeps the alignment, which Accept then marks.
            Click(Dlg.AliPik, AddPln(False, 70000, 20, 70050, 20))
            Click(Dlg.AliPik, AddEnt(New Line(New Point3d(70000, 30, 0), New Point3d(70050, 30, 0))))
            Assert.Equal("B0AST", Dlg.AliLst.Text)
            Dlg.MajInt.Text = "100" : Dlg.MinInt.Text = "40" : Dlg.DrwScl.Text = "1"
            ' With a minor interval of 40 over stations 0 to 80, marks fall at stations 0, 40 and
            ' 80, which are X 70000, 70040 and 70080. Distinct merges the major and minor blocks
            ' that share a position, and the AliStaLin blocks are left out of the comparison.
            Assert.Equal({70000.0, 70040.0, 70080.0}, Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick()).Where(Function(b) b.Name <> "AliStaLin").Select(Function(b) Math.Round(b.Position.X, 6)).Distinct().OrderBy(Function(x) x))
        End Using
    End Sub

    <Fact>
    Public Sub AliPntAdd_PickChoosesTheAlignmentAndOfsNewClearsOffsets()
        Dim AliOid = AddAlign("B0APA", 70100, 30)
        Using Dlg As New TorneTix.AliPntAdd
            Dlg.Show()
            Click(Dlg.AliPik, AliOid.Handle.ToString())
            Assert.Equal("B0APA", Dlg.AliLst.Text)
            ' EndSta holds a Decimal, so the expected value is written 30D.
            Assert.Equal(30D, Dlg.EndSta.Value)
            Dlg.OfsTxt.Text = "4" : Dlg.OfsAdd.PerformClick()
            ' ColOne skips the grid's new-row placeholder, so this length counts only real offset
            ' rows: one after OfsAdd and none after OfsNew.
            Assert.Equal(1, ColOne(Dlg.WrkGrd, 0).Length)
            Dlg.OfsNew.PerformClick()
            Assert.Equal(0, ColOne(Dlg.WrkGrd, 0).Length)
        End Using
    End Sub

    <Fact>
    Public Sub AliPntImport_PickChoosesTheAlignment()
        Dim AliOid = AddAlign("B0API", 70200, 20)
        Using Dlg As New TorneTix.AliPntImport
            Dlg.Show()
            Assert.Contains("DS> Alignment: B0API (0.00 > 20.00)", Click(Dlg.AliPik, AliOid.Handle.ToString()))
            Assert.Equal("B0API", Dlg.AliLst.Text)
        End Using
    End Sub
#End Region

#Region "Slope lines, DMS"
    <Fact>
    Public Sub DrwSlopeLines_PikLenAndPikSpcTakeDistances()
        Using Dlg As New TorneTix.DrwSlopeLines
            Dlg.Show()
            Click(Dlg.PikLen, "125.456")
            Click(Dlg.PikSpc, "7.5")
            ' Picked distances are shown with two decimals: 125.456 rounds to "125.46" and 7.5
            ' becomes "7.50".
            Assert.Equal("125.46", Dlg.MaxLen.Text)
            Assert.Equal("7.50", Dlg.LinSpc.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GenDmsConv_CopyAndPasteFillTheChosenFormat()
        Dim NxtLin As Func(Of String) = AddressOf Bricscad.EditorInput.Editor.StubReadLine
        Using Frm As New Form, Pnl As New TorneTix.GenDmsConv
            Frm.Controls.Add(Pnl) : Frm.Show()
            Pnl.DmsLad.Value = 45 : Pnl.DmsLam.Value = 30 : Pnl.DmsLas.Value = 0
            Pnl.DmsLod.Value = -10 : Pnl.DmsLom.Value = 15 : Pnl.DmsLos.Value = 0
            Pnl.DmsCnv.PerformClick()
            Pnl.DmsOpt.Text = "Lon(CR)Lat"
            Pnl.DmsCpy.PerformClick()
            ' 45°30'00" is 45 + 30/60 = 45.5, and -10°15'00" is -10.25, because the minutes add to
            ' the size of the negative degrees. The Lon(CR)Lat option puts longitude first, joins
            ' the two values with CR LF and writes each with 8 decimals.
            Assert.Equal("-10.25000000" & vbCrLf & "45.50000000", Clipboard.GetText())
            Pnl.DmsPst.PerformClick()
            ' The paste sends each value as its own line, so two reads give longitude and then
            ' latitude.
            Assert.Equal("-10.25000000", NxtLin())
            Assert.Equal("45.50000000", NxtLin())
            ' The decimal-to-DMS page is whichever tab holds BotLyo.
            Pnl.TabCon.SelectedTab = CType(Pnl.BotLyo.Parent, TabPage)
            Pnl.DecLad.Value = 45.5D : Pnl.DecLod.Value = -10.25D
            Pnl.DecCnv.PerformClick()
            Pnl.DecOpt.Text = "Lat,Lon"
            Pnl.DecCpy.PerformClick()
            Assert.Equal(Pnl.DecLat.Text & "," & Pnl.DecLon.Text, Clipboard.GetText())
            ' The other direction: 45.5 must come out as 45°30'00 in the latitude box, and both
            ' the copy and the paste must give the two boxes' texts joined by a comma, as the
            ' Lat,Lon option asks.
            Assert.StartsWith("45°30'00", Pnl.DecLat.Text)
            Console.SetIn(New IO.StringReader(""))
            Pnl.DecPst.PerformClick()
            Assert.Equal(Pnl.DecLat.Text & "," & Pnl.DecLon.Text, NxtLin())
        End Using
    End Sub
#End Region

#Region "Map settings"
    ' Runs the job with the settings' data folder in a temporary folder of its own.
    Private Shared Sub InDatFol(JobAct As Action(Of String))
        Dim OldFol As String = TorneTix.MapDefault.GenDatFol
        Dim TmpFol As String = TmpDir("MapSet")
        TorneTix.MapDefault.GenDatFol = TmpFol
        ' The Finally block restores the shared GenDatFol even when the job fails, so later tests
        ' do not read from or write to the deleted temporary folder.
        Try
            JobAct(TmpFol)
        Finally
            TorneTix.MapDefault.GenDatFol = OldFol
        End Try
    End Sub

    ' An empty folder of this class under the temporary folder.
    Private Shared Function TmpDir(SubNam As String) As String
        Dim DirPth = IO.Path.Combine(IO.Path.GetTempPath(), "AlignmentDataAndBoreholeButtonTests", SubNam)
        ' The folder is deleted together with its contents and then made again, so no file from an
        ' earlier run can satisfy an import.
        If IO.Directory.Exists(DirPth) Then IO.Directory.Delete(DirPth, True)
        IO.Directory.CreateDirectory(DirPth)
        Return DirPth
    End Function

    <Fact>
    Public Sub MapSetForm_TablesExportImportSortAndClipboard()
        InDatFol(Sub(TmpFol)
                     Using Dlg As New TorneTix.MapSetForm
                         Dlg.Show()
                         Dlg.TabCon.SelectedTab = Dlg.TabDes
                         Dlg.DrtGrd.Rows.Clear()
                         ' The rows are added Z before A, so the import check proves that the file
                         ' order is kept and the sort check proves that DrtSrt changes it.
                         Dlg.DrtGrd.Rows.Add("ZB0", "Zulu") : Dlg.DrtGrd.Rows.Add("AB0", "Alpha")
                         Answering("Export File", IO.Path.Combine(TmpFol, "b0.drt"), Sub() Dlg.DrtExp.PerformClick())
                         Dlg.DrtGrd.Rows.Clear()
                         ' The grid is cleared before the import, so the rows seen afterwards can
                         ' only come from b0.drt.
                         Answering("Import File", IO.Path.Combine(TmpFol, "b0.drt"), Sub() Dlg.DrtImp.PerformClick())
                         Assert.Equal({"ZB0", "AB0"}, ColOne(Dlg.DrtGrd, 0))
                         Dlg.DrtSrt.PerformClick()
                         Assert.Equal("AB0", Dlg.DrtGrd(0, 0).Value)
                         Dlg.DrtCpy.PerformClick()
                         Assert.Contains("AB0" & vbTab & "Alpha", Clipboard.GetText())
                         Dlg.TabCon.SelectedTab = Dlg.TabFmt
                         Dlg.AutGrd.Rows.Clear()
                         Dlg.AutGrd.Rows.Add("TB0*", "1", "B0INS", "2", "B0PNT", "B0ELV", "B0DES", "1.5", "0")
                         Dlg.AutGrd.Rows.Add("EB0*", "1", "B0INS", "3", "B0PNT", "B0ELV", "B0DES", "2", "0")
                         Answering("Export File", IO.Path.Combine(TmpFol, "b0.aft"), Sub() Dlg.AutExp.PerformClick())
                         Dlg.AutGrd.Rows.Clear()
                         Answering("Import File", IO.Path.Combine(TmpFol, "b0.aft"), Sub() Dlg.AutImp.PerformClick())
                         Assert.Equal({"TB0*", "EB0*"}, ColOne(Dlg.AutGrd, 0))
                         ' The cell value is converted with CDbl because the row was added as the
                         ' text "1.5"; this checks that the AutScl field came through the file.
                         Assert.Equal(1.5, CDbl(Dlg.AutGrd("AutScl", 0).Value), 6)
                         Dlg.AutSrt.PerformClick()
                         ' Sorting on AutFnd puts "EB0*" before "TB0*", which reverses the file
                         ' order.
                         Assert.Equal("EB0*", Dlg.AutGrd("AutFnd", 0).Value)
                     End Using
                 End Sub)
    End Sub
#End Region

#Region "Extended data"
    ' Runs the job typing the text into the input window of that title and pressing OK.
    Private Shared Sub Typing(DlgTtl As String, InpTxt As String, JobAct As Action)
        ' This is a Windows Forms timer, so Tick runs on the UI thread while the job's modal input
        ' box is pumping messages, every 250 ms.
        Using AnsTmr As New Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        ' The matching forms are copied to an array before any are
                                        ' answered, because setting DialogResult on a modal form
                                        ' closes it and changes Application.OpenForms.
                                        For Each OpnFrm In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = DlgTtl AndAlso f.Visible AndAlso f.Controls.OfType(Of TextBox).Any()).ToArray()
                                            OpnFrm.Controls.OfType(Of TextBox).First().Text = InpTxt
                                            OpnFrm.DialogResult = DialogResult.OK
                                        Next
                                    End Sub
            AnsTmr.Start()
            ' The timer is disposed when the Using block ends, so it stops answering once the job
            ' returns.
            JobAct()
        End Using
    End Sub

    ' A line at X with DSMW_XDATA fields; returns its id.
    Private Shared Function XdtLine(BegX As Double, XdtDic As Dictionary(Of String, String)) As ObjectId
        ' The polyline is 10 units long from BegX on Y 0, and its handle text is turned back into
        ' an id here.
        Dim EntOid = TorneTix.SupExtObjectId.ObjMix2Oid(AddPln(False, BegX, 0, BegX + 10, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered before any extended data is written under it,
            ' because entity extended data must name a registered application.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            TorneTix.SupExtEntity.SetExtended(Trn.GetObject(EntOid, OpenMode.ForWrite), XdtDic, "DSMW_XDATA")
            Trn.Commit()
        End Using
        Return EntOid
    End Function

    ' One column's texts of the grid's rows.
    Private Shared Function ColOne(WrkGrd As DataGridView, ColIdx As Integer) As String()
        ' Empty cells give Nothing rather than "", which is why a blank inserted row appears as
        ' Nothing in the expected arrays.
        Return WrkGrd.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(ColIdx).Value)).ToArray()
    End Function

    ' Makes the cell current and the only one selected.
    Private Shared Sub PikCel(WrkGrd As DataGridView, ColIdx As Integer, RowIdx As Integer)
        WrkGrd.CurrentCell = WrkGrd(ColIdx, RowIdx)
        ' Setting CurrentCell alone can leave other cells selected, so the selection is cleared
        ' and only this cell is selected again.
        WrkGrd.ClearSelection() : WrkGrd(ColIdx, RowIdx).Selected = True
    End Sub

    <Fact>
    Public Sub ExtDataEdit_RowInsSortMoveDeleteThenSaveWritesTheFields()
        Dim EntOid = XdtLine(70300, New Dictionary(Of String, String) From {{"Owner", "Smith"}, {"Lot", "12"}})
        Dim ActEdt = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        Dim Pnl As New TorneTix.ExtDataEdit
        Using Frm As New Form
            Frm.Controls.Add(Pnl) : Frm.Show()
            Try
                ' The line is made the implied selection so that the panel works on its Owner and
                ' Lot fields.
                ActEdt.SetImpliedSelection({EntOid})
                ' The current row is 1 (Lot), so RowIns puts the typed name "Zone" above it,
                ' giving Owner, Zone, Lot.
                PikCel(Pnl.WrkGrd, 0, 1)
                Typing("Extended Data", "Zone", Sub() Pnl.RowIns.PerformClick())
                Pnl.WrkGrd.EndEdit()
                Assert.Equal({"Owner", "Zone", "Lot"}, ColOne(Pnl.WrkGrd, 0))
                Pnl.SrtAsc.PerformClick()
                Assert.Equal({"Lot", "Owner", "Zone"}, ColOne(Pnl.WrkGrd, 0))
                ' Sorted order is Lot, Owner, Zone; moving row 0 down gives Owner, Lot, Zone. The
                ' current cell moves with the row, so the RowUpp click that follows moves Lot
                ' straight back.
                PikCel(Pnl.WrkGrd, 0, 0) : Pnl.RowDwn.PerformClick()
                Assert.Equal({"Owner", "Lot", "Zone"}, ColOne(Pnl.WrkGrd, 0))
                Pnl.RowUpp.PerformClick()
                Assert.Equal({"Lot", "Owner", "Zone"}, ColOne(Pnl.WrkGrd, 0))
                PikCel(Pnl.WrkGrd, 0, 2) : Pnl.RowDel.PerformClick()
                ' After Zone is deleted, row 1 is Owner, so its column 1 value becomes Jones. The
                ' saved fields must then be exactly Lot=12 and Owner=Jones, and they are sorted
                ' before the comparison so that dictionary order does not matter.
                Pnl.WrkGrd(1, 1).Value = "Jones"
                Pnl.ObjSav.PerformClick()
            Finally
                ActEdt.SetImpliedSelection({})
                ' The panel is taken off the form before the form is disposed, so disposing Frm
                ' does not dispose the panel.
                Frm.Controls.Remove(Pnl)
            End Try
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim XdtDic = TorneTix.SupExtEntity.GetExtended(EntOid.GetObject(OpenMode.ForRead), "DSMW_XDATA")
            Assert.Equal({"Lot=12", "Owner=Jones"}, XdtDic.Select(Function(k) k.Key & "=" & k.Value).OrderBy(Function(s) s))
        End Using
    End Sub

    <Fact>
    Public Sub ExtDataDraw_RuleTableEditsSaveAndOpen()
        Dim XdcFil = IO.Path.Combine(TmpDir("Xdc"), "b0.xdc")
        Using Dlg As New TorneTix.ExtDataDraw
            Dlg.Show()
            Dlg.TblNew.PerformClick()
            Assert.Empty(ColOne(Dlg.PrcGrd, 1))
            ' Column 0 is the on/off check, column 1 the rule name and column 9 the description.
            Dlg.PrcGrd.Rows.Add(True, "R1", "MTEXT", "[NAME]", "2", "", "B0L", "", "", "one")
            Dlg.PrcGrd.Rows.Add(False, "R2", "MTEXT", "[NAME]", "3", "", "B0L", "", "", "two")
            PikCel(Dlg.PrcGrd, 1, 1) : Dlg.RowIns.PerformClick()
            Assert.Equal({"R1", Nothing, "R2"}, ColOne(Dlg.PrcGrd, 1))
            PikCel(Dlg.PrcGrd, 1, 1) : Dlg.RowDel.PerformClick()
            Assert.Equal({"R1", "R2"}, ColOne(Dlg.PrcGrd, 1))
            ' R2 at row 1 moves up to give R2, R1. The current cell follows it, so RowDwn with no
            ' new pick restores R1, R2.
            PikCel(Dlg.PrcGrd, 1, 1) : Dlg.RowUpp.PerformClick()
            Assert.Equal({"R2", "R1"}, ColOne(Dlg.PrcGrd, 1))
            Dlg.RowDwn.PerformClick()
            Assert.Equal({"R1", "R2"}, ColOne(Dlg.PrcGrd, 1))
            PikCel(Dlg.PrcGrd, 9, 0) : Dlg.ClpCpy.PerformClick()
            Assert.Equal("one", Clipboard.GetText().Trim())
            PikCel(Dlg.PrcGrd, 9, 1) : Dlg.ClpCut.PerformClick()
            Assert.Equal("two", Clipboard.GetText().Trim())
            ' A cut leaves the cell at Nothing, and the paste into the same current cell (9, 1)
            ' puts "two" back.
            Assert.Null(Dlg.PrcGrd(9, 1).Value)
            Dlg.ClpPst.PerformClick()
            Assert.Equal("two", Dlg.PrcGrd(9, 1).Value)
            Answering("Specify Output File", XdcFil, Sub() Dlg.TblSav.PerformClick())
            Assert.Equal("AlreMex XDC 2.0", IO.File.ReadLines(XdcFil).First())
            Assert.EndsWith("[" & XdcFil & "]", Dlg.Text)
            Dlg.TblNew.PerformClick()
            Assert.Empty(ColOne(Dlg.PrcGrd, 1))
            Answering("Select Data File", XdcFil, Sub() Dlg.TblOpn.PerformClick())
            Assert.Equal({"R1", "R2"}, ColOne(Dlg.PrcGrd, 1))
            ' The check column comes back as text, so CBool turns it back into the booleans True
            ' and False that were saved.
            Assert.Equal({True, False}, ColOne(Dlg.PrcGrd, 0).Select(Function(v) CBool(v)))
            ' A version 1.0 file has no Rotate field: Layer onward go one column right, Rotate is blank.
            IO.File.WriteAllLines(XdcFil, {"AlreMex XDC 1.0", "1", "*¦Rule¦Draw¦Option¦Size¦Layer¦Color¦Linetype¦Description", "Y¦R3¦INSERT¦B0¦2¦B0L¦red¦DASHED¦three"}, System.Text.Encoding.Default)
            Answering("Select Data File", XdcFil, Sub() Dlg.TblOpn.PerformClick())
            Assert.Equal({"R3", "INSERT", "B0", "2", "", "B0L", "red", "DASHED", "three"}, Enumerable.Range(1, 9).Select(Function(c) CStr(Dlg.PrcGrd(c, 0).Value)))
            Dlg.TblNew.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub ExtDataManager_FldSelAndFldClrPickAllOrNoFields()
        Dim EntOid = XdtLine(70400, New Dictionary(Of String, String) From {{"NAME", "L1"}, {"RIM", "9"}})
        Using Dlg As New TorneTix.ExtDataManager
            Dlg.Show()
            Dlg.SelReq.Checked = True
            Click(Dlg.ObjSel, EntOid.Handle.ToString())
            Dlg.FldSel.PerformClick()
            Assert.Equal(Dlg.FldLst.Items.Count, Dlg.FldLst.SelectedItems.Count)
            Assert.Contains("RIM", Dlg.FldLst.SelectedItems.Cast(Of String))
            Dlg.FldClr.PerformClick()
            Assert.Empty(Dlg.FldLst.SelectedItems)
        End Using
    End Sub
#End Region

#Region "Boreholes"
    ' Imports borehole B0BH (tests/data/AlignmentDataAndBoreholeButtonTests) through GeoBoreImport's Ascii page, once; returns its insert.
    Private Shared BorRef As BlockReference
    Private Shared Function ImportBore() As BlockReference
        ' The borehole is imported only once per test run and kept in a Shared field; every
        ' borehole test calls this method and works on the same insert.
        If BorRef IsNot Nothing Then Return BorRef
        Dim DatDir As String = IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeButtonTests")
        Using Dlg As New TorneTix.GeoBoreImport
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.ImpAsc
            ' Both header and geology files are chosen through a dialog titled "Select Header
            ' File", so the same title answers both buttons.
            Answering("Select Header File", IO.Path.Combine(DatDir, "bhhdr.csv"), Sub() Dlg.AscSe1.PerformClick())
            Answering("Select Header File", IO.Path.Combine(DatDir, "bhgeo.csv"), Sub() Dlg.AscSe2.PerformClick())
            Dlg.AscIds.Text = "BORE_ID" : Dlg.AscCod.Text = "CODE" : Dlg.AscDes.Text = "DESCRIPTION" : Dlg.AscTh1.Text = "THICK" : Dlg.AscCom.Text = "COMMENT"
            ' The second thickness field and the strata field are cleared so that only the named
            ' columns are read.
            Dlg.AscTh2.SelectedIndex = -1 : Dlg.AscStr.Text = ""
            ' Single() makes the import fail unless exactly one insert was added.
            BorRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick()).Single()
        End Using
        Return BorRef
    End Function

    <Fact>
    Public Sub GeoBoreColumns_PicksListsAndFieldOrder()
        Dim BorHnd = ImportBore().Handle.ToString()
        Using Dlg As New TorneTix.GeoBoreColumns
            Dlg.Show()
            Dlg.CorAll.PerformClick()
            Assert.Equal(Dlg.CorLst.Items.Count, Dlg.CorLst.SelectedItems.Count)
            Dlg.CorNon.PerformClick()
            Assert.Empty(Dlg.CorLst.SelectedItems)
            Click(Dlg.CorSel, BorHnd)
            ' Picking the insert in the drawing must leave B0BH as the only selected name.
            Assert.Equal({"B0BH"}, Dlg.CorLst.SelectedItems.Cast(Of String))
            Dlg.FldAll.PerformClick()
            Assert.Equal(Dlg.FldLst.Items.Count, Dlg.FldLst.SelectedItems.Count)
            Dlg.FldNon.PerformClick()
            Assert.Empty(Dlg.FldLst.SelectedItems)
            ' FldUpp only: FldDnn inserts above the selected item, which Mono's list does not shift down.
            Dim FldOne = Dlg.FldLst.Items(0), FldTwo = Dlg.FldLst.Items(1)
            Dlg.FldLst.SelectedIndex = 1 : Dlg.FldUpp.PerformClick()
            ' The two first fields must come out swapped.
            Assert.Equal({FldTwo, FldOne}, {Dlg.FldLst.Items(0), Dlg.FldLst.Items(1)})
            Click(Dlg.InsPik, "70600.5,20")
            ' The picked point is shown with three decimals.
            Assert.Equal("70600.500", Dlg.InsHor.Text) : Assert.Equal("20.000", Dlg.InsVer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GeoBoreColumns_SequenceRowsSortMoveSaveAndLoad()
        ImportBore()
        Dim CcsFil = IO.Path.Combine(TmpDir("Ccs"), "b0.ccs")
        Dim PlnHnd As String = AddPln(False, 70500, 200, 70600, 200)
        Using Dlg As New TorneTix.GeoBoreColumns
            Dlg.Show()
            Dlg.SeqNew.PerformClick()
            Assert.Empty(ColOne(Dlg.SeqGrd, 0))
            ' The columns are name, value and offset; the rows are added Z before A so the
            ' ascending sort has something to change.
            Dlg.SeqGrd.Rows.Add("ZB0", "5.00", "") : Dlg.SeqGrd.Rows.Add("AB0", "10.00", "")
            Dlg.SrtAsc.PerformClick()
            Assert.Equal({"AB0", "ZB0"}, ColOne(Dlg.SeqGrd, 0))
            PikCel(Dlg.SeqGrd, 0, 0) : Dlg.RowDown.PerformClick()
            Assert.Equal({"ZB0", "AB0"}, ColOne(Dlg.SeqGrd, 0))
            Dlg.RowUp.PerformClick()
            Assert.Equal({"AB0", "ZB0"}, ColOne(Dlg.SeqGrd, 0))
            ' The file is saved before the delete, so loading it restores both rows, and ZB0 keeps
            ' "5.00" in column 1.
            Answering("Create Data File", CcsFil, Sub() Dlg.SeqSav.PerformClick())
            PikCel(Dlg.SeqGrd, 0, 1) : Dlg.RowDel.PerformClick()
            Assert.Equal({"AB0"}, ColOne(Dlg.SeqGrd, 0))
            Answering("Load Data File", CcsFil, Sub() Dlg.SeqLod.PerformClick())
            Assert.Equal({"AB0", "ZB0"}, ColOne(Dlg.SeqGrd, 0))
            Assert.Equal("5.00", Dlg.SeqGrd(1, 1).Value)
            ' Without an alignment a borehole added gets the next default offset; with one, none.
            Dlg.CorLst.ClearSelected() : Dlg.CorLst.SetSelected(Dlg.CorLst.Items.IndexOf("B0BH"), True)
            Click(Dlg.AliPik, PlnHnd)
            Dlg.CorAdd.PerformClick()
            ' B0BH is added as row 2, after AB0 and ZB0; with the picked polyline as the
            ' alignment, that row's column 1 stays empty.
            Assert.Equal("", Dlg.SeqGrd(1, 2).Value)
        End Using
    End Sub

    <Fact>
    Public Sub GeoBorePoints_PickListsAndDrawingSelection()
        Dim BorHnd = ImportBore().Handle.ToString()
        Using Dlg As New TorneTix.GeoBorePoints
            Dlg.Show()
            Dlg.CorAll.PerformClick()
            Assert.Equal(Dlg.CorLst.Items.Count, Dlg.CorLst.SelectedItems.Count)
            Dlg.CorNon.PerformClick()
            Assert.Empty(Dlg.CorLst.SelectedItems)
            Click(Dlg.SelDwg, BorHnd)
            Assert.Equal({"B0BH"}, Dlg.CorLst.SelectedItems.Cast(Of String))
            Dlg.FldAll.PerformClick()
            Assert.True(Dlg.FldLst.Items.Count > 0)
            Assert.Equal(Dlg.FldLst.Items.Count, Dlg.FldLst.SelectedItems.Count)
            Dlg.FldNon.PerformClick()
            Assert.Empty(Dlg.FldLst.SelectedItems)
        End Using
    End Sub

    ' The file pickers of the hole, AGS and gINT pages: each chosen file lands in its box or grid
    ' (the hole grid keeps name and folder apart); gINT's evaluation without a file is refused.
    <Fact>
    Public Sub GeoBoreImport_FilePickersTakeTheChosenFiles()
        Dim DatDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "AlignmentDataAndBoreholeButtonTests", "Bores")).FullName
        Dim FilPth As Func(Of String, String) = Function(n)
                                                     ' Each picker is given an empty file that really
                                                     ' exists at the path it returns.
                                                     IO.File.WriteAllText(IO.Path.Combine(DatDir, n), "")
                                                     Return IO.Path.Combine(DatDir, n)
                                                 End Function
        Using Dlg As New TorneTix.GeoBoreImport
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.ImpHol
            Answering("Select Hole Files", FilPth("B0H1.hol"), Sub() Dlg.HolAdd.PerformClick())
            Assert.Equal("B0H1.hol", CStr(Dlg.HolGrd.Rows(0).Cells(0).Value))
            ' The folder column holds the folder path with a trailing "\", apart from the file
            ' name.
            Assert.Equal(DatDir & "\", CStr(Dlg.HolGrd.Rows(0).Cells(1).Value))
            Dlg.TabCon.SelectedTab = Dlg.ImpAgs
            Answering("Select Project", FilPth("B0P.ags"), Sub() Dlg.AgsSel.PerformClick())
            Assert.Equal(IO.Path.Combine(DatDir, "B0P.ags"), Dlg.AgsDbs.Text)
            Dlg.TabCon.SelectedTab = Dlg.ImpGin
            Dim MsgTxt As String = Nothing
            Dlg.GinDbs.Text = ""
            Using AnsTmr As New Timer With {.Interval = 250}
                AddHandler AnsTmr.Tick, Sub(s, e)
                                            ' The refusal box is recognised by sharing the
                                            ' dialog's title while being another visible form; the
                                            ' texts of its controls are recorded and its first
                                            ' button is clicked to close it.
                                            For Each MsgFrm In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso f IsNot Dlg AndAlso f.Text = Dlg.Text).ToArray()
                                                MsgTxt = String.Join("|", MsgFrm.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                                MsgFrm.Controls.OfType(Of Button).First().PerformClick()
                                            Next
                                        End Sub
                AnsTmr.Start()
                Dlg.GinEvl.PerformClick()
            End Using
            ' A non-null MsgTxt shows that the box appeared, and the empty GinPts list shows that
            ' nothing was evaluated.
            Assert.NotNull(MsgTxt) : Assert.Equal(0, Dlg.GinPts.Items.Count)
            Answering("Select Database", FilPth("B0G.gpj"), Sub() Dlg.GinSel.PerformClick())
            Assert.Equal(IO.Path.Combine(DatDir, "B0G.gpj"), Dlg.GinDbs.Text)
            Answering("Select Table", FilPth("B0S.cst"), Sub() Dlg.GinCss.PerformClick())
            Assert.Equal(IO.Path.Combine(DatDir, "B0S.cst"), Dlg.GinCst.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GeoBoreImport_HolNewClearsTheHoles()
        Using Dlg As New TorneTix.GeoBoreImport
            Dlg.Show()
            Dlg.HolGrd.Rows.Add()
            Dlg.HolNew.PerformClick()
            Assert.Equal(0, ColOne(Dlg.HolGrd, 0).Length)
        End Using
    End Sub
#End Region

#Region "Small pickers"
    <Fact>
    Public Sub MapExport_TarSelTakesTheTargetFile()
        Dim TarFil = IO.Path.Combine(TmpDir("MapExp"), "b0.bln")
        Using Dlg As New TorneTix.MapExport
            Dlg.Show()
            Answering("Specify Target File", TarFil, Sub() Dlg.TarSel.PerformClick())
            Assert.Equal(TarFil, Dlg.TarFil.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CrvCalcDia_EntDmsTakesDeltaAsDms()
        Using Dlg As New TorneTix.CrvCalcDia
            Dlg.Show()
            Typing(Dlg.Text, "45.3000", Sub() Dlg.EntDms.PerformClick())
            ' "45.3000" is read as 45°30'00", which is 45 + 30/60 = 45.5 decimal degrees, compared
            ' to 8 places.
            Assert.Equal(45.5, CDbl(Dlg.DelAng.Text), 8)
        End Using
    End Sub

    <Fact>
    Public Sub EpaSwmmImport_FldInsPutsTheBracedFieldInTheTemplate()
        Using Dlg As New TorneTix.EpaSwmmImport
            Dlg.Show()
            Dlg.FldLst.Items.Add("B0Fld") : Dlg.FldLst.Text = "B0Fld"
            Dlg.LabTpl.Text = "" : Dlg.FldIns.PerformClick()
            ' With an empty template, the field name is inserted wrapped as "[<" and ">]".
            Assert.Equal("[<B0Fld>]", Dlg.LabTpl.Text)
        End Using
    End Sub
#End Region

#Region "Figure report"
    <Fact>
    Public Sub FigSumReport_SelectionFieldOrderAndReportOutputs()
        ' A closed 20 × 10 rectangle; FigLst lists figures by handle, which is why the handle text
        ' is searched for in it.
        Dim FigHnd As String = AddPln(True, 70700, 0, 70700, 10, 70720, 10, 70720, 0)
        Using Dlg As New TorneTix.FigSumReport
            Dlg.Show()
            Dlg.FigAll.PerformClick()
            Assert.Equal(Dlg.FigLst.Items.Count, Dlg.FigLst.SelectedItems.Count)
            Dlg.FigLst.ClearSelected() : Dlg.FigLst.SetSelected(Dlg.FigLst.Items.IndexOf(FigHnd), True)
            Assert.Contains("Press ENTER", Click(Dlg.FigSho, ""))
            Dlg.RepGen.PerformClick()
            ' Field order: the picked row to the bottom, the top, down one and back up.
            Dim FldKey = CStr(Dlg.FldGrd(0, 1).Value)
            PikCel(Dlg.FldGrd, 0, 1) : Dlg.FldBot.PerformClick()
            Assert.Equal(FldKey, ColOne(Dlg.FldGrd, 0).Last())
            Dlg.FldTop.PerformClick()
            Assert.Equal(FldKey, ColOne(Dlg.FldGrd, 0).First())
            Dlg.FldDnn.PerformClick()
            Assert.Equal(FldKey, ColOne(Dlg.FldGrd, 0)(1))
            Dlg.FldUpp.PerformClick()
            Assert.Equal(FldKey, ColOne(Dlg.FldGrd, 0)(0))
            ' The report out: clipboard, Excel, Word, browser page, MText, table and file.
            Dlg.TbrCpy.PerformClick()
            Assert.Contains(FigHnd, Clipboard.GetText())
            Click(Dlg.TbrExl)
            Dim ExlBok = TorneTix.Office.ExcelApplication.Running.ActiveWorkbook
            ' The report may land on any sheet, so the rows of every worksheet (numbered from 1)
            ' are searched for the handle.
            Assert.Contains(Enumerable.Range(1, ExlBok.Worksheets.Count).SelectMany(Function(i) ExlBok.Worksheets.Item(i).RowList), Function(r) r.Contains(FigHnd))
            Click(Dlg.TbrWrd)
            Assert.Contains("Report Saved As: ", Click(Dlg.TbrBro))
            ' The MText and the table are placed at the picked points, and Single() requires
            ' exactly one new entity of each.
            Assert.Contains(FigHnd, Added(Of MText)(Sub() Click(Dlg.TbrMtx, "70700,-30")).Single().Contents)
            Assert.Equal(70700.0, Added(Of Table)(Sub() Click(Dlg.TbrTbl, "70700,-60")).Single().Position.X, 6)
            Dim CsvFil = IO.Path.Combine(TmpDir("FigRep"), "b0.csv")
            Answering("Save Report", CsvFil, Sub() Dlg.TbrExp.PerformClick())
            ' The exported file must contain the figure's handle.
            Assert.Contains(FigHnd, IO.File.ReadAllText(CsvFil))
        End Using
    End Sub
#End Region

End Class
