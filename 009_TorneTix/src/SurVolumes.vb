' Compares two terrain surfaces built from drawing entities on user-checked layers and reports
' cut, fill and undisturbed volumes and areas in a results grid. On calculate, points are gathered
' for each layer set, limited to an earlier on-screen pick held in OidLst when one exists. Each
' set is triangulated and applied to a grid over a shared extent, optionally clipped by tagged
' boundaries, and then the two grids are compared. The filled grid feeds the copy, drawing table,
' spreadsheet, document, file and browser outputs. Checkbox and factor settings are read from
' registry values under the ObjKey section on load and written back on close.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

Public Class SurVolumes
    ''' <summary>
    ''' Entities picked through ObjPik; while empty, every entity on the checked layers is used. The
    ''' same list is also passed to the break line and boundary lookups.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Serves both as the registry section for saved settings and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "SurVolCal"

    Private Sub CalVol_Click(sender As Object, e As EventArgs) Handles CalVol.Click
        Dim Current As Triangulation.VolResults
        Dim CutFactor As Double
        Dim FilFactor As Double
        Dim CutStr As String
        Dim CutAdj As String
        Dim FilStr As String
        Dim FilAdj As String
        Dim NetStr As String
        Dim NetAdj As String
        Dim DatStr As String = "#,##0.00"
        Dim BasLayStr As String
        Dim CmpLayStr As String
        Dim BasLst As List(Of Point3d)
        Dim CmpLst As List(Of Point3d)
        Dim Extent As Extents3d

        ResGrd.Rows.Clear()

        ' Both layer lists need at least one checked item, otherwise only the warning below is
        ' shown.
        If BasLay.CheckedItems.Count > 0 And CmpLay.CheckedItems.Count > 0 Then
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                ModelSpace(ActDbs, OpenMode.ForWrite)

                'create each triangulation
                BasLayStr = ListBoxChecked(BasLay)
                ' The comma-joined layer names become a single layer filter pattern in which each
                ' comma separates one layer name from the next.
                BasLst = SurPtsLayers(BasLayStr, IgnZer.Checked, OidLst)

                CmpLayStr = ListBoxChecked(CmpLay)
                CmpLst = SurPtsLayers(CmpLayStr, IgnZer.Checked, OidLst)

                ' Both grids are built from this union of the two point sets with the same
                ' spacing, so they cover the same area before being compared.
                Extent = New Extents3d
                Extent.AddExtents(Extents(BasLst))
                Extent.AddExtents(Extents(CmpLst))

                Dim BasGrd As New GridSurface(DateTimeKey(Nothing), Extent, ToDouble(TarGrd.Text))
                Dim BasTin As New TinSurface
                BasTin.SetPoints(BasLst)
                BasTin.Build(True)
                If AppBrk.Checked Then BasTin.ApplyBreakLines(OidLst, BasLayStr)
                BasGrd.ApplyTriangulation(BasTin)

                Dim CmpGrd As New GridSurface(DateTimeKey(Nothing), Extent, ToDouble(TarGrd.Text))
                Dim CmpTin As New TinSurface
                CmpTin.SetPoints(CmpLst)
                CmpTin.Build(True)
                If AppBrk.Checked Then CmpTin.ApplyBreakLines(OidLst, CmpLayStr)
                CmpGrd.ApplyTriangulation(CmpTin)

                If AppBnd.Checked Then
                    ' The same boundary list is applied to both grids so that both are clipped
                    ' alike.
                    Dim Bnds As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Surfaces.GetTaggedData(OidLst, "DSMW_BOUNDTAG", "")
                    BasGrd.ApplyBoundaries(Bnds)
                    CmpGrd.ApplyBoundaries(Bnds)
                End If

                'compare the two surfaces
                Current = BasGrd.Volume(CmpGrd)
                ' When ValRes is false the grid, already cleared above, stays empty and no message
                ' is shown.
                If Current.ValRes Then
                    With Current
                        CutFactor = ToDouble(CutFac.Text)
                        FilFactor = ToDouble(FilFac.Text)

                        CutStr = .CutVol.ToString(DatStr)
                        ' The adjusted volume is the raw volume times its factor; for example, a
                        ' cut of 100 with factor 1.25 shows as 125.00.
                        CutAdj = MultiplyBy(.CutVol, CutFactor).ToString(DatStr)
                        FilStr = .FilVol.ToString(DatStr)
                        FilAdj = MultiplyBy(.FilVol, FilFactor).ToString(DatStr)

                        ' Net is fill minus cut, so a fill of 300 and a cut of 120 give 180.00,
                        ' and a negative net means more cut than fill.
                        NetStr = Subtract(.FilVol, .CutVol).ToString(DatStr)
                        NetAdj = Subtract(MultiplyBy(.FilVol, FilFactor), (.CutVol * CutFactor)).ToString(DatStr)

                        ResGrd.Rows.Add({"In Cut:", CutStr, CutAdj, .CutAra.ToString(DatStr)})
                        ResGrd.Rows.Add({"In Fill:", FilStr, FilAdj, .FilAra.ToString(DatStr)})
                        ' Undisturbed area has no volume change, so its volumes are fixed at zero.
                        ResGrd.Rows.Add({"Undisturbed:", "0.00", "0.00", .FltAra.ToString(DatStr)})
                        ' The total area is the sum of the cut, fill and undisturbed areas.
                        ResGrd.Rows.Add({"Total/Net:", NetStr, NetAdj, Add(.FilAra, .CutAra + .FltAra).ToString(DatStr)})

                        ' Removes the current cell so no row appears selected after filling.
                        ResGrd.CurrentCell = Nothing
                    End With
                End If


                BasTin = Nothing
                BasGrd = Nothing
                CmpTin = Nothing
                CmpGrd = Nothing

                Trans.Commit()
            End Using
        Else
            ' Shown when either layer list has nothing checked.
            MsgBox("No Layers Selected!", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        Copy(ResGrd)
    End Sub

    Private Sub DrwTbl_Click(sender As Object, e As EventArgs) Handles DrwTbl.Click
        SendToTable(ResGrd)
    End Sub

    Private Sub ExpExl_Click(sender As Object, e As EventArgs) Handles ExpExl.Click
        SendToExcel(ResGrd, False)
    End Sub

    Private Sub ExpWrd_Click(sender As Object, e As EventArgs) Handles ExpWrd.Click
        SendToWord(ResGrd, False)
    End Sub

    Private Sub FilSav_Click(sender As Object, e As EventArgs) Handles FilSav.Click
        SendToFile(ResGrd)
    End Sub

    Private Sub GrdPrt_Click(sender As Object, e As EventArgs) Handles GrdPrt.Click
        SendToBrowser(ResGrd)
    End Sub

    ''' <summary>
    ''' Joins the checked items with commas, putting a comma only once Working already holds text;
    ''' for example, "A" and "B" give "A,B".
    ''' </summary>
    Private Function ListBoxChecked(LstBox As Object) As String
        Dim Working As String = ""
        For Each CurLay As String In LstBox.CheckedItems
            Working &= IIf(IsValid(Working), ",", "")
            Working &= CurLay
        Next

        Return Working
    End Function

    ''' <summary>
    ''' Saves the same keys that MainForm_Load reads, so the next session starts with these values.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "AppBnd", AppBnd.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBrk", AppBrk.Checked)
        RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
        RegPutValue("MapWorks", ObjKey, "CutFac", CutFac.Text)
        RegPutValue("MapWorks", ObjKey, "FilFac", FilFac.Text)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'set theme
        If DarkTheme(ActEdt) Then SetDark(Me)

        'add mapworks to the title if not debugging
        If Not Debugger.IsAttached Then Text = "MapWorks " & Text

        'get last settings
        AppBnd.Checked = RegGetValue("MapWorks", ObjKey, "AppBnd", False)
        ' The defaults apply when no stored value exists: break lines off, ignore zero on, factors
        ' "1.00".
        AppBrk.Checked = RegGetValue("MapWorks", ObjKey, "AppBrk", False)
        IgnZer.Checked = RegGetValue("MapWorks", ObjKey, "IgnZer", True)
        CutFac.Text = RegGetValue("MapWorks", ObjKey, "CutFac", "1.00")
        FilFac.Text = RegGetValue("MapWorks", ObjKey, "FilFac", "1.00")

        'list drawing layers
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The same layer list fills both boxes, so any layer can be chosen on either side.
            Dim LayLst As List(Of String) = LayerList(ActDbs, False)
            BasLay.Items.AddRange(LayLst.ToArray)
            CmpLay.Items.AddRange(LayLst.ToArray)

            Trans.Commit()
        End Using

        'adjust components
        SizLbl.Enabled = False
        TarGrd.Enabled = False
        AppBnd.Enabled = False
        AppBnd.Checked = False

        AppBrk.Enabled = False
        AppBrk.Checked = False

        ResGrd.Columns.Remove("ColAre")
    End Sub

    Private Sub ObjPik_Click(sender As Object, e As EventArgs) Handles ObjPik.Click
        ' The form is hidden so the user can select in the drawing, and it is shown again whatever
        ' the outcome.
        FormHide(ActEdt, Me, False)

        'setup filter
        Dim PntLst As New List(Of TypedValue)
        ' A start value of "*" matches entities of any type.
        PntLst.Add(New TypedValue(DxfCode.Start, "*"))
        Dim PntFtr As New SelectionFilter(PntLst.ToArray)

        Dim PntRes As PromptSelectionResult = ActEdt.GetSelection(PntFtr)
        If PntRes.Status = PromptStatus.OK Then
            ' A successful pick replaces the earlier list; a cancelled pick keeps it.
            OidLst = New List(Of ObjectId)(PntRes.Value.GetObjectIds)
        End If

        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Collects the vertices of every entity on the given layers, keeping only entities in UseLst
    ''' when that list is not empty, then removes duplicates and, if asked, zero points.
    ''' </summary>
    Private Function SurPtsLayers(LayStr As String, IgnZer As Boolean, UseLst As List(Of ObjectId)) As List(Of Point3d)
        Dim Working As New List(Of Point3d)

        'setup filter
        Dim ObjLst As New List(Of TypedValue)
        ObjLst.Add(New TypedValue(DxfCode.Start, "*"))
        ObjLst.Add(New TypedValue(DxfCode.LayerName, LayStr))
        Dim ObjFtr As New SelectionFilter(ObjLst.ToArray)

        ' SelectAll filters the whole drawing without prompting the user.
        Dim ObjRes As PromptSelectionResult = ActEdt.SelectAll(ObjFtr)
        If ObjRes.Status = PromptStatus.OK Then
            Dim PntLst As New List(Of Point3d)

            If UseLst.Count > 0 Then
                For Each CurObj In ObjRes.Value.GetObjectIds
                    If UseLst.Contains(CurObj) Then
                        Dim CurEnt As Entity = CurObj.GetObject(OpenMode.ForRead)
                        PntLst.AddRange(Points(CurEnt, -1))
                    End If
                Next
            Else
                For Each CurObj In ObjRes.Value.GetObjectIds
                    Dim CurEnt As Entity = CurObj.GetObject(OpenMode.ForRead)
                    PntLst.AddRange(Points(CurEnt, -1))
                Next
            End If

            ' Zero points are removed before duplicates are purged.
            If IgnZer Then PurgeZero(PntLst)
            PurgeDups(PntLst, False)

            Working.AddRange(PntLst.ToArray)

        End If

        ' Returns an empty list when nothing on the layers could be selected.
        Return Working
    End Function
End Class
