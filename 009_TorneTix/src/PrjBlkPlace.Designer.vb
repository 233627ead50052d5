<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrjBlkPlace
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SysNam = New System.Windows.Forms.TextBox()
        Me.SrcSel = New System.Windows.Forms.Button()
        Me.SysDes = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BlkNam = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.DrwLay = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DrwScl = New System.Windows.Forms.TextBox()
        Me.CrdGrd = New System.Windows.Forms.DataGridView()
        Me._CrdNor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._CrdEas = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._CrdElv = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.CrdGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "System:"
        '
        'SysNam
        '
        Me.SysNam.Location = New System.Drawing.Point(90, 12)
        Me.SysNam.Name = "SysNam"
        Me.SysNam.Size = New System.Drawing.Size(120, 20)
        Me.SysNam.TabIndex = 0
        Me.SysNam.ReadOnly = True
        '
        'SrcSel
        '
        Me.SrcSel.Location = New System.Drawing.Point(216, 10)
        Me.SrcSel.Name = "SrcSel"
        Me.SrcSel.Size = New System.Drawing.Size(32, 24)
        Me.SrcSel.TabIndex = 1
        Me.SrcSel.Text = "..."
        '
        'SysDes
        '
        Me.SysDes.Location = New System.Drawing.Point(254, 12)
        Me.SysDes.Name = "SysDes"
        Me.SysDes.Size = New System.Drawing.Size(158, 20)
        Me.SysDes.TabIndex = 2
        Me.SysDes.ReadOnly = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Block:"
        '
        'BlkNam
        '
        Me.BlkNam.Location = New System.Drawing.Point(90, 40)
        Me.BlkNam.Name = "BlkNam"
        Me.BlkNam.Size = New System.Drawing.Size(200, 21)
        Me.BlkNam.TabIndex = 3
        Me.BlkNam.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Layer:"
        '
        'DrwLay
        '
        Me.DrwLay.Location = New System.Drawing.Point(90, 68)
        Me.DrwLay.Name = "DrwLay"
        Me.DrwLay.Size = New System.Drawing.Size(160, 21)
        Me.DrwLay.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(260, 71)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Scale:"
        '
        'DrwScl
        '
        Me.DrwScl.Location = New System.Drawing.Point(300, 68)
        Me.DrwScl.Name = "DrwScl"
        Me.DrwScl.Size = New System.Drawing.Size(60, 20)
        Me.DrwScl.TabIndex = 5
        '
        'CrdGrd
        '
        Me.CrdGrd.AllowUserToAddRows = False
        Me.CrdGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.CrdGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._CrdNor, Me._CrdEas, Me._CrdElv})
        Me.CrdGrd.RowHeadersVisible = False
        Me.CrdGrd.Location = New System.Drawing.Point(12, 98)
        Me.CrdGrd.Name = "CrdGrd"
        Me.CrdGrd.Size = New System.Drawing.Size(400, 230)
        Me.CrdGrd.TabIndex = 6
        Me.CrdGrd.AllowUserToAddRows = True
        '
        '_CrdNor
        '
        Me._CrdNor.HeaderText = "North/Latitude"
        Me._CrdNor.Name = "_CrdNor"
        Me._CrdNor.Width = 130
        '
        '_CrdEas
        '
        Me._CrdEas.HeaderText = "East/Longitude"
        Me._CrdEas.Name = "_CrdEas"
        Me._CrdEas.Width = 130
        '
        '_CrdElv
        '
        Me._CrdElv.HeaderText = "Elevation"
        Me._CrdElv.Name = "_CrdElv"
        Me._CrdElv.Width = 100
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(181, 346)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 7
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(262, 346)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(343, 346)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 9
        Me.Accept.Text = "OK"
        '
        'PrjBlkPlace
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 380)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SysNam)
        Me.Controls.Add(Me.SrcSel)
        Me.Controls.Add(Me.SysDes)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BlkNam)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DrwLay)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.DrwScl)
        Me.Controls.Add(Me.CrdGrd)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrjBlkPlace"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Block Placement"
        CType(Me.CrdGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SysNam As System.Windows.Forms.TextBox
    Friend WithEvents SrcSel As System.Windows.Forms.Button
    Friend WithEvents SysDes As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BlkNam As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents DrwLay As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents DrwScl As System.Windows.Forms.TextBox
    Friend WithEvents CrdGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _CrdNor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _CrdEas As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _CrdElv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
