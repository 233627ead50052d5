Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Label jobs of MapLabels and projection jobs of PrjCmdUtils, run behind their licence checks.</summary>
Public Class CmdJobsLabTests

    ' Adds an open plan polyline to model space.
    Private Shared Function AddPline(ByVal ParamArray PntArr() As Point2d) As Polyline
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).ObjectId, OpenMode.ForWrite)
            Dim NewPln As New Polyline()
            For PntIdx = 0 To PntArr.Length - 1
                NewPln.AddVertexAt(PntIdx, PntArr(PntIdx), 0, 0, 0)
            Next
            MdlSpc.AppendEntity(NewPln)
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            Return NewPln
        End Using
    End Function

    Private Shared Function OldIds() As HashSet(Of ObjectId)
        Return New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
    End Function

    Private Shared Function NewObjs(Of T As DBObject)(ByVal OldSet As HashSet(Of ObjectId)) As List(Of T)
        Return Db.StubObjects().Where(Function(o) Not OldSet.Contains(o.ObjectId)).OfType(Of T).ToList()
    End Function

#Region "MapLabels"

    ' LeaderTools("LS1"): a two-point leader with its text at the end, tagged LS1 for updates; the host prints it added, and changed by an update.
    <Fact>
    Public Sub MapLabelsLeaderTools_LeaderWithTextAndUpdateTag()
        Dim OldSet = OldIds()
        ' Watched as the host watches a command: its label update erases the leader and brings it back.
        Dim HstTyp = GetType(CadHost.HostMain), HstFlg = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        HstTyp.GetMethod("BeginWatch", HstFlg).Invoke(Nothing, Nothing)
        RunJob(Sub() TorneTix.MapLabels.LeaderTools("LS1"), "5030,5000", "5050,5010")
        Dim NewLdr = NewObjs(Of Leader)(OldSet).Single()
        Assert.Contains("added Leader " & NewLdr.Handle.ToString(), RunJob(Sub() HstTyp.GetMethod("PrintChanges", HstFlg).Invoke(Nothing, Nothing)))
        HstTyp.GetMethod("BeginWatch", HstFlg).Invoke(Nothing, Nothing)
        TorneTix.AppCommand.ObjectUpdate(New List(Of ObjectId) From {NewLdr.ObjectId})
        Assert.Contains("changed Leader " & NewLdr.Handle.ToString(), RunJob(Sub() HstTyp.GetMethod("PrintChanges", HstFlg).Invoke(Nothing, Nothing)))
        Assert.Equal(New Point3d(5030, 5000, 0), NewLdr.VertexAt(0))
        Assert.Equal(New Point3d(5050, 5010, 0), NewLdr.VertexAt(1))
        Dim NewTxt = NewObjs(Of MText)(OldSet).Single()
        Assert.Equal(AttachmentPoint.MiddleLeft, NewTxt.Attachment)
        Assert.Equal(NewTxt.ObjectId, NewLdr.Annotation)
        Assert.Equal("LS1", CStr(NewLdr.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value))
    End Sub

    ' SlopeLabel Points: one aligned dimension at the midpoint, tagged SL1.
    <Fact>
    Public Sub MapLabelsSlopeLabel_PointsGiveOneSlopeDimension()
        Dim OldSet = OldIds()
        RunJob(AddressOf TorneTix.MapLabels.SlopeLabel, "Points", "600,600,10", "700,600,12", "")
        Dim NewDim = NewObjs(Of AlignedDimension)(OldSet).Single()
        Assert.Equal(New Point3d(650, 600, 11), NewDim.TextPosition)
        Assert.Equal("SL1", CStr(NewDim.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value))
        ' All, on a figure ending on its start but not flagged closed: one dimension a side, none of zero length.
        Dim FigPln = AddPline(New Point2d(600, 700), New Point2d(700, 700), New Point2d(700, 710), New Point2d(600, 710), New Point2d(600, 700))
        OldSet = OldIds()
        RunJob(AddressOf TorneTix.MapLabels.SlopeLabel, "All", FigPln.Handle.ToString())
        Dim AllDim = NewObjs(Of AlignedDimension)(OldSet)
        Assert.Equal(4, AllDim.Count)
        Assert.DoesNotContain(AllDim, Function(d) d.XLine1Point = d.XLine2Point)
    End Sub

    ' DimPerpOffsets: each vertex of the object gets its offset to the target line.
    <Fact>
    Public Sub MapLabelsDimPerpOffsets_OffsetsOfBothEndsToTheTarget()
        Dim TarPln = AddPline(New Point2d(800, 800), New Point2d(900, 800))
        Dim ObjPln = AddPline(New Point2d(820, 810), New Point2d(860, 830))
        Dim OldSet = OldIds()
        RunJob(AddressOf TorneTix.MapLabels.DimPerpOffsets, TarPln.Handle.ToString(), ObjPln.Handle.ToString())
        Dim NewDim = NewObjs(Of AlignedDimension)(OldSet)
        Assert.Equal({New Point3d(820, 800, 0), New Point3d(860, 800, 0)}, NewDim.Select(Function(d) d.XLine2Point).OrderBy(Function(p) p.X))
        Assert.Equal({10.0, 30.0}, NewDim.Select(Function(d) d.XLine1Point.Y - d.XLine2Point.Y).OrderBy(Function(v) v))
    End Sub

    ' DirDisTwo: the line label block sits at the midpoint, turned to the line.
    <Fact>
    Public Sub MapLabelsDirDisTwo_LineLabelAtTheMidpoint()
        Dim OldSet = OldIds()
        RunJob(AddressOf TorneTix.MapLabels.DirDisTwo, "1000,1000", "1000,1100", "")
        Dim NewRef = NewObjs(Of BlockReference)(OldSet).Single()
        Assert.Equal(New Point3d(1000, 1050, 0), NewRef.Position)
        Assert.Equal(Math.PI / 2.0, NewRef.Rotation, 9)
        ' Its texts (bearing and distance) turn with it.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim AtrRot = NewRef.AttributeCollection.Cast(Of ObjectId).Select(Function(i) CType(i.GetObject(OpenMode.ForRead), AttributeReference).Rotation).ToList()
            Assert.Equal(2, AtrRot.Count) : Assert.All(AtrRot, Sub(r) Assert.Equal(Math.PI / 2.0, r, 9))
        End Using
    End Sub

    ' DirDisOne: the picked segment's label spans it from end to end (the snaps find its ends and middle).
    <Fact>
    Public Sub MapLabelsDirDisOne_LabelSpansThePickedSegment()
        Dim SegPln = AddPline(New Point2d(1200, 1000), New Point2d(1200, 1100), New Point2d(1300, 1100))
        Dim OldSet = OldIds()
        RunJob(AddressOf TorneTix.MapLabels.DirDisOne, SegPln.Handle.ToString() & " 1200,1090", SegPln.Handle.ToString() & " 1220,1100", "")
        Dim NewRef = NewObjs(Of BlockReference)(OldSet)
        Assert.Equal(New Point3d(1200, 1050, 0), NewRef(0).Position)
        Assert.Equal(Math.PI / 2.0, NewRef(0).Rotation, 9)
        ' The second label points west: its upside-down texts turn about their own middles, so stay centred on the segment.
        Assert.Equal(New Point3d(1250, 1100, 0), NewRef(1).Position)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.All(NewRef(1).AttributeCollection.Cast(Of ObjectId)(), Sub(i) Assert.Equal(1250.0, CType(i.GetObject(OpenMode.ForRead), AttributeReference).AlignmentPoint.X, 6))
        End Using
    End Sub

