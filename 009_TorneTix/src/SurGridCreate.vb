' Builds elevation grids from drawing geometry or a TIN file, either as one grid from a selection
' or as one grid for each checked layer. SrcSel_Click fills PntLst and OidLst and sets MinPnt and
' MaxPnt. CelSiz_Validated uses those extents to estimate the grid size, and Accept_Click uses
' them as the single grid's extents. Accept_Click fills each grid by triangulation or inverse
' distance, can clip it with boundaries read from tagged objects, and saves it to a file or into
' the drawing. Form settings are restored through RegGetValue on load and written back through
' RegPutValue on closing.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports System.Runtime.InteropServices

Imports BrxApp = Bricscad.ApplicationServices.Application
Public Class SurGridCreate
#Region "Class Attributes"
    ''' <summary>
    ''' Output option passed to SaveFile for a single external grid. It is set from the chosen save
    ''' filter in ExtSel_Click and stays 0 until a file has been picked there.
    ''' </summary>
    Private GrdOpt As Integer
    Private TinHed As OldHeader
    Private TinEdg() As TinEdge
    Private TinLnk() As TinTriangle
    Private TinPts() As Point3d
    Private GrdHed As GridSupport.GridHeader
    Private GrdDat As Double(,)
    ''' <summary>
    ''' Objects behind the current points, used as the source for break lines and boundary tags.
    ''' SrcSel_Click replaces it on each selection, and the multiple-layer path clears it for each
    ''' layer.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Points feeding triangulation or inverse distance. In single mode they have been deduplicated
    ''' and, if IgnZer is checked, passed through PurgeZero. Layer points are used as extracted.
    ''' </summary>
    Private PntLst As New List(Of Point3d)
    ''' <summary>
    ''' Extents of the last object selection, set only in SrcSel_Click. They size the single grid
    ''' and the cell estimate.
    ''' </summary>
    Private MinPnt As Point3d, MaxPnt As Point3d
#End Region
#Region "Convenience Variables"
    ''' <summary>
    ''' Registry subkey for the saved settings and also the help topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurGrdMak"
