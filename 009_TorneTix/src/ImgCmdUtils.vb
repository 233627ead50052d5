' Provides raster-image commands for the active drawing: a corner-coordinate report, insertion of
' geotagged photos as multileaders, writing a block's position and rotation into a linked JPEG's
' GPS tags, resampling images to a percentage of their resolution, and a four-way world-file
' command. The public Subs prompt through ActEdt and mostly work on ActDbs inside their own
' transaction. Where a command keeps a default, the last answer is saved to the registry under
' MapWorks with a per-command key and offered next time. PropItemPost serves GpsUpdate by encoding
' strings into EXIF property items. ReadWorldParms serves WorldCommand by returning six world
' parameters from a sidecar file or embedded tags, or an empty list.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Public Module ImgCmdUtils

    ''' <summary>
    ''' Lists every selected raster image in a grid: its name, the pixel size of its definition, and
    ''' its four corner points from Corners, formatted with two decimals by ToStringXY. The
    ''' transaction is only read from and is not committed.
    ''' </summary>
    Public Sub Coordinates()
        SetCommandHelp(ActEdt, "")

        ' A one-entry filter on DXF start code IMAGE limits the selection to raster image
        ' entities, so the RasterImage casts below hold.
        Dim ValTyp(0) As TypedValue
        ValTyp(0) = New TypedValue(DxfCode.Start, "IMAGE")
        Dim SelFtr As New SelectionFilter(ValTyp)

        Dim EntRes As PromptSelectionResult = ActEdt.GetSelection(SelFtr)
        If EntRes.Status <> PromptStatus.OK Then Exit Sub

        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Using RptBox As New DataGridView

                RptBox.AllowUserToAddRows = False
                RptBox.RowHeadersVisible = False

                RptBox.Columns.Add("COL000", "Name")
                RptBox.Columns.Add("COL001", "Width")
                RptBox.Columns.Add("COL002", "Height")
                RptBox.Columns.Add("COL003", "Point1")
                RptBox.Columns.Add("COL004", "Point2")
                RptBox.Columns.Add("COL005", "Point3")
                RptBox.Columns.Add("COL006", "Point4")

                RptBox.Tag = "Image Coordinate Report"

                For Each RefIdd As ObjectId In EntRes.Value.GetObjectIds

                    ' The entity gives the name and the corner geometry, while its definition
                    ' gives the pixel Size shown in the Width and Height columns.
                    Dim RImage As RasterImage = DbsTrn.GetObject(RefIdd, OpenMode.ForRead)
                    Dim RImgDef As RasterImageDef = RImage.ImageDefId.GetObject(OpenMode.ForRead)

                    ' Corners must return at least four points, because indexes 0 to 3 are read
                    ' below.
                    Dim ImgCrns As List(Of Point3d) = Corners(RImage)

                    ' Rows.Add returns the new row's index, which is used as the row coordinate in
                    ' the Item(column, row) writes.
                    Dim NewRowIdx As Integer = RptBox.Rows.Add
                    RptBox.Item(0, NewRowIdx).Value = RImage.Name
                    RptBox.Item(1, NewRowIdx).Value = RImgDef.Size.X
                    RptBox.Item(2, NewRowIdx).Value = RImgDef.Size.Y
                    RptBox.Item(3, NewRowIdx).Value = ToStringXY(ImgCrns(0), "0.00")
                    RptBox.Item(4, NewRowIdx).Value = ToStringXY(ImgCrns(1), "0.00")
                    RptBox.Item(5, NewRowIdx).Value = ToStringXY(ImgCrns(2), "0.00")
                    RptBox.Item(6, NewRowIdx).Value = ToStringXY(ImgCrns(3), "0.00")

                Next

                ' One grid is shown for the whole selection, after all images are read.
                PromptOutput(RptBox)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Places each chosen geotagged JPEG or TIFF as an anonymous block carried by a multileader
    ''' that points at the photo's converted position. Files whose longitude, latitude and altitude
    ''' are all zero are reported and skipped.
    ''' </summary>
    Public Sub GeoInsert()
        SetCommandHelp(ActEdt, "")

        Dim CmdIni As String = "ImgGeoIns"

        Dim ImgDlg As New OpenFileDialog
        ImgDlg.Filter = "All Supported Formats|*.jpg;*.tif|Joint Photographic Experts Group (*.jpg)|*.jpg|Tagged Image File (*.tif)|*.tif"
        ImgDlg.Title = "Select Images"
        ImgDlg.Multiselect = True
        If ImgDlg.ShowDialog <> DialogResult.OK Then Exit Sub

        Dim SclOpt As New PromptDoubleOptions(vbCrLf & "DS> Scale Factor ")
        ' The default comes from the registry value saved after the last successful prompt, or 1.0
        ' on first use. The scale drives block scale, landing gap and leader length.
        SclOpt.DefaultValue = RegGetValue("MapWorks", CmdIni, "SclOpt", 1.0)
        Dim SclRes As PromptDoubleResult = ActEdt.GetDouble(SclOpt)
        If SclRes.Status <> PromptStatus.OK Then Exit Sub
        RegPutValue("MapWorks", CmdIni, "SclOpt", SclRes.Value)

        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            ' The block table is opened for write because a new block record is added for each
            ' image.
            Dim BlkTbl As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForWrite)
            Dim BlkTrc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            Dim SrcPrj As String = DwgCodeGet()

            ' One progress step per chosen file, bumped whether the file is placed or skipped, so
            ' the count always matches the loop.
            ProgressInit(ActEdt, "Processing: ", ImgDlg.FileNames.Length)
            For Each ImgFil As String In ImgDlg.FileNames

                Dim ImgInf As ImageInfo = GetGeoInfo(ImgFil)

                Dim LatLon As New Point3d(ImgInf.LngVal, ImgInf.LatVal, ImgInf.AltVal)
                ' Point3d.Equals is exact, so only a file whose three values are all exactly zero
                ' is skipped. A photo at latitude 0 with a non-zero longitude still passes.
                If LatLon.Equals(Point3d.Origin) Then

                    EchoString(ActEdt, "DS> [" & Path.GetFileNameWithoutExtension(ImgFil) & "] Ignored, Zero Lat/Long !!!", True)

                Else

                    Dim ImgGeo As Point3d = FromLatLon(LatLon, -1)

                    Dim GeoBlk As New BlockTableRecord
                    ' The name *U makes an anonymous block, so each image gets its own block
                    ' without name clashes. The block is added to the table and to the transaction
                    ' before the image is placed in it.
                    GeoBlk.Name = "*U"
                    BlkTbl.Add(GeoBlk)
                    DbsTrn.AddNewlyCreatedDBObject(GeoBlk, True)

                    Dim ImgDef As RasterImageDef = ImageLoad(ActDbs, ImgFil)
                    ' The image sits at the block origin with scale 1, and the multileader's
                    ' BlockScale sizes it later.
                    Dim RasRef As RasterImage = AddImage(GeoBlk, ImgDef, Point3d.Origin, 1)

                    Dim RasAng As Double = ToDegrees(ImgDef.Size.Angle)
                    ' CamOri values 8, 3 and 6 rotate the image by 90, 180 and 270 degrees. Any
                    ' other value keeps rotation at zero.
                    Select Case ImgInf.CamOri
                        Case 8
                            RasRef.Rotation = Deg2Rad(90)
                        Case 3
                            RasRef.Rotation = Deg2Rad(180)
                        Case 6
                            RasRef.Rotation = Deg2Rad(270)
                    End Select

                    Dim MLdPil As Point3d = ImgGeo
                    ' The leader runs from the geo point to a tip at 135, twice the scale factor
                    ' away. With scale 2.5 the tip is 5 units from the point.
                    Dim MLdTip As Point3d = PntPolar(MLdPil, 135, MultiplyBy(SclRes.Value, 2), Double.MinValue)

                    Dim NewMld As New MLeader
                    NewMld.SetDatabaseDefaults()
                    ' AddLeader returns the leader index and AddLeaderLine the line index.
                    ' Vertices are added to the line, and the dogleg is set on the leader.
                    Dim NwlIdx As Integer = NewMld.AddLeader
                    Dim NltIdx As Integer = NewMld.AddLeaderLine(NwlIdx)
                    NewMld.SetDogleg(NwlIdx, Vector3d.XAxis)
                    NewMld.SetTextAttachmentType(TextAttachmentType.AttachmentMiddle, LeaderDirectionType.LeftLeader)
                    NewMld.AddFirstVertex(NltIdx, MLdPil)
                    NewMld.AddLastVertex(NltIdx, MLdTip)

                    ' Block content makes the anonymous block, and so the image, the leader's
                    ' label.
                    NewMld.ContentType = ContentType.BlockContent
                    NewMld.BlockContentId = GeoBlk.ObjectId
                    NewMld.BlockScale = New Scale3d(SclRes.Value)
                    ' LandingGap equals the scale factor, so the gap grows with the image.
                    NewMld.LandingGap = SclRes.Value

                    BlkTrc.AppendEntity(NewMld)
                    DbsTrn.AddNewlyCreatedDBObject(NewMld, True)

                End If

                ProgressBump(ActEdt)

            Next
            ProgressStop(ActEdt)

            ' Commit happens once, after all files, so an exception part way through the loop
            ' discards every placement.
            DbsTrn.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' For each selected block reference that has a hyperlink to a .JPG, writes the block's
    ''' position as GPS latitude, longitude and altitude, and its rotation as image direction and
    ''' destination bearing, into that photo's EXIF data. The file is overwritten after a backup.
    ''' </summary>
    Public Sub GpsUpdate()
        SetCommandHelp(ActEdt, "")

        ActEdt.WriteMessage(vbLf & "DS> Select GpsCamera Blocks ...")

        Dim TypVal(0) As TypedValue
        ' Only INSERT entities are offered for selection, and the TypeOf check below still guards
        ' the cast.
        TypVal.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
        Dim SelFtr As New SelectionFilter(TypVal)

        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFtr)
        If SelRes.Status <> PromptStatus.OK Then Exit Sub

        Dim ImgCnt As Integer = 0

        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim SrcPrj As String = DwgCodeGet()

            For Each ObjIdd As ObjectId In SelRes.Value.GetObjectIds

                Dim EntObj As Entity = DbsTrn.GetObject(ObjIdd, OpenMode.ForRead)
                If TypeOf EntObj Is BlockReference Then

                    Dim BrfRef As BlockReference = EntObj
                    ' References without hyperlinks are skipped silently and are not counted.
                    If BrfRef.Hyperlinks.Count > 0 Then

                        ' Retrieve Image Name from Link
                        Dim ImgNam As String = ""
                        ' Every link is scanned, and a later .JPG link overwrites an earlier one,
                        ' so the last matching link wins. Upper-casing makes the extension test
                        ' case-insensitive.
                        For Each ImgLnk As HyperLink In BrfRef.Hyperlinks
                            If ImgLnk.Name.ToUpper.EndsWith(".JPG") Then
                                ' With an empty SubLocation, the name is used as is when absolute,
                                ' or resolved against the drawing's full path when relative.
                                ' Otherwise SubLocation is prefixed directly, with no separator
                                ' added.
                                If ImgLnk.SubLocation = "" Then
                                    If IsRelativeName(ImgLnk.Name) = False Then
                                        ImgNam = ImgLnk.Name
                                    Else
                                        ImgNam = GetRelativeRev(DwgFull(ActEdt), ImgLnk.Name)
                                    End If
                                Else
                                    ImgNam = ImgLnk.SubLocation + ImgLnk.Name
                                End If
                            End If
                        Next

                        ' When the name doesn't reach an existing file, the bare file name is
                        ' searched in the editor's search path. If no .JPG link was found, ImgNam
                        ' stays empty and the reference ends in the No File Found message.
                        If File.Exists(ImgNam) = False Then
                            Dim RelPth As String = ActEdt.FindInPath(Path.GetFileName(ImgNam), True)
                            If IsValid(RelPth) Then
                                ImgNam = RelPth
                            End If
                        End If


                        ' Load the image, update EXIF, and save under same name
                        If File.Exists(ImgNam) Then

                            ' Collect Elevation, Latitude, and Longitude info

                            Dim ObjPnt As Point3d = ToLatLon(BrfRef.Position, False)

                            ' Convert bearing to camera mounting

                            Dim CamAng As Double = Math2Azimuth(BrfRef.Rotation)

                            ' Save data to EXIF tag

                            Dim TmpPth As String = System.IO.Path.GetTempPath & "tempfile.jpg"
                            ' The bitmap is opened from a temporary copy so GDI+ doesn't hold the
                            ' original open, which lets Save below overwrite it. The same temp
                            ' name is reused for every image.
                            File.Copy(ImgNam, TmpPth, True)

                            ' Write Property Item, more info can be found at:
                            ' https://en.wikipedia.org/wiki/Exchangeable_image_file_format

                            Dim ImgBmp As New Bitmap(TmpPth)
                            ' Finally disposes the bitmap before deleting the temp copy it was
                            ' loaded from, even when a tag write or the save throws.
                            Try

                            ' WMI Coordinate Projection: 0x0000
                            PropItemPost(ImgBmp, 0, 1, 4, "2200", True)
                            ' WMI Coordinate Datum: 0x0012
                            PropItemPost(ImgBmp, 18, 2, 7, "WGS-84", True)

                            ' GPS Latitude: 0x0002
                            PropItemPost(ImgBmp, 2, 5, 24, ObjPnt.Y.ToString, True)
                            ' The hemisphere goes in its own reference tag, because PropItemPost
                            ' writes the absolute value. A latitude of exactly zero is marked S,
                            ' since the test is strictly greater than zero.
                            PropItemPost(ImgBmp, 1, 2, 2, IIf(ObjPnt.Y > 0, "N", "S"), True)
                            ' GPS Longitude: 0x0004
                            PropItemPost(ImgBmp, 4, 5, 24, ObjPnt.X.ToString, True)
                            ' In the same way, a longitude of exactly zero is marked W.
                            PropItemPost(ImgBmp, 3, 2, 2, IIf(ObjPnt.X > 0, "E", "W"), True)
                            ' GPS Altitude: 0x0006
                            PropItemPost(ImgBmp, 6, 5, 8, Math.Abs(ObjPnt.Z).ToString, True)
                            ' The altitude reference is a one-byte value: "0" above zero and "1"
                            ' otherwise. PropItemPost's type 1 branch turns these strings into
                            ' byte 0 or byte 1.
                            PropItemPost(ImgBmp, 5, 1, 1, IIf(ObjPnt.Z > 0, "0", "1"), True)
                            ' GPS Image Direction: 0x0011
                            PropItemPost(ImgBmp, 17, 5, 8, CamAng.ToString, True)
                            ' GPS Destination Bearing: 0x0018
                            PropItemPost(ImgBmp, 24, 5, 8, CamAng.ToString, False)

                            ' Make a backup if needed
                            BackupFile(ImgNam, True)

                            ' Overwrite existing file with one having correct header
                            ImgBmp.Save(ImgNam)
                            Finally
                            ImgBmp.Dispose()
                            File.Delete(TmpPth)
                            End Try
                            ' An image is counted only once its save has completed.
                            ImgCnt += 1

                        Else
                            ' A missing file is reported and not counted, and processing continues
                            ' with the next reference.
                            EchoString(ActEdt, "DS> (" & ImgNam & ") No File Found", True)
                        End If

                    End If

                End If

            Next

            DbsTrn.Commit()
        End Using

        EchoString(ActEdt, "DS> Total of (" & ImgCnt.ToString & ") Images Updated.", True)

    End Sub

    ''' <summary>
    ''' Resamples each selected image's file to a chosen percentage of its pixel size and saves it
    ''' beside the original, with the percentage in the name. It then repoints the definition at the
    ''' new file and scales the entity up by the inverse ratio. The original file is left in place.
    ''' </summary>
    Public Sub Resolution()
        SetCommandHelp(ActEdt, "")

        Dim CmdIni As String = "ImgChgRes"

        Dim ImgDct As ObjectId = RasterImageDef.GetImageDictionary(ActDbs)
        ' Without an image dictionary the drawing holds no image definitions, so there is nothing
        ' to select.
        If ImgDct.IsValid = False Then
            EchoString(ActEdt, "DS> Current Drawing Contains No Images !!!", True)
            Exit Sub
        End If

        Dim ResVal(0) As TypedValue
        ResVal(0) = New TypedValue(DxfCode.Start, "IMAGE")
        Dim ImgFtr As New SelectionFilter(ResVal)

        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(ImgFtr)
        If SelRes.Status <> PromptStatus.OK Then Exit Sub

        Dim XpcOpt As New PromptIntegerOptions(vbCrLf & "DS> Percentage of Existing Resolution:")
        ' The allowed range is 1 to 99 percent. A value of 100 would only copy the file, and zero
        ' would ask for a zero-size bitmap.
        XpcOpt.AllowZero = False
        XpcOpt.AllowNegative = False
        XpcOpt.UpperLimit = 99
        XpcOpt.DefaultValue = RegGetValue("MapWorks", CmdIni, "KepPer", 50)
        Dim XpcRes As PromptIntegerResult = ActEdt.GetInteger(XpcOpt)
        If XpcRes.Status <> PromptStatus.OK Then Exit Sub

        Dim ImgChg As Integer = 0
        RegPutValue("MapWorks", CmdIni, "KepPer", XpcRes.Value)
        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each RefIdd As ObjectId In SelRes.Value.GetObjectIds
                Dim ImgRas As RasterImage = RefIdd.GetObject(OpenMode.ForWrite)
                ' ImgDct is reused here to hold the definition id of the current image.
                ImgDct = ImgRas.ImageDefId
                Dim ImgDef As RasterImageDef = ImgDct.GetObject(OpenMode.ForWrite, True)
                Dim ImgLck As Boolean = False
                ' Only definitions used by exactly one entity are changed, because repointing a
                ' shared definition would change every image that uses it. File types outside the
                ' list, and shared definitions, pass through unchanged.
                If ImgDef.GetEntityCount(ImgLck) = 1 Then
                    Select Case ImgDef.FileType
                        Case "BMP", "JPG", "TIF", "PNG"

                            ' Create copy of original file
                            Dim Shrink As Double = XpcRes.Value / 100
                            Dim NewPath As String = Path.GetDirectoryName(ImgDef.SourceFileName)
                            Dim NewFile As String = Path.GetFileNameWithoutExtension(ImgDef.SourceFileName)
                            Dim NewExts As String = Path.GetExtension(ImgDef.SourceFileName)
                            ' For example, C:\Maps\site.jpg at 50 becomes C:\Maps\site (50%).jpg
                            ' in the same folder.
                            Dim NewName As String = NewPath & "\" & NewFile & " (" & XpcRes.Value & "%)" & NewExts

                            Dim CrnPnt As Point3d
                            Using OrgImg As Bitmap = SupExtImage.LoadByStream(ImgDef.SourceFileName)

                                ' Assigning a Double to an Integer rounds to nearest, with ties to
                                ' even. So 1000 x 800 at 50% gives 500 x 400, and a width of 333
                                ' gives 166, since 166.5 rounds to even.
                                Dim NewWdt As Integer = OrgImg.Width * Shrink
                                Dim NewHgt As Integer = OrgImg.Height * Shrink

                                Using NewImg As New Bitmap(NewWdt, NewHgt)
                                    Using GrfImg As Graphics = Graphics.FromImage(NewImg)
                                        ' DrawImage stretches the whole original into the smaller
                                        ' bitmap.
                                        GrfImg.DrawImage(OrgImg, 0, 0, NewImg.Width, NewImg.Height)
                                    End Using
                                    SaveAs(NewImg, NewName, 100)
                                End Using

                                ' Shrink is replaced by original width over new width, which is
                                ' the factor used to scale the entity. For example, 1000 / 500
                                ' gives 2.0; using the rounded pixel width keeps the entity
                                ' matched to the saved bitmap.
                                Shrink = OrgImg.Width.ToDouble / NewWdt.ToDouble

                            End Using

                            ' The definition is repointed and reloaded before the corner is read.
                            ' Scaling is then done about that first corner, so it stays fixed.
                            ImgDef.SourceFileName = NewName
                            ImgDef.Load()

                            CrnPnt = Corners(ImgRas)(0)
                            ImgRas.TransformBy(Matrix3d.Scaling(Shrink, CrnPnt))

                    End Select
                End If
                ' Counts every selected image, whether or not its file was resampled.
                ImgChg += 1
            Next
            DbsTrn.Commit()
        End Using

        EchoString(ActEdt, "DS> Total of (" & ImgChg.ToString & ") image files processed.", True)

    End Sub

    ''' <summary>
    ''' Runs one of four world-file tasks chosen by keyword, and stores the last choice as the next
    ''' default. Drawings saves one new drawing per image, Insert places images in the current model
    ''' space, Make writes world files for selected images, and Tiles draws a labelled outline for
    ''' each image's extent. The branches that read world data rely on ReadWorldParms and treat
    ''' anything other than exactly six values as no world data.
    ''' </summary>
    Public Sub WorldCommand()
        SetCommandHelp(ActEdt, "")

        Dim CmdIni As String = "ImgWldCmd"

        'Validate Option
        Dim TypOpt As New PromptKeywordOptions(vbLf & "DS> Option ")
        TypOpt.Keywords.Add("Drawings")
        TypOpt.Keywords.Add("Insert")
        TypOpt.Keywords.Add("Make")
        TypOpt.Keywords.Add("Tiles")
        TypOpt.Keywords.Default = RegGetValue("MapWorks", CmdIni, "PriOpt", "Insert")
        Dim TypRes As PromptResult = ActEdt.GetKeywords(TypOpt)
        ' Both the OK and Keyword statuses are accepted; any other status ends the command.
        If TypRes.Status <> PromptStatus.OK And TypRes.Status <> PromptStatus.Keyword Then Exit Sub
        RegPutValue("MapWorks", CmdIni, "PriOpt", TypRes.StringResult)
        Select Case TypRes.StringResult

            Case "Drawings"
                ' Create new drawings from image files with world files.
                Dim FilDlg As New OpenFileDialog
                ' The file filter is built from the image formats the editor reports.
                FilDlg.Filter = SupExtStrings.ExtFilters(ImageFormats(ActEdt))
                FilDlg.Title = "Select Image Files"
                FilDlg.Multiselect = True
                If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub

                Dim WldCnt As Integer = 0
                For Each ImgFil As String In FilDlg.FileNames
                    Dim WrlPrm As List(Of Double) = ReadWorldParms(ImgFil)
                    If WrlPrm.Count = 6 Then

                        ' Create a new drawing for the image
                        Dim NewDwg As String = ImgFil.Replace(Path.GetExtension(ImgFil), ".dwg")
                        ' Database(True, False) builds a fresh drawing with default contents and
                        ' no document, so it can be filled and saved without opening it in the
                        ' editor.
                        Using NewDbs As New Database(True, False)

                            Using DbsTrn As Transaction = NewDbs.TransactionManager.StartTransaction()
                                Dim ModBtr As BlockTableRecord = NewDbs.ModelSpace(OpenMode.ForWrite)

                                ' imageDefId is referenced by blockTableRecord like blocks and xrefs
                                Dim ImgDef As RasterImageDef = NewDbs.ImageLoad(ImgFil)
                                ' AddImage places and orients the image from the six world
                                ' parameters.
                                AddImage(ModBtr, ImgDef, WrlPrm)

                                DbsTrn.Commit()
                            End Using

                            ' Extents are set before saving, so the drawing opens showing the
                            ' image.
                            NewDbs.ZoomExtents
                            NewDbs.SaveAs(NewDwg, DwgVersion.Current)

                        End Using
                        ' Only images with world data are counted. In this branch, the others are
                        ' skipped without a message.
                        WldCnt += 1
                    End If
                Next

                EchoString(ActEdt, "DS> Total of (" & WldCnt.ToString & ") drawings created from world files.", True)

            Case "Insert"
                ' Insert multiple images into current drawing with world files.
                Dim FilDlg As New OpenFileDialog
                FilDlg.Filter = SupExtStrings.ExtFilters(ImageFormats(ActEdt))
                FilDlg.Title = "Select Image Files"
                FilDlg.Multiselect = True
                If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub

                Dim ImgCnt As Integer = 0
                Using DbsTrn As Transaction = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                    Dim ModBtr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    For Each ImgFil As String In FilDlg.FileNames
                        Dim WrlPrm As List(Of Double) = ReadWorldParms(ImgFil)
                        If WrlPrm.Count = 6 Then

                            ' imageDefId is referenced by blockTableRecord like blocks and xrefs
                            Dim ImgDef As RasterImageDef = ImageLoad(ActDbs, ImgFil)
                            Dim ImgRas As RasterImage = AddImage(ModBtr, ImgDef, WrlPrm)
                            ' Each inserted image is moved to the bottom of the draw order, so
                            ' existing linework draws over it.
                            MoveToBottom(ModBtr, ImgRas.ObjectId)
                            ImgCnt += 1

                        Else
                            EchoString(ActEdt, "DS> [" & Path.GetFileNameWithoutExtension(ImgFil) & "] Unable to determine world extents !!!", True)
                        End If
                    Next
                    DbsTrn.Commit()
                End Using

                EchoString(ActEdt, "DS> Total of (" & ImgCnt.ToString & ") images inserted, zoom extents may be necessary.", True)


            Case "Make"
                ' Create world files for the images inserted in this drawing
                Dim DocDbs As Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database

                Dim ImgDct As ObjectId = RasterImageDef.GetImageDictionary(DocDbs)
                ' The drawing must have image definitions before selection is offered. The message
                ' warns that files in the image folder will be written.
                If ImgDct.IsValid Then
                    Dim AltMsg As String = "DS> Important: World files automatically written to the image folder ..."
                    ActEdt.WriteMessage(vbCrLf & AltMsg & vbCr)
                Else
                    EchoString(ActEdt, "DS> Current Drawing Contains No Images !!!", True)
                    Exit Sub
                End If

                Dim ResVal(0) As TypedValue
                ResVal(0) = New TypedValue(DxfCode.Start, "IMAGE")
                Dim ImgFtr As New SelectionFilter(ResVal)

                Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(ImgFtr)
                If SelRes.Status <> PromptStatus.OK Then Exit Sub

                Dim WrlCnt As Integer = 0
                Using DbsTrn As Transaction = DocDbs.TransactionManager.StartTransaction
                    For Each RefIdd As ObjectId In SelRes.Value.GetObjectIds
                        Dim ImgRas As RasterImage = DbsTrn.GetObject(RefIdd, OpenMode.ForRead)
                        Dim ImgDef As RasterImageDef = DbsTrn.GetObject(ImgRas.ImageDefId, OpenMode.ForRead, True)
                        Dim ImgSrc As String = ImgDef.SourceFileName
                        Dim ImgExt As String = Path.GetExtension(ImgSrc)
                        Dim ImgFrt As String = ImgSrc.Replace(ImgExt, "")
                        ' The world file name is built from the image name by the same rule as in
                        ' ReadWorldParms, so site.tif gives site.tfw.
                        Dim Extnon As String = ImgExt.Substring(0, 2) & ImgExt.Substring(ImgExt.Length - 1, 1)
                        Dim ImgWld As String = ImgSrc.Replace(ImgExt, "") & Extnon.ToLower & "w"

                        'Write World File
                        BackupFile(ImgWld, False)
                        ' PixelToModelTransform maps pixel coordinates to model space. Its
                        ' coordinate system gives the model vector for one pixel step along X
                        ' (Xaxis), the vector for one step along Y (Yaxis), and the model point of
                        ' the pixel origin.
                        Dim XfmMtx As Matrix3d = ImgRas.PixelToModelTransform
                        Dim CstSys As CoordinateSystem3d = XfmMtx.CoordinateSystem3d
                        Using SWriter As New System.IO.StreamWriter(ImgWld, False, System.Text.Encoding.Default)
                            ' Lines are written in the order ReadWorldParms reads them back: X
                            ' step X, X step Y, Y step X, Y step Y, origin X, origin Y. Each is
                            ' written with 16 decimals.
                            SWriter.WriteLine(CstSys.Xaxis.X.ToString("f16"))
                            SWriter.WriteLine(CstSys.Xaxis.Y.ToString("f16"))
                            SWriter.WriteLine(CstSys.Yaxis.X.ToString("f16"))
                            SWriter.WriteLine(CstSys.Yaxis.Y.ToString("f16"))
                            SWriter.WriteLine(CstSys.Origin.X.ToString("f16"))
                            SWriter.WriteLine(CstSys.Origin.Y.ToString("f16"))
                            SWriter.Close()
                        End Using
                        ' One world file is counted per selected image. The transaction is only
                        ' read from.
                        WrlCnt += 1
                    Next
                End Using
                EchoString(ActEdt, "DS> Total of (" & WrlCnt.ToString & ") world files created.", True)

            Case "Tiles"
                ' Create tiles in current drawing from images with world file.
                Dim FilDlg As New OpenFileDialog
                FilDlg.Filter = SupExtStrings.ExtFilters(ImageFormats(ActEdt))
                FilDlg.Title = "Select Image Files"
                FilDlg.Multiselect = True
                If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub

                Dim TleCnt As Integer = 0
                ' All tiles are drawn in one transaction, which is committed after the loop.
                Using DbsTrn As Transaction = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                    Dim ModBtr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                    ' One progress step per file, bumped whether or not world data was found.
                    ActEdt.ProgressInit("Drawing:", FilDlg.FileNames.Length)
                    For Each ImgFil As String In FilDlg.FileNames
                        Dim WldPrm As List(Of Double) = ReadWorldParms(ImgFil)
                        If WldPrm.Count = 6 Then

                            Dim ImgCrn As New List(Of Point3d)

                            ' When both rotation terms, parameters 1 and 2, are exactly zero, the
                            ' outline is computed from the world parameters and the pixel size
                            ' without inserting the image. Otherwise the image is inserted
                            ' temporarily so its corners can be read.
                            If WldPrm(1).Equals(0.0) Then
                                If WldPrm(2).Equals(0.0) Then
                                    Dim ImgHgt As Integer
                                    Dim ImgWdt As Integer

                                    Using TmpStr As Stream = File.OpenRead(ImgFil)
                                        ' With validation off, Image.FromStream reads width and
                                        ' height without decoding all the pixel data.
                                        Using TmpImg As Image = Image.FromStream(TmpStr, False, False)
                                            ImgWdt = TmpImg.Width '    pixels WdtPxl
                                            ImgHgt = TmpImg.Height '   pixels HgtPxl
                                        End Using
                                    End Using
                                    ' World coordinates C and F name the centre of the top-left
                                    ' pixel, so the edges lie half a pixel outward. For example,
                                    ' A=0.5, E=-0.5, C=1000 and F=2000 for 200 x 100 pixels give
                                    ' Top 2000.25, Btm 1950.25, Lft 999.75 and Rgt 1099.75.
                                    Dim Top As Double = WldPrm(5) + Math.Abs(WldPrm(3)) * 0.5
                                    Dim Btm As Double = WldPrm(5) - ImgHgt * Math.Abs(WldPrm(3)) + Math.Abs(WldPrm(3)) * 0.5
                                    Dim Lft As Double = WldPrm(4) - Math.Abs(WldPrm(0)) * 0.5
                                    Dim Rgt As Double = WldPrm(4) + ImgWdt * Math.Abs(WldPrm(0)) - Math.Abs(WldPrm(0)) * 0.5
                                    ' Corners go bottom-left, top-left, top-right, bottom-right,
                                    ' matching the closed rectangle drawn below.
                                    ImgCrn.Add(New Point3d(Lft, Btm, 0))
                                    ImgCrn.Add(New Point3d(Lft, Top, 0))
                                    ImgCrn.Add(New Point3d(Rgt, Top, 0))
                                    ImgCrn.Add(New Point3d(Rgt, Btm, 0))
                                    ' GoTo skips the temporary image insert below.
                                    GoTo DrawTile
                                End If
                            End If

                            ' Add image to create standalone tile entity
                            Dim TmpDef As RasterImageDef = ActDbs.ImageLoad(ImgFil)
                            Dim TmpRef As RasterImage = AddImage(ModBtr, TmpDef, WldPrm)
                            ImgCrn = Corners(TmpRef)
                            TmpRef.Erase()
                            TmpDef.Erase()

                            ' Draw tile rectangle
DrawTile:
                            ' The tile outline is closed and given colour index 1.
                            Dim NewRec As Polyline = AddLwPolyline(ModBtr, ImgCrn, Nothing)
                            NewRec.Closed = True
                            NewRec.ColorIndex = 1

                            ' Draw tile text label
                            Dim ImgTxt As String = Path.GetFileNameWithoutExtension(ImgFil)
                            ' The file name without its extension is placed at the centroid of the
                            ' outline, centred.
                            AddMtext(ModBtr, Centroid(ImgCrn, SupExtPoint3d.CentroidMethod.Standard), 0, AttachmentPoint.MiddleCenter, ImgTxt)
                            TleCnt += 1

                        Else
                            EchoString(ActEdt, "DS> [" & Path.GetFileNameWithoutExtension(ImgFil) & "] Unable to determine world extents !!!", True)
                        End If

                        ' The progress bump comes after both the success and the failure paths.
                        ActEdt.ProgressBump()
                    Next

                    ActEdt.ProgressStop()
                    DbsTrn.Commit()
                End Using

                EchoString(ActEdt, "DS> Total of (" & TleCnt.ToString & ") image tiles drawn, zoom extents may be necessary.", True)

        End Select

    End Sub

    ''' <summary>
    ''' Writes SetVal into the property item PrpTag of PrcBmp, encoding it by the item's type. Type
    ''' 1 gets one byte per character after dots are removed, type 2 gets ASCII with a trailing
    ''' null, type 5 gets rationals, and types 3 and 4 are not written. An existing item keeps its
    ''' own type; a missing one is created with PrpTyp and a zeroed PrpLen-byte value only when
    ''' AddAbs is True, otherwise the call does nothing.
    ''' </summary>
    Private Sub PropItemPost(ByRef PrcBmp As Bitmap, ByVal PrpTag As Integer, ByVal PrpTyp As Integer, ByVal PrpLen As Integer, _
                             ByVal SetVal As String, Optional ByVal AddAbs As Boolean = True)
        Dim PrpFnd As Boolean = False
        Dim PrpVal As Imaging.PropertyItem = Nothing

        ' The first item with a matching id is used.
        For Each PrpItm As Imaging.PropertyItem In PrcBmp.PropertyItems
            If PrpItm.Id = PrpTag Then
                PrpVal = PrpItm
                PrpFnd = True
                Exit For
            End If
        Next

        If Not PrpFnd And AddAbs Then
            ' PropertyItem has no public constructor, so its non-public parameterless constructor
            ' is found and invoked through reflection.
            PrpVal = GetType(Imaging.PropertyItem).GetConstructor(Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, _
                New Type() {}, Nothing).Invoke(Nothing)
            PrpVal.Id = PrpTag
            PrpVal.Type = PrpTyp
            PrpVal.Len = PrpLen
            ' The zeroed buffer is only a placeholder; every branch that writes replaces Value
            ' before calling SetPropertyItem.
            Dim PrpWrk(PrpVal.Len - 1) As Byte
            PrpVal.Value = PrpWrk
        End If

        If PrpVal IsNot Nothing Then
            ' The branch follows the found item's type, which can differ from PrpTyp when the tag
            ' already existed.
            Select Case PrpVal.Type
                Case 3, 4
                    Exit Sub
                Case 1
                    ' Each remaining character is converted to a byte by its numeric value, so
                    ' "2200" becomes 2, 2, 0, 0 and "1" becomes 1. A non-digit character fails the
                    ' conversion.
                    Dim ValTmp As String = SetVal.Replace(".", "")
                    Dim ValWrk(ValTmp.Length - 1) As Byte
                    For MvDot As Integer = 0 To ValTmp.Length - 1
                        ValWrk(MvDot) = ValTmp.Substring(MvDot, 1)
                    Next
                    PrpVal.Value = ValWrk
                    PrcBmp.SetPropertyItem(PrpVal)
                    Exit Sub
                Case 2
                    ' For example, "WGS-84" becomes six ASCII bytes plus a terminating zero, seven
                    ' bytes in all.
                    PrpVal.Value = System.Text.Encoding.ASCII.GetBytes(SetVal + vbNullChar)
                    PrcBmp.SetPropertyItem(PrpVal)
                    Exit Sub
                Case 5
                    Select Case PrpVal.Id
                        ' Ids 2, 4 and 7 get three rationals: degrees/1, minutes/1 and
                        ' seconds*100/100, each stored as a 32-bit numerator followed by its
                        ' denominator. For example, 30.5 gives 30/1, 30/1 and 0/100. The sign is
                        ' dropped, and the hemisphere goes in a separate tag.
                        Case 2, 4, 7
                            Dim LatLng As Double = Math.Abs(CDbl(SetVal))
                            Dim ValWrk(24) As Byte
                            Dim ValDeg As Double = Math.Abs(LatLng)
                            Dim ValTmp As Double = Math.Truncate(ValDeg)
                            Dim ValDec As Double = ValDeg - ValTmp
                            ValDec *= 60
                            Dim ValMin As Double = Math.Truncate(ValDec)
                            Dim ValSec As Double = ValDec - ValMin
                            ValSec *= 60
                            Array.Copy(System.BitConverter.GetBytes(CInt32(ValTmp)), 0, ValWrk, 0, 4)
                            Array.Copy(System.BitConverter.GetBytes(CInt32(1)), 0, ValWrk, 4, 4)
                            Array.Copy(System.BitConverter.GetBytes(CInt32(ValMin)), 0, ValWrk, 8, 4)
                            Array.Copy(System.BitConverter.GetBytes(CInt32(1)), 0, ValWrk, 12, 4)
                            Array.Copy(System.BitConverter.GetBytes(CInt32(ValSec * 100)), 0, ValWrk, 16, 4)
                            Array.Copy(System.BitConverter.GetBytes(CInt32(100)), 0, ValWrk, 20, 4)
                            PrpVal.Value = ValWrk
                            PrcBmp.SetPropertyItem(PrpVal)
                        ' Other rational ids get a single numerator/denominator pair from
                        ' RationalEstimate, but only when the item value is 8 bytes long. A value
                        ' of "NaN", or a zero numerator or denominator, leaves the item unchanged.
                        Case Else
                            If PrpVal.Value.Length = 8 Then
                                Dim ValWrk(7) As Byte
                                Dim NumWrk, DenWrk As Integer
                                If SetVal <> "NaN" Then
                                    RationalEstimate(CDbl(SetVal), NumWrk, DenWrk)
                                    Array.Copy(System.BitConverter.GetBytes(CInt32(NumWrk)), 0, ValWrk, 0, 4)
                                    Array.Copy(System.BitConverter.GetBytes(CInt32(DenWrk)), 0, ValWrk, 4, 4)
                                End If
                                If NumWrk <> 0 AndAlso DenWrk <> 0 Then
                                    PrpVal.Value = ValWrk
                                    PrcBmp.SetPropertyItem(PrpVal)
                                End If
                            End If
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns the six world parameters for an image in world-file order, or an empty list when
    ''' none are found. A sidecar world file is preferred, and embedded tags are read only when that
    ''' file doesn't exist.
    ''' </summary>
    Private Function ReadWorldParms(ByVal ImgFil As String) As List(Of Double)
        Dim WldPrm As New List(Of Double)

        ' Check for World File
        Dim ImgExt As String = Path.GetExtension(ImgFil)
        Dim ImgFrt As String = ImgFil.Replace(ImgExt, "")
        ' The world file extension is built from the first and last letters of the image extension
        ' plus "w", so ".tif" gives ".tfw" and ".jpg" gives ".jgw". The extension must have at
        ' least two characters, dot included.
        Dim Extnon As String = ImgExt.Substring(0, 2) & ImgExt.Substring(ImgExt.Length - 1, 1)
        Dim WrlFil As String = ImgFil.Replace(ImgExt, "") & Extnon.ToLower & "w"
        If File.Exists(WrlFil) Then

            Dim WrlDat As New List(Of String)
            ' Text is split on CR when CRLF is present, and on LF otherwise. Text with neither
            ' gives no lines and so an empty result. Only the first six lines are parsed, and
            ' further lines are ignored.
            Dim RawDat As String = File.ReadAllText(WrlFil)
            If RawDat.Contains(vbCrLf) = True Then
                WrlDat.AddRange(RawDat.Split(vbCr))
            ElseIf RawDat.Contains(vbLf) = True Then
                WrlDat.AddRange(RawDat.Split(vbLf))
            End If

            If WrlDat.Count >= 6 Then
                For Idx As Integer = 0 To 5
                    WldPrm.Add(WrlDat.Item(Idx).ToDouble)
                Next
            End If

        Else

            ' Check for Embedded Information
            Using FStr As New FileStream(ImgFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' The file is opened with ReadWrite sharing, so it can be read while another
                ' process has it open for writing.
                Using BmpWrk As Bitmap = Image.FromStream(FStr)

                    For Each PrpItm As Imaging.PropertyItem In BmpWrk.PropertyItems
                        ' Only the first property with id 33922 is used, and the loop exits after
                        ' it.
                        If PrpItm.Id = 33922 Then

                            Dim TieWrk As List(Of Double) = BmpWrk.GetPropertyItem(33922).ToDoubleList
                            ' The pixel step comes from property 33550: the value at 0 for X, and
                            ' the value at 8, negated, for Y. Tie values at indexes 3 and 4 give
                            ' the model origin.
                            Dim ScX As Double = 0.0 + BmpWrk.GetPropertyItem(33550).ToDouble(0)
                            Dim ScY As Double = 0.0 - BmpWrk.GetPropertyItem(33550).ToDouble(8)
                            Dim IOX As Double = TieWrk(3)
                            Dim IOY As Double = TieWrk(4)

                            WldPrm.Add(ScX)
                            WldPrm.Add(0)
                            WldPrm.Add(0)
                            WldPrm.Add(ScY)
                            ' The origin is moved half a pixel inward, to the centre of the first
                            ' pixel, which is the same half-pixel offset the Tiles branch applies
                            ' back. For example, IOX 1000 with ScX 0.5 gives 1000.25.
                            WldPrm.Add(IOX + ScX.MultiplyBy(0.5))
                            WldPrm.Add(IOY + ScY.MultiplyBy(0.5))

                            Exit For

                        End If
                    Next

                    FStr.Close()

                End Using
            End Using

        End If

        ' The list is empty when there is no world file and no 33922 property, or when the world
        ' file has fewer than six lines.
        Return WldPrm

    End Function

End Module
