<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImgSymbols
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
        Me.ImgLbl = New System.Windows.Forms.Label()
        Me.ImgLst = New System.Windows.Forms.ListBox()
        Me.ImgAdd = New System.Windows.Forms.Button()
        Me.ImgDel = New System.Windows.Forms.Button()
        Me.BlkLbl = New System.Windows.Forms.Label()
        Me.BlkLst = New System.Windows.Forms.ComboBox()
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.SymLay = New System.Windows.Forms.ComboBox()
        Me.SclLbl = New System.Windows.Forms.Label()
        Me.SymScl = New System.Windows.Forms.NumericUpDown()
        Me.UseElv = New System.Windows.Forms.CheckBox()
        Me.RelLnk = New System.Windows.Forms.CheckBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.SymScl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgLbl
        '
        Me.ImgLbl.Location = New System.Drawing.Point(8, 6)
        Me.ImgLbl.Name = "ImgLbl"
        Me.ImgLbl.Size = New System.Drawing.Size(200, 20)
        Me.ImgLbl.Text = "Geotagged Images"
        Me.ImgLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImgLst
        '
        Me.ImgLst.Location = New System.Drawing.Point(8, 28)
        Me.ImgLst.Name = "ImgLst"
        Me.ImgLst.Size = New System.Drawing.Size(280, 130)
        Me.ImgLst.HorizontalScrollbar = True
        '
        'ImgAdd
        '
        Me.ImgAdd.Location = New System.Drawing.Point(294, 28)
        Me.ImgAdd.Name = "ImgAdd"
        Me.ImgAdd.Size = New System.Drawing.Size(58, 26)
        Me.ImgAdd.Text = "Add"
        Me.ImgAdd.UseVisualStyleBackColor = True
        '
        'ImgDel
        '
        Me.ImgDel.Location = New System.Drawing.Point(294, 58)
        Me.ImgDel.Name = "ImgDel"
        Me.ImgDel.Size = New System.Drawing.Size(58, 26)
        Me.ImgDel.Text = "Remove"
        Me.ImgDel.UseVisualStyleBackColor = True
        '
        'BlkLbl
        '
        Me.BlkLbl.Location = New System.Drawing.Point(8, 166)
        Me.BlkLbl.Name = "BlkLbl"
        Me.BlkLbl.Size = New System.Drawing.Size(70, 21)
        Me.BlkLbl.Text = "Symbol"
        Me.BlkLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BlkLst
        '
        Me.BlkLst.Location = New System.Drawing.Point(80, 166)
        Me.BlkLst.Name = "BlkLst"
        Me.BlkLst.Size = New System.Drawing.Size(272, 21)
        Me.BlkLst.Sorted = True
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 194)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(70, 21)
        Me.LayLbl.Text = "Layer"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SymLay
        '
        Me.SymLay.Location = New System.Drawing.Point(80, 194)
        Me.SymLay.Name = "SymLay"
        Me.SymLay.Size = New System.Drawing.Size(272, 21)
        Me.SymLay.Sorted = True
        '
        'SclLbl
        '
        Me.SclLbl.Location = New System.Drawing.Point(8, 222)
        Me.SclLbl.Name = "SclLbl"
        Me.SclLbl.Size = New System.Drawing.Size(70, 21)
        Me.SclLbl.Text = "Scale"
        Me.SclLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SymScl
        '
        Me.SymScl.Location = New System.Drawing.Point(80, 222)
        Me.SymScl.Name = "SymScl"
        Me.SymScl.Size = New System.Drawing.Size(80, 20)
        Me.SymScl.Minimum = New Decimal(0)
        Me.SymScl.Maximum = New Decimal(100000)
        Me.SymScl.DecimalPlaces = 2
        '
        'UseElv
        '
        Me.UseElv.Location = New System.Drawing.Point(170, 222)
        Me.UseElv.Name = "UseElv"
        Me.UseElv.Size = New System.Drawing.Size(182, 21)
        Me.UseElv.Text = "Use GPS Altitude"
        Me.UseElv.UseVisualStyleBackColor = True
        '
        'RelLnk
        '
        Me.RelLnk.Location = New System.Drawing.Point(80, 248)
        Me.RelLnk.Name = "RelLnk"
        Me.RelLnk.Size = New System.Drawing.Size(272, 21)
        Me.RelLnk.Text = "Link Relative To Drawing"
        Me.RelLnk.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 278)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(210, 278)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(284, 278)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.ImgLbl)
        Me.Controls.Add(Me.ImgLst)
        Me.Controls.Add(Me.ImgAdd)
        Me.Controls.Add(Me.ImgDel)
        Me.Controls.Add(Me.BlkLbl)
        Me.Controls.Add(Me.BlkLst)
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.SymLay)
        Me.Controls.Add(Me.SclLbl)
        Me.Controls.Add(Me.SymScl)
        Me.Controls.Add(Me.UseElv)
        Me.Controls.Add(Me.RelLnk)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'ImgSymbols
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 310)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Image Symbols"
        Me.Name = "ImgSymbols"
        CType(Me.SymScl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ImgLbl As System.Windows.Forms.Label
    Friend WithEvents ImgLst As System.Windows.Forms.ListBox
    Friend WithEvents ImgAdd As System.Windows.Forms.Button
    Friend WithEvents ImgDel As System.Windows.Forms.Button
    Friend WithEvents BlkLbl As System.Windows.Forms.Label
    Friend WithEvents BlkLst As System.Windows.Forms.ComboBox
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents SymLay As System.Windows.Forms.ComboBox
    Friend WithEvents SclLbl As System.Windows.Forms.Label
    Friend WithEvents SymScl As System.Windows.Forms.NumericUpDown
    Friend WithEvents UseElv As System.Windows.Forms.CheckBox
    Friend WithEvents RelLnk As System.Windows.Forms.CheckBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
