<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DisOrdByLayer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.LayLst = New System.Windows.Forms.ListBox()
        Me.MovTop = New System.Windows.Forms.Button()
        Me.MovUp = New System.Windows.Forms.Button()
        Me.MovDwn = New System.Windows.Forms.Button()
        Me.MovBot = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 6)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(180, 20)
        Me.LayLbl.Text = "Layers (top is drawn on top)"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LayLst
        '
        Me.LayLst.Location = New System.Drawing.Point(8, 28)
        Me.LayLst.Name = "LayLst"
        Me.LayLst.Size = New System.Drawing.Size(180, 232)
        '
        'MovTop
        '
        Me.MovTop.Location = New System.Drawing.Point(194, 28)
        Me.MovTop.Name = "MovTop"
        Me.MovTop.Size = New System.Drawing.Size(58, 26)
        Me.MovTop.Text = "Top"
        Me.MovTop.UseVisualStyleBackColor = True
        '
        'MovUp
        '
        Me.MovUp.Location = New System.Drawing.Point(194, 58)
        Me.MovUp.Name = "MovUp"
        Me.MovUp.Size = New System.Drawing.Size(58, 26)
        Me.MovUp.Text = "Up"
        Me.MovUp.UseVisualStyleBackColor = True
        '
        'MovDwn
        '
        Me.MovDwn.Location = New System.Drawing.Point(194, 88)
        Me.MovDwn.Name = "MovDwn"
        Me.MovDwn.Size = New System.Drawing.Size(58, 26)
        Me.MovDwn.Text = "Down"
        Me.MovDwn.UseVisualStyleBackColor = True
        '
        'MovBot
        '
        Me.MovBot.Location = New System.Drawing.Point(194, 118)
        Me.MovBot.Name = "MovBot"
        Me.MovBot.Size = New System.Drawing.Size(58, 26)
        Me.MovBot.Text = "Bottom"
        Me.MovBot.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 268)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(110, 268)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(184, 268)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.LayLst)
        Me.Controls.Add(Me.MovTop)
        Me.Controls.Add(Me.MovUp)
        Me.Controls.Add(Me.MovDwn)
        Me.Controls.Add(Me.MovBot)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'DisOrdByLayer
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(260, 300)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Draw Order By Layer"
        Me.Name = "DisOrdByLayer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents LayLst As System.Windows.Forms.ListBox
    Friend WithEvents MovTop As System.Windows.Forms.Button
    Friend WithEvents MovUp As System.Windows.Forms.Button
    Friend WithEvents MovDwn As System.Windows.Forms.Button
    Friend WithEvents MovBot As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
