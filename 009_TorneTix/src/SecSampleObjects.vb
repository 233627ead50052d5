' ObjSel_Click fills ObjLst, and Accept_Click checks that an alignment, a series and objects are
' set before calling SampleAll. SampleAll reads the vertices in its own transaction. It then hands
' SecSampleSurface.SampleSeries a function that SampleSeries calls once per sample line, while
' SampleSeries does the drawing and tagging. Load fills the lists while IsInit is true. It then
' clears the flag and selects the first alignment, so the series list is filled only once
' everything is loaded.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Samples drawn objects (lines, polylines, 3D polylines) along the sample lines of an
''' alignment's series: where an object crosses a sample line, the crossing takes the object's
''' elevation there, and each sample line's crossings, in order from its left end, become one 3D
''' polyline tagged as a section source of that series.
''' </summary>
Public Class SecSampleObjects

    ''' <summary>
    ''' Key used both for the help topic and for the registry values of this form.
    ''' </summary>
    Dim ObjKey As String = "SecIntObj"
    ''' <summary>
    ''' While true, AliLst_SelectedIndexChanged does nothing, so adding alignments during Load does
    ''' not query series early.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' Holds the ids from the last accepted selection and stays empty until then; Accept refuses to
    ''' run while it is empty.
    ''' </summary>
    Dim ObjLst As New List(Of ObjectId)

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(AliLst.Text) = False OrElse SupExtStrings.IsValid(SerLst.Text) = False Then
            MsgBox("No Alignment or Series Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If ObjLst.Count = 0 Then
            MsgBox("No Objects Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim SecCnt As Integer = SampleAll()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Sections Sampled: " & SecCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The form is hidden so the user can pick in the drawing. It is shown again whatever the
    ''' prompt returns.
    ''' </summary>
    Private Sub ObjSel_Click(sender As Object, e As EventArgs) Handles ObjSel.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Dim FltLst As New List(Of TypedValue)
        ' The comma list in DxfCode.Start matches any of the three entity type names.
        FltLst.Add(New TypedValue(DxfCode.Start, "LINE,LWPOLYLINE,POLYLINE"))
        Dim SelOpt As New PromptSelectionOptions
        SelOpt.MessageForAdding = vbCrLf & "DS> Select Objects to Sample:"
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(SelOpt, New SelectionFilter(FltLst.ToArray))

        ' A new selection replaces the earlier one.
        If SelRes.Status = PromptStatus.OK Then
            ObjLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
        End If

        ' After a cancelled prompt the label still counts the earlier selection, which is kept.
        ObjFrm.Text = "Objects (" & ObjLst.Count.ToString & ") Selected"
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Sampling"

    ''' <summary>
    ''' Returns how many section polylines were drawn; a sample line crossed fewer than twice
    ''' gets none.
    ''' </summary>
    Private Function SampleAll() As Integer

        ' The vertices of every selected object, read once.
        Dim PatLst As New List(Of List(Of Point3d))
        ' This transaction is committed before SampleSeries opens its own. The sampling function
        ' then works on plain point lists and never reopens the entities.
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each EntOid As ObjectId In ObjLst
                ' Objects erased since they were selected are skipped instead of opened.
                If EntOid.IsErased Then Continue For
                Dim CurEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
                PatLst.Add(SupExtEntity.Points(CurEnt, 0))
            Next
            ActTrn.Commit()
        End Using

        ' The function is called with one sample line's points. It tests every segment of that
        ' line against every segment of every object, so the work grows with their product.
        Return SecSampleSurface.SampleSeries(AliLst.Text, SerLst.Text, DrwLay.Text,
            Function(SmpPts)
                Dim SelPts As New List(Of Point3d)
                Dim IntPnt As New Point3d
                For SmpIdx As Integer = 0 To SmpPts.Count - 2
                    For Each PatAry As List(Of Point3d) In PatLst
                        For VerIdx As Integer = 0 To PatAry.Count - 2
                            ' The crossing is taken on the object's segment (second pair),
                            ' so its Z is graded between that segment's ends.
                            If SupGenMath.PntIntDirDir(SmpPts(SmpIdx), SmpPts(SmpIdx + 1), PatAry(VerIdx), PatAry(VerIdx + 1), IntPnt) = 1 Then
                                SupExtPoint3d.SetElevOnGrade(IntPnt, PatAry(VerIdx), PatAry(VerIdx + 1))
                                SupExtPoint3d.CheckAdd(SelPts, IntPnt)
                            End If
                        Next
                    Next
                Next
                ' Sorting by distance from the first sample point puts the vertices in order along
                ' the line. For example, crossings 12 and 5 units away become 5, then 12. A list
                ' of fewer than two points is returned as it is, and SampleSeries draws nothing
                ' for it.
                If SelPts.Count > 1 Then SupExtPoint3d.SortByDist(SelPts, SmpPts(0))
                Return SelPts
            End Function)

    End Function

    ''' <summary>
    ''' The series list is rebuilt from the chosen alignment's horizontal id, and the first series
    ''' is selected. An alignment with no series leaves the list empty, and Accept then refuses.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SerLst.Items.Clear()
            SerLst.Items.AddRange(ComSections.GetSeriesNames(Alignments.GetInfo(AliLst.Text).HorOid).ToArray)
            If SerLst.Items.Count > 0 Then SerLst.SelectedIndex = 0
            ActTrn.Commit()
        End Using
    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' Only the layer name is kept between sessions.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "SECOBJECTS")

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            AliLst.Items.AddRange(Alignments.GetList.ToArray)
            ActTrn.Commit()
        End Using

        ' The flag is cleared before the first alignment is selected, so that selection fills the
        ' series list.
        IsInit = False
        If AliLst.Items.Count > 0 Then AliLst.SelectedIndex = 0

    End Sub

#End Region

End Class
