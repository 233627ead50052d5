Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The contour, shapefile read, parcel, figure and parcel report, symbol manager and extended data jobs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class ContourShapeAndReportJobTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds a polyline through the points (closed when asked), at the elevation; returns its handle text.
    Private Shared Function AddPln(ByVal ElvVal As Double, ByVal IsClo As Boolean, ByVal ParamArray PntArr() As Point2d) As String
        ' The block table is opened only for reading to look up model space, while model space
        ' itself must be open for writing before AppendEntity.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim NewPln As New Polyline
            ' Vertices go in at indexes 0, 1, 2 and so on, so each lands after the one before;
            ' zero bulge and widths give straight segments.
            For PntIdx As Integer = 0 To PntArr.Length - 1
                NewPln.AddVertexAt(PntIdx, PntArr(PntIdx), 0, 0, 0)
            Next
            ' Elevation applies to the whole polyline, so every vertex sits at ElvVal; the contour
            ' tests read it back as the polyline's height.
            NewPln.Closed = IsClo : NewPln.Elevation = ElvVal
            MdlSpc.AppendEntity(NewPln)
            ' Registers the new polyline with the transaction so the commit finalises it along
            ' with the model space change.
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            ' The handle text is what the selection prompts in the tests are answered with, and
            ' what ObjMix2Oid turns back into an id.
            Return NewPln.Handle.ToString()
        End Using
    End Function

    ' Writes a shapefile of the type through the plug-in's ShapeFile: one field, one record per ring.
    Private Shared Function WriteShape(ByVal ShpTyp As TorneTix.ShapeSupport.ShapeType, ByVal FldNam As String, ByVal RecLst As List(Of KeyValuePair(Of String, Point3d()))) As String
        ' A folder of its own keeps the file dialog's listing short.
        Dim ShpPth As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "TorneTixShapeRead")).FullName, "Shp" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".shp")
        ' The calls run in this order: Create, then AddField, then WritePoints followed by
        ' WriteData for each record, so geometry and attribute rows stay paired one to one.
        Using ShpFil As New TorneTix.ShapeFile
            ShpFil.Create(ShpPth, ShpTyp)
            ' A character field ("C") 16 wide holds each record's key text.
            ShpFil.AddField(FldNam, "C", 16)
            For Each RecVal In RecLst
                ' Each record gets a single part: the ring's points wrapped in a one-element list
                ' of lists.
                ShpFil.WritePoints(New List(Of List(Of Point3d)) From {RecVal.Value.ToList()})
                ShpFil.WriteData(New Dictionary(Of String, String) From {{FldNam, RecVal.Key}})
            Next
        End Using
        ' The path is returned only after the ShapeFile has been disposed at End Using.
        Return ShpPth
    End Function

    <Fact>
    Public Sub PlcIntermediate_ErasesOnlyPolylinesOffTheMajorInterval()
        ' Elevation 20.0004 is 0.0004 off a multiple of the major interval 10, while 25 leaves a
        ' remainder of 5; the test expects the first kept and the second erased, so a tiny
        ' remainder counts as on the interval.
        Dim KepHnd As String = AddPln(20.0004, False, New Point2d(30000, 0), New Point2d(30010, 0))
        Dim DelHnd As String = AddPln(25, False, New Point2d(30000, 5), New Point2d(30010, 5))
        Using Dlg As New TorneTix.PlcIntermediate
            Dlg.Show()
            Dlg.MajInt.Text = "10"
            ' Both handles, space separated on one line, answer the polyline selection that SelPol
            ' starts; the reader must be set before the click.
            Console.SetIn(New IO.StringReader(KepHnd & " " & DelHnd & vbLf))
            Dlg.SelPol.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        ' IsErased is read straight from the id, so no transaction is needed for the check.
        Assert.False(TorneTix.SupExtObjectId.ObjMix2Oid(KepHnd).IsErased)
        Assert.True(TorneTix.SupExtObjectId.ObjMix2Oid(DelHnd).IsErased)
    End Sub

    ' A zero interval gives no remainder to test, so nothing is erased.
    <Fact>
    Public Sub PlcIntermediate_ZeroIntervalErasesNothing()
        Dim KepHnd As String = AddPln(25, False, New Point2d(30020, 0), New Point2d(30030, 0))
        Using Dlg As New TorneTix.PlcIntermediate
            Dlg.Show()
            Dlg.MajInt.Text = "0"
            Console.SetIn(New IO.StringReader(KepHnd & vbLf))
            Dlg.SelPol.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Assert.False(TorneTix.SupExtObjectId.ObjMix2Oid(KepHnd).IsErased)
    End Sub

    <Fact>
    Public Sub PlcShapeRead_ContoursGetTheirElevationAndMajorOrMinorLayer()
        ' Two open two-point rings whose ELEV text is 1500 and 1550; they become the two contours
        ' the test looks for.
        Dim ShpPth As String = WriteShape(TorneTix.ShapeSupport.ShapeType.Polygon, "ELEV", New List(Of KeyValuePair(Of String, Point3d())) From {
            New KeyValuePair(Of String, Point3d())("1500", {New Point3d(31000, 0, 0), New Point3d(31010, 0, 0)}),
            New KeyValuePair(Of String, Point3d())("1550", {New Point3d(31000, 5, 0), New Point3d(31010, 5, 0)})})
        ' ShapeFile writes no polyline type: its polygon records have the polyline layout, so type 5 becomes 3.
        Dim ShpByt As Byte() = IO.File.ReadAllBytes(ShpPth)
        ' Byte 32 of the 100-byte shapefile header holds the file's shape type as a little-endian
        ' integer; only its low byte changes, since both 5 and 3 fit in it.
        ShpByt(32) = 3
        ' Records start right after the 100-byte header.
        Dim RecPos As Integer = 100
        While RecPos < ShpByt.Length
            ' Each record's shape type is the first field of its content, 8 bytes past the start
            ' of its record header.
            ShpByt(RecPos + 8) = 3
            ' The record header's second big-endian integer is the content length in 16-bit words;
            ' only its low two bytes are read, so each record must stay under 65536 words. A
            ' length of 40 words moves the cursor 8 + 2 × 40 = 88 bytes to the next record.
            RecPos += 8 + 2 * ((CInt(ShpByt(RecPos + 6)) << 8) Or ShpByt(RecPos + 7))
        End While
        ' The patched bytes are written back over the .shp before the dialog reads it.
        IO.File.WriteAllBytes(ShpPth, ShpByt)
        Dim NewPln As List(Of Polyline) = Nothing
        Using Dlg As New TorneTix.PlcShapeRead
            Dlg.Show()
            ' ShpPth is given as the answer to the "Select Shape File" dialog raised by the ShpSel
            ' click.
            Answering("Select Shape File", ShpPth, Sub() Dlg.ShpSel.PerformClick())
            ' Once the file is read, ElvLst shows the text field's name in angle brackets.
            Assert.Equal("<ELEV>", Dlg.ElvLst.Text)
            ' With interval 100, 1500 is a whole multiple and is expected on the major layer,
            ' while 1550 leaves 50 and is expected on the minor one.
            Dlg.LayTog.Checked = True : Dlg.ConInt.Value = 100
            Dlg.MajLst.Text = "MJT-MAJ" : Dlg.MinLst.Text = "MJT-MIN"
            NewPln = Added(Of Polyline)(Sub() Dlg.Accept.PerformClick())
        End Using
        Assert.Equal(2, NewPln.Count)
        Assert.Equal("MJT-MAJ", NewPln.Single(Function(p) p.Elevation = 1500).Layer)
        Assert.Equal("MJT-MIN", NewPln.Single(Function(p) p.Elevation = 1550).Layer)
        ' Both records end at x = 31010, so the check holds whichever polyline comes first.
        Assert.Equal(31010.0, NewPln(0).EndPoint.X, 6)
    End Sub

    <Fact>
    Public Sub ParShapeRead_PolygonRecordBecomesANamedParcelWithItsLabel()
        ' A random six-character suffix keeps the parcel name unique across runs on the same
        ' drawing, since GetData finds parcels by name.
        Dim ParNam As String = "MJT" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
        ' Five points with the last equal to the first close a 20 × 10 rectangle whose area is 200
        ' and whose centre is (32010, 5).
        Dim ShpPth As String = WriteShape(TorneTix.ShapeSupport.ShapeType.Polygon, "NAME", New List(Of KeyValuePair(Of String, Point3d())) From {
            New KeyValuePair(Of String, Point3d())(ParNam, {New Point3d(32000, 0, 0), New Point3d(32000, 10, 0), New Point3d(32020, 10, 0), New Point3d(32020, 0, 0), New Point3d(32000, 0, 0)})})
        Dim NewMtx As List(Of MText) = Nothing
        Using Dlg As New TorneTix.ParShapeRead
            Dlg.Show()
            Answering("Select Shape File", ShpPth, Sub() Dlg.ShpSel.PerformClick())
            Assert.True(Dlg.Accept.Enabled)
            Dlg.NamLst.Text = "NAME"
            NewMtx = Added(Of MText)(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim ParInf As TorneTix.Parcels.ParcelInfo
        ' GetData is called inside a transaction that is disposed without a commit, as it only
        ' reads.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ParInf = TorneTix.Parcels.GetData(ParNam)
        End Using
        Assert.True(ParInf.ValPar)
        Assert.Equal(200.0, ParInf.AreVal, 6)
        Dim LabMtx = NewMtx.Single()
        ' The label text must begin with the parcel name; anything after it is not checked.
        Assert.StartsWith(ParNam, LabMtx.Contents)
        ' The label sits at the rectangle's centre: 32000 + 20 / 2 and 0 + 10 / 2.
        Assert.Equal(32010.0, LabMtx.Location.X, 6) : Assert.Equal(5.0, LabMtx.Location.Y, 6)
    End Sub

    <Fact>
    Public Sub ParManager_AutoNumberedPolylineBecomesAPaddedParcelWithLabel()
        ' A closed 10 × 10 square whose centre x is 33005.
        Dim PlnHnd As String = AddPln(0, True, New Point2d(33000, 0), New Point2d(33000, 10), New Point2d(33010, 10), New Point2d(33010, 0))
        ' The trailing hyphen belongs to the prefix, so the padded number follows straight after
        ' it.
        Dim ParPre As String = "MJT" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper() & "-"
        Dim NewMtx As List(Of MText) = Nothing
        Using Dlg As New TorneTix.ParManager
            Dlg.Show()
            Console.SetIn(New IO.StringReader(PlnHnd & vbLf))
            Dlg.PlnSel.PerformClick()
            ' Numbering starts at 7 and padding makes it four digits, so the new parcel is named
            ' ParPre & "0007".
            Dlg.PlnNum.Checked = True : Dlg.PlnPad.Checked = True : Dlg.PlnLbl.Checked = True
            Dlg.PlnBeg.Text = "7" : Dlg.PlnPre.Text = ParPre
            NewMtx = Added(Of MText)(Sub() Dlg.PlnPrc.PerformClick())
            ' The grid row is found by its name in column 0; Single fails if the name appears
            ' twice or not at all.
            Dim ParRow = Dlg.ParGrd.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = ParPre & "0007")
            Assert.Equal("2", CStr(ParRow.Cells(1).Value))
        End Using
        Assert.Equal(ParPre & "0007", NewMtx.Single().Contents)
        Assert.Equal(33005.0, NewMtx.Single().Location.X, 6)
    End Sub

    ' The report page the dialog's browser holds.
    Private Shared Function RepDoc(ByVal WebWin As WebBrowser) As String
        ' GetDocument is a non-public shared method, reached by reflection and invoked with no
        ' target; its result is returned as the page text.
        Return GetType(TorneTix.SupExtWebReport).GetMethod("GetDocument", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {WebWin})
    End Function

    <Fact>
    Public Sub FigSumReport_PickedFigureRowGivesItsAreaAndLength()
        ' A 20 × 10 rectangle: area 200 and perimeter 60, the numbers looked for in its report
        ' row.
        Dim FigHnd As String = AddPln(0, True, New Point2d(34000, 0), New Point2d(34000, 10), New Point2d(34020, 10), New Point2d(34020, 0))
        ' A 3D figure ending on its start, not flagged closed: sides of 2, 0, -1 and -10 % (no zero-length fifth side).
        Dim CloHnd As String = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(34100, 0, 10), New Point3d(34200, 0, 12), New Point3d(34200, 10, 12), New Point3d(34100, 10, 11), New Point3d(34100, 0, 10)}), False))
        Using Dlg As New TorneTix.FigSumReport
            Dlg.Show()
            Console.SetIn(New IO.StringReader(FigHnd & " " & CloHnd & vbLf))
            Dlg.FigSel.PerformClick()
            ' The selection keeps the order the handles were typed in, the rectangle first.
            Assert.Equal({FigHnd, CloHnd}, Dlg.FigLst.SelectedItems.Cast(Of String).ToArray)
            Dlg.RepGen.PerformClick()
            ' The page is cut at each "<tr" so every piece is one table row; pieces that also
            ' contain "Date" are dropped, leaving the figure's data row.
            Dim RowLst = RepDoc(Dlg.WebWin).Split({"<tr"}, StringSplitOptions.None).Where(Function(r) r.Contains(FigHnd) AndAlso Not r.Contains("Date")).ToList
            Assert.Single(RowLst)
            ' Only the leading digits "200." and "60." are matched, so any number of decimals
            ' passes.
            Assert.Contains("200.", RowLst(0)) : Assert.Contains("60.", RowLst(0))
            ' Average grade over its four sides: (2 + 0 - 1 - 10) / 4.
            Assert.Contains(RepDoc(Dlg.WebWin).Split({"<tr"}, StringSplitOptions.None), Function(r) r.Contains("&nbsp;" & CloHnd & "&nbsp;") AndAlso r.Contains("&nbsp;-2.250&nbsp;"))
        End Using
    End Sub

    ' FigDetRep on a figure ending on its start, not flagged closed: four legs, the start listed once more at the end.
    <Fact>
    Public Sub FigDetReport_FigureEndingOnItsStartHasNoZeroLengthLeg()
        ' Five points with the fifth repeating the first, forming four legs, and the polyline not
        ' flagged closed.
        Dim FigHnd As String = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(34310, 10, 10), New Point3d(34410, 10, 12), New Point3d(34410, 20, 12), New Point3d(34310, 20, 11), New Point3d(34310, 10, 10)}), False))
        Using Dlg As New TorneTix.FigDetReport
            Dlg.Show()
            ' Mono's browser has no engine, so IsBusy never clears by itself after the report is written.
            GetType(Windows.Forms.WebBrowserBase).GetField("documentReady", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Dlg.WebWin, True)
            Console.SetIn(New IO.StringReader(FigHnd & vbLf))
            Dlg.FigSel.PerformClick()
            ' FigDat is a private instance field, read by reflection and cast to the vertex list
            ' the report is built from.
            Dim FigDat = CType(GetType(TorneTix.FigDetReport).GetField("FigDat", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dlg), List(Of TorneTix.Vertex3d))
            ' Five entries: the four corners plus the start repeated at the end.
            Assert.Equal(5, FigDat.Count)
            ' Each entry is compared with the one before it; equal neighbours would mean a
            ' zero-length leg.
            Assert.DoesNotContain(Enumerable.Range(1, FigDat.Count - 1), Function(i) FigDat(i).Point = FigDat(i - 1).Point)
        End Using
    End Sub

    <Fact>
    Public Sub ParSumReport_ParcelRowGivesItsAreaAndPerimeter()
        ' A closed 30 × 10 rectangle: area 300 and perimeter 80.
        Dim PlnHnd As String = AddPln(0, True, New Point2d(35000, 0), New Point2d(35000, 10), New Point2d(35030, 10), New Point2d(35030, 0))
        Dim ParNam As String = "MJT" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
        ' The parcel is created and given the polyline inside a committed transaction, so the
        ' report can find it afterwards.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Parcels.AddByName(ParNam, "LOT")
            TorneTix.Parcels.ObjectAdd(ParNam, TorneTix.SupExtObjectId.ObjMix2Oid(PlnHnd))
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ParSumReport
            Dlg.Show()
            Dlg.ParNon.PerformClick()
            ' The parcel is picked by name in ParLst before the report is generated.
            Dlg.ParLst.SelectedItem = ParNam
            Dlg.ParGen.PerformClick()
            Dim RowLst = RepDoc(Dlg.WebWin).Split({"<tr"}, StringSplitOptions.None).Where(Function(r) r.Contains(ParNam)).ToList
            Assert.Single(RowLst)
            ' LOT is the description given to AddByName, expected in the same row as the area and
            ' perimeter.
            Assert.Contains("300.", RowLst(0)) : Assert.Contains("80.", RowLst(0)) : Assert.Contains("LOT", RowLst(0))
        End Using
    End Sub

    ' The symbol folder of the settings (as the user picks it): the shipped symbols are listed by
    ' name, and the information button opens on the picked one.
    <Fact>
    Public Sub GenSymMan_SymbolFolderListsItsDrawingsByName()
        ' The folder is written to the settings before the panel is created, so the panel lists
        ' that folder when it loads.
        Dim SymFol As String = TorneTix.MapDefault.GenSymFol
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "GenSymMan", "SymFol", SymFol)
        Dim InfTtl As String = ""
        ' The Finally puts an empty folder value back so later runs do not inherit this one.
        Try
            ' The panel is hosted in a plain form so it has a window; the timer ticks every 250
            ' ms.
            Using Frm As New Form, Pnl As New TorneTix.GenSymMan, InfTmr As New Windows.Forms.Timer With {.Interval = 250}
                Frm.Controls.Add(Pnl) : Frm.Show()
                ' FolLst has a single entry, Survey; the drawing names in column 1 are sorted here
                ' so the grid's order does not matter.
                Assert.Equal({"Survey"}, Pnl.FolLst.Items.Cast(Of String).ToArray)
                Assert.Equal({"Manhole", "Tree"}, Enumerable.Range(0, Pnl.FilGrd.RowCount).Select(Function(r) CStr(Pnl.FilGrd.Item(1, r).Value)).OrderBy(Function(n) n))
                ' A cell's Tag carries the full path of its drawing file, which must exist on
                ' disk.
                Assert.True(IO.File.Exists(CStr(Pnl.FilGrd.Item(1, 0).Tag)))
                AddHandler InfTmr.Tick, Sub(s, e)
                                            ' ToArray copies the matching forms first, because
                                            ' closing one changes OpenForms while it is being
                                            ' enumerated.
                                            For Each InfFrm In Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = "Drawing Properties").ToArray()
                                                InfTtl = InfFrm.Text : InfFrm.Close()
                                            Next
                                        End Sub
                ' Started before the click, the timer keeps ticking while the properties window is
                ' open, closing it and recording its title.
                InfTmr.Start()
                Pnl.FilGrd.CurrentCell = Pnl.FilGrd.Item(1, 0)
                Pnl.SymInf.PerformClick()
            End Using
            ' Only the timer records the title, so an empty value means no properties window ever
            ' opened.
            Assert.Equal("Drawing Properties", InfTtl)
        Finally
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "GenSymMan", "SymFol", "")
        End Try
    End Sub

    <Fact>
    Public Sub ExtDataEdit_ImpliedSelectionShowsItsExtendedDataFields()
        ' An open two-point polyline created only to carry the extended data.
        Dim EntOid As ObjectId = TorneTix.SupExtObjectId.ObjMix2Oid(AddPln(0, False, New Point2d(36000, 0), New Point2d(36010, 0)))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim XdtDic As New Dictionary(Of String, String) From {{"Owner", "Smith"}, {"Lot", "12"}}
            ' SetExtended reports success; the two pairs go in under DSMW_XDATA and are committed
            ' before the palette reads them.
            Assert.True(TorneTix.SupExtEntity.SetExtended(Trn.GetObject(EntOid, OpenMode.ForWrite), XdtDic, "DSMW_XDATA"))
            Trn.Commit()
        End Using
        Dim ActEdt = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        ' The palette never unhooks ImpliedSelectionChanged, so it stays undisposed for later selections.
        Dim Pnl As New TorneTix.ExtDataEdit
        Using Frm As New Form
            Frm.Controls.Add(Pnl) : Frm.Show()
            Try
                ' Setting the pick-first selection raises the palette's handler, which fills the
                ' grid without any click.
                ActEdt.SetImpliedSelection({EntOid})
                Dim RowLst = Pnl.WrkGrd.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value & "=" & r.Cells(1).Value).ToList()
                ' The rows are expected in the order the pairs were added: Owner, then Lot.
                Assert.Equal({"Owner=Smith", "Lot=12"}, RowLst)
                Assert.Equal("(1) Objects Selected", Pnl.StaLab.Text)
            Finally
                ' A command's end would drop the pick-first selection.
                ActEdt.SetImpliedSelection({})
                ' The panel is taken off the form so disposing the form does not dispose it too.
                Frm.Controls.Remove(Pnl)
            End Try
        End Using
    End Sub

End Class
