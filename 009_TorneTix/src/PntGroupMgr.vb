Imports Teigha.DatabaseServices

''' <summary>
''' Dialog that manages the drawing's point groups: new, copy, rename, delete, description, and
''' points added to or removed from a group by selection. Each change is committed at once.
''' </summary>
Public Class PntGroupMgr

    Private ObjKey As String = "PntGrpMgr"

#Region "Sub and Functions"
    ''' <summary>
    ''' Runs a group change in its own transaction, then lists the groups again with GrpSel
    ''' selected.
    ''' </summary>
    Private Sub GroupChange(GrpAct As Func(Of Boolean), GrpSel As String, ErrMsg As String)
        ' GroupChange owns the transaction so that every button's change is committed and the list
        ' rebuilt in the same way.
        Dim RetVal As Boolean
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The commit runs whether the action answers True or False, so any part it managed to
            ' do is kept.
            RetVal = GrpAct()
            Trans.Commit()
        End Using
        ' A False answer only shows the message; DesSet passes an empty message because its action
        ' always answers True.
        If Not RetVal Then MsgBox(ErrMsg, vbExclamation, Text)
        ' The list is rebuilt after every change, so renamed, copied or deleted groups show at
        ' once.
        GroupList(GrpSel)
    End Sub

    Friend Sub GroupList(GrpSel As String)
        GrpLst.Items.Clear()
        ' The names are only read, so this transaction ends without a commit.
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            GrpLst.Items.AddRange(Points.GroupNames.ToArray)
        End Using
        ' IndexOf gives -1 for a name no longer listed, such as "" after a delete, which leaves
        ' nothing selected.
        GrpLst.SelectedIndex = GrpLst.Items.IndexOf(GrpSel)
        ' With no selection the SelectedIndexChanged handler exits early, so the description and
        ' range are cleared here.
        If GrpLst.SelectedIndex < 0 Then GrpDes.Text = "" : GrpRng.Text = ""
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub DesSet_Click(sender As Object, e As EventArgs) Handles DesSet.Click
        Dim OldNam As String = GrpLst.Text
        ' The description is set on the group chosen in the list, not on the name typed in GrpNam.
        If OldNam.IsValid Then GroupChange(Function() As Boolean
                                               Points.GroupDescSet(OldNam, GrpDes.Text)
                                               Return True
                                           End Function, OldNam, "")
    End Sub

    Private Sub GrpCpy_Click(sender As Object, e As EventArgs) Handles GrpCpy.Click
        ' The new name is trimmed, but the old name is taken as listed.
        Dim OldNam As String = GrpLst.Text, NewNam As String = GrpNam.Text.Trim
        ' After a copy the list selects the new group.
        If OldNam.IsValid AndAlso NewNam.IsValid Then GroupChange(Function() Points.GroupCopy(OldNam, NewNam), NewNam, "Unable to Copy Group [" & OldNam & "] to [" & NewNam & "]")
    End Sub

    Private Sub GrpDel_Click(sender As Object, e As EventArgs) Handles GrpDel.Click
        Dim OldNam As String = GrpLst.Text
        ' Only the group goes; its points stay in the drawing.
        If OldNam.IsValid Then GroupChange(Function() Points.GroupDelete(OldNam), "", "Unable to Delete Group [" & OldNam & "]")
    End Sub

    Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged
        If GrpLst.SelectedIndex < 0 Then Exit Sub
        ' Copying the selected name into GrpNam gives rename and copy a starting text to edit.
        GrpNam.Text = GrpLst.Text
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The description and number range are read for the group now selected.
            GrpDes.Text = Points.GroupDescGet(GrpLst.Text)
            GrpRng.Text = Points.GroupRange(GrpLst.Text)
        End Using
    End Sub

    Private Sub GrpNew_Click(sender As Object, e As EventArgs) Handles GrpNew.Click
        Dim NewNam As String = GrpNam.Text.Trim
        If NewNam.IsValid Then GroupChange(Function() As Boolean
                                               ' A False answer from GroupAdd skips the description
                                               ' and brings up the "exists or is reserved" message.
                                               If Not Points.GroupAdd(NewNam) Then Return False
                                               ' An empty description box leaves the new group
                                               ' without one.
                                               If GrpDes.Text.IsValid Then Points.GroupDescSet(NewNam, GrpDes.Text)
                                               Return True
                                           End Function, NewNam, "Group [" & NewNam & "] Exists or is Reserved")
    End Sub

    Private Sub GrpRen_Click(sender As Object, e As EventArgs) Handles GrpRen.Click
        Dim OldNam As String = GrpLst.Text, NewNam As String = GrpNam.Text.Trim
        ' After a rename the list follows the group under its new name.
        If OldNam.IsValid AndAlso NewNam.IsValid Then GroupChange(Function() Points.GroupRename(OldNam, NewNam), NewNam, "Unable to Rename Group [" & OldNam & "] to [" & NewNam & "]")
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' The list starts with no group selected, so the description and range boxes start empty.
        GroupList("")
    End Sub

    ''' <summary>
    ''' Selects points in the drawing (the form hidden) and adds them to or removes them from the
    ''' selected group.
    ''' </summary>
    Private Sub PointsPick(AddPnt As Boolean)
        Dim OldNam As String = GrpLst.Text
        If Not OldNam.IsValid Then Exit Sub
        ' The form is hidden so the user can pick in the drawing, and it is shown again once the
        ' group change is committed.
        FormHide(ActEdt, Me)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Only the point names of the selection are passed on to the group add or remove
            ' calls.
            Dim PntLst As List(Of String) = Points.SelectPoints("").Select(Function(p) p.Point).ToList
            If AddPnt Then Points.GroupPointsAdd(OldNam, PntLst) Else Points.GroupPointsDelete(OldNam, PntLst)
            Trans.Commit()
        End Using
        FormShow(ActEdt, Me)
        ' Reselecting the same group refreshes its shown range after the change.
        GroupList(OldNam)
    End Sub

    Private Sub PntAdd_Click(sender As Object, e As EventArgs) Handles PntAdd.Click
        PointsPick(True)
    End Sub

    Private Sub PntRem_Click(sender As Object, e As EventArgs) Handles PntRem.Click
        PointsPick(False)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
