' Gives a CAD host a set of drawing commands through the Teigha and Bricscad APIs: labelling
' shapefile extents, exporting and importing XYZ point text, rotating, unit-scaling, axis-scaling
' and three-point transforming entities, building layers and blocks from an XML feature definition
' file, and converting a typed value between units. Most commands follow the same path. Prompts or
' file dialogs gather input and return early when cancelled, then one transaction on the active
' database opens or creates the entities and is committed at the end. Earlier answers are kept
' between runs as registry values under one application key, for example the transform's control
' points and the XYZ scale factors. Vertex-level edits go through the GetPoints and SetPoints
' helpers rather than entity-specific code.
Imports System.Text
Imports System.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml

Imports Teigha
Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.EditorInput

Imports Bricscad
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Bricscad.ApplicationServices


''' <summary>
''' Each public Sub is a command method in group "GsDs" with UsePickSet, so objects already picked
''' before the command starts are used by its GetSelection call.
''' </summary>
Public Module GenCmdUtils

#Region "File Utilities ..."

  '==============================================================================
  ''' <summary> Label Files By Extents </summary>
  <CommandMethod("GsDs", "DS_FileExtents", CommandFlags.UsePickSet)> _
  Public Sub FileExtents()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'file dialog
    Dim fd As New OpenFileDialog
    ' Builds one dialog filter from the import extensions that CloudSupport, GridSupport,
    ' MapSupport and TinSupport list, sorted together; only .SHP is read below, so any other
    ' chosen file ends as invalid.
    Dim fmt As New List(Of String)
    'get extension list
    fmt.AddRange(CloudSupport.CldImportHeaders.ToArray)
    fmt.AddRange(GridSupport.GrdImportHeaders.ToArray)
    fmt.AddRange(MapSupport.MapImportHeaders.ToArray)
    fmt.AddRange(TinSupport.TinImportHeaders.ToArray)
    fmt.Sort()
    [fd].Filter = SupExtStrings.ExtFilters(fmt)
    [fd].Title = "Select Files"
    [fd].Multiselect = True
    If [fd].ShowDialog() = DialogResult.OK Then
      ' The progress limit is the FileNames upper bound (count minus one), and ProgressBump runs
      ' once per file after that file is handled.
      SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Processing:", [fd].FileNames.GetUpperBound(0))
      ' Try/Finally stops the progress display even if a file read throws; in that case the Using
      ' block disposes the transaction without Commit, so nothing from this run is kept.
      Try
      Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        ' Model space is opened for write once, outside the file loop, and every rectangle and
        ' label from every file is appended to it.
        Dim bt As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
        '----------------------------------------------------------------------
        For Each filePath As String In [fd].FileNames
          'zeros
          Dim boundsValid As Boolean = False
          ' Bounds are reset per file; boundsValid stays False unless a whole header is read,
          ' which sends the file to the invalid message below.
          Dim boundsMinX As Double = 0, boundsMinY As Double = 0, boundsMinZ As Double = 0
          Dim boundsMaxX As Double = 0, boundsMaxY As Double = 0, boundsMaxZ As Double = 0
          '--------------------------------------------------------------------
          'product descriptor
          Dim strLabel As String = System.IO.Path.GetFileNameWithoutExtension(filePath)
          '-------------------------------------------------------------------
          Dim strExtension As String = System.IO.Path.GetExtension(filePath).ToUpper
          ' The upper-cased extension alone picks the reader, so ".shp" and ".SHP" are treated
          ' alike.
          Select Case strExtension
            ' The first header integer goes through EndianInteger because the shapefile header
            ' stores its file code big-endian while later fields are little-endian; files of 100
            ' bytes or less, no more than the header, are rejected. The shape type is then read at
            ' byte 32.
            Case ".SHP"
              'open for read
              Using binRead As BinaryReader = New BinaryReader(File.Open(filePath, FileMode.Open, FileAccess.Read))
              'check head size to be sure we have something to read
              If SupGenConvert.EndianInteger(binRead.ReadInt32) = 9994 AndAlso binRead.BaseStream.Length > 100 Then
                'goto shape type
                binRead.BaseStream.Seek(32, SeekOrigin.Begin)
                'get shp type
                Dim shpType As Integer = binRead.ReadInt32
                'shape name
                Dim shpName As String = ""
                ' Unlisted type codes leave shpName empty, so the label shows only the number,
                ' e.g. "(99)". For "roads.shp" of type 3 the label becomes "roads" and
                ' "PolyLine(3)" on two lines.
                Select Case shpType
                  Case 0 : shpName = "Null"
                  Case 1 : shpName = "Point"
                  Case 3 : shpName = "PolyLine"
                  Case 5 : shpName = "Polygon"
                  Case 8 : shpName = "MultiPoint"
                  Case 11 : shpName = "PointZ"
                  Case 13 : shpName = "PolyLineZ"
                  Case 15 : shpName = "PolygonZ"
                  Case 18 : shpName = "MultiPointZ"
                  Case 21 : shpName = "PointM"
                  Case 23 : shpName = "PolyLineM"
                  Case 25 : shpName = "PolygonM"
                  Case 28 : shpName = "MultiPointM"
                  Case 31 : shpName = "MultiPatch"
                End Select
                'add
                strLabel &= ControlChars.CrLf & shpName & "(" & shpType & ")"
                '-------------------------------------------------------------
                'xmin
                boundsMinX = binRead.ReadDouble
                'ymin
                boundsMinY = binRead.ReadDouble
                'xmax
                boundsMaxX = binRead.ReadDouble
                'ymax
                boundsMaxY = binRead.ReadDouble
                'zmin, zmax these values are zero for non Z variants
                boundsMinZ = binRead.ReadDouble
                ' The six bounds are read back to back because the box starts right after the
                ' 4-byte shape type, at byte 36, in Xmin, Ymin, Xmax, Ymax, Zmin, Zmax order.
                boundsMaxZ = binRead.ReadDouble
                'set valid
                boundsValid = True
              End If
              'close reader
              binRead.Close()
              End Using
            ' Any other extension reads nothing, so boundsValid stays False and the file is echoed
            ' as invalid.
            Case Else
          End Select
          '----------------------------------------------------------------------
          If boundsValid Then
            '----------------------------------------------------------------------
            Dim plObj As Polyline = New Polyline(4)
            plObj.SetDatabaseDefaults()
            ' The four vertices run min/min, min/max, max/max, max/min and the outline is closed,
            ' tracing the XY bounding box.
            plObj.AddVertexAt(0, New Point2d(boundsMinX, boundsMinY), 0.0, 0, 0)
            plObj.AddVertexAt(1, New Point2d(boundsMinX, boundsMaxY), 0.0, 0, 0)
            plObj.AddVertexAt(2, New Point2d(boundsMaxX, boundsMaxY), 0.0, 0, 0)
            plObj.AddVertexAt(3, New Point2d(boundsMaxX, boundsMinY), 0.0, 0, 0)
            ' Elevation at the top of the Z range with a negative thickness extrudes the outline
            ' down to the bottom: Zmin 10 and Zmax 25 give elevation 25 and thickness -15, so the
            ' prism spans 25 down to 10. For 2D shapes both are zero and the outline lies flat at
            ' 0.
            plObj.Elevation = boundsMaxZ
            plObj.Thickness = -(boundsMaxZ - boundsMinZ)
            plObj.Closed = True
            '----------------------------------------------------------------------
            bt.AppendEntity(plObj)
            ' Appending and then registering with the transaction makes the entity
            ' database-resident and ties it to the commit below.
            trx.AddNewlyCreatedDBObject(plObj, True)
            '----------------------------------------------------------------------
            Dim txObj As MText = New MText()
            txObj.SetDatabaseDefaults()
            ' Middle-centre attachment at the point halfway between the box corners puts the
            ' label's centre over the rectangle, at the top elevation.
            txObj.Attachment = AttachmentPoint.MiddleCenter
            txObj.Location = SupExtPoint3d.HalfWayTo(New Point3d(boundsMinX, boundsMinY, boundsMaxZ), New Point3d(boundsMaxX, boundsMaxY, boundsMaxZ))
            ' CrLf in the label becomes \P, the MText paragraph break, so the file name and shape
            ' type sit on separate lines.
            txObj.Contents = strLabel.Replace(ControlChars.CrLf, "\P")
            '----------------------------------------------------------------------
            bt.AppendEntity(txObj)
            trx.AddNewlyCreatedDBObject(txObj, True)
          Else
            ' Unreadable or unsupported files are only reported; the loop carries on with the next
            ' file.
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Invalid File [" & filePath & "]", True)
          End If
          SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
        Next
        ' One commit covers all files, so entities from every valid file are added together.
        trx.Commit()
      End Using
      Finally
      SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
      End Try
    End If
  End Sub
  '==============================================================================
#End Region

#Region "Point Utilties ..."
  '==============================================================================
  ''' <summary> Export Points</summary>
  <CommandMethod("GsDs", "DS_PointExport", CommandFlags.UsePickSet)> _
  Public Sub PointExport()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'selection set
    Dim ss As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection()
    'check
    If ss.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
    'generate file dialog
    Dim fd As SaveFileDialog = New SaveFileDialog
    ' FilterIndex (1-based) sets both axis order and separator: 1 is X,Y,Z with commas, 2 is X Y Z
    ' with spaces, and 3 and 4 are the same with X and Y swapped. PointImport uses the same four
    ' entries, so a file written with one index reads back with that index.
    [fd].Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt|Ascii X Y Z File|*.asc;*.csv;*.txt|Ascii Y,X,Z File|*.asc;*.csv;*.txt|Ascii Y X Z File|*.asc;*.csv;*.txt"
    ' The selection is taken before the dialog, and cancelling either one returns before a file
    ' exists; the writer opens without append, so an existing file is overwritten.
    [fd].Title = "Select Data File"
    'path return
    If [fd].ShowDialog() <> DialogResult.OK Then Return
    'database transation
    Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'write file
      Using sw As StreamWriter = New StreamWriter([fd].FileName, False, System.Text.Encoding.Default)
        '----------------------------------------------------------------
        For Each idEnt As ObjectId In ss.Value.GetObjectIds
          'get vertices
          Dim arVrt As List(Of Point3d) = SupExtObjectId.GetPoints(CType(idEnt.GetObject(OpenMode.ForRead), Entity).ObjectId)
          '--------------------------------------------------------------
          For Each ptCrd As Point3d In arVrt
            '------------------------------------------------------------
            Select Case [fd].FilterIndex
              ' InvariantCulture keeps the decimal point a period, so comma separators never clash
              ' with a locale decimal comma. Every vertex GetPoints returns for each selected
              ' entity becomes one line; e.g. (12.5,7,0) writes "12.5 7 0" with index 2 and "7
              ' 12.5 0" with index 4.
              Case Is = 1
                sw.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", ptCrd.X, ptCrd.Y, ptCrd.Z))
              Case Is = 2
                sw.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", ptCrd.X, ptCrd.Y, ptCrd.Z))
              Case Is = 3
                sw.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", ptCrd.Y, ptCrd.X, ptCrd.Z))
              Case Is = 4
                sw.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", ptCrd.Y, ptCrd.X, ptCrd.Z))
            End Select
          Next
        Next
        'close
        sw.Close()
      End Using
      'commit
      trx.Commit()
    End Using
  End Sub
  '==============================================================================
  ''' <summary> Import Points</summary>
  <CommandMethod("GsDs", "DS_PointImport", CommandFlags.UsePickSet)> _
  Public Sub PointImport()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'generate file dialog
    Dim fd As OpenFileDialog = New OpenFileDialog
    ' The filter entries mirror PointExport; FilterIndex decides the splitting and axis order
    ' below.
    [fd].Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt|Ascii X Y Z File|*.asc;*.csv;*.txt|Ascii Y,X,Z File|*.asc;*.csv;*.txt|Ascii Y X Z File|*.asc;*.csv;*.txt"
    [fd].Title = "Select Data File"
    'path return
    If [fd].ShowDialog <> DialogResult.OK Then Return
    'progress start
    SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Reading: ", 100)
    'database transation
    Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'create
      Dim btRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
      'create reader
      Using sr As StreamReader = New StreamReader([fd].FileName, System.Text.Encoding.Default)
        '-------------------------------------------------------------
        Dim intPercent, intCurrent As Integer
        ' The coordinates are declared outside the loop, but every accepted line sets all three
        ' before its point is built.
        Dim dblX, dblY, dblZ As Double
        '-------------------------------------------------------------
        While sr.Peek >= 0
          'read line
          Dim strLine As String = sr.ReadLine
          '--------------------------------------------------------------
          Dim arVrt As New List(Of String)
          '--------------------------------------------------------------
          Select Case [fd].FilterIndex
            Case Is = 1, 3
              arVrt.AddRange(strLine.Split(New Char() {","c}))
            Case Is = 2, 4
              ' Tabs become spaces so tab-separated files also load under the space formats.
              strLine = strLine.Replace(ControlChars.Tab, " ")
              ' After StripDouble the line is split on single spaces; any result other than
              ' exactly three fields, empty fields included, adds no point.
              strLine = SupExtStrings.StripDouble(strLine)
              arVrt.AddRange(strLine.Split(New Char() {" "c}))
          End Select
          '--------------------------------------------------------------
          If arVrt.Count = 3 Then
            ' Formats 1 and 2 take the first field as drawing X, and formats 3 and 4 take the
            ' second. The line "100,200,5" gives
            ' (100,200,5) with index 1 and (200,100,5) with index 3, which matches what the export
            ' writes for the same index. A line that does not split into exactly three fields adds
            ' no point.
            Select Case [fd].FilterIndex
              Case Is = 1, 2
                dblY = SupExtStrings.ToDouble(arVrt(1))
                dblX = SupExtStrings.ToDouble(arVrt(0))
              Case 3, 4
                dblY = SupExtStrings.ToDouble(arVrt(0))
                dblX = SupExtStrings.ToDouble(arVrt(1))
            End Select
            ' Z is always the third field, whatever the index.
            dblZ = SupExtStrings.ToDouble(arVrt(2))
            'database point
            Using dbPoint As DBPoint = New DBPoint(New Point3d(dblX, dblY, dblZ))
              'set defaults
              dbPoint.SetDatabaseDefaults()
              'append entity
              btRec.AppendEntity(dbPoint)
              ' Each point takes the database defaults and is registered with the transaction, so
              ' the single commit below keeps every imported point.
              trx.AddNewlyCreatedDBObject(dbPoint, True)
            End Using
          End If
          'get current
          intCurrent = SupExtStream.Percentage(sr)
          '-----------------------------------------------------------
          If intCurrent > intPercent Then
            ' Progress is bumped only when the value from Percentage rises above the last one
            ' seen, so bumps stay tied to the limit of 100 set at the start however many lines the
            ' file has.
            SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
            intPercent = intCurrent
          End If
        End While
        'close
        sr.Close()
      End Using
      ' All points are committed together; an exception while reading leaves the Using block to
      ' dispose the transaction uncommitted.
      trx.Commit()
    End Using
    SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
  End Sub
  '==============================================================================
#End Region

#Region "Transformation and Scaling ..."

  '=============================================================================
  ''' <summary> Rotate Drawing </summary>
  <CommandMethod("GsDs", "DS_RotateDwg", CommandFlags.UsePickSet)> _
  Public Sub RotateDwg()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'get source value
    Dim dblSrcDir As Double = ComSupport.GetDirection(SupExtEditor.ActEdt(), "Source Direction", "SrcDir")
    ' GetDirection yields NaN when its prompt is not completed, which ends the command before
    ' anything changes.
    If Double.IsNaN(dblSrcDir) Then Return
    'get source value
    Dim dblTarDir As Double = ComSupport.GetDirection(SupExtEditor.ActEdt(), "Target Direction", "TarDir")
    If Double.IsNaN(dblTarDir) Then Return
    'base point
    Dim ptBase As Point3d = Point3d.Origin
    'create point prompt
    Dim opPtDist As PromptPointOptions = New PromptPointOptions("" & ControlChars.CrLf & "DS> Base Point [0,0]:")
    ' AllowNone lets Enter keep the origin as base point; Cancel ends the command, and only OK
    ' replaces the origin.
    opPtDist.AllowNone = True
    'prompt for length
    Dim prDist As PromptPointResult = SupExtEditor.ActEdt().GetPoint(opPtDist)
    If prDist.Status = PromptStatus.Cancel Then Return
    If prDist.Status = PromptStatus.OK Then ptBase = prDist.Value
    'lock flag
    Dim blLock As Boolean = False
    'get radians
    Dim dblRotRad As Double = SupGenDouble.Subtract(dblTarDir, dblSrcDir)
    ' The rotation is target minus source in radians, echoed in radians, decimal degrees and DMS.
    ' Example: source 0.5236 (30°) and target 1.5708 (90°) give 1.0472 rad, 60°.
    Dim strRad As String = String.Format("DS> Rotating RAD:[{0}],  DD:[{1}],  DMS:[{2}]", dblRotRad.ToString("N6"), SupGenDouble.ToDegrees(dblRotRad).ToString("N6"), SupGenFormat.FmtDmsAng(SupGenDouble.ToDegrees(dblRotRad), 2).ToString)
    ' The matrix turns about the Z axis through the base point, so XY positions rotate and Z
    ' values are kept.
    SupExtEditor.EchoString(SupExtEditor.ActEdt(), strRad, True)
    'transaction
    Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'create
      Dim btRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)
      '---------------------------------------------------------------------------
      For Each idEnt As ObjectId In btRec
        'get entity
        Dim objEnt As Entity = idEnt.GetObject(OpenMode.ForRead)
        'valid entity
        If idEnt.IsValid Then
          ' Every model-space entity is processed, not a selection. Entities on locked layers stay
          ' put and set blLock for the message after the commit. UpgradeOpen switches to write
          ' only for entities that will move. An exception from one entity is caught, so the loop
          ' moves on and the commit still applies to the rest.
          Try
            'test if layer is locked
            If Not CType(objEnt.LayerId.GetObject(OpenMode.ForRead), LayerTableRecord).IsLocked Then
              'upgrade
              objEnt.UpgradeOpen()
              'rotate
              objEnt.TransformBy(Matrix3d.Rotation(dblRotRad, New Vector3d(0, 0, 1), ptBase))
            Else
              'set flag
              blLock = True
            End If
          Catch ex As System.Exception

          End Try
        End If
      Next
      'commit
      trx.Commit()
    End Using
    'locked layers skipped
    If blLock Then MsgBox("One or More Layers Locked ... Objects Skipped !!!", MsgBoxStyle.Exclamation, "MapWorks")
  End Sub
  '=============================================================================
  ''' <summary>Scale Drawing Unit </summary>
  <CommandMethod("GsDs", "DS_ScaleUnits", CommandFlags.UsePickSet)> _
  Public Sub ScaleUnits()
    'set show text window
    SupExtEditor.ShowTextScreen(SupExtEditor.ActEdt())
    'unit index
    For Each intIndex As Integer In SupGenUnits.UnitList
      'show
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), SupExtStrings.Right(intIndex.ToString(), 3, " ") & ". " & SupGenUnits.UnitName(CType(intIndex, SupGenUnits.UnitEnum)), True)
    Next
    'create options
    Dim piOptDst As PromptIntegerOptions = New PromptIntegerOptions("DS> Current Units:")
    ' Both unit prompts default to the drawing's unit code from SupExtEditor.Units; the list
    ' echoed above pairs each code with its unit name.
    piOptDst.DefaultValue = SupExtEditor.Units(SupExtEditor.ActEdt())
    'get integer
    Dim piDstUni As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(piOptDst)
    If piDstUni.Status <> PromptStatus.OK Then Return
    '--------------------------------------------------------------------------
    'create options
    Dim piOptTar As PromptIntegerOptions = New PromptIntegerOptions("DS> Target Units:")
    piOptTar.DefaultValue = SupExtEditor.Units(SupExtEditor.ActEdt())
    'get integer
    Dim piTarUni As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(piOptTar)
    If piTarUni.Status <> PromptStatus.OK Then Return
    ' get scale factor
    Dim dblSclFac As Double = SupGenUnits.UnitScale(piDstUni.Value, piTarUni.Value)
    'check for usable values
    If dblSclFac.Equals(1.0) Then
      ' A factor of exactly 1.0, for example the same unit chosen twice, would change nothing, so
      ' the command stops before asking for objects.
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Resulting Scale Factor is 1.0, Aborting", True)
      Return
    End If
    'show
    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Resulting Scale Factor: " & dblSclFac.ToString, True)
    'get entities
    Dim ssResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection()
    ' Selected entities are opened below with forceOpenOnLockedLayer True, so unlike DS_RotateDwg,
    ' objects on locked layers are scaled too; erased objects are not opened.
    If ssResult.Status <> PromptStatus.OK Then Return
    'create point prompt
    Dim opPtDist As PromptPointOptions = New PromptPointOptions("" & ControlChars.CrLf & "DS> Base Point <0.0,0.0,0.0>:")
    ' Enter gives status None and is accepted along with OK, and the prompt text names the origin
    ' as the default; any other status, such as Cancel, ends the command.
    opPtDist.AllowNone = True
    'prompt for length
    Dim prDist As PromptPointResult = SupExtEditor.ActEdt().GetPoint(opPtDist)
    're-port
    If prDist.Status <> PromptStatus.OK And prDist.Status <> PromptStatus.None Then Return
    'transaction
    Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'scale objects
      For Each id As ObjectId In ssResult.Value.GetObjectIds
        'open curve and set transform
        Dim objCrv As Entity = trx.GetObject(id, OpenMode.ForWrite, False, True)
        'tranform curve by filter
        objCrv.TransformBy(Matrix3d.Scaling(dblSclFac, prDist.Value))
      Next
      'commit
      trx.Commit()
    End Using
  End Sub
  '=============================================================================
  ''' <summary> Scale XYZ </summary>
  <CommandMethod("GsDs", "DS_ScaleXYZ", CommandFlags.UsePickSet)> _
  Public Sub ScaleXYZ()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'registry cache
    Dim strCache As String = "GenSclXyz"
    'get entities
    Dim ssResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection()
    ' Selection and base point come first, then the three factors, each defaulting to the value
    ' saved by the last completed run. The saves below spell out "GenSclXyz", which must stay
    ' equal to strCache for those defaults to read back.
    If ssResult.Status <> PromptStatus.OK Then Return
    'create point prompt
    Dim opPtDist As PromptPointOptions = New PromptPointOptions("" & ControlChars.CrLf & "DS> Base Point <0.0,0.0,0.0>:")
    opPtDist.AllowNone = True
    'prompt for length
    Dim prDist As PromptPointResult = SupExtEditor.ActEdt().GetPoint(opPtDist)
    're-port
    If prDist.Status <> PromptStatus.OK And prDist.Status <> PromptStatus.None Then Return
    'hor prompt
    Dim prHor As PromptDoubleOptions = New PromptDoubleOptions("" & ControlChars.CrLf & "DS> X-Scale Factor:")
    prHor.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", strCache, "HorDef", 1.0)
    'get hor
    Dim prHorRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(prHor)
    If prHorRes.Status <> PromptStatus.OK Then Return
    'hor prompt
    Dim pvPtVer As PromptDoubleOptions = New PromptDoubleOptions("" & ControlChars.CrLf & "DS> Y-Scale Factor:")
    pvPtVer.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", strCache, "VerDef", 1.0)
    'get hor
    Dim prVerRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(pvPtVer)
    If prVerRes.Status <> PromptStatus.OK Then Return
    'hor prompt
    Dim prPtElv As PromptDoubleOptions = New PromptDoubleOptions("" & ControlChars.CrLf & "DS> Z-Scale Factor:")
    prPtElv.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", strCache, "ElvDef", 1.0)
    'get hor
    Dim prElvRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(prPtElv)
    If prElvRes.Status <> PromptStatus.OK Then Return
    'check values are different
    If prHorRes.Value = 1 And prVerRes.Value = 1 And prElvRes.Value = 1 Then
      ' Both this check and the equal-factor check return before the registry is written, so
      ' rejected inputs are never remembered as defaults.
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> All scale factors at 1.0, nothing to do!", True)
      Return
    End If
    'check all values are equal
    If prHorRes.Value = prVerRes.Value And prVerRes.Value = prElvRes.Value Then
      ' Equal factors make a uniform scale, so the user is pointed to the SCALE command instead;
      ' 2,2,2 stops here while 2,2,1 goes on.
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> All scale factors are equal, use SCALE command!", True)
      Return
    End If
    '---------------------------------------------------------------------------
    'put reg input value
    SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "HorDef", prHorRes.Value)
    'put reg input value
    SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "VerDef", prVerRes.Value)
    'put reg input value
    SupExtRegistry.RegPutValue("MapWorks", "GenSclXyz", "ElvDef", prElvRes.Value)
    'average scale factor
    Dim dblElvSca As Double = SupGenDouble.DivideBy(SupGenDouble.Add(prHorRes.Value, prVerRes.Value), 2)
    '----------------------------------------------------------------------------
    'get scaling vector
    Dim dbScale As Scale3d = New Scale3d(prHorRes.Value, prVerRes.Value, prElvRes.Value)
    'transaction
    Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'transform entities
      For Each idNext As ObjectId In ssResult.Value.GetObjectIds
        'open entity and get points
        Dim objEnt As Entity = trx.GetObject(idNext, OpenMode.ForWrite, False, True)
        'get entity vertices
        Dim arVrtList As List(Of Point3d) = SupExtObjectId.GetPoints(objEnt.ObjectId)
        ' Each vertex is scaled about the base point by the per-axis Scale3d through ScaleBy and
        ' written back with SetPoints. Its third argument is the mean of the X and Y factors: X 2
        ' and Y 4 pass 3.
        If arVrtList.Count > 0 Then
          'new lsit
          Dim arVrtNew As New List(Of Point3d)
          'loop and transform
          For Each ptCrd As Point3d In arVrtList
            'transform and add
            arVrtNew.Add(SupExtPoint3d.ScaleBy(ptCrd, prDist.Value, dbScale))
          Next
          'set
          SupExtObjectId.SetPoints(objEnt.ObjectId, arVrtNew, dblElvSca)
        Else
          ' Entities for which GetPoints returns no vertices are left unchanged and named by type
          ' on the command line.
          SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Request Support for (" & objEnt.GetType.Name & ")", True)
        End If
      Next
      'commit
      trx.Commit()
    End Using
  End Sub
  '=============================================================================
  ''' <summary> Coordinate Transform </summary>
  <CommandMethod("GsDs", "DS_Transform", CommandFlags.UsePickSet)> _
  Public Sub Transform()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    'new instance
    Dim oCT As CoordTransform = New CoordTransform
    'registry cache
    Dim strCache As String = "ObjCrdTrn"
    '----------------------------------------------------------------------------
    'vertices
    Dim arVrtOld As New List(Of Point3d)
    ' arVrtOld and arVrtNew collect every vertex of every selected entity before and after the
    ' transform, in the same order, for the point report.
    Dim arVrtNew As New List(Of Point3d)
    'get flags and options
    Dim blCanRec As Boolean = SupExtRegistry.RegGetValue("MapWorks", strCache, "CanRec", False)
    ' CalOpt stores 1 for Affine, 2 for Helmert and 3 for Sixparm, with 2 on the first run. CanRec
    ' stays False until a transform completes, which keeps Recall hidden.
    Dim intCalOpt As Integer = SupExtRegistry.RegGetValue("MapWorks", strCache, "CalOpt", 2)
    'get transform method
    Dim op1 As PromptKeywordOptions = New PromptKeywordOptions("" & ControlChars.CrLf & "DS> Transform Method")
    op1.Keywords.Add("Affine")
    op1.Keywords.Add("Helmert")
    op1.Keywords.Add("Sixparm")
    ' Choose is 1-based, so a stored 2 makes Helmert the default keyword.
    op1.Keywords.Default = CType(Choose(intCalOpt, "Affine", "Helmert", "Sixparm"), String)
    'get option selected
    Dim resDef As PromptResult = SupExtEditor.ActEdt.GetKeywords(op1)
    If resDef.Status <> PromptStatus.OK Then Return
    'get option
    Select Case resDef.StringResult
      ' The chosen keyword is mapped back to its number and saved, so the next run defaults to it.
      Case Is = "Affine"
        intCalOpt = 1
      Case Is = "Helmert"
        intCalOpt = 2
      Case Is = "Sixparm"
        intCalOpt = 3
    End Select
    'put method
    SupExtRegistry.RegPutValue("MapWorks", strCache, "CalOpt", intCalOpt)
    'get defintion option
    Dim op2 As PromptKeywordOptions = New PromptKeywordOptions("" & ControlChars.CrLf & "DS> Definition Option")
    op2.Keywords.Add("Lines")
    op2.Keywords.Add("Points")
    ' Recall is offered only once CanRec has been written True at the end of a finished transform.
    If blCanRec Then op2.Keywords.Add("Recall")
    op2.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", strCache, "DefOpt", "Lines")
    'get option selected
    Dim resOpt As PromptResult = SupExtEditor.ActEdt.GetKeywords(op2)
    If resOpt.Status <> PromptStatus.OK Then Return
    'put def
    SupExtRegistry.RegPutValue("MapWorks", strCache, "DefOpt", resOpt.StringResult)
    'set check
    Dim blReady As Boolean = False
    ' Each branch fills the three point pairs of the CoordTransform and sets blReady; a branch
    ' that gives up leaves blReady False, and the command ends with the "Points Not Set" message.
    Select Case resOpt.StringResult
      Case Is = "Lines"
        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select (3) Lines in Desired Order ...")
        Dim arFilter As List(Of TypedValue) = New List(Of TypedValue)
        ' Filtering on the DXF start code "LINE" limits the pick to lines; any count other than
        ' exactly three rejects the set.
        arFilter.Add(New TypedValue(CType(DxfCode.Start, Integer), "LINE"))
        '----------------------------------------------------------------------------
        Dim ssFilter As SelectionFilter = New SelectionFilter(arFilter.ToArray)
        '----------------------------------------------------------------------------
        Dim ssResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(ssFilter)
        '-------------------------------------------------------------------------
        If ssResult.Status = PromptStatus.OK AndAlso ssResult.Value.GetObjectIds.Length = 3 Then
          'transaction
          Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' intPnt counts lines in the order GetObjectIds returns them, and that order decides
            ' which pair each line fills.
            Dim intPnt As Integer = 1
            'get column information
            For Each idEnt As ObjectId In ssResult.Value.GetObjectIds
              'open line
              Dim lnObj As Line = idEnt.GetObject(OpenMode.ForWrite)
              '--------------------------------------------------------
              Select Case intPnt
                ' A line's start point is the old-system point and its end point the new-system
                ' point, so a line drawn from old to new position defines one pair; a line from
                ' (0,0) to (10,5) maps old (0,0) to new (10,5).
                Case Is = 1
                  oCT.FirstPointSystemA = lnObj.StartPoint
                  oCT.FirstPointSystemB = lnObj.EndPoint
                Case Is = 2
                  oCT.SecondPointSystemA = lnObj.StartPoint
                  oCT.SecondPointSystemB = lnObj.EndPoint
                Case Is = 3
                  oCT.ThirdPointSystemA = lnObj.StartPoint
                  oCT.ThirdPointSystemB = lnObj.EndPoint
              End Select
              '--------------------------------------------------------
              intPnt += 1
            Next
            'commit
            trx.Commit()
            'ready
            blReady = True
          End Using
        End If
      ' Points mode asks for all three old points, then all three new ones; cancelling any prompt
      ' exits the Select with blReady still False.
      Case Is = "Points"
        Dim prOldPnt1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> First Point Old System:")
        If prOldPnt1.Status <> PromptStatus.OK Then Exit Select
        Dim prOldPnt2 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> Second Point Old System:")
        If prOldPnt2.Status <> PromptStatus.OK Then Exit Select
        Dim prOldPnt3 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> Third Point Old System:")
        If prOldPnt3.Status <> PromptStatus.OK Then Exit Select

        Dim prNewPnt1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> First Point New System:")
        If prNewPnt1.Status <> PromptStatus.OK Then Exit Select
        Dim prNewPnt2 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> Second Point New System:")
        If prNewPnt2.Status <> PromptStatus.OK Then Exit Select
        Dim prNewPnt3 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(vbCrLf & "DS> Third Point New System:")
        If prNewPnt3.Status <> PromptStatus.OK Then Exit Select
        'set points
        oCT.FirstPointSystemA = prOldPnt1.Value
        oCT.FirstPointSystemB = prNewPnt1.Value
        oCT.SecondPointSystemA = prOldPnt2.Value
        oCT.SecondPointSystemB = prNewPnt2.Value
        oCT.ThirdPointSystemA = prOldPnt3.Value
        oCT.ThirdPointSystemB = prNewPnt3.Value
        '-------------------------------------------------------------------------
        blReady = True
      Case Is = "Recall"
        ' Recall reads the pairs saved by the previous run; the fallback strings apply only to
        ' keys never written, and they give matching A and B points.
        SupExtPoint3d.SetByString(oCT.FirstPointSystemA, SupExtRegistry.RegGetValue("MapWorks", strCache, "FPSA", "0,0,0"))
        SupExtPoint3d.SetByString(oCT.FirstPointSystemB, SupExtRegistry.RegGetValue("MapWorks", strCache, "FPSB", "0,0,0"))
        SupExtPoint3d.SetByString(oCT.SecondPointSystemA, SupExtRegistry.RegGetValue("MapWorks", strCache, "SPSA", "0,1,0"))
        SupExtPoint3d.SetByString(oCT.SecondPointSystemB, SupExtRegistry.RegGetValue("MapWorks", strCache, "SPSB", "0,1,0"))
        SupExtPoint3d.SetByString(oCT.ThirdPointSystemA, SupExtRegistry.RegGetValue("MapWorks", strCache, "TPSA", "1,0,0"))
        SupExtPoint3d.SetByString(oCT.ThirdPointSystemB, SupExtRegistry.RegGetValue("MapWorks", strCache, "TPSB", "1,0,0"))
        '-------------------------------------------------------------------------
        blReady = True
    End Select
    '---------------------------------------------------------------------------
    'check
    If blReady Then
      'transform to value and get scale average
      oCT.Interpolate(intCalOpt)
      'calculate average
      Dim dblElvSca As Double = SupGenDouble.Add(SupGenDouble.MultiplyBy(SupGenDouble.Add(oCT.ScaleX, oCT.ScaleY), 0.5), 1)
      '-------------------------------------------------------------------------
      'set selection
      SupExtEditor.ActEdt.WriteMessage("DS> Select Objects ...")
      ' By here Interpolate has run with the chosen method. dblElvSca is 1 plus the mean of ScaleX
      ' and ScaleY, which hold offsets from 1, as the report's +1 shows; ScaleX 0.002 and ScaleY
      ' 0.004 give 1.003. Cancelling this selection returns without editing or saving anything.
      Dim ssResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection()
      If ssResult.Status <> PromptStatus.OK Then Return
      'transaction
      Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        ' Each entity's vertices are copied into arVrtOld, transformed in place in arVrt by
        ' Transform, copied into arVrtNew, then written back through SetPoints with dblElvSca.
        For Each idEnt As ObjectId In ssResult.Value.GetObjectIds
          'open entity
          Dim objEnt As Entity = idEnt.GetObject(OpenMode.ForWrite)
          'set
          Dim arVrt As List(Of Point3d) = SupExtObjectId.GetPoints(objEnt.ObjectId)
          '-------------------------------------------------------------------
          arVrtOld.AddRange(arVrt.ToArray)
          '-------------------------------------------------------------------
          oCT.Transform(arVrt)
          '-------------------------------------------------------------------
          arVrtNew.AddRange(arVrt.ToArray)
          '-------------------------------------------------------------------
          SupExtObjectId.SetPoints(objEnt.ObjectId, arVrt, dblElvSca)
        Next
        'commit
        trx.Commit()
      End Using
      '-------------------------------------------------------------------------
      Using dgGrid As DataGridView = New DataGridView
        'resize table
        dgGrid.AllowUserToAddRows = False
        'report
        dgGrid.RowHeadersVisible = False
        'create columns
        dgGrid.Columns.Add("COL000", "Field")
        ' This first grid lists the six control points and the parameters. Scale rows add 1 to the
        ' stored offsets, so 0.002 reads 1.002, and rotations are shown converted from radians to
        ' degrees.
        dgGrid.Columns.Add("COL001", "Value")
        'set name
        dgGrid.Tag = "Tranformation Report"
        'add rows
        dgGrid.Rows.Add(New Object() {"", ""})
        dgGrid.Rows.Add(New Object() {"Point1 Old System", SupExtPoint3d.ToStringXYZ(oCT.FirstPointSystemA, "")})
        dgGrid.Rows.Add(New Object() {"Point2 Old System", SupExtPoint3d.ToStringXYZ(oCT.SecondPointSystemA, "")})
        dgGrid.Rows.Add(New Object() {"Point3 Old System", SupExtPoint3d.ToStringXYZ(oCT.ThirdPointSystemA, "")})
        dgGrid.Rows.Add(New Object() {"Point1 New System", SupExtPoint3d.ToStringXYZ(oCT.FirstPointSystemB, "")})
        dgGrid.Rows.Add(New Object() {"Point2 New System", SupExtPoint3d.ToStringXYZ(oCT.SecondPointSystemB, "")})
        dgGrid.Rows.Add(New Object() {"Point3 New System", SupExtPoint3d.ToStringXYZ(oCT.ThirdPointSystemB, "")})
        dgGrid.Rows.Add(New Object() {"Scale X Axis", SupGenDouble.Add(oCT.ScaleX, 1).ToString})
        dgGrid.Rows.Add(New Object() {"Scale Y Axis", SupGenDouble.Add(oCT.ScaleY, 1).ToString})
        dgGrid.Rows.Add(New Object() {"Scale Z Axis", SupGenDouble.Add(oCT.ScaleZ, 1).ToString})
        ' Average XY Scale shows dblElvSca, the value handed to SetPoints.
        dgGrid.Rows.Add(New Object() {"Average XY Scale", dblElvSca.ToString})
        dgGrid.Rows.Add(New Object() {"Rotate X Axis", SupGenDouble.ToDegrees(oCT.RotationX).ToString})
        dgGrid.Rows.Add(New Object() {"Rotate Y Axis", SupGenDouble.ToDegrees(oCT.RotationY).ToString})
        dgGrid.Rows.Add(New Object() {"Rotate Z Axis", SupGenDouble.ToDegrees(oCT.RotationZ).ToString})
        dgGrid.Rows.Add(New Object() {"Transform X Axis", oCT.TranslationX.ToString})
        dgGrid.Rows.Add(New Object() {"Transform Y Axis", oCT.TranslationY.ToString})
        dgGrid.Rows.Add(New Object() {"Transform Z Axis", oCT.TranslationZ.ToString})
        'report
        SupExtDataGrid.PromptOutput(dgGrid)
      End Using
      '-------------------------------------------------------------------------
      Dim opVrt As PromptKeywordOptions = New PromptKeywordOptions("" & ControlChars.CrLf & "DS> Generate Point Transform Report")
      opVrt.Keywords.Add("Yes")
      opVrt.Keywords.Add("No")
      ' No is the default, so Enter skips the per-point report.
      opVrt.Keywords.Default = "No"
      'prompt for new template
      Dim prVrt As PromptResult = SupExtEditor.ActEdt.GetKeywords(opVrt)
      ' The point report is optional; the registry values below are saved either way.
      If prVrt.Status = PromptStatus.OK AndAlso prVrt.StringResult = "Yes" Then
        '------------------------------------------------------------------------
        Using dgGrid As DataGridView = New DataGridView
          'resize table
          dgGrid.AllowUserToAddRows = False
          'report
          dgGrid.RowHeadersVisible = False
          'create columns
          dgGrid.Columns.Add("COL000", "OldNorth")
          ' North is Y and East is X, so each row lists Y before X.
          dgGrid.Columns.Add("COL001", "OldEast")
          dgGrid.Columns.Add("COL002", "NewNorth")
          dgGrid.Columns.Add("COL003", "NewEast")
          dgGrid.Columns.Add("COL004", "Azimuth")
          dgGrid.Columns.Add("COL005", "Distance")
          'set name
          dgGrid.Tag = "Point Transform Report"
          'fro each
          For intPnt As Integer = 0 To arVrtOld.Count - 1
            ' Rows pair arVrtOld and arVrtNew by index, which holds because both lists were filled
            ' in step for every entity.
            Dim ptOld As Point3d = arVrtOld.Item(intPnt)
            Dim ptNew As Point3d = arVrtNew.Item(intPnt)
            'index
            Dim intLoc As Integer = dgGrid.Rows.Add()
            'add coordinates
            dgGrid(0, intLoc).Value = ptOld.Y.ToString("0.000")
            dgGrid(1, intLoc).Value = ptOld.X.ToString("0.000")
            dgGrid(2, intLoc).Value = ptNew.Y.ToString("0.000")
            dgGrid(3, intLoc).Value = ptNew.X.ToString("0.000")
            ' Azimuth and distance run from the old to the new position, giving each vertex's
            ' shift; old (100,200) to new (103,204) shows distance 5.000.
            dgGrid(4, intLoc).Value = SupGenFormat.FmtDmsAng(SupGenMath.Azimuth(ptOld, ptNew), 0)
            dgGrid(5, intLoc).Value = SupGenMath.Distance(ptOld, ptNew, False).ToString("0.000")
          Next
          'report
          SupExtDataGrid.PromptOutput(dgGrid)
        End Using
      End If
      'write values
      SupExtRegistry.RegPutValue("MapWorks", strCache, "CanRec", True)
      ' Saving CanRec and the six points lets the next run Recall these pairs without entering
      ' them again.
      SupExtRegistry.RegPutValue("MapWorks", strCache, "FPSA", SupExtPoint3d.ToStringXYZ(oCT.FirstPointSystemA, ""))
      SupExtRegistry.RegPutValue("MapWorks", strCache, "FPSB", SupExtPoint3d.ToStringXYZ(oCT.FirstPointSystemB, ""))
      SupExtRegistry.RegPutValue("MapWorks", strCache, "SPSA", SupExtPoint3d.ToStringXYZ(oCT.SecondPointSystemA, ""))
      SupExtRegistry.RegPutValue("MapWorks", strCache, "SPSB", SupExtPoint3d.ToStringXYZ(oCT.SecondPointSystemB, ""))
      SupExtRegistry.RegPutValue("MapWorks", strCache, "TPSA", SupExtPoint3d.ToStringXYZ(oCT.ThirdPointSystemA, ""))
      SupExtRegistry.RegPutValue("MapWorks", strCache, "TPSB", SupExtPoint3d.ToStringXYZ(oCT.ThirdPointSystemB, ""))
    Else
      'report
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Points Not Set !!!", True)
    End If
    'release
    oCT = Nothing
  End Sub
  '=============================================================================
#End Region

#Region "Feature Definition Import ..."
  ''' <summary> Trimble(R) FXL reader </summary>
  <CommandMethod("GsDs", "DS_TrimbleFXL", CommandFlags.UsePickSet)> _
  Public Sub TrimbleFXL()
    'set command help
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
    '---------------------------------------------------------------------------
    Using ofd As OpenFileDialog = New OpenFileDialog()
      '-------------------------------------------------------------------------
      ofd.Filter = "Trimble Feature Definition File (*.fxl)|*.fxl"
      ' The input is an XML feature definition file; layers come from LayerDefinition elements and
      ' blocks from SymbolDefinition elements.
      ofd.Title = "Select Definition File"
      If ofd.ShowDialog() <> DialogResult.OK Then Return
      '=========================================================================
      Dim xmlDocRead As XmlDocument = New XmlDocument()
      ' With no XmlResolver, external resources named in the document are not fetched during Load.
      xmlDocRead.XmlResolver = Nothing
      xmlDocRead.Load(ofd.FileName)
      ' Normalize merges adjacent text nodes, so FirstChild.Value below holds an element's whole
      ' text.
      xmlDocRead.Normalize()
      'get document
      Dim xmlTemplte As XmlElement = xmlDocRead.DocumentElement
      'process counters
      Dim intBlock As Integer = 0
      ' intLayer counts every LayerDefinition, including those whose layer already exists, and
      ' intBlock every SymbolDefinition; the Keys figure in the final message comes from intName.
      Dim intLayer As Integer = 0
      Dim intName As Integer = 0
      '-------------------------------------------------------------------------
      Using trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        ' The layer table stays open for write for the whole import; LayerAdd and BlockAdd are
        ' called while this transaction is open, and the records opened from their ids rely on it.
        Dim lyTable As LayerTable = CType(SupExtDatabase.ActDbs.LayerTableId.GetObject(OpenMode.ForWrite), LayerTable)
        '---------------------------------------------------------------------
        For Each xnLayer As XmlNode In xmlTemplte.GetElementsByTagName("LayerDefinition")
          'zero
          Dim strLayer As String = ""
          Dim strColor As String = ""
          Dim strLStyl As String = ""
          '-----------------------------------------------------------------
          For Each xnDef As XmlNode In xnLayer.ChildNodes
            'test name
            If xnDef.Name = "Name" Then
              ' If Name, Color or LineStyleName repeats inside one definition, the last one read
              ' wins.
              strLayer = xnDef.FirstChild.Value
              'test color
            ElseIf xnDef.Name = "Color" Then
              strColor = xnDef.FirstChild.Value
              'test line style
            ElseIf xnDef.Name = "LineStyleName" Then
              'get value
              If Not xnDef.FirstChild.Value = "Solid" Then
                ' "Solid" is left out, so the layer keeps the line type it gets when created.
                strLStyl = xnDef.FirstChild.Value
              End If
            End If
          Next
          '----------------------------------------------------------------------
          If Not lyTable.Has(strLayer) Then
            'create layer
            Dim idNewLy As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, strLayer, -1)
            '------------------------------------------------------------------
            Dim ltR As LayerTableRecord = CType(idNewLy.GetObject(OpenMode.ForWrite), LayerTableRecord)
            '------------------------------------------------------------------
            If SupExtStrings.IsValid(strColor) Then
              ' The colour is hex without a hash, so "#" is prefixed for FromHtml: "00FF00"
              ' becomes #00FF00, green, and is then converted by System2Color. Layers that already
              ' exist are skipped entirely and keep their colour and line type.
              ltR.Color = SupExtColorAcd.System2Color(System.Drawing.ColorTranslator.FromHtml("#" & strColor))
            End If
            Dim ltTable As LinetypeTable = CType(SupExtDatabase.ActDbs.LinetypeTableId.GetObject(OpenMode.ForRead), LinetypeTable)
            ' A line style is applied only when that line type is already loaded in the drawing.
            If SupExtStrings.IsValid(strLStyl) AndAlso ltTable.Has(strLStyl) Then
              ltR.LinetypeObjectId = ltTable(strLStyl)
            End If
          End If
          'increment
          intLayer += 1
        Next
        '---------------------------------------------------------------------
        For Each xnBlock As XmlNode In xmlTemplte.GetElementsByTagName("SymbolDefinition")
          'name
          Dim strBlock As String = xnBlock.Attributes("Name").Value
          'create block
          Dim idBlock As ObjectId = SupExtDatabase.BlockAdd(SupExtDatabase.ActDbs, strBlock)
          '----------------------------------------------------------------------
          Dim btRec As BlockTableRecord = CType(idBlock.GetObject(OpenMode.ForWrite), BlockTableRecord)
          '----------------------------------------------------------------------
          For Each xnGeom As XmlNode In xnBlock.ChildNodes
            ' Only Component children carry geometry; Arc and Line elements inside them are drawn
            ' into the block, and other element names are ignored.
            If xnGeom.Name = "Component" Then
              '------------------------------------------------------------------
              For Each xnDefn As XmlNode In xnGeom.ChildNodes
                Select Case xnDefn.Name
                  Case Is = "Arc"
                    '----------------------------------------------------------
                    Dim ptCntrPos As Point3d = SupGenNull.Point3d
                    Dim dblRadius As Double = 0
                    ' An arc may give EndAngle or DeltaAngle; with these defaults, an EndAngle
                    ' left at 0 beside a non-zero delta tells the code below to compute the end
                    ' itself.
                    Dim dblStrtAng As Double = 360
                    Dim dblEndAng As Double = 0
                    Dim dblDeltaAng As Double = 0
                    '----------------------------------------------------------
                    For Each xnTemp As XmlNode In xnDefn.ChildNodes
                      ' Location comes from X and Y attributes with Z 0; the other values are read
                      ' from element text.
                      If xnTemp.Name = "Location" Then
                        ptCntrPos = New Point3d(SupExtStrings.ToDouble(xnTemp.Attributes("X").Value), SupExtStrings.ToDouble(xnTemp.Attributes("Y").Value), 0)
                      ElseIf xnTemp.Name = "Radius" Then
                        dblRadius = SupExtStrings.ToDouble(xnTemp.FirstChild.Value)
                      ElseIf xnTemp.Name = "StartAngle" Then
                        dblStrtAng = SupExtStrings.ToDouble(xnTemp.FirstChild.Value)
                      ElseIf xnTemp.Name = "DeltaAngle" Then
                        ' A DeltaAngle within 0.0001 of 360 is drawn as a circle instead of an
                        ' arc.
                        dblDeltaAng = SupExtStrings.ToDouble(xnTemp.FirstChild.Value)
                      ElseIf xnTemp.Name = "EndAngle" Then
                        ' Example of the arc path: StartAngle 90 and DeltaAngle -45 with no
                        ' EndAngle give end 45, and the negative delta swaps the two, so the arc
                        ' runs counter-clockwise from 45 to 90 over the same span. Angles are in
                        ' degrees and are turned into radians for AddArc.
                        dblEndAng = SupExtStrings.ToDouble(xnTemp.FirstChild.Value)
                      End If
                    Next
                    'test circle
                    If SupGenDouble.FuzzEqual(dblDeltaAng, 360, 0.0001) Then
                      'add circle
                      SupExtBlockRec.AddCircle(btRec, ptCntrPos, dblRadius)
                    Else
                      'reverse clockwise
                      If dblEndAng.Equals(0.0) And Not dblDeltaAng.Equals(0.0) Then
                        'calculate end
                        dblEndAng = dblStrtAng + dblDeltaAng
                        'swap
                        If dblDeltaAng < 0 Then Call SupGenShared.SwapWith(Of Double)(dblEndAng, dblStrtAng)
                      End If
                      'add arc
                      SupExtBlockRec.AddArc(btRec, ptCntrPos, dblRadius, SupGenDouble.ToRadians(dblStrtAng), SupGenDouble.ToRadians(dblEndAng))
                    End If
                  ' A Line element's first and last children are its start and end points, each
                  ' with X and Y attributes and Z 0.
                  Case Is = "Line"
                    'get points
                    Dim xmlStart As XmlNode = xnDefn.FirstChild
                    Dim xmlEnd As XmlNode = xnDefn.LastChild
                    'create point
                    Dim ptStart As Point3d = New Point3d(SupExtStrings.ToDouble(xmlStart.Attributes("X").Value), SupExtStrings.ToDouble(xmlStart.Attributes("Y").Value), 0)
                    'create point
                    Dim ptFinish As Point3d = New Point3d(SupExtStrings.ToDouble(xmlEnd.Attributes("X").Value), SupExtStrings.ToDouble(xmlEnd.Attributes("Y").Value), 0)
                    'lne id
                    Dim idLine As ObjectId = SupExtBlockRec.AddLine(btRec, ptStart, ptFinish)
                    '----------------------------------------------------------
                    Dim lnRec As Line = CType(idLine.GetObject(OpenMode.ForWrite), Line)
                    '----------------------------------------------------------
                End Select
              Next
            End If
          Next
          'increment
          intBlock += 1
        Next
        'commit
        trx.Commit()
      End Using
      'report
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), String.Format("DS> Imported {0} Layers, {1} Blocks, {2} Keys", intLayer, intBlock, intName), True)
      '----------------------------------------------------------------------
    End Using
  End Sub
