Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>LiDAR ground and plot commands (SurLidGnd, SurLidPlt) and the surface plot, shapefile and web elevation dialogs (AppCommand.5), run as a licensed user reaches them; web tiles come from a cache folder of the class's own, never the network.</summary>
Public Class CmdJobsSur2Tests

#Region "Helpers"

    ' The class's own temp folder (kept short for Mono's file dialog).
    Private Shared Function TmpDir() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsSur2Tests")).FullName
    End Function

    ' A file path in the temp folder, any old copy removed.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim FilPth As String = IO.Path.Combine(TmpDir(), FilNam)
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' Writes a plain LAS file of points {x, y, z, class}; returns its path.
    Private Shared Function LasFil(ByVal FilNam As String, ParamArray PntArr()() As Double) As String
        Dim LasPth As String = TmpFil(FilNam)
        Dim LasWrt As New LASzip.Net.laszip()
        With LasWrt.header
            .number_of_point_records = PntArr.Length
            .min_x = PntArr.Min(Function(p) p(0)) : .max_x = PntArr.Max(Function(p) p(0))
            .min_y = PntArr.Min(Function(p) p(1)) : .max_y = PntArr.Max(Function(p) p(1))
            .min_z = PntArr.Min(Function(p) p(2)) : .max_z = PntArr.Max(Function(p) p(2))
        End With
        LasWrt.open_writer(LasPth, False)
        For Each LasPnt In PntArr
            LasWrt.set_coordinates({LasPnt(0), LasPnt(1), LasPnt(2)})
            LasWrt.point.classification = CByte(LasPnt(3))
            LasWrt.write_point()
        Next
        LasWrt.close_writer()
        Return LasPth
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
    Private Shared Sub WithTiles(ByVal DwgExt As Extents3d, ByVal ZomLev As Integer, ByVal JobAct As Action)
        Dim CacFol As String = IO.Directory.CreateDirectory(IO.Path.Combine(TmpDir(), "Web")).FullName
        Dim GeoWin = TorneTix.Project.TileWindow(TorneTix.Project.TransformExtents("UTM84-33N", "LL84", DwgExt), ZomLev)
        For RowNum = GeoWin.RowMin To GeoWin.RowMax
            For ColNum = GeoWin.ColMin To GeoWin.ColMax
                Dim TilPth As String = CacFol & "\" & "ZEN-" & ZomLev & "-" & ColNum & "-" & RowNum & ".png"
                Using TilBmp As New Drawing.Bitmap(256, 256)
                    Using TilGfx = Drawing.Graphics.FromImage(TilBmp)
                        TilGfx.Clear(Drawing.Color.FromArgb(128, 100, 0))
                    End Using
                    ' Twice: Mono's File.Exists maps the "\" to a folder (MONO_IOMAP), while its Image.FromFile
                    ' (libgdiplus) takes the name as it stands, one file beside the folder.
                    TilBmp.Save(TilPth, Drawing.Imaging.ImageFormat.Png)
                    Using PngStm As New IO.MemoryStream
                        TilBmp.Save(PngStm, Drawing.Imaging.ImageFormat.Png)
                        IO.File.WriteAllBytes(TilPth, PngStm.ToArray())
                    End Using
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
                                            BoxFrm.Controls.OfType(Of Windows.Forms.Button).First(Function(b) b.Text.Replace("&", "") = BtnTxt).PerformClick()
                                        Next
                                    End Sub
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

    ' The entities of the type that the job adds to the drawing.
    Private Shared Function Added(Of T As Entity)(ByVal JobAct As Action) As List(Of T)
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        JobAct()
        Return Db.StubObjects().OfType(Of T).Where(Function(e) Not OldIds.Contains(e.ObjectId) AndAlso Not e.IsErased).ToList()
    End Function

#End Region

#Region "SurLid"

    ' Over flat web tiles (100), a point 0.5 above and one 3 below are ground; one 5 above is not.
    <Fact>
    Public Sub SurLidGnd_PointsWithinToleranceOfWebSurfaceBecomeGround()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim LasPth = LasFil("LidGnd.las", {95000, 5000000, 100.5, 6}, {95010, 5000010, 105, 2}, {95020, 5000020, 97, 6})
        Dim OutTxt As String = Nothing
        WithTiles(TorneTix.SupExtExtents3d.ExpandBy(New Extents3d(New Point3d(95000, 5000000, 0), New Point3d(95020, 5000020, 0)), 20), 15,
                  Sub() Answering("Select Lidar Files", LasPth, Sub() OutTxt = RunJob(AddressOf TorneTix.SurLidarUtils.ClassGround, "", "1")))
        Assert.Contains("Ground: 2, Other: 1", OutTxt)
        Assert.Equal({CByte(2), CByte(0), CByte(2)}, LasCls(IO.Path.Combine(TmpDir(), "LidGnd (Grounded).laz")))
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

End Class
