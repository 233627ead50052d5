Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A small input box built in code: a prompt, one text field and OK / Cancel, centred on a
''' screen point.
''' </summary>
Public Module GenInputMod

    ''' <summary>
    ''' Asks for one line of text; the answer, or "" when the box is cancelled.
    ''' </summary>
    ''' <param name="PmtStr">Prompt text (may run over several lines)</param>
    ''' <param name="TtlStr">Window title</param>
    ''' <param name="DefStr">Text offered at the start</param>
    ''' <param name="CenPnt">Screen point the box is centred on</param>
    Public Function InputWindow(ByVal PmtStr As String, ByVal TtlStr As String, ByVal DefStr As String, ByVal CenPnt As Point) As String
        Using InpFrm As New Form
            InpFrm.Text = If(TtlStr, "")
            InpFrm.FormBorderStyle = FormBorderStyle.FixedDialog
            InpFrm.MinimizeBox = False : InpFrm.MaximizeBox = False
            InpFrm.ShowInTaskbar = False
            InpFrm.StartPosition = FormStartPosition.Manual

            Dim PmtLab As New Label With {.Text = If(PmtStr, ""), .AutoSize = True, .MaximumSize = New Size(360, 0), .Location = New Point(12, 12)}
            InpFrm.Controls.Add(PmtLab)
            Dim PmtHgt As Integer = PmtLab.PreferredSize.Height

            Dim InpBox As New TextBox With {.Text = If(DefStr, ""), .Location = New Point(12, 20 + PmtHgt), .Width = 360}
            InpFrm.Controls.Add(InpBox)

            Dim BtnTop As Integer = InpBox.Bottom + 12
            Dim OkaBtn As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(216, BtnTop), .Width = 75}
            Dim CanBtn As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(297, BtnTop), .Width = 75}
            InpFrm.Controls.Add(OkaBtn) : InpFrm.Controls.Add(CanBtn)
            InpFrm.AcceptButton = OkaBtn : InpFrm.CancelButton = CanBtn

            InpFrm.ClientSize = New Size(384, OkaBtn.Bottom + 12)
            InpFrm.Location = New Point(CenPnt.X - InpFrm.Width \ 2, CenPnt.Y - InpFrm.Height \ 2)
            AddHandler InpFrm.Shown, Sub() InpBox.SelectAll()

            If InpFrm.ShowDialog() = DialogResult.OK Then Return InpBox.Text
            Return ""
        End Using
    End Function

End Module
