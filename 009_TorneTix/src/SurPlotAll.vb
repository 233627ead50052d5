' Loads a grid or TIN surface file and plots it into model space as points, 3D faces, a polygon
' mesh, a polyface mesh or a SubDMesh, with an optional closed border polyline for TINs.
' FilSel_Click reads the file into the grid or TIN fields and sets the extents, and
' LimTyp_SelectedIndexChanged can set a boundary polygon. Accept_Click then reads the form
' options, optionally transforms coordinates from the source system to the drawing system, and
' writes every entity in one transaction before closing the form. CheckPoint filters and
' exaggerates the points, and PolyMeshAdd joins that open transaction through TopTransaction.
' Option states are saved to and restored from the registry under ObjKey.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
'
'
Public Class SurPlotAll
'
'================================================================================================
'
    Private Structure DsRectMesh
'
        Public Handle As Long
        ''' <summary>
        ''' Grid vertices indexed (row, column), filled row by row in Accept_Click with points
        ''' already transformed and exaggerated; PolyMeshAdd reads RowCnt by ColCnt of them in that
        ''' row-major order.
        ''' </summary>
        Public PntArr(,) As Point3d
        Public Layer As String
        Public Color As Int32
        ''' <summary>
        ''' Selects the entity PolyMeshAdd builds: 1 polygon mesh, 2 polyface mesh, 3 SubDMesh; any
        ''' other value builds nothing and PolyMeshAdd returns ObjectId.Null.
        ''' </summary>
        Public Type As Byte
        Public RowCnt As Int32
        Public ColCnt As Int32
        Public TotCnt As Int32
        Public TopWid As Double
        Public BotWid As Double
        Public LftHgt As Double
        Public RgtHgt As Double
        Public AvgWid As Double
        Public AvgHgt As Double
        Public TopInt As Double
        Public BotInt As Double
        Public LftInt As Double
        Public RgtInt As Double
        Public XdaLst As List(Of String)
        '
    End Structure
    '
'================================================================================================
'
    Private DwgCod As String = ""
    ''' <summary>
    ''' FilCod holds the system found for the loaded file and copied into SrcTxt; the plotting code
    ''' transforms from SrcTxt.Text, which SrcSel may change, to DwgCod, the drawing's system read
    ''' at load.
    ''' </summary>
    Private FilCod As String = ""
    '
    Private GrdHed As GridSupport.GridHeader
    '
    Private GrdDat(,) As Double
    '
    Private TinHed As TinSupport.OldHeader
    '
    Private TinPts() As Point3d
    ''' <summary>
    ''' Each TinLnk triangle holds three indices (Id1..Id3) into TinPts; each TinEdg edge holds two
    ''' point indices and an Int flag, and TinGetBorder keeps only edges whose Int is False.
    ''' </summary>
    Private TinLnk() As TinSupport.TinTriangle
    Private TinEdg() As TinSupport.TinEdge
    '
    Private BndPts As New List(Of Point3d)
    ''' <summary>
    ''' Set by the limit picker; while True, CheckPoint drops points outside BndPts. The boundary is
    ''' picked in drawing coordinates and is tested after projection, so both sides are in the same
    ''' system.
    ''' </summary>
    Private BndAct As Boolean
    ''' <summary>
    ''' True once either limit box has text; both ElvMin and ElvMax are then tested, and the unset
    ''' one keeps its wide default from Accept_Click.
    ''' </summary>
    Private ElvChk As Boolean
    Private PrjAct As Boolean
    '
    Private ElvMin As Double
    Private ElvMax As Double
    ''' <summary>
    ''' Vertical exaggeration scales heights about VerBot: z' = VerBot + (z - VerBot) * VerFac. For
    ''' example VerBot 100, VerFac 2 and z 110 give 100 + 10 * 2 = 120; a factor of exactly 1.0
    ''' skips the step.
    ''' </summary>
    Private VerFac As Double
    Private VerBot As Double
    '
    Private MinPnt As Point3d
    ''' <summary>
    ''' File extents in the source system, taken from the header on load; Accept_Click zooms to them
    ''' and ExtProcess draws, shows or zooms to them, after transforming them when a projection
    ''' applies.
    ''' </summary>
    Private MaxPnt As Point3d
    ''' <summary>
    ''' Registry section for the saved options and the key passed to the help viewer.
    ''' </summary>
    Private ObjKey As String = "SurPltAll"
    '
