' Load restores the settings and fills the layer and surface lists. It then clears IsInit and
' selects the first surface. That selection copies the surface's minimum and maximum elevations
' into the form and calls RngGen_Click to fill RngGrd. The user may edit the grid before Accept.
' DrawRanges then reads the triangles and calls RangeColor for each one. RangeColor re-reads the
' grid's text on every call, so the grid is the only state shared between generating the ranges
' and drawing them.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Colours a surface by elevation: the ranges (from, to, colour index) are set in a grid, or
''' generated as equal bands between the surface's lowest and highest elevation, and each
''' triangle is drawn as a face in the colour of the range holding its mean elevation.
''' </summary>
Public Class SurColorRange

    ''' <summary>
    ''' Key used both for the help topic and for the registry values of this form.
    ''' </summary>
    Dim ObjKey As String = "SurColRng"
    ''' <summary>
    ''' While true, SurNam_SelectedIndexChanged does nothing, so filling the surface list during
    ''' Load does not read statistics early.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' The colour ramp, low to high: blue, cyan, green, yellow, orange, red.
    ''' </summary>
    Dim ColRmp() As Integer = {5, 4, 3, 2, 30, 1}

#Region "Buttons"

    ''' <summary>
    ''' Only the surface and the row count are checked; the text in the cells is parsed later by
    ''' RangeColor.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(SurNam.Text) = False Then
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If RngGrd.RowCount = 0 Then
            MsgBox("No Ranges Designated", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim FacCnt As Integer = DrawRanges()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Colored Faces: " & FacCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub RngGen_Click(sender As Object, e As EventArgs) Handles RngGen.Click

        Dim MinVal As Double = SupExtStrings.ToDouble(MinElv.Text)
        Dim MaxVal As Double = SupExtStrings.ToDouble(MaxElv.Text)
        Dim RngCnt As Integer = CInt(NumRng.Value)
        ' An empty or inverted span, or zero bands, returns before the grid is cleared, so any
        ' earlier rows stay.
        If MaxVal <= MinVal OrElse RngCnt < 1 Then Exit Sub

        ' Equal bands; the colours are spread over the ramp, so 2 bands give blue and red.
        RngGrd.Rows.Clear()
        ' For example, minimum 100, maximum 160 and 6 bands give a step of 10, so the bands are
        ' 100-110, 110-120 and so on up to 150-160.
        Dim RngStp As Double = (MaxVal - MinVal) / RngCnt
        For RngIdx As Integer = 0 To RngCnt - 1
            Dim ColIdx As Integer = 0
            ' The ramp position is the band index times 5 divided by the band count minus one.
            ' With 3 bands: 0 gives 0, 1 gives 2.5, which Math.Round takes to 2 (green) because it
            ' rounds halves to even, and 2 gives 5. A single band stays blue, and more than 6
            ' bands share colours.
            If RngCnt > 1 Then ColIdx = CInt(Math.Round(RngIdx * (ColRmp.Length - 1) / (RngCnt - 1)))
            Dim BegVal As Double = MinVal + RngIdx * RngStp
            Dim EndVal As Double = MinVal + (RngIdx + 1) * RngStp
            ' The top band ends exactly at the maximum, so small errors from adding the step
            ' cannot leave the highest elevation outside every band.
            If RngIdx = RngCnt - 1 Then EndVal = MaxVal
            ' Bounds are stored as text rounded to two decimals, and RangeColor reads that text
            ' back.
            RngGrd.Rows.Add(New Object() {BegVal.ToString("0.00"), EndVal.ToString("0.00"), ColRmp(ColIdx).ToString})
        Next

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' The range holding an elevation: From inclusive, To inclusive for the last row; -1 when no
    ''' range holds it (the face is then not drawn).
    ''' </summary>
    Friend Function RangeColor(ByVal ElvVal As Double) As Integer
        ' Rows are tried top to bottom and the first match wins, so where ranges overlap the
        ' earlier row's colour is used.
        For RowIdx As Integer = 0 To RngGrd.RowCount - 1
            Dim BegVal As Double = SupExtStrings.ToDouble(CStr(RngGrd.Item(0, RowIdx).Value))
            Dim EndVal As Double = SupExtStrings.ToDouble(CStr(RngGrd.Item(1, RowIdx).Value))
            ' With rows 100-110 and 110-120 (last), 110 goes to the second row, 120 still matches
            ' the second row because the last row is inclusive, and 99.9 gives -1.
            If ElvVal >= BegVal AndAlso (ElvVal < EndVal OrElse (RowIdx = RngGrd.RowCount - 1 AndAlso ElvVal <= EndVal)) Then
                ' The colour cell is parsed as a number before CInt, so "3" and "3.0" both give
                ' index 3.
                Return CInt(SupExtStrings.ToDouble(CStr(RngGrd.Item(2, RowIdx).Value)))
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns how many faces were drawn; triangles whose mean falls in no range are neither drawn
    ''' nor counted.
    ''' </summary>
    Private Function DrawRanges() As Integer

        Dim FacCnt As Integer = 0
        ' These are filled by GetTinData. TinTri stays Nothing when no triangles come back, which
        ' is why it is checked before the loop.
        Dim TinHed As New TinSupport.OldHeader
        Dim TinPts() As Point3d = Nothing
        Dim TinTri() As TinSupport.TinTriangle = Nothing
        Dim TinEdg() As TinSupport.TinEdge = Nothing
        Dim BdrPts() As Point3d = Nothing

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            ' Grids are turned into triangles by GetTinData, so both kinds are coloured alike.
            Surfaces.GetTinData(SurNam.Text, TinHed, TinPts, TinTri, TinEdg, BdrPts)

            ' The layer id is fetched before the erase step because that step picks old faces by
            ' this id.
            Dim LayOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, -1)
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

            ' The faces of an earlier run on the layer are erased first.
            If DelOld.Checked Then
                Dim OldLst As New List(Of ObjectId)
                ' Every model-space entity is opened, but only Face entities on the drawing layer
                ' are collected; other entities on that layer stay.
                For Each EntOid As ObjectId In MdlSpc
                    Dim CurEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
                    If TypeOf CurEnt Is Face AndAlso CurEnt.LayerId = LayOid Then OldLst.Add(EntOid)
                Next
                SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, OldLst)
            End If

            If TinTri IsNot Nothing Then
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Coloring: ", TinTri.Length)
                For Each TinFac As TinSupport.TinTriangle In TinTri
                    ' Id1 to Id3 index into TinPts, giving the triangle's three corners.
                    Dim PntUno As Point3d = TinPts(TinFac.Id1)
                    Dim PntDos As Point3d = TinPts(TinFac.Id2)
                    Dim PntTre As Point3d = TinPts(TinFac.Id3)
                    ' For example, corner elevations 100, 104 and 112 give a mean of 105.33, which
                    ' falls in the 100-110 band.
                    Dim ColIdx As Integer = RangeColor((PntUno.Z + PntDos.Z + PntTre.Z) / 3.0)
                    If ColIdx >= 0 Then
                        ' The first vertex repeated in the fourth slot makes the face a triangle.
                        Dim NewFac As New Face(PntUno, PntDos, PntTre, PntUno, True, True, True, True)
                        NewFac.SetDatabaseDefaults()
                        NewFac.LayerId = LayOid
                        NewFac.ColorIndex = ColIdx
                        MdlSpc.AppendEntity(NewFac)
                        ActTrn.AddNewlyCreatedDBObject(NewFac, True)
                        FacCnt += 1
                    End If
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            End If

            ActTrn.Commit()

        End Using

        Return FacCnt

    End Function

    ''' <summary>
    ''' Only the statistics that are present replace the boxes, and a missing key keeps the earlier
    ''' text. The ranges are then regenerated, which replaces any edits made in the grid.
    ''' </summary>
    Private Sub SurNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SurNam.SelectedIndexChanged

        If IsInit Then Exit Sub

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim StaDic As Dictionary(Of String, String) = Surfaces.GetStatDict(SurNam.Text, False)
            If StaDic.ContainsKey("MinElevation") Then MinElv.Text = StaDic("MinElevation")
            If StaDic.ContainsKey("MaxElevation") Then MaxElv.Text = StaDic("MaxElevation")
            ActTrn.Commit()
        End Using

        ' Nothing is passed for the sender and arguments because the handler does not read them.
        RngGen_Click(Nothing, Nothing)

    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NumRng", CInt(NumRng.Value))
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "SURCOLORS")
        ' The default of 6 bands matches the ramp's six colours, so each band gets its own colour.
        NumRng.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NumRng", 6)
        DelOld.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DelOld", True)

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            ActTrn.Commit()
        End Using

        ' The flag is cleared before the first surface is selected, so that selection fills the
        ' elevations and the grid.
        IsInit = False
        If SurNam.Items.Count > 0 Then SurNam.SelectedIndex = 0

    End Sub

#End Region

End Class
