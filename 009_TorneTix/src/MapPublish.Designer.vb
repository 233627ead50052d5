<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapPublish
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
        Me.LayLbl = New System.Windows.Forms.Label()
        Me.LayLst = New System.Windows.Forms.CheckedListBox()
        Me.LayAll = New System.Windows.Forms.Button()
        Me.LayNon = New System.Windows.Forms.Button()
        Me.TarLbl = New System.Windows.Forms.Label()
        Me.TarFil = New System.Windows.Forms.TextBox()
        Me.TarSel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LayLbl
        '
        Me.LayLbl.Location = New System.Drawing.Point(8, 6)
        Me.LayLbl.Name = "LayLbl"
        Me.LayLbl.Size = New System.Drawing.Size(200, 20)
        Me.LayLbl.Text = "Layers To Publish"
        Me.LayLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LayLst
        '
        Me.LayLst.Location = New System.Drawing.Point(8, 28)
        Me.LayLst.Name = "LayLst"
        Me.LayLst.Size = New System.Drawing.Size(280, 180)
        Me.LayLst.CheckOnClick = True
        '
        'LayAll
        '
        Me.LayAll.Location = New System.Drawing.Point(294, 28)
        Me.LayAll.Name = "LayAll"
        Me.LayAll.Size = New System.Drawing.Size(58, 26)
        Me.LayAll.Text = "All"
        Me.LayAll.UseVisualStyleBackColor = True
        '
        'LayNon
        '
        Me.LayNon.Location = New System.Drawing.Point(294, 58)
        Me.LayNon.Name = "LayNon"
        Me.LayNon.Size = New System.Drawing.Size(58, 26)
        Me.LayNon.Text = "None"
        Me.LayNon.UseVisualStyleBackColor = True
        '
        'TarLbl
        '
        Me.TarLbl.Location = New System.Drawing.Point(8, 214)
        Me.TarLbl.Name = "TarLbl"
        Me.TarLbl.Size = New System.Drawing.Size(60, 21)
        Me.TarLbl.Text = "Target"
        Me.TarLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TarFil
        '
        Me.TarFil.Location = New System.Drawing.Point(70, 214)
        Me.TarFil.Name = "TarFil"
        Me.TarFil.Size = New System.Drawing.Size(248, 21)
        Me.TarFil.Text = ""
        '
        'TarSel
        '
        Me.TarSel.Location = New System.Drawing.Point(322, 213)
        Me.TarSel.Name = "TarSel"
        Me.TarSel.Size = New System.Drawing.Size(30, 23)
        Me.TarSel.Text = ".."
        Me.TarSel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 268)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(210, 268)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(284, 268)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.LayLbl)
        Me.Controls.Add(Me.LayLst)
        Me.Controls.Add(Me.LayAll)
        Me.Controls.Add(Me.LayNon)
        Me.Controls.Add(Me.TarLbl)
        Me.Controls.Add(Me.TarFil)
        Me.Controls.Add(Me.TarSel)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'MapPublish
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 300)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Map Publish"
        Me.Name = "MapPublish"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LayLbl As System.Windows.Forms.Label
    Friend WithEvents LayLst As System.Windows.Forms.CheckedListBox
    Friend WithEvents LayAll As System.Windows.Forms.Button
    Friend WithEvents LayNon As System.Windows.Forms.Button
    Friend WithEvents TarLbl As System.Windows.Forms.Label
    Friend WithEvents TarFil As System.Windows.Forms.TextBox
    Friend WithEvents TarSel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
