Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Samples figures (3D polylines and polylines) across an alignment: at every station a section
''' line of the given half width is cut square to the alignment, and a point is made wherever it
''' crosses a selected figure, its elevation taken from the figure.
''' </summary>
Public Class AliSample
    Dim AliInf As Alignments.AlignInfo = Nothing
    ''' <summary>
    ''' The figures picked with FigSel; a new selection replaces them.
    ''' </summary>
    Dim FigLst As New List(Of ObjectId)
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "AliSmpFig"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' Each check shows its message and leaves the dialog open before any transaction starts,
        ' so a rejected run leaves the drawing untouched.
        If Not AliInf.HorOid.IsValid Then
            MsgBox("No Alignment Selected", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        If FigLst.Count = 0 Then
            MsgBox("No Figures Selected", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        ' A zero increment would never move the Double station loop below forward, and a zero
        ' width would give a section with no length to cross anything.
        If StaInc.Value <= 0 OrElse SmpWid.Value <= 0 Then
            MsgBox("Increment And Width Must Be Greater Than Zero", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        ' Points are gathered over every station and figure first, then created together by one
        ' Points.Add call.
        Dim InsPts As New List(Of SurveyPoint)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Figure vertices are read once; arcs of 2D polylines count as their chords.
            Dim FigPts As New List(Of List(Of Point3d))
            For Each FigOid As ObjectId In FigLst
                FigPts.Add(SupExtEntity.Points(FigOid.GetObject(OpenMode.ForRead), 0))
            Next
            ' The 0.0001 added to the end station lets the last station be reached even when
            ' repeated Double additions land just past it; 0 to 100 step 20 samples 0, 20, 40, 60,
            ' 80 and 100.
            For Sta As Double = CDbl(BegSta.Value) To CDbl(EndSta.Value) + 0.0001 Step CDbl(StaInc.Value)
                Dim LefY As Double = 0, LefX As Double = 0, RigY As Double = 0, RigX As Double = 0
                ' The section ends are found at offsets -SmpWid and +SmpWid at this station,
                ' northing before easting; a station where either end cannot be located gives no
                ' points.
                If Not Alignments.PointLocation(AliInf.HorOid, Sta, -CDbl(SmpWid.Value), LefY, LefX) Then Continue For
                If Not Alignments.PointLocation(AliInf.HorOid, Sta, CDbl(SmpWid.Value), RigY, RigX) Then Continue For
                Dim SecBeg As New Point3d(LefX, LefY, 0), SecEnd As New Point3d(RigX, RigY, 0)
                For Each PntLst As List(Of Point3d) In FigPts
                    ' Each consecutive vertex pair is one edge, so a figure with fewer than two
                    ' points adds nothing.
                    For VtxIdx As Integer = 0 To PntLst.Count - 2
                        Dim CrsPnt As Point3d
                        If Not CrossPoint(SecBeg, SecEnd, PntLst(VtxIdx), PntLst(VtxIdx + 1), CrsPnt) Then Continue For
                        ' The offset is measured along the section from its -SmpWid end, so it
                        ' runs from -SmpWid to +SmpWid; with a width of 50, a crossing 30 from
                        ' that end gets -20.
                        Dim Ofs As Double = Distance(SecBeg, CrsPnt) - CDbl(SmpWid.Value)
                        Dim SmpPnt As New SurveyPoint
                        SmpPnt.Point = "<Auto>"
                        SmpPnt.Northing = CrsPnt.Y : SmpPnt.Easting = CrsPnt.X : SmpPnt.Elevation = CrsPnt.Z
                        ' With the default pattern, station 120 and offset -20 give "A:" and the
                        ' alignment name, then "S:120.00 O:-20.00".
                        SmpPnt.RawDescription = PntDes.Text.Replace("<AliNam>", AliInf.AliNam).Replace("<StaVal>", Sta.ToString("0.00")).Replace("<OfsVal>", Ofs.ToString("0.00"))
                        InsPts.Add(SmpPnt)
                    Next
                Next
            Next
            ' Points.Add returns the points it made; fewer than were sent is reported, but the
            ' transaction still commits so the points that were made are kept.
            If InsPts.Count > 0 AndAlso Points.Add(InsPts, True, PntGrp.Text).Count < InsPts.Count Then
                ActEdt.EchoString("DS> Error Creating One or More Points !!!", True)
            End If
            Trans.Commit()
        End Using
        ' The count is of crossings found, not of points created.
        ActEdt.EchoString("DS> (" & InsPts.Count.ToString & ") Figure Crossings Sampled", True)
        ' OK must be set before Close because FormClosing saves the settings only for an OK
        ' result.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Where section BegA-EndA crosses figure edge BegB-EndB in plan; the elevation is
    ''' interpolated along the figure edge.
    ''' </summary>
    Private Function CrossPoint(BegA As Point3d, EndA As Point3d, BegB As Point3d, EndB As Point3d, ByRef CrsPnt As Point3d) As Boolean
        Dim DltAx As Double = EndA.X - BegA.X, DltAy As Double = EndA.Y - BegA.Y
        Dim DltBx As Double = EndB.X - BegB.X, DltBy As Double = EndB.Y - BegB.Y
        ' DenVal is the plan cross product of the two directions; near zero the lines are parallel
        ' or a segment has no length, and no crossing is returned.
        Dim DenVal As Double = DltAx * DltBy - DltAy * DltBx
        If Math.Abs(DenVal) < 0.000000001 Then Return False
        ' ParA and ParB are the fractions along the section and the figure edge where the lines
        ' meet; 0 and 1 are each segment's ends.
        Dim ParA As Double = ((BegB.X - BegA.X) * DltBy - (BegB.Y - BegA.Y) * DltBx) / DenVal
        Dim ParB As Double = ((BegB.X - BegA.X) * DltAy - (BegB.Y - BegA.Y) * DltAx) / DenVal
        ' The figure edge's end counts only on the last edge side: ParB < 1 avoids a vertex
        ' being sampled twice by the two edges that meet there.
        If ParA < 0 OrElse ParA > 1 OrElse ParB < 0 OrElse ParB >= 1 Then Return False
        ' Example: edge (0,0,10) to (10,0,20) crossed at x = 4 gives ParB 0.4 and elevation 14.
        CrsPnt = New Point3d(BegB.X + ParB * DltBx, BegB.Y + ParB * DltBy, BegB.Z + ParB * (EndB.Z - BegB.Z))
        Return True
    End Function

    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        Using ActDbs.TransactionManager.StartTransaction
            ' GetInfo reads the drawing, hence the transaction, which is disposed uncommitted
            ' because nothing is written; the alignment's own station range becomes the default
            ' sampling range.
            AliInf = Alignments.GetInfo(AliLst.Text)
            BegSta.Value = CDec(AliInf.BegSta) : EndSta.Value = CDec(AliInf.EndSta)
        End Using
    End Sub

    Private Sub AliPik_Click(sender As Object, e As EventArgs) Handles AliPik.Click
        FormHide(ActEdt, Me)
        Dim PikInf As Alignments.AlignInfo = Alignments.SelectAlignment()
        FormShow(ActEdt, Me)
        ' Setting the list's text to the picked name selects that item and so reloads AliInf
        ' through SelectedIndexChanged; a failed pick keeps the current alignment.
        If PikInf.HorOid.IsValid Then AliLst.Text = PikInf.AliNam
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub FigSel_Click(sender As Object, e As EventArgs) Handles FigSel.Click
        FormHide(ActEdt, Me)
        ' The comma list matches both POLYLINE entities, which include 3D polylines, and
        ' lightweight polylines.
        Dim TypVal() As TypedValue = {New TypedValue(DxfCode.Start, "POLYLINE,LWPOLYLINE")}
        Dim SelRes As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection(New Bricscad.EditorInput.SelectionFilter(TypVal))
        If SelRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            ' A cancelled selection leaves the earlier figure list as it was.
            FigLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            ' The alignment itself is not a figure to sample.
            FigLst.Remove(AliInf.HorOid)
            FigRes.Text = "(" & FigLst.Count.ToString & ") Figures Selected"
        End If
        FormShow(ActEdt, Me)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cancel, Escape and the close box keep the stored values; only a finished run saves.
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntDes", PntDes.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntGrp", PntGrp.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SmpWid", SmpWid.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "StaInc", StaInc.Value)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        PntDes.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntDes", "A:<AliNam> S:<StaVal> O:<OfsVal>")
        PntGrp.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntGrp", "ALISAMPLE")
        ' NumericUpDown values are Decimal, hence CDec on the stored or default number.
        SmpWid.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SmpWid", 50.0))
        StaInc.Value = CDec(SupExtRegistry.RegGetValue("MapWorks", ObjKey, "StaInc", 20.0))
        Using ActDbs.TransactionManager.StartTransaction
            Dim AliNms As List(Of String) = Alignments.GetList
            If AliNms.Count > 0 Then
                AliLst.Items.AddRange(AliNms.ToArray)
                ' Selecting the first name raises SelectedIndexChanged, which loads AliInf and the
                ' station range; with no alignments AliInf stays Nothing.
                AliLst.SelectedIndex = 0
            End If
        End Using
        ' KeyPreview lets the form see Escape before the focused control does.
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
