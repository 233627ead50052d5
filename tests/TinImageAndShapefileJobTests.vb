Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The LISP surface maker run through the host, the image world file command and the shapefile export's projection files.</summary>
Public Class TinImageAndShapefileJobTests

    ''' <summary>The LISP surface maker takes its files as a list: only the second one exists.</summary>
    <Fact>
    Public Sub LispMakeTinTakesAListOfFiles()
        Dim XyzPth As String = Path.Combine(Path.GetTempPath(), "LispTinB.xyz")
        File.WriteAllText(XyzPth, "0 0 10" & vbLf & "10 0 11" & vbLf & "0 10 12" & vbLf & "10 10 13" & vbLf)
        Dim ExiCod As Integer
        Dim OutTxt As String = HostRun.Run("(dsmw_maketin '(""" & XyzPth & ".none"" """ & XyzPth & """) ""LspTin"" (0 0 0) (0 0 0))" & vbLf, ExiCod)
        Assert.Contains(vbLf & "T" & vbLf, OutTxt.Replace(vbCr, ""))
        Assert.Contains("block LspTin at (0,0,0)", OutTxt)
    End Sub

    ''' <summary>ImgWldCmd in a drawing without images: Insert of a broken picture fails and is rolled back, the
    ''' next Insert places a good one, and Make writes that one's world file.</summary>
    <Fact>
    Public Sub ImgWldCmdAfterARolledBackInsert()
        Dim ImgDir As String = Path.Combine(Path.GetTempPath(), "ImgWldCmd")
        If Directory.Exists(ImgDir) Then Directory.Delete(ImgDir, True)
        Directory.CreateDirectory(ImgDir)
        Dim BadFil = Path.Combine(ImgDir, "Bad.jpg"), ImgFil = Path.Combine(ImgDir, "Good.jpg")
        File.WriteAllText(BadFil, "no picture")
        File.Copy(Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests", "GeoPhoto.jpg"), ImgFil)
        Dim WldTxt = {"0.5", "0", "0", "-0.5", "1000.25", "2003.75"}
        For Each WldFil In {BadFil, ImgFil}
            File.WriteAllLines(Path.ChangeExtension(WldFil, ".jgw"), WldTxt)
        Next
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim NodDic As DBDictionary = Db.NamedObjectsDictionaryId.GetObject(OpenMode.ForWrite)
            If NodDic.Contains("ACAD_IMAGE_DICT") Then NodDic.Remove("ACAD_IMAGE_DICT")
            Trn.Commit()
        End Using
        Assert.ThrowsAny(Of Exception)(Sub() Answering("Select Image Files", BadFil, Sub() RunJob(AddressOf TorneTix.ImgCmdUtils.WorldCommand, "Insert")))
        Dim NewImg = Added(Of RasterImage)(Sub() Answering("Select Image Files", ImgFil, Sub() RunJob(AddressOf TorneTix.ImgCmdUtils.WorldCommand, "Insert"))).Single()
        File.Delete(Path.ChangeExtension(ImgFil, ".jgw"))
        RunJob(AddressOf TorneTix.ImgCmdUtils.WorldCommand, "Make", NewImg.Handle.ToString(), "")
        Assert.Equal(WldTxt.Select(AddressOf Double.Parse), File.ReadAllLines(Path.ChangeExtension(ImgFil, ".jgw")).Select(AddressOf Double.Parse))
    End Sub

    ''' <summary>MapFilExp to shapefiles in a drawing with a system (UTM 33N): each layer (points, lines) gets its
    ''' .prj, the system's WKT; the plain one (LL84) reads as well.</summary>
    <Fact>
    Public Sub MapFilExpWritesEachLayersProjection()
        Dim ShpDir As String = Path.Combine(Path.GetTempPath(), "MapFilExpShp")
        Directory.CreateDirectory(ShpDir)
        Dim SrcPln As New Polyline()
        SrcPln.AddVertexAt(0, New Point2d(500000, 5000000), 0, 0, 0) : SrcPln.AddVertexAt(1, New Point2d(500100, 5000000), 0, 0, 0)
        Dim SrcPnt As New DBPoint(New Point3d(500050, 5000050, 0))
        AddEnt(SrcPln) : AddEnt(SrcPnt)
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OutMap As New TorneTix.MapFile With {.Entities = New List(Of Entity) From {SrcPln, SrcPnt}}
            RunJob(Sub() Assert.True(OutMap.Export(Path.Combine(ShpDir, "Export.shp"))))
        End Using
        For Each LayKey In {"PL", "PT"}
            Dim PrjSys = ProjNet.IO.CoordinateSystems.CoordinateSystemWktReader.Parse(File.ReadAllText(Path.Combine(ShpDir, "Export_" & LayKey & ".prj")))
            Assert.Equal(15.0, CType(PrjSys, ProjNet.CoordinateSystems.ProjectedCoordinateSystem).Projection.GetParameter("central_meridian").Value)
        Next
        Assert.IsType(Of ProjNet.CoordinateSystems.GeographicCoordinateSystem)(ProjNet.IO.CoordinateSystems.CoordinateSystemWktReader.Parse(TorneTix.Project.WktInfo("LL84")))
    End Sub

End Class
