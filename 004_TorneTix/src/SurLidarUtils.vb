' Lidar point-cloud commands for the CAD editor. Most of the public Subs prompt through the active
' editor, read LAS or LAZ files, and then either write new LAZ files beside the sources or draw
' entities in model space. Points move one at a time from a reader into a LidarWriter, a CloudFile
' or in-memory lists. Tests on classification, polygon enclosure, surface elevation, window bounds
' or tile cell decide what is kept or changed along the way. Prompt defaults persist between runs
' through SupExtRegistry under "MapWorks" plus a per-command constant. Long loops report timings
' with EchoString and progress with ProgressInit, ProgressBump and ProgressStop, calling
' SupGenSystem.DoEvents so the editor keeps repainting.
Imports System.Drawing
Imports System.Windows.Forms
#If ACAD Then
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
#Else
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
#End If

Public Module SurLidarUtils

    ''' <summary>
    ''' Reads one file, keeps only its class 2 points, triangulates them and merges the triangles
    ''' from Surface1.Triangles into outline polygons. Each outline whose area reaches the minimum
    ''' is drawn as a closed polyline in model space, all inside one transaction. Polygon vertices
    ''' are 2D, so the outlines lie flat at the polyline's default elevation.
    ''' </summary>
    Public Sub BuildingPads()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' Registry subsection under "MapWorks" that keeps MinLen and MinAre between runs of this
        ' command.
        Const ProcConst As String = "SurLidPad"

        Using Browser As New OpenFileDialog

            ' The first filter entry lists both extensions together, so .las and .laz files both
            ' show by default.
            Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
            Browser.Title = "Select Lidar File"

            Browser.Multiselect = False
            If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            Dim LidarFilespec As String = Browser.FileName

            '==================================================
            'Identify and Extract Ground Points from Lidar File
            '==================================================
            Dim OptLenDouble As New PromptDoubleOptions(vbCrLf & "DS> Minimum Length:")
            ' The registry supplies the previous value, or 5.0 on the first run; the value the
            ' user accepts is passed later to Surface1.Triangles.
            OptLenDouble.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "MinLen", 5.0)
            Dim ResLenDouble As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(OptLenDouble)
            If ResLenDouble.Status <> PromptStatus.OK Then Exit Sub

            ' The previous minimum area, or 100.0 on the first run, becomes the prompt default.
            Dim MinAre2xNumber As Double = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "MinAre", 100.0)
            Dim OptAreDouble As New PromptDoubleOptions(vbCrLf & "DS> Minimum Area:")
            OptAreDouble.DefaultValue = MinAre2xNumber
            Dim ResAreDouble As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(OptAreDouble)
            If ResAreDouble.Status <> PromptStatus.OK Then Exit Sub

            ' Both values are stored only after both prompts succeed, so cancelling the area
            ' prompt also leaves the stored minimum length unchanged.
            SupExtRegistry.RegPutValue("MapWorks", ProcConst, "MinLen", ResLenDouble.Value)
            SupExtRegistry.RegPutValue("MapWorks", ProcConst, "MinAre", ResAreDouble.Value)

            Dim LidarPoint3ds As New List(Of Point3d)
            ' TimePoint3ds holds a start time, not a point; it is reused later to time the polygon
            ' stage.
            Dim TimePoint3ds As Date = Now()
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & "Reading Lidar File ... ", False) : SupGenSystem.DoEvents()
            Using Reader As New LidarReader

                ' When Open fails, the list stays empty and the command continues with no ground
                ' points.
                If Reader.Open(LidarFilespec) Then
                    Dim PointCount As UInteger = Reader.PointCount
                    ' GetPoint advances one record per call, and Easting, Northing, Elevation and
                    ' Classification then describe that record, so every record is read in order
                    ' even when it is dropped.
                    For IndexCount1 As UInteger = 0 To PointCount - 1
                        Reader.GetPoint()
                        ' Class 2 is the LAS ground class, so only ground returns take part in the
                        ' triangulation.
                        If Reader.Classification = 2 Then
                            LidarPoint3ds.Add(New Point3d(Reader.Easting, Reader.Northing, Reader.Elevation))
                        End If
                    Next
                End If

                Reader.Close()

            End Using
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & "Reading Lidar File ... " & Now.Subtract(TimePoint3ds).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

            Using TRANS1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                ' Model space is opened for write because the merged polylines are appended to it
                ' below.
                Dim BRECT1 As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

                'GENERATE TRIANGLES
                '==================
                Dim Triangles As New List(Of Triangle)
                Dim Surface1 As New TinSurface
                ' SetPoints and Build(True) must run before Triangles, which receives the user's
                ' minimum length; the surface is only needed to produce that list and is released
                ' at once.
                Surface1.SetPoints(LidarPoint3ds) : Surface1.Build(True)
                Triangles = Surface1.Triangles(ResLenDouble.Value)
                Surface1 = Nothing

                'CALCULATE AND DRAW POLYLINES
                '============================
                TimePoint3ds = Now
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Polygon Analysis/Drawing ... ", False) : SupGenSystem.DoEvents()

                ' Clipper works on integer coordinates, so X and Y are scaled by 10000 to keep
                ' four decimal places. For example, 1234.5678 becomes 12345678 and is divided back
                ' to 1234.5678 when the vertex is added to the polyline.
                Dim Multiplier As Double = 10000
                ' Every triangle is added as a closed subject path with no clip paths, so the
                ' union below is computed over the triangles alone.
                Dim Clipper As New TorneTix.ClipEngine.Clipper(0)
                For Each Tri1 As Triangle In Triangles
                    Dim IdxPoints As New List(Of TorneTix.ClipEngine.IntPoint)
                    IdxPoints.Add(New TorneTix.ClipEngine.IntPoint((Tri1.PointA.X * Multiplier), (Tri1.PointA.Y * Multiplier)))
                    IdxPoints.Add(New TorneTix.ClipEngine.IntPoint((Tri1.PointB.X * Multiplier), (Tri1.PointB.Y * Multiplier)))
                    IdxPoints.Add(New TorneTix.ClipEngine.IntPoint((Tri1.PointC.X * Multiplier), (Tri1.PointC.Y * Multiplier)))
                    ' The True argument marks each triangle as a closed path, which the union
                    ' needs in order to treat it as an area rather than an open line.
                    Clipper.AddPath(IdxPoints, TorneTix.ClipEngine.PolyType.ptSubject, True)
                Next

                Dim Results As New List(Of List(Of TorneTix.ClipEngine.IntPoint))
                ' With even-odd filling, a spot is inside when an odd number of paths cover it.
                ' Triangles from one triangulation share edges without overlapping, so
                ' neighbouring triangles fuse into one region. Gaps where triangles were not
                ' returned stay outside, and disjoint groups come back as separate result paths.
                If Clipper.Execute(TorneTix.ClipEngine.ClipType.ctUnion, Results, TorneTix.ClipEngine.PolyFillType.pftEvenOdd) Then
                    If Results.Count > 0 Then
                        ' Each result path becomes one polyline, and path vertex i becomes
                        ' polyline vertex i after dividing by the same multiplier.
                        For Each IdxPoints As List(Of TorneTix.ClipEngine.IntPoint) In Results
                            Dim PLIN1 As New Polyline
                            For IndexPoint1 As Integer = 0 To IdxPoints.Count - 1
                                PLIN1.AddVertexAt(IndexPoint1, New Point2d(IdxPoints(IndexPoint1).X / Multiplier, IdxPoints(IndexPoint1).Y / Multiplier), 0, 0, 0)
                            Next
                            PLIN1.Closed = True

                            ' Area is in drawing units squared after scaling back, so a minimum of
                            ' 100 keeps a 10 by 10 outline but not a 9 by 9 one. Rejected
                            ' polylines were never added to the database, so Dispose is enough to
                            ' release them.
                            If PLIN1.Area >= ResAreDouble.Value Then
                                ' Defaults such as layer and color come from the current drawing
                                ' settings before the entity is appended.
                                PLIN1.SetDatabaseDefaults()
                                BRECT1.AppendEntity(PLIN1)
                                TRANS1.AddNewlyCreatedDBObject(PLIN1, True)
                            Else
                                PLIN1.Dispose()
                            End If
                        Next
                    End If
                End If
                Clipper = Nothing
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Polygon Analysis/Drawing ... " & Now.Subtract(TimePoint3ds).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

                ' The commit keeps every appended polyline; leaving the Using without it would
                ' discard them.
                TRANS1.Commit()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' For each selected file, writes a " (Grounded)" LAZ copy in which every point is
    ''' reclassified. A point becomes class 2 when its height above a reference surface is below the
    ''' tolerance, and class 0 otherwise. The surface is built from web elevation points around the
    ''' file. Points inside any chosen closed polyline always stay class 0.
    ''' </summary>
    Public Sub ClassGround()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' Registry subsection that keeps the elevation tolerance (ElvTol) between runs.
        Const ProcConst As String = "SurLidGnd"

        Dim Browser As New OpenFileDialog

        Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        Browser.Title = "Select Lidar Files"

        Browser.Multiselect = True
        If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

        '===================================
        'Identify Contours to be Backclassed
        '===================================
        Dim Contours As New List(Of List(Of Point3d))
        ' Only LWPOLYLINE entities can be picked, because each vertex list is later used as a
        ' closed area in the per-point enclosure test.
        Dim Filter1 As SelectionFilter
        Dim Types1 As New List(Of TypedValue)
        Types1.Add(New TypedValue(DxfCode.Start, "LwPolyline"))
        Filter1 = New SelectionFilter(Types1.ToArray)
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Class 0 Closed Figures (Buildings) <Enter for None>...", True)
        Dim Result1 As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(Filter1)
        ' Enter or cancel at the selection prompt leaves Contours empty, which turns off the
        ' forced class 0 test for every point.
        If Result1.Status = PromptStatus.OK Then
            Using TRANS1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For Each ID1 As ObjectId In Result1.Value.GetObjectIds
                    Dim PLIN1 As Polyline = ID1.GetObject(OpenMode.ForRead)
                    ' Vertices are copied into plain point lists, so the geometry remains usable
                    ' after this read-only transaction ends.
                    Dim CurTide As List(Of Point3d) = SupExtCurve.Points(PLIN1)
                    Contours.Add(CurTide)
                Next
                TRANS1.Commit()
            End Using
        End If

        Dim OptElvDoub As New PromptDoubleOptions(vbCrLf & "DS> Elevation Tolerance:")
        ' Defaults to 1.0 on the first run; the value is the highest height above the surface that
        ' still counts as ground.
        OptElvDoub.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "ElvTol", 1.0)
        Dim ResElvDoub As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(OptElvDoub)
        If ResElvDoub.Status <> PromptStatus.OK Then Exit Sub

        SupExtRegistry.RegPutValue("MapWorks", ProcConst, "ElvTol", ResElvDoub.Value)

        'EVALUATE EACH FILE - - START READER - START WRITER
        '===================================================
        For Each LidarFilespec As String In Browser.FileNames
            Dim TimeScript As Date = Now()
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Processing [" & IO.Path.GetFileNameWithoutExtension(LidarFilespec) & "] ... ", False) : SupGenSystem.DoEvents()

            ' The output sits beside the source with " (Grounded)" added and a .laz extension. Any
            ' earlier output is deleted first, and File.Delete does nothing when the file is
            ' absent.
            Dim OutFilespec As String = SupGenSystem.FileNameAppended(LidarFilespec, " (Grounded)", ".laz")
            IO.File.Delete(OutFilespec)

            'START READER
            '============
            Dim ReaderLZ1 As New laszip.net.LASzip
            ' The laszip.net object is used directly here so its header fields and point record
            ' can be copied field by field into the writer below.
            ReaderLZ1.open_reader(LidarFilespec, True)

            'GATHER REFERENCE SURFACE POINTS
            '===============================
            Dim LidarFileMin As New Point3d(ReaderLZ1.header.min_x, ReaderLZ1.header.min_y, ReaderLZ1.header.min_z)
            Dim LidarFileMax As New Point3d(ReaderLZ1.header.max_x, ReaderLZ1.header.max_y, ReaderLZ1.header.max_z)
            Dim LidarFileExtents As New Extents3d(LidarFileMin, LidarFileMax)

            ' The header box is widened by 20 / SupGenUnits.UnitScale(2, -1), so the reference
            ' points also reach past the edges of the file's data.
            LidarFileExtents = SupExtExtents3d.ExpandBy(LidarFileExtents, (20 / SupGenUnits.UnitScale(2, -1)))

            Dim TimePoints As Date = Now()

            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Obtaining Web Elevations ... ", False) : SupGenSystem.DoEvents()

            ' The reference surface comes from web tiles. The box is converted from the drawing's
            ' coordinate code to "LL84", tile points are gathered for it, and those points are
            ' projected back into the drawing system by Project.FromLatLon.
            Dim WebElev As New ComWebElev(ComWebElev.WebProvider.None)
            Dim DwgCode1 As String = Project.DwgCodeGet
            Dim WebExtents = Project.TransformExtents(DwgCode1, "LL84", LidarFileExtents)
            Dim LatLonPoints = WebElev.TilePoints(WebExtents, 15)
            Dim ProjPoints As List(Of Point3d) = Project.FromLatLon(LatLonPoints, 2)
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Obtaining Web Elevations ... " & Now.Subtract(TimePoints).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & ProjPoints.Count & ") Reference Surface Points Obtained.", True)

            WebElev = Nothing

            ' With three or fewer reference points no surface is built, the file gets no output,
            ' and only the reader is closed further down.
            If ProjPoints.Count > 3 Then
                Dim PrimaryID As String = SupExtDateTime.DateTimeKey(Nothing)
                ' Nothing in this block is added to the drawing, and the transaction is aborted at
                ' the end, so the drawing is not changed.
                Using TRANS1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                    'BUILD SURFACE
                    '=============
                    Dim Surface1 As New TinSurface
                    ' The TIN from the web points feeds the grid below and must stay alive until
                    ' ApplyTriangulation has run.
                    Surface1.SetPoints(ProjPoints) : Surface1.Build(True)

                    'GENERATE SURFACE GRID, DO NOT DISPOSE SURFACE
                    '=============================================
                    Dim GridDouble As Double = IIf(SupExtEditor.Units(SupExtEditor.ActEdt) = 6, 2, 5)
                    ' The grid covers the unexpanded file extents, so every lidar point falls
                    ' within its area, while the triangulation applied to it reaches further out.
                    Dim Surface2 As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), New Extents3d(LidarFileMin, LidarFileMax), GridDouble)
                    Surface2.ApplyTriangulation(Surface1)

                    'START WRITER
                    '============
                    Dim WriterLZ1 As New laszip.net.LASzip
                    ' clean returns 0 on success. Any other value skips the whole comparison, and
                    ' the writer is still closed below.
                    Dim CleanNumber As Integer = WriterLZ1.clean()
                    If (CleanNumber = 0) Then

                        'COMPARE LIDAR FILE WITH SURFACE BASED ON ELEVATION
                        '==============================================
                        Dim TimeBackClass As Date = Now()
                        Dim DiffElvList As New List(Of Double)
                        Dim PointCount As UInteger
                        Dim GoundCount As UInteger = 0
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Comparing Lidar Elevations ... ", False) : SupGenSystem.DoEvents()

                        'SET HEADER VALUES
                        '=================
                        WriterLZ1.header.version_major = ReaderLZ1.header.version_major
                        WriterLZ1.header.version_minor = ReaderLZ1.header.version_minor
                        WriterLZ1.header.number_of_point_records = ReaderLZ1.header.number_of_point_records
                        WriterLZ1.header.extended_number_of_point_records = ReaderLZ1.header.extended_number_of_point_records
                        WriterLZ1.header.min_x = ReaderLZ1.header.min_x
                        WriterLZ1.header.min_y = ReaderLZ1.header.min_y
                        WriterLZ1.header.min_z = ReaderLZ1.header.min_z
                        WriterLZ1.header.max_x = ReaderLZ1.header.max_x
                        WriterLZ1.header.max_y = ReaderLZ1.header.max_y
                        WriterLZ1.header.max_z = ReaderLZ1.header.max_z

                        ' Bounds, scale factors and offsets are taken from the source so written
                        ' coordinates are encoded against the same origin and precision.
                        WriterLZ1.header.x_scale_factor = ReaderLZ1.header.x_scale_factor
                        WriterLZ1.header.y_scale_factor = ReaderLZ1.header.y_scale_factor
                        WriterLZ1.header.z_scale_factor = ReaderLZ1.header.z_scale_factor
                        WriterLZ1.header.x_offset = ReaderLZ1.header.x_offset
                        WriterLZ1.header.y_offset = ReaderLZ1.header.y_offset
                        WriterLZ1.header.z_offset = ReaderLZ1.header.z_offset

                        'START WRITER
                        '============
                        CleanNumber = WriterLZ1.open_writer(OutFilespec, True)
                        If (CleanNumber = 0) Then

                            'READ POINTS FROM INPUT AND WRITE TO OUTPUT
                            '==========================================
                            Dim ProcPoint3d As New Point3d
                            Dim ProcElvValue As Double = 0
                            Dim SurfElvValue As Double = 0
                            Dim ProcDoubleArray(2) As Double

                            ' LAS 1.4 files may leave the legacy count at zero and hold the total
                            ' only in the extended field, so the extended count is used as a
                            ' fallback.
                            PointCount = ReaderLZ1.header.number_of_point_records
                            If (PointCount = 0) Then PointCount = ReaderLZ1.header.extended_number_of_point_records

                            'LOOP THROUGH POINTS
                            '===================
                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", 100)
                            Dim ProgEval As Integer
                            Dim ProgPrev As Integer
                            For IndexPoint As Integer = 0 To PointCount - 1

                                'READ POINT
                                '==========
                                ReaderLZ1.read_point()
                                ' get_coordinates returns real-world coordinates after scale and
                                ' offset. Because the writer shares the source's scale and offset,
                                ' set_coordinates encodes them back to the same stored values.
                                ReaderLZ1.get_coordinates(ProcDoubleArray)

                                WriterLZ1.set_coordinates(ProcDoubleArray)
                                ' The writer's point record is reused for every point, so
                                ' classification is reset to 0 before the tests decide whether it
                                ' becomes 2.
                                WriterLZ1.point.classification = 0

                                'PROCESS POINT
                                '=============
                                ProcPoint3d = New Point3d(ProcDoubleArray(0), ProcDoubleArray(1), ProcDoubleArray(2))

                                Dim InContour As Boolean = False

                                ' The polygon test runs before the surface lookup, and the first
                                ' enclosing contour ends the search.
                                If Contours.Count > 0 Then
                                    For Each Contour1 As List(Of Point3d) In Contours
                                        If SupExtPoint3d.Encloses(Contour1, ProcPoint3d) = True Then
                                            InContour = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' Only points outside every contour are compared with the surface,
                                ' so points inside a contour keep class 0 whatever their height.
                                If InContour = False Then
                                    SurfElvValue = Surface2.ElevationAt(ProcPoint3d)
                                    ' A surface value of -32000 or lower is not used for
                                    ' comparison, and the point keeps class 0.
                                    If SurfElvValue > -32000 Then
                                        ProcElvValue = ProcDoubleArray(2) - SurfElvValue
                                        ' The difference is measured as point minus surface. With
                                        ' a tolerance of 1.0 and a surface at 100.8, a point at
                                        ' 101.4 (diff 0.6) becomes class 2 and one at 102.0 (diff
                                        ' 1.2) stays 0. A point at 99.0 (diff -1.8) also becomes
                                        ' class 2, because there is no lower limit.
                                        If ProcElvValue < ResElvDoub.Value Then
                                            WriterLZ1.point.classification = 2
                                            ' Only ground points add their differences, so the
                                            ' Min, Max, Avg and Med statistics describe ground
                                            ' points alone.
                                            DiffElvList.Add(ProcElvValue)
                                            GoundCount += 1
                                        End If
                                    End If
                                End If

                                'SET PHOTO AND INTENSITY
                                '=======================
                                WriterLZ1.point.intensity = ReaderLZ1.point.intensity
                                ReaderLZ1.point.rgb.CopyTo(WriterLZ1.point.rgb, 0)

                                'Write Point
                                '==============
                                CleanNumber = WriterLZ1.write_point()

                                ' Dividing with / gives a Double that is rounded to the nearest
                                ' Integer. With 200,000 points the percentage reaches 1 around
                                ' index 2,000, so the bar moves roughly once per 2,000 points.
                                ProgEval = ((IndexPoint / PointCount) * 100)
                                If ProgEval <> ProgPrev Then
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                    ProgPrev = ProgEval
                                    SupGenSystem.DoEvents()
                                End If

                                ' A nonzero result from write_point stops reading the rest of the
                                ' file.
                                If CleanNumber <> 0 Then Exit For

                            Next
                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                        End If
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Comparing Lidar Elevations ... " & Now.Subtract(TimeBackClass).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

                        ' Ground plus Other always equals PointCount, because each point is
                        ' counted as ground or falls into the remainder.
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "File: [" & IO.Path.GetFileNameWithoutExtension(LidarFilespec) & "] Ground: " & GoundCount & ", Other: " & (PointCount - GoundCount) & ", Min: " & SupGenDouble.Minimum(DiffElvList).ToString("0.00") & ", Max: " & SupGenDouble.Maximum(DiffElvList).ToString("0.00") & ", Avg: " & SupGenDouble.Average(DiffElvList).ToString("0.00") & ", Med: " & SupGenDouble.Median(DiffElvList).ToString("0.00"), True) : SupGenSystem.DoEvents()

                    End If

                    ' The writer is closed after the comparison block, including when clean or
                    ' open_writer returned a nonzero value.
                    WriterLZ1.close_writer() : WriterLZ1 = Nothing

                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Processing [" & IO.Path.GetFileNameWithoutExtension(LidarFilespec) & "] ... " & Now.Subtract(TimeScript).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

                    Surface2 = Nothing : Surface1 = Nothing
                    ' Aborting drops anything the transaction opened; the surfaces were only
                    ' needed in memory.
                    TRANS1.Abort()

                End Using
            End If
            ' A skipped file's reader is closed too, so the source is not left open.
            ReaderLZ1.close_reader() : ReaderLZ1 = Nothing

        Next

    End Sub

    ''' <summary>
    ''' For each selected file, writes a " (Colored)" LAZ copy. Points that fall inside the chosen
    ''' raster image's corner outline take the color of the image pixel under them. All other points
    ''' keep their original color, and position, class and intensity are copied unchanged.
    ''' </summary>
    Public Sub ColorByImage()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' Without any image in the drawing there is nothing to sample, so the command stops before
        ' showing the file dialog.
        If SupExtEditor.HasImages(SupExtEditor.ActEdt) = False Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing Contains No Images !!!", True) : Exit Sub

        Dim Browser As New OpenFileDialog

        Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        Browser.Title = "Select Lidar Files"

        Browser.Multiselect = True
        If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

        'SELECT SOURCE IMAGE AND RASTER IMAGE DEFINITION
        '===============================================
        Dim OptEntity As New PromptEntityOptions(vbLf & "Select Image:") : OptEntity.SetRejectMessage(vbLf & "DS> Selection Error !") : OptEntity.AddAllowedClass(GetType(RasterImage), True)
        Dim ResEntity As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(OptEntity)
        If Not ResEntity.Status = PromptStatus.OK Then Exit Sub

        'DEFINE IMAGE CORNERS
        '====================
        Using TRANS1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Dim BRECT1 As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim IMAGE1 As RasterImage = ResEntity.ObjectId.GetObject(OpenMode.ForRead)
            Dim IMAGEDEF1 As RasterImageDef = IMAGE1.ImageDefId.GetObject(OpenMode.ForRead)
            ' The corner list is the outline used for the per-point enclosure test, and PixelCoord
            ' turns a point inside it into bitmap pixel coordinates.
            Dim ImageCorners As List(Of Point3d) = SupExtRasterRef.Corners(IMAGE1)
            Dim SourceFilespec As String = IMAGEDEF1.SourceFileName
            ' The image file named by the definition is loaded once and shared by every selected
            ' lidar file; it is disposed after the last file.
            Dim IMAGE3 As Bitmap = SupExtImage.LoadByStream(SourceFilespec)
            Dim IMAGEPOINT1 As Point
            For Each LidarFilespec As String In Browser.FileNames
                ' The output goes beside each source with " (Colored)" added and a .laz extension.
                Dim TargetFilespec As String = SupGenSystem.FileNameAppended(LidarFilespec, " (Colored)", ".laz")

                Using ReaderLZ1 As New LidarReader
                    IMAGEPOINT1 = New Point

                    If ReaderLZ1.Open(LidarFilespec) Then
                        Using LidarWriter1 As New LidarWriter

                            ' Intensity and color are switched on before any point is added, so
                            ' those values are kept in the output.
                            LidarWriter1.HasIntensity = True
                            LidarWriter1.HasColor = True

                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                            Dim ProgEval As Integer
                            Dim ProgPrev As Integer
                            Dim PointCount As UInteger = ReaderLZ1.PointCount
                            Dim PointColor As System.Drawing.Color
                            For IndexPoint1 As UInteger = 0 To PointCount - 1
                                ReaderLZ1.GetPoint()
                                ' The source color is the default and is replaced only when the
                                ' point lies inside the image outline.
                                PointColor = ReaderLZ1.Color()

                                Dim ProcPoint As New Point3d(ReaderLZ1.Easting, ReaderLZ1.Northing, ReaderLZ1.Elevation)

                                ' The outline test uses the image corners in drawing coordinates,
                                ' so the lidar points must share the drawing's coordinate system
                                ' for colors to line up.
                                If SupExtPoint3d.Encloses(ImageCorners, ProcPoint) = True Then
                                    IMAGEPOINT1 = SupExtRasterRef.PixelCoord(IMAGE1, ProcPoint)
                                    PointColor = IMAGE3.GetPixel(IMAGEPOINT1.X, IMAGEPOINT1.Y)
                                End If

                                LidarWriter1.SetPoint(ReaderLZ1.Easting, ReaderLZ1.Northing, ReaderLZ1.Elevation)
                                LidarWriter1.SetClass(ReaderLZ1.Classification)
                                LidarWriter1.SetIntensity(ReaderLZ1.Intensity)
                                LidarWriter1.SetColor(PointColor)
                                ' Points build up in the writer and reach disk only when SaveAs is
                                ' called after the loop.
                                LidarWriter1.AddPoint()

                                ' Percentage progress is computed the same way as in ClassGround,
                                ' so the 100-step bar moves only when the rounded percentage
                                ' changes.
                                ProgEval = ((IndexPoint1 / PointCount) * 100)
                                If ProgEval <> ProgPrev Then
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                    ProgPrev = ProgEval
                                    SupGenSystem.DoEvents()
                                End If

                            Next
                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                            ' A failed save shows a message naming the source file, and the loop
                            ' goes on with the next file.
                            If Not LidarWriter1.SaveAs(TargetFilespec) Then
                                MsgBox("DS> Error Creating File [" & IO.Path.GetFileNameWithoutExtension(LidarFilespec).ToUpper & "]", MsgBoxStyle.Critical)
                            End If
                        End Using
                    End If

                    ReaderLZ1.Close()
                End Using
            Next
            If IMAGE3 IsNot Nothing Then IMAGE3.Dispose()
            ' The transaction only served to open the image objects for reading; committing it
            ' ends that access.
            IMAGE3 = Nothing : TRANS1.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Merges every point of all selected files, in file order, into one LAZ file chosen by the
    ''' user. Position, class, intensity and color are kept for each point.
    ''' </summary>
    Public Sub CombineFiles()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Const ProcConst As String = "SurLidCom"

        Using Browser As New OpenFileDialog

            Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
            Browser.Title = "Select Source Lidar Files"

            Browser.Multiselect = True
            If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            ' Nothing is read until an output name has been chosen, so cancelling this dialog
            ' stops the command cleanly.
            Using SaveAs As New SaveFileDialog
                SaveAs.Filter = "Lidar Compressed File (*.laz)|*.laz"
                SaveAs.Title = "Output Lidar File"

                If SaveAs.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

                'EVALUATE EACH FILE - - START READER - START WRITER
                '===================================================

                Using LidarWriter1 As New LidarWriter
                    LidarWriter1.HasIntensity = True
                    LidarWriter1.HasColor = True

                    ' The progress bar counts files, not points, and moves once per input file.
                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", Browser.FileNames.Length)
                    For Each LidarFilespec As String In Browser.FileNames
                        Using ReaderLZ1 As New LidarReader
                            ' A file that fails to open adds no points, and the merge continues
                            ' with the next file.
                            If ReaderLZ1.Open(LidarFilespec) Then
                                Dim PointCount As UInteger = ReaderLZ1.PointCount
                                For IndexPoint1 As UInteger = 0 To PointCount - 1
                                    ReaderLZ1.GetPoint()
                                    LidarWriter1.SetPoint(ReaderLZ1.Easting, ReaderLZ1.Northing, ReaderLZ1.Elevation)
                                    LidarWriter1.SetClass(ReaderLZ1.Classification)
                                    LidarWriter1.SetIntensity(ReaderLZ1.Intensity)
                                    LidarWriter1.SetColor(ReaderLZ1.Color)
                                    LidarWriter1.AddPoint()
                                Next
                            End If
                            ReaderLZ1.Close()
                        End Using
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                        SupGenSystem.DoEvents()
                    Next
                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    ' The output is written only after every input has been read; a failure leaves
                    ' no combined file and shows a message.
                    If LidarWriter1.SaveAs(SaveAs.FileName) = False Then
                        MsgBox("DS> Error Creating File [" & IO.Path.GetFileNameWithoutExtension(SaveAs.FileName).ToUpper & "]", MsgBoxStyle.Critical)
                    End If
                End Using

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Converts each selected surface file to a LAZ file of the same name beside it. LAS files go
    ''' through LidarConverter, while cloud, grid and TIN formats are imported and exported through
    ''' CloudFile. Grid and TIN points are exported as class 2.
    ''' </summary>
    Public Sub ConvertFiles()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Const ProcConst As String = "SurLidCnv"

        Dim Browser As New OpenFileDialog

        Dim FilterList As New List(Of String)
        ' The dialog offers every cloud, grid and TIN import filter, sorted alphabetically into
        ' one list.
        FilterList.AddRange(CloudSupport.CldImportFilters.ToArray)
        FilterList.AddRange(GridSupport.GrdImportFilters.ToArray)
        FilterList.AddRange(TinSupport.TinImportFilters.ToArray)
        FilterList.Sort()

        Browser.Filter = SupExtStrings.ExtFilters(FilterList)
        Browser.Title = "Select Surface Files"

        Browser.Multiselect = True
        Dim DwgCode1 As String = Project.DwgCodeGet
        If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

        Dim HasGrid As Boolean = False
        ' The stored step, or 1 on the first run, is used even when no grid file is chosen or the
        ' step prompt is cancelled.
        Dim StepInt As Integer = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "IntVal", 1)

        ' A file counts as a grid when a grid filter line ends with ".EXT)" for its extension. For
        ' example, "x.asc" matches a line ending in "(*.asc)", which decides whether the step
        ' prompt is shown.
        For Each SourceFilespec In Browser.FileNames
            Dim FilespecExt As String = IO.Path.GetExtension(SourceFilespec).Replace(".", "").ToUpper
            For Each FilterLine As String In GridSupport.GrdImportFilters
                If FilterLine.ToUpper.EndsWith("." & FilespecExt & ")") Then HasGrid = True : Exit For
            Next
        Next

        If HasGrid = True Then
            ' Zero and negative values are refused, so the step is always at least 1.
            Dim StepOptionInteger As New PromptIntegerOptions(vbCrLf & "DS> Grid Step Value:") : StepOptionInteger.AllowZero = False : StepOptionInteger.AllowNegative = False
            StepOptionInteger.DefaultValue = StepInt
            Dim StepResultInteger As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(StepOptionInteger)
            If StepResultInteger.Status = PromptStatus.OK Then
                StepInt = StepResultInteger.Value
                SupExtRegistry.RegPutValue("MapWorks", ProcConst, "IntVal", StepResultInteger.Value)
            End If
        End If

        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", Browser.FileNames.GetUpperBound(0))
        For Each LidarFilespec As String In Browser.FileNames

            ' The output sits beside the source, with only its extension changed to .laz.
            Dim TargetFilespec As String = IO.Path.ChangeExtension(LidarFilespec, ".laz")

            ' A source that is already .laz would map onto itself, so it is skipped; the
            ' comparison ignores case.
            If LidarFilespec.ToUpper.Equals(TargetFilespec.ToUpper) = False Then
                Dim TimeProc As Date = Now()
                Dim FileNmkConst As String = IO.Path.GetFileNameWithoutExtension(LidarFilespec)
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Converting [" & FileNmkConst & "] ... ", False) : SupGenSystem.DoEvents()

                ' LAS files are checked first and sent to LidarConverter; the other formats are
                ' checked in the order cloud, grid, TIN.
                If (IO.Path.GetExtension(LidarFilespec).ToUpper = ".LAS") Then

                    LidarConverter.ProcessFile(LidarFilespec, TargetFilespec)

                ElseIf SupExtStrings.ExtContains(CloudSupport.CldImportFilters(), IO.Path.GetExtension(LidarFilespec)) = True Then

                    Using CloudFile1 As New CloudFile
                        CloudFile1.Import(LidarFilespec, False)
                        CloudFile1.Export(TargetFilespec)
                    End Using

                ElseIf SupExtStrings.ExtContains(GridSupport.GrdImportHeaders(), IO.Path.GetExtension(LidarFilespec)) = True Then

                    Dim GridFile2 As New GridFile
                    GridFile2.Import(LidarFilespec, False)
                    Using CloudFile2 As New CloudFile
                        ' For a step above 1 the label is added to the name, so a step of 3
                        ' appends " (3 Steps)"; a step of 1 keeps the plain name.
                        TargetFilespec = IIf(StepInt > 1, SupGenSystem.FileNameAppended(TargetFilespec, " (" & StepInt & " Steps)", ""), TargetFilespec)
                        ' The grid is indexed by the step value to supply the points added to the
                        ' cloud.
                        CloudFile2.AddList(GridFile2(StepInt))
                        ' Every point from a grid is marked class 2 before export.
                        CloudFile2.SetClassValue(2)
                        CloudFile2.Export(TargetFilespec)
                    End Using
                    GridFile2 = Nothing

                ElseIf SupExtStrings.ExtContains(TinSupport.TinImportHeaders(), IO.Path.GetExtension(LidarFilespec)) = True Then

                    Dim TinFile1 As New TinFile
                    TinFile1.Import(LidarFilespec, False)
                    Using CloudFile1 As New CloudFile
                        ' Only the TIN's point list is exported, not its triangles, and each point
                        ' is marked class 2.
                        CloudFile1.AddList(TinFile1.Points)
                        CloudFile1.SetClassValue(2)
                        CloudFile1.Export(TargetFilespec)
                    End Using
                    TinFile1 = Nothing

                End If
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Converting [" & FileNmkConst & "] ... " & Now.Subtract(TimeProc).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

                ' The bar moves only for converted files, so skipped .laz inputs do not advance
                ' it.
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

            End If

        Next
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

    End Sub

    ''' <summary>
    ''' Writes a " (Cropped)" LAZ copy of one file that keeps only the points whose XY falls inside
    ''' a selected closed object. Position, class, intensity and color are copied for each kept
    ''' point.
    ''' </summary>
    Public Sub CropBoundary()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Using Browser As New OpenFileDialog

            Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
            Browser.Title = "Select Lidar File"

            Browser.Multiselect = False
            If Browser.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            Dim LidarFilespec As String = Browser.FileName
            ' The target name is echoed before the object prompt, so the user sees where the
            ' result will go.
            Dim TargetFilespec = SupGenSystem.FileNameAppended(LidarFilespec, " (Cropped)", ".laz")
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Target File: " & TargetFilespec, True) : SupGenSystem.DoEvents()

            ' Any entity type can be picked; what matters is that SupExtEntity.Points returns more
            ' than two vertices for it.
            Dim OptEntity As New PromptEntityOptions(vbLf & "DS> Select Closed Object: ") : OptEntity.SetRejectMessage(vbLf & "DS> Selection Error !")
            Dim ResEntity As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(OptEntity)
            If ResEntity.Status <> PromptStatus.OK Then Exit Sub

            Using Transaction1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim ProcEntity1 As Entity = ResEntity.ObjectId.GetObject(OpenMode.ForRead)
                ' The vertex list becomes the boundary polygon for the enclosure test.
                Dim BoundaryVertices As List(Of Point3d) = SupExtEntity.Points(ProcEntity1, -1)

                ' Fewer than three vertices cannot enclose an area, so the user is told and no
                ' file is written.
                If BoundaryVertices.Count > 2 Then

                    ' The bounding box lets most outside points be rejected by a cheap comparison
                    ' before the polygon test.
                    Dim BoundaryExtents = SupExtPoint3d.Extents(BoundaryVertices)

                    Using ReaderLZ1 As New LidarReader
                        Dim PointLoc As Point = Nothing
                        If ReaderLZ1.Open(LidarFilespec) Then
                            Using LidarWriter1 As New LidarWriter

                                LidarWriter1.HasIntensity = True
                                LidarWriter1.HasColor = True

                                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)

                                Dim PrevBump As Integer
                                Dim ProgBump As Integer
                                Dim PointCount As UInteger = ReaderLZ1.PointCount
                                Dim PointColor As System.Drawing.Color
                                For IndexPoint1 As UInteger = 0 To PointCount - 1
                                    ReaderLZ1.GetPoint()
                                    PointColor = ReaderLZ1.Color()

                                    Dim ProcPoint As New Point3d(ReaderLZ1.Easting(), ReaderLZ1.Northing(), ReaderLZ1.Elevation())

                                    ' Two-stage test: the box check runs first, and the costlier
                                    ' polygon enclosure runs only for points inside the box.
                                    If SupExtExtents3d.Encloses(BoundaryExtents, ProcPoint, True) = True Then
                                        If SupExtPoint3d.Encloses(BoundaryVertices, ProcPoint) = True Then
                                            LidarWriter1.SetPoint(ReaderLZ1.Easting(), ReaderLZ1.Northing(), ReaderLZ1.Elevation())
                                            LidarWriter1.SetClass(ReaderLZ1.Classification())
                                            LidarWriter1.SetIntensity(ReaderLZ1.Intensity)
                                            LidarWriter1.SetColor(PointColor)
                                            LidarWriter1.AddPoint()
                                        End If
                                    End If

                                    ' Progress is computed the same way as in the other copy
                                    ' loops, bumping the 100-step bar when the rounded percentage
                                    ' changes.
                                    ProgBump = ((IndexPoint1 / PointCount) * 100)
                                    If ProgBump <> PrevBump Then
                                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                        PrevBump = ProgBump
                                        SupGenSystem.DoEvents()
                                    End If
                                Next
                                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                If Not LidarWriter1.SaveAs(TargetFilespec) Then
                                    MsgBox("DS> Error Creating File [" & IO.Path.GetFileNameWithoutExtension(LidarFilespec).ToUpper & "]", MsgBoxStyle.Critical)
                                End If
                            End Using
                        End If
                        ReaderLZ1.Close()
                    End Using
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient Points in Selected Object !!!", True)
                End If
                ' Only read access took place, so committing simply ends the transaction.
                Transaction1.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Collects the vertices of selected drawing objects, removes duplicates through PurgeDups and
    ''' applies PurgeZero. The remaining points are written to a LAZ file, all as class 2.
    ''' </summary>
    Public Sub DrawingMake()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Dim BrowserSaveFile As New SaveFileDialog
        BrowserSaveFile.Filter = "Lidar Compressed File (*.laz)|*.laz"
        BrowserSaveFile.Title = "Output Lidar File"

        ' The output name is asked for first, so cancelling here stops before any selection.
        If BrowserSaveFile.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> NOTE: All Points Export with Classification 2 (Ground)", True)
        Dim Keywords As New PromptKeywordOptions(vbCrLf & "DS> Data Source:")
        Keywords.Keywords.Add("Objects") : Keywords.Keywords.Default = "Objects"
        Keywords.AllowNone = True
        Dim Result As PromptResult = SupExtEditor.ActEdt.GetKeywords(Keywords)

        ' OK or None lets the command continue; any other status, such as a cancel, ends it.
        If Result.Status <> PromptStatus.OK And Result.Status <> PromptStatus.None Then Exit Sub

        Dim LidarPoints As New List(Of Point3d)

        ' Only the "Objects" result gathers points. Any other result leaves the list empty and
        ' leads to the "No Points Collected" message.
        Select Case Result.StringResult

            Case "Objects" : SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Surface Objects ...", True)
                Dim SelectionResult1 As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection
                If SelectionResult1.Status = PromptStatus.OK Then
                    Dim IdsList As New List(Of ObjectId)(SelectionResult1.Value.GetObjectIds)
                    Using TRANS1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        For Each ID1 As ObjectId In SelectionResult1.Value.GetObjectIds
                            Dim ENTI1 As Entity = ID1.GetObject(OpenMode.ForRead)
                            ' Every selected entity adds its vertex list through
                            ' SupExtEntity.Points with -1, the same call CropBoundary uses for its
                            ' boundary.
                            LidarPoints.AddRange(SupExtEntity.Points(ENTI1, -1))
                        Next
                        TRANS1.Commit()
                    End Using
                    ' Duplicates are purged before export, so vertices shared by neighbouring
                    ' objects are written once.
                    SupExtPoint3d.PurgeDups(LidarPoints, False)
                    SupExtPoint3d.PurgeZero(LidarPoints)
                End If

        End Select

        If LidarPoints.Count > 0 Then

            Dim TimeLidar As Date = Now()
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Creating Lidar File ... ", False) : SupGenSystem.DoEvents()
            ' CloudFile gathers the points, marks them all class 2 to match the earlier note, and
            ' exports them to the chosen file.
            Using clsCldL1 As New CloudFile
                clsCldL1.AddList(LidarPoints)
                clsCldL1.SetClassValue(2)
                clsCldL1.Export(BrowserSaveFile.FileName)
            End Using
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Creating Lidar File ... " & Now.Subtract(TimeLidar).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> No Points Collected !!!", True) : SupGenSystem.DoEvents()

        End If

    End Sub

    ''' <summary>
    ''' Draws one tile per selected file: a closed rectangle from the header bounds, extruded
    ''' through the Z range, plus a centered MText label. The label shows the name, coordinate code,
    ''' LAS version, size, Z range and point counts. Bounds are converted into the drawing's
    ''' coordinate system when the codes differ, and the view then zooms to all tiles.
    ''' </summary>
    Public Sub DrawTiles()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Const ProcConst As String = "SurLidTil"

        Dim BrowserFile As New OpenFileDialog

        BrowserFile.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        BrowserFile.Title = "Select Lidar Files"
        BrowserFile.Multiselect = True

        If BrowserFile.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

#If ACAD Then
        Dim Database1 As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
#Else
        Dim Database1 As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
#End If

        'EXTENTS USED FOR BOUNDARY AND ZOOM
        '==================================
        Dim MinX As Double : Dim MinY As Double
        Dim MaxX As Double : Dim MaxY As Double

        ' Counting classes means reading every point of every file, which is why the prompt marks
        ' it as slower.
        Dim PrmOptKeywords As New PromptKeywordOptions(vbCrLf & "DS> Include Point Class Counts (Slower)")
        PrmOptKeywords.Keywords.Add("Yes") : PrmOptKeywords.Keywords.Add("No")
        PrmOptKeywords.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "IncCls", "Yes")
        PrmOptKeywords.AllowNone = True
        Dim PrmResKeywords As PromptResult = SupExtEditor.ActEdt.GetKeywords(PrmOptKeywords)
        If PrmResKeywords.Status <> PromptStatus.OK And PrmResKeywords.Status <> PromptStatus.None Then Exit Sub

        Dim TileExtents3d As New Extents3d
        Dim TileIdsList As New List(Of ObjectId)
        Dim TileTextHeight As Double = Double.MaxValue
        ' One LASzip object serves every file, opened with open_reader and closed with
        ' close_reader once per loop pass.
        Dim ProcLidarZip1 As New laszip.net.LASzip

        SupExtRegistry.RegPutValue("MapWorks", ProcConst, "IncCls", PrmResKeywords.StringResult)
        ' The answer is stored for the next run, and only "Yes" turns on the per-point scan.
        Dim CountClass As Boolean = IIf(PrmResKeywords.StringResult = "Yes", True, False)

        Using TRANS1 As Transaction = Database1.TransactionManager.StartTransaction

            Dim ModelSpaceId As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(Database1)
            Dim BlkMDL1 As BlockTableRecord = ModelSpaceId.GetObject(OpenMode.ForWrite)

            Dim TimeTiles As Date = Now
            Dim DwgCode1 As String = Project.DwgCodeGet
            Dim FileCount As Integer = 1
            Dim FileTotal As Integer = BrowserFile.FileNames.Length
            For Each ProcFilespec As String In BrowserFile.FileNames

                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluating Files (" & FileCount & ") of (" & FileTotal & ") ... ", False) : SupGenSystem.DoEvents()
                ' The coordinate code found for the file decides below whether its bounds need
                ' converting.
                Dim ProcFileCode As String = Project.FindProjection(ProcFilespec)

                ProcLidarZip1.open_reader(ProcFilespec, True)

                Dim FileMin As New Point3d(ProcLidarZip1.header.min_x, ProcLidarZip1.header.min_y, ProcLidarZip1.header.min_z)
                Dim FileMax As New Point3d(ProcLidarZip1.header.max_x, ProcLidarZip1.header.max_y, ProcLidarZip1.header.max_z)
                Dim ProcExtents As New Extents3d : ProcExtents.AddPoint(FileMin) : ProcExtents.AddPoint(FileMax)
                ' The four 2D corners of the header box become the rectangle's vertices.
                Dim ProcCorners As List(Of Point3d) = SupExtExtents3d.Points2D(ProcExtents)

                Dim ProcPointCount As UInteger = ProcLidarZip1.header.number_of_point_records
                ' The legacy count can be zero in LAS 1.4 files, so the extended count is used
                ' instead.
                If ProcPointCount = 0 Then ProcPointCount = ProcLidarZip1.header.extended_number_of_point_records

                ' Conversion runs only when both codes are valid and differ, ignoring case. The
                ' corners and the min and max points are converted, so sizes, labels and text
                ' placement use drawing coordinates.
                If SupExtStrings.IsValid(DwgCode1) = True And SupExtStrings.IsValid(ProcFileCode) = True Then
                    If DwgCode1.ToUpper.Equals(ProcFileCode.ToUpper) = False Then
                        FileMin = Project.TransformPoint(ProcFileCode, DwgCode1, FileMin)
                        FileMax = Project.TransformPoint(ProcFileCode, DwgCode1, FileMax)
                        ProcCorners = Project.TransformPoints(ProcFileCode, DwgCode1, ProcCorners)
                    End If
                End If

#If ACAD Then
                Dim TileGround As Autodesk.AutoCAD.DatabaseServices.Polyline = New Autodesk.AutoCAD.DatabaseServices.Polyline(4)
#Else
                Dim TileGround As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline(4)
#End If
                TileGround.SetDatabaseDefaults()
                ' The four corners are added in their list order to form the rectangle.
                For IndexCorner1 As Integer = 0 To 3
                    TileGround.AddVertexAt(IndexCorner1, SupExtPoint3d.To2D(ProcCorners(IndexCorner1)), 0, 0, 0)
                Next
                ' The outline sits at the top Z and has a negative thickness, so it extrudes down
                ' to the bottom. For example, with Z from 100 to 130 the elevation is 130 and the
                ' thickness is -30.
                TileGround.Elevation = FileMax.Z
                TileGround.Thickness = (FileMin.Z - FileMax.Z)
                TileGround.Closed = True
                BlkMDL1.AppendEntity(TileGround)
                TRANS1.AddNewlyCreatedDBObject(TileGround, True)

                ' Each tile's extents are merged into one box, which the final zoom uses.
                TileExtents3d.AddExtents(TileGround.GeometricExtents)
                Dim TileLabel As String = IO.Path.GetFileNameWithoutExtension(ProcFilespec)
                If SupExtStrings.IsValid(ProcFileCode) Then
                    TileLabel &= vbCrLf & ProcFileCode
                End If

                TileLabel &= vbCrLf & "LAS " & ProcLidarZip1.header.version_major & "." & ProcLidarZip1.header.version_minor & " Format"

                ' Width, height and depth come from the (possibly converted) bounds, so a tile
                ' 1000 by 1500 with Z from 100 to 130 reads "(1000.00w 1500.00h 30.00d)".
                Dim TotalX As String = Format(FileMax.X - FileMin.X, "0.00")
                Dim TotalY As String = Format(FileMax.Y - FileMin.Y, "0.00")
                Dim TotalZ As String = Format(FileMax.Z - FileMin.Z, "0.00")

                TileLabel &= vbCrLf & "(" & TotalX & "w " & TotalY & "h " & TotalZ & "d)"

                ' A flat file with zero depth gets no Z range line.
                If (FileMax.Z - FileMin.Z > 0) Then
                    TileLabel &= vbCrLf & Format(FileMin.Z, "0.00") & " to " & Format(FileMax.Z, "0.00")
                End If

                If (ProcPointCount > 0) Then
                    TileLabel &= vbCrLf & Format(ProcPointCount, "0") & " Total Points"
                    If CountClass = True Then
                        ' The sorted dictionary keeps the class lines in ascending class number
                        ' order.
                        Dim ClassDictionary As New SortedDictionary(Of Byte, UInteger)
                        Dim ColoredCount As UInteger = 0

                        ' Reading runs from the start of the file, which was just opened, so each
                        ' point is visited once.
                        For IndexPoint1 As Integer = 0 To ProcPointCount - 1
                            ProcLidarZip1.read_point()
                            If ClassDictionary.ContainsKey(ProcLidarZip1.point.classification) = False Then
                                ClassDictionary.Add(ProcLidarZip1.point.classification, 1)
                            Else
                                ClassDictionary(ProcLidarZip1.point.classification) += 1
                            End If
                            Dim ProcPointColor As UShort() = ProcLidarZip1.point.rgb
                            ' CLng widens the sum, so adding three 16-bit channels cannot overflow
                            ' UShort; any nonzero channel counts the point as colored.
                            If CLng(ProcPointColor(0)) + ProcPointColor(1) + ProcPointColor(2) > 0 Then ColoredCount += 1
                        Next

                        For Each ClassPair1 As KeyValuePair(Of Byte, UInteger) In ClassDictionary
                            ' Each line shows the point count, the class name from CldClassString
                            ' and the class number, for example "5230 Ground (2)".
                            TileLabel &= vbCrLf & ClassPair1.Value & " " & CloudSupport.CldClassString(ClassPair1.Key) & " (" & ClassPair1.Key & ")"
                        Next
                        TileLabel &= vbCrLf & "(" & Format(ColoredCount, "0") & ") Colored Points"
                    End If
                End If

#If ACAD Then
                Dim TileMText As New Autodesk.AutoCAD.DatabaseServices.MText
#Else
                Dim TileMText As New Teigha.DatabaseServices.MText
#End If
                TileMText.SetDatabaseDefaults()
                TileMText.Attachment = AttachmentPoint.MiddleCenter

                ' The label is placed at the middle of the tile in X, Y and Z, and MiddleCenter
                ' attachment centers it there.
                Dim XPos As Double = FileMin.X + ((FileMax.X - FileMin.X) * 0.5)
                Dim YPos As Double = FileMin.Y + ((FileMax.Y - FileMin.Y) * 0.5)
                Dim ZPos As Double = FileMin.Z + ((FileMax.Z - FileMin.Z) * 0.5)

                TileMText.Location = New Point3d(XPos, YPos, ZPos)

                ' MText uses \P as its paragraph break, so each vbCrLf line in the label becomes
                ' its own paragraph.
                TileMText.Contents = TileLabel.Replace(vbCrLf, "\P")

                ' The text is appended first, and ActualWidth is read afterwards for the scale
                ' factor.
                BlkMDL1.AppendEntity(TileMText)
                TRANS1.AddNewlyCreatedDBObject(TileMText, True)

                ' The scale makes the label 75% of the tile width. A 1000-wide tile with text 200
                ' wide gives a factor of 3.75 and a final width of 750.
                Dim TextScale As Double = ((FileMax.X - FileMin.X) / TileMText.ActualWidth) * 0.75
                TileMText.TransformBy(Matrix3d.Scaling(TextScale, TileMText.Location))

                ' The smallest scaled text height is kept so every label can be set to it
                ' afterwards.
                TileTextHeight = Math.Min(TileTextHeight, TileMText.TextHeight)
                TileIdsList.Add(TileMText.ObjectId)
                ProcLidarZip1.close_reader()
                FileCount += 1
            Next
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluating Files (" & FileTotal & ") of (" & FileTotal & ") ... " & Now.Subtract(TimeTiles).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

            ' When the smallest height is above 1, all labels are reset to it for a uniform look;
            ' otherwise each keeps its own scaled height.
            If TileTextHeight > 1 Then
                For Each TileMTextId As ObjectId In TileIdsList
                    Dim TileMText As MText = TileMTextId.GetObject(OpenMode.ForWrite)
                    TileMText.TextHeight = TileTextHeight
                Next
            End If

            TRANS1.Commit()
        End Using

        MinX = TileExtents3d.MinPoint.X - ((TileExtents3d.MaxPoint.X - TileExtents3d.MinPoint.X) * 0.05)
        MinY = TileExtents3d.MinPoint.Y - ((TileExtents3d.MaxPoint.Y - TileExtents3d.MinPoint.Y) * 0.05)
        MaxX = TileExtents3d.MaxPoint.X + ((TileExtents3d.MaxPoint.X - TileExtents3d.MinPoint.X) * 0.05)
        MaxY = TileExtents3d.MaxPoint.Y + ((TileExtents3d.MaxPoint.Y - TileExtents3d.MinPoint.Y) * 0.05)

        ' The zoom window is the union of all tile extents, with the 0.05 margin passed to
        ' ZoomWindow.
        SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, TileExtents3d.MinPoint, TileExtents3d.MaxPoint, 0.05F)

    End Sub

    ''' <summary>
    ''' Builds an HTML report of the selected files and opens it: one row per file with size, date,
    ''' version, points, coordinate code, bounds and optional class counts, followed by a totals
    ''' row. The report is saved as LidarReport.htm in the folder of the first selected file.
    ''' </summary>
    Public Sub ListReport()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Const ProcConst As String = "SurLidLst"

        Dim Browser As New OpenFileDialog

        Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        Browser.Title = "Select Lidar Files"
        Browser.Multiselect = True

        If Browser.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

        Dim Keywords As New PromptKeywordOptions(vbCrLf & "DS> Include Point Class Counts (Slower)")
        Keywords.AllowNone = True
        ' The stored answer, or "Yes" on the first run, is the default, and Enter accepts it.
        Keywords.Keywords.Add("Yes") : Keywords.Keywords.Add("No") : Keywords.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "IncCls", "Yes")
        Dim ResultKeywords As PromptResult = SupExtEditor.ActEdt.GetKeywords(Keywords)
        If Not ResultKeywords.Status = PromptStatus.OK And Not ResultKeywords.Status = PromptStatus.None Then Exit Sub

        Dim ListExtents As New Extents3d
        Dim CountClass As Boolean = IIf(ResultKeywords.StringResult = "Yes", True, False)

        Dim TimeReport As Date = Now()
        SupExtRegistry.RegPutValue("MapWorks", ProcConst, "IncCls", ResultKeywords.StringResult)

        ' The report goes to the folder of the first selected file, even when files come from
        ' several folders.
        Dim ListPath As String = IO.Path.GetDirectoryName(Browser.FileNames(0))

        ' Font face, size and the colors used below come from MapDefault, so the report follows
        ' those settings.
        Dim FontOpen As String = "<font face='" & MapDefault.HtmFntNam & "' size='" & MapDefault.HtmFntSiz & "'>"
        Dim FontCloz As String = "</font>"

        ' Header and data cells wrap their text in the font tags with a non-breaking space on each
        ' side. Replace on "<td>" later adds alignment attributes to the same wrapper.
        Dim ThisHeader1 As String = "<th>" & FontOpen & "&nbsp;"
        Dim ThisHeader2 As String = "&nbsp;" & FontCloz & "</th>"

        Dim ThisData1 As String = "<td>" & FontOpen & "&nbsp;"
        Dim ThisData2 As String = "&nbsp;" & FontCloz & "</td>"

        ' The builder starts with room for 100,000 characters, as the whole page is assembled in
        ' memory before writing.
        Dim BuildCode As New System.Text.StringBuilder(100000)
        BuildCode.Append("<html><body style='background-color: " & MapDefault.HtmBakCol & "; color: " & MapDefault.HtmForCol & ";'>")
        BuildCode.Append("<title>Lidar File Report</title>")

        BuildCode.Append(FontOpen & "<b>Lidar File Report</b>" & FontCloz & "<br><br>")

        BuildCode.Append("<table style='border-collapse: collapse' border='1' bordercolor='" & MapDefault.HtmBdrCol & "' cellpadding='2'>")

        BuildCode.Append("<tr>")
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right'>") & "Path:" & ThisData2)
        BuildCode.Append(ThisData1 & ListPath & ThisData2)
        BuildCode.Append("</tr>")

        BuildCode.Append("<tr>")
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right'>") & "Date:" & ThisData2)
        BuildCode.Append(ThisData1 & Now.ToString & ThisData2)
        BuildCode.Append("</tr>")

        BuildCode.Append("</table>")
        BuildCode.Append("<br>")

        ' Northing columns show Y and Easting columns show X, so the Min and Max pairs read Y
        ' before X.
        BuildCode.Append("<table style='border-collapse: collapse' border='1' bordercolor='" & MapDefault.HtmBdrCol & "' cellspacing='0' cellpadding='2'>")

        BuildCode.Append("<tr>")
        BuildCode.Append(ThisHeader1 & "Name" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "Size" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "Date" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "Vers" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "Points" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "CrdSys" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "NorMin" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "EasMin" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "NorMax" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "EasMax" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "ElvMin" & ThisHeader2)
        BuildCode.Append(ThisHeader1 & "ElvMax" & ThisHeader2)
        If CountClass = True Then BuildCode.Append(ThisHeader1 & "Classifications" & ThisHeader2)
        BuildCode.Append("</tr>")

        ' This dictionary sums each class across all files for the totals row.
        Dim ClassAllDict As New SortedDictionary(Of Byte, UInteger)

        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluating Selected Files ... ", False) : SupGenSystem.DoEvents()
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", Browser.FileNames.Length)
        ' Files are listed in sorted path order, not in dialog order.
        Dim FilenameList As New List(Of String)(Browser.FileNames)
        FilenameList.Sort()

        ' ULong totals leave room for many large files.
        Dim SummaryBytes As ULong = 0
        Dim SummaryPoints As ULong = 0
        For Each LidarFilespec1 As String In FilenameList
            Dim LidarFileInfo1 As New IO.FileInfo(LidarFilespec1)
            Dim LidarFileProjection1 As String = Project.FindProjection(LidarFilespec1)
            Using ReaderLZ1 As New LidarReader
                Dim LidarPointCount As String = ""
                If ReaderLZ1.Open(LidarFilespec1) Then
                    ' Each file's extents are added to ListExtents, which gives the overall bounds
                    ' in the totals row.
                    Dim ExtentsX As Extents3d = ReaderLZ1.Extents : ListExtents.AddExtents(ExtentsX)

                    If ReaderLZ1.PointCount > 0 Then
                        If CountClass = True Then
                            Dim ClassDictionary As New SortedDictionary(Of Byte, UInteger)
                            ' Class counting reads every point, the slow part the prompt warns
                            ' about.
                            For IndexPoint1 As Integer = 0 To ReaderLZ1.PointCount - 1
                                ReaderLZ1.GetPoint()
                                If ClassDictionary.ContainsKey(ReaderLZ1.Classification) = False Then
                                    ClassDictionary.Add(ReaderLZ1.Classification, 1)
                                Else
                                    ClassDictionary(ReaderLZ1.Classification) += 1
                                End If
                            Next

                            For Each ClassPair1 As KeyValuePair(Of Byte, UInteger) In ClassDictionary
                                ' Spaces become &nbsp; so each class stays on one line, and <br>
                                ' separates the classes.
                                LidarPointCount &= IIf(LidarPointCount.Length > 0, "<br>", "") & ClassPair1.Value & "&nbsp;" & CloudSupport.CldClassString(ClassPair1.Key).Replace(" ", "&nbsp;") & "&nbsp;(" & ClassPair1.Key & ")"
                                If ClassAllDict.ContainsKey(ClassPair1.Key) = False Then
                                    ClassAllDict.Add(ClassPair1.Key, ClassPair1.Value)
                                Else
                                    ClassAllDict(ClassPair1.Key) += ClassPair1.Value
                                End If
                            Next
                        End If
                    End If

                    BuildCode.Append("<tr>")
                    BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>") & IO.Path.GetFileName(LidarFilespec1) & ThisData2)
                    ' Size is shown in KB as bytes / 1024 with thousands separators, so 2,621,440
                    ' bytes shows as "2,560KB".
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & (LidarFileInfo1.Length / 1024).ToString("N0") & "KB" & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>") & LidarFileInfo1.LastWriteTime.ToString & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>") & ReaderLZ1.Version.Major & "." & ReaderLZ1.Version.Minor & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ReaderLZ1.PointCount.ToString("N0") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>") & LidarFileProjection1 & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MinPoint.Y.ToString("0.00") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MinPoint.X.ToString("0.00") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MaxPoint.Y.ToString("0.00") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MaxPoint.X.ToString("0.00") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MinPoint.Z.ToString("0.00") & ThisData2)
                    BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ExtentsX.MaxPoint.Z.ToString("0.00") & ThisData2)
                    ' The &nbsp; padding is stripped from the class cell, leaving the
                    ' <br>-separated lines unpadded.
                    If CountClass = True Then BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>").Replace("&nbsp;", "") & LidarPointCount & ThisData2.Replace("&nbsp;", ""))
                    BuildCode.Append("</tr>")

                    ' Only files that opened add to the byte and point totals, so unreadable files
                    ' do not change the totals row.
                    SummaryBytes += LidarFileInfo1.Length
                    SummaryPoints += ReaderLZ1.PointCount
                Else
                    ' Files that fail to open get an editor message and no row in the report.
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Error Reading [" & LidarFilespec1 & "] !!!", True)
                End If
                ReaderLZ1.Close()
            End Using
            SupExtEditor.ProgressBump(SupExtEditor.ActEdt()) : SupGenSystem.DoEvents()
        Next
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

        'DISPLAY SUMMARY--------------------------
        BuildCode.Append("<tr>")
        ' Empty cells line up the totals under Size, Points and the bound columns.
        BuildCode.Append("<td>&nbsp;</td>")
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & (SummaryBytes / 1024).ToString("N0") & "KB" & ThisData2)
        BuildCode.Append("<td>&nbsp;</td>")
        BuildCode.Append("<td>&nbsp;</td>")
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & SummaryPoints.ToString("N0") & ThisData2)
        BuildCode.Append("<td>&nbsp;</td>")
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MinPoint.Y.ToString("0.00") & ThisData2)
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MinPoint.X.ToString("0.00") & ThisData2)
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MaxPoint.Y.ToString("0.00") & ThisData2)
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MaxPoint.X.ToString("0.00") & ThisData2)
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MinPoint.Z.ToString("0.00") & ThisData2)
        BuildCode.Append(ThisData1.Replace("<td>", "<td align='right' valign='top'>") & ListExtents.MaxPoint.Z.ToString("0.00") & ThisData2)
        If CountClass = True Then
            Dim ClassSummary As String = ""
            For Each ClassPair1 As KeyValuePair(Of Byte, UInteger) In ClassAllDict
                ClassSummary &= IIf(ClassSummary.Length > 0, "<br>", "") & ClassPair1.Value & "&nbsp;" & CloudSupport.CldClassString(ClassPair1.Key).Replace(" ", "&nbsp;") & "&nbsp;(" & ClassPair1.Key & ")"
            Next
            BuildCode.Append(ThisData1.Replace("<td>", "<td valign='top'>").Replace("&nbsp;", "") & ClassSummary & ThisData2.Replace("&nbsp;", ""))
        End If
        BuildCode.Append("</tr>")

        BuildCode.Append("</table>")

        BuildCode.Append("</body></html>")

        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluating Selected Files ... " & Now.Subtract(TimeReport).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

        Dim ReportFilespec As String = ListPath & "\LidarReport.htm"
        ' The report is written with the system's default ANSI encoding, overwriting any earlier
        ' report in that folder.
        Using TextWriter1 As New IO.StreamWriter(ReportFilespec, False, System.Text.Encoding.Default)
            TextWriter1.Write(BuildCode.ToString)
            TextWriter1.Close()
        End Using

        ' Process.Start opens the .htm file with the program registered for it.
        Process.Start(ReportFilespec)

    End Sub

    ''' <summary>
    ''' Draws DBPoint entities for points of the selected files that match a list of classes and
    ''' fall inside a picked window. Each point is converted into the drawing's coordinate system
    ''' when the file's code differs. Points carrying nonzero RGB color the drawn point.
    ''' </summary>
    Public Sub PlotPoints()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Dim Title1 As String = ""
        Title1 &= "Beware that CAD engines tend to slow down significantly and/or become unresponsive or unstable with massive amounts of points.  A separate session is highly recommended." & vbCrLf & vbCrLf
        Title1 &= "Are you sure you want to continue?"
        ' Any answer other than No continues, since only vbNo exits.
        Dim Result1 As MsgBoxResult = MsgBox(Title1, vbYesNo, "Lidar Tools")
        If Result1 = vbNo Then Exit Sub

        Dim Browser As New OpenFileDialog

        Browser.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        Browser.Title = "Select Lidar Files"
        Browser.Multiselect = True

        If Browser.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

#If ACAD Then
        Dim Database1 As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
#Else
        Dim Database1 As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
#End If

        Dim PointExtents As New Extents3d

        'GET CLASSES FROM USER
        '=====================
        Dim ClassesPromptString As New PromptStringOptions(vbCrLf & "DS> Classes (Comma Separated):") : ClassesPromptString.DefaultValue = "2"
        Dim ClassesResultString As PromptResult = SupExtEditor.ActEdt.GetString(ClassesPromptString)
        Dim ClassesStringset As String = ClassesResultString.StringResult
        ' Entries are matched as exact text against the decimal class value, with no trimming, so
        ' "2,6" selects classes 2 and 6.
        Dim Classes As New List(Of String)(ClassesStringset.Split(","c))

        'GET EXTENTS FROM USER
        '=====================
        Dim PointPrompt1 As New PromptPointOptions(vbCrLf & "DS> First Corner:")
        Dim PointResult1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PointPrompt1)
        If PointResult1.Status <> PromptStatus.OK Then Exit Sub

        Dim PromOptPoint2 As New PromptCornerOptions(vbCrLf & "DS> Other Corner:", PointResult1.Value)
        Dim PointResult2 As PromptPointResult = SupExtEditor.ActEdt.GetCorner(PromOptPoint2)
        If PointResult2.Status <> PromptStatus.OK Then Exit Sub

        ' Both corners are added to an empty box, so the window is correct whichever corner was
        ' picked first.
        PointExtents.AddPoint(PointResult1.Value) : PointExtents.AddPoint(PointResult2.Value)

        'FIND POINTS WITHIN SELECTION AND USABLE CLASS
        '=============================================
        Dim TimePlot As Date = Now()
        Dim PointList1 As New List(Of Point3d)
        ' Colors are keyed by the point's index in PointList1, so points without color need no
        ' entry.
        Dim PointColors As New Dictionary(Of Integer, System.Drawing.Color)
        Dim ClassValue As Byte
        Dim ReaderIsIn As Boolean
        Dim ProjCode1 As String = Project.DwgCodeGet
        Dim ProcProjCode As String
        Dim ProjX1 As ProjectX
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Collecting Qualifying Points ... ", False) : SupGenSystem.DoEvents()
        For Each ProcFilespec As String In Browser.FileNames
            ReaderIsIn = True
            ProcProjCode = Project.FindProjection(ProcFilespec)
            ProjX1 = Nothing
            If SupExtStrings.IsValid(ProcProjCode) = True And SupExtStrings.IsValid(ProjCode1) = True Then
                If ProcProjCode.ToUpper.Equals(ProjCode1.ToUpper) = False Then
                    ' A transform is made only when both codes are valid and differ, ignoring
                    ' case, and it is disposed after the file.
                    ProjX1 = New ProjectX(ProcProjCode, ProjCode1)
                End If
            End If
            Dim LidarZip1 As New laszip.net.LASzip
            LidarZip1.open_reader(ProcFilespec, True)
            Dim FileMin As New Point3d(LidarZip1.header.min_x, LidarZip1.header.min_y, LidarZip1.header.min_z)
            Dim FileMax As New Point3d(LidarZip1.header.max_x, LidarZip1.header.max_y, LidarZip1.header.max_z)

            ' The header corners are passed through the transform before the overlap test, so the
            ' test compares like with like.
            If ProjX1 IsNot Nothing Then
                ProjX1.TransformPoint(FileMin)
                ProjX1.TransformPoint(FileMax)
            End If

            ' A file whose bounds lie wholly left of, right of, below or above the window is not
            ' read point by point at all.
            If FileMax.X < PointExtents.MinPoint.X Then
                ReaderIsIn = False
            ElseIf FileMin.X > PointExtents.MaxPoint.X Then
                ReaderIsIn = False
            ElseIf FileMax.Y < PointExtents.MinPoint.Y Then
                ReaderIsIn = False
            ElseIf FileMin.Y > PointExtents.MaxPoint.Y Then
                ReaderIsIn = False
            End If

            If ReaderIsIn = True Then
                ClassValue = 0
                Dim ProcPoint3d(2) As Double

                Dim PointCount As UInteger = LidarZip1.header.number_of_point_records
                ' The legacy count can be zero in LAS 1.4 files, so the extended count is used.
                If PointCount = 0 Then PointCount = LidarZip1.header.extended_number_of_point_records
                For IndexPoint1 As Integer = 0 To PointCount - 1
                    LidarZip1.read_point()
                    LidarZip1.get_coordinates(ProcPoint3d)
                    ' CloudSupport.ClassValue maps the raw classification byte before it is
                    ' compared with the requested list.
                    ClassValue = CloudSupport.ClassValue(LidarZip1.point.classification)
                    If Classes.Contains(ClassValue.ToString) = True Then
                        ' Transforming only after the class test avoids converting points that
                        ' would be dropped anyway.
                        If ProjX1 IsNot Nothing Then ProjX1.TransformXYZ(ProcPoint3d(0), ProcPoint3d(1), ProcPoint3d(2))
                        ' The window test is inclusive on every edge, so points exactly on the
                        ' border are plotted.
                        If ProcPoint3d(0) >= PointExtents.MinPoint.X Then
                            If ProcPoint3d(0) <= PointExtents.MaxPoint.X Then
                                If ProcPoint3d(1) >= PointExtents.MinPoint.Y Then
                                    If ProcPoint3d(1) <= PointExtents.MaxPoint.Y Then
                                        PointList1.Add(New Point3d(ProcPoint3d(0), ProcPoint3d(1), ProcPoint3d(2)))
                                        Dim ColorInt16s As UShort() = LidarZip1.point.rgb
                                        ' Channels above 255 are treated as 16-bit and divided by
                                        ' 256 to bring them toward the 0-255 range Color.FromArgb
                                        ' takes, so 51200 becomes 200. The test covers all three
                                        ' channels at once, so either all are scaled or none are.
                                        If ColorInt16s(0) > 255 Or ColorInt16s(1) > 255 Or ColorInt16s(2) > 255 Then
                                            ColorInt16s(0) = (ColorInt16s(0) \ 256)
                                            ColorInt16s(1) = (ColorInt16s(1) \ 256)
                                            ColorInt16s(2) = (ColorInt16s(2) \ 256)
                                        End If
                                        ' An all-zero color adds no entry, so such points keep the
                                        ' drawing's default color.
                                        If (ColorInt16s(0) + ColorInt16s(1) + ColorInt16s(2) + ColorInt16s(3)) > 0 Then
                                            PointColors.Add(PointList1.Count - 1, System.Drawing.Color.FromArgb(ColorInt16s(0), ColorInt16s(1), ColorInt16s(2)))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            End If
            LidarZip1.close_reader() : LidarZip1 = Nothing

            If ProjX1 IsNot Nothing Then
                ProjX1.Dispose() : ProjX1 = Nothing
            End If

        Next
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Collecting Qualifying Points ... " & Now.Subtract(TimePlot).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

        If PointList1.Count > 0 Then
            Dim TimePlots As Date = Now()
            Dim StripID As String = SupExtDateTime.DateTimeKey(Nothing)

            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Plotting (" & PointList1.Count & " Points) ... ", False) : SupGenSystem.DoEvents()
#If ACAD Then
            Dim db As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
#Else
            Dim db As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
#End If
            ' All qualifying points are appended in one transaction and committed together.
            Using TRANS1 As Transaction = db.TransactionManager.StartTransaction

                Dim ModelSpaceId As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(Database1)
                Dim BlkMDL1 As BlockTableRecord = ModelSpaceId.GetObject(OpenMode.ForWrite)

                For IndexPoint1 As Integer = 0 To PointList1.Count - 1
                    Dim ProcDBPoint As New DBPoint(PointList1.Item(IndexPoint1))
                    If PointColors.Count > 0 Then
                        If PointColors.ContainsKey(IndexPoint1) = True Then
                            ' The stored System.Drawing color is converted by
                            ' SupExtColorAcd.System2Color into the CAD color assigned to the
                            ' point.
                            ProcDBPoint.Color = SupExtColorAcd.System2Color(PointColors.Item(IndexPoint1))
                        End If
                    End If
                    ProcDBPoint.SetDatabaseDefaults()
                    BlkMDL1.AppendEntity(ProcDBPoint)
                    TRANS1.AddNewlyCreatedDBObject(ProcDBPoint, True)
                Next

                TRANS1.Commit()
            End Using
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Plotting (" & PointList1.Count & " Points) ... " & Now.Subtract(TimePlots).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()

        End If

    End Sub

    ''' <summary>
    ''' Re-projects each selected file from a typed source coordinate code to a typed target code,
    ''' writing a new LAZ beside it. Position changes through ProjectX, while class, intensity and
    ''' color are copied unchanged.
    ''' </summary>
    Public Sub ProjectTo()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'GET INPUT FILES FROM USER
        '=========================
        Dim BrowserFile As New System.Windows.Forms.OpenFileDialog
        BrowserFile.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
        BrowserFile.Title = "Select Lidar Files"
        BrowserFile.Multiselect = True
        If BrowserFile.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub

        Dim ProjPromptSourceString As New PromptStringOptions(vbCrLf & "DS> Source File(s) System Code:")
        Dim ProjResultSourceString As PromptResult = SupExtEditor.ActEdt.GetString(ProjPromptSourceString)
        If ProjResultSourceString.Status <> PromptStatus.OK Then Exit Sub

        Dim ProjPromptTargetString As New PromptStringOptions(vbCrLf & "DS> Target File(s) System Code:")
        Dim ProjResultTargetString As PromptResult = SupExtEditor.ActEdt.GetString(ProjPromptTargetString)
        If ProjResultTargetString.Status <> PromptStatus.OK Then Exit Sub

        ' The codes are uppercased before building the transform and for the file name check, but
        ' the typed target text is used in the output name.
        Dim SourceCode As String = ProjResultSourceString.StringResult.ToUpper
        Dim TargetCode As String = ProjResultTargetString.StringResult.ToUpper

        ' One transform object serves every file and is disposed when the loop ends.
        Using ProjectX1 As New ProjectX(SourceCode, TargetCode)

            For Each SourceFile As String In BrowserFile.FileNames

                ' The output name drops a "(SOURCE)" tag and adds the target in parentheses. With
                ' source "aaa" and target "bbb", "Block7 (AAA).las" becomes "Block7 (bbb).laz".
                Dim TargetFile As String = IO.Path.GetDirectoryName(SourceFile) & "\" & IO.Path.GetFileNameWithoutExtension(SourceFile)

                If TargetFile.Contains("(" & SourceCode & ")") Then
                    TargetFile = TargetFile.Replace("(" & SourceCode & ")", "").Trim
                End If

                TargetFile &= " (" & ProjResultTargetString.StringResult & ").laz"

                Using ReaderLZ1 As New LidarReader
                    Dim PointLoc As Point = Nothing
                    If ReaderLZ1.Open(SourceFile) Then
                        Using LidarWriter1 As New LidarWriter

                            LidarWriter1.HasIntensity = True
                            LidarWriter1.HasColor = True

                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)

                            Dim PrevBump As Integer
                            Dim ProgBump As Integer
                            Dim PointCount As UInteger = ReaderLZ1.PointCount
                            For IndexPoint1 As UInteger = 0 To PointCount - 1
                                ReaderLZ1.GetPoint()

                                Dim ProcEasting As Double = ReaderLZ1.Easting()
                                Dim ProcNorthing As Double = ReaderLZ1.Northing()
                                Dim ProcElevation As Double = ReaderLZ1.Elevation()

                                ' The converted values are read back from the same three
                                ' variables, so the call updates them in place before they are
                                ' written.
                                ProjectX1.TransformXYZ(ProcEasting, ProcNorthing, ProcElevation)

                                LidarWriter1.SetPoint(ProcEasting, ProcNorthing, ProcElevation)
                                LidarWriter1.SetClass(ReaderLZ1.Classification())
                                LidarWriter1.SetIntensity(ReaderLZ1.Intensity)
                                LidarWriter1.SetColor(ReaderLZ1.Color)
                                LidarWriter1.AddPoint()

                                ' Progress moves on the 100-step bar whenever the rounded
                                ' percentage changes, as in the other copy loops.
                                ProgBump = ((IndexPoint1 / PointCount) * 100)
                                If ProgBump <> PrevBump Then
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                    PrevBump = ProgBump
                                    SupGenSystem.DoEvents()
                                End If
                            Next
                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                            If Not LidarWriter1.SaveAs(TargetFile) Then
                                MsgBox("DS> Error Creating File [" & IO.Path.GetFileNameWithoutExtension(SourceFile).ToUpper & "]", MsgBoxStyle.Critical)
                            End If
                        End Using
                    End If
                    ReaderLZ1.Close()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Cuts one file into a grid of tiles of the chosen width and height and writes a LAZ file for
    ''' each tile that holds points. Files are named by row (counted from the top) and column
    ''' (counted from the left). All records are loaded into memory first, then the cloud is scanned
    ''' once per cell.
    ''' </summary>
    Public Sub SplitFile()

        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Const ProcConst As String = "SurLidSpl"

        Using BrowserFile As New OpenFileDialog

            BrowserFile.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
            BrowserFile.Title = "Select Source Lidar File"

            BrowserFile.Multiselect = False
            If BrowserFile.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

            Dim ProcFilespec As String = BrowserFile.FileName

            'GET TILE INFORMATION FROM USER
            '=============================
            Dim TileOptions1 As New PromptDoubleOptions(vbCrLf & "DS> Tile Width: ") : TileOptions1.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "TilWid", 1000.0)
            Dim TileResult1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(TileOptions1)
            If TileResult1.Status <> PromptStatus.OK Then Exit Sub

            Dim TileOptions2 As New PromptDoubleOptions(vbCrLf & "DS> Tile Height: ") : TileOptions2.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", ProcConst, "TilHgt", 1000.0)
            Dim TileResult2 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(TileOptions2)
            If TileResult2.Status <> PromptStatus.OK Then Exit Sub

            ' Sizes are stored only after both prompts succeed.
            SupExtRegistry.RegPutValue("MapWorks", ProcConst, "TilWid", TileResult1.Value)
            SupExtRegistry.RegPutValue("MapWorks", ProcConst, "TilHgt", TileResult2.Value)

            ' The whole cloud is kept in this list, as every cell scan below goes over all records
            ' again.
            Dim CloudList1 As New List(Of CloudSupport.CloudPoint)

            Using ReaderLZ1 As New LidarReader
                If ReaderLZ1.Open(ProcFilespec) Then
                    Dim ProcExtents As Extents3d = ReaderLZ1.Extents()
                    Dim PointCount As UInteger = ReaderLZ1.PointCount

                    ' The minimums go to SupGenDouble.RoundBy with the negated tile size and the
                    ' maximums with the positive size, giving the outer grid bounds.
                    Dim BoundMinY = SupGenDouble.RoundBy(ProcExtents.MinPoint.Y, SupGenDouble.Negative(TileResult2.Value))
                    Dim BoundMinX = SupGenDouble.RoundBy(ProcExtents.MinPoint.X, SupGenDouble.Negative(TileResult1.Value))

                    Dim BoundMaxY = SupGenDouble.RoundBy(ProcExtents.MaxPoint.Y, TileResult2.Value)
                    Dim BoundMaxX = SupGenDouble.RoundBy(ProcExtents.MaxPoint.X, TileResult1.Value)

                    ' Counts are span over size. Bounds 5000 to 8000 with a width of 1000 give 3
                    ' columns.
                    Dim BoundCountY As Integer = (BoundMaxY - BoundMinY) / TileResult2.Value
                    Dim BoundCountX As Integer = (BoundMaxX - BoundMinX) / TileResult1.Value

                    Dim TimeScript As Date = Now()
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Collecting (" & PointCount & ") Records ... ", False) : SupGenSystem.DoEvents()
                    ' GetRecord returns the full record (position, class, intensity, RGB) for each
                    ' point in file order.
                    For IndexPoint1 As UInteger = 0 To PointCount - 1
                        CloudList1.Add(ReaderLZ1.GetRecord)
                    Next
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Collecting (" & PointCount & ") Records ... " & DateAndTime.Now.Subtract(TimeScript).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

                    Dim TimeSplit As Date = Now()
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluaing (" & BoundCountY * BoundCountX & ") Cells ... ", False) : SupGenSystem.DoEvents()
                    ' The bar gets one step per cell, and every cell bumps it whether or not it
                    ' wrote a file.
                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", BoundCountY * BoundCountX)
                    ' Rows run from the top down, and ProcY is the lower edge of the current row.
                    For ProcY As Double = BoundMaxY - TileResult2.Value To BoundMinY Step -TileResult2.Value
                        ' The top row gives (BoundMaxY - (BoundMaxY - H)) / H = 1, so row numbers
                        ' start at 1.
                        Dim CounterY As Integer = ((BoundMaxY - ProcY) / TileResult2.Value)
                        For ProcX As Double = BoundMinX To BoundMaxX - TileResult1.Value Step TileResult1.Value
                            ' The leftmost column gives 0 / W + 1 = 1, so column numbers also
                            ' start at 1.
                            Dim CounterX As Integer = ((ProcX - BoundMinX) / TileResult1.Value) + 1
                            ' The suffix uses three-digit numbers, so row 2, column 15 appends "
                            ' R002 C015" with a .laz extension.
                            Dim ProcFilespec2 As String = SupGenSystem.FileNameAppended(ProcFilespec, " R" & CounterY.ToString("000") & " C" & CounterX.ToString("000"), ".laz")
                            Using WriterLZ2 As New LidarWriter
                                ' Echo is turned off for these writers, as one writer is created
                                ' per cell.
                                WriterLZ2.CommandEcho = False
                                WriterLZ2.HasIntensity = True
                                WriterLZ2.HasColor = True
                                Dim ProcPointCount As UInteger = 0
                                For IndexPoint1 As UInteger = 0 To CloudList1.Count - 1
                                    ' Cells are half-open, including the lower and left edges and
                                    ' excluding the upper and right edges, so a point on a shared
                                    ' edge goes into exactly one tile.
                                    If CloudList1.Item(IndexPoint1).Y >= ProcY Then
                                        If CloudList1.Item(IndexPoint1).Y < ProcY + TileResult2.Value Then
                                            If CloudList1.Item(IndexPoint1).X >= ProcX Then
                                                If CloudList1.Item(IndexPoint1).X < ProcX + TileResult1.Value Then
                                                    WriterLZ2.SetPoint(CloudList1.Item(IndexPoint1).X, CloudList1.Item(IndexPoint1).Y, CloudList1.Item(IndexPoint1).Z)
                                                    WriterLZ2.SetClass(CloudList1.Item(IndexPoint1).C)
                                                    WriterLZ2.SetIntensity(CloudList1.Item(IndexPoint1).I)
                                                    WriterLZ2.SetColor(CloudList1.Item(IndexPoint1).R, CloudList1.Item(IndexPoint1).G, CloudList1.Item(IndexPoint1).B)
                                                    WriterLZ2.AddPoint()
                                                    ProcPointCount += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ' A cell with no points calls Abort instead of SaveAs, so no empty
                                ' tile file is made.
                                If ProcPointCount > 0 Then
                                    If Not WriterLZ2.SaveAs(ProcFilespec2) Then
                                        MsgBox("DS> Error Creating File [" & IO.Path.GetFileNameWithoutExtension(ProcFilespec2).ToUpper & "]", MsgBoxStyle.Critical)
                                    End If
                                Else
                                    WriterLZ2.Abort()
                                End If
                            End Using
                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                            SupGenSystem.DoEvents()
                        Next
                    Next
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> " & "Evaluaing (" & BoundCountY * BoundCountX & ") Cells ... " & DateAndTime.Now.Subtract(TimeSplit).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()
                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                End If
                ReaderLZ1.Close()
            End Using
        End Using
    End Sub

End Module
