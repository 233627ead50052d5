Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>LiDAR ground and plot commands (SurLidGnd, SurLidPlt) and the surface plot, shapefile and web elevation dialogs (AppCommand.PrjToGen), run as a licensed user reaches them; web tiles come from a cache folder of the class's own, never the network.</summary>
Public Class LidarAndSurfacePlotCommandTests

#Region "Helpers"

    ' The class's own temp folder (kept short for Mono's file dialog).
    Private Shared Function TmpDir() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "LidarPlotTests")).FullName
    End Function

    ' A file path in the temp folder, any old copy removed.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim FilPth As String = IO.Path.Combine(TmpDir(), FilNam)
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' Writes a plain LAS file of points {x, y, z, class} in the class's temp folder; returns its path.
    Private Shared Function LasFil(ByVal FilNam As String, ParamArray PntArr()() As Double) As String
        Return WriteLas(TmpFil(FilNam), PntArr)
    End Function

    ' The classes of a (plain) LAS file's points, in file order.
    Private Shared Function LasCls(ByVal LasPth As String) As List(Of Byte)
        Dim RetLst As New List(Of Byte)
        Dim LasRdr As New LASzip.Net.laszip()
        Assert.Equal(0, LasRdr.open_reader(LasPth, False))
        For PntInd As Long = 1 To LasRdr.header.number_of_point_records
            LasRdr.read_point() : RetLst.Add(LasRdr.point.classification)
        Next
        LasRdr.close_reader()
        Return RetLst
    End Function

    ' Runs the job with the WebFol setting on a cache folder of flat terrarium tiles (elevation 100)
    ' at the zoom over the drawing window, under the name TilePoints reads, so it never downloads.
    ' Tiles of TilSiz pixels square (each folder its own size).
    Private Shared Sub WithTiles(ByVal DwgExt As Extents3d, ByVal ZomLev As Integer, ByVal JobAct As Action, Optional ByVal TilSiz As Integer = 256)
        Dim CacFol As String = IO.Directory.CreateDirectory(IO.Path.Combine(TmpDir(), "Web" & TilSiz)).FullName
        Dim GeoWin = TorneTix.Project.TileWindow(TorneTix.Project.TransformExtents("UTM84-33N", "LL84", DwgExt), ZomLev)
        For RowNum = GeoWin.RowMin To GeoWin.RowMax
            For ColNum = GeoWin.ColMin To GeoWin.ColMax
                Dim TilPth As String = IO.Path.Combine(CacFol, "ZEN-" & ZomLev & "-" & ColNum & "-" & RowNum & ".png")
                Using TilBmp As New Drawing.Bitmap(TilSiz, TilSiz)
                    Using TilGfx = Drawing.Graphics.FromImage(TilBmp)
                        TilGfx.Clear(Drawing.Color.FromArgb(128, 100, 0))
                    End Using
                    TilBmp.Save(TilPth, Drawing.Imaging.ImageFormat.Png)
                End Using
                Assert.True(IO.File.Exists(TilPth))
            Next
        Next
        Dim OldFol As String = TorneTix.MapDefault.GenWebFol
        TorneTix.MapDefault.GenWebFol = CacFol
        Try
            JobAct()
        Finally
            TorneTix.MapDefault.GenWebFol = OldFol
        End Try
    End Sub

    ' Runs the job clicking the button of the message box of that title when it shows.
    Private Shared Sub Clicking(ByVal BoxTtl As String, ByVal BtnTxt As String, ByVal JobAct As Action)
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        For Each BoxFrm In Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.Form).Where(Function(f) f.Text = BoxTtl AndAlso f.Visible).ToArray()
                                            Dim BoxBtn = BoxFrm.Controls.OfType(Of Windows.Forms.Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = BtnTxt)
                                            If BoxBtn IsNot Nothing Then BoxBtn.PerformClick()
                                        Next
                                    End Sub
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

#End Region

