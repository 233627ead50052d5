Imports SupMapsTypes
Imports GlobalMath
Imports GlobalProjections

Imports SupExtFuncDb.SupExtDatabase
Imports SupExtFuncGr.SupExtCollections
Imports SupExtFuncGr.SupExtControls
Imports SupExtFuncGr.SupExtDictionary
Imports SupExtFuncGr.SupExtEditor
Imports SupExtFuncGr.SupExtGeomTwoD
Imports SupExtFuncGr.SupExtImage
Imports SupExtFuncGr.SupExtRegistry
Imports SupExtFuncGr.SupExtStrings

Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Builds a raster mosaic from a web tile service and places it in model space, georeferenced to a
''' window picked in the drawing. The window in drawing units (WldExt) is transformed to lat/long
''' (GeoExt) and turned into a tile row/column range (TilWin) for the chosen zoom. TileGenerate
''' downloads tiles or reuses cached ones, stitches them into a temporary file and shows it in the
''' preview. ImgIns_Click then copies that file beside the drawing and inserts it, scaled and
''' rotated to the tile footprint. Service settings move between the form fields, the registry (at
''' load and close) and .tms files, and the IsInit flag stops zoom-list rebuilds from triggering
''' tile recalculation.
''' </summary>
Public Class ImgTmsTiles
    ''' <summary>
    ''' Coordinate system code of the active drawing, read once at load and used as the source
    ''' system whenever WldExt is transformed to lat/long.
    ''' </summary>
    Private DwgSys As String = ""
    ''' <summary>
    ''' Path of the last stitched mosaic in the temp folder; TileGenerate sets it, ImgIns_Click
    ''' copies it and the form deletes it when closing.
    ''' </summary>
    Private TmpFil As String = ""
    ''' <summary>
    ''' True while the form or the zoom list is being rebuilt, so ZomLev_SelectedIndexChanged does
    ''' not compute tiles from a half-filled list; load and TabCon_Selected clear it when they
    ''' finish.
    ''' </summary>
    Private IsInit As Boolean = True
    Private DatChg As Boolean = False
    Private SelChg As Boolean = False
    ''' <summary>
    ''' Lat/long extents of the picked window, derived from WldExt; both calls to Project.TileWindow
    ''' take this, not the drawing-unit extents.
    ''' </summary>
    Private GeoExt As Extents3d = New Extents3d
    ''' <summary>
    ''' Picked window in drawing units; it starts as the current view at load and WinPik_Click
    ''' replaces it.
    ''' </summary>
    Private WldExt As Extents3d = New Extents3d
    ''' <summary>
    ''' Tile row/column range for the current zoom; its counts size the preview and mosaic bitmaps
    ''' at 256 pixels per tile, and the row/column buttons edit its bounds directly.
    ''' </summary>
    Private TilWin As Project.RowColWind = New Project.RowColWind
    ''' <summary>
    ''' Brush for the placeholder text; SetIcons switches it to white for a dark theme.
    ''' </summary>
    Private MsgCol As System.Drawing.Brush = Brushes.Black
    ''' <summary>
    ''' Registry subkey and help topic shared by every persisted setting of this form.
    ''' </summary>
    Private ObjKey As String = "ImgTmsTil"
    ''' <summary>
    ''' Inserts the last generated mosaic; it relies on TmpFil and TilWin still matching, which is
    ''' why a zoom change disables this button until GenImg runs again.
    ''' </summary>
    Private Sub ImgIns_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImgIns.Click
        Using DbsTrn = ActDbs().TransactionManager.StartTransaction
            Dim curspc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim dwgpth As String = IO.Path.GetDirectoryName(ActDbs.Filename) & "\"
            Dim tilcod As String = SrvCod.Text
            ' Example: code ABC, zoom 15, rows 100 to 102 and columns 200 to 203 with a .jpg temp
            ' file give "ABC 15 100-200 102-203.jpg" in the drawing's folder.
            Dim filpth As String = dwgpth & tilcod & " " & ZomLev.Text & " " & TilWin.RowMin & "-" & TilWin.ColMin & " " & TilWin.RowMax & "-" & TilWin.ColMax & IO.Path.GetExtension(TmpFil).ToLower
            ' The four corner points are used in pairs below: 0-3 and 1-2 span the image width,
            ' 0-1 and 2-3 its height, and point 0 is the insertion corner.
            Dim geopts As List(Of Point3d) = Project.FromLatLon(Project.TileExtents(TilWin, CInt(ZomLev.Text)), -1)
            ' Averaging the azimuths of both width edges, and below the lengths of both edge
            ' pairs, gives one rotation and one size for the whole image.
            Dim zomazm As Double = (SupGenMath.Azimuth(geopts(0), geopts(3)) + SupGenMath.Azimuth(geopts(1), geopts(2))) / 2.0
            Dim lonwid As Double = (SupGenMath.Distance(geopts(0), geopts(3), False) + SupGenMath.Distance(geopts(1), geopts(2), False)) / 2.0
            Dim lathgt As Double = (SupGenMath.Distance(geopts(0), geopts(1), False) + SupGenMath.Distance(geopts(2), geopts(3), False)) / 2.0
            ' Overwrites an earlier copy with the same code, zoom and tile range, so re-inserting
            ' the same window reuses one file.
            IO.File.Copy(TmpFil, filpth, True)
            Dim imgdef As RasterImageDef = ImageLoad(ActDbs, filpth)
            Dim imgref As RasterImage = SupExtBlockRec.AddImage(curspc, imgdef, geopts(0), lonwid, lathgt)
            ' The image is rotated by 90 minus the averaged azimuth: 90 gives no rotation, and 88
            ' gives 2 degrees, converted to radians.
            imgref.Rotation = SupGenMath.Deg2Rad(90 - zomazm)
            ' Sent to the back so the drawing's own entities stay visible over the image.
            SupExtBlockRec.MoveToBottom(curspc, imgref.ObjectId)
            DbsTrn.Commit()
        End Using
        EchoString(ActEdt, "The imported image(s) should be used for general reference", True)
        EchoString(ActEdt, "only.  Use extreme caution when tracing geometry onto images", True)
        EchoString(ActEdt, "especially if the image represents a large scale area!", True)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Persists all sixteen fields under ObjKey so MainForm_Load restores them next time, then
    ''' removes the temp mosaic; an inserted image keeps working because it uses the copy beside the
    ''' drawing.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "SrvKey", SrvKey.Text)
        RegPutValue("MapWorks", ObjKey, "SrvCod", SrvCod.Text)
        RegPutValue("MapWorks", ObjKey, "SrvDes", SrvDes.Text)
        RegPutValue("MapWorks", ObjKey, "SrvUrl", SrvUrl.Text)
        RegPutValue("MapWorks", ObjKey, "SecPro", SecPro.Text)
        RegPutValue("MapWorks", ObjKey, "FilExt", FilExt.Text)
        RegPutValue("MapWorks", ObjKey, "ZomMin", ZomMin.Text)
        RegPutValue("MapWorks", ObjKey, "ZomMax", ZomMax.Text)
        RegPutValue("MapWorks", ObjKey, "RefUrl", RefUrl.Text)
        RegPutValue("MapWorks", ObjKey, "LonMin", LonMin.Text)
        RegPutValue("MapWorks", ObjKey, "LatMin", LatMin.Text)
        RegPutValue("MapWorks", ObjKey, "LonMax", LonMax.Text)
        RegPutValue("MapWorks", ObjKey, "LatMax", LatMax.Text)
        RegPutValue("MapWorks", ObjKey, "UsrNam", UsrNam.Text)
        RegPutValue("MapWorks", ObjKey, "PasWrd", PasWrd.Text)
        RegPutValue("MapWorks", ObjKey, "ApiKey", ApiKey.Text)
        If IO.File.Exists(TmpFil) Then IO.File.Delete(TmpFil)
    End Sub
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape reaches here even when a control has focus, because load sets KeyPreview.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
    ''' <summary>
    ''' Order matters: theme, then stored settings (ZomMin and ZomMax must be set before ZoomReset
    ''' builds the zoom list), then the drawing's coordinate system, then the first window from the
    ''' current view.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If SupExtEditor.DarkTheme(ActEdt) Then
            SupExtControls.SetDark(Me)
            SetIcons()
        End If
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' Each field falls back to the given default when the registry holds no value for it under
        ' ObjKey.
        SrvKey.Text = RegGetValue("MapWorks", ObjKey, "SrvKey", "ESRI World Imagery")
        SrvCod.Text = RegGetValue("MapWorks", ObjKey, "SrvCod", "EWI")
        SrvDes.Text = RegGetValue("MapWorks", ObjKey, "SrvDes", "ESRI ArcGIS World Imagery (Copyright Esri, DigitalGlobe, GeoEye, i-cubed, USDA FSA, USGS, AEX, Getmapping, Aerogrid, IGN, IGP, swisstopo, and the GIS User Community)")
        SrvUrl.Text = RegGetValue("MapWorks", ObjKey, "SrvUrl", "http://server.arcgisonline.com/arcgis/rest/services/World_Imagery/MapServer/tile/[z]/[y]/[x].jpg")
        SecPro.Text = RegGetValue("MapWorks", ObjKey, "SecPro", "Default")
        FilExt.Text = RegGetValue("MapWorks", ObjKey, "FilExt", "JPG")
        ZomMin.Text = RegGetValue("MapWorks", ObjKey, "ZomMin", "10")
        ZomMax.Text = RegGetValue("MapWorks", ObjKey, "ZomMax", "19")
        RefUrl.Text = RegGetValue("MapWorks", ObjKey, "RefUrl", "http://links.esri.com/agol_tou")
        LonMin.Text = RegGetValue("MapWorks", ObjKey, "LonMin", "-180.0")
        LatMin.Text = RegGetValue("MapWorks", ObjKey, "LatMin", "-90.0")
        LonMax.Text = RegGetValue("MapWorks", ObjKey, "LonMax", "180.0")
        LatMax.Text = RegGetValue("MapWorks", ObjKey, "LatMax", "90.0")
        UsrNam.Text = RegGetValue("MapWorks", ObjKey, "UsrNam", "")
        PasWrd.Text = RegGetValue("MapWorks", ObjKey, "PasWrd", "")
        ApiKey.Text = RegGetValue("MapWorks", ObjKey, "ApiKey", "")
        Using DbsTrn = ActDbs.TransactionManager.StartTransaction
            ' DwgSys is read only here and reused for every later transform.
            DwgSys = Project.DwgCodeGet
            Dim sysdat As Project.PrjDatRec = Project.SystemDetails(DwgSys)
            Me.Text = Me.Text & " - " & Project.DisplayDescription(sysdat)
            DbsTrn.Commit()
        End Using
        ' The starting window is the current view, so once a zoom is chosen the tiles cover what
        ' is on screen.
        WldExt = SupExtPoint3d.Extents(CurrWindow(ActEdt))
        GeoExt = Project.TransformExtents(DwgSys, "LL84", WldExt)
        ' This runs before ZoomReset fills the zoom list, so the tile window is built later by
        ' ZomLev_SelectedIndexChanged.
        WindowCalcLatLong()
        WindowViewReset()
        ZoomReset()
        Me.KeyPreview = True
        ' Only from here on does a zoom selection trigger tile calculation.
        IsInit = False
    End Sub
    Private Sub MainForm_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Keeps the tile summary label stretching with the form while leaving 600 pixels for the
        ' controls beside it.
        TilLbl.Width = Me.Width - 600
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(ActEdt, ObjKey)
    End Sub
    Private Sub StaNot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StaNot.Click
        ' The tag holds the reference URL that WindowViewReset copies in; an empty tag does
        ' nothing.
        If StaNot.Tag IsNot Nothing AndAlso StaNot.Tag.ToString.Length > 0 Then Process.Start(StaNot.Tag)
    End Sub
    Private Sub StaLbl_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StaNot.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub
    Private Sub StaLbl_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StaNot.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Returning to the first tab discards the tile window and rebuilds the zoom list from ZomMin
    ''' and ZomMax, which may have been edited; IsInit blocks the index-change handler while the
    ''' list is cleared, and a zero TotCnt makes WindowViewReset draw the placeholder.
    ''' </summary>
    Private Sub TabCon_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles TabCon.Selected
        If e.TabPageIndex = 0 Then
            IsInit = True
            TilWin.TotCnt = 0
            WindowViewReset()
            ZoomReset()
            IsInit = False
        End If
    End Sub
    ''' <summary>
    ''' The form is hidden while points are picked and shown again even on cancel; WldExt is
    ''' replaced only when both corners return OK.
    ''' </summary>
    Private Sub WinPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WinPik.Click
        SupExtEditor.FormHide(ActEdt, Me, False)
        Dim selpt1 As New Bricscad.EditorInput.PromptPointOptions(vbCrLf & "DS> First Corner:")
        Dim ptaval As Bricscad.EditorInput.PromptPointResult = ActEdt.GetPoint(selpt1)
        If ptaval.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim selpt2 As New Bricscad.EditorInput.PromptCornerOptions(vbCrLf & "DS> Other Corner:", ptaval.Value)
            Dim ptbval As Bricscad.EditorInput.PromptPointResult = ActEdt.GetCorner(selpt2)
            If ptbval.Status = Bricscad.EditorInput.PromptStatus.OK Then
                ' New extents are started so AddPoint does not merge the new corners into the old
                ' window; the corners may come in any order because Extents3d keeps the min and
                ' max.
                WldExt = New Extents3d
                WldExt.AddPoint(ptaval.Value)
                WldExt.AddPoint(ptbval.Value)
                WindowCalcLatLong()
                WindowViewReset()
            End If
        End If
        SupExtEditor.FormShow(ActEdt, Me, False)
    End Sub
    ''' <summary>
    ''' Refreshes GeoExt from WldExt (drawing system DwgSys to LL84); only when ZomLev passes
    ''' IsValid does it echo the window, recompute TilWin and redraw.
    ''' </summary>
    Private Sub WindowCalcLatLong()
        GeoExt = Project.TransformExtents(DwgSys, "LL84", WldExt)
        If IsValid(ZomLev.Text) Then
            EchoString(ActEdt, "DS> Lat/Long Window (" & GeoExt.MinPoint.X.ToString("N4") & "," & GeoExt.MinPoint.Y.ToString("N4") & ")-(" & GeoExt.MaxPoint.X.ToString("N4") & "," & GeoExt.MaxPoint.Y.ToString("N4") & ")", True)
            TilWin = Project.TileWindow(GeoExt, CInt(ZomLev.Text))
            WindowViewReset()
        End If
    End Sub
    ''' <summary>
    ''' With tiles, the preview becomes a blank bitmap of 256 pixels per tile with its grid; for
    ''' example 3 columns by 2 rows give 768 by 512. With none, a panel-sized placeholder message is
    ''' drawn, and the labels are refreshed in both cases.
    ''' </summary>
    Private Sub WindowViewReset()
        If TilWin.TotCnt > 0 Then
            Try
                VuePic.Image = New Bitmap(TilWin.ColCnt * 256, TilWin.RowCnt * 256)
                TileDrawGrid()
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        Else
            ' The old image is disposed only after the new one is assigned, so the picture box
            ' never holds a disposed image.
            Dim oldimg As Image = VuePic.Image
            VuePic.Image = New Bitmap(VuePan.Width, VuePan.Height)
            If oldimg IsNot Nothing Then oldimg.Dispose()
            Dim picrct As New System.Drawing.Rectangle(New Point, New Size(VuePan.Width, VuePan.Height))
            Dim pictxt As String = "Confirm configuration and" & vbCrLf & "select desired zoom level !"
            Dim picfnt As New System.Drawing.Font("Arial", 16)
            Using picgrh As Graphics = Graphics.FromImage(VuePic.Image)
                Using pictxr As StringFormat = New StringFormat()
                    pictxr.Alignment = StringAlignment.Center
                    pictxr.LineAlignment = StringAlignment.Center
                    picgrh.DrawString(pictxt, picfnt, MsgCol, picrct, pictxr)
                End Using
            End Using
            picfnt.Dispose()
            TilLbl.Text = SrvCod.Text & " 0" & " Rows, " & 0 & " Columns, 0 Tiles"
            VuePic.Refresh()
        End If
        ' The service labels and link tag follow the current fields, so edits show after the next
        ' reset.
        SrvLbl.Text = SrvKey.Text & ":"
        StaNot.Text = SrvDes.Text
        StaNot.Tag = RefUrl.Text
    End Sub
    ''' <summary>
    ''' Rebuilds the zoom list from ZomMin to ZomMax inclusive; 10 and 19 give ten entries, and a
    ''' minimum above the maximum leaves the list empty. Deselecting first clears the chosen zoom.
    ''' </summary>
    Private Sub ZoomReset()
        ZomLev.SelectedIndex = -1
        ZomLev.Items.Clear()
        ' Implicit conversion of the text throws if the field is not numeric.
        Dim zomlow As Integer = ZomMin.Text
        Dim zomtop As Integer = ZomMax.Text
        For zomidx As Integer = zomlow To zomtop
            ZomLev.Items.Add(zomidx)
        Next
    End Sub
    ''' <summary>
    ''' Reads the section labelled "TMS Config 9.0"; every key must be present, because indexing a
    ''' missing key throws KeyNotFoundException after the earlier fields are already overwritten.
    ''' </summary>
    Private Sub TmsLod_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmsLod.Click
        Using browse As New OpenFileDialog
            browse.Filter = "TMS Configuration Files (*.tms)|*.tms"
            browse.Title = "Select Config File"
            browse.InitialDirectory = MapDefault.GenDatFol
            If browse.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim sitdic As New Dictionary(Of String, String)
                ReadIniFile(sitdic, browse.FileName, "TMS Config 9.0")
                SrvKey.Text = sitdic("SrvKey")
                SrvCod.Text = sitdic("SrvCod")
                SrvDes.Text = sitdic("SrvDes")
                SrvUrl.Text = sitdic("SrvUrl")
                SecPro.Text = sitdic("SecPro")
                FilExt.Text = sitdic("FilExt")
                ZomMin.Text = sitdic("ZomMin")
                ZomMax.Text = sitdic("ZomMax")
                RefUrl.Text = sitdic("RefUrl")
                LonMin.Text = sitdic("LonMin")
                LatMin.Text = sitdic("LatMin")
                LonMax.Text = sitdic("LonMax")
                LatMax.Text = sitdic("LatMax")
                UsrNam.Text = sitdic("UsrNam")
                PasWrd.Text = sitdic("PasWrd")
                ApiKey.Text = sitdic("ApiKey")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Blanks every field for a new configuration, except SecPro, which returns to Default; the
    ''' combo boxes are deselected rather than emptied.
    ''' </summary>
    Private Sub TmsNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmsNew.Click
        SrvKey.Text = ""
        SrvCod.Text = ""
        SrvDes.Text = ""
        SrvUrl.Text = ""
        SecPro.Text = "Default"
        FilExt.SelectedIndex = -1
        ZomMin.SelectedIndex = -1
        ZomMax.SelectedIndex = -1
        RefUrl.Text = ""
        LonMin.Text = ""
        LatMin.Text = ""
        LonMax.Text = ""
        LatMax.Text = ""
        UsrNam.Text = ""
        PasWrd.Text = ""
        ApiKey.Text = ""
    End Sub
    Private Sub TmsRef_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmsRef.Click
        If IsValid(RefUrl.Text) Then Process.Start(RefUrl.Text)
    End Sub
    ''' <summary>
    ''' Writes the same sixteen keys under the same section label that TmsLod reads, so a saved file
    ''' loads back unchanged.
    ''' </summary>
    Private Sub TmsSav_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmsSav.Click
        Using browse As New SaveFileDialog
            browse.Filter = "TMS Configuration Files (*.tms)|*.tms"
            browse.Title = "Select Config File"
            browse.InitialDirectory = MapDefault.GenDatFol
            If browse.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim sitdic As New Dictionary(Of String, String)
                sitdic.Add("SrvKey", SrvKey.Text)
                sitdic.Add("SrvCod", SrvCod.Text)
                sitdic.Add("SrvDes", SrvDes.Text)
                sitdic.Add("SrvUrl", SrvUrl.Text)
                sitdic.Add("SecPro", SecPro.Text)
                sitdic.Add("FilExt", FilExt.Text)
                sitdic.Add("ZomMin", ZomMin.Text)
                sitdic.Add("ZomMax", ZomMax.Text)
                sitdic.Add("RefUrl", RefUrl.Text)
                sitdic.Add("LonMin", LonMin.Text)
                sitdic.Add("LatMin", LatMin.Text)
                sitdic.Add("LonMax", LonMax.Text)
                sitdic.Add("LatMax", LatMax.Text)
                sitdic.Add("UsrNam", UsrNam.Text)
                sitdic.Add("PasWrd", PasWrd.Text)
                sitdic.Add("ApiKey", ApiKey.Text)
                WriteIniFile(sitdic, browse.FileName, "TMS Config 9.0")
            End If
        End Using
    End Sub
    Private Sub TmsWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmsWeb.Click
        Process.Start("http://www.maptools.example/tmslist.htm")
    End Sub
    ''' <summary>
    ''' Called only for a dark theme: swaps in the light variants of the eight row/column button
    ''' icons and a white placeholder brush.
    ''' </summary>
    Private Sub SetIcons()
        TilRat.Image = ImgLst.Images("RowAddTop-LT")
        TilRab.Image = ImgLst.Images("RowAddBot-LT")
        TilRrt.Image = ImgLst.Images("RowDelTop-LT")
        TilRrb.Image = ImgLst.Images("RowDelBot-LT")
        TilCal.Image = ImgLst.Images("ColAddLft-LT")
        TilCar.Image = ImgLst.Images("ColAddRgt-LT")
        TilCrl.Image = ImgLst.Images("ColDelLft-LT")
        TilCrr.Image = ImgLst.Images("ColDelRgt-LT")
        MsgCol = Brushes.White
    End Sub
    Private Sub TilCal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilCal.Click
        ' Add buttons move one bound out by one tile and rebuild at once; ColMin 200 becoming 199
        ' adds a column on the left.
        TilWin.ColMin -= 1
        TileGenerate()
    End Sub
    Private Sub TilCar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilCar.Click
        TilWin.ColMax += 1
        TileGenerate()
    End Sub
    Private Sub TilCrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilCrl.Click
        ' Removal works only while the span is above zero, so at least one column or row remains;
        ' with ColMin = ColMax = 200 the click is ignored.
        If TilWin.ColMax - TilWin.ColMin > 0 Then
            TilWin.ColMin += 1
            TileGenerate()
        End If
    End Sub
    Private Sub TilCrr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilCrr.Click
        If TilWin.ColMax - TilWin.ColMin > 0 Then
            TilWin.ColMax -= 1
            TileGenerate()
        End If
    End Sub
    Private Sub TilRab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilRab.Click
        TilWin.RowMax += 1
        TileGenerate()
    End Sub
    Private Sub TilRat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilRat.Click
        ' RowMin is drawn at the top of the mosaic, so lowering it adds a row above.
        TilWin.RowMin -= 1
        TileGenerate()
    End Sub
    Private Sub TilRrb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TilRrb.Click
        If TilWin.RowMax - TilWin.RowMin > 0 Then
            TilWin.RowMax -= 1
            TileGenerate()
        End If
    End Sub
    Private Sub TilRrt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilRrt.Click
        If TilWin.RowMax - TilWin.RowMin > 0 Then
            TilWin.RowMin += 1
            TileGenerate()
        End If
    End Sub
    Private Sub GenImg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenImg.Click
        TileGenerate()
        ' This is the only place that enables insertion, and only after a mosaic has been built.
        ImgIns.Enabled = True
    End Sub
    Private Sub ZomLev_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ZomLev.SelectedIndexChanged
        ' A zoom change makes the current mosaic stale, so insertion is disabled; tiles are
        ' recalculated only after init, while SelChg is false and a valid window exists.
        ImgIns.Enabled = False
        If Not IsInit AndAlso Not SelChg AndAlso SupExtExtents3d.IsValid(WldExt) Then
            TilWin = Project.TileWindow(GeoExt, CInt(ZomLev.Text))
            WindowViewReset()
            TileDrawGrid()
        End If
    End Sub
    ''' <summary>
    ''' Draws red lines every 256 pixels; 3 columns give lines at 256, 512 and 768, the last falling
    ''' just past the 768-pixel width, so the rectangle inset by one pixel closes the right and
    ''' bottom edges.
    ''' </summary>
    Private Sub TileDrawGrid()
        Using pictbx As Graphics = Graphics.FromImage(VuePic.Image)
            Using picpen As New Pen(System.Drawing.Color.Red, 1)
                For row = 1 To TilWin.RowCnt
                    Dim yval As Integer = row * 256
                    pictbx.DrawLine(picpen, 0, yval, VuePic.Image.Width, yval)
                Next
                For col = 1 To TilWin.ColCnt
                    Dim xval As Integer = col * 256
                    pictbx.DrawLine(picpen, xval, 0, xval, VuePic.Image.Height)
                Next
                pictbx.DrawRectangle(picpen, 0, 0, VuePic.Image.Width - 1, VuePic.Image.Height - 1)
            End Using
        End Using
        VuePic.Refresh()
        TilLbl.Text = SrvCod.Text & " " & TilWin.RowCnt & " Rows, " & TilWin.ColCnt & " Columns, " & TilWin.TotCnt & " Tiles"
    End Sub
    ''' <summary>
    ''' Stitches the tile window into one bitmap, taking each tile from the cache folder or
    ''' downloading and caching it, then saves the result to TmpFil and shows it in the preview with
    ''' the grid.
    ''' </summary>
    Private Sub TileGenerate()
        If TilWin.TotCnt > 0 Then
            ' SecurityProtocol is process-wide, so the current value is kept and restored in
            ' Finally whatever happens.
            Dim secold As Net.SecurityProtocolType = System.Net.ServicePointManager.SecurityProtocol
            Try
                Dim tilcod As String = SrvCod.Text
                Dim tilmsg As String = "DS> Generating " & tilcod & "-" & ZomLev.Text & " Image, " & TilWin.RowCnt & " Rows, " & TilWin.ColCnt & " Cols, " & TilWin.TotCnt & " Tiles"
                EchoString(ActEdt, tilmsg, False)
                Dim faddlt As Integer = 0
                Dim tilurl As String = SrvUrl.Text
                ' Cache names use a two-digit zoom, so 9 becomes "09", while the URL gets the zoom
                ' text unpadded.
                Dim tilzom As String = Format(CSng(ZomLev.Text), "00")
                Dim imgbmp As New Bitmap(TilWin.ColCnt * 256, TilWin.RowCnt * 256)
                Using imggph = Graphics.FromImage(imgbmp)
                    imggph.Clear(System.Drawing.Color.Transparent)
                    Dim ypos As Integer = 0
                    ProgressInit(ActEdt, "Assembling: ", TilWin.TotCnt)
                    ' Rows run top-down and columns left-right; xpos goes back to zero for each
                    ' row.
                    For row As Long = TilWin.RowMin To TilWin.RowMax
                        Dim xpos As Integer = 0
                        For col As Integer = TilWin.ColMin To TilWin.ColMax
                            ' The cache key is code, zoom, column, row and extension, for example
                            ' ABC-15-200-100.jpg; a tile found here skips the network.
                            Dim filpth As String = MapDefault.GenWebFol & "\" & tilcod & "-" & tilzom & "-" & col & "-" & row & "." & FilExt.Text.ToLower
                            Dim filbmp As Bitmap = Nothing
                            If Not IO.File.Exists(filpth) Then
                                Dim lognam As String = UsrNam.Text
                                Dim logpsw As String = PasWrd.Text
                                Dim logkey As String = ApiKey.Text
                                ' Template placeholders are filled per tile: with zoom 15, column
                                ' 200 and row 100, a template ending "[z]/[y]/[x]" becomes
                                ' "15/100/200".
                                Dim webpth As String = tilurl.Replace("[z]", ZomLev.Text).Replace("[x]", col).Replace("[y]", row).Replace("[ApiKey]", logkey)
                                ' The protocol is set before each download; text outside these
                                ' cases leaves the current setting in place.
                                Select Case SecPro.Text
                                    Case "Default" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.SystemDefault
                                    Case "SSL3" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Ssl3
                                    Case "TLS1.0" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls
                                    Case "TLS1.1" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11
                                    Case "TLS1.2" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                                    Case "TLS1.3" : System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls13
                                End Select
                                Dim webreq As Net.HttpWebRequest = System.Net.WebRequest.Create(webpth)
                                ' Credentials are attached only when both name and password are
                                ' valid; the API key travels in the URL instead.
                                If IsValid(lognam) AndAlso IsValid(logpsw) Then webreq.Credentials = New Net.NetworkCredential(lognam, logpsw)
                                Using webrsp As Net.HttpWebResponse = webreq.GetResponse
                                    Using imgstm As IO.Stream = webrsp.GetResponseStream
                                        Using imgfil As Image = Image.FromStream(imgstm)
                                            ' The tile is copied into its own Bitmap before the
                                            ' stream closes, and the original is written to the
                                            ' cache for later runs.
                                            filbmp = New Bitmap(imgfil)
                                            imgfil.Save(filpth)
                                        End Using
                                    End Using
                                    webrsp.Close()
                                End Using
                                ' Counts downloaded tiles for the cached percentage.
                                faddlt = faddlt + 1
                            Else
                                Using cacimg As Image = Image.FromFile(filpth)
                                    filbmp = New Bitmap(cacimg)
                                End Using
                            End If
                            Dim drwpnt As New Point(xpos, ypos)
                            Dim drwsiz As New Size(256, 256)
                            Dim drwrct As New Rectangle(drwpnt, drwsiz)
                            ' Each tile is drawn into its 256-pixel square whatever its native
                            ' size.
                            imggph.DrawImage(filbmp, drwrct)
                            filbmp.Dispose()
                            xpos = xpos + 256
                            ProgressBump(ActEdt)
                        Next
                        ypos = ypos + 256
                    Next
                    ProgressStop(ActEdt)
                End Using
                ' Example: 12 tiles with 3 downloaded print "75% Cached."
                EchoString(ActEdt, tilmsg & ", " & Format((TilWin.TotCnt - faddlt) / TilWin.TotCnt, "0%") & " Cached.", True)
                ' A fixed temp name means each run overwrites the previous mosaic; the FilExt
                ' extension makes FormatByExt pick the encoding.
                TmpFil = IO.Path.GetTempPath & "tempfile." & FilExt.Text.ToLower
                imgbmp.Save(TmpFil, FormatByExt(TmpFil))
                imgbmp.Dispose()
                ' The preview is reloaded from the saved file and copied into a new Bitmap, so the
                ' file stays unlocked for ImgIns_Click to copy and for the closing handler to
                ' delete.
                Using fs As IO.FileStream = New IO.FileStream(TmpFil, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using fsimg As Image = Image.FromStream(fs)
                        Dim oldimg As Image = VuePic.Image
                        VuePic.Image = New Bitmap(fsimg)
                        If oldimg IsNot Nothing Then oldimg.Dispose()
                    End Using
                    fs.Close()
                End Using
                TileDrawGrid()
            Catch ex As Exception
                ' Any network, decode or file error abandons the whole mosaic and shows the
                ' exception text.
                MsgBox(ex.ToString)
            Finally
                System.Net.ServicePointManager.SecurityProtocol = secold
            End Try
        End If
    End Sub
End Class
