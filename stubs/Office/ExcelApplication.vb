' Stand-in for Microsoft Excel's automation object (ProgId "Excel.Application"), which the plug-in's
' report and grid exports start with CreateObject / GetObject and drive by late binding. There is no
' COM here: CreateObject makes this class by its ProgId. Only the members the plug-in calls:
' Visible, Workbooks.Open (an HTML table page, or tab/comma text, read into cells), Worksheets.Add,
' Worksheets(name).Activate, ActiveSheet.Paste (clipboard text), Selection.Columns.AutoFit,
' Selection.Row/Column, Cells(row, column).Value, and a workbook's SaveAs (cells written as
' tab-delimited text) so that the result can be kept.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Office

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class ExcelApplication
        ''' <summary>The last started instance: what GetObject(, "Excel.Application") attaches to.</summary>
        Public Shared Running As ExcelApplication
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As ExcelWorkbooks
        Public Property ActiveWorkbook As ExcelWorkbook
        Public Property Selection As ExcelRange

        Public Sub New()
            Workbooks = New ExcelWorkbooks(Me)
            Running = Me
        End Sub

        ''' <summary>One cell of the active sheet.</summary>
        Public ReadOnly Property Cells(RowIdx As Integer, ColIdx As Integer) As ExcelRange
            Get
                Return New ExcelRange(ActiveSheet, RowIdx, ColIdx, RowIdx, ColIdx)
            End Get
        End Property

        ''' <summary>The sheets of the active workbook (a new workbook when none is open).</summary>
        Public ReadOnly Property Worksheets As ExcelWorksheets
            Get
                If ActiveWorkbook Is Nothing Then Workbooks.Add()
                Return ActiveWorkbook.Worksheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As ExcelWorksheet
            Get
                Return Worksheets.Active
            End Get
        End Property
    End Class

    Public Class ExcelWorkbooks
        Private ReadOnly OwnApp As ExcelApplication
        Private ReadOnly BokLst As New List(Of ExcelWorkbook)

        Friend Sub New(App As ExcelApplication)
            OwnApp = App
        End Sub

        Public Function Add() As ExcelWorkbook
            Dim NewBok As New ExcelWorkbook(OwnApp, "")
            NewBok.Worksheets.Add()
            BokLst.Add(NewBok)
            OwnApp.ActiveWorkbook = NewBok
            Return NewBok
        End Function

        ''' <summary>Opens a page's tables (one sheet each) or a text file (one sheet) as a workbook.</summary>
        Public Function Open(FilNam As String) As ExcelWorkbook
            Dim NewBok As New ExcelWorkbook(OwnApp, FilNam)
            Dim FilTxt As String = File.ReadAllText(FilNam)
            Dim TblMat As MatchCollection = Regex.Matches(FilTxt, "<table[^>]*>(.*?)</table>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If TblMat.Count > 0 Then
                For Each CurTbl As Match In TblMat
                    Dim CurSht As ExcelWorksheet = NewBok.Worksheets.Add()
                    Dim RowIdx As Integer = 0
                    For Each CurRow As Match In Regex.Matches(CurTbl.Groups(1).Value, "<tr[^>]*>(.*?)</tr>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        RowIdx += 1
                        Dim ColIdx As Integer = 0
                        For Each CurCel As Match In Regex.Matches(CurRow.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            ColIdx += 1
                            Dim CelTxt As String = Regex.Replace(CurCel.Groups(1).Value, "<br\s*/?>", " ", RegexOptions.IgnoreCase)
                            CurSht.SetCell(RowIdx, ColIdx, Net.WebUtility.HtmlDecode(Regex.Replace(CelTxt, "<[^>]+>", "")).Trim)
                        Next
                    Next
                Next
            Else
                Dim CurSht As ExcelWorksheet = NewBok.Worksheets.Add()
                Dim LinLst() As String = FilTxt.Replace(vbCr, "").Split(ChrW(10))
                Dim SepChr As Char = If(FilTxt.Contains(vbTab), ChrW(9), ","c)
                For RowIdx As Integer = 1 To LinLst.Length
                    If LinLst(RowIdx - 1).Length = 0 Then Continue For
                    Dim FldLst() As String = LinLst(RowIdx - 1).Split(SepChr)
                    For ColIdx As Integer = 1 To FldLst.Length
                        CurSht.SetCell(RowIdx, ColIdx, FldLst(ColIdx - 1))
                    Next
                Next
            End If
            NewBok.Worksheets.Item(1).Activate()
            BokLst.Add(NewBok)
            OwnApp.ActiveWorkbook = NewBok
            Return NewBok
        End Function
    End Class

    Public Class ExcelWorkbook
        Friend ReadOnly OwnApp As ExcelApplication
        Public ReadOnly Property Worksheets As ExcelWorksheets
        Public Property FullName As String

        Friend Sub New(App As ExcelApplication, FilNam As String)
            OwnApp = App
            FullName = FilNam
            Worksheets = New ExcelWorksheets(Me)
        End Sub

        ''' <summary>Writes every sheet as tab-delimited rows, sheets one after the other.</summary>
        Public Sub SaveAs(FilNam As String)
            Using OutFil As New StreamWriter(FilNam)
                For Each CurSht As ExcelWorksheet In Worksheets.Sheets
                    For Each CurRow As String() In CurSht.RowList
                        OutFil.WriteLine(String.Join(vbTab, CurRow))
                    Next
                Next
            End Using
            FullName = FilNam
        End Sub
    End Class

    Public Class ExcelWorksheets
        Private ReadOnly OwnBok As ExcelWorkbook
        Friend ReadOnly Sheets As New List(Of ExcelWorksheet)
        Friend Active As ExcelWorksheet

        Friend Sub New(Bok As ExcelWorkbook)
            OwnBok = Bok
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Sheets.Count
            End Get
        End Property

        ''' <summary>A sheet by its 1-based number or by its name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As ExcelWorksheet
            Get
                If TypeOf Index Is String Then
                    Dim FndSht As ExcelWorksheet = Sheets.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If FndSht Is Nothing Then Throw New ArgumentException("No sheet named " & CStr(Index))
                    Return FndSht
                End If
                Return Sheets(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new empty sheet, made the active one.</summary>
        Public Function Add() As ExcelWorksheet
            Dim NewSht As New ExcelWorksheet(OwnBok, Me, "Sheet" & (Sheets.Count + 1))
            Sheets.Add(NewSht)
            Active = NewSht
            Return NewSht
        End Function
    End Class

    Public Class ExcelWorksheet
        Private ReadOnly OwnBok As ExcelWorkbook
        Private ReadOnly OwnLst As ExcelWorksheets
        Private _Name As String
        Private ReadOnly CelDic As New Dictionary(Of Integer, Dictionary(Of Integer, String))
        ''' <summary>Column widths in characters, set by AutoFit.</summary>
        Public ReadOnly ColumnWidths As New Dictionary(Of Integer, Integer)

        Friend Sub New(Bok As ExcelWorkbook, Lst As ExcelWorksheets, ShtNam As String)
            OwnBok = Bok
            OwnLst = Lst
            _Name = ShtNam
        End Sub

        ''' <summary>A name already used by another sheet of the workbook is refused.</summary>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(Value As String)
                If OwnLst.Sheets.Exists(Function(s) s IsNot Me AndAlso String.Equals(s.Name, Value, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New ArgumentException("Sheet name already used: " & Value)
                End If
                _Name = Value
            End Set
        End Property

        Public Sub Activate()
            OwnLst.Active = Me
            OwnBok.OwnApp.ActiveWorkbook = OwnBok
        End Sub

        Public Function GetCell(RowIdx As Integer, ColIdx As Integer) As String
            Dim RowDic As Dictionary(Of Integer, String) = Nothing
            Dim CelVal As String = Nothing
            If CelDic.TryGetValue(RowIdx, RowDic) AndAlso RowDic.TryGetValue(ColIdx, CelVal) Then Return CelVal
            Return ""
        End Function

        Public Sub SetCell(RowIdx As Integer, ColIdx As Integer, CelVal As String)
            If Not CelDic.ContainsKey(RowIdx) Then CelDic(RowIdx) = New Dictionary(Of Integer, String)
            CelDic(RowIdx)(ColIdx) = CelVal
        End Sub

        ''' <summary>Rows 1 to the last used one, each as columns 1 to the last used one.</summary>
        Public ReadOnly Property RowList As List(Of String())
            Get
                Dim RetLst As New List(Of String())
                If CelDic.Count = 0 Then Return RetLst
                Dim MaxRow As Integer = CelDic.Keys.Max
                Dim MaxCol As Integer = CelDic.Values.Where(Function(r) r.Count > 0).Select(Function(r) r.Keys.Max).DefaultIfEmpty(0).Max
                For RowIdx As Integer = 1 To MaxRow
                    Dim CurRow(MaxCol - 1) As String
                    For ColIdx As Integer = 1 To MaxCol
                        CurRow(ColIdx - 1) = GetCell(RowIdx, ColIdx)
                    Next
                    RetLst.Add(CurRow)
                Next
                Return RetLst
            End Get
        End Property

        ''' <summary>Pastes the clipboard's tab-delimited text at A1; the pasted cells become the selection.</summary>
        Public Sub Paste()
            Dim ClpTxt As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            Dim LinLst As List(Of String) = ClpTxt.Replace(vbCr, "").Split(ChrW(10)).ToList
            If LinLst.Count > 0 AndAlso LinLst.Last.Length = 0 Then LinLst.RemoveAt(LinLst.Count - 1)
            Dim MaxCol As Integer = 0
            For RowIdx As Integer = 1 To LinLst.Count
                Dim FldLst() As String = LinLst(RowIdx - 1).Split(ChrW(9))
                MaxCol = Math.Max(MaxCol, FldLst.Length)
                For ColIdx As Integer = 1 To FldLst.Length
                    SetCell(RowIdx, ColIdx, FldLst(ColIdx - 1))
                Next
            Next
            OwnBok.OwnApp.Selection = New ExcelRange(Me, 1, 1, LinLst.Count, MaxCol)
        End Sub
    End Class

    ''' <summary>A block of cells of one sheet.</summary>
    Public Class ExcelRange
        Private ReadOnly OwnSht As ExcelWorksheet
        Private ReadOnly BegRow, BegCol, EndRow, EndCol As Integer

        Friend Sub New(Sht As ExcelWorksheet, Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer)
            OwnSht = Sht : BegRow = Row1 : BegCol = Col1 : EndRow = Row2 : EndCol = Col2
        End Sub

        Public ReadOnly Property Columns As ExcelRange
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The range's top-left cell: its row, its column and its value.</summary>
        Public ReadOnly Property Row As Integer
            Get
                Return BegRow
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return BegCol
            End Get
        End Property
        Public Property Value As Object
            Get
                Return OwnSht.GetCell(BegRow, BegCol)
            End Get
            Set(NewVal As Object)
                OwnSht.SetCell(BegRow, BegCol, CStr(NewVal))
            End Set
        End Property

        ''' <summary>Sets each column's width to its longest text within the range.</summary>
        Public Sub AutoFit()
            For ColIdx As Integer = BegCol To EndCol
                Dim MaxLen As Integer = 0
                For RowIdx As Integer = BegRow To EndRow
                    MaxLen = Math.Max(MaxLen, OwnSht.GetCell(RowIdx, ColIdx).Length)
                Next
                OwnSht.ColumnWidths(ColIdx) = MaxLen
            Next
        End Sub
    End Class

End Namespace

''' <summary>
''' Stand-in for GetObject(, "Excel.Application"), which attaches to a running Excel: here the
''' running Excel stand-in. With none running, or any other program, it fails as GetObject does.
''' </summary>
Public Module OfficeObjects
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If [Class] = "Excel.Application" AndAlso Office.ExcelApplication.Running IsNot Nothing Then Return Office.ExcelApplication.Running
        Throw New Exception("Cannot create ActiveX component.")
    End Function
End Module
