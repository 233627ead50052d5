Imports Teigha.DatabaseServices

''' <summary>
''' Runs one task on several surfaces of the drawing at once: export each to a file in a folder,
''' redraw its geometry block (TIN surfaces), or remove it.
''' </summary>
Public Class SurMultiProc

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SurMulPrc"

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' Only checked surfaces are processed. Plain highlighting in the list does not count.
        If SurLst.CheckedItems.Count = 0 Then
            MsgBox("No Surfaces Checked", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If PrcExp.Checked Then
            ' The folder and file type are checked only for export. Redraw and remove need
            ' neither.
            If IO.Directory.Exists(OutFol.Text) = False Then
                MsgBox("Output Folder Not Found", MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            End If
            ' The extension is tested as a file name by putting "X" in front of it, e.g. ".mst" is
            ' checked as "X.mst".
            If Surfaces.FileType("X" & OutExt.Text) = "" Then
                MsgBox("Unknown Surface File Type", MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            End If
        End If

        ' The count covers only the surfaces on which the chosen task succeeded, so it can be
        ' lower than the number checked.
        Dim PrcCnt As Integer = ProcessAll()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Surfaces Processed: " & PrcCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FolSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click
        Using FolDlg As New FolderBrowserDialog
            ' The dialog opens at the folder already entered.
            FolDlg.SelectedPath = OutFol.Text
            If FolDlg.ShowDialog = DialogResult.OK Then OutFol.Text = FolDlg.SelectedPath
        End Using
    End Sub

    Private Sub SelAll_Click(sender As Object, e As EventArgs) Handles SelAll.Click
        For ItmIdx As Integer = 0 To SurLst.Items.Count - 1
            SurLst.SetItemChecked(ItmIdx, True)
        Next
    End Sub

    Private Sub SelNon_Click(sender As Object, e As EventArgs) Handles SelNon.Click
        For ItmIdx As Integer = 0 To SurLst.Items.Count - 1
            SurLst.SetItemChecked(ItmIdx, False)
        Next
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Process"

    ''' <summary>
    ''' Returns how many surfaces the task succeeded on. Exported files are named after the
    ''' surface, e.g. folder "C:\Out", surface "EG" and ".mst" give "C:\Out\EG.mst".
    ''' </summary>
    Private Function ProcessAll() As Integer

        Dim PrcCnt As Integer = 0
        Dim NamLst As New List(Of String)
        ' The names are copied into a list first, so the loop works on a fixed set of names.
        For Each ChkItm As Object In SurLst.CheckedItems
            NamLst.Add(CStr(ChkItm))
        Next

        ' The cached surface is dropped so that removed or redrawn surfaces are read afresh.
        Surfaces.Deactivate()
        ' The progress range is the number of surfaces. It advances once per surface whether or
        ' not the task succeeds, and it is stopped after the transaction.
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", NamLst.Count)

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each SurStr As String In NamLst
                ' The options are tested in the order export, draw, remove, and only the first one
                ' that is checked runs. If none is checked, nothing is done and the count stays 0.
                If PrcExp.Checked Then
                    Dim OutNam As String = IO.Path.Combine(OutFol.Text, SurStr & OutExt.Text)
                    If Surfaces.Export(SurStr, OutNam, 0) Then PrcCnt += 1
                ElseIf PrcDrw.Checked Then
                    Dim KeyNam As String = Surfaces.KeyName(SurStr)
                    ' Only keys starting with "TIN[" are redrawn.
                    If KeyNam.StartsWith("TIN[") Then
                        Dim DrwTin As New TinSurface
                        ' DoDrawables runs, and the surface counts, only when LoadTin succeeds.
                        If DrwTin.LoadTin(KeyNam, False) Then
                            DrwTin.DoDrawables()
                            PrcCnt += 1
                        End If
                    End If
                    ' Grids keep no geometry block, so they are skipped here.
                ElseIf PrcDel.Checked Then
                    If Surfaces.Remove(SurStr) Then PrcCnt += 1
                End If
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next
            ' One commit covers every surface in the loop.
            ActTrn.Commit()
        End Using

        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

        Return PrcCnt

    End Function

    ''' <summary>
    ''' The folder, browse button and extension box are enabled only while export is chosen, since
    ''' no other task uses them.
    ''' </summary>
    Private Sub DoPrcGray()
        OutFol.Enabled = PrcExp.Checked
        FolSel.Enabled = PrcExp.Checked
        OutExt.Enabled = PrcExp.Checked
    End Sub

    ''' <summary>
    ''' Only a change to PrcExp is handled, because DoPrcGray depends on PrcExp alone.
    ''' </summary>
    Private Sub PrcExp_CheckedChanged(sender As Object, e As EventArgs) Handles PrcExp.CheckedChanged
        DoPrcGray()
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutFol", OutFol.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutExt", OutExt.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        OutFol.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutFol", "")
        ' The list offers common extensions, but a typed extension is also accepted. Any extension
        ' is checked in Accept_Click.
        OutExt.Items.AddRange(New String() {".mst", ".xml", ".csv", ".dxf", ".ts", ".tn3", ".itf", ".net"})
        OutExt.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutExt", ".mst")
        ' Export is the task selected on every opening. The chosen task is not saved.
        PrcExp.Checked = True

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SurLst.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            ActTrn.Commit()
        End Using

        ' Called directly because setting Checked raises no change event when the value is already
        ' True.
        DoPrcGray()

    End Sub

#End Region

End Class
