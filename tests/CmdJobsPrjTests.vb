Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>Projection, map file, image, figure and application command jobs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class CmdJobsPrjTests

    Private Shared ReadOnly InvCul As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ' The live objects a job added to the drawing.
    Private Shared Function NewObjs(ByVal JobAct As Action) As List(Of DBObject)
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        JobAct()
        Return Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId) AndAlso Not o.IsErased).ToList()
    End Function

    ' Runs a job with the prompts answered by the lines; returns the entities of one type it added.
    Private Shared Function NewEnts(Of T As Entity)(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of T)
        Return NewObjs(Sub() RunJob(JobAct, LinArr)).OfType(Of T)().ToList()
    End Function

    ' A position marker with its text.
    Private Shared Function AddMrk(ByVal X As Double, ByVal Y As Double, Optional ByVal TxtStr As String = "") As BlockReference
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MrkRef As BlockReference = GeoMarker.Add(New GeoMarker.MarkerData With {.InsPnt = New Point3d(X, Y, 0), .TxtStr = TxtStr, .NotStr = ""}).GetObject(OpenMode.ForWrite)
            Trn.Commit()
            Return MrkRef
        End Using
    End Function

    Private Shared Function Rows(ByVal OutTxt As String) As String()
        Return OutTxt.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ' Adds an entity to model space; returns its handle.
    Private Shared Function AddEnt(ByVal NewEnt As Entity) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            MdlSpc.AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.Handle.ToString()
    End Function

    ' The drawing on UTM zone 33N, which the projection commands need.
    Private Shared Sub OnUtm()
        RunJob(Sub() Project.DwgCodeSet("UTM84-33N"))
    End Sub

    ' The place in lat/lon (x = longitude) of a drawing point.
    Private Shared Function GeoOf(ByVal DwgPnt As Point3d) As Point3d
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return Project.ToLatLon(DwgPnt, False)
        End Using
    End Function

    ' A small folder of this class's own for its files and file dialogs.
    Private Shared Function WrkDir(ByVal SubNam As String) As String
        Dim DirPth As String = IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsPrjTests", SubNam)
        If IO.Directory.Exists(DirPth) Then IO.Directory.Delete(DirPth, True)
        IO.Directory.CreateDirectory(DirPth)
        Return DirPth
    End Function

    ' Answers Mono's folder browser with the folder (it stands on the browser's dialog form).
    Private Shared Sub AnsFolder(ByVal DirPth As String, ByVal JobAct As Action)
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            Dim PrvFld = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            AddHandler AnsTmr.Tick, Sub(s, e)
                For Each OpnFrm In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Text = "Browse For Folder" AndAlso f.Visible).ToArray()
                    Dim FolDlg As Object = OpnFrm.GetType().GetField("owner", PrvFld).GetValue(OpnFrm)
                    FolDlg.GetType().GetField("selectedPath", PrvFld).SetValue(FolDlg, DirPth)
                    OpnFrm.DialogResult = Windows.Forms.DialogResult.OK
                Next
            End Sub
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

    ' A copy of the test photo (8 x 8 pixels, EXIF GPS on the 33N central meridian) in a folder of its own.
    Private Shared Function PhotoIn(ByVal SubNam As String) As String
        Dim ImgFil As String = IO.Path.Combine(WrkDir(SubNam), SubNam & ".jpg")
        IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(CmdJobsPrjTests).Assembly.Location), "data", "AlignmentDataAndBoreholeDialogTests", "GeoPhoto.jpg"), ImgFil)
        Return ImgFil
    End Function

    ' Places an image by world file values (pixel size 1, upper left pixel centre given); returns it.
    Private Shared Function AddImg(ByVal ImgFil As String, ByVal LftX As Double, ByVal TopY As Double) As RasterImage
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim ImgRef = SupExtBlockRec.AddImage(SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), SupExtDatabase.ImageLoad(Db, ImgFil), New List(Of Double) From {1, 0, 0, -1, LftX + 0.5, TopY - 0.5})
            Trn.Commit()
            Return ImgRef
        End Using
    End Function

    ' A light polyline (bulges per vertex) in model space; returns its handle.
    Private Shared Function AddFig(ByVal PntArr() As Point2d, Optional ByVal BlgArr() As Double = Nothing) As String
        Dim FigPln As New Polyline
        For Idx As Integer = 0 To PntArr.Length - 1
            FigPln.AddVertexAt(Idx, PntArr(Idx), If(BlgArr Is Nothing, 0, BlgArr(Idx)), 0, 0)
        Next
        Return AddEnt(FigPln)
    End Function

    Private Shared Function PlnAt(ByVal PlnHnd As String) As Polyline
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return SupExtObjectId.ObjMix2Oid(PlnHnd).GetObject(OpenMode.ForRead)
        End Using
    End Function

