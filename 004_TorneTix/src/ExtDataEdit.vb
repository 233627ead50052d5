' Shows and edits name/value extended data stored under the "DSMW_XDATA" application name on a
' single selected drawing object, under AutoCAD or BricsCAD as chosen by the ACAD compile
' constant. Every open document's implied-selection event is routed to SelChanged. SelChanged
' loads the grid from the one selected object and remembers it in ActOid, or clears and disables
' the grid for any other selection count. Edited cells turn red until ObjSav writes every row back
' as xdata, copies matching values into block attributes, or deletes the xdata when the grid is
' empty.
#If ACAD Then
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
#Else
Imports Bricscad.ApplicationServices
Imports Bricscad.ApplicationServices.Application
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
#End If

Public Class ExtDataEdit
    ''' <summary>
    ''' Object whose data is in the grid; set by SelChanged when exactly one object is selected and
    ''' reset to Null otherwise, so ObjSav writes nothing unless it is valid.
    ''' </summary>
    Private ActOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Key passed to the help viewer in ShoHlp_Click.
    ''' </summary>
    Private ObjKey As String = "ExtDatEdt"


#Region "Clipboard"

    Private Sub ClpCut_Click(sender As Object, e As EventArgs) Handles ClpCut.Click
        SupExtDataGrid.Cut(WrkGrd)
    End Sub


    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        SupExtDataGrid.Copy(WrkGrd)
    End Sub


    Private Sub ClpPst_Click(sender As Object, e As EventArgs) Handles ClpPst.Click
        SupExtDataGrid.Paste(WrkGrd)
    End Sub


#End Region


#Region "Export"

    Private Sub ExpExl_Click(sender As Object, e As EventArgs) Handles ExpExl.Click
        SupExtDataGrid.SendToExcel(WrkGrd, False)
    End Sub


    Private Sub ExpTbl_Click(sender As Object, e As EventArgs) Handles ExpTbl.Click

        ' The table is written into the drawing from a form event rather than a command, so the
        ' active document is locked until the export finishes.
        Using Docl As DocumentLock = DocumentManager.MdiActiveDocument.LockDocument
            SupExtDataGrid.SendToTable(WrkGrd)
        End Using

    End Sub


    Private Sub ExpWrd_Click(sender As Object, e As EventArgs) Handles ExpWrd.Click
        SupExtDataGrid.SendToWord(WrkGrd, False)
    End Sub


#End Region


    ''' <summary>
    ''' Hooks the selection event for documents opened after the form has loaded.
    ''' </summary>
    Private Sub DocCreated(sender As Object, e As DocumentCollectionEventArgs)
        AddDocEvents(e.Document)
    End Sub


    ''' <summary>
    ''' Detaches the creation handler and the selection handler of each open document, so a disposed
    ''' form is not called back on later selection changes.
    ''' </summary>
    Private Sub MainForm_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        RemoveHandler DocumentManager.DocumentCreated, AddressOf DocCreated
        For Each Doc As Document In DocumentManager
            RemoveHandler Doc.ImpliedSelectionChanged, AddressOf SelChanged
        Next
    End Sub


    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            SupExtControls.SetDark(Me)
        End If

        If Not Debugger.IsAttached Then
            Text = "MapWorks " & Text
        End If

        AddHandler DocumentManager.DocumentCreated, AddressOf DocCreated

        With DocumentManager
            ' DocumentCreated covers only documents opened later, so the documents already open are
            ' hooked here.
            For Each Doc As Document In DocumentManager
                AddDocEvents(Doc)
            Next
        End With

        ' SelChanged ignores its arguments, so this call fills the grid from whatever is already
        ' selected when the form opens.
        SelChanged(Nothing, Nothing)

    End Sub


    Private Sub ObjSav_Click(sender As Object, e As EventArgs) Handles ObjSav.Click

        If ActOid.IsValid Then
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                Using Docl As DocumentLock = SupExtEditor.ActDoc.LockDocument()

                    ' Opened for write because SetExtended, SetAttributes and XdataDelete all
                    ' modify the entity; nothing persists unless Trans.Commit is reached.
                    Dim DwgEnt As Entity = ActOid.GetObject(OpenMode.ForWrite)

                    If WrkGrd.Rows.Count > 0 Then


                        ' Keys are compared ignoring case, and Add throws if two rows share a
                        ' trimmed name in different case, for example "Type" and "TYPE".
                        Dim NewDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                        For I As Integer = 0 To WrkGrd.Rows.Count - 1

                            Dim FldNam As String = WrkGrd.Rows(I).Cells(0).Value.ToString.Trim
                            Dim FldVal As String = ""

                            ' An empty value cell is saved as an empty string rather than skipped.
                            If WrkGrd.Rows(I).Cells(1).Value <> Nothing Then
                                FldVal = WrkGrd.Rows(I).Cells(1).Value.ToString.Trim
                            End If

                            ' This clears the red "edited" marking set in CellEndEdit, so the
                            ' row shows as saved.
                            If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
                                WrkGrd.Item(0, I).Style.ForeColor = Color.FromArgb(240, 240, 240)
                                WrkGrd.Item(1, I).Style.ForeColor = Color.FromArgb(240, 240, 240)
                            Else
                                WrkGrd.Item(0, I).Style.ForeColor = SystemColors.WindowText
                                WrkGrd.Item(1, I).Style.ForeColor = SystemColors.WindowText
                            End If

                            NewDic.Add(FldNam, FldVal)
                        Next

                        ' A failure is only reported; the attribute update and the commit below
                        ' still run.
                        If Not SupExtEntity.SetExtended(DwgEnt, NewDic, "DSMW_XDATA") Then
                            MsgBox("Error Setting XData", MsgBoxStyle.Exclamation, Text)
                        End If

