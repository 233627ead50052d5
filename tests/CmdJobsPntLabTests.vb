Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Point, curve and label jobs (PntCmdUtils, CrvCmdUtils, MapLabels, LGP) run behind their licence checks, at X 40000..49999.</summary>
Public Class CmdJobsPntLabTests

    ' Posts survey points (east, north) with the description; returns their handles joined for a selection.
    Private Shared Function AddPnts(ByVal RawDes As String, ByVal ParamArray XyArr() As Double) As String
        ' Pairs are read two at a time, so the array needs an even count; an odd count makes
        ' XyArr(Idx + 1) run past its end. Every point gets elevation 10 and the "<Auto>" number,
        ' which lets Points.Add hand out the next free number.
        Dim PntLst As New List(Of SurveyPoint)
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            PntLst.Add(New SurveyPoint With {.Point = "<Auto>", .Easting = XyArr(Idx), .Northing = XyArr(Idx + 1), .Elevation = 10, .RawDescription = RawDes})
        Next
        ' The points are posted and committed in one transaction. The handles come from the ids
        ' Points.Add returns, in its order, and are space-joined as a job's selection reply.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OidLst = TorneTix.Points.Add(PntLst, True, "")
            Trn.Commit()
            Return String.Join(" ", OidLst.Select(Function(i) i.Handle.ToString()))
        End Using
    End Function

    ''' <summary>
    ''' Opens the reference for read, so the caller must already have a transaction open.
    ''' </summary>
    Private Shared Function RefOf(ByVal RefHnd As String) As BlockReference
        Return CType(TorneTix.SupExtObjectId.ObjMix2Oid(RefHnd).GetObject(OpenMode.ForRead), BlockReference)
    End Function

    Private Shared Function PntOf(ByVal RefHnd As String) As SurveyPoint
        ' Supplies the transaction RefOf needs, and reads the survey data from the block while it
        ' is open.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.Points.Block2Survey(RefOf(RefHnd))
        End Using
    End Function

    ' The input a job sent to the command line (read within RunJob, whose own lines are used up).
    Private Shared Function SentLines() As List(Of String)
        Dim SndLst As New List(Of String)
        ' Reads until the stub returns Nothing, so every line still queued after the job is
        ' collected and the queue is left empty.
        Dim LinStr = Bricscad.EditorInput.Editor.StubReadLine()
        While LinStr IsNot Nothing
            SndLst.Add(LinStr) : LinStr = Bricscad.EditorInput.Editor.StubReadLine()
        End While
        Return SndLst
    End Function

    Private Shared Function XdtCod(ByVal DbsEnt As Entity) As String
        ' Index 0 of the xdata is the application name entry. Index 1 holds the code the label
        ' jobs write, such as FU1, CL1 or LT1.
        Return CStr(DbsEnt.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value)
    End Function

    ''' <summary>
    ''' Compares to six decimals and ignores Z, so tests check placement in plan only.
    ''' </summary>
    Private Shared Sub AtXY(ByVal ExpX As Double, ByVal ExpY As Double, ByVal ActPnt As Point3d)
        Assert.Equal(ExpX, ActPnt.X, 6) : Assert.Equal(ExpY, ActPnt.Y, 6)
    End Sub

