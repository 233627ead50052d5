' Converts a batch of survey point files into one chosen export format. Files picked in a dialog
' are listed in the grid as name and folder. Accept reads each file with PntFileRead and writes
' the points with PntFileWrite, then closes the form. The chosen format index is saved to the
' registry on close and restored on load.
#Region "Imports"

Imports System.IO

#End Region

Public Class PntFileConvert

#Region "Class / Structure Scope Variables"

    ''' <summary>
    ''' Used both as the registry subkey for the saved format and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PntFilCnv"

#End Region

#Region "Class / Structure Form Events"

    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
        If ExpFmt.Text.Length > 0 Then
            If PrcGrd.RowCount > 0 Then
                Dim InpFil As String
                Dim OutFil As String
                ' Takes the three characters before the last one, so "Text (*.txt)" gives "txt"; a
                ' format text shorter than four characters makes Substring throw.
                Dim OutExt As String = ExpFmt.Text.Substring(ExpFmt.Text.Length - 4, 3).ToLower
                ' Both buttons are disabled because DoEvents below still handles clicks, which
                ' could restart or close the form mid-batch.
                Accept.Enabled = False
                Cancel.Enabled = False
                For RowIdx As Integer = 0 To PrcGrd.Rows.Count - 1
                    PrcGrd.FirstDisplayedScrollingRowIndex = RowIdx
                    PrcGrd.Rows(RowIdx).Selected = True
                    ' Column 1 holds the folder with its trailing backslash and column 0 the file
                    ' name, as added in PrcAdd_Click.
                    InpFil = PrcGrd.Item(1, RowIdx).Value & PrcGrd.Item(0, RowIdx).Value
                    OutFil = Path.GetDirectoryName(InpFil) & "\" & Path.GetFileNameWithoutExtension(InpFil) & "." & OutExt
                    StaFrm.Text = "Reading File [" & InpFil & "]"
                    Dim TmpLst As List(Of SurveyPoint) = PntFileRead(InpFil)
                    ' An empty read result writes no output file.
                    If TmpLst.Count > 0 Then
                        StaFrm.Text = "Writing File [" & OutFil & "]"
                        PntFileWrite(OutFil, TmpLst)
                    End If
                    ' Progress is measured before each file, so 4 rows report 0, 25, 50 and 75,
                    ' never 100.
                    SetValue(OvrPro, CInt(RowIdx / PrcGrd.Rows.Count * 100))
                    DoEvents()
                Next
                Me.Close()
            Else
                MsgBox("No Files Selected", vbExclamation, Me.Text)
            End If
        Else
            MsgBox("No Output Format Specified", vbExclamation, Me.Text)
        End If
    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("TaltaZa", ObjKey, "FmtIdx", ExpFmt.SelectedIndex)
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If
        If Not Debugger.IsAttached Then
            Me.Text = "TaltaZa " & Me.Text
        End If
        ExpFmt.Items.AddRange(PntExportFilters.ToArray)
        ' Items must be loaded first so the restored index is valid.
        ExpFmt.SelectedIndex = RegGetValue("TaltaZa", ObjKey, "FmtIdx", 0)
        Me.Cancel.Focus()
    End Sub

    Private Sub PrcAdd_Click(sender As Object, e As System.EventArgs) Handles PrcAdd.Click
        Dim FilDlg As New OpenFileDialog
        FilDlg.Filter = ExtFilters(PntImportFilters)
        FilDlg.Title = "Select Data Files"
        FilDlg.Multiselect = True
        If FilDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim FilPat As String
            Dim FilNam As String
            For Each TmpFil As String In FilDlg.FileNames
                FilPat = Path.GetDirectoryName(TmpFil) & "\"
                FilNam = Path.GetFileName(TmpFil)
                PrcGrd.Rows.Add({FilNam, FilPat})
            Next
        End If
        Me.Accept.Focus()
    End Sub

    Private Sub PrcClear_Click(sender As System.Object, e As System.EventArgs) Handles PrcClear.Click
        PrcGrd.Rows.Clear()
    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

#End Region

End Class
