Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Pipe, point, projection, menu, map file, surface and volume jobs, run behind their licence checks.</summary>
Public Class PipePointAndSurfaceJobTests

    ''' <summary>
    ''' Parses the hex handle text as base 16 (so "1A3" becomes 419), opens that entity read-only
    ''' and returns one key from its extended data stored under the "DSMW_XDATA" name. The
    ''' transaction is never committed, which is enough for a read.
    ''' </summary>
    Private Shared Function XdtVal(ByVal EntHnd As String, ByVal XdtKey As String) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.SupExtEntity.GetExtended(Db.GetObjectId(False, New Handle(Convert.ToInt64(EntHnd, 16)), 0).GetObject(OpenMode.ForRead), "DSMW_XDATA")(XdtKey)
        End Using
    End Function

    <Fact>
    Public Sub PipConFea_DrawsTheChainAtTheTopOfThePipes()
        ' Going by how the tests index the result, the structures' handles come first, one per
        ' station, and the pipes' handles follow; here NetHnd(3) and NetHnd(4) are the two pipes.
        Dim NetHnd = AddNetwork(300, 1, 9100, 9140, 9160)
        ' Picked out of order; Top is the invert + 2 x size - wall.
        Dim NewPly = NewEnts(Of Polyline3d)(AddressOf TorneTix.PipCmdUtils.Connect, NetHnd(4) & " " & NetHnd(3), "Top").Single()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The vertices come back in station order, 9100, 9140, 9160, even though the pipes
            ' were picked last to first. X is rounded to 3 places so small floating-point drift
            ' does not break the comparison.
            Dim VtxLst = TorneTix.SupExtEntity.Points(NewPly, 0)
            Assert.Equal({9100.0, 9140.0, 9160.0}, VtxLst.Select(Function(p) Math.Round(p.X, 3)))
            ' The top drops by 1.0 at each structure, although the spans are 40 and then 20 units
            ' long.
            Assert.Equal({97.1, 96.1, 95.1}, VtxLst.Select(Function(p) Math.Round(p.Z, 6)))
        End Using
    End Sub

    <Fact>
    Public Sub PipSegPrp_SetsTheDiameterThenTheSlopeFromTheEnd()
        Dim NetHnd = AddNetwork(340, 1, 9100, 9150)
        ' The diameter is set first, so the slope step runs on the resized pipe.
        RunJob(AddressOf TorneTix.PipCmdUtils.SegmentProps, NetHnd(2), "Diameter", "0.9")
        ' The slope is held from the end: at 4 percent over the 50 units from 9100 to 9150, the
        ' fall is 2.0. The end stays at 95.0, so the beginning rises to 97.0.
        RunJob(AddressOf TorneTix.PipCmdUtils.SegmentProps, NetHnd(2), "Slope", "4", "End")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim PipInf = TorneTix.ComPipes.GetPipeInfo(Db.GetObjectId(False, New Handle(Convert.ToInt64(NetHnd(2), 16)), 0).GetObject(OpenMode.ForRead))
            Assert.Equal(0.9, PipInf.PipSiz, 6)
            Assert.Equal(95.0, PipInf.EndInv, 6)
            Assert.Equal(97.0, PipInf.BegInv, 6)
        End Using
    End Sub

    <Fact>
    Public Sub PipStrRen_NumbersTheStructuresByStation()
        Dim NetHnd = AddNetwork(380, 1, 9100, 9130, 9120, 9110)
        ' Picked: MH7 at 9100, MH8 at 9130, MH9 at 9120; by station from the first they go 9100, 9120, 9130.
        Dim OutTxt = RunJob(AddressOf TorneTix.StrCmdUtils.Rename, NetHnd(0) & " " & NetHnd(1) & " " & NetHnd(2), "Station")
        ' The summary counts only the three picked structures.
        Assert.Contains("[3] structures", OutTxt)
        ' All four names are read back through the extended data. MH10 was not picked, so it keeps
        ' its name, and the middle two swap places because renumbering follows station, not pick
        ' order.
        Assert.Equal({"MH7", "MH9", "MH8", "MH10"}, NetHnd.Take(4).Select(Function(h) XdtVal(h, "NAME")))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StrRef As BlockReference = Db.GetObjectId(False, New Handle(Convert.ToInt64(NetHnd(1), 16)), 0).GetObject(OpenMode.ForRead)
            ' The block's NAME attribute must agree with the extended data, so the rename writes
            ' to both.
            Assert.Equal("MH9", TorneTix.SupExtBlockRef.GetAttributes(StrRef)("NAME"))
        End Using
    End Sub

    <Fact>
    Public Sub PntSetNxt_NumberingGoesOnFromTheNumberSet()
        ' The Finally resets the counter even when an assertion fails, so the 96010 set here
        ' cannot carry into other tests.
        Try
            Assert.Contains("Set Number", RunJob(AddressOf TorneTix.PntCmdUtils.SetNext, "96010"))
            Assert.Equal(96010, TorneTix.Points.GetNext())
            ' Each "<Auto>" name draws from the counter in turn, giving 96010 and then 96011,
            ' which leaves 96012 as the next number.
            Dim PntIds = AddPnts("", {"<Auto>", 96500.0, 0.0, 1.0, "HJN"}, {"<Auto>", 96501.0, 0.0, 1.0, "HJN"})
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                Assert.Equal({"96010", "96011"}, PntIds.Select(Function(i) TorneTix.Points.Block2Survey(i.GetObject(OpenMode.ForRead)).Point))
            End Using
            Assert.Equal(96012, TorneTix.Points.GetNext())
            ' The two points are erased so they do not appear in the point queries of later tests.
            TorneTix.SupExtDatabase.ObjectErase(Db, PntIds)
        Finally
            TorneTix.Points.SetNext(0)
        End Try
    End Sub

    <Fact>
    Public Sub PntFilCmb_ReverseTurnsTheMergeOrderRound()
        ' A GUID in "N" form makes the folder unique on every run. The trailing separator lets
        ' file names be joined onto it with plain concatenation.
        Dim TmpDir = Path.Combine(Path.GetTempPath(), "PntFilCmb" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(TmpDir)
        File.WriteAllText(TmpDir & "a.dat", "1,100,200,10,A1" & vbLf)
        File.WriteAllText(TmpDir & "b.dat", "1,300,400,20,B1" & vbLf)
        Using Dlg As New TorneTix.PntFileCombine
            Dlg.Show()
            ' The rows go in as a then b; the reverse button must put b first.
            Dlg.PrcGrd.Rows.Add("a.dat", TmpDir) : Dlg.PrcGrd.Rows.Add("b.dat", TmpDir)
            Dlg.OrdRev.PerformClick()
            Assert.Equal("b.dat", Dlg.PrcGrd.Item(0, 0).Value)
            Dlg.OutFil.Text = TmpDir & "all.dat"
            Dlg.Accept.PerformClick()
        End Using
        ' a.dat is now read last, so its values win.
        Assert.Equal({"1,100,200,10,A1"}, File.ReadAllLines(TmpDir & "all.dat"))
    End Sub

    <Fact>
    Public Sub ComSysSelect_XmlShowsTheSystemsEntry()
        ' The file name is fixed, so any copy left by an earlier run is deleted first; the load
        ' below can then only succeed on a file written by this run.
        Dim XmlFil = Path.GetTempPath() & "tempfile.xml"
        File.Delete(XmlFil)
        Using SelDlg As New TorneTix.ComSysSelect
            ' As the picker's callers hand it the system to start on.
            SelDlg.PasVal.Text = "UTM84-33N"
            SelDlg.Show()
            ' Selects column 0 of the row whose first cell reads "UTM84-33N". First throws if the
            ' system is not listed.
            SelDlg.WrkGrd.CurrentCell = SelDlg.WrkGrd(0, SelDlg.WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "UTM84-33N").Index)
            ' The file is written, then handed to Internet Explorer, which is not here.
            Try
                SelDlg.XmlSho.PerformClick()
            Catch ex As ComponentModel.Win32Exception
            End Try
            ' Mono's grid raises SelectionChanged while it is disposed (.NET's does not): emptied first.
            SelDlg.WrkGrd.Rows.Clear()
        End Using
        Dim XmlDoc = XDocument.Load(XmlFil)
        ' Single also checks that exactly one code element was written.
        Assert.Equal("UTM84-33N", XmlDoc.Descendants("AutCod").Single().Value)
        Assert.Contains("+zone=33", XmlDoc.Descendants("PrjStr").Single().Value)
    End Sub

    ' GMCUI, run where the start has not loaded the menu (no entry assembly is seen, as in the host), then again.
    <Fact>
    Public Sub GMCUI_LoadsTheMenuOnce()
        ' A separate domain rooted at the build output, with shadow copying off, gives the menu
        ' command a start in which nothing has loaded the menu yet.
        Dim CadDom As AppDomain = AppDomain.CreateDomain("GMCUI", Nothing, New AppDomainSetup With {.ApplicationBase = HostRun.OutDir, .ShadowCopyFiles = "false"})
        ' The callback runs inside the new domain. Its result comes back only as the string left
        ' with SetData.
        CadDom.DoCallBack(AddressOf MenuInDomain)
        Assert.Equal("MapWorks", CStr(CadDom.GetData("Menus")))
        ' Unloading drops every assembly and static value loaded in the callback's domain.
        AppDomain.Unload(CadDom)
    End Sub

    Private Shared Sub MenuInDomain()
        ' Called twice: the second call must not add a second menu group.
        TorneTix.AppCommand.GMCUI()
        TorneTix.AppCommand.GMCUI()
        Dim MenNam As New List(Of String)
        ' The menu groups are read late-bound as Object, so each group's Name is resolved at run
        ' time.
        For Each MenGrp As Object In Bricscad.ApplicationServices.Application.AcadApplication.MenuGroups
            MenNam.Add(MenGrp.Name)
        Next
        ' If the group had been added twice, the joined text would read "MapWorks,MapWorks" and
        ' fail the check.
        AppDomain.CurrentDomain.SetData("Menus", String.Join(",", MenNam))
    End Sub

    <Fact>
    Public Sub MapFilExp_MifCarriesEachObjectsData()
        Dim LinHnd As New List(Of String)
        ' Each array holds flat key/value pairs: the first line gets one field, the second gets
        ' two.
        For Each XdtArr In {({"NAME", "Main St"}), ({"NAME", "B", "KIND", "Lane"})}
            ' LinHnd.Count is the loop index, so the second line sits 10 units north of the first.
            Dim NewLin As New Line(New Point3d(24400, LinHnd.Count * 10, 0), New Point3d(24420, LinHnd.Count * 10, 0))
            LinHnd.Add(AddEnt(NewLin))
            Using Trn As Transaction = Db.TransactionManager.StartTransaction()
                ' Pairs the flat array into a dictionary: for {"NAME","B","KIND","Lane"}, i=0
                ' gives NAME=B and i=1 gives KIND=Lane.
                TorneTix.SupExtEntity.SetExtended(NewLin, Enumerable.Range(0, XdtArr.Length \ 2).ToDictionary(Function(i) XdtArr(2 * i), Function(i) XdtArr(2 * i + 1)), "DSMW_XDATA")
                Trn.Commit()
            End Using
        Next
        Dim OutFil As String = Path.Combine(Path.GetTempPath(), "HJMIF" & Guid.NewGuid().ToString("N") & ".mif")
        Using Dlg As New TorneTix.MapExport
            Dlg.Show()
            Dlg.OptOth.Checked = True
            ' Both handles go on one input line, which answers the object selection that ObjSel
            ' prompts for.
            Console.SetIn(New StringReader(String.Join(" ", LinHnd) & vbLf))
            Dlg.ObjSel.PerformClick()
            Dlg.TarFil.Text = OutFil
            Dlg.Accept.PerformClick()
        End Using
        Dim MifLin = File.ReadAllLines(OutFil)
        ' The columns are the union of all keys, and each width is its longest value: "Main St" is
        ' 7 and "Lane" is 4.
        Assert.Equal({"Columns 2", "  NAME char(7)", "  KIND char(4)"}, MifLin.SkipWhile(Function(l) Not l.StartsWith("Columns")).Take(3))
        ' The .mid file sits beside the .mif under the same name. The first line has no KIND, so
        ' it writes an empty quoted field.
        Assert.Equal({"""Main St"",""""", """B"",""Lane"""}, File.ReadAllLines(Path.ChangeExtension(OutFil, ".mid")))
    End Sub

    ' Contours as SurPndSpl groups them for its report: squares of 100 at 10, 400 at 13 and 900 at 16.
    <Fact>
    Public Sub PlcVolCal_TrueVolumeTakesEachLayerAsAFrustum()
        Dim PlyIds As New List(Of ObjectId)
        ' Each tuple is (side length, elevation).
        For Each SqrSid In {(10.0, 10.0), (20.0, 13.0), (30.0, 16.0)}
            Dim SqrPly As New Polyline With {.Closed = True, .Elevation = SqrSid.Item2}
            For Each VtxPnt In {New Point2d(0, 0), New Point2d(SqrSid.Item1, 0), New Point2d(SqrSid.Item1, SqrSid.Item1), New Point2d(0, SqrSid.Item1)}
                ' Every vertex is shifted 24600 east so these squares stay clear of geometry drawn
                ' by other tests.
                SqrPly.AddVertexAt(SqrPly.NumberOfVertices, New Point2d(VtxPnt.X + 24600, VtxPnt.Y), 0, 0, 0)
            Next
            AddEnt(SqrPly) : PlyIds.Add(SqrPly.ObjectId)
        Next
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The group is stored with the "DSCG_" prefix, while the dialog below names it as just
            ' "HJVOL".
            TorneTix.SupExtGroup.AddObjectIds(TorneTix.SupExtGroup.GroupAdd("DSCG_HJVOL", ""), PlyIds.ToArray())
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.PlcVolumes With {.UseGrp = "HJVOL"}
            Dlg.Show()
            RunJob(Sub() Dlg.TbrMth.Text = "TrueVolume")
            ' Reads column 0 as the elevation, column 3 as the layer volume and column 4 as the
            ' running total; empty cells count as 0.
            Dim VolCol = Enumerable.Range(0, 3).Select(Function(r) {CDbl(Dlg.WrkGrd(0, r).Value), CDbl(If(Dlg.WrkGrd(3, r).Value, 0.0)), CDbl(If(Dlg.WrkGrd(4, r).Value, 0.0))}).ToList()
            Assert.Equal({10.0, 13.0, 16.0}, VolCol.Select(Function(v) v(0)))
            ' As a frustum, h/3 x (A1 + A2 + sqrt(A1 x A2)): from 100 to 400 over 3 gives 1 x (100
            ' + 400 + 200) = 700, and from 400 to 900 gives 400 + 900 + 600 = 1900. The lowest
            ' contour has nothing below it, so its row is 0.
            Assert.Equal({0.0, 700.0, 1900.0}, VolCol.Select(Function(v) Math.Round(v(1), 6)))
            ' The running total after the last layer is 700 + 1900.
            Assert.Equal(2600.0, VolCol(2)(2), 6)
            Dlg.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SurDisBlk_DrawsTheSurfacesPointsFacesBorderAndContours()
        ' Four corners at elevations 9 and 21 make a sloped TIN of two triangles.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(24800, 0, 9), New Point3d(24900, 0, 21), New Point3d(24900, 100, 21), New Point3d(24800, 100, 9)}, "HJSDB")
        Dim OldLin As New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0)) With {.Layer = "HJPNT"}
        ' A line already on the points layer lets the test show that PntEmp clears the layer
        ' before the new points are drawn.
        TorneTix.SupExtDatabase.LayerAdd(Db, "HJPNT", -1) : AddEnt(OldLin)
        Dim NewEnt As List(Of Entity)
        Using Dlg As New TorneTix.SurDisplayBlock
            Dlg.Show()
            Dlg.SurLst.SelectedItem = "HJSDB"
            Dlg.PntTog.Checked = True : Dlg.PntLay.Text = "HJPNT" : Dlg.PntEmp.Checked = True
            Dlg.FacTog.Checked = True : Dlg.BdrTog.Checked = True
            Dlg.MajTog.Checked = True : Dlg.MajLay.Text = "HJMAJ" : Dlg.MinTog.Checked = True
            NewEnt = Added(Of Entity)(Sub() RunJob(AddressOf Dlg.Accept.PerformClick))
        End Using
        Assert.True(OldLin.IsErased)
        ' One point for each of the four TIN vertices.
        Assert.Equal(4, NewEnt.OfType(Of DBPoint).Count(Function(p) p.Layer = "HJPNT"))
        Assert.Equal(2, NewEnt.OfType(Of Face).Count(Function(f) f.Layer = "HJSDB_TRIANGLES"))
        Assert.Single(NewEnt.OfType(Of Polyline3d).Where(Function(p) p.Layer = "HJSDB_BOUNDS"))
        ' Every fifth 2.0 interval is major: 10 and 20; 12 to 18 are minor.
        Assert.Equal({10.0, 20.0}, NewEnt.OfType(Of Polyline).Where(Function(p) p.Layer = "HJMAJ").Select(Function(p) Math.Round(p.Elevation, 6)).OrderBy(Function(z) z))
        ' Minor contours with no layer typed go on the surface name plus "_CONTMIN".
        Assert.Equal({12.0, 14.0, 16.0, 18.0}, NewEnt.OfType(Of Polyline).Where(Function(p) p.Layer = "HJSDB_CONTMIN").Select(Function(p) Math.Round(p.Elevation, 6)).OrderBy(Function(z) z))
    End Sub

    ' Answers each prompt with its function's line, worked out when the prompt asks (for objects the job makes).
    Private Class LateLines
        Inherits TextReader
        ''' <summary>
        ''' Holds functions rather than strings, so each answer is worked out only when its prompt
        ''' reads it. That lets an answer refer to an object the job has just made.
        ''' </summary>
        Private ReadOnly LinQue As Queue(Of Func(Of String))
        Public Sub New(ByVal ParamArray LinFun() As Func(Of String))
            LinQue = New Queue(Of Func(Of String))(LinFun)
        End Sub
        Public Overrides Function ReadLine() As String
            ' Returning Nothing once the queue is empty is how a TextReader reports the end of
            ' input.
            Return If(LinQue.Count > 0, LinQue.Dequeue()(), Nothing)
        End Function
    End Class

    ' Tags on a TIN: the tag at 25000,0 is set to 55, seen by the stored extents and the next job. Boundary on a grid: the node at 25200,0 rises 2.5.
    <Fact>
    Public Sub SurPntEdt_TagsOnATinAndBoundaryOnAGridAreSaved()
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(25000, 0, 50), New Point3d(25100, 0, 50), New Point3d(25100, 100, 50), New Point3d(25000, 100, 50)}, "HJPET")
        ' Picks the newest live MText at 25000,0, which is the tag the job drew for that corner.
        Dim TagHnd As Func(Of String) = Function() Db.StubObjects().OfType(Of MText).Last(Function(t) Not t.IsErased AndAlso t.Location.X = 25000 AndAlso t.Location.Y = 0).Handle.ToString()
        ' In order: choose Tags, give two window corners around 25000,0, pick the tag, enter 55,
        ' then an empty line to finish.
        Console.SetIn(New LateLines(Function() "Tags", Function() "24990,-10", Function() "25110,10", TagHnd, Function() "55", Function() ""))
        Answering("Select Surface", "HJPET", AddressOf TorneTix.SurCmdUtils.PointEdit)
        Assert.DoesNotContain(Db.StubObjects().OfType(Of MText), Function(t) Not t.IsErased AndAlso t.Location.X = 25000 AndAlso t.Location.Y = 0)
        Dim AscPth = Path.Combine(Path.GetTempPath(), "HJPEG.asc")
        ' A 2 x 2 ASCII grid with cell size 10 at 25200,0. Rows run top first, so "1 2" is the
        ' south row and the node at 25200,0 holds 1.
        File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 25200" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Surfaces.Import(AscPth)
            Trn.Commit()
        End Using
        ' A 10 by 10 square centred on 25200,0, so only that grid node lies inside it.
        Dim BndPly As Polyline = ClosedPln(New Point2d(25195, -5), New Point2d(25205, -5), New Point2d(25205, 5), New Point2d(25195, 5))
        Dim BndHnd = AddEnt(BndPly)
        Answering("Select Surface", "HJPEG", Sub() RunJob(AddressOf TorneTix.SurCmdUtils.PointEdit, "Boundary", BndHnd, "Relative", "2.5"))
        ' A boundary on the TIN raises its corner 25100,100 to 60.
        BndPly.TransformBy(Matrix3d.Displacement(New Vector3d(-100, 100, 0)))
        ' BndPly is already in the drawing, so a clone is added for the second boundary, which now
        ' surrounds 25100,100.
        Answering("Select Surface", "HJPET", Sub() RunJob(AddressOf TorneTix.SurCmdUtils.PointEdit, "Boundary", AddEnt(BndPly.Clone()), "Absolute", "60"))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim SurTin As New TorneTix.TinSurface
            SurTin.LoadTin(TorneTix.Surfaces.KeyName("HJPET"), False)
            ' Sorted by Y then X: 25000,0 holds 55, 25100,0 holds 50, 25000,100 holds 50 and
            ' 25100,100 holds 60.
            Assert.Equal({55.0, 50.0, 50.0, 60.0}, SurTin.Points.OrderBy(Function(p) p.Y).ThenBy(Function(p) p.X).Select(Function(p) p.Z))
            Assert.Equal("60.00", SurTin.StatDict(False)("MaxElevation"))
            Assert.Equal(55.0, TorneTix.Surfaces.ElevAtPoint(New Point3d(25000, 0, 0), "HJPET"), 6)
            Dim SurGrd As New TorneTix.GridSurface
            SurGrd.LoadGrid(TorneTix.Surfaces.KeyName("HJPEG"))
            ' Relative 2.5 raises the node from 1 to 3.5. The node at 25210,0 lies outside the
            ' boundary and keeps its 2.
            Assert.Equal(3.5, SurGrd.ElevationAt(New Point3d(25200, 0, 0)), 6)
            Assert.Equal(2.0, SurGrd.ElevationAt(New Point3d(25210, 0, 0)), 6)
        End Using
    End Sub

    ' A grid asked for after a TIN over the same ground answers itself, not the TIN.
    <Fact>
    Public Sub Surfaces_ElevAtPointOnAGridAfterATin()
        ' The TIN and the grid both cover 26000,0: the TIN reads 50 there and the grid's
        ' south-west node reads 1.
        TorneTix.Surfaces.QuickMakeTin(New List(Of Point3d) From {New Point3d(26000, 0, 50), New Point3d(26100, 0, 50), New Point3d(26100, 100, 50), New Point3d(26000, 100, 50)}, "HJEAT")
        Dim AscPth = Path.Combine(Path.GetTempPath(), "HJEAG.asc")
        File.WriteAllText(AscPth, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 26000" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.Surfaces.Import(AscPth)
            Assert.Equal(50.0, TorneTix.Surfaces.ElevAtPoint(New Point3d(26000, 0, 0), "HJEAT"), 6)
            Assert.Equal(1.0, TorneTix.Surfaces.ElevAtPoint(New Point3d(26000, 0, 0), "HJEAG"), 6)
            Trn.Commit()
        End Using
    End Sub

End Class
