<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DrwParkCls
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
        Me.PrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.LblAng = New System.Windows.Forms.Label()
        Me.LblLen = New System.Windows.Forms.Label()
        Me.LblWid = New System.Windows.Forms.Label()
        Me.LblStr = New System.Windows.Forms.Label()
        Me.StaAng = New System.Windows.Forms.ComboBox()
        Me.StaLen = New System.Windows.Forms.NumericUpDown()
        Me.StaWid = New System.Windows.Forms.NumericUpDown()
        Me.StrWid = New System.Windows.Forms.NumericUpDown()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.PrmLyo.SuspendLayout()
        CType(Me.StaLen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StaWid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StrWid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PrmLyo
        '
        Me.PrmLyo.ColumnCount = 2
        Me.PrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.PrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.PrmLyo.Controls.Add(Me.LblAng, 0, 0)
        Me.PrmLyo.Controls.Add(Me.StaAng, 1, 0)
        Me.PrmLyo.Controls.Add(Me.LblLen, 0, 1)
        Me.PrmLyo.Controls.Add(Me.StaLen, 1, 1)
        Me.PrmLyo.Controls.Add(Me.LblWid, 0, 2)
        Me.PrmLyo.Controls.Add(Me.StaWid, 1, 2)
        Me.PrmLyo.Controls.Add(Me.LblStr, 0, 3)
        Me.PrmLyo.Controls.Add(Me.StrWid, 1, 3)
        Me.PrmLyo.Controls.Add(Me.Accept, 0, 4)
        Me.PrmLyo.Controls.Add(Me.Cancel, 1, 4)
        Me.PrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrmLyo.Location = New System.Drawing.Point(0, 0)
        Me.PrmLyo.Name = "PrmLyo"
        Me.PrmLyo.Padding = New System.Windows.Forms.Padding(6)
        Me.PrmLyo.RowCount = 5
        Me.PrmLyo.Size = New System.Drawing.Size(244, 166)
        Me.PrmLyo.TabIndex = 0
        '
        'LblAng
        '
        Me.LblAng.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblAng.AutoSize = True
        Me.LblAng.Name = "LblAng"
        Me.LblAng.Text = "Stall Angle:"
        '
        'LblLen
        '
        Me.LblLen.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblLen.AutoSize = True
        Me.LblLen.Name = "LblLen"
        Me.LblLen.Text = "Stall Length:"
        '
        'LblWid
        '
        Me.LblWid.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblWid.AutoSize = True
        Me.LblWid.Name = "LblWid"
        Me.LblWid.Text = "Stall Width:"
        '
        'LblStr
        '
        Me.LblStr.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblStr.AutoSize = True
        Me.LblStr.Name = "LblStr"
        Me.LblStr.Text = "Stripe Width:"
        '
        'StaAng
        '
        Me.StaAng.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StaAng.Items.AddRange(New Object() {"30", "45", "60", "90"})
        Me.StaAng.Name = "StaAng"
        Me.StaAng.TabIndex = 1
        '
        'StaLen
        '
        Me.StaLen.DecimalPlaces = 1
        Me.StaLen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StaLen.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.StaLen.Name = "StaLen"
        Me.StaLen.TabIndex = 2
        '
        'StaWid
        '
        Me.StaWid.DecimalPlaces = 1
        Me.StaWid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StaWid.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.StaWid.Name = "StaWid"
        Me.StaWid.TabIndex = 3
        '
        'StrWid
        '
        Me.StrWid.DecimalPlaces = 1
        Me.StrWid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StrWid.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.StrWid.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.StrWid.Name = "StrWid"
        Me.StrWid.TabIndex = 4
        '
        'Accept
        '
        Me.Accept.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Accept.Name = "Accept"
        Me.Accept.TabIndex = 5
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Cancel.Name = "Cancel"
        Me.Cancel.TabIndex = 6
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'DrwParkCls
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(244, 166)
        Me.Controls.Add(Me.PrmLyo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DrwParkCls"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Parking Stalls"
        Me.PrmLyo.ResumeLayout(False)
        Me.PrmLyo.PerformLayout()
        CType(Me.StaLen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StaWid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StrWid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblAng As System.Windows.Forms.Label
    Friend WithEvents LblLen As System.Windows.Forms.Label
    Friend WithEvents LblWid As System.Windows.Forms.Label
    Friend WithEvents LblStr As System.Windows.Forms.Label
    Friend WithEvents StaAng As System.Windows.Forms.ComboBox
    Friend WithEvents StaLen As System.Windows.Forms.NumericUpDown
    Friend WithEvents StaWid As System.Windows.Forms.NumericUpDown
    Friend WithEvents StrWid As System.Windows.Forms.NumericUpDown
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
