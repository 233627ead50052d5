Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

''' <summary>
''' DataGridView helpers: columns and fills, row editing (add, insert, delete, move), clipboard,
''' sorting, and the grid sent on to a file, the clipboard, a web browser, Excel, Word, a drawing
''' table or the command line. A grid's Tag (when a String) is its report title.
''' </summary>
Public Module SupExtDataGrid

#Region " Columns & Fill "
    ''' <summary>
    ''' Adds a text column named and headed ColNam holding ColTyp values and returns its index.
    ''' ColAli places the text as CAD table cells do: 1-3 top, 4-6 middle, 7-9 bottom, each
    ''' left, centre, right (4 left, 5 centred, 6 right). ColFmt is a .NET format such as "0.000";
    ''' empty for none.
    ''' </summary>
    Public Function ColumnAdd(Grd As DataGridView, ColNam As String, ColTyp As Type, ColAli As Integer, ColFmt As String) As Integer
        Dim NewCol As New DataGridViewTextBoxColumn
        NewCol.Name = ColNam
        NewCol.HeaderText = ColNam
        NewCol.ValueType = ColTyp
        NewCol.SortMode = DataGridViewColumnSortMode.Automatic
        NewCol.DefaultCellStyle.Alignment = GridAlignment(ColAli)
        If Not String.IsNullOrEmpty(ColFmt) Then NewCol.DefaultCellStyle.Format = ColFmt
        Return Grd.Columns.Add(NewCol)
    End Function

    Private Function GridAlignment(ColAli As Integer) As DataGridViewContentAlignment
        Select Case ColAli
            Case 1 : Return DataGridViewContentAlignment.TopLeft
            Case 2 : Return DataGridViewContentAlignment.TopCenter
            Case 3 : Return DataGridViewContentAlignment.TopRight
            Case 5 : Return DataGridViewContentAlignment.MiddleCenter
            Case 6 : Return DataGridViewContentAlignment.MiddleRight
            Case 7 : Return DataGridViewContentAlignment.BottomLeft
            Case 8 : Return DataGridViewContentAlignment.BottomCenter
            Case 9 : Return DataGridViewContentAlignment.BottomRight
            Case Else : Return DataGridViewContentAlignment.MiddleLeft
        End Select
    End Function

    ''' <summary>
    ''' Replaces the grid's columns and rows with DatTbl's: one column per DataColumn (named and
    ''' headed by its name, typed by its type, numbers right aligned) and one row per DataRow.
    ''' </summary>
    Public Sub FillFromData(Grd As DataGridView, DatTbl As DataTable)
        Grd.DataSource = Nothing
        Grd.Rows.Clear()
        Grd.Columns.Clear()
        If DatTbl Is Nothing Then Exit Sub
        For Each DatCol As DataColumn In DatTbl.Columns
            Dim NewCol As DataGridViewColumn
            If DatCol.DataType Is GetType(Boolean) Then
                NewCol = New DataGridViewCheckBoxColumn
            Else
                NewCol = New DataGridViewTextBoxColumn
                If IsNumType(DatCol.DataType) Then NewCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            NewCol.Name = DatCol.ColumnName
            NewCol.HeaderText = DatCol.ColumnName
            NewCol.ValueType = DatCol.DataType
            NewCol.SortMode = DataGridViewColumnSortMode.Automatic
            Grd.Columns.Add(NewCol)
        Next
        For Each DatRow As DataRow In DatTbl.Rows
            If DatRow.RowState = DataRowState.Deleted Then Continue For
            Grd.Rows.Add(DatRow.ItemArray.Select(Function(v) If(IsDBNull(v), Nothing, v)).ToArray)
        Next
        If DatTbl.TableName.Length > 0 AndAlso Grd.Tag Is Nothing Then Grd.Tag = DatTbl.TableName
    End Sub

    ''' <summary>
    ''' Replaces the grid's content with a Field/Value pair per dictionary entry.
    ''' </summary>
    Public Sub FillFromDictionary(Grd As DataGridView, DatDic As Dictionary(Of String, String))
        Grd.Rows.Clear()
        Grd.Columns.Clear()
        Grd.AllowUserToAddRows = False
        Grd.RowHeadersVisible = False
        Grd.Columns.Add("COL000", "Field")
        Grd.Columns.Add("COL001", "Value")
        For Each KeyPai As KeyValuePair(Of String, String) In DatDic
            Grd.Rows.Add(KeyPai.Key, KeyPai.Value)
        Next
    End Sub

    ''' <summary>
    ''' A new grid with copies of Grd's columns (names, headers, types, styles) and rows (values,
    ''' cell styles, tags). The caller disposes it.
    ''' </summary>
    Public Function Clone(Grd As DataGridView) As DataGridView
        Dim NewGrd As New DataGridView
        NewGrd.Name = Grd.Name
        NewGrd.Tag = Grd.Tag
        NewGrd.AllowUserToAddRows = False
        NewGrd.RowHeadersVisible = Grd.RowHeadersVisible
        NewGrd.DefaultCellStyle = New DataGridViewCellStyle(Grd.DefaultCellStyle)
        For Each OldCol As DataGridViewColumn In Grd.Columns
            NewGrd.Columns.Add(CType(OldCol.Clone, DataGridViewColumn))
        Next
        For Each OldRow As DataGridViewRow In Grd.Rows
            If OldRow.IsNewRow Then Continue For
            Dim NewRow As DataGridViewRow = NewGrd.Rows(NewGrd.Rows.Add())
            NewRow.Tag = OldRow.Tag
            NewRow.Visible = OldRow.Visible
            If OldRow.HasDefaultCellStyle Then NewRow.DefaultCellStyle = New DataGridViewCellStyle(OldRow.DefaultCellStyle)
            For ColIdx As Integer = 0 To Grd.Columns.Count - 1
                Dim OldCel As DataGridViewCell = OldRow.Cells(ColIdx)
                NewRow.Cells(ColIdx).Value = OldCel.Value
                NewRow.Cells(ColIdx).Tag = OldCel.Tag
                If OldCel.HasStyle Then NewRow.Cells(ColIdx).Style = New DataGridViewCellStyle(OldCel.Style)
            Next
        Next
        Return NewGrd
    End Function

    ''' <summary>
    ''' Sorts the grid on column ColIdx; SrtDir "A" ascending, "D" descending.
    ''' </summary>
    Public Sub Sort(Grd As DataGridView, ColIdx As Integer, SrtDir As String)
        Dim SrtOrd As ListSortDirection = If(SrtDir.ToUpper.StartsWith("D"), ListSortDirection.Descending, ListSortDirection.Ascending)
        ' Rows are ordered by their cell values, as DataGridView.Sort(column) does on .NET; Mono's
        ' column sort parses the shown text and fails on formats such as "0+00.00".
        Grd.Sort(New CellComparer With {.ColIdx = ColIdx, .SrtSgn = If(SrtOrd = ListSortDirection.Descending, -1, 1)})
    End Sub

    ''' <summary>Compares two grid rows by the values of one column (blank values first).</summary>
    Private Class CellComparer
        Implements IComparer
        Public ColIdx As Integer
        Public SrtSgn As Integer
        Public Function Compare(RowOne As Object, RowTwo As Object) As Integer Implements IComparer.Compare
            Dim ValOne As Object = CType(RowOne, DataGridViewRow).Cells(ColIdx).Value
            Dim ValTwo As Object = CType(RowTwo, DataGridViewRow).Cells(ColIdx).Value
            Return SrtSgn * System.Collections.Comparer.Default.Compare(ValOne, ValTwo)
        End Function
    End Class
