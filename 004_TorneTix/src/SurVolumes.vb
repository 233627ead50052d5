' Compares two surfaces built from entities on chosen layers and reports their cut, fill,
' undisturbed and net volumes and areas. Each side's layers are read into a point list, which can
' be limited to objects the user picked and kept in OidLst. Each list is triangulated and applied
' to a grid, and both grids cover one shared extent. The base grid's volume against the comparison
' grid fills ResGrd, which the other buttons copy or export. Option and factor settings are read
' from the registry on load and written back on close, and the conditional imports choose the
' AutoCAD or BricsCAD API at compile time.
#If ACAD Then
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
#Else
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
#End If

Public Class SurVolumes

    '#Reg Fields --------------------------------------------------------
    Private OidLst As List(Of ObjectId) = New List(Of ObjectId)
    'THIS IS THE MAIN REGISTRY SETTINGS FOR THE FORM!
    Private ObjKey As String = "SurVolCal"

    '#Reg Events --------------------------------------------------------

    Private Sub CalVol_Click(sender As System.Object, e As System.EventArgs) Handles CalVol.Click

        ' Cleared first, so a run with no valid volume result leaves the grid empty instead of
        ' showing old figures.
        ResGrd.Rows.Clear()
        ' Each side needs at least one checked layer; otherwise only the message is shown.
        If BasLay.CheckedItems.Count > 0 And CmpLay.CheckedItems.Count > 0 Then
            ' The point gathering opens entities with GetObject, which needs this transaction to
            ' be active.
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                ' Checked names are joined with commas, for example "A,B", which the layer-name
                ' filter in SurPtsLayers matches as any of those layers.
                Dim BasStr As String = ListBoxChecked(BasLay)
                Dim CmpStr As String = ListBoxChecked(CmpLay)
                Dim BasLst As List(Of Point3d) = SurPtsLayers(BasStr, IgnZer.Checked, OidLst)
                Dim CmpLst As List(Of Point3d) = SurPtsLayers(CmpStr, IgnZer.Checked, OidLst)

                ' Union of both point sets, so the two grids are laid over the same area.
                Dim UseExt As New Extents3d
                UseExt.AddExtents(SupExtPoint3d.Extents(BasLst))
                UseExt.AddExtents(SupExtPoint3d.Extents(CmpLst))
                ' Cell size comes from TarGrd, which is disabled at load, so its design-time text
                ' is used.
                Dim BasSur As New GridSurface(DateTimeKey(Nothing), UseExt, ToDouble(TarGrd.Text))
                Dim BasTin As New TinSurface
                BasTin.SetPoints(BasLst)
                BasTin.Build(True)
                If AppBrk.Checked Then
                    BasTin.ApplyBreakLines(OidLst, BasStr)
                End If
                BasSur.ApplyTriangulation(BasTin)
                Dim CmpSur As New GridSurface(DateTimeKey(Nothing), UseExt, ToDouble(TarGrd.Text))
                Dim CmpTin As New TinSurface
                CmpTin.SetPoints(CmpLst)
                CmpTin.Build(True)
                If AppBrk.Checked Then
                    CmpTin.ApplyBreakLines(OidLst, CmpStr)
                End If
                CmpSur.ApplyTriangulation(CmpTin)

                ' The same boundary list goes to both grids, so both surfaces are clipped alike.
                If AppBnd.Checked Then
                    Dim BndLst As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Surfaces.GetTaggedData(OidLst, "DSMW_BOUNDTAG", "")
                    BasSur.ApplyBoundaries(BndLst)
                    CmpSur.ApplyBoundaries(BndLst)
                End If

                ' Nothing is written to the grid unless ValRes is set.
                Dim VolRes As Triangulation.VolResults = BasSur.Volume(CmpSur)
                If VolRes.ValRes Then
                    Dim VolFor As String = "#,##0.00"
                    Dim CutFcr As Double = ToDouble(CutFac.Text)
                    Dim FilFcr As Double = ToDouble(FilFac.Text)
                    Dim UnadjCut As String = VolRes.CutVol.ToString(VolFor)
                    Dim AdjCut As String = MultiplyBy(VolRes.CutVol, CutFcr).ToString(VolFor)
                    Dim UnadjFil As String = VolRes.FilVol.ToString(VolFor)
                    Dim AdjFil As String = MultiplyBy(VolRes.FilVol, FilFcr).ToString(VolFor)
                    Dim UnadjTot As String = Subtract(VolRes.FilVol, VolRes.CutVol).ToString(VolFor)
                    ' Net is fill times its factor minus cut times its factor. With cut 100, fill
                    ' 150, CutFac 1.10 and FilFac 0.90, this gives 135 − 110 = 25.00, against an
                    ' unadjusted net of 50.00.
                    Dim AdjTot As String = Subtract(MultiplyBy(VolRes.FilVol, FilFcr), VolRes.CutVol * CutFcr).ToString(VolFor)
                    Dim CutAra As String = VolRes.CutAra.ToString(VolFor)
                    Dim FilAra As String = VolRes.FilAra.ToString(VolFor)
                    Dim FltAra As String = VolRes.FltAra.ToString(VolFor)
                    ' Total area is cut, fill and flat area added together.
                    Dim TotAra As String = SupGenDouble.Add(VolRes.FilAra, VolRes.CutAra + VolRes.FltAra).ToString(VolFor)

                    ResGrd.Rows.Add("In Cut:", UnadjCut, AdjCut, CutAra)
                    ResGrd.Rows.Add("In Fill:", UnadjFil, AdjFil, FilAra)
                    ' Undisturbed ground holds no volume, so only its area is real.
                    ResGrd.Rows.Add("Undisturbed:", "0.00", "0.00", FltAra)
                    ResGrd.Rows.Add("Total/Net:", UnadjTot, AdjTot, TotAra)
                    ' Clears the grid's selected cell.
                    ResGrd.CurrentCell = Nothing
                End If

                'Gizmo CleanUp
                BasTin = Nothing
                BasSur = Nothing
                CmpTin = Nothing
                CmpSur = Nothing
                Trans.Commit()
            End Using
        Else
            MsgBox("No Layers Selected!", MsgBoxStyle.Exclamation, Text)
        End If

    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click

        Close()

    End Sub

    Private Sub ClpCpy_Click(sender As System.Object, e As System.EventArgs) Handles ClpCpy.Click

        SupExtDataGrid.Copy(ResGrd)

    End Sub

    Private Sub DrwTbl_Click(sender As System.Object, e As System.EventArgs) Handles DrwTbl.Click

        SupExtDataGrid.SendToTable(ResGrd)

    End Sub

    Private Sub ExpExl_Click(sender As System.Object, e As System.EventArgs) Handles ExpExl.Click

        SupExtDataGrid.SendToExcel(ResGrd, False)

    End Sub

    Private Sub ExpWrd_Click(sender As System.Object, e As System.EventArgs) Handles ExpWrd.Click

        SupExtDataGrid.SendToWord(ResGrd, False)

    End Sub

    Private Sub FilSav_Click(sender As System.Object, e As System.EventArgs) Handles FilSav.Click

        SupExtDataGrid.SendToFile(ResGrd)

    End Sub

    Private Sub GrdPrt_Click(sender As System.Object, e As System.EventArgs) Handles GrdPrt.Click

        SupExtDataGrid.SendToBrowser(ResGrd)

    End Sub

    ''' <summary>
    ''' Takes the control late-bound and returns the checked item names as one comma-separated
    ''' string, or an empty string when none are checked.
    ''' </summary>
    Private Function ListBoxChecked(ByVal LstBox As Object) As String
        Dim Results As String = ""

        For Each ItmStr As String In LstBox.CheckedItems
            Results &= IIf(IsValid(Results), ",", "")
            Results &= ItmStr
        Next

        Return Results

    End Function

    ''' <summary>
    ''' These values are read back in MainForm_Load.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        'Save Registry Settings
        RegPutValue("MapWorks", ObjKey, "AppBnd", AppBnd.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBrk", AppBrk.Checked)
        RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
        RegPutValue("MapWorks", ObjKey, "CutFac", CutFac.Text)
        RegPutValue("MapWorks", ObjKey, "FilFac", FilFac.Text)

    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        'Dark Theme
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        'Make Sure Form Shows MapWorks
        If Diagnostics.Debugger.IsAttached = False Then
            Text = ("MapWorks " & Text)
        End If

        'Get Registry Settings
        AppBnd.Checked = RegGetValue("MapWorks", ObjKey, "AppBnd", False)
        AppBrk.Checked = RegGetValue("MapWorks", ObjKey, "AppBrk", False)
        IgnZer.Checked = RegGetValue("MapWorks", ObjKey, "IgnZer", True)
        CutFac.Text = RegGetValue("MapWorks", ObjKey, "CutFac", "1.00")
        FilFac.Text = RegGetValue("MapWorks", ObjKey, "FilFac", "1.00")

        'Get List Of Layers To Add To Form
        Using trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Both lists get the same layers, so any layer can be on either side.
            Dim Layers As List(Of String) = LayerList(ActDbs, False)
            BasLay.Items.AddRange(Layers.ToArray)
            CmpLay.Items.AddRange(Layers.ToArray)
            trans.Commit()
        End Using

        'Disabled Controls For Right Now!
        SizLbl.Enabled = False
        TarGrd.Enabled = False
        AppBnd.Enabled = False
        AppBnd.Checked = False
        AppBrk.Enabled = False
        AppBrk.Checked = False
        ' Hidden, not removed: CalVol still fills the area of each row.
        ResGrd.Columns("ColAre").Visible = False

    End Sub

    Private Sub ObjPik_Click(sender As System.Object, e As System.EventArgs) Handles ObjPik.Click

        ' The form is hidden so the user can pick in the drawing. The wildcard type filter accepts
        ' any entity.
        FormHide(ActEdt, Me, False)
        Dim filTypList As List(Of TypedValue) = New List(Of TypedValue)
        filTypList.Add(New TypedValue(DxfCode.Start, "*"))
        Dim PtTagFilter As New SelectionFilter(filTypList.ToArray)
        Dim selectResult As PromptSelectionResult = ActEdt.GetSelection(PtTagFilter)
        If selectResult.Status = PromptStatus.OK Then
            ' OidLst is replaced only on OK, so a cancelled pick keeps the earlier selection.
            OidLst = New List(Of ObjectId)(selectResult.Value.GetObjectIds)
        End If
        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub

    '#Reg Functions -----------------------------------------------------

    Private Function SurPtsLayers(ByVal LayStr As String, ByVal IgnZer As Boolean, ByVal UseLst As List(Of ObjectId)) As List(Of Point3d)
        Dim Results As List(Of Point3d) = New List(Of Point3d)

        Dim filPtsList As List(Of TypedValue) = New List(Of TypedValue)
        filPtsList.Add(New TypedValue(DxfCode.Start, "*"))
        filPtsList.Add(New TypedValue(DxfCode.LayerName, LayStr))
        Dim PtsFilter As New SelectionFilter(filPtsList.ToArray)
        Dim selectResult As PromptSelectionResult = ActEdt.SelectAll(PtsFilter)
        If selectResult.Status = PromptStatus.OK Then
            Dim PriLst As List(Of Point3d) = New List(Of Point3d)
            If UseLst.Count > 0 Then
                For Each oid As ObjectId In selectResult.Value.GetObjectIds
                    ' Contains searches the list linearly, once for each selected id.
                    If UseLst.Contains(oid) Then
                        Dim EntAct As Entity = oid.GetObject(OpenMode.ForRead)
                        PriLst.AddRange(SupExtEntity.Points(EntAct, -1.0))
                    End If
                Next
            Else
                For Each oid As ObjectId In selectResult.Value.GetObjectIds
                    Dim EntAct As Entity = oid.GetObject(OpenMode.ForRead)
                    PriLst.AddRange(SupExtEntity.Points(EntAct, -1.0))
                Next
            End If
            ' Zero points are purged before duplicates are removed.
            If IgnZer Then PurgeZero(PriLst)
            PurgeDups(PriLst, False)
            Results.AddRange(PriLst.ToArray)
        End If

        Return Results

    End Function

End Class
