Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SurContour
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
        Me.components = New System.ComponentModel.Container()
        Me.ShoHlp = New System.Windows.Forms.Button()
        Me.SrcFrm = New System.Windows.Forms.GroupBox()
        Me.SrcLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.SrcGrd = New System.Windows.Forms.RadioButton()
        Me.SrcDwg = New System.Windows.Forms.RadioButton()
        Me.SrcTin = New System.Windows.Forms.RadioButton()
        Me.DisRes = New System.Windows.Forms.TextBox()
        Me.SelPik = New System.Windows.Forms.Button()
        Me.IgnZer = New System.Windows.Forms.CheckBox()
        Me.AppBnd = New System.Windows.Forms.CheckBox()
        Me.AppBrk = New System.Windows.Forms.CheckBox()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.OutFrm = New System.Windows.Forms.GroupBox()
        Me.OutLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.DrwLbl = New System.Windows.Forms.Label()
        Me.LayMin = New System.Windows.Forms.ComboBox()
        Me.MicLbl = New System.Windows.Forms.Label()
        Me.MacLbl = New System.Windows.Forms.Label()
        Me.LayMaj = New System.Windows.Forms.ComboBox()
        Me.DrwSpl = New System.Windows.Forms.RadioButton()
        Me.LabMaj = New System.Windows.Forms.CheckBox()
        Me.LabMin = New System.Windows.Forms.CheckBox()
        Me.DelOld = New System.Windows.Forms.CheckBox()
        Me.DrwPln = New System.Windows.Forms.RadioButton()
        Me.TarGrd = New System.Windows.Forms.TextBox()
        Me.ConInt = New System.Windows.Forms.TextBox()
        Me.TarLbl = New System.Windows.Forms.Label()
        Me.ConLbl = New System.Windows.Forms.Label()
        Me.PrcFrm = New System.Windows.Forms.GroupBox()
        Me.PrcLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ConGrd = New System.Windows.Forms.RadioButton()
        Me.SplMax = New System.Windows.Forms.TextBox()
        Me.ConTri = New System.Windows.Forms.RadioButton()
        Me.SplDef = New System.Windows.Forms.TextBox()
        Me.SplMin = New System.Windows.Forms.TextBox()
        Me.DefLbl = New System.Windows.Forms.Label()
        Me.PlnMax = New System.Windows.Forms.TextBox()
        Me.MaxLbl = New System.Windows.Forms.Label()
        Me.SplWed = New System.Windows.Forms.CheckBox()
        Me.PlnMin = New System.Windows.Forms.TextBox()
        Me.MinLbl = New System.Windows.Forms.Label()
        Me.PlnDef = New System.Windows.Forms.TextBox()
        Me.PlnWed = New System.Windows.Forms.CheckBox()
        Me.GrdRng = New System.Windows.Forms.Label()
        Me.GrdRnc = New System.Windows.Forms.Label()
        Me.ElvRng = New System.Windows.Forms.Label()
        Me.ElvNoc = New System.Windows.Forms.Label()
        Me.BtnLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.AddFrm = New System.Windows.Forms.GroupBox()
        Me.AddLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.TinDrw = New System.Windows.Forms.CheckBox()
        Me.TinLay = New System.Windows.Forms.ComboBox()
        Me.GrdLay = New System.Windows.Forms.ComboBox()
        Me.GrdDrw = New System.Windows.Forms.CheckBox()
        Me.TinRem = New System.Windows.Forms.CheckBox()
        Me.GrdRem = New System.Windows.Forms.CheckBox()
        Me.TooTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SrcFrm.SuspendLayout()
        Me.SrcLyo.SuspendLayout()
        Me.OutFrm.SuspendLayout()
        Me.OutLyo.SuspendLayout()
        Me.PrcFrm.SuspendLayout()
        Me.PrcLyo.SuspendLayout()
        Me.BtnLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.AddFrm.SuspendLayout()
        Me.AddLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'ShoHlp
        '
        Me.ShoHlp.Location = New System.Drawing.Point(171, 1)
        Me.ShoHlp.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(78, 27)
        Me.ShoHlp.TabIndex = 5
        Me.ShoHlp.Text = "Help ..."
        Me.ShoHlp.UseVisualStyleBackColor = True
        '
        'SrcFrm
        '
        Me.SrcFrm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SrcFrm.AutoSize = True
        Me.SrcFrm.Controls.Add(Me.SrcLyo)
        Me.SrcFrm.Location = New System.Drawing.Point(3, 3)
        Me.SrcFrm.Name = "SrcFrm"
        Me.SrcFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.SrcFrm.Size = New System.Drawing.Size(310, 110)
        Me.SrcFrm.TabIndex = 0
        Me.SrcFrm.TabStop = False
        Me.SrcFrm.Text = "Source Data"
        '
        'SrcLyo
        '
        Me.SrcLyo.AutoSize = True
        Me.SrcLyo.ColumnCount = 2
        Me.SrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.SrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SrcLyo.Controls.Add(Me.SrcGrd, 0, 2)
        Me.SrcLyo.Controls.Add(Me.SrcDwg, 0, 0)
        Me.SrcLyo.Controls.Add(Me.SrcTin, 0, 1)
        Me.SrcLyo.Controls.Add(Me.DisRes, 1, 3)
        Me.SrcLyo.Controls.Add(Me.SelPik, 0, 3)
        Me.SrcLyo.Controls.Add(Me.IgnZer, 1, 0)
        Me.SrcLyo.Controls.Add(Me.AppBnd, 1, 1)
        Me.SrcLyo.Controls.Add(Me.AppBrk, 1, 2)
        Me.SrcLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SrcLyo.Location = New System.Drawing.Point(6, 16)
        Me.SrcLyo.Name = "SrcLyo"
        Me.SrcLyo.RowCount = 4
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.SrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.SrcLyo.Size = New System.Drawing.Size(298, 88)
        Me.SrcLyo.TabIndex = 20
        '
        'SrcGrd
        '
        Me.SrcGrd.AutoSize = True
        Me.SrcGrd.Location = New System.Drawing.Point(3, 39)
        Me.SrcGrd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SrcGrd.Name = "SrcGrd"
        Me.SrcGrd.Size = New System.Drawing.Size(124, 17)
        Me.SrcGrd.TabIndex = 2
        Me.SrcGrd.TabStop = True
        Me.SrcGrd.Text = "Rectangular Grid File"
        Me.SrcGrd.UseVisualStyleBackColor = True
        '
        'SrcDwg
        '
        Me.SrcDwg.AutoSize = True
        Me.SrcDwg.Checked = True
        Me.SrcDwg.Location = New System.Drawing.Point(3, 1)
        Me.SrcDwg.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SrcDwg.Name = "SrcDwg"
        Me.SrcDwg.Size = New System.Drawing.Size(103, 17)
        Me.SrcDwg.TabIndex = 0
        Me.SrcDwg.TabStop = True
        Me.SrcDwg.Text = "Drawing Objects"
        Me.SrcDwg.UseVisualStyleBackColor = True
        '
        'SrcTin
        '
        Me.SrcTin.AutoSize = True
        Me.SrcTin.Location = New System.Drawing.Point(3, 20)
        Me.SrcTin.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SrcTin.Name = "SrcTin"
        Me.SrcTin.Size = New System.Drawing.Size(105, 17)
        Me.SrcTin.TabIndex = 1
        Me.SrcTin.TabStop = True
        Me.SrcTin.Text = "Triangulation File"
        Me.SrcTin.UseVisualStyleBackColor = True
        '
        'DisRes
        '
        Me.DisRes.AcceptsReturn = True
        Me.DisRes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DisRes.BackColor = System.Drawing.SystemColors.Control
        Me.DisRes.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.DisRes.Location = New System.Drawing.Point(133, 60)
        Me.DisRes.MaxLength = 0
        Me.DisRes.Multiline = True
        Me.DisRes.Name = "DisRes"
        Me.DisRes.ReadOnly = True
        Me.DisRes.Size = New System.Drawing.Size(162, 25)
        Me.DisRes.TabIndex = 99
        Me.DisRes.TabStop = False
        '
        'SelPik
        '
        Me.SelPik.Location = New System.Drawing.Point(21, 60)
        Me.SelPik.Margin = New System.Windows.Forms.Padding(21, 3, 3, 3)
        Me.SelPik.Name = "SelPik"
        Me.SelPik.Size = New System.Drawing.Size(72, 24)
        Me.SelPik.TabIndex = 4
        Me.SelPik.Text = "< Select"
        Me.SelPik.UseVisualStyleBackColor = True
        '
        'IgnZer
        '
        Me.IgnZer.AutoSize = True
        Me.IgnZer.Location = New System.Drawing.Point(133, 1)
        Me.IgnZer.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.IgnZer.Name = "IgnZer"
        Me.IgnZer.Size = New System.Drawing.Size(133, 17)
        Me.IgnZer.TabIndex = 3
        Me.IgnZer.Text = "Ignore Zero Elevations"
        Me.IgnZer.UseVisualStyleBackColor = True
        '
        'AppBnd
        '
        Me.AppBnd.AutoSize = True
        Me.AppBnd.Location = New System.Drawing.Point(133, 20)
        Me.AppBnd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.AppBnd.Name = "AppBnd"
        Me.AppBnd.Size = New System.Drawing.Size(153, 17)
        Me.AppBnd.TabIndex = 101
        Me.AppBnd.Text = "Apply Selected Boundaries"
        Me.AppBnd.UseVisualStyleBackColor = True
        '
        'AppBrk
        '
        Me.AppBrk.AutoSize = True
        Me.AppBrk.Location = New System.Drawing.Point(133, 39)
        Me.AppBrk.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.AppBrk.Name = "AppBrk"
        Me.AppBrk.Size = New System.Drawing.Size(149, 17)
        Me.AppBrk.TabIndex = 100
        Me.AppBrk.Text = "Apply Selected Breaklines"
        Me.AppBrk.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(3, 1)
        Me.Accept.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(77, 27)
        Me.Accept.TabIndex = 3
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(87, 1)
        Me.Cancel.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(77, 27)
        Me.Cancel.TabIndex = 4
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'OutFrm
        '
        Me.OutFrm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OutFrm.AutoSize = True
        Me.OutFrm.Controls.Add(Me.OutLyo)
        Me.OutFrm.Location = New System.Drawing.Point(3, 267)
        Me.OutFrm.Name = "OutFrm"
        Me.OutFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.OutFrm.Size = New System.Drawing.Size(310, 106)
        Me.OutFrm.TabIndex = 2
        Me.OutFrm.TabStop = False
        Me.OutFrm.Text = "Output Parameters"
        '
        'OutLyo
        '
        Me.OutLyo.AutoSize = True
        Me.OutLyo.ColumnCount = 4
        Me.OutLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OutLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.OutLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.OutLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OutLyo.Controls.Add(Me.DrwLbl, 0, 0)
        Me.OutLyo.Controls.Add(Me.LayMin, 1, 2)
        Me.OutLyo.Controls.Add(Me.MicLbl, 0, 2)
        Me.OutLyo.Controls.Add(Me.MacLbl, 0, 1)
        Me.OutLyo.Controls.Add(Me.LayMaj, 1, 1)
        Me.OutLyo.Controls.Add(Me.DrwSpl, 2, 0)
        Me.OutLyo.Controls.Add(Me.LabMaj, 3, 1)
        Me.OutLyo.Controls.Add(Me.LabMin, 3, 2)
        Me.OutLyo.Controls.Add(Me.DelOld, 1, 3)
        Me.OutLyo.Controls.Add(Me.DrwPln, 1, 0)
        Me.OutLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OutLyo.Location = New System.Drawing.Point(6, 16)
        Me.OutLyo.Name = "OutLyo"
        Me.OutLyo.RowCount = 4
        Me.OutLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OutLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OutLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OutLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OutLyo.Size = New System.Drawing.Size(298, 84)
        Me.OutLyo.TabIndex = 20
        '
        'DrwLbl
        '
        Me.DrwLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.DrwLbl.AutoSize = True
        Me.DrwLbl.Location = New System.Drawing.Point(15, 3)
        Me.DrwLbl.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.DrwLbl.Name = "DrwLbl"
        Me.DrwLbl.Size = New System.Drawing.Size(69, 13)
        Me.DrwLbl.TabIndex = 23
        Me.DrwLbl.Text = "Draw Object:"
        Me.DrwLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LayMin
        '
        Me.LayMin.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LayMin.BackColor = System.Drawing.SystemColors.Window
        Me.OutLyo.SetColumnSpan(Me.LayMin, 2)
        Me.LayMin.Location = New System.Drawing.Point(90, 43)
        Me.LayMin.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.LayMin.Name = "LayMin"
        Me.LayMin.Size = New System.Drawing.Size(146, 21)
        Me.LayMin.TabIndex = 4
        '
        'MicLbl
        '
        Me.MicLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.MicLbl.AutoSize = True
        Me.MicLbl.Location = New System.Drawing.Point(3, 47)
        Me.MicLbl.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.MicLbl.Name = "MicLbl"
        Me.MicLbl.Size = New System.Drawing.Size(81, 13)
        Me.MicLbl.TabIndex = 7
        Me.MicLbl.Text = "Minor Contours:"
        Me.MicLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MacLbl
        '
        Me.MacLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.MacLbl.AutoSize = True
        Me.MacLbl.Location = New System.Drawing.Point(3, 24)
        Me.MacLbl.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.MacLbl.Name = "MacLbl"
        Me.MacLbl.Size = New System.Drawing.Size(81, 13)
        Me.MacLbl.TabIndex = 6
        Me.MacLbl.Text = "Major Contours:"
        Me.MacLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LayMaj
        '
        Me.LayMaj.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LayMaj.BackColor = System.Drawing.SystemColors.Window
        Me.OutLyo.SetColumnSpan(Me.LayMaj, 2)
        Me.LayMaj.Location = New System.Drawing.Point(90, 20)
        Me.LayMaj.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.LayMaj.Name = "LayMaj"
        Me.LayMaj.Size = New System.Drawing.Size(146, 21)
        Me.LayMaj.TabIndex = 2
        '
        'DrwSpl
        '
        Me.DrwSpl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DrwSpl.AutoSize = True
        Me.DrwSpl.Location = New System.Drawing.Point(166, 1)
        Me.DrwSpl.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.DrwSpl.Name = "DrwSpl"
        Me.DrwSpl.Size = New System.Drawing.Size(54, 17)
        Me.DrwSpl.TabIndex = 1
        Me.DrwSpl.Text = "Spline"
        Me.DrwSpl.UseVisualStyleBackColor = True
        '
        'LabMaj
        '
        Me.LabMaj.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabMaj.AutoSize = True
        Me.LabMaj.Location = New System.Drawing.Point(242, 22)
        Me.LabMaj.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.LabMaj.Name = "LabMaj"
        Me.LabMaj.Size = New System.Drawing.Size(52, 17)
        Me.LabMaj.TabIndex = 3
        Me.LabMaj.Text = "Label"
        Me.LabMaj.UseVisualStyleBackColor = True
        '
        'LabMin
        '
        Me.LabMin.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabMin.AutoSize = True
        Me.LabMin.Location = New System.Drawing.Point(242, 45)
        Me.LabMin.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.LabMin.Name = "LabMin"
        Me.LabMin.Size = New System.Drawing.Size(52, 17)
        Me.LabMin.TabIndex = 5
        Me.LabMin.Text = "Label"
        Me.LabMin.UseVisualStyleBackColor = True
        '
        'DelOld
        '
        Me.DelOld.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.DelOld.AutoSize = True
        Me.OutLyo.SetColumnSpan(Me.DelOld, 3)
        Me.DelOld.Location = New System.Drawing.Point(90, 66)
        Me.DelOld.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.DelOld.Name = "DelOld"
        Me.DelOld.Size = New System.Drawing.Size(196, 17)
        Me.DelOld.TabIndex = 6
        Me.DelOld.Text = "Remove Contents of Existing Layers"
        Me.DelOld.UseVisualStyleBackColor = True
        '
        'DrwPln
        '
        Me.DrwPln.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DrwPln.AutoSize = True
        Me.DrwPln.Checked = True
        Me.DrwPln.Location = New System.Drawing.Point(90, 1)
        Me.DrwPln.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.DrwPln.Name = "DrwPln"
        Me.DrwPln.Size = New System.Drawing.Size(61, 17)
        Me.DrwPln.TabIndex = 0
        Me.DrwPln.TabStop = True
        Me.DrwPln.Text = "Polyline"
        Me.DrwPln.UseVisualStyleBackColor = True
        '
        'TarGrd
        '
        Me.TarGrd.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TarGrd.BackColor = System.Drawing.SystemColors.Window
        Me.TarGrd.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TarGrd.Location = New System.Drawing.Point(110, 42)
        Me.TarGrd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.TarGrd.MaxLength = 0
        Me.TarGrd.Name = "TarGrd"
        Me.TarGrd.Size = New System.Drawing.Size(54, 20)
        Me.TarGrd.TabIndex = 3
        Me.TarGrd.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ConInt
        '
        Me.ConInt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConInt.BackColor = System.Drawing.SystemColors.Window
        Me.ConInt.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.ConInt.Location = New System.Drawing.Point(110, 20)
        Me.ConInt.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ConInt.MaxLength = 0
        Me.ConInt.Name = "ConInt"
        Me.ConInt.Size = New System.Drawing.Size(54, 20)
        Me.ConInt.TabIndex = 2
        Me.ConInt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TarLbl
        '
        Me.TarLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.TarLbl.AutoSize = True
        Me.TarLbl.Location = New System.Drawing.Point(21, 45)
        Me.TarLbl.Margin = New System.Windows.Forms.Padding(3)
        Me.TarLbl.Name = "TarLbl"
        Me.TarLbl.Size = New System.Drawing.Size(83, 13)
        Me.TarLbl.TabIndex = 15
        Me.TarLbl.Text = "Target Grid Size"
        Me.TarLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ConLbl
        '
        Me.ConLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ConLbl.AutoSize = True
        Me.ConLbl.Location = New System.Drawing.Point(19, 23)
        Me.ConLbl.Margin = New System.Windows.Forms.Padding(3)
        Me.ConLbl.Name = "ConLbl"
        Me.ConLbl.Size = New System.Drawing.Size(85, 13)
        Me.ConLbl.TabIndex = 18
        Me.ConLbl.Text = "Contour Interval:"
        Me.ConLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PrcFrm
        '
        Me.PrcFrm.AutoSize = True
        Me.PrcFrm.Controls.Add(Me.PrcLyo)
        Me.PrcFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcFrm.Location = New System.Drawing.Point(3, 119)
        Me.PrcFrm.Name = "PrcFrm"
        Me.PrcFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.PrcFrm.Size = New System.Drawing.Size(310, 142)
        Me.PrcFrm.TabIndex = 1
        Me.PrcFrm.TabStop = False
        Me.PrcFrm.Text = "Process Parameters"
        '
        'PrcLyo
        '
        Me.PrcLyo.AutoSize = True
        Me.PrcLyo.ColumnCount = 4
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 55.0!))
        Me.PrcLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.PrcLyo.Controls.Add(Me.ConGrd, 1, 0)
        Me.PrcLyo.Controls.Add(Me.SplMax, 3, 5)
        Me.PrcLyo.Controls.Add(Me.ConTri, 0, 0)
        Me.PrcLyo.Controls.Add(Me.SplDef, 1, 5)
        Me.PrcLyo.Controls.Add(Me.SplMin, 2, 5)
        Me.PrcLyo.Controls.Add(Me.DefLbl, 1, 3)
        Me.PrcLyo.Controls.Add(Me.PlnMax, 3, 4)
        Me.PrcLyo.Controls.Add(Me.MaxLbl, 3, 3)
        Me.PrcLyo.Controls.Add(Me.SplWed, 0, 5)
        Me.PrcLyo.Controls.Add(Me.PlnMin, 2, 4)
        Me.PrcLyo.Controls.Add(Me.TarGrd, 1, 2)
        Me.PrcLyo.Controls.Add(Me.MinLbl, 2, 3)
        Me.PrcLyo.Controls.Add(Me.TarLbl, 0, 2)
        Me.PrcLyo.Controls.Add(Me.PlnDef, 1, 4)
        Me.PrcLyo.Controls.Add(Me.PlnWed, 0, 4)
        Me.PrcLyo.Controls.Add(Me.GrdRng, 2, 2)
        Me.PrcLyo.Controls.Add(Me.GrdRnc, 3, 2)
        Me.PrcLyo.Controls.Add(Me.ConLbl, 0, 1)
        Me.PrcLyo.Controls.Add(Me.ConInt, 1, 1)
        Me.PrcLyo.Controls.Add(Me.ElvRng, 2, 1)
        Me.PrcLyo.Controls.Add(Me.ElvNoc, 3, 1)
        Me.PrcLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrcLyo.Location = New System.Drawing.Point(6, 16)
        Me.PrcLyo.Name = "PrcLyo"
        Me.PrcLyo.RowCount = 6
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrcLyo.Size = New System.Drawing.Size(298, 120)
        Me.PrcLyo.TabIndex = 0
        '
        'ConGrd
        '
        Me.ConGrd.AutoSize = True
        Me.ConGrd.Checked = True
        Me.PrcLyo.SetColumnSpan(Me.ConGrd, 3)
        Me.ConGrd.Location = New System.Drawing.Point(110, 1)
        Me.ConGrd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ConGrd.Name = "ConGrd"
        Me.ConGrd.Size = New System.Drawing.Size(105, 17)
        Me.ConGrd.TabIndex = 1
        Me.ConGrd.TabStop = True
        Me.ConGrd.Text = "Rectangular Grid"
        Me.ConGrd.UseVisualStyleBackColor = True
        '
        'SplMax
        '
        Me.SplMax.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplMax.BackColor = System.Drawing.SystemColors.Window
        Me.SplMax.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.SplMax.Location = New System.Drawing.Point(242, 99)
        Me.SplMax.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SplMax.MaxLength = 0
        Me.SplMax.Name = "SplMax"
        Me.SplMax.Size = New System.Drawing.Size(53, 20)
        Me.SplMax.TabIndex = 11
        Me.SplMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ConTri
        '
        Me.ConTri.AutoSize = True
        Me.ConTri.Location = New System.Drawing.Point(3, 1)
        Me.ConTri.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ConTri.Name = "ConTri"
        Me.ConTri.Size = New System.Drawing.Size(86, 17)
        Me.ConTri.TabIndex = 0
        Me.ConTri.Text = "Triangulation"
        Me.ConTri.UseVisualStyleBackColor = True
        '
        'SplDef
        '
        Me.SplDef.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplDef.BackColor = System.Drawing.SystemColors.Window
        Me.SplDef.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.SplDef.Location = New System.Drawing.Point(110, 99)
        Me.SplDef.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SplDef.MaxLength = 0
        Me.SplDef.Name = "SplDef"
        Me.SplDef.Size = New System.Drawing.Size(54, 20)
        Me.SplDef.TabIndex = 9
        Me.SplDef.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SplMin
        '
        Me.SplMin.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplMin.BackColor = System.Drawing.SystemColors.Window
        Me.SplMin.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.SplMin.Location = New System.Drawing.Point(170, 99)
        Me.SplMin.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SplMin.MaxLength = 0
        Me.SplMin.Name = "SplMin"
        Me.SplMin.Size = New System.Drawing.Size(66, 20)
        Me.SplMin.TabIndex = 10
        Me.SplMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'DefLbl
        '
        Me.DefLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DefLbl.AutoSize = True
        Me.DefLbl.Location = New System.Drawing.Point(110, 63)
        Me.DefLbl.Name = "DefLbl"
        Me.DefLbl.Size = New System.Drawing.Size(54, 13)
        Me.DefLbl.TabIndex = 0
        Me.DefLbl.Text = "Deflects"
        Me.DefLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PlnMax
        '
        Me.PlnMax.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PlnMax.BackColor = System.Drawing.SystemColors.Window
        Me.PlnMax.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.PlnMax.Location = New System.Drawing.Point(242, 77)
        Me.PlnMax.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.PlnMax.MaxLength = 0
        Me.PlnMax.Name = "PlnMax"
        Me.PlnMax.Size = New System.Drawing.Size(53, 20)
        Me.PlnMax.TabIndex = 7
        Me.PlnMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MaxLbl
        '
        Me.MaxLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MaxLbl.AutoSize = True
        Me.MaxLbl.Location = New System.Drawing.Point(242, 63)
        Me.MaxLbl.Name = "MaxLbl"
        Me.MaxLbl.Size = New System.Drawing.Size(53, 13)
        Me.MaxLbl.TabIndex = 0
        Me.MaxLbl.Text = "Maximum"
        Me.MaxLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SplWed
        '
        Me.SplWed.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.SplWed.AutoSize = True
        Me.SplWed.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.SplWed.Location = New System.Drawing.Point(10, 100)
        Me.SplWed.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.SplWed.Name = "SplWed"
        Me.SplWed.Size = New System.Drawing.Size(94, 17)
        Me.SplWed.TabIndex = 8
        Me.SplWed.Text = "Simplfy Spline:"
        Me.SplWed.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.SplWed.UseVisualStyleBackColor = True
        '
        'PlnMin
        '
        Me.PlnMin.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PlnMin.BackColor = System.Drawing.SystemColors.Window
        Me.PlnMin.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.PlnMin.Location = New System.Drawing.Point(170, 77)
        Me.PlnMin.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.PlnMin.MaxLength = 0
        Me.PlnMin.Name = "PlnMin"
        Me.PlnMin.Size = New System.Drawing.Size(66, 20)
        Me.PlnMin.TabIndex = 6
        Me.PlnMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MinLbl
        '
        Me.MinLbl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MinLbl.AutoSize = True
        Me.MinLbl.Location = New System.Drawing.Point(170, 63)
        Me.MinLbl.Name = "MinLbl"
        Me.MinLbl.Size = New System.Drawing.Size(66, 13)
        Me.MinLbl.TabIndex = 0
        Me.MinLbl.Text = "Minimum"
        Me.MinLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PlnDef
        '
        Me.PlnDef.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PlnDef.BackColor = System.Drawing.SystemColors.Window
        Me.PlnDef.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.PlnDef.Location = New System.Drawing.Point(110, 77)
        Me.PlnDef.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.PlnDef.MaxLength = 0
        Me.PlnDef.Name = "PlnDef"
        Me.PlnDef.Size = New System.Drawing.Size(54, 20)
        Me.PlnDef.TabIndex = 5
        Me.PlnDef.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PlnWed
        '
        Me.PlnWed.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.PlnWed.AutoSize = True
        Me.PlnWed.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.PlnWed.Location = New System.Drawing.Point(3, 78)
        Me.PlnWed.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.PlnWed.Name = "PlnWed"
        Me.PlnWed.Size = New System.Drawing.Size(101, 17)
        Me.PlnWed.TabIndex = 4
        Me.PlnWed.Text = "Simplfy Polyline:"
        Me.PlnWed.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.PlnWed.UseVisualStyleBackColor = True
        '
        'GrdRng
        '
        Me.GrdRng.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrdRng.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GrdRng.Location = New System.Drawing.Point(170, 42)
        Me.GrdRng.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.GrdRng.Name = "GrdRng"
        Me.GrdRng.Size = New System.Drawing.Size(66, 20)
        Me.GrdRng.TabIndex = 0
        Me.GrdRng.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GrdRnc
        '
        Me.GrdRnc.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrdRnc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GrdRnc.Location = New System.Drawing.Point(242, 42)
        Me.GrdRnc.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.GrdRnc.Name = "GrdRnc"
        Me.GrdRnc.Size = New System.Drawing.Size(53, 20)
        Me.GrdRnc.TabIndex = 0
        Me.GrdRnc.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ElvRng
        '
        Me.ElvRng.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElvRng.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ElvRng.Location = New System.Drawing.Point(170, 20)
        Me.ElvRng.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ElvRng.Name = "ElvRng"
        Me.ElvRng.Size = New System.Drawing.Size(66, 20)
        Me.ElvRng.TabIndex = 0
        Me.ElvRng.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ElvNoc
        '
        Me.ElvNoc.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElvNoc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ElvNoc.Location = New System.Drawing.Point(242, 20)
        Me.ElvNoc.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.ElvNoc.Name = "ElvNoc"
        Me.ElvNoc.Size = New System.Drawing.Size(53, 20)
        Me.ElvNoc.TabIndex = 0
        Me.ElvNoc.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnLyo
        '
        Me.BtnLyo.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.BtnLyo.AutoSize = True
        Me.BtnLyo.ColumnCount = 3
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.BtnLyo.Controls.Add(Me.Accept, 0, 0)
        Me.BtnLyo.Controls.Add(Me.Cancel, 1, 0)
        Me.BtnLyo.Controls.Add(Me.ShoHlp, 2, 0)
        Me.BtnLyo.Location = New System.Drawing.Point(32, 453)
        Me.BtnLyo.Name = "BtnLyo"
        Me.BtnLyo.RowCount = 1
        Me.BtnLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BtnLyo.Size = New System.Drawing.Size(252, 29)
        Me.BtnLyo.TabIndex = 7
        '
        'FrmLyo
        '
        Me.FrmLyo.AutoSize = True
        Me.FrmLyo.ColumnCount = 1
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.AddFrm, 0, 3)
        Me.FrmLyo.Controls.Add(Me.BtnLyo, 0, 4)
        Me.FrmLyo.Controls.Add(Me.SrcFrm, 0, 0)
        Me.FrmLyo.Controls.Add(Me.OutFrm, 0, 2)
        Me.FrmLyo.Controls.Add(Me.PrcFrm, 0, 1)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 0)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 5
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.Size = New System.Drawing.Size(316, 485)
        Me.FrmLyo.TabIndex = 8
        '
        'AddFrm
        '
        Me.AddFrm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddFrm.AutoSize = True
        Me.AddFrm.Controls.Add(Me.AddLyo)
        Me.AddFrm.Location = New System.Drawing.Point(3, 379)
        Me.AddFrm.Name = "AddFrm"
        Me.AddFrm.Padding = New System.Windows.Forms.Padding(6, 3, 6, 6)
        Me.AddFrm.Size = New System.Drawing.Size(310, 68)
        Me.AddFrm.TabIndex = 8
        Me.AddFrm.TabStop = False
        Me.AddFrm.Text = "Additional Options"
        '
        'AddLyo
        '
        Me.AddLyo.AutoSize = True
        Me.AddLyo.ColumnCount = 3
        Me.AddLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.AddLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.AddLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.AddLyo.Controls.Add(Me.TinDrw, 0, 0)
        Me.AddLyo.Controls.Add(Me.TinLay, 1, 0)
        Me.AddLyo.Controls.Add(Me.GrdLay, 1, 1)
        Me.AddLyo.Controls.Add(Me.GrdDrw, 0, 1)
        Me.AddLyo.Controls.Add(Me.TinRem, 2, 0)
        Me.AddLyo.Controls.Add(Me.GrdRem, 2, 1)
        Me.AddLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddLyo.Location = New System.Drawing.Point(6, 16)
        Me.AddLyo.Name = "AddLyo"
        Me.AddLyo.RowCount = 2
        Me.AddLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AddLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AddLyo.Size = New System.Drawing.Size(298, 46)
        Me.AddLyo.TabIndex = 20
        '
        'TinDrw
        '
        Me.TinDrw.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.TinDrw.AutoSize = True
        Me.TinDrw.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.TinDrw.Location = New System.Drawing.Point(7, 3)
        Me.TinDrw.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.TinDrw.Name = "TinDrw"
        Me.TinDrw.Size = New System.Drawing.Size(72, 17)
        Me.TinDrw.TabIndex = 8
        Me.TinDrw.Text = "Draw Tin:"
        Me.TinDrw.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.TinDrw.UseVisualStyleBackColor = True
        '
        'TinLay
        '
        Me.TinLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TinLay.BackColor = System.Drawing.SystemColors.Window
        Me.TinLay.Location = New System.Drawing.Point(85, 1)
        Me.TinLay.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.TinLay.Name = "TinLay"
        Me.TinLay.Size = New System.Drawing.Size(151, 21)
        Me.TinLay.TabIndex = 2
        '
        'GrdLay
        '
        Me.GrdLay.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrdLay.BackColor = System.Drawing.SystemColors.Window
        Me.GrdLay.Location = New System.Drawing.Point(85, 24)
        Me.GrdLay.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.GrdLay.Name = "GrdLay"
        Me.GrdLay.Size = New System.Drawing.Size(151, 21)
        Me.GrdLay.TabIndex = 4
        '
        'GrdDrw
        '
        Me.GrdDrw.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.GrdDrw.AutoSize = True
        Me.GrdDrw.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.GrdDrw.Location = New System.Drawing.Point(3, 26)
        Me.GrdDrw.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.GrdDrw.Name = "GrdDrw"
        Me.GrdDrw.Size = New System.Drawing.Size(76, 17)
        Me.GrdDrw.TabIndex = 9
        Me.GrdDrw.Text = "Draw Grid:"
        Me.GrdDrw.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.GrdDrw.UseVisualStyleBackColor = True
        '
        'TinRem
        '
        Me.TinRem.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.TinRem.AutoSize = True
        Me.TinRem.Location = New System.Drawing.Point(242, 3)
        Me.TinRem.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.TinRem.Name = "TinRem"
        Me.TinRem.Size = New System.Drawing.Size(53, 17)
        Me.TinRem.TabIndex = 10
        Me.TinRem.Text = "Clean"
        Me.TooTip.SetToolTip(Me.TinRem, "Remove contents of layer before processing.")
        Me.TinRem.UseVisualStyleBackColor = True
        '
        'GrdRem
        '
        Me.GrdRem.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.GrdRem.AutoSize = True
        Me.GrdRem.Location = New System.Drawing.Point(242, 26)
        Me.GrdRem.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.GrdRem.Name = "GrdRem"
        Me.GrdRem.Size = New System.Drawing.Size(53, 17)
        Me.GrdRem.TabIndex = 11
        Me.GrdRem.Text = "Clean"
        Me.TooTip.SetToolTip(Me.GrdRem, "Remove contents of layer before processing.")
        Me.GrdRem.UseVisualStyleBackColor = True
        '
        'SurContour
        '
        Me.AcceptButton = Me.Accept
        Me.AutoSize = True
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(322, 485)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(330, 515)
        Me.Name = "SurContour"
        Me.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create Contours"
        Me.SrcFrm.ResumeLayout(False)
        Me.SrcFrm.PerformLayout()
        Me.SrcLyo.ResumeLayout(False)
        Me.SrcLyo.PerformLayout()
        Me.OutFrm.ResumeLayout(False)
        Me.OutFrm.PerformLayout()
        Me.OutLyo.ResumeLayout(False)
        Me.OutLyo.PerformLayout()
        Me.PrcFrm.ResumeLayout(False)
        Me.PrcFrm.PerformLayout()
        Me.PrcLyo.ResumeLayout(False)
        Me.PrcLyo.PerformLayout()
        Me.BtnLyo.ResumeLayout(False)
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.AddFrm.ResumeLayout(False)
        Me.AddFrm.PerformLayout()
        Me.AddLyo.ResumeLayout(False)
        Me.AddLyo.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents ShoHlp As System.Windows.Forms.Button
    Public WithEvents SrcFrm As System.Windows.Forms.GroupBox
    Public WithEvents SelPik As System.Windows.Forms.Button
    Public WithEvents SrcDwg As System.Windows.Forms.RadioButton
    Public WithEvents SrcTin As System.Windows.Forms.RadioButton
    Public WithEvents SrcGrd As System.Windows.Forms.RadioButton
    Public WithEvents DisRes As System.Windows.Forms.TextBox
    Public WithEvents Accept As System.Windows.Forms.Button
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents OutFrm As System.Windows.Forms.GroupBox
    Public WithEvents TarGrd As System.Windows.Forms.TextBox
    Public WithEvents ConInt As System.Windows.Forms.TextBox
    Public WithEvents LayMaj As System.Windows.Forms.ComboBox
    Public WithEvents LayMin As System.Windows.Forms.ComboBox
    Public WithEvents TarLbl As System.Windows.Forms.Label
    Public WithEvents ConLbl As System.Windows.Forms.Label
    Public WithEvents MacLbl As System.Windows.Forms.Label
    Public WithEvents MicLbl As System.Windows.Forms.Label
    Friend WithEvents OutLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SrcLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrcFrm As System.Windows.Forms.GroupBox
    Friend WithEvents PrcLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents DrwLbl As System.Windows.Forms.Label
    Friend WithEvents DrwSpl As System.Windows.Forms.RadioButton
    Friend WithEvents DrwPln As System.Windows.Forms.RadioButton
    Friend WithEvents LabMaj As System.Windows.Forms.CheckBox
    Friend WithEvents LabMin As System.Windows.Forms.CheckBox
    Public WithEvents ElvRng As System.Windows.Forms.Label
    Friend WithEvents GrdRng As System.Windows.Forms.Label
    Public WithEvents GrdRnc As System.Windows.Forms.Label
    Public WithEvents ElvNoc As System.Windows.Forms.Label
    Friend WithEvents DefLbl As System.Windows.Forms.Label
    Public WithEvents PlnDef As System.Windows.Forms.TextBox
    Public WithEvents SplDef As System.Windows.Forms.TextBox
    Friend WithEvents MaxLbl As System.Windows.Forms.Label
    Friend WithEvents MinLbl As System.Windows.Forms.Label
    Public WithEvents PlnMax As System.Windows.Forms.TextBox
    Public WithEvents PlnMin As System.Windows.Forms.TextBox
    Public WithEvents SplMax As System.Windows.Forms.TextBox
    Public WithEvents SplMin As System.Windows.Forms.TextBox
    Friend WithEvents SplWed As System.Windows.Forms.CheckBox
    Friend WithEvents PlnWed As System.Windows.Forms.CheckBox
    Friend WithEvents BtnLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents ConGrd As System.Windows.Forms.RadioButton
    Public WithEvents ConTri As System.Windows.Forms.RadioButton
    Public WithEvents DelOld As System.Windows.Forms.CheckBox
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents IgnZer As System.Windows.Forms.CheckBox
    Public WithEvents AppBrk As System.Windows.Forms.CheckBox
    Public WithEvents AppBnd As System.Windows.Forms.CheckBox
    Public WithEvents AddFrm As System.Windows.Forms.GroupBox
    Friend WithEvents AddLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TinDrw As System.Windows.Forms.CheckBox
    Public WithEvents TinLay As System.Windows.Forms.ComboBox
    Public WithEvents GrdLay As System.Windows.Forms.ComboBox
    Friend WithEvents GrdDrw As System.Windows.Forms.CheckBox
    Friend WithEvents TinRem As System.Windows.Forms.CheckBox
    Friend WithEvents GrdRem As System.Windows.Forms.CheckBox
    Friend WithEvents TooTip As System.Windows.Forms.ToolTip
End Class
