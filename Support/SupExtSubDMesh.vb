Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module SupExtSubDMesh

#Region "Ortho Grid"
    ''' <summary>
    ''' Makes the mesh from an ortho grid of points given row by row (each row west to east, rows
    ''' south to north, as the grid pick lays them out): a new row starts where X falls back. Each
    ''' cell of four neighbours becomes one quad face, e.g. 3 rows of 4 points give 6 faces.
    ''' </summary>
    <Extension>
    Public Sub ApplyOrtho(ByVal WrkMsh As SubDMesh, ByVal PntLst As List(Of Point3d))
        Dim RowBeg As New List(Of Integer) From {0}
        For PntIdx As Integer = 1 To PntLst.Count - 1
            If PntLst(PntIdx).X < PntLst(PntIdx - 1).X Then RowBeg.Add(PntIdx)
        Next
        RowBeg.Add(PntLst.Count)
        Dim FacLst As New Int32Collection
        For RowIdx As Integer = 0 To RowBeg.Count - 3
            Dim LowBeg As Integer = RowBeg(RowIdx), UppBeg As Integer = RowBeg(RowIdx + 1)
            Dim ColCnt As Integer = Math.Min(UppBeg - LowBeg, RowBeg(RowIdx + 2) - UppBeg)
            For ColIdx As Integer = 0 To ColCnt - 2
                ' Counter-clockwise in plan: lower left, lower right, upper right, upper left.
                For Each FacVal As Integer In New Integer() {4, LowBeg + ColIdx, LowBeg + ColIdx + 1, UppBeg + ColIdx + 1, UppBeg + ColIdx}
                    FacLst.Add(FacVal)
                Next
            Next
        Next
        WrkMsh.SetSubDMesh(New Point3dCollection(PntLst.ToArray), FacLst, 0)
    End Sub
#End Region

End Module
