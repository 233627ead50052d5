<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParDetReport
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
        Me.ParLst = New System.Windows.Forms.CheckedListBox()
        Me.ParAll = New System.Windows.Forms.Button()
        Me.ParNon = New System.Windows.Forms.Button()
        Me.RepGen = New System.Windows.Forms.Button()
        Me.RepTxt = New System.Windows.Forms.TextBox()
        Me.OutLbl = New System.Windows.Forms.Label()
        Me.OutFil = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ParLst
        '
        Me.ParLst.CheckOnClick = True
        Me.ParLst.Location = New System.Drawing.Point(6, 6)
        Me.ParLst.Name = "ParLst"
        Me.ParLst.Size = New System.Drawing.Size(170, 290)
        Me.ParLst.TabIndex = 0
        '
        'ParAll
        '
        Me.ParAll.Location = New System.Drawing.Point(6, 300)
        Me.ParAll.Name = "ParAll"
        Me.ParAll.Size = New System.Drawing.Size(84, 26)
        Me.ParAll.TabIndex = 1
        Me.ParAll.Text = "All"
        Me.ParAll.UseVisualStyleBackColor = True
        '
        'ParNon
        '
        Me.ParNon.Location = New System.Drawing.Point(92, 300)
        Me.ParNon.Name = "ParNon"
        Me.ParNon.Size = New System.Drawing.Size(84, 26)
        Me.ParNon.TabIndex = 2
        Me.ParNon.Text = "None"
        Me.ParNon.UseVisualStyleBackColor = True
        '
        'RepGen
        '
        Me.RepGen.Location = New System.Drawing.Point(6, 330)
        Me.RepGen.Name = "RepGen"
        Me.RepGen.Size = New System.Drawing.Size(170, 26)
        Me.RepGen.TabIndex = 3
        Me.RepGen.Text = "Report"
        Me.RepGen.UseVisualStyleBackColor = True
        '
        'RepTxt
        '
        Me.RepTxt.Multiline = True
        Me.RepTxt.ReadOnly = True
        Me.RepTxt.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.RepTxt.WordWrap = False
        Me.RepTxt.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.RepTxt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RepTxt.Location = New System.Drawing.Point(182, 6)
        Me.RepTxt.Name = "RepTxt"
        Me.RepTxt.Size = New System.Drawing.Size(452, 350)
        Me.RepTxt.TabIndex = 4
        '
        'OutLbl
        '
        Me.OutLbl.AutoSize = True
        Me.OutLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OutLbl.Location = New System.Drawing.Point(6, 374)
        Me.OutLbl.Name = "OutLbl"
        Me.OutLbl.Size = New System.Drawing.Size(76, 13)
        Me.OutLbl.TabIndex = 5
        Me.OutLbl.Text = "Report File:"
        '
        'OutFil
        '
        Me.OutFil.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OutFil.Location = New System.Drawing.Point(84, 370)
        Me.OutFil.Name = "OutFil"
        Me.OutFil.Size = New System.Drawing.Size(500, 20)
        Me.OutFil.TabIndex = 6
        '
        'FilSel
        '
        Me.FilSel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilSel.Location = New System.Drawing.Point(590, 368)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(44, 23)
        Me.FilSel.TabIndex = 7
        Me.FilSel.Text = "..."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(382, 406)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 8
        Me.Accept.Text = "Save"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(468, 406)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 9
        Me.Cancel.Text = "Close"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(554, 406)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 10
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'ParDetReport
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(640, 440)
        Me.Controls.Add(Me.ParLst)
        Me.Controls.Add(Me.ParAll)
        Me.Controls.Add(Me.ParNon)
        Me.Controls.Add(Me.RepGen)
        Me.Controls.Add(Me.RepTxt)
        Me.Controls.Add(Me.OutLbl)
        Me.Controls.Add(Me.OutFil)
        Me.Controls.Add(Me.FilSel)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.MinimumSize = New System.Drawing.Size(656, 479)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ParDetReport"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Parcel Detail Report"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ParLst As System.Windows.Forms.CheckedListBox
    Friend WithEvents ParAll As System.Windows.Forms.Button
    Friend WithEvents ParNon As System.Windows.Forms.Button
    Friend WithEvents RepGen As System.Windows.Forms.Button
    Friend WithEvents RepTxt As System.Windows.Forms.TextBox
    Friend WithEvents OutLbl As System.Windows.Forms.Label
    Friend WithEvents OutFil As System.Windows.Forms.TextBox
    Friend WithEvents FilSel As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
