''' <summary>
''' Dialog that reports the drawing's points (a group, optionally a number range) in a grid with
''' their count and extents, and saves the report as a comma separated file.
''' </summary>
Public Class PntInqReport

    Private ObjKey As String = "PntInqRep"
    ''' <summary>
    ''' PntLst holds the last generated report; changing the group or the range clears it, so a
    ''' saved file never mixes old points with new choices.
    ''' </summary>
    Private PntLst As New List(Of SurveyPoint)

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' With nothing cached, the report is generated from the current choices first, through the
        ' same click handler.
        If PntLst.Count = 0 Then RepGen.PerformClick()
        If PntLst.Count = 0 Then
            MsgBox("No Points To Report", vbExclamation, Text) : Exit Sub
        End If
        If Not OutFil.Text.IsValid Then
            MsgBox("No Report File Selected", vbExclamation, Text) : Exit Sub
        End If
        ' "F" with the drawing's decimals gives fixed places; with 3 decimals, 12.3456 is written
        ' as 12.346.
        Dim NumFmt As String = "F" & Decimals(ActEdt)
        ' The file is overwritten, not appended to.
        Using SW As New IO.StreamWriter(OutFil.Text, False)
            SW.WriteLine("Point,Northing,Easting,Elevation,Description")
            For Each Pnt As SurveyPoint In PntLst
                ' Commas are taken out of descriptions so each line keeps five columns.
                SW.WriteLine(String.Join(",", Pnt.Point, Pnt.Northing.ToString(NumFmt), Pnt.Easting.ToString(NumFmt), Pnt.Elevation.ToString(NumFmt), Pnt.RawDescription.Replace(",", " ")))
            Next
            SW.WriteLine()
            ' The summary goes after a blank line with its commas removed, so it stays in a single
            ' column.
            SW.WriteLine(SumLbl.Text.Replace(",", ""))
        End Using
        EchoString(ActEdt, "DS> Report Written to [" & OutFil.Text & "]", True)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using SavFil As New SaveFileDialog With {.Filter = "Comma Separated Values (*.csv)|*.csv|ASCII Text File (*.txt)|*.txt", .Title = "Select Report File", .FileName = OutFil.Text}
            If SavFil.ShowDialog = DialogResult.OK Then OutFil.Text = SavFil.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Clearing the cache here makes the next Accept generate the report again.
    ''' </summary>
    Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged
        PntLst.Clear()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        PntFileExport.GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
    End Sub

    Private Sub NumRng_TextChanged(sender As Object, e As EventArgs) Handles NumRng.TextChanged
        PntLst.Clear()
    End Sub

    Private Sub RepGen_Click(sender As Object, e As EventArgs) Handles RepGen.Click
        ' The cache is replaced by the current group and range, and the grid and summary are built
        ' from the same list.
        PntLst = PntFileExport.GroupPoints(GrpLst.Text, NumRng.Text)
        WrkGrd.Rows.Clear()
        Points.FillGrid(WrkGrd, PntLst)
        If PntLst.Count = 0 Then
            SumLbl.Text = "(0) Points"
        Else
            Dim NumFmt As String = "F" & Decimals(ActEdt)
            ' Each extent is the minimum and maximum of its own axis, so the two ends need not
            ' come from the same point.
            SumLbl.Text = String.Format("({0}) Points, North {1} - {2}, East {3} - {4}, Elev {5} - {6}", PntLst.Count,
                PntLst.Min(Function(p) p.Northing).ToString(NumFmt), PntLst.Max(Function(p) p.Northing).ToString(NumFmt),
                PntLst.Min(Function(p) p.Easting).ToString(NumFmt), PntLst.Max(Function(p) p.Easting).ToString(NumFmt),
                PntLst.Min(Function(p) p.Elevation).ToString(NumFmt), PntLst.Max(Function(p) p.Elevation).ToString(NumFmt))
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
