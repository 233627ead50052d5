''' <summary>
''' Provides the grid file header record and the file-dialog filter labels used when importing and
''' exporting surface grids. A private dictionary pairs each import label with a flag saying whether
''' that format may be imported. One function returns only the allowed labels and another returns
''' every label, both sorted. Export labels are a separate fixed list. GrdOutputOption maps a chosen
''' .grd export label to a numeric output kind.
''' </summary>
Public Module GridSupport
    ''' <summary>
    ''' Exactly 21 characters long, the same width as the VBFixedString(21) on GridHeader.HdrStr.
    ''' </summary>
    Public Const GrdIds As String = "MapWorks Surface Grid"

#Region "Grid Support"
    ''' <summary>
    ''' The VBFixedString widths (21, 80 and 30) only take effect with Visual Basic file I/O such as
    ''' FilePut and FileGet. There, field order and widths set the record layout, so reordering or
    ''' resizing fields changes that layout.
    ''' </summary>
    Public Structure GridHeader
        'NOTE: WHEN MODIFYING GRID HEADER INFORMATION BE SURE TO CHECK
        '      THE EXISTING GRID BROWSE OPEN SAVE FUNCTIONS IN GIZMODATABASE
        <VBFixedString(21)> Public HdrStr As String
        Public HdrVer As Short
        <VBFixedString(80)> Public DesStr As String
        Public PrjCod As Integer  'strcat(PrjN4, PrjKys)
        <VBFixedString(30)> Public CreNam As String   'Creator Name
        Public DatTim As Date     'Date and time
        Public EasMin As Double
        Public NorMin As Double
        Public EasMax As Double
        Public NorMax As Double
        Public ElvMin As Double
        Public ElvMax As Double
        Public NumRow As Integer
        Public NumCol As Integer
        Public CelWid As Double
        Public CelHgt As Double
        Public Rotate As Double
        Public NulVal As Double
    End Structure
    ''' <summary>
    ''' Keys must be unique because Dictionary.Add throws on a duplicate. The two .grd formats can
    ''' coexist only because their labels differ. Of the 16 entries, 11 are flagged True.
    ''' </summary>
    Private Function GrdFiltDict() As Dictionary(Of String, Boolean)     'boolean indicates if this grid type is allowed for import
        'these entries should match the ones in the routine GridSupport.GrdExportFilters
        Dim Filts As New Dictionary(Of String, Boolean)
        Filts.Add("Carlson SurvCADD Grid (*.grd)", True)
        Filts.Add("Erdas Imagine Raster Image (*.img)", False)
        Filts.Add("ENVI Raster Band Interleaved (*.bil)", False)
        Filts.Add("ESRI ArcInfo Interchange File (*.e00)", True)
        Filts.Add("ESRI ArcView Ascii Grid (*.asc)", True)
        Filts.Add("ESRI ArcView Grid Float (*.flt)", False)
        Filts.Add("ESRI ArcGrid Floating Point (w001001.adf)", True)
        Filts.Add("GeoReferenced Tagged Image Format (*.tif)", False)
        Filts.Add("Grid Exchange File (*.gxf)", True)
        Filts.Add("MapWorks Surface Grid (*.msg)", True)
        Filts.Add("Surfer Ascii/Binary Grid (*.grd)", True)
        Filts.Add("NGA Digital Terrain Elev Data Level 0 (*.dt0)", True)
        Filts.Add("NGA Digital Terrain Elev Data Level 1 (*.dt1)", True)
        Filts.Add("NGA Digital Terrain Elev Data Level 2 (*.dt2)", True)
        Filts.Add("USGS Digital Elevation Model (*.dem)", False)
        Filts.Add("VTP Binary Terrain (*.bt)", True)
        Return Filts
    End Function
    ''' <summary>
    ''' Keeps only the entries flagged True, which gives 11 labels, then sorts them so the order no
    ''' longer follows insertion.
    ''' </summary>
    Public Function GrdImportHeaders() As List(Of String)
        'these filters uses the alloted MW label which should match the headers in most of the save dialogs
        Dim Fils As New List(Of String)
        For Each KvP As KeyValuePair(Of String, Boolean) In GrdFiltDict()
            If KvP.Value = True Then Fils.Add(KvP.Key)
        Next
        Fils.Sort()
        Return Fils
    End Function
    ''' <summary>
    ''' Returns all 16 labels whatever their import flag, so formats flagged False still appear
    ''' here.
    ''' </summary>
    Public Function GrdImportFilters() As List(Of String)
        Dim Fils As New List(Of String)
        For Each KvP As KeyValuePair(Of String, Boolean) In GrdFiltDict()
            Fils.Add(KvP.Key)
        Next
        Fils.Sort()
        Return Fils
    End Function
    Public Function GrdExportFilters() As List(Of String)
        Dim Fils As New List(Of String)
        Fils.Add("Carlson SurvCADD Grid (*.grd)")
        Fils.Add("Comma Separated Values (*.csv)")
        Fils.Add("Drawing Exchange File (*.dxf)")
        Fils.Add("ESRI ArcView Ascii Grid (*.asc)")
        Fils.Add("ESRI ArcView Grid Float (*.flt)")
        Fils.Add("Grid Exchange File (*.gxf)")
        Fils.Add("MapWorks Surface Grid (*.msg)")
        Fils.Add("Surfer Ascii Grid (*.grd)")
        Fils.Add("Surfer Binary Grid (*.grd)")
        Fils.Add("VTP Binary Terrain (*.bt)")
        Fils.Sort()
        Return Fils
    End Function
    ''' <summary>
    ''' The check is case-insensitive through ToUpper, and Carlson is tested before Ascii. For
    ''' example, "Surfer Ascii Grid (*.grd)" gives 2, "Surfer Binary Grid (*.grd)" falls through to
    ''' 3, and any label without *.grd, such as "*.asc", stays 0.
    ''' </summary>
    Public Function GrdOutputOption(ByVal FltStr As String) As Integer
        'Carlson = 1, Ascii = 2, Binary = 3
        Dim OutVal As Integer = 0
        If FltStr.ToUpper.Contains("*.GRD") Then
            If FltStr.ToUpper.Contains("CARLSON") Then
                OutVal = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                OutVal = 2
            Else
                OutVal = 3
            End If
        End If
        Return OutVal
    End Function
#End Region


#Region "DXF Support"

#End Region


End Module
