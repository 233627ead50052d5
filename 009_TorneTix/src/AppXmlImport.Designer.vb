<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AppXmlImport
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
        Me.BtnLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.FilFrm = New System.Windows.Forms.GroupBox()
        Me.FilLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.FilNam = New System.Windows.Forms.TextBox()
        Me.FilSel = New System.Windows.Forms.Button()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.PrmFrm = New System.Windows.Forms.GroupBox()
        Me.PrmLyp = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AliTog = New System.Windows.Forms.CheckBox()
        Me.OptLbl = New System.Windows.Forms.Label()
        Me.AliLay = New System.Windows.Forms.ComboBox()
        Me.ParTog = New System.Windows.Forms.CheckBox()
        Me.PntTog = New System.Windows.Forms.CheckBox()
        Me.PntLay = New System.Windows.Forms.ComboBox()
        Me.ParLay = New System.Windows.Forms.ComboBox()
        Me.SurTog = New System.Windows.Forms.CheckBox()
        Me.BrkTog = New System.Windows.Forms.CheckBox()
        Me.BrkLay = New System.Windows.Forms.ComboBox()
        Me.BndTog = New System.Windows.Forms.CheckBox()
        Me.BndLay = New System.Windows.Forms.ComboBox()
        Me.ConTog = New System.Windows.Forms.CheckBox()
        Me.ConLay = New System.Windows.Forms.ComboBox()
        Me.DatTog = New System.Windows.Forms.CheckBox()
        Me.DatLay = New System.Windows.Forms.ComboBox()
        Me.PipTog = New System.Windows.Forms.CheckBox()
        Me.PipLay = New System.Windows.Forms.ComboBox()
        Me.StrLay = New System.Windows.Forms.ComboBox()
        Me.PipLbl = New System.Windows.Forms.Label()
        Me.StrLbl = New System.Windows.Forms.Label()
        Me.BtnLyo.SuspendLayout()
        Me.FilFrm.SuspendLayout()
        Me.FilLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.PrmFrm.SuspendLayout()
        Me.PrmLyp.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnLyo
        '
        Me.BtnLyo.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.BtnLyo.ColumnCount = 3
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.Controls.Add(Me.Accept, 0, 0)
        Me.BtnLyo.Controls.Add(Me.Cancel, 1, 0)
        Me.BtnLyo.Controls.Add(Me.ShoHlp, 2, 0)
        Me.BtnLyo.Location = New System.Drawing.Point(54, 368)
        Me.BtnLyo.Name = "BtnLyo"
        Me.BtnLyo.RowCount = 1
        Me.BtnLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BtnLyo.Size = New System.Drawing.Size(180, 30)
        Me.BtnLyo.TabIndex = 19
        '
        'Accept
        '
        Me.Accept.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Accept.Location = New System.Drawing.Point(3, 3)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(54, 24)
        Me.Accept.TabIndex = 2
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Cancel.Location = New System.Drawing.Point(63, 3)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(54, 24)
        Me.Cancel.TabIndex = 3
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ShoHlp.Location = New System.Drawing.Point(123, 3)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(54, 24)
        Me.ShoHlp.TabIndex = 4
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'FilFrm
        '
        Me.FilFrm.AutoSize = True
        Me.FilFrm.Controls.Add(Me.FilLyo)
        Me.FilFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilFrm.Location = New System.Drawing.Point(3, 3)
        Me.FilFrm.Name = "FilFrm"
        Me.FilFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.FilFrm.Size = New System.Drawing.Size(282, 48)
        Me.FilFrm.TabIndex = 1
        Me.FilFrm.TabStop = False
        Me.FilFrm.Text = "Import File"
        '
        'FilLyo
        '
        Me.FilLyo.AutoSize = True
        Me.FilLyo.ColumnCount = 2
        Me.FilLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FilLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FilLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FilLyo.Controls.Add(Me.FilNam, 0, 0)
        Me.FilLyo.Controls.Add(Me.FilSel, 1, 0)
        Me.FilLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilLyo.Location = New System.Drawing.Point(6, 16)
        Me.FilLyo.Name = "FilLyo"
        Me.FilLyo.RowCount = 1
        Me.FilLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FilLyo.Size = New System.Drawing.Size(270, 26)
        Me.FilLyo.TabIndex = 0
        '
        'FilNam
        '
        Me.FilNam.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilNam.Location = New System.Drawing.Point(3, 3)
        Me.FilNam.Name = "FilNam"
        Me.FilNam.Size = New System.Drawing.Size(234, 20)
        Me.FilNam.TabIndex = 1
        '
        'FilSel
        '
        Me.FilSel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.FilSel.Location = New System.Drawing.Point(243, 3)
        Me.FilSel.Name = "FilSel"
        Me.FilSel.Size = New System.Drawing.Size(24, 20)
        Me.FilSel.TabIndex = 99
        Me.FilSel.TabStop = False
        Me.FilSel.Text = "..."
        Me.FilSel.UseVisualStyleBackColor = True
        '
        'FrmLyo
        '
        Me.FrmLyo.AutoSize = True
        Me.FrmLyo.ColumnCount = 1
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.PrmFrm, 0, 1)
        Me.FrmLyo.Controls.Add(Me.BtnLyo, 0, 2)
        Me.FrmLyo.Controls.Add(Me.FilFrm, 0, 0)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 0)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 3
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FrmLyo.Size = New System.Drawing.Size(288, 401)
        Me.FrmLyo.TabIndex = 23
        '
        'PrmFrm
        '
        Me.PrmFrm.AutoSize = True
        Me.PrmFrm.Controls.Add(Me.PrmLyp)
        Me.PrmFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrmFrm.Location = New System.Drawing.Point(3, 57)
        Me.PrmFrm.Name = "PrmFrm"
        Me.PrmFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.PrmFrm.Size = New System.Drawing.Size(282, 305)
        Me.PrmFrm.TabIndex = 20
        Me.PrmFrm.TabStop = False
        Me.PrmFrm.Text = "Parameters"
        '
        'PrmLyp
        '
        Me.PrmLyp.AutoSize = True
        Me.PrmLyp.ColumnCount = 3
        Me.PrmLyp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.PrmLyp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrmLyp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrmLyp.Controls.Add(Me.Label1, 2, 0)
        Me.PrmLyp.Controls.Add(Me.AliTog, 0, 1)
        Me.PrmLyp.Controls.Add(Me.OptLbl, 0, 0)
        Me.PrmLyp.Controls.Add(Me.AliLay, 2, 1)
        Me.PrmLyp.Controls.Add(Me.ParTog, 0, 2)
        Me.PrmLyp.Controls.Add(Me.PntTog, 0, 6)
        Me.PrmLyp.Controls.Add(Me.PntLay, 2, 6)
        Me.PrmLyp.Controls.Add(Me.ParLay, 2, 2)
        Me.PrmLyp.Controls.Add(Me.SurTog, 0, 7)
        Me.PrmLyp.Controls.Add(Me.BrkTog, 1, 9)
        Me.PrmLyp.Controls.Add(Me.BrkLay, 2, 9)
        Me.PrmLyp.Controls.Add(Me.BndTog, 1, 8)
        Me.PrmLyp.Controls.Add(Me.BndLay, 2, 8)
        Me.PrmLyp.Controls.Add(Me.ConTog, 1, 10)
        Me.PrmLyp.Controls.Add(Me.ConLay, 2, 10)
        Me.PrmLyp.Controls.Add(Me.DatTog, 1, 12)
        Me.PrmLyp.Controls.Add(Me.DatLay, 2, 12)
        Me.PrmLyp.Controls.Add(Me.PipTog, 0, 3)
        Me.PrmLyp.Controls.Add(Me.PipLay, 2, 4)
        Me.PrmLyp.Controls.Add(Me.StrLay, 2, 5)
        Me.PrmLyp.Controls.Add(Me.PipLbl, 1, 4)
        Me.PrmLyp.Controls.Add(Me.StrLbl, 1, 5)
        Me.PrmLyp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrmLyp.Location = New System.Drawing.Point(6, 16)
        Me.PrmLyp.Name = "PrmLyp"
        Me.PrmLyp.RowCount = 14
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrmLyp.Size = New System.Drawing.Size(270, 283)
        Me.PrmLyp.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(108, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Layer"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'AliTog
        '
        Me.AliTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.AliTog.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.AliTog, 2)
        Me.AliTog.Location = New System.Drawing.Point(3, 17)
        Me.AliTog.Name = "AliTog"
        Me.AliTog.Size = New System.Drawing.Size(77, 17)
        Me.AliTog.TabIndex = 0
        Me.AliTog.Text = "Alignments"
        Me.AliTog.UseVisualStyleBackColor = True
        '
        'OptLbl
        '
        Me.OptLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OptLbl.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.OptLbl, 2)
        Me.OptLbl.Location = New System.Drawing.Point(3, 0)
        Me.OptLbl.Name = "OptLbl"
        Me.OptLbl.Size = New System.Drawing.Size(99, 13)
        Me.OptLbl.TabIndex = 1
        Me.OptLbl.Text = "Option"
        Me.OptLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'AliLay
        '
        Me.AliLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AliLay.FormattingEnabled = True
        Me.AliLay.Location = New System.Drawing.Point(108, 15)
        Me.AliLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.AliLay.Name = "AliLay"
        Me.AliLay.Size = New System.Drawing.Size(159, 21)
        Me.AliLay.Sorted = True
        Me.AliLay.TabIndex = 1
        '
        'ParTog
        '
        Me.ParTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ParTog.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.ParTog, 2)
        Me.ParTog.Location = New System.Drawing.Point(3, 42)
        Me.ParTog.Name = "ParTog"
        Me.ParTog.Size = New System.Drawing.Size(61, 17)
        Me.ParTog.TabIndex = 2
        Me.ParTog.Text = "Parcels"
        Me.ParTog.UseVisualStyleBackColor = True
        '
        'PntTog
        '
        Me.PntTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PntTog.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.PntTog, 2)
        Me.PntTog.Location = New System.Drawing.Point(3, 140)
        Me.PntTog.Name = "PntTog"
        Me.PntTog.Size = New System.Drawing.Size(55, 17)
        Me.PntTog.TabIndex = 10
        Me.PntTog.Text = "Points"
        Me.PntTog.UseVisualStyleBackColor = True
        '
        'PntLay
        '
        Me.PntLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PntLay.FormattingEnabled = True
        Me.PntLay.Location = New System.Drawing.Point(108, 138)
        Me.PntLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PntLay.Name = "PntLay"
        Me.PntLay.Size = New System.Drawing.Size(159, 21)
        Me.PntLay.Sorted = True
        Me.PntLay.TabIndex = 11
        '
        'ParLay
        '
        Me.ParLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ParLay.FormattingEnabled = True
        Me.ParLay.Location = New System.Drawing.Point(108, 40)
        Me.ParLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ParLay.Name = "ParLay"
        Me.ParLay.Size = New System.Drawing.Size(159, 21)
        Me.ParLay.Sorted = True
        Me.ParLay.TabIndex = 3
        '
        'SurTog
        '
        Me.SurTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.SurTog.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.SurTog, 2)
        Me.SurTog.Location = New System.Drawing.Point(3, 164)
        Me.SurTog.Name = "SurTog"
        Me.SurTog.Size = New System.Drawing.Size(68, 17)
        Me.SurTog.TabIndex = 12
        Me.SurTog.Text = "Surfaces"
        Me.SurTog.UseVisualStyleBackColor = True
        '
        'BrkTog
        '
        Me.BrkTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.BrkTog.AutoSize = True
        Me.BrkTog.Location = New System.Drawing.Point(23, 213)
        Me.BrkTog.Name = "BrkTog"
        Me.BrkTog.Size = New System.Drawing.Size(75, 17)
        Me.BrkTog.TabIndex = 15
        Me.BrkTog.Text = "Breaklines"
        Me.BrkTog.UseVisualStyleBackColor = True
        '
        'BrkLay
        '
        Me.BrkLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrkLay.FormattingEnabled = True
        Me.BrkLay.Location = New System.Drawing.Point(108, 211)
        Me.BrkLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.BrkLay.Name = "BrkLay"
        Me.BrkLay.Size = New System.Drawing.Size(159, 21)
        Me.BrkLay.Sorted = True
        Me.BrkLay.TabIndex = 16
        '
        'BndTog
        '
        Me.BndTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.BndTog.AutoSize = True
        Me.BndTog.Location = New System.Drawing.Point(23, 188)
        Me.BndTog.Name = "BndTog"
        Me.BndTog.Size = New System.Drawing.Size(79, 17)
        Me.BndTog.TabIndex = 13
        Me.BndTog.Text = "Boundaries"
        Me.BndTog.UseVisualStyleBackColor = True
        '
        'BndLay
        '
        Me.BndLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BndLay.FormattingEnabled = True
        Me.BndLay.Location = New System.Drawing.Point(108, 186)
        Me.BndLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.BndLay.Name = "BndLay"
        Me.BndLay.Size = New System.Drawing.Size(159, 21)
        Me.BndLay.Sorted = True
        Me.BndLay.TabIndex = 14
        '
        'ConTog
        '
        Me.ConTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ConTog.AutoSize = True
        Me.ConTog.Location = New System.Drawing.Point(23, 238)
        Me.ConTog.Name = "ConTog"
        Me.ConTog.Size = New System.Drawing.Size(68, 17)
        Me.ConTog.TabIndex = 17
        Me.ConTog.Text = "Contours"
        Me.ConTog.UseVisualStyleBackColor = True
        '
        'ConLay
        '
        Me.ConLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConLay.FormattingEnabled = True
        Me.ConLay.Location = New System.Drawing.Point(108, 236)
        Me.ConLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ConLay.Name = "ConLay"
        Me.ConLay.Size = New System.Drawing.Size(159, 21)
        Me.ConLay.Sorted = True
        Me.ConLay.TabIndex = 18
        '
        'DatTog
        '
        Me.DatTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.DatTog.AutoSize = True
        Me.DatTog.Location = New System.Drawing.Point(23, 263)
        Me.DatTog.Name = "DatTog"
        Me.DatTog.Size = New System.Drawing.Size(78, 17)
        Me.DatTog.TabIndex = 19
        Me.DatTog.Text = "DataPoints"
        Me.DatTog.UseVisualStyleBackColor = True
        '
        'DatLay
        '
        Me.DatLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DatLay.FormattingEnabled = True
        Me.DatLay.Location = New System.Drawing.Point(108, 261)
        Me.DatLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DatLay.Name = "DatLay"
        Me.DatLay.Size = New System.Drawing.Size(159, 21)
        Me.DatLay.Sorted = True
        Me.DatLay.TabIndex = 20
        '
        'PipTog
        '
        Me.PipTog.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PipTog.AutoSize = True
        Me.PrmLyp.SetColumnSpan(Me.PipTog, 2)
        Me.PipTog.Location = New System.Drawing.Point(3, 66)
        Me.PipTog.Name = "PipTog"
        Me.PipTog.Size = New System.Drawing.Size(92, 17)
        Me.PipTog.TabIndex = 4
        Me.PipTog.Text = "PipeNetworks"
        Me.PipTog.UseVisualStyleBackColor = True
        '
        'PipLay
        '
        Me.PipLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PipLay.FormattingEnabled = True
        Me.PipLay.Location = New System.Drawing.Point(108, 88)
        Me.PipLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PipLay.Name = "PipLay"
        Me.PipLay.Size = New System.Drawing.Size(159, 21)
        Me.PipLay.Sorted = True
        Me.PipLay.TabIndex = 6
        '
        'StrLay
        '
        Me.StrLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StrLay.FormattingEnabled = True
        Me.StrLay.Location = New System.Drawing.Point(108, 113)
        Me.StrLay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.StrLay.Name = "StrLay"
        Me.StrLay.Size = New System.Drawing.Size(159, 21)
        Me.StrLay.Sorted = True
        Me.StrLay.TabIndex = 8
        '
        'PipLbl
        '
        Me.PipLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PipLbl.AutoSize = True
        Me.PipLbl.Location = New System.Drawing.Point(23, 92)
        Me.PipLbl.Name = "PipLbl"
        Me.PipLbl.Size = New System.Drawing.Size(79, 13)
        Me.PipLbl.TabIndex = 21
        Me.PipLbl.Text = "Pipes:"
        Me.PipLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'StrLbl
        '
        Me.StrLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StrLbl.AutoSize = True
        Me.StrLbl.Location = New System.Drawing.Point(23, 117)
        Me.StrLbl.Name = "StrLbl"
        Me.StrLbl.Size = New System.Drawing.Size(79, 13)
        Me.StrLbl.TabIndex = 22
        Me.StrLbl.Text = "Structures:"
        Me.StrLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'AppXmlImport
        '
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(294, 401)
        Me.Controls.Add(Me.FrmLyo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(300, 430)
        Me.Name = "AppXmlImport"
        Me.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MapWorks LandXML Import"
        Me.BtnLyo.ResumeLayout(False)
        Me.FilFrm.ResumeLayout(False)
        Me.FilFrm.PerformLayout()
        Me.FilLyo.ResumeLayout(False)
        Me.FilLyo.PerformLayout()
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.PrmFrm.ResumeLayout(False)
        Me.PrmFrm.PerformLayout()
        Me.PrmLyp.ResumeLayout(False)
        Me.PrmLyp.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnLyo As TableLayoutPanel
    Public WithEvents Accept As Button
    Public WithEvents Cancel As Button
    Public WithEvents ShoHlp As Button
    Public WithEvents FilFrm As GroupBox
    Friend WithEvents FilLyo As TableLayoutPanel
    Friend WithEvents FilNam As TextBox
    Friend WithEvents FilSel As Button
    Friend WithEvents FrmLyo As TableLayoutPanel
    Public WithEvents PrmFrm As GroupBox
    Friend WithEvents PrmLyp As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents AliTog As CheckBox
    Friend WithEvents OptLbl As Label
    Friend WithEvents AliLay As ComboBox
    Friend WithEvents PntLay As ComboBox
    Friend WithEvents PntTog As CheckBox
    Friend WithEvents ParTog As CheckBox
    Friend WithEvents ParLay As ComboBox
    Friend WithEvents SurTog As CheckBox
    Friend WithEvents BrkLay As ComboBox
    Friend WithEvents BrkTog As CheckBox
    Friend WithEvents BndTog As CheckBox
    Friend WithEvents BndLay As ComboBox
    Friend WithEvents ConTog As CheckBox
    Friend WithEvents ConLay As ComboBox
    Friend WithEvents DatTog As CheckBox
    Friend WithEvents DatLay As ComboBox
    Friend WithEvents PipTog As CheckBox
    Friend WithEvents PipLay As ComboBox
    Friend WithEvents StrLay As ComboBox
    Friend WithEvents PipLbl As Label
    Friend WithEvents StrLbl As Label
End Class
