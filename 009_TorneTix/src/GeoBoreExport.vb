' Exports borehole data held on drawing block references, either to sheets in a running Excel
' instance or to CSV, HTML or XML files. On load, GeoBoreSupport.CoresInDrawing fills WrkDic,
' which maps each core name to its block reference, and the names go into CorLst. Any change to
' the core selection rescans the chosen cores and rebuilds the header and borehole field lists
' from the union of their field names. Accept_Click then builds a Header table with one row per
' core and a Boreholes table with one row per data row, using only the ticked fields, and writes
' both out. IsInit holds back rescans until loading is complete.
Imports System.Collections.Generic

Imports System.Data
Imports System.Linq

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices

Public Class GeoBoreExport

    ''' <summary>
    ''' True during MainForm_Load so that the SetSelected calls made by SelAll_Click do not start a
    ''' full rescan for every list item.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Upper-cased header keys gathered across every rescan and never cleared, so a field stays
    ''' listed after the core that supplied it is deselected.
    ''' </summary>
    Private HdrFld As New List(Of String)
    Private HolFld As New List(Of String)

    ''' <summary>
    ''' Used as the registry subkey for saved options and as the help topic.
    ''' </summary>
    Private ObjKey As String = "GeoBorExp"

    ''' <summary>
    ''' Core name to block reference id, filled once on load; every CorLst item text must be a key
    ''' here, because later handlers index it by that text.
    ''' </summary>
    Private WrkDic As Dictionary(Of String, ObjectId)

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        ' With no core selected nothing is built and only a message is shown.
        If CorLst.SelectedItems.Count > 0 Then
            '
            '   Create Tables for Header and Boreholes
            '
            Dim HdrTbl As New System.Data.DataTable
            HdrTbl.TableName = "Header"
            ' The fixed name and position columns come first, followed by the ticked header fields
            ' in the order shown in HdrLst, which the up and down buttons control.
            HdrTbl.Columns.Add("BorNam", GetType(String))
            HdrTbl.Columns.Add("BorNor", GetType(String))
            HdrTbl.Columns.Add("BorEas", GetType(String))
            HdrTbl.Columns.Add("BorElv", GetType(String))
            For Each Fld As String In HdrLst.SelectedItems
                HdrTbl.Columns.Add(Fld, GetType(String))
            Next

            Dim HolTbl As New System.Data.DataTable
            HolTbl.TableName = "Boreholes"
            HolTbl.Columns.Add("BorNam", GetType(String))
            For Each Fld As String In HolLst.SelectedItems
                HolTbl.Columns.Add(Fld, GetType(String))
            Next
            '
            '   Loop through Core Selected Names
            '
            ProgressInit(ActEdt(), "Processing: ", CorLst.SelectedItems.Count)
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Walks every item by index and tests its selection, so output rows follow the sorted
            ' order of CorLst rather than the order in which items were clicked.
            For I As Integer = 0 To CorLst.Items.Count - 1
                If CorLst.GetSelected(I) Then
                    Dim BorNam As String = CStr(CorLst.Items(I))
                    Dim BorID As ObjectId = WrkDic(BorNam)
                    EchoString(ActEdt(), "DS> Processing Borehole [" & BorNam & "]" & StrDup(10, " "), False)
                    ' The read goes through the transaction opened just above, which must stay
                    ' open until all cores are read.
                    Dim HolBic As BlockReference = BorID.GetObject(OpenMode.ForRead)
                    Dim EedTyp() As TypedValue = HolBic.GetXDataForApplication(GeoBoreSupport.GeoDatNam)?.AsArray()
                    Dim HdrDic As Dictionary(Of String, String) = GeoBoreSupport.GetBoreHead(WrkDic(BorNam))
                    Dim HolTbl0 As System.Data.DataTable = GeoBoreSupport.GetBoreData(WrkDic(BorNam))
                    '
                    '   Update Header Table
                    '
                    Dim HrdRow As System.Data.DataRow = HdrTbl.Rows.Add
                    HrdRow("BorNam") = BorNam
                    ' Northing comes from Y, easting from X and elevation from Z of the block
                    ' insertion point, each stored as text.
                    HrdRow("BorNor") = HolBic.Position.Y.ToString
                    HrdRow("BorEas") = HolBic.Position.X.ToString
                    HrdRow("BorElv") = HolBic.Position.Z.ToString
                    ' Only header values whose key matches a ticked column are copied, and the
                    ' match ignores case; for example the key "Depth" matches column "DEPTH", and
                    ' the DataRow indexer resolves the name without regard to case.
                    Dim Values As Dictionary(Of String, String) = GeoBoreSupport.GetBoreHead(WrkDic(BorNam))
                    For Each HdrPar As KeyValuePair(Of String, String) In Values
                        Dim HdrField As Boolean = False
                        For Each HrdCol As System.Data.DataColumn In HdrTbl.Columns
                            If HrdCol.ColumnName.ToUpper = HdrPar.Key.ToUpper Then
                                HdrField = True
                                Exit For
                            End If
                        Next
                        If HdrField Then
                            HrdRow(HdrPar.Key) = Values(HdrPar.Key)
                        End If
                    Next
                    '
                    '   Update Borehole Table
                    '
                    For J As Integer = 0 To HolTbl0.Rows.Count - 1
                        Dim HolRow As System.Data.DataRow = HolTbl.Rows.Add
                        HolRow("BorNam") = BorNam
                        For Each HolCol As System.Data.DataColumn In HolTbl0.Columns
                            If HolTbl.Columns.Contains(HolCol.ColumnName) Then
                                ' ToString turns each cell to text, so a DBNull cell becomes an
                                ' empty string.
                                HolRow(HolCol.ColumnName) = HolTbl0.Rows(J)(HolCol.ColumnName).ToString
                            End If
                        Next
                    Next
                    ProgressBump(ActEdt)
                End If
            Next
                ' Committing ends the read-only transaction; nothing was modified.
                ActTrn.Commit()
            End Using
            ProgressStop(ActEdt)
            '
            '   Export Data
            '
            If OptExl.Checked Then
                Dim ObjApp As Object
                Try
                    ' GetObject with no path attaches to an Excel instance that is already
                    ' running. If none is running it throws, and the Catch below reports the
                    ' error.
                    ObjApp = GetObject(, "Excel.Application")
                    '
                    '   Create Sheets
                    '
                    With ObjApp
                        ' Each table gets a new sheet named after TableName. Its data travels
                        ' through the clipboard via SaveClip and is pasted into the active sheet;
                        ' the pasted range then becomes the selection that AutoFit resizes.
                        .Worksheets.Add.Name = HdrTbl.TableName
                        .Worksheets(HdrTbl.TableName).Activate()
                        SupExtDataTable.SaveClip(HdrTbl)                    '   Copy Table
                        .ActiveSheet.Paste()                                '   Paste on Active Sheet
                        .Selection.Columns.AutoFit()                        '   AutoFit Columns
                        .Worksheets.Add.Name = HolTbl.TableName
                        .Worksheets(HolTbl.TableName).Activate()
                        SupExtDataTable.SaveClip(HolTbl)                    '   Copy Table
                        .ActiveSheet.Paste()                                '   Paste on Active Sheet
                        .Selection.Columns.AutoFit()                        '   AutoFit Columns
                    End With
                Catch Ex As Exception
                    EchoString(ActEdt(), "DS> Error Creating or Populating Sheets", True)
                Finally
                    ' Only the local reference is dropped; Excel stays open with the new sheets.
                    ObjApp = Nothing
                End Try
            Else
                ' Index 0 writes CSV, 1 writes HTML and 2 writes XML, using fixed file names
                ' appended to the folder text. Any other index writes nothing.
                Select Case FmtLst.SelectedIndex
                    Case 0
                        SupExtDataTable.SaveCSV(HdrTbl, FolVal.Text & "header.csv")
                        SupExtDataTable.SaveCSV(HolTbl, FolVal.Text & "borehole.csv")
                    Case 1
                        SupExtDataTable.SaveHTML(HdrTbl, FolVal.Text & "header.htm")
                        SupExtDataTable.SaveHTML(HolTbl, FolVal.Text & "borehole.htm")
                    Case 2
                        SupExtDataTable.SaveXml(HdrTbl, FolVal.Text & "header.xml")
                        SupExtDataTable.SaveXml(HolTbl, FolVal.Text & "borehole.xml")
                End Select
            End If

            ' The form closes after export even when the Excel step has failed.
            Me.Close()
        Else
            MsgBox("Nothing to Do!", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub CorLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CorLst.SelectedIndexChanged
        If Not IsInit Then
            ' Each selection change re-reads every selected core, not just the one that changed,
            ' so the cost grows with the number of selected cores.
            ProgressInit(ActEdt, "Evaluating: ", CorLst.SelectedItems.Count)
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            For I As Integer = 0 To CorLst.Items.Count - 1
                If CorLst.GetSelected(I) Then
                    Dim BorNam As String = CStr(CorLst.Items(I))
                    Dim Values As Dictionary(Of String, String) = GeoBoreSupport.GetBoreHead(WrkDic(BorNam))
                    For Each If0 As KeyValuePair(Of String, String) In Values
                        ' Keys are upper-cased before the duplicate check, so "Depth" and "DEPTH"
                        ' produce a single entry.
                        Dim HrdFld0 As String = If0.Key.ToUpper
                        If Not HdrFld.Contains(HrdFld0) Then
                            HdrFld.Add(HrdFld0)
                        End If
                    Next
                    Dim HolTbl As System.Data.DataTable = GeoBoreSupport.GetBoreData(WrkDic(BorNam))
                    For Each Dc As System.Data.DataColumn In HolTbl.Columns
                        Dim HolFld0 As String = Dc.ColumnName.ToUpper
                        If Not HolFld.Contains(HolFld0) Then
                            HolFld.Add(HolFld0)
                        End If
                    Next
                    ProgressBump(ActEdt)
                End If
            Next
                ActTrn.Commit()
            End Using
            ProgressStop(ActEdt)
            ' Rebuilding the lists discards any order set with the up and down buttons and ticks
            ' every field again.
            HdrLst.Items.Clear()
            HdrLst.Items.AddRange(HdrFld.ToArray)
            HdrAll_Click(Nothing, Nothing)
            HolLst.Items.Clear()
            HolLst.Items.AddRange(HolFld.ToArray)
            HolAll_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub FolSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FolSel.Click
        Using FolDlg As New FolderBrowserDialog
            FolDlg.Description = "Select Folder"
            FolDlg.ShowNewFolderButton = False
            ' Opens the dialog at the current folder when one is already set.
            If FolVal.Text.Length > 0 Then
                FolDlg.SelectedPath = FolVal.Text
            End If
            If FolDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                FolVal.Text = FolDlg.SelectedPath
                ' The trailing backslash lets Accept_Click append file names directly, for example
                ' "C:\Data\" & "header.csv".
                If Not FolVal.Text.EndsWith("\") Then
                    FolVal.Text &= "\"
                End If
            End If
        End Using
    End Sub

    Private Sub HdrAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HdrAll.Click
        For I As Integer = 0 To HdrLst.Items.Count - 1
            HdrLst.SetSelected(I, True)
        Next
    End Sub

    Private Sub HdrDnn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HdrDnn.Click
        ' Moves the first selected field down one place. With [A,B,C] and A selected, B is
        ' inserted at 0 giving [B,A,B,C]; the selection moves with A to index 1, and removing
        ' index 2 leaves [B,A,C].
        If HdrLst.SelectedIndex >= 0 AndAlso HdrLst.SelectedIndex < HdrLst.Items.Count - 1 Then
            HdrLst.Items.Insert(HdrLst.SelectedIndex, HdrLst.Items(HdrLst.SelectedIndex + 1))
            HdrLst.Items.RemoveAt(HdrLst.SelectedIndex + 1)
        End If
    End Sub

    Private Sub HdrNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HdrNon.Click
        For I As Integer = 0 To HdrLst.Items.Count - 1
            HdrLst.SetSelected(I, False)
        Next
    End Sub

    Private Sub HdrUpp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HdrUpp.Click
        ' Moves the first selected field up one place. With [A,B,C] and B selected, A is inserted
        ' at 2 giving [A,B,A,C]; removing index 0 leaves [B,A,C] with B now at index 0.
        If HdrLst.SelectedIndex > 0 Then
            HdrLst.Items.Insert(HdrLst.SelectedIndex + 1, HdrLst.Items(HdrLst.SelectedIndex - 1))
            HdrLst.Items.RemoveAt(HdrLst.SelectedIndex - 1)
        End If
    End Sub

    Private Sub HolAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HolAll.Click
        For I As Integer = 0 To HolLst.Items.Count - 1
            HolLst.SetSelected(I, True)
        Next
    End Sub

    Private Sub HolDnn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HolDnn.Click
        If HolLst.SelectedIndex >= 0 AndAlso HolLst.SelectedIndex < HolLst.Items.Count - 1 Then
            HolLst.Items.Insert(HolLst.SelectedIndex, HolLst.Items(HolLst.SelectedIndex + 1))
            HolLst.Items.RemoveAt(HolLst.SelectedIndex + 1)
        End If
    End Sub

    Private Sub HolNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HolNon.Click
        For I As Integer = 0 To HolLst.Items.Count - 1
            HolLst.SetSelected(I, False)
        Next
    End Sub

    Private Sub HolUpp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HolUpp.Click
        If HolLst.SelectedIndex > 0 Then
            HolLst.Items.Insert(HolLst.SelectedIndex + 1, HolLst.Items(HolLst.SelectedIndex - 1))
            HolLst.Items.RemoveAt(HolLst.SelectedIndex - 1)
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Saves the output choice and file format under the MapWorks key so MainForm_Load can
        ' restore them.
        RegPutValue("MapWorks", ObjKey, "OptExl", OptExl.Checked)
        RegPutValue("MapWorks", ObjKey, "OptFil", OptFil.Checked)
        RegPutValue("MapWorks", ObjKey, "FmtLst", FmtLst.SelectedIndex)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt()) Then
            SetDark(Me)
        End If
        If Not Diagnostics.Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If
        ' The defaults apply when nothing is stored yet: Excel on, file output off, format CSV.
        OptExl.Checked = RegGetValue("MapWorks", ObjKey, "OptExl", True)
        OptFil.Checked = RegGetValue("MapWorks", ObjKey, "OptFil", False)
        FmtLst.SelectedIndex = RegGetValue("MapWorks", ObjKey, "FmtLst", 0)

        ' CoresInDrawing runs inside this transaction so that it can open drawing objects.
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            WrkDic = GeoBoreSupport.CoresInDrawing
            If WrkDic.Count > 0 Then
                For Each KVP As KeyValuePair(Of String, ObjectId) In WrkDic
                    CorLst.Items.Add(KVP.Key)
                Next
                ' Setting Sorted after the items are added sorts them alphabetically.
                CorLst.Sorted = True
            End If
            ActTrn.Commit()
        End Using
        ' Runs while IsInit is still True, so selecting every core triggers no rescans; a single
        ' explicit rescan follows once IsInit is cleared.
        SelAll_Click(Nothing, Nothing)
        FolVal.Text = Prefix(ActEdt)
        IsInit = False
        CorLst_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub OptFil_CheckedChanged(sender As Object, e As System.EventArgs) Handles OptFil.CheckedChanged
        ' The folder and format controls are usable only while file output is chosen.
        FolLbl.Enabled = OptFil.Checked
        FolSel.Enabled = OptFil.Checked
        FmtLbl.Enabled = OptFil.Checked
        FmtLst.Enabled = OptFil.Checked
    End Sub

    Private Sub SelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelAll.Click
        For I As Integer = 0 To CorLst.Items.Count - 1
            CorLst.SetSelected(I, True)
        Next
    End Sub

    Private Sub SelNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelNon.Click
        For I As Integer = 0 To CorLst.Items.Count - 1
            CorLst.SetSelected(I, False)
        Next
    End Sub

    Private Sub SelDwg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelDwg.Click
        ' The form is hidden so the user can pick objects in the drawing.
        FormHide(ActEdt, Me, False)
        Dim Arguments As New List(Of TypedValue)
        EchoString(ActEdt(), "DS> Select Boreholes Process ...", True)
        ' DXF code 0 "INSERT" limits the selection to block references, and code 1001 keeps only
        ' those carrying xdata for GeoDatNam.
        Arguments.Add(New TypedValue(0, "INSERT"))
        Arguments.Add(New TypedValue(1001, GeoBoreSupport.GeoDatNam))
        Dim SelTyp As New SelectionFilter(Arguments.ToArray)
        Dim Result As PromptSelectionResult = ActEdt.GetSelection(SelTyp)
        If Result.Status = PromptStatus.OK Then
            Dim Selected As New List(Of ObjectId)(Result.Value.GetObjectIds())
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each BorId As ObjectId In Selected
                    ' The name is built from the second xdata value, the text SplitLast returns
                    ' for the "¦" separator, and is upper-cased for comparison with the list
                    ' items. Matching items are only added to the selection, and each SetSelected
                    ' triggers a rescan.
                    Dim BorNam As String = SplitLast(CType(BorId.GetObject(OpenMode.ForRead), BlockReference).GetXDataForApplication(GeoBoreSupport.GeoDatNam).AsArray(1).Value.ToString, "¦")
                    For I As Integer = 0 To CorLst.Items.Count - 1
                        If CorLst.Items(I) = BorNam.ToUpper Then
                            CorLst.SetSelected(I, True)
                        End If
                    Next
                Next
                ActTrn.Commit()
            End Using
        End If
        ' Shows the form again whether or not the selection succeeded.
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
