Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of the traverse editor and the auto draw dialog (group B4), clicked as a licensed user reaches them; drawing region X 100000..104999.</summary>
Public Class BtnJobs4Tests

    ' A fresh folder of this class in the temp folder with the named files (name, text) written in the system code page.
    Private Shared Function TmpFils(ByVal ParamArray FilArr() As String) As String
        Dim TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "BtnJobs4Tests", Guid.NewGuid().ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(TmpDir)
        For FilIdx As Integer = 0 To FilArr.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(TmpDir, FilArr(FilIdx)), FilArr(FilIdx + 1), System.Text.Encoding.Default)
        Next
        Return TmpDir & IO.Path.DirectorySeparatorChar
    End Function

    ' A grid's column of cell texts (placeholder row left out).
    Private Shared Function GrdCol(ByVal WrkGrd As Windows.Forms.DataGridView, ByVal ColIdx As Object) As String()
        Return WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(ColIdx).Value)).ToArray
    End Function

    ' Makes the cell current and the only one selected.
    Private Shared Sub PikCel(ByVal WrkGrd As Windows.Forms.DataGridView, ByVal ColIdx As Object, ByVal RowIdx As Integer)
        WrkGrd.CurrentCell = WrkGrd(ColIdx, RowIdx)
        WrkGrd.ClearSelection() : WrkGrd.CurrentCell.Selected = True
    End Sub

#Region "Traverse editor"

    ' Traverse rows: tag, occupied, code, angle type, back, horizontal, vertical, slope, HI, HR, stored, N, E, Z, (balanced N E Z), description.
    Private Shared Sub TrvRow(ByVal Dlg As TorneTix.PntAddTraverse, ByVal OccPnt As String, ByVal ShtCod As String, ByVal HorAng As String, ByVal SlpDis As String, ByVal StoPnt As String, Optional ByVal RawNor As String = "", Optional ByVal RawEas As String = "")
        Dlg.WrkGrd.Rows.Add(True, OccPnt, ShtCod, If(ShtCod = "SP", "", "AZ"), "", HorAng, "", SlpDis, "", "", StoPnt, RawNor, RawEas, If(ShtCod = "SP", "10", ""), "", "", "", ShtCod)
    End Sub

    ' A square loop from B4A that misses its start by 0.05 north: 399.95 of legs, ratio 1/7,999.
    <Fact>
    Public Sub PntAddTraverse_CloseLoopListEditAndClear()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4A", "1000", "100000")
            TrvRow(Dlg, "B4A", "TR", "90", "100", "B4B")
            TrvRow(Dlg, "B4B", "TR", "0", "100", "B4C")
            TrvRow(Dlg, "B4C", "TR", "270", "100", "B4D")
            TrvRow(Dlg, "B4D", "TR", "180", "99.95", "B4E")
            Dlg.CalCrd.PerformClick()
            Assert.Equal(1000.05, CDbl(Dlg.WrkGrd.Item("RawNor", 4).Value), 6)
            Dlg.TabPag.SelectedTab = Dlg.TabClo
            For Each PntNam In {"B4A", "B4B", "B4D", "B4E"}
                Dlg.CloAdd.PerformClick()
                Dlg.CloGrd.CurrentCell.Value = PntNam
            Next
            PikCel(Dlg.CloGrd, 0, 2)
            Dlg.CloIns.PerformClick()
            Dlg.CloGrd.CurrentCell.Value = "B4C"
            Assert.Equal({"B4A", "B4B", "B4C", "B4D", "B4E"}, GrdCol(Dlg.CloGrd, 0))
            Dlg.BegNum.Text = "B4A" : Dlg.EndNum.Text = "B4E" : Dlg.CmpNum.Text = "B4E"
            Dlg.CloCal.PerformClick()
            Assert.Equal({0.05, 0.0, 0.05, 399.95}, {CDbl(Dlg.CloNor.Text), CDbl(Dlg.CloEas.Text), CDbl(Dlg.CloErr.Text), CDbl(Dlg.CloDis.Text)})
            Assert.Equal("1/7,999", Dlg.CloRat.Text)
            PikCel(Dlg.CloGrd, 0, 2)
            Dlg.CloDel.PerformClick()
            Assert.Equal({"B4A", "B4B", "B4D", "B4E"}, GrdCol(Dlg.CloGrd, 0))
            Dlg.CloClr.PerformClick()
            Assert.Empty(GrdCol(Dlg.CloGrd, 0))
            Assert.Equal({"", ""}, {Dlg.CloErr.Text, Dlg.CloRat.Text})
        End Using
    End Sub

#End Region

End Class
