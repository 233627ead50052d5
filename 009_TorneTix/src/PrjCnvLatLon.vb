' Reads latitude/longitude text records, converts them into grid rows and optionally transforms
' them between two coordinate systems, then writes them as drawing points or a point file.
' FilSel_Click loads a file into RawTxt, and PrcDat_Click parses that text using one of three
' angle formats and fills ResGrd. If the source and target system names differ, it replaces the
' grid's latitude and longitude with transformed coordinates. Accept_Click reads the grid back by
' the same column order (0 point, 1 northing, 2 easting, 3 elevation, 4 description) and writes
' the output. MainForm_Load restores the system and option settings from the registry, and
' FormClosing saves them.
Imports System.Text
Imports Bricscad.Windows
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class PrjCnvLatLon

    ''' <summary>
    ''' Help topic key passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "PrjCnvLlc"

    ''' <summary>
    ''' Rebuilds SurveyPoint records from the grid, so any cell edits made after processing are
    ''' included in the output.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles Accept.Click

        If ResGrd.Rows.Count > 0 Then

            'Collect Point Information for Output
            Dim Pnts As New List(Of SurveyPoint)
            For i = 0 To ResGrd.Rows.Count - 1
                Dim Pnt As New SurveyPoint
                Pnt.Point = ResGrd.Item(0, i).Value
                Pnt.Northing = ResGrd.Item(1, i).Value
                Pnt.Easting = ResGrd.Item(2, i).Value
                Pnt.Elevation = ResGrd.Item(3, i).Value
                Pnt.RawDescription = ResGrd.Item(4, i).Value
                ' The raw description is also used as the full description; no other description
                ' processing happens here.
                Pnt.FullDescription = Pnt.RawDescription
                Pnts.Add(Pnt)
            Next i

            'Write to Selected Output
            Dim ErrMsg As String = ""
            ' The wait cursor covers only the write step and is restored before any message is
            ' shown.
            Cursor = Cursors.WaitCursor
            DoEvents()
            If OutDwg.Checked Then

                ' Points.Add returns the points it created, so a shorter result than the input
                ' counts as an error. The transaction is still committed, so any points that were
                ' created are kept.
                Using AcTrans = ActDbs.TransactionManager.StartTransaction
                    If Points.Add(Pnts, True,
                            PntGrp.Text).Count < Pnts.Count Then
                        ErrMsg = "Error Creating One or More Points"
                    End If
                    AcTrans.Commit()
                End Using

            ElseIf OutFil.Checked Then
                ' Drawing output takes precedence when both options are checked. If neither is
                ' checked, nothing is written, ErrMsg stays empty and the dialog closes.
                If Not PointSupport.PntFileWrite(PntFil.Text,
                                Pnts) Then
                    ErrMsg = "Error Creating File:" & vbCrLf &
                    PntFil.Text
                End If
            End If
            Cursor = Cursors.Default
            DoEvents()

            'Provide User Feed Back / Close Dialog
            If IsValid(ErrMsg) Then
                ' On an error the dialog stays open so the output choice can be changed and the
                ' write retried; success closes it.
                MsgBox(ErrMsg, MsgBoxStyle.OkOnly, Text)

            Else
                Close()
            End If

        Else
            ' Reached when Accept is pressed before the raw text has been processed.
            MsgBox("Nothing in Grid to Save",
                   MsgBoxStyle.Exclamation, Text)

        End If

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles Cancel.Click

        Close()

    End Sub

    ''' <summary>
    ''' Only loads the file's text, read with the system default encoding, into RawTxt. Parsing
    ''' waits for PrcDat_Click, so the text can be edited first.
    ''' </summary>
    Private Sub FilSel_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles DatSel.Click

        Dim SeqFrm As New OpenFileDialog With
            {.Filter = "All Supported Formats|*.csv;*.txt|" _
                       & "Comma Separated Values File (*.csv)|*.csv|" _
                       & "Ascii Text Files (*.txt)|*.txt",
             .Title = "Select Input File"}
        If SeqFrm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            DatFil.Text = SeqFrm.FileName
            RawTxt.Text = My.Computer.FileSystem.ReadAllText(DatFil.Text,
                                                             Encoding.Default)
        End If

    End Sub

    ''' <summary>
    ''' Writes the same seven keys that MainForm_Load reads, under the PrjGenCfg section.
    ''' </summary>
    Private Sub MainForm_FormClosing(
                    ByVal sender As System.Object,
                    ByVal e As System.Windows.Forms.FormClosingEventArgs) _
            Handles Me.FormClosing

        'Store Last Used Settings
        RegPutValue("MapWorks", "PrjGenCfg", "LstSrc", SrcTxt.Text)
        RegPutValue("MapWorks", "PrjGenCfg", "LstTar", TarTxt.Text)
        RegPutValue("MapWorks", "PrjGenCfg", "UseDpd", UseDPD.Checked)
        RegPutValue("MapWorks", "PrjGenCfg", "UseDmx", UseDMX.Checked)
        RegPutValue("MapWorks", "PrjGenCfg", "UseDms", UseDMS.Checked)
        RegPutValue("MapWorks", "PrjGenCfg", "OutDwg", OutDwg.Checked)
        RegPutValue("MapWorks", "PrjGenCfg", "OutFil", OutFil.Checked)

    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object,
                              ByVal e As System.EventArgs) _
            Handles Me.Load

        'Apply Current Color Theme
        If DarkTheme(ActEdt()) Then SetDark(Me)

        'Set Title for MapWorks in Release Version Only
        If Not Debugger.IsAttached Then Text = "MapWorks " & Text

        'Restore Last Used Settings
        Dim LstSrc As String = RegGetValue("MapWorks", "PrjGenCfg", "LstSrc", "")
        Dim LstTar As String = RegGetValue("MapWorks", "PrjGenCfg", "LstTar", "")
        ' When nothing is stored yet, the defaults are file output and decimal degree input.
        OutDwg.Checked = RegGetValue("MapWorks", "PrjGenCfg", "OutDwg", False)
        OutFil.Checked = RegGetValue("MapWorks", "PrjGenCfg", "OutFil", True)
        UseDPD.Checked = RegGetValue("MapWorks", "PrjGenCfg", "UseDpd", True)
        UseDMX.Checked = RegGetValue("MapWorks", "PrjGenCfg", "UseDmx", False)
        UseDMS.Checked = RegGetValue("MapWorks", "PrjGenCfg", "UseDms", False)

        ' Restore Projection Options
        If IsValid(LstSrc) And IsValid(LstTar) Then
            SrcTxt.Text = LstSrc
            Call SrcTxt_Validated(Nothing, Nothing)
            TarTxt.Text = LstTar
            Call TarTxt_Validated(Nothing, Nothing)
        End If

        'Get Point Groups for Drawing Points
        Using ActDbs.TransactionManager.StartTransaction
            ' Group names are read from the active drawing inside a transaction that is disposed
            ' without being committed; the first group is selected by default.
            PntGrp.Items.AddRange(Points.GroupNames.ToArray)
            PntGrp.SelectedIndex = 0
        End Using

        'Populate List of Supported Formats for File Export
        ExpFmt.Items.AddRange(PointSupport.PntExportFilters.ToArray)
        ' The first export format is the default until PntFil_TextChanged matches a typed
        ' extension.
        ExpFmt.Text = ExpFmt.Items(0)

        'Set to Read Only for Cloud Compatibility
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then
            ' In this install location the system fields cannot be typed into. They can still be
            ' set through SrcSel and TarSel, which assign Text in code.
            SrcTxt.ReadOnly = True
            TarTxt.ReadOnly = True
        End If

        'Move Focus from Default Control
        Cancel.Focus()

    End Sub

    ''' <summary>
    ''' Enables only the controls that belong to the checked output: the point group for the
    ''' drawing, and the file name, browse button and format for the file.
    ''' </summary>
    Private Sub OutOpt_CheckedChanged(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles OutDwg.CheckedChanged, OutFil.CheckedChanged

        PntLbl.Enabled = OutDwg.Checked
        PntGrp.Enabled = OutDwg.Checked
        NamLbl.Enabled = OutFil.Checked
        FmtLbl.Enabled = OutFil.Checked
        PntFil.Enabled = OutFil.Checked
        PntSel.Enabled = OutFil.Checked
        ExpFmt.Enabled = OutFil.Checked

    End Sub

    Private Sub PntFil_TextChanged(ByVal sender As System.Object,
                                   ByVal e As System.EventArgs) _
            Handles PntFil.TextChanged

        'Extract File Extension
        Dim Ext As String = IO.Path.GetExtension(PntFil.Text).ToUpper

        'Search Extension List for Match
        For i = 0 To ExpFmt.Items.Count - 1
            ' GetExtension includes the dot, such as ".CSV", and the first filter containing it
            ' wins. A name with no extension leaves the selection as it is.
            If Ext.Length > 0 AndAlso ExpFmt.Items(i).ToString.ToUpper.Contains(Ext) Then
                ExpFmt.SelectedIndex = i
                Exit For
            End If
        Next i

    End Sub

    Private Sub PntSel_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles PntSel.Click

        ' Overwrite is not confirmed here. Choosing a file sets PntFil.Text, which updates ExpFmt
        ' through PntFil_TextChanged.
        Dim SeqFrm As New SaveFileDialog With
            {.Filter = ExtFilters(PointSupport.PntExportFilters),
             .Title = "Select Output File",
             .OverwritePrompt = False}
        If SeqFrm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PntFil.Text = SeqFrm.FileName
        End If

    End Sub

    ''' <summary>
    ''' Does nothing if the raw text is blank. Otherwise it clears the grid and rebuilds it from
    ''' scratch on each run.
    ''' </summary>
    Private Sub PrcDat_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles PrcDat.Click

        'Check Source Material Provided
        If RawTxt.Text.Trim.Length > 0 Then

            'Initialize Control
            Call ResGrd.Rows.Clear()
            ' Paired with ResumeLayout at the end, so the grid redraws once after all rows are
            ' filled.
            Call ResGrd.SuspendLayout()

            'Collect Input Data
            Dim RnrCnt As Integer = 0
            Dim LinDat As String = RawTxt.Text
            ' Drops one trailing line break so the last line does not produce an extra empty
            ' record.
            If LinDat.EndsWith(vbCrLf) Then LinDat = LinDat.Substring(0, LinDat.Length - 2)

            'Prepare Set of Input Coordinate for Projection
            Dim InpPts As New List(Of Point3d)
            ' An exact text comparison, so two different names for the same system still trigger a
            ' transform.
            Dim CnvFlg As Boolean = SrcTxt.Text <> TarTxt.Text

            'Process Data Records Provided
            Dim PntLst As New List(Of String)(LinDat.Split(CChar(vbCrLf)))
            ' One grid row is created per line up front, and RnrCnt then fills the rows in order.
            ResGrd.Rows.Add(PntLst.Count)
            For Each PntLin As String In PntLst

                ' The split uses only the first character of vbCrLf, which is the carriage return.
                ' The line feed stays at the start of each following line, and Trim removes it.
                PntLin = PntLin.Trim
                Dim Desc As String = ""

                'Extract Northing, Easting and Elevation from Records
                '   Record Format by Delimiter Count / Column Positions
                '       2   1-2-3           Dd.dd,mm'ss.ss",dd' mm.mm"
                '       3   1-2-3-D         Dd.dd,mm'ss.ss",      Desc
                '       4   1-2-3-E         Dd.dd,mm'ss.ss",dd' mm.mm",Elev
                '       5   1-2-3-E-D       Dd.dd,mm'ss.ss",dd' mm.mm",Elev,Desc
                Dim LinAry As New List(Of String)(PntLin.Split(CChar(",")))
                Dim Lat, Lon, Elv As Double
                ' Column 0 is the point name, 1 is latitude and 2 is longitude. With four fields,
                ' the fourth is the elevation if it is numeric, otherwise the description. For
                ' example, "P1,lat,lon,Bench" gives the description "Bench".
                If UseDMS.Checked Then
                    Lon = Dms2DD(LinAry.Item(2))
                    Lat = Dms2DD(LinAry.Item(1))
                    If LinAry.Count = 4 Then
                        If IsNumeric(LinAry.Item(3)) Then
                            Elv = ToDouble(LinAry.Item(3))
                        Else
                            Desc = LinAry.Item(3)
                        End If
                    ElseIf LinAry.Count = 5 Then
                        Elv = ToDouble(LinAry.Item(3))
                        Desc = LinAry.Item(4)
                    End If

                ElseIf UseDPD.Checked Then
                    ' In decimal degree mode, three fields give elevation 0. Any other count reads
                    ' field 3 as the elevation, so a non-numeric fourth field is not taken as a
                    ' description. Five fields add a description.
                    If LinAry.Count = 3 Then
                        Lon = ToDouble(LinAry.Item(2))
                        Lat = ToDouble(LinAry.Item(1))
                        Elv = 0
                    Else
                        Lon = ToDouble(LinAry.Item(2))
                        Lat = ToDouble(LinAry.Item(1))
                        Elv = ToDouble(LinAry.Item(3))
                    End If
                    If LinAry.Count = 5 Then
                        Desc = LinAry.Item(4)
                    End If

                ElseIf UseDMX.Checked Then
                    ' Degrees and decimal minutes use the same field layout as the DMS branch,
                    ' with Dm2DD converting the angles.
                    Lon = Dm2DD(LinAry.Item(2))
                    Lat = Dm2DD(LinAry.Item(1))
                    If LinAry.Count = 4 Then
                        If IsNumeric(LinAry.Item(3)) Then
                            Elv = ToDouble(LinAry.Item(3))
                        Else
                            Desc = LinAry.Item(3)
                        End If
                    ElseIf LinAry.Count = 5 Then
                        Elv = ToDouble(LinAry.Item(3))
                        Desc = LinAry.Item(4)
                    End If

                End If
                ' Each description is passed through StripTerminator before it goes into the grid.
                Desc = StripTerminator(Desc)

                'Add Point Attributes to Grid
                ResGrd.Item(0, RnrCnt).Value = LinAry.Item(0)
                ResGrd.Item(1, RnrCnt).Value = Lat
                ResGrd.Item(2, RnrCnt).Value = Lon
                ResGrd.Item(3, RnrCnt).Value = Elv
                ResGrd.Item(4, RnrCnt).Value = Desc

                'Add Point to Projection List
                If CnvFlg Then
                    ' X holds longitude and Y holds latitude, so after the transform Y goes to
                    ' column 1 (northing) and X to column 2 (easting).
                    InpPts.Add(New Point3d(Lon, Lat, Elv))
                End If
                RnrCnt += 1

            Next PntLin

            'Process Any Supplied Points
            If CnvFlg Then
                ' The transformed list is indexed by grid row. This relies on one point per row in
                ' the same order, which holds because both are added once per parsed line.
                ' Elevation is not written back.
                InpPts = TransformPoints(SrcTxt.Text, TarTxt.Text, InpPts)
                ProgressInit(ActEdt, "Populating: ", InpPts.Count)
                For i = 0 To ResGrd.RowCount - 1
                    Dim CurCor As Point3d = InpPts.Item(i)
                    ResGrd.Item(1, i).Value = CurCor.Y
                    ResGrd.Item(2, i).Value = CurCor.X
                    ProgressBump(ActEdt)
                Next i
                ProgressStop(ActEdt)
            End If

            'Display Grid
            ResGrd.CurrentCell = Nothing
            ResGrd.AutoResizeColumns()
            Call ResGrd.ResumeLayout()

        End If

    End Sub

    Private Sub SrcSel_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles SrcSel.Click

        ' An empty selection leaves the current system text and description unchanged.
        Dim SeqSys As String = SelectSystem(SrcTxt.Text)
        If SeqSys.Length > 0 Then
            SrcTxt.Text = SeqSys
            Call SrcTxt_Validated(Nothing, Nothing)
        End If

    End Sub

    Private Sub SrcTxt_Validated(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles SrcTxt.Validated

        ' A numeric entry is taken as an EPSG code and replaced by its alias before the system
        ' description is looked up and shown.
        If IsValid(SrcTxt.Text) Then
            If IsNumeric(SrcTxt.Text) Then
                SrcTxt.Text = FindAliasFromEpsg(CInt(SrcTxt.Text))
            End If
            Dim SysRec As PrjDatRec = SystemDetails(SrcTxt.Text)
            SrcDes.Text = DisplayDescription(SysRec)
        End If

    End Sub


    Private Sub ShoHlp_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub

    Private Sub TarSel_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles TarSel.Click

        Dim SeqSys As String = SelectSystem(TarTxt.Text)
        If SeqSys.Length > 0 Then
            TarTxt.Text = SeqSys
            Call TarTxt_Validated(Nothing, Nothing)
        End If

    End Sub

    Private Sub TarTxt_Validated(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) _
            Handles TarTxt.Validated

        ' Same handling as SrcTxt_Validated, applied to the target system and its description
        ' label.
        If IsValid(TarTxt.Text) Then
            If IsNumeric(TarTxt.Text) Then
                TarTxt.Text = FindAliasFromEpsg(CInt(TarTxt.Text))
            End If
            Dim SysRec As PrjDatRec = SystemDetails(TarTxt.Text)
            TarDes.Text = DisplayDescription(SysRec)
        End If

    End Sub

    ''' <summary>
    ''' Each toolbar button exports the grid as it is currently shown, transformed values included.
    ''' </summary>
    Private Sub TbrCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrCpy.Click

        SendToClipboard(ResGrd)

    End Sub

    Private Sub TbrExl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrExl.Click

        SendToExcel(ResGrd, False)

    End Sub

    Private Sub TbrPrt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrPrt.Click

        SendToBrowser(ResGrd)

    End Sub

    Private Sub TbrSav_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrSav.Click

        SendToFile(ResGrd)

    End Sub

    Private Sub TbrTbl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrTbl.Click

        SendToTable(ResGrd)

    End Sub

    Private Sub TbrWrd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrWrd.Click

        SendToWord(ResGrd, False)

    End Sub


End Class
