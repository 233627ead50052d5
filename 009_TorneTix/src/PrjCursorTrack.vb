Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Palette control of PrjCurTrk: follows the cursor (the editor's point monitor) and shows its
''' drawing coordinates, its latitude/longitude and its coordinates in the alternate system.
''' </summary>
Public Class PrjCursorTrack

    ''' <summary>
    ''' Used as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PrjCurTrk"
    Dim TrkEdt As Editor = Nothing

#Region "Tracking"

    ''' <summary>
    ''' Fills the fields for one drawing location. Without a drawing system only the drawing
    ''' coordinates are shown.
    ''' </summary>
    Friend Sub TrackPoint(ByVal DwgPnt As Point3d)

        DwgNor.Text = DwgPnt.Y.ToString("0.000")
        DwgEas.Text = DwgPnt.X.ToString("0.000")

        Dim DwgSys As String = Project.DwgCodeGet
        If SupExtStrings.IsValid(DwgSys) Then
            Dim GeoPnt As Point3d = Project.ToLatLon(DwgPnt)
            GeoLat.Text = GeoPnt.Y.ToString("0.00000000")
            GeoLon.Text = GeoPnt.X.ToString("0.00000000")
            Dim AltSys As String = SupExtRegistry.RegGetValue("MapWorks", "PrjAltCrd", "AltSys", AppAltSys)
            AltFrm.Text = "Alternate (" & AltSys & ")"
            Dim AltPnt As Point3d = Project.TransformPoint(DwgSys, AltSys, DwgPnt)
            Dim AltFmt As String = "0.000"
            If Project.IsProjected(AltSys) = False Then AltFmt = "0.00000000"
            AltNor.Text = AltPnt.Y.ToString(AltFmt)
            AltEas.Text = AltPnt.X.ToString(AltFmt)
        Else
            GeoLat.Text = "Not Assigned"
            GeoLon.Text = ""
            AltNor.Text = ""
            AltEas.Text = ""
        End If

    End Sub

    Private Sub ActEdt_PointMonitor(sender As Object, e As PointMonitorEventArgs)
        If TrkOnn.Checked = False Then Exit Sub
        Try
            TrackPoint(e.Context.ComputedPoint)
        Catch ex As Exception
            ' A failed conversion leaves the last values; the cursor keeps moving.
        End Try
    End Sub

    ''' <summary>
    ''' The monitor follows the editor of the active document, hooked once.
    ''' </summary>
    Private Sub TrackHook()
        If TrkEdt IsNot Nothing Then Exit Sub
        TrkEdt = SupExtEditor.ActEdt
        If TrkEdt IsNot Nothing Then AddHandler TrkEdt.PointMonitor, AddressOf ActEdt_PointMonitor
    End Sub

    Private Sub CpyClp_Click(sender As Object, e As EventArgs) Handles CpyClp.Click
        Clipboard.SetText(DwgNor.Text & vbTab & DwgEas.Text & vbTab & GeoLat.Text & vbTab & GeoLon.Text & vbTab & AltNor.Text & vbTab & AltEas.Text)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub MainControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        TrkOnn.Checked = True
        TrackHook()
    End Sub

#End Region

End Class
