Imports Teigha.DatabaseServices

''' <summary>
''' Dialog that writes the drawing's points (a group, optionally a number range) to a point file;
''' the file's extension picks the format (PointFile.Export), as PntFileImport reads them.
''' </summary>
Public Class PntFileExport

    Private ObjKey As String = "PntFilExp"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not OutFil.Text.IsValid Then
            MsgBox("No Output File Selected", vbExclamation, Text) : Exit Sub
        End If
        Dim PntLst As List(Of SurveyPoint) = GroupPoints(GrpLst.Text, NumRng.Text)
        If PntLst.Count = 0 Then
            MsgBox("No Points To Export", vbExclamation, Text) : Exit Sub
        End If
        EchoString(ActEdt, "DS> Writing Points ... ", False)
        ' Export answers False for an extension it has no writer for.
        If PointSupport.PntFileWrite(OutFil.Text, PntLst) Then
            EchoString(ActEdt, "DS> Writing Points ... (" & PntLst.Count & ") Written to [" & OutFil.Text & "]", True)
            Me.Close()
        Else
            EchoString(ActEdt, "DS> Writing Points ... Failed.", True)
            MsgBox("Unable to Write [" & IO.Path.GetExtension(OutFil.Text) & "] Files", vbExclamation, Text)
        End If
    End Sub

    ''' <summary>
    ''' The points of a group ("_All Points" for all), kept to the number range when one is given
    ''' (names compared without case, as PntFileImport does).
    ''' </summary>
    Friend Shared Function GroupPoints(GrpNam As String, RngStr As String) As List(Of SurveyPoint)
        Dim PntLst As List(Of SurveyPoint)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            PntLst = Points.GetGroup(GrpNam)
            Trans.Commit()
        End Using
        If RngStr.IsValid Then
            Dim NumLst As New HashSet(Of String)(Points.RangeList(RngStr).Select(Function(n) n.ToUpper))
            PntLst = PntLst.Where(Function(p) NumLst.Contains(p.Point.ToUpper)).ToList
        End If
        Return PntLst
    End Function

    ''' <summary>
    ''' Fills a group list with "_All Points" and the drawing's point groups.
    ''' </summary>
    Friend Shared Sub GroupFill(GrpCmb As ComboBox, GrpNam As String)
        GrpCmb.Items.Clear()
        GrpCmb.Items.Add("_All Points")
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            GrpCmb.Items.AddRange(Points.GroupNames.ToArray)
        End Using
        GrpCmb.SelectedIndex = Math.Max(0, GrpCmb.Items.IndexOf(GrpNam))
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using SavFil As New SaveFileDialog With {.Filter = ExtFilters(PointSupport.PntExportFilters), .Title = "Select Point File", .FileName = OutFil.Text}
            If SavFil.ShowDialog = DialogResult.OK Then OutFil.Text = SavFil.FileName
        End Using
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
        RegPutValue("MapWorks", ObjKey, "OutFil", OutFil.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
        OutFil.Text = RegGetValue("MapWorks", ObjKey, "OutFil", "")
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
