Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Jobs that load the block files shipped beside the plug-in, and jobs that read drawings the host saved, run behind their licence checks.</summary>
Public Class BlockFileTests

    ' The text of each attribute of an insert, by tag.
    Private Shared Function AtrTxt(ByVal BlkRef As BlockReference) As Dictionary(Of String, String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.SupExtBlockRef.GetAttributes(BlkRef)
        End Using
    End Function

    ' PntIntDis: the point symbol loads from the points folder; the new point shows its number,
    ' description and elevation (the symbol's field on the insert's Z) on the current layer.
    <Fact>
    Public Sub PntIsectDisDis_PostsThePointWithTheShippedSymbol()
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(AddressOf TorneTix.PntCmdUtils.IsectDisDis, "0,0", "10", "10,0", "10", "5,5", "12", "TREE")
        Dim NewRef = Db.StubObjects().OfType(Of BlockReference).Where(Function(b) Not OldIds.Contains(b.ObjectId) AndAlso Not b.IsErased).Single()
        Assert.Equal(TorneTix.MapDefault.PntSymNam, NewRef.Name)
        Assert.Equal(5.0, NewRef.Position.X, 6) : Assert.Equal(Math.Sqrt(75), NewRef.Position.Y, 6)
        Dim AtrDic = AtrTxt(NewRef)
        Assert.True(IsNumeric(AtrDic("POINT")))
        Assert.Equal("TREE", AtrDic("DESCRIPTION"))
        Assert.Equal("12.000", AtrDic("ELEVATION"))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(CType(Db.Clayer.GetObject(OpenMode.ForRead), LayerTableRecord).Name, NewRef.Layer)
        End Using
    End Sub

    ' LabLinTbl: a tagged line goes into the line table, which comes from the data folder's table block.
    <Fact>
    Public Sub LabLinTbl_TableFromTheShippedBlockListsTheTaggedLine()
        Dim LinHnd = AddEnt(New Line(New Point3d(46000, 0, 0), New Point3d(46010, 0, 0)))
        Dim TagRef = NewEnts(Of BlockReference)(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Add", LinHnd, "").Single()
        Dim TagTxt = AtrTxt(TagRef)("TAGATT")
        ' The table fills the rows of the tags in view, as the user sees them.
        TorneTix.SupExtEditor.ZoomWindow(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor, New Point3d(46000, -5, 0), New Point3d(46010, 5, 0), 1.5)
        ' (The block's own table stays in its definition; the one in the drawing carries the LT1 code.)
        Dim NewTbl = NewEnts(Of Table)(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Table", "46000,-20").Single(Function(t) t.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing)
        Assert.Equal("LT1", CStr(NewTbl.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value))
        Assert.Equal({"LINE", "BEARING", "DISTANCE"}, Enumerable.Range(0, NewTbl.Columns.Count).Select(Function(c) NewTbl.Cells(1, c).TextString))
        Dim TagRow = Enumerable.Range(2, NewTbl.Rows.Count - 2).Single(Function(r) NewTbl.Cells(r, 0).TextString = TagTxt)
        Assert.Equal("10.0000", NewTbl.Cells(TagRow, 2).TextString)
    End Sub

    ' The host's drawing saved with SaveAs, without a coordinate system: PntFilHar harvests its
    ' points, to CSV and, in the UTM system named in the dialog, to KML in lat/long; PrjDwgHar
    ' lists it with its extents and properties, frames it where it lies in a UTM drawing and, saved
    ' again with that system, lists it in KML.
    <Fact>
    Public Sub SavedDrawing_PointsHarvestedAndDrawingListed()
        AddPnts("", New Object() {"H9SAV", 47000.0, 500.0, 7.5, "HARVEST ME"})
        Dim TmpFol = IO.Path.Combine(IO.Path.GetTempPath(), "H9BFT" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(TmpFol)
        Dim DwgPth = IO.Path.Combine(TmpFol, "Saved.dwg"), OldNam = Db.Filename
        Try
            ' (A system set by an earlier job is taken out for the save.)
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                Dim NodDic As DBDictionary = Trn.GetObject(Db.NamedObjectsDictionaryId, OpenMode.ForRead)
                If NodDic.Contains("MapWorks") Then CType(Trn.GetObject(NodDic.GetAt("MapWorks"), OpenMode.ForWrite), DBDictionary).Remove("ProjCode")
                Trn.Commit()
            End Using
            ' A custom property named as a standard one gives way to it.
            Db.SummaryInfo.CustomProperties("Author") = "H9 Custom" : Db.SummaryInfo.CustomProperties("Client") = "H9 Client"
            Db.SaveAs(DwgPth, DwgVersion.Current)
            Db.Filename = OldNam
            RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
            ' A corrupt drawing listed first is skipped and each harvest goes on.
            Dim BadPth = IO.Path.Combine(TmpFol, "Bad.dwg") : IO.File.WriteAllText(BadPth, "corrupt")
            Using Dlg As New TorneTix.PntFileHarvest
                Dlg.Show()
                Dlg.SrcTab.SelectedIndex = 1 : Dlg.FilLst.Items.Add(BadPth) : Dlg.FilLst.Items.Add(DwgPth)
                Dlg.TarCsv.Checked = True : Dlg.TarRun.Checked = False : Dlg.TarFil.Text = IO.Path.Combine(TmpFol, "Points.csv")
                Dlg.Accept.PerformClick()
            End Using
            Assert.Contains(IO.File.ReadAllLines(IO.Path.Combine(TmpFol, "Points.csv")), Function(l) l.StartsWith("H9SAV,500,47000,7.5,HARVEST ME"))
            Using Dlg As New TorneTix.PntFileHarvest
                Dlg.Show()
                Dlg.SrcTab.SelectedIndex = 1 : Dlg.FilLst.Items.Add(DwgPth)
                Dlg.TarKml.Checked = True : Dlg.TarRun.Checked = False : Dlg.TarSys.Text = "UTM84-33N" : Dlg.TarFil.Text = IO.Path.Combine(TmpFol, "Points.kml")
                Dlg.Accept.PerformClick()
            End Using
            ' E 47000, N 500 in UTM zone 33N lies at 10.932447 E, 0.004512 N (KML: longitude first).
            Dim KmlTxt = IO.File.ReadAllText(IO.Path.Combine(TmpFol, "Points.kml"))
            Dim KmlCrd = KmlTxt.Substring(KmlTxt.IndexOf("<coordinates>", KmlTxt.IndexOf("<name>H9SAV</name>")) + 13).Split("<"c)(0).Trim().Split(","c)
            Assert.Equal(10.932447, CDbl(KmlCrd(0)), 6) : Assert.Equal(0.004512, CDbl(KmlCrd(1)), 6)
            Using Dlg As New TorneTix.PrjDwgHarvest
                Dlg.Show()
                Dlg.OptFil.Checked = True : Dlg.FilLst.Items.Add(BadPth) : Dlg.FilLst.Items.Add(DwgPth)
                Dlg.TarCsv.Checked = True : Dlg.TarRun.Checked = False : Dlg.TarFil.Text = IO.Path.Combine(TmpFol, "Drawings.csv")
                Dlg.Accept.PerformClick()
            End Using
            Dim DwgRow = IO.File.ReadAllLines(IO.Path.Combine(TmpFol, "Drawings.csv"))(1)
            Assert.StartsWith("""" & DwgPth & """,""""", DwgRow)
            ' Its extents (MaxNor, MaxEas) take in the harvested point.
            Assert.True(CDbl(DwgRow.Split(","c)(5)) >= 500 AndAlso CDbl(DwgRow.Split(","c)(6)) >= 47000, DwgRow)
            Assert.Contains(",Title: Subject: Author: ", DwgRow)
            Assert.Contains(" Client:H9 Client ", DwgRow)
            Dim FrmPly = Added(Of Polyline)(Sub()
                                                Using Dlg As New TorneTix.PrjDwgHarvest
                                                    Dlg.Show()
                                                    Dlg.OptFil.Checked = True : Dlg.FilLst.Items.Add(DwgPth)
                                                    Dlg.TarDwg.Checked = True
                                                    Dlg.Accept.PerformClick()
                                                End Using
                                            End Sub).Single()
            Assert.Equal(CDbl(DwgRow.Split(","c)(6)), FrmPly.GetPoint2dAt(2).X, 6) : Assert.Equal(CDbl(DwgRow.Split(","c)(5)), FrmPly.GetPoint2dAt(2).Y, 6)
            ' Saved again with its system, under a name holding an ampersand, it is listed in KML that parses.
            Dim AmpPth = IO.Path.Combine(TmpFol, "Saved & Framed.dwg")
            Db.SaveAs(AmpPth, DwgVersion.Current) : Db.Filename = OldNam
            Using Dlg As New TorneTix.PrjDwgHarvest
                Dlg.Show()
                Dlg.OptFil.Checked = True : Dlg.FilLst.Items.Add(AmpPth)
                Dlg.TarKml.Checked = True : Dlg.TarRun.Checked = False : Dlg.TarFil.Text = IO.Path.Combine(TmpFol, "Drawings.kml")
                Dlg.Accept.PerformClick()
            End Using
            Dim KmlDoc As New Xml.XmlDocument : KmlDoc.Load(IO.Path.Combine(TmpFol, "Drawings.kml"))
            Assert.Equal(1, KmlDoc.GetElementsByTagName("Polygon").Count)
        Finally
            Db.SummaryInfo.CustomProperties.Clear()
            IO.Directory.Delete(TmpFol, True)
        End Try
    End Sub

    ' AliStation: a curve's PI gets the data folder's station-offset mark (its station and external
    ' distance), 41.42 off the 90 degree arc of radius 100; the alignment ends on the curve, where
    ' EP holds the station of the PT.
    <Fact>
    Public Sub AliStation_PiMarkFromTheShippedOffsetBlock()
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(48000, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(48100, 0, 0), Math.Tan(Math.PI / 8)), New TorneTix.Vertex3d(New Point3d(48200, 100, 0), 0)}
        TorneTix.Alignments.CreateFromPoly(VtxLst, "H9PIP", 0)
        Dim NewRef As List(Of BlockReference) = Nothing
        Using Dlg As New TorneTix.AliStation
            Dlg.Show()
            Dlg.AliLst.Text = "H9PIP"
            Dlg.CenAli.Checked = True : Dlg.MajInt.Text = "100" : Dlg.MinInt.Text = "50" : Dlg.DrwScl.Text = "1" : Dlg.LabPip.Checked = True : Dlg.LabBen.Checked = True : Dlg.LabPct.Checked = True
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim OfsRef = NewRef.Single(Function(b) b.Name = "AliStaOfs")
        Assert.Equal(48200.0, OfsRef.Position.X, 6) : Assert.Equal(0.0, OfsRef.Position.Y, 6)
        Assert.Equal("41.42", AtrTxt(OfsRef)("OFFSET"))
        Assert.Equal(3, NewRef.Where(Function(b) b.Name = "AliStaLin").Count) ' BP, PC, EP
        ' Each label shows its station once.
        Assert.All(NewRef.Where(Function(b) b.Name = "AliStaLin"), Sub(b) Assert.Single(AtrTxt(b).Values, Function(t) t.Length > 0))
        ' One major mark at the start station, which is on the interval; its tick crosses the alignment.
        Dim MajRef = NewRef.Single(Function(b) b.Name = "AliMajCen" AndAlso b.Position.X = 48000.0)
        Dim TicSet As New DBObjectCollection : MajRef.Explode(TicSet)
        Dim TicLin = TicSet.OfType(Of Line).Single()
        Assert.Equal(0.0, TicLin.EndPoint.X - TicLin.StartPoint.X, 6)
        ' The offset style's major tick (turned a half turn) crosses it too.
        Using Dlg As New TorneTix.AliStation
            Dlg.Show()
            Dlg.AliLst.Text = "H9PIP"
            Dlg.OfsPar.Checked = True : Dlg.MajInt.Text = "100" : Dlg.MinInt.Text = "50" : Dlg.DrwScl.Text = "1"
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        TicSet.Clear() : NewRef.Single(Function(b) b.Name = "AliMajOfs" AndAlso b.Position.X = 48000.0).Explode(TicSet)
        TicLin = TicSet.OfType(Of Line).Single()
        Assert.Equal(0.0, TicLin.EndPoint.X - TicLin.StartPoint.X, 6)
        ' A closed alignment whose closing segment, from its last vertex, is a 90 degree arc of
        ' radius 100: that arc's PI label sits at the arc's middle.
        VtxLst = New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(48400, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(48500, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(48500, 100, 0), Math.Tan(Math.PI / 8))}
        Dim CloOid = TorneTix.Alignments.CreateFromPoly(VtxLst, "H9PIC", 0).HorOid
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            CType(CloOid.GetObject(OpenMode.ForWrite), Polyline).Closed = True
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.AliStation
            Dlg.Show()
            Dlg.AliLst.Text = "H9PIC"
            Dlg.MajInt.Text = "100" : Dlg.MinInt.Text = "50" : Dlg.DrwScl.Text = "1" : Dlg.LabPis.Checked = True : Dlg.LabBen.Checked = False : Dlg.LabPct.Checked = False : Dlg.LabPip.Checked = False : Dlg.LabVtx.Checked = False
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim PiiRef = NewRef.Single(Function(b) b.Name = "AliStaLin")
        Assert.Equal(48500 - 100 / Math.Sqrt(2), PiiRef.Position.X, 6) : Assert.Equal(100 / Math.Sqrt(2), PiiRef.Position.Y, 6)
    End Sub

End Class
