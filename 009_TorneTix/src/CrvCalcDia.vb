''' <summary>
''' A dialog that solves a circular curve from any two known values. Load fills CmdLst with the
''' eight pairings and locks every field, and choosing a pairing unlocks just the fields it names.
''' CalcAll turns the chosen text into a two-letter code, reads the two known values in the order
''' that code uses, builds a GenCurve from them, and writes every derived value back to the text
''' boxes and labels only when CrvSol is true. Escape closes the dialog.
''' </summary>
Public Class CrvCalcDia

    ''' <summary>
    ''' Key passed to ShowHelp so the help system can open this dialog's topic.
    ''' </summary>
    Dim ObjKey As String = "CrvCalDia"

#Region "      CURVE SUBROUTINES"
    Private Sub CalcAll()
        Dim CrvCom As String = ""
        Dim Known1 As Double = 0
        Dim Known2 As Double = 0
        Dim RslCrv As GenCurve

        ' The item text must match the strings added in MainForm_Load exactly; with no selection
        ' CrvCom stays empty, both knowns stay 0, and GenCurve is still built with an empty code.
        Select Case CmdLst.Text
            Case "Bulge, Chord" : CrvCom = "BC"
            Case "Delta, Chord" : CrvCom = "CD"
            Case "Delta, Radius" : CrvCom = "DR"
            Case "Delta, Length" : CrvCom = "DL"
            Case "Delta, Tangent" : CrvCom = "DT"
            Case "Radius, Chord" : CrvCom = "CR"
            Case "Radius, Length" : CrvCom = "LR"
            Case "Radius, Tangent" : CrvCom = "RT"
        End Select

        ' The order of the known values is not alphabetical and depends on the code, e.g. "CD"
        ' passes the chord first and the delta second, while "DR" passes the delta first and the
        ' radius second.
        Select Case CrvCom
            Case "BC"
                Known1 = SupExtStrings.ToDouble(BulFac.Text)
                Known2 = SupExtStrings.ToDouble(ChdLen.Text)
            Case "CD"
                Known1 = SupExtStrings.ToDouble(ChdLen.Text)
                Known2 = SupExtStrings.ToDouble(DelAng.Text)
            Case "DR"
                Known1 = SupExtStrings.ToDouble(DelAng.Text)
                Known2 = SupExtStrings.ToDouble(RadDis.Text)
            Case "DL"
                Known1 = SupExtStrings.ToDouble(DelAng.Text)
                Known2 = SupExtStrings.ToDouble(ArcLen.Text)
            Case "DT"
                Known1 = SupExtStrings.ToDouble(DelAng.Text)
                Known2 = SupExtStrings.ToDouble(TanDis.Text)
            Case "CR"
                Known1 = SupExtStrings.ToDouble(ChdLen.Text)
                Known2 = SupExtStrings.ToDouble(RadDis.Text)
            Case "LR"
                Known1 = SupExtStrings.ToDouble(ArcLen.Text)
                Known2 = SupExtStrings.ToDouble(RadDis.Text)
            Case "RT"
                Known1 = SupExtStrings.ToDouble(RadDis.Text)
                Known2 = SupExtStrings.ToDouble(TanDis.Text)
        End Select

        RslCrv = New GenCurve(CrvCom, Known1, Known2)

        ' If the curve is not solved, the fields keep what the user typed and no message is shown.
        If RslCrv.CrvSol Then
            With RslCrv
                ' Each value is written twice: with eight decimals in its text box and with three
                ' decimals plus a letter prefix in its diagram label.
                ArcLen.Text = .ArcLen.ToString("n8")
                LabLen.Text = "L=" + .ArcLen.ToString("n3")

                BulFac.Text = Format(.BulFac, SupGenFormat.FormatStr(12, False))
                ChdLen.Text = .ChdDis.ToString("n8")
                LabChd.Text = "C=" + .ChdDis.ToString("n3")
                ' DelAng holds decimal degrees, while LabAng and DelDms show the same angle
                ' converted by Dd2Dms.
                DelAng.Text = .TotDeg.ToString("n8")
                LabAng.Text = "D=" + SupGenConvert.Dd2Dms(.TotDeg, 0)
                DelDms.Text = SupGenConvert.Dd2Dms(.TotDeg, 0)
                DegCrv.Text = SupGenConvert.Dd2Dms(.DegCrv, 0)
                ExtDis.Text = .ExtDis.ToString("n8")
                ' LabDel carries the E= value, the external distance.
                LabDel.Text = "E=" + .ExtDis.ToString("n3")
                MidOrd.Text = .MidOrd.ToString("n8")
                LabMid.Text = "M=" + .MidOrd.ToString("n3")
                RadDis.Text = .Radius.ToString("n8")
                LabRad.Text = "R=" + .Radius.ToString("n3")
                TanDis.Text = .TanLen.ToString("n8")
                LabTan.Text = "T=" + .TanLen.ToString("n3")
                SecAre.Text = .SecAre.ToString("n8")
                SegAre.Text = .SegAre.ToString("n8")
            End With
        End If
    End Sub
    ''' <summary>
    ''' Pressing this button is the only way the dialog runs a calculation.
    ''' </summary>
    Private Sub CalVal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalVal.Click
        CalcAll()
    End Sub
    ''' <summary>
    ''' DoGray relocks everything first so fields from the previous choice don't stay editable; then
    ''' each keyword found in the item unlocks its field, e.g. "Delta, Radius" unlocks DelAng and
    ''' RadDis, and "Length" unlocks ArcLen.
    ''' </summary>
    Private Sub CmdLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdLst.SelectedIndexChanged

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
    ''' <summary>
    ''' This handles the EntDms button. It writes the angle to DelAng in decimal
    ''' degrees, and only when the entry is valid.
    ''' </summary>
    Private Sub EntDms_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EntDms.Click
        Dim msg As String = "Enter delta angle " & "in DDD.MMSS format:"
        Dim ent As String = Text
        Dim def As String = ""

        ' The prompt starts with the form's caption as its entry text and is centred on the active
        ' editor window.
        ent = GenInputMod.InputWindow(msg, ent, def, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt())))

        If SupExtStrings.IsValid(ent) Then
            ' Only DelAng changes here; DelDms and the label are refreshed on the next CalcAll.
            DelAng.Text = Format(SupGenConvert.Dms2DD(ent), SupGenFormat.FormatStr(8, False))
        End If

    End Sub
    ''' <summary>
    ''' Makes the value fields read-only, drops them from the tab order and paints them the form's
    ''' colour so they look like display-only text; runs at load and on every pairing change.
    ''' </summary>
    Private Sub DoGray()
        Me.ArcLen.ReadOnly = True
        Me.ArcLen.TabStop = False
        Me.ArcLen.BackColor = Me.BackColor

        Me.BulFac.ReadOnly = True
        Me.BulFac.TabStop = False
        Me.BulFac.BackColor = Me.BackColor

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
    ''' <summary>
    ''' Escape reaches this handler even when a text box has focus because Load sets KeyPreview.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The dialog follows the active editor's dark theme.
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then
            SupExtControls.SetDark(Me)
        End If

        ' The caption prefix is added only when no debugger is attached.
        If Not System.Diagnostics.Debugger.IsAttached Then
            Text = "MapWorks " & Text
        End If

        ' These strings drive both the Select Case in CalcAll and the keyword checks in the CmdLst
        ' handler, so renaming one means changing all three places.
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

        ' Focus starts on the Calculate button since every input is locked until a pairing is
        ' chosen.
        CalVal.Focus()

    End Sub
    ''' <summary>
    ''' The help topic is chosen by ObjKey.
    ''' </summary>
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt(), ObjKey)
    End Sub

#End Region

End Class
