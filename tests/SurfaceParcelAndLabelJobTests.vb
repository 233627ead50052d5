Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Surface, LiDAR conversion, parcel, point rotation, label and Thiessen polygon jobs, run as a licensed user reaches them, at X 150000..159999 (the cells of DrwThiPol in 0..100).</summary>
Public Class SurfaceParcelAndLabelJobTests

    ' A file path in the class's own temp folder, any old copy removed.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim FilPth As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "SurfaceParcelAndLabelJobTests")).FullName, FilNam)
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' The statistics of the surface a job adds to the drawing.
    Private Shared Function NewSurStats(ByVal JobAct As Action) As Dictionary(Of String, String)
        Dim OldNam As List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            OldNam = TorneTix.Surfaces.GetNameDict.Keys.ToList()
        End Using
        JobAct()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.Surfaces.GetStatDict(TorneTix.Surfaces.GetNameDict.Keys.Except(OldNam).Single())
        End Using
    End Function

#Region "Surfaces"

    ' SurQuiMak Density: three points at 100, each with two others within 10: Multiply gives
    ' 100 x 2, Divide 100 / 2.
    <Fact>
    Public Sub SurQuiMak_DensityMultipliesAndDivides()
        Dim SelTxt = String.Join(" ", {New Point3d(150000, 0, 100), New Point3d(150005, 0, 100), New Point3d(150000, 5, 100)}.Select(Function(p) AddEnt(New DBPoint(p))))
        Dim StaDic = NewSurStats(Sub() RunJob(AddressOf TorneTix.SurCmdUtils.QuickMake, SelTxt, "Density", "10", "Multiply"))
        Assert.Equal("200.00", StaDic("MaxElevation"))
        Threading.Thread.Sleep(1100) ' the surface is named by the second
        StaDic = NewSurStats(Sub() RunJob(AddressOf TorneTix.SurCmdUtils.QuickMake, SelTxt, "Density", "10", "Divide"))
        Assert.Equal("50.00", StaDic("MaxElevation"))
    End Sub

    ' SurTinMak with an exterior boundary 30..50 over points 0..95: the statistics' extents are the clipped TIN's.
    <Fact>
    Public Sub SurTinMak_BoundaryClipsTheExtents()
        Dim SelLst As New List(Of String)
        For XxxInd = 0 To 19
            For YyyInd = 0 To 19
                SelLst.Add(AddEnt(New DBPoint(New Point3d(151000 + XxxInd * 5, YyyInd * 5, 1))))
            Next
        Next
        Dim BndPln As Polyline = ClosedPln(New Point2d(151030, 30), New Point2d(151050, 30), New Point2d(151050, 50), New Point2d(151030, 50))
        Dim BndHnd = AddEnt(BndPln)
        RunJob(Sub() TorneTix.SurCmdUtils.TagFigures("BND"), "Assign", "Exterior", BndHnd, "eXit")
        Dim StaDic = NewSurStats(Sub()
                                     Using Dlg As New TorneTix.SurTinCreate
                                         Dlg.Show()
                                         Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = True
                                         Console.SetIn(New IO.StringReader(String.Join(" ", SelLst) & " " & BndHnd & vbLf))
                                         Dlg.SrcSel.PerformClick()
                                         Dlg.StoEmb.Checked = True
                                         Dlg.EmbNam.Text = "SLPTINBND"
                                         Dlg.Accept.PerformClick()
                                     End Using
                                 End Sub)
        Assert.Equal({"151030.00", "151050.00", "30.00", "50.00"}, {StaDic("MinEasting"), StaDic("MaxEasting"), StaDic("MinNorthing"), StaDic("MaxNorthing")})
    End Sub

    ' SurLidCnv on a chosen .xyz (offered by the file dialog): its points go to a .laz beside it.
    <Fact>
    Public Sub SurLidCnv_XyzFileBecomesLaz()
        Dim XyzPth = TmpFil("LidCnv.xyz")
        IO.File.WriteAllText(XyzPth, "152000,0,5" & vbLf & "152010,0,6" & vbLf & "152010,10,7" & vbLf)
        Dim LazPth = TmpFil("LidCnv.laz")
        Answering("Select Surface Files", XyzPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ConvertFiles))
        Dim LasRdr As New LASzip.Net.laszip()
        Assert.Equal(0, LasRdr.open_reader(LazPth, False))
        Assert.Equal(3L, CLng(LasRdr.header.number_of_point_records))
        LasRdr.close_reader()
    End Sub

    ' SurLidCnv on a .csv that starts with its X,Y,Z header line: only the point lines become points.
    <Fact>
    Public Sub SurLidCnv_CsvWithHeaderLineBecomesLaz()
        Dim CsvPth = TmpFil("LidCsv.csv")
        IO.File.WriteAllText(CsvPth, "X,Y,Z" & vbLf & "152100,0,5" & vbLf & "152110,0,6" & vbLf & "152110,10,7" & vbLf)
        Dim LazPth = TmpFil("LidCsv.laz")
        Answering("Select Surface Files", CsvPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ConvertFiles))
        Dim LasRdr As New LASzip.Net.laszip()
        Assert.Equal(0, LasRdr.open_reader(LazPth, False))
        Assert.Equal(3L, CLng(LasRdr.header.number_of_point_records))
        Assert.Equal(152100.0, LasRdr.header.min_x, 6)
        LasRdr.close_reader()
    End Sub