'================================================================================================
'
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
'
        PrjAct = False
        ' Extents stay in the file's system unless both the source and drawing codes are valid;
        ' the same test sets PrjAct, so every point plotted later goes through the same transform
        ' as these corners.
        Dim ZomMin As Point3d = MinPnt
        Dim ZomMax As Point3d = MaxPnt
        If SupExtStrings.IsValid(SrcTxt.Text) AndAlso SupExtStrings.IsValid(DwgCod) Then
            ZomMin = Project.TransformPoint(SrcTxt.Text, DwgCod, MinPnt)
            ZomMax = Project.TransformPoint(SrcTxt.Text, DwgCod, MaxPnt)
            PrjAct = True
        End If
        '
        If ZomRes.Checked Then ZoomWindow(ActEdt, ZomMin, ZomMax, 0.1F)
        '
        Dim T2 As Date = Now
        EchoString(ActEdt, "DS> Generating Geometry ... ", False)
        DoEvents()
        '
        ElvChk = False
        VerFac = CDbl(VerExg.Text)
        VerBot = CDbl(VerBas.Text)
        ' Wide default limits; they only take effect when ElvChk is set by one of the limit boxes
        ' below.
        ElvMin = -32000.0
        ElvMax = +32000.0
        '
        If SupExtStrings.IsValid(LimMax.Text) Then
            ElvMax = CDbl(LimMax.Text)
            ElvChk = True
        End If
        '
        If SupExtStrings.IsValid(LimMin.Text) Then
            ElvMin = CDbl(LimMin.Text)
            ElvChk = True
        End If
        '
        Dim RowCnt As UInt32
        Dim ColCnt As UInt32
        '
        If PltNul.Checked And TypGrd.Checked Then
            ' For grids with PltNul set, null cells are rewritten in place to the exaggeration
            ' base so they are plotted at VerBot rather than rejected by CheckPoint. The mesh
            ' options force PltNul on, because the mesh branch never calls CheckPoint and would
            ' otherwise use the null value as an elevation.
            For RowCnt = 0 To CUInt(GrdHed.NumRow - 1)
                For ColCnt = 0 To CUInt(GrdHed.NumCol - 1)
                    If GrdDat(RowCnt, ColCnt) = GrdHed.NulVal Then GrdDat(RowCnt, ColCnt) = VerBot
                Next ColCnt
            Next RowCnt
        End If
        '
        Dim DatOid As New List(Of ObjectId)
        '
        Dim PltOut As Boolean = SysEvt.Checked
        '
        Dim Dbs As Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        '
        Using Tr As Transaction = Dbs.TransactionManager.StartTransaction
            '
            Dim BlkTbl As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            '
            Dim PrcNor As Double
            Dim PrcEas As Double
            Dim PrcElv As Double
            '
            If DrwInt.Checked Then
                '
                If TypGrd.Checked Then
                    '
                    If DrwPts.Checked Then
                        '
                        PrcNor = GrdHed.NorMin
                        ' Rows start at NorMin and advance by CelHgt. Easting starts one cell
                        ' before EasMin so the first increment lands on it: with EasMin 500 and
                        ' CelWid 10 the columns fall at 500, 510, 520 and so on.
                        ProgressInit(ActEdt, "Plotting: ", GrdHed.NumRow)
                        For RowCnt = 0 To GrdHed.NumRow - 1
                            Dim RowLst As New List(Of Point3d)
                            PrcEas = GrdHed.EasMin - GrdHed.CelWid
                            For ColCnt = 0 To GrdHed.NumCol - 1
                                PrcEas += GrdHed.CelWid
                                PrcElv = GrdDat(RowCnt, ColCnt)
                                RowLst.Add(New Point3d(PrcEas, PrcNor, PrcElv))
                            Next ColCnt
                            ' Each row is transformed as a whole, then tested point by point.
                            ' CheckPoint takes its argument ByRef, so it rewrites XPnt.Z with the
                            ' exaggeration before the DBPoint is built from it.
                            If PrjAct Then RowLst = Project.TransformPoints(SrcTxt.Text, DwgCod, RowLst)
                            For Each XPnt In RowLst
                                If CheckPoint(XPnt) Then
                                    Dim Dbpt As New DBPoint(New Point3d(XPnt.X, XPnt.Y, XPnt.Z))
                                    Dbpt.SetDatabaseDefaults(Dbs)
                                    BlkTbl.AppendEntity(Dbpt)
                                    Tr.AddNewlyCreatedDBObject(Dbpt, True)
                                    DatOid.Add(Dbpt.ObjectId)
                                End If
                            Next
                            PrcNor += GrdHed.CelHgt
                            If PltOut Then DoEvents()
                            ProgressBump(ActEdt)
                        Next RowCnt
                        ProgressStop(ActEdt)
                        '
                    ElseIf DrwFac.Checked Then
                        '
                        PrcNor = GrdHed.NorMin
                        ' Faces are built strip by strip: FstLst holds the previous row and SndLst
                        ' the current one, so each cell takes its corners (prev,c), (cur,c),
                        ' (cur,c+1), (prev,c+1). Row 0 is prepared here, which is why the loop
                        ' below starts at row 1 and yields NumRow-1 strips.
                        PrcEas = GrdHed.EasMin - GrdHed.CelWid
                        Dim FstLst As New List(Of Point3d)
                        For ColCnt = 0 To GrdHed.NumCol - 1
                            PrcEas += GrdHed.CelWid
                            PrcElv = GrdDat(0, ColCnt)
                            FstLst.Add(New Point3d(PrcEas, PrcNor, PrcElv))
                        Next ColCnt
                        If PrjAct Then FstLst = Project.TransformPoints(SrcTxt.Text, DwgCod, FstLst)
                        '
                        ProgressInit(ActEdt, "Plotting: ", GrdHed.NumRow)
                        For RowCnt = 1 To GrdHed.NumRow - 1
                            Dim SndLst As New List(Of Point3d)
                            PrcNor += GrdHed.CelHgt
                            PrcEas = GrdHed.EasMin - GrdHed.CelWid
                            For ColCnt = 0 To GrdHed.NumCol - 1
                                PrcEas += GrdHed.CelWid
                                PrcElv = GrdDat(RowCnt, ColCnt)
                                SndLst.Add(New Point3d(PrcEas, PrcNor, PrcElv))
                            Next ColCnt
                            If PrjAct Then SndLst = Project.TransformPoints(SrcTxt.Text, DwgCod, SndLst)
                            For ColCnt = 0 To CUInt(GrdHed.NumCol - 2)
                                Dim P0 As Point3d = FstLst(ColCnt)
                                Dim P1 As Point3d = SndLst(ColCnt)
                                Dim P2 As Point3d = SndLst(ColCnt + 1)
                                Dim P3 As Point3d = FstLst(ColCnt + 1)
                                ' A cell is drawn only when all four corners pass. P0..P3 are
                                ' structure copies, so the exaggeration CheckPoint writes into
                                ' them never reaches FstLst or SndLst.
                                If CheckPoint(P0) AndAlso CheckPoint(P1) AndAlso CheckPoint(P2) AndAlso CheckPoint(P3) Then
                                    Dim Pt0 As New Point3d(P0.X, P0.Y, P0.Z)
                                    Dim Pt1 As New Point3d(P1.X, P1.Y, P1.Z)
                                    Dim Pt2 As New Point3d(P2.X, P2.Y, P2.Z)
                                    Dim Pt3 As New Point3d(P3.X, P3.Y, P3.Z)
                                    ' ColorIndex 256 is ByLayer; the four True flags make every
                                    ' edge of the face visible.
                                    Dim SrfFac As New Face(Pt0, Pt1, Pt2, Pt3, True, True, True, True)
                                    SrfFac.ColorIndex = 256
                                    BlkTbl.AppendEntity(SrfFac)
                                    Tr.AddNewlyCreatedDBObject(SrfFac, True)
                                    DatOid.Add(SrfFac.ObjectId)
                                End If
                            Next
                            ' The current row becomes the previous row for the next strip; its
                            ' points are still unexaggerated, so no point is scaled twice.
                            FstLst = SndLst
                            If PltOut Then DoEvents()
                            ProgressBump(ActEdt)
                        Next RowCnt
                        ProgressStop(ActEdt)
                        '
                    Else
                        '
                        PrcNor = GrdHed.NorMin
                        '
                        Dim WrkDat As New DsRectMesh
                        ' Mesh type follows the selected radio button; PntArr is sized to the full
                        ' grid so every cell becomes one vertex.
                        If DrwPgm.Checked Then
                            WrkDat.Type = 1
                        ElseIf DrwPfm.Checked Then
                            WrkDat.Type = 2
                        ElseIf DrwSdm.Checked Then
                            WrkDat.Type = 3
                        End If
                        WrkDat.ColCnt = GrdHed.NumCol
                        WrkDat.RowCnt = GrdHed.NumRow
                        ReDim WrkDat.PntArr(GrdHed.NumRow - 1, GrdHed.NumCol - 1)
                        '
                        ProgressInit(ActEdt, "Preparing: ", GrdHed.NumRow)
                        For RowCnt = 0 To GrdHed.NumRow - 1
                            Dim RowLst As New List(Of Point3d)
                            PrcEas = GrdHed.EasMin - GrdHed.CelWid
                            For ColCnt = 0 To GrdHed.NumCol - 1
                                PrcEas += GrdHed.CelWid
                                PrcElv = GrdDat(RowCnt, ColCnt)
                                RowLst.Add(New Point3d(PrcEas, PrcNor, PrcElv))
                            Next ColCnt
                            If PrjAct Then RowLst = Project.TransformPoints(SrcTxt.Text, DwgCod, RowLst)
                            Dim NdxCnt As Int32 = 0
                            For Each XPnt In RowLst
                                ' Exaggeration is applied here because mesh vertices never pass
                                ' through CheckPoint, so no null, boundary or elevation filtering
                                ' happens in this branch.
                                If VerFac <> 1.0 Then XPnt = New Point3d(XPnt.X, XPnt.Y, VerBot + ((XPnt.Z - VerBot) * VerFac))
                                WrkDat.PntArr(RowCnt, NdxCnt) = XPnt
                                NdxCnt += 1
                            Next
                            PrcNor += GrdHed.CelHgt
                            If PltOut Then DoEvents()
                            ProgressBump(ActEdt)
                        Next RowCnt
                        ProgressStop(ActEdt)
                        '
                        Dim PolId As ObjectId = PolyMeshAdd(WrkDat)
                        ' PolyMeshAdd adds its entity through the transaction's TopTransaction, so
                        ' it must run inside this Using block; it returns Null only when no mesh
                        ' type was selected.
                        If PolId.IsNull Then MsgBox("Mesh Creation Failed !!!", vbExclamation, Text)
                        '
                    End If
                    '
                Else
                    If DrwPts.Checked Then
                        '
                        Dim PrjLst As New List(Of Point3d)(TinPts)
                        If PrjAct Then PrjLst = Project.TransformPoints(SrcTxt.Text, DwgCod, PrjLst)
                        ProgressInit(ActEdt, "Plotting: ", PrjLst.Count)
                        For Each XPnt In PrjLst
                            If CheckPoint(XPnt) Then
                                Dim Dbpt As New DBPoint(New Point3d(XPnt.X, XPnt.Y, XPnt.Z))
                                Dbpt.SetDatabaseDefaults(Dbs)
                                BlkTbl.AppendEntity(Dbpt)
                                Tr.AddNewlyCreatedDBObject(Dbpt, True)
                                DatOid.Add(Dbpt.ObjectId)
                            End If
                            If PltOut Then DoEvents()
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)
                        '
                    ElseIf DrwFac.Checked Then
                        '
                        For TriCnt As UInt32 = 0 To CUInt(TinHed.NumTri - 1)
                            '
                            Dim P0 As Point3d = TinPts(TinLnk(TriCnt).Id1)
                            Dim P1 As Point3d = TinPts(TinLnk(TriCnt).Id2)
                            Dim P2 As Point3d = TinPts(TinLnk(TriCnt).Id3)
                            '
                            If PrjAct Then
                                ' Each triangle transforms its own corners, so a point shared by
                                ' several triangles is transformed once per triangle.
                                P0 = Project.TransformPoint(SrcTxt.Text, DwgCod, P0)
                                P1 = Project.TransformPoint(SrcTxt.Text, DwgCod, P1)
                                P2 = Project.TransformPoint(SrcTxt.Text, DwgCod, P2)
                            End If
                            '
                            Dim P3 As Point3d = P2
                            If CheckPoint(P0) AndAlso CheckPoint(P1) AndAlso CheckPoint(P2) AndAlso CheckPoint(P3) Then
                                Dim Pt0 As New Point3d(P0.X, P0.Y, P0.Z)
                                Dim Pt1 As New Point3d(P1.X, P1.Y, P1.Z)
                                Dim Pt2 As New Point3d(P2.X, P2.Y, P2.Z)
                                Dim Pt3 As New Point3d(P3.X, P3.Y, P3.Z)
                                Dim SrfFac As New Face(Pt0, Pt1, Pt2, Pt3, True, True, True, True)
                                SrfFac.ColorIndex = 256
                                BlkTbl.AppendEntity(SrfFac)
                                Tr.AddNewlyCreatedDBObject(SrfFac, True)
                                DatOid.Add(SrfFac.ObjectId)
                            End If
                            '
                        Next TriCnt
                        '
                    ElseIf DrwSdm.Checked Then
                        '
                        Dim TmpLst As New List(Of Point3d)
                        ' TmpLst becomes the SubDMesh vertex list and TmpInd its face list, where
                        ' each face is written as a count of 3 followed by three vertex indices.
                        Dim TmpInd As New Int32Collection
                        For TriCnt As UInt32 = 0 To CUInt(TinHed.NumTri - 1)
                            Dim P0 As Point3d = TinPts(TinLnk(TriCnt).Id1)
                            Dim P1 As Point3d = TinPts(TinLnk(TriCnt).Id2)
                            Dim P2 As Point3d = TinPts(TinLnk(TriCnt).Id3)
                            If PrjAct Then
                                P0 = Project.TransformPoint(SrcTxt.Text, DwgCod, P0)
                                P1 = Project.TransformPoint(SrcTxt.Text, DwgCod, P1)
                                P2 = Project.TransformPoint(SrcTxt.Text, DwgCod, P2)
                            End If
                            If CheckPoint(P0) AndAlso CheckPoint(P1) AndAlso CheckPoint(P2) Then
                                SupExtPoint3d.CheckAdd(TmpLst, P0)
                                SupExtPoint3d.CheckAdd(TmpLst, P1)
                                SupExtPoint3d.CheckAdd(TmpLst, P2)
                                ' IndexOf matches exact coordinates. A triangle is only written
                                ' when all three corners are found in TmpLst. Only corners of
                                ' accepted triangles are added to the vertex list.
                                Dim P0Num As Int32 = TmpLst.IndexOf(P0)
                                Dim P1Num As Int32 = TmpLst.IndexOf(P1)
                                Dim P2Num As Int32 = TmpLst.IndexOf(P2)
                                If P0Num > -1 AndAlso P1Num > -1 AndAlso P2Num > -1 Then
                                    TmpInd.Add(3)
                                    TmpInd.Add(P0Num)
                                    TmpInd.Add(P1Num)
                                    TmpInd.Add(P2Num)
                                End If
                            End If
                        Next TriCnt
                        Dim SubMsh As New SubDMesh
                        SubMsh.SetDatabaseDefaults()
                        ' The vertex list, the face index list and a subdivision level of 0 define
                        ' the mesh. This entity is not added to DatOid, so it never joins the
                        ' result group.
                        SubMsh.SetSubDMesh(SupExtPntCollection.ToCollection(TmpLst), TmpInd, 0)
                        BlkTbl.AppendEntity(SubMsh)
                        Tr.AddNewlyCreatedDBObject(SubMsh, True)
                    End If
                End If
                '
                If GrpRes.Checked And DatOid.Count > 0 Then
                    ' The group key comes from DateTimeKey. If a group with that key already
                    ' exists, nothing is added; otherwise every point or face collected in DatOid
                    ' is appended to the new group.
                    Dim DrwGrp As String = "PLOTSURF_" & DateTimeKey(Nothing)
                    Dim GrpDct As DBDictionary = Dbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                    If Not GrpDct.Contains(DrwGrp) Then
                        Dim PlgGrp As New Group("Added: " & Format(Now, ""), True)
                        GrpDct.SetAt(DrwGrp, PlgGrp)
                        ' The group is registered in the group dictionary and in the transaction
                        ' before the entity ids are appended to it.
                        Tr.AddNewlyCreatedDBObject(PlgGrp, True)
                        PlgGrp.Append(SupExtObjectId.ToCollection(DatOid))
                    End If
                End If
                '
            End If
            '
            If DrwExt.Checked AndAlso Not TypGrd.Checked Then
                '
                If TinHed.NumEdg = 0 Then ComSurFileIO.TinEdgeSet(TinHed, TinEdg, TinLnk)
                '
                Dim PrcPts() As Point3d = Nothing
                ' The border is drawn for TINs only. TinGetBorder fills PrcPts with the chained
                ' outer edge, building the edge table first if the file had none.
                TinGetBorder(TinHed, TinEdg, TinLnk, TinPts, PrcPts)
                '
                Dim Pline As New Polyline(PrcPts.Length())
                Pline.SetDatabaseDefaults()
                Pline.ColorIndex = 256
                Pline.Closed = True
                For BndCnt As Int32 = 0 To PrcPts.Length() - 1
                    ' Border points come from TinPts, are projected like the interior and are
                    ' flattened to 2D, without the exaggeration applied to the interior.
                    Dim BndPnt As Point3d = PrcPts(BndCnt)
                    If PrjAct Then BndPnt = Project.TransformPoint(SrcTxt.Text, DwgCod, BndPnt)
                    ' Border vertices are flattened to 2D by To2D, dropping their elevation.
                    Pline.AddVertexAt(BndCnt, SupExtPoint3d.To2D(BndPnt), 0.0, 0.0, 0.0)
                Next BndCnt
                BlkTbl.AppendEntity(Pline)
                Tr.AddNewlyCreatedDBObject(Pline, True)
                '
            End If
            '
            Tr.Commit()
            '
        End Using
        '
        EchoString(ActEdt, "DS> Generating Geometry ... " & Now.Subtract(T2).TotalSeconds.ToString("0.000 Seconds"), True)
        ' The form closes after the commit whatever was drawn, so a new run must reopen it and
        ' reload the file.
        DoEvents()
        '
        Me.Close()
        '
    End Sub
