Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices.Marshal

Public Module GridSupport
  ''' <summary>
  ''' At 21 characters this fills the width of HdrStr exactly.
  ''' </summary>
  Public Const GrdIds As String = "MapWorks Surface Grid"

  ''' <summary>
  ''' Keys must be unique, since a repeated key in the From list throws when the dictionary is
  ''' built. The two .grd entries stay apart only by their names.
  ''' </summary>
  Private Function GrdFiltDict() As Dictionary(Of String, Boolean)

    'Returns all available surface grids
    'and whether those that can be imported are COM compliant
    '
    'This list is used to both check if an entry is available and if so, whether it is COM compliant
    'Boolean is used here instead of integer for convenience
    'The intended output is the all filter path to be used when importing a grid
    'The Gui input box will be filtered by file extension
    'The importing class will be filtered by file specification which may reveal other extensions
    'e.g. the .dem filter may also reveal .tif files

    Dim GrdFilt As New Dictionary(Of String, Boolean) From {
          {"Carlson SurvCADD Grid (*.grd)", True},
          {"Erdas Imagine Raster Image (*.img)", False},
          {"ENVI Raster Band Interleaved (*.bil)", False},
          {"ESRI ArcInfo Interchange File (*.e00)", True},
          {"ESRI ArcView Ascii Grid (*.asc)", True},
          {"ESRI ArcView Grid Float (*.flt)", False},
          {"ESRI ArcGrid Floating Point (w001001.adf)", True},
          {"GeoReferenced Tagged Image Format (*.tif)", False},
          {"Grid Exchange File (*.gxf)", True},
          {GrdIds & " (*.msg)", True},
          {"Surfer Ascii/Binary Grid (*.grd)", True},
          {"NGA Digital Terrain Elev Data Level 0 (*.dt0)", True},
          {"NGA Digital Terrain Elev Data Level 1 (*.dt1)", True},
          {"NGA Digital Terrain Elev Data Level 2 (*.dt2)", True},
          {"USGS Digital Elevation Model (*.dem)", False},
          {"VTP Binary Terrain (*.bt)", True}}

    Return GrdFilt

  End Function
  Public Function GrdImportHeaders() As List(Of String)

    'Produces the filter headers for the OpenFileDialog Input Box
    'Only returns COM compliant items

    Dim HdrList As New List(Of String)

    For Each Entry As KeyValuePair(Of String, Boolean) In GrdFiltDict()
      ' False entries are left out, so the dialog never offers formats that cannot be imported
      ' this way.
      If Entry.Value Then HdrList.Add(Entry.Key)
    Next
    ' Sorting by the full label makes the order of entries in the dictionary irrelevant to the
    ' dialog.
    HdrList.Sort()

    Return HdrList

  End Function
  Public Function GrdImportFilters() As List(Of String)

    Dim HdrList As New List(Of String)

    'Returns all available surface grids

    For Each Entry As KeyValuePair(Of String, Boolean) In GrdFiltDict()
      ' Unlike GrdImportHeaders, this also keeps the entries marked False.
      HdrList.Add(Entry.Key)
    Next
    HdrList.Sort()

    Return HdrList

  End Function
  Public Function GrdExportFilters() As List(Of String)

    'Returns the available grids for export

    Dim GrdFilt As New List(Of String) From
        {"Carlson SurvCADD Grid (*.grd)",
         "Comma Separated Values (*.csv)",
         "Drawing Exchange File (*.dxf)",
         "ESRI ArcView Ascii Grid (*.asc)",
         "ESRI ArcView Grid Float (*.flt)",
         "Grid Exchange File (*.gxf)",
         GrdIds & " (*.msg)",
         "Surfer Ascii Grid (*.grd)",
         "Surfer Binary Grid (*.grd)",
         "VTP Binary Terrain (*.bt)"}

    GrdFilt.Sort()

    Return GrdFilt

  End Function

  ''' <summary>
  ''' Field order and types set the header layout, so reordering or retyping a field changes how
  ''' existing grid files are read back.
  ''' </summary>
  Public Structure GridHeader

    'In Structures, arrays and strings cannot be initialized to a specific size, but can be set in the structure
    'This requires the VBFixedString attribute to be added, which cannot be used in a non fixed string structure e.g. class
    <VBFixedString(21)> Public HdrStr As String 'Header..Max 21 characters of surface grid identifier
    ''' <summary>
    ''' Lets a reader tell apart headers written before a layout change.
    ''' </summary>
    Public HdrVer As Short 'Header version..Just in case we need to make modifications
    <VBFixedString(80)> Public DesStr As String 'Description..Used to describe the surface grid..Max 80 characters
    Public PrjCod As Integer 'Projection/Coordinate system code (Alien to MgdHierarchy)..Not Used
    <VBFixedString(30)> Public CreNam As String 'Creator Name of user who created the surface grid
    Public DatTim As DateTime 'Date and Time of last saved edit to surface grid
    Public EasMin As Double 'Minimum Easting
    Public NorMin As Double 'Minimum Northing
    Public EasMax As Double 'Maximum Easting
    Public NorMax As Double 'Maximum Northing
    Public ElvMin As Double 'Minimum Elevation
    Public ElvMax As Double 'Maximum Elevation
    Public NumRow As Integer 'Number of Rows
    Public NumCol As Integer 'Number of Columns
    Public CelWid As Double 'Cell Width (in Dbl for a float input)
    Public CelHgt As Double 'Cell Height (in Dbl for a float input)
    Public Rotate As Double 'Rotation
    Public NulVal As Double 'Null Value..When elevation is undefined..Note: Conveyed as single precision on output for geotiff

  End Structure
  Public Function GrdOutputOption(ByVal FltStr As String) As Integer

    'The intended input is a given filter string from the SaveFileDialog

    'GrdOutputOption is only called when the file name is a GRD
    'This is because there are three options when this occurs as well as the input screen options

    'Returns
    ' 0 = User is not saving a GRD
    ' 1 = GRD is SurvCADD Format
    ' 2 = GRD is Surfer Ascii Format
    ' 3 = GRD is Surfer Binary Format

    If FltStr.ToUpper.Contains("*.GRD") Then
      ' Carlson is checked before Ascii, so a Carlson label is never taken as Surfer Ascii
      ' whatever else it contains.
      If FltStr.ToUpper.Contains("CARLSON") Then Return 1
      If FltStr.ToUpper.Contains("ASCII") Then Return 2
      ' Any other GRD label counts as Surfer Binary, e.g. "Surfer Binary Grid (*.grd)" gives 3.
      Return 3
    End If

    Return 0

  End Function
End Module
