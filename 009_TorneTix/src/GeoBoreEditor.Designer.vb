<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeoBoreEditor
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
        Me.CorLbl = New System.Windows.Forms.Label()
        Me.CorLst = New System.Windows.Forms.ComboBox()
        Me.BorCol = New System.Windows.Forms.Label()
        Me.ReCalc = New System.Windows.Forms.Button()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CorLbl
        '
        Me.CorLbl.Location = New System.Drawing.Point(8, 8)
        Me.CorLbl.Name = "CorLbl"
        Me.CorLbl.Size = New System.Drawing.Size(60, 21)
        Me.CorLbl.Text = "Borehole"
        Me.CorLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CorLst
        '
        Me.CorLst.Location = New System.Drawing.Point(70, 8)
        Me.CorLst.Name = "CorLst"
        Me.CorLst.Size = New System.Drawing.Size(170, 21)
        Me.CorLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CorLst.Sorted = True
        '
        'BorCol
        '
        Me.BorCol.Location = New System.Drawing.Point(250, 8)
        Me.BorCol.Name = "BorCol"
        Me.BorCol.Size = New System.Drawing.Size(180, 21)
        Me.BorCol.Text = ""
        Me.BorCol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReCalc
        '
        Me.ReCalc.Location = New System.Drawing.Point(460, 6)
        Me.ReCalc.Name = "ReCalc"
        Me.ReCalc.Size = New System.Drawing.Size(92, 25)
        Me.ReCalc.Text = "Recalculate"
        Me.ReCalc.UseVisualStyleBackColor = True
        '
        'WrkGrd
        '
        Me.WrkGrd.Location = New System.Drawing.Point(8, 36)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.Size = New System.Drawing.Size(544, 284)
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.RowHeadersWidth = 24
        Me.WrkGrd.AllowUserToAddRows = True
        Me.WrkGrd.AllowUserToDeleteRows = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(6, 328)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(60, 26)
        Me.ShoHlp.Text = "Help"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(410, 328)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(70, 26)
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Location = New System.Drawing.Point(484, 328)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(70, 26)
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Controls.Add(Me.CorLbl)
        Me.Controls.Add(Me.CorLst)
        Me.Controls.Add(Me.BorCol)
        Me.Controls.Add(Me.ReCalc)
        Me.Controls.Add(Me.WrkGrd)
        Me.Controls.Add(Me.ShoHlp)
        Me.Controls.Add(Me.Accept)
        Me.Controls.Add(Me.Cancel)
        '
        'GeoBoreEditor
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 360)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Borehole Editor"
        Me.Name = "GeoBoreEditor"
        CType(Me.WrkGrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CorLbl As System.Windows.Forms.Label
    Friend WithEvents CorLst As System.Windows.Forms.ComboBox
    Friend WithEvents BorCol As System.Windows.Forms.Label
    Friend WithEvents ReCalc As System.Windows.Forms.Button
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
End Class
