' Runs a parcel management dialog over the active drawing. ParGrd lists the parcels, and
' ListUpdate rebuilds it after each change to the set of parcels. PrpGrd shows the extended
' properties of the single current parcel. The buttons add or remove drawing objects, create,
' rename, delete, audit and zoom to parcels, and place a pointer block. The polyline section
' batches polylines picked by PlnSel into PlnLst, and PlnPrc then turns each one into a parcel.
' Each database access runs in a transaction on ActDbs, and each editor prompt is wrapped in
' FormHide/FormShow so the user can work in the drawing.
Imports System.Collections.Generic

Imports Forms = System.Windows.Forms

Imports Teigha.DatabaseServices

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Partial Public Class ParManager

    Private IsInit As Boolean = True

    ''' <summary>
    ''' Filled by PlnSel_Click, which replaces the list on each successful selection, and emptied by
    ''' PlnPrc_Click after processing.
    ''' </summary>
    Private PlnLst As New List(Of ObjectId)

    ''' <summary>
    ''' Section name for this dialog's stored settings under "MapWorks", and the key passed to
    ''' ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ParManDia"

#Region "Management"

    ''' <summary>
    ''' The value names written here must match those read in MainForm_Load for the settings to come
    ''' back next time.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        RegPutValue("MapWorks", ObjKey, "HorSpl", HorSpl.SplitterDistance)
        RegPutValue("MapWorks", ObjKey, "PlnPre", PlnPre.Text)
        RegPutValue("MapWorks", ObjKey, "PlnPad", PlnPad.Checked)
        RegPutValue("MapWorks", ObjKey, "PlnLbl", PlnLbl.Checked)
        RegPutValue("MapWorks", ObjKey, "PlnNum", PlnNum.Checked)
        RegPutValue("MapWorks", ObjKey, "PlnTxt", PlnTxt.Checked)

    End Sub

    ''' <summary>
    ''' This only fires while a grid or button has focus because MainForm_Load sets KeyPreview,
    ''' which lets the form see keys first.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As Forms.KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyCode = Forms.Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Order matters here: the settings are restored and the grid is filled before the property
    ''' grid is populated for whatever row ends up selected.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt()) = True Then

            SetDark(Me)

        End If

        ' The product prefix is added to the title only outside a debugger session.
        If Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ' The default is half the splitter control's height, for example 200 for a height of 400.
        HorSpl.SplitterDistance = RegGetValue("MapWorks", ObjKey, "HorSpl", HorSpl.Height * 0.5)
        PlnPre.Text = RegGetValue("MapWorks", ObjKey, "PlnPre", "")
        PlnPad.Checked = RegGetValue("MapWorks", ObjKey, "PlnPad", True)
        PlnLbl.Checked = RegGetValue("MapWorks", ObjKey, "PlnLbl", True)
        PlnNum.Checked = RegGetValue("MapWorks", ObjKey, "PlnNum", True)
        PlnTxt.Checked = RegGetValue("MapWorks", ObjKey, "PlnTxt", False)

        ListUpdate()

        ' The handler is called directly with Nothing arguments, which it never reads. It fills
        ' PrpGrd only if exactly one row is selected after the fill.
        ParGrd_CurrentCellChanged(Nothing, Nothing)

        Me.KeyPreview = True

    End Sub

#End Region

