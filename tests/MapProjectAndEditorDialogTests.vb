Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The alignment block, edge label and sample, draw order, borehole and strata editor, map import and publish, LandXML export, project and image dialogs and palettes the commands open, run behind their licence checks.</summary>
Public Class MapProjectAndEditorDialogTests

    ' The objects a job adds to the drawing.
    Private Shared Function Added(Of T)(ByVal JobAct As Action) As List(Of T)
        ' Taking the ids before the job runs means only objects the job creates and leaves
        ' unerased are returned, narrowed to type T; a job that adds two lines and one MText gives
        ' one item to Added(Of MText).
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(JobAct)
        Return Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId) AndAlso Not o.IsErased).OfType(Of T).ToList()
    End Function

    ' An alignment through the points (bulges after each point, 0 for none).
    Private Shared Function AddAlign(ByVal AliNam As String, ByVal BegSta As Double, ByVal ParamArray VtxArr() As Vertex3d) As ObjectId
        ' Only the HorOid of the created alignment is handed back; the tests afterwards pick the
        ' alignment in the dialogs by its name.
        Return TorneTix.Alignments.CreateFromPoly(VtxArr.ToList(), AliNam, BegSta).HorOid
    End Function

    ''' <summary>
    ''' Points sit at elevation 0. A bulge of 1 is a half circle turning left and -1 a half circle
    ''' turning right, as the alignment tests below rely on.
    ''' </summary>
    Private Shared Function Vtx(ByVal X As Double, ByVal Y As Double, Optional ByVal Blg As Double = 0) As Vertex3d
        Return New Vertex3d(New Point3d(X, Y, 0), Blg)
    End Function

    ''' <summary>
    ''' Opens model space for write in its own transaction, so the entity is committed before any
    ''' dialog reads the drawing; an empty layer name leaves the entity's layer as it is, and the
    ''' ObjectId is read after the commit.
    ''' </summary>
    Private Shared Function AddEnt(ByVal NewEnt As Entity, Optional ByVal LayNam As String = "") As ObjectId
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            If LayNam <> "" Then NewEnt.LayerId = TorneTix.SupExtDatabase.LayerAdd(Db, LayNam, -1)
            MdlSpc.AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.ObjectId
    End Function

    ''' <summary>
    ''' A GUID in "N" form gives each call a fresh path in the temp folder, so tests never see each
    ''' other's output; the files are not created or deleted here.
    ''' </summary>
    Private Shared Function TmpFile(ByVal ExtStr As String) As String
        Return Path.Combine(Path.GetTempPath(), "MapDialog_" & Guid.NewGuid().ToString("N") & ExtStr)
    End Function

    ' A borehole block as GeoBorImp leaves it: NAME and COLLAR in its xdata, strata on it.
    Private Shared Function AddBore(ByVal BorNam As String, ByVal ColElv As Double, ByVal ParamArray ThkArr() As Double) As ObjectId
        ' CoreBlockCheck runs as its own job first, ahead of the lookup of the borehole block
        ' definition by MapDefault.GeoBorBlk below.
        RunJob(Sub() TorneTix.GeoBoreSupport.CoreBlockCheck())
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            Dim BlkDef As BlockTableRecord = TorneTix.SupExtDatabase.BlockRecByName(Db, TorneTix.MapDefault.GeoBorBlk)
            ' Inserted at (90000, 500) with the collar elevation as Z, scale 1 and rotation 0.
            Dim BorRef As BlockReference = TorneTix.SupExtBlockRec.AddInsert(MdlSpc, BlkDef, New Point3d(90000, 500, ColElv), 1, 0, Nothing)
            ' Code 1001 carries the application name, then two 1000 strings of key, broken bar,
            ' value; a collar of 100 is written "COLLAR¦100.00", which the editor shows as
            ' "Collar: 100.00".
            TorneTix.SupExtEntity.XdataSet(BorRef, New Integer() {1001, 1000, 1000}, New Object() {TorneTix.GeoBoreSupport.GeoDatNam, "NAME" & ChrW(166) & BorNam, "COLLAR" & ChrW(166) & ColElv.ToString("F2")})
            Dim HolDat As DataTable = TorneTix.GeoBoreSupport.NewBoreEmpty()
            For Each ThkVal As Double In ThkArr
                ' Each thickness becomes one record coded S0, S1 and so on from the row count,
                ' with depth and elevation left at 0 and strata "CL"; the eight values follow the
                ' eight standard columns checked further down.
                HolDat.Rows.Add("S" & HolDat.Rows.Count, "", ThkVal, 0.0, 0.0, "CL", "", "")
            Next
            TorneTix.GeoBoreSupport.SetBoreData(BorRef.ObjectId, HolDat)
            Trn.Commit()
            ' Returning inside Using still disposes the transaction, after the commit above has
            ' kept the insert, xdata and records.
            Return BorRef.ObjectId
        End Using
    End Function

    Private Shared Function BoreData(ByVal BorOid As ObjectId) As DataTable
        ' The records are read inside an open transaction that is then disposed without a commit.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.GeoBoreSupport.GetBoreData(BorOid)
        End Using
    End Function

#Region "Jobs"

    <Fact>
    Public Sub AliBlkPlace_BlocksAtEveryStationOnTheOffsetSide()
        ' Runs east from X 70000 with start station 0, so station s lies at X 70000 + s.
        Dim AliOid = AddAlign("MMBLK", 0, Vtx(70000, 0), Vtx(70100, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block MMTREE, a circle of radius 1, is committed before the dialog opens and
            ' lists the blocks.
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, "MMTREE").GetObject(OpenMode.ForWrite)
            TorneTix.SupExtBlockRec.AddCircle(BlkRec, Point3d.Origin, 1)
            Trn.Commit()
        End Using
        ' Running the dialog inside Added collects just the inserts it places.
        Dim NewRef = Added(Of BlockReference)(Sub()
                                                   Using Dlg As New TorneTix.AliBlkPlace
                                                       Dlg.Show()
                                                       Dlg.AliLst.SelectedItem = "MMBLK"
                                                       Dlg.BlkLst.Text = "MMTREE" : Dlg.BlkLay.Text = "MMTREES"
                                                       ' Stepping 25 from 0 gives 0, 25, 50 and 75; the end
                                                       ' station 90 is placed as well, so five inserts are
                                                       ' expected.
                                                       Dlg.BegSta.Value = 0 : Dlg.EndSta.Value = 90 : Dlg.StaInc.Value = 25
                                                       Dlg.OfsVal.Value = 5 : Dlg.BlkScl.Value = 2 : Dlg.BlkRot.Checked = True
                                                       Dlg.Accept.PerformClick()
                                                   End Using
                                               End Sub)
        ' 0, 25, 50, 75 and the end station 90; a positive offset lies right of the direction.
        Assert.Equal({70000.0, 70025, 70050, 70075, 70090}, NewRef.Select(Function(r) Math.Round(r.Position.X, 3)).OrderBy(Function(x) x))
        ' The alignment heads along +X, so right of it is -Y, giving Y -5 for offset 5; with
        ' BlkRot checked the rotation follows the direction, which is 0 here.
        Assert.All(NewRef, Sub(r)
                               Assert.Equal(-5.0, r.Position.Y, 3)
                               Assert.Equal(0.0, r.Rotation, 6)
                               Assert.Equal(2.0, r.ScaleFactors.X)
                               Assert.Equal("MMTREES", r.Layer)
                           End Sub)
    End Sub

    <Fact>
    Public Sub AliLabEdges_TangentGetsBearingDistanceAndCurveRadiusLength()
        ' A tangent north 100, then a half circle of radius 50 turning right (clockwise).
        AddAlign("MMLAB", 0, Vtx(71000, 0), Vtx(71000, 100, -1), Vtx(71100, 100))
        Dim NewTxt = Added(Of MText)(Sub()
                                          Using Dlg As New TorneTix.AliLabEdges
                                              Dlg.Show()
                                              Dlg.AliLst.SelectedItem = "MMLAB"
                                              Dlg.LabLay.Text = "MMLABELS" : Dlg.TxtHgt.Value = 1.5 : Dlg.TxtOfs.Value = 2 : Dlg.NumDec.Value = 2
                                              Dlg.LabBrg.Checked = True : Dlg.LabDst.Checked = True
                                              Dlg.Accept.PerformClick()
                                          End Using
                                      End Sub)
        ' One label per edge, the tangent and the arc. The tangent from (71000,0) to (71000,100)
        ' has length 100 and midpoint (71000,50); left of north is west, so offset 2 puts it at X
        ' 70998. The arc's chord of 100 gives radius 50, length 50π ≈ 157.08.
        Assert.Equal(2, NewTxt.Count)
        Dim TanTxt = NewTxt.Single(Function(t) t.Contents.StartsWith("N"))
        ' The bearing is in quadrant form with degrees, minutes and seconds, and the distance is
        ' shown to the two decimals set in NumDec.
        Assert.Equal("N 0°00'00"" E 100.00", TanTxt.Contents)
        ' Offset 2 to the left of the northward edge, at its middle.
        Assert.Equal(70998.0, TanTxt.Location.X, 3)
        Assert.Equal(50.0, TanTxt.Location.Y, 3)
        Dim CrvTxt = NewTxt.Single(Function(t) t.Contents.StartsWith("R="))
        Assert.Equal("R=50.00 L=" & (50 * Math.PI).ToString("0.00"), CrvTxt.Contents)
        ' The clockwise arc's middle is 50 above the chord, the label 2 beyond on the left.
        Assert.Equal(71050.0, CrvTxt.Location.X, 3)
        ' Clockwise from (71000,100) to (71100,100) the arc peaks at (71050,150); heading east
        ' there, left is north, so the label sits at Y 152.
        Assert.Equal(152.0, CrvTxt.Location.Y, 3)
        Assert.Equal(1.5, CrvTxt.TextHeight)
    End Sub

    <Fact>
    Public Sub AliSample_FigureCrossingsBecomePointsWithTheFigureElevation()
        ' Start station 100 at X 72000, so the sampled station 150 falls at X 72050.
        Dim AliOid = AddAlign("MMSMP", 100, Vtx(72000, 0), Vtx(72100, 0))
        ' A 3D figure 10 left of the alignment rising from 10 to 20, and one 8 to the right at 5.
        Dim FigOne = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(72000, 10, 10), New Point3d(72100, 10, 20)}), False))
        Dim FigTwo = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(72000, -8, 5), New Point3d(72100, -8, 5)}), False))
        Dim PntOut As String = ""
        Using Dlg As New TorneTix.AliSample
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "MMSMP"
            ' Equal begin and end stations give a single section at 150.
            Dlg.BegSta.Value = 150 : Dlg.EndSta.Value = 150 : Dlg.StaInc.Value = 10 : Dlg.SmpWid.Value = 20
            Dlg.PntGrp.Text = "MMSMP" : Dlg.PntDes.Text = "S:<StaVal> O:<OfsVal>"
            ' The two handles go to RunJob with the selection click, in one space-separated string
            ' followed by an empty string; the label then reports the count.
            RunJob(Sub() Dlg.FigSel.PerformClick(), FigOne.Handle.ToString() & " " & FigTwo.Handle.ToString(), "")
            Assert.Equal("(2) Figures Selected", Dlg.FigRes.Text)
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        ' Sorting by northing puts the figure at Y -8 first and the one at Y 10 second.
        Dim SmpPts = TorneTix.Points.GetAll().Where(Function(p) p.RawDescription IsNot Nothing AndAlso p.RawDescription.StartsWith("S:150.00")).OrderBy(Function(p) p.Northing).ToList()
        Assert.Equal(2, SmpPts.Count)
        ' Offsets are positive to the right of the alignment, so Y -8 reads O:8.00; the flat
        ' figure gives its elevation 5 as it is.
        Assert.Equal(72050.0, SmpPts(0).Easting, 3) : Assert.Equal(-8.0, SmpPts(0).Northing, 3) : Assert.Equal(5.0, SmpPts(0).Elevation, 3)
        Assert.Equal("S:150.00 O:8.00", SmpPts(0).RawDescription)
        ' Halfway along the rising figure, 10 + (20 - 10) × 50/100 = 15; it lies left, so its
        ' offset is -10.
        Assert.Equal(15.0, SmpPts(1).Elevation, 3)
        Assert.Equal("S:150.00 O:-10.00", SmpPts(1).RawDescription)
    End Sub

    <Fact>
    Public Sub DisOrdByLayer_FirstLayerInTheListIsDrawnOnTop()
        ' The layer names are shuffled on purpose: the line called Low is on MMTOP, Mid on
        ' MMBOTTOM and Top on MMMIDDLE, so the check follows the layer list and not creation
        ' order.
        Dim LowOid = AddEnt(New Line(New Point3d(73000, 0, 0), New Point3d(73010, 0, 0)), "MMTOP")
        Dim MidOid = AddEnt(New Line(New Point3d(73000, 1, 0), New Point3d(73010, 1, 0)), "MMBOTTOM")
        Dim TopOid = AddEnt(New Line(New Point3d(73000, 2, 0), New Point3d(73010, 2, 0)), "MMMIDDLE")
        Using Dlg As New TorneTix.DisOrdByLayer
            Dlg.Show()
            For Each LayNam In {"MMBOTTOM", "MMMIDDLE", "MMTOP"}
                ' Move each to the top in turn: the list ends MMTOP, MMMIDDLE, MMBOTTOM, ...
                Dlg.LayLst.SelectedItem = LayNam
                Dlg.MovTop.PerformClick()
            Next
            ' After moving MMBOTTOM, then MMMIDDLE, then MMTOP to the top, MMTOP leads the list.
            Assert.Equal("MMTOP", Dlg.LayLst.Items(0))
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db)
            Dim DrwOrd As DrawOrderTable = MdlSpc.DrawOrderTableId.GetObject(OpenMode.ForRead)
            ' The full order of model space as a list of ids, in drawing sequence.
            Dim OrdLst = DrwOrd.GetFullDrawOrder(0).Cast(Of ObjectId).ToList()
            ' Last in the order is drawn on top.
            Assert.Equal(LowOid, OrdLst(OrdLst.Count - 1))
            Assert.Equal(TopOid, OrdLst(OrdLst.Count - 2))
            Assert.Equal(MidOid, OrdLst(OrdLst.Count - 3))
        End Using
    End Sub

    <Fact>
    Public Sub GeoBoreEditor_EditedThicknessGivesDepthAndElevationFromTheCollar()
        ' Collar 100 with strata 2 and 3 thick.
        Dim BorOid = AddBore("MMBH1", 100, 2, 3)
        Using Dlg As New TorneTix.GeoBoreEditor
            Dlg.Show()
            Dlg.CorLst.SelectedItem = "MMBH1"
            Assert.Equal("Collar: 100.00", Dlg.BorCol.Text)
            ' The grid's data source is the very table the dialog saves, so editing it before
            ' Accept is what gets written.
            Dim HolDat As DataTable = Dlg.WrkGrd.DataSource
            HolDat.Rows(1)("Thick") = 4.5
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim NewDat = BoreData(BorOid)
        ' Depth accumulates thickness, 2 then 2 + 4.5 = 6.5, and elevation is the collar minus
        ' depth: 100 - 2 = 98 and 100 - 6.5 = 93.5.
        Assert.Equal({2.0, 6.5}, NewDat.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Depth"))))
        Assert.Equal({98.0, 93.5}, NewDat.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Elevation"))))
    End Sub

    <Fact>
    Public Sub GeoStrataEditor_RecordsWrittenReadBackFromTheFile()
        ' A path that does not exist yet, so loading yields an empty table.
        Dim StrFil = TmpFile(".csv")
        Using Dlg As New TorneTix.GeoStrataEditor
            Dlg.Show()
            Dlg.StrFil.Text = StrFil
            Dlg.StrLoad()
            Dim StrTbl As DataTable = Dlg.WrkGrd.DataSource
            Assert.Equal(0, StrTbl.Rows.Count)
            ' Nine values in the strata table's column order; the fifth, 2.5, is the Scale read
            ' back as Single.
            StrTbl.Rows.Add("CL", "Clay", "AR-CONC", "3", 2.5, "45", "GEO-CLAY", "", "")
            StrTbl.Rows.Add("SA", "Sand", "AR-SAND", "2", 1.0, "0", "GEO-SAND", "", "")
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        ' Read straight from the file, independent of the dialog, to show what Accept wrote.
        Dim ReaTbl = TorneTix.GeoBoreSupport.StrataTableGet(StrFil)
        Assert.Equal({"CL", "SA"}, ReaTbl.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))))
        Assert.Equal(2.5F, CSng(ReaTbl.Rows(0)("Scale")))
        Assert.Equal("GEO-SAND", ReaTbl.Rows(1)("Layer"))
    End Sub

    <Fact>
    Public Sub MapImport_EachFileLandsOnALayerOfItsName()
        ' A fixed file name, since the layer is taken from it: mmroads.bln lands on layer
        ' "mmroads".
        Dim BlnFil = Path.Combine(Path.GetTempPath(), "mmroads.bln")
        ' A header giving 3 points and a name, then one x,y,z line per point.
        File.WriteAllText(BlnFil, "3,0,""Road""" & vbLf & "74000,20,5" & vbLf & "74030,20,5" & vbLf & "74030,40,5" & vbLf)
        Dim NewPln = Added(Of Polyline)(Sub()
                                             Using Dlg As New TorneTix.MapImport
                                                 Dlg.Show()
                                                 Dlg.FilLst.Items.Add(BlnFil)
                                                 Dlg.LayFil.Checked = True
                                                 Dlg.Accept.PerformClick()
                                             End Using
                                         End Sub)
        Dim MapPln = NewPln.Single()
        Assert.Equal("mmroads", MapPln.Layer)
        ' The third vertex, index 2, is the last point in the file, (74030,40).
        Assert.Equal(New Point2d(74030, 40), MapPln.GetPoint2dAt(2))
    End Sub

    <Fact>
    Public Sub MapPublish_OnlyTheCheckedLayersAreWritten()
        AddEnt(New Line(New Point3d(75000, 0, 0), New Point3d(75010, 0, 0)), "MMPUBYES")
        AddEnt(New Line(New Point3d(75000, 5, 0), New Point3d(75010, 5, 0)), "MMPUBNO")
        Dim BlnFil = TmpFile(".bln")
        ' The one layer checked, written to the file.
        Dim Publish As Action(Of String, String) = Sub(LayNam, OutFil)
                                                       Using Dlg As New TorneTix.MapPublish
                                                           Dlg.Show()
                                                           ' LayNon clears every check, so only the layer named
                                                           ' next is exported.
                                                           Dlg.LayNon.PerformClick()
                                                           Dlg.LayLst.SetItemChecked(Dlg.LayLst.Items.IndexOf(LayNam), True)
                                                           Dlg.TarFil.Text = OutFil
                                                           RunJob(Sub() Dlg.Accept.PerformClick())
                                                       End Using
                                                   End Sub
        Publish("MMPUBYES", BlnFil)
        ' Only the checked layer's line is written, as a header line and then its two end points
        ' as x,y.
        Assert.Equal({"2,1", "75000,0", "75010,0"}, File.ReadAllLines(BlnFil))
        ' A closed square goes out as a ring that closes, in each format.
        Dim SqrPln As Polyline = ClosedPln(New Point2d(10, 45), New Point2d(11, 45), New Point2d(11, 46), New Point2d(10, 46))
        AddEnt(SqrPln, "MMPUBSQR")
        ' The drawing code is set before the exports and cleared after them so later tests start
        ' without it.
        RunJob(Sub() TorneTix.Project.DwgCodeSet("LL84"))
        Dim OutTxt As New Dictionary(Of String, String)
        For Each ExtStr In {".bln", ".mif", ".geojson", ".osm", ".txt"}
            Dim OutFil = TmpFile(ExtStr)
            Publish("MMPUBSQR", OutFil)
            OutTxt(ExtStr) = File.ReadAllText(OutFil)
        Next
        RunJob(Sub() TorneTix.Project.DwgCodeSet(""))
        ' Four corners go out as five points, the first repeated to close the ring: 5 in the BLN
        ' header, 5 in the MIF region, nodes -1 to -4 then -1 again in OSM, and (10 45) twice in
        ' the text.
        Assert.StartsWith("5,1", OutTxt(".bln"))
        Assert.Matches("REGION 1\r?\n5\r?\n", OutTxt(".mif"))
        Assert.Contains("""type"": ""Polygon""", OutTxt(".geojson"))
        Assert.Equal({"-1", "-2", "-3", "-4", "-1"}, XDocument.Parse(OutTxt(".osm")).Descendants("nd").Select(Function(n) n.Attribute("ref").Value))
        Assert.Contains("LINESTRING (10 45 0,11 45 0,11 46 0,10 46 0,10 45 0)", OutTxt(".txt"))
    End Sub

    <Fact>
    Public Sub AppXmlExport_PointsAndAlignmentCurvesGoToLandXml()
        ' Start station 1000; 100 east along a tangent, then a half circle turning left up to
        ' (76100,100).
        AddAlign("MMXML", 1000, Vtx(76000, 0), Vtx(76100, 0, 1), Vtx(76100, 100))
        RunJob(Sub()
                   Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                       ' One point at northing 500, easting 76000, elevation 12.5, with a
                       ' description that the export writes as its code.
                       TorneTix.Points.Add(New List(Of SurveyPoint) From {New SurveyPoint With {.Point = "<Auto>", .Northing = 500, .Easting = 76000, .Elevation = 12.5, .RawDescription = "MMXMLPNT"}}, True, "")
                       Trn.Commit()
                   End Using
               End Sub)
        Dim XmlFil = TmpFile(".xml")
        Using Dlg As New TorneTix.AppXmlExport
            Dlg.Show()
            Dlg.FilNam.Text = XmlFil : Dlg.PntTog.Checked = True : Dlg.AliTog.Checked = True
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim XmlDoc = XDocument.Load(XmlFil)
        Dim LxNs As XNamespace = "http://www.landxml.org/schema/LandXML-1.2"
        ' The drawing's units here come out as metres; the feet case is checked further down.
        Assert.Equal("meter", XmlDoc.Descendants(LxNs + "Metric").Single().Attribute("linearUnit").Value)
        Dim PntEle = XmlDoc.Descendants(LxNs + "CgPoint").Single(Function(p) CStr(p.Attribute("code")) = "MMXMLPNT")
        ' CgPoint text is northing, easting, elevation.
        Assert.Equal("500.0 76000.0 12.5", PntEle.Value)
        Dim AliEle = XmlDoc.Descendants(LxNs + "Alignment").Single(Function(a) a.Attribute("name").Value = "MMXML")
        ' The start station is written with one decimal.
        Assert.Equal("1000.0", AliEle.Attribute("staStart").Value)
        Dim GeoEle = AliEle.Element(LxNs + "CoordGeom").Elements().ToList()
        Assert.Equal({"Line", "Curve"}, GeoEle.Select(Function(g) g.Name.LocalName))
        ' A half circle turning left from (76100,0) to (76100,100): center (76100,50), radius 50.
        Assert.Equal("ccw", GeoEle(1).Attribute("rot").Value)
        Assert.Equal("50.0", GeoEle(1).Attribute("radius").Value)
        ' The centre is written northing first, then easting.
        Assert.Equal("50.0 76100.0", GeoEle(1).Element(LxNs + "Center").Value)
    End Sub

    <Fact>
    Public Sub AppProject_TreeListsAlignmentsAndBoreholesAndZoomsToThem()
        ' Runs from X 77000 to 77200, whose middle, 77100, is where zooming to it must centre the
        ' view.
        AddAlign("MMTREE", 0, Vtx(77000, 0), Vtx(77200, 0))
        AddBore("MMBH2", 50, 1)
        Using Frm As New Form
            Dim PrjCtl As New TorneTix.AppProject
            Frm.Controls.Add(PrjCtl)
            Frm.Show()
            ' The top nodes are found by their keys; the alignment node's text starts with a count
            ' in brackets.
            Dim AliNod = PrjCtl.PrjTre.Nodes("Alignments")
            Assert.StartsWith("Alignments (", AliNod.Text)
            Dim TreNod = AliNod.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "MMTREE")
            Assert.Contains(PrjCtl.PrjTre.Nodes("Boreholes").Nodes.Cast(Of TreeNode), Function(n) n.Text = "MMBH2")
            PrjCtl.TreeZoom(TreNod)
            Dim CurViw = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
            Assert.Equal(77100.0, CurViw.CenterPoint.X, 3)
        End Using
    End Sub

    <Fact>
    Public Sub ImgLinkInspect_RelativeLinkOfASymbolShowsItsPicture()
        ' An 8 by 6 picture, so the shown image can be matched by size.
        Dim ImgFil = TmpFile(".png")
        Using ImgBmp As New Bitmap(8, 6)
            ImgBmp.Save(ImgFil, Imaging.ImageFormat.Png)
        End Using
        Dim SymLin As New Line(New Point3d(78000, 0, 0), New Point3d(78001, 0, 0))
        ' The link keeps the file name and its folder, with a trailing separator, in separate
        ' parts; the control shows them joined as the full path.
        SymLin.Hyperlinks.Add(New HyperLink With {.Name = Path.GetFileName(ImgFil), .SubLocation = Path.GetDirectoryName(ImgFil) & Path.DirectorySeparatorChar})
        Dim SymOid = AddEnt(SymLin)
        Using Frm As New Form
            Dim LnkCtl As New TorneTix.ImgLinkInspect
            Frm.Controls.Add(LnkCtl)
            Frm.Show()
            ' The symbol's handle goes to RunJob with the pick click.
            RunJob(Sub() LnkCtl.LnkSel.PerformClick(), SymOid.Handle.ToString())
            Assert.Equal(ImgFil, LnkCtl.LnkNam.Text)
            Assert.Equal(New Size(8, 6), LnkCtl.ImgBox.Image.Size)
            Assert.True(LnkCtl.LnkOpn.Enabled)
            ' A symbol whose picture is gone says so and shows nothing.
            File.Delete(ImgFil)
            LnkCtl.LinkShow(SymOid)
            Assert.StartsWith("Not Found: ", LnkCtl.LnkNam.Text)
            Assert.Null(LnkCtl.ImgBox.Image)
        End Using
    End Sub

    <Fact>
    Public Sub ImgWmsBuild_RequestForTheWindowIsPlacedOverIt()
        ' The drawing in latitude/longitude itself, so the window is its own box.
        RunJob(Sub() TorneTix.Project.DwgCodeSet("LL84"))
        Dim PngByt As Byte()
        Using ImgBmp As New Bitmap(4, 2), MemStm As New MemoryStream
            ImgBmp.Save(MemStm, Imaging.ImageFormat.Png) : PngByt = MemStm.ToArray()
        End Using
        ' A port chosen from 18000 to 18999 keeps repeated runs from always asking for the same
        ' one.
        Dim PrtNum As Integer = 18000 + New Random().Next(1000)
        Dim ReqQry As String = ""
        Using HttLsn As New Net.HttpListener
            HttLsn.Prefixes.Add("http://localhost:" & PrtNum & "/wms/")
            HttLsn.Start()
            Dim SrvTsk = Threading.Tasks.Task.Run(Sub()
                                                      ' GetContext blocks for one request, the dialog's
                                                      ' GetMap, and answers it with the 4 by 2 PNG.
                                                      Dim HttCtx = HttLsn.GetContext()
                                                      ReqQry = HttCtx.Request.Url.Query
                                                      HttCtx.Response.ContentType = "image/png"
                                                      HttCtx.Response.OutputStream.Write(PngByt, 0, PngByt.Length)
                                                      HttCtx.Response.Close()
                                                  End Sub)
            Dim NewImg = Added(Of RasterImage)(Sub()
                                                    Using Dlg As New TorneTix.ImgWmsBuild
                                                        Dlg.Show()
                                                        Dlg.SrvUrl.Text = "http://localhost:" & PrtNum & "/wms/"
                                                        Dlg.SrvLay.Text = "roads" : Dlg.ImgFmt.Text = "image/png" : Dlg.ImgWid.Value = 400
                                                        ' The window spans 0.2 in X and 0.1 in Y.
                                                        Dlg.WinSet(New Point3d(-122.5, 37.6, 0), New Point3d(-122.3, 37.7, 0))
                                                        Dlg.Accept.PerformClick()
                                                    End Using
                                                End Sub)
            ' Waits at most ten seconds for the server task before checking the image.
            SrvTsk.Wait(10000)
            Dim MapImg = NewImg.Single()
            ' The image is placed at the window's lower-left corner and sized to the window, 0.2
            ' by 0.1.
            Assert.Equal(New Point3d(-122.5, 37.6, 0), MapImg.Orientation.Origin)
            Assert.Equal(0.2, MapImg.Width, 9)
            Assert.Equal(0.1, MapImg.Height, 9)
        End Using
        ' Cleared so later tests start without the code.
        RunJob(Sub() TorneTix.Project.DwgCodeSet(""))
        ' Width 400 for a window twice as wide as high gives height 200.
        Assert.Contains("BBOX=-122.5,37.6,-122.3,37.7", ReqQry)
        Assert.Contains("WIDTH=400&HEIGHT=200", ReqQry)
        Assert.Contains("REQUEST=GetMap", ReqQry)
    End Sub

#End Region

#Region "Rules and error paths"

    <Fact>
    Public Sub AliSample_AVertexOnTheSectionIsSampledOnce()
        ' Station 50 lies at X 79050.
        AddAlign("MMSMV", 0, Vtx(79000, 0), Vtx(79100, 0))
        ' The figure bends exactly at station 50, on the section line.
        Dim FigOid = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(79040, 20, 1), New Point3d(79050, 5, 2), New Point3d(79040, -20, 3)}), False))
        Using Dlg As New TorneTix.AliSample
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "MMSMV"
            ' A single section at station 50.
            Dlg.BegSta.Value = 50 : Dlg.EndSta.Value = 50 : Dlg.StaInc.Value = 10 : Dlg.SmpWid.Value = 30
            Dlg.PntDes.Text = "MMSMV <OfsVal>"
            RunJob(Sub() Dlg.FigSel.PerformClick(), FigOid.Handle.ToString(), "")
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        Dim SmpPts = TorneTix.Points.GetAll().Where(Function(p) p.RawDescription IsNot Nothing AndAlso p.RawDescription.StartsWith("MMSMV")).ToList()
        ' Exactly one point, at the bend's elevation 2.
        Assert.Equal(2.0, SmpPts.Single().Elevation, 6)
    End Sub

    <Fact>
    Public Sub GeoBoreEditor_BoreholeWithoutRecordsGetsTheStandardColumns()
        ' No thicknesses are passed, so the borehole has no records.
        Dim BorOid = AddBore("MMBH3", 20)
        Using Dlg As New TorneTix.GeoBoreEditor
            Dlg.Show()
            Dlg.CorLst.SelectedItem = "MMBH3"
            Dim HolDat As DataTable = Dlg.WrkGrd.DataSource
            Assert.Equal({"Code", "Description", "Thick", "Depth", "Elevation", "Strata", "Split", "Comment"}, HolDat.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            ' Depth and elevation are left at 0; saving fills them from the collar.
            HolDat.Rows.Add("TS", "Topsoil", 0.5, 0.0, 0.0, "TS", "", "")
            RunJob(Sub() Dlg.Accept.PerformClick())
        End Using
        ' 20 - 0.5 = 19.5.
        Assert.Equal(19.5, CDbl(BoreData(BorOid).Rows(0)("Elevation")), 6)
    End Sub

    <Fact>
    Public Sub AppXmlExport_FeetDrawingIsWrittenAsImperialFeet()
        ' The units are restored in Finally so a failed export does not leave the drawing in feet
        ' for other tests.
        Dim OldUni = Db.Insunits
        Db.Insunits = UnitsValue.Feet
        Dim XmlFil = TmpFile(".xml")
        Try
            Using Dlg As New TorneTix.AppXmlExport
                Dlg.Show()
                ' Points are off, so no CgPoints element may appear.
                Dlg.FilNam.Text = XmlFil : Dlg.PntTog.Checked = False : Dlg.AliTog.Checked = True
                RunJob(Sub() Dlg.Accept.PerformClick())
            End Using
        Finally
            Db.Insunits = OldUni
        End Try
        Dim LxNs As XNamespace = "http://www.landxml.org/schema/LandXML-1.2"
        Dim XmlDoc = XDocument.Load(XmlFil)
        Assert.Equal("foot", XmlDoc.Descendants(LxNs + "Imperial").Single().Attribute("linearUnit").Value)
        Assert.Empty(XmlDoc.Descendants(LxNs + "CgPoints"))
    End Sub

    <Fact>
    Public Sub MapImport_MissingFileIsReportedAndTheOthersRead()
        ' A fixed name because the file is listed next to a fresh temp path that is never written.
        Dim BlnFil = Path.Combine(Path.GetTempPath(), "mmrivers.bln")
        File.WriteAllText(BlnFil, "2,0,""River""" & vbLf & "74500,0,0" & vbLf & "74510,0,0" & vbLf)
        Dim OutTxt As String = ""
        Dim NewPln = Added(Of Polyline)(Sub()
                                             Using Dlg As New TorneTix.MapImport
                                                 Dlg.Show()
                                                 Dlg.FilLst.Items.Add(TmpFile(".bln"))
                                                 Dlg.FilLst.Items.Add(BlnFil)
                                                 ' LayCur puts imports on the current layer, not one
                                                 ' named after the file.
                                                 Dlg.LayCur.Checked = True
                                                 ' The job's output is kept so the report for the
                                                 ' missing file can be checked.
                                                 OutTxt = RunJob(Sub() Dlg.Accept.PerformClick())
                                             End Using
                                         End Sub)
        Assert.Contains("No File Found", OutTxt)
        ' The missing file stops nothing: the river from the other file is still read, on the
        ' current layer.
        Assert.Equal(Db.Clayer, NewPln.Single().LayerId)
    End Sub

#End Region

End Class
