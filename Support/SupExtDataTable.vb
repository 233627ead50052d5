Imports System.IO
Imports System.Text
Imports Teigha.DatabaseServices

''' <summary>
''' DataTable helpers: CSV, HTML, XML, clipboard and dBase (DBF) in and out, and the DBF field
''' record shared with the shapefile readers and writers.
''' </summary>
Public Module SupExtDataTable

#Region " Types "
    ''' <summary>
    ''' One dBase field: name (up to 10 characters), type code (C, N, F, D, L, M), length and
    ''' decimal places, as held in a DBF header.
    ''' </summary>
    Public Class DataField
        Public FldNam As String = ""
        Public FldTyp As String = "C"
        Public FldLen As Integer = 0
        Public FldDec As Integer = 0
        Public Overrides Function ToString() As String
            Return FldNam & " (" & FldTyp & FldLen & "." & FldDec & ")"
        End Function
    End Class
#End Region

#Region " Columns & Rows "
    ''' <summary>
    ''' Index of the first column whose name starts with ColKey (case ignored), e.g. "NOR" finds
    ''' "Northing". -1 when none does.
    ''' </summary>
    Public Function FindColumn(DatTbl As DataTable, ColKey As String) As Integer
        Dim KeyStr As String = ColKey.ToUpper
        For ColIdx As Integer = 0 To DatTbl.Columns.Count - 1
            If DatTbl.Columns(ColIdx).ColumnName.Trim.ToUpper.StartsWith(KeyStr) Then Return ColIdx
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes every row whose cells are all null or blank.
    ''' </summary>
    Public Sub PurgeEmptyRows(DatTbl As DataTable)
        For RowIdx As Integer = DatTbl.Rows.Count - 1 To 0 Step -1
            Dim RowEmp As Boolean = True
            For Each CelVal As Object In DatTbl.Rows(RowIdx).ItemArray
                If CelVal IsNot Nothing AndAlso Not IsDBNull(CelVal) AndAlso CelVal.ToString.Trim.Length > 0 Then
                    RowEmp = False
                    Exit For
                End If
            Next
            If RowEmp Then DatTbl.Rows.RemoveAt(RowIdx)
        Next
        DatTbl.AcceptChanges()
    End Sub
#End Region

#Region " CSV "
    ''' <summary>
    ''' Loads a comma separated file into DatTbl: the first line names the columns (String
    ''' columns), each further line is a row. Quoted fields may hold commas, doubled quotes and
    ''' line breaks. Blank lines are skipped; short lines leave their last cells empty.
    ''' </summary>
    Public Sub LoadCSV(DatTbl As DataTable, FilNam As String)
        Dim RecLst As List(Of List(Of String)) = CsvRecords(File.ReadAllText(FilNam))
        If RecLst.Count = 0 Then Exit Sub

        ' Header: blank names get ColumnN, repeated names a numeric suffix.
        Dim ColOff As Integer = DatTbl.Columns.Count
        For Each HdrStr As String In RecLst(0)
            Dim ColNam As String = HdrStr.Trim
            If ColNam.Length = 0 Then ColNam = "Column" & (DatTbl.Columns.Count + 1).ToString
            Dim BasNam As String = ColNam, DupCnt As Integer = 1
            While DatTbl.Columns.Contains(ColNam)
                DupCnt += 1 : ColNam = BasNam & DupCnt.ToString
            End While
            DatTbl.Columns.Add(ColNam, GetType(String))
        Next

        For RecIdx As Integer = 1 To RecLst.Count - 1
            Dim RecFld As List(Of String) = RecLst(RecIdx)
            If RecFld.Count = 1 AndAlso RecFld(0).Trim.Length = 0 Then Continue For
            Dim NewRow As DataRow = DatTbl.NewRow
            For FldIdx As Integer = 0 To Math.Min(RecFld.Count, DatTbl.Columns.Count - ColOff) - 1
                NewRow(ColOff + FldIdx) = RecFld(FldIdx)
            Next
            DatTbl.Rows.Add(NewRow)
        Next
    End Sub

    ''' <summary>
    ''' Writes DatTbl as comma separated text: a header line of column names, then one line per
    ''' row. Fields holding commas, quotes or line breaks are quoted.
    ''' </summary>
    Public Sub SaveCSV(DatTbl As DataTable, FilNam As String)
        Dim OutStr As New StringBuilder
        OutStr.AppendLine(String.Join(",", DatTbl.Columns.Cast(Of DataColumn).Select(Function(c) CsvField(c.ColumnName))))
        For Each DatRow As DataRow In DatTbl.Rows
            If DatRow.RowState = DataRowState.Deleted Then Continue For
            OutStr.AppendLine(String.Join(",", DatRow.ItemArray.Select(Function(v) CsvField(CellText(v)))))
        Next
        File.WriteAllText(FilNam, OutStr.ToString)
    End Sub

    ''' <summary>Splits CSV text into records of fields (RFC 4180 quoting).</summary>
    Friend Function CsvRecords(CsvTxt As String) As List(Of List(Of String))
        Dim RecLst As New List(Of List(Of String))
        Dim CurRec As New List(Of String)
        Dim CurFld As New StringBuilder
        Dim InQuo As Boolean = False
        Dim ChrIdx As Integer = 0
        Dim HasDat As Boolean = False
        While ChrIdx < CsvTxt.Length
            Dim CurChr As Char = CsvTxt(ChrIdx)
            If InQuo Then
                If CurChr = """"c Then
                    If ChrIdx + 1 < CsvTxt.Length AndAlso CsvTxt(ChrIdx + 1) = """"c Then
                        CurFld.Append(""""c) : ChrIdx += 1
                    Else
                        InQuo = False
                    End If
                Else
                    CurFld.Append(CurChr)
                End If
            Else
                Select Case CurChr
                    Case """"c
                        InQuo = True : HasDat = True
                    Case ","c
                        CurRec.Add(CurFld.ToString) : CurFld.Clear() : HasDat = True
                    Case ControlChars.Cr, ControlChars.Lf
                        ' CR LF counts as one break.
                        If CurChr = ControlChars.Cr AndAlso ChrIdx + 1 < CsvTxt.Length AndAlso CsvTxt(ChrIdx + 1) = ControlChars.Lf Then ChrIdx += 1
                        CurRec.Add(CurFld.ToString) : CurFld.Clear()
                        RecLst.Add(CurRec) : CurRec = New List(Of String) : HasDat = False
                    Case Else
                        CurFld.Append(CurChr) : HasDat = True
                End Select
            End If
            ChrIdx += 1
        End While
        If HasDat OrElse CurFld.Length > 0 Then
            CurRec.Add(CurFld.ToString)
            RecLst.Add(CurRec)
        End If
        Return RecLst
    End Function

    Friend Function CsvField(FldStr As String) As String
        If FldStr.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & FldStr.Replace("""", """""") & """"
        End If
        Return FldStr
    End Function

    ''' <summary>A cell value as text; null is empty.</summary>
    Friend Function CellText(CelVal As Object) As String
        If CelVal Is Nothing OrElse IsDBNull(CelVal) Then Return ""
        Return CelVal.ToString
    End Function
