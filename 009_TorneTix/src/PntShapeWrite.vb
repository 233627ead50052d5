''' <summary>
''' Dialog that writes the drawing's points (a group, optionally a number range) to an ESRI point
''' shapefile with POINT, NORTHING, EASTING, ELEVATION and DESC fields, which PntShapeRead reads
''' back.
''' </summary>
Public Class PntShapeWrite

    Private ObjKey As String = "PntShpWrt"

#Region "Sub and Functions"
    ''' <summary>
    ''' Checks the target path, collects the points, then creates the shapefile and writes one point
    ''' shape and one attribute record per survey point. An empty path or an empty point list exits
    ''' before any file is created and leaves the dialog open, so the user can correct the choice.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not OutFil.Text.IsValid Then
            MsgBox("No Shape File Selected", vbExclamation, Text) : Exit Sub
        End If
        ' Both the group from GrpLst and the optional number range from NumRng are passed as text,
        ' and GroupPoints decides which points qualify.
        Dim PntLst As List(Of SurveyPoint) = PntFileExport.GroupPoints(GrpLst.Text, NumRng.Text)
        If PntLst.Count = 0 Then
            MsgBox("No Points To Export", vbExclamation, Text) : Exit Sub
        End If
        EchoString(ActEdt, "DS> Writing Shape Points ... ", False)
        Using ESR As New ShapeFile
            ' Any extension the user typed is replaced, so "pts.txt" becomes "pts.shp". UseElv
            ' decides whether the point shapes are created with elevation.
            ESR.Create(IO.Path.ChangeExtension(OutFil.Text, ".shp"), ShapeSupport.ShapeType.Point, UseElv.Checked)
            ' All five fields must be added before any record is written, and their names are the
            ' keys used in each record's dictionary below.
            ESR.AddField("POINT", "C", 16)
            ESR.AddField("NORTHING", "F", 16, 4)
            ESR.AddField("EASTING", "F", 16, 4)
            ESR.AddField("ELEVATION", "F", 12, 4)
            ESR.AddField("DESC", "C", 64)
            For Each Pnt As SurveyPoint In PntLst
                ' Each point's geometry is written just before its attribute record, which keeps
                ' shape and data rows paired one to one.
                ESR.WritePoint(Pnt.Location)
                ' WriteData takes the values in the order the fields were added.
                Dim Dat As New Dictionary(Of String, String) From {
                    {"POINT", Pnt.Point}, {"NORTHING", CStr(Pnt.Northing)}, {"EASTING", CStr(Pnt.Easting)},
                    {"ELEVATION", CStr(Pnt.Elevation)}, {"DESC", Pnt.RawDescription}}
                ESR.WriteData(Dat)
            Next
        End Using
        ' The count echoed is the size of the list, because every point in it gets one shape and
        ' one record.
        EchoString(ActEdt, "DS> Writing Shape Points ... (" & PntLst.Count & ") Written.", True)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        ' The dialog opens on the name already in OutFil, and cancelling leaves OutFil unchanged.
        Using SavFil As New SaveFileDialog With {.Filter = "ESRI Files (*.shp)|*.shp", .Title = "Select Shape File", .FileName = OutFil.Text}
            If SavFil.ShowDialog = DialogResult.OK Then OutFil.Text = SavFil.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Runs on every close, including Cancel, so the next Load restores the last group and
    ''' elevation choice.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
        RegPutValue("MapWorks", ObjKey, "UseElv", UseElv.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    ''' <summary>
    ''' The group list is filled with the saved group preselected, or "_All Points" when none was
    ''' saved, and the elevation option defaults to checked.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        PntFileExport.GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
        UseElv.Checked = RegGetValue("MapWorks", ObjKey, "UseElv", True)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
