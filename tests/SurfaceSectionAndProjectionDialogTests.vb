Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>The surface, section and projection dialogs the commands open, run behind their licence checks.</summary>
Public Class SurfaceSectionAndProjectionDialogTests

    ' A TIN surface through the points, made as SurQuiMak makes one.
    Private Shared Sub MakeTin(ByVal SurNam As String, ByVal ParamArray PntArr() As Point3d)
        ' The ParamArray points are copied into a new list for QuickMakeTin, which stores the TIN
        ' under SurNam; every dialog below finds the surface by that name.
        Surfaces.QuickMakeTin(New List(Of Point3d)(PntArr), SurNam)
    End Sub

    ' A square 0..100 surface at Z = BasZ + X / 10 + Y / 10, offset by OrgX.
    Private Shared Sub MakePlane(ByVal SurNam As String, ByVal OrgX As Double)
        ' Five steps of 25 in each direction (0, 25, 50, 75, 100 inclusive) give a 5 x 5 grid of
        ' 25 points.
        Dim PntLst As New List(Of Point3d)
        For PntX As Double = 0 To 100 Step 25
            For PntY As Double = 0 To 100 Step 25
                ' Z uses the local X and Y, before OrgX is added, so every copy of the plane has
                ' the same heights wherever it sits: local (50, 40) gives 5 + 4 = 9 and (50, 60)
                ' gives 11, the ends the section test expects.
                PntLst.Add(New Point3d(OrgX + PntX, PntY, PntX / 10 + PntY / 10))
            Next
        Next
        Surfaces.QuickMakeTin(PntLst, SurNam)
    End Sub

    Private Shared Function AddEntity(ByVal NewEnt As Entity) As ObjectId
        ' Each call commits its own transaction, so the entity is in model space before its id is
        ' returned and a later transaction can open it.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            MdlSpc.AppendEntity(NewEnt)
            ' Registering the new entity with the transaction makes the commit write it to the
            ' database along with the model space change.
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.ObjectId
    End Function

    ' A tagged alignment along Y = 50 from X = OrgX to OrgX + 100 (station 0), with one sample
    ' line across it at X = OrgX + 50, from Y = 40 (left) over 50 to 60, in series SerNam.
    Private Shared Sub MakeAlignment(ByVal AliNam As String, ByVal SerNam As String, ByVal OrgX As Double)
        Dim AliPol As New Polyline()
        ' A straight two-vertex polyline running east along Y = 50, OrgX to OrgX + 100.
        AliPol.AddVertexAt(0, New Point2d(OrgX, 50), 0, 0, 0)
        AliPol.AddVertexAt(1, New Point2d(OrgX + 100, 50), 0, 0, 0)
        Dim AliOid As ObjectId = AddEntity(AliPol)
        Dim SmpPol As New Polyline()
        ' The sample line crosses the alignment at right angles, with its middle vertex on the
        ' alignment at (OrgX + 50, 50).
        SmpPol.AddVertexAt(0, New Point2d(OrgX + 50, 40), 0, 0, 0)
        SmpPol.AddVertexAt(1, New Point2d(OrgX + 50, 50), 0, 0, 0)
        SmpPol.AddVertexAt(2, New Point2d(OrgX + 50, 60), 0, 0, 0)
        AddEntity(SmpPol)
        ' The xdata goes on in a second transaction, after AddEntity has committed both polylines.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Both application names are registered first, because xdata can only be set under an
            ' application name the drawing already knows.
            SupExtDatabase.RegAppAdd(Db, "DSMW_CENTAG")
            SupExtDatabase.RegAppAdd(Db, "DSMW_SECSMP")
            Dim AliEnt As Entity = AliOid.GetObject(OpenMode.ForWrite)
            ' Group 1001 names the application and the 1000 groups follow in order; the alignment
            ' name is the third item, the name the section dialogs later offer in AliLst.
            AliEnt.XData = New ResultBuffer(New TypedValue(1001, "DSMW_CENTAG"), New TypedValue(1000, "1.0"), New TypedValue(1000, AliNam), New TypedValue(1000, "0.0"))
            ' Links the sample line to this alignment's id under series SerNam, which is how
            ' SerLst lists only the picked alignment's series.
            ComSections.SetSampleInfo(SmpPol.ObjectId.GetObject(OpenMode.ForWrite), New ComSections.SampleInfo With {.AliOid = AliOid, .SerNam = SerNam})
            Trn.Commit()
        End Using
    End Sub

    Private Shared Function OnLayer(Of T As Entity)(ByVal LayNam As String) As List(Of T)
        Dim RetLst As New List(Of T)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Walks every model space entity and keeps those of type T whose layer name equals
            ' LayNam exactly.
            For Each EntOid As ObjectId In SupExtDatabase.ModelSpace(Db, OpenMode.ForRead)
                Dim CurEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
                If TypeOf CurEnt Is T AndAlso CurEnt.Layer = LayNam Then RetLst.Add(CType(CurEnt, T))
            Next
            Trn.Commit()
        End Using
        Return RetLst
    End Function

    Private Shared Function Pick(ByVal Cmb As ComboBox, ByVal ItmStr As String) As Boolean
        ' IndexOf gives -1 for an item that is not listed, which clears the selection; setting
        ' SelectedIndex triggers the dialog's response to a pick, which in the section dialogs
        ' fills the next list.
        Cmb.SelectedIndex = Cmb.Items.IndexOf(ItmStr)
        ' False lets the caller's Assert.True fail at the missing item instead of later, at an
        ' empty result.
        Return Cmb.SelectedIndex >= 0
    End Function

