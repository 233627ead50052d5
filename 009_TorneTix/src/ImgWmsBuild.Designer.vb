<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImgWmsBuild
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
        Me.UrlLbl = New System.Windows.Forms.Label()
        Me.SrvUrl = New System.Windows.Forms.TextBox()
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.SrvLay = New System.Windows.Forms.TextBox()
        Me.FmtLbl = New System.Windows.Forms.Label()
        Me.ImgFmt = New System.Windows.Forms.ComboBox()
        Me.WidLbl = New System.Windows.Forms.Label()
        Me.ImgWid = New System.Windows.Forms.NumericUpDown()
        Me.WinLbl = New System.Windows.Forms.Label()
        Me.WinRes = New System.Windows.Forms.Label()
        Me.WinPik = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.ImgWid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'UrlLbl
        '
        Me.UrlLbl.Location = New System.Drawing.Point(8, 10)
        Me.UrlLbl.Name = "UrlLbl"
        Me.UrlLbl.Size = New System.Drawing.Size(70, 21)
        Me.UrlLbl.Text = "Server"
        Me.UrlLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SrvUrl
        '
        Me.SrvUrl.Location = New System.Drawing.Point(80, 10)
        Me.SrvUrl.Name = "SrvUrl"
        Me.SrvUrl.Size = New System.Drawing.Size(272, 21)
        Me.SrvUrl.Text = ""
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 38)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(70, 21)
        Me.LayLbl.Text = "Layers"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SrvLay
        '
        Me.SrvLay.Location = New System.Drawing.Point(80, 38)
        Me.SrvLay.Name = "SrvLay"
        Me.SrvLay.Size = New System.Drawing.Size(272, 21)
        Me.SrvLay.Text = ""
        '
        'FmtLbl
        '
        Me.FmtLbl.Location = New System.Drawing.Point(8, 66)
        Me.FmtLbl.Name = "FmtLbl"
        Me.FmtLbl.Size = New System.Drawing.Size(70, 21)
        Me.FmtLbl.Text = "Format"
        Me.FmtLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImgFmt
        '
        Me.ImgFmt.Location = New System.Drawing.Point(80, 66)
        Me.ImgFmt.Name = "ImgFmt"
        Me.ImgFmt.Size = New System.Drawing.Size(120, 21)
        '
        'WidLbl
        '
        Me.WidLbl.Location = New System.Drawing.Point(210, 66)
        Me.WidLbl.Name = "WidLbl"
        Me.WidLbl.Size = New System.Drawing.Size(60, 21)
        Me.WidLbl.Text = "Width (px)"
        Me.WidLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImgWid
        '
        Me.ImgWid.Location = New System.Drawing.Point(272, 66)
        Me.ImgWid.Name = "ImgWid"
        Me.ImgWid.Size = New System.Drawing.Size(80, 20)
        Me.ImgWid.Minimum = New Decimal(16)
        Me.ImgWid.Maximum = New Decimal(8192)
        Me.ImgWid.DecimalPlaces = 0
        '
        'WinLbl
        '
        Me.WinLbl.Location = New System.Drawing.Point(8, 94)
        Me.WinLbl.Name = "WinLbl"
        Me.WinLbl.Size = New System.Drawing.Size(70, 21)
        Me.WinLbl.Text = "Window"
        Me.WinLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'WinRes
        '
        Me.WinRes.Location = New System.Drawing.Point(80, 94)
        Me.WinRes.Name = "WinRes"
        Me.WinRes.Size = New System.Drawing.Size(236, 21)
        Me.WinRes.Text = ""
        Me.WinRes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'WinPik
        '
        Me.WinPik.Location = New System.Drawing.Point(320, 93)
        Me.WinPik.Name = "WinPik"
        Me.WinPik.Size = New System.Drawing.Size(32, 23)
        Me.WinPik.Text = ".."
        Me.WinPik.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 178)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(210, 178)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(284, 178)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.UrlLbl)
        Me.Controls.Add(Me.SrvUrl)
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.SrvLay)
        Me.Controls.Add(Me.FmtLbl)
        Me.Controls.Add(Me.ImgFmt)
        Me.Controls.Add(Me.WidLbl)
        Me.Controls.Add(Me.ImgWid)
        Me.Controls.Add(Me.WinLbl)
        Me.Controls.Add(Me.WinRes)
        Me.Controls.Add(Me.WinPik)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'ImgWmsBuild
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 210)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "WMS Image Request"
        Me.Name = "ImgWmsBuild"
        CType(Me.ImgWid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UrlLbl As System.Windows.Forms.Label
    Friend WithEvents SrvUrl As System.Windows.Forms.TextBox
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents SrvLay As System.Windows.Forms.TextBox
    Friend WithEvents FmtLbl As System.Windows.Forms.Label
    Friend WithEvents ImgFmt As System.Windows.Forms.ComboBox
    Friend WithEvents WidLbl As System.Windows.Forms.Label
    Friend WithEvents ImgWid As System.Windows.Forms.NumericUpDown
    Friend WithEvents WinLbl As System.Windows.Forms.Label
    Friend WithEvents WinRes As System.Windows.Forms.Label
    Friend WithEvents WinPik As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
