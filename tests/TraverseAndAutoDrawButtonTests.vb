Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Buttons of the traverse editor and the auto draw dialog, clicked as a licensed user reaches them; drawing region X 100000..104999.</summary>
Public Class TraverseAndAutoDrawButtonTests

    ' A fresh folder of this class in the temp folder with the named files (name, text) written in the system code page.
    Private Shared Function TmpFils(ByVal ParamArray FilArr() As String) As String
        ' A short piece of a new GUID names the folder, so each call gets its own folder and files
        ' from earlier runs or other tests never collide.
        Dim TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "TraverseAndAutoDrawButtonTests", Guid.NewGuid().ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(TmpDir)
        ' The arguments come in pairs, a file name followed by its text, so the count must be
        ' even. With an odd count, FilArr(FilIdx + 1) indexes past the end.
        For FilIdx As Integer = 0 To FilArr.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(TmpDir, FilArr(FilIdx)), FilArr(FilIdx + 1), System.Text.Encoding.Default)
        Next
        ' The trailing separator lets callers append a file name directly, as in TmpFils(...) &
        ' "loop.drd".
        Return TmpDir & IO.Path.DirectorySeparatorChar
    End Function

    ' Makes the cell current and the only one selected.
    Private Shared Sub PikCel(ByVal WrkGrd As Windows.Forms.DataGridView, ByVal ColIdx As Object, ByVal RowIdx As Integer)
        ' ColIdx is an Object, so the grid indexer accepts either a column name such as "StoPnt"
        ' or a column number such as 0.
        WrkGrd.CurrentCell = WrkGrd(ColIdx, RowIdx)
        ' Setting CurrentCell alone can leave earlier cells selected. Clearing first ensures that
        ' whatever the clicked button reads, whether the selection or the current cell, is this
        ' one cell.
        WrkGrd.ClearSelection() : WrkGrd.CurrentCell.Selected = True
    End Sub

