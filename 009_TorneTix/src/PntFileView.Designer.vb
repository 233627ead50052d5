<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntFileView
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
        Me.FilLbl = New System.Windows.Forms.Label()
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.CntLbl = New System.Windows.Forms.Label()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FilLbl
        '
        Me.FilLbl.AutoSize = True
        Me.FilLbl.Location = New System.Drawing.Point(6, 9)
        Me.FilLbl.Name = "FilLbl"
        Me.FilLbl.Size = New System.Drawing.Size(70, 13)
        Me.FilLbl.TabIndex = 0
        Me.FilLbl.Text = "Point File:"
        '
        'FilNam
        '
        Me.FilNam.ReadOnly = True
        Me.FilNam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilNam.Location = New System.Drawing.Point(72, 6)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(440, 20)
        Me.FilNam.TabIndex = 1
        '
        'FilSel
        '
        Me.FilSel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilSel.Location = New System.Drawing.Point(516, 4)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(38, 23)
        Me.FilSel.TabIndex = 2
        Me.FilSel.Text = "..."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.RowHeadersVisible = False
        Me.WrkGrd.ReadOnly = True
        Me.WrkGrd.Location = New System.Drawing.Point(6, 32)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.Size = New System.Drawing.Size(548, 306)
        Me.WrkGrd.TabIndex = 3
        '
        'CntLbl
        '
        Me.CntLbl.AutoSize = True
        Me.CntLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CntLbl.Location = New System.Drawing.Point(6, 352)
        Me.CntLbl.Name = "CntLbl"
        Me.CntLbl.Size = New System.Drawing.Size(64, 13)
        Me.CntLbl.TabIndex = 4
        Me.CntLbl.Text = "(0) Points"
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(388, 346)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 5
        Me.Cancel.Text = "Close"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(474, 346)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 6
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntFileView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(560, 380)
        Me.Controls.Add(Me.FilLbl)
        Me.Controls.Add(Me.FilNam)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.WrkGrd)
        Me.Controls.Add(Me.CntLbl)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.MinimumSize = New System.Drawing.Size(576, 419)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntFileView"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point File View"
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FilLbl As System.Windows.Forms.Label
    Friend WithEvents FilNam As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents CntLbl As System.Windows.Forms.Label
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
