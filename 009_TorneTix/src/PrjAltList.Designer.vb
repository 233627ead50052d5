<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrjAltList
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
        Me.SysNam = New System.Windows.Forms.TextBox()
        Me.SrcSel = New System.Windows.Forms.Button()
        Me.SysDes = New System.Windows.Forms.TextBox()
        Me.PntGrd = New System.Windows.Forms.DataGridView()
        Me._PntIdn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._PntNor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._PntEas = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._AltNor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._AltEas = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PikPnt = New System.Windows.Forms.Button()
        Me.LstClr = New System.Windows.Forms.Button()
        Me.CpyClp = New System.Windows.Forms.Button()
        Me.SavFil = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.PntGrd, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.Label2.Text = "Alternate:"
        '
        'SysNam
        '
        Me.SysNam.Location = New System.Drawing.Point(90, 40)
        Me.SysNam.Name = "SysNam"
        Me.SysNam.Size = New System.Drawing.Size(120, 20)
        Me.SysNam.TabIndex = 1
        Me.SysNam.ReadOnly = True
        '
        'SrcSel
        '
        Me.SrcSel.Location = New System.Drawing.Point(216, 38)
        Me.SrcSel.Name = "SrcSel"
        Me.SrcSel.Size = New System.Drawing.Size(32, 24)
        Me.SrcSel.TabIndex = 2
        Me.SrcSel.Text = "..."
        '
        'SysDes
        '
        Me.SysDes.Location = New System.Drawing.Point(254, 40)
        Me.SysDes.Name = "SysDes"
        Me.SysDes.Size = New System.Drawing.Size(238, 20)
        Me.SysDes.TabIndex = 3
        Me.SysDes.ReadOnly = True
        '
        'PntGrd
        '
        Me.PntGrd.AllowUserToAddRows = False
        Me.PntGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.PntGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._PntIdn, Me._PntNor, Me._PntEas, Me._AltNor, Me._AltEas})
        Me.PntGrd.RowHeadersVisible = False
        Me.PntGrd.Location = New System.Drawing.Point(12, 70)
        Me.PntGrd.Name = "PntGrd"
        Me.PntGrd.Size = New System.Drawing.Size(480, 210)
        Me.PntGrd.TabIndex = 4
        Me.PntGrd.ReadOnly = True
        '
        '_PntIdn
        '
        Me._PntIdn.HeaderText = "Id"
        Me._PntIdn.Name = "_PntIdn"
        Me._PntIdn.Width = 40
        '
        '_PntNor
        '
        Me._PntNor.HeaderText = "North"
        Me._PntNor.Name = "_PntNor"
        Me._PntNor.Width = 105
        '
        '_PntEas
        '
        Me._PntEas.HeaderText = "East"
        Me._PntEas.Name = "_PntEas"
        Me._PntEas.Width = 105
        '
        '_AltNor
        '
        Me._AltNor.HeaderText = "Alt North"
        Me._AltNor.Name = "_AltNor"
        Me._AltNor.Width = 110
        '
        '_AltEas
        '
        Me._AltEas.HeaderText = "Alt East"
        Me._AltEas.Name = "_AltEas"
        Me._AltEas.Width = 110
        '
        'PikPnt
        '
        Me.PikPnt.Location = New System.Drawing.Point(12, 288)
        Me.PikPnt.Name = "PikPnt"
        Me.PikPnt.Size = New System.Drawing.Size(75, 24)
        Me.PikPnt.TabIndex = 5
        Me.PikPnt.Text = "Pick"
        '
        'LstClr
        '
        Me.LstClr.Location = New System.Drawing.Point(93, 288)
        Me.LstClr.Name = "LstClr"
        Me.LstClr.Size = New System.Drawing.Size(75, 24)
        Me.LstClr.TabIndex = 6
        Me.LstClr.Text = "Clear"
        '
        'CpyClp
        '
        Me.CpyClp.Location = New System.Drawing.Point(174, 288)
        Me.CpyClp.Name = "CpyClp"
        Me.CpyClp.Size = New System.Drawing.Size(75, 24)
        Me.CpyClp.TabIndex = 7
        Me.CpyClp.Text = "Copy"
        '
        'SavFil
        '
        Me.SavFil.Location = New System.Drawing.Point(255, 288)
        Me.SavFil.Name = "SavFil"
        Me.SavFil.Size = New System.Drawing.Size(75, 24)
        Me.SavFil.TabIndex = 8
        Me.SavFil.Text = "Save"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(261, 326)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 9
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(342, 326)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 10
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(423, 326)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 11
        Me.Accept.Text = "OK"
        '
        'PrjAltList
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(504, 360)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DwgSys)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SysNam)
        Me.Controls.Add(Me.SrcSel)
        Me.Controls.Add(Me.SysDes)
        Me.Controls.Add(Me.PntGrd)
        Me.Controls.Add(Me.PikPnt)
        Me.Controls.Add(Me.LstClr)
        Me.Controls.Add(Me.CpyClp)
        Me.Controls.Add(Me.SavFil)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrjAltList"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Alternate Coordinate List"
        CType(Me.PntGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DwgSys As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SysNam As System.Windows.Forms.TextBox
    Friend WithEvents SrcSel As System.Windows.Forms.Button
    Friend WithEvents SysDes As System.Windows.Forms.TextBox
    Friend WithEvents PntGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _PntIdn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _PntNor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _PntEas As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _AltNor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _AltEas As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PikPnt As System.Windows.Forms.Button
    Friend WithEvents LstClr As System.Windows.Forms.Button
    Friend WithEvents CpyClp As System.Windows.Forms.Button
    Friend WithEvents SavFil As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
