Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Cmd008b modules (map files, labels, projection tools, boreholes), run behind their licence checks.</summary>
Public Class Cmd008bTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Runs a job with the prompts answered by the lines; returns what it printed.
    Private Shared Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As String
        Dim OutTxt As New StringWriter()
        Dim OldOut = Console.Out
        Console.SetIn(New StringReader(String.Join(vbLf, LinArr) & vbLf))
        Console.SetOut(OutTxt)
        Try
            JobAct()
        Finally
            Console.SetOut(OldOut)
        End Try
        Return OutTxt.ToString()
    End Function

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
        Return Path.Combine(Path.GetTempPath(), "Cmd008b_" & Guid.NewGuid().ToString("N") & ExtStr)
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
        Using Dlg As New TorneTix.PlcVolumes
            Dlg.Show()
            Dlg.TbrMth.Text = "ContourArea"
            RunJob(Sub() Dlg.SelPol.PerformClick(), LowPln.Handle.ToString() & " " & TopPln.Handle.ToString())
            Assert.Equal(2, Dlg.WrkGrd.Rows.Count)
            Assert.Equal(12.0, CDbl(Dlg.WrkGrd(0, 1).Value))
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
