Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

''' <summary>
''' HTML reports shown in a dialog's WebBrowser: the report page built from a title, header and
''' footer pairs and a data table; the report style settings (font, size, border, padding,
''' decimals, commas); and the report sent on to a file, the clipboard, a web browser, Excel, Word
''' or the drawing as MText.
''' </summary>
''' <remarks>
''' The dialogs call these both as SupExtWebBrowser.Member(...) and without the prefix, and call
''' SendToBrowser/Clipboard/Excel/Word without the prefix for grids and browsers alike. So the
''' unprefixed names live in modules (SendTo* for both in SupExtDataGrid, the rest here in
''' SupExtWebReport), and SupExtWebBrowser is a class whose shared members serve the prefixed
''' calls without adding a second module member of the same name.
''' The page goes into DocumentText and is also kept here per browser, so the output members work
''' where the browser does not render (an unparented browser, or a run-time without an engine).
''' </remarks>
Public NotInheritable Class SupExtWebBrowser
    Private Sub New()
    End Sub

#Region " Report "
    Public Shared Sub ReportGenerate(WebWin As WebBrowser, RepTit As String, RepHdr As Dictionary(Of String, String), RepTbl As DataTable, RepFtr As Dictionary(Of String, String))
        SupExtWebReport.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, RepFtr)
    End Sub
    Public Shared Function ReportBorder(WebWin As WebBrowser) As Boolean
        Return SupExtWebReport.ReportBorder(WebWin)
    End Function
    Public Shared Sub SetReportBorder(WebWin As WebBrowser, UseBdr As Boolean)
        SupExtWebReport.SetReportBorder(WebWin, UseBdr)
    End Sub
    Public Shared Function ReportFont(WebWin As WebBrowser) As String
        Return SupExtWebReport.ReportFont(WebWin)
    End Function
    Public Shared Sub SetReportFont(WebWin As WebBrowser, FntNam As String)
        SupExtWebReport.SetReportFont(WebWin, FntNam)
    End Sub
    Public Shared Function ReportSize(WebWin As WebBrowser) As Integer
        Return SupExtWebReport.ReportSize(WebWin)
    End Function
    Public Shared Sub SetReportSize(WebWin As WebBrowser, FntSiz As Integer)
        SupExtWebReport.SetReportSize(WebWin, FntSiz)
    End Sub
    Public Shared Function ReportPadding(WebWin As WebBrowser) As Integer
        Return SupExtWebReport.ReportPadding(WebWin)
    End Function
    Public Shared Sub SetReportPadding(WebWin As WebBrowser, CelPad As Integer)
        SupExtWebReport.SetReportPadding(WebWin, CelPad)
    End Sub
    Public Shared Function ReportDecimals(WebWin As WebBrowser) As Integer
        Return SupExtWebReport.ReportDecimals(WebWin)
    End Function
    Public Shared Sub SetReportDecimals(WebWin As WebBrowser, NumDec As Integer)
        SupExtWebReport.SetReportDecimals(WebWin, NumDec)
    End Sub
    Public Shared Function ReportCommas(WebWin As WebBrowser) As Boolean
        Return SupExtWebReport.ReportCommas(WebWin)
    End Function
    Public Shared Sub SetReportCommas(WebWin As WebBrowser, UseCom As Boolean)
        SupExtWebReport.SetReportCommas(WebWin, UseCom)
    End Sub
#End Region

#Region " Output "
    Public Shared Sub SaveAsFile(WebWin As WebBrowser, FilNam As String)
        SupExtWebReport.SaveAsFile(WebWin, FilNam)
    End Sub
    Public Shared Sub SendToBrowser(WebWin As WebBrowser)
        SupExtWebReport.ReportToBrowser(WebWin)
    End Sub
    Public Shared Sub SendToClipboard(WebWin As WebBrowser)
        SupExtWebReport.ReportToClipboard(WebWin)
    End Sub
    Public Shared Sub SendToExcel(WebWin As WebBrowser)
        SupExtWebReport.ReportToExcel(WebWin)
    End Sub
    Public Shared Sub SendToWord(WebWin As WebBrowser)
        SupExtWebReport.ReportToWord(WebWin)
    End Sub
    Public Shared Sub SendToMtext(WebWin As WebBrowser)
        SupExtWebReport.SendToMtext(WebWin)
    End Sub
#End Region

End Class

''' <summary>
''' The report members behind SupExtWebBrowser, for the calls made without a prefix.
''' </summary>
Public Module SupExtWebReport

#Region " Document "
    ''' <summary>Last page written to each browser by this module.</summary>
    Private ReadOnly HtmDic As New ConditionalWeakTable(Of WebBrowser, StrongBox(Of String))

    ''' <summary>Shows HtmStr in WebWin and keeps it for the output members.</summary>
    Friend Sub SetDocument(WebWin As WebBrowser, HtmStr As String)
        HtmDic.Remove(WebWin)
        HtmDic.Add(WebWin, New StrongBox(Of String)(HtmStr))
        WebWin.DocumentText = HtmStr
    End Sub

    ''' <summary>
    ''' The page in WebWin: the one the browser shows, or the one kept here when the browser holds
    ''' none.
    ''' </summary>
    Friend Function GetDocument(WebWin As WebBrowser) As String
        Dim DocStr As String = ""
        Try
            DocStr = WebWin.DocumentText
        Catch Ex As Exception
            DocStr = ""
        End Try
        Dim HtmBox As StrongBox(Of String) = Nothing
        If HtmDic.TryGetValue(WebWin, HtmBox) Then
            ' The browser may still show about:blank while it loads the kept page.
            If String.IsNullOrEmpty(DocStr) OrElse Not Regex.IsMatch(DocStr, "<t[dh]\b", RegexOptions.IgnoreCase) Then Return HtmBox.Value
        End If
        Return If(DocStr, "")
    End Function

    ''' <summary>Title of the page (its title element), for file names and captions.</summary>
    Friend Function DocumentTitle(HtmStr As String) As String
        Dim TitMat As Match = Regex.Match(HtmStr, "<title>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If TitMat.Success Then Return System.Net.WebUtility.HtmlDecode(TitMat.Groups(1).Value).Trim
        Return ""
    End Function
#End Region

#Region " Report Settings "
    ' The settings are kept per dialog (the form holding the browser) under MapWorks\HtmRep<form>.
    Private Function SetKey(WebWin As WebBrowser) As String
        Dim HstFrm As Form = If(WebWin Is Nothing, Nothing, WebWin.FindForm)
        Return "HtmRep" & If(HstFrm Is Nothing, "", HstFrm.Name)
    End Function

    ''' <summary>True when report tables are drawn with cell borders.</summary>
    Public Function ReportBorder(WebWin As WebBrowser) As Boolean
        Return SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "HtmBdr", True)
    End Function
    Public Sub SetReportBorder(WebWin As WebBrowser, UseBdr As Boolean)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "HtmBdr", UseBdr)
    End Sub

    ''' <summary>Font face of the report.</summary>
    Public Function ReportFont(WebWin As WebBrowser) As String
        Return SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "HtmFnt", "Arial")
    End Function
    Public Sub SetReportFont(WebWin As WebBrowser, FntNam As String)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "HtmFnt", FntNam)
    End Sub

    ''' <summary>HTML font size of the report, 1 (8 pt) to 7 (36 pt).</summary>
    Public Function ReportSize(WebWin As WebBrowser) As Integer
        Return Math.Max(1, Math.Min(7, SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "HtmSiz", 2)))
    End Function
    Public Sub SetReportSize(WebWin As WebBrowser, FntSiz As Integer)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "HtmSiz", Math.Max(1, Math.Min(7, FntSiz)))
    End Sub

    ''' <summary>Cell padding of the report tables, in pixels (0 to 20).</summary>
    Public Function ReportPadding(WebWin As WebBrowser) As Integer
        Return Math.Max(0, Math.Min(20, SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "HtmPad", 2)))
    End Function
    Public Sub SetReportPadding(WebWin As WebBrowser, CelPad As Integer)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "HtmPad", Math.Max(0, Math.Min(20, CelPad)))
    End Sub

    ''' <summary>Decimal places of the report's real numbers (0 to 8).</summary>
    Public Function ReportDecimals(WebWin As WebBrowser) As Integer
        Return Math.Max(0, Math.Min(8, SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "NumDec", 3)))
    End Function
    Public Sub SetReportDecimals(WebWin As WebBrowser, NumDec As Integer)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "NumDec", Math.Max(0, Math.Min(8, NumDec)))
    End Sub

    ''' <summary>True when the report's numbers carry thousands separators.</summary>
    Public Function ReportCommas(WebWin As WebBrowser) As Boolean
        Return SupExtRegistry.RegGetValue("MapWorks", SetKey(WebWin), "UseCom", False)
    End Function
    Public Sub SetReportCommas(WebWin As WebBrowser, UseCom As Boolean)
        SupExtRegistry.RegPutValue("MapWorks", SetKey(WebWin), "UseCom", UseCom)
    End Sub
#End Region

#Region " Report Generation "
    ''' <summary>
    ''' Builds the report page in WebWin with the browser's settings: the title, a two column table
    ''' of the header pairs (value in bold), the data table (one column per DataColumn, real numbers
    ''' with the report decimals and commas, numbers right aligned), and a two column table of the
    ''' footer pairs. Header, table and footer may each be Nothing.
    ''' </summary>
    Public Sub ReportGenerate(WebWin As WebBrowser, RepTit As String, RepHdr As Dictionary(Of String, String), RepTbl As DataTable, RepFtr As Dictionary(Of String, String))
        Dim FntNam As String = ReportFont(WebWin)
        Dim FntSiz As Integer = ReportSize(WebWin)
        Dim BdrVal As Integer = If(ReportBorder(WebWin), 1, 0)
        Dim PadVal As Integer = ReportPadding(WebWin)
        Dim NumDec As Integer = ReportDecimals(WebWin)
        Dim UseCom As Boolean = ReportCommas(WebWin)

        ' e.g. 3 decimals with commas: "#,##0.000"
        Dim DblFmt As String = If(UseCom, "#,##0", "0") & If(NumDec > 0, "." & New String("0"c, NumDec), "")
        Dim IntFmt As String = If(UseCom, "#,##0", "0")

        Dim FntBeg As String = "<font face='" & FntNam & "' size='" & FntSiz & "'>"
        Dim FntEnd As String = "</font>"
        Dim TblBeg As String = "<table style='border-collapse: collapse' border='" & BdrVal & "' bordercolor='#000000' cellpadding='" & PadVal & "'>"

        Dim Result As New StringBuilder(100000)
        Result.Append("<html><head><meta charset='utf-8'><title>" & SupExtDataTable.HtmEnc(If(RepTit, "")) & "</title></head><body>")

        'TITLE
        If Not String.IsNullOrEmpty(RepTit) Then
            Result.Append(FntBeg & "<b>" & SupExtDataTable.HtmEnc(RepTit) & "</b>" & FntEnd & "<br><br>")
            Result.AppendLine()
        End If

        'HEADER INFORMATION IN TWO COLUMN TABLE
        If RepHdr IsNot Nothing AndAlso RepHdr.Count > 0 Then
            Result.Append(PairTable(RepHdr, TblBeg, FntBeg, FntEnd))
            Result.Append("<br>")
            Result.AppendLine()
        End If

        'DATA TABLE
        If RepTbl IsNot Nothing AndAlso RepTbl.Columns.Count > 0 Then
            Result.Append(TblBeg)
            Result.Append("<tr>")
            For Each DatCol As DataColumn In RepTbl.Columns
                Result.Append("<th>" & FntBeg & "&nbsp;" & SupExtDataTable.HtmEnc(DatCol.ColumnName) & "&nbsp;" & FntEnd & "</th>")
            Next
            Result.Append("</tr>")
            Result.AppendLine()
            For Each DatRow As DataRow In RepTbl.Rows
                If DatRow.RowState = DataRowState.Deleted Then Continue For
                Result.Append("<tr>")
                For Each DatCol As DataColumn In RepTbl.Columns
                    Dim CelVal As Object = DatRow(DatCol)
                    Dim CelStr As String
                    Dim IsNum As Boolean = False
                    If CelVal Is Nothing OrElse IsDBNull(CelVal) Then
                        CelStr = ""
                    ElseIf TypeOf CelVal Is Double OrElse TypeOf CelVal Is Single OrElse TypeOf CelVal Is Decimal Then
                        CelStr = CDbl(CelVal).ToString(DblFmt) : IsNum = True
                    ElseIf TypeOf CelVal Is Integer OrElse TypeOf CelVal Is Long OrElse TypeOf CelVal Is Short OrElse TypeOf CelVal Is Byte Then
                        CelStr = CLng(CelVal).ToString(IntFmt) : IsNum = True
                    Else
                        CelStr = CelVal.ToString
                    End If
                    Dim TdaBeg As String = If(IsNum, "<td valign='top' align='right'>", "<td valign='top'>")
                    Result.Append(TdaBeg & FntBeg & "&nbsp;" & SupExtDataTable.HtmEnc(CelStr) & "&nbsp;" & FntEnd & "</td>")
                Next
                Result.Append("</tr>")
                Result.AppendLine()
            Next
            Result.Append("</table>")
            Result.Append("<br>")
        End If

        'FOOTER INFORMATION IN TWO COLUMN TABLE
        If RepFtr IsNot Nothing AndAlso RepFtr.Count > 0 Then
            Result.Append(PairTable(RepFtr, TblBeg, FntBeg, FntEnd))
        End If

        Result.Append("</body></html>")

        WebWin.SuspendLayout()
        SetDocument(WebWin, Result.ToString)
        WebWin.ResumeLayout()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>Key/value pairs as a two column table, the value in bold.</summary>
    Private Function PairTable(PaiDic As Dictionary(Of String, String), TblBeg As String, FntBeg As String, FntEnd As String) As String
        Dim Result As New StringBuilder
        Result.Append(TblBeg)
        For Each KeyPai As KeyValuePair(Of String, String) In PaiDic
            Result.Append("<tr>")
            Result.Append("<td valign='top'>" & FntBeg & SupExtDataTable.HtmEnc(KeyPai.Key) & FntEnd & "</td>")
            Result.Append("<td valign='top'>" & FntBeg & "<b>" & SupExtDataTable.HtmEnc(KeyPai.Value) & "</b>" & FntEnd & "</td>")
            Result.Append("</tr>")
        Next
        Result.Append("</table>")
        Return Result.ToString
    End Function
#End Region

#Region " Output "
    ''' <summary>Writes the report page to FilNam.</summary>
    Public Sub SaveAsFile(WebWin As WebBrowser, FilNam As String)
        File.WriteAllText(FilNam, GetDocument(WebWin), Encoding.UTF8)
    End Sub

    ''' <summary>Opens the report in the system's web browser (for printing).</summary>
    Friend Sub ReportToBrowser(WebWin As WebBrowser)
        OpenInBrowser(GetDocument(WebWin))
    End Sub

    ''' <summary>Copies the report to the clipboard as HTML and as tab separated text.</summary>
    Friend Sub ReportToClipboard(WebWin As WebBrowser)
        Dim HtmStr As String = GetDocument(WebWin)
        Dim ClpObj As New DataObject
        ClpObj.SetData(DataFormats.Html, ClipHtml(HtmStr))
        ClpObj.SetData(DataFormats.UnicodeText, HtmToTxt(HtmStr))
        ClpObj.SetData(DataFormats.Text, HtmToTxt(HtmStr))
        Clipboard.SetDataObject(ClpObj, True)
    End Sub

    ''' <summary>Opens the report as a new workbook in Excel.</summary>
    Friend Sub ReportToExcel(WebWin As WebBrowser)
        Dim HtmStr As String = GetDocument(WebWin)
        OpenInOffice("Excel.Application", TempFile(HtmStr, DocumentTitle(HtmStr), ".htm"))
    End Sub

    ''' <summary>Opens the report as a new document in Word.</summary>
    Friend Sub ReportToWord(WebWin As WebBrowser)
        Dim HtmStr As String = GetDocument(WebWin)
        OpenInOffice("Word.Application", TempFile(HtmStr, DocumentTitle(HtmStr), ".htm"))
    End Sub

    ''' <summary>
    ''' Places the report's text in the drawing as one MText at a picked point, table cells
    ''' separated by tabs, one line per row.
    ''' </summary>
    Public Sub SendToMtext(WebWin As WebBrowser)
        Dim TxtStr As String = HtmToTxt(GetDocument(WebWin))
        If TxtStr.Trim.Length = 0 Then Exit Sub

        Dim ActDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim PntRes As PromptPointResult = ActDoc.Editor.GetPoint(New PromptPointOptions(vbLf & "DS> Pick Report Insertion Point: "))
        If PntRes.Status <> PromptStatus.OK Then Exit Sub

        ' MText needs its own backslashes and braces escaped; lines join with \P.
        Dim MtxStr As String = TxtStr.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
        MtxStr = String.Join("\P", MtxStr.Split(ChrW(10)))

        Using ActDoc.LockDocument
            Dim ActDbs As Database = ActDoc.Database
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim CurSpc As BlockTableRecord = ActTrn.GetObject(ActDbs.CurrentSpaceId, OpenMode.ForWrite)
                Dim NewMtx As New MText
                NewMtx.SetDatabaseDefaults()
                NewMtx.Location = PntRes.Value.TransformBy(ActDoc.Editor.CurrentUserCoordinateSystem)
                NewMtx.TextHeight = ActDbs.Textsize
                NewMtx.Attachment = AttachmentPoint.TopLeft
                NewMtx.Contents = MtxStr
                CurSpc.AppendEntity(NewMtx)
                ActTrn.AddNewlyCreatedDBObject(NewMtx, True)
                ActTrn.Commit()
            End Using
        End Using
    End Sub
#End Region

#Region " Output Support "
    ''' <summary>
    ''' The page as plain text: one line per table row with cells separated by tabs, line breaks
    ''' where the page breaks lines, tags and title dropped, entities decoded.
    ''' </summary>
    Friend Function HtmToTxt(HtmStr As String) As String
        Dim TxtStr As String = HtmStr
        TxtStr = Regex.Replace(TxtStr, "<(head|title|script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Source line breaks are only white space in HTML.
        TxtStr = Regex.Replace(TxtStr, "[\r\n]+", " ")
        TxtStr = Regex.Replace(TxtStr, "<br\s*/?>|</tr\s*>|</p\s*>|</h\d\s*>|<hr[^>]*>|</table\s*>|</div\s*>", vbLf, RegexOptions.IgnoreCase)
        TxtStr = Regex.Replace(TxtStr, "</t[dh]\s*>", vbTab, RegexOptions.IgnoreCase)
        TxtStr = Regex.Replace(TxtStr, "<[^>]*>", "")
        TxtStr = System.Net.WebUtility.HtmlDecode(TxtStr).Replace(ChrW(160), " "c)

        Dim LinLst As New List(Of String)
        For Each LinStr As String In TxtStr.Split(ChrW(10))
            Dim CelLst As List(Of String) = LinStr.Split(ChrW(9)).Select(Function(c) Regex.Replace(c, " {2,}", " ").Trim).ToList
            Dim NewLin As String = String.Join(vbTab, CelLst).TrimEnd(ChrW(9), " "c)
            ' Runs of blank lines become one.
            If NewLin.Length = 0 AndAlso (LinLst.Count = 0 OrElse LinLst(LinLst.Count - 1).Length = 0) Then Continue For
            LinLst.Add(NewLin)
        Next
        While LinLst.Count > 0 AndAlso LinLst(LinLst.Count - 1).Length = 0
            LinLst.RemoveAt(LinLst.Count - 1)
        End While
        Return String.Join(vbLf, LinLst)
    End Function

    ''' <summary>
    ''' HtmStr in the clipboard's HTML format: a header giving the byte offsets of the page and of
    ''' the fragment (the body).
    ''' </summary>
    Friend Function ClipHtml(HtmStr As String) As String
        Dim BodMat As Match = Regex.Match(HtmStr, "<body[^>]*>(.*)</body>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim FrgStr As String = If(BodMat.Success, BodMat.Groups(1).Value, HtmStr)
        Dim PagBeg As String = "<html><body><!--StartFragment-->"
        Dim PagEnd As String = "<!--EndFragment--></body></html>"
        Dim HdrFmt As String = "Version:0.9" & vbCrLf & "StartHTML:{0:0000000000}" & vbCrLf & "EndHTML:{1:0000000000}" & vbCrLf & "StartFragment:{2:0000000000}" & vbCrLf & "EndFragment:{3:0000000000}" & vbCrLf
        Dim HdrLen As Integer = String.Format(HdrFmt, 0, 0, 0, 0).Length
        Dim FrgBeg As Integer = HdrLen + Encoding.UTF8.GetByteCount(PagBeg)
        Dim FrgEnd As Integer = FrgBeg + Encoding.UTF8.GetByteCount(FrgStr)
        Dim DocEnd As Integer = FrgEnd + Encoding.UTF8.GetByteCount(PagEnd)
        Return String.Format(HdrFmt, HdrLen, DocEnd, FrgBeg, FrgEnd) & PagBeg & FrgStr & PagEnd
    End Function

    ''' <summary>Writes FilTxt to a new file in the temporary folder named after FilTit; returns its path.</summary>
    Friend Function TempFile(FilTxt As String, FilTit As String, FilExt As String) As String
        Dim FilNam As String = If(String.IsNullOrWhiteSpace(FilTit), "Report", FilTit)
        For Each BadChr As Char In Path.GetInvalidFileNameChars
            FilNam = FilNam.Replace(BadChr, "_"c)
        Next
        Dim TmpFil As String = Path.Combine(Path.GetTempPath, FilNam & " " & Now.ToString("yyyyMMddHHmmssfff") & FilExt)
        File.WriteAllText(TmpFil, FilTxt, Encoding.UTF8)
        Return TmpFil
    End Function

    ''' <summary>Opens a page in the system's web browser.</summary>
    Friend Sub OpenInBrowser(HtmStr As String)
        Dim TmpFil As String = TempFile(HtmStr, DocumentTitle(HtmStr), ".htm")
        Try
            Process.Start(New ProcessStartInfo(TmpFil) With {.UseShellExecute = True})
        Catch Ex As Exception
            EchoMessage("DS> Unable to Open Browser (" & Ex.Message & "), Report Saved As: " & TmpFil)
        End Try
    End Sub

    ''' <summary>
    ''' Starts Excel or Word (by ProgId) and opens FilNam in it: a page opens as a workbook in
    ''' Excel and as a document in Word.
    ''' </summary>
    Friend Sub OpenInOffice(PrgIdn As String, FilNam As String)
        Dim OfcApp As Object
        Try
            OfcApp = CreateObject(PrgIdn)
        Catch Ex As Exception
            EchoMessage("DS> Unable to Start " & PrgIdn.Split("."c)(0) & ", Report Saved As: " & FilNam)
            Exit Sub
        End Try
        If PrgIdn.StartsWith("Excel") Then
            OfcApp.Workbooks.Open(FilNam)
        Else
            OfcApp.Documents.Open(FilNam)
        End If
        OfcApp.Visible = True
    End Sub

    ''' <summary>A line on the command line.</summary>
    Friend Sub EchoMessage(MsgStr As String)
        Dim ActDoc As Document = Application.DocumentManager.MdiActiveDocument
        If ActDoc IsNot Nothing Then ActDoc.Editor.WriteMessage(vbLf & MsgStr)
    End Sub
#End Region

#Region "Rich Text"
    ''' <summary>
    ''' Places the box's text in the drawing as one MText at a picked point, its lines as MText
    ''' lines.
    ''' </summary>
    <Extension>
    Public Sub SendToMtext(ByVal RtfBox As RichTextBox)
        Dim TxtStr As String = RtfBox.Text
        If TxtStr.Trim.Length = 0 Then Exit Sub

        Dim ActDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim PntRes As PromptPointResult = ActDoc.Editor.GetPoint(New PromptPointOptions(vbLf & "DS> Pick Text Insertion Point: "))
        If PntRes.Status <> PromptStatus.OK Then Exit Sub

        ' MText needs its own backslashes and braces escaped; lines join with \P.
        Dim MtxStr As String = TxtStr.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
        MtxStr = String.Join("\P", MtxStr.Replace(vbCr, "").Split(ChrW(10)))

        Using ActDoc.LockDocument
            Dim ActDbs As Database = ActDoc.Database
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim CurSpc As BlockTableRecord = ActTrn.GetObject(ActDbs.CurrentSpaceId, OpenMode.ForWrite)
                Dim NewMtx As New MText
                NewMtx.SetDatabaseDefaults()
                NewMtx.Location = PntRes.Value.TransformBy(ActDoc.Editor.CurrentUserCoordinateSystem)
                NewMtx.TextHeight = ActDbs.Textsize
                NewMtx.Attachment = AttachmentPoint.TopLeft
                NewMtx.Contents = MtxStr
                CurSpc.AppendEntity(NewMtx)
                ActTrn.AddNewlyCreatedDBObject(NewMtx, True)
                ActTrn.Commit()
            End Using
        End Using
    End Sub
#End Region

End Module
