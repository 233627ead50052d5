' Builds a stakeout report from an occupied point and a backsight point. For every point in the
' chosen group that lies within a maximum distance of the occupied point, it computes angle right,
' azimuth, bearing, distances, coordinates, descriptions and, optionally, alignment station and
' offset. These go into a DataTable whose columns, and their order, come from the checked rows of
' the field grid. The title, header and table are kept in fields so the HTML format controls can
' re-render the report without recomputing it. Grid layout, splitter width, distance and tolerance
' are saved to the registry on close and restored on load, with IsInit holding back report
' generation until loading ends.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Class PntInqStakeout

    ''' <summary>
    ''' Stays True until the end of MainForm_Load, so handlers that check it do not generate reports
    ''' while load fills controls.
    ''' </summary>
    Private IsInit As Boolean = True
    Private RepTit As String = ""
    ''' <summary>
    ''' The header, table and footer of the last report are kept so the format handlers can pass
    ''' them to ReportGenerate again.
    ''' </summary>
    Private RepHdr As Dictionary(Of String, String)
    Private RepTbl As DataTable
    Private RepFtr As Dictionary(Of String, String)
    ''' <summary>
    ''' Used as the registry subkey under "MapWorks" and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PntInqStk"

#Region " Command Links "

    Private Sub BakPik_Click(sender As System.Object, e As System.EventArgs) Handles BakPik.Click

        ' The form is hidden so the user can pick in the drawing, and shown again after the pick
        ' whether or not it succeeded.
        FormHide(ActEdt(), Me, False)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim PikPnt As PickPoint = SelectPoint("DS> Point:", New Point3d)

            ' A cancelled or failed pick gives an invalid object id, so the previous backsight
            ' name is kept.
            If PikPnt.PntOid.IsValid Then

                BakNam.Text = PikPnt.PntNam

            End If

            Trans.Commit()

        End Using

        FormShow(ActEdt(), Me, False)

    End Sub

    Private Sub FldBot_Click(sender As Object, e As EventArgs) Handles FldBot.Click

        ' Report columns follow grid row order, so each reorder button regenerates the report
        ' straight away.
        MoveRowsToBottom(FldGrd)

        GenRep_Click(Nothing, Nothing)

    End Sub

    Private Sub FldDnn_Click(sender As Object, e As EventArgs) Handles FldDnn.Click

        MoveRowsDown(FldGrd)

        GenRep_Click(Nothing, Nothing)

    End Sub

    Private Sub FldTop_Click(sender As Object, e As EventArgs) Handles FldTop.Click

        MoveRowsToTop(FldGrd)

        GenRep_Click(Nothing, Nothing)

    End Sub

    Private Sub FldUpp_Click(sender As Object, e As EventArgs) Handles FldUpp.Click

        MoveRowsUp(FldGrd)

        GenRep_Click(Nothing, Nothing)

    End Sub

    Private Sub FldGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles FldGrd.CurrentCellDirtyStateChanged

        ' For a checkbox cell this event fires before the value is committed, so committing here
        ' makes Value hold the new check state and lets the report update on the click rather than
        ' when the cell is left.
        If FldGrd.IsCurrentCellDirty Then

            FldGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

            GenRep_Click(Nothing, Nothing)

        End If

    End Sub

    Private Sub GenRep_Click(sender As System.Object, e As System.EventArgs) Handles GenRep.Click

        ' Or lets the method continue when only one name is filled in, and the IsValid test on
        ' both looked-up points then shows the error box.
        If IsValid(OccNam.Text) Or IsValid(BakNam.Text) Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim OccRad As SurveyPoint = GetPoint(OccNam.Text)
                Dim BakRad As SurveyPoint = GetPoint(BakNam.Text)

                If OccRad.IsValid AndAlso BakRad.IsValid Then

                    Dim PntLst As List(Of SurveyPoint) = GetGroup(GrpLst.Text)

                    If PntLst.Count > 0 Then

                        Dim AliInf As AlignInfo = Nothing

                        Dim OccBak As Double = Azimuth(OccRad.Location, BakRad.Location)

                        ' Rows are produced by walking this sorted name-to-index map, so the
                        ' report is ordered by point name as text, e.g. "10" comes before "9".
                        Dim TxtLst As SortedDictionary(Of String, Integer) = NameIndex(PntLst)

                        RepHdr = New Dictionary(Of String, String)
                        RepHdr.Add("Drawing:", DwgFull(ActEdt()))
                        RepHdr.Add("Date/Time:", Format(Now, "Long Date") & "  " & Format(Now, "Long Time"))
                        RepHdr.Add("Group:", GrpLst.Text)
                        RepHdr.Add("Occupy:", String.Format("P:{0} N:{1} E:{2}", OccNam.Text, OccRad.Northing.ToString("0.0000"), OccRad.Easting.ToString("0.0000")))
                        RepHdr.Add("Backsight:", String.Format("P:{0} N:{1} E:{2}", BakNam.Text, BakRad.Northing.ToString("0.0000"), BakRad.Easting.ToString("0.0000")))

                        ' AliInf is set only when an alignment is selected, and the same
                        ' SelectedIndex test below guards the use of AliInf.HorOid.
                        If AliLst.SelectedIndex > -1 Then

                            RepHdr.Add("Alignment:", AliLst.Text.Replace("<none> | ", ""))
                            AliInf = GetInfo(AliLst.Text)

                        End If

                        RepTbl = New DataTable

                        ' Fields listed here get String columns and all others get Double, so a
                        ' value assigned to a cell must convert to that type.
                        Dim TxtFld As New List(Of String)

                        TxtFld.Add("AliSta:")
                        TxtFld.Add("AliNam:")
                        TxtFld.Add("AngRgt:")
                        TxtFld.Add("AngAzi:")
                        TxtFld.Add("AngBrg:")
                        TxtFld.Add("PntNum:")
                        TxtFld.Add("PntDes:")
                        TxtFld.Add("PntRaw:")
                        TxtFld.Add("PntLat:")
                        TxtFld.Add("PntLon:")

                        For FldIdx = 0 To FldGrd.RowCount - 1

                            ' Column 0 holds the field key, column 1 the check state and column 2
                            ' the header text used as the DataTable column name; two checked rows
                            ' with the same header make Columns.Add throw.
                            If FldGrd.Item(1, FldIdx).Value = True Then

                                If TxtFld.Contains(FldGrd.Item(0, FldIdx).Value) Then

                                    RepTbl.Columns.Add(FldGrd.Item(2, FldIdx).Value, GetType(String))

                                Else

                                    RepTbl.Columns.Add(FldGrd.Item(2, FldIdx).Value, GetType(Double))

                                End If

                            End If

                        Next

                        For Each Ent As KeyValuePair(Of String, Integer) In TxtLst

                            Dim StkRad As SurveyPoint = PntLst.Item(Ent.Value)

                            ' The occupy and backsight points themselves are skipped, as is any
                            ' point whose distance from the occupied point exceeds MaxDis, e.g.
                            ' with MaxDis 1000 a point 1200 away is left out.
                            If Not StkRad.Point = OccNam.Text AndAlso Not StkRad.Point = BakNam.Text AndAlso Distance(OccRad.Location, StkRad.Location, False) <= MaxDis.Value Then

                                Dim AliStk As Boolean = False

                                Dim AliSta As Double
                                Dim AliOfs As Double

                                If AliLst.SelectedIndex > -1 Then

                                    ' When the point cannot be projected onto the alignment, or
                                    ' |offset| exceeds AliTol, AliStk stays False and the station,
                                    ' offset and name cells are left empty; with tolerance 250 an
                                    ' offset of -180 qualifies and 300 does not.
                                    If StationOffset(AliInf.HorOid, StkRad.Northing, StkRad.Easting, AliSta, AliOfs) Then

                                        If Math.Abs(AliOfs) <= AliTol.Value Then AliStk = True

                                    End If

                                End If

                                ' Rows.Add with no values appends an empty row, so any cell not
                                ' assigned below stays DBNull.
                                Dim NewRow As DataRow = RepTbl.Rows.Add

                                For FldIdx = 0 To FldGrd.RowCount - 1

                                    If FldGrd.Item(1, FldIdx).Value = True Then

                                        Select Case FldGrd.Item(0, FldIdx).Value

                                            Case "AliSta:"

                                                If AliStk Then

                                                    ' The station is stored as formatted text, so AliSta
                                                    ' is in TxtFld.
                                                    NewRow.Item(FldGrd.Item(2, FldIdx).Value) = AliSta.ToString(MapDefault.AliStaFmt)

                                                End If

                                            Case "AliOfs:"

                                                If AliStk Then

                                                    NewRow.Item(FldGrd.Item(2, FldIdx).Value) = AliOfs

                                                End If

                                            Case "AliNam:"

                                                If AliStk Then

                                                    NewRow.Item(FldGrd.Item(2, FldIdx).Value) = AliLst.Text.Replace("<none> | ", "")

                                                End If

                                            Case "AngRgt:"

                                                ' The angle at the occupied point from the backsight
                                                ' to the stake point is formatted as DMS text, which
                                                ' is why AngRgt is in TxtFld.
                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = FmtDmsAng(Angle3P(OccRad.Location, BakRad.Location, StkRad.Location, True), 0)

                                            Case "AngAzi:"

                                                ' Azimuth is stored as a raw Double, while AngBrg
                                                ' below stores the same azimuth formatted as bearing
                                                ' text.
                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = Azimuth(OccRad.Location, StkRad.Location)

                                            Case "AngBrg:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = FmtBearing(Azimuth(OccRad.Location, StkRad.Location), 0, 0)

                                            Case "HorDis:"

                                                ' The False flag gives the same distance the MaxDis
                                                ' filter uses, and SlpDis passes True instead.
                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = Distance(OccRad.Location, StkRad.Location, False)

                                            Case "SlpDis:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = Distance(OccRad.Location, StkRad.Location, True)

                                            Case "PntNum:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.Point

                                            Case "PntNor:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.Northing

                                            Case "PntEas:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.Easting

                                            Case "PntElv:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.Elevation

                                            Case "PntRaw:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.RawDescription

                                            Case "PntDes:"

                                                NewRow.Item(FldGrd.Item(2, FldIdx).Value) = StkRad.FullDescription

                                            Case "PntLat:"

                                            Case "PntLon:"

                                        End Select

                                    End If

                                Next

                            End If

                        Next

                        RepTit = "Point Stakeout"

                        ' ReportGenerate renders into the WebWin browser control, which the
                        ' toolbar export buttons then read.
                        ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

                    Else

                        ' An empty group clears the browser so a stale report is not left showing.
                        WebWin.Navigate("about:blank")

                        MsgBox("Group Contain No Points", MsgBoxStyle.Exclamation, Me.Text)

                    End If

                Else

                    MsgBox("Error Obtaining Occupy/Backsight Points", MsgBoxStyle.Exclamation, Me.Text)

                End If

            End Using

        End If

    End Sub

    Private Sub GrpLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles GrpLst.SelectedIndexChanged

        If Not IsInit Then

            ' AndAlso, unlike the Or in GenRep_Click, means a group change before both points are
            ' picked does nothing instead of showing the error box.
            If IsValid(OccNam.Text) AndAlso IsValid(BakNam.Text) Then

                GenRep_Click(Nothing, Nothing)

            End If

        End If

    End Sub

    Private Sub GrpTmp_Click(sender As System.Object, e As System.EventArgs) Handles GrpTmp.Click

        FormHide(ActEdt(), Me, False)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Only when a temporary group was made is its name added to the list if absent and
            ' selected, which can raise SelectedIndexChanged and regenerate the report.
            If GroupMakeTemp() Then

                CheckAdd(GrpLst, "TempPointGroup")

                GrpLst.Text = "TempPointGroup"

            End If

            Trans.Commit()

        End Using

        FormShow(ActEdt(), Me, False)

    End Sub

