<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurDataReport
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
        Me.SurNam = New System.Windows.Forms.ComboBox()
        Me.ExtSta = New System.Windows.Forms.CheckBox()
        Me.ResGrd = New System.Windows.Forms.DataGridView()
        Me._Field = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._Value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.CpyClp = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.ResGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Surface:"
        '
        'SurNam
        '
        Me.SurNam.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SurNam.Location = New System.Drawing.Point(80, 12)
        Me.SurNam.Name = "SurNam"
        Me.SurNam.Size = New System.Drawing.Size(200, 21)
        Me.SurNam.TabIndex = 0
        '
        'ExtSta
        '
        Me.ExtSta.AutoSize = True
        Me.ExtSta.Location = New System.Drawing.Point(292, 14)
        Me.ExtSta.Name = "ExtSta"
        Me.ExtSta.TabIndex = 1
        Me.ExtSta.Text = "Extended"
        '
        'ResGrd
        '
        Me.ResGrd.AllowUserToAddRows = False
        Me.ResGrd.AllowUserToDeleteRows = False
        Me.ResGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ResGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._Field, Me._Value})
        Me.ResGrd.Location = New System.Drawing.Point(12, 42)
        Me.ResGrd.Name = "ResGrd"
        Me.ResGrd.ReadOnly = True
        Me.ResGrd.RowHeadersVisible = False
        Me.ResGrd.Size = New System.Drawing.Size(380, 250)
        Me.ResGrd.TabIndex = 2
        '
        '_Field
        '
        Me._Field.HeaderText = "Field"
        Me._Field.Name = "_Field"
        Me._Field.Width = 170
        '
        '_Value
        '
        Me._Value.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me._Value.HeaderText = "Value"
        Me._Value.Name = "_Value"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 305)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Report:"
        '
        'FilNam
        '
        Me.FilNam.Location = New System.Drawing.Point(80, 302)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(280, 20)
        Me.FilNam.TabIndex = 3
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(364, 300)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(28, 23)
        Me.FilSel.TabIndex = 4
        Me.FilSel.Text = "..."
        '
        'CpyClp
        '
        Me.CpyClp.Location = New System.Drawing.Point(12, 335)
        Me.CpyClp.Name = "CpyClp"
        Me.CpyClp.Size = New System.Drawing.Size(75, 25)
        Me.CpyClp.TabIndex = 5
        Me.CpyClp.Text = "Copy"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(155, 335)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 6
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(236, 335)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 7
        Me.Cancel.Text = "Cancel"
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(317, 335)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 8
        Me.Accept.Text = "Save"
        '
        'SurDataReport
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(404, 372)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SurNam)
        Me.Controls.Add(Me.ExtSta)
        Me.Controls.Add(Me.ResGrd)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.FilNam)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.CpyClp)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SurDataReport"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Surface Data Report"
        CType(Me.ResGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SurNam As System.Windows.Forms.ComboBox
    Friend WithEvents ExtSta As System.Windows.Forms.CheckBox
    Friend WithEvents ResGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _Field As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _Value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents FilNam As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents CpyClp As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
