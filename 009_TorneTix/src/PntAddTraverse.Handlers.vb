' Event handlers for a traverse entry form: a grid of survey shots (WrkGrd), per-user options kept
' in the registry, file open and save, clipboard and export actions, and a closure check driven by
' a second grid (CloGrd). Options are read in Load and written back in FormClosing under matching
' keys, and MenuReact turns the column checkboxes into grid column visibility. Coordinates come
' from CoordCalc, either for the whole grid on demand or row by row as rows are validated. The
' closure check reads point locations from TrvPts through LocationOf. CurFil and the form caption
' track the file last opened or saved as DRD.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Partial Public Class PntAddTraverse
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The grid is disabled before CoordCalc runs because WrkGrd_RowValidating returns early while
    ''' the grid is disabled, so no per-row recalculation can fire during the full pass that starts
    ''' at row 0.
    ''' </summary>
    Private Sub CalCrd_Click(sender As Object, e As EventArgs) Handles CalCrd.Click
        WrkGrd.Enabled = False
        CoordCalc(0)
        ' After a fresh calculation the balanced columns are blanked and hidden, so values from an
        ' earlier balance are not shown next to new coordinates.
        For Z As Integer = 0 To WrkGrd.Rows.Count - 1
            WrkGrd.Item("BalNor", Z).Value = ""
            WrkGrd.Item("BalEas", Z).Value = ""
            WrkGrd.Item("BalElv", Z).Value = ""
        Next
        WrkGrd.Columns("BalNor").Visible = False
        WrkGrd.Columns("BalEas").Visible = False
        WrkGrd.Columns("BalElv").Visible = False
        WrkGrd.Enabled = True
        WrkGrd.Focus()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Each setting is saved under the same key that MainForm_Load reads. ShoCom is stored as
    ''' "ImpCom", so both sides must change together if that key is renamed. The linetype combos
    ''' PltTl2 and PltSl2 are not saved; Load resets them to "Continuous".
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "ColBsp", ColBsp.Checked)
        RegPutValue("MapWorks", ObjKey, "ColVer", ColVer.Checked)
        RegPutValue("MapWorks", ObjKey, "ColIns", ColIns.Checked)
        RegPutValue("MapWorks", ObjKey, "ColRod", ColRod.Checked)
        RegPutValue("MapWorks", ObjKey, "ColNor", ColNor.Checked)
        RegPutValue("MapWorks", ObjKey, "ColEas", ColEas.Checked)
        RegPutValue("MapWorks", ObjKey, "ColElv", ColElv.Checked)
        RegPutValue("MapWorks", ObjKey, "ColDes", ColDes.Checked)
        RegPutValue("MapWorks", ObjKey, "PrcEnt", PrcEnt.Checked)
        RegPutValue("MapWorks", ObjKey, "AutRow", AutRow.Checked)
        RegPutValue("MapWorks", ObjKey, "ImpCom", ShoCom.Checked)
        RegPutValue("MapWorks", ObjKey, "PltTrp", PltTrp.Checked)
        RegPutValue("MapWorks", ObjKey, "PltTp1", PltTp1.Text)
        RegPutValue("MapWorks", ObjKey, "PltTrl", PltTrl.Checked)
        RegPutValue("MapWorks", ObjKey, "PltTl1", PltTl1.Text)
        RegPutValue("MapWorks", ObjKey, "PltSsp", PltSsp.Checked)
        RegPutValue("MapWorks", ObjKey, "PltSp1", PltSp1.Text)
        RegPutValue("MapWorks", ObjKey, "PltSsl", PltSsl.Checked)
        RegPutValue("MapWorks", ObjKey, "PltSl1", PltSl1.Text)
        RegPutValue("MapWorks", ObjKey, "DisScl", DisScl.Text)
        Exit Sub
    End Sub
    ''' <summary>
    ''' This only sees keys typed inside the grid or other controls because Load sets KeyPreview to
    ''' True.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt()) = True Then
            SetDark(Me)
        End If
        If Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If
        Me.Text = FrmCap
        ' The last argument is the default used when the key is absent. A first run therefore
        ' shows every optional column, leaves calculate-on-entry, auto-row and comment rows off,
        ' and puts every plot layer on "Traverse" at a scale of 1.00.
        ColBsp.Checked = RegGetValue("MapWorks", ObjKey, "ColBsp", True)
        ColVer.Checked = RegGetValue("MapWorks", ObjKey, "ColVer", True)
        ColIns.Checked = RegGetValue("MapWorks", ObjKey, "ColIns", True)
        ColRod.Checked = RegGetValue("MapWorks", ObjKey, "ColRod", True)
        ColNor.Checked = RegGetValue("MapWorks", ObjKey, "ColNor", True)
        ColEas.Checked = RegGetValue("MapWorks", ObjKey, "ColEas", True)
        ColElv.Checked = RegGetValue("MapWorks", ObjKey, "ColElv", True)
        ColDes.Checked = RegGetValue("MapWorks", ObjKey, "ColDes", True)
        PrcEnt.Checked = RegGetValue("MapWorks", ObjKey, "PrcEnt", False)
        AutRow.Checked = RegGetValue("MapWorks", ObjKey, "AutRow", False)
        ShoCom.Checked = RegGetValue("MapWorks", ObjKey, "ImpCom", False)
        PltTrp.Checked = RegGetValue("MapWorks", ObjKey, "PltTrp", True)
        PltTp1.Text = RegGetValue("MapWorks", ObjKey, "PltTp1", "Traverse")
        PltTrl.Checked = RegGetValue("MapWorks", ObjKey, "PltTrl", True)
        PltTl1.Text = RegGetValue("MapWorks", ObjKey, "PltTl1", "Traverse")
        PltSsp.Checked = RegGetValue("MapWorks", ObjKey, "PltSsp", True)
        PltSp1.Text = RegGetValue("MapWorks", ObjKey, "PltSp1", "Traverse")
        PltSsl.Checked = RegGetValue("MapWorks", ObjKey, "PltSsl", False)
        PltSl1.Text = RegGetValue("MapWorks", ObjKey, "PltSl1", "Traverse")
        DisScl.Text = RegGetValue("MapWorks", ObjKey, "DisScl", "1.00")
        ' The layer and linetype names are read inside one transaction, which is committed once
        ' the combo boxes are filled.
        Using myTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim LayLst As String()
            Dim LinLst As String()
            LayLst = LayerList(ActDbs, False).ToArray
            LinLst = LtypeList(ActDbs, False).ToArray
            PltTp1.Items.AddRange(LayLst)
            PltTl1.Items.AddRange(LayLst)
            PltTl2.Items.AddRange(LinLst)
            PltTl2.Text = "Continuous"
            PltSp1.Items.AddRange(LayLst)
            PltSl1.Items.AddRange(LayLst)
            PltSl2.Items.AddRange(LinLst)
            PltSl2.Text = "Continuous"
            myTrans.Commit()
        End Using
        ' Sorting is turned off because row order is the shot order: CoordCalc and RowValidating
        ' address rows by index, and the DRD file is written in grid order.
        For I As Integer = 0 To WrkGrd.Columns.Count - 1
            WrkGrd.Columns(I).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' MenuReact has no Handles clause, so the column visibility restored from the registry is
        ' applied here by a direct call.
        Call MenuReact(Nothing, Nothing)
        Me.KeyPreview = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Each column's visibility follows its checkbox; it is re-run after the grid is cleared in
    ''' TbrNew_Click.
    ''' </summary>
    Private Sub MenuReact(sender As Object, e As EventArgs)
        WrkGrd.Columns("BakPnt").Visible = ColBsp.Checked
        WrkGrd.Columns("VerAng").Visible = ColVer.Checked
        WrkGrd.Columns("InsHgt").Visible = ColIns.Checked
        WrkGrd.Columns("RodHgt").Visible = ColRod.Checked
        WrkGrd.Columns("RawNor").Visible = ColNor.Checked
        WrkGrd.Columns("RawEas").Visible = ColEas.Checked
        WrkGrd.Columns("RawElv").Visible = ColElv.Checked
        WrkGrd.Columns("PntDes").Visible = ColDes.Checked
        Exit Sub
    End Sub
    ''' <summary>
    ''' The row buttons pass WrkGrd to shared grid helpers, and the Clo buttons further down do the
    ''' same with CloGrd.
    ''' </summary>
    Private Sub RowAdd_Click(sender As Object, e As EventArgs) Handles RowAdd.Click
        SupExtDataGrid.RowAdd(WrkGrd)
        Exit Sub
    End Sub
    Private Sub RowDel_Click(sender As Object, e As EventArgs) Handles RowDel.Click
        RowDelete(WrkGrd)
        Exit Sub
    End Sub
    Private Sub RowIns_Click(sender As Object, e As EventArgs) Handles RowIns.Click
        RowInsert(WrkGrd)
        Exit Sub
    End Sub
    Private Sub RowMup_Click(sender As Object, e As EventArgs) Handles RowMup.Click
        MoveRowsUp(WrkGrd)
        Exit Sub
    End Sub
    Private Sub RowMdn_Click(sender As Object, e As EventArgs) Handles RowMdn.Click
        MoveRowsDown(WrkGrd)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Rows whose ShtCod is "--" are shown or hidden to match the checkbox; other rows are left
    ''' unchanged. The loop stops one short of the last row, the same bound the save code uses.
    ''' </summary>
    Private Sub ShoCom_Click(sender As Object, e As EventArgs) Handles ShoCom.Click
        WrkGrd.SuspendLayout()
        ProgressInit(ActEdt(), "Evaluating:", WrkGrd.Rows.Count - 2)
        For X As Integer = 0 To WrkGrd.Rows.Count - 2
            If WrkGrd.Item("ShtCod", X).Value = "--" Then
                WrkGrd.Rows(X).Visible = ShoCom.Checked
            End If
            ProgressBump(ActEdt())
        Next X
        ProgressStop(ActEdt())
        WrkGrd.ResumeLayout()
        Exit Sub
    End Sub
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click
        Dim FilOpn As New OpenFileDialog
        FilOpn.Filter = "All Supported Formats|*.drd;*.lup;*.prj;*.fbk;*.gsi;*.gts7;*.rw5;*.sdr|AASHTO SDMS Project (*.prj)|*.prj|Autodesk Fieldbook (*.fbk)|*.fbk|AlreMex Raw Data (*.drd)|*.drd|Leica GSI Raw File (*.gsi)|*.gsi|MinePro Loop File (*.lup)|*.lup|Sokkia SDR File (*.sdr)|*.sdr|Topcon FC-6/GTS-7 File (*.gts7)|*.gts7|Tripod Data Systems (*.rw5)|*.rw5"
        FilOpn.Title = "Select Data Source"
        If FilOpn.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' DoEvents lets the form repaint after the dialog closes and before FileLoad starts.
            DoEvents()
            FileLoad(FilOpn.FileName)
            ' CurFil and the caption are set only after FileLoad returns, and only when the dialog
            ' was confirmed.
            CurFil = FilOpn.FileName
            Me.Text = FrmCap & " - [" & CurFil & "]"
        End If
        WrkGrd.Focus()
        WrkGrd.CurrentCell = Nothing
        Exit Sub
    End Sub
    ''' <summary>
    ''' The grid is disabled while rows are cleared so RowValidating does no calculation on the rows
    ''' being removed.
    ''' </summary>
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        WrkGrd.Enabled = False
        WrkGrd.Rows.Clear()
        Call MenuReact(Nothing, Nothing)
        Me.Text = FrmCap
        WrkGrd.Enabled = True
        WrkGrd.Focus()
        CurFil = ""
        Exit Sub
    End Sub
    ''' <summary>
    ''' The extension chosen decides the format. DRD holds the full grid, and every other extension
    ''' holds points only.
    ''' </summary>
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        Dim iFil As String
        Dim iExt As String
        Dim X As Integer
        If WrkGrd.Rows.Count > 0 Then
            Dim SavFil As New SaveFileDialog
            SavFil.Filter = "AlreMex Raw Data (*.drd)|*.drd" &
                            "|Autodesk Uploadable File (COORDS ONLY)|*.auf" &
                            "|Carlson Survey/SurvCADD CRD (COORDS ONLY)|*.crd" &
                            "|Tripod Data Systems CR5 (COORDS ONLY)|*.cr5"
            SavFil.Title = "Create Data File"
            SavFil.FilterIndex = 0
            ' With no overwrite prompt, an existing DRD file is replaced without asking, since the
            ' StreamWriter is opened with append set to False.
            SavFil.OverwritePrompt = False
            If SavFil.ShowDialog = Windows.Forms.DialogResult.OK Then
                iFil = SavFil.FileName
                ' The extension is made upper case and its dot removed, so "job.Drd" gives "DRD".
                iExt = IO.Path.GetExtension(iFil).ToUpper.Replace(".", "")
                If iExt = "DRD" Then
                    Using sWrite As System.IO.StreamWriter = New System.IO.StreamWriter(iFil, False, System.Text.Encoding.Default)
                        sWrite.WriteLine("AlreMex RawData 1.0")
                        sWrite.WriteLine(Format(WrkGrd.Rows.Count - 1, ""))
                        ' Each data row becomes one line holding every column's trimmed value,
                        ' hidden columns included, joined by "¦" in column index order. Values
                        ' "12", "A" and "3.5" give "12¦A¦3.5". Reordering or adding grid columns
                        ' therefore changes the file layout.
                        For Y As Integer = 0 To WrkGrd.Rows.Count - 2
                            Dim sVar = ""
                            For Z As Integer = 0 To WrkGrd.Columns.Count - 1
                                sVar = sVar & IIf(Z = 0, "", "¦")
                                sVar = sVar & Trim(WrkGrd.Item(Z, Y).Value)
                            Next
                            sWrite.WriteLine(sVar)
                        Next Y
                        sWrite.Close()
                    End Using
                    ' Only a DRD save becomes the current file; the points-only branch leaves
                    ' CurFil and the caption unchanged.
                    CurFil = iFil
                    Me.Text = FrmCap & " - [" & CurFil & "]"
                Else
                    ' Each row becomes a SurveyPoint with its stored point number, raw northing,
                    ' easting and elevation. PntDes fills both the raw and full description.
                    Dim myPts As New List(Of SurveyPoint)
                    For X = 0 To WrkGrd.Rows.Count - 2
                        Dim nPnt As New SurveyPoint
                        nPnt.Point = WrkGrd.Item("StoPnt", X).Value
                        nPnt.Northing = WrkGrd.Item("RawNor", X).Value
                        nPnt.Easting = WrkGrd.Item("RawEas", X).Value
                        nPnt.Elevation = WrkGrd.Item("RawElv", X).Value
                        nPnt.RawDescription = WrkGrd.Item("PntDes", X).Value
                        nPnt.FullDescription = WrkGrd.Item("PntDes", X).Value
                        myPts.Add(nPnt)
                    Next
                    ' PntFileWrite gets the chosen path and the points; a False return is the only
                    ' failure it reports here.
                    If PntFileWrite(iFil, myPts) = False Then
                        MsgBox("Error Writing File", MsgBoxStyle.Exclamation, FrmCap)
                    End If
                End If
            End If
        End If
        WrkGrd.Focus()
        Exit Sub
    End Sub
    ''' <summary>
    ''' The clipboard, export, print and table buttons each hand WrkGrd to a shared helper.
    ''' </summary>
    Private Sub TbrCut_Click(sender As Object, e As EventArgs) Handles TbrCut.Click
        Cut(WrkGrd)
        Exit Sub
    End Sub
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        Copy(WrkGrd)
        Exit Sub
    End Sub
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SendToExcel(WrkGrd, False)
        Exit Sub
    End Sub
    Private Sub TbrHlp_Click(sender As Object, e As EventArgs) Handles TbrHlp.Click
        ShowHelp(ActEdt, ObjKey)
        Exit Sub
    End Sub
    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        SendToBrowser(WrkGrd)
        Exit Sub
    End Sub
    Private Sub TbrPst_Click(sender As Object, e As EventArgs) Handles TbrPst.Click
        Paste(WrkGrd)
        Exit Sub
    End Sub
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        SendToTable(WrkGrd)
        Exit Sub
    End Sub
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SendToWord(WrkGrd, False)
        Exit Sub
    End Sub
    ''' <summary>
    ''' An edit is committed as soon as the cell turns dirty, so a value such as a checkbox tick is
    ''' stored at once, before the cell loses focus.
    ''' </summary>
    Private Sub WrkGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles WrkGrd.CurrentCellDirtyStateChanged
        If WrkGrd.IsCurrentCellDirty = True Then
            WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' New rows start with RecTog ticked.
    ''' </summary>
    Private Sub WrkGrd_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles WrkGrd.DefaultValuesNeeded
        e.Row.Cells("RecTog").Value = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Recalculation on row exit happens only when PrcEnt is checked and the grid is enabled. The
    ''' grid is disabled during full calculation and during clearing. The index passed is one past
    ''' the row being left.
    ''' </summary>
    Private Sub WrkGrd_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles WrkGrd.RowValidating
        If PrcEnt.Checked = False Then Exit Sub
        If WrkGrd.Enabled = False Then Exit Sub
        CoordCalc(e.RowIndex + 1)
        Exit Sub
    End Sub
    Private Sub CloAdd_Click(sender As Object, e As EventArgs) Handles CloAdd.Click
        SupExtDataGrid.RowAdd(CloGrd)
        Exit Sub
    End Sub
    ''' <summary>
    ''' The closure report needs the begin, end and compare numbers; each missing one gets its own
    ''' message, checked in that order.
    ''' </summary>
    Private Sub CloCal_Click(sender As Object, e As EventArgs) Handles CloCal.Click
        Dim myLen As Double
        Dim myNor As Double
        Dim myEas As Double
        Dim preLoc As Point3d
        Dim curLoc As Point3d
        If BegNum.Text.Length > 0 Then
            If EndNum.Text.Length > 0 Then
                If CmpNum.Text.Length > 0 Then
                    ' The traverse length is the sum of Distance between each pair of consecutive
                    ' CloGrd points, using column 0 as the point number. The first row only sets
                    ' preLoc.
                    For X As Integer = 0 To CloGrd.RowCount - 2
                        curLoc = LocationOf(TrvPts, CloGrd.Item(0, X).Value)
                        If X > 0 Then
                            myLen = myLen + Distance(preLoc, curLoc, False)
                            myNor = myNor + Math.Abs(curLoc.Y - preLoc.Y)
                            myEas = myEas + Math.Abs(curLoc.X - preLoc.X)
                        End If
                        preLoc = curLoc
                    Next
                    Dim baseLoc As Point3d
                    baseLoc = LocationOf(TrvPts, BegNum.Text)
                    Dim closLoc As Point3d
                    closLoc = LocationOf(TrvPts, EndNum.Text)
                    Dim compLoc As Point3d
                    compLoc = LocationOf(TrvPts, CmpNum.Text)
                    ' Each delta is the closing point minus the compare point, so a positive CloNor
                    ' means the traverse ends north of the compare point.
                    CloNor.Text = Format(closLoc.Y - compLoc.Y, FormatStr(6, False))
                    CloEas.Text = Format(closLoc.X - compLoc.X, FormatStr(6, False))
                    CloElv.Text = Format(closLoc.Z - compLoc.Z, FormatStr(6, False))
                    ' The reported azimuth runs from the closing point to the compare point.
                    CloAzi.Text = FmtDmsAng(Azimuth(closLoc, compLoc), 0)
                    CloErr.Text = Format(Distance(closLoc, compLoc, False), FormatStr(6, False))
                    CloDis.Text = Format(myLen, FormatStr(3, False))
                    ' The precision ratio is traverse length divided by linear misclosure. A 1500
                    ' length with a 0.05 error gives 30000, shown as "1/30,000". Ratios above one
                    ' million are capped in the text, and a zero error shows "1/Infinity" with no
                    ' division.
                    Dim myErr As Double = Distance(closLoc, compLoc, False)
                    If myErr > 0.0 Then
                        Dim myRat As Double = myLen / myErr
                        If myRat > 1000000.0 Then
                            CloRat.Text = "1/1,000,000+"
                        Else
                            CloRat.Text = "1/" & Format(myRat, "#,###,###")
                        End If
                    Else
                        CloRat.Text = "1/Infinity"
                    End If
                    ' The angular closure is computed only when both foresight numbers pass
                    ' IsValid. It is the azimuth from the compare point to its foresight minus the
                    ' azimuth from the end point to its foresight.
                    If IsValid(EndFor.Text) = True And IsValid(CmpFor.Text) = True Then
                        Dim resLoc1 As Point3d = LocationOf(TrvPts, EndNum.Text)
                        Dim resLoc2 As Point3d = LocationOf(TrvPts, EndFor.Text)
                        Dim baseTo As Double = Azimuth(resLoc1, resLoc2)
                        Dim resLoc3 As Point3d = LocationOf(TrvPts, CmpNum.Text)
                        Dim resLoc4 As Point3d = LocationOf(TrvPts, CmpFor.Text)
                        Dim compTo As Double = Azimuth(resLoc3, resLoc4) - baseTo
                        CloAng.Text = FmtDmsAng(compTo, 0)
                    End If
                Else
                    MsgBox("Compare Number not Specified", MsgBoxStyle.Exclamation, FrmCap)
                End If
            Else
                MsgBox("Ending Number not Specified", MsgBoxStyle.Exclamation, FrmCap)
            End If
        Else
            MsgBox("Begin Number not Specified", MsgBoxStyle.Exclamation, FrmCap)
        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' Clearing removes the closure rows and resets the result fields through ClosureClear.
    ''' </summary>
    Private Sub CloClr_Click(sender As Object, e As EventArgs) Handles CloClr.Click
        CloGrd.Rows.Clear()
        ClosureClear()
        Exit Sub
    End Sub
    Private Sub CloDel_Click(sender As Object, e As EventArgs) Handles CloDel.Click
        RowDelete(CloGrd)
        Exit Sub
    End Sub
    Private Sub CloIns_Click(sender As Object, e As EventArgs) Handles CloIns.Click
        RowInsert(CloGrd)
        Exit Sub
    End Sub
End Class
