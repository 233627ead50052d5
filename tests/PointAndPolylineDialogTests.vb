Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The point, polyline, contour and legal description dialogs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class PointAndPolylineDialogTests

    ' Adds a lightweight polyline at the elevation to model space and returns it.
    Private Shared Function AddPline(ByVal ElvVal As Double, ByVal ParamArray PntArr() As Point2d) As Polyline
        ' The vertices are added in the order given. Elevation is set before the polyline is
        ' appended, and the object is returned after commit so callers can read its handle and
        ' later state.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim NewPln As New Polyline()
            For PntIdx As Integer = 0 To PntArr.Length - 1
                NewPln.AddVertexAt(PntIdx, PntArr(PntIdx), 0, 0, 0)
            Next
            NewPln.Elevation = ElvVal
            MdlSpc.AppendEntity(NewPln)
            Trn.AddNewlyCreatedDBObject(NewPln, True)
            Trn.Commit()
            Return NewPln
        End Using
    End Function

    ' The point inserts at the spot, with their POINT attribute text.
    Private Shared Function PointsAt(ByVal EasVal As Double, ByVal NorVal As Double) As List(Of String)
        ' Compares plan position only, since the target takes the block's own Z, with a 0.001
        ' tolerance. Any number of matches is returned, so exact-list checks also catch duplicate
        ' points.
        Dim PntLst As New List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each BlkRef As BlockReference In Db.StubObjects().OfType(Of BlockReference)()
                ' Erased inserts are skipped because erased objects may still be enumerated.
                If BlkRef.IsErased OrElse BlkRef.Position.DistanceTo(New Point3d(EasVal, NorVal, BlkRef.Position.Z)) > 0.001 Then Continue For
                For Each AtrOid As ObjectId In BlkRef.AttributeCollection
                    Dim AtrRef As AttributeReference = Trn.GetObject(AtrOid, OpenMode.ForRead)
                    If AtrRef.Tag = "POINT" Then PntLst.Add(AtrRef.TextString)
                Next
            Next
        End Using
        Return PntLst
    End Function


    ' The new point inserts (not in OldIds) as (name, position, description).
    Private Shared Function NewPoints(ByVal OldIds As HashSet(Of ObjectId)) As List(Of TorneTix.SurveyPoint)
        ' Every live insert missing from OldIds is converted, so the snapshot has to be taken just
        ' before the job runs.
        Dim PntLst As New List(Of TorneTix.SurveyPoint)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each BlkRef As BlockReference In Db.StubObjects().OfType(Of BlockReference)()
                If BlkRef.IsErased OrElse OldIds.Contains(BlkRef.ObjectId) Then Continue For
                PntLst.Add(TorneTix.Points.Block2Survey(BlkRef))
            Next
        End Using
        Return PntLst
    End Function

    ' Appends the entity to model space and returns it.
    Private Shared Function AddEnt(Of T As Entity)(ByVal NewEnt As T) As T
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt
    End Function

    ' A fresh scratch folder with the named files (name, lines) written in it.
    Private Shared Function TempFiles(ByVal ParamArray FilArr() As String) As String
        ' Arguments come as name/content pairs. Called with none, it returns an empty folder.
        Dim TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "D9B" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(TmpDir)
        For FilIdx As Integer = 0 To FilArr.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(TmpDir, FilArr(FilIdx)), FilArr(FilIdx + 1))
        Next
        ' The trailing separator lets callers append file names directly.
        Return TmpDir & IO.Path.DirectorySeparatorChar
    End Function

    ' Writes a point shape file of one point with one text field (10 wide) holding the value.
    Private Shared Sub AddShp(ByVal ShpPth As String, ByVal PntPos As Point3d, ByVal FldNam As String, ByVal FldVal As String)
        ' The calls go in order: create, define the field, write the geometry, write its record,
        ' then write the index.
        Using ShpOut As New TorneTix.ShapeFile
            ShpOut.Create(ShpPth, TorneTix.ShapeSupport.ShapeType.Point, True)
            ShpOut.AddField(FldNam, "C", 10)
            ShpOut.WritePoint(PntPos)
            ShpOut.WriteData(New Dictionary(Of String, String) From {{FldNam, FldVal}})
            ShpOut.WriteIndex()
        End Using
    End Sub

    ''' <summary>
    ''' A snapshot of every object id, compared later to find what a job added.
    ''' </summary>
    Private Shared Function AllIds() As HashSet(Of ObjectId)
        Return New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
    End Function

    <Fact>
    Public Sub PlcElevLabel_SelectedPolylineTakesItsElevationLinetype()
        ' 412.3 with 2 decimals formats as "412.30", which becomes the linetype name.
        Dim NewPln As Polyline = AddPline(412.3, New Point2d(3000, 0), New Point2d(3100, 0))
        ' Modal, as the command shows it: the dialog hidden for the pick still works and closes.
        Using Dlg As New TorneTix.PlcElevLabel
            ' ShowModalDialog blocks, so the pick and the exit are run from Shown, after the form
            ' is up. DoExit closes the form so the modal call can return.
            AddHandler Dlg.Shown, Sub()
                                      Dlg.NumDec.Text = "2"
                                      ' The handle selects the polyline, and the empty line ends
                                      ' the selection.
                                      Console.SetIn(New IO.StringReader(NewPln.Handle.ToString() & vbLf & vbLf))
                                      Dlg.SelPol.PerformClick()
                                      Dlg.DoExit.PerformClick()
                                  End Sub
            Bricscad.ApplicationServices.Application.ShowModalDialog(Dlg)
        End Using
        Assert.Equal("412.30", NewPln.Linetype)
        Dim LtpTbl As LinetypeTable = Db.LinetypeTableId.GetObject(OpenMode.ForRead)
        Assert.True(LtpTbl.Has("412.30"))
        Dim LtpRec As LinetypeTableRecord = LtpTbl("412.30").GetObject(OpenMode.ForRead)
        ' The label text is carried by the linetype's element at index 1.
        Assert.Equal("412.30", LtpRec.TextAt(1))
    End Sub

    <Fact>
    Public Sub ParLegWriter_SelectedPolylineGivesItsCourses()
        Dim BndPln As Polyline = AddPline(0, New Point2d(5000, 5000), New Point2d(5000, 5100), New Point2d(5100, 5100), New Point2d(5100, 5000))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Closing the polyline in its own transaction makes the description run as a ring of
            ' four courses.
            CType(Trn.GetObject(BndPln.ObjectId, OpenMode.ForWrite), Polyline).Closed = True
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ParLegWriter
            Dlg.Show()
            Console.SetIn(New IO.StringReader(BndPln.Handle.ToString() & vbLf & vbLf))
            Dlg.SelPln.PerformClick()
            Assert.StartsWith("Legal Description", Dlg.RtfBox.Text)
            ' Splitting on the phrase yields one more piece than there are matches: 4 courses of
            ' 100.
            Assert.Equal(4, Dlg.RtfBox.Text.Split({"a distance of 100.00 feet"}, StringSplitOptions.None).Length - 1)
            ' 10000 square feet divided by 43560 is 0.2296, shown as 0.230 acres.
            Assert.Contains("containing 10000.00 square feet or 0.230 acres", Dlg.RtfBox.Text)
            Assert.StartsWith("<b>Legal Description</b><br><br>Beginning", Dlg.RtfBox.GetHtml())
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_CoursesDrawAsPolyline()
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Using Dlg As New TorneTix.ParLegReader
            Dlg.Show()
            ' Three courses: 100 north, 50 east, 100 south, with no return course.
            Dlg.DesRaw.Text = "THENCE N 00°00'00"" E 100.00 FEET; THENCE S 90°00'00"" E 50.00 FEET; THENCE S 00°00'00"" W 100.00 FEET TO THE POINT OF BEGINNING."
            Dlg.PrcTxt.PerformClick()
            ' Row 0 is the starting point, so row 2 is the second course, its bearing packed as
            ' "S900000E".
            Assert.Equal("S900000E", Dlg.WrkGrd(0, 2).Value)
            Dlg.DrwRes.PerformClick()
        End Using
        ' Exactly one polyline is new, so the draw made a single polyline.
        Dim NewPln As Polyline = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not OldIds.Contains(p.ObjectId))
        ' Rows start at 5000 N, 10000 E; the polyline is left open.
        Assert.Equal(4, NewPln.NumberOfVertices)
        ' X is the easting: the start 10000,5000 goes north 100 and then east 50 to reach
        ' 10050,5100.
        Assert.True(NewPln.GetPoint2dAt(2).IsEqualTo(New Point2d(10050, 5100)))
        ' The final course south 100 ends at 10050,5000, not back at the start.
        Assert.True(NewPln.GetPoint2dAt(3).IsEqualTo(New Point2d(10050, 5000)))
    End Sub

    <Fact>
    Public Sub PntAddDialog_ProcessPostsPointAndAdvancesNumber()
        Using Dlg As New TorneTix.PntAddDialog
            Dlg.Show()
            Dlg.PntNum.Text = "9001" : Dlg.PntNor.Text = "7000.5" : Dlg.PntEas.Text = "3000.25"
            Dlg.PntElv.Text = "12.5" : Dlg.PntDes.Text = "IRON ROD"
            ' Process posts the point and advances the number field by one.
            Dlg.Process.PerformClick()
            Assert.Equal("9002", Dlg.PntNum.Text)
        End Using
        ' PointsAt takes easting first, so 3000.25 is the E field and 7000.5 the N field.
        Assert.Equal({"9001"}, PointsAt(3000.25, 7000.5).ToArray)
        ' The group box's "_All Points" is virtual: no such group is stored.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The stored key would be "DSPG_" followed by the group name "_All Points", hence the
            ' double underscore.
            Assert.False(CType(Db.GroupDictionaryId.GetObject(OpenMode.ForRead), DBDictionary).Contains("DSPG__All Points"))
        End Using
    End Sub

    <Fact>
    Public Sub PntAddGrid_PostsOnePointPerGridNode()
        Using Dlg As New TorneTix.PntAddGrid
            Dlg.Show()
            ' North runs 8000 to 8010 in steps of 5 and east 4000 to 4006 in steps of 3, both ends
            ' included: 3 x 3 = 9 nodes.
            Dlg.LowNor.Text = "8000" : Dlg.HghNor.Text = "8010" : Dlg.IntVer.Text = "5"
            Dlg.LowEas.Text = "4000" : Dlg.HghEas.Text = "4006" : Dlg.IntHor.Text = "3"
            Dlg.PntElv.Text = "1.0"
            Dlg.Accept.PerformClick()
        End Using
        For Each NorVal As Double In {8000, 8005, 8010}
            For Each EasVal As Double In {4000, 4003, 4006}
                ' Exactly one insert per node shows that no node was posted twice.
                Assert.Equal(1, PointsAt(EasVal, NorVal).Count)
            Next
        Next
    End Sub

    <Fact>
    Public Sub PlcIndexLayer_SplitsContoursIntoMajorAndMinor()
        ' 100 is a multiple of the major interval 20 and so is major; 90 is not, so it is minor.
        Dim MajPln As Polyline = AddPline(100.0, New Point2d(6000, 0), New Point2d(6010, 0))
        Dim MinPln As Polyline = AddPline(90.0, New Point2d(6000, 5), New Point2d(6010, 5))
        Using Dlg As New TorneTix.PlcIndexLayer
            Dlg.Show()
            Dlg.MajInt.Text = "20" : Dlg.MajLay.Text = "CONTOUR-MAJ" : Dlg.MinLay.Text = "CONTOUR-MIN"
            ' Both handles go on one line, so a single selection holds both contours.
            Console.SetIn(New IO.StringReader(MajPln.Handle.ToString() & " " & MinPln.Handle.ToString() & vbLf))
            Dlg.SelPol.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal("CONTOUR-MAJ", MajPln.Layer)
        Assert.Equal("CONTOUR-MIN", MinPln.Layer)
    End Sub

    <Fact>
    Public Sub PntAddDiff_NewPointsTakeSurfaceMinusPoint()
        ' The TIN rises from 100 at y=0 to 110 at y=100, so it reads 105 at y=50.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(20000, 0, 100), New Point3d(20100, 0, 100), New Point3d(20100, 100, 110), New Point3d(20000, 100, 110)}, "D9BDIFF")
        AddPnts("D9BDIF", New Object() {"D9B1", 20050.0, 50.0, 104.0, "SHOT"})
        Dim OldIds = AllIds()
        Using Dlg As New TorneTix.PntAddDiff
            Dlg.Show()
            Dlg.SurNam.Text = "D9BDIFF" : Dlg.GrpLst.Text = "D9BDIF" : Dlg.OptSmp.Checked = True
            Dlg.CalGrd.PerformClick()
            ' The surface's 105 minus the point's 104 gives 1.0.
            Assert.Equal(1.0, CDbl(Dlg.WrkGrd.Item("ColDif", 0).Value), 6)
            Dlg.OutPts.Checked = True
            Dlg.Accept.PerformClick()
        End Using
        ' The new point keeps the source description and takes the difference as its elevation.
        Dim NewPnt = NewPoints(OldIds).Single()
        Assert.Equal("SHOT", NewPnt.RawDescription)
        Assert.Equal(1.0, NewPnt.Elevation, 6)
    End Sub

    <Fact>
    Public Sub PntAddRadial_RingOfPointsAroundHub()
        AddPnts("", New Object() {"D9BHUB", 21000.0, 0.0, 50.0, "HUB"})
        Dim OldIds = AllIds()
        Using Dlg As New TorneTix.PntAddRadial
            Dlg.Show()
            Console.SetIn(New IO.StringReader("D9BHUB" & vbLf))
            Dlg.HubPik.PerformClick()
            ' Azimuths 0, 45 and 90 at 45-degree steps, both ends included, give 3 points at
            ' radius 10.
            Dlg.HorDis.Text = "10" : Dlg.BegAzi.Text = "0" : Dlg.EndAzi.Text = "90" : Dlg.IncAng.Text = "45"
            Dlg.OptFix.Checked = True : Dlg.PntElv.Text = "7" : Dlg.PntDes.Text = "RING"
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPts = NewPoints(OldIds)
        Assert.Equal(3, NewPts.Count)
        ' Azimuth 90 lands due east at 21010,0. OptFix uses the typed elevation 7, not the hub's
        ' 50.
        Assert.Contains(NewPts, Function(p) Math.Abs(p.Easting - 21010) < 0.001 AndAlso Math.Abs(p.Northing) < 0.001 AndAlso p.Elevation = 7)
        Assert.Contains(NewPts, Function(p) Math.Abs(p.Easting - 21000) < 0.001 AndAlso Math.Abs(p.Northing - 10) < 0.001)
    End Sub

    <Fact>
    Public Sub PntAddTraverse_AzimuthLegComputesAndPlots()
        Dim OldIds = AllIds()
        Using Dlg As New TorneTix.PntAddTraverse
            Dlg.Show()
            ' Tag, occupied, code, angle type, back, horizontal, vertical, slope, HI, HR, stored, N, E, Z.
            Dlg.WrkGrd.Rows.Add(True, "", "SP", "", "", "", "", "", "", "", "D9BTA1", "1000", "22000", "100", "", "", "", "START")
            ' Going by the column comment: azimuth angle 90, slope distance 50 with no vertical
            ' angle, HI 1.5 and HR 1.0.
            Dlg.WrkGrd.Rows.Add(True, "D9BTA1", "TR", "AZ", "", "90", "", "50", "1.5", "1.0", "D9BTA2", "", "", "", "", "", "", "LEG")
            Dlg.CalCrd.PerformClick()
            ' At azimuth 90 the whole 50 goes east: 22000 + 50.
            Assert.Equal(22050.0, CDbl(Dlg.WrkGrd.Item("RawEas", 1).Value), 6)
            ' With no vertical angle, the elevation is 100 + HI 1.5 - HR 1.0 = 100.5.
            Assert.Equal(100.5, CDbl(Dlg.WrkGrd.Item("RawElv", 1).Value), 6)
            Dlg.TabPag.SelectedTab = Dlg.TabPlt
            ' Plotting posts the computed point and draws the leg as a 3D polyline on the
            ' "Traverse" layer.
            Dlg.PltBeg.PerformClick()
        End Using
        Assert.Equal(1, PointsAt(22050, 1000).Count)
        Dim NewLin = Db.StubObjects().OfType(Of Polyline3d)().Single(Function(p) Not OldIds.Contains(p.ObjectId))
        Assert.Equal("Traverse", NewLin.Layer)
    End Sub

    ' Runs PntAddObjects on the selected objects' ends, numbering from the start by 2 at elevation 3.
    Private Shared Sub PntObj(ByVal BegNum As String, ByVal SelTxt As String)
        Using Dlg As New TorneTix.PntAddObjects
            Dlg.Show()
            Dlg.PtsAlo.Checked = True : Dlg.PrcEnd.Checked = True
            ' Numbering starts at BegNum and steps by 2, so a line's two ends get n and n+2.
            Dlg.BegNum.Text = BegNum : Dlg.IntNum.Text = "2" : Dlg.DisDis.Text = "0" : Dlg.PntElv.Text = "3" : Dlg.PntDes.Text = "END"
            Console.SetIn(New IO.StringReader(SelTxt & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub PntAddObjects_LineEndsBecomeNumberedPoints()
        Dim NewLin As New Line(New Point3d(23000, 0, 0), New Point3d(23030, 40, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
        End Using
        PntObj("95001", NewLin.Handle.ToString())
        ' The start point takes 95001 and the end point takes 95003.
        Assert.Equal({"95001"}, PointsAt(23000, 0).ToArray)
        Assert.Equal({"95003"}, PointsAt(23030, 40).ToArray)
    End Sub

    <Fact>
    Public Sub PntAddObjects_PointAmongLinesAddsOnlyLineEnds()
        Dim NewLin = AddEnt(New Line(New Point3d(23100, 0, 0), New Point3d(23130, 40, 0)))
        Dim NewPnt = AddEnt(New DBPoint(New Point3d(23150, 10, 0)))
        PntObj("95101", NewLin.Handle.ToString() & " " & NewPnt.Handle.ToString())
        ' The line ends still take 95101 and 95103, so the DBPoint did not use up a number before
        ' them.
        Assert.Equal({"95101"}, PointsAt(23100, 0).ToArray)
        Assert.Equal({"95103"}, PointsAt(23130, 40).ToArray)
    End Sub

    <Fact>
    Public Sub PntAutoDraw_GenericConnectJoinsCodedPoints()
        ' Three FNC points make the fence; the TREE point matches no rule.
        AddPnts("D9BAUTO", New Object() {"96001", 24000.0, 0.0, 10.0, "FNC"}, New Object() {"96002", 24010.0, 0.0, 11.0, "FNC"},
                  New Object() {"96003", 24010.0, 10.0, 12.0, "FNC"}, New Object() {"96004", 24000.0, 10.0, 13.0, "TREE"})
        Dim OldIds = AllIds()
        Using Dlg As New TorneTix.PntAutoDraw
            Dlg.Show()
            Dlg.OptGrp.Checked = True : Dlg.GrpLst.Text = "D9BAUTO" : Dlg.PrcMth.Text = "Generic Connect" : Dlg.DelOld.Checked = False
            ' The default rules are cleared so that only the single FNC rule below applies.
            Dlg.WrkGrd.Rows.Clear()
            Dim RowIdx As Integer = Dlg.WrkGrd.Rows.Add()
            ' Each item is "column|value", split on the bar; ColSym is left empty.
            For Each ColVal In {"ColCod|FNC", "ColSym|", "ColScl|1", "ColDrw|2DPoly", "ColCls|Close", "ColLay|D9BFENCE", "ColCol|1", "ColLtp|Continuous", "ColDes|Fence"}
                Dlg.WrkGrd(ColVal.Split("|"c)(0), RowIdx).Value = ColVal.Split("|"c)(1)
            Next
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPln = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not OldIds.Contains(p.ObjectId))
        Assert.Equal("D9BFENCE", NewPln.Layer)
        Assert.True(NewPln.Closed)
        ' Only the three FNC points become vertices, and Close joins the last back to the first.
        Assert.Equal(3, NewPln.NumberOfVertices)
        Assert.True(NewPln.GetPoint2dAt(2).IsEqualTo(New Point2d(24010, 10)))
        ' The polyline has one elevation, and it equals the first FNC point's 10.
        Assert.Equal(10.0, NewPln.Elevation)
    End Sub

    <Fact>
    Public Sub PntConvBlock_AttributedInsertBecomesPoint()
        Dim BlkRef As BlockReference
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block carries attribute definitions for PN, ELEV and DESC, and the insert fills
            ' them in below.
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, "D9BMON").GetObject(OpenMode.ForWrite)
            For Each AtrTag In {"PN", "ELEV", "DESC"}
                Dim AtrDef As New AttributeDefinition(Point3d.Origin, "", AtrTag, AtrTag, ObjectId.Null)
                BlkRec.AppendEntity(AtrDef)
                Trn.AddNewlyCreatedDBObject(AtrDef, True)
            Next
            BlkRef = New BlockReference(New Point3d(25000, 0, 0), BlkRec.ObjectId)
            TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).AppendEntity(BlkRef)
            Trn.AddNewlyCreatedDBObject(BlkRef, True)
            ' The elevation attribute holds "EL 55.5", yet the converted point reads 55.5.
            For Each AtrVal In {"PN|D9BCB1", "ELEV|EL 55.5", "DESC|MON"}
                Dim AtrRef As New AttributeReference(Point3d.Origin, AtrVal.Split("|"c)(1), AtrVal.Split("|"c)(0), ObjectId.Null)
                BlkRef.AttributeCollection.AppendAttribute(AtrRef)
                Trn.AddNewlyCreatedDBObject(AtrRef, True)
            Next
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.PntConvBlock
            Dlg.Show()
            ' BlkDel erases the source insert after it is converted.
            Dlg.BlkObt.Checked = True : Dlg.BlkDel.Checked = True
            Console.SetIn(New IO.StringReader(BlkRef.Handle.ToString() & vbLf))
            Dlg.BlkSel.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Assert.True(BlkRef.IsErased)
        Dim NewPnt = TorneTix.Points.GetAll().Single(Function(p) p.Point = "D9BCB1")
        Assert.Equal("MON", NewPnt.RawDescription)
        Assert.Equal(55.5, NewPnt.Elevation, 6)
        Assert.Equal(25000.0, NewPnt.Easting, 6)
    End Sub

    <Fact>
    Public Sub PntConvText_NodeTakesNearbyTextAsElevation()
        Dim NodPnt = AddEnt(New DBPoint(New Point3d(26000, 0, 0)))
        ' The text sits about 1.41 from the node, inside the MaxDis of 5.
        Dim NodTxt = AddEnt(New DBText() With {.Position = New Point3d(26001, 1, 0), .Height = 1, .TextString = "123.45"})
        Dim OldIds = AllIds()
        Using Dlg As New TorneTix.PntConvText
            Dlg.Show()
            Dlg.OthNod.Checked = True : Dlg.TxtEl1.Checked = True : Dlg.TxtNot.Checked = True : Dlg.MaxDis.Text = "5"
            Console.SetIn(New IO.StringReader(NodPnt.Handle.ToString() & " " & NodTxt.Handle.ToString() & vbLf))
            Dlg.GeoSel.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPnt = NewPoints(OldIds).Single()
        Assert.Equal(123.45, NewPnt.Elevation, 6)
        Assert.Equal(26000.0, NewPnt.Easting, 6)
        ' TxtNot leaves the source text in place.
        Assert.False(NodTxt.IsErased)
    End Sub

    <Fact>
    Public Sub PntFileCombine_LaterFileOverridesSamePoint()
        ' Point 2 is in both files; b.dat is read later, so its values win.
        Dim TmpDir = TempFiles("a.dat", "1,100,200,10,A1" & vbLf & "2,110,210,11,A2" & vbLf, "b.dat", "2,300,400,20,B2" & vbLf)
        Using Dlg As New TorneTix.PntFileCombine
            Dlg.Show()
            Dlg.PrcGrd.Rows.Add("a.dat", TmpDir) : Dlg.PrcGrd.Rows.Add("b.dat", TmpDir)
            Dlg.OutFil.Text = TmpDir & "all.dat"
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal({"1,100,200,10,A1", "2,300,400,20,B2"}, IO.File.ReadAllLines(TmpDir & "all.dat"))
    End Sub

    <Fact>
    Public Sub PntFileConvert_DatBecomesCsvBesideIt()
        Dim TmpDir = TempFiles("pts.dat", "7,100,200,10,IRON" & vbLf)
        Using Dlg As New TorneTix.PntFileConvert
            Dlg.Show()
            Dlg.PrcGrd.Rows.Add("pts.dat", TmpDir)
            Dlg.ExpFmt.Text = "Comma Separated Ascii (*.csv)"
            Dlg.Accept.PerformClick()
        End Using
        ' The .dat file holds easting first; the csv file writes P,N,E,Z,D.
        Assert.Equal({"7,200,100,10,IRON"}, IO.File.ReadAllLines(TmpDir & "pts.csv"))
    End Sub

    <Fact>
    Public Sub PntFileImport_PostsRenumberedPointsToGroup()
        ' AddNum adds 1000 to a numeric name (97001 becomes 98001), while "X1" stays as it is.
        ' FltElv sets every elevation to 5.
        Dim TmpDir = TempFiles("imp.dat", "97001,28000,50,10,CP" & vbLf & "X1,28010,60,11,TOP" & vbLf)
        Using Dlg As New TorneTix.PntFileImport
            Dlg.Show()
            Dlg.PrcGrd.Rows.Add("imp.dat", TmpDir)
            Dlg.GrpFil.Checked = False : Dlg.PntGrp.Text = "D9BIMP" : Dlg.MatApp.Checked = False
            Dlg.AddNum.Text = "1000" : Dlg.FltElv.Text = "5" : Dlg.ZomRes.Checked = False
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim GrpPts = TorneTix.Points.GetGroup("D9BIMP")
            Assert.Equal({"98001", "X1"}, GrpPts.Select(Function(p) p.Point).OrderBy(Function(n) n).ToArray)
            Assert.True(GrpPts.All(Function(p) p.Elevation = 5))
        End Using
        ' The .dat rows hold easting first, so 97001 lands at E 28000, N 50.
        Assert.Equal({"98001"}, PointsAt(28000, 50).ToArray)
    End Sub

    <Fact>
    Public Sub PntFileRead_CrdVttGivesEachPointItsOwnAttributes()
        ' The .vtt gives each point its own ROAD_WIDTH: 5 for point 1 and 7 for point 2.
        Dim TmpDir = TempFiles("imp.vtt", "PT_ID:1 ROAD.GIS" & vbLf & "ROAD_WIDTH,5" & vbLf & "PT_ID:2 ROAD.GIS" & vbLf & "ROAD_WIDTH,7" & vbLf)
        Dim OutLst As New List(Of TorneTix.SurveyPoint)
        For Each PntNam In {"1", "2"}
            OutLst.Add(New TorneTix.SurveyPoint With {.Point = PntNam, .Northing = 100, .Easting = 200, .Elevation = 10, .RawDescription = "CL"})
        Next
        ' The .crd is written beside the .vtt under the same base name, so reading it picks up
        ' those attributes.
        Assert.True(TorneTix.PointSupport.PntFileWrite(TmpDir & "imp.crd", OutLst))
        Dim PntLst = TorneTix.PointSupport.PntFileRead(TmpDir & "imp.crd")
        Assert.Equal({"5", "7"}, PntLst.Select(Function(p) p.Extended("VTT-ROAD|WIDTH")).ToArray)
    End Sub

    ' An .mdb whose table read fails (no database helper here) leaves no copy that makes the next
    ' read throw on copying.
    <Fact>
    Public Sub PntFileRead_FailedMdbReadDoesNotBlockTheNext()
        ' An empty file stands in as the .mdb; it is read twice, so anything the first read leaves
        ' behind would show up on the second.
        Dim TmpDir = TempFiles("pts.mdb", "")
        For Each RunIdx In {1, 2}
            Assert.IsNotType(Of IO.IOException)(Record.Exception(Sub() TorneTix.PointSupport.PntFileRead(TmpDir & "pts.mdb")))
        Next
    End Sub

    ' A .cal file written by the program reads back with its descriptions.
    <Fact>
    Public Sub PntFileWrite_CalReadsBackWithDescriptions()
        Dim TmpDir = TempFiles()
        Dim OutLst As New List(Of TorneTix.SurveyPoint) From {
            New TorneTix.SurveyPoint With {.Point = "1", .Northing = 100, .Easting = 200, .Elevation = 10, .RawDescription = "CL"},
            New TorneTix.SurveyPoint With {.Point = "2", .Northing = 110, .Easting = 210, .Elevation = 11, .RawDescription = "EP"}}
        Assert.True(TorneTix.PointSupport.PntFileWrite(TmpDir & "pts.cal", OutLst))
        Dim PntLst = TorneTix.PointSupport.PntFileRead(TmpDir & "pts.cal")
        ' Joins each point's fields in the order name, easting, northing, elevation, description.
        Assert.Equal({"1 200 100 10 CL", "2 210 110 11 EP"}, PntLst.Select(Function(p) String.Join(" ", p.Point, p.Easting, p.Northing, p.Elevation, p.RawDescription)).ToArray)
    End Sub

    ' An .xml or .kml file of points whose name and description hold "&" and "<" parses, keeping them.
    <Fact>
    Public Sub PntFileWrite_XmlAndKmlEscapeNamesAndDescriptions()
        Dim TmpDir = TempFiles()
        ' The name holds "&", and the description holds "<", a quote and "&", so the writer must
        ' escape all of them.
        Dim OutLst As New List(Of TorneTix.SurveyPoint) From {New TorneTix.SurveyPoint With {.Point = "A&1", .Northing = 45, .Easting = 9, .Elevation = 10, .RawDescription = "TREE <6"" & OAK"}}
        Assert.True(TorneTix.PointSupport.PntFileWrite(TmpDir & "pts.xml", OutLst))
        Dim XmlDoc = XDocument.Load(TmpDir & "pts.xml")
        ' The XML descendant axis returns the first Name and Description element values.
        Assert.Equal({"A&1", "TREE <6"" & OAK"}, {XmlDoc...<Name>.Value, XmlDoc...<Description>.Value})
        Assert.True(TorneTix.PointSupport.PntFileWrite(TmpDir & "pts.kml", OutLst))
        ' The first child element of the Placemark holds the point's name.
        Assert.Equal("A&1", XDocument.Load(TmpDir & "pts.kml").Descendants().Single(Function(e) e.Name.LocalName = "Placemark").Elements().First().Value)
    End Sub

    <Fact>
    Public Sub PntFileText_CommaFileSplitsIntoFields()
        Dim TmpDir = TempFiles("raw.txt", "P1,100,200,5,IRON" & vbCrLf & "P2,110,210,6,PIPE" & vbCrLf)
        Using Dlg As New TorneTix.PntFileText
            Dlg.Show()
            ' With 0 header lines, both lines are data.
            Dlg.PriFil.Text = TmpDir & "raw.txt" : Dlg.HdrIgn.Text = "0"
            Dlg.Open.PerformClick()
            ' Opening the file detects commas as the separator.
            Assert.True(Dlg.TypCom.Checked)
            ' Field numbers are 1-based and follow the file's column order.
            Dlg.PntFld.Text = "1" : Dlg.NorFld.Text = "2" : Dlg.EasFld.Text = "3" : Dlg.ElvFld.Text = "4" : Dlg.DesFld.Text = "5"
            Dlg.Process.PerformClick()
            ' The grid's blank new-entry row is left out of the count.
            Assert.Equal(2, Dlg.ResGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Assert.Equal({"P2", "110", "210", "6", "PIPE"}, Enumerable.Range(0, 5).Select(Function(c) CStr(Dlg.ResGrd.Item(c, 1).Value)).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub PntInqCompare_ListsPointsWithinRadius()
        ' C2 is offset 0.3 east and 0.4 north from C1, a 3-4-5 triangle with a plan distance of
        ' 0.5. C3 is 10 away, outside the radius of 1.0.
        AddPnts("D9BCMP", New Object() {"D9BC1", 29000.0, 0.0, 10.0, "A"}, New Object() {"D9BC2", 29000.3, 0.4, 10.5, "B"}, New Object() {"D9BC3", 29010.0, 0.0, 10.0, "C"})
        Using Dlg As New TorneTix.PntInqCompare
            Dlg.Show()
            Dlg.FndRad.Text = "1.0" : Dlg.FndLik.Text = ""
            Dlg.GrpLst.Text = "D9BCMP"
            Dlg.GenRep.PerformClick()
            Assert.Equal(2, Dlg.WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' Row 1 shows the 0.3 and 0.4 offsets, the 0.5 plan distance and the 0.5 elevation
            ' difference.
            Assert.Equal({"0.300", "0.400", "0.500", "0.500"}, {5, 6, 7, 9}.Select(Function(c) CStr(Dlg.WrkGrd.Item(c, 1).Value)).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub PntInqStakeout_ReportGivesAngleAndDistanceFromOccupy()
        ' Occupy at 30000,0, backsight due north and the stake point 100 due east.
        AddPnts("D9BSTK", New Object() {"D9BS1", 30000.0, 0.0, 10.0, "OCC"}, New Object() {"D9BS2", 30000.0, 100.0, 10.0, "BS"}, New Object() {"D9BS3", 30100.0, 0.0, 12.0, "STAKE"})
        Using Dlg As New TorneTix.PntInqStakeout
            Dlg.Show()
            Dlg.OccNam.Text = "D9BS1" : Dlg.BakNam.Text = "D9BS2" : Dlg.GrpLst.Text = "D9BSTK"
            Dlg.GenRep.PerformClick()
            ' The report HTML is read through the non-public static GetDocument of
            ' SupExtWebReport, which is given the dialog's browser control.
            Dim HtmStr As String = GetType(TorneTix.SupExtWebReport).GetMethod("GetDocument", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Dlg.WebWin})
            ' One stake row: the occupy and backsight points are left out; 90 degrees right of north.
            Dim RowLst = HtmStr.Split({"<tr>"}, StringSplitOptions.None).Where(Function(r) r.Contains("&nbsp;D9BS")).ToList
            Assert.Single(RowLst)
            Assert.Contains("D9BS3", RowLst(0))
            ' 90°00'00" as HTML entities: a right angle from the north backsight to the east
            ' stake.
            Assert.Contains("&nbsp;90&#176;00&#39;00&quot;&nbsp;", RowLst(0))
            ' The stake distance is 100 to 3 decimals.
            Assert.Contains("&nbsp;100.000&nbsp;", RowLst(0))
        End Using
    End Sub

    <Fact>
    Public Sub PntShapeRead_ShapePointsBecomeNamedPoints()
        Dim TmpDir = TempFiles()
        Using ShpOut As New TorneTix.ShapeFile
            ShpOut.Create(TmpDir & "pts.shp", TorneTix.ShapeSupport.ShapeType.Point, True)
            ' Two text fields: one holds the point name, the other the description.
            ShpOut.AddField("PNT", "C", 10) : ShpOut.AddField("DES", "C", 20)
            ShpOut.WritePoint(New Point3d(31000, 20, 7.5))
            ShpOut.WriteData(New Dictionary(Of String, String) From {{"PNT", "D9BSH1"}, {"DES", "HYDRANT"}})
            ShpOut.WriteIndex()
        End Using
        Using Dlg As New TorneTix.PntShapeRead
            Dlg.Show()
            ' As ShpSel leaves it once the file (with its .dbf) is chosen: the field lists hold the dbf fields.
            Dlg.ShpFil.Text = TmpDir & "pts.shp" : Dlg.Accept.Enabled = True
            Dlg.PntFld.Items.AddRange({"PNT", "DES"}) : Dlg.DesFld.Items.AddRange({"PNT", "DES"})
            ' Choosing fields by name ties the point name to PNT and the description to DES.
            Dlg.PntFld.Text = "PNT" : Dlg.DesFld.Text = "DES" : Dlg.GrpLst.Text = "D9BSHP"
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPnt = TorneTix.Points.GetAll().Single(Function(p) p.Point = "D9BSH1")
        Assert.Equal("HYDRANT", NewPnt.RawDescription)
        Assert.True(New Point3d(NewPnt.Easting, NewPnt.Northing, NewPnt.Elevation).IsEqualTo(New Point3d(31000, 20, 7.5)))
    End Sub

    ' A second file picked in the same dialog replaces the first one's fields; the shape's own
    ' coordinates stay the default.
    <Fact>
    Public Sub PntShapeRead_SecondFilePickedReplacesTheFields()
        Dim TmpDir = TempFiles()
        ' The two shapes have different fields and positions, so any of the first file's fields
        ' left over after the second pick would show.
        AddShp(TmpDir & "old.shp", New Point3d(31100, 0, 1), "OLD", "X")
        AddShp(TmpDir & "new.shp", New Point3d(31110, 20, 7.5), "PNT", "D9BSH2")
        Using Dlg As New TorneTix.PntShapeRead
            Dlg.Show()
            Answering("Select Shape File", TmpDir & "old.shp", Sub() Dlg.ShpSel.PerformClick())
            Answering("Select Shape File", TmpDir & "new.shp", Sub() Dlg.ShpSel.PerformClick())
            ' Only the name field is chosen, so the position, including Z 7.5, comes from the
            ' shape's own coordinates.
            Dlg.PntFld.Text = "PNT"
            Dlg.Accept.PerformClick()
        End Using
        Dim NewPnt = TorneTix.Points.GetAll().Single(Function(p) p.Point = "D9BSH2")
        Assert.True(New Point3d(NewPnt.Easting, NewPnt.Northing, NewPnt.Elevation).IsEqualTo(New Point3d(31110, 20, 7.5)))
    End Sub

End Class
