<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AliBlkPlace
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
        Me.BlkLbl = New System.Windows.Forms.Label()
        Me.BlkLst = New System.Windows.Forms.ComboBox()
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.BlkLay = New System.Windows.Forms.ComboBox()
        Me.BegLbl = New System.Windows.Forms.Label()
        Me.BegSta = New System.Windows.Forms.NumericUpDown()
        Me.EndLbl = New System.Windows.Forms.Label()
        Me.EndSta = New System.Windows.Forms.NumericUpDown()
        Me.IncLbl = New System.Windows.Forms.Label()
        Me.StaInc = New System.Windows.Forms.NumericUpDown()
        Me.OfsLbl = New System.Windows.Forms.Label()
        Me.OfsVal = New System.Windows.Forms.NumericUpDown()
        Me.SclLbl = New System.Windows.Forms.Label()
        Me.BlkScl = New System.Windows.Forms.NumericUpDown()
        Me.BlkRot = New System.Windows.Forms.CheckBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.BegSta, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EndSta, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StaInc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.OfsVal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BlkScl, System.ComponentModel.ISupportInitialize).BeginInit()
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
        'BlkLbl
        '
        Me.BlkLbl.Location = New System.Drawing.Point(8, 38)
        Me.BlkLbl.Name = "BlkLbl"
        Me.BlkLbl.Size = New System.Drawing.Size(80, 21)
        Me.BlkLbl.Text = "Block"
        Me.BlkLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BlkLst
        '
        Me.BlkLst.Location = New System.Drawing.Point(92, 38)
        Me.BlkLst.Name = "BlkLst"
        Me.BlkLst.Size = New System.Drawing.Size(180, 21)
        Me.BlkLst.Sorted = True
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 66)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(80, 21)
        Me.LayLbl.Text = "Layer"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BlkLay
        '
        Me.BlkLay.Location = New System.Drawing.Point(92, 66)
        Me.BlkLay.Name = "BlkLay"
        Me.BlkLay.Size = New System.Drawing.Size(180, 21)
        Me.BlkLay.Sorted = True
        '
        'BegLbl
        '
        Me.BegLbl.Location = New System.Drawing.Point(8, 94)
        Me.BegLbl.Name = "BegLbl"
        Me.BegLbl.Size = New System.Drawing.Size(80, 21)
        Me.BegLbl.Text = "Begin Station"
        Me.BegLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BegSta
        '
        Me.BegSta.Location = New System.Drawing.Point(92, 94)
        Me.BegSta.Name = "BegSta"
        Me.BegSta.Size = New System.Drawing.Size(180, 20)
        Me.BegSta.Minimum = New Decimal(-1000000000)
        Me.BegSta.Maximum = New Decimal(1000000000)
        Me.BegSta.DecimalPlaces = 2
        Me.BegSta.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EndLbl
        '
        Me.EndLbl.Location = New System.Drawing.Point(8, 122)
        Me.EndLbl.Name = "EndLbl"
        Me.EndLbl.Size = New System.Drawing.Size(80, 21)
        Me.EndLbl.Text = "End Station"
        Me.EndLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EndSta
        '
        Me.EndSta.Location = New System.Drawing.Point(92, 122)
        Me.EndSta.Name = "EndSta"
        Me.EndSta.Size = New System.Drawing.Size(180, 20)
        Me.EndSta.Minimum = New Decimal(-1000000000)
        Me.EndSta.Maximum = New Decimal(1000000000)
        Me.EndSta.DecimalPlaces = 2
        Me.EndSta.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'IncLbl
        '
        Me.IncLbl.Location = New System.Drawing.Point(8, 150)
        Me.IncLbl.Name = "IncLbl"
        Me.IncLbl.Size = New System.Drawing.Size(80, 21)
        Me.IncLbl.Text = "Increment"
        Me.IncLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StaInc
        '
        Me.StaInc.Location = New System.Drawing.Point(92, 150)
        Me.StaInc.Name = "StaInc"
        Me.StaInc.Size = New System.Drawing.Size(180, 20)
        Me.StaInc.Minimum = New Decimal(0)
        Me.StaInc.Maximum = New Decimal(1000000)
        Me.StaInc.DecimalPlaces = 2
        Me.StaInc.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'OfsLbl
        '
        Me.OfsLbl.Location = New System.Drawing.Point(8, 178)
        Me.OfsLbl.Name = "OfsLbl"
        Me.OfsLbl.Size = New System.Drawing.Size(80, 21)
        Me.OfsLbl.Text = "Offset"
        Me.OfsLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'OfsVal
        '
        Me.OfsVal.Location = New System.Drawing.Point(92, 178)
        Me.OfsVal.Name = "OfsVal"
        Me.OfsVal.Size = New System.Drawing.Size(85, 20)
        Me.OfsVal.Minimum = New Decimal(-100000)
        Me.OfsVal.Maximum = New Decimal(100000)
        Me.OfsVal.DecimalPlaces = 2
        Me.OfsVal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SclLbl
        '
        Me.SclLbl.Location = New System.Drawing.Point(180, 178)
        Me.SclLbl.Name = "SclLbl"
        Me.SclLbl.Size = New System.Drawing.Size(36, 21)
        Me.SclLbl.Text = "Scale"
        Me.SclLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BlkScl
        '
        Me.BlkScl.Location = New System.Drawing.Point(218, 178)
        Me.BlkScl.Name = "BlkScl"
        Me.BlkScl.Size = New System.Drawing.Size(54, 20)
        Me.BlkScl.Minimum = New Decimal(0)
        Me.BlkScl.Maximum = New Decimal(100000)
        Me.BlkScl.DecimalPlaces = 2
        Me.BlkScl.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BlkRot
        '
        Me.BlkRot.Location = New System.Drawing.Point(92, 204)
        Me.BlkRot.Name = "BlkRot"
        Me.BlkRot.Size = New System.Drawing.Size(180, 21)
        Me.BlkRot.Text = "Rotate With Alignment"
        Me.BlkRot.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 230)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(130, 230)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(204, 230)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.AliLbl)
        Me.Controls.Add(Me.AliLst)
        Me.Controls.Add(Me.AliPik)
        Me.Controls.Add(Me.BlkLbl)
        Me.Controls.Add(Me.BlkLst)
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.BlkLay)
        Me.Controls.Add(Me.BegLbl)
        Me.Controls.Add(Me.BegSta)
        Me.Controls.Add(Me.EndLbl)
        Me.Controls.Add(Me.EndSta)
        Me.Controls.Add(Me.IncLbl)
        Me.Controls.Add(Me.StaInc)
        Me.Controls.Add(Me.OfsLbl)
        Me.Controls.Add(Me.OfsVal)
        Me.Controls.Add(Me.SclLbl)
        Me.Controls.Add(Me.BlkScl)
        Me.Controls.Add(Me.BlkRot)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'AliBlkPlace
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 262)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Alignment Block Placement"
        Me.Name = "AliBlkPlace"
        CType(Me.BegSta, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EndSta, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StaInc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.OfsVal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BlkScl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AliLbl As System.Windows.Forms.Label
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Friend WithEvents AliPik As System.Windows.Forms.Button
    Friend WithEvents BlkLbl As System.Windows.Forms.Label
    Friend WithEvents BlkLst As System.Windows.Forms.ComboBox
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents BlkLay As System.Windows.Forms.ComboBox
    Friend WithEvents BegLbl As System.Windows.Forms.Label
    Friend WithEvents BegSta As System.Windows.Forms.NumericUpDown
    Friend WithEvents EndLbl As System.Windows.Forms.Label
    Friend WithEvents EndSta As System.Windows.Forms.NumericUpDown
    Friend WithEvents IncLbl As System.Windows.Forms.Label
    Friend WithEvents StaInc As System.Windows.Forms.NumericUpDown
    Friend WithEvents OfsLbl As System.Windows.Forms.Label
    Friend WithEvents OfsVal As System.Windows.Forms.NumericUpDown
    Friend WithEvents SclLbl As System.Windows.Forms.Label
    Friend WithEvents BlkScl As System.Windows.Forms.NumericUpDown
    Friend WithEvents BlkRot As System.Windows.Forms.CheckBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
