<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurMultiProc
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
        Me.SurLst = New System.Windows.Forms.CheckedListBox()
        Me.SelAll = New System.Windows.Forms.Button()
        Me.SelNon = New System.Windows.Forms.Button()
        Me.PrcFrm = New System.Windows.Forms.GroupBox()
        Me.PrcExp = New System.Windows.Forms.RadioButton()
        Me.PrcDrw = New System.Windows.Forms.RadioButton()
        Me.PrcDel = New System.Windows.Forms.RadioButton()
        Me.OutFol = New System.Windows.Forms.TextBox()
        Me.FolSel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OutExt = New System.Windows.Forms.ComboBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'SurLst
        '
        Me.SurLst.Location = New System.Drawing.Point(12, 12)
        Me.SurLst.Name = "SurLst"
        Me.SurLst.Size = New System.Drawing.Size(320, 180)
        Me.SurLst.TabIndex = 0
        Me.SurLst.CheckOnClick = True
        '
        'SelAll
        '
        Me.SelAll.Location = New System.Drawing.Point(12, 198)
        Me.SelAll.Name = "SelAll"
        Me.SelAll.Size = New System.Drawing.Size(75, 24)
        Me.SelAll.TabIndex = 1
        Me.SelAll.Text = "All"
        '
        'SelNon
        '
        Me.SelNon.Location = New System.Drawing.Point(93, 198)
        Me.SelNon.Name = "SelNon"
        Me.SelNon.Size = New System.Drawing.Size(75, 24)
        Me.SelNon.TabIndex = 2
        Me.SelNon.Text = "None"
        '
        'PrcFrm
        '
        Me.PrcFrm.Location = New System.Drawing.Point(12, 228)
        Me.PrcFrm.Name = "PrcFrm"
        Me.PrcFrm.Size = New System.Drawing.Size(320, 110)
        Me.PrcFrm.TabIndex = 3
        Me.PrcFrm.Text = "Process"
        '
        'PrcExp
        '
        Me.PrcExp.AutoSize = True
        Me.PrcExp.Location = New System.Drawing.Point(24, 248)
        Me.PrcExp.Name = "PrcExp"
        Me.PrcExp.TabIndex = 4
        Me.PrcExp.Text = "Export To Folder"
        '
        'PrcDrw
        '
        Me.PrcDrw.AutoSize = True
        Me.PrcDrw.Location = New System.Drawing.Point(150, 248)
        Me.PrcDrw.Name = "PrcDrw"
        Me.PrcDrw.TabIndex = 5
        Me.PrcDrw.Text = "Redraw"
        '
        'PrcDel
        '
        Me.PrcDel.AutoSize = True
        Me.PrcDel.Location = New System.Drawing.Point(240, 248)
        Me.PrcDel.Name = "PrcDel"
        Me.PrcDel.TabIndex = 6
        Me.PrcDel.Text = "Remove"
        '
        'OutFol
        '
        Me.OutFol.Location = New System.Drawing.Point(24, 276)
        Me.OutFol.Name = "OutFol"
        Me.OutFol.Size = New System.Drawing.Size(260, 20)
        Me.OutFol.TabIndex = 7
        '
        'FolSel
        '
        Me.FolSel.Location = New System.Drawing.Point(290, 274)
        Me.FolSel.Name = "FolSel"
        Me.FolSel.Size = New System.Drawing.Size(32, 24)
        Me.FolSel.TabIndex = 8
        Me.FolSel.Text = "..."
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 307)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "File Type:"
        '
        'OutExt
        '
        Me.OutExt.Location = New System.Drawing.Point(100, 304)
        Me.OutExt.Name = "OutExt"
        Me.OutExt.Size = New System.Drawing.Size(80, 21)
        Me.OutExt.TabIndex = 9
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(101, 348)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(75, 25)
        Me.ShoHlp.TabIndex = 10
        Me.ShoHlp.Text = "Help"
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(182, 348)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(75, 25)
        Me.Cancel.TabIndex = 11
        Me.Cancel.Text = "Cancel"
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(263, 348)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 25)
        Me.Accept.TabIndex = 12
        Me.Accept.Text = "OK"
        '
        'SurMultiProc
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(344, 382)
        Me.Controls.Add(Me.SurLst)
        Me.Controls.Add(Me.SelAll)
        Me.Controls.Add(Me.SelNon)
        Me.Controls.Add(Me.PrcExp)
        Me.Controls.Add(Me.PrcDrw)
        Me.Controls.Add(Me.PrcDel)
        Me.Controls.Add(Me.OutFol)
        Me.Controls.Add(Me.FolSel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.OutExt)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.PrcFrm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SurMultiProc"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Surface Multi Process"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SurLst As System.Windows.Forms.CheckedListBox
    Friend WithEvents SelAll As System.Windows.Forms.Button
    Friend WithEvents SelNon As System.Windows.Forms.Button
    Friend WithEvents PrcFrm As System.Windows.Forms.GroupBox
    Friend WithEvents PrcExp As System.Windows.Forms.RadioButton
    Friend WithEvents PrcDrw As System.Windows.Forms.RadioButton
    Friend WithEvents PrcDel As System.Windows.Forms.RadioButton
    Friend WithEvents OutFol As System.Windows.Forms.TextBox
    Friend WithEvents FolSel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OutExt As System.Windows.Forms.ComboBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
End Class
