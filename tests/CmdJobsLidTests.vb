Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>LiDAR file commands (SurLid*), spill point, point export and import, and the surface review dialogs (AppCommand.PrjToGen), run as a licensed user reaches them.</summary>
Public Class CmdJobsLidTests

#Region "Helpers"

    ' A file path in the class's own temp folder (kept short for Mono's file dialog), any old copy removed.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim FilPth As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsLidTests")).FullName, FilNam)
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' Writes a plain LAS file of points {x, y, z, class} in the class's temp folder; returns its path.
    Private Shared Function LasFil(ByVal FilNam As String, ParamArray PntArr()() As Double) As String
        Return WriteLas(TmpFil(FilNam), PntArr)
    End Function

    ' Writes the text to a file of the name in the class's temp folder and imports it with SurFilImp.
    Private Shared Sub ImpFil(ByVal FilNam As String, ByVal FilTxt As String)
        Dim FilPth = TmpFil(FilNam)
        IO.File.WriteAllText(FilPth, FilTxt)
        Answering("Select Surface Files", FilPth, Sub() RunJob(AddressOf TorneTix.SurCmdUtils.Import))
    End Sub

    ' The extents of the named grid surface, loaded as the plug-in stores it.
    Private Shared Function GrdExt(ByVal SurNam As String) As Extents3d
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim SurGrd As New TorneTix.GridSurface
            SurGrd.LoadGrid(TorneTix.Surfaces.KeyName(SurNam))
            Return SurGrd.Extents
        End Using
    End Function

    ' The points {x, y, z, class} of a (plain) LAS file.
    Private Shared Function LasPts(ByVal LasPth As String) As List(Of Double())
        Dim RetLst As New List(Of Double())
        Dim LasRdr As New LASzip.Net.laszip()
        Assert.Equal(0, LasRdr.open_reader(LasPth, False))
        Dim CrdArr(2) As Double
        For PntInd As Long = 1 To LasRdr.header.number_of_point_records
            LasRdr.read_point() : LasRdr.get_coordinates(CrdArr)
            RetLst.Add({CrdArr(0), CrdArr(1), CrdArr(2), LasRdr.point.classification})
        Next
        LasRdr.close_reader()
        Return RetLst
    End Function

#End Region

#Region "SurLid"

    ' Ground points on the corners and centre of a 20 x 20 square (a building point inside is not
    ' ground): its triangles have a side over the minimum length 15, so they unite into its outline.
    <Fact>
    Public Sub SurLidPad_LongSidedGroundTrianglesUniteIntoOneOutline()
        Dim LasPth = LasFil("LidPad.las", {60000, 0, 1, 2}, {60020, 0, 1, 2}, {60020, 20, 1, 2}, {60000, 20, 1, 2}, {60010, 10, 1, 2}, {60005, 5, 9, 6})
        Answering("Select Lidar File", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.BuildingPads, "15", "50"))
        Dim PadPln = Db.StubObjects().OfType(Of Polyline).Single(Function(p) Not p.IsErased AndAlso p.NumberOfVertices > 0 AndAlso p.GetPoint2dAt(0).X >= 60000 AndAlso p.GetPoint2dAt(0).X <= 60030)
        Assert.True(PadPln.Closed)
        Assert.Equal(400.0, PadPln.Area, 3)
    End Sub

    ' Two 3D lines become a .laz of their four ends, all ground.
    <Fact>
    Public Sub SurLidMak_SelectedObjectsExportAsGround()
        Dim LazPth = TmpFil("LidMak.laz")
        Dim SelTxt = AddEnt(New Line(New Point3d(61000, 0, 5), New Point3d(61010, 0, 6))) & " " & AddEnt(New Line(New Point3d(61000, 10, 7), New Point3d(61010, 10, 8)))
        Answering("Output Lidar File", LazPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.DrawingMake, "Objects", SelTxt))
        Dim PntLst = LasPts(LazPth)
        Assert.Equal(4, PntLst.Count)
        Assert.All(PntLst, Sub(p) Assert.Equal(2.0, p(3)))
        Assert.Equal({5.0, 6.0, 7.0, 8.0}, PntLst.Select(Function(p) Math.Round(p(2), 2)).OrderBy(Function(z) z).ToArray())
    End Sub

    ' The cloud reader and writer of LAS take colour words as 16-bit: red 0x800A reads as 128 (it
    ' threw) and is written back as 0x8000.
    <Fact>
    Public Sub CloudFile_LasColourWordsAreSixteenBit()
        Dim LasPth = LasFil("LidCol.las", {61500, 0, 1, 2}), OutPth = TmpFil("LidCol2.las")
        Dim LasByt = IO.File.ReadAllBytes(LasPth) : LasByt(BitConverter.ToInt32(LasByt, 96) + 21) = 128 : IO.File.WriteAllBytes(LasPth, LasByt)
        Using CldFil As New TorneTix.CloudFile
            CldFil.Import(LasPth)
            Assert.Equal(128, CInt(CldFil.Records.Single().R))
            CldFil.Export(OutPth)
        End Using
        Dim LasRdr As New LASzip.Net.laszip()
        LasRdr.open_reader(OutPth, False) : LasRdr.read_point() : LasRdr.close_reader()
        Assert.Equal(32768, CInt(LasRdr.point.rgb(0)))
    End Sub

    ' A LAS 1.4 point format 6 record holds its class in byte 16, after the flags byte (here 2).
    <Fact>
    Public Sub CloudFile_LasFormatSixClassAfterTheFlags()
        Dim LasPth = LasFil("LidFm6.las", {61600, 0, 1, 2})
        Dim LasByt = IO.File.ReadAllBytes(LasPth) : LasByt(104) = 6 : LasByt(BitConverter.ToInt32(LasByt, 96) + 16) = 6 : IO.File.WriteAllBytes(LasPth, LasByt)
        Using CldFil As New TorneTix.CloudFile
            CldFil.Import(LasPth)
            Assert.Equal(6, CInt(CldFil.Records.Single().C))
        End Using
    End Sub

    ' A 2 x 2 ASCII grid becomes a .laz of its four nodes, all ground.
    <Fact>
    Public Sub SurLidCnv_GridFileBecomesGroundLaz()
        Dim AscPth = TmpFil("LidCnv.asc")
        IO.File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 62000" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Dim LazPth = TmpFil("LidCnv.laz")
        Answering("Select Surface Files", AscPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ConvertFiles, "1"))
        Dim PntLst = LasPts(LazPth)
        Assert.Equal(4, PntLst.Count)
        Assert.All(PntLst, Sub(p) Assert.Equal(2.0, p(3)))
        Assert.Equal(10.0, PntLst.Sum(Function(p) p(2)), 2)
    End Sub

    ' Class counts per file in LidarReport.htm, beside the file; opening it then fails here, as Mono
    ' has no program for .htm files.
    <Fact>
    Public Sub SurLidLst_ReportCountsClasses()
        Dim LasPth = LasFil("LidLst.las", {63000, 0, 1, 2}, {63010, 0, 1, 2}, {63005, 5, 9, 6})
        Dim OutTxt As String = Nothing
        Dim RunErr = Record.Exception(Sub() Answering("Select Lidar Files", LasPth, Sub() OutTxt = RunJob(AddressOf TorneTix.SurLidarUtils.ListReport, "Yes")))
        Dim HtmTxt = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(LasPth), "LidarReport.htm"))
        Assert.Contains("LidLst.las", HtmTxt)
        Assert.Contains("2&nbsp;" & TorneTix.CloudSupport.CldClassString(2).Replace(" ", "&nbsp;") & "&nbsp;(2)", HtmTxt)
        Assert.Contains("1&nbsp;" & TorneTix.CloudSupport.CldClassString(6).Replace(" ", "&nbsp;") & "&nbsp;(6)", HtmTxt)
        Assert.IsType(Of ComponentModel.Win32Exception)(RunErr)
    End Sub

