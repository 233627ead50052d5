<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppProject
    Inherits System.Windows.Forms.UserControl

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
        Me.PrjRef = New System.Windows.Forms.Button()
        Me.PrjZom = New System.Windows.Forms.Button()
        Me.PrjTre = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'PrjRef
        '
        Me.PrjRef.Location = New System.Drawing.Point(4, 4)
        Me.PrjRef.Name = "PrjRef"
        Me.PrjRef.Size = New System.Drawing.Size(70, 24)
        Me.PrjRef.Text = "Refresh"
        Me.PrjRef.UseVisualStyleBackColor = True
        '
        'PrjZom
        '
        Me.PrjZom.Location = New System.Drawing.Point(78, 4)
        Me.PrjZom.Name = "PrjZom"
        Me.PrjZom.Size = New System.Drawing.Size(70, 24)
        Me.PrjZom.Text = "Zoom"
        Me.PrjZom.UseVisualStyleBackColor = True
        '
        'PrjTre
        '
        Me.PrjTre.Location = New System.Drawing.Point(4, 32)
        Me.PrjTre.Name = "PrjTre"
        Me.PrjTre.Size = New System.Drawing.Size(192, 264)
        Me.PrjTre.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PrjTre.HideSelection = False
        Me.Controls.Add(Me.PrjRef)
        Me.Controls.Add(Me.PrjZom)
        Me.Controls.Add(Me.PrjTre)
        '
        'AppProject
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(200, 300)
        Me.Name = "AppProject"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PrjRef As System.Windows.Forms.Button
    Friend WithEvents PrjZom As System.Windows.Forms.Button
    Friend WithEvents PrjTre As System.Windows.Forms.TreeView
End Class
