Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Finds the coordinate systems, in the drawing's units, whose projected bounds hold a location
''' (Project.FindSystems), and assigns the chosen one to the drawing.
''' </summary>
Public Class PrjFindSystem

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PrjFndSys"

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SysGrd.SelectedRows.Count = 0 Then
            MsgBox("No System Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim SysNam As String = CStr(SysGrd.SelectedRows(0).Cells(0).Value)
        ' A numeric name is taken as an EPSG code and swapped for its alias, as in PrjDwgSys, so
        ' the lat/long system listed also under 4326 is assigned as LL84.
        If IsNumeric(SysNam) Then SysNam = Project.FindAliasFromEpsg(CInt(SysNam))
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Project.DwgCodeSet(SysNam)
            ActTrn.Commit()
        End Using

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Drawing System Assigned: " & SysNam, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub PikPnt_Click(sender As Object, e As EventArgs) Handles PikPnt.Click
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(New PromptPointOptions(vbCrLf & "DS> Pick Location:"))
        If PntRes.Status = PromptStatus.OK Then
            PntNor.Text = PntRes.Value.Y.ToString("0.000")
            PntEas.Text = PntRes.Value.X.ToString("0.000")
        End If
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
    End Sub

    Private Sub SysFnd_Click(sender As Object, e As EventArgs) Handles SysFnd.Click

        SysGrd.Rows.Clear()
        If IsNumeric(PntNor.Text) = False OrElse IsNumeric(PntEas.Text) = False Then Exit Sub

        Dim ChkPnt As New Point3d(SupExtStrings.ToDouble(PntEas.Text), SupExtStrings.ToDouble(PntNor.Text), 0.0)
        ' Only systems in the drawing's units are listed.
        For Each SysNam As String In Project.FindSystems(ChkPnt, SupExtDatabase.ActDbs.Insunits)
            SysGrd.Rows.Add(New Object() {SysNam, Project.SystemDetails(SysNam).DesStr})
        Next

        SysFrm.Text = "Systems (" & SysGrd.RowCount.ToString & ") Found"

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        DwgSys.Text = Project.DwgCodeGet
    End Sub

#End Region

End Class
