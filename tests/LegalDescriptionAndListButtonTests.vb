Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>Buttons of the legal description dialogs and of the alignment, layer, borehole, map, surface, parcel, point and report dialogs (picks, lists, files, clipboard, grid outputs), clicked behind their licence checks.</summary>
Public Class LegalDescriptionAndListButtonTests

    ''' <summary>
    ''' CreateDirectory returns the existing folder if there is one, so repeated runs share the same
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly TmpDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "LegalDescriptionAndListButtonTests")).FullName

    ''' <summary>
    ''' The courses are north 100, east 50 (S 90° E) and south 100. Parsed, they give four grid
    ''' rows: the POB row plus one row per course.
    ''' </summary>
    Private Const LegTxt As String = "THENCE N 00°00'00"" E 100.00 FEET; THENCE S 90°00'00"" E 50.00 FEET; THENCE S 00°00'00"" W 100.00 FEET TO THE POINT OF BEGINNING."

    ''' <summary>
    ''' The entity is registered with the transaction before commit, so it is written to model
    ''' space. It is returned so callers can use its ObjectId.
    ''' </summary>
    Private Shared Function AddEnt(Of T As Entity)(ByVal NewEnt As T) As T
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt
    End Function

    ' The objects a job adds to the drawing.
    Private Shared Function Added(Of T)(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of T)
        ' The existing ids are snapshotted before the job runs, so anything already present is
        ' excluded from the result.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(JobAct, LinArr)
        ' Erased objects are skipped, so anything the job creates and then deletes is not counted.
        ' OfType keeps only the requested type.
        Return Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId) AndAlso Not o.IsErased).OfType(Of T).ToList()
    End Function

    ' Runs the job answering each visible form that fits with the answer, by a timer.
    Private Shared Sub Answer(ByVal FrmFit As Func(Of Form, Boolean), ByVal FrmAns As Action(Of Form), ByVal JobAct As Action)
        ' The 250 ms timer ticks even inside modal loops the job opens, because each loop pumps
        ' the form's messages.
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            ' ToArray collects the matching visible forms before any is answered, because an
            ' answer may close a form and change OpenForms.
            AddHandler AnsTmr.Tick, Sub(s, e) Array.ForEach(Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso FrmFit(f)).ToArray(), FrmAns)
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

    ' Runs the job answering InputWindow's box (prompt, text box, OK, Cancel) with the text.
    Private Shared Sub Typing(ByVal InpTxt As String, ByVal JobAct As Action)
        ' A form is recognised by its shape: four controls, exactly one of which is a text box.
        Answer(Function(f) f.Controls.Count = 4 AndAlso f.Controls.OfType(Of TextBox).Count = 1,
               Sub(f)
                   f.Controls.OfType(Of TextBox).Single().Text = InpTxt
                   f.AcceptButton.PerformClick()
               End Sub, JobAct)
    End Sub

    Private Shared Sub SetUtm(ByVal SysCod As String)
        ' The code is set through RunJob. Tests call this again with an empty code afterwards.
        RunJob(Sub() Project.DwgCodeSet(SysCod))
        ' The alternate system is fixed to LL84, which the alternate list's "LL84 North" and "LL84
        ' East" headers reflect.
        SupExtRegistry.RegPutValue("MapWorks", "PrjAltCrd", "AltSys", "LL84")
    End Sub

    Private Shared Function NewFile(ByVal FilNam As String) As String
        Dim FilPth As String = Path.Combine(TmpDir, FilNam)
        ' Any leftover file is deleted, so the assertions read only what this run wrote.
        If File.Exists(FilPth) Then File.Delete(FilPth)
        Return FilPth
    End Function

    ' A legal description dialog with the three courses read into its grid.
    Private Shared Function LegDlg() As ParLegReader
        Dim Dlg As New ParLegReader
        Dlg.Show()
        Dlg.DesRaw.Text = LegTxt
        Dlg.PrcTxt.PerformClick()
        Return Dlg
    End Function

    ' A legal description writer that has described the parcel of the name, made of the boundary.
    Private Shared Function ParDlg(ByVal ParNam As String, ByVal BndPln As Polyline) As ParLegWriter
        ' The boundary is appended first so that it has an ObjectId to attach to the parcel.
        AddEnt(BndPln)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The parcel gets the description "Lot " plus its name and is committed before the
            ' dialog opens.
            Parcels.AddByName(ParNam, "Lot " & ParNam)
            Parcels.ObjectAdd(ParNam, BndPln.ObjectId)
            Trn.Commit()
        End Using
        Dim Dlg As New ParLegWriter
        Dlg.Show()
        Dlg.ParMul.Checked = True
        Dlg.ParLst.ClearSelected()
        ' Only this parcel is selected. IndexOf returns -1 if the name is not listed, and then
        ' SetSelected throws.
        Dlg.ParLst.SetSelected(Dlg.ParLst.Items.IndexOf(ParNam), True)
        ' The dialog stays open for the caller, which disposes it with a Using.
        RunJob(Sub() Dlg.ParPrc.PerformClick())
        Return Dlg
    End Function

