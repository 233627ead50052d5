''' <summary>
''' Gives sorted lists of point-file format descriptions for import and export choices, and reads or
''' writes SurveyPoint lists through PointFile. PntFileRead returns an empty list for an invalid
''' file, and PntFileWrite passes on Export's success flag.
''' </summary>
Public Module PointSupport

    Public Function PntImportFilters() As List(Of String)
        Dim OutLst As List(Of String) = New List(Of String) From {
            "AASHTO SDMS Calculated File (*.cal)",
            "ASCII Data File (*.dat)",
            "ASCII Text File (*.asc)",
            "ASCII Text File (*.txt)",
            "AGT ProCogo File (*.cgo)",
            "AGT ProCogo Database (*.cgx)",
            "Autodesk Land Desktop Database (*.mdb)",
            "Autodesk Uploadable File (*.auf)",
            "Carlson Survey/SurvCADD File (*.crd)",
            "C&G Survey Coordinates (*.crd)",
            "Comma Separated Values (*.csv)",
            "CivilSoft Coordinates (*.pro)",
            "Leica GSI Coordinates (*.gsi)",
            "Microsoft Excel Spreadsheet (*.xls)",
            "MinePro Loop Coordinates (*.lup)",
            "Simplicity Point File (*.zak)",
            "Trimble JOB XML Export (*.jxl)",
            "Tripod Data Systems CR5 File (*.cr5)",
            "Tripod Data Systems TDS File (*.tds)"
        }
        ' Sorting puts the descriptions in alphabetical order, so the display order does not
        ' follow the order they are listed in; two .crd entries appear, told apart only by their
        ' descriptions.
        OutLst.Sort()
        Return OutLst
    End Function

    Public Function PntExportFilters() As List(Of String)
        Dim OutLst As List(Of String) = New List(Of String) From {
            "AASHTO SDMS Calculated File (*.cal)",
            "ASCII Data File (*.dat)",
            "ASCII Text File (*.txt)",
            "Autodesk Uploadable File (*.auf)",
            "Carlson Survey/SurvCADD (*.crd)",
            "CivilSoft Coordinates (*.pro)",
            "Comma Separated Ascii (*.csv)",
            "dBase Database File (*.dbf)",
            "Drawing Exchange File (*.dxf)",
            "Drawing Script File (*.scr)",
            "ESRI Shape File (*.shp)",
            "Extensible Markup Language (*.xml)",
            "Microsoft Excel Spreadsheet (*.xls)",
            "Microsoft Excel OpenXML Spreadsheet (*.xlsx)",
            "Tripod Data Systems CR5 File (*.cr5)"
        }
        ' The export list is sorted the same way, so its order can differ from the import list for
        ' the shared formats.
        OutLst.Sort()
        Return OutLst
    End Function

    Public Function PntFileRead(FilNam As String) As List(Of SurveyPoint)
        Dim OutLst As List(Of SurveyPoint) = New List(Of SurveyPoint)
        Dim PntFil As PointFile = New PointFile
        PntFil.Import(FilNam)
        ' When the import is not valid the empty list made above is returned instead of the file's
        ' points.
        If PntFil.IsValid = True Then OutLst = PntFil.SurveyPoints
        PntFil = Nothing
        Return OutLst
    End Function

    Public Function PntFileWrite(FilNam As String, ByRef PntLst As List(Of SurveyPoint)) As Boolean
        Dim IsSav As Boolean = False
        Dim PntFil As PointFile = New PointFile
        ' The caller's list is handed to PointFile before export, and the result is whatever
        ' Export reports.
        PntFil.SurveyPoints = PntLst
        IsSav = PntFil.Export(FilNam)
        Return IsSav
    End Function

End Module
