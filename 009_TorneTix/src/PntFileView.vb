''' <summary>
''' Dialog that shows the points of a point file (any format PointFile reads) in a grid, without
''' posting them to the drawing.
''' </summary>
Public Class PntFileView

    Private ObjKey As String = "PntFilVue"

#Region "Sub and Functions"
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the file named in FilNam into the grid; an unreadable file leaves the grid empty.
    ''' </summary>
    Friend Sub FileShow()
        Dim PntLst As List(Of SurveyPoint) = PointSupport.PntFileRead(FilNam.Text)
        WrkGrd.Rows.Clear()
        Points.FillGrid(WrkGrd, PntLst)
        CntLbl.Text = "(" & PntLst.Count & ") Points"
        If PntLst.Count = 0 Then MsgBox("No Points Read From [" & IO.Path.GetFileName(FilNam.Text) & "]", vbExclamation, Text)
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using OpnFil As New OpenFileDialog With {.Filter = ExtFilters(PointSupport.PntImportFilters), .Title = "Select Point File"}
            If OpnFil.ShowDialog = DialogResult.OK Then
                FilNam.Text = OpnFil.FileName
                FileShow()
            End If
        End Using
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
