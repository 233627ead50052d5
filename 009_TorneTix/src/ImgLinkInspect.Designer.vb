<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImgLinkInspect
    Inherits System.Windows.Forms.UserControl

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
        Me.LnkSel = New System.Windows.Forms.Button()
        Me.LnkOpn = New System.Windows.Forms.Button()
        Me.LnkNam = New System.Windows.Forms.Label()
        Me.ImgBox = New System.Windows.Forms.PictureBox()
        Me.SuspendLayout()
        '
        'LnkSel
        '
        Me.LnkSel.Location = New System.Drawing.Point(4, 4)
        Me.LnkSel.Name = "LnkSel"
        Me.LnkSel.Size = New System.Drawing.Size(70, 24)
        Me.LnkSel.Text = "Select"
        Me.LnkSel.UseVisualStyleBackColor = True
        '
        'LnkOpn
        '
        Me.LnkOpn.Location = New System.Drawing.Point(78, 4)
        Me.LnkOpn.Name = "LnkOpn"
        Me.LnkOpn.Size = New System.Drawing.Size(70, 24)
        Me.LnkOpn.Text = "Open"
        Me.LnkOpn.UseVisualStyleBackColor = True
        '
        'LnkNam
        '
        Me.LnkNam.Location = New System.Drawing.Point(4, 32)
        Me.LnkNam.Name = "LnkNam"
        Me.LnkNam.Size = New System.Drawing.Size(232, 20)
        Me.LnkNam.Text = "No Image Link"
        Me.LnkNam.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LnkNam.AutoEllipsis = True
        '
        'ImgBox
        '
        Me.ImgBox.Location = New System.Drawing.Point(4, 56)
        Me.ImgBox.Name = "ImgBox"
        Me.ImgBox.Size = New System.Drawing.Size(232, 200)
        Me.ImgBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ImgBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.Controls.Add(Me.LnkSel)
        Me.Controls.Add(Me.LnkOpn)
        Me.Controls.Add(Me.LnkNam)
        Me.Controls.Add(Me.ImgBox)
        '
        'ImgLinkInspect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(240, 260)
        Me.Name = "ImgLinkInspect"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LnkSel As System.Windows.Forms.Button
    Friend WithEvents LnkOpn As System.Windows.Forms.Button
    Friend WithEvents LnkNam As System.Windows.Forms.Label
    Friend WithEvents ImgBox As System.Windows.Forms.PictureBox
End Class