'
'================================================================================================
'
    Private Function CheckPoint(ByRef PrcPnt As Point3d) As Boolean
'
        CheckPoint = True
        '
        If TypGrd.Checked And PrcPnt.Z = GrdHed.NulVal Then CheckPoint = False
        ' Checks run in this order: grid null value, then boundary polygon, then elevation limits
        ' on the unexaggerated Z. With ElvMax 200, VerBot 100, VerFac 2 and z 180, the point
        ' passes the limit test and is then raised to 260.
        If CheckPoint Then If BndAct Then CheckPoint = PntInPoly(PrcPnt, SupExtPoint3d.Extents(BndPts), BndPts, False)
        If CheckPoint Then If ElvChk AndAlso (PrcPnt.Z < ElvMin OrElse PrcPnt.Z > ElvMax) Then CheckPoint = False
        ' Exaggeration is written back through the ByRef argument, so callers draw the adjusted
        ' point and not the original one.
        If CheckPoint Then If VerFac <> 1.0 Then SetElevAbsolute(PrcPnt, VerBot + ((PrcPnt.Z - VerBot) * VerFac))
        '
    End Function
'
'================================================================================================
'
    Private Sub DrawOptionChange(ByVal sender As Object, ByVal e As EventArgs) Handles DrwPts.Click, DrwFac.Click, DrwPgm.Click, DrwPfm.Click, DrwSdm.Click
