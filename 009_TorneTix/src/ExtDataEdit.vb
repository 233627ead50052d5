' Shows the DSMW_XDATA extended data of the one entity selected in the active BricsCAD drawing as
' key/value rows in a grid, and writes edits back to it. On load the form hooks SelChanged to
' ImpliedSelectionChanged on every open document and on documents created later, and unhooks them
' when disposed. SelChanged stores the selected entity's id in ActOid and fills the grid. ObjSav
' reopens that id for write, saves the rows as xdata and copies matching values into block
' attributes. The row count decides which toolbar buttons are enabled, and cells edited since the
' last save show in red.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Public Class ExtDataEdit
    ''' <summary>
    ''' Id of the entity loaded into the grid, or Null when zero or several objects are selected.
    ''' ObjSav checks IsValid, so a save does nothing while it is Null.
    ''' </summary>
    Dim ActOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Passed to ShowHelp as the help key for this form.
    ''' </summary>
    Dim ObjKey As String = "ExtDatEdt"

    Private Sub AddDocEvents(ByRef PrcDoc As Document)
        ' Called from the load loop for documents already open and from DocCreated for new ones,
        ' so each document is subscribed once.
        AddHandler PrcDoc.ImpliedSelectionChanged, AddressOf SelChanged
    End Sub
    Private Sub ClpCut_Click(sender As Object, e As EventArgs) Handles ClpCut.Click
        SupExtDataGrid.Cut(WrkGrd)
    End Sub
    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        SupExtDataGrid.Copy(WrkGrd)
    End Sub
    Private Sub ClpPst_Click(sender As Object, e As EventArgs) Handles ClpPst.Click
        SupExtDataGrid.Paste(WrkGrd)
    End Sub
    Private Sub ExpExl_Click(sender As Object, e As EventArgs) Handles ExpExl.Click
        SupExtDataGrid.SendToExcel(WrkGrd, False)
    End Sub
    Private Sub ExpTbl_Click(sender As Object, e As EventArgs) Handles ExpTbl.Click
        Dim PrcDoc As Document = Application.DocumentManager.MdiActiveDocument
        ' Table export writes into the drawing, so the active document is locked around it. The
        ' other exports leave the drawing alone and take no lock.
        Using PrcDoc.LockDocument
            SupExtDataGrid.SendToTable(WrkGrd)
        End Using
    End Sub
    Private Sub ExpWrd_Click(sender As Object, e As EventArgs) Handles ExpWrd.Click
        SupExtDataGrid.SendToWord(WrkGrd, False)
    End Sub
    Private Sub DocCreated(sender As Object, e As DocumentCollectionEventArgs)
        AddDocEvents(e.Document)
    End Sub
    Private Sub MainForm_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        ' Undoes both kinds of subscription made in MainForm_Load, so selection events no longer
        ' reach the disposed form.
        RemoveHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        For Each PrcDoc As Document In Application.DocumentManager
            RemoveHandler PrcDoc.ImpliedSelectionChanged, AddressOf SelChanged
        Next
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            Dim ContObj As Control = Me
            SupExtControls.SetDark(ContObj)
        End If
        ' The product prefix is added to the title only when no debugger is attached.
        If System.Diagnostics.Debugger.IsAttached = False Then
            Me.Text = "MapWorks " + Me.Text
        End If
        AddHandler Application.DocumentManager.DocumentCreated, AddressOf Me.DocCreated
        For Each PrcDoc As Document In Application.DocumentManager
            AddDocEvents(PrcDoc)
        Next
        ' Loads whatever is already selected when the form opens, or disables the grid if zero or
        ' several objects are selected.
        SelChanged(Nothing, Nothing)
    End Sub
    Private Sub ObjSav_Click(sender As Object, e As EventArgs) Handles ObjSav.Click

        If ActOid.IsValid Then
            ' Nothing is saved unless Commit is reached. An exception before it disposes the
            ' transaction uncommitted and discards the changes.
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim PrcDoc As Document = SupExtEditor.ActDoc
                Using PrcDoc.LockDocument
                    Dim SelEnt As Entity = ActOid.GetObject(OpenMode.ForWrite)
                    If WrkGrd.Rows.Count > 0 Then
                        ' Keys are compared without regard to case. If two rows have keys that
                        ' differ only in case, such as "Room" and "ROOM", Add throws and nothing
                        ' is committed. RowAdd and RowIns block such duplicates, but editing a key
                        ' cell can still create one.
                        Dim ExtDat As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Idx As Integer = 0 To WrkGrd.Rows.Count - 1
                            Dim Key As String = WrkGrd.Rows(Idx).Cells(0).Value.ToString.Trim
                            Dim Val As String = ""
                            ' An empty value cell is saved as an empty string, and keys and values
                            ' are trimmed before storing.
                            If WrkGrd.Rows(Idx).Cells(1).Value <> Nothing Then
                                Val = WrkGrd.Rows(Idx).Cells(1).Value.ToString.Trim
                            End If
                            ' Resets the red "edited" colour to the theme's normal text colour, so
                            ' every row looks saved once it has gone through this loop.
                            If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
                                WrkGrd.Item(0, Idx).Style.ForeColor = Color.FromArgb(240, 240, 240)
                                WrkGrd.Item(1, Idx).Style.ForeColor = Color.FromArgb(240, 240, 240)
                            Else
                                WrkGrd.Item(0, Idx).Style.ForeColor = SystemColors.WindowText
                                WrkGrd.Item(1, Idx).Style.ForeColor = SystemColors.WindowText
                            End If
                            ExtDat.Add(Key, Val)
                        Next
                        ' A failure only shows a message. The attribute update and the Commit
                        ' still run.
                        If SupExtEntity.SetExtended(SelEnt, ExtDat, "DSMW_XDATA") = False Then
                            MsgBox("Error Setting XData", vbExclamation, Me.Text)
                        End If
                        ' Only attributes whose tag matches a grid key are overwritten. For
                        ' example, with keys ROOM and OWNER and attributes ROOM and AREA, only
                        ' ROOM changes and AREA keeps its value. SetAttributes runs only if at
                        ' least one key matched.
                        If TypeOf SelEnt Is BlockReference Then
                            Dim SetAtr As Boolean = False
                            Dim BlkRef As BlockReference = SelEnt
                            Dim AtrVal As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BlkRef)
                            For Each kvp As KeyValuePair(Of String, String) In ExtDat
                                If AtrVal.ContainsKey(kvp.Key) Then
                                    AtrVal(kvp.Key) = ExtDat(kvp.Key)
                                    SetAtr = True
                                End If
                            Next
                            If SetAtr Then
                                SupExtBlockRef.SetAttributes(BlkRef, AtrVal)
                            End If
                        End If
                    Else
                        ' An empty grid removes the entity's DSMW_XDATA entry entirely instead of
                        ' writing an empty set.
                        SupExtEntity.XdataDelete(SelEnt, "DSMW_XDATA")
                    End If
                    Trans.Commit()
                End Using
            End Using
        End If

    End Sub

    Private Sub PrtDat_Click(sender As Object, e As EventArgs) Handles PrtDat.Click
        SupExtDataGrid.SendToBrowser(WrkGrd)
    End Sub
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit
        ' Red marks a cell changed since the last save; ObjSav restores the normal colour.
        WrkGrd.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
    End Sub
    Private Sub WrkGrd_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded
        ResGrdButtons()
    End Sub
    Private Sub WrkGrd_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles WrkGrd.RowsRemoved
        ResGrdButtons()
    End Sub
    ''' <summary>
    ''' Enables every row-dependent button only when the grid has rows. RowAdd is left out so the
    ''' first row can still be added to an empty grid.
    ''' </summary>
    Private Sub ResGrdButtons()
        Dim DatVis As Boolean = WrkGrd.RowCount > 0
        ObjSav.Enabled = DatVis
        RowIns.Enabled = DatVis
        RowDel.Enabled = DatVis
        RowUpp.Enabled = DatVis
        RowDwn.Enabled = DatVis
        SrtAsc.Enabled = DatVis
        PrtDat.Enabled = DatVis
        ExpTbl.Enabled = DatVis
        ExpWrd.Enabled = DatVis
        ExpExl.Enabled = DatVis
        ClpCut.Enabled = DatVis
        ClpCpy.Enabled = DatVis
        ClpPst.Enabled = DatVis
    End Sub
    Private Sub RowAdd_Click(sender As Object, e As EventArgs) Handles RowAdd.Click
        Dim Prom As String = "Field Name"
        Dim Titl As String = "Extended Data"
        Dim DefVal As String = ""

        ' The prompt window is centred on the editor window.
        Dim NewKey As String = GenInputMod.InputWindow(Prom, Titl, DefVal, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt)))
        ' Empty input only refocuses the grid. The duplicate check trims and upper-cases both
        ' sides, so an existing "Room " matches the input "ROOM".
        If NewKey.Length > 0 Then
            Dim RowFnd As Integer = -1
            For Idx As Integer = 0 To WrkGrd.Rows.Count - 1
                If WrkGrd.Item(0, Idx).Value.ToString.Trim.ToUpper = NewKey.Trim.ToUpper Then
                    RowFnd = Idx
                    Exit For
                End If
            Next
            If RowFnd = -1 Then
                ' The key is stored as typed; trimming happens only when saving.
                WrkGrd.Rows.Add(NewKey, "")
                WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.RowCount - 1
            Else
                WrkGrd.FirstDisplayedScrollingRowIndex = RowFnd
                MsgBox("Field Already Exists", vbExclamation, Me.Text)
            End If
            WrkGrd.BeginEdit(False)
        End If
        WrkGrd.Focus()
    End Sub
    Private Sub RowDel_Click(sender As Object, e As EventArgs) Handles RowDel.Click
        SupExtDataGrid.RowDelete(WrkGrd)
    End Sub
    Private Sub RowDwn_Click(sender As Object, e As EventArgs) Handles RowDwn.Click
        SupExtDataGrid.MoveRowsDown(WrkGrd)
    End Sub
    Private Sub RowIns_Click(sender As Object, e As EventArgs) Handles RowIns.Click
        Dim Prom As String = "Field Name"
        Dim Titl As String = "Extended Data"
        Dim DefVal As String = ""

        Dim NewKey As String = GenInputMod.InputWindow(Prom, Titl, DefVal, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt)))
        ' Unlike RowAdd, the input is checked with SupExtStrings.IsValid rather than by its
        ' length.
        If SupExtStrings.IsValid(NewKey) Then
            Dim RowFnd As Integer = -1
            For Idx As Integer = 0 To WrkGrd.Rows.Count - 1
                If WrkGrd.Item(0, Idx).Value.ToString.Trim.ToUpper = NewKey.Trim.ToUpper Then
                    RowFnd = Idx
                    Exit For
                End If
            Next
            If RowFnd = -1 Then
                ' Inserting at the current row's index pushes the current row down by one.
                ' CurrentRow.Index - 1 therefore points at the new row: if the current row is 3,
                ' the new row is 3 and the current row becomes 4. CurrentRow exists here because
                ' RowIns is disabled when the grid is empty.
                WrkGrd.Rows.Insert(WrkGrd.CurrentRow.Index, 1)
                WrkGrd(0, WrkGrd.CurrentRow.Index - 1).Value = NewKey
                WrkGrd(1, WrkGrd.CurrentRow.Index - 1).Value = ""
                WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.CurrentRow.Index - 1
            Else
                WrkGrd.FirstDisplayedScrollingRowIndex = RowFnd
                MsgBox("Field Already Exists", vbExclamation, Me.Text)
            End If
            WrkGrd.BeginEdit(False)
        End If
        WrkGrd.Focus()
    End Sub
    Private Sub RowUpp_Click(sender As Object, e As EventArgs) Handles RowUpp.Click
        SupExtDataGrid.MoveRowsUp(WrkGrd)
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    Private Sub SrtAsc_Click(sender As Object, e As EventArgs) Handles SrtAsc.Click
        ' Sorts rows by the key column in ascending order.
        SupExtDataGrid.Sort(WrkGrd, 0, "A")
    End Sub
    Private Sub SelChanged(sender As Object, e As EventArgs)

        Dim DatSel As Boolean = False
        StaLab.Text = "(0) Objects Selected"
        ' SelectImplied returns the pickfirst set, and its Value is Nothing when nothing is
        ' selected.
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectImplied
        If SelRes.Value IsNot Nothing Then
            Dim BckSet As SelectionSet = SelRes.Value
            Dim BckIds As New ObjectIdCollection(BckSet.GetObjectIds)
            StaLab.Text = "(" + BckIds.Count.ToString + ") Objects Selected"
            ' Exactly one selected object loads the grid. With several, only the count is shown
            ' and the grid is disabled below.
            If BckIds.Count = 1 Then
                ' Clearing the rows raises RowsRemoved, which updates the buttons before the new
                ' rows are added.
                WrkGrd.Rows.Clear()
                Dim ActEnt As Entity
                ' The transaction is only read from and is disposed without a Commit.
                Using SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim PrcDoc As Document = SupExtEditor.ActDoc
                    Using PrcDoc.LockDocument
                        ActOid = BckIds(0)
                        ActEnt = ActOid.GetObject(OpenMode.ForRead)
                        ' An entity without the DSMW_XDATA app name leaves the grid empty but
                        ' still enabled, so fields can be added to it.
                        If SupExtEntity.XdataNames(ActEnt).Contains("DSMW_XDATA") Then
                            Dim ExtDat As Dictionary(Of String, String) = SupExtEntity.GetExtended(ActEnt, "DSMW_XDATA")
                            For Each kvp As KeyValuePair(Of String, String) In ExtDat
                                WrkGrd.Rows.Add(kvp.Key, kvp.Value)
                            Next
                        End If
                    End Using
                End Using
                WrkGrd.Enabled = True
                TooBar.Enabled = True
                ResGrdButtons()
                DatSel = True
            End If
        End If
        ' Covers both no selection and a selection of several objects. Clearing ActOid turns a
        ' later save into a no-op.
        If DatSel = False Then
            WrkGrd.Rows.Clear()
            WrkGrd.Enabled = False
            TooBar.Enabled = False
            ActOid = ObjectId.Null
        End If

    End Sub
End Class
