' Traces a path across a chosen surface that holds a design percent grade from a picked start
' point, and adds the traced vertices to model space as a 3D polyline. Settings are read from the
' registry when the form loads and written back when it closes. The TIN method walks from triangle
' to triangle through the points where the grade crosses triangle edges, keeping the heading
' closest to the previous one. The polar method samples surface elevations at a fixed horizontal
' step: the user picks a heading among sampled candidates, then the loop marches on its own until
' no nearby angle holds the grade. Picking a surface decides which method is available.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Bricscad.Windows
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Bricscad.DatabaseServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Public Class SurGradePath

    Dim Pass As Boolean
    Dim TarGrd As Double
    Dim HorDis As Double
    Dim GrdTol As Double
    ''' <summary>
    ''' Registry section name for this form's settings, also passed to ShowHelp as the topic key.
    ''' </summary>
    Dim ObjKey As String = "SurGrdPth"
    ''' <summary>
    ''' Maps each surface name to its type string ("TIN" or "GRID" are tested); filled in
    ''' MainForm_Load and read in SurNam_SelectedIndexChanged.
    ''' </summary>
    Dim SurDic As Dictionary(Of String, String)

    ''' <summary>
    ''' Runs the whole trace after the dialog is gone; control values such as PerGrd, HorVal and
    ''' MthTin are still read after Close, so this order must be kept.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        SetStatus(ActEdt, "")
        FormHide(ActEdt, Me, False)
        ' Opacity 0 hides the form at once, and DoEvents lets the close be processed before
        ' GetPoint takes over the editor.
        Me.Opacity = 0
        Me.Close()
        DoEvents()

        Dim PntOpt As New PromptPointOptions(vbCrLf & "DS> Starting Point:")
        Dim PntRes As PromptPointResult = ActEdt.GetPoint(PntOpt)
        ' If the first pick is cancelled, nothing is traced and control falls through to the
        ' clean-up at the end.
        If PntRes.Status = PromptStatus.OK Then
            ' Ordered path vertices; a polyline is only created if at least two are collected.
            Dim PNTS3D As New List(Of Point3d)
            'Get Required Grade.
            Dim DgnGrd As Double = Convert.ToDouble(PerGrd.Value)
            'Grab Starting Point.
            Dim StaPnt As Point3d = PntRes.Value

            ' Outer transaction spans the whole trace and is committed at the end; the polyline
            ' itself is written in a nested transaction.
            Using TR As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim TriLst As New List(Of Triangle)

                'If TIN Method Checked.
                If MthTin.Checked = True Then
                    Dim SurKey As String = Surfaces.KeyName(SurNam.Text)
                    Dim SURFC As New TinSurface
                    SURFC.LoadTin(SurKey, False)
                    TriLst = SURFC.GetTrianglesIndexed
                    ' Zero-based combo index plus one, passed to ExitPoints for neighbouring
                    ' triangles (index 1 gives 2); the starting triangle uses a fixed 2 instead.
                    Dim DecPnt As Integer = TinDec.SelectedIndex + 1
                    ' Returns -1 when no triangle contains the pick, which is tested just below.
                    Dim StrTri As Integer = TriangleList.FindTriangleAt(TriLst, StaPnt)
                    'Does Starting Point Reside In A Trangle ?
                    If StrTri > -1 Then

                        Dim CurTri As Triangle = TriLst(StrTri)
                        'Correct Z of StaPnt to that of its containing Triangle.
                        Dim AltVal As Double = CurTri.ElevationAt(StaPnt)
                        ' The start point takes the triangle's plane elevation so every grade is
                        ' measured from the surface, not from the picked Z.
                        SupExtPoint3d.SetElevAbsolute(StaPnt, AltVal)
                        PNTS3D.Add(StaPnt)
                        'Inform User About Elevation at The Start.
                        EchoString(ActEdt, "DS> Beginning Point: " & SupExtPoint3d.ToStringXYZ(StaPnt, "0.00"), True)

                        'Get Azimuths to Points lying on Grade of Startng Point.
                        Dim Azimuths As New List(Of Double)
                        ' Each returned point on the start triangle's boundary gives one candidate
                        ' starting direction; an empty list means the grade cannot be held here.
                        Dim ExtPntLst As List(Of Point3d) = CurTri.ExitPoints(StaPnt, DgnGrd, 2)
                        If ExtPntLst.Count > 0 Then

                            'Add These Azimuths to List.
                            For Each PNT As Point3d In ExtPntLst
                                Dim AzimuthTo As Double = Azimuth(StaPnt, PNT)
                                DrawLine(ActEdt, StaPnt, PNT, 4)
                                DrawArrow(ActEdt, PNT, AzimuthTo, 10)
                                ' Azimuths stays index-aligned with ExtPntLst, so IndexOf on a
                                ' chosen azimuth recovers its point; with equal azimuths the first
                                ' one wins.
                                Azimuths.Add(AzimuthTo)
                            Next

                            'Draw Start.
                            DrawDot(ActEdt, StaPnt, 10)
                            'Inform User.
                            EchoString(ActEdt, "DS> Total of (" & ExtPntLst.Count & ") Starting Directions !!!", True)
                            'Inform User About Elevation at The Start.
                            SetStatus(ActEdt, "Current Elevation: " & StaPnt.Z.ToString("F2"))
                            'Collect DIrection from User.
                            Dim DirOpt As New PromptPointOptions(vbCrLf & "DS> Pick Direction: ")
                            DirOpt.BasePoint = StaPnt
                            DirOpt.UseBasePoint = True
                            ' AllowNone is False, so Enter is not accepted as an answer; only a
                            ' pick or a cancel leaves the prompt.
                            DirOpt.AllowNone = False
                            Dim DirRes As PromptPointResult = ActEdt.GetPoint(DirOpt)
                            If DirRes.Status = PromptStatus.OK Then

                                'Determine Azimuth to Pick.
                                Dim AzimUsr As Double = Azimuth(StaPnt, DirRes.Value)

                                'Find Closest Azimuth.
                                Dim AziClo As Double = SupGenDouble.Closest(Azimuths, AzimUsr, True)
                                'Find Point On Closest Azimuth.
                                Dim IndPnt As Integer = Azimuths.IndexOf(AziClo)
                                'Set Start Point To Point AT Closest Azimuth.
                                StaPnt = ExtPntLst(IndPnt)
                                'Add This Point To PNTS3D.
                                PNTS3D.Add(StaPnt)

                                'Erase Vectors.
                                DrawClear(ActEdt)
                                ' Removes the temporary vectors and arrows before the automatic
                                ' walk starts.
                                ActEdt.UpdateScreen()

                                'Azimuth From Beginning Point to First Intersection Point With Surface.
                                Dim AziInc As Double = Azimuth(PNTS3D(PNTS3D.Count - 2), StaPnt)
                                'Add Starting Triangle Index To Triangle Index List.
                                Dim TriInx As List(Of Integer) = New List(Of Integer)(New Integer() {StrTri})
                                'Begin Looking For Triangles.
                                Dim ExitFound As Boolean = False
                                'Find Exit Through Each Trigle  until No Exit.
                                While ExitFound = False
                                    'Locate Triangles Neighbbors.
                                    Dim CurAzc As New List(Of Double)
                                    ' CurAzc, PntLst and IndTri are parallel lists: entry i holds
                                    ' the azimuth, the crossing point and the triangle index of
                                    ' one candidate.
                                    Dim PntLst As New List(Of Point3d)
                                    Dim IndTri As New List(Of Integer)
                                    ' StrTri is reassigned on each step, so the neighbours
                                    ' searched are always those of the triangle the path has just
                                    ' entered.
                                    Dim NgbLst As List(Of Integer) = TriangleList.FindNeighbors(TriLst, StrTri)
                                    For Each InxNgb As Integer In NgbLst
                                        'Determine if This Triangle Was Checked Before.
                                        If Not (TriInx.Contains(InxNgb)) Then
                                            Dim NgbTri As Triangle = TriLst(InxNgb)
                                            'Look for Intersections Between Grade & Current Triangles Boundaries.
                                            ExtPntLst = NgbTri.ExitPoints(StaPnt, DgnGrd, DecPnt)
                                            For Each PNT As Point3d In ExtPntLst
                                                CurAzc.Add(Azimuth(StaPnt, PNT))
                                                PntLst.Add(PNT)
                                                IndTri.Add(InxNgb)
                                            Next
                                        End If
                                    Next
                                    'Look for a Triangles That Have Not Been Checked.
                                    'Were Any Found ?
                                    If PntLst.Count > 0 Then
                                        ' Keeps the candidate whose azimuth is nearest the
                                        ' incoming heading AziInc, so the path carries on rather
                                        ' than turning sharply; AziInc is then updated to it.
                                        AziClo = SupGenDouble.Closest(CurAzc, AziInc, True)
                                        'Find Point on Closest Azimuth.
                                        IndPnt = CurAzc.IndexOf(AziClo)
                                        'Set Pick Point To Point AT Closest Azimuth.
                                        StaPnt = PntLst(IndPnt)
                                        'Set Current Triangle Index To Index Of This Triangle.
                                        StrTri = IndTri(IndPnt)
                                        'Add This Point To PNTS3D.
                                        PNTS3D.Add(StaPnt)
                                        'Add Current Triangle Index To Triangle Index List.
                                        TriInx.Add(StrTri)
                                        'Set AziInc To Closest Azimuth.
                                        AziInc = AziClo
                                    Else
                                        ' No unvisited neighbour is crossed by the grade, for
                                        ' example at the surface edge, so the path ends at its
                                        ' last point.
                                        ExitFound = True
                                        Exit While
                                    End If
                                    'Inform User About Current Elevation.
                                    SetStatus(ActEdt, "Current Elevation: " & StaPnt.Z.ToString("F2"))
                                    ActEdt.UpdateScreen()
                                End While
                            End If
                        Else
                            'Inform User There No Grade Intersections at This Point.
                            EchoString(ActEdt, "DS> Unable to find " & DgnGrd.ToString() & " grade at this point!", True)
                            ' GradeRange returns two values, shown as the low and high grade
                            ' available from the start point.
                            Dim GrdRan As List(Of Double) = CurTri.GradeRange(StaPnt, DgnGrd)
                            'Inform User About Grade Range at Triangle Bounary.
                            EchoString(ActEdt, "DS> Grade range at this point is " & GrdRan(0).ToString("F2") & " to " & GrdRan(1).ToString("F2"), True)
                        End If
                    Else
                        'Inform User There Is No Triangle at This Pick.
                        EchoString(ActEdt, "DS> Unable To Locate Beginning Triangle !!!", True)
                    End If
                    'Pick Horizontal Distance Option.
                ElseIf MthPol.Checked = True Then

                    'Activate Chosen Surface.
                    Surfaces.Activate(SurNam.Text)

                    'Determine Starting Elevation.
                    Dim SurAlt As Double = Surfaces.ElevAtPoint(StaPnt, SurNam.Text)

                    ' ElevAtPoint results at or below -32000 are treated as "no surface here"; the
                    ' same test is used for every sample below.
                    If SurAlt > -32000 Then

                        'Correct Z of StaPnt to that of the surface.
                        SupExtPoint3d.SetElevAbsolute(StaPnt, SurAlt)
                        'Add Starting Point To PNTS3D.
                        PNTS3D.Add(StaPnt)
                        'Set Exit & Slope to Blank.
                        Dim ExitFound As Boolean = False
                        ' DisPro is the horizontal step per segment; SloTol is the allowed
                        ' deviation in percent grade.
                        Dim DisPro As Double = Convert.ToDouble(HorVal.Value)
                        Dim SloTol As Double = Convert.ToDouble(TolVal.Value)
                        Dim CurAng As Double = 0
                        ' The loop starts in pick mode, so the first heading always comes from the
                        ' user.
                        Dim PickGradeDir As Boolean = True
                        'Begin Looping For Directions.

                        Do
                            ' When PickGradeDir is True, the user picks a new heading from
                            ' sampled candidates. When it is False, the loop marches automatically
                            ' along CurAng.
                            If PickGradeDir = True Then
                                'Zoom If Moving Beyond Boundary.
                                If PanSwp.Checked = True AndAlso SupExtExtents3d.Encloses(SupExtEditor.Extents(ActEdt), StaPnt, True) = False Then ZoomCenter(ActEdt, StaPnt, 0)
                                'Locate Candidate Directions.
                                Dim TmpAzi As New List(Of Double)
                                ' Tests headings 0 to 360 in one-degree steps at horizontal
                                ' distance 1. Example: with DgnGrd 10 and SloTol 0.99, a slope of
                                ' 0.095 gives 9.5%, a deviation of 0.5, and is kept; 0.11 gives
                                ' 11%, a deviation of 1.0, and is rejected.
                                Dim PntAng As Double = 0
                                Do
                                    ' The Z given here is overwritten by SetElevAbsolute before
                                    ' the slope is measured.
                                    Dim TarPnt As Point3d = PntPolar(StaPnt, PntAng, 1, Double.MinValue)
                                    SurAlt = Surfaces.ElevAtPoint(TarPnt, SurNam.Text)
                                    If SurAlt > -32000 Then
                                        SupExtPoint3d.SetElevAbsolute(TarPnt, SurAlt)
                                        'Determine how far off destination slope is from desired grade.  
                                        Dim DifSlo As Double = Math.Abs((SupExtPoint3d.SlopeTo(StaPnt, TarPnt) * 100.0) - DgnGrd)
                                        If DifSlo < SloTol Then TmpAzi.Add(PntAng)
                                    End If
                                    PntAng += 1
                                Loop Until PntAng > 360
                                ' Fewer than two or 99 and more candidates end the trace instead
                                ' of prompting.
                                If TmpAzi.Count > 1 And TmpAzi.Count < 99 Then

                                    'Setup Draw.
                                    Redraw(ActEdt, Nothing, 1)
                                    GrMarker(StaPnt, 1)
                                    For Each ANG As Double In TmpAzi
                                        GrArrow(StaPnt, ANG, 1)
                                    Next
                                    'Collect Angle From CurAng.
                                    Dim DirOpt As New PromptPointOptions(vbCrLf & "DS> Pick Direction (Enter to End): ")
                                    DirOpt.BasePoint = StaPnt
                                    DirOpt.UseBasePoint = True
                                    ' AllowNone lets Enter end the trace. Any other status, such
                                    ' as a cancel, sets neither flag, so the loop samples again
                                    ' and prompts anew.
                                    DirOpt.AllowNone = True
                                    Dim DirRes As PromptPointResult = ActEdt.GetPoint(DirOpt)
                                    If DirRes.Status = PromptStatus.OK Then
                                        Dim NxtPnt As Point3d = DirRes.Value
                                        Dim TmpAng As Double = Azimuth(StaPnt, NxtPnt)
                                        'Determine the closest angle to our angle of march.
                                        CurAng = SupGenDouble.Closest(TmpAzi, TmpAng, False)
                                        PickGradeDir = False
                                    ElseIf DirRes.Status = PromptStatus.None Then
                                        ExitFound = True
                                    End If
                                Else
                                    ExitFound = True
                                End If
                            Else
                                'Recheck For Distance.

                                'Setup Loop.
                                Dim FndAng As Double = -1
                                'Setup Angle List. 
                                Dim AngLst As New List(Of Double)
                                ' Builds a fan of trial angles around CurAng: 0.05 steps within
                                ' 2.5 degrees, coarser steps further out, up to 90 either side.
                                ' For CurAng 90 this spans 0 to 180, and angles outside 0 to 360
                                ' are not wrapped.
                                SupGenDouble.AddRange(AngLst, CurAng - 2.5, CurAng + 2.5, 0.05)
                                SupGenDouble.AddRange(AngLst, CurAng - 5, CurAng - 2.5, 0.1)
                                SupGenDouble.AddRange(AngLst, CurAng + 2.5, CurAng + 5, 0.1)
                                SupGenDouble.AddRange(AngLst, CurAng - 10, CurAng - 5, 0.25)
                                SupGenDouble.AddRange(AngLst, CurAng + 5, CurAng + 10, 0.25)
                                SupGenDouble.AddRange(AngLst, CurAng - 15, CurAng - 10, 0.25)
                                SupGenDouble.AddRange(AngLst, CurAng + 10, CurAng + 15, 0.25)
                                SupGenDouble.AddRange(AngLst, CurAng - 45, CurAng - 15, 0.5)
                                SupGenDouble.AddRange(AngLst, CurAng + 15, CurAng + 45, 0.5)
                                SupGenDouble.AddRange(AngLst, CurAng - 90, CurAng - 45, 0.5)
                                SupGenDouble.AddRange(AngLst, CurAng + 45, CurAng + 90, 0.5)

                                ' Starts at MaxValue so the first angle within tolerance is always
                                ' kept.
                                Dim TolDif As Double = Double.MaxValue


                                For Each ANG As Double In AngLst
                                    Dim TarPnt As Point3d = PntPolar(StaPnt, ANG, DisPro, Double.MinValue)
                                    SurAlt = Surfaces.ElevAtPoint(TarPnt, SurNam.Text)
                                    If SurAlt > -32000 Then
                                        SupExtPoint3d.SetElevAbsolute(TarPnt, SurAlt)
                                        'Determine how far off destination slope is from desired grade.  
                                        Dim TmpDif As Double = Math.Abs((SupExtPoint3d.SlopeTo(StaPnt, TarPnt) * 100.0) - DgnGrd)

                                        ' Strict comparisons keep the earliest of equal
                                        ' deviations, and the fine band near CurAng was added
                                        ' first, so ties favour holding the current heading.
                                        If TmpDif < SloTol Then
                                            If TmpDif < TolDif Then
                                                TolDif = TmpDif
                                                FndAng = ANG
                                            End If

                                        End If
                                    End If
                                Next

                                ' TolDif is finite only once an angle was found; the angle itself
                                ' may be negative, west of a heading near north.
                                If TolDif < Double.MaxValue Then
                                    CurAng = FndAng
                                    ' The Z here is replaced on the next lines by the surface
                                    ' elevation at NxtPnt.
                                    Dim NxtPnt As Point3d = PntPolar(StaPnt, CurAng, DisPro, -9999)
                                    'Correct Z of NxtPnt to that of the surface.
                                    SurAlt = Surfaces.ElevAtPoint(NxtPnt, SurNam.Text)
                                    SetStatus(ActEdt, "Current Elevation: " & SurAlt.ToString("F2"))
                                    SupExtPoint3d.SetElevAbsolute(NxtPnt, SurAlt)
                                    ' A step landing off the surface ends the trace; the point is
                                    ' not added.
                                    If SurAlt > -32000 Then
                                        GrDraw(StaPnt, NxtPnt, 1, False)
                                        PNTS3D.Add(NxtPnt)
                                        'Is Maximum Distance Enforced ?
                                        If Convert.ToDouble(MaxVal.Value) > 0 Then
                                            Dim TotLen As Double = SupExtPoint3d.Length(PNTS3D, False)
                                            ' The length is checked after the point is added, so
                                            ' the path stops at the first vertex past the limit.
                                            ' Example: a limit of 100 with step 5 continues at
                                            ' exactly 100 and stops at 105.
                                            If TotLen > Convert.ToDouble(MaxVal.Value) Then
                                                ExitFound = True
                                            End If
                                        End If
                                        ' The next step's slopes are measured from this new point.
                                        StaPnt = NxtPnt
                                        DoEvents()
                                    Else
                                        EchoString(ActEdt, "DS> Projected Point is Outside Surface Limits", True)
                                        ExitFound = True
                                    End If
                                Else
                                    ' No angle within 90 degrees of the heading holds the grade,
                                    ' so control returns to the user for a new heading or Enter.
                                    PickGradeDir = True
                                End If
                                DoEvents()
                            End If
                        Loop Until ExitFound = True
                    Else
                        EchoString(ActEdt, "DS> Error Obtaining Starting Elevation !!!", True)
                    End If
                    'Deactivate The Surface  ! ! !
                    Surfaces.Deactivate()
                End If
                EchoString(ActEdt, vbCrLf & vbCrLf, True)

                If PNTS3D.Count > 1 Then
                    Dim AcdId As ObjectId = ObjectId.Null
                    Using PlyTr As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim BTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        ' A simple, open 3D polyline through the collected vertices in order.
                        Using Pl3D As New Polyline3d(Poly3dType.SimplePoly, ToCollection(PNTS3D), False)
                            Pl3D.SetDatabaseDefaults()
                            BTR.AppendEntity(Pl3D)
                            PlyTr.AddNewlyCreatedDBObject(Pl3D, True)
                            AcdId = Pl3D.ObjectId
                        End Using
                        PlyTr.Commit()
                    End Using
                End If
                ' Commits the outer transaction after the nested polyline transaction has
                ' finished.
                TR.Commit()
            End Using
        End If


        ' Runs on every path, including a cancelled first pick, so no temporary graphics or status
        ' text remain.
        DrawClear(ActEdt)
        ActEdt.UpdateScreen()

        SetStatus(ActEdt, "")
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        ' Close raises FormClosing, so settings are saved on cancel as well as on accept.
        Me.Close()
    End Sub

    Private Sub HorPik_Click(sender As Object, e As EventArgs) Handles HorPik.Click
        FormHide(ActEdt, Me, False)
        ' The user can type a distance or pick two points; zero and negative values are refused.
        Dim PolOpt As New PromptDistanceOptions(vbCrLf & "DS> Distance:")
        PolOpt.AllowZero = False
        PolOpt.AllowNegative = False
        Dim PolRes As PromptDoubleResult = ActEdt.GetDistance(PolOpt)
        If PolRes.Status = PromptStatus.OK Then
            ' HorVal changes only on OK, and the form is shown again in every case.
            HorVal.Value = PolRes.Value
        End If
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub MainForm_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Persists every option under ObjKey; TinDec is stored by its text, not by its index.
        RegPutValue("MapWorks", ObjKey, "PerGrd", PerGrd.Value)
        RegPutValue("MapWorks", ObjKey, "HorDis", HorVal.Value)
        RegPutValue("MapWorks", ObjKey, "TolVal", TolVal.Value)
        RegPutValue("MapWorks", ObjKey, "MaxVal", MaxVal.Value)
        RegPutValue("MapWorks", ObjKey, "PanSwp", PanSwp.Checked)
        RegPutValue("MapWorks", ObjKey, "MthPol", MthPol.Checked)
        RegPutValue("MapWorks", ObjKey, "MthTin", MthTin.Checked)
        RegPutValue("MapWorks", ObjKey, "TinDec", TinDec.Text)
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        If Not (Debugger.IsAttached) Then Me.Text = "MapWorks " & Me.Text
        ' The second value is the default used when no setting has been stored yet.
        PerGrd.Value = RegGetValue("MapWorks", ObjKey, "PerGrd", 10.0)
        HorVal.Value = RegGetValue("MapWorks", ObjKey, "HorDis", 5.0)
        TolVal.Value = RegGetValue("MapWorks", ObjKey, "TolVal", 0.99)
        MaxVal.Value = RegGetValue("MapWorks", ObjKey, "MaxVal", 0.0)
        PanSwp.Checked = RegGetValue("MapWorks", ObjKey, "PanSwp", True)
        MthPol.Checked = RegGetValue("MapWorks", ObjKey, "MthPol", True)
        MthTin.Checked = RegGetValue("MapWorks", ObjKey, "MthTin", False)
        TinDec.Text = RegGetValue("MapWorks", ObjKey, "TinDec", "0.00")

        ' GetNameDict runs inside a transaction that is disposed without Commit, so nothing is
        ' written.
        Using TR As Transaction = ActDbs.TransactionManager.StartTransaction

            'Fill SurNam comboBox with names of surfaces.
            SurDic = Surfaces.GetNameDict
            SurNam.Items.AddRange(KeyArray(SurDic))
            ' With no surfaces there is nothing to trace, so Accept is disabled.
            If SurNam.Items.Count > 0 Then
                SurNam.Text = SurNam.Items(0)
            Else
                Accept.Enabled = False
            End If

        End Using
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub SurNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SurNam.SelectedIndexChanged
        ' A TIN surface enables and selects the TIN method; a GRID forces the polar method and
        ' disables TIN. Other types leave both options as they are.
        SurTyp.Text = SurDic.Item(SurNam.Text)

        If SurTyp.Text = "TIN" Then
            MthTin.Enabled = True
            MthTin.Checked = True

        ElseIf SurTyp.Text = "GRID" Then
            MthPol.Checked = True
            MthTin.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Handles both radio buttons and enables only the inputs of the active method: step,
    ''' tolerance, pick and pan for polar, and the precision list for TIN.
    ''' </summary>
    Private Sub MthTin_CheckedChanged(sender As Object, e As EventArgs) Handles MthTin.CheckedChanged, MthPol.CheckedChanged
        HorLbl.Enabled = MthPol.Checked
        HorVal.Enabled = MthPol.Checked
        HorPik.Enabled = MthPol.Checked
        PolLbl.Enabled = MthPol.Checked
        TolVal.Enabled = MthPol.Checked
        TolPer.Enabled = MthPol.Checked
        PanSwp.Enabled = MthPol.Checked
        TinLbl.Enabled = MthTin.Checked
        TinDec.Enabled = MthTin.Checked
    End Sub

End Class
