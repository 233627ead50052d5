Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Places a block at every station of an alignment, at a fixed offset, optionally turned with
''' the alignment's direction at that station.
''' </summary>
Public Class AliBlkPlace
    ''' <summary>
    ''' Stays Nothing until an alignment is chosen; Accept reads HorOid from it.
    ''' </summary>
    Dim AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "AliBlkPlc"

    ''' <summary>
    ''' Checks the alignment, the block name and the increment, then works in one transaction. It
    ''' looks up the block definition, opens model space for write and gets the target layer. It
    ''' builds the station list and inserts one scaled, optionally rotated reference per station
    ''' whose point can be located. Finally it commits, reports the count and closes with OK.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not AliInf.HorOid.IsValid Then
            MsgBox("No Alignment Selected", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        If Not BlkLst.Text.IsValid Then
            MsgBox("No Block Selected", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        ' The increment becomes the For loop's step. A zero step would keep the loop at the begin
        ' station forever, and a negative step with begin below end would produce no stations.
        If StaInc.Value <= 0 Then
            MsgBox("Increment Must Be Greater Than Zero", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        Dim BlkCnt As Integer = 0
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BlkDef As BlockTableRecord = BlockRecByName(ActDbs, BlkLst.Text)
            ' Leaving here disposes the transaction without Commit, and nothing has been added to
            ' the drawing yet.
            If BlkDef Is Nothing Then
                MsgBox("Block Not Found: " & BlkLst.Text, MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
            End If
            Dim BTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim LayOid As ObjectId = LayerAdd(ActDbs, BlkLay.Text, -1)
            Dim AliCrv As Curve = AliInf.HorOid.GetObject(OpenMode.ForRead)
            ' The end station is always placed, even when the increment does not reach it evenly.
            Dim StaLst As New List(Of Double)
            ' Example: begin 0, end 50, increment 20 gives 0, 20 and 40, and the next line then
            ' adds 50. With end 60 the loop already reaches 60, which is not below 59.9999, so 60
            ' is not added twice. The 0.0001 tolerance stops a near-duplicate when summing the
            ' step leaves the last station a hair under the end.
            For Sta As Double = CDbl(BegSta.Value) To CDbl(EndSta.Value) Step CDbl(StaInc.Value)
                StaLst.Add(Sta)
            Next
            ' When begin is greater than end, the loop runs no times and the list holds only the
            ' end station.
            If StaLst.Count = 0 OrElse StaLst(StaLst.Count - 1) < CDbl(EndSta.Value) - 0.0001 Then StaLst.Add(CDbl(EndSta.Value))
            For Each Sta As Double In StaLst
                Dim CenY As Double = 0, CenX As Double = 0
                ' PointLocation fills CenY before CenX. A station it cannot locate is skipped and
                ' is not counted in BlkCnt.
                If Not Alignments.PointLocation(AliInf.HorOid, Sta, CDbl(OfsVal.Value), CenY, CenX) Then Continue For
                Dim InsRot As Double = 0
                If BlkRot.Checked Then
                    ' Direction of the alignment at the station, sampled 0.05 ahead (behind at the end).
                    Dim AliDsc As Double = Math.Min(Math.Max(Sta - AliInf.BegSta, 0), AliInf.EndSta - AliInf.BegSta)
                    Dim DscTwo As Double = IIf(AliDsc + 0.05 <= AliInf.EndSta - AliInf.BegSta, AliDsc + 0.05, AliDsc - 0.05)
                    ' Min and Max order the two samples so the azimuth always runs from the
                    ' earlier point to the later one. Example: distance 249.98 of 250 gives DscTwo
                    ' 249.93, and the direction still points forward. The result goes through
                    ' Azimuth2Math before becoming the insertion rotation.
                    Dim PntOne As Point3d = AliCrv.PointAtDist(Math.Min(AliDsc, DscTwo), True)
                    Dim PntTwo As Point3d = AliCrv.PointAtDist(Math.Max(AliDsc, DscTwo), True)
                    InsRot = Azimuth2Math(Azimuth(PntOne, PntTwo))
                End If
                ' Inserts at Z 0 with the same scale on every axis. InsRot stays 0 when rotation
                ' is unchecked. The layer is assigned after the reference exists.
                Dim NewRef As BlockReference = SupExtBlockRec.AddInsert(BTR, BlkDef, New Point3d(CenX, CenY, 0), CDbl(BlkScl.Value), InsRot, Nothing)
                NewRef.LayerId = LayOid
                BlkCnt += 1
            Next
            ' A single Commit after the loop means all the blocks are added together. If an
            ' exception is thrown part way, the Using disposes the transaction and none are kept.
            Trans.Commit()
        End Using
        ActEdt.EchoString("DS> (" & BlkCnt.ToString & ") Blocks Placed Along " & AliInf.AliNam, True)
        ' Setting OK before Close is what makes FormClosing store the settings.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' This also fires when Load sets SelectedIndex to 0 and when AliPik sets the list text. The
    ''' first alignment's range therefore fills in when the form opens. GetInfo runs inside a
    ''' transaction because it reads the drawing.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        Using ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
            ' A new alignment resets the station range to its begin and end.
            BegSta.Value = CDec(AliInf.BegSta) : EndSta.Value = CDec(AliInf.EndSta)
        End Using
    End Sub

    ''' <summary>
    ''' The form is hidden while the user picks in the drawing and is shown again afterwards. If the
    ''' pick returns an invalid id, the current selection is left as it was.
    ''' </summary>
    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        FormHide(ActEdt, Me)
        Dim PikInf As Alignments.AlignInfo = Alignments.SelectAlignment()
        FormShow(ActEdt, Me)
        ' Setting the text selects the list item, which reloads the stations.
        If PikInf.HorOid.IsValid Then AliLst.Text = PikInf.AliNam
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Settings are stored only after Accept. Cancel, Escape and the window's close box leave the
    ''' stored values untouched. The alignment and station range are not stored; they come from the
    ''' selected alignment each time.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BlkLst", BlkLst.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BlkLay", BlkLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BlkRot", BlkRot.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BlkScl", BlkScl.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OfsVal", OfsVal.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "StaInc", StaInc.Value)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape reaches the form even when a control has focus, because Load sets KeyPreview.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    ''' <summary>
    ''' Registry defaults are rotation on, scale 1, offset 0 and increment 20. The block and layer
    ''' texts are restored only after their lists are filled, so a stored name that is in the list
    ''' matches its item. The layer falls back to AliBlocks. The title gets the MapWorks prefix
    ''' except under the debugger.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        BlkRot.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BlkRot", True)
        ' CDec is needed because NumericUpDown.Value is Decimal, while the registry call returns
        ' whatever type was stored or the Double default.
        BlkScl.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BlkScl", 1.0))
        OfsVal.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OfsVal", 0.0))
        StaInc.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "StaInc", 20.0))
        Using ActDbs.TransactionManager.StartTransaction
            BlkLst.Items.AddRange(BlockList(ActDbs).ToArray)
            BlkLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
            Dim AliNms As List(Of String) = Alignments.GetList
            If AliNms.Count > 0 Then
                AliLst.Items.AddRange(AliNms.ToArray)
                AliLst.SelectedIndex = 0
            End If
        End Using
        BlkLst.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BlkLst", "")
        BlkLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BlkLay", "AliBlocks")
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ' ObjKey doubles as the help topic, so renaming it changes both the help page and the
        ' registry key under which settings are kept.
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
