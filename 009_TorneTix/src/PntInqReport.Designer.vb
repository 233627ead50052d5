<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntInqReport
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
        Me.NumLbl = New System.Windows.Forms.Label()
        Me.NumRng = New System.Windows.Forms.TextBox()
        Me.RepGen = New System.Windows.Forms.Button()
        Me.SumLbl = New System.Windows.Forms.Label()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.OutFrm = New System.Windows.Forms.GroupBox()
        Me.OutFil = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SrcFrm.SuspendLayout()
        Me.OutFrm.SuspendLayout()
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SrcFrm
        '
        Me.SrcFrm.Controls.Add(Me.GrpLbl)
        Me.SrcFrm.Controls.Add(Me.GrpLst)
        Me.SrcFrm.Controls.Add(Me.NumLbl)
        Me.SrcFrm.Controls.Add(Me.NumRng)
        Me.SrcFrm.Location = New System.Drawing.Point(6, 6)
        Me.SrcFrm.Name = "SrcFrm"
        Me.SrcFrm.Size = New System.Drawing.Size(588, 76)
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
        Me.GrpLst.Size = New System.Drawing.Size(466, 21)
        Me.GrpLst.TabIndex = 2
        '
        'NumLbl
        '
        Me.NumLbl.AutoSize = True
        Me.NumLbl.Location = New System.Drawing.Point(10, 50)
        Me.NumLbl.Name = "NumLbl"
        Me.NumLbl.Size = New System.Drawing.Size(82, 13)
        Me.NumLbl.TabIndex = 3
        Me.NumLbl.Text = "Number Range:"
        '
        'NumRng
        '
        Me.NumRng.Location = New System.Drawing.Point(110, 46)
        Me.NumRng.Name = "NumRng"
        Me.NumRng.Size = New System.Drawing.Size(466, 20)
        Me.NumRng.TabIndex = 4
        '
        'RepGen
        '
        Me.RepGen.Location = New System.Drawing.Point(6, 86)
        Me.RepGen.Name = "RepGen"
        Me.RepGen.Size = New System.Drawing.Size(100, 26)
        Me.RepGen.TabIndex = 5
        Me.RepGen.Text = "Report"
        Me.RepGen.UseVisualStyleBackColor = True
        '
        'SumLbl
        '
        Me.SumLbl.AutoSize = True
        Me.SumLbl.Location = New System.Drawing.Point(112, 92)
        Me.SumLbl.Name = "SumLbl"
        Me.SumLbl.Size = New System.Drawing.Size(4, 13)
        Me.SumLbl.TabIndex = 6
        Me.SumLbl.Text = ""
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.RowHeadersVisible = False
        Me.WrkGrd.ReadOnly = True
        Me.WrkGrd.Location = New System.Drawing.Point(6, 116)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.Size = New System.Drawing.Size(588, 214)
        Me.WrkGrd.TabIndex = 7
        '
        'OutFrm
        '
        Me.OutFrm.Controls.Add(Me.OutFil)
        Me.OutFrm.Controls.Add(Me.FilSel)
        Me.OutFrm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OutFrm.Location = New System.Drawing.Point(6, 334)
        Me.OutFrm.Name = "OutFrm"
        Me.OutFrm.Size = New System.Drawing.Size(588, 48)
        Me.OutFrm.TabIndex = 8
        Me.OutFrm.TabStop = False
        Me.OutFrm.Text = "Report File"
        '
        'OutFil
        '
        Me.OutFil.Location = New System.Drawing.Point(10, 18)
        Me.OutFil.Name = "OutFil"
        Me.OutFil.Size = New System.Drawing.Size(530, 20)
        Me.OutFil.TabIndex = 9
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(544, 16)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(32, 23)
        Me.FilSel.TabIndex = 10
        Me.FilSel.Text = "..."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(342, 386)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 11
        Me.Accept.Text = "Save"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(428, 386)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 12
        Me.Cancel.Text = "Close"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(514, 386)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 13
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntInqReport
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(600, 420)
        Me.Controls.Add(Me.SrcFrm)
        Me.Controls.Add(Me.RepGen)
        Me.Controls.Add(Me.SumLbl)
        Me.Controls.Add(Me.WrkGrd)
        Me.Controls.Add(Me.OutFrm)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.MinimumSize = New System.Drawing.Size(616, 459)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntInqReport"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point Inquiry Report"
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SrcFrm.ResumeLayout(False)
        Me.SrcFrm.PerformLayout()
        Me.OutFrm.ResumeLayout(False)
        Me.OutFrm.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SrcFrm As System.Windows.Forms.GroupBox
    Friend WithEvents GrpLbl As System.Windows.Forms.Label
    Friend WithEvents GrpLst As System.Windows.Forms.ComboBox
    Friend WithEvents NumLbl As System.Windows.Forms.Label
    Friend WithEvents NumRng As System.Windows.Forms.TextBox
    Friend WithEvents RepGen As System.Windows.Forms.Button
    Friend WithEvents SumLbl As System.Windows.Forms.Label
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents OutFrm As System.Windows.Forms.GroupBox
    Friend WithEvents OutFil As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
