' Imports survey points from a user-built list of point files into the active drawing. Files are
' added to the grid through an open-file dialog and reordered with the toolbar. Clicking Accept
' reads them top to bottom inside one transaction. Each point can be filtered by a coordinate
' window, a number range list and a description pattern, then renumbered or given a fixed
' elevation, and each file's surviving points are posted as a batch to a point group. Checkbox
' settings are restored from the registry on Load and saved on closing under ObjKey.
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Public Class PntFileImport
    ''' <summary>
    ''' Registry subkey for the saved settings, and the topic key passed to the help call.
    ''' </summary>
    Private ObjKey As String = "PntFilImp"
    ''' <summary>
    ''' Stays True until Load finishes. Restoring GrpFil in Load can fire GrpFil_CheckedChanged, and
    ''' this flag keeps that handler from overwriting PntGrp.Text before the group names are loaded.
    ''' </summary>
    Private IsInit As Boolean = True
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If PrcGrd.RowCount > 0 Then
            Dim exc As Integer = 0
            ' ext collects the bounds of all posted points for the final zoom. flt is the filter
            ' window, and only bounds whose text box is non-empty are set on it.
            Dim ext As New Extents3d
            Dim flt As New Extents3d
            ' Defaults to the group typed or chosen in the combo. When GrpFil is checked, each
            ' file replaces it with that file's name.
            Dim pgn As String = PntGrp.Text
            Dim pts As New List(Of SurveyPoint)
            'Set Flag of Placement Only if Point is Inside the Window
            If (NorMin.Text.Length > 0) Then SupExtExtents3d.SetMinY(flt, SupExtStrings.ToDouble(NorMin.Text))
            If (NorMax.Text.Length > 0) Then SupExtExtents3d.SetMaxY(flt, SupExtStrings.ToDouble(NorMax.Text))
            If (EasMin.Text.Length > 0) Then SupExtExtents3d.SetMinX(flt, SupExtStrings.ToDouble(EasMin.Text))
            If (EasMax.Text.Length > 0) Then SupExtExtents3d.SetMaxX(flt, SupExtStrings.ToDouble(EasMax.Text))
            If (ElvMin.Text.Length > 0) Then SupExtExtents3d.SetMinZ(flt, SupExtStrings.ToDouble(ElvMin.Text))
            If (ElvMax.Text.Length > 0) Then SupExtExtents3d.SetMaxZ(flt, SupExtStrings.ToDouble(ElvMax.Text))
            'Import The Points
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... ", False)
            ' Pumps messages so the echoed prompt shows before the long loop starts.
            SupGenSystem.DoEvents()
            Using dbt = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For i = 0 To PrcGrd.Rows.Count - 1
                    ' Scrolling to and selecting the current row shows progress in the grid.
                    PrcGrd.FirstDisplayedScrollingRowIndex = i
                    PrcGrd.Rows.Item(i).Selected = True
                    ' TbrOpn stores the file name in column 0 and the directory, with a trailing
                    ' backslash, in column 1, so joining them gives the full path.
                    Dim fyl As String = PrcGrd.Item(1, i).Value & PrcGrd.Item(0, i).Value
                    Dim tmp = PointSupport.PntFileRead(fyl)
                    ' For example, "C:\Data\Site1.txt" posts to the group "Site1".
                    If (GrpFil.Checked) Then pgn = IO.Path.GetFileNameWithoutExtension(fyl)
                    'Evaluate The Coordinates As Needed and Post the Points     
                    If tmp.Count > 0 Then
                        For Each pnd As SurveyPoint In tmp
                            ' Starts True, so when MatApp is unchecked every point read from the
                            ' file is accepted.
                            Dim tmf As Boolean = True
                            If (MatApp.Checked = True) Then
                                'Evaluate Extents and Description
                                tmf = SupExtExtents3d.Encloses(flt, pnd.Location, False)
                                'Evaluate Number Range List
                                If (NumRng.Text.Length > 0) Then 
                                    ' A point passes only if its number equals one entry of the
                                    ' expanded range list, ignoring case.
                                    Dim mls = Points.RangeList(NumRng.Text)
                                    Dim tms As Boolean = False
                                    For j = 0 To mls.Count - 1
                                        If (mls(j).ToUpper = pnd.Point.ToUpper) Then
                                            tms = True
                                            Exit For
                                        End If
                                    Next
                                    ' The range test narrows the window result and cannot widen
                                    ' it.
                                    tmf = tmf And tms
                                End If
                                If (DesLik.Text.Length > 0) Then
                                    ' Points with an empty description skip the pattern test and
                                    ' keep the result of the other filters.
                                    If pnd.RawDescription.Length > 0 Then 
                                        ' Uses VB Like syntax, so "TREE*" matches "TREE OAK".
                                        tmf = tmf And (pnd.RawDescription Like DesLik.Text)
                                    End If
                                End If
                            End If
                            'Make Modifications
                            If (tmf = True) Then
                                If (AddNum.Text.Length > 0) Then
                                    ' Non-numeric point names are left unchanged. For example,
                                    ' point "105" with AddNum "1000" becomes 1105.
                                    If IsNumeric(pnd.Point) Then
                                        pnd.Point = SupExtStrings.ToInteger(pnd.Point) + SupExtStrings.ToInteger(AddNum.Text)
                                    End If
                                End If
                                ' The elevation override applies only when the text parses as a
                                ' number.
                                If (IsNumeric(FltElv.Text) = True) Then pnd.Elevation = SupExtStrings.ToDouble(FltElv.Text)
                                'Add The Points
                                pts.Add(pnd)
                            End If
                        Next
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Reading [" & fyl & "]", True)
                    End If
                    ' Points are posted per file so each file can go to its own group. The list is
                    ' then replaced so the next file starts empty.
                    If (pts.Count > 0) Then
                        'Post The Points
                        Points.Add(pts, ExiIgn.Checked, pgn)
                        ' exc is zero only before the first posted batch, so ext is seeded from
                        ' that batch's first point, and later batches only extend it.
                        If exc = 0 Then ext = New Extents3d(pts(0).Location, pts(0).Location)
                        For Each pnt As SurveyPoint In pts
                            ext.AddPoint(pnt.Location)
                        Next
                        ' Running total of posted points, which decides the final message.
                        exc += pts.Count
                        pts = New List(Of SurveyPoint)
                    End If
                Next
                ' The transaction is committed before zooming to the posted extents.
                dbt.Commit()
                If (ZomRes.Checked = True) Then SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, ext.MinPoint, ext.MaxPoint, 0.05F)
            End Using
            If exc > 0 Then
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... Done.", True)
                SupGenSystem.DoEvents()
            Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting ... No Qualifying Points Found !!!", True)
                SupGenSystem.DoEvents()
            End If
            ' The form closes after processing whether or not any point was posted.
            Me.Close()
        Else
            ' Shown when the grid holds no rows.
            MsgBox("No Files To Process", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub GrpFil_CheckedChanged(sender As Object, e As EventArgs) Handles GrpFil.CheckedChanged
        PntGrp.Enabled = Not GrpFil.Checked
        ' With GrpFil checked, group names come from file names, so the combo is greyed out and
        ' its selection cleared.
        PntGrp.BackColor = IIf(GrpFil.Checked = True, SystemColors.Control, SystemColors.Window)
        PntGrp.SelectedIndex = If(GrpFil.Checked = True OrElse PntGrp.Items.Count = 0, -1, 0)
        ' Skipped during Load so the saved state does not blank the default group name before the
        ' list is filled.
        If Not IsInit Then PntGrp.Text = If(GrpFil.Checked OrElse PntGrp.Items.Count = 0, "", PntGrp.Items.Item(0))
    End Sub
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' These keys match the reads in MainForm_Load, which supplies the defaults used when a key
        ' is absent.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "MatApp", MatApp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrpFil", GrpFil.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExiUpd", ExiUpd.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExiIgn", ExiIgn.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ZomRes", ZomRes.Checked)
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) = True Then SupExtControls.SetDark(Me)
        ' The product prefix is added to the title only when no debugger is attached.
        If (Debugger.IsAttached = Not True) Then Me.Text = "MapWorks " & Me.Text
        MatApp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "MatApp", False)
        GrpFil.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrpFil", False)
        ExiUpd.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExiUpd", True)
        ExiIgn.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExiIgn", False)
        ZomRes.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ZomRes", True)
        ' Called directly because restoring a value equal to the current one raises no
        ' CheckedChanged event, which would leave the filter controls' enabled state out of step.
        MatApp_CheckedChanged(Nothing, Nothing)
        ' Group names are read inside a transaction that is disposed without a commit.
        Using tr = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim grp = Points.GroupNames
            If grp.Count > 0 Then
                PntGrp.Items.AddRange(grp.ToArray)
                ' With GrpFil checked the combo is left blank, since file names supply the groups.
                If Not GrpFil.Checked Then PntGrp.Text = PntGrp.Items.Item(0)
            End If
        End Using
        IsInit = False
        Cancel.Focus()
    End Sub
    Private Sub MatApp_CheckedChanged(sender As Object, e As EventArgs) Handles MatApp.CheckedChanged
        LblNum.Enabled = MatApp.Checked
        NumRng.Enabled = MatApp.Checked
        LblNmi.Enabled = MatApp.Checked
        NorMin.Enabled = MatApp.Checked
        LblNma.Enabled = MatApp.Checked
        NorMax.Enabled = MatApp.Checked
        LblEmi.Enabled = MatApp.Checked
        EasMin.Enabled = MatApp.Checked
        LblEma.Enabled = MatApp.Checked
        EasMax.Enabled = MatApp.Checked
        LblZmi.Enabled = MatApp.Checked
        ElvMin.Enabled = MatApp.Checked
        LblZma.Enabled = MatApp.Checked
        ElvMax.Enabled = MatApp.Checked
        LblDes.Enabled = MatApp.Checked
        DesLik.Enabled = MatApp.Checked
        WinPik.Enabled = MatApp.Checked
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click
        Dim dlg As New OpenFileDialog() With {
                .Filter = SupExtStrings.ExtFilters(PointSupport.PntImportFilters),
                .Title = "Select Data Files",
                .Multiselect = True
            }
        If (dlg.ShowDialog() = DialogResult.OK) Then
            Dim dir, bse As String
            For Each fyl In dlg.FileNames
                'Define File Chunks
                dir = IO.Path.GetDirectoryName(fyl) & "\"
                bse = System.IO.Path.GetFileName(fyl)
                'Add Row to Grid
                PrcGrd.Rows.Add(bse, dir)
            Next
            ' Accept becomes usable once files are listed, and TbrNew disables it again after
            ' clearing the grid.
            Accept.Enabled = True
        End If
    End Sub
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        PrcGrd.Rows.Clear()
        Accept.Enabled = False
    End Sub
    Private Sub TbrMdn_Click(sender As Object, e As EventArgs) Handles TbrMdn.Click
        SupExtDataGrid.MoveRowsDown(PrcGrd)
    End Sub
    Private Sub TbrMup_Click(sender As Object, e As EventArgs) Handles TbrMup.Click
        SupExtDataGrid.MoveRowsUp(PrcGrd)
    End Sub
    Private Sub TbrTop_Click(sender As Object, e As EventArgs) Handles TbrTop.Click
        SupExtDataGrid.MoveRowsToTop(PrcGrd)
    End Sub
    Private Sub WinPik_Click(sender As Object, e As EventArgs) Handles WinPik.Click
        ' The dialog is hidden so the user can pick points in the drawing.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        'Pick Window Extents
        Dim ptr As PromptPointResult
        Dim ptd As PromptPointOptions
        'Lower Left Corner
        ptd = New PromptPointOptions(vbCrLf & "DS> Lower Left Corner:")
        ptr = SupExtEditor.ActEdt.GetPoint(ptd)
        If ptr.Status = PromptStatus.OK Then
            Dim crn As PromptCornerOptions
            'Upper Right Corner
            crn = New PromptCornerOptions(vbCrLf & "DS> Upper Right Corner:", ptr.Value)
            crn.BasePoint = ptr.Value
            Dim ptx As PromptPointResult = SupExtEditor.ActEdt.GetCorner(crn)
            'Set Values
            If ptx.Status = PromptStatus.OK Then
                ' Boxes are filled only when both picks succeed, and the elevation bounds are left
                ' untouched.
                NorMin.Text = Format(ptr.Value.Y, "0.0000")
                EasMin.Text = Format(ptr.Value.X, "0.0000")
                NorMax.Text = Format(ptx.Value.Y, "0.0000")
                EasMax.Text = Format(ptx.Value.X, "0.0000")
            End If
        End If
        ' The form is shown again on every path, including cancelled prompts.
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
    End Sub
End Class
