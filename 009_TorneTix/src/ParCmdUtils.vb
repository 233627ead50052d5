' Implements two interactive drawing commands over the active BricsCAD document: one splits
' selected lines, arcs and lightweight polylines at their mutual crossings, and one builds a
' parcel outline from typed deed calls. BreakAll does all of its work inside one transaction. It
' flattens the selection, gathers and de-duplicates intersection points, replaces each crossed
' curve with pieces, then erases repeated pieces. DeedEntry runs a prompt loop that draws each
' course as a line or arc in model space, each in its own short transaction. It keeps parallel
' lists of points, entities, script lines and per-call line counts that Undo unwinds together, and
' writes the script lines to a .scr file when the outline is ended or saved.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime

Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Imports System.Windows.Forms

Module ParCmdUtils

    ''' <summary>
    ''' Splits every selected curve wherever it crosses another selected curve. It marks each
    ''' distinct crossing with a point entity and then erases any resulting piece that repeats
    ''' another piece's geometry.
    ''' </summary>
    Public Sub BreakAll()
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'Define current document
        Dim curDoc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        'Define current database
        Dim curDb As Database = curDoc.Database

        'Define current editor
        Dim curEd As Editor = curDoc.Editor

        ' The whole command runs in this one transaction, and the commit below is reached even
        ' when the selection is cancelled, so the flattening, explosions, new pieces and erasures
        ' land together.
        Using trans As Transaction = curDb.TransactionManager.StartTransaction()

            'Open the Block table record for write
            Dim block As BlockTableRecord = CType(trans.GetObject(curDb.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)

            'Request for objects to be selected in the drawing area
            Dim filList As New List(Of TypedValue)
            ' The DXF type filter admits only lines, arcs and lightweight polylines, so every
            ' entity reached below is an Arc, Line or Polyline, and the later casts to Curve hold.
            filList.Add(New TypedValue(DxfCode.Start, "LINE,ARC,LWPOLYLINE"))
            Dim ssFilter As New SelectionFilter(filList.ToArray)

            Dim entSelRes As PromptSelectionResult = curEd.GetSelection(ssFilter)

            'If the prompt status is OK, objects were selected

            If (entSelRes.Status = PromptStatus.OK) Then

                ' Collects the curves to intersect: selected lines and arcs by their own ids, and
                ' each polyline through the ids of its exploded pieces rather than its own.
                Dim entLst As New List(Of ObjectId)

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating Objects ... ", False)
                Call SupGenSystem.DoEvents()

                'Translate objects to 2D Plane (Z = 0)
                For Each sObjId As ObjectId In entSelRes.Value.GetObjectIds()

                    ' Opened for write because each entity's Z values are overwritten to bring it
                    ' onto the Z = 0 plane.
                    Dim curObj As Entity = CType(trans.GetObject(sObjId, OpenMode.ForWrite), Entity)

                    If TypeOf (curObj) Is Arc Then

                        Dim arcObj As Arc = CType(curObj, Arc)

                        arcObj.Center = New Point3d(arcObj.Center.X, arcObj.Center.Y, 0)
                        arcObj.StartPoint = New Point3d(arcObj.StartPoint.X, arcObj.StartPoint.Y, 0)
                        arcObj.EndPoint = New Point3d(arcObj.EndPoint.X, arcObj.EndPoint.Y, 0)

                        entLst.Add(sObjId)

                    ElseIf TypeOf (curObj) Is Line Then

                        Dim linObj As Line = CType(curObj, Line)

                        linObj.StartPoint = New Point3d(linObj.StartPoint.X, linObj.StartPoint.Y, 0)
                        linObj.EndPoint = New Point3d(linObj.EndPoint.X, linObj.EndPoint.Y, 0)

                        entLst.Add(sObjId)

                    ElseIf TypeOf (curObj) Is Polyline Then

                        ' The elevation is zeroed before exploding so the lines and arcs produced
                        ' by Explode also lie at Z = 0.
                        CType(curObj, Polyline).Elevation = 0

                        Dim objColl As New DBObjectCollection()

                        curObj.Explode(objColl)

                        If (objColl.Count > 0) Then
                            For Each objEnt As Entity In objColl
                                ' Pieces take layer, colour and the other common properties from
                                ' the polyline and go into the current space, so they look like
                                ' the polyline they replace.
                                objEnt.SetPropertiesFrom(curObj)
                                block.AppendEntity(objEnt)
                                trans.AddNewlyCreatedDBObject(objEnt, True)
                                entLst.Add(objEnt.ObjectId)
                            Next
                            ' The polyline is erased only when Explode produced pieces; otherwise
                            ' it stays in the drawing and is left out of entLst, so it is never
                            ' intersected or broken.
                            curObj.Erase()
                        End If

                    End If

                Next

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Determining Points ... ", False)
                Call SupGenSystem.DoEvents()

                'Intersect objects
                Dim inxPntLst As New List(Of Point3d)
                Dim inxPntCol As New Point3dCollection

                ' Visits every ordered pair of distinct curves, so each crossing is found once
                ' from each side; the sort-and-skip pass below collapses those repeats.
                For Each sObjId1 As ObjectId In entLst
                    For Each sObjId2 As ObjectId In entLst
                        If Not sObjId1.Equals(sObjId2) Then
                            Dim curObj1 As Curve = trans.GetObject(sObjId1, OpenMode.ForRead)
                            Dim curObj2 As Curve = trans.GetObject(sObjId2, OpenMode.ForRead)
                            ' OnBothOperands keeps only points lying on both curves as drawn, not
                            ' on their extensions.
                            curObj1.IntersectWith(curObj2, Intersect.OnBothOperands, inxPntCol, IntPtr.Zero, IntPtr.Zero)

                            If inxPntCol.Count > 0 Then
                                For Each cPoin As Point3d In inxPntCol
                                    inxPntLst.Add(cPoin)
                                Next
                            End If
                        End If

                    Next
                Next

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Auditing Points ...    ", False)
                Call SupGenSystem.DoEvents()

                Dim newList As New List(Of Point3d)

                ' Sorting with Point3dByXY places equal points next to each other, which the
                ' following pass relies on to drop repeats by comparing only neighbours.
                inxPntLst.Sort(AddressOf SupExtPoint3d.Point3dByXY)

                If inxPntLst.Count > 0 Then

                    ' The first point seeds the result and the loop skips any point equal to the
                    ' last one kept. For example, sorted [A, A, B, B, B, C] becomes [A, B, C]; an
                    ' empty list stays empty.
                    Dim lastPnt As Point3d = inxPntLst(0)

                    newList.Add(lastPnt)

                    For Each srPnt As Point3d In inxPntLst

                        If Not srPnt.Equals(lastPnt) Then
                            newList.Add(srPnt)
                            lastPnt = srPnt
                        End If

                    Next

                End If

                inxPntLst = newList

                'Visualize segregated points

                For Each sPoint1 As Point3d In inxPntLst
                    ' Each unique crossing is drawn as a DBPoint in the current space and stays in
                    ' the drawing after the command.
                    Using dotOut As New DBPoint(sPoint1)
                        block.AppendEntity(dotOut)
                        trans.AddNewlyCreatedDBObject(dotOut, True)
                    End Using
                Next

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Breaking At Points ... ", False)
                Call SupGenSystem.DoEvents()

                Dim brkEntLst As New List(Of ObjectId)
                Dim rmvEntLst As New List(Of ObjectId)

                ' Each curve is cut at the crossings that lie on it away from its own ends; curves
                ' with no such crossing are left untouched and stay in entLst.
                For Each objId As ObjectId In entLst
                    Dim curObj As Curve = CType(trans.GetObject(objId, OpenMode.ForWrite), Curve)
                    Dim curIxPnts As New List(Of Point3d)

                    For Each inxPoint1 As Point3d In inxPntLst
                        Dim iPoint = curObj.GetClosestPointTo(inxPoint1, False)
                        ' A crossing counts for this curve when its nearest point on the curve is
                        ' within 0.01 of it. Points equal to the curve's start or end are dropped,
                        ' so curves meeting only end to end are not split, and Contains keeps each
                        ' point once.
                        If SupExtPoint3d.DistanceTo(iPoint, inxPoint1, False) < 0.01 AndAlso Not iPoint.Equals(curObj.StartPoint) AndAlso Not iPoint.Equals(curObj.EndPoint) AndAlso Not curIxPnts.Contains(inxPoint1) Then
                            curIxPnts.Add(inxPoint1)
                        End If
                    Next

                    'If Intersection points exists
                    If curIxPnts.Count > 0 Then

                        'Break objects at intersection points

                        If TypeOf (curObj) Is Arc Then

                            Dim arcObj As Arc = CType(curObj, Arc)

                            ' Keying by curve parameter orders the start, the crossings and the
                            ' end as they occur along the arc, so consecutive entries bound the
                            ' pieces.
                            Dim arcPnts As New SortedDictionary(Of Double, Point3d)

                            'Add start and end points

                            arcPnts.Add(curObj.GetParameterAtPoint(curObj.StartPoint), curObj.StartPoint)
                            arcPnts.Add(curObj.GetParameterAtPoint(curObj.EndPoint), curObj.EndPoint)

                            For Each inxPnt As Point3d In curIxPnts
                                Dim sngParam As Double = curObj.GetParameterAtPoint(inxPnt)
                                ' Skips a crossing whose parameter is already present, so two
                                ' points resolving to the same place on the arc cannot raise a
                                ' duplicate-key error.
                                If Not arcPnts.ContainsKey(sngParam) Then
                                    arcPnts.Add(curObj.GetParameterAtPoint(inxPnt), inxPnt)
                                End If
                            Next

                            curIxPnts.Clear()

                            For Each kvPair As KeyValuePair(Of Double, Point3d) In arcPnts
                                curIxPnts.Add(kvPair.Value)
                            Next

                            ' N ordered points yield N - 1 arcs. For example, an arc with one
                            ' interior crossing has keys start, crossing, end and is rebuilt as
                            ' two arcs sharing the original centre and radius.
                            For srtPos As Integer = 0 To curIxPnts.Count - 2

                                Using brkArc As New Arc()
                                    brkArc.Center = arcObj.Center
                                    brkArc.Radius = arcObj.Radius
                                    ' Each piece's angles are measured from the original centre to
                                    ' its two bounding points, as computed by AngleMath.
                                    brkArc.StartAngle = SupGenMath.AngleMath(arcObj.Center, curIxPnts(srtPos + 0))
                                    brkArc.EndAngle = SupGenMath.AngleMath(arcObj.Center, curIxPnts(srtPos + 1))
                                    brkArc.SetPropertiesFrom(arcObj)

                                    block.AppendEntity(brkArc)
                                    trans.AddNewlyCreatedDBObject(brkArc, True)
                                    brkEntLst.Add(brkArc.ObjectId)

                                End Using

                            Next

                        ElseIf TypeOf (curObj) Is Line Then

                            ' Both ends join the crossings before sorting. For example, the line
                            ' (0,0)-(10,0) crossed at x = 7 and x = 3 gives 3, 7, 0, 10, which
                            ' SortByDist from (0,0) orders to 0, 3, 7, 10 and turns into three
                            ' lines.
                            curIxPnts.Add(curObj.StartPoint)
                            curIxPnts.Add(curObj.EndPoint)

                            SupExtPoint3d.SortByDist(curIxPnts, curObj.StartPoint)

                            For srtPos As Integer = 0 To curIxPnts.Count - 2

                                Using brkLin As New Line(curIxPnts(srtPos), curIxPnts(srtPos + 1))
                                    brkLin.SetPropertiesFrom(curObj)

                                    block.AppendEntity(brkLin)
                                    trans.AddNewlyCreatedDBObject(brkLin, True)
                                    brkEntLst.Add(brkLin.ObjectId)

                                End Using

                            Next

                        End If

                        'Register Removable Entities
                        rmvEntLst.Add(objId)
                        ' The original is erased only after its pieces exist, and its id is
                        ' recorded so it can be dropped from entLst below.
                        curObj.Erase()

                    End If

                Next

                'Consolidate like objects
                For Each bkLinIds As ObjectId In brkEntLst
                    ' After these two loops entLst holds the new pieces plus every curve that was
                    ' not broken, which is the set checked for repeats.
                    entLst.Add(bkLinIds)
                Next

                For Each rmvLinIds As ObjectId In rmvEntLst
                    entLst.Remove(rmvLinIds)
                Next

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Duplicate Checking ... ", False)
                Call SupGenSystem.DoEvents()

                Dim arcLst As New List(Of ObjectId)
                Dim linLst As New List(Of ObjectId)

                For Each objId1 As ObjectId In entLst
                    ' Erased ids are skipped, so originals replaced by pieces are never opened.
                    If Not objId1.IsErased Then
                        Dim curObj As Entity = CType(trans.GetObject(objId1, OpenMode.ForWrite), Entity)
                        If TypeOf (curObj) Is Arc Then
                            arcLst.Add(objId1)
                        ElseIf TypeOf (curObj) Is Line Then
                            linLst.Add(objId1)
                        End If
                    End If
                Next

                Dim rmvList As New List(Of ObjectId)

                For Each objId1 As ObjectId In arcLst
                    For Each objId2 As ObjectId In arcLst
                        ' Skipping an objId1 already marked lets only the first of two equal
                        ' curves mark the other. For example, with identical A and B, A marks B,
                        ' then B is skipped as objId1, so A survives.
                        If Not objId1.Equals(objId2) AndAlso Not rmvList.Contains(objId1) Then

                            'Compare Objects
                            Dim objArc1 As Arc = CType(trans.GetObject(objId1, OpenMode.ForRead), Arc)
                            Dim objArc2 As Arc = CType(trans.GetObject(objId2, OpenMode.ForRead), Arc)

                            ' Arcs count as repeats only when centre, start point and end point
                            ' are all equal.
                            If objArc1.Center.Equals(objArc2.Center) Then
                                If objArc1.StartPoint.Equals(objArc2.StartPoint) Then
                                    If objArc1.EndPoint.Equals(objArc2.EndPoint) Then
                                        rmvList.Add(objId2)
                                    End If
                                End If
                            End If

                        End If
                    Next
                Next

                For Each objId1 As ObjectId In linLst
                    For Each objId2 As ObjectId In linLst
                        If Not objId1.Equals(objId2) AndAlso Not rmvList.Contains(objId1) Then

                            'Compare Objects
                            Dim objLin1 As Line = CType(trans.GetObject(objId1, OpenMode.ForRead), Line)
                            Dim objLin2 As Line = CType(trans.GetObject(objId2, OpenMode.ForRead), Line)

                            ' Lines are repeats when their ends match in the same order; Continue
                            ' For skips the reversed test once a match is found.
                            If objLin1.StartPoint.Equals(objLin2.StartPoint) Then
                                If objLin1.EndPoint.Equals(objLin2.EndPoint) Then
                                    rmvList.Add(objId2)
                                    Continue For
                                End If
                            End If

                            ' Also treats a reversed line as a repeat, so (0,0)-(5,0) and
                            ' (5,0)-(0,0) leave only one line.
                            If objLin1.StartPoint.Equals(objLin2.EndPoint) Then
                                If objLin1.EndPoint.Equals(objLin2.StartPoint) Then
                                    rmvList.Add(objId2)
                                End If
                            End If

                        End If

                    Next
                Next

                ' Marked repeats are erased inside the same transaction, so they disappear with
                ' the commit below.
                For Each remObjId As ObjectId In rmvList
                    CType(trans.GetObject(remObjId, OpenMode.ForWrite), Entity).Erase()
                Next

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Objects ... Done.", True)
                Call SupGenSystem.DoEvents()

            End If

            trans.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Draws a parcel outline from deed calls entered one at a time and records them as script
    ''' lines. Each straight call becomes a line and each curve an arc. The keywords end with
    ''' closure figures, change the output file, save part-way, or undo the last call.
    ''' </summary>
    Public Sub DeedEntry()
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' totDis sums the drawn length of every line and arc and is the perimeter used for the
        ' closure ratio; Undo subtracts the removed curve's length.
        Dim totDis As Double = 0
        Dim uisDis As Double = 0

        ' Holds one entry per call, giving how many datLst lines that call added (two for a
        ' course, five for a curve), so Undo can remove exactly those.
        Dim schLst As New List(Of Integer)
        ' Holds the start point followed by the end of each call, so its last element is always
        ' where the next call begins.
        Dim pobLst As New List(Of Point3d)

        ' Ids of the drawn lines and arcs in entry order; Undo erases the last one.
        Dim entLst As New List(Of ObjectId)

        ' The drawing's unit code, used to scale chains, links and rods into drawing units.
        Dim docUnt As Integer = SupExtEditor.Units(SupExtEditor.ActEdt)

        ' Script lines go in this order: this header, the parcel name, the start point as X,Y, two
        ' lines per straight call (the call as typed and the distance in drawing units), five per
        ' curve (Curve, the turn, the method and both parameters as typed), then "E" and two
        ' closure lines.
        Dim datLst As New List(Of String)({"ParDedInp"})

        ' The default parcel name is a date-time key, also used as the script file name if the
        ' name prompt is accepted unchanged or cancelled.
        Dim prcNam As String = SupExtDateTime.DateTimeKey(Nothing)

        Dim outFil As String = SupExtEditor.DwgPath(SupExtEditor.ActEdt) + prcNam + ".scr"

        Dim nmePmt As New PromptStringOptions(vbCrLf + "DS> Parcel Name: ")

        nmePmt.DefaultValue = prcNam

        Dim namPrs As PromptResult = SupExtEditor.ActEdt.GetString(nmePmt)

        If namPrs.Status = PromptStatus.OK Then
            prcNam = namPrs.StringResult
        End If

        ' The output path is rebuilt because the name may have changed; it is the drawing's folder
        ' plus the name plus .scr.
        outFil = SupExtEditor.DwgPath(SupExtEditor.ActEdt) + prcNam + ".scr"

        Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Default Script [" + outFil + "]", True)

        datLst.Add(prcNam)

        'Obtain Start Point
        Dim stpPmt As New PromptPointOptions(vbCrLf + "DS> Starting Point: ")
        Dim stpPrs As PromptPointResult = SupExtEditor.ActEdt.GetPoint(stpPmt)

        If stpPrs.Status = PromptStatus.OK Then

            Dim SPoint As Point3d = stpPrs.Value
            pobLst.Add(SPoint)

            Dim isDone As Boolean = False
            ' The marker at the current point is redrawn after every call so the user can see
            ' where the next call starts.
            Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, pobLst(pobLst.Count - 1), 8)
            SupExtEditor.ActEdt.UpdateScreen()

            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Output File [" + outFil + "]", True)
            datLst.Add(SPoint.X.ToString + "," + SPoint.Y.ToString)

            'Start data input loop

            Do Until isDone

                Dim kyw As String = ""
                Dim aziSym As String = IIf(TorneTix.MapDefault.GenUseAzi, "DS> Azimuth (DDD.MMSS)", "DS> Bearing (QDD.MMSS)")
                Dim bdmPmt As New PromptKeywordOptions(vbCrLf + aziSym)

                bdmPmt.AllowNone = True
                ' Arbitrary input lets a typed bearing or azimuth come back in StringResult
                ' alongside the keywords; any status other than OK ends the loop below without
                ' writing the file.
                bdmPmt.AllowArbitraryInput = True
                bdmPmt.Keywords.Add("Curve")
                ' End is offered only once the start point and at least two call ends exist.
                If pobLst.Count > 2 Then bdmPmt.Keywords.Add("End")
                bdmPmt.Keywords.Add("File")
                bdmPmt.Keywords.Add("Save")
                bdmPmt.Keywords.Add("Undo")

                Dim bdmPrs As PromptResult = SupExtEditor.ActEdt().GetKeywords(bdmPmt)

                If bdmPrs.Status = PromptStatus.OK Then

                    kyw = bdmPrs.StringResult

                    Select Case kyw

                        Case Is = "Curve"

                            ' A curve needs at least one earlier call, because it reads the two
                            ' most recent points from pobLst.
                            If schLst.Count > 0 Then

                                'Obtain Radial Turn Direction
                                Dim rdlPmt As New PromptKeywordOptions(vbCrLf + "DS> Turning")
                                rdlPmt.Keywords.Add("Left")
                                rdlPmt.Keywords.Add("Right")
                                Dim rdlPrs As PromptResult = SupExtEditor.ActEdt.GetKeywords(rdlPmt)

                                ' Either an OK or a Keyword status counts as a chosen direction;
                                ' TurnFromString turns the word into the turn passed to
                                ' CircularArcBy.
                                If rdlPrs.Status = PromptStatus.OK Or rdlPrs.Status = PromptStatus.Keyword Then

                                    Dim turDir As String = rdlPrs.StringResult

                                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, vbCrLf + "DS> Bulge, Chord, Delta, Length, Radius, Tangent", True)

                                    'Obtain Curve Witch Method

                                    Dim curPmt As New PromptKeywordOptions(vbCrLf + "DS> Method")
                                    Dim curLst As New List(Of String)({"CR", "DR"})
                                    For Each curstr As String In curLst
                                        curPmt.Keywords.Add(curstr)
                                    Next
                                    curPmt.Keywords.Default = "CR"
                                    Dim curPrs As PromptResult = SupExtEditor.ActEdt().GetKeywords(curPmt)

                                    If curPrs.Status = PromptStatus.OK Then

                                        Dim prmPm1 As New PromptDoubleOptions(vbCrLf + "DS> Parameter One:")
                                        Dim prmPr1 As PromptDoubleResult = SupExtEditor.ActEdt().GetDouble(prmPm1)

                                        If prmPr1.Status = PromptStatus.OK Then

                                            Dim prmPm2 As New PromptDoubleOptions(vbCrLf + "DS> Parameter Two:")
                                            Dim prmPr2 As PromptDoubleResult = SupExtEditor.ActEdt().GetDouble(prmPm2)

                                            If prmPr2.Status = PromptStatus.OK Then

                                                'Create Circular Arc
                                                Dim elfMtc As String = curPrs.StringResult
                                                Dim para01 As Double = prmPr1.Value
                                                Dim para02 As Double = prmPr2.Value
                                                Dim prvPos As Point3d = pobLst(pobLst.Count - 1)
                                                ' prvPos is the current point and stpPos the point
                                                ' before it, so both method calls receive the last
                                                ' course's two ends.
                                                Dim stpPos As Point3d = pobLst(pobLst.Count - 2)
                                                Dim cirArc As New CircularArc3d

                                                Select Case elfMtc

                                                    Case Is = "CR"
                                                        cirArc = CircularArcBy.ChordRadius(prvPos, stpPos, para01, para02, SupExtCircularArc.TurnFromString(turDir))

                                                    Case Is = "DR"
                                                        ' The first parameter for DR is typed as DDD.MMSS
                                                        ' and converted to decimal degrees through its
                                                        ' string form before building the arc.
                                                        para01 = SupGenConvert.Dms2DD(CStr(para01))
                                                        cirArc = CircularArcBy.DeltaRadius(prvPos, stpPos, para01, para02, SupExtCircularArc.TurnFromString(turDir))

                                                    Case Else
                                                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Curve Parameter Mismatch, Contact AlreMex !!!", True)

                                                End Select

                                                Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

                                                'Add Arc Segment
                                                Using objTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()

                                                    ' The arc is added to model space in its own
                                                    ' transaction, so each call is committed as soon as
                                                    ' it is drawn.
                                                    Dim cirObj As Arc = SupExtBlockRec.AddArc(SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite), cirArc)
                                                    entLst.Add(cirObj.ObjectId)

                                                    ' The drawn arc runs counter-clockwise, so the curve's
                                                    ' own end (for either turn) is the next course's start.
                                                    pobLst.Add(cirArc.EndPoint)

                                                    Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, pobLst(pobLst.Count - 1), 8)

                                                    cirObj.Dispose()
                                                    objTrn.Commit()

                                                End Using

                                                ' The arc's 2D length joins the perimeter; the
                                                ' datLst entries and the 5 in schLst must stay in
                                                ' step so Undo removes exactly these lines.
                                                totDis += SupExtCircularArc.ArcLength2D(cirArc)
                                                datLst.AddRange({kyw, turDir, elfMtc, prmPr1.Value.ToString, para02.ToString})
                                                schLst.Add(5)

                                            End If
                                        End If
                                    End If

                                End If

                            Else

                                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> First segment cannot be a curve !!!", True)

                            End If

                        Case Is = "End"

                            datLst.Add("E")

                            ' Azimuth and distance run from the current point back to the start,
                            ' giving the misclosure direction and size.
                            Dim cloAzi As Double = SupGenMath.Azimuth(pobLst(pobLst.Count - 1), pobLst(0))
                            Dim cloDis As Double = SupGenMath.Distance(pobLst(pobLst.Count - 1), pobLst(0), False)
                            ' The precision ratio is perimeter over misclosure: 1500.00 over 0.25
                            ' gives 1/6000. Math.Round rounds to the nearest whole number; a Double holds
                            ' the ratio of a deed closing on its start (a zero or near-zero misclosure).
                            Dim cloRat As Double = Math.Round(totDis / cloDis)
                            Dim ratStr As String = "CloAzi: " + SupGenFormat.FmtDmsAng(cloAzi, 0) + " CloDis: " + cloDis.ToString("n4")
                            Dim disStr As String = "TotDis: " + totDis.ToString("n4") + " CloRat: " + "1/" + cloRat.ToString

                            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " + ratStr, True)
                            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " + disStr, True)
                            datLst.Add("; " + ratStr)
                            datLst.Add("; " + disStr)

                            ' When the file is locked nothing is written, yet the loop still ends
                            ' and the entries are kept only in memory until the method returns.
                            If Not SupGenSystem.FileInUse(outFil) Then
                                SupExtStrings.SaveFile(datLst, outFil)
                                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Output file created/updated.", True)
                            Else
                                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Output file locked, script running?", True)
                            End If

                            isDone = True

                        Case Is = "File"

                            ' The dialog only changes the target path; OverwritePrompt is off
                            ' because writing happens later on End or Save.
                            Using dlgFil As New SaveFileDialog
                                dlgFil.Filter = "CAD Script Files (*.scr)|*.scr"
                                dlgFil.Title = "Specify Script File"
                                dlgFil.OverwritePrompt = False
                                dlgFil.FileName = outFil

                                If dlgFil.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                    outFil = dlgFil.FileName
                                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Output File [" + outFil + "]", True)
                                End If
                            End Using

                        Case Is = "Save"

                            ' Saves the entries so far without the E line or closure lines, and
                            ' input continues.
                            SupExtStrings.SaveFile(datLst, outFil)

                        Case Is = "Undo"

                            If entLst.Count > 0 Then

                                Dim lsvNum As Integer = entLst.Count

                                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Removing Segment " & lsvNum & " ... ", False)
                                Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

                                'Remove entity from drawing, its length from the total, and from list
                                Using objTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                                    ' Curve length is taken as the distance at EndParam, which
                                    ' works for both lines and arcs before the entity is erased.
                                    Dim rmvCrv As Curve = entLst(entLst.Count - 1).GetObject(OpenMode.ForWrite)
                                    totDis -= rmvCrv.GetDistanceAtParameter(rmvCrv.EndParam)
                                    rmvCrv.Erase()
                                    objTrn.Commit()
                                End Using
                                entLst.RemoveAt(entLst.Count - 1)

                                ' schLst's last count (2 for a straight call, 5 for a curve) says
                                ' how many script lines to drop from the end of datLst.
                                Dim rvmObj As Integer = schLst(schLst.Count - 1)
                                datLst.RemoveRange(datLst.Count - rvmObj, rvmObj)
                                schLst.RemoveAt(schLst.Count - 1)

                                'Remove from points list,
                                pobLst.RemoveAt(pobLst.Count - 1)
                                'redraw marker at previous point
                                Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, pobLst(pobLst.Count - 1), 8)

                                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Removing Segment " & lsvNum & " ... Done.", True)

                            End If

                        Case Else

                            ' IIf evaluates both conversions before choosing, so kyw passes
                            ' through both Dms2DD and BrgQua2Az; the chosen result is the
                            ' direction in azimuth form.
                            Dim BDM As Double = CDbl(IIf(TorneTix.MapDefault.GenUseAzi, SupGenConvert.Dms2DD(kyw), SupGenConvert.BrgQua2Az(kyw)))

                            Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

                            ' A pointer drawn along the direction previews the course before the
                            ' distance is typed.
                            Call SupExtEditor.DrawPointer(SupExtEditor.ActEdt, pobLst(pobLst.Count - 1), BDM, 8)

                            Dim uisPmt As New PromptStringOptions(vbCrLf + "DS> Distance:")
                            Dim uisPrs As PromptResult = SupExtEditor.ActEdt().GetString(uisPmt)

                            If uisPrs.Status = PromptStatus.OK Then

                                Dim srtUis As String = uisPrs.StringResult.ToUpper

                                ' A plain number is taken as a distance in drawing units with no
                                ' conversion.
                                If IsNumeric(uisPrs.StringResult) Then

                                    uisDis = SupExtStrings.ToDouble(srtUis)

                                Else

                                    Dim varCot As String = ""
                                    Dim varCut As String = ""
                                    Dim varLut As String = ""
                                    Dim varRut As String = ""

                                    ' Digits before each C, L or R become chains, links or rods.
                                    ' For example, "2C15L" gives 2 chains and 15 links; digits
                                    ' after the last letter are ignored.
                                    For chrNum As Integer = 1 To srtUis.Length
                                        Dim dobCha As String = srtUis.Substring(chrNum - 1, 1)
                                        Select Case dobCha
                                            Case "C"
                                                varCut = varCot
                                                varCot = ""
                                            Case "L"
                                                varLut = varCot
                                                varCot = ""
                                            Case "R"
                                                varRut = varCot
                                                varCot = ""
                                            Case Else
                                                varCot = varCot + dobCha
                                        End Select
                                    Next

                                    uisDis = 0

                                    If SupExtStrings.IsValid(varCut) Then
                                        ' UnitScale converts each survey unit into the drawing's
                                        ' units and the three parts are summed.
                                        uisDis = uisDis + (SupExtStrings.ToDouble(varCut) * SupGenUnits.UnitScale(SupGenUnits.UnitAdvanced.eChain, docUnt))
                                    End If

                                    If SupExtStrings.IsValid(varLut) Then
                                        uisDis = uisDis + (SupExtStrings.ToDouble(varLut) * SupGenUnits.UnitScale(SupGenUnits.UnitAdvanced.eLink, docUnt))
                                    End If

                                    If SupExtStrings.IsValid(varRut) Then
                                        uisDis = uisDis + (SupExtStrings.ToDouble(varRut) * SupGenUnits.UnitScale(SupGenUnits.UnitAdvanced.eRod, docUnt))
                                    End If

                                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Converted Distance: " + uisDis.ToString("0.000"), True)

                                End If

                                Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

                                ' The call is recorded as typed and the distance in drawing units,
                                ' matching the 2 pushed onto schLst.
                                datLst.Add(kyw)
                                datLst.Add(uisDis.ToString)
                                schLst.Add(2)

                                'Add Line Segment
                                Using objTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()

                                    Dim cdmSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

                                    Dim tmpLin As New Line()
                                    tmpLin.SetDatabaseDefaults()
                                    tmpLin.StartPoint = pobLst(pobLst.Count - 1)
                                    ' The end point lies uisDis from the current point along BDM,
                                    ' computed by PntPolar.
                                    tmpLin.EndPoint = SupGenMath.PntPolar(pobLst(pobLst.Count - 1), BDM, uisDis, Double.MinValue)

                                    cdmSpc.AppendEntity(tmpLin)
                                    objTrn.AddNewlyCreatedDBObject(tmpLin, True)
                                    entLst.Add(tmpLin.ObjectId)

                                    ' The line's end becomes the start of the next call.
                                    pobLst.Add(tmpLin.EndPoint)

                                    tmpLin.Dispose()

                                    objTrn.Commit()

                                End Using

                                Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, pobLst(pobLst.Count - 1), 8)

                                totDis += uisDis

                            Else

                                ' Cancelling the distance prompt ends input without drawing the
                                ' call or writing the file.
                                isDone = True

                            End If

                    End Select

                Else

                    isDone = True

                End If

            Loop

        End If

        ' Clears temporary markers and pointers however the loop ended; drawn lines and arcs stay
        ' in the drawing.
        Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

    End Sub


End Module
