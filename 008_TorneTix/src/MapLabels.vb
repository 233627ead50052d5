' Map annotation commands for the active BricsCAD drawing. Each public routine prompts the user,
' then places labels, tags, leaders, tables or dimensions in a transaction it starts itself,
' mostly through the private Add helpers, which write into whatever transaction is currently on
' top. Label blocks are loaded from MapDefault.GenDatFol before they are inserted, and they are
' scaled by the drawing's TEXTSIZE. Most labels carry DSMW_UPDATE xdata whose code string (FU1,
' CL1, DD1, SL1, LT1, CT1 and others) marks what they are, and many commands then pass the new ids
' to AppCommand.ObjectUpdate. Segment tags are numbered on from the highest existing tag, which
' LastTagValue finds.
Imports Bricscad
Imports BricsApp = Bricscad.ApplicationServices.Application
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.Runtime

Imports SupExtDatabase = SupportExtensions.SupportDatabase.SupportDatabaseExtensions
Imports SupExtObjectId = SupportExtensions.SupportDatabase.SupportObjectIdExtensions
Imports SupExtBlockRec = SupportExtensions.SupportDatabase.SupportBlocksExtensions
Imports SupExtDimension = SupportExtensions.SupportDatabase.SupportDimensionsExtensions
Imports SupExtEntity = SupportExtensions.SupportDatabase.SupportEntityClassExtensions
Imports SupExtMText = SupportExtensions.SupportDatabase.SupportTextMulExtensions
Imports SupExtBlockRef = SupportExtensions.SupportDatabase.SupportBlockRefExtensions
Imports SupExtAttributeRef = SupportExtensions.SupportDatabase.SupportBlockAttributesExtensions
Imports SupExtTables = SupportExtensions.SupportDatabase.SupportTablesExtensions
Imports SupExtCurve = SupportExtensions.SupportDatabase.SupportCurveClassExtensions
Imports SupExtPoint3d = SupportExtensions.SupportGeometry.SupportPoint3dExtensions
Imports SupExtFigures = SupportExtensions.SupportGeometry.SupportFiguresExtensions
Imports Bricscad.ApplicationServices

Imports SupExtEditProgress = SupportExtensions.SupportEditor.SupportProgressExtensions
Imports SupExtEditor = SupportExtensions.SupportEditor.SupportEditorExtensions

Imports SupExtColor = SupportExtensions.SupportTeigha.SupportColorExtensions
Imports SupExtVectors = SupportExtensions.SupportTeigha.SupportVectorExtensions
Imports SupExtString = SupportExtensions.SupportStrings.SupportStringExtensions
Imports SupExtStrings = SupportExtensions.SupportStrings.SupportStringsExtensions
Imports SupExtList = SupportExtensions.SupportGenerics.SupportListExtensions
Imports SupExtIndexman = SupportExtensions.SupportDataIndexManExtensions
Imports SupExtConvert = SupportExtensions.SupportConvert.SupportSystemTypeExtensions

Imports SupGenMath = TorneTix.My.Supports.GenericMath
Imports SupGenFile = TorneTix.My.Supports.GenericFile
Imports SupGenForms = TorneTix.My.Supports.GenericForms
Imports SupGenPath = TorneTix.My.Supports.GenericFilePath

Imports SupExtDimStyleTableRecord = SupportExtensions.Database.DimStyleTableRecordClassSupportExtensions
Imports SupExtDimStyleTable = SupportExtensions.Database.DimStyleTableClassSupportExtensions

Imports SupExtStatic = TorneTix.My.Supports.SupportExtensions.SupportMapping

Imports SupExtOSMode = TorneTix.My.Supports.SupportExtensions.SupportsOsnapModeExtensions

Imports SupExtProgress = TorneTix.My.Supports.SupportExtensions.SupportsProgressExtensions
Imports SupExtRegistry = TorneTix.My.Supports.SupportExtensions.SupportsRegistryExtensions
Imports SupExtEvaluator = TorneTix.My.Supports.SupportExtensions.SupportsEvaluatorExtensions

''' <summary>
''' Holds no fields: every routine reaches the drawing and editor through SupExtDatabase.ActDbs and
''' SupExtEditor.ActEdt, and its settings through MapDefault, so the commands can run in any order.
''' </summary>
Public Module MapLabels
    ''' <summary>
    ''' Repeatedly asks for a point and inserts a LabCrdBlk reference there, scaled uniformly by
    ''' TEXTSIZE, until the prompt returns anything but OK; with AllowNone set, pressing Enter ends
    ''' the loop quietly. Each insertion commits in its own transaction, so earlier blocks stay if a
    ''' later one fails, and all collected ids are updated together at the end.
    ''' </summary>
    Public Sub CoordBlock()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required block
        Dim CmdSts As Boolean : Dim BlkNam As String = "LabCrdBlk"
        ' The block definition is loaded from the data folder when needed; if that fails, the
        ' command returns before any prompt.
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, BlkNam) = False Then Exit Sub

        'collect inserted blocks
        Dim AllOid As New List(Of ObjectId)

        'get point
        CmdSts = True : Do While CmdSts
            Dim PPtOpt As New PromptPointOptions("" & vbCrLf & "DS> Coordinate Point:")
            PPtOpt.AllowNone = True
            Dim PPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PPtOpt)
            ' A status of None (Enter) or Cancel both end the loop, and the ids collected so far
            ' are still updated below.
            If PPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do
            Using BlkTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' Model space is opened for write so the new reference can be appended; the block
                ' table and definition are only read.
                Dim BlkRcDst As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
                Dim BlkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(0)
                ' The definition's entities are walked so that an AttributeReference can be built
                ' for each AttributeDefinition, since a new BlockReference gets no attributes by
                ' itself.
                Dim BlkRcLay As BlockTableRecord = BlkTbl.Item(BlkNam).GetObject(0, False)
                ' The reference is built from the definition's id; its scale is set before the
                ' attributes are made, because they are placed through BlockTransform.
                Dim BlkRefBox As New BlockReference(PPtRes.Value, BlkTbl.Item(BlkNam))
                BlkRefBox.SetDatabaseDefaults() : BlkRefBox.ScaleFactors = _
                    New Scale3d(SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize)
                BlkRcDst.AppendEntity(BlkRefBox)
                BlkTrans.AddNewlyCreatedDBObject(BlkRefBox, True)
                If BlkRcLay.HasAttributeDefinitions Then
                    For Each AttId As ObjectId In BlkRcLay
                        Dim AttLay As Entity = CType(BlkTrans.GetObject(AttId, 1), Entity)
                        If TypeOf AttLay Is AttributeDefinition Then
                            Dim AttDef As AttributeDefinition = CType(AttLay, AttributeDefinition)

                            'create attribute reference
                            Using AttRef As New AttributeReference()

                                'append the AttributeReference to the block reference
                                AttRef.SetDatabaseDefaults()
                                ' SetAttributeFromBlock positions the attribute through
                                ' BlockTransform, so the reference's position and scale must
                                ' already be final at this point.
                                AttRef.SetAttributeFromBlock(AttDef, BlkRefBox.BlockTransform)
                                BlkRefBox.AttributeCollection.AppendAttribute(AttRef)
                                BlkTrans.AddNewlyCreatedDBObject(AttRef, True)

                                'update attribute text it has a field
                                If AttDef.HasFields = True Then
                                    ' Field attributes are refreshed against the reference's
                                    ' ObjectId, which exists only because the reference was
                                    ' appended and added to the transaction above.
                                    Call SupExtAttributeRef.FieldUpdate(AttRef, BlkRefBox.ObjectId)
                                End If
                            End Using
                        End If
                    Next
                End If

                'update custom property - xdata
                Dim XdtBuf As ResultBuffer : Dim XdtPnt As ResultBuffer
                ' DSMW_UPDATE is registered in the drawing before use, because the database
                ' rejects xdata that names an unregistered application.
                Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")
                XdtBuf = New ResultBuffer : XdtPnt = XdtBuf
                XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                ' FU1 is the same code that AddFigLab writes on its area MText.
                XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "FU1"))
                ' The xdata is set while the new reference is still open for write in this
                ' transaction, and the id is kept for the final update.
                BlkRefBox.XData = XdtBuf : AllOid.Add(BlkRefBox.ObjectId)

                'commit transaction
                BlkTrans.Commit()
            End Using
        Loop

        'update objects
        If AllOid.Count > 0 Then AppCommand.ObjectUpdate(AllOid)

    End Sub
    ''' <summary>
    ''' Labels one arc per pick. Osnaps taken from the pick give the arc's geometry, a second point
    ''' on the arc is computed, and AddCrvSeg inserts the curve label with the nearest point as its
    ''' label position. The loop runs until a selection is not OK; each label is committed and
    ''' updated before the next pick.
    ''' </summary>
    Public Sub CrvLabOne()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required block
        Dim FndPnt As Point3d
        Dim CmdSts As Boolean : Dim BlkNam As String = "LabCrvBlk"
        ' LabCrvBlk must be in the drawing before AddCrvSeg runs, because that helper looks the
        ' block up by name.
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, BlkNam) = False Then Exit Sub
        Dim AroMid, AroEnd As Double : Dim LabOid As ObjectId

        CmdSts = True : Do While CmdSts

            'get object
            Dim PRes As PromptEntityResult
            Dim PEntOpt As New PromptEntityOptions(vbLf & "DS> Select Curve Segment:")
            PEntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
            PRes = SupExtEditor.ActEdt.GetEntity(PEntOpt)
            ' There is no AllowNone here, so Enter or Escape both leave the loop.
            If PRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'get starting angle
            LabOid = ObjectId.Null : FndPnt = Point3d.Origin
            ' Snaps from the pick give the nearest point on the curve, then the centre, the arc
            ' midpoint and an endpoint found from it.
            Dim PntNea As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PRes.PickedPoint, "_nea", True)
            Dim PntCen As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_cen", True)
            Dim PntMid As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_mid", True)
            Dim PntEnd As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_end", True)
            ' IntAng is the angle AngleInt returns for centre, midpoint and end. AroMid is the
            ' midpoint azimuth raised by 360.0, so AroMid - IntAng stays positive whenever IntAng
            ' is under 360.
            Dim IntAng As Double = SupGenMath.AngleInt(PntCen, PntMid, PntEnd)
            AroMid = SupGenMath.Azimuth(PntCen, PntMid) + 360.0
            AroEnd = SupGenMath.Azimuth(PntCen, PntEnd) + 360.0

            'check point order
            Dim Pnt2DLst(2) As Point3d : Pnt2DLst(0) = PntMid : Pnt2DLst(1) = PntEnd : Pnt2DLst(2) = PntCen
            ' Midpoint, end point and centre go to Clockwise in that order, so the winding of this
            ' triangle decides the sign used below.
            Dim Pnt2DAry As New List(Of Point3d)(Pnt2DLst)

            'mirrored label point
            If SupExtPoint3d.Clockwise(Pnt2DAry) = True Then
                ' The point is laid off from the centre at the centre-to-midpoint radius, IntAng
                ' away from the midpoint azimuth. The winding chooses the direction, and the
                ' result becomes the label's start point, with PntEnd as its end.
                FndPnt = SupGenMath.PntPolar(PntCen, AroMid - IntAng, SupGenMath.Distance(PntCen, PntMid, False), Double.MinValue)
            Else
                FndPnt = SupGenMath.PntPolar(PntCen, AroMid + IntAng, SupGenMath.Distance(PntCen, PntMid, False), Double.MinValue)
            End If

            'database transaction
            Using OwnTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                'add curve label
                LabOid = AddCrvSeg(SupExtDatabase.ActDbs.Textsize, FndPnt, PntEnd, PntNea)
                OwnTrans.Commit()
            End Using

            'update arc member
            AppCommand.ObjectUpdate(SupExtObjectId.ToList(LabOid))
        Loop

    End Sub
    ''' <summary>
    ''' Builds the same curve label as CrvLabOne, but the start, end and on-curve label points are
    ''' picked directly. Cancelling any of the three prompts leaves the loop, so a partly entered
    ''' set adds nothing.
    ''' </summary>
    Public Sub CrvLabPik()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required block
        Dim CmdSts As Boolean : Dim BlkNam As String = "LabCrvBlk"
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, BlkNam) = False Then Exit Sub
        ' OSMODE is read before it is changed so that the user's snap settings can be put back
        ' after the loop.
        Dim LabOid As ObjectId : Dim OsmSav As Short = BricsApp.GetSystemVariable("OSMODE")
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Osnap set to EndPoint, MidPoint ...", True)
        ' The value 3 combines the endpoint (1) and midpoint (2) snap bits, as the echoed message
        ' states.
        BricsApp.SetSystemVariable("OSMODE", 3)

        ' Each pass asks for three points in a fixed order, and every label commits in its own
        ' transaction.
        CmdSts = True : Do While CmdSts

            'get starting point
            Dim BPtOpt As New PromptPointOptions(vbCrLf & "DS> Starting Point:")
            Dim BPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(BPtOpt)
            If BPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'get ending point
            Dim EPtOpt As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
            Dim EPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(EPtOpt)
            If EPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'get label point
            Dim LPtOpt As New PromptPointOptions(vbCrLf & "DS> Label Point (On Curve):")
            Dim LPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(LPtOpt)
            If LPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'add label
            LabOid = ObjectId.Null
            Using OwnTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' The start and end points give the label's geometry; the third point is where its
                ' text goes.
                LabOid = AddCrvSeg(SupExtDatabase.ActDbs.Textsize, BPtRes.Value, EPtRes.Value, LPtRes.Value)
                OwnTrans.Commit()
            End Using

            'update arc member
            AppCommand.ObjectUpdate(SupExtObjectId.ToList(LabOid))
        Loop

        'restore Osnap
        BricsApp.SetSystemVariable("OSMODE", OsmSav)

    End Sub
    ''' <summary>
    ''' Dimensions every segment of each selected curve with an aligned dimension in the MapFigDis
    ''' style, which is created on first use. The dimension line point is the segment midpoint, so
    ''' each dimension lies on its own segment with no offset. Everything goes into the current
    ''' space in a single transaction, whereas the other routines write to model space.
    ''' </summary>
    Public Sub DimFigureDist()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'prompt user to select objects
        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Figures ...")
        Dim CurFilter As SelectionFilter
        Dim SelFilter As New List(Of TypedValue)
        ' The filter returns only arcs, lines, multilines and polylines of either kind, and
        ' splines; any other object in the selection window is left out.
        SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
        CurFilter = New SelectionFilter(SelFilter.ToArray)
        Dim CurResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(CurFilter)
        If CurResult.Status <> PromptStatus.OK Then Exit Sub

        'database transaction
        Using BlkTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            'manage dimstyles
            Dim CurDstOid As ObjectId = SupExtDatabase.ActDbs.TextStyleTableId
            ' DIMSCALE is read so that a new style takes the drawing's current dimension scale; an
            ' existing style keeps its own.
            Dim DimSca As Double = BricsApp.GetSystemVariable("DIMSCALE")
            Dim DstTbl As DimStyleTable = BlkTrans.GetObject(SupExtDatabase.ActDbs.DimStyleTableId, 0)
            If DstTbl.Has("MapFigDis") = False Then
                Using DstTblRcd As New DimStyleTableRecord
                    ' The style has no arrowheads and no centre marks, one decimal place,
                    ' dimension and extension lines suppressed on both sides, and text above the
                    ' line (Dimtad 1). Text moves per Dimtmove 2, and it stays aligned with the
                    ' line both inside and outside the extension lines.
                    DstTblRcd.Name = "MapFigDis" : DstTblRcd.Dimasz = 0.0
                    DstTblRcd.Dimcen = 0.0 : DstTblRcd.Dimdec = 1
                    DstTblRcd.Dimsd1 = True : DstTblRcd.Dimsd2 = True
                    DstTblRcd.Dimse1 = True : DstTblRcd.Dimse2 = True
                    DstTblRcd.Dimtad = 1 : DstTblRcd.Dimtmove = 2
                    DstTblRcd.Dimscale = DimSca
                    DstTblRcd.Dimtih = False
                    DstTblRcd.Dimtoh = False
                    ' The table was opened for read, so it is upgraded before Add; this happens
                    ' only on the first run in a drawing.
                    DstTbl.UpgradeOpen()
                    DstTbl.Add(DstTblRcd)
                    BlkTrans.AddNewlyCreatedDBObject(DstTblRcd, True)
                End Using
            End If
            ' This is a second test rather than an Else, so the id is picked up both for a style
            ' that already existed and for one just added.
            If DstTbl.Has("MapFigDis") = True Then
                Dim DimTblRcd As DimStyleTableRecord = BlkTrans.GetObject(DstTbl.Item("MapFigDis"), 0)
                CurDstOid = DimTblRcd.ObjectId
            End If

            'store distances as dimensions
            Dim DwgBlk As BlockTableRecord = BlkTrans.GetObject(SupExtDatabase.ActDbs.CurrentSpaceId, 1)
            ' Each selected object is opened for read only, since only its points are needed.
            For Each CurOid As ObjectId In CurResult.Value.GetObjectIds()
                Dim CurObj As Entity = CurOid.GetObject(0)
                ' The -1.0 argument is passed as is to the Points helper; a result of fewer than
                ' two points produces no dimensions.
                Dim EntPly As List(Of Point3d) = SupExtEntity.Points(CurObj, -1.0)
                Dim PIsClk As Boolean = SupExtPoint3d.Clockwise(EntPly)
                If EntPly.Count > 1 Then

                    'dimension leaders
                    For PtX As Integer = 0 To EntPly.Count - 2
                        Using CurDim As New AlignedDimension
                            CurDim.SetDatabaseDefaults(SupExtDatabase.ActDbs)
                            CurDim.XLine1Point = EntPly(PtX + 0)
                            CurDim.XLine2Point = EntPly(PtX + 1)
                            ' Example: a segment from (0,0) to (10,0) gets its dimension line
                            ' through (5,0), on the segment itself, and with Dimdec 1 it reads
                            ' 10.0.
                            CurDim.DimLinePoint = SupExtPoint3d.HalfWayTo(EntPly(PtX + 0), EntPly(PtX + 1))
                            ' The style is assigned after SetDatabaseDefaults, which would
                            ' otherwise leave the drawing's current dimension style in place.
                            CurDim.DimensionStyle = CurDstOid
                            DwgBlk.AppendEntity(CurDim)
                            BlkTrans.AddNewlyCreatedDBObject(CurDim, True)
                        End Using
                    Next

                End If
            Next

            'commit database transaction
            BlkTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Measures perpendicular offsets from each vertex of the selected objects to each segment of
    ''' one target object, and adds an aligned dimension in the MapPerOfs style from the vertex to
    ''' its foot point. The style is created first, in a separate committed transaction, so it
    ''' already exists when the dimensions look it up by name.
    ''' </summary>
    Public Sub DimPerpOffsets()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'manage dimstyles
        If SupExtDatabase.DimStyleList(False).Contains("MapPerOfs") = False Then
            Using BlkTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' The table is opened for write directly, because this branch always adds a
                ' record.
                Dim DstTbl As DimStyleTable = BlkTrans.GetObject(SupExtDatabase.ActDbs.DimStyleTableId, 1)
                Using DstTblRcd As New DimStyleTableRecord
                    DstTblRcd.Name = "MapPerOfs"
                    DstTblRcd.Dimcen = 0.0 : DstTblRcd.Dimdec = 1
                    DstTblRcd.Dimse1 = True : DstTblRcd.Dimse2 = True
                    DstTblRcd.Dimtmove = 2 : DstTblRcd.Dimscale = BricsApp.GetSystemVariable("DIMSCALE")
                    DstTblRcd.Dimtih = False : DstTblRcd.Dimtoh = False
                    DstTbl.Add(DstTblRcd) : BlkTrans.AddNewlyCreatedDBObject(DstTblRcd, True)
                End Using
                BlkTrans.Commit()
            End Using
        End If

        'get target edge
        Dim PEntOpt As New PromptEntityOptions(vbLf & "DS> Select Target Object:")
        PEntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' If the target pick fails, the routine ends without adding anything; the style made above
        ' stays in the drawing.
        Dim PRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PEntOpt)

        'offset to line ends
        If PRes.Status = PromptStatus.OK Then
            Using BlkTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                'get target coordinates
                Dim CurBlk As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
                Dim EntLin As Entity = PRes.ObjectId.GetObject(0)
                Dim EntPly As List(Of Point3d) = SupExtEntity.Points(EntLin, -1)
                ' A target with fewer than two points has no segment to project onto, so only the
                ' message is shown; the transaction still commits, with nothing added.
                If EntPly.Count > 1 Then

                    'prompt user to select objects
                    SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Objects to Project ...")

                    'find Perp dimensions
                    Dim SelFilter As New List(Of TypedValue)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then
                        For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                            Dim ObjEnt As Entity = ObjId.GetObject(0)
                            Dim ObjLin As List(Of Point3d) = SupExtEntity.Points(ObjEnt, -1)
                            ' Every vertex is projected onto every target segment, so a target of
                            ' n segments and an object of m points can give up to n × m
                            ' dimensions; for example, a 3-segment target and a 4-point line give
                            ' up to 12.
                            For PX As Integer = 0 To (EntPly.Count - 2)
                                Dim B3D As Point3d = EntPly(PX + 0)
                                Dim E3D As Point3d = EntPly(PX + 1)
                                For Each P3D As Point3d In ObjLin
                                    ' PntPerpendicular gives the foot point for P3D with respect
                                    ' to the segment from B3D to E3D, and the dimension runs from
                                    ' the vertex to that foot.
                                    Dim PerP3D As Point3d = SupGenMath.PntPerpendicular(B3D, E3D, P3D)

                                    'check if measurement crosses
                                    Dim DimCrs As Boolean = False
                                    ' An offset is skipped when PntIntDirDir returns 1 against one
                                    ' of the object's own segments, away from the vertex it starts
                                    ' at. Objects with only two points are not checked.
                                    If ObjLin.Count > 2 Then
                                        For EX As Integer = 0 To (ObjLin.Count - 2)
                                            Dim CrsPnt As Point3d
                                            If SupGenMath.PntIntDirDir(P3D, PerP3D, ObjLin(EX + 0), ObjLin(EX + 1), CrsPnt) = 1 AndAlso Not CrsPnt.IsEqualTo(P3D) Then
                                                DimCrs = True : Exit For
                                            End If
                                        Next
                                    End If

                                    'add new aligned dimension
                                    If DimCrs = False Then

                                        'get dimstyleid
                                        Dim DimStl As DimStyleTable = BlkTrans.GetObject(SupExtDatabase.ActDbs.DimStyleTableId, 0)
                                        ' The dimension line point is halfway between the vertex
                                        ' and the foot, so the dimension lies on the measured
                                        ' offset itself.
                                        Dim CutPnt As Point3d = SupExtPoint3d.HalfWayTo(P3D, PerP3D)
                                        Dim ObjDim As New AlignedDimension(P3D, PerP3D, CutPnt, "", SupExtDatabase.ActDbs.Dimstyle)
                                        Using ObjDim
                                            ObjDim.SetDatabaseDefaults()
                                            ' MapPerOfs is found by name, which works because the
                                            ' first step created it in a transaction that was
                                            ' already committed.
                                            Dim MepDst As DimStyleTableRecord = BlkTrans.GetObject(DimStl.Item("MapPerOfs"), 0)
                                            ObjDim.DimensionStyle = MepDst.ObjectId
                                            CurBlk.AppendEntity(ObjDim)
                                            BlkTrans.AddNewlyCreatedDBObject(ObjDim, True)
                                        End Using
                                    End If
                                Next
                            Next
                        Next
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Can't Project To Nodal Objects !!!", True)
                End If
                BlkTrans.Commit()
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Labels straight segments one pick at a time. From the nearest-point, midpoint and endpoint
    ''' snaps the far end is rebuilt, and AddLinSeg inserts the line label between the two ends.
    ''' AllowNone lets Enter end the loop, and any other failed pick ends it too.
    ''' </summary>
    Public Sub DirDisOne()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required block
        Dim FndPnt As Point3d
        Dim CmdSts As Boolean
        ' MapDefault.LblLinBlk names the line label block, so the block loaded here is the one
        ' AddLinSeg inserts.
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, MapDefault.LblLinBlk) = False Then Exit Sub

        CmdSts = True : Do While CmdSts

            'get object
            Dim PRes As PromptEntityResult
            Dim PEntOpt As New PromptEntityOptions(vbLf & "DS> Select Linear Segment:")
            PEntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
            PEntOpt.AllowNone = True
            PRes = SupExtEditor.ActEdt.GetEntity(PEntOpt)
            If PRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'get starting angle
            Dim LinOid As ObjectId = ObjectId.Null
            ' The midpoint and endpoint snaps start from the point on the curve nearest the pick,
            ' not from the raw pick itself.
            Dim PntNea As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PRes.PickedPoint, "_nea", True)
            Dim PntMid As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_mid", True)
            Dim PntEnd As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_end", True)

            'get new point
            FndPnt = SupGenMath.PntPolar(PntEnd, SupGenMath.Azimuth(PntEnd, PntMid), _
                                SupGenMath.Distance(PntEnd, PntMid, False) * 2.0, Double.MinValue)

            'database transaction
            Using OwnTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' FndPnt is laid off from PntEnd toward PntMid at twice their distance, which is
                ' the other end of the segment: with the end at (0,0) and the midpoint at (5,0) it
                ' is (10,0). MapDefault.LblTxtOri decides whether the label's text is reoriented.
                LinOid = AddLinSeg(SupExtDatabase.ActDbs.Textsize, FndPnt, PntEnd, MapDefault.LblTxtOri)
                OwnTrans.Commit()
            End Using

            'update notice
            AppCommand.ObjectUpdate(SupExtObjectId.ToList(LinOid))
        Loop

    End Sub
    ''' <summary>
    ''' Adds line labels between two picked points, repeating until a prompt is not answered with a
    ''' point. OSMODE is set to 9, the endpoint (1) and node (8) bits that the message names, and it
    ''' is restored after the loop.
    ''' </summary>
    Public Sub DirDisTwo()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required block
        Dim CmdSts As Boolean
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, MapDefault.LblLinBlk) = False Then Exit Sub
        Dim OsmSav As Short = BricsApp.GetSystemVariable("OSMODE")
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Osnap set to Node, EndPoint ...", True)
        ' The user's snap settings were saved just above, and they come back only after the loop
        ' ends.
        BricsApp.SetSystemVariable("OSMODE", 9)

        CmdSts = True : Do While CmdSts

            'get starting point
            Dim SPtOpt As New PromptPointOptions(vbCrLf & "DS> Starting Point:")
            SPtOpt.AllowNone = True
            Dim SPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(SPtOpt)
            If SPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'get ending point
            Dim EPtOpt As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
            EPtOpt.AllowNone = True
            Dim EPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(EPtOpt)
            If EPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

            'add label
            Dim LinOid As ObjectId = ObjectId.Null
            Using OwnTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' Both points are used as picked, so the label runs from the first point to the
                ' second.
                LinOid = AddLinSeg(SupExtDatabase.ActDbs.Textsize, SPtRes.Value, EPtRes.Value, MapDefault.LblTxtOri)
                OwnTrans.Commit()
            End Using

            'update notice
            AppCommand.ObjectUpdate(SupExtObjectId.ToList(LinOid))
        Loop

        'return osmode
        BricsApp.SetSystemVariable("OSMODE", OsmSav)

    End Sub
    ''' <summary>
    ''' Draws a two-point leader whose annotation is an MText reading ???, and stores UpdCod in its
    ''' DSMW_UPDATE xdata. UpdCod also chooses the start-point snap: LC1 uses endpoint (1), LS1 uses
    ''' nearest (512), and any other code gives no snap and an empty name in the message. The saved
    ''' OSMODE is restored on every exit path, including both cancelled prompts.
    ''' </summary>
    Public Sub LeaderTools(ByVal UpdCod As String)

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        Dim OsnCmd As String = "" : Dim BegOsn As Integer = 0
        If UpdCod = "LC1" Then
            OsnCmd = "EndPoint" : BegOsn = 1
        ElseIf UpdCod = "LS1" Then
            OsnCmd = "Nearest" : BegOsn = 512
        End If

        'save current osmode
        Dim SavOsm As Integer = BricsApp.GetSystemVariable("OSMODE")
        ' The chosen snap is applied before the start-point prompt, and only that prompt uses it.
        BricsApp.SetSystemVariable("OSMODE", BegOsn)
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Osnap set to " & OsnCmd & " (Starting Point only) ...", True)

        'get leader starting point
        Dim PtoOpt As New PromptPointOptions(vbCrLf & "DS> Leader Start Point:")
        Dim PtoRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PtoOpt)
        If PtoRes.Status <> PromptStatus.OK Then
            BricsApp.SetSystemVariable("OSMODE", SavOsm) : Exit Sub
        End If

        'get leader end point
        BricsApp.SetSystemVariable("OSMODE", 0)
        Dim PtxOpt As New PromptPointOptions(vbCrLf & "DS> Leader End Point:")
        PtxOpt.BasePoint = PtoRes.Value : PtxOpt.UseBasePoint = True
        Dim PtxRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PtxOpt)
        If PtxRes.Status <> PromptStatus.OK Then
            BricsApp.SetSystemVariable("OSMODE", SavOsm) : Exit Sub
        End If

        'add leader
        Dim AllOid As ObjectId = ObjectId.Null
        ' The MText and the leader are created in the same transaction, so a failure leaves
        ' neither of them behind.
        Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            'setup
            Dim CurBlk As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)

            'create default mtext annotation
            Dim MTxOtp As New MText
            MTxOtp.SetDatabaseDefaults() : MTxOtp.Contents = "???"
            ' The text attachment follows the leader's direction. When the end point lies right of
            ' the start, the text hangs to the right with a middle-left attachment; otherwise it
            ' uses middle-right. Either way the location is offset from the end point by half the
            ' text height.
            If PtxRes.Value.X > PtoRes.Value.X Then
                MTxOtp.Attachment = AttachmentPoint.MiddleLeft
                MTxOtp.Location = SupGenMath.PntPolar(PtxRes.Value, 0.0, (MTxOtp.TextHeight * 0.5), _
                                                      Double.MinValue)
            Else
                MTxOtp.Attachment = AttachmentPoint.MiddleRight
                MTxOtp.Location = SupGenMath.PntPolar(PtxRes.Value, Math.PI / 2.0, (MTxOtp.TextHeight * 0.5), _
                                                      Double.MinValue)
            End If
            ' Width 0 gives the MText no wrapping width. The MText is appended before the leader
            ' so that it already has an ObjectId to give as the annotation.
            MTxOtp.Width = 0.0 : CurBlk.AppendEntity(MTxOtp)
            Ts.AddNewlyCreatedDBObject(MTxOtp, True)

            'create default leader
            Dim Ld1Obj As New Leader
            Ld1Obj.SetDatabaseDefaults() : Ld1Obj.Dimscale = SupExtDatabase.ActDbs.Dimscale
            Ld1Obj.AppendVertex(PtoRes.Value) : Ld1Obj.AppendVertex(PtxRes.Value) : Ld1Obj.HasArrowHead = True
            CurBlk.AppendEntity(Ld1Obj) : Ts.AddNewlyCreatedDBObject(Ld1Obj, True)
            ' The annotation is linked only after both objects are in the database, and
            ' EvaluateLeader then recomputes the leader for the attached text.
            Ld1Obj.Annotation = MTxOtp.ObjectId : Ld1Obj.EvaluateLeader()
            AllOid = Ld1Obj.ObjectId

            'add xdata
            Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")
            ' The xdata code is the UpdCod argument itself, so LC1 and LS1 leaders can be told
            ' apart later.
            Dim DtaBuf As New ResultBuffer : Dim DtaPnt As ResultBuffer = DtaBuf
            DtaPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
            DtaPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, UpdCod))
            Ld1Obj.XData = DtaBuf

            'commit transaction
            Ts.Commit()
        End Using

        'update displays
        AppCommand.ObjectUpdate(SupExtObjectId.ToList(AllOid))

        'reset osnaps
        BricsApp.SetSystemVariable("OSMODE", SavOsm)

    End Sub
    ''' <summary>
    ''' Handles one segment tag family, named by TblTyp (C gives curve tables, anything else line
    ''' tables), through a keyword menu of Add, Check, Edit, Find, Renumber, Status and Table. The
    ''' option chosen is stored in the registry and offered as the default next time. The highest
    ''' existing tag number is read before the menu appears, so Add and Status both start from it.
    ''' </summary>
    Public Sub LineCurveTable(ByVal TblTyp As String)

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for required blocks
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, "LabTagBlk") = False Then Exit Sub

        'get starting tag value
        Dim StrVal As String : Dim TagSts As Boolean : Dim ValCnt As Integer
        ' ValCnt starts at the highest tag number of this family in the drawing; Add increases it
        ' before each prompt, so with C7 present the first new tag is C8.
        ValCnt = LastTagValue(TblTyp)

        'show keyword menu
        Dim KWrOpt As New PromptKeywordOptions(vbCrLf & "DS> Option ")
        KWrOpt.Keywords.Add("Add") : KWrOpt.Keywords.Add("Check") : KWrOpt.Keywords.Add("Edit")
        KWrOpt.Keywords.Add("Find") : KWrOpt.Keywords.Add("Renumber") : KWrOpt.Keywords.Add("Status")
        ' The stored option becomes the default keyword, and Add is used when nothing has been
        ' stored yet.
        KWrOpt.Keywords.Add("Table") : KWrOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "AppSegTbl", "PrcOpt", "Add")
        KWrOpt.AllowNone = True : Dim KWrRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KWrOpt)

        'operation
        If KWrRes.Status = PromptStatus.OK Or KWrRes.Status = PromptStatus.None Then
            ' The keyword is saved before it runs, so the same option is offered again next time.
            SupExtRegistry.RegPutValue("MapWorks", "AppSegTbl", "PrcOpt", KWrRes.StringResult)
            Select Case KWrRes.StringResult.ToUpper

                Case "ADD" 'segment tags
                    ' Add repeats until a pick is not OK; the counter has already moved on by
                    ' then, but it is local and the next run computes it again.
                    Do
                        ValCnt = ValCnt + 1

                        'get segment
                        Dim TagOpt As New PromptEntityOptions(vbLf & "DS> Tag [" & TblTyp & ValCnt.ToString & "] Select Segment:")
                        TagOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
                        TagOpt.AllowNone = True
                        Dim TagRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(TagOpt)
                        If TagRes.Status <> PromptStatus.OK Then Exit Do

                        'get label point
                        Dim PikPnt As Point3d = TagRes.PickedPoint
                        ' The tag goes at the midpoint snap found from the point on the segment
                        ' nearest the pick.
                        Dim NeaPnt As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PikPnt, "_nea", True)
                        Dim MidPnt As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, NeaPnt, "_mid", True)

                        'add tag
                        Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            Dim SegOid As ObjectId = TagRes.ObjectId
                            Dim SegEnt As Entity = SegOid.GetObject(0)
                            Dim TagAng As Double = 0.0
                            ' Only Arc and Polyline type names get an angle. An arc uses its chord
                            ' direction, and a polyline uses the vertex pair around the picked
                            ' segment; every other type keeps angle 0.
                            Select Case SupExtStrings.SplitLast(SegEnt.GetType.ToString, "")
                                Case "Arc"
                                    Dim SegArc As Arc = CType(SegEnt, Arc)
                                    TagAng = SupGenMath.AngleMath(SegArc.StartPoint, SegArc.EndPoint)
                                Case "Polyline"
                                    Dim SegPly As List(Of Point3d) = SupExtEntity.Points(SegEnt, 0.0)
                                    ' Segment returns a fractional index for the pick, and floor
                                    ' and ceiling give the vertices on either side; for example,
                                    ' 2.4 selects vertices 2 and 3.
                                    Dim SegIdx As Double = SupExtCurve.Segment(CType(SegEnt, Curve), PikPnt)
                                    Dim SegBeg As Point3d = SegPly(CInt(Math.Floor(SegIdx)))
                                    Dim SegEnd As Point3d = SegPly(CInt(Math.Ceiling(SegIdx)))
                                    TagAng = SupGenMath.AngleMath(SegBeg, SegEnd)
                            End Select

                            'keep text readable
                            If TagAng > Math.PI / 2.0 AndAlso TagAng <= 4.71238898038469 Then TagAng += Math.PI
                            ' The tag text is TblTyp plus the number (for example C8), and its
                            ' xdata code is TblTyp plus T1 (CT1), the same code Objects writes,
                            ' stored together with the segment's handle.
                            AddTagLab(SupExtDatabase.ActDbs.Textsize, MidPnt, TagAng, TblTyp & ValCnt.ToString, TblTyp & "T1", TagRes.ObjectId)
                            Ts.Commit()
                        End Using
                    Loop

                Case "CHECK" 'check for tag errors
                    ' Check walks the selected LabTagBlk inserts and considers only values that
                    ' start with TblTyp. The first tag of each value is remembered, and every
                    ' later tag with the same value is echoed with its position and marked.
                    TagSts = False
                    Dim SelFilter As New List(Of TypedValue)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
                    SelFilter.Add(New TypedValue(CInt(DxfCode.BlockName), "LabTagBlk"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then
                        Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            Dim TagLst As New List(Of String)
                            For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                                Dim BoxRef As BlockReference = ObjId.GetObject(0)
                                Dim AttCol As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BoxRef)
                                If AttCol.ContainsKey("TAGATT") = True Then
                                    StrVal = AttCol.Item("TAGATT")
                                    If StrVal.StartsWith(TblTyp) = True Then
                                        If TagLst.Contains(StrVal) = False Then
                                            TagLst.Add(StrVal)
                                        Else
                                            SupExtEditor.EchoString(SupExtEditor.ActEdt, _
                                                                    "DS> Duplicate Tag [" & StrVal & "] Found " & _
                                                                    SupExtPoint3d.ToStringXYZ(BoxRef.Position, ""), True)
                                            SupExtEditor.GrMarker(BoxRef.Position, 1) : TagSts = True
                                        End If
                                    End If
                                End If
                            Next
                        End Using
                    End If
                    ' This reports only when no duplicate was seen, so a cancelled selection also
                    ' ends with this message.
                    If TagSts = False Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Tag Errors Found in Drawing.", True)

                ' Edit accepts only block references, and it changes a tag only if the reference
                ' has a TAGATT attribute.
                Case "EDIT" 'edit selected tag value
                    Dim TsrOpt As New PromptEntityOptions(vbLf & "DS> Select Tag:")
                    TsrOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
                    TsrOpt.AddAllowedClass(GetType(BlockReference), True)
                    Dim TsrRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(TsrOpt)
                    If TsrRes.Status = PromptStatus.OK Then
                        Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            Dim CurOid As ObjectId = TsrRes.ObjectId
                            Dim CurBln As BlockReference = CurOid.GetObject(0)
                            Dim AttDic As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(CurBln)
                            If AttDic.ContainsKey("TAGATT") = True Then
                                ' The input dialog opens centred on the editor window, filled with
                                ' the current value.
                                Dim CurVal As String = AttDic.Item("TAGATT") : Dim NewVal As String = GenInputMod.InputWindow("Enter the desired tag value:", "MapWorks", CurVal, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt)))
                                ' The value is written back only when the input is valid and
                                ' differs from the current value.
                                If SupExtStrings.IsValid(NewVal) = True And NewVal <> CurVal Then
                                    AttDic.Item("TAGATT") = NewVal
                                    SupExtBlockRef.SetAttributes(CurBln, AttDic)
                                End If
                            End If
                            Ts.Commit()
                        End Using
                    End If

                ' Find compares values without regard to case, stops at the first match, and
                ' centres the view on it while keeping the current VIEWSIZE; its transaction only
                ' reads and is never committed.
                Case "FIND" 'find tag
                    Dim SelFilter As New List(Of TypedValue)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
                    SelFilter.Add(New TypedValue(CInt(DxfCode.BlockName), "LabTagBlk"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then
                        Dim LstOpt As New PromptStringOptions(vbCrLf & "DS> Find TAG Value:")
                        Dim LstRes As PromptResult = SupExtEditor.ActEdt.GetString(LstOpt)
                        If LstRes.Status = PromptStatus.OK Then
                            Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                                    Dim BoxRef As BlockReference = ObjId.GetObject(0)
                                    Dim AttCol As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BoxRef)
                                    If AttCol.ContainsKey("TAGATT") = True Then
                                        If AttCol.Item("TAGATT").ToUpper = LstRes.StringResult.ToUpper Then
                                            SupExtEditor.ZoomCenter(SupExtEditor.ActEdt, BoxRef.Position, BricsApp.GetSystemVariable("VIEWSIZE"))
                                            SupExtEditor.GrMarker(BoxRef.Position, 1) : Exit For
                                        End If
                                    End If
                                Next
                            End Using
                        End If
                    End If

                ' Renumbering follows the order of the selection set, starting at the entered
                ' value (1 by default, with zero and negatives refused). Only tags of this family
                ' are changed and advance the counter: starting at 5 over C3, L2 and C9 gives C5,
                ' leaves L2 alone, and gives C6.
                Case "RENUMBER" 'renumber tags
                    Dim SelFilter As New List(Of TypedValue)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Tags to Renumber ...", True)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
                    SelFilter.Add(New TypedValue(CInt(DxfCode.BlockName), "LabTagBlk"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then
                        Dim IntOpt As New PromptIntegerOptions(vbCrLf & "DS> Starting Number:")
                        IntOpt.DefaultValue = 1 : IntOpt.AllowZero = False : IntOpt.AllowNegative = False
                        Dim IntRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(IntOpt)
                        If IntRes.Status = PromptStatus.OK Then
                            Dim StpVal As Integer = IntRes.Value
                            Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                                    Dim BoxRef As BlockReference = ObjId.GetObject(0)
                                    Dim AttCol As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BoxRef)
                                    If AttCol.ContainsKey("TAGATT") = True Then
                                        If AttCol.Item("TAGATT").StartsWith(TblTyp) = True Then
                                            AttCol.Item("TAGATT") = TblTyp & StpVal.ToString
                                            SupExtBlockRef.SetAttributes(BoxRef, AttCol)
                                            StpVal = StpVal + 1
                                        End If
                                    End If
                                Next
                                Ts.Commit()
                            End Using
                        End If
                    End If

                ' Status shows the value LastTagValue returned at the start of the command, not a
                ' fresh scan.
                Case "STATUS" 'current highest value
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Highest Tag: " & ValCnt.ToString, True)

                ' Table first searches the whole drawing for a table whose DSMW_UPDATE xdata
                ' carries TblTyp plus T1, and it inserts a new one only when none is found.
                Case "TABLE" 'add data tables
                    Dim TblExs As Boolean = False : Dim SelFilter As New List(Of TypedValue)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ACAD_TABLE"))
                    SelFilter.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "DSMW_UPDATE"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then
                        Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                                Dim XdtTyp() As Short = Nothing : Dim XdtVal() As Object = Nothing
                                Dim ObjTbl As Entity = ObjId.GetObject(0)
                                If SupExtEntity.XdataGet(ObjTbl, "DSMW_UPDATE", XdtTyp, XdtVal) = True Then
                                    ' XdtVal(1) is the string after the application name, the same
                                    ' value written into the xdata further below.
                                    If XdtVal(1) = TblTyp & "T1" Then TblExs = True : Exit For
                                End If
                            Next
                        End Using
                    End If

                    'insert table
                    If TblExs = False Then
                        ' A TblTyp of C selects the LabCrvTbl block, and any other value selects
                        ' LabLinTbl.
                        Dim TblNam As String = "Lab" & IIf(TblTyp = "C", "Crv", "Lin") & "Tbl"
                        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, TblNam) = True Then

                            'get insertion point
                            Dim PPtOpt As New PromptPointOptions(vbCrLf & "DS> Table Insertion (Upper Left):")
                            Dim PPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PPtOpt)
                            ' Cancelling the insertion point leaves the loaded table block
                            ' definition in the drawing.
                            If PPtRes.Status <> PromptStatus.OK Then Exit Sub

                            'export to current database
                            Dim TblRef As ObjectId = ObjectId.Null
                            Using BlkTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                'insert blocks
                                Dim BlkRefScl As Double = SupExtDatabase.ActDbs.Textsize
                                Dim BlkRcDst As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
                                Dim BlkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(1)
                                Dim BlkRcLay As BlockTableRecord = BlkTbl.Item(TblNam).GetObject(1, False)
                                Dim BlkRefBox As New BlockReference(PPtRes.Value, BlkTbl.Item(TblNam))
                                BlkRefBox.SetDatabaseDefaults() : BlkRefBox.ScaleFactors = New Scale3d(BlkRefScl, BlkRefScl, BlkRefScl)

                                ' The last object id before the insertion marks where the new
                                ' objects begin, so NewObjectIds can list what the explosion
                                ' creates.
                                Dim PreBof As ObjectId = SupExtDatabase.LastObjectId(SupExtDatabase.ActDbs)
                                BlkRcDst.AppendEntity(BlkRefBox) : BlkTrans.AddNewlyCreatedDBObject(BlkRefBox, True)
                                ' Exploding into owner space copies the block's contents, the
                                ' table among them, into model space; the temporary reference is
                                ' then erased.
                                BlkRefBox.ExplodeToOwnerSpace() : BlkRefBox.Erase()

                                'Clean DataBase From Block Definition Without References
                                Dim TgtOidCol As New ObjectIdCollection() : TgtOidCol.Add(BlkRcLay.ObjectId)
                                ' Purge keeps in the collection only ids that nothing references,
                                ' so a count of 1 means the definition is unused and can be
                                ' erased.
                                SupExtDatabase.ActDbs.Purge(TgtOidCol) : If TgtOidCol.Count = 1 Then BlkRcLay.Erase()

                                Dim TblLst As List(Of ObjectId) = SupExtDatabase.NewObjectIds(SupExtDatabase.ActDbs, PreBof, Nothing)
                                ' Xdata is attached only when exactly one new object appeared;
                                ' with any other count nothing is tagged, TblRef stays null and no
                                ' update runs.
                                If TblLst.Count = 1 Then
                                    TblRef = TblLst(0)
                                    Dim TblEnv As Table = TblRef.GetObject(1)

                                    'register update application in database
                                    Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")
                                    Dim TDtaBuf As New ResultBuffer : Dim TDtaPnt As ResultBuffer = TDtaBuf
                                    TDtaPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                                    TDtaPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, TblTyp & "T1"))
                                    TblEnv.XData = TDtaBuf
                                End If
                                BlkTrans.Commit()
                            End Using

                            'update notice
                            If TblRef.IsValid = True Then
                                AppCommand.ObjectUpdate(SupExtObjectId.ToList(TblRef))
                            End If
                        End If
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Table Already Exists!", True)
                    End If

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Labels every segment of the selected curves in one pass. Long straight segments get line
    ''' labels and long arcs get curve labels, while segments under MapDefault.LblLinMin or
    ''' LblCrvMin get numbered L or C tags that continue from the highest in the drawing. Closed
    ''' objects also get an area label at their centroid. Only the line and curve label ids go to
    ''' ObjectUpdate.
    ''' </summary>
    Public Sub Objects()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'check for databases
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, "LabCrvBlk") = False Then Exit Sub
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, MapDefault.LblLinBlk) = False Then Exit Sub
        ' All three label blocks are loaded up front, because any selected segment may need any of
        ' them.
        If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, "LabTagBlk") = False Then Exit Sub

        'check objects against library and add labels
        Dim MrkLst As New List(Of Point3d) : Dim LinTag, CrvTag As Integer
        ' Both counters are read before this routine's transaction opens, since LastTagValue runs
        ' a transaction of its own.
        CrvTag = LastTagValue("C") : LinTag = LastTagValue("L") : Dim AreTil As Boolean = MapDefault.LblTxtOri
        Dim LabVal, LabHgt As Double : LabHgt = SupExtDatabase.ActDbs.Textsize
        Dim AllOid As New List(Of ObjectId)
        Dim SelFilter As New List(Of TypedValue)
        SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
        Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
        If SelResult.Status = PromptStatus.OK Then

            'loop through selected objects in the groups
            Using DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' One transaction covers every object, so a failure partway through commits
                ' nothing.
                For Each ObjId As ObjectId In SelResult.Value.GetObjectIds

                    'get closed figures
                    Dim CurObj As Entity = ObjId.GetObject(0)
                    Dim EntFig As List(Of Vertex3d) = SupExtFigures.GetData(CurObj)
                    ' Repeating the first vertex makes the segment loop also visit the closing
                    ' segment of a closed figure (one ending on its start has it already).
                    If SupExtEntity.IsClosed(CurObj) = True AndAlso Not Vertex3dList.IsClosed(EntFig) Then EntFig.Add(EntFig(0))

                    'loop through object segments
                    For G2D As Integer = 0 To EntFig.Count - 2
                        ' A bulge of 0 marks a straight segment; otherwise the bulge is the
                        ' tangent of a quarter of the arc's included angle, which the arc branch
                        ' uses.
                        LabVal = EntFig(G2D).Bulge : Dim BegPnt As Point3d = EntFig(G2D + 0).Point : Dim EndPnt As Point3d = EntFig(G2D + 1).Point
                        If EntFig(G2D).Bulge = 0 Then

                            'calculate
                            Dim FndPnt As Point3d = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)
                            ' Label points rounded to 2 decimals are remembered, so an edge shared
                            ' by two selected figures is labelled only once; a straight label and
                            ' an arc label at the same rounded point also block each other.
                            If MrkLst.Contains(SupExtPoint3d.Rounded(FndPnt, 2)) = False Then
                                If SupGenMath.Distance(BegPnt, EndPnt, False) >= MapDefault.LblLinMin Then
                                    AllOid.Add(AddLinSeg(SupExtDatabase.ActDbs.Textsize, BegPnt, EndPnt, MapDefault.LblTxtOri))
                                Else
                                    ' A short segment gets tag L plus the next number, rotated
                                    ' along the segment and carrying LT1 together with the
                                    ' object's handle.
                                    LinTag = LinTag + 1 : AddTagLab(LabHgt, FndPnt, SupGenMath.AngleMath(BegPnt, EndPnt), "L" & LinTag.ToString, "LT1", ObjId)
                                End If
                                MrkLst.Add(SupExtPoint3d.Rounded(FndPnt, 2))
                            End If
                        Else

                            'get arc geometry
                            Dim AroAng As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
                            Dim AroCrd As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
                            Dim AroMid As Point3d = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)

                            'midpoint
                            Dim AroArc As Double = Math.Atan(Math.Abs(LabVal)) * 4.0
                            Dim AroRad As Double = Math.Abs(AroCrd * 0.5 / Math.Sin(Math.Atan(Math.Abs(LabVal)) * 2.0))
                            Dim AroLen As Double = (AroArc * AroRad)
                            Dim ArcPnt2 As Double = (AroRad * (1 - Math.Cos(AroArc / 2)))

                            ' The label point lies one sagitta from the chord midpoint, at right
                            ' angles to the chord; the bulge sign picks 90 or 270 added to the
                            ' chord azimuth.
                            Dim ArcInt As Double = IIf(LabVal > 0.0, AroAng + 90.0, AroAng + 270.0)
                            Dim LabPnt As Point3d = SupGenMath.PntPolar(AroMid, ArcInt, ArcPnt2, Double.MinValue)

                            'calculate
                            If MrkLst.Contains(SupExtPoint3d.Rounded(LabPnt, 2)) = False Then
                                ' The arc length, not the chord, is compared with LblCrvMin, so a
                                ' 15.71-long semicircle over a 10 chord passes a minimum of 12.
                                If AroLen >= MapDefault.LblCrvMin Then
                                    AllOid.Add(AddCrvSeg(SupExtDatabase.ActDbs.Textsize, BegPnt, EndPnt, LabPnt))
                                Else
                                    CrvTag = CrvTag + 1 : AddTagLab(LabHgt, LabPnt, SupGenMath.AngleMath(BegPnt, EndPnt), "C" & CrvTag.ToString, "CT1", ObjId)
                                End If
                                MrkLst.Add(SupExtPoint3d.Rounded(LabPnt, 2))
                            End If
                        End If
                    Next

                    'add closed polyline label
                    If SupExtEntity.IsClosed(CurObj) = True Then
                        ' The text goes at the centroid of the object's points (taken with 0.0),
                        ' and AddFigLab ties it to the object through fields and xdata.
                        Dim FigCen As Point3d = SupExtPoint3d.Centroid(SupExtEntity.Points(CurObj, 0.0), SupExtPoint3d.CentroidMethod.Standard)
                        Call AddFigLab(SupExtDatabase.ActDbs.Textsize, FigCen, ObjId, MapDefault.LblAreTpl)
                    End If
                Next
                DwgTrans.Commit()
            End Using
        End If

        'update
        AppCommand.ObjectUpdate(AllOid)

    End Sub
    ''' <summary>
    ''' Adds only the area label that Objects adds. Each closed selected object gets an AddFigLab
    ''' text at its centroid, and open objects are counted toward a single warning at the end.
    ''' </summary>
    Public Sub PlnLabAdd()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'select figures
        Dim SelFilter As New List(Of TypedValue)
        SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
        Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
        If SelResult.Status = PromptStatus.OK Then

            'loop through selected objects in the groups
            Using DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                'add object closed polyline labels
                Dim IsOpn As Boolean = False
                For Each ObjId As ObjectId In SelResult.Value.GetObjectIds
                    Dim CurObj As Entity = ObjId.GetObject(0)
                    ' The closed test decides everything here; open objects get no label at all.
                    If SupExtEntity.IsClosed(CurObj) = True Then

                        'add closed polyline label
                        Dim FigCen As Point3d = SupExtPoint3d.Centroid(SupExtEntity.Points(CurObj, 0.0), SupExtPoint3d.CentroidMethod.Standard)
                        Call AddFigLab(SupExtDatabase.ActDbs.Textsize, FigCen, ObjId, MapDefault.LblAreTpl)
                    Else
                        IsOpn = True
                    End If
                    CurObj.Dispose()
                Next

                'show feedback
                If IsOpn = True Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> One or more figures were not closed (and not labeled) !!!", True)
                DwgTrans.Commit()
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Slope labels in three modes, chosen from a keyword menu remembered in the registry. All
    ''' labels every straight segment of the selected curves, Points labels between two picked
    ''' points, and Segments labels one picked segment at a time. Each label comes from AddSlpLab,
    ''' which needs an open transaction, so every call runs inside one.
    ''' </summary>
    Public Sub SlopeLabel()

        'set help variable for command
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'show keyword menu
        Dim CmdSts As Boolean : Dim KWrOpt As New PromptKeywordOptions(vbCrLf & "DS> Label ")
        KWrOpt.Keywords.Add("All") : KWrOpt.Keywords.Add("Points") : KWrOpt.Keywords.Add("Segments")
        ' Segments is the default until another option has been stored.
        KWrOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "AppLabSlp", "PrcOpt", "Segments")
        KWrOpt.AllowNone = True : Dim KWrRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KWrOpt)

        'operation
        If KWrRes.Status = PromptStatus.OK Or KWrRes.Status = PromptStatus.None Then
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSlp", "PrcOpt", KWrRes.StringResult)
            Select Case KWrRes.StringResult.ToUpper

                Case "ALL" 'slope to all vertices
                    Dim SelFilter As New List(Of TypedValue)
                    SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
                    Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(New SelectionFilter(SelFilter.ToArray))
                    If SelResult.Status = PromptStatus.OK Then

                        'loop through selected objects in the groups
                        Using DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            ' All objects share one transaction, committed after the last one is
                            ' done.
                            For Each ObjId As ObjectId In SelResult.Value.GetObjectIds

                                'get closed figures
                                Dim CurObj As Entity = ObjId.GetObject(0)
                                Dim EntFig As List(Of Vertex3d) = SupExtFigures.GetData(CurObj)
                                ' A closed figure whose vertex list does not end at its start gets
                                ' the first vertex again, so its closing segment is labelled too.
                                If SupExtEntity.IsClosed(CurObj) = True AndAlso Not Vertex3dList.IsClosed(EntFig) Then EntFig.Add(EntFig(0))

                                'loop through object segments
                                For G2D As Integer = 0 To EntFig.Count - 2
                                    Dim LabVal As Double = EntFig(G2D).Bulge
                                    Dim BegPnt As Point3d = EntFig(G2D + 0).Point
                                    Dim EndPnt As Point3d = EntFig(G2D + 1).Point
                                    ' Arc segments (nonzero bulge) are skipped, so only straight
                                    ' segments get slope labels.
                                    If EntFig(G2D).Bulge = 0 Then

                                        'calculate
                                        Call AddSlpLab(BegPnt, EndPnt, MapDefault.LblSlpTpl)
                                    End If
                                Next
                            Next
                            DwgTrans.Commit()
                        End Using
                    End If

                Case "POINTS" 'slope by points
                    Dim OsmSav As Short = BricsApp.GetSystemVariable("OSMODE")
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Osnap set to Node, Nearest, EndPoint ...", True)
                    ' The value 521 is the nearest (512), node (8) and endpoint (1) snap bits, as
                    ' the message states; OSMODE is put back once the loop ends.
                    BricsApp.SetSystemVariable("OSMODE", 521)

                    CmdSts = True : Do While CmdSts

                        'get starting point
                        Dim SPtOpt As New PromptPointOptions(vbCrLf & "DS> Starting Point:")
                        SPtOpt.AllowNone = True
                        Dim SPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(SPtOpt)
                        If SPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

                        'get ending point
                        Dim EPtOpt As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                        EPtOpt.AllowNone = True
                        Dim EPtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(EPtOpt)
                        If EPtRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

                        'add slope label
                        Using DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                            'expand
                            Call AddSlpLab(SPtRes.Value, EPtRes.Value, MapDefault.LblSlpTpl) : DwgTrans.Commit()
                        End Using

                    Loop

                    'restore Osnap
                    BricsApp.SetSystemVariable("OSMODE", OsmSav)

                Case "SEGMENTS" 'slope by segment
                    ' This mode has no AllowNone, so Enter or Escape both end the loop.
                    CmdSts = True : Do While CmdSts

                        'get object
                        Dim PRes As PromptEntityResult
                        Dim PEntOpt As New PromptEntityOptions(vbLf & "DS> Select Segment:")
                        PEntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
                        PRes = SupExtEditor.ActEdt.GetEntity(PEntOpt)
                        If PRes.Status <> PromptStatus.OK Then CmdSts = False : Exit Do

                        'get starting angle
                        Dim LabOid As ObjectId = ObjectId.Null
                        ' As in DirDisOne, the far end is rebuilt from the endpoint and midpoint
                        ' snaps, so the slope covers the whole picked segment from that end to the
                        ' snapped one.
                        Dim PntNea As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PRes.PickedPoint, "_nea", True)
                        Dim PntMid As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_mid", True)
                        Dim PntEnd As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, PntNea, "_end", True)

                        'get new point
                        Dim FndPnt As Point3d = SupGenMath.PntPolar(PntEnd, SupGenMath.Azimuth(PntEnd, PntMid), _
                                            SupGenMath.Distance(PntEnd, PntMid, False) * 2.0, Double.MinValue)

                        'database transaction
                        Using OwnTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                            'expand
                            Call AddSlpLab(FndPnt, PntEnd, MapDefault.LblSlpTpl)
                            OwnTrans.Commit()
                        End Using
                    Loop

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Inserts one LabCrvBlk label into model space within the caller's top transaction and returns
    ''' its id. A static block is moved to LabPnt. A dynamic block stays at BegPnt and gets Angle,
    ''' Distance and the label offset from BegPnt as properties, plus CL1 xdata: BegPnt (100,200)
    ''' with LabPnt (103,204) gives LabPnt X 3 and LabPnt Y 4.
    ''' </summary>
    Private Function AddCrvSeg(ByVal UseScl As Double, ByVal BegPnt As Point3d, _
                                    ByVal EndPnt As Point3d, ByVal LabPnt As Point3d) As ObjectId

        'add a new arc labels to the current database
        Dim DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim DwgBlkRecLay As BlockTableRecord
        Dim DwgBlkTblDst As BlockTable : Dim DwgBlkRecDst As BlockTableRecord

        'get destination tables
        DwgBlkRecDst = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
        DwgBlkTblDst = SupExtDatabase.ActDbs.BlockTableId.GetObject(0)
        DwgBlkRecLay = DwgBlkTblDst.Item("LabCrvBlk").GetObject(0, False)

        'insert block
        Dim DwgBlkRef As New BlockReference(BegPnt, DwgBlkTblDst.Item("LabCrvBlk"))
        ' IsDynamicBlock is read before the reference is appended, from the definition it points
        ' at.
        If DwgBlkRef.IsDynamicBlock = False Then DwgBlkRef.Position = LabPnt
        DwgBlkRef.SetDatabaseDefaults() : DwgBlkRef.ScaleFactors = New Scale3d(SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize)
        DwgBlkRecDst.AppendEntity(DwgBlkRef) : DwgTrans.AddNewlyCreatedDBObject(DwgBlkRef, True)

        'dynamic block
        If DwgBlkRef.IsDynamicBlock = True Then
            Dim HshVal As New Dictionary(Of String, String)
            ' Angle and distance are taken between the two end points, and the label offsets are
            ' relative to BegPnt, the insertion point of the dynamic block.
            HshVal.Add("Angle", SupGenMath.AngleMath(BegPnt, EndPnt).ToString)
            HshVal.Add("Distance", SupGenMath.Distance(BegPnt, EndPnt, False).ToString)
            HshVal.Add("LabPnt X", (LabPnt.X - BegPnt.X).ToString)
            HshVal.Add("LabPnt Y", (LabPnt.Y - BegPnt.Y).ToString)
            SupExtBlockRef.SetProperties(DwgBlkRef, HshVal)

            'register update application in database
            Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

            'update xdata
            Dim XdtBuf As New ResultBuffer : Dim XdtPnt As ResultBuffer = XdtBuf
            XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
            XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "CL1"))
            DwgBlkRef.UpgradeOpen() : DwgBlkRef.XData = XdtBuf
        End If

        'return values
        AddCrvSeg = DwgBlkRef.ObjectId
    End Function
    ''' <summary>
    ''' Inserts one line label block (MapDefault.LblLinBlk) in the caller's top transaction and
    ''' returns its id. A static block sits at the segment midpoint, rotated along it, with TOPLINE
    ''' and BOTLINE filled from MapDefault's templates and an optional text reorientation. A dynamic
    ''' block sits at BegPnt with Angle, Distance and Visibility properties. In both cases
    ''' attributes are built from the definition and DD1 xdata is attached.
    ''' </summary>
    Private Function AddLinSeg(ByVal UseScl As Double, ByVal BegPnt As Point3d, _
                                    ByVal EndPnt As Point3d, ByVal AttOri As Boolean) As ObjectId

        'add a new line labels to the current database
        Dim DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim DwgBlkRecLay As BlockTableRecord
        Dim DwgBlkTblDst As BlockTable : Dim DwgBlkRecDst As BlockTableRecord

        'get destination tables
        DwgBlkRecDst = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
        DwgBlkTblDst = SupExtDatabase.ActDbs.BlockTableId.GetObject(0)
        DwgBlkRecLay = DwgBlkTblDst.Item(MapDefault.LblLinBlk).GetObject(0, False)

        'insert block
        Dim DwgBlkRef As New BlockReference(BegPnt, DwgBlkTblDst.Item(MapDefault.LblLinBlk))
        DwgBlkRef.SetDatabaseDefaults()
        If DwgBlkRef.IsDynamicBlock = False Then
            ' Example: BegPnt (0,0) and EndPnt (10,0) give position (5,0) and the AngleMath angle
            ' of that direction as rotation.
            DwgBlkRef.Position = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)
            DwgBlkRef.Rotation = SupGenMath.AngleMath(BegPnt, EndPnt)
        End If
        DwgBlkRef.ScaleFactors = New Scale3d(SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize)
        DwgBlkRecDst.AppendEntity(DwgBlkRef) : DwgTrans.AddNewlyCreatedDBObject(DwgBlkRef, True)

        'update attributes
        If DwgBlkRecLay.HasAttributeDefinitions Then
            ' Attributes are created for static and dynamic blocks alike, before either kind is
            ' filled in below.
            For Each AttId As ObjectId In DwgBlkRecLay
                Dim AttLay As Entity = CType(DwgTrans.GetObject(AttId, 1), Entity)
                If TypeOf AttLay Is AttributeDefinition Then
                    Dim AttDef As AttributeDefinition = CType(AttLay, AttributeDefinition)

                    'create attribute reference
                    Using AttRef As New AttributeReference()

                        'append the AttributeReference to the block reference
                        AttRef.SetDatabaseDefaults()
                        ' The transform already holds the final position, rotation and scale, so
                        ' the attributes land in place.
                        AttRef.SetAttributeFromBlock(AttDef, DwgBlkRef.BlockTransform)
                        DwgBlkRef.AttributeCollection.AppendAttribute(AttRef)
                        DwgTrans.AddNewlyCreatedDBObject(AttRef, True)

                        'update attribute text it has a field
                        If AttDef.HasFields = True Then
                            Call SupExtAttributeRef.FieldUpdate(AttRef, DwgBlkRef.ObjectId)
                        End If
                    End Using
                End If
            Next
        End If

        'dynamic block
        If DwgBlkRef.IsDynamicBlock = True Then
            ' The constructor already put the reference at BegPnt, and here the properties carry
            ' the rest of the geometry.
            DwgBlkRef.Position = BegPnt
            Dim HshPrp As New Dictionary(Of String, String)
            HshPrp.Add("Angle", SupGenMath.AngleMath(BegPnt, EndPnt).ToString)
            HshPrp.Add("Distance", SupGenMath.Distance(BegPnt, EndPnt, False).ToString)
            HshPrp.Add("Visibility", MapDefault.LblLinVis)
            SupExtBlockRef.SetProperties(DwgBlkRef, HshPrp)
        Else

            'set lineary attributes
            Dim HshVal As New Dictionary(Of String, String)
            Dim TopLnt, BotLnt As String : TopLnt = MapDefault.LblLinTop : BotLnt = MapDefault.LblLinBot
            ' LinTplEval fills each template from the two end points, and the results go into
            ' attributes created above, which must exist first.
            HshVal.Add("TOPLINE", MapCommon.LinTplEval(BegPnt, EndPnt, TopLnt))
            HshVal.Add("BOTLINE", MapCommon.LinTplEval(BegPnt, EndPnt, BotLnt))
            SupExtBlockRef.SetAttributes(DwgBlkRef, HshVal)

            'reorient text
            If AttOri = True Then SupExtBlockRef.AttrOrient(DwgBlkRef)

        End If

        'register update application in database
        Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

        'update xdata
        Dim XdtBuf As New ResultBuffer : Dim XdtPnt As ResultBuffer = XdtBuf
        XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        ' DD1 is written for both static and dynamic labels, unlike AddCrvSeg, which marks only
        ' dynamic ones.
        XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "DD1"))
        DwgBlkRef.UpgradeOpen() : DwgBlkRef.XData = XdtBuf

        'return values
        AddLinSeg = DwgBlkRef.ObjectId
    End Function
    ''' <summary>
    ''' Builds an MText at InsPnt whose text is TplStr with area and length tokens turned into live
    ''' fields of the object ObjOid. It then links the MText and the object to each other through
    ''' DSMW_UPDATE xdata, working in the caller's top transaction.
    ''' </summary>
    Private Sub AddFigLab(ByVal UseSiz As Double, ByVal InsPnt As Point3d, _
                                    ByVal ObjOid As ObjectId, ByVal TplStr As String)

        'create a TEXT field to display total values
        Dim ObjTpl As String = TplStr
        ' The tokens [AC,n], [AA,n] and [PC,n], for n from 0 to 8, become field codes on the
        ' object's Area or Length with precision n, and [AA,n] also carries the %ct8 suffix. The
        ' id text loses its parentheses, so (12345) becomes 12345 and [AC,2] becomes %<\AcObjProp
        ' Object(%<\_ObjId 12345>%).Area \f "%lu2%pr2">%.
        For X As Integer = 0 To 8
            ObjTpl = ObjTpl.Replace("[AC," & X.ToString & "]", "%<\AcObjProp Object(%<\_ObjId " & (ObjOid.ToString.Replace("(", "").Replace(")", "")) & ">%).Area \f " & _
                                     SupExtStrings.InQuotes("%lu2%pr" & X.ToString, CChar("""")) & ">%")
            ObjTpl = ObjTpl.Replace("[AA," & X.ToString & "]", "%<\AcObjProp Object(%<\_ObjId " & (ObjOid.ToString.Replace("(", "").Replace(")", "")) & ">%).Area \f " & _
                                     SupExtStrings.InQuotes("%lu2%pr" & X.ToString & "%ct8[2.295684113865932e-005]", CChar("""")) & ">%")
            ObjTpl = ObjTpl.Replace("[PC," & X.ToString & "]", "%<\AcObjProp Object(%<\_ObjId " & (ObjOid.ToString.Replace("(", "").Replace(")", "")) & ">%).Length \f " & _
                                     SupExtStrings.InQuotes("%lu2%pr" & X.ToString, CChar("""")) & ">%")
        Next

        'database transaction
        Dim DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim DwgBlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
        Using ObjMtx As New MText : ObjMtx.SetDatabaseDefaults()
            ' The text height is the passed size, centred on the insertion point.
            ObjMtx.Attachment = AttachmentPoint.MiddleCenter : ObjMtx.TextHeight = UseSiz
            ObjMtx.Location = InsPnt : DwgBlkRec.AppendEntity(ObjMtx)
            DwgTrans.AddNewlyCreatedDBObject(ObjMtx, True)

            'gather labels
            Dim IntLab As Integer = 0 : Dim SubIdx, StpVal, TmpIdx As Integer
            Dim FldTxt, TmpLst As String : Dim FldLst As New Dictionary(Of String, String)
            ' Each top-level field code is cut out whole, from its %< to the matching >%. When a
            ' nested (%< code is found, the cut goes past the inner >%) to the next >%. Each code
            ' is stored under a key %<\_FldIdx n>%, numbered from 0.
            TmpIdx = ObjTpl.IndexOf("%<") : Do While TmpIdx > -1
                StpVal = ObjTpl.IndexOf(">%", TmpIdx) : SubIdx = ObjTpl.IndexOf("(%<", TmpIdx)
                If SubIdx > -1 Then StpVal = ObjTpl.IndexOf(">%)", SubIdx) : StpVal = ObjTpl.IndexOf(">%", StpVal + 3)
                If StpVal > -1 Then
                    FldTxt = "%<\_FldIdx " & IntLab.ToString() & ">%" : TmpLst = ObjTpl.Substring(TmpIdx, (StpVal - TmpIdx) + 2)
                    FldLst.Add(FldTxt, TmpLst) : TmpIdx = ObjTpl.IndexOf("%<", StpVal) : IntLab = IntLab + 1
                End If
            Loop

            'add field fixed text
            If FldLst.Count > 0 Then

                'add new field
                Dim CurFld, AllTxt As String : Dim DtmObj As New List(Of DBObject)
                ' Replacing each code with its key gives the parent field text, for example Area:
                ' %<\_FldIdx 0>%, and the stored codes become its children in the same order.
                AllTxt = ObjTpl : For Each StrLnk As KeyValuePair(Of String, String) In FldLst
                    AllTxt = AllTxt.Replace(StrLnk.Value, StrLnk.Key)
                Next
                ' The same Evl value goes to every Evaluate call below.
                Dim Evl As Integer = 32

                'add new field like a sub field into another field
                Using MtxFld As New Field(AllTxt, True)

                    'commit changes to object
                    ObjMtx.SetField("TEXT", MtxFld)

                    'create sub-field fields and set the value of the main field
                    Dim ChaCod As FieldCodeWithChildren = MtxFld.GetFieldCodeWithChildren
                    Dim SubFsz As Integer = 0
                    For Each StrLnk As KeyValuePair(Of String, String) In FldLst
                        ' The leading %< and trailing >% are stripped, because a Field is built
                        ' from the bare code. Each child is evaluated and then attached at index
                        ' SubFsz, which matches its key number.
                        CurFld = StrLnk.Value.Substring(2, StrLnk.Value.Length - 4)
                        Dim SubFld As New Field(CurFld) : SubFld.EvaluationOption = 63
                        SubFld.Evaluate(Evl, SupExtDatabase.ActDbs)
                        ChaCod.Add(SubFsz, SubFld) : DtmObj.Add(SubFld)
                        SubFsz = SubFsz + 1
                    Next
                    ' The children are written back, and then the parent is evaluated with them in
                    ' place.
                    MtxFld.SetFieldCodeWithChildren(ChaCod)

                    'evaluate field value
                    MtxFld.EvaluationOption = 63
                    MtxFld.Evaluate(Evl, SupExtDatabase.ActDbs)
                End Using

                'erase temporary subfields
                For Each ObjDtm As DBObject In DtmObj : ObjDtm.Dispose() : Next
            End If

            'register update application in database
            Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

            'update xdata
            Dim XdtPnt As ResultBuffer
            ' The MText gets FU1 with the object's handle, and below the object gets FL1 with the
            ' MText's handle, so each can find the other.
            Using XdtBuf As New ResultBuffer
                XdtPnt = XdtBuf
                XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "FU1"))
                XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataHandle, ObjOid.Handle))
                ObjMtx.XData = XdtBuf
            End Using

            'field tie back to TEXT
            Using EntSrc As Entity = ObjOid.GetObject(1)
                Using BofBuf As New ResultBuffer
                    XdtPnt = BofBuf : XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                    XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "FL1")) : XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataHandle, ObjMtx.ObjectId.Handle))
                    EntSrc.XData = BofBuf
                End Using
            End Using

        End Using

        'dispose block record
        DwgBlkRec.Dispose()

    End Sub
    ''' <summary>
    ''' Adds a slope label as an aligned dimension from BegPnt to EndPnt in the MapSlpLab style,
    ''' created if missing, with its text set from MapCommon.SlpTplEval of LabTpl. It marks the
    ''' dimension with SL1 xdata and returns its id. The dimension line and the text sit at the
    ''' midpoint, so the label lies on the segment.
    ''' </summary>
    Private Function AddSlpLab(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal LabTpl As String) As ObjectId

        'get the current transaction
        AddSlpLab = ObjectId.Null : Dim CurDstOid As ObjectId = SupExtDatabase.ActDbs.Textstyle
        Dim FndPnt As Point3d = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)
        Dim DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction

        'create dimstyle
        Dim DwgStlTbl As DimStyleTable = DwgTrans.GetObject(SupExtDatabase.ActDbs.DimStyleTableId, 0)
        If DwgStlTbl.Has("MapSlpLab") = False Then
            Using DimTblRec As New DimStyleTableRecord
                DimTblRec.Name = "MapSlpLab" : DimTblRec.Dimasz = 0.0 : DimTblRec.Dimcen = 0.0
                DimTblRec.Dimsd1 = True : DimTblRec.Dimsd2 = True : DimTblRec.Dimse1 = True : DimTblRec.Dimse2 = True
                DimTblRec.Dimtmove = 2 : DimTblRec.Dimscale = BricsApp.GetSystemVariable("DIMSCALE")
                DimTblRec.Dimtih = False : DimTblRec.Dimtoh = False
                ' The table is upgraded for write only when a style has to be added, which happens
                ' once per drawing.
                DwgStlTbl.UpgradeOpen() : DwgStlTbl.Add(DimTblRec)
                DwgTrans.AddNewlyCreatedDBObject(DimTblRec, True)
                CurDstOid = DimTblRec.ObjectId
            End Using
        Else
            Dim DimTblRec As DimStyleTableRecord = DwgTrans.GetObject(DwgStlTbl.Item("MapSlpLab"), 0)
            CurDstOid = DimTblRec.ObjectId
        End If

        'attach dimension data
        Dim DwgBlkTbl As BlockTable = DwgTrans.GetObject(SupExtDatabase.ActDbs.BlockTableId, 0)
        ' Model space is opened through the block table's ModelSpace name, for write, so the
        ' dimension can be appended.
        Dim DwgBlkRec As BlockTableRecord = DwgBlkTbl.Item(BlockTableRecord.ModelSpace).GetObject(1)
        Dim BlkAll As New AlignedDimension
        Using BlkAll
            BlkAll.SetDatabaseDefaults()
            BlkAll.XLine1Point = New Point3d(BegPnt.X, BegPnt.Y, BegPnt.Z)
            BlkAll.XLine2Point = New Point3d(EndPnt.X, EndPnt.Y, EndPnt.Z)
            BlkAll.DimLinePoint = New Point3d(FndPnt.X, FndPnt.Y, FndPnt.Z)
            BlkAll.TextPosition = New Point3d(FndPnt.X, FndPnt.Y, FndPnt.Z)
            BlkAll.Elevation = FndPnt.Z
            BlkAll.DimensionStyle = CurDstOid
            ' DimensionText replaces the measured value, so the dimension shows the evaluated
            ' template instead of its length.
            BlkAll.DimensionText = MapCommon.SlpTplEval(BegPnt, EndPnt, LabTpl)

            'add block to database
            DwgBlkRec.AppendEntity(BlkAll) : DwgTrans.AddNewlyCreatedDBObject(BlkAll, True)
            AddSlpLab = BlkAll.ObjectId

            'register update application in database
            Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

            'update xdata
            Dim XdtBuf As New ResultBuffer : Dim XdtPnt As ResultBuffer = XdtBuf
            XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
            XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "SL1"))
            BlkAll.UpgradeOpen() : BlkAll.XData = XdtBuf

        End Using
    End Function
    ''' <summary>
    ''' Inserts a LabTagBlk tag at InsPnt, rotated by RotAng and scaled by TEXTSIZE, in the caller's
    ''' top transaction. Its TAGATT attribute gets TxtStr, and its xdata holds TagStr with the
    ''' handle of the labelled object; Objects, for example, passes C4, CT1 and the curve's id. The
    ''' tag's id is returned.
    ''' </summary>
    Private Function AddTagLab(ByVal UseScl As Double, ByVal InsPnt As Point3d, _
                               ByVal RotAng As Double, ByVal TxtStr As String, _
                               ByVal TagStr As String, ByVal ObjOid As ObjectId) As ObjectId

        'add a new tag label to the current database
        Dim DwgTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim DwgBlkRecLay As BlockTableRecord
        Dim DwgBlkTblDst As BlockTable : Dim DwgBlkRecDst As BlockTableRecord

        'get destination tables
        DwgBlkRecDst = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, 1)
        DwgBlkTblDst = SupExtDatabase.ActDbs.BlockTableId.GetObject(0)
        DwgBlkRecLay = DwgBlkTblDst.Item("LabTagBlk").GetObject(0, False)

        'insert block
        Dim DwgBlkRef As New BlockReference(InsPnt, DwgBlkTblDst.Item("LabTagBlk"))
        ' RotAng is used as given; callers decide any flip for readability.
        DwgBlkRef.SetDatabaseDefaults() : DwgBlkRef.Rotation = RotAng
        DwgBlkRef.ScaleFactors = New Scale3d(SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize, SupExtDatabase.ActDbs.Textsize)
        DwgBlkRecDst.AppendEntity(DwgBlkRef) : DwgTrans.AddNewlyCreatedDBObject(DwgBlkRef, True)

        'update attributes
        If DwgBlkRecLay.HasAttributeDefinitions Then
            For Each AttId As ObjectId In DwgBlkRecLay
                Dim AttLay As Entity = CType(DwgTrans.GetObject(AttId, 1), Entity)
                If TypeOf AttLay Is AttributeDefinition Then
                    Dim AttDef As AttributeDefinition = CType(AttLay, AttributeDefinition)

                    'create attribute reference
                    Using AttRef As New AttributeReference()

                        'append the AttributeReference to the block reference
                        AttRef.SetDatabaseDefaults() : AttRef.SetAttributeFromBlock(AttDef, DwgBlkRef.BlockTransform)
                        DwgBlkRef.AttributeCollection.AppendAttribute(AttRef)
                        ' The tag is compared in upper case, so a definition tag spelled in any
                        ' case receives the text.
                        If AttRef.Tag.ToUpper = "TAGATT" Then AttRef.TextString = TxtStr
                        DwgTrans.AddNewlyCreatedDBObject(AttRef, True)

                    End Using
                End If
            Next
        End If

        'register update application in database
        Call SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

        'update xdata
        Dim XdtBuf As New ResultBuffer : Dim XdtPnt As ResultBuffer = XdtBuf
        XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, TagStr))
        ' The handle of the labelled segment links each tag back to the object it numbers.
        XdtPnt.Add(New TypedValue(DxfCode.ExtendedDataHandle, ObjOid.Handle))
        DwgBlkRef.UpgradeOpen() : DwgBlkRef.XData = XdtBuf

        'return values
        AddTagLab = DwgBlkRef.ObjectId
    End Function
    ''' <summary>
    ''' Scans every LabTagBlk insert in the whole drawing, not just a selection, in a transaction of
    ''' its own that only reads and is never committed; callers run it before opening theirs.
    ''' </summary>
    Private Function LastTagValue(ByRef TblTyp As String) As Integer

        'calculate last value
        LastTagValue = 0
        Dim SelFilter As New List(Of TypedValue)
        SelFilter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
        SelFilter.Add(New TypedValue(CInt(DxfCode.BlockName), "LabTagBlk"))
        ' SelectAll applies the filter to the whole drawing; when no insert matches, the status is
        ' not OK and 0 is returned.
        Dim SelResult As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SelFilter.ToArray))
        If SelResult.Status = PromptStatus.OK Then
            Using Ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For Each ObjId As ObjectId In SelResult.Value.GetObjectIds()
                    Dim BoxRef As BlockReference = ObjId.GetObject(0)
                    Dim AttCol As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(BoxRef)
                    If AttCol.ContainsKey("TAGATT") = True Then
                        Dim StrVal As String = AttCol.Item("TAGATT")
                        ' Tag values are one prefix character followed by the number, so
                        ' everything after the first character is parsed; "C12" gives 12, and a
                        ' value edited to no number ("Cx") gives 0. The highest number in the
                        ' drawing is kept, and 0 is returned when no tag of this type exists.
                        If StrVal.StartsWith(TblTyp) = True Then LastTagValue = Math.Max(LastTagValue, CInt(Val(StrVal.Substring(1))))
                    End If
                Next
            End Using
        End If

    End Function
End Module
