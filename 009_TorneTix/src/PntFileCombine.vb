''' <summary>
''' Merges several survey point files into one output file, reading them in the order listed in the
''' grid. Each grid row holds a file name and its folder. Rows are added through a multi-select open
''' dialog and can be reordered or reversed with the order buttons. Because later files overwrite
''' earlier ones, the grid order decides which coordinates survive when a point number repeats.
''' Accept builds one list keyed by point number and writes it once at the end, while typing or
''' picking an output path selects the export format whose text contains the path's extension.
''' </summary>
Public Class PntFileCombine
    'Support for Launching Help
    Private ObjKey As String = "PntFilCmb"

    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
        If IsValid(OutFil.Text) Then
            Dim CurPntLst As New List(Of SurveyPoint), NewPntLst As List(Of SurveyPoint)
            Dim CurFilStr, OutFilStr As String
            OutFilStr = OutFil.Text
            With PrcGrd
                For I As Integer = 0 To .Rows.Count - 1
                    .FirstDisplayedScrollingRowIndex = I
                    .Rows(I).Selected = True
                    ' Column 1 holds the folder with its trailing backslash and column 0 the file
                    ' name, so joining them in that order gives the full path.
                    CurFilStr = CStr(.Item(1, I).Value & .Item(0, I).Value)
                    StaFrm.Text = "Reading File [" & CurFilStr & "]"
                    NewPntLst = PntFileRead(CurFilStr)
                    If NewPntLst.Count > 0 Then 'Points were read, add to list
                        For J As Integer = 0 To NewPntLst.Count - 1
                            Dim FndPnt As Boolean = False
                            If CurPntLst.Count > 0 Then 'Search for existing point in current list
                                ' Linear search by point number. A match takes the newer
                                ' coordinates and descriptions in place, so the point keeps the
                                ' position where it was first seen but the last file read wins. A
                                ' point repeated inside one file is handled the same way, since
                                ' points already added from that file are in the list.
                                For K As Integer = 0 To CurPntLst.Count - 1
                                    If CurPntLst.Item(K).Point = NewPntLst.Item(J).Point Then
                                        CurPntLst.Item(K).Northing = NewPntLst.Item(J).Northing
                                        CurPntLst.Item(K).Easting = NewPntLst.Item(J).Easting
                                        CurPntLst.Item(K).Elevation = NewPntLst.Item(J).Elevation
                                        CurPntLst.Item(K).RawDescription = NewPntLst.Item(J).RawDescription
                                        CurPntLst.Item(K).FullDescription = NewPntLst.Item(J).FullDescription
                                        FndPnt = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Only points whose number is not yet in the list are appended, so the
                            ' output holds each point number once.
                            If Not FndPnt Then
                                CurPntLst.Add(NewPntLst.Item(J))
                            End If
                        Next J
                    Else
                        ' A file that yields no points is reported and skipped, and the merge
                        ' carries on with the next row.
                        EchoString(SupExtEditor.ActEdt, "Error Reading [" & CurFilStr & "]", True)
                    End If
                    ' Progress is worked out before the row counts as done, so with 4 rows it
                    ' shows 0, 25, 50 and 75.
                    SetValue(OvrPro, CInt(I / .Rows.Count * 100))
                    DoEvents()
                Next I
                Me.Close()
                StaFrm.Text = "Writing File [" & OutFilStr & "]"
                If Not PntFileWrite(OutFilStr, CurPntLst) Then
                    MsgBox("Error Writing File", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "MapWorks")
                End If
            End With
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub OrdTop_Click(sender As System.Object, e As System.EventArgs) Handles OrdTop.Click
        MoveRowsToTop(PrcGrd)
    End Sub

    Private Sub OrdMup_Click(sender As System.Object, e As System.EventArgs) Handles OrdMup.Click
        MoveRowsUp(PrcGrd)
    End Sub

    Private Sub OrdMdn_Click(sender As System.Object, e As System.EventArgs) Handles OrdMdn.Click
        MoveRowsDown(PrcGrd)
    End Sub

    Private Sub OrdBot_Click(sender As System.Object, e As System.EventArgs) Handles OrdBot.Click
        MoveRowsToBottom(PrcGrd)
    End Sub

    Private Sub OrdRev_Click(sender As Object, e As EventArgs) Handles OrdRev.Click
        ' Files are read top to bottom and later ones win, so this turns the precedence round.
        With PrcGrd
            ' The placeholder row for new entries is left out of the count, so it stays at the
            ' bottom and is never moved.
            Dim RowCnt As Integer = .Rows.Count - If(.AllowUserToAddRows, 1, 0)
            ' Each pass moves the current last data row into slot I. For A, B, C this gives C, A,
            ' B and then C, B, A. With fewer than two rows the loop does not run.
            For I As Integer = 0 To RowCnt - 2
                Dim CurRow As DataGridViewRow = .Rows(RowCnt - 1)
                .Rows.Remove(CurRow)
                .Rows.Insert(I, CurRow)
            Next I
        End With
    End Sub

    Private Sub OutFil_TextChanged(sender As Object, e As EventArgs) Handles OutFil.TextChanged
        Dim OutExt As String = IO.Path.GetExtension(OutFil.Text).ToUpper
        With ExpFmt
            For I As Int16 = 0 To .Items.Count - 1
                ' An empty extension matches nothing, so the format list is left as it was.
                ' Otherwise the first item whose uppercased text contains the extension is chosen.
                If OutExt.Length > 0 AndAlso .Items.Item(I).ToString.ToUpper.Contains(OutExt) Then
                    .SelectedIndex = I
                    Exit For
                End If
            Next I
        End With
    End Sub

    Private Sub OutSel_Click(sender As System.Object, e As System.EventArgs) Handles OutSel.Click
        Dim FilDlg As New SaveFileDialog
        FilDlg.Filter = ExtFilters(PntExportFilters)
        FilDlg.Title = "Select Output File"
        If FilDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Setting the text raises TextChanged, which then picks the matching export format.
            OutFil.Text = FilDlg.FileName
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(SupExtEditor.ActEdt) Then
            SetDark(Me)
        End If
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ExpFmt.Items.AddRange(PntExportFilters.ToArray)
        ' The form starts on the first export format, so the export filter list needs at least one
        ' entry.
        ExpFmt.Text = CStr(ExpFmt.Items.Item(0))
        Cancel.Focus()
        DoEvents()
    End Sub

    Private Sub PrcAdd_Click(sender As Object, e As EventArgs) Handles PrcAdd.Click
        Dim FilDlg As New OpenFileDialog
        FilDlg.Filter = ExtFilters(PntImportFilters)
        FilDlg.Title = "Select Data Files"
        FilDlg.Multiselect = True
        If FilDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim FilPth, FilNam As String
            For Each FilStr As String In FilDlg.FileNames
                ' The trailing backslash is kept on the folder so that Accept can join folder and
                ' name directly.
                FilPth = IO.Path.GetDirectoryName(FilStr) & "\"
                FilNam = IO.Path.GetFileName(FilStr)
                PrcGrd.Rows.Add(FilNam, FilPth)
            Next
        End If
        Accept.Focus()
    End Sub

    Private Sub PrcClear_Click(sender As Object, e As EventArgs) Handles PrcClr.Click
        PrcGrd.Rows.Clear()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ' The fixed key tells the shared help routine which help topic belongs to this form.
        ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
End Class
