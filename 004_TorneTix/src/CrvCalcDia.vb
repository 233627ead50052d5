' Runs a dialog that solves a circular curve from two known elements. Picking a pair in CmdLst
' locks every box through DoGray and then unlocks only the boxes for that pair. The calculate
' button makes CalcAll read the two unlocked values and pass them, with a two-letter type code, to
' GenCurve. When GenCurve reports a solution, every element box and its short label are
' overwritten with the computed values. A selection must be made before calculating, because Load
' leaves all boxes locked.
Imports GlobalDB

Partial Public Class CrvCalcDia
#Region " VARIABLES "
    ''' <summary>
    ''' Key passed to ShowHelp by ShoHlp_Click to pick this dialog's help topic.
    ''' </summary>
    Private ObjKey As String = "CrvCalDia"
#End Region

#Region " CONSTRUCTOR "
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
#End Region

#Region " ROUTINES "
    ''' <summary>
    ''' The order of Val1 and Val2 follows each type code, not the menu text. For "Delta, Chord" the
    ''' chord goes first, and for "Radius, Tangent" the radius goes first. With no selection, Typ
    ''' stays empty and both values stay zero. Results replace the input boxes too, so a second
    ''' click recalculates from the rounded eight-place text.
    ''' </summary>
    Private Sub CalcAll()
        Dim Typ As String = ""
        Dim Val1 As Double = 0.0
        Dim Val2 As Double = 0.0
        Select Case CmdLst.Text
            Case "Bulge, Chord"
                Typ = "BC"
                Val1 = BulFac.Text.ToDouble
                Val2 = ChdLen.Text.ToDouble
            Case "Delta, Chord"
                Typ = "CD"
                Val1 = ChdLen.Text.ToDouble
                Val2 = DelAng.Text.ToDouble
            Case "Delta, Radius"
                Typ = "DR"
                Val1 = DelAng.Text.ToDouble
                Val2 = RadDis.Text.ToDouble
            Case "Delta, Length"
                Typ = "DL"
                Val1 = DelAng.Text.ToDouble
                Val2 = ArcLen.Text.ToDouble
            Case "Delta, Tangent"
                Typ = "DT"
                Val1 = DelAng.Text.ToDouble
                Val2 = TanDis.Text.ToDouble
            Case "Radius, Chord"
                Typ = "CR"
                Val1 = ChdLen.Text.ToDouble
                Val2 = RadDis.Text.ToDouble
            Case "Radius, Length"
                Typ = "LR"
                Val1 = ArcLen.Text.ToDouble
                Val2 = RadDis.Text.ToDouble
            Case "Radius, Tangent"
                Typ = "RT"
                Val1 = RadDis.Text.ToDouble
                Val2 = TanDis.Text.ToDouble
        End Select
        Dim InfCrv As New GenCurve(Typ, Val1, Val2)
        ' Nothing on the form changes unless CrvSol is true, so an unsolvable pair leaves the
        ' previous values and labels showing.
        If InfCrv.CrvSol Then
            ' Boxes get eight decimals for reuse as input, and the short labels get three decimals
            ' for display.
            ArcLen.Text = InfCrv.ArcLen.ToString("n8")
            LabLen.Text = "L=" & InfCrv.ArcLen.ToString("n3")
            BulFac.Text = Format(InfCrv.BulFac, SupGenFormat.FormatStr(12, False))
            ChdLen.Text = InfCrv.ChdDis.ToString("n8")
            LabChd.Text = "C=" & InfCrv.ChdDis.ToString("n3")
            DelAng.Text = InfCrv.TotDeg.ToString("n8")
            ' The angle is shown both as decimal degrees in DelAng and in degree-minute-second
            ' form in DelDms and the label.
            LabAng.Text = "D=" & SupGenConvert.Dd2Dms(InfCrv.TotDeg, 0)
            DelDms.Text = SupGenConvert.Dd2Dms(InfCrv.TotDeg, 0)
            DegCrv.Text = SupGenConvert.Dd2Dms(InfCrv.DegCrv, 0)
            ExtDis.Text = InfCrv.ExtDis.ToString("n8")
            LabDel.Text = "E=" & InfCrv.ExtDis.ToString("n3")
            MidOrd.Text = InfCrv.MidOrd.ToString("n8")
            LabMid.Text = "M=" & InfCrv.MidOrd.ToString("n3")
            RadDis.Text = InfCrv.Radius.ToString("n8")
            LabRad.Text = "R=" & InfCrv.Radius.ToString("n3")
            TanDis.Text = InfCrv.TanLen.ToString("n8")
            LabTan.Text = "T=" & InfCrv.TanLen.ToString("n3")
            SecAre.Text = InfCrv.SecAre.ToString("n8")
            SegAre.Text = InfCrv.SegAre.ToString("n8")
        End If
    End Sub
    Private Sub CalVal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CalVal.Click
        CalcAll()
    End Sub
    Private Sub CmdLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdLst.SelectedIndexChanged
        ' Locking everything first stops a box unlocked for the previous pair from staying
        ' editable. Each keyword test then unlocks one box. For example, "Delta, Tangent" unlocks
        ' only DelAng and TanDis.
        DoGray()
        If CmdLst.Text.Contains("Bulge") Then
            BulFac.ReadOnly = False
            BulFac.TabStop = True
            BulFac.BackColor = SystemColors.Window

        End If
        If CmdLst.Text.Contains("Chord") Then
            ChdLen.ReadOnly = False
            ChdLen.TabStop = True
            ChdLen.BackColor = SystemColors.Window

        End If
        If CmdLst.Text.Contains("Delta") Then
            DelAng.ReadOnly = False
            DelAng.TabStop = True
            DelAng.BackColor = SystemColors.Window

        End If
        If CmdLst.Text.Contains("Length") Then
            ArcLen.ReadOnly = False
            ArcLen.TabStop = True
            ArcLen.BackColor = SystemColors.Window

        End If
        If CmdLst.Text.Contains("Radius") Then
            RadDis.ReadOnly = False
            RadDis.TabStop = True
            RadDis.BackColor = SystemColors.Window
        End If
        If CmdLst.Text.Contains("Tangent") Then
            TanDis.ReadOnly = False
            TanDis.TabStop = True
            TanDis.BackColor = SystemColors.Window
        End If
    End Sub
    Private Sub EntDms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EntDms.Click
        ' Converts a DDD.MMSS entry to decimal degrees and writes it to DelAng. This happens
        ' whatever pair is selected and even while DelAng is locked.
        Dim PmtMsg As String = "Enter delta angle in DDD.MMSS format:"
        Dim DfsOut As String
        Dim DlgTtl As String = Me.Text
        Dim RtnStr As String = ""
        DfsOut = InputWindow(PmtMsg, DlgTtl, RtnStr, WindowsRect(ActEdt).Center)
        ' A cancelled or invalid entry leaves DelAng unchanged.
        If DfsOut.IsValid Then
            DelAng.Text = Format(SupGenConvert.Dms2DD(DfsOut), SupGenFormat.FormatStr(8, False))
        End If
    End Sub
    ''' <summary>
    ''' Makes the boxes read-only, skips them in tab order and paints them with the form colour so
    ''' they read as output. Both Load and each selection change call it.
    ''' </summary>
    Private Sub DoGray()

        ArcLen.ReadOnly = True
        ArcLen.TabStop = False
        ArcLen.BackColor = Me.BackColor

        BulFac.ReadOnly = True
        BulFac.TabStop = False
        BulFac.BackColor = Me.BackColor

        ChdLen.ReadOnly = True
        ChdLen.TabStop = False
        ChdLen.BackColor = Me.BackColor

        DelAng.ReadOnly = True
        DelAng.TabStop = False
        DelAng.BackColor = Me.BackColor

        SegAre.ReadOnly = True
        SegAre.TabStop = False
        SegAre.BackColor = Me.BackColor

        ExtDis.ReadOnly = True
        ExtDis.TabStop = False
        ExtDis.BackColor = Me.BackColor

        MidOrd.ReadOnly = True
        MidOrd.TabStop = False
        MidOrd.BackColor = Me.BackColor

        RadDis.ReadOnly = True
        RadDis.TabStop = False
        RadDis.BackColor = Me.BackColor

        TanDis.ReadOnly = True
        TanDis.TabStop = False
        TanDis.BackColor = Me.BackColor

        DelDms.ReadOnly = True
        DelDms.TabStop = False
        DelDms.BackColor = Me.BackColor

    End Sub
    Private Sub MainForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Escape closes the dialog from any control, because Load sets KeyPreview.
        If (e.KeyCode = Keys.Escape) Then
            Me.Close()
        End If
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The theme is applied before the list is filled and the boxes are locked, so DoGray later
        ' copies the themed form colour into the boxes.
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If
        ' Entries must match the Case strings in CalcAll and the keywords in the selection handler
        ' exactly. Otherwise no type code is chosen or no box unlocks.
        CmdLst.Items.Add("Bulge, Chord")
        CmdLst.Items.Add("Delta, Chord")
        CmdLst.Items.Add("Delta, Length")
        CmdLst.Items.Add("Delta, Radius")
        CmdLst.Items.Add("Delta, Tangent")
        CmdLst.Items.Add("Radius, Chord")
        CmdLst.Items.Add("Radius, Length")
        CmdLst.Items.Add("Radius, Tangent")
        Me.KeyPreview = True
        DoGray()
        ' Focus goes to the calculate button because every box is still locked at this point.
        CalVal.Focus()
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
