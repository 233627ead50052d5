' Lets the user order the drawing's layers in a list, then restacks model space so the entities of
' each layer sit above those of every layer below it in the list. Load fills the list from the
' order saved in the registry, then the remaining layers; the move buttons reorder it; Accept
' groups the entities by layer and moves each group to the top, walking the list from the bottom
' up. Closing with OK saves the list order for the next run.
Imports Teigha.DatabaseServices

''' <summary>
''' Sets the draw order of model space by layer: the layer at the top of the list is drawn on
''' top of all others, the last one at the bottom.
''' </summary>
Public Class DisOrdByLayer
    ''' <summary>
    ''' Names both the registry section for the saved order and the help topic.
    ''' </summary>
    Dim ObjKey As String = "ObjOrdLay"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If LayLst.Items.Count = 0 Then
            MsgBox("Nothing To Do", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BTR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' Entities by layer name, in their present order within each layer.
            Dim LayDic As New Dictionary(Of String, List(Of ObjectId))(StringComparer.OrdinalIgnoreCase)
            ' Every model space entity is grouped, but only the layers in the list are moved;
            ' entities on other layers keep their place.
            For Each EntOid As ObjectId In BTR
                Dim CurEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
                If Not LayDic.ContainsKey(CurEnt.Layer) Then LayDic.Add(CurEnt.Layer, New List(Of ObjectId))
                LayDic(CurEnt.Layer).Add(EntOid)
            Next
            ' Bottom of the list first: each later layer goes over it, the first item last.
            For LayIdx As Integer = LayLst.Items.Count - 1 To 0 Step -1
                Dim LayNam As String = LayLst.Items(LayIdx).ToString
                ' A listed layer with no entities has no key here and is skipped.
                If LayDic.ContainsKey(LayNam) Then SupExtBlockRec.MoveToTop(BTR, LayDic(LayNam))
            Next
            Trans.Commit()
        End Using
        ' The count is the number of list items, not the number of layers that had entities moved.
        ActEdt.EchoString("DS> Draw Order Set For (" & LayLst.Items.Count.ToString & ") Layers", True)
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' One handler serves all four buttons; the target index is clamped, so Up on the first item or
    ''' Down on the last reinserts it where it was.
    ''' </summary>
    Private Sub LayMov_Click(sender As Object, e As EventArgs) Handles MovUp.Click, MovDwn.Click, MovTop.Click, MovBot.Click
        Dim CurIdx As Integer = LayLst.SelectedIndex
        If CurIdx < 0 Then Exit Sub
        Dim NewIdx As Integer = CurIdx
        If sender Is MovUp Then NewIdx = Math.Max(0, CurIdx - 1)
        If sender Is MovDwn Then NewIdx = Math.Min(LayLst.Items.Count - 1, CurIdx + 1)
        If sender Is MovTop Then NewIdx = 0
        If sender Is MovBot Then NewIdx = LayLst.Items.Count - 1
        Dim CurItm As Object = LayLst.Items(CurIdx)
        ' The item is removed before it is inserted, so NewIdx counts positions in the shortened
        ' list; the last index then means an append.
        LayLst.Items.RemoveAt(CurIdx)
        LayLst.Items.Insert(NewIdx, CurItm)
        LayLst.SelectedIndex = NewIdx
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only OK saves, so Cancel or Escape keeps the order saved before.
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        Dim LayNms As New List(Of String)
        For Each LayItm As Object In LayLst.Items
            LayNms.Add(LayItm.ToString)
        Next
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LayOrd", String.Join("|", LayNms))
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        Dim LayNms As List(Of String)
        Using ActDbs.TransactionManager.StartTransaction
            LayNms = LayerList(ActDbs, False)
        End Using
        ' The order saved last time comes first, for the layers the drawing still has; the
        ' others follow by name.
        Dim SavOrd As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LayOrd", "")
        For Each LayNam As String In SavOrd.Split("|"c)
            Dim LayIdx As Integer = LayNms.FindIndex(Function(n) String.Equals(n, LayNam, StringComparison.OrdinalIgnoreCase))
            ' Taking the name out of LayNms means a name repeated in the saved string is added
            ' once and is not added again by the sorted rest.
            If LayIdx >= 0 Then LayLst.Items.Add(LayNms(LayIdx)) : LayNms.RemoveAt(LayIdx)
        Next
        LayNms.Sort(StringComparer.OrdinalIgnoreCase)
        LayLst.Items.AddRange(LayNms.ToArray)
        If LayLst.Items.Count > 0 Then LayLst.SelectedIndex = 0
        ' Lets Escape reach MainForm_KeyDown even when a control has focus.
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
