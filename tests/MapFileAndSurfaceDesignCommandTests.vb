Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The map file, label, projection, borehole, volume, section drawing, surface design, figure offset and mass point modules, run behind their licence checks.</summary>
Public Class MapFileAndSurfaceDesignCommandTests

    ' Adds a closed plan polyline to model space.
    Private Shared Function AddPline(ByVal ParamArray PntArr() As Point2d) As Polyline
        Return AddPline(0.0, PntArr)
    End Function

    Private Shared Function AddPline(ByVal ElvVal As Double, ByVal ParamArray PntArr() As Point2d) As Polyline
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).ObjectId, OpenMode.ForWrite)
            Dim NewPln As New Polyline()
            For PntIdx = 0 To PntArr.Length - 1
                NewPln.AddVertexAt(PntIdx, PntArr(PntIdx), 0, 0, 0)
            Next
            NewPln.Closed = True
            NewPln.Elevation = ElvVal
            MdlSpc.AppendEntity(NewPln)
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            Return NewPln
        End Using
    End Function

    Private Shared Function TmpFile(ByVal ExtStr As String) As String
        Return Path.Combine(Path.GetTempPath(), "MapFileAndSurfaceDesign_" & Guid.NewGuid().ToString("N") & ExtStr)
    End Function

    ' The vertices of the 3D polylines on the layer added since the ids were taken.
    Private Shared Function NewPly3d(ByVal OldIds As HashSet(Of ObjectId), ByVal LayNam As String) As List(Of List(Of Point3d))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return Db.StubObjects().OfType(Of Polyline3d).Where(Function(p) Not OldIds.Contains(p.ObjectId) AndAlso Not p.IsErased AndAlso p.Layer = LayNam).Select(Function(p) TorneTix.SupExtEntity.Points(p, 0)).ToList()
        End Using
    End Function

    Private Shared Function OldIds() As HashSet(Of ObjectId)
        Return New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
    End Function

    ' A volumes dialog that has read the contours by the contour-area method.
    Private Shared Function VolDlg(ByVal ParamArray PlnArr() As Polyline) As TorneTix.PlcVolumes
        Dim Dlg As New TorneTix.PlcVolumes
        Dlg.Show()
        Dlg.TbrMth.Text = "ContourArea"
        RunJob(Sub() Dlg.SelPol.PerformClick(), String.Join(" ", PlnArr.Select(Function(p) p.Handle.ToString())))
        Return Dlg
    End Function

    ' Adds the figure to model space; returns the offsets dialog with the figure loaded.
    Private Shared Function FigDlg(ByVal FigPly As Polyline3d) As TorneTix.FigLinkOffsets
        AddEnt(FigPly)
        Dim Dlg As New TorneTix.FigLinkOffsets
        Dlg.Show()
        RunJob(Sub() Dlg.FigLod.PerformClick(), FigPly.Handle.ToString())
        Return Dlg
    End Function

    ' A mass points dialog with a LAS file of the points {x, y, z, class} as its one row.
    Private Shared Function MasDlg(ParamArray PntArr()() As Double) As TorneTix.SurMassPoints
        Dim LasNam = WriteLas(TmpFile(".las"), PntArr)
        Dim Dlg As New TorneTix.SurMassPoints
        Dlg.Show()
        Dlg.PrcGrd.Rows.Add()
        Dlg.PrcGrd("FilNam", 0).Value = Path.GetFileName(LasNam)
        Dlg.PrcGrd("PthNam", 0).Value = Path.GetDirectoryName(LasNam)
        Dlg.PrcGrd("CrdSys", 0).Value = ""
        Return Dlg
    End Function