#End Region

#Region " Form Events "

    Private Sub MainForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' KeyPreview is turned on in MainForm_Load, so Escape reaches the form even when a child
        ' control has focus.
        If e.KeyCode = Keys.Escape Then

            Me.Close()

        End If

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        RegPutValue("MapWorks", ObjKey, "VerSpl", VerSpl.Panel1.Width)
        RegPutValue("MapWorks", ObjKey, "MaxDis", MaxDis.Value)
        RegPutValue("MapWorks", ObjKey, "TolVal", AliTol.Value)

        RegPutValue("MapWorks", ObjKey, "FldCnt", FldGrd.RowCount)

        ' Each grid row is saved in grid order as "Key¦Flag¦Header" with the colon removed;
        ' CInt(True) is -1 in VB, so Math.Abs yields 1, e.g. a checked "PntNum:" row headed
        ' "Point" is saved as "PntNum¦1¦Point" under Fld000.
        For FldIdx As Integer = 0 To FldGrd.RowCount - 1

            Dim RegKey As String = "Fld" & Format(FldIdx, "000")

            Dim RegSet As String = FldGrd.Item(0, FldIdx).Value.ToString.Replace(":", "") & "¦" & Math.Abs(CInt(FldGrd.Item(1, FldIdx).Value)) & "¦" & FldGrd.Item(2, FldIdx).Value

            RegPutValue("MapWorks", ObjKey, RegKey, RegSet)

        Next

        ' The temporary group is removed from the drawing in its own transaction when the form
        ' closes.
        If GrpLst.Items.Contains("TempPointGroup") Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                GroupDelete("TempPointGroup")

                Trans.Commit()

            End Using

        End If

    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt()) Then SetDark(Me)

        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        For Each FntFam As System.Drawing.FontFamily In System.Drawing.FontFamily.Families

            Me.HtmFnt.Items.Add(FntFam.Name)

        Next

        ' Each RegGetValue call falls back to its last argument when nothing is saved, e.g. 1000
        ' for MaxDis and 250 for the tolerance.
        Me.VerSpl.SplitterDistance = RegGetValue("MapWorks", ObjKey, "VerSpl", Me.VerSpl.Panel1.Width)

        Me.MaxDis.Value = RegGetValue("MapWorks", ObjKey, "MaxDis", 1000.0)
        Me.AliTol.Value = RegGetValue("MapWorks", ObjKey, "TolVal", 250.0)

        ' On first use FldCnt is 0, so only the default field list below fills the grid.
        Dim RegCnt As Integer = RegGetValue("MapWorks", ObjKey, "FldCnt", 0)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim FldVal As New Dictionary(Of String, String)

            ' Saved entries are split on "¦" and must have three parts; a repeated key makes
            ' Dictionary.Add throw.
            For FldIdx As Integer = 0 To RegCnt - 1

                Dim EntStr As String = RegGetValue("MapWorks", ObjKey, "Fld" & Format(FldIdx, "000"), "")

                Dim EntLst As New List(Of String)(EntStr.Split("¦"))

                FldVal.Add(EntLst(0), EntLst(1) & "¦" & EntLst(2))

            Next

            Dim AliNam As List(Of String) = Alignments.GetList()

            ' With no alignments the alignment controls are disabled, and AliLst.SelectedIndex
            ' stays -1, so GenRep_Click skips all alignment work.
            If AliNam.Count > 0 Then

                Me.AliLst.Items.AddRange(AliNam.ToArray)

            Else

                Me.AliPri.Enabled = False
                Me.AliLst.Enabled = False
                Me.AliSec.Enabled = False

                Me.AliTol.Enabled = False

            End If

            ' Each default entry is key, default check flag (1 or 0) and default header text, in
            ' the same format the registry uses.
            Dim InqLst As New List(Of String)

            InqLst.Add("PntNum¦1¦Point")
            InqLst.Add("AngRgt¦1¦AngleRight")
            InqLst.Add("AngAzi¦0¦Azimuth")
            InqLst.Add("AngBrg¦0¦Bearing")
            InqLst.Add("HorDis¦1¦HorzDist")
            InqLst.Add("SlpDis¦0¦SlopeDist")

            InqLst.Add("PntNor¦1¦Northing")
            InqLst.Add("PntEas¦1¦Easting")
            InqLst.Add("PntElv¦1¦Elevation")

            InqLst.Add("PntDes¦1¦Description")
            InqLst.Add("PntLat¦0¦Latitude")
            InqLst.Add("PntLon¦0¦Longitude")

            InqLst.Add("AliSta¦0¦Station")
            InqLst.Add("AliOfs¦0¦Offset")
            InqLst.Add("AliNam¦0¦Alignment")

            For Each InqFld As String In InqLst

                Dim InqEnt As New List(Of String)(InqFld.Split("¦"))

                ' Saved rows come first and keep their saved order, flags and headers; a default
                ' is added only for a key the registry did not supply.
                If Not FldVal.ContainsKey(InqEnt(0)) Then FldVal.Add(InqEnt(0), InqEnt(1) & "¦" & InqEnt(2))

            Next

            For Each InqEnt As KeyValuePair(Of String, String) In FldVal

                ' The "1"/"0" flag becomes a Boolean through CBool for the checkbox column.
                Dim EntLst As New List(Of String)(InqEnt.Value.Split("¦"))

                ' The colon is put back here because GenRep_Click's Select Case and TxtFld match
                ' keys that end in ":".
                Me.FldGrd.Rows.Add(InqEnt.Key & ":", CBool(EntLst(0)), EntLst(1))

            Next

            Me.GrpLst.Items.AddRange(GroupNames.ToArray)

        End Using

        ' The format controls are set from WebWin's stored settings while IsInit is still True, so
        ' their change handlers do not re-render; size and padding lists start at 1, hence the
        ' minus one, e.g. size 3 selects index 2, while the decimals list starts at 0.
        Me.HtmBdr.Checked = ReportBorder(Me.WebWin)
        Me.HtmFnt.Text = ReportFont(Me.WebWin)
        Me.HtmSiz.SelectedIndex = ReportSize(Me.WebWin) - 1
        Me.HtmPad.SelectedIndex = ReportPadding(Me.WebWin) - 1
        Me.NumDec.SelectedIndex = ReportDecimals(Me.WebWin)
        Me.UseCom.Checked = ReportCommas(Me.WebWin)

        Me.FldGrd.CurrentCell = Nothing

        ' Setting the group while IsInit is True leaves GrpLst_SelectedIndexChanged inert.
        Me.GrpLst.Text = "_All Points"

        Me.KeyPreview = True

        ' From here on the guarded handlers respond to user changes.
        Me.IsInit = False

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        ' Pending messages are processed so the form paints before the first report, which does
        ' nothing while both point names are empty.
        DoEvents()

        GenRep_Click(Nothing, Nothing)

    End Sub