#Region "Surfaces"

    ' Contours alone (no border, no triangles) still give the surface's block an insert.
    <Fact>
    Public Sub TinSurface_ContoursAloneAreInserted()
        ' MapDefault is shared by every test, so the three draw switches are saved here and
        ' restored in Finally whatever happens.
        Dim OldBnd = MapDefault.SurDrwBnd, OldTin = MapDefault.SurDrwTin, OldCon = MapDefault.SurDrwCon
        MapDefault.SurDrwBnd = False : MapDefault.SurDrwTin = False : MapDefault.SurDrwCon = True
        Try
            ' Added collects the block references created while the surface is made; the surface's
            ' block takes the surface name.
            Dim NewRef = Added(Of BlockReference)(Sub() MakePlane("MSCONONL", 5000))
            Assert.Single(NewRef, Function(r) r.Name = "MSCONONL")
        Finally
            MapDefault.SurDrwBnd = OldBnd : MapDefault.SurDrwTin = OldTin : MapDefault.SurDrwCon = OldCon
        End Try
    End Sub

    <Fact>
    Public Sub SurDataReport_WritesTheSurfaceStatistics()
        ' Four corners at 10 and 20 plus a centre at 15: the report must count 5 points with
        ' elevations from 10.00 to 20.00.
        MakeTin("MSREP", New Point3d(0, 0, 10), New Point3d(10, 0, 10), New Point3d(10, 10, 20), New Point3d(0, 10, 20), New Point3d(5, 5, 15))
        Dim RepFil As String = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionRep.txt")
        Using Dlg As New SurDataReport
            Dlg.Show()
            Assert.True(Pick(Dlg.SurNam, "MSREP"))
            Dlg.FilNam.Text = RepFil
            Dlg.Accept.PerformClick()
        End Using
        Dim RepTxt As String = IO.File.ReadAllText(RepFil)
        ' Each report line is a statistic name, a tab, then the value, elevations with two
        ' decimals.
        Assert.Contains("NumberOfPoints" & vbTab & "5", RepTxt)
        Assert.Contains("MaxElevation" & vbTab & "20.00", RepTxt)
        Assert.Contains("MinElevation" & vbTab & "10.00", RepTxt)
    End Sub

    <Fact>
    Public Sub SurManager_RenamesExportsImportsAndRemoves()
        MakeTin("MSMAN", New Point3d(0, 0, 1), New Point3d(10, 0, 2), New Point3d(10, 10, 3), New Point3d(0, 10, 4))
        Dim ExpFil As String = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionMan.mst")
        If IO.File.Exists(ExpFil) Then IO.File.Delete(ExpFil)
        Using Dlg As New SurManager
            Dlg.Show()
            ' Clears the grid, then selects the first row whose first cell is SurNam; False when
            ' no row matches, which lets the same helper check that a name is gone.
            Dim SelRow = Function(SurNam As String) As Boolean
                             Dlg.SurGrd.ClearSelection()
                             For Each GrdRow As DataGridViewRow In Dlg.SurGrd.Rows
                                 ' On a single-line If both statements after Then belong to it, so
                                 ' only a match returns True.
                                 If CStr(GrdRow.Cells(0).Value) = SurNam Then GrdRow.Selected = True : Return True
                             Next
                             Return False
                         End Function
            Assert.True(SelRow("MSMAN"))
            Dlg.NewNam.Text = "MSMAN2"
            Dlg.SurRen.PerformClick()
            Assert.True(SelRow("MSMAN2"))
            ' Looking for the old name also clears the grid, so MSMAN2 has to be selected again
            ' before exporting.
            Assert.False(SelRow("MSMAN"))
            ' Export the renamed surface, then import the file under a new name.
            SelRow("MSMAN2")
            Dlg.FilNam.Text = ExpFil
            Dlg.SurExp.PerformClick()
            Assert.True(IO.File.Exists(ExpFil))
            Dlg.NewNam.Text = "MSMAN3"
            ' Import reads the file still named in FilNam and adds it under the name in NewNam.
            Dlg.SurImp.PerformClick()
            Assert.True(SelRow("MSMAN3"))
            ' Column 3 of the imported copy shows 4, the number of points MakeTin gave MSMAN.
            Assert.Equal("4", CStr(Dlg.SurGrd.SelectedRows(0).Cells(3).Value))
            Dlg.SurDel.PerformClick()
            Assert.False(SelRow("MSMAN3"))
        End Using
    End Sub

    ' .tin is a TIN import type that no writer writes: nothing is written and no export is reported.
    <Fact>
    Public Sub SurManager_ExportThatWritesNothingIsNotReported()
        MakeTin("MSEXN", New Point3d(0, 0, 1), New Point3d(10, 0, 2), New Point3d(10, 10, 3), New Point3d(0, 10, 4))
        Using Dlg As New SurManager
            Dlg.Show()
            ' Setting Selected on every row leaves only MSEXN selected, so no ClearSelection is
            ' needed here.
            For Each GrdRow As DataGridViewRow In Dlg.SurGrd.Rows
                GrdRow.Selected = CStr(GrdRow.Cells(0).Value) = "MSEXN"
            Next
            Dlg.FilNam.Text = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionExn.tin")
            ' RunJob returns what the click prints; the export message must be absent.
            Assert.DoesNotContain("Surface Exported", RunJob(AddressOf Dlg.SurExp.PerformClick))
        End Using
    End Sub

    <Fact>
    Public Sub SurColorRange_ColorsEachTriangleByItsBand()
        ' Two triangles: one low (mean 1), one high (mean 9).
        MakeTin("MSCOL", New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(0, 10, 3), New Point3d(10, 10, 12), New Point3d(20, 0, 12))
        ' The two triangles' means are 1 and 9 and the data spans 0 to 12, so two bands split at
        ' 6.
        Using Dlg As New SurColorRange
            Dlg.Show()
            Assert.True(Pick(Dlg.SurNam, "MSCOL"))
            Assert.Equal("0.00", Dlg.MinElv.Text)
            Assert.Equal("12.00", Dlg.MaxElv.Text)
            Dlg.NumRng.Value = 2
            Dlg.RngGen.PerformClick()
            Assert.Equal(2, Dlg.RngGrd.RowCount)
            ' Band edges: the top elevation belongs to the last band, below the first to none.
            Assert.Equal(5, Dlg.RangeColor(0.0))
            Assert.Equal(1, Dlg.RangeColor(12.0))
            Assert.Equal(-1, Dlg.RangeColor(-0.5))
            Dlg.DrwLay.Text = "MSCOLORS"
            Dlg.Accept.PerformClick()
        End Using
        Dim FacLst As List(Of Face) = OnLayer(Of Face)("MSCOLORS")
        Assert.NotEmpty(FacLst)
        For Each CurFac As Face In FacLst
            ' The mean of a face's three vertex elevations decides its band, as the dialog colours
            ' it.
            Dim MidElv As Double = (CurFac.GetVertexAt(0).Z + CurFac.GetVertexAt(1).Z + CurFac.GetVertexAt(2).Z) / 3
            Assert.Equal(If(MidElv < 6, 5, 1), CurFac.ColorIndex)
        Next
    End Sub

    <Fact>
    Public Sub SurMakeSolid_ClosesTheSurfaceToTheBase()
        ' A flat 10 x 10 surface at elevation 10; the dialog offers 10.00 as its base elevation.
        MakeTin("MSSOL", New Point3d(0, 0, 10), New Point3d(10, 0, 10), New Point3d(10, 10, 10), New Point3d(0, 10, 10))
        Using Dlg As New SurMakeSolid
            Dlg.Show()
            Assert.True(Pick(Dlg.SurNam, "MSSOL"))
            Assert.Equal("10.00", Dlg.BasElv.Text)
            Dim SolVol As Double
            Dlg.DrwLay.Text = "MSSOLID"
            ' MakeSolid returns the new mesh's id and hands back the volume through SolVol; the
            ' base here is 4.0, so the solid is 10 x 10 x 6 = 600.
            Dim SolOid As ObjectId = Dlg.MakeSolid(4.0, SolVol)
            Assert.False(SolOid.IsNull)
            ' A 10 x 10 top 6 above the base.
            Assert.Equal(600.0, SolVol, 6)
        End Using
        Dim MshLst As List(Of PolyFaceMesh) = OnLayer(Of PolyFaceMesh)("MSSOLID")
        Assert.Single(MshLst)
        ' 4 top and 4 base vertices, 2 + 2 triangles and 4 walls.
        Assert.Equal("8 vertices 8 faces", MshLst(0).ToString)
    End Sub

    <Fact>
    Public Sub SurMultiProc_ExportsEachCheckedSurface()
        MakeTin("MSMUL1", New Point3d(0, 0, 1), New Point3d(10, 0, 2), New Point3d(10, 10, 3))
        MakeTin("MSMUL2", New Point3d(0, 0, 4), New Point3d(10, 0, 5), New Point3d(10, 10, 6))
        Dim OutFol As String = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionMul")
        ' The folder is emptied and recreated so the file list afterwards holds only what this run
        ' wrote.
        If IO.Directory.Exists(OutFol) Then IO.Directory.Delete(OutFol, True)
        IO.Directory.CreateDirectory(OutFol)
        Using Dlg As New SurMultiProc
            Dlg.Show()
            ' Checking items by their listed names leaves any other surfaces in the drawing
            ' unchecked.
            Dlg.SurLst.SetItemChecked(Dlg.SurLst.Items.IndexOf("MSMUL1"), True)
            Dlg.SurLst.SetItemChecked(Dlg.SurLst.Items.IndexOf("MSMUL2"), True)
            Dlg.PrcExp.Checked = True
            Dlg.OutFol.Text = OutFol
            Dlg.OutExt.Text = ".mst"
            Dlg.Accept.PerformClick()
        End Using
        ' One file per checked surface, named after it with the chosen extension; the names are
        ' sorted before comparing.
        Assert.Equal({"MSMUL1.mst", "MSMUL2.mst"}, IO.Directory.GetFiles(OutFol).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
    End Sub

#End Region

#Region "Sections"

    <Fact>
    Public Sub SecSampleSurface_DrawsTheGroundAlongTheSampleLine()
        MakePlane("MSSEC", 1000)
        MakeAlignment("MSALI1", "MSSER1", 1000)
        ' A second alignment with its own series shows that SerLst is filtered by the picked
        ' alignment.
        MakeAlignment("MSALI3", "MSSER3", 3000)
        Using Dlg As New SecSampleSurface
            Dlg.Show()
            Assert.True(Pick(Dlg.AliLst, "MSALI1"))
            ' Only the picked alignment's series are listed, not MSALI3's.
            Assert.Equal({"MSSER1"}, Dlg.SerLst.Items.Cast(Of Object).Select(Function(i) i.ToString))
            Assert.True(Pick(Dlg.SerLst, "MSSER1"))
            Assert.True(Pick(Dlg.SurNam, "MSSEC"))
            Dlg.DrwLay.Text = "MSSECSUR"
            Dlg.Accept.PerformClick()
        End Using
        Dim SecLst As List(Of Polyline3d) = OnLayer(Of Polyline3d)("MSSECSUR")
        Assert.Single(SecLst)
        Dim SecPts As List(Of Point3d) = SupExtEntity.Points(SecLst(0), 0)
        ' TIN edges pass through the centre vertex (50), which comes once.
        Assert.Equal({40.0, 50.0, 60.0}, SecPts.Select(Function(p) Math.Round(p.Y, 6)))
        ' Z = X / 10 + Y / 10 on the plane, local X = 50: 9 at the left end, 11 at the right.
        Assert.Equal(9.0, SecPts.First.Z, 6)
        Assert.Equal(11.0, SecPts.Last.Z, 6)
        ' Item 0 of the xdata is the application name, so index 3 is the fourth group, holding the
        ' series name.
        Assert.Equal("MSSER1", CStr(SecLst(0).GetXDataForApplication("DSMW_SECSRC").AsArray()(3).Value))
    End Sub

    <Fact>
    Public Sub SecSampleObjects_AndSecReview_CrossingsBecomeASectionSource()
        MakeAlignment("MSALI2", "MSSER2", 2000)
        ' Crosses the sample line at (2050, 45) at a constant Z of 3.
        Dim OidOne As ObjectId = AddEntity(New Line(New Point3d(2040, 45, 3), New Point3d(2060, 45, 3)))
        ' Rises from 5 to 9 and crosses the sample line half way along, at (2050, 55).
        Dim OidTwo As ObjectId = AddEntity(New Line(New Point3d(2040, 55, 5), New Point3d(2060, 55, 9)))
        ' A 3D line along the alignment with a vertex on the sample line's own (centre) vertex.
        Dim OidThr As ObjectId = AddEntity(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(2040, 50, 2), New Point3d(2050, 50, 4), New Point3d(2060, 50, 2)}), False))
        Using Dlg As New SecSampleObjects
            Dlg.Show()
            Assert.True(Pick(Dlg.AliLst, "MSALI2"))
            Assert.True(Pick(Dlg.SerLst, "MSSER2"))
            ' ObjSel reads the object handles from console input, separated by spaces and ended by
            ' a line break.
            Console.SetIn(New IO.StringReader(OidOne.Handle.ToString & " " & OidTwo.Handle.ToString & " " & OidThr.Handle.ToString & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.DrwLay.Text = "MSSECOBJ"
            Dlg.Accept.PerformClick()
        End Using
        Dim SecLst As List(Of Polyline3d) = OnLayer(Of Polyline3d)("MSSECOBJ")
        Assert.Single(SecLst)
        Dim SecPts As List(Of Point3d) = SupExtEntity.Points(SecLst(0), 0)
        Assert.Equal(3, SecPts.Count)
        Assert.Equal(New Point3d(2050, 45, 3), SecPts(0))
        Assert.Equal(New Point3d(2050, 50, 4), SecPts(1))
        ' Graded half way along the second line: 5 to 9 gives 7.
        Assert.Equal(New Point3d(2050, 55, 7), SecPts(2))
        ' The review lists the source's offsets from the alignment, left negative.
        Using Rev As New SecReview
            Rev.Show()
            Assert.True(Pick(Rev.AliLst, "MSALI2"))
            Assert.True(Pick(Rev.SerLst, "MSSER2"))
            Assert.Equal(1, Rev.StaLst.Items.Count)
            ' Station 50 is the crossing at X = 2050 less the alignment's start at X = 2000.
            Assert.Equal(50.0, CDbl(Rev.StaLst.Items(0)), 6)
            Assert.Equal(3, Rev.OfsGrd.RowCount)
            ' Column 1 is the offset and column 2 the elevation: the crossing at Y = 45 lies 5
            ' from the alignment at Y = 50 on the negative side, elevation 3.
            Assert.Equal({"-5.00", "3.00"}, {CStr(Rev.OfsGrd.Item(1, 0).Value), CStr(Rev.OfsGrd.Item(2, 0).Value)})
            ' The crossing at Y = 55 gives offset +5 and the graded elevation 7.
            Assert.Equal({"5.00", "7.00"}, {CStr(Rev.OfsGrd.Item(1, 2).Value), CStr(Rev.OfsGrd.Item(2, 2).Value)})
        End Using
    End Sub

#End Region

#Region "Projections"

    ' The drawing is put on UTM zone 33N (meters); the alternate system is LL84.
    Private Shared Sub AssignUtm()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Setting the code writes to the drawing, so it runs inside a committed transaction.
            Project.DwgCodeSet("UTM84-33N")
            Trn.Commit()
        End Using
        ' The alternate system is read from the registry, which the alternate list and cursor
        ' tracker then show.
        SupExtRegistry.RegPutValue("MapWorks", "PrjAltCrd", "AltSys", "LL84")
    End Sub

    <Fact>
    Public Sub PrjFindSystem_ListsTheZoneHoldingThePointAndAssignsIt()
        Using Dlg As New PrjFindSystem
            Dlg.Show()
            Dlg.PntNor.Text = "5000000"
            ' An easting of 500000 lies on a UTM zone's central meridian, inside every zone's
            ' easting range.
            Dlg.PntEas.Text = "500000"
            Dlg.SysFnd.PerformClick()
            Dim SysLst = Dlg.SysGrd.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToList
            Assert.Contains("UTM84-33N", SysLst)
            ' Easting outside every zone's bounds finds nothing.
            Dlg.PntEas.Text = "900000"
            Dlg.SysFnd.PerformClick()
            Assert.Equal(0, Dlg.SysGrd.RowCount)
        End Using
        ' In a unitless drawing a lat/long point finds LL84, listed also under its EPSG code 4326;
        ' the one picked is assigned by its alias.
        Dim OldUni = Db.Insunits, OldCod = Project.DwgCodeGet()
        Db.Insunits = UnitsValue.Undefined
        Try
            Using Dlg As New PrjFindSystem
                Dlg.Show()
                Dlg.PntNor.Text = "45.25"
                Dlg.PntEas.Text = "15.5"
                Dlg.SysFnd.PerformClick()
                Dlg.SysGrd.ClearSelection()
                ' Exactly one listed row must carry 4326 in its first column; it is the only row
                ' selected before accepting.
                Dlg.SysGrd.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "4326").Selected = True
                Dlg.Accept.PerformClick()
            End Using
            Assert.Equal("LL84", Project.DwgCodeGet())
        Finally
            Db.Insunits = OldUni
            ' Restored in Finally so later tests see the original projection even if an assertion
            ' fails.
            Project.DwgCodeSet(OldCod)
        End Try
    End Sub

    <Fact>
    Public Sub PrjAltList_ListsPickedPointsInTheAlternateSystem()
        AssignUtm()
        Using Dlg As New PrjAltList
            Dlg.Show()
            Assert.Equal("LL84", Dlg.SysNam.Text)
            ' One picked point, then an empty line to end picking.
            Console.SetIn(New IO.StringReader("500000,0" & vbLf & vbLf))
            Dlg.PikPnt.PerformClick()
            Assert.Equal(1, Dlg.PntGrd.RowCount)
            ' On the central meridian at the equator: 15E, 0N.
            Assert.Equal("0.00000000", CStr(Dlg.PntGrd.Item(3, 0).Value))
            Assert.Equal("15.00000000", CStr(Dlg.PntGrd.Item(4, 0).Value))
        End Using
    End Sub

    <Fact>
    Public Sub PrjBlkPlace_InsertsTheBlockAtTheConvertedCoordinates()
        AssignUtm()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block is added only when missing, so a rerun in the same drawing does not add it
            ' twice.
            If SupExtDatabase.BlockRecByName(Db, "MSBLK", OpenMode.ForRead) Is Nothing Then SupExtDatabase.BlockAdd(Db, "MSBLK")
            Trn.Commit()
        End Using
        Using Dlg As New PrjBlkPlace
            Dlg.Show()
            Dlg.SysNam.Text = "LL84"
            Assert.True(Pick(Dlg.BlkNam, "MSBLK"))
            Dlg.DrwLay.Text = "MSBLKPLC"
            ' Latitude 0, longitude 15 and elevation 12.5, which converts to easting 500000,
            ' northing 0 in zone 33N.
            Dlg.CrdGrd.Rows.Add(New Object() {"0", "15", "12.5"})
            ' A row with empty first and third cells places no block, so a single insert is
            ' expected.
            Dlg.CrdGrd.Rows.Add(New Object() {"", "15", ""})
            Dlg.Accept.PerformClick()
        End Using
        Dim BlkLst As List(Of BlockReference) = OnLayer(Of BlockReference)("MSBLKPLC")
        Assert.Single(BlkLst)
        Assert.Equal(500000.0, BlkLst(0).Position.X, 3)
        Assert.Equal(0.0, BlkLst(0).Position.Y, 3)
        Assert.Equal(12.5, BlkLst(0).Position.Z, 6)
    End Sub

    <Fact>
    Public Sub PrjGnisQuery_ReadsTheNamesListAndDrawsCheckedPlaces()
        AssignUtm()
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionNames.txt")
        ' Pipe-separated names with a header line; rows 2 to 4 are each excluded, by state, by
        ' coordinates of 0,0 and by name.
        IO.File.WriteAllText(SrcFil, "FEATURE_ID|FEATURE_NAME|FEATURE_CLASS|STATE_ALPHA|COUNTY_NAME|PRIM_LAT_DEC|PRIM_LONG_DEC" & vbLf &
                                     "1|Equator Rock|Summit|XX|Alpha|0.0|15.0" & vbLf &
                                     "2|Rock Creek|Stream|YY|Beta|1.0|15.0" & vbLf &
                                     "3|Nowhere Rock|Summit|XX|Alpha|0|0" & vbLf &
                                     "4|Sand Hill|Summit|XX|Alpha|2.0|15.0" & vbLf)
        Using Dlg As New PrjGnisQuery
            Dlg.Show()
            Dlg.QryUrl.Text = SrcFil
            Dlg.QryNam.Text = "rock"
            Dlg.QrySta.Text = "XX"
            Dlg.QrySrc.PerformClick()
            ' "rock" in any case, state XX, and places without coordinates left out.
            Assert.Equal(1, Dlg.ResGrd.RowCount)
            Assert.Equal("Equator Rock", CStr(Dlg.ResGrd.Item(1, 0).Value))
            ' Column 0 is the check box; only checked places are drawn.
            Dlg.ResGrd.Item(0, 0).Value = True
            Dlg.DrwLay.Text = "MSPLACES"
            Dlg.Accept.PerformClick()
        End Using
        Dim TxtLst As List(Of MText) = OnLayer(Of MText)("MSPLACES")
        Assert.Single(TxtLst)
        Assert.Equal("Equator Rock", TxtLst(0).Contents)
        ' Latitude 0, longitude 15 lands at easting 500000, northing 0, as in the block placement
        ' case.
        Assert.Equal(500000.0, TxtLst(0).Location.X, 3)
        Assert.Equal(0.0, TxtLst(0).Location.Y, 3)
    End Sub

    <Fact>
    Public Sub PrjGnisQuery_ReadsFromALoopbackService()
        ' Port 0 makes the system pick a free port, read back from LocalEndpoint.
        Dim LsnSrv As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        LsnSrv.Start()
        Dim SrvPrt As Integer = CType(LsnSrv.LocalEndpoint, Net.IPEndPoint).Port
        Dim ReqLin As String = ""
        Dim SrvTsk = Task.Run(Sub()
                                  Using CliSoc = LsnSrv.AcceptTcpClient(), CliStr = CliSoc.GetStream()
                                      Dim RdrStr As New IO.StreamReader(CliStr)
                                      ReqLin = RdrStr.ReadLine()
                                      ' Reads header lines until the blank line that ends them; in
                                      ' VB a Nothing from end of stream also compares equal to an
                                      ' empty string, so the loop stops there too.
                                      Do While RdrStr.ReadLine() <> ""
                                      Loop
                                      Dim BodStr As String = "FEATURE_NAME|PRIM_LAT_DEC|PRIM_LONG_DEC" & vbLf & "Mount Test|45.5|15.5" & vbLf
                                      ' The body is plain ASCII, so its character count equals its
                                      ' byte count in Content-Length.
                                      Dim OutByt = System.Text.Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & BodStr.Length & vbCrLf & vbCrLf & BodStr)
                                      CliStr.Write(OutByt, 0, OutByt.Length)
                                  End Using
                              End Sub)
        Try
            ' QueryText puts the name into the {0} slot of the URL, escaped; the space arrives as
            ' %20.
            Dim ResTxt As String = PrjGnisQuery.QueryText("http://127.0.0.1:" & SrvPrt & "/names?q={0}", "Mount Test")
            ' Waiting for the server task makes sure ReqLin has been written before it is checked.
            Assert.True(SrvTsk.Wait(10000))
            Assert.Contains("/names?q=Mount%20Test", ReqLin)
            Dim ResLst = PrjGnisQuery.ParseNames(ResTxt, "mount", "")
            Assert.Single(ResLst)
            ' Items 0, 4 and 5 of a parsed row hold the name, latitude and longitude from the
            ' body.
            Assert.Equal({"Mount Test", "45.5", "15.5"}, {ResLst(0)(0), ResLst(0)(4), ResLst(0)(5)})
        Finally
            ' Stopping the listener in Finally releases the port even when an assertion fails.
            LsnSrv.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PrjCursorTrack_ShowsTheHoveredPointInEachSystem()
        AssignUtm()
        ' The tracker is a control, so it is hosted on a form that is shown before the hover is
        ' sent.
        Using Frm As New Form, Trk As New PrjCursorTrack
            Frm.Controls.Add(Trk)
            Frm.Show()
            ' StubHover stands in for the cursor moving over the drawing at the given point.
            SupExtEditor.ActEdt.StubHover(New Point3d(500000, 0, 0), Nothing)
            Assert.Equal("500000.000", Trk.DwgEas.Text)
            Assert.Equal("15.00000000", Trk.GeoLon.Text)
            ' In the alternate system, LL84, the point at the equator gives northing 0.
            Assert.Equal("0.00000000", Trk.AltNor.Text)
            ' Switched off, the hover leaves the fields as they were.
            Trk.TrkOnn.Checked = False
            SupExtEditor.ActEdt.StubHover(New Point3d(600000, 0, 0), Nothing)
            Assert.Equal("500000.000", Trk.DwgEas.Text)
        End Using
    End Sub

