''' <summary>
''' A settings dialog that edits the MapDefault values through a property grid and edits the Points
''' description and auto-format tables through two data grids. On load, each MapDefault value is
''' copied into SetObj, the grids are filled from Points.DesDic and Points.AutDic, and the property
''' grid's categories are expanded or collapsed from registry values. Edits change only SetObj and
''' the grid rows until Accept copies them back, rebuilds both dictionaries and writes default.drt
''' and default.aft into the data folder. Cancel closes without writing them. FormClosing saves the
''' expand states and uses PrpTop, so Load must have set it first.
''' </summary>
Public Class MapSetForm

#Region "Control Declarations"

    'Control Variables
    Private SetObj As New MapSetClass
    ''' <summary>
    ''' Root item of the property grid, found in Load by walking up the parents. Its children are
    ''' the category rows whose expanded state is saved and restored.
    ''' </summary>
    Private PrpTop As GridItem = Nothing
    ''' <summary>
    ''' Registry subkey under "MapWorks" for the category expand states, also passed as the help
    ''' key.
    ''' </summary>
    Private ObjKey As String = "AppSetDia"

#End Region

#Region "Form Functions"

    'Form Closing
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Runs for OK, Cancel and the window's own close button alike. Each category's state is
        ' stored under a name built from its index, so the third category is saved as "Exp002".
        ' Because the names are positional, reordering categories in MapSetClass would apply saved
        ' states to the wrong categories.
        For PrpSon As Integer = 0 To PrpTop.GridItems.Count - 1
            SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Exp" & PrpSon.ToString("000"), PrpTop.GridItems(PrpSon).Expanded)
        Next
    End Sub

    'Form Load
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Apply Dark Theme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then
            ' The theme follows whatever editor ActEdt returns at load time.
            SupExtControls.SetDark(Me)
        End If

        'Window Title
        If Not Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text
        ' The unit description comes from AppShared and is fixed for the life of the dialog.
        Text = Text & "  (Units: " & AppShared.InsUniDes() & ")"

        'Initialize Property Object
        SetObj.AliStaFmtValue = MapDefault.AliStaFmt
        SetObj.AliLeaFmtValue = MapDefault.AliLeaFmt
        SetObj.DisFldOffValue = MapDefault.DisFldOff
        SetObj.DisGlyTogValue = MapDefault.DisGlyTog
        SetObj.DisPlnLtpValue = MapDefault.DisPlnLtp
        SetObj.GenBrgSpcValue = MapDefault.GenBrgSpc
        SetObj.GenDatFolValue = MapDefault.GenDatFol
        SetObj.GenDynUpdValue = MapDefault.GenDynUpd
        SetObj.GenPntFolValue = MapDefault.GenPntFol
        SetObj.GenSymFolValue = MapDefault.GenSymFol
        SetObj.GenUseAziValue = MapDefault.GenUseAzi
        SetObj.GenWebFolValue = MapDefault.GenWebFol
        SetObj.GeoBorBlkValue = MapDefault.GeoBorBlk
        SetObj.GeoBorLayValue = MapDefault.GeoBorLay
        SetObj.GeoBorSclValue = MapDefault.GeoBorScl
        SetObj.GeoBorTagValue = MapDefault.GeoBorTag
        SetObj.GeoCstFilValue = MapDefault.GeoCstFil
        SetObj.HtmBakColValue = MapDefault.HtmBakCol
        SetObj.HtmBdrColValue = MapDefault.HtmBdrCol
        SetObj.HtmForColValue = MapDefault.HtmForCol
        SetObj.HtmFntNamValue = MapDefault.HtmFntNam
        SetObj.HtmFntSizValue = MapDefault.HtmFntSiz
        SetObj.LblAreTplValue = MapDefault.LblAreTpl
        SetObj.LblCrvTopValue = MapDefault.LblCrvTop
        SetObj.LblCrvBotValue = MapDefault.LblCrvBot
        SetObj.LblCrvSpcValue = MapDefault.LblCrvSpc
        SetObj.LblCrvMinValue = MapDefault.LblCrvMin
        SetObj.LblLinBlkValue = MapDefault.LblLinBlk
        SetObj.LblLinVisValue = MapDefault.LblLinVis
        SetObj.LblLinTopValue = MapDefault.LblLinTop
        SetObj.LblLinBotValue = MapDefault.LblLinBot
        SetObj.LblLinMinValue = MapDefault.LblLinMin
        SetObj.LblLeaCrdValue = MapDefault.LblLeaCrd
        SetObj.LblLeaCrvValue = MapDefault.LblLeaCrv
        SetObj.LblLeaLinValue = MapDefault.LblLeaLin
        SetObj.LblSlpTplValue = MapDefault.LblSlpTpl
        SetObj.LblSizUpdValue = MapDefault.LblSizUpd
        SetObj.LblTxtOriValue = MapDefault.LblTxtOri
        SetObj.ParIncExtValue = MapDefault.ParIncExt
        SetObj.PntAttNamValue = MapDefault.PntAttNam
        SetObj.PntAttDesValue = MapDefault.PntAttDes
        SetObj.PntAttElvValue = MapDefault.PntAttElv
        SetObj.PntDecTolValue = MapDefault.PntDecTol
        SetObj.PntPmtDesValue = MapDefault.PntPmtDes
        SetObj.PntPmtElvValue = MapDefault.PntPmtElv
        SetObj.PntSymNamValue = MapDefault.PntSymNam
        SetObj.PntSizUpdValue = MapDefault.PntSizUpd
        SetObj.PntTxtFmtValue = MapDefault.PntTxtFmt
        SetObj.SurColMajValue = MapDefault.SurColMaj
        SetObj.SurColMinValue = MapDefault.SurColMin
        SetObj.SurDrwConValue = MapDefault.SurDrwCon
        SetObj.SurDrwIntValue = MapDefault.SurDrwInt
        SetObj.SurDrwMaxValue = MapDefault.SurDrwMax
        SetObj.SurDrwBndValue = MapDefault.SurDrwBnd
        SetObj.SurDrwTinValue = MapDefault.SurDrwTin
        SetObj.SurSptFmtValue = MapDefault.SurSptFmt
        ' Binding happens after every value has been copied, so the grid shows the copies. From
        ' here on, grid edits land in SetObj, and MapDefault stays unchanged until Accept.
        PrpGrd.SelectedObject = SetObj

        'Read Regex Setting from Registry
        DesReg.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "DesReg", DesReg.Checked)
        AutTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PntFmt", AutTog.Checked)

        'Full Descriptions
        If Points.DesDic.Count > 0 Then
            ' Rows appear in the dictionary's enumeration order. The Sort button can reorder them
            ' later.
            For Each kvp As KeyValuePair(Of String, String) In Points.DesDic
                DrtGrd.Rows.Add(kvp.Key, kvp.Value)
            Next
        End If

        'Automatic Formatting
        If Points.AutDic.Count > 0 Then
            For Each kvp As KeyValuePair(Of String, Points.PointFormat) In Points.AutDic
                ' Values are added by position, so this argument order must match the grid's
                ' column order (AutFnd, AutVis, AutIns, AutCol, AutPnt, AutElv, AutDes, AutScl,
                ' AutRot). Export and Accept read the same cells back by column name.
                AutGrd.Rows.Add(kvp.Key, kvp.Value.VisSta, kvp.Value.InsLay, kvp.Value.InsCol, kvp.Value.PntLay, kvp.Value.ElvLay, kvp.Value.DesLay, kvp.Value.SclFac, kvp.Value.RotAng)
            Next
        End If

        'Expand Property Keys
        PrpTop = PrpGrd.SelectedGridItem
        ' Climbs from the currently selected item to the top of the grid's item tree, whose direct
        ' children are the categories.
        Do Until PrpTop.Parent Is Nothing
            PrpTop = PrpTop.Parent
        Loop
        If Not PrpTop Is Nothing Then
            For PrpSon As Integer = 0 To PrpTop.GridItems.Count - 1
                ' A missing value defaults to True, so on first use every category opens expanded.
                PrpTop.GridItems(PrpSon).Expanded = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Exp" & PrpSon.ToString("000"), True)
            Next
            SupGenForms.MoveSplitter(PrpGrd, 175)
        End If

    End Sub

    'Form Visibility
    Private Sub MainForm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Only the transition to visible matters. A form that is not wholly inside a single
        ' screen's working area is centred on its parent. For example, a saved position with Left
        ' = -50, or one straddling two monitors, fails Contains for every screen.
        If Me.Visible Then
            Dim FullyInside As Boolean = False
            For Each screen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If screen.WorkingArea.Contains(New System.Drawing.Rectangle(Me.Left, Me.Top, Me.Width, Me.Height)) Then
                    FullyInside = True
                    Exit For
                End If
            Next
            If Not FullyInside Then Me.CenterToParent()
        End If
    End Sub

    'Help Command
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        ' Help is looked up by ObjKey in the context of the active editor.
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt(), ObjKey)
    End Sub

#End Region

#Region "Automatic Formatting Tab"

    'Copy
    Private Sub AutCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutCpy.Click
        SupExtDataGrid.SendToClipboard(AutGrd)
    End Sub

    'Excel
    Private Sub AutExl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutExl.Click
        SupExtDataGrid.SendToExcel(AutGrd, False)
    End Sub

    'Export
    Private Sub AutExp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutExp.Click
        ' The loops below stop at RowCount - 2 and skip the grid's trailing new-entry row. A count
        ' of 1 therefore means there are no data rows, and the message is shown instead of a
        ' dialog.
        If AutGrd.RowCount > 1 Then
            Using sfd As New SaveFileDialog
                sfd.Filter = "Auto Format Tables (*.aft)|*.aft"
                sfd.Title = "Export File"
                If sfd.ShowDialog = DialogResult.OK Then

                    'Load Dictionary
                    Dim AutDic As New Dictionary(Of String, Points.PointFormat)
                    For Row As Integer = 0 To AutGrd.RowCount - 2
                        ' Keys are trimmed before the duplicate check, so the first row wins. For
                        ' example, rows "CP" and "CP " both become "CP", and the second is dropped
                        ' without notice.
                        Dim Match As String = Convert.ToString(AutGrd("AutFnd", Row).Value).Trim
                        If Not AutDic.ContainsKey(Match) Then
                            Dim AutFmt As New Points.PointFormat
                            AutFmt.VisSta = Convert.ToString(AutGrd("AutVis", Row).Value).Trim
                            AutFmt.InsLay = Convert.ToString(AutGrd("AutIns", Row).Value).Trim
                            AutFmt.InsCol = Convert.ToString(AutGrd("AutCol", Row).Value).Trim
                            AutFmt.PntLay = Convert.ToString(AutGrd("AutPnt", Row).Value).Trim
                            AutFmt.ElvLay = Convert.ToString(AutGrd("AutElv", Row).Value).Trim
                            AutFmt.DesLay = Convert.ToString(AutGrd("AutDes", Row).Value).Trim
                            ' CDbl parses using the current culture. A scale or rotation cell
                            ' whose text is not a number throws here, which ends the export before
                            ' any file is written.
                            AutFmt.SclFac = CDbl(AutGrd("AutScl", Row).Value.ToString.Trim)
                            AutFmt.RotAng = CDbl(AutGrd("AutRot", Row).Value.ToString.Trim)
                            AutDic.Add(Match, AutFmt)
                        End If
                    Next

                    'Write Data
                    Points.AutoFormatWrite(AutDic, sfd.FileName)
                End If
            End Using
        Else
            MsgBox("Nothing to Write", vbExclamation, Text)
        End If
    End Sub

    'Import
    Private Sub AutImp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutImp.Click
        Using ofd As New OpenFileDialog
            ofd.Filter = "Auto Format Tables (*.aft)|*.aft"
            ofd.Title = "Import File"
            If ofd.ShowDialog = DialogResult.OK Then

                'Load Dictionary
                Dim AutDic As New Dictionary(Of String, Points.PointFormat)
                ' AutoFormatRead fills the dictionary passed to it, and the table is then judged
                ' by its entry count.
                Points.AutoFormatRead(AutDic, ofd.FileName)

                'Add Records
                If AutDic.Count > 0 Then
                    ' Existing rows are replaced only when the file produced at least one entry.
                    ' An empty result leaves the grid as it was.
                    AutGrd.Rows.Clear()
                    For Each kvp As KeyValuePair(Of String, Points.PointFormat) In AutDic
                        ' Rows.Add returns the new row's index. Cells are then filled by column
                        ' name rather than by position as in Load.
                        Dim Row As Integer = AutGrd.Rows.Add
                        AutGrd.Rows(Row).Cells("AutFnd").Value = kvp.Key
                        AutGrd.Rows(Row).Cells("AutVis").Value = kvp.Value.VisSta
                        AutGrd.Rows(Row).Cells("AutIns").Value = kvp.Value.InsLay
                        AutGrd.Rows(Row).Cells("AutCol").Value = kvp.Value.InsCol
                        AutGrd.Rows(Row).Cells("AutPnt").Value = kvp.Value.PntLay
                        AutGrd.Rows(Row).Cells("AutElv").Value = kvp.Value.ElvLay
                        AutGrd.Rows(Row).Cells("AutDes").Value = kvp.Value.DesLay
                        AutGrd.Rows(Row).Cells("AutScl").Value = kvp.Value.SclFac
                        AutGrd.Rows(Row).Cells("AutRot").Value = kvp.Value.RotAng
                    Next
                End If
            End If
        End Using
    End Sub

    'Return Checkboxes Immediately
    Private Sub AutGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutGrd.CurrentCellDirtyStateChanged
        ' Commits a checkbox toggle at once, so the cell's Value reflects the click even if the
        ' user presses OK or exports without leaving the cell.
        If AutGrd.IsCurrentCellDirty Then AutGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    'Print
    Private Sub AutPrt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutPrt.Click
        SupExtDataGrid.SendToBrowser(AutGrd)
    End Sub

    'Sort
    Private Sub AutSrt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutSrt.Click
        ' Sorts on column 0, the match string, in the direction given by "A".
        SupExtDataGrid.Sort(AutGrd, 0, "A")
    End Sub

    'Word
    Private Sub AutWrd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutWrd.Click
        SupExtDataGrid.SendToWord(AutGrd, False)
    End Sub

#End Region

#Region "Full Descriptions Tab"

    'Copy
    Private Sub DrtCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DrtCpy.Click
        SupExtDataGrid.SendToClipboard(DrtGrd)
    End Sub

    'Excel
    Private Sub DrtExl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DrtExl.Click
        SupExtDataGrid.SendToExcel(DrtGrd, False)
    End Sub

    'Export
    Private Sub DrtExp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DrtExp.Click
        ' Same rule as the auto-format export: a single row is only the new-entry row.
        If DrtGrd.RowCount > 1 Then
            Using sfd As New SaveFileDialog
                sfd.Filter = "Description Replacement Tables (*.drt)|*.drt"
                sfd.Title = "Export File"
                If sfd.ShowDialog = DialogResult.OK Then

                    'Load Dictionary
                    Dim FulDes As New Dictionary(Of String, String)
                    For Row As Integer = 0 To DrtGrd.RowCount - 2
                        ' Column 0 holds the raw key and column 1 the full text. Keys are trimmed,
                        ' and the first occurrence of a duplicate is kept.
                        Dim RawKey As String = Convert.ToString(DrtGrd(0, Row).Value).Trim
                        Dim FulStr As String = Convert.ToString(DrtGrd(1, Row).Value).Trim
                        If Not FulDes.ContainsKey(RawKey) Then
                            FulDes.Add(RawKey, FulStr)
                        End If
                    Next

                    'Write Data
                    Points.FullDescWrite(FulDes, sfd.FileName)
                End If
            End Using
        Else
            MsgBox("Nothing to Write", vbExclamation, Text)
        End If
    End Sub

    'Import
    Private Sub DrtImp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DrtImp.Click
        Using ofd As New OpenFileDialog
            ofd.Filter = "Description Replacement Tables (*.drt)|*.drt"
            ofd.Title = "Import File"
            If ofd.ShowDialog = DialogResult.OK Then

                'Load Dictionary
                Dim FulDes As New Dictionary(Of String, String)
                ' FullDescRead fills the dictionary passed to it.
                Points.FullDescRead(FulDes, ofd.FileName)

                'Add Records
                If FulDes.Count > 0 Then
                    ' An import that yields no entries keeps the current rows.
                    DrtGrd.Rows.Clear()
                    For Each kvp As KeyValuePair(Of String, String) In FulDes
                        DrtGrd.Rows.Add(kvp.Key, kvp.Value)
                    Next
                End If
            End If
        End Using
    End Sub

    'Return Checkboxes Immediately
    Private Sub DrtGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DrtGrd.CurrentCellDirtyStateChanged
        ' Same immediate-commit rule as the auto-format grid.
        If DrtGrd.IsCurrentCellDirty Then DrtGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    'Print
    Private Sub DrtPrt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DrtPrt.Click
        SupExtDataGrid.SendToBrowser(DrtGrd)
    End Sub

    'Sort
    Private Sub DrtSrt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DrtSrt.Click
        ' Sorts by the raw-key column in the direction given by "A".
        SupExtDataGrid.Sort(DrtGrd, 0, "A")
    End Sub

    'Word
    Private Sub DrtWrd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DrtWrd.Click
        SupExtDataGrid.SendToWord(DrtGrd, False)
    End Sub

#End Region

#Region "OK and Cancel Buttons"

    'OK
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        'Write Property Values
        MapDefault.AliStaFmt = SetObj.AliStaFmtValue
        MapDefault.AliLeaFmt = SetObj.AliLeaFmtValue
        MapDefault.DisGlyTog = SetObj.DisGlyTogValue
        MapDefault.DisFldOff = SetObj.DisFldOffValue
        MapDefault.DisPlnLtp = SetObj.DisPlnLtpValue
        MapDefault.GenBrgSpc = SetObj.GenBrgSpcValue
        ' The data folder is copied back before the table writes below, so default.drt and
        ' default.aft go into the newly chosen folder rather than the old one.
        MapDefault.GenDatFol = SetObj.GenDatFolValue
        MapDefault.GenDynUpd = SetObj.GenDynUpdValue
        MapDefault.GenPntFol = SetObj.GenPntFolValue
        MapDefault.GenSymFol = SetObj.GenSymFolValue
        MapDefault.GenUseAzi = SetObj.GenUseAziValue
        MapDefault.GenWebFol = SetObj.GenWebFolValue
        MapDefault.GeoBorBlk = SetObj.GeoBorBlkValue
        MapDefault.GeoBorLay = SetObj.GeoBorLayValue
        MapDefault.GeoBorScl = SetObj.GeoBorSclValue
        MapDefault.GeoBorTag = SetObj.GeoBorTagValue
        MapDefault.GeoCstFil = SetObj.GeoCstFilValue
        MapDefault.HtmBakCol = SetObj.HtmBakColValue
        MapDefault.HtmBdrCol = SetObj.HtmBdrColValue
        MapDefault.HtmForCol = SetObj.HtmForColValue
        MapDefault.HtmFntNam = SetObj.HtmFntNamValue
        MapDefault.HtmFntSiz = SetObj.HtmFntSizValue
        MapDefault.LblAreTpl = SetObj.LblAreTplValue
        MapDefault.LblCrvTop = SetObj.LblCrvTopValue
        MapDefault.LblCrvBot = SetObj.LblCrvBotValue
        MapDefault.LblCrvSpc = SetObj.LblCrvSpcValue
        MapDefault.LblCrvMin = SetObj.LblCrvMinValue
        MapDefault.LblLinBlk = SetObj.LblLinBlkValue
        MapDefault.LblLinVis = SetObj.LblLinVisValue
        MapDefault.LblLinTop = SetObj.LblLinTopValue
        MapDefault.LblLinBot = SetObj.LblLinBotValue
        MapDefault.LblLinMin = SetObj.LblLinMinValue
        MapDefault.LblLeaCrd = SetObj.LblLeaCrdValue
        MapDefault.LblLeaCrv = SetObj.LblLeaCrvValue
        MapDefault.LblLeaLin = SetObj.LblLeaLinValue
        MapDefault.LblSlpTpl = SetObj.LblSlpTplValue
        MapDefault.LblSizUpd = SetObj.LblSizUpdValue
        MapDefault.LblTxtOri = SetObj.LblTxtOriValue
        MapDefault.ParIncExt = SetObj.ParIncExtValue
        MapDefault.PntAttNam = SetObj.PntAttNamValue
        MapDefault.PntAttDes = SetObj.PntAttDesValue
        MapDefault.PntAttElv = SetObj.PntAttElvValue
        MapDefault.PntDecTol = SetObj.PntDecTolValue
        MapDefault.PntPmtDes = SetObj.PntPmtDesValue
        MapDefault.PntPmtElv = SetObj.PntPmtElvValue
        MapDefault.PntSymNam = SetObj.PntSymNamValue
        MapDefault.PntSizUpd = SetObj.PntSizUpdValue
        MapDefault.PntTxtFmt = SetObj.PntTxtFmtValue
        MapDefault.SurColMaj = SetObj.SurColMajValue
        MapDefault.SurColMin = SetObj.SurColMinValue
        MapDefault.SurDrwCon = SetObj.SurDrwConValue
        MapDefault.SurDrwInt = SetObj.SurDrwIntValue
        MapDefault.SurDrwMax = SetObj.SurDrwMaxValue
        MapDefault.SurDrwBnd = SetObj.SurDrwBndValue
        MapDefault.SurDrwTin = SetObj.SurDrwTinValue
        MapDefault.SurSptFmt = SetObj.SurSptFmtValue

        'Write Regex Setting to Registry
        SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "DesReg", DesReg.Checked)
        ' These are persisted only here, so Cancel leaves the registry as it was at load.
        SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PntFmt", AutTog.Checked)

        'Write Full Descriptions
        If DrtGrd.RowCount > 1 OrElse Points.DesDic.Count > 0 Then
            ' The shared dictionary is cleared and refilled in place, so code holding
            ' Points.DesDic sees the new entries without reloading the file.
            Points.DesDic.Clear()
            For Row As Integer = 0 To DrtGrd.RowCount - 2
                Dim RawKey As String = Convert.ToString(DrtGrd(0, Row).Value).Trim
                Dim FulStr As String = Convert.ToString(DrtGrd(1, Row).Value).Trim
                If Not Points.DesDic.ContainsKey(RawKey) Then
                    Points.DesDic.Add(RawKey, FulStr)
                End If
            Next
            ' The path is formed by appending "\default.drt" to the folder string.
            Points.FullDescWrite(Points.DesDic, MapDefault.GenDatFol & "\default.drt")
        End If

        'Write Automatic Formatting
        If AutGrd.RowCount > 1 OrElse Points.AutDic.Count > 0 Then
            Points.AutDic.Clear()
            For Row As Integer = 0 To AutGrd.RowCount - 2
                Dim Match As String = Convert.ToString(AutGrd("AutFnd", Row).Value).Trim
                If Not Points.AutDic.ContainsKey(Match) Then
                    Dim AutFmt As New Points.PointFormat
                    AutFmt.VisSta = Convert.ToString(AutGrd("AutVis", Row).Value).Trim
                    AutFmt.InsLay = Convert.ToString(AutGrd("AutIns", Row).Value).Trim
                    AutFmt.InsCol = Convert.ToString(AutGrd("AutCol", Row).Value).Trim
                    AutFmt.PntLay = Convert.ToString(AutGrd("AutPnt", Row).Value).Trim
                    AutFmt.ElvLay = Convert.ToString(AutGrd("AutElv", Row).Value).Trim
                    AutFmt.DesLay = Convert.ToString(AutGrd("AutDes", Row).Value).Trim
                    AutFmt.SclFac = CDbl(AutGrd("AutScl", Row).Value.ToString.Trim)
                    AutFmt.RotAng = CDbl(AutGrd("AutRot", Row).Value.ToString.Trim)
                    Points.AutDic.Add(Match, AutFmt)
                End If
            Next
            ' Written to the same folder as default.drt, with the fixed name default.aft.
            Points.AutoFormatWrite(Points.AutDic, MapDefault.GenDatFol & "\default.aft")
        End If

        'Close
        Close()

    End Sub

    'Cancel
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        ' Neither MapDefault nor the Points dictionaries are touched, so all edits are dropped.
        ' FormClosing still saves the category expand states.
        Close()
    End Sub

#End Region

End Class
