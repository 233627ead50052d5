' Compares the elevations of a point group with a chosen surface and either tags the original
' points or creates new points from the differences. Calculate reads the group, gets surface
' elevations at each point location, fills the grid and stores each surface elevation in RefDic
' under the point name. Accept then works only from the grid rows, their Tag object ids and
' RefDic, so Calculate has to run before Accept. Options are read from the registry on Load and
' saved on closing. IsInit stops the alignment handler from running until Load has filled the
' lists.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices

Public Class PntAddDiff

    ''Form Specific Declarations
    Private IsInit As Boolean = True
    Private AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' Registry sub-key under "MapWorks" for the saved options, also passed as the help topic.
    ''' </summary>
    Private ObjKey As String = "PntAddDif"
    Private WrkPts As New List(Of SurveyPoint)
    ''' <summary>
    ''' Surface elevation per point name, filled by CalGrd_Click and read by Accept_Click when
    ''' writing the elevation field.
    ''' </summary>
    Private RefDic As New Dictionary(Of String, Double)

#Region "UserInterface"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If WrkGrd.Rows.Count > 0 Then
            ' OutPrp writes extended data onto the existing point entities; OutPts creates new
            ' points instead.
            If OutPrp.Checked Then
                Using localTransaction As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    For rowndx As Integer = 0 To WrkGrd.Rows.Count - 1
                        ' The Tag was set to the point's ObjectId in CalGrd_Click, so each row
                        ' maps back to its source entity.
                        Dim pntoid As ObjectId = CType(WrkGrd.Rows(rowndx).Tag, ObjectId)
                        Dim pntnam As String = CStr(WrkGrd.Item("ColPnt", rowndx).Value)
                        Dim pntdif As Double = CDbl(WrkGrd.Item("ColDif", rowndx).Value)
                        ' Lookup by point name; every grid row got a matching RefDic entry when it
                        ' was added, so the key is present while the grid comes from the latest
                        ' Calculate.
                        Dim pntelv As Double = RefDic(pntnam)
                        Dim datdic As New Dictionary(Of String, String)
                        datdic.Add("Surface", SurNam.Text)
                        ' The field names come from the user-editable DifFld and ElvFld boxes, and
                        ' both values are written with four decimals, e.g. 1.25 becomes "1.2500".
                        datdic.Add(DifFld.Text, pntdif.ToString("F4"))
                        datdic.Add(ElvFld.Text, pntelv.ToString("F4"))
                        Dim enttty As Entity = CType(pntoid.GetObject(OpenMode.ForWrite), Entity)
                        SupExtEntity.SetExtended(enttty, datdic, "DSMW_XDATA")
                    Next
                    localTransaction.Commit()
                End Using
            ElseIf OutPts.Checked Then
                Dim pntlst As New List(Of SurveyPoint)

                For rowndx As Integer = 0 To WrkGrd.Rows.Count - 1
                    Dim pntinf As New SurveyPoint
                    pntinf.Point = "<Auto>"
                    pntinf.Northing = CDbl(WrkGrd.Item("ColNor", rowndx).Value)
                    pntinf.Easting = CDbl(WrkGrd.Item("ColEas", rowndx).Value)
                    ' The new point's elevation is the computed difference, not a real height, so
                    ' the points plot the difference surface.
                    pntinf.Elevation = CDbl(WrkGrd.Item("ColDif", rowndx).Value)
                    ' The "<PntDes>" placeholder means each new point keeps its source row's
                    ' description; any other text is used for all points.
                    If DesFld.Text = "<PntDes>" Then
                        pntinf.RawDescription = CStr(WrkGrd.Item("ColDes", rowndx).Value)
                    Else
                        pntinf.RawDescription = DesFld.Text
                    End If

                    ' All new points go on the layer current at the time of Accept.
                    pntinf.Layer = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("CLAYER"))
                    pntlst.Add(pntinf)
                Next
                Using localTransaction As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim addlst As List(Of ObjectId) = Points.Add(pntlst, True, GrpFld.Text)
                    ' Fewer ids than requested points means some points were not created; the
                    ' transaction is still committed, so the ones that were created are kept.
                    If addlst.Count < pntlst.Count Then
                        MsgBox("Error Creating One or More Points", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
                    End If
                    localTransaction.Commit()
                End Using
            End If

        Else
            MsgBox("Nothing to Process", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        End If
        ' The form closes after processing and also after the empty-grid message.
        Me.Close()

    End Sub

    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        ' The "(none)" entry and invalid names hide the station and offset columns. The stored
        ' AliInf is left as it was.
        If (SupExtStrings.IsValid(Me.AliLst.Text) And Me.AliLst.Text <> "(none)") Then
            Using localTransaction As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction
                AliInf = Alignments.GetInfo(Me.AliLst.Text)
                ' The station column uses the alignment's own station display format.
                Me.WrkGrd.Columns("ColSta").DefaultCellStyle.Format = Alignments.StationFormat(AliInf.HorOid)
            End Using
            ColSta.Visible = True
            ColOfs.Visible = True
        Else
            ColSta.Visible = False
            ColOfs.Visible = False
        End If
    End Sub

    ' PICK ALIGNMENT ENTITY BUTTON
    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        Dim pomOpt As New PromptEntityOptions(ControlChars.Lf & "DS> Select Alignment: ")
        pomOpt.SetRejectMessage(ControlChars.Lf & "DS> Selection Error !")
        'preliminary prompt request...
        Dim pomRes As PromptEntityResult = SupExtEditor.ActEdt().GetEntity(pomOpt)
        If pomRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            'Obtain the selected alignment object ID.
            Dim daloid As ObjectId = pomRes.ObjectId
            Using LocalTransaction As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction
                'Obtain the alignment info.
                Dim PikInf As Alignments.AlignInfo = Alignments.GetInfo(daloid)
                ' A pick that does not resolve to a valid horizontal alignment leaves AliInf and
                ' the list unchanged.
                If PikInf.HorOid.IsValid Then
                    AliInf = PikInf
                    Me.AliLst.Text = AliInf.AliNam
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
                End If

            End Using
        End If
    End Sub

    ''Handles Calculate Button
    Private Sub CalGrd_Click(sender As Object, e As EventArgs) Handles CalGrd.Click
        ' RefDic and the grid are rebuilt together so that they always describe the same set of
        ' points.
        RefDic.Clear()
        Using localTransaction As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction
            WrkGrd.Rows.Clear()
            WrkGrd.SuspendLayout()
            Dim pntflg As Boolean = False
            Dim grplst As List(Of SurveyPoint) = Points.GetGroup(Me.GrpLst.Text)
            Dim grplen As Integer = grplst.Count
            ' Parallel to grplst: index i in grppts is the location of grplst(i), and the loop
            ' below reads the surface Z back by that index.
            Dim grppts As New List(Of Point3d)(grplen)
            For Each singlepoint As SurveyPoint In grplst
                grppts.Add(singlepoint.Location)
            Next
            ' Under a debugger the elevation lookup is timed and echoed to the command line;
            ' otherwise it runs without messages.
            If Debugger.IsAttached Then
                Dim sttdte As DateTime = Now
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Obtaining Elevations ... ", False)
                SupGenSystem.DoEvents()
                Surfaces.ElevatePoints(grppts, SurNam.Text)
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Obtaining Elevations ... " & Now.Subtract(sttdte).TotalSeconds.ToString("0.0000 Seconds"), True)
                SupGenSystem.DoEvents()
            Else
                Surfaces.ElevatePoints(grppts, SurNam.Text)
            End If

            For mloop As Integer = 0 To grplst.Count - 1
                ' Get a single point from the selection
                Dim curjun As Double = 0
                ' After ElevatePoints, Z holds the surface elevation at the point's position, not
                ' the point's own elevation.
                Dim cursel As Double = grppts(mloop).Z
                Dim curpoi As SurveyPoint = grplst(mloop)
                ' Values at or below -32767 are treated as off-surface. Such a point gets no grid
                ' row and no RefDic entry, so Accept never processes it, and one message box
                ' reports all of them after the loop.
                If (cursel <= -32767) Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Error: " & curpoi.Point & " Point Outside Surface !!!", True)
                    pntflg = True
                Else
                    ' OptSmp gives surface minus point, otherwise point minus surface. Example:
                    ' point at 100.00 and surface at 101.25 gives 1.25 with OptSmp and -1.25
                    ' without it.
                    If OptSmp.Checked Then
                        curjun = cursel - curpoi.Elevation
                    Else
                        curjun = curpoi.Elevation - cursel
                    End If
                    Dim rownum As Integer = WrkGrd.Rows.Add
                    WrkGrd.Item("ColPnt", rownum).Value = curpoi.Point
                    WrkGrd.Item("ColNor", rownum).Value = curpoi.Northing
                    WrkGrd.Item("ColEas", rownum).Value = curpoi.Easting
                    WrkGrd.Item("ColDif", rownum).Value = curjun
                    WrkGrd.Item("ColPel", rownum).Value = curpoi.Elevation
                    WrkGrd.Item("ColSel", rownum).Value = cursel
                    WrkGrd.Item("ColDes", rownum).Value = curpoi.RawDescription
                    'compute station offset if alignment has been selected
                    If AliInf.HorOid.IsValid Then
                        ' Assigning Nothing to a Double gives 0, so both values start at zero
                        ' before StationOffset sets them.
                        Dim pomSta As Double = Nothing
                        Dim pomOfs As Double = Nothing
                        If Alignments.StationOffset(AliInf.HorOid, curpoi.Northing, curpoi.Easting, pomSta, pomOfs) Then
                            WrkGrd.Item("ColSta", rownum).Value = pomSta
                            WrkGrd.Item("ColOfs", rownum).Value = pomOfs
                        End If
                    End If
                    WrkGrd.Rows(rownum).Tag = curpoi.ObjectId
                    ' Add throws if the group contains the same point name twice, since the name
                    ' is the dictionary key.
                    RefDic.Add(curpoi.Point, cursel)
                End If
            Next
            If pntflg Then MsgBox("One or more points outside surface.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
            ' Suggests an output group name derived from the source group for the OutPts option.
            GrpFld.Text = Me.GrpLst.Text & " (DIFF)"
            ' Clearing the current cell leaves no row highlighted after the refill.
            WrkGrd.CurrentCell = Nothing
            WrkGrd.AutoResizeColumns()
            WrkGrd.ResumeLayout()
            localTransaction.Commit()
        End Using
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub GrpTmp_Click(sender As Object, e As EventArgs) Handles GrpTmp.Click
        ' The form is hidden so the user can pick points in the drawing while the temporary group
        ' is built.
        SupExtEditor.FormHide(SupExtEditor.ActEdt(), Me, False)
        Using localTransaction As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction
            ' Only a successful GroupMakeTemp adds "TempPointGroup" to the list (once, via
            ' CheckAdd) and selects it as the source group.
            If Points.GroupMakeTemp() Then
                SupGenForms.CheckAdd(GrpLst, "TempPointGroup")
                GrpLst.Text = "TempPointGroup"
            End If
            localTransaction.Commit()
        End Using
        SupExtEditor.FormShow(SupExtEditor.ActEdt(), Me, False)
    End Sub


    ''' <summary>
    ''' Saves the output choice, column toggles and field names under ObjKey so that MainForm_Load
    ''' can restore them next time.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutPrp", Me.OutPrp.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutPts", Me.OutPts.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntTog", Me.PntTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SurTog", Me.SurTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DifFld", Me.DifFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvFld", Me.ElvFld.Text)

    End Sub


    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Dark theme styling is applied before any values are loaded.
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then Call SupExtControls.SetDark(Me)

        ' preset form title according to execution mode (debugging/runtime)
        If Not Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If
        ' Registry defaults used on first run: new-point output, both extra columns hidden, fields
        ' "VertDiff" and "SurfElev".
        OutPrp.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutPrp", False)
        OutPts.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutPts", True)
        PntTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntTog", False)
        SurTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SurTog", False)
        DifFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DifFld", "VertDiff")
        ElvFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvFld", "SurfElev")
        'Setup
        Using localTransaction As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction
            Dim LisCol As List(Of String) = Alignments.GetList()
            LisCol.Add("(none)")
            If LisCol.Count > 0 Then
                Me.AliLst.Items.AddRange(LisCol.ToArray)
                ' Selecting index 0 fires AliLst_SelectedIndexChanged, but IsInit is still True,
                ' so the handler returns at once.
                Me.AliLst.SelectedIndex = 0
            Else
                Me.Accept.Enabled = False
            End If
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            ' The first surface is preselected; with no surfaces the box stays empty and
            ' MainForm_Shown disables Accept.
            If Me.SurNam.Items.Count > 0 Then Me.SurNam.Text = CStr(Me.SurNam.Items.Item(0))
            Dim grplst As List(Of String) = Points.GroupNames()
            If grplst.Count > 0 Then
                Me.GrpLst.Items.AddRange(grplst.ToArray)
                ' The same group names fill both the source list and the output group box.
                Me.GrpFld.Items.AddRange(grplst.ToArray)
                ' The last group name returned is preselected as the source group.
                Me.GrpLst.Text = grplst(grplst.Count - 1)
            End If
            ' Called directly so the enabled state of the output fields matches the restored
            ' option buttons.
            OutOpt_CheckedChanged(Nothing, Nothing)
            DesFld.Text = "<PntDes>"
            localTransaction.Commit()
        End Using
        IsInit = False
        ' With IsInit cleared, this call applies the station/offset column visibility for the
        ' alignment selected above.
        AliLst_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' Checked in Shown rather than Load so the message appears over the visible form.
        If SurNam.Items.Count = 0 Then
            MsgBox("No Surfaces Defined", MsgBoxStyle.Exclamation, Me.Text)
            Accept.Enabled = False
        End If

    End Sub


    Private Sub PntTog_CheckedChanged(sender As Object, e As EventArgs) Handles PntTog.CheckedChanged
        ' ColPel shows the point's own elevation; ColSel, toggled below, shows the surface
        ' elevation.
        Me.WrkGrd.Columns("ColPel").Visible = Me.PntTog.Checked
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, Me.ObjKey)
    End Sub

    Private Sub SurTog_CheckedChanged(sender As Object, e As EventArgs) Handles SurTog.CheckedChanged
        Me.WrkGrd.Columns("ColSel").Visible = Me.SurTog.Checked
    End Sub

