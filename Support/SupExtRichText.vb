Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

''' <summary>
''' The legal description editors' rich text boxes: text and its bold, italic and underline runs to
''' and from the simple HTML the templates are kept in, highlights, find, and the text sent on to a
''' web browser or the drawing.
''' </summary>
Public Module SupExtRichText

#Region "Html"
    ''' <summary>
    ''' SetHtml: Fills The Box From Html (b/strong, i/em, u, br and p with its align; other tags
    ''' are dropped, white space runs become one space as a browser shows them)
    ''' </summary>
    <Extension>
    Public Sub SetHtml(ByVal RtfBox As RichTextBox, ByVal HtmStr As String)
        Dim TxtBld As New System.Text.StringBuilder
        Dim RunLst As New List(Of Tuple(Of Integer, Integer, FontStyle))   'start, length, style
        Dim CenLst As New List(Of Tuple(Of Integer, Integer, HorizontalAlignment))   'paragraph start, end, alignment
        Dim BldCnt As Integer = 0, ItaCnt As Integer = 0, UndCnt As Integer = 0
        Dim ParBeg As Integer = 0
        Dim ParAln As HorizontalAlignment = HorizontalAlignment.Left
        Dim WrkStr As String = Regex.Replace(If(HtmStr, ""), "<(head|title|script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each TokMat As Match In Regex.Matches(WrkStr, "<[^>]*>|[^<]+")
            Dim TokStr As String = TokMat.Value
            If Not TokStr.StartsWith("<") Then
                Dim RunStr As String = System.Net.WebUtility.HtmlDecode(Regex.Replace(TokStr, "\s+", " ")).Replace(ChrW(160), " "c)
                'a space at a line start shows nothing
                If TxtBld.Length = 0 OrElse TxtBld(TxtBld.Length - 1) = vbLf Then RunStr = RunStr.TrimStart(" "c)
                If RunStr.Length = 0 Then Continue For
                Dim RunSty As FontStyle = FontStyle.Regular
                If BldCnt > 0 Then RunSty = RunSty Or FontStyle.Bold
                If ItaCnt > 0 Then RunSty = RunSty Or FontStyle.Italic
                If UndCnt > 0 Then RunSty = RunSty Or FontStyle.Underline
                If RunSty <> FontStyle.Regular Then RunLst.Add(Tuple.Create(TxtBld.Length, RunStr.Length, RunSty))
                TxtBld.Append(RunStr)
                Continue For
            End If
            Dim TagMat As Match = Regex.Match(TokStr, "^<\s*(/?)\s*(\w+)([^>]*)>")
            If Not TagMat.Success Then Continue For
            Dim EndTag As Boolean = TagMat.Groups(1).Value = "/"
            Dim StpVal As Integer = If(EndTag, -1, 1)
            Select Case TagMat.Groups(2).Value.ToLowerInvariant
                Case "b", "strong" : BldCnt = Math.Max(0, BldCnt + StpVal)
                Case "i", "em" : ItaCnt = Math.Max(0, ItaCnt + StpVal)
                Case "u" : UndCnt = Math.Max(0, UndCnt + StpVal)
                Case "br" : TxtBld.Append(vbLf)
                Case "p"
                    If EndTag Then
                        If ParAln <> HorizontalAlignment.Left Then CenLst.Add(Tuple.Create(ParBeg, TxtBld.Length, ParAln))
                        ParAln = HorizontalAlignment.Left
                    End If
                    'paragraphs stand apart by one empty line
                    If TxtBld.Length > 0 Then
                        Do While Not TxtBld.ToString.EndsWith(vbLf & vbLf)
                            TxtBld.Append(vbLf)
                        Loop
                    End If
                    If Not EndTag Then
                        ParBeg = TxtBld.Length
                        Dim AlnMat As Match = Regex.Match(TagMat.Groups(3).Value, "align\s*=\s*[""']?(\w+)", RegexOptions.IgnoreCase)
                        Select Case If(AlnMat.Success, AlnMat.Groups(1).Value.ToLowerInvariant, "")
                            Case "center" : ParAln = HorizontalAlignment.Center
                            Case "right" : ParAln = HorizontalAlignment.Right
                            Case Else : ParAln = HorizontalAlignment.Left
                        End Select
                    End If
            End Select
        Next
        If ParAln <> HorizontalAlignment.Left Then CenLst.Add(Tuple.Create(ParBeg, TxtBld.Length, ParAln))
        Dim TxtStr As String = TxtBld.ToString.TrimEnd(ChrW(10))
        RtfBox.Text = TxtStr
        Dim BasFnt As Font = RtfBox.Font
        For Each RunItm As Tuple(Of Integer, Integer, FontStyle) In RunLst
            If RunItm.Item1 >= TxtStr.Length Then Continue For
            RtfBox.Select(RunItm.Item1, Math.Min(RunItm.Item2, TxtStr.Length - RunItm.Item1))
            RtfBox.SelectionFont = New Font(BasFnt, RunItm.Item3)
        Next
        For Each ParItm As Tuple(Of Integer, Integer, HorizontalAlignment) In CenLst
            If ParItm.Item1 > TxtStr.Length Then Continue For
            RtfBox.Select(ParItm.Item1, Math.Max(0, Math.Min(ParItm.Item2, TxtStr.Length) - ParItm.Item1))
            RtfBox.SelectionAlignment = ParItm.Item3
        Next
        RtfBox.Select(0, 0)
    End Sub

    ''' <summary>
    ''' GetHtml: The Box's Text As Html (bold, italic and underline runs as b, i and u; line breaks
    ''' as br)
    ''' </summary>
    <Extension>
    Public Function GetHtml(ByVal RtfBox As RichTextBox) As String
        Dim TxtStr As String = RtfBox.Text
        Dim HtmBld As New System.Text.StringBuilder
        Dim SelBeg As Integer = RtfBox.SelectionStart, SelLen As Integer = RtfBox.SelectionLength
        Dim CurSty As FontStyle = FontStyle.Regular
        For ChrIdx As Integer = 0 To TxtStr.Length - 1
            Dim ChrVal As Char = TxtStr(ChrIdx)
            'a line break closes the runs (each line opens its own)
            Dim NewSty As FontStyle = FontStyle.Regular
            If ChrVal <> vbLf Then
                RtfBox.Select(ChrIdx, 1)
                Dim ChrFnt As Font = RtfBox.SelectionFont
                NewSty = If(ChrFnt Is Nothing, FontStyle.Regular, ChrFnt.Style) And (FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)
            End If
            If NewSty <> CurSty Then
                HtmBld.Append(StyleTags(CurSty, True))
                HtmBld.Append(StyleTags(NewSty, False))
                CurSty = NewSty
            End If
            Select Case ChrVal
                Case ChrW(10) : HtmBld.Append("<br>")
                Case ChrW(13)
                Case Else : HtmBld.Append(System.Net.WebUtility.HtmlEncode(ChrVal.ToString))
            End Select
        Next
        HtmBld.Append(StyleTags(CurSty, True))
        RtfBox.Select(SelBeg, SelLen)
        Return HtmBld.ToString
    End Function

    ''' <summary>The opening (or closing, in reverse order) b, i and u tags of a style.</summary>
    Private Function StyleTags(ByVal FntSty As FontStyle, ByVal EndTag As Boolean) As String
        Dim TagLst As New List(Of String)
        If (FntSty And FontStyle.Bold) <> 0 Then TagLst.Add("b")
        If (FntSty And FontStyle.Italic) <> 0 Then TagLst.Add("i")
        If (FntSty And FontStyle.Underline) <> 0 Then TagLst.Add("u")
        If EndTag Then
            TagLst.Reverse()
            Return String.Concat(TagLst.Select(Function(t) "</" & t & ">"))
        End If
        Return String.Concat(TagLst.Select(Function(t) "<" & t & ">"))
    End Function

    ''' <summary>
    ''' RichText: The Page The Browser Holds, As Rich Text (through SetHtml)
    ''' </summary>
    <Extension>
    Public Function RichText(ByVal WebWin As WebBrowser) As String
        Dim HtmStr As String = SupExtWebReport.GetDocument(WebWin)
        'a browser that renders nothing here still knows the file it was sent to
        If String.IsNullOrEmpty(HtmStr) AndAlso WebWin.Url IsNot Nothing AndAlso WebWin.Url.IsFile Then
            HtmStr = IO.File.ReadAllText(WebWin.Url.LocalPath)
        End If
        Using TmpBox As New RichTextBox
            TmpBox.SetHtml(HtmStr)
            Return TmpBox.Rtf
        End Using
    End Function
#End Region

#Region "Editing"
    ''' <summary>
    ''' SetBackColor: Highlights The Characters From BegIdx Up To (not including) EndIdx
    ''' </summary>
    <Extension>
    Public Sub SetBackColor(ByVal RtfBox As RichTextBox, ByVal BegIdx As Integer, ByVal EndIdx As Integer, ByVal BakClr As Color)
        If BegIdx < 0 OrElse EndIdx <= BegIdx OrElse BegIdx >= RtfBox.TextLength Then Exit Sub
        Dim SelBeg As Integer = RtfBox.SelectionStart, SelLen As Integer = RtfBox.SelectionLength
        RtfBox.Select(BegIdx, Math.Min(EndIdx, RtfBox.TextLength) - BegIdx)
        RtfBox.SelectionBackColor = BakClr
        RtfBox.Select(SelBeg, SelLen)
    End Sub

    Private FndStr As String = ""

    ''' <summary>
    ''' FindDialog: Asks For A Text And Selects Its Next Match After The Caret (case ignored),
    ''' searching again from the top when none follows
    ''' </summary>
    <Extension>
    Public Sub FindDialog(ByVal RtfBox As RichTextBox)
        Dim NewStr As String = InputBox("Find What:", "Find", FndStr)
        If NewStr.Length = 0 Then Exit Sub
        FndStr = NewStr
        Dim FndIdx As Integer = -1
        Dim BegIdx As Integer = RtfBox.SelectionStart + RtfBox.SelectionLength
        If BegIdx < RtfBox.TextLength Then FndIdx = RtfBox.Find(FndStr, BegIdx, RichTextBoxFinds.None)
        If FndIdx < 0 Then FndIdx = RtfBox.Find(FndStr, 0, RichTextBoxFinds.None)
        If FndIdx < 0 Then
            MsgBox("'" & FndStr & "' Not Found", MsgBoxStyle.Information, "Find")
        Else
            RtfBox.Select(FndIdx, FndStr.Length)
            RtfBox.ScrollToCaret()
        End If
        RtfBox.Focus()
    End Sub
#End Region

End Module