#End Region

#Region "Lidar"

    <Fact>
    Public Sub SurLidarEdit_ReclassifiesListedClassesInsideTheWindow()
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath, "SurfaceSectionLid.las")
        ' Two inside the window, one of them class 1, and one outside.
        WriteLas(SrcFil, {5, 5, 1, 1}, {6, 6, 1, 7}, {50, 50, 1, 1})
        Dim OutFil As String
        Using Frm As New Form, Edt As New SurLidarEdit
            Frm.Controls.Add(Edt)
            Frm.Show()
            Edt.FilNam.Text = SrcFil
            ' The output name is derived from the input when FilNam is set: the input name with
            ' _Edit added before the extension.
            OutFil = Edt.OutNam.Text
            Assert.EndsWith("SurfaceSectionLid_Edit.las", OutFil)
            Edt.OldCls.Text = "1"
            Edt.NewCls.Value = 2
            ' The two window corners, each on its own line of console input.
            Console.SetIn(New IO.StringReader("1,1" & vbLf & "10,10" & vbLf))
            Edt.PikWin.PerformClick()
            Edt.Accept.PerformClick()
        End Using
        Dim LasRdr As New LASzip.Net.laszip()
        LasRdr.open_reader(OutFil, False)
        Dim ClsLst As New List(Of Byte)
        For PntIdx As Integer = 1 To CInt(LasRdr.header.number_of_point_records)
            LasRdr.read_point()
            ClsLst.Add(LasRdr.point.classification)
        Next
        LasRdr.close_reader()
        ' Points are read back in file order: only the inside point of class 1 becomes 2; class 7
        ' and the outside point keep theirs.
        Assert.Equal(New Byte() {2, 7, 1}, ClsLst.ToArray)
    End Sub

#End Region

End Class
