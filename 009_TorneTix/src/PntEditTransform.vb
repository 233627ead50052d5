Imports Teigha.DatabaseServices
Imports Teigha.Geometry


''' <summary>
''' Dialog that moves a point group. Each mode sets OldBas, NewBas, UseAng and UseScl, CalcGrid
''' previews the result, and Accept writes the grid values back to the points.
''' </summary>
Public Class PntEditTransform

#Region "Declaractions"
    '
    Private OldBas, NewBas As Point3d           'Base points
    ''' <summary>
    ''' Nothing assigned to a Double is 0.0, so Nothing here and in the process subs means no
    ''' rotation rather than an unset value.
    ''' </summary>
    Private UseAng As Double = Nothing     'Used Angle
    ''' <summary>
    ''' A scale of 1.0 leaves distances from the base point unchanged.
    ''' </summary>
    Private UseScl As Double = 1.0         'Used Scale
    '
    Private AllPts As List(Of SurveyPoint)   'Full list of drawing points
    ''' <summary>
    ''' Filled when a group is chosen, and walked by CalcGrid to build the result rows.
    ''' </summary>
    Private GrpPts As List(Of SurveyPoint)   'Selected group point list
    ''' <summary>
    ''' Used as the registry subkey for saved options and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PntTrnFrm"   'Object registry key
#End Region

