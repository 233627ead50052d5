<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntGroupMgr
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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GrpLst = New System.Windows.Forms.ListBox()
        Me.NamLbl = New System.Windows.Forms.Label()
        Me.GrpNam = New System.Windows.Forms.TextBox()
        Me.DesLbl = New System.Windows.Forms.Label()
        Me.GrpDes = New System.Windows.Forms.TextBox()
        Me.DesSet = New System.Windows.Forms.Button()
        Me.RngLbl = New System.Windows.Forms.Label()
        Me.GrpRng = New System.Windows.Forms.TextBox()
        Me.GrpNew = New System.Windows.Forms.Button()
        Me.GrpCpy = New System.Windows.Forms.Button()
        Me.GrpRen = New System.Windows.Forms.Button()
        Me.GrpDel = New System.Windows.Forms.Button()
        Me.PntAdd = New System.Windows.Forms.Button()
        Me.PntRem = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'GrpLst
        '
        Me.GrpLst.Sorted = True
        Me.GrpLst.Location = New System.Drawing.Point(6, 6)
        Me.GrpLst.Name = "GrpLst"
        Me.GrpLst.Size = New System.Drawing.Size(200, 284)
        Me.GrpLst.TabIndex = 0
        '
        'NamLbl
        '
        Me.NamLbl.AutoSize = True
        Me.NamLbl.Location = New System.Drawing.Point(212, 6)
        Me.NamLbl.Name = "NamLbl"
        Me.NamLbl.Size = New System.Drawing.Size(70, 13)
        Me.NamLbl.TabIndex = 1
        Me.NamLbl.Text = "Group Name:"
        '
        'GrpNam
        '
        Me.GrpNam.Location = New System.Drawing.Point(212, 22)
        Me.GrpNam.Name = "GrpNam"
        Me.GrpNam.Size = New System.Drawing.Size(202, 20)
        Me.GrpNam.TabIndex = 2
        '
        'DesLbl
        '
        Me.DesLbl.AutoSize = True
        Me.DesLbl.Location = New System.Drawing.Point(212, 48)
        Me.DesLbl.Name = "DesLbl"
        Me.DesLbl.Size = New System.Drawing.Size(76, 13)
        Me.DesLbl.TabIndex = 3
        Me.DesLbl.Text = "Description:"
        '
        'GrpDes
        '
        Me.GrpDes.Location = New System.Drawing.Point(212, 64)
        Me.GrpDes.Name = "GrpDes"
        Me.GrpDes.Size = New System.Drawing.Size(156, 20)
        Me.GrpDes.TabIndex = 4
        '
        'DesSet
        '
        Me.DesSet.Location = New System.Drawing.Point(372, 62)
        Me.DesSet.Name = "DesSet"
        Me.DesSet.Size = New System.Drawing.Size(42, 23)
        Me.DesSet.TabIndex = 5
        Me.DesSet.Text = "Set"
        Me.DesSet.UseVisualStyleBackColor = True
        '
        'RngLbl
        '
        Me.RngLbl.AutoSize = True
        Me.RngLbl.Location = New System.Drawing.Point(212, 90)
        Me.RngLbl.Name = "RngLbl"
        Me.RngLbl.Size = New System.Drawing.Size(46, 13)
        Me.RngLbl.TabIndex = 6
        Me.RngLbl.Text = "Points:"
        '
        'GrpRng
        '
        Me.GrpRng.ReadOnly = True
        Me.GrpRng.Multiline = True
        Me.GrpRng.Location = New System.Drawing.Point(212, 106)
        Me.GrpRng.Name = "GrpRng"
        Me.GrpRng.Size = New System.Drawing.Size(202, 60)
        Me.GrpRng.TabIndex = 7
        '
        'GrpNew
        '
        Me.GrpNew.Location = New System.Drawing.Point(212, 172)
        Me.GrpNew.Name = "GrpNew"
        Me.GrpNew.Size = New System.Drawing.Size(100, 26)
        Me.GrpNew.TabIndex = 8
        Me.GrpNew.Text = "New"
        Me.GrpNew.UseVisualStyleBackColor = True
        '
        'GrpCpy
        '
        Me.GrpCpy.Location = New System.Drawing.Point(314, 172)
        Me.GrpCpy.Name = "GrpCpy"
        Me.GrpCpy.Size = New System.Drawing.Size(100, 26)
        Me.GrpCpy.TabIndex = 9
        Me.GrpCpy.Text = "Copy"
        Me.GrpCpy.UseVisualStyleBackColor = True
        '
        'GrpRen
        '
        Me.GrpRen.Location = New System.Drawing.Point(212, 202)
        Me.GrpRen.Name = "GrpRen"
        Me.GrpRen.Size = New System.Drawing.Size(100, 26)
        Me.GrpRen.TabIndex = 10
        Me.GrpRen.Text = "Rename"
        Me.GrpRen.UseVisualStyleBackColor = True
        '
        'GrpDel
        '
        Me.GrpDel.Location = New System.Drawing.Point(314, 202)
        Me.GrpDel.Name = "GrpDel"
        Me.GrpDel.Size = New System.Drawing.Size(100, 26)
        Me.GrpDel.TabIndex = 11
        Me.GrpDel.Text = "Delete"
        Me.GrpDel.UseVisualStyleBackColor = True
        '
        'PntAdd
        '
        Me.PntAdd.Location = New System.Drawing.Point(212, 232)
        Me.PntAdd.Name = "PntAdd"
        Me.PntAdd.Size = New System.Drawing.Size(100, 26)
        Me.PntAdd.TabIndex = 12
        Me.PntAdd.Text = "< Add Points"
        Me.PntAdd.UseVisualStyleBackColor = True
        '
        'PntRem
        '
        Me.PntRem.Location = New System.Drawing.Point(314, 232)
        Me.PntRem.Name = "PntRem"
        Me.PntRem.Size = New System.Drawing.Size(100, 26)
        Me.PntRem.TabIndex = 13
        Me.PntRem.Text = "< Remove Points"
        Me.PntRem.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(248, 296)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 14
        Me.Cancel.Text = "Close"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(334, 296)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 15
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntGroupMgr
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(420, 330)
        Me.Controls.Add(Me.GrpLst)
        Me.Controls.Add(Me.NamLbl)
        Me.Controls.Add(Me.GrpNam)
        Me.Controls.Add(Me.DesLbl)
        Me.Controls.Add(Me.GrpDes)
        Me.Controls.Add(Me.DesSet)
        Me.Controls.Add(Me.RngLbl)
        Me.Controls.Add(Me.GrpRng)
        Me.Controls.Add(Me.GrpNew)
        Me.Controls.Add(Me.GrpCpy)
        Me.Controls.Add(Me.GrpRen)
        Me.Controls.Add(Me.GrpDel)
        Me.Controls.Add(Me.PntAdd)
        Me.Controls.Add(Me.PntRem)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntGroupMgr"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point Group Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GrpLst As System.Windows.Forms.ListBox
    Friend WithEvents NamLbl As System.Windows.Forms.Label
    Friend WithEvents GrpNam As System.Windows.Forms.TextBox
    Friend WithEvents DesLbl As System.Windows.Forms.Label
    Friend WithEvents GrpDes As System.Windows.Forms.TextBox
    Friend WithEvents DesSet As System.Windows.Forms.Button
    Friend WithEvents RngLbl As System.Windows.Forms.Label
    Friend WithEvents GrpRng As System.Windows.Forms.TextBox
    Friend WithEvents GrpNew As System.Windows.Forms.Button
    Friend WithEvents GrpCpy As System.Windows.Forms.Button
    Friend WithEvents GrpRen As System.Windows.Forms.Button
    Friend WithEvents GrpDel As System.Windows.Forms.Button
    Friend WithEvents PntAdd As System.Windows.Forms.Button
    Friend WithEvents PntRem As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
