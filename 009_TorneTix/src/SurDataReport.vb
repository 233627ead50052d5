Imports Teigha.DatabaseServices

''' <summary>
''' Lists the statistics of one surface of the drawing (Surfaces.GetStatDict) and writes them to
''' a text report.
''' </summary>
Public Class SurDataReport

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SurDatRep"
    ''' <summary>
    ''' Stays True while MainForm_Load sets ExtSta and SurNam, so the two change handlers skip
    ''' ReportFill during loading. It is cleared just before the one explicit ReportFill at the end
    ''' of the load, so the grid is filled once.
    ''' </summary>
    Dim IsInit As Boolean = True

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' The report needs a surface with statistics and a file to write.
        If ResGrd.RowCount = 0 Then
            MsgBox("No Surface Statistics", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If SupExtStrings.IsValid(FilNam.Text) = False Then
            MsgBox("No Report File Designated", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        ' One "Field<TAB>Value" line per statistic, the surface name first.
        Using RepWrt As New IO.StreamWriter(FilNam.Text, False)
            ' The writer was opened with append set to False, so an existing file at this path is
            ' replaced rather than extended.
            RepWrt.WriteLine("Surface Data Report: " & SurNam.Text)
            ' The "F" pattern is the current culture's full date and time, so this line's wording
            ' depends on the machine's locale.
            RepWrt.WriteLine("Created: " & Now.ToString("F"))
            For RowIdx As Integer = 0 To ResGrd.RowCount - 1
                ' Column 0 holds the statistic name and column 1 its value. VB concatenation
                ' treats a Nothing cell as an empty string, so an empty cell writes an empty
                ' field.
                RepWrt.WriteLine(CStr(ResGrd.Item(0, RowIdx).Value) & vbTab & CStr(ResGrd.Item(1, RowIdx).Value))
            Next
        End Using

        ' Runs after the Using block has closed the writer, so the file is complete when the
        ' message appears.
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Report Saved: " & FilNam.Text, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub CpyClp_Click(sender As Object, e As EventArgs) Handles CpyClp.Click
        ' Uses the same tab-separated rows as the report, without its two header lines.
        Dim ClpStr As New System.Text.StringBuilder
        For RowIdx As Integer = 0 To ResGrd.RowCount - 1
            ClpStr.AppendLine(CStr(ResGrd.Item(0, RowIdx).Value) & vbTab & CStr(ResGrd.Item(1, RowIdx).Value))
        Next
        ' With an empty grid the builder stays empty, and the clipboard is left as it was.
        If ClpStr.Length > 0 Then Clipboard.SetText(ClpStr.ToString)
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using FilDlg As New SaveFileDialog
            FilDlg.Filter = "Text Report (*.txt)|*.txt|All Files (*.*)|*.*"
            FilDlg.Title = "Save Surface Report"
            ' Suggests the surface name as the file name, e.g. surface "EG" gives "EG.txt".
            FilDlg.FileName = SurNam.Text & ".txt"
            If FilDlg.ShowDialog = DialogResult.OK Then FilNam.Text = FilDlg.FileName
        End Using
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Report"

    ''' <summary>
    ''' Refills the grid from the chosen surface; extended statistics add the triangle/cell measures.
    ''' </summary>
    Friend Sub ReportFill()

        ' Clearing first means a blank surface name leaves an empty grid, which Accept_Click then
        ' refuses.
        ResGrd.Rows.Clear()
        If SupExtStrings.IsValid(SurNam.Text) = False Then Exit Sub

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' The state of ExtSta chooses plain or extended statistics. The grid rows follow the
            ' order in which the dictionary enumerates its entries.
            Dim StaDic As Dictionary(Of String, String) = Surfaces.GetStatDict(SurNam.Text, ExtSta.Checked)
            For Each StaKvp As KeyValuePair(Of String, String) In StaDic
                ResGrd.Rows.Add(New Object() {StaKvp.Key, StaKvp.Value})
            Next
            ActTrn.Commit()
        End Using

    End Sub

    Private Sub ExtSta_CheckedChanged(sender As Object, e As EventArgs) Handles ExtSta.CheckedChanged
        If IsInit Then Exit Sub
        ReportFill()
    End Sub

    Private Sub SurNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SurNam.SelectedIndexChanged
        If IsInit Then Exit Sub
        ReportFill()
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saved here and read back in MainForm_Load, so the extended choice carries over to the
        ' next opening.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ExtSta", ExtSta.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Setting Checked can raise ExtSta_CheckedChanged, which IsInit turns into a no-op at this
        ' point.
        ExtSta.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ExtSta", False)

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            ' This raises SurNam_SelectedIndexChanged, which is also skipped while IsInit is True.
            If SurNam.Items.Count > 0 Then SurNam.SelectedIndex = 0
            ActTrn.Commit()
        End Using

        IsInit = False
        ReportFill()

    End Sub

#End Region

End Class
