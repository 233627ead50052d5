<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExtDataManager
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.PrcFrm = New System.Windows.Forms.GroupBox()
        Me.PrcLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ObjSel = New System.Windows.Forms.Button()
        Me.SelReq = New System.Windows.Forms.CheckBox()
        Me.ObjRes = New System.Windows.Forms.Label()
        Me.FldFrm = New System.Windows.Forms.GroupBox()
        Me.FldLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.FldClr = New System.Windows.Forms.Button()
        Me.FldSel = New System.Windows.Forms.Button()
        Me.FldLst = New System.Windows.Forms.ListBox()
        Me.CmdFrm = New System.Windows.Forms.GroupBox()
        Me.CmdLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.CmdLab = New System.Windows.Forms.Label()
        Me.LabTwo = New System.Windows.Forms.Label()
        Me.FldTwo = New System.Windows.Forms.TextBox()
        Me.FldOne = New System.Windows.Forms.TextBox()
        Me.CmdLst = New System.Windows.Forms.ComboBox()
        Me.CmdPrc = New System.Windows.Forms.Button()
        Me.LabOne = New System.Windows.Forms.Label()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.WrkFrm = New System.Windows.Forms.GroupBox()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.WrkBar = New System.Windows.Forms.ToolStrip()
        Me.TbrCpy = New System.Windows.Forms.ToolStripButton()
        Me.TbrSav = New System.Windows.Forms.ToolStripButton()
        Me.SepOne = New System.Windows.Forms.ToolStripSeparator()
        Me.TbrBro = New System.Windows.Forms.ToolStripButton()
        Me.TbrTbl = New System.Windows.Forms.ToolStripButton()
        Me.TbrExl = New System.Windows.Forms.ToolStripButton()
        Me.TbrWrd = New System.Windows.Forms.ToolStripButton()
        Me.ShoHlp = New System.Windows.Forms.ToolStripButton()
        Me.PrcFrm.SuspendLayout()
        Me.PrcLyo.SuspendLayout()
        Me.FldFrm.SuspendLayout()
        Me.FldLyo.SuspendLayout()
        Me.CmdFrm.SuspendLayout()
        Me.CmdLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.WrkFrm.SuspendLayout()
        Me.WrkBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'PrcFrm
        '
        Me.PrcFrm.AutoSize = True
        Me.PrcFrm.Controls.Add(Me.PrcLyo)
        Me.PrcFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcFrm.Location = New System.Drawing.Point(3, 3)
        Me.PrcFrm.Name = "PrcFrm"
        Me.PrcFrm.Size = New System.Drawing.Size(224, 72)
        Me.PrcFrm.TabIndex = 21
        Me.PrcFrm.TabStop = False
        Me.PrcFrm.Text = "Process Objects"
        '
        'PrcLyo
        '
        Me.PrcLyo.AutoSize = True
        Me.PrcLyo.ColumnCount = 2
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrcLyo.Controls.Add(Me.ObjSel, 0, 0)
        Me.PrcLyo.Controls.Add(Me.SelReq, 0, 1)
        Me.PrcLyo.Controls.Add(Me.ObjRes, 1, 0)
        Me.PrcLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcLyo.Location = New System.Drawing.Point(3, 16)
        Me.PrcLyo.Name = "PrcLyo"
        Me.PrcLyo.RowCount = 2
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.Size = New System.Drawing.Size(218, 53)
        Me.PrcLyo.TabIndex = 8
        '
        'ObjSel
        '
        Me.ObjSel.Location = New System.Drawing.Point(3, 3)
        Me.ObjSel.Name = "ObjSel"
        Me.ObjSel.Size = New System.Drawing.Size(66, 24)
        Me.ObjSel.TabIndex = 7
        Me.ObjSel.Text = "< Select"
        Me.ObjSel.UseVisualStyleBackColor = True
        '
        'SelReq
        '
        Me.SelReq.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.SelReq.AutoSize = True
        Me.PrcLyo.SetColumnSpan(Me.SelReq, 2)
        Me.SelReq.Location = New System.Drawing.Point(3, 33)
        Me.SelReq.Name = "SelReq"
        Me.SelReq.Size = New System.Drawing.Size(135, 17)
        Me.SelReq.TabIndex = 1
        Me.SelReq.Text = "Require Existing XData"
        Me.SelReq.UseVisualStyleBackColor = True
        '
        'ObjRes
        '
        Me.ObjRes.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ObjRes.AutoSize = True
        Me.ObjRes.Location = New System.Drawing.Point(75, 8)
        Me.ObjRes.Name = "ObjRes"
        Me.ObjRes.Size = New System.Drawing.Size(103, 13)
        Me.ObjRes.TabIndex = 2
        Me.ObjRes.Text = "(0) Objects Selected"
        '
        'FldFrm
        '
        Me.FldFrm.Controls.Add(Me.FldLyo)
        Me.FldFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FldFrm.Location = New System.Drawing.Point(3, 81)
        Me.FldFrm.Name = "FldFrm"
        Me.FldFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.FldFrm.Size = New System.Drawing.Size(224, 410)
        Me.FldFrm.TabIndex = 24
        Me.FldFrm.TabStop = False
        Me.FldFrm.Text = "Fields"
        '
        'FldLyo
        '
        Me.FldLyo.ColumnCount = 2
        Me.FldLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.FldLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.FldLyo.Controls.Add(Me.FldClr, 1, 1)
        Me.FldLyo.Controls.Add(Me.FldSel, 0, 1)
        Me.FldLyo.Controls.Add(Me.FldLst, 0, 0)
        Me.FldLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FldLyo.Location = New System.Drawing.Point(6, 16)
        Me.FldLyo.Name = "FldLyo"
        Me.FldLyo.RowCount = 2
        Me.FldLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FldLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FldLyo.Size = New System.Drawing.Size(212, 388)
        Me.FldLyo.TabIndex = 28
        '
        'FldClr
        '
        Me.FldClr.Location = New System.Drawing.Point(109, 357)
        Me.FldClr.Name = "FldClr"
        Me.FldClr.Size = New System.Drawing.Size(100, 28)
        Me.FldClr.TabIndex = 12
        Me.FldClr.Text = "Clear All"
        Me.FldClr.UseVisualStyleBackColor = True
        '
        'FldSel
        '
        Me.FldSel.Location = New System.Drawing.Point(3, 357)
        Me.FldSel.Name = "FldSel"
        Me.FldSel.Size = New System.Drawing.Size(100, 28)
        Me.FldSel.TabIndex = 11
        Me.FldSel.Text = "Select All"
        Me.FldSel.UseVisualStyleBackColor = True
        '
        'FldLst
        '
        Me.FldLst.BackColor = System.Drawing.SystemColors.Window
        Me.FldLyo.SetColumnSpan(Me.FldLst, 2)
        Me.FldLst.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FldLst.Location = New System.Drawing.Point(3, 3)
        Me.FldLst.Name = "FldLst"
        Me.FldLst.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FldLst.Size = New System.Drawing.Size(206, 348)
        Me.FldLst.Sorted = True
        Me.FldLst.TabIndex = 9
        '
        'CmdFrm
        '
        Me.CmdFrm.AutoSize = True
        Me.CmdFrm.Controls.Add(Me.CmdLyo)
        Me.CmdFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CmdFrm.Location = New System.Drawing.Point(3, 497)
        Me.CmdFrm.Name = "CmdFrm"
        Me.CmdFrm.Size = New System.Drawing.Size(224, 98)
        Me.CmdFrm.TabIndex = 26
        Me.CmdFrm.TabStop = False
        Me.CmdFrm.Text = "Command Processor"
        '
        'CmdLyo
        '
        Me.CmdLyo.AutoSize = True
        Me.CmdLyo.ColumnCount = 3
        Me.CmdLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.CmdLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CmdLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.CmdLyo.Controls.Add(Me.CmdLab, 0, 0)
        Me.CmdLyo.Controls.Add(Me.LabTwo, 0, 2)
        Me.CmdLyo.Controls.Add(Me.FldTwo, 1, 2)
        Me.CmdLyo.Controls.Add(Me.FldOne, 1, 1)
        Me.CmdLyo.Controls.Add(Me.CmdLst, 1, 0)
        Me.CmdLyo.Controls.Add(Me.CmdPrc, 2, 0)
        Me.CmdLyo.Controls.Add(Me.LabOne, 0, 1)
        Me.CmdLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CmdLyo.Location = New System.Drawing.Point(3, 16)
        Me.CmdLyo.Name = "CmdLyo"
        Me.CmdLyo.RowCount = 3
        Me.CmdLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CmdLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CmdLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CmdLyo.Size = New System.Drawing.Size(218, 79)
        Me.CmdLyo.TabIndex = 100
        '
        'CmdLab
        '
        Me.CmdLab.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.CmdLab.AutoSize = True
        Me.CmdLab.Location = New System.Drawing.Point(3, 7)
        Me.CmdLab.Name = "CmdLab"
        Me.CmdLab.Size = New System.Drawing.Size(41, 13)
        Me.CmdLab.TabIndex = 21
        Me.CmdLab.Text = "Option:"
        Me.CmdLab.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabTwo
        '
        Me.LabTwo.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.LabTwo.AutoSize = True
        Me.LabTwo.Location = New System.Drawing.Point(34, 59)
        Me.LabTwo.Name = "LabTwo"
        Me.LabTwo.Size = New System.Drawing.Size(10, 13)
        Me.LabTwo.TabIndex = 6
        Me.LabTwo.Text = ":"
        Me.LabTwo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'FldTwo
        '
        Me.FldTwo.AcceptsReturn = True
        Me.FldTwo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FldTwo.BackColor = System.Drawing.SystemColors.Window
        Me.FldTwo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.FldTwo.Location = New System.Drawing.Point(50, 56)
        Me.FldTwo.MaxLength = 0
        Me.FldTwo.Name = "FldTwo"
        Me.FldTwo.Size = New System.Drawing.Size(138, 20)
        Me.FldTwo.TabIndex = 2
        '
        'FldOne
        '
        Me.FldOne.AcceptsReturn = True
        Me.FldOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FldOne.BackColor = System.Drawing.SystemColors.Window
        Me.FldOne.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.FldOne.Location = New System.Drawing.Point(50, 30)
        Me.FldOne.MaxLength = 0
        Me.FldOne.Name = "FldOne"
        Me.FldOne.Size = New System.Drawing.Size(138, 20)
        Me.FldOne.TabIndex = 1
        '
        'CmdLst
        '
        Me.CmdLst.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdLst.BackColor = System.Drawing.SystemColors.Window
        Me.CmdLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmdLst.Items.AddRange(New Object() {"Attribute Copy", "Attribute Fill", "-------------", "Data Analyze", "Data Populate", "Elevate ByValue", "Layer ByValue", "-------------", "Field Add", "Field Delete", "Field Rename", "Field Sort", "-------------", "Value Factor", "Value Filter", "Value Set"})
        Me.CmdLst.Location = New System.Drawing.Point(50, 3)
        Me.CmdLst.Name = "CmdLst"
        Me.CmdLst.Size = New System.Drawing.Size(138, 21)
        Me.CmdLst.TabIndex = 0
        '
        'CmdPrc
        '
        Me.CmdPrc.Font = New System.Drawing.Font("Wingdings", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.CmdPrc.Location = New System.Drawing.Point(194, 3)
        Me.CmdPrc.Name = "CmdPrc"
        Me.CmdPrc.Size = New System.Drawing.Size(21, 21)
        Me.CmdPrc.TabIndex = 99
        Me.CmdPrc.TabStop = False
        Me.CmdPrc.Text = "ü"
        Me.CmdPrc.UseVisualStyleBackColor = True
        '
        'LabOne
        '
        Me.LabOne.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.LabOne.AutoSize = True
        Me.LabOne.Location = New System.Drawing.Point(34, 33)
        Me.LabOne.Name = "LabOne"
        Me.LabOne.Size = New System.Drawing.Size(10, 13)
        Me.LabOne.TabIndex = 25
        Me.LabOne.Text = ":"
        Me.LabOne.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 2
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.WrkFrm, 1, 0)
        Me.FrmLyo.Controls.Add(Me.FldFrm, 0, 1)
        Me.FrmLyo.Controls.Add(Me.PrcFrm, 0, 0)
        Me.FrmLyo.Controls.Add(Me.CmdFrm, 0, 2)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 3)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 3
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.FrmLyo.Size = New System.Drawing.Size(716, 598)
        Me.FrmLyo.TabIndex = 27
        '
        'WrkFrm
        '
        Me.WrkFrm.Controls.Add(Me.WrkGrd)
        Me.WrkFrm.Controls.Add(Me.WrkBar)
        Me.WrkFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WrkFrm.Location = New System.Drawing.Point(233, 3)
        Me.WrkFrm.Name = "WrkFrm"
        Me.WrkFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.FrmLyo.SetRowSpan(Me.WrkFrm, 3)
        Me.WrkFrm.Size = New System.Drawing.Size(480, 592)
        Me.WrkFrm.TabIndex = 2
        Me.WrkFrm.TabStop = False
        Me.WrkFrm.Text = "Spreadsheet"
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.WrkGrd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.WrkGrd.DefaultCellStyle = DataGridViewCellStyle2
        Me.WrkGrd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WrkGrd.Location = New System.Drawing.Point(6, 42)
        Me.WrkGrd.MultiSelect = False
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.RowHeadersVisible = False
        Me.WrkGrd.RowTemplate.Height = 18
        Me.WrkGrd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.WrkGrd.Size = New System.Drawing.Size(468, 544)
        Me.WrkGrd.TabIndex = 18
        '
        'WrkBar
        '
        Me.WrkBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.WrkBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TbrCpy, Me.TbrSav, Me.SepOne, Me.TbrBro, Me.TbrTbl, Me.TbrExl, Me.TbrWrd, Me.ShoHlp})
        Me.WrkBar.Location = New System.Drawing.Point(6, 16)
        Me.WrkBar.Name = "WrkBar"
        Me.WrkBar.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.WrkBar.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.WrkBar.Size = New System.Drawing.Size(468, 26)
        Me.WrkBar.TabIndex = 25
        '
        'TbrCpy
        '
        Me.TbrCpy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrCpy.Image = My.Resources.Resources.COPY_DK
        Me.TbrCpy.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrCpy.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrCpy.Name = "TbrCpy"
        Me.TbrCpy.Size = New System.Drawing.Size(23, 20)
        Me.TbrCpy.Tag = "COPY"
        Me.TbrCpy.Text = "Copy"
        '
        'TbrSav
        '
        Me.TbrSav.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrSav.Image = My.Resources.Resources.SAVE_DK
        Me.TbrSav.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrSav.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrSav.Name = "TbrSav"
        Me.TbrSav.Size = New System.Drawing.Size(23, 20)
        Me.TbrSav.Tag = "SAVE"
        Me.TbrSav.Text = "Save"
        '
        'SepOne
        '
        Me.SepOne.Name = "SepOne"
        Me.SepOne.Size = New System.Drawing.Size(6, 23)
        '
        'TbrBro
        '
        Me.TbrBro.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrBro.Image = My.Resources.Resources.PRINT_DK
        Me.TbrBro.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrBro.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrBro.Name = "TbrBro"
        Me.TbrBro.Size = New System.Drawing.Size(23, 20)
        Me.TbrBro.Tag = "PRINT"
        Me.TbrBro.Text = "Display in Browser"
        '
        'TbrTbl
        '
        Me.TbrTbl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrTbl.Image = My.Resources.Resources.CAD_DK
        Me.TbrTbl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrTbl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrTbl.Name = "TbrTbl"
        Me.TbrTbl.Size = New System.Drawing.Size(23, 20)
        Me.TbrTbl.Tag = "CAD"
        Me.TbrTbl.Text = "Send to CAD"
        '
        'TbrExl
        '
        Me.TbrExl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrExl.Image = My.Resources.Resources.EXCEL_DK
        Me.TbrExl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrExl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrExl.Name = "TbrExl"
        Me.TbrExl.Size = New System.Drawing.Size(23, 20)
        Me.TbrExl.Tag = "EXCEL"
        Me.TbrExl.Text = "Send to Excel"
        '
        'TbrWrd
        '
        Me.TbrWrd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TbrWrd.Image = My.Resources.Resources.WORD_DK
        Me.TbrWrd.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.TbrWrd.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.TbrWrd.Name = "TbrWrd"
        Me.TbrWrd.Size = New System.Drawing.Size(23, 20)
        Me.TbrWrd.Tag = "WORD"
        Me.TbrWrd.Text = "Send to Word"
        '
        'ShoHlp
        '
        Me.ShoHlp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ShoHlp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ShoHlp.Image = My.Resources.Resources.HELP_DK
        Me.ShoHlp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ShoHlp.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(23, 20)
        Me.ShoHlp.Tag = "HELP"
        Me.ShoHlp.Text = "Help"
        '
        'ExtDataManager
        '
        Me.ClientSize = New System.Drawing.Size(722, 604)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ExtDataManager"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "XData Manager"
        Me.PrcFrm.ResumeLayout(False)
        Me.PrcFrm.PerformLayout()
        Me.PrcLyo.ResumeLayout(False)
        Me.PrcLyo.PerformLayout()
        Me.FldFrm.ResumeLayout(False)
        Me.FldLyo.ResumeLayout(False)
        Me.CmdFrm.ResumeLayout(False)
        Me.CmdFrm.PerformLayout()
        Me.CmdLyo.ResumeLayout(False)
        Me.CmdLyo.PerformLayout()
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.WrkFrm.ResumeLayout(False)
        Me.WrkFrm.PerformLayout()
        Me.WrkBar.ResumeLayout(False)
        Me.WrkBar.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents PrcFrm As System.Windows.Forms.GroupBox
    Public WithEvents ObjSel As System.Windows.Forms.Button
    Public WithEvents SelReq As System.Windows.Forms.CheckBox
    Public WithEvents ObjRes As System.Windows.Forms.Label
    Public WithEvents FldFrm As System.Windows.Forms.GroupBox
    Public WithEvents FldLst As System.Windows.Forms.ListBox
    Public WithEvents FldSel As System.Windows.Forms.Button
    Public WithEvents FldClr As System.Windows.Forms.Button
    Public WithEvents CmdFrm As System.Windows.Forms.GroupBox
    Public WithEvents FldOne As System.Windows.Forms.TextBox
    Public WithEvents CmdPrc As System.Windows.Forms.Button
    Public WithEvents CmdLst As System.Windows.Forms.ComboBox
    Public WithEvents FldTwo As System.Windows.Forms.TextBox
    Public WithEvents CmdLab As System.Windows.Forms.Label
    Public WithEvents LabOne As System.Windows.Forms.Label
    Public WithEvents LabTwo As System.Windows.Forms.Label
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents WrkFrm As System.Windows.Forms.GroupBox
    Friend WithEvents WrkGrd As System.Windows.Forms.DataGridView
    Friend WithEvents WrkBar As System.Windows.Forms.ToolStrip
    Friend WithEvents TbrSav As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrCpy As System.Windows.Forms.ToolStripButton
    Friend WithEvents SepOne As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TbrTbl As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrWrd As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrExl As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrBro As System.Windows.Forms.ToolStripButton
    Friend WithEvents ShoHlp As System.Windows.Forms.ToolStripButton
    Friend WithEvents FldLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrcLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents CmdLyo As System.Windows.Forms.TableLayoutPanel
End Class