#End Region

#Region " Row Editing "
    ''' <summary>Adds an empty row at the end and makes it current.</summary>
    Public Sub RowAdd(Grd As DataGridView)
        Dim NewIdx As Integer = Grd.Rows.Add()
        SetCurrentRow(Grd, NewIdx)
    End Sub

    ''' <summary>Inserts an empty row above the current row (at the end when there is none) and makes it current.</summary>
    Public Sub RowInsert(Grd As DataGridView)
        If Grd.CurrentRow Is Nothing OrElse Grd.CurrentRow.IsNewRow Then
            RowAdd(Grd)
        Else
            Dim NewIdx As Integer = Grd.CurrentRow.Index
            Grd.Rows.Insert(NewIdx, 1)
            SetCurrentRow(Grd, NewIdx)
        End If
    End Sub

    ''' <summary>Removes the selected rows (the rows of the selected cells).</summary>
    Public Sub RowDelete(Grd As DataGridView)
        Dim SelRow As List(Of DataGridViewRow) = SelectedRows(Grd)
        For Each CurRow As DataGridViewRow In SelRow.OrderByDescending(Function(r) r.Index)
            Grd.Rows.Remove(CurRow)
        Next
    End Sub

    ''' <summary>Moves the selected rows up one place; nothing moves when the first is at the top.</summary>
    Public Sub MoveRowsUp(Grd As DataGridView)
        Dim SelRow As List(Of DataGridViewRow) = SelectedRows(Grd)
        If SelRow.Count = 0 OrElse SelRow(0).Index = 0 Then Exit Sub
        Dim ColIdx As Integer = CurrentColumn(Grd)
        For Each CurRow As DataGridViewRow In SelRow
            Dim RowIdx As Integer = CurRow.Index
            Grd.Rows.RemoveAt(RowIdx)
            Grd.Rows.Insert(RowIdx - 1, CurRow)
        Next
        Reselect(Grd, SelRow, ColIdx)
    End Sub

    ''' <summary>Moves the selected rows down one place; nothing moves when the last is at the bottom.</summary>
    Public Sub MoveRowsDown(Grd As DataGridView)
        Dim SelRow As List(Of DataGridViewRow) = SelectedRows(Grd)
        If SelRow.Count = 0 OrElse SelRow(SelRow.Count - 1).Index >= DataRowCount(Grd) - 1 Then Exit Sub
        Dim ColIdx As Integer = CurrentColumn(Grd)
        For Each CurRow As DataGridViewRow In SelRow.AsEnumerable.Reverse
            Dim RowIdx As Integer = CurRow.Index
            Grd.Rows.RemoveAt(RowIdx)
            Grd.Rows.Insert(RowIdx + 1, CurRow)
        Next
        Reselect(Grd, SelRow, ColIdx)
    End Sub

    ''' <summary>Moves the selected rows to the top, keeping their order.</summary>
    Public Sub MoveRowsToTop(Grd As DataGridView)
        Dim SelRow As List(Of DataGridViewRow) = SelectedRows(Grd)
        If SelRow.Count = 0 Then Exit Sub
        Dim ColIdx As Integer = CurrentColumn(Grd)
        For Each CurRow As DataGridViewRow In SelRow
            Grd.Rows.Remove(CurRow)
        Next
        For InsIdx As Integer = 0 To SelRow.Count - 1
            Grd.Rows.Insert(InsIdx, SelRow(InsIdx))
        Next
        Reselect(Grd, SelRow, ColIdx)
    End Sub

    ''' <summary>Moves the selected rows to the bottom, keeping their order.</summary>
    Public Sub MoveRowsToBottom(Grd As DataGridView)
        Dim SelRow As List(Of DataGridViewRow) = SelectedRows(Grd)
        If SelRow.Count = 0 Then Exit Sub
        Dim ColIdx As Integer = CurrentColumn(Grd)
        For Each CurRow As DataGridViewRow In SelRow
            Grd.Rows.Remove(CurRow)
        Next
        For Each CurRow As DataGridViewRow In SelRow
            ' The new-row placeholder, when there is one, stays last.
            Grd.Rows.Insert(DataRowCount(Grd), CurRow)
        Next
        Reselect(Grd, SelRow, ColIdx)
    End Sub

    ''' <summary>The rows of the selected cells (or the current row), top first, without the new-row placeholder.</summary>
    Private Function SelectedRows(Grd As DataGridView) As List(Of DataGridViewRow)
        Dim RowSet As New HashSet(Of DataGridViewRow)
        For Each SelRow As DataGridViewRow In Grd.SelectedRows
            RowSet.Add(SelRow)
        Next
        For Each SelCel As DataGridViewCell In Grd.SelectedCells
            RowSet.Add(Grd.Rows(SelCel.RowIndex))
        Next
        If RowSet.Count = 0 AndAlso Grd.CurrentRow IsNot Nothing Then RowSet.Add(Grd.CurrentRow)
        Return RowSet.Where(Function(r) Not r.IsNewRow).OrderBy(Function(r) r.Index).ToList
    End Function

    ''' <summary>Rows less the new-row placeholder.</summary>
    Private Function DataRowCount(Grd As DataGridView) As Integer
        Return Grd.Rows.Count - If(Grd.AllowUserToAddRows AndAlso Grd.Rows.Count > 0 AndAlso Grd.Rows(Grd.Rows.Count - 1).IsNewRow, 1, 0)
    End Function

    Private Function CurrentColumn(Grd As DataGridView) As Integer
        If Grd.CurrentCell IsNot Nothing Then Return Grd.CurrentCell.ColumnIndex
        Return FirstVisibleColumn(Grd)
    End Function

    Private Function FirstVisibleColumn(Grd As DataGridView) As Integer
        ' Read from the columns themselves: Mono's GetFirstColumn(Visible) finds none.
        Dim VisCol As DataGridViewColumn = VisibleColumns(Grd).FirstOrDefault
        Return If(VisCol Is Nothing, -1, VisCol.Index)
    End Function

    Private Sub SetCurrentRow(Grd As DataGridView, RowIdx As Integer)
        Dim ColIdx As Integer = FirstVisibleColumn(Grd)
        If ColIdx < 0 OrElse Not Grd.Rows(RowIdx).Visible Then Exit Sub
        Grd.CurrentCell = Grd(ColIdx, RowIdx)
    End Sub

    ''' <summary>Selects the moved rows again, the first of them current in column ColIdx.</summary>
    Private Sub Reselect(Grd As DataGridView, SelRow As List(Of DataGridViewRow), ColIdx As Integer)
        If ColIdx >= 0 AndAlso SelRow(0).Visible Then Grd.CurrentCell = Grd(ColIdx, SelRow(0).Index)
        Grd.ClearSelection()
        For Each CurRow As DataGridViewRow In SelRow
            If Grd.SelectionMode = DataGridViewSelectionMode.FullRowSelect OrElse Grd.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect AndAlso ColIdx < 0 Then
                CurRow.Selected = True
            ElseIf ColIdx >= 0 Then
                CurRow.Cells(ColIdx).Selected = True
            End If
        Next
    End Sub
