' Builds contour lines from a surface and draws them into model space from a settings dialog. The
' surface comes from drawing entities picked with SelPik, a triangulation file or a grid file, and
' each pick sets the extents MinPnt/MaxPnt that the range readouts and Accept_Click rely on.
' Accept_Click builds a TinSurface or GridSurface from that source, optionally applies break lines
' and tagged boundaries from the picked objects, and traces contours at each interval level. It
' then draws them as polylines or splines on major and minor layers, with optional text linetype
' labels, inside one transaction. Settings are read from the registry under ObjKey on load and
' written back on closing, and Accept is enabled only by a successful pick.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Runtime
Imports System.Windows.Forms
Imports MapWorks.SupportDoc
Imports MapWorks.SupportExt
Imports MapWorks.SupportGen
Imports MapWorks.TinSupport
Imports MapWorks.GridSupport
Imports MapWorks.SurSupport
Imports MapWorks.ComSurFileIO

Public Class SurContour

    ''' <summary>
    ''' Surface extents taken from the picked source; their Z values bound the contour levels and
    ''' their X/Y span sizes the grid model and the range readouts.
    ''' </summary>
    Private MinPnt As Point3d
    Private MaxPnt As Point3d
    ''' <summary>
    ''' Object ids from the last drawing pick; Accept_Click also reads break lines and tagged
    ''' boundaries from these, not only the points.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    ''' <summary>
    ''' Deduplicated points extracted from the drawing pick, used only when the drawing is the
    ''' surface source.
    ''' </summary>
    Private PntLst As New List(Of Point3d)
    ''' <summary>
    ''' Registry subkey for the saved dialog settings and the topic passed to the help viewer.
    ''' </summary>
    Private ObjKey As String = "SurConGen"

    ''' <summary>
    ''' Runs the whole contouring pass: levels from the interval, surface build, optional
    ''' boundaries, contour tracing, optional removal of old contours, then drawing, all committed
    ''' in one transaction before the dialog closes.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        Dim ConVal As New List(Of Double)
        Dim Interv As Double = SupExtStrings.ToDouble(ConInt.Text)
        ' A zero or unparsable interval would make the level loop below step by zero, so the pass
        ' is abandoned without drawing anything.
        If Interv = 0 Then Exit Sub

        ' The lowest and highest elevations are rounded by the interval, given a negative sign for
        ' the minimum and a positive one for the maximum, so that the level list spans the
        ' surface's Z range.
        Dim MinLev As Double = SupGenDouble.RoundBy(MinPnt.Z, -Interv)
        Dim MaxLev As Double = SupGenDouble.RoundBy(MaxPnt.Z, +Interv)

        ' Levels run inclusively from MinLev to MaxLev in interval steps; for example MinLev 100,
        ' MaxLev 120 and interval 5 give 100, 105, 110, 115 and 120.
        For Lev As Double = MinLev To MaxLev Step Interv
            ConVal.Add(Lev)
        Next

        Dim ConLns As New List(Of List(Of Point3d))

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim MdlSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            Dim NewTin As New TinSurface

            ' A grid file source leaves NewTin empty; that branch loads the grid directly below.
            If SrcDwg.Checked Then
                ' Drawing source: the TIN is triangulated from the extracted points.
                NewTin.SetPoints(PntLst)
                NewTin.Build(True)
            ElseIf SrcTin.Checked Then
                NewTin.LoadFile(DisRes.Text)
            End If

            If AppBrk.Checked Then
                ' Break lines are read from the same picked objects that supplied the points.
                NewTin.ApplyBreakLines(OidLst, "")
            End If

            ' Stays an empty list when boundaries are off, so both Contours calls always receive a
            ' list.
            Dim TagBnd As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
            If AppBnd.Checked Then
                TagBnd = Surfaces.GetTaggedData(OidLst, "DSMW_BOUNDTAG", "")
            End If

            ' Triangle method contours the TIN directly; the grid method first resamples onto a
            ' regular grid sized by TarGrd over the picked extents.
            If ConTri.Checked Then
                DrawTriangles(MdlSpc, NewTin.Triangles(0))
                ConLns = NewTin.Contours(ConVal, TagBnd)
            ElseIf ConGrd.Checked Then
                ' The grid covers MinPnt to MaxPnt with the cell size typed in TarGrd, and is
                ' keyed by a date-time value.
                Dim GrdMdl As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), New Extents3d(MinPnt, MaxPnt), SupExtStrings.ToDouble(TarGrd.Text))

                If SrcDwg.Checked Then
                    ' With a drawing source the grid is interpolated from the TIN just built; with
                    ' a grid file source it is loaded from the chosen file instead.
                    GrdMdl.ApplyTriangulation(NewTin)
                    DrawTriangles(MdlSpc, NewTin.Triangles(0))
                ElseIf SrcGrd.Checked Then
                    GrdMdl.LoadFile(DisRes.Text)
                    DrawGridFaces(MdlSpc, GrdMdl.Quadrangles())
                End If

                ' Grid contours trace the same level list and boundaries as the triangle method.
                ConLns = GrdMdl.Contours(ConVal, TagBnd)

                GrdMdl = Nothing

            End If

            NewTin = Nothing

            If ConLns.Count > 0 Then

                ' Old contours are removed only when new ones were traced, so a run that yields no
                ' lines leaves the existing contours in place.
                If DelOld.Checked Then

                    ' Filter matches any entity type on either the major or the minor contour
                    ' layer.
                    Dim SdsLst As New List(Of TypedValue)
                    SdsLst.Add(New TypedValue(0, "*"))
                    SdsLst.Add(New TypedValue(-4, "<OR"))
                    SdsLst.Add(New TypedValue(8, LayMaj.Text))
                    SdsLst.Add(New TypedValue(8, LayMin.Text))
                    SdsLst.Add(New TypedValue(-4, "OR>"))

                    Dim SdsFlt As New SelectionFilter(SdsLst.ToArray)

                    Dim PmtRes As PromptSelectionResult = ActEdt.SelectAll(SdsFlt)

                    If PmtRes.Status = PromptStatus.OK Then
                        ObjectErase(ActDbs, New List(Of ObjectId)(PmtRes.Value.GetObjectIds))
                    End If

                End If

                ' Labels get whole-number format unless some level has a fraction; CDec avoids
                ' binary remainders such as 105.00000000001 counting as fractional.
                Dim DecFmt As String = "0"

                For Each ConVl As Double In ConVal
                    If CDec(ConVl) Mod 1 <> 0 Then
                        ' Decimal places follow the digits after the dot in the interval text:
                        ' "2.5" has length 3 and its dot at index 1, so 3 - 1 - 1 = 1 place and
                        ' the format "0.0".
                        DecFmt = "0." & StrDup(ConInt.Text.Length - ConInt.Text.IndexOf(".") - 1, "0")
                        Exit For
                    End If
                Next

                Dim DrwStr As Date = Now

                Dim NewLays As New List(Of Object)

                ' Existing linetype names, extended as label linetypes are created so each label
                ' text is added to the database once.
                Dim LtList As List(Of String) = LtypeList(ActDbs, False)

                Dim IntVal As Single = ConInt.Text
                Dim IntSng As Single = ConInt.Text
                ' Every fifth multiple of the interval is a major contour; an interval of 5 gives
                ' majors at multiples of 25.
                Dim IntMaj As Single = IntSng * 5

                ' The layers are looked up or created with their default colours before any
                ' contour is placed on them.
                Dim LayMnrId As ObjectId = LayerAdd(ActDbs, LayMin.Text, MapDefault.SurColMin)
                Dim LayMjrId As ObjectId = LayerAdd(ActDbs, LayMaj.Text, MapDefault.SurColMaj)

                EchoString(ActEdt, "DS> Drawing Contours ... ", False)
                SupGenSystem.DoEvents()

                For Each ConLn As List(Of Point3d) In ConLns

                    ' Each line's level is read from its first vertex, rounded to 3 places to
                    ' remove interpolation noise.
                    Dim ConVl As Double = Math.Round(ConLn(0).Z, 3)

                    ' A level is major when its remainder by IntMaj is near 0 or near IntMaj,
                    ' which catches values like 49.99995 as well as 50.00005; with IntMaj 25, 50
                    ' is major and 55 (remainder 5) minor. The outer Abs handles negative levels,
                    ' whose Mod result is negative, e.g. -49.99995 gives -24.99995.
                    Dim ConLyId As ObjectId = IIf(Math.Abs(ConVl Mod IntMaj) < 0.0001 OrElse Math.Abs(Math.Abs(ConVl Mod IntMaj) - IntMaj) < 0.0001, LayMjrId, LayMnrId)
                    Dim LtpNam As String = "Continuous"

                    Dim LabCon As Boolean = False

                    ' Labelling all contours takes precedence; otherwise only lines on the major
                    ' layer are labelled.
                    If LabMin.Checked Then
                        LabCon = True
                    ElseIf LabMaj.Checked Then
                        If ConLyId = LayMjrId Then
                            LabCon = True
                        End If
                    End If

                    ' The label is carried as a text linetype named after the formatted level, so
                    ' the line's pattern repeats the elevation along it.
                    If LabCon = True Then
                        Dim LtpVal As String = Format(ConVl, DecFmt)
                        If Not LtList.Contains(LtpVal) Then
                            LtypeAddText(ActDbs, LtpVal, "Standard")
                            LtList.Add(LtpVal)
                        End If
                        LtpNam = LtpVal
                    End If

                    If DrwPln.Checked Then

                        ' Weeding thins the vertex list and is applied only to grid contours.
                        If PlnWed.Checked AndAlso ConGrd.Checked Then
                            SupExtPoint3d.Weed(ConLn, SupExtStrings.ToDouble(PlnDef.Text), SupExtStrings.ToDouble(PlnMin.Text), SupExtStrings.ToDouble(PlnMax.Text))
                        End If

                        Using ConPly As New Polyline
                            ConPly.SetDatabaseDefaults()
                            ConPly.LayerId = ConLyId
                            ConPly.LinetypeId = LtypeAdd(ActDbs, LtpNam)
                            ConPly.ColorIndex = 256
                            ' Vertices are added as 2D points, so the level is carried by the
                            ' polyline elevation.
                            ConPly.Elevation = ConVl
                            ' Linetype generation runs the label pattern continuously across
                            ' vertices instead of restarting it at each one.
                            ConPly.Plinegen = True
                            For Each ConPt As Point3d In ConLn
                                ConPly.AddVertexAt(ConPly.NumberOfVertices, SupExtPoint3d.To2D(ConPt), 0, 0, 0)
                            Next
                            MdlSpc.AppendEntity(ConPly)
                            Trans.AddNewlyCreatedDBObject(ConPly, True)
                        End Using

                    Else

                        ' Spline weeding uses its own distance settings, separate from the
                        ' polyline ones.
                        If SplWed.Checked AndAlso ConGrd.Checked Then
                            SupExtPoint3d.Weed(ConLn, SupExtStrings.ToDouble(SplDef.Text), SupExtStrings.ToDouble(SplMin.Text), SupExtStrings.ToDouble(SplMax.Text))
                        End If

                        ' Fits a spline of order 4 with zero fit tolerance through the contour
                        ' points.
                        Using ConSpl As New Spline(SupExtPntCollection.ToCollection(ConLn), 4, 0)
                            ConSpl.SetDatabaseDefaults()
                            ConSpl.LayerId = ConLyId
                            ConSpl.LinetypeId = LtypeAdd(ActDbs, LtpNam)
                            ConSpl.ColorIndex = 256
                            MdlSpc.AppendEntity(ConSpl)
                            Trans.AddNewlyCreatedDBObject(ConSpl, True)
                        End Using

                    End If

                Next

                EchoString(ActEdt, "DS> Drawing Contours ... " & Now.Subtract(DrwStr).TotalSeconds.ToString("0.000 Seconds"), True)
                SupGenSystem.DoEvents()

            End If

            ' The commit is timed and echoed separately because writing many new entities can take
            ' noticeable time.
            Dim CmtStr As Date = Now
            EchoString(ActEdt, "DS> Committing Transaction ... ", False)
            SupGenSystem.DoEvents()
            Trans.Commit()
            EchoString(ActEdt, "DS> Committing Transaction ... " & Now.Subtract(CmtStr).TotalSeconds.ToString("0.000 Seconds"), True)
            SupGenSystem.DoEvents()

        End Using

        ' The dialog closes after every run that got past the interval check, whether or not
        ' contours were drawn.
        Me.Close()

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

    Private Sub ConInt_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConInt.Validated
        UpdateElevRange()
    End Sub

    ''' <summary>
    ''' Grid size, grid range readouts and weeding settings only apply to the grid method, so they
    ''' are enabled only while it is chosen.
    ''' </summary>
    Private Sub ConMethChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConTri.CheckedChanged, ConGrd.CheckedChanged


        TarLbl.Enabled = ConGrd.Checked
        TarGrd.Enabled = ConGrd.Checked
        GrdRng.Enabled = ConGrd.Checked
        GrdRnc.Enabled = ConGrd.Checked

        DefLbl.Enabled = ConGrd.Checked
        MinLbl.Enabled = ConGrd.Checked
        MaxLbl.Enabled = ConGrd.Checked

        PlnWed.Enabled = ConGrd.Checked
        PlnDef.Enabled = ConGrd.Checked
        PlnMin.Enabled = ConGrd.Checked
        PlnMax.Enabled = ConGrd.Checked

        SplWed.Enabled = ConGrd.Checked
        SplDef.Enabled = ConGrd.Checked
        SplMin.Enabled = ConGrd.Checked
        SplMax.Enabled = ConGrd.Checked

        ' Any change of method resets the output to polylines.
        DrwPln.Checked = True

    End Sub

    ''' <summary>
    ''' Keeps the pick button focused whenever the dialog regains focus.
    ''' </summary>
    Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        SelPik.Focus()

    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' A disabled TarGrd may hold a cell size read from a grid file header or belong to the
        ' triangle method, so it is saved only while the user can edit it.
        If TarGrd.Enabled Then
            SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarGrd", TarGrd.Text)
        End If

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConTri", ConTri.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConGrd", ConGrd.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AppBnd", AppBnd.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AppBrk", AppBrk.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConInt", ConInt.Text)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwPln", DrwPln.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwSpl", DrwSpl.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LayMaj", LayMaj.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LayMin", LayMin.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LabMaj", LabMaj.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LabMin", LabMin.Checked)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PlnWed", PlnWed.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PlnDef", PlnDef.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PlnMin", PlnMin.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PlnMax", PlnMax.Text)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplWed", SplWed.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplDef", SplDef.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplMin", SplMin.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplMax", SplMax.Text)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "RemExi", DelOld.Checked)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TinDrw", TinDrw.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TinLay", TinLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TinRem", TinRem.Checked)

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrdDrw", GrdDrw.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrdLay", GrdLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrdRem", GrdRem.Checked)

    End Sub

    ''' <summary>
    ''' Restores saved settings with defaults, themes the dialog, fills the layer lists and sets
    ''' initial control states.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(ActEdt) Then SupExtControls.SetDark(Me)

        If System.Diagnostics.Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ConTri.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConTri", False)
        ConGrd.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConGrd", True)
        IgnZer.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IgnZer", True)
        AppBnd.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AppBnd", True)
        AppBrk.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AppBrk", True)

        ConInt.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConInt", "5.0")
        TarGrd.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarGrd", "2.0")

        DrwPln.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwPln", True)
        DrwSpl.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwSpl", False)
        LayMaj.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LayMaj", "CONTMAJ")
        LayMin.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LayMin", "CONTMIN")

        LabMaj.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LabMaj", True)
        LabMin.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LabMin", False)

        PlnWed.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PlnWed", True)
        PlnDef.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PlnDef", "2.0")
        PlnMin.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PlnMin", "2.0")
        PlnMax.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PlnMax", "5.0")

        SplWed.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplWed", True)
        SplDef.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplDef", "2.0")
        SplMin.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplMin", "5.0")
        SplMax.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplMax", "10.0")

        DelOld.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "RemExi", False)

        TinDrw.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TinDrw", False)
        TinLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TinLay", "TIN")
        TinRem.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TinRem", False)

        GrdDrw.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrdDrw", False)
        GrdLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrdLay", "GRID")
        GrdRem.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrdRem", False)

        ' Extents start inverted at the Double limits until a source is picked; UpdateElevRange
        ' and UpdateGridRange validate both points before using them.
        MinPnt = New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        MaxPnt = New Point3d(Double.MinValue, Double.MinValue, Double.MinValue)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim LynLst As List(Of String) = LayerList(ActDbs, False)
            LayMaj.Items.AddRange(LynLst.ToArray)
            LayMin.Items.AddRange(LynLst.ToArray)

            ' Called directly so the grid-only controls match the restored method choice.
            ConMethChanged(Nothing, Nothing)

            Trans.Commit()

        End Using

        ' Nothing has been picked yet, so there are no extents or points to contour.
        Accept.Enabled = False

    End Sub

    ''' <summary>
    ''' Drawing source: the pick button selects on screen, and both methods are available.
    ''' </summary>
    Private Sub SrcDwg_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SrcDwg.CheckedChanged

        SelPik.Text = "< Select"
        ConGrd.Enabled = True
        ConTri.Enabled = True

    End Sub

    Private Sub SrcGrd_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SrcGrd.CheckedChanged

        SelPik.Text = "Select ..."
        ConGrd.Checked = True
        ConGrd.Enabled = True
        ConTri.Enabled = False
        ' The earlier pick names no grid file, so OK waits for one.
        If SrcGrd.Checked Then Accept.Enabled = False

    End Sub

    Private Sub SrcTin_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SrcTin.CheckedChanged

        SelPik.Text = "Select ..."
        ConTri.Checked = True
        ConTri.Enabled = True
        ConGrd.Enabled = False
        ' The earlier pick names no triangulation file, so OK waits for one.
        If SrcTin.Checked Then Accept.Enabled = False

    End Sub

    ''' <summary>
    ''' Collects the surface source: on-screen entities for the drawing source, or a header read
    ''' from a triangulation or grid file, setting extents and enabling Accept on success.
    ''' </summary>
    Private Sub SelPik_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelPik.Click

        If SrcDwg.Checked Then

            FormHide(ActEdt, Me, False)

            ' The "~" patterns exclude entities on the major and minor contour layers, so existing
            ' contours are not fed back in as surface data.
            Dim SdsLst As New List(Of TypedValue)
            SdsLst.Add(New TypedValue(0, "*"))
            SdsLst.Add(New TypedValue(-4, "<AND"))
            SdsLst.Add(New TypedValue(8, "~" & LayMaj.Text))
            SdsLst.Add(New TypedValue(8, "~" & LayMin.Text))
            SdsLst.Add(New TypedValue(-4, "AND>"))

            EchoString(ActEdt, "DS> Select Surface Objects ...", True)

            Dim SdsFlt As New SelectionFilter(SdsLst.ToArray)

            Dim PmtRes As PromptSelectionResult = ActEdt.GetSelection(SdsFlt)

            If PmtRes.Status = PromptStatus.OK Then

                Dim SdsPnt As New List(Of Point3d)
                ' Kept for Accept_Click, which reads break lines and boundary tags from the same
                ' selection.
                OidLst = New List(Of ObjectId)(PmtRes.Value.GetObjectIds)

                Dim SdsStr As Date = Now

                ' Progress is echoed only for large selections of more than 10000 objects.
                If OidLst.Count > 10000 Then
                    EchoString(ActEdt, "DS> Collecting Points ... ", False)
                    SupGenSystem.DoEvents()
                End If

                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                    ' Points are the position of a point entity, the insertion point of a block
                    ' reference, or otherwise the points extracted from the entity's geometry.
                    For Each SdsOid As ObjectId In PmtRes.Value.GetObjectIds

                        Dim Ent As Entity = SdsOid.GetObject(OpenMode.ForRead)

                        If TypeOf Ent Is DBPoint Then
                            Dim Pnt As DBPoint = Ent
                            SdsPnt.Add(Pnt.Position)
                        ElseIf TypeOf Ent Is BlockReference Then
                            Dim Blk As BlockReference = Ent
                            SdsPnt.Add(Blk.Position)
                        Else
                            SdsPnt.AddRange(SupExtEntity.Points(Ent, 0.0))
                        End If

                    Next

                    Trans.Commit()

                End Using

                ' Duplicate points are removed before triangulating; zero-elevation points are
                ' also dropped if IgnZer is checked.
                SupExtPoint3d.PurgeDups(SdsPnt, False)

                If IgnZer.Checked Then SupExtPoint3d.PurgeZero(SdsPnt)

                PntLst.Clear()
                PntLst.AddRange(SdsPnt.ToArray)
                DisRes.Text = "(" & PntLst.Count.ToString & ") Points Extracted"

                ' Extents come from the filtered points, so dropped zero points do not pull the
                ' minimum level down.
                Dim SdsExt As Extents3d = SupExtPoint3d.Extents(SdsPnt)

                MinPnt = SdsExt.MinPoint
                MaxPnt = SdsExt.MaxPoint

                If OidLst.Count > 10000 Then
                    EchoString(ActEdt, "DS> Collecting Points ... " & Now.Subtract(SdsStr).TotalSeconds.ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()
                End If

                ' Accept is enabled only after a successful selection; a cancelled pick leaves it
                ' as it was.
                Accept.Enabled = True

            End If

            FormShow(ActEdt, Me, False)

        ElseIf SrcTin.Checked Then

            Dim OpnFls As New OpenFileDialog
            OpnFls.Filter = SupExtStrings.ExtFilters(TinImportFilters)
            OpnFls.Title = "Select Source TIN"

            If OpnFls.ShowDialog = DialogResult.OK Then

                Dim Hdg As OldHeader
                Dim Edg As TinEdge() = Nothing
                Dim Tri As TinTriangle() = Nothing
                Dim Vrt As Point3d() = Nothing

                ' Only the header is used here, for the extents; Accept_Click reloads the file by
                ' the name kept in DisRes.
                ReadTinFile(OpnFls.FileName, Hdg, Edg, Tri, Vrt, False)

                MinPnt = New Point3d(Hdg.EasMin, Hdg.NorMin, Hdg.ElvMin)
                MaxPnt = New Point3d(Hdg.EasMax, Hdg.NorMax, Hdg.ElvMax)

                DisRes.Text = OpnFls.FileName

                Accept.Enabled = True

            End If

        ElseIf SrcGrd.Checked Then


            Dim OpnFls As New OpenFileDialog
            OpnFls.Filter = SupExtStrings.ExtFilters(GrdImportFilters)
            OpnFls.Title = "Select Source Grid"

            If OpnFls.ShowDialog = DialogResult.OK Then

                Dim Hdg As GridHeader
                Dim Vts As Double(,) = Nothing
                ' The grid file header gives the extents and cell sizes; the grid itself is
                ' reloaded in Accept_Click from the name in DisRes.
                ReadGridFile(OpnFls.FileName, Hdg, Vts, True)

                MinPnt = New Point3d(Hdg.EasMin, Hdg.NorMin, Hdg.ElvMin)
                MaxPnt = New Point3d(Hdg.EasMax, Hdg.NorMax, Hdg.ElvMax)

                ' The target grid size becomes the mean of the file's cell height and width, e.g.
                ' 2 and 3 give "2.50", and is locked since the file fixes it.
                TarGrd.Text = Format((Hdg.CelHgt + Hdg.CelWid) / 2, "0.00")
                TarGrd.Enabled = False

                DisRes.Text = OpnFls.FileName

                Accept.Enabled = True

            End If

        End If

        ' Both readouts are refreshed after every pick, even when it was cancelled.
        UpdateGridRange()

        UpdateElevRange()

        Accept.Focus()

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TarGrd_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TarGrd.Validated
        UpdateGridRange()
    End Sub

    ''' <summary>
    ''' Optionally draws the grid cells as faces on the grid layer, after erasing everything already
    ''' on that layer if requested.
    ''' </summary>
    Private Sub DrawGridFaces(MdlSpc As Teigha.DatabaseServices.BlockTableRecord, QuaLst As List(Of Quadrangle))

        Dim GrdLid As ObjectId

        If GrdDrw.Checked Then

            ' Removal matches every entity on the named layer, whatever its type.
            If GrdRem.Checked Then

                Dim SrcLst As New List(Of TypedValue)
                SrcLst.Add(New TypedValue(8, GrdLay.Text))

                Dim SrcFlt As New SelectionFilter(SrcLst.ToArray)

                Dim PmtRes As PromptSelectionResult = ActEdt.SelectAll(SrcFlt)

                If PmtRes.Status = PromptStatus.OK Then

                    ObjectErase(ActDbs, New List(Of ObjectId)(PmtRes.Value.GetObjectIds))

                End If

            End If

            GrdLid = LayerAdd(ActDbs, GrdLay.Text, -1)

            For Each QuaSrf As Quadrangle In QuaLst

                ' Each cell becomes one four-cornered face with by-layer colour.
                With AddFace(MdlSpc, QuaSrf.PointA, QuaSrf.PointB, QuaSrf.PointC, QuaSrf.PointD)

                    .ColorIndex = 256
                    .LayerId = GrdLid

                End With

            Next


        End If

    End Sub

    ''' <summary>
    ''' Optionally draws the triangles as faces on the TIN layer, after erasing everything already
    ''' on that layer if requested.
    ''' </summary>
    Private Sub DrawTriangles(MdlSpc As Teigha.DatabaseServices.BlockTableRecord, TriLst As List(Of Triangle))

        Dim TinLid As ObjectId

        If TinDrw.Checked Then

            If TinRem.Checked Then

                Dim SrcLst As New List(Of TypedValue)
                SrcLst.Add(New TypedValue(8, TinLay.Text))

                Dim SrcFlt As New SelectionFilter(SrcLst.ToArray)

                Dim PmtRes As PromptSelectionResult = ActEdt.SelectAll(SrcFlt)

                If PmtRes.Status = PromptStatus.OK Then

                    ObjectErase(ActDbs, New List(Of ObjectId)(PmtRes.Value.GetObjectIds))

                End If

            End If

            TinLid = LayerAdd(ActDbs, TinLay.Text, -1)

            For Each TriSrf As Triangle In TriLst

                ' A triangle is drawn as a four-cornered face whose fourth corner repeats the
                ' first.
                With AddFace(MdlSpc, TriSrf.PointA, TriSrf.PointB, TriSrf.PointC, TriSrf.PointA)

                    .ColorIndex = 256
                    .LayerId = TinLid

                End With

            Next

        End If

    End Sub


    ''' <summary>
    ''' Shows the elevation span and an estimated level count once extents exist and the interval is
    ''' numeric; otherwise the old text stays.
    ''' </summary>
    Private Sub UpdateElevRange()

        If SupExtPoint3d.IsValid(MinPnt) AndAlso SupExtPoint3d.IsValid(MaxPnt) AndAlso IsNumeric(ConInt.Text) Then

            ConInt.Tag = CDbl(ConInt.Text)

            ElvRng.Text = Format(MinPnt.Z, "0.0") & " to " & Format(MaxPnt.Z, "0.0")
            ' The count is the Z span divided by the interval, e.g. 100 to 150 at interval 5 shows
            ' "~10 Levels".
            ElvNoc.Text = "~" & Format((MaxPnt.Z - MinPnt.Z) / ConInt.Tag, "0") & " Levels"

        End If

    End Sub

    ''' <summary>
    ''' Shows the picked width and height and the row and column counts the grid size would give, or
    ''' clears them for the triangle method.
    ''' </summary>
    Private Sub UpdateGridRange()

        If ConGrd.Checked Then

            If SupExtPoint3d.IsValid(MinPnt) AndAlso SupExtPoint3d.IsValid(MaxPnt) AndAlso IsNumeric(TarGrd.Text) Then

                TarGrd.Tag = CDbl(TarGrd.Text)

                GrdRng.Text = "W:" & Format(MaxPnt.X - MinPnt.X, "0") & " x H:" & Format(MaxPnt.Y - MinPnt.Y, "0")
                ' Rows divide the Y span and columns the X span by the cell size; a 200 by 100
                ' extent at cell size 2 gives R:50 x C:100.
                GrdRnc.Text = "R:" & Format((MaxPnt.Y - MinPnt.Y) / TarGrd.Tag, "0") & " x C:" & Format((MaxPnt.X - MinPnt.X) / TarGrd.Tag, "0")

            End If

        ElseIf ConTri.Checked Then

            ' The triangle method uses no grid, so the readouts are blanked.
            GrdRng.Text = ""
            GrdRnc.Text = ""

        End If

    End Sub

End Class
