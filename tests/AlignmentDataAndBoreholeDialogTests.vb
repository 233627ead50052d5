Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The alignment, slope line, DMS, curve, map settings, import, figure subdivision, extended data, map export, borehole and image dialogs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class AlignmentDataAndBoreholeDialogTests

    ' Adds a line to model space and returns its handle text.
    Private Shared Function AddLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As String
        ' Committing before the handle is returned lets a later step feed that handle to a pick
        ' prompt.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            ' Model space is opened for write because AppendEntity changes the block table record.
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim NewLin As New Line(BegPnt, EndPnt)
            MdlSpc.AppendEntity(NewLin)
            ' AddNewlyCreatedDBObject ties the new line to the transaction, so the commit below
            ' keeps it.
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
            Return NewLin.Handle.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Degrees, minutes and seconds convert as D + M/60 + S/3600, with the sign of the degrees
    ''' applied to the whole. 45 + 30/60 + 36/3600 = 45.51, so -45 gives -45.51, and 10°15'00" gives
    ''' 10 + 0.25 = 10.25.
    ''' </summary>
    <Fact>
    Public Sub GenDmsConv_DmsToDecimal_KeepsSignOfDegrees()
        Using Frm As New Form, Pnl As New TorneTix.GenDmsConv
            ' The panel is hosted in a shown form so its controls exist and can be selected, which
            ' PerformClick needs before it raises Click.
            Frm.Controls.Add(Pnl) : Frm.Show()
            Pnl.DmsLad.Value = -45 : Pnl.DmsLam.Value = 30 : Pnl.DmsLas.Value = 36
            Pnl.DmsLod.Value = 10 : Pnl.DmsLom.Value = 15 : Pnl.DmsLos.Value = 0
            Pnl.DmsCnv.PerformClick()
            Assert.Equal(-45.51, CDbl(Pnl.DmsLat.Text), 8)
            Assert.Equal(10.25, CDbl(Pnl.DmsLon.Text), 8)
        End Using
    End Sub

    ''' <summary>
    ''' This reverses the test above. 0.51 × 60 = 30.6 gives 30 minutes, and 0.6 × 60 = 36 gives the
    ''' seconds, so 45.51 reads 45°30'36". The minus sign of -10.25 stays on the degrees.
    ''' </summary>
    <Fact>
    Public Sub GenDmsConv_DecimalToDms()
        Using Frm As New Form, Pnl As New TorneTix.GenDmsConv
            Frm.Controls.Add(Pnl) : Frm.Show()
            ' The decimal inputs sit on another tab page, reached as the parent of BotLyo, and
            ' that page is selected before values are entered.
            Pnl.TabCon.SelectedTab = CType(Pnl.BotLyo.Parent, TabPage)
            Pnl.DecLad.Value = 45.51D : Pnl.DecLod.Value = -10.25D
            Pnl.DecCnv.PerformClick()
            ' StartsWith leaves room for any decimals or mark the dialog writes after the seconds.
            Assert.StartsWith("45°30'36", Pnl.DecLat.Text)
            Assert.StartsWith("-10°15'00", Pnl.DecLon.Text)
        End Using
    End Sub

    ' Sloped top and toe lines: stations run in plan to the top's plan length, each line from the
    ' top to the toe at that station's elevations.
    <Fact>
    Public Sub DrwSlopeLines_DrawsOneLinePerStation()
        ' The primary line rises 10 over a plan length of 50, and the secondary rises 5 over the
        ' same length. Both run east from X 1000, 10 apart in Y.
        Dim PriHnd As String = AddLine(New Point3d(1000, 0, 0), New Point3d(1050, 0, 10))
        Dim SecHnd As String = AddLine(New Point3d(1000, 10, 0), New Point3d(1050, 10, 5))
        ' Lines already on the layer are counted first, so the assertion below checks only the
        ' ones this run adds.
        Dim OldCnt As Integer = Db.StubObjects().OfType(Of Line)().Count(Function(l) l.Layer = "SLOPE-LINES")
        Using Dlg As New TorneTix.DrwSlopeLines
            Dlg.Show()
            ' Each pick reads a handle from console input, so the reader is replaced just before
            ' each selection button.
            Console.SetIn(New IO.StringReader(PriHnd & vbLf))
            Dlg.PriSel.PerformClick()
            Console.SetIn(New IO.StringReader(SecHnd & vbLf))
            Dlg.SecSel.PerformClick()
            Dlg.BegEnd.Checked = True : Dlg.GrpGeo.Checked = False
            Dlg.TypEmb.Checked = False : Dlg.TypSlp.Checked = False
            Dlg.DrwLay.Text = "SLOPE-LINES"
            ' Spacing 20 from station 0 along a plan length of 50 gives stations 0, 20 and 40
            ' before the end station.
            Dlg.BegSta.Text = "0" : Dlg.LinSpc.Text = "20" : Dlg.MaxLen.Text = "100"
            Dlg.Accept.PerformClick()
        End Using
        ' Stations 0, 20, 40 and 50, each a line from the primary to the secondary line.
        Dim NewLin = Db.StubObjects().OfType(Of Line)().Where(Function(l) l.Layer = "SLOPE-LINES").ToList()
        ' Subtracting OldCnt keeps the count to lines drawn by this run.
        Assert.Equal(4, NewLin.Count - OldCnt)
        ' At station 40 the primary's elevation is 10 × 40 / 50 = 8 and the secondary's is 5 × 40
        ' / 50 = 4. So the line runs from (1040, 0, 8) to (1040, 10, 4).
        Assert.Contains(NewLin, Function(l) l.StartPoint.DistanceTo(New Point3d(1040, 0, 8)) < 0.001 AndAlso l.EndPoint.DistanceTo(New Point3d(1040, 10, 4)) < 0.001)
        ' The end station 50 joins the two end points, (1050, 0, 10) and (1050, 10, 5).
        Assert.Contains(NewLin, Function(l) l.StartPoint.DistanceTo(New Point3d(1050, 0, 10)) < 0.001 AndAlso l.EndPoint.DistanceTo(New Point3d(1050, 10, 5)) < 0.001)
    End Sub

    ''' <summary>
    ''' With delta 90 and radius 100, arc = R × Δ in radians = 100 × π/2 ≈ 157.0796. Chord = 2R
    ''' sin(Δ/2) = 200 × sin 45° ≈ 141.4214, and tangent = R tan(Δ/2) = 100 × tan 45° = 100.
    ''' </summary>
    <Fact>
    Public Sub CrvCalcDia_DeltaRadius_SolvesCurve()
        Using Dlg As New TorneTix.CrvCalcDia
            Dlg.Show()
            ' The combination is chosen by its text in the list, which decides which two inputs
            ' the calculation reads.
            Dlg.CmdLst.Text = "Delta, Radius"
            Dlg.DelAng.Text = "90" : Dlg.RadDis.Text = "100"
            Dlg.CalVal.PerformClick()
            Assert.Equal(157.07963268, CDbl(Dlg.ArcLen.Text), 6)
            Assert.Equal(141.42135624, CDbl(Dlg.ChdLen.Text), 6)
            Assert.Equal(100.0, CDbl(Dlg.TanDis.Text), 6)
        End Using
    End Sub

    ' A straight alignment from OrgX,OrgY eastwards, starting at station 0; returns its id.
    Private Shared Function AddAlign(ByVal AliNam As String, ByVal OrgX As Double, ByVal OrgY As Double, ByVal AliLen As Double) As ObjectId
        ' Two vertices make one straight segment of length AliLen eastwards from (OrgX, OrgY), and
        ' only the horizontal object id of the result is returned.
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(OrgX, OrgY, 0), 0), New TorneTix.Vertex3d(New Point3d(OrgX + AliLen, OrgY, 0), 0)}
        Return TorneTix.Alignments.CreateFromPoly(VtxLst, AliNam, 0).HorOid
    End Function

    ''' <summary>
    ''' An alignment 50 long from X 20000 with increment 25 gives stations 0, 25 and 50. That puts
    ''' points at X 20000, 20025 and 20050, each set 5 off the centre line.
    ''' </summary>
    <Fact>
    Public Sub AliPntAdd_PointsAtEachStationOfTheOffsetAndTheirLine()
        AddAlign("D9APA", 20000, 0, 50)
        Dim NewIds As List(Of Entity) = Nothing
        Using Dlg As New TorneTix.AliPntAdd
            Dlg.Show()
            Dlg.AliLst.Text = "D9APA"
            ' The description template carries <StaVal>, which the assertions expect to be
            ' replaced by the station, so station 25 gives "S:25". The group is left blank.
            Dlg.StaInc.Value = 25 : Dlg.PntElv.Text = "12" : Dlg.PntDes.Text = "S:<StaVal>" : Dlg.PntGrp.Text = "" : Dlg.ConOfs.Checked = True
            ' The offset 5 is added to the dialog's offset list before Accept. With ConOfs
            ' checked, the test expects one polyline through the offset points.
            Dlg.OfsTxt.Text = "5" : Dlg.OfsAdd.PerformClick()
            ' The entities Added collects around the click hold both the point inserts and the
            ' joining polyline.
            NewIds = Added(Of Entity)(Sub() Dlg.Accept.PerformClick())
        End Using
        ' Sorting by X puts the inserts in station order, so index 1 is station 25.
        Dim PntRef = NewIds.OfType(Of BlockReference).OrderBy(Function(b) b.Position.X).ToList()
        Assert.Equal({20000.0, 20025.0, 20050.0}, PntRef.Select(Function(b) Math.Round(b.Position.X, 6)))
        ' Only the size of the offset is checked, not its side, hence Math.Abs.
        Assert.All(PntRef, Sub(b) Assert.Equal(5.0, Math.Abs(b.Position.Y), 6))
        ' Survey data is read from the insert inside an open transaction.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("S:25", TorneTix.Points.Block2Survey(PntRef(1)).RawDescription)
            Assert.Equal(12.0, PntRef(1).Position.Z, 6)
        End Using
        ' The polyline has three vertices, one for each of stations 0, 25 and 50.
        Assert.Equal(3, NewIds.OfType(Of Polyline).Single().NumberOfVertices)
    End Sub

    ''' <summary>
    ''' The alignment's handle is placed on console input before the dialog is created, so the pick
    ''' the dialog makes reads it.
    ''' </summary>
    <Fact>
    Public Sub AliProperties_RenamesAndRestationsThePickedAlignment()
        Dim AliOid = AddAlign("D9APR", 20100, 0, 40)
        Console.SetIn(New IO.StringReader(AliOid.Handle.ToString() & vbLf))
        Using Dlg As New TorneTix.AliProperties
            Dlg.Show()
            ' A beginning station of 100 on a 40-long alignment gives an end station of 100 + 40 =
            ' 140.
            Dlg.AliNam.Text = "D9APR2" : Dlg.AliDes.Text = "Main road" : Dlg.AliBeg.Text = "100"
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' GetInfo reads name, description and station range inside the open transaction.
            Dim AliInf = TorneTix.Alignments.GetInfo(AliOid)
            Assert.Equal("D9APR2", AliInf.AliNam)
            Assert.Equal("Main road", AliInf.AliDes)
            Assert.Equal(100.0, AliInf.BegSta, 6)
            Assert.Equal(140.0, AliInf.EndSta, 6)
        End Using
    End Sub

    ''' <summary>
    ''' An alignment 100 long from X 20200 with major interval 100 and minor interval 50 gives
    ''' majors at stations 0 and 100 (X 20200 and 20300). It gives one minor at station 50 (X
    ''' 20250).
    ''' </summary>
    <Fact>
    Public Sub AliStation_MarksMajorAndMinorStationsTaggedWithTheAlignment()
        Dim AliOid = AddAlign("D9AST", 20200, 0, 100)
        Dim NewRef As List(Of BlockReference) = Nothing
        Using Dlg As New TorneTix.AliStation
            Dlg.Show()
            Dlg.AliLst.Text = "D9AST"
            Dlg.CenAli.Checked = True : Dlg.MajInt.Text = "100" : Dlg.MinInt.Text = "50" : Dlg.DrwScl.Text = "1" : Dlg.DelOld.Checked = True
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Single fails unless exactly one minor mark was added, the one at station 50.
            Dim MinRef = NewRef.Where(Function(b) b.Name = "AliMinMrk").Single()
            Assert.Equal(20250.0, MinRef.Position.X, 6)
            Dim MajRef = NewRef.Where(Function(b) b.Name = "AliMajCen").ToList()
            ' Distinct collapses several major inserts at one station into one X, so the check is
            ' on the set of positions.
            Assert.Equal({20200.0, 20300.0}, MajRef.Select(Function(b) Math.Round(b.Position.X, 6)).Distinct().OrderBy(Function(x) x))
            ' At least one major insert carries a MAJOR attribute of "1".
            Assert.Contains(MajRef, Function(b) TorneTix.SupExtBlockRef.GetAttributes(b)("MAJOR") = "1")
            ' Every added insert holds DSMW_CENLABEL extended data whose item at index 1, after
            ' the application name, is the alignment's handle. This ties each mark to its
            ' alignment.
            Assert.All(NewRef, Sub(b) Assert.Equal(AliOid.Handle.ToString(), b.GetXDataForApplication("DSMW_CENLABEL").AsArray()(1).Value.ToString()))
        End Using
    End Sub

    ' A straight alignment of length 100 from OrgX,0; returns the point import dialog with the
    ' comma separated station, offset, elevation, description lines read into its grid.
    Private Shared Function ImpDlg(ByVal AliNam As String, ByVal OrgX As Double, ByVal HdrIgn As String, ByVal RawTxt As String) As TorneTix.AliPntImport
        ' Each call builds its own alignment of length 100, so a station in RawTxt lands at X =
        ' OrgX + station.
        AddAlign(AliNam, OrgX, 0, 100)
        Dim Dlg As New TorneTix.AliPntImport
        Dlg.Show()
        Dlg.AliLst.Text = AliNam
        ' Field numbers count from 1 in each delimited line: station, offset, elevation, then
        ' description. The point field is blank, and HdrIgn is the number of leading lines to
        ' skip.
        Dlg.FldDel.Text = "," : Dlg.PntFld.Text = "" : Dlg.StaFld.Text = "1" : Dlg.OfsFld.Text = "2" : Dlg.ElvFld.Text = "3" : Dlg.DesFld.Text = "4" : Dlg.HdrIgn.Text = HdrIgn
        Dlg.RawTxt.Text = RawTxt
        ' TbrCal parses RawTxt into WrkGrd. The dialog is returned shown and undisposed, so each
        ' caller owns it and wraps it in Using.
        Dlg.TbrCal.PerformClick()
        Return Dlg
    End Function

    ''' <summary>
    ''' With the header line skipped, station 10 offset -4 lands at X 20410 with |Y| = 4. Station 60
    ''' offset 0 lands at X 20460 on the centre line.
    ''' </summary>
    <Fact>
    Public Sub AliPntImport_StationOffsetLinesBecomePoints()
        Dim NewRef As List(Of BlockReference) = Nothing
        Using Dlg As TorneTix.AliPntImport = ImpDlg("D9API", 20400, "1", "STA,OFS,ELV,DES" & vbCrLf & "10,-4,101.5,EP" & vbCrLf & "60,0,102,CL")
            ' Two rows remain because HdrIgn 1 drops the header line.
            Assert.Equal(2, Dlg.WrkGrd.RowCount)
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        ' Ordering by X puts station 10 first.
        Dim PntLst = NewRef.OrderBy(Function(b) b.Position.X).ToList()
        Assert.Equal(2, PntLst.Count)
        Assert.Equal(20410.0, PntLst(0).Position.X, 6) : Assert.Equal(4.0, Math.Abs(PntLst(0).Position.Y), 6)
        Assert.Equal(20460.0, PntLst(1).Position.X, 6) : Assert.Equal(0.0, PntLst(1).Position.Y, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("EP", TorneTix.Points.Block2Survey(PntLst(0)).RawDescription)
            ' The elevation field 101.5 becomes the insert's Z.
            Assert.Equal(101.5, PntLst(0).Position.Z, 6)
        End Using
    End Sub

    ' A short line, such as a note at the end of the file, is passed over as fixed-width rows are.
    <Fact>
    Public Sub AliPntImport_ShortDelimitedLineIsPassedOver()
        ' With no header to skip, the first two lines give rows, while "END OF DATA" holds one
        ' field of the four the mapping reads.
        Using Dlg As TorneTix.AliPntImport = ImpDlg("D9APS", 20700, "0", "10,-4,101.5,EP" & vbCrLf & "60,0,102,CL" & vbCrLf & "END OF DATA")
            ' Two rows show the short line added none.
            Assert.Equal(2, Dlg.WrkGrd.RowCount)
        End Using
    End Sub

    ''' <summary>
    ''' MapImportHeaders gives only the flagged shape-file filter, while the full import filter list
    ''' also holds the XML one.
    ''' </summary>
    <Fact>
    Public Sub MapSupport_ImportHeadersAreTheFlaggedFiltersOnly()
        Assert.Equal({"ESRI Shape File (*.shp)"}, TorneTix.MapSupport.MapImportHeaders())
        Assert.Contains("LandXML Industry Consortium (*.xml)", TorneTix.MapSupport.MapImportFilters())
        ' Comparing the export list with its own current-culture sort asserts that it is already
        ' in that order.
        Assert.Equal(TorneTix.MapSupport.MapExportFilters().OrderBy(Function(s) s, StringComparer.CurrentCulture), TorneTix.MapSupport.MapExportFilters())
    End Sub

    <Fact>
    Public Sub MapSetForm_AcceptWritesTheFullDescriptionsToTheDataFolder()
        ' The data folder is pointed at a fresh temporary folder so default.drt is written there.
        ' Finally restores the old folder and deletes the temporary one.
        Dim OldFol As String = TorneTix.MapDefault.GenDatFol
        Dim TmpFol As String = IO.Path.Combine(IO.Path.GetTempPath(), "D9AMSF" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(TmpFol)
        TorneTix.MapDefault.GenDatFol = TmpFol
        Try
            Using Dlg As New TorneTix.MapSetForm
                Dlg.Show()
                ' The description has leading and trailing spaces, and both assertions below
                ' expect them trimmed.
                Dlg.DrtGrd.Rows.Add("D9ACL", " Centre Line ")
                Dlg.Accept.PerformClick()
            End Using
            ' The trimmed text is expected both in DesDic and in the saved default.drt.
            Assert.Equal("Centre Line", TorneTix.Points.DesDic("D9ACL"))
            Assert.Contains("Centre Line", IO.File.ReadAllText(IO.Path.Combine(TmpFol, "default.drt")))
        Finally
            TorneTix.MapDefault.GenDatFol = OldFol
            IO.Directory.Delete(TmpFol, True)
        End Try
    End Sub

    ' OK without touching the two point check boxes keeps their saved values.
    <Fact>
    Public Sub MapSetForm_AcceptKeepsTheSavedRegexAndFormatSettings()
        Dim OldFol As String = TorneTix.MapDefault.GenDatFol
        Dim TmpFol As String = IO.Path.Combine(IO.Path.GetTempPath(), "D9AMSR" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(TmpFol)
        TorneTix.MapDefault.GenDatFol = TmpFol
        ' Both values are stored as True first, so writing the untouched check boxes back as False
        ' would show up below.
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "DesReg", True)
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PntFmt", True)
        Try
            Using Dlg As New TorneTix.MapSetForm
                Dlg.Show()
                Dlg.Accept.PerformClick()
            End Using
            ' False is the fallback passed for a missing value, so only a stored True passes.
            Assert.True(CBool(TorneTix.SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "DesReg", False)))
            Assert.True(CBool(TorneTix.SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PntFmt", False)))
        Finally
            ' Finally leaves both values at False and restores the data folder.
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "DesReg", False)
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PntFmt", False)
            TorneTix.MapDefault.GenDatFol = OldFol
            IO.Directory.Delete(TmpFol, True)
        End Try
    End Sub

    ''' <summary>
    ''' The file prompt gets tiny.inp from the test data folder, and its sections fill TblLst. The
    ''' test expects the conduit drawn from X 22000 to 22050, with its name C1 at the midpoint
    ''' 22025.
    ''' </summary>
    <Fact>
    Public Sub EpaSwmmImport_ConduitIsDrawnBetweenItsNodes()
        Dim NewPln As List(Of Polyline) = Nothing
        Using Dlg As New TorneTix.EpaSwmmImport
            Dlg.Show()
            ' Answering is given the prompt title and the path, and runs the click that raises
            ' that prompt.
            Answering("Select Input File", IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests", "tiny.inp"), Sub() Dlg.FilSel.PerformClick())
            Assert.Contains("CONDUITS", Dlg.TblLst.Items.Cast(Of String))
            NewPln = Added(Of Polyline)(Sub() Dlg.Accept.PerformClick())
        End Using
        ' Single requires exactly one new polyline on the conduit layer.
        Dim ConPln = NewPln.Single(Function(p) p.Layer = "EPA-SWMM-CONDUITS")
        Assert.Equal(22000.0, ConPln.StartPoint.X, 6) : Assert.Equal(22050.0, ConPln.EndPoint.X, 6)
        ' The label's X is checked against the midpoint (22000 + 22050) / 2 = 22025.
        Assert.Contains(Db.StubObjects().OfType(Of MText), Function(m) m.Contents = "C1" AndAlso Math.Abs(m.Location.X - 22025) < 0.001)
    End Sub

    ' The conduits section is the last of the file and ends with no blank line after it.
    <Fact>
    Public Sub EpaSwmmImport_LastSectionMayEndTheFile()
        ' A unique temporary name lets the file be written and deleted without touching the shared
        ' data folder.
        Dim InpFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "D9AEPA" & Guid.NewGuid().ToString("N") & ".inp")
        ' Sections are separated by blank lines, but [CONDUITS] has none after its last row, so
        ' the file ends right after "C9 J8 J9 60". Lines starting with ";;" are column headings
        ' inside each section.
        IO.File.WriteAllLines(InpFil, {"[JUNCTIONS]", ";;Name Elev", ";;---- ----", "J8 100", "J9 98", "", "[COORDINATES]", ";;Node X Y", "J8 22100 0", "J9 22160 0", "",
                                       "[CONDUITS]", ";;Name FromNode ToNode Length", ";;---- -------- ------ ------", "C9 J8 J9 60"})
        Dim NewPln As List(Of Polyline) = Nothing
        Try
            Using Dlg As New TorneTix.EpaSwmmImport
                Dlg.Show()
                Answering("Select Input File", InpFil, Sub() Dlg.FilSel.PerformClick())
                NewPln = Added(Of Polyline)(Sub() Dlg.Accept.PerformClick())
            End Using
        Finally
            ' The input file is deleted in Finally whether or not the import succeeds.
            IO.File.Delete(InpFil)
        End Try
        Dim ConPln = NewPln.Single(Function(p) p.Layer = "EPA-SWMM-CONDUITS")
        ' C9 runs from J8 to J9, whose coordinates put it from X 22100 to 22160.
        Assert.Equal(22100.0, ConPln.StartPoint.X, 6) : Assert.Equal(22160.0, ConPln.EndPoint.X, 6)
    End Sub

    ' An XML import dialog with the test data file chosen and only the one toggle checked.
    Private Shared Function XmlDlg(ByVal XmlNam As String, ByVal TogSel As Func(Of TorneTix.AppXmlImport, Windows.Forms.CheckBox)) As TorneTix.AppXmlImport
        Dim Dlg As New TorneTix.AppXmlImport
        Dlg.Show()
        ' The file prompt is answered with the given data file before any toggle is changed.
        Answering("Specify Output File", IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests", XmlNam), Sub() Dlg.FilSel.PerformClick())
        Dim KepTog = TogSel(Dlg)
        ' Every toggle except the chosen one is cleared, so only one kind of data is imported. The
        ' chosen one is then checked in case it started unchecked.
        For Each ChkBox In {Dlg.AliTog, Dlg.BndTog, Dlg.BrkTog, Dlg.ConTog, Dlg.DatTog, Dlg.ParTog, Dlg.PipTog, Dlg.PntTog, Dlg.SurTog}.Where(Function(c) c IsNot KepTog)
            ChkBox.Checked = False
        Next
        KepTog.Checked = True
        ' The dialog is returned shown and undisposed, and callers wrap it in Using.
        Return Dlg
    End Function

    ''' <summary>
    ''' Points are sorted by number, so the first is 9101 at easting 23000, northing 500 and
    ''' elevation 101.25. The second, 9102, has the description TP.
    ''' </summary>
    <Fact>
    Public Sub AppXmlImport_CgPointsBecomeSurveyPoints()
        Dim NewRef As List(Of BlockReference) = Nothing
        Using Dlg As TorneTix.AppXmlImport = XmlDlg("tiny.xml", Function(d) d.PntTog)
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Reading survey data from the inserts needs the open transaction.
            Dim SurPnt = NewRef.Select(Function(b) TorneTix.Points.Block2Survey(b)).OrderBy(Function(p) p.Point).ToList()
            Assert.Equal({"9101", "9102"}, SurPnt.Select(Function(p) p.Point))
            Assert.Equal(23000.0, SurPnt(0).Easting, 6) : Assert.Equal(500.0, SurPnt(0).Northing, 6) : Assert.Equal(101.25, SurPnt(0).Elevation, 6)
            Assert.Equal("TP", SurPnt(1).RawDescription)
        End Using
    End Sub

    ' Two parcels of one name in one container come in as two parcels, not one.
    <Fact>
    Public Sub AppXmlImport_SameParcelNameTwiceGivesTwoParcels()
        ' Only the parcel toggle is on. The count below looks for names beginning "D9APAR " and
        ' expects two.
        Using Dlg As TorneTix.AppXmlImport = XmlDlg("parcels.xml", Function(d) d.ParTog)
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(2, TorneTix.Parcels.List().Where(Function(n) n.StartsWith("D9APAR ")).Count())
        End Using
    End Sub

    ''' <summary>
    ''' A closed 40 by 20 rectangle cut into 2 columns and 2 rows gives four cells of 20 × 10 = 200.
    ''' The centre (24020, 10) is a corner of the cells.
    ''' </summary>
    <Fact>
    Public Sub FigSubdivide_FourCornerFigureIsCutIntoEqualCells()
        Dim PlnHnd As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim NewPln As New Polyline()
            ' Vertices go in order around the rectangle, and adding each at NumberOfVertices
            ' appends it at the end.
            For Each XyVal In {({24000.0, 0.0}), ({24040.0, 0.0}), ({24040.0, 20.0}), ({24000.0, 20.0})}
                NewPln.AddVertexAt(NewPln.NumberOfVertices, New Point2d(XyVal(0), XyVal(1)), 0, 0, 0)
            Next
            ' Closing adds the edge back to the first vertex, giving the figure its fourth side.
            NewPln.Closed = True
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewPln)
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            PlnHnd = NewPln.Handle.ToString()
        End Using
        Dim NewPln2 As List(Of Polyline) = Nothing
        Using Dlg As New TorneTix.FigSubdivide
            Dlg.Show()
            Dlg.BndPln.Checked = True : Dlg.GenPln.Checked = True : Dlg.NorOri.Checked = True
            Dlg.NumCol.Text = "2" : Dlg.NumRow.Text = "2"
            ' The figure is picked by its handle on console input.
            Console.SetIn(New IO.StringReader(PlnHnd & vbLf))
            Dlg.SelObj.PerformClick()
            NewPln2 = Added(Of Polyline)(Sub() Dlg.Accept.PerformClick())
        End Using
        Assert.Equal(4, NewPln2.Count)
        ' Math.Abs drops the sign the area takes from the direction the vertices run.
        Assert.All(NewPln2, Sub(p) Assert.Equal(200.0, Math.Abs(TorneTix.SupExtPoint3d.Area(TorneTix.SupExtEntity.Points(p, 0.0))), 6))
        Assert.Contains(NewPln2, Function(p) TorneTix.SupExtEntity.Points(p, 0.0).Any(Function(v) Math.Abs(v.X - 24020) < 0.000001 AndAlso Math.Abs(v.Y - 10) < 0.000001))
    End Sub

    ''' <summary>
    ''' The line first gets a NAME field, so the check after Field Add shows the new field joins the
    ''' existing one rather than replacing it.
    ''' </summary>
    <Fact>
    Public Sub ExtDataManager_FieldAddPutsTheDefaultOnTheSelection()
        Dim LinHnd As String = AddLine(New Point3d(24100, 0, 0), New Point3d(24110, 0, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered before extended data is written under it.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            TorneTix.SupExtEntity.SetExtended(TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).GetObject(OpenMode.ForWrite), New Dictionary(Of String, String) From {{"NAME", "L1"}}, "DSMW_XDATA")
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ExtDataManager
            Dlg.Show()
            Dlg.SelReq.Checked = True
            Console.SetIn(New IO.StringReader(LinHnd & vbLf))
            Dlg.ObjSel.PerformClick()
            ' FldLst is filled from the picked object's fields.
            Assert.Contains("NAME", Dlg.FldLst.Items.Cast(Of String))
            Dlg.CmdLst.Text = "Field Add"
            ' FldOne is the new field's name and FldTwo its default value, which is stored as the
            ' text "100.5".
            Dlg.FldOne.Text = "RIM" : Dlg.FldTwo.Text = "100.5"
            Dlg.CmdPrc.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim XdtDic = TorneTix.SupExtEntity.GetExtended(TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).GetObject(OpenMode.ForRead), "DSMW_XDATA")
            Assert.Equal("L1", XdtDic("NAME"))
            Assert.Equal("100.5", XdtDic("RIM"))
        End Using
    End Sub

    ' Attribute Fill: the selected field's value goes into the attribute of the same tag.
    <Fact>
    Public Sub ExtDataManager_AttributeFillWritesTheSelectedField()
        Dim BlkRef As BlockReference
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block is defined as D9AFIL and an insert of it is placed at X 24150. The RIM
            ' attribute is appended to the insert directly, with text "0".
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, "D9AFIL").GetObject(OpenMode.ForWrite)
            BlkRef = New BlockReference(New Point3d(24150, 0, 0), BlkRec.ObjectId)
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(BlkRef)
            Trn.AddNewlyCreatedDBObject(BlkRef, True)
            Dim AtrRef As New AttributeReference(Point3d.Origin, "0", "RIM", ObjectId.Null)
            BlkRef.AttributeCollection.AppendAttribute(AtrRef)
            Trn.AddNewlyCreatedDBObject(AtrRef, True)
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            ' The extended data RIM holds "100.5", which Attribute Fill is expected to copy over
            ' the attribute's "0".
            TorneTix.SupExtEntity.SetExtended(BlkRef, New Dictionary(Of String, String) From {{"RIM", "100.5"}}, "DSMW_XDATA")
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ExtDataManager
            Dlg.Show()
            Dlg.SelReq.Checked = True
            Console.SetIn(New IO.StringReader(BlkRef.Handle.ToString() & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.CmdLst.Text = "Attribute Fill"
            ' Only RIM is selected, so only the attribute with that tag is filled.
            Dlg.FldLst.SetSelected(Dlg.FldLst.Items.IndexOf("RIM"), True)
            Dlg.CmdPrc.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("100.5", TorneTix.SupExtBlockRef.GetAttributes(BlkRef)("RIM"))
        End Using
    End Sub

    ' Runs ExtDataDraw on the lines with one MTEXT rule; returns the MTexts it added.
    Private Shared Function DrawExtData(ByVal LinHnd As String) As List(Of MText)
        Using Dlg As New TorneTix.ExtDataDraw
            Dlg.Show()
            ' DelOld checked makes a rerun replace earlier labels, which the test below checks by
            ' the first run's texts being erased.
            Dlg.DelOld.Checked = True
            Console.SetIn(New IO.StringReader(LinHnd & vbLf))
            Dlg.ObjSel.PerformClick()
            ' The handle string holds two handles separated by a space, and both must be picked.
            Assert.Equal("(2) Objects Selected", Dlg.ObjRes.Text)
            ' Clearing the grid first leaves only the one rule added next.
            Dlg.PrcGrd.Rows.Clear() : Dlg.RowAdd.PerformClick()
            Dim RowIdx As Integer = Dlg.PrcGrd.RowCount - 1
            ' Columns by index: 1 is the filter on the LAYER field, 2 the object type, and 3 the
            ' text with [LAYER] filled from the field. Column 4 is the height 2, 5 the rotation
            ' from {ANGLE}, and 6 the target layer D9AXD.
            For Each ColVal In {({1, "LAYER = ROAD"}), ({2, "MTEXT"}), ({3, "[LAYER]"}), ({4, "2"}), ({5, "{ANGLE}"}), ({6, "D9AXD"})}
                ' Item 0 of each pair is the column index and item 1 the value; CInt is needed
                ' because the pair array holds Object.
                Dlg.PrcGrd(CInt(ColVal(0)), RowIdx).Value = ColVal(1)
            Next
            Return Added(Of MText)(Sub() Dlg.Accept.PerformClick())
        End Using
    End Function

    ''' <summary>
    ''' Two lines get LAYER = ROAD through Field Add, then the rule labels each one. The line from
    ''' (24200,0) to (24210,10) is at 45°, so its label is expected at the midpoint X 24205, with
    ''' rotation π/4 and height 2.
    ''' </summary>
    <Fact>
    Public Sub ExtDataDraw_MatchingRuleLabelsAlongTheLineAndARerunReplacesIt()
        ' The LAYER field as ExtDatMgr's Field Add writes it, on two lines.
        Dim LinHnd As String = AddLine(New Point3d(24200, 0, 0), New Point3d(24210, 10, 0)) & " " & AddLine(New Point3d(24200, 20, 0), New Point3d(24210, 20, 0))
        Using Dlg As New TorneTix.ExtDataManager
            Dlg.Show()
            Dlg.SelReq.Checked = False
            Console.SetIn(New IO.StringReader(LinHnd & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.CmdLst.Text = "Field Add"
            Dlg.FldOne.Text = "LAYER" : Dlg.FldTwo.Text = "ROAD"
            Dlg.CmdPrc.PerformClick()
        End Using
        ' Ordering by Y puts the diagonal line's label (midpoint Y 5) before the horizontal line's
        ' (Y 20).
        Dim FstMtx = DrawExtData(LinHnd).OrderBy(Function(m) m.Location.Y).ToList()
        Assert.Equal(2, FstMtx.Count)
        Assert.Equal("ROAD", FstMtx(0).Contents)
        Assert.Equal(2.0, FstMtx(0).Height, 6)
        Assert.Equal(Math.PI / 4, FstMtx(0).Rotation, 6)
        Assert.Equal(24205.0, FstMtx(0).Location.X, 6)
        Assert.Contains("D9AXD", TorneTix.SupExtDatabase.LayerList(Db, False))
        ' A second run again makes two labels. With DelOld, the first run's labels are erased
        ' while the lines themselves stay.
        Assert.Equal(2, DrawExtData(LinHnd).Count)
        Assert.True(FstMtx(0).IsErased)
        Assert.False(TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd.Split(" "c)(0)).IsErased)
    End Sub

    ' MText rules: each placeholder is filled when a value is shorter than its key, and the Rotate
    ' column is degrees, as for inserts, typed or read from a [KEY].
    <Fact>
    Public Sub ExtDataDraw_MTextFillsEachPlaceholderWhenAValueIsShorterThanItsKey()
        Dim LinHnd As String = AddLine(New Point3d(24250, 0, 0), New Point3d(24260, 0, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim LinEnt As Entity = Trn.GetObject(TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd), OpenMode.ForWrite)
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            ' The values R and 7 are shorter than their keys LAYER and NO. The test uses this to
            ' show each placeholder in "Lot [LAYER] [NO]" is still replaced.
            TorneTix.SupExtEntity.SetExtended(LinEnt, New Dictionary(Of String, String) From {{"LAYER", "R"}, {"NO", "7"}, {"ANG", "30"}}, "DSMW_XDATA")
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ExtDataDraw
            Dlg.Show()
            Dlg.DelOld.Checked = False
            Console.SetIn(New IO.StringReader(LinHnd & vbLf))
            Dlg.ObjSel.PerformClick()
            ' Three rows, one per rule: row 0 has the placeholder text, row 1 a typed rotation,
            ' and row 2 a rotation read from the ANG field.
            Dlg.PrcGrd.Rows.Clear() : Dlg.RowAdd.PerformClick() : Dlg.RowAdd.PerformClick() : Dlg.RowAdd.PerformClick()
            Dlg.PrcGrd(2, 0).Value = "MTEXT" : Dlg.PrcGrd(3, 0).Value = "Lot [LAYER] [NO]"
            ' Column 5 is the rotation in degrees, so 90 becomes π/2.
            Dlg.PrcGrd(2, 1).Value = "MTEXT" : Dlg.PrcGrd(3, 1).Value = "A" : Dlg.PrcGrd(5, 1).Value = "90"
            ' [ANG] reads 30 from the line's extended data, giving 30° = π/6.
            Dlg.PrcGrd(2, 2).Value = "MTEXT" : Dlg.PrcGrd(3, 2).Value = "B" : Dlg.PrcGrd(5, 2).Value = "[ANG]"
            ' Sorting by text orders the labels A, B, Lot R 7, so index 0 has the typed 90 and
            ' index 1 the field-driven 30.
            Dim NewMtx = Added(Of MText)(Sub() Dlg.Accept.PerformClick()).OrderBy(Function(m) m.Contents).ToList()
            Assert.Equal({"A", "B", "Lot R 7"}, NewMtx.Select(Function(m) m.Contents))
            Assert.Equal(Math.PI / 2, NewMtx(0).Rotation, 6)
            Assert.Equal(Math.PI / 6, NewMtx(1).Rotation, 6)
        End Using
    End Sub

    <Fact>
    Public Sub MapExport_BlanklineFileListsEachVertex()
        ' A two-vertex line from (24300, 5) to (24310, 7).
        Dim LinHnd As String = AddLine(New Point3d(24300, 5, 0), New Point3d(24310, 7, 0))
        Dim OutFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "D9AMEX" & Guid.NewGuid().ToString("N") & ".bln")
        Try
            Using Dlg As New TorneTix.MapExport
                Dlg.Show()
                Dlg.OptOth.Checked = True
                Console.SetIn(New IO.StringReader(LinHnd & vbLf))
                Dlg.ObjSel.PerformClick()
                Dlg.TarFil.Text = OutFil
                Dlg.Accept.PerformClick()
            End Using
            ' The file starts with a header line beginning with the vertex count 2, then one X,Y
            ' line per vertex with no Z.
            Assert.Equal({"2,1", "24300,5", "24310,7"}, IO.File.ReadAllLines(OutFil))
        Finally
            ' The output file is deleted in Finally whatever the outcome.
            IO.File.Delete(OutFil)
        End Try
    End Sub

    ' Imports borehole BH9 (tests/data/AlignmentDataAndBoreholeDialogTests, header and geology CSV) through GeoBoreImport's Ascii page; returns the inserts added.
    Private Shared Function ImportBore() As List(Of BlockReference)
        Dim DatDir As String = IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests")
        Using Dlg As New TorneTix.GeoBoreImport
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.ImpAsc
            ' Both file prompts are answered under the title "Select Header File". The first click
            ' takes the header file and the second the geology file.
            Answering("Select Header File", IO.Path.Combine(DatDir, "bhhdr.csv"), Sub() Dlg.AscSe1.PerformClick())
            Answering("Select Header File", IO.Path.Combine(DatDir, "bhgeo.csv"), Sub() Dlg.AscSe2.PerformClick())
            ' Column names in the CSV files map to the borehole id, code, description, thickness
            ' and comment.
            Dlg.AscIds.Text = "BORE_ID" : Dlg.AscCod.Text = "CODE" : Dlg.AscDes.Text = "DESCRIPTION" : Dlg.AscTh1.Text = "THICK" : Dlg.AscCom.Text = "COMMENT"
            ' The second thickness choice and AscStr are cleared, so only THICK supplies layer
            ' thickness.
            Dlg.AscTh2.SelectedIndex = -1 : Dlg.AscStr.Text = ""
            ' The dialog is disposed as the function returns the inserts.
            Return Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
    End Function

    ''' <summary>
    ''' The collar is at (25000, 300, 50). Row 1 of the bore data, CL, has depth 2.5 and elevation
    ''' 50 - 2.5 = 47.5.
    ''' </summary>
    <Fact>
    Public Sub GeoBoreImport_AsciiHeaderAndGeologyMakeOneBorehole()
        Dim BorRef = ImportBore().Single()
        Assert.Equal(25000.0, BorRef.Position.X, 6) : Assert.Equal(300.0, BorRef.Position.Y, 6) : Assert.Equal(50.0, BorRef.Position.Z, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The NAME attribute carries the borehole id from the header file.
            Assert.Equal("BH9", TorneTix.SupExtBlockRef.GetAttributes(BorRef)("NAME"))
            Dim BorDat = TorneTix.GeoBoreSupport.GetBoreData(BorRef.ObjectId)
            ' Codes come back in file order, TS above CL.
            Assert.Equal({"TS", "CL"}, BorDat.Rows.Cast(Of Data.DataRow).Select(Function(r) CStr(r("Code"))))
            Assert.Equal(2.5, CDbl(BorDat.Rows(1)("Depth")), 6)
            Assert.Equal(47.5, CDbl(BorDat.Rows(1)("Elevation")), 6)
        End Using
    End Sub

    ''' <summary>
    ''' With separate points, each layer gets a point at its top on a layer named after its code
    ''' plus _Points. TS sits at the collar 50 and CL at 49.5, both at the collar's X.
    ''' </summary>
    <Fact>
    Public Sub GeoBorePoints_SeparatePointsStepDownEachLayer()
        ' ImportBore makes BH9 available in CorLst.
        ImportBore()
        Dim NewPnt As List(Of DBPoint) = Nothing
        Using Dlg As New TorneTix.GeoBorePoints
            Dlg.Show()
            Dlg.SepPts.Checked = True
            Dlg.CorLst.SetSelected(Dlg.CorLst.Items.IndexOf("BH9"), True)
            NewPnt = Added(Of DBPoint)(Sub() Dlg.Accept.PerformClick())
        End Using
        Assert.Equal({"TS_Points", "CL_Points"}, NewPnt.OrderByDescending(Function(p) p.Position.Z).Select(Function(p) p.Layer))
        ' Sorting downwards lists the collar first, and 50 - 49.5 gives TS a thickness of 0.5.
        Assert.Equal({50.0, 49.5}, NewPnt.Select(Function(p) Math.Round(p.Position.Z, 6)).OrderByDescending(Function(z) z))
        Assert.All(NewPnt, Sub(p) Assert.Equal(25000.0, p.Position.X, 6))
    End Sub

    <Fact>
    Public Sub GeoBoreColumns_ColumnBlockHatchesEachLayerBelowTheCollar()
        ImportBore()
        ' GeoCstFil points at the test's strata file for this run and is restored in Finally.
        Dim OldCst As String = TorneTix.MapDefault.GeoCstFil
        TorneTix.MapDefault.GeoCstFil = IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests", "bhstrata.txt")
        Dim NewRef As List(Of BlockReference) = Nothing
        Try
            Using Dlg As New TorneTix.GeoBoreColumns
                Dlg.Show()
                ' The column is 2 wide at scale 1 and placed at (26000, 0), with no borehole
                ' insert and no elevation bar.
                Dlg.InsBor.Checked = False : Dlg.ElvBar.Checked = False : Dlg.CorWid.Text = "2" : Dlg.SclFac.Text = "1" : Dlg.InsHor.Text = "26000" : Dlg.InsVer.Text = "0"
                ' The sequence grid and the list selection are cleared so that CorAdd adds only
                ' BH9.
                Dlg.SeqGrd.Rows.Clear() : Dlg.CorLst.ClearSelected() : Dlg.CorLst.SetSelected(Dlg.CorLst.Items.IndexOf("BH9"), True)
                Dlg.CorAdd.PerformClick()
                NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
            End Using
        Finally
            TorneTix.MapDefault.GeoCstFil = OldCst
        End Try
        ' The column block is named BORE_ plus the borehole id.
        Dim ColRef = NewRef.Single(Function(b) b.Name = "BORE_BH9")
        Assert.Equal(26000.0, ColRef.Position.X, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block's entities are read from its definition inside the transaction.
            Dim BlkRec As BlockTableRecord = ColRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            ' Rows at the collar (50) and at the foot of each layer (49.5, 47.5).
            Assert.Equal({47.5, 49.5, 50.0}, EntLst.OfType(Of Line).Where(Function(l) l.StartPoint.Y = l.EndPoint.Y).Select(Function(l) Math.Round(l.StartPoint.Y, 6)).OrderBy(Function(y) y))
            ' The ANSI31 hatch spans 47.5 to 49.5, a height of 2 times the width 2, so its area is
            ' 4.
            Dim ClyHat = EntLst.OfType(Of Hatch).Single(Function(h) h.PatternName = "ANSI31")
            Assert.Equal(47.5, ClyHat.GeometricExtents.MinPoint.Y, 6) : Assert.Equal(49.5, ClyHat.GeometricExtents.MaxPoint.Y, 6)
            Assert.Equal(4.0, ClyHat.Area, 6)
            ' The title: the name, then the collar elevation.
            Assert.Contains("BH9" & vbCrLf & "50.00", EntLst.OfType(Of MText).Select(Function(m) m.Text))
        End Using
    End Sub

#Region "Images"

    ' A copy of the tagged photo (8x8 px; GPS 45°30'36" N, 15° E, 250.5 m; orientation 6) in a new folder.
    Private Shared Function GeoPhoto() As String
        ' A fresh folder per call keeps files written beside the photo, such as a world file,
        ' apart from the data folder and from other runs.
        Dim WrkDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "AlignmentDataAndBoreholeDialog_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(WrkDir)
        ' The source photo is found beside the test assembly.
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AlignmentDataAndBoreholeDialogTests).Assembly.Location), "data", "AlignmentDataAndBoreholeDialogTests", "GeoPhoto.jpg")
        Dim ImgFil As String = IO.Path.Combine(WrkDir, "GeoPhoto.jpg")
        ' File.Copy fails if the target exists, and the new folder makes sure it does not.
        IO.File.Copy(SrcFil, ImgFil)
        Return ImgFil
    End Function

    ' ImgSymPlc: the photo's EXIF position, taken into UTM 33N (15° E is its central meridian), places
    ' the symbol with the GPS altitude and a link to the photo; a photo without GPS tags is left out.
    <Fact>
    Public Sub ImgSymbols_PlacesSymbolAtPhotoPosition()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The coordinate system is set to UTM84-33N and committed before the symbols are
            ' placed.
            TorneTix.Project.DwgCodeSet("UTM84-33N")
            Trn.Commit()
        End Using
        Dim ImgFil As String = GeoPhoto()
        ' The second photo is a blank 4 × 4 bitmap saved as JPEG, so it has no GPS tags.
        Dim BlnFil As String = IO.Path.Combine(IO.Path.GetDirectoryName(ImgFil), "NoGps.jpg")
        Using BlnBmp As New Drawing.Bitmap(4, 4)
            BlnBmp.Save(BlnFil, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Using Dlg As New TorneTix.ImgSymbols
            Dlg.Show()
            Dlg.ImgLst.Items.Add(ImgFil) : Dlg.ImgLst.Items.Add(BlnFil)
            Dlg.BlkLst.Text = "GpsCamera" : Dlg.SymLay.Text = "PHOTO-SYMBOLS"
            ' UseElv takes Z from the GPS altitude, and RelLnk unchecked keeps the hyperlink as
            ' the full path.
            Dlg.SymScl.Value = 2D : Dlg.UseElv.Checked = True : Dlg.RelLnk.Checked = False
            Dlg.Accept.PerformClick()
        End Using
        ' Symbols are filtered by layer and by a link into this run's folder, so ones from other
        ' runs do not count. Single then shows the photo without GPS was left out.
        Dim SymLst = Db.StubObjects().OfType(Of BlockReference)().Where(Function(r) Not r.IsErased AndAlso r.Layer = "PHOTO-SYMBOLS" AndAlso r.Hyperlinks.Count > 0 AndAlso IO.Path.GetDirectoryName(r.Hyperlinks(0).Name) = IO.Path.GetDirectoryName(ImgFil)).ToList
        Assert.Single(SymLst)
        Assert.Equal(ImgFil, SymLst(0).Hyperlinks(0).Name)
        ' Longitude 15° E is the zone's central meridian, so the easting is the UTM false easting
        ' of 500000.
        Assert.Equal(500000.0, SymLst(0).Position.X, 2)
        Assert.Equal(5039607.476, SymLst(0).Position.Y, 2)
        ' Z is the GPS altitude 250.5, and the scale 2 comes from SymScl.
        Assert.Equal(250.5, SymLst(0).Position.Z, 6)
        Assert.Equal(2.0, SymLst(0).ScaleFactors.X, 6)
    End Sub

    ' ImgWldCmd Make: an image placed by world file values writes back the same six values.
    <Fact>
    Public Sub ImgWorldMake_WritesWorldFileOfPlacedImage()
        Dim ImgFil As String = GeoPhoto()
        ' In world file order: X pixel size 0.5, two rotation terms of 0, and Y pixel size -0.5.
        ' Then come X and Y of the upper left pixel's centre, 1000.25 and 2003.75.
        Dim WldPrm As New List(Of Double) From {0.5, 0.0, 0.0, -0.5, 1000.25, 2003.75}
        Dim ImgHnd As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            ' The image is 8 × 0.5 = 4 units a side. Its lower left corner lands at X 1000.25 -
            ' 0.25 = 1000 and Y 2003.75 + 0.25 - 4 = 2000.
            Dim ImgRef As RasterImage = TorneTix.SupExtBlockRec.AddImage(MdlSpc, TorneTix.SupExtDatabase.ImageLoad(Db, ImgFil), WldPrm)
            ' 8x8 pixels of 0.5: the upper left pixel's centre lies a quarter in from the corner.
            Assert.Equal(New Point3d(1000, 2000, 0), ImgRef.Orientation.Origin)
            ' The X axis spans the full width of 8 pixels × 0.5 = 4 units.
            Assert.Equal(New Vector3d(4, 0, 0), ImgRef.Orientation.Xaxis)
            ImgHnd = ImgRef.Handle.ToString()
            Trn.Commit()
        End Using
        ' Console input answers the command's prompts in order: the Make option, the image handle,
        ' then an empty line to end the selection.
        Console.SetIn(New IO.StringReader("Make" & vbLf & ImgHnd & vbLf & vbLf))
        TorneTix.ImgCmdUtils.WorldCommand()
        ' The world file takes the image's name with the .jgw extension used for JPEG images.
        Dim WldFil As String = IO.Path.ChangeExtension(ImgFil, ".jgw")
        ' Lines are parsed with the invariant culture so a dot is read as the decimal point on any
        ' machine.
        Dim WldLin = IO.File.ReadAllLines(WldFil).Select(Function(l) Double.Parse(l, Globalization.CultureInfo.InvariantCulture)).ToList
        ' The written values must equal the six given, round-tripping through the placement above.
        Assert.Equal(WldPrm, WldLin)
    End Sub

#End Region

End Class
