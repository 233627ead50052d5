' Turns a typed, pasted or loaded legal description into a traverse grid, solves curve values, and
' draws the result in the active drawing. The process button first calls DataEval to reduce the
' raw text to one "THENCE" course per line in DesTxt. Each line is then split into words that
' remember their character positions, so the bearing, distance, curve and destination words can be
' highlighted in DesTxt while they are copied into WrkGrd. WrkGrd is the shared state for every
' other handler: column 0 holds the bearing, 1 the distance, 2 the bulge, 3 the northing, 4 the
' easting and 5 the destination text, and row 0 is the point of beginning. FormatGrid must create
' row 0 before CalcGrid, GridPoint or DrwRes read it, and CalcGrid must rerun after bearings,
' distances or the start point change so the coordinate columns stay current.
Imports System.IO
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class ParLegReader

    ''' <summary>
    ''' Used as the registry key name for the splitter width and distance factor, and as the help
    ''' topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ParLegRed"
    ''' <summary>
    ''' Caption captured at the end of MainForm_Load, after the "MapWorks " prefix is added; the
    ''' open and paste handlers rebuild Me.Text from it so file paths do not pile up in the title.
    ''' </summary>
    Private DiaCap As String = ""
    Private Const BegWrd As String = "Thence"
    ''' <summary>
    ''' One word of a course line. WrdBeg and WrdEnd are character offsets in the line as it appears
    ''' in DesTxt, not in the spaced-out copy being scanned, so they can be added to BegChr for
    ''' highlighting. WrdEnd falls just past the word's trailing space when the text had one.
    ''' </summary>
    Private Structure WordIndex
        Public WrdStr As String
        Public WrdBeg As Short
        Public WrdEnd As Short
        ''' <summary>
        ''' Length of the word as scanned, before semicolons are removed from WrdStr.
        ''' </summary>
        Public WrdLen As Short
    End Structure

#Region " Control Events "

    ' Private Sub CalRes_Click (Handles) CalRes.Click

    Private Sub CalRes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalRes.Click
        ' Rebuilds columns 3 and 4 and the closure figures from the current bearings and
        ' distances, for example after edits or after SclDis.
        CalcGrid()
    End Sub

    ' Private Sub CrvDms_Click (Handles) CrvDms.Click

    Private Sub CrvDms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CrvDms.Click
        Dim ParTxt As String = "Enter delta angle in DDD.MMSS format:"
        Dim ParCap As String = Me.Text
        Dim ParDef As String = ""
        ' The entered DMS value is converted to decimal degrees and written into the delta field
        ' with eight places, ready for a "Delta, ..." solve.
        Dim UsrInp As String = InputWindow(ParTxt, ParCap, ParDef, Center(WindowsRect(ActEdt)))
        If IsValid(UsrInp) Then FDA.Text = Format(Dms2DD(UsrInp), FormatStr(8))
    End Sub

    ' Private Sub CrvCal_Click (Handles) CrvCal.Click

    Private Sub CrvCal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CrvCal.Click

        ' Nothing is solved until a method is chosen in CmdLst; CellEnter resets the choice to -1
        ' whenever a new bulge cell is entered.
        If CmdLst.SelectedIndex > -1 Then

            Dim CrvRes As GenCurve
            Dim CmdStr As String = ""
            Dim FirVal As Double = 0
            Dim LasVal As Double = 0

            Select Case CmdLst.Text
                ' FirVal and LasVal are passed to GenCurve in the order each code uses, which
                ' differs by option: "Delta, Chord" sends chord then delta, while "Delta, Radius"
                ' sends delta then radius. Any new option must keep its pair in the order its code
                ' uses.
                Case "Bulge, Chord" : CmdStr = "BC" : FirVal = FBF.Text.ToDouble : LasVal = FCL.Text.ToDouble
                Case "Delta, Chord" : CmdStr = "CD" : FirVal = FCL.Text.ToDouble : LasVal = FDA.Text.ToDouble
                Case "Delta, Radius" : CmdStr = "DR" : FirVal = FDA.Text.ToDouble : LasVal = FRD.Text.ToDouble
                Case "Delta, Length" : CmdStr = "DL" : FirVal = FDA.Text.ToDouble : LasVal = FAL.Text.ToDouble
                Case "Delta, Tangent" : CmdStr = "DT" : FirVal = FDA.Text.ToDouble : LasVal = FTD.Text.ToDouble
                Case "Radius, Chord" : CmdStr = "CR" : FirVal = FCL.Text.ToDouble : LasVal = FRD.Text.ToDouble
                Case "Radius, Length" : CmdStr = "LR" : FirVal = FAL.Text.ToDouble : LasVal = FRD.Text.ToDouble
                Case "Radius, Tangent" : CmdStr = "RT" : FirVal = FRD.Text.ToDouble : LasVal = FTD.Text.ToDouble
            End Select

            ' An unmatched CmdLst text leaves CmdStr empty and both values zero; only the CrvSol
            ' check below decides whether anything is written back.
            CrvRes = New GenCurve(CmdStr, FirVal, LasVal)

            If CrvRes.CrvSol Then
                FAL.Text = CrvRes.ArcLen.ToString
                FBF.Text = CrvRes.BulFac.ToString
                FCL.Text = CrvRes.ChdDis.ToString
                FDA.Text = CrvRes.TotDeg.ToString
                FED.Text = CrvRes.ExtDis.ToString
                FMO.Text = CrvRes.MidOrd.ToString
                FRD.Text = CrvRes.Radius.ToString
                FTD.Text = CrvRes.TanLen.ToString
                ' The solved bulge goes into column 2 of the grid row that holds the focus, which
                ' is the row CellEnter loaded into the curve fields.
                WrkGrd(2, WrkGrd.CurrentCell.RowIndex).Value = CrvRes.BulFac
            End If

        End If

    End Sub

    ' Private Sub DesClr_Click (Handles) DesClr.Click

    Private Sub DesClr_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DesClr.Click
        DesRaw.Clear()
        DesTxt.Clear()
    End Sub

    ' Private Sub DesPas_Click (Handles) DesPas.Click

    Private Sub DesPas_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DesPas.Click

        If My.Computer.Clipboard.ContainsText Then
            ' The old contents are cleared first so Paste replaces the text instead of inserting
            ' at the caret.
            DesRaw.ResetText()
            DesRaw.Paste()
            ' The caption drops any file path left from DesOpn, because the pasted text no longer
            ' comes from that file.
            Me.Text = DiaCap
            PrcTxt.PerformClick()
        Else
            MsgBox("Clipboard does not appear to contain text.", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    ' Private Sub DesRaw_KeyDown (Handles) DesRaw.KeyDown

    Private Sub DesRaw_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles DesRaw.KeyDown
        ' Ctrl+Enter runs the same processing as the button. Setting Handled stops the Enter from
        ' also inserting a line break into DesRaw.
        If e.KeyCode = Keys.Enter AndAlso e.Control Then
            PrcTxt.PerformClick()
            e.Handled = True
            DesRaw.Focus()
        End If
    End Sub

    ' Private Sub DesSav_Click (Handles) DesSav.Click

    Private Sub DesSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DesSav.Click

        If DesRaw.Text.Length > 0 Then

            Dim SavDlg As New SaveFileDialog
            Dim SavPth As String
            Dim FilTyp As String

            SavDlg.Filter = "All Supported Formats|*.rtf;*.txt" _
                          & "|Rich Text Format (*.rtf)|*.rtf" _
                          & "|Plain Text Format (*.txt)|*.txt"
            SavDlg.Title = "Save Document"

            If SavDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                SavPth = SavDlg.FileName
                ' The name is uppercased before the extension is taken, so ".Txt" and ".TXT" match
                ' the same case; any other extension falls through and nothing is written.
                FilTyp = Path.GetExtension(SavDlg.FileName.ToUpper)
                Select Case FilTyp
                    Case ".TXT" : DesRaw.SaveFile(SavPth, RichTextBoxStreamType.PlainText)
                    Case ".RTF" : DesRaw.SaveFile(SavPth, RichTextBoxStreamType.RichText)
                End Select

            End If

            DesRaw.Focus()

        Else
            MsgBox("Nothing To Save", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    ' Private Sub DesOpn_Click (Handles) DesOpn.Click

    Private Sub DesOpn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DesOpn.Click

        Dim OpnDlg As New OpenFileDialog
        Dim OpnPth As String
        Dim FilTyp As String

        OpnDlg.Filter = "All Supported Formats|*.htm;*.rtf;*.txt" _
                      & "|Hypertext Markup Language (*.htm)|*.htm" _
                      & "|Rich Text Format (*.rtf)|*.rtf" _
                      & "|Plain Text Format (*.txt)|*.txt"
        OpnDlg.Title = "Open Document"

        If OpnDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            OpnPth = OpnDlg.FileName
            ' Layout is held while the text loads and PrcTxt refills the grid, then resumed once
            ' after both are done.
            WrkGrd.SuspendLayout()
            FilTyp = Path.GetExtension(OpnPth).ToUpper
            Select Case FilTyp
                Case ".HTM"
                    ' HTML is loaded into a hidden WebBrowser and its content is read back as RTF.
                    ' DoEvents keeps messages pumping until IsBusy clears, because the navigation
                    ' finishes asynchronously.
                    Using OptBrw As WebBrowser = New WebBrowser
                        OptBrw.Navigate(OpnPth)
                        While OptBrw.IsBusy
                            DoEvents()
                        End While
                        DesRaw.Rtf = OptBrw.RichText
                    End Using
                Case ".RTF" : DesRaw.LoadFile(OpnPth, RichTextBoxStreamType.RichText)
                Case ".TXT" : DesRaw.LoadFile(OpnPth, RichTextBoxStreamType.PlainText)
            End Select
            ' The caption shows the opened path; DesPas later resets it from DiaCap.
            Me.Text = DiaCap & " [" & OpnPth & "]"
            PrcTxt.PerformClick()
            WrkGrd.ResumeLayout()
        End If

        DesTxt.Focus()

    End Sub

    ' Private Sub DrwRes_Click (Handles) DrwRes.Click

    Private Sub DrwRes_Click(sender As Object, e As EventArgs) Handles DrwRes.Click

        ' Requires the POB row plus at least two course rows, so the polyline gets three or more
        ' vertices.
        If WrkGrd.Rows.Count > 2 Then

            Dim GrdExt As Extents3d = New Extents3d
            Dim PlnArA As Double
            Dim PlnLen As Double

            Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BlkTab As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Using PlnRes As Polyline = New Polyline(WrkGrd.Rows.Count)
                    ' There is one vertex per grid row, starting at the POB, so row i becomes
                    ' vertex i.
                    For CouInd As Int32 = 0 To WrkGrd.Rows.Count - 1
                        Dim EasVal As Double = WrkGrd(4, CouInd).Value
                        Dim NorVal As Double = WrkGrd(3, CouInd).Value
                        Dim BulVal As Double = 0
                        ' A grid row's bulge describes the course that arrives at that row's
                        ' point, while a polyline vertex's bulge describes the segment that leaves
                        ' it. Vertex i therefore takes the bulge of row i+1. The last vertex keeps
                        ' 0, and blank bulge cells also give a straight segment.
                        If CouInd < WrkGrd.RowCount - 1 AndAlso WrkGrd(2, CouInd + 1).Value.ToString.Length > 0 Then
                            BulVal = WrkGrd(2, CouInd + 1).Value
                        End If
                        Dim WrkCor As Point2d = New Point2d(EasVal, NorVal)
                        PlnRes.AddVertexAt(CouInd, WrkCor, BulVal, 0, 0)
                    Next
                    ' The polyline is added to model space and registered with the transaction
                    ' before commit; it is left open, so the closing course appears only if the
                    ' description returns to the start.
                    BlkTab.AppendEntity(PlnRes)
                    DbsTrn.AddNewlyCreatedDBObject(PlnRes, True)
                    ' Extents, area and length are read while the entity is still open in the
                    ' transaction, then used after commit for the zoom and the command-line
                    ' report.
                    GrdExt = PlnRes.GeometricExtents
                    PlnArA = PlnRes.Area
                    PlnLen = PlnRes.Length
                End Using
                DbsTrn.Commit()
            End Using

            ZoomWindow(ActEdt, GrdExt.MinPoint, GrdExt.MaxPoint, 0.05)
            EchoString(ActEdt, "DS> Polyline Drawn, Area: " & PlnArA.ToString("0.000") _
                       & ", Length: " & PlnLen.ToString("0.000"), True)
            DoEvents()

        End If

    End Sub

    ' Private Sub DisBro_Click (Handles) DisBro.Click

    Private Sub DisBro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DisBro.Click
        DesTxt.SendToBrowser()
    End Sub

    ' Private Sub MainForm_FormClosing (Handles) MyBase.FormClosing

    Private Sub MainForm_FormClosing(ByVal sender As Object, _
                                     ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Remembers the left panel width under ObjKey; MainForm_Load reads it back into
        ' SplitterDistance.
        RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
    End Sub

    ' Private Sub MainForm_KeyDown (Handles) MyBase.KeyDown

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    ' Private Sub MainForm_Load (Handles) MyBase.Load

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The theme and caption prefix are applied before DiaCap is captured at the end, so the
        ' stored caption already includes "MapWorks ".
        If ActEdt.DarkTheme Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' The current panel width is the default when no value has been saved yet.
        SplCon.SplitterDistance = RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
        LftLyo.Dock = DockStyle.Fill
        RgtLyo.Dock = DockStyle.Fill
        DesTxt.ReadOnly = True
        Me.KeyPreview = True
        FormatGrid()
        ' FormatGrid runs before any other handler, so row 0 exists with the default POB
        ' coordinates.
        DiaCap = Me.Text
    End Sub

    ' Private Sub PikPnt_Click (Handles) PikPnt.Click

    Private Sub PikPnt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PikPnt.Click

        Dim CurOsm As Short
        Dim PntOsn As PromptPointOptions
        Dim PntRes As PromptPointResult
        Dim PtrPnt As Point3d

        ' The form is hidden so the user can pick in the drawing, and shown again at the end
        ' whether or not a point was picked.
        Me.Hide()

        ' The user's OSMODE is saved and restored after the prompt, so forcing the endpoint snap
        ' does not persist.
        CurOsm = Application.GetSystemVariable("OSMODE")
        EchoString(ActEdt, "DS> Osnap set to EndPoint ...", True)
        Application.SetSystemVariable("OSMODE", 1)

        PntOsn = New PromptPointOptions(vbNewLine & "DS> Starting Point: ")
        PntOsn.AllowNone = False
        PntRes = ActEdt.GetPoint(PntOsn)

        If PntRes.Status = PromptStatus.OK Then
            PtrPnt = PntRes.Value
            ' Only the POB row is changed: northing from Y and easting from X, matching the column
            ' order CalcGrid reads.
            WrkGrd(3, 0).Value = PtrPnt.Y
            WrkGrd(4, 0).Value = PtrPnt.X
            ' If course rows already exist, they are recalculated from the new start point.
            If WrkGrd.RowCount > 1 Then CalcGrid()
        End If

        Application.SetSystemVariable("OSMODE", CurOsm)
        Me.Show()

    End Sub

    ' Private Sub PrcTxt_Click (Handles) PrcTxt.Click

    Private Sub PrcTxt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrcTxt.Click

        ' Words that mark a line as a curve course; if none appears, the row's bulge cell is
        ' shaded and CellEnter will not open the curve panel for it.
        Dim DaoChk As List(Of String) = New List(Of String)({"CHORD", "CURVE", "RADIUS"})
        Dim BegChr As Int16 = 0
        Dim StaCor As Point3d
        Dim PrvCor As Point3d
        Dim NxtCor As Point3d
        Dim GetDls As List(Of Point3d)
        Dim FndOne As Boolean

        ' DataEval works on uppercase text, so every keyword check in this method compares
        ' uppercase words.
        DesTxt.Text = DataEval(DesRaw.Text.ToUpper)

        ' An empty result, for example text with no recognisable courses, leaves the grid and
        ' DesTxt formatting untouched.
        If DesTxt.Text.Length > 1 Then

            ' FormatPage clears the old highlights before new ones are applied. FormatGrid resets
            ' row 0 to 5000 N / 10000 E, so each reprocess starts from that default point, not a
            ' previously picked one.
            FormatPage()
            FormatGrid()

#Region " Process Courses "

            ' Offset of the current line's first character within DesTxt.Text; it is advanced
            ' after every line, including blank ones.
            BegChr = 0
            GetDls = New List(Of Point3d)
            ' Running point list used only to find the incoming tangent for curves given by arc
            ' length; it starts at the POB.
            StaCor = New Point3d(WrkGrd(4, 0).Value, WrkGrd(3, 0).Value, 0)
            GetDls.Add(StaCor)

            For Each SetLin As String In DesTxt.Lines

                If IsValid(SetLin) Then

                    ' OrgStr keeps the trimmed line as shown, so positions can be mapped back
                    ' after spaces are inserted into PasStr.
                    Dim PasStr As String = SetLin
                    PasStr = StripDouble(PasStr).Trim
                    Dim OrgStr As String = PasStr
                    ' A space is inserted between N or S and a following digit, so "N45" scans as
                    ' the words "N" and "45" and the direction letter can match NorLst.
                    For I As Integer = 0 To 9
                        PasStr = PasStr.Replace("N" & I.ToString, "N " & I.ToString)
                        PasStr = PasStr.Replace("S" & I.ToString, "S " & I.ToString)
                    Next
                    ' The trailing space makes the scan below close the last word as well.
                    PasStr &= " "
                    Dim TxtWrd As String = ""
                    Dim TxtChr As String
                    Dim TxtWri As New WordIndex
                    Dim TxtWrl As New List(Of WordIndex)
                    ' OrgPos walks OrgStr in step with PasStr, and ShfCnt counts the characters
                    ' that exist only in PasStr. For "N10 E", PasStr is "N 10 E "; the inserted
                    ' space sets ShfCnt to 1, so "N" gets WrdBeg 0 and WrdEnd 1, and "10" gets
                    ' WrdBeg 1 and WrdEnd 4.
                    Dim OrgPos As Int32 = 0
                    Dim ShfCnt As Int32 = 0
                    For CouInd As Int32 = 1 To PasStr.Length
                        TxtChr = PasStr.Substring(CouInd - 1, 1)
                        If OrgPos >= OrgStr.Length OrElse OrgStr.Substring(OrgPos, 1) = TxtChr Then
                            OrgPos += 1
                        Else
                            ShfCnt += 1
                        End If
                        ' Each space closes a word, so runs of spaces produce empty words; they
                        ' match none of the keyword lists.
                        If TxtChr = " " Then
                            TxtWri.WrdStr = TxtWrd.Replace(";", "")
                            TxtWri.WrdEnd = CouInd - ShfCnt
                            TxtWri.WrdLen = TxtWrd.Length
                            ' WordIndex is a structure, so Add stores a copy, and reusing TxtWri
                            ' for the next word does not change entries already in the list.
                            TxtWrl.Add(TxtWri)
                            TxtWri.WrdBeg = CouInd - ShfCnt
                            TxtWri.WrdEnd = 0
                            TxtWrd = ""
                        Else
                            TxtWrd &= TxtChr
                        End If
                    Next

                    ' Records whether any curve keyword occurs anywhere on the line.
                    FndOne = False
                    For Each ChkItm As WordIndex In TxtWrl
                        If DaoChk.Contains(ChkItm.WrdStr) Then
                            FndOne = True
                            Exit For
                        End If
                    Next

                    ' Spelled-out unit words (DataEval expands "DEG." and similar abbreviations
                    ' into them) are removed. This leaves "N 45 DEGREES 30 MINUTES E" as
                    ' consecutive words N, 45, 30, E that can be joined into one bearing.
                    Dim GetDel As List(Of Int32) = New List(Of Int32)
                    Dim DivLst As List(Of String) = New List(Of String)({"DEGREES", "MINUTES", "SECONDS"})
                    For I As Int32 = 0 To TxtWrl.Count - 1
                        If DivLst.Contains(TxtWrl(I).WrdStr) Then GetDel.Add(I)
                    Next : DeleteItems(TxtWrl, GetDel)

                    ' Index 0 of each line is its leading THENCE, so the later "> 0" checks also
                    ' mean "found".
                    Dim BrgBeg As Int16 = -1
                    Dim BrgEnd As Int16 = -1
                    Dim BrgVal As String = ""
                    Dim DisBeg As Int16 = -1
                    Dim DisVal As String = ""

                    Dim NorLst As List(Of String) = New List(Of String)({"N", "NORTH", "S", "SOUTH"})
                    Dim EasLst As List(Of String) = New List(Of String)({"E", "EAST", "W", "WEST"})
                    ' The bearing starts at the first N/S word and ends at the first E/W word
                    ' after it. The distance is the first numeric word containing a decimal point
                    ' after that, so "100" alone is not taken but "100.00" is.
                    For I As Int32 = 0 To TxtWrl.Count - 1
                        If NorLst.Contains(TxtWrl(I).WrdStr) Then
                            If BrgBeg = -1 Then BrgBeg = I
                        ElseIf EasLst.Contains(TxtWrl(I).WrdStr) Then
                            If BrgBeg > -1 AndAlso BrgEnd = -1 Then BrgEnd = I
                        ElseIf IsNumeric(TxtWrl(I).WrdStr) AndAlso TxtWrl(I).WrdStr.Contains(".") Then
                            If BrgEnd > -1 AndAlso I > BrgEnd AndAlso DisBeg = -1 Then DisBeg = I
                        End If
                    Next

                    If BrgBeg > 0 And BrgEnd > 0 And DisBeg > 0 Then
                        For I As Int32 = BrgBeg To BrgEnd
                            ' The list indexer returns a copy of the structure, so the padded word
                            ' must be written back to take effect. A lone "0" becomes "00" to keep
                            ' two degree digits, as in "N 0 30 15 E" giving "N003015E".
                            Dim BrgWri = TxtWrl(I)
                            If BrgWri.WrdStr = "0" Then BrgWri.WrdStr = "00"
                            TxtWrl(I) = BrgWri
                        Next
                        ' The words are joined with no separator, then spelled-out directions and
                        ' degree, minute and second marks are stripped. For example, "N 45° 30'
                        ' 15" E" becomes "N453015E".
                        BrgVal = JoinItems(TxtWrl, BrgBeg, BrgEnd)
                        BrgVal = BrgVal.Replace("NORTH", "N").Replace("SOUTH", "S")
                        BrgVal = BrgVal.Replace("°", "").Replace("'", "").Replace("’", "").Replace("""", "")
                        BrgVal = BrgVal.Replace("EAST", "E").Replace("WEST", "W")
                        DesTxt.SetBackColor(BegChr + TxtWrl(BrgBeg).WrdBeg, _
                                            BegChr + TxtWrl(BrgEnd).WrdEnd, _
                                            Color.Yellow)
                    End If

                    If DisBeg > 0 Then
                        DisVal = TxtWrl(DisBeg).WrdStr
                        DesTxt.SetBackColor(BegChr + TxtWrl(DisBeg).WrdBeg, _
                                            BegChr + TxtWrl(DisBeg).WrdEnd, _
                                            Color.Yellow)
                    End If

                    ' An empty BulVal puts a blank cell in column 2 instead of a number.
                    Dim BulVal As String = ""
                    If FndOne Then
                        Dim GotBul As Boolean = False
                        ' Each pair holds the keyword's index and the index of the next word other
                        ' than OF, TO or THE. "RADIUS OF 500.00" gives the RADIUS index and the
                        ' index of "500.00".
                        Dim ValCur As Int16Pair = WordFindFrag(TxtWrl, "CURVE")
                        Dim ValRad As Int16Pair = WordFindFrag(TxtWrl, "RADIUS")
                        ' With a radius and an already parsed bearing and distance, those values
                        ' are taken as the chord, and the bulge is solved from chord and radius.
                        If ValRad.Item1 > -1 AndAlso ValRad.Item2 > -1 Then
                            Dim RadDis As Double = TxtWrl(ValRad.Item2).WrdStr.ToDouble
                            If IsValid(BrgVal) AndAlso IsValid(DisVal) Then
                                DesTxt.SetBackColor(BegChr + TxtWrl(ValRad.Item1).WrdBeg, _
                                                    BegChr + TxtWrl(ValRad.Item2).WrdEnd, _
                                                    Color.LightCyan)
                                Dim BrgAzi As Double = If(BrgVal.Length > 6, Brg2Az(BrgVal.Substring(1, 2) & "." & BrgVal.Substring(3, 4)), 0.0)
                                BulVal = New GenCurve("CR", DisVal.ToDouble, RadDis).BulFac.ToString
                                If ValCur.Item2 > -1 Then
                                    DesTxt.SetBackColor(BegChr + TxtWrl(ValCur.Item1).WrdBeg, _
                                                        BegChr + TxtWrl(ValCur.Item2).WrdEnd, _
                                                        Color.PaleGreen)
                                    ' The first word after CURVE decides the direction. DataEval
                                    ' already shortened "CURVE TURNING" to "CURVE", so "CURVE TO
                                    ' THE RIGHT" yields "RIGHT", and a word starting with "R"
                                    ' sends the bulge through Inverted.
                                    BulVal = IIf(TxtWrl(ValCur.Item2).WrdStr.Substring(0, 1) = "R", _
                                                 Inverted(BulVal.ToDouble).ToString, BulVal)
                                End If
                                GotBul = True
                            Else
                                ' With no chord given, an arc DISTANCE or LENGTH value plus LEFT
                                ' or RIGHT is needed to build the chord from the previous course.
                                Dim ValDis As Int16Pair = WordFindFrag(TxtWrl, "DISTANCE")
                                If ValDis.Item1 = -1 Then ValDis = WordFindFrag(TxtWrl, "LENGTH")
                                If ValDis.Item1 > -1 AndAlso ValDis.Item2 > -1 Then
                                    Dim ArcLen As Double = TxtWrl(ValDis.Item2).WrdStr.ToDouble
                                    If ArcLen > 0 Then
                                        Dim ValLef As Int16Pair = WordFindFrag(TxtWrl, "LEFT")
                                        Dim ValRig As Int16Pair = WordFindFrag(TxtWrl, "RIGHT")
                                        If ValLef.Item1 > -1 OrElse ValRig.Item1 > -1 Then
                                            ' The curve is taken as tangent to the previous
                                            ' course, which needs at least two points in GetDls.
                                            If GetDls.Count > 1 Then
                                                ' The central angle in radians is arc length over
                                                ' radius, and tan(delta/4) is the polyline bulge
                                                ' magnitude. For arc 100 and radius 100, delta is 1
                                                ' rad (about 57.2958°) and the bulge is tan(0.25),
                                                ' about 0.2553.
                                                Dim CrvDel As Double = ArcLen / RadDis
                                                Dim CurY4 As Double = Math.Tan(CrvDel / 4)
                                                PrvCor = GetDls(GetDls.Count - 1)
                                                Dim TanBrg As Double = Azimuth(GetDls(GetDls.Count - 2), PrvCor)
                                                ' The centre lies perpendicular to the incoming
                                                ' tangent: +90 for a right curve, +270 for a left
                                                ' one. The end point is found by rotating the
                                                ' centre-to-start azimuth by the central angle in
                                                ' the same sense.
                                                Dim CurBrg As Double = IIf(ValRig.Item1 > 0, TanBrg + 90, TanBrg + 270)
                                                Dim CurCnt As Point3d = PntPolar(PrvCor, CurBrg, RadDis)
                                                Dim CrvBrg As Double = Azimuth(CurCnt, PrvCor)
                                                Dim NxtBrg As Double = IIf(ValRig.Item1 > 0, _
                                                                           CrvBrg + ToDegrees(CrvDel), _
                                                                           CrvBrg - ToDegrees(CrvDel))
                                                NxtCor = PntPolar(CurCnt, NxtBrg, RadDis)
                                                ' The arc is replaced by its chord in the bearing
                                                ' and distance columns, so CalcGrid traverses chords
                                                ' while the bulge lets DrwRes draw the arc. With arc
                                                ' 100 and radius 100, the chord is 2*100*sin(0.5),
                                                ' about 95.89.
                                                BrgVal = FmtBearing(Azimuth(PrvCor, NxtCor), 0, 2)
                                                DisVal = Distance(PrvCor, NxtCor).ToString("0.00")
                                                BulVal = IIf(ValRig.Item1 > 0, _
                                                             Inverted(CurY4).ToString, _
                                                             CurY4.ToString)
                                                If ValCur.Item1 > -1 AndAlso ValCur.Item2 > -1 Then
                                                    DesTxt.SetBackColor(BegChr + TxtWrl(ValCur.Item1).WrdBeg, _
                                                                        BegChr + TxtWrl(ValCur.Item2).WrdEnd, _
                                                                        Color.PaleGreen)
                                                End If
                                                DesTxt.SetBackColor(BegChr + TxtWrl(ValRad.Item1).WrdBeg, _
                                                                    BegChr + TxtWrl(ValRad.Item2).WrdEnd, _
                                                                    Color.PaleGreen)
                                                DesTxt.SetBackColor(BegChr + TxtWrl(ValDis.Item1).WrdBeg, _
                                                                    BegChr + TxtWrl(ValDis.Item2).WrdEnd, _
                                                                    Color.PaleGreen)
                                                GotBul = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' A curve line whose bulge could not be worked out is treated like a
                        ' straight course, so its bulge cell is shaded below.
                        FndOne = GotBul
                    End If

                    Dim PasDes As String = ""
                    Dim AddLst As List(Of String) = New List(Of String)({"A", "AN", "THE"})
                    ' The search runs backwards so the last "TO" on the line is used. A "TO" right
                    ' after CURVE belongs to the curve wording, and one leading article is
                    ' skipped, so "... FEET TO AN IRON PIN" gives "IRON PIN".
                    For I As Int32 = TxtWrl.Count - 1 To 0 Step -1
                        TxtWri = TxtWrl(I)
                        If TxtWri.WrdStr = "TO" AndAlso TxtWrl(I - 1).WrdStr <> "CURVE" Then
                            Dim DesSta As Int32 = I + 1
                            If AddLst.Contains(TxtWrl(DesSta).WrdStr) Then DesSta += 1
                            PasDes = JoinItems(TxtWrl, DesSta, TxtWrl.Count - 1, " ")
                            ' The end offset is reduced by one so the highlight stops before the
                            ' trailing space included in WrdEnd.
                            DesTxt.SetBackColor(BegChr + TxtWrl(DesSta).WrdBeg, _
                                                BegChr + TxtWrl(TxtWrl.Count - 1).WrdEnd - 1, _
                                                Color.Gainsboro)
                            Exit For
                        End If
                    Next

                    ' Hyphens are removed, so "N45-30-15E" reaches Brg2Az as "N453015E".
                    BrgVal = BrgVal.Replace("-", "")
                    WrkGrd.Rows.Add(BrgVal, DisVal.ToDouble, IIf(IsValid(BulVal), BulVal.ToDouble, ""), "", "", PasDes)
                    ' Shading the bulge cell marks the row as non-curve; CellEnter checks this
                    ' colour before enabling the curve panel.
                    If Not FndOne Then WrkGrd(2, WrkGrd.Rows.Count - 1).Style.BackColor = Color.LightGray

                    ' Only rows with both a bearing and a distance advance the running point, so
                    ' later tangent lookups skip unparsed lines.
                    If IsValid(BrgVal) AndAlso IsValid(DisVal) Then
                        Dim RefAzi As Double = Brg2Az(BrgVal)
                        Dim RefExt As Double = DisVal.ToDouble
                        StaCor = PntPolar(StaCor, RefAzi, RefExt)
                        GetDls.Add(StaCor)
                    End If

                    DoEvents()

                End If

                ' The +1 counts the line break between lines, keeping BegChr aligned with
                ' character positions in DesTxt.Text.
                BegChr += SetLin.Length + 1

            Next

#End Region

            ' Coordinates are calculated only after every row exists. Clearing the selection and
            ' the current cell stops the last highlight or an auto-selected bulge cell from
            ' staying active.
            CalcGrid()
            WrkGrd.CurrentCell = Nothing
            DesTxt.SelectionStart = 0
            DesTxt.SelectionLength = 0
            DesTxt.BackColor = SystemColors.Window
            TabCon.SelectTab(1)

        End If

    End Sub

    ' Private Sub WrkGrd_CellEnter (Handles) WrkGrd.CellEnter

    Private Sub WrkGrd_CellEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) _
        Handles WrkGrd.CellEnter
        Dim UnoCon As Boolean = False
        ' Only bulge cells of course rows load the curve panel; the POB row and other columns
        ' leave it disabled.
        If e.RowIndex > 0 AndAlso e.ColumnIndex = 2 Then
            CmdLst.SelectedIndex = -1
            FAL.Text = ""
            FBF.Text = ""
            FCL.Text = ""
            FDA.Text = ""
            FED.Text = ""
            FMO.Text = ""
            FRD.Text = ""
            FTD.Text = ""
            ' Shaded cells belong to non-curve rows, so they leave UnoCon false and the curve
            ' panel disabled.
            If WrkGrd(2, e.RowIndex).Style.BackColor <> Color.LightGray Then
                Dim TstBul As Double = WrkGrd(2, e.RowIndex).Value.ToString.ToDouble
                ' A zero bulge has no curve to describe, but the panel is still enabled so a curve
                ' can be solved into the cell.
                If Not TstBul.Equals(0) Then
                    ' The chord is the distance between this row's point and the previous row's
                    ' point, so columns 3 and 4 must be up to date from CalcGrid.
                    Dim BegCor As Point3d = GridPoint(e.RowIndex - 1)
                    Dim EndCor As Point3d = GridPoint(e.RowIndex - 0)
                    Dim CorDis As Double = Distance(BegCor, EndCor)
                    Dim BulCur As GenCurve = New GenCurve("BC", TstBul, CorDis)
                    If BulCur.CrvSol Then
                        FAL.Text = BulCur.ArcLen.ToString("N8")
                        FBF.Text = BulCur.BulFac.ToString("N8")
                        FCL.Text = BulCur.ChdDis.ToString("N8")
                        FDA.Text = BulCur.TotDeg.ToString("N8")
                        FED.Text = BulCur.ExtDis.ToString("N8")
                        FMO.Text = BulCur.MidOrd.ToString("N8")
                        FRD.Text = BulCur.Radius.ToString("N8")
                        FTD.Text = BulCur.TanLen.ToString("N8")
                    End If
                End If
                UnoCon = True
            End If
        End If
        ' Enabled is set on every cell entry, so moving to any other cell disables the curve panel
        ' again.
        CrvLyo.Enabled = UnoCon
        WrkGrd.Refresh()
    End Sub

    ' Private Sub ResBro_Click (Handles) ResBro.Click

    Private Sub ResBro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResBro.Click
        WrkGrd.SendToBrowser()
    End Sub

    ' Private Sub ResCpy_Click (Handles) ResCpy.Click

    Private Sub ResCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResCpy.Click
        WrkGrd.SendToClipboard()
    End Sub

    ' Private Sub ResExl_Click (Handles) ResExl.Click

    Private Sub ResExl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResExl.Click
        WrkGrd.SendToExcel(True)
    End Sub

    ' Private Sub ResSav_Click (Handles) ResSav.Click

    Private Sub ResSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResSav.Click
        WrkGrd.SendToFile()
    End Sub

    ' Private Sub ResTbl_Click (Handles) ResTbl.Click

    Private Sub ResTbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResTbl.Click
        WrkGrd.SendToTable()
    End Sub

    ' Private Sub ResWrd_Click (Handles) ResWrd.Click

    Private Sub ResWrd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResWrd.Click
        WrkGrd.SendToWord(True)
    End Sub

    ' Private Sub SclDis_Click (Handles) SclDis.Click

    Private Sub SclDis_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SclDis.Click

        Dim SclMsg As String = ""
        SclMsg &= "Enter a code and factor to apply to the distances shown in the grid." & vbNewLine & vbNewLine
        SclMsg &= "Examples Below:" & vbNewLine
        SclMsg &= "+ 0.0001 (Add 0.0001)" & vbNewLine
        SclMsg &= "- 0.0001 (Subtract 0.0001)" & vbNewLine
        SclMsg &= "* 3.2808 (Multiply by 3.2808)" & vbNewLine
        SclMsg &= "/ 0.3048 (Divide by 0.3048)" & vbNewLine
        SclMsg &= vbNewLine
        SclMsg &= "After applying factors be sure to recalculate!" & vbNewLine & vbNewLine

        ' The last applied factor is offered again; "* 1.0" is both the default and the value
        ' treated as "no change".
        Dim CurFac As String = RegGetValue("MapWorks", ObjKey, "AppFac", "* 1.0")
        Dim NewFac As String = InputWindow(SclMsg, "Factor Distances", CurFac, Center(WindowsRect(ActEdt)))

        If NewFac.Length > 0 AndAlso NewFac <> "* 1.0" Then

            CurFac = NewFac
            ' The input must be exactly an operator and a number separated by one space, such as
            ' "* 3.2808"; any other token count does nothing and saves nothing.
            Dim SetFac = New List(Of String)(CurFac.Trim.Split(" "))

            If SetFac.Count = 2 Then
                ' Starts at row 1 so the POB row is left alone, and skips rows whose distance cell
                ' is empty.
                For CouInd As Int32 = 1 To WrkGrd.Rows.Count - 1
                    If WrkGrd(1, CouInd).Value.ToString.Length > 0 Then
                        Dim SclOpr As Double = SetFac(1).ToDouble
                        Dim SclVal As Double = WrkGrd(1, CouInd).Value
                        ' An operator other than + - * / leaves each distance unchanged, but it is
                        ' still written back and the factor is still saved.
                        Select Case SetFac(0)
                            Case "+" : SclVal += SclOpr
                            Case "-" : SclVal -= SclOpr
                            Case "*" : SclVal *= SclOpr
                            Case "/" : SclVal /= SclOpr
                        End Select
                        WrkGrd(1, CouInd).Value = SclVal
                    End If
                Next
                ' Only the distances change here; coordinates stay as they were until CalcGrid is
                ' run.
                RegPutValue("MapWorks", ObjKey, "AppFac", CurFac)
            End If

        End If

    End Sub

    ' Private Sub ShoHlp_Click (Handles) ShoHlp.Click

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ActEdt.ShowHelp(ObjKey)
    End Sub

#End Region

#Region " Private Worker Functions "

    ' Private Sub CalcGrid()

    Private Sub CalcGrid()

        Dim BrgStr As String
        Dim DisStr As String
        Dim DisPer As Double
        Dim DisTot As Double
        Dim AziRes As Double
        ' The traverse starts from row 0, whose coordinates come from FormatGrid or PikPnt.
        Dim StaNor As Double = WrkGrd.Rows(0).Cells(3).Value
        Dim StaEas As Double = WrkGrd.Rows(0).Cells(4).Value
        Dim StaCor As Point3d = New Point3d(StaEas, StaNor, 0)
        Dim CurCor As Point3d = StaCor

        For RowInd As Int32 = 1 To WrkGrd.Rows.Count - 1
            BrgStr = WrkGrd(0, RowInd).Value
            DisStr = WrkGrd(1, RowInd).Value
            ' A row without both bearing and distance repeats the previous point, so its
            ' coordinates match the row above.
            If IsValid(BrgStr) And IsValid(DisStr) Then
                AziRes = Brg2Az(BrgStr)
                DisPer = DisStr.ToDouble
                CurCor = PntPolar(CurCor, AziRes, DisPer)
                DisTot += DisPer
            End If
            ' Northing and easting are written for every course row, overwriting anything typed
            ' into those columns.
            WrkGrd(3, RowInd).Value = CurCor.Y
            WrkGrd(4, RowInd).Value = CurCor.X
        Next

        ' Misclosure is reported as absolute north and east differences and as the direction from
        ' the computed end back to the start.
        CloNor.Text = Format(Math.Abs(CurCor.Y - StaCor.Y), "0.0000")
        CloEas.Text = Format(Math.Abs(Math.Abs(CurCor.X - StaCor.X)), "0.0000")
        CloAzi.Text = FmtDmsAng(Azimuth(CurCor, StaCor), 0)
        Dim CloDis As Double = Distance(CurCor, StaCor)
        If CloDis > 0 Then
            ' Precision is total length divided by closure error. For 1000.00 of courses and 0.01
            ' error, the ratio is 100,000, shown as "1/100,000"; above one million it is capped,
            ' and zero error shows "1/Infinity".
            Dim ClsRat As Double = DisTot / CloDis
            If ClsRat > 1000000 Then
                CloRat.Text = "1/1,000,000+"
            Else
                CloRat.Text = "1/" & Format(ClsRat, "#,###")
            End If
        Else
            CloRat.Text = "1/Infinity"
        End If
        CloErr.Text = Format(CloDis, "0.0000")
        ' Me. is needed because the local CloDis above shadows the form control of the same name.
        Me.CloDis.Text = Format(DisTot, "0.000")

    End Sub

    ' Private Function DataEval(ByVal ParTxt As String) As String

    Private Function DataEval(ByVal ParTxt As String) As String

        Dim ParFin As String = ""

        ' Text containing THENCE is cut into courses at each THENCE. Otherwise each input line is
        ' treated as one course and given its own THENCE.
        If ParTxt.Contains("THENCE") Then

            ParTxt = ParTxt.Replace(vbNewLine, vbNewLine)
            ' Connecting phrases are reduced to bare keywords so the word scan in PrcTxt finds
            ' CURVE, RADIUS and TO without extra words in between.
            ParTxt = ParTxt.Replace("THENCE CONTINUE", "THENCE")
            ParTxt = ParTxt.Replace("THENCE RUN", "THENCE")
            ParTxt = ParTxt.Replace("CURVE TURNING", "CURVE")
            ParTxt = ParTxt.Replace("RIGHT OF WAY", "ROW")
            ParTxt = ParTxt.Replace("AND RUNNING", "")
            ParTxt = ParTxt.Replace("(", "")
            ParTxt = ParTxt.Replace(")", "")
            ParTxt = ParTxt.Replace(",", "")
            ' Line feeds and tabs become spaces, and a semicolon followed by a space then starts a
            ' new line. Courses are therefore split on semicolons and THENCE, not on the original
            ' line breaks.
            ParTxt = ParTxt.Replace(vbLf, " ")
            ParTxt = ParTxt.Replace(vbTab, " ")
            ParTxt = ParTxt.Replace(Chr(147), Chr(34))
            ParTxt = ParTxt.Replace(Chr(148), Chr(34))
            ParTxt = ParTxt.Replace("; ", ";" & vbNewLine)

            ParTxt = ParTxt.Replace("%%d", "°")
            ParTxt = ParTxt.Replace("º", "°")
            ParTxt = ParTxt.Replace("DEG.", "DEGREES")
            ParTxt = ParTxt.Replace("MIN.", "MINUTES")
            ParTxt = ParTxt.Replace("SEC.", "SECONDS")
            ' Single-digit degrees are padded to two digits, so " 5°" becomes " 05°", keeping the
            ' degree part of a joined bearing two digits wide.
            For I As Integer = 0 To 9
                ParTxt = ParTxt.Replace(" " & I.ToString & "°", " 0" & I.ToString & "°")
            Next
            ' Numbered items like "12. " become THENCE. The count runs downward so "12. " is
            ' replaced whole before the loop reaches "2. ", which would otherwise match its tail
            ' and leave a stray "1".
            For I As Integer = 99 To 1 Step -1
                ParTxt = ParTxt.Replace(I.ToString & ". ", "THENCE ")
            Next
            ParTxt = ParTxt.StripDouble

            Dim ParDao As List(Of String) = New List(Of String)
            ' If no line break remains, one is inserted before every THENCE so each course ends up
            ' on its own line.
            If Not ParTxt.Contains(vbNewLine) Then ParTxt = ParTxt.Replace("THENCE", vbNewLine & "THENCE")
            Dim ParSet As List(Of String) = New List(Of String)(ParTxt.Split(vbCrLf))

            ' Only trimmed lines that start with THENCE are kept, so any preamble before the first
            ' course is dropped.
            For Each SetLin As String In ParSet
                If SetLin.Trim.StartsWith("THENCE") Then
                    ParDao.Add(SetLin.Trim)
                End If
            Next

            ParFin = Joined(ParDao, vbNewLine)

        Else

            ParTxt = ParTxt.Replace("COURSE:", "")
            ParTxt = ParTxt.Replace(vbTab, " ")

            ' The separator is chosen from the text itself, with CR preferred over LF. Text with
            ' neither gives ParFin nothing to build from.
            Dim StrCrt As String = ""
            If ParTxt.Contains(vbCr) Then
                StrCrt = vbCr
            ElseIf ParTxt.Contains(vbLf) Then
                StrCrt = vbLf
            End If

            If IsValid(StrCrt) Then
                ' Trailing separators are removed first, so a final line break does not produce an
                ' empty "THENCE" course.
                Do While ParTxt.EndsWith(StrCrt)
                    ParTxt = ParTxt.Substring(0, ParTxt.Length - StrCrt.Length)
                Loop

                Dim ParSet As List(Of String) = New List(Of String)(ParTxt.Split(StrCrt))

                For Each SetStr As String In ParSet
                    ParFin &= "THENCE " & SetStr & vbLf
                Next
            End If

            ParFin = ParFin.StripDouble

        End If

        Return ParFin

    End Function

    ' Private Function GridPoint(ByVal RowInd As Int32) As Point3d

    Private Function GridPoint(ByVal RowInd As Int32) As Point3d
        ' Gives the row's point as (easting, northing), the same axis order CalcGrid and DrwRes
        ' use.
        Dim StaNor As Double = WrkGrd.Rows(RowInd).Cells(3).Value
        Dim StaEas As Double = WrkGrd.Rows(RowInd).Cells(4).Value
        Return New Point3d(StaEas, StaNor, 0)
    End Function

#End Region

#Region " Private Support Functions "

    ' Private Sub FormatGrid()

    Private Sub FormatGrid()
        ' The grid is left with only the POB row at 5000 N, 10000 E; PrcTxt adds course rows after
        ' it.
        WrkGrd.Rows.Clear()
        WrkGrd.Rows.Add(Nothing, Nothing, Nothing, 5000.0, 10000.0, "POB")
        ' The POB's bearing, distance and bulge cells are shaded, which CellEnter reads as "no
        ' curve".
        For I As Integer = 0 To 2
            WrkGrd(I, WrkGrd.Rows.Count - 1).Style.BackColor = Color.LightGray
        Next
    End Sub

    ' Private Sub FormatPage()

    Private Sub FormatPage()

        DesTxt.BulletIndent = 20
        DesTxt.SelectionStart = 0
        ' Selecting up to MaxLength covers the whole text, so the colour, background and bullet
        ' settings reset every line before the selection is collapsed again.
        DesTxt.SelectionLength = DesTxt.MaxLength
        DesTxt.SelectionColor = Color.Black
        DesTxt.SelectionBackColor = Color.White
        DesTxt.SelectionBullet = True
        DesTxt.SelectionStart = 0
        DesTxt.SelectionLength = 0

    End Sub

    ' Private Function WordFindFrag() As Int16Pair

    Private Function WordFindFrag(ByRef WrdLst As List(Of WordIndex), ByVal FndStr As String) As Int16Pair
        ' Item1 is set to the first match; the loop then stops at the next word not in SkpLst and
        ' stores it in Item2. If no such word follows, Item2 stays -1, and both stay -1 when
        ' FndStr is absent.
        Dim FndPai As New Int16Pair With {.Item1 = -1, .Item2 = -1}
        Dim SkpLst As List(Of String) = New List(Of String)({"OF", "TO", "THE"})
        For I As Int32 = 0 To WrdLst.Count - 1
            If WrdLst(I).WrdStr = FndStr Then
                FndPai.Item1 = I
            ElseIf FndPai.Item1 > -1 AndAlso Not SkpLst.Contains(WrdLst(I).WrdStr) Then
                FndPai.Item2 = I
                Exit For
            End If
        Next
        Return FndPai
    End Function

    ' Private Sub DeleteItems()

    Private Sub DeleteItems(ByRef WrdLst As List(Of WordIndex), ByVal DelLst As List(Of Int32))
        ' Removing from the highest index down keeps the lower indices valid. For [2, 5], item 5
        ' goes first, then item 2. DelLst must arrive in ascending order and is reversed in place.
        DelLst.Reverse()
        For Each DelItm As Int32 In DelLst
            WrdLst.RemoveAt(DelItm)
        Next
    End Sub

    ' Private Function JoinItems() As String

    Private Function JoinItems(ByRef WrdLst As List(Of WordIndex), _
                               ByVal BegInd As Int32, _
                               ByVal EndInd As Int32, _
                               Optional ByVal SepChr As String = "") As String
        Dim RtnStr As String = ""
        For I As Int32 = BegInd To EndInd
            ' The separator is added only once RtnStr has text, so there is no leading separator
            ' and empty leading words add none. The end index is inclusive.
            RtnStr &= IIf(IsValid(RtnStr), SepChr, "")
            RtnStr &= WrdLst(I).WrdStr
        Next
        Return RtnStr
    End Function

#End Region

End Class
