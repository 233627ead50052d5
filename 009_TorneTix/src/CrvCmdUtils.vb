' Arc-drawing commands for BricsCAD that gather points, distances, angles, keywords or picked
' entities through the active editor, show temporary dots and lines while prompting, and append a
' new arc to model space inside a transaction. Several routines hand three points, or a chord and
' a radius, to GenCurve and copy its CenPnt, BegAzi, EndAzi, ClkWis and Radius onto the Arc,
' converting azimuths to math angles because an Arc always sweeps counterclockwise from StartAngle
' to EndAngle. Other routines build the center themselves with the SupGenMath polar and
' intersection helpers, or replay ARC, LINE and ERASE through RunCommand. The prompts are nested,
' so a status other than OK at any step skips every later step, and routines that draw temporary
' markers clear them once the prompting is over.
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

''' <summary>
''' Every public Sub here runs a whole interactive command on its own, using the shared active
''' editor and active database, and keeps no state between calls.
''' </summary>
Public Module CrvCmdUtils
    ''' <summary>
    ''' Adds a second arc on the same circle that covers the part of the circle the picked arc
    ''' leaves out; the picked arc itself is only read and stays unchanged.
    ''' </summary>
    Public Sub Complement()
        'Purpose: Draw Arc Compliment of Picked Arc
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        'Pick Existing Arc
        Dim SlcArc As New PromptEntityOptions(vbLf & "DS> Select Existing Arc: ")
        'Selection Error
        SlcArc.SetRejectMessage(vbLf & "DS> Selection Error !")
        'Selection 
        SlcArc.AddAllowedClass(GetType(Arc), True)
        '
        Dim SelArc As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(SlcArc)
        '
        If SelArc.Status = PromptStatus.OK Then
            ' ObjectId.GetObject opens through the database's top transaction, so the selected arc
            ' has to be read inside this transaction rather than before it.
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                'Get the ModelSpace
                Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                'Get a copy of the selected arc
                Dim PikArc As Arc = CType(CType(SelArc.ObjectId.GetObject(OpenMode.ForRead), Arc).Clone, Arc)
                'Swap the begin/end angles of the copied arc
                SupGenShared.SwapWith(PikArc.StartAngle, PikArc.EndAngle)
                'Add the entity
                ModSpc.AppendEntity(PikArc)
                ' The clone begins as a new object that is not yet in the database, so it has to
                ' be appended and registered with the transaction to become a separate entity.
                ' Swapping the angles reverses the counterclockwise sweep: an arc from 0 to 90
                ' degrees gives a clone from 90 back around to 0, which is the remaining 270
                ' degrees.
                Trans.AddNewlyCreatedDBObject(PikArc, True)
                '
                Trans.Commit()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Draws an arc that begins at the second picked point and continues from the segment Pnt1 to
    ''' Pnt2, turning left or right, with a typed radius and arc length; the first point only fixes
    ''' the incoming direction.
    ''' </summary>
    Public Sub DirRadLen()
        ' These azimuths are in degrees, because SegAni below is converted to degrees before it is
        ' added to or subtracted from them.
        Dim ArcAziMid, ArcAziEnd As Double, ArcCenPnt As Point3d
        'Purpose   : Draw Circular Arc using direction-radius-length
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        'Get the current osnaps
        Dim OldOsnap As Short = CShort(Application.GetSystemVariable("OSMODE"))
        '
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Osnap Temporarily Set to EndPoint ...", True)
        'Evaluate the Osnap Options
        Application.SetSystemVariable("OSMODE", 1)
        'Input 1st End; 2nd End; Direction;
        'Input 1st End ...........................
        Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Segment Begin Point:")
        '
        Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt1)
        'Beginning Point ......................
        If Pnt1Res.Status = PromptStatus.OK Then
            'Show Begin Point
            SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt1Res.Value, 8)
            'Input 2nd End ...........................
            Dim Pnt2 As New PromptPointOptions(vbCrLf & "DS> Segment Ending Point:")
            ' With the base point set, the cursor rubber-bands from the begin point so the user
            ' can see the incoming segment while picking its end.
            Pnt2.UseBasePoint = True
            Pnt2.BasePoint = Pnt1Res.Value
            '
            Dim Pnt2Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt2)
            'Ending Point ..........................
            If Pnt2Res.Status = PromptStatus.OK Then
                'Show End Point
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt2Res.Value, 8)
                'Show Begin and End Points
                SupExtEditor.DrawLine(SupExtEditor.ActEdt, Pnt1Res.Value, Pnt2Res.Value, 4)
                'Input Curve Direction Left/Right.........................
                Dim CrvDir As New PromptKeywordOptions(vbCrLf & "DS> Curve Direction")
                ' The keyword strings must match the StringResult comparisons below exactly, since
                ' the center is chosen by comparing those strings.
                CrvDir.Keywords.Add("Left")
                CrvDir.Keywords.Add("Right")
                '
                Dim CrvDirRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(CrvDir)
                'Curve Direction ...............................
                If CrvDirRes.Status = PromptStatus.OK Then
                    'Input Curve Radius.........................
                    Dim CrvRad As New PromptDistanceOptions(vbCrLf & "DS> Radius Distance:")
                    '
                    Dim CrvRadRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(CrvRad)
                    'Radius Distance ...................................
                    If CrvRadRes.Status = PromptStatus.OK Then
                        'Input Curve Arc Length.........................
                        Dim CrvLenght As New PromptDistanceOptions(vbCrLf & "DS> Arc Length:")
                        '
                        Dim CrvLenghtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(CrvLenght)
                        'Arc Length ..................................
                        If CrvLenghtRes.Status = PromptStatus.OK Then
                            'Calculate the segment deflection
                            Dim SegAni As Double = CrvLenghtRes.Value / CrvRadRes.Value * 57.29577951308232
                            'Calculate Radius Point
                            If CrvDirRes.StringResult = "Right" Then
                                ' The center is one radius from the end point, square to the chord
                                ' azimuth (azimuth plus 90 for Right), so the radius at Pnt2 is
                                ' perpendicular to the incoming segment and the arc leaves Pnt2
                                ' along that segment's direction.
                                ArcCenPnt = SupGenMath.PntPolar(Pnt2Res.Value, SupGenMath.Azimuth(Pnt1Res.Value, Pnt2Res.Value) + 90, CrvRadRes.Value)
                                '
                                Dim CenAzi As Double = SupGenMath.Azimuth(ArcCenPnt, Pnt2Res.Value)
                                ' The sweep angle SegAni is arc length over radius, turned from
                                ' radians into degrees. For example, a length of 50 on a radius of
                                ' 100 is 0.5 radians, about 28.65 degrees, so the mid point lies
                                ' about 14.32 degrees and the end point about 28.65 degrees
                                ' further around the center from Pnt2.
                                ArcAziMid = CenAzi + SegAni / 2
                                ArcAziEnd = CenAzi + SegAni
                            ElseIf CrvDirRes.StringResult = "Left" Then
                                ' Left puts the center on the other side (azimuth plus 270), and
                                ' the sweep below is subtracted so the arc turns the opposite way.
                                ArcCenPnt = SupGenMath.PntPolar(Pnt2Res.Value, SupGenMath.Azimuth(Pnt1Res.Value, Pnt2Res.Value) + 270, CrvRadRes.Value)
                                '
                                Dim CenAzi As Double = SupGenMath.Azimuth(ArcCenPnt, Pnt2Res.Value)
                                ' Subtracting mirrors the Right case, so the mid and end points
                                ' step around the center in the opposite sense from Pnt2.
                                ArcAziMid = CenAzi - SegAni / 2
                                ArcAziEnd = CenAzi - SegAni
                            End If
                            ' The start point, the half-sweep point and the full-sweep point all
                            ' lie on the circle of the chosen radius, so GenCurve is handed three
                            ' points of one arc and rebuilds its center, radius and end azimuths
                            ' from them.
                            Using AcrCrv As GenCurve = New GenCurve(Pnt2Res.Value, _
                                        SupGenMath.PntPolar(ArcCenPnt, ArcAziMid, CrvRadRes.Value), _
                                        SupGenMath.PntPolar(ArcCenPnt, ArcAziEnd, CrvRadRes.Value))
                                ' When GenCurve reports no solution, no arc is written, but the
                                ' temporary markers are still cleared and the saved osnap value is
                                ' still restored.
                                If AcrCrv.CrvSol Then
                                    'Draw the arc
                                    Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                        ' Model space is opened for write because the new arc is
                                        ' appended to it.
                                        Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                                        '
                                        Dim ArcEnt As New Arc
                                        'Set the default properties (color, layer, linetype, etc.).
                                        ' from the database object
                                        ArcEnt.SetDatabaseDefaults()
                                        'Set the parameters
                                        With ArcEnt
                                            .Center = AcrCrv.CenPnt
                                            ' An Arc always runs counterclockwise from StartAngle
                                            ' to EndAngle, so a clockwise solution is stored with
                                            ' its end and begin azimuths exchanged; both go
                                            ' through Azimuth2Math because the Arc takes math
                                            ' angles, not azimuths.
                                            If AcrCrv.ClkWis Then
                                                .StartAngle = SupGenMath.Azimuth2Math(AcrCrv.EndAzi)
                                                .EndAngle = SupGenMath.Azimuth2Math(AcrCrv.BegAzi)
                                            Else
                                                .StartAngle = SupGenMath.Azimuth2Math(AcrCrv.BegAzi)
                                                .EndAngle = SupGenMath.Azimuth2Math(AcrCrv.EndAzi)
                                            End If
                                            ' The radius comes from GenCurve rather than from the
                                            ' typed value, so the arc matches the three points
                                            ' that GenCurve solved.
                                            .Radius = AcrCrv.Radius
                                        End With
                                        '
                                        ModSpc.AppendEntity(ArcEnt)
                                        Trans.AddNewlyCreatedDBObject(ArcEnt, True)
                                        '
                                        Trans.Commit()
                                    End Using
                                End If
                            End Using
                        End If
                    End If
                End If
            End If
            '
            SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        End If
        'Retrieve current osnaps
        Application.SetSystemVariable("OSMODE", OldOsnap)
    End Sub
    ''' <summary>
    ''' Redraws the picked line or arc so that its last point is the end nearest the pick, erases
    ''' that redrawn copy, and then starts ARC or LINE with Enter so the new segment continues from
    ''' that end.
    ''' </summary>
    Public Sub DrawTangent()
        Dim ObjBeg, ObjMid, ObjEnd As Point3d
        'Purpose : Draw Tangent Line or Curve to create arc and divide by 
        '          point selection near end desired
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        Dim DrwTan As New PromptKeywordOptions(vbCrLf & "DS> Draw Tangent:")
        ' Arc or Line here chooses which command is started at the end. It is independent of the
        ' type of the entity that is picked later.
        DrwTan.Keywords.Add("Arc")
        DrwTan.Keywords.Add("Line")
        ' The default keyword is read back from the registry, and the choice is written back after
        ' a successful prompt, so the previous answer is offered the next time.
        DrwTan.Keywords.Default = SupExtRegistry.RegGetValue( _
                                 "MapWorks", "CrvDrwTan", "PriOpt", "Arc")
        Dim DrwTanOpt As PromptResult = SupExtEditor.ActEdt.GetKeywords(DrwTan)
        'Requested Tangent..............................................
        If DrwTanOpt.Status = PromptStatus.OK Then
            'Save Keyword
            Call SupExtRegistry.RegPutValue("MapWorks", "CrvDrwTan", "PriOpt", DrwTanOpt.StringResult)
            'Pick the segment near the desired end
            Dim PikCrv As New PromptEntityOptions(vbCrLf & "DS> Pick Segment Near Desired End:")
            ' No allowed classes are set, so any entity can be picked; only arcs and lines fill in
            ' the points that the rest of the routine uses.
            Dim PikCrvRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PikCrv)
            'Draw Tangent Arc...............................................
            If PikCrvRes.Status = PromptStatus.OK Then
                Dim CrvType As String = ""
                ' The transaction is used only to read the entity's points; nothing is written,
                ' and the commit just ends it.
                Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    '
                    Dim CrvEnt As Entity = CType(PikCrvRes.ObjectId.GetObject(OpenMode.ForRead), Entity)
                    ' The type name reduced by SplitLast is what the Select Case and both later If
                    ' tests compare with "Arc" and "Line".
                    CrvType = SupExtStrings.SplitLast(CrvEnt.GetType().ToString, "")
                    'Pick an Arc and Line
                    Select Case CrvType
                        ' For an arc, the begin, a point on the arc between its ends, and the end
                        ' are kept so that a three-point ARC can rebuild the same arc.
                        Case Is = "Arc"
                            Dim AcrCrv As Arc = CType(CrvEnt, Arc)
                            ObjBeg = AcrCrv.StartPoint
                            ObjMid = AcrCrv.Center
                            ObjEnd = AcrCrv.EndPoint
                            ObjMid = SupExtArc.MidPoint(AcrCrv)
                        ' A line needs only its two ends; ObjMid is not used on the LINE branch.
                        Case Is = "Line"
                            Dim LinCrv As Line = CType(CrvEnt, Line)
                            ObjBeg = LinCrv.StartPoint
                            ObjEnd = LinCrv.EndPoint
                    End Select

                    Trans.Commit()
                End Using
                '
                If SupExtPoint3d.IsValid(ObjBeg) And SupExtPoint3d.IsValid(ObjEnd) Then
                    'Reverse the direction if the begin point is closer to the picked point
                    If SupExtPoint3d.DistanceTo(PikCrvRes.PickedPoint, ObjEnd) > _
                       SupExtPoint3d.DistanceTo(PikCrvRes.PickedPoint, ObjBeg) Then
                        ' After this swap, ObjEnd is always the end nearest the pick. The redrawn
                        ' copy therefore finishes there, and that is the point a follow-up ARC or
                        ' LINE continues from.
                        SupGenShared.SwapWith(ObjBeg, ObjEnd)
                    End If
                    'Get ready to run the selected command to draw tangent
                    Dim CmdRes As Integer = -1
                    ' Command echo is turned off so the replayed commands do not print their
                    ' prompts to the command line.
                    Application.SetSystemVariable("CMDECHO", 0)
                    'Draw either an arc or a line depending upon the picked line type
                    If CrvType = "Arc" Then
                        ' The ARC command is fed begin, middle and end points and then an empty
                        ' string, which acts as Enter. With ObjBeg and ObjEnd possibly swapped,
                        ' the same arc is drawn but it now ends at the picked end.
                        Using DrwCmd As ResultBuffer = New ResultBuffer
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Text), "_.ARC"))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Point3d), ObjBeg))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Point3d), ObjMid))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Point3d), ObjEnd))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Text), ""))
                            '
                            CmdRes = SupExtEditor.RunCommand(DrwCmd)
                        End Using
                    ElseIf CrvType = "Line" Then
                        ' The LINE command takes two points, and the empty string ends it after
                        ' one segment.
                        Using DrwCmd As ResultBuffer = New ResultBuffer
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Text), "_.LINE"))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Point3d), ObjBeg))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Point3d), ObjEnd))
                            DrwCmd.Add(New TypedValue(CInt(LispDataType.Text), ""))
                            '
                            CmdRes = SupExtEditor.RunCommand(DrwCmd)
                        End Using
                    End If
                    '
                    Application.SetSystemVariable("CMDECHO", 1)
                    '
                    If CmdRes = PromptStatus.OK Then
                        'Turn off command echo
                        Application.SetSystemVariable("CMDECHO", 0)
                        'Erase Temporary Segment
                        Using EraCmd As ResultBuffer = New ResultBuffer
                            ' ERASE with the Last option removes the copy just drawn, so only the
                            ' original segment stays in the drawing, while its end remains the
                            ' point that the next command continues from.
                            EraCmd.Add(New TypedValue(CInt(LispDataType.Text), "_.ERASE"))
                            EraCmd.Add(New TypedValue(CInt(LispDataType.Text), "_L"))
                            EraCmd.Add(New TypedValue(CInt(LispDataType.Text), ""))
                            CmdRes = SupExtEditor.RunCommand(EraCmd)
                        End Using
                        '
                        Application.SetSystemVariable("CMDECHO", 1)
                        'Continue with the requested tangent command
                        Using DivCmd As ResultBuffer = New ResultBuffer
                            ' The chosen command is started with an empty first answer, which for
                            ' ARC and LINE means continuing from the end of the last drawn
                            ' segment, tangent in the case of ARC; the user then finishes the
                            ' command interactively.
                            DivCmd.Add(New TypedValue(CInt(LispDataType.Text), "_." & DrwTanOpt.StringResult.ToUpper))
                            DivCmd.Add(New TypedValue(CInt(LispDataType.Text), ""))
                            CmdRes = SupExtEditor.RunCommand(DivCmd)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collects any number of picked points along a path and adds one arc fitted to them, with
    ''' every point carrying the same weight.
    ''' </summary>
    Public Sub QuickFit()
        'Purpose: Pick points along path arbitrary length.
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        Dim ChkPntLst As New List(Of Point3d)
        ' The weights list runs parallel to the points list, one weight of 1 for each point, so
        ' both lists always have the same count when they are passed to SetWeighted.
        Dim ChkPntWgt As New List(Of Double)
        '
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Pick points along curve in either direction ...", True)
        'Select set of points on curve "stretched"
        Do While True
            'Config pick options
            Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Point on Curve:")
            ' AllowNone lets a bare Enter come back as PromptStatus.None, which is the only status
            ' that ends the loop below.
            Pnt1.AllowNone = True
            'Get the point selection
            Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt1)
            ' Each accepted point is marked with a dot, and all of the dots are removed together
            ' once the loop ends.
            If Pnt1Res.Status = PromptStatus.OK Then
                'Highlight the selected point
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt1Res.Value, 8)
                ChkPntLst.Add(Pnt1Res.Value)
                ChkPntWgt.Add(1)
            ElseIf Pnt1Res.Status = PromptStatus.None Then
                ' Enter finishes the picking, whatever number of points has been collected so far.
                Exit Do
            Else
                ' Any other status records nothing and prompts again.
                Continue Do
            End If
        Loop
        '
        Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        '
        If ChkPntLst.Count > 2 Then
            'Add the best fit arc
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                'Get the model space
                Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                'Define the arc in the circular arc structure
                Dim BstArc As New CircularArc3d
                ' This point is reached only with at least three points, the fewest that fix a
                ' circle. SetWeighted fills BstArc from the points and their weights, and AddArc
                ' writes the result to model space.
                Call SupExtCircularArc.SetWeighted(BstArc, ChkPntLst, ChkPntWgt)
                'Add the arc 
                Call SupExtBlockRec.AddArc(ModSpc, BstArc)
                '
                Trans.Commit()
            End Using
        Else
            ' Two or fewer points give no arc; only this message is shown, and the dots have
            ' already been cleared.
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient Points Picked !!!", True)
        End If
    End Sub
    ''' <summary>
    ''' Draws the arc that passes through a begin point, an intermediate point and an end point, in
    ''' that order.
    ''' </summary>
    Public Sub PntPntPnt()

        'Purpose : Draw curve with (begin point, intermediate point and end point)
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        'Input Beginning Point .........................
        Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
        '
        Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt1)
        '
        Dim Pnt2Res, Pnt3Res As PromptPointResult
        If Pnt1Res.Status = PromptStatus.OK Then
            'Show the beginning point 
            Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt1Res.Value, 8)
            '
            'Input Intermediate Point .........................
            Dim Pnt2 As New PromptPointOptions(vbCrLf & "DS> Intermediate Point:")
            ' Each later prompt rubber-bands from the previous point, so the user sees the chain
            ' begin, intermediate, end while picking.
            Pnt2.UseBasePoint = True
            Pnt2.BasePoint = Pnt1Res.Value
            '
            Pnt2Res = SupExtEditor.ActEdt.GetPoint(Pnt2)
            '
            If Pnt2Res.Status = PromptStatus.OK Then
                'Draw Begin-Mid Point Segment ......
                Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt2Res.Value, 8)
                Call SupExtEditor.DrawLine(SupExtEditor.ActEdt, Pnt1Res.Value, Pnt2Res.Value, 4)
                'Input Destination Point .........................
                Dim Pnt3 As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                Pnt3.UseBasePoint = True
                ' The ending point's base is the intermediate point, not the begin point.
                Pnt3.BasePoint = Pnt2Res.Value
                '
                Pnt3Res = SupExtEditor.ActEdt.GetPoint(Pnt3)
                '
                If Pnt3Res.Status = PromptStatus.OK Then
                    'Show End Point
                    Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt3Res.Value, 8)
                    'Use General Curve to draw circular arc 
                    Using CntCrv As GenCurve = New GenCurve(Pnt1Res.Value, Pnt2Res.Value, Pnt3Res.Value)
                        'Solution Found .....
                        If CntCrv.CrvSol Then
                            'Construct Curve
                            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                'Get the model space
                                Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                                '
                                Dim CrnArc As Arc = New Arc()
                                'Set default properties, color and layer.
                                CrnArc.SetDatabaseDefaults()
                                'Set properties
                                With CrnArc
                                    .Center = CntCrv.CenPnt
                                    ' GenCurve solves the circle through the three points. A
                                    ' clockwise result has its azimuths exchanged before
                                    ' conversion because the Arc always sweeps counterclockwise;
                                    ' for example, begin at (0,10), middle at (10,0) and end at
                                    ' (0,-10) around the origin turn clockwise, so the Arc starts
                                    ' at the end point and sweeps back through the middle to the
                                    ' begin point.
                                    If CntCrv.ClkWis Then
                                        .StartAngle = SupGenMath.Azimuth2Math(CntCrv.EndAzi)
                                        .EndAngle = SupGenMath.Azimuth2Math(CntCrv.BegAzi)
                                    Else
                                        .StartAngle = SupGenMath.Azimuth2Math(CntCrv.BegAzi)
                                        .EndAngle = SupGenMath.Azimuth2Math(CntCrv.EndAzi)
                                    End If
                                    .Radius = CntCrv.Radius
                                End With
                                'Add the arc entity. 
                                ModSpc.AppendEntity(CrnArc)
                                Trans.AddNewlyCreatedDBObject(CrnArc, True)
                                '
                                Trans.Commit()
                            End Using
                        End If
                    End Using
                End If
            End If
            '
            Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        End If
    End Sub
    ''' <summary>
    ''' Builds an arc through a picked point and tangent to two picked line segments. It uses the
    ''' circle centered on the bisector that touches both legs, and scales that circle about the
    ''' legs' intersection until it passes through the picked point.
    ''' </summary>
    Public Sub PntTanTan()
        '
        Dim MidPnt, CntPnt, TanPt1, TanPt2 As Point3d
        'Purpose: Create arc using 2 Tangent entities and a specified point.
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' This pass-through point becomes CntPnt below; the two entity picks that follow only
        ' supply the legs and their approximate tangent positions.
        Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Pass Through Point:")
        Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt().GetPoint(Pnt1)
        If Pnt1Res.Status = PromptStatus.OK Then
            SupExtEditor.DrawDot(SupExtEditor.ActEdt(), Pnt1Res.Value, 8)
            ' DoEvents after each marker lets the display refresh before the next prompt waits for
            ' input.
            SupGenSystem.DoEvents()
            '
            Dim Crv1Ent As New PromptEntityOptions(vbLf & "DS> 1st Segment Near Tangent: ")
            Crv1Ent.SetRejectMessage(vbLf & "DS> Selection Error !")
            Dim Crv1Res As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(Crv1Ent)
            If Crv1Res.Status = PromptStatus.OK Then
                SupExtEditor.DrawTriangle(SupExtEditor.ActEdt(), Crv1Res.PickedPoint, 8)
                SupGenSystem.DoEvents()
                '
                Dim Crv2Ent As New PromptEntityOptions(vbLf & "DS> 2nd Segment Near Tangent: ")
                Crv2Ent.SetRejectMessage(vbLf & "DS> Selection Error !")
                Dim Crv2Res As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(Crv2Ent)
                If Crv2Res.Status = PromptStatus.OK Then
                    SupExtEditor.DrawTriangle(SupExtEditor.ActEdt(), Crv2Res.PickedPoint, 8)
                    SupGenSystem.DoEvents()
                    '
                    CntPnt = Pnt1Res.Value
                    '
                    TanPt1 = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), Crv1Res.PickedPoint, "_nea", True)
                    ' The nearest-point osnaps put each pick exactly on its segment; TanPt1 is
                    ' also used at the end to choose between the two possible arcs.
                    TanPt2 = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), Crv2Res.PickedPoint, "_nea", True)
                    '
                    Dim Crv1Mid, Crv1Sek, Crv1End, Crv2Mid, Crv2Sek, Crv2End As Point3d
                    'Get the first line extension
                    Crv1Mid = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), TanPt1, "_mid", True)
                    ' From a point on a segment, the midpoint and end-point osnaps give its middle
                    ' and one end. Going from that end through the middle for twice the distance
                    ' to the middle reaches the opposite end, so Crv1Sek to Crv1End spans the
                    ' whole first leg.
                    Crv1Sek = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), TanPt1, "_end", True)
                    ' Example: if the end snap gives (0,0) and the middle snap gives (5,0), the
                    ' leg becomes (0,0) to (10,0).
                    Crv1End = SupGenMath.PntPolar(Crv1Sek, SupGenMath.Azimuth(Crv1Sek, Crv1Mid), _
                                                 (SupGenMath.Distance(Crv1Sek, Crv1Mid) * 2))
                    '
                    Crv2Mid = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), TanPt2, "_mid", True)
                    Crv2Sek = SupExtEditor.GetOsnap(SupExtEditor.ActEdt(), TanPt2, "_end", True)
                    Crv2End = SupGenMath.PntPolar(Crv2Sek, SupGenMath.Azimuth(Crv2Sek, Crv2Mid), _
                                                 (SupGenMath.Distance(Crv2Sek, Crv2Mid) * 2))
                    '
                    Dim CurInt As New Point3d
                    ' A return of 0 means the two legs have no intersection. The code then treats
                    ' them as parallel: it makes them point the same way, puts CurInt halfway
                    ' between their far ends and MidPnt halfway between their near ends.
                    If SupGenMath.PntIntDirDir(Crv1Sek, Crv1End, Crv2Sek, Crv2End, CurInt) = 0 Then
                        'No intersection found for the two legs.
                        If Math.Abs(SupGenMath.Azimuth(Crv1Sek, Crv1End) - _
                                    SupGenMath.Azimuth(Crv2Sek, Crv2End)) > 1 Then
                            'Reverse the ending line direction
                            SupGenShared.SwapWith(Crv2Sek, Crv2End)
                        End If
                        '
                        CurInt = SupExtPoint3d.HalfWayTo(Crv1End, Crv2End)
                        'Average the end points to get the middle point.
                        MidPnt = SupExtPoint3d.HalfWayTo(Crv1Sek, Crv2Sek)
                    Else
                        'Make sure that the lines are pointed away from the end points.
                        If Math.Abs(SupGenMath.Azimuth(Crv1Sek, Crv1End) - _
                                    SupGenMath.Azimuth(Crv1Sek, CurInt)) > 1 Then
                            'Reverse the ending line direction
                            SupGenShared.SwapWith(Crv1Sek, Crv1End)
                        End If
                        '
                        If Math.Abs(SupGenMath.Azimuth(Crv2Sek, Crv2End) - _
                                    SupGenMath.Azimuth(Crv2Sek, CurInt)) > 1 Then
                            'Reverse the ending line direction
                            SupGenShared.SwapWith(Crv2Sek, Crv2End)
                        End If
                        'Get the angle of intersection
                        Dim AngInt As Double = SupGenMath.AngleInt(CurInt, Crv1Sek, Crv2Sek)
                        '
                        If SupExtPoint3d.Clockwise(New List(Of Point3d) _
                                    (New Point3d() {CurInt, Crv1Sek, Crv2Sek})) = False Then
                            'Reverse the lines
                            SupGenShared.SwapWith(Crv1Sek, Crv2Sek)
                            ' Each leg is first turned so that Sek is its far end and End points
                            ' toward CurInt. If CurInt, Crv1Sek, Crv2Sek do not turn clockwise,
                            ' the legs and the tangent picks are exchanged, so the rest of the
                            ' construction can assume one fixed orientation.
                            SupGenShared.SwapWith(Crv1End, Crv2End)
                            '
                            SupGenShared.SwapWith(TanPt1, TanPt2)
                        End If
                        'Get the point on the bisector
                        MidPnt = SupGenMath.PntPolar(CurInt, SupGenMath.Azimuth(CurInt, Crv1Sek) + AngInt / 2,
                                                    SupGenMath.Distance(CurInt, CntPnt) / 6)
                    End If
                    'Get the perpendicular point on the second leg
                    Crv1Mid = SupGenMath.PntPolar(MidPnt, SupGenMath.Azimuth(CurInt, Crv2Sek) - 90, (4.99))
                    ' Starting from MidPnt, a second point is laid off square to the second leg.
                    ' It only sets the direction of the line from MidPnt, and crossing that line
                    ' with the second leg gives PrpPnt, the foot of the perpendicular from MidPnt.
                    Dim PrpPnt As Point3d
                    ' Because MidPnt lies on the bisector, the distance from MidPnt to PrpPnt is
                    ' the radius of a small circle centered at MidPnt that touches both legs; this
                    ' circle is the one scaled about CurInt below.
                    SupGenMath.PntIntDirDir(Crv2Sek, CurInt, MidPnt, Crv1Mid, PrpPnt)
                    '
                    Dim Rad1End, Int1Pnt, RadPnt1, Tan1Pnt, Arc1Pnt As Point3d
                    'Check for radius 
                    If SupGenMath.PntIntDirDis(CurInt, CntPnt, MidPnt, _
                                               SupGenMath.Distance(MidPnt, PrpPnt), Int1Pnt, RadPnt1) = 2 Then
                        'Get the direction and radius 
                        SupGenMath.PntIntDirDir(CntPnt, _
                                                SupGenMath.PntPolar(CntPnt, SupGenMath.Azimuth(Int1Pnt, MidPnt), _
                                                (4.99)), CurInt, MidPnt, Rad1End)
                        'Get the second perpendicular to the leg.
                        SupGenMath.PntIntDirDir(Rad1End, _
                                                SupGenMath.PntPolar(Rad1End, SupGenMath.Azimuth(MidPnt, PrpPnt), _
                                                (4.99)), Crv2Sek, Crv2End, Tan1Pnt)
                        '
                        Arc1Pnt = SupGenMath.PntPolar(Rad1End, _
                                   SupGenMath.Azimuth(MidPnt, CurInt) + _
                                   SupGenMath.AngleInt(Rad1End, Tan1Pnt, CurInt), _
                                   SupGenMath.Distance(Rad1End, Tan1Pnt))
                        '
                        Dim Rad2End, Tan2Pnt, Arc2Pnt As Point3d
                        'Get the direction and radius 
                        SupGenMath.PntIntDirDir(CntPnt, _
                                                SupGenMath.PntPolar(CntPnt, SupGenMath.Azimuth(RadPnt1, MidPnt), _
                                                (4.99)), CurInt, MidPnt, Rad2End)
                        'Get the second perpendicular to the leg.
                        SupGenMath.PntIntDirDir(Rad2End, _
                                                SupGenMath.PntPolar(Rad2End, SupGenMath.Azimuth(MidPnt, PrpPnt), _
                                                (4.99)), Crv2Sek, Crv2End, Tan2Pnt)
                        '
                        Arc2Pnt = SupGenMath.PntPolar(Rad2End, _
                                                      SupGenMath.Azimuth(MidPnt, CurInt) + _
                                                      SupGenMath.AngleInt(Rad2End, Tan2Pnt, CurInt), _
                                                      SupGenMath.Distance(Rad2End, Tan2Pnt))

                        'Closest solution 
                        Dim Radius As Double = 0
                        ' Two arcs can pass through the point and touch both legs. The candidate
                        ' whose tangent point on the first leg lies closer to the user's first
                        ' pick is kept, and its center, two tangent points and radius are copied
                        ' for drawing.
                        Dim RadCen, TanPnt1, TanPnt2 As Point3d
                        ' Each candidate comes from one crossing of the line CurInt to CntPnt with
                        ' the small circle. A line through CntPnt parallel to the radius at that
                        ' crossing meets the bisector at the scaled center; dropping a
                        ' perpendicular from that center to the second leg gives one tangent point
                        ' and the radius, and the other tangent point, on the first leg, is found
                        ' by turning about the center.
                        If SupGenMath.Distance(TanPt1, Arc1Pnt) < SupGenMath.Distance(TanPt1, Arc2Pnt) Then
                            RadCen = Rad1End
                            TanPnt1 = Tan1Pnt
                            TanPnt2 = Arc1Pnt
                            Radius = SupGenMath.Distance(Rad1End, Tan1Pnt)
                        Else
                            RadCen = Rad2End
                            TanPnt1 = Arc2Pnt
                            TanPnt2 = Tan2Pnt
                            Radius = SupGenMath.Distance(Rad2End, Tan2Pnt)
                        End If
                        '
                        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            'Get the model space
                            Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                            '
                            Using TanArc As New Arc
                                'Set the default properties (color, layer, linetype, etc.).
                                ' from the database object
                                TanArc.SetDatabaseDefaults()
                                'Set the parameters
                                With TanArc
                                    ' StartAngle and EndAngle are math angles measured from the
                                    ' chosen center to the two tangent points, so the Arc sweeps
                                    ' counterclockwise from TanPnt1 to TanPnt2.
                                    .Center = RadCen
                                    .StartAngle = SupGenMath.AngleMath(RadCen, TanPnt1)
                                    .EndAngle = SupGenMath.AngleMath(RadCen, TanPnt2)
                                    .Radius = Radius
                                End With
                                '
                                ModSpc.AppendEntity(TanArc)
                                Trans.AddNewlyCreatedDBObject(TanArc, True)
                            End Using
                            '
                            Trans.Commit()
                        End Using
                    Else
                        'Echo error message for failure
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Insufficient Circle Intersections!", True)
                    End If
                End If
            End If
            SupExtEditor.DrawClear(SupExtEditor.ActEdt())
        End If
    End Sub
    ''' <summary>
    ''' Draws an arc from a begin point, a radius, the direction from the begin point to the center,
    ''' and the direction from the center out to the end point.
    ''' </summary>
    Public Sub RadDirDir()
        'Purpose : Draw Circular Arc using radius point and directions to 
        '          end points
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        'Input Starting Point .........................
        Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
        '
        Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt1)
        '
        If Pnt1Res.Status = PromptStatus.OK Then
            'Show the beginning point 
            Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt1Res.Value, 8)
            '
            'Input Radius Distance ..........................
            Dim CrvRad As New PromptDistanceOptions(vbCrLf & "DS> Radius Distance:")
            ' The radius can be typed or shown as a distance from the begin point, since the
            ' prompt rubber-bands from it.
            CrvRad.UseBasePoint = True
            CrvRad.BasePoint = Pnt1Res.Value
            '
            Dim CrvRadRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(CrvRad)
            '
            If CrvRadRes.Status = PromptStatus.OK Then
                'Line in to circle center .........................
                Dim Ln1Ang As New PromptAngleOptions(vbCrLf & "DS> Direction In to Radius Point:")
                ' GetAngle returns a math angle in radians, which Math2Azimuth converts before
                ' PntPolar uses it, so the center lies one radius from the begin point along the
                ' direction the user gave.
                Ln1Ang.UseBasePoint = True
                Ln1Ang.BasePoint = Pnt1Res.Value
                '
                Dim Ln1AngRes As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(Ln1Ang)
                '
                If Ln1AngRes.Status = PromptStatus.OK Then
                    ' Both end points are exactly one radius from the center, because each is laid
                    ' off from the begin point or the center by the same typed distance.
                    Dim CrvBegPnt, CrvCenPnt, CrvEndPnt As Point3d
                    '
                    CrvBegPnt = Pnt1Res.Value
                    '
                    CrvCenPnt = SupGenMath.PntPolar(CrvBegPnt, SupGenMath.Math2Azimuth(Ln1AngRes.Value), _
                                                     CrvRadRes.Value)
                    'Show the radius point
                    Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, CrvCenPnt, 8)
                    '
                    Call SupExtEditor.DrawLine(SupExtEditor.ActEdt, CrvBegPnt, CrvCenPnt, 4)
                    'Line out to end point .........................
                    Dim Ln2Ang As New PromptAngleOptions(vbCrLf & "DS> Direction Out to End Point:")
                    Ln2Ang.UseBasePoint = True
                    Ln2Ang.BasePoint = CrvCenPnt
                    '
                    Dim Ln2AngRes As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(Ln2Ang)
                    '
                    If Ln2AngRes.Status = PromptStatus.OK Then
                        ' The second direction is taken at the center, so the end point is one
                        ' radius out from the center along that bearing.
                        CrvEndPnt = SupGenMath.PntPolar(CrvCenPnt, SupGenMath.Math2Azimuth(Ln2AngRes.Value), _
                                                         CrvRadRes.Value)
                        '
                        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            'Get the model space
                            Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                            '
                            Using AcrCrv As New Arc
                                'Set the default properties (color, layer, linetype, etc.).
                                ' from the database object
                                AcrCrv.SetDatabaseDefaults()
                                'Set the parameters
                                With AcrCrv
                                    'Set the center
                                    .Center = CrvCenPnt
                                    'Get the angles 
                                    If SupExtPoint3d.Clockwise(New List(Of Point3d)(New Point3d() {CrvBegPnt, CrvEndPnt, CrvCenPnt})) = False Then
                                        ' The Arc sweeps counterclockwise from StartAngle, so the
                                        ' orientation of begin, end and center decides which end
                                        ' the sweep starts from. For example, with the center at
                                        ' (0,0), begin at (10,0) and end at (0,10), the points
                                        ' turn counterclockwise, so the arc runs from 0 to 90
                                        ' degrees, the quarter circle between the ends.
                                        .StartAngle = SupGenMath.AngleMath(CrvCenPnt, CrvBegPnt)
                                        .EndAngle = SupGenMath.AngleMath(CrvCenPnt, CrvEndPnt)
                                    Else
                                        .StartAngle = SupGenMath.AngleMath(CrvCenPnt, CrvEndPnt)
                                        .EndAngle = SupGenMath.AngleMath(CrvCenPnt, CrvBegPnt)
                                    End If
                                    ' The typed radius is used directly, since both end points
                                    ' were placed at exactly that distance from CrvCenPnt.
                                    .Radius = CrvRadRes.Value
                                End With
                                '
                                ModSpc.AppendEntity(AcrCrv)
                                Trans.AddNewlyCreatedDBObject(AcrCrv, True)
                            End Using
                            '
                            Trans.Commit()
                        End Using
                    End If
                End If
            End If
            '
            Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        End If
    End Sub
    ''' <summary>
    ''' Draws an arc from two end points and a radius. The user is asked to pick the ends as seen
    ''' from the center, leftmost first, because that order fixes which side of the chord the center
    ''' falls on.
    ''' </summary>
    Public Sub RadPntPnt()
        'Purpose   : Draw circular arc using radius and end points
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Looking at the curve from the radius point ...", True)
        'Input Leftmost End Point .........................
        Dim Pnt1 As New PromptPointOptions(vbCrLf & "DS> Leftmost EndPoint:")
        '
        Dim Pnt1Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt1)
        'Show first point and get the second end point
        If Pnt1Res.Status = PromptStatus.OK Then
            Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt1Res.Value, 8)
            '
            Dim Pnt2 As New PromptPointOptions(vbCrLf & "DS> Rightmost EndPoint:")
            ' This prompt has no base point, so no rubber band is shown from the first point.
            Dim Pnt2Res As PromptPointResult = SupExtEditor.ActEdt.GetPoint(Pnt2)
            'Show second point and get the radius distance from the end points
            If Pnt2Res.Status = PromptStatus.OK Then
                Call SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt2Res.Value, 8)
                '
                Dim CrvRad As New PromptDistanceOptions(vbCrLf & "DS> Radius Distance:")
                CrvRad.UseBasePoint = True
                ' The radius prompt rubber-bands from the rightmost point. A radius shorter than
                ' half the chord has no circle through both ends, and GenCurve is expected to
                ' report that through CrvSol.
                CrvRad.BasePoint = Pnt2Res.Value
                '
                Dim CrvRadRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(CrvRad)
                '
                If CrvRadRes.Status = PromptStatus.OK Then
                    'Get the distance between the end points 
                    Dim ChdLen As Double = SupGenMath.Distance(Pnt2Res.Value, Pnt1Res.Value)
                    'Solve curve from the chord and the radius
                    Using CntCrv As GenCurve = New GenCurve("CR", ChdLen, CrvRadRes.Value)
                        'Solution Found .....
                        If CntCrv.CrvSol Then
                            'Solve for points
                            CntCrv.BegPnt = Pnt2Res.Value
                            ' The rightmost pick becomes BegPnt and the leftmost becomes EndPnt.
                            ' These must be set before SolvePoints, which places the solved curve
                            ' on them and supplies CenPnt, BegAzi and EndAzi.
                            CntCrv.EndPnt = Pnt1Res.Value
                            CntCrv.SolvePoints()
                            'Draw the arc 
                            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                'Get the model space
                                Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                                '
                                Using CrnArc As New Arc()
                                    'Set default properties, color and layer.
                                    CrnArc.SetDatabaseDefaults()
                                    'Set properties
                                    With CrnArc
                                        .Center = CntCrv.CenPnt
                                        ' No clockwise test is made here. The start angle always
                                        ' comes from BegAzi at the rightmost point and the end
                                        ' angle from EndAzi at the leftmost, so the
                                        ' counterclockwise Arc runs right to left as seen from the
                                        ' center, which is the pick order the prompts ask for.
                                        .StartAngle = SupGenMath.Azimuth2Math(CntCrv.BegAzi)
                                        .EndAngle = SupGenMath.Azimuth2Math(CntCrv.EndAzi)
                                        .Radius = CrvRadRes.Value
                                    End With
                                    'Add the arc entity. 
                                    ModSpc.AppendEntity(CrnArc)
                                    Trans.AddNewlyCreatedDBObject(CrnArc, True)
                                End Using
                                '
                                Trans.Commit()
                            End Using
                        End If
                    End Using
                End If
            End If
            'Clear end points 
            Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        End If
    End Sub
End Module
