<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PntAddObjects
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
        Me.PrcFrm = New System.Windows.Forms.GroupBox()
        Me.PrcLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ObjRes = New System.Windows.Forms.Label()
        Me.ObjSel = New System.Windows.Forms.Button()
        Me.ProFrm = New System.Windows.Forms.GroupBox()
        Me.ProLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.PtsInt = New System.Windows.Forms.CheckBox()
        Me.PtsAlo = New System.Windows.Forms.CheckBox()
        Me.PrcInt = New System.Windows.Forms.RadioButton()
        Me.IntDis = New System.Windows.Forms.TextBox()
        Me.IntLbl = New System.Windows.Forms.Label()
        Me.PrcVtx = New System.Windows.Forms.RadioButton()
        Me.PrcEnd = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.DisDis = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.PntFrm = New System.Windows.Forms.GroupBox()
        Me.PntLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.PntGrp = New System.Windows.Forms.ComboBox()
        Me.PntDes = New System.Windows.Forms.TextBox()
        Me.BegNum = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PntElv = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.IntNum = New System.Windows.Forms.TextBox()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.OptFrm = New System.Windows.Forms.GroupBox()
        Me.OptLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.PrcGeo = New System.Windows.Forms.RadioButton()
        Me.PrcFrm.SuspendLayout()
        Me.PrcLyo.SuspendLayout()
        Me.ProFrm.SuspendLayout()
        Me.ProLyo.SuspendLayout()
        Me.PntFrm.SuspendLayout()
        Me.PntLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.OptFrm.SuspendLayout()
        Me.OptLyo.SuspendLayout()
        Me.BtnLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'PrcFrm
        '
        Me.PrcFrm.AutoSize = True
        Me.PrcFrm.Controls.Add(Me.PrcLyo)
        Me.PrcFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcFrm.Location = New System.Drawing.Point(3, 3)
        Me.PrcFrm.Name = "PrcFrm"
        Me.PrcFrm.Size = New System.Drawing.Size(256, 48)
        Me.PrcFrm.TabIndex = 0
        Me.PrcFrm.TabStop = False
        Me.PrcFrm.Text = "Process Objects"
        '
        'PrcLyo
        '
        Me.PrcLyo.AutoSize = True
        Me.PrcLyo.ColumnCount = 2
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrcLyo.Controls.Add(Me.ObjRes, 1, 0)
        Me.PrcLyo.Controls.Add(Me.ObjSel, 0, 0)
        Me.PrcLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcLyo.Location = New System.Drawing.Point(3, 16)
        Me.PrcLyo.Name = "PrcLyo"
        Me.PrcLyo.RowCount = 1
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrcLyo.Size = New System.Drawing.Size(250, 29)
        Me.PrcLyo.TabIndex = 7
        '
        'ObjRes
        '
        Me.ObjRes.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ObjRes.AutoSize = True
        Me.ObjRes.Location = New System.Drawing.Point(85, 8)
        Me.ObjRes.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ObjRes.Name = "ObjRes"
        Me.ObjRes.Size = New System.Drawing.Size(162, 13)
        Me.ObjRes.TabIndex = 10
        Me.ObjRes.Text = "(0) Objects Selected"
        Me.ObjRes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ObjSel
        '
        Me.ObjSel.Location = New System.Drawing.Point(3, 2)
        Me.ObjSel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ObjSel.Name = "ObjSel"
        Me.ObjSel.Size = New System.Drawing.Size(76, 25)
        Me.ObjSel.TabIndex = 0
        Me.ObjSel.Text = "< Select"
        Me.ObjSel.UseVisualStyleBackColor = True
        '
        'ProFrm
        '
        Me.ProFrm.AutoSize = True
        Me.ProFrm.Controls.Add(Me.ProLyo)
        Me.ProFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProFrm.Location = New System.Drawing.Point(3, 203)
        Me.ProFrm.Name = "ProFrm"
        Me.ProFrm.Size = New System.Drawing.Size(256, 148)
        Me.ProFrm.TabIndex = 2
        Me.ProFrm.TabStop = False
        Me.ProFrm.Text = "Process Options"
        '
        'ProLyo
        '
        Me.ProLyo.AutoSize = True
        Me.ProLyo.ColumnCount = 4
        Me.ProLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ProLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.ProLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ProLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.ProLyo.Controls.Add(Me.PtsInt, 0, 5)
        Me.ProLyo.Controls.Add(Me.PtsAlo, 0, 0)
        Me.ProLyo.Controls.Add(Me.PrcInt, 1, 4)
        Me.ProLyo.Controls.Add(Me.IntDis, 2, 4)
        Me.ProLyo.Controls.Add(Me.IntLbl, 3, 4)
        Me.ProLyo.Controls.Add(Me.PrcVtx, 1, 1)
        Me.ProLyo.Controls.Add(Me.PrcEnd, 1, 2)
        Me.ProLyo.Controls.Add(Me.PrcGeo, 1, 3)
        Me.ProLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProLyo.Location = New System.Drawing.Point(3, 16)
        Me.ProLyo.Name = "ProLyo"
        Me.ProLyo.RowCount = 6
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ProLyo.Size = New System.Drawing.Size(250, 129)
        Me.ProLyo.TabIndex = 14
        '
        'PtsInt
        '
        Me.PtsInt.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PtsInt.AutoSize = True
        Me.ProLyo.SetColumnSpan(Me.PtsInt, 2)
        Me.PtsInt.Location = New System.Drawing.Point(3, 110)
        Me.PtsInt.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PtsInt.Name = "PtsInt"
        Me.PtsInt.Size = New System.Drawing.Size(113, 17)
        Me.PtsInt.TabIndex = 6
        Me.PtsInt.Text = "Intersection Points"
        Me.PtsInt.UseVisualStyleBackColor = True
        '
        'PtsAlo
        '
        Me.PtsAlo.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PtsAlo.AutoSize = True
        Me.ProLyo.SetColumnSpan(Me.PtsAlo, 2)
        Me.PtsAlo.Location = New System.Drawing.Point(3, 2)
        Me.PtsAlo.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PtsAlo.Name = "PtsAlo"
        Me.PtsAlo.Size = New System.Drawing.Size(89, 17)
        Me.PtsAlo.TabIndex = 0
        Me.PtsAlo.Text = "Object Points"
        Me.PtsAlo.UseVisualStyleBackColor = True
        '
        'PrcInt
        '
        Me.PrcInt.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrcInt.AutoSize = True
        Me.PrcInt.Location = New System.Drawing.Point(23, 87)
        Me.PrcInt.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PrcInt.Name = "PrcInt"
        Me.PrcInt.Size = New System.Drawing.Size(97, 17)
        Me.PrcInt.TabIndex = 4
        Me.PrcInt.TabStop = True
        Me.PrcInt.Text = "Points Along At"
        Me.PrcInt.UseVisualStyleBackColor = True
        '
        'IntDis
        '
        Me.IntDis.AcceptsReturn = True
        Me.IntDis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IntDis.BackColor = System.Drawing.SystemColors.Window
        Me.IntDis.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.IntDis.Location = New System.Drawing.Point(126, 86)
        Me.IntDis.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.IntDis.MaxLength = 0
        Me.IntDis.Name = "IntDis"
        Me.IntDis.Size = New System.Drawing.Size(84, 20)
        Me.IntDis.TabIndex = 5
        Me.IntDis.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'IntLbl
        '
        Me.IntLbl.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.IntLbl.AutoSize = True
        Me.IntLbl.Location = New System.Drawing.Point(216, 89)
        Me.IntLbl.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.IntLbl.Name = "IntLbl"
        Me.IntLbl.Size = New System.Drawing.Size(31, 13)
        Me.IntLbl.TabIndex = 99
        Me.IntLbl.Text = "Units"
        Me.IntLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PrcVtx
        '
        Me.PrcVtx.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrcVtx.AutoSize = True
        Me.ProLyo.SetColumnSpan(Me.PrcVtx, 2)
        Me.PrcVtx.Location = New System.Drawing.Point(23, 23)
        Me.PrcVtx.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PrcVtx.Name = "PrcVtx"
        Me.PrcVtx.Size = New System.Drawing.Size(77, 17)
        Me.PrcVtx.TabIndex = 1
        Me.PrcVtx.TabStop = True
        Me.PrcVtx.Text = "All Vertices"
        Me.PrcVtx.UseVisualStyleBackColor = True
        '
        'PrcEnd
        '
        Me.PrcEnd.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrcEnd.AutoSize = True
        Me.ProLyo.SetColumnSpan(Me.PrcEnd, 2)
        Me.PrcEnd.Location = New System.Drawing.Point(23, 44)
        Me.PrcEnd.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PrcEnd.Name = "PrcEnd"
        Me.PrcEnd.Size = New System.Drawing.Size(100, 17)
        Me.PrcEnd.TabIndex = 2
        Me.PrcEnd.TabStop = True
        Me.PrcEnd.Text = "Begin/End Only"
        Me.PrcEnd.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(216, 5)
        Me.Label6.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(31, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Units"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DisDis
        '
        Me.DisDis.AcceptsReturn = True
        Me.DisDis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DisDis.BackColor = System.Drawing.SystemColors.Window
        Me.DisDis.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.DisDis.Location = New System.Drawing.Point(128, 2)
        Me.DisDis.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DisDis.MaxLength = 0
        Me.DisDis.Name = "DisDis"
        Me.DisDis.Size = New System.Drawing.Size(82, 20)
        Me.DisDis.TabIndex = 0
        Me.DisDis.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label7
        '
        Me.Label7.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(11, 5)
        Me.Label7.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(111, 13)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Discard Points Within:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PntFrm
        '
        Me.PntFrm.Controls.Add(Me.PntLyo)
        Me.PntFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PntFrm.Location = New System.Drawing.Point(3, 57)
        Me.PntFrm.Name = "PntFrm"
        Me.PntFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.PntFrm.Size = New System.Drawing.Size(256, 140)
        Me.PntFrm.TabIndex = 1
        Me.PntFrm.TabStop = False
        Me.PntFrm.Text = "Point Information"
        '
        'PntLyo
        '
        Me.PntLyo.ColumnCount = 4
        Me.PntLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PntLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.PntLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PntLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.PntLyo.Controls.Add(Me.PntGrp, 1, 3)
        Me.PntLyo.Controls.Add(Me.PntDes, 1, 2)
        Me.PntLyo.Controls.Add(Me.BegNum, 1, 0)
        Me.PntLyo.Controls.Add(Me.Label1, 0, 0)
        Me.PntLyo.Controls.Add(Me.PntElv, 1, 1)
        Me.PntLyo.Controls.Add(Me.Label4, 0, 1)
        Me.PntLyo.Controls.Add(Me.Label5, 0, 2)
        Me.PntLyo.Controls.Add(Me.Label3, 0, 3)
        Me.PntLyo.Controls.Add(Me.Label2, 2, 0)
        Me.PntLyo.Controls.Add(Me.IntNum, 3, 0)
        Me.PntLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PntLyo.Location = New System.Drawing.Point(6, 16)
        Me.PntLyo.Name = "PntLyo"
        Me.PntLyo.RowCount = 4
        Me.PntLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PntLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PntLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PntLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PntLyo.Size = New System.Drawing.Size(244, 118)
        Me.PntLyo.TabIndex = 100
        '
        'PntGrp
        '
        Me.PntGrp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PntGrp.BackColor = System.Drawing.SystemColors.Window
        Me.PntLyo.SetColumnSpan(Me.PntGrp, 3)
        Me.PntGrp.Location = New System.Drawing.Point(75, 95)
        Me.PntGrp.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PntGrp.Name = "PntGrp"
        Me.PntGrp.Size = New System.Drawing.Size(166, 21)
        Me.PntGrp.TabIndex = 4
        '
        'PntDes
        '
        Me.PntDes.AcceptsReturn = True
        Me.PntDes.BackColor = System.Drawing.SystemColors.Window
        Me.PntLyo.SetColumnSpan(Me.PntDes, 3)
        Me.PntDes.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.PntDes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PntDes.Location = New System.Drawing.Point(75, 51)
        Me.PntDes.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PntDes.MaxLength = 0
        Me.PntDes.Multiline = True
        Me.PntDes.Name = "PntDes"
        Me.PntDes.Size = New System.Drawing.Size(166, 40)
        Me.PntDes.TabIndex = 3
        '
        'BegNum
        '
        Me.BegNum.AcceptsReturn = True
        Me.BegNum.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BegNum.BackColor = System.Drawing.SystemColors.Window
        Me.BegNum.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.BegNum.Location = New System.Drawing.Point(75, 2)
        Me.BegNum.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.BegNum.MaxLength = 0
        Me.BegNum.Name = "BegNum"
        Me.BegNum.Size = New System.Drawing.Size(54, 20)
        Me.BegNum.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 5)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "First Point:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'PntElv
        '
        Me.PntElv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PntElv.BackColor = System.Drawing.SystemColors.Window
        Me.PntLyo.SetColumnSpan(Me.PntElv, 3)
        Me.PntElv.Location = New System.Drawing.Point(75, 26)
        Me.PntElv.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PntElv.Name = "PntElv"
        Me.PntElv.Size = New System.Drawing.Size(166, 21)
        Me.PntElv.Sorted = True
        Me.PntElv.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 30)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(54, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Elevation:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label5.Location = New System.Drawing.Point(1, 55)
        Me.Label5.Margin = New System.Windows.Forms.Padding(1, 6, 0, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(71, 38)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Description:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 99)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Point Group:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(135, 5)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Interval:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'IntNum
        '
        Me.IntNum.AcceptsReturn = True
        Me.IntNum.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IntNum.BackColor = System.Drawing.SystemColors.Window
        Me.IntNum.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.IntNum.Location = New System.Drawing.Point(186, 2)
        Me.IntNum.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.IntNum.MaxLength = 0
        Me.IntNum.Name = "IntNum"
        Me.IntNum.Size = New System.Drawing.Size(55, 20)
        Me.IntNum.TabIndex = 1
        '
        'Cancel
        '
        Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(81, 3)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(72, 26)
        Me.Cancel.TabIndex = 4
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Accept.Location = New System.Drawing.Point(3, 3)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(72, 26)
        Me.Accept.TabIndex = 3
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'ShoHlp
        '
        Me.ShoHlp.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ShoHlp.Location = New System.Drawing.Point(159, 3)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(74, 26)
        Me.ShoHlp.TabIndex = 5
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 1
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.OptFrm, 0, 3)
        Me.FrmLyo.Controls.Add(Me.BtnLyo, 0, 3)
        Me.FrmLyo.Controls.Add(Me.ProFrm, 0, 2)
        Me.FrmLyo.Controls.Add(Me.PrcFrm, 0, 0)
        Me.FrmLyo.Controls.Add(Me.PntFrm, 0, 1)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 0)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 4
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.Size = New System.Drawing.Size(262, 441)
        Me.FrmLyo.TabIndex = 8
        '
        'OptFrm
        '
        Me.OptFrm.AutoSize = True
        Me.OptFrm.Controls.Add(Me.OptLyo)
        Me.OptFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptFrm.Location = New System.Drawing.Point(3, 357)
        Me.OptFrm.Name = "OptFrm"
        Me.OptFrm.Size = New System.Drawing.Size(256, 43)
        Me.OptFrm.TabIndex = 3
        Me.OptFrm.TabStop = False
        Me.OptFrm.Text = "Additional Options"
        '
        'OptLyo
        '
        Me.OptLyo.AutoSize = True
        Me.OptLyo.ColumnCount = 3
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 125.0!))
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.OptLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OptLyo.Controls.Add(Me.Label7, 0, 0)
        Me.OptLyo.Controls.Add(Me.Label6, 2, 0)
        Me.OptLyo.Controls.Add(Me.DisDis, 1, 0)
        Me.OptLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptLyo.Location = New System.Drawing.Point(3, 16)
        Me.OptLyo.Name = "OptLyo"
        Me.OptLyo.RowCount = 1
        Me.OptLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OptLyo.Size = New System.Drawing.Size(250, 24)
        Me.OptLyo.TabIndex = 7
        '
        'BtnLyo
        '
        Me.BtnLyo.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.BtnLyo.ColumnCount = 3
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.Controls.Add(Me.Accept, 0, 0)
        Me.BtnLyo.Controls.Add(Me.Cancel, 1, 0)
        Me.BtnLyo.Controls.Add(Me.ShoHlp, 2, 0)
        Me.BtnLyo.Location = New System.Drawing.Point(13, 406)
        Me.BtnLyo.Name = "BtnLyo"
        Me.BtnLyo.RowCount = 1
        Me.BtnLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BtnLyo.Size = New System.Drawing.Size(236, 32)
        Me.BtnLyo.TabIndex = 9
        '
        'PrcGeo
        '
        Me.PrcGeo.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.PrcGeo.AutoSize = True
        Me.ProLyo.SetColumnSpan(Me.PrcGeo, 2)
        Me.PrcGeo.Location = New System.Drawing.Point(23, 65)
        Me.PrcGeo.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PrcGeo.Name = "PrcGeo"
        Me.PrcGeo.Size = New System.Drawing.Size(107, 17)
        Me.PrcGeo.TabIndex = 3
        Me.PrcGeo.TabStop = True
        Me.PrcGeo.Text = "Geometric Center"
        Me.PrcGeo.UseVisualStyleBackColor = True
        '
        'PntAddObjects
        '
        Me.AcceptButton = Me.Accept
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(268, 441)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(240, 460)
        Me.Name = "PntAddObjects"
        Me.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Object Points"
        Me.PrcFrm.ResumeLayout(False)
        Me.PrcFrm.PerformLayout()
        Me.PrcLyo.ResumeLayout(False)
        Me.PrcLyo.PerformLayout()
        Me.ProFrm.ResumeLayout(False)
        Me.ProFrm.PerformLayout()
        Me.ProLyo.ResumeLayout(False)
        Me.ProLyo.PerformLayout()
        Me.PntFrm.ResumeLayout(False)
        Me.PntLyo.ResumeLayout(False)
        Me.PntLyo.PerformLayout()
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.OptFrm.ResumeLayout(False)
        Me.OptFrm.PerformLayout()
        Me.OptLyo.ResumeLayout(False)
        Me.OptLyo.PerformLayout()
        Me.BtnLyo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents PrcFrm As System.Windows.Forms.GroupBox
    Public WithEvents ObjSel As System.Windows.Forms.Button
    Public WithEvents ObjRes As System.Windows.Forms.Label
    Public WithEvents ProFrm As System.Windows.Forms.GroupBox
    Public WithEvents PntFrm As System.Windows.Forms.GroupBox
    Public WithEvents PntDes As System.Windows.Forms.TextBox
    Public WithEvents PntGrp As System.Windows.Forms.ComboBox
    Public WithEvents PntElv As System.Windows.Forms.ComboBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents Accept As System.Windows.Forms.Button
    Public WithEvents ShoHlp As System.Windows.Forms.Button
    Public WithEvents BegNum As System.Windows.Forms.TextBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PntLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents IntDis As System.Windows.Forms.TextBox
    Public WithEvents DisDis As System.Windows.Forms.TextBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents PrcLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ProLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrcVtx As System.Windows.Forms.RadioButton
    Friend WithEvents PrcInt As System.Windows.Forms.RadioButton
    Public WithEvents IntLbl As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PtsInt As System.Windows.Forms.CheckBox
    Friend WithEvents PtsAlo As System.Windows.Forms.CheckBox
    Public WithEvents OptFrm As System.Windows.Forms.GroupBox
    Friend WithEvents OptLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrcEnd As System.Windows.Forms.RadioButton
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents IntNum As System.Windows.Forms.TextBox
    Friend WithEvents PrcGeo As System.Windows.Forms.RadioButton
End Class