#Region "User Selections"
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        '
        'Check for rows in the results table
        '
        If ResGrd.RowCount > 0 Then
            ' All changed points are updated inside one transaction, which is committed at the
            ' end.
            Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
                '
                'Create an update list to use when updating a point
                '
                Dim oPtsLst As New List(Of SurveyPoint)
                '
                'Create a loop to put our new coordinates into the points data list
                '
                For rCnt As Integer = 0 To ResGrd.RowCount - 1
                    '
                    'Get the points object id then find and update the point data
                    '
                    Dim nPntIdn As ObjectId = ResGrd.Rows.Item(rCnt).Tag
                    ' The row Tag is the ObjectId that CalcGrid stored, so this lookup assumes
                    ' GrpPts is still the list the grid was built from.
                    Dim nPtsInd As Integer = IndexOf(GrpPts, nPntIdn)
                    Dim nPntDat As SurveyPoint = GrpPts.Item(nPtsInd)
                    ' The cell Value holds the full Double, and the N2 format only affects
                    ' display, so the unrounded coordinate is written back.
                    nPntDat.Northing = CDbl(ResGrd.Item("NewNor", rCnt).Value)
                    nPntDat.Easting = CDbl(ResGrd.Item("NewEas", rCnt).Value)
                    nPntDat.Elevation = CDbl(ResGrd.Item("NewElv", rCnt).Value)
                    oPtsLst.Add(nPntDat)
                Next
                '
                'Update the one or more points
                '
                If Not Points.Update(oPtsLst) Then EchoString(ActEdt, "DS> Error updating one or more points !!!", True)
                '
                'We are done here
                '
                Me.Close()
                ' Close does not end this handler, so the commit still runs after it.
                nTrans.Commit()
            End Using
        Else
            MsgBox("Nothing to Process", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    '
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    '
    Private Sub GrpLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrpLst.SelectedIndexChanged
        '
        'User has selected a point group
        '
        Using nTans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display waiting to user
            '
            Me.Cursor = Cursors.WaitCursor
            ' Lets the wait cursor appear before the group is read.
            DoEvents()
            '
            'Get the a list of points using our group name 
            '
            GrpPts = Points.GetGroup(GrpLst.Text)
            ResGrd.Rows.Clear()
            '
            'Restore cursor back to default
            '
            Me.Cursor = Cursors.Default
            DoEvents()
        End Using
    End Sub
    '
    Private Sub GrpTmp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrpTmp.Click
        '
        'Hide this form
        '
        FormHide(ActEdt, Me, False)
        '
        'Select all for a grouping
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Create the group
            '
            If Points.GroupMakeTemp() Then
                '
                'Add the new group to the list
                '
                CheckAdd(GrpLst, "TempPointGroup")
                '
                'Sort of pain in the arrse here.  Since the default text in
                'the combobox is the group name and we are only adding one
                'group to the list.   Drop down appears empty.  Don't like it
                '
                GrpLst.Text = "TempPointGroup"
            End If
            '
            'Finish transaction
            '
            nTrans.Commit()
        End Using
        '
        'Restore this application
        '
        FormShow(ActEdt, Me, False)
    End Sub
    '
    Private Sub MainForm_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        '
        'Activate cancel button
        '
        Cancel.Focus()
    End Sub
    '
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '
        'Save settings
        '
        RegPutValue("MapWorks", ObjKey, "MatOpt", MatOpt.Checked)
        ' These keys are read back in MainForm_Load with matching names and defaults.
        RegPutValue("MapWorks", ObjKey, "RotOpt", RotOpt.Checked)
        RegPutValue("MapWorks", ObjKey, "SclOpt", SclOpt.Checked)
        RegPutValue("MapWorks", ObjKey, "TrnOpt", TrnOpt.Checked)
        RegPutValue("MapWorks", ObjKey, "AdjElv", AdjElv.Checked)
    End Sub
    '
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
        'Check theme
        '
        If DarkTheme(ActEdt) Then SetDark(Me)
        '
        'Add MapWorks to caption
        '
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        '
        'Get registry settings
        '
        MatOpt.Checked = RegGetValue("MapWorks", ObjKey, "MatOpt", True)
        ' All four options sit in PrmLyo, so they are mutually exclusive. Each assignment fires
        ' GrayUnused, and the last true value saved wins.
        RotOpt.Checked = RegGetValue("MapWorks", ObjKey, "RotOpt", False)
        SclOpt.Checked = RegGetValue("MapWorks", ObjKey, "SclOpt", False)
        TrnOpt.Checked = RegGetValue("MapWorks", ObjKey, "TrnOpt", False)
        AdjElv.Checked = RegGetValue("MapWorks", ObjKey, "AdjElv", True)
        '
        'Start transaction
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Get any point groups and add them to our selection list
            '
            Dim oGrpNam As List(Of String) = Points.GroupNames
            If oGrpNam.Count > 0 Then
                GrpLst.Items.AddRange(oGrpNam.ToArray)
                ' The list is Sorted, so this selects the alphabetically last group. Setting the
                ' index fires SelectedIndexChanged, which loads GrpPts.
                GrpLst.SelectedIndex = oGrpNam.Count - 1
                Accept.Enabled = True
            End If
            '
            'Get all the points in this drawing for dialogs that follow
            '
            EchoString(ActEdt, "DS> Collecting Drawing Points ... ", False)
            DoEvents()
            ' Base, reference and target points are looked up by name in this full list, so they
            ' need not belong to the selected group.
            AllPts = Points.GetAll
            EchoString(ActEdt, "DS> Collecting Drawing Points ... Done.", True)
            DoEvents()
        End Using
        '
        'Check for any points in this drawing
        '
        If AllPts.Count = 0 Then
            ' The form is made invisible so an empty dialog is not shown behind the message before
            ' it closes.
            Me.Opacity = 0.0
            MsgBox("No Points Found", MsgBoxStyle.Information, Me.Text)
            Me.Close()
        End If
    End Sub
    '
    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        '
        'User wants some help
        '
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

#Region "Single Find"
    Private Sub RotPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RotPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Scale Hub Point:", Nothing)
            ' Leaves the field unchanged when the pick is cancelled.
            If oPick.ValPik Then
                RotNum.Text = oPick.PntNam
                RotNum.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub RefPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Scale Hub Point:", Nothing)
            If oPick.ValPik Then
                RefNum.Text = oPick.PntNam
                RefNum.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub TarPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Scale Hub Point:", Nothing)
            If oPick.ValPik Then
                TarNum.Text = oPick.PntNam
                TarNum.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub RotPrc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RotPrc.Click
        '
        'User has requested a process
        '
        If RotNum.Text.Length > 0 Then
            '
            'At least a hub point selected
            '
            OldBas = LocationOf(AllPts, RotNum.Text)
            '
            'Get angle
            '
            If RefNum.Text.Length > 0 And TarNum.Text.Length > 0 Then
                '
                'Do point angles but ensure we have show the angle within 360
                '
                Dim oRefLoc As Point3d = LocationOf(AllPts, RefNum.Text)
                RefAng.Text = CStr(Azimuth(OldBas, oRefLoc))
                Dim oTarLoc As Point3d = LocationOf(AllPts, TarNum.Text)
                TarAng.Text = CStr(Azimuth(OldBas, oTarLoc))
                ' The rotation is the angle at the hub from the reference point to the target
                ' point.
                UseAng = Angle3P(OldBas, oRefLoc, oTarLoc, True)
                RotAng.Text = UseAng.ToString
            ElseIf RefAng.Text.Length > 0 And TarAng.Text.Length > 0 Then
                '
                'Two provided angles
                '
                Dim oRefLoc As Point3d = PntPolar(OldBas, CDbl(RefAng.Text), 1.0, Double.MinValue)
                Dim oTarLoc As Point3d = PntPolar(OldBas, CDbl(TarAng.Text), 1.0, Double.MinValue)
                UseAng = Angle3P(OldBas, oRefLoc, oTarLoc, True)
            Else
                UseAng = Nothing
            End If
            '
            'Assuming rotates to be done about same point
            '
            NewBas = OldBas
            ' Rotation is done in place, and the scale is reset so a factor left over from another
            ' mode is not applied.
            UseScl = 1.0
            '
            'Get new coordinates
            '
            ShowFactors()
            CalcGrid()
        End If
    End Sub
#End Region

#Region "Scale Pick"
    Private Sub SclPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SclPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Scale Point:", Nothing)
            If oPick.ValPik Then
                SclPnt.Text = oPick.PntNam
                SclPnt.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub SclPrc_GotFocus(sender As Object, e As System.EventArgs) Handles SclFac.GotFocus, SclPnt.GotFocus
        '
        'Add a select all to get focus to all
        '
        CType(sender, TextBox).SelectAll()
    End Sub
    '
    Private Sub SclPrc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SclPrc.Click
        '
        'User has requested a process
        '
        If SclPnt.Text.Length > 0 AndAlso SclFac.Text.Length > 0 Then
            '
            'Assuming rotates to be done about same point
            '
            OldBas = LocationOf(AllPts, SclPnt.Text)
            ' Scaling keeps the base point fixed.
            NewBas = OldBas
            UseScl = ToDouble(SclFac.Text)
            ' Scaling about a fixed base point, with any earlier rotation cleared.
            UseAng = Nothing
            '
            'Get new coordinates
            '
            ShowFactors()
            CalcGrid()
        End If
    End Sub
#End Region

#Region "Matching Process Subs"
    Private Sub SprPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SprPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Source Primary Point:", Nothing)
            If oPick.ValPik Then
                SrcPri.Text = oPick.PntNam
                SrcPri.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub SsePik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SsePik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Source Secondary Point:", Nothing)
            If oPick.ValPik Then
                SrcSec.Text = oPick.PntNam
                SrcSec.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub TprPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TprPik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Target Primary Point:", Nothing)
            If oPick.ValPik Then
                TarPri.Text = oPick.PntNam
                TarPri.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub TsePik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TsePik.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Target Secondary Point:", Nothing)
            If oPick.ValPik Then
                TarSec.Text = oPick.PntNam
                TarSec.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub MatPrc_GotFocus(sender As Object, e As System.EventArgs) Handles SrcPri.GotFocus, SrcSec.GotFocus, TarPri.GotFocus, TarSec.GotFocus
        '
        'Add a select all to get focus to all
        '
        CType(sender, TextBox).SelectAll()
    End Sub
    '
    Private Sub MatPrc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MatPrc.Click
        '
        'User has requested a process
        '
        If SrcPri.Text.Length > 0 AndAlso SrcSec.Text.Length > 0 AndAlso TarPri.Text.Length > 0 AndAlso TarSec.Text.Length > 0 Then
            '
            'Get start angle for one point to another
            '
            OldBas = LocationOf(AllPts, SrcPri.Text)
            NewBas = LocationOf(AllPts, TarPri.Text)
            Dim oSrcSec As Point3d = LocationOf(AllPts, SrcSec.Text)
            Dim oTarSec As Point3d = LocationOf(AllPts, TarSec.Text)
            '
            'Get scale factor
            '
            UseScl = Distance(NewBas, oTarSec, False) / Distance(OldBas, oSrcSec, False)
            '
            'Get angle
            '
            Dim oIntPnt As Point3d = Nothing
            ' Both baselines are intersected, and the rotation is the change in baseline azimuth
            ' from the source to the target. When no intersection is returned the baselines
            ' are taken as parallel and no rotation is applied.
            If PntIntDirDir(oSrcSec, OldBas, oTarSec, NewBas, oIntPnt) > 0 Then
                '
                'Compute the angle to rotate
                '
                UseAng = Azimuth(NewBas, oTarSec) - Azimuth(OldBas, oSrcSec)
            Else
                UseAng = Nothing
            End If
            '
            'Get new coordinates
            '
            ShowFactors()
            CalcGrid()
        End If
    End Sub
#End Region

#Region "Translate"
    Private Sub TrnRpk_Click(sender As Object, e As System.EventArgs) Handles TrnRpk.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Reference Point:", Nothing)
            If oPick.ValPik Then
                TrnRef.Text = oPick.PntNam
                TrnRef.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub TrnTap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrnTap.Click
        '
        'Start the Find dialog
        '
        Using nTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'Display a find dialog
            '
            Dim oPick As Points.PickPoint = Points.SelectPoint("DS> Target Point:", Nothing)
            If oPick.ValPik Then
                TrnTar.Text = oPick.PntNam
                TrnTar.Focus()
            End If
        End Using
    End Sub
    '
    Private Sub TrnPrc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrnPrc.Click
        '
        'Get start
        '
        If TrnRef.Text.Length > 0 AndAlso TrnTar.Text.Length > 0 Then
            '
            'Get translate vector
            '
            OldBas = LocationOf(AllPts, TrnRef.Text)
            ' With unit scale and no rotation, every point shifts by NewBas minus OldBas.
            NewBas = LocationOf(AllPts, TrnTar.Text)
            UseScl = 1.0
            UseAng = Nothing
            '
            'Get new coordinates
            '
            ShowFactors()
            CalcGrid()
        End If
    End Sub
#End Region

#Region "Common Subs"
    '
    Private Sub TbrSav_Click(sender As System.Object, e As System.EventArgs) Handles TbrSav.Click
        '
        'Save List
        '
        SendToFile(ResGrd)
    End Sub
    '
    Private Sub TbrCpy_Click(sender As System.Object, e As System.EventArgs) Handles TbrCpy.Click
        '
        'Copy list to the clipboard
        '
        Copy(ResGrd)
    End Sub
    '
    Private Sub TbrBro_Click(sender As System.Object, e As System.EventArgs) Handles TbrBro.Click
        '
        'Send list To browser
        '
        SendToBrowser(ResGrd)
    End Sub
    '
    Private Sub TbrTbl_Click(sender As System.Object, e As System.EventArgs) Handles TbrTbl.Click
        '
        'Send list to CAD
        '
        SendToTable(ResGrd)
    End Sub
    '
    Private Sub TbrExl_Click(sender As System.Object, e As System.EventArgs) Handles TbrExl.Click
        '
        'Send to Excel
        '
        SendToExcel(ResGrd, False)
    End Sub
    '
    Private Sub TbrWrd_Click(sender As System.Object, e As System.EventArgs) Handles TbrWrd.Click
        '
        'Send to Word
        '
        SendToWord(ResGrd, False)
    End Sub
    '
    Private Sub CalcGrid()
        If GrpPts Is Nothing Then Exit Sub
        '
        'Clear the table
        '
        ResGrd.Rows.Clear()
        ' The grid starts disabled in the designer until the first calculation fills it.
        ResGrd.Enabled = True
        ResGrd.SuspendLayout()
        '
        'Get elevation move 
        '
        Dim nMovElv As Double = NewBas.Z - OldBas.Z
        '
        'Set up progress bar for processing
        '
        ProgressInit(ActEdt, "Calculating: ", GrpPts.Count)
        For Each nPnt As SurveyPoint In GrpPts
            '
            'Get details for processing
            '
            Dim nPntLoc As Point3d = nPnt.Location
            Dim oOldAzi As Double = Azimuth(OldBas, nPntLoc)
            Dim oOldDis As Double = Distance(OldBas, nPntLoc, False)
            ' Every mode comes down to this one rule: keep the point's azimuth from OldBas, add
            ' UseAng, multiply its distance by UseScl, and place it from NewBas. For example, a
            ' point 10.00 from OldBas with UseScl 1.5 lands 15.00 from NewBas.
            Dim oNewAzi As Double = oOldAzi + UseAng
            Dim oNewDis As Double = oOldDis * UseScl
            Dim oNewLoc As Point3d = PntPolar(NewBas, oNewAzi, oNewDis, Double.MinValue)
            '
            'Should elevations be adjusted
            '
            If AdjElv.Checked Then
                ' PntPolar's elevation is always replaced here: either shifted by the base point
                ' height difference, or kept as it was.
                oNewLoc.SetElevAbsolute(nPntLoc.Z + nMovElv)
            Else
                oNewLoc.SetElevAbsolute(nPntLoc.Z)
            End If
            '
            'Add the move entries
            '
            Dim oMovDir As Double = Azimuth(nPntLoc, oNewLoc)
            Dim oMovDis As Double = Distance(nPntLoc, oNewLoc, False)
            Dim oMovElv As Double = oNewLoc.Z - nPntLoc.Z
            '
            'Add row
            '
            Dim nRwIdx As Int32 = ResGrd.Rows.Add(nPnt.Point, nPntLoc.Y, nPntLoc.X, nPntLoc.Z, oNewLoc.Y, oNewLoc.X, oNewLoc.Z, FmtDmsAng(oMovDir, 0), oMovDis, oMovElv)
            ' Accept reads this Tag back to find the point, and the Tag moves with its row when
            ' the grid is sorted below.
            ResGrd.Rows(nRwIdx).Tag = nPnt.ObjectId
            ProgressBump(ActEdt)
        Next
        '
        'Autosize columns when done
        '
        ResGrd.AutoResizeColumns()
        '
        'Release cell focus and restore
        '
        ResGrd.CurrentCell = Nothing
        ' The grid is sorted on the point column, ascending, once all rows are in place.
        ResGrd.ResumeLayout()
        '
        'Sort items 
        '
        Sort(ResGrd, 0, "A")
        '
        'End processing
        '
        ProgressStop(ActEdt)
    End Sub
    '
    Private Sub GrayUnused(sender As System.Object, e As System.EventArgs) Handles RotOpt.CheckedChanged, SclOpt.CheckedChanged, TrnOpt.CheckedChanged, MatOpt.CheckedChanged
        '
        'Set status of application fields and buttons
        '
        MatLyo.Enabled = MatOpt.Checked
        ' Only the panel and process button of the checked mode stay usable.
        MatPrc.Enabled = MatOpt.Checked
        RotLyo.Enabled = RotOpt.Checked
        RotPrc.Enabled = RotOpt.Checked
        SclLyo.Enabled = SclOpt.Checked
        SclPrc.Enabled = SclOpt.Checked
        TrnLyo.Enabled = TrnOpt.Checked
        TrnPrc.Enabled = TrnOpt.Checked
    End Sub
    '
    Private Sub ShowFactors()
        '
        'Show the factors used
        '
        FacOln.Text = OldBas.Y.ToString("0.0000")
        FacOle.Text = OldBas.X.ToString("0.0000")
        FacOlz.Text = OldBas.Z.ToString("0.0000")
        FacNen.Text = NewBas.Y.ToString("0.0000")
        FacNee.Text = NewBas.X.ToString("0.0000")
        FacNez.Text = NewBas.Z.ToString("0.0000")
        FacVer.Text = Format(NewBas.Y - OldBas.Y, "0.0000")
        FacHor.Text = Format(NewBas.X - OldBas.X, "0.0000")
        FacElv.Text = Format(NewBas.Z - OldBas.Z, "0.0000")
        FacScl.Text = Format(UseScl, "0.0000")
        ' Shows 0.0000 for translate and scale, since UseAng is reset to Nothing there.
        FacRot.Text = Format(UseAng, "0.0000")
    End Sub
#End Region

End Class
