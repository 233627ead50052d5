Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The projection, section and profile dialogs, run as a licensed user reaches them.</summary>
Public Class ProjectionAndSectionDialogTests

    ' Appends the entity to model space and returns its id.
    Private Shared Function AddEnt(ByVal NewEnt As Entity) As ObjectId
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.ObjectId
    End Function

    ' A straight alignment from 0,Y to Len,Y starting at station 0.
    Private Shared Function AddAlign(ByVal AliNam As String, ByVal OrgY As Double, ByVal AliLen As Double) As ObjectId
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(0, OrgY, 0), 0), New TorneTix.Vertex3d(New Point3d(AliLen, OrgY, 0), 0)}
        Return TorneTix.Alignments.CreateFromPoly(VtxLst, AliNam, 0).HorOid
    End Function

    ' A straight alignment of length 100 with sample lines every 50 (and at both ends), 10 each side.
    Private Shared Sub AddSmp(ByVal AliNam As String, ByVal OrgY As Double)
        AddAlign(AliNam, OrgY, 100)
        Using Dlg As New TorneTix.SecSampleLines
            Dlg.Show()
            Dlg.AliLst.SelectedItem = AliNam
            Dlg.StaInt.Text = "50" : Dlg.MaxLft.Text = "10" : Dlg.MaxRgt.Text = "10"
            Dlg.SmpBeg.Checked = True : Dlg.SmpEnd.Checked = True : Dlg.SmpPcs.Checked = False
            Dlg.SmpAdd.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
    End Sub

    ' The entities in the drawing tagged with the application.
    Private Shared Function Tagged(Of T As Entity)(ByVal AppNam As String) As List(Of T)
        Return Db.StubObjects().OfType(Of T).Where(Function(e) Not e.IsErased AndAlso e.GetXDataForApplication(AppNam) IsNot Nothing).ToList
    End Function

    ' Adds a block definition holding one line from 0,0 to Wid,Hgt.
    Private Shared Sub AddBlock(ByVal BlkNam As String, ByVal Wid As Double, ByVal Hgt As Double)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            Dim BlkRec As New BlockTableRecord With {.Name = BlkNam}
            BlkTbl.Add(BlkRec)
            Trn.AddNewlyCreatedDBObject(BlkRec, True)
            Dim NewLin As New Line(New Point3d(0, 0, 0), New Point3d(Wid, Hgt, 0))
            BlkRec.AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
        End Using
    End Sub

    ' SecInsMul: the checked section blocks of an alignment go in one column, each one block
    ' height plus the gap above the last.
    <Fact>
    Public Sub SecInsert_StacksSectionBlocks()
        AddBlock("D9C 1+000", 40, 10)
        AddBlock("D9C 1+050", 40, 10)
        Using Dlg As New TorneTix.SecInsert
            Dlg.Show()
            Dlg.AliLst.Items.Add("D9C")
            Dlg.AliLst.SelectedItem = "D9C"
            Assert.Equal(2, Dlg.SecLst.CheckedItems.Count)
            Dlg.InsHor.Text = "1000" : Dlg.InsVer.Text = "2000"
            Dlg.GapDis.Text = "5" : Dlg.MaxDis.Text = "500" : Dlg.DrwLay.Text = "D9CSections"
            Dlg.Accept.PerformClick()
        End Using
        Dim InsLst = Db.StubObjects().OfType(Of BlockReference)().Where(Function(r) Not r.IsErased AndAlso r.Layer = "D9CSections").OrderBy(Function(r) r.Position.Y).ToList
        Assert.Equal(2, InsLst.Count)
        Assert.Equal(New Point3d(1000, 2000, 0), InsLst(0).Position)
        Assert.Equal(New Point3d(1000, 2015, 0), InsLst(1).Position)
    End Sub

    ' SecInsMul sheet array: a section that crosses Max Dist ends the column; the next column
    ' starts the column's widest section (80) plus the gap to the right, not the last one's (40).
    <Fact>
    Public Sub SecInsert_NextColumnClearsWidestSection()
        AddBlock("D9CW 1+000", 80, 10)
        AddBlock("D9CW 1+050", 40, 10)
        AddBlock("D9CW 1+100", 40, 10)
        Using Dlg As New TorneTix.SecInsert
            Dlg.Show()
            Dlg.AliLst.Items.Add("D9CW")
            Dlg.AliLst.SelectedItem = "D9CW"
            Dlg.DrwMth.SelectedIndex = 0
            Dlg.InsHor.Text = "1000" : Dlg.InsVer.Text = "2000"
            Dlg.GapDis.Text = "5" : Dlg.MaxDis.Text = "20" : Dlg.DrwLay.Text = "D9CWSections"
            Dlg.Accept.PerformClick()
        End Using
        Dim InsLst = Db.StubObjects().OfType(Of BlockReference)().Where(Function(r) Not r.IsErased AndAlso r.Layer = "D9CWSections").Select(Function(r) r.Position).ToList
        Assert.Equal({New Point3d(1000, 2000, 0), New Point3d(1000, 2015, 0), New Point3d(1085, 2000, 0)}, InsLst)
    End Sub

    ' The web elevation mesh rests on MeshIndex: four corners of a square give two faces.
    <Fact>
    Public Sub MeshIndex_SquareGivesTwoFaces()
        Dim PntLst As New List(Of Point3d) From {New Point3d(0, 0, 1), New Point3d(10, 0, 2), New Point3d(10, 10, 3), New Point3d(0, 10, 4)}
        Dim FacLst As List(Of Integer) = TorneTix.SupExtPoint3d.MeshIndex(PntLst)
        Assert.Equal(8, FacLst.Count)
        Assert.Equal(3, FacLst(0))
        Assert.Equal(3, FacLst(4))
        Assert.Equal({0, 1, 2, 3}, FacLst.Where(Function(v, i) i Mod 4 <> 0).Distinct.OrderBy(Function(v) v).ToArray)
    End Sub

    ' PrjXmlFil: a LandXML point and a surface breakline in LL84 (north east elevation) are rewritten in UTM zone 33N.
    <Fact>
    Public Sub PrjLandXmlFile_ProjectsCgPoints()
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_src.xml")
        Dim TarFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_tar.xml")
        IO.File.WriteAllText(SrcFil, "<?xml version='1.0'?><LandXML xmlns='http://www.landxml.org/schema/LandXML-1.2'>" &
            "<Units><Metric linearUnit='meter'/></Units>" &
            "<Application name='x' desc='x' version='1' manufacturer='x' manufacturerURL='x' timeStamp='x'/>" &
            "<CgPoints><CgPoint name='P1'>0 15 12.5</CgPoint></CgPoints>" &
            "<Surfaces><Surface name='S1'><SourceData><Breaklines><Breakline><PntList3D>0 15 1 0.001 15 2</PntList3D></Breakline></Breaklines></SourceData>" &
            "<Definition surfType='TIN' elevMin='1' elevMax='1'><Pnts><P id='1'>0 15 1</P></Pnts></Definition></Surface></Surfaces></LandXML>")
        Using Dlg As New TorneTix.PrjLandXmlFile
            Dlg.Show()
            Dlg.SrcFil.Text = SrcFil : Dlg.TarFil.Text = TarFil
            Dlg.SrcCod.Text = "LL84" : Dlg.TarCod.Text = "UTM84-33N"
            Dlg.Accept.PerformClick()
        End Using
        Dim XmlDoc As New Xml.XmlDocument
        XmlDoc.Load(TarFil)
        Dim CrdVal = XmlDoc.GetElementsByTagName("CgPoint")(0).InnerText.Split(" "c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray
        Assert.Equal(0, CrdVal(0), 3)
        Assert.Equal(500000, CrdVal(1), 3)
        Assert.Equal(12.5, CrdVal(2), 3)
        ' A breakline with no Feature, which LandXML allows, is projected too.
        CrdVal = XmlDoc.GetElementsByTagName("PntList3D")(0).InnerText.Split(" "c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray
        Assert.Equal(6, CrdVal.Length)
        Assert.Equal(500000, CrdVal(1), 3)
    End Sub

    ' PrjXmlFil: metres to feet (a feet system added for the run); an alignment with no Profile,
    ' which LandXML allows, is still rescaled and the file written.
    <Fact>
    Public Sub PrjLandXmlFile_AlignmentWithoutProfileToFeet()
        TorneTix.Project.Initialize()
        Dim SysTbl As Data.DataTable = GetType(TorneTix.Project).GetField("SysTbl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim FtRow As Data.DataRow = SysTbl.NewRow()
        FtRow.ItemArray = SysTbl.Select("AutCod = 'UTM84-33N'")(0).ItemArray
        FtRow("AutCod") = "UTM84-33NF" : FtRow("UniVal") = 2 : FtRow("PrjStr") = "+proj=utm +zone=33 +datum=WGS84 +units=ft +no_defs"
        SysTbl.Rows.Add(FtRow)
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_ali.xml")
        Dim TarFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_ali_ft.xml")
        IO.File.Delete(TarFil)
        IO.File.WriteAllText(SrcFil, "<?xml version='1.0'?><LandXML xmlns='http://www.landxml.org/schema/LandXML-1.2'>" &
            "<Units><Metric linearUnit='meter'/></Units>" &
            "<Application name='x' desc='x' version='1' manufacturer='x' manufacturerURL='x' timeStamp='x'/>" &
            "<Alignments><Alignment name='A1' length='100' staStart='0'><CoordGeom><Line><Start>0 500000</Start><End>100 500000</End></Line></CoordGeom></Alignment></Alignments></LandXML>")
        Try
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PrjXmlFil", "SrcCod", "UTM84-33N")
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PrjXmlFil", "TarCod", "UTM84-33NF")
            Using Dlg As New TorneTix.PrjLandXmlFile
                Dlg.Show()
                Dlg.SrcFil.Text = SrcFil : Dlg.TarFil.Text = TarFil
                Dlg.Accept.PerformClick()
            End Using
        Finally
            SysTbl.Rows.Remove(FtRow)
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PrjXmlFil", "TarCod", "UTM84-33N")
        End Try
        Dim XmlDoc As New Xml.XmlDocument
        XmlDoc.Load(TarFil)
        Assert.Equal(100 / 0.3048, Double.Parse(XmlDoc.GetElementsByTagName("Alignment")(0).Attributes("length").Value, Globalization.CultureInfo.InvariantCulture), 3)
        Assert.Equal("foot", XmlDoc.GetElementsByTagName("Imperial")(0).Attributes("linearUnit").Value)
    End Sub

    ' PrjObjTrn: the selected points are moved from LL84 into UTM zone 33N in place.
    <Fact>
    Public Sub PrjObjectTran_TransformsSelectedPoints()
        Dim PntOne As New DBPoint(New Point3d(15, 0, 0)), PntTwo As New DBPoint(New Point3d(15, 1, 0))
        AddEnt(PntOne) : AddEnt(PntTwo)
        Using Dlg As New TorneTix.PrjObjectTran
            Dlg.Show()
            Dlg.SrcTxt.Text = "LL84" : Dlg.TarTxt.Text = "UTM84-33N"
            Dlg.EndNon.Checked = True
            Console.SetIn(New IO.StringReader(PntOne.Handle.ToString & " " & PntTwo.Handle.ToString & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal(500000, PntOne.Position.X, 3)
        Assert.Equal(0, PntOne.Position.Y, 3)
        Assert.Equal(500000, PntTwo.Position.X, 3)
        ' One degree of latitude on the central meridian: about 110.6 km.
        Assert.InRange(PntTwo.Position.Y, 110500, 110700)
    End Sub

    ' SecSmpLin: stations 0, 100, 200 of the alignment get sample lines 10 left and right,
    ' tagged DSMW_SECSMP with the series.
    <Fact>
    Public Sub SecSampleLines_DrawsTaggedSampleLines()
        AddAlign("D9CSMP", 5000, 200)
        Using Dlg As New TorneTix.SecSampleLines
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "D9CSMP"
            Dlg.StaInt.Text = "100" : Dlg.MaxLft.Text = "10" : Dlg.MaxRgt.Text = "10"
            Dlg.SmpBeg.Checked = True : Dlg.SmpEnd.Checked = True : Dlg.SmpPcs.Checked = False
            Dlg.SmpAdd.PerformClick()
            Assert.Equal(3, Dlg.SmpGrd.RowCount)
            Dlg.Accept.PerformClick()
        End Using
        Dim SmpLst = Tagged(Of Polyline)("DSMW_SECSMP").Where(Function(p) p.GetPoint3dAt(1).Y = 5000).OrderBy(Function(p) p.GetPoint3dAt(1).X).ToList
        Assert.Equal({0.0, 100.0, 200.0}, SmpLst.Select(Function(p) Math.Round(p.GetPoint3dAt(1).X, 6)).ToArray)
        Assert.Equal(20, SmpLst(1).GetPoint3dAt(0).DistanceTo(SmpLst(1).GetPoint3dAt(2)), 6)
        Assert.Equal("D9CSMP-Samples", CStr(SmpLst(1).GetXDataForApplication("DSMW_SECSMP").AsArray()(3).Value))
    End Sub

    ' SecGenVue: a section line across the alignment becomes a section view block with the
    ' station label and the ground line (offset against elevation).
    <Fact>
    Public Sub SecGenerate_DrawsSectionView()
        Dim AliOid As ObjectId = AddAlign("D9CGEN", 6000, 100)
        ' Three sections, made out of station order: the list shows them sorted by station.
        For Each SecSta In {50, 80, 20}
            Dim SecPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(SecSta, 5990, 101), New Point3d(SecSta, 6000, 103), New Point3d(SecSta, 6010, 102)}), False)
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_SECSRC")
                TorneTix.ComSections.SetSectionInfo(SecPly, New TorneTix.ComSections.SectionInfo With {.AliOid = AliOid, .SerNam = "Ground"})
                Trn.Commit()
            End Using
            AddEnt(SecPly)
        Next
        Using Dlg As New TorneTix.SecGenerate
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "D9CGEN"
            Assert.Equal({20.0, 50.0, 80.0}, Dlg.SecGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Select(Function(r) Math.Round(CDbl(r.Cells(1).Value), 3)).ToArray)
            Assert.Equal(101.0, CDbl(Dlg.SecGrd.Item(5, 1).Value), 3)
            Assert.Equal(103.0, CDbl(Dlg.SecGrd.Item(6, 1).Value), 3)
            Dlg.Accept.PerformClick()
        End Using
        Dim BlkRec As BlockTableRecord = Nothing
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            Dim BlkLst = BlkTbl.Cast(Of ObjectId).Select(Function(i) CType(i.GetObject(OpenMode.ForRead), BlockTableRecord)).Where(Function(b) b.Name.StartsWith("D9CGEN ")).ToList
            Assert.Equal(3, BlkLst.Count)
            BlkRec = BlkLst.First(Function(b) b.Name.Contains("50"))
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList
            Assert.Contains(EntLst.OfType(Of MText), Function(m) m.Contents.Contains("50"))
            Assert.Contains(EntLst.OfType(Of Polyline), Function(p) p.NumberOfVertices = 3 AndAlso Math.Abs(p.GetPoint3dAt(1).Y - 103) < 0.001)
            Trn.Commit()
        End Using
    End Sub

    ' PrjCnvLat: latitude/longitude lines (decimal degrees) are converted to UTM zone 33N in the
    ' grid and written to a point file.
    <Fact>
    Public Sub PrjCnvLatLon_ConvertsLinesAndWritesFile()
        Dim PntFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_cnv.csv")
        If IO.File.Exists(PntFil) Then IO.File.Delete(PntFil)
        Using Dlg As New TorneTix.PrjCnvLatLon
            Dlg.Show()
            Dlg.SrcTxt.Text = "LL84" : Dlg.TarTxt.Text = "UTM84-33N"
            Dlg.UseDPD.Checked = True
            Dlg.RawTxt.Text = "P1,0,15,12.5,TREE OAK" & vbCrLf & "P2,1,15,20.0,POLE POWER"
            Dlg.PrcDat.PerformClick()
            Assert.Equal(2, Dlg.ResGrd.RowCount)
            Assert.Equal(0, CDbl(Dlg.ResGrd.Item(1, 0).Value), 3)
            Assert.Equal(500000, CDbl(Dlg.ResGrd.Item(2, 0).Value), 3)
            Dlg.OutFil.Checked = True : Dlg.PntFil.Text = PntFil
            Dlg.Accept.PerformClick()
        End Using
        Dim FilTxt As String = IO.File.ReadAllText(PntFil)
        Assert.Contains("P1", FilTxt)
        Assert.Contains("500000", FilTxt)
        Assert.Contains("POLE", FilTxt)
    End Sub

    ' ProPolyline: a 3D polyline's profile (distance along against elevation) is drawn as a view
    ' block and inserted at the picked point.
    <Fact>
    Public Sub ProPolyline_InsertsProfileView()
        Dim PthPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(0, 7000, 10), New Point3d(30, 7000, 14), New Point3d(60, 7040, 12)}), False)
        AddEnt(PthPly)
        Dim VewNam As String
        Using Dlg As New TorneTix.ProPolyline
            Dlg.Show()
            Dlg.StaPth.Checked = True : Dlg.VerScl.Text = "1"
            Console.SetIn(New IO.StringReader(PthPly.Handle.ToString & vbLf & "100,7100" & vbLf))
            Dlg.PlnSel.PerformClick()
            VewNam = Dlg.ProNam.Text
            Assert.Equal("10.00", Dlg.ElvMin.Text)
            Dlg.Accept.PerformClick()
        End Using
        Dim InsRef = Db.StubObjects().OfType(Of BlockReference).Single(Function(r) Not r.IsErased AndAlso r.Name = VewNam)
        Assert.Equal(New Point3d(100, 7100, 0), InsRef.Position)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = InsRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim VewPly = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Polyline).Single(Function(p) p.NumberOfVertices = 3)
            ' Distances run along the 3D line: 30.27 + 50.04.
            Assert.Equal(Math.Sqrt(30 ^ 2 + 4 ^ 2) + Math.Sqrt(30 ^ 2 + 40 ^ 2 + 2 ^ 2), VewPly.GetPoint2dAt(2).X, 6)
            Assert.Equal(12, VewPly.GetPoint2dAt(2).Y, 6)
            Trn.Commit()
        End Using
    End Sub

    ' ProPolyline: a path drawn against the alignment still gives the grid's left edge at its
    ' lowest station (25) and the right edge at its highest (75), rounded out to the interval.
    <Fact>
    Public Sub ProPolyline_ReversedPathKeepsGridOrder()
        AddAlign("D9CPROREV", 7300, 100)
        Dim PthPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(75, 7300, 10), New Point3d(25, 7300, 12)}), False)
        AddEnt(PthPly)
        Using Dlg As New TorneTix.ProPolyline
            Dlg.Show()
            Dlg.StaAli.Checked = True : Dlg.AliNam.SelectedItem = "D9CPROREV" : Dlg.HorInt.Text = "10"
            RunJob(Sub() Dlg.PlnSel.PerformClick(), PthPly.Handle.ToString)
            Assert.Equal({"20.00", "80.00"}, {Dlg.GrdLft.Text, Dlg.GrdRgt.Text})
            Dlg.Cancel.PerformClick()
        End Using
    End Sub

    ' PrjAltSet: Reset gives LL84 with its EPSG alias; Accept stores the templates with "\P"
    ' line breaks in the session values.
    <Fact>
    Public Sub PrjAltSysSet_ResetAndAcceptStoreTemplates()
        Using Dlg As New TorneTix.PrjAltSysSet
            Dlg.Show()
            Dlg.ResPrm.PerformClick()
            Assert.Equal("4326", Dlg.SysAli.Text)
            Assert.Equal("<Y>" & vbCrLf & "<X>", Dlg.SphTpl.Text)
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal("LL84", TorneTix.AppSupport.AppAltSys)
        Assert.Equal("N:<Y>\PE:<X>", TorneTix.AppSupport.AppAltPln)
    End Sub

    ' PrjExlPrc: without both rows nothing runs (Excel is not asked) and the dialog stays open;
    ' the systems are kept for the next opening.
    <Fact>
    Public Sub PrjExcelParse_NoRowsStaysOpenAndKeepsSystems()
        Using Dlg As New TorneTix.PrjExcelParse
            Dlg.Show()
            Dlg.SrcTxt.Text = "LL84" : Dlg.TarTxt.Text = "UTM84-33N"
            Dlg.RowBeg.Text = "" : Dlg.RowEnd.Text = "9"
            Dlg.Accept.PerformClick()
            Assert.True(Dlg.Visible)
            Dlg.Close()
        End Using
        Using Dlg As New TorneTix.PrjExcelParse
            Dlg.Show()
            Assert.Equal("UTM84-33N", Dlg.TarTxt.Text)
            Assert.Contains("Zone 33", Dlg.TarDes.Text)
            Dlg.Close()
        End Using
    End Sub

    ' PrjExlPrc on the running Excel: rows and columns are taken from the selected cells, and each
    ' row's latitude/longitude (B, C) is written back as UTM northing/easting (D, E).
    <Fact>
    Public Sub PrjExcelParse_SelectedRowsAndColumnsAreConverted()
        Dim ExlApp As New TorneTix.Office.ExcelApplication
        ExlApp.Cells(2, 2).Value = "1" : ExlApp.Cells(2, 3).Value = "15"
        Using Dlg As New TorneTix.PrjExcelParse
            Dlg.Show()
            Dlg.SrcTxt.Text = "LL84" : Dlg.TarTxt.Text = "UTM84-33N"
            For Each SelBtn In {Dlg.RowBge, Dlg.RowEge, Dlg.SrcNge, Dlg.SrcEge, Dlg.TarNge, Dlg.TarEge}
                ExlApp.Selection = ExlApp.Cells(2, Array.IndexOf({Dlg.SrcNge, Dlg.SrcEge, Dlg.TarNge, Dlg.TarEge}, SelBtn) + 2)
                SelBtn.PerformClick()
            Next
            Assert.Equal({"2", "2", "B", "C", "D", "E"}, {Dlg.RowBeg.Text, Dlg.RowEnd.Text, Dlg.SrcNor.Text, Dlg.SrcEas.Text, Dlg.TarNor.Text, Dlg.TarEas.Text})
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal(500000, CDbl(ExlApp.Cells(2, 5).Value), 3)
        Assert.Equal(110530.16, CDbl(ExlApp.Cells(2, 4).Value), 1)
    End Sub

    ' PrjDwgSys: the drawing system is stored and its extents drawn as a closed rectangle.
    <Fact>
    Public Sub PrjDwgSysSet_StoresSystemAndDrawsExtents()
        Using Dlg As New TorneTix.PrjDwgSysSet
            Dlg.Show()
            Dlg.SysNam.Text = "UTM84-33N"
            Dlg.DrwExt.Checked = True : Dlg.ZomExt.Checked = False : Dlg.SetUni.Checked = False
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal("UTM84-33N", TorneTix.Project.DwgCodeGet())
        Dim ExtPly = Db.StubObjects().OfType(Of Polyline).Last(Function(p) Not p.IsErased AndAlso p.Closed AndAlso p.NumberOfVertices = 4)
        Assert.Equal(New Point2d(166021, 0), ExtPly.GetPoint2dAt(0))
        Assert.Equal(New Point2d(833979, 9329005), ExtPly.GetPoint2dAt(2))
    End Sub

    ' PrjDwgSys's picker (ComSysSelect): the system chosen in the category's grid comes back to the dialog.
    <Fact>
    Public Sub ComSysSelect_PickedSystemReturnsToTheDialog()
        Using Dlg As New TorneTix.PrjDwgSysSet, AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        For Each SelDlg In Windows.Forms.Application.OpenForms.OfType(Of TorneTix.ComSysSelect).Where(Function(f) f.Visible).ToArray()
                                            SelDlg.CatLst.Text = TorneTix.Project.FindCategory("UTM84-33N")
                                            Dim RowIdx = SelDlg.WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "UTM84-33N").Index
                                            SelDlg.WrkGrd.CurrentCell = SelDlg.WrkGrd(0, RowIdx)
                                            SelDlg.Accept.PerformClick()
                                            ' Mono's grid raises SelectionChanged while it is disposed (.NET's does not): emptied first.
                                            SelDlg.WrkGrd.Rows.Clear()
                                        Next
                                    End Sub
            Dlg.Show()
            Dlg.SysNam.Text = "LL84"
            AnsTmr.Start()
            Dlg.SysSel.PerformClick()
            Assert.Equal("UTM84-33N", Dlg.SysNam.Text)
            Dlg.Cancel.PerformClick()
        End Using
    End Sub

    ' PrjAltGrd: a picked window in a UTM drawing is rounded out to the 100 m interval and saved
    ' as a block of grid lines (3 rows, 4 columns) with its settings in XData; in lat/long each
    ' line is drawn once.
    <Fact>
    Public Sub PrjAltGrid_SavesGridBlock()
        TorneTix.Project.DwgCodeSet("UTM84-33N")
        ' The window 1010,2050-1290,2150 picked in the system at the interval, checked, then saved.
        Dim SaveGrid As Action(Of String, String, Action(Of TorneTix.PrjAltGrid)) = Sub(SysNam, IntVal, PikChk)
                                                                                       Using Dlg As New TorneTix.PrjAltGrid
                                                                                           Dlg.Show()
                                                                                           Dlg.SysNam.Text = SysNam
                                                                                           Dlg.SysSel.Focus() : Dlg.SysNam.Focus()
                                                                                           Dlg.IntVal.Text = IntVal
                                                                                           Console.SetIn(New IO.StringReader("1010,2050" & vbLf & "1290,2150" & vbLf))
                                                                                           Dlg.CrdPik.PerformClick()
                                                                                           PikChk(Dlg)
                                                                                           Dlg.TbrSav.PerformClick()
                                                                                           Dlg.Close()
                                                                                       End Using
                                                                                   End Sub
        SaveGrid("UTM84-33N", "100", Sub(Dlg)
                                         Assert.Equal(1000.0, CDbl(Dlg.LowEas.Text))
                                         Assert.Equal(2200.0, CDbl(Dlg.HghNor.Text))
                                     End Sub)
        Dim GrdRef = Tagged(Of BlockReference)("DSCS_ALTGRID").Last()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = GrdRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim PlyLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Polyline).ToList
            Assert.Equal(7, PlyLst.Count)
            Assert.Contains(PlyLst, Function(p) p.GetPoint2dAt(0).GetDistanceTo(New Point2d(1000, 2000)) < 0.001 AndAlso p.GetPoint2dAt(p.NumberOfVertices - 1).GetDistanceTo(New Point2d(1300, 2000)) < 0.001)
            Trn.Commit()
        End Using
        Assert.Equal("UTM84-33N", CStr(GrdRef.GetXDataForApplication("DSCS_ALTGRID").AsArray()(2).Value))
        ' In lat/long by 15" the window is 2 rows by 3 columns; the summed degree steps land a
        ' rounding short of the last ones, which are still drawn once each.
        SaveGrid("LL84", "15", Sub(Dlg)
                               End Sub)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = Tagged(Of BlockReference)("DSCS_ALTGRID").Last().BlockTableRecord.GetObject(OpenMode.ForRead)
            Assert.Equal(5, BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Polyline).Count)
            Trn.Commit()
        End Using
    End Sub

    ' SelVueSel: an inserted section view block (name with "+") is listed with the offset and
    ' elevation range of its lines.
    <Fact>
    Public Sub SecViewSelect_ListsViewWithRanges()
        AddBlock("V9C 2+050", 40, 12)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            Dim NewRef As New BlockReference(New Point3d(9000, 9000, 0), BlkTbl("V9C 2+050"))
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewRef)
            Trn.AddNewlyCreatedDBObject(NewRef, True)
            Trn.Commit()
        End Using
        ' The palette as SecVueSel builds it.
        Dim VuePal As New Bricscad.Windows.PaletteSet("D9CVueSel", Guid.NewGuid())
        Dim VueSel As New TorneTix.SecViewSelect
        VuePal.Add("SelVueSel", VueSel)
        VuePal.Visible = True
        VueSel.SecLst.SelectedItem = "V9C 2+050"
        Assert.Equal("0.00", VueSel.OfsMin.Text)
        Assert.Equal("40.00", VueSel.OfsMax.Text)
        Assert.Equal("12.00", VueSel.ElvMax.Text)
        VuePal.Visible = False
    End Sub

    ' SelVueSel: a block named with "+" as its last character is left out, and the views are
    ' still listed.
    <Fact>
    Public Sub SecViewSelect_NameEndingInPlusLeftOut()
        Dim RefLst As New List(Of BlockReference)
        For Each BlkNam In {"V9E 3+050", "V9E 3+"}
            AddBlock(BlkNam, 40, 12)
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
                Dim NewRef As New BlockReference(New Point3d(9100, 9000, 0), BlkTbl(BlkNam))
                TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewRef)
                Trn.AddNewlyCreatedDBObject(NewRef, True)
                Trn.Commit()
                RefLst.Add(NewRef)
            End Using
        Next
        Dim VuePal As New Bricscad.Windows.PaletteSet("D9EVueSel", Guid.NewGuid())
        Dim VueSel As New TorneTix.SecViewSelect
        Try
            VuePal.Add("SelVueSel", VueSel)
            VuePal.Visible = True
            Assert.Contains("V9E 3+050", VueSel.SecLst.Items.Cast(Of String))
            Assert.DoesNotContain("V9E 3+", VueSel.SecLst.Items.Cast(Of String))
        Finally
            VuePal.Visible = False
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                For Each OldRef In RefLst
                    CType(OldRef.ObjectId.GetObject(OpenMode.ForWrite), Entity).Erase()
                Next
                Trn.Commit()
            End Using
        End Try
    End Sub

    ' ComWebElev offline: without a key Bing is not asked; one point gives no elevation and a
    ' list gives no values.
    <Fact>
    Public Sub ComWebElev_BingWithoutKeyGivesNoElevations()
        Dim WebElv As New TorneTix.ComWebElev(TorneTix.ComWebElev.WebProvider.Bing)
        Assert.Equal(Double.MinValue, WebElv.ElevAtPoint(New Point3d(15, 45, 0)))
        Assert.Empty(WebElv.ElevAtPoints(New List(Of Point3d) From {New Point3d(15, 45, 0), New Point3d(15.1, 45, 0)}))
    End Sub

    ' SecSmpLid: ground-class LAS points within the tolerance of a sample line become a 3D
    ' polyline snapped to the line, ordered along it; other classes and far points are left out.
    <Fact>
    Public Sub SecSampleLidar_DrawsSectionFromLasPoints()
        AddSmp("D9CLID", 8000)
        Dim LasNam As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_smp.las")
        WriteLas(LasNam, {50.5, 7995, 101, 2}, {49.8, 8004, 103, 2}, {50, 8000, 200, 5}, {75, 8000, 150, 2})
        Using Dlg As New TorneTix.SecSampleLidar
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "D9CLID"
            Assert.Equal("D9CLID-Samples", Dlg.SerLst.Text)
            Dlg.FilNam.Text = LasNam : Dlg.OfsTol.Text = "1" : Dlg.ClsStr.Text = "2"
            Dlg.DrwLst.Text = "3dPolyline" : Dlg.DrwLay.Text = "D9CLidar"
            Dlg.SnpLin.Checked = True : Dlg.OrdOfs.Checked = True
            Dlg.Accept.PerformClick()
        End Using
        Dim SecPly = Db.StubObjects().OfType(Of Polyline3d).Single(Function(p) Not p.IsErased AndAlso p.Layer = "D9CLidar")
        Dim VtxLst As New List(Of Point3d)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each VtxOid As ObjectId In SecPly
                VtxLst.Add(CType(VtxOid.GetObject(OpenMode.ForRead), PolylineVertex3d).Position)
            Next
            Trn.Commit()
        End Using
        Assert.Equal(2, VtxLst.Count)
        Assert.Equal({50.0, 50.0}, VtxLst.Select(Function(v) Math.Round(v.X, 6)).ToArray)
        Assert.Equal(New Double() {101, 103}, VtxLst.OrderBy(Function(v) v.Y).Select(Function(v) Math.Round(v.Z, 6)).ToArray)
        EraseSection(SecPly)
    End Sub

    ' SecSmpLid in chain order: from the first point along the line, each next vertex is the
    ' nearest point not yet taken, whatever the file order; each point is drawn once.
    <Fact>
    Public Sub SecSampleLidar_ChainOrderTakesEachNearestPointOnce()
        AddSmp("D9CCHN", 8200)
        Dim LasNam As String = IO.Path.Combine(IO.Path.GetTempPath(), "d9c_chn.las")
        WriteLas(LasNam, {50, 8192, 101, 2}, {50, 8206, 104, 2}, {50, 8194, 102, 2}, {50, 8198, 103, 2})
        Dim NewPts As List(Of DBPoint)
        Using Dlg As New TorneTix.SecSampleLidar
            Dlg.Show()
            Dlg.AliLst.SelectedItem = "D9CCHN"
            Dlg.FilNam.Text = LasNam : Dlg.OfsTol.Text = "1" : Dlg.ClsStr.Text = "2"
            Dlg.DrwLst.Text = "Points" : Dlg.DrwLay.Text = "D9CChain"
            Dlg.SnpLin.Checked = True : Dlg.OrdCha.Checked = True
            NewPts = Added(Of DBPoint)(Sub() Dlg.Accept.PerformClick())
        End Using
        Assert.Equal(New Double() {8206, 8198, 8194, 8192}, NewPts.Select(Function(p) Math.Round(p.Position.Y, 6)).ToArray)
    End Sub

    ' ProSmpSur: a two-point path across a sloping surface is sampled every 0.2 units, its end
    ' once (0, 0.2, ..., 25, the summed steps falling short of 25 by rounding); the view block
    ' goes in at the picked point, the points in plan.
    <Fact>
    Public Sub ProSample_SamplesSurfaceAlongPath()
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(30000, 0, 100), New Point3d(30100, 0, 110), New Point3d(30100, 100, 110), New Point3d(30000, 100, 100)}, "D9CPRO")
        Using Dlg As New TorneTix.ProSample
            Dlg.Show()
            For SurIdx = 0 To Dlg.SurLst.Items.Count - 1
                Dlg.SurLst.SetItemChecked(SurIdx, CStr(Dlg.SurLst.Items(SurIdx)) = "D9CPRO")
            Next
            Dlg.SmpDis.Text = "0.2" : Dlg.HorInt.Text = "10" : Dlg.VerInt.Text = "1"
            Console.SetIn(New IO.StringReader("30000,50" & vbLf & "30025,50" & vbLf & "0,-5000" & vbLf))
            Dlg.PikPts.PerformClick()
            Assert.Equal("100.00", Dlg.ElvMin.Text)
            Assert.Equal("102.50", Dlg.ElvMax.Text)
            Assert.Equal("30.00", Dlg.GrdRgt.Text)
            Assert.Equal("103.00", Dlg.GrdTop.Text)
            Dlg.ProNam.Text = "D9CPROSMP" : Dlg.DrwPts.Checked = True
            Dlg.Accept.PerformClick()
        End Using
        Dim InsRef = Db.StubObjects().OfType(Of BlockReference).Single(Function(r) Not r.IsErased AndAlso r.Name = "D9CPROSMP")
        Assert.Equal(New Point3d(0, -5000, 0), InsRef.Position)
        Assert.Equal(Enumerable.Range(0, 126).Select(Function(k) Math.Round(30000 + k * 0.2, 6)), Db.StubObjects().OfType(Of DBPoint).Where(Function(p) Not p.IsErased AndAlso p.Layer = "D9CPRO").Select(Function(p) Math.Round(p.Position.X, 6)))
    End Sub

    ' ProIntObj: a picked line crossing two contours (100 at 20, 104 at 50) on the checked layer
    ' gives a profile from distance 0 to 30; the view block goes in at the picked point.
    <Fact>
    Public Sub ProObjects_ProfilesFenceCrossings()
        TorneTix.SupExtDatabase.LayerAdd(Db, "D9CPRO", 3)
        For Each CntDef In {New Double() {20, 100}, New Double() {50, 104}}
            Dim CntPly As New Polyline With {.Layer = "D9CPRO", .Elevation = CntDef(1)}
            CntPly.AddVertexAt(0, New Point2d(CntDef(0), 10000), 0, 0, 0)
            CntPly.AddVertexAt(1, New Point2d(CntDef(0), 10020), 0, 0, 0)
            AddEnt(CntPly)
        Next
        Using Dlg As New TorneTix.ProObjects
            Dlg.Show()
            Dlg.SelNon.PerformClick()
            Dlg.ProLay.SetItemChecked(Dlg.ProLay.Items.IndexOf("D9CPRO"), True)
            Console.SetIn(New IO.StringReader("0,10010" & vbLf & "80,10010" & vbLf))
            Dlg.PikPts.PerformClick()
            Assert.Equal("100.00", Dlg.ElvMin.Text)
            Assert.Equal("104.00", Dlg.ElvMax.Text)
            Dlg.ProNam.Text = "D9CPROOBJ" : Dlg.VerScl.Text = "1"
            Console.SetIn(New IO.StringReader("500,10500" & vbLf))
            Dlg.Accept.PerformClick()
        End Using
        Dim InsRef = Db.StubObjects().OfType(Of BlockReference).Single(Function(r) Not r.IsErased AndAlso r.Name = "D9CPROOBJ")
        Assert.Equal(New Point3d(500, 10500, 0), InsRef.Position)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = InsRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim VewPly = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Polyline).Single()
            Assert.Equal({New Point2d(0, 100), New Point2d(30, 104)}, {VewPly.GetPoint2dAt(0), VewPly.GetPoint2dAt(1)})
            Trn.Commit()
        End Using
    End Sub

    ' ProIntObj: a picked text is refused as the profile path and the pick is asked again.
    <Fact>
    Public Sub ProObjects_RefusesNonCurvePath()
        Dim TxtOid As ObjectId = AddEnt(New DBText With {.Position = New Point3d(0, 10600, 0), .TextString = "D9C"})
        Using Dlg As New TorneTix.ProObjects
            Dlg.Show()
            Assert.Contains("Selection Error", RunJob(Sub() Dlg.PikObj.PerformClick(), TxtOid.Handle.ToString, "*cancel*"))
            Assert.False(Dlg.Accept.Enabled)
        End Using
    End Sub

    ' ProIntObj: a second fence that crosses nothing leaves no profile, so OK is disabled again.
    <Fact>
    Public Sub ProObjects_EmptySecondPickDisablesAccept()
        TorneTix.SupExtDatabase.LayerAdd(Db, "D9CPRS", 3)
        Dim CntPly As New Polyline With {.Layer = "D9CPRS", .Elevation = 100}
        CntPly.AddVertexAt(0, New Point2d(20, 10700), 0, 0, 0)
        CntPly.AddVertexAt(1, New Point2d(20, 10720), 0, 0, 0)
        AddEnt(CntPly)
        Using Dlg As New TorneTix.ProObjects
            Dlg.Show()
            Dlg.SelNon.PerformClick()
            Dlg.ProLay.SetItemChecked(Dlg.ProLay.Items.IndexOf("D9CPRS"), True)
            RunJob(Sub() Dlg.PikPts.PerformClick(), "0,10710", "80,10710")
            Assert.True(Dlg.Accept.Enabled)
            RunJob(Sub() Dlg.PikPts.PerformClick(), "0,10790", "80,10790")
            Assert.False(Dlg.Accept.Enabled)
        End Using
    End Sub

    ' SecConPts on the points, added as group AliNam, along the alignment AliNam; returns the section line.
    Private Shared Function SecRun(ByVal AliNam As String, ByVal PntLst As List(Of TorneTix.SurveyPoint)) As Polyline3d
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Points.Add(PntLst, True, AliNam)
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.SecConnect
            Dlg.Show()
            Dlg.GrpLst.SelectedItem = AliNam : Dlg.AliLst.SelectedItem = AliNam
            Dlg.DrwLay.Text = AliNam : Dlg.CenTol.Text = "0.5" : Dlg.DefTol.Text = "1"
            Dlg.MaxLft.Text = "50" : Dlg.MaxRgt.Text = "50" : Dlg.DelOld.Checked = False
            Dlg.Accept.PerformClick()
        End Using
        Return Db.StubObjects().OfType(Of Polyline3d).Single(Function(p) Not p.IsErased AndAlso p.Layer = AliNam)
    End Function

    ' SecConPts: three points of a group square to the alignment at station 50 (centre, 10 left,
    ' 10 right) are joined into one section line, ordered left to right. (Without points in the
    ' chosen group Accept stops at a MsgBox, so the group is filled first.)
    <Fact>
    Public Sub SecConnect_JoinsSquarePointsIntoSection()
        AddAlign("D9CZCON", 11000, 100)
        Dim PntLst As New List(Of TorneTix.SurveyPoint)
        For Each PntVal In {New Double() {11000, 100}, New Double() {11010, 101}, New Double() {10990, 99}}
            PntLst.Add(New TorneTix.SurveyPoint With {.Point = "C" & PntVal(1), .Easting = 50, .Northing = PntVal(0), .Elevation = PntVal(1), .RawDescription = "GND"})
        Next
        Dim SecPly = SecRun("D9CZCON", PntLst)
        Assert.Equal({New Point3d(50, 11010, 101), New Point3d(50, 11000, 100), New Point3d(50, 10990, 99)}, TorneTix.SupExtEntity.Points(SecPly, 0))
        Assert.Equal("D9CZCON-Sections", TorneTix.ComSections.GetSectionInfo(SecPly, False).SerNam)
        EraseSection(SecPly)
    End Sub

    ' SecConPts: a point surveyed twice at the same place (10 left) is joined once; the section
    ' is still built from centre, left and right.
    <Fact>
    Public Sub SecConnect_TwiceSurveyedPointJoinedOnce()
        AddAlign("D9CZCDU", 11500, 100)
        Dim PntLst As New List(Of TorneTix.SurveyPoint)
        For Each PntVal In {New Double() {11500, 100}, New Double() {11510, 101}, New Double() {11510, 101}, New Double() {11490, 99}}
            PntLst.Add(New TorneTix.SurveyPoint With {.Point = "<Auto>", .Easting = 50, .Northing = PntVal(0), .Elevation = PntVal(1), .RawDescription = "GND"})
        Next
        Dim SecPly = SecRun("D9CZCDU", PntLst)
        Assert.Equal({New Point3d(50, 11510, 101), New Point3d(50, 11500, 100), New Point3d(50, 11490, 99)}, TorneTix.SupExtEntity.Points(SecPly, 0))
        EraseSection(SecPly)
    End Sub

    ' SecPolyProps: a 3D line crossing the alignment at station 40 on its middle vertex is tagged
    ' DSMW_SECSRC with the series, the station and the lengths back (-10) and forward (15).
    <Fact>
    Public Sub SecCmdUtilsPolyProperties_TagsCrossingSection()
        Dim AliOid As ObjectId = AddAlign("D9CZPP", 12000, 100)
        Dim SecPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(40, 11990, 1), New Point3d(40, 12000, 2), New Point3d(40, 12015, 3)}), False)
        AddEnt(SecPly)
        Console.SetIn(New IO.StringReader(SecPly.Handle.ToString & vbLf & AliOid.Handle.ToString & vbLf & "Ground" & vbLf))
        TorneTix.SecCmdUtils.PolyProperties()
        Dim XdtVal = SecPly.GetXDataForApplication("DSMW_SECSRC").AsArray().Select(Function(v) CStr(v.Value)).ToArray
        Assert.Equal({"1.0", "D9CZPP", "Ground", (40.0).ToString(TorneTix.MapDefault.AliStaFmt), "-10.00", "15.00"}, XdtVal.Skip(1))
        EraseSection(SecPly)
    End Sub

    ' SecGenerate lists every tagged section of the drawing (GetAllSectionIds ignores its
    ' alignment), so sections made here are taken out again.
    Private Shared Sub EraseSection(ByVal SecEnt As Entity)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Trn.GetObject(SecEnt.ObjectId, OpenMode.ForWrite).Erase()
            Trn.Commit()
        End Using
    End Sub

End Class
