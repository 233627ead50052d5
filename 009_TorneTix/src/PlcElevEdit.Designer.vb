<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlcElevEdit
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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.SelPol = New System.Windows.Forms.Button()
        Me.SelInf = New System.Windows.Forms.Label()
        Me.SetAbs = New System.Windows.Forms.RadioButton()
        Me.SetRel = New System.Windows.Forms.RadioButton()
        Me.ElvVal = New System.Windows.Forms.TextBox()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Frame1
        '
        Me.Frame1.Controls.Add(Me.SelPol)
        Me.Frame1.Controls.Add(Me.SelInf)
        Me.Frame1.Controls.Add(Me.SetAbs)
        Me.Frame1.Controls.Add(Me.SetRel)
        Me.Frame1.Controls.Add(Me.ElvVal)
        Me.Frame1.Location = New System.Drawing.Point(6, 6)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Size = New System.Drawing.Size(343, 104)
        Me.Frame1.TabIndex = 0
        Me.Frame1.TabStop = False
        Me.Frame1.Text = "Specifications"
        '
        'SelPol
        '
        Me.SelPol.Location = New System.Drawing.Point(10, 20)
        Me.SelPol.Name = "SelPol"
        Me.SelPol.Size = New System.Drawing.Size(112, 28)
        Me.SelPol.TabIndex = 1
        Me.SelPol.Text = "< Select Polylines"
        Me.SelPol.UseVisualStyleBackColor = True
        '
        'SelInf
        '
        Me.SelInf.AutoSize = True
        Me.SelInf.Location = New System.Drawing.Point(128, 26)
        Me.SelInf.Name = "SelInf"
        Me.SelInf.Size = New System.Drawing.Size(124, 13)
        Me.SelInf.TabIndex = 2
        Me.SelInf.Text = "(0) Objects Selected"
        '
        'SetAbs
        '
        Me.SetAbs.AutoSize = True
        Me.SetAbs.Location = New System.Drawing.Point(10, 56)
        Me.SetAbs.Name = "SetAbs"
        Me.SetAbs.Size = New System.Drawing.Size(124, 17)
        Me.SetAbs.TabIndex = 3
        Me.SetAbs.Text = "Set Elevation To:"
        Me.SetAbs.UseVisualStyleBackColor = True
        '
        'SetRel
        '
        Me.SetRel.AutoSize = True
        Me.SetRel.Location = New System.Drawing.Point(10, 78)
        Me.SetRel.Name = "SetRel"
        Me.SetRel.Size = New System.Drawing.Size(142, 17)
        Me.SetRel.TabIndex = 4
        Me.SetRel.Text = "Change Elevation By:"
        Me.SetRel.UseVisualStyleBackColor = True
        '
        'ElvVal
        '
        Me.ElvVal.Location = New System.Drawing.Point(160, 66)
        Me.ElvVal.Name = "ElvVal"
        Me.ElvVal.Size = New System.Drawing.Size(80, 20)
        Me.ElvVal.TabIndex = 5
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(99, 116)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 6
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(185, 116)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 7
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(271, 116)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 8
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PlcElevEdit
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(357, 150)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PlcElevEdit"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PolyContour Elevation Edit"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Frame1 As System.Windows.Forms.GroupBox
    Friend WithEvents SelPol As System.Windows.Forms.Button
    Friend WithEvents SelInf As System.Windows.Forms.Label
    Friend WithEvents SetAbs As System.Windows.Forms.RadioButton
    Friend WithEvents SetRel As System.Windows.Forms.RadioButton
    Friend WithEvents ElvVal As System.Windows.Forms.TextBox
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
