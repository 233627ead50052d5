<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SecReview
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
        Me.AliLst = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SerLst = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OfsTol = New System.Windows.Forms.TextBox()
        Me.StaFrm = New System.Windows.Forms.GroupBox()
        Me.StaLst = New System.Windows.Forms.ComboBox()
        Me.OfsGrd = New System.Windows.Forms.DataGridView()
        Me._OfsSrc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._OfsVal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._OfsElv = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CpyClp = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.OfsGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Alignment:"
        '
        'AliLst
        '
        Me.AliLst.Location = New System.Drawing.Point(90, 12)
        Me.AliLst.Name = "AliLst"
        Me.AliLst.Size = New System.Drawing.Size(242, 21)
        Me.AliLst.TabIndex = 0
        Me.AliLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Series:"
        '
        'SerLst
        '
        Me.SerLst.Location = New System.Drawing.Point(90, 40)
        Me.SerLst.Name = "SerLst"
        Me.SerLst.Size = New System.Drawing.Size(242, 21)
        Me.SerLst.TabIndex = 1
        Me.SerLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Tolerance:"
        '
        'OfsTol
        '
        Me.OfsTol.Location = New System.Drawing.Point(90, 68)
        Me.OfsTol.Name = "OfsTol"
        Me.OfsTol.Size = New System.Drawing.Size(80, 20)
        Me.OfsTol.TabIndex = 2
        '
        'StaFrm
        '
        Me.StaFrm.Location = New System.Drawing.Point(12, 96)
        Me.StaFrm.Name = "StaFrm"
        Me.StaFrm.Size = New System.Drawing.Size(400, 240)
        Me.StaFrm.TabIndex = 3
        Me.StaFrm.Text = "Station"
        '
        'StaLst
        '
        Me.StaLst.Location = New System.Drawing.Point(24, 116)
        Me.StaLst.Name = "StaLst"
        Me.StaLst.Size = New System.Drawing.Size(150, 21)
        Me.StaLst.TabIndex = 4
        Me.StaLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StaLst.FormatString = "0.00"
        '
        'OfsGrd
        '
        Me.OfsGrd.AllowUserToAddRows = False
        Me.OfsGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.OfsGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._OfsSrc, Me._OfsVal, Me._OfsElv})
        Me.OfsGrd.RowHeadersVisible = False
        Me.OfsGrd.Location = New System.Drawing.Point(24, 144)
        Me.OfsGrd.Name = "OfsGrd"
        Me.OfsGrd.Size = New System.Drawing.Size(376, 182)
        Me.OfsGrd.TabIndex = 5
        Me.OfsGrd.ReadOnly = True
        '
        '_OfsSrc
        '
        Me._OfsSrc.HeaderText = "Source"
        Me._OfsSrc.Name = "_OfsSrc"
        Me._OfsSrc.Width = 150
        '
        '_OfsVal
        '
        Me._OfsVal.HeaderText = "Offset"
        Me._OfsVal.Name = "_OfsVal"
        Me._OfsVal.Width = 100
        '
        '_OfsElv
        '
        Me._OfsElv.HeaderText = "Elevation"
        Me._OfsElv.Name = "_OfsElv"
        Me._OfsElv.Width = 100
        '
        'CpyClp
        '
        Me.CpyClp.Location = New System.Drawing.Point(12, 346)
        Me.CpyClp.Name = "CpyClp"
        Me.CpyClp.Size = New System.Drawing.Size(75, 25)
        Me.CpyClp.TabIndex = 6
        Me.CpyClp.Text = "Copy"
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
        'SecReview
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 380)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.AliLst)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SerLst)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.OfsTol)
        Me.Controls.Add(Me.StaLst)
        Me.Controls.Add(Me.OfsGrd)
        Me.Controls.Add(Me.CpyClp)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.StaFrm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SecReview"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Section Review"
        CType(Me.OfsGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SerLst As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OfsTol As System.Windows.Forms.TextBox
    Friend WithEvents StaFrm As System.Windows.Forms.GroupBox
    Friend WithEvents StaLst As System.Windows.Forms.ComboBox
    Friend WithEvents OfsGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _OfsSrc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _OfsVal As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _OfsElv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CpyClp As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
