<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurManager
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
        Me.SurFrm = New System.Windows.Forms.GroupBox()
        Me.SurGrd = New System.Windows.Forms.DataGridView()
        Me._SurNam = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._SurTyp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._SurSto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._SurPts = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.NewNam = New System.Windows.Forms.TextBox()
        Me.SurRen = New System.Windows.Forms.Button()
        Me.SurDel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.SurImp = New System.Windows.Forms.Button()
        Me.SurExp = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.SurGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SurFrm
        '
        Me.SurFrm.Location = New System.Drawing.Point(12, 8)
        Me.SurFrm.Name = "SurFrm"
        Me.SurFrm.Size = New System.Drawing.Size(400, 250)
        Me.SurFrm.TabIndex = 0
        Me.SurFrm.Text = "Surfaces"
        '
        'SurGrd
        '
        Me.SurGrd.AllowUserToAddRows = False
        Me.SurGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SurGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._SurNam, Me._SurTyp, Me._SurSto, Me._SurPts})
        Me.SurGrd.RowHeadersVisible = False
        Me.SurGrd.Location = New System.Drawing.Point(20, 26)
        Me.SurGrd.Name = "SurGrd"
        Me.SurGrd.Size = New System.Drawing.Size(384, 190)
        Me.SurGrd.TabIndex = 1
        Me.SurGrd.ReadOnly = True
        Me.SurGrd.AllowUserToDeleteRows = False
        Me.SurGrd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        '_SurNam
        '
        Me._SurNam.HeaderText = "Name"
        Me._SurNam.Name = "_SurNam"
        Me._SurNam.Width = 150
        '
        '_SurTyp
        '
        Me._SurTyp.HeaderText = "Type"
        Me._SurTyp.Name = "_SurTyp"
        Me._SurTyp.Width = 60
        '
        '_SurSto
        '
        Me._SurSto.HeaderText = "Storage"
        Me._SurSto.Name = "_SurSto"
        Me._SurSto.Width = 60
        '
        '_SurPts
        '
        Me._SurPts.HeaderText = "Points"
        Me._SurPts.Name = "_SurPts"
        Me._SurPts.Width = 90
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 228)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Name:"
        '
        'NewNam
        '
        Me.NewNam.Location = New System.Drawing.Point(70, 225)
        Me.NewNam.Name = "NewNam"
        Me.NewNam.Size = New System.Drawing.Size(160, 20)
        Me.NewNam.TabIndex = 2
        '
        'SurRen
        '
        Me.SurRen.Location = New System.Drawing.Point(236, 223)
        Me.SurRen.Name = "SurRen"
        Me.SurRen.Size = New System.Drawing.Size(80, 24)
        Me.SurRen.TabIndex = 3
        Me.SurRen.Text = "Rename"
        '
        'SurDel
        '
        Me.SurDel.Location = New System.Drawing.Point(322, 223)
        Me.SurDel.Name = "SurDel"
        Me.SurDel.Size = New System.Drawing.Size(80, 24)
        Me.SurDel.TabIndex = 4
        Me.SurDel.Text = "Remove"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 272)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "File:"
        '
        'FilNam
        '
        Me.FilNam.Location = New System.Drawing.Point(70, 269)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(300, 20)
        Me.FilNam.TabIndex = 5
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(376, 267)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(36, 24)
        Me.FilSel.TabIndex = 6
        Me.FilSel.Text = "..."
        '
        'SurImp
        '
        Me.SurImp.Location = New System.Drawing.Point(236, 297)
        Me.SurImp.Name = "SurImp"
        Me.SurImp.Size = New System.Drawing.Size(80, 24)
        Me.SurImp.TabIndex = 7
        Me.SurImp.Text = "Import"
        '
        'SurExp
        '
        Me.SurExp.Location = New System.Drawing.Point(322, 297)
        Me.SurExp.Name = "SurExp"
        Me.SurExp.Size = New System.Drawing.Size(80, 24)
        Me.SurExp.TabIndex = 8
        Me.SurExp.Text = "Export"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(181, 340)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 9
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(262, 340)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 10
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(343, 340)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 11
        Me.Accept.Text = "OK"
        '
        'SurManager
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 380)
        Me.Controls.Add(Me.SurGrd)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.NewNam)
        Me.Controls.Add(Me.SurRen)
        Me.Controls.Add(Me.SurDel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.FilNam)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.SurImp)
        Me.Controls.Add(Me.SurExp)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.SurFrm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SurManager"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Surface Manager"
        CType(Me.SurGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SurFrm As System.Windows.Forms.GroupBox
    Friend WithEvents SurGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _SurNam As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _SurTyp As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _SurSto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _SurPts As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NewNam As System.Windows.Forms.TextBox
    Friend WithEvents SurRen As System.Windows.Forms.Button
    Friend WithEvents SurDel As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents FilNam As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents SurImp As System.Windows.Forms.Button
    Friend WithEvents SurExp As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
