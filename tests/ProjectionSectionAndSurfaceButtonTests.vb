Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of projection, section, profile and surface dialogs (drawing region X 75000+).</summary>
Public Class ProjectionSectionAndSurfaceButtonTests

#Region " Helpers "
    ''' <summary>
    ''' Appends the entity to model space inside its own transaction and registers it with
    ''' AddNewlyCreatedDBObject before committing. It returns the handle as a string, which the
    ''' tests then type as the answer to object-pick prompts.
    ''' </summary>
    Private Shared Function AddEnt(ByVal NewEnt As Entity) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.Handle.ToString
    End Function

    ' A polyline of the points at the elevation; returns its handle.
    Private Shared Function AddPln(ByVal ElvVal As Double, ByVal IsClo As Boolean, ParamArray PntArr() As Point2d) As String
        Dim NewPln As New Polyline With {.Elevation = ElvVal, .Closed = IsClo}
        For Each VtxPnt In PntArr
            ' Inserting at NumberOfVertices appends, so the vertices keep the order of PntArr.
            ' Zero bulge and zero widths give straight segments.
            NewPln.AddVertexAt(NewPln.NumberOfVertices, VtxPnt, 0, 0, 0)
        Next
        Return AddEnt(NewPln)
    End Function

    ' A section view block (one line) inserted at X,5000.
    Private Shared Function AddView(ByVal VueNam As String, ByVal InsX As Double) As String
        Dim BlkOid As ObjectId
        ' The block definition is created and committed in this transaction. The reference to it
        ' is appended afterwards in the separate transaction that AddEnt starts.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            BlkOid = TorneTix.SupExtDatabase.BlockAdd(Db, VueNam)
            TorneTix.SupExtBlockRec.AddLine(BlkOid.GetObject(OpenMode.ForWrite), 0, 0, 30, 8)
            Trn.Commit()
        End Using
        ' The reference sits at (InsX, 5000), and its handle is what the tests use to pick it.
        Return AddEnt(New BlockReference(New Point3d(InsX, 5000, 0), BlkOid))
    End Function

    Private Shared Function AddAlign(ByVal AliNam As String, ByVal OrgY As Double) As ObjectId
        ' The alignment is built from two vertices, so it runs straight along Y = OrgY from X
        ' 75000 to 75100. Only its HorOid is returned.
        Return TorneTix.Alignments.CreateFromPoly(New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(75000, OrgY, 0), 0), New TorneTix.Vertex3d(New Point3d(75100, OrgY, 0), 0)}, AliNam, 0).HorOid
    End Function

    ''' <summary>
    ''' This is a 2 × 2 ESRI ASCII grid with cell size 5 and its lower-left corner at 75000,200. The
    ''' top row comes first in the text, so the grid editor reads column 0, row 0 as 3 and column 1,
    ''' row 0 as 4.
    ''' </summary>
    Private Const AscTxt As String = "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 75000" & vbLf & "yllcorner 200" & vbLf & "cellsize 5" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf
    ''' <summary>
    ''' Only a trailing '/' is trimmed. The folder tests set this text and then expect the exact
    ''' same string back after the folder browser's OK.
    ''' </summary>
    Private Shared ReadOnly TmpDir As String = Path.GetTempPath().TrimEnd("/"c)

    Private Shared Function TmpFil(ByVal FilNam As String) As String
        ' Each test file goes in a per-class temp subfolder, which is created if missing. Any file
        ' left from an earlier run is deleted, so existence and content checks only see this run's
        ' output. The file itself is not created.
        Dim FilPth As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ProjectionSectionAndSurfaceButtonTests")).FullName, FilNam)
        If File.Exists(FilPth) Then File.Delete(FilPth)
        Return FilPth
    End Function

    ' Clicks the button with the prompts answered by the lines; returns what was printed.
    Private Shared Function Clk(ByVal BtnCtl As Object, ParamArray LinArr() As String) As String
        ' BtnCtl is typed Object, so PerformClick is late-bound and any control exposing it can be
        ' passed. The answer lines go to RunJob along with the click.
        Return RunJob(Sub() BtnCtl.PerformClick(), LinArr)
    End Function

    ' Runs the job with the action ticking (to answer a modal dialog).
    Private Shared Sub Timed(ByVal TckAct As Action, ByVal JobAct As Action)
        ' A Windows Forms timer ticks on the UI message loop, so TckAct still runs while JobAct is
        ' blocked inside a modal dialog that pumps messages. It keeps ticking every 250 ms until
        ' disposed, so TckAct must cope with being called when no dialog is open.
        Using AnsTmr As New Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e) TckAct()
            ' The timer starts before the job so that a dialog the job opens is answered. The job
            ' itself runs synchronously.
            AnsTmr.Start() : JobAct()
        End Using
    End Sub

    ' Runs the job answering the system picker (ComSysSelect) with the code.
    Private Shared Sub PickSys(ByVal SysCod As String, ByVal JobAct As Action)
        Timed(Sub()
                  ' ToArray takes a snapshot, because accepting a picker closes it and changes
                  ' OpenForms during the loop. When no picker is visible the loop does nothing on
                  ' that tick.
                  For Each SelDlg In Application.OpenForms.OfType(Of TorneTix.ComSysSelect).Where(Function(f) f.Visible).ToArray()
                      SelDlg.CatLst.Text = TorneTix.Project.FindCategory(SysCod)
                      ' The row is searched only after the category is set. First throws if no
                      ' row's first cell equals the code.
                      SelDlg.WrkGrd.CurrentCell = SelDlg.WrkGrd(0, SelDlg.WrkGrd.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = SysCod).Index)
                      SelDlg.Accept.PerformClick() : SelDlg.WrkGrd.Rows.Clear()
                  Next
              End Sub, JobAct)
    End Sub

    ' Runs the job clicking OK on Mono's folder browser (it keeps the folder it was given).
    Private Shared Sub FolderOk(ByVal JobAct As Action)
        ' The delegate is declared first and assigned afterwards, so the lambda can call Kids on
        ' itself recursively.
        Dim Kids As Func(Of Control, IEnumerable(Of Control)) = Nothing
        ' Yields every descendant control depth-first, with each control followed by its own
        ' children.
        Kids = Function(c) c.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Kids(k)))
        Timed(Sub()
                  ' Any visible form containing a TreeView somewhere in its control tree is
                  ' treated as the folder browser.
                  For Each OpnFrm In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso Kids(f).OfType(Of TreeView).Any).ToArray()
                      ' '&' is removed so that a mnemonic such as "&OK" still matches. First
                      ' throws if the form has no OK button.
                      Kids(OpnFrm).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                  Next
              End Sub, JobAct)
    End Sub

    Private Shared Function Flat(ByVal SurNam As String, ByVal OrgX As Double, ByVal OrgY As Double, ByVal SidLen As Double, ByVal ElvBeg As Double, ByVal ElvEnd As Double) As String
        ' The four corners are coplanar because elevation depends only on X, so any triangulation
        ' gives one plane. It rises by (ElvEnd − ElvBeg) / SidLen per unit of X from the west
        ' edge.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(OrgX, OrgY, ElvBeg), New Point3d(OrgX + SidLen, OrgY, ElvEnd), New Point3d(OrgX + SidLen, OrgY + SidLen, ElvEnd), New Point3d(OrgX, OrgY + SidLen, ElvBeg)}, SurNam)
        Return SurNam
    End Function

    ' An alternate grid dialog in UTM84-33N at interval 100 that has saved the grid picked between the corners.
    Private Shared Function AltDlg(ByVal LowCrn As String, ByVal HghCrn As String) As TorneTix.PrjAltGrid
        ' The drawing's coordinate system is set before the dialog is shown. The dialog's system
        ' name and interval are then filled in.
        TorneTix.Project.DwgCodeSet("UTM84-33N")
        Dim Dlg As New TorneTix.PrjAltGrid : Dlg.Show()
        Dlg.SysNam.Text = "UTM84-33N" : Dlg.IntVal.Text = "100"
        ' Moving focus to SysSel and back makes SysNam's focus events run after its text has been
        ' set.
        Dlg.SysSel.Focus() : Dlg.SysNam.Focus()
        ' Both corners are answered as "x,y" text. The saved window is snapped to the interval, as
        ' the open-grid test checks.
        Clk(Dlg.CrdPik, LowCrn, HghCrn)
        ' The dialog is returned still open, and the caller disposes it through Using.
        Dlg.TbrSav.PerformClick()
        Return Dlg
    End Function
