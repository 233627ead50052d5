<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntEditSpread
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
        Me.SrcFrm = New System.Windows.Forms.GroupBox()
        Me.GrpLbl = New System.Windows.Forms.Label()
        Me.GrpLst = New System.Windows.Forms.ComboBox()
        Me.TolLbl = New System.Windows.Forms.Label()
        Me.TolVal = New System.Windows.Forms.TextBox()
        Me.SprLbl = New System.Windows.Forms.Label()
        Me.SprDis = New System.Windows.Forms.TextBox()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SrcFrm.SuspendLayout()
        Me.SuspendLayout()
        '
        'SrcFrm
        '
        Me.SrcFrm.Controls.Add(Me.GrpLbl)
        Me.SrcFrm.Controls.Add(Me.GrpLst)
        Me.SrcFrm.Location = New System.Drawing.Point(6, 6)
        Me.SrcFrm.Name = "SrcFrm"
        Me.SrcFrm.Size = New System.Drawing.Size(348, 48)
        Me.SrcFrm.TabIndex = 0
        Me.SrcFrm.TabStop = False
        Me.SrcFrm.Text = "Points"
        '
        'GrpLbl
        '
        Me.GrpLbl.AutoSize = True
        Me.GrpLbl.Location = New System.Drawing.Point(10, 22)
        Me.GrpLbl.Name = "GrpLbl"
        Me.GrpLbl.Size = New System.Drawing.Size(76, 13)
        Me.GrpLbl.TabIndex = 1
        Me.GrpLbl.Text = "Point Group:"
        '
        'GrpLst
        '
        Me.GrpLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GrpLst.FormattingEnabled = True
        Me.GrpLst.Location = New System.Drawing.Point(110, 18)
        Me.GrpLst.Name = "GrpLst"
        Me.GrpLst.Size = New System.Drawing.Size(226, 21)
        Me.GrpLst.TabIndex = 2
        '
        'TolLbl
        '
        Me.TolLbl.AutoSize = True
        Me.TolLbl.Location = New System.Drawing.Point(10, 64)
        Me.TolLbl.Name = "TolLbl"
        Me.TolLbl.Size = New System.Drawing.Size(112, 13)
        Me.TolLbl.TabIndex = 3
        Me.TolLbl.Text = "Coincident Within:"
        '
        'TolVal
        '
        Me.TolVal.Location = New System.Drawing.Point(120, 60)
        Me.TolVal.Name = "TolVal"
        Me.TolVal.Size = New System.Drawing.Size(70, 20)
        Me.TolVal.TabIndex = 4
        '
        'SprLbl
        '
        Me.SprLbl.AutoSize = True
        Me.SprLbl.Location = New System.Drawing.Point(10, 90)
        Me.SprLbl.Name = "SprLbl"
        Me.SprLbl.Size = New System.Drawing.Size(100, 13)
        Me.SprLbl.TabIndex = 5
        Me.SprLbl.Text = "Spread Distance:"
        '
        'SprDis
        '
        Me.SprDis.Location = New System.Drawing.Point(120, 86)
        Me.SprDis.Name = "SprDis"
        Me.SprDis.Size = New System.Drawing.Size(70, 20)
        Me.SprDis.TabIndex = 6
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(102, 114)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 7
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(188, 114)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(274, 114)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 9
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntEditSpread
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(360, 148)
        Me.Controls.Add(Me.SrcFrm)
        Me.Controls.Add(Me.TolLbl)
        Me.Controls.Add(Me.TolVal)
        Me.Controls.Add(Me.SprLbl)
        Me.Controls.Add(Me.SprDis)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntEditSpread"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point Edit Spread"
        Me.SrcFrm.ResumeLayout(False)
        Me.SrcFrm.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SrcFrm As System.Windows.Forms.GroupBox
    Friend WithEvents GrpLbl As System.Windows.Forms.Label
    Friend WithEvents GrpLst As System.Windows.Forms.ComboBox
    Friend WithEvents TolLbl As System.Windows.Forms.Label
    Friend WithEvents TolVal As System.Windows.Forms.TextBox
    Friend WithEvents SprLbl As System.Windows.Forms.Label
    Friend WithEvents SprDis As System.Windows.Forms.TextBox
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