#End Region

#Region "Toolbar"

    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click

        SupExtDataGrid.SendToBrowser(Me.WrkGrd)

    End Sub

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click

        SupExtDataGrid.SendToClipboard(Me.WrkGrd)

    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click

        SupExtDataGrid.SendToExcel(Me.WrkGrd, False)

    End Sub

    Private Sub TbrExp_Click(sender As Object, e As EventArgs) Handles TbrExp.Click
        ' Export uses the grid rows, not the drawing, so the points must have been calculated
        ' first.
        If Me.WrkGrd.Rows.Count > 0 Then
            ''Instantiate the dialog box.
            Dim dlgSav As New SaveFileDialog()
            ' The file type list comes from PointSupport's export filters; PntFileWrite chooses
            ' how to write the chosen file name.
            dlgSav.Filter = SupExtStrings.ExtFilters(PointSupport.PntExportFilters)
            dlgSav.Title = "Save Coordinate File"
            ''Open the dialog box, and verify that the user did not click Cancel - if not OK, exit.
            If dlgSav.ShowDialog() = Windows.Forms.DialogResult.OK Then
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", Me.WrkGrd.Rows.Count)
                Dim pntlst As New List(Of SurveyPoint)
                For rowndx As Integer = 0 To WrkGrd.Rows.Count - 1

                    Dim pntinf As New SurveyPoint
                    pntinf.Point = CStr(WrkGrd.Item("ColPnt", rowndx).Value)
                    pntinf.Northing = CDbl(WrkGrd.Item("ColNor", rowndx).Value)
                    pntinf.Easting = CDbl(WrkGrd.Item("ColEas", rowndx).Value)
                    ' As with new points, the exported elevation is the difference value, and
                    ' FullDescription is set to the raw description.
                    pntinf.Elevation = CDbl(WrkGrd.Item("ColDif", rowndx).Value)
                    pntinf.RawDescription = CStr(WrkGrd.Item("ColDes", rowndx).Value)
                    pntinf.FullDescription = pntinf.RawDescription
                    pntlst.Add(pntinf)
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                ' The progress display is stopped before writing, so a failed write only shows the
                ' error message.
                If Not PointSupport.PntFileWrite(dlgSav.FileName, pntlst) Then
                    MsgBox("Error Creating File:" & vbCrLf & dlgSav.FileName, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
            End If
        Else
            MsgBox("Nothing in Grid to Save", MsgBoxStyle.Exclamation, Me.Text)
        End If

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

#End Region

    ''' <summary>
    ''' Labels and fields for the property output follow OutPrp, those for new-point output follow
    ''' OutPts, so only the chosen option's inputs can be edited.
    ''' </summary>
    Private Sub OutOpt_CheckedChanged(sender As Object, e As EventArgs) Handles OutPrp.CheckedChanged, OutPrp.CheckedChanged
        DifLbl.Enabled = OutPrp.Checked
        DifFld.Enabled = OutPrp.Checked
        ElvLbl.Enabled = OutPrp.Checked
        ElvFld.Enabled = OutPrp.Checked

        DesLbl.Enabled = OutPts.Checked
        DesFld.Enabled = OutPts.Checked
        GrpLbl.Enabled = OutPts.Checked
        GrpFld.Enabled = OutPts.Checked
    End Sub
End Class
