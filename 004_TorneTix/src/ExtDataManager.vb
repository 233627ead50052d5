' Lets the user view and edit the name/value fields that entities carry under the DSMW_XDATA
' extended-data application. The user first selects objects in ObjSel_Click, which fills OidLst
' and lists the field names found on them. Picking a command in CmdLst relabels and enables the
' two input boxes, and CmdPrc_Click runs that command. CmdPrc_Click reads each object's fields
' into a dictionary with GetExtended, then changes or tallies them. It writes changes back with
' SetExtended or SetAttributes and logs per-object results or statistics into WrkGrd, all inside
' one transaction. The toolbar handlers export whatever WrkGrd holds, and the SelReq choice is
' kept in the registry between sessions.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TorneTix.SupExtEditor
Imports System.Text.RegularExpressions

''' <summary>
''' Apart from OidLst, the form keeps all working state in its controls (CmdLst, FldLst, FldOne,
''' FldTwo, WrkGrd, SelReq). Each command re-reads the entities' xdata instead of caching it, so
''' results reflect the drawing at the moment the command runs.
''' </summary>
Public Class ExtDataManager

    '========================================================================================================================

    Private OidLst As New List(Of ObjectId)
    Private FldCol As New List(Of String)
    ''' <summary>
    ''' Serves both as the registry section for the SelReq setting and as the help topic passed to
    ''' ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ExtDatMgr"

    '========================================================================================================================

    Private Sub CmdLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CmdLst.SelectedIndexChanged

        ' Enables and labels the two input boxes to suit the chosen command. Commands not listed
        ' here get both boxes disabled, so any leftover text in them is not offered for editing.
        Select Case CmdLst.Text
            Case "Field Add"
                DoGray(True, "Name:", True, "Default:")
            Case "Field Rename"
                ' The Old box is disabled and filled from the field list, so a rename always
                ' starts from a listed field. Calling the list handler here picks up a selection
                ' made before this command was chosen.
                DoGray(False, "Old:", True, "New:")
                FldLst_SelectedIndexChanged(Nothing, Nothing)
            Case "Value Factor"
                DoGray(True, "Factor:", True, "Value:")
                ' These defaults add zero, which leaves values numerically unchanged until the
                ' user edits them.
                FldOne.Text = "+"
                FldTwo.Text = "0.0"
            Case "Value Set"
                DoGray(True, "Set:", False, "")
            Case Else
                DoGray(False, "", False, "")
        End Select

    End Sub

    '========================================================================================================================

    Private Sub CmdPrc_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CmdPrc.Click

        ' Rows and columns are both cleared because each command below builds its own column
        ' layout.
        WrkGrd.Rows.Clear()
        WrkGrd.Columns.Clear()

        Dim MssTxt As String = ""

        ' Every command runs in this one transaction, which is committed only at the end. If an
        ' exception escapes, disposing it without Commit aborts every change made so far. The
        ' ObjectId.GetObject calls below depend on it being the top transaction.
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim BlkTbl As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

            Select Case CmdLst.Text
                Case "Attribute Copy", "Attribute Fill"
                    ColumnSetupTwo()

                    ' Each per-object loop is wrapped in ProgressInit, ProgressBump and
                    ' ProgressStop, with one bump per object.
                    ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                    For Each Oid As ObjectId In OidLst
                        ' Reset for each object, so a block reference with no attributes logs an
                        ' empty result rather than the previous object's message.
                        MssTxt = ""
                        Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                        If TypeOf Ent Is BlockReference = True Then
                            Dim BlkRef As BlockReference = Ent
                            If BlkRef.AttributeCollection.Count > 0 Then
                                ' NewDic holds the block's attribute tag/value pairs, and OldDic
                                ' holds the object's existing xdata fields.
                                Dim NewDic As Dictionary(Of String, String) = GetAttributes(BlkRef)
                                Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                                Select Case CmdLst.Text
                                    Case "Attribute Copy"
                                        ' Copy merges attributes into xdata. Matching keys are
                                        ' overwritten, new keys are appended and added to the
                                        ' field list, and xdata fields with no matching attribute
                                        ' are kept. For example, xdata {A=1,B=2} with attributes
                                        ' {B=5,C=7} becomes {A=1,B=5,C=7}.
                                        For Each KvpItm As KeyValuePair(Of String, String) In NewDic
                                            If OldDic.ContainsKey(KvpItm.Key) = True Then
                                                OldDic.Item(KvpItm.Key) = KvpItm.Value
                                            Else
                                                OldDic.Add(KvpItm.Key, KvpItm.Value)
                                                If FldLst.Items.Contains(KvpItm.Key) = False Then FldLst.Items.Add(KvpItm.Key)
                                            End If
                                        Next
                                        If SetExtended(Ent, OldDic, "DSMW_XDATA") = True Then
                                            MssTxt = "Changes to Object Xdata Saved"
                                        Else
                                            MssTxt = "Error Saving, Layer Locked ???"
                                        End If
                                    Case "Attribute Fill"
                                        Dim NewFld As String, NewVal As String
                                        ' Fill works the other way. Every attribute tag gets an
                                        ' entry, taking the xdata value only when that field
                                        ' exists on the object and is selected in FldLst, and an
                                        ' empty string otherwise. With xdata {A=1,B=2}, attributes
                                        ' A, B, C and only A selected, the pairs passed on are
                                        ' A=1, B="", C="".
                                        Dim CpyDic As New Dictionary(Of String, String)
                                        For Each KvpItm As KeyValuePair(Of String, String) In NewDic
                                            NewFld = KvpItm.Key
                                            NewVal = ""
                                            If OldDic.ContainsKey(NewFld) = True Then
                                                If FldLst.SelectedItems.Contains(NewFld) = True Then
                                                    NewVal = OldDic.Item(NewFld)
                                                End If
                                            End If
                                            CpyDic.Add(NewFld, NewVal)
                                        Next
                                        If SetAttributes(BlkRef, CpyDic) = True Then
                                            MssTxt = "Changes to Attributes Saved"
                                        Else
                                            MssTxt = "Error Saving, Layer Locked ???"
                                        End If
                                End Select
                            End If
                        Else
                            MssTxt = "Object was not a BlockReference"
                        End If

                        ' Handle.Value is the numeric handle, so ToString writes it in decimal,
                        ' not in the hexadecimal form AutoCAD displays.
                        WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                        ProgressBump(ActEdt)
                    Next
                    ProgressStop(ActEdt)


                ' Builds one statistics row per selected field and gathers every numeric xdata
                ' value of the selected objects into it. Nothing happens when no field is
                ' selected.
                Case "Data Analyze"
                    Dim FldCnt As Integer = FldLst.SelectedItems.Count
                    If FldCnt > 0 Then
                        Dim ColNam() As String = {"Field", "Count", "Total", "Min", "Max", "Average"}
                        For Indx As Integer = 0 To ColNam.Length - 1
                            WrkGrd.Columns.Add("_" & ColNam(Indx), ColNam(Indx))
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        Next
                        ' Adds FldCnt empty rows. Their Count, Total, Min and Max cells start as
                        ' Nothing, which CDbl reads as 0 the first time they are incremented.
                        WrkGrd.Rows.Add(FldCnt)
                        For FldIdx = 0 To FldCnt - 1
                            WrkGrd.Item("_Field", FldIdx).Value = FldLst.SelectedItems(FldIdx)
                        Next

                        ' Layout is suspended while cells are updated many times, and resumed once
                        ' the averages are written.
                        WrkGrd.SuspendLayout()
                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
                            Dim ExtDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            If ExtDic.Count > 0 Then
                                For Each KVPitm As KeyValuePair(Of String, String) In ExtDic
                                    ' Only values that pass IsValid and IsNumeric are counted, so
                                    ' Count is the number of numeric values found, not the number
                                    ' of objects.
                                    If IsValid(KVPitm.Value) = True Then
                                        If IsNumeric(KVPitm.Value) = True Then
                                            For Indx As Integer = 0 To WrkGrd.RowCount - 1
                                                ' Field names match case-insensitively, and the loop
                                                ' stops at the first matching row. Columns 1 to 4
                                                ' are Count, Total, Min and Max, in the order they
                                                ' were added above.
                                                If KVPitm.Key.ToUpper = WrkGrd.Item("_Field", Indx).Value.ToString.ToUpper Then
                                                    WrkGrd.Item(1, Indx).Value = CDbl(WrkGrd.Item(1, Indx).Value) + 1
                                                    WrkGrd.Item(2, Indx).Value = CDbl(WrkGrd.Item(2, Indx).Value) + ToDouble(KVPitm.Value)
                                                    ' Min and Max take the first value directly because
                                                    ' an empty cell has nothing to compare against. For
                                                    ' values 4, 2, 9, Min goes 4, 2, 2 and Max goes 4,
                                                    ' 4, 9.
                                                    If WrkGrd.Item(3, Indx).Value Is Nothing = False Then
                                                        If ToDouble(KVPitm.Value) < CDbl(WrkGrd.Item(3, Indx).Value) Then WrkGrd.Item(3, Indx).Value = ToDouble(KVPitm.Value)
                                                    Else
                                                        WrkGrd.Item(3, Indx).Value = ToDouble(KVPitm.Value)
                                                    End If
                                                    If WrkGrd.Item(4, Indx).Value Is Nothing = False Then
                                                        If ToDouble(KVPitm.Value) > CDbl(WrkGrd.Item(4, Indx).Value) Then WrkGrd.Item(4, Indx).Value = ToDouble(KVPitm.Value)
                                                    Else
                                                        WrkGrd.Item(4, Indx).Value = ToDouble(KVPitm.Value)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                        ' Average is Total divided by Count, formatted to two decimals; for
                        ' example, Total 15 over Count 3 shows 3.00. Rows with no values, or with
                        ' a total of exactly zero, keep an empty Average.
                        For Indx As Integer = 0 To WrkGrd.RowCount - 1
                            If WrkGrd.Item(1, Indx).Value > 0 AndAlso WrkGrd.Item(2, Indx).Value <> 0.0 Then
                                WrkGrd.Item(5, Indx).Value = Format(WrkGrd.Item(2, Indx).Value / WrkGrd.Item(1, Indx).Value, "0.00")
                            End If
                        Next

                        WrkGrd.ResumeLayout()

                    End If

                ' Adds one column per selected field and one row per object that has any xdata at
                ' all. Cells for fields an object lacks stay blank.
                Case "Data Populate"
                    If FldLst.SelectedItems.Count > 0 Then
                        WrkGrd.SuspendLayout()
                        For FldIdx As Integer = 0 To FldLst.SelectedItems.Count - 1
                            WrkGrd.Columns.Add("_" & CStr(FldLst.SelectedItems(FldIdx)), CStr(FldLst.SelectedItems(FldIdx)))
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                            WrkGrd.Columns(WrkGrd.ColumnCount - 1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        Next

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
                            Dim ExtDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            If ExtDic.Count > 0 Then
                                ' Rows.Add with no arguments returns the index of the new row,
                                ' which the loop below fills.
                                Dim RowIdx As Integer = WrkGrd.Rows.Add
                                For Each KVPitm As KeyValuePair(Of String, String) In ExtDic
                                    ' Fields that are not selected have no column and are skipped.
                                    If IsValid(KVPitm.Value) = True AndAlso WrkGrd.Columns.Contains("_" & KVPitm.Key) Then
                                        WrkGrd.Item("_" & KVPitm.Key, RowIdx).Value = KVPitm.Value
                                    End If
                                Next
                            End If
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                        WrkGrd.ResumeLayout()
                    End If

                ' Needs exactly one selected field, because FldLst.Text is then read as that
                ' field's name.
                Case "Elevate ByValue", "Layer ByValue"
                    If FldLst.SelectedItems.Count = 1 Then
                        ColumnSetupTwo()

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                            Dim ExtDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            If ExtDic.ContainsKey(FldLst.Text) = True Then
                                Dim NewVal As String = ExtDic.Item(FldLst.Text)
                                ' Objects lacking the field, or holding an empty value, are
                                ' skipped silently and get no grid row.
                                If NewVal.Length > 0 Then
                                    Select Case CmdLst.Text
                                        Case "Elevate ByValue"
                                            ' The elevation changes only when the value is
                                            ' numeric, but the row below is logged either way.
                                            If IsNumeric(NewVal) Then SupExtEntity.SetElevation(Ent, ToDouble(NewVal))
                                        Case "Layer ByValue"
                                            ' LayerAdd returns the id of the layer named by the
                                            ' value, and the entity is moved onto that layer.
                                            Ent.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NewVal, -1)
                                    End Select
                                    WrkGrd.Rows.Add(Oid.Handle.Value.ToString, CmdLst.Text & " Set To " & NewVal)
                                End If
                            End If
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)
                    Else
                        MsgBox("Select One Field", MsgBoxStyle.Exclamation, Me.Text)
                    End If


                Case "Field Add"
                    ' The field name comes from FldOne and the default value from FldTwo, which
                    ' may be empty.
                    If IsValid(FldOne.Text) Then
                        ColumnSetupTwo()

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                            Dim ExtDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            ' Objects that already have the field keep their current value and are
                            ' reported as such.
                            If ExtDic.ContainsKey(FldOne.Text) = False Then
                                ExtDic.Add(FldOne.Text, FldTwo.Text)
                                If SetExtended(Ent, ExtDic, "DSMW_XDATA") = True Then
                                    MssTxt = "Field [" & FldOne.Text & "] Added to XData"
                                Else
                                    MssTxt = "Field Add Failed, Object Layer Locked ???"
                                End If
                            Else
                                MssTxt = "Field [" & FldOne.Text & "] Already Exists"
                            End If
                            WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                        ' The name is added to the list once, after the loop, whatever the
                        ' per-object outcome.
                        If FldLst.Items.Contains(FldOne.Text) = False Then FldLst.Items.Add(FldOne.Text)

                    Else
                        MsgBox("Field Name Cannot Be Blank", MsgBoxStyle.Exclamation, Me.Text)
                    End If


                ' Rebuilds each object's dictionary without the selected fields and writes it
                ' back, even for objects that had none of them.
                Case "Field Delete"
                    If FldLst.SelectedItems.Count > 0 Then
                        ColumnSetupTwo()

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                            Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            Dim NewDic As New Dictionary(Of String, String)
                            For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                                If FldLst.SelectedItems.Contains(KvpItm.Key) = False Then
                                    NewDic.Add(KvpItm.Key, KvpItm.Value)
                                End If
                            Next
                            If SetExtended(Ent, NewDic, "DSMW_XDATA") = True Then
                                MssTxt = "Changes to Object Xdata Saved"
                            Else
                                MssTxt = "Error Saving, Layer Locked ???"
                            End If
                            WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                        ' SelectedItem is the first selected entry, and removing it also drops it
                        ' from the selection, so the loop ends once every selected entry is gone.
                        Do While FldLst.SelectedItems.Count > 0
                            FldLst.Items.Remove(FldLst.SelectedItem)
                        Loop

                    Else
                        MsgBox("No Fields Selected", MsgBoxStyle.Exclamation, Me.Text)
                    End If


                Case "Field Rename"
                    ' Nothing happens unless both names are given. The new name must not already
                    ' be in the field list.
                    If FldOne.Text.Length > 0 AndAlso FldTwo.Text.Length > 0 Then
                        If FldLst.Items.Contains(FldTwo.Text) = False Then
                            ColumnSetupTwo()

                            ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                            For Each Oid As ObjectId In OidLst
                                Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                                Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                                Dim NewDic As New Dictionary(Of String, String)
                                For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                                    Dim OldKey As String = KvpItm.Key
                                    Dim OldVal As String = KvpItm.Value
                                    ' Remove drops any entry already stored under this key. So if
                                    ' an earlier entry was renamed to this same key, this original
                                    ' entry replaces it.
                                    NewDic.Remove(OldKey)
                                    ' The old name matches case-insensitively, so renaming "size"
                                    ' to "Width" also renames a key stored as "SIZE".
                                    If FldOne.Text.ToUpper = OldKey.ToUpper Then OldKey = FldTwo.Text
                                    NewDic.Add(OldKey, OldVal)
                                Next
                                If SetExtended(Ent, NewDic, "DSMW_XDATA") = True Then
                                    MssTxt = "Changes to Object Xdata Saved"
                                Else
                                    MssTxt = "Error Saving, Layer Locked ???"
                                End If
                                WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                                ProgressBump(ActEdt)
                            Next
                            ProgressStop(ActEdt)

                            ' Replaces the currently selected list entry in place with the new
                            ' name.
                            FldLst.Items(FldLst.SelectedIndex) = FldTwo.Text
                        Else
                            MsgBox("Field Name Already Exists", MsgBoxStyle.Exclamation, Me.Text)
                        End If
                    End If

                ' Rewrites every object's fields in key order using SortedDictionary's default
                ' string ordering. FldSel_Click first selects every list entry, although the sort
                ' itself does not read the selection.
                Case "Field Sort"
                    ColumnSetupTwo()
                    FldSel_Click(Nothing, Nothing)

                    ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                    For Each Oid As ObjectId In OidLst
                        Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                        Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                        Dim NewDic As New SortedDictionary(Of String, String)
                        For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                            NewDic.Add(KvpItm.Key, KvpItm.Value)
                        Next
                        ' OldDic is refilled in sorted order so that SetExtended writes the fields
                        ' in that order.
                        OldDic.Clear()
                        For Each KvpItm As KeyValuePair(Of String, String) In NewDic
                            OldDic.Add(KvpItm.Key, KvpItm.Value)
                        Next
                        If SetExtended(Ent, OldDic, "DSMW_XDATA") = True Then
                            MssTxt = "Changes to Object Xdata Saved"
                        Else
                            MssTxt = "Error Saving, Layer Locked ???"
                        End If
                        WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                        ProgressBump(ActEdt)
                    Next
                    ProgressStop(ActEdt)


                ' Applies the operator in FldOne and the operand in FldTwo to each selected
                ' numeric field. Unselected or non-numeric values pass through unchanged.
                Case "Value Factor"
                    If FldLst.SelectedItems.Count > 0 Then
                        If FldOne.Text.Length > 0 Then
                            If FldTwo.Text.Length > 0 Then
                                ColumnSetupTwo()

                                Dim FacVal As Double

                                ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                                For Each Oid As ObjectId In OidLst
                                    Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                                    Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                                    Dim NewDic As New Dictionary(Of String, String)
                                    For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                                        Dim OldFld As String = KvpItm.Key
                                        Dim OldVal As String = KvpItm.Value
                                        If FldLst.SelectedItems.Contains(KvpItm.Key) = True Then
                                            If IsNumeric(OldVal) Then
                                                ' The value is read with the current culture, as
                                                ' IsNumeric does. Val reads the factor with "." as
                                                ' the decimal point and stops at the first character
                                                ' it cannot use. For example, value 10 with "*" and
                                                ' "1.5" gives 15.
                                                Dim NewNum As Double = CDbl(OldVal)
                                                FacVal = Val(FldTwo.Text)
                                                ' Only +, -, * and / change the number. Any other
                                                ' operator text leaves it as it was, though it is
                                                ' still rewritten through ToString.
                                                If FldOne.Text = "+" Then NewNum += FacVal
                                                If FldOne.Text = "-" Then NewNum -= FacVal
                                                If FldOne.Text = "*" Then NewNum *= FacVal
                                                If FldOne.Text = "/" Then NewNum /= FacVal
                                                ' ToString follows the current culture and drops
                                                ' redundant digits. In a culture using "." as the
                                                ' decimal point, "10.50" plus 0 is stored back as
                                                ' "10.5".
                                                OldVal = NewNum.ToString
                                            End If
                                        End If
                                        NewDic.Add(OldFld, OldVal)
                                    Next
                                    If SetExtended(Ent, NewDic, "DSMW_XDATA") = True Then
                                        MssTxt = "Changes to Object Xdata Saved"
                                    Else
                                        MssTxt = "Error Saving, Layer Locked ???"
                                    End If
                                    WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                                    ProgressBump(ActEdt)
                                Next
                                ProgressStop(ActEdt)

                            Else
                                MsgBox("Field Name Already Exists", MsgBoxStyle.Exclamation, Me.Text)
                            End If
                        End If
                    Else
                        MsgBox("No Fields Selected", MsgBoxStyle.Exclamation, Me.Text)
                    End If


                ' Removes from each selected field every character outside the printable ASCII
                ' range, space through tilde. For example, "A" & vbTab & "B" becomes "AB".
                Case "Value Filter"
                    If FldLst.SelectedItems.Count > 0 Then
                        ColumnSetupTwo()

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                            Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            Dim NewDic As New Dictionary(Of String, String)
                            For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                                Dim NewFld As String = KvpItm.Key
                                Dim NewVal As String = KvpItm.Value
                                If FldLst.SelectedItems.Contains(NewFld) = True Then
                                    NewVal = Regex.Replace(KvpItm.Value, "[^\u0020-\u007E]", String.Empty)
                                End If
                                NewDic.Add(NewFld, NewVal)
                            Next
                            If SetExtended(Ent, NewDic, "DSMW_XDATA") = True Then
                                MssTxt = "Changes to Object Xdata Saved"
                            Else
                                MssTxt = "Error Saving, Layer Locked ???"
                            End If
                            WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                    Else
                        MsgBox("No Fields Selected", MsgBoxStyle.Exclamation, Me.Text)
                    End If


                ' Overwrites each selected field with FldOne's text, but only on objects that
                ' already have that field. Objects lacking it do not gain it.
                Case "Value Set"
                    If FldLst.SelectedItems.Count > 0 Then
                        ColumnSetupTwo()

                        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
                        For Each Oid As ObjectId In OidLst
                            Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                            Dim OldDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
                            Dim NewDic As New Dictionary(Of String, String)
                            For Each KvpItm As KeyValuePair(Of String, String) In OldDic
                                Dim NewFld As String = KvpItm.Key
                                Dim NewVal As String = KvpItm.Value
                                If FldLst.SelectedItems.Contains(NewFld) = True Then
                                    NewVal = FldOne.Text
                                End If
                                NewDic.Add(NewFld, NewVal)
                            Next
                            If SetExtended(Ent, NewDic, "DSMW_XDATA") = True Then
                                MssTxt = "Changes to Object Xdata Saved"
                            Else
                                MssTxt = "Error Saving, Layer Locked ???"
                            End If
                            WrkGrd.Rows.Add(Oid.Handle.Value.ToString, MssTxt)
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)

                    Else
                        MsgBox("No Fields Selected", MsgBoxStyle.Exclamation, Me.Text)
                    End If


            End Select

            ' All per-object writes are committed together here, after the grid and field list
            ' have already been updated.
            Trans.Commit()
        End Using

        ' Both inputs are cleared after every run, so repeating Value Factor needs the operator
        ' and operand entered again or the command chosen again.
        FldOne.Text = ""
        FldTwo.Text = ""

    End Sub

    '========================================================================================================================

    Private Sub ColumnSetupTwo()

        ' Builds the two-column log layout used by the editing commands: the object handle and a
        ' result message. CmdPrc_Click clears the grid's columns before calling this.
        Dim ColNam() As String = {"Handle", "Results"}
        For Indx As Integer = 0 To ColNam.Length - 1
            WrkGrd.Columns.Add("_" & ColNam(Indx), ColNam(Indx))
        Next

        ' The Results column stretches to fill whatever width the Handle column leaves.
        WrkGrd.Columns(WrkGrd.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub

    '========================================================================================================================

    Private Sub DoGray(ByVal OptOne As Boolean, ByVal StrOne As String, ByVal OptTwo As Boolean, ByVal StrTwo As String)

        ' Disabled boxes take the form's background colour so they look inactive; enabled ones use
        ' the standard window colour.
        LabOne.Enabled = OptOne
        LabOne.Text = StrOne
        FldOne.Enabled = OptOne
        FldOne.BackColor = IIf(OptOne = False, Me.BackColor, SystemColors.Window)

        LabTwo.Enabled = OptTwo
        LabTwo.Text = StrTwo
        FldTwo.Enabled = OptTwo
        FldTwo.BackColor = IIf(OptTwo = False, Me.BackColor, SystemColors.Window)

    End Sub

    '========================================================================================================================

    Private Sub FldClr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FldClr.Click

        ' Deselects every field, after which list-driven commands report that no fields are
        ' selected.
        For Indx = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(Indx, False)
        Next

    End Sub

    '========================================================================================================================

    Private Sub FldSel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FldSel.Click

        ' Selects every field. Field Sort also calls this before it runs.
        For Indx = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(Indx, True)
        Next

    End Sub

    '========================================================================================================================

    Private Sub FldLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FldLst.SelectedIndexChanged

        ' Copies the selected field name into the Old box, but only for Field Rename with exactly
        ' one field selected.
        If FldLst.SelectedItems.Count = 1 AndAlso CmdLst.Text = "Field Rename" Then
            FldOne.Text = FldLst.Text
        End If

    End Sub

    '========================================================================================================================

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saves the selection-filter choice for the next session; MainForm_Load reads it back.
        RegPutValue("MapWorks", ObjKey, "SelReq", SelReq.Checked)
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Also works while focus is on a child control, because Load turns on KeyPreview.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Applies the dark colour scheme when DarkTheme reports it for the active editor.
        If DarkTheme(ActEdt) = True Then
            SetDark(Me)
        End If
        ' The product prefix is added to the title only when running outside the debugger.
        If Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If
        ' When nothing has been stored yet, the default is True, meaning only objects that carry
        ' DSMW_XDATA can be selected.
        SelReq.Checked = RegGetValue("MapWorks", ObjKey, "SelReq", True)
        ' Both input boxes start disabled until a command is chosen.
        DoGray(False, "", False, "")
        Me.KeyPreview = True
    End Sub

    Private Sub ObjSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ObjSel.Click

        Dim SelLst As New List(Of TypedValue)
        ' Group code 1001 filters on the registered xdata application name, so only objects
        ' carrying DSMW_XDATA can be picked. Otherwise group code 0 with "*" accepts any entity
        ' type.
        If SelReq.Checked = True Then
            SelLst.Add(New TypedValue(1001, "DSMW_XDATA"))
        Else
            SelLst.Add(New TypedValue(0, "*"))
        End If

        Dim SelFil As New SelectionFilter(SelLst.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFil)

        If SelRes.Status = PromptStatus.OK Then
            ' A new selection replaces OidLst entirely and updates the count shown in ObjRes.
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            ObjRes.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"

            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' ExtendedFields opens objects through ObjectId.GetObject, which needs this open
                ' transaction. It only reads, so the transaction is never committed.
                Dim FldLsr As List(Of String) = ExtendedFields(OidLst)
                ' When the selected objects have no fields, the previous field list stays in
                ' place.
                If FldLsr.Count > 0 Then
                    FldLst.Items.Clear()
                    FldLst.Items.AddRange(FldLsr.ToArray)
                End If
            End Using

            ' Only rows are cleared here; the last command's columns stay until the next run
            ' rebuilds them.
            WrkGrd.Rows.Clear()
        End If

    End Sub

    '========================================================================================================================

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ' Opens the help topic keyed by ObjKey.
        ShowHelp(ActEdt, ObjKey)
    End Sub

    '========================================================================================================================

    Private Sub TbrBro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrBro.Click
        ' Each toolbar export handler passes the grid as it stands to a shared helper, so it
        ' exports the results of the last command run.
        SendToBrowser(WrkGrd)
    End Sub

    '========================================================================================================================

    Private Sub TbrCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrCpy.Click
        SendToClipboard(WrkGrd)
    End Sub

    '========================================================================================================================

    Private Sub TbrSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrSav.Click
        SendToFile(WrkGrd)
    End Sub

    '========================================================================================================================

    Private Sub TbrTbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrTbl.Click
        SendToTable(WrkGrd)
    End Sub

    '========================================================================================================================

    Private Sub TbrExl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrExl.Click
        ' The False argument passed here is the same one the Word export below receives.
        SendToExcel(WrkGrd, False)
    End Sub

    '========================================================================================================================

    Private Sub TbrWrd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrWrd.Click
        SendToWord(WrkGrd, False)
    End Sub

    '========================================================================================================================

    Private Function ExtendedFields(ByVal OidLst As List(Of ObjectId)) As List(Of String)

        ' Collects the distinct field names across all the given objects, in the order first seen.
        ' Inside this function the local FldLst hides the form's list box of the same name.
        Dim FldLst As New List(Of String)
        For Each Oid As ObjectId In OidLst
            Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
            Dim ExtDic As Dictionary(Of String, String) = GetExtended(Ent, "DSMW_XDATA")
            For Each ExtKvp As KeyValuePair(Of String, String) In ExtDic
                ' Names already collected are skipped through SupExtStrings.Contains. For objects
                ' with fields {A,B} and {B,C}, the result is A, B, C.
                If SupExtStrings.Contains(FldLst, ExtKvp.Key, True) = False Then
                    FldLst.Add(ExtKvp.Key)
                End If
            Next
        Next
        Return FldLst

    End Function

    '========================================================================================================================

End Class
