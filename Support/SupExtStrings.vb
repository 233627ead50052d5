Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' String helpers: tests, number parsing (invariant culture), splitting, stripping, quoting,
''' file filter lists and case changes. Also holds the ToDouble/ToInteger overloads for the
''' other simple types, so that unqualified ToDouble(...)/ToInteger(...) calls find one module.
''' </summary>
Public Module SupExtStrings

#Region "Types"

    ''' <summary>Two strings kept together, e.g. the from/to nodes of a link.</summary>
    Public Structure StringPair
        Public Item1 As String
        Public Item2 As String
        Public Sub New(ByVal StrOne As String, ByVal StrTwo As String)
            Item1 = StrOne : Item2 = StrTwo
        End Sub
    End Structure

    ''' <summary>Case changes, in the order of the legend writer's case list.</summary>
    Public Enum CaseMethod
        None = 0
        Upper = 1
        Lower = 2
        Sentence = 3
        Title = 4
    End Enum

#End Region

#Region "Tests"

    ''' <summary>True when the string holds something other than blanks.</summary>
    <Extension>
    Public Function IsValid(ByVal TxtStr As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(TxtStr)
    End Function

    ''' <summary>True when the string is Nothing, empty or blank.</summary>
    <Extension>
    Public Function IsInvalid(ByVal TxtStr As String) As Boolean
        Return String.IsNullOrWhiteSpace(TxtStr)
    End Function

    ''' <summary>True when the list holds the string, optionally ignoring case.</summary>
    <Extension>
    Public Function Contains(ByVal StrLst As List(Of String), ByVal TxtStr As String, ByVal IgnCas As Boolean) As Boolean
        If StrLst Is Nothing Then Return False
        Dim CmpTyp As StringComparison = If(IgnCas, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        For Each CurStr As String In StrLst
            If String.Equals(CurStr, TxtStr, CmpTyp) Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Numbers"

    ''' <summary>Parses a number with the invariant culture; blanks and bad text give 0. Station text
    ''' in the station format (AliStaFmt "0+00.00") reads as its number: "2+00.00" gives 200.</summary>
    <Extension>
    Public Function ToDouble(ByVal TxtStr As String) As Double
        Dim RetVal As Double = 0.0
        If IsInvalid(TxtStr) Then Return 0.0
        If RegularExpressions.Regex.IsMatch(TxtStr, "^\s*-?\d+\+\d+(\.\d*)?\s*$") Then TxtStr = TxtStr.Replace("+", "")
        If Double.TryParse(TxtStr.Trim, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, RetVal) Then Return RetVal
        Return 0.0
    End Function

    <Extension>
    Public Function ToDouble(ByVal IntVal As Integer) As Double
        Return CDbl(IntVal)
    End Function

    <Extension>
    Public Function ToDouble(ByVal SngVal As Single) As Double
        ' Through the shortest text form, so 0.1F gives 0.1 and not 0.100000001490116.
        Return Double.Parse(SngVal.ToString("R", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function

    <Extension>
    Public Function ToDouble(ByVal DblVal As Double) As Double
        Return DblVal
    End Function

    ''' <summary>Parses a Single with the invariant culture; bad text gives 0.</summary>
    <Extension>
    Public Function ToSingle(ByVal TxtStr As String) As Single
        Return CSng(ToDouble(TxtStr))
    End Function

    ''' <summary>Parses a whole number; a decimal value is rounded, bad text gives 0.</summary>
    <Extension>
    Public Function ToInteger(ByVal TxtStr As String) As Integer
        Dim IntVal As Integer = 0
        If IsInvalid(TxtStr) Then Return 0
        If Integer.TryParse(TxtStr.Trim, NumberStyles.Integer Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, IntVal) Then Return IntVal
        Return ToInteger(ToDouble(TxtStr))
    End Function

    ''' <summary>Rounds to the nearest whole number, halves away from zero.</summary>
    <Extension>
    Public Function ToInteger(ByVal DblVal As Double) As Integer
        Return CInt(Math.Round(DblVal, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>True gives 1, False gives 0.</summary>
    <Extension>
    Public Function ToInteger(ByVal BlnVal As Boolean) As Integer
        Return If(BlnVal, 1, 0)
    End Function

    ''' <summary>True for True/Yes/On/Y/T and any non-zero number.</summary>
    <Extension>
    Public Function ToBoolean(ByVal TxtStr As String) As Boolean
        If IsInvalid(TxtStr) Then Return False
        Select Case TxtStr.Trim.ToUpperInvariant
            Case "TRUE", "YES", "ON", "Y", "T" : Return True
            Case "FALSE", "NO", "OFF", "N", "F" : Return False
        End Select
        Return ToDouble(TxtStr) <> 0.0
    End Function

    ''' <summary>Slope text as a percent grade: "2%" and "2" give 2, "4:1" (run:rise) 25.</summary>
    <Extension>
    Public Function ToSlope(ByVal TxtStr As String) As Double
        If IsInvalid(TxtStr) Then Return 0.0
        Dim SlpStr As String = TxtStr.Trim
        If SlpStr.EndsWith("%") Then Return ToDouble(SlpStr.TrimEnd("%"c))
        If SlpStr.Contains(":") Then
            Dim RunVal As Double = ToDouble(SplitFirst(SlpStr, ":"))
            Dim RisVal As Double = ToDouble(SplitLast(SlpStr, ":"))
            Return If(RunVal = 0.0, 0.0, RisVal / RunVal * 100.0)
        End If
        Return ToDouble(SlpStr)
    End Function

    ''' <summary>Reads a date, first as yyyyMMddHHmmss (binary file stamps), then as any invariant date text.</summary>
    <Extension>
    Public Function ToDate(ByVal TxtStr As String) As Date
        Dim RetVal As Date = Date.MinValue
        If IsInvalid(TxtStr) Then Return Date.MinValue
        Dim DatStr As String = StripTerminator(TxtStr).Trim
        For Each DatFmt As String In {"yyyyMMddHHmmss", "yyyyMMddHHmm", "yyyyMMdd"}
            If Date.TryParseExact(DatStr, DatFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, RetVal) Then Return RetVal
        Next
        If Date.TryParse(DatStr, CultureInfo.InvariantCulture, DateTimeStyles.None, RetVal) Then Return RetVal
        If Date.TryParse(DatStr, RetVal) Then Return RetVal
        Return Date.MinValue
    End Function

    ''' <summary>Sorts in place: numeric names by value first, then the others alphabetically.</summary>
    Public Sub SortNumericAlpha(ByVal StrLst As List(Of String))
        If StrLst Is Nothing Then Return
        StrLst.Sort(Function(StrOne As String, StrTwo As String)
                        Dim NumOne As Double, NumTwo As Double
                        Dim IsOne As Boolean = Double.TryParse(StrOne, NumberStyles.Float, CultureInfo.InvariantCulture, NumOne)
                        Dim IsTwo As Boolean = Double.TryParse(StrTwo, NumberStyles.Float, CultureInfo.InvariantCulture, NumTwo)
                        If IsOne AndAlso IsTwo Then
                            Dim NumCmp As Integer = NumOne.CompareTo(NumTwo)
                            Return If(NumCmp <> 0, NumCmp, String.CompareOrdinal(StrOne, StrTwo))
                        End If
                        If IsOne Then Return -1
                        If IsTwo Then Return 1
                        Return String.Compare(StrOne, StrTwo, StringComparison.OrdinalIgnoreCase)
                    End Function)
    End Sub

#End Region

#Region "Splitting"

    ' An empty separator means: blanks when the text holds any, else the dot of a type name.
    Private Function SplitSep(ByVal TxtStr As String, ByVal SplStr As String) As String
        If Not String.IsNullOrEmpty(SplStr) Then Return SplStr
        If TxtStr.Contains(" ") Then Return " "
        Return "."
    End Function

    ''' <summary>The text before the first separator, or all of it when there is none.</summary>
    <Extension>
    Public Function SplitFirst(ByVal TxtStr As String, Optional ByVal SplStr As String = "") As String
        If TxtStr Is Nothing Then Return ""
        Dim SepStr As String = SplitSep(TxtStr, SplStr)
        Dim SepPos As Integer = TxtStr.IndexOf(SepStr, StringComparison.Ordinal)
        Return If(SepPos < 0, TxtStr, TxtStr.Substring(0, SepPos))
    End Function

    ''' <summary>The text after the last separator, or all of it when there is none.
    ''' SplitLast("Teigha.DatabaseServices.Arc", "") gives "Arc".</summary>
    <Extension>
    Public Function SplitLast(ByVal TxtStr As String, Optional ByVal SplStr As String = "") As String
        If TxtStr Is Nothing Then Return ""
        Dim SepStr As String = SplitSep(TxtStr, SplStr)
        Dim SepPos As Integer = TxtStr.LastIndexOf(SepStr, StringComparison.Ordinal)
        Return If(SepPos < 0, TxtStr, TxtStr.Substring(SepPos + SepStr.Length))
    End Function

    ''' <summary>Cuts the text into pieces of a fixed length (GSI words); the last piece may be shorter.</summary>
    Public Function SplitLength(ByVal TxtStr As String, ByVal LenVal As Integer, ByVal KeepRest As Boolean) As List(Of String)
        Dim RetLst As New List(Of String)
        If String.IsNullOrEmpty(TxtStr) OrElse LenVal < 1 Then Return RetLst
        For PosIdx As Integer = 0 To TxtStr.Length - 1 Step LenVal
            Dim PceLen As Integer = Math.Min(LenVal, TxtStr.Length - PosIdx)
            If PceLen < LenVal AndAlso Not KeepRest Then Exit For
            RetLst.Add(TxtStr.Substring(PosIdx, PceLen))
        Next
        Return RetLst
    End Function

    ''' <summary>The separator a field list uses: comma, semicolon, tab, bar or blank (comma when none).</summary>
    Public Function SplitChar(ByVal TxtStr As String) As Char
        If TxtStr IsNot Nothing Then
            For Each SepChr As Char In {","c, ";"c, ControlChars.Tab, "|"c, " "c}
                If TxtStr.IndexOf(SepChr) > -1 Then Return SepChr
            Next
        End If
        Return ","c
    End Function

    ''' <summary>Joins the list with the separator.</summary>
    <Extension>
    Public Function Joined(ByVal StrLst As List(Of String), ByVal SepStr As String) As String
        If StrLst Is Nothing Then Return ""
        Return String.Join(SepStr, StrLst)
    End Function

    ''' <summary>Each item trimmed; empty items dropped.</summary>
    <Extension>
    Public Function Trimmed(ByVal StrLst As List(Of String)) As List(Of String)
        Dim RetLst As New List(Of String)
        If StrLst Is Nothing Then Return RetLst
        For Each CurStr As String In StrLst
            If CurStr IsNot Nothing AndAlso CurStr.Trim.Length > 0 Then RetLst.Add(CurStr.Trim)
        Next
        Return RetLst
    End Function

    ''' <summary>Each item in upper case, as a new list.</summary>
    Public Function ToUpper(ByVal StrLst As List(Of String)) As List(Of String)
        Dim RetLst As New List(Of String)
        If StrLst Is Nothing Then Return RetLst
        For Each CurStr As String In StrLst
            RetLst.Add(If(CurStr Is Nothing, Nothing, CurStr.ToUpper))
        Next
        Return RetLst
    End Function

    ''' <summary>Adds the string when the list does not hold it yet.</summary>
    <Extension>
    Public Sub CheckAdd(ByVal StrLst As List(Of String), ByVal TxtStr As String)
        If StrLst IsNot Nothing AndAlso Not StrLst.Contains(TxtStr) Then StrLst.Add(TxtStr)
    End Sub

#End Region

#Region "Extracting"

    ''' <summary>The text between the first BegStr and the next EndStr; "" when BegStr is missing,
    ''' the rest of the text when EndStr is missing.</summary>
    <Extension>
    Public Function Extract(ByVal TxtStr As String, ByVal BegStr As String, ByVal EndStr As String) As String
        If String.IsNullOrEmpty(TxtStr) OrElse String.IsNullOrEmpty(BegStr) Then Return ""
        Dim BegPos As Integer = TxtStr.IndexOf(BegStr, StringComparison.Ordinal)
        If BegPos < 0 Then Return ""
        BegPos += BegStr.Length
        Dim EndPos As Integer = If(String.IsNullOrEmpty(EndStr), -1, TxtStr.IndexOf(EndStr, BegPos, StringComparison.Ordinal))
        If EndPos < 0 Then Return TxtStr.Substring(BegPos)
        Return TxtStr.Substring(BegPos, EndPos - BegPos)
    End Function

    ''' <summary>Every text found between BegStr and EndStr, in order.</summary>
    Public Function ExtractList(ByVal TxtStr As String, ByVal BegStr As String, ByVal EndStr As String) As List(Of String)
        Dim RetLst As New List(Of String)
        If String.IsNullOrEmpty(TxtStr) OrElse String.IsNullOrEmpty(BegStr) OrElse String.IsNullOrEmpty(EndStr) Then Return RetLst
        Dim CurPos As Integer = 0
        Do
            Dim BegPos As Integer = TxtStr.IndexOf(BegStr, CurPos, StringComparison.Ordinal)
            If BegPos < 0 Then Exit Do
            BegPos += BegStr.Length
            Dim EndPos As Integer = TxtStr.IndexOf(EndStr, BegPos, StringComparison.Ordinal)
            If EndPos < 0 Then Exit Do
            RetLst.Add(TxtStr.Substring(BegPos, EndPos - BegPos))
            CurPos = EndPos + EndStr.Length
        Loop
        Return RetLst
    End Function

    ''' <summary>The rightmost LenVal characters, padded on the left with PadStr: Right("7", 3, " ") gives "  7".</summary>
    Public Function Right(ByVal TxtStr As String, ByVal LenVal As Integer, Optional ByVal PadStr As String = " ") As String
        If TxtStr Is Nothing Then TxtStr = ""
        If LenVal <= 0 Then Return ""
        Dim PadChr As Char = If(String.IsNullOrEmpty(PadStr), " "c, PadStr(0))
        Dim RetVal As String = TxtStr.PadLeft(LenVal, PadChr)
        Return RetVal.Substring(RetVal.Length - LenVal)
    End Function

#End Region

#Region "Stripping"

    ''' <summary>Runs of blanks become one blank.</summary>
    <Extension>
    Public Function StripDouble(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim StrBld As New StringBuilder(TxtStr.Length)
        Dim PrvBlk As Boolean = False
        For Each CurChr As Char In TxtStr
            If CurChr = " "c Then
                If Not PrvBlk Then StrBld.Append(CurChr)
                PrvBlk = True
            Else
                StrBld.Append(CurChr) : PrvBlk = False
            End If
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>All blanks and tabs removed.</summary>
    <Extension>
    Public Function StripSpaces(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Return TxtStr.Replace(" ", "").Replace(ControlChars.Tab, "")
    End Function

    ''' <summary>Keeps letters and digits and the characters of KeepStr: StripSpecial("12-A.5", ".") gives "12A.5".</summary>
    <Extension>
    Public Function StripSpecial(ByVal TxtStr As String, ByVal KeepStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        If KeepStr Is Nothing Then KeepStr = ""
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            If Char.IsLetterOrDigit(CurChr) OrElse KeepStr.IndexOf(CurChr) > -1 Then StrBld.Append(CurChr)
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>Special characters (neither letter, digit, dot, minus nor underscore) become blanks.</summary>
    <Extension>
    Public Function BlankSpecial(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            StrBld.Append(If(Char.IsLetterOrDigit(CurChr) OrElse ".-_".IndexOf(CurChr) > -1, CurChr, " "c))
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>All letters removed.</summary>
    <Extension>
    Public Function StripAlpha(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            If Not Char.IsLetter(CurChr) Then StrBld.Append(CurChr)
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>Keeps the digits; with KeepDec also a decimal point and a leading sign: "EL=-12.5'" gives "-12.5".</summary>
    <Extension>
    Public Function StripNonNumber(ByVal TxtStr As String, ByVal KeepDec As Boolean) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            If Char.IsDigit(CurChr) Then
                StrBld.Append(CurChr)
            ElseIf KeepDec AndAlso CurChr = "."c AndAlso StrBld.ToString.IndexOf("."c) < 0 Then
                StrBld.Append(CurChr)
            ElseIf KeepDec AndAlso (CurChr = "-"c OrElse CurChr = "+"c) AndAlso StrBld.Length = 0 Then
                StrBld.Append(CurChr)
            End If
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>The text up to the first NUL, as in fixed-width binary records.</summary>
    <Extension>
    Public Function StripTerminator(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim NulPos As Integer = TxtStr.IndexOf(ControlChars.NullChar)
        Return If(NulPos < 0, TxtStr, TxtStr.Substring(0, NulPos))
    End Function

    ''' <summary>Every character of ChrStr removed.</summary>
    <Extension>
    Public Function RemoveChars(ByVal TxtStr As String, ByVal ChrStr As String) As String
        If String.IsNullOrEmpty(TxtStr) OrElse String.IsNullOrEmpty(ChrStr) Then Return If(TxtStr, "")
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            If ChrStr.IndexOf(CurChr) < 0 Then StrBld.Append(CurChr)
        Next
        Return StrBld.ToString
    End Function

    ''' <summary>Replaces until no OldStr is left (so "a   b" with "  " to " " ends as "a b").</summary>
    <Extension>
    Public Function ReplaceAll(ByVal TxtStr As String, ByVal OldStr As String, ByVal NewStr As String) As String
        If String.IsNullOrEmpty(TxtStr) OrElse String.IsNullOrEmpty(OldStr) Then Return If(TxtStr, "")
        If NewStr Is Nothing Then NewStr = ""
        If NewStr.Contains(OldStr) Then Return TxtStr.Replace(OldStr, NewStr)
        Do While TxtStr.Contains(OldStr)
            TxtStr = TxtStr.Replace(OldStr, NewStr)
        Loop
        Return TxtStr
    End Function

    ''' <summary>Cleans a value for a plain text record in place: control characters go, and
    ''' with KeepSpc False the blanks too.</summary>
    Public Sub CharList(ByRef TxtStr As String, ByVal KeepSpc As Boolean)
        If String.IsNullOrEmpty(TxtStr) Then Return
        Dim StrBld As New StringBuilder(TxtStr.Length)
        For Each CurChr As Char In TxtStr
            If Char.IsControl(CurChr) Then Continue For
            If Not KeepSpc AndAlso Char.IsWhiteSpace(CurChr) Then Continue For
            StrBld.Append(CurChr)
        Next
        TxtStr = StrBld.ToString
    End Sub

#End Region

#Region "Quotes and case"

    ''' <summary>The text inside the quote character: InQuotes("1.0", """") gives "1.0" with quotes.</summary>
    <Extension>
    Public Function InQuotes(ByVal TxtStr As String, ByVal QuoStr As String) As String
        Return QuoStr & TxtStr & QuoStr
    End Function

    <Extension>
    Public Function InQuotes(ByVal TxtStr As String, ByVal QuoChr As Char) As String
        Return QuoChr & TxtStr & QuoChr
    End Function

    ''' <summary>Surrounding double or single quotes removed.</summary>
    <Extension>
    Public Function UnQuote(ByVal TxtStr As String) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Dim RetVal As String = TxtStr.Trim
        If RetVal.Length >= 2 AndAlso ((RetVal.StartsWith("""") AndAlso RetVal.EndsWith("""")) OrElse (RetVal.StartsWith("'") AndAlso RetVal.EndsWith("'"))) Then
            Return RetVal.Substring(1, RetVal.Length - 2)
        End If
        Return RetVal.Trim(""""c)
    End Function

    ''' <summary>Changes the case: Title capitalizes each word, Sentence the first letter only.</summary>
    <Extension>
    Public Function ToCase(ByVal TxtStr As String, ByVal CasMth As CaseMethod) As String
        If String.IsNullOrEmpty(TxtStr) Then Return If(TxtStr, "")
        Select Case CasMth
            Case CaseMethod.Upper : Return TxtStr.ToUpper
            Case CaseMethod.Lower : Return TxtStr.ToLower
            Case CaseMethod.Title : Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(TxtStr.ToLower)
            Case CaseMethod.Sentence
                Dim LowStr As String = TxtStr.ToLower
                For ChrIdx As Integer = 0 To LowStr.Length - 1
                    If Char.IsLetter(LowStr(ChrIdx)) Then Return LowStr.Substring(0, ChrIdx) & Char.ToUpper(LowStr(ChrIdx)) & LowStr.Substring(ChrIdx + 1)
                Next
                Return LowStr
        End Select
        Return TxtStr
    End Function

#End Region

#Region "File filters"

    ' The pattern of a filter entry: "ASCII Text File (*.txt)" gives "*.txt".
    Private Function FilterPattern(ByVal FltStr As String) As String
        Dim PatStr As String = FltStr
        Dim BegPos As Integer = FltStr.LastIndexOf("("c), EndPos As Integer = FltStr.LastIndexOf(")"c)
        If BegPos > -1 AndAlso EndPos > BegPos Then PatStr = FltStr.Substring(BegPos + 1, EndPos - BegPos - 1)
        Return PatStr.Trim
    End Function

    ''' <summary>The patterns of all entries, joined with ";": "*.grd;*.asc;w001001.adf".</summary>
    Public Function ExtString(ByVal FltLst As List(Of String)) As String
        Dim PatLst As New List(Of String)
        If FltLst IsNot Nothing Then
            For Each FltStr As String In FltLst
                For Each PatStr As String In FilterPattern(FltStr).Split(";"c)
                    If PatStr.Trim.Length > 0 AndAlso Not PatLst.Contains(PatStr.Trim) Then PatLst.Add(PatStr.Trim)
                Next
            Next
        End If
        Return String.Join(";", PatLst)
    End Function

    ''' <summary>A file dialog filter: first "All Supported Formats" with every pattern, then one pair per entry.</summary>
    Public Function ExtFilters(ByVal FltLst As List(Of String)) As String
        Dim FltBld As New StringBuilder("All Supported Formats|" & ExtString(FltLst))
        If FltLst IsNot Nothing Then
            For Each FltStr As String In FltLst
                FltBld.Append("|" & FltStr & "|" & FilterPattern(FltStr))
            Next
        End If
        Return FltBld.ToString
    End Function

    ''' <summary>True when an entry's pattern takes the extension (".las" or "las"), ignoring case.</summary>
    Public Function ExtContains(ByVal FltLst As List(Of String), ByVal ExtStr As String) As Boolean
        If FltLst Is Nothing OrElse IsInvalid(ExtStr) Then Return False
        Dim ChkExt As String = ExtStr.Trim
        If Not ChkExt.StartsWith(".") Then ChkExt = "." & ChkExt
        For Each FltStr As String In FltLst
            For Each PatStr As String In FilterPattern(FltStr).Split(";"c)
                If String.Equals(Path.GetExtension(PatStr.Trim), ChkExt, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Next
        Return False
    End Function

#End Region

#Region "Files"

    ''' <summary>Writes the lines to a text file, replacing it.</summary>
    Public Sub SaveFile(ByVal StrLst As List(Of String), ByVal FilNam As String)
        File.WriteAllLines(FilNam, If(StrLst, New List(Of String)))
    End Sub

#End Region

#Region "Mid"
    ''' <summary>Overwrites Length characters of Str from the 1-based Start with NewTxt, as the Mid statement; a start outside Str changes nothing.</summary>
    Public Sub SetMiddle(ByRef Str As String, ByVal Start As Integer, ByVal Length As Integer, ByVal NewTxt As String)
        If Start < 1 OrElse Start > Len(Str) OrElse Length < 1 Then Exit Sub
        Mid(Str, Start, Length) = NewTxt
    End Sub
#End Region

End Module
