' Supplies file-dialog filter strings for importing and exporting surfaces, maps a filter string
' to an output option code, and declares record structures for binary surface data. Both import
' lists come from one shared dictionary. Its Boolean value marks the formats that TinImportHeaders
' returns, while TinImportFilters returns every entry. Both import lists are sorted, but the
' export list keeps the order in which it was written.
Imports System.IO

Public Module TinSupport

    ''' <summary>
    ''' A new dictionary is built on each call. A repeated key would make Dictionary.Add throw, so
    ''' each format name must appear only once.
    ''' </summary>
    Private Function TinFiltDict() As Dictionary(Of String, Boolean)
        Dim Dict As New Dictionary(Of String, Boolean)

        Dict.Add("Autodesk Binary Pnt/Tin (*.tin)", False)
        Dict.Add("Carlson Binary Tin (*.tin)", False)
        Dict.Add("ESRI ArcInfo UnGenTin (*.net)", False)
        Dict.Add("GoCAD Tsurf Format (*.ts)", False)
        Dict.Add("LandXML Single Surface (*.xml)", False)
        Dict.Add("MapWorks Surface Tin (*.mst)", True)
        Dict.Add("Topcon Surface Tin (*.tn3)", False)
        Dict.Add("Trimble Tin Models (*.ttm)", True)
        Dict.Add("VTP Intermediate TIN Format (*.itf)", True)
        Return Dict
    End Function

    ''' <summary>
    ''' Keeps only the entries flagged True, which here are the MapWorks, Trimble and VTP formats,
    ''' and then sorts them with the default string comparer.
    ''' </summary>
    Public Function TinImportHeaders() As List(Of String)
        Dim Filters As New List(Of String)
        For Each Pair As KeyValuePair(Of String, Boolean) In TinFiltDict()
            If Pair.Value Then Filters.Add(Pair.Key)
        Next
        Filters.Sort()
        Return Filters
    End Function

    Public Function TinImportFilters() As List(Of String)
        Dim Filters As New List(Of String)
        For Each Pair As KeyValuePair(Of String, Boolean) In TinFiltDict()
            Filters.Add(Pair.Key)
        Next
        Filters.Sort()
        Return Filters
    End Function


    Public Function TinExportFilters() As List(Of String)
        Dim Filters As New List(Of String)

        Filters.Add("Comma Separated Values (*.csv)")
        Filters.Add("Drawing Exchange File (*.dxf)")
        Filters.Add("ESRI ArcInfo UnGenTin (*.net)")
        Filters.Add("GoCAD Tsurf Format (*.ts)")
        Filters.Add("LandXML Single Surface (*.xml)")
        Filters.Add("MapWorks Surface Tin (*.mst)")
        Filters.Add("Topcon Surface Tin (*.tn3)")
        ' The Trimble export entry appears only while a debugger is attached. The list therefore
        ' holds eight entries normally and nine under a debugger.
        If Debugger.IsAttached Then Filters.Add("Trimble Tin Models (*.ttm)")
        Filters.Add("VTP Intermediate TIN Format (*.itf)")
        Return Filters

    End Function

    ''' <summary>
    ''' Returns 0 unless the filter mentions *.STL. In that case it returns 1 for binary, 2 for
    ''' ASCII and 3 otherwise. The test ignores case, so "STL Binary (*.stl)" gives 1.
    ''' </summary>
    Public Function TinOutputOption(ByVal FltStr As String) As Integer
        Dim Opt As Integer = 0
        If FltStr.ToUpper.Contains("*.STL") Then
            If FltStr.ToUpper.Contains("BINARY") Then
                Opt = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                Opt = 2
            Else
                Opt = 3
            End If
        End If
        Return Opt
    End Function

    ''' <summary>
    ''' The IDs here are signed Integers, unlike the UInteger IDs in TinEdge.
    ''' </summary>
    Public Structure OldEdge
        Dim Id1 As Integer
        Dim Id2 As Integer
        Dim Int As Boolean
    End Structure

    Public Structure OldHeader
        ''' <summary>
        ''' VBFixedString fixes these strings at 20, 80 and 30 characters when VB FilePut or FileGet
        ''' writes or reads the record, which keeps each record the same length.
        ''' </summary>
        <VBFixedString(20)> Dim HdrStr As String
        Dim HdrVer As Short
        <VBFixedString(80)> Dim DesStr As String
        Dim PrjCod As Integer
        <VBFixedString(30)> Dim CreNam As String
        Dim DatTim As DateTime
        Dim EasMin As Double
        Dim NorMin As Double
        Dim EasMax As Double
        Dim NorMax As Double
        Dim ElvMin As Double
        Dim ElvMax As Double
        Dim NumPts As Integer
        Dim NumEdg As Integer
        Dim NumTri As Integer
    End Structure

    Public Structure OldTriangle
        Dim Id1 As Integer
        Dim Id2 As Integer
        Dim Id3 As Integer
        Dim Vis As Boolean
    End Structure

    Public Structure PointD3
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure

    ''' <summary>
    ''' An unsigned counterpart of OldEdge, so its point IDs cannot be negative.
    ''' </summary>
    Public Structure TinEdge
        Dim Id1 As UInteger
        Dim Id2 As UInteger
        Dim Int As Boolean
    End Structure

    Public Structure TinTriangle
        Dim Id1 As UInteger
        Dim Id2 As UInteger
        Dim Id3 As UInteger
    End Structure


End Module