#Region "Traverse editor"

    ' Traverse rows: tag, occupied, code, angle type, back, horizontal, vertical, slope, HI, HR, stored, N, E, Z, (balanced N E Z), description.
    Private Shared Sub TrvRow(ByVal Dlg As TorneTix.PntAddTraverse, ByVal OccPnt As String, ByVal ShtCod As String, ByVal HorAng As String, ByVal SlpDis As String, ByVal StoPnt As String, Optional ByVal RawNor As String = "", Optional ByVal RawEas As String = "")
        ' There are eighteen values in the order of the comment above. SP rows get no angle type
        ' and a Z of 10; other rows get "AZ", so the horizontal value is taken as an azimuth. The
        ' last column repeats the code, which is why the description cell of an SP row holds "SP".
        Dlg.WrkGrd.Rows.Add(True, OccPnt, ShtCod, If(ShtCod = "SP", "", "AZ"), "", HorAng, "", SlpDis, "", "", StoPnt, RawNor, RawEas, If(ShtCod = "SP", "10", ""), "", "", "", ShtCod)
    End Sub

    ' A square loop from B4A that misses its start by 0.05 north: 399.95 of legs, ratio 1/7,999.
    <Fact>
    Public Sub PntAddTraverse_CloseLoopListEditAndClear()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4A", "1000", "100000")
            ' Each leg is 100 at azimuths 90, 0, 270 and 180. This gives B4B at E 100100, B4C at N
            ' 1100, B4D back at E 100000, and B4E short of B4A.
            TrvRow(Dlg, "B4A", "TR", "90", "100", "B4B")
            TrvRow(Dlg, "B4B", "TR", "0", "100", "B4C")
            TrvRow(Dlg, "B4C", "TR", "270", "100", "B4D")
            TrvRow(Dlg, "B4D", "TR", "180", "99.95", "B4E")
            Dlg.CalCrd.PerformClick()
            ' B4E's northing is 1100 - 99.95 = 1000.05, checked to six decimals.
            Assert.Equal(1000.05, CDbl(Dlg.WrkGrd.Item("RawNor", 4).Value), 6)
            Dlg.TabPag.SelectedTab = Dlg.TabClo
            For Each PntNam In {"B4A", "B4B", "B4D", "B4E"}
                ' This relies on CloAdd making its new row current, so the typed name lands in
                ' that row.
                Dlg.CloAdd.PerformClick()
                Dlg.CloGrd.CurrentCell.Value = PntNam
            Next
            ' Selecting row 2 (B4D) and inserting there pushes B4D down and puts B4C into the gap.
            PikCel(Dlg.CloGrd, 0, 2)
            Dlg.CloIns.PerformClick()
            Dlg.CloGrd.CurrentCell.Value = "B4C"
            Assert.Equal({"B4A", "B4B", "B4C", "B4D", "B4E"}, GrdCol(Dlg.CloGrd, 0))
            ' Angular closure: azimuth B4A-B4B (90) less azimuth B4E-B4D (0).
            Dlg.BegNum.Text = "B4A" : Dlg.EndNum.Text = "B4E" : Dlg.CmpNum.Text = "B4A" : Dlg.EndFor.Text = "B4D" : Dlg.CmpFor.Text = "B4B"
            Dlg.CloCal.PerformClick()
            Assert.Equal({"180°00'00""", "90°00'00"""}, {Dlg.CloAzi.Text, Dlg.CloAng.Text})
            ' The legs sum to 3 × 100 + 99.95 = 399.95. The miss is 0.05 north and 0 east, so the
            ' error is 0.05.
            Assert.Equal({0.05, 0.0, 0.05, 399.95}, {CDbl(Dlg.CloNor.Text), CDbl(Dlg.CloEas.Text), CDbl(Dlg.CloErr.Text), CDbl(Dlg.CloDis.Text)})
            ' The ratio is 399.95 / 0.05 = 7999, shown with a thousands separator.
            Assert.Equal("1/7,999", Dlg.CloRat.Text)
            PikCel(Dlg.CloGrd, 0, 2)
            ' Row 2 now holds B4C, so deleting it restores the earlier list.
            Dlg.CloDel.PerformClick()
            Assert.Equal({"B4A", "B4B", "B4D", "B4E"}, GrdCol(Dlg.CloGrd, 0))
            Dlg.CloClr.PerformClick()
            Assert.Empty(GrdCol(Dlg.CloGrd, 0))
            Assert.Equal({"", ""}, {Dlg.CloErr.Text, Dlg.CloRat.Text})
        End Using
    End Sub

    ' An open traverse from B4N that ends 0.04 west of the control point B4P: the closure is taken against the compare point.
    <Fact>
    Public Sub PntAddTraverse_CloCalMeasuresTheEndFromTheComparePoint()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4N", "6000", "100000")
            ' The control point B4P sits at E 100200.04. The rows are not in traverse order; only
            ' the stored names link them.
            TrvRow(Dlg, "", "SP", "", "", "B4P", "6000", "100200.04")
            TrvRow(Dlg, "B4N", "TR", "90", "100", "B4O")
            ' Two legs at azimuth 90 put B4O at E 100100 and B4Q at E 100200.
            TrvRow(Dlg, "B4O", "TR", "90", "100", "B4Q")
            Dlg.CalCrd.PerformClick()
            Dlg.TabPag.SelectedTab = Dlg.TabClo
            For Each PntNam In {"B4N", "B4O", "B4Q"}
                Dlg.CloAdd.PerformClick()
                Dlg.CloGrd.CurrentCell.Value = PntNam
            Next
            Dlg.BegNum.Text = "B4N" : Dlg.EndNum.Text = "B4Q" : Dlg.CmpNum.Text = "B4P"
            Dlg.CloCal.PerformClick()
            ' B4Q minus B4P in easting is 100200 - 100200.04 = -0.04, so the error is 0.04.
            Assert.Equal({-0.04, 0.04}, {CDbl(Dlg.CloEas.Text), CDbl(Dlg.CloErr.Text)})
            ' The legs total 200, and 200 / 0.04 = 5000.
            Assert.Equal("1/5,000", Dlg.CloRat.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The traverse row buttons act on the current row. Insert leaves the new blank row current,
    ''' and the current cell follows a moved row.
    ''' </summary>
    <Fact>
    Public Sub PntAddTraverse_RowInsDelMoveAndShoCom()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            TrvRow(Dlg, "", "SP", "", "", "B4H", "3000", "100000")
            ' A "--" code marks a comment row, here stored as NOTE.
            TrvRow(Dlg, "B4H", "--", "", "", "NOTE")
            TrvRow(Dlg, "B4H", "TR", "0", "10", "B4I")
            PikCel(Dlg.WrkGrd, "StoPnt", 1)
            Dlg.RowIns.PerformClick()
            Assert.Equal({"B4H", Nothing, "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            ' Because the inserted row stays current, the following delete removes that blank row
            ' and not NOTE.
            Assert.Equal(1, Dlg.WrkGrd.CurrentCell.RowIndex)
            Dlg.RowDel.PerformClick()
            Assert.Equal({"B4H", "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            PikCel(Dlg.WrkGrd, "StoPnt", 2)
            ' This moves B4I from row 2 to row 1.
            Dlg.RowMup.PerformClick()
            Assert.Equal({"B4H", "B4I", "NOTE"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            ' There is no PikCel between the moves, so this moves B4I back down. The result shows
            ' the current cell moved up with the row.
            Dlg.RowMdn.PerformClick()
            Assert.Equal({"B4H", "NOTE", "B4I"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            ' Comment rows ("--") follow the ShoCom toggle; the others stay shown.
            PikCel(Dlg.WrkGrd, "StoPnt", 0)
            ' PerformClick toggles the check box, so the first click turns ShoCom on and the
            ' second turns it off.
            Dlg.ShoCom.Checked = False
            Dlg.ShoCom.PerformClick()
            Assert.True(Dlg.WrkGrd.Rows(1).Visible)
            Dlg.ShoCom.PerformClick()
            Assert.Equal({True, False, True}, {Dlg.WrkGrd.Rows(0).Visible, Dlg.WrkGrd.Rows(1).Visible, Dlg.WrkGrd.Rows(2).Visible})
        End Using
    End Sub

    ''' <summary>
    ''' Cut empties the source cell, copy leaves it intact, and paste writes the clipboard text into
    ''' the current cell.
    ''' </summary>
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
            ' The cut "SP" replaces the "TR" that TrvRow put in row 1's description.
            Assert.Equal("SP", Dlg.WrkGrd.Item("PntDes", 1).Value)
            PikCel(Dlg.WrkGrd, "StoPnt", 1)
            Dlg.TbrCpy.PerformClick()
            PikCel(Dlg.WrkGrd, "PntDes", 0)
            Dlg.TbrPst.PerformClick()
            ' Both cells hold B4K afterwards, because copy left the source cell unchanged.
            Assert.Equal({"B4K", "B4K"}, {Dlg.WrkGrd.Item("PntDes", 0).Value, Dlg.WrkGrd.Item("StoPnt", 1).Value})
        End Using
    End Sub

    ' A raw data file (the editor's own DRD layout) loads into the grid and names the caption; New empties both.
    <Fact>
    Public Sub PntAddTraverse_OpenRawDataThenNew()
        ' The layout is a header line, a row count, then one line per row. Each row has fields
        ' separated by "¦" in the same eighteen-column order that TrvRow uses.
        Dim DrdFil As String = TmpFils("loop.drd", "AlreMex RawData 1.0" & vbCrLf & "2" & vbCrLf &
                                       "True¦¦SP¦¦¦¦¦¦¦¦B4L¦5000¦100000¦20¦¦¦¦START" & vbCrLf &
                                       "True¦B4L¦TR¦AZ¦¦90¦¦25.5¦1.5¦1.5¦B4M¦¦¦¦¦¦¦LEG" & vbCrLf) & "loop.drd"
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            ' This is the title of the editor's open dialog, which Answering fills with the file.
            Answering("Select Data Source", DrdFil, Sub() Dlg.TbrOpn.PerformClick())
            Assert.Equal({"B4L", "B4M"}, GrdCol(Dlg.WrkGrd, "StoPnt"))
            ' Loading turns the slope distance into the Double 25.5, not text.
            Assert.Equal(25.5, Dlg.WrkGrd.Item("SlpDis", 1).Value)
            Assert.EndsWith("[" & DrdFil & "]", Dlg.Text)
            Dlg.CalCrd.PerformClick()
            ' From B4L at E 100000, a slope distance of 25.5 at azimuth 90 with equal HI and HR of
            ' 1.5 gives E 100025.5.
            Assert.Equal(100025.5, CDbl(Dlg.WrkGrd.Item("RawEas", 1).Value), 6)
            Dlg.TbrNew.PerformClick()
            Assert.Empty(GrdCol(Dlg.WrkGrd, "StoPnt"))
            Assert.DoesNotContain("[", Dlg.Text)
        End Using
    End Sub

#End Region

#Region "Auto draw"

    ' One control row: code, connect, close, layer.
    Private Shared Sub AdcRow(ByVal Dlg As TorneTix.PntAutoDraw, ByVal ColCod As String, Optional ByVal ColLay As String = "0")
        ' Rows.Add() with no values returns the index of the new empty row, which the loop then
        ' fills by column name.
        Dim RowIdx As Integer = Dlg.WrkGrd.Rows.Add()
        ' Each entry is "column|value", split at the bar. The description is the code in lower
        ' case.
        For Each ColVal In {"ColCod|" & ColCod, "ColScl|1", "ColDrw|2DPoly", "ColCls|Open", "ColLay|" & ColLay, "ColCol|1", "ColLtp|Continuous", "ColDes|" & ColCod.ToLower}
            Dlg.WrkGrd(ColVal.Split("|"c)(0), RowIdx).Value = ColVal.Split("|"c)(1)
        Next
    End Sub

    ' The picked inserts form the temporary group, which then is the one drawn from.
    <Fact>
    Public Sub PntAutoDraw_GrpTmpGroupsPickedPointsForDrawing()
        ' All three points carry the code B4W, but only the first two are picked later.
        Dim PntIds = AddPnts("", New Object() {"B4P1", 101000.0, 0.0, 5.0, "B4W"}, New Object() {"B4P2", 101010.0, 0.0, 5.0, "B4W"},
                             New Object() {"B4P3", 101010.0, 10.0, 5.0, "B4W"})
        ' This snapshot lets the check after the dialog closes find only the polyline this test
        ' draws.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Using Dlg As New TorneTix.PntAutoDraw
            Dlg.Show()
            Dlg.OptGrp.Checked = True : Dlg.PrcMth.Text = "Generic Connect" : Dlg.DelOld.Checked = False
            ' The selection prompt is answered with the handles of the first two points, separated
            ' by a space.
            RunJob(Sub() Dlg.GrpTmp.PerformClick(), PntIds(0).Handle.ToString() & " " & PntIds(1).Handle.ToString())
            Assert.Equal("TempPointGroup", Dlg.GrpLst.Text)
            Assert.True(Dlg.Visible)
            ' The control grid is replaced by a single row, so B4W is drawn on layer B4WIRE.
            Dlg.WrkGrd.Rows.Clear()
            AdcRow(Dlg, "B4W", "B4WIRE")
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPln = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not OldIds.Contains(p.ObjectId))
        Assert.Equal("B4WIRE", NewPln.Layer)
        ' B4P3 at (101010, 10) was not picked. The polyline therefore runs only from B4P1 to B4P2
        ' and has two vertices.
        Assert.Equal({New Point2d(101000, 0), New Point2d(101010, 0)}, {NewPln.GetPoint2dAt(0), NewPln.GetPoint2dAt(NewPln.NumberOfVertices - 1)})
        Assert.Equal(2, NewPln.NumberOfVertices)
    End Sub

    <Fact>
    Public Sub PntAutoDraw_SvySelNamesCoordinateFile()
        Dim CsvFil As String = TmpFils("pts.csv", "B4Q1,0,101100,5,B4X" & vbCrLf) & "pts.csv"
        Using Dlg As New TorneTix.PntAutoDraw
            Dlg.Show()
            Dlg.OptFil.Checked = True
            Answering("Select Coordinate File", CsvFil, Sub() Dlg.SvySel.PerformClick())
            Assert.Equal(CsvFil, Dlg.SvyFil.Text)
            Dlg.GrpLst.Text = "" : Dlg.PrcMth.Text = ""
        End Using
    End Sub

    ' A control file (AlreMex ADC layout, "Feature" read as 2DPoly) loads into the grid and names AdcFil; New empties the grid.
    <Fact>
    Public Sub PntAutoDraw_OpenControlFileThenNew()
        ' The ADC layout is a header, a count, a column caption line, then rows with fields
        ' separated by "¦". Y or N in the first field sets the tick.
        Dim AdcFil As String = TmpFils("b4.adc", "AlreMex ADC 1.0" & vbCrLf & "2" & vbCrLf & "*¦Code¦Symbol¦Scale¦Connect¦Close¦-¦Layer¦Color¦Linetype¦Description" & vbCrLf &
                                       "Y¦FNC¦¦1¦Feature¦Close¦N¦B4FNC¦1¦Continuous¦Fence" & vbCrLf & "N¦TRE¦TREE¦2¦(None)¦Open¦Y¦B4TRE¦3¦Continuous¦Tree" & vbCrLf) & "b4.adc"
        Using Dlg As New TorneTix.PntAutoDraw
            Dlg.Show()
            Answering("Select Data File", AdcFil, Sub() Dlg.TbrOpn.PerformClick())
            Assert.Equal(AdcFil, Dlg.AdcFil.Text)
            Assert.Equal({"FNC", "TRE"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            Assert.Equal({"2DPoly", "(None)"}, GrdCol(Dlg.WrkGrd, "ColDrw"))
            ' The first field of each row, Y or N, becomes the ColTog tick.
            Assert.Equal({True, False}, {Dlg.WrkGrd("ColTog", 0).Value, Dlg.WrkGrd("ColTog", 1).Value})
            Dlg.TbrNew.PerformClick()
            Assert.Empty(GrdCol(Dlg.WrkGrd, "ColCod"))
            Dlg.AdcFil.Text = "" : Dlg.GrpLst.Text = "" : Dlg.PrcMth.Text = ""
        End Using
    End Sub

    <Fact>
    Public Sub PntAutoDraw_RowButtonsAddSortTickInsertMoveDelete()
        Using Dlg As New TorneTix.PntAutoDraw
            Dlg.Show()
            Dlg.TbrNew.PerformClick()
            For Each ColCod In {"C", "A", "B"}
                Dlg.TbrAdd.PerformClick()
                ' Rows.Count - 2 skips the placeholder new row, addressing the row TbrAdd just
                ' appended above it.
                Dlg.WrkGrd("ColCod", Dlg.WrkGrd.Rows.Count - 2).Value = ColCod
            Next
            ' Rows added this way default to 2DPoly.
            Assert.Equal({"2DPoly", "2DPoly", "2DPoly"}, GrdCol(Dlg.WrkGrd, "ColDrw"))
            Dlg.TbrSrt.PerformClick()
            Assert.Equal({"A", "B", "C"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            Dlg.TbrNon.PerformClick()
            ' GrdCol reads cells with CStr, so the ticks come back as "True" and "False".
            Assert.Equal({"False", "False", "False"}, GrdCol(Dlg.WrkGrd, "ColTog"))
            Dlg.TbrAll.PerformClick()
            Assert.Equal({"True", "True", "True"}, GrdCol(Dlg.WrkGrd, "ColTog"))
            PikCel(Dlg.WrkGrd, "ColCod", 1)
            Dlg.TbrIns.PerformClick()
            Assert.Equal({"A", Nothing, "B", "C"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            ' Delete removes the blank row, since insert left it current.
            Dlg.TbrDel.PerformClick()
            Assert.Equal({"A", "B", "C"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            PikCel(Dlg.WrkGrd, "ColCod", 2)
            Dlg.TbrMup.PerformClick()
            Assert.Equal({"A", "C", "B"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            Dlg.TbrMdn.PerformClick()
            Assert.Equal({"A", "B", "C"}, GrdCol(Dlg.WrkGrd, "ColCod"))
            PikCel(Dlg.WrkGrd, "ColCod", 0)
            ' The cut "A" is later pasted into the description cell of row 2.
            Dlg.TbrCut.PerformClick()
            Assert.Null(Dlg.WrkGrd("ColCod", 0).Value)
            PikCel(Dlg.WrkGrd, "ColDes", 2)
            Dlg.TbrPst.PerformClick()
            Assert.Equal("A", Dlg.WrkGrd("ColDes", 2).Value)
            Dlg.GrpLst.Text = "" : Dlg.PrcMth.Text = ""
        End Using
    End Sub

#End Region

End Class
