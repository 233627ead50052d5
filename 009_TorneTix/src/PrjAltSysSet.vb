''' <summary>
''' Edits an alternate coordinate system name, a spherical template, a planar template and a decimal
''' count. It stores these in the registry under MapWorks/PrjAltCrd and copies them into the
''' application-wide AppAlt variables. Load reads the registry values and falls back to the current
''' globals. Shown turns stored "\P" markers into real line breaks for editing. Accept converts them
''' back before saving. SysNam_Validated refreshes the alias, unit and description readouts from
''' SystemDetails.
''' </summary>
Public Class PrjAltSysSet
    Dim ObjKey As String = "PrjAltSys"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' Line breaks are stored as "\P", and Shown reverses this replacement, so the two
        ' conversions must stay symmetric.
        SphTpl.Text = SphTpl.Text.Replace(vbCrLf, "\P")
        PlnTpl.Text = PlnTpl.Text.Replace(vbCrLf, "\P")

        RegPutValue("MapWorks", "PrjAltCrd", "AltSys", SysNam.Text)
        RegPutValue("MapWorks", "PrjAltCrd", "SphTpl", SphTpl.Text)
        RegPutValue("MapWorks", "PrjAltCrd", "PlnTpl", PlnTpl.Text)
        RegPutValue("MapWorks", "PrjAltCrd", "AltDec", DecFld.Value)

        AppAltSys = SysNam.Text
        AppAltSph = SphTpl.Text
        AppAltPln = PlnTpl.Text
        AppAltDec = DecFld.Value
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Text = "MapWorks " & Text
        SysNam.Text = RegGetValue("MapWorks", "PrjAltCrd", "AltSys", AppAltSys)
        SphTpl.Text = RegGetValue("MapWorks", "PrjAltCrd", "SphTpl", AppAltSph)
        PlnTpl.Text = RegGetValue("MapWorks", "PrjAltCrd", "PlnTpl", AppAltPln)
        DecFld.Value = RegGetValue("MapWorks", "PrjAltCrd", "AltDec", AppAltDec)
        ' The system name is locked whenever the application runs from a directory path containing
        ' ".bundle".
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then SysNam.ReadOnly = True
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        SphTpl.Text = SphTpl.Text.Replace("\P", vbCrLf)
        PlnTpl.Text = PlnTpl.Text.Replace("\P", vbCrLf)
        ' A purely numeric name is treated as an EPSG code and replaced by the alias that
        ' FindAliasFromEpsg returns for it.
        If IsNumeric(SysNam.Text) Then SysNam.Text = FindAliasFromEpsg(CInt(SysNam.Text))
        SysNam_Validated(Nothing, Nothing)
    End Sub

    Private Sub ResPrm_Click(sender As Object, e As EventArgs) Handles ResPrm.Click
        SysNam.Text = "LL84"
        SphTpl.Text = "<Y>\P<X>"
        PlnTpl.Text = "N:<Y>\PE:<X>"
        ' Calling Shown turns the "\P" markers in these defaults into line breaks and refreshes
        ' the readouts.
        MainForm_Shown(Nothing, Nothing)
    End Sub

    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
        Dim PrjSys As String = SelectSystem(SysNam.Text)
        If IsValid(PrjSys) Then
            SysNam.Text = PrjSys
            SysNam_Validated(Nothing, Nothing)
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub SysNam_Validated(sender As Object, e As EventArgs) Handles SysNam.Validated
        ' The readouts are cleared first, so an empty or invalid name leaves them blank.
        SysAli.Text = ""
        SysUni.Text = ""
        SysDes.Text = ""
        If SysNam.Text.Length > 0 Then
            Dim PrjStr As PrjDatRec = SystemDetails(SysNam.Text)
            If PrjStr.ValRes Then
                SysAli.Text = PrjStr.EpsCod
                SysDes.Text = PrjStr.DesStr
                ' Only unit codes 2 and 6 get a label; any other value leaves SysUni empty.
                Select Case PrjStr.UniVal
                    Case 2
                        SysUni.Text = "FOOT"
                    Case 6
                        SysUni.Text = "METER"
                End Select
            End If
        End If
    End Sub

End Class