'
        If DrwPgm.Checked Or DrwPfm.Checked Or DrwSdm.Checked Then
            ' The mesh outputs keep every grid cell, so the elevation limits and grouping are
            ' cleared and disabled, and PltNul is forced on so null cells get a usable elevation.
            ' Choosing points or faces enables these controls again.
            LimMin.Text = ""
            LimMax.Text = ""
            LimTyp.Text = ""
            LimFrm.Enabled = False
            GrpRes.Enabled = False
            PltNul.Checked = True
            PltNul.Enabled = False
        Else
            LimFrm.Enabled = True
            GrpRes.Enabled = True
            PltNul.Checked = False
            PltNul.Enabled = True
        End If
        '
    End Sub
'
'================================================================================================
'
    Private Sub ExtDrw_Click(sender As System.Object, e As EventArgs) Handles ExtDrw.Click
'
        ExtProcess("D")
        '
    End Sub
'
'================================================================================================
'
    Private Sub ExtSho_Click(sender As System.Object, e As EventArgs) Handles ExtSho.Click
'
        ExtProcess("S")
        '
    End Sub
'
'================================================================================================
'
    Private Sub ExtZom_Click(sender As System.Object, e As EventArgs) Handles ExtZom.Click
'
        ExtProcess("Z")
        '
    End Sub
'
'================================================================================================
'
    Private Sub FilSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilSel.Click
