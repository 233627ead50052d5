' Interactive editor commands that work on the active drawing through the shared ActEdt editor and
' ActDbs database. They read shapefile header extents into labelled boxes, export and import ASCII
' point files, rotate model space, and scale objects by unit factor or per axis. They also fit a
' three-point coordinate transform with on-screen reports, build layers and symbol blocks from a
' feature definition XML file, and convert a typed value between unit systems. Each command
' prompts, then does its drawing changes inside one transaction that it commits. Registry values
' keep prompt defaults and the last transform between runs.
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module GenCmdUtils

    ''' <summary>
    ''' Draws one closed box per selected shapefile, built only from the 100-byte header, with an
    ''' MText label of the file name and shape type at its centre; no feature records are read.
    ''' </summary>
    Public Sub FileExtents()
        ActEdt.SetCommandHelp("")
        Dim LstTemp As List(Of String)
        Dim OFD As New OpenFileDialog
        LstTemp = New List(Of String)
        ' The dialog filter is built from the import headers of the cloud, grid, map and TIN
        ' modules, sorted, but only the .SHP case below produces a box; any other picked extension
        ' falls through to the "Invalid File" message.
        LstTemp.AddRange(CloudSupport.CldImportHeaders.ToArray)
        LstTemp.AddRange(GridSupport.GrdImportHeaders.ToArray)
        LstTemp.AddRange(MapSupport.MapImportHeaders.ToArray)
        LstTemp.AddRange(TinSupport.TinImportHeaders.ToArray)
        LstTemp.Sort()
        OFD.Filter = ExtFilters(LstTemp)
        OFD.Title = "Select Files"
        OFD.Multiselect = True
        If OFD.ShowDialog = DialogResult.OK Then
            ' The progress total is the upper bound of FileNames (count minus one), and the bar is
            ' bumped once per file.
            ProgressInit(ActEdt, "Processing:", OFD.FileNames.GetUpperBound(0))
            Try
            ' One transaction covers every picked file, so the boxes and labels are committed
            ' together after the loop; the Finally stops the progress display even if a read
            ' throws.
            Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BtrMod As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Dim BypVal As Boolean
                Dim BnrFle As BinaryReader
                Dim FleCde As Integer
                Dim FleHnd As Integer
                Dim FleTyp As String
                Dim LckNme As String
                Dim LckPth As String
                Dim MtxShp As MText
                Dim PlyLck As Polyline
                Dim XmnFle As Double
                Dim XmxFle As Double
                Dim YmnFle As Double
                Dim YmxFle As Double
                Dim ZmnFle As Double
                Dim ZmxFle As Double
                For Each LckPth In OFD.FileNames
                    ' Reset per file so a file that fails the header checks never reuses the
                    ' extents read for the previous one.
                    BypVal = False
                    LckNme = Path.GetFileNameWithoutExtension(LckPth)
                    Select Case Path.GetExtension(LckPth).ToUpper
                        Case ".SHP"
                            BnrFle = New BinaryReader(File.Open(LckPth, FileMode.Open, FileAccess.Read))
                            Using BnrFle
                            ' The first header field is passed through EndianInteger before the
                            ' compare, while the shape type at offset 32 and the bounding doubles
                            ' are read as they come from BinaryReader.
                            FleCde = EndianInteger(BnrFle.ReadInt32)
                            If FleCde = 9994 Then
                                ' A file of exactly 100 bytes, only a header, is rejected along
                                ' with shorter ones, so BypVal stays False and it is reported as
                                ' invalid.
                                If BnrFle.BaseStream.Length > 100 Then
                                    BnrFle.BaseStream.Seek(32, SeekOrigin.Begin)
                                    FleHnd = BnrFle.ReadInt32
                                    FleTyp = ""
                                    ' A shape type code not in this list leaves FleTyp empty, so
                                    ' the label's second line is just the code in brackets, for
                                    ' example "(7)".
                                    Select Case FleHnd
                                        Case 0
                                            FleTyp = "Null"
                                        Case 1
                                            FleTyp = "Point"
                                        Case 3
                                            FleTyp = "PolyLine"
                                        Case 5
                                            FleTyp = "Polygon"
                                        Case 8
                                            FleTyp = "MultiPoint"
                                        Case 11
                                            FleTyp = "PointZ"
                                        Case 13
                                            FleTyp = "PolyLineZ"
                                        Case 15
                                            FleTyp = "PolygonZ"
                                        Case 18
                                            FleTyp = "MultiPointZ"
                                        Case 21
                                            FleTyp = "PointM"
                                        Case 23
                                            FleTyp = "PolyLineM"
                                        Case 25
                                            FleTyp = "PolygonM"
                                        Case 28
                                            FleTyp = "MultiPointM"
                                        Case 31
                                            FleTyp = "MultiPatch"
                                    End Select
                                    LckNme &= vbNewLine & FleTyp & "(" & FleHnd & ")"
                                    ' After the Int32 at offset 32 the stream sits at offset 36,
                                    ' so these six reads take Xmin, Ymin, Xmax, Ymax, Zmin and
                                    ' Zmax in that order.
                                    XmnFle = BnrFle.ReadDouble
                                    YmnFle = BnrFle.ReadDouble
                                    XmxFle = BnrFle.ReadDouble
                                    YmxFle = BnrFle.ReadDouble
                                    ZmnFle = BnrFle.ReadDouble
                                    ZmxFle = BnrFle.ReadDouble
                                    BypVal = True
                                End If
                            End If 'Shapefile
                            BnrFle.Close()
                            End Using
                    End Select
                    If BypVal = True Then
                        ' Vertices go Xmin/Ymin, Xmin/Ymax, Xmax/Ymax, Xmax/Ymin, so the closed
                        ' polyline traces the header's bounding rectangle clockwise.
                        PlyLck = New Polyline(4)
                        PlyLck.SetDatabaseDefaults()
                        PlyLck.AddVertexAt(0, New Point2d(XmnFle, YmnFle), 0.0, 0.0, 0.0)
                        PlyLck.AddVertexAt(1, New Point2d(XmnFle, YmxFle), 0.0, 0.0, 0.0)
                        PlyLck.AddVertexAt(2, New Point2d(XmxFle, YmxFle), 0.0, 0.0, 0.0)
                        PlyLck.AddVertexAt(3, New Point2d(XmxFle, YmnFle), 0.0, 0.0, 0.0)
                        ' The box sits at the top elevation and extrudes downward by the Z range;
                        ' for Zmin 10 and Zmax 25 it gets elevation 25 and thickness -15, filling
                        ' 10 to 25.
                        PlyLck.Elevation = ZmxFle
                        PlyLck.Thickness = -(ZmxFle - ZmnFle)
                        PlyLck.Closed = True
                        BtrMod.AppendEntity(PlyLck)
                        LckTrn.AddNewlyCreatedDBObject(PlyLck, True)
                        MtxShp = New MText
                        MtxShp.SetDatabaseDefaults()
                        MtxShp.Attachment = AttachmentPoint.MiddleCenter
                        ' The label is placed at the midpoint of the two opposite corners at Zmax,
                        ' and MiddleCenter attachment centres the text on that point.
                        MtxShp.Location = New Point3d(XmnFle, YmnFle, ZmxFle).HalfWayTo(New Point3d(XmxFle, YmxFle, ZmxFle))
                        ' The newline between file name and shape type becomes the MText paragraph
                        ' code \P, so a label like "roads" plus "PolyLineZ(13)" shows as two
                        ' lines.
                        MtxShp.Contents = LckNme.Replace(vbNewLine, "\P")
                        BtrMod.AppendEntity(MtxShp)
                        LckTrn.AddNewlyCreatedDBObject(MtxShp, True)
                    Else
                        ActEdt.EchoString("DS> Invalid File [" & LckPth & "]", True)
                    End If
                    ProgressBump(ActEdt)
                Next
                LckTrn.Commit()
            End Using
            Finally
            ProgressStop(ActEdt)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes every point that SupExtObjectId.GetPoints returns for each selected entity as one
    ''' text line, with the column order and separator chosen by the save dialog's filter entry.
    ''' </summary>
    Public Sub PointExport()
        ActEdt.SetCommandHelp("")
        Dim EdtSel As PromptSelectionResult = ActEdt.GetSelection()
        If EdtSel.Status = PromptStatus.OK Then
            Dim SfdDlg As New SaveFileDialog
            ' The four filter entries share the same extensions; only their position matters,
            ' because FilterIndex (1-based) picks the line format in the loop below.
            SfdDlg.Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt|" &
                            "Ascii X Y Z File|*.asc;*.csv;*.txt|" &
                            "Ascii Y,X,Z File|*.asc;*.csv;*.txt|" &
                            "Ascii Y X Z File|*.asc;*.csv;*.txt"
            SfdDlg.Title = "Select Data File"
            If SfdDlg.ShowDialog = DialogResult.OK Then
                Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                    ' False overwrites any existing file rather than appending to it.
                    Using SwrTxt As New StreamWriter(SfdDlg.FileName, False, System.Text.Encoding.Default)
                        Dim CurEnt As Entity
                        Dim CurPts As List(Of Point3d)
                        Dim CurVtx As Point3d
                        Dim VtxObj As ObjectId
                        For Each VtxObj In EdtSel.Value.GetObjectIds
                            CurEnt = VtxObj.GetObject(OpenMode.ForRead)
                            CurPts = SupExtObjectId.GetPoints(CurEnt.ObjectId)
                            For Each CurVtx In CurPts
                                ' InvariantCulture keeps a period as the decimal separator
                                ' whatever the machine's locale, so PointImport's comma split does
                                ' not see extra fields; for a point X 10.5, Y 20, Z 3 index 3
                                ' writes "20,10.5,3".
                                Select Case SfdDlg.FilterIndex
                                    Case 1 'X,Y
                                        SwrTxt.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", CurVtx.X, CurVtx.Y, CurVtx.Z))
                                    Case 2 'X Y
                                        SwrTxt.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", CurVtx.X, CurVtx.Y, CurVtx.Z))
                                    Case 3 'Y,X
                                        SwrTxt.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", CurVtx.Y, CurVtx.X, CurVtx.Z))
                                    Case 4 'Y X
                                        SwrTxt.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", CurVtx.Y, CurVtx.X, CurVtx.Z))
                                End Select
                            Next
                        Next
                        SwrTxt.Close()
                    End Using
                    LckTrn.Commit()
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads an ASCII file line by line and adds one DBPoint to model space for each line that
    ''' splits into exactly three fields, using the open dialog's filter entry to choose separator
    ''' and X/Y order.
    ''' </summary>
    Public Sub PointImport()
        ActEdt.SetCommandHelp("")
        Dim OfdDlg As New OpenFileDialog
        Dim CurOut As Integer
        Dim NowPct As Integer
        Dim PntY As Double
        Dim PntX As Double
        Dim PntZ As Double
        OfdDlg.Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt|" &
                            "Ascii X Y Z File|*.asc;*.csv;*.txt|" &
                            "Ascii Y,X,Z File|*.asc;*.csv;*.txt|" &
                            "Ascii Y X Z File|*.asc;*.csv;*.txt"
        OfdDlg.Title = "Select Data File"
        If OfdDlg.ShowDialog = DialogResult.OK Then
            ' The bar gets 100 steps because progress is tracked as the reader's percentage
            ' through the file, not by line count.
            ProgressInit(ActEdt, "Reading: ", 100)
            Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BtrMod As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Using SrdTxt As New StreamReader(OfdDlg.FileName, System.Text.Encoding.Default)
                    Dim CntStr As List(Of String)
                    Dim CurStr As String
                    Dim PntVtx As Point3d
                    While SrdTxt.Peek >= 0
                        CurStr = SrdTxt.ReadLine
                        CntStr = New List(Of String)
                        Select Case OfdDlg.FilterIndex
                            ' Entries 1 and 3 split on commas; entries 2 and 4 turn tabs into
                            ' spaces and pass the line through StripDouble before splitting on
                            ' single spaces.
                            Case 1, 3
                                CntStr.AddRange(CurStr.Split(","c))
                            Case 2, 4
                                CurStr = CurStr.Replace(vbTab, " ")
                                CurStr = StripDouble(CurStr)
                                CntStr.AddRange(CurStr.Split(" "c))
                        End Select
                        ' Lines with any other field count, such as a blank line (one field) or
                        ' "1,2" (two fields), are skipped silently and add no point.
                        If CntStr.Count = 3 Then 'Proceed
                            Select Case OfdDlg.FilterIndex
                                Case 1, 2 'X,Y
                                    PntY = ToDouble(CntStr(1))
                                    PntX = ToDouble(CntStr(0))
                                Case 3, 4 'Y,X
                                    PntY = ToDouble(CntStr(0))
                                    PntX = ToDouble(CntStr(1))
                            End Select
                            PntZ = ToDouble(CntStr(2))
                            ' For example, "100,200,5" in an X,Y file becomes X 100, Y 200. A Y,X file
                            ' with "200,100,5" gives the same point.
                            PntVtx = New Point3d(PntX, PntY, PntZ)
                            Using DblPnt As New DBPoint(PntVtx)
                                DblPnt.SetDatabaseDefaults()
                                BtrMod.AppendEntity(DblPnt)
                                LckTrn.AddNewlyCreatedDBObject(DblPnt, True)
                            End Using
                        End If
                        ' The bar is bumped only when the reported percentage rises above the last
                        ' one shown, so it moves at most once per percent however many lines the
                        ' file has.
                        NowPct = SrdTxt.Percentage
                        If NowPct > CurOut Then
                            ProgressBump(ActEdt)
                            CurOut = NowPct
                        End If
                    End While
                    SrdTxt.Close()
                End Using
                LckTrn.Commit()
            End Using
            ProgressStop(ActEdt)
        End If
    End Sub

    ''' <summary>
    ''' Rotates every model space entity about the Z axis by the angle from a picked source
    ''' direction to a picked target direction, around an optional base point.
    ''' </summary>
    Public Sub RotateDwg()
        ActEdt.SetCommandHelp("")
        Dim SrcDir As Double = GetDirection(ActEdt, "Source Direction", "SrcDir")
        ' A NaN from GetDirection means no source direction was given, and the command stops
        ' without prompting further.
        If Double.IsNaN(SrcDir) = False Then 'Proceed
            Dim TrgDir As Double = GetDirection(ActEdt, "Target Direction", "TarDir")
            If Double.IsNaN(TrgDir) = False Then 'Proceed
                Dim BasPnt As Point3d = Point3d.Origin
                Dim BasOpt As New PromptPointOptions(vbNewLine & "DS> Base Point [0,0]:")
                BasOpt.AllowNone = True
                Dim BasRes As PromptPointResult = ActEdt.GetPoint(BasOpt)
                ' Escape cancels the whole command, while Enter (status None) keeps the origin as
                ' the base point.
                If BasRes.Status <> PromptStatus.Cancel Then
                    If BasRes.Status = PromptStatus.OK Then
                        BasPnt = BasRes.Value
                    End If
                    Dim LckLck As Boolean = False
                    ' The rotation is target minus source in radians; a source of 0.5 and a target
                    ' of 1.0 turn everything 0.5 rad counterclockwise about the base point.
                    Dim XfmRot As Double = TrgDir.Subtract(SrcDir)
                    EchoString(ActEdt, String.Format("DS> Rotating RAD:[{0}],  DD:[{1}],  DMS:[{2}]",
                                                     XfmRot.ToString("N6"),
                                                     ToDegrees(XfmRot).ToString("N6"),
                                                     FmtDmsAng(ToDegrees(XfmRot), 2).ToString), True)
                    Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim BtrMod As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForRead)
                        Dim CurEnt As Entity
                        Dim EntOid As ObjectId
                        Dim LckLyr As LayerTableRecord
                        ' All of model space is walked, not a selection; entities on locked layers
                        ' are left untouched and only flagged so one warning can be shown after
                        ' the commit.
                        For Each EntOid In BtrMod
                            CurEnt = EntOid.GetObject(OpenMode.ForRead)
                            If EntOid.IsValid Then
                                ' Any exception on one entity is swallowed so the remaining
                                ' entities are still rotated and the transaction still commits.
                                Try 'To Skip Idiotic Objects
                                    LckLyr = CurEnt.LayerId.GetObject(OpenMode.ForRead)
                                    If LckLyr.IsLocked = False Then
                                        CurEnt.UpgradeOpen()
                                        CurEnt.TransformBy(Matrix3d.Rotation(XfmRot, New Vector3d(0.0, 0.0, 1.0), BasPnt))
                                    Else
                                        LckLck = True
                                    End If
                                Catch Excep As Exception
                                End Try
                            End If
                        Next
                        LckTrn.Commit()
                    End Using
                    If LckLck = True Then
                        MsgBox("One or More Layers Locked ... Objects Skipped !!!", MsgBoxStyle.Exclamation, "MapWorks")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the known unit codes, asks for current and target units, and uniformly scales a
    ''' selection about a base point by the factor UnitScale returns for that pair.
    ''' </summary>
    Public Sub ScaleUnits()
        ShowTextScreen(ActEdt)
        Dim CurUns As Integer
        Dim IntOpt As PromptIntegerOptions
        Dim IntRes As PromptIntegerResult
        Dim NewUns As Integer
        Dim NewScl As Double
        Dim EdtSel As PromptSelectionResult
        Dim SclOpt As PromptPointOptions
        Dim SclPtr As PromptPointResult
        For Each CurUns In UnitList()
            EchoString(ActEdt, SupExtStrings.Right(CurUns.ToString, 3, " ") & ". " & UnitName(CurUns), True)
        Next
        IntOpt = New PromptIntegerOptions("DS> Current Units:")
        ' Both prompts default to the drawing's current units, so pressing Enter twice gives a
        ' factor of 1.0 and the command stops before asking for objects.
        IntOpt.DefaultValue = Units(ActEdt)
        IntRes = ActEdt.GetInteger(IntOpt)
        If IntRes.Status = PromptStatus.OK Then
            CurUns = IntRes.Value
            IntOpt = New PromptIntegerOptions("DS> Target Units:")
            IntOpt.DefaultValue = Units(ActEdt)
            IntRes = ActEdt.GetInteger(IntOpt)
            If IntRes.Status = PromptStatus.OK Then
                NewUns = IntRes.Value
                NewScl = UnitScale(CurUns, NewUns)
                If NewScl.Equals(1.0) = False Then 'Proceed
                    EchoString(ActEdt, "DS> Resulting Scale Factor: " & NewScl.ToString, True)
                    EdtSel = ActEdt.GetSelection()
                    If EdtSel.Status = PromptStatus.OK Then
                        SclOpt = New PromptPointOptions(vbNewLine & "DS> Base Point <0.0,0.0,0.0>:")
                        SclOpt.AllowNone = True
                        SclPtr = ActEdt.GetPoint(SclOpt)
                        ' Enter at the base point prompt is accepted as well as a picked point,
                        ' matching the origin the prompt shows.
                        If SclPtr.Status = PromptStatus.OK Or SclPtr.Status = PromptStatus.None Then
                            'Proceed
                            Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim CurEnt As Entity
                                Dim EntOid As ObjectId
                                For Each EntOid In EdtSel.Value.GetObjectIds
                                    ' The fourth argument True forces entities on locked layers
                                    ' open for write, so unlike RotateDwg they are scaled too;
                                    ' erased objects are not opened.
                                    CurEnt = LckTrn.GetObject(EntOid, OpenMode.ForWrite, False, True)
                                    CurEnt.TransformBy(Matrix3d.Scaling(NewScl, SclPtr.Value))
                                Next
                                LckTrn.Commit()
                            End Using
                        End If
                    End If
                Else 'Same Units
                    EchoString(ActEdt, "DS> Resulting Scale Factor is 1.0, Aborting", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales selected objects by separate X, Y and Z factors about a base point, by moving each
    ''' point that GetPoints returns and writing the list back through SetPoints.
    ''' </summary>
    Public Sub ScaleXYZ()
        ActEdt.SetCommandHelp("")
        Dim CurKey As String = "GenSclXyz"
        Dim EdtSel As PromptSelectionResult = ActEdt.GetSelection()
        If EdtSel.Status = PromptStatus.OK Then 'Selection Done
            Dim BasOpt As New PromptPointOptions(vbNewLine & "DS> Base Point <0.0,0.0,0.0>:")
            BasOpt.AllowNone = True
            Dim BasRes As PromptPointResult = ActEdt.GetPoint(BasOpt)
            If BasRes.Status = PromptStatus.OK Or BasRes.Status = PromptStatus.None Then
                Dim HoriOpt As New PromptDoubleOptions(vbNewLine & "DS> X-Scale Factor:")
                ' Each factor prompt defaults to the value saved on the last run that reached the
                ' scaling step, or 1.0 if none was saved.
                HoriOpt.DefaultValue = RegGetValue("MapWorks", CurKey, "HorDef", 1.0)
                Dim HoriRes As PromptDoubleResult = ActEdt.GetDouble(HoriOpt)
                If HoriRes.Status = PromptStatus.OK Then
                    Dim VertOpt As New PromptDoubleOptions(vbNewLine & "DS> Y-Scale Factor:")
                    VertOpt.DefaultValue = RegGetValue("MapWorks", CurKey, "VerDef", 1.0)
                    Dim VertRes As PromptDoubleResult = ActEdt.GetDouble(VertOpt)
                    If VertRes.Status = PromptStatus.OK Then
                        Dim ElevOpt As New PromptDoubleOptions(vbNewLine & "DS> Z-Scale Factor:")
                        ElevOpt.DefaultValue = RegGetValue("MapWorks", CurKey, "ElvDef", 1.0)
                        Dim ElevRes As PromptDoubleResult = ActEdt.GetDouble(ElevOpt)
                        If ElevRes.Status = PromptStatus.OK Then
                            'Proceed
                            If HoriRes.Value = 1.0 And VertRes.Value = 1.0 And ElevRes.Value = 1.0 Then
                                EchoString(ActEdt, "DS> All scale factors at 1.0, nothing to do!", True)
                            ElseIf HoriRes.Value = VertRes.Value And ElevRes.Value = VertRes.Value Then
                                EchoString(ActEdt, "DS> All scale factors are equal, use SCALE command!", True)
                            Else
                                'Put Values to registry
                                RegPutValue("MapWorks", "GenSclXyz", "HorDef", HoriRes.Value)
                                RegPutValue("MapWorks", "GenSclXyz", "VerDef", VertRes.Value)
                                RegPutValue("MapWorks", "GenSclXyz", "ElvDef", ElevRes.Value)
                                'Proceed
                                Dim EntHdl As ObjectId
                                Dim RawPts As List(Of Point3d)
                                Dim OutPts As List(Of Point3d)
                                Dim CurPnt As Point3d
                                ' SclBas, the mean of the X and Y factors, is what SetPoints
                                ' receives along with the new points; X 2 and Y 4 give 3.
                                Dim SclBas As Double = HoriRes.Value.Add(VertRes.Value).DivideBy(2.0)
                                Dim SclXyz As Scale3d = New Scale3d(HoriRes.Value, VertRes.Value, ElevRes.Value)
                                Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                    Dim CurEnt As Entity
                                    For Each EntHdl In EdtSel.Value.GetObjectIds
                                        ' As in ScaleUnits, entities on locked layers are opened
                                        ' for write and changed.
                                        CurEnt = LckTrn.GetObject(EntHdl, OpenMode.ForWrite, False, True)
                                        RawPts = SupExtObjectId.GetPoints(CurEnt.ObjectId)
                                        If RawPts.Count > 0 Then 'Proceed
                                            OutPts = New List(Of Point3d)
                                            For Each CurPnt In RawPts
                                                OutPts.Add(SupExtPoint3d.ScaleBy(CurPnt, BasRes.Value, SclXyz))
                                            Next
                                            SetPoints(CurEnt.ObjectId, OutPts, SclBas)
                                        Else 'Chicken Out
                                            EchoString(ActEdt, "DS> Request Support for (" & CurEnt.GetType.Name & ")", True)
                                        End If
                                    Next
                                    LckTrn.Commit()
                                End Using
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fits a coordinate transform from three old/new point pairs, applies it to the points of
    ''' selected objects, shows a parameter table and an optional per-point report, and saves the
    ''' pairs so a later run can recall them.
    ''' </summary>
    Public Sub Transform()
        ActEdt.SetCommandHelp("")
        Dim CalKey As String = "ObjCrdTrn"
        Dim CanRec As Boolean = RegGetValue("MapWorks", CalKey, "CanRec", False)
        ' CalOpt holds 1, 2 or 3 for Affine, Helmert and Sixparm, defaulting to 2; Choose is
        ' 1-based, so this number picks the matching default keyword.
        Dim CanOpt As Integer = RegGetValue("MapWorks", CalKey, "CalOpt", 2)
        Dim SksObj As New List(Of Point3d)
        Dim NewObj As New List(Of Point3d)
        Dim XfmCal As New CoordTransform()
        'Extract Affine Option
        Dim AffOpt As PromptKeywordOptions
        Dim AffRes As PromptResult
        'Affine Options
        AffOpt = New PromptKeywordOptions(vbNewLine & "DS> Transform Method")
        AffOpt.Keywords.Add("Affine")
        AffOpt.Keywords.Add("Helmert")
        AffOpt.Keywords.Add("Sixparm")
        AffOpt.Keywords.Default = Choose(CanOpt, "Affine", "Helmert", "Sixparm")
        AffRes = ActEdt.GetKeywords(AffOpt)
        If AffRes.Status = PromptStatus.OK Then 'Processed
            Select Case AffRes.StringResult
                Case "Affine"
                    CanOpt = 1
                Case "Helmert"
                    CanOpt = 2
                Case "Sixparm"
                    CanOpt = 3
            End Select
            RegPutValue("MapWorks", CalKey, "CalOpt", CanOpt)
            'Obtain Affine Values
            Dim ComOpt As PromptKeywordOptions
            Dim ComRes As PromptResult
            ComOpt = New PromptKeywordOptions(vbNewLine & "DS> Definition Option")
            ComOpt.Keywords.Add("Lines")
            ComOpt.Keywords.Add("Points")
            ' Recall is offered only after a run has stored CanRec as True, which happens once a
            ' transform has been applied to a selection.
            If CanRec = True Then ComOpt.Keywords.Add("Recall")
            ComOpt.Keywords.Default = RegGetValue("MapWorks", CalKey, "DefOpt", "Lines")
            ComRes = ActEdt.GetKeywords(ComOpt)
            If ComRes.Status = PromptStatus.OK Then 'Keyword OK
                ' The chosen definition method is saved right away, before any points are
                ' gathered, so it becomes the next default even if this run is cancelled.
                RegPutValue("MapWorks", CalKey, "DefOpt", ComRes.StringResult)
                Dim HasVal As Boolean = False
                Select Case ComRes.StringResult
                    Case "Lines"
                        ActEdt.WriteMessage(vbLf & "DS> Select (3) Lines in Desired Order ...")
                        Dim TypVal As New List(Of TypedValue)
                        TypVal.Add(New TypedValue(DxfCode.Start, "LINE"))
                        Dim EntFil As New SelectionFilter(TypVal.ToArray)
                        Dim EntRes As PromptSelectionResult = ActEdt.GetSelection(EntFil)
                        If EntRes.Status = PromptStatus.OK Then
                            Dim EdtSel As SelectionSet = EntRes.Value
                            ' Exactly three lines are required; with any other count HasVal stays
                            ' False and "Points Not Set" is shown.
                            If EdtSel.GetObjectIds.Length = 3 Then
                                Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                    Dim CurCnt As Integer = 1
                                    Dim EntOid As ObjectId
                                    Dim LinObj As Line
                                    For Each EntOid In EdtSel.GetObjectIds
                                        LinObj = EntOid.GetObject(OpenMode.ForWrite)
                                        ' Lines are paired by their order in the selection set:
                                        ' each start point is taken as the old system point and
                                        ' each end point as the new system point.
                                        Select Case CurCnt
                                            Case 1
                                                XfmCal.FirstPointSystemA = LinObj.StartPoint
                                                XfmCal.FirstPointSystemB = LinObj.EndPoint
                                            Case 2
                                                XfmCal.SecondPointSystemA = LinObj.StartPoint
                                                XfmCal.SecondPointSystemB = LinObj.EndPoint
                                            Case 3
                                                XfmCal.ThirdPointSystemA = LinObj.StartPoint
                                                XfmCal.ThirdPointSystemB = LinObj.EndPoint
                                            Case Else
                                                'Do Nothing
                                        End Select
                                        CurCnt += 1
                                    Next
                                    LckTrn.Commit()
                                    HasVal = True
                                End Using
                            End If
                        End If
                    Case "Points"
                        Dim FpsRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> First Point Old System:")
                        If FpsRes.Status = PromptStatus.OK Then
                            Dim SpsRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> Second Point Old System:")
                            If SpsRes.Status = PromptStatus.OK Then
                                Dim TpsRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> Third Point Old System:")
                                If TpsRes.Status = PromptStatus.OK Then
                                    Dim FpnRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> First Point New System:")
                                    If FpnRes.Status = PromptStatus.OK Then
                                        Dim SpnRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> Second Point New System:")
                                        If SpnRes.Status = PromptStatus.OK Then
                                            Dim TpnRes As PromptPointResult = ActEdt.GetPoint(vbNewLine & "DS> Third Point New System:")
                                            If TpnRes.Status = PromptStatus.OK Then
                                                XfmCal.FirstPointSystemA = FpsRes.Value
                                                XfmCal.FirstPointSystemB = FpnRes.Value
                                                XfmCal.SecondPointSystemA = SpsRes.Value
                                                XfmCal.SecondPointSystemB = SpnRes.Value
                                                XfmCal.ThirdPointSystemA = TpsRes.Value
                                                XfmCal.ThirdPointSystemB = TpnRes.Value
                                                HasVal = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Case "Recall"
                        ' Recall reads the six points saved under FPSA to TPSB; the defaults
                        ' supply the same three points in both systems when a key is missing.
                        XfmCal.FirstPointSystemA.SetByString(RegGetValue("MapWorks", CalKey, "FPSA", "0,0,0"))
                        XfmCal.FirstPointSystemB.SetByString(RegGetValue("MapWorks", CalKey, "FPSB", "0,0,0"))
                        XfmCal.SecondPointSystemA.SetByString(RegGetValue("MapWorks", CalKey, "SPSA", "0,1,0"))
                        XfmCal.SecondPointSystemB.SetByString(RegGetValue("MapWorks", CalKey, "SPSB", "0,1,0"))
                        XfmCal.ThirdPointSystemA.SetByString(RegGetValue("MapWorks", CalKey, "TPSA", "1,0,0"))
                        XfmCal.ThirdPointSystemB.SetByString(RegGetValue("MapWorks", CalKey, "TPSB", "1,0,0"))
                        HasVal = True
                End Select
                If HasVal = True Then
                    ' The three pairs are fitted here with the chosen method number, before
                    ' objects are asked for.
                    XfmCal.Interpolate(CanOpt)
                    ' ScaleX and ScaleY are treated as offsets from 1, as the report adds 1.0 to
                    ' each; offsets 0.002 and 0.004 give an average scale of 1.003.
                    Dim AvgScl As Double = XfmCal.ScaleX.Add(XfmCal.ScaleY).MultiplyBy(0.5).Add(1.0)
                    ActEdt.WriteMessage("DS> Select Objects ...")
                    Dim EdtSel As PromptSelectionResult = ActEdt.GetSelection()
                    If EdtSel.Status = PromptStatus.OK Then
                        Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim EntHdl As ObjectId
                            Dim CurEnt As Entity
                            Dim RawPts As List(Of Point3d)
                            For Each EntHdl In EdtSel.Value.GetObjectIds
                                CurEnt = EntHdl.GetObject(OpenMode.ForWrite)
                                RawPts = SupExtObjectId.GetPoints(CurEnt.ObjectId)
                                ' Point3d is a structure, so the old coordinates are copied out
                                ' before Transform runs on RawPts; RawPts is then added to NewObj
                                ' and written back, giving a new point for each old one in the
                                ' same order.
                                SksObj.AddRange(RawPts.ToArray)
                                XfmCal.Transform(RawPts)
                                NewObj.AddRange(RawPts.ToArray)
                                SetPoints(CurEnt.ObjectId, RawPts, AvgScl)
                            Next
                            LckTrn.Commit()
                        End Using
                        'PreView
                        Using ComGrd As New DataGridView
                            ComGrd.AllowUserToAddRows = False
                            ComGrd.RowHeadersVisible = False
                            ComGrd.Columns.Add("COL000", "Field")
                            ComGrd.Columns.Add("COL001", "Value")
                            ComGrd.Tag = "Tranformation Report"
                            ComGrd.Rows.Add("", "")
                            ComGrd.Rows.Add("Point1 Old System", ToStringXYZ(XfmCal.FirstPointSystemA, ""))
                            ComGrd.Rows.Add("Point2 Old System", ToStringXYZ(XfmCal.SecondPointSystemA, ""))
                            ComGrd.Rows.Add("Point3 Old System", ToStringXYZ(XfmCal.ThirdPointSystemA, ""))
                            ComGrd.Rows.Add("Point1 New System", ToStringXYZ(XfmCal.FirstPointSystemB, ""))
                            ComGrd.Rows.Add("Point2 New System", ToStringXYZ(XfmCal.SecondPointSystemB, ""))
                            ComGrd.Rows.Add("Point3 New System", ToStringXYZ(XfmCal.ThirdPointSystemB, ""))
                            ComGrd.Rows.Add("Scale X Axis", XfmCal.ScaleX.Add(1.0).ToString)
                            ComGrd.Rows.Add("Scale Y Axis", XfmCal.ScaleY.Add(1.0).ToString)
                            ComGrd.Rows.Add("Scale Z Axis", XfmCal.ScaleZ.Add(1.0).ToString)
                            ComGrd.Rows.Add("Average XY Scale", AvgScl.ToString)
                            ComGrd.Rows.Add("Rotate X Axis", ToDegrees(XfmCal.RotationX).ToString)
                            ComGrd.Rows.Add("Rotate Y Axis", ToDegrees(XfmCal.RotationY).ToString)
                            ComGrd.Rows.Add("Rotate Z Axis", ToDegrees(XfmCal.RotationZ).ToString)
                            ComGrd.Rows.Add("Transform X Axis", XfmCal.TranslationX.ToString)
                            ComGrd.Rows.Add("Transform Y Axis", XfmCal.TranslationY.ToString)
                            ComGrd.Rows.Add("Transform Z Axis", XfmCal.TranslationZ.ToString)
                            PromptOutput(ComGrd)
                        End Using
                        'Report
                        Dim RptOpt As PromptKeywordOptions
                        Dim RptRes As PromptResult
                        RptOpt = New PromptKeywordOptions(vbNewLine & "DS> Generate Point Transform Report")
                        RptOpt.Keywords.Add("Yes")
                        RptOpt.Keywords.Add("No")
                        RptOpt.Keywords.Default = "No"
                        RptRes = ActEdt.GetKeywords(RptOpt)
                        If RptRes.Status = PromptStatus.OK AndAlso RptRes.StringResult = "Yes" Then
                            Using ComGrd As New DataGridView
                                ComGrd.AllowUserToAddRows = False
                                ComGrd.RowHeadersVisible = False
                                ComGrd.Columns.Add("COL000", "OldNorth")
                                ComGrd.Columns.Add("COL001", "OldEast")
                                ComGrd.Columns.Add("COL002", "NewNorth")
                                ComGrd.Columns.Add("COL003", "NewEast")
                                ComGrd.Columns.Add("COL004", "Azimuth")
                                ComGrd.Columns.Add("COL005", "Distance")
                                ComGrd.Tag = "Point Transform Report"
                                ' SksObj and NewObj gain the same number of points per entity, so
                                ' index CurOpc pairs each original point with its transformed one.
                                For CurOpc As Integer = 0 To SksObj.Count - 1
                                    Dim SksVtx As Point3d = SksObj(CurOpc)
                                    Dim NewVtx As Point3d = NewObj(CurOpc)
                                    Dim CurRow As Integer = ComGrd.Rows.Add
                                    ' North is written from Y and East from X, each with three
                                    ' decimals; azimuth and distance run from the old point to the
                                    ' new one, showing how far each point moved.
                                    ComGrd(0, CurRow).Value = SksVtx.Y.ToString("0.000")
                                    ComGrd(1, CurRow).Value = SksVtx.X.ToString("0.000")
                                    ComGrd(2, CurRow).Value = NewVtx.Y.ToString("0.000")
                                    ComGrd(3, CurRow).Value = NewVtx.X.ToString("0.000")
                                    ComGrd(4, CurRow).Value = FmtDmsAng(Azimuth(SksVtx, NewVtx), 0)
                                    ComGrd(5, CurRow).Value = Distance(SksVtx, NewVtx, False).ToString("0.000")
                                Next
                                PromptOutput(ComGrd)
                            End Using
                        End If
                        'Set to Registry
                        RegPutValue("MapWorks", CalKey, "CanRec", True)
                        RegPutValue("MapWorks", CalKey, "FPSA", ToStringXYZ(XfmCal.FirstPointSystemA, ""))
                        RegPutValue("MapWorks", CalKey, "FPSB", ToStringXYZ(XfmCal.FirstPointSystemB, ""))
                        RegPutValue("MapWorks", CalKey, "SPSA", ToStringXYZ(XfmCal.SecondPointSystemA, ""))
                        RegPutValue("MapWorks", CalKey, "SPSB", ToStringXYZ(XfmCal.SecondPointSystemB, ""))
                        RegPutValue("MapWorks", CalKey, "TPSA", ToStringXYZ(XfmCal.ThirdPointSystemA, ""))
                        RegPutValue("MapWorks", CalKey, "TPSB", ToStringXYZ(XfmCal.ThirdPointSystemB, ""))
                    End If
                Else
                    EchoString(ActEdt, "DS> Points Not Set !!!", True)
                End If
            End If
        End If
        XfmCal = Nothing
    End Sub

    ''' <summary>
    ''' Reads a feature definition XML file and creates missing layers from LayerDefinition elements
    ''' and one block per SymbolDefinition from its arcs and lines, then echoes counts.
    ''' </summary>
    Public Sub TrimbleFXL()
        ActEdt.SetCommandHelp("")
        Dim CurKey As String = "TrmFxlImp"
        Dim OfdDlg As OpenFileDialog
        Dim FxlVal As XmlDocument
        Dim FxlMem As XmlElement
        Dim DfnLst As XmlNodeList
        Dim LftLst As XmlNodeList
        Dim FxlCnt As Integer = 0
        Dim FxlCols As Integer = 0
        Dim FxlKeys As Integer = 0
        OfdDlg = New OpenFileDialog
        OfdDlg.Filter = "Trimble Feature Definition File (*.fxl)|*.fxl"
        OfdDlg.Title = "Select Definition File"
        If OfdDlg.ShowDialog = DialogResult.OK Then
            'Proceed
            FxlVal = New XmlDocument
            ' With no resolver set, the document's external entity and DTD references are not
            ' fetched while loading.
            FxlVal.XmlResolver = Nothing
            FxlVal.Load(OfdDlg.FileName)
            FxlVal.Normalize()
            FxlMem = FxlVal.DocumentElement
            Using LckTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                'Layer Definitions
                Dim LtrRec As LayerTableRecord
                Dim LayId As ObjectId = ActDbs.LayerTableId
                Dim LayTbl As LayerTable = LayId.GetObject(OpenMode.ForRead)
                ' For each layer definition the Name, Color and LineStyleName children are read;
                ' "Solid" or a missing style leaves the linetype as Continuous.
                DfnLst = FxlMem.GetElementsByTagName("LayerDefinition")
                For Each SymDef As XmlNode In DfnLst
                    Dim LayNam As String = ""
                    Dim LayCol As String = ""
                    Dim LayLtm As String = "Continuous"
                    For Each LayNod As XmlNode In SymDef.ChildNodes
                        If LayNod.Name = "Name" Then
                            LayNam = LayNod.FirstChild.Value
                        ElseIf LayNod.Name = "Color" Then
                            LayCol = LayNod.FirstChild.Value
                        ElseIf LayNod.Name = "LineStyleName" Then
                            If LayNod.FirstChild.Value <> "Solid" Then
                                LayLtm = LayNod.FirstChild.Value
                            End If
                        End If
                    Next
                    'Make Layer
                    If LayTbl.Has(LayNam) = False Then
                        Dim LayOid As ObjectId = LayerAdd(ActDbs, LayNam, -1)
                        LtrRec = LayOid.GetObject(OpenMode.ForWrite)
                        Dim LtpTbl As LinetypeTable = ActDbs.LinetypeTableId.GetObject(OpenMode.ForRead)
                        ' The linetype is applied only if it is already loaded in the drawing;
                        ' otherwise LayerAdd's default linetype stays.
                        If LtpTbl.Has(LayLtm) Then
                            LtrRec.LinetypeObjectId = LtpTbl(LayLtm)
                        End If
                        If IsValid(LayCol) Then
                            ' Color holds a hex value without the leading #; "FF0000" becomes
                            ' "#FF0000" for ColorTranslator before conversion to a drawing color.
                            Dim ColRgb As System.Drawing.Color = ColorTranslator.FromHtml(String.Concat("#", LayCol))
                            LtrRec.Color = System2Color(ColRgb)
                        End If
                    End If
                    FxlCols += 1
                Next
                'Symbol Definitions
                Dim BtrRec As BlockTableRecord
                Dim SymNme As String
                Dim SymOid As ObjectId
                LftLst = FxlMem.GetElementsByTagName("SymbolDefinition")
                For Each SymDef As XmlNode In LftLst
                    SymNme = SymDef.Attributes("Name").Value
                    ' Each SymbolDefinition gets its block from BlockAdd by its Name attribute,
                    ' and FxlCnt counts one per definition processed.
                    SymOid = BlockAdd(ActDbs, SymNme)
                    BtrRec = SymOid.GetObject(OpenMode.ForWrite)
                    For Each SymComp As XmlNode In SymDef.ChildNodes
                        If SymComp.Name = "Component" Then
                            For Each SymItem As XmlNode In SymComp.ChildNodes
                                Select Case SymItem.Name
                                    Case "Arc"
                                        Dim SymCen As New Point3d
                                        Dim SymRad As Double = 0.0, SymBeg As Double = 0.0, SymMid As Double = 0.0, SymEnd As Double = 0.0
                                        For Each SymArc As XmlNode In SymItem.ChildNodes
                                            If SymArc.Name = "Location" Then
                                                SymCen = New Point3d(ToDouble(SymArc.Attributes("X").Value), ToDouble(SymArc.Attributes("Y").Value), 0.0)
                                            ElseIf SymArc.Name = "Radius" Then
                                                SymRad = ToDouble(SymArc.FirstChild.Value)
                                            ElseIf SymArc.Name = "StartAngle" Then
                                                SymBeg = ToDouble(SymArc.FirstChild.Value)
                                            ElseIf SymArc.Name = "DeltaAngle" Then
                                                SymMid = ToDouble(SymArc.FirstChild.Value)
                                            ElseIf SymArc.Name = "EndAngle" Then
                                                SymEnd = ToDouble(SymArc.FirstChild.Value)
                                            End If
                                        Next
                                        ' A DeltaAngle within 0.0001 of 360 makes a full circle at
                                        ' the Location with the Radius, ignoring the start and end
                                        ' angles.
                                        If SymMid.FuzzEqual(360.0, 0.0001) = True Then
                                            Dim ArcCir As Circle = BtrRec.AddCircle(SymCen, SymRad)
                                        Else
                                            ' When EndAngle is absent (0) but a sweep is given,
                                            ' the arc spans start and start plus delta,
                                            ' counterclockwise. For example, start 90 and delta -45 give an
                                            ' arc from 45 to 90 degrees.
                                            If SymEnd.Equals(0.0) And SymMid.Equals(0.0) = False Then
                                                SymEnd = SymBeg + SymMid
                                                If SymMid < 0.0 Then
                                                    SymEnd.SwapWith(SymBeg)
                                                End If
                                            End If
                                            ' Start and end angles are read in degrees and turned
                                            ' into radians for the arc.
                                            Dim ArcExt As Arc = BtrRec.AddArc(SymCen, SymRad, ToRadians(SymBeg), ToRadians(SymEnd))
                                        End If
                                    Case "Line"
                                        ' A line's endpoints come from the first and last child
                                        ' elements' X and Y attributes at Z 0, so any children
                                        ' between them are ignored.
                                        Dim SymBeg, SymEnd As XmlNode
                                        SymBeg = SymItem.FirstChild
                                        SymEnd = SymItem.LastChild
                                        Dim VtxBeg As Point3d = New Point3d(ToDouble(SymBeg.Attributes("X").Value), ToDouble(SymBeg.Attributes("Y").Value), 0.0)
                                        Dim VtxEnd As Point3d = New Point3d(ToDouble(SymEnd.Attributes("X").Value), ToDouble(SymEnd.Attributes("Y").Value), 0.0)
                                        Dim LnkOid As ObjectId = BtrRec.AddLine(VtxBeg, VtxEnd)
                                        Dim LnkLin As Line = LnkOid.GetObject(OpenMode.ForWrite)
                                End Select
                            Next
                        End If
                    Next
                    FxlCnt += 1
                Next
                LckTrn.Commit()
            End Using
            'Conclude and Report
            EchoString(ActEdt, String.Format("DS> Imported {0} Layers, {1} Blocks, {2} Keys", FxlCols, FxlCnt, FxlKeys), True)
        End If
    End Sub

    ''' <summary>
    ''' Converts a typed value from a remembered alternate unit system to the drawing's units and
    ''' passes the result to SendCommand.
    ''' </summary>
    Public Sub UnitConvert()
        Dim CurOpt As PromptIntegerOptions
        Dim CurRes As PromptIntegerResult
        CurOpt = New PromptIntegerOptions("DS> Alternate Units:")
        ' The last alternate unit code is stored in the registry and offered as the default, or
        ' the drawing's own units on first use.
        CurOpt.DefaultValue = RegGetValue("MapWorks", "AppGenSet", "AltUni", Units(ActEdt))
        CurRes = ActEdt.GetInteger(CurOpt)
        If CurRes.Status = PromptStatus.OK Then
            RegPutValue("MapWorks", "AppGenSet", "AltUni", CurRes.Value)
            ' UnitScale is called with the alternate units first and the drawing units second, the
            ' reverse of the order ScaleUnits passes current and target.
            Dim AltVal As Double = UnitScale(CurRes.Value, Units(ActEdt))
            EchoString(ActEdt, ">>DS> Resulting Scale Factor: " & AltVal.ToString, True)
            Dim ValOpt As PromptDoubleOptions
            Dim ValRes As PromptDoubleResult
            ValOpt = New PromptDoubleOptions(vbNewLine & "DS> Convert Value:")
            ValRes = ActEdt.GetDouble(ValOpt)
            If ValRes.Status = PromptStatus.OK Then
                ' With a factor of 0.3048, typing 10 gives 3.048, written in invariant format so
                ' the decimal separator is always a period.
                Dim RstVal As Double = ValRes.Value * AltVal
                ' A carriage return is appended to the value so the text sent through SendCommand
                ' finishes with Enter.
                Dim TxtVal As String = RstVal.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCr
                SendCommand(ActEdt, TxtVal, False, True, True)
            End If
        End If
    End Sub

End Module