#Region "SurLid"

    ' Over flat web tiles (100), a point 0.5 above and one 3 below are ground; one 5 above is not.
    ' (Tiles cover the file's box widened as ClassGround widens it.) Over one-pixel tiles there are
    ' no reference points: the file is skipped, and left closed.
    <Fact>
    Public Sub SurLidGnd_PointsWithinToleranceOfWebSurfaceBecomeGround()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim LasPth = LasFil("LidGnd.las", {95000, 5000000, 100.5, 6}, {95010, 5000010, 105, 2}, {95020, 5000020, 97, 6})
        Dim OutTxt As String = Nothing
        Dim GndExt = TorneTix.SupExtExtents3d.ExpandBy(New Extents3d(New Point3d(95000, 5000000, 0), New Point3d(95020, 5000020, 0)), 20 / TorneTix.SupGenUnits.UnitScale(2, -1))
        WithTiles(GndExt, 15, Sub() Answering("Select Lidar Files", LasPth, Sub() OutTxt = RunJob(AddressOf TorneTix.SurLidarUtils.ClassGround, "", "1")))
        Assert.Contains("Ground: 2, Other: 1", OutTxt)
        Assert.Equal({CByte(2), CByte(0), CByte(2)}, LasCls(IO.Path.Combine(TmpDir(), "LidGnd (Grounded).laz")))
        WithTiles(GndExt, 15, Sub() Answering("Select Lidar Files", LasPth, Sub() OutTxt = RunJob(AddressOf TorneTix.SurLidarUtils.ClassGround, "", "1")), 1)
        Assert.Contains("Total of (0) Reference", OutTxt)
        IO.File.Open(LasPth, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
    End Sub

    ' A point inside a picked building outline stays class 0 though it lies on the web surface.
    <Fact>
    Public Sub SurLidGnd_PointInsideBuildingOutlineStaysUnclassed()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim LasPth = LasFil("LidBld.las", {95500, 5000000, 100.2, 2}, {95520, 5000020, 100.2, 6})
        Dim BldPln As Polyline = ClosedPln(New Point2d(95495, 4999995), New Point2d(95505, 4999995), New Point2d(95505, 5000005), New Point2d(95495, 5000005))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(BldPln)
            Trn.AddNewlyCreatedDBObject(BldPln, True)
            Trn.Commit()
        End Using
        WithTiles(TorneTix.SupExtExtents3d.ExpandBy(New Extents3d(New Point3d(95500, 5000000, 0), New Point3d(95520, 5000020, 0)), 20 / TorneTix.SupGenUnits.UnitScale(2, -1)), 15,
                  Sub() Answering("Select Lidar Files", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ClassGround, BldPln.Handle.ToString(), "1")))
        Assert.Equal({CByte(0), CByte(2)}, LasCls(IO.Path.Combine(TmpDir(), "LidBld (Grounded).laz")))
    End Sub

    ' Class 2 points inside the window are plotted; a class 6 point and one outside are not.
    <Fact>
    Public Sub SurLidPlt_ChosenClassInsideWindowIsPlotted()
        Dim LasPth = LasFil("LidPlt.las", {95100, 100, 5, 2}, {95110, 110, 6, 6}, {95300, 100, 7, 2})
        Dim NewPts = Added(Of DBPoint)(Sub() Clicking("Lidar Tools", "Yes", Sub() Answering("Select Lidar Files", LasPth,
                               Sub() RunJob(AddressOf TorneTix.SurLidarUtils.PlotPoints, "2", "95000,0", "95200,200"))))
        Assert.Equal(New Point3d(95100, 100, 5), NewPts.Single().Position)
    End Sub

    ' Answering No to the warning ends the job before any file is asked for.
    <Fact>
    Public Sub SurLidPlt_NoEndsBeforeFileDialog()
        Dim NewPts = Added(Of DBPoint)(Sub() Clicking("Lidar Tools", "No", Sub() RunJob(AddressOf TorneTix.SurLidarUtils.PlotPoints)))
        Assert.Empty(NewPts)
    End Sub

#End Region

