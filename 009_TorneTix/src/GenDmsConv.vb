Imports System.Windows.Forms
'----------------------------------------------------------------------------------
''' <summary>
''' Panel converting coordinates both ways. ObjKey is both the registry key for the saved formats
''' and the help topic.
''' </summary>
Public Class GenDmsConv
    '--- Public declarations
    Private ObjKey As String = "GenDmsDec"
    '--- Control event handlers
    Private Sub DecCnv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecCnv.Click
        ' Results are only updated when both entries parse as numbers; otherwise the old results
        ' stay.
        If IsNumeric(DecLad.Text) AndAlso IsNumeric(DecLod.Text) Then
            DecLat.Text = Dd2Dms(DecLad.Text, 4)
            DecLon.Text = Dd2Dms(DecLod.Text, 4)
        End If
    End Sub
    Private Sub DecCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecCpy.Click
        ' The result texts replace the Lat and Lon tokens of the chosen format, and any (CR)
        ' becomes CR LF.
        Clipboard.SetText(DecOpt.Text.Replace("Lat", DecLat.Text).Replace("Lon", DecLon.Text).Replace("(CR)", Chr(13) & Chr(10)))
    End Sub
    ''' <summary>
    ''' Selecting all lets typing replace the whole value.
    ''' </summary>
    Private Sub DecLad_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DecLad.GotFocus
        '--- Edit box gets focus so select all
        DecLad.Select(0, DecLad.Text.Length)
    End Sub
    Private Sub DecLod_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DecLod.GotFocus
        '--- Edit box gets focus so select all
        DecLod.Select(0, DecLod.Text.Length)
    End Sub
    ''' <summary>
    ''' Setting the text in Load also raises this, writing the loaded value back.
    ''' </summary>
    Private Sub DecOpt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecOpt.SelectedIndexChanged
        '--- Update registry
        RegPutValue("MapWorks", ObjKey, "DecOpt", DecOpt.Text)
    End Sub
    Private Sub DecPst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecPst.Click
        '--- Parse option
        Dim Cmd As String = DecOpt.Text.Replace("Lat", DecLat.Text).Replace("Lon", DecLon.Text)
        SendCommand(ActEdt, Cmd.Replace("(CR)", Chr(13) & Chr(10)), False, True, True)
    End Sub
    Private Sub DecHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DecHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    Private Sub DmsCnv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DmsCnv.Click
        ' Minutes and seconds are added to the absolute degrees, so the sign comes only from the
        ' degrees box. Example: 45° 30' 36" gives 45 + 30/60 + 36/3600 = 45.51.
        Dim D1 As Double = Math.Abs(CDbl(DmsLad.Value)) + DmsLam.Text / 60 + DmsLas.Text / 3600
        Dim D2 As Double = Math.Abs(CDbl(DmsLod.Value)) + DmsLom.Text / 60 + DmsLos.Text / 3600
        ' The sign is restored after the sum, so -45° 30' gives -45.5, not -44.5.
        If CDbl(DmsLad.Value) < 0 Then D1 = -D1
        If CDbl(DmsLod.Value) < 0 Then D2 = -D2
        ' Results keep eight decimal places, e.g. 45.51000000.
        DmsLat.Text = D1.ToString("n8")
        DmsLon.Text = D2.ToString("n8")
    End Sub
    Private Sub DmsCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DmsCpy.Click
        Clipboard.SetText(DmsOpt.Text.Replace("Lat", DmsLat.Text).Replace("Lon", DmsLon.Text).Replace("(CR)", Chr(13) & Chr(10)))
    End Sub

    Private Sub DmsLad_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLad.GotFocus
        '--- Edit box gets focus so select all
        DmsLad.Select(0, DmsLad.Text.Length)
    End Sub
    Private Sub DmsLam_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLam.GotFocus
        '--- Edit box gets focus so select all
        DmsLam.Select(0, DmsLam.Text.Length)
    End Sub
    Private Sub DmsLas_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLas.GotFocus
        '--- Edit box gets focus so select all
        DmsLas.Select(0, DmsLas.Text.Length)
    End Sub
    Private Sub DmsLod_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLod.GotFocus
        '--- Edit box gets focus so select all
        DmsLod.Select(0, DmsLod.Text.Length)
    End Sub
    Private Sub DmsLom_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLom.GotFocus
        '--- Edit box gets focus so select all
        DmsLom.Select(0, DmsLom.Text.Length)
    End Sub
    Private Sub DmsLos_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DmsLos.GotFocus
        '--- Edit box gets focus so select all
        DmsLos.Select(0, DmsLos.Text.Length)
    End Sub
    Private Sub DmsOpt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DmsOpt.SelectedIndexChanged
        '--- Update registry
        RegPutValue("MapWorks", ObjKey, "DmsOpt", DmsOpt.Text)
    End Sub
    Private Sub DmsPst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DmsPst.Click
        '--- Parse option
        Dim Cmd As String = DmsOpt.Text.Replace("Lat", DmsLat.Text).Replace("Lon", DmsLon.Text)
        SendCommand(ActEdt, Cmd.Replace("(CR)", Chr(13) & Chr(10)), False, True, True)
    End Sub
    Private Sub DmsHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DmsHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    '--- Form event handlers
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '--- Check for dark theme
        If DarkTheme(ActEdt) Then SetDark(Me)
        '--- Get Options from registry
        DecOpt.Text = RegGetValue("MapWorks", ObjKey, "DecOpt", "Lon,Lat")
        ' With no saved value the default is Lon,Lat, which must match an item exactly to be
        ' selected.
        DmsOpt.Text = RegGetValue("MapWorks", ObjKey, "DmsOpt", "Lon,Lat")
    End Sub
End Class
'----------------------------------------------------------------------------------