'
        Dim GrdFil As New List(Of String)
        ' Grid and TIN filter descriptions are merged and sorted; the first dialog entry joins all
        ' their patterns under one "All Supported Formats" line.
        GrdFil.AddRange(GridSupport.GrdImportFilters)
        GrdFil.AddRange(TinSupport.TinImportFilters)
        GrdFil.Sort()
        '
        Dim FilTyp As String = "All Supported Formats|" & ExtString(GrdFil) & "|"
        '
        For X As Int16 = 0 To GrdFil.Count - 1
            '
            Dim LftInt As Int32 = GrdFil.Item(X).IndexOf("(")
            Dim RgtInt As Int32 = GrdFil.Item(X).IndexOf(")")
            Dim ExtNam As String = GrdFil.Item(X).Substring(LftInt + 1, RgtInt - LftInt - 1)
            '
            FilTyp = FilTyp & GrdFil.Item(X) & "|" & ExtNam
            ' A separator goes only between entries, so the filter string has no trailing "|".
            FilTyp &= IIf(X < (GrdFil.Count - 1), "|", "")
            '
        Next
        '
        Dim DlgBox As New OpenFileDialog
        DlgBox.Filter = FilTyp
        DlgBox.Title = "Select Data Source"
        '
        If DlgBox.ShowDialog() = DialogResult.OK Then
            '
            FilCod = ""
            Dim FilNam As String = DlgBox.FileName
            TypGrd.Checked = False
            TypTin.Checked = False
            ' The type is decided by the extension: a filter description ending in "." plus the
            ' extension plus ")" marks a match, and grid filters are checked first. If neither
            ' list matches, the Else branch below still reads the file as a TIN.
            Dim ReqExt As String = System.IO.Path.GetExtension(FilNam).Replace(".", "").ToUpper
            '
            For Each XFil In GridSupport.GrdImportFilters
                If XFil.ToUpper.EndsWith("." & ReqExt & ")") Then
                    TypGrd.Checked = True
                    Exit For
                End If
            Next
            '
            If TypGrd.Checked = False Then
                For Each XFil In TinSupport.TinImportFilters
                    If XFil.ToUpper.EndsWith("." & ReqExt & ")") Then
                        TypTin.Checked = True
                        Exit For
                    End If
                Next
            End If
            '
            Dim Valid As Boolean = False
            If TypGrd.Checked Then
                '
                Valid = ComSurFileIO.ReadGridFile(FilNam, GrdHed, GrdDat, False)
                If Valid Then
                    ' Any positive null value in the header is replaced by a fixed negative value,
                    ' which then becomes the value that CheckPoint and the PltNul pass compare
                    ' against.
                    If GrdHed.NulVal > 0 Then GrdHed.NulVal = -32767
                    Dim ValCnt As Long = CLng(GrdHed.NumRow * GrdHed.NumCol)
                    ' The exaggeration base defaults to the surface's lowest elevation, so the
                    ' lowest point stays in place when the surface is scaled vertically.
                    VerBas.Text = Format(GrdHed.ElvMin, "0.000")
                    MinPnt = New Point3d(GrdHed.EasMin, GrdHed.NorMin, GrdHed.ElvMin)
                    MaxPnt = New Point3d(GrdHed.EasMax, GrdHed.NorMax, GrdHed.ElvMax)
                    '
                    ResGrd.Rows.Clear()
                    ResGrd.Rows.Add("LLX:", Format(GrdHed.EasMin, "0.0000"))
                    ResGrd.Rows.Add("LLY:", Format(GrdHed.NorMin, "0.0000"))
                    ResGrd.Rows.Add("URX:", Format(GrdHed.EasMax, "0.0000"))
                    ResGrd.Rows.Add("URY:", Format(GrdHed.NorMax, "0.0000"))
                    ResGrd.Rows.Add("MinElv:", Format(GrdHed.ElvMin, "0.0000"))
                    ResGrd.Rows.Add("MaxElv:", Format(GrdHed.ElvMax, "0.0000"))
                    ResGrd.Rows.Add("Rows:", Format(GrdHed.NumRow, "0"))
                    ResGrd.Rows.Add("Cols:", Format(GrdHed.NumCol, "0"))
                    ResGrd.Rows.Add("CelWid:", Format(GrdHed.CelWid, "0.0000"))
                    ResGrd.Rows.Add("CelHgt:", Format(GrdHed.CelHgt, "0.0000"))
                    ResGrd.Rows.Add("Rotate:", Format(GrdHed.Rotate, "0.0000"))
                    ResGrd.Rows.Add("Null:", Format(GrdHed.NulVal, ""))
                    ResGrd.Rows.Add("Desc:", GrdHed.DesStr)
                    ResGrd.Rows.Add("ProjCode:", Format(GrdHed.PrjCod, "0"))
                    ResGrd.Rows.Add("Creator:", GrdHed.CreNam)
                    ResGrd.Rows.Add("Created:", Format(GrdHed.DatTim, ""))
                    ResGrd.CurrentCell = Nothing
                    ' A positive code in the header is read as an EPSG code and mapped to an
                    ' alias; otherwise Project.FindProjection looks up a system from the file
                    ' path. Either result seeds SrcTxt.
                    If GrdHed.PrjCod > 0 Then
                        FilCod = Project.FindAliasFromEpsg(GrdHed.PrjCod)
                        SrcTxt.Text = FilCod
                    Else
                        FilCod = Project.FindProjection(FilNam)
                        SrcTxt.Text = FilCod
                    End If
                End If
                ' After a grid load, 3D faces become the default output; polygon and polyface
                ' meshes are disabled and SubDMesh stays available.
                DrwFac.Checked = True
                DrwPgm.Enabled = False
                DrwPfm.Enabled = False
                DrwSdm.Enabled = True
                '
            Else
                '
                Valid = ComSurFileIO.ReadTinFile(FilNam, TinHed, TinEdg, TinLnk, TinPts, False)
                If Valid Then
                    Dim ValCnt As Long = TinHed.NumPts
                    VerBas.Text = Format(TinHed.ElvMin, "0.000")
                    MinPnt = New Point3d(TinHed.EasMin, TinHed.NorMin, TinHed.ElvMin)
                    MaxPnt = New Point3d(TinHed.EasMax, TinHed.NorMax, TinHed.ElvMax)
                    '
                    ResGrd.Rows.Clear()
                    ResGrd.Rows.Add("LLX:", Format(TinHed.EasMin, "0.0000"))
                    ResGrd.Rows.Add("LLY:", Format(TinHed.NorMin, "0.0000"))
                    ResGrd.Rows.Add("URX:", Format(TinHed.EasMax, "0.0000"))
                    ResGrd.Rows.Add("URY:", Format(TinHed.NorMax, "0.0000"))
                    ResGrd.Rows.Add("MinElv:", Format(TinHed.ElvMin, "0.0000"))
                    ResGrd.Rows.Add("MaxElv:", Format(TinHed.ElvMax, "0.0000"))
                    ResGrd.Rows.Add("Edges:", Format(TinHed.NumEdg, "0"))
                    ResGrd.Rows.Add("Points:", Format(TinHed.NumPts, "0"))
                    ResGrd.Rows.Add("Triangles:", Format(TinHed.NumTri, "0"))
                    ResGrd.Rows.Add("Desc:", TinHed.DesStr)
                    ResGrd.Rows.Add("ProjCode:", Format(TinHed.PrjCod, "0"))
                    ResGrd.Rows.Add("Creator:", TinHed.CreNam)
                    ResGrd.Rows.Add("Created:", Format(TinHed.DatTim, ""))
                    ResGrd.CurrentCell = Nothing
                    If TinHed.PrjCod > 0 Then
                        FilCod = Project.FindAliasFromEpsg(TinHed.PrjCod)
                        SrcTxt.Text = FilCod
                    Else
                        FilCod = Project.FindProjection(FilNam)
                        SrcTxt.Text = FilCod
                    End If
                End If
                ' TIN loads use the same output defaults as grid loads: 3D faces selected, polygon
                ' and polyface meshes disabled, SubDMesh enabled.
                DrwFac.Checked = True
                DrwPgm.Enabled = False
                DrwPfm.Enabled = False
                DrwSdm.Enabled = True
                '
            End If
            '
            If Valid Then
                ' The plot and extents buttons are enabled only after a successful read; the
                ' system info button is enabled only when a system code was found.
                FilLbl.Text = FilNam
                Accept.Enabled = True
                ExtDrw.Enabled = True
                ExtSho.Enabled = True
                ExtZom.Enabled = True
                FilSys.Enabled = SupExtStrings.IsValid(FilCod)
            End If
            '
        End If
        '
    End Sub