#End Region
#Region "Form Controls"
#Region "Buttons"
    ''' <summary>
    ''' Runs the single or multiple path depending on whether the selected tab is named "SngPag".
    ''' Each path works inside one transaction. ErrGrd collects every failed save or skipped layer,
    ''' so the form stays open if any grid failed.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        Dim NewSur As GridSurface
        Dim TinSur As TinSurface
        Dim Bnds As List(Of KeyValuePair(Of Integer, List(Of Point3d)))
        Dim SavOk As Boolean
        Dim ErrGrd As Boolean = False
        Dim InvMin As Double, InvRad As Double
        '
        '   Process Selected Tab
        '
        If Me.TabCon.SelectedTab.Name = "SngPag" Then
            '
            '   Process Single
            '
            Using AcTrx As Transaction = ActDbs.TransactionManager.StartTransaction()
                '
                '   Create Grid
                '
                NewSur = New GridSurface(DateTimeKey(Nothing), New Extents3d(MinPnt, MaxPnt), ToDouble(Me.CelSiz.Text))
                '
                '   Apply Source
                '
                If Me.SngObj.Checked Then
                    '
                    '   Source is Objects
                    '
                    If Me.MthTri.Checked Then
                        '
                        '   Triangulation Method
                        '
                        TinSur = New TinSurface()
                        ' Uses the points gathered by SrcSel_Click. The grid extents above come
                        ' from the same selection.
                        TinSur.SetPoints(Me.PntLst)
                        TinSur.Build(True)
                        ' Break lines come from the same selected objects that supplied the
                        ' points.
                        If Me.AppBrk.Checked Then TinSur.ApplyBreakLines(Me.OidLst, "")
                        NewSur.ApplyTriangulation(TinSur)
                        NewSur.IsValid = True
                    ElseIf Me.MthInv.Checked Then
                        '
                        '   Inverse Distance
                        '
                        InvMin = ToDouble(Me.InvVal.Text)
                        ' An empty radius box leaves the radius at Double.MaxValue, which imposes
                        ' no distance limit on the points considered.
                        InvRad = Double.MaxValue
                        If Me.InvRad.Text.Length > 0 Then InvRad = ToDouble(Me.InvRad.Text)
                        NewSur.ApplyInvDist(Me.PntLst, InvRad, InvMin)
                    End If
                    '
                    '   Apply Boundaries
                    '
                    If Me.AppBnd.Checked Then
                        ' Boundaries are applied only when the drawing has the DSMW_BOUNDTAG
                        ' application id registered; otherwise this step is skipped without a
                        ' message.
                        If HasAppId(ActDbs, "DSMW_BOUNDTAG") Then
                            EchoString(ActEdt, "DS> Applying Boundaries ... ", False)
                            ' Lets the echoed progress text appear before the boundary work
                            ' starts.
                            SupGenSystem.DoEvents()
                            ' Each pair holds a boundary type key and that boundary's point list.
                            Bnds = GetTaggedData(Me.OidLst, "DSMW_BOUNDTAG", "")
                            For Each KvpBnd As KeyValuePair(Of Integer, List(Of Point3d)) In Bnds
                                Dim BndTyp As Integer = KvpBnd.Key
                                Dim BndPts As List(Of Point3d) = KvpBnd.Value
                                ' A boundary with fewer than two points gives an empty loop range,
                                ' so it is never applied.
                                For I As Integer = 0 To BndPts.Count - 2
                                    Call NewSur.ApplyBoundary(BndPts, BndTyp)
                                Next
                            Next
                            EchoString(ActEdt, "DS> Applying Boundaries, Done.", True)
                            SupGenSystem.DoEvents()
                        End If
                    End If
                ElseIf Me.SngTin.Checked Then
                    '
                    '   Source is Triangulation File
                    '
                    TinSur = New TinSurface()
                    ' The file path comes from SrcInf, which SrcSel_Click filled from the open
                    ' dialog.
                    TinSur.LoadFile(Me.SrcInf.Text)
                    ' The grid is recreated with the TIN's own extents, replacing the one sized
                    ' from MinPnt and MaxPnt.
                    NewSur = New GridSurface(DateTimeKey(Nothing), TinSur.Extents, ToDouble(Me.CelSiz.Text))
                    NewSur.ApplyTriangulation(TinSur)
                End If
                '
                '   Save Grid
                '
                NewSur.Description = Me.GrdDes.Text
                ' Cleared first, so a save branch that fails leaves false in place.
                SavOk = False
                ' SngExt writes to the external file with the option from ExtSel_Click. Otherwise
                ' the grid is stored in the drawing under the SngNam name.
                If Me.SngExt.Checked Then
                    '
                    '   Store in External File
                    '
                    SavOk = NewSur.SaveFile(Me.ExtFil.Text, Me.GrdOpt)
                Else
                    '
                    '   Store in Drawing
                    '
                    SavOk = NewSur.SaveGrid(Me.SngNam.Text)
                End If
                ' A failed save only sets the error flag; the transaction is still committed.
                If SavOk = False Then ErrGrd = True
                NewSur = Nothing
                AcTrx.Commit()
            End Using
        Else
            '
            '   Process Multiple
            '
            Using AcTrx As Transaction = ActDbs.TransactionManager.StartTransaction()
                '
                '   Get Layers Selected
                '
                For Each LayNam As String In Me.LayLst.CheckedItems
                    '
                    '   Process Layer
                    '
                    EchoString(ActEdt, "DS> Processing [" & LayNam & "] ... ", True)
                    ' Resets the shared lists so each layer's grid uses only that layer's
                    ' entities. This also discards any earlier single-mode selection.
                    Me.OidLst.Clear()
                    Me.PntLst.Clear()
                    '
                    '   Get Entities on Layer
                    '
                    Dim TypVal As New List(Of TypedValue)
                    ' Filters on layer name only, so SelectAll picks up every entity type on the
                    ' layer.
                    TypVal.Add(New TypedValue(DxfCode.LayerName, LayNam))
                    Dim SelFil As New Bricscad.EditorInput.SelectionFilter(TypVal.ToArray())
                    Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(SelFil)
                    ' Value is Nothing when the layer has no matching entities, which leaves the
                    ' point list empty.
                    If Not SelRes.Value Is Nothing Then
                        For Each LayOid As ObjectId In SelRes.Value.GetObjectIds
                            Dim LayEnt As Entity = LayOid.GetObject(OpenMode.ForRead)
                            ' Unlike SrcSel_Click, these points are not deduplicated or
                            ' zero-purged.
                            Dim EntPts As List(Of Point3d) = SupExtEntity.Points(LayEnt, -1.0)
                            Me.PntLst.AddRange(EntPts.ToArray)
                            '
                            '   Store Object for Boundaries
                            '
                            Me.OidLst.Add(LayOid)
                        Next
                    End If
                    '
                    '   We have Points
                    '
                    If PntLst.Count > 2 Then
                        '
                        '   Create Grid
                        '
                        Dim LayExt As Extents3d = SupExtPoint3d.Extents(PntLst)
                        ' Sized from this layer's own points, not from MinPnt and MaxPnt.
                        Dim NewGrd As New GridSurface(DateTimeKey(Nothing), LayExt, ToDouble(Me.CelSiz.Text))
                        '
                        '   Apply Source
                        '
                        If Me.MthTri.Checked Then
                            '
                            '   Triangulation Method
                            '
                            Dim NewTin As New TinSurface()
                            NewTin.SetPoints(Me.PntLst)
                            NewTin.Build(True)
                            If Me.AppBrk.Checked Then NewTin.ApplyBreakLines(Me.OidLst, "")
                            NewGrd.ApplyTriangulation(NewTin)
                        Else
                            '
                            '   Inverse Distance
                            '
                            InvMin = Me.InvVal.Text
                            ' As in single mode, an empty radius means no distance limit.
                            InvRad = Double.MaxValue
                            If Me.InvRad.Text.Length > 0 Then InvRad = ToDouble(Me.InvRad.Text)
                            ' Passes a new list built from PntLst rather than PntLst itself.
                            NewGrd.ApplyInvDist(New List(Of Point3d)(Me.PntLst), InvRad, InvMin)
                        End If
                        '
                        '   Apply Boundaries
                        '
                        If Me.AppBnd.Checked Then
                            EchoString(ActEdt, "DS> Applying Boundaries ... ", False)
                            SupGenSystem.DoEvents()
                            ' Boundary tags are read only from the objects on the current layer.
                            Bnds = GetTaggedData(Me.OidLst, "DSMW_BOUNDTAG", "")
                            For Each KvpBnd As KeyValuePair(Of Integer, List(Of Point3d)) In Bnds
                                Dim BndTyp As Integer = KvpBnd.Key
                                Dim BndPts As List(Of Point3d) = KvpBnd.Value
                                For I As Integer = 0 To BndPts.Count - 2
                                    Call NewGrd.ApplyBoundary(BndPts, BndTyp)
                                Next
                            Next
                            EchoString(ActEdt, "DS> Applying Boundaries, Done.", True)
                            SupGenSystem.DoEvents()
                        End If
                        '
                        '   Create File Name
                        '
                        NewGrd.Description = "[" & LayNam & "] " & Me.GrdDes.Text
                        '
                        '   Save Grid
                        '
                        SavOk = False
                        ' External grids go into MulFol as the layer name plus ".msg", saved with
                        ' option 0. Drawing grids take the MulNam text with the "[LayNam]" token
                        ' replaced; for example, "Grid_[LayNam]" on layer Ground becomes
                        ' "Grid_Ground".
                        If Me.MulExt.Checked Then
                            '
                            '   Save to External Folder
                            '
                            SavOk = NewGrd.SaveFile(Me.MulFol.Text & "\" & LayNam & ".msg", 0)
                        Else
                            '
                            '   Store in Drawing
                            '
                            SavOk = NewGrd.SaveGrid(Me.MulNam.Text.Replace("[LayNam]", LayNam))
                        End If
                        If SavOk = False Then ErrGrd = True
                        NewGrd = Nothing
                    Else
                        ' A layer with two or fewer points produces no grid and counts as an
                        ' error.
                        ErrGrd = True
                    End If

                Next
                AcTrx.Commit()
            End Using
        End If
        ' On success the form closes and USERS4 is set to "Surfaces". On any failure the form
        ' stays open so the inputs can be corrected.
        If ErrGrd = True Then
            MsgBox("Error processing one or more grids.", vbOKOnly + vbExclamation, Me.Text)
        Else
            Me.Close()
            BrxApp.SetSystemVariable("USERS4", "Surfaces")
        End If

    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
#End Region
#Region "CheckBoxes"
#End Region
#Region "Combo Boxes"
#End Region
#Region "Forms"
    ''' <summary>
    ''' Estimates cell count and memory at 8 bytes per cell. For example, extents of 100 by 50 with
    ''' cell size 10 give 5 rows by 10 columns, which is 50 cells and 400 bytes, shown as "0KB".
    ''' Nothing changes until a selection has set valid extents or while the cell size is zero or
    ''' negative.
    ''' </summary>
    Private Sub CelSiz_Validated(sender As Object, e As EventArgs) Handles CelSiz.Validated
        If IsValid(Me.MinPnt) AndAlso IsValid(Me.MaxPnt) Then
            Dim CelWid As Double = ToDouble(Me.CelSiz.Text)
            If CelWid > 0.0 Then
                ' The product is taken as Long below so that large row and column counts do not
                ' overflow Integer.
                Dim LenVal As Integer = (Me.MaxPnt.Y - Me.MinPnt.Y) / CelWid
                Dim WidVal As Integer = (Me.MaxPnt.X - Me.MinPnt.X) / CelWid
                Me.CelDat.Text = Format(CLng(LenVal) * WidVal, "") & " Cells," & Format((CLng(LenVal) * WidVal * 8) / 1024, "0") & "KB"
            End If
        End If
    End Sub
    Private Sub FolSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click
        Using FolDlg As New FolderBrowserDialog()
            FolDlg.Description = "Select Folder"
            FolDlg.ShowNewFolderButton = False
            ' Opens at the current folder when one is already set.
            If Me.MulFol.Text.Length > 0 Then FolDlg.SelectedPath = Me.MulFol.Text
            If FolDlg.ShowDialog = Windows.Forms.DialogResult.OK Then Me.MulFol.Text = FolDlg.SelectedPath
        End Using
    End Sub
    ''' <summary>
    ''' Checks every layer in the list.
    ''' </summary>
    Private Sub LayAll_Click(sender As Object, e As EventArgs) Handles LayAll.Click
        For I As Integer = 0 To Me.LayLst.Items.Count - 1
            Me.LayLst.SetItemChecked(I, True)
        Next
    End Sub

    ''' <summary>
    ''' Unchecks every layer in the list.
    ''' </summary>
    Private Sub LayNon_Click(sender As Object, e As EventArgs) Handles LayNon.Click
        For I As Integer = 0 To Me.LayLst.Items.Count - 1
            Me.LayLst.SetItemChecked(I, False)
        Next
    End Sub

    ''' <summary>
    ''' Writes back the settings that MainForm_Load restores, under the same key names.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) _
    Handles MyBase.FormClosing
        '
        '   Remembers Configuration
        '
        RegPutValue("MapWorks", Me.ObjKey, "TabCon", Me.TabCon.SelectedTab.Name)
        RegPutValue("MapWorks", Me.ObjKey, "IgnZer", Me.IgnZer.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "MthTri", Me.MthTri.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "MthInv", Me.MthInv.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "InvVal", Me.InvVal.Text)
        RegPutValue("MapWorks", Me.ObjKey, "InvRad", Me.InvRad.Text)
        RegPutValue("MapWorks", Me.ObjKey, "CelSiz", Me.CelSiz.Text)
        RegPutValue("MapWorks", Me.ObjKey, "AppBnd", Me.AppBnd.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "AppBrk", Me.AppBrk.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "SngDwg", Me.SngDwg.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "SngExt", Me.SngExt.Checked)

    End Sub

    ''' <summary>
    ''' Applies the theme, restores saved settings, fills the layer list and sets the starting
    ''' folder before handing focus to Cancel.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '
        '   Check Theme
        '
        If DarkTheme(ActEdt) Then Call TorneTix.SetDark(Me)
        '
        '   Modify Form Properties
        '
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        ' Selects the tab by its saved name, with "SngPag" as the default.
        Me.TabCon.SelectedTab = Me.TabCon.TabPages(RegGetValue("MapWorks", Me.ObjKey, "TabCon", "SngPag"))
        Me.IgnZer.Checked = RegGetValue("MapWorks", Me.ObjKey, "IgnZer", True)
        Me.CelSiz.Text = RegGetValue("MapWorks", Me.ObjKey, "CelSiz", "10.0")
        Me.MthTri.Checked = RegGetValue("MapWorks", Me.ObjKey, "MthTri", True)
        Me.MthInv.Checked = RegGetValue("MapWorks", Me.ObjKey, "MthInv", False)
        Me.InvVal.Text = RegGetValue("MapWorks", Me.ObjKey, "InvVal", "5")
        Me.InvRad.Text = RegGetValue("MapWorks", Me.ObjKey, "InvRad", "")
        Me.AppBnd.Checked = RegGetValue("MapWorks", Me.ObjKey, "AppBnd", True)
        Me.AppBrk.Checked = RegGetValue("MapWorks", Me.ObjKey, "AppBrk", True)
        '
        '   Fill Layer List
        '
        Me.SngDwg.Checked = RegGetValue("MapWorks", Me.ObjKey, "SngDwg", True)
        Me.SngExt.Checked = RegGetValue("MapWorks", Me.ObjKey, "SngExt", False)

        ' Layer names are read inside a transaction.
        Using AcTrx As Transaction = ActDbs.TransactionManager.StartTransaction()
            ModelSpace(ActDbs, OpenMode.ForWrite)
            Me.LayLst.Items.AddRange(LayerList(ActDbs, False).ToArray)
            ' The handlers are called directly because restoring a checkbox that keeps its
            ' designer value raises no CheckedChanged event, which would leave dependent controls
            ' out of step.
            ModInv_CheckedChanged(Nothing, Nothing)
            StoExt_CheckedChanged(Nothing, Nothing)
            ' Layer "0" is left out of the choices.
            Me.LayLst.Items.Remove("0")
            '
            '   Update Path
            '
            Me.MulFol.Text = DwgPath(ActEdt)
            AcTrx.Commit()
        End Using
        Me.Cancel.Focus()
    End Sub
    ''' <summary>
    ''' The inverse distance inputs are enabled only while that method is chosen.
    ''' </summary>
    Private Sub ModInv_CheckedChanged(sender As Object, e As EventArgs) _
    Handles MthInv.CheckedChanged
        Me.PowLbl.Enabled = Me.MthInv.Checked
        Me.InvVal.Enabled = Me.MthInv.Checked
        Me.RadLbl.Enabled = Me.MthInv.Checked
        Me.InvRad.Enabled = Me.MthInv.Checked
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        Call ActEdt.ShowHelp(Me.ObjKey)
    End Sub
    ''' <summary>
    ''' "&lt;" shows that the button picks objects from the drawing.
    ''' </summary>
    Private Sub SrcDwg_CheckedChanged(sender As Object, e As EventArgs) _
    Handles SngObj.CheckedChanged
        Me.SrcSel.Text = "<"
    End Sub
    ''' <summary>
    ''' "..." shows that the button browses for a TIN file.
    ''' </summary>
    Private Sub SrcTin_CheckedChanged(sender As Object, e As EventArgs) _
    Handles SngTin.CheckedChanged
        Me.SrcSel.Text = "..."
    End Sub
    ''' <summary>
    ''' In object mode, hides the form and gathers points and extents from the picked entities. In
    ''' file mode, it stores the chosen TIN path. Either way, it refreshes the cell estimate
    ''' afterwards.
    ''' </summary>
    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
        If Me.SngObj.Checked Then
            '
            '   Get Objects from Drawing
            '
            ActEdt.FormHide(Me, False)
            Dim TypVal As New List(Of TypedValue)
            ' The "*" start filter accepts entities of any type.
            TypVal.Add(New TypedValue(DxfCode.Start, "*"))
            EchoString(ActEdt, "DS> Select Surface Objects ...", True)
            Dim SelFil As New Bricscad.EditorInput.SelectionFilter(TypVal.ToArray())
            Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFil)
            If SelRes.Status = PromptStatus.OK Then
                Dim TinPnt As New List(Of Point3d)
                Dim GetExt As Extents3d
                ' The object list is replaced only when the selection succeeds, so a cancelled
                ' pick keeps the previous data.
                Me.OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
                Using AcTrx As Transaction = ActDbs.TransactionManager.StartTransaction()
                    For Each Sel As ObjectId In SelRes.Value.GetObjectIds()
                        Dim Ent As Entity = Sel.GetObject(OpenMode.ForRead)
                        TinPnt.AddRange(SupExtEntity.Points(Ent, -1.0))
                    Next
                    AcTrx.Commit()
                End Using
                ' Duplicates are removed first; PurgeZero then runs only when IgnZer is checked.
                PurgeDups(TinPnt, False)
                If Me.IgnZer.Checked = True Then PurgeZero(TinPnt)
                Me.PntLst.Clear()
                Me.PntLst.AddRange(TinPnt.ToArray)
                ' These extents size the single grid and the cell estimate.
                GetExt = SupExtPoint3d.Extents(TinPnt)
                Me.MinPnt = GetExt.MinPoint
                Me.MaxPnt = GetExt.MaxPoint
                Me.SrcInf.Text = "(" & Me.PntLst.Count & ") Points Extracted"
            End If
            ' The form is shown again whether or not the selection succeeded.
            ActEdt.FormShow(Me, False)
        ElseIf Me.SngTin.Checked Then
            '
            '   Choose File
            '
            Dim TinDlg As New OpenFileDialog
            ' The file is only chosen here; it is loaded later, when Accept_Click runs.
            TinDlg.Filter = ExtFilters(TinImportFilters)
            TinDlg.Title = "Select Source TIN"
            If TinDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then Me.SrcInf.Text = TinDlg.FileName
        End If
        ' Recomputes the estimate, which uses the updated MinPnt and MaxPnt after an object
        ' selection.
        CelSiz_Validated(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' The name box is enabled for drawing storage, and the file box and its browse button for
    ''' external storage.
    ''' </summary>
    Private Sub StoExt_CheckedChanged(sender As Object, e As EventArgs) _
    Handles SngExt.CheckedChanged, SngDwg.CheckedChanged
        '
        '   Enable/Disable Controls
        '
        Me.SngNam.Enabled = Me.SngDwg.Checked
        Me.ExtFil.Enabled = Me.SngExt.Checked
        Me.ExtSel.Enabled = Me.SngExt.Checked
    End Sub
    Private Sub ExtSel_Click(sender As Object, e As EventArgs) Handles ExtSel.Click
        Dim ExtDlg As New SaveFileDialog
        ExtDlg.Filter = ExtFilters(GrdExportFilters)
        ExtDlg.Title = "Specify Target File"
        ' With no overwrite prompt, an existing file can be picked without confirmation.
        ExtDlg.OverwritePrompt = False
        ExtDlg.DefaultExt = "msg"
        If ExtDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            '
            '   Fill Select and Option
            '
            Me.ExtFil.Text = ExtDlg.FileName
            ' The option depends on the filter chosen, so picking a different format changes how
            ' SaveFile writes the grid.
            Me.GrdOpt = GrdOutputOption(FilterString(ExtDlg))
        End If
    End Sub

    ''' <summary>
    ''' Hides the form so a distance can be picked in the drawing. Zero and negative values are
    ''' rejected by the prompt options.
    ''' </summary>
    Private Sub TarPik_Click(sender As Object, e As EventArgs) Handles TarPik.Click
        '
        '   Get New Distance
        '
        ActEdt.FormHide(Me, False)
        Dim Dist As New PromptDistanceOptions(vbCrLf & "DS> Cell Distance:")
        Dist.AllowZero = False
        Dist.AllowNegative = False
        Dim CelLen As PromptDoubleResult = ActEdt.GetDistance(Dist)
        ' The distance is stored as picked; for example, 12.6 is stored as "12.6".
        If CelLen.Status = PromptStatus.OK Then Me.CelSiz.Text = CelLen.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The form is shown again even if the prompt was cancelled.
        ActEdt.FormShow(Me, False)
    End Sub

#End Region
#End Region

End Class
