' Builds cross-section sample lines along an alignment chosen from the active drawing. Load
' restores the last settings from the registry, fills the alignment and layer lists, then runs the
' selection handler once so AliInf and the station boxes describe the first alignment. SmpAdd then
' fills the grid with stations, and Accept draws one tagged polyline per checked row. AliInf is
' shared state: the selection handler sets it, and both SmpAdd and Accept read it. Settings are
' written back to the registry when the form closes.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.Extensions
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class SecSampleLines
    ''' <summary>
    ''' Stays True while Load fills AliLst, because setting SelectedIndex there fires the selection
    ''' handler early; Load clears it and then calls the handler itself.
    ''' </summary>
    Dim IsInit As Boolean = True
    Dim AliInf As Alignments.AlignInfo = New Alignments.AlignInfo
    ''' <summary>
    ''' Used both as the registry subkey for saved settings and as the help topic key.
    ''' </summary>
    Dim ObjKey As String = "SecSmpLin"

    ''' <summary>
    ''' Needs a non-blank series name and at least one grid row; otherwise it warns and leaves the
    ''' form open. All erasing and drawing happens in one transaction that is committed only after
    ''' every row is processed.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Dim PtNom As Double
        Dim PtEas As Double
        If SerNam.Text.Length > 0 Then
            If SmpGrd.RowCount > 0 Then
                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim BlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    'Clear Old Data
                    If DelOld.Checked Then
                        If HasAppId(ActDbs, "DSMW_SECSMP") Then
                            ' Earlier samples are looked up by alignment and series name, so only
                            ' lines of this series on this alignment are erased.
                            Dim SmpIds As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(AliInf.HorOid, SerNam.Text, False)
                            For Each KeyVal As KeyValuePair(Of Double, ObjectId) In SmpIds
                                ObjectErase(ActDbs, KeyVal.Value)
                            Next
                        End If
                    End If
                    ' Runs after the HasAppId check, so the first run in a drawing skips the
                    ' deletion while the new lines can still carry their sample data.
                    RegAppAdd(ActDbs, "DSMW_SECSMP")
                    Dim SmpLayId As ObjectId = LayerAdd(ActDbs, DrwLay.Text, -1)
                    Dim AliPl As Polyline = CType(AliInf.HorOid.GetObject(OpenMode.ForRead), Polyline)
                    ProgressInit(ActEdt, "Processing:", SmpGrd.RowCount)
                    For RowIdx As Integer = 0 To SmpGrd.RowCount - 1 'Cycle Through Data Rows
                        ' Column 0 is the include checkbox; columns 1 to 3 hold station, left
                        ' width and right width.
                        If SmpGrd.Item(0, RowIdx).Value = True Then
                            Dim Sta As Double = CDbl(SmpGrd.Item(1, RowIdx).Value)
                            Dim MaxLft As Double = CDbl(SmpGrd.Item(2, RowIdx).Value)
                            Dim MaxRgt As Double = CDbl(SmpGrd.Item(3, RowIdx).Value)
                            ' Converts station to distance along the polyline, e.g. BegSta 1000
                            ' and Sta 1250 give 250.
                            Dim SmpDis As Double = Sta - AliInf.BegSta
                            Dim AliPt As Point3d = PointAtDist(AliPl, SmpDis, True)
                            'Sample Left
                            If Alignments.PointLocation(AliInf.HorOid, Sta, 0.0 - MaxLft, PtNom, PtEas) Then
                                Dim LftPt As New Point3d(PtEas, PtNom, 0.0)
                                'Sample Right
                                If Alignments.PointLocation(AliInf.HorOid, Sta, 0.0 + MaxRgt, PtNom, PtEas) Then
                                    Dim RgtPt As New Point3d(PtEas, PtNom, 0.0)
                                    'Add Line
                                    Dim SmpLst As New List(Of Point3d)({LftPt, AliPt, RgtPt})
                                    Dim SmpPlin As Polyline = AddLwPolyline(BlkRec, SmpLst, Nothing)
                                    SmpPlin.LayerId = SmpLayId
                                    Dim SmpInf As New ComSections.SampleInfo With {.AliOid = AliInf.HorOid, .SerNam = SerNam.Text}
                                    ComSections.SetSampleInfo(SmpPlin, SmpInf)
                                End If
                            End If
                        End If
                        ' Bumped for every row, checked or not, so the count matches the RowCount
                        ' given to ProgressInit.
                        ProgressBump(ActEdt)
                    Next RowIdx
                    Trans.Commit()
                End Using
                ProgressStop(ActEdt)
                Me.Close()
            Else
                MsgBox("No Sample Rows Designated", MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            End If
        Else
            MsgBox("Series Name is Blank", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Reloading the info also resets the series name to the alignment name plus
            ' "-Samples", which replaces any name the user typed.
            AliInf = Alignments.GetInfo(AliLst.Text)
            BegSta.Text = AliInf.BegSta.ToString(MapDefault.AliStaFmt)
            EndSta.Text = AliInf.EndSta.ToString(MapDefault.AliStaFmt)
            SerNam.Text = AliLst.Text & "-Samples"
            Trans.Commit()
        End Using
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub MainForm_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Checkbox states are stored as booleans and text boxes as their raw text, matching the
        ' defaults read in Load.
        RegPutValue("MapWorks", ObjKey, "StaInt", StaInt.Text)
        RegPutValue("MapWorks", ObjKey, "MaxLft", MaxLft.Text)
        RegPutValue("MapWorks", ObjKey, "MaxRgt", MaxRgt.Text)
        RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        RegPutValue("MapWorks", ObjKey, "SmpBeg", SmpBeg.Checked)
        RegPutValue("MapWorks", ObjKey, "SmpEnd", SmpEnd.Checked)
        RegPutValue("MapWorks", ObjKey, "SmpPcs", SmpPcs.Checked)
        RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        ' The title prefix is added only when no debugger is attached.
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        StaInt.Text = RegGetValue("MapWorks", ObjKey, "StaInt", "50.0")
        MaxLft.Text = RegGetValue("MapWorks", ObjKey, "MaxLft", "50.0")
        MaxRgt.Text = RegGetValue("MapWorks", ObjKey, "MaxRgt", "50.0")
        DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "Sections")
        SmpBeg.Checked = RegGetValue("MapWorks", ObjKey, "SmpBeg", True)
        SmpEnd.Checked = RegGetValue("MapWorks", ObjKey, "SmpEnd", True)
        SmpPcs.Checked = RegGetValue("MapWorks", ObjKey, "SmpPcs", True)
        DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AliLis As List(Of String) = Alignments.GetList
            If AliLis.Count > 0 Then
                AliLst.Items.AddRange(AliLis.ToArray)
                AliLst.SelectedIndex = 0
            End If
            Dim LayLis As List(Of String) = LayerList(ActDbs, False)
            DrwLay.Items.AddRange(LayLis.ToArray)
            Trans.Commit()
        End Using
        IsInit = False
        ' Loads AliInf and the station range for the alignment selected above, now that IsInit no
        ' longer blocks the handler.
        AliLst_SelectedIndexChanged(Nothing, Nothing)
        Me.KeyPreview = True
    End Sub

    Private Sub MainForm_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        If AliLst.Items.Count = 0 Then
            ' Processes pending window messages so the form is drawn before the modal warning
            ' appears; Accept stays disabled when no alignment exists.
            DoEvents()
            MsgBox("No Alignmentns Found", MsgBoxStyle.Exclamation, Me.Text)
            Accept.Enabled = False
            Exit Sub
        Else
            Accept.Enabled = True
        End If
    End Sub

    Private Sub PikLft_Click(sender As Object, e As EventArgs) Handles PikLft.Click
        Dim PlcPtica As New PromptDistanceOptions(vbCrLf & "DS> Pick Left Distance:")
        Dim PlcPtirs As PromptDoubleResult = ActEdt.GetDistance(PlcPtica)
        If PlcPtirs.Status <> PromptStatus.OK Then Exit Sub
        ' A cancelled or failed pick leaves the current width unchanged.
        MaxLft.Text = PlcPtirs.Value.ToString("0.000")
    End Sub

    Private Sub PikRgt_Click(sender As Object, e As EventArgs) Handles PikRgt.Click
        Dim PlcPtica As New PromptDistanceOptions(vbCrLf & "DS> Pick Right Distance:")
        Dim PlcPtirs As PromptDoubleResult = ActEdt.GetDistance(PlcPtica)
        If PlcPtirs.Status <> PromptStatus.OK Then Exit Sub
        MaxRgt.Text = PlcPtirs.Value.ToString("0.000")
    End Sub

    ''' <summary>
    ''' Widths and interval are parsed once into the Tags, so every added row gets the same numeric
    ''' values. The station list can hold the begin and end stations, interval stations, and the
    ''' curve points of the alignment polyline.
    ''' </summary>
    Private Sub SmpAdd_Click(sender As Object, e As EventArgs) Handles SmpAdd.Click
        Dim SmpLst As New List(Of Double)
        MaxLft.Tag = MaxLft.Text.ToDouble
        MaxRgt.Tag = MaxRgt.Text.ToDouble
        StaInt.Tag = StaInt.Text.ToDouble
        'Add First
        If SmpBeg.Checked Then SmpLst.Add(BegSta.Text.ToDouble)
        'Add End
        If SmpEnd.Checked Then SmpLst.Add(EndSta.Text.ToDouble)
        'Add Interval
        Dim IntBeg As Double = RoundBy(BegSta.Text.ToDouble, 0.0 + StaInt.Tag)
        Dim IntEnd As Double = RoundBy(EndSta.Text.ToDouble, 0.0 - StaInt.Tag)
        ' The upper bound is inclusive: IntBeg 1050, IntEnd 1200 and a step of 50 yield 1050,
        ' 1100, 1150 and 1200.
        For Sta As Double = IntBeg To IntEnd Step StaInt.Tag
            SmpLst.Add(Sta)
        Next
        If SmpPcs.Checked Then
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                ' CurveInfo keys are added to BegSta, so they are treated as distances from the
                ' start of the polyline.
                Using AliPl As Polyline = Alignments.GetPolyLine(AliInf.HorOid)
                    Dim CrvInf As Dictionary(Of Double, String) = CurveInfo(AliPl)
                    For Each CrvKvp As KeyValuePair(Of Double, String) In CrvInf
                        SmpLst.Add(AliInf.BegSta + CrvKvp.Key)
                    Next CrvKvp
                End Using
                Trans.Commit()
            End Using
        End If
        'Sort SmpLst
        SmpLst.Sort()
        'Add Stations To Grid Not Already Listed
        For Each SmpSta As Double In SmpLst
            ' Rows added earlier in this loop are already in the grid, so a station appearing
            ' twice in SmpLst (for example a begin station on an interval) is added once. Existing
            ' rows keep their own widths. Matching uses exact equality.
            Dim Matd As Boolean = False
            For i As Integer = 0 To SmpGrd.RowCount - 1
                If SmpGrd.Item(1, i).Value = SmpSta Then
                    Matd = True
                    Exit For
                End If
            Next
            If Not Matd Then SmpGrd.Rows.Add(New Object() {True, SmpSta, MaxLft.Tag, MaxRgt.Tag})
        Next
        ' Re-sorts the grid by the station column so rows that were added earlier and rows added
        ' now end up in station order.
        SupExtDataGrid.Sort(SmpGrd, 1, "A")
    End Sub

End Class
