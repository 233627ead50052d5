Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The drawing, curve, alignment label, point, scale, parcel, pipe, legend and extended data command modules, run behind their licence checks as a licensed user reaches them.</summary>
Public Class DrawingPointAndPipeCommandTests

    ' Runs a job with the prompts answered by the lines; returns the ids it added to the drawing.
    Private Shared Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of ObjectId)
        ' Every object id present before the job is kept in a set; the same listing taken after
        ' the job, minus these ids, leaves only what the job added.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        ' All answers are joined with line feeds plus a final one, so each prompt reads one line;
        ' an empty string gives an empty line.
        Console.SetIn(New IO.StringReader(String.Join(vbLf, LinArr) & vbLf))
        JobAct()
        ' Ids are compared rather than objects, so the same object opened twice still matches.
        Return Db.StubObjects().Select(Function(o) o.ObjectId).Where(Function(i) Not OldIds.Contains(i)).ToList()
    End Function

    ' Adds a line to model space and returns it.
    Private Shared Function AddLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Line
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' ModelSpace returns the record, and its ObjectId is reopened for write in this
            ' transaction so the append belongs to it.
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).ObjectId, OpenMode.ForWrite)
            Dim NewLin As New Line(BegPnt, EndPnt)
            MdlSpc.AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
            ' The line is returned after the commit; callers here use only its ObjectId and
            ' Handle, opening it again when they need its data.
            Return NewLin
        End Using
    End Function

    ' Adds a polyline through the places (x, y, ...); returns its handle.
    Private Shared Function AddPln(ByVal IsClo As Boolean, ByVal ParamArray XyArr() As Double) As String
        ' XyArr holds x, y pairs; an odd count makes the last pass read past the end and throw.
        Dim NewPln As New Polyline()
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            ' Using NumberOfVertices as the index appends each vertex after the ones already
            ' added.
            NewPln.AddVertexAt(NewPln.NumberOfVertices, New Point2d(XyArr(Idx), XyArr(Idx + 1)), 0, 0, 0)
        Next
        NewPln.Closed = IsClo
        Return AddEnt(NewPln)
    End Function

    ' The entities of one type among the ids that are still in the drawing.
    Private Shared Function Live(Of T As Entity)(ByVal OidLst As List(Of ObjectId)) As List(Of T)
        ' GetObject is asked to open erased objects too, so it does not throw on them; TryCast
        ' then drops other types and the filter drops erased ones.
        Return OidLst.Select(Function(i) TryCast(i.GetObject(OpenMode.ForRead, True), T)).Where(Function(e) e IsNot Nothing AndAlso Not e.IsErased).ToList()
    End Function

    Private Shared Function Vtxs(ByVal WrkPln As Polyline) As List(Of Point2d)
        ' Vertex positions in index order, as 2D points.
        Return Enumerable.Range(0, WrkPln.NumberOfVertices).Select(Function(i) WrkPln.GetPoint2dAt(i)).ToList()
    End Function

    ' Posts survey points at the places (east, north) with the drawing's point symbol; returns their handles.
    Private Shared Function AddSurPnts(ByVal ParamArray XyArr() As Double) As List(Of String)
        Dim PntLst As New List(Of SurveyPoint)
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            ' Each point gets an automatic number, elevation 10 and description DRW; the Thiessen
            ' test reads the 10 back from the cell data.
            PntLst.Add(New SurveyPoint With {.Point = "<Auto>", .Easting = XyArr(Idx), .Northing = XyArr(Idx + 1), .Elevation = 10, .RawDescription = "DRW"})
        Next
        Dim OidLst As List(Of ObjectId) = Nothing
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Points.Add runs inside a committed transaction; the returned ids become handle
            ' strings that answer selection prompts.
            OidLst = TorneTix.Points.Add(PntLst, True, "")
            Trn.Commit()
        End Using
        Return OidLst.Select(Function(i) i.Handle.ToString()).ToList()
    End Function

