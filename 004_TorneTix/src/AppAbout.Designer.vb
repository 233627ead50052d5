<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public NotInheritable Class AppAbout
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
    Friend WithEvents PicBox As System.Windows.Forms.PictureBox
    Friend WithEvents PrdNam As System.Windows.Forms.Label
    Friend WithEvents PrdVer As System.Windows.Forms.Label
    Friend WithEvents ComNam As System.Windows.Forms.Label
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents CpyNot As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AppAbout))
        Me.PicBox = New System.Windows.Forms.PictureBox()
        Me.PrdNam = New System.Windows.Forms.Label()
        Me.PrdVer = New System.Windows.Forms.Label()
        Me.CpyNot = New System.Windows.Forms.Label()
        Me.ComNam = New System.Windows.Forms.Label()
        Me.Accept = New System.Windows.Forms.Button()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.AsmNam = New System.Windows.Forms.Label()
        Me.ModLst = New System.Windows.Forms.CheckedListBox()
        Me.ModLic = New System.Windows.Forms.Button()
        Me.FilDat = New System.Windows.Forms.Label()
        Me.ImgLst = New System.Windows.Forms.ImageList(Me.components)
        Me.FrmLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'PicBox
        '
        Me.PicBox.BackColor = System.Drawing.Color.White
        Me.PicBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PicBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.PicBox.Location = New System.Drawing.Point(3, 3)
        Me.PicBox.Name = "PicBox"
        Me.FrmLyo.SetRowSpan(Me.PicBox, 7)
        Me.PicBox.Size = New System.Drawing.Size(127, 128)
        Me.PicBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PicBox.TabIndex = 0
        Me.PicBox.TabStop = False
        '
        'PrdNam
        '
        Me.PrdNam.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrdNam.AutoSize = True
        Me.PrdNam.Location = New System.Drawing.Point(135, 2)
        Me.PrdNam.Margin = New System.Windows.Forms.Padding(2)
        Me.PrdNam.Name = "PrdNam"
        Me.PrdNam.Size = New System.Drawing.Size(75, 13)
        Me.PrdNam.TabIndex = 0
        Me.PrdNam.Text = "Product Name"
        Me.PrdNam.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PrdVer
        '
        Me.PrdVer.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrdVer.AutoSize = True
        Me.PrdVer.Location = New System.Drawing.Point(135, 36)
        Me.PrdVer.Margin = New System.Windows.Forms.Padding(2)
        Me.PrdVer.Name = "PrdVer"
        Me.PrdVer.Size = New System.Drawing.Size(42, 13)
        Me.PrdVer.TabIndex = 0
        Me.PrdVer.Text = "Version"
        Me.PrdVer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CpyNot
        '
        Me.CpyNot.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CpyNot.AutoSize = True
        Me.CpyNot.Location = New System.Drawing.Point(135, 70)
        Me.CpyNot.Margin = New System.Windows.Forms.Padding(2)
        Me.CpyNot.Name = "CpyNot"
        Me.CpyNot.Size = New System.Drawing.Size(170, 13)
        Me.CpyNot.TabIndex = 0
        Me.CpyNot.Text = "Copyright"
        Me.CpyNot.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ComNam
        '
        Me.ComNam.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ComNam.AutoSize = True
        Me.ComNam.Location = New System.Drawing.Point(135, 87)
        Me.ComNam.Margin = New System.Windows.Forms.Padding(2)
        Me.ComNam.Name = "ComNam"
        Me.ComNam.Size = New System.Drawing.Size(82, 13)
        Me.ComNam.TabIndex = 0
        Me.ComNam.Text = "Company Name"
        Me.ComNam.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Accept
        '
        Me.Accept.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Accept.AutoSize = True
        Me.FrmLyo.SetColumnSpan(Me.Accept, 2)
        Me.Accept.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Accept.Location = New System.Drawing.Point(116, 260)
        Me.Accept.Margin = New System.Windows.Forms.Padding(0)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(75, 24)
        Me.Accept.TabIndex = 1
        Me.Accept.Text = "&OK"
        '
        'FrmLyo
        '
        Me.FrmLyo.AutoSize = True
        Me.FrmLyo.ColumnCount = 2
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 133.0!))
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.AsmNam, 1, 1)
        Me.FrmLyo.Controls.Add(Me.ModLst, 1, 6)
        Me.FrmLyo.Controls.Add(Me.ComNam, 1, 5)
        Me.FrmLyo.Controls.Add(Me.CpyNot, 1, 4)
        Me.FrmLyo.Controls.Add(Me.PrdNam, 1, 0)
        Me.FrmLyo.Controls.Add(Me.PicBox, 0, 0)
        Me.FrmLyo.Controls.Add(Me.Accept, 0, 8)
        Me.FrmLyo.Controls.Add(Me.ModLic, 1, 7)
        Me.FrmLyo.Controls.Add(Me.PrdVer, 1, 2)
        Me.FrmLyo.Controls.Add(Me.FilDat, 1, 3)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(6, 6)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 9
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.Size = New System.Drawing.Size(307, 284)
        Me.FrmLyo.TabIndex = 1
        '
        'AsmNam
        '
        Me.AsmNam.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AsmNam.AutoSize = True
        Me.AsmNam.Location = New System.Drawing.Point(135, 19)
        Me.AsmNam.Margin = New System.Windows.Forms.Padding(2)
        Me.AsmNam.Name = "AsmNam"
        Me.AsmNam.Size = New System.Drawing.Size(82, 13)
        Me.AsmNam.TabIndex = 3
        Me.AsmNam.Text = "Assembly Name"
        Me.AsmNam.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ModLst
        '
        Me.ModLst.BackColor = System.Drawing.SystemColors.Window
        Me.ModLst.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ModLst.FormattingEnabled = True
        Me.ModLst.Location = New System.Drawing.Point(136, 105)
        Me.ModLst.Name = "ModLst"
        Me.ModLst.Size = New System.Drawing.Size(168, 122)
        Me.ModLst.TabIndex = 2
        Me.ModLst.TabStop = False
        '
        'ModLic
        '
        Me.ModLic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ModLic.AutoSize = True
        Me.ModLic.Location = New System.Drawing.Point(136, 233)
        Me.ModLic.Name = "ModLic"
        Me.ModLic.Size = New System.Drawing.Size(168, 24)
        Me.ModLic.TabIndex = 0
        Me.ModLic.Text = "Enter License Code"
        Me.ModLic.UseVisualStyleBackColor = True
        '
        'FilDat
        '
        Me.FilDat.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.FilDat.AutoSize = True
        Me.FilDat.Location = New System.Drawing.Point(135, 53)
        Me.FilDat.Margin = New System.Windows.Forms.Padding(2)
        Me.FilDat.Name = "FilDat"
        Me.FilDat.Size = New System.Drawing.Size(46, 13)
        Me.FilDat.TabIndex = 4
        Me.FilDat.Text = "FileDate"
        Me.FilDat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImgLst
        '
        Me.ImgLst.ImageStream = CType(resources.GetObject("ImgLst.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLst.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgLst.Images.SetKeyName(0, "logo-db")
        Me.ImgLst.Images.SetKeyName(1, "logo-wb")
        '
        'AppAbout
        '
        Me.AutoSize = True
        Me.CancelButton = Me.Accept
        Me.ClientSize = New System.Drawing.Size(319, 296)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AppAbout"
        Me.Padding = New System.Windows.Forms.Padding(6)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ModLic As System.Windows.Forms.Button
    Friend WithEvents ModLst As System.Windows.Forms.CheckedListBox
    Friend WithEvents AsmNam As System.Windows.Forms.Label
    Friend WithEvents FilDat As System.Windows.Forms.Label
    Friend WithEvents ImgLst As System.Windows.Forms.ImageList
End Class
