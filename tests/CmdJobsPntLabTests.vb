Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Point, curve and label jobs (PntCmdUtils, CrvCmdUtils, MapLabels, LGP) run behind their licence checks, at X 40000..49999.</summary>
Public Class CmdJobsPntLabTests

    ' Runs a job with the prompts answered by the lines; returns the live entities of one type it added.
    Private Shared Function NewEnts(Of T As Entity)(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of T)
        DefinePointBlock()
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(JobAct, LinArr)
        Return Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).OfType(Of T)().Where(Function(e) Not e.IsErased).ToList()
    End Function

    ' Adds an entity to model space; returns its handle.
    Private Shared Function AddEnt(ByVal NewEnt As Entity) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            MdlSpc.AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.Handle.ToString()
    End Function

    ' Posts survey points (east, north) with the description; returns their handles joined for a selection.
    Private Shared Function AddPnts(ByVal RawDes As String, ByVal ParamArray XyArr() As Double) As String
        DefinePointBlock()
        Dim PntLst As New List(Of SurveyPoint)
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            PntLst.Add(New SurveyPoint With {.Point = "<Auto>", .Easting = XyArr(Idx), .Northing = XyArr(Idx + 1), .Elevation = 10, .RawDescription = RawDes})
        Next
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OidLst = TorneTix.Points.Add(PntLst, True, "")
            Trn.Commit()
            Return String.Join(" ", OidLst.Select(Function(i) i.Handle.ToString()))
        End Using
    End Function

    Private Shared Function RefOf(ByVal RefHnd As String) As BlockReference
        Return CType(TorneTix.SupExtObjectId.ObjMix2Oid(RefHnd).GetObject(OpenMode.ForRead), BlockReference)
    End Function

    Private Shared Function PntOf(ByVal RefHnd As String) As SurveyPoint
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.Points.Block2Survey(RefOf(RefHnd))
        End Using
    End Function

    ' The input a job sent to the command line (read within RunJob, whose own lines are used up).
    Private Shared Function SentLines() As List(Of String)
        Dim SndLst As New List(Of String)
        Dim LinStr = Bricscad.EditorInput.Editor.StubReadLine()
        While LinStr IsNot Nothing
            SndLst.Add(LinStr) : LinStr = Bricscad.EditorInput.Editor.StubReadLine()
        End While
        Return SndLst
    End Function

    Private Shared Sub AtXY(ByVal ExpX As Double, ByVal ExpY As Double, ByVal ActPnt As Point3d)
        Assert.Equal(ExpX, ActPnt.X, 6) : Assert.Equal(ExpY, ActPnt.Y, 6)
    End Sub

#Region "Points"

    <Fact>
    Public Sub PntConvertLeaders_LeaderTextGivesNumberElevationAndDescription()
        Dim LdrTxt As New MText() With {.Location = New Point3d(40010, 5, 0), .Contents = "4105" & vbCr & "123.45" & vbCr & "IRON PIN"}
        AddEnt(LdrTxt)
        Dim NewLdr As New Leader()
        NewLdr.AppendVertex(New Point3d(40000, 0, 0)) : NewLdr.AppendVertex(New Point3d(40010, 5, 0))
        AddEnt(NewLdr)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            CType(NewLdr.ObjectId.GetObject(OpenMode.ForWrite), Leader).Annotation = LdrTxt.ObjectId
            Trn.Commit()
        End Using
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.ConvertLeaders, NewLdr.Handle.ToString() & " " & LdrTxt.Handle.ToString(), "0.75").Single()
        Dim NewPnt = PntOf(NewRef.Handle.ToString())
        AtXY(40000, 0, NewRef.Position)
        Assert.Equal("4105", NewPnt.Point)
        Assert.Equal(123.45, NewPnt.Elevation, 6)
        Assert.Equal("IRON PIN", NewPnt.RawDescription)
    End Sub

    <Fact>
    Public Sub PntConvertNodes_CircleCentreBecomesAPoint()
        Dim CirHnd = AddEnt(New Circle(New Point3d(40100, 7, 3), Vector3d.ZAxis, 2))
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.ConvertNodes, CirHnd).Single()
        Assert.Equal(New Point3d(40100, 7, 3), NewRef.Position)
        Assert.True(IsNumeric(PntOf(NewRef.Handle.ToString()).Point))
    End Sub

    <Fact>
    Public Sub PntGroupCommands_NumbersListsTheGroupRange()
        Dim HndLst = AddPnts("GRP", 40200, 0, 40205, 0).Split(" "c)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Points.GroupAdd("PNTLAB")
            TorneTix.Points.GroupPointsAdd("PNTLAB", HndLst.Select(Function(h) PntOf(h).Point).ToList())
            Trn.Commit()
        End Using
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.GroupCommands, "Numbers", "PNTL*")
        Dim NumArr = HndLst.Select(Function(h) CInt(PntOf(h).Point)).ToArray()
        Assert.Contains("DS> PNTLAB: " & NumArr(0) & "-" & NumArr(1), OutTxt)
    End Sub

    <Fact>
    Public Sub PntSelects_RawdescMatchBecomesTheImpliedSelection()
        Dim HndLst = AddPnts("SELPL", 40300, 0, 40305, 0)
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.Selects, "Rawdesc", "SELP?")
        Assert.Contains("DS> Total of [2] Points Found/Selected.", OutTxt)
        Dim SelRes = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.SelectImplied()
        Assert.Equal(HndLst.Split(" "c).OrderBy(Function(h) h), SelRes.Value.GetObjectIds().Select(Function(i) i.Handle.ToString()).OrderBy(Function(h) h))
    End Sub

    <Fact>
    Public Sub PntStatus_FreeNumbersStartAboveTheHighestNumberBesideNamedPoints()
        AddPnts("STA", 40400, 0)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Points.Add(New List(Of SurveyPoint) From {New SurveyPoint With {.Point = "PLSTA", .Easting = 40405}}, True, "")
            Trn.Commit()
        End Using
        Dim UsdStr As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            UsdStr = TorneTix.Points.GroupRange("_All Points")
        End Using
        Dim LasNum = CInt(TorneTix.Points.RangeList(UsdStr).Last(Function(n) IsNumeric(n)))
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.Status)
        Assert.Contains("DS> Used: " & UsdStr, OutTxt)
        Assert.Contains("PLSTA", UsdStr)
        Assert.Contains((LasNum + 1) & "-2147483647", OutTxt)
    End Sub

    <Fact>
    Public Sub PntZoomTo_PointNumberCentresTheView()
        Dim PntNum = PntOf(AddPnts("ZOM", 40500, 30)).Point
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.ZoomTo, PntNum, "")
        Assert.Contains("Point " & PntNum & "  N:30  E:40500", OutTxt)
        Dim CurViw = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
        Assert.Equal(New Point2d(40500, 30), CurViw.CenterPoint)
    End Sub

    <Fact>
    Public Sub PntTransCmd_PointCoordinatesSentAsInput()
        Dim PntNum = PntOf(AddPnts("TRN", 40600, 12)).Point
        Dim SndLst As New List(Of String)
        RunJob(Sub()
                   TorneTix.PntCmdUtils.TransCmd(3)
                   SndLst = SentLines()
               End Sub, PntNum)
        Assert.Equal({"40600,12,10", ""}, SndLst)
    End Sub

#End Region

End Class
