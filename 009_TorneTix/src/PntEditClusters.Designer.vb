<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntEditClusters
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
        Me.CluFnd = New System.Windows.Forms.Button()
        Me.DelOth = New System.Windows.Forms.CheckBox()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SrcFrm.SuspendLayout()
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SrcFrm
        '
        Me.SrcFrm.Controls.Add(Me.GrpLbl)
        Me.SrcFrm.Controls.Add(Me.GrpLst)
        Me.SrcFrm.Location = New System.Drawing.Point(6, 6)
        Me.SrcFrm.Name = "SrcFrm"
        Me.SrcFrm.Size = New System.Drawing.Size(408, 48)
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
        Me.GrpLst.Size = New System.Drawing.Size(286, 21)
        Me.GrpLst.TabIndex = 2
        '
        'TolLbl
        '
        Me.TolLbl.AutoSize = True
        Me.TolLbl.Location = New System.Drawing.Point(6, 62)
        Me.TolLbl.Name = "TolLbl"
        Me.TolLbl.Size = New System.Drawing.Size(106, 13)
        Me.TolLbl.TabIndex = 3
        Me.TolLbl.Text = "Cluster Distance:"
        '
        'TolVal
        '
        Me.TolVal.Location = New System.Drawing.Point(110, 58)
        Me.TolVal.Name = "TolVal"
        Me.TolVal.Size = New System.Drawing.Size(70, 20)
        Me.TolVal.TabIndex = 4
        '
        'CluFnd
        '
        Me.CluFnd.Location = New System.Drawing.Point(190, 56)
        Me.CluFnd.Name = "CluFnd"
        Me.CluFnd.Size = New System.Drawing.Size(100, 24)
        Me.CluFnd.TabIndex = 5
        Me.CluFnd.Text = "Find"
        Me.CluFnd.UseVisualStyleBackColor = True
        '
        'DelOth
        '
        Me.DelOth.AutoSize = True
        Me.DelOth.Location = New System.Drawing.Point(296, 60)
        Me.DelOth.Name = "DelOth"
        Me.DelOth.Size = New System.Drawing.Size(94, 17)
        Me.DelOth.TabIndex = 6
        Me.DelOth.Text = "Erase Others"
        Me.DelOth.UseVisualStyleBackColor = True
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.RowHeadersVisible = False
        Me.WrkGrd.ReadOnly = True
        Me.WrkGrd.Location = New System.Drawing.Point(6, 86)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.Size = New System.Drawing.Size(408, 274)
        Me.WrkGrd.TabIndex = 7
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(162, 366)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 8
        Me.Accept.Text = "Merge"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(248, 366)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 9
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(334, 366)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 10
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntEditClusters
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(420, 400)
        Me.Controls.Add(Me.SrcFrm)
        Me.Controls.Add(Me.TolLbl)
        Me.Controls.Add(Me.TolVal)
        Me.Controls.Add(Me.CluFnd)
        Me.Controls.Add(Me.DelOth)
        Me.Controls.Add(Me.WrkGrd)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.MinimumSize = New System.Drawing.Size(436, 439)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntEditClusters"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point Edit Clusters"
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).EndInit()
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
    Friend WithEvents CluFnd As System.Windows.Forms.Button
    Friend WithEvents DelOth As System.Windows.Forms.CheckBox
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