#End Region

#Region " Clipboard Editing "
    ''' <summary>Copies the selected cells to the clipboard (tab separated text and HTML).</summary>
    Public Sub Copy(Grd As DataGridView)
        If Grd.GetCellCount(DataGridViewElementStates.Selected) = 0 Then Exit Sub
        Dim ClpObj As DataObject = Grd.GetClipboardContent
        If ClpObj IsNot Nothing Then Clipboard.SetDataObject(ClpObj, True)
    End Sub

    ''' <summary>Copies the selected cells to the clipboard and empties the ones that are not read-only.</summary>
    Public Sub Cut(Grd As DataGridView)
        If Grd.GetCellCount(DataGridViewElementStates.Selected) = 0 Then Exit Sub
        Copy(Grd)
        For Each SelCel As DataGridViewCell In Grd.SelectedCells
            If Not SelCel.ReadOnly AndAlso Not SelCel.OwningRow.IsNewRow Then SelCel.Value = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Pastes tab separated clipboard text from the current cell on, one line per row and one
    ''' field per visible column; rows are added when the text runs past the last one. Read-only
    ''' cells and values the column's type cannot take are left as they are.
    ''' </summary>
    Public Sub Paste(Grd As DataGridView)
        If Not Clipboard.ContainsText Then Exit Sub
        Dim LinLst As List(Of String) = Clipboard.GetText.Replace(vbCrLf, vbLf).Split(ChrW(10)).ToList
        If LinLst.Count > 0 AndAlso LinLst(LinLst.Count - 1).Length = 0 Then LinLst.RemoveAt(LinLst.Count - 1)
        If LinLst.Count = 0 Then Exit Sub

        Dim VisCol As List(Of DataGridViewColumn) = VisibleColumns(Grd)
        If VisCol.Count = 0 Then Exit Sub
        Dim BegRow As Integer = 0, BegCol As Integer = 0
        If Grd.CurrentCell IsNot Nothing Then
            BegRow = Grd.CurrentCell.RowIndex
            BegCol = Math.Max(0, VisCol.IndexOf(Grd.Columns(Grd.CurrentCell.ColumnIndex)))
        End If

        For LinIdx As Integer = 0 To LinLst.Count - 1
            Dim RowIdx As Integer = BegRow + LinIdx
            While RowIdx >= DataRowCount(Grd)
                Grd.Rows.Add()
            End While
            Dim FldLst As String() = LinLst(LinIdx).Split(ChrW(9))
            For FldIdx As Integer = 0 To FldLst.Length - 1
                If BegCol + FldIdx >= VisCol.Count Then Exit For
                Dim CurCel As DataGridViewCell = Grd(VisCol(BegCol + FldIdx).Index, RowIdx)
                If CurCel.ReadOnly Then Continue For
                Dim NewVal As Object = Nothing
                If ConvertText(FldLst(FldIdx), CurCel.ValueType, NewVal) Then CurCel.Value = NewVal
            Next
        Next
    End Sub

    ''' <summary>Text as a value of ValTyp; False when it is not one.</summary>
    Private Function ConvertText(TxtStr As String, ValTyp As Type, ByRef NewVal As Object) As Boolean
        If ValTyp Is Nothing OrElse ValTyp Is GetType(String) OrElse ValTyp Is GetType(Object) Then
            NewVal = TxtStr : Return True
        End If
        If TxtStr.Trim.Length = 0 Then
            NewVal = Nothing : Return True
        End If
        Try
            NewVal = Convert.ChangeType(TxtStr.Trim, If(Nullable.GetUnderlyingType(ValTyp), ValTyp))
            Return True
        Catch Ex As Exception When TypeOf Ex Is FormatException OrElse TypeOf Ex Is InvalidCastException OrElse TypeOf Ex Is OverflowException
            Return False
        End Try
    End Function