#Region "Points"

    ''' <summary>
    ''' The MText paragraphs split at \P give number 4105, elevation 123.45 and description IRON
    ''' PIN. The point lands on the leader's first vertex at 40000,0, not at the text at 40010,5.
    ''' </summary>
    <Fact>
    Public Sub PntConvertLeaders_LeaderTextGivesNumberElevationAndDescription()
        Dim LdrTxt As New MText() With {.Location = New Point3d(40010, 5, 0), .Contents = "4105\P123.45\PIRON PIN"}
        AddEnt(LdrTxt)
        Dim NewLdr As New Leader()
        NewLdr.AppendVertex(New Point3d(40000, 0, 0)) : NewLdr.AppendVertex(New Point3d(40010, 5, 0))
        AddEnt(NewLdr)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The leader is reopened for write so the link to the MText is committed before the
            ' job reads it.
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

    ''' <summary>
    ''' The circle centre 40100,7,3 keeps its Z of 3 in the new point. With no number given, the
    ''' point gets a numeric one.
    ''' </summary>
    <Fact>
    Public Sub PntConvertNodes_CircleCentreBecomesAPoint()
        Dim CirHnd = AddEnt(New Circle(New Point3d(40100, 7, 3), Vector3d.ZAxis, 2))
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.PntCmdUtils.ConvertNodes, CirHnd).Single()
        Assert.Equal(New Point3d(40100, 7, 3), NewRef.Position)
        Assert.True(IsNumeric(PntOf(NewRef.Handle.ToString()).Point))
    End Sub

    ''' <summary>
    ''' Two points posted together get consecutive numbers, so the group report shows them as one
    ''' range "first-second". "PNTL*" is a wildcard on group names that matches PNTLAB.
    ''' </summary>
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

    ''' <summary>
    ''' The named point PLRNG is not numeric, so the numeric range closes before it and PLRNG
    ''' follows after a comma.
    ''' </summary>
    <Fact>
    Public Sub PntGroupCommands_NumbersCloseTheRangeBeforeANamedPoint()
        Dim HndLst = AddPnts("GRP", 40210, 0, 40215, 0).Split(" "c)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Points.Add(New List(Of SurveyPoint) From {New SurveyPoint With {.Point = "PLRNG", .Easting = 40220}}, True, "")
            TorneTix.Points.GroupAdd("PNTRNG")
            TorneTix.Points.GroupPointsAdd("PNTRNG", HndLst.Select(Function(h) PntOf(h).Point).Concat({"PLRNG"}).ToList())
            Trn.Commit()
        End Using
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.GroupCommands, "Numbers", "PNTR*")
        Dim NumArr = HndLst.Select(Function(h) CInt(PntOf(h).Point)).ToArray()
        Assert.Contains("DS> PNTRNG: " & NumArr(0) & "-" & NumArr(1) & ",PLRNG", OutTxt)
    End Sub

    ''' <summary>
    ''' "SELP?" matches the description SELPL, so both points are found and left as the implied
    ''' selection. Handles are sorted on both sides, so the order of selection does not matter.
    ''' </summary>
    <Fact>
    Public Sub PntSelects_RawdescMatchBecomesTheImpliedSelection()
        Dim HndLst = AddPnts("SELPL", 40300, 0, 40305, 0)
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.Selects, "Rawdesc", "SELP?")
        Assert.Contains("DS> Total of [2] Points Found/Selected.", OutTxt)
        Dim SelRes = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.SelectImplied()
        Assert.Equal(HndLst.Split(" "c).OrderBy(Function(h) h), SelRes.Value.GetObjectIds().Select(Function(i) i.Handle.ToString()).OrderBy(Function(h) h))
    End Sub

    ''' <summary>
    ''' The used list comes from the "_All Points" group. Its last numeric entry N gives the free
    ''' range N+1 up to 2147483647 (Integer.MaxValue). The named PLSTA shows only among the used
    ''' entries.
    ''' </summary>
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
        ' RangeList expands the range text into single entries, and Last with IsNumeric skips
        ' names such as PLSTA.
        Dim LasNum = CInt(TorneTix.Points.RangeList(UsdStr).Last(Function(n) IsNumeric(n)))
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.Status)
        Assert.Contains("DS> Used: " & UsdStr, OutTxt)
        Assert.Contains("PLSTA", UsdStr)
        Assert.Contains((LasNum + 1) & "-2147483647", OutTxt)
    End Sub

    ''' <summary>
    ''' The job takes point numbers until an empty reply. The real number is reported with N:30
    ''' E:40500 and the view is centred there. NOSUCH gives only the not-found message.
    ''' </summary>
    <Fact>
    Public Sub PntZoomTo_PointNumberCentresTheView()
        Dim PntNum = PntOf(AddPnts("ZOM", 40500, 30)).Point
        Dim OutTxt = RunJob(AddressOf TorneTix.PntCmdUtils.ZoomTo, PntNum, "NOSUCH", "")
        Assert.Contains("Point " & PntNum & "  N:30  E:40500", OutTxt)
        Assert.Contains("DS> Point (NOSUCH) Not Found !!!", OutTxt) : Assert.DoesNotContain("Point NOSUCH", OutTxt)
        Dim CurViw = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
        Assert.Equal(New Point2d(40500, 30), CurViw.CenterPoint)
    End Sub

    <Fact>
    Public Sub PntTransCmd_PointCoordinatesSentAsInput()
        Dim PntNum = PntOf(AddPnts("TRN", 40600, 12)).Point
        Dim SndLst As New List(Of String)
        ' SentLines runs inside the job delegate, so it reads what the job queued before RunJob
        ' returns.
        RunJob(Sub()
                   TorneTix.PntCmdUtils.TransCmd(3)
                   SndLst = SentLines()
               End Sub, PntNum)
        ' The one sent line holds east, north and the elevation 10 that AddPnts gives every point.
        Assert.Equal({"40600,12,10"}, SndLst)
    End Sub

    ''' <summary>
    ''' The registry value points the job at the folder, which holds an empty file named 4711.jpg.
    ''' The number part of the description FH-4711 selects that file.
    ''' </summary>
    <Fact>
    Public Sub PntHyperLink_ImageNamedByTheDescriptionIsLinked()
        Dim ImgFol = IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsPntLabTests")
        IO.Directory.CreateDirectory(ImgFol)
        IO.File.WriteAllText(IO.Path.Combine(ImgFol, "4711.jpg"), "")
        TorneTix.SupExtRegistry.RegPutValue("MapWorks", "PntHypDes", "ImgFol", ImgFol)
        Dim PntHnd = AddPnts("FH-4711", 40700, 0)
        RunJob(AddressOf TorneTix.PntCmdUtils.HyperLink, "Relative", "No", "Extension", "Jpg", "", "Drawing", PntHnd)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Exactly one hyperlink is expected. Its name is the full path and its description the
            ' bare number.
            Dim HypLnk = RefOf(PntHnd).Hyperlinks.Single()
            Assert.Equal(ImgFol & "\4711.jpg", HypLnk.Name)
            Assert.Equal("4711", HypLnk.Description)
        End Using
    End Sub

    <Fact>
    Public Sub PntProperties_LayerMovesTheSelectedPoints()
        Dim PntHnd = AddPnts("PRP", 40800, 0)
        RunJob(AddressOf TorneTix.PntCmdUtils.Properties, "Drawing", PntHnd, "Layer", "PNTLAB-PRP")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("PNTLAB-PRP", RefOf(PntHnd).Layer)
        End Using
    End Sub

    ''' <summary>
    ''' An absolute azimuth of 0 gives a drawing rotation of PI/2, a quarter turn from the drawing's
    ''' zero angle.
    ''' </summary>
    <Fact>
    Public Sub PntProperties_AbsoluteAzimuthTurnsTheSymbol()
        Dim PntHnd = AddPnts("PRP", 40810, 0)
        RunJob(AddressOf TorneTix.PntCmdUtils.Properties, "Drawing", PntHnd, "Rotation", "Absolute", "0")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(Math.PI / 2, RefOf(PntHnd).Rotation, 9)
        End Using
    End Sub

    ''' <summary>
    ''' With snap on but no geometry near the point, the 30 is taken as a relative turn. From a
    ''' start rotation of 0 that gives PI/6.
    ''' </summary>
    <Fact>
    Public Sub PntRotate_SnapWithNoGeometryNearTurnsByTheRelativeAngle()
        Dim PntHnd = AddPnts("ROT", 40900, 0)
        RunJob(AddressOf TorneTix.PntCmdUtils.Rotate, "Drawing", PntHnd, "Yes", "30")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(Math.PI / 6, RefOf(PntHnd).Rotation, 9)
        End Using
    End Sub

#End Region

#Region "Curves"

    ''' <summary>
    ''' The pick 41009,0 lies nearer the 41010 end, so the line is sent from 41000,0 to 41010,0. It
    ''' is followed by an erase of the last object and a new LINE. The empty entries in the expected
    ''' text are the Enter replies that end each command.
    ''' </summary>
    <Fact>
    Public Sub CrvDrawTangent_PickedLineIsRedrawnToThePickedEndThenContinued()
        Dim LinHnd = AddEnt(New Line(New Point3d(41000, 0, 0), New Point3d(41010, 0, 0)))
        Dim SndTxt As String = Nothing
        ' SentLines must run inside the delegate, before RunJob returns.
        RunJob(Sub()
                   TorneTix.CrvCmdUtils.DrawTangent()
                   SndTxt = String.Join("|", SentLines())
               End Sub, "Line", LinHnd & " 41009,0")
        Assert.Equal("_.LINE|41000,0,0|41010,0,0||_.ERASE|_L||_.LINE|", SndTxt)
    End Sub

    ' PntTanTan: the arc through the point touches both picked lines; of the two such arcs (radius
    ' 25 or 5 here), the one whose tangent point lies nearer the pick is drawn.
    <Fact>
    Public Sub CrvPntTanTan_ArcThroughThePointTouchesBothLines()
        Dim OneHnd = AddEnt(New Line(New Point3d(44020, 0, 0), New Point3d(44100, 0, 0)))
        Dim TwoHnd = AddEnt(New Line(New Point3d(44000, 20, 0), New Point3d(44000, 100, 0)))
        ' The lines lie on y=0 and x=44000, and the point is 10 east and 5 north of their corner.
        ' A centre at (r,r) from the corner gives (10-r)²+(5-r)²=r², so r=25 or r=5. Radius 25
        ' touches at 44025,0 and 44000,25, nearer the picks 44030,0 and 44000,30 than the 44005,0
        ' and 44000,5 of radius 5.
        Dim NewArc = NewEnts(Of Arc)(AddressOf TorneTix.CrvCmdUtils.PntTanTan, "44010,5", OneHnd & " 44030,0", TwoHnd & " 44000,30").Single()
        Assert.Equal(25, NewArc.Radius, 6)
        Assert.Equal(44025, NewArc.Center.X, 6) : Assert.Equal(25, NewArc.Center.Y, 6)
        ' Counter-clockwise from the tangent point on the second line (180°) to the first (270°),
        ' through the point (at 233°).
        Assert.Equal(Math.PI, NewArc.StartAngle, 6) : Assert.Equal(1.5 * Math.PI, NewArc.EndAngle, 6)
    End Sub

