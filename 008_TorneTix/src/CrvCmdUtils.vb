' Interactive arc-drawing commands for BricsCAD. Each command prompts through the editor ActEdt,
' shows temporary markers with DrawDot, DrawLine or DrawTriangle, works out the geometry, then
' opens a transaction on ActDbs, appends the new Arc to model space and commits. Several commands
' pass three points, or a chord and a radius, to GenCurve and draw only when CrvSol is true,
' turning its azimuths into math angles with Azimuth2Math. The temporary markers are removed by
' DrawClear once the prompt chain ends, whether it finished or was cancelled part way. DrawTangent
' instead drives the native ARC, LINE and ERASE commands through RunCommand, and DirRadLen changes
' OSMODE for its duration and restores it afterwards.
Option Strict Off
Option Explicit On

Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.DatabaseServices
Imports Bricscad.EditorInput

''' <summary>
''' Option Strict Off above is what lets this module assign late-bound results directly, such as
''' GetObject results to Arc or Entity, Clone to Arc, and GetSystemVariable to Int16.
''' </summary>
Public Module CrvCmdUtils

    '------------------------------------------
    ' Complementary Arc, Start and End Angles Swapped
    '------------------------------------------
    Public Sub Complement()

        Call SetCommandHelp(ActEdt, String.Empty)
        Dim PEO As PromptEntityOptions
        Dim PER As PromptEntityResult
        Dim Arc0 As Arc
        Dim Arc1 As Arc

        PEO = New PromptEntityOptions(vbLf & "DS> Select Existing Arc: ")
        PEO.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' The reject message is set first because the editor requires it before allowed classes
        ' are added; True restricts the pick to Arc itself, not to classes derived from it.
        PEO.AddAllowedClass(GetType(Arc), True)
        PER = ActEdt.GetEntity(PEO)

        If PER.Status() = PromptStatus.OK Then

            Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim myBTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Arc0 = PER.ObjectId.GetObject(OpenMode.ForRead)
                ' Clone gives a new copy that is not yet in the database, so the picked arc stays
                ' untouched and keeps existing next to the complement.
                Arc1 = Arc0.Clone

                With Arc1
                    ' Arcs sweep counterclockwise from StartAngle to EndAngle, so swapping them
                    ' draws the rest of the circle: 0° to 90° becomes 90° round to 0°, a 270° arc
                    ' with the same center and radius.
                    SwapWith(.StartAngle, .EndAngle)
                End With

                ' The copy always goes into model space, even if the source arc was picked in
                ' another space.
                myBTR.AppendEntity(Arc1)
                myT.AddNewlyCreatedDBObject(Arc1, True)
                myT.Commit()
            End Using
        End If

    End Sub

    ' Dir Rad Len
    Public Sub DirRadLen()

        Call SetCommandHelp(ActEdt, String.Empty)

        Dim PPO0, PPO1 As PromptPointOptions
        Dim PPR0, PPR1 As PromptPointResult
        Dim PKO As PromptKeywordOptions
        Dim PKR As PromptResult
        Dim PDO0, PDO1 As PromptDistanceOptions
        Dim PDR0, PDR1 As PromptDoubleResult
        Dim BegPnt, CenPnt As Point3d
        Dim BegAng, EndAng, Rad, Ang, X As Double
        Dim pnt1, pnt2 As Point3d
        Dim ang1 As Double

        '===============================================================================
        ' Arc from Segment Direction, Radius and Arc Length
        '===============================================================================
        Dim oldosmode As Int16 = Application.GetSystemVariable("OSMODE")

        Call EchoString(ActEdt, "DS> Osnap Temporarily Set to EndPoint ...", True)

        ' OSMODE 1 is the Endpoint snap alone, so the segment picks below lock onto existing ends.
        Application.SetSystemVariable("OSMODE", 1)

        PPO0 = New PromptPointOptions(vbCrLf & "DS> Segment Begin Point:")
        PPR0 = ActEdt.GetPoint(PPO0)

        If PPR0.Status() = PromptStatus.OK Then
            DrawDot(ActEdt, PPR0.Value, 8)

            PPO1 = New PromptPointOptions(vbCrLf & "DS> Segment Ending Point:")
            ' Using the first point as base point gives a rubber band while the second point is
            ' picked.
            PPO1.UseBasePoint = True
            PPO1.BasePoint = PPR0.Value
            PPR1 = ActEdt.GetPoint(PPO1)

            If PPR1.Status() = PromptStatus.OK Then
                DrawDot(ActEdt, PPR1.Value, 8)
                DrawLine(ActEdt, PPR0.Value, PPR1.Value, 4)

                PKO = New PromptKeywordOptions(vbCrLf & "DS> Curve Direction")
                PKO.Keywords.Add("Left")
                PKO.Keywords.Add("Right")
                PKR = ActEdt.GetKeywords(PKO)

                If PKR.Status = PromptStatus.OK Then

                    PDO0 = New PromptDistanceOptions(vbCrLf & "DS> Radius Distance:")
                    PDR0 = ActEdt.GetDistance(PDO0)

                    If PDR0.Status() = PromptStatus.OK Then

                        PDO1 = New PromptDistanceOptions(vbCrLf & "DS> Arc Length:")
                        PDR1 = ActEdt.GetDistance(PDO1)

                        If PDR1.Status() = PromptStatus.OK Then

                            ' the arc angle in radians
                            X = PDR1.Value / PDR0.Value
                            ' one radian equals 57.29 degrees
                            Ang = X * (180 / Math.PI)
                            Rad = PDR0.Value

                            ' Right Direction Keyword
                            If PKR.StringResult = "Right" Then
                                ' center point
                                CenPnt = PntPolar(PPR1.Value, _
                                                  Azimuth(PPR0.Value, PPR1.Value) + _
                                                  90, Rad, Double.[MinValue])
                                ' Measuring the start azimuth from the center to the segment end
                                ' makes the arc start where the segment ends, with the segment as
                                ' its tangent there.
                                BegAng = Azimuth(CenPnt, PPR1.Value)
                                ' mid angle
                                Ang1 = BegAng + (Ang / 2.0R)
                                EndAng = BegAng + Ang

                                ' Left Direction Keyword
                            ElseIf PKR.StringResult = "Left" Then
                                ' center point
                                CenPnt = PntPolar(PPR1.Value, _
                                                  Azimuth(PPR0.Value, PPR1.Value) + _
                                                  270, Rad, Double.[MinValue])
                                BegAng = Azimuth(CenPnt, PPR1.Value)
                                ' mid angle
                                Ang1 = BegAng - (Ang / 2.0R)
                                EndAng = BegAng - Ang

                            End If

                            ' the arc start point
                            BegPnt = PPR1.Value
                            ' the arc mid point
                            pnt1 = PntPolar(CenPnt, Ang1, Rad, Double.[MinValue])
                            ' the arc end point
                            pnt2 = PntPolar(CenPnt, EndAng, Rad, Double.[MinValue])

                            ' The arc is rebuilt from these three points through GenCurve, and
                            ' nothing is drawn unless CrvSol is true.
                            Using myGC As New GenCurve(BegPnt, pnt1, pnt2)
                                If myGC.CrvSol Then
                                    Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                                        Dim myBTR As BlockTableRecord = _
                                            ModelSpace(ActDbs, OpenMode.ForWrite)
                                        Dim myNewArc As New Arc()
                                        myNewArc.SetDatabaseDefaults()
                                        myNewArc.Center = myGC.CenPnt

                                        ' A database arc always runs counterclockwise, so when
                                        ' GenCurve reports a clockwise curve its end azimuth
                                        ' becomes the start angle and its begin azimuth the end
                                        ' angle.
                                        If myGC.ClkWis Then
                                            myNewArc.StartAngle = _
                                                Azimuth2Math(myGC.EndAzi)
                                            myNewArc.EndAngle = Azimuth2Math(myGC.BegAzi)
                                        Else
                                            myNewArc.StartAngle = _
                                                Azimuth2Math(myGC.BegAzi)
                                            myNewArc.EndAngle = Azimuth2Math(myGC.EndAzi)
                                        End If

                                        myNewArc.Radius = myGC.Radius()
                                        myBTR.AppendEntity(myNewArc)
                                        myT.AddNewlyCreatedDBObject(myNewArc, True)
                                        myT.Commit()
                                    End Using
                                End If
                            End Using
                        End If
                    End If
                End If
            End If
            ' DrawClear sits inside the first If because nothing was drawn when the first point is
            ' cancelled.
            DrawClear(ActEdt)
        End If
        Application.SetSystemVariable("OSMODE", oldosmode)

    End Sub

    Public Sub DrawTangent()

        Call SetCommandHelp(ActEdt, String.Empty)
        Dim PKO As New PromptKeywordOptions(vbLf & "DS> Draw Tangent:")
        PKO.Keywords.Add("Arc")
        PKO.Keywords.Add("Line")
        PKO.Keywords.Default = RegGetValue("MapWorks", "CrvDrwTan", "PriOpt", "Arc")
        Dim PKR As PromptResult = ActEdt.GetKeywords(PKO)
        Dim PEO As PromptEntityOptions
        Dim PER As PromptEntityResult
        Dim Ptn1, Ptn2, Cpnt, Mpnt As Point3d

        If PKR.Status = PromptStatus.OK Then
            RegPutValue("MapWorks", "CrvDrwTan", "PriOpt", PKR.StringResult)
            PEO = New PromptEntityOptions(vbLf & "DS> Pick Segment Near Desired End:")
            ' No class filter is set here; only Arc and Line are handled below, and for any other
            ' pick the end points are never filled in.
            PER = ActEdt.GetEntity(PEO)
            If PER.Status = PromptStatus.OK Then
                Dim myEnt As Entity
                Dim myEntType As String = ""

                Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                    myEnt = PER.ObjectId.GetObject(OpenMode.ForRead)
                    ' The bare class name from SplitLast is what the Select Case and the later If
                    ' tests compare with "Arc" and "Line".
                    myEntType = SplitLast(myEnt.GetType.ToString)

                    Select Case myEntType
                        Case "Arc"
                            Dim myArc As Arc = CType(myEnt, Arc)
                            Ptn1 = myArc.StartPoint
                            Cpnt = myArc.Center
                            Ptn2 = myArc.EndPoint
                            ' The mid point is collected only for arcs, so the ARC command below
                            ' can redraw the arc through three points.
                            Mpnt = MidPoint(myArc)
                        Case "Line"
                            Dim myLin As Line = CType(myEnt, Line)
                            Ptn1 = myLin.StartPoint
                            Ptn2 = myLin.EndPoint
                    End Select
                    myT.Commit()
                End Using

                If (IsValid(Ptn1) And IsValid(Ptn2)) Then
                    ' When the pick is nearer Ptn1 the ends are swapped, so Ptn2 is always the end
                    ' nearest the picked point and the redraw below finishes there.
                    If DistanceTo(PER.PickedPoint, Ptn2) > DistanceTo(PER.PickedPoint, Ptn1) Then
                        SwapWith(Ptn1, Ptn2)
                    End If
                    Dim myStatus As Integer = -1
                    ' Command echo is turned off while the scripted commands run and set back to 1
                    ' afterwards.
                    Application.SetSystemVariable("CMDECHO", 0)
                    If myEntType = "Arc" Then
                        Using myRB As New ResultBuffer
                            ' Strings go in as DxfCode.Start values and points as
                            ' DxfCode.XCoordinate values, so RunCommand feeds them to the command
                            ' line as typed text and picked points.
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), "_.ARC"))
                            myRB.Add(New TypedValue(CType(DxfCode.XCoordinate, Integer), Ptn1))
                            myRB.Add(New TypedValue(CType(DxfCode.XCoordinate, Integer), Mpnt))
                            myRB.Add(New TypedValue(CType(DxfCode.XCoordinate, Integer), Ptn2))
                            ' The empty string acts as Enter and ends the command once its points
                            ' are supplied.
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), ""))
                            myStatus = RunCommand(myRB)
                        End Using
                    ElseIf myEntType = "Line" Then
                        Using myRB As New ResultBuffer
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), "_.LINE"))
                            myRB.Add(New TypedValue(CType(DxfCode.XCoordinate, Integer), Ptn1))
                            myRB.Add(New TypedValue(CType(DxfCode.XCoordinate, Integer), Ptn2))
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), ""))
                            myStatus = RunCommand(myRB)
                        End Using
                    End If
                    Application.SetSystemVariable("CMDECHO", 1)
                    ' Only a successful redraw leads on; it leaves the picked end as the last
                    ' drawn point and direction.
                    If myStatus = PromptStatus.OK Then
                        Application.SetSystemVariable("CMDECHO", 0)
                        Using myRB As New ResultBuffer
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), "_.ERASE"))
                            ' "_L" selects the last entity created, which is the copy just
                            ' redrawn, and the following empty string closes the selection; the
                            ' erase removes the duplicate but keeps the last-point state.
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), "_L"))
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), ""))
                            myStatus = RunCommand(myRB)
                        End Using
                        Application.SetSystemVariable("CMDECHO", 1)
                        Using myRB As New ResultBuffer
                            ' The chosen keyword builds "_.ARC" or "_.LINE"; Enter at the first
                            ' prompt of either command continues from the end of the last drawn
                            ' segment, so the new element starts at the picked end and follows on
                            ' from it.
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), "_." & PKR.StringResult.ToUpper))
                            myRB.Add(New TypedValue(CType(DxfCode.Start, Integer), ""))
                            myStatus = RunCommand(myRB)
                        End Using
                    End If
                End If
            End If
        End If

    End Sub

    ' ====================================
    ' Weighted Best Fit Arc Using QuickFit 
    ' ====================================
    Public Sub QuickFit()

        Call SetCommandHelp(ActEdt, String.Empty)

        Dim PPR As PromptPointResult
        Dim PPO As PromptPointOptions
        Dim ptss As New List(Of Point3d)
        Dim wgts As New List(Of Double)
        Call EchoString(ActEdt, "DS> Pick points along curve in either direction ...", True)

        Do
            PPO = New PromptPointOptions(vbCrLf & "DS> Point on Curve:")
            ' AllowNone lets a bare Enter return None, which is the only result that leaves the
            ' loop; any other non-OK result prompts again.
            PPO.AllowNone = True
            PPR = ActEdt.GetPoint(PPO)

            If PPR.Status() = PromptStatus.OK Then
                DrawDot(ActEdt, PPR.Value, 8)
                ptss.Add(PPR.Value)
                ' Weights are kept index for index with the points, and each weight is 1.0, so
                ' every picked point counts the same in the fit.
                wgts.Add(1.0)

            ElseIf PPR.Status() = PromptStatus.None Then
                Exit Do

            End If
        Loop

        Call DrawClear(ActEdt)

        ' A fit needs at least three points; with fewer, no transaction is opened and only the
        ' message is shown.
        If ptss.Count > 2 Then
            Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim myArc As Arc
                Dim ms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Dim myCAW As New CircularArc3d
                ' The circular curve is fitted to the picked points with their weights and then
                ' added to model space through AddArc; the returned arc is not used further.
                myCAW.SetWeighted(ptss, wgts)
                myArc = ms.AddArc(myCAW)
                myT.Commit()
            End Using
        Else
            Call EchoString(ActEdt, "DS> Insufficient Points Picked !!!", True)
        End If

    End Sub

    ' Point Point Point
    Public Sub PntPntPnt()

        Call SetCommandHelp(ActEdt, String.Empty)

        Dim PPO0, PPO1, PPO2 As PromptPointOptions
        Dim PPR0, PPR1, PPR2 As PromptPointResult

        PPO0 = New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
        PPR0 = ActEdt.GetPoint(PPO0)

        If PPR0.Status() = PromptStatus.OK Then
            DrawDot(ActEdt, PPR0.Value, 8)
            PPO1 = New PromptPointOptions(vbCrLf & "DS> Intermediate Point:")
            PPO1.UseBasePoint = True
            PPO1.BasePoint = PPR0.Value
            PPR1 = ActEdt.GetPoint(PPO1)

            If PPR1.Status() = PromptStatus.OK Then
                DrawDot(ActEdt, PPR1.Value, 8)
                DrawLine(ActEdt, PPR0.Value, PPR1.Value, 4)
                PPO2 = New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                PPO2.UseBasePoint = True
                ' Each base point moves to the previous pick, so the rubber band always runs from
                ' the last point picked.
                PPO2.BasePoint = PPR1.Value
                PPR2 = ActEdt.GetPoint(PPO2)

                If PPR2.Status() = PromptStatus.OK Then
                    DrawDot(ActEdt, PPR2.Value, 8)

                    ' The three picks go in their picked order, begin, intermediate, end, so the
                    ' arc passes through the intermediate point.
                    Using myGC As New GenCurve(PPR0.Value, PPR1.Value, PPR2.Value)
                        If myGC.CrvSol Then

                            Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim myBTR As BlockTableRecord = _
                                    ModelSpace(ActDbs, OpenMode.ForWrite)
                                Dim myNewArc As New Arc()
                                myNewArc.SetDatabaseDefaults()
                                myNewArc.Center = myGC.CenPnt

                                ' The same rule as in DirRadLen: a clockwise solution has its end
                                ' azimuths swapped, because the database arc always runs
                                ' counterclockwise.
                                If myGC.ClkWis Then
                                    myNewArc.StartAngle = Azimuth2Math(myGC.EndAzi)
                                    myNewArc.EndAngle = Azimuth2Math(myGC.BegAzi)
                                Else
                                    myNewArc.StartAngle = Azimuth2Math(myGC.BegAzi)
                                    myNewArc.EndAngle = Azimuth2Math(myGC.EndAzi)
                                End If

                                myNewArc.Radius = myGC.Radius()
                                myBTR.AppendEntity(myNewArc)
                                myT.AddNewlyCreatedDBObject(myNewArc, True)
                                myT.Commit()
                            End Using
                        End If

                    End Using
                End If
            End If
            DrawClear(ActEdt)
        End If

    End Sub

    '====================================================================
    ' Draw an Arc Given a Point Which it Passes Through and Two Segments
    ' that it is Tangent To.
    ' Also Works if those Segments are Line and Arc of Same Radius
    '====================================================================
    Public Sub PntTanTan()

        Call SetCommandHelp(ActEdt, String.Empty)
        Dim PPO As PromptPointOptions
        Dim PPR As PromptPointResult
        Dim PEO0, PEO1 As PromptEntityOptions
        Dim PER0, PER1 As PromptEntityResult
        Dim icross, incirc As Integer
        Dim pntg, pnth As Point3d
        Dim pnta, pntc, pntl, pntb, pntd As Point3d
        Dim pntr, pnts, pntq, pntt, pntf, pntp As Point3d
        Dim intang As Double
        Dim pts As List(Of Point3d)
        Dim pntv, pnty, begpt, cenpt, pntx, pntu, pntz, pntw As Point3d

        PPO = New PromptPointOptions(vbCrLf & "DS> Pass Through Point:")
        PPR = ActEdt.GetPoint(PPO)

        If PPR.Status() = PromptStatus.OK Then
            DrawDot(ActEdt, PPR.Value, 8)
            Call DoEvents()

            ' 1st Tangent
            PEO0 = New PromptEntityOptions(vbLf & "DS> 1st Segment Near Tangent: ")
            PEO0.SetRejectMessage(vbLf & "DS> Selection Error !")
            PER0 = ActEdt.GetEntity(PEO0)
            If PER0.Status() = PromptStatus.OK Then
                DrawTriangle(ActEdt, PER0.PickedPoint, 8)
                Call DoEvents()

                ' 2nd Tangent
                PEO1 = New PromptEntityOptions(vbLf & "DS> 2nd Segment Near Tangent: ")
                PEO1.SetRejectMessage(vbLf & "DS> Selection Error !")
                PER1 = ActEdt.GetEntity(PEO1)
                If PER1.Status() = PromptStatus.OK Then
                    DrawTriangle(ActEdt, PER1.PickedPoint, 8)
                    Call DoEvents()

                    ' Passthrough Point
                    pntl = PPR.Value
                    ' Osnap Nearest Points on Each Tangent for Rough Guess
                    ' of Centerline Direction
                    pnta = GetOsnap(ActEdt, PER0.PickedPoint, "_nea", True)
                    pntc = GetOsnap(ActEdt, PER1.PickedPoint, "_nea", True)

                    ' Direction of Tangent 1 from its End Point
                    ' through its Mid Point
                    pntp = GetOsnap(ActEdt, pnta, "_mid", True)
                    ' Mid and End snaps taken from pnta give the segment's midpoint and the end
                    ' nearest the pick; doubling the end-to-mid distance places pntd at the far
                    ' end of a line, so pntb to pntd gives the direction of tangent 1.
                    pntb = GetOsnap(ActEdt, pnta, "_end", True)
                    pntd = PntPolar(pntb, Azimuth(pntb, pntp), Distance(pntb, pntp, False) * 2.0, Double.[MinValue])

                    ' Direction of Tangent 2 from its End Point
                    ' through its Mid Point
                    pntp = GetOsnap(ActEdt, pntc, "_mid", True)
                    pntr = GetOsnap(ActEdt, pntc, "_end", True)
                    pnts = PntPolar(pntr, Azimuth(pntr, pntp), Distance(pntr, pntp, False) * 2.0, Double.[MinValue])

                    ' Intersect to find First Center Point for Arc
                    ' (The Tangent Intersection)
                    icross = PntIntDirDir(pntb, pntd, pntr, pnts, pntq)
                    Dim endpt As Point3d
                    Dim optdis As Double

                    If icross = 0 Then
                        ' Case of Parallel Tangents
                        ' Flip 2nd Side if not Oriented Correctly
                        If Math.Abs(Azimuth(pntb, pntd) - Azimuth(pntr, pnts)) > 1.0 Then
                            SwapWith(pntr, pnts)
                        End If

                        ' Halfway Between the Two Tangents
                        pntq = HalfWayTo(pntd, pnts)
                        ' Halfway Between the Centers
                        pntt = HalfWayTo(pntb, pntr)

                    Else

                        ' Case of Nonparallel Tangents
                        ' Flip 1st Side if not Oriented Correctly
                        If Math.Abs(Azimuth(pntb, pntd) - Azimuth(pntb, pntq)) > 1.0 Then
                            SwapWith(pntb, pntd)
                        End If

                        ' flip 2nd side if not orientated correctly
                        If Math.Abs(Azimuth(pntr, pnts) - Azimuth(pntr, pntq)) > 1.0 Then
                            SwapWith(pntr, pnts)
                        End If

                        ' Bisect First
                        intang = AngleInt(pntq, pntb, pntr)
                        pts = New List(Of Point3d)(New Point3d() {pntq, pntb, pntr})

                        ' Set Points so that Rotate Clockwise
                        If Not Clockwise(pts) Then
                            SwapWith(pntb, pntr)
                            SwapWith(pntd, pnts)
                            SwapWith(pnta, pntc)
                        End If

                        ' Point Along New Center Bisect
                        ' at 1/6th of Distance to Passthrough Point
                        pntt = PntPolar(pntq, _
                                    Azimuth(pntq, _
                                            pntb) + intang / 2, _
                                            Distance(pntq, pntl, False) / 6, Double.[MinValue])
                    End If

                    ' Foot of Perpendicular from Guess Center to Tangent 2
                    pntp = PntPolar(pntt, Azimuth(pntr, pnts) - 90.0, 4.99, Double.[MinValue])
                    PntIntDirDir(pntr, pnts, pntt, pntp, pntf)

                    ' Intersect Line from Tangent Intersection to Passthrough Point with Circle
                    ' Centered on Guess Center, Tangent to Tangent 2
                    incirc = PntIntDirDis(pntq, pntl, pntt, Distance(pntt, pntf, False), pntg, pnth)

                    ' Found Both Intersections
                    If incirc = 2 Then
                        ' Parallel to First Radial Line through Passthrough Point
                        ' Intersected with Bisector Gives 1st Offset Center
                        pntp = PntPolar(pntl, Azimuth(pntg, pntt), 4.99, Double.[MinValue])
                        PntIntDirDir(pntl, pntp, pntq, pntt, pntx)
                        pntp = PntPolar(pntx, Azimuth(pntt, pntf), 4.99, Double.[MinValue])

                        ' Intersect Perpendicular to Tangent 2 through 1st Offset Center
                        PntIntDirDir(pntx, pntp, pntr, pnts, pntz)

                        ' Arc 1 Tangent Point on Tangent 1
                        pntv = PntPolar _
                            (pntx, Azimuth(pntt, pntq) + AngleInt(pntx, pntz, pntq), _
                              Distance(pntx, pntz, False), Double.[MinValue])

                        ' Now 2nd Offset Center
                        pntp = PntPolar(pntl, Azimuth(pnth, pntt), 4.99, Double.[MinValue])
                        PntIntDirDir(pntl, pntp, pntq, pntt, pntu)
                        pntp = PntPolar(pntu, Azimuth(pntt, pntf), 4.99, Double.[MinValue])

                        ' Intersect Perpendicular to Tangent 2 through 2nd Offset Center
                        PntIntDirDir(pntu, pntp, pntr, pnts, pntw)

                        ' Arc 2 Tangent Point on Tangent 1
                        pnty = PntPolar _
                            (pntu, Azimuth(pntt, pntq) + AngleInt(pntu, pntw, pntq), _
                            Distance(pntu, pntw, False), Double.[MinValue])

                        ' Select Arc whose Tangent Point is Closest to 1st Tangent Pick
                        optdis = 0.0
                        ' Of the two solutions, the one whose side 1 tangent point lies nearer the
                        ' snapped first pick pnta is drawn.
                        If Distance(pnta, pntv, False) < Distance(pnta, pnty, False) Then
                            ' First Possible Arc Selected
                            cenpt = pntx
                            begpt = pntz
                            endpt = pntv
                            optdis = Distance(pntx, pntz, False)
                        Else
                            ' Second Possible Arc Selected
                            cenpt = pntu
                            begpt = pnty
                            endpt = pntw
                            optdis = Distance(pntu, pntw, False)
                        End If

                        Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim myBTR As BlockTableRecord = _
                                ModelSpace(ActDbs, OpenMode.ForWrite)
                            Using myArc As New Arc
                                myArc.SetDatabaseDefaults()
                                myArc.Center = cenpt
                                ' The sides were set to turn clockwise from begpt to endpt, so
                                ' the arc runs counterclockwise from endpt to begpt.
                                myArc.StartAngle = AngleMath(cenpt, endpt)
                                myArc.EndAngle = AngleMath(cenpt, begpt)
                                ' The radius is the center to tangent point distance measured for
                                ' the chosen solution.
                                myArc.Radius = optdis
                                myBTR.AppendEntity(myArc)
                                myT.AddNewlyCreatedDBObject(myArc, True)
                            End Using
                            myT.Commit()
                        End Using

                    Else
                        ' Fewer than two crossings means no scaled circle was found, and only a
                        ' message is shown.
                        Call EchoString(ActEdt, "DS> Insufficient Circle Intersections!", True)
                    End If
                End If
            End If
            Call DrawClear(ActEdt)
        End If

    End Sub

    ' Radius Direction Radius
    Public Sub RadDirDir()

        Call SetCommandHelp(ActEdt, String.Empty)

        Dim PPO0 As PromptPointOptions
        Dim PPR0 As PromptPointResult
        Dim PDO0 As PromptDistanceOptions
        Dim PDR0 As PromptDoubleResult
        Dim PAO0, PAO1 As PromptAngleOptions
        Dim PAR0, PAR1 As PromptDoubleResult
        Dim pntb, pntc, pntd As Point3d
        ' Get Beginning Point
        PPO0 = New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
        PPR0 = ActEdt.GetPoint(PPO0)

        If PPR0.Status() = PromptStatus.OK Then
            DrawDot(ActEdt, PPR0.Value, 8)
            ' Get Radius
            PDO0 = New PromptDistanceOptions _
                (vbCrLf & "DS> Radius Distance:")
            PDO0.UseBasePoint = True
            PDO0.BasePoint = PPR0.Value
            ' The radius is measured from the beginning point, which also serves as the
            ' rubber-band base.
            PDR0 = ActEdt.GetDistance(PDO0)
            If PDR0.Status() = PromptStatus.OK Then
                ' Get Direction In
                PAO0 = New PromptAngleOptions _
                    (vbCrLf & "DS> Direction In to Radius Point:")
                PAO0.UseBasePoint = True
                PAO0.BasePoint = PPR0.Value
                ' GetAngle gives a math angle, so Math2Azimuth converts it before PntPolar steps
                ' one radius from the beginning point to the center.
                PAR0 = ActEdt.GetAngle(PAO0)
                If PAR0.Status() = PromptStatus.OK Then
                    ' Find the Center Point from the First Endpoint
                    pntb = PPR0.Value
                    pntc = PntPolar(pntb, _
                                    Math2Azimuth(PAR0.Value), _
                                    PDR0.Value, _
                                    Double.[MinValue])

                    DrawDot(ActEdt, pntc, 8)
                    DrawLine(ActEdt, pntb, pntc, 4)

                    ' Get Direction Out
                    PAO1 = New PromptAngleOptions(vbCrLf _
                                                  + "DS> Direction Out to End Point:")
                    PAO1.UseBasePoint = True
                    ' The direction out is picked from the center, so the end point lies exactly
                    ' one radius from it.
                    PAO1.BasePoint = pntc
                    PAR1 = ActEdt.GetAngle(PAO1)
                    If PAR1.Status() = PromptStatus.OK Then
                        ' Find the Second Endpoint
                        pntd = PntPolar(pntc, _
                                        Math2Azimuth(PAR1.Value), _
                                        PDR0.Value, _
                                        Double.[MinValue])
                        Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim myBTR As BlockTableRecord = _
                            ModelSpace(ActDbs, OpenMode.ForWrite)
                            Using myArc As New Arc
                                myArc.SetDatabaseDefaults()
                                myArc.Center = pntc

                                Dim pts As _
                                    New List(Of Point3d) _
                                        (New Point3d() _
                                              {pntb, pntd, pntc})

                                ' The order of begin, end and center chooses the short arc: with
                                ' center (0,0), begin (10,0) and end (0,10) the order is
                                ' counterclockwise, so the arc runs from 0° to 90°; otherwise the
                                ' start and end are reversed.
                                If Not Clockwise(pts) Then
                                    myArc.StartAngle = AngleMath(pntc, pntb)
                                    myArc.EndAngle = AngleMath(pntc, pntd)
                                Else
                                    myArc.StartAngle = AngleMath(pntc, pntd)
                                    myArc.EndAngle = AngleMath(pntc, pntb)
                                End If

                                ' The radius typed by the user is used directly, since both end
                                ' points were placed at that distance from the center.
                                myArc.Radius = PDR0.Value
                                myBTR.AppendEntity(myArc)
                                myT.AddNewlyCreatedDBObject(myArc, True)
                            End Using
                            myT.Commit()
                        End Using
                    End If
                End If
            End If
            Call DrawClear(ActEdt)
        End If

    End Sub

    ' Radius Point Point
    Public Sub RadPntPnt()

        Call SetCommandHelp(ActEdt, String.Empty)

        Dim PPO0, PPO1 As PromptPointOptions
        Dim PPR0, PPR1 As PromptPointResult
        Dim PDO0 As PromptDistanceOptions
        Dim PDR0 As PromptDoubleResult
        ' Left and right are meant as seen from the center looking out at the curve.
        Call EchoString(ActEdt, "DS> Looking at the curve from the radius point ...", True)
        PPO0 = New PromptPointOptions(vbCrLf & "DS> Leftmost EndPoint:")
        PPR0 = ActEdt.GetPoint(PPO0)

        If PPR0.Status() = PromptStatus.OK Then

            DrawDot(ActEdt, PPR0.Value, 8)
            PPO1 = New PromptPointOptions(vbCrLf & "DS> Rightmost EndPoint:")
            PPR1 = ActEdt.GetPoint(PPO1)
            If PPR1.Status = PromptStatus.OK Then
                DrawDot(ActEdt, PPR1.Value, 8)
                PDO0 = New PromptDistanceOptions(vbCrLf & "DS> Radius Distance:")
                PDO0.UseBasePoint = True
                PDO0.BasePoint = PPR1.Value
                PDR0 = ActEdt.GetDistance(PDO0)

                If PDR0.Status() = PromptStatus.OK Then
                    ' Get Straight Line Distance Between the Endpoints
                    Dim strDis As Double = Distance(PPR1.Value, PPR0.Value, False)

                    ' Solve the Curve from Chord and Radius
                    Using myGC As New GenCurve("CR", strDis, PDR0.Value)
                        If myGC.CrvSol Then
                            ' Seen from the center, going from the rightmost to the leftmost end
                            ' is counterclockwise, which matches the database arc, so no swap is
                            ' made below; SolvePoints runs after both ends are set and before
                            ' CenPnt and the azimuths are read.
                            myGC.BegPnt = PPR1.Value
                            myGC.EndPnt = PPR0.Value
                            myGC.SolvePoints()

                            Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim myBTR As BlockTableRecord = _
                                    ModelSpace(ActDbs, OpenMode.ForWrite)

                                Using myArc As New Arc()
                                    myArc.SetDatabaseDefaults()
                                    myArc.Center = myGC.CenPnt
                                    myArc.StartAngle = Azimuth2Math(myGC.BegAzi)
                                    myArc.EndAngle = Azimuth2Math(myGC.EndAzi)
                                    ' The radius comes straight from the user's input, not from
                                    ' GenCurve.
                                    myArc.Radius = PDR0.Value
                                    myBTR.AppendEntity(myArc)
                                    myT.AddNewlyCreatedDBObject(myArc, True)
                                End Using
                                myT.Commit()
                            End Using
                        End If
                    End Using


                End If
            End If
            ' Runs after every later prompt, whether it succeeded or not, removing the end point
            ' markers.
            DrawClear(ActEdt)
        End If

    End Sub

End Module
