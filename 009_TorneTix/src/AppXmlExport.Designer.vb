<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppXmlExport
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
        Me.FilLbl = New System.Windows.Forms.Label()
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.PntTog = New System.Windows.Forms.CheckBox()
        Me.AliTog = New System.Windows.Forms.CheckBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'FilLbl
        '
        Me.FilLbl.Location = New System.Drawing.Point(8, 10)
        Me.FilLbl.Name = "FilLbl"
        Me.FilLbl.Size = New System.Drawing.Size(60, 21)
        Me.FilLbl.Text = "File"
        Me.FilLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FilNam
        '
        Me.FilNam.Location = New System.Drawing.Point(70, 10)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(226, 21)
        Me.FilNam.Text = ""
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(300, 9)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(32, 23)
        Me.FilSel.Text = ".."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'PntTog
        '
        Me.PntTog.Location = New System.Drawing.Point(70, 40)
        Me.PntTog.Name = "PntTog"
        Me.PntTog.Size = New System.Drawing.Size(200, 22)
        Me.PntTog.Text = "Points (CgPoints)"
        Me.PntTog.UseVisualStyleBackColor = True
        '
        'AliTog
        '
        Me.AliTog.Location = New System.Drawing.Point(70, 66)
        Me.AliTog.Name = "AliTog"
        Me.AliTog.Size = New System.Drawing.Size(200, 22)
        Me.AliTog.Text = "Alignments"
        Me.AliTog.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 118)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(190, 118)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(264, 118)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.FilLbl)
        Me.Controls.Add(Me.FilNam)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.PntTog)
        Me.Controls.Add(Me.AliTog)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'AppXmlExport
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(340, 150)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "LandXML Export"
        Me.Name = "AppXmlExport"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FilLbl As System.Windows.Forms.Label
    Friend WithEvents FilNam As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents PntTog As System.Windows.Forms.CheckBox
    Friend WithEvents AliTog As System.Windows.Forms.CheckBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