#Region "Jobs"

    <Fact>
    Public Sub MapFileImport_BlnRecordBecomesPolylineAtFirstElevation()
        Dim BlnFil = TmpFile(".bln")
        File.WriteAllText(BlnFil, "3,0,""Lake""" & vbLf & "10,20,5" & vbLf & "30,20,6" & vbLf & "30,40,7" & vbLf)
        Dim MapFil As New TorneTix.MapFile
        RunJob(Sub() MapFil.Import(BlnFil))
        Dim NewPln As Polyline = Assert.IsType(Of Polyline)(MapFil.Entities.Single())
        Assert.Equal(3, NewPln.NumberOfVertices)
        Assert.Equal(New Point2d(30, 40), NewPln.GetPoint2dAt(2))
        Assert.Equal(5.0, NewPln.Elevation)
    End Sub

    <Fact>
    Public Sub MapFileExport_BlnFileReadsBackTheSameOutline()
        Dim SrcPln = AddPline(New Point2d(100, 100), New Point2d(140, 100), New Point2d(140, 130))
        Dim BlnFil = TmpFile(".bln")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OutMap As New TorneTix.MapFile
            OutMap.Entities = New List(Of Entity) From {Trn.GetObject(SrcPln.ObjectId, OpenMode.ForRead)}
            RunJob(Sub() Assert.True(OutMap.Export(BlnFil)))
        End Using
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(BlnFil))
        Dim InpPln As Polyline = Assert.IsType(Of Polyline)(InpMap.Entities.Single())
        Dim PntLst = Enumerable.Range(0, InpPln.NumberOfVertices).Select(Function(i) InpPln.GetPoint2dAt(i)).ToList()
        Assert.Equal({New Point2d(100, 100), New Point2d(140, 100), New Point2d(140, 130)}, PntLst.Take(3))
    End Sub

    <Fact>
    Public Sub GeoCoreBlockCheck_DefinesTheCoreSymbolOnce()
        RunJob(Sub() TorneTix.GeoBoreSupport.CoreBlockCheck())
        Assert.False(TorneTix.GeoBoreSupport.CoreBlockCheck())
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            Dim BlkRec As BlockTableRecord = BlkTbl(TorneTix.MapDefault.GeoBorBlk).GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            Assert.Equal({0.25, 0.5}, EntLst.OfType(Of Circle).Select(Function(c) c.Radius).OrderBy(Function(r) r))
            Assert.Equal({"NAME", "COLLAR"}, EntLst.OfType(Of AttributeDefinition).Select(Function(a) a.Tag))
        End Using
    End Sub

    <Fact>
    Public Sub MapLabelsPlnLabAdd_ClosedFigureGetsItsAreaAtTheCentroid()
        Dim SqrPln = AddPline(New Point2d(200, 200), New Point2d(210, 200), New Point2d(210, 210), New Point2d(200, 210))
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(AddressOf TorneTix.MapLabels.PlnLabAdd, SqrPln.Handle.ToString(), "")
        Dim NewTxt As MText = Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).OfType(Of MText).Single()
        Assert.Equal(New Point3d(205, 205, 0), NewTxt.Location)
        Dim TxtFld = NewTxt.StubFields()("TEXT")
        Assert.StartsWith("100.00 Sq.Ft.", TxtFld.Value)
    End Sub

    <Fact>
    Public Sub PlcVolumes_ContourAreasGiveAverageEndAreaVolume()
        Dim LowPln = AddPline(10.0, New Point2d(300, 300), New Point2d(310, 300), New Point2d(310, 310), New Point2d(300, 310))
        Dim TopPln = AddPline(12.0, New Point2d(295, 295), New Point2d(315, 295), New Point2d(315, 315), New Point2d(295, 315))
        Using Dlg As TorneTix.PlcVolumes = VolDlg(LowPln, TopPln)
            Assert.Equal(2, Dlg.WrkGrd.Rows.Count)
            Assert.Equal(12.0, CDbl(Dlg.WrkGrd(0, 1).Value))
            Assert.Equal(250.0, CDbl(Dlg.WrkGrd(2, 1).Value), 6)
            Assert.Equal(500.0, CDbl(Dlg.WrkGrd(5, 1).Value), 6)
            Dlg.Close()
        End Using
    End Sub

    ' At 12 a 400 contour with a 100 island plus a separate 100 contour: area 400 - 100 + 100.
    <Fact>
    Public Sub PlcVolumes_IslandAndSeparateContourAtOneElevation()
        Dim LowPln = AddPline(10.0, New Point2d(350, 300), New Point2d(360, 300), New Point2d(360, 310), New Point2d(350, 310))
        Dim OutPln = AddPline(12.0, New Point2d(340, 290), New Point2d(360, 290), New Point2d(360, 310), New Point2d(340, 310))
        Dim IslPln = AddPline(12.0, New Point2d(345, 295), New Point2d(355, 295), New Point2d(355, 305), New Point2d(345, 305))
        Dim SepPln = AddPline(12.0, New Point2d(380, 300), New Point2d(390, 300), New Point2d(390, 310), New Point2d(380, 310))
        Using Dlg As TorneTix.PlcVolumes = VolDlg(LowPln, OutPln, IslPln, SepPln)
            Assert.Equal(250.0, CDbl(Dlg.WrkGrd(2, 1).Value), 6)
            Assert.Equal(500.0, CDbl(Dlg.WrkGrd(5, 1).Value), 6)
            Dlg.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SurDrape_PickedObjectsAreCountedAndAcceptEnabled()
        Dim DrpPln = AddPline(New Point2d(400, 400), New Point2d(410, 400), New Point2d(410, 410))
        Using Dlg As New TorneTix.SurDrape
            Dlg.Show()
            RunJob(Sub() Dlg.SelObj.PerformClick(), DrpPln.Handle.ToString())
            Assert.Equal("(1) Objects", Dlg.ResStr.Text)
            Assert.True(Dlg.Accept.Enabled)
            Dlg.Close()
        End Using
    End Sub

    ' GeoInverse: the planar line gives the drawing distance between the two points.
    <Fact>
    Public Sub PrjCmdUtilsGeoInverse_PlanarDistanceOfTwoPoints()
        TorneTix.Project.DwgCodeSet("UTM84-33N")
        Dim OutTxt = RunJob(AddressOf TorneTix.PrjCmdUtils.GeoInverse, "1000,1000", "1300,1400")
        Assert.Contains("Spherical Approximation:", OutTxt)
        Assert.Contains("Planar Coordinate Data:", OutTxt)
        Assert.Contains("distance of 500.000", OutTxt)
    End Sub


    ' ComDrawing as SecGenerate drives it: grid lines at the exaggerated levels (scale 2 about
    ' the grid base 100), the level labels unscaled, the station label, the view line scaled.
    <Fact>
    Public Sub ComDrawing_GridLabelAndViewAtVerticalScale()
        Dim VewPts As New List(Of Point2d) From {New Point2d(-10, 100), New Point2d(0, 105), New Point2d(10, 102)}
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.LayerAdd(Db, "D8BGRD", 8)
            TorneTix.ComDrawing.DrawInit("D8B 0+050", 2.0)
            TorneTix.ComDrawing.DrawSetParms("D8BGRD", "D8BGRD", 0.5)
            TorneTix.ComDrawing.DrawGrid("D8B 0+050", New Point3d(-20, 100, 0), New Point3d(20, 110, 0), New Point3d(10, 5, 0))
            TorneTix.ComDrawing.DrawLabel("D8B 0+050", "0+050", New Point3d(0, 98.25, 0), 1.0, TorneTix.DrawLabelJustification.MiddleCentre)
            TorneTix.ComDrawing.DrawView("D8B 0+050", VewPts, 3, ObjectId.Null)
            Trn.Commit()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockRecByName(Db, "D8B 0+050", OpenMode.ForRead)
            Assert.EndsWith(",2.00", BlkRec.Comments)
            Assert.Equal(New Point3d(-20, 100, 0), BlkRec.Origin)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            Dim LinLst = EntLst.OfType(Of Line).ToList()
            Assert.Equal({-20.0, -10, 0, 10, 20}, LinLst.Where(Function(l) l.StartPoint.X = l.EndPoint.X).Select(Function(l) l.StartPoint.X))
            Assert.All(LinLst.Where(Function(l) l.StartPoint.X = l.EndPoint.X), Sub(l) Assert.Equal({99.75, 120.0}, {l.StartPoint.Y, l.EndPoint.Y}))
            Assert.Equal({100.0, 110, 120}, LinLst.Where(Function(l) l.StartPoint.Y = l.EndPoint.Y).Select(Function(l) l.StartPoint.Y))
            Dim TxtLst = EntLst.OfType(Of MText).Select(Function(m) m.Contents).ToList()
            Assert.Equal({"-20", "-10", "0", "10", "20", "100", "105", "110", "0+050"}, TxtLst)
            Dim VewPly = EntLst.OfType(Of Polyline).Single()
            Assert.Equal({New Point2d(-10, 100), New Point2d(0, 110), New Point2d(10, 104)}, Enumerable.Range(0, 3).Select(Function(i) VewPly.GetPoint2dAt(i)))
            Trn.Commit()
        End Using
    End Sub


    ' SurTplDesign: a template (-5..5, centre label CL, 1:2 down rays at both ends, the left one
    ' stored first) swept every 40 along an 80 long path at 110 over ground at 100: each section
    ' reaches the ground 20 out from the template ends (offset 25), the rays running due north
    ' and south; CL, LFT and RGT become lines through the 3 stations. Swept every 6, the path's
    ' end still gets its station.
    <Fact>
    Public Sub SurTplDesign_SectionsReachGroundAlongRays()
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(0, 0, 100), New Point3d(100, 0, 100), New Point3d(100, 100, 100), New Point3d(0, 100, 100)}, "D8BTPL")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.LayerAdd(Db, "D8BTPL", 1)
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            Dim BlkRec As New BlockTableRecord With {.Name = "D8BTPLBLK"}
            BlkTbl.Add(BlkRec)
            Trn.AddNewlyCreatedDBObject(BlkRec, True)
            Dim TplPln As New Polyline()
            For Each TplX In {-5.0, 0.0, 5.0}
                TplPln.AddVertexAt(TplPln.NumberOfVertices, New Point2d(TplX, 0), 0, 0, 0)
            Next
            For Each TplEnt As Entity In {TplPln, New MText With {.Contents = "CL", .Location = Point3d.Origin},
                    New Ray With {.BasePoint = New Point3d(-5, 0, 0), .SecondPoint = New Point3d(-7, -1, 0)},
                    New Ray With {.BasePoint = New Point3d(5, 0, 0), .SecondPoint = New Point3d(7, -1, 0)}}
                BlkRec.AppendEntity(TplEnt)
                Trn.AddNewlyCreatedDBObject(TplEnt, True)
            Next
            Trn.Commit()
        End Using
        Dim PthPln = AddPline(110.0, New Point2d(10, 50), New Point2d(90, 50))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim PthEnt As Polyline = Trn.GetObject(PthPln.ObjectId, OpenMode.ForWrite)
            PthEnt.Closed = False : PthEnt.Layer = "D8BTPL"
            Trn.Commit()
        End Using
        ' Modal, as the command shows it: the dialog hidden for the pick still works and closes.
        Dim Sweep = Function(TarVal As Decimal)
                        Dim PrvIds = OldIds()
                        Using Dlg As New TorneTix.SurTplDesign
                            AddHandler Dlg.Shown, Sub()
                                                      Dlg.SurNam.Text = "D8BTPL" : Dlg.BlkLst.SelectedItem = "D8BTPLBLK"
                                                      Dlg.TarInt.Value = TarVal : Dlg.GrpRes.Checked = False
                                                      RunJob(Sub() Dlg.Accept.PerformClick(), PthPln.Handle.ToString())
                                                  End Sub
                            Bricscad.ApplicationServices.Application.ShowModalDialog(Dlg)
                        End Using
                        Return NewPly3d(PrvIds, "D8BTPL")
                    End Function
        Dim PlyLst = Sweep(40)
        Dim SecLst = PlyLst.Where(Function(p) p.Count = 5).OrderBy(Function(p) p(2).X).ToList()
        Assert.Equal({10.0, 50, 90}, SecLst.Select(Function(p) Math.Round(p(2).X, 6)))
        Assert.All(SecLst, Sub(p) Assert.Equal({25.0, 45, 50, 55, 75}, p.Select(Function(v) Math.Round(v.Y, 6)).OrderBy(Function(v) v)))
        Assert.Equal({100.0, 110, 110, 110, 100}, SecLst(1).OrderBy(Function(v) v.Y).Select(Function(v) Math.Round(v.Z, 6)))
        Assert.Equal(3, PlyLst.Where(Function(p) p.Count = 3).Count)
        ' Every 6 along the 80: 13 steps of 80 / 13, whose running sum passes 80 before the last
        ' one; the path's end still gets its section (14 in all).
        Dim SixLst = Sweep(6).Where(Function(p) p.Count = 5).ToList()
        Assert.Equal(14, SixLst.Count)
        Assert.Equal(90.0, SixLst.Max(Function(p) Math.Round(p(2).X, 6)))
    End Sub

    ' SurPadDesign with PadBuilder: a 10 x 10 pad at 95 under ground at 100 (cut, 100 %): every
    ' projected vector meets the ground 5 out from the pad edge; 3 edge rows and 8 corner fan
    ' vectors per side (44), plus the boundary; the picked outline is replaced.
    <Fact>
    Public Sub SurPadDesign_VectorsMeetGroundAtCutSlope()
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(0, 0, 100), New Point3d(100, 0, 100), New Point3d(100, 100, 100), New Point3d(0, 100, 100)}, "D8BPAD")
        Dim PadPln = AddPline(95.0, New Point2d(45, 40), New Point2d(55, 40), New Point2d(55, 50), New Point2d(45, 50))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.LayerAdd(Db, "D8BPAD", 1)
            DirectCast(Trn.GetObject(PadPln.ObjectId, OpenMode.ForWrite), Polyline).Layer = "D8BPAD"
            Trn.Commit()
        End Using
        Dim PrvIds = OldIds()
        ' Modal, as the command shows it: the dialog hidden for the pick still works and closes.
        Using Dlg As New TorneTix.SurPadDesign
            AddHandler Dlg.Shown, Sub()
                                      Dlg.SurNam.Text = "D8BPAD" : Dlg.UseUni.Text = "Percent" : Dlg.CutSlp.Text = "100" : Dlg.FilSlp.Text = "100"
                                      Dlg.VecLen.Text = "50" : Dlg.LinSpc.Text = "5" : Dlg.AngSpc.Text = "10"
                                      Dlg.DrwLin.Checked = True : Dlg.IntMod.Checked = False : Dlg.CalVol.Checked = False : Dlg.GrpRes.Checked = False
                                      RunJob(Sub() Dlg.Accept.PerformClick(), PadPln.Handle.ToString())
                                  End Sub
            Bricscad.ApplicationServices.Application.ShowModalDialog(Dlg)
        End Using
        Dim VecLst = NewPly3d(PrvIds, "D8BPAD").Where(Function(p) p.Count = 2).ToList()
        Assert.Equal(44, VecLst.Count)
        Assert.All(VecLst, Sub(v)
                               Assert.Equal(100.0, v(1).Z, 6)
                               Assert.Equal(5.0, New Point2d(v(0).X, v(0).Y).GetDistanceTo(New Point2d(v(1).X, v(1).Y)), 6)
                           End Sub)
        Assert.True(PadPln.IsErased)
    End Sub


    ' MapFile.Export MIF: an open three-vertex line goes out as a PLINE and reads back.
    <Fact>
    Public Sub MapFileExport_MifPlineReadsBack()
        Dim SrcPln As New Polyline()
        For Each SrcPnt In {New Point2d(10, 20), New Point2d(30, 20), New Point2d(30, 40)}
            SrcPln.AddVertexAt(SrcPln.NumberOfVertices, SrcPnt, 0, 0, 0)
        Next
        Dim MifFil = TmpFile(".mif")
        Dim OutMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {SrcPln}}
        RunJob(Sub() Assert.True(OutMap.Export(MifFil)))
        Assert.Contains("PLINE 3", File.ReadAllText(MifFil))
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(MifFil))
        Dim InpEnt As Curve = Assert.IsAssignableFrom(Of Curve)(InpMap.Entities.Single())
        Assert.Equal({New Point3d(10, 20, 0), New Point3d(30, 20, 0), New Point3d(30, 40, 0)}, TorneTix.SupExtEntity.Points(InpEnt, 0))
    End Sub

    ' MapFile.Export MOSS: a line below datum keeps its fields 23 wide and reads back.
    <Fact>
    Public Sub MapFileExport_MosNegativeElevationReadsBack()
        Dim SrcPln As New Polyline With {.Elevation = -5}
        SrcPln.AddVertexAt(0, New Point2d(10, 20), 0, 0, 0) : SrcPln.AddVertexAt(1, New Point2d(30, 20), 0, 0, 0)
        Dim MosFil = TmpFile(".mos")
        Dim OutMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {SrcPln}}
        RunJob(Sub() Assert.True(OutMap.Export(MosFil)))
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(MosFil))
        Assert.Equal({New Point3d(10, 20, -5), New Point3d(30, 20, -5)}, TorneTix.SupExtEntity.Points(InpMap.Entities.Single(), 0))
    End Sub

    ' MapFile.Export GeoJSON: a text with extended data goes out with two properties, and the
    ' file parses (an apostrophe in the text too).
    <Fact>
    Public Sub MapFileExport_GeoJsonTextWithDataParses()
        Dim SrcTxt As New DBText With {.Position = New Point3d(500000, 5000000, 0), .TextString = "Smith's Gate"}
        TorneTix.SupExtEntity.SetExtended(SrcTxt, New Dictionary(Of String, String) From {{"NAME", "East"}}, "DSMW_XDATA")
        Dim JsnFil = TmpFile(".geojson")
        Dim OutMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {SrcTxt}}
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Try
            RunJob(Sub() Assert.True(OutMap.Export(JsnFil)))
        Finally
            RunJob(Sub() TorneTix.Project.DwgCodeSet(""))
        End Try
        Using JsnRdr = Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.UTF8.GetBytes(File.ReadAllText(JsnFil)), Xml.XmlDictionaryReaderQuotas.Max)
            Dim PrpElm = XDocument.Load(JsnRdr).Descendants("properties").Single()
            Assert.Equal({"East", "Smith's Gate"}, {PrpElm.Element("NAME").Value, PrpElm.Element("text").Value})
        End Using
    End Sub

    ' MapFile.Export OSM and GPX: an attribute text with an ampersand and an apostrophe goes out
    ' escaped, so both files parse and give the text back.
    <Fact>
    Public Sub MapFileExport_OsmAndGpxAttributeTextParsesBack()
        Dim SrcPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(500000, 5000000, 1), New Point3d(500010, 5000000, 2)}), False)
        TorneTix.SupExtEntity.SetExtended(SrcPly, New Dictionary(Of String, String) From {{"NAME", "Smith & O'Brien"}}, "DSMW_XDATA")
        Dim OutMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {SrcPly}}
        Dim OsmFil = TmpFile(".osm") : Dim GpxFil = TmpFile(".gpx")
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Bricscad.ApplicationServices.Application.SetSystemVariable("USERS1", "O'Brien")
        Try
            RunJob(Sub() Assert.True(OutMap.Export(OsmFil) And OutMap.Export(GpxFil)))
        Finally
            RunJob(Sub() TorneTix.Project.DwgCodeSet(""))
            Bricscad.ApplicationServices.Application.SetSystemVariable("USERS1", "")
        End Try
        Assert.Equal("Smith & O'Brien", XDocument.Load(OsmFil).Descendants("tag").Single().Attribute("v").Value)
        Assert.Equal("O'Brien", XDocument.Load(OsmFil).Descendants("way").Single().Attribute("user").Value)
        Assert.Equal("Smith & O'Brien", XDocument.Load(GpxFil).Descendants("NAME").Single().Value)
    End Sub

    ' MapFile.Import GeoJSON in LF-ended lines: a LineString with empty properties and ones with
    ' none each become a two-vertex line, the last with its pairs written without spaces or over
    ' lines.
    <Fact>
    Public Sub MapFileImport_GeoJsonLinesWithoutPropertiesAreRead()
        Dim JsnFil = TmpFile(".geojson")
        File.WriteAllText(JsnFil, "{""type"": ""FeatureCollection"", ""features"": [" & vbLf &
                          "{""type"": ""Feature"", ""geometry"": {""type"": ""LineString"", ""coordinates"": [" & vbLf & "[15.0, 45.0]," & vbLf & "[15.001, 45.0]" & vbLf & "]}, ""properties"": {}}," & vbLf &
                          "{""type"": ""Feature"", ""geometry"": {""type"": ""LineString"", ""coordinates"": [[15.0, 45.001], [15.001, 45.001]]}}," & vbLf &
                          "{""type"": ""Feature"", ""geometry"": {""type"": ""LineString"", ""coordinates"": [[15.0,45.002],[" & vbLf & "15.001," & vbLf & "45.002]]}}" & vbLf & "]}")
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Try
            RunJob(Sub() InpMap.Import(JsnFil))
        Finally
            RunJob(Sub() TorneTix.Project.DwgCodeSet(""))
        End Try
        Assert.Equal({2, 2, 2}, InpMap.Entities.Select(Function(e) TorneTix.SupExtEntity.Points(e, 0).Count))
    End Sub

    ' MapFile.Import MIF: each MID row goes to the entities of its object (both parts of a
    ' Pline MULTIPLE), after the entities the list already held; an object of no geometry keeps
    ' its row.
    <Fact>
    Public Sub MapFileImport_MidRowsGoToTheirObjects()
        Dim MifFil = TmpFile(".mif")
        File.WriteAllText(MifFil, "Columns 1" & vbLf & "  NAME Char(5)" & vbLf & "Data" & vbLf & "Pline Multiple 2" & vbLf & "2" & vbLf & "0 0" & vbLf & "10 0" & vbLf & "2" & vbLf & "0 5" & vbLf & "10 5" & vbLf & "none" & vbLf & "Line 0 10 10 10" & vbLf)
        File.WriteAllText(Path.ChangeExtension(MifFil, ".mid"), """A""" & vbLf & """X""" & vbLf & """B""" & vbLf)
        Dim InpMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0))}}
        RunJob(Sub() InpMap.Import(MifFil))
        Assert.Equal({"", "A", "A", "B"}, InpMap.Entities.Select(Function(e) String.Join(",", TorneTix.SupExtEntity.GetExtended(e, "DSMW_XDATA").Values)))
    End Sub

    ' MapFile.Import OS MasterMap GML: a cartographic text oriented 900 (tenths of a degree) is
    ' turned a quarter turn.
    <Fact>
    Public Sub MapFileImport_GmlCartographicTextTurnsByItsOrientation()
        Dim GmlFil = TmpFile(".gml")
        File.WriteAllText(GmlFil, "<osgb:FeatureCollection xmlns:osgb='http://www.ordnancesurvey.co.uk/xml/namespaces/osgb' xmlns:gml='http://www.opengis.net/gml'>" &
                          "<osgb:cartographicMember><osgb:CartographicText><osgb:textRendering><osgb:height>3</osgb:height><osgb:orientation>900</osgb:orientation></osgb:textRendering>" &
                          "<osgb:textString>Mill Lane</osgb:textString><osgb:anchorPoint><gml:Point><gml:coordinates>100,200</gml:coordinates></gml:Point></osgb:anchorPoint>" &
                          "</osgb:CartographicText></osgb:cartographicMember></osgb:FeatureCollection>")
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(GmlFil))
        Dim InpTxt As MText = Assert.IsType(Of MText)(InpMap.Entities.Single())
        Assert.Equal("Mill Lane", InpTxt.Contents)
        Assert.Equal(Math.PI / 2, InpTxt.Rotation, 6)
    End Sub

    ' MapFile.Import DLG: after the 15 header rows, the last record is read though the file
    ' does not end in a line break.
    <Fact>
    Public Sub MapFileImport_DlgLastRecordWithoutLineBreakIsRead()
        Dim DlgFil = TmpFile(".dlg")
        File.WriteAllText(DlgFil, String.Concat(Enumerable.Repeat("H" & vbLf, 15)) & "A      " & "10".PadLeft(11) & " " & "20".PadLeft(11))
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(DlgFil))
        Assert.Equal(New Point3d(10, 20, 0), Assert.IsType(Of DBPoint)(InpMap.Entities.Single()).Position)
    End Sub

    ' MapFile.Import PLN: the last string is drawn though the file does not end in a line break.
    <Fact>
    Public Sub MapFileImport_PlnLastStringWithoutLineBreakIsRead()
        Dim PlnFil = TmpFile(".pln")
        File.WriteAllText(PlnFil, "POLYLINE,3,0,00," & vbLf & "0,0,1" & vbLf & "10,0,1")
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(PlnFil))
        Assert.Equal(10.0, Assert.IsType(Of Polyline)(InpMap.Entities.Single()).Length, 6)
    End Sub

    ' MapFile.Import GPX: a waypoint with two links is read, keeping its other elements, and a
    ' track segment with an extensions element, as MapFile.Export writes one, gives its line.
    <Fact>
    Public Sub MapFileImport_GpxWaypointWithTwoLinksAndTrackExtensionsAreRead()
        Dim GpxFil = TmpFile(".gpx")
        File.WriteAllText(GpxFil, "<gpx xmlns='http://www.topografix.com/GPX/1/1'><wpt lat='45' lon='15'><name>Well</name><link href='a'/><link href='b'/></wpt>" &
                          "<trk><trkseg><trkpt lat='45' lon='15'/><trkpt lat='45' lon='16'/><extensions><A>1</A></extensions></trkseg></trk></gpx>")
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(GpxFil))
        Assert.Equal("Well", TorneTix.SupExtEntity.GetExtended(InpMap.Entities.Single(Function(Ent) Not TypeOf Ent Is Polyline), "DSMW_XDATA")("name"))
        Assert.Equal(1.0, InpMap.Entities.OfType(Of Polyline).Single().Length, 6)
    End Sub

    ' MapFile.Import KML: a placemark whose ExtendedData repeats its name as a NAME field is read.
    <Fact>
    Public Sub MapFileImport_KmlNameFieldBesideNameIsRead()
        Dim KmlFil = TmpFile(".kml")
        File.WriteAllText(KmlFil, "<kml><Placemark><name>Well</name><ExtendedData><SchemaData><SimpleData name='NAME'>Well</SimpleData></SchemaData></ExtendedData><Point><coordinates>15,45</coordinates></Point></Placemark></kml>")
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(KmlFil))
        Assert.Equal(New Point3d(15, 45, 0), Assert.IsType(Of DBPoint)(InpMap.Entities.Single()).Position)
    End Sub

    ' MapFile.Import FLT: the description on a block's lettered header goes to that block's line
    ' only; the next block, whose header has none, gets none. A vertex west of the origin is no
    ' header: it stays in its block with its sign.
    <Fact>
    Public Sub MapFileImport_FltHeaderDescriptionGoesToItsBlock()
        Dim FltFil = TmpFile(".flt")
        File.WriteAllText(FltFil, "S10 20 1 Hill" & vbLf & " 11 20 2" & vbLf & "S30 40 3" & vbLf & " -31 40 4" & vbLf)
        Dim InpMap As New TorneTix.MapFile
        RunJob(Sub() InpMap.Import(FltFil))
        Assert.Equal({"Hill", ""}, InpMap.Entities.Select(Function(e) String.Join(",", TorneTix.SupExtEntity.GetExtended(e, "DSMW_XDATA").Values)))
        Assert.Equal({New Point3d(30, 40, 3), New Point3d(-31, 40, 4)}, TorneTix.SupExtEntity.Points(InpMap.Entities(1), 0))
    End Sub


    ' FigLinkOffsets: a figure shorter than one unit loads too, and the form comes back.
    <Fact>
    Public Sub FigLinkOffsets_FigureShorterThanOneUnitLoads()
        Dim FigPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(0, 9100, 10), New Point3d(0.6, 9100, 10)}), False)
        Using Dlg As TorneTix.FigLinkOffsets = FigDlg(FigPly)
            Assert.True(Dlg.Visible)
            Dlg.Close()
        End Using
    End Sub

    ' FigLinkOffsets: a row 2 right and 0.5 down on a 3D line heading east gives a line 2 south,
    ' 0.5 lower; the figure keeps the offset and the new line's handle in DSMW_FEALNKOFS.
    <Fact>
    Public Sub FigLinkOffsets_SavesOffsetLineAndLinkData()
        Dim FigPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(0, 9000, 10), New Point3d(100, 9000, 12)}), False)
        Using Dlg As TorneTix.FigLinkOffsets = FigDlg(FigPly)
            Dlg.FloDir.Text = "Normal"
            ' Cells filled before the row joins the grid (Mono's Rows.Add(values) raises
            ' CellValueChanged with the later cells still empty).
            Dim OfsRow As New Windows.Forms.DataGridViewRow
            OfsRow.CreateCells(Dlg.WrkGrd, 2.0, -0.5, 0)
            Dlg.WrkGrd.Rows.Add(OfsRow)
            RunJob(Sub() Dlg.FigSav.PerformClick())
            ' Open Figure and Recall Last Offsets fill the grid again.
            RunJob(Sub() Dlg.FigLod.PerformClick(), FigPly.Handle.ToString())
            Assert.Equal({2.0, -0.5}, {CDbl(Dlg.WrkGrd(0, 0).Value), CDbl(Dlg.WrkGrd(1, 0).Value)})
            Dlg.GetLst.PerformClick()
            Assert.Equal({2.0, -0.5, 0}, {CDbl(Dlg.WrkGrd(0, 0).Value), CDbl(Dlg.WrkGrd(1, 0).Value), CDbl(Dlg.WrkGrd(2, 0).Value)})
            Dlg.Close()
        End Using
        Dim XdtArr = FigPly.GetXDataForApplication("DSMW_FEALNKOFS").AsArray()
        Assert.Equal({"1.0", "N", "1", "2", "-0.5"}, XdtArr.Skip(1).Take(5).Select(Function(v) Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OfsOid = Db.GetObjectId(False, CType(XdtArr(6).Value, Handle), 0)
            Dim OfsPly As Polyline3d = OfsOid.GetObject(OpenMode.ForRead)
            Assert.Equal({New Point3d(0, 8998, 9.5), New Point3d(100, 8998, 11.5)}, TorneTix.SupExtEntity.Points(OfsPly, 0))
        End Using
    End Sub


    ' SurMassPoints: of four LAS records only the ground-class ones within 90..120 become points,
    ' on the layer of their class row.
    <Fact>
    Public Sub SurMassPoints_LasGroundPointsInElevationRangeAreDrawn()
        Using Dlg As TorneTix.SurMassPoints = MasDlg({42000, 10, 101, 2}, {42001, 10, 150, 2}, {42002, 10, 105, 5}, {42003, 10, 110, 2})
            Dlg.ClaNon.PerformClick()
            Dlg.ClaGrd(0, 2).Value = True : Dlg.ClaGrd(2, 2).Value = "D8BMASGND"
            Dlg.BndApp.Checked = False : Dlg.DisApp.Checked = False : Dlg.IntApp.Checked = False : Dlg.FacApp.Checked = False
            Dlg.ElvApp.Checked = True : Dlg.ElvMin.Value = 90 : Dlg.ElvMax.Value = 120
            Dlg.OutPts.Checked = True : Dlg.PntLay.Text = "D8BMAS"
            RunJob(Sub() Dlg.PrcTog.PerformClick())
            Dlg.Close()
        End Using
        Dim PntLst = Db.StubObjects().OfType(Of DBPoint).Where(Function(p) Not p.IsErased AndAlso p.Position.X >= 42000 AndAlso p.Position.X <= 42003).ToList()
        Assert.Equal({101.0, 110}, PntLst.Select(Function(p) p.Position.Z).OrderBy(Function(z) z))
        Assert.All(PntLst, Sub(p) Assert.Equal("D8BMASGND", p.Layer))
    End Sub

    ' SurMassPoints: a boundary picked away from the file, then Boundary unchecked: the file's
    ' points are all drawn.
    <Fact>
    Public Sub SurMassPoints_UncheckedBoundaryKeepsPointsOutsideIt()
        Dim BndPln = AddPline(New Point2d(42500, 500), New Point2d(42510, 500), New Point2d(42510, 510), New Point2d(42500, 510))
        Using Dlg As TorneTix.SurMassPoints = MasDlg({42100, 10, 101, 2}, {42101, 10, 102, 2})
            Dlg.ClaNon.PerformClick() : Dlg.ClaGrd(0, 2).Value = True
            Dlg.BndApp.Checked = True
            RunJob(Sub() Dlg.BndSel.PerformClick(), BndPln.Handle.ToString())
            Dlg.BndApp.Checked = False : Dlg.DisApp.Checked = False : Dlg.ElvApp.Checked = False : Dlg.IntApp.Checked = False : Dlg.FacApp.Checked = False
            Dlg.OutPts.Checked = True : Dlg.PntLay.Text = "D8BMASBND"
            ' A "No Qualifying Points" message is answered, so the run ends.
            Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
                AddHandler AnsTmr.Tick, Sub(s, e)
                                            For Each BoxFrm In Windows.Forms.Application.OpenForms.OfType(Of Windows.Forms.Form).Where(Function(f) f.Text = Dlg.Text AndAlso f IsNot Dlg AndAlso f.Visible).ToArray()
                                                Dim BoxBtn = BoxFrm.Controls.OfType(Of Windows.Forms.Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK")
                                                If BoxBtn IsNot Nothing Then BoxBtn.PerformClick()
                                            Next
                                        End Sub
                AnsTmr.Start()
                RunJob(Sub() Dlg.PrcTog.PerformClick())
            End Using
            Dlg.Close()
        End Using
        Assert.Equal(2, Db.StubObjects().OfType(Of DBPoint).Count(Function(p) Not p.IsErased AndAlso p.Position.X >= 42100 AndAlso p.Position.X <= 42101))
    End Sub

#End Region

#Region "Rules and error paths"

    <Fact>
    Public Sub MapFileImport_BlnOnePointRecordIsSkippedAndTheNextRead()
        Dim BlnFil = TmpFile(".bln")
        File.WriteAllText(BlnFil, "1,0" & vbLf & "5,5,0" & vbLf & "2,0" & vbLf & "0,0,1" & vbLf & "8,6,1" & vbLf)
        Dim MapFil As New TorneTix.MapFile
        RunJob(Sub() MapFil.Import(BlnFil))
        Dim NewPln As Polyline = Assert.IsType(Of Polyline)(MapFil.Entities.Single())
        Assert.Equal(10.0, NewPln.Length, 6)
    End Sub

    <Fact>
    Public Sub MapLabelsPlnLabAdd_OpenFigureIsReportedAndNotLabelled()
        Dim OpnPln = AddPline(New Point2d(500, 500), New Point2d(520, 500), New Point2d(520, 520))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            DirectCast(Trn.GetObject(OpnPln.ObjectId, OpenMode.ForWrite), Polyline).Closed = False
            Trn.Commit()
        End Using
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Dim OutTxt = RunJob(AddressOf TorneTix.MapLabels.PlnLabAdd, OpnPln.Handle.ToString(), "")
        Assert.Contains("not closed", OutTxt)
        Assert.Empty(Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).OfType(Of MText))
    End Sub

#End Region

End Class
