Partial Public Class ParLegWriter

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ActMod_Click disables this layout in settings mode and enables it again in description mode,
    ''' so its controls only accept input while the description panel is the one being shown.
    ''' </summary>
    Friend WithEvents LftLyo As TableLayoutPanel

    Friend WithEvents TbrBld As ToolStripButton
    Friend WithEvents TbrIta As ToolStripButton
    Friend WithEvents TbrUdl As ToolStripButton
    Friend WithEvents BotThr As ToolStripSeparator
    Friend WithEvents TbrLft As ToolStripButton
    Friend WithEvents TbrCen As ToolStripButton
    Friend WithEvents TbrRgt As ToolStripButton
    Friend WithEvents BotFou As ToolStripSeparator
    Friend WithEvents RtfTxt As ToolStripButton
    Friend WithEvents RtfFil As ToolStripButton
    Public WithEvents TplFrm As GroupBox
    Friend WithEvents TplBar As ToolStrip
    Friend WithEvents TplUdo As ToolStripButton
    Friend WithEvents TplRdo As ToolStripButton
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents TplBld As ToolStripButton
    Friend WithEvents TplIta As ToolStripButton
    Friend WithEvents TplUnd As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents TplCut As ToolStripButton
    Friend WithEvents TplCpy As ToolStripButton
    Friend WithEvents TplPst As ToolStripButton
    Public WithEvents KeyLbl As Label
    Friend WithEvents BtnLyo As TableLayoutPanel
    Public WithEvents SetImp As Button
    Public WithEvents SetExp As Button
    Friend WithEvents TplLyo As TableLayoutPanel
    ''' <summary>
    ''' ActMod_Click rewrites the ActMod tooltip on every switch, so the hint tracks the mode
    ''' instead of keeping a fixed designer text.
    ''' </summary>
    Friend WithEvents TooTip As ToolTip
    Friend WithEvents PrpFrm As GroupBox
    Public WithEvents Label2 As Label
    Public WithEvents SetSav As Button
    Public WithEvents PlnLbl As Label
    Public WithEvents GeoLbl As Label
    Public WithEvents ParLbl As Label
    Friend WithEvents TbrBro As ToolStripButton
    Public WithEvents Label7 As Label
    Friend WithEvents TopLyo As TableLayoutPanel
    ''' <summary>
    ''' Each click of this button flips the form between the description panel and the settings
    ''' layout, with ActMod_Click doing the whole swap.
    ''' </summary>
    Friend WithEvents ActMod As Button
    Friend WithEvents TbrWav As ToolStripButton
    Public WithEvents SetRes As Button
    Public WithEvents SetUnd As Button
    Private components As System.ComponentModel.IContainer
    Friend WithEvents AziLab As Label
    Friend WithEvents BotBar As ToolStrip
    Friend WithEvents BotTwo As ToolStripSeparator
    Friend WithEvents DisLab As Label
    Friend WithEvents EasLab As Label
    Friend WithEvents EdtCpy As ToolStripMenuItem
    Friend WithEvents EdtCut As ToolStripMenuItem
    ''' <summary>
    ''' The items of this context menu do no editing of their own; each one forwards to the matching
    ''' toolbar handler, so menu and toolbar share a single implementation.
    ''' </summary>
    Friend WithEvents EdtMnu As ContextMenuStrip
    Friend WithEvents EdtPst As ToolStripMenuItem
    Friend WithEvents EdtSel As ToolStripMenuItem
    Friend WithEvents EdtSep As ToolStripSeparator
    Friend WithEvents ErrLab As Label
    Friend WithEvents NorLab As Label
    Friend WithEvents RatLab As Label
    Friend WithEvents SelGeo As Button
    Friend WithEvents SelPln As Button
    Friend WithEvents ShoHlp As ToolStripButton
    Friend WithEvents TbrAcd As ToolStripButton
    Friend WithEvents TbrBul As ToolStripButton
    Friend WithEvents TbrCpy As ToolStripButton
    Friend WithEvents TbrCut As ToolStripButton
    Friend WithEvents TbrExt As ToolStripButton
    Friend WithEvents TbrFnd As ToolStripButton
    Friend WithEvents TbrImg As ToolStripButton
    Friend WithEvents TbrInd As ToolStripButton
    Friend WithEvents TbrNew As ToolStripButton
    Friend WithEvents TbrOpn As ToolStripButton
    Friend WithEvents TbrOut As ToolStripButton
    Friend WithEvents TbrPst As ToolStripButton
    Friend WithEvents TbrRed As ToolStripButton
    Friend WithEvents TbrSav As ToolStripButton
    Friend WithEvents TbrTxt As ToolStripButton
    Friend WithEvents TbrUnd As ToolStripButton
    Friend WithEvents TbrWrd As ToolStripButton
    Friend WithEvents TopBar As ToolStrip
    Friend WithEvents TopFiv As ToolStripSeparator
    Friend WithEvents TopFou As ToolStripSeparator
    Friend WithEvents TopOne As ToolStripSeparator
    Friend WithEvents TopSev As ToolStripSeparator
    Friend WithEvents TopSiz As ToolStripSeparator
    Friend WithEvents TopTwo As ToolStripSeparator

    ''' <summary>
    ''' Switches between the description panel and the settings layout. RtfPan.Visible is the only
    ''' mode flag, so both branches flip the two panels together and only one is ever shown.
    ''' </summary>
    Private Sub ActMod_Click(sender As Object, e As EventArgs) Handles ActMod.Click
        ' A visible description panel means description mode is active, so this branch enters
        ' settings mode and the Else branch returns to description mode.
        If RtfPan.Visible Then
            ' The description panel is hidden before the settings layout is shown, so at no moment
            ' are both panels visible together.
            RtfPan.Visible = False
            SetLyo.Visible = True
            ' The left layout stays disabled while the settings layout is showing and is enabled
            ' again on return.
            LftLyo.Enabled = False
            ' Only the panel that has just become visible is set to fill, so it takes the space
            ' the hidden one gave up.
            SetLyo.Dock = DockStyle.Fill
            ' The grid is refreshed right after it is docked to fill, so it repaints at its new
            ' size as settings mode opens.
            PrpGrd.Refresh()
            SupGenSystem.DoEvents()
            ' The tooltip names the mode the button switches to next, not the current one.
            TooTip.SetToolTip(ActMod, "Description Editor")
        Else
            ' This mirrors the first branch in reverse: the settings layout is hidden first and
            ' then the description panel is shown, again so that both are never visible together.
            SetLyo.Visible = False
            RtfPan.Visible = True
            LftLyo.Enabled = True
            RtfPan.Dock = DockStyle.Fill
            TooTip.SetToolTip(ActMod, "Configuration Editor")
        End If
    End Sub

    ''' <summary>
    ''' Paste from the context menu runs exactly the same code as the toolbar paste button, so a
    ''' change to paste behaviour belongs in TbrPst_Click.
    ''' </summary>
    Private Sub EdtPst_Click(sender As Object, e As EventArgs) Handles EdtPst.Click
        ' Nothing is passed for sender and e, so the Tbr handlers must not read either argument.
        TbrPst_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Select-all follows the same forwarding pattern, so its behaviour lives entirely in
    ''' TbrSel_Click.
    ''' </summary>
    Private Sub EdtSel_Click(sender As Object, e As EventArgs) Handles EdtSel.Click
        TbrSel_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copy forwards to the toolbar copy handler, so menu and toolbar copy cannot drift apart.
    ''' </summary>
    Private Sub EdtCpy_Click(sender As Object, e As EventArgs) Handles EdtCpy.Click
        TbrCpy_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Cut forwards to TbrCut_Click the same way as the other menu items, passing Nothing for both
    ''' arguments.
    ''' </summary>
    Private Sub EdtCut_Click(sender As Object, e As EventArgs) Handles EdtCut.Click
        TbrCut_Click(Nothing, Nothing)
    End Sub
End Class
