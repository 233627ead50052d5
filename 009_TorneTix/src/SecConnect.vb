Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Dialog that builds one 3D polyline per alignment station, joining survey points that lie roughly
''' square to the alignment at that station. Each line is tagged with its alignment and series name.
''' </summary>
Public Class SecConnect

#Region "Declarations"

    ''' <summary>
    ''' Set by AliPik and overwritten in Accept_Click from the alignment list's text, so the list is
    ''' what counts at build time.
    ''' </summary>
    Private AliInf As Alignments.AlignInfo
    Private SvyPts As New List(Of SurveyPoint)
    Private StaFmt As String = MapDefault.AliStaFmt

#End Region

#Region "Form Controls"

    Private ObjKey As String = "SecConPts"

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Set theme
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        'Prepare form
        If Not Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If

        'Load previous values
        DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "Sections")
        CenTol.Text = RegGetValue("MapWorks", ObjKey, "CenTol", "0.5")
        DefTol.Text = RegGetValue("MapWorks", ObjKey, "DefTol", "1.0")
        MaxLft.Text = RegGetValue("MapWorks", ObjKey, "MaxLft", "50.0")
        MaxRgt.Text = RegGetValue("MapWorks", ObjKey, "MaxRgt", "50.0")
        DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)

        'Initialize parameters
        Using _Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'Get drawing layers
            DrwLay.Items.AddRange(LayerList(ActDbs, False).ToArray)

            'Fill menu of available Point Collections
            Dim GrpNam As List(Of String) = Points.GroupNames
            GrpLst.Items.AddRange(GrpNam.ToArray)
            ' Selecting the first group fires GrpLst_SelectedIndexChanged, which loads SvyPts.
            GrpLst.SelectedIndex = 0

            'Get list of alignments
            Dim LstAli As List(Of String) = Alignments.GetList()

            'Disable accept if no alignment exists
            If LstAli.Count > 0 Then
                AliLst.Items.AddRange(LstAli.ToArray)
                ' Selecting an alignment fires AliLst_SelectedIndexChanged, which replaces the
                ' series name with "<alignment>-Sections".
                AliLst.SelectedIndex = 0
            Else
                Accept.Enabled = False
            End If

        End Using

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        'Save settings in Registry
        RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        RegPutValue("MapWorks", ObjKey, "CenTol", CenTol.Text)
        RegPutValue("MapWorks", ObjKey, "DefTol", DefTol.Text)
        RegPutValue("MapWorks", ObjKey, "MaxLft", MaxLft.Text)
        RegPutValue("MapWorks", ObjKey, "MaxRgt", MaxRgt.Text)
        RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)

    End Sub

    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged

        'Reset section series name
        SerNam.Text = AliLst.Text & "-Sections"

    End Sub

    Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged

        'Load selected point group
        Using _Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Replaces the whole list. Accept_Click removes points from this list as it uses them.
            SvyPts = Points.GetGroup(GrpLst.Text)

            'Wrap it up
            _Trans.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' The form is hidden so the user can work in the drawing while the temporary group is made.
    ''' </summary>
    Private Sub GrpTmp_Click(sender As Object, e As EventArgs) Handles GrpTmp.Click

        'Hide form
        FormHide(ActEdt, Me, False)

        'Create temporary group
        Using _Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'Generate temporary group
            If Points.GroupMakeTemp Then CheckAdd(GrpLst, "TempPointGroup") : GrpLst.Text = "TempPointGroup"

            'Wrap it up
            _Trans.Commit()

        End Using

        'Show Form
        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click

        'Select An Alignment
        Dim OptAli As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        OptAli.SetRejectMessage(vbLf & "DS> Selection Error !")

        'Let user enter the centerline
        Dim ResAli As PromptEntityResult = ActEdt.GetEntity(OptAli)
        If Not ResAli.Status = PromptStatus.OK Then Exit Sub
        Dim PlyOid As ObjectId = ResAli.ObjectId

        'Start transaction
        Using _Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'Get alignment info
            AliInf = Alignments.GetInfo(PlyOid)

            'Done if alignment is invalid
            If Not AliInf.HorOid.IsValid Then

                Exit Sub

            Else
                'Put alignment name on form
                AliLst.Text = AliInf.AliNam

            End If

            'Show selected alignment
            EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)

        End Using

    End Sub

    Private Sub SerPik_Click(sender As Object, e As EventArgs) Handles SerPik.Click

        'Select An Alignment
        Dim OptAli As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        OptAli.SetRejectMessage(vbLf & "DS> Selection Error !")

        'Let user enter the centerline
        Dim ResAli As PromptEntityResult = ActEdt.GetEntity(OptAli)
        If Not ResAli.Status = PromptStatus.OK Then Exit Sub
        Dim PlyOid As ObjectId = ResAli.ObjectId

        'Start transaction
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'Get alignment info
            Dim TmpEnt As Entity = PlyOid.GetObject(OpenMode.ForRead)
            Dim TmpNam As List(Of String) = XdataNames(TmpEnt)

            'Check if entity has section connect extended data
            If TmpNam.Contains("DSMW_SECSRC") Then

                'Get the series name from the xdata
                Dim TmpDat As Array = TmpEnt.GetXDataForApplication("DSMW_SECSRC").AsArray()
                ' Element 3 of the DSMW_SECSRC xdata holds the series name.
                SerNam.Text = CType(TmpDat(3), TypedValue).Value.ToString

            End If

        End Using

    End Sub

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        'Validate parameters
        If SerNam.Text.Length <= 0 Then MsgBox("Series Name is Blank", vbOKOnly + vbExclamation, Me.Text) : Exit Sub
        If SvyPts.Count <= 0 Then MsgBox("No Survey Points Found", vbOKOnly + vbExclamation, Me.Text) : Exit Sub

        'Start transaction
        Using _Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' open the model space
            Dim AcadBlk As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            'Get and check Alignment
            AliInf = Alignments.GetInfo(AliLst.Text)
            ' Leaving the Using block without Commit discards the transaction, so nothing is
            ' written and the form just closes.
            If Not AliInf.HorOid.IsValid Then GoTo CloFrm

            'Delete old sections
            If DelOld.Checked Then
                If HasAppId(ActDbs, "DSMW_SECSRC") Then

                    'Create a filtered list of sections
                    Dim SecFlt As New List(Of TypedValue)
                    SecFlt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_SECSRC"))
                    Dim SecFil As New Bricscad.EditorInput.SelectionFilter(SecFlt.ToArray)

                    'Cycle through every extended line that contains application
                    Dim SecSet As PromptSelectionResult = ActEdt.SelectAll(SecFil)

                    'Check if temp lines were selected
                    If SecSet.Value IsNot Nothing Then

                        ' Every entity carrying DSMW_SECSRC is found, but only those whose series
                        ' name matches are erased. The match ignores case, so "Road-A" and
                        ' "ROAD-A" are the same series.
                        Dim SecOids As ObjectId() = SecSet.Value.GetObjectIds
                        For Each SecOid As ObjectId In SecOids

                            'Verify the section name before deleting
                            If ComSections.GetSectionInfo(SecOid.GetObject(OpenMode.ForRead), False).SerNam.ToUpper = SerNam.Text.ToUpper Then

                                'Delete the section entity
                                ObjectErase(ActDbs, SecOid)

                            End If

                        Next

                    End If

                End If

            End If

            'Variables
            Dim StaLst As New List(Of Double)
            Dim CenTolVal As Double = ToDouble(CenTol.Text)
            Dim TmpSta As Double
            Dim TmpOff As Double

            'Find all Survey Points Within the centerline tolerance
            For Each SurPnt In SvyPts

                'Get point information
                If Alignments.StationOffset(AliInf.HorOid, SurPnt.Northing, SurPnt.Easting, TmpSta, TmpOff) Then

                    ' Only points within the centre tolerance define a station. With CenTol 0.5, a
                    ' point at offset -0.4 counts and one at 0.6 does not. The station is rounded
                    ' to hundredths, so 123.456 becomes 123.46.
                    If Math.Abs(TmpOff) <= CenTolVal Then

                        'Round and save this staion
                        StaLst.Add(RoundTo(TmpSta, 2))

                    End If

                End If

            Next

            'Skip building sections if no points where found
            If StaLst.Count <= 0 Then GoTo DelTmp

            'Sort all saves stations
            StaLst.Sort()

            'Register the section application
            RegAppAdd(ActDbs, "DSMW_SECSRC")

            '=================================================
            'Create Sections Lines
            '-------------------------------------------------

            Dim SurLne As New List(Of ObjectId)

            'Start progress bar
            ProgressInit(ActEdt, "Building: ", StaLst.Count)

            'Pull a copy of the polyline
            Dim AliGeo As Curve = Alignments.GetPolyLine(AliInf.HorOid)

            'Create a section for each alignment station
            For Each StaVal As Double In StaLst

                'Convert to alignment stations
                Dim MapSta As Double = StaVal - AliInf.BegSta

                'Get the start and end point
                Dim AliPnt As Point3d = PointAtDist(AliGeo, MapSta, True)
                ' The reference point always lies behind the station, at 0.1 down-station. At
                ' station zero there is nothing behind, so a point 0.1 ahead is taken and mirrored
                ' 0.2 through the station point. This keeps the 90/270 side test below consistent
                ' at the start of the alignment.
                Dim OthPnt As Point3d

                'Grab a point before or after
                If MapSta = 0 Then

                    'Pick a point 0.1 up stream of current station
                    Dim TmpPnt As Point3d = PointAtDist(AliGeo, MapSta + 0.1, True)

                    'Use coords of opposite
                    OthPnt = PntPolar(AliPnt, Azimuth(TmpPnt, AliPnt), 0.2, Double.MinValue)

                Else

                    'Get the point 0.1 down stream of the current station
                    OthPnt = PointAtDist(AliGeo, MapSta - 0.1, True)

                End If

                'Get azmuth between two points
                Dim CurAng As Double = Azimuth(AliPnt, OthPnt)

                'Find all survey points +/- tolerance from the azimuth
                Dim CurSrt As New SortedDictionary(Of Double, Point3d)
                ' Points placed on this station's line. They are removed from SvyPts afterwards,
                ' so a point joins at most one section.
                Dim CurPnt As New List(Of SurveyPoint)

                'Loop through every point and match to a section
                For Each SurPnt As SurveyPoint In SvyPts

                    'Cache point values
                    Dim TmpLoc As Point3d = SurPnt.Location
                    ' This is the angle at the station point between the back direction and the
                    ' survey point. A value near 90 or 270 means the point is square to the
                    ' alignment on one side or the other.
                    Dim DefAng As Double = Angle3P(AliPnt, OthPnt, TmpLoc, True)
                    ' This is the straight distance from the station point, not the alignment
                    ' offset, and it also serves as the point's offset along the section.
                    Dim PntOff As Double = Distance(AliPnt, TmpLoc, False)

                    'Snap to the center if within the center tolerance
                    If PntOff < ToDouble(CenTol.Text) Then

                        'Weed out duplicates
                        If Not CurSrt.ContainsKey(0) Then

                            'Add both the inital and snap point to the list
                            CurSrt.Add(0, TmpLoc)
                            ' Only the first point inside the centre tolerance becomes the centre
                            ' vertex. Later centre points are not added to CurPnt, so they stay
                            ' available for other stations.
                            CurPnt.Add(SurPnt)

                        End If

                    ElseIf FuzzEqual(DefAng, 90, ToDouble(DefTol.Text)) Then

                        'Look to the left of the centerline
                        If PntOff <= ToDouble(MaxLft.Text) AndAlso Not CurSrt.ContainsKey(-PntOff) Then

                            'Add both the inital and snap point to the list
                            CurSrt.Add(-PntOff, TmpLoc)
                            ' Left points are keyed by negative distance and right points by
                            ' positive distance, so the sorted dictionary orders vertices left to
                            ' right. For example, left 12.3, centre and right 8.0 give the keys
                            ' -12.3, 0 and 8.0.
                            CurPnt.Add(SurPnt)

                        End If

                    ElseIf FuzzEqual(DefAng, 270, ToDouble(DefTol.Text)) Then

                        'Look to the right of the centerline
                        If PntOff <= ToDouble(MaxRgt.Text) AndAlso Not CurSrt.ContainsKey(+PntOff) Then

                            'Add both the inital and snap point to the list
                            CurSrt.Add(+PntOff, TmpLoc)
                            CurPnt.Add(SurPnt)

                        End If

                    End If

                Next

                'Remove found points from list
                For Each SurPnt In CurPnt
                    ' Removing the points here, after the loop, avoids changing SvyPts while it is
                    ' being enumerated.
                    SvyPts.Remove(SurPnt)
                Next

                'Skip if only the center of that line
                If CurSrt.Count <= 1 Then GoTo NexSta

                'Create line of survey points
                Dim CurVrt As New List(Of Point3d)
                Dim CurMin As Double = Double.MaxValue
                Dim CurMax As Double = Double.MinValue

                'Get the min and max offset
                For Each KeyVal As KeyValuePair(Of Double, Point3d) In CurSrt

                    'Keep track of min and max stations
                    CurMin = Math.Min(CurMin, KeyVal.Key)
                    CurMax = Math.Max(CurMax, KeyVal.Key)

                    'Save Survey Point Coordinates
                    CurVrt.Add(KeyVal.Value)

                Next

                'Skip if only one vertex
                If CurVrt.Count <= 1 Then GoTo NexSta

                'Create new polyline
                Dim NewPly As New Polyline3d(Poly3dType.SimplePoly, CurVrt.ToCollection, False)
                ' Defaults are applied first so the layer and colour set next are not overwritten.
                NewPly.SetDatabaseDefaults()

                'Modify polyline
                NewPly.LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)
                ' Colour 256 is ByLayer, so the line takes the colour of the draw layer.
                NewPly.ColorIndex = 256

                'Store section details
                Dim SecInf As New ComSections.SectionInfo
                SecInf.AliOid = AliInf.HorOid
                SecInf.SerNam = SerNam.Text

                'Set polyline data
                ComSections.SetSectionInfo(NewPly, SecInf)

                'Add polyline to database
                AcadBlk.AppendEntity(NewPly)
                ' The entity must be appended to model space before the transaction is told about
                ' it.
                _Trans.AddNewlyCreatedDBObject(NewPly, True)

                'Increment progress bar
NexSta:                ProgressBump(ActEdt)

            Next

            'End progress bar
            ProgressStop(ActEdt)

            'Remove Temporary Point Group
DelTmp:            If GrpLst.Items.Contains("TempPointGroup") Then Points.GroupDelete("TempPointGroup")

            'Commit transaction
            _Trans.Commit()

        End Using

        'Close form
CloFrm:        Me.Close()

    End Sub

    Private Sub MaxLfp_Click(sender As Object, e As EventArgs) Handles MaxLfp.Click

        'Ask for the maximum left distance
        Dim MaxLftOpt As New PromptDistanceOptions(vbCrLf & "Maximum Left:")
        ' A zero or negative side distance is rejected at the prompt.
        MaxLftOpt.AllowZero = False
        MaxLftOpt.AllowNegative = False

        'Let user enter the distance
        Dim MaxLftRes As PromptDoubleResult = ActEdt.GetDistance(MaxLftOpt)
        If Not MaxLftRes.Status = PromptStatus.OK Then Exit Sub
        ' Stored with two decimals, the same as the text the user would type.
        MaxLft.Text = MaxLftRes.Value.ToString("0.00")

    End Sub

    Private Sub MaxRgp_Click(sender As Object, e As EventArgs) Handles MaxRgp.Click

        'Ask for the maximum right distance
        Dim MaxRgtOpt As New PromptDistanceOptions(vbCrLf & "Maximum Right:")
        MaxRgtOpt.AllowZero = False
        MaxRgtOpt.AllowNegative = False

        'Let user enter the distance
        Dim MaxRgtRes As PromptDoubleResult = ActEdt.GetDistance(MaxRgtOpt)
        If Not MaxRgtRes.Status = PromptStatus.OK Then Exit Sub
        MaxRgt.Text = MaxRgtRes.Value.ToString("0.00")

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        'Display help file
        ShowHelp(ActEdt, ObjKey)

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        'Close form
        Me.Close()

    End Sub

#End Region

End Class