#Region "Jobs"

    <Fact>
    Public Sub CrvPntPntPnt_ThreePointsDrawTheArcThroughThem()
        ' The points (5000,0), (5010,10) and (5020,0) are each 10 from (5010,0), so they lie on
        ' the circle with that centre and radius 10.
        Dim NewIds = RunJob(AddressOf TorneTix.CrvCmdUtils.PntPntPnt, "5000,0", "5010,10", "5020,0")
        ' Single picks the one arc among the added ids; anything else the job adds is ignored.
        Dim NewArc As Arc = NewIds.Select(Function(i) TryCast(i.GetObject(OpenMode.ForRead), Arc)).Single(Function(a) a IsNot Nothing)
        Assert.Equal(5010.0, NewArc.Center.X, 6)
        Assert.Equal(0.0, NewArc.Center.Y, 6)
        Assert.Equal(10.0, NewArc.Radius, 6)
    End Sub

    <Fact>
    Public Sub ExtDataCopy_TargetTakesTheSourceValues()
        Dim SrcLin = AddLine(New Point3d(6000, 0, 0), New Point3d(6010, 0, 0))
        Dim TrgLin = AddLine(New Point3d(6000, 5, 0), New Point3d(6010, 5, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered before any extended data is written under it.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            Dim SrcEnt As Entity = SrcLin.ObjectId.GetObject(OpenMode.ForWrite)
            TorneTix.SupExtEntity.SetExtended(SrcEnt, New Dictionary(Of String, String) From {{"NAME", "MH-7"}, {"RIM", "101.5"}}, "DSMW_XDATA")
            Trn.Commit()
        End Using
        ' Answers: the Copy option, the source handle, the target handle, then Yes to the last
        ' prompt.
        RunJob(AddressOf TorneTix.ExtDataCmds.Commands, "Copy", SrcLin.Handle.ToString(), TrgLin.Handle.ToString(), "Yes")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' GetExtended reads the pairs back as a dictionary keyed by field name.
            Dim TrgDic = TorneTix.SupExtEntity.GetExtended(TrgLin.ObjectId.GetObject(OpenMode.ForRead), "DSMW_XDATA")
            Assert.Equal("MH-7", TrgDic("NAME"))
            Assert.Equal("101.5", TrgDic("RIM"))
        End Using
    End Sub

    <Fact>
    Public Sub AliLabelStaOfs_DefinesTheLabelBlockEvenWhenNoAlignmentIsPicked()
        ' A single empty answer ends the alignment pick, yet the label block is still expected to
        ' be defined.
        RunJob(AddressOf TorneTix.AliCmdUtils.LabelStaOfs, "")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            Assert.True(BlkTbl.Has("AliStaOfs"))
            Dim BlkRec As BlockTableRecord = BlkTbl("AliStaOfs").GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            Assert.Equal(2, EntLst.OfType(Of Line).Count)
            Dim TagLst = EntLst.OfType(Of AttributeDefinition).Select(Function(a) a.Tag).ToList()
            ' The attribute definitions are expected in this order: STATION, then OFFSET.
            Assert.Equal({"STATION", "OFFSET"}, TagLst)
            Dim OfsDef = EntLst.OfType(Of AttributeDefinition).Single(Function(a) a.Tag = "OFFSET")
            ' OFFSET sits 1.25 below the block's base point.
            Assert.Equal(-1.25, OfsDef.Position.Y, 6)
        End Using
    End Sub

    <Fact>
    Public Sub DrwParkParams_WholeAngleIsAcceptedWithOK()
        Using Dlg As New TorneTix.DrwParkCls
            Dlg.Show()
            ' A whole angle of 60 and a length of 18.5 are entered; Accept is expected to close
            ' the dialog with OK and hide it.
            Dlg.StaAng.Text = "60"
            Dlg.StaLen.Value = 18.5D
            Dlg.Accept.PerformClick()
            Assert.Equal(System.Windows.Forms.DialogResult.OK, Dlg.DialogResult)
            Assert.False(Dlg.Visible)
            ' The angle text keeps its value after the dialog hides and reads back as the integer
            ' 60.
            Assert.Equal(60, TorneTix.SupExtStrings.ToInteger(Dlg.StaAng.Text))
        End Using
    End Sub

    <Fact>
    Public Sub DrwBufferZone_LineGivesOneOutlineAroundBothEnds()
        Dim LinHnd = AddEnt(New Line(New Point3d(8200, 0, 0), New Point3d(8210, 0, 0)))
        ' Answers: the line's handle, then a buffer distance of 1.
        Dim NewIds = RunJob(AddressOf TorneTix.DrwCmdUtils.BufferZone, LinHnd, "1")
        Dim NewPln = Live(Of Polyline)(NewIds).Single()
        Assert.True(NewPln.Closed)
        ' The outline is a 10 × 2 band plus two half circles of radius 1 at the ends, so its area
        ' is 20 + π ≈ 23.14, matched to one decimal.
        Assert.Equal(20.0 + Math.PI, NewPln.Area, 1)
        ' The end caps reach 1 beyond each end of the line, to x 8199 and 8211.
        Assert.Equal(8199.0, NewPln.GeometricExtents.MinPoint.X, 3)
        Assert.Equal(8211.0, NewPln.GeometricExtents.MaxPoint.X, 3)
        ' No region is left among the added objects, only the polyline.
        Assert.Empty(Live(Of Region)(NewIds))
    End Sub

    <Fact>
    Public Sub DrwBestFitLine_CollinearPointsGiveTheLineFromFirstToLast()
        ' Four points on y = 2(x - 7000) + 1, added out of order, so the fit must still span the
        ' least and the greatest x.
        Dim HndLst = {New Point3d(7003, 7, 0), New Point3d(7000, 1, 0), New Point3d(7002, 5, 0), New Point3d(7001, 3, 0)}.Select(Function(p) AddEnt(New DBPoint(p))).ToList()
        Dim NewPln = Live(Of Polyline)(RunJob(AddressOf TorneTix.DrwCmdUtils.BestFitLine, String.Join(" ", HndLst))).Single()
        ' Vertices are sorted by x so either drawing direction passes.
        Dim VtxLst = Vtxs(NewPln).OrderBy(Function(p) p.X).ToList()
        Assert.Equal(2, VtxLst.Count)
        Assert.Equal(7000.0, VtxLst(0).X, 6) : Assert.Equal(1.0, VtxLst(0).Y, 6)
        Assert.Equal(7003.0, VtxLst(1).X, 6) : Assert.Equal(7.0, VtxLst(1).Y, 6)
    End Sub

    <Fact>
    Public Sub DrwPolylineMidway_SamplingDrawsTheCentreLineOnePointPerDivision()
        Dim FstHnd = AddPln(False, 8000, 0, 8010, 0)
        Dim ScnHnd = AddPln(False, 8010, 4, 8000, 4)
        ' Sampling with 4 divisions gives 5 points at 8000, 8002.5, 8005, 8007.5 and 8010, each at
        ' y = 2, halfway between y = 0 and y = 4.
        Dim NewPln = Live(Of Polyline)(RunJob(AddressOf TorneTix.DrwCmdUtils.PolylineMidway, FstHnd & " " & ScnHnd, "Sampling", "4")).Single()
        Dim VtxLst = Vtxs(NewPln)
        Assert.Equal(5, VtxLst.Count)
        For Idx As Integer = 0 To 4
            ' The points are expected to run in the first polyline's direction, from 8000 towards
            ' 8010.
            Assert.Equal(8000.0 + 2.5 * Idx, VtxLst(Idx).X, 6)
            Assert.Equal(2.0, VtxLst(Idx).Y, 6)
        Next
    End Sub

    <Fact>
    Public Sub DrwPolylineMidway_TriangulationDrawsTheZeroContourBetweenThem()
        Dim FstHnd = AddPln(False, 8100, 0, 8110, 0)
        Dim ScnHnd = AddPln(False, 8100, 4, 8110, 4)
        ' Triangulation takes no division count; its points must all lie on the midline y = 2 and
        ' reach from 8100 to 8110.
        Dim NewPln = Live(Of Polyline)(RunJob(AddressOf TorneTix.DrwCmdUtils.PolylineMidway, FstHnd & " " & ScnHnd, "Triangulation")).Single()
        Dim VtxLst = Vtxs(NewPln)
        Assert.All(VtxLst, Sub(p) Assert.Equal(2.0, p.Y, 6))
        Assert.Equal(8100.0, VtxLst.Min(Function(p) p.X), 6)
        Assert.Equal(8110.0, VtxLst.Max(Function(p) p.X), 6)
    End Sub

    <Fact>
    Public Sub DrwThiessenPolygons_CellsFillTheBoundaryOnePerPoint()
        ' The job's options are written to the registry first: draw polygons, extend and trim
        ' segments, no report.
        For Each KeyVal In {({"DrwPol", "Yes"}), ({"ExtSeg", "Yes"}), ({"GenRep", "No"}), ({"TrmSeg", "Yes"})}
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "DrwThePol", KeyVal(0), KeyVal(1))
        Next
        ' A closed 20 × 20 square, so the cells together must cover an area of 400.
        Dim BndHnd = AddPln(True, 9000, 0, 9020, 0, 9020, 20, 9000, 20)
        Dim PntHnd = AddSurPnts(9005, 5, 9015, 6, 9006, 15)
        ' Answers: the boundary, the Drawing option, then the three points.
        Dim CelLst = Live(Of Polyline)(RunJob(AddressOf TorneTix.DrwCmdUtils.ThiessenPolygons, BndHnd, "Drawing", String.Join(" ", PntHnd)))
        Assert.Equal(3, CelLst.Count)
        Assert.Equal(400.0, CelLst.Sum(Function(c) c.Area), 3)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Each cell carries its point's location as x,y,z with two decimals; sorting as text
            ' gives 9005, 9006, 9015.
            Dim LocLst = CelLst.Select(Function(c) TorneTix.SupExtEntity.GetExtended(c, "DSMW_XDATA")("Location")).OrderBy(Function(s) s).ToList()
            Assert.Equal({"9005.00,5.00,10.00", "9006.00,15.00,10.00", "9015.00,6.00,10.00"}, LocLst)
        End Using
    End Sub

    <Fact>
    Public Sub DrwLinkedGeom_ExistingLineIsLinkedToItsEndPoints()
        Dim PntHnd = AddSurPnts(9100, 0, 9110, 5)
        Dim LinHnd = AddEnt(New Line(New Point3d(9100, 0, 0), New Point3d(9110, 5, 0)))
        ' Answers: Create, Existing, then the line, whose end points coincide with the two survey
        ' points.
        RunJob(AddressOf TorneTix.DrwCmdUtils.LinkedGeom, "Create", "Existing", LinHnd)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim LinEnt As Entity = TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).GetObject(OpenMode.ForRead)
            Dim LinVal = LinEnt.GetXDataForApplication("DSMW_UPDATE").AsArray().Select(Function(v) v.Value.ToString()).ToList()
            ' The line's data: the application name, the PLG tag, then the start and end point
            ' handles in that order.
            Assert.Equal({"DSMW_UPDATE", "PLG", PntHnd(0), PntHnd(1)}, LinVal)
            Dim PntEnt As Entity = TorneTix.SupExtObjectId.ObjMix2Oid(PntHnd(1)).GetObject(OpenMode.ForRead)
            Dim PntVal = PntEnt.GetXDataForApplication("DSCS_LNKGEOUPD").AsArray().Select(Function(v) v.Value.ToString()).ToList()
            ' The end point holds the line's handle in return.
            Assert.Equal({"DSCS_LNKGEOUPD", LinHnd}, PntVal)
        End Using
    End Sub

