Imports System.Drawing

Public Module CloudSupport
#Region "Structures used in cloud operations"
    Public Structure CloudPoint
        Public S As Byte    'StripNumber(S)
        Public X, Y, Z As Double
        Public I As Short   'Intensity value
        Public C As Short   'Classification value
        Public R, G, B As Byte
    End Structure

    'common enums to be used across laz and las files whenever generating point type
    Public Enum FactorMode
        None
        Add
        Subtract
        Multiply
        Divide
        Invert
    End Enum
#End Region

	#Region "Classification Support"
    ' USE THIS FUNCTION TO TRANSLATE BYTE VALUES INTO MEANINGFUL TEXT
    'Values above 19 are user defined
    Function CldClassString(ByVal ClaNum As Byte) As String
        Dim CldClas As String = ""
        Select Case ClaNum
            Case 0 : CldClas = "Created, never classified"
            Case 1 : CldClas = "Unclassified"
            Case 2 : CldClas = "Ground"
            Case 3 : CldClas = "Low vegetation"
            Case 4 : CldClas = "Medium vegetation"
            Case 5 : CldClas = "High vegetation"
            Case 6 : CldClas = "Buildings"
            Case 7 : CldClas = "Low point"
            Case 8 : CldClas = "Model key point"
            Case 9 : CldClas = "Water"
            Case 10 : CldClas = "Rail"
            Case 11 : CldClas = "Road Surface"
            Case 12 : CldClas = "Reserved"
            Case 13 : CldClas = "Wire - Guard (Shield)"
            Case 14 : CldClas = "Wire - Conductor (Phase)"
            Case 15 : CldClas = "Transmission Tower"
            Case 16 : CldClas = "Wire-Structure Connector (Insulator)"
            Case 17 : CldClas = "Bridge Deck"
            Case 18 : CldClas = "High Noise"
            ' Codes 19 to 255, and every code ClassValue returns from 19 to 31, land here.
            Case Else : CldClas = "Undefined Class"
        End Select
        Return CldClas
    End Function

    'Extract classification code from Classification Byte record
    Function ClassValue(ByVal BitCod As Byte) As Byte
        Dim ClaCode As Byte = 0
        'Convert Byte to a BitArray and deal with them individually, to avoid error conditions caused by conversion
        Dim ClaByte() As Byte = {BitCod}
        ' BitArray index 0 is the least significant bit of the byte.
        Dim ClaBit As New BitArray(ClaByte) 'Here's our BitArray
        ' Only bits 0 to 4 are kept, so the result is 0 to 31 and the top three flag bits are
        ' dropped; the result equals BitCod And 31. Example: 194 (bits 7, 6 and 1 set) gives 2,
        ' Ground.
        If ClaBit(0) Then ClaCode += 1 '2 ^ 0
        If ClaBit(1) Then ClaCode += 2 '2 ^ 1
        If ClaBit(2) Then ClaCode += 4 '2 ^ 2
        If ClaBit(3) Then ClaCode += 8 '2 ^ 3
        If ClaBit(4) Then ClaCode += 16 '2 ^ 4
        Return ClaCode
    End Function
