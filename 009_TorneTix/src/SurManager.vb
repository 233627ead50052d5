Imports Teigha.DatabaseServices

''' <summary>
''' The surfaces of the drawing in one list: rename, remove, import a surface file or export the
''' chosen surface to one (Surfaces module).
''' </summary>
Public Class SurManager

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SurManDia"

#Region "Buttons"

    ''' <summary>
    ''' Each button on this form acts on the drawing at once, so Accept has nothing left to apply
    ''' and only closes, like Cancel.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using FilDlg As New OpenFileDialog
            ' The TIN and grid import filters are joined with "|" so that one dialog lists both
            ' kinds of file.
            FilDlg.Filter = SupExtStrings.ExtString(TinSupport.TinImportFilters()) & "|" & SupExtStrings.ExtString(GridSupport.GrdImportFilters())
            FilDlg.Title = "Select Surface File"
            ' An unchecked name lets a new path be typed for export. FilNam serves both import and
            ' export, and SurImp_Click checks that the file exists itself.
            FilDlg.CheckFileExists = False
            If FilDlg.ShowDialog = DialogResult.OK Then FilNam.Text = FilDlg.FileName
        End Using
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub SurDel_Click(sender As Object, e As EventArgs) Handles SurDel.Click

        Dim SurLst As List(Of String) = SelectedNames()
        ' With no rows selected nothing happens and no message is shown.
        If SurLst.Count = 0 Then Exit Sub

        ' Every chosen row is removed from the MapWorks dictionary; the cache is dropped first so
        ' no removed surface stays current.
        Surfaces.Deactivate()
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each SurStr As String In SurLst
                ' Only successful removals are echoed. A surface that Remove refuses stays in the
                ' drawing without any message.
                If Surfaces.Remove(SurStr) Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Surface Removed: " & SurStr, True)
            Next
            ActTrn.Commit()
        End Using

        ' The list is rebuilt from the drawing rather than edited row by row, so it shows what the
        ' removals actually left.
        ListFill()

    End Sub

    Private Sub SurExp_Click(sender As Object, e As EventArgs) Handles SurExp.Click

        Dim SurLst As List(Of String) = SelectedNames()
        ' Export takes exactly one selected row. Zero or several rows give the same message.
        If SurLst.Count <> 1 Then
            MsgBox("Select One Surface", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        ' The file type must be recognised by Surfaces.FileType, and the path must also carry an
        ' extension.
        If Surfaces.FileType(FilNam.Text) = "" OrElse IO.Path.GetExtension(FilNam.Text) = "" Then
            MsgBox("Unknown Surface File Type", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' The echo appears only when Export returns True. The transaction is committed either
            ' way.
            If Surfaces.Export(SurLst(0), FilNam.Text, 0) Then
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Surface Exported: " & FilNam.Text, True)
            End If
            ActTrn.Commit()
        End Using

    End Sub

    Private Sub SurImp_Click(sender As Object, e As EventArgs) Handles SurImp.Click

        ' Import needs an existing file, whereas export accepts a new name.
        If IO.File.Exists(FilNam.Text) = False Then
            MsgBox("Surface File Not Found", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        ' The new surface takes the name typed in NewNam, else the file name (Surfaces.Import).
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            If Surfaces.Import(FilNam.Text, NewNam.Text.Trim) Then
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Surface Imported: " & FilNam.Text, True)
            End If
            ActTrn.Commit()
        End Using

        ' Refills the list so that the imported surface appears.
        ListFill()

    End Sub

    Private Sub SurRen_Click(sender As Object, e As EventArgs) Handles SurRen.Click

        Dim SurLst As List(Of String) = SelectedNames()
        Dim NewStr As String = NewNam.Text.Trim
        ' Rename needs one selected row and a non-blank new name, with surrounding spaces removed
        ' first.
        If SurLst.Count <> 1 OrElse NewStr.Length = 0 Then
            MsgBox("Select One Surface and Enter its New Name", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        ' Brackets would break the "TIN[name]EMB" keys.
        If NewStr.Contains("[") OrElse NewStr.Contains("]") Then
            MsgBox("Invalid Surface Name", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim RenRes As Boolean
        ' As with removal, the cached surface is dropped before its dictionary entry changes.
        Surfaces.Deactivate()
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' The result is kept so that the message can be shown after the transaction has
            ' closed.
            RenRes = Surfaces.Rename(SurLst(0), NewStr)
            ActTrn.Commit()
        End Using

        ' Every False result from Rename shows the "Already Exists" message.
        If RenRes = False Then MsgBox("[" & NewStr & "] Already Exists", MsgBoxStyle.Exclamation, Me.Text)
        ListFill()

    End Sub

#End Region

#Region "List"

    ''' <summary>
    ''' One row per surface: name, type (TIN or GRID), storage (EMB embedded, LNK linked) and its
    ''' point count.
    ''' </summary>
    Friend Sub ListFill()

        SurGrd.Rows.Clear()

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each SurKvp As KeyValuePair(Of String, String) In Surfaces.GetNameDict
                ' The storage column is the last three characters of the key, e.g. "TIN[EG]EMB"
                ' gives "EMB". A key shorter than three characters leaves the column blank.
                Dim KeyNam As String = Surfaces.KeyName(SurKvp.Key)
                Dim StoTyp As String = ""
                If KeyNam.Length >= 3 Then StoTyp = KeyNam.Substring(KeyNam.Length - 3, 3)
                ' Only the plain statistics are read. If the dictionary has no "NumberOfPoints"
                ' entry, the count column stays blank.
                Dim StaDic As Dictionary(Of String, String) = Surfaces.GetStatDict(SurKvp.Key, False)
                Dim PntCnt As String = ""
                If StaDic.ContainsKey("NumberOfPoints") Then PntCnt = StaDic("NumberOfPoints")
                SurGrd.Rows.Add(New Object() {SurKvp.Key, SurKvp.Value, StoTyp, PntCnt})
            Next
            ActTrn.Commit()
        End Using

        ' Filling can leave a row selected. Clearing the selection means nothing acts on a surface
        ' until one is picked again.
        SurGrd.ClearSelection()
        SurFrm.Text = "Surfaces (" & SurGrd.RowCount.ToString & ")"

    End Sub

    Private Function SelectedNames() As List(Of String)
        Dim RetLst As New List(Of String)
        For Each SelRow As DataGridViewRow In SurGrd.SelectedRows
            ' Reads the name from column 0 of each row in the SelectedRows collection, which need
            ' not follow the on-screen order.
            RetLst.Add(CStr(SelRow.Cells(0).Value))
        Next
        Return RetLst
    End Function

    Private Sub SurGrd_SelectionChanged(sender As Object, e As EventArgs) Handles SurGrd.SelectionChanged
        ' Copies the one selected name into NewNam so it can be edited for renaming. With several
        ' rows selected, NewNam is left as it is.
        If SurGrd.SelectedRows.Count = 1 Then NewNam.Text = CStr(SurGrd.SelectedRows(0).Cells(0).Value)
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only the file path is saved. It is restored in MainForm_Load.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FilNam", FilNam.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        FilNam.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FilNam", "")
        ListFill()
        ' Cleared after ListFill, so any name the selection handler copied in while rows were
        ' being added does not remain.
        NewNam.Text = ""
    End Sub

#End Region

End Class