#End Region

#Region " HTML, XML & Clipboard "
    ''' <summary>
    ''' Writes DatTbl as a web page: the table name as title, one header row of column names and
    ''' one row per data row.
    ''' </summary>
    Public Sub SaveHTML(DatTbl As DataTable, FilNam As String)
        File.WriteAllText(FilNam, TableHtml(DatTbl), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Writes DatTbl as XML with its schema, so it reads back with DataTable.ReadXml.
    ''' </summary>
    Public Sub SaveXml(DatTbl As DataTable, FilNam As String)
        ' WriteXml needs a table name.
        If String.IsNullOrEmpty(DatTbl.TableName) Then DatTbl.TableName = Path.GetFileNameWithoutExtension(FilNam)
        DatTbl.WriteXml(FilNam, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Copies DatTbl to the clipboard as tab separated text with a header line (pastes into a
    ''' sheet one cell per value) and as HTML.
    ''' </summary>
    Public Sub SaveClip(DatTbl As DataTable)
        Dim TabStr As New StringBuilder
        TabStr.AppendLine(String.Join(vbTab, DatTbl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each DatRow As DataRow In DatTbl.Rows
            If DatRow.RowState = DataRowState.Deleted Then Continue For
            TabStr.AppendLine(String.Join(vbTab, DatRow.ItemArray.Select(Function(v) CellText(v).Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbTab, " "))))
        Next
        Dim ClpObj As New DataObject
        ClpObj.SetData(DataFormats.UnicodeText, TabStr.ToString)
        ClpObj.SetData(DataFormats.Text, TabStr.ToString)
        ClpObj.SetData(DataFormats.Html, SupExtWebReport.ClipHtml(TableHtml(DatTbl)))
        Clipboard.SetDataObject(ClpObj, True)
    End Sub

    ''' <summary>The table as a plain HTML page.</summary>
    Friend Function TableHtml(DatTbl As DataTable) As String
        Dim HtmStr As New StringBuilder
        HtmStr.Append("<html><head><meta charset='utf-8'><title>" & HtmEnc(DatTbl.TableName) & "</title></head><body>")
        HtmStr.Append("<table style='border-collapse: collapse' border='1' bordercolor='#000000' cellpadding='2'>")
        HtmStr.Append("<tr>")
        For Each DatCol As DataColumn In DatTbl.Columns
            HtmStr.Append("<th>" & HtmEnc(DatCol.ColumnName) & "</th>")
        Next
        HtmStr.Append("</tr>")
        For Each DatRow As DataRow In DatTbl.Rows
            If DatRow.RowState = DataRowState.Deleted Then Continue For
            HtmStr.Append("<tr>")
            For Each CelVal As Object In DatRow.ItemArray
                HtmStr.Append("<td>" & HtmEnc(CellText(CelVal)) & "</td>")
            Next
            HtmStr.Append("</tr>")
            HtmStr.AppendLine()
        Next
        HtmStr.Append("</table></body></html>")
        Return HtmStr.ToString
    End Function

    ''' <summary>Text made safe for HTML; empty becomes a non-breaking space, breaks become &lt;br&gt;.</summary>
    Friend Function HtmEnc(TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return "&nbsp;"
        Return System.Net.WebUtility.HtmlEncode(TxtStr).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
    End Function
#End Region

#Region " DBF "
    ''' <summary>
    ''' Reads the field list from the header of a dBase (DBF) file.
    ''' </summary>
    Public Function DbfFields(FilNam As String) As List(Of DataField)
        Dim FldLst As New List(Of DataField)
        Using DbfStr As New FileStream(FilNam, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using DbfRed As New BinaryReader(DbfStr)
                DbfStr.Seek(8, SeekOrigin.Begin)
                Dim HdrLen As Integer = DbfRed.ReadUInt16
                ' Field records are 32 bytes each, from byte 32 up to the 0x0D terminator.
                DbfStr.Seek(32, SeekOrigin.Begin)
                For FldIdx As Integer = 1 To (HdrLen - 1) \ 32 - 1
                    Dim FldBuf As Byte() = DbfRed.ReadBytes(32)
                    If FldBuf.Length < 32 OrElse FldBuf(0) = &HD Then Exit For
                    Dim NewFld As New DataField
                    NewFld.FldNam = Encoding.ASCII.GetString(FldBuf, 0, 11).Split(ChrW(0))(0).Trim
                    NewFld.FldTyp = ChrW(FldBuf(11)).ToString
                    NewFld.FldLen = FldBuf(16)
                    NewFld.FldDec = FldBuf(17)
                    FldLst.Add(NewFld)
                Next
            End Using
        End Using
        Return FldLst
    End Function

    ''' <summary>
    ''' Writes DatTbl as a dBase III file. String columns become C fields as wide as their longest
    ''' value (1 to 254), Double/Single/Decimal columns N fields of 19.8, integer columns N fields
    ''' of 11, Boolean L and DateTime D. Names are cut to 10 characters.
    ''' </summary>
    Public Sub SaveDBF(DatTbl As DataTable, FilNam As String)
        Dim RowLst As List(Of DataRow) = DatTbl.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).ToList
        Dim FldLst As New List(Of DataField)
        For Each DatCol As DataColumn In DatTbl.Columns
            Dim NewFld As New DataField
            NewFld.FldNam = If(DatCol.ColumnName.Length > 10, DatCol.ColumnName.Substring(0, 10), DatCol.ColumnName)
            Select Case Type.GetTypeCode(DatCol.DataType)
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    NewFld.FldTyp = "N" : NewFld.FldLen = 19 : NewFld.FldDec = 8
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    NewFld.FldTyp = "N" : NewFld.FldLen = 11
                Case TypeCode.Boolean
                    NewFld.FldTyp = "L" : NewFld.FldLen = 1
                Case TypeCode.DateTime
                    NewFld.FldTyp = "D" : NewFld.FldLen = 8
                Case Else
                    Dim MaxLen As Integer = 1
                    For Each DatRow As DataRow In RowLst
                        MaxLen = Math.Max(MaxLen, Encoding.UTF8.GetByteCount(CellText(DatRow(DatCol))))
                    Next
                    NewFld.FldTyp = "C" : NewFld.FldLen = Math.Min(254, MaxLen)
            End Select
            FldLst.Add(NewFld)
        Next

        Dim HdrLen As Integer = 32 + 32 * FldLst.Count + 1
        Dim RecLen As Integer = 1 + FldLst.Sum(Function(f) f.FldLen)
        Using DbfStr As New FileStream(FilNam, FileMode.Create, FileAccess.Write)
            Using DbfWrt As New BinaryWriter(DbfStr)
                ' Header: version, date of last update, record count, header and record lengths.
                DbfWrt.Write(CByte(3))
                DbfWrt.Write(CByte(Now.Year - 1900)) : DbfWrt.Write(CByte(Now.Month)) : DbfWrt.Write(CByte(Now.Day))
                DbfWrt.Write(CUInt(RowLst.Count))
                DbfWrt.Write(CUShort(HdrLen))
                DbfWrt.Write(CUShort(RecLen))
                DbfWrt.Write(New Byte(19) {})
                For Each CurFld As DataField In FldLst
                    Dim NamBuf(10) As Byte
                    Dim NamByt As Byte() = Encoding.ASCII.GetBytes(CurFld.FldNam)
                    Array.Copy(NamByt, NamBuf, Math.Min(10, NamByt.Length))
                    DbfWrt.Write(NamBuf)
                    DbfWrt.Write(CByte(AscW(CurFld.FldTyp)))
                    DbfWrt.Write(New Byte(3) {})
                    DbfWrt.Write(CByte(CurFld.FldLen))
                    DbfWrt.Write(CByte(CurFld.FldDec))
                    DbfWrt.Write(New Byte(13) {})
                Next
                DbfWrt.Write(CByte(&HD))

                Dim InvCul As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                For Each DatRow As DataRow In RowLst
                    DbfWrt.Write(CByte(AscW(" "c)))
                    For FldIdx As Integer = 0 To FldLst.Count - 1
                        Dim CurFld As DataField = FldLst(FldIdx)
                        Dim CelVal As Object = DatRow(FldIdx)
                        Dim ValStr As String = ""
                        If CelVal IsNot Nothing AndAlso Not IsDBNull(CelVal) Then
                            Select Case CurFld.FldTyp
                                Case "N"
                                    ValStr = Convert.ToDouble(CelVal, InvCul).ToString("F" & CurFld.FldDec, InvCul)
                                Case "L"
                                    ValStr = If(CBool(CelVal), "T", "F")
                                Case "D"
                                    ValStr = CDate(CelVal).ToString("yyyyMMdd", InvCul)
                                Case Else
                                    ValStr = CelVal.ToString
                            End Select
                        End If
                        Dim ValByt As Byte() = Encoding.UTF8.GetBytes(ValStr)
                        If ValByt.Length > CurFld.FldLen Then
                            ' Numbers too wide keep their leading digits; text is cut at the end.
                            ReDim Preserve ValByt(CurFld.FldLen - 1)
                        End If
                        Dim PadByt As Byte() = Enumerable.Repeat(CByte(32), CurFld.FldLen - ValByt.Length).ToArray
                        ' Numbers are right aligned, everything else left aligned.
                        If CurFld.FldTyp = "N" Then
                            DbfWrt.Write(PadByt) : DbfWrt.Write(ValByt)
                        Else
                            DbfWrt.Write(ValByt) : DbfWrt.Write(PadByt)
                        End If
                    Next
                Next
                DbfWrt.Write(CByte(&H1A))
            End Using
        End Using
    End Sub
#End Region

#Region "Extended Data Fields"
    ''' <summary>The fields of the objects' extended data (AppNam), in the order first seen: "N" when every value of the field is a number, else "C"; length and decimals from the widest value.</summary>
    ''' <remarks>Needs an open transaction (the objects are read).</remarks>
    Public Function ExtendedFields(ByVal OidLst As List(Of ObjectId), Optional ByVal AppNam As String = "DSMW_XDATA") As List(Of DataField)
        Dim FldLst As New List(Of DataField)
        Dim FldDic As New Dictionary(Of String, DataField)(StringComparer.OrdinalIgnoreCase)
        For Each ObjOid As ObjectId In OidLst
            Dim XdtDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(ObjOid.GetObject(OpenMode.ForRead), AppNam)
            For Each XdtKvp As KeyValuePair(Of String, String) In XdtDic
                Dim WrkFld As DataField = Nothing
                If Not FldDic.TryGetValue(XdtKvp.Key, WrkFld) Then
                    WrkFld = New DataField With {.FldNam = XdtKvp.Key, .FldTyp = "N"}
                    FldDic.Add(XdtKvp.Key, WrkFld)
                    FldLst.Add(WrkFld)
                End If
                Dim ValStr As String = If(XdtKvp.Value, "").Trim
                Dim NumVal As Double
                If Not Double.TryParse(ValStr, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, NumVal) Then WrkFld.FldTyp = "C"
                WrkFld.FldLen = Math.Max(WrkFld.FldLen, ValStr.Length)
                If ValStr.Contains(".") Then WrkFld.FldDec = Math.Max(WrkFld.FldDec, ValStr.Length - ValStr.IndexOf(".") - 1)
            Next
        Next
        Return FldLst
    End Function
#End Region

End Module