#End Region

#Region "Parcels, profiles and labels"

    ' ParDedInp: a course undone leaves the drawing and the total; after a right curve (delta 90,
    ' radius 50, from heading east) the next course starts at the curve's end and the script holds
    ' the curve; a curve undoes as a course.
    <Fact>
    Public Sub ParDedInp_UndoAndRightCurve()
        Dim ActDoc = TorneTix.SupExtEditor.ActEdt.Document
        Dim OldNam = ActDoc.Name
        ActDoc.Name = TmpFil("SLP.dwg")
        Try
            Dim OutTxt As String = Nothing
            ' What the drawing reports changed (as the host prints it): the course undone is gone, not changed.
            Dim ModLst As New List(Of DBObject)
            Dim ModHnd As ObjectEventHandler = Sub(s, e) ModLst.Add(e.DBObject)
            AddHandler Db.ObjectModified, ModHnd
            Dim NewLin = NewEnts(Of Line)(Sub() OutTxt = RunJob(AddressOf TorneTix.ParCmdUtils.DeedEntry, "SLPDED", "153000,0", "190", "100", "100", "50", "Undo",
                                                               "Curve", "Right", "DR", "90", "50", "200", "10", "End"))
            RemoveHandler Db.ObjectModified, ModHnd
            Assert.DoesNotContain(ModLst, Function(o) o.IsErased)
            Assert.Equal({"153000,0-153100,0", "153150,-50-153150,-60"}, NewLin.Select(Function(l) Math.Round(l.StartPoint.X, 6) & "," & Math.Round(l.StartPoint.Y, 6) & "-" & Math.Round(l.EndPoint.X, 6) & "," & Math.Round(l.EndPoint.Y, 6)).OrderBy(Function(t) t))
            ' 100 + 50 x pi / 2 + 10.
            Assert.Contains("TotDis: " & (110 + 25 * Math.PI).ToString("n4"), OutTxt)
            ' The script holds the curve as typed (not the course undone), so it replays.
            Assert.Equal({"190", "100", "Curve", "Right", "DR", "90", "50", "200", "10", "E"}, IO.File.ReadAllLines(IO.Path.Combine(IO.Path.GetDirectoryName(ActDoc.Name), "SLPDED.scr")).Skip(3).Take(10))
            ' A curve undone, then the course before it: back at the start.
            NewLin = NewEnts(Of Line)(Sub() OutTxt = RunJob(AddressOf TorneTix.ParCmdUtils.DeedEntry, "SLPDE2", "153500,0", "190", "100", "Curve", "Right", "DR", "90", "50", "Undo", "Undo", "100", "50", "End"))
            Assert.Equal("153500,50", NewLin.Single().EndPoint.X & "," & NewLin.Single().EndPoint.Y)
            Assert.Contains("TotDis: " & (50).ToString("n4"), OutTxt)
        Finally
            ActDoc.Name = OldNam
        End Try
    End Sub

    ' PntEdtRot: snapped to a north-south line the point turns north (90°) plus the relative angle;
    ' without the snap the relative angle turns it from where it stands.
    <Fact>
    Public Sub PntEdtRot_SnapToGeometryOrTurnByTheAngle()
        AddEnt(New Line(New Point3d(154000, 0, 0), New Point3d(154000, 100, 0)))
        Dim PntHnd = AddPnts("", {"<Auto>", 154000, 90, 1, "ROT"}).Single().Handle.ToString()
        Dim RotOf As Func(Of Double) = Function()
                                           Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                                               Return CType(TorneTix.SupExtObjectId.ObjMix2Oid(PntHnd).GetObject(OpenMode.ForRead), BlockReference).Rotation
                                           End Using
                                       End Function
        RunJob(AddressOf TorneTix.PntCmdUtils.Rotate, "Drawing", PntHnd, "Yes", "10")
        Assert.Equal(Math.PI / 2 + Math.PI / 18, RotOf(), 9)
        RunJob(AddressOf TorneTix.PntCmdUtils.Rotate, "Drawing", PntHnd, "No", "30")
        Assert.Equal(Math.PI / 2 + Math.PI / 18 + Math.PI / 6, RotOf(), 9)
    End Sub

    ' LabSegLea (LS1): on a line the leader shows its bearing and length; on an arc (radius 10,
    ' 60°) a template's [TL,2] shows the tangent length 10 tan 30°.
    <Fact>
    Public Sub LabSegLea_LineTextAndArcTangentLength()
        AddEnt(New Line(New Point3d(155000, 0, 0), New Point3d(155100, 0, 0)))
        Dim LinTxt = NewEnts(Of MText)(Sub() TorneTix.MapLabels.LeaderTools("LS1"), "155030,0", "155030,20").Single().Contents
        Assert.Contains("100.00", LinTxt) : Assert.DoesNotContain("R=", LinTxt)
        AddEnt(New Arc(New Point3d(155200, 0, 0), 10, 0, Math.PI / 3))
        Dim OldTpl = TorneTix.MapDefault.LblLeaCrv
        TorneTix.MapDefault.LblLeaCrv = "T=[TL,2]"
        Try
            Dim ArcTxt = NewEnts(Of MText)(Sub() TorneTix.MapLabels.LeaderTools("LS1"), "155209.84807753012,1.7364817766693", "155220,20").Single().Contents
            Assert.Equal("T=" & (10 * Math.Tan(Math.PI / 6)).ToString("0.00"), ArcTxt)
        Finally
            TorneTix.MapDefault.LblLeaCrv = OldTpl
        End Try
    End Sub

    ' LabPerOfs: each of a three-point line's vertices gets its offset to the target; the
    ' perpendiculars only touch the line's own segments at its vertices.
    <Fact>
    Public Sub LabPerOfs_EveryVertexOfAThreePointLine()
        Dim TrgHnd = AddEnt(New Line(New Point3d(156000, 0, 0), New Point3d(156100, 0, 0)))
        Dim ObjPln As New Polyline()
        For Each ObjPnt In {New Point2d(156010, 10), New Point2d(156050, 20), New Point2d(156090, 10)}
            ObjPln.AddVertexAt(ObjPln.NumberOfVertices, ObjPnt, 0, 0, 0)
        Next
        Dim NewDim = NewEnts(Of AlignedDimension)(AddressOf TorneTix.MapLabels.DimPerpOffsets, TrgHnd, AddEnt(ObjPln))
        Assert.Equal({10.0, 10.0, 20.0}, NewDim.Select(Function(d) Math.Round(d.XLine1Point.DistanceTo(d.XLine2Point), 6)).OrderBy(Function(l) l))
    End Sub