#If ACAD Then
                        ' For block references the saved values are also pushed into attributes:
                        ' only tags already returned by GetAttributes are overwritten, fields
                        ' without a matching attribute stay xdata-only, and no attributes are
                        ' created.
                        If TypeOf DwgEnt Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
#Else
                        If TypeOf DwgEnt Is Teigha.DatabaseServices.BlockReference Then
#End If
                            Dim Changed As Boolean = False
#If ACAD Then
                            Dim BlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = DwgEnt
#Else
                            Dim BlkRef As Teigha.DatabaseServices.BlockReference = DwgEnt
#End If
                            Dim AtrDic As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BlkRef)
                            For Each Kvp As KeyValuePair(Of String, String) In NewDic
                                If AtrDic.ContainsKey(Kvp.Key) Then
                                    AtrDic(Kvp.Key) = NewDic(Kvp.Key)
                                    Changed = True
                                End If
                            Next
                            ' Attributes are rewritten only when at least one field matched a tag.
                            If Changed Then
                                SupExtBlockRef.SetAttributes(BlkRef, AtrDic)
                            End If
                        End If



                    Else

                        ' An empty grid means the object should carry no DSMW_XDATA at all, so the
                        ' whole application entry is removed.
                        SupExtEntity.XdataDelete(DwgEnt, "DSMW_XDATA")

                    End If

                    ' Both branches reach this commit; an exception earlier leaves the Using block
                    ' without a commit, so the transaction's changes are not kept.
                    Trans.Commit()
                End Using

            End Using

        End If

    End Sub


    Private Sub PrtDat_Click(sender As Object, e As EventArgs) Handles PrtDat.Click
        SupExtDataGrid.SendToBrowser(WrkGrd)
    End Sub


    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit
        ' Red marks the cell as unsaved until ObjSav resets its colour.
        WrkGrd.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
    End Sub


    Private Sub WrkGrd_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded
        ResGrdButtons()
    End Sub


    Private Sub WrkGrd_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles WrkGrd.RowsRemoved
        ResGrdButtons()
    End Sub


    ''' <summary>
    ''' Enables the row, sort, print, export and clipboard tools only when the grid has rows; RowAdd
    ''' is not touched, so a field can still be added to an empty grid.
    ''' </summary>
    Private Sub ResGrdButtons()

        Dim Enst As Boolean = (WrkGrd.RowCount > 0)

        ObjSav.Enabled = Enst

        RowIns.Enabled = Enst
        RowDel.Enabled = Enst
        RowUpp.Enabled = Enst
        RowDwn.Enabled = Enst
        SrtAsc.Enabled = Enst
        PrtDat.Enabled = Enst

        ExpTbl.Enabled = Enst
        ExpWrd.Enabled = Enst
        ExpExl.Enabled = Enst

        ClpCut.Enabled = Enst
        ClpCpy.Enabled = Enst
        ClpPst.Enabled = Enst

    End Sub


    ''' <summary>
    ''' Asks for a field name in an input window centred on the editor window and appends it with an
    ''' empty value. Names are compared trimmed and case-insensitively; an existing name is scrolled
    ''' into view with a warning instead. An empty answer adds nothing.
    ''' </summary>
    Private Sub RowAdd_Click(sender As Object, e As EventArgs) Handles RowAdd.Click

        Dim Msg As String = "Field Name"
        Dim Ttl As String = "Extended Data"
        Dim Dft As String = ""
        Dim FldNam As String

        Dim Loc As System.Drawing.Rectangle = SupExtEditor.WindowsRect(SupExtEditor.ActEdt)
        FldNam = GenInputMod.InputWindow(Msg, Ttl, Dft, SupGenForms.Center(Loc))
        If FldNam.Length > 0 Then
            Dim Fnd As Integer = -1
            For I = 0 To WrkGrd.Rows.Count - 1
                If WrkGrd.Item(0, I).Value.ToString.Trim.ToUpper = FldNam.Trim.ToUpper Then
                    Fnd = I
                    Exit For
                End If
            Next
            If Fnd = -1 Then
                WrkGrd.Rows.Add(FldNam, "")
                WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.RowCount - 1
            Else
                WrkGrd.FirstDisplayedScrollingRowIndex = Fnd
                MsgBox("Field Already Exists", MsgBoxStyle.Exclamation, Text)
            End If
            ' Starts editing the current cell without selecting its text.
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


    ''' <summary>
    ''' Same as RowAdd_Click, but the name is checked with SupExtStrings.IsValid and the new row is
    ''' inserted above the current row instead of appended.
    ''' </summary>
    Private Sub RowIns_Click(sender As Object, e As EventArgs) Handles RowIns.Click

        Dim Msg As String = "Field Name"
        Dim Ttl As String = "Extended Data"
        Dim Dft As String = ""
        Dim FldNam As String

        Dim Loc As System.Drawing.Rectangle = SupExtEditor.WindowsRect(SupExtEditor.ActEdt)
        FldNam = GenInputMod.InputWindow(Msg, Ttl, Dft, SupGenForms.Center(Loc))
        If SupExtStrings.IsValid(FldNam) Then
            Dim Fnd As Integer = -1
            For I = 0 To WrkGrd.Rows.Count - 1
                If WrkGrd.Item(0, I).Value.ToString.Trim.ToUpper = FldNam.Trim.ToUpper Then
                    Fnd = I
                    Exit For
                End If
            Next
            If Fnd = -1 Then
                ' Inserting at the current index pushes the current row down one place, and the
                ' index arithmetic relies on the current row moving with it. For example, with row
                ' 3 current, the new row is inserted at 3, the old row moves to 4 and stays
                ' current, and the new row is filled at 4 - 1 = 3.
                WrkGrd.Rows.Insert(WrkGrd.CurrentRow.Index, 1)
                WrkGrd.Item(0, WrkGrd.CurrentRow.Index - 1).Value = FldNam
                WrkGrd.Item(1, WrkGrd.CurrentRow.Index - 1).Value = ""
                WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.CurrentRow.Index - 1
            Else
                WrkGrd.FirstDisplayedScrollingRowIndex = Fnd
                MsgBox("Field Already Exists", MsgBoxStyle.Exclamation, Text)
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
        ' Sorts the rows by the field-name column; "A" selects ascending order.
        SupExtDataGrid.Sort(WrkGrd, 0, "A")
    End Sub


    ''' <summary>
    ''' Shared handler for every document's selection change; it reads the active editor rather than
    ''' sender, so it reflects the active document whichever one raised the event.
    ''' </summary>
    Private Sub SelChanged(sender As Object, e As EventArgs)

        Dim Fnd As Boolean = False
        StaLab.Text = "(0) Objects Selected"

        ' Reads the pickfirst set; Value is Nothing when nothing is selected, which leaves the
        ' count at zero.
        Dim SSRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectImplied()
        If SSRes.Value IsNot Nothing Then
            Dim SSet As SelectionSet = SSRes.Value
            Dim ObjIds As New ObjectIdCollection(SSet.GetObjectIds)
            StaLab.Text = "(" & ObjIds.Count.ToString & ") Objects Selected"
            ' With two or more objects the label shows the count, but Fnd stays False, so the grid
            ' is cleared and disabled below.
            If ObjIds.Count = 1 Then

                ' Clearing raises RowsRemoved, which refreshes the toolbar buttons before the new
                ' rows are loaded.
                WrkGrd.Rows.Clear()

                Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                    Using DocLck As DocumentLock = SupExtEditor.ActDoc.LockDocument

                        ActOid = ObjIds(0)

                        Dim Ent As Entity = ActOid.GetObject(OpenMode.ForRead)

                        ' An object without this application name is still accepted and shows an
                        ' empty, enabled grid, so fields can be added and saved to create the
                        ' xdata.
                        If SupExtEntity.XdataNames(Ent).Contains("DSMW_XDATA") Then

                            Dim ExtDat As Dictionary(Of String, String) = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")
                            For Each Kvp As KeyValuePair(Of String, String) In ExtDat
                                WrkGrd.Rows.Add(Kvp.Key, Kvp.Value)
                            Next

                        End If

                    End Using
                End Using

                WrkGrd.Enabled = True
                TooBar.Enabled = True
                ' Called explicitly because an object with no xdata adds no rows, so RowsAdded
                ' never fires to reset the buttons.
                ResGrdButtons()
                Fnd = True

            End If

        End If

        ' Covers both no selection and multiple selection: the grid is emptied and locked, and
        ' ActOid is reset so ObjSav cannot write to the previous object.
        If Fnd = False Then
            WrkGrd.Rows.Clear()
            WrkGrd.Enabled = False
            TooBar.Enabled = False
            ActOid = ObjectId.Null
        End If


    End Sub


    Private Sub AddDocEvents(ByRef PrcDoc As Document)

        AddHandler PrcDoc.ImpliedSelectionChanged, AddressOf SelChanged

    End Sub


End Class
