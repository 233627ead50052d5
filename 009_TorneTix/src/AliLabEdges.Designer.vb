<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AliLabEdges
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
        Me.AliLbl = New System.Windows.Forms.Label()
        Me.AliLst = New System.Windows.Forms.ComboBox()
        Me.AliPik = New System.Windows.Forms.Button()
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.LabLay = New System.Windows.Forms.ComboBox()
        Me.HgtLbl = New System.Windows.Forms.Label()
        Me.TxtHgt = New System.Windows.Forms.NumericUpDown()
        Me.OfsLbl = New System.Windows.Forms.Label()
        Me.TxtOfs = New System.Windows.Forms.NumericUpDown()
        Me.DecLbl = New System.Windows.Forms.Label()
        Me.NumDec = New System.Windows.Forms.NumericUpDown()
        Me.LabBrg = New System.Windows.Forms.CheckBox()
        Me.LabDst = New System.Windows.Forms.CheckBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.TxtHgt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtOfs, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumDec, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AliLbl
        '
        Me.AliLbl.Location = New System.Drawing.Point(8, 10)
        Me.AliLbl.Name = "AliLbl"
        Me.AliLbl.Size = New System.Drawing.Size(80, 21)
        Me.AliLbl.Text = "Alignment"
        Me.AliLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AliLst
        '
        Me.AliLst.Location = New System.Drawing.Point(92, 10)
        Me.AliLst.Name = "AliLst"
        Me.AliLst.Size = New System.Drawing.Size(150, 21)
        Me.AliLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AliLst.Sorted = True
        '
        'AliPik
        '
        Me.AliPik.Location = New System.Drawing.Point(246, 9)
        Me.AliPik.Name = "AliPik"
        Me.AliPik.Size = New System.Drawing.Size(26, 23)
        Me.AliPik.Text = ".."
        Me.AliPik.UseVisualStyleBackColor = True
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 38)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(80, 21)
        Me.LayLbl.Text = "Layer"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabLay
        '
        Me.LabLay.Location = New System.Drawing.Point(92, 38)
        Me.LabLay.Name = "LabLay"
        Me.LabLay.Size = New System.Drawing.Size(180, 21)
        Me.LabLay.Sorted = True
        '
        'HgtLbl
        '
        Me.HgtLbl.Location = New System.Drawing.Point(8, 66)
        Me.HgtLbl.Name = "HgtLbl"
        Me.HgtLbl.Size = New System.Drawing.Size(80, 21)
        Me.HgtLbl.Text = "Text Height"
        Me.HgtLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxtHgt
        '
        Me.TxtHgt.Location = New System.Drawing.Point(92, 66)
        Me.TxtHgt.Name = "TxtHgt"
        Me.TxtHgt.Size = New System.Drawing.Size(180, 20)
        Me.TxtHgt.Minimum = New Decimal(0)
        Me.TxtHgt.Maximum = New Decimal(10000)
        Me.TxtHgt.DecimalPlaces = 2
        Me.TxtHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'OfsLbl
        '
        Me.OfsLbl.Location = New System.Drawing.Point(8, 94)
        Me.OfsLbl.Name = "OfsLbl"
        Me.OfsLbl.Size = New System.Drawing.Size(80, 21)
        Me.OfsLbl.Text = "Text Offset"
        Me.OfsLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxtOfs
        '
        Me.TxtOfs.Location = New System.Drawing.Point(92, 94)
        Me.TxtOfs.Name = "TxtOfs"
        Me.TxtOfs.Size = New System.Drawing.Size(180, 20)
        Me.TxtOfs.Minimum = New Decimal(0)
        Me.TxtOfs.Maximum = New Decimal(10000)
        Me.TxtOfs.DecimalPlaces = 2
        Me.TxtOfs.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'DecLbl
        '
        Me.DecLbl.Location = New System.Drawing.Point(8, 122)
        Me.DecLbl.Name = "DecLbl"
        Me.DecLbl.Size = New System.Drawing.Size(80, 21)
        Me.DecLbl.Text = "Decimals"
        Me.DecLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'NumDec
        '
        Me.NumDec.Location = New System.Drawing.Point(92, 122)
        Me.NumDec.Name = "NumDec"
        Me.NumDec.Size = New System.Drawing.Size(180, 20)
        Me.NumDec.Minimum = New Decimal(0)
        Me.NumDec.Maximum = New Decimal(8)
        Me.NumDec.DecimalPlaces = 0
        Me.NumDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabBrg
        '
        Me.LabBrg.Location = New System.Drawing.Point(92, 150)
        Me.LabBrg.Name = "LabBrg"
        Me.LabBrg.Size = New System.Drawing.Size(180, 21)
        Me.LabBrg.Text = "Label Bearings"
        Me.LabBrg.UseVisualStyleBackColor = True
        '
        'LabDst
        '
        Me.LabDst.Location = New System.Drawing.Point(92, 174)
        Me.LabDst.Name = "LabDst"
        Me.LabDst.Size = New System.Drawing.Size(180, 21)
        Me.LabDst.Text = "Label Distances / Radii"
        Me.LabDst.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 202)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(130, 202)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(204, 202)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.AliLbl)
        Me.Controls.Add(Me.AliLst)
        Me.Controls.Add(Me.AliPik)
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.LabLay)
        Me.Controls.Add(Me.HgtLbl)
        Me.Controls.Add(Me.TxtHgt)
        Me.Controls.Add(Me.OfsLbl)
        Me.Controls.Add(Me.TxtOfs)
        Me.Controls.Add(Me.DecLbl)
        Me.Controls.Add(Me.NumDec)
        Me.Controls.Add(Me.LabBrg)
        Me.Controls.Add(Me.LabDst)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'AliLabEdges
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 234)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Alignment Edge Labels"
        Me.Name = "AliLabEdges"
        CType(Me.TxtHgt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtOfs, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumDec, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AliLbl As System.Windows.Forms.Label
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Friend WithEvents AliPik As System.Windows.Forms.Button
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents LabLay As System.Windows.Forms.ComboBox
    Friend WithEvents HgtLbl As System.Windows.Forms.Label
    Friend WithEvents TxtHgt As System.Windows.Forms.NumericUpDown
    Friend WithEvents OfsLbl As System.Windows.Forms.Label
    Friend WithEvents TxtOfs As System.Windows.Forms.NumericUpDown
    Friend WithEvents DecLbl As System.Windows.Forms.Label
    Friend WithEvents NumDec As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabBrg As System.Windows.Forms.CheckBox
    Friend WithEvents LabDst As System.Windows.Forms.CheckBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
