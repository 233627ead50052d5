Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

''' <summary>
''' Dialog that sets the elevation of the selected lightweight polylines (contours) to a value,
''' or changes it by a value (raise or lower).
''' </summary>
Public Class PlcElevEdit

    ''' <summary>
    ''' Filled by SelPol_Click; each new selection replaces the previous one, and Accept stays
    ''' disabled until a selection exists.
    ''' </summary>
    Dim OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Registry section for the remembered settings and key passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "PlcEdtElv"

    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click
        If Not IsNumeric(ElvVal.Text) Then
            MsgBox("Elevation Value Must Be a Number", vbExclamation, Text) : Exit Sub
        End If
        ' Text that fails IsNumeric has already been rejected, so the conversion gets a number.
        Dim NewVal As Double = ToDouble(ElvVal.Text)
        Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each AnOid As ObjectId In OidLst
                Dim APolyline As Polyline = AnOid.GetObject(OpenMode.ForWrite)
                ' The absolute option sets every polyline to the value; the relative option adds
                ' it, so 2.5 turns 100 into 102.5, and a negative value lowers the polylines.
                APolyline.Elevation = IIf(SetAbs.Checked, NewVal, APolyline.Elevation + NewVal)
            Next
            myT.Commit()
        End Using
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are saved on every close, including Cancel and after Accept.
        RegPutValue("MapWorks", ObjKey, "SetAbs", SetAbs.Checked)
        RegPutValue("MapWorks", ObjKey, "ElvVal", ElvVal.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' Absolute mode is the default on first use, and the relative option is set to its
        ' opposite.
        SetAbs.Checked = RegGetValue("MapWorks", ObjKey, "SetAbs", True)
        SetRel.Checked = Not SetAbs.Checked
        ElvVal.Text = RegGetValue("MapWorks", ObjKey, "ElvVal", "0.0")
        SelInf.Text = "" : Accept.Enabled = False : Cancel.Focus()
    End Sub

    Private Sub SelPol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelPol.Click
        ' The dialog is hidden so that objects can be picked in the drawing, and it is shown again
        ' whether or not the pick succeeds.
        Me.Hide() : ActEdt.WriteMessage(vbLf & "DS> Select Polylines ...")
        Dim selFilter As New SelectionFilter({New TypedValue(0, "LWPOLYLINE")})
        Dim PSR As PromptSelectionResult = ActEdt.GetSelection(selFilter)
        If PSR.Status = PromptStatus.OK Then
            OidLst = New List(Of ObjectId)(PSR.Value.GetObjectIds)
            ' A cancelled pick keeps the earlier list and its count text.
            SelInf.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"
            Accept.Enabled = True
        End If
        Me.Show()
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
