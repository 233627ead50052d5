' Collects the settings for a mass-point run: a list of source files (point clouds, grids or
' TINs), an optional closed boundary picked in the drawing, elevation, distance, interval and
' factor filters, a 256-row LAS classification grid, and the output choices (surface, points on a
' layer, export file). Every control value is read from the registry under "MapWorks" and ObjKey
' in Load and written back in FormClosing, and the classification rows go through ClassGridInit
' and ClassGridSave. Load must finish before the Checked handlers reflect the stored state, which
' is why it calls them itself. PrcTog validates the inputs and, on success, resets the progress
' bars, sets PrcAct and calls DoProcess.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

Public Class SurMassPoints

#Region "Form Members"

    ''' <summary>
    ''' Set only by ExtSel_Click, and only when grid export is chosen; any other grid filter leaves
    ''' it at 0.
    ''' </summary>
    Private FilOpt As Int16 = 0             'Output Format (1-Carlson SLX, 2-Sufer Ascii, 3-Surfer Binary)
    ''' <summary>
    ''' Last percentage written by UpdatePerc, so repeated equal values skip the progress bar
    ''' update.
    ''' </summary>
    Private LstPer As Int16 = 0             'Last Update Percent
    Private DwgCod As String = ""           'Drawing Coordinate System
    ''' <summary>
    ''' Stays True until the end of MainForm_Load.
    ''' </summary>
    Private IsInit As Boolean = True        'Initializing Form
    ''' <summary>
    ''' Toggled by PrcTog, which uses it to switch the button between Start and Stop.
    ''' </summary>
    Private PrcAct As Boolean = False       'Process Active

    Private LidCod As String = ""           'LiDAR DEM File
    Private LidExt As Extents3d = Nothing   'Total Extents of Loaded Elevations

    Private SubDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' BndExt and BndPts are replaced on each successful boundary pick; PrcTog rejects a run with
    ''' BndApp checked while BndPts is empty.
    ''' </summary>
    Private BndExt As New Extents3d                     'Boundary Extents
    Private BndPts As New List(Of Point3d)              'Boundary Points
    ''' <summary>
    ''' Used as the registry subkey for every stored setting and as the help topic key in
    ''' TbrHlp_Click.
    ''' </summary>
    Private ObjKey As String = "SurMasPts"

#End Region

#Region "TinSurface Members"

#End Region

