<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntFileCompare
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
        Me.OneLbl = New System.Windows.Forms.Label()
        Me.OneFil = New System.Windows.Forms.TextBox()
        Me.OneSel = New System.Windows.Forms.Button()
        Me.TwoLbl = New System.Windows.Forms.Label()
        Me.TwoFil = New System.Windows.Forms.TextBox()
        Me.TwoSel = New System.Windows.Forms.Button()
        Me.TolLbl = New System.Windows.Forms.Label()
        Me.TolVal = New System.Windows.Forms.TextBox()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.SumLbl = New System.Windows.Forms.Label()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OneLbl
        '
        Me.OneLbl.AutoSize = True
        Me.OneLbl.Location = New System.Drawing.Point(6, 9)
        Me.OneLbl.Name = "OneLbl"
        Me.OneLbl.Size = New System.Drawing.Size(70, 13)
        Me.OneLbl.TabIndex = 0
        Me.OneLbl.Text = "First File:"
        '
        'OneFil
        '
        Me.OneFil.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OneFil.Location = New System.Drawing.Point(84, 6)
        Me.OneFil.Name = "OneFil"
        Me.OneFil.Size = New System.Drawing.Size(466, 20)
        Me.OneFil.TabIndex = 1
        '
        'OneSel
        '
        Me.OneSel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OneSel.Location = New System.Drawing.Point(556, 4)
        Me.OneSel.Name = "OneSel"
        Me.OneSel.Size = New System.Drawing.Size(38, 23)
        Me.OneSel.TabIndex = 2
        Me.OneSel.Text = "..."
        Me.OneSel.UseVisualStyleBackColor = True
        '
        'TwoLbl
        '
        Me.TwoLbl.AutoSize = True
        Me.TwoLbl.Location = New System.Drawing.Point(6, 35)
        Me.TwoLbl.Name = "TwoLbl"
        Me.TwoLbl.Size = New System.Drawing.Size(76, 13)
        Me.TwoLbl.TabIndex = 3
        Me.TwoLbl.Text = "Second File:"
        '
        'TwoFil
        '
        Me.TwoFil.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TwoFil.Location = New System.Drawing.Point(84, 32)
        Me.TwoFil.Name = "TwoFil"
        Me.TwoFil.Size = New System.Drawing.Size(466, 20)
        Me.TwoFil.TabIndex = 4
        '
        'TwoSel
        '
        Me.TwoSel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TwoSel.Location = New System.Drawing.Point(556, 30)
        Me.TwoSel.Name = "TwoSel"
        Me.TwoSel.Size = New System.Drawing.Size(38, 23)
        Me.TwoSel.TabIndex = 5
        Me.TwoSel.Text = "..."
        Me.TwoSel.UseVisualStyleBackColor = True
        '
        'TolLbl
        '
        Me.TolLbl.AutoSize = True
        Me.TolLbl.Location = New System.Drawing.Point(6, 61)
        Me.TolLbl.Name = "TolLbl"
        Me.TolLbl.Size = New System.Drawing.Size(64, 13)
        Me.TolLbl.TabIndex = 6
        Me.TolLbl.Text = "Tolerance:"
        '
        'TolVal
        '
        Me.TolVal.Location = New System.Drawing.Point(84, 58)
        Me.TolVal.Name = "TolVal"
        Me.TolVal.Size = New System.Drawing.Size(80, 20)
        Me.TolVal.TabIndex = 7
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.RowHeadersVisible = False
        Me.WrkGrd.ReadOnly = True
        Me.WrkGrd.Location = New System.Drawing.Point(6, 84)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.Size = New System.Drawing.Size(588, 294)
        Me.WrkGrd.TabIndex = 8
        '
        'SumLbl
        '
        Me.SumLbl.AutoSize = True
        Me.SumLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SumLbl.Location = New System.Drawing.Point(6, 392)
        Me.SumLbl.Name = "SumLbl"
        Me.SumLbl.Size = New System.Drawing.Size(4, 13)
        Me.SumLbl.TabIndex = 9
        Me.SumLbl.Text = ""
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(342, 386)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 10
        Me.Accept.Text = "Compare"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(428, 386)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 11
        Me.Cancel.Text = "Close"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(514, 386)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 12
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntFileCompare
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(600, 420)
        Me.Controls.Add(Me.OneLbl)
        Me.Controls.Add(Me.OneFil)
        Me.Controls.Add(Me.OneSel)
        Me.Controls.Add(Me.TwoLbl)
        Me.Controls.Add(Me.TwoFil)
        Me.Controls.Add(Me.TwoSel)
        Me.Controls.Add(Me.TolLbl)
        Me.Controls.Add(Me.TolVal)
        Me.Controls.Add(Me.WrkGrd)
        Me.Controls.Add(Me.SumLbl)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.MinimumSize = New System.Drawing.Size(616, 459)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntFileCompare"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point File Compare"
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OneLbl As System.Windows.Forms.Label
    Friend WithEvents OneFil As System.Windows.Forms.TextBox
    Friend WithEvents OneSel As System.Windows.Forms.Button
    Friend WithEvents TwoLbl As System.Windows.Forms.Label
    Friend WithEvents TwoFil As System.Windows.Forms.TextBox
    Friend WithEvents TwoSel As System.Windows.Forms.Button
    Friend WithEvents TolLbl As System.Windows.Forms.Label
    Friend WithEvents TolVal As System.Windows.Forms.TextBox
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents SumLbl As System.Windows.Forms.Label
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
