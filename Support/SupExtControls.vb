Imports System.Runtime.CompilerServices

''' <summary>
''' Control helpers: the dark colour scheme dialogs take on when the CAD program runs with its
''' dark theme.
''' </summary>
Public Module SupExtControls

#Region " Dark Theme "
    ''' <summary>Window and panel background.</summary>
    Private ReadOnly DrkBck As Color = Color.FromArgb(45, 45, 48)
    ''' <summary>Background of entry fields, lists and grid cells.</summary>
    Private ReadOnly DrkBox As Color = Color.FromArgb(30, 30, 30)
    ''' <summary>Headers, buttons and borders.</summary>
    Private ReadOnly DrkHdr As Color = Color.FromArgb(62, 62, 66)
    ''' <summary>Text.</summary>
    Private ReadOnly DrkFor As Color = Color.FromArgb(241, 241, 241)
    ''' <summary>Selection.</summary>
    Private ReadOnly DrkSel As Color = Color.FromArgb(0, 122, 204)

    ''' <summary>
    ''' Inside a form a call SetDark(Me) reaches the extension through Me, as Me.SetDark(Me); it
    ''' darkens the control given.
    ''' </summary>
    <Extension>
    Public Sub SetDark(OwnCtl As Control, CurCtl As Control)
        SetDark(CurCtl)
    End Sub

    ''' <summary>
    ''' Gives CurCtl and every control, strip item and menu in it the dark colour scheme.
    ''' </summary>
    <Extension>
    Public Sub SetDark(CurCtl As Control)
        ' A web browser shows its page's own colours and takes no BackColor.
        If TypeOf CurCtl Is WebBrowserBase Then Exit Sub

        CurCtl.BackColor = DrkBck
        CurCtl.ForeColor = DrkFor

        Select Case True
            Case TypeOf CurCtl Is DataGridView
                Dim CurGrd As DataGridView = CurCtl
                CurGrd.EnableHeadersVisualStyles = False
                CurGrd.BackgroundColor = DrkBck
                CurGrd.GridColor = DrkHdr
                SetDarkStyle(CurGrd.DefaultCellStyle, DrkBox)
                SetDarkStyle(CurGrd.ColumnHeadersDefaultCellStyle, DrkHdr)
                SetDarkStyle(CurGrd.RowHeadersDefaultCellStyle, DrkHdr)
                ' Styles set in the designer on single columns would keep their light colours.
                For Each CurCol As DataGridViewColumn In CurGrd.Columns
                    If CurCol.HasDefaultCellStyle Then SetDarkStyle(CurCol.DefaultCellStyle, DrkBox)
                Next
            Case TypeOf CurCtl Is PropertyGrid
                Dim CurPrp As PropertyGrid = CurCtl
                CurPrp.ViewBackColor = DrkBox
                CurPrp.ViewForeColor = DrkFor
                CurPrp.LineColor = DrkHdr
                CurPrp.HelpBackColor = DrkBck
                CurPrp.HelpForeColor = DrkFor
                CurPrp.CategoryForeColor = DrkFor
            Case TypeOf CurCtl Is TextBoxBase, TypeOf CurCtl Is ListControl, TypeOf CurCtl Is UpDownBase,
                 TypeOf CurCtl Is ListView, TypeOf CurCtl Is TreeView, TypeOf CurCtl Is DateTimePicker
                CurCtl.BackColor = DrkBox
            Case TypeOf CurCtl Is ButtonBase AndAlso Not (TypeOf CurCtl Is CheckBox OrElse TypeOf CurCtl Is RadioButton)
                Dim CurBtn As ButtonBase = CurCtl
                CurBtn.BackColor = DrkHdr
                CurBtn.FlatStyle = FlatStyle.Flat
                CurBtn.FlatAppearance.BorderColor = Color.Gray
            Case TypeOf CurCtl Is LinkLabel
                Dim CurLnk As LinkLabel = CurCtl
                CurLnk.LinkColor = Color.FromArgb(86, 156, 214)
                CurLnk.ActiveLinkColor = DrkFor
                CurLnk.VisitedLinkColor = Color.FromArgb(197, 134, 192)
            Case TypeOf CurCtl Is ToolStrip
                Dim CurStp As ToolStrip = CurCtl
                For Each CurItm As ToolStripItem In CurStp.Items
                    SetDarkItem(CurItm)
                Next
        End Select

        If CurCtl.ContextMenuStrip IsNot Nothing Then SetDark(CurCtl.ContextMenuStrip)
        For Each SubCtl As Control In CurCtl.Controls
            SetDark(SubCtl)
        Next
    End Sub

    Private Sub SetDarkStyle(CelSty As DataGridViewCellStyle, BckClr As Color)
        CelSty.BackColor = BckClr
        CelSty.ForeColor = DrkFor
        CelSty.SelectionBackColor = DrkSel
        CelSty.SelectionForeColor = Color.White
    End Sub

    ''' <summary>A strip item and, for menus and drop-downs, the items under it.</summary>
    Private Sub SetDarkItem(CurItm As ToolStripItem)
        CurItm.ForeColor = DrkFor
        If TypeOf CurItm Is ToolStripControlHost Then
            ' Combo and text boxes on a strip are controls of their own.
            Dim CurHst As ToolStripControlHost = CurItm
            SetDark(CurHst.Control)
        Else
            CurItm.BackColor = DrkBck
        End If
        If TypeOf CurItm Is ToolStripDropDownItem Then
            Dim CurDrp As ToolStripDropDownItem = CurItm
            CurDrp.DropDown.BackColor = DrkBck
            CurDrp.DropDown.ForeColor = DrkFor
            For Each SubItm As ToolStripItem In CurDrp.DropDownItems
                SetDarkItem(SubItm)
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Replaces a list control's items by the strings, keeping the current text when it is still listed
    ''' </summary>
    <Extension()>
    Public Sub SetToList(ByVal LstCtl As ComboBox, ByVal StrLst As IEnumerable(Of String))
        Dim CurTxt As String = LstCtl.Text
        LstCtl.Items.Clear()
        For Each StrVal As String In StrLst
            LstCtl.Items.Add(StrVal)
        Next
        If LstCtl.Items.Contains(CurTxt) Then LstCtl.Text = CurTxt
    End Sub

End Module
