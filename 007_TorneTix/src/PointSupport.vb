''' <summary>
''' Supplies sorted file-dialog filter descriptions for importing and exporting survey points, and
''' wraps PointFile to read or write lists of SurveyPoint. Reading creates a PointFile, calls
''' Import, and hands back its points only when IsValid reports success. Writing assigns the
''' caller's list to a new PointFile and passes on what Export returns. Each call builds its own
''' PointFile and list, so calls share no state and need no particular order.
''' </summary>
Public Module PointSupport

    ''' <summary>
    ''' Each entry is a description followed by its extension pattern in parentheses. Two different
    ''' formats share the *.crd pattern, so the extension alone does not say which format was
    ''' chosen.
    ''' </summary>
    Function PntImportFilters() As List(Of String)

        Dim filts As New List(Of String) From {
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

        ' The default string comparer sorts by the whole description, so callers get alphabetical
        ' order however the literals are arranged, e.g. "AASHTO SDMS…" before "AGT ProCogo…".
        filts.Sort()
        Return filts

    End Function

    ''' <summary>
    ''' The export list is separate, and some labels differ from their import counterparts, e.g.
    ''' "Comma Separated Ascii" here against "Comma Separated Values" for import.
    ''' </summary>
    Function PntExportFilters() As List(Of String)

        Dim filts As New List(Of String) From {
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

        filts.Sort()
        Return filts

    End Function

    Public Function PntFileRead(FilNam As String) As List(Of SurveyPoint)

        ' Starting with an empty list means a failed import returns an empty list rather than
        ' Nothing.
        Dim RetPnts As New List(Of SurveyPoint)
        Dim Pnts As New PointFile
        Pnts.Import(FilNam)
        If Pnts.IsValid Then RetPnts = Pnts.SurveyPoints
        Pnts = Nothing
        Return RetPnts

    End Function

    Public Function PntFileWrite(FilNam As String,
                                ByRef PntLst As List(Of SurveyPoint)) As Boolean

        Dim Pnts As New PointFile
        Pnts.SurveyPoints = PntLst
        ' The result is True only when Export reports success for the given file name.
        If Pnts.Export(FilNam) Then Return True
        Return False

    End Function

End Module
