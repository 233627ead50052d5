Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports System.Windows.Forms

''' <summary>
''' Editor form that keeps the surface in two forms: SurDat holds the elevations with row 0 at the
''' lowest northing, and WrkGrd shows them with row 0 at the top, so every exchange between them
''' flips the row index.
''' </summary>
Public Class SurGridEdit
    '
    Dim SurFil As String                                                                'Name of saved file
    ''' <summary>
    ''' One instance is reused, so each load imports into the same object and replaces its contents.
    ''' </summary>
    Dim SurObj As New GridFile                                                          'Grid object
    ''' <summary>
    ''' Stays Nothing until a valid file loads; the apply, save and edit handlers index it and
    ''' assume a load has happened.
    ''' </summary>
    Dim SurDat As Double(,) = Nothing                                                   'Elevation data
    '
    Dim ObjKey As String = "SurGrdEdt"                                                  'Grid Viewer Key
    Const FrmTit As String = "MapWorks Grid Editor"
    '
    '---- Handle menu events ----
    '
    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        SupExtDataGrid.Copy(WrkGrd)                                                     'Standard copy
    End Sub
    Private Sub ClpCut_Click(sender As Object, e As EventArgs) Handles ClpCut.Click
        SupExtDataGrid.Cut(WrkGrd)                                                      'Standard cut
    End Sub
    Private Sub ClpPst_Click(sender As Object, e As EventArgs) Handles ClpPst.Click
        SupExtDataGrid.Paste(WrkGrd)                                                    'Standard Paste
    End Sub
    Private Sub Help_Click(sender As Object, e As EventArgs) Handles Help.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)                              'Access specific help system
    End Sub

    Private Sub FacOpt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles FacOpt.SelectedIndexChanged
        ' The value is cleared on every change of operation, so a factor must be re-entered after
        ' switching.
        If FacOpt.Text = "Blank" Then                                                   'On blank
            FacVal.Text = ""                                                            'Clear text
            FacVal.Enabled = False                                                      'Shut off
            FacVal.BackColor = BackColor                                                'Match background
        Else                                                                            'On all else
            FacVal.Text = ""                                                            'Clear text
            FacVal.Enabled = True                                                       'Activate entry
            FacVal.BackColor = SystemColors.Window                                      'Scheme background
        End If
    End Sub
    Private Sub FacPrc_Click(sender As Object, e As EventArgs) Handles FacPrc.Click
        Dim IsCog As Boolean = True                                                     'Assume ready
        If FacOpt.Text <> "Blank" Then                                                  'On content required
            If FacVal.Text = "" Then                                                    'No value case
                IsCog = False
            ElseIf Not IsNumeric(FacVal.Text) Then                                      'On non-numeric value
                MsgBox("Factor value must be numeric!", MsgBoxStyle.Exclamation, Text)  'Inform user
                IsCog = False
            ElseIf FacOpt.Text = "Divide" Then                                          'On divide
                If CDbl(FacVal.Text) = 0.0 Then IsCog = False                           'Can't divide by zero
            End If
        End If
        '
        If IsCog Then                                                                   'On ready
            Dim GenFac As Double = 0.0                                                  'Initialize working factor
            ' Blank leaves the entry empty and disabled, so GenFac stays 0.0 and is not used.
            If FacVal.Text.Length > 0 Then GenFac = CDbl(FacVal.Text)                   'Convert factor value
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", WrkGrd.SelectedCells.Count)
            For Each CurCel As DataGridViewCell In WrkGrd.SelectedCells                 'Loop through selected cells
                ' Display row 0 is the top, or highest northing, so with RowCount 100, display row
                ' 0 maps to data row 99 and display row 99 maps to data row 0.
                Dim CurRow As Integer = SurObj.RowCount - CurCel.RowIndex - 1           'Set working row (flip row order)
                Dim CurCol As Integer = CurCel.ColumnIndex                              'Set working column
                If FacOpt.Text = "Blank" Then                                           'On blank
                    SurDat(CurRow, CurCol) = SurObj.NullValue                           'Re-assign null
                    CurCel.Value = ""                                                   'Display null value
                ElseIf FacOpt.Text = "Set" Then                                         'On set
                    SurDat(CurRow, CurCol) = GenFac                                     'Assign factor directly
                    CurCel.Value = SurDat(CurRow, CurCol)                               'Display new value
                ElseIf SurDat(CurRow, CurCol) <> SurObj.NullValue Then                  'On actionable cell
                    Select Case FacOpt.Text
                        Case "Add"                                                      'On add
                            SurDat(CurRow, CurCol) += GenFac                            'Add modifier
                        Case "Subtract"                                                 'On subtract
                            SurDat(CurRow, CurCol) -= GenFac                            'Subtract modifier
                        Case "Multiply"                                                 'On multiple
                            SurDat(CurRow, CurCol) *= GenFac                            'Multiply modifier
                        Case "Divide"                                                   'On divide
                            SurDat(CurRow, CurCol) /= GenFac                            'Divide modifier
                        Case "Invert"                                                   'On invert
                            SurDat(CurRow, CurCol) = SupGenDouble.Inverted(SurDat(CurRow, CurCol))   'Invert
                    End Select
                    CurCel.Value = SurDat(CurRow, CurCol)                               'Display new value
                End If
                ' Every selected cell is flagged red, including null cells that the arithmetic
                ' skipped.
                CurCel.Style.ForeColor = System.Drawing.Color.Red                                      'Assign red forecolor
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
        End If
    End Sub
    Private Sub FilLod_Click(sender As Object, e As EventArgs) Handles FilLod.Click
        Dim FilDlg As New OpenFileDialog                                                'Instantiate file dialog
        FilDlg.Filter = SupExtStrings.ExtFilters(GridSupport.GrdImportFilters())       'Assign file filters
        FilDlg.Title = "Open Source File"                                               'Assign display title
        If FilDlg.ShowDialog = DialogResult.OK Then                                     'On selection made
            SurFil = FilDlg.FileName                                                    'Assign file name
            SurObj.Import(SurFil, False)                                                'Assign surface from file to object
            If SurObj.IsValid Then                                                      'On valid surface object
                SurDat = SurObj.Elevations                                              'Copy elevation matrix
                Text = "MapWorks Grid Editor [" & SurFil & "]"                          'Assign form caption
                HorCrd.Text = SurObj.Extents.MinPoint.X.ToString("F2")                  'Display easting
                VerCrd.Text = SurObj.Extents.MinPoint.Y.ToString("F2")                  'Display northing
                NumRow.Text = SurObj.RowCount                                           'Display # rows
                NumCol.Text = SurObj.ColumnCount                                        'Display # columns
                CelHgt.Text = SurObj.CellHeight.ToString("F2")                          'Display cell height
                CelWid.Text = SurObj.CellWidth.ToString("F2")                           'Display cell width
                NulVal.Text = SurObj.NullValue.ToString("F2")                           'Display Null value
                WrkGrd.Rows.Clear()                                                     'Clear grid object
                WrkGrd.Columns.Clear()                                                  'Clear column headers
                ' Scroll bars, layout and column autosizing are held off while cells are filled,
                ' so widths are worked out once at the end instead of after each added cell.
                WrkGrd.ScrollBars = ScrollBars.None                                     'Blank to scroll
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Filling: ", SurObj.RowCount)
                WrkGrd.SuspendLayout()                                                  'Suspend layout for visual stability
                WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None       'Turn off autosize column logic 
                For CurCol As Integer = 0 To SurObj.ColumnCount - 1                     'Run through columns
                    WrkGrd.Columns.Add("_" & CurCol.ToString, (CurCol + 1).ToString)    'Add columns with default headers
                Next
                ' Adds all rows in one call before the per-cell fill.
                WrkGrd.Rows.Add(SurObj.RowCount)                                        'Add row capacity
                For CurRow As Integer = 0 To SurObj.RowCount - 1                        'Run through rows
                    ' Headers number display rows from the top, so header 1 labels the last data
                    ' row, not data row 0.
                    WrkGrd.Rows(CurRow).HeaderCell.Value = (CurRow + 1).ToString        'Give readable row header
                    WrkGrd.Rows(CurRow).HeaderCell.Style.Alignment = _
                        DataGridViewContentAlignment.MiddleRight                        'Right align text in row headers
                    For CurCol As Integer = 0 To SurObj.ColumnCount - 1                 'Run through columns
                        ' Null cells are left empty in the table, and Blank writes an empty string
                        ' to match.
                        If SurDat(CurRow, CurCol) <> SurObj.NullValue Then              ' for anything better than Null
                            ' Same flip as in apply and edit: data row CurRow goes to display row
                            ' RowCount - CurRow - 1, so the highest northing is shown first.
                            WrkGrd.Item(CurCol, SurObj.RowCount - CurRow - 1).Value = SurDat(CurRow, CurCol)
                        End If
                    Next
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)                      'Advance progress
                Next
                WrkGrd.ScrollBars = ScrollBars.Both                                     'Restore scroll bars
                ' Sets display only: cells show three decimals, but the stored doubles keep full
                ' precision.
                WrkGrd.DefaultCellStyle.Format = "F3"                                   'Digit standard for display
                WrkGrd.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight    'Text alignment for cell
                WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells   'Update column width
                WrkGrd.ResumeLayout()                                                   'Resume auto layout
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                WrkGrd.Focus()                                                          'Hand off to control
            End If
        End If
    End Sub
    Private Sub FilSav_Click(sender As Object, e As EventArgs) Handles FilSav.Click
        Dim FilDlg As New SaveFileDialog                                                'Instantiate file dialog
        FilDlg.Filter = SupExtStrings.ExtFilters(GridSupport.GrdExportFilters())       'Assign file filters
        If SurDat Is Nothing Then Exit Sub                                              'Nothing loaded to save
        FilDlg.Title = "Specify Target File"                                            'Assign display title
        ' The dialog opens on the last loaded or saved name.
        FilDlg.FileName = SurFil                                                        'Point to original file name
        If FilDlg.ShowDialog = DialogResult.OK Then                                     'On selection made
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating: ", WrkGrd.RowCount)
            ' The range covers only non-null cells. If every cell is null, MaxValue and MinValue
            ' are passed on unchanged as the range.
            Dim CurMin As Double = Double.MaxValue                                      'Initialize current minimum
            Dim CurMax As Double = Double.MinValue                                      'Initialze current maximum
            For rInd As UInteger = 0 To SurObj.RowCount - 1 Step 1                      'Cycle through rows
                For cInd As UInteger = 0 To SurObj.ColumnCount - 1 Step 1               'Cycle through columns
                    If SurDat(rInd, cInd) <> SurObj.NullValue Then                      'For only non-null cells
                        CurMin = Math.Min(CurMin, SurDat(rInd, cInd))                   'Track minimum
                        CurMax = Math.Max(CurMax, SurDat(rInd, cInd))                   'Track maximum
                    End If
                Next
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            ' The range is taken from SurDat before the matrix is handed back, so it reflects
            ' every edit and applied factor.
            SurObj.SetElevRange(CurMin, CurMax)                                         'Update elevation range
            SurObj.Elevations = SurDat                                                  'Reassign matrix to object
            SurFil = FilDlg.FileName                                                    'Store new file name
            ' The output format follows the filter chosen in the dialog, not the typed extension.
            Dim FilOpt As Integer = GridSupport.GrdOutputOption(SupGenForms.FilterString(FilDlg))   'Ascertain applied filter
            If Not SurObj.Export(SurFil, FilOpt) Then                                   'Unable to Write file
                MsgBox("Error Creating File!", MsgBoxStyle.Critical, Text)              'Inform user
            End If
            Text = "MapWorks Grid Editor [" & SurFil & "]"                              'Assign form caption
        End If
    End Sub
    '
    '---- Handle form events ----
    '
    Private Sub SurGridEdit_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' After this the form no longer holds the grid object, so no handler that reads SurObj may
        ' run once closing has begun.
        SurObj = Nothing                                                                'Clear temporary grid
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)  'Use dark them on indication
        ' The brand prefix is added only when no debugger is attached.
        If Not System.Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text    'Add brand to release
    End Sub
    '
    '---- Handle data events ----
    '
    Private Sub TblExl_Click(sender As Object, e As EventArgs) Handles TblExl.Click
        SupExtDataGrid.SendToExcel(WrkGrd, False)                                       'Standard logic
    End Sub
    Private Sub TblPrt_Click(sender As Object, e As EventArgs) Handles TblPrt.Click
        SupExtDataGrid.SendToBrowser(WrkGrd)                                            'Standard logic
    End Sub
    Private Sub TblTbl_Click(sender As Object, e As EventArgs) Handles TblTbl.Click
        SupExtDataGrid.SendToTable(WrkGrd)                                              'Standard logic
    End Sub
    Private Sub TblWrd_Click(sender As Object, e As EventArgs) Handles TblWrd.Click
        SupExtDataGrid.SendToWord(WrkGrd, False)                                        'Standard logic
    End Sub
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit
        WrkGrd.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = System.Drawing.Color.Red              'Flagging modified value
        ' The red flag is set first, then the edited value is stored at the flipped data row, so
        ' table and matrix stay in step.
        Dim CelVal As Object = WrkGrd.Item(e.ColumnIndex, e.RowIndex).Value
        If IsNumeric(CelVal) Then                                                       'On numeric entry
            SurDat(SurObj.RowCount - e.RowIndex - 1, e.ColumnIndex) = CDbl(CelVal)
        Else                                                                            'On empty or non-numeric entry
            SurDat(SurObj.RowCount - e.RowIndex - 1, e.ColumnIndex) = SurObj.NullValue  'Re-assign null
            WrkGrd.Item(e.ColumnIndex, e.RowIndex).Value = ""                           'Display null value
        End If
    End Sub
    Private Sub WrkGrd_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEnter
        ' The row is flipped back to data order before scaling. For example, with MinPoint.Y 1000,
        ' CellHeight 10 and RowCount 50, display row 0 gives 1000 + 49 * 10 = 1490.
        Dim CelNor As String = Format(SurObj.MinPoint.Y + _
                                      (SurObj.RowCount - e.RowIndex - 1) * SurObj.CellHeight, _
                                      "#,###,##0.00")                                   'Assemble northing
        ' Columns are not flipped. For example, with MinPoint.X 200 and CellWidth 5, column 3
        ' gives 200 + 3 * 5 = 215.
        Dim CelEas As String = Format(SurObj.MinPoint.X + _
                                      (e.ColumnIndex - 0) * SurObj.CellWidth, _
                                      "#,###,##0.00")                                   'Assemble easting
        CurPos.Text = "N:" & CelNor & "  E:" & CelEas                                   'Report northing & easting
    End Sub
End Class
