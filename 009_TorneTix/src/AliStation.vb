' Draws station marks and labels along the horizontal geometry of a chosen alignment, and shows
' that alignment's properties in a grid that can be exported. Choosing an alignment from the list,
' or picking one in the drawing, fills AliInf, which Accept_Click then reads. Accept_Click works
' in one transaction: it can first erase entities that carry this command's XData for the same
' alignment, then inserts major and minor tick blocks at every minor interval, then inserts label
' blocks at chosen points of the curve. It ends by tagging every new entity with XData that holds
' the geometry's handle, so the next run can find and purge them. Form settings are read from the
' registry on load and written back on every close.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Partial Public Class AliStation
    ''' <summary>
    ''' Shared state for the form, Nothing until a list selection or a pick fills it; Accept_Click
    ''' reads its stations, length, name and geometry id.
    ''' </summary>
    Private AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' The registered application name, used both as the group 1001 selection filter when purging
    ''' and as the XData application written onto new entities, which links one run's output to the
    ''' next run's purge.
    ''' </summary>
    Private Const AppNam As String = "DSMW_CENLABEL"
    ''' <summary>
    ''' Registry subkey under "MapWorks" for the saved form settings, and also the topic key passed
    ''' to ShowHelp.
    ''' </summary>
    Private Const ObjKey As String = "AliStaCen"
    ' == Main Form Control Buttons ==
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        ' == Check for Options ==
        Dim AliMaj As String = IIf(CenAli.Checked, "AliMajCen", "AliMajOfs")
        ' These template block names must be loadable from MapDefault.GenDatFol; each drawing pass
        ' below is skipped when its template fails to load.
        Dim AliMin As String = "AliMinMrk"
        Dim AliLin As String = "AliStaLin"
        Dim AliOfs As String = "AliStaOfs"
        ' == Collect Input Parameters ==
        Dim MinInc As Double = SupExtStrings.ToDouble(MinInt.Text)
        Dim MajInc As Double = SupExtStrings.ToDouble(MajInt.Text)
        Dim DrwFac As Double = SupExtStrings.ToDouble(DrwScl.Text)
        ' The two calls pass opposite signs of MinInc to RoundBy, and these values only bound the
        ' interval loop below; the exact begin and end stations are added to the list separately.
        Dim StaBeg As Double = SupGenDouble.RoundBy(AliInf.BegSta, MinInc)
        Dim StaEnd As Double = SupGenDouble.RoundBy(AliInf.EndSta, -MinInc)
        ' == Start the Transaction ==
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction
            ' == Get Drawing BlockTable and Primary Space ==
            Dim BlkOid As ObjectId = ActDbs.BlockTableId
            ' The block table is needed to look up template definitions by name; model space is
            ' opened for write because every new block reference and line is appended to it.
            Dim BlkTbl As BlockTable = BlkOid.GetObject(OpenMode.ForRead)
            Dim PriSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' == Determine If We Need to Purge Old ==
            If DelOld.Checked Then
                ' == Get Selection Set ==
                Dim SelSet As New List(Of ObjectId)
                Dim SelTyp As New List(Of TypedValue)
                ' Group code 1001 with AppNam limits the selection to entities carrying this
                ' command's XData, that is, output of earlier runs.
                SelTyp.Add(New TypedValue(1001, AppNam))
                Dim SelFil As New SelectionFilter(SelTyp.ToArray)
                ' PmtSel.Value is Nothing when no entity matches, and in that case nothing is
                ' erased.
                Dim PmtSel As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(SelTyp.ToArray))
                ' == Check Selection Set ==
                If PmtSel.Value IsNot Nothing Then
                    ' == Check Selection Object Reference ==
                    For Each SelOid As ObjectId In PmtSel.Value.GetObjectIds
                        ' An entity is marked for erasing when any group 1000 string equals the
                        ' upper-cased alignment name, or when any group 1005 handle refers to this
                        ' alignment's horizontal geometry. Entities tagged for other alignments
                        ' are left alone.
                        For Each ResBuf As TypedValue In DirectCast(SelOid.GetObject(OpenMode.ForRead), Entity).GetXDataForApplication(AppNam)
                            If ResBuf.TypeCode = 1000 Then
                                If ResBuf.Value = AliInf.AliNam.ToUpper Then
                                    SupExtObjectId.CheckAdd(SelSet, SelOid)
                                End If
                            ElseIf ResBuf.TypeCode = 1005 Then
                                If SupExtResultBuffer.HandleEquals(ResBuf, AliInf.HorOid) Then
                                    SupExtObjectId.CheckAdd(SelSet, SelOid)
                                End If
                            End If
                        Next
                    Next
                    ' == Purge selection set ==
                    ObjectErase(ActDbs, SelSet)
                End If
            End If
            ' == Place Station Marks 
            ' == Build List for Linked Entities ==
            Dim LnkSet As New List(Of ObjectId)
            ' == Establish Horizontal Geometry ==
            Dim HorCrv As Curve = DirectCast(AliInf.HorOid.GetObject(OpenMode.ForRead), Curve)
            ' The vertex list (points and bulges) drives the PI, PI-offset and vertex labels
            ' further down.
            Dim CrvPrm As List(Of Vertex3d) = SupExtFigures.GetData(HorCrv)
            ' == Check Templates ==
            If LoadFromPath(MapDefault.GenDatFol, AliMaj) And LoadFromPath(MapDefault.GenDatFol, AliMin) Then
                ' == Get Station Template ==
                ' ========
                ' Calculate stations based on minor interval.  Major stations are calculated based on
                ' criteria matches (multiple of the major interval) hence station label is bold and
                ' tick mark is longer.
                '
                ' This was  changed to avoid major stations targeting the wrong station.
                ' Previous method was to divide the alignment length by major interval and round this to 
                ' an integer.  Then working from this done station forward, use the major interval 
                ' to calulate the remaining major stations.  At the same time the original method calculated
                ' the MID minor stations.  In this method the minor station interval is not EVER guaranteed
                ' to hit the beginning and end stations!  If the length was not perfectly divisible by
                ' the major station length it would calculate a faulty final major marker, and an off centre
                ' final minor marker.
                ' ========
                Dim StaLst As New List(Of Double)
                ' ==Add starting Station== 
                StaLst.Add(AliInf.BegSta)
                ' The list starts with the exact begin station, then the interval stations, then
                ' the exact end station. For example, if BegSta is 1012.3, EndSta is 1240.8,
                ' MinInc is 50, and RoundBy yields 1050 and 1200, the list is 1012.3, 1050, 1100,
                ' 1150, 1200, 1240.8.
                Dim StaNow As Double = StaBeg
                ' == Add Stations to Enumerator ==
                Do While If(MinInc >= 0, StaNow <= StaEnd, StaNow >= StaEnd)
                    ' An end on the interval is already in the list once.
                    If StaNow <> AliInf.BegSta AndAlso StaNow <> AliInf.EndSta Then StaLst.Add(StaNow)
                    ' With a negative MinInc the loop counts down, so the condition is flipped to
                    ' stop once StaNow passes StaEnd in that direction.
                    StaNow += MinInc
                Loop
                ' == Add ending Station == 
                StaLst.Add(AliInf.EndSta)
                ' == Add Each Major & Minor Station ==
                For Each CurSta As Double In StaLst
                    ' == Check for final station end ==
                    If CurSta = StaLst(StaLst.Count - 1) Then CurSta = AliInf.TotLen + AliInf.BegSta
                    ' == Get Station Offset ==
                    Dim StaChk As Double = CurSta - AliInf.BegSta
                    ' == Get Station Location ==
                    Dim CurPnt As Point3d = HorCrv.GetPointAtDist(StaChk)
                    ' The last list entry is replaced by BegSta plus TotLen, so the final mark
                    ' lands at the full curve length. StaChk is the distance from the curve start,
                    ' as GetPointAtDist expects.
                    Dim CurRot As Double = 0
                    ' == Establish Station Azimuth ==
                    If StaChk = 0 Then
                        ' At distance 0 there is no point behind, so the direction is taken toward
                        ' a point 0.1 ahead. Elsewhere it is taken from a point 0.1 behind, with
                        ' the arguments swapped so both cases measure the same sense along the
                        ' curve.
                        CurRot = AngleMath(SupExtCurve.PointAtDist(HorCrv, (StaChk + 0.1), True), CurPnt)
                    Else
                        CurRot = AngleMath(CurPnt, SupExtCurve.PointAtDist(HorCrv, (StaChk - 0.1), True))
                    End If
                    ' == Check Station Type ==
                    Dim BlkNam As String = ""
                    Dim ATTLst As New Dictionary(Of String, String)
                    ' A station is major only when it is an exact multiple of MajInc. With MajInc
                    ' 100 and MinInc 50, 1100 is major, while 1150 and an unrounded begin such as
                    ' 1012.3 are minor.
                    If CurSta Mod MajInc = 0 Then
                        BlkNam = AliMaj
                        ' == Add Station Label to Major Marker ==
                        If CenAli.Checked Then
                            ' The centred label is turned a quarter turn, and its "0+00" text is
                            ' split at the literal plus sign; 1100 formats as "11+00", giving
                            ' MAJOR "11" and MINOR "00".
                            CurRot += Math.PI / 2
                            Dim Sta As String() = (CurSta).ToString("0+00").Split("+"c)
                            ATTLst.Add("MAJOR", Sta(0))
                            ATTLst.Add("MINOR", Sta(1))
                        Else
                            ' The offset label is turned a half turn and gets the whole "0+00"
                            ' string in one STATION attribute.
                            CurRot += Math.PI
                            ATTLst.Add("STATION", (CurSta).ToString("0+00"))
                        End If
                    Else
                        ' Minor marks get no attribute values, so their attributes keep the text
                        ' of the definition.
                        BlkNam = AliMin
                    End If
                    ' == Check Label Orientation
                    If MapDefault.LblTxtOri AndAlso SupGenMath.Math2Azimuth(CurRot) > 180 Then CurRot += Math.PI
                    ' == Load Station Mark Definition ==
                    Dim StaMrk As BlockTableRecord
                    ' The definition is opened to read its attribute definitions. The indexer
                    ' lookup relies on LoadFromPath having put the named block into the table.
                    BlkOid = BlkTbl(BlkNam)
                    StaMrk = BlkOid.GetObject(OpenMode.ForRead, False)
                    ' == Create Block Reference ==
                    Using BlkRef As New BlockReference(CurPnt, BlkTbl(BlkNam))
                        With BlkRef
                            .SetDatabaseDefaults
                            ' All marks are scaled uniformly by DrwFac, and each one is placed on
                            ' the layer named in DrwLay; LayerAdd returns that layer's id.
                            .ScaleFactors = New Scale3d(DrwFac, DrwFac, DrwFac)
                            .LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                            ' Colour index 0 is ByBlock.
                            .ColorIndex = 0
                            .Rotation = CurRot
                        End With
                        ' == Add Objects to Drawing and Transaction ==
                        PriSpc.AppendEntity(BlkRef)
                        ' The reference is appended and registered before its attributes, so each
                        ' attribute reference is added to an entity already in the database.
                        Tx.AddNewlyCreatedDBObject(BlkRef, True)
                        ' == Add Attributes ==
                        If StaMrk.HasAttributeDefinitions Then
                            ' Enumerating the definition yields all of its entities; only
                            ' attribute definitions produce attribute references.
                            For Each AttOid As ObjectId In StaMrk
                                Dim AttDef As Entity = Tx.GetObject(AttOid, OpenMode.ForWrite)
                                If TypeOf AttDef Is AttributeDefinition Then
                                    Using AttTpl As AttributeDefinition = AttDef
                                        Using AttVal As New AttributeReference
                                            With AttVal
                                                .SetDatabaseDefaults()
                                                ' == Set attribute properties to match block attribute ==
                                                .SetAttributeFromBlock(AttTpl, BlkRef.BlockTransform)
                                                ' == Reset value ==
                                                If ATTLst.ContainsKey(AttVal.Tag) Then .TextString = ATTLst(AttVal.Tag)
                                            End With
                                            ' A tag missing from ATTLst keeps the default text
                                            ' copied by SetAttributeFromBlock.
                                            BlkRef.AttributeCollection.AppendAttribute(AttVal)
                                            Tx.AddNewlyCreatedDBObject(AttVal, True)
                                        End Using
                                    End Using
                                End If
                            Next
                        End If
                        ' == Add Entity to Selection ==
                        LnkSet.Add(BlkRef.ObjectId)
                    End Using
                Next
            End If
            ' == Check for Offset Parallel ==
            With AliInf
                ' Records whether the offset template loaded; PI offset marks and tangent lines
                ' are drawn only when it did.
                Dim AliOfsExi As Boolean = False
                ' The whole label pass, including PI and vertex labels, depends on the label-line
                ' template loading.
                If LoadFromPath(MapDefault.GenDatFol, AliLin) Then
                    ' == Establish Offset Exists ==
                    AliOfsExi = LoadFromPath(MapDefault.GenDatFol, AliOfs)
                    ' == Build Chainage List for Labels ==
                    Dim PnoLst As New SortedDictionary(Of Double, String)
                    ' == Add Start End and End End ==
                    If LabBen.Checked Then
                        ' The keys are distances from the curve start, so BP is 0 and EP is
                        ' TotLen. The SortedDictionary draws labels in distance order and allows
                        ' only one label per distance. Add would throw on a repeated key, hence
                        ' the ContainsKey checks, which let the first tag added for a distance
                        ' win.
                        PnoLst.Add(0, "BP")
                        PnoLst.Add(AliInf.TotLen, "EP")
                    End If
                    If LabPct.Checked Then
                        ' CurveInfo maps distances along the curve to point tags; any tag other
                        ' than "BC" becomes PT.
                        Dim CrvInf As Dictionary(Of Double, String) = SupExtCurve.CurveInfo(HorCrv)
                        For Each Element As KeyValuePair(Of Double, String) In CrvInf
                            ' Any curve point not tagged "BC" is labelled PT, unless BP or EP
                            ' already holds that distance.
                            If Not PnoLst.ContainsKey(Element.Key) Then PnoLst.Add(Element.Key, IIf(Element.Value = "BC", "PC", "PT"))
                        Next
                    End If
                    ' == Add Individual Curve PI Station ==
                    If LabPis.Checked Or LabPip.Checked Or LabVtx.Checked Then
                        ' A zero bulge is a straight segment. A non-zero bulge is an arc from this
                        ' vertex to the next one (from the last vertex of a closed alignment back to
                        ' the first).
                        For I As Integer = 0 To CrvPrm.Count - 1
                            ' A vertex with a non-zero bulge starts an arc. The Mod pairs the last
                            ' vertex with the first, so a four-vertex list pairs 3 with 0.
                            If CrvPrm(I).Bulge <> 0 Then
                                ' GenCurve solves the arc from its two ends and the bulge; labels
                                ' are only produced when CrvSol reports a solution.
                                Using CurCrv As New GenCurve(CrvPrm(I).Point, CrvPrm((I + 1) Mod CrvPrm.Count).Point, CrvPrm(I).Bulge)
                                    If CurCrv.CrvSol Then
                                        ' == Add Station ==
                                        Dim CurPnlSta As Double = HorCrv.GetDistAtPoint(CurCrv.ArcMid)
                                        ' The PI label uses the distance of the arc midpoint, a
                                        ' point on the curve, not the tangent intersection, which
                                        ' lies off the curve.
                                        If LabPis.Checked AndAlso Not PnoLst.ContainsKey(CurPnlSta) Then PnoLst.Add(CurPnlSta, "PI")
                                        ' == Draw Station Offset
                                        If LabPip.Checked And AliOfsExi Then
                                            ' == Load Station Mark Definition ==
                                            Dim OfsDef As BlockTableRecord
                                            ' The offset mark is inserted at the tangent
                                            ' intersection with no rotation set.
                                            BlkOid = BlkTbl(AliOfs)
                                            OfsDef = BlkOid.GetObject(OpenMode.ForRead, False)
                                            ' == Create Block Reference ==
                                            Using BlkRef As New BlockReference(CurCrv.IntPnt, BlkTbl(AliOfs))
                                                With BlkRef
                                                    .SetDatabaseDefaults
                                                    .ScaleFactors = New Scale3d(DrwFac, DrwFac, DrwFac)
                                                    .LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                                                    .ColorIndex = 0
                                                End With
                                                ' == Add Objects to Drawing and Transaction ==
                                                PriSpc.AppendEntity(BlkRef)
                                                Tx.AddNewlyCreatedDBObject(BlkRef, True)
                                                ' == Add Station and Offset Values ==
                                                If OfsDef.HasAttributeDefinitions Then
                                                    For Each AttOid As ObjectId In OfsDef
                                                        Dim AttDef As Entity = Tx.GetObject(AttOid, OpenMode.ForWrite)
                                                        If TypeOf AttDef Is AttributeDefinition Then
                                                            Using AttTpl As AttributeDefinition = AttDef
                                                                Using AttVal As New AttributeReference
                                                                    With AttVal
                                                                        .SetDatabaseDefaults()
                                                                        ' == Set attribute properties to match block attribute ==
                                                                        .SetAttributeFromBlock(AttTpl, BlkRef.BlockTransform)
                                                                        ' == Reset value ==
                                                                        If AttVal.Tag.ToUpper = "STATION" Then
                                                                            ' STATION gets the arc-midpoint distance plus BegSta
                                                                            ' in the alignment station format. OFFSET gets
                                                                            ' ExtDis to two decimals. Tags are compared
                                                                            ' upper-cased.
                                                                            .TextString = Format(CurPnlSta + AliInf.BegSta, MapDefault.AliStaFmt)
                                                                        ElseIf AttVal.Tag.ToUpper = "OFFSET" Then
                                                                            .TextString = CurCrv.ExtDis.ToString("0.00")
                                                                        End If
                                                                    End With
                                                                    BlkRef.AttributeCollection.AppendAttribute(AttVal)
                                                                    Tx.AddNewlyCreatedDBObject(AttVal, True)
                                                                End Using
                                                            End Using
                                                        End If
                                                    Next
                                                End If
                                                ' == Add Entity to List ==
                                                LnkSet.Add(BlkRef.ObjectId)
                                            End Using
                                            ' == Draw Tangent Lines ==
                                            Dim BegLin As New Line(CurCrv.BegPnt, CurCrv.IntPnt)
                                            ' The two tangent lines run from the arc ends to the
                                            ' intersection. They go into LnkSet, so they get the
                                            ' same XData and are purged with the marks.
                                            With BegLin
                                                .SetDatabaseDefaults
                                                .LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                                                .ColorIndex = 0
                                            End With
                                            PriSpc.AppendEntity(BegLin)
                                            Tx.AddNewlyCreatedDBObject(BegLin, True)
                                            LnkSet.Add(BegLin.ObjectId)
                                            Dim EndLin As New Line(CurCrv.EndPnt, CurCrv.IntPnt)
                                            With EndLin
                                                .SetDatabaseDefaults
                                                .LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                                                .ColorIndex = 0
                                            End With
                                            PriSpc.AppendEntity(EndLin)
                                            Tx.AddNewlyCreatedDBObject(EndLin, True)
                                            LnkSet.Add(EndLin.ObjectId)
                                        End If
                                    End If
                                End Using
                            End If
                            ' == Add PP Point ==
                            If LabVtx.Checked Then
                                ' Each vertex gets a PP label unless BP, EP, PC, PT or PI already
                                ' holds its exact distance.
                                Dim VtxSta As Double = HorCrv.GetDistAtPoint(CrvPrm(I).Point)
                                If Not PnoLst.ContainsKey(VtxSta) Then PnoLst.Add(VtxSta, "PP")
                            End If
                        Next
                    End If
                    ' == Draw Marks ==
                    For Each PvmPno As KeyValuePair(Of Double, String) In PnoLst
                        ' == Check offset to station ==
                        Dim StaChk As Double = PvmPno.Key
                        ' Only non-negative distances are drawn.
                        If StaChk >= 0 Then
                            ' == Establish Template Attribute ==
                            Dim StaTpl As String = "<Sta>"
                            ' == Establish Station Template Value
                            Select Case PvmPno.Value
                                ' BP, EP, PC and PT use the user's templates; PI and PP keep the
                                ' bare "<Sta>" template and show only the station. With TplBeg
                                ' "BP:<Sta>" and BegSta 1012.3, distance 0 becomes "BP:" followed
                                ' by 1012.3 in the alignment station format.
                                Case "BP" : StaTpl = TplBeg.Text
                                Case "EP" : StaTpl = TplEnd.Text
                                Case "PC" : StaTpl = TplCub.Text
                                Case "PT" : StaTpl = TplCue.Text
                            End Select
                            Dim CurPnt As Point3d = SupExtCurve.PointAtDist(HorCrv, StaChk, True)
                            ' == Load Template ==
                            Dim StaMrk As BlockTableRecord
                            BlkOid = BlkTbl(AliLin)
                            StaMrk = BlkOid.GetObject(OpenMode.ForRead, False)
                            ' == Create Block Reference ==
                            Using BlkRef As New BlockReference(CurPnt, BlkTbl(AliLin))
                                With BlkRef
                                    .SetDatabaseDefaults
                                    .ScaleFactors = New Scale3d(DrwFac, DrwFac, DrwFac)
                                    .LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                                    .ColorIndex = 0
                                    ' The direction uses a neighbour 0.1 ahead at the start and
                                    ' 0.1 behind elsewhere. The start case is turned half a turn
                                    ' to match, then every label is turned a quarter turn so it
                                    ' lies across the alignment.
                                    Dim OfsSta As Double = IIf(StaChk = 0, StaChk + 0.1, StaChk - 0.1)
                                    .Rotation = SupGenMath.AngleMath(CurPnt, SupExtCurve.PointAtDist(HorCrv, OfsSta, True))
                                    ' == Check for beginning tangent ==
                                    If StaChk = 0 Then .Rotation += Math.PI
                                    .Rotation += Math.PI / 2
                                End With
                                ' == Add Objects to Drawing and to Transaction ==
                                PriSpc.AppendEntity(BlkRef)
                                Tx.AddNewlyCreatedDBObject(BlkRef, True)
                                ' == Add Station Value ==
                                If StaMrk.HasAttributeDefinitions Then
                                    For Each AttOid As ObjectId In StaMrk
                                        Dim AttDef As Entity = Tx.GetObject(AttOid, OpenMode.ForWrite)
                                        If TypeOf AttDef Is AttributeDefinition Then
                                            Using AttTpl As AttributeDefinition = AttDef
                                                Using AttVal As New AttributeReference
                                                    With AttVal
                                                        .SetDatabaseDefaults()
                                                        ' == Set attribute properties to match block attribute ==
                                                        .SetAttributeFromBlock(AttTpl, BlkRef.BlockTransform)
                                                        ' Every attribute of the label block receives the
                                                        ' same text, the template with "<Sta>" replaced by
                                                        ' the formatted station.
                                                        .TextString = StaTpl.Replace("<Sta>", Format(StaChk + AliInf.BegSta, MapDefault.AliStaFmt))
                                                    End With
                                                    BlkRef.AttributeCollection.AppendAttribute(AttVal)
                                                    Tx.AddNewlyCreatedDBObject(AttVal, True)
                                                End Using
                                            End Using
                                        End If
                                    Next
                                End If
                                ' == Add Entity to List ==
                                LnkSet.Add(BlkRef.ObjectId)
                            End Using
                        End If
                    Next
                End If
            End With
            ' == Link Selection ==
            RegAppAdd(ActDbs, AppNam)
            ' The application is registered before writing XData, which needs a registered name.
            ' One buffer, the app name plus the geometry handle, is assigned to each new entity;
            ' this is the 1005 handle the purge step matches.
            Using NewRes As New ResultBuffer
                ' == Add XData with Alignment Description ==
                NewRes.Add(New TypedValue(1001, AppNam))
                ' == Link Horizontal Geometry Entity ==
                NewRes.Add(New TypedValue(1005, AliInf.HorOid.Handle))
                For Each EntOid As ObjectId In LnkSet
                    ' Each linked entity is reopened for write only to receive this XData.
                    DirectCast(EntOid.GetObject(OpenMode.ForWrite), Entity).XData = NewRes
                Next
            End Using
            ' ==  Commit the Transaction ==
            Tx.Commit()
        End Using
        ' Closing after the commit also raises FormClosing, which saves the settings.
        Me.Close()
    End Sub
    Private Sub AliLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles AliLst.SelectedIndexChanged
        ' The transaction is only used to read the alignment, so it ends without a commit.
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction
            ' == Get information on the selected alignment ==
            AliInf = Alignments.GetInfo(AliLst.Text)
            Dim AliGeo As Entity = AliInf.HorOid.GetObject(OpenMode.ForRead)
            ' The begin and end text boxes use two decimals, while the grid uses the alignment
            ' station format.
            BegSta.Text = Format(AliInf.BegSta, "0.00")
            EndSta.Text = Format(AliInf.EndSta, "0.00")
            ' == Update Grid ==
            WrkGrd.Rows.Clear()
            ' The grid holds label and value pairs. The extents come from ExtBox, with Z as
            ' elevation, Y as northing and X as easting. The toolbar buttons export this grid.
            WrkGrd.Rows.Add("Name:", AliInf.AliNam)
            WrkGrd.Rows.Add("BegSta:", AliInf.BegSta.ToString(MapDefault.AliStaFmt))
            WrkGrd.Rows.Add("EndSta:", AliInf.EndSta.ToString(MapDefault.AliStaFmt))
            WrkGrd.Rows.Add("Points:", AliInf.NumPts)
            WrkGrd.Rows.Add("Length:", AliInf.TotLen.ToString("0.00"))
            WrkGrd.Rows.Add("ElvMin:", AliInf.ExtBox.MinPoint.Z.ToString("0.00"))
            WrkGrd.Rows.Add("ElvMax:", AliInf.ExtBox.MaxPoint.Z.ToString("0.00"))
            WrkGrd.Rows.Add("NorMin:", AliInf.ExtBox.MinPoint.Y.ToString("0.00"))
            WrkGrd.Rows.Add("NorMax:", AliInf.ExtBox.MaxPoint.Y.ToString("0.00"))
            WrkGrd.Rows.Add("EasMin:", AliInf.ExtBox.MinPoint.X.ToString("0.00"))
            WrkGrd.Rows.Add("EasMax:", AliInf.ExtBox.MaxPoint.X.ToString("0.00"))
            ' Clearing the current cell removes the selection highlight; a loaded alignment
            ' enables Accept.
            WrkGrd.CurrentCell = Nothing
            Accept.Enabled = True
        End Using
    End Sub
    ''' <summary>
    ''' Lets the user pick the alignment in the drawing instead of choosing it from the list.
    ''' </summary>
    Private Sub AliPik_Click(sender As Object, e As System.EventArgs) Handles AliPik.Click
        ' == User Select Alignment ==
        Dim AliEnt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        AliEnt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim AliRes As PromptEntityResult = ActEdt.GetEntity(AliEnt)
        ' On cancel, a failed pick or a pick of anything but an alignment, AliInf and the list are
        ' left unchanged.
        If AliRes.Status = PromptStatus.OK Then
            ' == Save Selection Id ==
            Dim AliOid As ObjectId = AliRes.ObjectId
            ' == Start the Transaction ==
            Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction
                ' == Load Selection into List ==
                Dim PikInf As Alignments.AlignInfo = Alignments.GetInfo(AliOid)
                ' Only an entity that GetInfo reports as a valid alignment replaces AliInf and
                ' updates the list text and the command line.
                If PikInf.ValAli = True Then
                    AliInf = PikInf
                    ' == Set List Value ==
                    AliLst.Text = AliInf.AliNam
                    ' == Notify User ==
                    EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Closing without drawing still runs FormClosing, so the settings are saved either way.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    ' == Main Form Closure ==
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' == Save Values ==
        RegPutValue("MapWorks", ObjKey, "MajInt", MajInt.Text)
        ' Each control value is stored under "MapWorks" and ObjKey, and MainForm_Load reads it
        ' back with the matching key.
        RegPutValue("MapWorks", ObjKey, "MinInt", MinInt.Text)
        RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        RegPutValue("MapWorks", ObjKey, "CenAli", CenAli.Checked)
        RegPutValue("MapWorks", ObjKey, "OfsPar", OfsPar.Checked)
        RegPutValue("MapWorks", ObjKey, "LabBen", LabBen.Checked)
        RegPutValue("MapWorks", ObjKey, "LabPct", LabPct.Checked)
        RegPutValue("MapWorks", ObjKey, "LabPis", LabPis.Checked)
        RegPutValue("MapWorks", ObjKey, "LabPip", LabPip.Checked)
        RegPutValue("MapWorks", ObjKey, "LabVtx", LabVtx.Checked)
        RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwScl", DrwScl.Text)
        RegPutValue("MapWorks", ObjKey, "TplBeg", TplBeg.Text)
        RegPutValue("MapWorks", ObjKey, "TplEnd", TplEnd.Text)
        RegPutValue("MapWorks", ObjKey, "TplCub", TplCub.Text)
        RegPutValue("MapWorks", ObjKey, "TplCue", TplCue.Text)
    End Sub
    ' == Main Form Initial Load ==
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' == Set Window Color ==
        If SupExtEditor.DarkTheme(ActEdt) Then SupExtControls.SetDark(Me)
        ' == Add Debugging ==
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' == Retrieve Values ==
        MajInt.Text = RegGetValue("MapWorks", ObjKey, "MajInt", "100.0")
        MinInt.Text = RegGetValue("MapWorks", ObjKey, "MinInt", "50.0")
        DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "Alignment")
        ' TEXTSIZE is formatted to two decimals so it reads like a typed scale.
        DrwScl.Text = RegGetValue("MapWorks", ObjKey, "DrwScl", Format(Bricscad.ApplicationServices.Application.GetSystemVariable("TEXTSIZE"), "0.00"))
        CenAli.Checked = RegGetValue("MapWorks", ObjKey, "CenAli", True)
        OfsPar.Checked = RegGetValue("MapWorks", ObjKey, "OfsPar", False)
        LabBen.Checked = RegGetValue("MapWorks", ObjKey, "LabBen", True)
        LabPct.Checked = RegGetValue("MapWorks", ObjKey, "LabPct", True)
        LabPis.Checked = RegGetValue("MapWorks", ObjKey, "LabPis", False)
        LabPip.Checked = RegGetValue("MapWorks", ObjKey, "LabPip", False)
        LabVtx.Checked = RegGetValue("MapWorks", ObjKey, "LabVtx", False)
        DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)
        ' == Retrieve Values ==
        TplBeg.Text = RegGetValue("MapWorks", ObjKey, "TplBeg", "BP:<Sta>")
        TplEnd.Text = RegGetValue("MapWorks", ObjKey, "TplEnd", "EP:<Sta>")
        TplCub.Text = RegGetValue("MapWorks", ObjKey, "TplCub", "PC:<Sta>")
        TplCue.Text = RegGetValue("MapWorks", ObjKey, "TplCue", "PT:<Sta>")
        ' == Start the Transaction ==
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction
            ' == Get a list of alignment in the drawing ==
            Dim AliLst As List(Of String) = Alignments.GetList()
            ' Setting SelectedIndex to 0 raises SelectedIndexChanged, which loads AliInf and
            ' enables Accept. An empty list leaves AliInf Nothing and disables Accept.
            If AliLst.Count > 0 Then
                ' == Load list in control
                Me.AliLst.Items.AddRange(AliLst.ToArray)
                ' == Load first alingment
                Me.AliLst.SelectedIndex = 0
            Else
                Accept.Enabled = False
            End If
            ' == Add Layers ==
            DrwLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
        End Using
    End Sub
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' Shown runs after Load, so the warning appears only once the form is visible.
        If AliLst.Items.Count = 0 Then
            MsgBox("No Alignments Defined!", MsgBoxStyle.Exclamation, Me.Text)
            Accept.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Opens help for this command's topic, keyed by ObjKey.
    ''' </summary>
    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    ''' <summary>
    ''' Each toolbar handler passes WrkGrd, as last filled by SelectedIndexChanged, to a shared
    ''' output routine: the clipboard, Excel, a browser print view, a drawing table or Word.
    ''' </summary>
    Private Sub TblCpy_Click(sender As System.Object, e As System.EventArgs) Handles TbrCpy.Click
        Copy(WrkGrd)
    End Sub
    Private Sub TblExl_Click(sender As System.Object, e As System.EventArgs) Handles TbrExl.Click
        SendToExcel(WrkGrd, False)
    End Sub
    Private Sub TblPrt_Click(sender As System.Object, e As System.EventArgs) Handles TbrPrt.Click
        SendToBrowser(WrkGrd)
    End Sub
    Private Sub TbrTbl_Click(sender As System.Object, e As System.EventArgs) Handles TbrTbl.Click
        SendToTable(WrkGrd)
    End Sub
    Private Sub TblWrd_Click(sender As System.Object, e As System.EventArgs) Handles TbrWrd.Click
        SendToWord(WrkGrd, False)
    End Sub
End Class
