<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrjGnisQuery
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
        Me.QryUrl = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.QryNam = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.QrySta = New System.Windows.Forms.TextBox()
        Me.QrySrc = New System.Windows.Forms.Button()
        Me.ResFrm = New System.Windows.Forms.GroupBox()
        Me.ResGrd = New System.Windows.Forms.DataGridView()
        Me._ResChk = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me._ResNam = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._ResCls = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._ResSta = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._ResCty = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._ResLat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._ResLon = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DrwLay = New System.Windows.Forms.ComboBox()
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
        Me.Label1.Text = "Source:"
        '
        'QryUrl
        '
        Me.QryUrl.Location = New System.Drawing.Point(90, 12)
        Me.QryUrl.Name = "QryUrl"
        Me.QryUrl.Size = New System.Drawing.Size(402, 20)
        Me.QryUrl.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Name:"
        '
        'QryNam
        '
        Me.QryNam.Location = New System.Drawing.Point(90, 40)
        Me.QryNam.Name = "QryNam"
        Me.QryNam.Size = New System.Drawing.Size(200, 20)
        Me.QryNam.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(300, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "State:"
        '
        'QrySta
        '
        Me.QrySta.Location = New System.Drawing.Point(340, 40)
        Me.QrySta.Name = "QrySta"
        Me.QrySta.Size = New System.Drawing.Size(40, 20)
        Me.QrySta.TabIndex = 2
        '
        'QrySrc
        '
        Me.QrySrc.Location = New System.Drawing.Point(392, 38)
        Me.QrySrc.Name = "QrySrc"
        Me.QrySrc.Size = New System.Drawing.Size(100, 24)
        Me.QrySrc.TabIndex = 3
        Me.QrySrc.Text = "Search"
        '
        'ResFrm
        '
        Me.ResFrm.Location = New System.Drawing.Point(12, 68)
        Me.ResFrm.Name = "ResFrm"
        Me.ResFrm.Size = New System.Drawing.Size(480, 262)
        Me.ResFrm.TabIndex = 4
        Me.ResFrm.Text = "Places"
        '
        'ResGrd
        '
        Me.ResGrd.AllowUserToAddRows = False
        Me.ResGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ResGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._ResChk, Me._ResNam, Me._ResCls, Me._ResSta, Me._ResCty, Me._ResLat, Me._ResLon})
        Me.ResGrd.RowHeadersVisible = False
        Me.ResGrd.Location = New System.Drawing.Point(24, 86)
        Me.ResGrd.Name = "ResGrd"
        Me.ResGrd.Size = New System.Drawing.Size(456, 234)
        Me.ResGrd.TabIndex = 5
        '
        '_ResChk
        '
        Me._ResChk.HeaderText = ""
        Me._ResChk.Name = "_ResChk"
        Me._ResChk.Width = 30
        '
        '_ResNam
        '
        Me._ResNam.HeaderText = "Name"
        Me._ResNam.Name = "_ResNam"
        Me._ResNam.Width = 140
        Me._ResNam.ReadOnly = True
        '
        '_ResCls
        '
        Me._ResCls.HeaderText = "Class"
        Me._ResCls.Name = "_ResCls"
        Me._ResCls.Width = 70
        Me._ResCls.ReadOnly = True
        '
        '_ResSta
        '
        Me._ResSta.HeaderText = "State"
        Me._ResSta.Name = "_ResSta"
        Me._ResSta.Width = 40
        Me._ResSta.ReadOnly = True
        '
        '_ResCty
        '
        Me._ResCty.HeaderText = "County"
        Me._ResCty.Name = "_ResCty"
        Me._ResCty.Width = 70
        Me._ResCty.ReadOnly = True
        '
        '_ResLat
        '
        Me._ResLat.HeaderText = "Latitude"
        Me._ResLat.Name = "_ResLat"
        Me._ResLat.Width = 80
        Me._ResLat.ReadOnly = True
        '
        '_ResLon
        '
        Me._ResLon.HeaderText = "Longitude"
        Me._ResLon.Name = "_ResLon"
        Me._ResLon.Width = 80
        Me._ResLon.ReadOnly = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 341)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Layer:"
        '
        'DrwLay
        '
        Me.DrwLay.Location = New System.Drawing.Point(90, 338)
        Me.DrwLay.Name = "DrwLay"
        Me.DrwLay.Size = New System.Drawing.Size(160, 21)
        Me.DrwLay.TabIndex = 6
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(261, 366)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 7
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(342, 366)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(423, 366)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 9
        Me.Accept.Text = "OK"
        '
        'PrjGnisQuery
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(504, 400)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.QryUrl)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.QryNam)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.QrySta)
        Me.Controls.Add(Me.QrySrc)
        Me.Controls.Add(Me.ResGrd)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.DrwLay)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.ResFrm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrjGnisQuery"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Place Name Query"
        CType(Me.ResGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents QryUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents QryNam As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents QrySta As System.Windows.Forms.TextBox
    Friend WithEvents QrySrc As System.Windows.Forms.Button
    Friend WithEvents ResFrm As System.Windows.Forms.GroupBox
    Friend WithEvents ResGrd As System.Windows.Forms.DataGridView
    Friend WithEvents _ResChk As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents _ResNam As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _ResCls As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _ResSta As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _ResCty As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _ResLat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _ResLon As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents DrwLay As System.Windows.Forms.ComboBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
