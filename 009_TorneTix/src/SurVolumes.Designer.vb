<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SurVolumes
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BasFrm = New System.Windows.Forms.GroupBox()
        Me.BasLay = New System.Windows.Forms.CheckedListBox()
        Me.CmpFrm = New System.Windows.Forms.GroupBox()
        Me.CmpLay = New System.Windows.Forms.CheckedListBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ResFrm = New System.Windows.Forms.GroupBox()
        Me.ResGrd = New System.Windows.Forms.DataGridView()
        Me.TooStr = New System.Windows.Forms.ToolStrip()
        Me.ClpCpy = New System.Windows.Forms.ToolStripButton()
        Me.FilSav = New System.Windows.Forms.ToolStripButton()
        Me.GrdPrt = New System.Windows.Forms.ToolStripButton()
        Me.DrwTbl = New System.Windows.Forms.ToolStripButton()
        Me.ExpExl = New System.Windows.Forms.ToolStripButton()
        Me.ExpWrd = New System.Windows.Forms.ToolStripButton()
        Me.CalVol = New System.Windows.Forms.Button()
        Me.OptFrm = New System.Windows.Forms.GroupBox()
        Me.OptLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ObjPik = New System.Windows.Forms.Button()
        Me.ProLbl = New System.Windows.Forms.Label()
        Me.SizLbl = New System.Windows.Forms.Label()
        Me.TarGrd = New System.Windows.Forms.TextBox()
        Me.CutLbl = New System.Windows.Forms.Label()
        Me.CutFac = New System.Windows.Forms.TextBox()
        Me.AllLbl = New System.Windows.Forms.Label()
        Me.FilLbl = New System.Windows.Forms.Label()
        Me.FilFac = New System.Windows.Forms.TextBox()
        Me.IgnZer = New System.Windows.Forms.CheckBox()
        Me.AppBnd = New System.Windows.Forms.CheckBox()
        Me.AppBrk = New System.Windows.Forms.CheckBox()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ColTyp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColVol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColAdj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColAre = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BasFrm.SuspendLayout()
        Me.CmpFrm.SuspendLayout()
        Me.ResFrm.SuspendLayout()
        Me.TooStr.SuspendLayout()
        Me.OptFrm.SuspendLayout()
        Me.OptLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.BtnLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'BasFrm
        '
        Me.BasFrm.Controls.Add(Me.BasLay)
        Me.BasFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BasFrm.Location = New System.Drawing.Point(3, 3)
        Me.BasFrm.Name = "BasFrm"
        Me.BasFrm.Padding = New System.Windows.Forms.Padding(6)
        Me.BasFrm.Size = New System.Drawing.Size(175, 150)
        Me.BasFrm.TabIndex = 0
        Me.BasFrm.TabStop = False
        Me.BasFrm.Text = "Base Layers"
        '
        'BasLay
        '
        Me.BasLay.BackColor = System.Drawing.SystemColors.Window
        Me.BasLay.CheckOnClick = True
        Me.BasLay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BasLay.Location = New System.Drawing.Point(6, 19)
        Me.BasLay.Name = "BasLay"
        Me.BasLay.Size = New System.Drawing.Size(163, 125)
        Me.BasLay.Sorted = True
        Me.BasLay.TabIndex = 0
        '
        'CmpFrm
        '
        Me.CmpFrm.Controls.Add(Me.CmpLay)
        Me.CmpFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CmpFrm.Location = New System.Drawing.Point(184, 3)
        Me.CmpFrm.Name = "CmpFrm"
        Me.CmpFrm.Padding = New System.Windows.Forms.Padding(6)
        Me.CmpFrm.Size = New System.Drawing.Size(174, 150)
        Me.CmpFrm.TabIndex = 1
        Me.CmpFrm.TabStop = False
        Me.CmpFrm.Text = "Compare Layers"
        '
        'CmpLay
        '
        Me.CmpLay.BackColor = System.Drawing.SystemColors.Window
        Me.CmpLay.CheckOnClick = True
        Me.CmpLay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CmpLay.Location = New System.Drawing.Point(6, 19)
        Me.CmpLay.Name = "CmpLay"
        Me.CmpLay.Size = New System.Drawing.Size(162, 125)
        Me.CmpLay.Sorted = True
        Me.CmpLay.TabIndex = 0
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(177, 1)
        Me.ShoHlp.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(81, 27)
        Me.ShoHlp.TabIndex = 6
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(90, 1)
        Me.Cancel.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(81, 27)
        Me.Cancel.TabIndex = 5
        Me.Cancel.Text = "Exit"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ResFrm
        '
        Me.FrmLyo.SetColumnSpan(Me.ResFrm, 2)
        Me.ResFrm.Controls.Add(Me.ResGrd)
        Me.ResFrm.Controls.Add(Me.TooStr)
        Me.ResFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResFrm.Location = New System.Drawing.Point(3, 280)
        Me.ResFrm.Name = "ResFrm"
        Me.ResFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.ResFrm.Size = New System.Drawing.Size(355, 160)
        Me.ResFrm.TabIndex = 3
        Me.ResFrm.TabStop = False
        Me.ResFrm.Text = "Results"
        '
        'ResGrd
        '
        Me.ResGrd.AllowUserToAddRows = False
        Me.ResGrd.AllowUserToDeleteRows = False
        Me.ResGrd.AllowUserToResizeRows = False
        Me.ResGrd.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.ResGrd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ResGrd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.ResGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ResGrd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColTyp, Me.ColVol, Me.ColAdj, Me.ColAre})
        Me.ResGrd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResGrd.Location = New System.Drawing.Point(6, 42)
        Me.ResGrd.Name = "ResGrd"
        Me.ResGrd.RowHeadersVisible = False
        Me.ResGrd.RowTemplate.Height = 18
        Me.ResGrd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.ResGrd.Size = New System.Drawing.Size(343, 112)
        Me.ResGrd.TabIndex = 26
        '
        'TooStr
        '
        Me.TooStr.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TooStr.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClpCpy, Me.FilSav, Me.GrdPrt, Me.DrwTbl, Me.ExpExl, Me.ExpWrd})
        Me.TooStr.Location = New System.Drawing.Point(6, 16)
        Me.TooStr.Name = "TooStr"
        Me.TooStr.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.TooStr.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.TooStr.Size = New System.Drawing.Size(343, 26)
        Me.TooStr.TabIndex = 27
        Me.TooStr.Text = "ToolStrip1"
        '
        'ClpCpy
        '
        Me.ClpCpy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ClpCpy.Image = My.Resources.Resources.COPY_DK
        Me.ClpCpy.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ClpCpy.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ClpCpy.Name = "ClpCpy"
        Me.ClpCpy.Size = New System.Drawing.Size(23, 20)
        Me.ClpCpy.Tag = "COPY"
        Me.ClpCpy.Text = "Copy to Clipboard"
        '
        'FilSav
        '
        Me.FilSav.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FilSav.Image = My.Resources.Resources.SAVE_DK
        Me.FilSav.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.FilSav.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.FilSav.Name = "FilSav"
        Me.FilSav.Size = New System.Drawing.Size(23, 20)
        Me.FilSav.Tag = "SAVE"
        Me.FilSav.Text = "Save"
        '
        'GrdPrt
        '
        Me.GrdPrt.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GrdPrt.Image = My.Resources.Resources.PRINT_DK
        Me.GrdPrt.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.GrdPrt.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.GrdPrt.Name = "GrdPrt"
        Me.GrdPrt.Size = New System.Drawing.Size(23, 20)
        Me.GrdPrt.Tag = "PRINT"
        Me.GrdPrt.Text = "Display in Browser"
        '
        'DrwTbl
        '
        Me.DrwTbl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DrwTbl.Image = My.Resources.Resources.CAD_DK
        Me.DrwTbl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.DrwTbl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.DrwTbl.Name = "DrwTbl"
        Me.DrwTbl.Size = New System.Drawing.Size(23, 20)
        Me.DrwTbl.Tag = "CAD"
        Me.DrwTbl.Text = "Place as Table"
        '
        'ExpExl
        '
        Me.ExpExl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExpExl.Image = My.Resources.Resources.EXCEL_DK
        Me.ExpExl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ExpExl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ExpExl.Name = "ExpExl"
        Me.ExpExl.Size = New System.Drawing.Size(23, 20)
        Me.ExpExl.Tag = "EXCEL"
        Me.ExpExl.Text = "Export To Excel"
        '
        'ExpWrd
        '
        Me.ExpWrd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExpWrd.Image = My.Resources.Resources.WORD_DK
        Me.ExpWrd.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ExpWrd.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ExpWrd.Name = "ExpWrd"
        Me.ExpWrd.Size = New System.Drawing.Size(23, 20)
        Me.ExpWrd.Tag = "WORD"
        Me.ExpWrd.Text = "Export to Word"
        '
        'CalVol
        '
        Me.CalVol.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.CalVol.Location = New System.Drawing.Point(3, 1)
        Me.CalVol.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.CalVol.Name = "CalVol"
        Me.CalVol.Size = New System.Drawing.Size(81, 27)
        Me.CalVol.TabIndex = 4
        Me.CalVol.Text = "Calculate"
        Me.CalVol.UseVisualStyleBackColor = True
        '
        'OptFrm
        '
        Me.OptFrm.AutoSize = True
        Me.FrmLyo.SetColumnSpan(Me.OptFrm, 2)
        Me.OptFrm.Controls.Add(Me.OptLyo)
        Me.OptFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptFrm.Location = New System.Drawing.Point(3, 159)
        Me.OptFrm.Name = "OptFrm"
        Me.OptFrm.Padding = New System.Windows.Forms.Padding(6)
        Me.OptFrm.Size = New System.Drawing.Size(355, 115)
        Me.OptFrm.TabIndex = 2
        Me.OptFrm.TabStop = False
        Me.OptFrm.Text = "Options"
        '
        'OptLyo
        '
        Me.OptLyo.AutoSize = True
        Me.OptLyo.ColumnCount = 4
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.OptLyo.Controls.Add(Me.ObjPik, 1, 0)
        Me.OptLyo.Controls.Add(Me.ProLbl, 0, 0)
        Me.OptLyo.Controls.Add(Me.SizLbl, 0, 1)
        Me.OptLyo.Controls.Add(Me.TarGrd, 1, 1)
        Me.OptLyo.Controls.Add(Me.CutLbl, 0, 2)
        Me.OptLyo.Controls.Add(Me.CutFac, 1, 2)
        Me.OptLyo.Controls.Add(Me.AllLbl, 2, 0)
        Me.OptLyo.Controls.Add(Me.FilLbl, 0, 3)
        Me.OptLyo.Controls.Add(Me.FilFac, 1, 3)
        Me.OptLyo.Controls.Add(Me.IgnZer, 3, 1)
        Me.OptLyo.Controls.Add(Me.AppBnd, 3, 2)
        Me.OptLyo.Controls.Add(Me.AppBrk, 3, 3)
        Me.OptLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptLyo.Location = New System.Drawing.Point(6, 19)
        Me.OptLyo.Name = "OptLyo"
        Me.OptLyo.RowCount = 4
        Me.OptLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OptLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OptLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OptLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OptLyo.Size = New System.Drawing.Size(343, 90)
        Me.OptLyo.TabIndex = 22
        '
        'ObjPik
        '
        Me.ObjPik.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ObjPik.Location = New System.Drawing.Point(91, 1)
        Me.ObjPik.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ObjPik.Name = "ObjPik"
        Me.ObjPik.Size = New System.Drawing.Size(66, 21)
        Me.ObjPik.TabIndex = 99
        Me.ObjPik.TabStop = False
        Me.ObjPik.Text = "< Select"
        Me.ObjPik.UseVisualStyleBackColor = True
        '
        'ProLbl
        '
        Me.ProLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ProLbl.AutoSize = True
        Me.ProLbl.Location = New System.Drawing.Point(1, 5)
        Me.ProLbl.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.ProLbl.Name = "ProLbl"
        Me.ProLbl.Size = New System.Drawing.Size(87, 13)
        Me.ProLbl.TabIndex = 22
        Me.ProLbl.Text = "Process Objects:"
        Me.ProLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SizLbl
        '
        Me.SizLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.SizLbl.AutoSize = True
        Me.SizLbl.Location = New System.Drawing.Point(2, 28)
        Me.SizLbl.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.SizLbl.Name = "SizLbl"
        Me.SizLbl.Size = New System.Drawing.Size(86, 13)
        Me.SizLbl.TabIndex = 12
        Me.SizLbl.Text = "Target Grid Size:"
        Me.SizLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TarGrd
        '
        Me.TarGrd.AcceptsReturn = True
        Me.TarGrd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TarGrd.BackColor = System.Drawing.SystemColors.Window
        Me.TarGrd.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TarGrd.Location = New System.Drawing.Point(91, 24)
        Me.TarGrd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.TarGrd.MaxLength = 0
        Me.TarGrd.Name = "TarGrd"
        Me.TarGrd.Size = New System.Drawing.Size(66, 20)
        Me.TarGrd.TabIndex = 0
        Me.TarGrd.Text = "2.0"
        Me.TarGrd.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CutLbl
        '
        Me.CutLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.CutLbl.AutoSize = True
        Me.CutLbl.Location = New System.Drawing.Point(29, 50)
        Me.CutLbl.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.CutLbl.Name = "CutLbl"
        Me.CutLbl.Size = New System.Drawing.Size(59, 13)
        Me.CutLbl.TabIndex = 15
        Me.CutLbl.Text = "Cut Factor:"
        Me.CutLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CutFac
        '
        Me.CutFac.AcceptsReturn = True
        Me.CutFac.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CutFac.BackColor = System.Drawing.SystemColors.Window
        Me.CutFac.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.CutFac.Location = New System.Drawing.Point(91, 47)
        Me.CutFac.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.CutFac.MaxLength = 0
        Me.CutFac.Name = "CutFac"
        Me.CutFac.Size = New System.Drawing.Size(66, 20)
        Me.CutFac.TabIndex = 1
        Me.CutFac.Text = "1.00"
        Me.CutFac.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'AllLbl
        '
        Me.AllLbl.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AllLbl.AutoSize = True
        Me.OptLyo.SetColumnSpan(Me.AllLbl, 2)
        Me.AllLbl.Location = New System.Drawing.Point(163, 5)
        Me.AllLbl.Name = "AllLbl"
        Me.AllLbl.Size = New System.Drawing.Size(153, 13)
        Me.AllLbl.TabIndex = 23
        Me.AllLbl.Text = "(Processes all if none selected)"
        Me.AllLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FilLbl
        '
        Me.FilLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.FilLbl.AutoSize = True
        Me.FilLbl.Location = New System.Drawing.Point(33, 72)
        Me.FilLbl.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.FilLbl.Name = "FilLbl"
        Me.FilLbl.Size = New System.Drawing.Size(55, 13)
        Me.FilLbl.TabIndex = 16
        Me.FilLbl.Text = "Fill Factor:"
        Me.FilLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FilFac
        '
        Me.FilFac.AcceptsReturn = True
        Me.FilFac.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilFac.BackColor = System.Drawing.SystemColors.Window
        Me.FilFac.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.FilFac.Location = New System.Drawing.Point(91, 69)
        Me.FilFac.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.FilFac.MaxLength = 0
        Me.FilFac.Name = "FilFac"
        Me.FilFac.Size = New System.Drawing.Size(66, 20)
        Me.FilFac.TabIndex = 2
        Me.FilFac.Text = "1.00"
        Me.FilFac.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'IgnZer
        '
        Me.IgnZer.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.IgnZer.AutoSize = True
        Me.IgnZer.Location = New System.Drawing.Point(179, 26)
        Me.IgnZer.Name = "IgnZer"
        Me.IgnZer.Size = New System.Drawing.Size(133, 17)
        Me.IgnZer.TabIndex = 3
        Me.IgnZer.Text = "Ignore Zero Elevations"
        Me.IgnZer.UseVisualStyleBackColor = True
        '
        'AppBnd
        '
        Me.AppBnd.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AppBnd.AutoSize = True
        Me.AppBnd.Location = New System.Drawing.Point(179, 48)
        Me.AppBnd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.AppBnd.Name = "AppBnd"
        Me.AppBnd.Size = New System.Drawing.Size(148, 17)
        Me.AppBnd.TabIndex = 4
        Me.AppBnd.Text = "Apply Defined Boundaries"
        Me.AppBnd.UseVisualStyleBackColor = True
        '
        'AppBrk
        '
        Me.AppBrk.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AppBrk.AutoSize = True
        Me.AppBrk.Location = New System.Drawing.Point(179, 70)
        Me.AppBrk.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.AppBrk.Name = "AppBrk"
        Me.AppBrk.Size = New System.Drawing.Size(144, 17)
        Me.AppBrk.TabIndex = 5
        Me.AppBrk.Text = "Apply Defined Breaklines"
        Me.AppBrk.UseVisualStyleBackColor = True
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 2
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.27473!))
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 49.72527!))
        Me.FrmLyo.Controls.Add(Me.BtnLyo, 0, 3)
        Me.FrmLyo.Controls.Add(Me.OptFrm, 0, 1)
        Me.FrmLyo.Controls.Add(Me.ResFrm, 0, 2)
        Me.FrmLyo.Controls.Add(Me.BasFrm, 0, 0)
        Me.FrmLyo.Controls.Add(Me.CmpFrm, 1, 0)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 3)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 4
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FrmLyo.Size = New System.Drawing.Size(361, 478)
        Me.FrmLyo.TabIndex = 16
        '
        'BtnLyo
        '
        Me.BtnLyo.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.BtnLyo.ColumnCount = 3
        Me.FrmLyo.SetColumnSpan(Me.BtnLyo, 2)
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.Controls.Add(Me.CalVol, 0, 0)
        Me.BtnLyo.Controls.Add(Me.Cancel, 1, 0)
        Me.BtnLyo.Controls.Add(Me.ShoHlp, 2, 0)
        Me.BtnLyo.Location = New System.Drawing.Point(50, 446)
        Me.BtnLyo.Name = "BtnLyo"
        Me.BtnLyo.RowCount = 1
        Me.BtnLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.BtnLyo.Size = New System.Drawing.Size(261, 29)
        Me.BtnLyo.TabIndex = 17
        '
        'ColTyp
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.ColTyp.DefaultCellStyle = DataGridViewCellStyle4
        Me.ColTyp.HeaderText = "Type"
        Me.ColTyp.Name = "ColTyp"
        Me.ColTyp.ReadOnly = True
        '
        'ColVol
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.Format = "#,##0.00"
        Me.ColVol.DefaultCellStyle = DataGridViewCellStyle2
        Me.ColVol.HeaderText = "UnAdjusted Volume"
        Me.ColVol.Name = "ColVol"
        Me.ColVol.ReadOnly = True
        '
        'ColAdj
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle3.Format = "#,##0.00"
        Me.ColAdj.DefaultCellStyle = DataGridViewCellStyle3
        Me.ColAdj.HeaderText = "Adjusted Volume"
        Me.ColAdj.Name = "ColAdj"
        '
        'ColAre
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.Format = "#,##0.00"
        Me.ColAre.DefaultCellStyle = DataGridViewCellStyle5
        Me.ColAre.HeaderText = "Comparison Area"
        Me.ColAre.Name = "ColAre"
        Me.ColAre.ReadOnly = True
        '
        'SurVolumes
        '
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(367, 484)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(375, 515)
        Me.Name = "SurVolumes"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Volumes"
        Me.BasFrm.ResumeLayout(False)
        Me.CmpFrm.ResumeLayout(False)
        Me.ResFrm.ResumeLayout(False)
        Me.ResFrm.PerformLayout()
        Me.TooStr.ResumeLayout(False)
        Me.TooStr.PerformLayout()
        Me.OptFrm.ResumeLayout(False)
        Me.OptFrm.PerformLayout()
        Me.OptLyo.ResumeLayout(False)
        Me.OptLyo.PerformLayout()
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.BtnLyo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents BasFrm As System.Windows.Forms.GroupBox
    Public WithEvents BasLay As System.Windows.Forms.CheckedListBox
    Public WithEvents CmpFrm As System.Windows.Forms.GroupBox
    Public WithEvents CmpLay As System.Windows.Forms.CheckedListBox
    Public WithEvents ShoHlp As System.Windows.Forms.Button
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents ResFrm As System.Windows.Forms.GroupBox
    Public WithEvents CalVol As System.Windows.Forms.Button
    Public WithEvents OptFrm As System.Windows.Forms.GroupBox
    Public WithEvents TarGrd As System.Windows.Forms.TextBox
    Public WithEvents CutFac As System.Windows.Forms.TextBox
    Public WithEvents FilFac As System.Windows.Forms.TextBox
    Public WithEvents IgnZer As System.Windows.Forms.CheckBox
    Public WithEvents SizLbl As System.Windows.Forms.Label
    Public WithEvents CutLbl As System.Windows.Forms.Label
    Public WithEvents FilLbl As System.Windows.Forms.Label
    Friend WithEvents ResGrd As System.Windows.Forms.DataGridView
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TooStr As System.Windows.Forms.ToolStrip
    Friend WithEvents ClpCpy As System.Windows.Forms.ToolStripButton
    Friend WithEvents FilSav As System.Windows.Forms.ToolStripButton
    Friend WithEvents GrdPrt As System.Windows.Forms.ToolStripButton
    Friend WithEvents DrwTbl As System.Windows.Forms.ToolStripButton
    Friend WithEvents ExpExl As System.Windows.Forms.ToolStripButton
    Friend WithEvents ExpWrd As System.Windows.Forms.ToolStripButton
    Friend WithEvents OptLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ObjPik As System.Windows.Forms.Button
    Public WithEvents ProLbl As System.Windows.Forms.Label
    Friend WithEvents AllLbl As System.Windows.Forms.Label
    Public WithEvents AppBnd As System.Windows.Forms.CheckBox
    Public WithEvents AppBrk As System.Windows.Forms.CheckBox
    Friend WithEvents ColTyp As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColVol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColAdj As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColAre As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