#End Region

#Region "SurCmd"

    ' Runs a job answering the "Select Surface" list (shown when the drawing holds several) with the surface.
    Private Shared Function RunOnSurface(ByVal SurNam As String, ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As String
        Dim OutTxt As String = Nothing
        Answering("Select Surface", SurNam, Sub() OutTxt = RunJob(JobAct, LinArr))
        Return OutTxt
    End Function

    ' A bowl (floor 90, rim 100) whose rim dips to 96 on its east side: the pond fills to 96,
    ' where it spills east; its outline is drawn red. A zero Interval (a primary pass that never
    ' steps) is refused and the next answer taken.
    <Fact>
    Public Sub SurPndSpl_BowlSpillsAtItsLowestRimPoint()
        Assert.DoesNotContain("DS> Interval:0.0,", RunJob(AddressOf TorneTix.SurCmdUtils.SpillPoint, "Interval", "0", "Interval", "0.5"))
        Dim PntLst As New List(Of Point3d)
        For XxxInd = 0 To 4
            For YyyInd = 0 To 4
                Dim RngInd = Math.Max(Math.Abs(XxxInd - 2), Math.Abs(YyyInd - 2))
                PntLst.Add(New Point3d(64000 + XxxInd * 10, YyyInd * 10, If(RngInd = 0, 90, If(RngInd = 1, 95, If(XxxInd = 4 AndAlso YyyInd = 2, 96, 100)))))
            Next
        Next
        TorneTix.Surfaces.QuickMakeTin(PntLst, "CJLSPL")
        Dim OutTxt = RunOnSurface("CJLSPL", AddressOf TorneTix.SurCmdUtils.SpillPoint, "64001,1", "64039,39", "")
        Assert.Contains("Final Elevation: 96.00", OutTxt)
        Assert.Contains(Db.StubObjects().OfType(Of Polyline), Function(p) Not p.IsErased AndAlso p.Closed AndAlso p.ColorIndex = 1 AndAlso p.GetPoint2dAt(0).X > 64000 AndAlso p.GetPoint2dAt(0).X < 64040 AndAlso p.Area > 100)
    End Sub

    ' Two 3D lines: their four ends go to a comma separated file, with decimal points under a
    ' decimal-comma locale too.
    <Fact>
    Public Sub SurExpPts_SelectedObjectsWriteCsv()
        Dim CsvPth = TmpFil("ExpPts.csv")
        Dim SelTxt = AddEnt(New Line(New Point3d(65000, 0, 5.5), New Point3d(65010, 0, 6))) & " " & AddEnt(New Line(New Point3d(65000, 10, 7), New Point3d(65010, 10, 8)))
        Dim OutTxt As String = Nothing
        Dim OldCul = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Answering("Specify Output File", CsvPth, Sub() OutTxt = RunJob(AddressOf TorneTix.SurCmdUtils.ExportPts, SelTxt))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = OldCul
        End Try
        Assert.Equal({"65000,0,5.5", "65010,0,6", "65000,10,7", "65010,10,8"}.OrderBy(Function(l) l), IO.File.ReadAllLines(CsvPth).OrderBy(Function(l) l))
        Assert.Contains("(4) Points Extracted", OutTxt)
    End Sub

    ' An ASCII grid file becomes a grid surface of the file's name.
    <Fact>
    Public Sub SurFilImp_GridFileBecomesNamedSurface()
        ImpFil("CJLIMP.asc", "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 66000" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Assert.Equal("GRID", TorneTix.Surfaces.GetNameDict()("CJLIMP"))
        Dim SurExt As Extents3d = GrdExt("CJLIMP")
        Assert.Equal(New Point3d(66000, 0, 1), SurExt.MinPoint)
        Assert.Equal(New Point3d(66010, 10, 4), SurExt.MaxPoint)
    End Sub

    ' A Surfer ASCII grid (DSAA: columns and rows, then the X, Y and Z ranges, then the rows from
    ' the south) becomes a grid surface too.
    <Fact>
    Public Sub SurFilImp_SurferAsciiGridBecomesNamedSurface()
        ImpFil("CJLDSA.grd", "DSAA" & vbCrLf & "3 2" & vbCrLf & "66100 66120" & vbCrLf & "0 10" & vbCrLf & "5 10" & vbCrLf & "5 6 7" & vbCrLf & "8 9 10" & vbCrLf)
        Assert.Equal("GRID", TorneTix.Surfaces.GetNameDict()("CJLDSA"))
        Dim SurExt As Extents3d = GrdExt("CJLDSA")
        Assert.Equal(New Point3d(66100, 0, 5), SurExt.MinPoint)
        Assert.Equal(New Point3d(66120, 10, 10), SurExt.MaxPoint)
    End Sub

#End Region

#Region "Dialogs"

    ' The folder tree is walked by hand to a folder beside the tests (on Linux the dialog's own
    ' walk to its saved folder splits at "\" and finds no node; /tmp is not walked, as other
    ' programs' folders come and go there); a click on the grid file shows its header, and Draw
    ' outlines its extents; a click on a TIN file (exported by SurFilExp) shows its header's counts.
    <Fact>
    Public Sub SurFilRev_GridFileHeaderAndExtentsOutline()
        Dim AscPth = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CmdJobsLidTests")).FullName, "RevGrd.asc")
        IO.File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 67000" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(67100, 0, 1), New Point3d(67120, 0, 2), New Point3d(67120, 20, 3), New Point3d(67100, 20, 4), New Point3d(67110, 10, 5)}, "RevTin")
        Using ExpDlg As New TorneTix.SurFileExport
            ExpDlg.Show()
            ExpDlg.FolNam.Text = IO.Path.GetDirectoryName(AscPth) : ExpDlg.TinLst.SelectedItem = "RevTin" : ExpDlg.TinFmt.SelectedItem = "MapWorks Surface Tin (*.mst)"
            ExpDlg.Accept.PerformClick()
        End Using
        Using Dlg As New TorneTix.SurReview
            Dlg.Show()
            Dim CurNod = Dlg.DirTre.Nodes(0).Nodes("/")
            For Each FolNam In IO.Path.GetDirectoryName(AscPth).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                CurNod.Expand()
                CurNod = CurNod.Nodes.Cast(Of Windows.Forms.TreeNode).Single(Function(n) n.Text = FolNam)
            Next
            Dlg.DirTre.SelectedNode = CurNod
            Dim FilRow = Dlg.FilLst.Rows.Cast(Of Windows.Forms.DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "RevGrd.asc")
            Dlg.FilLst.CurrentCell = FilRow.Cells(0)
            GetType(Windows.Forms.Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Dlg.FilLst, {EventArgs.Empty})
            Assert.Contains(Dlg.ResGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow), Function(r) CStr(r.Cells(0).Value) = "URX:" AndAlso CStr(r.Cells(1).Value) = "67010.0000")
            Dlg.ExtDrw.PerformClick()
            ' The TIN (5 points, 4 triangles) previewed with the default Read File Header Only
            ' shows the counts of the file's header.
            Assert.True(Dlg.HdrOnl.Checked)
            Dlg.FilLst.CurrentCell = Dlg.FilLst.Rows.Cast(Of Windows.Forms.DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "RevTin.mst").Cells(0)
            GetType(Windows.Forms.Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Dlg.FilLst, {EventArgs.Empty})
            Dim RevRow = Dlg.ResGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).ToDictionary(Function(r) CStr(r.Cells(0).Value), Function(r) CStr(r.Cells(1).Value))
            Assert.Equal({"5", "4"}, {RevRow("Points:"), RevRow("Triangles:")})
        End Using
        Dim ExtPln = Db.StubObjects().OfType(Of Polyline).Single(Function(p) Not p.IsErased AndAlso p.NumberOfVertices = 4 AndAlso p.GetPoint2dAt(0).X = 67000)
        Assert.Equal(100.0, ExtPln.Area, 6)
    End Sub

#End Region

End Class
