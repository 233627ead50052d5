' Provides drawing commands for the active AutoCAD document: shapefile extents drawn as labelled
' boxes, XYZ text export and import, rotating all of model space, unit and per-axis scaling,
' three-point coordinate transforms with reports, layer and block import from an XML feature file,
' and typed unit conversion. Each command prompts through the shared active editor and stops at a
' cancelled prompt. Drawing edits run inside a transaction that is committed after the work loop.
' Prompt defaults persist in the "MapWorks" registry area under per-command section names, so
' matching reads and writes must keep the same key names.
Option Strict Off
Option Explicit On

#Region " Imports "

Imports System.IO
Imports System.Math
Imports System.Text

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

#End Region

#Region " GenCmdUtils "

''' <summary>
''' Groups the commands as module-level Subs with no shared fields, so all state lives in locals,
''' the registry and the active document.
''' </summary>
Public Module GenCmdUtils


    ''' <summary>
    ''' Lets the user pick several files and reads the header of each shapefile among them. For each
    ''' one it draws a closed rectangle of the X/Y extents, extruded over the Z range, plus an MText
    ''' label at the middle naming the file and its shape type. Files with any other extension, or a
    ''' header that fails the check, are reported and skipped.
    ''' </summary>
    Public Sub FileExtents()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'Get Import Definitions
        Dim objFileDialog As New System.Windows.Forms.OpenFileDialog
        Dim aryImports As New List(Of String)
        ' The filter list merges the import headers of the four support modules, and sorting gives
        ' it alphabetical order before ExtFilters builds the dialog filter string from it.
        aryImports.AddRange(CloudSupport.CldImportHeaders.ToArray)
        aryImports.AddRange(GridSupport.GrdImportHeaders.ToArray)
        aryImports.AddRange(MapSupport.MapImportHeaders.ToArray)
        aryImports.AddRange(TinSupport.TinImportHeaders.ToArray)
        aryImports.Sort()

        'Build File Filters
        objFileDialog.Filter = SupExtStrings.ExtFilters(aryImports)
        objFileDialog.Title = "Select Files"
        objFileDialog.Multiselect = True
        ' Cancelling exits before the progress bar or transaction is started, so nothing is left
        ' to clean up.
        If objFileDialog.ShowDialog <> DialogResult.OK Then Exit Sub

        'Initialize Progress Bar
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", objFileDialog.FileNames.GetUpperBound(0))

        'Loop Thru Selected Files
        Dim sName As String, sPath As String
        ' These extents are assigned only from a valid shapefile header, and they are drawn only
        ' in the iteration that set bValid.
        Dim dblWstE As Double, dblSouN As Double, dblEstE As Double
        Dim dblNthN As Double, dblMinElv As Double, dblMaxElv As Double
        ' The Finally makes ProgressStop run even if a file read or an entity append throws.
        Try
        Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            'Open Model space Block for Write
            Dim acBlkTblRec As BlockTableRecord
            ' Model space is opened for write once, outside the file loop, and every box and label
            ' of the run is appended within the same transaction.
            acBlkTblRec = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            'Loop Thru All Selected Files
            For Each sPath In objFileDialog.FileNames
                'Extract Name & Ext
                Dim sExt As String
                ' Reset for each file, so a failed header makes the file count as invalid instead
                ' of redrawing the previous file's box.
                Dim bValid As Boolean = False
                'Get File Parameters
                sName = System.IO.Path.GetFileNameWithoutExtension(sPath)
                ' Upper-casing makes the extension match case-insensitive, so "a.shp" and "A.SHP"
                ' both reach the ".SHP" branch.
                sExt = System.IO.Path.GetExtension(sPath).ToUpper
                'Switch On File Extent
                Select Case sExt
                    ' Only shapefiles are measured; other file types offered by the dialog filters
                    ' fall through to the invalid-file message.
                    Case ".SHP"
                        'Analize ShapeFile Extents
                        Using objReader As New BinaryReader(File.Open(sPath, FileMode.Open, FileAccess.Read))
                        ' The shapefile header stores its leading file code in the opposite byte
                        ' order to the one BinaryReader reads, so the value goes through
                        ' EndianInteger before the comparison.
                        Dim nCode As Integer = SupGenConvert.EndianInteger(objReader.ReadInt32)
                        ' The check needs the shapefile file code and a file longer than the fixed
                        ' 100-byte header; a shorter or foreign file leaves bValid False.
                        If nCode = 9994 AndAlso objReader.BaseStream.Length > 100 Then
                            ' Offset 32 holds the shape type, read little-endian as BinaryReader
                            ' does natively; the six doubles after it are min X, min Y, max X, max
                            ' Y, min Z and max Z.
                            objReader.BaseStream.Seek(32, SeekOrigin.Begin)
                            Dim nType As Integer = objReader.ReadInt32
                            Dim sType As String = ""
                            ' A type number not listed leaves sType empty, so the label shows only
                            ' the bracketed code, such as "(99)".
                            Select Case nType
                                Case 0 : sType = "Null"
                                Case 1 : sType = "Point"
                                Case 3 : sType = "PolyLine"
                                Case 5 : sType = "Polygon"
                                Case 8 : sType = "MultiPoint"
                                Case 11 : sType = "PointZ"
                                Case 13 : sType = "PolyLineZ"
                                Case 15 : sType = "PolygonZ"
                                Case 18 : sType = "MultiPointZ"
                                Case 21 : sType = "PointM"
                                Case 23 : sType = "PolyLineM"
                                Case 25 : sType = "PolygonM"
                                Case 28 : sType = "MultiPointM"
                                Case 31 : sType = "MultiPatch"
                            End Select
                            ' The label becomes the file name, a line break, then the type and its
                            ' code; for example, "roads" with type 3 gives "roads" over
                            ' "PolyLine(3)".
                            sName = sName & vbNewLine & sType & "(" & nType & ")"
                            'Read ShapeFile Extents
                            dblWstE = objReader.ReadDouble
                            dblSouN = objReader.ReadDouble
                            dblEstE = objReader.ReadDouble
                            dblNthN = objReader.ReadDouble
                            dblMinElv = objReader.ReadDouble
                            dblMaxElv = objReader.ReadDouble
                            bValid = True
                        End If
                        objReader.Close()
                        End Using
                End Select
                'Draw ShapeFile Extents
                If bValid Then
                    'Build Polyline
                    Dim acPoly As New Polyline(4)
                    acPoly.SetDatabaseDefaults()
                    ' The vertices run south-west, north-west, north-east, south-east, which is
                    ' clockwise in plan, and Closed = True supplies the edge back to the start.
                    acPoly.AddVertexAt(0, New Point2d(dblWstE, dblSouN), 0.0, 0.0, 0.0)
                    acPoly.AddVertexAt(1, New Point2d(dblWstE, dblNthN), 0.0, 0.0, 0.0)
                    acPoly.AddVertexAt(2, New Point2d(dblEstE, dblNthN), 0.0, 0.0, 0.0)
                    acPoly.AddVertexAt(3, New Point2d(dblEstE, dblSouN), 0.0, 0.0, 0.0)
                    ' Elevation sits at the top of the Z range and the negative thickness extrudes
                    ' down to the bottom. For example, min 10 and max 25 give elevation 25 and
                    ' thickness -15; equal Z values give a flat box.
                    acPoly.Elevation = dblMaxElv
                    acPoly.Thickness = -(dblMaxElv - dblMinElv)
                    acPoly.Closed = True
                    'Commit Polyline To DataBase
                    acBlkTblRec.AppendEntity(acPoly)
                    ' Registering the new entity with the transaction means it is committed or
                    ' rolled back with the rest of the run.
                    acTrans.AddNewlyCreatedDBObject(acPoly, True)
                    'Development Text
                    Dim acDbText As New MText
                    acDbText.SetDatabaseDefaults()
                    acDbText.Attachment = AttachmentPoint.MiddleCenter
                    ' The label point is the centre of the box at the top elevation, and
                    ' MiddleCenter attachment centres the text on it.
                    acDbText.Location = SupExtPoint3d.HalfWayTo( _
                        New Point3d(dblWstE, dblSouN, dblMaxElv), _
                        New Point3d(dblEstE, dblNthN, dblMaxElv))
                    ' MText uses \P as its paragraph break, so the newline added before the shape
                    ' type is converted to keep name and type on separate lines.
                    acDbText.Contents = sName.Replace(vbNewLine, "\P")
                    'Commit Text To Database
                    acBlkTblRec.AppendEntity(acDbText)
                    acTrans.AddNewlyCreatedDBObject(acDbText, True)
                Else
                    ' An invalid file only echoes this message, and the loop goes on with the next
                    ' path.
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Invalid File [" & sPath & "]", True)
                End If
                ' The bar is bumped once per selected file, whether it was drawn or not.
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next
            'Commit Transaction
            acTrans.Commit()
        End Using
        Finally
        'Finished Initialize Progress Bar
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the points of every selected entity to a text file, one point per line, with the axis
    ''' order and separator chosen by the save dialog's filter. Points come from
    ''' SupExtObjectId.GetPoints, so an entity that yields none writes no lines.
    ''' </summary>
    Public Sub PointExport()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'Prompt For Entities
        Dim acPromptSelectionRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection
        ' The command ends before the file dialog is shown if the selection prompt does not return
        ' OK.
        If acPromptSelectionRes.Status <> PromptStatus.OK Then Exit Sub

        'Load File Dialog
        Dim objFileDialog As New System.Windows.Forms.SaveFileDialog
        ' All four filters share the same extensions, so only the 1-based FilterIndex tells them
        ' apart; PointImport lists the same entries in the same order, so a file written here
        ' reads back with the same choice.
        objFileDialog.Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii X Y Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii Y,X,Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii Y X Z File|*.asc;*.csv;*.txt"
        objFileDialog.Title = "Select Data File"
        If objFileDialog.ShowDialog <> DialogResult.OK Then Exit Sub

        'Select Objects
        Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            'Create & Open Text File
            Using acWriter As StreamWriter = New StreamWriter(objFileDialog.FileName, False, System.Text.Encoding.Default)
                'Loop Thru Selected Entities
                For Each acObj_ID In acPromptSelectionRes.Value.GetObjectIds()
                    'Open Object
                    Dim acEntity As Entity = acObj_ID.GetObject(OpenMode.ForRead)
                    'Get Entity Points
                    Dim pts As List(Of Point3d) = SupExtObjectId.GetPoints(acEntity.ObjectId)
                    'Write Text Strings
                    For Each mpt As Point3d In pts

                        ' FilterIndex 1 writes "X,Y,Z", 2 writes "X Y Z", 3 writes "Y,X,Z" and 4
                        ' writes "Y X Z". The invariant culture keeps the decimal point a period,
                        ' so 1.5 is never written as "1,5", which would break the comma layout.
                        Select Case objFileDialog.FilterIndex
                            Case 1 'X,Y
                                acWriter.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", mpt.X, mpt.Y, mpt.Z))
                            Case 2 'X Y
                                acWriter.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", mpt.X, mpt.Y, mpt.Z))
                            Case 3 'Y,X
                                acWriter.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", mpt.Y, mpt.X, mpt.Z))
                            Case 4 'Y X
                                acWriter.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", mpt.Y, mpt.X, mpt.Z))
                        End Select

                    Next
                Next
                acWriter.Close()
            End Using
            ' The transaction only reads entities; committing it ends it normally rather than
            ' aborting it.
            acTrans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Reads a comma- or space-separated text file and adds one DBPoint to model space for each
    ''' line that splits into exactly three fields. The dialog's filter choice decides both the
    ''' separator and whether the first field is east (X) or north (Y); the third field is always
    ''' the elevation.
    ''' </summary>
    Public Sub PointImport()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'Load File Dialog
        Dim objFileDialog As New System.Windows.Forms.OpenFileDialog
        objFileDialog.Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii X Y Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii Y,X,Z File|*.asc;*.csv;*.txt" & _
                               "|Ascii Y X Z File|*.asc;*.csv;*.txt"
        objFileDialog.Title = "Select Data File"
        If objFileDialog.ShowDialog <> DialogResult.OK Then Exit Sub

        'Initialize Progress Bar
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Reading: ", 100)
        ' nLastPer starts at 0 and only rises, so the 100-step bar advances once each time the
        ' reported percentage grows, not once per line.
        Dim nCurrPer As Integer, nLastPer As Integer
        Dim dblEast As Double, dblNorth As Double, dblElev As Double

        'Read File
        Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            'Open Model space
            Dim acBlkTblRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            'Open Text File
            Using acReader As StreamReader = New StreamReader(objFileDialog.FileName, System.Text.Encoding.Default)
                ' Peek returns -1 at end of stream, so the loop runs until every line has been
                ' read, including a last line without a newline.
                While acReader.Peek >= 0
                    Dim nFilterIdx As Integer = objFileDialog.FilterIndex
                    Dim sLineString As String = acReader.ReadLine
                    Dim arrFileLine As New List(Of String)
                    Select Case nFilterIdx
                        Case 1, 3 : arrFileLine.AddRange(sLineString.Split(","))
                        Case 2, 4
                            ' For the space filters, tabs become spaces and the text goes through
                            ' StripDouble before it is split on single spaces; any empty field
                            ' left over changes the count and causes the line to be skipped.
                            sLineString = sLineString.Replace(vbTab, " ")
                            sLineString = SupExtStrings.StripDouble(sLineString)
                            arrFileLine.AddRange(sLineString.Split(" "))
                    End Select
                    ' A line with more or fewer than three fields is skipped silently, such as a
                    ' blank line (one empty field) or "Name,X,Y,Z" (four).
                    If arrFileLine.Count = 3 Then
                        Select Case nFilterIdx
                            Case 1, 2
                                ' Filters 1 and 2 read X first, so "100,200,5" gives east 100 and
                                ' north 200; filters 3 and 4 read Y first, so the same line gives
                                ' east 200 and north 100.
                                dblNorth = SupExtStrings.ToDouble(arrFileLine(1))
                                dblEast = SupExtStrings.ToDouble(arrFileLine(0))
                            Case 3, 4
                                dblNorth = SupExtStrings.ToDouble(arrFileLine(0))
                                dblEast = SupExtStrings.ToDouble(arrFileLine(1))
                        End Select
                        dblElev = SupExtStrings.ToDouble(arrFileLine(2))
                        Using acDbPoint As New DBPoint(New Point3d(dblEast, dblNorth, dblElev))
                            acDbPoint.SetDatabaseDefaults()
                            acBlkTblRec.AppendEntity(acDbPoint)
                            acTrans.AddNewlyCreatedDBObject(acDbPoint, True)
                        End Using
                    End If
                    'Update Progress Bar
                    nCurrPer = SupExtStream.Percentage(acReader)
                    If nCurrPer > nLastPer Then SupExtEditor.ProgressBump(SupExtEditor.ActEdt) : nLastPer = nCurrPer
                End While
                acReader.Close()
            End Using
            'Commit Changes
            acTrans.Commit()
        End Using

        'Stop Progress Bar
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

    End Sub

    ''' <summary>
    ''' Rotates every entity in model space about the Z axis through a base point, by the difference
    ''' between a target direction and a source direction. Entities on locked layers stay in place
    ''' and are reported once at the end; an entity whose layer lookup or transform throws is passed
    ''' over without a message.
    ''' </summary>
    Public Sub RotateDwg()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' A NaN direction ends the command before anything is changed.
        Dim dblSourceRad As Double = ComSupport.GetDirection(SupExtEditor.ActEdt, "Source Direction", "SrcDir")
        If System.Double.IsNaN(dblSourceRad) Then Exit Sub
        Dim dblTargetRad As Double = ComSupport.GetDirection(SupExtEditor.ActEdt, "Target Direction", "TarDir")
        If System.Double.IsNaN(dblTargetRad) Then Exit Sub

        ' Pressing Enter at the base-point prompt returns status None, which AllowNone permits,
        ' and keeps the origin; only Cancel ends the command.
        Dim vxBasePoint As Point3d = Point3d.Origin
        Dim acPointOpt As New PromptPointOptions(vbNewLine & "DS> Base Point [0,0]:")
        acPointOpt.AllowNone = True
        Dim acPointRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(acPointOpt)
        If acPointRes.Status = PromptStatus.Cancel Then Exit Sub
        If (acPointRes.Status = PromptStatus.OK) Then vxBasePoint = acPointRes.Value

        Dim bLayersLocked As Boolean = False
        ' The rotation is target minus source. For example, source 0.5 rad and target 1.2 rad
        ' rotate by 0.7 rad, counterclockwise about +Z for a positive value; the echo shows
        ' radians, decimal degrees and DMS.
        Dim dblAngle As Double = SupGenDouble.Subtract(dblTargetRad, dblSourceRad)
        SupExtEditor.EchoString(SupExtEditor.ActEdt, _
                                String.Format("DS> Rotating RAD:[{0}],  DD:[{1}],  DMS:[{2}]", _
                                              dblAngle.ToString("N6"), _
                                              SupGenDouble.ToDegrees(dblAngle).ToString("N6"), _
                                              SupGenFormat.FmtDmsAng(SupGenDouble.ToDegrees(dblAngle), 2).ToString), _
                                              True)

        Dim acEntity As Entity
        Using acCurTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim acBlkTblRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)
            ' Model space is opened for read, and an entity is upgraded to write only when its
            ' layer is unlocked, so entities on locked layers are never opened for write.
            For Each acObj_ID In acBlkTblRec
                acEntity = acObj_ID.GetObject(OpenMode.ForRead)
                If acObj_ID.IsValid = True Then
                    Try
                        Dim accurLayer As LayerTableRecord = acEntity.LayerId.GetObject(OpenMode.ForRead)
                        If accurLayer.IsLocked = False Then
                            ' UpgradeOpen switches the entity that is already open to write mode
                            ' inside the same transaction before it is transformed.
                            acEntity.UpgradeOpen()
                            acEntity.TransformBy(Matrix3d.Rotation(dblAngle, New Vector3d(0, 0, 1), vxBasePoint))
                        Else
                            bLayersLocked = True
                        End If
                    Catch ex As System.Exception
                    End Try
                End If
            Next
            ' The commit keeps all rotations even when some entities were skipped.
            acCurTrans.Commit()
        End Using
        ' The warning appears once per run, however many entities were skipped.
        If bLayersLocked = True Then
            MsgBox("One or More Layers Locked ... Objects Skipped !!!", _
                   MsgBoxStyle.Exclamation, "MapWorks")
        End If

    End Sub

    ''' <summary>
    ''' Scales a selection uniformly about an optional base point, by the factor between two unit
    ''' codes chosen from the listed units. A factor of exactly 1.0 ends the command before any
    ''' selection is asked for.
    ''' </summary>
    Public Sub ScaleUnits()

        SupExtEditor.ShowTextScreen(SupExtEditor.ActEdt)

        Dim acKeyRes As PromptIntegerResult
        ' Each unit code is listed with its name on the text screen, so the user can type the code
        ' at the integer prompts that follow.
        For Each nMenuUnits As Integer In SupGenUnits.UnitList()
            SupExtEditor.EchoString(SupExtEditor.ActEdt, SupExtStrings.Right(nMenuUnits.ToString, 3, " ") & ". " & SupGenUnits.UnitName(nMenuUnits), True)
        Next
        Dim accurPrmtIntgr As New PromptIntegerOptions("DS> Current Units:")
        ' Both prompts default to the drawing's current units, so accepting both defaults gives a
        ' factor of 1 and aborts.
        accurPrmtIntgr.DefaultValue = SupExtEditor.Units(SupExtEditor.ActEdt)
        acKeyRes = SupExtEditor.ActEdt.GetInteger(accurPrmtIntgr)


        If acKeyRes.Status <> PromptStatus.OK Then Exit Sub
        Dim nCurrentUnits As Integer = acKeyRes.Value

        'Get Target Units
        Dim tgtPrmInt As New PromptIntegerOptions("DS> Target Units:")
        tgtPrmInt.DefaultValue = SupExtEditor.Units(SupExtEditor.ActEdt)
        Dim tgtKeyRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(tgtPrmInt)
        If tgtKeyRes.Status <> PromptStatus.OK Then Exit Sub
        Dim nTargetUnits As Integer = tgtKeyRes.Value

        'Get Scale Factor
        Dim dblScale As Double = SupGenUnits.UnitScale(nCurrentUnits, nTargetUnits)
        ' Equals(1) is an exact comparison, so a factor that differs from 1 only by rounding still
        ' goes on to scale.
        If dblScale.Equals(1) Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Resulting Scale Factor is 1.0, Aborting", True)
            Exit Sub
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Resulting Scale Factor: " & dblScale.ToString, True)
        End If

        ' The factor is echoed before the selection prompt; a selection that does not return OK
        ' ends the command without changes.
        Dim acPromptSelectionRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection
        'Prompt For Selection
        If acPromptSelectionRes.Status = PromptStatus.OK Then
            'Create Base Point
            Dim acPointOpt As New PromptPointOptions(vbNewLine & "DS> Base Point <0.0,0.0,0.0>:")
            ' AllowNone lets Enter through with status None, and that case still reaches the
            ' scaling with acPointRes.Value as the base point.
            acPointOpt.AllowNone = True
            Dim acPointRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(acPointOpt)
            'Test For Permited Values
            If acPointRes.Status <> PromptStatus.OK AndAlso acPointRes.Status <> PromptStatus.None Then Exit Sub

            'Scale Selected Objects
            Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim acEntity As Entity
                For Each acObj_ID As ObjectId In acPromptSelectionRes.Value.GetObjectIds
                    ' The last GetObject argument forces entities on locked layers open for write,
                    ' so unlike RotateDwg this command scales them too.
                    acEntity = acTrans.GetObject(acObj_ID, OpenMode.ForWrite, False, True)
                    ' Matrix3d.Scaling multiplies every distance from the base point by the
                    ' factor; with factor 2, a point 10 units from the base ends up 20 units away
                    ' along the same line.
                    acEntity.TransformBy(Matrix3d.Scaling(dblScale, acPointRes.Value))
                Next
                acTrans.Commit()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Scales the points of selected entities about a base point with separate X, Y and Z factors,
    ''' by rewriting each entity's points rather than applying a matrix. All-ones or all-equal
    ''' factors are refused, and the three factors are stored as the next run's defaults only after
    ''' those checks pass.
    ''' </summary>
    Public Sub ScaleXYZ()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' The registry section name for this command's remembered factors; the RegPutValue calls
        ' below spell the same name out, so both must stay in step.
        Dim sFile As String = "GenSclXyz"
        'Get Points
        Dim acSlctRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection
        If acSlctRes.Status <> PromptStatus.OK Then Exit Sub

        'Create Base Point
        Dim acPointOpt As New PromptPointOptions(vbNewLine & "DS> Base Point <0.0,0.0,0.0>:")
        acPointOpt.AllowNone = True
        Dim acPointRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(acPointOpt)
        'Test For Permited Values
        If acPointRes.Status <> PromptStatus.OK AndAlso acPointRes.Status <> PromptStatus.None Then Exit Sub

        'Get X Scale Factor
        Dim acDoubOp As New PromptDoubleOptions(vbNewLine & "DS> X-Scale Factor:")
        ' Defaults come from the last accepted run, or 1.0 on the first run.
        acDoubOp.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", sFile, "HorDef", 1.0)
        Dim acDoubRs As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(acDoubOp)
        If acDoubRs.Status <> PromptStatus.OK Then Exit Sub
        'Get Y Scale Factor
        Dim acVerOp As New PromptDoubleOptions(vbNewLine & "DS> Y-Scale Factor:")
        acVerOp.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", sFile, "VerDef", 1.0)
        Dim acVerRs As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(acVerOp)
        If acVerRs.Status <> PromptStatus.OK Then Exit Sub
        'Get Z Scale Factor
        Dim acElvOp As New PromptDoubleOptions(vbNewLine & "DS> Z-Scale Factor:")
        acElvOp.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", sFile, "ElvDef", 1.0)
        Dim acElvRs As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(acElvOp)
        If acElvRs.Status <> PromptStatus.OK Then Exit Sub

        'OK - Now Lets See If We Can Use The Scale Command
        If acDoubRs.Value = 1.0 And acVerRs.Value = 1.0 And acElvRs.Value = 1.0 Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> All scale factors at 1.0, nothing to do!", True)
            Exit Sub
        ElseIf acDoubRs.Value = acVerRs.Value And acDoubRs.Value = acElvRs.Value Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> All scale factors are equal, use SCALE command!", True)
            Exit Sub
        End If
        'Save Registry Values
        SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "HorDef", acDoubRs.Value)
        SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "VerDef", acVerRs.Value)
        SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "ElvDef", acElvRs.Value)

        'Get Average XY Scale Factor
        Dim dblScale As Double = SupGenDouble.DivideBy(SupGenDouble.Add(acDoubRs.Value, acVerRs.Value), _
                                                       2)
        'Create Scale Vector
        Dim acScale3d As New Scale3d(acDoubRs.Value, acVerRs.Value, acElvRs.Value)
        Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
            Dim acEntity As Entity
            For Each acObj_ID As ObjectId In acSlctRes.Value.GetObjectIds
                'Get Entity For Write
                acEntity = acTrans.GetObject(acObj_ID, OpenMode.ForWrite, False, True)
                'Get Points
                Dim pts As List(Of Point3d) = SupExtObjectId.GetPoints(acEntity.ObjectId)
                ' An entity type for which GetPoints yields nothing is left unchanged and named on
                ' the command line instead.
                If pts.Count > 0 Then
                    'Scale Points
                    Dim ptsXyz As New List(Of Point3d)
                    For Each acPoint In pts
                        ' ScaleBy receives each point with the base point and the three factors,
                        ' and the results are collected in the same order as pts.
                        ptsXyz.Add(SupExtPoint3d.ScaleBy(acPoint, acPointRes.Value, acScale3d))
                    Next
                    'SetPoints
                    SupExtObjectId.SetPoints(acEntity.ObjectId, ptsXyz, dblScale)
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Request Support for " & _
                                            "(" & acEntity.GetType.Name & ")", True)
                End If
            Next
            'Commit Transaction
            acTrans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Fits a coordinate transformation (Affine, Helmert or Sixparm) to three point pairs from an
    ''' old and a new system and applies it to the points of selected entities. It then shows a
    ''' parameter report and, optionally, a per-point shift report. The pairs come from three picked
    ''' lines, six picked points, or the pairs a previous run stored in the registry; the method,
    ''' the definition choice and the pairs are remembered for next time.
    ''' </summary>
    Public Sub Transform()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'Transform Object Points
        Dim nTranMthd As Integer, bCanRec As Boolean
        Dim acKeyOpts As PromptKeywordOptions
        Dim acKeyRes As PromptResult
        Dim acTransfrm As New CoordTransform
        Dim sFile As String = "ObjCrdTrn"
        Dim aryOldPnts As New List(Of Point3d)
        Dim aryNewPnts As New List(Of Point3d)

        ' CanRec is written True only after a transform has been applied, and that is what makes
        ' the Recall keyword available.
        bCanRec = SupExtRegistry.RegGetValue("MapWorks", sFile, "CanRec", False)
        ' The method is stored as 1 = Affine, 2 = Helmert and 3 = Sixparm, with Helmert as the
        ' first-run default; Choose maps the number back to its keyword.
        nTranMthd = SupExtRegistry.RegGetValue("MapWorks", sFile, "CalOpt", 2)

        'Determine Transformation Method
        acKeyOpts = New PromptKeywordOptions(vbNewLine & "DS> Transform Method")
        acKeyOpts.Keywords.Add("Affine")
        acKeyOpts.Keywords.Add("Helmert")
        acKeyOpts.Keywords.Add("Sixparm")
        acKeyOpts.Keywords.Default = Choose(nTranMthd, "Affine", "Helmert", "Sixparm")
        acKeyRes = SupExtEditor.ActEdt.GetKeywords(acKeyOpts)
        If acKeyRes.Status <> PromptStatus.OK Then Exit Sub
        'Verify Calculation Option
        Select Case acKeyRes.StringResult
            Case "Affine" : nTranMthd = 1
            Case "Helmert" : nTranMthd = 2
            Case "Sixparm" : nTranMthd = 3
        End Select
        'Save Registry Value
        SupExtRegistry.RegPutValue("MapWorks", sFile, "CalOpt", nTranMthd)

        'Determine Definition Option
        acKeyOpts = New PromptKeywordOptions(vbNewLine & "DS> Definition Option")
        acKeyOpts.Keywords.Add("Lines")
        acKeyOpts.Keywords.Add("Points")
        ' Recall is offered only when CanRec shows that earlier pairs were saved.
        If bCanRec = True Then acKeyOpts.Keywords.Add("Recall")
        acKeyOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", sFile, "DefOpt", "Lines")
        acKeyRes = SupExtEditor.ActEdt.GetKeywords(acKeyOpts)
        If acKeyRes.Status <> PromptStatus.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", sFile, "DefOpt", acKeyRes.StringResult)

        'Verify Definition Option
        bCanRec = False
        Select Case acKeyRes.StringResult
            Case "Lines"
                'Select Transform Lines
                SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select (3) Lines in Desired Order ...")
                Dim aryTypes As New List(Of TypedValue)
                ' The filter restricts the selection to LINE entities, and exactly three must be
                ' picked or the command ends.
                aryTypes.Add(New TypedValue(DxfCode.Start, "LINE"))
                Dim acSelFilter As New SelectionFilter(aryTypes.ToArray)
                Dim acEntSelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(acSelFilter)
                If acEntSelRes.Status <> PromptStatus.OK Then Exit Sub
                Dim nLines As Integer = acEntSelRes.Value.GetObjectIds.Length
                If nLines <> 3 Then Exit Sub
                Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim acLine As Line, nLnCnt As Integer = 1
                    ' Each line's start point is an old-system point and its end point the
                    ' new-system point; the first, second and third ids of the selection set fill
                    ' the first, second and third pairs.
                    For Each acObj_ID As ObjectId In acEntSelRes.Value.GetObjectIds
                        acLine = acObj_ID.GetObject(OpenMode.ForWrite)
                        Select Case nLnCnt
                            Case 1
                                acTransfrm.FirstPointSystemA = acLine.StartPoint
                                acTransfrm.FirstPointSystemB = acLine.EndPoint
                            Case 2
                                acTransfrm.SecondPointSystemA = acLine.StartPoint
                                acTransfrm.SecondPointSystemB = acLine.EndPoint
                            Case 3
                                acTransfrm.ThirdPointSystemA = acLine.StartPoint
                                acTransfrm.ThirdPointSystemB = acLine.EndPoint
                        End Select
                        nLnCnt += 1
                    Next
                    acTrans.Commit()
                    bCanRec = True
                End Using
            Case "Points"
                'Get Transform Points
                Dim acPnt3d1 As Point3d, acPnt3d2 As Point3d
                Dim acPnt3d3 As Point3d, acPnt3d4 As Point3d
                Dim acPnt3d5 As Point3d, acPnt3d6 As Point3d
                'Get First Point Old System
                Dim acPtRes1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> First Point Old System:")
                If acPtRes1.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d1 = acPtRes1.Value
                'Get Second Point Old System
                Dim acPtRes2 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> Second Point Old System:")
                If acPtRes2.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d2 = acPtRes2.Value
                'Get Third Point Old System
                Dim acPtRes3 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> Third Point Old System:")
                If acPtRes3.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d3 = acPtRes3.Value
                'Get First Point New System
                Dim acPtRes4 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> First Point New System:")
                If acPtRes4.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d4 = acPtRes4.Value
                'Get Second Point New System
                Dim acPtRes5 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> Second Point New System:")
                If acPtRes5.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d5 = acPtRes5.Value
                'Get Third Point New System
                Dim acPtRes6 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbNewLine & "DS> Third Point New System:")
                If acPtRes6.Status <> PromptStatus.OK Then Exit Sub
                acPnt3d6 = acPtRes6.Value

                ' Points 1 to 3 belong to the old system and 4 to 6 to the new one, paired by
                ' order: 1 with 4, 2 with 5, 3 with 6.
                acTransfrm.FirstPointSystemA = acPnt3d1
                acTransfrm.FirstPointSystemB = acPnt3d4
                acTransfrm.SecondPointSystemA = acPnt3d2
                acTransfrm.SecondPointSystemB = acPnt3d5
                acTransfrm.ThirdPointSystemA = acPnt3d3
                acTransfrm.ThirdPointSystemB = acPnt3d6
                bCanRec = True
            Case "Recall"
                ' Recalled pairs are parsed from "x,y,z" strings saved at the end of an earlier
                ' run; the fallback values give identical old and new points for every pair.
                SupExtPoint3d.SetByString(acTransfrm.FirstPointSystemA, SupExtRegistry.RegGetValue("MapWorks", sFile, "FPSA", "0,0,0"))
                SupExtPoint3d.SetByString(acTransfrm.FirstPointSystemB, SupExtRegistry.RegGetValue("MapWorks", sFile, "FPSB", "0,0,0"))
                SupExtPoint3d.SetByString(acTransfrm.SecondPointSystemA, SupExtRegistry.RegGetValue("MapWorks", sFile, "SPSA", "0,1,0"))
                SupExtPoint3d.SetByString(acTransfrm.SecondPointSystemB, SupExtRegistry.RegGetValue("MapWorks", sFile, "SPSB", "0,1,0"))
                SupExtPoint3d.SetByString(acTransfrm.ThirdPointSystemA, SupExtRegistry.RegGetValue("MapWorks", sFile, "TPSA", "1,0,0"))
                SupExtPoint3d.SetByString(acTransfrm.ThirdPointSystemB, SupExtRegistry.RegGetValue("MapWorks", sFile, "TPSB", "1,0,0"))
                bCanRec = True
        End Select
        If bCanRec = False Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Points Not Set !!!", True)
        Else
            'Interpolate Points
            acTransfrm.Interpolate(nTranMthd)
            ' ScaleX and ScaleY are treated as offsets from 1, so the average is 1 plus half their
            ' sum; offsets 0.02 and 0.04 give 1.03. The report adds 1.0 to each axis in the same
            ' way.
            Dim dblScale As Double = SupGenDouble.Add(SupGenDouble.MultiplyBy(SupGenDouble.Add(acTransfrm.ScaleX, _
                                                                                         acTransfrm.ScaleY), 0.5), _
                                                      1.0)
            'Select Objects To Transform
            SupExtEditor.ActEdt.WriteMessage("DS> Select Objects ...")
            Dim acEntSelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection
            If acEntSelRes.Status <> PromptStatus.OK Then Exit Sub
            'Apply Transformation To Points
            Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim acEntity As Entity
                For Each acObj_ID As ObjectId In acEntSelRes.Value.GetObjectIds
                    'Get Entity
                    acEntity = acObj_ID.GetObject(OpenMode.ForWrite)
                    'Get Points
                    Dim pts As List(Of Point3d) = SupExtObjectId.GetPoints(acEntity.ObjectId)
                    'Save Objects Old Points
                    aryOldPnts.AddRange(pts.ToArray)
                    'Transform Points
                    acTransfrm.Transform(pts)
                    aryNewPnts.AddRange(pts.ToArray)
                    'Set New Points
                    SupExtObjectId.SetPoints(acEntity.ObjectId, pts, dblScale)
                Next
                'Commit Transaction
                acTrans.Commit()
            End Using
            'Generate Export Reports
            Using objDataGrid As New System.Windows.Forms.DataGridView
                objDataGrid.AllowUserToAddRows = False
                objDataGrid.RowHeadersVisible = False
                objDataGrid.Columns.Add("COL000", "Field")
                objDataGrid.Columns.Add("COL001", "Value")
                objDataGrid.Tag = "Tranformation Report"
                'Add Tranformation Data
                objDataGrid.Rows.Add("", "")
                objDataGrid.Rows.Add("Point1 Old System", SupExtPoint3d.ToStringXYZ(acTransfrm.FirstPointSystemA, ""))
                objDataGrid.Rows.Add("Point2 Old System", SupExtPoint3d.ToStringXYZ(acTransfrm.SecondPointSystemA, ""))
                objDataGrid.Rows.Add("Point3 Old System", SupExtPoint3d.ToStringXYZ(acTransfrm.ThirdPointSystemA, ""))
                objDataGrid.Rows.Add("Point1 New System", SupExtPoint3d.ToStringXYZ(acTransfrm.FirstPointSystemB, ""))
                objDataGrid.Rows.Add("Point2 New System", SupExtPoint3d.ToStringXYZ(acTransfrm.SecondPointSystemB, ""))
                objDataGrid.Rows.Add("Point3 New System", SupExtPoint3d.ToStringXYZ(acTransfrm.ThirdPointSystemB, ""))
                objDataGrid.Rows.Add("Scale X Axis", SupGenDouble.Add(acTransfrm.ScaleX, 1.0).ToString)
                objDataGrid.Rows.Add("Scale Y Axis", SupGenDouble.Add(acTransfrm.ScaleY, 1.0).ToString)
                objDataGrid.Rows.Add("Scale Z Axis", SupGenDouble.Add(acTransfrm.ScaleZ, 1.0).ToString)
                objDataGrid.Rows.Add("Average XY Scale", dblScale.ToString)
                ' Rotations are converted from radians to degrees for display, while translations
                ' are shown as computed.
                objDataGrid.Rows.Add("Rotate X Axis", SupGenDouble.ToDegrees(acTransfrm.RotationX).ToString)
                objDataGrid.Rows.Add("Rotate Y Axis", SupGenDouble.ToDegrees(acTransfrm.RotationY).ToString)
                objDataGrid.Rows.Add("Rotate Z Axis", SupGenDouble.ToDegrees(acTransfrm.RotationZ).ToString)
                objDataGrid.Rows.Add("Transform X Axis", acTransfrm.TranslationX.ToString)
                objDataGrid.Rows.Add("Transform Y Axis", acTransfrm.TranslationY.ToString)
                objDataGrid.Rows.Add("Transform Z Axis", acTransfrm.TranslationZ.ToString)
                'Create Data Grid
                SupExtDataGrid.PromptOutput(objDataGrid)
            End Using
            'Prompt For Data Grid
            Dim acObjKeyOpt As New PromptKeywordOptions(vbNewLine & "DS> Generate Point Transform Report")
            acObjKeyOpt.Keywords.Add("Yes")
            acObjKeyOpt.Keywords.Add("No")
            acObjKeyOpt.Keywords.Default = "No"
            Dim acObjKeyRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(acObjKeyOpt)
            ' Only an explicit "Yes" produces the point report; pressing Enter takes the "No"
            ' default.
            If acObjKeyRes.Status = PromptStatus.OK AndAlso acObjKeyRes.StringResult = "Yes" Then
                'Generate Point Report
                Using objDataGrid As New System.Windows.Forms.DataGridView
                    objDataGrid.AllowUserToAddRows = False
                    objDataGrid.RowHeadersVisible = False
                    objDataGrid.Columns.Add("COL000", "OldNorth")
                    objDataGrid.Columns.Add("COL001", "OldEast")
                    objDataGrid.Columns.Add("COL002", "NewNorth")
                    objDataGrid.Columns.Add("COL003", "NewEast")
                    objDataGrid.Columns.Add("COL004", "Azimuth")
                    objDataGrid.Columns.Add("COL005", "Distance")
                    objDataGrid.Tag = "Point Transform Report"

                    ' Each transformed point gets one row, with north taken from Y and east from
                    ' X; old (100,200) and new (101,201) give OldNorth 200.000, OldEast 100.000,
                    ' NewNorth 201.000 and NewEast 101.000.
                    For nIndex As Integer = 0 To aryOldPnts.Count - 1
                        Dim ptOld As Point3d = aryOldPnts(nIndex)
                        Dim ptNew As Point3d = aryNewPnts(nIndex)

                        Dim nRowNum As Integer = objDataGrid.Rows.Add()
                        objDataGrid.Item(0, nRowNum).Value = ptOld.Y.ToString("0.000")
                        objDataGrid.Item(1, nRowNum).Value = ptOld.X.ToString("0.000")
                        objDataGrid.Item(2, nRowNum).Value = ptNew.Y.ToString("0.000")
                        objDataGrid.Item(3, nRowNum).Value = ptNew.X.ToString("0.000")
                        ' Azimuth and distance describe the shift from each point's old position
                        ' to its new one, with the azimuth formatted as DMS.
                        objDataGrid.Item(4, nRowNum).Value = SupGenFormat.FmtDmsAng(SupGenMath.Azimuth(ptOld, _
                                                                                            ptNew), 0)
                        objDataGrid.Item(5, nRowNum).Value = SupGenMath.Distance(ptOld, ptNew, False).ToString("0.000")
                    Next
                    SupExtDataGrid.PromptOutput(objDataGrid)
                End Using
            End If

            'Save Values To Registry
            SupExtRegistry.RegPutValue("MapWorks", sFile, "CanRec", True)
            SupExtRegistry.RegPutValue("MapWorks", sFile, "FPSA", SupExtPoint3d.ToStringXYZ(acTransfrm.FirstPointSystemA, ""))
            SupExtRegistry.RegPutValue("MapWorks", sFile, "FPSB", SupExtPoint3d.ToStringXYZ(acTransfrm.FirstPointSystemB, ""))
            SupExtRegistry.RegPutValue("MapWorks", sFile, "SPSA", SupExtPoint3d.ToStringXYZ(acTransfrm.SecondPointSystemA, ""))
            SupExtRegistry.RegPutValue("MapWorks", sFile, "SPSB", SupExtPoint3d.ToStringXYZ(acTransfrm.SecondPointSystemB, ""))
            SupExtRegistry.RegPutValue("MapWorks", sFile, "TPSA", SupExtPoint3d.ToStringXYZ(acTransfrm.ThirdPointSystemA, ""))
            SupExtRegistry.RegPutValue("MapWorks", sFile, "TPSB", SupExtPoint3d.ToStringXYZ(acTransfrm.ThirdPointSystemB, ""))
        End If
        acTransfrm = Nothing

    End Sub

    ''' <summary>
    ''' Imports layer and block definitions from an XML feature definition (.fxl) file. Each
    ''' LayerDefinition becomes a layer with its color and linetype unless that layer already
    ''' exists, and each SymbolDefinition becomes a block built from its Arc and Line components.
    ''' Counts are echoed at the end.
    ''' </summary>
    Public Sub TrimbleFXL()

        'Init Help File
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        Dim sFile As String = "TrmFxlImp"

        'Prompt For XML File
        Using objFileDialog As New System.Windows.Forms.OpenFileDialog
            'Build File Filters
            objFileDialog.Filter = "Trimble Feature Definition File (*.fxl)|*.fxl"
            objFileDialog.Title = "Select Definition File"
            'Load Dialog
            If objFileDialog.ShowDialog <> DialogResult.OK Then Exit Sub

            'Create & Load XML Document
            Dim xDoc As New Xml.XmlDocument
            ' With no resolver, external DTDs and entities that the file references are not
            ' fetched while it loads.
            xDoc.XmlResolver = Nothing
            xDoc.Load(objFileDialog.FileName)
            ' Normalize merges adjacent text nodes, so FirstChild.Value below returns the whole
            ' text of each element.
            xDoc.Normalize()

            'Create Root Node
            Dim xRoot As Xml.XmlElement = xDoc.DocumentElement

            'Initialize Counters
            Dim nBlocks As Integer = 0
            Dim nLayers As Integer = 0
            Dim nFields As Integer = 0

            'Begin Transaction
            Using acTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                'Attach To Layer Table
                Dim acLayId As ObjectId = SupExtDatabase.ActDbs.LayerTableId
                ' The layer table is only queried here with Has; new layers are created through
                ' LayerAdd.
                Dim acLayTbl As LayerTable = acLayId.GetObject(OpenMode.ForWrite)

                'Import Layer Definitions
                Dim xkLyrs As Xml.XmlNodeList = xRoot.GetElementsByTagName("LayerDefinition")
                For Each xkLyr As Xml.XmlNode In xkLyrs
                    Dim sName As String = ""
                    Dim sHexColor As String = ""
                    ' Continuous is the fallback linetype; a "Solid" line style also maps to it,
                    ' and any other style name is used as given.
                    Dim sLntName As String = "Continuous"
                    For Each xLayNode As Xml.XmlNode In xkLyr.ChildNodes
                        If xLayNode.Name = "Name" Then
                            sName = xLayNode.FirstChild.Value
                        ElseIf xLayNode.Name = "Color" Then
                            sHexColor = xLayNode.FirstChild.Value
                        ElseIf xLayNode.Name = "LineStyleName" Then
                            If xLayNode.FirstChild.Value <> "Solid" Then
                                sLntName = xLayNode.FirstChild.Value
                            End If
                        End If
                    Next
                    'Does Layer Exist
                    If Not acLayTbl.Has(sName) Then
                        Dim acLayIdNew As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, sName, -1)
                        Dim acNewLayer As LayerTableRecord = acLayIdNew.GetObject(OpenMode.ForWrite)
                        If SupExtStrings.IsValid(sHexColor) Then
                            ' The file's color is a hex string without "#", so the prefix is added
                            ' for FromHtml; "FF0000" becomes red before System2Color converts it
                            ' to a drawing color.
                            Dim acSysClr As System.Drawing.Color = Drawing.ColorTranslator.FromHtml("#" & sHexColor)
                            acNewLayer.Color = SupExtColorAcd.System2Color(acSysClr)
                        End If
                        Dim acLtTbl As LinetypeTable = SupExtDatabase.ActDbs.LinetypeTableId.GetObject(OpenMode.ForRead)
                        ' A linetype name that is not loaded in the drawing leaves the new layer's
                        ' default linetype in place.
                        If acLtTbl.Has(sLntName) Then
                            acNewLayer.LinetypeObjectId = acLtTbl(sLntName)
                        End If
                    End If
                    nLayers += 1
                Next

                'Loop Thru Symbol Definitions
                Dim xkSyms As Xml.XmlNodeList = xRoot.GetElementsByTagName("SymbolDefinition")
                For Each xkSym As Xml.XmlNode In xkSyms

                    ' Each SymbolDefinition is read for a Name attribute, which names the block
                    ' passed to BlockAdd.
                    Dim sName As String = xkSym.Attributes("Name").Value
                    Dim acBlkId As ObjectId = SupExtDatabase.BlockAdd(SupExtDatabase.ActDbs, sName)

                    'Open Block Table Record For Update
                    Dim acBlkRec As BlockTableRecord = acBlkId.GetObject(OpenMode.ForWrite)

                    'Loop Thru Components
                    For Each xComp As Xml.XmlNode In xkSym.ChildNodes
                        ' Only child nodes named "Component" are read, and within them only Arc
                        ' and Line entities; other entity names are ignored.
                        If xComp.Name = "Component" Then
                            'Loop Thru Entities
                            For Each xEnt As Xml.XmlNode In xComp.ChildNodes

                                Select Case xEnt.Name

                                    Case "Arc"
                                        Dim vxBasePoint As Point3d = Nothing
                                        Dim dblRadius As Double = 0, dblStartAng As Double = 0
                                        Dim dblEndAng As Double = 0, dblDltaAng As Double = 0
                                        For Each xAtr As Xml.XmlNode In xEnt.ChildNodes
                                            If xAtr.Name = "Location" Then
                                                ' Symbol geometry is 2D: Z is fixed at 0 for arc
                                                ' centres and for line ends.
                                                vxBasePoint = New Point3d(SupExtStrings.ToDouble(xAtr.Attributes("X").Value), _
                                                                          SupExtStrings.ToDouble(xAtr.Attributes("Y").Value), _
                                                                          0)
                                            ElseIf xAtr.Name = "Radius" Then
                                                dblRadius = SupExtStrings.ToDouble(xAtr.FirstChild.Value)
                                            ElseIf xAtr.Name = "StartAngle" Then
                                                dblStartAng = SupExtStrings.ToDouble(xAtr.FirstChild.Value)
                                            ElseIf xAtr.Name = "DeltaAngle" Then
                                                dblDltaAng = SupExtStrings.ToDouble(xAtr.FirstChild.Value)
                                            ElseIf xAtr.Name = "EndAngle" Then
                                                dblEndAng = SupExtStrings.ToDouble(xAtr.FirstChild.Value)
                                            End If
                                        Next
                                        ' A delta angle within 0.0001 of 360 degrees draws a full
                                        ' circle instead of an arc.
                                        If SupGenDouble.FuzzEqual(dblDltaAng, 360, 0.0001) Then
                                            Dim acDbCir As Circle = SupExtBlockRec.AddCircle(acBlkRec, vxBasePoint, dblRadius)
                                        Else
                                            ' An end angle of exactly 0 counts as missing. In that
                                            ' case end becomes start plus delta, and the two are
                                            ' swapped only for a negative delta, so start 30 and
                                            ' delta 60 give start 30 and end 90, in degrees until
                                            ' converted below.
                                            If dblEndAng.Equals(0.0) And (Not dblDltaAng.Equals(0.0)) Then
                                                dblEndAng = dblStartAng + dblDltaAng
                                                If dblDltaAng < 0 Then SupGenShared.SwapWith(Of Double)(dblEndAng, dblStartAng)
                                            End If
                                            ' The file gives angles in degrees, and they are
                                            ' converted to radians for the arc.
                                            Dim acDbArc As Arc = SupExtBlockRec.AddArc(acBlkRec, vxBasePoint, dblRadius, _
                                                                                       SupGenDouble.ToRadians(dblStartAng), _
                                                                                       SupGenDouble.ToRadians(dblEndAng))
                                        End If

                                    Case "Line"
                                        ' A Line takes its start from its first child and its end
                                        ' from its last, each read from X and Y attributes.
                                        Dim xNode1 As Xml.XmlNode = xEnt.FirstChild
                                        Dim xNode2 As Xml.XmlNode = xEnt.LastChild
                                        Dim vxBeg3d As New Point3d(SupExtStrings.ToDouble(xNode1.Attributes("X").Value), _
                                                                   SupExtStrings.ToDouble(xNode1.Attributes("Y").Value), _
                                                                   0)
                                        Dim vxEnd3d As New Point3d(SupExtStrings.ToDouble(xNode2.Attributes("X").Value), _
                                                                   SupExtStrings.ToDouble(xNode2.Attributes("Y").Value), _
                                                                   0)
                                        Dim acObjId As ObjectId = _
                                            SupExtBlockRec.AddLine(acBlkRec, vxBeg3d, vxEnd3d)
                                        Dim acDBLine As Line = acObjId.GetObject(OpenMode.ForWrite)

                                End Select
                            Next
                        End If
                    Next
                    ' nBlocks counts every SymbolDefinition processed, whether or not BlockAdd
                    ' found an existing block.
                    nBlocks += 1
                Next
                'Commit Transaction
                acTrans.Commit()
            End Using
            'Print Import Report
            SupExtEditor.EchoString(SupExtEditor.ActEdt, _
                                    String.Format("DS> Imported {0} Layers, {1} Blocks, {2} Keys", _
                                              nLayers, nBlocks, nFields), _
                                    True)
        End Using

    End Sub

    ''' <summary>
    ''' Converts a typed value from a remembered alternate unit to the drawing's units and sends the
    ''' result to the command line as typed input, so it can answer a prompt of a command in
    ''' progress. The alternate unit code is stored as the next default.
    ''' </summary>
    Public Sub UnitConvert()

        Dim acKeyRes As PromptIntegerResult
        Dim accurPrmtIntgr As New PromptIntegerOptions("DS> Alternate Units:")
        ' The first-run default is the drawing's own units, which gives a factor of 1 until
        ' another code is chosen.
        accurPrmtIntgr.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "AltUni", _
                                                                 SupExtEditor.Units(SupExtEditor.ActEdt))
        acKeyRes = SupExtEditor.ActEdt.GetInteger(accurPrmtIntgr)
        If acKeyRes.Status <> PromptStatus.OK Then Exit Sub
        Dim nAltUnits As Integer = acKeyRes.Value
        ' The code is stored right after the prompt, so it persists even if the value prompt is
        ' then cancelled.
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "AltUni", nAltUnits)

        'Get Scale Factor
        Dim dblScale As Double = SupGenUnits.UnitScale(nAltUnits, SupExtEditor.Units(SupExtEditor.ActEdt))
        SupExtEditor.EchoString(SupExtEditor.ActEdt, _
                                ">>DS> Resulting Scale Factor: " & dblScale.ToString, _
                                True)

        Dim acDblOpt As New PromptDoubleOptions(vbNewLine & "DS> Convert Value:")
        Dim acDblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(acDblOpt)
        If acDblRes.Status = PromptStatus.OK Then
            Dim dblConvert As Double = acDblRes.Value * dblScale
            ' The invariant culture keeps a period as the decimal separator whatever the system
            ' locale, and the trailing carriage return submits the value as Enter would.
            Dim sKeyboard As String = dblConvert.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCr
            'SubClass To Swallow Next Command String
            SupExtEditor.SendCommand(SupExtEditor.ActEdt, sKeyboard, False, True, True)
        End If

    End Sub

End Module

#End Region
