<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapImport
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
        Me.FilLst = New System.Windows.Forms.ListBox()
        Me.FilAdd = New System.Windows.Forms.Button()
        Me.FilDel = New System.Windows.Forms.Button()
        Me.LayFil = New System.Windows.Forms.RadioButton()
        Me.LayCur = New System.Windows.Forms.RadioButton()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'FilLbl
        '
        Me.FilLbl.Location = New System.Drawing.Point(8, 6)
        Me.FilLbl.Name = "FilLbl"
        Me.FilLbl.Size = New System.Drawing.Size(200, 20)
        Me.FilLbl.Text = "Map Files"
        Me.FilLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FilLst
        '
        Me.FilLst.Location = New System.Drawing.Point(8, 28)
        Me.FilLst.Name = "FilLst"
        Me.FilLst.Size = New System.Drawing.Size(280, 150)
        Me.FilLst.HorizontalScrollbar = True
        '
        'FilAdd
        '
        Me.FilAdd.Location = New System.Drawing.Point(294, 28)
        Me.FilAdd.Name = "FilAdd"
        Me.FilAdd.Size = New System.Drawing.Size(58, 26)
        Me.FilAdd.Text = "Add"
        Me.FilAdd.UseVisualStyleBackColor = True
        '
        'FilDel
        '
        Me.FilDel.Location = New System.Drawing.Point(294, 58)
        Me.FilDel.Name = "FilDel"
        Me.FilDel.Size = New System.Drawing.Size(58, 26)
        Me.FilDel.Text = "Remove"
        Me.FilDel.UseVisualStyleBackColor = True
        '
        'LayFil
        '
        Me.LayFil.Location = New System.Drawing.Point(8, 184)
        Me.LayFil.Name = "LayFil"
        Me.LayFil.Size = New System.Drawing.Size(160, 22)
        Me.LayFil.Text = "Layer Per File"
        Me.LayFil.UseVisualStyleBackColor = True
        '
        'LayCur
        '
        Me.LayCur.Location = New System.Drawing.Point(170, 184)
        Me.LayCur.Name = "LayCur"
        Me.LayCur.Size = New System.Drawing.Size(160, 22)
        Me.LayCur.Text = "Current Layer"
        Me.LayCur.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 218)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(210, 218)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(284, 218)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.FilLbl)
        Me.Controls.Add(Me.FilLst)
        Me.Controls.Add(Me.FilAdd)
        Me.Controls.Add(Me.FilDel)
        Me.Controls.Add(Me.LayFil)
        Me.Controls.Add(Me.LayCur)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'MapImport
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 250)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Map Import"
        Me.Name = "MapImport"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FilLbl As System.Windows.Forms.Label
    Friend WithEvents FilLst As System.Windows.Forms.ListBox
    Friend WithEvents FilAdd As System.Windows.Forms.Button
    Friend WithEvents FilDel As System.Windows.Forms.Button
    Friend WithEvents LayFil As System.Windows.Forms.RadioButton
    Friend WithEvents LayCur As System.Windows.Forms.RadioButton
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
