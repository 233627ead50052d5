Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dialog that reports the checked parcels course by course: each side's bearing and distance,
''' each arc's radius, delta, length and chord, then the parcel's area and perimeter; the report
''' is saved as a text file.
''' </summary>
Public Class ParDetReport

    ''' <summary>
    ''' ObjKey is the help topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ParDetRep"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' An empty report is generated first. Only when it is still empty is the user told that no
        ' parcels are checked.
        If Not RepTxt.Text.IsValid Then RepGen.PerformClick()
        If Not RepTxt.Text.IsValid Then
            MsgBox("No Parcels Checked", vbExclamation, Text) : Exit Sub
        End If
        If Not OutFil.Text.IsValid Then
            MsgBox("No Report File Selected", vbExclamation, Text) : Exit Sub
        End If
        ' WriteAllText replaces any file already at that path.
        IO.File.WriteAllText(OutFil.Text, RepTxt.Text)
        EchoString(ActEdt, "DS> Report Written to [" & OutFil.Text & "]", True)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The report of one parcel: a line per course from its start vertex, azimuths from north
    ''' clockwise as quadrant bearings.
    ''' </summary>
    Friend Shared Function Detail(ParNam As String, NumDec As Integer) As String
        Dim ParInf As Parcels.ParcelInfo = Parcels.GetData(ParNam)
        ' For example, NumDec 3 gives "F3", which writes 12.3456 as 12.346.
        Dim NumFmt As String = "F" & NumDec
        Dim RepStr As New System.Text.StringBuilder
        RepStr.AppendLine("PARCEL: " & ParNam & If(ParInf.DesVal.IsValid, "  (" & ParInf.DesVal & ")", ""))
        ' A parcel without a valid boundary gets only its title line and this note, with no
        ' courses, area or perimeter.
        If Not ParInf.ValPar Then
            RepStr.AppendLine("  No Boundary Found")
            Return RepStr.ToString
        End If
        Dim ParPln As Polyline = ParInf.PlnObj
        Dim VtxCnt As Integer = ParPln.NumberOfVertices
        ' A closed polyline with 4 vertices has 4 courses, the last running from vertex 4 back to
        ' vertex 1. An open one with 4 vertices has 3.
        Dim SegCnt As Integer = IIf(ParPln.Closed, VtxCnt, VtxCnt - 1)
        For Idx As Integer = 0 To SegCnt - 1
            Dim BegPnt As Point2d = ParPln.GetPoint2dAt(Idx)
            ' Mod wraps only the closing course back to vertex 0. On an open polyline Idx + 1
            ' never reaches VtxCnt.
            Dim EndPnt As Point2d = ParPln.GetPoint2dAt((Idx + 1) Mod VtxCnt)
            Dim ChdLen As Double = BegPnt.GetDistanceTo(EndPnt)
            ' Passing the X difference first and the Y difference second to Atan2 measures
            ' clockwise from north. An east step (dx 1, dy 0) gives 90, and a west step gives -90.
            Dim ChdAzi As Double = Math.Atan2(EndPnt.X - BegPnt.X, EndPnt.Y - BegPnt.Y) * 180 / Math.PI
            Dim BulVal As Double = ParPln.GetBulgeAt(Idx)
            ' Each course line starts with its number and the northing and easting of its start
            ' vertex.
            RepStr.Append(String.Format("  {0,-3} N {1} E {2}  ", Idx + 1, BegPnt.Y.ToString(NumFmt), BegPnt.X.ToString(NumFmt)))
            If BulVal = 0 Then
                RepStr.AppendLine(String.Format("{0}  {1}", FmtBearing(ChdAzi, 0, 0), ChdLen.ToString(NumFmt)))
            Else
                ' The bulge is the tangent of a quarter of the arc's delta.
                Dim DltRad As Double = 4 * Math.Atan(Math.Abs(BulVal))
                ' The radius comes from the chord and half the delta. For example, bulge 1 gives a
                ' delta of pi (a half circle), so a chord of 10 gives R = 10 / (2 * 1) = 5. Abs
                ' means the arc's turning direction does not change the values.
                Dim RadVal As Double = ChdLen / (2 * Math.Sin(DltRad / 2))
                ' Arc length is R times the delta in radians; for the half circle above that is 5
                ' * pi, about 15.708.
                RepStr.AppendLine(String.Format("Arc R={0} Delta={1} L={2} Chord {3} {4}", RadVal.ToString(NumFmt), FmtDmsAng(DltRad * 180 / Math.PI, 0),
                                                (RadVal * DltRad).ToString(NumFmt), FmtBearing(ChdAzi, 0, 0), ChdLen.ToString(NumFmt)))
            End If
        Next
        ' Area and perimeter come from the parcel data and are not summed from the courses listed
        ' above.
        RepStr.AppendLine("  Area: " & ParInf.AreVal.ToString(NumFmt) & "   Perimeter: " & ParInf.PerVal.ToString(NumFmt))
        Return RepStr.ToString
    End Function

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        ' The dialog opens on the current report path, so the box's path is kept when the user
        ' only confirms.
        Using SavFil As New SaveFileDialog With {.Filter = "ASCII Text File (*.txt)|*.txt", .Title = "Select Report File", .FileName = OutFil.Text}
            If SavFil.ShowDialog = DialogResult.OK Then OutFil.Text = SavFil.FileName
        End Using
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    ''' <summary>
    ''' Every parcel is listed and checked by default.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each ParNam As String In Parcels.List
                ParLst.Items.Add(ParNam, True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One handler serves both buttons: a click on ParAll checks every parcel, and a click on
    ''' ParNon unchecks every one.
    ''' </summary>
    Private Sub ParAllNonClick(sender As Object, e As EventArgs) Handles ParAll.Click, ParNon.Click
        For Idx As Integer = 0 To ParLst.Items.Count - 1
            ParLst.SetItemChecked(Idx, sender Is ParAll)
        Next
    End Sub

    Private Sub RepGen_Click(sender As Object, e As EventArgs) Handles RepGen.Click
        Dim RepStr As New System.Text.StringBuilder
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each ParNam As String In ParLst.CheckedItems
                ' Each parcel's block ends with the extra line break from AppendLine, which leaves
                ' a blank line between parcels.
                RepStr.AppendLine(Detail(ParNam, Decimals(ActEdt)))
            Next
        End Using
        ' This makes every line end CR LF. For example, "a" CR LF "b" LF "c" first becomes "a" CR
        ' CR LF "b" CR LF "c", and the second Replace collapses the doubled CR again.
        RepTxt.Text = RepStr.ToString.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
