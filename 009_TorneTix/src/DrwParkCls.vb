' The base namespace for MapWorks Mgd
''' <summary>
''' Parking stall parameters (DrwParkMod.Parking, option Params): the stall angle, length and
''' width and the stripe width. The command reads the controls back when the dialog gives OK.
''' </summary>
Public Class DrwParkCls

#Region "Buttons"

  Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
    ' The angle must be a whole number of degrees between 1 and 90
    Dim AngVal As Integer = 0
    If Integer.TryParse(StaAng.Text.Trim, AngVal) = False OrElse AngVal < 1 OrElse AngVal > 90 Then
      MsgBox("Stall Angle must be between 1 and 90 degrees", MsgBoxStyle.Exclamation, Text)
      Exit Sub
    End If
    DialogResult = System.Windows.Forms.DialogResult.OK
    Close()
  End Sub

  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    DialogResult = System.Windows.Forms.DialogResult.Cancel
    Close()
  End Sub

#End Region

#Region "Form"

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Set Dark Theme
    If DarkTheme(ActEdt) Then SupExtControls.SetDark(Me)
  End Sub

#End Region

End Class