#Region "Legal descriptions (ParLegReader)"

    <Fact>
    Public Sub ParLegReader_DesPasReadsTheClipboardAndDesClrEmptiesBoth()
        Using Dlg As New ParLegReader
            Dlg.Show()
            Clipboard.SetText(LegTxt)
            Dlg.DesPas.PerformClick()
            Assert.Equal(4, Dlg.WrkGrd.RowCount)
            ' The grid indexer is (column, row), so this is column 0 of row 2: the second course's
            ' bearing, S 90°00'00" E written compactly.
            Assert.Equal("S900000E", Dlg.WrkGrd(0, 2).Value)
            Dlg.DesClr.PerformClick()
            Assert.Equal("", Dlg.DesRaw.Text)
            Assert.Equal("", Dlg.DesTxt.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_DesSavWritesTheTextThatDesOpnReadsBack()
        Dim TxtFil As String = NewFile("legal.txt")
        Using Dlg As ParLegReader = LegDlg()
            ' The file dialog titled "Save Document" is answered with the path.
            Answering("Save Document", TxtFil, Sub() Dlg.DesSav.PerformClick())
        End Using
        Assert.Contains("E 50.00 FEET; THENCE S 00", File.ReadAllText(TxtFil))
        Using Dlg As New ParLegReader
            Dlg.Show()
            Answering("Open Document", TxtFil, Sub() Dlg.DesOpn.PerformClick())
            ' After opening, the form's caption ends with the opened path in brackets.
            Assert.EndsWith("[" & TxtFil & "]", Dlg.Text)
            Assert.Equal(File.ReadAllText(TxtFil).Trim(), Dlg.DesRaw.Text.Trim())
            Assert.Equal(4, Dlg.WrkGrd.RowCount)
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_SclDisScalesDistancesAndCalResMovesTheCoordinates()
        Using Dlg As ParLegReader = LegDlg()
            ' "* 2" multiplies every distance, so the first course becomes 200.
            Typing("* 2", Sub() Dlg.SclDis.PerformClick())
            Assert.Equal(200.0, CDbl(Dlg.WrkGrd(1, 1).Value), 6)
            ' Coordinates change only on recalculation: 5000 N + 200, then 100 E.
            Assert.Equal(5100.0, CDbl(Dlg.WrkGrd(3, 1).Value), 6)
            Dlg.CalRes.PerformClick()
            ' After CalRes, row 1 northing is 5000 + 200 = 5200 and row 3 easting is 10000 + 2 ×
            ' 50 = 10100.
            Assert.Equal(5200.0, CDbl(Dlg.WrkGrd(3, 1).Value), 6)
            Assert.Equal(10100.0, CDbl(Dlg.WrkGrd(4, 3).Value), 6)
            ' The doubled legs run 200 north, 100 east and 200 south, so the traverse ends 100
            ' east of the POB.
            Assert.Equal("100.0000", Dlg.CloEas.Text)
            ' The factor is remembered in the registry, so it is reset to "* 1.0" for the tests
            ' that run later.
            SupExtRegistry.RegPutValue("MapWorks", "ParLegRed", "AppFac", "* 1.0")
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_CrvDmsGivesDecimalDeltaAndCrvCalTheRowBulge()
        Using Dlg As New ParLegReader
            Dlg.Show()
            Dlg.DesRaw.Text = "THENCE N 00°00'00"" E 100.00 FEET; THENCE ALONG A CURVE TO THE RIGHT HAVING A RADIUS OF 100.00 FEET AND AN ARC LENGTH OF 78.54 FEET;"
            Dlg.PrcTxt.PerformClick()
            ' A straight course's bulge cell is grayed and leaves the curve panel off.
            Dlg.WrkGrd.CurrentCell = Dlg.WrkGrd(2, 1)
            Assert.False(Dlg.CrvLyo.Enabled)
            Dlg.WrkGrd.CurrentCell = Dlg.WrkGrd(2, 2)
            Assert.True(Dlg.CrvLyo.Enabled)
            ' Read as DDD.MMSS, 45.3000 is 45°30', which is 45.5 decimal degrees.
            Typing("45.3000", Sub() Dlg.CrvDms.PerformClick())
            Assert.Equal(45.5, Dlg.FDA.Text.ToDouble, 9)
            Dlg.CmdLst.Text = "Delta, Radius"
            Dlg.FRD.Text = "100"
            Dlg.CrvCal.PerformClick()
            ' The bulge is tan(Δ/4), which here is tan(11.375°).
            Assert.Equal(Math.Tan(45.5 / 4 * Math.PI / 180), CDbl(Dlg.WrkGrd(2, 2).Value), 9)
            ' The chord is 2R·sin(Δ/2), that is 200·sin(22.75°), about 77.34.
            Assert.Equal(200 * Math.Sin(45.5 / 2 * Math.PI / 180), Dlg.FCL.Text.ToDouble, 6)
        End Using
    End Sub

    ' The shared grid outputs, run once here: clipboard, Excel, Word, file and drawing table.
    <Fact>
    Public Sub ParLegReader_ResCpyPutsTheGridOnTheClipboard()
        Using Dlg As ParLegReader = LegDlg()
            Dlg.ResCpy.PerformClick()
        End Using
        ' Splitting on either line ending and dropping empty entries makes the count independent
        ' of the clipboard's newline style.
        Dim ClpLin = Clipboard.GetText().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Bearing" & vbTab & "Distance" & vbTab & "Bulge" & vbTab & "Northing" & vbTab & "Easting" & vbTab & "Description", ClpLin(0))
        ' One header line plus the four grid rows.
        Assert.Equal(5, ClpLin.Length)
        Assert.EndsWith("POB", ClpLin(1))
    End Sub

    <Fact>
    Public Sub ParLegReader_ResExlAndResWrdOpenTheGridPageInExcelAndWord()
        Using Dlg As ParLegReader = LegDlg()
            Dlg.ResExl.PerformClick()
            Dim ExlSht = Office.ExcelApplication.Running.ActiveWorkbook.Worksheets.Item(1)
            ' Cells are read as (row, column). The header is in A1, POB sits in the Description
            ' column of row 2, and row 4 holds the second course.
            Assert.Equal({"Bearing", "POB", "S900000E"}, {ExlSht.GetCell(1, 1), ExlSht.GetCell(2, 6), ExlSht.GetCell(4, 1)})
            ' Word's stand-in keeps no documents: the page handed to it is read back.
            Dim OldFil = Directory.GetFiles(Path.GetTempPath(), Dlg.Text & " *.htm")
            Dlg.ResWrd.PerformClick()
            Dim PagFil = Directory.GetFiles(Path.GetTempPath(), Dlg.Text & " *.htm").Except(OldFil).Single()
            Assert.Contains("S900000E", New Office.WordApplication().Documents.Open(PagFil).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_ResSavWritesTheGridFile()
        Dim CsvFil As String = NewFile("legal.csv")
        Using Dlg As ParLegReader = LegDlg()
            ' The save dialog's title is "Save " followed by the form's caption.
            Answering("Save " & Dlg.Text, CsvFil, Sub() Dlg.ResSav.PerformClick())
        End Using
        Dim CsvLin = File.ReadAllLines(CsvFil)
        Assert.Equal(5, CsvLin.Length)
        Assert.StartsWith("Bearing,Distance", CsvLin(0))
    End Sub

    <Fact>
    Public Sub ParLegReader_ResTblDrawsTheGridAtThePickedPoint()
        Dim NewTbl As List(Of Table) = Nothing
        Using Dlg As ParLegReader = LegDlg()
            ' The string answers the insertion point, and the next assertions expect the table
            ' placed exactly there.
            NewTbl = Added(Of Table)(Sub() Dlg.ResTbl.PerformClick(), "85000,100")
        End Using
        Dim GrdTbl = NewTbl.Single()
        Assert.Equal(New Point3d(85000, 100, 0), GrdTbl.Position)
        ' The header sits on table row 1, so the second course's bearing falls on row 4.
        Assert.Equal("Bearing", GrdTbl.Cells(1, 0).TextString)
        Assert.Equal("S900000E", GrdTbl.Cells(4, 0).TextString)
    End Sub

#End Region

#Region "Picks"

    ' In each of the three dialogs the alignment picked in the drawing becomes the choice.
    <Fact>
    Public Sub AliBlkPlace_AliLabEdges_AliSample_AliPikChoosesThePickedAlignment()
        For Each Dlg As Form In {New AliBlkPlace, New AliLabEdges, New AliSample}
            ' Prefixing the form's Name keeps the three alignment names distinct. Each name's
            ' length also becomes the alignment's y coordinate.
            Dim AliNam As String = "B3" & Dlg.Name
            ' HorOid's handle is what the pick is answered with.
            Dim AliOid = Alignments.CreateFromPoly({New Vertex3d(New Point3d(85000, AliNam.Length, 0), 0), New Vertex3d(New Point3d(85100, AliNam.Length, 0), 0)}.ToList(), AliNam, 0).HorOid
            Dlg.Show()
            Dim AliLst As ComboBox = Dlg.Controls.Find("AliLst", True).Single()
            ' Clearing the selection first proves that the text shown afterwards comes from the
            ' pick.
            AliLst.SelectedIndex = -1
            RunJob(Sub() CType(Dlg.Controls.Find("AliPik", True).Single(), Button).PerformClick(), AliOid.Handle.ToString())
            Assert.Equal(AliNam, AliLst.Text)
            ' The forms in the array are not in a Using, so each one is disposed explicitly.
            Dlg.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub PlcShapeRead_CrdSelTakesTheSystemPicked()
        ' A target system can only be chosen in a drawing with a coordinate code.
        SetUtm("LL84")
        Using Dlg As New PlcShapeRead
            Dlg.Show()
            Dlg.CrdSys.Text = "LL84"
            ' Only a ComSysSelect form is answered. The category is chosen first, so that the grid
            ' lists that category's systems.
            Answer(Function(f) TypeOf f Is ComSysSelect,
                   Sub(f)
                       Dim SelDlg = CType(f, ComSysSelect)
                       SelDlg.CatLst.Text = Project.FindCategory("UTM84-33N")
                       ' First throws if the listed category lacks UTM84-33N.
                       SelDlg.WrkGrd.CurrentCell = SelDlg.WrkGrd(0, SelDlg.WrkGrd.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "UTM84-33N").Index)
                       SelDlg.Accept.PerformClick()
                       SelDlg.WrkGrd.Rows.Clear()
                   End Sub, Sub() Dlg.CrdSel.PerformClick())
            Assert.Equal("UTM84-33N", Dlg.CrdSys.Text)
        End Using
        ' The drawing is left without a coordinate code again.
        SetUtm("")
    End Sub

    <Fact>
    Public Sub ParLegWriter_SelGeoDescribesTheLinesFromThePickedOrigin()
        Dim LinOid = {AddEnt(New Line(New Point3d(86000, 0, 0), New Point3d(86000, 100, 0))), AddEnt(New Line(New Point3d(86000, 100, 0), New Point3d(86100, 100, 0))),
                      AddEnt(New Line(New Point3d(86100, 100, 0), New Point3d(86100, 0, 0))), AddEnt(New Line(New Point3d(86100, 0, 0), New Point3d(86000, 0, 0)))}
        Using Dlg As New ParLegWriter
            Dlg.Show()
            ' The answers in order are the four line handles as one selection, the points
            ' (86000,0) and (86000,50), and then an empty answer.
            RunJob(Sub() Dlg.SelGeo.PerformClick(), String.Join(" ", LinOid.Select(Function(l) l.Handle.ToString())), "86000,0", "86000,50", "")
            Assert.StartsWith("Legal Description", Dlg.RtfBox.Text)
            ' Splitting on the phrase and subtracting one counts its occurrences: four sides of
            ' 100.
            Assert.Equal(4, Dlg.RtfBox.Text.Split({"a distance of 100.00 feet"}, StringSplitOptions.None).Length - 1)
            ' 100 × 100 = 10000 square feet.
            Assert.Contains("containing 10000.00 square feet", Dlg.RtfBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ParLegWriter_ParPrcDescribesEachSelectedParcel()
        Dim ParNam As String = "B3" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper
        Dim BndPln As Polyline = ClosedPln(New Point2d(86500, 0), New Point2d(86500, 50), New Point2d(86550, 50), New Point2d(86550, 0))
        Using Dlg As ParLegWriter = ParDlg(ParNam, BndPln)
            Assert.Contains("Parcel: " & ParNam, Dlg.RtfBox.Text)
            ' Four sides of 50 each, enclosing 50 × 50 = 2500 square feet.
            Assert.Equal(4, Dlg.RtfBox.Text.Split({"a distance of 50.00 feet"}, StringSplitOptions.None).Length - 1)
            Assert.Contains("containing 2500.00 square feet", Dlg.RtfBox.Text)
            Assert.False(Dlg.TbrRev.Enabled)
        End Using
    End Sub

    ' A clockwise lot that closes on a quarter arc (radius 10) and starts on a compound quarter arc (radius 20).
    <Fact>
    Public Sub ParLegWriter_ParPrcCallsTheFirstCurveCompoundAfterTheClosingArc()
        Dim ParNam As String = "B3" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper
        Dim BndPln As Polyline = ClosedPln(New Point2d(86800, 300), New Point2d(86820, 320), New Point2d(86830, 290), New Point2d(86810, 290))
        ' A bulge of −tan(π/8) is a clockwise 90° arc, with radius = chord ÷ √2. Segment 0 has a
        ' chord of 20√2, giving radius 20. Segment 3, from (86810,290) back to the start, has a
        ' chord of 10√2, giving radius 10.
        BndPln.SetBulgeAt(0, -Math.Tan(Math.PI / 8)) : BndPln.SetBulgeAt(3, -Math.Tan(Math.PI / 8))
        Using Dlg As ParLegWriter = ParDlg(ParNam, BndPln)
            Assert.Contains("compound tangent curve turning to the right with a radius of 20.00", Dlg.RtfBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ParLegWriter_ActModToTheSettingsAndBackKeepsTheDescription()
        Using Dlg As New ParLegWriter
            Dlg.Show()
            Dlg.RtfBox.Text = "Lot 7 as typed"
            ' The first click goes to the settings and the second comes back, and the typed text
            ' has to survive both.
            Dlg.ActMod.PerformClick() : Dlg.ActMod.PerformClick()
            Assert.Equal("Lot 7 as typed", Dlg.RtfBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ImgWmsBuild_WinPikSetsTheWindowFromTheTwoCorners()
        Using Dlg As New ImgWmsBuild
            Dlg.Show()
            RunJob(Sub() Dlg.WinPik.PerformClick(), "87100,600", "87000,500")
            ' The corners are picked upper-right first, yet the result lists lower-left first, so
            ' WinPik orders them by their minimum and maximum.
            Assert.Equal("87000.00, 500.00 > 87100.00, 600.00", Dlg.WinRes.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PntGroupMgr_GrpNewThenPntAddAndPntRemPickedPoints()
        Dim GrpNam As String = "B3" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper
        Dim PntIds As String() = Nothing
        RunJob(Sub()
                   Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                       ' The points get eastings of 87500 and 87501 from their index. Their
                       ' handles are kept as strings to answer the picks.
                       PntIds = Points.Add({"B3A", "B3B"}.Select(Function(d, i) New SurveyPoint With {.Point = "<Auto>", .Easting = 87500 + i, .RawDescription = d}).ToList(), True, "").Select(Function(o) o.Handle.ToString()).ToArray()
                       Trn.Commit()
                   End Using
               End Sub)
        Using Dlg As New PntGroupMgr
            Dlg.Show()
            Dlg.GrpNam.Text = GrpNam : Dlg.GrpDes.Text = "B3 Group"
            Dlg.GrpNew.PerformClick()
            Assert.Equal(GrpNam, Dlg.GrpLst.SelectedItem)
            ' The answers are "Drawing", both handles, and then an empty answer.
            RunJob(Sub() Dlg.PntAdd.PerformClick(), "Drawing", String.Join(" ", PntIds), "")
            Assert.Equal({"B3A", "B3B"}, Points.GetGroup(GrpNam).Select(Function(p) p.RawDescription))
            RunJob(Sub() Dlg.PntRem.PerformClick(), "Drawing", PntIds(0), "")
            Assert.Equal({"B3B"}, Points.GetGroup(GrpNam).Select(Function(p) p.RawDescription))
            ' A transaction is opened to read the group description.
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                Assert.Equal("B3 Group", Points.GroupDescGet(GrpNam))
            End Using
        End Using
    End Sub

#End Region

#Region "Lists and files"

    <Fact>
    Public Sub AppProject_PrjRefListsANewAlignmentAndPrjZomZoomsToIt()
        Using Frm As New Form
            Dim PrjCtl As New AppProject
            Frm.Controls.Add(PrjCtl)
            Frm.Show()
            Alignments.CreateFromPoly({New Vertex3d(New Point3d(88000, 0, 0), 0), New Vertex3d(New Point3d(88200, 0, 0), 0)}.ToList(), "B3TREE", 0)
            ' The new alignment stays out of the tree until PrjRef is clicked.
            Assert.DoesNotContain(PrjCtl.PrjTre.Nodes("Alignments").Nodes.Cast(Of TreeNode), Function(n) n.Text = "B3TREE")
            PrjCtl.PrjRef.PerformClick()
            PrjCtl.PrjTre.SelectedNode = PrjCtl.PrjTre.Nodes("Alignments").Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "B3TREE")
            PrjCtl.PrjZom.PerformClick()
            ' The alignment runs from 88000 to 88200, so the view centre after zooming is 88100.
            Assert.Equal(88100.0, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView().CenterPoint.X, 3)
        End Using
    End Sub

    <Fact>
    Public Sub DisOrdByLayer_MovUpRaisesTheLayerOnePlace()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each LayNam In {"B3LAYA", "B3LAYB", "B3LAYC"} : SupExtDatabase.LayerAdd(Db, LayNam, -1) : Next
            Trn.Commit()
        End Using
        Using Dlg As New DisOrdByLayer
            Dlg.Show()
            ' The item at index 2 is captured before the move so it can be found again.
            Dim LayNam = Dlg.LayLst.Items(2)
            Dlg.LayLst.SelectedIndex = 2
            Dlg.MovUp.PerformClick()
            Assert.Equal(LayNam, Dlg.LayLst.Items(1))
            Assert.Equal(1, Dlg.LayLst.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub GeoBoreEditor_ReCalcGivesDepthAndElevationInTheGrid()
        ' Run before BlockRecByName looks up the borehole block.
        RunJob(Sub() GeoBoreSupport.CoreBlockCheck())
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BorRef = SupExtBlockRec.AddInsert(SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), SupExtDatabase.BlockRecByName(Db, MapDefault.GeoBorBlk), New Point3d(88500, 0, 50), 1, 0, Nothing)
            ' The xdata is the application name (code 1001) followed by two strings (code 1000),
            ' whose name and value are joined by the ChrW(166) character.
            SupExtEntity.XdataSet(BorRef, {1001, 1000, 1000}, {GeoBoreSupport.GeoDatNam, "NAME" & ChrW(166) & "B3BH", "COLLAR" & ChrW(166) & "50.00"})
            Dim HolDat As DataTable = GeoBoreSupport.NewBoreEmpty()
            For Each ThkVal In {1.0, 2.0} : HolDat.Rows.Add("S", "", ThkVal, 0.0, 0.0, "CL", "", "") : Next
            GeoBoreSupport.SetBoreData(BorRef.ObjectId, HolDat)
            Trn.Commit()
        End Using
        Using Dlg As New GeoBoreEditor
            Dlg.Show()
            Dlg.CorLst.SelectedItem = "B3BH"
            Dim HolDat As DataTable = Dlg.WrkGrd.DataSource
            ' The first layer is thickened from 1 to 4. Depths then accumulate to 4 and 4 + 2 = 6,
            ' and elevations are the collar of 50 minus depth: 46 and 44.
            HolDat.Rows(0)("Thick") = 4.0
            Dlg.ReCalc.PerformClick()
            Assert.Equal({4.0, 6.0}, HolDat.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Depth"))))
            Assert.Equal({46.0, 44.0}, HolDat.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Elevation"))))
        End Using
    End Sub

    <Fact>
    Public Sub MapImport_FilAddListsThePickedFileAndFilDelRemovesIt()
        Dim BlnFil As String = NewFile("b3map.bln")
        File.WriteAllText(BlnFil, "2,0,""B3""" & vbLf & "88800,0,0" & vbLf & "88810,0,0" & vbLf)
        Using Dlg As New MapImport
            Dlg.Show()
            Answering("Specify Map Files", BlnFil, Sub() Dlg.FilAdd.PerformClick())
            Assert.Equal({BlnFil}, Dlg.FilLst.Items.Cast(Of String))
            Dlg.FilLst.SelectedIndex = 0
            Dlg.FilDel.PerformClick()
            Assert.Empty(Dlg.FilLst.Items)
        End Using
    End Sub

    <Fact>
    Public Sub MapPublish_LayAllChecksEveryLayerAndTarSelTakesTheFile()
        Dim TarFil As String = NewFile("b3pub.bln")
        Using Dlg As New MapPublish
            Dlg.Show()
            ' Clearing first means LayAll is tested starting from no layers checked.
            Dlg.LayNon.PerformClick()
            Assert.Empty(Dlg.LayLst.CheckedItems)
            Dlg.LayAll.PerformClick()
            Assert.Equal(Dlg.LayLst.Items.Count, Dlg.LayLst.CheckedItems.Count)
            Answering("Specify Target File", TarFil, Sub() Dlg.TarSel.PerformClick())
            Assert.Equal(TarFil, Dlg.TarFil.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SurMultiProc_SelAllChecksEverySurface()
        Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(89000, 0, 1), New Point3d(89010, 0, 2), New Point3d(89010, 10, 3)}, "B3MUL")
        Using Dlg As New SurMultiProc
            Dlg.Show()
            ' The precondition is that at least one surface starts unchecked.
            Assert.NotEqual(Dlg.SurLst.Items.Count, Dlg.SurLst.CheckedItems.Count)
            Dlg.SelAll.PerformClick()
            Assert.Equal(Dlg.SurLst.Items.Count, Dlg.SurLst.CheckedItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ParShapeWrite_ParDetReport_ParAllChecksEveryParcel()
        For Each Dlg As Form In {New ParShapeWrite, New ParDetReport}
            Dlg.Show()
            Dim ParLst As CheckedListBox = Dlg.Controls.Find("ParLst", True).Single()
            ' ParNon clears every check first, so ParAll has to tick them all.
            CType(Dlg.Controls.Find("ParNon", True).Single(), Button).PerformClick()
            Assert.Empty(ParLst.CheckedItems)
            CType(Dlg.Controls.Find("ParAll", True).Single(), Button).PerformClick()
            Assert.Equal(ParLst.Items.Count, ParLst.CheckedItems.Count)
            Dlg.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub PntFileCompare_OneSelAndTwoSelTakeThePickedFiles()
        Dim OneFil As String = NewFile("b3one.txt"), TwoFil As String = NewFile("b3two.txt")
        ' Both files get the same line, so only the chosen paths are being tested.
        File.WriteAllText(OneFil, "1,100,200,10,IP") : File.WriteAllText(TwoFil, "1,100,200,10,IP")
        Using Dlg As New PntFileCompare
            Dlg.Show()
            Answering("Select Point File", OneFil, Sub() Dlg.OneSel.PerformClick())
            Answering("Select Point File", TwoFil, Sub() Dlg.TwoSel.PerformClick())
            Assert.Equal(OneFil, Dlg.OneFil.Text)
            Assert.Equal(TwoFil, Dlg.TwoFil.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SurMultiProc_FolSelTakesTheFolderPicked()
        Dim OutDir As String = Directory.CreateDirectory(Path.Combine(TmpDir, "out")).FullName
        Using Dlg As New SurMultiProc
            Dlg.Show()
            Dlg.PrcExp.Checked = True
            Dlg.OutFol.Text = TmpDir
            ' Mono's folder tree: Desktop > My Computer > / > each folder of the path.
            Answer(Function(f) f.Text = "Browse For Folder",
                   Sub(f)
                       Dim FolTre = f.Controls.OfType(Of TreeView).Single()
                       Dim FolNod = FolTre.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) CStr(n.Tag) = "MyComputer://")
                       ' The segments are "/" followed by each folder name. Skip(1) drops the
                       ' empty piece before the leading slash.
                       For Each FolSeg In {"/"}.Concat(OutDir.Split("/"c).Skip(1))
                           ' Each node is expanded before its children are searched.
                           FolNod.Expand()
                           FolNod = FolNod.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = FolSeg OrElse CStr(n.Tag) = FolSeg)
                       Next
                       FolTre.SelectedNode = FolNod
                       f.AcceptButton.PerformClick()
                   End Sub, Sub() Dlg.FolSel.PerformClick())
            ' The trailing slash is trimmed before comparing.
            Assert.Equal(OutDir, Dlg.OutFol.Text.TrimEnd("/"c))
        End Using
    End Sub

#End Region

#Region "Clipboard and lists of the reports"

    <Fact>
    Public Sub SurDataReport_CpyClpCopiesTheStatistics()
        ' Four points at elevations 10 and 20, so the statistics report 4 points and a maximum of
        ' 20.00.
        Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(89200, 0, 10), New Point3d(89210, 0, 10), New Point3d(89210, 10, 20), New Point3d(89200, 10, 20)}, "B3REP")
        Using Dlg As New SurDataReport
            Dlg.Show()
            Dlg.SurNam.SelectedIndex = Dlg.SurNam.Items.IndexOf("B3REP")
            Dlg.CpyClp.PerformClick()
        End Using
        ' The statistics are copied as name, tab, value lines.
        Assert.Contains("NumberOfPoints" & vbTab & "4" & Environment.NewLine, Clipboard.GetText())
        Assert.Contains("MaxElevation" & vbTab & "20.00" & Environment.NewLine, Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub SecReview_CpyClpCopiesTheOffsetRows()
        Using Rev As New SecReview
            Rev.Show()
            ' The rows as StationFill lists them: layer, offset, elevation.
            Rev.OfsGrd.Rows.Add(New Object() {"B3GND", "-5.00", "3.00"})
            Rev.OfsGrd.Rows.Add(New Object() {"B3GND", "5.00", "7.00"})
            Rev.CpyClp.PerformClick()
        End Using
        ' Each grid row becomes one tab-separated line.
        Assert.Equal({"B3GND" & vbTab & "-5.00" & vbTab & "3.00", "B3GND" & vbTab & "5.00" & vbTab & "7.00"}, Clipboard.GetText().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub PrjAltList_CpyClpAndSavFilGiveTheListAndLstClrEmptiesIt()
        SetUtm("UTM84-33N")
        Dim LstFil As String = NewFile("b3alt.csv")
        Using Dlg As New PrjAltList
            Dlg.Show()
            ' Easting 500000 at northing 0 in zone 33N lies on the equator at 15° east, which the
            ' LL84 columns show below.
            RunJob(Sub() Dlg.PikPnt.PerformClick(), "500000,0", "")
            Dlg.CpyClp.PerformClick()
            Dim ClpLin = Clipboard.GetText().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("Id,North,East,LL84 North,LL84 East", ClpLin(0))
            Assert.EndsWith(",0.00000000,15.00000000", ClpLin(1))
            Answering("Save Coordinate List", LstFil, Sub() Dlg.SavFil.PerformClick())
            ' The saved file holds exactly the lines that were copied.
            Assert.Equal(ClpLin, File.ReadAllLines(LstFil))
            Dlg.LstClr.PerformClick()
            Assert.Equal(0, Dlg.PntGrd.RowCount)
        End Using
        SetUtm("")
    End Sub

    <Fact>
    Public Sub PrjCursorTrack_CpyClpCopiesTheHoveredPoint()
        SetUtm("UTM84-33N")
        Using Frm As New Form, Trk As New PrjCursorTrack
            Frm.Controls.Add(Trk)
            Frm.Show()
            ' The hover places the cursor at (500000,0) in UTM84-33N.
            SupExtEditor.ActEdt.StubHover(New Point3d(500000, 0, 0), Nothing)
            Trk.CpyClp.PerformClick()
        End Using
        SetUtm("")
        Dim ClpFld = Clipboard.GetText().Split(ControlChars.Tab)
        ' Six tab-separated fields: index 1 holds the easting and index 3 the longitude of 15°.
        Assert.Equal(6, ClpFld.Length)
        Assert.Equal("500000.000", ClpFld(1))
        Assert.Equal("15.00000000", ClpFld(3))
    End Sub

#End Region

End Class
