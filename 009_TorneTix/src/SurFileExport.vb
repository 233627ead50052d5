' Lets the user export chosen TIN and grid surfaces from the active drawing to files in one
' folder, each list with its own output format. On load it fills the two surface lists from
' Surfaces.GetNameDict inside a transaction, restores the last format choices from the registry
' and defaults the folder to the drawing's path. On closing it saves the format indexes back.
' Accept checks the folder and the selection, then exports every selected surface under one
' transaction, naming each file after the surface with the extension taken from the format text
' and reporting progress and per-surface errors on the command line.
Imports Teigha.DatabaseServices

Public Class SurFileExport
    ''' <summary>
    ''' Registry sub key for this form's saved format indexes, and the topic passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "SurFilExp"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(FolNam.Text) Then

            ' Adds a trailing backslash so plain concatenation builds the file path: folder
            ' "D:\Data", surface "Ground" and extension "abc" give "D:\Data\Ground.abc". The text
            ' box itself is changed, even when the selection check below then fails.
            FolNam.Text &= IIf(FolNam.Text.EndsWith("\"), "", "\")

            If TinLst.SelectedItems.Count + GrdLst.SelectedItems.Count > 0 Then

                ' One transaction spans both export loops and is committed only after all of them.
                ' A failed export does not end the loop or skip the commit.
                Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                    If TinLst.SelectedItems.Count > 0 Then

                        ' The format option and the extension are worked out once from the chosen
                        ' filter text and shared by every TIN in the loop.
                        Dim FmtOpt As Integer = TinSupport.TinOutputOption(TinFmt.Text)
                        Dim FmtExt As String = FilterExt(TinFmt.Text)

                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "TIN Surfaces", TinLst.SelectedItems.Count)

                        For Each Sur As String In TinLst.SelectedItems
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing TIN (" & Sur & ") ...", True)
                            Dim ExpNam As String = FolNam.Text & Sur & "." & FmtExt
                            ' When Export returns False the error is only echoed. The progress
                            ' bump below still runs, so the bumps match the count given to
                            ' ProgressInit.
                            If Not Surfaces.Export(Sur, ExpNam, FmtOpt) Then
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Exporting (" & Sur & ")", True)
                            End If
                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                        Next

                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    End If

                    If GrdLst.SelectedItems.Count > 0 Then

                        ' The grid pass repeats the TIN pass with its own format list and progress
                        ' run, and it follows the TIN pass.
                        Dim FmtOpt As Integer = GridSupport.GrdOutputOption(GrdFmt.Text)
                        Dim FmtExt As String = FilterExt(GrdFmt.Text)

                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "GRID Surfaces", GrdLst.SelectedItems.Count)

                        For Each Sur As String In GrdLst.SelectedItems
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Grid (" & Sur & ") ...", True)
                            Dim ExpNam As String = FolNam.Text & Sur & "." & FmtExt
                            If Not Surfaces.Export(Sur, ExpNam, FmtOpt) Then
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Exporting (" & Sur & ")", True)
                            End If
                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                        Next

                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    End If

                    Trans.Commit()

                End Using

                ' The form closes only after exporting. When either check fails, a message is
                ' shown and the form stays open.
                Me.Close()

            Else
                MsgBox("No Surfaces Selected", vbExclamation, Me.Text)
            End If
        Else
            MsgBox("Output Folder Error", vbExclamation, Me.Text)
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FolSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click

        Using Dialog As New FolderBrowserDialog

            Dialog.Description = "Select Folder"
            Dialog.ShowNewFolderButton = False

            If FolNam.Text.Length > 0 Then
                Dialog.SelectedPath = FolNam.Text
            End If

            If Dialog.ShowDialog = DialogResult.OK Then
                FolNam.Text = Dialog.SelectedPath
            End If

        End Using

    End Sub

    Private Sub GrdAll_Click(sender As Object, e As EventArgs) Handles GrdAll.Click
        ' Selects each grid surface in turn. The None button clears them the same way.
        For X As Integer = 0 To GrdLst.Items.Count - 1
            GrdLst.SetSelected(X, True)
        Next
    End Sub

    Private Sub GrdNon_Click(sender As Object, e As EventArgs) Handles GrdNon.Click
        For X As Integer = 0 To GrdLst.Items.Count - 1
            GrdLst.SetSelected(X, False)
        Next
    End Sub

    Private Sub GrdSel_Click(sender As Object, e As EventArgs) Handles GrdSel.Click

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' The indexes saved here are read back in Load the next time the form opens.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TinInd", TinFmt.SelectedIndex)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrdInd", GrdFmt.SelectedIndex)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            SupExtControls.SetDark(Me)
        End If

        If Not Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ' When nothing is stored yet, the first format (index 0) is used.
        Dim TinInd As Integer = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TinInd", 0)
        Dim GrdInd As Integer = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrdInd", 0)

        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            ' GetNameDict maps each surface name to its type text. Only "TIN" and "GRID" entries
            ' are listed, and any other type is left out.
            For Each Item As KeyValuePair(Of String, String) In Surfaces.GetNameDict
                If Item.Value = "TIN" Then
                    TinLst.Items.Add(Item.Key)
                ElseIf Item.Value = "GRID" Then
                    GrdLst.Items.Add(Item.Key)
                End If
            Next

            Trans.Commit()

        End Using

        TinFmt.Items.AddRange(TinSupport.TinExportFilters.ToArray)
        ' A stored index past the end of the current filter list falls back to 0. For example, a
        ' stored 4 with three filters selects the first one.
        TinFmt.SelectedIndex = IIf(TinInd < TinFmt.Items.Count, TinInd, 0)

        GrdFmt.Items.AddRange(GridSupport.GrdExportFilters.ToArray)
        GrdFmt.SelectedIndex = IIf(GrdInd < GrdFmt.Items.Count, GrdInd, 0)

        ' Lets the form's KeyDown handler see Escape before the focused control does.
        Me.KeyPreview = True

        If Debugger.IsAttached Then
            FolNam.Text = "D:\UserData"
        Else
            ' The output folder starts as the drawing's folder. Under a debugger a fixed folder is
            ' used instead.
            FolNam.Text = SupExtEditor.DwgPath(SupExtEditor.ActEdt)
        End If

        TinSel.Enabled = False
        GrdSel.Enabled = False

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Shown runs after Load has filled the lists. With no surfaces, Accept is disabled and
        ' only Cancel or Escape remain.
        If TinLst.Items.Count + GrdLst.Items.Count = 0 Then
            MsgBox("Drawing Contains No Surfaces", vbExclamation, Me.Text)
            Accept.Enabled = False
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TinAll_Click(sender As Object, e As EventArgs) Handles TinAll.Click
        For X As Integer = 0 To TinLst.Items.Count - 1
            TinLst.SetSelected(X, True)
        Next
    End Sub

    Private Sub TinNon_Click(sender As Object, e As EventArgs) Handles TinNon.Click
        For X As Integer = 0 To TinLst.Items.Count - 1
            TinLst.SetSelected(X, False)
        Next
    End Sub

    Private Sub TinSel_Click(sender As Object, e As EventArgs) Handles TinSel.Click

    End Sub

    Private Function FilterExt(FltStr As String) As String
        Dim Index As Integer = FltStr.IndexOf("(")
        ' Expects filter text of the form "Name (*.abc)" and takes what stands between "(*."
        ' and ")". For "Name (*.abc)" the "(" is at 5, so Substring(8, 3) gives "abc".
        Return FltStr.Substring(Index + 3, FltStr.IndexOf(")") - Index - 3)
    End Function

End Class