'
'================================================================================================
'
    Private Sub FilSys_Click(sender As Object, e As EventArgs) Handles FilSys.Click
'
        Dim WktStr As String = Project.WktInfo(FilCod)
        ' The WKT text is shown only when the lookup returns a non-empty string.
        If SupExtStrings.IsValid(WktStr) Then MsgBox(WktStr, vbInformation, "MapWorks")
        '
    End Sub
'
'================================================================================================
'
    Private Sub LimTyp_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LimTyp.SelectedIndexChanged
'
        If LimTyp.Text = "None" Then
            ' Choosing "None" switches off boundary filtering but keeps the old BndPts.
            BndAct = False
            Exit Sub
        End If
        '
        Me.Hide()
        '
        Select Case LimTyp.Text
            '
            Case "Rectangle"
                '
                FormHide(ActEdt, Me, False)
                '
                Dim PrcBas As New PromptPointOptions(vbCrLf & "DS> Lower Left Corner:")
                ' The corner prompt is anchored at the first pick; the two picks define an extents
                ' box, and Points2D turns it into the polygon corners.
                Dim LoLeft As PromptPointResult = ActEdt.GetPoint(PrcBas)
                '
                If LoLeft.Status = PromptStatus.OK Then
                    '
                    Dim PrcNxt As New PromptCornerOptions(vbCrLf & "DS> Upper Right Corner:", LoLeft.Value)
                    PrcNxt.BasePoint = LoLeft.Value
                    Dim UpRight As PromptPointResult = ActEdt.GetCorner(PrcNxt)
                    If UpRight.Status = PromptStatus.OK Then
                        Dim LimExt As New Extents3d
                        LimExt.AddPoint(LoLeft.Value)
                        LimExt.AddPoint(UpRight.Value)
                        BndPts = SupExtExtents3d.Points2D(LimExt)
                        BndAct = True
                    Else
                        ' A cancelled pick sets the choice back to "None" and leaves the earlier
                        ' boundary unchanged.
                        LimTyp.Text = "None"
                    End If
                    '
                Else
                    LimTyp.Text = "None"
                End If
                '
                FormShow(ActEdt, Me, False)
                '
            Case "Object"
                '
                Dim PrcObj As New PromptEntityOptions(vbLf & "DS> Select Boundary Object:")
                PrcObj.SetRejectMessage(vbLf & "DS> Selection Error !")
                Dim PrcRes As PromptEntityResult = ActEdt.GetEntity(PrcObj)
                '
                If PrcRes.Status = PromptStatus.OK Then
                    '
                    Using T As Transaction = ActDbs.TransactionManager.StartTransaction()
                        ' SupExtEntity.Points reads the vertices of the selected entity; at least
                        ' three are required to form a polygon that PntInPoly can test.
                        Dim PrcPts As List(Of Point3d) = SupExtEntity.Points(CType(PrcRes.ObjectId.GetObject(OpenMode.ForRead), Entity), -1.0)
                        If PrcPts.Count > 2 Then
                            BndPts = PrcPts
                            BndAct = True
                        Else
                            MsgBox("Invalid Selection", vbExclamation, Me.Text)
                            LimTyp.Text = "None"
                        End If
                        T.Commit()
                    End Using
                    '
                Else
                    LimTyp.Text = "None"
                End If
                '
        End Select
        '
        MyBase.Show()
        '
    End Sub
