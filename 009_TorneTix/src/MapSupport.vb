' Supplies file-dialog filter lists for map line formats. One private dictionary holds every
' import description, and its flag marks the entries that MapImportHeaders also returns; only the
' shape file entry is flagged. MapImportFilters returns all of the dictionary's keys.
' MapExportFilters returns its own fixed list, which differs from the import set. Each list is
' sorted before it is returned.
#Region "Imports directives"
Imports System.IO
#End Region

#Region "MapSupport Module"
Public Module MapSupport

	''' <summary>
	''' The dictionary is rebuilt on every call, so each caller gets a fresh copy. Its keys must
	''' stay unique, or the initializer throws.
	''' </summary>
	Private Function MapFiltDict() As Dictionary(Of String, Boolean)
		Return New Dictionary(Of String, Boolean) From {
		 {"Autodesk Breakline File (*.flt)", False},
		 {"Carlson SurvCADD Polyline File (*.pln)", False},
		 {"ContourGPS Export File (*.csv)", False},
		 {"ESRI Generate Polyline File (*.ung;*.lf)", False},
		 {"ESRI Shape File (*.shp)", True},
		 {"GeoJSON Open Standard (*.geojson)", False},
		 {"Geography Markup Language Format (*.gml)", False},
		 {"Golden Software Blanking/Boundary (*.bln)", False},
		 {"GPS Exchange Format (*.gpx)", False},
		 {"Keyhole Markup Language (*.kml;*.kmz)", False},
		 {"LandXML Industry Consortium (*.xml)", False},
		 {"MapInfo Data Interchange Format (*.mif)", False},
		 {"MapInfo Data Primary Format (*.tab)", False},
		 {"Moss/MX Genio String Format (*.gen;*.inp;*.mos)", False},
		 {"Open Street Maps Files (*.osm)", False},
		 {"Ordnance Survey MasterMap Zip (*.gz)", False},
		 {"USGS Digital Line Graph (*.dlg;*.opt)", False}
		}
	End Function

	Public Function MapImportHeaders() As List(Of String)
		Dim FltLst As New List(Of String)
		For Each KeyVal As KeyValuePair(Of String, Boolean) In MapFiltDict()
			If KeyVal.Value Then FltLst.Add(KeyVal.Key)
		Next KeyVal
		FltLst.Sort()
		Return FltLst
	End Function

	Public Function MapImportFilters() As List(Of String)
		Dim FltLst As New List(Of String)
		For Each KeyVal As KeyValuePair(Of String, Boolean) In MapFiltDict()
			FltLst.Add(KeyVal.Key)
		Next KeyVal
		FltLst.Sort()
		Return FltLst
	End Function

	''' <summary>
	''' The entries are written out of order, so Sort puts them in alphabetical order. For example,
	''' Geography Markup Language moves ahead of GeoJSON and Golden Software.
	''' </summary>
	Public Function MapExportFilters() As List(Of String)
		Dim ExpLst As New List(Of String) From {
			"Autodesk Breakline File (*.flt)",
			"Carlson SurvCADD Polyline File (*.pln)",
			"ESRI Generate Polyline File (*.lf)",
			"ESRI Shape File (*.shp)",
			"GeoJSON Open Standard (*.geojson)",
			"Golden Software Blanking/Boundary (*.bln)",
			"MapInfo Data Interchange Format (*.mif)",
			"Geography Markup Language Format (*.gml)",
			"GPS Exchange Format (*.gpx)",
			"Moss/MX Genio String Format (*.mos)",
			"Open Street Maps Files (*.osm)",
			"OpenGIS Simple Features Text (*.txt)"
		}
		ExpLst.Sort()
		Return ExpLst
	End Function

End Module
#End Region