#Region "Form Control"

    ''' <summary>
    ''' Enables the boundary controls only while the boundary option is checked; MainForm_Load also
    ''' calls this directly.
    ''' </summary>
    Private Sub BndApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BndApp.CheckedChanged
        BndLbl.Enabled = BndApp.Checked
        BndSel.Enabled = BndApp.Checked
        IntLb1.Enabled = BndApp.Checked
        BndSeg.Enabled = BndApp.Checked
    End Sub

    Private Sub BndSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BndSel.Click

        ' The form is hidden so the user can pick in the drawing, and it is shown again at the end
        ' whatever the outcome.
        FormHide(ActEdt(), Me, False)                               'Initialize Hidden
        EchoString(ActEdt(), "DS> Select a closed Circle, Mline, Polyline or Spline object ...", True)

        'Create Selection Options
        Dim OptEnt As New PromptEntityOptions(vbLf & "DS> Select Boundary: ")
        OptEnt.SetRejectMessage(vbLf & "DS> Selection Error !!!")
        ' Passing True to AddAllowedClass allows only those exact classes, not types derived from
        ' them.
        OptEnt.AddAllowedClass(GetType(Circle), True)
        OptEnt.AddAllowedClass(GetType(Mline), True)
        OptEnt.AddAllowedClass(GetType(Polyline), True)
        OptEnt.AddAllowedClass(GetType(Polyline2d), True)
        OptEnt.AddAllowedClass(GetType(Polyline3d), True)
        OptEnt.AddAllowedClass(GetType(Spline), True)
        Dim EntRes As PromptEntityResult = ActEdt().GetEntity(OptEnt)


        ' If the prompt is cancelled or fails, the previous boundary points and extents are kept
        ' unchanged.
        If EntRes.Status = PromptStatus.OK Then
            ' The entity is only read, so the transaction is disposed without Commit.
            Using TraLoc As Transaction = ActDbs().TransactionManager.StartTransaction

                Dim TinDat As Entity = EntRes.ObjectId.GetObject(OpenMode.ForRead)
                ' The boundary segment control's text is converted and passed to Points together
                ' with the entity; its stored default is -1.
                BndPts = Points(TinDat, ToDouble(BndSeg.Text))
                BndExt = TinDat.GeometricExtents

                ' An empty point list keeps the boundary unusable: PrcTog will refuse to start
                ' while the boundary option is checked.
                If BndPts.Count = 0 Then
                    MsgBox("Invalid Selection, Boundary Inactive", vbExclamation, Me.Text)
                End If

            End Using
        End If

        FormShow(ActEdt(), Me, False)

    End Sub

    ''' <summary>
    ''' Column 0 holds the use flag of each classification row.
    ''' </summary>
    Private Sub ClaAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClaAll.Click
        For RowCnt = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, RowCnt).Value = True
        Next
    End Sub

    ''' <summary>
    ''' A checkbox edit is otherwise committed only when the cell loses focus; committing on the
    ''' dirty-state change makes a click change the value at once.
    ''' </summary>
    Private Sub ClaGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClaGrd.CurrentCellDirtyStateChanged
        If ClaGrd.IsCurrentCellDirty Then
            If ClaGrd.Columns(ClaGrd.CurrentCell.ColumnIndex).CellType.Equals(GetType(DataGridViewCheckBoxCell)) Then
                ClaGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    Private Sub ClaInv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClaInv.Click
        For RowCnt = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, RowCnt).Value = Not ClaGrd.Item(0, RowCnt).Value
        Next
    End Sub

    Private Sub ClaNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClaNon.Click
        For RowCnt = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, RowCnt).Value = False
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds all 256 rows from the built-in defaults and ignores the registry, so only class 2
    ''' ends up checked; the registry changes only when ClassGridSave runs on close.
    ''' </summary>
    Private Sub ClaRes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClaRes.Click

        ClaGrd.Rows.Clear()

        For ClaInd As Integer = 0 To 255

            Dim ClaNam As String = ClassGridName(ClaInd)
            Dim ClaUse As Boolean = IIf(ClaInd = 2, True, False)
            Dim ClaLay As String = ClassGridLayer(ClaInd)
            Dim ClaCol As String = ClassGridColor(ClaInd).ToString
            ClaGrd.Rows.Add(ClaUse, ClaInd.ToString & " " & ClaNam, ClaLay, ClaCol)

        Next

        ' Clearing the current cell leaves no row highlighted after the rebuild.
        ClaGrd.CurrentCell = Nothing

    End Sub

    Private Sub DisApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisApp.CheckedChanged
        DisLb1.Enabled = DisApp.Checked
        DisTol.Enabled = DisApp.Checked
        DisLb2.Enabled = DisApp.Checked
        DisRel.Enabled = DisApp.Checked
    End Sub

    Private Sub ElvApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElvApp.CheckedChanged
        MinLbl.Enabled = ElvApp.Checked
        ElvMin.Enabled = ElvApp.Checked
        MaxLbl.Enabled = ElvApp.Checked
        ElvMax.Enabled = ElvApp.Checked
    End Sub

    Private Sub ExtSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtSel.Click
        ' The filter list depends on which export type is checked, so the output type should be
        ' chosen before the file.
        Using SrcFrm As New SaveFileDialog
            SrcFrm.Title = "Specify Output File"
            If ExtCld.Checked Then
                SrcFrm.Filter = ExtFilters(CloudSupport.CldExportFilters)
            ElseIf ExtGrd.Checked Then
                SrcFrm.Filter = ExtFilters(GridSupport.GrdExportFilters)
            ElseIf ExtTin.Checked Then
                SrcFrm.Filter = ExtFilters(TinSupport.TinExportFilters)
            End If
            If SrcFrm.ShowDialog = Windows.Forms.DialogResult.OK Then
                ExtFil.Text = SrcFrm.FileName
                If ExtGrd.Checked Then
                    ' FilterIndex is 1-based and the first entry is not part of GrdExportFilters,
                    ' so index 2 maps to element 0; for example FilterIndex 3 reads
                    ' GrdExportFilters(1). Index 1 sets FilOpt to 3.
                    If SrcFrm.FilterIndex > 1 Then
                        Dim CurFil As String = GridSupport.GrdExportFilters(SrcFrm.FilterIndex - 2)
                        ' The format is recognised from the start of the filter text, ignoring
                        ' case; any unmatched filter gives 0.
                        If CurFil.ToUpper.StartsWith("CARLSON") Then
                            FilOpt = 1
                        ElseIf CurFil.ToUpper.StartsWith("SURFER ASCII") Then
                            FilOpt = 2
                        ElseIf CurFil.ToUpper.StartsWith("SURFER BINARY") Then
                            FilOpt = 3
                        Else
                            FilOpt = 0
                        End If
                    Else
                        FilOpt = 3
                    End If
                End If
            End If
        End Using
    End Sub

    Private Sub FacApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FacApp.CheckedChanged
        AppLbl.Enabled = FacApp.Checked
        FacOpt.Enabled = FacApp.Checked
        ValLbl.Enabled = FacApp.Checked
        FacVal.Enabled = FacApp.Checked
    End Sub

    Private Sub IntApp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles IntApp.CheckedChanged
        IntLb2.Enabled = IntApp.Checked
        IntVal.Enabled = IntApp.Checked
        TolLbl.Enabled = IntApp.Checked
        IntTol.Enabled = IntApp.Checked
    End Sub

    ''' <summary>
    ''' Each value written here is read back under the same name in MainForm_Load, so a new
    ''' persisted control needs an entry in both places.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        'Register Form Window Settings
        RegPutValue("MapWorks", ObjKey, "BndApp", BndApp.Checked)
        RegPutValue("MapWorks", ObjKey, "BndSeg", BndSeg.Value)
        RegPutValue("MapWorks", ObjKey, "DisApp", DisApp.Checked)
        RegPutValue("MapWorks", ObjKey, "DisTol", DisTol.Value)
        RegPutValue("MapWorks", ObjKey, "DisRel", DisRel.Text)
        RegPutValue("MapWorks", ObjKey, "ElvApp", ElvApp.Checked)
        RegPutValue("MapWorks", ObjKey, "ElvMin", ElvMin.Value)
        RegPutValue("MapWorks", ObjKey, "ElvMax", ElvMax.Value)
        RegPutValue("MapWorks", ObjKey, "ExtCld", ExtCld.Checked)
        RegPutValue("MapWorks", ObjKey, "ExtGrd", ExtGrd.Checked)
        RegPutValue("MapWorks", ObjKey, "ExtSiz", ExtSiz.Text)
        RegPutValue("MapWorks", ObjKey, "ExtTin", ExtTin.Checked)
        RegPutValue("MapWorks", ObjKey, "IntApp", IntApp.Checked)
        RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Value)
        RegPutValue("MapWorks", ObjKey, "IntTol", IntTol.Value)
        RegPutValue("MapWorks", ObjKey, "FacApp", FacApp.Checked)
        RegPutValue("MapWorks", ObjKey, "FacOpt", FacOpt.Text)
        RegPutValue("MapWorks", ObjKey, "FacVal", FacVal.Value)
        RegPutValue("MapWorks", ObjKey, "OutFil", OutFil.Checked)
        RegPutValue("MapWorks", ObjKey, "OutPts", OutPts.Checked)
        RegPutValue("MapWorks", ObjKey, "OutSur", OutSur.Checked)
        RegPutValue("MapWorks", ObjKey, "PntLay", PntLay.Text)

        ' Must run while ClaGrd still holds its 256 rows, because ClassGridSave reads them by
        ' class number.
        ClassGridSave()

    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Works only because MainForm_Load sets KeyPreview, which routes keys to the form before
        ' the focused control.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set Form Theme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then
            SupExtControls.SetDark(Me)
        End If

        ' The "MapWorks" prefix is added to the title only when no debugger is attached.
        If Not System.Diagnostics.Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If

        'Set Values from Last Run
        BndApp.Checked = RegGetValue("MapWorks", ObjKey, "BndApp", False)
        ' Numeric values are converted with CDec because the registry returns Object and the
        ' numeric controls take Decimal.
        BndSeg.Value = CDec(RegGetValue("MapWorks", ObjKey, "BndSeg", -1.0))
        DisApp.Checked = RegGetValue("MapWorks", ObjKey, "DisApp", False)
        DisTol.Value = CDec(RegGetValue("MapWorks", ObjKey, "DisTol", 2.0))
        DisRel.Text = RegGetValue("MapWorks", ObjKey, "DisRel", "Last")
        ElvApp.Checked = RegGetValue("MapWorks", ObjKey, "ElvApp", False)
        ElvMin.Value = CDec(RegGetValue("MapWorks", ObjKey, "ElvMin", -32767.0))
        ElvMax.Value = CDec(RegGetValue("MapWorks", ObjKey, "ElvMax", 32767.0))
        ExtCld.Checked = RegGetValue("MapWorks", ObjKey, "ExtCld", True)
        ExtGrd.Checked = RegGetValue("MapWorks", ObjKey, "ExtGrd", False)
        ExtSiz.Text = RegGetValue("MapWorks", ObjKey, "ExtSiz", "10.0")
        ExtTin.Checked = RegGetValue("MapWorks", ObjKey, "ExtTin", False)
        IntApp.Checked = RegGetValue("MapWorks", ObjKey, "IntApp", False)
        IntVal.Value = CDec(RegGetValue("MapWorks", ObjKey, "IntVal", 0.25))
        IntTol.Value = CDec(RegGetValue("MapWorks", ObjKey, "IntTol", 0.015))
        FacApp.Checked = RegGetValue("MapWorks", ObjKey, "FacApp", False)
        FacOpt.Text = RegGetValue("MapWorks", ObjKey, "FacOpt", "None")
        FacVal.Value = CDec(RegGetValue("MapWorks", ObjKey, "FacVal", 1.0))
        OutPts.Checked = RegGetValue("MapWorks", ObjKey, "OutPts", False)
        OutFil.Checked = RegGetValue("MapWorks", ObjKey, "OutFil", False)
        OutSur.Checked = RegGetValue("MapWorks", ObjKey, "OutSur", True)
        PntLay.Text = RegGetValue("MapWorks", ObjKey, "PntLay", "POINTS")

        ' Setting Checked raises CheckedChanged only when the value actually changes, so these
        ' direct calls make the enabled state of the dependent controls match the loaded values in
        ' every case.
        BndApp_CheckedChanged(Nothing, Nothing)
        DisApp_CheckedChanged(Nothing, Nothing)
        ElvApp_CheckedChanged(Nothing, Nothing)
        FacApp_CheckedChanged(Nothing, Nothing)
        IntApp_CheckedChanged(Nothing, Nothing)

        'Set Drawing Coordinate System
        Using TraLoc As Transaction = ActDbs().TransactionManager.StartTransaction

            ' The drawing's coordinate system code is read inside a transaction on the active
            ' database, which is committed once the read is done.
            DwgCod = Project.DwgCodeGet()

            If IsValid(DwgCod) Then
                Dim PrjLid As Project.PrjDatRec = Project.SystemDetails(DwgCod)
                Me.Text = Me.Text & " - " & Project.DisplayDescription(PrjLid)
            Else
                ' Without a valid drawing system the per-file coordinate column is hidden and the
                ' button that assigns systems is disabled.
                PrcGrd.Columns("CrdSys").Visible = False
                TbrSys.Enabled = False
            End If

            TraLoc.Commit()
        End Using

        'Set Surface Name
        SurNam.Text = DateTimeKey(Nothing)

        ' Builds the classification rows from stored or default values; it runs after the other
        ' controls are restored.
        ClassGridInit()

        Me.KeyPreview = True
        IsInit = False

    End Sub

    ''' <summary>
    ''' One handler serves all three output checkboxes, so each change sets the enabled state of
    ''' every dependent control at once.
    ''' </summary>
    Private Sub OutMth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutSur.CheckedChanged, OutPts.CheckedChanged, OutFil.CheckedChanged
        ExtFil.Enabled = OutFil.Checked
        ExtSel.Enabled = OutFil.Checked
        ExtCld.Enabled = OutFil.Checked
        ExtGrd.Enabled = OutFil.Checked
        ExtSiz.Enabled = OutFil.Checked
        ExtTin.Enabled = OutFil.Checked
        PntLay.Enabled = OutPts.Checked
        SurNam.Enabled = OutSur.Checked
    End Sub

    Private Sub PrcTog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrcTog.Click

        ' When not running, inputs are checked in a fixed order and only the first failure is
        ' reported; for example, with no source files the message is "No Source Files Selected"
        ' even if the boundary is also missing.
        If Not PrcAct Then

            'Check for complete data set
            Dim SetSts As Boolean = True
            Dim SetAdd As String = ""
            If PrcGrd.Rows.Count = 0 Then
                SetAdd = "No Source Files Selected"
                SetSts = False
            End If
            If SetSts Then
                If BndApp.Checked And BndPts.Count = 0 Then
                    SetAdd = "No Boundary Points Assigned"
                    SetSts = False
                End If
            End If
            If SetSts Then
                ' Both the surface name and the file name are checked; the ElseIf only skips the
                ' file check when the surface name has already failed.
                If OutSur.Checked And Not IsValid(SurNam.Text) Then
                    SetAdd = "No Surface Name Designated"
                    SetSts = False
                ElseIf OutFil.Checked And Not IsValid(ExtFil.Text) Then
                    SetAdd = "No Output File Name Specified"
                    SetSts = False
                End If
            End If

            'Validate Form Status
            If SetSts Then

                ' All three progress bars are reset before DoProcess starts.
                SetValue(CurPro, 0)
                SetValue(OvrPro, 0)
                SetValue(OutPro, 0)

                PrcTog.Text = "Stop"
                PrcAct = True

                DoProcess()

            Else
                MsgBox(SetAdd, MsgBoxStyle.Exclamation, "Mass Points Processor")
            End If
        Else
            ' The Stop branch clears PrcAct and restores the caption; DoEvents then lets pending
            ' window messages run.
            PrcTog.Text = "Start"
            PrcAct = False
            DoEvents()
        End If

    End Sub

    Private Sub TbrOpn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrOpn.Click

        Using SrcFrm As New OpenFileDialog

            'Filter to Support Types !!!
            Dim ImpFils As New List(Of String)
            ' Import filters of all three kinds are merged and sorted into one dialog filter.
            ImpFils.AddRange(CloudSupport.CldImportFilters.ToArray)
            ImpFils.AddRange(GridSupport.GrdImportFilters.ToArray)
            ImpFils.AddRange(TinSupport.TinImportFilters.ToArray)

            ImpFils.Sort()
            SrcFrm.Filter = ExtFilters(ImpFils)

            SrcFrm.Title = "Select Data Files"
            SrcFrm.Multiselect = True

            If SrcFrm.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' New files are appended to the existing rows, and each row's coordinate system
                ' comes from Project.FindProjection.
                For Each Fname In SrcFrm.FileNames
                    Dim NewInd As Integer = PrcGrd.Rows.Add
                    PrcGrd.Item("FilNam", NewInd).Value = IO.Path.GetFileName(Fname)
                    PrcGrd.Item("PthNam", NewInd).Value = IO.Path.GetDirectoryName(Fname)
                    PrcGrd.Item("CrdSys", NewInd).Value = Project.FindProjection(Fname)
                    PrcGrd.Item("TotPts", NewInd).Value = ""
                Next
            End If

        End Using

        ' The scan covers every row, including files added earlier, and runs even when the dialog
        ' is cancelled; the classification frame is enabled only if at least one file has a cloud
        ' import extension.
        Dim ClaApp As Boolean = False			'Check if classification application is required !!!

        Dim PtKey As String
        For RowInd As Integer = 0 To PrcGrd.RowCount - 1
            PtKey = PrcGrd.Item("FilNam", RowInd).Value.ToString.ToUpper
            PtKey = IO.Path.GetExtension(PtKey)
            If ExtContains(CloudSupport.CldImportFilters(), PtKey) Then
                ClaApp = True
                Exit For
            End If
        Next

        ' Selecting all rows makes a following coordinate system assignment apply to every file
        ' unless the user narrows the selection.
        For RowInd As Integer = 0 To PrcGrd.RowCount - 1
            PrcGrd.Rows(RowInd).Selected = True
        Next
        ClaFrm.Enabled = ClaApp

    End Sub

    Private Sub TbrHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrHlp.Click
        ShowHelp(ActEdt(), ObjKey)
    End Sub

    Private Sub TbrNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrNew.Click
        PrcGrd.Rows.Clear()
    End Sub

    Private Sub TbrSys_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrSys.Click

        If PrcGrd.SelectedRows.Count > 0 Then
            Dim NewCod As String = Project.SelectSystem("")
            ' An empty code from SelectSystem leaves every row unchanged.
            If NewCod.Length > 0 Then
                For RowInd As Integer = 0 To PrcGrd.RowCount - 1
                    If PrcGrd.Rows(RowInd).Selected Then PrcGrd.Item("CrdSys", RowInd).Value = NewCod
                Next
            End If
        Else
            MsgBox("No Records Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

#End Region

#Region "ClassGrid Members"

    ''' <summary>
    ''' Row index equals class number (0 to 255); ClassGridSave depends on this. Registry names
    ''' carry the class as three digits, for example "Chk002" and "Lay002" for class 2.
    ''' </summary>
    Private Sub ClassGridInit()

        ClaGrd.SuspendLayout()

        For ClaInd As Integer = 0 To 255
            Dim ClaNam As String = ClassGridName(ClaInd)
            Dim ClaStr As String = ClaInd.ToString("000")
            ' With nothing stored, only class 2 starts checked, as in ClaRes_Click.
            Dim ClaUse As Boolean = CBool(RegGetValue("MapWorks", ObjKey, "Chk" & ClaStr, IIf(ClaInd = 2, True, False)))
            Dim ClaLay As String = RegGetValue("MapWorks", ObjKey, "Lay" & ClaStr, ClassGridLayer(ClaInd))
            Dim ClaCol As String = RegGetValue("MapWorks", ObjKey, "Col" & ClaStr, ClassGridColor(ClaInd).ToString)
            ClaGrd.Rows.Add(ClaUse, ClaInd.ToString & " " & ClaNam, ClaLay, ClaCol)
        Next

        ClaGrd.ResumeLayout()

        ' Clears the current cell so no row appears selected after loading.
        ClaGrd.CurrentCell = Nothing

    End Sub

    Private Sub ClassGridSave()

        ' Columns are read by position: 0 the use flag, 2 the layer, 3 the colour.
        For ClaInd = 0 To 255

            Dim ClaStr As String = ClaInd.ToString("000")

            Dim ClaUse As Boolean = CBool(ClaGrd.Item(0, ClaInd).Value)
            ' Classes 0 to 18 always store their check state; from 19 up a checked state, or any
            ' state of a class already stored, is written.
            If ClaInd < 19 Or ClaUse OrElse RegGetValue("MapWorks", ObjKey, "Chk" & ClaStr, False) Then
                RegPutValue("MapWorks", ObjKey, "Chk" & ClaStr, ClaUse)
            End If

            Dim ClaLay As String = CStr(ClaGrd.Item(2, ClaInd).Value)
            ' A layer is stored when it differs, ignoring case, from ClassGridLayer's default
            ' and is not DEFPOINTS, or when it differs from a value already stored, so default
            ' layers are rebuilt on each load.
            If (ClaLay.ToUpper <> "DEFPOINTS" AndAlso ClaLay.ToUpper <> ClassGridLayer(ClaInd).ToUpper) OrElse RegGetValue("MapWorks", ObjKey, "Lay" & ClaStr, ClaLay) <> ClaLay Then RegPutValue("MapWorks", ObjKey, "Lay" & ClaStr, ClaLay)

            Dim ClaCol As String = CStr(ClaGrd.Item(3, ClaInd).Value)
            ' A colour of 253, ClassGridColor's fallback, is stored only to replace a different
            ' stored colour. A class whose default is not 253 writes its colour on every close.
            If ClaCol <> "253" OrElse RegGetValue("MapWorks", ObjKey, "Col" & ClaStr, ClaCol) <> ClaCol Then RegPutValue("MapWorks", ObjKey, "Col" & ClaStr, ClaCol)

        Next

    End Sub

    ''' <summary>
    ''' Default colour index per class; classes not listed, such as 7, get 253.
    ''' </summary>
    Private Function ClassGridColor(ByVal ClaInd As Integer) As Integer

        Select Case ClaInd
            Case 2 : Return 44
            Case 3 : Return 62
            Case 4 : Return 72
            Case 5 : Return 82
            Case 6 : Return 8
            Case 9 : Return 140
            Case 12 : Return 12
            Case Else : Return 253
        End Select

    End Function

    ''' <summary>
    ''' Classes 1 to 18 have their own default layer name; class 0 and 19 to 255 fall back to
    ''' "DefPoints".
    ''' </summary>
    Private Function ClassGridLayer(ByVal ClaInd As Integer) As String
        Select Case ClaInd
            Case 1 : Return "LAS Unclassified"
            Case 2 : Return "LAS Ground"
            Case 3 : Return "LAS Low vegetation"
            Case 4 : Return "LAS Medium vegetation"
            Case 5 : Return "LAS High vegetation"
            Case 6 : Return "LAS Buildings"
            Case 7 : Return "LAS Low point"
            Case 8 : Return "LAS Model key point"
            Case 9 : Return "LAS Water"
            Case 10 : Return "LAS Rail"
            Case 11 : Return "LAS Road Surface"
            Case 12 : Return "LAS Reserved"
            Case 13 : Return "LAS Wire - Guard (Shield)"
            Case 14 : Return "LAS Wire - Conductor (Phase)"
            Case 15 : Return "LAS Transmission Tower"
            Case 16 : Return "LAS Wire-Structure Connector (Insulator)"
            Case 17 : Return "LAS Bridge Deck"
            Case 18 : Return "LAS High Noise"
            Case Else : Return "DefPoints"
        End Select
    End Function

    ''' <summary>
    ''' Display text for the standard LAS class codes 0 to 22; 23 to 255 read "Reserved", and so
    ''' does code 12.
    ''' </summary>
    Private Function ClassGridName(ByVal ClaInd As Integer) As String
        Select Case ClaInd
            Case 0 : Return "Created, never classified"
            Case 1 : Return "Unclassified"
            Case 2 : Return "Ground"
            Case 3 : Return "Low vegetation"
            Case 4 : Return "Medium vegetation"
            Case 5 : Return "High vegetation"
            Case 6 : Return "Buildings"
            Case 7 : Return "Low point"
            Case 8 : Return "Model key point"
            Case 9 : Return "Water"
            Case 10 : Return "Rail"
            Case 11 : Return "Road Surface"
            Case 12 : Return "Reserved"
            Case 13 : Return "Wire - Guard (Shield)"
            Case 14 : Return "Wire - Conductor (Phase)"
            Case 15 : Return "Transmission Tower"
            Case 16 : Return "Wire-Structure Connector (Insulator)"
            Case 17 : Return "Bridge Deck"
            Case 18 : Return "High Noise"
            Case 19 : Return "Overhead Structure"
            Case 20 : Return "Ignored Ground"
            Case 21 : Return "Snow"
            Case 22 : Return "Temporal Exclusion"
            Case Else : Return "Reserved"
        End Select
    End Function

#End Region

#Region "Form Helpers"

    ''' <summary>
    ''' Only a changed value is written, so repeated calls with the same percentage do not redraw
    ''' the progress bar.
    ''' </summary>
    Private Sub UpdatePerc(ByVal CurPer As Int16)
        If CurPer <> LstPer Then
            SetValue(CurPro, CurPer)
            LstPer = CurPer
        End If
    End Sub

#End Region

End Class
