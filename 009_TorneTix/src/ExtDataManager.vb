' Edits and reports the named fields stored in each selected entity's DSMW_XDATA extended data.
' ObjSel_Click picks entities, keeps their ids in OidLst and fills FldLst with every field name
' found on them. CmdLst chooses a command, DoGray enables only the inputs that command reads, and
' CmdPrc_Click runs it over every id in OidLst. Each command reads an entity's fields as a string
' dictionary through SupExtEntity.GetExtended, builds a changed dictionary and writes it back with
' SetExtended, all inside one transaction that is committed only at the end. Results go into
' WrkGrd, one row per entity or per field, and the toolbar handlers export that grid.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

''' <summary>
''' OidLst holds the ids from the last successful pick, so every command works on the same entities
''' until the next pick. ObjKey names the registry entry for saved settings and is also passed to
''' the help call.
''' </summary>
Public Class ExtDataManager
#Region "Class Variables"
    ' -------- Main Object List --------
    Private OidLst As New List(Of ObjectId)

    ' -------- Field List From First Object --------
    Private FldCol As New List(Of String)

    ' -------- Registry Key --------
    Private ObjKey As String = "ExtDatMgr"
#End Region

    ' ----------------------------- [Command Combo Change] -----------------------------
    Private Sub CmdLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmdLst.SelectedIndexChanged
        ' .. Enable Input Fields
        Select Case CmdLst.Text
            ' Each case sets which of the two inputs is enabled and what their captions say.
            ' Commands not listed here, such as Field Delete, Field Sort or Data Analyze, use only
            ' the FldLst selection, so both inputs are disabled for them.
            Case "Field Add"
                DoGray(True, "Name:", True, "Default:")
            Case "Field Rename"
                DoGray(False, "Old:", True, "New:")
                ' Copies the current single selection into FldOne straight away. The list handler
                ' does this only when the selection changes while Field Rename is chosen, so
                ' without this call an earlier selection would not be picked up.
                FldLst_SelectedIndexChanged(Nothing, Nothing)
            Case "Value Factor"
                DoGray(True, "Factor:", True, "Value:")
                ' These defaults make an unchanged run add 0.0. Each number keeps its value but is
                ' rewritten in invariant form, so "12.50" becomes "12.5".
                FldOne.Text = "+" : FldTwo.Text = "0.0"
            Case "Value Set"
                DoGray(True, "Set:", False, "")
            Case Else
                DoGray(False, "", False, "")
        End Select
    End Sub

    ' ----------------------------- [Command Process] -----------------------------
    Private Sub CmdPrc_Click(sender As Object, e As EventArgs) Handles CmdPrc.Click
        ' .. Clear DataGrid
        WrkGrd.Rows.Clear() : WrkGrd.Columns.Clear()

        ' .. Declare Variables
        Dim MsgLog1 As String = ""

        ' One transaction covers the whole command, and every GetObject below opens through it.
        ' Nothing is saved until Commit after the Select Case. If an exception leaves the Using
        ' block before Commit, the transaction is disposed uncommitted and no entity keeps its
        ' changes.
        Using DtaTrn As Transaction = ActDbs().TransactionManager.StartTransaction
            ' .. Open ModelSpace
            Call ModelSpace(ActDbs, OpenMode.ForWrite)

            ' .. Define Option
            Select Case CmdLst.Text
                ' ------------------ [Attribute Copy & Fill] ------------------
                Case "Attribute Copy", "Attribute Fill"

                    ' .. Set Data Grid Columns
                    ColumnSetupTwo()

                    ' .. Progress Bar
                    Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                    ' .. Process List
                    For Each AptOne As ObjectId In OidLst
                        ' The entity is opened for write because both Attribute commands may
                        ' change it. An entity that is not a block reference, or has no
                        ' attributes, gets only a message row.
                        Dim DbObjOne As Entity = AptOne.GetObject(OpenMode.ForWrite)
                        If TypeOf DbObjOne Is BlockReference Then
                            Dim BlkRef As BlockReference = DbObjOne
                            If BlkRef.AttributeCollection.Count > 0 Then
                                ' Both maps are keyed by name: attribute tags on one side and
                                ' xdata field names on the other. A tag and a field with the same
                                ' name pair up.
                                Dim BlkAtl As Dictionary(Of String, String) = GetAttributes(BlkRef)
                                Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(DbObjOne, "DSMW_XDATA")
                                Select Case CmdLst.Text
                                    ' Attribute Copy pushes attribute values into the xdata. A
                                    ' field that matches a tag is overwritten, and a new tag
                                    ' becomes a new field. New tags are also added to FldLst, so
                                    ' they can be selected without picking again.
                                    Case "Attribute Copy"
                                        For Each AtlKvp As KeyValuePair(Of String, String) In BlkAtl
                                            If XdtObj.ContainsKey(AtlKvp.Key) Then
                                                XdtObj(AtlKvp.Key) = AtlKvp.Value
                                            Else
                                                XdtObj.Add(AtlKvp.Key, AtlKvp.Value)
                                                ' .. Add To Field List
                                                If FldLst.Items.Contains(AtlKvp.Key) = False Then
                                                    FldLst.Items.Add(AtlKvp.Key)
                                                End If
                                            End If
                                        Next

                                        ' .. Make Changes & Message
                                        If SupExtEntity.SetExtended(DbObjOne, XdtObj, "DSMW_XDATA") = True Then
                                            MsgLog1 = "Changes to Object Xdata Saved"
                                        Else
                                            MsgLog1 = "Error Saving, Layer Locked ???"
                                        End If
                                    ' Attribute Fill works the other way and builds a map with one
                                    ' entry per attribute tag. A tag gets the xdata value only
                                    ' when the entity has that field and the field is selected in
                                    ' FldLst; every other tag maps to an empty string. Example:
                                    ' tags A and B, xdata A=1 and B=2, with only A selected, gives
                                    ' A=1 and B empty.
                                    Case "Attribute Fill"
                                        ' .. Create New Dictionary
                                        Dim NewXdt As New Dictionary(Of String, String)
                                        For Each AtlKvp As KeyValuePair(Of String, String) In BlkAtl
                                            Dim AtlKey As String = AtlKvp.Key, AtlVal As String = ""
                                            ' .. If Object Contains Attribute
                                            If XdtObj.ContainsKey(AtlKey) Then
                                                If FldLst.SelectedItems.Contains(AtlKey) Then
                                                    AtlVal = XdtObj(AtlKey)
                                                End If
                                            End If
                                            NewXdt.Add(AtlKey, AtlVal)
                                        Next

                                        ' .. Make Changes & Message
                                        If SetAttributes(BlkRef, NewXdt) Then
                                            MsgLog1 = "Changes to Attributes Saved"
                                        Else
                                            MsgLog1 = "Error Saving, Layer Locked ???"
                                        End If
                                End Select
                            Else
                                MsgLog1 = "BlockReference has no Attributes"
                            End If
                        Else
                            MsgLog1 = "Object was not a BlockReference"
                        End If

                        ' .. Add Datagrid Row
                        WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                        ' .. Bump Progress Bar
                        Call ProgressBump(ActEdt)
                    Next

                    ' .. Stop Progress
                    Call ProgressStop(ActEdt)
                ' Data Analyze is read only. It builds one grid row per selected field, adds up
                ' Count, Total, Min and Max across all picked entities, and works out Average at
                ' the end.
                Case "Data Analyze"
                    ' .. Anything Selected ???
                    Dim IntFld As Integer = FldLst.SelectedItems.Count
                    If IntFld > 0 Then
                        ' .. Setup Columns
                        Dim Columns() As String = {"Field", "Count", "Total", "Min", "Max", "Average"}

                        ' Columns are named with a leading underscore. The code finds the field
                        ' cell by the name "_Field" and the other cells by index 1 to 5, so the
                        ' order of this array must not change.
                        For intCnt As Integer = 0 To Columns.Length - 1
                            WrkGrd.Columns.Add("_" & Columns(intCnt), Columns(intCnt))
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        Next

                        ' .. Add 1 Row For Each Item
                        WrkGrd.Rows.Add(IntFld)
                        ' The Rows.Add call above created IntFld empty rows. Each row now gets one
                        ' selected field name, in selection order.
                        For intCnt As Integer = 0 To IntFld - 1
                            WrkGrd.Item("_Field", intCnt).Value = FldLst.SelectedItems.Item(intCnt)
                        Next

                        ' .. Suspend DataGrid
                        WrkGrd.SuspendLayout()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            ' .. Get XDictionary
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(AptOne.GetObject(OpenMode.ForRead), "DSMW_XDATA")
                            ' Only values that pass both IsValid and IsNumeric are counted. Other
                            ' values are skipped without a message, so Count can be lower than the
                            ' number of picked entities.
                            If XdtObj.Count > 0 Then
                                For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                    ' .. Legit Value ???
                                    If IsValid(XdtKvp.Value) Then
                                        If IsNumeric(XdtKvp.Value) Then
                                            ' .. Loop Through DataGrid
                                            For intCnt As Integer = 0 To WrkGrd.RowCount - 1
                                                ' Field names are compared without regard to case,
                                                ' and Exit For stops at the first matching row.
                                                ' Count and Total start from CDbl of an empty cell,
                                                ' which gives 0, so the first value begins both from
                                                ' zero.
                                                If XdtKvp.Key.ToUpper = WrkGrd.Item("_Field", intCnt).Value.ToString.ToUpper Then
                                                    WrkGrd.Item(1, intCnt).Value = CDbl(WrkGrd.Item(1, intCnt).Value) + 1 ' .. Count
                                                    WrkGrd.Item(2, intCnt).Value = CDbl(WrkGrd.Item(2, intCnt).Value) + ToDouble(XdtKvp.Value) ' .. Total
                                                    ' Nothing marks an unset minimum, so the first value
                                                    ' seeds it. The maximum below works the same way.
                                                    If WrkGrd.Item(3, intCnt).Value IsNot Nothing Then ' .. Minimum 
                                                        If ToDouble(XdtKvp.Value) < CDbl(WrkGrd.Item(3, intCnt).Value) Then
                                                            WrkGrd.Item(3, intCnt).Value = ToDouble(XdtKvp.Value)
                                                        End If
                                                    Else
                                                        WrkGrd.Item(3, intCnt).Value = ToDouble(XdtKvp.Value)
                                                    End If
                                                    If WrkGrd.Item(4, intCnt).Value IsNot Nothing Then ' .. Maximum
                                                        If ToDouble(XdtKvp.Value) > CDbl(WrkGrd.Item(4, intCnt).Value) Then
                                                            WrkGrd.Item(4, intCnt).Value = ToDouble(XdtKvp.Value)
                                                        End If
                                                    Else
                                                        WrkGrd.Item(4, intCnt).Value = ToDouble(XdtKvp.Value)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)

                        ' .. Doing Averages
                        For intCnt As Integer = 0 To WrkGrd.RowCount - 1
                            ' Average is written only when Count is above zero and Total is not
                            ' zero, so a field whose values add up to zero keeps a blank Average.
                            ' Example: values 2 and 4 give Count 2, Total 6 and Average "3.00".
                            If WrkGrd.Item(1, intCnt).Value > 0 AndAlso WrkGrd.Item(2, intCnt).Value <> 0.0 Then
                                WrkGrd.Item(5, intCnt).Value = Format(WrkGrd.Item(2, intCnt).Value / WrkGrd.Item(1, intCnt).Value, "0.00") ' .. Average
                            End If
                        Next

                        ' .. Resume DataGrid
                        WrkGrd.ResumeLayout()
                    End If

                    ' ------------------ [Data Populate] ------------------
                Case "Data Populate"
                    ' .. Field Selected
                    If FldLst.SelectedItems.Count > 0 Then

                        ' .. Suspend DataGrid
                        WrkGrd.SuspendLayout()

                        ' .. Add DataGrid Columns
                        For intCnt As Integer = 0 To FldLst.SelectedItems.Count - 1
                            ' Each column is named with an underscore plus the field name, so an
                            ' xdata key can find its cell directly. The header shows the name
                            ' without the underscore.
                            WrkGrd.Columns.Add("_" & FldLst.SelectedItems.Item(intCnt), CStr(FldLst.SelectedItems.Item(intCnt)))
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        Next

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            ' .. Get XData
                            Dim XdtLst As Dictionary(Of String, String) = SupExtEntity.GetExtended(AptOne.GetObject(OpenMode.ForRead), "DSMW_XDATA")
                            ' An entity with no xdata gets no row. An entity that has xdata but
                            ' none of the selected fields still gets an empty row.
                            If XdtLst.Count > 0 Then
                                ' .. Add DataGrid Row
                                Dim RowLoc As Integer = WrkGrd.Rows.Add()

                                ' .. Put XData In Row
                                For Each XdtKvp As KeyValuePair(Of String, String) In XdtLst
                                    ' The Columns.Contains check drops keys that are not selected,
                                    ' and values that fail IsValid leave their cell blank.
                                    If IsValid(XdtKvp.Value) AndAlso WrkGrd.Columns.Contains("_" & XdtKvp.Key) Then
                                        WrkGrd.Item("_" & XdtKvp.Key, RowLoc).Value = XdtKvp.Value
                                    End If
                                Next
                            End If

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)

                        ' .. Resume DataGrid
                        WrkGrd.ResumeLayout()
                    End If

                    ' ------------------ [Elevate / Layer ByValue] ------------------
                Case "Elevate ByValue", "Layer ByValue"
                    ' .. Only Select Single Field
                    If FldLst.SelectedItems.Count = 1 Then
                        ' .. Set Data Grid Columns
                        ColumnSetupTwo()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                            ' FldLst.Text is the one selected field, which the count check above
                            ' ensures. An entity that lacks the field, or whose value is empty, is
                            ' skipped and gets no grid row.
                            If XdtObj.ContainsKey(FldLst.Text) Then
                                Dim XdtStr As String = XdtObj(FldLst.Text)
                                If XdtStr.Length > 0 Then
                                    Select Case CmdLst.Text
                                        Case "Elevate ByValue"
                                            ' A value that is not numeric leaves the elevation
                                            ' unchanged.
                                            If IsNumeric(XdtStr) Then
                                                ' .. Set Elevation
                                                Call SupExtEntity.SetElevation(EntObj, ToDouble(XdtStr))
                                            End If
                                        Case "Layer ByValue"
                                            ' The field text is passed to LayerAdd, and the id it
                                            ' returns becomes the entity's layer.
                                            EntObj.LayerId = LayerAdd(ActDbs, XdtStr, -1)
                                    End Select

                                    ' .. Add Datagrid Row
                                    WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, CmdLst.Text + " Set To " + XdtStr)
                                End If
                            End If

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)
                    Else
                        MsgBox("Select One Field", vbExclamation, Text)
                    End If

                    ' ------------------ [Field Add] ------------------
                Case "Field Add"
                    ' .. Anything Added ???
                    If IsValid(FldOne.Text) Then
                        ' .. Set Data Grid Columns
                        ColumnSetupTwo()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")

                            ' Only entities that lack the field receive it, with FldTwo's text as
                            ' its value. An entity that already has the field keeps its value and
                            ' is reported as already having it.
                            If XdtObj.ContainsKey(FldOne.Text) = False Then
                                ' .. Add To Dictionary
                                XdtObj.Add(FldOne.Text, FldTwo.Text)
                                If SupExtEntity.SetExtended(EntObj, XdtObj, "DSMW_XDATA") = True Then
                                    MsgLog1 = "Field [" + FldOne.Text + "] Added to XData"
                                Else
                                    MsgLog1 = "Field Add Failed, Object Layer Locked ???"
                                End If
                            Else
                                MsgLog1 = "Field [" + FldOne.Text + "] Already Exists"
                            End If

                            ' .. Add Datagrid Row
                            WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)

                        ' .. Add to FieldList
                        If FldLst.Items.Contains(FldOne.Text) = False Then
                            ' The name is added to FldLst once, after the loop, whatever happened
                            ' on each entity.
                            FldLst.Items.Add(FldOne.Text)
                        End If
                    Else
                        MsgBox("Field Name Cannot Be Blank", vbExclamation, Text)
                    End If

                    ' ------------------ [Field Delete] ------------------
                Case "Field Delete"
                    If FldLst.SelectedItems.Count > 0 Then
                        ' .. Set Data Grid Columns
                        ColumnSetupTwo()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                            ' The map is rebuilt without the selected fields rather than removing
                            ' entries from XdtObj. Removing from a Dictionary while a For Each
                            ' runs over it throws an exception.
                            Dim NewXdt As New Dictionary(Of String, String)
                            For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                If FldLst.SelectedItems.Contains(XdtKvp.Key) = False Then
                                    NewXdt.Add(XdtKvp.Key, XdtKvp.Value)
                                End If
                            Next

                            ' The map is written back even when none of its fields was selected.
                            If SupExtEntity.SetExtended(EntObj, NewXdt, "DSMW_XDATA") = True Then
                                MsgLog1 = "Changes to Object Xdata Saved"
                            Else
                                MsgLog1 = "Error Saving, Layer Locked ???"
                            End If

                            ' .. Add Datagrid Row
                            WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)

                        ' .. Delete From FieldList
                        Do While FldLst.SelectedItems.Count > 0
                            ' Each pass removes the first selected item, which shrinks
                            ' SelectedItems. The loop ends once every selected field has been
                            ' removed.
                            FldLst.Items.Remove(FldLst.SelectedItem)
                        Loop
                    Else
                        MsgBox("No Fields Selected", vbExclamation, Text)
                    End If

                    ' ------------------ [Field Rename] ------------------
                Case "Field Rename"
                    ' .. If New Text
                    If FldOne.Text.Length > 0 AndAlso FldTwo.Text.Length > 0 Then
                        ' The new name is checked only against FldLst, which holds the field names
                        ' gathered from the last pick.
                        If FldLst.Items.Contains(FldTwo.Text) = False Then
                            ' .. Set Data Grid Columns
                            Call ColumnSetupTwo()

                            ' .. Progress Bar
                            Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                            ' .. Process List
                            For Each AptOne As ObjectId In OidLst
                                Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                                Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                                Dim NewXdt As New Dictionary(Of String, String)
                                For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                    Dim XdtFld As String = XdtKvp.Key, XdtVal As String = XdtKvp.Value
                                    ' If an earlier entry in this loop was already renamed to this
                                    ' entry's name, Remove drops it so the Add below does not
                                    ' throw on a duplicate key.
                                    NewXdt.Remove(XdtFld)
                                    ' The old name is compared without regard to case, so with
                                    ' FldOne set to "width" a field named "WIDTH" is renamed too.
                                    If FldOne.Text.ToUpper = XdtFld.ToUpper Then
                                        XdtFld = FldTwo.Text
                                    End If
                                    NewXdt.Add(XdtFld, XdtVal)
                                Next

                                If SupExtEntity.SetExtended(EntObj, NewXdt, "DSMW_XDATA") = True Then
                                    MsgLog1 = "Changes to Object Xdata Saved"
                                Else
                                    MsgLog1 = "Error Saving, Layer Locked ???"
                                End If

                                ' .. Add Datagrid Row
                                WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                                ' .. Bump Progress Bar
                                Call ProgressBump(ActEdt)
                            Next

                            ' .. Stop Progress
                            Call ProgressStop(ActEdt)

                            ' .. Add to FieldList
                            If FldLst.Items.IndexOf(FldOne.Text) >= 0 Then FldLst.Items(FldLst.Items.IndexOf(FldOne.Text)) = FldTwo.Text
                        Else
                            MsgBox("Field Name Already Exists", vbExclamation, Text)
                        End If
                    End If

                    ' ------------------ [Field Sort] ------------------
                Case "Field Sort"
                    ' .. Set Data Grid Columns
                    ColumnSetupTwo() : FldSel_Click(Nothing, Nothing)

                    ' .. Progress Bar
                    Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                    ' .. Process List
                    For Each AptOne As ObjectId In OidLst
                        ' Before this loop, every entry in FldLst was selected by the FldSel_Click
                        ' call. The sort itself does not depend on that selection.
                        Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                        Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                        ' SortedDictionary orders the keys with the default string comparer.
                        ' XdtObj is then cleared and refilled in that order before it is written
                        ' back. Example: keys Width, Area and Depth come back as Area, Depth and
                        ' Width.
                        Dim NewXdt As New SortedDictionary(Of String, String)
                        For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                            NewXdt.Add(XdtKvp.Key, XdtKvp.Value)
                        Next

                        XdtObj.Clear()
                        For Each XdtKvp As KeyValuePair(Of String, String) In NewXdt
                            XdtObj.Add(XdtKvp.Key, XdtKvp.Value)
                        Next

                        If SupExtEntity.SetExtended(EntObj, XdtObj, "DSMW_XDATA") = True Then
                            MsgLog1 = "Changes to Object Xdata Saved"
                        Else
                            MsgLog1 = "Error Saving, Layer Locked ???"
                        End If

                        ' .. Add Datagrid Row
                        WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                        ' .. Bump Progress Bar
                        Call ProgressBump(ActEdt)
                    Next

                    ' .. Stop Progress
                    Call ProgressStop(ActEdt)

                    ' ------------------ [Value Factor] ------------------
                Case "Value Factor"
                    ' .. Anything Selected ???
                    If FldLst.SelectedItems.Count > 0 Then
                        ' .. New Value ???
                        If FldOne.Text.Length > 0 Then
                            If FldTwo.Text.Length > 0 Then
                                ' .. Set Data Grid Columns
                                ColumnSetupTwo()

                                ' .. Progress Bar
                                Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                                ' .. Process List
                                For Each AptOne As ObjectId In OidLst
                                    Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                                    Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                                    Dim NewXdt As New Dictionary(Of String, String)
                                    For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                        Dim XdtFld As String = XdtKvp.Key, XdtVal As String = XdtKvp.Value
                                        ' Only fields that are selected and numeric change; every
                                        ' other field is copied over unchanged.
                                        If FldLst.SelectedItems.Contains(XdtKvp.Key) Then
                                            If IsNumeric(XdtVal) Then
                                                ' Val reads the leading number, using "." as the
                                                ' decimal point. FldOne picks the operator, and any
                                                ' other text leaves the number as read. Example:
                                                ' "12.50" with "*" and "2" becomes "25", and "/"
                                                ' with "0" gives positive infinity.
                                                Dim XdtNum As Double = Val(XdtVal), TxtNum As Double = Val(FldTwo.Text)
                                                If FldOne.Text = "+" Then
                                                    XdtNum += TxtNum
                                                End If
                                                If FldOne.Text = "-" Then
                                                    XdtNum -= TxtNum
                                                End If
                                                If FldOne.Text = "*" Then
                                                    XdtNum *= TxtNum
                                                End If
                                                If FldOne.Text = "/" Then
                                                    XdtNum /= TxtNum
                                                End If
                                                ' ToString uses the invariant culture, so the decimal
                                                ' separator is always "." and Val reads it back.
                                                XdtVal = XdtNum.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            End If
                                        End If
                                        NewXdt.Add(XdtFld, XdtVal)
                                    Next

                                    If SupExtEntity.SetExtended(EntObj, NewXdt, "DSMW_XDATA") = True Then
                                        MsgLog1 = "Changes to Object Xdata Saved"
                                    Else
                                        MsgLog1 = "Error Saving, Layer Locked ???"
                                    End If

                                    ' .. Add Datagrid Row
                                    WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                                    ' .. Bump Progress Bar
                                    Call ProgressBump(ActEdt)
                                Next

                                ' .. Stop Progress
                                Call ProgressStop(ActEdt)

                            Else
                                MsgBox("Field Name Already Exists", vbExclamation, Text)
                            End If
                        End If
                    Else
                        MsgBox("No Fields Selected", vbExclamation, Text)
                    End If

                    ' ------------------ [Value Filter] ------------------
                Case "Value Filter"
                    ' .. Anything Selected ???
                    If FldLst.SelectedItems.Count > 0 Then
                        ' .. Set Data Grid Columns
                        ColumnSetupTwo()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                            Dim NewXdt As New Dictionary(Of String, String)
                            For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                Dim XdtFld As String = XdtKvp.Key, XdtVal As String = XdtKvp.Value
                                If FldLst.SelectedItems.Contains(XdtFld) Then
                                    ' The pattern removes every character outside the range from
                                    ' space to tilde, such as tabs, line breaks and accented
                                    ' letters. Example: "A" followed by a tab and "B" becomes
                                    ' "AB".
                                    XdtVal = System.Text.RegularExpressions.Regex.Replace(XdtKvp.Value, "[^\u0020-\u007E]", String.Empty)
                                End If
                                NewXdt.Add(XdtFld, XdtVal)
                            Next

                            If SupExtEntity.SetExtended(EntObj, NewXdt, "DSMW_XDATA") = True Then
                                MsgLog1 = "Changes to Object Xdata Saved"
                            Else
                                MsgLog1 = "Error Saving, Layer Locked ???"
                            End If

                            ' .. Add Datagrid Row
                            WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)
                    Else
                        MsgBox("No Fields Selected", vbExclamation, Text)
                    End If

                    ' ------------------ [Value Set] ------------------
                Case "Value Set"
                    ' .. Anything Selected ???
                    If FldLst.SelectedItems.Count > 0 Then
                        ' .. Set Data Grid Columns
                        ColumnSetupTwo()

                        ' .. Progress Bar
                        Call ProgressInit(ActEdt, "Processing: ", OidLst.Count)

                        ' .. Process List
                        For Each AptOne As ObjectId In OidLst
                            Dim EntObj As Entity = AptOne.GetObject(OpenMode.ForWrite)
                            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(EntObj, "DSMW_XDATA")
                            Dim NewXdt As New Dictionary(Of String, String)
                            For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                                Dim XdtFld As String = XdtKvp.Key, XdtVal As String = XdtKvp.Value
                                If FldLst.SelectedItems.Contains(XdtFld) Then
                                    ' Every selected field present on the entity is overwritten
                                    ' with FldOne's text, which may be empty. A selected field
                                    ' that the entity lacks is not added.
                                    XdtVal = FldOne.Text
                                End If
                                NewXdt.Add(XdtFld, XdtVal)
                            Next

                            If SupExtEntity.SetExtended(EntObj, NewXdt, "DSMW_XDATA") = True Then
                                MsgLog1 = "Changes to Object Xdata Saved"
                            Else
                                MsgLog1 = "Error Saving, Layer Locked ???"
                            End If

                            ' .. Add Datagrid Row
                            WrkGrd.Rows.Add(AptOne.Handle.Value.ToString, MsgLog1)

                            ' .. Bump Progress Bar
                            Call ProgressBump(ActEdt)
                        Next

                        ' .. Stop Progress
                        Call ProgressStop(ActEdt)
                    Else
                        MsgBox("No Fields Selected", vbExclamation, Text)
                    End If

            End Select

            ' ------------------ [End Transaction] ------------------
            Call DtaTrn.Commit()
        End Using

        ' ------------------ [Clear Command TextBoxes] ------------------
        FldOne.Text = "" : FldTwo.Text = ""
    End Sub

#Region "Extra Routines"
    ' -------------- [Set Columns] --------------
    Private Sub ColumnSetupTwo()
        ' .. Setup Columns
        Dim Columns() As String = {"Handle", "Results"}
        ' This is the two-column layout for commands that report per entity: the handle, then a
        ' message. The per-entity commands add their rows in that order, and the last column fills
        ' the remaining width.
        For intCnt As Integer = 0 To Columns.Length - 1
            WrkGrd.Columns.Add("_" & Columns(intCnt), Columns(intCnt))
        Next
        WrkGrd.Columns(WrkGrd.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ' -------------- [Disable Command Fields] --------------
    Private Sub DoGray(OptOne As Boolean, StrOne As String, OptTwo As Boolean, StrTwo As String)
        ' OptOne and OptTwo enable each caption and its text box. A disabled box takes the form's
        ' BackColor so it looks inactive; an enabled box takes the standard window color.
        LabOne.Enabled = OptOne : LabOne.Text = StrOne : FldOne.Enabled = OptOne : FldOne.BackColor = IIf(OptOne = False, BackColor, SystemColors.Window)
        LabTwo.Enabled = OptTwo : LabTwo.Text = StrTwo : FldTwo.Enabled = OptTwo : FldTwo.BackColor = IIf(OptTwo = False, BackColor, SystemColors.Window)
    End Sub
#End Region

#Region "Or Click Button"
    ' -------------- [Clear All Fields] --------------
    Private Sub FldClr_Click(sender As Object, e As EventArgs) Handles FldClr.Click
        ' This clears the selection only; the entries stay in the list.
        For intCnt As Integer = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(intCnt, False)
        Next
    End Sub

    ' -------------- [Select All Fields] --------------
    Private Sub FldSel_Click(sender As Object, e As EventArgs) Handles FldSel.Click
        ' Field Sort also calls this handler, so after Field Sort runs every field is left
        ' selected.
        For intCnt As Integer = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(intCnt, True)
        Next
    End Sub

    ' -------------- [Changing In Field List] --------------
    Private Sub FldLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles FldLst.SelectedIndexChanged
        ' .. Single Selection
        If FldLst.SelectedItems.Count = 1 Then
            ' Only in Field Rename, and only with exactly one field selected, is the chosen name
            ' copied into FldOne as the old name.
            Select Case CmdLst.Text
                Case "Field Rename"
                    FldOne.Text = FldLst.Text
            End Select
        End If
    End Sub
#End Region

#Region "Main Form Control"
    ' ------------ [Save Settings To Registry] -------------
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' .. Save Region
        RegPutValue("MapWorks", ObjKey, "SelReq", SelReq.Checked)
    End Sub

    ' ------------ [Close Window Without Command] -------------
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' .. Shut Down
        If e.KeyCode = Keys.Escape Then
            ' KeyPreview is set in Load, so the form receives Escape even when a child control has
            ' focus.
            Me.Close()
        End If
    End Sub

    ' -------------- [Main Window Load] ----------------
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' .. If Dark Theme
        If DarkTheme(ActEdt) Then
            Call SetDark(Me)
        End If

        ' .. Proper Window Title
        If Debugger.IsAttached = False Then
            ' The prefix is added only when no debugger is attached.
            Me.Text = "MapWorks " + Me.Text
        End If

        ' .. Load Settings
        SelReq.Checked = RegGetValue("MapWorks", ObjKey, "SelReq", True)

        ' .. Gray Out Input Fields
        Call DoGray(False, "", False, "")

        ' .. Key Preview
        Me.KeyPreview = True
    End Sub

    ' ------------ [Pick Elements] ---------------
    Private Sub ObjSel_Click(sender As Object, e As EventArgs) Handles ObjSel.Click
        ' .. Selection Filter
        Dim TypLst As New List(Of TypedValue)
        ' When SelReq is checked, group code 1001 with the application name limits the pick to
        ' entities that carry DSMW_XDATA. Otherwise group code 0 with "*" matches any entity type.
        If SelReq.Checked Then
            TypLst.Add(New TypedValue(1001, "DSMW_XDATA"))
        Else
            TypLst.Add(New TypedValue(0, "*")) ' .. Get Everything
        End If
        Dim SelFlt As New SelectionFilter(TypLst.ToArray)

        ' .. Main Pick String
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)

        ' .. OK ???
        If SelRes.Status = PromptStatus.OK Then
            ' .. Get All Objects
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            ' A successful pick replaces OidLst completely; earlier ids are not kept.
            ObjRes.Text = "(" + Format(OidLst.Count, "") + ") Objects Selected"

            ' .. Get Field List
            Using DbsTrx As Transaction = ActDbs().TransactionManager.StartTransaction()
                ' .. Find Extended Fields
                Dim ExtLst As List(Of String) = ExtendedFields(OidLst)
                ' FldLst is replaced only when at least one field was found, so picking entities
                ' with no xdata keeps the previous names. The transaction is used only for reading
                ' and is disposed without Commit.
                If ExtLst.Count > 0 Then
                    FldLst.Items.Clear() : FldLst.Items.AddRange(ExtLst.ToArray)
                End If
            End Using

            ' .. Clear Grid
            WrkGrd.Rows.Clear()
        End If
    End Sub

    ' --------------- [Show Help] ------------------
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ' The same ObjKey used for the registry settings is passed to the help call.
        Call ShowHelp(ActEdt, ObjKey)
    End Sub

    ' --------------- [Send To Browser] -----------------
    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
        ' Each toolbar handler passes WrkGrd as it stands to an export helper, so the output is
        ' whatever the last command or pick left in the grid.
        Call SendToBrowser(WrkGrd)
    End Sub

    ' --------------- [Copy To Clipboard] -----------------
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        Call SendToClipboard(WrkGrd)
    End Sub

    ' --------------- [Send To File] -----------------
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        Call SendToFile(WrkGrd)
    End Sub

    ' --------------- [Send To CAD] -----------------
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        Call SendToTable(WrkGrd)
    End Sub

    ' --------------- [Send To Excel] -----------------
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        Call SendToExcel(WrkGrd, False)
    End Sub

    ' --------------- [Send To Word] -----------------
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        Call SendToWord(WrkGrd, False)
    End Sub
#End Region

    ' ----------------------- [Extended Fields] -----------------------
    Private Function ExtendedFields(ByVal OidLst As List(Of ObjectId)) As List(Of String)
        ' .. Get Field List
        Dim ExtLst As New List(Of String)
        ' ExtendedFields collects every field name across all entities, in the order first seen,
        ' and SupExtStrings.Contains keeps out repeats. GetObject is called without its own
        ' transaction, so callers must have one open, as ObjSel_Click does.
        For Each AptOne As ObjectId In OidLst
            Dim XdtObj As Dictionary(Of String, String) = SupExtEntity.GetExtended(AptOne.GetObject(OpenMode.ForRead), "DSMW_XDATA")
            For Each XdtKvp As KeyValuePair(Of String, String) In XdtObj
                If SupExtStrings.Contains(ExtLst, XdtKvp.Key, True) = False Then
                    ExtLst.Add(XdtKvp.Key)
                End If
            Next
        Next

        ' .. Return List
        Return ExtLst
    End Function
End Class