#End Region

#Region "Jobs (main commands)"

    ' The attribute values of a point block by tag.
    Private Shared Function Atts(ByVal BlkHnd As String) As Dictionary(Of String, String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The transaction is disposed without a commit on return, as it only reads.
            Return TorneTix.SupExtBlockRef.GetAttributes(TorneTix.SupExtObjectId.ObjMix2Oid(BlkHnd).GetObject(OpenMode.ForRead))
        End Using
    End Function

    <Fact>
    Public Sub PntAverage_RetainedPointMovesToTheMeanAndTheOtherIsErased()
        Dim HndLst = AddSurPnts(9300, 0, 9302, 4)
        ' Answers: Drawing, both points, then the location of the point to keep, the first one.
        RunJob(AddressOf TorneTix.PntCmdUtils.Average, "Drawing", String.Join(" ", HndLst), "9300,0")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim KepRef As BlockReference = TorneTix.SupExtObjectId.ObjMix2Oid(HndLst(0)).GetObject(OpenMode.ForRead, True)
            ' The mean of (9300,0) and (9302,4) is (9301,2).
            Assert.Equal(9301.0, KepRef.Position.X, 6) : Assert.Equal(2.0, KepRef.Position.Y, 6)
            Assert.True(TorneTix.SupExtObjectId.ObjMix2Oid(HndLst(1)).IsErased)
        End Using
    End Sub

    <Fact>
    Public Sub PntAverage_RetainPointOutsideTheSelectionErasesNothing()
        Dim HndLst = AddSurPnts(9340, 0, 9342, 4, 9346, 0)
        ' Only the first two points are selected; the keep location 9346,0 is the third point,
        ' outside the selection.
        RunJob(AddressOf TorneTix.PntCmdUtils.Average, "Drawing", HndLst(0) & " " & HndLst(1), "9346,0")
        Assert.False(TorneTix.SupExtObjectId.ObjMix2Oid(HndLst(0)).IsErased)
        Assert.False(TorneTix.SupExtObjectId.ObjMix2Oid(HndLst(1)).IsErased)
    End Sub

    <Fact>
    Public Sub PntRenumber_SequentialNumbersTheSelectionFromTheStart()
        Dim HndLst = AddSurPnts(9320, 0, 9322, 0)
        ' Sequential from 88001: the two points get 88001 and 88002 in selection order.
        RunJob(AddressOf TorneTix.PntCmdUtils.Renumber, "Sequential", "Drawing", String.Join(" ", HndLst), "88001")
        Assert.Equal("88001", Atts(HndLst(0))("POINT"))
        Assert.Equal("88002", Atts(HndLst(1))("POINT"))
    End Sub

    <Fact>
    Public Sub GenScaleXYZ_EachAxisTakesItsOwnFactor()
        Dim LinHnd = AddEnt(New Line(New Point3d(9400, 0, 0), New Point3d(9410, 10, 0)))
        Dim PntHnd = AddSurPnts(9405, 5).Single()
        ' Answers: both objects, base point 9400,0, then factors 2 in x, 3 in y and 1 in z.
        RunJob(AddressOf TorneTix.GenCmdUtils.ScaleXYZ, LinHnd & " " & PntHnd, "9400,0", "2", "3", "1")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim WrkLin As Line = TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).GetObject(OpenMode.ForRead)
            Assert.Equal(9400.0, WrkLin.StartPoint.X, 6) : Assert.Equal(0.0, WrkLin.StartPoint.Y, 6)
            ' The end (9410,10) becomes (9400 + 2 × 10, 0 + 3 × 10) = (9420,30); the start is the
            ' base point and stays put.
            Assert.Equal(9420.0, WrkLin.EndPoint.X, 6) : Assert.Equal(30.0, WrkLin.EndPoint.Y, 6)
            ' The point symbol's texts go with it.
            Dim PntRef As BlockReference = TorneTix.SupExtObjectId.ObjMix2Oid(PntHnd).GetObject(OpenMode.ForRead)
            Dim AtrRef As AttributeReference = PntRef.AttributeCollection(0).GetObject(OpenMode.ForRead)
            ' The shipped symbol holds its POINT text at 0.5,0.25 from the insert.
            Assert.Equal(9410.0, PntRef.Position.X, 6) : Assert.Equal(15.0, PntRef.Position.Y, 6)
            ' The point (9405,5) moves to (9410,15), while its attribute keeps the 0.5, 0.25
            ' offset times the block's X scale rather than being stretched by 2 and 3.
            Assert.Equal(9410.0 + 0.5 * PntRef.ScaleFactors.X, AtrRef.Position.X, 6) : Assert.Equal(15.0 + 0.25 * PntRef.ScaleFactors.X, AtrRef.Position.Y, 6)
        End Using
    End Sub

    <Fact>
    Public Sub Parcels_CreatedParcelIsListedWithItsAreaAndPerimeter()
        Dim PlnHnd = AddPln(True, 9450, 0, 9470, 0, 9470, 10, 9450, 10)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' AddByName and ObjectAdd each return True on success; the parcel is committed before
            ' it is read back.
            Assert.True(TorneTix.Parcels.AddByName("C8A-LOT1", "Lot one"))
            Assert.True(TorneTix.Parcels.ObjectAdd("C8A-LOT1", TorneTix.SupExtObjectId.ObjMix2Oid(PlnHnd)))
            Trn.Commit()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Contains("C8A-LOT1", TorneTix.Parcels.List())
            Dim ParInf = TorneTix.Parcels.GetData("C8A-LOT1")
            Assert.True(ParInf.ValPar)
            ' A 20 × 10 rectangle: area 200, perimeter 60.
            Assert.Equal(200.0, ParInf.AreVal, 6)
            Assert.Equal(60.0, ParInf.PerVal, 6)
            Assert.Equal("Lot one", ParInf.DesVal)
        End Using
    End Sub

    <Fact>
    Public Sub GenLtypeLegend_PutsOneTaggedTableAtTheCorner()
        Dim NewIds = RunJob(AddressOf TorneTix.GenLegends.LtypeLegend, "9800,0")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The legend is the one live table carrying DSMW_UPDATE data; Single fails if there
            ' are more.
            Dim LegTab = Db.StubObjects().OfType(Of Table).Where(Function(t) Not t.IsErased AndAlso t.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing).Single()
            ' The second data value tags the table as LL1.
            Assert.Equal("LL1", LegTab.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value)
            Assert.Equal(9800.0, LegTab.Position.X, 6)
            ' Column 1 holds the linetype names, and Continuous must be among them.
            Assert.Contains("Continuous", Enumerable.Range(0, LegTab.Rows.Count).Select(Function(r) CStr(LegTab.Cells(r, 1).Value)))
        End Using
        ' A second run finds the table and updates it.
        Assert.Contains("Updating Existing Linetype Table ... Done.", TestDrawing.RunJob(AddressOf TorneTix.GenLegends.LtypeLegend, "9900,0"))
        ' The second run at 9900,0 updates rather than adds, so exactly one tagged table remains.
        Assert.Single(Db.StubObjects().OfType(Of Table).Where(Function(t) Not t.IsErased AndAlso t.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing))
    End Sub

    <Fact>
    Public Sub PipDraw3DGeom_ThicknessDrawsTheCylinderDownThePipe()
        ' Item 2 of the returned handles is the pipe.
        Dim PipHnd As String = AddNetwork(0, 3, 9600, 9640)(2)
        Dim NewCir = Live(Of Circle)(RunJob(AddressOf TorneTix.PipCmdUtils.Draw3DGeom, PipHnd, "Thickness", "No")).Single()
        ' Radius 0.6 is half the 1.2 diameter.
        Assert.Equal(0.6, NewCir.Radius, 6)
        ' The thickness is the pipe's sloped length: √(40² + 3²) = √1609 ≈ 40.112.
        Assert.Equal(Math.Sqrt(40 * 40 + 3 * 3), NewCir.Thickness, 6)
        Assert.Equal(96.5, NewCir.Center.Z, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Data values: the application name, the PP3 tag, then the pipe's handle.
            Dim XdtVal = NewCir.GetXDataForApplication("DSMW_PIPE3D").AsArray()
            Assert.Equal("PP3", XdtVal(1).Value)
            Assert.Equal(PipHnd, XdtVal(2).Value.ToString())
        End Using
    End Sub

    ' PipDrwSol, Solids: a 40 m pipe from invert 96 to 93 becomes a solid along its axis.
    <Fact>
    Public Sub PipDraw3DGeom_SolidRunsAlongThePipe()
        Dim PipHnd As String = AddNetwork(0, 3, 9700, 9740)(2)
        Dim PipSol = NewEnts(Of Solid3d)(AddressOf TorneTix.PipCmdUtils.Draw3DGeom, PipHnd, "Solids", "No").Single()
        Dim SolExt = PipSol.GeometricExtents
        ' The centre of the extents lies halfway along the run, x 9720, and halfway between
        ' inverts 96 and 93, z 94.5.
        Assert.Equal(New Point3d(9720, 0, 94.5), SolExt.MinPoint + (SolExt.MaxPoint - SolExt.MinPoint) / 2)
        ' Its round section (radius 0.6) leans with the 3 in 40 fall: 3 + 1.2 cos, 40 + 1.2 sin.
        Assert.Equal(40.09, SolExt.MaxPoint.X - SolExt.MinPoint.X, 2)
        ' With cos = 40 / 40.112 ≈ 0.9972 and sin = 3 / 40.112 ≈ 0.0748, the depth is 3 + 1.2 ×
        ' 0.9972 ≈ 4.197 and the length is 40 + 1.2 × 0.0748 ≈ 40.09.
        Assert.Equal(4.197, SolExt.MaxPoint.Z - SolExt.MinPoint.Z, 3)
    End Sub

    ' PipDrwSol on a structure of diameter 1.2 (rim 100, sump 90): the solid and the circle of
    ' the thickness are 1.2 across, not twice that.
    <Fact>
    Public Sub PipDraw3DGeom_StructureIsItsDiameterAcross()
        Dim StrHnd As String = AddNetwork(-300, 3, 9600, 9640)(0)
        ' Item 0 of the returned handles is the structure; its solid is expected 1.2 across both
        ' ways in plan and 10 tall, from rim 100 down to sump 90.
        Dim SolExt = NewEnts(Of Solid3d)(AddressOf TorneTix.PipCmdUtils.Draw3DGeom, StrHnd, "Solids", "No").Single().GeometricExtents
        Assert.Equal(1.2, SolExt.MaxPoint.X - SolExt.MinPoint.X, 6)
        Assert.Equal(1.2, SolExt.MaxPoint.Y - SolExt.MinPoint.Y, 6)
        Assert.Equal(10.0, SolExt.MaxPoint.Z - SolExt.MinPoint.Z, 6)
        ' A second run on the same structure, with the Thickness option, draws the circle.
        Dim StrCir = NewEnts(Of Circle)(AddressOf TorneTix.PipCmdUtils.Draw3DGeom, StrHnd, "Thickness", "No").Single()
        Assert.Equal(0.6, StrCir.Radius, 6)
        ' The thickness is the 10 from rim to sump, signed negative.
        Assert.Equal(-10.0, StrCir.Thickness, 6)
    End Sub

    <Fact>
    Public Sub AliLabelStaOfs_BlockModeLabelsThePickedPoint()
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(9500, 100, 0), 0), New TorneTix.Vertex3d(New Point3d(9600, 100, 0), 0)}
        ' A straight alignment along y = 100 from x 9500 to 9600.
        Dim AliOid = TorneTix.Alignments.CreateFromPoly(VtxLst, "C8AALI", 0).HorOid
        ' Block mode is chosen through the saved setting rather than at a prompt.
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "AliStaOfs", "PrcMod", "Block")
        ' Answers: the alignment, the point 9530,97, then an empty line to stop.
        Dim NewRef = Live(Of BlockReference)(RunJob(AddressOf TorneTix.AliCmdUtils.LabelStaOfs, AliOid.Handle.ToString(), "9530,97", "")).Single()
        Assert.Equal(9530.0, NewRef.Position.X, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim AtrDic = TorneTix.SupExtBlockRef.GetAttributes(NewRef)
            ' 9530 is 30 along from 9500 and y 97 is 3 off the line at 100; any + in the station
            ' text is stripped, and the offset's sign is not checked.
            Assert.Equal(30.0, TorneTix.SupExtStrings.ToDouble(AtrDic("STATION").Replace("+", "")), 6)
            Assert.Equal(3.0, Math.Abs(TorneTix.SupExtStrings.ToDouble(AtrDic("OFFSET"))), 6)
            ' The block's update data keeps the alignment handle as its third value.
            Assert.Equal(AliOid.Handle.ToString(), NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray()(2).Value.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub DrwParking_SingleRowIsOneBlockWithAStripePerStall()
        ' Settings: 90° stalls 9 wide and 19 long, stripe width 0.
        For Each KeyVal In {({"StaAng", "90"}), ({"StaWid", "9"}), ({"StaLen", "19"}), ({"StrWid", "0"})}
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "DrwPrkGeo", KeyVal(0), KeyVal(1))
        Next
        ' The row from 9700 to 9736 is 36 long, and 36 / 9 gives 4 stalls.
        Dim NewRef = Live(Of BlockReference)(RunJob(AddressOf TorneTix.DrwParkMod.Parking, "Single", "9700,0", "9736,0")).Single()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim XdtDic = TorneTix.SupExtEntity.GetExtended(NewRef, "DSMW_XDATA")
            Assert.Equal("4", XdtDic("Stalls"))
            ' Area is 4 stalls × 9 × 19 = 684, written with three decimals.
            Assert.Equal("684.000", XdtDic("Area"))
            Dim BlkRec As BlockTableRecord = NewRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            ' One polyline per stall.
            Assert.Equal(4, EntLst.OfType(Of Polyline).Count)
            ' The points lie at 9, 18 and 27 in block coordinates, the three inner multiples of
            ' the stall width 9.
            Assert.Equal({9.0, 18.0, 27.0}, EntLst.OfType(Of DBPoint).Select(Function(p) Math.Round(p.Position.X, 6)).OrderBy(Function(x) x).ToArray())
        End Using
        ' The report selects the anonymous parking blocks ("`*U*") and lists their stalls and area.
        Dim RepTxt As String = TestDrawing.RunJob(AddressOf TorneTix.DrwParkMod.Parking, "Report", NewRef.Handle.ToString(), "Screen", "")
        ' The report line must hold the stall count 4, Single, length 19.0, width 9.0 and area
        ' 684.000, separated by spaces.
        Assert.Matches("\n\s*4\s+Single\s+19\.0\s+9\.0\s+684\.000", RepTxt)
    End Sub

#End Region

#Region "Rules"

    <Fact>
    Public Sub DrwBestFitLine_LinesAreSkippedSoOnePointDrawsNothing()
        ' One point and one line are picked; with the line left out, a single point is too few for
        ' a fit.
        Dim PntHnd = AddEnt(New DBPoint(New Point3d(7100, 5, 0)))
        Dim LinHnd = AddEnt(New Line(New Point3d(7100, 0, 0), New Point3d(7110, 10, 0)))
        ' Empty means the job left no live polyline behind.
        Assert.Empty(Live(Of Polyline)(RunJob(AddressOf TorneTix.DrwCmdUtils.BestFitLine, PntHnd & " " & LinHnd)))
    End Sub

    <Fact>
    Public Sub DrwPolylineMidway_OnePolylineIsRefused()
        Dim FstHnd = AddPln(False, 8300, 0, 8310, 0)
        ' With only one polyline selected, the job adds nothing at all.
        Assert.Empty(RunJob(AddressOf TorneTix.DrwCmdUtils.PolylineMidway, FstHnd))
    End Sub

#End Region

End Class
