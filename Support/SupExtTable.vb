Imports Teigha.DatabaseServices

''' <summary>
''' Useful Supplemental Extensions For Tables
''' </summary>
''' <remarks>Title and header rows come first; the data rows follow them.</remarks>
Public Module SupExtTable

    ''' <summary>
    ''' Index of the first data row (the row count when the table has none)
    ''' </summary>
    Public Function FirstRow(ByVal WrkTbl As Table) As Integer
        For RowIdx As Integer = 0 To WrkTbl.Rows.Count - 1
            If WrkTbl.Rows(RowIdx).Style.Equals("_DATA", StringComparison.OrdinalIgnoreCase) Then Return RowIdx
        Next
        Return WrkTbl.Rows.Count
    End Function

    ''' <summary>
    ''' Sets the number of data rows, adding or removing rows at the bottom of the table
    ''' </summary>
    ''' <param name="DatCnt">Data rows wanted</param>
    ''' <param name="MinCnt">Data rows kept at least (so the data row format survives)</param>
    Public Sub SetDataRowCount(ByVal WrkTbl As Table, ByVal DatCnt As Integer, ByVal MinCnt As Integer)
        Dim FstRow As Integer = FirstRow(WrkTbl)
        Dim RowCnt As Integer = FstRow + Math.Max(DatCnt, MinCnt)
        If WrkTbl.Rows.Count > RowCnt Then
            WrkTbl.DeleteRows(RowCnt, WrkTbl.Rows.Count - RowCnt)
        ElseIf WrkTbl.Rows.Count < RowCnt Then
            Dim RowHgt As Double = If(WrkTbl.Rows.Count > 0, WrkTbl.Rows(WrkTbl.Rows.Count - 1).Height, 5.0)
            WrkTbl.InsertRows(WrkTbl.Rows.Count, RowHgt, RowCnt - WrkTbl.Rows.Count)
            For RowIdx As Integer = FstRow To RowCnt - 1
                WrkTbl.Rows(RowIdx).Style = "_DATA"
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows a block (by name, from the table's drawing) in a cell at the given scale
    ''' </summary>
    Public Sub SetBlock(ByVal WrkTbl As Table, ByVal RowIdx As Integer, ByVal ColIdx As Integer, ByVal BlkNam As String, ByVal BlkSca As Double)
        Dim WrkDbs As Database = If(WrkTbl.Database, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
        Dim BlkTbl As BlockTable = WrkDbs.BlockTableId.GetObject(OpenMode.ForRead)
        If Not BlkTbl.Has(BlkNam) Then Exit Sub
        Dim WrkCel As Cell = WrkTbl.Cells(RowIdx, ColIdx)
        WrkCel.Value = Nothing
        WrkCel.BlockTableRecordId = BlkTbl(BlkNam)
        WrkCel.BlockScale = BlkSca
    End Sub

#Region "Layout"

    ''' <summary>
    ''' Lays out a new table: a title row, a header row with the column names and one data row,
    ''' columns as wide as their width in text heights, data cells aligned per column
    ''' </summary>
    Public Sub Initialize(ByVal WrkTbl As Table, ByVal TblTit As String, ByVal ColLst As List(Of TableColumn))
        Dim WrkDbs As Database = If(WrkTbl.Database, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
        Dim TxtHgt As Double = WrkDbs.Textsize
        WrkTbl.SetDatabaseDefaults(WrkDbs)
        WrkTbl.SetSize(3, Math.Max(ColLst.Count, 1))
        WrkTbl.Rows(0).Style = "_TITLE"
        WrkTbl.Rows(1).Style = "_HEADER"
        WrkTbl.Rows(2).Style = "_DATA"
        For RowIdx As Integer = 0 To 2
            WrkTbl.Rows(RowIdx).Height = TxtHgt * 2
        Next
        WrkTbl.Cells(0, 0).Value = TblTit
        WrkTbl.Cells(0, 0).TextHeight = TxtHgt * 1.5
        For ColIdx As Integer = 0 To ColLst.Count - 1
            WrkTbl.Columns(ColIdx).Name = ColLst(ColIdx).ColNam
            WrkTbl.Columns(ColIdx).Width = ColLst(ColIdx).ColWid * TxtHgt
            WrkTbl.Cells(1, ColIdx).Value = ColLst(ColIdx).ColNam
            WrkTbl.Cells(1, ColIdx).TextHeight = TxtHgt
            WrkTbl.Cells(2, ColIdx).TextHeight = TxtHgt
            WrkTbl.Cells(2, ColIdx).Alignment = ColLst(ColIdx).ColAli
        Next
    End Sub

#End Region

End Module
