Imports Teigha.DatabaseServices

''' <summary>
''' Dialog that finds clusters of points (points chained within the cluster distance of each
''' other, in plan) and merges each cluster at its average position: the first point of the
''' cluster keeps its name and takes the average, the others are erased or moved there as well.
''' </summary>
Public Class PntEditClusters

    ''' <summary>
    ''' Key used both for the saved settings section and for the help topic.
    ''' </summary>
    Private ObjKey As String = "PntEdtClu"
    ''' <summary>
    ''' Holds the clusters from the last find. It is cleared when the group or tolerance changes, so
    ''' Accept finds them again with the current inputs.
    ''' </summary>
    Private CluLst As New List(Of List(Of SurveyPoint))

#Region "Sub and Functions"
    ''' <summary>
    ''' Clusters of two or more points: a point joins a cluster when it lies within TolDis (in
    ''' plan) of any point of it. The points of each cluster keep the list's order.
    ''' </summary>
    Friend Shared Function Clusters(PntLst As List(Of SurveyPoint), TolDis As Double) As List(Of List(Of SurveyPoint))
        ' Parent array for grouping: each index starts as its own root.
        Dim CluIdx(PntLst.Count - 1) As Integer
        For Idx As Integer = 0 To PntLst.Count - 1 : CluIdx(Idx) = Idx : Next
        ' Follows parent links until an index points to itself. Links are not shortened, so each
        ' lookup walks the whole chain.
        Dim RootOf As Func(Of Integer, Integer) = Function(Idx As Integer)
                                                      Do While CluIdx(Idx) <> Idx : Idx = CluIdx(Idx) : Loop
                                                      Return Idx
                                                  End Function
        ' Each pair is compared once. Clusters chain: with tolerance 0.10, A–B at 0.08 and B–C at
        ' 0.08 put A, B and C together even though A–C is 0.16.
        For One As Integer = 0 To PntLst.Count - 1
            For Two As Integer = One + 1 To PntLst.Count - 1
                Dim DifNor As Double = PntLst(One).Northing - PntLst(Two).Northing
                Dim DifEas As Double = PntLst(One).Easting - PntLst(Two).Easting
                If Math.Sqrt(DifNor * DifNor + DifEas * DifEas) <= TolDis Then
                    Dim RooOne As Integer = RootOf(One), RooTwo As Integer = RootOf(Two)
                    ' The larger root is linked under the smaller one, so a cluster's root is
                    ' always its lowest index, which is its first point in list order.
                    If RooOne <> RooTwo Then CluIdx(Math.Max(RooOne, RooTwo)) = Math.Min(RooOne, RooTwo)
                End If
            Next
        Next
        ' Indices are scanned in ascending order, so each group fills in list order and its first
        ' entry is the root point.
        Dim CluDic As New Dictionary(Of Integer, List(Of SurveyPoint))
        For Idx As Integer = 0 To PntLst.Count - 1
            Dim RooIdx As Integer = RootOf(Idx)
            If Not CluDic.ContainsKey(RooIdx) Then CluDic.Add(RooIdx, New List(Of SurveyPoint))
            CluDic(RooIdx).Add(PntLst(Idx))
        Next
        Return CluDic.Values.Where(Function(c) c.Count > 1).ToList
    End Function

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' If nothing has been found yet, or the list was cleared by a change, the find runs first.
        ' If there are still no clusters, it returns before any transaction starts.
        If CluLst.Count = 0 Then CluFnd.PerformClick()
        If CluLst.Count = 0 Then Exit Sub
        Dim DelCnt As Integer = 0
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each Clu As List(Of SurveyPoint) In CluLst
                ' X is easting, Y northing and Z elevation. Example: elevations 10 and 12 give 11.
                Dim AvgPnt As New Teigha.Geometry.Point3d(Clu.Average(Function(p) p.Easting), Clu.Average(Function(p) p.Northing), Clu.Average(Function(p) p.Elevation))
                For Idx As Integer = 0 To Clu.Count - 1
                    ' Index 0 is always moved. With DelOth checked only it survives. Otherwise
                    ' every point in the cluster is moved to the average.
                    If Idx > 0 AndAlso DelOth.Checked Then
                        Points.Delete(Clu(Idx).ObjectId) : DelCnt += 1
                    Else
                        Clu(Idx).Location = AvgPnt
                        Points.Update(Clu(Idx))
                        ' The Z value is also applied through SetElevation after the update.
                        Points.SetElevation(Clu(Idx), AvgPnt.Z)
                    End If
                Next
            Next
            Trans.Commit()
        End Using
        ' DelCnt is zero when DelOth is unchecked.
        EchoString(ActEdt, "DS> (" & CluLst.Count & ") Clusters Merged, (" & DelCnt & ") Points Erased.", True)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub CluFnd_Click(sender As Object, e As EventArgs) Handles CluFnd.Click
        Dim PntLst As List(Of SurveyPoint) = PntFileExport.GroupPoints(GrpLst.Text, "")
        ' The absolute value makes a negative tolerance act like a positive one.
        CluLst = Clusters(PntLst, Math.Abs(ToDouble(TolVal.Text)))
        WrkGrd.Rows.Clear()
        For Each Clu As List(Of SurveyPoint) In CluLst
            ' The spread is the widest plan distance between two points of the cluster.
            Dim MaxDis As Double = 0
            For Each One As SurveyPoint In Clu
                For Each Two As SurveyPoint In Clu
                    ' Each pair is visited twice, and each point is compared with itself at
                    ' distance 0. Because of chaining, the spread can exceed the tolerance: points
                    ' at 0, 0.06 and 0.12 along one axis give 0.12 with tolerance 0.10.
                    MaxDis = Math.Max(MaxDis, Math.Sqrt((One.Northing - Two.Northing) ^ 2 + (One.Easting - Two.Easting) ^ 2))
                Next
            Next
            WrkGrd.Rows.Add(Points.RangeString(Clu), Clu.Count, MaxDis.ToString("0.000"))
        Next
        If CluLst.Count = 0 Then MsgBox("No Clusters Found", vbInformation, Text)
    End Sub

    Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged
        ' A new group makes the found clusters stale, so both the list and the grid are emptied.
        CluLst.Clear() : WrkGrd.Rows.Clear()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saved on close and read back in MainForm_Load.
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
        RegPutValue("MapWorks", ObjKey, "TolVal", TolVal.Text)
        RegPutValue("MapWorks", ObjKey, "DelOth", DelOth.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        ' The caption gets the prefix only when no debugger is attached.
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        WrkGrd.Columns.Add("Points", "Points")
        WrkGrd.Columns.Add("Count", "Count")
        WrkGrd.Columns.Add("Spread", "Spread")
        ' These defaults apply when nothing was saved: "_All Points", 0.10 and DelOth checked.
        PntFileExport.GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
        TolVal.Text = RegGetValue("MapWorks", ObjKey, "TolVal", "0.10")
        DelOth.Checked = RegGetValue("MapWorks", ObjKey, "DelOth", True)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TolVal_TextChanged(sender As Object, e As EventArgs) Handles TolVal.TextChanged
        ' Emptying the list makes Accept run the find again with the new tolerance.
        CluLst.Clear()
    End Sub
#End Region

End Class
