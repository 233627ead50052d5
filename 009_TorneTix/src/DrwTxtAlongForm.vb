''' <summary>
''' Dialog that reports OK or Cancel through DialogResult, applies the dark theme when DarkTheme
''' returns True for ActEdt, and recomputes the spacing and vertical offset from the text height
''' each time that field is validated.
''' </summary>
Public Class DrwTxtAlongForm
    Dim IsInit As Boolean = True

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK  ' Let app know we OK'd

        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel  ' Let app know we canceled
        Me.Close()  ' Go away
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If True = DarkTheme(ActEdt) Then
            SetDark(Me)
        End If
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, "")
    End Sub

    Private Sub MainForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        DoEvents()
    End Sub

    Private Sub TxtHgt_Validated(sender As Object, e As EventArgs) Handles TxtHgt.Validated
        ' Spacing is 2.5% and offset 25% of the height, so a height of 40 gives 1 and 10; either
        ' value the user had entered is replaced.
        SpcFac.Value = TxtHgt.Value * 0.025
        VerOfs.Value = TxtHgt.Value * 0.25
    End Sub
End Class
