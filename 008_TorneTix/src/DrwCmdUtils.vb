' Provides five drawing commands for the active BricsCAD document. Each command prompts through
' ActEdt and works inside a transaction on ActDbs. They draw a least-squares line through selected
' single-point objects, outline a buffer around the points of selected objects, link survey points
' to arcs and lines through XData, draw a line midway between two lightweight polylines, and build
' Thiessen polygons of the drawing's survey points inside a boundary. Option choices are kept
' between runs through RegGetValue and RegPutValue under the "MapWorks" key. BufferZone and
' ThiessenPolygons build temporary curves, derive the final shapes from them and then erase or
' dispose of the temporaries in the same run.
Imports Teigha.Geometry
Imports Bricscad.Windows
Imports Bricscad.ApplicationServices
Imports Bricscad.PlottingServices
Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Bricscad.EditorInput

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Collections.Generic

Module DrwCmdUtils
    ''' <summary>
    ''' Draws one two-vertex polyline through the points of the selected objects. With exactly two
    ''' collected points it joins them directly. With three or more it fits a least-squares line in
    ''' a rotated frame and trims it to the span of the data. With fewer than two it draws nothing.
    ''' </summary>
    Public Sub BestFitLine()
        Call SetCommandHelp(ActEdt, "")
        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim tSS As PromptSelectionResult = ActEdt.GetSelection

        If tSS.Status = PromptStatus.OK Then
            ' Best fit of Pts
            Dim pnt1 As Point3d = Nothing, pnt2 As Point3d = Nothing
            ' Only entities for which SupExtEntity.Points returns exactly one point contribute
            ' here; entities yielding no point or several points are ignored.
            Dim entPtsAll As New List(Of Point3d)

            Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                ' Model space is opened for write before the points are counted, so it is open
                ' even in runs where no line ends up being drawn.
                Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                For Each oid As ObjectId In tSS.Value.GetObjectIds
                    Dim tEnt As Entity = tr.GetObject(oid, OpenMode.ForRead)
                    Dim entPts As List(Of Point3d) = SupExtEntity.Points(tEnt, 0)
                    If entPts.Count = 1 Then
                        entPtsAll.Add(entPts(0))
                    End If
                Next

                ' Two points need no fitting; they become the line's ends as they are.
                If entPtsAll.Count = 2 Then
                    pnt1 = entPtsAll(0)
                    pnt2 = entPtsAll(1)
                ElseIf entPtsAll.Count > 2 Then
                    Dim angDir As Double = 0
                    Dim entPtsOrd As List(Of Point3d) = Ordered(entPtsAll)
                    ' The direction from the first to the last point of the ordered list sets the
                    ' working angle for the rotation below.
                    Dim angBest As Double = Azimuth(entPtsOrd(0), entPtsOrd(entPtsOrd.Count - 1))
                    ' VB takes the first Case that matches, so 90 falls in the first branch (0)
                    ' and 180 in the second (-90). Every branch yields the same angle as 90 -
                    ' angBest modulo 360: 30 gives 60, 120 gives -30, 200 gives -110, and 300
                    ' gives 150, which is -210 + 360. An angle outside 0 to 360 leaves angDir at
                    ' 0.
                    Select Case angBest
                        Case 0 To 90
                            angDir = 90 - angBest
                        Case 90 To 180
                            angDir = 0 - (angBest - 90)
                        Case 180 To 270
                            angDir = 0 - (90 + (angBest - 180))
                        Case 270 To 360
                            angDir = 360 - angBest + 90
                    End Select

                    ' The points are rotated about the first ordered point by angDir. The rotation
                    ' by -angDir about the same point, further down, brings the fitted ends back
                    ' to drawing coordinates.
                    Dim entPtsRot As List(Of Point3d) = Rotated(entPtsOrd, entPtsOrd(0), angDir)

                    Dim pntMin As Point3d, pntMax As Point3d
                    ' PntExtents fills pntMin and pntMax by reference; only their X values are
                    ' used, as the ends of the fitted segment.
                    Call PntExtents(entPtsRot, pntMin, pntMax)

                    Dim SumX As Double = 0
                    Dim SumY As Double = 0
                    Dim SumXY As Double = 0
                    Dim SumXX As Double = 0
                    For Each pnt As Point3d In entPtsRot
                        SumX += pnt.X
                        SumY += pnt.Y
                        SumXY += pnt.X * pnt.Y
                        SumXX += pnt.X * pnt.X
                    Next

                    ' This is the ordinary least-squares slope (n*Sxy - Sx*Sy) / (n*Sxx - Sx^2).
                    ' For example, the points (0,0), (1,1) and (2,2) give n=3, Sx=Sy=3 and
                    ' Sxy=Sxx=5, so slope = (15-9)/(15-9) = 1. If every rotated X is equal, the
                    ' denominator is 0 and the Double division gives infinity or NaN instead of
                    ' throwing.
                    Dim slope As Double = (SupExtInteger.ToDouble(entPtsRot.Count) * SumXY - SumX * SumY) / (entPtsRot.Count * SumXX - SumX * SumX)
                    ' The intercept is (Sy - slope*Sx)/n. For the three points above this is (3 -
                    ' 3)/3 = 0.
                    Dim bint As Double = (SumY - slope * SumX) / entPtsRot.Count
                    ' The line is evaluated at the smallest and largest rotated X, so the drawn
                    ' segment spans exactly the range of the data and no further.
                    Dim Y1 As Double = slope * pntMin.X + bint
                    Dim Y2 As Double = slope * pntMax.X + bint

                    Dim entPtsFit As New List(Of Point3d)
                    ' Z is set to 0 here, and To2D drops it again when the vertices are added.
                    entPtsFit.Add(New Point3d(pntMin.X, Y1, 0))
                    entPtsFit.Add(New Point3d(pntMax.X, Y2, 0))

                    Dim entPtsRotInv As List(Of Point3d) = Rotated(entPtsFit, entPtsOrd(0), -angDir)
                    pnt1 = entPtsRotInv(0)
                    pnt2 = entPtsRotInv(entPtsRotInv.Count - 1)
                End If

                ' pnt1 and pnt2 start as the default Point3d (0,0,0), so fewer than two collected
                ' points leaves them equal to Origin and no line is drawn. A genuine end point
                ' lying exactly at (0,0,0) also suppresses the line.
                If pnt1.Equals(Point3d.Origin) = False And pnt2.Equals(Point3d.Origin) = False Then
                    Dim pln As New Polyline(2)
                    pln.SetDatabaseDefaults()
                    ' A bulge of 0 and widths of 0 make a plain straight segment.
                    pln.AddVertexAt(0, To2D(pnt1), 0, 0, 0)
                    pln.AddVertexAt(1, To2D(pnt2), 0, 0, 0)
                    cs.AppendEntity(pln)
                    tr.AddNewlyCreatedDBObject(pln, True)
                End If

                ' The transaction is committed whether or not a polyline was added.
                tr.Commit()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Outlines the area within a typed distance of every point of the selected objects and of the
    ''' straight legs between consecutive points of each object. Each point gets a temporary
    ''' circle-shaped closed polyline and each leg a temporary rectangle. All of these are turned
    ''' into regions and united, and the union is then replaced by plain polylines.
    ''' </summary>
    Public Sub BufferZone()
        Call SetCommandHelp(ActEdt, "")
        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim tSS As PromptSelectionResult = ActEdt.GetSelection

        If tSS.Status = PromptStatus.OK Then
            Dim OptDst As New PromptDistanceOptions(vbCr & vbLf & "DS> Offset Distance:")
            ' The distance prompt defaults to the current TEXTSIZE system variable.
            OptDst.DefaultValue = CDbl(Bricscad.ApplicationServices.Application.GetSystemVariable("TEXTSIZE"))

            Dim ResDst As PromptDoubleResult = ActEdt.GetDistance(OptDst)

            If ResDst.Status = PromptStatus.OK Then
                Dim oidBnd As New List(Of ObjectId)
                Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                    For Each oid As ObjectId In tSS.Value.GetObjectIds
                        Dim tEnt As Entity = tr.GetObject(oid, OpenMode.ForRead)
                        Dim entPts As List(Of Point3d) = SupExtEntity.Points(tEnt, 0)
                        ' pntPrv is reset for each entity, so no leg joins the last point of one
                        ' object to the first point of the next. Origin also stands for "no
                        ' previous point", so a vertex lying exactly at (0,0,0) starts no leg to
                        ' the vertex after it.
                        Dim pntPrv As Point3d = Point3d.Origin

                        For Each pt As Point3d In entPts
                            'POINTS
                            Dim plnPnt As New Polyline(2)
                            plnPnt.SetDatabaseDefaults()
                            ' Two vertices with bulge 1 each give two half-circles, which together
                            ' form a full circle of radius ResDst around pt. For pt=(10,5) and a
                            ' distance of 2, the vertices are (8,5) and (12,5).
                            plnPnt.AddVertexAt(0, New Point2d(pt.X - ResDst.Value, pt.Y), 1, 0, 0)
                            plnPnt.AddVertexAt(1, New Point2d(pt.X + ResDst.Value, pt.Y), 1, 0, 0)
                            plnPnt.Closed = True

                            cs.AppendEntity(plnPnt)
                            tr.AddNewlyCreatedDBObject(plnPnt, True)
                            oidBnd.Add(plnPnt.ObjectId)

                            'LINES
                            If pntPrv.Equals(Point3d.Origin) = False Then
                                Dim plnLin As New Polyline(4)
                                plnLin.SetDatabaseDefaults()

                                ' The four corners are offset from both ends of the leg by the
                                ' distance at +270 and +90 degrees from its azimuth, which gives a
                                ' rectangle 2*d wide with its long sides parallel to the leg. A
                                ' 10-unit leg with d=1 gives a 10 by 2 rectangle.
                                Dim angLin As Double = Azimuth(pntPrv, pt)

                                plnLin.AddVertexAt(0, To2D(PntPolar(pntPrv, angLin + 270, ResDst.Value, Double.MinValue)), 0, 0, 0)
                                plnLin.AddVertexAt(1, To2D(PntPolar(pt, angLin + 270, ResDst.Value, Double.MinValue)), 0, 0, 0)
                                plnLin.AddVertexAt(2, To2D(PntPolar(pt, angLin + 90, ResDst.Value, Double.MinValue)), 0, 0, 0)
                                plnLin.AddVertexAt(3, To2D(PntPolar(pntPrv, angLin + 90, ResDst.Value, Double.MinValue)), 0, 0, 0)
                                plnLin.Closed = True

                                cs.AppendEntity(plnLin)
                                tr.AddNewlyCreatedDBObject(plnLin, True)
                                oidBnd.Add(plnLin.ObjectId)
                            End If

                            pntPrv = pt
                        Next
                    Next

                    ' The temporary outlines are read back by ObjectId so that they can be passed
                    ' to Region.CreateFromCurves together.
                    Dim resTot As New DBObjectCollection
                    For Each oid As ObjectId In oidBnd
                        Dim ent As Entity = tr.GetObject(oid, OpenMode.ForRead)
                        resTot.Add(ent)
                    Next

                    ' CreateFromCurves returns one region per closed loop. Taking resSet(0)
                    ' requires that at least one point was found among the selected objects.
                    Dim resSet As DBObjectCollection = Region.CreateFromCurves(resTot)
                    Dim resReg As Region = resSet(0)
                    resReg.SetDatabaseDefaults()
                    ' Every other region is united into the first one. Each region that has been
                    ' merged away is disposed, because it was never added to the database.
                    For ind As Integer = 1 To resSet.Count - 1
                        resReg.BooleanOperation(BooleanOperationType.BoolUnite, resSet(ind))
                        resSet(ind).Dispose()
                    Next
                    cs.AppendEntity(resReg)
                    tr.AddNewlyCreatedDBObject(resReg, True)

                    ' The temporary polylines can only be erased once the regions have been built
                    ' from them.
                    Call ObjectErase(ActDbs, oidBnd)

                    ' The united region is converted to polylines, which are added to model space.
                    ' The region itself is then erased, leaving only the outline curves, possibly
                    ' several of them.
                    Dim resPls As DBObjectCollection = ToPolylines(resReg)
                    For Each pl As Entity In resPls
                        cs.AppendEntity(pl)
                        tr.AddNewlyCreatedDBObject(pl, True)
                    Next
                    resReg.Erase()

                    tr.Commit()
                End Using
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maintains XData links between survey points and the arcs and lines that pass through them.
    ''' Create/Existing tags each selected arc or line under DSMW_UPDATE with the handles of the
    ''' survey points found on it, and appends the geometry's handle to each such point's
    ''' DSCS_LNKGEOUPD list. Edit/Remove strips these records, and Update passes tagged geometry to
    ''' AppCommand.ObjectUpdate.
    ''' </summary>
    Public Sub LinkedGeom()
        'Initialize ...
        Call SetCommandHelp(ActEdt, "")
        Dim SvfApp As String = "DrwLnkGeo"

        Dim OptKyw As New PromptKeywordOptions(vbCr & vbLf & "DS> Option: ")
        OptKyw.Keywords.Add("Create")
        OptKyw.Keywords.Add("Edit")
        OptKyw.Keywords.Add("Update")
        ' The default keyword is the choice from the last run; it is saved again as soon as an
        ' answer is accepted.
        OptKyw.Keywords.Default = RegGetValue("MapWorks", SvfApp, "PriOpt", "Create")

        Dim ResKyw As PromptResult = ActEdt.GetKeywords(OptKyw)
        ' Both OK and None are accepted, and the chosen keyword is both saved and used for the
        ' dispatch below.
        If ResKyw.Status = PromptStatus.OK Or ResKyw.Status = PromptStatus.None Then
            RegPutValue("MapWorks", SvfApp, "PriOpt", ResKyw.StringResult)

            Select Case ResKyw.StringResult
                Case "Create"
                    Dim OptKyw1 As New PromptKeywordOptions(vbCr & vbLf & "DS> Create: ")
                    OptKyw1.Keywords.Add("Arc")
                    OptKyw1.Keywords.Add("Line")
                    OptKyw1.Keywords.Add("Existing")
                    ' The sub-option defaults to "Existing" until a choice has been saved under
                    ' MakOpt.
                    OptKyw1.Keywords.Default = RegGetValue("MapWorks", SvfApp, "MakOpt", "Existing")

                    Dim ResKyw1 As PromptResult = ActEdt.GetKeywords(OptKyw1)
                    If ResKyw1.Status = PromptStatus.OK Or ResKyw1.Status = PromptStatus.None Then
                        RegPutValue("MapWorks", SvfApp, "MakOpt", ResKyw1.StringResult)

                        Select Case ResKyw1.StringResult
                            Case "Arc"

                            Case "Line"

                            Case "Existing"
                                'Select Linear Geometry ...
                                Dim lGeoTyps As New List(Of TypedValue)
                                ' Group code 0 filters on the entity type, and the comma-separated
                                ' list matches either arcs or lines.
                                lGeoTyps.Add(New TypedValue(0, "ARC,LINE"))
                                Dim SelFlt As New SelectionFilter(lGeoTyps.ToArray)

                                'Have User Select Objects ...
                                Dim SelSet As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
                                If SelSet.Status = PromptStatus.OK Then
                                    'Get Arguments ...
                                    AppSupport.AppUpdAct = True

                                    ' AppSupport.AppUpdAct is set just before this transaction and
                                    ' cleared only after it, so the flag is raised for the whole
                                    ' run of XData writes below.
                                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                                        ' All survey points are loaded once and scanned in full
                                        ' for each selected object, so the work grows with objects
                                        ' times points.
                                        Dim ptsAll As List(Of SurveyPoint) = Points.GetAll

                                        For Each oid As ObjectId In SelSet.Value.GetObjectIds
                                            'Create and Init Objects
                                            Dim STrt As New ObjectId, SMid As New ObjectId, SEnd As New ObjectId

                                            ' The runtime class name decides which branch runs;
                                            ' only arcs and lines reach this point because of the
                                            ' selection filter.
                                            If oid.ObjectClass.Name = "AcDbArc" Then
                                                'Arc

                                                Dim ent As Arc = oid.GetObject(OpenMode.ForWrite)
                                                Dim pntSta As Point3d = ent.StartPoint
                                                Dim pntEnd As Point3d = ent.EndPoint

                                                'Search all Survey Points, get Points at Start, End and Mid-Point
                                                For Each sp As SurveyPoint In ptsAll
                                                    ' Both locations are rounded to 4 decimals and
                                                    ' compared in 2D, so Z is ignored. For example,
                                                    ' 99.99996 and 100.00004 both round to 100.0000 and
                                                    ' count as equal. The start is tested before the
                                                    ' end, and because the loop keeps running, the last
                                                    ' matching point wins each slot.
                                                    If To2D(Rounded(sp.Location, 4)).Equals(To2D(Rounded(pntSta, 4))) Then 'Start Point
                                                        STrt = sp.ObjectId
                                                    ElseIf To2D(Rounded(sp.Location, 4)).Equals(To2D(Rounded(pntEnd, 4))) Then 'End Point
                                                        SEnd = sp.ObjectId
                                                    ElseIf SMid.IsNull Then 'Mid-Point
                                                        Dim pntMid As Point3d = ent.GetClosestPointTo(sp.Location, False)
                                                        If Distance(pntMid, sp.Location, False) < 0.0001 Then
                                                            SMid = sp.ObjectId
                                                        End If
                                                    End If
                                                Next

                                                'Add XDATA to Arc Entity
                                                Call RegAppAdd(ActDbs, "DSMW_UPDATE")
                                                ' The DSMW_UPDATE name is registered through
                                                ' RegAppAdd just before this, because XData can only
                                                ' be stored under a registered application name. For
                                                ' arcs, the record is the name, "PLG", "SAC" and the
                                                ' start, mid and end handles, written whether or not
                                                ' each slot was matched.
                                                Using rbData As New ResultBuffer
                                                    rbData.Add(New TypedValue(1001, "DSMW_UPDATE"))
                                                    rbData.Add(New TypedValue(1000, "PLG"))
                                                    rbData.Add(New TypedValue(1000, "SAC"))
                                                    rbData.Add(New TypedValue(1005, STrt.Handle))
                                                    rbData.Add(New TypedValue(1005, SMid.Handle))
                                                    rbData.Add(New TypedValue(1005, SEnd.Handle))

                                                    ' Assigning XData replaces only the DSMW_UPDATE
                                                    ' record of the arc, so running Create again
                                                    ' overwrites that arc's earlier links.
                                                    ent.XData = rbData
                                                End Using
                                            End If

                                            If oid.ObjectClass.Name = "AcDbLine" Then
                                                'LINE

                                                Dim ent As Line = oid.GetObject(OpenMode.ForWrite)
                                                Dim pntSta As Point3d = ent.StartPoint
                                                Dim pntEnd As Point3d = ent.EndPoint

                                                'Search all Survey Points, get Points at Start and End
                                                For Each sp As SurveyPoint In ptsAll
                                                    If To2D(Rounded(sp.Location, 4)).Equals(To2D(Rounded(pntSta, 4))) Then 'Start Point
                                                        STrt = sp.ObjectId
                                                    ElseIf To2D(Rounded(sp.Location, 4)).Equals(To2D(Rounded(pntEnd, 4))) Then 'End Point
                                                        SEnd = sp.ObjectId
                                                    End If
                                                Next

                                                'Add XDATA to Line Entity
                                                Call RegAppAdd(ActDbs, "DSMW_UPDATE")
                                                ' The line record holds only "PLG" and two handles
                                                ' (start and end), so it carries one handle fewer
                                                ' than an arc's.
                                                Using rbData As New ResultBuffer
                                                    rbData.Add(New TypedValue(1001, "DSMW_UPDATE"))
                                                    rbData.Add(New TypedValue(1000, "PLG"))
                                                    rbData.Add(New TypedValue(1005, STrt.Handle))
                                                    rbData.Add(New TypedValue(1005, SEnd.Handle))

                                                    ent.XData = rbData
                                                End Using
                                            End If

                                            ' For lines SMid is still null, so only the start and
                                            ' end points get back-links.
                                            Dim oids As New List(Of ObjectId)({STrt, SMid, SEnd})

                                            For Each oidp As ObjectId In oids
                                                If oidp.IsValid = True Then
                                                    Dim oidsLnk As New List(Of ObjectId)
                                                    Dim ent As Entity = oidp.GetObject(OpenMode.ForWrite)
                                                    Dim rbLnk As ResultBuffer

                                                    'Check only Existing Geometry ...
                                                    If ent.GetXDataForApplication("DSCS_LNKGEOUPD") IsNot Nothing Then
                                                        rbLnk = ent.GetXDataForApplication("DSCS_LNKGEOUPD")
                                                        For Each rb As TypedValue In rbLnk
                                                            If rb.TypeCode = 1005 Then
                                                                SupExtObjectId.CheckAdd(oidsLnk, ObjMix2Oid(rb.Value))
                                                            End If
                                                        Next
                                                    End If

                                                    ' The current geometry's id is merged last, so the
                                                    ' rewritten list keeps the earlier links ahead of
                                                    ' it.
                                                    SupExtObjectId.CheckAdd(oidsLnk, oid)
                                                    Call RegAppAdd(ActDbs, "DSCS_LNKGEOUPD")
                                                    Using rbUpd As New ResultBuffer
                                                        rbUpd.Add(New TypedValue(1001, "DSCS_LNKGEOUPD"))
                                                        For Each oidl As ObjectId In oidsLnk
                                                            rbUpd.Add(New TypedValue(1005, oidl.Handle))
                                                        Next
                                                        ' The point's DSCS_LNKGEOUPD record is replaced by
                                                        ' the merged handle list; XData of other
                                                        ' applications on the point is left as it is.
                                                        ent.XData = rbUpd
                                                    End Using
                                                End If
                                            Next
                                        Next

                                        tr.Commit()
                                    End Using
                                    'Reset ...
                                    AppSupport.AppUpdAct = False
                                End If

                        End Select
                    End If

                Case "Edit"
                    Dim OptKyw1 As New PromptKeywordOptions(vbCr & vbLf & "DS> Edit: ")
                    OptKyw1.Keywords.Add("Remove")
                    OptKyw1.Keywords.Default = RegGetValue("MapWorks", SvfApp, "EdtOpt", "Remove")

                    Dim ResKyw1 As PromptResult = ActEdt.GetKeywords(OptKyw1)
                    If ResKyw1.Status = PromptStatus.OK Or ResKyw1.Status = PromptStatus.None Then
                        RegPutValue("MapWorks", SvfApp, "EdtOpt", ResKyw1.StringResult)

                        Select Case ResKyw1.StringResult
                            Case "Remove"
                                'Select Linear Geometry ...
                                Dim lGeoTyps As New List(Of TypedValue)
                                ' The filter means: type ARC, LINE or INSERT, and carrying XData
                                ' under at least one of the two application names. The -4 codes
                                ' open and close the OR group.
                                lGeoTyps.Add(New TypedValue(0, "ARC,LINE,INSERT"))
                                lGeoTyps.Add(New TypedValue(-4, "<OR"))
                                lGeoTyps.Add(New TypedValue(1001, "DSCS_LNKGEOUPD"))
                                lGeoTyps.Add(New TypedValue(1001, "DSMW_UPDATE"))
                                lGeoTyps.Add(New TypedValue(-4, "OR>"))
                                Dim SelFlt As New SelectionFilter(lGeoTyps.ToArray)

                                'Have User Select Objects ...
                                Dim SelSet As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
                                If SelSet.Status = PromptStatus.OK Then
                                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                                        For Each oid As ObjectId In SelSet.Value.GetObjectIds
                                            Dim ent As Entity = oid.GetObject(OpenMode.ForWrite)
                                            ' Writing a buffer that holds only the application
                                            ' name removes that application's XData. Because of
                                            ' the ElseIf, an entity carrying both records loses
                                            ' only DSCS_LNKGEOUPD in one run.
                                            If ent.GetXDataForApplication("DSCS_LNKGEOUPD") IsNot Nothing Then
                                                ent.XData = New ResultBuffer({New TypedValue(1001, "DSCS_LNKGEOUPD")})
                                            ElseIf ent.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing Then
                                                ent.XData = New ResultBuffer({New TypedValue(1001, "DSMW_UPDATE")})
                                            End If
                                        Next

                                        tr.Commit()
                                    End Using
                                End If

                        End Select
                    End If

                Case "Update"
                    'Select Linear Geometry ...
                    Dim lGeoTyps As New List(Of TypedValue)
                    lGeoTyps.Add(New TypedValue(0, "ARC,LINE"))
                    ' Group code 1001 in the filter requires DSMW_UPDATE XData, so only geometry
                    ' tagged by Create can be picked.
                    lGeoTyps.Add(New TypedValue(1001, "DSMW_UPDATE"))
                    Dim SelFlt As New SelectionFilter(lGeoTyps.ToArray)

                    'Have User Select Objects ...
                    Dim SelSet As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
                    If SelSet.Status = PromptStatus.OK Then
                        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim oids As New List(Of ObjectId)(SelSet.Value.GetObjectIds)
                            ' ObjectUpdate runs inside this transaction, which is committed after
                            ' it returns.
                            Call AppCommand.ObjectUpdate(oids)
                            tr.Commit()
                        End Using
                    End If

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Draws a polyline midway between exactly two selected lightweight polylines. It uses one of
    ''' two methods: pairing equally spaced samples along both and averaging each pair, or setting
    ''' the two at elevations -1 and +1 in a TIN and tracing its zero contour.
    ''' </summary>
    Public Sub PolylineMidway()
        'Initialize ...
        ActEdt.WriteMessage(vbLf & "DS> Select Two Polylines ...")
        Dim SelFlt As New SelectionFilter((New List(Of TypedValue) From {New TypedValue(0, "LWPOLYLINE")}).ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        If SelRes.Status = PromptStatus.OK Then
            Dim SelOid As New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            ' Any other count, whether one or three or more, goes to the "Incorrect Number
            ' Selected!" message.
            If SelOid.Count = 2 Then
                Dim OptKyw As New PromptKeywordOptions(vbCr & vbLf & "DS> Method ")
                OptKyw.Keywords.Add("Sampling")
                OptKyw.Keywords.Add("Triangulation")

                OptKyw.Keywords.Default = RegGetValue("MapWorks", "DrwPlnMid", "PriOpt", "Sampling")
                Dim ResKyw As PromptResult = ActEdt.GetKeywords(OptKyw)

                ' Here OK and Keyword are the accepted statuses; the saved keyword becomes next
                ' run's default.
                If ResKyw.Status = PromptStatus.OK Or ResKyw.Status = PromptStatus.Keyword Then
                    RegPutValue("MapWorks", "DrwPlnMid", "PriOpt", ResKyw.StringResult)

                    Select Case ResKyw.StringResult
                        Case "Sampling"
                            Dim OptInt As New PromptIntegerOptions(vbCr & vbLf & "DS> Number of Divisions:")
                            OptInt.DefaultValue = 100

                            Dim ResInt As PromptIntegerResult = ActEdt.GetInteger(OptInt)
                            If ResInt.Status = PromptStatus.OK Then
                                Dim NumDiv As Integer = ResInt.Value

                                Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                                    Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                                    'Get Initial Polylines ...
                                    Dim ent As Entity = SelOid(0).GetObject(OpenMode.ForRead)
                                    Dim plFrst As Polyline = ent
                                    ent = SelOid(1).GetObject(OpenMode.ForRead)
                                    Dim plScnd As Polyline = ent

                                    'Store Initial Lengths ...
                                    Dim LenOne As Double = plFrst.Length
                                    ' The step is the length divided by the number of divisions.
                                    ' For a length of 10 and 4 divisions the step is 2.5, so the
                                    ' distances become 0, 2.5, 5, 7.5 and 10.
                                    Dim DstOne As Double = LenOne / SupExtInteger.ToDouble(NumDiv)

                                    'Divide Segment 1 into equal segments ...
                                    Dim lstDist1 As New List(Of Double)
                                    lstDist1.Add(0)
                                    ' With 1 division the step equals the full length, the loop
                                    ' runs zero times, and only the two ends (0 and the length)
                                    ' are sampled.
                                    For i As Double = DstOne To LenOne - DstOne Step DstOne
                                        lstDist1.Add(i)
                                    Next
                                    lstDist1.Add(LenOne)
                                    Dim lstPnt1 As List(Of Point3d) = PointsAtDist(plFrst, lstDist1)

                                    'End Point of Segment 2 ...
                                    Dim LenScn As Double = plScnd.Length
                                    ' The second polyline gets the same number of divisions at its
                                    ' own spacing, so samples pair by fraction of length, not by
                                    ' absolute distance.
                                    Dim DstScn As Double = LenScn / SupExtInteger.ToDouble(NumDiv)

                                    'Divide Segment 2 into equal segments ...
                                    Dim lstDist2 As New List(Of Double)
                                    lstDist2.Add(0)
                                    For i As Double = DstScn To LenScn - DstScn Step DstScn
                                        lstDist2.Add(i)
                                    Next
                                    lstDist2.Add(LenScn)
                                    Dim lstPnt2 As List(Of Point3d) = PointsAtDist(plScnd, lstDist2)

                                    If Distance(lstPnt1(0), lstPnt2(0), False) > Distance(lstPnt1(0), lstPnt2(lstPnt2.Count - 1), False) Then lstPnt2.Reverse()

                                    'Average the X and Y values ...
                                    Dim lstAvg As New List(Of Point3d)
                                    ' Points are paired by index up to the shorter list. With a
                                    ' floating step, an extra or missing point near the end changes
                                    ' the count of one list.
                                    For i As Integer = 0 To Math.Min(lstPnt1.Count, lstPnt2.Count) - 1
                                        lstAvg.Add(HalfWayTo(lstPnt1(i), lstPnt2(i)))
                                    Next

                                    'Create Polylines ...
                                    Dim plMid As New Teigha.DatabaseServices.Polyline(lstAvg.Count)
                                    plMid.SetDatabaseDefaults()
                                    For Each pMid As Point3d In lstAvg
                                        plMid.AddVertexAt(plMid.NumberOfVertices, To2D(pMid), 0, 0, 0)
                                    Next
                                    cs.AppendEntity(plMid)
                                    tr.AddNewlyCreatedDBObject(plMid, True)

                                    tr.Commit()
                                End Using
                            End If
                        Case "Triangulation"
                            Dim lstPts As New List(Of Point3d)
                            Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                                'Get Initial Polylines ...
                                Dim ent As Entity = SelOid(0).GetObject(OpenMode.ForRead)
                                Dim plFrst As Polyline = ent
                                ent = SelOid(1).GetObject(OpenMode.ForRead)
                                Dim plScnd As Polyline = ent

                                ' Clones are used so that the selected polylines keep their own
                                ' elevations. The Using blocks dispose of the clones, which are
                                ' never added to the database.
                                Using plFrsClone As Polyline = plFrst.Clone
                                    Using plScnClone As Polyline = plScnd.Clone
                                        ' One line's vertices sit at -1 and the other's at +1, so
                                        ' the surface rises from the first line to the second.
                                        plFrsClone.Elevation = -1.0#
                                        plScnClone.Elevation = 1.0#

                                        lstPts.AddRange(SupExtEntity.Points(plFrsClone, -1).ToArray)
                                        lstPts.AddRange(SupExtEntity.Points(plScnClone, -1).ToArray)
                                    End Using
                                End Using

                                Dim tsrf As New TinSurface
                                tsrf.SetPoints(lstPts)
                                tsrf.Build(False)

                                ' Only the elevation 0 contour is requested, which lies midway in
                                ' height between the two lines' vertices.
                                Dim lstElev As New List(Of Double)({0.0})

                                '2. Establish the elevation list and create contour lines ...
                                Dim lstCtrs As List(Of List(Of Point3d)) = tsrf.Contours(lstElev, Nothing)

                                '3. Create Polyline(s) using the vertices (i.e. points defining the segments) ...
                                For Each lstPnts As List(Of Point3d) In lstCtrs
                                    ' Each contour piece becomes its own polyline, so the result
                                    ' can be more than one polyline.
                                    Dim pline As New Polyline(lstPnts.Count)
                                    pline.SetDatabaseDefaults()
                                    For Each pnt As Point3d In lstPnts
                                        ' To2D drops Z, so the result lies at the polyline's
                                        ' default elevation, not at 0 of the TIN by construction.
                                        pline.AddVertexAt(pline.NumberOfVertices, To2D(pnt), 0, 0, 0)
                                    Next

                                    cs.AppendEntity(pline)
                                    tr.AddNewlyCreatedDBObject(pline, True)
                                Next

                                tsrf = Nothing
                                tr.Commit()
                            End Using
                    End Select
                End If
            Else
                Call EchoString(ActEdt, "Incorrect Number Selected!", True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds Thiessen polygons for the survey points against a picked boundary polyline. The
    ''' points are triangulated, and the Voronoi edges inside the boundary are drawn as lines and
    ''' extended or trimmed to it. If Polygons is on, each cell is traced with TraceBoundary, tagged
    ''' with its survey point's data and optionally reported with its area.
    ''' </summary>
    Public Sub ThiessenPolygons()
        Dim SrvApp As String = "DrwThePol"
        DrawClear(ActEdt)

        'Entity Options ...
        Dim SelPrg As String, ExtSeg As String, RepOpt As String, TrmSol As String
        Dim SelPol As Boolean = False, RegObjId As ObjectId = ObjectId.Null

        ' The four options are "Yes"/"No" strings read from the registry, with the shown defaults
        ' when nothing has been saved yet.
        SelPrg = RegGetValue("MapWorks", SrvApp, "DrwPol", "No")
        ExtSeg = RegGetValue("MapWorks", SrvApp, "ExtSeg", "Yes")
        RepOpt = RegGetValue("MapWorks", SrvApp, "GenRep", "No")
        TrmSol = RegGetValue("MapWorks", SrvApp, "TrmSeg", "Yes")

        ' The loop runs until a polyline is picked or the prompt is cancelled. A keyword toggles
        ' its option and re-prompts, and any other status also re-prompts.
        Do While SelPol = False
            Call EchoString(ActEdt, String.Format("DS> Extend [{0}], Polygons [{1}], Report [{2}], Trim [{3}]", ExtSeg, SelPrg, RepOpt, TrmSol), True)

            'Select Boundary Polyline ...
            Dim EntOpt As New PromptEntityOptions(vbCr & vbLf & "DS> Boundary Polyline: ")
            EntOpt.SetRejectMessage(vbCr & vbLf & "DS> Select a Polyline.")
            EntOpt.AddAllowedClass(GetType(Polyline), True)
            EntOpt.Keywords.Add("Extend")
            EntOpt.Keywords.Add("Polygons")
            EntOpt.Keywords.Add("Report")
            EntOpt.Keywords.Add("Trim")

            Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
            If EntRes.Status = PromptStatus.Keyword Then
                Select Case EntRes.StringResult
                    Case "Extend"
                        ' Each keyword flips its option, for example "Yes" becomes "No"; IIf
                        ' returns Object, which is converted back to String on assignment.
                        ExtSeg = IIf(ExtSeg = "Yes", "No", "Yes")
                    Case "Polygons"
                        SelPrg = IIf(SelPrg = "Yes", "No", "Yes")
                    Case "Report"
                        RepOpt = IIf(RepOpt = "Yes", "No", "Yes")
                    Case "Trim"
                        TrmSol = IIf(TrmSol = "Yes", "No", "Yes")
                End Select

            ElseIf EntRes.Status = PromptStatus.OK Then
                ' Only a successful pick sets RegObjId. Cancel leaves it Null, so the IsValid test
                ' below ends the command.
                RegObjId = EntRes.ObjectId
                SelPol = True

            ElseIf EntRes.Status = PromptStatus.Cancel Then
                SelPol = True

            End If
        Loop

        '1. Get Points in Drawing ...
        If RegObjId.IsValid = True Then
            Dim ptsTot As List(Of SurveyPoint) = Nothing

            Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                'Get Points ...
                ptsTot = Points.SelectPoints("")

                tr.Commit()
            End Using

            If ptsTot.Count > 0 Then
                Dim polAre As Double = 0, lstPnts As New List(Of Point3d), lstErase As New List(Of ObjectId)

                ' The options are saved only here, after a boundary was picked and points were
                ' found, so toggles made in a run that is then cancelled are not kept.
                Call RegPutValue("MapWorks", SrvApp, "DrwPol", SelPrg)
                Call RegPutValue("MapWorks", SrvApp, "ExtSeg", ExtSeg)
                Call RegPutValue("MapWorks", SrvApp, "GenRep", RepOpt)
                Call RegPutValue("MapWorks", SrvApp, "TrmSeg", TrmSol)

                Dim lstSegsPrg As List(Of Segment) = Nothing
                Dim lstTrgsPrg As List(Of Triangle) = Nothing

                Dim lstLocs As List(Of Point3d) = Locations(ptsTot)

                Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                    'Determine Area of Polyline ...
                    Dim plBndAsp As Polyline = RegObjId.GetObject(OpenMode.ForRead)
                    ' polAre, the area of the original boundary, is later the base for the
                    ' report's percentages and for choosing the inner offset curve.
                    polAre = plBndAsp.Area

                    ' The flattened copy supplies the vertex list used for every inside/outside
                    ' test and is the curve that lines are trimmed against.
                    Dim plBndFlt As Curve = Flattened(plBndAsp)
                    lstPnts = SupExtCurve.Points(plBndFlt)

                    '2. Prepare for Generating Thiessen Polygons ...
                    lstTrgsPrg = Triangulation.Triangulate(lstLocs, False)
                    lstSegsPrg = New List(Of Segment)
                    For Each trg As Triangle In lstTrgsPrg
                        SegmentList.CheckAdd(lstSegsPrg, New Segment(trg.PointA, trg.PointB))
                        SegmentList.CheckAdd(lstSegsPrg, New Segment(trg.PointB, trg.PointC))
                        SegmentList.CheckAdd(lstSegsPrg, New Segment(trg.PointC, trg.PointA))
                    Next

                    For Each seg As Segment In lstSegsPrg
                        ' The triangle edges are shown with colour 8 through DrawLine; DrawClear
                        ' at the start of the command runs before they are drawn.
                        Call DrawLine(ActEdt, seg.BegPnt, seg.EndPnt, 8)
                    Next

                    Dim lstSegsVor As List(Of Segment) = lstTrgsPrg.Voronoi(4)

                    For Each svx As Segment In lstSegsVor
                        ' After this loop, any segment with exactly one end inside the boundary
                        ' starts at the inside end. The trim and intersection tests below rely on
                        ' BegPnt being that inside end.
                        If Encloses(lstPnts, svx.BegPnt) = False And Encloses(lstPnts, svx.EndPnt) = True Then
                            svx.Reverse()
                        End If
                    Next

                    For Each svx As Segment In lstSegsVor
                        ' Segments with both ends outside the boundary are skipped and never
                        ' drawn.
                        If Encloses(lstPnts, svx.BegPnt) Or Encloses(lstPnts, svx.EndPnt) Then
                            Dim entInts As New Point3dCollection
                            Dim vorLin As Line = cs.AddLine(svx.BegPnt, svx.EndPnt).GetObject(OpenMode.ForWrite)

                            ' For a segment whose EndInd is -1, ExtendArgument extends vorLin, the
                            ' argument, until it meets the real boundary, but only when Extend is
                            ' "Yes".
                            If svx.EndInd = -1 Then
                                If ExtSeg = "Yes" Then
                                    plBndAsp.IntersectWith(vorLin, Intersect.ExtendArgument, entInts, IntPtr.Zero, IntPtr.Zero)
                                End If
                            Else
                                If TrmSol = "Yes" Then
                                    ' A segment that crosses out of the boundary is extended
                                    ' through ExtendThis against the flattened boundary when Trim
                                    ' is "Yes"; segments fully inside are left as they are.
                                    If Encloses(lstPnts, svx.BegPnt) = True And Encloses(lstPnts, svx.EndPnt) = False Then
                                        vorLin.IntersectWith(plBndFlt, Intersect.ExtendThis, entInts, IntPtr.Zero, IntPtr.Zero)
                                    End If
                                End If
                            End If

                            If entInts.Count > 0 Then
                                Dim entPnts As List(Of Point3d) = ToList3D(entInts)
                                ' Extending yields hits on both sides of BegPnt, so the hits are
                                ' sorted nearest first. The first hit whose azimuth from BegPnt
                                ' matches the segment's own direction within 1e-8 is chosen. A hit
                                ' behind the start differs by 180 degrees and is skipped.
                                SortByDist(entPnts, svx.BegPnt)

                                For Each pnt As Point3d In entPnts
                                    If FuzzEqual(Azimuth(svx.BegPnt, pnt), Azimuth(svx.BegPnt, svx.EndPnt), 0.00000001) Then
                                        vorLin.EndPoint = pnt
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Every drawn line is queued for erasing, but the erase happens only
                            ' in the Polygons branch. With Polygons "No", these lines stay in the
                            ' drawing as the result.
                            lstErase.Add(vorLin.ObjectId)
                        End If
                    Next

                    plBndFlt.Dispose()
                    tr.Commit()
                End Using

                '3. Generate Polygons ...
                If SelPrg = "Yes" Then
                    Dim plBnds As New List(Of ObjectId)

                    'Make Points Invisible ...
                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                        ' The survey points are hidden while the cells are traced and made visible
                        ' again in the transaction that erases the Voronoi lines.
                        For Each pt As SurveyPoint In ptsTot
                            Dim ent As Entity = pt.ObjectId.GetObject(OpenMode.ForWrite)
                            ent.Visible = False
                        Next

                        tr.Commit()
                    End Using

                    Dim oneExt As Boolean = False, ptsOutSide As New List(Of SurveyPoint)

                    For Each pnt As SurveyPoint In ptsTot
                        ' Any survey point outside the boundary marks the need for extra seed
                        ' points, because its cell inside the boundary contains no survey point.
                        If Encloses(lstPnts, pnt.Location) = False Then
                            ptsOutSide.Add(pnt)
                            oneExt = True
                        End If
                    Next

                    Dim lstSC As New List(Of Point3d)

                    If oneExt = True Then
                        Dim offSet As Double = 2

                        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                            Dim polExp As Polyline = RegObjId.GetObject(OpenMode.ForRead)
                            ' The boundary is offset by 2 units, with the sign chosen by
                            ' Clockwise, and points from an offset polyline smaller than the
                            ' boundary become extra seeds. This transaction is disposed without
                            ' Commit, so the appended offset curves are rolled back and only lstSC
                            ' remains. If several qualify, the last one wins.
                            Dim outCrvs As DBObjectCollection = polExp.GetOffsetCurves(IIf(Clockwise(lstPnts), offSet, SupGenDouble.Inverted(offSet)))

                            For Each crv As DBObject In outCrvs
                                cs.AppendEntity(crv)
                                tr.AddNewlyCreatedDBObject(crv, True)

                                Dim ent As Entity = crv.ObjectId.GetObject(OpenMode.ForWrite)
                                If TypeOf ent Is Polyline Then
                                    Dim plnOut As Polyline = ent
                                    If plnOut.Area < polAre Then lstSC = SupExtEntity.Points(plnOut, offSet)
                                End If
                            Next
                        End Using
                    End If

                    'Get Extents of Boundary ...
                    Dim ExPart As Extents3d = SupExtPoint3d.Extents(lstPnts)
                    ' The view is zoomed to the boundary extents with a 0.05 margin before tracing
                    ' and restored with ZoomPrevious afterwards.
                    Call ZoomWindow(ActEdt, ExPart.MinPoint, ExPart.MaxPoint, 0.05F)

                    ' CMDECHO and NOMUTT quiet the command line during tracing; they are later set
                    ' back to the fixed values 1 and 0, not to the values they had before.
                    Call Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", 0)
                    Call Bricscad.ApplicationServices.Application.SetSystemVariable("NOMUTT", 1)

                    ' The seeds are every survey point location plus any inner offset points.
                    Dim lstPntsPly As New List(Of Point3d)
                    lstPntsPly.AddRange(lstLocs.ToArray)
                    lstPntsPly.AddRange(lstSC.ToArray)

                    Dim strtim As Date = Now
                    Dim lstExts As New List(Of Extents3d)

                    Call EchoString(ActEdt, "DS> Determining Polyline Areas ... ", False)
                    DoEvents()

                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim cs As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        For Each pol As Point3d In lstPntsPly
                            ' Each seed is traced with island detection off, and the result may
                            ' hold regions or polylines.
                            Dim colTrc As DBObjectCollection = ActEdt.TraceBoundary(pol, False)
                            For Each ent As DBObject In colTrc
                                If TypeOf ent Is Region Then
                                    Dim reg As Region = ent
                                    Dim colPly As DBObjectCollection = ToPolylines(reg)
                                    For Each pln As Teigha.DatabaseServices.Polyline In colPly
                                        ' Two seeds in the same cell produce identical outlines,
                                        ' so a polyline whose extents exactly equal one already
                                        ' kept is discarded. Converted duplicates are disposed
                                        ' here.
                                        If lstExts.Contains(pln.GeometricExtents) = False Then
                                            cs.AppendEntity(pln)
                                            tr.AddNewlyCreatedDBObject(pln, True)
                                            lstExts.Add(pln.GeometricExtents)
                                            plBnds.Add(pln.ObjectId)
                                        Else
                                            pln.Dispose()
                                        End If
                                    Next
                                End If
                                If TypeOf ent Is Polyline Then
                                    Dim pln As Polyline = ent
                                    If lstExts.Contains(pln.GeometricExtents) = False Then
                                        cs.AppendEntity(pln)
                                        tr.AddNewlyCreatedDBObject(pln, True)
                                        lstExts.Add(pln.GeometricExtents)
                                        plBnds.Add(pln.ObjectId)
                                    End If
                                End If
                                ' Anything never added to the database, such as the traced regions
                                ' and discarded polylines, has a null id and is disposed; added
                                ' polylines keep their ids and stay.
                                If ent.ObjectId.IsNull Then ent.Dispose()
                            Next
                        Next

                        tr.Commit()
                    End Using

                    EchoString(ActEdt, "DS> Determining Polyline Areas ... " & (Now.Subtract(strtim)).TotalSeconds.ToString("0.0000 Seconds"), True)
                    DoEvents()
                    Call ZoomPrevious(ActEdt)

                    Call Bricscad.ApplicationServices.Application.SetSystemVariable("NOMUTT", 0)
                    Call Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", 1)

                    'Make Points Visible ...
                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                        For Each pnt As SurveyPoint In ptsTot
                            Dim ent As Entity = pnt.ObjectId.GetObject(OpenMode.ForWrite)
                            ent.Visible = True
                        Next

                        ' The Voronoi lines are erased only now, after tracing, because
                        ' TraceBoundary needed them to close the cells.
                        ObjectErase(ActDbs, lstErase)

                        tr.Commit()
                    End Using

                    'Extend Points ...
                    Dim plOids As New List(Of ObjectId)
                    Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                        ' Each traced polygon is matched to a survey point so that the point's
                        ' data can be attached to it.
                        For Each oid As ObjectId In plBnds
                            Dim sPnt As SurveyPoint = Nothing
                            Dim entPly As Polyline = oid.GetObject(OpenMode.ForWrite)
                            Dim lstPnts1 As List(Of Point3d) = SupExtCurve.Points(entPly)

                            For Each pnt As SurveyPoint In ptsTot
                                ' The first survey point enclosed by the polygon is taken, and the
                                ' search stops there.
                                If Encloses(lstPnts1, pnt.Location) Then
                                    sPnt = pnt
                                    Exit For
                                End If
                            Next

                            ' A polygon enclosing no point is given to an outside point. This
                            ' happens when a triangle edge from that point crosses one of the
                            ' polygon's sides exactly at the edge's midpoint, which is where the
                            ' cell border shared with a neighbour crosses it.
                            If sPnt Is Nothing Then
                                For Each surPnt As SurveyPoint In ptsOutSide
                                    Dim lstPrjs As New List(Of Segment)
                                    For Each seg As Segment In lstSegsPrg
                                        ' Edges touching the outside point are collected with that
                                        ' point as their start, reversing an edge when the point
                                        ' is at its end.
                                        If FuzzEquals(seg.BegPnt, surPnt.Location, True) Then
                                            lstPrjs.Add(seg)
                                        ElseIf FuzzEquals(seg.EndPnt, surPnt.Location, True) Then
                                            lstPrjs.Add(seg.Reversed)
                                        End If
                                    Next

                                    Dim intPnt As Point3d = Nothing, onEdge As Boolean = False
                                    For Each lstPrj As Segment In lstPrjs
                                        For i As Integer = 0 To lstPnts1.Count - 2
                                            ' PntIntDirDir reports the crossing count and the
                                            ' crossing point; only a crossing equal to the edge
                                            ' midpoint (FuzzEquals) assigns the point.
                                            Dim ints As Integer = PntIntDirDir(lstPrj.BegPnt, lstPrj.EndPnt, lstPnts1(i), lstPnts1(i + 1), intPnt)
                                            If ints > 0 Then
                                                If FuzzEquals(intPnt, HalfWayTo(lstPrj.BegPnt, lstPrj.EndPnt), True) Then
                                                    sPnt = surPnt
                                                    onEdge = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If onEdge = True Then Exit For
                                    Next
                                    If sPnt IsNot Nothing Then Exit For
                                Next
                            End If

                            If sPnt IsNot Nothing Then
                                ' The fixed keys are followed by every entry of sPnt.Extended.
                                ' Dictionary.Add throws on a duplicate key, so Extended must not
                                ' reuse ObjectId, PointNum, Location or Describe.
                                Dim KeyVals As New Dictionary(Of String, String)
                                KeyVals.Add("ObjectId", AsString(sPnt.ObjectId))
                                KeyVals.Add("PointNum", sPnt.Point)
                                KeyVals.Add("Location", ToStringXYZ(sPnt.Location, "0.00"))
                                KeyVals.Add("Describe", sPnt.RawDescription)
                                For Each kv As KeyValuePair(Of String, String) In sPnt.Extended
                                    KeyVals.Add(kv.Key, kv.Value)
                                Next

                                SupExtEntity.SetExtended(entPly, KeyVals, "DSMW_XDATA")
                                ' Only polygons that received a point go into plOids, so the
                                ' report lists those alone.
                                plOids.Add(oid)

                                ' An assigned outside point is removed so that it cannot be given
                                ' to a second polygon.
                                If ptsOutSide.Contains(sPnt) Then ptsOutSide.Remove(sPnt)
                            End If
                        Next

                        tr.Commit()
                    End Using

                    'Extract Results ...
                    If RepOpt = "Yes" Then
                        ' polTot sums the areas of the reported polygons and is compared with the
                        ' boundary area in the summary rows.
                        Dim polTot As Double = 0
                        Dim repGrd As New DataGridView
                        Try
                            'Setup Table Grid ...
                            repGrd.AllowUserToAddRows = False
                            repGrd.RowHeadersVisible = False

                            repGrd.Columns.Add("COL000", "Point")
                            repGrd.Columns.Add("COL001", "Area")
                            repGrd.Columns.Add("COL002", "Percent")
                            repGrd.Columns.Add("COL003", "Description")

                            repGrd.Columns("COL000").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            ' Columns 1 and 2, Area and Percent, show three decimals and are
                            ' right-aligned like the point column.
                            For i As Integer = 1 To 2
                                repGrd.Columns(i).DefaultCellStyle.Format = "N3"
                                repGrd.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Next
                            repGrd.Tag = "Thiessen Polygons Report"

                            Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
                                For Each oid As ObjectId In plOids
                                    Dim KeyVals As Dictionary(Of String, String) = Nothing
                                    Dim pln As Polyline = oid.GetObject(OpenMode.ForRead)
                                    KeyVals = SupExtEntity.GetExtended(pln, "DSMW_XDATA")

                                    Dim k As Integer = repGrd.Rows.Add
                                    ' Numeric point numbers are stored as Integer and others as
                                    ' text, so the column can hold mixed types;
                                    ' PointNumSortCompare exists to handle that mix.
                                    If IsNumeric(KeyVals("PointNum")) Then
                                        repGrd("COL000", k).Value = ToInteger(KeyVals("PointNum"))
                                    Else
                                        repGrd("COL000", k).Value = KeyVals("PointNum")
                                    End If
                                    repGrd("COL001", k).Value = pln.Area
                                    ' The percent is the polygon area over the boundary area times
                                    ' 100; for example, 250 of 1000 gives 25.
                                    repGrd("COL002", k).Value = MultiplyBy(DivideBy(pln.Area, polAre), 100)
                                    repGrd("COL003", k).Value = KeyVals("Describe")
                                    polTot += pln.Area
                                Next
                            End Using
                            'Sort by Point Number ...
                            AddHandler repGrd.SortCompare, AddressOf PointNumSortCompare
                            ' The rows are sorted before the three summary rows are appended, so
                            ' the summary rows stay at the bottom.
                            repGrd.Sort(repGrd.Columns(0), ListSortDirection.Ascending)
                            repGrd.Rows.Add("", polTot, "", "Total of Rows")
                            repGrd.Rows.Add("", polAre, "", "Polyline Area")
                            ' The difference is the total of the reported rows minus the boundary
                            ' area. For example, 990 reported against a boundary of 1000 gives
                            ' -10.
                            repGrd.Rows.Add("", Subtract(polTot, polAre), "", "Area Difference")

                            Call PromptOutput(repGrd)

                        Finally
                            ' The grid is disposed in Finally, after PromptOutput has shown it,
                            ' even if building the report throws.
                            If repGrd IsNot Nothing Then repGrd.Dispose()
                        End Try
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The handler is attached only for the report's single Sort call on the point column.
    ''' </summary>
    Private Sub PointNumSortCompare(sender As Object, e As DataGridViewSortCompareEventArgs)
        ' Numeric point numbers sort before text ones; same-type values use the default order.
        If (TypeOf e.CellValue1 Is String) Xor (TypeOf e.CellValue2 Is String) Then
            ' A String cell sorts after an Integer cell: SortResult is 1 when the first value is
            ' the text one and -1 when the second is.
            e.SortResult = If(TypeOf e.CellValue1 Is String, 1, -1)
            e.Handled = True
        End If
    End Sub
End Module
