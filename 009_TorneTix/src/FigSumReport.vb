Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput

Public Class FigSumReport
    ''' <summary>
    ''' Stays True while Load fills the option controls, so their change handlers do not regenerate
    ''' an empty report. Load sets it to False as its last step.
    ''' </summary>
    Private IsInit As Boolean = True
    Private RepTit As String = "" ' Report Title
    Private RepHdr As Dictionary(Of String, String) ' Report Header
    Private RepTbl As DataTable ' Report Data Table
    ''' <summary>
    ''' Both directions are kept so a name or an ObjectId can be looked up without searching.
    ''' </summary>
    Private NamDic As New Dictionary(Of String, ObjectId) ' FigNam/ObjectId Pairs
    Private OidDic As New Dictionary(Of ObjectId, String) ' ObjectId/FigNam Pairs
    Private OidLst As List(Of ObjectId) ' Figure ObjectIds
    ''' <summary>
    ''' Used as the registry subkey for saved settings and as the help topic.
    ''' </summary>
    Private ObjKey As String = "FigSumRep"

    ''' <summary>
    ''' Toggle AllNon Buttons Click Event
    ''' </summary>
    Private Sub FigAllNonClick(sender As Object, e As EventArgs) Handles FigAll.Click, FigNon.Click
        For Idx As Integer = 0 To FigLst.Items.Count - 1
            ' FigAll selects every item and FigNon clears every item.
            FigLst.SetSelected(Idx, (sender Is FigAll))
        Next
    End Sub

    ''' <summary>
    ''' Select Figures Click Event
    ''' </summary>
    Private Sub FigSel_Click(sender As Object, e As EventArgs) Handles FigSel.Click
        ' Hide FigSumRep Dialog
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        ' Prepare Filter
        Dim FilLst As New List(Of TypedValue) ' Selection Set Filter List
        ' Matches the filter used at load, so a pick cannot return a type the list was not built
        ' from.
        FilLst.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE")) ' Figures
        SupExtEditor.ActEdt.WriteMessage(vbLf + "DS> Select Figures ...")
        Dim SelFil As New SelectionFilter(FilLst.ToArray)

        ' Execute Selection
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(SelFil)

        ' Check Selection Status
        If SelRes.Status = PromptStatus.OK Then
            ' The list is synced with the drawing pick. Listed figures that were not picked are
            ' deselected, and picked objects that are not listed are ignored.
            Dim SelOids As List(Of ObjectId) = SelRes.Value.GetObjectIds.ToList ' Selected ObjectIds
            For Idx As Integer = 0 To FigLst.Items.Count - 1
                Dim FigNam As String = CStr(FigLst.Items(Idx))
                ' Every list item came from NamDic at load, so this lookup has a matching key.
                Dim FigOid As ObjectId = NamDic.Item(FigNam)
                FigLst.SetSelected(Idx, SelOids.Contains(FigOid))
            Next

            ' Update List
            OidLst = SelRes.Value.GetObjectIds.ToList

        End If

        ' Show FigSumRep Dialog
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Show Selected Figures Click Event
    ''' </summary>
    Private Sub FigSho_Click(sender As Object, e As EventArgs) Handles FigSho.Click
        ' Validate Figure Selection
        If FigLst.SelectedItems.Count > 0 Then
            Dim FigExt As New Extents3d ' Extents for Zoom
            Dim FigSel As New List(Of ObjectId) ' Selection

            ' Open Database for Read
            Using SelTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For Each FigNam As String In FigLst.SelectedItems
                    Dim SelOid As ObjectId = NamDic(FigNam) ' Selected Figure ObjectId
                    Dim SelEnt As Entity = SelOid.GetObject(OpenMode.ForRead) ' Selected Figure
                    ' Grows one box to cover every selected figure, so the zoom fits all of them
                    ' at once.
                    FigExt.AddExtents(SelEnt.GeometricExtents) ' Add Extents to List
                    FigSel.Add(SelOid) ' Add Selected Figure to List
                Next

                ' Hide FigSumRep Dialog
                SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

                ' Zoom to Extents of Selected Figures
                SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, FigExt.MinPoint, FigExt.MaxPoint, 0.05)

                ' Highlight Selected Figures
                For Each FigOid As ObjectId In FigSel
                    Dim FigEnt As Entity = FigOid.GetObject(OpenMode.ForRead)
                    FigEnt.Highlight()
                Next

                ' Prompt for Continue
                Dim StrOps As New PromptStringOptions(vbCrLf + "DS> Press ENTER to continue:") ' Continue String Prompt
                ' Blocks until the user presses Enter, keeping the highlight visible.
                ' Unhighlighting must follow before the dialog returns.
                SupExtEditor.ActEdt.GetString(StrOps) ' Prompt for Action

                ' Unhighlight Selected Figures
                For Each ParOid As ObjectId In FigSel
                    Dim ParEnt As Entity = ParOid.GetObject(OpenMode.ForRead)
                    ParEnt.Unhighlight()
                Next

                ' Show FigSumRep Dialog
                SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

                ' Commit Changes
                SelTrn.Commit()
            End Using

        Else ' No Figures Selected
            MsgBox("No Figures Selected!", MsgBoxStyle.Exclamation, Text)
        End If

    End Sub

    ''' <summary>
    ''' Row order in the grid sets column order in the report, so the report is rebuilt only when
    ''' figures are selected.
    ''' </summary>
    Private Sub FldBot_Click(sender As Object, e As EventArgs) Handles FldBot.Click
        ' Move Rows to Bottom
        SupExtDataGrid.MoveRowsToBottom(FldGrd)

        ' Regenerate Report
        If FigLst.SelectedIndex > -1 Then GenReport()

    End Sub

    Private Sub FldDnn_Click(sender As Object, e As EventArgs) Handles FldDnn.Click
        ' Move Rows Down
        SupExtDataGrid.MoveRowsDown(FldGrd)

        ' Regenerate Report
        If FigLst.SelectedIndex > -1 Then GenReport()

    End Sub

    Private Sub FldTop_Click(sender As Object, e As EventArgs) Handles FldTop.Click
        ' Move Rows to Top
        SupExtDataGrid.MoveRowsToTop(FldGrd)

        ' Regenerate Report
        If FigLst.SelectedIndex > -1 Then GenReport()

    End Sub

    Private Sub FldUpp_Click(sender As Object, e As EventArgs) Handles FldUpp.Click
        ' Move Rows Up
        SupExtDataGrid.MoveRowsUp(FldGrd)

        ' Regenerate Report
        If FigLst.SelectedIndex > -1 Then GenReport()

    End Sub

    ''' <summary>
    ''' Generate Report
    ''' </summary>
    Private Sub GenReport()
        ' Check for Selected Figures
        If FigLst.SelectedItems.Count > 0 Then
            ' Create Report Header
            RepHdr = New Dictionary(Of String, String)
            ' Header entries appear in the order they are added.
            RepHdr.Add("Drawing:", SupExtEditor.DwgFull(SupExtEditor.ActEdt))
            RepHdr.Add("Date/Time:", Format(Now, "Long Date") + "  " + Format(Now, "Long Time"))

            ' Create Report Data Table
            RepTbl = New DataTable
            RepTbl.Columns.Add("Name", GetType(String))

            ' Create Field List
            Dim IntLst As New List(Of String) From {"FigVtxCnt:"} ' Integer
            ' Only these keys become String columns. FigVtxCnt becomes Integer and every other key
            ' becomes Double.
            Dim StrLst As New List(Of String) From {"FigClsFlg:", "FigDesTxt:", "FigVtxClk:"} ' String

            ' Create Data Table Column List (for adding Full Report Average, Min, Max, Total Rows)
            For Idx As Integer = 0 To FldGrd.RowCount - 1
                ' Grid column 0 holds the field key, column 1 the include checkbox and column 2
                ' the header text.
                If FldGrd.Item(1, Idx).Value = True Then
                    ' The key is kept in Caption because the column name is the editable header,
                    ' not the key.
                    Dim NewCol As DataColumn
                    If StrLst.Contains(CStr(FldGrd.Item(0, Idx).Value)) Then ' String Field
                        ' Columns are named by the user's header text. Two checked fields with the
                        ' same header, or a header of "Name", would make Columns.Add throw.
                        NewCol = RepTbl.Columns.Add(CStr(FldGrd.Item(2, Idx).Value), GetType(String))
                    ElseIf IntLst.Contains(CStr(FldGrd.Item(0, Idx).Value)) Then ' Integer Field
                        NewCol = RepTbl.Columns.Add(CStr(FldGrd.Item(2, Idx).Value), GetType(Integer))
                    Else
                        NewCol = RepTbl.Columns.Add(CStr(FldGrd.Item(2, Idx).Value), GetType(Double))
                    End If

                    ' Save FldKey for lookup
                    NewCol.Caption = CStr(FldGrd.Item(0, Idx).Value)

                End If
            Next

            ' Create Property List
            Dim CalLst As New Dictionary(Of String, List(Of Double))

            ' Generate Figure Data Table Rows (for adding Full Report Average, Min, Max, Total Rows)
            Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' The maximum is count - 1 because ProgressBump runs once per figure, from 0 to
                ' count - 1.
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", FigLst.SelectedItems.Count - 1)
                For Idx As Integer = 0 To FigLst.SelectedItems.Count - 1
                    ' Get Figure Name
                    Dim FigNam As String = CStr(FigLst.SelectedItems(Idx))
                    StaLab.Text = "Evaluating Figure (" + FigNam + ") ... "
                    ' Lets the status label repaint while the loop holds the UI thread.
                    SupGenSystem.DoEvents()

                    ' Get Figure Properties
                    Dim FigOid As ObjectId = NamDic(FigNam)
                    ' Opened inside ActTrn, so the entity is only valid until the Using block
                    ' ends.
                    Dim FigEnt As Entity = FigOid.GetObject(OpenMode.ForRead)
                    Dim FigPro As Dictionary(Of String, Object) = SupExtFigures.GetProperties(FigEnt)

                    ' Create Figure Data Table Row
                    Dim RowNew As DataRow = RepTbl.Rows.Add(FigNam)

                    ' Add Figure Data (locate by type)
                    For Idx2 As Integer = 0 To FldGrd.RowCount - 1
                        If FldGrd.Item(1, Idx2).Value = True Then
                            Dim FldKey As String = CStr(FldGrd.Item(0, Idx2).Value)
                            ' Takes the six characters after "Fig" as the property key, e.g.
                            ' "FigAreFlt:" gives "AreFlt" and "FigElvMax:" gives "ElvMax". Keys
                            ' shorter than nine characters would throw here.
                            Dim FldPro As String = FldKey.Substring(3, 6)

                            ' These three keys do not follow the substring rule. They read fixed
                            ' property names ("FigDes", "VtxClk", "FigCls") and are stored as
                            ' text, so they never reach CalLst.
                            Select Case FldKey
                                Case "FigDesTxt:" ' Description
                                    RowNew.Item(FldGrd.Item(2, Idx2).Value) = FigPro("FigDes").ToString

                                Case "FigVtxClk:" ' Clockwise
                                    RowNew.Item(FldGrd.Item(2, Idx2).Value) = FigPro("VtxClk").ToString

                                Case "FigClsFlg:" ' Closed
                                    RowNew.Item(FldGrd.Item(2, Idx2).Value) = FigPro("FigCls").ToString

                                Case Else ' All Other Values
                                    RowNew.Item(FldGrd.Item(2, Idx2).Value) = FigPro(FldPro)

                                    ' Add Calc Values (avoid String Values)
                                    If Not CalLst.ContainsKey(FldKey) Then ' Key Not In Dictionary
                                        ' Every non-string field, including the Integer vertex
                                        ' count, is collected as Double so the summary rows can be
                                        ' computed from one list type.
                                        CalLst.Add(FldKey, New List(Of Double) From {CDbl(FigPro(FldPro))})
                                    Else ' Key Already In Dictionary
                                        CalLst(FldKey).Add(CDbl(FigPro(FldPro)))
                                    End If
                            End Select

                        End If
                    Next
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                StaLab.Text = "Evaluating Parcels ... Done."
                SupGenSystem.DoEvents()
            End Using

            ' Generate Average, Minimum, Maximum, Total Rows
            Dim CalTyp As New List(Of String)
            If SumBtn.Checked Then CalTyp.Add("SUM")
            If MinBtn.Checked Then CalTyp.Add("MIN")
            If MaxBtn.Checked Then CalTyp.Add("MAX")
            If AvgBtn.Checked Then CalTyp.Add("AVG")
            For Each Typ As String In CalTyp
                ' Create Calc Data Table Row
                Dim RowNew As DataRow = RepTbl.Rows.Add()
                ' Braces mark summary rows apart from figure names. Rows are always added in SUM,
                ' MIN, MAX, AVG order, whatever order the buttons were checked in.
                RowNew.Item("Name") = "{" + Typ + "}"

                ' Add Figure Data (locate by type)
                For Each ColNew As DataColumn In RepTbl.Columns
                    ' Matches on the Caption set to the field key when the column was created.
                    ' "Name" and the string columns have no CalLst entry, so their cells stay
                    ' empty in the summary rows.
                    If CalLst.ContainsKey(ColNew.Caption) Then

                        Select Case Typ
                            Case "AVG"
                                RowNew.Item(ColNew.ColumnName) = SupGenDouble.Average(CalLst(ColNew.Caption))
                            Case "MAX"
                                RowNew.Item(ColNew.ColumnName) = SupGenDouble.Maximum(CalLst(ColNew.Caption))
                            Case "MIN"
                                RowNew.Item(ColNew.ColumnName) = SupGenDouble.Minimum(CalLst(ColNew.Caption))
                            Case "SUM"
                                RowNew.Item(ColNew.ColumnName) = SupGenDouble.Total(CalLst(ColNew.Caption))
                        End Select

                    End If
                Next

            Next

            ' Create Report Title
            RepTit = "Figure Summary Report"

            ' Generate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Report Dialog Closing Event
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Save Form Settings
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HorSpl", HorSpl.Panel1.Width)
        ' Both splitters are saved as Panel1 width and restored into SplitterDistance in Load.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "VerSpl", VerSpl.Panel1.Width)

        ' Save Calculation Setting
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AvgBtn", AvgBtn.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "MaxBtn", MaxBtn.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "MinBtn", MinBtn.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SumBtn", SumBtn.Checked)

        ' Number Fields in DataGrid
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FldCnt", FldGrd.RowCount)
        For Idx As Integer = 0 To FldGrd.RowCount - 1
            ' Names run "Fld000", "Fld001", and so on. Load reads back exactly FldCnt of them.
            Dim FldNam As String = "Fld" + Format(Idx, "000")
            ' Stored as "Key¦Flag¦Header" with the colon dropped. CInt(True) is -1, so Math.Abs
            ' turns the checkbox into 1 or 0, e.g. "FigAreFlt¦1¦Area2D".
            Dim FldVal As String = CStr(FldGrd.Item(0, Idx).Value.ToString.Replace(":", "") + "¦" + CStr(Math.Abs(CInt(FldGrd.Item(1, Idx).Value))) + "¦" & FldGrd.Item(2, Idx).Value)
            SupExtRegistry.RegPutValue("MapWorks", ObjKey, FldNam, FldVal)
        Next

    End Sub

    ''' <summary>
    ''' Report Dialog Key Down Event
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Look for ESCAPE Key
        If e.KeyCode = Keys.Escape Then Close()

    End Sub

    ''' <summary>
    ''' Report Dialog Load Event
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Check for Dark Theme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        ' Set Window Title
        If Not Debugger.IsAttached Then Text = "MapWorks " + Text

        ' Load Font List
        For Each FamNew As FontFamily In FontFamily.Families
            ' Fills the font list with every installed family before the saved font name is
            ' applied at 1190.
            HtmFnt.Items.Add(FamNew.Name)
        Next

        ' Get User Settings
        HorSpl.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "HorSpl", HorSpl.Panel1.Width)
        VerSpl.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "VerSpl", VerSpl.Panel1.Width)

        ' Restore Calculation Setting
        AvgBtn.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AvgBtn", False)
        MaxBtn.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "MaxBtn", False)
        MinBtn.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "MinBtn", False)
        SumBtn.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SumBtn", True)

        ' Get Previous Fields
        Dim FldDic As New Dictionary(Of String, String)
        ' A missing FldCnt gives zero iterations, so the grid then holds the standard fields only.
        For Idx As Integer = 0 To SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FldCnt", 0) - 1
            Dim FldNam As String = "Fld" + Format(Idx, "000")
            Dim FldStg As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, FldNam, "")
            Dim FldSet As New List(Of String)(FldStg.Split("¦"c))
            ' Each entry must split into at least three parts. A repeated key would throw here.
            FldDic.Add(FldSet(0), FldSet(1) + "¦" + FldSet(2))
        Next

        ' Create Standard Field List
        Dim StdLst As New List(Of String)
        ' Each entry is "Key¦DefaultOn¦Header". The key's characters 3 to 8 must name a property
        ' returned by SupExtFigures.GetProperties.
        StdLst.Add("FigAreFlt¦1¦Area2D") ' Area
        StdLst.Add("FigClsFlg¦0¦Closed") ' Closed
        StdLst.Add("FigDesTxt¦0¦Description") ' Description
        StdLst.Add("FigElvAvg¦1¦AvgElev") ' Average Elevation
        StdLst.Add("FigElvMax¦1¦MaxElev") ' Maximum Elevation
        StdLst.Add("FigElvMin¦1¦MinElev") ' Minimum Elevation
        StdLst.Add("FigGrdMin¦1¦MinGrade")
        StdLst.Add("FigGrdMax¦1¦MaxGrade")
        StdLst.Add("FigGrdAvg¦1¦AvgGrade")
        StdLst.Add("FigGrdOvr¦1¦OvrGrade")
        StdLst.Add("FigGrdWgt¦1¦WgtGrade")
        StdLst.Add("FigLenFlt¦1¦Length2D") ' Length 2D
        StdLst.Add("FigLenSlp¦1¦Length3D") ' Length 3D
        StdLst.Add("FigRatMin¦0¦MinRatio")
        StdLst.Add("FigRatMax¦0¦MaxRatio")
        StdLst.Add("FigRatAvg¦0¦AvgRatio")
        StdLst.Add("FigRatOvr¦0¦OvrRatio")
        StdLst.Add("FigRatWgt¦0¦WgtRatio")
        StdLst.Add("FigSlpMin¦0¦MinSlope")
        StdLst.Add("FigSlpMax¦0¦MaxSlope")
        StdLst.Add("FigSlpAvg¦0¦AvgSlope")
        StdLst.Add("FigSlpOvr¦0¦OvrSlope")
        StdLst.Add("FigSlpWgt¦0¦WgtSlope")
        StdLst.Add("FigVtxCnt¦0¦Vertices") ' Vertices
        StdLst.Add("FigVtxClk¦0¦Clockwise") ' Clockwise

        ' Check for Additional Fields (From Previous Sessions)
        For Each StdFld As String In StdLst
            Dim StdSet As New List(Of String)(StdFld.Split("¦"c))
            ' Saved entries were added first. Standard fields not yet saved are only appended
            ' afterwards, with their default flag and header.
            If Not FldDic.ContainsKey(StdSet(0)) Then FldDic.Add(StdSet(0), StdSet(1) + "¦" + StdSet(2))
        Next

        ' Create Field Combo List
        For Each KeyPai As KeyValuePair(Of String, String) In FldDic
            Dim StdSet As New List(Of String)(KeyPai.Value.Split("¦"c))

            ' Find FldKey in StdLst & Add New Row
            Dim AddOk As Boolean = False
            ' Saved keys that no longer start any standard entry are dropped and get no grid row.
            For Each StdFld As String In StdLst
                If StdFld.StartsWith(KeyPai.Key) Then
                    AddOk = True
                    Exit For
                End If
            Next

            ' Add New Row
            If AddOk Then FldGrd.Rows.Add(KeyPai.Key + ":", CBool(StdSet(0)), StdSet(1))

        Next

        ' Open Database for Read
        Using RdeTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' Prepare Filter
            Dim FilLst As New List(Of TypedValue) ' Selection Set Filter List
            FilLst.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE")) ' Figures
            SupExtEditor.ActEdt.WriteMessage(vbLf + "DS> Select Figures ...")
            Dim SelFil As New SelectionFilter(FilLst.ToArray)

            ' Execute Selection
            Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(SelFil)

            ' Check Selection Status
            If SelRes.Status = PromptStatus.OK Then
                ' Holds every matching figure in the drawing until a pick in FigSel_Click replaces
                ' it.
                OidLst = SelRes.Value.GetObjectIds.ToList

                ' Create FigNam/ObjectId Pairs & Populate List
                For Each FigOid As ObjectId In OidLst
                    ' Get Figure Name
                    Dim FigEnt As Entity = FigOid.GetObject(OpenMode.ForRead)
                    Dim FigNam As String = SupExtFigures.GetName(FigEnt)

                    ' Add Entry to FigNam/ObjectId Pairs
                    NamDic.Add(FigNam, FigOid)
                    ' The reverse map is filled alongside NamDic so both always hold the same
                    ' pairs.
                    OidDic.Add(FigOid, FigNam)

                    ' Populate List
                    FigLst.Items.Add(FigNam)

                Next

            End If

            ' End Transaction
            RdeTrn.Commit()
        End Using

        ' Sort List
        FigLst.Sorted = True

        ' Get Report Options
        HtmBdr.Checked = SupExtWebBrowser.ReportBorder(WebWin)
        HtmFnt.Text = SupExtWebBrowser.ReportFont(WebWin)
        ' The size list starts at "1 (8 pt)", so index = size - 1, e.g. size 3 is index 2.
        HtmSiz.SelectedIndex = SupExtWebBrowser.ReportSize(WebWin) - 1
        ' Padding and decimal lists start at "0", so the index equals the value.
        HtmPad.SelectedIndex = SupExtWebBrowser.ReportPadding(WebWin)
        NumDec.SelectedIndex = SupExtWebBrowser.ReportDecimals(WebWin)
        UseCom.Checked = SupExtWebBrowser.ReportCommas(WebWin)

        ' Set Key Preview
        Me.KeyPreview = True

        ' Initialize Complete
        IsInit = False

    End Sub

    ''' <summary>
    ''' Report Generation Click Event
    ''' </summary>
    Private Sub RepGen_Click(sender As Object, e As EventArgs) Handles RepGen.Click
        ' Does nothing when no figure is selected.
        GenReport()

    End Sub

    ''' <summary>
    ''' Help Display Click Event
    ''' </summary>
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)

    End Sub

    ''' <summary>
    ''' Print Report Click Event
    ''' </summary>
    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
        SupExtWebBrowser.SendToBrowser(WebWin)

    End Sub

    ''' <summary>
    ''' Copy to Clipboard Click Event
    ''' </summary>
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        SupExtWebBrowser.SendToClipboard(WebWin)

    End Sub

    ''' <summary>
    ''' Send to Excel Click Event
    ''' </summary>
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SupExtWebBrowser.SendToExcel(WebWin)

    End Sub

    ''' <summary>
    ''' Export Data Click Event
    ''' </summary>
    Private Sub TbrExp_Click(sender As Object, e As EventArgs) Handles TbrExp.Click
        ' Check for Table
        If RepTbl IsNot Nothing Then
            ' Create a DataGridView
            Using RepGrd As New DataGridView

                ' Adjust Properties
                RepGrd.AllowUserToAddRows = False

                ' Add Dataset
                SupExtDataGrid.FillFromData(RepGrd, RepTbl)

                ' Send to File
                SupExtDataGrid.SendToFile(RepGrd)

            End Using

        Else ' No Table Data
            ' RepTbl stays Nothing until GenReport has run with at least one figure selected.
            MsgBox("No Report Data Generated", MsgBoxStyle.Exclamation, Text)

        End If

    End Sub

    ''' <summary>
    ''' Send to CAD as MTEXT Click Event
    ''' </summary>
    Private Sub TbrMtx_Click(sender As Object, e As EventArgs) Handles TbrMtx.Click
        ' Send to CAD
        SupExtWebBrowser.SendToMtext(WebWin)

    End Sub

    ''' <summary>
    ''' Save Click Event
    ''' </summary>
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        ' Save As File
        WebWin.ShowSaveAsDialog()

    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        ' Hide Main Dialog
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        ' Create a DataGridView
        Using RepGrd As New DataGridView
            SupExtDataGrid.FillFromData(RepGrd, RepTbl)

            ' Send to Table
            SupExtDataGrid.SendToTable(RepGrd)

        End Using

        ' Show Main Dialog
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Send to Word Click Event
    ''' </summary>
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SupExtWebBrowser.SendToWord(WebWin)

    End Sub

    ''' <summary>
    ''' Include Borders Click Event
    ''' </summary>
    Private Sub HtmBdr_CheckedChanged(sender As Object, e As EventArgs) Handles HtmBdr.CheckedChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Report Borders
            SupExtWebBrowser.SetReportBorder(WebWin, HtmBdr.Checked)

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Font Name Select Index Click Event
    ''' </summary>
    Private Sub HtmFnt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmFnt.SelectedIndexChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Font Name
            SupExtWebBrowser.SetReportFont(WebWin, HtmFnt.Text)

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Cell Padding Select Index Click Event
    ''' </summary>
    Private Sub HtmPad_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmPad.SelectedIndexChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Cell Padding
            SupExtWebBrowser.SetReportPadding(WebWin, CInt(HtmPad.Text))

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Font Size Select Index Click Event
    ''' </summary>
    Private Sub HtmSiz_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmSiz.SelectedIndexChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Font Size
            SupExtWebBrowser.SetReportSize(WebWin, CInt(HtmSiz.Text.Substring(0, 1)))

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Decimals Select Index Click Event
    ''' </summary>
    Private Sub NumDec_SelectedIndexChanged(sender As Object, e As EventArgs) Handles NumDec.SelectedIndexChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Decimal Places
            SupExtWebBrowser.SetReportDecimals(WebWin, CInt(NumDec.Text))

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Use Comma Click Event
    ''' </summary>
    Private Sub UseCom_CheckedChanged(sender As Object, e As EventArgs) Handles UseCom.CheckedChanged
        ' Check for NOT InitComplete
        If Not IsInit Then
            ' Set Commas
            SupExtWebBrowser.SetReportCommas(WebWin, UseCom.Checked)

            ' Regenerate Report
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)

        End If

    End Sub
End Class
