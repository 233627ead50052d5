' Provides interactive drawing commands that move positions between the drawing's coordinate
' system and other systems, place and list position markers, query web map and geocoding services,
' and read and write GTFS stop and shape files. Each public Sub is a complete command: it prompts
' on the command line, converts coordinates through the Project helpers, and makes any drawing
' changes inside a transaction that it opens and commits itself. The commands share no fields.
' Their defaults persist in the MapWorks registry area, one section per command, so an answer
' given in one run becomes the default for the next. Objects that must be refreshed later carry
' DSMW_UPDATE extended data tagged AC1 or AC2 and are passed to AppCommand.ObjectUpdate. Attribute
' data exchanged with GTFS and OpenStreetMap is stored as DSMW_XDATA key/value pairs, so an export
' reads back the keys that an import wrote.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Every command here is a shared module member that needs no instance. ActEdt serves as the Editor
''' for every prompt and message, and ActDbs as the Database whose TransactionManager wraps each
''' edit.
''' </summary>
Public Module PrjCmdUtils

    '=========================================================================================================================================================================
    Private Const AltBlk As String = "GeoPosMrk"
    '=========================================================================================================================================================================
    Public Sub AltCrdEntry()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Enter Coordinates in Alternate System
        '------------------------------------Modification History--------------------------------------
        ' Date Reason
        '10/08/2016 Corrected Add Current Coordinates
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")

        ' The alternate system comes from the PrjAltCrd registry section, with AppAltSys as the
        ' fallback. AltLabels reads the same value, so both commands convert from one source
        ' system.
        Dim AltSys As String = RegGetValue("MapWorks", "PrjAltCrd", "AltSys", AppAltSys)
        ' An empty code means the drawing has no coordinate system assigned. Nothing can be
        ' converted then, so the Else branch only reports it.
        Dim CurSys As String = Project.DwgCodeGet
        If CurSys.Length > 0 Then
            ' The message shows the direction of the conversion: typed values are read in the
            ' alternate system and the result is in the drawing system.
            EchoString(ActEdt, "DS> Alternate Coordinates (" & AltSys & ") to (" & CurSys & ") ...", True)
            'prompt for Northing/Latitude
            Dim PdoNor As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> North (Y/Latitude): ")
            ' Zero and negative values must be accepted, because latitudes south of the equator
            ' and longitudes west of the prime meridian are negative.
            PdoNor.AllowZero = True : PdoNor.AllowNegative = True
            Dim PdrNor As PromptDoubleResult = ActEdt.GetDouble(PdoNor)
            ' North is asked first, but the point is built as (East, North), so X holds the
            ' easting or longitude and Y the northing or latitude. For example, North 40.5 and
            ' East -105.1 give Point3d(-105.1, 40.5, 0).
            If PdrNor.Status = PromptStatus.OK Then
                'prompt for Easting/Longitude
                Dim PdoEas As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> East (X/Longitude): ")
                PdoEas.AllowZero = True : PdoEas.AllowNegative = True
                ' Escaping either prompt leaves the command without sending anything.
                Dim PdrEas As PromptDoubleResult = ActEdt.GetDouble(PdoEas)
                If PdrEas.Status = PromptStatus.OK Then
                    'Create 3d Coordinates from prompts
                    Dim Crd3d As Point3d = New Point3d(PdrEas.Value, PdrNor.Value, 0.0)
                    'convert alternative location to current coordinates
                    Dim Crd2d As Point3d = Project.TransformPoint(AltSys, CurSys, Crd3d)
                    'create commandline string for placement
                    Dim ComStr As String = Crd2d.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Crd2d.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCr
                    ' X and Y are formatted with the invariant culture, so the decimal separator
                    ' is always a point and cannot be confused with the comma between them. The
                    ' trailing carriage return submits the pair like typed input. Only X and Y are
                    ' sent, so any Z from the transform is dropped.
                    SendCommand(ActEdt, ComStr, False, True, True)
                End If
            End If
        Else : EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub AltLabels()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Create Alternate Coordinate Positionmarkers
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        ' Same guard as AltCrdEntry: without a drawing system code, the placement loop never
        ' starts.
        Dim CurSys As String = Project.DwgCodeGet
        If CurSys.Length > 0 Then
            ' Done is the only exit condition of the While loop. It is set when a point prompt
            ' ends with neither a pick nor the Update keyword.
            Dim Done As Boolean = False
            Dim AltSys As String = RegGetValue("MapWorks", "PrjAltCrd", "AltSys", AppAltSys)
            ' The two templates come from the same registry section as AltSys, with AppAltSph and
            ' AppAltPln as fallbacks.
            Dim SphTpl As String = RegGetValue("MapWorks", "PrjAltCrd", "SphTpl", AppAltSph) 'spherical string
            Dim PlnTpl As String = RegGetValue("MapWorks", "PrjAltCrd", "PlnTpl", AppAltPln) 'planar string
            ' The template is chosen once per run: the planar one when the alternate system is
            ' projected, otherwise the spherical one. Every marker placed in one run therefore
            ' carries the same template string in its XData.
            Dim XdatStr As String = IIf(Project.IsProjected(AltSys), PlnTpl, SphTpl)
            EchoString(ActEdt, "DS> Alternate Coordinates (" & AltSys & ") to (" & CurSys & ") ...", True)
            ' Each pass either places one marker, refreshes the selected markers, or ends the
            ' command. Enter is allowed by AllowNone and, like Escape, falls into the final Else.
            While Done = False
                'picking point
                Dim PpoNext As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Point or: ")
                ' AllowArbitraryInput lets typed text reach the prompt as well as picks. The
                ' single keyword Update switches that pass to refreshing existing markers instead
                ' of placing one.
                PpoNext.AllowArbitraryInput = True : PpoNext.AllowNone = True : PpoNext.Keywords.Add("Update")
                Dim PprNext As PromptPointResult = ActEdt.GetPoint(PpoNext)
                ' A pick creates the marker, and its tracking data, in a transaction of its own,
                ' so each placed marker is committed before the next prompt.
                If (PprNext.Status = PromptStatus.OK) Then
                    'creating placemarker ---------------
                    Dim AltObj As ObjectId = ObjectId.Null
                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                        ' The marker is created with the placeholder text ??? and empty notes, at
                        ' the picked point in drawing coordinates.
                        Dim NewMark As GeoMarker.MarkerData = New GeoMarker.MarkerData With {.InsPnt = PprNext.Value, .TxtStr = "???", .NotStr = ""}
                        AltObj = GeoMarker.Add(NewMark)
                        ' An invalid id means GeoMarker.Add produced no object. The XData and
                        ' update steps are then skipped, but the transaction still commits.
                        If AltObj.IsValid Then
                            'add tracking reference
                            RegAppAdd(ActDbs(), "DSMW_UPDATE")
                            ' DSMW_UPDATE is registered just above because the database rejects
                            ' XData that names an application not in its RegApp table.
                            Using XDatBuf As ResultBuffer = New ResultBuffer
                                Dim NewEnt As Entity = AltObj.GetObject(OpenMode.ForWrite)
                                ' Layout of the tracking data, which the Update branch reads back
                                ' by position: item 0 is the 1001 application name, item 1 is the
                                ' 1000 tag AC1, then the alternate system code and the chosen
                                ' template, both as 1000 strings.
                                XDatBuf.Add(New TypedValue(1001, "DSMW_UPDATE"))
                                XDatBuf.Add(New TypedValue(1000, "AC1"))
                                XDatBuf.Add(New TypedValue(1000, AltSys))
                                XDatBuf.Add(New TypedValue(1000, XdatStr))
                                ' Assigning the buffer puts the DSMW_UPDATE group on the marker
                                ' that was opened for write through AltObj.GetObject under the
                                ' active transaction.
                                NewEnt.XData = XDatBuf
                            End Using
                            ' This call runs after the XData is assigned, so the object it
                            ' receives already carries its AC1 tracking entries and the system and
                            ' template strings.
                            AppCommand.ObjectUpdate(AltObj)
                        End If
                        ' The commit covers the marker, its XData and whatever the update call
                        ' changed within this transaction.
                        TrnLoc.Commit()
                    End Using 'end creating placemarker
                ElseIf PprNext.Status = PromptStatus.Keyword Then
                    'Update pick
                    'build selection filter for placemarkers
                    Dim TypVal As List(Of TypedValue) = New List(Of TypedValue)
                    ' The filter keeps only POSITIONMARKER block references that carry DSMW_UPDATE
                    ' XData. Markers with other tags still pass here and are sorted out by the AC1
                    ' check below.
                    TypVal.Add(New TypedValue(DxfCode.Start, "INSERT"))
                    TypVal.Add(New TypedValue(DxfCode.BlockName, "POSITIONMARKER"))
                    TypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                    Dim SelFil As SelectionFilter = New SelectionFilter(TypVal.ToArray)
                    'build selection set of placemarker objects
                    Dim PsrLoc As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(TypVal.ToArray))
                    ' A cancelled or empty selection leaves Value as Nothing. The refresh is then
                    ' skipped and the loop returns to the point prompt.
                    If PsrLoc.Value IsNot Nothing Then
                        Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                            ' Each selected marker is opened for write in one shared transaction
                            ' so that its XData can be read.
                            For Each LibId As ObjectId In PsrLoc.Value.GetObjectIds
                                Dim LibEnt As Entity = TrnLoc.GetObject(LibId, OpenMode.ForWrite)
                                ' The DSMW_UPDATE group is read as an array. Index 0 is the
                                ' application name; index 1 is the first 1000 string, which is the
                                ' tag that AltLabels or AltPointUdp wrote.
                                Dim XDatArr As Array = LibEnt.GetXDataForApplication("DSMW_UPDATE").AsArray
                                Dim TypVal2 As TypedValue = XDatArr(1)
                                Dim XDatVal2 As String = CType(TypVal2.Value, String)
                                ' Only AC1 markers are refreshed here. Objects tagged AC2 by
                                ' AltPointUdp pass the filter only if they are POSITIONMARKER
                                ' blocks, and are skipped in any case.
                                If XDatVal2.Equals("AC1") Then
                                    AppCommand.ObjectUpdate(LibId)
                                End If
                            Next LibId
                            ' The commit happens once after the loop, so every marker opened
                            ' during the refresh is released together.
                            TrnLoc.Commit()
                        End Using
                    End If

                Else : Done = True 'get out
                End If
            End While
        Else : EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub AltPointUdp()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Batch Update Points -> Alternate System -> No change Assigned
        ' Date Reason
        '10/08/2016 Added tracking
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        ' Registry section for this command. Its AltSys and IncElv values become the prompt
        ' defaults on the next run.
        Dim StrSec As String = "PrjAltUdp"
        'Prompt for Alternate System
        Dim PsoAlt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Alternate Systems:")
        ' The answer is a comma-separated list of system codes. AllowSpaces is left off, so the
        ' input ends at a space and the pieces come out of the split without padding.
        PsoAlt.DefaultValue = RegGetValue("MapWorks", StrSec, "AltSys", "")
        Dim PstRes As PromptResult = ActEdt.GetString(PsoAlt)
        ' Escaping the systems prompt ends the command before anything is stored.
        If PstRes.Status = PromptStatus.OK Then
            'prompt for include elevations
            Dim PkoRes As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Include Elevations: ") : PkoRes.Keywords.Add("Yes") : PkoRes.Keywords.Add("No")
            ' Enter picks the stored Yes or No. Both OK and Keyword statuses are accepted below,
            ' because either can carry the chosen keyword.
            PkoRes.Keywords.Default = RegGetValue("MapWorks", StrSec, "IncElv", "No")
            Dim KywRes As PromptResult = ActEdt.GetKeywords(PkoRes)
            If KywRes.Status = PromptStatus.OK Or KywRes.Status = PromptStatus.Keyword Then
                'check valid sytems
                Dim AltVal As List(Of Boolean) = New List(Of Boolean)
                'update registry 
                RegPutValue("MapWorks", StrSec, "AltSys", PstRes.StringResult)
                ' Both answers are saved before the systems are validated, so even a list that
                ' later fails the check becomes the next default.
                RegPutValue("MapWorks", StrSec, "IncElv", KywRes.StringResult)
                'create new coordinate systems if needed
                Dim PrjDat As Dictionary(Of String, Project.PrjDatRec) = New Dictionary(Of String, Project.PrjDatRec)
                Dim PrjStr As String = PstRes.StringResult
                Dim StrArr() As Char = {","}
                ' Example: ABC,XYZ splits into ABC and XYZ, and each is looked up once in the loop
                ' below.
                Dim PrjLst As List(Of String) = New List(Of String)(PrjStr.Split(StrArr))
                Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                    For Each PrjCod As String In PrjLst
                        'get system details, try to create project if not already
                        Dim PrjRec As Project.PrjDatRec = Project.SystemDetails(PrjCod)
                        Dim PrjSta As Boolean = PrjRec.ValRes
                        'add to data dictionary
                        PrjDat.Add(PrjCod, PrjRec)
                        'check if projection was created..if not alert user
                        AltVal.Add(PrjSta)
                    Next PrjCod
                    ' The sort runs after the lookups and only sets the order in which per-system
                    ' keys are added to each point.
                    PrjLst.Sort() 'sort list
                    ' If any flag is False, no point is touched and only the invalid-systems
                    ' message is shown. The transaction still commits.
                    If SupExtBoolean.AllTrue(AltVal) Then
                        EchoString(ActEdt, "DS> Select Cogo Points ...", True)
                        ' Points.SelectPoints receives an empty string and returns the survey
                        ' points to update.
                        Dim PntLst As List(Of SurveyPoint) = Points.SelectPoints("")
                        ' An empty selection skips both the extended-data seeding and the tracking
                        ' step.
                        If PntLst.Count > 0 Then
                            Dim TrkLst As List(Of ObjectId) = New List(Of ObjectId)
                            For Each CgoPnt As SurveyPoint In PntLst
                                'add extended data
                                Dim PntXdt As Dictionary(Of String, String) = CgoPnt.Extended
                                For Each PrjVal As String In PrjLst
                                    ' For each code, the keys Code_Northing and Code_Easting are
                                    ' seeded with 0.00, plus Code_Elevation when elevations were
                                    ' requested. For ABC,XYZ with Yes, a point gets six keys.
                                    SupExtDictionary.TrySetValue(PntXdt, PrjVal & "_Northing", "0.00")
                                    SupExtDictionary.TrySetValue(PntXdt, PrjVal & "_Easting", "0.00")
                                    ' The keyword text is compared exactly, so only the keyword
                                    ' Yes adds the elevation keys.
                                    If KywRes.StringResult = "Yes" Then
                                        SupExtDictionary.TrySetValue(PntXdt, PrjVal & "_Elevation", "0.00")
                                    End If
                                Next PrjVal
                                ' The dictionary is assigned back and the point rewritten through
                                ' Points.Update, so the new keys are stored with the point before
                                ' it is tracked.
                                CgoPnt.Extended = PntXdt
                                Points.Update(CgoPnt)
                                'add to tracking list
                                TrkLst.Add(CgoPnt.ObjectId)
                            Next CgoPnt
                            'add tracking info
                            RegAppAdd(ActDbs, "DSMW_UPDATE")
                            ' One buffer, holding only the application name and the AC2 tag, is
                            ' assigned to every tracked point. Unlike AltLabels, no system code
                            ' goes into the XData; the codes appear in the point's extended key
                            ' names instead.
                            Using TrkBuf As ResultBuffer = New ResultBuffer
                                TrkBuf.Add(New TypedValue(1001, "DSMW_UPDATE"))
                                TrkBuf.Add(New TypedValue(1000, "AC2"))
                                ' Each point is opened for write by its ObjectId under the
                                ' transaction started above, so its XData is committed with it.
                                For Each TrkObj As ObjectId In TrkLst
                                    Dim TrkEnt As Entity = TrkObj.GetObject(OpenMode.ForWrite)
                                    TrkEnt.XData = TrkBuf
                                Next TrkObj
                            End Using
                            'update locations
                            AppCommand.ObjectUpdate(TrkLst)
                        End If
                    Else : EchoString(ActEdt, "DS> One or mpre designated systems invalid !!!", True)
                    End If
                    ' The commit covers the point updates, the AC2 tags and the
                    ' AppCommand.ObjectUpdate call on the tracking list, which runs inside this
                    ' same transaction.
                    TrnLoc.Commit()
                End Using
            End If
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub CompareTwo()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose: Compare two Drawing Systems
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        'prompt for first system
        Dim PsoPr1 As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> First System:")
        ' Both system codes are free text and are not checked here. Whatever SystemDetails returns
        ' for an unknown code is what the report shows.
        Dim PstPr1 As PromptResult = ActEdt.GetString(PsoPr1)
        If PstPr1.Status = PromptStatus.OK Then
            'prompt for 2nd system
            Dim PsoPr2 As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Second System:")
            Dim PstPr2 As PromptResult = ActEdt.GetString(PsoPr2)
            ' Escaping either prompt skips the report.
            If PstPr2.Status = PromptStatus.OK Then
                'build report
                Using DtgLoc As DataGridView = New DataGridView
                    ' Blocking user-added rows keeps the grid to the twelve report rows built
                    ' below, and hiding row headers leaves only the four named columns.
                    DtgLoc.AllowUserToAddRows = False : DtgLoc.RowHeadersVisible = False
                    DtgLoc.Columns.Add("COL000", "Field")
                    ' The two value columns are titled with the codes as typed, so each row reads
                    ' first system, second system, difference.
                    DtgLoc.Columns.Add("COL001", PstPr1.StringResult)
                    DtgLoc.Columns.Add("COL002", PstPr2.StringResult)
                    DtgLoc.Columns.Add("COL003", "Difference")
                    'define tag
                    DtgLoc.Tag = "System Compare Report"
                    ' The transaction wraps the two SystemDetails lookups and the ProjectX
                    ' construction. It is committed before the grid is shown.
                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim PrjRc1 As New Project.PrjDatRec
                        ' Each New record is replaced at once by the lookup result, so only the
                        ' values returned by SystemDetails appear in the report.
                        PrjRc1 = Project.SystemDetails(PstPr1.StringResult)
                        Dim PrjRc2 As New Project.PrjDatRec
                        PrjRc2 = Project.SystemDetails(PstPr2.StringResult)
                        Using PrjX1 As ProjectX = New ProjectX(PstPr1.StringResult, PstPr2.StringResult)
                            DtgLoc.Rows.Add("Description:", PrjRc1.DesStr, PrjRc2.DesStr, "")
                            DtgLoc.Rows.Add("EPSG:", PrjRc1.EpsCod, PrjRc2.EpsCod, "")
                            ' Numeric rows show the absolute difference, second minus first, to
                            ' four decimals. For example, CrdMinEas values of 500000 and 400000
                            ' give 100000.0000, the same as with the order reversed.
                            DtgLoc.Rows.Add("CrdMinEas:", PrjRc1.CrdMin.X.ToString, PrjRc2.CrdMin.X.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.CrdMin.X, PrjRc1.CrdMin.X)).ToString("0.0000"))
                            DtgLoc.Rows.Add("CrdMinNor:", PrjRc1.CrdMin.Y.ToString, PrjRc2.CrdMin.Y.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.CrdMin.Y, PrjRc1.CrdMin.Y)).ToString("0.0000"))
                            DtgLoc.Rows.Add("CrdMaxEas:", PrjRc1.CrdMax.X.ToString, PrjRc2.CrdMax.X.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.CrdMax.X, PrjRc1.CrdMax.X)).ToString("0.0000"))
                            DtgLoc.Rows.Add("CrdMaxNor:", PrjRc1.CrdMax.Y.ToString, PrjRc2.CrdMax.Y.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.CrdMax.Y, PrjRc1.CrdMax.Y)).ToString("0.0000"))
                            ' The Geo rows compare the geographic bounds of each system in the
                            ' same way as the Crd rows compare its coordinate bounds.
                            DtgLoc.Rows.Add("GeoMinEas:", PrjRc1.GeoMin.X.ToString, PrjRc2.GeoMin.X.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.GeoMin.X, PrjRc1.GeoMin.X)).ToString("0.0000"))
                            DtgLoc.Rows.Add("GeoMinNor:", PrjRc1.GeoMin.Y.ToString, PrjRc2.GeoMin.Y.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.GeoMin.Y, PrjRc1.GeoMin.Y)).ToString("0.0000"))
                            DtgLoc.Rows.Add("GeoMaxEas:", PrjRc1.GeoMax.X.ToString, PrjRc2.GeoMax.X.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.GeoMax.X, PrjRc1.GeoMax.X)).ToString("0.0000"))
                            DtgLoc.Rows.Add("GeoMaxNor:", PrjRc1.GeoMax.Y.ToString, PrjRc2.GeoMax.Y.ToString, Math.Abs(SupGenDouble.Subtract(PrjRc2.GeoMax.Y, PrjRc1.GeoMax.Y)).ToString("0.0000"))
                            ' Text-valued rows leave the Difference column blank because
                            ' subtraction has no meaning for them.
                            DtgLoc.Rows.Add("Reference:", PrjRc1.SysRef, PrjRc2.SysRef, "")
                            ' Units are shown as names through SupGenUnits.UnitName rather than as
                            ' the raw UniVal codes.
                            DtgLoc.Rows.Add("Units:", SupGenUnits.UnitName(PrjRc1.UniVal), SupGenUnits.UnitName(PrjRc2.UniVal), "")
                        End Using
                        TrnLoc.Commit()
                    End Using
                    ' ''output
                    SupExtDataGrid.PromptOutput(DtgLoc)
                End Using
            End If
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub GeoCoding()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Convert Geographic Locations to and from address values
        '------------------------------------Modification History--------------------------------------
        ' Date Reason
        '05/12/2016 Modified Templates to eliminate 'State National' code, Defaults Format to Parts
        '07/22/2016 Revised handling of country code for smaller region names
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Const StrSec As String = "PrjGeoCod"
        'define defaults (current settings)
        Dim Draw As String = RegGetValue("MapWorks", StrSec, "DrwPnt", "Yes") : Dim Zoom As String = RegGetValue("MapWorks", StrSec, "ZomPnt", "Yes")
        ' Draw and Zoom are kept as the strings Yes and No and flipped by their keywords. Each
        ' toggle is written to the registry at once, so it persists beyond this run.
        Dim Forwd As String = RegGetValue("MapWorks", StrSec, "PriOpt", "Forward") 'direction
        ' Default reverse-geocoding template: bracketed placeholders are replaced from the
        ' returned address parts, and \P breaks the marker text into lines.
        Dim TplStr As String = RegGetValue("MapWorks", StrSec, "TplStr", "[House] [Road]\P[City], [State] [Zip]") 'template
        'define flags
        Dim Quit As Boolean = False
        ' The option prompt repeats until eXit or Escape. Each pass first echoes the current Draw
        ' and Zoom toggles so the user sees what a lookup will do.
        While Quit = False
            'write defaults to command line
            EchoString(ActEdt, String.Format("DS> Toggles: Draw [{0}], Zoom [{1}] ...", Draw, Zoom), True)
            'prompt for option
            Dim PkoRes As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option: ") : PkoRes.Keywords.Add("Draw") : PkoRes.Keywords.Add("Forward")
            ' The capital X in eXit makes X its typed shortcut, since E is already taken by no
            ' keyword but the letters of the others overlap.
            PkoRes.Keywords.Add("Reverse") : PkoRes.Keywords.Add("Template") : PkoRes.Keywords.Add("Zoom") : PkoRes.Keywords.Add("eXit")
            ' The default keyword is re-read on every pass, and Forward and Reverse store
            ' themselves as PriOpt. Enter therefore repeats the last lookup direction.
            PkoRes.Keywords.Default = RegGetValue("MapWorks", StrSec, "PriOpt", "Forward")
            Dim PksRes As PromptResult = ActEdt.GetKeywords(PkoRes)
            ' OK and Keyword are both accepted, because Enter on the default and a typed keyword
            ' can arrive with either status.
            If PksRes.Status = PromptStatus.OK Or PksRes.Status = PromptStatus.Keyword Then
                Select Case PksRes.StringResult
                    Case "Draw" 'toggle location placemarker
                        ' IIf flips the string: Yes becomes No and anything else becomes Yes.
                        Draw = IIf(Draw = "Yes", "No", "Yes")
                        RegPutValue("MapWorks", StrSec, "DrwPnt", Draw)
                    Case "Forward" 'address to location
                        RegPutValue("MapWorks", StrSec, "PriOpt", PksRes.StringResult)
                        ' AllowSpaces is needed because addresses contain spaces, which would
                        ' otherwise end the input.
                        Dim PsoQry As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Address:") : PsoQry.AllowSpaces = True
                        Dim PstRes As PromptResult = ActEdt.GetString(PsoQry)
                        If PstRes.Status = PromptStatus.OK Then
                            'method variables
                            Dim TimStr As DateTime = Now()
                            ' Builds the search URL. StripSpecial is given a space as its second
                            ' argument, then spaces become +, so 100 Main St becomes 100+Main+St,
                            ' and the reply is requested as XML.
                            Dim OprStr As String = "https://nominatim.openstreetmap.org/search?q=" : OprStr += StripSpecial(PstRes.StringResult, " ").Replace(" ", "+") : OprStr += "&format=xml"
                            'write message 
                            EchoString(ActEdt, "DS> Obtaining Location Data ... ", False) : DoEvents()
                            'method
                            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 'force tls12 https
                            ' TLS 1.2 is set process-wide just before the request. The user-agent
                            ' and referer headers are attached to this client only.
                            Dim RqsStr As WebClient = New WebClient
                            RqsStr.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                            RqsStr.Headers.Add("Referer", "http://www.microsoft.com")
                            ' request data from server
                            Dim RcvDat() As Byte = RqsStr.DownloadData(OprStr)

                            ' build xml data
                            Dim XmlStr As String = System.Text.Encoding.UTF8.GetString(RcvDat)
                            ' The reply bytes are decoded as UTF-8. XmlResolver is set to Nothing
                            ' so that loading resolves no external DTDs or entities.
                            Dim XmlObj As XmlDocument = New XmlDocument
                            XmlObj.XmlResolver = Nothing
                            XmlObj.LoadXml(XmlStr)
                            Dim XmlRot As XmlElement = XmlObj.DocumentElement
                            '====================================================
                            Dim XmlMng As XmlNamespaceManager = New XmlNamespaceManager(XmlObj.NameTable)
                            ' The osm prefix is bound to the root element's own namespace URI so
                            ' the XPath query in the Reverse branch can name elements with osm:.
                            XmlMng.AddNamespace("osm", XmlObj.DocumentElement.NamespaceURI)
                            ' Only the root's first child, the top search result, is used. Its lon
                            ' and lat attributes become X and Y of a geographic point, which
                            ' Project.FromLatLon converts to drawing coordinates.
                            If XmlRot.HasChildNodes Then
                                Dim FrsNod As XmlNode = XmlRot.FirstChild
                                Dim XpdLng As Double = FrsNod.Attributes.GetNamedItem("lon").Value
                                Dim XpdLat As Double = FrsNod.Attributes.GetNamedItem("lat").Value
                                Dim Geo3d As Point3d = New Point3d(XpdLng, XpdLat, 0.0)
                                ' The zoom and marker below both use this converted point, so they
                                ' land at the service's location in drawing units.
                                Dim Cur3d As Point3d = Project.FromLatLon(Geo3d, -1)
                                'zoom to name
                                If Zoom = "Yes" Then ZoomCenter(ActEdt, Cur3d, 0.0)
                                'draw placemarker
                                If Draw = "Yes" Then
                                    Dim NewId As ObjectId
                                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                                        ' The marker is labelled with the address as typed, and
                                        ' its notes hold the returned latitude and longitude
                                        ' formatted by ToStringYX.
                                        Dim NewMrk As GeoMarker.MarkerData = New GeoMarker.MarkerData With {.InsPnt = Cur3d, .TxtStr = PstRes.StringResult, .NotStr = SupExtPoint3d.ToStringYX(Geo3d)}
                                        NewId = GeoMarker.Add(NewMrk)
                                        TrnLoc.Commit()
                                    End Using
                                End If
                                ' Elapsed time since TimStr is reported in seconds to four
                                ' decimals, in both the found and the not-found case.
                                EchoString(ActEdt, "DS> Address Location Found ... " & Now.Subtract(TimStr).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
                            Else
                                ' A root with no children means the search returned nothing.
                                ' Nothing is zoomed or drawn.
                                EchoString(ActEdt, "DS> Address Not Found ... " & Now.Subtract(TimStr).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
                            End If

                        End If
                    Case "Reverse" 'location to address
                        ' Choosing Reverse makes it the stored default option for the next pass.
                        RegPutValue("MapWorks", StrSec, "PriOpt", PksRes.StringResult)
                        Dim PpoPkp As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Point: ")
                        Dim PprPkp As PromptPointResult = ActEdt.GetPoint(PpoPkp)
                        If PprPkp.Status = PromptStatus.OK Then
                            'method variables
                            Dim TimStr As DateTime = Now
                            ' The picked point is converted to geographic coordinates first,
                            ' because the reverse service takes latitude and longitude.
                            Dim PkpGeo As Point3d = Project.ToLatLon(PprPkp.Value, False)
                            Dim OprStr As String = "https://nominatim.openstreetmap.org/reverse?lat=[y]&lon=[x]&format=xml"
                            ' The [x] placeholder receives the longitude (X) and [y] the latitude
                            ' (Y), in the order the reverse query expects.
                            OprStr = OprStr.Replace("[x]", PkpGeo.X.ToString)
                            OprStr = OprStr.Replace("[y]", PkpGeo.Y.ToString)
                            'write message 
                            EchoString(ActEdt, "DS> Obtaining Address Data ... ", False) : DoEvents()
                            'method
                            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 'force tls12 https
                            Dim RqsStr As WebClient = New WebClient
                            RqsStr.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                            RqsStr.Headers.Add("Referer", "http://www.microsoft.com")
                            ' request data from server
                            Dim RcvDat() As Byte = RqsStr.DownloadData(OprStr)

                            ' build xml data
                            Dim XmlStr As String = System.Text.Encoding.UTF8.GetString(RcvDat)
                            Dim XmlObj As XmlDocument = New XmlDocument
                            XmlObj.XmlResolver = Nothing
                            XmlObj.LoadXml(XmlStr)
                            Dim XmlRot As XmlElement = XmlObj.DocumentElement
                            '====================================================
                            Dim XmlMng As XmlNamespaceManager = New XmlNamespaceManager(XmlObj.NameTable)
                            XmlMng.AddNamespace("osm", XmlObj.DocumentElement.NamespaceURI)
                            ' The reply is used only when the first child has attributes and a lon
                            ' attribute. A reply without one takes the not-found branch.
                            If XmlRot.HasChildNodes AndAlso XmlRot.FirstChild.Attributes IsNot Nothing AndAlso XmlRot.FirstChild.Attributes.GetNamedItem("lon") IsNot Nothing Then
                                ' The lookup works on a copy of the template, so each lookup
                                ' starts from unfilled placeholders.
                                Dim AddStr As String = TplStr.Clone
                                Dim FrsNod As XmlNode = XmlRot.FirstChild
                                Dim XpdLng As Double = FrsNod.Attributes.GetNamedItem("lon").Value
                                Dim XpdLat As Double = FrsNod.Attributes.GetNamedItem("lat").Value
                                Dim Geo3d As Point3d = New Point3d(XpdLng, XpdLat, 0.0)
                                ' The marker and zoom use the location the service returned, which
                                ' can differ from the picked point.
                                Dim Cur3d As Point3d = Project.FromLatLon(Geo3d, -1)
                                'zoom to name
                                If Zoom = "Yes" Then ZoomCenter(ActEdt, Cur3d, 0.0)
                                'update address string
                                If Draw = "Yes" Then
                                    Dim FntNod As XmlNode = FrsNod.FirstChild
                                    ' Address fields are read from the first addressparts element,
                                    ' and each recognised child replaces its placeholder.
                                    ' Placeholders with no matching part stay in the text; if no
                                    ' postcode is returned, [Zip] remains literally in the label.
                                    Dim ArpNod As XmlNode = XmlRot.SelectNodes(".//osm:addressparts", XmlMng)(0)
                                    For Each CldNod As XmlNode In ArpNod
                                        Select Case CldNod.Name
                                            ' [Bldg] is filled from the building part, but it is
                                            ' not in the default template, so it only appears when
                                            ' a user template includes it.
                                            Case "building"
                                                AddStr = AddStr.Replace("[Bldg]", CldNod.InnerText)
                                            Case "city" : AddStr = AddStr.Replace("[City]", CldNod.InnerText)
                                            Case "house_number"
                                                AddStr = AddStr.Replace("[House]", CldNod.InnerText)
                                            Case "road" : AddStr = AddStr.Replace("[Road]", CldNod.InnerText)
                                            Case "state" : AddStr = AddStr.Replace("[State]", CldNod.InnerText)
                                            Case "postcode" : AddStr = AddStr.Replace("[Zip]", CldNod.InnerText)
                                        End Select
                                    Next CldNod
                                    ' DrawPlus at the picked point and DrawLine from it to the
                                    ' returned location show where the reverse match lies relative
                                    ' to the pick.
                                    DrawPlus(ActEdt, PprPkp.Value, 5) 'plus pick point
                                    DrawLine(ActEdt, PprPkp.Value, Cur3d, 4) 'blue line
                                    ' ''marker point
                                    Dim MrkId As ObjectId
                                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                                        ' The filled template becomes the marker text and the
                                        ' returned latitude and longitude its notes. The marker
                                        ' sits at the returned location, not at the picked point.
                                        Dim NewMrk As GeoMarker.MarkerData = New GeoMarker.MarkerData With {.InsPnt = Cur3d, .TxtStr = AddStr, .NotStr = SupExtPoint3d.ToStringYX(Geo3d)}
                                        MrkId = GeoMarker.Add(NewMrk)
                                        TrnLoc.Commit()
                                    End Using
                                End If
                                EchoString(ActEdt, "DS> Address Location Found ... " & Now.Subtract(TimStr).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
                            Else
                                ' Without a usable lon attribute nothing is drawn, and only the
                                ' elapsed time is reported.
                                EchoString(ActEdt, "DS> Address Not Found ... " & Now.Subtract(TimStr).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
                            End If
                            '---------------
                        End If
                    Case "Template" 'update template string
                        ' Help text for the input window. It explains that \P in the template
                        ' becomes a line break in marker text.
                        Dim InpStr As String = ""
                        InpStr &= "Template String:" & vbCrLf & vbCrLf
                        InpStr &= "Enter the desired template string code." & vbCrLf
                        InpStr &= "You may use \P to create a carriage return." & vbCrLf
                        ' The window opens centred on the editor window, prefilled with the
                        ' current template, and its answer is trimmed.
                        Dim ResStr As String = GenInputMod.InputWindow(InpStr, "Reverse GeoCode", TplStr,
                                                                       SupGenForms.Center(WindowsRect(ActEdt))).Trim
                        ' Only an answer accepted by SupExtStrings.IsValid replaces the template,
                        ' both for the rest of this run and in the registry.
                        If SupExtStrings.IsValid(ResStr) Then
                            'update global and registry
                            TplStr = ResStr : RegPutValue("MapWorks", StrSec, "TplStr", TplStr)
                        End If
                    Case "Zoom" 'toggle location placemarker
                        ' Zoom works like Draw: it flips Yes and No and stores the result as
                        ' ZomPnt.
                        Zoom = IIf(Zoom = "Yes", "No", "Yes")
                        RegPutValue("MapWorks", StrSec, "ZomPnt", Zoom)
                    Case "eXit" 'exit routine
                        ' eXit only ends the loop. Toggles and the template are already saved as
                        ' each is changed.
                        Quit = True
                End Select
            Else
                ' Only Cancel ends the loop here. Any other non-OK status shows the prompt again.
                If PksRes.Status = PromptStatus.Cancel Then Quit = True
            End If

        End While
    End Sub
    '=========================================================================================================================================================================
    Public Sub GeoInverse()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Performs an approximate spherical and planar inverse
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        'get from point
        Dim PpoFrs As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> 1st Point: ")
        Dim PprFrs As PromptPointResult = ActEdt.GetPoint(PpoFrs)
        ' Both inputs are drawing picks. The second prompt uses the first as its base point, so a
        ' rubber-band line follows the cursor.
        If PprFrs.Status = PromptStatus.OK Then
            Dim PpoSec As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> 2nd Point: ")
            PpoSec.UseBasePoint = True : PpoSec.BasePoint = PprFrs.Value
            Dim PprSec As PromptPointResult = ActEdt.GetPoint(PpoSec)
            If PprSec.Status = PromptStatus.OK Then
                'default drawing units, azimuth ref
                Dim IntSys As Integer = Application.GetSystemVariable("INSUNITS"), StrBeg As String, StrDdu As String
                'get locations and unit coversion
                Dim GeoFrs As Point3d = Project.ToLatLon(PprFrs.Value, False)
                ' Both picks are converted to longitude (X) and latitude (Y) in degrees for the
                ' spherical part. The planar part later uses the original drawing points.
                Dim GeoSec As Point3d = Project.ToLatLon(PprSec.Value, False)
                'inverse calcs (spherical)
                Dim LatInc, LonInc, LatFrs, LatSec, DirSpc, Dist0, DirPln, Dist1, XprSpc, YprSpc As Double
                Dim StrDir0, StrDir1, StrDst As String
                ' Haversine terms: the latitudes and the latitude and longitude differences are
                ' converted to radians before any trigonometry.
                LatFrs = ToRadians(GeoFrs.Y) : LatSec = ToRadians(GeoSec.Y)
                LatInc = ToRadians(GeoSec.Y - GeoFrs.Y) : LonInc = ToRadians(GeoSec.X - GeoFrs.X)
                ' a = sin²(Δφ/2) + cos φ1 · cos φ2 · sin²(Δλ/2). The next line turns it into an
                ' arc with atan2(√a, √(1−a)) multiplied by 12742 * 1000.
                Dim XprA As Double = (Math.Sin(LatInc / 2) * Math.Sin(LatInc / 2)) + (Math.Cos(LatFrs) * Math.Cos(LatSec) * Math.Sin(LonInc / 2) * Math.Sin(LonInc / 2))
                ' Example: two points one degree of latitude apart on the same meridian give Δφ =
                ' 0.017453, a ≈ 7.615e-5, atan2 ≈ 0.0087266, and Dist0 ≈ 111,195.
                Dist0 = 12742 * 1000 * Math.Atan2(Math.Sqrt(XprA), Math.Sqrt(1 - XprA))
                'inverse calcs (planar)
                Dim XpoFrs, XpoSec, XpcX, XpcY As Double
                ' These lines give the initial great-circle bearing from the first point to the
                ' second: X = sin Δλ · cos φ2 and Y = cos φ1 · sin φ2 − sin φ1 · cos φ2 · cos Δλ.
                XpoFrs = ToRadians(GeoFrs.X) : XpoSec = ToRadians(GeoSec.X)
                XpcX = Math.Sin(XpoSec - XpoFrs) * Math.Cos(LatSec)
                XpcY = (Math.Cos(LatFrs) * Math.Sin(LatSec)) - (Math.Sin(LatFrs) * Math.Cos(LatSec) * Math.Cos(XpoSec - XpoFrs))
                ' atan2(X, Y) measures clockwise from north: the same-meridian example gives X = 0
                ' and Y > 0, so the bearing is 0. A due-west target gives -90, which is passed to
                ' the formatter unchanged.
                DirSpc = ToDegrees(Math.Atan2(XpcX, XpcY)) : StrBeg = IIf(GenUseAzi, "Azimuth", "Bearing")
                ' GenUseAzi chooses between a DMS azimuth and a quadrant bearing, and the same
                ' choice sets the label of both output lines.
                StrDir0 = IIf(GenUseAzi, FmtDmsAng(DirSpc, 0), FmtBearing(DirSpc, 0, 0))
                ' Dist0 is scaled by SupGenUnits.UnitScale(6, IntSys) into the drawing's INSUNITS
                ' unit and shown to one decimal, followed by that unit's name.
                StrDdu = SupGenDouble.MultiplyBy(Dist0, SupGenUnits.UnitScale(6, IntSys)).ToString("0.0") & " " & SupGenUnits.UnitName(IntSys)

                EchoString(ActEdt, "DS> Spherical Approximation: " & StrBeg & " " & StrDir0 & " distance of " & StrDdu, True)
                'calcs
                DirPln = Azimuth(PprFrs.Value, PprSec.Value) : Dist1 = Distance(PprFrs.Value, PprSec.Value, False) 'planar
                ' The planar line applies Azimuth and Distance directly to the drawing points. It
                ' shows grid direction and a distance to three decimals in drawing units, with no
                ' scaling.
                StrDir0 = IIf(GenUseAzi, FmtDmsAng(DirPln, 0), FmtBearing(DirPln, 0, 0)) : StrDdu = Dist1.ToString("0.000") & " " & SupGenUnits.UnitName(IntSys)
                EchoString(ActEdt, "DS> Planar Coordinate Data: " & StrBeg & " " & StrDir0 & " distance of " & StrDdu, True)
            End If
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub GeoMrkCmds()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Manage GeoMarkers    
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")

        ' Offers Add, Convert and List. The default comes from PrjGeoLoc PriMth, and this command
        ' never writes that value back.
        Dim PrmOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option:")
        PrmOpt.Keywords.Add("Add") : PrmOpt.Keywords.Add("Convert") : PrmOpt.Keywords.Add("List")
        PrmOpt.Keywords.Default = RegGetValue("MapWorks", "PrjGeoLoc", "PriMth", "Add")
        Dim PrmRes As PromptResult = ActEdt.GetKeywords(PrmOpt)
        ' Only an OK status continues; Escape ends the command without a selection.
        If PrmRes.Status = PromptStatus.OK Then
            Select Case PrmRes.StringResult
                '===============================================================================================================
                Case "Add"
                    ActEdt.WriteMessage(vbLf & "DS> Select Linear Objects ...")
                    'create type array
                    Dim TypVal As List(Of TypedValue) = New List(Of TypedValue)
                    ' Any of these linear or point-like types may be picked. Each entity yields
                    ' its points through SupExtEntity.Points, and each point gets one marker with
                    ' empty text and notes.
                    TypVal.Add(New TypedValue(DxfCode.Start, "ARC,INSERT,LINE,LWPOLYLINE,MLINE,POINT,POLYLINE,SPLINE"))
                    Dim SelFil As SelectionFilter = New SelectionFilter(TypVal.ToArray)
                    'create selection set, check error
                    Dim PmpSay As PromptSelectionResult = ActEdt.GetSelection(SelFil)
                    ' Without an OK selection nothing is created. All markers from one selection
                    ' share a single transaction.
                    If PmpSay.Status = PromptStatus.OK Then
                        Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                            ' Source entities are only opened for read. New markers are added and
                            ' the sources are left unchanged.
                            For Each ObjLoc As ObjectId In PmpSay.Value.GetObjectIds
                                'create geomarkers from entity
                                Dim EntLoc As Entity = ObjLoc.GetObject(OpenMode.ForRead)
                                Dim PntLst As List(Of Point3d) = SupExtEntity.Points(EntLoc, 0.0)
                                For Each PntLoc As Point3d In PntLst
                                    Dim ObjMrk As ObjectId = GeoMarker.Add(New GeoMarker.MarkerData With {.InsPnt = PntLoc, .TxtStr = "", .NotStr = ""})
                                Next PntLoc
                            Next ObjLoc
                            TrnLoc.Commit()
                        End Using
                    End If
                    '===============================================================================================================
                Case "Convert"
                    ActEdt.WriteMessage(vbLf & "DS> Select Convertable Objects ...")
                    ' The six DXF types here match the six class names handled in the Select Case
                    ' below: INSERT–BlockReference, CIRCLE–Circle, POINT–DBPoint, TEXT–DBText,
                    ' MULTILEADER–MLeader and MTEXT–MText.
                    Dim SelTyp As String = "CIRCLE,INSERT,POINT,MTEXT,MULTILEADER,TEXT"
                    'create type array
                    Dim TypVal As List(Of TypedValue) = New List(Of TypedValue)
                    TypVal.Add(New TypedValue(DxfCode.Start, SelTyp))
                    Dim SelFil As SelectionFilter = New SelectionFilter(TypVal.ToArray)
                    'create selection set, check error
                    Dim PmpSay As PromptSelectionResult = ActEdt.GetSelection(SelFil)
                    If PmpSay.Status = PromptStatus.OK Then
                        ' EraLst collects only sources that produced a marker, so an object that
                        ' failed conversion is never erased.
                        Dim EraLst As List(Of ObjectId) = New List(Of ObjectId)
                        Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                            'for each relevant object found convert
                            For Each ObjLoc As ObjectId In PmpSay.Value.GetObjectIds
                                'get object data
                                Dim EntLoc As Entity = ObjLoc.GetObject(OpenMode.ForWrite)
                                'setup extractions needed
                                Dim NewPnt As Point3d = Nothing, AtbLst As String = "", TxtLoc As String = ""
                                'next determine object and extract/set data needed
                                Select Case EntLoc.GetType.Name
                                    ' The branch is chosen by the runtime class name. A class not
                                    ' listed leaves NewPnt at its default value and TxtLoc empty.
                                    Case "BlockReference" 'cast as block
                                        Dim BlkRef As BlockReference = EntLoc
                                        ' Block references and circles supply only a location, the
                                        ' insertion point or the centre, so their markers have
                                        ' empty text.
                                        NewPnt = BlkRef.Position
                                    Case "Circle" 'cast as circle
                                        Dim CirLoc As Circle = EntLoc
                                        NewPnt = CirLoc.Center
                                    Case "DBPoint" 'cast as point
                                        Dim PtLoc As DBPoint = EntLoc
                                        NewPnt = PtLoc.Position()
                                    Case "DBText" 'cast as text
                                        Dim TxtLoc1 As DBText = EntLoc
                                        NewPnt = TxtLoc1.Position()
                                        ' Single-line text supplies both its position and its
                                        ' string as the marker text.
                                        TxtLoc = TxtLoc1.TextString
                                    Case "MLeader" 'multileader
                                        Dim MldLoc As MLeader = EntLoc
                                        ' A multileader is placed at the first vertex of leader 0
                                        ' and labelled with the text that SupExtEntity.GetText
                                        ' returns.
                                        NewPnt = MldLoc.GetFirstVertex(0)
                                        TxtLoc = SupExtEntity.GetText(MldLoc, False)
                                    Case "MText" 'cast as mtext
                                        Dim MtxLoc As MText = EntLoc
                                        NewPnt = MtxLoc.Location
                                        ' MText uses its Text property, which omits the formatting
                                        ' codes held in Contents.
                                        TxtLoc = MtxLoc.Text
                                End Select
                                'proceeed cnverison here   
                                If SupExtPoint3d.IsValid(NewPnt) Then
                                    'create geomarker from point, apply placemark layer to links
                                    Dim MrkId As ObjectId = GeoMarker.Add(New GeoMarker.MarkerData With {.InsPnt = NewPnt, .TxtStr = TxtLoc, .NotStr = AtbLst})
                                    ' Each new marker takes its source object's layer, and only
                                    ' then is the source queued for erasing.
                                    Dim MrkEnt As Entity = MrkId.GetObject(OpenMode.ForWrite) : MrkEnt.LayerId = EntLoc.LayerId
                                    'add source object to erase list
                                    EraLst.Add(ObjLoc)
                                End If
                            Next
                            'erase if SYSVAR "DELOBJ" is greater than 0
                            If Application.GetSystemVariable("DELOBJ") > 0 Then
                                ' Erasing follows DELOBJ. At 0 the sources stay; above 0 every
                                ' converted source is erased in this transaction, so the erase
                                ' commits together with the new markers.
                                ObjectErase(ActDbs, EraLst)
                            End If
                            'commit transaction
                            TrnLoc.Commit()
                        End Using
                    End If
                    '===============================================================================================================
                Case "List" 'list geomarkers
                    ActEdt.WriteMessage(vbLf & "DS> Select GeoMarkers ...")
                    'define filters
                    Dim TypVal As List(Of TypedValue) = New List(Of TypedValue)
                    ' Only POSITIONMARKER block references are listed, and each is read through
                    ' GeoMarker.GetData.
                    TypVal.Add(New TypedValue(DxfCode.Start, "INSERT")) : TypVal.Add(New TypedValue(DxfCode.BlockName, "POSITIONMARKER"))
                    Dim SelFil As SelectionFilter = New SelectionFilter(TypVal.ToArray)
                    'get selection set
                    Dim PmpSay As PromptSelectionResult = ActEdt.GetSelection(SelFil)
                    If PmpSay.Status = PromptStatus.OK Then
                        'define target and source systems
                        Dim SrcSys As String = Project.DwgCodeGet, TrgSys As String = "LL84"
                        Using Prj84 As ProjectX = New ProjectX(SrcSys, TrgSys)
                            Using DtgLst As DataGridView = New DataGridView
                                DtgLst.AllowUserToAddRows = False : DtgLst.RowHeadersVisible = False
                                ' Column order fixes the indices 0 to 5 that the rows below write
                                ' by number.
                                DtgLst.Columns.Add("COL000", "Text") : DtgLst.Columns.Add("COL001", "Northing") : DtgLst.Columns.Add("COL002", "Easting")
                                DtgLst.Columns.Add("COL003", "Latitude") : DtgLst.Columns.Add("COL004", "Longitude") : DtgLst.Columns.Add("COL005", "Notes")
                                'define tag
                                DtgLst.Tag = "GeoMarker Report"
                                'begin objects loop
                                Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                                    For Each ObjMpi As ObjectId In PmpSay.Value.GetObjectIds
                                        Dim GeoMrk As GeoMarker.MarkerData = GeoMarker.GetData(ObjMpi)
                                        ' get locations
                                        Dim ValNor As Double = GeoMrk.InsPnt.Y, ValEas As Double = GeoMrk.InsPnt.X
                                        ' ValNor and ValEas start as the marker's Y and X. After
                                        ' TransformXYZ they are written to the Latitude and
                                        ' Longitude columns, while Northing and Easting read
                                        ' InsPnt directly.
                                        Prj84.TransformXYZ(ValEas, ValNor, 0.0)
                                        'add new report
                                        Dim TobRep As Integer = DtgLst.Rows.Add()
                                        DtgLst(0, TobRep).Value = GeoMrk.TxtStr : DtgLst(1, TobRep).Value = GeoMrk.InsPnt.Y : DtgLst(2, TobRep).Value = GeoMrk.InsPnt.X
                                        DtgLst(3, TobRep).Value = ValNor : DtgLst(4, TobRep).Value = ValEas : DtgLst(5, TobRep).Value = GeoMrk.NotStr
                                    Next ObjMpi
                                    ' The transaction only wraps the reads of the marker data.
                                    TrnLoc.Commit()
                                End Using 'end objects loop
                                ' show report
                                SupExtDataGrid.PromptOutput(DtgLst)
                            End Using
                        End Using
                    End If     'end get selection set
                    '===============================================================================================================
            End Select
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub GooMapCmds()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Display Commands    'requires internet connection
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        Dim SysCur As String = Project.DwgCodeGet
        'toggle geomarker placement
        Dim PkoRes As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option:")
        PkoRes.Keywords.Add("Center") : PkoRes.Keywords.Add("Directions") : PkoRes.Keywords.Add("Point") : PkoRes.Keywords.Add("Streetview")
        ' The chosen option is written back as PriMth, so the last map type becomes the default
        ' for Enter next time.
        PkoRes.Keywords.Default = RegGetValue("MapWorks", "PrjGooMap", "PriMth", "Center")
        Dim PksRes As PromptResult = ActEdt.GetKeywords(PkoRes)
        If PksRes.Status = PromptStatus.OK Then
            'update registry
            RegPutValue("MapWorks", "PrjGooMap", "PriMth", PksRes.StringResult)
            'define URL Segments
            Select Case PksRes.StringResult
                Case "Center" 'display current graphic window
                    ' The view centre is the centre of the extents of the CurrWindow corner
                    ' points, converted to longitude and latitude below.
                    Dim CurWin As List(Of Point3d) = CurrWindow(ActEdt), CurLoc As Point3d = SupExtExtents3d.Center(SupExtPoint3d.Extents(CurWin))
                    Dim GeoLoc As Point3d = Project.ToLatLon(CurLoc, False)
                    Dim OtsStr As String = "http://maps.google.com/maps?q=loc:[y],[x]"
                    ' The placeholders become latitude and then longitude. The Double values are
                    ' turned into text by Replace's implicit string conversion.
                    OtsStr = OtsStr.Replace("[x]", GeoLoc.X).Replace("[y]", GeoLoc.Y)
                    ' The URL is echoed so it can be copied, then opened with Process.Start.
                    EchoString(ActEdt, OtsStr, True) : Process.Start(OtsStr)
                Case "Directions"
                    Dim PpoPr1 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> 1st Point: "), PprPr1 As PromptPointResult = ActEdt.GetPoint(PpoPr1)
                    If PprPr1.Status = PromptStatus.OK Then
                        Dim PpoPr2 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> 2nd Point: ")
                        PpoPr2.UseBasePoint = True : PpoPr2.BasePoint = PprPr1.Value
                        Dim PprPr2 As PromptPointResult = ActEdt.GetPoint(PpoPr2)
                        If PprPr2.Status = PromptStatus.OK Then
                            ' Each pick is converted separately: the first becomes the start
                            ' address and the second the destination.
                            Dim GeoPr1 As Point3d = Project.ToLatLon(PprPr1.Value, False), GeoPr2 As Point3d = Project.ToLatLon(PprPr2.Value, False)
                            Dim OtsStr As String = "http://maps.google.com?saddr=[y1],[x1]&daddr=[y2],[x2]"
                            ' Each point's X fills its x placeholder and its Y fills its y
                            ' placeholder, so each address is written latitude first.
                            OtsStr = OtsStr.Replace("[x1]", GeoPr1.X).Replace("[y1]", GeoPr1.Y) : OtsStr = OtsStr.Replace("[x2]", GeoPr2.X).Replace("[y2]", GeoPr2.Y)
                            EchoString(ActEdt, OtsStr, True) : Process.Start(OtsStr)
                        End If
                    End If
                Case "Point" 'display current graphic window
                    Dim PpoLoc As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Point: "), PprLoc As PromptPointResult = ActEdt.GetPoint(PpoLoc)
                    If PprLoc.Status = PromptStatus.OK Then
                        Dim GeoLoc As Point3d = Project.ToLatLon(PprLoc.Value, False)
                        Dim OtsStr As String = "http://maps.google.com/maps?q=loc:[y],[x]"
                        ' Same link form as Center, but for the picked point instead of the view
                        ' centre.
                        OtsStr = OtsStr.Replace("[x]", GeoLoc.X).Replace("[y]", GeoLoc.Y)
                        EchoString(ActEdt, OtsStr, True) : Process.Start(OtsStr)
                    End If
                Case "Streetview"
                    Dim PpoLoc As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Point: ")
                    Dim PprLoc As PromptPointResult = ActEdt.GetPoint(PpoLoc)
                    If PprLoc.Status = PromptStatus.OK Then
                        Dim PagOpt As PromptAngleOptions = New PromptAngleOptions(vbCrLf & "DS> View Direction:")
                        ' UseAngleBase is False, so ANGBASE is not applied. The angle is measured
                        ' from the picked point and then passed through Math2Azimuth for the
                        ' heading.
                        PagOpt.BasePoint = PprLoc.Value : PagOpt.UseBasePoint = True : PagOpt.UseAngleBase = False
                        Dim PagRes As PromptDoubleResult = ActEdt.GetAngle(PagOpt)
                        If PagRes.Status = PromptStatus.OK Then
                            Dim VewDir As Double = Math2Azimuth(PagRes.Value)
                            Dim GeoLoc As Point3d = Project.ToLatLon(PprLoc.Value, False)
                            ' The street-view URL fixes pitch at 0 and field of view at 90. Only
                            ' the viewpoint and heading vary.
                            Dim OtsStr As String = "https://www.google.com/maps/@?api=1&map_action=pano&viewpoint=[y],[x]&heading=[h]&pitch=0&fov=90"
                            ' The heading is written with two decimals.
                            OtsStr = OtsStr.Replace("[h]", Math2Azimuth(PagRes.Value).ToString("F2"))
                            OtsStr = OtsStr.Replace("[x]", GeoLoc.X).Replace("[y]", GeoLoc.Y)
                            EchoString(ActEdt, OtsStr, True) : Process.Start(OtsStr)
                        End If
                    End If
            End Select
            'return focus to application
            AppActivate(Caption(ActEdt))
            '-----------------------------------------------------
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub GtfsExport()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Export drawing data to GTFS files      'exports glyphs and bus stops
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        Dim FolLco As String

        'create type array
        Dim TypVal As List(Of TypedValue) = New List(Of TypedValue)
        ' The operator pairs select either POSITIONMARKER block references or any LWPOLYLINE:
        ' (INSERT AND block name) OR LWPOLYLINE.
        TypVal.Add(New TypedValue(DxfCode.Operator, "<OR"))
        TypVal.Add(New TypedValue(DxfCode.Operator, "<AND"))
        TypVal.Add(New TypedValue(DxfCode.Start, "INSERT"))
        TypVal.Add(New TypedValue(DxfCode.BlockName, "POSITIONMARKER"))
        TypVal.Add(New TypedValue(DxfCode.Operator, "AND>"))
        TypVal.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
        TypVal.Add(New TypedValue(DxfCode.Operator, "OR>"))
        Dim SelFil1 As SelectionFilter = New SelectionFilter(TypVal.ToArray)
        'create selection set, check error
        Dim SelSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(TypVal.ToArray))
        'check if object selected
        If SelSet.Value IsNot Nothing Then
            'get folder
            Using FolBro As FolderBrowserDialog = New FolderBrowserDialog
                Dim FolRes As DialogResult
                With FolBro
                    ' The folder dialog starts at the drawing's folder and cannot create folders,
                    ' so the target folder must already exist.
                    .Description = "Select GTFS Folder" : .ShowNewFolderButton = False : .SelectedPath = DwgPath(ActEdt)
                    FolRes = .ShowDialog
                End With
                'check DialogResult . If it is OK perform the task here
                If FolRes = DialogResult.OK Then
                    'define list
                    FolLco = FolBro.SelectedPath & "\"
                    ' stops.txt receives the markers and shapes.txt the polylines. Each file is
                    ' written only when its list is non-empty, so an empty list leaves that file
                    ' as it was.
                    Dim BusLst As List(Of ObjectId) = New List(Of ObjectId), BusFil As String = FolLco & "stops.txt"
                    ' Before writing, each list is reversed and the existing file is passed to
                    ' BackupFile. The StreamWriter then overwrites the file, using the system
                    ' default encoding.
                    Dim ShpLst As List(Of ObjectId) = New List(Of ObjectId), ShpFil As String = FolLco & "shapes.txt"
                    ' Selected objects are sorted by the end of their class name: names ending in
                    ' BlockReference become stops, and names ending in Polyline become shapes.
                    Dim BlkTyp As String = "BlockReference"
                    'define transactions
                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction()
                        'define block table record collection
                        Dim CspId As ObjectId, CspEnt As Entity
                        'loop thorugh objects
                        For Each CspId In SelSet.Value.GetObjectIds
                            'open currentobject for read and cast to entity
                            CspEnt = DirectCast(CspId.GetObject(OpenMode.ForRead), Entity)
                            'if type is symbol
                            If CspEnt.GetType.ToString.EndsWith(BlkTyp) Then
                                'add object to list
                                BusLst.Add(CspId)
                                'if type is polyline
                            ElseIf CspEnt.GetType.ToString.EndsWith("Polyline") Then
                                ShpLst.Add(CspId)
                            End If
                        Next CspId
                        'if stops found
                        If BusLst.Count > 0 Then
                            'reverse list
                            BusLst.Reverse()
                            'backup
                            BackupFile(BusFil, False)
                            'create or edit file
                            Using SwtLoc As StreamWriter = New StreamWriter(BusFil, False, System.Text.Encoding.Default)
                                'write header
                                SwtLoc.WriteLine("stop_id,stop_code,stop_name,stop_lat,stop_lon,stop_url")
                                'for each object
                                For Each BobId As ObjectId In BusLst
                                    'open current entity for read
                                    Dim BobEnt As Entity = DirectCast(BobId.GetObject(OpenMode.ForRead), Entity)
                                    ' DSMW_XDATA holds the pairs that GtfsImport stored from each
                                    ' column under its upper-case header name, so imported stops
                                    ' export with their original values.
                                    Dim XdatAry As Dictionary(Of String, String)
                                    XdatAry = SupExtEntity.GetExtended(BobEnt, "DSMW_XDATA")
                                    'get geomarker data
                                    Dim BobMrk As GeoMarker.MarkerData = GeoMarker.GetData(BobId)
                                    'variables
                                    Dim VrinsPnt As Point3d, VarId, VarCod, VarNam, VarUrl As String
                                    'get location at lat/lon
                                    VrinsPnt = Project.ToLatLon(BobMrk.InsPnt, False)
                                    'update nessary variables
                                    VarId = BobId.Handle.Value.ToString("X").ToUpper
                                    ' Each field falls back when its key is missing: stop_id to
                                    ' the handle in upper-case hex, stop_code to the ObjectId
                                    ' text, and name and URL to empty. A marker with handle 2A3
                                    ' and no XData starts its row with 2A3.
                                    If XdatAry.ContainsKey("STOP_ID") Then VarId = XdatAry("STOP_ID")
                                    VarCod = BobId.ToString
                                    If XdatAry.ContainsKey("STOP_CODE") Then VarCod = XdatAry("STOP_CODE")
                                    VarNam = ""
                                    ' Only the name and URL are wrapped in double quotes on
                                    ' output. Latitude comes from Y and longitude from X of the
                                    ' converted point.
                                    If XdatAry.ContainsKey("STOP_NAME") Then VarNam = XdatAry("STOP_NAME")
                                    VarUrl = ""
                                    If XdatAry.ContainsKey("STOP_URL") Then VarUrl = XdatAry("STOP_URL")
                                    'write data
                                    SwtLoc.WriteLine(String.Format("{0},{1},{2},{3},{4},{5}", VarId,
                                                                   VarCod, InQuotes(VarNam, Chr(34)), VrinsPnt.Y.ToString, VrinsPnt.X.ToString,
                                                                   InQuotes(VarUrl, Chr(34))))
                                Next BobId
                                'close file
                                SwtLoc.Close()
                            End Using

                        Else : EchoString(ActEdt, "DS> No Stops Found, Skipping File Update", True)
                        End If
                        'if shapes found
                        If ShpLst.Count > 0 Then
                            'reverse list
                            ShpLst.Reverse()
                            'backup
                            BackupFile(ShpFil, False)
                            'create or edit file
                            Using SwtLoc As StreamWriter = New StreamWriter(ShpFil, False, System.Text.Encoding.Default)
                                'write header
                                SwtLoc.WriteLine("shape_id,shape_pt_lon,shape_pt_lat,shape_pt_sequence")
                                'local variables
                                Dim LxpPln As Polyline, XdatAry As Dictionary(Of String, String)
                                'for each object
                                For Each LxpCid As ObjectId In ShpLst
                                    'open current entity for read
                                    LxpPln = LxpCid.GetObject(OpenMode.ForRead)
                                    'get extended data
                                    XdatAry = SupExtEntity.GetExtended(LxpPln, "DSMW_XDATA")
                                    'define variables
                                    Dim VarId As String, Pnt3dLst As List(Of Point3d), LatPntLst As List(Of Point3d)
                                    'get variables
                                    VarId = LxpCid.Handle.Value.ToString("X").ToUpper
                                    ' shape_id falls back to the hex handle. Vertices are read
                                    ' with GetPoint3dAt and converted to longitude and latitude in
                                    ' a single ToLatLon call.
                                    If XdatAry.ContainsKey("SHAPE_ID") Then VarId = XdatAry("SHAPE_ID")
                                    Pnt3dLst = New List(Of Point3d)
                                    For SgoNum As Integer = 0 To LxpPln.NumberOfVertices - 1
                                        Pnt3dLst.Add(LxpPln.GetPoint3dAt(SgoNum))
                                    Next SgoNum
                                    LatPntLst = Project.ToLatLon(Pnt3dLst, False)
                                    'write data
                                    For LpoCnt As Integer = 0 To LatPntLst.Count - 1
                                        ' Writes one row per vertex, longitude before latitude to
                                        ' match this file's header, with a 1-based sequence. A
                                        ' three-vertex polyline with id 2A3 gives sequences 1, 2
                                        ' and 3. Only vertices are written; arc bulges are not.
                                        SwtLoc.WriteLine(String.Format("{0},{1},{2},{3}", VarId,
                                              LatPntLst(LpoCnt).X.ToString, LatPntLst(LpoCnt).Y.ToString, SupExtInteger.Add(LpoCnt, 1).ToString))
                                    Next LpoCnt
                                Next LxpCid 'end lxp objects loop
                                'close file
                                SwtLoc.Close()
                            End Using
                        Else : EchoString(ActEdt, "DS> No Shapes Found, Skipping File Update", True)
                        End If
                        ' The transaction only read the selected objects. The summary that follows
                        ' counts the collected lists, even when a file was skipped.
                        TrnLoc.Commit()
                    End Using 'end transactions
                    'write output summary
                    EchoString(ActEdt, "DS> Total of (" & BusLst.Count & ") Stops and (" & ShpLst.Count & ") Shapes Exported.", True)
                End If
            End Using
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub GtfsImport()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Import GTFS files into drawing
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        ' ''define variables
        Dim FolLco As String, BusFil As String, ShpFil As String

        ' ''get folder
        Using FolBro As FolderBrowserDialog = New FolderBrowserDialog
            ' Same folder dialog as GtfsExport. On OK, stops.txt and shapes.txt are read from the
            ' chosen folder, each only if it exists.
            With FolBro
                .Description = "Select GTFS Folder" : .ShowNewFolderButton = False : .SelectedPath = DwgPath(ActEdt)
                Dim FolRes As DialogResult = .ShowDialog
                'check DialogResult . If it is OK perform the task here
                If FolRes = DialogResult.OK Then
                    ' ''define location
                    FolLco = FolBro.SelectedPath & "\" : BusFil = FolLco & "stops.txt" : ShpFil = FolLco & "shapes.txt"
                    'define transactions
                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction()
                        ' Model space is opened for write once. Shape polylines are appended to it
                        ' here, while stop markers go through GeoMarker.Add.
                        Dim MshSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        ' ''update Bus Stops
                        If System.IO.File.Exists(BusFil) Then
                            'update selections
                            Using SwtLoc As StreamReader = New StreamReader(BusFil, System.Text.Encoding.Default)
                                'setup loop entities
                                Dim BusMrk As GeoMarker.MarkerData
                                ' The first line is the header. Column positions are found with
                                ' IndexOf, so the columns may appear in any order as long as
                                ' stop_id, stop_lat, stop_lon and stop_name are present.
                                Dim TitLin As String = SwtLoc.ReadLine : Dim TitArr() As Char = {","}
                                Dim TitLst As List(Of String) = New List(Of String)(TitLin.Split(TitArr)), DatLin As String
                                Dim DatArr() As Char = {","}, DatLst As List(Of String)
                                Dim VarId, VarNam, VarCod, VarLat, VarLon As String, VarDat As Dictionary(Of String, String)
                                'begin loop
                                Do While SwtLoc.Peek >= 0
                                    'read next line and convert to data
                                    DatLin = SwtLoc.ReadLine : DatLst = New List(Of String)(DatLin.Split(DatArr))
                                    ' Each data line is split on every comma, and each field is
                                    ' taken by its header position. Surrounding quotes are removed
                                    ' afterwards with UnQuote.
                                    VarId = DatLst(TitLst.IndexOf("stop_id"))
                                    VarLat = DatLst(TitLst.IndexOf("stop_lat")) : VarLon = DatLst(TitLst.IndexOf("stop_lon"))
                                    VarNam = DatLst(TitLst.IndexOf("stop_name"))
                                    'build geomarker point, name and notes
                                    Dim VrnGeo As Point3d = New Point3d(SupExtStrings.ToDouble(VarLon), SupExtStrings.ToDouble(VarLat), 0.0)
                                    'update geomarker settings and create geomarker
                                    BusMrk.InsPnt = Project.FromLatLon(VrnGeo, -1)
                                    ' The marker text is the stop id and its notes the stop name.
                                    ' Its position is the longitude and latitude converted by
                                    ' FromLatLon.
                                    BusMrk.TxtStr = UnQuote(VarId) : BusMrk.NotStr = UnQuote(VarNam)
                                    ' The new marker is opened for write at once so that the full
                                    ' row can be attached to it as extended data.
                                    Dim BusId As ObjectId = GeoMarker.Add(BusMrk), BusEnt As Entity = BusId.GetObject(OpenMode.ForWrite)
                                    'create xdata and add bu data
                                    VarDat = New Dictionary(Of String, String)
                                    For SgoNum As Integer = 0 To TitLst.Count - 1
                                        ' Every column is stored under its upper-case header name;
                                        ' stop_code, for example, becomes STOP_CODE, the key that
                                        ' GtfsExport looks up.
                                        VarDat.Add(TitLst(SgoNum).ToUpper, UnQuote(DatLst(SgoNum)))
                                    Next SgoNum
                                    SupExtEntity.SetExtended(BusEnt, VarDat, "DSMW_XDATA")
                                Loop 'end loop
                                'close file
                                SwtLoc.Close()
                            End Using 'end file
                        End If
                        ' ''update cycleway data
                        If System.IO.File.Exists(ShpFil) Then
                            'create list for data
                            Dim BicDat As Dictionary(Of String, List(Of Point3d)) = New Dictionary(Of String, List(Of Point3d))
                            'update selections
                            Using SwtLoc As StreamReader = New StreamReader(ShpFil, System.Text.Encoding.Default)
                                'setup loop entities
                                Dim TitLin As String = SwtLoc.ReadLine : Dim TitArr() As Char = {","}
                                ' shapes.txt is parsed the same way. Points are grouped by
                                ' shape_id in the order the rows appear, and shape_pt_sequence is
                                ' not read, so row order gives the vertex order.
                                Dim TitLst As List(Of String) = New List(Of String)(TitLin.Split(TitArr)), DatLin As String
                                Dim DatArr() As Char = {","}, DatLst As List(Of String)
                                Dim VarId, VarLat, VarLon As String
                                'begin loop
                                Do While SwtLoc.Peek >= 0
                                    'read next line and convert to data
                                    DatLin = SwtLoc.ReadLine : DatLst = New List(Of String)(DatLin.Split(DatArr))
                                    'get 3d location and shape id from datalist
                                    VarId = DatLst(TitLst.IndexOf("shape_id")) : VarLat = DatLst(TitLst.IndexOf("shape_pt_lat"))
                                    VarLon = DatLst(TitLst.IndexOf("shape_pt_lon"))
                                    ' Each point holds longitude and latitude. Conversion to
                                    ' drawing coordinates happens once per group, after the whole
                                    ' file is read.
                                    Dim CurPln As Point3d = New Point3d(SupExtStrings.ToDouble(VarLon), SupExtStrings.ToDouble(VarLat), 0.0)
                                    'add to shape id group
                                    If BicDat.ContainsKey(VarId) = False Then
                                        ' The first row of a shape id starts its list and later
                                        ' rows append to it. Rows need not be adjacent:
                                        ' interleaved ids still collect under their own keys.
                                        BicDat.Add(VarId, New List(Of Point3d) From {CurPln})
                                    Else
                                        Dim CurLst As List(Of Point3d) = BicDat(VarId)
                                        CurLst.Add(CurPln) : BicDat(VarId) = CurLst
                                    End If
                                Loop 'end loop
                                'close file
                                SwtLoc.Close()
                                'begin polyines
                                For Each BicGrp As KeyValuePair(Of String, List(Of Point3d)) In BicDat
                                    'create polyline from dictionary
                                    Dim ShpId As String = BicGrp.Key, PntLst As List(Of Point3d) = BicGrp.Value
                                    ' Each group becomes one polyline through
                                    ' SupExtPoint3d.ToPolyline. It is appended to model space and
                                    ' registered with the transaction.
                                    Dim NewLst As List(Of Point3d) = Project.FromLatLon(PntLst, -1), NewPln As Polyline = SupExtPoint3d.ToPolyline(NewLst)
                                    MshSpc.AppendEntity(NewPln) : TrnLoc.AddNewlyCreatedDBObject(NewPln, True)
                                    'create dictionary
                                    Dim XdatLst As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                    ' Tagging with SHAPE_ID lets a later GtfsExport write the same
                                    ' id instead of the handle.
                                    XdatLst.Add("SHAPE_ID", ShpId)
                                    SupExtEntity.SetExtended(NewPln, XdatLst, "DSMW_XDATA")
                                Next
                            End Using 'end using
                        End If
                        ' One commit covers both the stop markers and the shape polylines from
                        ' this folder.
                        TrnLoc.Commit()
                    End Using 'end transcation
                End If 'end dialog if
            End With 'end folder
        End Using
    End Sub
    '=========================================================================================================================================================================
    Public Sub OsmGetData()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Download OpenStreetMaps Data and optionally import to drawing
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        Dim StrSec As String = "PrjOsmImp"
        ' A system must be assigned, because the download window is found by converting drawing
        ' corners to latitude and longitude.
        If Project.SystemAssigned = True Then
            'check registry for copyright acknowledgement
            Dim CopAcp As Boolean = RegGetValue("MapWorks", StrSec, "LicAcc", False)
            If CopAcp = False Then
                'display OSM Copyright @ 10/7/2016
                Process.Start("http://www.openstreetmap.org/copyright")
                Dim MsgRes As MsgBoxResult = MsgBox("By accessing or using this service, you understand and agree that you will be subject to, have " &
                                                   "read and agree to be bound by the terms of use for 'Copyright © OpenStreetMap Contributors'.",
                                                   MsgBoxStyle.YesNo, "OpenStreetMaps Copyright")
                'acknowlegement of usage terms by user to copyright
                If MsgRes = MsgBoxResult.Yes Then
                    ' Answering No leaves the flag False, so the command stops here and asks again
                    ' next time.
                    RegPutValue("MapWorks", StrSec, "LicAcc", True) : CopAcp = True
                End If
            End If 'end copyright
            'accepted copyright terms
            If CopAcp = True Then
                'get drawing limits
                Dim PpoPr1 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> First Corner:"), PprPr1 As PromptPointResult = ActEdt.GetPoint(PpoPr1)
                If PprPr1.Status = PromptStatus.OK Then
                    Dim PcoScn As PromptCornerOptions = New PromptCornerOptions(vbCrLf & "DS> Other Corner:", PprPr1.Value), PcrScn As PromptPointResult = ActEdt.GetCorner(PcoScn)
                    If PcrScn.Status = PromptStatus.OK Then
                        ' Extents3d orders the corners, so picking in any direction gives the same
                        ' minimum and maximum points.
                        Dim DrwGeo As Extents3d = New Extents3d : DrwGeo.AddPoint(PprPr1.Value) : DrwGeo.AddPoint(PcrScn.Value)
                        Dim DwgDbs As Database = Application.DocumentManager.MdiActiveDocument.Database
                        Using TrnLoc As Transaction = DwgDbs.TransactionManager.StartTransaction()
                            ' open tables
                            Dim TblLoc As BlockTable = DwgDbs.BlockTableId.GetObject(OpenMode.ForRead, False)
                            Dim RecLoc As BlockTableRecord = TblLoc(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)
                            ' convert drawing locations to lat/lon coordinates
                            Dim MinLat As Point3d = Project.ToLatLon(DrwGeo.MinPoint, False)
                            Dim MaxLat As Point3d = Project.ToLatLon(DrwGeo.MaxPoint, False)
                            ' Bounding box for the OpenStreetMap API map call: the minimum corner,
                            ' then the maximum corner, each written X before Y. This gives left,
                            ' bottom, right and top in longitude and latitude.
                            Dim UrlSrt As String = "http://api.openstreetmap.org/api/0.6/map?bbox="
                            UrlSrt &= SupExtPoint3d.ToStringXY(MinLat, "") & ","
                            UrlSrt &= SupExtPoint3d.ToStringXY(MaxLat, "")
                            ' Everything from download to drawing is inside the Try. On any
                            ' exception the full exception text is echoed, and the commit after
                            ' the Try still keeps the polylines already appended.
                            Try 'retrieve new data 
                                'write message 
                                EchoString(ActEdt, "DS> Obtaining OSM Data ... ", False) : DoEvents()
                                'retrieve content from OSM
                                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 'force tls12 https
                                ' The whole response is read into a string, written to a temporary
                                ' .osm file in UTF-8, and parsed back from that file.
                                Dim ObjReq As HttpWebRequest = WebRequest.Create(UrlSrt)
                                Dim StrDat As String
                                Using ObjRes As WebResponse = ObjReq.GetResponse()
                                    Using ObjStr As StreamReader = New StreamReader(ObjRes.GetResponseStream())
                                        StrDat = ObjStr.ReadToEnd : ObjStr.Close()
                                    End Using
                                End Using
                                'create temp save file
                                Dim TmpFil As String = IO.Path.GetTempPath() & "tempfile.osm"
                                'build file
                                Using SwtLoc As StreamWriter = New StreamWriter(TmpFil, False, Encoding.UTF8)
                                    SwtLoc.Write(StrDat) : SwtLoc.Close()
                                End Using
                                EchoString(ActEdt, "DS> Obtaining Data ...", False) : DoEvents()
                                ' start process file ---------------------------------------------------------------------------------------------------
                                Dim XmlObj As XmlDocument = New XmlDocument
                                ' External resolution is turned off before loading, and Normalize
                                ' merges adjacent text nodes before the queries run.
                                XmlObj.XmlResolver = Nothing
                                XmlObj.Load(TmpFil)
                                XmlObj.Normalize()
                                Dim XmlRot As XmlElement = XmlObj.DocumentElement
                                Dim XmlMng As XmlNamespaceManager = New XmlNamespaceManager(XmlObj.NameTable)
                                XmlMng.AddNamespace("osm", XmlObj.DocumentElement.NamespaceURI)
                                ' get nodes and their id number and coordinates and add to a dictionary
                                Dim XmlLst As XmlNodeList, IdeDic As Dictionary(Of Long, Point3d) = New Dictionary(Of Long, Point3d)
                                ' All nodes are indexed first, from id to (lon, lat, 0), because
                                ' ways refer to their vertices only by node id.
                                XmlLst = XmlRot.SelectNodes(".//osm:node", XmlMng)
                                For Each XmlNod As XmlNode In XmlLst
                                    Dim XpiVal As Long = XmlNod.Attributes.GetNamedItem("id").Value
                                    Dim XpdLng As Double = XmlNod.Attributes.GetNamedItem("lon").Value
                                    Dim XpdLat As Double = XmlNod.Attributes.GetNamedItem("lat").Value
                                    IdeDic.Add(XpiVal, New Point3d(XpdLng, XpdLat, 0.0))
                                Next XmlNod
                                'get ways
                                Dim XpeLst As XmlNodeList = XmlRot.SelectNodes(".//osm:way", XmlMng)
                                'progress bar
                                EchoString(ActEdt, "DS> Obtaining OSM Data, Drawing ...", False) : DoEvents()
                                ' The progress bar counts ways, because each way becomes exactly
                                ' one polyline.
                                ProgressInit(ActEdt, "Generating:", XpeLst.Count)
                                'create polylines from ways
                                For Each XmlLin As XmlNode In XpeLst
                                    'get node ids and coordinates and add to a dictionary
                                    Dim NidLst As XmlNodeList, CooLst As List(Of Point3d) = New List(Of Point3d)
                                    NidLst = XmlLin.SelectNodes("nd", XmlMng)
                                    For Each XmlNid As XmlNode In NidLst
                                        ' Each nd ref is looked up in the node index. A ref
                                        ' missing from the downloaded nodes makes the dictionary
                                        ' throw, which ends the import through the Catch.
                                        Dim XprVal As Long = XmlNid.Attributes.GetNamedItem("ref").Value
                                        CooLst.Add(IdeDic(XprVal))
                                    Next XmlNid
                                    'get tag data
                                    Dim TagDat As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                    ' Every k/v tag pair of the way is collected and later stored
                                    ' on its polyline as DSMW_XDATA.
                                    Dim TaePth As XmlNodeList = XmlLin.SelectNodes("tag", XmlMng)
                                    For Each XmlTag As XmlNode In TaePth
                                        Dim Xtags As String = XmlTag.Attributes.GetNamedItem("k").Value
                                        Dim Xtagn As String = XmlTag.Attributes.GetNamedItem("v").Value
                                        TagDat.Add(Xtags, Xtagn)
                                    Next XmlTag
                                    'create polyline
                                    Using LwpLoc As Polyline = New Polyline(CooLst.Count)
                                        ' Defaults come from the same database whose model space
                                        ' receives the polyline.
                                        LwpLoc.SetDatabaseDefaults(DwgDbs)
                                        For SgdNum As Integer = 0 To CooLst.Count - 1
                                            Dim SgdPnt As Point3d = CooLst(SgdNum)
                                            Dim SgoPnt As Point3d = Project.FromLatLon(SgdPnt, -1)
                                            ' Each vertex is converted from longitude and latitude
                                            ' to drawing coordinates and added as a 2D vertex with
                                            ' no bulge or width.
                                            LwpLoc.AddVertexAt(SgdNum, New Point2d(SgoPnt.X, SgoPnt.Y), 0.0, 0.0, 0.0)
                                        Next
                                        ' A way whose last node repeats the first is closed: the
                                        ' duplicate vertex is removed and Closed is set. Nodes A,
                                        ' B, C and A give four vertices; the last is dropped,
                                        ' leaving a closed three-vertex polyline.
                                        Dim Sgo2Pnt As Point2d = LwpLoc.GetPoint2dAt(0)
                                        If Sgo2Pnt.Equals(LwpLoc.GetPoint2dAt(LwpLoc.NumberOfVertices - 1)) Then
                                            LwpLoc.RemoveVertexAt(LwpLoc.NumberOfVertices - 1) : LwpLoc.Closed = True
                                        End If
                                        ' Plinegen keeps linetype patterns continuous across
                                        ' vertices instead of restarting them at each one.
                                        LwpLoc.Plinegen = True
                                        SupExtEntity.SetExtended(LwpLoc, TagDat, "DSMW_XDATA")
                                        'object transaction
                                        RecLoc.AppendEntity(LwpLoc)
                                        ' The polyline must be registered with the transaction
                                        ' after AppendEntity, so that the commit makes it part of
                                        ' the drawing.
                                        TrnLoc.AddNewlyCreatedDBObject(LwpLoc, True)
                                    End Using
                                    'progress bar
                                    ProgressBump(ActEdt)
                                Next XmlLin   'end ways
                                ' The progress bar is stopped only on the success path. On an
                                ' exception the Catch only echoes the error.
                                ProgressStop(ActEdt)
                                'end write message
                                EchoString(ActEdt, "DS> Obtaining OSM Data, Drawing ... Done.", True) : DoEvents()
                                'write copyright messages
                                EchoString(ActEdt, "DS> Map Copyright © OpenStreetMap Contributors.", True)
                                EchoString(ActEdt, "DS> http://www.openstreetmap.org/copyright", True)

                                ' The temp file is deleted only when no debugger is attached, and
                                ' only on the success path, because the delete is inside the Try.
                                If Debugger.IsAttached = False Then IO.File.Delete(TmpFil)

                            Catch Ex As Exception
                                EchoString(ActEdt, Ex.ToString, True)
                            End Try
                            TrnLoc.Commit()
                        End Using
                    End If
                End If
            End If
        Else : EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
        End If
    End Sub
    '=========================================================================================================================================================================
    Public Sub OsmSetView()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Open Current Window Extents in openstreetmaps.org
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")

        Dim CurWin As List(Of Point3d) = CurrWindow(ActEdt)
        ' CurrWindow items 0 and 2 are used as the minimum and maximum corners of the view, and
        ' both are converted to longitude and latitude.
        Dim LatMin As Point3d = Project.ToLatLon(CurWin(0), False), LatMax As Point3d = Project.ToLatLon(CurWin(2), False)
        Dim WebPag As String = "http://www.openstreetmap.org/index.html"
        ' The link passes the view as minlat, minlon, maxlat and maxlon with box=yes. Y supplies
        ' latitude and X longitude.
        WebPag &= "?minlat=" & LatMin.Y.ToString
        WebPag &= "&minlon=" & LatMin.X.ToString
        WebPag &= "&maxlat=" & LatMax.Y.ToString
        WebPag &= "&maxlon=" & LatMax.X.ToString
        WebPag &= "&box=yes"
        'open webpage
        Process.Start(WebPag)
        '-----------------------------------------------------
        'return focus to application
        AppActivate(Caption(ActEdt))
    End Sub
    '=========================================================================================================================================================================
    Public Sub SlippyTiles()
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Purpose:   Draw Slippy Tile grid (Openstreetmaps)
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(ActEdt, "")
        'get drawing limits
        Dim PpoPr1 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> First Corner:"), PprPr1 As PromptPointResult = ActEdt.GetPoint(PpoPr1)
        If PprPr1.Status = PromptStatus.OK Then
            Dim PcoScn As PromptCornerOptions = New PromptCornerOptions(vbCrLf & "DS> Other Corner:", PprPr1.Value), PcrScn As PromptPointResult = ActEdt.GetCorner(PcoScn)
            If PcrScn.Status = PromptStatus.OK Then
                EchoString(ActEdt, "DS> Important: Maximum zoom varies with server, see reference URL ...", True)
                ' The prompt itself limits zoom to 1 through 22. The last accepted level, 15 at
                ' first, is offered as the default.
                Dim PkoScp As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Zoom Level (1-22):")
                PkoScp.LowerLimit = 1 : PkoScp.UpperLimit = 22
                PkoScp.DefaultValue = RegGetValue("MapWorks", "PrjSlpTil", "ZomLvl", 15)
                Dim PksScp As PromptIntegerResult = ActEdt.GetInteger(PkoScp)
                If PksScp.Status = PromptStatus.OK Then
                    'update registry
                    RegPutValue("MapWorks", "PrjSlpTil", "ZomLvl", PksScp.Value)
                    '----------------------------------------------------
                    Using TrnLoc As Transaction = ActDbs.TransactionManager.StartTransaction
                        ' Tile outlines and labels are appended straight to model space inside one
                        ' transaction, so the whole grid commits together.
                        Dim MsrLoc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        'determine tile locations
                        Dim PrjSrc As String = Project.DwgCodeGet, PrjLl8 As String = "LL84", PntLo8 As Extents3d = New Extents3d
                        PntLo8.AddPoint(PprPr1.Value) : PntLo8.AddPoint(PcrScn.Value)
                        ' The picked window is transformed from the drawing system to LL84.
                        ' TileWindow turns it into the range of tile rows and columns covering it
                        ' at the chosen zoom.
                        Dim PntWin As Extents3d = Project.TransformExtents(PrjSrc, PrjLl8, PntLo8)
                        'get tiles
                        Dim TilInf As Project.RowColWind = Project.TileWindow(PntWin, PksScp.Value)
                        'write messages
                        Dim TimStr As DateTime = Now
                        ' TilInf.TotCnt sizes both the message and the progress bar.
                        EchoString(ActEdt, "DS> Drawing (" & TilInf.TotCnt & ") Tiles ... ", False) : DoEvents()
                        'start drawing tiles
                        ProgressInit(ActEdt, "Drawing:", TilInf.TotCnt)
                        ' One tile is drawn for each row and column pair,
                        ' (RowMax−RowMin+1)×(ColMax−ColMin+1) in all; rows 10–11 with columns
                        ' 20–22 give six tiles.
                        For RowNum As Integer = TilInf.RowMin To TilInf.RowMax
                            For ColNum As Integer = TilInf.ColMin To TilInf.ColMax
                                'get tile coordinates
                                Dim TilLl8 As List(Of Point3d) = Project.TileExtents(RowNum, ColNum, PksScp.Value), TilCrd As List(Of Point3d) = Project.FromLatLon(TilLl8, -1)
                                'create tile rectangle
                                'using polylines
                                Dim TxtStr As String = "ROW: " & RowNum & "\PCOL: " & ColNum & "\PLEV: " & PksScp.Value
                                ' The label lines read the corners returned by TileExtents: item 1
                                ' gives the top latitude, item 0 the bottom latitude and left
                                ' longitude, and item 3 the right longitude.
                                TxtStr &= "\PTOP: " & FmtLatitude(TilLl8.Item(1).Y, 2)
                                TxtStr &= "\PBOT: " & FmtLatitude(TilLl8.Item(0).Y, 2)
                                TxtStr &= "\PLFT: " & FmtLongitude(TilLl8.Item(0).X, 2)
                                TxtStr &= "\PRGT: " & FmtLongitude(TilLl8.Item(3).X, 2)
                                'create polyline
                                Dim TilPln As Polyline = New Polyline(4) : TilPln.SetDatabaseDefaults()
                                'assign vertices
                                For SgdNum As Integer = 0 To TilCrd.Count - 1
                                    ' Each corner, converted to drawing coordinates with
                                    ' FromLatLon, becomes a polyline vertex. Closed then joins the
                                    ' last corner back to the first.
                                    TilPln.AddVertexAt(SgdNum, SupExtPoint3d.To2D(TilCrd.Item(SgdNum)), 0.0, 0.0, 0.0)
                                Next SgdNum
                                'close polyline
                                TilPln.Closed = True
                                MsrLoc.AppendEntity(TilPln) : TrnLoc.AddNewlyCreatedDBObject(TilPln, True)
                                'create text
                                Dim TilMtx As MText = New MText : TilMtx.SetDatabaseDefaults() : TilMtx.Attachment = AttachmentPoint.MiddleCenter
                                ' The MText is centred on the tile's geometric extents with
                                ' middle-centre attachment. The \P separators put ROW, COL, LEV,
                                ' TOP, BOT, LFT and RGT on separate lines.
                                TilMtx.Location = SupExtExtents3d.Center(TilPln.GeometricExtents) : TilMtx.Contents = TxtStr
                                MsrLoc.AppendEntity(TilMtx) : TrnLoc.AddNewlyCreatedDBObject(TilMtx, True)
                                '---------------- end rectangle
                                ProgressBump(ActEdt)
                            Next ColNum
                        Next RowNum
                        ' The closing message repeats the tile count with the seconds elapsed
                        ' since TimStr.
                        EchoString(ActEdt, "DS> Drawing (" & TilInf.TotCnt & ") Tiles ... " & Now.Subtract(TimStr).TotalSeconds.ToString("0.0000 Seconds"), True)
                        DoEvents()
                        ProgressStop(ActEdt)
                        'end transaction
                        TrnLoc.Commit()
                    End Using
                    '-------------------------------------------------------------
                End If
            End If
        End If
    End Sub
    '=========================================================================================================================================================================
End Module
