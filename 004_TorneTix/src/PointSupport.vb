''' <summary>
''' Supplies the file-type descriptions offered for importing and exporting survey points, plus two
''' thin wrappers that read and write point files through PointFile. Reading creates a PointFile,
''' calls Import with the full path, and returns its SurveyPoints only when IsValid is set. Writing
''' loads the list into a PointFile's SurveyPoints before calling Export. Each call uses a fresh
''' PointFile, so these routines share no state between calls.
''' </summary>
Public  Module PointSupport

#Region "Available File Types"
''' <summary>
''' List of Point File Import Filters
''' </summary>
    Public Function PntImportFilters() As List(Of String)
        ' The function name serves as the local list, so every call builds a new list that callers
        ' may change freely. Two descriptions share the *.crd extension, so the extension alone
        ' does not pick one entry.
        PntImportFilters = New List(Of String)
        PntImportFilters.Add("AASHTO SDMS Calculated File (*.cal)")
        PntImportFilters.Add("ASCII Data File (*.dat)")
        PntImportFilters.Add("ASCII Text File (*.asc)")
        PntImportFilters.Add("ASCII Text File (*.txt)")
        PntImportFilters.Add("AGT ProCogo File (*.cgo)")
        PntImportFilters.Add("AGT ProCogo Database (*.cgx)")
        PntImportFilters.Add("Autodesk Land Desktop Database (*.mdb)")
        PntImportFilters.Add("Autodesk Uploadable File (*.auf)")
        PntImportFilters.Add("Carlson Survey/SurvCADD File (*.crd)")
        PntImportFilters.Add("C&G Survey Coordinates (*.crd)")
        PntImportFilters.Add("Comma Separated Values (*.csv)")
        PntImportFilters.Add("CivilSoft Coordinates (*.pro)")
        PntImportFilters.Add("Leica GSI Coordinates (*.gsi)")
        PntImportFilters.Add("Microsoft Excel Spreadsheet (*.xls)")
        PntImportFilters.Add("MinePro Loop Coordinates (*.lup)")
        PntImportFilters.Add("Simplicity Point File (*.zak)")
        PntImportFilters.Add("Trimble JOB XML Export (*.jxl)")
        PntImportFilters.Add("Tripod Data Systems CR5 File (*.cr5)")
        PntImportFilters.Add("Tripod Data Systems TDS File (*.tds)")
        ' Sorting puts entries in alphabetical order of their description text, so the order of
        ' the Add calls above does not decide the order callers see.
        PntImportFilters.Sort()
        Return PntImportFilters

    End Function
    ''' <summary>
    ''' List of Point File Export Filters
    ''' </summary>
    Public Function PntExportFilters() As List(Of String)
        ' The export set is not the import set; for example, *.xlsx and *.shp appear only here,
        ' and *.gsi only among the imports.
        PntExportFilters = New List(Of String)
        PntExportFilters.Add("AASHTO SDMS Calculated File (*.cal)")
        PntExportFilters.Add("ASCII Data File (*.dat)")
        PntExportFilters.Add("ASCII Text File (*.txt)")
        PntExportFilters.Add("Autodesk Uploadable File (*.auf)")
        PntExportFilters.Add("Carlson Survey/SurvCADD (*.crd)")
        PntExportFilters.Add("CivilSoft Coordinates (*.pro)")
        PntExportFilters.Add("Comma Separated Ascii (*.csv)")
        PntExportFilters.Add("dBase Database File (*.dbf)")
        PntExportFilters.Add("Drawing Exchange File (*.dxf)")
        PntExportFilters.Add("Drawing Script File (*.scr)")
        PntExportFilters.Add("ESRI Shape File (*.shp)")
        PntExportFilters.Add("Extensible Markup Language (*.xml)")
        PntExportFilters.Add("Microsoft Excel Spreadsheet (*.xls)")
        PntExportFilters.Add("Microsoft Excel OpenXML Spreadsheet (*.xlsx)")
        PntExportFilters.Add("Tripod Data Systems CR5 File (*.cr5)")
        PntExportFilters.Sort()
        Return PntExportFilters

    End Function

  
#End Region

    ''' <summary>
    ''' Opens most any point file (Enter full name including the path)
    ''' </summary>
    ''' <param name="FilNam">Point file path and name </param>
    ''' <returns>Survey Point Collection (List)</returns>
    Public Function PntFileRead(ByVal FilNam As String) As List(Of SurveyPoint)
        ' Starting with an empty list means a file that fails validation returns an empty list,
        ' not Nothing.
        PntFileRead = New List(Of SurveyPoint)
        Dim PntFil As New PointFile
        PntFil.Import(FilNam)
        If PntFil.IsValid Then
            PntFileRead = PntFil.SurveyPoints
        End If
        PntFil = Nothing
    End Function
    ''' <summary>
    ''' Save point file (Enter full name including the path)
    ''' </summary>
    ''' <param name="FilNam">Point file path and name</param>
    ''' <param name="PntLst">Survey Point Collection (List)</param>
    ''' <returns>True or False</returns>
    Public Function PntFileWrite(ByVal FilNam As String, _
                                 ByRef PntLst As List(Of SurveyPoint)) As Boolean
        PntFileWrite = False
        Dim PntFil As New PointFile
        ' The points must be assigned before Export runs, because Export writes whatever
        ' SurveyPoints holds at that moment.
        PntFil.SurveyPoints = PntLst
        PntFileWrite = PntFil.Export(FilNam)
        PntFil = Nothing
    End Function

End Module