#End Region

#Region "Unit Conversion ..."
  '==============================================================================
  ''' <summary> UnitConvert </summary>
  <CommandMethod("GsDs", "DS_UnitConvert", CommandFlags.UsePickSet)> _
  Public Sub UnitConvert()
    'create options
    Dim piOptSrc As PromptIntegerOptions = New PromptIntegerOptions("DS> Alternate Units:")
    ' The alternate unit defaults to the code stored under AltUni, or to the drawing units if none
    ' is stored, and the answer is saved at once.
    piOptSrc.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "AltUni", SupExtEditor.Units(SupExtEditor.ActEdt))
    'get integer
    Dim piSrcUni As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(piOptSrc)
    ' The factor converts from the alternate unit to the drawing unit: with a factor of 0.5,
    ' entering 12 sends 6. The result goes to the command line formatted with InvariantCulture and
    ' ends in a carriage return, which acts as Enter.
    If piSrcUni.Status <> PromptStatus.OK Then Return
    'write registry
    SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "AltUni", piSrcUni.Value)
    'set ratio
    Dim dblSclFac As Double = SupGenUnits.UnitScale(piSrcUni.Value, SupExtEditor.Units(SupExtEditor.ActEdt))
    'show
    SupExtEditor.EchoString(SupExtEditor.ActEdt(), ">>DS> Resulting Scale Factor: " & dblSclFac.ToString, True)
    'create options
    Dim prDbl As PromptDoubleOptions = New PromptDoubleOptions("" & ControlChars.CrLf & "DS> Convert Value:")
    'get double
    Dim prMtxVal As PromptDoubleResult = SupExtEditor.ActEdt().GetDouble(prDbl)
    'results
    If prMtxVal.Status = PromptStatus.OK Then
      'convert
      Dim dblValue As Double = prMtxVal.Value * dblSclFac
      'create command line
      Dim strCmd As String = dblValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCr
      'send
      SupExtEditor.SendCommand(SupExtEditor.ActEdt(), strCmd, False, True, True)
    End If
  End Sub
  '==============================================================================
#End Region

End Module
