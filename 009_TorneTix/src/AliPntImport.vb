' A Windows Forms dialog that reads a text file of station and offset records measured along an
' alignment, converts each record to plan coordinates and creates survey points from the rows the
' user keeps. Field layouts are restored from the registry on load and written back on close.
' Records can be delimited, found by field number, or fixed-width, found by start column and
' width. The alignment in use is held in AliInf, which the list, the pick button and the calculate
' step each refresh. Calculate must run before Accept, because Accept reads only the rows that
' Calculate put in the result grid.
Imports Teigha.DatabaseServices ' Open Design Alliance
Imports Bricscad.EditorInput    ' Bricsys 

Public Class AliPntImport

    ''' <summary>
    ''' Shared alignment state, replaced on list selection, on a drawing pick and at the start of
    ''' each calculation. TbrCal uses its HorOid to turn stations into coordinates.
    ''' </summary>
    Dim AliInf As Alignments.AlignInfo = Nothing ' Alignment Details
    ''' <summary>
    ''' Used both as the registry subkey under "MapWorks" for the saved layout and as the help topic
    ''' passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "AliPntImp"           ' Registry Key

    ''' <summary>
    ''' Builds a SurveyPoint for each checked grid row and creates them all in one transaction in
    ''' the group typed or selected in PntGrp. Coordinates come from the grid's named columns, so
    ''' nothing is recomputed here.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Dim PntAry As List(Of SurveyPoint)            ' Points to Create
        Dim GrpNam As String                          ' Default Group
        Dim OidAry As List(Of ObjectId)               ' Created Point OIDs

        If WrkGrd.RowCount > 0 Then

            PntAry = New List(Of SurveyPoint)
            For Ndx As Integer = 0 To WrkGrd.Rows.Count - 1 Step 1
                ' Column 0 is the keep check box that TbrCal sets to True for every row, so
                ' unchecking a row excludes it from creation.
                If WrkGrd(0, Ndx).Value = True Then
                    Dim NewPnt As New SurveyPoint
                    NewPnt.Point = WrkGrd(1, Ndx).Value
                    NewPnt.Northing = WrkGrd("PntNor", Ndx).Value
                    NewPnt.Easting = WrkGrd("PntEas", Ndx).Value
                    NewPnt.Elevation = WrkGrd("PntElv", Ndx).Value
                    NewPnt.RawDescription = WrkGrd("PntDes", Ndx).Value
                    PntAry.Add(NewPnt)
                End If ' Do Test
            Next

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                GrpNam = PntGrp.Text
                OidAry = Points.Add(PntAry, False, GrpNam)
                ' Points.Add returns one ObjectId per point it created, so a shorter list means
                ' some points failed. The transaction is still committed and the points that were
                ' created are kept.
                If OidAry.Count < PntAry.Count Then
                    MsgBox("Error Creating One or More Points", MsgBoxStyle.Exclamation, Text)
                End If
                Trans.Commit()
            End Using ' Trans

            ' The dialog closes only when rows existed. Closing raises FormClosing, which saves
            ' the field layout.
            Me.Close()
        Else
            MsgBox("Nothing to Process", MsgBoxStyle.Exclamation, Me.Text)
        End If ' Do Process

    End Sub

    ''' <summary>
    ''' Refreshes AliInf by name when the list selection changes. The transaction is only needed for
    ''' reading and is disposed without a commit.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliLst.SelectedIndexChanged

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
        End Using ' Trans

    End Sub

    ''' <summary>
    ''' Lets the user pick the alignment in the drawing instead of the list. A cancelled prompt or
    ''' an entity without a valid horizontal alignment leaves AliInf unchanged.
    ''' </summary>
    Private Sub AliPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliPik.Click
        Dim AliOid As ObjectId = Nothing         ' Selected Alignment Id

        Dim AliOpt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        AliOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim AliRes As PromptEntityResult = ActEdt.GetEntity(AliOpt)

        If AliRes.Status = PromptStatus.OK Then
            AliOid = AliRes.ObjectId
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim PikInf As Alignments.AlignInfo = Alignments.GetInfo(AliOid)
                ' GetInfo on a non-alignment entity is treated as failed when its HorOid is not
                ' valid, so the previous selection survives a wrong pick.
                If PikInf.HorOid.IsValid Then
                    AliInf = PikInf
                    AliLst.Text = AliInf.AliNam
                    ' Echoes the name and station range, for example "(0.00 > 1250.00)", so the
                    ' user can check that file stations fall inside it.
                    EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
                End If
            End Using ' Trans
        End If ' Canceled

    End Sub

    ''' <summary>
    ''' Closing by either button raises FormClosing, so the layout is saved even on cancel.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Switches the layout boxes between modes. An empty delimiter means fixed-width, where start
    ''' columns, widths and the ruler apply. Any delimiter means only the field numbers matter, so
    ''' the other boxes are greyed out.
    ''' </summary>
    Private Sub DoGray()
        '-------------------------------------------------------------------------------
        ' Gray Out Text Fields
        '-------------------------------------------------------------------------------

        If IsInvalid(FldDel.Text) Then
            RulTop.Enabled = True
            RulBot.Enabled = True
            RulBar.Enabled = True

            PntFld.Enabled = True
            PntBeg.Enabled = True
            PntWid.Enabled = True

            StaFld.Enabled = True
            StaBeg.Enabled = True
            StaWid.Enabled = True

            OfsFld.Enabled = True
            OfsBeg.Enabled = True
            OfsWid.Enabled = True

            ElvFld.Enabled = True
            ElvBeg.Enabled = True
            ElvWid.Enabled = True

            DesFld.Enabled = True
            DesBeg.Enabled = True
            DesWid.Enabled = True
        Else
            ' The field-number boxes stay enabled in both modes because fixed-width parsing and
            ' the ruler use them as on/off switches for the point, elevation and description
            ' fields.
            RulTop.Enabled = False
            RulBot.Enabled = False
            RulBar.Enabled = False

            PntFld.Enabled = True
            PntBeg.Enabled = False
            PntWid.Enabled = False

            StaFld.Enabled = True
            StaBeg.Enabled = False
            StaWid.Enabled = False

            OfsFld.Enabled = True
            OfsBeg.Enabled = False
            OfsWid.Enabled = False

            ElvFld.Enabled = True
            ElvBeg.Enabled = False
            ElvWid.Enabled = False

            DesFld.Enabled = True
            DesBeg.Enabled = False
            DesWid.Enabled = False
        End If ' Is Delimited

    End Sub

    ''' <summary>
    ''' Loads the chosen file into RawTxt, removing blank lines and any trailing newline so that
    ''' each remaining line is a candidate record.
    ''' </summary>
    Private Sub FilLod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilLod.Click
        Dim DlgBox As New OpenFileDialog    ' User File Dialog
        Dim RawStr As String                ' Raw File Text

        DlgBox.Filter = "All Supported Formats|*.csv;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Text Files (*.txt)|*.txt"

        If DlgBox.ShowDialog = Windows.Forms.DialogResult.OK Then
            RawStr = My.Computer.FileSystem.ReadAllText(DlgBox.FileName)
            ' A loop is needed because Replace does not rescan its own output. Three newlines in a
            ' row become two after one pass, and one only after a second pass. Only the platform
            ' newline sequence is matched.
            Do Until RawStr.Contains(Environment.NewLine & Environment.NewLine) = False
                RawStr = RawStr.Replace(Environment.NewLine & Environment.NewLine, Environment.NewLine)
            Loop ' Until

            ' Dropping the final newline keeps RawTxt.Lines from ending with an empty element.
            If RawStr.EndsWith(Environment.NewLine) Then
                RawStr = RawStr.Substring(0, RawStr.Length - Environment.NewLine.Length)
            End If ' RawStr

            ' Suspending layout avoids repeated redraws while a large file is assigned to the text
            ' box.
            RawTxt.SuspendLayout()
            RawTxt.Text = RawStr
            RawTxt.ResumeLayout()

            RawFrm.Text = "Raw File [" & DlgBox.FileName & "]"
        End If ' Dialog

    End Sub

    ''' <summary>
    ''' A delimiter change switches modes, so the ruler is redrawn and the enabled boxes are reset
    ''' together.
    ''' </summary>
    Private Sub FldDel_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles FldDel.Validated

        RangeEvent(Nothing, Nothing)
        DoGray()

    End Sub

    ''' <summary>
    ''' Writes every layout box and the header count under MapWorks\AliPntImp so the next session
    ''' opens with the same layout. These keys match the ones read in MainForm_Load.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "PntFld", PntFld.Text)
        RegPutValue("MapWorks", ObjKey, "PntBeg", PntBeg.Text)
        RegPutValue("MapWorks", ObjKey, "PntWid", PntWid.Text)

        RegPutValue("MapWorks", ObjKey, "StaFld", StaFld.Text)
        RegPutValue("MapWorks", ObjKey, "StaBeg", StaBeg.Text)
        RegPutValue("MapWorks", ObjKey, "StaWid", StaWid.Text)

        RegPutValue("MapWorks", ObjKey, "OfsFld", OfsFld.Text)
        RegPutValue("MapWorks", ObjKey, "OfsBeg", OfsBeg.Text)
        RegPutValue("MapWorks", ObjKey, "OfsWid", OfsWid.Text)

        RegPutValue("MapWorks", ObjKey, "ElvFld", ElvFld.Text)
        RegPutValue("MapWorks", ObjKey, "ElvBeg", ElvBeg.Text)
        RegPutValue("MapWorks", ObjKey, "ElvWid", ElvWid.Text)

        RegPutValue("MapWorks", ObjKey, "DesFld", DesFld.Text)
        RegPutValue("MapWorks", ObjKey, "DesBeg", DesBeg.Text)
        RegPutValue("MapWorks", ObjKey, "DesWid", DesWid.Text)

        RegPutValue("MapWorks", ObjKey, "FldDel", FldDel.Text)
        RegPutValue("MapWorks", ObjKey, "HdrIgn", HdrIgn.Text)
    End Sub

    ''' <summary>
    ''' Restores the saved layout, then fills the alignment and point-group lists. An empty drawing
    ''' with no alignments disables calculation and import.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim Items As List(Of String) = Nothing   ' For Loading Alignments

        If DarkTheme(ActEdt) = True Then SetDark(Me)

        ' The "MapWorks " title prefix is added only when no debugger is attached.
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

        PntFld.Text = RegGetValue("MapWorks", ObjKey, "PntFld", "")
        PntBeg.Text = RegGetValue("MapWorks", ObjKey, "PntBeg", "")
        PntWid.Text = RegGetValue("MapWorks", ObjKey, "PntWid", "")

        ' The first-use defaults describe a fixed-width layout: station in columns 1–10, offset in
        ' columns 20–29 and elevation in columns 30–39, with no point or description field. In
        ' delimited mode the same defaults read fields 1, 2 and 3.
        StaFld.Text = RegGetValue("MapWorks", ObjKey, "StaFld", "1")
        StaBeg.Text = RegGetValue("MapWorks", ObjKey, "StaBeg", "1")
        StaWid.Text = RegGetValue("MapWorks", ObjKey, "StaWid", "10")

        OfsFld.Text = RegGetValue("MapWorks", ObjKey, "OfsFld", "2")
        OfsBeg.Text = RegGetValue("MapWorks", ObjKey, "OfsBeg", "20")
        OfsWid.Text = RegGetValue("MapWorks", ObjKey, "OfsWid", "10")

        ElvFld.Text = RegGetValue("MapWorks", ObjKey, "ElvFld", "3")
        ElvBeg.Text = RegGetValue("MapWorks", ObjKey, "ElvBeg", "30")
        ElvWid.Text = RegGetValue("MapWorks", ObjKey, "ElvWid", "10")

        DesFld.Text = RegGetValue("MapWorks", ObjKey, "DesFld", "")
        DesBeg.Text = RegGetValue("MapWorks", ObjKey, "DesBeg", "")
        DesWid.Text = RegGetValue("MapWorks", ObjKey, "DesWid", "")

        FldDel.Text = RegGetValue("MapWorks", ObjKey, "FldDel", "")
        HdrIgn.Text = RegGetValue("MapWorks", ObjKey, "HdrIgn", "0")

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Items = Alignments.GetList
            If Items.Count > 0 Then
                AliLst.Items.AddRange(Items.ToArray)
                ' Selecting index 0 raises SelectedIndexChanged, which loads AliInf for the first
                ' alignment.
                AliLst.SelectedIndex = 0
            Else
                ' Without an alignment no station can be located, so both the calculate button and
                ' Accept are disabled.
                TbrCal.Enabled = False
                Accept.Enabled = False
            End If ' Any Alignments

            Items = Points.GroupNames
            If Items.Count > 0 Then
                For Each Item As String In Items
                    PntGrp.Items.Add(Item)
                Next
                PntGrp.SelectedIndex = 0
            End If ' Any Groups

        End Using ' Trans

        ' Draws the ruler for the restored layout before the form is shown.
        RangeEvent(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' The warning is raised on Shown rather than Load so that it appears over the visible dialog.
    ''' </summary>
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If AliLst.Items.Count = 0 Then MsgBox("No Alignments Found!", MsgBoxStyle.Exclamation, Me.Text)
    End Sub

    ''' <summary>
    ''' Redraws the column ruler whenever a start or width box gains or loses focus, and also when
    ''' called directly after a load or a delimiter change.
    ''' </summary>
    Private Sub RangeEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        PntWid.Enter, PntWid.Leave, PntBeg.Enter, PntBeg.Leave,
        StaWid.Enter, StaWid.Leave, StaBeg.Enter, StaBeg.Leave,
        OfsWid.Enter, OfsWid.Leave, OfsBeg.Enter, OfsBeg.Leave,
        ElvWid.Enter, ElvWid.Leave, ElvBeg.Enter, ElvBeg.Leave,
        DesWid.Enter, DesWid.Leave, DesBeg.Enter, DesBeg.Leave
        ' The 99 spaces match the 99-character padding used for fixed-width lines in TbrCal, so
        ' ruler positions line up with parsed columns.
        Dim RulBuf As String = StrDup(99, " ")    ' Ruler

        ' In delimited mode nothing is placed, so the ruler is shown blank.
        If IsInvalid(FldDel.Text) Then

            If IsNumeric(PntFld.Text) Then
                ' Each field whose number box holds a number passes a run of its letter, as long
                ' as its width, to SetMiddle with its start column. Fields are handled in the
                ' order point, station, offset, elevation, description.
                SetMiddle(RulBuf, ToInteger(PntBeg.Text), ToInteger(PntWid.Text), StrDup(ToInteger(PntWid.Text), "P"))
            End If ' Is Point Field Defined

            If IsNumeric(StaFld.Text) Then
                SetMiddle(RulBuf, ToInteger(StaBeg.Text), ToInteger(StaWid.Text), StrDup(ToInteger(StaWid.Text), "S"))
            End If ' Is Station Field Defined

            If IsNumeric(OfsFld.Text) Then
                SetMiddle(RulBuf, ToInteger(OfsBeg.Text), ToInteger(OfsWid.Text), StrDup(ToInteger(OfsWid.Text), "O"))
            End If ' Is Offset Field Defined

            If IsNumeric(ElvFld.Text) Then
                SetMiddle(RulBuf, ToInteger(ElvBeg.Text), ToInteger(ElvWid.Text), StrDup(ToInteger(ElvWid.Text), "E"))
            End If ' Is Elevation Field Defined

            If IsNumeric(DesFld.Text) Then
                SetMiddle(RulBuf, ToInteger(DesBeg.Text), ToInteger(DesWid.Text), StrDup(ToInteger(DesWid.Text), "D"))
            End If ' Is Description Field Defined

        End If ' Is Delimited

        RulBar.Text = RulBuf

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Parses every non-blank, non-header line of RawTxt into station, offset, elevation, point
    ''' name and description. It converts station and offset to X and Y on the selected alignment
    ''' and lists each result as a checked grid row for review before Accept.
    ''' </summary>
    Private Sub TbrCal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrCal.Click
        Dim ColNum As String    ' Number from Raw Data
        Dim ColVal As Double    ' Station from Raw Data
        Dim ColOfs As Double    ' Offset from Raw Data
        Dim ColEle As Double    ' Elevation from Raw Data

        If IsValid(RawTxt.Text) Then
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                WrkGrd.Rows.Clear()
                WrkGrd.SuspendLayout()
                ' AliInf is reloaded from the list text so that the grid always reflects the
                ' alignment currently shown, even if a pick changed it.
                AliInf = Alignments.GetInfo(AliLst.Text)

                Me.Cursor = Cursors.WaitCursor
                ' DoEvents lets the wait cursor and the cleared grid repaint before the long loop
                ' starts.
                DoEvents()

                Dim LinNum As Integer = 0
                ' ColSta persists across lines, so a record with no station inherits the last
                ' station read. This lets several offsets share one station line.
                Dim ColSta As String = ""   ' Alignment Prev Sta
                Dim RawSta As String = ""
                Dim RawOfs As String
                Dim RawEle As String
                Dim RawNam As String
                Dim RawKey As String
                Dim RawLst As New List(Of String)(RawTxt.Lines)   ' Lines of Raw Data
                ' The progress total counts every line, blank ones included, which matches the
                ' bump made for each line below.
                ProgressInit(ActEdt, "Evaluating: ", RawLst.Count)
                For Each LinStr As String In RawLst

                    If IsValid(LinStr) Then

                        LinNum += 1
                        ' LinNum counts only non-blank lines, so with HdrIgn = 1 the first
                        ' non-blank line is skipped even if blank lines precede it.
                        If LinNum > ToInteger(HdrIgn.Text) Then

                            ' Defaults for the fields that may be absent: an unnamed point becomes
                            ' "<Auto>", and a missing offset or elevation is zero.
                            RawNam = "<Auto>"
                            RawOfs = "0.00"
                            RawEle = "0.00"
                            RawKey = ""

                            If IsValid(FldDel.Text) Then
                                ' Fields are numbered from 1, so field n is read from element n -
                                ' 1 after the line is split on the delimiter.
                                Dim RawAry As New List(Of String)(LinStr.Split(FldDel.Text))
                                ' Short rows are padded with empty fields up to the highest field number.
                                Dim FldMax As Integer = Math.Max(Math.Max(Math.Max(ToInteger(PntFld.Text), ToInteger(StaFld.Text)), Math.Max(ToInteger(OfsFld.Text), ToInteger(ElvFld.Text))), ToInteger(DesFld.Text))
                                ' Example: with fields 1 to 5 defined, "P1,100.0,5.2" splits into
                                ' 3 items and is padded to 5. Elevation and description then read
                                ' as empty instead of going out of range.
                                Do While RawAry.Count < FldMax
                                    RawAry.Add("")
                                Loop ' Pad Fields

                                If IsNumeric(PntFld.Text) Then
                                    RawNam = RawAry(ToInteger(PntFld.Text) - 1).Trim
                                End If ' Is Point Field Defined

                                If IsNumeric(StaFld.Text) Then
                                    ' In delimited mode the station is copied straight into
                                    ' ColSta. RawSta stays empty, so the numeric check below is
                                    ' skipped for it.
                                    ColSta = RawAry(ToInteger(StaFld.Text) - 1).Trim
                                End If ' Is Station Field Defined

                                If IsNumeric(OfsFld.Text) Then
                                    RawOfs = RawAry(ToInteger(OfsFld.Text) - 1).Trim
                                End If ' Is Offset Field Defined

                                If IsNumeric(ElvFld.Text) Then
                                    RawEle = RawAry(ToInteger(ElvFld.Text) - 1).Trim
                                End If ' Is Elevation Field Defined

                                If IsNumeric(DesFld.Text) Then
                                    RawKey = RawAry(ToInteger(DesFld.Text) - 1).Trim
                                End If ' Is Description Field Defined

                            Else
                                ' Padding to 99 characters lets Mid read any column range inside
                                ' the ruler width on short lines. Mid counts from 1, so start 20
                                ' with width 10 reads characters 20 to 29.
                                Dim RawBuf As String = LinStr & StrDup(Math.Max(0, 99 - Len(LinStr)), " ")  ' Adding Space to Existing String

                                If IsNumeric(PntFld.Text) Then
                                    RawNam = Trim(Mid(RawBuf, CInt(PntBeg.Text), CInt(PntWid.Text)))
                                End If ' Is Point Field Defined

                                ' Station and offset are always read in fixed-width mode. Only the
                                ' point, elevation and description fields depend on their number
                                ' boxes.
                                RawSta = Trim(Mid(RawBuf, CInt(StaBeg.Text), CInt(StaWid.Text)))
                                RawOfs = Trim(Mid(RawBuf, CInt(OfsBeg.Text), CInt(OfsWid.Text)))

                                If IsNumeric(ElvFld.Text) Then
                                    RawEle = Trim(Mid(RawBuf, CInt(ElvBeg.Text), CInt(ElvWid.Text)))
                                End If ' Is Elevation Field Defined

                                If IsNumeric(DesFld.Text) Then
                                    RawKey = Trim(Mid(RawBuf, CInt(DesBeg.Text), CInt(DesWid.Text)))
                                End If ' Is Description Field Defined

                            End If ' Is Delimited

                            ' A blank or non-numeric fixed-width station leaves ColSta at the
                            ' previous value instead of clearing it.
                            If RawSta.Length > 0 Then
                                If IsNumeric(RawSta) Then
                                    ColSta = RawSta ' Alignment Prev Sta
                                End If ' Is Numeric
                            End If ' Any Data

                            ' A row is added only once some station is known and the offset text
                            ' is non-empty. In fixed-width mode blank offset columns produce "",
                            ' so such lines are skipped.
                            If ColSta.Length > 0 Then ' Prev Sta
                                If RawOfs.Length > 0 Then ' Have Offset
                                    ColNum = CStr(IIf(IsInvalid(RawNam), "<Auto>", RawNam))
                                    ColVal = ToDouble(ColSta)
                                    ColOfs = ToDouble(RawOfs)
                                    ColEle = ToDouble(RawEle)

                                    Dim X As Double = Double.NaN, Y As Double = Double.NaN
                                    ' X and Y start as NaN and are filled by PointLocation from
                                    ' the station and offset on the horizontal alignment. The grid
                                    ' shows whatever values come back.
                                    Alignments.PointLocation(AliInf.HorOid, ColVal, ColOfs, X, Y)

                                    ' Column order: keep flag, point, station, offset, X, Y,
                                    ' elevation, description. Accept reads the point from index 1
                                    ' and the rest by column name.
                                    WrkGrd.Rows.Add(True, ColNum, ColVal, ColOfs, X, Y, ColEle, RawKey)
                                End If ' Have Offset
                            End If ' Prev Sta

                        End If ' Not Ignored

                    End If ' Skip Blank Lines

                    ProgressBump(ActEdt)
                Next
                ProgressStop(ActEdt)

                ' Clearing the current cell leaves no row highlighted after the reload.
                WrkGrd.CurrentCell = Nothing

                WrkGrd.ResumeLayout()
                Me.Cursor = Cursors.Default
                DoEvents()

            End Using ' Trans
        Else
            MsgBox("Nothing to Process", MsgBoxStyle.Exclamation, Me.Text)
        End If ' Have Work

    End Sub

    ''' <summary>
    ''' The toolbar buttons from here to the end pass the result grid to shared output helpers:
    ''' clipboard, Excel, browser print, file, drawing table and Word.
    ''' </summary>
    Private Sub TbrCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrCpy.Click
        Copy(WrkGrd)
    End Sub

    Private Sub TbrExl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrExl.Click
        SendToExcel(WrkGrd, False)
    End Sub

    Private Sub TbrPrt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrPrt.Click
        SendToBrowser(WrkGrd)
    End Sub

    Private Sub TbrSav_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrSav.Click
        SendToFile(WrkGrd)
    End Sub

    Private Sub TbrTbl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrTbl.Click
        SendToTable(WrkGrd)
    End Sub

    Private Sub TbrWrd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TbrWrd.Click
        SendToWord(WrkGrd, False)
    End Sub

End Class
