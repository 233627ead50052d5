<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrjCursorTrack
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
        Me.TrkOnn = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DwgNor = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DwgEas = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GeoLat = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GeoLon = New System.Windows.Forms.TextBox()
        Me.AltFrm = New System.Windows.Forms.GroupBox()
        Me.AltNor = New System.Windows.Forms.TextBox()
        Me.AltEas = New System.Windows.Forms.TextBox()
        Me.CpyClp = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TrkOnn
        '
        Me.TrkOnn.AutoSize = True
        Me.TrkOnn.Location = New System.Drawing.Point(8, 6)
        Me.TrkOnn.Name = "TrkOnn"
        Me.TrkOnn.TabIndex = 0
        Me.TrkOnn.Text = "Track Cursor"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "North:"
        '
        'DwgNor
        '
        Me.DwgNor.Location = New System.Drawing.Point(80, 29)
        Me.DwgNor.Name = "DwgNor"
        Me.DwgNor.Size = New System.Drawing.Size(160, 20)
        Me.DwgNor.TabIndex = 1
        Me.DwgNor.ReadOnly = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "East:"
        '
        'DwgEas
        '
        Me.DwgEas.Location = New System.Drawing.Point(80, 53)
        Me.DwgEas.Name = "DwgEas"
        Me.DwgEas.Size = New System.Drawing.Size(160, 20)
        Me.DwgEas.TabIndex = 2
        Me.DwgEas.ReadOnly = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Latitude:"
        '
        'GeoLat
        '
        Me.GeoLat.Location = New System.Drawing.Point(80, 77)
        Me.GeoLat.Name = "GeoLat"
        Me.GeoLat.Size = New System.Drawing.Size(160, 20)
        Me.GeoLat.TabIndex = 3
        Me.GeoLat.ReadOnly = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 104)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Longitude:"
        '
        'GeoLon
        '
        Me.GeoLon.Location = New System.Drawing.Point(80, 101)
        Me.GeoLon.Name = "GeoLon"
        Me.GeoLon.Size = New System.Drawing.Size(160, 20)
        Me.GeoLon.TabIndex = 4
        Me.GeoLon.ReadOnly = True
        '
        'AltFrm
        '
        Me.AltFrm.Location = New System.Drawing.Point(4, 126)
        Me.AltFrm.Name = "AltFrm"
        Me.AltFrm.Size = New System.Drawing.Size(242, 48)
        Me.AltFrm.TabIndex = 5
        Me.AltFrm.Text = "Alternate"
        '
        'AltNor
        '
        Me.AltNor.Location = New System.Drawing.Point(10, 144)
        Me.AltNor.Name = "AltNor"
        Me.AltNor.Size = New System.Drawing.Size(112, 20)
        Me.AltNor.TabIndex = 6
        Me.AltNor.ReadOnly = True
        '
        'AltEas
        '
        Me.AltEas.Location = New System.Drawing.Point(128, 144)
        Me.AltEas.Name = "AltEas"
        Me.AltEas.Size = New System.Drawing.Size(112, 20)
        Me.AltEas.TabIndex = 7
        Me.AltEas.ReadOnly = True
        '
        'CpyClp
        '
        Me.CpyClp.Location = New System.Drawing.Point(8, 176)
        Me.CpyClp.Name = "CpyClp"
        Me.CpyClp.Size = New System.Drawing.Size(75, 22)
        Me.CpyClp.TabIndex = 8
        Me.CpyClp.Text = "Copy"
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(89, 176)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 22)
        Me.ShoHlp.TabIndex = 9
        Me.ShoHlp.Text = "Help"
        '
        'PrjCursorTrack
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(250, 200)
        Me.Controls.Add(Me.TrkOnn)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DwgNor)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.DwgEas)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.GeoLat)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GeoLon)
        Me.Controls.Add(Me.AltNor)
        Me.Controls.Add(Me.AltEas)
        Me.Controls.Add(Me.CpyClp)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.AltFrm)
        Me.Name = "PrjCursorTrack"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TrkOnn As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DwgNor As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DwgEas As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GeoLat As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GeoLon As System.Windows.Forms.TextBox
    Friend WithEvents AltFrm As System.Windows.Forms.GroupBox
    Friend WithEvents AltNor As System.Windows.Forms.TextBox
    Friend WithEvents AltEas As System.Windows.Forms.TextBox
    Friend WithEvents CpyClp As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
