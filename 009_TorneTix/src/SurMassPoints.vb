' Gathers elevation points from LAS/LAZ and raster DEM files and from other cloud, grid and TIN
' files, filters them, and writes the result as an output file, as drawing points on per-class
' layers, or as a named TIN surface. TbrOpn_Click fills PrcGrd with source files, BndSel_Click
' captures an optional boundary into BndPts and BndExt, and PrcTog_Click validates the form before
' calling DoProcess. DoProcess streams every accepted point into a temporary binary file,
' optionally rewrites it through a second filtering pass, then hands the surviving records to one
' output branch. Settings are restored from the registry when the form loads and saved when it
' closes, with the 256-row class grid handled by ClassGridInit and ClassGridSave. PrcAct is shared
' between the Start/Stop button and DoProcess, so a Stop click, pumped through DoEvents, takes
' effect between source files.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports System.IO

Public Class SurMassPoints
    ''' <summary>
    ''' Set in ExtSel_Click from the grid filter the user picked and passed unchanged to
    ''' GridSurface.SaveFile; it keeps its last value until another grid file name is chosen.
    ''' </summary>
    Private FilOpt As Int16 = 0                                                         'Surfer file size
    ''' <summary>
    ''' Shared by UpdatePerc and the point-creation loop so a progress bar is only written when the
    ''' whole percent changes; DoProcess resets it to 0 before output so the first change is always
    ''' pushed.
    ''' </summary>
    Private LstPer As Int16 = 0                                                         'Last Percent Complete
    ''' <summary>
    ''' Filled once at load; a source row is reprojected only when both its system and this code are
    ''' valid and differ, ignoring case.
    ''' </summary>
    Private DwgCod As String = ""                                                       'Zone Code for This Drawing
    Private IsInit As Boolean = True                                                    'First time flag
    ''' <summary>
    ''' True while DoProcess is running. PrcTog_Click clears it on Stop, and the source loop tests
    ''' it before each file, so a stop never interrupts a file half way and later stages still run
    ''' on what was gathered.
    ''' </summary>
    Private PrcAct As Boolean = False                                                   'Process state
    Private LidCod As String = ""                                                       'Unique name for points object
    Private LidExt As Extents3d = New Extents3d()                                       'Points boundary
    Private SubDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) 'Xdata field up-cased substitutions

    ''' <summary>
    ''' Starts as the selected entity's geometric extents; DoProcess later replaces its Z range with
    ''' the elevation limits (or resets it when no boundary is used) before the overlap, enclosure
    ''' and polygon tests read it.
    ''' </summary>
    Private BndExt As Extents3d = New Extents3d()                                       'Boundary extents
    ''' <summary>
    ''' An empty list means no usable boundary; PrcTog_Click refuses to start while the boundary
    ''' option is checked and this list is empty.
    ''' </summary>
    Private BndPts As New List(Of Point3d)                                              'Actual Boundary polyline vertices

    ''' <summary>
    ''' Registry subkey under "MapWorks" for every stored setting, including the per-class
    ''' Chk/Lay/Col values, and also the topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurMasPts"                                                 'Registry Key

    ''' <summary>
    ''' Enables the boundary controls only while the option is checked; MainForm_Load calls it with
    ''' Nothing arguments to bring the controls in line with the restored value.
    ''' </summary>
    Private Sub BndApp_CheckedChanged(sender As Object, e As EventArgs) Handles BndApp.CheckedChanged

        BndLbl.Enabled = BndApp.Checked
        BndSel.Enabled = BndApp.Checked
        IntLb1.Enabled = BndApp.Checked
        BndSeg.Enabled = BndApp.Checked

    End Sub

    ''' <summary>
    ''' The form is hidden so the user can pick in the drawing and is shown again whatever the
    ''' prompt returns; cancelling leaves the previous BndPts and BndExt in place.
    ''' </summary>
    Private Sub BndSel_Click(sender As Object, e As EventArgs) Handles BndSel.Click

        'Process
        SupExtEditor.FormHide(SupExtEditor.ActEdt(), Me, False)
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Select a closed Circle, Mline, Polyline or Spline object ...", True)

        'Define Entity Options
        Dim PneOpt As New PromptEntityOptions("" & vbLf & "DS> Select Boundary: ")
        ' Only the listed entity types are accepted by the prompt; picking any other type shows
        ' this reject message and prompts again.
        PneOpt.SetRejectMessage(vbLf & "DS> Selection Error !!!")
        PneOpt.AddAllowedClass(GetType(Circle), True)
        PneOpt.AddAllowedClass(GetType(Mline), True)
        PneOpt.AddAllowedClass(GetType(Polyline), True)
        PneOpt.AddAllowedClass(GetType(Polyline2d), True)
        PneOpt.AddAllowedClass(GetType(Polyline3d), True)
        PneOpt.AddAllowedClass(GetType(Spline), True)

        'Select Entity
        Dim PerRes As PromptEntityResult = SupExtEditor.ActEdt().GetEntity(PneOpt)

        'Validate
        If PerRes.Status = PromptStatus.OK Then

            ' The transaction is only used to open the entity for reading and is disposed without
            ' a commit, so the drawing is not changed.
            Using MyTra As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()

                Dim AllEnt As Entity = PerRes.ObjectId.GetObject(OpenMode.ForRead)
                ' BndSeg's text is converted to a number and passed as the sampling value. When no
                ' vertices come back, BndExt is still taken from the entity, but the empty BndPts
                ' blocks processing while the boundary option is on.
                BndPts = SupExtEntity.Points(AllEnt, SupExtStrings.ToDouble(BndSeg.Text))
                BndExt = AllEnt.GeometricExtents
                If BndPts.Count = 0 Then MsgBox("Invalid Selection, Boundary Inactive", vbExclamation, Me.Text)

            End Using

        End If

        'Update Controls
        SupExtEditor.FormShow(SupExtEditor.ActEdt(), Me, False)

    End Sub

    ''' <summary>
    ''' Row index equals class number, so this checks all 256 classes; the change only reaches the
    ''' registry when the form closes.
    ''' </summary>
    Private Sub ClaAll_Click(sender As Object, e As EventArgs) Handles ClaAll.Click

        For i = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, i).Value = True
        Next

    End Sub

    ''' <summary>
    ''' Checkbox edits are committed at once so column 0's Value already holds the new state when
    ''' DoProcess or ClassGridSave reads it, even if the user never leaves the cell; other column
    ''' types keep the normal edit cycle.
    ''' </summary>
    Private Sub ClaGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles ClaGrd.CurrentCellDirtyStateChanged

        If ClaGrd.IsCurrentCellDirty Then
            'This fires the cell value changed event handler below
            If ClaGrd.Columns(ClaGrd.CurrentCell.ColumnIndex).CellType.Equals(GetType(DataGridViewCheckBoxCell)) Then
                ClaGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Flips every row's checkbox independently, so a grid with classes 1 and 2 checked ends with
    ''' all other 254 classes checked.
    ''' </summary>
    Private Sub ClaInv_Click(sender As Object, e As EventArgs) Handles ClaInv.Click

        For i = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, i).Value = Not ClaGrd.Item(0, i).Value
        Next

    End Sub

    Private Sub ClaNon_Click(sender As Object, e As EventArgs) Handles ClaNon.Click

        For i = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, i).Value = False
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds all 256 rows with built-in defaults, where only class 2 is checked and layers and
    ''' colors come from ClassGridLayer and ClassGridColor; stored registry values are not read here
    ''' and are overwritten only on close.
    ''' </summary>
    Private Sub ClaRes_Click(sender As Object, e As EventArgs) Handles ClaRes.Click

        ClaGrd.Rows.Clear()

        For i = 0 To 255
            Dim CluNam As String = ClassGridName(i)
            Dim CluChk As Boolean = IIf(i = 2, True, False)
            Dim CluLay As String = ClassGridLayer(i)
            Dim CulCol As String = ClassGridColor(i).ToString
            ClaGrd.Rows.Add(CluChk, i.ToString & " " & CluNam, CluLay, CulCol)
        Next

        ClaGrd.CurrentCell = Nothing

    End Sub

    Private Sub DisApp_CheckedChanged(sender As Object, e As EventArgs) Handles DisApp.CheckedChanged

        DisLb1.Enabled = DisApp.Checked
        DisTol.Enabled = DisApp.Checked
        DisLb2.Enabled = DisApp.Checked
        DisRel.Enabled = DisApp.Checked

    End Sub

    Private Sub ElvApp_CheckedChanged(sender As Object, e As EventArgs) Handles ElvApp.CheckedChanged

        MinLbl.Enabled = ElvApp.Checked
        ElvMin.Enabled = ElvApp.Checked
        MaxLbl.Enabled = ElvApp.Checked
        ElvMax.Enabled = ElvApp.Checked

    End Sub

    ''' <summary>
    ''' The dialog's filter list depends on which export kind is checked; with none of the three
    ''' checked, the filter is left at its default.
    ''' </summary>
    Private Sub ExtSel_Click(sender As Object, e As EventArgs) Handles ExtSel.Click

        Using SelDlg As New SaveFileDialog()

            SelDlg.Title = "Specify Output File"
            If ExtCld.Checked Then
                SelDlg.Filter = SupExtStrings.ExtFilters(CloudSupport.CldExportFilters())
            ElseIf ExtGrd.Checked Then
                SelDlg.Filter = SupExtStrings.ExtFilters(GridSupport.GrdExportFilters())
            ElseIf ExtTin.Checked Then
                SelDlg.Filter = SupExtStrings.ExtFilters(TinSupport.TinExportFilters())
            End If

            If SelDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Send File Name
                ExtFil.Text = SelDlg.FileName

                'Set Grid file Option
                If ExtGrd.Checked Then

                    ' FilterIndex is one-based and the offset of 2 skips one leading dialog entry,
                    ' so choosing the third entry reads GrdExportFilters()(1); the leading entry
                    ' itself sets FilOpt to 3 in the Else branch.
                    If SelDlg.FilterIndex > 1 Then

                        Dim FilTyp As String = GridSupport.GrdExportFilters()(SelDlg.FilterIndex - 2)
                        ' Select Case True takes the first matching prefix, compared in upper
                        ' case; any grid format that matches none of the three prefixes sets
                        ' FilOpt to 0.
                        Select Case True
                            Case FilTyp.ToUpper.StartsWith("CARLSON")
                                FilOpt = 1
                            Case FilTyp.ToUpper.StartsWith("SURFER ASCII")
                                FilOpt = 2
                            Case FilTyp.ToUpper.StartsWith("SURFER BINARY")
                                FilOpt = 3
                            Case Else
                                FilOpt = 0
                        End Select

                    Else
                        FilOpt = 3
                    End If

                End If

            End If

        End Using

    End Sub

    Private Sub FacApp_CheckedChanged(sender As Object, e As EventArgs) Handles FacApp.CheckedChanged

        AppLbl.Enabled = FacApp.Checked
        FacOpt.Enabled = FacApp.Checked
        ValLbl.Enabled = FacApp.Checked
        FacVal.Enabled = FacApp.Checked

    End Sub

    Private Sub IntApp_CheckedChanged(sender As Object, e As EventArgs) Handles IntApp.CheckedChanged

        IntLb2.Enabled = IntApp.Checked
        IntVal.Enabled = IntApp.Checked
        TolLbl.Enabled = IntApp.Checked
        IntTol.Enabled = IntApp.Checked

    End Sub

    ''' <summary>
    ''' Runs on every close, including Escape via MainForm_KeyDown, so the next MainForm_Load
    ''' restores exactly these values; the class grid is saved last through ClassGridSave.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        'Boundary  
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BndApp", BndApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BndSeg", BndSeg.Value)

        'Distance 
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DisApp", DisApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DisTol", DisTol.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DisRel", DisRel.Text)

        'Elevation
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvApp", ElvApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvMin", ElvMin.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvMax", ElvMax.Value)

        'Export File
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExtCld", ExtCld.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExtGrd", ExtGrd.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExtSiz", ExtSiz.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExtTin", ExtTin.Checked)

        'Interval 
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IntApp", IntApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IntTol", IntTol.Value)

        'Factor
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FacApp", FacApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FacOpt", FacOpt.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FacVal", FacVal.Value)

        'Output
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutFil", OutFil.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutPts", OutPts.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutSur", OutSur.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntLay", PntLay.Text)

        'Classifications
        ClassGridSave()

    End Sub

    ''' <summary>
    ''' Reaches the form because KeyPreview is switched on at the end of MainForm_Load.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Order matters: settings are restored first, then the enable handlers sync the controls, then
    ''' the projection is detected and the class grid filled from the registry.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Setup Modeless and Colors
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        'Test for Debug and then Form Title
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        'Process Boundary
        BndApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BndApp", False)
        BndSeg.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BndSeg", -1.0)

        'Process Distance
        DisApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DisApp", False)
        DisTol.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DisTol", 2.0)
        DisRel.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DisRel", "Last")

        'Process Elevation
        ElvApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvApp", False)
        ElvMin.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvMin", -32767.0)
        ElvMax.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvMax", 32767.0)

        'Output File/Surface
        ExtCld.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExtCld", True)
        ExtGrd.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExtGrd", False)
        ExtSiz.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExtSiz", "10.0")
        ExtTin.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExtTin", False)

        'Process Interval
        IntApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IntApp", False)
        IntVal.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IntVal", 0.25)
        IntTol.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IntTol", 0.015)

        'Process Factor
        FacApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FacApp", False)
        FacOpt.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FacOpt", "None")
        FacVal.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FacVal", 1.0)

        'Output Method
        OutPts.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutPts", False)
        OutFil.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutFil", False)
        OutSur.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutSur", True)
        PntLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntLay", "POINTS")

        'Enable UI elements
        BndApp_CheckedChanged(Nothing, Nothing)
        DisApp_CheckedChanged(Nothing, Nothing)
        ElvApp_CheckedChanged(Nothing, Nothing)
        FacApp_CheckedChanged(Nothing, Nothing)
        IntApp_CheckedChanged(Nothing, Nothing)

        ' When the drawing has no valid code, the coordinate-system column is hidden and TbrSys is
        ' disabled, so rows keep only what FindProjection detected and DoProcess never builds a
        ' ProjectX because DwgCod is invalid.
        Using MyTra As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()

            'Detect Projection
            DwgCod = Project.DwgCodeGet()

            'Show Zone
            If SupExtStrings.IsValid(DwgCod) Then
                Dim PrjRcd As Project.PrjDatRec = Project.SystemDetails(DwgCod)
                Me.Text = Me.Text & " - " & Project.DisplayDescription(PrjRcd)
            Else
                PrcGrd.Columns("CrdSys").Visible = False
                TbrSys.Enabled = False
            End If

            'Commit Changes
            MyTra.Commit()

        End Using

        'ClassGrid and Naming, Key Preview
        SurNam.Text = SupExtDateTime.DateTimeKey(Nothing)
        ClassGridInit()
        Me.KeyPreview = True
        IsInit = False

    End Sub

    ''' <summary>
    ''' One handler serves all three output options: file controls follow OutFil, the layer box
    ''' follows OutPts and the surface name follows OutSur.
    ''' </summary>
    Private Sub OutMth_CheckedChanged(sender As Object, e As EventArgs) Handles OutFil.CheckedChanged, OutPts.CheckedChanged, OutSur.CheckedChanged

        ExtFil.Enabled = OutFil.Checked
        ExtSel.Enabled = OutFil.Checked
        ExtCld.Enabled = OutFil.Checked
        ExtGrd.Enabled = OutFil.Checked
        ExtSiz.Enabled = OutFil.Checked
        ExtTin.Enabled = OutFil.Checked
        PntLay.Enabled = OutPts.Checked
        SurNam.Enabled = OutSur.Checked

    End Sub

    ''' <summary>
    ''' Acts as Start when idle and Stop while DoProcess runs. Checks run in order source files,
    ''' boundary, then output name, and only the first failure is reported.
    ''' </summary>
    Private Sub PrcTog_Click(sender As Object, e As EventArgs) Handles PrcTog.Click

        If Not PrcAct Then

            Dim PrcVal As Boolean = True
            Dim ErrMsg As String = ""

            'Validate Source List
            If PrcGrd.Rows.Count = 0 Then ErrMsg = "No Source Files Selected" : PrcVal = False

            'Validate Boundary
            If PrcVal Then If BndApp.Checked And BndPts.Count = 0 Then ErrMsg = "No Boundary Points Assigned" : PrcVal = False

            'Validate Output
            If PrcVal Then
                ' Only surface and file output need a name here; point output uses PntLay without
                ' checking it.
                If OutSur.Checked And Not SupExtStrings.IsValid(SurNam.Text) Then
                    ErrMsg = "No Surface Name Designated" : PrcVal = False
                ElseIf OutFil.Checked And Not SupExtStrings.IsValid(ExtFil.Text) Then
                    ErrMsg = "No Output File Name Specified" : PrcVal = False
                End If
            End If

            'If No Errors
            If PrcVal Then

                SupGenForms.SetValue(CurPro, 0)
                SupGenForms.SetValue(OvrPro, 0)
                SupGenForms.SetValue(OutPro, 0)
                PrcTog.Text = "Stop"
                PrcAct = True
                ' DoProcess runs on the UI thread; its DoEvents calls let a second click re-enter
                ' this handler with PrcAct True, which takes the Stop branch.
                DoProcess()

            Else
                MsgBox(ErrMsg, vbExclamation, "Mass Points Processor")
            End If

        Else
            ' Clearing PrcAct only marks the stop; DoProcess notices it before its next file.
            PrcTog.Text = "Start"
            PrcAct = False
            SupGenSystem.DoEvents()

        End If

    End Sub

    ''' <summary>
    ''' New files are appended to PrcGrd rather than replacing it, and the dialog filter merges the
    ''' cloud, grid and TIN import lists, sorted.
    ''' </summary>
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click

        'Select Files
        Using SelDlg As New OpenFileDialog()

            Dim ImpLst As New List(Of String)

            ImpLst.AddRange(CloudSupport.CldImportFilters.ToArray)
            ImpLst.AddRange(GridSupport.GrdImportFilters.ToArray)
            ImpLst.AddRange(TinSupport.TinImportFilters.ToArray)
            ImpLst.Sort()

            SelDlg.Filter = SupExtStrings.ExtFilters(ImpLst)
            SelDlg.Title = "Select Data Files"
            SelDlg.Multiselect = True

            If SelDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                For Each FilDat As String In SelDlg.FileNames

                    'Add to Grid
                    Dim NewRow As Int32 = PrcGrd.Rows.Add()
                    PrcGrd("FilNam", NewRow).Value = Path.GetFileName(FilDat)
                    PrcGrd("PthNam", NewRow).Value = Path.GetDirectoryName(FilDat)
                    ' The detected system can later be overridden for selected rows through
                    ' TbrSys_Click.
                    PrcGrd("CrdSys", NewRow).Value = Project.FindProjection(FilDat)
                    PrcGrd("TotPts", NewRow).Value = ""

                Next

            End If

        End Using

        'Enable/Disable Classification
        Dim EnbCla As Boolean = False
        ' Scans every row, not only the newly added ones, and enables the class frame as soon as
        ' one file has a cloud import extension.
        For i = 0 To PrcGrd.RowCount - 1
            Dim FilExt As String = Path.GetExtension(PrcGrd("FilNam", i).Value.ToString.ToUpper())
            If SupExtStrings.ExtContains(CloudSupport.CldImportFilters, FilExt) Then EnbCla = True : Exit For
        Next

        'Make Selected
        For i = 0 To PrcGrd.RowCount - 1
            PrcGrd.Rows(i).Selected = True
        Next

        ClaFrm.Enabled = EnbCla

    End Sub

    Private Sub TbrHlp_Click(sender As Object, e As EventArgs) Handles TbrHlp.Click

        SupExtEditor.ShowHelp(SupExtEditor.ActEdt(), ObjKey)

    End Sub

    ''' <summary>
    ''' Only the file list is cleared; the boundary, class grid and output settings stay as they
    ''' are.
    ''' </summary>
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click

        PrcGrd.Rows.Clear()

    End Sub

    ''' <summary>
    ''' The chosen system is written to every selected row; an empty result from SelectSystem leaves
    ''' the rows unchanged.
    ''' </summary>
    Private Sub TbrSys_Click(sender As Object, e As EventArgs) Handles TbrSys.Click

        'Select System
        If PrcGrd.SelectedRows.Count > 0 Then

            Dim NewSys As String = Project.SelectSystem("")

            If NewSys.Length > 0 Then
                For i = 0 To PrcGrd.RowCount - 1
                    If PrcGrd.Rows(i).Selected Then PrcGrd("CrdSys", i).Value = NewSys
                Next
            End If

        Else
            MsgBox("No Records Selected", vbExclamation, Me.Text)
        End If

    End Sub

    ''' <summary>
    ''' Three stages share one temporary file of records: read every source into it, optionally
    ''' filter into a second file that then replaces it, and send the survivors to one output
    ''' branch. ProPos carries the record count between stages because the file is always read by
    ''' count.
    ''' </summary>
    Private Sub DoProcess()

        'Collect Requirements
        Dim NoPar As Boolean = False
        ' NoPar is True only when all five filter options are unchecked; the filtering pass is
        ' then skipped and records go straight to output.
        If Not BndApp.Checked Then
            If Not DisApp.Checked Then
                If Not ElvApp.Checked Then
                    If Not IntApp.Checked Then
                        If Not FacApp.Checked Then NoPar = True
                    End If
                End If
            End If
        End If

        'Store Classifications
        Dim ClaLst As New List(Of Byte)
        ' The row index is the class number, so checking rows 2 and 6 gives ClaLst {2, 6}; the
        ' grid's 256 rows keep every index within Byte.
        For i = 0 To ClaGrd.RowCount - 1
            If ClaGrd.Item(0, i).Value = True Then ClaLst.Add(i)
        Next

        'Prepare Boundary
        If BndApp.Checked AndAlso BndPts.Count > 0 Then

            ' With elevation limits 100 and 200 the boundary box becomes the boundary's X/Y
            ' extents with Z from 100 to 200; without the elevation option Z spans the full Double
            ' range so it never rejects a point.
            Dim MinZed As Double = IIf(ElvApp.Checked, ElvMin.Value, Double.MinValue)
            Dim MaxZed As Double = IIf(ElvApp.Checked, ElvMax.Value, Double.MaxValue)
            Dim FrmPnt As New Point3d(BndExt.MinPoint.X, BndExt.MinPoint.Y, MinZed)
            Dim ToxPnt As New Point3d(BndExt.MaxPoint.X, BndExt.MaxPoint.Y, MaxZed)
            BndExt = New Extents3d(FrmPnt, ToxPnt)

        Else
            ' Without a usable boundary the extents are reset here before the Overlaps and
            ' Encloses tests below read them.
            SupExtExtents3d.Initialize(BndExt)
        End If

        'Process Source Files
        Dim ProCnt As Byte = 0
        ' Running total of records written to the temporary file across all sources; later loops
        ' read exactly this many records back.
        Dim ProPos As UInt32 = 0
        Dim ProSrt As DateTime = Now
        ' GetTempFileName creates the empty file, which FileMode.Create then truncates and reuses.
        Dim TmpPth As String = Path.GetTempFileName

        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading [" & PrcGrd.RowCount.ToString & "] File(s) ... ", False)
        SupGenSystem.DoEvents()

        ' Each record is one class byte followed by X, Y and Z doubles; every writer and reader
        ' below keeps that order, so one record of 1 + 3 × 8 bytes is 25 bytes.
        Using BinStr = New BinaryWriter(File.Open(TmpPth, FileMode.Create))

            For FilInd As Integer = 0 To PrcGrd.Rows.Count - 1

                ' Scrolling to and selecting the current row, then pumping events, shows progress
                ' in the grid while the file is read.
                PrcGrd.FirstDisplayedScrollingRowIndex = FilInd
                PrcGrd.Rows(FilInd).Selected = True
                SupGenSystem.DoEvents()

                'Zero File
                Dim FilNam As String = PrcGrd("FilNam", FilInd).Value
                Dim PthNam As String = PrcGrd("PthNam", FilInd).Value
                Dim CrdSys As String = PrcGrd("CrdSys", FilInd).Value
                Dim FilPth As String = PthNam & "\" & FilNam
                ' Checked before any work on the file, so a Stop leaves the remaining rows unread
                ' while the collected records still go through filtering and output.
                If Not PrcAct Then Exit For

                'Zero Counters and Prep
                Dim OvrPtr As Integer = 0
                Dim FilPtr As Integer = 0
                Dim OvrSrt As DateTime = Now
                Dim FilPrj As ProjectX = Nothing

                'Process Projection
                If SupExtStrings.IsValid(CrdSys) AndAlso SupExtStrings.IsValid(DwgCod) AndAlso Not CrdSys.ToUpper.Equals(DwgCod.ToUpper()) Then FilPrj = New ProjectX(CrdSys, DwgCod)

                'Process Cloud
                Select Case Path.GetExtension(FilPth).ToUpper()

                    ' These extensions are read with the LASzip reader; the raster ones are first
                    ' converted into a temporary LAZ file.
                    Case ".LAS", ".LAZ", ".ASC", ".BIL", ".IMG", ".TIF"   'Use LasZip Decoder

                        'Process Import
                        Dim NewCls As Byte = 0
                        Dim LazZip As String = ""
                        Dim LasToo As String = FilPth

                        'Convert before Import
                        If New List(Of String)(New String() {".ASC", ".BIL", ".IMG", ".TIF"}).Contains(Path.GetExtension(FilPth).ToUpper()) Then

                            'Decompress Converter
                            LazZip = Path.GetTempPath() & "tempfile.laz"
                            Dim ManExe As String = Path.GetTempPath() & "DemZip.exe"                        'Executable in Temp Folder
                            ' Converted rasters add classes 0, 1 and 2 to ClaLst unless 0 is
                            ' already present; the additions stay for every later file in the same
                            ' run.
                            If Not (ClaLst.Contains(0)) Then ClaLst.AddRange(New Byte() {0, 1, 2})


                            'Decompress Demzip
                            GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", System.IO.Path.GetFileName(ManExe), Path.GetTempPath())

                            'Convert DEM to Laz
                            File.Delete(LazZip)

                            Using EtnAct As New Process

                                With EtnAct
                                    .StartInfo.UseShellExecute = False
                                    .StartInfo.RedirectStandardOutput = True
                                    .StartInfo.CreateNoWindow = True
                                    .StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(FilPth, """") & " -o " & SupExtStrings.InQuotes(LazZip, """")
                                    .StartInfo.FileName = ManExe
                                    .Start()
                                    ' Standard output is read to the end before WaitForExit so the
                                    ' child process cannot stall on a full output pipe.
                                    .StandardOutput.ReadToEnd()
                                    .WaitForExit()
                                End With
                            End Using

                            File.Delete(ManExe)

                            'Point to Temp file
                            LasToo = LazZip

                        End If

                        Dim LasFil As New LASzip.Net.laszip

                        Try
                        With LasFil

                            .open_reader(LasToo, True)

                            ' The header box is moved into the drawing system before the overlap
                            ' test; a file entirely outside BndExt is skipped without reading its
                            ' points, though its header count is still shown in the grid.
                            Dim MinPnt As New Point3d(.header.min_x, .header.min_y, .header.min_z)
                            Dim MaxPnt As New Point3d(.header.max_x, .header.max_y, .header.max_z)
                            If Not FilPrj Is Nothing Then FilPrj.TransformPoint(MinPnt)
                            If Not FilPrj Is Nothing Then FilPrj.TransformPoint(MaxPnt)

                            Dim TotPts As UInt32 = .header.number_of_point_records
                            ' When the legacy point count is zero the extended count field is used
                            ' instead.
                            If TotPts = 0 Then TotPts = .header.extended_number_of_point_records

                            If SupExtExtents3d.Overlaps(BndExt, New Extents3d(MinPnt, MaxPnt), True) Then

                                Dim XYZ() As Double = New Double(2) {}
                                ' Every record is read, but only those whose class is in ClaLst
                                ' are reprojected and written; there is no per-point boundary test
                                ' here, so clipping happens later in the filtering pass.
                                For PtsInd As Integer = 0 To TotPts - 1

                                    .read_point()
                                    .get_coordinates(XYZ)
                                    NewCls = CloudSupport.ClassValue(.point.classification)

                                    If ClaLst.Contains(NewCls) Then

                                        If Not FilPrj Is Nothing Then FilPrj.TransformXYZ(XYZ(0), XYZ(1), XYZ(2))

                                        SupExtBinary.WriteByte(BinStr, NewCls, 1)
                                        SupExtBinary.WriteDouble(BinStr, XYZ(0), 1)
                                        SupExtBinary.WriteDouble(BinStr, XYZ(1), 1)
                                        SupExtBinary.WriteDouble(BinStr, XYZ(2), 1)
                                        ' FilPtr counts records written from this file and feeds
                                        ' both the per-file progress value and ProPos.
                                        UpdatePerc(CShort(FilPtr / TotPts * 100.0))
                                        FilPtr += 1
                                    End If

                                Next

                            End If

                            ' The grid shows the file's header count, not the number of points
                            ' kept.
                            OvrPtr = TotPts
                            .close_reader()

                        End With
                        Catch
                            LasFil.close_reader()
                            BinStr.Close()
                            File.Delete(TmpPth)
                            If SupExtStrings.IsValid(LazZip) Then File.Delete(LazZip)
                            Me.PrcTog.Text = "Start"
                            PrcAct = False
                            Throw
                        End Try

                        LasFil = Nothing

                        'Remove Temp
                        If SupExtStrings.IsValid(LazZip) Then File.Delete(LazZip)

                        'Handle Counters
                        ProPos += FilPtr

                    ' Other extensions are matched against the cloud, grid and TIN import lists in
                    ' that order; an extension in none of them leaves AllPts empty and writes
                    ' nothing.
                    Case Else                                               'Use ImportClass

                        Dim ImpSrt As DateTime = Now
                        Dim AllPts As New List(Of Point3d)
                        Dim FilNam0 As String = Path.GetFileNameWithoutExtension(FilPth)

                        'Import Data
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing [" & FilNam0 & "] ... ", False)
                        SupGenSystem.DoEvents()

                        If SupExtStrings.ExtContains(CloudSupport.CldImportFilters, Path.GetExtension(FilPth)) Then
                            Using CldFil As New CloudFile
                                CldFil.Import(FilPth, False)
                                AllPts = CldFil.Points(1)
                            End Using

                        ElseIf SupExtStrings.ExtContains(GridSupport.GrdImportFilters, Path.GetExtension(FilPth)) Then
                            Dim GrdFil As New GridFile
                            GrdFil.Import(FilPth, False)
                            AllPts = GrdFil(1)

                        ElseIf SupExtStrings.ExtContains(TinSupport.TinImportFilters, Path.GetExtension(FilPth)) Then
                            Dim TinFil As New TinFile
                            TinFil.Import(FilPth, False)
                            AllPts = TinFil.Points
                        End If

                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing [" & FilNam0 & "] ... " & Now.Subtract(ImpSrt).TotalSeconds.ToString("0.0000 Seconds"), True)
                        SupGenSystem.DoEvents()

                        If AllPts.Count > 0 Then

                            Dim EvlSrt As Date = Now
                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Evaluating:", AllPts.Count)
                            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating [" & FilNam0 & "] ... ", False)
                            SupGenSystem.DoEvents()

                            ' Imported points carry no class: each is written with class 0 and no
                            ' class filter, after reprojection and a test against BndExt that
                            ' includes its Z range.
                            For Each RecPnt As Point3d In AllPts

                                'Finalize Coordinate
                                If Not FilPrj Is Nothing Then FilPrj.TransformPoint(RecPnt)

                                'Write if Inside Boundary
                                If SupExtExtents3d.Encloses(BndExt, RecPnt, True) Then
                                    SupExtBinary.WriteByte(BinStr, 0, 1)
                                    SupExtBinary.WriteDouble(BinStr, RecPnt.X, 1)
                                    SupExtBinary.WriteDouble(BinStr, RecPnt.Y, 1)
                                    SupExtBinary.WriteDouble(BinStr, RecPnt.Z, 1)
                                    FilPtr += 1
                                End If

                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt())

                            Next

                            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating [" & FilNam0 & "] ... " & Now.Subtract(EvlSrt).TotalSeconds.ToString("0.0000 Seconds"), True)
                            SupGenSystem.DoEvents()
                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt())

                        End If

                        'Increment Counters
                        OvrPtr = AllPts.Count
                        ProPos += FilPtr

                End Select

                'Update Grid
                PrcGrd("TotPts", FilInd).Value = OvrPtr.ToString("N0")
                PrcGrd.Rows(FilInd).Selected = False

                'Clear Matrix
                If Not FilPrj Is Nothing Then FilPrj.Dispose() : FilPrj = Nothing

                'Update UI
                SupGenForms.SetValue(OvrPro, CInt((FilInd + 1) / PrcGrd.RowCount * 100.0))
                SupGenForms.SetValue(CurPro, 100)
                SupGenSystem.DoEvents()

            Next

            'Close File
            BinStr.Close()

        End Using

        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading [" & PrcGrd.RowCount.ToString & "] File(s) ...  " & Now.Subtract(ProSrt).TotalSeconds.ToString("0.0000 Seconds"), True)
        SupGenSystem.DoEvents()

        'Update UI
        SupGenForms.SetValue(OvrPro, 100)

        'Filter Points, Store in IO File
        If ProPos > 0 Then

            ' Tests run in the order polygon, distance, elevation, interval, then factor; once
            ' IsKeep is False later tests are skipped. Survivors go to a new temporary file that
            ' replaces the first.
            If Not NoPar Then    'Perform Point Filtering                                          

                Dim FilPos As UInt32 = 0
                Dim FilSrt As Date = Now
                Dim LstY As New List(Of Double)
                Dim LstX As New List(Of Double)
                Dim PrvX As Double
                Dim PrvY As Double

                'Collect Attributes
                Dim XValDis As Double = CDbl(DisTol.Value)
                Dim XValFac As Double = CDbl(FacVal.Value)

                'Set Temporary Files
                Dim FilOu0 As String = System.IO.Path.GetTempFileName

                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Filtering [" & ProPos.ToString("N0") & "] Points ... ", False)
                SupGenSystem.DoEvents()

                'Read and Filter 
                Using BinIn = New BinaryReader(File.Open(TmpPth, FileMode.Open, FileAccess.Read))
                    Using BinOu = New BinaryWriter(File.Open(FilOu0, FileMode.Create))

                        'Check Every Point
                        For PrcPtr As Integer = 0 To ProPos - 1

                            'Read record
                            Dim IsKeep As Boolean = True
                            Dim NewCls As Byte = BinIn.ReadByte()
                            Dim NewX As Double = BinIn.ReadDouble()
                            Dim NewY As Double = BinIn.ReadDouble()
                            Dim NewZ As Double = BinIn.ReadDouble()
                            Dim FilPnt As New Point3d(NewX, NewY, NewZ)

                            'Clip to Polygon
                            If BndApp.Checked AndAlso BndPts.Count > 0 Then IsKeep = SupGenMath.PntInPoly(FilPnt, BndExt, BndPts, False)

                            'Enforce Distance or Time
                            If IsKeep AndAlso DisApp.Checked Then
                                ' Index 0 compares against every point kept so far, so cost grows
                                ' with the kept count. With tolerance 2, a point 1.5 from a kept
                                ' point is dropped (2.25 < 4), while one 2.5 away is kept (6.25 ≥
                                ' 4).
                                If DisRel.SelectedIndex = 0 Then
                                    'Distance to all Points
                                    For i = 0 To LstY.Count - 1
                                        Dim DelX As Double = LstX(i) - NewX
                                        Dim DelY As Double = LstY(i) - NewY
                                        If DelX * DelX + DelY * DelY < XValDis * XValDis Then
                                            IsKeep = False
                                            Exit For
                                        End If
                                    Next

                                    'Add to Collection
                                    If IsKeep Then
                                        LstY.Add(NewY)
                                        LstX.Add(NewX)
                                    End If

                                ElseIf DisRel.SelectedIndex = 1 Then

                                    'Distance to Last Point
                                    Dim DelX As Double = NewX - PrvX
                                    If Math.Sqrt((NewY - PrvY) * (NewY - PrvY) + DelX * DelX) < XValDis Then IsKeep = False

                                End If

                            End If

                            'Filter Elevation
                            If IsKeep AndAlso ElvApp.Checked Then
                                IsKeep = SupGenDouble.Between(NewZ, CDbl(ElvMin.Value), CDbl(ElvMax.Value))
                            End If

                            'Filter Interval
                            If IsKeep AndAlso IntApp.Checked AndAlso CDbl(IntVal.Value) > 0 Then
                                IsKeep = Math.Abs(NewZ - Int(NewZ / CDbl(IntVal.Value)) * CDbl(IntVal.Value)) < CDbl(IntTol.Value)
                            End If

                            'Factor
                            If IsKeep AndAlso FacApp.Checked AndAlso FacOpt.SelectedIndex > 0 Then
                                Select Case FacOpt.SelectedIndex
                                    Case 1 : NewZ += XValFac
                                    Case 2 : NewZ -= XValFac
                                    Case 3 : NewZ *= XValFac
                                    Case 4 : NewZ /= XValFac
                                    Case 5 : NewZ = SupGenDouble.Inverted(NewZ)
                                End Select
                            End If

                            'Write record
                            If IsKeep Then

                                SupExtBinary.WriteByte(BinOu, NewCls, 1)
                                SupExtBinary.WriteDouble(BinOu, NewX, 1)
                                SupExtBinary.WriteDouble(BinOu, NewY, 1)
                                SupExtBinary.WriteDouble(BinOu, NewZ, 1)
                                PrvX = NewX

                                PrvY = NewY
                                FilPos += 1

                            End If

                        Next

                        'Close Files and Reset State
                        BinOu.Close()
                    End Using
                    BinIn.Close()
                End Using

                LstY = Nothing
                LstX = Nothing

                'Reset Temp Files
                File.Delete(TmpPth)
                TmpPth = FilOu0

                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Filtering [" & ProPos.ToString("N0") & "] Points ...  " & Now.Subtract(FilSrt).TotalSeconds.ToString("0.0000 Seconds"), True)
                SupGenSystem.DoEvents()

                'Replace original with filtered
                ProPos = FilPos

            End If

            'Process Output
            LstPer = 0

            'Export ProPos to File
            If ProPos > 0 Then

                ' Only one output runs: file output wins, then drawing points, then the TIN
                ' surface.
                If OutFil.Checked Then

                    ' The whole filtered file is loaded into a CloudFile with each record's class
                    ' byte, then exported once the reader is closed.
                    If ExtCld.Checked Then

                        Dim FilSrt As DateTime = Now
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" & ProPos.ToString("N0") & ") Points ...", False)
                        SupGenSystem.DoEvents()

                        Using CldFil As New CloudFile
                            Using OnePnt As New BinaryReader(File.Open(TmpPth, FileMode.Open, FileAccess.Read))

                                For FilInd As Integer = 0 To ProPos - 1

                                    Dim NewPnt As New CloudSupport.CloudPoint

                                    NewPnt.S = 1
                                    NewPnt.C = OnePnt.ReadByte()
                                    NewPnt.X = OnePnt.ReadDouble()
                                    NewPnt.Y = OnePnt.ReadDouble()
                                    NewPnt.Z = OnePnt.ReadDouble()

                                    CldFil.Add(NewPnt)

                                Next

                                OnePnt.Close()

                            End Using
                            CldFil.Export(ExtFil.Text)
                        End Using

                        SupGenForms.SetValue(OutPro, 100)
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" & ProPos.ToString("N0") & ") Points ... " & Now.Subtract(FilSrt).TotalSeconds.ToString("0.000 Seconds"), True)
                        SupGenSystem.DoEvents()

                    Else    'Surface Grid, Tin

                        ' Grid and TIN output both triangulate the points first; the class byte is
                        ' skipped because surfaces use coordinates only.
                        Dim FilSrt = Now
                        Dim TinPnt As New List(Of Point3d)

                        Using Points = New BinaryReader(File.Open(TmpPth, FileMode.Open, FileAccess.Read))
                            For i = 0 To ProPos - 1
                                Points.ReadByte()
                                Dim TmpX As Double = Points.ReadDouble()
                                Dim TmpY As Double = Points.ReadDouble()
                                Dim TmpZ As Double = Points.ReadDouble()
                                TinPnt.Add(New Point3d(TmpX, TmpY, TmpZ))
                            Next
                            Points.Close()
                        End Using

                        'Create Surface
                        Dim TinSur As New TinSurface
                        TinSur.SetPoints(TinPnt)
                        TinSur.Build(True)

                        'Save Tin
                        If ExtTin.Checked Then
                            TinSur.SaveFile(ExtFil.Text, 0)
                        ElseIf ExtGrd.Checked Then
                            ' The grid covers the triangulated surface's extents, uses ExtSiz as
                            ' the spacing value, and is saved in the format chosen through FilOpt.
                            Dim GrdSur As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), New Extents3d(TinSur.Extents.MinPoint, TinSur.Extents.MaxPoint), SupExtStrings.ToDouble(ExtSiz.Text))
                            GrdSur.ApplyTriangulation(TinSur)
                            GrdSur.SaveFile(ExtFil.Text, FilOpt)
                        End If

                        'Update UI
                        SupGenForms.SetValue(OutPro, 100)
                        TinSur = Nothing

                        'Notify User of Completion
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating Surface File ... " & Now.Subtract(FilSrt).TotalSeconds.ToString("0.000 Seconds"), True)
                        SupGenSystem.DoEvents()

                    End If

                ElseIf OutPts.Checked Then

                    'Point Output
                    Dim LasPer As Integer = 0
                    Dim PntSrt As DateTime = Now
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" & ProPos.ToString("N0") & ") Points ...", False)
                    SupGenSystem.DoEvents()

                    'Create Layer Dictionary
                    Using OutTrn As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()

                        Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        ' Keyed by grid row index, which equals the class number, so a record's
                        ' class byte can be looked up directly.
                        Dim LayIds As New Dictionary(Of Byte, ObjectId)
                        Dim PntLid As ObjectId
                        Dim NewCls As Byte

                        'Create Required Layers
                        For ClaInd As Integer = 0 To ClaGrd.RowCount - 1
                            ' A layer is created or fetched for each checked class using that
                            ' row's layer name and color text.
                            If ClaGrd(0, ClaInd).Value = True Then
                                Dim ClaLay As String = ClaGrd(2, ClaInd).Value
                                Dim ClaCol As String = ClaGrd(3, ClaInd).Value
                                Dim ClaLid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs(), ClaLay, ClaCol)
                                LayIds.Add(ClaInd, ClaLid)
                            End If
                        Next

                        'Create Default Layer
                        PntLid = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs(), PntLay.Text, -1)

                        'Process Points
                        Using Points = New BinaryReader(File.Open(TmpPth, FileMode.Open, FileAccess.Read))

                            For FilInd As Integer = 0 To ProPos - 1

                                NewCls = Points.ReadByte()
                                Dim NewX As Double = Points.ReadDouble()
                                Dim NewY As Double = Points.ReadDouble()
                                Dim NewZ As Double = Points.ReadDouble()

                                Using OnePt As New DBPoint
                                    OnePt.SetDatabaseDefaults()
                                    OnePt.Position = New Point3d(NewX, NewY, NewZ)
                                    OnePt.LayerId = PntLid
                                    ' Color index 256 makes each point follow its layer's color.
                                    OnePt.ColorIndex = 256

                                    ' Class 0, which every non-LAS import produces, always stays
                                    ' on the PntLay layer.
                                    If NewCls > 0 AndAlso LayIds.ContainsKey(NewCls) Then OnePt.LayerId = LayIds(NewCls)

                                    ModSpc.AppendEntity(OnePt)
                                    OutTrn.AddNewlyCreatedDBObject(OnePt, True)

                                End Using

                                'Update percentage if different
                                LasPer = CInt((FilInd / ProPos) * 100)
                                If LasPer <> LstPer Then
                                    SupGenForms.SetValue(OutPro, LasPer)
                                    LstPer = LasPer
                                End If

                            Next

                            Points.Close()

                        End Using

                        'Update UI
                        SupGenForms.SetValue(OutPro, 100)

                        'Notify User of Update
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" & ProPos.ToString("N0") & ") Points, Committing ...", False)
                        SupGenSystem.DoEvents()

                        'Commit Transaction
                        OutTrn.Commit()

                    End Using

                    'Notify User of Final
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" & ProPos.ToString("N0") & ") Points ... " & Now.Subtract(PntSrt).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                ElseIf OutSur.Checked Then        'TinSurface

                    Dim CopSrt As DateTime = Now
                    Dim LstPnt As New List(Of Point3d)

                    'Copy Points to Memory
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Preparing Data (" & ProPos.ToString("N0") & ") Points ... ", False)
                    SupGenSystem.DoEvents()

                    Using Points = New BinaryReader(File.Open(TmpPth, FileMode.Open, FileAccess.Read))
                        For i = 0 To ProPos - 1
                            Points.ReadByte()
                            Dim TmpX As Double = Points.ReadDouble()
                            Dim TmpY As Double = Points.ReadDouble()
                            Dim TmpZ As Double = Points.ReadDouble()
                            LstPnt.Add(New Point3d(TmpX, TmpY, TmpZ))
                        Next
                        Points.Close()
                    End Using

                    'Purge Duplicates
                    SupExtPoint3d.PurgeDups(LstPnt, False)

                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Preparing Data (" & ProPos.ToString("N0") & ") Points ... " & Now.Subtract(CopSrt).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                    'Create Surface
                    Dim TinSrt As Date = Now
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" & ProPos.ToString("N0") & ") Points ... ", False)
                    SupGenSystem.DoEvents()

                    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()

                        ' The surface is named, built, stored under SurNam and given drawables
                        ' inside one transaction.
                        Dim TinSur As New TinSurface With {.Name = SurNam.Text}
                        TinSur.SetPoints(LstPnt)
                        TinSur.Build(True)
                        TinSur.SaveTin(SurNam.Text)
                        TinSur.DoDrawables()

                        MyTra.Commit()

                    End Using

                    'Update UI
                    SupGenForms.SetValue(OutPro, 100)

                    'Organize Drawing
                    Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")

                    'Notify User of Completion
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" & ProPos.ToString("N0") & ") Points ... " & Now.Subtract(TinSrt).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                End If

            Else
                ' Shown when filtering dropped every record, as opposed to the later message for
                ' sources that yielded none.
                MsgBox("No Qualifying Points Remain", vbExclamation, Me.Text)
            End If

        Else
            MsgBox("No Qualifying Points Found", vbExclamation, Me.Text)
        End If

        'Reset UI and Remove Temp Files
        Me.PrcTog.Text = "Start"
        File.Delete(TmpPth)
        PrcAct = False

    End Sub

    ''' <summary>
    ''' Fills 256 rows in class order from the registry, falling back to built-in defaults where
    ''' only class 2 is checked; ClaGrd row index therefore equals class number everywhere else.
    ''' </summary>
    Private Sub ClassGridInit()

        ClaGrd.SuspendLayout()
        For i = 0 To 255
            Dim ClaNam As String = ClassGridName(i)
            Dim ClaNum As String = i.ToString("000")
            ' Keys use a three-digit number, so class 7 reads "Chk007", "Lay007" and "Col007".
            Dim ClaChk As Boolean = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Chk" & ClaNum, IIf(i = 2, True, False))
            Dim ClaLay As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Lay" & ClaNum, ClassGridLayer(i))
            Dim CluCol As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Col" & ClaNum, ClassGridColor(i).ToString)
            ClaGrd.Rows.Add(ClaChk, i.ToString & " " & ClaNam, ClaLay, CluCol)
        Next
        ClaGrd.ResumeLayout()
        ClaGrd.CurrentCell = Nothing

    End Sub

    ''' <summary>
    ''' Reads rows 0 to 255 by position, so the grid must hold all 256 rows in class order as
    ''' ClassGridInit and ClaRes_Click build it.
    ''' </summary>
    Private Sub ClassGridSave()

        For i = 0 To 255

            Dim ClaNum As String = i.ToString("000")
            Dim ClaChk As Boolean = CBool(ClaGrd(0, i).Value)
            ' Check state is written for classes 0 to 18 always, and for higher classes when
            ' checked or when a checked state is already stored.
            If i < 19 Or ClaChk OrElse SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Chk" & ClaNum, False) Then SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Chk" & ClaNum, ClaChk)

            Dim ClaLay As String = ClaGrd(2, i).Value
            ' A layer is stored when it differs from the default and is not DefPoints, ignoring
            ' case, or when it differs from a value already stored.
            If (ClaLay.ToUpper <> "DEFPOINTS" AndAlso ClaLay.ToUpper <> ClassGridLayer(i).ToUpper) OrElse SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Lay" & ClaNum, ClaLay) <> ClaLay Then SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Lay" & ClaNum, ClaLay)

            Dim ClaCol As String = ClaGrd(3, i).Value
            ' Color 253, the Case Else default of ClassGridColor, is written only to replace a
            ' different stored color. Classes with their own default color always write it.
            If ClaCol <> "253" OrElse SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Col" & ClaNum, ClaCol) <> ClaCol Then SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Col" & ClaNum, ClaCol)

        Next

    End Sub

    ''' <summary>
    ''' Classes 2 to 6, 9 and 12 have their own default color; every other class, 0 included, gets
    ''' 253, which ClassGridSave treats as the value not worth storing.
    ''' </summary>
    Private Function ClassGridColor(ClaInd As Integer) As Integer

        Select Case ClaInd
            'Classes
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
    ''' Classes 1 to 18 get a named layer; class 0 and classes 19 to 255 fall back to DefPoints,
    ''' which ClassGridSave never stores on its own.
    ''' </summary>
    Private Function ClassGridLayer(ClaInd As Integer) As String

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
    ''' Classes 0 to 22 have their own names; from 23 to 255 every row is labelled "Reserved", so
    ''' the grid shows "23 Reserved", "24 Reserved" and so on.
    ''' </summary>
    Private Function ClassGridName(ClaInd As Integer) As String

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

    ''' <summary>
    ''' Writes the current-file bar only on a change of whole percent, so a file of a million kept
    ''' points causes at most about a hundred control updates.
    ''' </summary>
    Private Sub UpdatePerc(CurPer As Int16)

        'Update UI
        If CurPer <> LstPer Then
            SupGenForms.SetValue(CurPro, CurPer)
            LstPer = CurPer
        End If

    End Sub

End Class
