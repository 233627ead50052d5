' Creates, finds, moves and edits survey points stored as attributed block references in the
' active drawing, and manages named point groups kept in the drawing's group dictionary under a
' "DSPG_" prefix. A block reference counts as a survey point when one of its attribute tags is in
' the configured point-name list. Block2Survey turns such a block into a SurveyPoint, and most
' lookups pass their results through it and sort them with SvyPntComp. Add inserts or moves blocks
' from a list of SurveyPoints, numbering "<Auto>" entries from the highest existing number or from
' a number reserved with SetNext, whichever is larger. RangeString and RangeList build and expand
' range strings such as "1-3,7", and two text tables (auto formats and description replacements)
' are read and written in matching layouts. Most database calls go through the caller's top
' transaction, so the caller must already have one open on the active drawing.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module Points

    ''' <summary>
    ''' Result of SelectPoint: the name (typed text, a found point's name, or "&lt;Pick&gt;"), the
    ''' location and the id of the chosen point. ValPik is False in a default instance, and a
    ''' default instance is what a cancelled prompt or an unmatched typed name returns.
    ''' </summary>
    Public Structure PickPoint
        Public PntNam As String
        Public PntLoc As Point3d
        Public PntOid As ObjectId
        Public ValPik As Boolean
    End Structure

    ''' <summary>
    ''' One row of the auto format table. Fields declared with Dim in a Structure are public. The
    ''' file columns run in the order used by AutoFormatRead and AutoFormatWrite, with scale before
    ''' rotation, which is not the field order here.
    ''' </summary>
    Public Structure PointFormat
        Dim VisSta As String
        Dim InsLay As String
        Dim InsCol As String
        Dim PntLay As String
        Dim ElvLay As String
        Dim DesLay As String
        Dim RotAng As Double
        Dim SclFac As Double
    End Structure

    ''' <summary>
    ''' GroupMakeTemp stores this group as "DSPG_TempPointGroup", so GroupNames lists it like any
    ''' other point group and GetGroup can read it.
    ''' </summary>
    Public Const PntGrpTmp As String = "TempPointGroup"

    Private AppUseNam As Boolean = False
    Private PntFmt As Boolean = False
    ''' <summary>
    ''' Public table of point formats keyed by the first column of the auto format file; it is
    ''' filled when a caller passes it to AutoFormatRead.
    ''' </summary>
    Public AutDic As New Dictionary(Of String, PointFormat)
    Private DesReg As Boolean = False
    ''' <summary>
    ''' Replacement table used by FullDescParse, key text to replacement text; the order of its
    ''' entries affects the result because each replacement works on the output of the one before.
    ''' </summary>
    Public DesDic As New Dictionary(Of String, String)

    '''<summary>
    '''Adds points to the drawing</summary>
    '''<param name="PntLst">List of points to be added</param>
    '''<param name="IgnExi">Ignores existing points and overwrites them</param>
    Public Function Add(ByRef PntLst As List(Of SurveyPoint), IgnExi As Boolean, Optional ByVal PntGrp As String = "") As List(Of ObjectId)
        ' Returns only the ObjectIds of block references newly inserted here; points that already
        ' exist and are moved are not in the returned list, although they are grouped. Everything
        ' runs inside the caller's top transaction, which must already be open on the active
        ' drawing. If the point symbol block cannot be loaded, no point is inserted or moved.
        Add = New List(Of ObjectId)
        Dim GrpLst As New List(Of String)


        ' TxtSiz becomes the uniform X, Y and Z scale of every block inserted below, so new point
        ' symbols follow the drawing's text height.
        Dim BlkNam As String = MapDefault.PntSymNam
        Dim TxtSiz As Double = SupExtDatabase.ActDbs.Textsize
        Dim NumFmt As String = "F" & SupExtEditor.Decimals(SupExtEditor.ActEdt).ToString

        Dim PntAtt As List(Of String)
        Dim DesAtt As List(Of String)
        Dim ElvAtt As List(Of String)

        ' Each tag setting is a comma-separated list, so several tag names can mark the number,
        ' description or elevation attribute. List.Contains is case-sensitive; where a tag is
        ' upper-cased before the lookup below, only upper-case entries in the setting can match.
        PntAtt = New List(Of String)((MapDefault.PntAttNam).Split(","c))
        DesAtt = New List(Of String)((MapDefault.PntAttDes).Split(","c))
        ElvAtt = New List(Of String)((MapDefault.PntAttElv).Split(","c))

        ' LoadFromPath has to make the symbol definition available in the block table, because
        ' Blktbl(BlkNam) below depends on it being there.
        If SupExtBlockRec.LoadFromPath(MapDefault.GenPntFol, BlkNam) Then
            Dim AutNum As Integer = 0
            Dim PntOid As New ObjectIdCollection
            Dim PntDic As New Dictionary(Of String, ObjectId)

            ' TopTransaction is the caller's open transaction; new objects are registered with it
            ' and become permanent only when the caller commits.
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim Blktbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(OpenMode.ForRead)

            ' The definition is read once so its attribute definitions can be copied onto every
            ' new insertion in the loop further down.
            Dim Blkstd As BlockTableRecord = Blktbl(BlkNam).GetObject(OpenMode.ForRead, False)

            Dim AttLst As New List(Of AttributeDefinition)
            For Each ObjId As ObjectId In Blkstd
                Dim Entity As Entity = ObjId.GetObject(OpenMode.ForRead)
                If TypeOf (Entity) Is AttributeDefinition Then
                    Dim AttDef As AttributeDefinition = CType(Entity, AttributeDefinition)
                    AttLst.Add(AttDef)
                End If
            Next

            ' First pass: index every point already in model space by its number text, so the
            ' incoming list is merged into the drawing instead of being inserted twice. The third
            ' GetObject argument also opens entities on locked layers.
            For Each PntObj As ObjectId In MdlSpc
                Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead, False, True)
                If TypeOf (Ent) Is BlockReference Then
                    Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                    If BlkRef.AttributeCollection.Count > 0 Then
                        Dim RtrStr As String = ""
                        For Each AttObj As ObjectId In BlkRef.AttributeCollection
                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                            ' Only the first attribute whose tag (exact case) is in the point-name
                            ' list is read; its text is taken as the point number.
                            If PntAtt.Contains(AttRef.Tag) Then
                                RtrStr = AttRef.TextString
                                Exit For
                            End If
                        Next

                        If RtrStr.Length > 0 Then
                            ' When two blocks carry the same number, the first one found keeps the
                            ' index entry and the others are only reported on the command line, so
                            ' later moves in this call reach only that first block.
                            If Not PntDic.ContainsKey(RtrStr) Then
                                PntDic.Add(RtrStr, PntObj)
                                ' Only numeric names drive auto-numbering; for example, existing
                                ' points 3, 17 and A5 leave AutNum at 17.
                                If IsNumeric(RtrStr) Then
                                    AutNum = Math.Max(AutNum, SupExtStrings.ToInteger(RtrStr))
                                End If
                            Else
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Point Number [" & RtrStr & "] Appears Duplicated !!!", True)
                            End If
                        End If
                    End If
                End If
            Next
            ' Next free number: one past the highest numeric point, or 1 when there is none. In
            ' the example above, 17 becomes 18; had SetNext reserved 25, the next line raises it
            ' to 25.
            AutNum = IIf(AutNum = 0, 1, AutNum + 1)
            ' A number reserved by SetNext above that is where the numbering goes on from.
            AutNum = Math.Max(AutNum, NextReserved())

            ' PrvPrg holds the last whole percentage reported, so the progress bar is bumped at
            ' most once per percent rather than once per point.
            Dim PrvPrg As Short = 0
            Dim Counter As Integer = 0
            ' The application name has to be registered in the drawing before XData tagged with it
            ' can be attached to the new blocks below.
            SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Posting: ", 100)
            For Each SvyPnt As SurveyPoint In PntLst
                'Check for "Auto" numbering request
                If SvyPnt.Point = "<Auto>" Then
                    SvyPnt.Point = AutNum.ToString
                    AutNum += 1
                End If


                Dim BlkRef As BlockReference = Nothing
                ' A number not yet in the drawing, and not posted earlier in this list, gets a new
                ' insertion at the point's location on the point's layer, whose id comes from
                ' LayerAdd.
                If Not PntDic.ContainsKey(SvyPnt.Point) Then
                    BlkRef = New BlockReference(SvyPnt.Location, Blktbl(BlkNam))
                    BlkRef.SetDatabaseDefaults()
                    BlkRef.ScaleFactors = New Scale3d(TxtSiz, TxtSiz, TxtSiz)
                    BlkRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, SvyPnt.Layer, -1)
                    MdlSpc.AppendEntity(BlkRef)
                    ' The block must be in model space and registered with the transaction before
                    ' attributes can be appended to it, which is why this comes before the
                    ' attribute loop.
                    Trnsac.AddNewlyCreatedDBObject(BlkRef, True)
                    ' The survey point records the new block's id so later calls such as Update,
                    ' Relocate or SetElevation can reach the block.
                    SvyPnt.ObjectId = BlkRef.ObjectId
                    Add.Add(BlkRef.ObjectId)
                    If Blkstd.HasAttributeDefinitions Then
                        For Each AttDef As AttributeDefinition In AttLst
                            Using AttRef As New AttributeReference
                                AttRef.SetDatabaseDefaults()
                                ' SetAttributeFromBlock copies the definition and places it with
                                ' the insertion's transform, so each attribute sits where the
                                ' definition put it relative to the scaled block.
                                AttRef.SetAttributeFromBlock(AttDef, BlkRef.BlockTransform)
                                BlkRef.AttributeCollection.AppendAttribute(AttRef)
                                Trnsac.AddNewlyCreatedDBObject(AttRef, True)
                            End Using
                        Next
                    End If

                    ' Extended survey data is stored under its own application name, separate from
                    ' the update marker written next.
                    If SvyPnt.Extended IsNot Nothing Then
                        SupExtEntity.SetExtended(BlkRef, SvyPnt.Extended, "DSMW_XDATA")
                    End If

                    'Mark as DSMW
                    Using ResBuf As New ResultBuffer
                        ' Every block inserted here gets this marker in its XData; existing blocks
                        ' that are only moved do not receive it.
                        ResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                        ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "FU1"))
                        BlkRef.XData = ResBuf
                    End Using
                    ' Indexing the new number means a later entry with the same number in this
                    ' same list moves this block instead of inserting a second one.
                    PntDic.Add(SvyPnt.Point, BlkRef.ObjectId)
                ElseIf Not IgnExi Then
                    ' An existing number is moved only when IgnExi is False. With IgnExi True the
                    ' block is left untouched and BlkRef stays Nothing, so its attributes are not
                    ' rewritten and it is not added to the group.
                    BlkRef = Trnsac.GetObject(PntDic(SvyPnt.Point), OpenMode.ForWrite)
                    ' The move is the displacement from the current insertion point to the target,
                    ' applied with TransformBy so the insertion and its attributes move together.
                    Dim Delta As Vector3d = BlkRef.Position.GetVectorTo(SvyPnt.Location)
                    BlkRef.TransformBy(Matrix3d.Displacement(Delta))
                End If

                'At this point we should have a insertion to adjust values
                If BlkRef IsNot Nothing Then
                    If Blkstd.HasAttributeDefinitions Then
                        For Each AttObj As ObjectId In BlkRef.AttributeCollection
                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                            ' Unlike the indexing pass above, the tag is upper-cased here before
                            ' the lookup, so the tag settings need upper-case names for these
                            ' branches to match.
                            If PntAtt.Contains(AttRef.Tag.ToUpper) Then
                                AttRef.TextString = SvyPnt.Point
                            ElseIf DesAtt.Contains(AttRef.Tag.ToUpper) Then
                                AttRef.TextString = SvyPnt.RawDescription
                            ElseIf ElvAtt.Contains(AttRef.Tag.ToUpper) Then
                                ' The elevation attribute is only rewritten when its definition
                                ' carries a field; otherwise its text stays as copied from the
                                ' definition.
                                Dim AttDef As AttributeDefinition = SupExtAttributeRef.Definition(AttRef)
                                If AttDef.HasFields Then
                                    ' The block's id, as text, is what gets bound into the field
                                    ' code below.
                                    Dim BlkRefIdStr As String = SupExtObjectId.AsString(BlkRef.ObjectId)

                                    ' Fields live in the definition's extension dictionary under
                                    ' "ACAD_FIELD", with the text field stored at key "TEXT".
                                    Using ExtDic As DBDictionary = AttDef.ExtensionDictionary.GetObject(OpenMode.ForRead)
                                        Using GrpDic As DBDictionary = ExtDic.GetAt("ACAD_FIELD").GetObject(OpenMode.ForRead)
                                            Using FldObj As Field = GrpDic.GetAt("TEXT").GetObject(OpenMode.ForWrite)
                                                Dim TxtStr As String = FldObj.GetFieldCode
                                                ' The definition's field code holds a "?BlockRefId"
                                                ' placeholder; swapping it for an _ObjId reference
                                                ' to this block ties the attribute's field to this
                                                ' particular insertion instead of to the definition.
                                                TxtStr = TxtStr.Replace("?BlockRefId", "%<\_ObjId " & BlkRefIdStr & ">%")

                                                ' Wrapping the edited code in %< >% makes the
                                                ' attribute text a field expression, evaluated
                                                ' against the referenced block rather than stored as
                                                ' plain text.
                                                AttRef.TextString = "%<" & TxtStr & ">%"
                                                FldObj.Evaluate()
                                            End Using
                                        End Using
                                    End Using

                                End If
                            End If
                            AttRef.Dispose()
                        Next
                    End If

                    ' PntOid gathers every block inserted or moved in this call; it is what goes
                    ' into the point group below.
                    PntOid.Add(BlkRef.ObjectId)
                End If
                BlkRef?.Dispose()

                Counter += 1
                ' Percent done, rounded to a whole number. With 400 points the value changes about
                ' every fourth point, giving roughly 100 bumps whatever the list size. An empty
                ' list never reaches this line, so there is no division by zero.
                Dim PctPrg As Short = CShort(Counter / PntLst.Count * 100)
                If PctPrg <> PrvPrg Then
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    PrvPrg = PctPrg
                End If

            Next
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

            'Need to apply formatting if required
            If PntFmt AndAlso AutDic.Count > 0 Then
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Formatting:", PntOid.Count)
                For Each EntOid As ObjectId In PntOid
                    Dim BlkRef As BlockReference = Trnsac.GetObject(EntOid, OpenMode.ForRead, False, True)
                    Dim AttCol As AttributeCollection = BlkRef.AttributeCollection

                    If AttCol.Count > 0 Then
                        Dim RtrStr As String = ""
                        For Each AttObj As ObjectId In AttCol
                            Using AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                                If DesAtt.Contains(AttRef.Tag) Then
                                    RtrStr = AttRef.TextString
                                    Exit For
                                End If
                            End Using
                        Next

                        'This is the actual desription - see if we have to apply formatting
                        If RtrStr.Length > 0 Then
                            Dim DesLst As New List(Of String)((RtrStr.ToUpper).Split(" "c))
                            For Each KvpObj As KeyValuePair(Of String, PointFormat) In AutDic
                                Dim FndMch As Boolean = False
                                For Each DesTok As String In DesLst
                                    If DesTok Like KvpObj.Key.ToUpper Then
                                        FndMch = True
                                        Exit For
                                    End If
                                Next

                                'Now apply formatting only if keywords found
                                If FndMch Then
                                    With KvpObj.Value
                                        'Set visibility if required
                                        If .VisSta.Length > 0 AndAlso BlkRef.IsDynamicBlock Then
                                            Dim BlkVis As DynamicBlockReferencePropertyCollection = BlkRef.DynamicBlockReferencePropertyCollection
                                            For Each DynPrp As DynamicBlockReferenceProperty In BlkVis
                                                If DynPrp.PropertyName = "Visibility" Then
                                                    DynPrp.Value = KvpObj.Value.VisSta
                                                End If
                                            Next
                                        End If

                                        'Set Insert Layer if required
                                        If .InsLay.Length > 0 Then BlkRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, KvpObj.Value.InsLay, -1)

                                        'Set Insert Color if required
                                        If .InsCol.Length > 0 Then BlkRef.ColorIndex = SupExtColorAcd.String2Index(KvpObj.Value.InsCol)

                                        'Set Scale if required
                                        If .SclFac <> 1 Then
                                            BlkRef.TransformBy(Matrix3d.Scaling(KvpObj.Value.SclFac, BlkRef.Position))
                                        End If

                                        'Set rotation if required
                                        If .RotAng <> 0 Then
                                            If Not SupGenDouble.FuzzEqual(BlkRef.Rotation, SupGenMath.Deg2Rad(KvpObj.Value.RotAng), 0.0001) Then
                                                Dim DltAng As Double = SupGenMath.Deg2Rad(KvpObj.Value.RotAng) - BlkRef.Rotation
                                                BlkRef.TransformBy(Matrix3d.Rotation(DltAng, New Vector3d(0, 0, 1), BlkRef.Position))
                                            End If
                                        End If

                                        'Set the attributes
                                        For Each AttObj As ObjectId In AttCol
                                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                                            If PntAtt.Contains(AttRef.Tag) Then
                                                If .PntLay.Length > 0 Then AttRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, KvpObj.Value.PntLay, -1)
                                            ElseIf ElvAtt.Contains(AttRef.Tag) Then
                                                If .ElvLay.Length > 0 Then AttRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, KvpObj.Value.ElvLay, -1)
                                            ElseIf DesAtt.Contains(AttRef.Tag) Then
                                                If .DesLay.Length > 0 Then AttRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, KvpObj.Value.DesLay, -1)
                                            End If
                                        Next
                                    End With
                                End If
                            Next
                        End If

                    End If
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            End If

            'This is a point group
            If PntGrp.Length > 0 AndAlso PntGrp.ToUpper <> "_ALL POINTS" Then
                ' Point groups are stored in the drawing's group dictionary under the name
                ' prefixed with "DSPG_". Every group routine adds the same prefix, so the prefix
                ' must not change in one place only. The virtual "_All Points" is not stored.
                Dim GrpNam As String = "DSPG_" & PntGrp
                ' A group missing from the dictionary is created as selectable and stored under
                ' the prefixed name; an existing one is opened for write so the new ids can be
                ' added to it.
                Using GrpDic As DBDictionary = Trnsac.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
                    Dim ThsGrp As Group = Nothing
                    If Not GrpDic.Contains(GrpNam) Then
                        ThsGrp = New Group("Added: " & Format(Now, ""), True)
                        GrpDic.SetAt(GrpNam, ThsGrp)
                        Trnsac.AddNewlyCreatedDBObject(ThsGrp, True)
                    Else
                        ThsGrp = CType(Trnsac.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite), Group)
                    End If
                    ' Every inserted or moved point goes into the group; points skipped because
                    ' IgnExi was set are left out.
                    SupExtGroup.AddObjectIds(ThsGrp, PntOid)
                    ThsGrp.Dispose()
                End Using
            End If

        End If

        ' GroupAdd only creates the group when it is still missing, which is the case here when
        ' the symbol block could not be loaded, since the branch above has created it otherwise.
        If PntGrp.Length > 0 AndAlso PntGrp.ToUpper <> "_ALL POINTS" Then
            GroupAdd(PntGrp)
            GroupPointsAdd(PntGrp, GrpLst)
        End If

    End Function

    '''<summary>
    '''Deletes a survey point from the drawing</summary>
    '''<param name="PntOid">ObjectId of the block reference to delete</param>
    Public Sub Delete(PntOid As ObjectId)
        ' The entity is opened for write through the caller's top transaction; Erase marks it
        ' erased, and that is kept when the transaction commits.
        Dim PntEnt As Entity = PntOid.GetObject(OpenMode.ForWrite)
        PntEnt.Erase()
    End Sub

    '''<summary>
    '''Fills the point data grid with the list of points</summary>
    '''<param name="WrkGrd">The DataGridView to be filled</param>
    '''<param name="PntLst">The list of points to fill with</param>
    Public Sub FillGrid(ByRef WrkGrd As DataGridView, ByRef PntLst As List(Of SurveyPoint))
        ' An empty list returns at once and leaves the grid's rows and columns as they were; any
        ' other list rebuilds the grid from scratch with five columns.
        If PntLst.Count > 0 Then
            Dim ColIdxPnt As Integer
            Dim ColIdxNor As Integer
            Dim ColIdxEst As Integer
            Dim ColIdxElv As Integer
            Dim ColIdxDes As Integer
            Dim CurRow As DataGridViewRow

            ' Layout is suspended while columns and rows are rebuilt and resumed at the end, so
            ' the grid lays itself out once instead of after every change.
            WrkGrd.SuspendLayout()
            WrkGrd.Rows.Clear()
            WrkGrd.Columns.Clear()

            'Define and add the columns
            ColIdxPnt = -1
            If AppUseNam Then
                ColIdxPnt = SupExtDataGrid.ColumnAdd(WrkGrd, "Point", GetType(String), 5, "")
            Else
                ColIdxPnt = SupExtDataGrid.ColumnAdd(WrkGrd, "Point", GetType(Integer), 6, "")
            End If
            ' Northing and easting display three decimals and elevation two; the format only
            ' affects display, and the cells keep the full values.
            ColIdxNor = SupExtDataGrid.ColumnAdd(WrkGrd, "Northing", GetType(Double), 6, "0.000")
            ColIdxEst = SupExtDataGrid.ColumnAdd(WrkGrd, "Easting", GetType(Double), 6, "0.000")
            ColIdxElv = SupExtDataGrid.ColumnAdd(WrkGrd, "Elevation", GetType(Double), 6, "0.00")
            ColIdxDes = SupExtDataGrid.ColumnAdd(WrkGrd, "Description", GetType(String), 4, "")


            'Make Description column autosize
            WrkGrd.Columns.Item(ColIdxDes).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            'Load up the grid
            Dim RowIdx As Integer = 0
            ' All rows are created in one call and then filled by index, which keeps RowIdx in
            ' step with the list order.
            WrkGrd.Rows.Add(PntLst.Count)
            For Each SvyPnt As SurveyPoint In PntLst
                CurRow = WrkGrd.Rows.Item(RowIdx)
                ' Each row's Tag carries the block's ObjectId, so a row chosen in the grid can be
                ' traced back to its drawing entity.
                CurRow.Tag = SvyPnt.ObjectId

                'Check point number <integer, string>
                If IsNumeric(SvyPnt.Point) Then
                    ' Numeric names are stored as integers so the Point column sorts 2 before 10;
                    ' other names stay text.
                    CurRow.Cells(ColIdxPnt).Value = SupExtStrings.ToInteger(SvyPnt.Point)
                Else
                    CurRow.Cells(ColIdxPnt).Value = SvyPnt.Point
                End If

                CurRow.Cells(ColIdxNor).Value = SvyPnt.Northing
                CurRow.Cells(ColIdxEst).Value = SvyPnt.Easting
                CurRow.Cells(ColIdxElv).Value = SvyPnt.Elevation
                CurRow.Cells(ColIdxDes).Value = SvyPnt.RawDescription

                RowIdx += 1
            Next

            ' Clearing the current cell leaves no cell selected after loading.
            WrkGrd.CurrentCell = Nothing
            WrkGrd.AutoResizeColumns()
            WrkGrd.ResumeLayout()
        End If
    End Sub

    '''<summary>
    '''Gets all the survey points from the drawing</summary>
    '''<returns>List of survey points in the drawing</returns>
    Public Function GetAll() As List(Of SurveyPoint)
        ' Scans the whole drawing for inserts, keeps those with at least one attribute tag from
        ' the point-name list, converts each through Block2Survey and returns them sorted by
        ' SvyPntComp. A drawing with no inserts gives an empty list.
        GetAll = New List(Of SurveyPoint)

        'Define the selection filter
        Dim PntSelFil As SelectionFilter
        Dim PntTyp As New List(Of TypedValue)
        ' Group code 0 filters on entity type, and "INSERT" is the DXF name for block references,
        ' so only block references are selected.
        PntTyp.Add(New TypedValue(0, "INSERT"))
        PntSelFil = New SelectionFilter(PntTyp.ToArray)

        'Set the join
        Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(PntSelFil)
        ' A selection that finds nothing does not report OK, so the list simply stays empty.
        If SelPts.Status = PromptStatus.OK Then
            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
            For Each ObjId As ObjectId In SelPts.Value.GetObjectIds
                Dim DbjEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
                If TypeOf (DbjEnt) Is BlockReference Then
                    Dim AffFnd As Boolean = False
                    Dim BlkRef As BlockReference = CType(DbjEnt, BlockReference)
                    For Each AttObj As ObjectId In BlkRef.AttributeCollection
                        Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                        ' Tag matching is case-sensitive here; one matching attribute is enough
                        ' for the block to count as a point.
                        If PntAtt.Contains(AttRef.Tag) Then
                            AffFnd = True
                            Exit For
                        End If
                    Next
                    If AffFnd Then GetAll.Add(Block2Survey(CType(DbjEnt, BlockReference)))
                End If
            Next
        End If

        GetAll.Sort(AddressOf SvyPntComp)
    End Function

    '''<summary>
    '''Gets all the survey points that cross (or are within) the extents</summary>
    '''<param name="ChkExt">The extents to check for containment</param>
    '''<returns>List of survey points within the bounds</returns>
    Public Function GetCrossing(ChkExt As Extents3d) As List(Of SurveyPoint)
        ' Same filtering as GetAll, but limited to inserts inside or crossing the rectangle
        ' between the extents' minimum and maximum corners; SelectPoint uses it to find points
        ' near a pick.
        GetCrossing = New List(Of SurveyPoint)

        'Define the selection filter
        Dim PntSelFil As SelectionFilter
        Dim PntTyp As New List(Of TypedValue)
        PntTyp.Add(New TypedValue(0, "INSERT"))
        PntSelFil = New SelectionFilter(PntTyp.ToArray)

        ' Crossing mode also returns blocks that only partly overlap the window, not just those
        ' fully inside it.
        Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.SelectCrossingWindow(ChkExt.MinPoint, ChkExt.MaxPoint, PntSelFil)
        If SelPts.Status = PromptStatus.OK Then
            For Each ObjId As ObjectId In SelPts.Value.GetObjectIds
                Dim DbjEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
                If TypeOf (DbjEnt) Is BlockReference Then
                    Dim AffFnd As Boolean = False
                    Dim BlkRef As BlockReference = CType(DbjEnt, BlockReference)
                    Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
                    For Each AttObj As ObjectId In BlkRef.AttributeCollection
                        Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                        If PntAtt.Contains(AttRef.Tag) Then
                            AffFnd = True
                            Exit For
                        End If
                    Next
                    If AffFnd Then GetCrossing.Add(Block2Survey(CType(DbjEnt, BlockReference)))
                End If
            Next
        End If

        GetCrossing.Sort(AddressOf SvyPntComp)
    End Function

    '''<summary>
    '''Gets a group of survey points from the drawing</summary>
    '''<param name="GrpNam">Name of the group to get</param>
    Public Function GetGroup(GrpNam As String) As List(Of SurveyPoint)
        ' Returns an empty list for an invalid name, every drawing point for "_All Points" in any
        ' letter case, and otherwise the members of the stored group that carry a point tag. A
        ' name with no stored group also gives an empty list.
        GetGroup = New List(Of SurveyPoint)

        If SupExtStrings.IsValid(GrpNam) Then

            'Special case - all drawing points
            If GrpNam.ToUpper = "_ALL POINTS" Then
                GetGroup = GetAll()
            Else
                ' Stored groups carry the "DSPG_" prefix, so a name such as "Boundary" is looked
                ' up as "DSPG_Boundary".
                Dim GrpDicNam As String = "DSPG_" & GrpNam

                Using GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
                    If GrpDic.Contains(GrpDicNam) Then
                        Using ThsGrp As Group = CType(GrpDic.Item(GrpDicNam).GetObject(OpenMode.ForRead), Group)
                            Dim GrpObjLst As ObjectId() = ThsGrp.GetAllEntityIds
                            If GrpObjLst.Length > 0 Then
                                'Get the proper attribute
                                Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList

                                'Now gather all the insertions
                                For Each EntOid In GrpObjLst
                                    ' The class is checked from the id first, so members that are
                                    ' not block references are skipped without being opened.
                                    If EntOid.ObjectClass.Name = "AcDbBlockReference" Then
                                        Using BlkRef As BlockReference = EntOid.GetObject(OpenMode.ForRead)
                                            For Each AttObj As ObjectId In BlkRef.AttributeCollection
                                                Using AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                                                    If PntAtt.Contains(AttRef.Tag) Then
                                                        ' One matching tag is enough; Exit For stops the
                                                        ' attribute loop so each block is added only once.
                                                        GetGroup.Add(Block2Survey(BlkRef))
                                                        Exit For
                                                    End If
                                                End Using
                                            Next
                                        End Using
                                    End If
                                Next
                            End If
                        End Using
                    End If
                End Using

            End If
            ' Sorting applies to both branches, so callers get numeric names first in numeric
            ' order, followed by other names in ordinal order.
            GetGroup.Sort(AddressOf SvyPntComp)
        End If
    End Function

    '''<summary>
    '''Gets a list of survey points</summary>
    '''<param name="NumLst">List of point numbers to check</param>
    '''<returns>List of survey points corresponding to the number list</returns>
    Public Function GetList(NumLst As List(Of String)) As List(Of SurveyPoint)
        ' Every insert in the drawing is converted with Block2Survey and kept only when its point
        ' text appears in NumLst; the result is sorted with SvyPntComp.
        GetList = New List(Of SurveyPoint)

        'Define the selection filter
        Dim PntSelFil As SelectionFilter
        Dim PntTyp As New List(Of TypedValue)
        PntTyp.Add(New TypedValue(0, "INSERT"))
        PntSelFil = New SelectionFilter(PntTyp.ToArray)

        'Set the join
        Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(PntSelFil)

        'Go through each object checking its point number against the list
        If SelPts.Status = PromptStatus.OK Then
            For Each ObjId As ObjectId In SelPts.Value.GetObjectIds
                Dim PntEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
                If TypeOf (PntEnt) Is BlockReference Then
                    Dim BlkRef As BlockReference = CType(PntEnt, BlockReference)
                    Dim SvyPnt As SurveyPoint = Block2Survey(BlkRef)
                    ' List.Contains is an exact, case-sensitive match, so "007" in NumLst will not
                    ' find a point named "7", and "a1" will not find "A1".
                    If NumLst.Contains(SvyPnt.Point) Then GetList.Add(SvyPnt)
                End If
            Next
        End If

        GetList.Sort(AddressOf SvyPntComp)
    End Function

    '''<summary>
    '''Gets the next survey point number</summary>
    '''<returns>Next point number</returns>
    Public Function GetNext() As Integer
        ' Scans model space for the highest numeric point name and returns one more, but never
        ' less than a number reserved with SetNext. With points 3, 17 and A5 and no reservation
        ' the result is 18; with 25 reserved it is 25; an empty drawing with no reservation gives
        ' 1.
        Dim RtrInt As Integer = 1
        Dim MaxNum As Long = 0
        Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
        Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)
        For Each PntObj As ObjectId In MdlSpc
            Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead)
            If TypeOf (Ent) Is BlockReference Then
                Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                If BlkRef.AttributeCollection.Count > 0 Then
                    For Each AttObj As ObjectId In BlkRef.AttributeCollection
                        Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                        ' The tag is upper-cased before the lookup, so only upper-case names in
                        ' the point-tag setting match here.
                        If PntAtt.Contains(AttRef.Tag.ToUpper) Then
                            If IsNumeric(AttRef.TextString) Then MaxNum = Math.Max(MaxNum, CLng(AttRef.TextString))
                        End If
                    Next
                End If
            End If
        Next
        ' Gaps lower down are not reused: with points 1, 2 and 9 the result is 10, not 3.
        RtrInt = MaxNum + 1
        Return Math.Max(RtrInt, NextReserved())
    End Function

    '''<summary>
    '''Gets the number reserved by SetNext (0 when none is)</summary>
    Private Function NextReserved() As Integer
        ' Reads the "PntNext" record that SetNext writes under "MapWorks"; its first value is the
        ' reserved number. With no record the result is 0, which loses to any computed number in
        ' the Math.Max calls of Add and GetNext.
        Dim XrcDat As ResultBuffer = SupExtDatabase.XRecordGet(SupExtDatabase.ActDbs, "MapWorks", "PntNext")
        If XrcDat Is Nothing Then Return 0
        Return CInt(XrcDat.AsArray(0).Value)
    End Function

    '''<summary>
    '''Gets a list of point numbers from the drawing</summary>
    Public Function GetNumbers() As List(Of Integer)
        ' Collects one number for every insert whose Block2Survey result has a valid point name,
        ' converting with ToInteger, and returns them in ascending order.
        GetNumbers = New List(Of Integer)

        'Define the selection filter
        Dim PntSelFil As SelectionFilter
        Dim PntTyp As New List(Of TypedValue)
        PntTyp.Add(New TypedValue(0, "INSERT"))
        PntSelFil = New SelectionFilter(PntTyp.ToArray)

        'Set the join
        Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(PntSelFil)

        'Go through each object collecting the point numbers
        If SelPts.Status = PromptStatus.OK Then
            For Each ObjId As ObjectId In SelPts.Value.GetObjectIds
                Dim PntEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
                If TypeOf (PntEnt) Is BlockReference Then
                    Dim BlkRef As BlockReference = PntEnt
                    Dim SvyPnt As SurveyPoint = Block2Survey(BlkRef)
                    If SupExtStrings.IsValid(SvyPnt.Point) Then GetNumbers.Add(SupExtStrings.ToInteger(SvyPnt.Point))
                End If
            Next
        End If
        GetNumbers.Sort()
    End Function

    '''<summary>
    '''Gets a specific point from the database</summary>
    '''<param name="PntNam">Number of the point</param>
    '''<returns>Survey point object if found, empty point otherwise</returns>
    Public Function GetPoint(PntNam As String) As SurveyPoint
        ' Compares both tag and text in upper case, so "a12" finds a point named "A12". The loop
        ' does not stop at a match, so when several blocks share the name the last one in
        ' model-space order is returned; with no match the result is a new, empty SurveyPoint.
        GetPoint = New SurveyPoint
        Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
        Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)
        For Each PntObj As ObjectId In MdlSpc
            Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead)
            If TypeOf (Ent) Is BlockReference Then
                Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                If BlkRef.AttributeCollection.Count > 0 Then
                    For Each AttObj As ObjectId In BlkRef.AttributeCollection
                        Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                        If PntAtt.Contains(AttRef.Tag.ToUpper) AndAlso AttRef.TextString.ToUpper = PntNam.ToUpper Then GetPoint = Block2Survey(BlkRef)
                    Next
                End If
            End If
        Next
    End Function

    '''<summary>
    '''Gets a dictionary of symbols and counts of them from the database</summary>
    Public Function GetSymbols() As Dictionary(Of String, Integer)
        Dim TemDic As New SortedDictionary(Of String, Integer)

        GetSymbols = New Dictionary(Of String, Integer)
        For Each KvpEnt As KeyValuePair(Of String, Integer) In TemDic
            GetSymbols.Add(KvpEnt.Key, KvpEnt.Value)
        Next
    End Function

    '''<summary>
    '''Relocates a survey point in the database</summary>
    '''<param name="SvyPnt">SurveyPont to be relocated</param>
    Public Function Relocate(ByRef SvyPnt As SurveyPoint) As Boolean
        ' Returns True only when the point's block was moved; an erased block, or one on a locked
        ' layer, is left alone and gives False.
        Relocate = False

        'First check to ensure the layer of the point to bo relocated is not locked
        If Not SvyPnt.ObjectId.IsErased Then
            Dim SvyPntEnt As Entity = SvyPnt.ObjectId.GetObject(OpenMode.ForRead)
            Dim SvePntLay As LayerTableRecord = SvyPntEnt.LayerId.GetObject(OpenMode.ForRead)
            ' An entity on a locked layer cannot be opened for write, so the lock is checked
            ' before the write open is attempted.
            If Not SvePntLay.IsLocked Then
                Dim BlkRef As BlockReference = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
                Try
                    ' The displacement runs from the current insertion point to the target, so the
                    ' block ends exactly on SvyPnt.Location; from (10,5,0) to (12,8,0) the move is
                    ' (2,3,0).
                    Dim Delta As Vector3d = BlkRef.Position.GetVectorTo(SvyPnt.Location)
                    BlkRef.TransformBy(Matrix3d.Displacement(Delta))
                    Relocate = True
                Finally
                    BlkRef?.Dispose()
                End Try
            End If

            SvyPntEnt.Dispose()
        End If
        Return Relocate


    End Function

    '''<summary>
    '''Relocates multiple survey points</summary>
    Public Function Relocate(ByRef PntLst As List(Of SurveyPoint)) As Boolean
        ' Every point is attempted even after one fails, and the combined result is True only when
        ' AllTrue finds that every move succeeded.
        Dim AllPnt As New List(Of Boolean)
        For Each SvyPnt As SurveyPoint In PntLst
            AllPnt.Add(Relocate(SvyPnt))
        Next
        Return SupExtBoolean.AllTrue(AllPnt)
    End Function

    '''<summary>
    '''Prompts the user and gets a new location for a point</summary>
    '''<returns>Structure containing the point click information</returns>
    Public Function SelectPoint(PmtStr As String, BasPnt As Point3d) As PickPoint
        ' Starting from an empty PickPoint means ValPik stays False when the user cancels or types
        ' a name that no point carries.
        SelectPoint = Nothing

        Dim NewLoc As New PromptPointOptions(vbCrLf & PmtStr)
        NewLoc.AllowNone = False
        ' Arbitrary input lets the user type a point name instead of picking; typed text comes
        ' back with Keyword status in StringResult.
        NewLoc.AllowArbitraryInput = True


        'Set BasePoint if available
        If SupExtPoint3d.IsValid(BasPnt) Then
            NewLoc.BasePoint = BasPnt
            NewLoc.UseBasePoint = True
        End If

        Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(NewLoc)
        ' Typed text: search model space for an insert whose point tag matches the text regardless
        ' of case; that block's insertion point and id become the result.
        If PntRes.Status = PromptStatus.Keyword AndAlso PntRes.StringResult.Length > 0 Then
            Dim Fndnum As Boolean = False
            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)
            For Each PntObj As ObjectId In MdlSpc
                Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead)
                If TypeOf (Ent) Is BlockReference Then
                    Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                    If BlkRef.AttributeCollection.Count > 0 Then
                        For Each AttObj As ObjectId In BlkRef.AttributeCollection
                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                            If PntAtt.Contains(AttRef.Tag) AndAlso AttRef.TextString.ToUpper = PntRes.StringResult.ToUpper Then
                                SelectPoint.PntNam = PntRes.StringResult
                                SelectPoint.PntLoc = BlkRef.Position
                                SelectPoint.PntOid = BlkRef.ObjectId
                                SelectPoint.ValPik = True
                                Fndnum = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' The model-space scan ends at the first match, so the first matching block in
                ' model-space order wins.
                If Fndnum Then Exit For
            Next
        ElseIf PntRes.Status = PromptStatus.OK Then
            ' A plain pick is valid even when no point is near; it is named "<Pick>" and has no
            ' ObjectId unless a nearby point replaces it below.
            SelectPoint.PntNam = "<Pick>"
            SelectPoint.PntLoc = PntRes.Value
            SelectPoint.PntOid = ObjectId.Null
            SelectPoint.ValPik = True


            'Now get points crossing at pick
            Dim PikSiz As Double = SupExtEditor.PickSize(SupExtEditor.ActEdt) * 1
            ' The search box is a square of twice the pick size around the pick in X and Y; a pick
            ' at (100,200) with pick size 2 searches from (98,198) to (102,202).
            Dim MinPnt As New Point3d(PntRes.Value.X - PikSiz, PntRes.Value.Y - PikSiz, 0)
            Dim MaxPnt As New Point3d(PntRes.Value.X + PikSiz, PntRes.Value.Y + PikSiz, 0)
            Dim PikExt As New Extents3d(MinPnt, MaxPnt)
            Dim PntLst As List(Of SurveyPoint) = GetCrossing(PikExt)
            If PntLst.Count > 0 Then
                ' Keeps whichever point found in the box lies closest to the pick, snapping the
                ' result to that point's exact location, name and id.
                Dim ClsDst As Double = Double.MaxValue
                For Each SvyPnt As SurveyPoint In PntLst
                    Dim SvyDst As Double = SupGenMath.Distance(PntRes.Value, SvyPnt.Location, False)
                    If SvyDst < ClsDst Then
                        SelectPoint.PntLoc = SvyPnt.Location
                        SelectPoint.PntNam = SvyPnt.Point
                        SelectPoint.PntOid = SvyPnt.ObjectId
                        SelectPoint.ValPik = True
                        ClsDst = SvyDst
                    End If
                Next
            End If
        End If

    End Function

    '''<summary>
    '''Gets a list of survey points based upon user input</summary>
    '''<param name="SubOpt">Optional, keyword sub-option that can be specified in the input</param>
    Public Function SelectPoints(Optional SubOpt As String = "") As List(Of SurveyPoint)
        ' Offers five ways to choose points, asked on the command line unless SubOpt names one:
        ' All (every point in model space), Drawing (user selection), Group (typed group name),
        ' Numbers (numeric range) and Select (group from a list). SubOpt must match a keyword's
        ' case exactly, and an unknown option or cancelled prompt gives an empty list.
        SelectPoints = New List(Of SurveyPoint)

        'If no sub-option specified, prompt user as to method
        If SubOpt = "" Then
            Dim SelOpt As New PromptKeywordOptions(vbCrLf & "DS> Select Points:")
            SelOpt.Keywords.Add("All")
            SelOpt.Keywords.Add("Drawing")
            SelOpt.Keywords.Add("Group")
            SelOpt.Keywords.Add("Numbers")
            SelOpt.Keywords.Add("Select")
            SelOpt.Keywords.Default = "Drawing"
            Dim SelRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(SelOpt)
            ' A chosen keyword comes back as the string result; on cancel SubOpt stays empty and
            ' no case below matches.
            If SelRes.Status = PromptStatus.OK Or SelRes.Status = PromptStatus.Keyword Then
                SubOpt = SelRes.StringResult
            End If
        End If

        Dim DocObj As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim DbsObj As Teigha.DatabaseServices.Database = DocObj.Database
        ' This routine starts its own transaction on the active document, so the object reads in
        ' every case below work without one from the caller.
        Using Trnsac As Transaction = DbsObj.TransactionManager.StartTransaction
            Select Case SubOpt
                Case "All"
                    Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
                    Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)

                    For Each PntObj As ObjectId In MdlSpc
                        Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead)
                        If TypeOf (Ent) Is BlockReference Then
                            Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                            If BlkRef.AttributeCollection.Count > 0 Then
                                For Each AttObj As ObjectId In BlkRef.AttributeCollection
                                    Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                                    If PntAtt.Contains(AttRef.Tag) Then
                                        SelectPoints.Add(Block2Survey(BlkRef))
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next


                Case "Drawing"
                    'Define the selection filter
                    Dim PntSelFil As SelectionFilter
                    Dim PntTyp As New List(Of TypedValue)
                    PntTyp.Add(New TypedValue(0, "INSERT"))
                    PntSelFil = New SelectionFilter(PntTyp.ToArray)

                    ' The user picks inserts; each is converted and kept only when Block2Survey
                    ' found a point name, so unrelated blocks in the selection are dropped.
                    Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(PntSelFil)
                    If SelPts.Status = PromptStatus.OK Then
                        For Each SelId As ObjectId In SelPts.Value.GetObjectIds
                            Dim PntRef As BlockReference = Trnsac.GetObject(SelId, OpenMode.ForRead)
                            Dim SurPnt As SurveyPoint = Block2Survey(PntRef)
                            If SurPnt.IsValid Then SelectPoints.Add(SurPnt)
                        Next
                    End If

                Case "Group"
                    'What group do we need
                    Dim GrpOpt As New PromptStringOptions(vbCrLf & "DS> Group Name:")
                    GrpOpt.AllowSpaces = True
                    Dim GrpRes As PromptResult = SupExtEditor.ActEdt.GetString(GrpOpt)
                    If GrpRes.Status = PromptStatus.OK Then

                        'Verify the group is valie and exists
                        Dim AvlNam As List(Of String) = GroupNames()
                        ' Only names that GroupNames lists can be read, and that list includes
                        ' "_All Points"; an unknown name leaves the result empty.
                        If SupExtStrings.Contains(AvlNam, GrpRes.StringResult, True) Then
                            SelectPoints = GetGroup(GrpRes.StringResult)
                        End If

                    End If
                    Exit Select

                Case "Numbers"
                    Dim BegOpt As New PromptIntegerOptions(vbCrLf & "DS> Begin Number:")
                    ' Zero and negative values are refused at the prompt, so both ends of the
                    ' range are positive integers.
                    BegOpt.AllowZero = False
                    BegOpt.AllowNegative = False
                    Dim BegInt As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(BegOpt)
                    If BegInt.Status = PromptStatus.OK Then
                        Dim EndOpt As New PromptIntegerOptions(vbCrLf & "DS> Ending Number:")
                        EndOpt.AllowZero = False
                        EndOpt.AllowNegative = False
                        Dim EndInt As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(EndOpt)
                        If EndInt.Status = PromptStatus.OK Then
                            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
                            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForRead)

                            For Each PntObj As ObjectId In MdlSpc
                                Dim Ent As Entity = PntObj.GetObject(OpenMode.ForRead)
                                If TypeOf (Ent) Is BlockReference Then
                                    Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                                    If BlkRef.AttributeCollection.Count > 0 Then
                                        For Each AttObj As ObjectId In BlkRef.AttributeCollection
                                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                                            ' Only numeric point names can fall in the range; a
                                            ' name must pass IsNumeric before ToInteger and
                                            ' Between are applied to it.
                                            If PntAtt.Contains(AttRef.Tag) AndAlso IsNumeric(AttRef.TextString) AndAlso SupExtInteger.Between(SupExtStrings.ToInteger(AttRef.TextString), BegInt.Value, EndInt.Value) Then
                                                SelectPoints.Add(Block2Survey(BlkRef))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                    Exit Select

                Case "Select"
                    'What group do we need
                    Dim NamStr As String = ""
                    Dim AvlNam As List(Of String) = GroupNames()
                    ' GroupNames always includes "_All Points", so a count of one means no stored
                    ' group exists and "_All Points" is chosen without asking.
                    If AvlNam.Count = 1 Then
                        NamStr = AvlNam(0)
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Only one group found, selection automatic !", True)
                    Else
                        Dim GrpDic As New Dictionary(Of String, String)
                        For Each GrpNam As String In GroupNames()
                            ' Each group's description is shown beside its name in the pick list;
                            ' "_All Points" has an empty description.
                            If Not GrpDic.ContainsKey(GrpNam) Then GrpDic.Add(GrpNam, GroupDescGet(GrpNam))
                        Next

                        NamStr = GenSelectMod.SelectItem("Select Group", GrpDic, False)
                    End If
                    ' A cancelled or empty choice leaves the list empty.
                    If SupExtStrings.IsValid(NamStr) Then SelectPoints = GetGroup(NamStr)
                    Exit Select

            End Select
        End Using
        ' Whichever case ran, the result is sorted the same way with SvyPntComp.
        SelectPoints.Sort(AddressOf SvyPntComp)
    End Function

    '''<summary>
    '''Sets the label parameters for a survey point (and updates points)</summary>
    '''<param name="SvyPnt">The survey point to be changed</param>
    '''<param name="NewLoc">The new location for the label</param>
    '''<param name="NewRot">The new rotation for the label</param>
    Public Sub SetLabelParm(SvyPnt As SurveyPoint, NewLoc As Point3d, NewRot As Double)
    End Sub

    '''<summary>
    '''Reserves a specific number in the database</summary>
    '''<param name="SetVal">Number/s to be set</param>
    Public Sub SetNext(SetVal As Integer)
        ' Kept in the drawing, as the projection keeps its code, so GetNext and Add go on from it.
        SupExtDatabase.XRecordSet(SupExtDatabase.ActDbs, "MapWorks", "PntNext", New ResultBuffer(New TypedValue(90, SetVal)))
    End Sub

    '''<summary>
    '''Sets the elevation value for the survey point</summary>
    '''<param name="SvyPnt">Survey point to change elevation for</param>
    '''<param name="NewElv">The new elevation to set to</param>
    Public Sub SetElevation(ByRef SvyPnt As SurveyPoint, NewElv As Double)
        ' Moves the insertion vertically to the new elevation and rewrites the elevation
        ' attribute. For a block at Z 10.5 and NewElv 12.25 the move is (0,0,1.75) and the text
        ' becomes "12.25".
        Dim BlkRef As BlockReference = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)

        'Get the change in elevation needed (in case we add insertion offset in the future)
        Dim CurElv As Double = BlkRef.Position.Z
        Dim ChgVct As New Vector3d(0, 0, NewElv - CurElv)
        BlkRef.TransformBy(Matrix3d.Displacement(ChgVct))

        'Set attribute
        For Each AttObj As ObjectId In BlkRef.AttributeCollection
            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
            Dim ElvAtt As List(Of String) = (MapDefault.PntAttElv).Split(",").ToList
            ' The tag match is case-sensitive, and the text always uses two decimals, whatever
            ' decimal setting the drawing uses elsewhere.
            If ElvAtt.Contains(AttRef.Tag) Then AttRef.TextString = NewElv.ToString("F2")
        Next
    End Sub

    '''<summary>
    '''Sets the rotation of the survey point</summary>
    '''<param name="SvyPnt">Survey point to be rotated</param>
    '''<param name="NewRot">New rotation angle in radians</param>
    Public Sub SetRotation(SvyPnt As SurveyPoint, NewRot As Double)
        ' Rotates about the insertion point around the world Z axis by the difference between
        ' target and current rotation, so the final rotation equals NewRot; going from 0.5 to 2.0
        ' radians turns the block by 1.5.
        Dim VerVct As New Vector3d(0, 0, 1)
        Dim BlkRef As BlockReference = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
        Dim DltAng As Double = NewRot - BlkRef.Rotation

        BlkRef.TransformBy(Matrix3d.Rotation(DltAng, VerVct, BlkRef.Position))
    End Sub

    '''<summary>
    '''Sets the scale of the survey points</summary>
    '''<param name="PntLst">Survey points to be scaled</param>
    '''<param name="NewScl">New scale factor</param>
    Public Function SetScale(ByRef PntLst As List(Of SurveyPoint), NewScl As Double) As Boolean
        ' Scales each block about its own insertion point by NewScl divided by the Average of its
        ' current scale factors; a block at 2,2,2 asked for 5 is scaled by 2.5 and ends at 5,5,5.
        ' Uniform scaling keeps uneven factors in proportion. Returns True once every block has
        ' been processed.
        SetScale = False

        For Each SvyPnt As SurveyPoint In PntLst
            Dim BlkRef As BlockReference = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
            Dim DltAvg As Double = NewScl / SupExtScale3d.Average(BlkRef.ScaleFactors)
            BlkRef.TransformBy(Matrix3d.Scaling(DltAvg, BlkRef.Position))
        Next

        Return True
    End Function

    '''<summary>
    '''Updates point in drawing with any changes</summary>
    '''<param name="SvyPnt">The survey point to be updated</param>
    Public Sub Update(SvyPnt As SurveyPoint)
        ' Pushes a SurveyPoint's location, number and description back to its block: the insertion
        ' moves to Location, the number and description attributes get new text, and extended data
        ' is rewritten only when the point carries some. The elevation attribute is not touched
        ' here.
        Dim BlkRef As BlockReference = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)

        'Attributes
        Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
        Dim DesAtt As List(Of String) = (MapDefault.PntAttDes).Split(",").ToList
        Dim ElvAtt As List(Of String) = (MapDefault.PntAttElv).Split(",").ToList

        'Update the position
        Dim Delta As Vector3d = BlkRef.Position.GetVectorTo(SvyPnt.Location)
        BlkRef.TransformBy(Matrix3d.Displacement(Delta))

        'Update the attributes
        For Each AttObj As ObjectId In BlkRef.AttributeCollection
            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
            ' Tags are upper-cased before the lookup, so only upper-case names in the tag settings
            ' match in this loop.
            If PntAtt.Contains(AttRef.Tag.ToUpper) Then
                AttRef.TextString = SvyPnt.Point
            ElseIf DesAtt.Contains(AttRef.Tag.ToUpper) Then
                AttRef.TextString = SvyPnt.RawDescription
            End If
        Next

        'Update Extended Data if required
        If SvyPnt.Extended IsNot Nothing AndAlso SvyPnt.Extended.Count > 0 Then
            SupExtEntity.SetExtended(BlkRef, SvyPnt.Extended, "DSMW_XDATA")
        End If
        SupExtEntity.Update(BlkRef)
    End Sub

    '''<summary>
    '''Updates list of points with any changes</summary>
    '''<param name="PntLst">List of survey points tp be updated</param>
    Public Function Update(ByRef PntLst As List(Of SurveyPoint)) As Boolean
        ' Updates each point in list order and returns True once all are done; an exception from
        ' any single update stops the remaining ones.
        Update = True
        For Each SvyPnt As SurveyPoint In PntLst
            Update(SvyPnt)
        Next
    End Function

    '''<summary>
    '''Reads the auto format table from a file into the dictionary</summary>
    '''<param name="UseDic">The usage dictionary</param>
    '''<param name="FilNam">The name of the file to be read from</param>
    Public Function AutoFormatRead(ByRef UseDic As Dictionary(Of String, PointFormat), FilNam As String) As Boolean
        ' Replaces the contents of UseDic with the table in FilNam and returns True; a missing
        ' file returns False and leaves UseDic as it was.
        AutoFormatRead = False
        If IO.File.Exists(FilNam) Then
            UseDic.Clear()
            Using MyRead As New IO.StreamReader(FilNam, System.Text.Encoding.Default)
                ' The first two lines are the title and version lines that AutoFormatWrite writes;
                ' they are skipped without being checked.
                Dim HdrHd1 As String = MyRead.ReadLine
                Dim HdrVer As String = MyRead.ReadLine

                Do While MyRead.Peek >= 0
                    Dim Contents As String = MyRead.ReadLine
                    ' Columns are split on the broken bar: key, visibility, insert layer, insert
                    ' colour, point layer, elevation layer, description layer, scale, rotation. A
                    ' line with fewer than nine columns raises an error when the missing column is
                    ' read.
                    Dim DatLst As List(Of String) = New List(Of String)(Contents.Split("¦"c))
                    ' If a key repeats, the first line keeps it and later lines with that key are
                    ' ignored.
                    If Not UseDic.ContainsKey(DatLst(0)) Then
                        Dim FrmRec As New PointFormat
                        FrmRec.VisSta = DatLst(1)
                        FrmRec.InsLay = DatLst(2)
                        FrmRec.InsCol = DatLst(3)
                        FrmRec.PntLay = DatLst(4)
                        FrmRec.ElvLay = DatLst(5)
                        FrmRec.DesLay = DatLst(6)
                        ' Scale and rotation are parsed with the current culture, matching how
                        ' AutoFormatWrite turned them into text with ToString.
                        FrmRec.SclFac = CDbl(DatLst(7))
                        FrmRec.RotAng = CDbl(DatLst(8))
                        UseDic.Add(DatLst(0), FrmRec)
                    End If
                Loop
                MyRead.Close()
            End Using
            AutoFormatRead = True
        End If

    End Function
    Public Function AutoFormatWrite(UseDic As Dictionary(Of String, PointFormat), FilNam As String) As Boolean
        AutoFormatWrite = False
        ' Overwrites any existing file. A title line and a "1.0" version line come first, then one
        ' line per entry with the nine columns and separators that AutoFormatRead expects.
        Using MyWriter As New IO.StreamWriter(FilNam, False, System.Text.Encoding.Default)
            MyWriter.WriteLine("Auto Format Table")
            MyWriter.WriteLine("1.0")
            For Each KvpObj As KeyValuePair(Of String, PointFormat) In UseDic
                MyWriter.Write(KvpObj.Key)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.VisSta)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.InsLay)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.InsCol)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.PntLay)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.ElvLay)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.DesLay)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.SclFac.ToString)
                MyWriter.Write("¦")
                MyWriter.Write(KvpObj.Value.RotAng.ToString)
                MyWriter.WriteLine()
            Next
            MyWriter.Close()
            AutoFormatWrite = True
        End Using
    End Function

    '''<summary>
    '''Replaces keywords with defined substitutions</summary>
    '''<param name="RawDes">Uncorrected description string</param>
    Public Function FullDescParse(RawDes As String) As String
        ' Returns the description unchanged when the table is empty; otherwise each key is
        ' replaced by its value in turn, each replacement working on the result of the previous
        ' one.
        FullDescParse = RawDes

        If DesDic.Count > 0 Then
            Dim NewDes As String = RawDes
            If Not DesReg Then
                For Each KvpObj As KeyValuePair(Of String, String) In DesDic
                    ' String.Replace is case-sensitive and replaces every occurrence, and entries
                    ' run in the dictionary's enumeration order: with "EP" to "EDGE PAVEMENT"
                    ' followed by "PAVEMENT" to "PVMT", "EP 5" ends up as "EDGE PVMT 5".
                    NewDes = NewDes.Replace(KvpObj.Key, KvpObj.Value)
                Next
            Else
                For Each KvpObj As KeyValuePair(Of String, String) In DesDic
                    NewDes = System.Text.RegularExpressions.Regex.Replace(NewDes, KvpObj.Key, KvpObj.Value, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Next
            End If
            FullDescParse = NewDes
        End If
    End Function
    Public Function FullDescRead(ByRef UseDic As Dictionary(Of String, String), FilNam As String) As Boolean
        ' Same pattern as AutoFormatRead for a two-column table split on "|": two header lines are
        ' skipped, the first occurrence of a key wins, and a missing file returns False without
        ' clearing UseDic. Each data line must contain a "|", and text after a second "|" is
        ' dropped.
        FullDescRead = False
        If IO.File.Exists(FilNam) Then
            UseDic.Clear()
            Using MyRead As New IO.StreamReader(FilNam, System.Text.Encoding.Default)
                Dim HdrHd1 As String = MyRead.ReadLine
                Dim HdrVer As String = MyRead.ReadLine

                Do While MyRead.Peek >= 0
                    Dim Contents As String = MyRead.ReadLine
                    Dim DatLst As List(Of String) = New List(Of String)(Contents.Split("|"c))
                    If Not UseDic.ContainsKey(DatLst(0)) Then UseDic.Add(DatLst(0), DatLst(1))
                Loop
                MyRead.Close()
            End Using
            FullDescRead = True
        End If
    End Function
    Public Function FullDescWrite(UseDic As Dictionary(Of String, String), FilNam As String) As Boolean
        FullDescWrite = False
        ' Writes the title line and dashed line that FullDescRead skips, then one "key|value" line
        ' per entry, overwriting the file; a key or value containing "|" splits differently when
        ' read back.
        Using MyWriter As New IO.StreamWriter(FilNam, False, System.Text.Encoding.Default)
            MyWriter.WriteLine("Description Replacement Table")
            MyWriter.WriteLine("-----------------------------")
            For Each KvpObj As KeyValuePair(Of String, String) In UseDic
                MyWriter.WriteLine(KvpObj.Key & "|" & KvpObj.Value)
            Next
            MyWriter.Close()
            FullDescWrite = True
        End Using
    End Function

    '''<summary>
    '''Adds a group of point definitions in the drawing</summary>
    '''<param name="GrpNam">Name of the group to be added</param>
    Public Function GroupAdd(GrpNam As String) As Boolean
        ' Creates an empty, selectable group under the "DSPG_" prefix and returns True; an
        ' existing group, or the exact name "_All Points", leaves the drawing unchanged and
        ' returns False.
        GroupAdd = False

        If GrpNam <> "_All Points" Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam

            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
            If Not GrpDic.Contains(GrpDicNam) Then
                ' The new group is stored in the dictionary and registered with the caller's
                ' transaction, and it becomes permanent when that transaction commits.
                Using NewGrp As New Group("", True)
                    GrpDic.SetAt(GrpDicNam, NewGrp)
                    Trnsac.AddNewlyCreatedDBObject(NewGrp, True)
                    GroupAdd = True
                End Using
            End If
        End If
    End Function

    '''<summary>
    '''Copies a group of point definitions in the drawing</summary>
    '''<param name="SrcNam">Name of the group to be copied</param>
    '''<param name="NewNam">New group name (copy name)</param>
    Public Function GroupCopy(SrcNam As String, NewNam As String) As Boolean
        ' Creates a new group with the source group's description, selectable setting and
        ' entities. Nothing happens, and False is returned, when the source is missing or the new
        ' name is already taken.
        GroupCopy = False

        Dim GrpOldNam As String = "DSPG_" & SrcNam
        Dim GrpNewNam As String = "DSPG_" & NewNam

        Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
        If GrpDic.Contains(GrpOldNam) AndAlso Not GrpDic.Contains(GrpNewNam) Then
            Dim SrcGrp As Group = CType(GrpDic.Item(GrpOldNam).GetObject(OpenMode.ForWrite), Group)
            Using NewGrp As New Group(SrcGrp.Description, SrcGrp.Selectable)

                GrpDic.SetAt(GrpNewNam, NewGrp)
                Trnsac.AddNewlyCreatedDBObject(NewGrp, True)

                'Populate the new group
                For Each EntOid As ObjectId In SrcGrp.GetAllEntityIds
                    NewGrp.Append(EntOid)
                Next

                GroupCopy = True
            End Using

        End If
    End Function

    '''<summary>
    '''Deletes a group of point definition from the drawing</summary>
    '''<param name="GrpNam">Name of the group to be deleted</param>
    Public Function GroupDelete(GrpNam As String) As Boolean
        ' Erases only the group object; the points it listed stay in the drawing. "_All Points"
        ' and names with no stored group return False.
        GroupDelete = False
        If GrpNam <> "_All Points" Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim GrpDic As DBDictionary = Trnsac.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForWrite)
                ThsGrp.Erase()
                GroupDelete = True
            End If
        End If
    End Function

    '''<summary>
    '''Gets the description of the point group (survey points)</summary>
    '''<param name="GrpNam">Name of the group to get the description from</param>
    '''<returns>Group description</returns>
    Public Function GroupDescGet(GrpNam As String) As String
        ' Returns an empty string for "_All Points" or for a name with no stored group.
        GroupDescGet = ""

        If GrpNam <> "_All Points" Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim GrpDic As DBDictionary = Trnsac.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForRead)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForRead)
                GroupDescGet = ThsGrp.Description
            End If
        End If

    End Function

    '''<summary>
    '''Replaces the description of the point group (survey points)</summary>
    '''<param name="GrpNam">Name of the group to change the description of</param>
    Public Sub GroupDescSet(GrpNam As String, NewDes As String)
        ' The dictionary only needs to be read; the group itself is opened for write to change its
        ' description. Unknown names and "_All Points" are ignored.
        If GrpNam <> "_All Points" Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim GrpDic As DBDictionary = Trnsac.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForRead)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForWrite)
                ThsGrp.Description = NewDes
            End If
        End If
    End Sub

    '''<summary>
    '''Creates a temporary group from a selection set</summary>
    '''<returns>Boolean indicating success</returns>
    Public Function GroupMakeTemp() As Boolean
        ' Asks the user to select inserts and makes them the whole content of the temporary point
        ' group, creating the group on first use. Earlier members are removed first, so the group
        ' never mixes old and new selections. A cancelled selection returns False.
        GroupMakeTemp = False

        'Define the selection filter
        Dim PntSelFil As SelectionFilter
        Dim PntTyp As New List(Of TypedValue)
        PntTyp.Add(New TypedValue(0, "INSERT"))
        PntSelFil = New SelectionFilter(PntTyp.ToArray)

        'Set the selection
        Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(PntSelFil)

        'Put the selected objects into the temporary group
        If SelPts.Status = PromptStatus.OK Then
            ' The temporary group uses the same "DSPG_" prefix as named groups, so GroupNames
            ' lists it as "TempPointGroup" and GetGroup can read it.
            Dim GrpNam As String = "DSPG_" & PntGrpTmp
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Using GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                If Not GrpDic.Contains(GrpNam) Then
                    Using ThsGrp As New Group("", True)
                        GrpDic.SetAt(GrpNam, ThsGrp)
                        Trnsac.AddNewlyCreatedDBObject(ThsGrp, True)
                        ThsGrp.Append(New ObjectIdCollection(SelPts.Value.GetObjectIds))
                        GroupMakeTemp = True
                    End Using

                Else
                    Dim GrpOid As ObjectId = GrpDic.Item(GrpNam)
                    Using ThsGrp As Group = GrpOid.GetObject(OpenMode.ForWrite)
                        Dim GrpObjLst As ObjectId() = ThsGrp.GetAllEntityIds
                        ' Remove is called only when the group already has members.
                        If GrpObjLst.Length > 0 Then ThsGrp.Remove(New ObjectIdCollection(GrpObjLst))
                        ThsGrp.Append(New ObjectIdCollection(SelPts.Value.GetObjectIds))
                        GroupMakeTemp = True
                    End Using
                End If
            End Using

        End If
    End Function

    '''<summary>
    '''Gets a list of defined group names for found groups in the drawing (that start wirh DSPG_</summary>
    '''<returns>List of group names</returns>
    Public Function GroupNames() As List(Of String)
        ' The list always begins with the virtual "_All Points"; each stored group whose name
        ' starts with "DSPG_" in any case is added with those five characters stripped, a name
        ' repeated after stripping is listed once, and the list is sorted before it is returned.
        GroupNames = New List(Of String)
        GroupNames.Add("_All Points")

        Using GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
            For Each DctEnt As DictionaryEntry In GrpDic
                Using ThsGrp As Group = CType(DctEnt.Value.GetObject(OpenMode.ForRead), Group)
                    Dim GrpNam As String = ThsGrp.Name
                    ' For example, "DSPG_Boundary" and "dspg_Trees" are listed as "Boundary" and
                    ' "Trees".
                    If GrpNam.ToUpper.StartsWith("DSPG_") AndAlso Not GroupNames.Contains(GrpNam.Substring(5)) Then GroupNames.Add(GrpNam.Substring(5))
                End Using
            Next
        End Using
        GroupNames.Sort()
    End Function

    '''<summary>
    '''Adds points to a point group in the drawing</summary>
    '''<param name="GrpNam">Name of the group to be added to</param>
    '''<param name="PntLst">List of points of point group</param>
    Public Sub GroupPointsAdd(GrpNam As String, PntLst As List(Of String))
        ' Appends every model-space point whose number text is in PntLst to an existing group. A
        ' missing group is not created, and an empty list changes nothing.
        If GrpNam <> "_All Points" AndAlso PntLst.Count > 0 Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam

            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim DocDbs As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim GrpDic As DBDictionary = Trnsac.GetObject(DocDbs.GroupDictionaryId, OpenMode.ForRead)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForWrite)
                Dim BlkTbl As BlockTable = DocDbs.BlockTableId.GetObject(OpenMode.ForRead)
                Dim MdlSpc As BlockTableRecord = Trnsac.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead, False)
                Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
                Dim InsLst As New ObjectIdCollection
                For Each PntObj As ObjectId In MdlSpc
                    Dim Ent As Entity = Trnsac.GetObject(PntObj, OpenMode.ForRead)
                    If TypeOf (Ent) Is BlockReference Then
                        Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                        If BlkRef.AttributeCollection.Count > 0 Then
                            Dim RtrStr As String = ""
                            Dim AttCol As AttributeCollection = BlkRef.AttributeCollection
                            For Each AttObj As ObjectId In AttCol
                                Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                                If PntAtt.Contains(AttRef.Tag) Then
                                    RtrStr = AttRef.TextString
                                    ' Matching is by exact text, so "7" and "007" are different
                                    ' points here.
                                    If PntLst.Contains(RtrStr) Then InsLst.Add(PntObj)
                                End If
                            Next
                        End If
                    End If
                Next
                ' All matches are appended in one call after the scan is complete.
                ThsGrp.Append(InsLst)
            End If
        End If
    End Sub

    '''<summary>
    '''Deletes points from the drawing point group</summary>
    '''<param name="GrpNam">Name of the group to delete points from</param>
    '''<param name="PntLst">List of points to be deleted</param>
    Public Sub GroupPointsDelete(GrpNam As String, PntLst As List(Of String))
        ' Only the group's current members are examined; those whose point text is in PntLst are
        ' removed from the group, while the blocks themselves stay in the drawing.
        If GrpNam <> "_All Points" AndAlso PntLst.Count > 0 Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam
            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList

            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim DocDbs As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim GrpDic As DBDictionary = Trnsac.GetObject(DocDbs.GroupDictionaryId, OpenMode.ForRead)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForWrite)
                Dim EntIds As ObjectId() = ThsGrp.GetAllEntityIds

                If EntIds.Length > 0 Then
                    Dim DelLst As New ObjectIdCollection
                    For Each EntOid In EntIds
                        Dim PntEnt As Entity = Trnsac.GetObject(EntOid, OpenMode.ForRead)
                        If TypeOf (PntEnt) Is BlockReference Then
                            Dim BlkRef As BlockReference = CType(PntEnt, BlockReference)
                            If BlkRef.AttributeCollection.Count > 0 Then
                                Dim AttCol As AttributeCollection = BlkRef.AttributeCollection
                                For Each AttObj As ObjectId In AttCol
                                    Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                                    If PntAtt.Contains(AttRef.Tag) AndAlso PntLst.Contains(AttRef.TextString) Then DelLst.Add(EntOid)
                                Next
                            End If
                        End If
                    Next

                    ThsGrp.Remove(DelLst)
                End If
            End If
        End If
    End Sub

    '''<summary>
    '''Sets the points of the point group to the listed points</summary>
    '''<param name="GrpNam">Name of group to set points to</param>
    '''<param name="PntLst">List of points</param>
    Public Sub GroupPointsSet(GrpNam As String, PntLst As List(Of String))
        ' Clears the group and refills it with every model-space point whose number is in PntLst;
        ' unlike GroupPointsAdd, an empty list is accepted and leaves the group empty.
        If GrpNam <> "_All Points" Then
            Dim GrpDicNam As String = "DSPG_" & GrpNam
            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList

            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim DocDbs As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim GrpDic As DBDictionary = Trnsac.GetObject(DocDbs.GroupDictionaryId, OpenMode.ForRead)
            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForWrite)
                ' Clearing first makes the membership exactly the listed points instead of adding
                ' them to the old members.
                ThsGrp.Clear()
                Dim BlkTbl As BlockTable = DocDbs.BlockTableId.GetObject(OpenMode.ForRead)
                Dim MdlSpc As BlockTableRecord = Trnsac.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead, False)
                Dim InsLst As New ObjectIdCollection
                For Each PntObj As ObjectId In MdlSpc
                    Dim Ent As Entity = Trnsac.GetObject(PntObj, OpenMode.ForRead)
                    If TypeOf (Ent) Is BlockReference Then
                        Dim BlkRef As BlockReference = CType(Ent, BlockReference)
                        If BlkRef.AttributeCollection.Count > 0 Then
                            Dim RtrStr As String = ""
                            Dim AttCol As AttributeCollection = BlkRef.AttributeCollection
                            For Each AttObj As ObjectId In AttCol
                                Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForWrite)
                                If PntAtt.Contains(AttRef.Tag) Then
                                    RtrStr = AttRef.TextString
                                    If PntLst.Contains(RtrStr) Then InsLst.Add(PntObj)
                                End If
                            Next
                        End If
                    End If
                Next
                ThsGrp.Append(InsLst)
            End If
        End If
    End Sub

    '''<summary>
    '''Gets the range of a point group to the extents of the points</summary>
    '''<param name="GrpNam">Name of the group to get the range</param>
    Public Function GroupRange(GrpNam As String) As String
        ' Describes a group's point numbers as a range string such as "1-3,7". "_All Points"
        ' (exact case) uses every point in the drawing, and any other name uses the stored group's
        ' members; an empty or missing group gives an empty string.
        GroupRange = ""
        If GrpNam = "_All Points" Then
            'Load up on objects
            Dim PntLst As New List(Of String)

            'Define the selection filter
            Dim PntSelFil As SelectionFilter
            Dim PntTyp As New List(Of TypedValue)
            PntTyp.Add(New TypedValue(0, "INSERT"))
            PntSelFil = New SelectionFilter(PntTyp.ToArray)

            'Set the join
            Dim SelPts As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(PntSelFil)
            If SelPts.Status = PromptStatus.OK Then
                Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
                For Each ObjId As ObjectId In SelPts.Value.GetObjectIds
                    Dim DbjEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
                    If TypeOf (DbjEnt) Is BlockReference Then
                        Dim AffFnd As Boolean = False
                        Dim BlkRef As BlockReference = CType(DbjEnt, BlockReference)
                        For Each AttObj As ObjectId In BlkRef.AttributeCollection
                            Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                            If PntAtt.Contains(AttRef.Tag) Then
                                AffFnd = True
                                Exit For
                            End If
                        Next
                        ' Block2Survey supplies the point name of each matching insert.
                        If AffFnd Then PntLst.Add(Block2Survey(CType(DbjEnt, BlockReference)).Point)
                    End If
                Next
                If PntLst.Count > 0 Then GroupRange = RangeString(PntLst)
            End If

        Else
            Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            Dim DocDbs As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim GrpDic As DBDictionary = Trnsac.GetObject(DocDbs.GroupDictionaryId, OpenMode.ForRead)
            Dim PntAtt As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
            Dim GrpDicNam As String = "DSPG_" & GrpNam

            If GrpDic.Contains(GrpDicNam) Then
                Dim ThsGrp As Group = Trnsac.GetObject(GrpDic.Item(GrpDicNam), OpenMode.ForRead)
                Dim EntIds As ObjectId() = ThsGrp.GetAllEntityIds
                If EntIds.Length > 0 Then
                    Dim PntLst As New List(Of String)
                    For Each EntOid In EntIds
                        Dim PntEnt As Entity = Trnsac.GetObject(EntOid, OpenMode.ForRead)
                        If TypeOf (PntEnt) Is BlockReference Then
                            Dim BlkRef As BlockReference = CType(PntEnt, BlockReference)
                            If BlkRef.AttributeCollection.Count > 0 Then
                                Dim AttCol As AttributeCollection = BlkRef.AttributeCollection
                                For Each AttObj As ObjectId In AttCol
                                    Dim AttRef As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                                    If PntAtt.Contains(AttRef.Tag) Then
                                        PntLst.Add(AttRef.TextString)
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' Member point texts are passed on unconverted, and RangeString sorts them
                    ' before building the string.
                    If PntLst.Count > 0 Then GroupRange = RangeString(PntLst)
                End If
            End If
        End If


    End Function

    '''<summary>
    '''Renames a point group in the drawing</summary>
    '''<param name="OldNam">Original name of the group to be renamed</param>
    '''<param name="NewNam">New name of the group</param>
    Public Function GroupRename(OldNam As String, NewNam As String) As Boolean
        ' Renames the group object to the new prefixed name; returns False when the old group is
        ' missing or the new name is already used. "_All Points" has no stored group, so it cannot
        ' be renamed.
        GroupRename = False

        Dim GrpOldNam As String = "DSPG_" & OldNam
        Dim GrpNewNam As String = "DSPG_" & NewNam

        Dim Trnsac As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = Trnsac.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpOldNam) AndAlso Not GrpDic.Contains(GrpNewNam) Then
            Dim ThsGrp As Group = CType(Trnsac.GetObject(GrpDic.Item(GrpOldNam), OpenMode.ForWrite), Group)
            ThsGrp.Name = GrpNewNam
            GroupRename = True
        End If
    End Function

    '''<summary>
    '''Gets a single string with the survey points in range format</summary>
    '''<param name="PntLst">List of survey points</param>
    Public Function RangeString(PntLst As List(Of SurveyPoint)) As String
        ' Numeric names are sorted and folded into runs, then other names follow in sorted order,
        ' all separated by commas: points 5, 1, 2, 3 and B give "1-3,5,B". A Nothing list gives an
        ' empty string.
        RangeString = ""

        If PntLst IsNot Nothing Then
            'Load up the list
            Dim NumLst As New List(Of Integer)
            Dim AlpLst As New List(Of String)

            'Put into appropriate lists
            For Each SurPnt As SurveyPoint In PntLst
                If IsNumeric(SurPnt.Point) Then
                    ' Numeric names are converted through UInteger into the integer list, so "007"
                    ' and "7" both become 7.
                    NumLst.Add(CType(SurPnt.Point, UInteger))
                Else
                    AlpLst.Add(SurPnt.Point)
                End If
            Next
            NumLst.Sort()

            'Now digest the numbers
            Dim NumNam As String = ""
            Dim LstNam As String = ""
            Dim FndRey As Boolean = False
            ' The sorted numbers are walked with the previous one kept in LstNam, and FndRey is
            ' True while inside a run of consecutive values. Duplicates are not merged: 2 followed
            ' by 2 breaks the run and gives "2,2".
            For NumIdx As Integer = 0 To NumLst.Count - 1
                'Get the next name
                NumNam = NumLst(NumIdx)
                If SupExtStrings.IsValid(LstNam) Then
                    'If we have a next number one increment from last then it's
                    'in a range of consecutive values - skip processing
                    If CInt(NumNam) = CInt(LstNam) + 1 Then
                        FndRey = True
                    Else
                        'If not then we have a gap, check to see if we were in a range and finish it
                        If FndRey Then RangeString &= "-" & LstNam
                        RangeString &= "," & NumNam
                        FndRey = False
                    End If
                End If

                'Set the last name to test
                LstNam = NumNam
                ' The first number starts the string; every later number is either appended after
                ' a comma or folded into the current run.
                If RangeString = "" Then RangeString = NumNam
            Next
            ' A run still open at the end is closed with its last value, so 1, 2, 3 end as "1-3".
            If FndRey Then RangeString &= "-" & LstNam

            'Add any alphanumeric items
            If AlpLst.Count > 0 Then
                AlpLst.Sort()
                For Each SurNam As String In AlpLst
                    ' A comma is added only when the string already holds something, so names B
                    ' and A alone give "A,B".
                    RangeString &= IIf(RangeString.Length > 0, ",", "")
                    RangeString &= SurNam
                Next
            End If
        End If

    End Function
    ''' <summary>
    ''' Same output format as the SurveyPoint overload, working on the names directly.
    ''' SortNumericAlpha sorts the caller's list in place, so PntLst comes back reordered. A
    ''' non-numeric name always ends any run in progress: "1", "2", "3", "B" gives "1-3,B".
    ''' </summary>
    Public Function RangeString(PntLst As List(Of String)) As String
        RangeString = ""
        Dim LstNam As String = ""
        Dim NumNam As String = ""
        Dim FndRey As Boolean = False
        SupExtStrings.SortNumericAlpha(PntLst)
        For Each SurNam As String In PntLst

            ' NumNam holds the previous name; the first entry is not compared and just starts the
            ' string.
            If SupExtStrings.IsValid(NumNam) Then
                If IsNumeric(SurNam) Then
                    'If we have a next number one increment from last then it's
                    'in a range of consecutive values - skip processing
                    If CInt(SurNam) = CInt(NumNam) + 1 Then
                        FndRey = True
                    Else
                        'If not then we have a gap, check to see if we were in a range and finish it
                        If FndRey Then RangeString &= "-" & NumNam
                        RangeString &= "," & SurNam
                        FndRey = False
                    End If
                Else
                    If FndRey Then RangeString &= "-" & NumNam
                    RangeString &= "," & SurNam
                    FndRey = False
                End If

            End If

            'Set the last name to test
            NumNam = SurNam
            If RangeString = "" Then RangeString = SurNam
        Next
        If FndRey Then RangeString &= "-" & NumNam
    End Function

    '''<summary>
    '''Creates a list from a range string</summary>
    '''<param name="RngStr">Range string to be converted</param>
    Public Function RangeList(RngStr As String) As List(Of String)
        ' Expands a range string into single names: "1-3,7,A" gives 1, 2, 3, 7 and A, each only
        ' once, sorted by SortNumericAlpha. An invalid string gives an empty list.
        RangeList = New List(Of String)
        If SupExtStrings.IsValid(RngStr) Then
            Dim TmpLst As New List(Of String)
            For Each RngStg As String In Split(RngStr, ",")
                ' A part containing a hyphen is a range; both ends are converted to integers and
                ' expanded only when both are above zero. A reversed range such as "5-3" adds
                ' nothing because the For loop runs zero times.
                If InStr(RngStg, "-") Then
                    Dim SubStr() As String = Split(RngStg, "-")
                    Dim LwrVal As Integer = SubStr(0)
                    Dim UprVal As Integer = SubStr(1)
                    If LwrVal > 0 And UprVal > 0 Then
                        For Idx As Integer = LwrVal To UprVal
                            Dim TxtNum As String = Idx.ToString
                            If Not TmpLst.Contains(TxtNum) Then TmpLst.Add(TxtNum)
                        Next
                    End If
                Else
                    ' Any other part, numeric or not, is kept as written, so " 7" with a leading
                    ' space stays distinct from "7".
                    If Not TmpLst.Contains(RngStg) Then TmpLst.Add(RngStg)
                End If
            Next
            RangeList.AddRange(TmpLst.ToArray)
        End If
        SupExtStrings.SortNumericAlpha(RangeList)
    End Function

    '''<summary>
    '''Gets the survey point from the attributed block reference</summary>
    Public Function Block2Survey(BlkRef As BlockReference) As SurveyPoint
        ' Maps an attributed insert to a SurveyPoint: X becomes Easting, Y Northing and Z
        ' Elevation, and the number and description come from the attributes whose tags are in the
        ' configured lists (exact case). A block without attributes returns a new SurveyPoint with
        ' nothing filled in.
        Block2Survey = New SurveyPoint

        'Does this block have attributes?
        If BlkRef.AttributeCollection.Count > 0 Then
            Block2Survey.Northing = BlkRef.Position.Y
            Block2Survey.Easting = BlkRef.Position.X
            Block2Survey.Elevation = BlkRef.Position.Z
            Block2Survey.ObjectId = BlkRef.ObjectId
            Block2Survey.Layer = BlkRef.Layer

            Dim PntAtp As List(Of String) = (MapDefault.PntAttNam).Split(",").ToList
            Dim DesAtp As List(Of String) = (MapDefault.PntAttDes).Split(",").ToList
            Dim ElvAtp As List(Of String) = (MapDefault.PntAttElv).Split(",").ToList
            For Each AttObj As ObjectId In BlkRef.AttributeCollection
                Using Attr As AttributeReference = AttObj.GetObject(OpenMode.ForRead)
                    ' When several attributes carry a point tag, the last one read wins, since the
                    ' loop does not stop at a match.
                    If PntAtp.Contains(Attr.Tag) Then
                        Block2Survey.Point = Attr.TextString
                    ElseIf DesAtp.Contains(Attr.Tag) Then
                        Block2Survey.RawDescription = Attr.TextString
                    ElseIf ElvAtp.Contains(Attr.Tag) Then
                    End If
                End Using
            Next

            'Get the extended data (if any)
            Block2Survey.Extended = SupExtEntity.GetExtended(BlkRef, "DSMW_XDATA")
            ' IsValid is True when a non-empty point name was found; SelectPoints uses it to drop
            ' unrelated blocks.
            Block2Survey.IsValid = Block2Survey.Point.Length > 0
        End If
    End Function

    '''<summary>
    '''Creates a sorted dictionary of the point list</summary>
    Public Function NameIndex(PntLst As List(Of SurveyPoint)) As SortedDictionary(Of String, Integer)
        ' Maps each point name to its index in PntLst. Numeric names are zero-padded to ten digits
        ' so the sorted dictionary orders them numerically: "42" becomes "0000000042" and sorts
        ' before "0000000100". When two names give the same key, such as "7" and "007", the first
        ' index is kept.
        NameIndex = New SortedDictionary(Of String, Integer)
        For Idx As Integer = 0 To PntLst.Count - 1
            Dim PntNam As String = ""
            If IsNumeric(PntLst(Idx).Point) Then
                PntNam = Format(Val(PntLst(Idx).Point), "0000000000")
            Else
                PntNam = PntLst(Idx).Point
            End If
            If Not NameIndex.ContainsKey(PntNam) Then NameIndex.Add(PntNam, Idx)
        Next
    End Function

    '''<summary>
    '''Compares two survey points</summary>
    '''<param name="PntOne">First survey point</param>
    '''<param name="PntTwo">Second survey point</param>
    Public Function SvyPntComp(PntOne As SurveyPoint, PntTwo As SurveyPoint) As Integer
        ' Puts numeric names before all others and compares two numeric names by integer value, so
        ' "9" comes before "10"; two non-numeric names are compared ordinally, so upper-case
        ' letters sort before lower-case ("B" before "a").
        If IsNumeric(PntOne.Point) AndAlso IsNumeric(PntTwo.Point) Then
            'Both numbers
            If SupExtStrings.ToInteger(PntOne.Point) < SupExtStrings.ToInteger(PntTwo.Point) Then
                Return -1
            ElseIf SupExtStrings.ToInteger(PntOne.Point) > SupExtStrings.ToInteger(PntTwo.Point) Then
                Return 1
            Else
                Return 0
            End If
        ElseIf IsNumeric(PntOne.Point) Then
            Return -1
        ElseIf IsNumeric(PntTwo.Point) Then
            Return 1
        Else
            Return String.CompareOrdinal(PntOne.Point, PntTwo.Point)
        End If
    End Function
End Module
