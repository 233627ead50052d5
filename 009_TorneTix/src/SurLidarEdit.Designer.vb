<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurLidarEdit
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.OutNam = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OldCls = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.NewCls = New System.Windows.Forms.NumericUpDown()
        Me.PikWin = New System.Windows.Forms.Button()
        Me.WinLbl = New System.Windows.Forms.Label()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        CType(Me.NewCls, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Lidar File:"
        '
        'FilNam
        '
        Me.FilNam.Location = New System.Drawing.Point(6, 24)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(150, 20)
        Me.FilNam.TabIndex = 0
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(160, 22)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(32, 24)
        Me.FilSel.TabIndex = 1
        Me.FilSel.Text = "..."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Output File:"
        '
        'OutNam
        '
        Me.OutNam.Location = New System.Drawing.Point(6, 66)
        Me.OutNam.Name = "OutNam"
        Me.OutNam.Size = New System.Drawing.Size(186, 20)
        Me.OutNam.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "From Classes:"
        '
        'OldCls
        '
        Me.OldCls.Location = New System.Drawing.Point(96, 91)
        Me.OldCls.Name = "OldCls"
        Me.OldCls.Size = New System.Drawing.Size(96, 20)
        Me.OldCls.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 120)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "To Class:"
        '
        'NewCls
        '
        Me.NewCls.Location = New System.Drawing.Point(96, 117)
        Me.NewCls.Name = "NewCls"
        Me.NewCls.Size = New System.Drawing.Size(60, 20)
        Me.NewCls.TabIndex = 4
        Me.NewCls.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        '
        'PikWin
        '
        Me.PikWin.Location = New System.Drawing.Point(6, 144)
        Me.PikWin.Name = "PikWin"
        Me.PikWin.Size = New System.Drawing.Size(90, 24)
        Me.PikWin.TabIndex = 5
        Me.PikWin.Text = "Window"
        '
        'WinLbl
        '
        Me.WinLbl.AutoSize = True
        Me.WinLbl.Location = New System.Drawing.Point(6, 172)
        Me.WinLbl.Name = "WinLbl"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 196)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(90, 24)
        Me.ShoHlp.TabIndex = 6
        Me.ShoHlp.Text = "Help"
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(102, 196)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(90, 24)
        Me.Accept.TabIndex = 7
        Me.Accept.Text = "Apply"
        '
        'SurLidarEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(200, 250)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.FilNam)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.OutNam)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.OldCls)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.NewCls)
        Me.Controls.Add(Me.PikWin)
        Me.Controls.Add(Me.WinLbl)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Name = "SurLidarEdit"
        CType(Me.NewCls, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents FilNam As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OutNam As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OldCls As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NewCls As System.Windows.Forms.NumericUpDown
    Friend WithEvents PikWin As System.Windows.Forms.Button
    Friend WithEvents WinLbl As System.Windows.Forms.Label
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