#End Region

#Region " Images and projections "
    <Fact>
    Public Sub ImgSymbols_AddThenDeleteImage()
        Dim ImgFil As String = TmpFil("b1img.jpg")
        ' The file holds a single zero byte. The test checks only the image list entries.
        File.WriteAllBytes(ImgFil, {0})
        Using Dlg As New TorneTix.ImgSymbols : Dlg.Show()
            Answering("Select Images", ImgFil, AddressOf Dlg.ImgAdd.PerformClick)
            Assert.Equal({ImgFil}, Dlg.ImgLst.Items.Cast(Of String))
            Dlg.ImgLst.SelectedIndex = 0 : Dlg.ImgDel.PerformClick()
            Assert.Equal(0, Dlg.ImgLst.Items.Count) : Dlg.Close()
        End Using
    End Sub

    ' TbrNew forgets the saved grid; TbrOpn reads a grid block's window and interval back from its XData.
    <Fact>
    Public Sub PrjAltGrid_NewThenOpenReadsGridBlock()
        Using Dlg As TorneTix.PrjAltGrid = AltDlg("75010,2050", "75290,2150")
            Dlg.Close() ' (closing stores the interval)
        End Using
        ' The last non-erased block reference in StubObjects that carries DSCS_ALTGRID XData is
        ' taken as the grid AltDlg just saved.
        Dim GrdRef = Db.StubObjects().OfType(Of BlockReference).Last(Function(r) Not r.IsErased AndAlso r.GetXDataForApplication("DSCS_ALTGRID") IsNot Nothing)
        Using Dlg As New TorneTix.PrjAltGrid : Dlg.Show()
            ' Even though 5 is typed, TbrNew must show 100 again, which is the interval stored
            ' when the first dialog closed.
            Dlg.IntVal.Text = "5" : Dlg.TbrNew.PerformClick()
            Assert.Equal("100", Dlg.IntVal.Text)
            ' Clearing the field makes the next assertion prove that TbrOpn filled it.
            Dlg.LowEas.Text = ""
            Assert.Contains("Opened", Clk(Dlg.TbrOpn, GrdRef.Handle.ToString))
            ' With interval 100, the saved corners 75010 and 75290 come back as 75000 and 75300.
            ' The window is widened outward to multiples of the interval.
            Assert.Equal({75000.0, 75300.0}, {CDbl(Dlg.LowEas.Text), CDbl(Dlg.HghEas.Text)}) : Dlg.Close()
        End Using
    End Sub

    ' TbrNew after TbrOpn starts a grid of its own: saving it leaves the opened grid as it was.
    <Fact>
    Public Sub PrjAltGrid_NewAfterOpenKeepsTheOpenedGrid()
        Using Dlg As TorneTix.PrjAltGrid = AltDlg("76010,2050", "76290,2150")
            Dim OldRef = Db.StubObjects().OfType(Of BlockReference).Last(Function(r) Not r.IsErased AndAlso r.GetXDataForApplication("DSCS_ALTGRID") IsNot Nothing)
            ' The dialog is bound to the old grid before TbrNew, which is what makes this test
            ' meaningful.
            Clk(Dlg.TbrOpn, OldRef.Handle.ToString)
            Dlg.TbrNew.PerformClick()
            ' TbrNew resets the fields, so the system and interval have to be set again before
            ' picking.
            Dlg.SysNam.Text = "UTM84-33N" : Dlg.IntVal.Text = "100"
            Clk(Dlg.CrdPik, "77010,2050", "77190,2150")
            Dlg.TbrSav.PerformClick() : Dlg.Close()
            ' XData item 4 is the value checked. It must still be 76000, snapped from 76010, after
            ' the new grid is saved.
            Assert.Equal(76000.0, CDbl(OldRef.GetXDataForApplication("DSCS_ALTGRID").AsArray()(4).Value))
        End Using
        Dim NewRef = Db.StubObjects().OfType(Of BlockReference).Last(Function(r) Not r.IsErased AndAlso r.GetXDataForApplication("DSCS_ALTGRID") IsNot Nothing)
        ' The new grid's item 4 is 77000, snapped from its low corner 77010.
        Assert.Equal(77000.0, CDbl(NewRef.GetXDataForApplication("DSCS_ALTGRID").AsArray()(4).Value))
    End Sub

    <Fact>
    Public Sub PrjSystemPickers_TakeTheChosenSystem()
        Using Dlg As New TorneTix.PrjExcelParse : Dlg.Show()
            PickSys("UTM84-33N", AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal("UTM84-33N", Dlg.TarTxt.Text) : Dlg.Close()
        End Using
        Using Dlg As New TorneTix.PrjLandXmlFile : Dlg.Show()
            PickSys("LL84", AddressOf Dlg.SrcDia.PerformClick)
            PickSys("UTM84-33N", AddressOf Dlg.TarDia.PerformClick)
            Assert.Equal({"LL84", "UTM84-33N"}, {Dlg.SrcCod.Text, Dlg.TarCod.Text})
            ' Both output picks below answer with this same path and expect it back unchanged.
            Dim TarFil As String = TmpFil("b1out (UTM84-33N).xml")
            ' Before a source is chosen the output is picked with no suggested name.
            Answering("Specify Output File", TarFil, AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal(TarFil, Dlg.TarFil.Text) : Dlg.TarFil.Text = ""
            ' Once a source file is set, the second pick must still end with exactly the typed
            ' path.
            Dlg.SrcFil.Text = TmpFil("b1out.xml")
            Answering("Specify Output File", TarFil, AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal(TarFil, Dlg.TarFil.Text) : Dlg.Close()
        End Using
        Using Dlg As New TorneTix.PrjObjectTran : Dlg.Show()
            PickSys("UTM84-33N", AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal("UTM84-33N", Dlg.TarTxt.Text) : Dlg.Close()
        End Using
    End Sub

    ' MdlSel takes all of model space (no Accept: it would move the shared drawing).
    <Fact>
    Public Sub PrjObjectTran_ModelSelectionCountsAll()
        ' The point ensures model space holds at least one entity.
        AddEnt(New DBPoint(New Point3d(79999, 1, 0)))
        Using Dlg As New TorneTix.PrjObjectTran : Dlg.Show()
            Dlg.SrcTxt.Text = "UTM84-33N" : Dlg.TarTxt.Text = "UTM84-33N"
            Dlg.MdlSel.PerformClick()
            Dim MdlCnt As Integer
            ' The count covers every entity in model space, including those added by other tests
            ' in the shared drawing. For example, 42 entities give "(42) Objects Selected".
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                MdlCnt = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForRead).Cast(Of ObjectId).Count
            End Using
            Assert.Equal("(" & MdlCnt & ") Objects Selected", Dlg.ObjRes.Text) : Dlg.Close()
        End Using
    End Sub

    ' DatSel reads the file into the text, PntSel names the output; TarSel takes the system.
    <Fact>
    Public Sub PrjCnvLatLon_FileButtonsAndSystem()
        Dim DatFil As String = TmpFil("b1lat.csv"), PntFil As String = TmpFil("b1pnt.csv")
        ' This single line must appear verbatim in RawTxt after DatSel.
        File.WriteAllText(DatFil, "P1,0,15,12.5,TREE")
        Using Dlg As New TorneTix.PrjCnvLatLon : Dlg.Show()
            Answering("Select Input File", DatFil, AddressOf Dlg.DatSel.PerformClick)
            Assert.Equal("P1,0,15,12.5,TREE", Dlg.RawTxt.Text)
            Answering("Select Output File", PntFil, AddressOf Dlg.PntSel.PerformClick)
            Assert.Equal(PntFil, Dlg.PntFil.Text)
            PickSys("UTM84-33N", AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal("UTM84-33N", Dlg.TarTxt.Text) : Dlg.Close()
        End Using
    End Sub

    ' The shared grid outputs, once: clipboard, Excel, Word, browser page and drawing table.
    <Fact>
    Public Sub PrjCnvLatLon_GridOutputs()
        ' The start time is set one second back, so files written in the same second still pass
        ' the >= check despite the file time resolution.
        Dim BegTim As Date = Now.AddSeconds(-1)
        Using Dlg As New TorneTix.PrjCnvLatLon : Dlg.Show()
            Dlg.SrcTxt.Text = "LL84" : Dlg.TarTxt.Text = "UTM84-33N" : Dlg.UseDPD.Checked = True
            ' There are two records separated by CRLF, and only B1P is searched for in the
            ' outputs.
            Dlg.RawTxt.Text = "B1P,0,15,12.5,TREE OAK" & vbCrLf & "B1Q,1,15,20.0,POLE POWER"
            ' PrcDat fills the grid before any output button runs, because each output reads that
            ' grid.
            Dlg.PrcDat.PerformClick() : Dlg.TbrCpy.PerformClick()
            Assert.Contains("B1P", Clipboard.GetText())
            Dlg.TbrExl.PerformClick()
            Assert.Contains(TorneTix.Office.ExcelApplication.Running.ActiveSheet.RowList, Function(r) r.Contains("B1P"))
            Clk(Dlg.TbrWrd) : Clk(Dlg.TbrPrt)
            ' Excel's page, Word's page and the browser's page.
            Assert.Equal(3, Directory.GetFiles(Path.GetTempPath(), "*.htm").Count(Function(f) File.GetLastWriteTime(f) >= BegTim AndAlso File.ReadAllText(f).Contains("B1P")))
            Clk(Dlg.TbrTbl, "75000,3000") : Dlg.Close()
        End Using
        ' Single fails if no table, or more than one table, sits at the picked point.
        Dim NewTbl = Db.StubObjects().OfType(Of Table).Single(Function(t) t.Position = New Point3d(75000, 3000, 0))
        Assert.Equal("B1P", NewTbl.Cells(2, 0).TextString)
    End Sub
#End Region

#Region " Sections and profiles "
    <Fact>
    Public Sub SecInsert_PicksAndSelectAll()
        Using Dlg As New TorneTix.SecInsert : Dlg.Show()
            ' Each pick is answered with one value and shown to three decimals: 2.5 becomes
            ' "2.500", and the insertion point is split into X "75100.000" and Y "4000.000".
            Clk(Dlg.GapPik, "2.5") : Clk(Dlg.MaxPik, "300") : Clk(Dlg.InsPik, "75100,4000")
            Assert.Equal({"2.500", "300.000", "75100.000", "4000.000"}, {Dlg.GapDis.Text, Dlg.MaxDis.Text, Dlg.InsHor.Text, Dlg.InsVer.Text})
            ' Items are added directly, so SelAll has entries to check regardless of the drawing.
            Dlg.SecLst.Items.Add("A") : Dlg.SecLst.Items.Add("B")
            Dlg.SelAll.PerformClick()
            Assert.Equal(Dlg.SecLst.Items.Count, Dlg.SecLst.CheckedItems.Count) : Dlg.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SecSampleLines_PickSideDistances()
        ' Without an alignment the dialog stops at a MsgBox when shown.
        AddAlign("B1SMP", 4500)
        Using Dlg As New TorneTix.SecSampleLines : Dlg.Show()
            ' 12.25 shows as "12.250" and 7 as "7.000".
            Clk(Dlg.PikLft, "12.25") : Clk(Dlg.PikRgt, "7")
            Assert.Equal({"12.250", "7.000"}, {Dlg.MaxLft.Text, Dlg.MaxRgt.Text}) : Dlg.Close()
        End Using
    End Sub

    ' The view list steps first, last, one on and one back; LstUpd lists a view inserted (twice) after opening, once.
    <Fact>
    Public Sub SecViewSelect_StepsAndUpdatesList()
        AddView("B1V 1+000", 75000) : AddView("B1V 1+020", 75100)
        ' The view selector is hosted in a palette set created with a fresh Guid.
        Dim VuePal As New Bricscad.Windows.PaletteSet("B1VueSel", Guid.NewGuid()), VueSel As New TorneTix.SecViewSelect
        VuePal.Add("SelVueSel", VueSel) : VuePal.Visible = True
        ' The count is read once the palette is visible. It includes every view in the shared
        ' drawing, not just the two added here.
        Dim LstCnt As Integer = VueSel.SecLst.Items.Count
        Dim IdxLst As New List(Of Integer)
        ' ForLst goes to the last item, BakFst to the first, ForOne one on, and BakOne one back,
        ' giving the indices LstCnt − 1, 0, 1, 0.
        For Each NavBtn In {VueSel.ForLst, VueSel.BakFst, VueSel.ForOne, VueSel.BakOne}
            NavBtn.PerformClick() : IdxLst.Add(VueSel.SecLst.SelectedIndex)
        Next
        Assert.Equal({LstCnt - 1, 0, 1, 0}, IdxLst)
        ' Both insertions use the same name, so the list must hold exactly one "B1V 1+040" after
        ' LstUpd.
        AddView("B1V 1+040", 75200) : AddView("B1V 1+040", 75300)
        VueSel.LstUpd.PerformClick()
        Assert.Single(VueSel.SecLst.Items.Cast(Of Object).Where(Function(i) i.ToString = "B1V 1+040"))
        ' Hiding the palette is the only cleanup, because the palette set is not disposed.
        VuePal.Visible = False
    End Sub

    ' PikObj profiles a picked line across two contours; SelAll checks every layer.
    <Fact>
    Public Sub ProObjects_SelectAllAndPickPath()
        ' Each pair is an X and an elevation, giving vertical contours at X 75020 (elevation 100)
        ' and X 75050 (elevation 104), both from Y 6000 to 6020.
        For Each CntDef In {New Double() {75020, 100}, New Double() {75050, 104}}
            AddPln(CntDef(1), False, New Point2d(CntDef(0), 6000), New Point2d(CntDef(0), 6020))
        Next
        ' The path runs along Y 6010 from 75000 to 75080, crossing both contours, so the range
        ' shown is 100.00 to 104.00.
        Dim PthHnd As String = AddEnt(New Line(New Point3d(75000, 6010, 0), New Point3d(75080, 6010, 0)))
        Using Dlg As New TorneTix.ProObjects : Dlg.Show()
            Dlg.SelAll.PerformClick()
            Assert.Equal(Dlg.ProLay.Items.Count, Dlg.ProLay.CheckedItems.Count)
            Clk(Dlg.PikObj, PthHnd)
            Assert.Equal({"100.00", "104.00"}, {Dlg.ElvMin.Text, Dlg.ElvMax.Text}) : Dlg.Close()
        End Using
    End Sub

    ' SmpPik rounds the distance; PikObj samples the surface along a picked line (0, 13, 25);
    ' a line off the surface samples nothing, so no range is shown and OK stays disabled.
    <Fact>
    Public Sub ProSample_SelectAllPickDistanceAndPath()
        ' The square spans 75000–75100 by 7000–7100 and rises 0.1 per unit of X. The path from X
        ' 75000 to 75025 therefore samples 100 to 102.5.
        Flat("B1PRO", 75000, 7000, 100, 100, 110)
        Dim PthHnd As String = AddEnt(New Line(New Point3d(75000, 7050, 0), New Point3d(75025, 7050, 0)))
        ' Y 7250 lies outside the square's 7000–7100, so this line never meets the surface.
        Dim OffHnd As String = AddEnt(New Line(New Point3d(75000, 7250, 0), New Point3d(75025, 7250, 0)))
        Using Dlg As New TorneTix.ProSample : Dlg.Show()
            Dlg.SelAll.PerformClick()
            Assert.Equal(Dlg.SurLst.Items.Count, Dlg.SurLst.CheckedItems.Count)
            ' Only B1PRO stays checked, so surfaces left by other tests do not widen the range.
            For SurIdx = 0 To Dlg.SurLst.Items.Count - 1
                Dlg.SurLst.SetItemChecked(SurIdx, CStr(Dlg.SurLst.Items(SurIdx)) = "B1PRO")
            Next
            ' 12.6 is rounded to the whole number "13".
            Clk(Dlg.SmpPik, "12.6")
            Assert.Equal("13", Dlg.SmpDis.Text)
            Clk(Dlg.PikObj, OffHnd)
            ' The off-surface pick comes first and must show 0.00 for both values with Accept
            ' disabled.
            Assert.Equal({"0.00", "0.00", False}, {Dlg.ElvMin.Text, Dlg.ElvMax.Text, Dlg.Accept.Enabled})
            Clk(Dlg.PikObj, PthHnd)
            Assert.Equal({"100.00", "102.50"}, {Dlg.ElvMin.Text, Dlg.ElvMax.Text}) : Dlg.Close()
        End Using
    End Sub

    ' A path at elevation 5 (a 3D line) is sampled in plan like one at zero.
    <Fact>
    Public Sub ProSample_PathAboveZeroSamplesInPlan()
        Flat("B1PRZ", 75200, 7000, 100, 100, 110)
        ' Both ends are at Z 5. The expected range is the same 100.00 to 102.50 as a path at zero.
        Dim PthHnd As String = AddEnt(New Line(New Point3d(75200, 7050, 5), New Point3d(75225, 7050, 5)))
        Using Dlg As New TorneTix.ProSample : Dlg.Show()
            For SurIdx = 0 To Dlg.SurLst.Items.Count - 1
                Dlg.SurLst.SetItemChecked(SurIdx, CStr(Dlg.SurLst.Items(SurIdx)) = "B1PRZ")
            Next
            ' The sampling distance is typed directly, giving samples every 5 units along the
            ' 25-unit line.
            Dlg.SmpDis.Text = "5"
            Clk(Dlg.PikObj, PthHnd)
            Assert.Equal({"100.00", "102.50"}, {Dlg.ElvMin.Text, Dlg.ElvMax.Text}) : Dlg.Close()
        End Using
    End Sub

    ' AliPik, SerPik read the picked alignment and section; GrpTmp makes the temporary group.
    <Fact>
    Public Sub SecConnect_PickButtons()
        Dim AliOid As ObjectId = AddAlign("B1CON", 8000)
        ' The 3D polyline crosses the alignment at X 75050 from Y 7990 to 8010, at Z 1.
        Dim SecPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(75050, 7990, 1), New Point3d(75050, 8010, 1)}), False)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered in the same transaction before the section info
            ' is attached to the polyline.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_SECSRC")
            ' The info is set while the polyline is not yet in the database. AddEnt appends it
            ' afterwards.
            TorneTix.ComSections.SetSectionInfo(SecPly, New TorneTix.ComSections.SectionInfo With {.AliOid = AliOid, .SerNam = "B1Series"})
            Trn.Commit()
        End Using
        Dim SecHnd As String = AddEnt(SecPly)
        ' This block reference serves only as an object to pick for the temporary group.
        Dim PntHnd As String = AddView("B1CPNT", 75300)
        Using Dlg As New TorneTix.SecConnect : Dlg.Show()
            Clk(Dlg.AliPik, AliOid.Handle.ToString)
            Assert.Equal("B1CON", Dlg.AliLst.Text)
            Clk(Dlg.SerPik, SecHnd)
            Assert.Equal("B1Series", Dlg.SerNam.Text)
            ' Here picks show two decimals: 15 becomes "15.00" and 20.5 becomes "20.50".
            Clk(Dlg.MaxLfp, "15") : Clk(Dlg.MaxRgp, "20.5")
            Assert.Equal({"15.00", "20.50"}, {Dlg.MaxLft.Text, Dlg.MaxRgt.Text})
            Clk(Dlg.GrpTmp, PntHnd)
            Assert.Equal("TempPointGroup", Dlg.GrpLst.Text) : Dlg.Close()
        End Using
    End Sub
#End Region

#Region " Surfaces "
    ' TbrGra draws the stage-volume graph block at the picked point.
    <Fact>
    Public Sub PlcVolumes_GraphAtPickedPoint()
        Dim PlnLst As New List(Of String)
        For Each HlfSid In {5, 10}
            ' Each unit-square corner is scaled by HlfSid about 75300,9000. This gives a 10-unit
            ' square at elevation 10 and a 20-unit square at elevation 15.
            PlnLst.Add(AddPln(HlfSid + 5, True, {New Point2d(-1, -1), New Point2d(1, -1), New Point2d(1, 1), New Point2d(-1, 1)}.Select(Function(c) New Point2d(75300 + c.X * HlfSid, 9000 + c.Y * HlfSid)).ToArray))
        Next
        Using Dlg As New TorneTix.PlcVolumes : Dlg.Show()
            Dlg.TbrMth.Text = "ContourArea"
            ' The handles joined by spaces answer a single selection prompt.
            Clk(Dlg.SelPol, String.Join(" ", PlnLst))
            Clk(Dlg.TbrGra, "75400,9000") : Dlg.Close()
        End Using
        ' Exactly one non-erased block reference may sit at the picked point, namely the graph.
        Assert.Single(Db.StubObjects().OfType(Of BlockReference), Function(r) Not r.IsErased AndAlso r.Position = New Point3d(75400, 9000, 0))
    End Sub

    <Fact>
    Public Sub SurMassPoints_ClassesFilesAndPicks()
        Dim LasFil As String = TmpFil("b1mas.las"), ExtFil As String = TmpFil("b1mas.asc")
        Dim LasWrt As New LASzip.Net.laszip()
        ' The record count is set before open_writer, so the header holds one point. False asks
        ' LASzip for an uncompressed file.
        LasWrt.header.number_of_point_records = 1 : LasWrt.open_writer(LasFil, False)
        LasWrt.set_coordinates({75000.0, 10000.0, 1.0}) : LasWrt.write_point() : LasWrt.close_writer()
        Using Dlg As New TorneTix.SurMassPoints : Dlg.Show()
            Dlg.ClaRes.PerformClick()
            ' Lists the indexes of rows 0–255 whose first cell is checked, one row per class
            ' value.
            Dim ClaOn = Function() Enumerable.Range(0, 256).Where(Function(i) CBool(Dlg.ClaGrd(0, i).Value)).ToArray
            Assert.Equal({2}, ClaOn())
            ' Inverting the single reset class leaves 255 checked, and ClaAll checks all 256.
            Dlg.ClaInv.PerformClick() : Assert.Equal(255, ClaOn().Length)
            Dlg.ClaAll.PerformClick() : Assert.Equal(256, ClaOn().Length)
            Answering("Select Data Files", LasFil, AddressOf Dlg.TbrOpn.PerformClick)
            ' The grid row shows the file name without its folder.
            Assert.Equal("b1mas.las", CStr(Dlg.PrcGrd("FilNam", 0).Value))
            Assert.True(Dlg.ClaFrm.Enabled)
            PickSys("UTM84-33N", AddressOf Dlg.TbrSys.PerformClick)
            Assert.Equal("UTM84-33N", CStr(Dlg.PrcGrd("CrdSys", 0).Value))
            Dlg.TbrNew.PerformClick() : Assert.Equal(0, Dlg.PrcGrd.RowCount)
            Dlg.OutFil.Checked = True : Dlg.ExtGrd.Checked = True
            Answering("Specify Output File", ExtFil, AddressOf Dlg.ExtSel.PerformClick)
            Assert.Equal(ExtFil, Dlg.ExtFil.Text)
            Dlg.BndApp.Checked = True
            ' The closed three-vertex polyline is picked as the boundary after BndApp is checked.
            Clk(Dlg.BndSel, AddPln(0, True, New Point2d(75000, 10000), New Point2d(75010, 10000), New Point2d(75010, 10010)))
            ' The private field BndPts is read by reflection, so this line depends on that field's
            ' name and its List(Of Point3d) type.
            Assert.NotEmpty(CType(GetType(TorneTix.SurMassPoints).GetField("BndPts", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dlg), List(Of Point3d))) : Dlg.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SurIntervalPicks()
        Using Dlg As New TorneTix.SurDrape : Dlg.Show()
            Clk(Dlg.IntPik, "2.345")
            ' The expected text uses the current culture's "n2" format, so the check does not
            ' depend on the decimal separator.
            Assert.Equal((2.345).ToString("n2"), Dlg.IntVal.Text) : Dlg.Close()
        End Using
        Using Dlg As New TorneTix.SurGradePath : Dlg.Show()
            Dlg.MthPol.Checked = True : Clk(Dlg.HorPik, "4")
            Assert.Equal(4D, Dlg.HorVal.Value) : Dlg.Close()
        End Using
        Using Dlg As New TorneTix.SurGridCreate : Dlg.Show()
            ' Unlike the other picks, the cell size keeps the typed "12.6" as entered.
            Clk(Dlg.TarPik, "12.6")
            Assert.Equal("12.6", Dlg.CelSiz.Text)
            ' The single-surface tab and its export option are set before ExtSel is clicked.
            Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("SngPag") : Dlg.SngExt.Checked = True
            Dim ExtFil As String = TmpFil("b1grd.asc")
            Answering("Specify Target File", ExtFil, AddressOf Dlg.ExtSel.PerformClick)
            Assert.Equal(ExtFil, Dlg.ExtFil.Text)
            Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("MulPag")
            Dlg.LayAll.PerformClick()
            Assert.Equal(Dlg.LayLst.Items.Count, Dlg.LayLst.CheckedItems.Count)
            ' The folder is preset because the folder browser keeps the folder it was given, and
            ' OK must leave this text unchanged.
            Dlg.MulFol.Text = TmpDir
            FolderOk(AddressOf Dlg.FolSel.PerformClick)
            Assert.Equal(TmpDir, Dlg.MulFol.Text) : Dlg.Close()
        End Using
    End Sub

    ' Grid to TIN (SrcGrd, TarTin) and back (SrcTin, TarGrd), TIN to points (TarCsv); MulAdd lists a file, MulClr empties the list.
    <Fact>
    Public Sub SurConvert_FormatButtonsAndFiles()
        ' All three paths are cleared by TmpFil, so File.Exists below proves the conversion wrote
        ' GrdFil.
        Dim SrcFil As String = TmpFil("b1cnv.asc"), TinFil As String = TmpFil("b1cnv.mst"), GrdFil As String = TmpFil("b1cnv2.asc")
        File.WriteAllText(SrcFil, AscTxt)
        Using Dlg As New TorneTix.SurConvert : Dlg.Show()
            Dlg.SrcGrd.PerformClick() : Dlg.TarTin.PerformClick()
            Dlg.SrcFil.Text = SrcFil
            Answering("Specify Target File", TinFil, AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal(TinFil, Dlg.TarFil.Text)
            Dlg.Accept.PerformClick()
        End Using
        ' The arrays start as Nothing because ReadTinFile fills them through ByRef parameters.
        Dim TinHed As TorneTix.TinSupport.OldHeader, TinEdg() As TorneTix.TinSupport.TinEdge = Nothing, TinTri() As TorneTix.TinSupport.TinTriangle = Nothing, TinPts() As Point3d = Nothing
        Assert.True(TorneTix.ComSurFileIO.ReadTinFile(TinFil, TinHed, TinEdg, TinTri, TinPts, False))
        ' Four points come from the 2 × 2 grid, one per value.
        Assert.Equal(4, TinPts.Length)
        Using Dlg As New TorneTix.SurConvert : Dlg.Show()
            Dlg.SrcTin.PerformClick() : Dlg.TarGrd.PerformClick()
            ' The target is typed directly instead of being picked.
            Dlg.SrcFil.Text = TinFil : Dlg.TarFil.Text = GrdFil
            Dlg.Accept.PerformClick()
        End Using
        Assert.True(File.Exists(GrdFil))
        Dim CsvFil As String = TmpFil("b1cnv.csv")
        Using Dlg As New TorneTix.SurConvert : Dlg.Show()
            Dlg.SrcTin.PerformClick() : Dlg.TarCsv.Checked = True
            Dlg.SrcFil.Text = TinFil : Dlg.TarFil.Text = CsvFil
            Dlg.Accept.PerformClick()
        End Using
        ' Spaces are removed before comparing. The top-right value 4 is expected at 75005,205,
        ' which is xllcorner plus one cell of 5 in each direction.
        Assert.Contains(File.ReadAllLines(CsvFil), Function(l) l.Replace(" ", "") = "75005,205,4")
        Using Dlg As New TorneTix.SurConvert : Dlg.Show()
            Answering("Select Data Files", SrcFil, AddressOf Dlg.MulAdd.PerformClick)
            Assert.Equal("b1cnv.asc", CStr(Dlg.MulGrd(0, 0).Value))
            ' The grid's new-row placeholder is excluded from the count.
            Dlg.MulClr.PerformClick() : Assert.Equal(0, Dlg.MulGrd.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Dlg.OutFol.Text = TmpDir
            FolderOk(AddressOf Dlg.MulSel.PerformClick)
            Assert.Equal(TmpDir, Dlg.OutFol.Text) : Dlg.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SurFileExport_SelectAllNoneAndFolder()
        ' A 10-unit square with elevation rising from 1 to 2 gives the lists at least one TIN.
        Flat("B1EXP", 75000, 11000, 10, 1, 2)
        Using Dlg As New TorneTix.SurFileExport : Dlg.Show()
            Dlg.TinAll.PerformClick() : Dlg.GrdAll.PerformClick()
            Assert.Equal({Dlg.TinLst.Items.Count, Dlg.GrdLst.Items.Count}, {Dlg.TinLst.SelectedItems.Count, Dlg.GrdLst.SelectedItems.Count})
            Dlg.TinNon.PerformClick() : Dlg.GrdNon.PerformClick()
            Assert.Equal({0, 0}, {Dlg.TinLst.SelectedItems.Count, Dlg.GrdLst.SelectedItems.Count})
            Dlg.FolNam.Text = TmpDir
            FolderOk(AddressOf Dlg.FolSel.PerformClick)
            Assert.Equal(TmpDir, Dlg.FolNam.Text) : Dlg.Close()
        End Using
    End Sub

    ' Cut empties a cell, paste puts the value back elsewhere; copy leaves the source as it is.
    <Fact>
    Public Sub SurGridEdit_CutCopyPaste()
        Dim SrcFil As String = TmpFil("b1edt.asc")
        File.WriteAllText(SrcFil, AscTxt)
        Using Dlg As New TorneTix.SurGridEdit : Dlg.Show()
            ' After loading, row 0 holds 3 and 4, and row 1 holds 1 and 2.
            Answering("Open Source File", SrcFil, AddressOf Dlg.FilLod.PerformClick)
            Dlg.WrkGrd.ClearSelection() : Dlg.WrkGrd.Item(0, 0).Selected = True
            ' Cutting column 0, row 0 empties the cell that held 3.
            Dlg.ClpCut.PerformClick()
            Assert.Null(Dlg.WrkGrd.Item(0, 0).Value)
            Dlg.WrkGrd.CurrentCell = Dlg.WrkGrd.Item(1, 1)
            Dlg.ClpPst.PerformClick()
            ' Pasting at column 1, row 1 replaces the 1 there with the cut 3.
            Assert.Equal(3.0, CDbl(Dlg.WrkGrd.Item(1, 1).Value))
            Dlg.WrkGrd.ClearSelection() : Dlg.WrkGrd.Item(1, 0).Selected = True
            ' Copying the 4 at column 1, row 0 and pasting it at column 0, row 0 must leave 4 in
            ' both cells.
            Dlg.ClpCpy.PerformClick()
            Dlg.WrkGrd.CurrentCell = Dlg.WrkGrd.Item(0, 0)
            Dlg.ClpPst.PerformClick()
            Assert.Equal({4.0, 4.0}, {CDbl(Dlg.WrkGrd.Item(0, 0).Value), CDbl(Dlg.WrkGrd.Item(1, 0).Value)}) : Dlg.Close()
        End Using
    End Sub

    ' CelPik: the two picks give the cell size; TarSel names the target.
    <Fact>
    Public Sub SurGridRecon_CellPickAndTarget()
        Dim TarFil As String = TmpFil("b1rec.asc")
        Using Dlg As New TorneTix.SurGridRecon : Dlg.Show()
            Dlg.IgnZer.Checked = False
            Clk(Dlg.ObjSel, AddEnt(New DBPoint(New Point3d(75000, 12000, 1))) & " " & AddEnt(New DBPoint(New Point3d(75040, 12030, 2))))
            ' The picks are 4 apart in X and 3 apart in Y, giving a width of "4.00" and a height
            ' of "3.00".
            Clk(Dlg.CelPik, "75000,12000", "75004,12003")
            ' (Mono's NumericUpDown keeps Value at 0 for Text set in code, so the counts stay empty here.)
            Assert.Equal({"4.00", "3.00"}, {Dlg.CelWid.Text, Dlg.CelHgt.Text})
            Answering("Specify Target File", TarFil, AddressOf Dlg.TarSel.PerformClick)
            Assert.Equal(TarFil, Dlg.TarFil.Text) : Dlg.Close()
        End Using
    End Sub

    ' PikGrd adds the grid nodes of a window (3 x 2), PikObj a polyline's vertices (3 more).
    <Fact>
    Public Sub SurSpotAnno_GridAndObjectPoints()
        Dim PlnHnd As String = AddPln(0, False, New Point2d(75100, 13000), New Point2d(75110, 13000), New Point2d(75110, 13010))
        Using Dlg As New TorneTix.SurSpotAnno : Dlg.Show()
            Dlg.MthGrd.Checked = True : Dlg.GrdXin.Text = "10" : Dlg.GrdYin.Text = "10"
            ' With 10-unit spacing, a 20 × 10 window has nodes at X 75000, 75010 and 75020 and at
            ' Y 13000 and 13010, which makes 6 points.
            Clk(Dlg.PikGrd, "75000,13000", "75020,13010")
            Assert.Equal("Method (6) Points", Dlg.MthFrm.Text)
            ' The polyline's 3 vertices are added to the 6 grid points, so the count becomes 9.
            Dlg.MthObj.Checked = True : Clk(Dlg.PikObj, PlnHnd)
            Assert.Equal("Method (9) Points", Dlg.MthFrm.Text) : Dlg.Close()
        End Using
    End Sub

    ' ExtSel names the TIN's export file.
    <Fact>
    Public Sub SurTinCreate_ExportFileChosen()
        Dim ExtFil As String = TmpFil("b1tin.mst")
        Using Dlg As New TorneTix.SurTinCreate : Dlg.Show()
            ' StoExt is checked before ExtSel, so the export file can be chosen.
            Dlg.StoExt.Checked = True
            Answering("Specify Target File", ExtFil, AddressOf Dlg.ExtSel.PerformClick)
            Assert.Equal(ExtFil, Dlg.ExtFil.Text) : Dlg.Close()
        End Using
    End Sub
#End Region

End Class