#End Region

#Region " Toolbar Events "

    ''' <summary>
    ''' Works like BakPik_Click but sets the occupied point name.
    ''' </summary>
    Private Sub OccPik_Click(sender As System.Object, e As System.EventArgs) Handles OccPik.Click

        FormHide(ActEdt(), Me, False)

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim PikPnt As PickPoint = SelectPoint("DS> Point:", New Point3d)

            If PikPnt.PntOid.IsValid Then

                OccNam.Text = PikPnt.PntNam

            End If

            Trans.Commit()

        End Using

        FormShow(ActEdt(), Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt(), ObjKey)

    End Sub

    ''' <summary>
    ''' The export buttons all act on what WebWin currently shows, i.e. the last rendered report.
    ''' </summary>
    Private Sub TbrBro_Click(sender As System.Object, e As System.EventArgs) Handles TbrBro.Click

        SendToBrowser(WebWin)

    End Sub

    Private Sub TbrCpy_Click(sender As System.Object, e As System.EventArgs) Handles TbrCpy.Click

        SendToClipboard(WebWin)

    End Sub

    Private Sub TbrExl_Click(sender As System.Object, e As System.EventArgs) Handles TbrExl.Click

        SendToExcel(WebWin)

    End Sub

    Private Sub TbrSav_Click(sender As System.Object, e As System.EventArgs) Handles TbrSav.Click

        WebWin.ShowSaveAsDialog()

    End Sub

    Private Sub TbrMtx_Click(sender As System.Object, e As System.EventArgs) Handles TbrMtx.Click

        SendToMtext(WebWin)

    End Sub

    Private Sub TbrWrd_Click(sender As System.Object, e As System.EventArgs) Handles TbrWrd.Click

        SendToWord(WebWin)

    End Sub

    Private Sub HtmBdr_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles HtmBdr.CheckedChanged

        If Not IsInit Then

            ' Each format handler stores its setting and then re-renders the kept report fields
            ' without recomputing any point values.
            SetReportBorder(WebWin, HtmBdr.Checked)

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

    Private Sub HtmFnt_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles HtmFnt.SelectedIndexChanged

        If Not IsInit Then

            SetReportFont(WebWin, HtmFnt.Text)

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

    Private Sub HtmPad_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles HtmPad.SelectedIndexChanged

        If Not IsInit Then

            SetReportPadding(WebWin, CInt(HtmPad.Text))

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

    Private Sub HtmSiz_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles HtmSiz.SelectedIndexChanged

        If Not IsInit Then

            ' Only the first character of the size text is parsed, so sizes are single digits.
            SetReportSize(WebWin, CInt(HtmSiz.Text.Substring(0, 1)))

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

    Private Sub NumDec_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles NumDec.SelectedIndexChanged

        If Not IsInit Then

            SetReportDecimals(WebWin, CInt(NumDec.Text))

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

    Private Sub UseCom_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles UseCom.CheckedChanged

        If Not IsInit Then

            SetReportCommas(WebWin, Me.UseCom.Checked)

            ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)

        End If

    End Sub

#End Region

End Class