'
'================================================================================================
'
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
'
        RegPutValue("MapWorks", ObjKey, "DrwPts", DrwPts.Checked)
        ' Each option is saved under ObjKey; MainForm_Load reads the same keys back, with its own
        ' defaults for keys not yet stored.
        RegPutValue("MapWorks", ObjKey, "DrwFac", DrwFac.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwPgm", DrwPgm.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwPfm", DrwPfm.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwSdm", DrwSdm.Checked)
        RegPutValue("MapWorks", ObjKey, "GrpRes", GrpRes.Checked)
        RegPutValue("MapWorks", ObjKey, "ZomRes", ZomRes.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwInt", DrwInt.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwExt", DrwExt.Checked)
        RegPutValue("MapWorks", ObjKey, "PltNul", PltNul.Checked)
        RegPutValue("MapWorks", ObjKey, "SysEvt", SysEvt.Checked)
        '
    End Sub
'
'================================================================================================
'
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
'
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        '
        DrwPts.Checked = RegGetValue("MapWorks", ObjKey, "DrwPts", False)
        ' With no saved settings, the form starts with faces, zoom to result and interior drawing
        ' switched on.
        DrwFac.Checked = RegGetValue("MapWorks", ObjKey, "DrwFac", True)
        DrwPgm.Checked = RegGetValue("MapWorks", ObjKey, "DrwPgm", False)
        DrwPfm.Checked = RegGetValue("MapWorks", ObjKey, "DrwPfm", False)
        DrwSdm.Checked = RegGetValue("MapWorks", ObjKey, "DrwSdm", False)
        GrpRes.Checked = RegGetValue("MapWorks", ObjKey, "GrpRes", False)
        ZomRes.Checked = RegGetValue("MapWorks", ObjKey, "ZomRes", True)
        DrwInt.Checked = RegGetValue("MapWorks", ObjKey, "DrwInt", True)
        DrwExt.Checked = RegGetValue("MapWorks", ObjKey, "DrwExt", False)
        PltNul.Checked = RegGetValue("MapWorks", ObjKey, "PltNul", False)
        SysEvt.Checked = RegGetValue("MapWorks", ObjKey, "SysEvt", False)
        '
        LimTyp.Items.Add("None")
        LimTyp.Items.Add("Object")
        LimTyp.Items.Add("Rectangle")
        LimTyp.SelectedIndex = 0
        '
        VerExg.Items.Add("1.0")
        ' The exaggeration list offers 1.0 and two preset factors, formatted with the project's
        ' number format code; the box also accepts any typed number.
        VerExg.Items.Add(Format(0.30480060960121924, FormatStr(FormatTypes.FormatCode, False)))
        VerExg.Items.Add(Format(3.2808333333333333, FormatStr(FormatTypes.FormatCode, False)))
        '
        DwgCod = Project.DwgCodeGet()
        If Not SupExtStrings.IsValid(DwgCod) Then
            SrcLbl.Enabled = False
            SrcTxt.Enabled = False
            SrcSel.Enabled = False
        End If
        ResGrd.CurrentCell = Nothing
        FilSys.Enabled = False
        '
    End Sub
'
'================================================================================================
'
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
'
        ShowHelp(ActEdt, ObjKey)
        '
    End Sub
'
'================================================================================================
'
    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
'
        ' The picker starts on the current code. An empty result (cancelled) leaves the text as it was.
        Dim NewCod As String = Project.SelectSystem(SrcTxt.Text)
        ' Project.SelectSystem opens on the current code.
        If SupExtStrings.IsValid(NewCod) Then SrcTxt.Text = NewCod
        '
    End Sub
'
'================================================================================================
'
    Private Sub ExtProcess(ByVal ProCmd As String)
'
        Dim PrcMin As Point3d = MinPnt
        Dim PrcMax As Point3d = MaxPnt
        '
        If SupExtStrings.IsValid(SrcTxt.Text) AndAlso SupExtStrings.IsValid(DwgCod) Then
            ' Uses the same transform test as Accept_Click, so the extents drawn, shown or zoomed
            ' here match where the surface will be plotted.
            PrcMin = Project.TransformPoint(SrcTxt.Text, DwgCod, PrcMin)
            PrcMax = Project.TransformPoint(SrcTxt.Text, DwgCod, PrcMax)
        End If
        '
        Select Case ProCmd
            '
            Case "D"
                '
                Using T As Transaction = ActDbs.TransactionManager.StartTransaction
                    '
                    Dim BlkTbl As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    '
                    Dim Pline As New Polyline(4)
                    ' "D" adds a permanent closed rectangle on the extents at zero elevation, with
                    ' vertices in the order lower left, upper left, upper right, lower right.
                    Pline.SetDatabaseDefaults()
                    Pline.ColorIndex = 256
                    Pline.Closed = True
                    Pline.AddVertexAt(0, New Point2d(PrcMin.X, PrcMin.Y), 0.0, 0.0, 0.0)
                    Pline.AddVertexAt(1, New Point2d(PrcMin.X, PrcMax.Y), 0.0, 0.0, 0.0)
                    Pline.AddVertexAt(2, New Point2d(PrcMax.X, PrcMax.Y), 0.0, 0.0, 0.0)
                    Pline.AddVertexAt(3, New Point2d(PrcMax.X, PrcMin.Y), 0.0, 0.0, 0.0)
                    BlkTbl.AppendEntity(Pline)
                    T.AddNewlyCreatedDBObject(Pline, True)
                    T.Commit()
                    '
                End Using
                '
            Case "S"
                '
                GrDraw(New Point3d(PrcMin.X, PrcMin.Y, 0.0), New Point3d(PrcMin.X, PrcMax.Y, 0.0), 1, True)
                GrDraw(New Point3d(PrcMin.X, PrcMax.Y, 0.0), New Point3d(PrcMax.X, PrcMax.Y, 0.0), 1, True)
                GrDraw(New Point3d(PrcMax.X, PrcMax.Y, 0.0), New Point3d(PrcMax.X, PrcMin.Y, 0.0), 1, True)
                GrDraw(New Point3d(PrcMax.X, PrcMin.Y, 0.0), New Point3d(PrcMin.X, PrcMin.Y, 0.0), 1, True)
                ActEdt.UpdateScreen()
                '
            Case "Z"
                '
                ZoomWindow(ActEdt, PrcMin, PrcMax, 0.1F)
                '
        End Select
        '
    End Sub
'
'================================================================================================
'
    Private Function PolyMeshAdd(ByVal WrkDat As DsRectMesh) As ObjectId
'
        PolyMeshAdd = ObjectId.Null
        ' No transaction is started here: the function joins the caller's top transaction, so it
        ' must be called while that transaction is open, and it returns Null when Type matches no
        ' case.
        Dim T As Transaction = ActDbs.TransactionManager.TopTransaction
        '
        Dim BlkTbl As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        '
        If WrkDat.Type = 1 Then
            '
            Dim VerPts As New Point3dCollection
            For RowCnt As Int32 = 0 To WrkDat.RowCnt - 1
                For ColCnt As Int32 = 0 To WrkDat.ColCnt - 1
                    VerPts.Add(WrkDat.PntArr(RowCnt, ColCnt))
                Next ColCnt
            Next RowCnt
            ' Simple polygon mesh with M = RowCnt and N = ColCnt, vertices given row by row, open
            ' in both directions.
            Dim MshNew As New PolygonMesh(PolyMeshType.SimpleMesh, WrkDat.RowCnt, WrkDat.ColCnt, VerPts, False, False)
            MshNew.SetDatabaseDefaults()
            BlkTbl.AppendEntity(MshNew)
            T.AddNewlyCreatedDBObject(MshNew, True)
            PolyMeshAdd = MshNew.ObjectId
            '
        ElseIf WrkDat.Type = 2 Then
            '
            Dim FaceMesh As New PolyFaceMesh
            ' The polyface mesh is added to model space and the transaction before its vertices
            ' and face records are appended to it.
            FaceMesh.SetDatabaseDefaults()
            BlkTbl.AppendEntity(FaceMesh)
            T.AddNewlyCreatedDBObject(FaceMesh, True)
            '
            For RowCnt As Int32 = 0 To WrkDat.RowCnt - 1
                For ColCnt As Int32 = 0 To WrkDat.ColCnt - 1
                    Dim VerPnt As Point3d = WrkDat.PntArr(RowCnt, ColCnt)
                    Dim VerNew As New PolyFaceMeshVertex(VerPnt)
                    FaceMesh.AppendVertex(VerNew)
                    T.AddNewlyCreatedDBObject(VerNew, True)
                Next ColCnt
            Next RowCnt
            '
            Dim ColInt As Int32 = 1
            Dim ColOff As Int32 = WrkDat.ColCnt + 1
            For RowCnt As Int32 = 0 To WrkDat.RowCnt - 2
                For ColCnt As Int32 = 0 To WrkDat.ColCnt - 2
                    Dim NxtPtr0 As Int32 = ColInt + ColCnt + 0
                    Dim NxtPtr1 As Int32 = ColInt + ColCnt + 1
                    Dim NxtPtr2 As Int32 = ColOff + ColCnt + 0
                    Dim NxtPtr3 As Int32 = ColOff + ColCnt + 1
                    ' Corners are given in loop order around the cell. CShort limits vertex
                    ' numbers to 32767 and raises an OverflowException above that.
                    Dim FacNew As New FaceRecord(CShort(NxtPtr0), CShort(NxtPtr1), CShort(NxtPtr3), CShort(NxtPtr2))
                    FaceMesh.AppendFaceRecord(FacNew)
                    T.AddNewlyCreatedDBObject(FacNew, True)
                Next
                ColInt += WrkDat.ColCnt
                ColOff += WrkDat.ColCnt
            Next
            PolyMeshAdd = FaceMesh.ObjectId
            '
        ElseIf WrkDat.Type = 3 Then
            '
            Dim VerPts As New Point3dCollection
            Dim VerInd As New Int32Collection
            For RowCnt As Int32 = 0 To WrkDat.RowCnt - 1
                For ColCnt As Int32 = 0 To WrkDat.ColCnt - 1
                    VerPts.Add(WrkDat.PntArr(RowCnt, ColCnt))
                Next ColCnt
            Next RowCnt
            ' SubDMesh indices are 0-based and each face is written as 4 followed by its corners.
            ' With ColCnt 3 the first face is 4, 0, 1, 4, 3, and both row offsets advance by
            ' ColCnt after each row of cells.
            Dim BotInt As Int32 = 0
            Dim TopInt As Int32 = WrkDat.ColCnt
            For RowCnt As Int32 = 0 To WrkDat.RowCnt - 2
                For ColCnt As Int32 = 0 To WrkDat.ColCnt - 2
                    Dim NxtVrt0 As Int32 = BotInt + ColCnt + 0
                    Dim NxtVrt1 As Int32 = BotInt + ColCnt + 1
                    Dim NxtVrt2 As Int32 = TopInt + ColCnt + 0
                    Dim NxtVrt3 As Int32 = TopInt + ColCnt + 1
                    VerInd.Add(4) : VerInd.Add(NxtVrt0) : VerInd.Add(NxtVrt1) : VerInd.Add(NxtVrt3) : VerInd.Add(NxtVrt2)
                Next ColCnt
                BotInt += WrkDat.ColCnt
                TopInt += WrkDat.ColCnt
            Next RowCnt
            Dim SubMsh As New SubDMesh
            SubMsh.SetDatabaseDefaults()
            SubMsh.SetSubDMesh(VerPts, VerInd, 0)
            BlkTbl.AppendEntity(SubMsh)
            T.AddNewlyCreatedDBObject(SubMsh, True)
            PolyMeshAdd = SubMsh.ObjectId
            '
        End If
        '
    End Function
'
'==============================================================================================================
'
    Private Sub TinGetBorder(ByRef PrcHed As TinSupport.OldHeader, ByRef PrcEdg() As TinSupport.TinEdge, _
                             ByRef PrcTri() As TinSupport.TinTriangle, ByRef TmpPts() As Point3d, _
                             ByRef PrcPts() As Point3d)
'
        If PrcHed.NumEdg = 0 Then ComSurFileIO.TinEdgeSet(PrcHed, PrcEdg, PrcTri)
        ' EdgPt1 and EdgPt2 hold the two end points of each outer edge, that is, each edge whose
        ' Int flag is False, at matching positions in the two lists.
        Dim EdgPt1 As List(Of Point3d) = New List(Of Point3d)
        Dim EdgPt2 As List(Of Point3d) = New List(Of Point3d)
        For EdgCnt As UInt32 = 0 To PrcHed.NumEdg - 1
            If PrcEdg(EdgCnt).Int = False Then
                EdgPt1.Add(TmpPts(PrcEdg(EdgCnt).Id1))
                EdgPt2.Add(TmpPts(PrcEdg(EdgCnt).Id2))
            End If
        Next EdgCnt
        '
        If EdgPt1.Count > 2 Then
            Dim Status As Boolean
            Dim EdgTot As Long = EdgPt1.Count
            ' Edge 0 seeds the chain.
            Dim EdgUsd(EdgTot) As Boolean
            ' The chain grows at both ends. Each pass takes the first unused edge that touches the
            ' chain's tail or head in either direction, within 1e-8, adds its other end, and
            ' starts the scan again. For example, a chain A-B meeting the edge (C, B) adds C after
            ' B.
            Dim BouLst As List(Of Point3d) = New List(Of Point3d)
            BouLst.Add(EdgPt1.Item(0))
            BouLst.Add(EdgPt2.Item(0))
            EdgUsd(0) = True
            Do
                Status = False
                For EdgNum As UInt32 = 1 To CUInt(EdgTot - 1)
                    If EdgUsd(EdgNum) = False Then
                        If PntEqual(BouLst.Item(BouLst.Count - 1), EdgPt1.Item(EdgNum), True, 0.00000001) Then
                            BouLst.Add(EdgPt2.Item(EdgNum))
                            EdgUsd(EdgNum) = True
                            Status = True
                            Exit For
                        ElseIf PntEqual(BouLst.Item(0), EdgPt2.Item(EdgNum), True, 0.00000001) Then
                            BouLst.Insert(0, EdgPt1.Item(EdgNum))
                            EdgUsd(EdgNum) = True
                            Status = True
                            Exit For
                        ElseIf PntEqual(BouLst.Item(BouLst.Count - 1), EdgPt2.Item(EdgNum), True, 0.00000001) Then
                            BouLst.Add(EdgPt1.Item(EdgNum))
                            EdgUsd(EdgNum) = True
                            Status = True
                            Exit For
                        ElseIf PntEqual(BouLst.Item(0), EdgPt1.Item(EdgNum), True, 0.00000001) Then
                            BouLst.Insert(0, EdgPt2.Item(EdgNum))
                            EdgUsd(EdgNum) = True
                            Status = True
                            Exit For
                        End If
                    End If
                Next EdgNum
                ' The loop stops once a full scan adds no edge, so only the one connected loop
                ' that contains edge 0 is traced.
                If Status = False Then Exit Do
            Loop
            ' The chain ends back on its first point; the polyline is drawn Closed, so that
            ' repeat is dropped.
            PrcPts = SupExtPoint3d.Closed(BouLst, False).ToArray
        End If
        '
    End Sub

End Class