#Region "Projection commands"

    ' PrjSlpTil: zoom 10 tiles over a UTM 33N window, closed outlines labelled with row, column (its longitude's) and level.
    <Fact>
    Public Sub PrjSlpTil_TilesCoverTheWindowWithTheirColumns()
        OnUtm()
        Dim OutTxt As String = ""
        Dim NewObj = NewObjs(Sub() OutTxt = RunJob(AddressOf PrjCmdUtils.SlippyTiles, "50000,5000000", "59999,5009999", "10"))
        Dim TilCnt As Integer = NewObj.OfType(Of Polyline).Count()
        Assert.Contains("Drawing (" & TilCnt & ") Tiles", OutTxt)
        Assert.All(NewObj.OfType(Of Polyline), Sub(p) Assert.True(p.Closed AndAlso p.NumberOfVertices = 4))
        Dim LabLst = NewObj.OfType(Of MText).Select(Function(m) m.Contents).ToList()
        Assert.All(LabLst, Sub(l) Assert.Contains("\PLEV: 10", l))
        Dim ColNum As Integer = CInt(Math.Floor((GeoOf(New Point3d(50000, 5000000, 0)).X + 180) / 360 * 1024))
        Assert.Contains(LabLst, Function(l) l.Contains("\PCOL: " & ColNum & "\P"))
    End Sub

    ' PrjMrkCmd Add: one marker at each vertex of the picked polyline.
    <Fact>
    Public Sub PrjMrkCmd_AddPutsAMarkerOnEachVertex()
        Dim PlnHnd = AddFig({New Point2d(50100, 100), New Point2d(50110, 100), New Point2d(50110, 120)})
        Dim MrkLst = NewEnts(Of BlockReference)(AddressOf PrjCmdUtils.GeoMrkCmds, "Add", PlnHnd)
        Assert.All(MrkLst, Sub(r) Assert.Equal("POSITIONMARKER", r.Name))
        Assert.Equal({"50100,100", "50110,100", "50110,120"}, MrkLst.Select(Function(r) r.Position.X & "," & r.Position.Y).OrderBy(Function(s) s))
    End Sub

    ' PrjMrkCmd Convert: a text becomes a marker on its layer carrying its words; the text goes (DELOBJ 1).
    <Fact>
    Public Sub PrjMrkCmd_ConvertTurnsTextIntoAMarker()
        Dim SrcTxt As New DBText With {.Position = New Point3d(50200, 100, 0), .TextString = "Bus Stop 7", .Layer = "0"}
        Dim MrkRef = NewEnts(Of BlockReference)(AddressOf PrjCmdUtils.GeoMrkCmds, "Convert", AddEnt(SrcTxt)).Single()
        Assert.Equal(New Point3d(50200, 100, 0), MrkRef.Position)
        Assert.True(SrcTxt.IsErased AndAlso MrkRef.Layer = "0")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("Bus Stop 7", GeoMarker.GetData(MrkRef.ObjectId).TxtStr)
        End Using
    End Sub

    ' PrjMrkCmd List: the marker's text, drawing place and its latitude/longitude on the screen.
    <Fact>
    Public Sub PrjMrkCmd_ListReportsTheMarkerInLatLon()
        OnUtm()
        Dim MrkRef = AddMrk(50300, 5000000, "LstMrk")
        Dim GeoPnt = GeoOf(MrkRef.Position)
        Dim RowLin = Rows(RunJob(AddressOf PrjCmdUtils.GeoMrkCmds, "List", MrkRef.Handle.ToString(), "Screen")).Single(Function(l) l.Contains("LstMrk"))
        Assert.Contains("5000000", RowLin)
        Assert.Contains(GeoPnt.Y.ToString().Substring(0, 7), RowLin)
        Assert.Contains(GeoPnt.X.ToString().Substring(0, 6), RowLin)
    End Sub

    ' PrjGtfImp: a stop becomes a marker at its lat/lon, keeping its columns; a shape becomes a polyline with its id.
    <Fact>
    Public Sub PrjGtfImp_StopsAndShapesComeInAtTheirPlaces()
        OnUtm()
        Dim GtfDir = WrkDir("GtfImp")
        Dim StpGeo = GeoOf(New Point3d(50400, 5000000, 0)), EndGeo = GeoOf(New Point3d(50500, 5000100, 0))
        IO.File.WriteAllLines(IO.Path.Combine(GtfDir, "stops.txt"), {"stop_id,stop_name,stop_lat,stop_lon", String.Format(InvCul, "S9,Main Street,{0},{1}", StpGeo.Y, StpGeo.X)})
        IO.File.WriteAllLines(IO.Path.Combine(GtfDir, "shapes.txt"), {"shape_id,shape_pt_lat,shape_pt_lon,shape_pt_sequence",
            String.Format(InvCul, "R1,{0},{1},1", StpGeo.Y, StpGeo.X), String.Format(InvCul, "R1,{0},{1},2", EndGeo.Y, EndGeo.X)})
        Dim NewObj = NewObjs(Sub() AnsFolder(GtfDir, AddressOf PrjCmdUtils.GtfsImport))
        Dim StpRef = NewObj.OfType(Of BlockReference).Single()
        Assert.Equal(50400.0, StpRef.Position.X, 3) : Assert.Equal(5000000.0, StpRef.Position.Y, 3)
        Dim ShpPln = NewObj.OfType(Of Polyline).Single()
        Assert.Equal(50500.0, ShpPln.GetPoint2dAt(1).X, 3) : Assert.Equal(5000100.0, ShpPln.GetPoint2dAt(1).Y, 3)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("Main Street", GeoMarker.GetData(StpRef.ObjectId).NotStr)
            Assert.Equal("S9", SupExtEntity.GetExtended(StpRef, "DSMW_XDATA")("STOP_ID"))
            Assert.Equal("R1", SupExtEntity.GetExtended(ShpPln, "DSMW_XDATA")("SHAPE_ID"))
        End Using
    End Sub

    ' PrjGtfExp: a marker is written to stops.txt (lat before lon), a polyline's vertices to shapes.txt.
    <Fact>
    Public Sub PrjGtfExp_MarkerAndPolylineAreWrittenInLatLon()
        OnUtm()
        Dim GtfDir = WrkDir("GtfExp")
        Dim MrkRef = AddMrk(50600, 5000000)
        Dim PlnHnd = AddFig({New Point2d(50600, 5000000), New Point2d(50700, 5000000)})
        Dim OutTxt As String = ""
        AnsFolder(GtfDir, Sub() OutTxt = RunJob(AddressOf PrjCmdUtils.GtfsExport, MrkRef.Handle.ToString() & " " & PlnHnd))
        Assert.Contains("Total of (1) Stops and (1) Shapes Exported.", OutTxt)
        Dim GeoPnt = GeoOf(MrkRef.Position)
        Dim StpCol = IO.File.ReadAllLines(IO.Path.Combine(GtfDir, "stops.txt"))(1).Split(","c)
        Assert.Equal(MrkRef.Handle.Value.ToString("X"), StpCol(0))
        Assert.Equal(GeoPnt.Y, Double.Parse(StpCol(3)), 9) : Assert.Equal(GeoPnt.X, Double.Parse(StpCol(4)), 9)
        Dim ShpLin = IO.File.ReadAllLines(IO.Path.Combine(GtfDir, "shapes.txt"))
        Assert.True(ShpLin.Length = 3 AndAlso ShpLin(2).EndsWith(",2"))
        Assert.Equal(GeoOf(New Point3d(50700, 5000000, 0)).X, Double.Parse(ShpLin(2).Split(","c)(1)), 9)
    End Sub

    ' PrjGeoCod (offline path; look-ups go to a fixed address): Draw toggles the marker option, kept in the settings.
    <Fact>
    Public Sub PrjGeoCod_DrawTogglesAndIsKept()
        SupExtRegistry.RegPutValue("MapWorks", "PrjGeoCod", "DrwPnt", "Yes")
        Dim OutTxt = RunJob(AddressOf PrjCmdUtils.GeoCoding, "Draw", "eXit")
        Assert.Contains("Draw [No]", OutTxt)
        Assert.Equal("No", SupExtRegistry.RegGetValue("MapWorks", "PrjGeoCod", "DrwPnt", ""))
    End Sub

    ' PrjOsmImp (offline path; the data comes from a fixed address): without a drawing system it only says so.
    <Fact>
    Public Sub PrjOsmImp_NoDrawingSystemIsReported()
        Dim OldCod As String = Project.DwgCodeGet()
        RunJob(Sub() Project.DwgCodeSet(""))
        Try
            Assert.Contains("Current Drawing System Not Assigned!", RunJob(AddressOf PrjCmdUtils.OsmGetData))
        Finally
            RunJob(Sub() Project.DwgCodeSet(OldCod))
        End Try
    End Sub

    ' PrjGooMap Point: the map address of the picked place (latitude, longitude) is printed, then
    ' handed to the browser, which Mono's Process.Start cannot open on Linux.
    <Fact>
    Public Sub PrjGooMap_PointAddressCarriesThePlaceInLatLon()
        OnUtm()
        Dim GeoLoc = GeoOf(New Point3d(50500, 5000000, 0))
        Dim OutTxt = RunJob(Sub()
                                Try
                                    PrjCmdUtils.GooMapCmds()
                                Catch ex As ComponentModel.Win32Exception
                                End Try
                            End Sub, "Point", "50500,5000000")
        Assert.Contains("http://maps.google.com/maps?q=loc:" & GeoLoc.Y & "," & GeoLoc.X, OutTxt)
    End Sub

