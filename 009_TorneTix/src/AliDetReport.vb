' Builds an HTML report for one drawing alignment and shows it in the form's browser control, from
' which it can be copied, saved, printed or sent to Word or Excel. Load restores the saved
' options, collects every survey point once, fills the alignment list and then selects the first
' alignment. That selection reads the alignment's polyline vertices, lifts each vertex onto a
' matching survey point's elevation and builds the sorted station/offset list. GenReport then
' renders everything from that shared state. The IsInit flag stays set until Load finishes, so
' control changes made while Load restores settings neither store options nor render.
Imports System.Text
Imports Bricscad.EditorInput

Public Class AliDetReport

    ''' <summary>
    ''' One row of the points table: station and offset relative to the alignment, plus elevation
    ''' and description; rows built from vertices use the name "None".
    ''' </summary>
    Private Structure CenPntType
        Public PntNam As String
        Public StaVal As Double
        Public ElvVal As Double
        Public OfsVal As Double
        Public DesStr As String
    End Structure
    ''' <summary>
    ''' True only until the end of MainForm_Load; GenReport and every formatting handler exit early
    ''' while it is set.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Vertices of the alignment's horizontal polyline; GenReport reads X as easting, Y as
    ''' northing, Z as elevation and a nonzero Bulge as an arc to the next vertex.
    ''' </summary>
    Private WrkDat As New List(Of Vertex3d)
    ''' <summary>
    ''' Rebuilt on each alignment selection and kept sorted by CompNode, station first and then
    ''' offset.
    ''' </summary>
    Private OfsPts As New List(Of CenPntType)
    Private AliInf As New Alignments.AlignInfo
    Private ObjKey As String = "AliDetRep"
    ''' <summary>
    ''' Every survey point in the drawing, collected once in MainForm_Load and reused for each
    ''' alignment.
    ''' </summary>
    Private WrkPts As New List(Of SurveyPoint)
    ''' <summary>
    ''' Reloads all per-alignment state for the chosen name and then redraws the report; GenReport
    ''' runs after the transaction is disposed.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        Using AcTrn = ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
            WrkDat = SupExtFigures.GetData(Alignments.GetPolyLine(AliInf.HorOid))
            ' A vertex at the same position as a survey point is handed to SetElevAbsolute with
            ' that point's elevation, so grades can follow surveyed heights.
            For I = 0 To WrkDat.Count - 1
                Dim TmpInd = PointList.IndexOf(WrkPts, WrkDat(I).Point)
                If TmpInd > -1 Then
                    SetElevAbsolute(WrkDat(I).Point, WrkPts(TmpInd).Elevation)
                End If
            Next
            ' The list is left empty whenever IncPts is unchecked, which makes GenReport skip the
            ' points table.
            OfsPts.Clear()
            If IncPts.Checked = True Then
                ' With no survey points in the drawing, the table falls back to the alignment's
                ' own vertices; otherwise it uses every survey point.
                If WrkPts.Count = 0 Then                                'ALL NODES ON POLYLINE
                    ProgressInit(ActEdt, "Evaluating:", WrkDat.Count)
                    For Each WrkVtx In WrkDat
                        Dim TmpNde As New CenPntType
                        ' Y is passed as northing and X as easting; a vertex that StationOffset
                        ' cannot project (False) is left out of the table.
                        If Alignments.StationOffset(AliInf.HorOid, WrkVtx.Point.Y, WrkVtx.Point.X, TmpNde.StaVal, TmpNde.OfsVal) Then
                            TmpNde.PntNam = "None"
                            TmpNde.ElvVal = WrkVtx.Point.Z
                            TmpNde.DesStr = "Alignment Vertex"
                            OfsPts.Add(TmpNde)
                        End If
                        ProgressBump(ActEdt)
                    Next
                    OfsPts.Sort(AddressOf CompNode)
                    ProgressStop(ActEdt)
                ElseIf WrkPts.Count > 0 Then                            'SURVEY POINTS
                    ProgressInit(ActEdt, "Evaluating:", WrkPts.Count)
                    For Each WrkPnt In WrkPts
                        Dim TmpNde As New CenPntType
                        ' Survey points that do not project onto the alignment are dropped, so
                        ' points beyond either end never appear.
                        If Alignments.StationOffset(AliInf.HorOid, WrkPnt.Northing, WrkPnt.Easting, TmpNde.StaVal, TmpNde.OfsVal) Then
                            TmpNde.PntNam = WrkPnt.Point
                            TmpNde.ElvVal = WrkPnt.Elevation
                            TmpNde.DesStr = WrkPnt.RawDescription
                            OfsPts.Add(TmpNde)
                        End If
                        ProgressBump(ActEdt)
                    Next
                    OfsPts.Sort(AddressOf CompNode)
                    ProgressStop(ActEdt)
                End If
            End If
        End Using
        GenReport()
    End Sub
    ''' <summary>
    ''' Lets the user pick the alignment in the drawing; on a valid pick, only the list text is set
    ''' and the station range is echoed.
    ''' </summary>
    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        Dim PntOpt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        PntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim PntRes = ActEdt.GetEntity(PntOpt)
        If PntRes.Status <> PromptStatus.OK Then Exit Sub
        Dim TmpOid = PntRes.ObjectId
        Using AcTrn = ActDbs.TransactionManager.StartTransaction
            Dim PikInf = Alignments.GetInfo(TmpOid)
            ' An object that is not an alignment yields an invalid HorOid and is ignored silently.
            If PikInf.HorOid.IsValid Then
                AliLst.Text = PikInf.AliNam
                EchoString(ActEdt, "DS> Alignment: " & PikInf.AliNam _
                          & " (" & PikInf.BegSta.ToString("0.00") & " > " _
                          & PikInf.EndSta.ToString("0.00") & ")", True)
            End If
        End Using
    End Sub
    Private Sub GenRep_Click(sender As Object, e As EventArgs) Handles GenRep.Click
        GenReport()
    End Sub
    ''' <summary>
    ''' Turning the option on after Load reruns the selection handler, because OfsPts is only built
    ''' while the box is checked; turning it off just disables the limit controls.
    ''' </summary>
    Private Sub IncPts_CheckedChanged(sender As Object, e As EventArgs) Handles IncPts.CheckedChanged
        IncLbl.Enabled = IncPts.Checked
        IncLim.Enabled = IncPts.Checked
        If IncPts.Checked AndAlso Not IsInit AndAlso AliLst.SelectedIndex > -1 Then
            AliLst_SelectedIndexChanged(AliLst, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Writes the layout and options under ObjKey using the same value names that MainForm_Load
    ''' reads back.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
        RegPutValue("MapWorks", ObjKey, "IncPth", IncPth.Checked)
        RegPutValue("MapWorks", ObjKey, "IncPts", IncPts.Checked)
        RegPutValue("MapWorks", ObjKey, "IncLim", IncLim.Text)
    End Sub
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
    ''' <summary>
    ''' Settings are restored while IsInit is still True, so their change handlers return without
    ''' rendering. IsInit is cleared just before index 0 is selected, and that selection produces
    ''' the first report; with no alignments, no report is drawn.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then
            Text = "MapWorks " & Text
        End If
        For Each TmpFam In System.Drawing.FontFamily.Families
            HtmFnt.Items.Add(TmpFam.Name)
        Next
        ' Falls back to the designer's current panel width when nothing is saved yet.
        SplCon.SplitterDistance = RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
        IncPth.Checked = RegGetValue("MapWorks", ObjKey, "IncPth", True)
        IncPts.Checked = RegGetValue("MapWorks", ObjKey, "IncPts", True)
        IncLim.Text = RegGetValue("MapWorks", ObjKey, "IncLim", "100")
        HtmBdr.Checked = ReportBorder(WebWin)
        HtmFnt.Text = ReportFont(WebWin)
        ' The size and padding lists start at 1, so their index is the stored value minus one; for
        ' NumDec the index equals the number of decimals.
        HtmSiz.SelectedIndex = ReportSize(WebWin) - 1
        HtmPad.SelectedIndex = ReportPadding(WebWin) - 1
        NumDec.SelectedIndex = ReportDecimals(WebWin)
        UseCom.Checked = ReportCommas(WebWin)
        Using AcTrn = ActDbs.TransactionManager.StartTransaction
            EchoString(ActEdt, "DS> Collecting Points ... ", False)
            WrkPts = Points.GetAll
            EchoString(ActEdt, "DS> Collecting Points ... Done.", True)
            Dim TmpLst = Alignments.GetList
            If TmpLst.Count > 0 Then
                AliLst.Items.AddRange(TmpLst.ToArray)
            End If
        End Using
        ' Lets the form see Escape before the focused control does, for the close shortcut in
        ' MainForm_KeyDown.
        KeyPreview = True
        IsInit = False
        If AliLst.Items.Count > 0 Then AliLst.SelectedIndex = 0
    End Sub
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        WebWin.SendToClipboard
    End Sub
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        WebWin.SendToExcel
    End Sub
    Private Sub TbrHlp_Click(sender As Object, e As EventArgs) Handles TbrHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        WebWin.SendToBrowser
    End Sub

    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        WebWin.ShowSaveAsDialog()
    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        WebWin.SendToWord
    End Sub

    ''' <summary>
    ''' Orders rows by ascending station, then ascending offset at equal stations. Example: (10, 2)
    ''' against (10, -1) returns 1, so the -1 offset row comes first.
    ''' </summary>
    Private Function CompNode(RecOne As CenPntType, RecTwo As CenPntType) As Integer
        If RecOne.StaVal = RecTwo.StaVal Then
            If RecOne.OfsVal > RecTwo.OfsVal Then
                Return 1
            ElseIf RecOne.OfsVal < RecTwo.OfsVal Then
                Return -1
            Else
                Return 0
            End If
        Else
            If RecOne.StaVal > RecTwo.StaVal Then
                Return 1
            ElseIf RecOne.StaVal < RecTwo.StaVal Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Renders the whole report from WrkDat, OfsPts and AliInf as one HTML string. It reads no
    ''' drawing data, so formatting changes redraw without a transaction.
    ''' </summary>
    Private Sub GenReport()
        If IsInit Then Exit Sub
        ' At least one section must be selected; otherwise a message is shown and the browser
        ' keeps its previous report.
        If IncPth.Checked = False And IncPts.Checked = False Then
            MsgBox("Nothing To Do", MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If
        ' When the vertices are flat, the Elev column and all rise, grade and maximum grade output
        ' are left out.
        Dim IsFlt As Boolean = SupExtPoint3d.IsFlat(Vertex3dList.Points(WrkDat), -1)
        'BUILD OTHER USEFUL STRINGS
        Dim Zroes As String = SupGenFormat.FormatStr(NumDec.Text, UseCom.Checked)
        ' Label prefix for the curve's In and Out directions, matching the azimuth or bearing
        ' mode.
        Dim PrpStr As String = IIf(MapDefault.GenUseAzi, "Azi", "Brg")
        'MAKE FONT STARTER AND ENDER TAGS WITH FACE AND SIZE
        Dim Fnt1 = "<font face='" & HtmFnt.Text & "' size='" & HtmSiz.Text.Substring(0, 1) & "'>"
        Dim Fnt2 = "</font>"
        ' Header and data cell wrappers that pad their content with a non-breaking space on each
        ' side.
        Dim Tha1 = "<th>" & Fnt1 & "&nbsp;"
        Dim Tha2 = "&nbsp;" & Fnt2 & "</th>"
        Dim Tda1 = "<td>" & Fnt1 & "&nbsp;"
        Dim Tda2 = "&nbsp;" & Fnt2 & "</td>"
        'GENERATE REPORT
        Dim Result As New StringBuilder(100000)
        Result.Append("<title>" & AliInf.AliNam & " - Alignment Report</title>")
        Result.Append("<html><body>")
        'INCLUDE FONT TAG WITH FACE AND SIZE
        Result.Append("<font face='" & HtmFnt.Text & "' size='" & HtmSiz.Text.Substring(0, 1) & "'>")
        'HEADER INFORMATION IN TWO COLUMN TABLE
        Result.Append("<table style='border-collapse: collapse' border='" & Math.Abs(CInt(HtmBdr.Checked)) & " ' bordercolor='#000000' cellpadding='" & HtmPad.Text & "'>")
        'ALIGNMENT
        Result.Append("<tr>")
        Result.Append("<td>" & Fnt1 & "Alignment:" & Fnt2 & "</td>")
        Result.Append("<td>" & Fnt1 & "<b>" & AliInf.AliNam & "</b>" & Fnt2 & "</td>")
        Result.Append("</tr>")
        'DRAWING
        Result.Append("<tr>")
        Result.Append("<td>" & Fnt1 & "Drawing:" & Fnt2 & "</td>")
        Result.Append("<td>" & Fnt1 & "<b>" & DwgFull(ActEdt) & "</b>" & Fnt2 & "</td>")
        Result.Append("</tr>")
        'DATE/TIME
        Result.Append("<tr>")
        Result.Append("<td>" & Fnt1 & "Date/Time:" & Fnt2 & "</td>")
        Result.Append("<td>" & Fnt1 & "<b>" & Format(Now, "Long Date") & "  " & Format(Now, "Long Time") & "</b>" & Fnt2 & "</td>")
        Result.Append("</tr>")
        Result.Append("</table>")
        Result.Append("<table style='border-collapse: collapse' border='" & Math.Abs(CInt(HtmBdr.Checked)) & " ' bordercolor='#000000' cellpadding='" & HtmPad.Text & "'>")
        Result.Append("<tr>")
        ' Vertex rows hold station, coordinates and, when not flat, elevation, with three blank
        ' cells. Between two vertices, a segment line adds blank cells under those columns, then
        ' the direction, chord distance and additional data of the segment to the next vertex.
        If IncPth.Checked Then
            Result.Append(Tha1 & "Station" & Tha2)
            Result.Append(Tha1 & "Northing" & Tha2)
            Result.Append(Tha1 & "Easting" & Tha2)
            If Not IsFlt Then Result.Append(Tha1 & "Elev" & Tha2)
            Result.Append(Tha1 & IIf(MapDefault.GenUseAzi, "Azimith", "Bearing") & Tha2)
            Result.Append(Tha1 & "Dist" & Tha2)
            Result.Append(Tha1 & "Additional&nbsp;Data" & Tha2)
            Result.Append("</tr>")
            Result.Append("<br>")
            ' Running station, starting at the alignment's begin station and advanced by each
            ' segment's run. Example: begin 0 and a 50 straight segment give the next vertex
            ' station 50.
            Dim DstSta = AliInf.BegSta
            ' MaxGrd is compared by absolute value but keeps its sign; MaxNts and MaxEts hold the
            ' begin and end stations of that segment, not coordinates.
            Dim MaxGrd As Double = 0
            Dim MaxNts As Double = 0
            Dim MaxEts As Double = 0
            For I = 0 To WrkDat.Count - 1
                Result.Append("<tr>")
                Result.Append(Tda1.Replace("<td>", "<td valign='top' align='right'>") & DstSta.ToString(MapDefault.AliStaFmt) & Tda2)
                Result.Append(Tda1 & Format(WrkDat(I).Point.Y, Zroes) & Tda2)
                Result.Append(Tda1 & Format(WrkDat(I).Point.X, Zroes) & Tda2)
                If Not IsFlt Then
                    Result.Append(Tda1 & Format(WrkDat(I).Point.Z, Zroes) & Tda2)
                End If
                Result.Append("<td>&nbsp;</td>")
                Result.Append("<td>&nbsp;</td>")
                Result.Append("<td>&nbsp;</td>")
                Result.Append("</tr>")                      'TIES WITH NEXT LINE DATA
                Result.AppendLine()
                ' The last vertex has no segment after it, so it gets no direction or distance
                ' cells.
                If I < WrkDat.Count - 1 Then
                    Result.Append("<td>&nbsp;</td>")
                    Result.Append("<td>&nbsp;</td>")
                    Result.Append("<td>&nbsp;</td>")
                    If Not IsFlt Then Result.Append("<td>&nbsp;</td>")
                    Dim Azimuth = SupGenMath.Azimuth(WrkDat(I).Point, WrkDat(I + 1).Point)
                    Dim MeasDist = SupGenMath.Distance(WrkDat(I).Point, WrkDat(I + 1).Point, False)
                    Dim TmpAng As String = IIf(MapDefault.GenUseAzi, SupGenFormat.FmtDmsAng(Azimuth, 0), SupGenFormat.FmtBearing(Azimuth, 0, 0))
                    Dim TmpDis = Format(MeasDist, Zroes)
                    ' The angle's spaces become &nbsp; and the cell is nowrap, so a bearing never
                    ' splits across lines.
                    Result.Append(Tda1.Replace("<td>", "<td valign='top' nowrap>") & TmpAng.Replace(" ", "&nbsp;") & Tda2)
                    Result.Append(Tda1.Replace("<td>", "<td valign='top' align='right'>") & TmpDis & Tda2)
                    Dim TmpAdt As String = ""
                    Dim SegLen As Double = 0
                    ' A nonzero bulge marks an arc: the curve is solved from the bulge and chord
                    ' between the two vertices, and its arc length replaces the chord as the run.
                    If WrkDat(I).Bulge <> 0 Then
                        Using TmpCrv As New GenCurve("BC", WrkDat(I).Bulge, MeasDist)
                            TmpCrv.BegPnt = WrkDat(I + 0).Point
                            TmpCrv.EndPnt = WrkDat(I + 1).Point
                            TmpCrv.SolvePoints()
                            SegLen = TmpCrv.ArcLen
                            TmpAdt &= "Center:&nbsp;N:" & Format(TmpCrv.CenPnt.Y, Zroes) & "&nbsp;E:" & Format(TmpCrv.CenPnt.X, Zroes)
                            TmpAdt &= " "
                            Dim BegAzi As String
                            Dim EndAzi As String
                            If MapDefault.GenUseAzi Then
                                BegAzi = SupGenFormat.FmtDmsAng(TmpCrv.BegCen, 0)
                                EndAzi = SupGenFormat.FmtDmsAng(TmpCrv.CenEnd, 0)
                            Else
                                BegAzi = SupGenFormat.FmtBearing(TmpCrv.BegCen, 0, 0)
                                EndAzi = SupGenFormat.FmtBearing(TmpCrv.CenEnd, 0, 0)
                            End If
                            TmpAdt &= PrpStr & "In:&nbsp;" & BegAzi.Replace(" ", "&nbsp;")
                            TmpAdt &= " "
                            TmpAdt &= PrpStr & "Out:&nbsp;" & EndAzi.Replace(" ", "&nbsp;")
                            TmpAdt &= " "
                            TmpAdt &= "ArcLen:&nbsp;" & Format(TmpCrv.ArcLen, Zroes)
                            TmpAdt &= " "
                            TmpAdt &= "Delta:&nbsp;" & SupGenFormat.FmtDmsAng(TmpCrv.TotDeg, 0)
                            TmpAdt &= " "
                            TmpAdt &= "Radius:&nbsp;" & Format(TmpCrv.Radius, Zroes)
                            TmpAdt &= " "
                            TmpAdt &= "Tangent:&nbsp;" & Format(TmpCrv.TanLen, Zroes)
                        End Using
                    Else
                        ' On a straight segment, the run equals the chord distance.
                        SegLen = MeasDist
                    End If
                    If Not IsFlt Then
                        ' Example: run 100 and rise 2 give slope 100.02, grade 2.0%, degree 1.1°
                        ' and ratio 50:1. A zero run gives grade and degree 0, and a zero rise
                        ' gives ratio 0.
                        Dim RisVal As Double = WrkDat(I + 1).Point.Z - WrkDat(I).Point.Z
                        Dim SloVal As Double = Math.Sqrt(Math.Pow(SegLen, 2) + Math.Pow(RisVal, 2))
                        Dim GrdVal As Double = IIf(SegLen > 0, RisVal / SegLen * 100, 0)
                        Dim DgnVal As Double = IIf(SegLen > 0, SupGenConvert.Rad2Deg(Math.Atan(RisVal / SegLen)), 0)
                        Dim RatVal As Double = IIf(RisVal <> 0, Math.Abs(SegLen) / Math.Abs(RisVal), 0)
                        ' The strict comparison keeps the first segment when later ones reach the
                        ' same absolute grade.
                        If Math.Abs(GrdVal) > Math.Abs(MaxGrd) Then
                            MaxGrd = GrdVal
                            MaxNts = DstSta
                            MaxEts = DstSta + SegLen
                        End If
                        ' A separating space is added only when curve data already precedes the
                        ' grade data.
                        TmpAdt &= IIf(TmpAdt.Length > 0, " ", "")
                        TmpAdt &= "Rise:&nbsp;" & Format(RisVal, Zroes)
                        TmpAdt &= " "
                        TmpAdt &= "Run:&nbsp;" & Format(SegLen, Zroes)
                        TmpAdt &= " "
                        TmpAdt &= "Slope:&nbsp;" & Format(SloVal, Zroes)
                        TmpAdt &= " "
                        TmpAdt &= "Grade:&nbsp;" & Format(GrdVal, "0.0") & "%"
                        TmpAdt &= " "
                        TmpAdt &= "Degree:&nbsp;" & Format(DgnVal, "0.0") & "°"
                        TmpAdt &= " "
                        TmpAdt &= "Ratio:&nbsp;" & Format(RatVal, "0") & ":1"
                    End If
                    If TmpAdt.Length > 0 Then
                        ' The padding spaces are removed here so the long data text can wrap at
                        ' the plain spaces between items. Each label stays joined to its value by
                        ' &nbsp;.
                        Result.Append(Tda1.Replace("&nbsp;", "") & TmpAdt & Tda2.Replace("&nbsp;", ""))
                    Else
                        Result.Append("<td>&nbsp;</td>")
                    End If
                    ' Advancing by arc length rather than chord keeps vertex stations measured
                    ' along the curve.
                    DstSta += SegLen
                    Result.AppendLine()
                End If
            Next
            Result.Append("</table>")
            Result.Append("<br>")
            'TOTAL DISTANCE OF IDEALIZED LINE
            Dim TotDis = AliInf.EndSta - AliInf.BegSta
            Result.Append("<table style='border-collapse: collapse' border='" & Math.Abs(CInt(HtmBdr.Checked)) & " ' bordercolor='#000000' cellpadding='" & HtmPad.Text & "'>")
            Result.Append("<tr>")
            Result.Append(Tda1 & "Total Distance:" & Tda2)
            Result.Append(Tda1 & Format(TotDis, Zroes) & Tda2)
            Result.Append("</tr>")
            If Not IsFlt Then
                Result.Append("<tr>")
                Result.Append(Tda1 & "Maximum Grade:" & Tda2)
                Result.Append(Tda1 & Format(MaxGrd, "0.0") & "% (" _
                             & MaxNts.ToString(MapDefault.AliStaFmt) & " to " _
                             & MaxEts.ToString(MapDefault.AliStaFmt) & ")" & Tda2)
                Result.Append("</tr>")
            End If
            Result.Append("</table>")
        End If
        ' The points table appears only when the option is on and at least one point projected
        ' onto the alignment.
        If IncPts.Checked AndAlso OfsPts.Count > 0 Then
            Result.Append("<hr>")
            Result.Append("<table style='border-collapse: collapse' border='" & Math.Abs(CInt(HtmBdr.Checked)) & " ' bordercolor='#000000' cellpadding='" & HtmPad.Text & "'>")
            Result.Append("<tr>")
            Result.Append(Tha1 & "Point" & Tha2)
            Result.Append(Tha1 & "Station" & Tha2)
            Result.Append(Tha1 & "Offset" & Tha2)
            Result.Append(Tha1 & "Elev" & Tha2)
            Result.Append(Tha1 & "Description" & Tha2)
            Result.Append("</tr>")
            ' A limit of 0 shows every point; otherwise a point is hidden when its offset is
            ' farther than the limit on either side. Example: limit 100 hides an offset of -120.
            Dim LimVal = SupExtStrings.ToDouble(IncLim.Text)
            For Each TmpOfs In OfsPts
                Dim OkShow = True
                If Not (LimVal.Equals(0)) Then OkShow = (Math.Abs(TmpOfs.OfsVal) <= LimVal)
                If OkShow Then
                    Result.Append("<tr>")
                    Result.Append(Tda1 & TmpOfs.PntNam & Tda2)
                    Result.Append(Tda1.Replace("<td>", "<td valign='top' align='right'>") _
                                             & Format(TmpOfs.StaVal, MapDefault.AliStaFmt) & Tda2)
                    Result.Append(Tda1.Replace("<td>", "<td valign='top' align='right'>") _
                                             & Format(TmpOfs.OfsVal, Zroes) & Tda2)
                    Result.Append(Tda1.Replace("<td>", "<td valign='top' align='right'>") _
                                             & Format(TmpOfs.ElvVal, Zroes) & Tda2)
                    Result.Append(Tda1 & TmpOfs.DesStr & Tda2)
                    Result.Append("</tr>")
                End If
            Next
            Result.Append("</table>")
        End If
        Result.Append("</body></html>")
        Dim NewDoc = Result.ToString
        ' Pumps UI events until the browser has finished loading the new document, so the report
        ' is shown before the handler returns.
        WebWin.SuspendLayout()
        WebWin.DocumentText = Result.ToString
        While WebWin.IsBusy
            SupGenSystem.DoEvents()
        End While
        WebWin.ResumeLayout()
        SupGenSystem.DoEvents()
    End Sub

    ''' <summary>
    ''' Each formatting handler saves its setting through the browser control's report settings,
    ''' which MainForm_Load reads back, and then redraws; during Load they return at once.
    ''' </summary>
    Private Sub HtmBdr_CheckedChanged(sender As Object, e As EventArgs) Handles HtmBdr.CheckedChanged
        If IsInit Then Exit Sub
        SetReportBorder(WebWin, HtmBdr.Checked)
        GenReport()
    End Sub
    Private Sub HtmFnt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmFnt.SelectedIndexChanged
        If IsInit Then Exit Sub
        SetReportFont(WebWin, HtmFnt.Text)
        GenReport()
    End Sub
    Private Sub HtmPad_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmPad.SelectedIndexChanged
        If IsInit Then Exit Sub
        SetReportPadding(WebWin, HtmPad.Text)
        GenReport()
    End Sub
    Private Sub HtmSiz_SelectedIndexChanged(sender As Object, e As EventArgs) Handles HtmSiz.SelectedIndexChanged
        If IsInit Then Exit Sub
        SetReportSize(WebWin, HtmSiz.Text.Substring(0, 1))
        GenReport()
    End Sub
    Private Sub NumDec_SelectedIndexChanged(sender As Object, e As EventArgs) Handles NumDec.SelectedIndexChanged
        If IsInit Then Exit Sub
        SetReportDecimals(WebWin, NumDec.Text)
        GenReport()
    End Sub
    Private Sub UseCom_CheckedChanged(sender As Object, e As EventArgs) Handles UseCom.CheckedChanged
        If IsInit Then Exit Sub
        SetReportCommas(WebWin, UseCom.Checked)
        GenReport()
    End Sub
End Class
