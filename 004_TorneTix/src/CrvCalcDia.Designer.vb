<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CrvCalcDia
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CrvCalcDia))
        Me.CrvVue = New System.Windows.Forms.PictureBox()
        Me.LabAng = New System.Windows.Forms.Label()
        Me.LabRad = New System.Windows.Forms.Label()
        Me.LabChd = New System.Windows.Forms.Label()
        Me.LabMid = New System.Windows.Forms.Label()
        Me.LabDel = New System.Windows.Forms.Label()
        Me.LabLen = New System.Windows.Forms.Label()
        Me.LabTan = New System.Windows.Forms.Label()
        Me.KnoFrm = New System.Windows.Forms.GroupBox()
        Me.KnoLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.CmdLst = New System.Windows.Forms.ComboBox()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.PrmFrm = New System.Windows.Forms.GroupBox()
        Me.PrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ArcLen = New System.Windows.Forms.TextBox()
        Me.DelAng = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.DelDms = New System.Windows.Forms.TextBox()
        Me.CalVal = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.EntDms = New System.Windows.Forms.Button()
        Me.ChdLen = New System.Windows.Forms.TextBox()
        Me.ExtDis = New System.Windows.Forms.TextBox()
        Me.MidOrd = New System.Windows.Forms.TextBox()
        Me.RadDis = New System.Windows.Forms.TextBox()
        Me.TanDis = New System.Windows.Forms.TextBox()
        Me.BulFac = New System.Windows.Forms.TextBox()
        Me.SegAre = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.DegCrv = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.SecAre = New System.Windows.Forms.TextBox()
        Me.KnoFrm.SuspendLayout()
        Me.KnoLyo.SuspendLayout()
        Me.PrmFrm.SuspendLayout()
        Me.PrmLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'CrvVue
        '
        Me.CrvVue.BackColor = System.Drawing.Color.White
        Me.CrvVue.BackgroundImage = CType(resources.GetObject("CrvVue.BackgroundImage"), System.Drawing.Image)
        Me.CrvVue.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.CrvVue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.CrvVue.InitialImage = CType(resources.GetObject("CrvVue.InitialImage"), System.Drawing.Image)
        Me.CrvVue.Location = New System.Drawing.Point(6, 6)
        Me.CrvVue.Name = "CrvVue"
        Me.CrvVue.Size = New System.Drawing.Size(456, 444)
        Me.CrvVue.TabIndex = 0
        Me.CrvVue.TabStop = False
        '
        'LabAng
        '
        Me.LabAng.BackColor = System.Drawing.Color.White
        Me.LabAng.ForeColor = System.Drawing.Color.Red
        Me.LabAng.Location = New System.Drawing.Point(193, 329)
        Me.LabAng.Name = "LabAng"
        Me.LabAng.Size = New System.Drawing.Size(90, 15)
        Me.LabAng.TabIndex = 9
        Me.LabAng.Text = "D="
        Me.LabAng.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabRad
        '
        Me.LabRad.BackColor = System.Drawing.Color.White
        Me.LabRad.ForeColor = System.Drawing.Color.Red
        Me.LabRad.Location = New System.Drawing.Point(325, 314)
        Me.LabRad.Name = "LabRad"
        Me.LabRad.Size = New System.Drawing.Size(90, 15)
        Me.LabRad.TabIndex = 10
        Me.LabRad.Text = "R="
        Me.LabRad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabChd
        '
        Me.LabChd.BackColor = System.Drawing.Color.White
        Me.LabChd.ForeColor = System.Drawing.Color.Red
        Me.LabChd.Location = New System.Drawing.Point(237, 191)
        Me.LabChd.Name = "LabChd"
        Me.LabChd.Size = New System.Drawing.Size(90, 15)
        Me.LabChd.TabIndex = 11
        Me.LabChd.Text = "C="
        Me.LabChd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabMid
        '
        Me.LabMid.BackColor = System.Drawing.Color.White
        Me.LabMid.ForeColor = System.Drawing.Color.Red
        Me.LabMid.Location = New System.Drawing.Point(193, 155)
        Me.LabMid.Name = "LabMid"
        Me.LabMid.Size = New System.Drawing.Size(90, 15)
        Me.LabMid.TabIndex = 12
        Me.LabMid.Text = "M="
        Me.LabMid.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabDel
        '
        Me.LabDel.BackColor = System.Drawing.Color.White
        Me.LabDel.ForeColor = System.Drawing.Color.Red
        Me.LabDel.Location = New System.Drawing.Point(193, 82)
        Me.LabDel.Name = "LabDel"
        Me.LabDel.Size = New System.Drawing.Size(84, 15)
        Me.LabDel.TabIndex = 13
        Me.LabDel.Text = "D="
        Me.LabDel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabLen
        '
        Me.LabLen.BackColor = System.Drawing.Color.White
        Me.LabLen.ForeColor = System.Drawing.Color.Red
        Me.LabLen.Location = New System.Drawing.Point(237, 109)
        Me.LabLen.Name = "LabLen"
        Me.LabLen.Size = New System.Drawing.Size(70, 15)
        Me.LabLen.TabIndex = 14
        Me.LabLen.Text = "L="
        Me.LabLen.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabTan
        '
        Me.LabTan.BackColor = System.Drawing.Color.White
        Me.LabTan.ForeColor = System.Drawing.Color.Red
        Me.LabTan.Location = New System.Drawing.Point(325, 102)
        Me.LabTan.Name = "LabTan"
        Me.LabTan.Size = New System.Drawing.Size(90, 15)
        Me.LabTan.TabIndex = 15
        Me.LabTan.Text = "T="
        Me.LabTan.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'KnoFrm
        '
        Me.KnoFrm.Controls.Add(Me.KnoLyo)
        Me.KnoFrm.Location = New System.Drawing.Point(468, 3)
        Me.KnoFrm.Name = "KnoFrm"
        Me.KnoFrm.Size = New System.Drawing.Size(262, 49)
        Me.KnoFrm.TabIndex = 1
        Me.KnoFrm.TabStop = False
        Me.KnoFrm.Text = "Known"
        '
        'KnoLyo
        '
        Me.KnoLyo.ColumnCount = 2
        Me.KnoLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.KnoLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.KnoLyo.Controls.Add(Me.CmdLst, 0, 0)
        Me.KnoLyo.Controls.Add(Me.ShoHlp, 1, 0)
        Me.KnoLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KnoLyo.Location = New System.Drawing.Point(3, 16)
        Me.KnoLyo.Name = "KnoLyo"
        Me.KnoLyo.RowCount = 1
        Me.KnoLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.KnoLyo.Size = New System.Drawing.Size(256, 30)
        Me.KnoLyo.TabIndex = 1
        '
        'CmdLst
        '
        Me.CmdLst.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmdLst.FormattingEnabled = True
        Me.CmdLst.Location = New System.Drawing.Point(3, 4)
        Me.CmdLst.Name = "CmdLst"
        Me.CmdLst.Size = New System.Drawing.Size(217, 21)
        Me.CmdLst.TabIndex = 0
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(226, 4)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(27, 21)
        Me.ShoHlp.TabIndex = 100
        Me.ShoHlp.TabStop = False
        Me.ShoHlp.Text = "?"
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'PrmFrm
        '
        Me.PrmFrm.Controls.Add(Me.PrmLyo)
        Me.PrmFrm.Location = New System.Drawing.Point(468, 58)
        Me.PrmFrm.Name = "PrmFrm"
        Me.PrmFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.PrmFrm.Size = New System.Drawing.Size(262, 392)
        Me.PrmFrm.TabIndex = 2
        Me.PrmFrm.TabStop = False
        Me.PrmFrm.Text = "Field Values"
        '
        'PrmLyo
        '
        Me.PrmLyo.ColumnCount = 3
        Me.PrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 113.0!))
        Me.PrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.PrmLyo.Controls.Add(Me.Label1, 0, 0)
        Me.PrmLyo.Controls.Add(Me.ArcLen, 1, 0)
        Me.PrmLyo.Controls.Add(Me.DelAng, 1, 1)
        Me.PrmLyo.Controls.Add(Me.Label2, 0, 1)
        Me.PrmLyo.Controls.Add(Me.Label3, 0, 2)
        Me.PrmLyo.Controls.Add(Me.Label4, 0, 3)
        Me.PrmLyo.Controls.Add(Me.Label5, 0, 4)
        Me.PrmLyo.Controls.Add(Me.Label6, 0, 5)
        Me.PrmLyo.Controls.Add(Me.Label7, 0, 6)
        Me.PrmLyo.Controls.Add(Me.Label8, 0, 7)
        Me.PrmLyo.Controls.Add(Me.Label9, 0, 8)
        Me.PrmLyo.Controls.Add(Me.DelDms, 1, 2)
        Me.PrmLyo.Controls.Add(Me.CalVal, 1, 13)
        Me.PrmLyo.Controls.Add(Me.Label10, 0, 12)
        Me.PrmLyo.Controls.Add(Me.EntDms, 2, 1)
        Me.PrmLyo.Controls.Add(Me.ChdLen, 1, 3)
        Me.PrmLyo.Controls.Add(Me.ExtDis, 1, 4)
        Me.PrmLyo.Controls.Add(Me.MidOrd, 1, 5)
        Me.PrmLyo.Controls.Add(Me.RadDis, 1, 6)
        Me.PrmLyo.Controls.Add(Me.TanDis, 1, 7)
        Me.PrmLyo.Controls.Add(Me.BulFac, 1, 8)
        Me.PrmLyo.Controls.Add(Me.SegAre, 1, 12)
        Me.PrmLyo.Controls.Add(Me.Label11, 0, 10)
        Me.PrmLyo.Controls.Add(Me.DegCrv, 1, 10)
        Me.PrmLyo.Controls.Add(Me.Label12, 0, 11)
        Me.PrmLyo.Controls.Add(Me.SecAre, 1, 11)
        Me.PrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrmLyo.Location = New System.Drawing.Point(6, 16)
        Me.PrmLyo.Name = "PrmLyo"
        Me.PrmLyo.RowCount = 15
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrmLyo.Size = New System.Drawing.Size(250, 370)
        Me.PrmLyo.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(36, 6)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 99
        Me.Label1.Text = "Arc Length (L):"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ArcLen
        '
        Me.ArcLen.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ArcLen.Location = New System.Drawing.Point(116, 3)
        Me.ArcLen.Name = "ArcLen"
        Me.ArcLen.Size = New System.Drawing.Size(101, 20)
        Me.ArcLen.TabIndex = 0
        Me.ArcLen.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'DelAng
        '
        Me.DelAng.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DelAng.Location = New System.Drawing.Point(116, 29)
        Me.DelAng.Name = "DelAng"
        Me.DelAng.Size = New System.Drawing.Size(101, 20)
        Me.DelAng.TabIndex = 1
        Me.DelAng.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(31, 32)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 13)
        Me.Label2.TabIndex = 99
        Me.Label2.Text = "Delta Angle (D):"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(34, 58)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 99
        Me.Label3.Text = "Delta DMS (D):"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(23, 84)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 13)
        Me.Label4.TabIndex = 99
        Me.Label4.Text = "Chord Length (C):"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(28, 110)
        Me.Label5.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(85, 13)
        Me.Label5.TabIndex = 99
        Me.Label5.Text = "External Dist (E):"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(11, 136)
        Me.Label6.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 13)
        Me.Label6.TabIndex = 99
        Me.Label6.Text = "Middle Ordinate (M):"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(32, 162)
        Me.Label7.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(81, 13)
        Me.Label7.TabIndex = 99
        Me.Label7.Text = "Radius Dist (R):"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label8
        '
        Me.Label8.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(26, 188)
        Me.Label8.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(87, 13)
        Me.Label8.TabIndex = 99
        Me.Label8.Text = "Tangent Dist (T):"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label9
        '
        Me.Label9.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(27, 214)
        Me.Label9.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(86, 13)
        Me.Label9.TabIndex = 99
        Me.Label9.Text = "Bulge Factor (B):"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DelDms
        '
        Me.DelDms.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DelDms.Location = New System.Drawing.Point(116, 55)
        Me.DelDms.Name = "DelDms"
        Me.DelDms.Size = New System.Drawing.Size(101, 20)
        Me.DelDms.TabIndex = 2
        Me.DelDms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CalVal
        '
        Me.CalVal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CalVal.Location = New System.Drawing.Point(116, 325)
        Me.CalVal.Name = "CalVal"
        Me.CalVal.Size = New System.Drawing.Size(101, 24)
        Me.CalVal.TabIndex = 9
        Me.CalVal.Text = "Calculate"
        Me.CalVal.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(36, 302)
        Me.Label10.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(77, 13)
        Me.Label10.TabIndex = 99
        Me.Label10.Text = "Segment Area:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'EntDms
        '
        Me.EntDms.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EntDms.Location = New System.Drawing.Point(223, 29)
        Me.EntDms.Name = "EntDms"
        Me.EntDms.Size = New System.Drawing.Size(24, 20)
        Me.EntDms.TabIndex = 99
        Me.EntDms.TabStop = False
        Me.EntDms.Text = "..."
        Me.EntDms.UseVisualStyleBackColor = True
        '
        'ChdLen
        '
        Me.ChdLen.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChdLen.Location = New System.Drawing.Point(116, 81)
        Me.ChdLen.Name = "ChdLen"
        Me.ChdLen.Size = New System.Drawing.Size(101, 20)
        Me.ChdLen.TabIndex = 3
        Me.ChdLen.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ExtDis
        '
        Me.ExtDis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExtDis.Location = New System.Drawing.Point(116, 107)
        Me.ExtDis.Name = "ExtDis"
        Me.ExtDis.Size = New System.Drawing.Size(101, 20)
        Me.ExtDis.TabIndex = 4
        Me.ExtDis.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MidOrd
        '
        Me.MidOrd.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MidOrd.Location = New System.Drawing.Point(116, 133)
        Me.MidOrd.Name = "MidOrd"
        Me.MidOrd.Size = New System.Drawing.Size(101, 20)
        Me.MidOrd.TabIndex = 5
        Me.MidOrd.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'RadDis
        '
        Me.RadDis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RadDis.Location = New System.Drawing.Point(116, 159)
        Me.RadDis.Name = "RadDis"
        Me.RadDis.Size = New System.Drawing.Size(101, 20)
        Me.RadDis.TabIndex = 6
        Me.RadDis.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TanDis
        '
        Me.TanDis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TanDis.Location = New System.Drawing.Point(116, 185)
        Me.TanDis.Name = "TanDis"
        Me.TanDis.Size = New System.Drawing.Size(101, 20)
        Me.TanDis.TabIndex = 7
        Me.TanDis.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BulFac
        '
        Me.BulFac.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BulFac.Location = New System.Drawing.Point(116, 211)
        Me.BulFac.Name = "BulFac"
        Me.BulFac.Size = New System.Drawing.Size(101, 20)
        Me.BulFac.TabIndex = 8
        Me.BulFac.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SegAre
        '
        Me.SegAre.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SegAre.BackColor = System.Drawing.SystemColors.Control
        Me.SegAre.Location = New System.Drawing.Point(116, 299)
        Me.SegAre.Name = "SegAre"
        Me.SegAre.ReadOnly = True
        Me.SegAre.Size = New System.Drawing.Size(101, 20)
        Me.SegAre.TabIndex = 99
        Me.SegAre.TabStop = False
        Me.SegAre.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label11
        '
        Me.Label11.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(22, 250)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(88, 13)
        Me.Label11.TabIndex = 99
        Me.Label11.Text = "Degree of Curve:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DegCrv
        '
        Me.DegCrv.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DegCrv.BackColor = System.Drawing.SystemColors.Control
        Me.DegCrv.Location = New System.Drawing.Point(116, 247)
        Me.DegCrv.Name = "DegCrv"
        Me.DegCrv.ReadOnly = True
        Me.DegCrv.Size = New System.Drawing.Size(101, 20)
        Me.DegCrv.TabIndex = 99
        Me.DegCrv.TabStop = False
        Me.DegCrv.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label12
        '
        Me.Label12.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(44, 276)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(66, 13)
        Me.Label12.TabIndex = 99
        Me.Label12.Text = "Sector Area:"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SecAre
        '
        Me.SecAre.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SecAre.BackColor = System.Drawing.SystemColors.Control
        Me.SecAre.Location = New System.Drawing.Point(116, 273)
        Me.SecAre.Name = "SecAre"
        Me.SecAre.ReadOnly = True
        Me.SecAre.Size = New System.Drawing.Size(101, 20)
        Me.SecAre.TabIndex = 99
        Me.SecAre.TabStop = False
        Me.SecAre.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CrvCalcDia
        '
        Me.ClientSize = New System.Drawing.Size(736, 457)
        Me.Controls.Add(Me.PrmFrm)
        Me.Controls.Add(Me.KnoFrm)
        Me.Controls.Add(Me.LabTan)
        Me.Controls.Add(Me.LabLen)
        Me.Controls.Add(Me.LabDel)
        Me.Controls.Add(Me.LabMid)
        Me.Controls.Add(Me.LabChd)
        Me.Controls.Add(Me.LabRad)
        Me.Controls.Add(Me.LabAng)
        Me.Controls.Add(Me.CrvVue)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CrvCalcDia"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Curve Calculator"
        Me.KnoFrm.ResumeLayout(False)
        Me.KnoLyo.ResumeLayout(False)
        Me.PrmFrm.ResumeLayout(False)
        Me.PrmLyo.ResumeLayout(False)
        Me.PrmLyo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CrvVue As System.Windows.Forms.PictureBox
    Friend WithEvents LabAng As System.Windows.Forms.Label
    Friend WithEvents LabRad As System.Windows.Forms.Label
    Friend WithEvents LabChd As System.Windows.Forms.Label
    Friend WithEvents LabMid As System.Windows.Forms.Label
    Friend WithEvents LabDel As System.Windows.Forms.Label
    Friend WithEvents LabLen As System.Windows.Forms.Label
    Friend WithEvents LabTan As System.Windows.Forms.Label
    Friend WithEvents KnoFrm As System.Windows.Forms.GroupBox
    Friend WithEvents CmdLst As System.Windows.Forms.ComboBox
    Friend WithEvents PrmFrm As System.Windows.Forms.GroupBox
    Friend WithEvents PrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ArcLen As System.Windows.Forms.TextBox
    Friend WithEvents DelAng As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents DelDms As System.Windows.Forms.TextBox
    Friend WithEvents CalVal As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents EntDms As System.Windows.Forms.Button
    Friend WithEvents ChdLen As System.Windows.Forms.TextBox
    Friend WithEvents ExtDis As System.Windows.Forms.TextBox
    Friend WithEvents MidOrd As System.Windows.Forms.TextBox
    Friend WithEvents RadDis As System.Windows.Forms.TextBox
    Friend WithEvents TanDis As System.Windows.Forms.TextBox
    Friend WithEvents BulFac As System.Windows.Forms.TextBox
    Friend WithEvents SegAre As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents DegCrv As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents SecAre As System.Windows.Forms.TextBox
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents KnoLyo As System.Windows.Forms.TableLayoutPanel
End Class