#End Region

#Region "Map file, image and figure commands"

    ' MapFilExt: a shapefile's header bounds become a box at the top Z, thick by the Z range, with its name and type.
    <Fact>
    Public Sub MapFilExt_ShapefileBoundsBecomeALabelledBox()
        Dim ShpFil As String = IO.Path.Combine(WrkDir("FilExt"), "roads.shp")
        Using BinWrt As New IO.BinaryWriter(IO.File.Create(ShpFil))
            BinWrt.Write(New Byte() {0, 0, &H27, &HA}) : BinWrt.Write(New Byte(27) {}) : BinWrt.Write(13)
            For Each BndVal As Double In {51000, 200, 51040, 230, 10, 25} : BinWrt.Write(BndVal) : Next
            BinWrt.Write(New Byte(19) {})
        End Using
        Dim NewObj = NewObjs(Sub() Answering("Select Files", ShpFil, AddressOf GenCmdUtils.FileExtents))
        Dim BoxPln = NewObj.OfType(Of Polyline).Single()
        Assert.Equal({New Point2d(51000, 200), New Point2d(51000, 230), New Point2d(51040, 230), New Point2d(51040, 200)}, Enumerable.Range(0, 4).Select(Function(i) BoxPln.GetPoint2dAt(i)))
        Assert.True(BoxPln.Closed AndAlso BoxPln.Elevation = 25 AndAlso BoxPln.Thickness = -15)
        Dim LabTxt = NewObj.OfType(Of MText).Single()
        Assert.Equal("roads\PPolyLineZ(13)", LabTxt.Contents)
        Assert.Equal(New Point3d(51020, 215, 25), LabTxt.Location)
    End Sub

    ' ImgGeoIns: the photo comes in as a leader from its EXIF place (UTM 33N) holding the picture, scaled by the
    ' answer; two photos at once each get their own (anonymous) picture block.
    <Fact>
    Public Sub ImgGeoIns_PhotoIsLeaderedAtItsGpsPlace()
        OnUtm()
        Dim ImgFil = PhotoIn("GeoIns"), TwoFil = ImgFil.Replace("GeoIns.jpg", "GeoIns2.jpg")
        IO.File.Copy(ImgFil, TwoFil)
        Dim MldLst = NewObjs(Sub() Answering("Select Images", """" & ImgFil & """ """ & TwoFil & """", Sub() RunJob(AddressOf ImgCmdUtils.GeoInsert, "2"))).OfType(Of MLeader).ToList()
        Assert.Equal(2, MldLst.Select(Function(m) m.BlockContentId).Distinct().Count())
        Dim NewMld = MldLst.First()
        Assert.Equal(500000.0, NewMld.GetFirstVertex(0).X, 2) : Assert.Equal(5039607.476, NewMld.GetFirstVertex(0).Y, 2)
        Assert.Equal(2.0, NewMld.BlockScale.X)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim ImgRef = CType(NewMld.BlockContentId.GetObject(OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of RasterImage).Single()
            Assert.Equal(ImgFil, CType(ImgRef.ImageDefId.GetObject(OpenMode.ForRead), RasterImageDef).SourceFileName)
        End Using
    End Sub

    ' ImgGpsUpd: a camera symbol linked to a photo rewrites the photo with its place, keeping the old one as a backup.
    ' (libgdiplus writes no EXIF tags on a JPEG save: the new GPS tags can't be read back here.)
    <Fact>
    Public Sub ImgGpsUpd_LinkedPhotoIsRewrittenWithABackup()
        OnUtm()
        Dim ImgFil = PhotoIn("GpsUpd")
        Dim SymRef = AddMrk(51100, 5000000)
        SymRef.Hyperlinks.Add(New HyperLink With {.Name = ImgFil})
        Assert.Contains("Total of (1) Images Updated.", RunJob(AddressOf ImgCmdUtils.GpsUpdate, SymRef.Handle.ToString()))
        Using BakBmp As New Drawing.Bitmap(ImgFil & ".bak"), NewBmp As New Drawing.Bitmap(ImgFil)
            Assert.Contains(BakBmp.PropertyItems, Function(p) p.Id = 2)
            Assert.Equal(New Drawing.Size(8, 8), NewBmp.Size)
        End Using
    End Sub

    ' ImgChgRes: at 50 % a half-size copy of the picture serves the image, which grows about its corner to keep its ground size.
    <Fact>
    Public Sub ImgChgRes_HalfSizeCopyKeepsTheGroundSize()
        Dim ImgFil = PhotoIn("ChgRes")
        Dim ImgRef = AddImg(ImgFil, 51200, 108)
        Assert.Contains("Total of (1) image files processed.", RunJob(AddressOf ImgCmdUtils.Resolution, ImgRef.Handle.ToString(), "50"))
        Using NewBmp As New Drawing.Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(ImgFil), "ChgRes (50%).jpg"))
            Assert.Equal(New Drawing.Size(4, 4), NewBmp.Size)
        End Using
        Assert.Equal(New Point3d(51200, 100, 0), ImgRef.Orientation.Origin)
        Assert.Equal(8.0, ImgRef.Orientation.Xaxis.Length, 6) : Assert.Equal(8.0, ImgRef.Orientation.Yaxis.Length, 6)
    End Sub

    ' ImgCmdUtils.Coordinates (public call; no command calls it): the image's pixel size and its corners.
    <Fact>
    Public Sub ImgCoordinates_ReportsPixelsAndCorners()
        Dim ImgRef = AddImg(PhotoIn("Coords"), 51300, 108)
        Dim OutTxt = RunJob(AddressOf ImgCmdUtils.Coordinates, ImgRef.Handle.ToString(), "Screen")
        Dim RowLin = Rows(OutTxt).Last(Function(l) l.Contains("51300.00,100.00"))
        Assert.Matches("\b8\s+8\b", RowLin)
        Assert.Contains("51308.00,108.00", RowLin)
    End Sub

    ' The tile dialog on a window, then zoom 12, tiles from a loopback server; inserts the picture if asked.
    Private Shared Function TmsRun(ByVal DoIns As Boolean, ByRef ReqLst As List(Of String), ByRef PicSiz As Drawing.Size) As List(Of RasterImage)
        OnUtm()
        Dim TilDir = WrkDir("TmsTil"), OldWeb = MapDefault.GenWebFol
        Dim PngStm As New IO.MemoryStream, PrtNum As Integer = 19000 + New Random().Next(1000)
        Dim SrvLst As New Concurrent.ConcurrentQueue(Of String), GotSiz As Drawing.Size
        Using TilBmp As New Drawing.Bitmap(256, 256)
            TilBmp.Save(PngStm, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim HttLsn As New Net.HttpListener
        HttLsn.Prefixes.Add("http://localhost:" & PrtNum & "/tms/")
        HttLsn.Start()
        Threading.Tasks.Task.Run(Sub()
            While HttLsn.IsListening
                Try
                    Dim HttCtx = HttLsn.GetContext()
                    SrvLst.Enqueue(HttCtx.Request.Url.AbsolutePath)
                    HttCtx.Response.OutputStream.Write(PngStm.ToArray(), 0, CInt(PngStm.Length))
                    HttCtx.Response.Close()
                Catch ex As Exception
                End Try
            End While
        End Sub)
        MapDefault.GenWebFol = TilDir
        Try
            Return NewEnts(Of RasterImage)(Sub()
                Using Dlg As New ImgTmsTiles
                    Dlg.Show()
                    Dlg.SrvCod.Text = "PRJT" : Dlg.FilExt.Text = "PNG" : Dlg.SrvUrl.Text = "http://localhost:" & PrtNum & "/tms/[z]/[y]/[x].png"
                    RunJob(AddressOf Dlg.WinPik.PerformClick, "53000,5000000", "53100,5000100")
                    Dlg.ZomLev.SelectedItem = 12
                    Dlg.GenImg.PerformClick()
                    GotSiz = Dlg.VuePic.Image.Size
                    If DoIns Then Dlg.ImgIns.PerformClick()
                End Using
            End Sub)
        Finally
            HttLsn.Close()
            MapDefault.GenWebFol = OldWeb
            ReqLst = SrvLst.ToList() : PicSiz = GotSiz
        End Try
    End Function

    ' ImgTmsTil Get Selected Tiles: the window's tiles (level 12, the column of its longitude) are fetched and joined.
    <Fact>
    Public Sub ImgTmsTil_WindowTilesAreFetchedAndJoined()
        Dim ReqLst As List(Of String) = Nothing, PicSiz As Drawing.Size
        TmsRun(False, ReqLst, PicSiz)
        Assert.All(ReqLst, Sub(r) Assert.StartsWith("/tms/12/", r))
        Dim ColNum As Integer = CInt(Math.Floor((GeoOf(New Point3d(53000, 5000000, 0)).X + 180) / 360 * 4096))
        Assert.Contains(ReqLst, Function(r) r.EndsWith("/" & ColNum & ".png"))
        Assert.Equal(ReqLst.Count * 256 * 256, PicSiz.Width * PicSiz.Height)
    End Sub

    ' ImgTmsTil Insert Image: the joined picture is copied beside the drawing and placed over the tiles.
    <Fact>
    Public Sub ImgTmsTil_JoinedPictureIsInserted()
        Dim ReqLst As List(Of String) = Nothing, PicSiz As Drawing.Size
        Dim TilImg = TmsRun(True, ReqLst, PicSiz).Single()
        Assert.Equal(CDbl(PicSiz.Width) / PicSiz.Height, TilImg.Width / TilImg.Height, 1)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim ImgPth As String = CType(TilImg.ImageDefId.GetObject(OpenMode.ForRead), RasterImageDef).SourceFileName
            Assert.Equal(IO.Path.GetDirectoryName(Db.Filename), IO.Path.GetDirectoryName(ImgPth.Replace("\", "/")))
        End Using
    End Sub

    ' ImgTmsTil Save/Load: a server written to a .tms file comes back after New cleared it.
    <Fact>
    Public Sub ImgTmsTil_SavedServerLoadsBack()
        Dim TmsFil = IO.Path.Combine(WrkDir("TmsCfg"), "srv.tms")
        Using Dlg As New ImgTmsTiles
            Dlg.Show()
            Dlg.SrvCod.Text = "PRJS" : Dlg.SrvUrl.Text = "http://localhost/tiles/[z]/[x]/[y].jpg"
            Answering("Select Config File", TmsFil, AddressOf Dlg.TmsSav.PerformClick)
            Dlg.TmsNew.PerformClick()
            Assert.Equal("", Dlg.SrvCod.Text)
            Answering("Select Config File", TmsFil, AddressOf Dlg.TmsLod.PerformClick)
            Assert.Equal("PRJS", Dlg.SrvCod.Text)
            Assert.Equal("http://localhost/tiles/[z]/[x]/[y].jpg", Dlg.SrvUrl.Text)
        End Using
    End Sub

    ' FigGeoAud: a repeated vertex is dropped, the figure keeps the others.
    <Fact>
    Public Sub FigGeoAud_RepeatedVertexIsRemoved()
        Dim FigHnd = AddFig({New Point2d(52000, 0), New Point2d(52010, 0), New Point2d(52010, 0.0005), New Point2d(52020, 5)})
        Assert.Contains("1 Figure(s) Audited, 1 Duplicate(s) Removed.", RunJob(AddressOf FigCmdUtils.Audit, FigHnd, "0.001"))
        Dim FigPln = PlnAt(FigHnd)
        Assert.Equal({New Point2d(52000, 0), New Point2d(52010, 0), New Point2d(52020, 5)}, Enumerable.Range(0, FigPln.NumberOfVertices).Select(Function(i) FigPln.GetPoint2dAt(i)))
    End Sub

    ' FigPntRep: each vertex with the survey point standing on it, its azimuth and distance to the next.
    <Fact>
    Public Sub FigPntRep_VertexRowsNameThePointAndTheCourse()
        Dim PntNum As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Points.Add(New List(Of SurveyPoint) From {New SurveyPoint With {.Point = "<Auto>", .Easting = 52100, .Northing = 0, .Elevation = 0, .RawDescription = "FPR"}}, True, "")
            PntNum = Points.GetAll().Last(Function(p) p.Easting = 52100 AndAlso p.Northing = 0).Point
            Trn.Commit()
        End Using
        Dim FigHnd = AddFig({New Point2d(52100, 0), New Point2d(52100, 10)})
        Dim RowLst = Rows(RunJob(AddressOf FigCmdUtils.PointReport, FigHnd))
        Assert.Matches("^DS>\s+1\s+" & PntNum & "\s+0\.000\s+52100\.000\s+0\.000\s+0\.0000\s+10\.000$", RowLst.Single(Function(l) l.StartsWith("DS>   1")))
        Assert.Matches("^DS>\s+2\s+-\s+10\.000\s+52100\.000\s+0\.000\s*$", RowLst.Single(Function(l) l.StartsWith("DS>   2")))
    End Sub

    ' FigSegStr: the picked arc segment becomes straight, the other keeps its bulge.
    <Fact>
    Public Sub FigSegStr_PickedArcBecomesStraight()
        Dim FigHnd = AddFig({New Point2d(52200, 0), New Point2d(52210, 0), New Point2d(52220, 0)}, {0.5, 0.5, 0})
        RunJob(AddressOf FigCmdUtils.Straighten, FigHnd, "52215,-1.25")
        Dim FigPln = PlnAt(FigHnd)
        Assert.Equal(0.5, FigPln.GetBulgeAt(0)) : Assert.Equal(0.0, FigPln.GetBulgeAt(1))
    End Sub

#End Region

#Region "Application commands"

    ' AppShoHlp: with no help file beside the plug-in it says so.
    <Fact>
    Public Sub AppShoHlp_MissingHelpFileIsReported()
        Assert.Contains("DS> Help file not found", RunJob(AddressOf AppCommand.AppShoHlp))
    End Sub

    ' GMCLEAR: clearing the temporary vectors leaves the drawing as it is.
    <Fact>
    Public Sub GMCLEAR_DrawingStaysAsItIs()
        SupExtEditor.DrawLine(SupExtEditor.ActEdt, New Point3d(53000, 0, 0), New Point3d(53010, 0, 0), 1)
        Dim LivCnt = Db.StubObjects().Where(Function(o) Not o.IsErased).Count()
        Assert.Empty(NewObjs(Sub() RunJob(AddressOf AppCommand.GMCLEAR)))
        Assert.Equal(LivCnt, Db.StubObjects().Where(Function(o) Not o.IsErased).Count())
    End Sub

    ' ImgPltRas: the engine has no raster plotting; it says so.
    <Fact>
    Public Sub ImgPltRas_SaysTheEngineLacksIt()
        Assert.Contains("CAD Engine does not support this command", RunJob(AddressOf AppCommand.ImgPltRas))
    End Sub

    ' GMGETKEY (up to its message box): the key is the 12 hex digits of a working adapter, or none.
    <Fact>
    Public Sub GMGETKEY_KeyIsTheFirstWorkingAdapterAddress()
        Dim KeyStr As String = SupGenSystem.GetMacAddress()
        Assert.Matches("^([0-9A-F]{12})?$", KeyStr)
        Assert.Equal(KeyStr <> "", SupExtStrings.IsValid(KeyStr))
    End Sub

#End Region

End Class
