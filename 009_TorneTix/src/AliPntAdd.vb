' Places survey points along a chosen alignment at regular stations, once for each offset listed
' in the grid, and can join each nonzero offset's points with a polyline. The alignment comes from
' the list or from a pick in the drawing, and choosing it loads its info and station range. Accept
' then steps through the snapped station range, computes each point's location, elevation and
' description, and adds the points and polylines inside one transaction. Form settings are read
' from the registry on load and written back only when the dialog closes with OK.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.SupExtControls

Public Class AliPntAdd
    ''' <summary>
    ''' Accept reads HorOid and AliNam from here. Load selects the first list entry, which fills it,
    ''' and Accept is disabled when no alignments exist.
    ''' </summary>
    Dim AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' Serves as both the registry subkey for saved settings and the help topic.
    ''' </summary>
    Dim ObjKey As String = "AliPntAdd"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If WrkGrd.RowCount <= 0 Then
            MsgBox("Nothing To Do", MsgBoxStyle.Exclamation, Nothing) : Exit Sub
        End If
        ' A zero step would keep the station loop from ever advancing.
        If StaInc.Value <= 0 Then
            MsgBox("Increment Must Be Greater Than Zero", MsgBoxStyle.Exclamation, Nothing) : Exit Sub
        End If
        ' Both ends are snapped with RoundBy to the increment, the end with the increment negated.
        ' For example, with BegSta 0, EndSta 20 and increment 10, the loop below visits 0, 10 and
        ' 20.
        Dim BegSta As Double = RoundBy(CDbl(Me.BegSta.Value), CDbl(StaInc.Value))
        Dim EndSta As Double = RoundBy(CDbl(Me.EndSta.Value), -CDbl(StaInc.Value))
        Dim InsPts As New List(Of SurveyPoint)
        ' If an exception occurs before Commit, disposing the transaction discards the polylines
        ' added so far.
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' Each grid row holds one offset in column 0 and yields one run of stations.
            For Row As Integer = 0 To WrkGrd.RowCount - 1
                Dim AliPts As New List(Of Point3d)
                Dim Ofs As Double = CDbl(WrkGrd.Item(0, Row).Value)
                For Sta As Double = BegSta To EndSta Step CDbl(StaInc.Value)
                    Dim CenY As Double = 0, CenX As Double = 0
                    ' Stations that PointLocation cannot resolve are skipped, so neither the
                    ' survey points nor the polyline include them. Results come back as northing
                    ' then easting.
                    If Not Alignments.PointLocation(AliInf.HorOid, Sta, Ofs, CenY, CenX) Then Continue For
                    ' CREATE POINT LOCATIONS AND POPULATE SURVEY POINT LIST
                    Dim ThePnt As New Point3d(CenX, CenY, 0)
                    Dim AlignPnt As New SurveyPoint
                    AlignPnt.Point = "<Auto>"
                    AlignPnt.Northing = CenY : AlignPnt.Easting = CenX
                    AlignPnt.Elevation = 0
                    ' A numeric entry is used as a fixed elevation. Any other valid text is
                    ' treated as a surface name, and the sampled value is used only when above
                    ' -32000, so failed samples stay at 0.
                    If IsNumeric(PntElv.Text) Then
                        AlignPnt.Elevation = PntElv.Text.ToDouble
                    ElseIf PntElv.Text.IsValid Then
                        Dim Elev As Double = Surfaces.ElevAtPoint(AlignPnt.Location, PntElv.Text)
                        If Elev > -32000 Then
                            AlignPnt.Elevation = Elev
                        End If
                    End If
                    ' Tokens are filled per point. For example, the default "A:<AliNam> S:<StaVal>
                    ' O:<OfsVal>" on alignment ML at station 20, offset -5 gives "A:ML S:20 O:-5".
                    AlignPnt.RawDescription = PntDes.Text
                    AlignPnt.RawDescription = AlignPnt.RawDescription.Replace("<AliNam>", AliInf.AliNam)
                    AlignPnt.RawDescription = AlignPnt.RawDescription.Replace("<StaVal>", CStr(Sta))
                    AlignPnt.RawDescription = AlignPnt.RawDescription.Replace("<OfsVal>", CStr(Ofs))
                    InsPts.Add(AlignPnt)
                    AliPts.Add(ThePnt)
                Next
                ' Offset 0 never gets a polyline, and other offsets get one only when ConOfs is
                ' checked.
                If Ofs.Equals(0.0) Then Continue For
                If Not ConOfs.Checked Then Continue For
                Dim ObjPly As Entity = AliPts.ToPolyline
                BTR.AppendEntity(ObjPly)
                Trans.AddNewlyCreatedDBObject(ObjPly, True)
            Next
            ' A shortfall is only reported on the command line, and the transaction is still
            ' committed.
            If Points.Add(InsPts, True, PntGrp.Text).Count < InsPts.Count Then
                ActEdt.EchoString("DS> Error Creating One or More Points !!!", True)
            End If
            Trans.Commit()
        End Using
        ' CLOSE FORM WITH OK STATUS
        Close()
    End Sub
    ''' <summary>
    ''' Picking by name resets the station range to the alignment's full extent, discarding any
    ''' range typed earlier.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        Using ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
            BegSta.Value = CDec(AliInf.BegSta) : EndSta.Value = CDec(AliInf.EndSta)
        End Using
    End Sub

    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        ' GET ENTITY SELECTION OPTIONS
        Dim EntPro As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        ' SET REJECTION MESSAGE WHEN SELECTION FILTER FAILS
        EntPro.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' GET ALIGNMENT SELECTION RESULT
        Dim EntRes As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetEntity(EntPro)
        If Not EntRes.Status = Bricscad.EditorInput.PromptStatus.OK Then Exit Sub
        Dim SelOid As ObjectId = EntRes.ObjectId
        ' GET TRANSACTION TO BE USED FOR ALL DATABASE OPERATIONS
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim SelInf As Alignments.AlignInfo = Alignments.GetInfo(SelOid)
            ' The picked entity is accepted only when it resolves to an alignment with a valid
            ' horizontal id.
            If SelInf.HorOid.IsValid Then AliInf = SelInf : AliLst.Text = AliInf.AliNam
        End Using
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        ' CLOSE FORM WITH CANCEL STATUS
        Close()
    End Sub

    Private Sub FieldGotFocus(sender As Object, e As EventArgs) Handles PntDes.GotFocus, PntElv.GotFocus, PntGrp.GotFocus
        If TypeOf sender Is TextBox Then
            DirectCast(sender, TextBox).SelectAll()
        ElseIf TypeOf sender Is NumericUpDown Then
            ' Selecting from 0 for the full text length highlights all of it.
            DirectCast(sender, NumericUpDown).Select(0, sender.text.Length)
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cancel or any other close leaves the previously saved settings unchanged.
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        ' SAVE FORM VALUES TO REGISTRY
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConOfs", ConOfs.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntDes", PntDes.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntGrp", PntGrp.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "StaInc", StaInc.Value)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Assigning the form to a Control variable lets the SetDark extension apply the theme.
        If ActEdt.DarkTheme Then Dim CurCtl As Control = Me : CurCtl.SetDark()
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' GET FORM VALUES FROM REGISTRY
        ConOfs.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConOfs", False)
        PntDes.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntDes", "A:<AliNam> S:<StaVal> O:<OfsVal>")
        PntGrp.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntGrp", "ALIGNPTS")
        ' The increment defaults to 10 when nothing is saved.
        StaInc.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "StaInc", 10.0))

        ' USING TRANSACTION FOR ALL DATABASE OPERATIONS
        Using ActDbs.TransactionManager.StartTransaction
            'SET UP FORM ELEMENTS
            Dim AliLst As List(Of String) = Alignments.GetList
            ' With no alignments, Accept is disabled here, and Shown also warns the user.
            If AliLst.Count > 0 Then
                Me.AliLst.Items.AddRange(AliLst.ToArray)
                Me.AliLst.SelectedIndex = 0
            Else
                Accept.Enabled = False
            End If
            ' Offers surface names for elevation sampling, while typed numbers are still accepted.
            PntElv.Items.AddRange(Surfaces.GetNameDict.KeyArray)
            PntGrp.Items.AddRange(Points.GroupNames.ToArray)
        End Using
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If AliLst.Items.Count = 0 Then
            MsgBox("No Alignments Defined!", MsgBoxStyle.Exclamation, Me.Text)
            Accept.Enabled = False
        End If
    End Sub

    Private Sub OfsAdd_Click(sender As Object, e As EventArgs) Handles OfsAdd.Click
        If OfsTxt.Text.IsValid Then
            ' After each add, the grid is re-sorted ascending on column 0, so rows are processed
            ' in offset order.
            WrkGrd.Rows.Add(OfsTxt.Text.ToDouble)
            OfsTxt.Text = "" : SupExtDataGrid.Sort(WrkGrd, 0, "A") : WrkGrd.CurrentCell = Nothing
        End If
    End Sub

    Private Sub OfsNew_Click(sender As Object, e As EventArgs) Handles OfsNew.Click
        WrkGrd.Rows.Clear()
    End Sub

    Private Sub OfsTxt_KeyDown(sender As Object, e As KeyEventArgs) Handles OfsTxt.KeyDown
        ' Only Ctrl+Enter adds the offset, and a plain Enter is ignored.
        If Not e.KeyCode = Keys.Enter OrElse Not e.Modifiers = Keys.Control Then Exit Sub
        OfsAdd.PerformClick()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ActEdt.ShowHelp(ObjKey)
    End Sub
End Class
