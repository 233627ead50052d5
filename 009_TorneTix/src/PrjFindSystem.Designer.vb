<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrjFindSystem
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
        Me.DwgSys = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PntNor = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PntEas = New System.Windows.Forms.TextBox()
        Me.PikPnt = New System.Windows.Forms.Button()
        Me.SysFnd = New System.Windows.Forms.Button()
        Me.SysFrm = New System.Windows.Forms.GroupBox()
        Me.SysGrd = New System.Windows.Forms.DataGridView()
        Me._SysNam = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._SysDes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.SysGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Drawing:"
        '
        'DwgSys
        '
        Me.DwgSys.Location = New System.Drawing.Point(90, 12)
        Me.DwgSys.Name = "DwgSys"
        Me.DwgSys.Size = New System.Drawing.Size(120, 20)
        Me.DwgSys.TabIndex = 0
        Me.DwgSys.ReadOnly = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "North:"
        '
        'PntNor
        '
        Me.PntNor.Location = New System.Drawing.Point(90, 40)
        Me.PntNor.Name = "PntNor"
        Me.PntNor.Size = New System.Drawing.Size(110, 20)
        Me.PntNor.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(210, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "East:"
        '
        'PntEas
        '
        Me.PntEas.Location = New System.Drawing.Point(250, 40)
        Me.PntEas.Name = "PntEas"
        Me.PntEas.Size = New System.Drawing.Size(110, 20)
        Me.PntEas.TabIndex = 2
        '
        'PikPnt
        '
        Me.PikPnt.Location = New System.Drawing.Point(366, 38)
        Me.PikPnt.Name = "PikPnt"
        Me.PikPnt.Size = New System.Drawing.Size(46, 24)
        Me.PikPnt.TabIndex = 3
        Me.PikPnt.Text = "Pick"
        '
        'SysFnd
        '
        Me.SysFnd.Location = New System.Drawing.Point(12, 66)
        Me.SysFnd.Name = "SysFnd"
        Me.SysFnd.Size = New System.Drawing.Size(75, 24)
        Me.SysFnd.TabIndex = 4
        Me.SysFnd.Text = "Find"
        '
        'SysFrm
        '
        Me.SysFrm.Location = New System.Drawing.Point(12, 94)
        Me.SysFrm.Name = "SysFrm"
        Me.SysFrm.Size = New System.Drawing.Size(400, 220)
        Me.SysFrm.TabIndex = 5
        Me.SysFrm.Text = "Systems"
        '
        'SysGrd
        '
        Me.SysGrd.AllowUserToAddRows = False
        Me.SysGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SysGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._SysNam, Me._SysDes})
        Me.SysGrd.RowHeadersVisible = False
        Me.SysGrd.Location = New System.Drawing.Point(24, 112)
        Me.SysGrd.Name = "SysGrd"
        Me.SysGrd.Size = New System.Drawing.Size(376, 192)
        Me.SysGrd.TabIndex = 6
        Me.SysGrd.ReadOnly = True
        Me.SysGrd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.SysGrd.MultiSelect = False
        '
        '_SysNam
        '
        Me._SysNam.HeaderText = "System"
        Me._SysNam.Name = "_SysNam"
        Me._SysNam.Width = 120
        '
        '_SysDes
        '
        Me._SysDes.HeaderText = "Description"
        Me._SysDes.Name = "_SysDes"
        Me._SysDes.Width = 240
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(181, 326)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 7
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(262, 326)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(343, 326)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 9
        Me.Accept.Text = "OK"
        '
        'PrjFindSystem
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 360)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DwgSys)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.PntNor)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PntEas)
        Me.Controls.Add(Me.PikPnt)
        Me.Controls.Add(Me.SysFnd)
        Me.Controls.Add(Me.SysGrd)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.SysFrm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrjFindSystem"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Find Coordinate System"
        CType(Me.SysGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DwgSys As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PntNor As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PntEas As System.Windows.Forms.TextBox
    Friend WithEvents PikPnt As System.Windows.Forms.Button
    Friend WithEvents SysFnd As System.Windows.Forms.Button
    Friend WithEvents SysFrm As System.Windows.Forms.GroupBox
    Friend WithEvents SysGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _SysNam As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _SysDes As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