#End Region

#Region " Grid Content "
    ''' <summary>The report title: the grid's Tag, else its form's caption, else its name.</summary>
    Friend Function GridTitle(Grd As DataGridView) As String
        If TypeOf Grd.Tag Is String AndAlso CStr(Grd.Tag).Trim.Length > 0 Then Return CStr(Grd.Tag).Trim
        Dim HstFrm As Form = Grd.FindForm
        If HstFrm IsNot Nothing AndAlso HstFrm.Text.Trim.Length > 0 Then Return HstFrm.Text.Trim
        If Grd.Name.Length > 0 Then Return Grd.Name
        Return "Report"
    End Function

    ''' <summary>Visible columns in display order.</summary>
    Friend Function VisibleColumns(Grd As DataGridView) As List(Of DataGridViewColumn)
        Return Grd.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
    End Function

    ''' <summary>Visible rows without the new-row placeholder.</summary>
    Friend Function DataRows(Grd As DataGridView) As List(Of DataGridViewRow)
        Return Grd.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow AndAlso r.Visible).ToList
    End Function

    ''' <summary>A cell's text as the grid shows it.</summary>
    Friend Function CellText(CurCel As DataGridViewCell) As String
        If CurCel.Value Is Nothing OrElse IsDBNull(CurCel.Value) Then Return ""
        If TypeOf CurCel Is DataGridViewCheckBoxCell OrElse TypeOf CurCel Is DataGridViewImageCell Then Return CurCel.Value.ToString
        Dim FmtVal As Object = CurCel.FormattedValue
        Return If(FmtVal Is Nothing, "", FmtVal.ToString)
    End Function

    ''' <summary>True for a cell that holds or is typed as a number.</summary>
    Private Function IsNumCell(CurCel As DataGridViewCell) As Boolean
        If CurCel.Value IsNot Nothing AndAlso Not IsDBNull(CurCel.Value) Then Return IsNumType(CurCel.Value.GetType)
        Return IsNumType(CurCel.ValueType)
    End Function

    Friend Function IsNumType(ValTyp As Type) As Boolean
        If ValTyp Is Nothing Then Return False
        Select Case Type.GetTypeCode(If(Nullable.GetUnderlyingType(ValTyp), ValTyp))
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The grid as a table of text, as shown: columns named by their headers, one row per visible
    ''' row; named by the report title.
    ''' </summary>
    Friend Function GridTable(Grd As DataGridView) As DataTable
        Dim DatTbl As New DataTable(GridTitle(Grd))
        Dim VisCol As List(Of DataGridViewColumn) = VisibleColumns(Grd)
        For Each CurCol As DataGridViewColumn In VisCol
            Dim ColNam As String = If(CurCol.HeaderText.Length > 0, CurCol.HeaderText, CurCol.Name)
            Dim BasNam As String = ColNam, DupCnt As Integer = 1
            While DatTbl.Columns.Contains(ColNam)
                DupCnt += 1 : ColNam = BasNam & DupCnt.ToString
            End While
            DatTbl.Columns.Add(ColNam, GetType(String))
        Next
        For Each CurRow As DataGridViewRow In DataRows(Grd)
            DatTbl.Rows.Add(VisCol.Select(Function(c) CObj(CellText(CurRow.Cells(c.Index)))).ToArray)
        Next
        Return DatTbl
    End Function

    ''' <summary>
    ''' The grid as a web page: title, then a table of the visible columns and rows, numbers right
    ''' aligned. AsShown gives the cells' shown text and colours; otherwise their plain values.
    ''' </summary>
    Friend Function GridHtml(Grd As DataGridView, AsShown As Boolean) As String
        Dim RepTit As String = GridTitle(Grd)
        Dim VisCol As List(Of DataGridViewColumn) = VisibleColumns(Grd)
        Dim Result As New StringBuilder(100000)
        Result.Append("<html><head><meta charset='utf-8'><title>" & SupExtDataTable.HtmEnc(RepTit) & "</title></head><body>")
        Result.Append("<font face='Arial' size='2'><b>" & SupExtDataTable.HtmEnc(RepTit) & "</b></font><br><br>")
        Result.AppendLine()
        Result.Append("<table style='border-collapse: collapse' border='1' bordercolor='#000000' cellpadding='2'>")
        Result.Append("<tr>")
        For Each CurCol As DataGridViewColumn In VisCol
            Result.Append("<th><font face='Arial' size='2'>" & SupExtDataTable.HtmEnc(CurCol.HeaderText) & "</font></th>")
        Next
        Result.Append("</tr>")
        Result.AppendLine()
        For Each CurRow As DataGridViewRow In DataRows(Grd)
            Result.Append("<tr>")
            For Each CurCol As DataGridViewColumn In VisCol
                Dim CurCel As DataGridViewCell = CurRow.Cells(CurCol.Index)
                Dim TdaBeg As String = "<td valign='top'" & If(IsNumCell(CurCel), " align='right'", "")
                Dim FntBeg As String = "<font face='Arial' size='2'"
                Dim CelStr As String
                If AsShown Then
                    CelStr = CellText(CurCel)
                    Dim CelSty As DataGridViewCellStyle = If(CurCel.HasStyle, CurCel.Style, If(CurRow.HasDefaultCellStyle, CurRow.DefaultCellStyle, Nothing))
                    If CelSty IsNot Nothing Then
                        If Not CelSty.BackColor.IsEmpty Then TdaBeg &= " bgcolor='" & ColorTranslator.ToHtml(CelSty.BackColor) & "'"
                        If Not CelSty.ForeColor.IsEmpty Then FntBeg &= " color='" & ColorTranslator.ToHtml(CelSty.ForeColor) & "'"
                    End If
                Else
                    CelStr = If(CurCel.Value Is Nothing OrElse IsDBNull(CurCel.Value), "", Convert.ToString(CurCel.Value, Globalization.CultureInfo.CurrentCulture))
                End If
                Result.Append(TdaBeg & ">" & FntBeg & ">" & SupExtDataTable.HtmEnc(CelStr) & "</font></td>")
            Next
            Result.Append("</tr>")
            Result.AppendLine()
        Next
        Result.Append("</table></body></html>")
        Return Result.ToString
    End Function
#End Region

#Region " Output "
    ''' <summary>Opens the grid as a page in the system's web browser (for printing).</summary>
    <Extension>
    Public Sub SendToBrowser(Grd As DataGridView)
        SupExtWebReport.OpenInBrowser(GridHtml(Grd, True))
    End Sub

    ''' <summary>Copies the whole grid with its headers to the clipboard (tab separated text and HTML).</summary>
    <Extension>
    Public Sub SendToClipboard(Grd As DataGridView)
        SupExtDataTable.SaveClip(GridTable(Grd))
    End Sub

    ''' <summary>
    ''' Opens the grid as a new workbook in Excel; AsShown sends the cells' shown text and colours,
    ''' otherwise their plain values (full precision numbers).
    ''' </summary>
    <Extension>
    Public Sub SendToExcel(Grd As DataGridView, AsShown As Boolean)
        SupExtWebReport.OpenInOffice("Excel.Application", SupExtWebReport.TempFile(GridHtml(Grd, AsShown), GridTitle(Grd), ".htm"))
    End Sub

    ''' <summary>
    ''' Opens the grid as a table in a new Word document; AsShown as for SendToExcel.
    ''' </summary>
    <Extension>
    Public Sub SendToWord(Grd As DataGridView, AsShown As Boolean)
        SupExtWebReport.OpenInOffice("Word.Application", SupExtWebReport.TempFile(GridHtml(Grd, AsShown), GridTitle(Grd), ".htm"))
    End Sub

    ' The same four outputs for a report browser. They sit beside the grid ones because the
    ' dialogs call SendTo*(x) without a prefix for grids and browsers alike (see SupExtWebBrowser).

    ''' <summary>Opens the browser's report in the system's web browser (for printing).</summary>
    <Extension>
    Public Sub SendToBrowser(WebWin As WebBrowser)
        SupExtWebReport.ReportToBrowser(WebWin)
    End Sub

    ''' <summary>Copies the browser's report to the clipboard as HTML and as tab separated text.</summary>
    <Extension>
    Public Sub SendToClipboard(WebWin As WebBrowser)
        SupExtWebReport.ReportToClipboard(WebWin)
    End Sub

    ''' <summary>Opens the browser's report as a new workbook in Excel.</summary>
    <Extension>
    Public Sub SendToExcel(WebWin As WebBrowser)
        SupExtWebReport.ReportToExcel(WebWin)
    End Sub

    ''' <summary>Opens the browser's report as a new document in Word.</summary>
    <Extension>
    Public Sub SendToWord(WebWin As WebBrowser)
        SupExtWebReport.ReportToWord(WebWin)
    End Sub

    ''' <summary>
    ''' Asks for a file and saves the grid there as shown: comma or tab separated text, a web page
    ''' or XML, by the chosen type.
    ''' </summary>
    <Extension>
    Public Sub SendToFile(Grd As DataGridView)
        Using FilDlg As New SaveFileDialog
            FilDlg.Title = "Save " & GridTitle(Grd)
            FilDlg.Filter = "Comma Delimited (*.csv)|*.csv|Tab Delimited (*.txt)|*.txt|Web Page (*.htm)|*.htm;*.html|XML Data (*.xml)|*.xml"
            FilDlg.FileName = GridTitle(Grd)
            FilDlg.DefaultExt = "csv"
            FilDlg.AddExtension = True
            FilDlg.OverwritePrompt = True
            If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub
            SaveGrid(Grd, FilDlg.FileName)
        End Using
    End Sub

    ''' <summary>Writes the grid to FilNam in the format its extension names (.txt tab separated, .htm/.html, .xml, else CSV).</summary>
    Friend Sub SaveGrid(Grd As DataGridView, FilNam As String)
        Select Case Path.GetExtension(FilNam).ToLower
            Case ".txt"
                Dim DatTbl As DataTable = GridTable(Grd)
                Dim OutStr As New StringBuilder
                OutStr.AppendLine(String.Join(vbTab, DatTbl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each DatRow As DataRow In DatTbl.Rows
                    OutStr.AppendLine(String.Join(vbTab, DatRow.ItemArray.Select(Function(v) CStr(v).Replace(vbTab, " "))))
                Next
                File.WriteAllText(FilNam, OutStr.ToString)
            Case ".htm", ".html"
                File.WriteAllText(FilNam, GridHtml(Grd, True), Encoding.UTF8)
            Case ".xml"
                SupExtDataTable.SaveXml(GridTable(Grd), FilNam)
            Case Else
                SupExtDataTable.SaveCSV(GridTable(Grd), FilNam)
        End Select
    End Sub

    ''' <summary>
    ''' Places the grid in the drawing as a table at a picked point: a title row (the report
    ''' title), a header row and one row per visible grid row, text height TEXTSIZE, numbers right
    ''' aligned, cell colours carried over.
    ''' </summary>
    <Extension>
    Public Sub SendToTable(Grd As DataGridView)
        Dim VisCol As List(Of DataGridViewColumn) = VisibleColumns(Grd)
        Dim VisRow As List(Of DataGridViewRow) = DataRows(Grd)
        If VisCol.Count = 0 Then Exit Sub

        Dim ActDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim PntRes As PromptPointResult = ActDoc.Editor.GetPoint(New PromptPointOptions(vbLf & "DS> Pick Table Insertion Point: "))
        If PntRes.Status <> PromptStatus.OK Then Exit Sub

        Using ActDoc.LockDocument
            Dim ActDbs As Database = ActDoc.Database
            Dim TxtHgt As Double = ActDbs.Textsize
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim CurSpc As BlockTableRecord = ActTrn.GetObject(ActDbs.CurrentSpaceId, OpenMode.ForWrite)
                Dim NewTbl As New Table
                NewTbl.SetDatabaseDefaults()
                NewTbl.Position = PntRes.Value.TransformBy(ActDoc.Editor.CurrentUserCoordinateSystem)
                NewTbl.SetSize(VisRow.Count + 2, VisCol.Count)
                NewTbl.Rows(0).Style = "_TITLE"
                NewTbl.Rows(1).Style = "_HEADER"
                For RowIdx As Integer = 0 To NewTbl.Rows.Count - 1
                    NewTbl.Rows(RowIdx).Height = TxtHgt * 2
                Next

                ' Title row: the title in the first cell.
                NewTbl.Cells(0, 0).TextString = GridTitle(Grd)
                NewTbl.Cells(0, 0).TextHeight = TxtHgt * 1.25
                NewTbl.Cells(0, 0).Alignment = CellAlignment.MiddleLeft

                For ColIdx As Integer = 0 To VisCol.Count - 1
                    Dim CurCol As DataGridViewColumn = VisCol(ColIdx)
                    Dim MaxLen As Integer = CurCol.HeaderText.Length
                    With NewTbl.Cells(1, ColIdx)
                        .TextString = CurCol.HeaderText
                        .TextHeight = TxtHgt
                        .Alignment = CellAlignment.MiddleCenter
                    End With
                    For RowIdx As Integer = 0 To VisRow.Count - 1
                        Dim CurCel As DataGridViewCell = VisRow(RowIdx).Cells(CurCol.Index)
                        Dim CelStr As String = CellText(CurCel)
                        MaxLen = Math.Max(MaxLen, CelStr.Length)
                        With NewTbl.Cells(RowIdx + 2, ColIdx)
                            .TextString = CelStr
                            .TextHeight = TxtHgt
                            .Alignment = If(IsNumCell(CurCel), CellAlignment.MiddleRight, CellAlignment.MiddleLeft)
                            If CurCel.HasStyle AndAlso Not CurCel.Style.BackColor.IsEmpty Then .BackgroundColor = Teigha.Colors.Color.FromColor(CurCel.Style.BackColor)
                        End With
                    Next
                    ' Width: the longest text at about 0.9 of the height per character, plus a margin.
                    NewTbl.Columns(ColIdx).Width = Math.Max(1, MaxLen) * TxtHgt * 0.9 + TxtHgt * 2
                Next

                NewTbl.GenerateLayout()
                CurSpc.AppendEntity(NewTbl)
                ActTrn.AddNewlyCreatedDBObject(NewTbl, True)
                ActTrn.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Asks at the command line where the grid (a report built in code and never shown) goes:
    ''' Browser, Clipboard, Excel, File, Screen (listed on the command line), Table or Word.
    ''' </summary>
    Public Sub PromptOutput(Grd As DataGridView)
        Dim ActEdt As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim KeyOpt As New PromptKeywordOptions(vbLf & "DS> Output " & GridTitle(Grd) & " To")
        For Each KeyWrd As String In {"Browser", "Clipboard", "Excel", "File", "Screen", "Table", "Word"}
            KeyOpt.Keywords.Add(KeyWrd)
        Next
        KeyOpt.Keywords.Default = "Screen"
        KeyOpt.AllowNone = True
        Dim KeyRes As PromptResult = ActEdt.GetKeywords(KeyOpt)
        If KeyRes.Status <> PromptStatus.OK Then Exit Sub
        Select Case KeyRes.StringResult
            Case "Browser" : SendToBrowser(Grd)
            Case "Clipboard" : SendToClipboard(Grd)
            Case "Excel" : SendToExcel(Grd, False)
            Case "File" : SendToFile(Grd)
            Case "Screen" : SendToScreen(Grd, ActEdt)
            Case "Table" : SendToTable(Grd)
            Case "Word" : SendToWord(Grd, False)
        End Select
    End Sub

    ''' <summary>Lists the grid on the command line: title, headers and rows in padded columns.</summary>
    Private Sub SendToScreen(Grd As DataGridView, ActEdt As Editor)
        Dim DatTbl As DataTable = GridTable(Grd)
        Dim ColWid As New List(Of Integer)
        For ColIdx As Integer = 0 To DatTbl.Columns.Count - 1
            Dim CurIdx As Integer = ColIdx
            ColWid.Add(Math.Max(DatTbl.Columns(ColIdx).ColumnName.Length, DatTbl.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(CurIdx)).Length).DefaultIfEmpty(0).Max))
        Next
        ActEdt.WriteMessage(vbLf & DatTbl.TableName)
        ActEdt.WriteMessage(vbLf & String.Join("  ", DatTbl.Columns.Cast(Of DataColumn).Select(Function(c, i) c.ColumnName.PadRight(ColWid(i)))).TrimEnd)
        ActEdt.WriteMessage(vbLf & String.Join("  ", ColWid.Select(Function(w) New String("-"c, w))))
        For Each DatRow As DataRow In DatTbl.Rows
            ActEdt.WriteMessage(vbLf & String.Join("  ", DatRow.ItemArray.Select(Function(v, i) CStr(v).Replace(vbCrLf, " ").Replace(vbLf, " ").PadRight(ColWid(i)))).TrimEnd)
        Next
        ActEdt.WriteMessage(vbLf)
    End Sub
#End Region

#Region "Rich Text"
    ''' <summary>Opens the box's text as a page in the system's web browser (for printing).</summary>
    <Extension>
    Public Sub SendToBrowser(ByVal RtfBox As RichTextBox)
        SupExtWebReport.OpenInBrowser("<html><body><p>" & RtfBox.GetHtml() & "</p></body></html>")
    End Sub
#End Region

End Module
