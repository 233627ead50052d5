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

    <Fact>
    Public Sub PntAddTraverse_RowInsDelMoveAndShoCom()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4H", "3000", "100000")
            TrvRow(Dlg, "B4H", "--", "", "", "NOTE")
            TrvRow(Dlg, "B4H", "TR", "0", "10", "B4I")
            PikCel(Dlg.WrkGrd, "StoPnt", 1)
            Dlg.RowIns.PerformClick()
            Assert.Equal({"B4H", Nothing, "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            Assert.Equal(1, Dlg.WrkGrd.CurrentCell.RowIndex)
            Dlg.RowDel.PerformClick()
            Assert.Equal({"B4H", "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            PikCel(Dlg.WrkGrd, "StoPnt", 2)
            Dlg.RowMup.PerformClick()
            Assert.Equal({"B4H", "B4I", "NOTE"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            Dlg.RowMdn.PerformClick()
            Assert.Equal({"B4H", "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            ' Comment rows ("--") follow the ShoCom toggle; the others stay shown.
            PikCel(Dlg.WrkGrd, "StoPnt", 0)
            Dlg.ShoCom.Checked = False
            Dlg.ShoCom.PerformClick()
            Assert.True(Dlg.WrkGrd.Rows(1).Visible)
            Dlg.ShoCom.PerformClick()
            Assert.Equal({True, False, True}, {Dlg.WrkGrd.Rows(0).Visible, Dlg.WrkGrd.Rows(1).Visible, Dlg.WrkGrd.Rows(2).Visible})
        End Using
    End Sub

    <Fact>
    Public Sub PntAddTraverse_CutCopyPaste()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4J", "4000", "100000")
            TrvRow(Dlg, "B4J", "TR", "0", "10", "B4K")
            PikCel(Dlg.WrkGrd, "PntDes", 0)
            Dlg.TbrCut.PerformClick()
            Assert.Null(Dlg.WrkGrd.Item("PntDes", 0).Value)
            PikCel(Dlg.WrkGrd, "PntDes", 1)
            Dlg.TbrPst.PerformClick()
            Assert.Equal("SP", Dlg.WrkGrd.Item("PntDes", 1).Value)
            PikCel(Dlg.WrkGrd, "StoPnt", 1)
            Dlg.TbrCpy.PerformClick()
            PikCel(Dlg.WrkGrd, "PntDes", 0)
            Dlg.TbrPst.PerformClick()
            Assert.Equal({"B4K", "B4K"}, {Dlg.WrkGrd.Item("PntDes", 0).Value, Dlg.WrkGrd.Item("StoPnt", 1).Value})
        End Using
    End Sub

    ' A raw data file (the editor's own DRD layout) loads into the grid and names the caption; New empties both.
    <Fact>
    Public Sub PntAddTraverse_OpenRawDataThenNew()
        Dim DrdFil As String = TmpFils("loop.drd", "AlreMex RawData 1.0" & vbCrLf & "2" & vbCrLf &
                                       "True¦¦SP¦¦¦¦¦¦¦¦B4L¦5000¦100000¦20¦¦¦¦START" & vbCrLf &
                                       "True¦B4L¦TR¦AZ¦¦90¦¦25.5¦1.5¦1.5¦B4M¦¦¦¦¦¦¦LEG" & vbCrLf) & "loop.drd"
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            Answering("Select Data Source", DrdFil, Sub() Dlg.TbrOpn.PerformClick())
            Assert.Equal({"B4L", "B4M"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            Assert.Equal(25.5, Dlg.WrkGrd.Item("SlpDis", 1).Value)
            Assert.EndsWith("[" & DrdFil & "]", Dlg.Text)
            Dlg.CalCrd.PerformClick()
            Assert.Equal(100025.5, CDbl(Dlg.WrkGrd.Item("RawEas", 1).Value), 6)
            Dlg.TbrNew.PerformClick()
            Assert.Empty(GrdCol(Dlg.WrkGrd, "StoPnt"))
            Assert.DoesNotContain("[", Dlg.Text)
        End Using
    End Sub

#End Region

End Class