#End Region

#Region "Labels"

    ''' <summary>
    ''' Each pick places one block and the empty reply ends the loop. The order of creation is not
    ''' assumed, so the Y values are sorted before comparing.
    ''' </summary>
    <Fact>
    Public Sub LabCoordBlock_BlockAtEachPickUntilEnter()
        Dim NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.MapLabels.CoordBlock, "42000,10", "42000,20", "")
        Assert.Equal({10.0, 20.0}, NewRef.Select(Function(r) r.Position.Y).OrderBy(Function(y) y))
        Assert.All(NewRef, Sub(r) Assert.Equal("FU1", XdtCod(r)))
    End Sub

    ' A curve label's base, its properties and its CL1 update (texts written into the block).
    Private Shared Sub IsCurveLabel(ByVal NewRef As BlockReference, ByVal BegX As Double, ByVal BegY As Double, ByVal ChdLen As Double)
        ' Checks the base at the curve's start, the Distance property as the chord length, and at
        ' least one DBText in the block definition for the texts the CL1 update writes.
        AtXY(BegX, BegY, NewRef.Position)
        Assert.Equal("CL1", XdtCod(NewRef))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(ChdLen, CDbl(TorneTix.SupExtBlockRef.GetProperties(NewRef)("Distance")), 6)
            Dim BlkRec As BlockTableRecord = NewRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            ' Opens each entity id of the block table record and passes if any of them is a
            ' DBText.
            Assert.Contains(BlkRec.Cast(Of ObjectId), Function(i) TypeOf i.GetObject(OpenMode.ForRead) Is DBText)
        End Using
    End Sub

    ''' <summary>
    ''' The label runs from 42100,0 to 42110,0 with 42105,5 on the curve, giving a base at the start
    ''' and a chord of 10.
    ''' </summary>
    <Fact>
    Public Sub LabCrvLabPik_CurveLabelFromStartToEnd()
        IsCurveLabel(NewEnts(Of BlockReference)(AddressOf TorneTix.MapLabels.CrvLabPik, "42100,0", "42110,0", "42105,5", "").Single(), 42100, 0, 10)
    End Sub

    ' CrvLabOne: the snaps on the picked arc give its far end, its centre and the picked end.
    <Fact>
    Public Sub LabCrvLabOne_LabelSpansThePickedArc()
        ' The arc has radius 10 about 45000,0 and runs from 0 to PI/2. It is picked at 30 degrees,
        ' nearer the 45010,0 end. The label starts at the far end 45000,10 and spans the chord
        ' between the ends, 10√2.
        Dim ArcHnd = AddEnt(New Arc(New Point3d(45000, 0, 0), 10, 0, Math.PI / 2))
        Dim PikPnt As New Point3d(45000 + 10 * Math.Cos(Math.PI / 6), 10 * Math.Sin(Math.PI / 6), 0)
        IsCurveLabel(NewEnts(Of BlockReference)(AddressOf TorneTix.MapLabels.CrvLabOne, ArcHnd & " " & PikPnt.X & "," & PikPnt.Y, "").Single(), 45000, 10, 10 * Math.Sqrt(2))
    End Sub

    ''' <summary>
    ''' Segments of 10 and 5 get one aligned dimension each. Each dimension line passes through its
    ''' segment's midpoint, 42405,0 and 42410,2.5, in style MapFigDis.
    ''' </summary>
    <Fact>
    Public Sub LabDimFigureDist_OneDimensionPerSegment()
        Dim PlnEnt As New Polyline()
        For Each XyPnt In {New Point2d(42400, 0), New Point2d(42410, 0), New Point2d(42410, 5)}
            PlnEnt.AddVertexAt(PlnEnt.NumberOfVertices, XyPnt, 0, 0, 0)
        Next
        Dim NewDim = NewEnts(Of AlignedDimension)(AddressOf TorneTix.MapLabels.DimFigureDist, AddEnt(PlnEnt))
        Assert.Equal({New Point3d(42405, 0, 0), New Point3d(42410, 2.5, 0)}, NewDim.Select(Function(d) d.DimLinePoint).OrderBy(Function(p) p.Y))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.All(NewDim, Sub(d) Assert.Equal("MapFigDis", CType(d.DimensionStyle.GetObject(OpenMode.ForRead), DimStyleTableRecord).Name))
        End Using
    End Sub

    ''' <summary>
    ''' Status runs first to learn the highest L tag. Add then tags the picked line at its midpoint
    ''' 42505,0 with the next number.
    ''' </summary>
    <Fact>
    Public Sub LabLineCurveTable_AddTagsTheSegmentWithTheNextNumber()
        Dim LinHnd = AddEnt(New Line(New Point3d(42500, 0, 0), New Point3d(42510, 0, 0)))
        Dim OutTxt = RunJob(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Status")
        ' The highest tag is taken as the number after the last colon of the Status output.
        Dim LasNum = CInt(OutTxt.Split(":"c).Last().Trim())
        Dim NewRef = NewEnts(Of BlockReference)(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Add", LinHnd, "").Single()
        AtXY(42505, 0, NewRef.Position)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal("L" & (LasNum + 1), TorneTix.SupExtBlockRef.GetAttributes(NewRef)("TAGATT"))
        End Using
        ' The LT1 xdata keeps the tagged line's handle in its third entry, which ties the tag back
        ' to its segment.
        Dim XdtArr = NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray()
        Assert.Equal("LT1", CStr(XdtArr(1).Value))
        Assert.Equal(LinHnd, XdtArr(2).Value.ToString())
        ' Renumber from 7: the tag's attribute is changed in the drawing (its change committed).
        Dim ModLst As New List(Of DBObject)
        ' ObjectModified collects every object changed during the job. The tag is found as the
        ' attribute whose owner is the new reference.
        Dim ModHdl As ObjectEventHandler = Sub(s, e) ModLst.Add(e.DBObject)
        AddHandler Db.ObjectModified, ModHdl
        Try
            RunJob(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Renumber", NewRef.Handle.ToString(), "7")
        Finally
            RemoveHandler Db.ObjectModified, ModHdl
        End Try
        Assert.Equal("L7", ModLst.OfType(Of AttributeReference).Single(Function(a) a.OwnerId = NewRef.ObjectId).TextString)
        ' Edit to L9 in the input box: that change is committed too.
        Dim EdtVal As String = "L9"
        ModLst.Clear()
        AddHandler Db.ObjectModified, ModHdl
        ' Edit shows a modal input box titled MapWorks. The Windows Forms timer fires on the
        ' message loop that box runs, types EdtVal into its only text box and presses its accept
        ' button. The timer keeps running, so the second Edit is answered too.
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        For Each InpFrm In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Visible AndAlso f.Text = "MapWorks").ToArray()
                                            InpFrm.Controls.OfType(Of Windows.Forms.TextBox).Single().Text = EdtVal
                                            InpFrm.AcceptButton.PerformClick()
                                        Next
                                    End Sub
            AnsTmr.Start()
            Try
                RunJob(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Edit", NewRef.Handle.ToString())
            Finally
                RemoveHandler Db.ObjectModified, ModHdl
            End Try
            Assert.Equal("L9", ModLst.OfType(Of AttributeReference).Single(Function(a) a.OwnerId = NewRef.ObjectId).TextString)
            ' Then to a free value, no number after the letter: the next run still starts.
            EdtVal = "Lot A"
            RunJob(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Edit", NewRef.Handle.ToString())
        End Using
        ' After a tag with no number behind its letter, Status must still report a highest tag.
        Assert.Contains("DS> Highest Tag: ", RunJob(Sub() TorneTix.MapLabels.LineCurveTable("L"), "Status"))
    End Sub

    ''' <summary>
    ''' Each polyline is 100 by 10. Its two long sides get DD1 labels and its two short sides LT1
    ''' tags, 4 of each over both shapes. The zero-length closing side of the second gets no tag.
    ''' One area MText goes to each centroid, 42650,5 and 42650,105.
    ''' </summary>
    <Fact>
    Public Sub LabObjects_LongSideLabelledShortSideTaggedAreaAtTheCentroid()
        ' The first is flagged closed; the second ends on its start unflagged (no tag for a zero-length side).
        Dim PlnHnd As New List(Of String)
        For Each OffY In {0, 100}
            Dim PlnEnt As New Polyline()
            ' Take(4) drops the repeated start for the flagged shape; Take(5) keeps it for the
            ' unflagged one.
            For Each XyPnt In {New Point2d(42600, OffY), New Point2d(42700, OffY), New Point2d(42700, OffY + 10), New Point2d(42600, OffY + 10), New Point2d(42600, OffY)}.Take(If(OffY = 0, 4, 5))
                PlnEnt.AddVertexAt(PlnEnt.NumberOfVertices, XyPnt, 0, 0, 0)
            Next
            PlnEnt.Closed = (OffY = 0)
            PlnHnd.Add(AddEnt(PlnEnt))
        Next
        ' Ids present before the job are recorded, so only what the job adds is counted. Entities
        ' erased during the job are then dropped.
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(AddressOf TorneTix.MapLabels.Objects, String.Join(" ", PlnHnd))
        Dim NewLst = Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).OfType(Of Entity).Where(Function(e) Not e.IsErased).ToList()
        Dim RefLst = NewLst.OfType(Of BlockReference).ToList()
        Assert.Equal(4, RefLst.Where(Function(r) XdtCod(r) = "DD1").Count())
        Assert.Equal(4, RefLst.Where(Function(r) XdtCod(r) = "LT1").Count())
        Dim TxtLst = NewLst.OfType(Of MText).ToList()
        Assert.Equal(2, TxtLst.Count)
        ' The lower shape's text is expected first in the list.
        AtXY(42650, 5, TxtLst(0).Location) : AtXY(42650, 105, TxtLst(1).Location)
    End Sub

#End Region

#Region "Projections"

    ''' <summary>
    ''' LL84 and UTM84-33N report EPSG 4326 and 32633. The " +" in the patterns lets the columns be
    ''' padded with any number of spaces.
    ''' </summary>
    <Fact>
    Public Sub PrjCompareTwo_ReportListsBothSystems()
        Dim OutTxt = RunJob(AddressOf TorneTix.PrjCmdUtils.CompareTwo, "LL84", "UTM84-33N", "Screen")
        Assert.Matches("EPSG: +4326 +32633", OutTxt)
        Assert.Matches("CrdMinEas: +-180 +166021 +166201\.0000", OutTxt)
    End Sub

    ''' <summary>
    ''' The last fix is set directly and the job's body is repeated inline. When the point is valid,
    ''' its X, Y and Z are sent with a carriage return as point input.
    ''' </summary>
    <Fact>
    Public Sub PrjGpsPos_LastFixSentAsPointInput()
        TorneTix.AppSupport.AppLstGps = New Point3d(43000, 12.5, 101)
        Dim SndLst As New List(Of String)
        RunJob(Sub()
                   If TorneTix.SupExtPoint3d.IsValid(TorneTix.AppSupport.AppLstGps) Then TorneTix.SupExtEditor.SendCommand(TorneTix.SupExtEditor.ActEdt, TorneTix.AppSupport.AppLstGps.X.ToString & "," & TorneTix.AppSupport.AppLstGps.Y.ToString & "," & TorneTix.AppSupport.AppLstGps.Z.ToString & vbCr, False, True, True)
                   SndLst = SentLines()
               End Sub)
        ' Each coordinate is written with Double.ToString, so 12.5 appears as 12.5 in the first
        ' sent line.
        Assert.Equal("43000,12.5,101", SndLst.First())
    End Sub

#End Region

End Class