#End Region

#Region "Drawing"

    ' DrwThiPol in a 0..100 square, the edges kept as lines: the edge between the two northmost
    ' points runs due north from (39,86.76) and stops at the boundary, as all the others do.
    <Fact>
    Public Sub DrwThiPol_NorthRayClippedAtTheBoundary()
        For Each KeyVal In {({"DrwPol", "No"}), ({"ExtSeg", "Yes"}), ({"GenRep", "No"}), ({"TrmSeg", "Yes"})}
            TorneTix.SupExtRegistry.RegPutValue("MapWorks", "DrwThePol", KeyVal(0), KeyVal(1))
        Next
        Dim BndPln As Polyline = ClosedPln(New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 100), New Point2d(0, 100))
        Dim BndHnd = AddEnt(BndPln)
        Dim PntHnd = AddPnts("", {"<Auto>", 40, 22, 1, "THI"}, {"<Auto>", 34, 64, 1, "THI"}, {"<Auto>", 83, 75, 1, "THI"},
                             {"<Auto>", 12, 21, 1, "THI"}, {"<Auto>", 16, 83, 1, "THI"}, {"<Auto>", 62, 83, 1, "THI"}).Select(Function(i) i.Handle.ToString())
        Dim EdgLst = NewEnts(Of Line)(AddressOf TorneTix.DrwCmdUtils.ThiessenPolygons, BndHnd, "Drawing", String.Join(" ", PntHnd))
        Assert.Contains(EdgLst, Function(l) l.StartPoint.X = 39 AndAlso Math.Abs(l.EndPoint.Y - 100) < 0.000001)
        Assert.All(EdgLst, Sub(l) Assert.InRange(Math.Max(l.StartPoint.Y, l.EndPoint.Y), 0, 100.000001))
    End Sub

#End Region

End Class
