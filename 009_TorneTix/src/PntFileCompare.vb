''' <summary>
''' Dialog that compares two point files by point name: it lists the points whose position moved
''' by more than the tolerance, whose description changed, or that stand in one file only.
''' </summary>
Public Class PntFileCompare

    Private ObjKey As String = "PntFilCmp"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' Each file is read separately through PntFileRead; if either file gives no points, the
        ' compare stops.
        Dim OneLst As List(Of SurveyPoint) = PointSupport.PntFileRead(OneFil.Text)
        Dim TwoLst As List(Of SurveyPoint) = PointSupport.PntFileRead(TwoFil.Text)
        If OneLst.Count = 0 OrElse TwoLst.Count = 0 Then
            MsgBox("Both Files Must Hold Points", vbExclamation, Text) : Exit Sub
        End If
        ' The one tolerance is tested twice: against the plan distance and against the elevation
        ' change.
        Dim TolDis As Double = Math.Abs(ToDouble(TolVal.Text))
        ' Names match without case; a name repeated in a file keeps its first point.
        Dim TwoDic As New Dictionary(Of String, SurveyPoint)
        For Each Pnt As SurveyPoint In TwoLst
            If Not TwoDic.ContainsKey(Pnt.Point.ToUpper) Then TwoDic.Add(Pnt.Point.ToUpper, Pnt)
        Next
        Dim OneKey As New HashSet(Of String)
        Dim MatCnt As Integer = 0
        WrkGrd.Rows.Clear()
        For Each One As SurveyPoint In OneLst
            ' HashSet.Add answers False for a name already seen, so a name repeated in the first
            ' file is also compared only once, by its first point.
            If Not OneKey.Add(One.Point.ToUpper) Then Continue For
            Dim Two As SurveyPoint = Nothing
            ' A name missing from the second file gets a row with blank difference columns.
            If Not TwoDic.TryGetValue(One.Point.ToUpper, Two) Then
                WrkGrd.Rows.Add(One.Point, "", "", "", "", "Only In First")
                Continue For
            End If
            MatCnt += 1
            ' Differences are taken second minus first, so a positive dNorth means the point lies
            ' further north in the second file.
            Dim DifNor As Double = Two.Northing - One.Northing
            Dim DifEas As Double = Two.Easting - One.Easting
            Dim DifElv As Double = Two.Elevation - One.Elevation
            ' The plan distance is the hypotenuse of the two differences; dNorth 0.003 and dEast
            ' 0.004 give 0.005, which a tolerance of 0.01 does not flag.
            Dim DifHor As Double = Math.Sqrt(DifNor * DifNor + DifEas * DifEas)
            Dim StaStr As String = ""
            ' Movement is checked first, so a point that both moved and changed description shows
            ' only "Moved".
            If DifHor > TolDis OrElse Math.Abs(DifElv) > TolDis Then
                StaStr = "Moved"
            ElseIf Not String.Equals(One.RawDescription.Trim, Two.RawDescription.Trim, StringComparison.OrdinalIgnoreCase) Then
                StaStr = "Description"
            End If
            ' A matched point within tolerance whose description agrees adds no row.
            If StaStr.IsValid Then WrkGrd.Rows.Add(One.Point, DifNor.ToString("0.000"), DifEas.ToString("0.000"), DifElv.ToString("0.000"), DifHor.ToString("0.000"), StaStr)
        Next
        ' Points of the second file whose names never came up in the first file are listed last.
        For Each Two As SurveyPoint In TwoDic.Values
            If Not OneKey.Contains(Two.Point.ToUpper) Then WrkGrd.Rows.Add(Two.Point, "", "", "", "", "Only In Second")
        Next
        ' The difference count is the grid's row count, so the one-file-only rows count as
        ' differences too.
        SumLbl.Text = "(" & MatCnt & ") Matched, (" & WrkGrd.RowCount & ") Differences"
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both file buttons share this picker, which changes the text box only when the user answers
    ''' OK.
    ''' </summary>
    Private Sub FileSelect(FilBox As TextBox)
        Using OpnFil As New OpenFileDialog With {.Filter = ExtFilters(PointSupport.PntImportFilters), .Title = "Select Point File"}
            If OpnFil.ShowDialog = DialogResult.OK Then FilBox.Text = OpnFil.FileName
        End Using
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "TolVal", TolVal.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' The column order here must match the argument order of every WrkGrd.Rows.Add call in
        ' Accept_Click.
        For Each ColNam As String In {"Point", "dNorth", "dEast", "dElev", "Distance", "Status"}
            WrkGrd.Columns.Add(ColNam, ColNam)
        Next
        TolVal.Text = RegGetValue("MapWorks", ObjKey, "TolVal", "0.01")
    End Sub

    Private Sub OneSel_Click(sender As Object, e As EventArgs) Handles OneSel.Click
        FileSelect(OneFil)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TwoSel_Click(sender As Object, e As EventArgs) Handles TwoSel.Click
        FileSelect(TwoFil)
    End Sub
#End Region

End Class
