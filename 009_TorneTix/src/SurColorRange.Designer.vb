<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurColorRange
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
        Me.Label2 = New System.Windows.Forms.Label()
        Me.MinElv = New System.Windows.Forms.TextBox()
        Me.MaxElv = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NumRng = New System.Windows.Forms.NumericUpDown()
        Me.RngGen = New System.Windows.Forms.Button()
        Me.RngGrd = New System.Windows.Forms.DataGridView()
        Me._RngBeg = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._RngEnd = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._RngCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DrwLay = New System.Windows.Forms.ComboBox()
        Me.DelOld = New System.Windows.Forms.CheckBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.NumRng, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RngGrd, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.SurNam.Location = New System.Drawing.Point(90, 12)
        Me.SurNam.Name = "SurNam"
        Me.SurNam.Size = New System.Drawing.Size(242, 21)
        Me.SurNam.TabIndex = 0
        Me.SurNam.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Elevations:"
        '
        'MinElv
        '
        Me.MinElv.Location = New System.Drawing.Point(90, 40)
        Me.MinElv.Name = "MinElv"
        Me.MinElv.Size = New System.Drawing.Size(80, 20)
        Me.MinElv.TabIndex = 1
        Me.MinElv.ReadOnly = True
        '
        'MaxElv
        '
        Me.MaxElv.Location = New System.Drawing.Point(176, 40)
        Me.MaxElv.Name = "MaxElv"
        Me.MaxElv.Size = New System.Drawing.Size(80, 20)
        Me.MaxElv.TabIndex = 2
        Me.MaxElv.ReadOnly = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Ranges:"
        '
        'NumRng
        '
        Me.NumRng.Location = New System.Drawing.Point(90, 68)
        Me.NumRng.Name = "NumRng"
        Me.NumRng.Size = New System.Drawing.Size(60, 20)
        Me.NumRng.TabIndex = 3
        Me.NumRng.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumRng.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        '
        'RngGen
        '
        Me.RngGen.Location = New System.Drawing.Point(176, 66)
        Me.RngGen.Name = "RngGen"
        Me.RngGen.Size = New System.Drawing.Size(80, 24)
        Me.RngGen.TabIndex = 4
        Me.RngGen.Text = "Generate"
        '
        'RngGrd
        '
        Me.RngGrd.AllowUserToAddRows = False
        Me.RngGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.RngGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._RngBeg, Me._RngEnd, Me._RngCol})
        Me.RngGrd.RowHeadersVisible = False
        Me.RngGrd.Location = New System.Drawing.Point(12, 96)
        Me.RngGrd.Name = "RngGrd"
        Me.RngGrd.Size = New System.Drawing.Size(320, 200)
        Me.RngGrd.TabIndex = 5
        '
        '_RngBeg
        '
        Me._RngBeg.HeaderText = "From"
        Me._RngBeg.Name = "_RngBeg"
        Me._RngBeg.Width = 110
        '
        '_RngEnd
        '
        Me._RngEnd.HeaderText = "To"
        Me._RngEnd.Name = "_RngEnd"
        Me._RngEnd.Width = 110
        '
        '_RngCol
        '
        Me._RngCol.HeaderText = "Color"
        Me._RngCol.Name = "_RngCol"
        Me._RngCol.Width = 90
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 309)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Layer:"
        '
        'DrwLay
        '
        Me.DrwLay.Location = New System.Drawing.Point(90, 306)
        Me.DrwLay.Name = "DrwLay"
        Me.DrwLay.Size = New System.Drawing.Size(160, 21)
        Me.DrwLay.TabIndex = 6
        '
        'DelOld
        '
        Me.DelOld.AutoSize = True
        Me.DelOld.Location = New System.Drawing.Point(12, 334)
        Me.DelOld.Name = "DelOld"
        Me.DelOld.TabIndex = 7
        Me.DelOld.Text = "Erase Earlier Faces"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(101, 358)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 8
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(182, 358)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 9
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(263, 358)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 10
        Me.Accept.Text = "OK"
        '
        'SurColorRange
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(344, 392)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SurNam)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MinElv)
        Me.Controls.Add(Me.MaxElv)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.NumRng)
        Me.Controls.Add(Me.RngGen)
        Me.Controls.Add(Me.RngGrd)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.DrwLay)
        Me.Controls.Add(Me.DelOld)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SurColorRange"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Surface Color Range"
        CType(Me.NumRng, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RngGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SurNam As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents MinElv As System.Windows.Forms.TextBox
    Friend WithEvents MaxElv As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents NumRng As System.Windows.Forms.NumericUpDown
    Friend WithEvents RngGen As System.Windows.Forms.Button
    Friend WithEvents RngGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _RngBeg As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _RngEnd As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _RngCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents DrwLay As System.Windows.Forms.ComboBox
    Friend WithEvents DelOld As System.Windows.Forms.CheckBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
