<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AliSample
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
        Me.BegLbl = New System.Windows.Forms.Label()
        Me.BegSta = New System.Windows.Forms.NumericUpDown()
        Me.EndLbl = New System.Windows.Forms.Label()
        Me.EndSta = New System.Windows.Forms.NumericUpDown()
        Me.IncLbl = New System.Windows.Forms.Label()
        Me.StaInc = New System.Windows.Forms.NumericUpDown()
        Me.WidLbl = New System.Windows.Forms.Label()
        Me.SmpWid = New System.Windows.Forms.NumericUpDown()
        Me.GrpLbl = New System.Windows.Forms.Label()
        Me.PntGrp = New System.Windows.Forms.TextBox()
        Me.DesLbl = New System.Windows.Forms.Label()
        Me.PntDes = New System.Windows.Forms.TextBox()
        Me.FigSel = New System.Windows.Forms.Button()
        Me.FigRes = New System.Windows.Forms.Label()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.BegSta, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EndSta, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StaInc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SmpWid, System.ComponentModel.ISupportInitialize).BeginInit()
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
        'BegLbl
        '
        Me.BegLbl.Location = New System.Drawing.Point(8, 38)
        Me.BegLbl.Name = "BegLbl"
        Me.BegLbl.Size = New System.Drawing.Size(80, 21)
        Me.BegLbl.Text = "Begin Station"
        Me.BegLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BegSta
        '
        Me.BegSta.Location = New System.Drawing.Point(92, 38)
        Me.BegSta.Name = "BegSta"
        Me.BegSta.Size = New System.Drawing.Size(180, 20)
        Me.BegSta.Minimum = New Decimal(-1000000000)
        Me.BegSta.Maximum = New Decimal(1000000000)
        Me.BegSta.DecimalPlaces = 2
        Me.BegSta.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EndLbl
        '
        Me.EndLbl.Location = New System.Drawing.Point(8, 66)
        Me.EndLbl.Name = "EndLbl"
        Me.EndLbl.Size = New System.Drawing.Size(80, 21)
        Me.EndLbl.Text = "End Station"
        Me.EndLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EndSta
        '
        Me.EndSta.Location = New System.Drawing.Point(92, 66)
        Me.EndSta.Name = "EndSta"
        Me.EndSta.Size = New System.Drawing.Size(180, 20)
        Me.EndSta.Minimum = New Decimal(-1000000000)
        Me.EndSta.Maximum = New Decimal(1000000000)
        Me.EndSta.DecimalPlaces = 2
        Me.EndSta.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'IncLbl
        '
        Me.IncLbl.Location = New System.Drawing.Point(8, 94)
        Me.IncLbl.Name = "IncLbl"
        Me.IncLbl.Size = New System.Drawing.Size(80, 21)
        Me.IncLbl.Text = "Increment"
        Me.IncLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StaInc
        '
        Me.StaInc.Location = New System.Drawing.Point(92, 94)
        Me.StaInc.Name = "StaInc"
        Me.StaInc.Size = New System.Drawing.Size(180, 20)
        Me.StaInc.Minimum = New Decimal(0)
        Me.StaInc.Maximum = New Decimal(1000000)
        Me.StaInc.DecimalPlaces = 2
        Me.StaInc.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'WidLbl
        '
        Me.WidLbl.Location = New System.Drawing.Point(8, 122)
        Me.WidLbl.Name = "WidLbl"
        Me.WidLbl.Size = New System.Drawing.Size(80, 21)
        Me.WidLbl.Text = "Half Width"
        Me.WidLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SmpWid
        '
        Me.SmpWid.Location = New System.Drawing.Point(92, 122)
        Me.SmpWid.Name = "SmpWid"
        Me.SmpWid.Size = New System.Drawing.Size(180, 20)
        Me.SmpWid.Minimum = New Decimal(0)
        Me.SmpWid.Maximum = New Decimal(1000000)
        Me.SmpWid.DecimalPlaces = 2
        Me.SmpWid.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'GrpLbl
        '
        Me.GrpLbl.Location = New System.Drawing.Point(8, 150)
        Me.GrpLbl.Name = "GrpLbl"
        Me.GrpLbl.Size = New System.Drawing.Size(80, 21)
        Me.GrpLbl.Text = "Point Group"
        Me.GrpLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PntGrp
        '
        Me.PntGrp.Location = New System.Drawing.Point(92, 150)
        Me.PntGrp.Name = "PntGrp"
        Me.PntGrp.Size = New System.Drawing.Size(180, 21)
        Me.PntGrp.Text = ""
        '
        'DesLbl
        '
        Me.DesLbl.Location = New System.Drawing.Point(8, 178)
        Me.DesLbl.Name = "DesLbl"
        Me.DesLbl.Size = New System.Drawing.Size(80, 21)
        Me.DesLbl.Text = "Description"
        Me.DesLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PntDes
        '
        Me.PntDes.Location = New System.Drawing.Point(92, 178)
        Me.PntDes.Name = "PntDes"
        Me.PntDes.Size = New System.Drawing.Size(180, 21)
        Me.PntDes.Text = ""
        '
        'FigSel
        '
        Me.FigSel.Location = New System.Drawing.Point(8, 206)
        Me.FigSel.Name = "FigSel"
        Me.FigSel.Size = New System.Drawing.Size(90, 24)
        Me.FigSel.Text = "Figures"
        Me.FigSel.UseVisualStyleBackColor = True
        '
        'FigRes
        '
        Me.FigRes.Location = New System.Drawing.Point(102, 206)
        Me.FigRes.Name = "FigRes"
        Me.FigRes.Size = New System.Drawing.Size(170, 24)
        Me.FigRes.Text = "(0) Figures Selected"
        Me.FigRes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 258)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(130, 258)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(204, 258)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.AliLbl)
        Me.Controls.Add(Me.AliLst)
        Me.Controls.Add(Me.AliPik)
        Me.Controls.Add(Me.BegLbl)
        Me.Controls.Add(Me.BegSta)
        Me.Controls.Add(Me.EndLbl)
        Me.Controls.Add(Me.EndSta)
        Me.Controls.Add(Me.IncLbl)
        Me.Controls.Add(Me.StaInc)
        Me.Controls.Add(Me.WidLbl)
        Me.Controls.Add(Me.SmpWid)
        Me.Controls.Add(Me.GrpLbl)
        Me.Controls.Add(Me.PntGrp)
        Me.Controls.Add(Me.DesLbl)
        Me.Controls.Add(Me.PntDes)
        Me.Controls.Add(Me.FigSel)
        Me.Controls.Add(Me.FigRes)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'AliSample
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 290)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Alignment Sample Figures"
        Me.Name = "AliSample"
        CType(Me.BegSta, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EndSta, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StaInc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SmpWid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AliLbl As System.Windows.Forms.Label
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Friend WithEvents AliPik As System.Windows.Forms.Button
    Friend WithEvents BegLbl As System.Windows.Forms.Label
    Friend WithEvents BegSta As System.Windows.Forms.NumericUpDown
    Friend WithEvents EndLbl As System.Windows.Forms.Label
    Friend WithEvents EndSta As System.Windows.Forms.NumericUpDown
    Friend WithEvents IncLbl As System.Windows.Forms.Label
    Friend WithEvents StaInc As System.Windows.Forms.NumericUpDown
    Friend WithEvents WidLbl As System.Windows.Forms.Label
    Friend WithEvents SmpWid As System.Windows.Forms.NumericUpDown
    Friend WithEvents GrpLbl As System.Windows.Forms.Label
    Friend WithEvents PntGrp As System.Windows.Forms.TextBox
    Friend WithEvents DesLbl As System.Windows.Forms.Label
    Friend WithEvents PntDes As System.Windows.Forms.TextBox
    Friend WithEvents FigSel As System.Windows.Forms.Button
    Friend WithEvents FigRes As System.Windows.Forms.Label
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
