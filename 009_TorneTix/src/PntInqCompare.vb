''' <summary>
''' Finds pairs of survey points in the chosen point group that lie within the search radius of each
''' other, and lists them in a grid grouped under a base point. The description pattern is tested
''' against the target point's raw description. Changing the group or the alignment reruns the
''' report through GenRep.PerformClick. The alignment held in AliInf is read by GenRep_Click and
''' AddRow, and a selected alignment switches the coordinate and delta columns to station and
''' offset. The radius and ShoNom settings are saved to the registry on close and read back on load,
''' and the toolbar sends the grid to the clipboard, other applications, a file or a table.
''' </summary>
Public Class PntInqCompare
    Dim ObjKey As String = "PntInqCmp" 'Command String for Help and Registry

    ''' <summary>
    ''' Alignment used for station/offset values, read only while AliLst has a selection; it keeps
    ''' the last chosen or picked alignment.
    ''' </summary>
    Private AliInf As New Alignments.AlignInfo
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        ' The lookup only reads, so the transaction is disposed without Commit.
        Using ActDbs.TransactionManager.StartTransaction()
            AliInf = Alignments.GetInfo(AliLst.Text)
        End Using
        ' Reruns the report so the station/offset columns reflect the new alignment.
        GenRep.PerformClick()
    End Sub

    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        Dim PntOpt As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        PntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim PntRes As Bricscad.EditorInput.PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PntOpt)
        ' Any status other than OK, such as a cancelled pick, leaves AliInf and the list
        ' unchanged.
        Select Case PntRes.Status
            Case Bricscad.EditorInput.PromptStatus.OK
                Dim AliOid As Teigha.DatabaseServices.ObjectId = PntRes.ObjectId
                Using ActDbs.TransactionManager.StartTransaction()
                    Dim PikInf As Alignments.AlignInfo = Alignments.GetInfo(AliOid)
                    ' A pick is accepted only when it yields a valid horizontal alignment id;
                    ' otherwise the previous alignment stays in effect.
                    If PikInf.HorOid.IsValid Then
                        AliInf = PikInf
                        AliLst.Text = AliInf.AliNam
                        EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
                    End If
                End Using
        End Select
    End Sub

    Private Sub GenRep_Click(sender As Object, e As EventArgs) Handles GenRep.Click
        Dim StrLst As New List(Of SupExtStrings.StringPair) 'List of Point Pairs
        Dim PntLst As New List(Of SurveyPoint)

        ' Search radius; a pair is kept when its distance is less than or equal to this value.
        Dim FndRadd As Double = ToDouble(Me.FndRad.Text)

        Using PntTrn As Teigha.DatabaseServices.Transaction = ActDbs().TransactionManager.StartTransaction
            PntLst = Points.GetGroup(Me.GrpLst.Text)
            PntTrn.Commit()
        End Using

        If PntLst.Count > 0 Then
            Dim QryTim As DateTime = Now
            EchoString(ActEdt, "DS> Comparing (" & PntLst.Count & ") Total Points ... ", False)
            SupGenSystem.DoEvents()
            ' Every ordered pair is visited, so each unordered pair is seen twice, once from each
            ' side, and the cost grows with the square of the group size.
            For Each BasPnt As SurveyPoint In PntLst
                For Each TarPnt As SurveyPoint In PntLst
                    If Not BasPnt.ObjectId.Equals(TarPnt.ObjectId) Then
                        Dim DscMtc As Boolean = True
                        ' The match defaults to True when either the pattern or the target
                        ' description is invalid. The pattern is tested against the target only,
                        ' but because both directions are visited, a pair survives if either point
                        ' passes.
                        If IsValid(FndLik.Text) AndAlso IsValid(TarPnt.RawDescription) Then
                            DscMtc = TarPnt.RawDescription Like FndLik.Text
                        End If
                        If DscMtc Then
                            Dim StrPrl As New SupExtStrings.StringPair
                            ' Orders the pair by point name so both visits build the same pair.
                            ' The comparison is on strings, so "10" sorts before "2" and becomes
                            ' Item1.
                            If BasPnt.Point < TarPnt.Point Then
                                StrPrl.Item1 = BasPnt.Point
                                StrPrl.Item2 = TarPnt.Point
                            Else
                                StrPrl.Item1 = TarPnt.Point
                                StrPrl.Item2 = BasPnt.Point
                            End If
                            ' Contains is tested first, so a pair already kept short-circuits the
                            ' distance computation.
                            If Not StrLst.Contains(StrPrl) AndAlso Distance(BasPnt.Location, TarPnt.Location, False) <= FndRadd Then
                                StrLst.Add(StrPrl)
                            End If
                        End If
                    End If
                Next
            Next
            EchoString(ActEdt, "DS> Comparing (" & PntLst.Count & ") Total Points ... " & Now.Subtract(QryTim).TotalSeconds.ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents()
        End If

        ' Groups the kept pairs under their lower-named point. For example, pairs (1,2), (1,3) and
        ' (2,3) give 1:[2,3] and 2:[3], so a point can show up both as a base and as a target.
        Dim PntDic As New Dictionary(Of String, List(Of String))
        For Each StrPrl As SupExtStrings.StringPair In StrLst
            If Not PntDic.ContainsKey(StrPrl.Item1) Then
                PntDic.Add(StrPrl.Item1, New List(Of String) From {StrPrl.Item2})
            Else
                PntDic.Item(StrPrl.Item1).Add(StrPrl.Item2)
            End If
        Next
        StrLst.Clear()

        ' With no pairs, the grid is left empty and its headers keep whatever the last run showed.
        WrkGrd.Rows.Clear()
        If PntDic.Count > 0 Then
            Dim TupTme As DateTime = Now
            EchoString(ActEdt, "DS> Generating Report, Please Wait ... ", False)
            SupGenSystem.DoEvents()
            ' Headers follow the same test AddRow uses: no alignment selected means grid
            ' coordinates; otherwise station and offset.
            If Me.AliLst.SelectedIndex = -1 Then
                Me.WrkGrd.Columns(1).HeaderText = "Northing"
                Me.WrkGrd.Columns(2).HeaderText = "Easting"
                Me.WrkGrd.Columns(5).HeaderText = "DeltaX"
                Me.WrkGrd.Columns(6).HeaderText = "DeltaY"
            Else
                Me.WrkGrd.Columns(1).HeaderText = "Station"
                Me.WrkGrd.Columns(2).HeaderText = "Offset"
                Me.WrkGrd.Columns(5).HeaderText = "StaDiff"
                Me.WrkGrd.Columns(6).HeaderText = "OfsDiff"
            End If
            WrkGrd.SuspendLayout()
            WrkGrd.Rows.Clear()
            ' Toggled once per base point, so a base row and all of its targets share one shading.
            Dim AltRow As Boolean = False
            Using RepTrn As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction
                For Each Kvp As KeyValuePair(Of String, List(Of String)) In PntDic
                    ' Keys and values were taken from PntLst point names, so they are looked up
                    ' again in that same list.
                    Dim BasPnt As SurveyPoint = PntLst(PointList.IndexOf(PntLst, Kvp.Key))
                    ' The base point's own row comes first; column 0's Tag carries the base name
                    ' on every row of its group.
                    AddRow(Me.WrkGrd.Rows.Add, BasPnt.Point, BasPnt, AltRow)
                    For Each StrPnt As String In Kvp.Value
                        Dim TarPnt As SurveyPoint = PntLst(PointList.IndexOf(PntLst, StrPnt))
                        AddRow(Me.WrkGrd.Rows.Add, BasPnt.Point, TarPnt, AltRow)
                        If Me.AliLst.SelectedIndex = -1 Then
                            ' Target minus base. For example, a base easting of 100.000 and a
                            ' target easting of 103.500 give DeltaX 3.500.
                            Me.WrkGrd.Item(5, Me.WrkGrd.RowCount - 1).Value = SupGenDouble.Subtract(TarPnt.Easting, BasPnt.Easting).ToString("0.000")
                            Me.WrkGrd.Item(6, Me.WrkGrd.RowCount - 1).Value = SupGenDouble.Subtract(TarPnt.Northing, BasPnt.Northing).ToString("0.000")
                        Else
                            Dim BasSta As Double = 0 : Dim BasOff As Double = 0
                            Dim TarSta As Double = 0 : Dim TarOff As Double = 0
                            ' Both points must project onto the alignment; if either fails,
                            ' StaDiff and OfsDiff stay blank for that row.
                            If Alignments.StationOffset(AliInf.HorOid, BasPnt.Northing, BasPnt.Easting, BasSta, BasOff) Then
                                If Alignments.StationOffset(AliInf.HorOid, TarPnt.Northing, TarPnt.Easting, TarSta, TarOff) Then
                                    Me.WrkGrd.Item(5, Me.WrkGrd.RowCount - 1).Value = SupGenDouble.Subtract(TarSta, BasSta).ToString("0.000")
                                    Me.WrkGrd.Item(6, Me.WrkGrd.RowCount - 1).Value = SupGenDouble.Subtract(TarOff, BasOff).ToString("0.000")
                                End If
                            End If
                        End If
                        Me.WrkGrd.Item(7, Me.WrkGrd.RowCount - 1).Value = SupGenDouble.Subtract(TarPnt.Elevation, BasPnt.Elevation).ToString("0.000")

                        ' Bearing and distance run from the base to the target and fill columns 8
                        ' and 9.
                        Dim Bng As Double = Azimuth(BasPnt.Location, TarPnt.Location)
                        Dim Dst As Double = Distance(BasPnt.Location, TarPnt.Location, False)

                        Me.WrkGrd.Item(8, Me.WrkGrd.RowCount - 1).Value = FmtDmsAng(Bng, 0)
                        Me.WrkGrd.Item(9, Me.WrkGrd.RowCount - 1).Value = Format(Dst, "0.000")
                    Next
                    ' Flips once the group is finished, so the next base point's group gets the
                    ' other background.
                    AltRow = Not AltRow
                Next
                RepTrn.Commit()
            End Using
            WrkGrd.AutoResizeColumns()
            ' Clearing the current cell leaves no cell highlighted after the refill.
            WrkGrd.CurrentCell = Nothing
            WrkGrd.ResumeLayout()
            EchoString(ActEdt, "DS> Generating Report, Please Wait ... " & Now.Subtract(TupTme).TotalSeconds.ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents()
        End If

    End Sub

    Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged
        GenRep.PerformClick()
    End Sub

    Private Sub GrpTmp_Click(sender As Object, e As EventArgs) Handles GrpTmp.Click

        ' The form is hidden so the drawing can be used while the temporary group is made, and it
        ' is shown again whether or not that succeeds.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        Using TmpTrn As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction()
            If Points.GroupMakeTemp Then
                ' Adds the name only when it is missing, then selects it so the new group is used.
                SupGenForms.CheckAdd(GrpLst, "TempPointGroup")
                GrpLst.Text = "TempPointGroup"
            End If
            TmpTrn.Commit()
        End Using
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stored under ObjKey and read back in MainForm_Load.
        RegPutValue("MapWorks", ObjKey, "FndRad", Me.FndRad.Text)
        RegPutValue("MapWorks", ObjKey, "ShoNom", Me.ShoNom.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape reaches the form because KeyPreview is turned on at the end of MainForm_Load.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private NorBak As Color
    Private GraBak As Color
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Light colours by default; GraBak is the alternate row shade used in AddRow.
        NorBak = Color.White
        GraBak = Color.Gainsboro
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            NorBak = Color.FromArgb(50, 50, 50)
            GraBak = Color.Black
            SetDark(Me)
        End If

        If Not Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If

        Me.ShoNom.Checked = RegGetValue("MapWorks", ObjKey, "ShoNom", True)
        ' Defaults of True and "1.0" apply when the registry holds no saved value.
        Me.FndRad.Text = RegGetValue("MapWorks", ObjKey, "FndRad", "1.0")

        Using LodTrn As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AliNamLst As List(Of String) = Alignments.GetList()
            ' With no alignments in the drawing, the alignment controls are disabled, so the
            ' report stays in grid coordinates.
            If AliNamLst.Count > 0 Then
                AliLst.Items.AddRange(AliNamLst.ToArray)
            Else
                AliLbl.Enabled = False
                AliLst.Enabled = False
                AliPik.Enabled = False
            End If
            Dim GrpNamLst As List(Of String) = Points.GroupNames
            If GrpNamLst.Count > 0 Then
                Me.GrpLst.Items.AddRange(GrpNamLst.ToArray)
            End If
            LodTrn.Commit()
        End Using

        Me.KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        SupExtDataGrid.SendToClipboard(Me.WrkGrd)
    End Sub
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SupExtDataGrid.SendToExcel(Me.WrkGrd, False)
    End Sub
    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        SupExtDataGrid.SendToBrowser(Me.WrkGrd)
    End Sub
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        SupExtDataGrid.SendToFile(Me.WrkGrd)
    End Sub
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        SupExtDataGrid.SendToTable(Me.WrkGrd)
    End Sub
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SupExtDataGrid.SendToWord(Me.WrkGrd, False)
    End Sub

    ''' <summary>
    ''' Fills one grid row for SvyPnt; RowInd is the index returned by Rows.Add, and BasPnt is
    ''' stored in the Tag of column 0.
    ''' </summary>
    Sub AddRow(RowInd As Integer, BasPnt As String, SvyPnt As SurveyPoint, UseGra As Boolean)
        WrkGrd.Item(0, RowInd).Tag = BasPnt
        WrkGrd.Item(0, RowInd).Value = SvyPnt.Point
        If Me.AliLst.SelectedIndex = -1 Then
            WrkGrd.Item(1, RowInd).Value = SvyPnt.Northing.ToString("0.000")
            WrkGrd.Item(2, RowInd).Value = SvyPnt.Easting.ToString("0.000")
        Else
            Dim Sta As Double = 0
            Dim Off As Double = 0
            ' If the point does not project onto the alignment, the station and offset cells stay
            ' blank.
            If Alignments.StationOffset(AliInf.HorOid, SvyPnt.Northing, SvyPnt.Easting, Sta, Off) Then
                WrkGrd.Item(1, Me.WrkGrd.RowCount - 1).Value = Sta.ToString("0.000")
                WrkGrd.Item(2, Me.WrkGrd.RowCount - 1).Value = Off.ToString("0.000")
            End If
        End If
        WrkGrd.Item(3, RowInd).Value = SvyPnt.Elevation.ToString("0.000")
        WrkGrd.Item(4, RowInd).Value = SvyPnt.RawDescription
        ' Shading is applied to every column so the whole row shows the group's background.
        If UseGra Then
            For J As Integer = 0 To WrkGrd.Columns.Count - 1
                WrkGrd.Item(J, RowInd).Style.BackColor = GraBak
            Next
        End If
    End Sub

End Class