#End Region

	#Region "Import/Export/Thinning Support"
    'These are used to assemble the import and export option lists

    'NOTE: When adding another import/export file type, put an entry in the dictionary below
    'If it supports import set the value to true
    'This way both lists come from the same source and will match
    'Remember to set each filter option to show headers and add it to the list of headers for UI display.
    Private Function CldFiltDict() As Dictionary(Of String, Boolean)
        ' A new dictionary is built on every call; Add throws on a duplicate key, so each header
        ' text must be unique.
        Dim FiltHeads As New Dictionary(Of String, Boolean)
        FiltHeads.Add("ASTM E57 Point Cloud (*.e57)", False) 'Future release
        FiltHeads.Add("Autodesk Point Cloud File (*.pcg)", True) 'Wireframe method only
        FiltHeads.Add("Comma Separated X,Y,Z Values (*.csv)", False) 'for use with CSV XYZ's
        FiltHeads.Add("Generic XYZ Mass Points (*.xyz)", False) 'for use with PointsGet (dup points accumulate)
        FiltHeads.Add("Generic XYZc Mass Points (*.xyzc)", False) 'for use with PointsGet (dup points accumulate)
        FiltHeads.Add("Generic XYZi Mass Points (*.xyzi)", False) 'for use with PointsGet (dup points accumulate)
        FiltHeads.Add("Leica Cyclone Point Scan (*.pts)", False) 'Ascii version
        FiltHeads.Add("Lidar Light Detection And Ranging (*.las)", True) 'Version 1.2 only, uses FileIO
        FiltHeads.Add("LasZip Compressed Lidar (*.laz)", True) 'Version 1.2 only, uses FileIO
        FiltHeads.Add("Mass Points Binary (*.mpb)", True) 'Format serves this file type and others.
        FiltHeads.Add("Point Cloud Data Ascii (*.pcd)", False) 'for various types
        FiltHeads.Add("Topcon Point Cloud File (*.cl3)", False) 'Japanese Binary, this will share the importer with .zip file type.  Proceed with caution
        Return FiltHeads
    End Function

    'Used to define imports
    Function CldImportHeaders() As List(Of String)
        Dim ImportHeads As New List(Of String)
        For Each Filter As KeyValuePair(Of String, Boolean) In CldFiltDict()
            ' Only entries flagged True are kept; if none are, an empty list is returned.
            If Filter.Value Then ImportHeads.Add(Filter.Key)
        Next
        ' Sorting makes the list order independent of the order of the Add calls above.
        ImportHeads.Sort()
        Return ImportHeads
    End Function

    'Removing a filter from the dictionary will remove it from the openfile dialog
    Function CldImportFilters() As List(Of String)
        Dim ImportFilts As New List(Of String)
        For Each Filter As KeyValuePair(Of String, Boolean) In CldFiltDict()
            ' Every key is added whatever its Boolean flag, so this list always holds all
            ' dictionary entries.
            ImportFilts.Add(Filter.Key)
        Next
        ImportFilts.Sort()
        Return ImportFilts
    End Function

    'Used to define exports
    Function CldExportFilters() As List(Of String)
        ' This list is separate from the dictionary, so a new export type must be added here too;
        ' the .txt entry exists only here.
        Dim ExportFilts As New List(Of String)
        ExportFilts.Add("Comma Separated X,Y,Z Values (*.csv)") 'for use with CSV XYZ's
        ExportFilts.Add("Generic XYZ Mass Points (*.xyz)") 'for use with PointsGet (dup points accumulate)
        ExportFilts.Add("Generic XYZc Mass Points (*.xyzc)") 'for use with PointsGet (dup points accumulate)
        ExportFilts.Add("Generic XYZi Mass Points (*.xyzi)") 'for use with PointsGet (dup points accumulate)
        ExportFilts.Add("Leica Cyclone Point Scan (*.pts)") 'Ascii version
        ExportFilts.Add("Lidar Light Detection And Ranging (*.las)") 'Version 1.2 only
        ExportFilts.Add("LasZip Compressed Lidar (*.laz)") 'Version 1.2 only
        ExportFilts.Add("Mass Points Binary (*.mpb)") 'Format serves this file type and others.
        ExportFilts.Add("Point Cloud Data Ascii (*.pcd)") 'for various types
        ExportFilts.Add("Space Separated X Y Z File (*.txt)") 'for use with WhiteCap VR Beat and other single space delim
        ExportFilts.Add("Topcon Point Cloud File (*.cl3)") 'Japanese Binary, this will share the importer with .zip file type.  Proceed with caution
        ' Sorted alphabetically, so the dialog order does not follow the order of the Add calls.
        ExportFilts.Sort()
        Return ExportFilts
    End Function

	#Region "Color Mapping"
    Function CloudColor(ByRef ChkRec As CloudPoint) As Color
        Return Color.FromArgb(255, CInt(ChkRec.R), CInt(ChkRec.G), CInt(ChkRec.B))
    End Function
	#End Region

	#End Region
End Module
