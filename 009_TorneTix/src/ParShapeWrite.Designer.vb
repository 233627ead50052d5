<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParShapeWrite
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
        Me.ParFrm = New System.Windows.Forms.GroupBox()
        Me.ParLst = New System.Windows.Forms.CheckedListBox()
        Me.ParAll = New System.Windows.Forms.Button()
        Me.ParNon = New System.Windows.Forms.Button()
        Me.OutFrm = New System.Windows.Forms.GroupBox()
        Me.OutFil = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.ParFrm.SuspendLayout()
        Me.OutFrm.SuspendLayout()
        Me.SuspendLayout()
        '
        'ParFrm
        '
        Me.ParFrm.Controls.Add(Me.ParLst)
        Me.ParFrm.Controls.Add(Me.ParAll)
        Me.ParFrm.Controls.Add(Me.ParNon)
        Me.ParFrm.Location = New System.Drawing.Point(6, 6)
        Me.ParFrm.Name = "ParFrm"
        Me.ParFrm.Size = New System.Drawing.Size(348, 190)
        Me.ParFrm.TabIndex = 0
        Me.ParFrm.TabStop = False
        Me.ParFrm.Text = "Parcels"
        '
        'ParLst
        '
        Me.ParLst.CheckOnClick = True
        Me.ParLst.Location = New System.Drawing.Point(10, 18)
        Me.ParLst.Name = "ParLst"
        Me.ParLst.Size = New System.Drawing.Size(240, 160)
        Me.ParLst.TabIndex = 1
        '
        'ParAll
        '
        Me.ParAll.Location = New System.Drawing.Point(256, 18)
        Me.ParAll.Name = "ParAll"
        Me.ParAll.Size = New System.Drawing.Size(80, 26)
        Me.ParAll.TabIndex = 2
        Me.ParAll.Text = "All"
        Me.ParAll.UseVisualStyleBackColor = True
        '
        'ParNon
        '
        Me.ParNon.Location = New System.Drawing.Point(256, 48)
        Me.ParNon.Name = "ParNon"
        Me.ParNon.Size = New System.Drawing.Size(80, 26)
        Me.ParNon.TabIndex = 3
        Me.ParNon.Text = "None"
        Me.ParNon.UseVisualStyleBackColor = True
        '
        'OutFrm
        '
        Me.OutFrm.Controls.Add(Me.OutFil)
        Me.OutFrm.Controls.Add(Me.FilSel)
        Me.OutFrm.Location = New System.Drawing.Point(6, 200)
        Me.OutFrm.Name = "OutFrm"
        Me.OutFrm.Size = New System.Drawing.Size(348, 48)
        Me.OutFrm.TabIndex = 4
        Me.OutFrm.TabStop = False
        Me.OutFrm.Text = "Shape File"
        '
        'OutFil
        '
        Me.OutFil.Location = New System.Drawing.Point(10, 18)
        Me.OutFil.Name = "OutFil"
        Me.OutFil.Size = New System.Drawing.Size(290, 20)
        Me.OutFil.TabIndex = 5
        '
        'FilSel
        '
        Me.FilSel.Location = New System.Drawing.Point(304, 16)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(32, 23)
        Me.FilSel.TabIndex = 6
        Me.FilSel.Text = "..."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(102, 266)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 7
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(188, 266)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(274, 266)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 9
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'ParShapeWrite
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(360, 300)
        Me.Controls.Add(Me.ParFrm)
        Me.Controls.Add(Me.OutFrm)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ParShapeWrite"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Parcel Shapefile Write"
        Me.ParFrm.ResumeLayout(False)
        Me.ParFrm.PerformLayout()
        Me.OutFrm.ResumeLayout(False)
        Me.OutFrm.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ParFrm As System.Windows.Forms.GroupBox
    Friend WithEvents ParLst As System.Windows.Forms.CheckedListBox
    Friend WithEvents ParAll As System.Windows.Forms.Button
    Friend WithEvents ParNon As System.Windows.Forms.Button
    Friend WithEvents OutFrm As System.Windows.Forms.GroupBox
    Friend WithEvents OutFil As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