#Region "Dialogs"

    ' A 2 x 2 ASCII grid (nodes 1..4) at X; returns its path.
    Private Shared Function AscFil(ByVal FilNam As String, ByVal EasMin As Integer) As String
        Dim AscPth = TmpFil(FilNam)
        IO.File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner " & EasMin & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Return AscPth
    End Function

    ' A TIN of the points made and exported by SurFilExp as SurNam.mst in the temp folder; returns its path.
    Private Shared Function TinFil(ByVal SurNam As String, ByVal ParamArray PntArr() As Point3d) As String
        Dim TinPth = TmpFil(SurNam & ".mst")
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d)(PntArr), SurNam)
        Using ExpDlg As New TorneTix.SurFileExport
            ExpDlg.Show()
            ExpDlg.FolNam.Text = IO.Path.GetDirectoryName(TinPth) : ExpDlg.TinLst.SelectedItem = SurNam : ExpDlg.TinFmt.SelectedItem = "MapWorks Surface Tin (*.mst)"
            ExpDlg.Accept.PerformClick()
        End Using
        Return TinPth
    End Function

    ' Runs SurPlotAll on the data file and the steps (ending on a button); returns what it added of one type.
    Private Shared Function PltRun(Of T As Entity)(ByVal SrcPth As String, ByVal DlgAct As Action(Of TorneTix.SurPlotAll)) As List(Of T)
        Return Added(Of T)(Sub()
                               Using Dlg As New TorneTix.SurPlotAll
                                   Dlg.Show()
                                   Answering("Select Data Source", SrcPth, Sub() Dlg.FilSel.PerformClick())
                                   DlgAct(Dlg)
                               End Using
                           End Sub)
    End Function

    ' A grid drawn as 3D points with a minimum elevation of 2: its nodes but the one at 1.
    <Fact>
    Public Sub SurPltAll_GridNodesAboveMinimumPlotAsPoints()
        Dim AscPth = AscFil("PltAll.asc", 95500)
        Dim NewPts = PltRun(Of DBPoint)(AscPth, Sub(Dlg)
                                                    Dlg.DrwPts.Checked = True : Dlg.DrwInt.Checked = True : Dlg.LimMin.Text = "2"
                                                    Dlg.Accept.PerformClick()
                                                End Sub)
        Assert.Equal({2.0, 3.0, 4.0}, NewPts.Select(Function(p) p.Position.Z).OrderBy(Function(z) z).ToArray())
        Assert.All(NewPts, Sub(p) Assert.InRange(p.Position.X, 95500.0, 95510.0))
    End Sub

    ' Draw outlines the loaded grid's extents; a TIN file's border is drawn closed on its corners.
    <Fact>
    Public Sub SurPltAll_ExtentsDrawAsOutline()
        Dim AscPth = AscFil("PltExt.asc", 95600)
        Dim NewPln = PltRun(Of Polyline)(AscPth, Sub(Dlg) Dlg.ExtDrw.PerformClick())
        Assert.Equal(100.0, NewPln.Single().Area, 6)
        Assert.Equal(New Point2d(95600, 0), NewPln.Single().GetPoint2dAt(0))
        ' A TIN file's border (drawn by Accept) is a closed polyline of its 4 corners, none repeated.
        Dim TinPth = TinFil("PltBor", New Point3d(95700, 0, 1), New Point3d(95720, 0, 2), New Point3d(95720, 20, 3), New Point3d(95700, 20, 4))
        NewPln = PltRun(Of Polyline)(TinPth, Sub(Dlg)
                                                 Dlg.DrwExt.Checked = True
                                                 Dlg.Accept.PerformClick()
                                             End Sub)
        Dim BorPln = NewPln.Single(Function(p) p.Closed)
        Assert.Equal(4, BorPln.NumberOfVertices)
        Assert.Equal(400.0, BorPln.Area, 6)
    End Sub

    ' A TIN plotted as a subdivision mesh at exaggeration 2 (base 1) keeps all 4 triangles.
    <Fact>
    Public Sub SurPltAll_ExaggeratedTinMeshKeepsEveryTriangle()
        Dim TinPth = TinFil("PltSdm", New Point3d(95800, 0, 1), New Point3d(95820, 0, 2), New Point3d(95820, 20, 3), New Point3d(95800, 20, 4), New Point3d(95810, 10, 5))
        Dim NewMsh = PltRun(Of SubDMesh)(TinPth, Sub(Dlg)
                                                     Dlg.DrwSdm.Checked = True : Dlg.DrwInt.Checked = True : Dlg.VerExg.Text = "2"
                                                     Dlg.Accept.PerformClick()
                                                 End Sub)
        Assert.Equal(4, NewMsh.Single().NumberOfFaces)
    End Sub

    ' A grid plotted as a mesh at exaggeration 2 (base 1): nodes 1..4 rise to 1, 3, 5, 7.
    <Fact>
    Public Sub SurPltAll_GridMeshIsExaggerated()
        Dim AscPth = AscFil("PltMsh.asc", 95900)
        Dim NewMsh = PltRun(Of SubDMesh)(AscPth, Sub(Dlg)
                                                     Dlg.DrwSdm.Checked = True : Dlg.DrwInt.Checked = True : Dlg.VerExg.Text = "2"
                                                     Dlg.Accept.PerformClick()
                                                 End Sub)
        Assert.Equal({1.0, 3.0, 5.0, 7.0}, NewMsh.Single().Vertices.Cast(Of Point3d).Select(Function(p) p.Z).OrderBy(Function(z) z).ToArray())
    End Sub

    ' In a UTM84-33N drawing, a grid at 15E 0N whose source system is picked as LL84 has its
    ' extents drawn projected, from 500000,0.
    <Fact>
    Public Sub SurPltAll_PickedSourceSystemProjectsExtents()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim AscPth = TmpFil("PltPrj.asc")
        IO.File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 15" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 0.001" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Dim NewPln = PltRun(Of Polyline)(AscPth, Sub(Dlg)
                                                     Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
                                                         AddHandler AnsTmr.Tick, Sub(s, e)
                                                                                     For Each SelDlg In Windows.Forms.Application.OpenForms.OfType(Of TorneTix.ComSysSelect).Where(Function(f) f.Visible).ToArray()
                                                                                         SelDlg.CatLst.Text = TorneTix.Project.FindCategory("LL84")
                                                                                         SelDlg.WrkGrd.CurrentCell = SelDlg.WrkGrd(0, SelDlg.WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "LL84").Index)
                                                                                         SelDlg.Accept.PerformClick() : SelDlg.WrkGrd.Rows.Clear()
                                                                                     Next
                                                                                 End Sub
                                                         AnsTmr.Start() : Dlg.SrcSel.PerformClick()
                                                     End Using
                                                     Dlg.ExtDrw.PerformClick()
                                                 End Sub)
        Assert.Equal(500000.0, NewPln.Single().GetPoint2dAt(0).X, 3)
    End Sub

    ' Point records with an ELEV field become a TIN surface of the file's name.
    <Fact>
    Public Sub SurShpRed_PointElevationsBecomeNamedTin()
        Dim ShpPth = TmpFil("CJS2SHP.shp")
        Using ShpOut As New TorneTix.ShapeFile
            ShpOut.Create(ShpPth, TorneTix.ShapeSupport.ShapeType.Point)
            ShpOut.AddField("ELEV", "N", 10, 2)
            For Each ShpPnt In {New Point3d(96000, 0, 0), New Point3d(96010, 0, 0), New Point3d(96010, 10, 0), New Point3d(96000, 10, 0)}
                ShpOut.WritePoint(ShpPnt)
                ShpOut.WriteData(New Dictionary(Of String, String) From {{"ELEV", CStr(50 + ShpPnt.X - 96000 + ShpPnt.Y)}})
            Next
            ShpOut.WriteIndex()
        End Using
        Using Dlg As New TorneTix.SurShapeRead
            Dlg.Show()
            ' Mono lays the field list out 4 pixels high, where its first selection fails
            ' (ListBox.GetItemRectangle index out of range): it is given its designed size.
            Dlg.FldLst.Dock = Windows.Forms.DockStyle.None : Dlg.FldLst.Size = New Drawing.Size(143, 90)
            Answering("Select Shape File", ShpPth, Sub() Dlg.ShpSel.PerformClick())
            Assert.Equal("ELEV", Dlg.FldLst.Text)
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim SurTin As New TorneTix.TinSurface
            Assert.True(SurTin.LoadTin(TorneTix.Surfaces.KeyName("CJS2SHP")))
            Assert.Equal({50.0, 60.0, 60.0, 70.0}, SurTin.Points.Select(Function(p) p.Z).OrderBy(Function(z) z).ToArray())
        End Using
    End Sub

    ' A blank surface name is refused with a message and the form stays open.
    <Fact>
    Public Sub SurShpRed_BlankNameIsRefused()
        Using Dlg As New TorneTix.SurShapeRead
            Dlg.Show()
            Dlg.SurNam.Text = "" : Dlg.Accept.Enabled = True
            Clicking(Dlg.Text, "OK", Sub() Dlg.Accept.PerformClick())
            Assert.True(Dlg.Visible)
        End Using
    End Sub

    ' Tile method over a 30 m window: the tile pixels inside it become points at the tiles' 100.
    <Fact>
    Public Sub SurWebElv_CachedTilePixelsInWindowBecomePoints()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim NewPts As List(Of DBPoint) = Nothing
        WithTiles(New Extents3d(New Point3d(97000, 5000000, 0), New Point3d(97030, 5000030, 0)), 15,
                  Sub() NewPts = Added(Of DBPoint)(Sub()
                                                       Using Dlg As New TorneTix.SurWebElev
                                                           Dlg.Show()
                                                           Dlg.TilMth.Checked = True : Dlg.TilZom.SelectedItem = "15"
                                                           Dlg.OutPts.Checked = True : Dlg.PntLay.Text = "CJS2WEB"
                                                           RunJob(Sub() Dlg.TilPik.PerformClick(), "97000,5000000", "97030,5000030")
                                                           Dlg.Accept.PerformClick()
                                                       End Using
                                                   End Sub))
        Assert.NotEmpty(NewPts)
        Assert.All(NewPts, Sub(p)
                               Assert.Equal(100.0, p.Position.Z, 6)
                               Assert.Equal("CJS2WEB", p.Layer)
                               Assert.InRange(p.Position.X, 96990.0, 97040.0)
                           End Sub)
    End Sub

    ' File output: the tile points go to the chosen comma separated file, under its X,Y,Z header.
    <Fact>
    Public Sub SurWebElv_CachedTilePointsWriteChosenFile()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim CsvPth = TmpFil("WebElv.csv")
        WithTiles(New Extents3d(New Point3d(97100, 5000000, 0), New Point3d(97120, 5000020, 0)), 15,
                  Sub()
                      Using Dlg As New TorneTix.SurWebElev
                          Dlg.Show()
                          Dlg.TilMth.Checked = True : Dlg.TilZom.SelectedItem = "15" : Dlg.OutFil.Checked = True
                          Answering("Specify Output File", CsvPth, Sub() Dlg.ExtSel.PerformClick())
                          RunJob(Sub() Dlg.TilPik.PerformClick(), "97100,5000000", "97120,5000020")
                          Dlg.Accept.PerformClick()
                      End Using
                  End Sub)
        Dim CsvLin = IO.File.ReadAllLines(CsvPth).Where(Function(l) l.Trim() <> "").ToArray()
        Assert.Equal("X,Y,Z", CsvLin(0))
        Assert.True(CsvLin.Length > 1)
        Assert.All(CsvLin.Skip(1), Sub(l) Assert.Equal(100.0, CDbl(l.Split(","c)(2)), 3))
    End Sub

    ' Tile method with no window picked: refused with a message, nothing drawn, the form stays.
    <Fact>
    Public Sub SurWebElv_NoTileWindowIsRefused()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Using Dlg As New TorneTix.SurWebElev
            Dlg.Show()
            Dlg.TilMth.Checked = True : Dlg.OutPts.Checked = True
            Dim NewPts = Added(Of DBPoint)(Sub() Clicking(Dlg.Text, "OK", Sub() Dlg.Accept.PerformClick()))
            Assert.Empty(NewPts)
            Assert.True(Dlg.Visible)
        End Using
    End Sub

    ' Grid method with no server: the picked grid has 3 x 2 points, but no elevations come back,
    ' so nothing is drawn.
    <Fact>
    Public Sub SurWebElv_GridWithoutServerDrawsNothing()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim OutTxt As String = Nothing
        Dim NewPts = Added(Of DBPoint)(Sub()
                                           Using Dlg As New TorneTix.SurWebElev
                                               Dlg.Show()
                                               Dlg.GrdMth.Checked = True : Dlg.GrdSrv.SelectedIndex = 0 : Dlg.GrdInt.Value = 30
                                               Dlg.OutPts.Checked = True
                                               OutTxt = RunJob(Sub() Dlg.GrdPik.PerformClick(), "98000,5000000", "98060,5000030")
                                               Dlg.Accept.PerformClick()
                                           End Using
                                       End Sub)
        Assert.Contains("Total of (6) Ortho Grid Points", OutTxt)
        Assert.Empty(NewPts)
    End Sub

    ' Bing chosen, then the tile method and back to the grid: the key is asked for again, so OK
    ' without one is refused and the form stays.
    <Fact>
    Public Sub SurWebElv_BingKeyRequiredAfterMethodSwitch()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Using Dlg As New TorneTix.SurWebElev
            Dlg.Show()
            Dlg.GrdMth.Checked = True : Dlg.GrdSrv.SelectedIndex = 1 : Dlg.GrdApi.Text = ""
            Dlg.TilMth.Checked = True : Dlg.GrdMth.Checked = True : Dlg.GrdInt.Value = 30
            RunJob(Sub() Dlg.GrdPik.PerformClick(), "98100,5000000", "98160,5000030")
            Clicking(Dlg.Text, "OK", Sub() Dlg.Accept.PerformClick())
            Assert.True(Dlg.Visible)
            Dlg.GrdSrv.SelectedIndex = 0
        End Using
    End Sub

#End Region

End Class