#Region "Parcel Function Calls"

    ''' <summary>
    ''' Needs exactly one selected row. The parcel key is read from column 0 of the current cell's
    ''' row, and each picked entity is added to that parcel.
    ''' </summary>
    Private Sub ObjAdd_Click(sender As Object, e As EventArgs) Handles ObjAdd.Click

        If ParGrd.SelectedRows.Count() = 1 Then

            FormHide(ActEdt, Me, False)

            Dim Filter As New List(Of TypedValue)

            ' A DxfCode.Start filter takes a comma-separated list of entity type names, so only
            ' lines, arcs, lightweight polylines and block references can be picked.
            Filter.Add(New TypedValue(DxfCode.Start, "LINE,ARC,LWPOLYLINE,INSERT"))

            Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

            EchoString(ActEdt, "DS> Select Geometry to Add to [" & ParKey & "] ...", True)

            Dim Sel As New SelectionFilter(Filter.ToArray)

            Dim Sel_Res As PromptSelectionResult = ActEdt.GetSelection(Sel)

            ' On cancel nothing is written, but the form is still shown again below.
            If Sel_Res.Status = PromptStatus.OK Then

                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                    Dim ParInf As Parcels.ParcelInfo

                    Dim Obj_Ids() As ObjectId = Sel_Res.Value.GetObjectIds

                    For Each ObjId As ObjectId In Obj_Ids

                        Parcels.ObjectAdd(ParKey, ObjId)

                    Next

                    ' The count cell is refreshed from the store's own count, not by adding the
                    ' number of ids picked.
                    ParInf = Parcels.GetData(ParKey, False)
                    ParGrd(1, ParGrd.CurrentCell.RowIndex).Value = ParInf.ObjCnt

                    Trans.Commit()

                End Using

            End If

            ' Runs on every path after FormHide, so the dialog always returns.
            FormShow(ActEdt, Me, False)

        Else

            MsgBox("Select Only One Parcel!", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' Mirrors ObjAdd_Click but passes each picked id to Parcels.ObjectRemove, then refreshes the
    ''' count cell from GetData.
    ''' </summary>
    Private Sub ObjRem_Click(sender As Object, e As EventArgs) Handles ObjRem.Click

        If ParGrd.SelectedRows.Count() = 1 Then

            FormHide(ActEdt, Me, False)

            Dim Filter As New List(Of TypedValue)
            Filter.Add(New TypedValue(DxfCode.Start, "LINE,ARC,LWPOLYLINE,INSERT"))

            Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

            EchoString(ActEdt, "DS> Select Geometry to Remove from [" & ParKey & "] ...", True)

            Dim Sel As New SelectionFilter(Filter.ToArray)

            Dim Sel_Res As PromptSelectionResult = ActEdt.GetSelection(Sel)

            If Sel_Res.Status = PromptStatus.OK Then

                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                    Dim Obj_Ids() As ObjectId = Sel_Res.Value.GetObjectIds

                    For Each ObjId As ObjectId In Obj_Ids

                        Parcels.ObjectRemove(ParKey, ObjId)

                    Next

                    Dim ParInf As Parcels.ParcelInfo = Parcels.GetData(ParKey, False)
                    ParGrd(1, ParGrd.CurrentCell.RowIndex).Value = ParInf.ObjCnt

                    Trans.Commit()

                End Using

            End If

            FormShow(ActEdt, Me, False)

        Else

            MsgBox("Select Only One Parcel!", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' Checks every selected row, not just one, and echoes its findings to the command line. Each
    ''' parcel's object type names are tallied, and the tallies are tested against fixed rules.
    ''' </summary>
    Private Sub ParAud_Click(sender As Object, e As EventArgs) Handles ParAud.Click

        EchoString(ActEdt, StrDup(50, "-"), True)

        EchoString(ActEdt, "Problems Found:", True)

        EchoString(ActEdt, StrDup(50, "-"), True)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            For Cnt As Integer = 0 To ParGrd.RowCount - 1

                If ParGrd.Rows(Cnt).Selected Then

                    Dim PltCnt As Integer = 0
                    Dim PtrCnt As Integer = 0
                    Dim SegCnt As Integer = 0

                    Dim Fixes As New List(Of String)

                    Dim ParKey As String = CStr(ParGrd(0, Cnt).Value)
                    Dim ObjLst As List(Of String) = Parcels.ObjectList(ParKey)

                    For Each ObjTyp As String In ObjLst

                        ' Names are compared upper-cased. Any name other than ARC, LINE, LOTPOINT
                        ' and POLYLINE is not counted.
                        Select Case ObjTyp.ToUpper

                            Case "ARC", "LINE"

                                SegCnt += 1

                            Case "LOTPOINT"

                                PtrCnt += 1

                            Case "POLYLINE"

                                PltCnt += 1

                        End Select

                    Next

                    ' With no polyline a parcel needs exactly one pointer and at least four
                    ' segments; for example 1 pointer and 3 lines gives one warning. With one
                    ' polyline any line or arc is flagged. Two or more polylines give only the
                    ' polyline-count warning.
                    If PltCnt = 0 Then

                        If PtrCnt <> 1 Then
                            Fixes.Add(ParKey & " has " & PtrCnt.ToString & " lot pointers in the group!")
                        End If

                        If SegCnt < 4 Then
                            Fixes.Add(ParKey & " has " & SegCnt.ToString & " only segments which could indicate a problem!")
                        End If

                    ElseIf PltCnt = 1 Then

                        If SegCnt > 0 Then
                            Fixes.Add(ParKey & " has " & SegCnt.ToString & " undesireable line/arc segments with a polyline!")
                        End If

                    Else

                        Fixes.Add(ParKey & " has " & PltCnt.ToString & " polylines, only one allowed!")

                    End If

                    ' A separator is printed only after parcels that have findings, so parcels
                    ' with none add no output.
                    If Fixes.Count > 0 Then

                        For Each Item As String In Fixes

                            EchoString(ActEdt, Item, True)

                        Next

                        EchoString(ActEdt, StrDup(50, "-"), True)

                    End If

                End If

            Next

            Trans.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Proposes a name built by DateTimeKey and shows the input window 150 px right of and 200 px
    ''' below the form's top-left corner.
    ''' </summary>
    Private Sub ParCre_Click(sender As Object, e As EventArgs) Handles ParCre.Click

        Dim ParKey As String = DateTimeKey(Nothing)

        Dim Loc As Drawing.Point = New Drawing.Point(Me.Left + 150, Me.Top + 200)
        ParKey = GenInputMod.InputWindow("Enter a name for the new parcel.", "Create Parcel", ParKey, Loc)

        If IsValid(ParKey) = True Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                ' The duplicate check runs against the keys in the store, not against the grid
                ' rows.
                If Parcels.List.Contains(ParKey) = False Then

                    ' The parcel is created with an empty description. The grid is then rebuilt,
                    ' and only the new parcel's row is selected.
                    If Parcels.AddByName(ParKey, "") Then

                        ListUpdate()

                        For Cnt As Integer = 0 To ParGrd.RowCount - 1

                            If ParGrd(0, Cnt).Value.ToString = ParKey Then

                                ParGrd.Rows(Cnt).Selected = True
                                ' Putting the current cell on the description column raises
                                ' CurrentCellChanged, which loads PrpGrd for the new parcel.
                                ParGrd.CurrentCell = ParGrd(2, Cnt)

                            Else

                                ParGrd.Rows(Cnt).Selected = False

                            End If

                        Next

                    Else

                        MsgBox("Parcel Creation Failed!", MsgBoxStyle.Exclamation, Me.Text)

                    End If

                Else

                    MsgBox("Parcel Name Already Exists!", MsgBoxStyle.Exclamation, Me.Text)

                End If

                Trans.Commit()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Yes passes True and No passes False as the second argument to Parcels.Delete, answering the
    ''' prompt about the parcel's objects. Cancel leaves everything unchanged.
    ''' </summary>
    Private Sub ParDel_Click(sender As Object, e As EventArgs) Handles ParDel.Click

        Dim MsgRes As MsgBoxResult = MsgBox("Delete Parcel Objects?", MsgBoxStyle.YesNoCancel, Me.Text)

        If MsgRes <> MsgBoxResult.Cancel Then

            Dim Remove As Boolean = CBool(IIf(MsgRes = MsgBoxResult.Yes, True, False))

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                ' A failed delete is echoed, and the loop goes on with the remaining selected
                ' rows.
                For Cnt As Integer = 0 To ParGrd.RowCount - 1

                    If ParGrd.Rows(Cnt).Selected Then

                        Dim ParKey As String = CStr(ParGrd(0, Cnt).Value)

                        If Parcels.Delete(ParKey, Remove) = False Then

                            EchoString(ActEdt, "DS> Error(s) Deleting Parcel [" & ParKey & "]", True)

                        End If

                    End If

                Next

                Trans.Commit()

            End Using

            ' The grid is rebuilt after the commit so that deleted parcels drop out of the list.
            ListUpdate()

        End If

    End Sub

    ''' <summary>
    ''' Runs after an edit in any column. Whatever column 2 of the current row holds is written back
    ''' as the parcel description.
    ''' </summary>
    Private Sub ParGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles ParGrd.CellEndEdit

        Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

        Dim ParDes As String = CStr(ParGrd(2, ParGrd.CurrentCell.RowIndex).Value)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Parcels.DescPut(ParKey, ParDes)

            Trans.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' With zero or several rows selected, PrpGrd is not cleared and keeps its previous content.
    ''' </summary>
    Private Sub ParGrd_CurrentCellChanged(sender As Object, e As EventArgs) Handles ParGrd.CurrentCellChanged

        If ParGrd.SelectedRows.Count() = 1 Then

            PrpGrd.Rows.Clear()

            Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim ExtDic As Dictionary(Of String, String) = Parcels.GetExtended(ParKey)

                For Each Item As KeyValuePair(Of String, String) In ExtDic

                    PrpGrd.Rows.Add(Item.Key, Item.Value)

                Next

                Trans.Commit()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Commits each pending edit as soon as the cell turns dirty, so the cell's Value holds the new
    ''' content without waiting for focus to leave.
    ''' </summary>
    Private Sub ParGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles ParGrd.CurrentCellDirtyStateChanged

        If ParGrd.IsCurrentCellDirty Then
            ParGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If

    End Sub

    ''' <summary>
    ''' Asks once per selected row, with the prompt centred on the editor window. The grid is
    ''' rebuilt only after the loop, so the row indexes and keys read during the loop stay in step
    ''' with the rows.
    ''' </summary>
    Private Sub ParRen_Click(sender As Object, e As EventArgs) Handles ParRen.Click

        For Cnt As Integer = 0 To ParGrd.RowCount - 1

            If ParGrd.Rows(Cnt).Selected Then

                Dim ParKey As String = CStr(ParGrd(0, Cnt).Value)

                Dim NewKey As String = GenInputMod.InputWindow("Enter a new name for this parcel.",
                                                               "Rename Parcel", ParKey, Center(WindowsRect(ActEdt)))

                If IsValid(NewKey) = True Then

                    Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                        ' An existing name is rejected with a message and that parcel keeps its
                        ' old key.
                        If Parcels.List.Contains(NewKey) = False Then

                            If Parcels.Rename(ParKey, NewKey) = False Then

                                MsgBox("Parcel Rename Failed!", MsgBoxStyle.Exclamation, Me.Text)

                            End If

                        Else

                            MsgBox("Designated Name Already Exists!", MsgBoxStyle.Exclamation, Me.Text)

                        End If

                        Trans.Commit()

                    End Using

                End If

            End If

        Next

        ListUpdate()

    End Sub

    ''' <summary>
    ''' Zooms to the parcel's extents, highlights it, and waits for Enter on the command line before
    ''' removing the highlight.
    ''' </summary>
    Private Sub ParSho_Click(sender As Object, e As EventArgs) Handles ParSho.Click

        If ParGrd.SelectedRows.Count() = 1 Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

                Dim ExtObj As Extents3d = Parcels.Extents(ParKey)

                ' If the extents equal a default-constructed Extents3d, the parcel has no extents
                ' to zoom to, and the form is neither hidden nor zoomed.
                If Not ExtObj.IsEqualTo(New Extents3d) Then

                    FormHide(ActEdt, Me, False)

                    ' The extents' corner points are passed with a 0.05 factor.
                    ZoomWindow(ActEdt, ExtObj.MinPoint, ExtObj.MaxPoint, 0.05F)

                    Parcels.HighLight(ParKey, True)

                    Dim PrpOpt As New PromptStringOptions(vbCrLf & "DS> Press ENTER to continue:")

                    ActEdt.GetString(PrpOpt)

                    Parcels.HighLight(ParKey, False)

                    FormShow(ActEdt, Me, False)

                End If

                Trans.Commit()

            End Using

        Else

            MsgBox("Select Only One Parcel!", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' Places a LOTPOINT block reference for the current parcel, but only if the parcel has no
    ''' LOTPOINT yet. The block definition is created first if the drawing lacks it.
    ''' </summary>
    Private Sub PtrAdd_Click(sender As Object, e As EventArgs) Handles PtrAdd.Click

        If ParGrd.SelectedRows.Count() = 1 Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim PltCnt As Integer = 0
                Dim PtrCnt As Integer = 0
                Dim SegCnt As Integer = 0

                Dim BlkTbl As BlockTable = CType(ActDbs.BlockTableId.GetObject(OpenMode.ForWrite), BlockTable)
                Dim MspDef As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)
                Dim ObjLst As List(Of String) = Parcels.ObjectList(ParKey)

                For Each ObjTyp As String In ObjLst

                    Select Case ObjTyp.ToUpper

                        Case "ARC", "LINE"

                            SegCnt += 1

                        Case "LOTPOINT"

                            PtrCnt += 1

                        Case "POLYLINE"

                            PltCnt += 1

                    End Select

                Next

                ' Only the pointer count matters here; PltCnt and SegCnt are tallied but not
                ' tested in this method.
                If PtrCnt = 0 Then

                    Dim BlkNam As String = "LOTPOINT"

                    ' The definition is built only when neither BlockList nor the block table
                    ' already has the name.
                    If BlockList(ActDbs, False, False).Contains(BlkNam) = False AndAlso BlkTbl.Has(BlkNam) = False Then

                        Using BlkDef As New BlockTableRecord

                            BlkDef.Name = BlkNam

                            BlkTbl.Add(BlkDef)
                            Trans.AddNewlyCreatedDBObject(BlkDef, True)

                            ' A unit circle at the origin on layer 0, with colour 256 (ByLayer) so
                            ' each reference takes its layer's colour.
                            Using CirObj As New Circle

                                CirObj.SetDatabaseDefaults()
                                CirObj.Radius = 1
                                CirObj.LayerId = ActDbs.LayerZero
                                CirObj.ColorIndex = 256

                                BlkDef.AppendEntity(CirObj)
                                Trans.AddNewlyCreatedDBObject(CirObj, True)

                            End Using

                            Using LinOne As New Line

                                LinOne.SetDatabaseDefaults()
                                ' Each line runs from (5,0) to the point where a tangent from
                                ' (5,0) touches the unit circle, at x = 1/5 = 0.2 and y = ±√(1 −
                                ' 0.04) ≈ ±0.9797959, giving a pointed outline.
                                LinOne.StartPoint = New Teigha.Geometry.Point3d(5, 0, 0)
                                LinOne.EndPoint = New Teigha.Geometry.Point3d(0.2, 0.9797959, 0)
                                LinOne.LayerId = ActDbs.LayerZero
                                LinOne.ColorIndex = 256

                                BlkDef.AppendEntity(LinOne)
                                Trans.AddNewlyCreatedDBObject(LinOne, True)

                            End Using

                            Using LinTwo As New Line

                                LinTwo.SetDatabaseDefaults()
                                LinTwo.StartPoint = New Teigha.Geometry.Point3d(5, 0, 0)
                                LinTwo.EndPoint = New Teigha.Geometry.Point3d(0.2, -0.9797959, 0)
                                LinTwo.LayerId = ActDbs.LayerZero
                                LinTwo.ColorIndex = 256

                                BlkDef.AppendEntity(LinTwo)
                                Trans.AddNewlyCreatedDBObject(LinTwo, True)

                            End Using

                        End Using

                    End If

                    FormHide(ActEdt, Me, False)

                    ' OSMODE is saved here and restored below on every path after this line,
                    ' including a cancelled pick.
                    Dim OsmVal As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE"))

                    ' Bit 1 is endpoint snap for the origin pick. Later, 513 = 512 + 1 adds
                    ' nearest snap for the direction pick.
                    Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 1)

                    Dim PntOpt As New PromptPointOptions(vbCrLf & "DS> Pick Origin Point of Legal Description:")

                    Dim PntRes As PromptPointResult = ActEdt.GetPoint(PntOpt)

                    If PntRes.Status = PromptStatus.OK Then

                        Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 513)

                        Dim DirOpt As New PromptPointOptions(vbCrLf & "DS> Pick Second Point to Define Direction:")

                        DirOpt.UseBasePoint = True
                        ' The second pick rubber-bands from the origin so the direction can be
                        ' seen.
                        DirOpt.BasePoint = PntRes.Value

                        Dim DirRes As PromptPointResult = ActEdt.GetPoint(DirOpt)

                        If DirRes.Status = PromptStatus.OK Then

                            ' The scale is 1.0 when the drawing's INSUNITS is metres and 2.5
                            ' otherwise, so the same block is 2.5 times larger in feet drawings.
                            Dim BlkScl As Double = CDbl(IIf(ActDbs.Insunits = UnitsValue.Meters, 1.0, 2.5))

                            Using BlkRef As New BlockReference(PntRes.Value, BlkTbl(BlkNam))

                                BlkRef.SetDatabaseDefaults()
                                BlkRef.ScaleFactors = New Teigha.Geometry.Scale3d(BlkScl, BlkScl, BlkScl)
                                ' The rotation comes from AngleMath on the origin and the
                                ' direction point.
                                BlkRef.Rotation = AngleMath(PntRes.Value, DirRes.Value)
                                BlkRef.LayerId = LayerAdd(ActDbs, "DEFPOINTS", -1)

                                MspDef.AppendEntity(BlkRef)
                                Trans.AddNewlyCreatedDBObject(BlkRef, True)

                                ' The reference must already be appended so that it has an
                                ' ObjectId to register with the parcel.
                                Parcels.ObjectAdd(ParKey, BlkRef.ObjectId)

                            End Using

                            ' The cell is incremented with a late-bound +=, so a count stored as
                            ' text by ListUpdate, such as "3", becomes 4.
                            ParGrd(1, ParGrd.CurrentCell.RowIndex).Value += 1

                        End If

                    End If

                    Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", OsmVal)

                    FormShow(ActEdt, Me, False)

                Else

                    ' Reached when the parcel already holds one or more LOTPOINT entries.
                    MsgBox("Selected Parcel Already Has Pointer", MsgBoxStyle.Exclamation, Me.Text)

                End If

                Trans.Commit()

            End Using

        Else

            MsgBox("Select Only One Parcel!", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

#End Region

#Region "Polyline Functions"

    ''' <summary>
    ''' Turns each polyline in PlnLst into a parcel. The label is either a running number starting
    ''' at PlnBeg or the text found inside the polyline, and PlnPre is prefixed to it.
    ''' </summary>
    Private Sub PlnPrc_Click(sender As Object, e As EventArgs) Handles PlnPrc.Click

        If PlnLst.Count > 0 Then

            Dim PlnIdx As Integer = ToInteger(PlnBeg.Text)

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim MspDef As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                For Each Pln As ObjectId In PlnLst

                    Dim PlnLab As String = ""
                    Dim LabObj As ObjectId = ObjectId.Null
                    ' The vertex list is used twice, as the selection polygon and as the input for
                    ' the label centroid.
                    Dim GeoPnt As List(Of Teigha.Geometry.Point3d) = SupExtEntity.Points(CType(Pln.GetObject(OpenMode.ForRead), Polyline), -1)

                    If PlnNum.Checked = True Then

                        ' With padding, index 7 becomes "0007"; without it, "7".
                        PlnLab = Format(PlnIdx, CStr(IIf(PlnPad.Checked = True, "0000", "0")))

                    ElseIf GeoPnt.Count > 2 Then

                        Dim Filter As New List(Of TypedValue)
                        Filter.Add(New TypedValue(DxfCode.Start, "TEXT,MTEXT"))

                        Dim Sel As New SelectionFilter(Filter.ToArray)

                        Dim SelRes As PromptSelectionResult = ActEdt.SelectWindowPolygon(ToCollection(GeoPnt), Sel)

                        If SelRes.Status = PromptStatus.OK Then

                            ' Only the first TEXT or MTEXT found inside the polygon is used as the
                            ' label.
                            Dim SelObj As ObjectId = SelRes.Value.GetObjectIds()(0)
                            Dim GenLab As Entity = CType(SelObj.GetObject(OpenMode.ForRead), Entity)

                            If TypeOf GenLab Is MText Then

                                ' MText.Text gives the contents without formatting codes, while
                                ' DBText keeps its plain TextString.
                                PlnLab = CType(GenLab, MText).Text

                            Else

                                PlnLab = CType(GenLab, DBText).TextString

                            End If

                            LabObj = SelObj

                        End If

                    End If

                    ' A polyline whose label stays invalid is reported by its id and left out.
                    If IsValid(PlnLab) Then

                        PlnLab = PlnPre.Text & PlnLab

                        ' The AddByName result is not checked, so the ObjectAdd calls below run
                        ' whether or not the parcel was newly created.
                        Parcels.AddByName(PlnLab, "")

                        Parcels.ObjectAdd(PlnLab, Pln)

                        ' A new MText is placed at the centroid only in numbering mode with
                        ' labelling on. It becomes the label object in place of any found text.
                        If PlnNum.Checked AndAlso PlnLbl.Checked Then

                            Dim NewAttach As New MText

                            NewAttach.SetDatabaseDefaults()

                            NewAttach.Attachment = AttachmentPoint.MiddleCenter
                            NewAttach.Location = Centroid(GeoPnt, CentroidMethod.AlwaysInside)
                            NewAttach.Contents = PlnLab

                            MspDef.AppendEntity(NewAttach)
                            Trans.AddNewlyCreatedDBObject(NewAttach, True)

                            LabObj = NewAttach.ObjectId

                        End If

                        ' LabObj is still Null when numbering runs without labelling, so no label
                        ' object is added.
                        If LabObj.IsValid Then

                            Parcels.ObjectAdd(PlnLab, LabObj)

                        End If

                    Else

                        EchoString(ActEdt, "DS> Unnamed Polyline [" & Pln.ToString & "] was not processed!", True)

                    End If

                    ' The index advances for every polyline, so start 5 with three polylines gives
                    ' 0005, 0006 and 0007 when padding is on.
                    PlnIdx += 1

                Next

                ' Clearing here means a second click reports that no polylines are selected until
                ' PlnSel runs again.
                PlnLst.Clear()
                PlnRes.Text = "(0) Objects"

                ListUpdate()

                Trans.Commit()

            End Using

        Else

            MsgBox("No Polylines Selected", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' A cancelled selection leaves the previous PlnLst and its count label untouched.
    ''' </summary>
    Private Sub PlnSel_Click(sender As Object, e As EventArgs) Handles PlnSel.Click

        FormHide(ActEdt, Me, False)

        Dim Filter As New List(Of TypedValue)
        EchoString(ActEdt, "DS> Select Polylines ...", True)
        Filter.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))

        Dim Sel As New SelectionFilter(Filter.ToArray)

        Dim Sel_Res As PromptSelectionResult = ActEdt.GetSelection(Sel)

        If Sel_Res.Status = PromptStatus.OK Then

            PlnLst = New List(Of ObjectId)(Sel_Res.Value.GetObjectIds)
            PlnRes.Text = "(" & CStr(PlnLst.Count) & ") Objects"

        End If

        FormShow(ActEdt, Me, False)

    End Sub

#End Region

#Region "Properties Management"

    ''' <summary>
    ''' Adds a row to the property grid through RowAdd.
    ''' </summary>
    Private Sub PrpAdd_Click(sender As Object, e As EventArgs) Handles PrpAdd.Click

        RowAdd(PrpGrd)

    End Sub

    ''' <summary>
    ''' Copies the property grid's contents through SendToClipboard.
    ''' </summary>
    Private Sub PrpCpy_Click(sender As Object, e As EventArgs) Handles PrpCpy.Click

        SendToClipboard(PrpGrd)

    End Sub

    ''' <summary>
    ''' Writes the property grid's contents through SendToFile.
    ''' </summary>
    Private Sub PrpFil_Click(sender As Object, e As EventArgs) Handles PrpFil.Click

        SendToFile(PrpGrd)

    End Sub

    ''' <summary>
    ''' Removes property grid rows through RowDelete.
    ''' </summary>
    Private Sub PrpDel_Click(sender As Object, e As EventArgs) Handles PrpDel.Click

        RowDelete(PrpGrd)

    End Sub

    ''' <summary>
    ''' Sorts the property grid on column 0 with the "A" option.
    ''' </summary>
    Private Sub PrpSrt_Click(sender As Object, e As EventArgs) Handles PrpSrt.Click

        Sort(PrpGrd, 0, "A")

    End Sub

    ''' <summary>
    ''' Any pending edit is committed first, so text still being typed is included.
    ''' </summary>
    Private Sub PrpSav_Click(sender As Object, e As EventArgs) Handles PrpSav.Click

        PrpGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

        Dim ExtPar As New Dictionary(Of String, String)

        ' Stops at RowCount − 2 so the last row, the grid's new-row line, is skipped. Two property
        ' names that are the same make Dictionary.Add throw.
        For Cnt As Integer = 0 To PrpGrd.RowCount - 2

            Dim PrpKey As String = CStr(PrpGrd(0, Cnt).Value)
            Dim PrpVal As String = CStr(PrpGrd(1, Cnt).Value)

            ExtPar.Add(PrpKey, PrpVal)

        Next

        ' The parcel check comes after collecting the rows, so a save with no single selection
        ' still reads PrpGrd but writes nothing.
        If ParGrd.SelectedRows.Count() <> 1 OrElse ParGrd.CurrentCell Is Nothing Then
            MsgBox("Select Only One Parcel!", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim ParKey As String = CStr(ParGrd(0, ParGrd.CurrentCell.RowIndex).Value)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' The collected pairs are passed as the parcel's extended data.
            Parcels.SetExtended(ParKey, ExtPar, Nothing)

            Trans.Commit()

        End Using

    End Sub

#End Region

#Region "Selection Management"

    ''' <summary>
    ''' Selects every parcel row.
    ''' </summary>
    Private Sub SelAll_Click(sender As Object, e As EventArgs) Handles SelAll.Click

        For Cnt As Integer = 0 To ParGrd.RowCount - 1

            ParGrd.Rows(Cnt).Selected = True

        Next

    End Sub

    ''' <summary>
    ''' Clears the selection from every parcel row.
    ''' </summary>
    Private Sub SelNon_Click(sender As Object, e As EventArgs) Handles SelNon.Click

        For Cnt As Integer = 0 To ParGrd.RowCount - 1

            ParGrd.Rows(Cnt).Selected = False

        Next

    End Sub

    ''' <summary>
    ''' Selects exactly the rows whose count is 0. The late-bound comparison treats the text "0"
    ''' written by ListUpdate and a numeric 0 alike.
    ''' </summary>
    Private Sub SelEmp_Click(sender As Object, e As EventArgs) Handles SelEmp.Click

        For Cnt As Integer = 0 To ParGrd.RowCount - 1

            If ParGrd(1, Cnt).Value = 0 Then

                ParGrd.Rows(Cnt).Selected = True

            Else

                ParGrd.Rows(Cnt).Selected = False

            End If

        Next

    End Sub

    ''' <summary>
    ''' Opens help under this dialog's settings key.
    ''' </summary>
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub

#End Region

End Class