#End Region

#Region "PrjCmdUtils"

    ' AltLabels: a picked point gets a marker showing its LL84 place (AC1 xdata).
    <Fact>
    Public Sub PrjCmdUtilsAltLabels_MarkerAtThePickedPoint()
        TorneTix.Project.DwgCodeSet("UTM84-33N")
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PrjAltCrd", "AltSys", "LL84")
        Dim OldSet = OldIds()
        RunJob(AddressOf TorneTix.PrjCmdUtils.AltLabels, "500000,0", "")
        Dim NewRef = NewObjs(Of BlockReference)(OldSet).Single()
        Assert.Equal(New Point3d(500000, 0, 0), NewRef.Position)
        Dim XdtArr = NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray()
        Assert.Equal("AC1", CStr(XdtArr(1).Value))
        Assert.Equal("LL84", CStr(XdtArr(2).Value))
        Assert.Equal("0°00'00.00"" N\P15°00'00.00"" E", TorneTix.GeoMarker.GetData(NewRef.ObjectId).TxtStr)
    End Sub

    ' AltPointUdp: an unknown system is refused and no point is asked for.
    <Fact>
    Public Sub PrjCmdUtilsAltPointUdp_UnknownSystemIsRefused()
        Dim OutTxt = RunJob(AddressOf TorneTix.PrjCmdUtils.AltPointUdp, "NOSUCH-SYS", "No")
        Assert.Contains("invalid", OutTxt)
        Assert.DoesNotContain("Select Cogo Points", OutTxt)
    End Sub

    ' AltCrdEntry: an LL84 location on the zone's central meridian is sent on as UTM 33N "X,Y" input.
    <Fact>
    Public Sub PrjCmdUtilsAltCrdEntry_LatLongSentAsUtmCoordinates()
        TorneTix.Project.DwgCodeSet("UTM84-33N")
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PrjAltCrd", "AltSys", "LL84")
        Dim SndStr As String = Nothing
        Dim OutTxt = RunJob(Sub()
                                TorneTix.PrjCmdUtils.AltCrdEntry()
                                SndStr = Bricscad.EditorInput.Editor.StubReadLine()
                            End Sub, "0", "15")
        Assert.Contains("(LL84) to (UTM84-33N)", OutTxt)
        Dim CrdArr = SndStr.Split(","c).Select(Function(v) CDbl(v)).ToArray()
        Assert.Equal(500000.0, CrdArr(0), 3)
        Assert.Equal(0.0, CrdArr(1), 3)
    End Sub

#End Region

End Class
