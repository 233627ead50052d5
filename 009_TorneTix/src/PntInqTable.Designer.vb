<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntInqTable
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
        Me.SrcFrm = New System.Windows.Forms.GroupBox()
        Me.GrpLbl = New System.Windows.Forms.Label()
        Me.GrpLst = New System.Windows.Forms.ComboBox()
        Me.NumLbl = New System.Windows.Forms.Label()
        Me.NumRng = New System.Windows.Forms.TextBox()
        Me.FmtFrm = New System.Windows.Forms.GroupBox()
        Me.HgtLbl = New System.Windows.Forms.Label()
        Me.TxtHgt = New System.Windows.Forms.TextBox()
        Me.DecLbl = New System.Windows.Forms.Label()
        Me.NumDec = New System.Windows.Forms.ComboBox()
        Me.ColNor = New System.Windows.Forms.CheckBox()
        Me.ColEas = New System.Windows.Forms.CheckBox()
        Me.ColElv = New System.Windows.Forms.CheckBox()
        Me.ColDes = New System.Windows.Forms.CheckBox()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SrcFrm.SuspendLayout()
        Me.FmtFrm.SuspendLayout()
        Me.SuspendLayout()
        '
        'SrcFrm
        '
        Me.SrcFrm.Controls.Add(Me.GrpLbl)
        Me.SrcFrm.Controls.Add(Me.GrpLst)
        Me.SrcFrm.Controls.Add(Me.NumLbl)
        Me.SrcFrm.Controls.Add(Me.NumRng)
        Me.SrcFrm.Location = New System.Drawing.Point(6, 6)
        Me.SrcFrm.Name = "SrcFrm"
        Me.SrcFrm.Size = New System.Drawing.Size(348, 76)
        Me.SrcFrm.TabIndex = 0
        Me.SrcFrm.TabStop = False
        Me.SrcFrm.Text = "Points"
        '
        'GrpLbl
        '
        Me.GrpLbl.AutoSize = True
        Me.GrpLbl.Location = New System.Drawing.Point(10, 22)
        Me.GrpLbl.Name = "GrpLbl"
        Me.GrpLbl.Size = New System.Drawing.Size(76, 13)
        Me.GrpLbl.TabIndex = 1
        Me.GrpLbl.Text = "Point Group:"
        '
        'GrpLst
        '
        Me.GrpLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GrpLst.FormattingEnabled = True
        Me.GrpLst.Location = New System.Drawing.Point(110, 18)
        Me.GrpLst.Name = "GrpLst"
        Me.GrpLst.Size = New System.Drawing.Size(226, 21)
        Me.GrpLst.TabIndex = 2
        '
        'NumLbl
        '
        Me.NumLbl.AutoSize = True
        Me.NumLbl.Location = New System.Drawing.Point(10, 50)
        Me.NumLbl.Name = "NumLbl"
        Me.NumLbl.Size = New System.Drawing.Size(82, 13)
        Me.NumLbl.TabIndex = 3
        Me.NumLbl.Text = "Number Range:"
        '
        'NumRng
        '
        Me.NumRng.Location = New System.Drawing.Point(110, 46)
        Me.NumRng.Name = "NumRng"
        Me.NumRng.Size = New System.Drawing.Size(226, 20)
        Me.NumRng.TabIndex = 4
        '
        'FmtFrm
        '
        Me.FmtFrm.Controls.Add(Me.HgtLbl)
        Me.FmtFrm.Controls.Add(Me.TxtHgt)
        Me.FmtFrm.Controls.Add(Me.DecLbl)
        Me.FmtFrm.Controls.Add(Me.NumDec)
        Me.FmtFrm.Controls.Add(Me.ColNor)
        Me.FmtFrm.Controls.Add(Me.ColEas)
        Me.FmtFrm.Controls.Add(Me.ColElv)
        Me.FmtFrm.Controls.Add(Me.ColDes)
        Me.FmtFrm.Location = New System.Drawing.Point(6, 86)
        Me.FmtFrm.Name = "FmtFrm"
        Me.FmtFrm.Size = New System.Drawing.Size(348, 110)
        Me.FmtFrm.TabIndex = 5
        Me.FmtFrm.TabStop = False
        Me.FmtFrm.Text = "Table"
        '
        'HgtLbl
        '
        Me.HgtLbl.AutoSize = True
        Me.HgtLbl.Location = New System.Drawing.Point(10, 22)
        Me.HgtLbl.Name = "HgtLbl"
        Me.HgtLbl.Size = New System.Drawing.Size(76, 13)
        Me.HgtLbl.TabIndex = 6
        Me.HgtLbl.Text = "Text Height:"
        '
        'TxtHgt
        '
        Me.TxtHgt.Location = New System.Drawing.Point(110, 18)
        Me.TxtHgt.Name = "TxtHgt"
        Me.TxtHgt.Size = New System.Drawing.Size(70, 20)
        Me.TxtHgt.TabIndex = 7
        '
        'DecLbl
        '
        Me.DecLbl.AutoSize = True
        Me.DecLbl.Location = New System.Drawing.Point(190, 22)
        Me.DecLbl.Name = "DecLbl"
        Me.DecLbl.Size = New System.Drawing.Size(58, 13)
        Me.DecLbl.TabIndex = 8
        Me.DecLbl.Text = "Decimals:"
        '
        'NumDec
        '
        Me.NumDec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.NumDec.FormattingEnabled = True
        Me.NumDec.Location = New System.Drawing.Point(266, 18)
        Me.NumDec.Name = "NumDec"
        Me.NumDec.Size = New System.Drawing.Size(70, 21)
        Me.NumDec.TabIndex = 9
        '
        'ColNor
        '
        Me.ColNor.AutoSize = True
        Me.ColNor.Location = New System.Drawing.Point(10, 50)
        Me.ColNor.Name = "ColNor"
        Me.ColNor.Size = New System.Drawing.Size(70, 17)
        Me.ColNor.TabIndex = 10
        Me.ColNor.Text = "Northing"
        Me.ColNor.UseVisualStyleBackColor = True
        '
        'ColEas
        '
        Me.ColEas.AutoSize = True
        Me.ColEas.Location = New System.Drawing.Point(110, 50)
        Me.ColEas.Name = "ColEas"
        Me.ColEas.Size = New System.Drawing.Size(64, 17)
        Me.ColEas.TabIndex = 11
        Me.ColEas.Text = "Easting"
        Me.ColEas.UseVisualStyleBackColor = True
        '
        'ColElv
        '
        Me.ColElv.AutoSize = True
        Me.ColElv.Location = New System.Drawing.Point(210, 50)
        Me.ColElv.Name = "ColElv"
        Me.ColElv.Size = New System.Drawing.Size(76, 17)
        Me.ColElv.TabIndex = 12
        Me.ColElv.Text = "Elevation"
        Me.ColElv.UseVisualStyleBackColor = True
        '
        'ColDes
        '
        Me.ColDes.AutoSize = True
        Me.ColDes.Location = New System.Drawing.Point(10, 78)
        Me.ColDes.Name = "ColDes"
        Me.ColDes.Size = New System.Drawing.Size(88, 17)
        Me.ColDes.TabIndex = 13
        Me.ColDes.Text = "Description"
        Me.ColDes.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(102, 202)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(80, 28)
        Me.Accept.TabIndex = 14
        Me.Accept.Text = "Place <"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(188, 202)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(80, 28)
        Me.Cancel.TabIndex = 15
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(274, 202)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(80, 28)
        Me.ShoHlp.TabIndex = 16
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PntInqTable
        '
        Me.AcceptButton = Me.Accept
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(360, 236)
        Me.Controls.Add(Me.SrcFrm)
        Me.Controls.Add(Me.FmtFrm)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.ShoHlp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PntInqTable"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Point Table"
        Me.SrcFrm.ResumeLayout(False)
        Me.SrcFrm.PerformLayout()
        Me.FmtFrm.ResumeLayout(False)
        Me.FmtFrm.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SrcFrm As System.Windows.Forms.GroupBox
    Friend WithEvents GrpLbl As System.Windows.Forms.Label
    Friend WithEvents GrpLst As System.Windows.Forms.ComboBox
    Friend WithEvents NumLbl As System.Windows.Forms.Label
    Friend WithEvents NumRng As System.Windows.Forms.TextBox
    Friend WithEvents FmtFrm As System.Windows.Forms.GroupBox
    Friend WithEvents HgtLbl As System.Windows.Forms.Label
    Friend WithEvents TxtHgt As System.Windows.Forms.TextBox
    Friend WithEvents DecLbl As System.Windows.Forms.Label
    Friend WithEvents NumDec As System.Windows.Forms.ComboBox
    Friend WithEvents ColNor As System.Windows.Forms.CheckBox
    Friend WithEvents ColEas As System.Windows.Forms.CheckBox
    Friend WithEvents ColElv As System.Windows.Forms.CheckBox
    Friend WithEvents ColDes As System.Windows.Forms.CheckBox
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
End Class
