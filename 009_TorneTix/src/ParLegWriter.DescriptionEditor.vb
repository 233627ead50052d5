' Builds and edits the legal description text for a parcel. ProcessPair turns the boundary
' polyline, plus an optional reference polyline, into HTML from template strings held in VarDic.
' It then loads that HTML into the rich text editor through SetEditorContent. The helper functions
' expand placeholder tokens for area, date, drawing and closure values, and format bearings,
' angles and numbers as digits or spelled out in words. CollectDesc gathers descriptions from
' drawing annotations and survey points into DesCol, which GetPointDes then searches by distance,
' and the remaining handlers drive the editor toolbar.
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports System.Security.Permissions
Imports Teigha.BoundaryRepresentation

Partial Public Class ParLegWriter
    Inherits Form

    ''' <summary>
    ''' These six labels show the closure report and are filled together by ClosureFill.
    ''' HeaderFooter reads their current text for the [CloNor] through [CloRat] tokens, so they must
    ''' be filled before a header or footer is expanded.
    ''' </summary>
    Public WithEvents CloNor As Label
    Public WithEvents CloEas As Label
    Public WithEvents CloAzi As Label
    Public WithEvents CloDis As Label
    Public WithEvents CloTot As Label
    Public WithEvents CloRat As Label

    ''' <summary>
    ''' Assembles the full description as HTML in this order: header, centred parcel name, reference
    ''' text, boundary text, footer. It then replaces whatever the editor holds.
    ''' </summary>
    Private Sub ProcessPair()
        Dim RecSrc As String = ""
        ' The reference paragraph is only produced when a reference polyline exists and has
        ' vertices; otherwise RecSrc stays empty and an empty paragraph is emitted.
        If Not RefPln Is Nothing Then
            If RefPln.NumberOfVertices > 0 Then
                VarDic("BegTpl") = VarDic("RefBeg")
                RecSrc = Poly2String(RefPln, False) & " " & VarDic("RefEnd")
            End If
        End If
        VarDic("BegTpl") = VarDic("BndBeg")
        VarDic("EndTpl") = VarDic("BndEnd")
        PrcClo = True
        DoEvents()
        ' Area tokens are only expanded for a closed boundary, because an open polyline encloses
        ' no area; for an open one the templates keep any [Area..] tokens as literal text.
        If BndPln.Closed = True Then
            VarDic("BegTpl") = AreaParse(BndPln.Area, VarDic("BegTpl"))
        End If
        ' The begin template must be area-expanded before this call and the end template is
        ' appended after it, so the boundary paragraph reads begin text, legs, then end text.
        Dim BndSrc As String = Poly2String(BndPln, True)
        If BndPln.Closed = True Then
            BndSrc &= " " & AreaParse(BndPln.Area, VarDic("EndTpl"))
        End If
        Dim htmStr As String = ""
        htmStr &= "<html><body>"
        htmStr &= "<p>" & HeaderFooter(VarDic("Header")) & "</p>"
        ' The name paragraph is skipped entirely when no parcel name is set, rather than leaving
        ' an empty bold line.
        If ParNam.Length > 0 Then
            htmStr &= "<p align=center><b>" & ParNam & "</b></p>"
        End If
        htmStr &= "<p>" & RecSrc & "</p>"
        htmStr &= "<p>" & BndSrc & "</p>"
        htmStr &= "<p>" & HeaderFooter(VarDic("Footer")) & "</p>"
        htmStr &= "</body></html>"
        SetEditorContent(htmStr)
    End Sub
    ''' <summary>
    ''' IsInit stays True while the content loads, so the FntNam and FntSiz change handlers, which
    ''' check it, do not call RtfFontChange during the load. The caret is reset to the start once
    ''' the new text is in place.
    ''' </summary>
    Private Sub SetEditorContent(ByVal UseStr As String)
        IsInit = True
        Me.RtfBox.SuspendLayout()
        Me.RtfBox.Clear()
        ' The base font comes from the toolbar's font name and size boxes before the HTML is
        ' applied, so any text without its own styling uses those settings.
        Me.RtfBox.Font = New Font(FntNam.Text, FntSiz.Text.ToSingle, FontStyle.Regular)
        RtfBox.SetHtml(UseStr)
        Me.RtfBox.SelectionStart = 0
        Me.RtfBox.SelectionLength = 0
        Me.RtfBox.ResumeLayout()
        IsInit = False
        DoEvents()
    End Sub
    ''' <summary>
    ''' Converts one area value into four token forms. [AreaSF] and [AreaSM] use the raw value with
    ''' the first mask. [AreaAC] divides by 43560 square feet per acre and [AreaHE] by 10000 square
    ''' metres per hectare, both with the second mask. For example, 87120 gives 2 for [AreaAC].
    ''' Which units the raw value is in depends on the drawing, so only the matching tokens make
    ''' sense in a template.
    ''' </summary>
    Private Function AreaParse(ByVal inArea As Double, ByVal TplStr As String) As String
        Return TplStr.Replace("[AreaSF]", SpecFormat(inArea, Ar1Msk, VarDic("WrdAr1"))).Replace("[AreaAC]", SpecFormat(inArea / 43560, Ar2Msk, VarDic("WrdAr2"))) _
            .Replace("[AreaSM]", SpecFormat(inArea, Ar1Msk, VarDic("WrdAr1"))).Replace("[AreaHE]", SpecFormat(inArea / 10000, Ar2Msk, VarDic("WrdAr2")))
    End Function
    ''' <summary>
    ''' Maps an azimuth in degrees to a compass word from VarDic. With AllowMinor it uses eight
    ''' 45-degree sectors, otherwise four 90-degree sectors. CInt rounds to the nearest integer, and
    ''' halves go to the even number: 22.5 becomes 22 and stays north, while 23.5 becomes 24 and
    ''' gives northeast. A value that rounds below 0 or above 360 matches no case and returns an
    ''' empty string.
    ''' </summary>
    Private Function Cardinal(ByVal inAzimuth As Double, ByVal AllowMinor As Boolean) As String
        Dim crdStr As String = ""
        Dim uniDeg As Integer
        uniDeg = CInt(inAzimuth)
        If AllowMinor = True Then
            Select Case uniDeg
                Case 0 To 22, 339 To 360
                    crdStr = VarDic("CrdNor")
                Case 23 To 67
                    crdStr = VarDic("CrdNoe")
                Case 68 To 113
                    crdStr = VarDic("CrdEas")
                Case 114 To 158
                    crdStr = VarDic("CrdSoe")
                Case 159 To 202
                    crdStr = VarDic("CrdSou")
                Case 203 To 248
                    crdStr = VarDic("CrdSow")
                Case 249 To 293
                    crdStr = VarDic("CrdWes")
                Case 294 To 338
                    crdStr = VarDic("CrdNow")
            End Select
        Else
            Select Case uniDeg
                Case 0 To 45, 316 To 360
                    crdStr = VarDic("CrdNor")
                Case 46 To 135
                    crdStr = VarDic("CrdEas")
                Case 136 To 225
                    crdStr = VarDic("CrdSou")
                Case 226 To 315
                    crdStr = VarDic("CrdWes")
            End Select
        End If
        Return crdStr
    End Function
    ''' <summary>
    ''' Called without a list, it clears every closure label. With exactly six values it fills them
    ''' in this order: northing, easting, azimuth, distance, total, ratio. A list of any other
    ''' length leaves the labels unchanged.
    ''' </summary>
    Private Sub ClosureFill(Optional ByVal PrpLst As List(Of String) = Nothing)
        CloLyo.SuspendLayout()
        If PrpLst Is Nothing Then
            CloNor.Text = "" : CloEas.Text = "" : CloAzi.Text = "" : CloRat.Text = "" : CloDis.Text = "" : CloTot.Text = ""
        ElseIf PrpLst.Count = 6 Then
            CloNor.Text = PrpLst(0) : CloEas.Text = PrpLst(1) : CloAzi.Text = PrpLst(2) : CloDis.Text = PrpLst(3) : CloTot.Text = PrpLst(4) : CloRat.Text = PrpLst(5)
        End If
        CloLyo.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Collects descriptions from two sources into DesCol. First come visible labels on model-space
    ''' INSERT, LEADER, MTEXT, MULTILEADER and TEXT entities, then survey points with a non-empty
    ''' description. DesCol is only added to here, so calling this again adds duplicate entries.
    ''' </summary>
    Private Sub CollectDesc()
        Dim dcrRec As New PntDesRec
        Dim dcrLst As List(Of TypedValue) = New List(Of TypedValue)
        ' Group code 410 limits the selection to the model space layout, and DxfCode.Start filters
        ' by entity type name; the comma list matches any of those types.
        dcrLst.Add(New TypedValue(410, "MODEL"))
        dcrLst.Add(New TypedValue(DxfCode.Start, "INSERT,LEADER,MTEXT,MULTILEADER,TEXT"))
        Dim dcrFil As SelectionFilter = New SelectionFilter(dcrLst.ToArray)
        Dim dcrSel As PromptSelectionResult = ActEdt.SelectAll(dcrFil)
        If dcrSel.Status = PromptStatus.OK Then
            Dim labAry As List(Of PntLabType) = VisibleLabels(New List(Of ObjectId)(dcrSel.Value.GetObjectIds))
            For Each desLab As PntLabType In labAry
                dcrRec.LocNor = desLab.PntLoc.Y
                dcrRec.LocEas = desLab.PntLoc.X
                dcrRec.DesStr = desLab.LabStr
                DesCol.Add(dcrRec)
            Next
        End If
        EchoString(ActEdt, "DS> Scanning Survey Points ... ", False)
        DoEvents()
        Dim usePnt As List(Of SurveyPoint) = Points.GetAll
        For Each dcrPnt As SurveyPoint In usePnt
            Dim useCnt As Integer
            ' DesSrc picks the description field: 0 uses the full description and 1 the raw one.
            ' The same choice decides both whether the point is kept and which text is stored.
            Select Case VarDic("DesSrc")
                Case 0
                    useCnt = dcrPnt.FullDescription.Length
                Case 1
                    useCnt = dcrPnt.RawDescription.Length
            End Select
            If useCnt > 0 Then
                dcrRec.LocNor = dcrPnt.Northing
                dcrRec.LocEas = dcrPnt.Easting
                Select Case VarDic("DesSrc")
                    Case 0
                        ' \P is the MText paragraph break code; it is replaced with a space so a
                        ' multi-line description becomes a single line of prose.
                        dcrRec.DesStr = dcrPnt.FullDescription.Replace("\P", " ")
                    Case 1
                        dcrRec.DesStr = dcrPnt.RawDescription.Replace("\P", " ")
                End Select
                DesCol.Add(dcrRec)
            End If
        Next
        EchoString(ActEdt, "DS> Scanning Survey Points ... Done.", True)
        DoEvents()
        EchoString(ActEdt, "DS> Total of (" & CStr(DesCol.Count) & ") Descriptions Found.", True)
        DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the description nearest to the given point, using plain Euclidean distance, that
    ''' lies strictly within SrcRad, which defaults to 20 drawing units. If nothing qualifies it
    ''' returns "point". For example, entries at distances 5 and 12 both qualify and the one at 5
    ''' wins. At equal distances the earlier entry is kept, because the test is strict less-than.
    ''' </summary>
    Private Function GetPointDes(ByVal PntNor As Double, ByVal PntEas As Double, Optional ByVal SrcRad As Double = 20) As String
        Dim corStr As String = "point"
        Dim chkDis As Double = Double.MaxValue
        For i As Integer = 0 To DesCol.Count - 1
            Dim disEas As Double = Math.Abs(PntEas - DesCol(i).LocEas)
            Dim disNor As Double = Math.Abs(PntNor - DesCol(i).LocNor)
            Dim cnmDis As Double = Math.Sqrt(((disNor * disNor) + (disEas * disEas)))
            If cnmDis < SrcRad AndAlso cnmDis < chkDis Then
                corStr = DesCol(i).DesStr
                chkDis = cnmDis
            End If
        Next
        Return corStr
    End Function
    ''' <summary>
    ''' Replaces date, time, drawing name, drawing path and closure tokens in a header or footer
    ''' template. Each date and time token reads Now on its own, so values taken across a minute
    ''' boundary can differ slightly. Short and long forms follow the current culture.
    ''' </summary>
    Private Function HeaderFooter(ByVal TplStr As String) As String
        Return TplStr.Replace("[Date]", Format(Now, "Short Date")).Replace("[DateLong]", Format(Now, "Long Date")).Replace("[Time]", Format(Now, "h:mm tt")).Replace("[TimeLong]", Format(Now, "Long Time")) _
            .Replace("[DwgName]", DwgName(ActEdt)).Replace("[DwgPath]", DwgPath(ActEdt)) _
            .Replace("[CloNor]", CloNor.Text).Replace("[CloEas]", CloEas.Text).Replace("[CloAzi]", CloAzi.Text).Replace("[CloDis]", CloDis.Text).Replace("[CloTot]", CloTot.Text).Replace("[CloRat]", CloRat.Text)
    End Function
    ''' <summary>
    ''' Converts an azimuth to a quadrant bearing by range. Up to 90 gives N..E from the azimuth
    ''' itself. Up to 180 gives S..E from 180 minus it. From 270 upward gives N..W from 360 minus
    ''' it. Anything else gives S..W from the azimuth minus 180. For example, 135.5 gives S 44.5 E,
    ''' 200 gives S 20 W and 300 gives N 60 W. Exactly 90 matches the first case and gives N 90 E.
    ''' </summary>
    Private Function SpecBearing(ByVal UseAzi As Double, Optional ByVal NumDec As Integer = 0) As String
        Dim drcStr As String = ""
        Dim fstDir As String
        Dim sndDir As String
        Dim iniNum As Double
        Select Case UseAzi
            Case Is <= 90
                fstDir = VarDic("BrgNor")
                sndDir = VarDic("BrgEas")
                iniNum = UseAzi
            Case Is <= 180
                fstDir = VarDic("BrgSou")
                sndDir = VarDic("BrgEas")
                iniNum = 180 - UseAzi
            Case Is >= 270
                fstDir = VarDic("BrgNor")
                sndDir = VarDic("BrgWes")
                iniNum = 360 - UseAzi
            Case Else
                fstDir = VarDic("BrgSou")
                sndDir = VarDic("BrgWes")
                iniNum = UseAzi - 180
        End Select
        Dim ddmRec As DmsData = Dd2DmsData(iniNum, NumDec)
        Dim aryDeg As String
        Dim aryMin As String
        Dim arySec As String
        ' When WrdBrg is on, each degree, minute and second part is rounded to a whole number by
        ' CInt and spelled out, so any decimal places requested through NumDec are dropped.
        If VarDic("WrdBrg") = False Then
            aryDeg = ddmRec.Degrees
            aryMin = ddmRec.Minutes
            arySec = ddmRec.Seconds
        Else
            aryDeg = NumberAsText(Format(CInt(ddmRec.Degrees), "0"), "")
            aryMin = NumberAsText(Format(CInt(ddmRec.Minutes), "0"), "")
            arySec = NumberAsText(Format(CInt(ddmRec.Seconds), "0"), "")
        End If
        drcStr = fstDir & aryDeg & VarDic("BrgDeg") & aryMin & VarDic("BrgMin") & arySec & VarDic("BrgSec") & sndDir
        ' %%d is the CAD text code for the degree symbol; it is swapped for the actual character
        ' so the rich text shows the symbol.
        drcStr = drcStr.Replace("%%d", "°")
        ' With CrdOvr on, an azimuth exactly on a cardinal direction is replaced by the plain
        ' word. The match needs an exact value, so 89.9999 still comes out as a quadrant bearing.
        If VarDic("CrdOvr") = True Then
            Select Case UseAzi
                Case 0
                    drcStr = "North"
                Case 90
                    drcStr = "East"
                Case 180
                    drcStr = "South"
                Case 270
                    drcStr = "West"
                Case 360
                    drcStr = "North"
            End Select
        End If
        Return drcStr
    End Function
    ''' <summary>
    ''' Formats a plain angle, such as a curve delta, in degrees, minutes and seconds using the same
    ''' symbols and word option as SpecBearing, but without quadrant letters.
    ''' </summary>
    Private Function SpecDmsAng(ByVal UseAng As Double, ByVal NumDec As Integer) As String
        Dim ddmRec As DmsData = Dd2DmsData(UseAng, NumDec)
        Dim aryDeg As String
        Dim aryMin As String
        Dim arySec As String
        If VarDic("WrdBrg") = False Then
            aryDeg = ddmRec.Degrees
            aryMin = ddmRec.Minutes
            arySec = ddmRec.Seconds
        Else
            aryDeg = NumberAsText(Format(CInt(ddmRec.Degrees), "0"), "")
            aryMin = NumberAsText(Format(CInt(ddmRec.Minutes), "0"), "")
            arySec = NumberAsText(Format(CInt(ddmRec.Seconds), "0"), "")
        End If
        Return aryDeg & VarDic("BrgDeg") & aryMin & VarDic("BrgMin") & arySec & VarDic("BrgSec")
    End Function
    ''' <summary>
    ''' Formats a number with the given mask and can spell it out in words. With HunWds on, the text
    ''' is split at the decimal point into a whole part and a hundredths part, for example "12.25"
    ''' reads as twelve and twenty-five Hundredths. That split expects the mask to produce a decimal
    ''' point.
    ''' </summary>
    Private Function SpecFormat(ByVal UseDis As Double, ByVal FmtStr As String, ByVal UseWds As Boolean) As String
        Dim areStr As String = ""
        If UseWds = True Then
            Dim inStr As String = Format(UseDis, FmtStr)
            If VarDic("HunWds") = False Then
                areStr = NumberAsText(inStr, "")
            Else
                Dim numAry As List(Of String) = New List(Of String)(inStr.Split("."c))
                Dim wdsStr As String = NumberAsText(numAry(0), "").Trim
                Dim hunStr As String = NumberAsText(numAry(1), "").Trim
                areStr = wdsStr & " and " & hunStr & " Hundredths"
            End If
        Else
            areStr = Format(UseDis, FmtStr)
        End If
        ' Removes a trailing decimal point that a mask can leave behind when the decimals are
        ' empty, so "12." becomes "12".
        If areStr.EndsWith(".") = True Then
            areStr = Mid(areStr, 1, areStr.Length - 1)
        End If
        Return areStr
    End Function
    Private Sub FntNam_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FntNam.SelectedIndexChanged
        If Not IsInit Then
            RtfFontChange()
        End If
    End Sub
    Private Sub FntSiz_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FntSiz.TextChanged
        If Not IsInit Then
            RtfFontChange()
        End If
    End Sub
    ''' <summary>
    ''' Applies the toolbar font name and size to the whole editor and keeps the style of the
    ''' current selection, or the control's style when the selection mixes fonts. An invalid name or
    ''' size raises ArgumentException, which is shown as a message instead of being thrown.
    ''' </summary>
    Private Sub RtfFontChange()
        If FntSiz.Text.Length > 0 Then
            Try
                Me.RtfBox.Font = New Font(FntNam.Text, FntSiz.Text.ToSingle, If(RtfBox.SelectionFont Is Nothing, RtfBox.Font.Style, RtfBox.SelectionFont.Style))
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Me.RtfBox.Focus()
            End Try
        End If
    End Sub
    Private Sub RtfCen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrCen.Click
        RtfBox.SelectionAlignment = HorizontalAlignment.Center
    End Sub
    Private Sub RtfLft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrLft.Click
        RtfBox.SelectionAlignment = HorizontalAlignment.Left
    End Sub
    Private Sub RtfRgt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrRgt.Click
        RtfBox.SelectionAlignment = HorizontalAlignment.Right
    End Sub
    Private Sub FntBld_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrBld.Click
        RtbChangeStyle(FontStyle.Bold)
    End Sub
    Private Sub RtfBul_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrBul.Click
        RtfBox.SelectionBullet = Not RtfBox.SelectionBullet
    End Sub
    ''' <summary>
    ''' SelectionFont is Nothing when the selection spans several fonts, and then nothing changes.
    ''' Otherwise Xor toggles just the requested style bit and keeps the others, so pressing Bold
    ''' twice returns to the original style.
    ''' </summary>
    Private Sub RtbChangeStyle(ByVal fs As FontStyle)
        If Not RtfBox.SelectionFont Is Nothing Then
            RtfBox.SelectionFont = New Font(RtfBox.SelectionFont.Name,
                                            RtfBox.SelectionFont.Size,
                                            RtfBox.SelectionFont.Style Xor fs)
        End If
    End Sub
    Private Sub RtfFil_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RtfFil.Click
        Using UseClr As New ColorDialog
            If UseClr.ShowDialog = Windows.Forms.DialogResult.OK Then
                RtfBox.SelectionBackColor = UseClr.Color
            End If
        End Using
    End Sub
    Private Sub RtfInd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrInd.Click
        ' SelectionIndent is measured in pixels, so each press moves the selected paragraphs by
        ' only one pixel; TbrOut reverses it.
        RtfBox.SelectionIndent += 1
    End Sub
    Private Sub RtfIta_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrIta.Click
        RtbChangeStyle(FontStyle.Italic)
    End Sub
    Private Sub RtfOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrOut.Click
        RtfBox.SelectionIndent -= 1
    End Sub
    Private Sub RtfTxt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RtfTxt.Click
        Using UseClr As New ColorDialog
            If UseClr.ShowDialog = Windows.Forms.DialogResult.OK Then
                RtfBox.SelectionColor = UseClr.Color
            End If
        End Using
    End Sub
    Private Sub RtfUdl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrUdl.Click
        RtbChangeStyle(FontStyle.Underline)
    End Sub
    Private Sub TbrAcd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrAcd.Click
        RtfBox.SendToMtext()
    End Sub
    Private Sub TbrBro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrBro.Click
        RtfBox.SendToBrowser()
    End Sub
    Private Sub TbrCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrCpy.Click
        RtfBox.Copy()
        RtfBox.Focus()
    End Sub
    Private Sub TbrCut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrCut.Click
        RtfBox.Cut()
        RtfBox.Focus()
    End Sub
    Private Sub TbrFnd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrFnd.Click
        RtfBox.FindDialog()
    End Sub
    ''' <summary>
    ''' Inserts an image by loading it, putting it on the system clipboard and pasting it as a
    ''' bitmap. This replaces whatever the user had on the clipboard. Load or paste failures show a
    ''' generic message.
    ''' </summary>
    Private Sub TbrImg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrImg.Click
        Dim UseDlg As New OpenFileDialog With {
        .Filter = "All Supported Images|*.jpg;*.bmp;*.emf;*.gif;*.png;*.tif|" &
                  "Joint Photographic Experts Group (*.jpg)|*.jpg|" &
                  "CompuServe Gif (*.gif)|*.gif|" &
                  "Portable Network Graphics (*.png)|*.png|" &
                  "Tagged Image File (*.tif)|*.tif|" &
                  "Enhanced Metafile (*.emf)|*.emf|" &
                  "ZSoft PaintBrush (*.pcx)|*.pcx|" &
                  "Windows Bitmap (*.bmp)|*.bmp",
        .Title = "Insert Image File"
    }
        If UseDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim CurNam As String = UseDlg.FileName
            If CurNam.IsValid Then
                Try
                    Using UseImg As Image = Image.FromFile(CurNam)
                        Clipboard.SetDataObject(UseImg, True)
                    End Using
                    Dim ImgFmt As DataFormats.Format = DataFormats.GetFormat(DataFormats.Bitmap)
                    If RtfBox.CanPaste(ImgFmt) Then
                        RtfBox.Paste(ImgFmt)
                    End If
                Catch ex As Exception
                    MessageBox.Show("Unable to insert image format selected.", Me.Text, MessageBoxButtons.OK)
                End Try
            End If
        End If
    End Sub
    Private Sub TbrNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrNew.Click
        RtfBox.ResetText()
    End Sub
    Private Sub TbrOpn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrOpn.Click
        ' FilterIndex is 1-based, so 3 preselects the Rich Text filter. A file whose extension is
        ' not .htm, .rtf or .txt, including .html, is ignored without a message.
        Dim UseDlg As New OpenFileDialog With {
            .Filter = "All Supported Formats|*.htm;*.rtf;*.txt|" &
                      "Hypertext Markup Language (*.htm)|*.htm|" &
                      "Rich Text Format (*.rtf)|*.rtf|" &
                      "Plain Text Format (*.txt)|*.txt",
            .Title = "Open Document",
            .FilterIndex = 3
        }
        If UseDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Select Case IO.Path.GetExtension(UseDlg.FileName).ToUpper
                Case ".HTM"
                    RtfBox.SetHtml(IO.File.ReadAllText(UseDlg.FileName))
                Case ".RTF"
                    RtfBox.LoadFile(UseDlg.FileName, RichTextBoxStreamType.RichText)
                Case ".TXT"
                    RtfBox.LoadFile(UseDlg.FileName, RichTextBoxStreamType.PlainText)
            End Select
        End If
        RtfBox.Focus()
    End Sub
    Private Sub TbrPst_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrPst.Click
        RtfBox.Paste()
        RtfBox.Focus()
    End Sub
    Private Sub TbrRed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrRed.Click
        RtfBox.Redo()
        RtfBox.Focus()
    End Sub
    ''' <summary>
    ''' Reverses the direction of the boundary polyline and rebuilds the whole description, so any
    ''' manual edits in the editor are lost. It needs existing editor text and a boundary with
    ''' vertices.
    ''' </summary>
    Private Sub TbrRev_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrRev.Click
        If RtfBox.Text.Length > 0 Then
            If Not BndPln Is Nothing Then
                If BndPln.NumberOfVertices > 0 Then
                    BndPln.Reverse
                    ProcessPair()
                End If
            End If
        Else
            MsgBox("Nothing to Reverse", MsgBoxStyle.Information, Me.Text)
        End If
    End Sub
    Private Sub TbrSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrSav.Click
        ' FilterIndex 2 preselects Rich Text. The extension of the chosen name decides the format;
        ' HTML is produced by GetHtml and overwrites any existing file.
        Dim UseDlg As New SaveFileDialog With {
            .Filter = "Hypertext Markup Language (*.htm)|*.htm|" &
                          "Rich Text Format (*.rtf)|*.rtf|" &
                          "Plain Text Format (*.txt)|*.txt",
            .FilterIndex = 2,
            .Title = "Save Document"
        }
        If UseDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Select Case IO.Path.GetExtension(UseDlg.FileName).ToUpper
                Case ".HTM"
                    My.Computer.FileSystem.WriteAllText(UseDlg.FileName, RtfBox.GetHtml(), False)
                Case ".RTF"
                    RtfBox.SaveFile(UseDlg.FileName, RichTextBoxStreamType.RichText)
                Case ".TXT"
                    RtfBox.SaveFile(UseDlg.FileName, RichTextBoxStreamType.PlainText)
            End Select
        End If
        RtfBox.Focus()
    End Sub
    Private Sub TbrSel_Click(ByVal sender As Object, ByVal e As EventArgs)
        RtfBox.Select(0, RtfBox.TextLength)
        RtfBox.Focus()
    End Sub
    '** ACCESSIBILITY SUMMARY
    Private Sub TbrSpk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrWav.Click
        ' Speaks the plain editor text into a WAV file at 8 kHz, 8-bit mono, which keeps files
        ' small at speech quality. Formatting is not carried into the audio.
        Dim UseStr As String = RtfBox.Text
        If UseStr.IsValid Then
            Using UseDlg As New SaveFileDialog With {
                    .Filter = "Wave Audio Files (*.wav)|*.wav",
                    .Title = "Specify Audio File"
               }
                If UseDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim UseFmt As New System.Speech.AudioFormat.SpeechAudioFormatInfo(8000, System.Speech.AudioFormat.AudioBitsPerSample.Eight, System.Speech.AudioFormat.AudioChannel.Mono)
                    Using UseSpk As New System.Speech.Synthesis.SpeechSynthesizer
                        UseSpk.SetOutputToWaveFile(UseDlg.FileName, UseFmt)
                        UseSpk.Speak(UseStr)
                    End Using
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Hides the form so the user can pick an object in the drawing, then shows it again whatever
    ''' the outcome. The object's text is pasted at the caret through the system clipboard, which
    ''' overwrites the clipboard contents. The object is opened for read only.
    ''' </summary>
    Private Sub TbrTxt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrTxt.Click
        FormHide(ActEdt, Me, False)
        Dim docEnt As New PromptEntityOptions("DS> Select Annotation Object:")
        docEnt.SetRejectMessage("Selection Error !!!")
        docEnt.AddAllowed
        Dim docRes As PromptEntityResult = ActEdt.GetEntity(docEnt)
        If docRes.Status = PromptStatus.OK Then
            Using docTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim docEdn As Entity = docRes.ObjectId.GetObject(OpenMode.ForRead)
                If docEdn.HasText Then
                    Dim useTxt As String = docEdn.GetText(True)
                    If useTxt.Length > 0 Then
                        My.Computer.Clipboard.SetText(useTxt)
                        RtfBox.Paste()
                    End If
                End If
            End Using
        End If
        FormShow(ActEdt, Me, False)
    End Sub
    Private Sub TbrUnd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrUnd.Click
        RtfBox.Undo()
        RtfBox.Focus()
    End Sub
End Class
