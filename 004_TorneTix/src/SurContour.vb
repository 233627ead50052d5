' Builds elevation contour lines in the active AutoCAD drawing from a triangulated or gridded
' surface, driven by the options on this form. The surface comes from the drawing points held in
' PntLst, a TIN file or a grid file, and OidLst can supply breaklines and tagged boundaries.
' Accept_Click computes the contour levels from the interval and the MinPnt/MaxPnt elevations,
' then draws the contours as polylines or splines on major/minor layers inside one transaction.
' The radio-button handlers keep source and method consistent, and FormClosing stores the settings
' in the registry under ObjKey.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class SurContour

    'Private Member Fields
    Private MinPnt As Point3d
    Private MaxPnt As Point3d
    ''' <summary>
    ''' Object ids used both as breaklines and as the source of tagged boundary polygons when those
    ''' options are checked.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    Private PntLst As New List(Of Point3d)
    ''' <summary>
    ''' Serves as the registry key for the saved settings and as the help topic.
    ''' </summary>
    Private ObjKey As String = "SurConGen"

    'Constructor
    Public Sub New()

        InitializeComponent()

        ' Load and SelPik.Click are wired here rather than with Handles clauses.
        AddHandler Load, AddressOf MainForm_Load
        AddHandler SelPik.Click, AddressOf SelPik_Click

    End Sub


    'Create Button Event Handler
    Private Sub Accept_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles Accept.Click


        'Set Contour Interval Depending on source Type
        Dim ConLst As New List(Of Double)
        ' An interval of zero must stop here, because a For loop with Step 0 would never end.
        Dim ConInc As Double = ToDouble(ConInt.Text)
        If (ConInc = 0) Then Exit Sub
        ' The minimum is passed the negated interval and the maximum the positive one; the loop
        ' below then walks from MinEle upward. For example, MinEle 10, MaxEle 12 and interval 0.5
        ' give the levels 10, 10.5, 11, 11.5 and 12.
        Dim MinEle As Double = RoundBy(MinPnt.Z, -ConInc)
        Dim MaxEle As Double = RoundBy(MaxPnt.Z, +ConInc)
        For I As Double = MinEle To MaxEle Step ConInc
            ConLst.Add(I)
        Next I


        'Generate Contours
        Dim ConGeo As New List(Of List(Of Point3d))
        ' Every database change below happens inside this transaction; nothing is kept unless
        ' Commit is reached.
        Using Trn As Transaction = ActDbs.TransactionManager.StartTransaction

            'Define New Tin
            Dim MdlSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' The TIN is always created, even for a grid-file source, because the triangle path
            ' and the drawing-source grid path both read from it.
            Dim NewTin As New TinSurface

            'Populate Tin dwg Selections
            If (SrcDwg.Checked) Then
                ' For a drawing source, PntLst must already hold the picked points before Accept
                ' is pressed.
                NewTin.SetPoints(PntLst)
                NewTin.Build(True)
            ElseIf (SrcTin.Checked) Then
                ' DisRes holds the chosen file path for both the TIN-file and grid-file sources.
                NewTin.LoadFile(DisRes.Text)
            End If

            'Apply Breaklines
            If (AppBrk.Checked) Then
                NewTin.ApplyBreakLines(OidLst, "")
            End If

            'Extract Boundaries
            Dim BndLst As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
            If (AppBnd.Checked) Then
                ' BndLst stays empty when boundaries are off, and the empty list is still passed
                ' to Contours.
                BndLst = Surfaces.GetTaggedData(OidLst, "DSMW_BOUNDTAG", "")
            End If

            'Triangulate and Create Contours
            If (ConTri.Checked) Then
                'Draw Triangles for Reference
                DrawTriangles(MdlSpc, NewTin.Triangles(0))

                'Extract Contours
                ConGeo = NewTin.Contours(ConLst, BndLst)

            ElseIf (ConGrd.Checked) Then

                'Define New Grid
                Dim NewId As String = DateTimeKey(Nothing)
                ' The grid covers the MinPnt/MaxPnt box, with the cell size taken from TarGrd.
                Dim NewExt As New Extents3d(MinPnt, MaxPnt)
                Dim NewGrd As New GridSurface(NewId, NewExt, ToDouble(TarGrd.Text))

                'Populate Surface and Draw 
                If (SrcDwg.Checked) Then
                    'Populate directly from Tin 
                    NewGrd.ApplyTriangulation(NewTin)

                    'Draw Triangles
                    DrawTriangles(MdlSpc, NewTin.Triangles(0))

                ElseIf (SrcGrd.Checked) Then

                    'Populate Faces and Draw
                    NewGrd.LoadFile(DisRes.Text)
                    ' Only the grid-file source draws grid faces; the drawing source draws the TIN
                    ' triangles it was built from instead.
                    DrawGridFaces(MdlSpc, NewGrd.Quadrangles)

                End If

                'Extract Contours
                ConGeo = NewGrd.Contours(ConLst, BndLst)

                'Destroy Grd 
                NewGrd = Nothing

            End If

            'destroy Tin
            NewTin = Nothing


            'Draw Contours
            If (ConGeo.Count > 0) Then

                'Erase Existing
                If (DelOld.Checked) Then
                    ' DXF filter: code 0 "*" matches any entity type, and the -4 "<OR"/"OR>" pair
                    ' wraps two layer (code 8) tests, so every entity on either contour layer is
                    ' selected and erased.
                    Dim KvpLst As New List(Of TypedValue)
                    KvpLst.Add(New TypedValue(0, "*"))
                    KvpLst.Add(New TypedValue(-4, "<OR"))
                    KvpLst.Add(New TypedValue(8, LayMaj.Text))
                    KvpLst.Add(New TypedValue(8, LayMin.Text))
                    KvpLst.Add(New TypedValue(-4, "OR>"))

                    Dim KvpFil As New SelectionFilter(KvpLst.ToArray)
                    Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(KvpFil)
                    If (SelRes.Status = PromptStatus.OK) Then
                        ObjectErase(ActDbs, New List(Of ObjectId)(SelRes.Value.GetObjectIds))
                    End If
                End If


                'Select Labeling Decimal Places based on ConInt
                Dim LblFmt As String = "0"
                ' Decimals are used only if some level is fractional, and the digit count is the
                ' number of characters after the point in ConInt. For example, "0.25" has length 4
                ' and its point at index 1, giving 2 digits and the format "0.00".
                For Each Con As Double In ConLst
                    If (CDec(Con) Mod 1 <> 0) Then
                        LblFmt = "0." & StrDup(ConInt.Text.Length - ConInt.Text.IndexOf(".") - 1, "0")
                        Exit For
                    End If
                Next

                ' Start time for the elapsed-seconds message echoed after drawing.
                Dim StamNow As Date = Now

                'Populate Text Type List
                Dim TypLst As List(Of Object) = New List(Of Object)
                ' Names of the linetypes already present, so each label linetype is created only
                ' once.
                Dim LtpLst As List(Of String) = LtypeList(ActDbs, False)

                'Define Contour Type and Layer Label parameter
                Dim LabMod As Single = CSng(ConInt.Text)
                ' Every fifth level is major. With interval 1, TypMod is 5, so 115 falls on the
                ' major layer and 117 on the minor one.
                Dim TypMod As Single = CSng(ConInt.Text) * 5.0
                Dim MinLay As ObjectId = LayerAdd(ActDbs, LayMin.Text, MapDefault.SurColMin)
                Dim MajLay As ObjectId = LayerAdd(ActDbs, LayMaj.Text, MapDefault.SurColMaj)


                'Add Contours
                EchoString(ActEdt, "DS> Drawing Contours ... ", False)
                ' DoEvents lets the echoed message appear before the long drawing loop starts.
                DoEvents()
                For Each ConLin As List(Of Point3d) In ConGeo

                    'Extract Contour Elevation
                    Dim ConEle As Double = Math.Round(ConLin.Item(0).Z, 3)
                    Dim EleMod As Double = ConEle Mod TypMod
                    ' Mod keeps the sign of the dividend, so absolute values handle negative
                    ' elevations. The second test catches remainders just below TypMod, such as
                    ' 114.99999 Mod 5 ≈ 4.99999, which also count as major.
                    Dim ConLay As ObjectId = IIf(Math.Abs(EleMod) < 0.0001 OrElse Math.Abs(Math.Abs(EleMod) - TypMod) < 0.0001, MajLay, MinLay)

                    'Define Contour Line Type
                    Dim ConLtp As String = "Continuous"

                    'Define Label Window
                    Dim LabCon As Boolean = False
                    ' LabMin labels every contour, LabMaj only those on the major layer; with
                    ' neither checked, the contour keeps the Continuous linetype.
                    If (LabMin.Checked) Then
                        LabCon = True
                    ElseIf (LabMaj.Checked) Then
                        If (ConLay = MajLay) Then
                            LabCon = True
                        End If
                    End If

                    'Add Text
                    If (LabCon) Then
                        ' The formatted elevation serves as a linetype name built by LtypeAddText
                        ' with the Standard text style, and the linetype then carries the label
                        ' along the contour.
                        Dim Txt As String = Format(ConEle, LblFmt)
                        If Not (LtpLst.Contains(Txt)) Then
                            LtypeAddText(ActDbs, Txt, "Standard")
                            LtpLst.Add(Txt)
                        End If
                        ConLtp = Txt
                    End If

                    ' DrwPln selects polylines; otherwise splines are drawn.
                    If (DrwPln.Checked) Then

                        'Weed Contour if necessary
                        If (PlnWed.Checked) Then
                            ' Weeding applies only to grid contours and uses the polyline-specific
                            ' parameters.
                            If (ConGrd.Checked) Then
                                Weed(ConLin, ToDouble(PlnDef.Text), ToDouble(PlnMin.Text), ToDouble(PlnMax.Text))
                            End If
                        End If

                        'Create Contour as Pline
                        Using Pln As New Polyline
                            With Pln
                                .SetDatabaseDefaults()
                                .LayerId = ConLay
                                .LinetypeId = LtypeAdd(ActDbs, ConLtp)
                                ' ColorIndex 256 is ByLayer, so the color follows the major or
                                ' minor layer.
                                .ColorIndex = 256
                                ' The vertices are reduced to 2D below, so the elevation must be
                                ' carried by the polyline itself.
                                .Elevation = ConEle
                                ' Plinegen runs the linetype pattern continuously across vertices,
                                ' so labels are not broken at each short segment.
                                .Plinegen = True
                            End With

                            'Add Vertices
                            For Each P3d As Point3d In ConLin
                                ' Appending at NumberOfVertices keeps the contour's point order.
                                Pln.AddVertexAt(Pln.NumberOfVertices, To2D(P3d), 0, 0, 0)
                            Next P3d

                            'Add Pline
                            MdlSpc.AppendEntity(Pln)
                            ' The entity must be appended to model space before it is registered
                            ' with the transaction.
                            Trn.AddNewlyCreatedDBObject(Pln, True)
                        End Using

                    Else

                        'Weed Contour if necessary
                        If (SplWed.Checked) Then
                            If (ConGrd.Checked) Then
                                ' The spline path has its own weeding parameters and, like
                                ' polylines, weeds only grid contours.
                                Weed(ConLin, ToDouble(SplDef.Text), ToDouble(SplMin.Text), ToDouble(SplMax.Text))
                            End If
                        End If

                        'Create Contour as Spline
                        Using NewSpl As New Spline(ToCollection(ConLin), 4, 0)
                            With NewSpl
                                .SetDatabaseDefaults()
                                .LayerId = ConLay
                                .LinetypeId = LtypeAdd(ActDbs, ConLtp)
                                .ColorIndex = 256
                            End With

                            'Add Spline
                            MdlSpc.AppendEntity(NewSpl)
                            Trn.AddNewlyCreatedDBObject(NewSpl, True)
                        End Using
                    End If
                Next ConLin
                ' Replaces the progress message with the elapsed time in seconds.
                EchoString(ActEdt, "DS> Drawing Contours ... " & Now.Subtract(StamNow).TotalSeconds.ToString("0.000 Seconds"), True)
                DoEvents()
            End If

            'Commit Changes
            Dim Stamp As DateTime = Now
            EchoString(ActEdt, "DS> Committing Transaction ... ", False)
            DoEvents()
            ' Commit is the single point at which the erases, layers, linetypes and new entities
            ' become permanent.
            Trn.Commit()
            EchoString(ActEdt, "DS> Committing Transaction ... " & Now.Subtract(Stamp).TotalSeconds.ToString("0.000 Seconds"), True)
            DoEvents()
        End Using

        'Close Form
        Close()

    End Sub

    'Cancel Button Event Handler
    Private Sub Cancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles Cancel.Click

        'Close Form
        Close()

    End Sub

    'Contour Interval Box Event Handler
    Private Sub ConInt_Validated(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles ConInt.Validated

        'Update Grid Range
        UpdateElevRange()

    End Sub

    'Contour Method Radio Button Event Handler
    Private Sub ConMethChanged(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles ConTri.CheckedChanged, ConGrd.CheckedChanged

        'Enable Disable Controls
        TarLbl.Enabled = ConGrd.Checked
        ' Grid-size and weeding controls apply only to the grid method.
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
        ' Every method change resets the output type to polylines.
        DrwPln.Checked = True

    End Sub

    'Main Form Activated Event Handler
    Private Sub MainForm_Activated(ByVal sender As Object, _
                                  ByVal e As System.EventArgs) Handles Me.Activated

        'Put Focus on Screen Selection Button
        SelPik.Focus()

    End Sub

    'Main Form Closing Event Handler
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, _
                                     ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' The cell size is saved only while its box is enabled, that is, while the grid method is
        ' selected.
        If (TarGrd.Enabled) Then
            RegPutValue("MapWorks", ObjKey, "TarGrd", TarGrd.Text)
        End If

        ' All settings go under the MapWorks section with ObjKey as the key; DelOld is stored
        ' under the name RemExi.
        RegPutValue("MapWorks", ObjKey, "ConTri", ConTri.Checked)
        RegPutValue("MapWorks", ObjKey, "ConGrd", ConGrd.Checked)
        RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBnd", AppBnd.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBrk", AppBrk.Checked)
        RegPutValue("MapWorks", ObjKey, "ConInt", ConInt.Text)
        RegPutValue("MapWorks", ObjKey, "DrwPln", DrwPln.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwSpl", DrwSpl.Checked)
        RegPutValue("MapWorks", ObjKey, "LayMaj", LayMaj.Text)
        RegPutValue("MapWorks", ObjKey, "LayMin", LayMin.Text)
        RegPutValue("MapWorks", ObjKey, "LabMaj", LabMaj.Checked)
        RegPutValue("MapWorks", ObjKey, "LabMin", LabMin.Checked)
        RegPutValue("MapWorks", ObjKey, "PlnWed", PlnWed.Checked)
        RegPutValue("MapWorks", ObjKey, "PlnDef", PlnDef.Text)
        RegPutValue("MapWorks", ObjKey, "PlnMin", PlnMin.Text)
        RegPutValue("MapWorks", ObjKey, "PlnMax", PlnMax.Text)
        RegPutValue("MapWorks", ObjKey, "SplWed", SplWed.Checked)
        RegPutValue("MapWorks", ObjKey, "SplDef", SplDef.Text)
        RegPutValue("MapWorks", ObjKey, "SplMin", SplMin.Text)
        RegPutValue("MapWorks", ObjKey, "SplMax", SplMax.Text)
        RegPutValue("MapWorks", ObjKey, "RemExi", DelOld.Checked)


        ' The TIN and grid face drawing options are saved alongside the contour settings.
        RegPutValue("MapWorks", ObjKey, "TinDrw", TinDrw.Checked)
        RegPutValue("MapWorks", ObjKey, "TinLay", TinLay.Text)
        RegPutValue("MapWorks", ObjKey, "TinRem", TinRem.Checked)
        RegPutValue("MapWorks", ObjKey, "GrdDrw", GrdDrw.Checked)
        RegPutValue("MapWorks", ObjKey, "GrdLay", GrdLay.Text)
        RegPutValue("MapWorks", ObjKey, "GrdRem", GrdRem.Checked)

    End Sub

    'Drawing Objects Radio Button Event Handler
    Private Sub SrcDwg_CheckedChanged(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles SrcDwg.CheckedChanged

        ' The drawing source allows either contour method.
        SelPik.Text = "< Select"
        ConGrd.Enabled = True
        ConTri.Enabled = True

    End Sub

    'Grid File Radio Button Event Handler
    Private Sub SrcGrd_CheckedChanged(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles SrcGrd.CheckedChanged

        SelPik.Text = "Select ..."
        ' A grid file can only be contoured by the grid method; setting Checked also raises
        ' ConMethChanged, which updates the dependent controls.
        ConGrd.Checked = True
        ConGrd.Enabled = True
        ConTri.Enabled = False

    End Sub

    'Tin File Radio Button Event Handler
    Private Sub SrcTin_CheckedChanged(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles SrcTin.CheckedChanged

        SelPik.Text = "Select ..."
        ' A TIN file forces the triangle method and disables the grid method.
        ConTri.Checked = True
        ConTri.Enabled = True
        ConGrd.Enabled = False

    End Sub

    'Help Button Event Handler
    Private Sub ShoHlp_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles ShoHlp.Click
        ' The help topic is selected by ObjKey.
        ShowHelp(ActEdt, ObjKey)
    End Sub

    'Target Grid Cell Size Box Event Handler
    Private Sub TarGrd_Validated(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles TarGrd.Validated

        'Update Grid Cell Size
        UpdateGridRange()

    End Sub

    'Subs
    Private Sub DrawGridFaces(ByVal MdlSpc As BlockTableRecord, ByVal QuaLst As List(Of Quadrangle))

        'Create Grid Layer
        If (GrdDrw.Checked) Then
            ' With GrdRem checked, every entity on the grid layer is erased before new faces are
            ' drawn.
            If (GrdRem.Checked) Then
                Dim Kvp As New List(Of TypedValue)
                Kvp.Add(New TypedValue(8, GrdLay.Text))
                Dim Sel As New SelectionFilter(Kvp.ToArray)
                Dim Res As PromptSelectionResult = ActEdt.SelectAll(Sel)
                If (Res.Status = PromptStatus.OK) Then
                    ObjectErase(ActDbs, New List(Of ObjectId)(Res.Value.GetObjectIds))
                End If
            End If
            ' Passing -1 as the color value when creating the grid layer.
            Dim GrdLai As ObjectId = LayerAdd(ActDbs, GrdLay.Text, -1)

            'Draw Faces Using Points
            For Each Quad As Quadrangle In QuaLst
                ' Each quadrangle becomes one 3D face with ByLayer color on the grid layer.
                Dim Fac As Face = AddFace(MdlSpc, Quad.PointA, Quad.PointB, Quad.PointC, Quad.PointD)
                Fac.ColorIndex = 256
                Fac.LayerId = GrdLai
            Next Quad
        End If

    End Sub

    'Subs
    Private Sub DrawTriangles(ByVal MdlSpc As BlockTableRecord, ByVal TriLst As List(Of Triangle))

        'Create Tin Layer
        If (TinDrw.Checked) Then
            ' Previous TIN faces are removed only when TinRem is checked.
            If (TinRem.Checked) Then
                Dim Kvp As New List(Of TypedValue)
                Kvp.Add(New TypedValue(8, TinLay.Text))
                Dim Sel As New SelectionFilter(Kvp.ToArray)
                Dim Res As PromptSelectionResult = ActEdt.SelectAll(Sel)
                If (Res.Status = PromptStatus.OK) Then
                    ObjectErase(ActDbs, New List(Of ObjectId)(Res.Value.GetObjectIds))
                End If
            End If
            Dim TinLai As ObjectId = LayerAdd(ActDbs, TinLay.Text, -1)

            'Draw Faces Using Points
            For Each Tri As Triangle In TriLst
                ' Repeating PointA as the fourth corner turns the four-point face into a triangle.
                Dim Fac As Face = AddFace(MdlSpc, Tri.PointA, Tri.PointB, Tri.PointC, Tri.PointA)
                Fac.ColorIndex = 256
                Fac.LayerId = TinLai
            Next Tri
        End If

    End Sub

    'Subs
    Private Sub UpdateElevRange()

        ' Nothing updates until both extents are valid and the interval is numeric.
        If (IsValid(MinPnt) AndAlso IsValid(MaxPnt) AndAlso IsNumeric(ConInt.Text)) Then
            ConInt.Tag = CDbl(ConInt.Text)
            ElvRng.Text = Format(MinPnt.Z, "0.0") & " to " & Format(MaxPnt.Z, "0.0")
            ' The level count is the elevation span divided by the interval. For example, a span
            ' of 100 to 150 with interval 2 shows "~25 Levels".
            ElvNoc.Text = "~" & Format((MaxPnt.Z - MinPnt.Z) / ConInt.Tag, "0") & " Levels"
        End If

    End Sub

    'Subs
    Private Sub UpdateGridRange()

        ' Only the grid method shows extents and row/column estimates; the triangle method clears
        ' them.
        If (ConGrd.Checked) Then
            If (IsValid(MinPnt) AndAlso IsValid(MaxPnt) AndAlso IsNumeric(TarGrd.Text)) Then
                TarGrd.Tag = CDbl(TarGrd.Text)
                GrdRng.Text = "W:" & Format(MaxPnt.X - MinPnt.X, "0") & " x H:" & Format(MaxPnt.Y - MinPnt.Y, "0")
                ' Rows come from height and columns from width. For example, a width of 1000, a
                ' height of 500 and cell 10 give "R:50 x C:100".
                GrdRnc.Text = "R:" & Format((MaxPnt.Y - MinPnt.Y) / TarGrd.Tag, "0") & " x C:" & Format((MaxPnt.X - MinPnt.X) / TarGrd.Tag, "0")
            End If
        ElseIf (ConTri.Checked) Then
            GrdRng.Text = ""
            GrdRnc.Text = ""
        End If

    End Sub

End Class
