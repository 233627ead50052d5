Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Labels every edge of an alignment: tangents with bearing and length, curves with radius and
''' arc length, the text set off to the left of the edge and turned to read along it.
''' </summary>
Public Class AliLabEdges
    ''' <summary>
    ''' Set each time the alignment list's selection changes, including the first selection made in
    ''' Load. Accept takes the polyline id and the name from it.
    ''' </summary>
    Dim AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "AliLabEdg"

    ''' <summary>
    ''' Checks for an alignment and at least one label kind, then works in one transaction. It reads
    ''' the alignment as a Polyline and walks its segments in vertex order, skipping zero-length
    ''' ones. Each kept segment gets one MText on the chosen layer, and the count is echoed before
    ''' closing with OK.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not AliInf.HorOid.IsValid Then
            MsgBox("No Alignment Selected", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        If Not (LabBrg.Checked Or LabDst.Checked) Then
            MsgBox("Nothing To Label", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        Dim LabCnt As Integer = 0
        ' The format string is built once from the decimals control and shared by every length and
        ' radius on this run.
        Dim NumFmt As String = SupGenFormat.FormatStr(CInt(NumDec.Value))
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim LayOid As ObjectId = LayerAdd(ActDbs, LabLay.Text, -1)
            Dim AliPol As Polyline = AliInf.HorOid.GetObject(OpenMode.ForRead)
            ' Example: four vertices give three segments (0-1, 1-2, 2-3) when open, and four when
            ' closed. The Mod on the next lines wraps segment 3 back to vertex 0.
            Dim SegCnt As Integer = IIf(AliPol.Closed, AliPol.NumberOfVertices, AliPol.NumberOfVertices - 1)
            For SegIdx As Integer = 0 To SegCnt - 1
                Dim BegPnt As Point3d = AliPol.GetPoint3dAt(SegIdx)
                Dim EndPnt As Point3d = AliPol.GetPoint3dAt((SegIdx + 1) Mod AliPol.NumberOfVertices)
                Dim SegBlg As Double = AliPol.GetBulgeAt(SegIdx)
                Dim ChdLen As Double = Distance(BegPnt, EndPnt)
                ' Coincident vertices give a zero chord, which has no direction and would divide
                ' by zero in the radius below, so such a segment gets no label.
                If ChdLen <= 0 Then Continue For
                Dim SegAzi As Double = Azimuth(BegPnt, EndPnt)
                ' The chord's midpoint, found by going half the chord length from the start along
                ' the chord's azimuth.
                Dim MidPnt As Point3d = PntPolar(BegPnt, SegAzi, ChdLen / 2.0)
                Dim LabStr As String = ""
                If SegBlg = 0 Then
                    If LabBrg.Checked Then LabStr = SupGenFormat.FmtBearing(SegAzi, 0, 0)
                    ' The space is added only when a bearing is already in the string, so a
                    ' length-only label has no leading space.
                    If LabDst.Checked Then LabStr &= IIf(LabStr.Length > 0, " ", "") & ChdLen.ToString(NumFmt)
                Else
                    ' The arc's midpoint lies the sagitta (bulge x half chord) to the right of the
                    ' chord for a counterclockwise arc, to the left for a clockwise one.
                    Dim ArcAng As Double = 4.0 * Math.Atan(Math.Abs(SegBlg))
                    ' The included angle is 4·atan(|bulge|), and the radius is chord /
                    ' (2·sin(angle/2)). Example: bulge 1 with chord 10 gives angle π and radius 5.
                    ' The sagitta is bulge × half chord = 5, and its sign, taken from the bulge,
                    ' sets the side.
                    Dim ArcRad As Double = ChdLen / (2.0 * Math.Sin(ArcAng / 2.0))
                    MidPnt = PntPolar(MidPnt, SegAzi + 90.0, SegBlg * ChdLen / 2.0)
                    ' On arcs, the bearing box labels the radius and the distance box labels the
                    ' arc length.
                    If LabBrg.Checked Then LabStr = "R=" & ArcRad.ToString(NumFmt)
                    ' Arc length is radius × angle in radians. In the example above that is 5·π ≈
                    ' 15.71.
                    If LabDst.Checked Then LabStr &= IIf(LabStr.Length > 0, " ", "") & "L=" & (ArcRad * ArcAng).ToString(NumFmt)
                End If
                ' Text reads left to right: an edge heading west is labelled turned half round.
                Dim TxtAzi As Double = SegAzi
                ' Example: an edge heading 270 is labelled at 90, and one heading 200 at 20.
                ' Azimuths up to and including 180 keep their value.
                If TxtAzi > 180.0 Then TxtAzi -= 180.0
                ' The offset uses the edge's own heading, not the turned one. The label therefore
                ' stays on the left of the direction of travel whatever way its text reads.
                Dim TxtPnt As Point3d = PntPolar(MidPnt, SegAzi - 90.0, CDbl(TxtOfs.Value))
                Dim TxtOid As ObjectId = SupExtBlockRec.AddMtext(BTR, TxtPnt, Azimuth2Math(TxtAzi), AttachmentPoint.BottomCenter, LabStr)
                ' AddMtext returns only an id, so the text is opened for write to set its height
                ' and layer inside the same transaction.
                Dim TxtObj As MText = TxtOid.GetObject(OpenMode.ForWrite)
                TxtObj.TextHeight = CDbl(TxtHgt.Value)
                TxtObj.LayerId = LayOid
                LabCnt += 1
            Next
            Trans.Commit()
        End Using
        ActEdt.EchoString("DS> (" & LabCnt.ToString & ") Edges Labelled On " & AliInf.AliNam, True)
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Unlike the block placing form, no station range is loaded here; only the info Accept needs
    ''' is refreshed.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        Using ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
        End Using
    End Sub

    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        FormHide(ActEdt, Me)
        Dim PikInf As Alignments.AlignInfo = Alignments.SelectAlignment()
        FormShow(ActEdt, Me)
        If PikInf.HorOid.IsValid Then AliLst.Text = PikInf.AliNam
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are stored only when Accept closed the form with OK; any other way out keeps
        ' what was stored before.
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LabLay", LabLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TxtHgt", TxtHgt.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TxtOfs", TxtOfs.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NumDec", NumDec.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LabBrg", LabBrg.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LabDst", LabDst.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Works while a control has focus because Load sets KeyPreview.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    ''' <summary>
    ''' Registry defaults are height 2, offset 1, two decimals and both label kinds on. The layer
    ''' text is restored after the layer list is filled and falls back to AliLabels.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        TxtHgt.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TxtHgt", 2.0))
        TxtOfs.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TxtOfs", 1.0))
        ' The stored decimals go back into the control that Accept turns into the number format.
        NumDec.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NumDec", 2))
        LabBrg.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LabBrg", True)
        LabDst.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LabDst", True)
        Using ActDbs.TransactionManager.StartTransaction
            LabLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
            Dim AliNms As List(Of String) = Alignments.GetList
            If AliNms.Count > 0 Then
                AliLst.Items.AddRange(AliNms.ToArray)
                AliLst.SelectedIndex = 0
            End If
        End Using
        LabLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LabLay", "AliLabels")
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ' ObjKey is both the help topic and the registry key for this form's settings.
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
