Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>LiDAR file jobs that pack their output with the LasZipCli stand-in from SupportExec.bin (SurLidCol, Com, Crp, Prj, Spl, Cnv of .las), run as a licensed user reaches them.</summary>
Public Class CmdJobsLazTests

#Region "Helpers"

    ' A file path in the class's own temp folder (kept short for Mono's file dialog), any old copy removed.
    Private Shared Function TmpFil(ByVal FilNam As String) As String
        Dim FilPth As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsLazTests")).FullName, FilNam)
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' Writes a plain LAS file of points {x, y, z, class} in the class's temp folder; returns its path.
    Private Shared Function LasFil(ByVal FilNam As String, ParamArray PntArr()() As Double) As String
        Return WriteLas(TmpFil(FilNam), PntArr)
    End Function

    ' The points {x, y, z, class, intensity, R, G, B} of a (plain) LAS file, x, y, z rounded to 2 places (or RndDec).
    Private Shared Function LasPts(ByVal LasPth As String, Optional ByVal RndDec As Integer = 2) As List(Of Double())
        Dim RetLst As New List(Of Double())
        Dim LasRdr As New LASzip.Net.laszip()
        Assert.Equal(0, LasRdr.open_reader(LasPth, False))
        Dim CrdArr(2) As Double
        For PntInd As Long = 1 To LasRdr.header.number_of_point_records
            LasRdr.read_point() : LasRdr.get_coordinates(CrdArr)
            With LasRdr.point
                RetLst.Add({Math.Round(CrdArr(0), RndDec), Math.Round(CrdArr(1), RndDec), Math.Round(CrdArr(2), RndDec), .classification, .intensity, .rgb(0), .rgb(1), .rgb(2)})
            End With
        Next
        LasRdr.close_reader()
        Return RetLst
    End Function

#End Region

#Region "SurLid (packed by LasZipCli)"

    ' A 2 x 2 image (left column red, right blue) over 90000..90002, 102..104: points on it take
    ' its pixels' colours, the one off it keeps its own.
    <Fact>
    Public Sub SurLidCol_PointsOnImageTakeItsColours()
        Dim PngPth = TmpFil("LazCol.png")
        Using NewBmp As New Drawing.Bitmap(2, 2)
            For RowInd = 0 To 1
                NewBmp.SetPixel(0, RowInd, Drawing.Color.Red) : NewBmp.SetPixel(1, RowInd, Drawing.Color.Blue)
            Next
            NewBmp.Save(PngPth, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim ImgHnd As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ImgHnd = TorneTix.SupExtBlockRec.AddImage(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), TorneTix.SupExtDatabase.ImageLoad(Db, PngPth), New List(Of Double) From {1, 0, 0, -1, 90000.5, 103.5}).Handle.ToString()
            Trn.Commit()
        End Using
        Dim LasPth = LasFil("LazCol.las", {90000.5, 103, 1, 2}, {90001.5, 103, 2, 2}, {90010, 103, 3, 2})
        Dim OutPth = TmpFil("LazCol (Colored).laz")
        Answering("Select Lidar Files", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ColorByImage, ImgHnd))
        Dim PntLst = LasPts(OutPth)
        Assert.Equal({255.0, 0, 0}, PntLst(0).Skip(5))
        Assert.Equal({0.0, 0, 255}, PntLst(1).Skip(5))
        Assert.Equal({10.0, 20, 30}, PntLst(2).Skip(5))
        Assert.Equal({90010.0, 103, 3, 2, 5}, PntLst(2).Take(5))
    End Sub

    ' Two files combine into one output holding the points of both.
    <Fact>
    Public Sub SurLidCom_TwoFilesCombineIntoOne()
        Dim LasPt1 = LasFil("LazCo1.las", {90100, 0, 1, 2}, {90101, 0, 2, 2})
        Dim LasPt2 = LasFil("LazCo2.las", {90102, 0, 3, 6})
        Dim OutPth = TmpFil("LazCom.laz")
        Answering("Select Source Lidar Files", """" & LasPt1 & """ """ & LasPt2 & """",
                  Sub() Answering("Output Lidar File", OutPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.CombineFiles)))
        Dim PntLst = LasPts(OutPth)
        Assert.Equal({90100.0, 90101, 90102}, PntLst.Select(Function(p) p(0)))
        Assert.Equal({2.0, 2, 6}, PntLst.Select(Function(p) p(3)))
    End Sub

    ' A closed 10 x 10 square keeps only the point inside it.
    <Fact>
    Public Sub SurLidCrp_OnlyPointsInsideBoundaryKept()
        Dim LasPth = LasFil("LazCrp.las", {90205, 5, 1, 2}, {90215, 5, 2, 2}, {90205, 15, 3, 2})
        Dim BndPln As Polyline = ClosedPln(New Point2d(90200, 0), New Point2d(90210, 0), New Point2d(90210, 10), New Point2d(90200, 10))
        Dim BndHnd = AddEnt(BndPln)
        Dim OutPth = TmpFil("LazCrp (Cropped).laz")
        Answering("Select Lidar File", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.CropBoundary, BndHnd))
        Assert.Equal({90205.0, 5, 1, 2}, LasPts(OutPth).Single().Take(4))
    End Sub

    ' A WGS84 longitude/latitude point on UTM 33N's central meridian lands on easting 500000.
    <Fact>
    Public Sub SurLidPrj_PointsTransformedToTargetSystem()
        Dim LasPth = LasFil("LazPrj (LL84).las", {15, 1, 7, 2})
        Dim OutPth = TmpFil("LazPrj (UTM84-33N).laz")
        Answering("Select Lidar Files", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ProjectTo, "LL84", "UTM84-33N"))
        Dim OutPnt = LasPts(OutPth).Single()
        Assert.Equal(500000.0, OutPnt(0), 1)
        Assert.Equal(110530.2, OutPnt(1), 1)
        Assert.Equal(7.0, OutPnt(2), 2)
        ' Back from two points 10 m apart there: each keeps its own longitude (0.00009 degrees apart).
        Dim UtmPth = LasFil("LazPrj2 (UTM84-33N).las", {500000, 110530.2, 7, 2}, {500010, 110530.2, 7, 2})
        Dim LonPth = TmpFil("LazPrj2 (LL84).laz")
        Answering("Select Lidar Files", UtmPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ProjectTo, "UTM84-33N", "LL84"))
        Dim LonLst = LasPts(LonPth, 7).Select(Function(p) p(0)).ToList()
        Assert.Equal(0.00009, LonLst(1) - LonLst(0), 6)
    End Sub

    ' 10 x 10 tiles over 90300..90330, 0..10: one file per tile that holds points, named by row and
    ' column; the empty middle tile is abandoned (no file).
    <Fact>
    Public Sub SurLidSpl_TilesWrittenPerRowAndColumn()
        Dim LasPth = LasFil("LazSpl.las", {90302, 2, 1, 2}, {90304, 4, 2, 2}, {90322, 8, 3, 6})
        Dim OutPt1 = TmpFil("LazSpl R001 C001.laz"), OutPt2 = TmpFil("LazSpl R001 C002.laz"), OutPt3 = TmpFil("LazSpl R001 C003.laz")
        Answering("Select Source Lidar File", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.SplitFile, "10", "10"))
        Assert.Equal({90302.0, 90304}, LasPts(OutPt1).Select(Function(p) p(0)))
        Assert.False(IO.File.Exists(OutPt2))
        Assert.Equal({90322.0, 8, 3, 6}, LasPts(OutPt3).Single().Take(4))
    End Sub

    ' A .las file converts to a .laz beside it with the same points.
    <Fact>
    Public Sub SurLidCnv_LasFileConvertsToLaz()
        Dim LasPth = LasFil("LazCnv.las", {90400, 0, 1, 2}, {90410, 5, 2, 6})
        Dim OutPth = TmpFil("LazCnv.laz")
        Answering("Select Surface Files", LasPth, Sub() RunJob(AddressOf TorneTix.SurLidarUtils.ConvertFiles))
        Assert.Equal(LasPts(LasPth).Select(Function(p) String.Join(",", p)), LasPts(OutPth).Select(Function(p) String.Join(",", p)))
    End Sub

#End Region

End Class
