Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.ClipEngine

''' <summary>The surface dialogs and the clip engine, run as a licensed user reaches them.</summary>
Public Class SurfaceDialogTests

    ' Adds points to model space and returns the selection answer: their handles on one line.
    Private Shared Function AddPoints(ParamArray PntLst() As Point3d) As String
        Dim HndLst As New List(Of String)
        ' All the points go into model space in one transaction, and none of them is kept until
        ' the Commit below.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            For Each Pnt As Point3d In PntLst
                Dim NewPnt As New DBPoint(Pnt)
                MdlSpc.AppendEntity(NewPnt)
                Trn.AddNewlyCreatedDBObject(NewPnt, True)
                ' The handle is read after the point has been appended and registered with the
                ' transaction, so the point already belongs to the drawing. The handles keep the
                ' order of the points given.
                HndLst.Add(NewPnt.Handle.ToString())
            Next
            Trn.Commit()
        End Using
        ' The handles are joined by spaces and end in a line feed, so a caller can queue the whole
        ' selection as one line of console input. For example, three points give "h1 h2 h3"
        ' followed by vbLf.
        Return String.Join(" ", HndLst) & vbLf
    End Function

    ' Adds entities to model space on layer LayNam (made if new) and returns the selection
    ' answer: their handles on one line.
    Private Shared Function AddEnts(ByVal LayNam As String, ParamArray EntLst() As Entity) As String
        Dim HndLst As New List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The layer is added inside the same transaction as the entities, with colour 7, so
            ' the layer name assigned below refers to a layer this call has already made sure of.
            TorneTix.SupExtDatabase.LayerAdd(Db, LayNam, 7)
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            For Each NewEnt As Entity In EntLst
                ' Every entity takes LayNam before it is appended. Dialogs that pick their source
                ' by layer, such as the volume and per-layer grid runs, rely on this.
                NewEnt.Layer = LayNam
                MdlSpc.AppendEntity(NewEnt)
                Trn.AddNewlyCreatedDBObject(NewEnt, True)
                HndLst.Add(NewEnt.Handle.ToString())
            Next
            Trn.Commit()
        End Using
        ' The answer has the same shape as the one from AddPoints: handles in the order of EntLst,
        ' separated by spaces and ending in a line feed.
        Return String.Join(" ", HndLst) & vbLf
    End Function

    ' A square of 4 points from (OrgX, OrgY), side 10, elevations Z0..Z3.
    Private Shared Function Square(ByVal OrgX As Double, ByVal OrgY As Double, ParamArray ElvLst() As Double) As Entity()
        ' Corners run counterclockwise from the origin: south-west, south-east, north-east,
        ' north-west. ElvLst(0..3) are applied in that order, and fewer than four values throw.
        ' For example, Square(10000, 10000, 1, 9, 9, 1) puts 1 on the west edge and 9 on the east
        ' edge, a plane rising 0.8 per unit eastward.
        Return {New DBPoint(New Point3d(OrgX, OrgY, ElvLst(0))), New DBPoint(New Point3d(OrgX + 10, OrgY, ElvLst(1))),
                New DBPoint(New Point3d(OrgX + 10, OrgY + 10, ElvLst(2))), New DBPoint(New Point3d(OrgX, OrgY + 10, ElvLst(3)))}
    End Function

    Private Shared Function Tri3d(ByVal PntA As Point3d, ByVal PntB As Point3d, ByVal PntC As Point3d) As Face
        ' Repeating the third corner as the fourth makes the Face a triangle. The four True flags
        ' set edge visibility for all its edges.
        Return New Face(PntA, PntB, PntC, PntC, True, True, True, True)
    End Function

    <Fact>
    Public Sub SurGridRecon_WritesPointsOnGridNodes()
        ' The output file sits in the temp folder under a fixed name, and any copy from an earlier
        ' run is removed first. That way the read-back below can only find what this run wrote.
        Dim TarFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "SurfaceDialogRecon.asc")
        If IO.File.Exists(TarFil) Then IO.File.Delete(TarFil)
        ' The four corner points of a 10 by 10 square at 5000,5000 carry Z 1 to 4. The 2 by 2 grid
        ' of 10-unit cells set below puts a node exactly on each of them.
        Dim SelTxt As String = AddPoints(New Point3d(5000, 5000, 1), New Point3d(5010, 5000, 2), New Point3d(5000, 5010, 3), New Point3d(5010, 5010, 4))
        Using Dlg As New TorneTix.SurGridRecon
            Dlg.Show()
            ' IgnZer is cleared so that the run does not depend on it.
            Dlg.IgnZer.Checked = False
            ' The handle line is queued as console input before ObjSel is clicked, because the
            ' click is the step that asks for the selection.
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.ObjSel.PerformClick()
            Dlg.CelWid.Value = 10 : Dlg.CelHgt.Value = 10
            Dlg.NumRow.Text = "2" : Dlg.NumCol.Text = "2"
            Dlg.TarFil.Text = TarFil
            ' Accept writes the grid to TarFil. The Using block then disposes the form before the
            ' file is read.
            Dlg.Accept.PerformClick()
        End Using
        Dim GrdHdr As New TorneTix.GridSupport.GridHeader
        Dim GrdDat(,) As Double = Nothing
        ' ReadGridFile fills the header and the data by reference. Row 0 is the southern row and
        ' the second index runs eastward. So (0,0) is the node at 5000,5000 with Z 1, and (1,1) is
        ' the node at 5010,5010 with Z 4.
        Assert.True(TorneTix.ComSurFileIO.ReadGridFile(TarFil, GrdHdr, GrdDat, False))
        Assert.Equal(1.0, GrdDat(0, 0), 6)
        Assert.Equal(4.0, GrdDat(1, 1), 6)
    End Sub

    ' The union that SurCmdUtils and SurLidarUtils use for surface outlines: two triangles of a
    ' square merge into one outline of the square.
    <Fact>
    Public Sub Clipper_UnionOfTrianglesGivesOneOutline()
        ' The two triangles share the diagonal from 0,0 to 100,100 and do not overlap, so even-odd
        ' and non-zero filling would give the same union here.
        Dim CliEng As New Clipper(0)
        CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(100, 0), New IntPoint(100, 100)}, PolyType.ptSubject, True)
        CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(100, 100), New IntPoint(0, 100)}, PolyType.ptSubject, True)
        Dim SolLst As New List(Of List(Of IntPoint))
        Assert.True(CliEng.Execute(ClipType.ctUnion, SolLst, PolyFillType.pftEvenOdd))
        Assert.Single(SolLst)
        ' The four vertices are the square's corners. The shared diagonal leaves no vertex of its
        ' own in the outline.
        Assert.Equal(4, SolLst(0).Count)
    End Sub

    ' A triangle too short to close is refused and leaves no result.
    <Fact>
    Public Sub Clipper_OpenTwoPointPathIsNotAClosedSubject()
        Dim CliEng As New Clipper
        ' AddPath returns False for a closed subject with only two vertices, so the engine holds
        ' no paths.
        Assert.False(CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(10, 0)}, PolyType.ptSubject, True))
        ' The solution list starts with one empty path. Assert.Empty below then shows that Execute
        ' clears the list it is given, rather than only appending to it.
        Dim SolLst As New List(Of List(Of IntPoint)) From {New List(Of IntPoint)}
        Assert.True(CliEng.Execute(ClipType.ctUnion, SolLst, PolyFillType.pftNonZero))
        Assert.Empty(SolLst)
    End Sub

    <Fact>
    Public Sub SurTinCreate_EmbedsTinOfTwoTriangles()
        ' The four points form a square with Z 1, 2, 3 and 4. Any triangulation of four corners of
        ' a convex square gives two triangles.
        Dim SelTxt As String = AddEnts("D9D-TINMAK", Square(6000, 6000, 1, 2, 3, 4))
        Using Dlg As New TorneTix.SurTinCreate
            Dlg.Show()
            Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.SrcSel.PerformClick()
            ' StoEmb stores the TIN in the drawing under EmbNam. That name is the key GetStatDict
            ' reads below.
            Dlg.StoEmb.Checked = True
            Dlg.EmbNam.Text = "D9DTINMAK"
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' GetStatDict is read inside a transaction, and its values are text, so the counts are
            ' compared as strings.
            Dim StaDic = TorneTix.Surfaces.GetStatDict("D9DTINMAK")
            Assert.Equal("4", StaDic("NumberOfPoints"))
            Assert.Equal("2", StaDic("NumberOfTriangles"))
        End Using
    End Sub

    <Fact>
    Public Sub SurVolumes_FillOfOneUnitOverTenByTen()
        ' The base and comparison squares lie on the same 10 by 10 footprint, one at Z 0 and one
        ' at Z 1. The only difference is a uniform depth of 1.
        AddEnts("D9D-VOLBAS", Square(7000, 7000, 0, 0, 0, 0))
        AddEnts("D9D-VOLCMP", Square(7000, 7000, 1, 1, 1, 1))
        Using Dlg As New TorneTix.SurVolumes
            Dlg.Show()
            Dlg.IgnZer.Checked = False
            ' The layers were added before the form was built, so they appear in the checked
            ' lists. A missing name would make IndexOf return -1, and SetItemChecked would throw.
            Dlg.BasLay.SetItemChecked(Dlg.BasLay.Items.IndexOf("D9D-VOLBAS"), True)
            Dlg.CmpLay.SetItemChecked(Dlg.CmpLay.Items.IndexOf("D9D-VOLCMP"), True)
            Dlg.CalVol.PerformClick()
            ' The result grid has four rows. Row 0 of column 1 reads 0, and row 1 reads 100 = 10 ×
            ' 10 × 1.
            Assert.Equal(4, Dlg.ResGrd.RowCount)
            Assert.Equal(0.0, CDbl(Dlg.ResGrd.Item(1, 0).Value), 3)
            Assert.Equal(100.0, CDbl(Dlg.ResGrd.Item(1, 1).Value), 3)
        End Using
    End Sub

    <Fact>
    Public Sub SurConvert_GridToCsvKeepsNodeValues()
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "SurfaceDialogCnv.asc")
        Dim TarFil As String = IO.Path.ChangeExtension(SrcFil, ".csv")
        ' This is an ASCII grid with 2 columns and 2 rows, lower-left corner at 100,200, and
        ' 5-unit cells. Its first data line is the northern row, so 3 and 4 lie at Y 205 and 1 and
        ' 2 at Y 200. The CSV below must therefore give 100,200,1 for the south-west node and
        ' 105,205,4 for the north-east node.
        IO.File.WriteAllText(SrcFil, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 100" & vbLf & "yllcorner 200" & vbLf &
                             "cellsize 5" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        If IO.File.Exists(TarFil) Then IO.File.Delete(TarFil)
        Using Dlg As New TorneTix.SurConvert
            Dlg.Show()
            Dlg.TarCsv.Checked = True
            Dlg.SrcFil.Text = SrcFil : Dlg.TarFil.Text = TarFil
            Dlg.Accept.PerformClick()
        End Using
        Dim LinLst As String() = IO.File.ReadAllLines(TarFil)
        ' Four lines for four nodes: the CSV carries no header line and no blank lines.
        Assert.Equal(4, LinLst.Length)
        ' Spaces are stripped before comparing, so either "100,200,1" or "100, 200, 1" matches.
        Assert.Contains(LinLst, Function(l) l.Replace(" ", "") = "100,200,1")
        Assert.Contains(LinLst, Function(l) l.Replace(" ", "") = "105,205,4")
    End Sub

    ' The Multiple tab converts a listed grid to points, written under its own name in the chosen
    ' output folder; so too to a format of a two-letter extension.
    <Fact>
    Public Sub SurConvert_MultipleGridToCsvInOutputFolder()
        ' The source goes into the test folder, cleared by TmpFil. The MulOut subfolder is created
        ' beside it, or reused if it already exists.
        Dim SrcFil As String = TmpFil("SurfaceDialogMul.asc"), OutDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(SrcFil), "MulOut")).FullName
        IO.File.WriteAllText(SrcFil, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 100" & vbLf & "yllcorner 200" & vbLf &
                             "cellsize 5" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        ' Both expected outputs keep the source's base name in the output folder. Only the
        ' extension changes with the format.
        Dim TarFil As String = IO.Path.Combine(OutDir, "SurfaceDialogMul.csv"), BtFil As String = IO.Path.ChangeExtension(TarFil, ".bt")
        If IO.File.Exists(TarFil) Then IO.File.Delete(TarFil)
        If IO.File.Exists(BtFil) Then IO.File.Delete(BtFil)
        ' The same grid is converted once per format, each time with a fresh form, so the second
        ' run does not see the first run's settings.
        For Each ExpFmt As String In {"Comma Separated Values X,Y,Z (*.csv)", "VTP Binary Terrain (*.bt)"}
            Using Dlg As New TorneTix.SurConvert
                Dlg.Show()
                ' The tab is selected by its key, CnvMul. The file row and output folder below
                ' belong to that tab.
                Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("CnvMul")
                ' The row gives the file name and its folder separately, and the folder ends with
                ' a "/" separator.
                Dlg.MulGrd.Rows.Add("SurfaceDialogMul.asc", IO.Path.GetDirectoryName(SrcFil) & "/")
                Dlg.OutFol.Text = OutDir : Dlg.ExpFmt.Text = ExpFmt
                Dlg.Accept.PerformClick()
            End Using
        Next
        ' The CSV must hold the north-east node, worked as for the single conversion above: X 100
        ' + 5, Y 200 + 5, value 4.
        Assert.Contains(IO.File.ReadAllLines(TarFil), Function(l) l.Replace(" ", "") = "105,205,4")
        ' A two-letter extension (VTP .bt) names the file whole.
        Assert.True(IO.File.Exists(BtFil))
    End Sub

    ' Runs SurTinRecon on the selection, its TIN stored as the surface SurNam.
    Private Shared Sub RecRun(ByVal SelTxt As String, ByVal SurNam As String)
        Using Dlg As New TorneTix.SurTinRecon
            Dlg.Show()
            ' The selection is queued before ObjSel is clicked. OutSur and SurNam then route the
            ' result to a stored surface instead of a file.
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.ObjSel.PerformClick()
            Dlg.OutSur.Checked = True
            Dlg.SurNam.Text = SurNam
            Dlg.Accept.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub SurTinRecon_FacesBecomeSurfaceOfFourPoints()
        ' Two faces share the corners 8000,8000 and 8010,8010. The shared corners are counted
        ' once, giving 4 points and 2 triangles.
        Dim SelTxt As String = AddEnts("D9D-RECON", Tri3d(New Point3d(8000, 8000, 1), New Point3d(8010, 8000, 2), New Point3d(8010, 8010, 3)),
                                       Tri3d(New Point3d(8000, 8000, 1), New Point3d(8010, 8010, 3), New Point3d(8000, 8010, 4)))
        RecRun(SelTxt, "D9DRECON")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StaDic = TorneTix.Surfaces.GetStatDict("D9DRECON")
            Assert.Equal("4", StaDic("NumberOfPoints"))
            Assert.Equal("2", StaDic("NumberOfTriangles"))
        End Using
    End Sub

    ' A 3D polyline selected after the faces adds no triangle of its own.
    <Fact>
    Public Sub SurTinRecon_PolylineAfterFacesAddsNoTriangle()
        ' The third entity is a two-vertex 3D polyline lying on the first face's southern edge. It
        ' is selected after the faces.
        Dim SelTxt As String = AddEnts("D9D-RECON", Tri3d(New Point3d(8200, 8200, 1), New Point3d(8210, 8200, 2), New Point3d(8210, 8210, 3)),
                                       Tri3d(New Point3d(8200, 8200, 1), New Point3d(8210, 8210, 3), New Point3d(8200, 8210, 4)),
                                       New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(8200, 8200, 1), New Point3d(8210, 8200, 2)}), False))
        RecRun(SelTxt, "D9DRECPLN")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The triangle count stays at the two from the faces.
            Assert.Equal("2", TorneTix.Surfaces.GetStatDict("D9DRECPLN")("NumberOfTriangles"))
        End Using
    End Sub

    ' FaceCmds Boundaries unites the faces' regions (Region.BooleanOperation) into one outline.
    <Fact>
    Public Sub SurCmdUtils_FaceBoundariesDissolveIntoOneOutline()
        ' Both faces lie at Z 0 and together cover the 10 by 10 square at 9000,9000.
        Dim SelTxt As String = AddEnts("D9D-FACBND", Tri3d(New Point3d(9000, 9000, 0), New Point3d(9010, 9000, 0), New Point3d(9010, 9010, 0)),
                                       Tri3d(New Point3d(9000, 9000, 0), New Point3d(9010, 9010, 0), New Point3d(9000, 9010, 0)))
        ' The keyword and the selection are queued as two lines, in the order FaceCmds asks for
        ' them.
        Console.SetIn(New IO.StringReader("Boundaries" & vbLf & SelTxt))
        TorneTix.SurCmdUtils.FaceCmds()
        ' Only unerased polylines whose first vertex lies between X 9000 and 9010 are counted.
        ' This keeps out outlines that other tests leave elsewhere in the same drawing.
        Dim OutLst = Db.StubObjects().OfType(Of Polyline)().Where(Function(p) Not p.IsErased AndAlso p.NumberOfVertices > 0 AndAlso p.GetPoint2dAt(0).X >= 9000 AndAlso p.GetPoint2dAt(0).X <= 9010).ToList()
        Assert.Single(OutLst)
        ' Area 100 and four vertices mean the two triangles' outlines have merged into the square.
        ' Two separate outlines would each enclose only 50.
        Assert.Equal(100.0, OutLst(0).Area, 6)
        Assert.Equal(4, OutLst(0).NumberOfVertices)
    End Sub

    ' FaceCmds Edges On, then Off: every face of the drawing shows, then hides its edges, and is
    ' reported changed each time (as the host prints it).
    <Fact>
    Public Sub SurCmdUtils_FaceEdgesOnAndOffChangeEveryFace()
        ' All four edge flags start False, so the first pass must turn every edge on. The third
        ' corner is repeated as the fourth.
        Dim FacEnt As New Face(New Point3d(9100, 9000, 0), New Point3d(9110, 9000, 0), New Point3d(9110, 9010, 0), New Point3d(9110, 9010, 0), False, False, False, False)
        Dim SelTxt As String = AddEnts("D9D-FACEDG", FacEnt)
        ' The first pass asks for On and the second for Off. Each pass checks the state the pass
        ' before it left.
        For Each EdgVis In {True, False}
            Dim ModLst As New List(Of DBObject)
            ' The handler collects every object the drawing reports as modified during the run.
            Dim ModHnd As ObjectEventHandler = Sub(s, e) ModLst.Add(e.DBObject)
            AddHandler Db.ObjectModified, ModHnd
            Try
                ' The keywords are given in mixed case, so the run must accept them regardless of
                ' case. The trailing line feed is trimmed from the selection because each answer
                ' is passed separately.
                RunJob(AddressOf TorneTix.SurCmdUtils.FaceCmds, "edGes", SelTxt.TrimEnd(), If(EdgVis, "oN", "Off"))
            Finally
                ' The handler is removed in Finally, so a failed run does not leave it attached
                ' for the next pass or for later tests.
                RemoveHandler Db.ObjectModified, ModHnd
            End Try
            Assert.Contains(FacEnt, ModLst)
            ' All four edge indices, 0 to 3, must match the pass's setting, including the edge
            ' back to the repeated corner.
            Assert.All({0, 1, 2, 3}, Sub(i) Assert.Equal(EdgVis, FacEnt.IsEdgeVisibleAt(CShort(i))))
        Next
    End Sub

    ' Builds a TIN of one square (side SidLen from OrgX, OrgY; corner elevations Z0..Z3) in the
    ' drawing through the TIN dialog, named SurNam.
    Private Shared Sub MakeTin(ByVal SurNam As String, ByVal OrgX As Double, ByVal OrgY As Double, ByVal SidLen As Double, ParamArray ElvLst() As Double)
        ' The corners follow Square's order, but the side length is SidLen, so callers can build
        ' TINs of 10 or 100 units.
        Dim SelTxt As String = AddEnts("D9D-TINSRC", New DBPoint(New Point3d(OrgX, OrgY, ElvLst(0))), New DBPoint(New Point3d(OrgX + SidLen, OrgY, ElvLst(1))),
                                       New DBPoint(New Point3d(OrgX + SidLen, OrgY + SidLen, ElvLst(2))), New DBPoint(New Point3d(OrgX, OrgY + SidLen, ElvLst(3))))
        Using Dlg As New TorneTix.SurTinCreate
            Dlg.Show()
            ' These three boxes are cleared exactly as in the single TIN test, so every surface
            ' built here comes from its four points alone.
            Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.SrcSel.PerformClick()
            ' The surface is stored in the drawing under SurNam. The later dialogs select it by
            ' that name.
            Dlg.StoEmb.Checked = True : Dlg.EmbNam.Text = SurNam
            Dlg.Accept.PerformClick()
        End Using
    End Sub

    ' Defines a block (if new) holding attribute definitions of the tags given.
    Private Shared Sub DefBlock(ByVal BlkNam As String, ParamArray TagArr() As String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block table is opened for write because a new record may be added to it.
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            ' Because of the Has check, a second call with the same name adds nothing, and
            ' attribute tags are never duplicated.
            If Not BlkTbl.Has(BlkNam) Then
                Dim BlkRec As New BlockTableRecord With {.Name = BlkNam}
                BlkTbl.Add(BlkRec) : Trn.AddNewlyCreatedDBObject(BlkRec, True)
                For Each AtrTag In TagArr
                    ' Each definition sits at the origin with empty default text, using its tag as
                    ' the prompt as well.
                    Dim AtrDef As New AttributeDefinition(Point3d.Origin, "", AtrTag, AtrTag, ObjectId.Null)
                    BlkRec.AppendEntity(AtrDef) : Trn.AddNewlyCreatedDBObject(AtrDef, True)
                Next
            End If
            ' Commit runs even when the block already existed. Nothing was changed in that case.
            Trn.Commit()
        End Using
    End Sub

    Private Shared Function TmpFil(ByVal FilNam As String) As String
        ' A folder of its own keeps the file dialogs' listing short.
        Dim FilPth As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "TorneTixSurfaceDialog")).FullName, FilNam)
        ' An old file of the same name is deleted. Any file found after a run is therefore that
        ' run's output.
        If IO.File.Exists(FilPth) Then IO.File.Delete(FilPth)
        Return FilPth
    End Function

    ' A plane rising from 1 to 9 eastward over 10 units gives one contour, level 5, on the minor
    ' layer, at its middle.
    <Fact>
    Public Sub SurContour_TriangulationGivesLevelFiveAtTheMiddle()
        ' The square has Z 1 on its west edge and Z 9 on its east edge. Z = 1 + 0.8 × (X − 10000),
        ' so Z 5 falls at X = 10005.
        Dim SelTxt As String = AddEnts("D9D-CONSRC", Square(10000, 10000, 1, 9, 9, 1))
        Using Dlg As New TorneTix.SurContour
            Dlg.Show()
            Dlg.SrcDwg.Checked = True : Dlg.ConTri.Checked = True
            Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Dlg.TinDrw.Checked = False : Dlg.DelOld.Checked = False : Dlg.LabMaj.Checked = False : Dlg.LabMin.Checked = False
            ' With an interval of 5, the only multiple of 5 between 1 and 9 is 5. Exactly one
            ' contour is expected, on the minor layer.
            Dlg.LayMaj.Text = "D9D-CMAJ" : Dlg.LayMin.Text = "D9D-CMIN" : Dlg.ConInt.Text = "5"
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.SelPik.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        ' Single fails if the minor layer holds no polyline or more than one.
        Dim ConPln As Polyline = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not p.IsErased AndAlso p.Layer = "D9D-CMIN")
        Assert.Equal(5.0, ConPln.Elevation, 6)
        ' Every vertex sits at X 10005. Along with length 10, this means the contour runs the full
        ' south-to-north height of the square.
        Assert.All(Enumerable.Range(0, ConPln.NumberOfVertices), Sub(i) Assert.Equal(10005.0, ConPln.GetPoint2dAt(i).X, 6))
        Assert.Equal(10.0, ConPln.Length, 6)
        Assert.DoesNotContain(Db.StubObjects().OfType(Of Polyline)(), Function(p) Not p.IsErased AndAlso p.Layer = "D9D-CMAJ")
    End Sub

    ' The form is a frame only: OK stays disabled (nothing enables it), Cancel closes it,
    ' draws nothing and keeps the splitter width.
    <Fact>
    Public Sub SurDisplayBlock_CancelClosesAndSavesSplitter()
        ' The object count is taken before the form opens, so any entity the form draws would show
        ' as a difference.
        Dim ObjCnt As Integer = Db.StubObjects().Count()
        Using Dlg As New TorneTix.SurDisplayBlock
            Dlg.Show()
            ' The splitter is moved before Cancel, so the value read back from the registry can
            ' only have come from this form.
            Dlg.SplCon.SplitterDistance = 123
            Assert.False(Dlg.Accept.Enabled)
            Dlg.Cancel.PerformClick()
            Assert.False(Dlg.Visible)
        End Using
        Assert.Equal(ObjCnt, Db.StubObjects().Count())
        ' The width is read from the MapWorks section SurDisBlk under SplCon. The default of 0
        ' would show if nothing had been written.
        Assert.Equal(123, TorneTix.SupExtRegistry.RegGetValue("MapWorks", "SurDisBlk", "SplCon", 0))
    End Sub

    <Fact>
    Public Sub SurFileExport_TinGoesToMapWorksTinFile()
        ' The square's corners carry Z 1 to 4, so the exported header's highest elevation is 4.
        MakeTin("D9DEXP", 11000, 11000, 10, 1, 2, 3, 4)
        Dim FolPth As String = IO.Path.Combine(IO.Path.GetTempPath(), "SurfaceDialogExp")
        IO.Directory.CreateDirectory(FolPth)
        ' Every export is named after the surface, D9DEXP, in this folder. Only the extension
        ' changes between formats.
        Dim TinFil As String = IO.Path.Combine(FolPth, "D9DEXP.mst")
        ' Each format is written by the dialog into a file of its own extension (an old one deleted first).
        Dim ExpTin As Action(Of String, String) = Sub(FmtNam, FilExt)
                                                      ' The file for this extension is deleted first. An
                                                      ' existence check after the export then proves this
                                                      ' run wrote it.
                                                      If IO.File.Exists(IO.Path.ChangeExtension(TinFil, FilExt)) Then IO.File.Delete(IO.Path.ChangeExtension(TinFil, FilExt))
                                                      Using Dlg As New TorneTix.SurFileExport
                                                          Dlg.Show()
                                                          Dlg.FolNam.Text = FolPth
                                                          ' The TIN list and format list are selected by item
                                                          ' text, so the text must match an entry exactly.
                                                          Dlg.TinLst.SelectedItem = "D9DEXP"
                                                          Dlg.TinFmt.SelectedItem = FmtNam
                                                          Dlg.Accept.PerformClick()
                                                      End Using
                                                  End Sub
        ExpTin("MapWorks Surface Tin (*.mst)", ".mst")
        Dim TinHed As TorneTix.TinSupport.OldHeader
        Dim TinEdg() As TorneTix.TinSupport.TinEdge = Nothing, TinTri() As TorneTix.TinSupport.TinTriangle = Nothing, TinPts() As Point3d = Nothing
        ' The .mst export must read back with the four square points and two triangles.
        Assert.True(TorneTix.ComSurFileIO.ReadTinFile(TinFil, TinHed, TinEdg, TinTri, TinPts, False))
        Assert.Equal(4, TinPts.Length)
        Assert.Equal(2, TinTri.Length)
        Assert.Equal(4.0, TinHed.ElvMax, 6)
        ' A two-letter extension (GoCAD .ts) names the file whole.
        ExpTin("GoCAD Tsurf Format (*.ts)", ".ts")
        ' ChangeExtension keeps the base name, so D9DEXP.mst becomes D9DEXP.ts.
        Assert.True(IO.File.Exists(IO.Path.ChangeExtension(TinFil, ".ts")))
        ' An UnGenTin file reads back with its points and triangles.
        ExpTin("ESRI ArcInfo UnGenTin (*.net)", ".net")
        Assert.True(TorneTix.ComSurFileIO.ReadTinFile(IO.Path.ChangeExtension(TinFil, ".net"), TinHed, TinEdg, TinTri, TinPts, False))
        ' The two counts are compared as one array, point count first.
        Assert.Equal({4, 2}, {TinPts.Length, TinTri.Length})
        ' Comma separated values, an export format only, are written too.
        ExpTin("Comma Separated Values (*.csv)", ".csv")
        Assert.True(IO.File.Exists(IO.Path.ChangeExtension(TinFil, ".csv")))
    End Sub

    ' An ITF file of the older TIN01 signature (no extents block) reads its points and
    ' triangles, its extents taken from the points.
    <Fact>
    Public Sub ReadTinFile_ItfTin01GivesPointsAndTriangles()
        Dim TinFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "SurfaceDialogTin01.itf")
        ' BinaryWriter with ASCII encoding writes the five signature characters as five single
        ' bytes.
        Using ItfWtr As New IO.BinaryWriter(IO.File.Open(TinFil, IO.FileMode.Create), System.Text.Encoding.ASCII)
            ' After the signature come four Int32 values: 3, 1, 21 and 0. Integer literals make
            ' each one four bytes, little-endian.
            ItfWtr.Write("TIN01".ToCharArray) : ItfWtr.Write(3) : ItfWtr.Write(1) : ItfWtr.Write(21) : ItfWtr.Write(0)
            For Each CrdArr In {New Double() {0, 0, 1}, New Double() {10, 0, 2}, New Double() {0, 10, 3}}
                ' Each point is written as X and Y in eight-byte doubles and Z in a four-byte
                ' single. The values 1, 2 and 3 are exact in single precision.
                ItfWtr.Write(CrdArr(0)) : ItfWtr.Write(CrdArr(1)) : ItfWtr.Write(CSng(CrdArr(2)))
            Next
            ' The triangle's three vertex indices are written as unsigned 32-bit values, pointing
            ' to the points in the order they were written.
            ItfWtr.Write(0UI) : ItfWtr.Write(1UI) : ItfWtr.Write(2UI)
        End Using
        Dim TinHed As TorneTix.TinSupport.OldHeader
        Dim TinEdg() As TorneTix.TinSupport.TinEdge = Nothing, TinTri() As TorneTix.TinSupport.TinTriangle = Nothing, TinPts() As Point3d = Nothing
        Assert.True(TorneTix.ComSurFileIO.ReadTinFile(TinFil, TinHed, TinEdg, TinTri, TinPts, False))
        Assert.Equal({3, 1}, {TinPts.Length, TinTri.Length})
        Assert.Equal(3.0, TinHed.ElvMax, 6)
        ' The largest northing among the points 0,0, 10,0 and 0,10 is 10. ElvMax 3 is the highest
        ' Z.
        Assert.Equal(10.0, TinHed.NorMax, 6)
    End Sub

    ' On a plane of 20% eastward slope, a 10% path from the middle rises 0.5 per 5-unit step;
    ' a longest length of 12 stops it after three steps. The TIN method crosses the diagonal to
    ' the north edge on grade, and its first pick takes the nearest run across north; after a
    ' start off the TIN, a trace on a grid surface still starts.
    <Fact>
    Public Sub SurGradePath_FollowsTenPercentOnAPlane()
        ' The corners are Z 0, 20, 20 and 0 from the south-west counterclockwise. Z rises 20 over
        ' 100 units eastward, a 20% slope. The middle, 12050,12050, is at Z 10.
        MakeTin("D9DGRDPTH", 12000, 12000, 100, 0, 20, 20, 0)
        Using Dlg As New TorneTix.SurGradePath
            Dlg.Show()
            Dlg.SurNam.Text = "D9DGRDPTH"
            Dlg.MthPol.Checked = True : Dlg.PanSwp.Checked = False
            ' HorVal is the step length. At 10%, each 5-unit step rises 0.5.
            Dlg.PerGrd.Value = 10 : Dlg.HorVal.Value = 5 : Dlg.TolVal.Value = 0.99D : Dlg.MaxVal.Value = 12
            ' The second pick lies 5 east and 8.66 north of the start, azimuth 30. On this plane a
            ' 10% path runs where 20% × sin(azimuth) = 10%, that is at 30 or 150, and the pick
            ' chooses 30.
            Console.SetIn(New IO.StringReader("12050,12050" & vbLf & "12055,12058.66" & vbLf))
            Dlg.Accept.PerformClick()
        End Using
        ' The newest unerased 3D polyline is taken as this run's path.
        Dim PthPln As Polyline3d = Db.StubObjects().OfType(Of Polyline3d)().Last(Function(p) Not p.IsErased)
        Dim VtxLst = PthPln.Cast(Of ObjectId).Select(Function(i) CType(i.GetObject(OpenMode.ForRead), PolylineVertex3d).Position).ToList()
        Assert.Equal(4, VtxLst.Count)
        Assert.Equal(10.0, VtxLst(0).Z, 6)
        ' 11.5 = 10 + 3 × 0.5, three full steps. Y above 12050 confirms the northward branch at
        ' azimuth 30.
        Assert.Equal(11.5, VtxLst(3).Z, 1)
        Assert.True(VtxLst(3).Y > 12050)
        ' The TIN method walks the surface's triangles (the full TIN, not its header).
        Dim TinPth As Func(Of String, Decimal, String, List(Of Point3d)) = Function(SurNam, PerGrd, PikTxt)
                                                                                Using Dlg As New TorneTix.SurGradePath
                                                                                    Dlg.Show()
                                                                                    Dlg.SurNam.Text = SurNam : Dlg.MthTin.Checked = True : Dlg.PerGrd.Value = PerGrd
                                                                                    Console.SetIn(New IO.StringReader(PikTxt))
                                                                                    ' The path is the single 3D polyline Added returns
                                                                                    ' around the Accept click. Its vertex positions are
                                                                                    ' read in order.
                                                                                    Return Added(Of Polyline3d)(AddressOf Dlg.Accept.PerformClick).Single().Cast(Of ObjectId).Select(Function(i) CType(i.GetObject(OpenMode.ForRead), PolylineVertex3d).Position).ToList()
                                                                                End Using
                                                                            End Function
        ' The start 12040,12030 is at Z 20 × 0.40 = 8, and the pick is again at azimuth 30.
        VtxLst = TinPth("D9DGRDPTH", 10, "12040,12030" & vbLf & "12045,12038.66" & vbLf)
        ' At 10%, 10.2 is 22 units on, near 12051,12049, which is on the diagonal X + Y = 24100.
        ' 16.09 is on the north edge.
        Assert.Equal({8.0, 10.2, 16.09}, VtxLst.Select(Function(v) Math.Round(v.Z, 2)))
        ' The north edge Y 12100 is 70 units north, 70 / cos 30 = 80.83 along the path. X = 12040
        ' + 80.83 × 0.5 = 12080.4.
        Assert.Equal(12080.4, VtxLst(2).X, 1) : Assert.Equal(12100.0, VtxLst(2).Y, 6)
        ' On a plane rising north-east (28.28%), 16.22% runs at azimuths 350 and 100 (rising) and
        ' 170 and 280; a pick at azimuth 10 takes 350, the nearest across north.
        MakeTin("D9DGRDPTHNE", 12400, 12000, 100, 0, 20, 40, 20)
        ' This plane rises 0.2 per unit both east and north, 28.28% toward azimuth 45. A grade of
        ' 16.22% needs cos(azimuth − 45) = 0.5735, about ±55. The pick is 0.868 east and 4.924
        ' north of the start, azimuth 10.
        VtxLst = TinPth("D9DGRDPTHNE", 16.22D, "12440,12030" & vbLf & "12440.868,12034.924" & vbLf)
        Assert.Equal(350.0, TorneTix.SupGenMath.Azimuth(VtxLst(0), VtxLst(1)), 0)
        ' A start off the TIN, then a trace on a grid surface (a plane of the same 20% eastward).
        Dim AscPth As String = TmpFil("D9DGRDPTHG.asc")
        ' This 5 by 5 grid has 25-unit cells from 12200,12000. Each row reads 0 to 20 eastward, 5
        ' per 25 units, the same 20% eastward slope.
        IO.File.WriteAllText(AscPth, "ncols 5" & vbLf & "nrows 5" & vbLf & "xllcorner 12200" & vbLf & "yllcorner 12000" & vbLf & "cellsize 25" & vbLf & "nodata_value -32767" & vbLf &
                             String.Concat(Enumerable.Repeat("0 5 10 15 20" & vbLf, 5)))
        ' The grid is imported as a surface. The name tried below, D9DGRDPTHG, is the file's base
        ' name.
        Answering("Select Surface Files", AscPth, Sub() RunJob(AddressOf TorneTix.SurCmdUtils.Import))
        ' Each entry is a surface name, then the start point after the first comma. The first
        ' start, 11000,11000, lies outside the TIN's 12000 to 12100 extent.
        For Each SurTry In {"D9DGRDPTH,11000,11000", "D9DGRDPTHG,12250,12050"}
            Using Dlg As New TorneTix.SurGradePath
                Dlg.Show()
                Dlg.SurNam.Text = SurTry.Split(","c)(0) : Dlg.MthPol.Checked = True
                Console.SetIn(New IO.StringReader(SurTry.Substring(SurTry.IndexOf(","c) + 1) & vbLf & "12255,12058.66" & vbLf))
                ' SingleOrDefault lets a run that draws nothing give Nothing instead of failing.
                ' The value after the loop comes from the grid trace.
                PthPln = Added(Of Polyline3d)(AddressOf Dlg.Accept.PerformClick).SingleOrDefault()
            End Using
        Next
        ' The kept path must begin at the picked start, X 12250, on the grid.
        Assert.Equal(12250.0, PthPln.StartPoint.X, 6)
        ' On a plane rising west at 20%, 0.35% runs at azimuth 359 (-1 from north): a pick just
        ' east of north takes 0, and the march goes on at -1 until the longest length of 12.
        MakeTin("D9DGRDPTHW", 12600, 12000, 100, 20, 0, 0, 20)
        Using Dlg As New TorneTix.SurGradePath
            Dlg.Show()
            Dlg.SurNam.Text = "D9DGRDPTHW" : Dlg.MthPol.Checked = True : Dlg.PanSwp.Checked = False
            Dlg.PerGrd.Value = 0.35D : Dlg.HorVal.Value = 5 : Dlg.TolVal.Value = 0.99D : Dlg.MaxVal.Value = 12
            ' The direction pick is 0.1 east and 20 north of the start, azimuth about 0.3. The
            ' final empty line is one more answer to the run.
            Console.SetIn(New IO.StringReader("12650,12050" & vbLf & "12650.1,12070" & vbLf & vbLf))
            PthPln = Added(Of Polyline3d)(AddressOf Dlg.Accept.PerformClick).SingleOrDefault()
        End Using
        Assert.NotNull(PthPln)
        ' The end lies at about 12050 + 15 = 12065, three 5-unit steps as in the first trace. X
        ' below 12650 shows the westward lean of azimuth 359.
        Assert.Equal(12065.0, PthPln.EndPoint.Y, 0) : Assert.True(PthPln.EndPoint.X < 12650)
    End Sub

    ' From an anchor on a flat base (z 0) looking east at 50%, the vector meets the flat target
    ' (z 1) two units on; the line and the anchor's attributes say so.
    <Fact>
    Public Sub SurGradeVecs_AnchorVectorMeetsTargetSurface()
        ' Both TINs cover the same 10 by 10 square, flat at Z 0 and Z 1, so the vector's meeting
        ' point depends only on its slope.
        MakeTin("D9DVECBAS", 13000, 13000, 10, 0, 0, 0, 0)
        MakeTin("D9DVECTAR", 13000, 13000, 10, 1, 1, 1, 1)
        Dim BlkNam As String = "D9DANCHOR"
        Dim SelTxt As String
        ' The anchor block carries SLOPE, LENGTH and ELEV tags. The run reads SLOPE and writes the
        ' other two.
        DefBlock(BlkNam, "SLOPE", "LENGTH", "ELEV")
        ' A block without the slope tag, selected first, is passed over.
        DefBlock("D9DMARK", "NAME")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The marker is inserted at Z 7 with only a NAME attribute. Its handle comes first in
            ' the selection below.
            Dim MrkRef As BlockReference = TorneTix.SupExtBlockRec.AddInsert(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), TorneTix.SupExtDatabase.BlockRecByName(Db, "D9DMARK", OpenMode.ForRead),
                                                                             New Point3d(13002, 13002, 7), 1, 0, New Dictionary(Of String, String) From {{"NAME", "M1"}})
            ' The anchor sits at 13004,13005, Z 7, with SLOPE 50%. At 50%, the rise of 1 to the
            ' target is reached 2 units on.
            Dim BlkRef As BlockReference = TorneTix.SupExtBlockRec.AddInsert(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), TorneTix.SupExtDatabase.BlockRecByName(Db, BlkNam, OpenMode.ForRead),
                                                                             New Point3d(13004, 13005, 7), 1, 0, New Dictionary(Of String, String) From {{"SLOPE", "50%"}})
            ' The handles are read before Commit, inside the transaction that added the inserts.
            SelTxt = MrkRef.Handle.ToString() & " " & BlkRef.Handle.ToString() & vbLf
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.SurGradeVecs
            Dlg.Show()
            Dlg.BlkLst.Text = BlkNam
            Dlg.PriLst.Text = "D9DVECBAS" : Dlg.TarLst.Text = "D9DVECTAR"
            ' SetElv drops the anchor onto the base surface. DelOld is off, so no earlier line is
            ' removed.
            Dlg.DrwLst.Text = "Lines" : Dlg.SetElv.Checked = True : Dlg.DelOld.Checked = False
            ' The handle, northing and easting lists are cleared, so only the console selection
            ' picks the blocks.
            Dlg.HndLst.Text = "" : Dlg.NorLst.Text = "" : Dlg.EasLst.Text = ""
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.Accept.PerformClick()
        End Using
        ' The line is found by its exact start X, 13004, that of the anchor.
        Dim VecLin As Line = Db.StubObjects().OfType(Of Line)().Last(Function(l) Not l.IsErased AndAlso l.StartPoint.X = 13004)
        Assert.Equal(0.0, VecLin.StartPoint.Z, 6)
        ' The line ends 2 units east at X 13006 and Z 1. Its length is √(2² + 1²) = √5.
        Assert.Equal(13006.0, VecLin.EndPoint.X, 6) : Assert.Equal(1.0, VecLin.EndPoint.Z, 6)
        Dim AnkRef As BlockReference = Db.StubObjects().OfType(Of BlockReference)().Single(Function(b) b.Name = BlkNam)
        Assert.Equal(0.0, AnkRef.Position.Z, 6)
        Dim AtrDic = TorneTix.SupExtBlockRef.GetAttributes(AnkRef)
        Assert.Equal("1.000", AtrDic("ELEV"))
        ' LENGTH is written with three decimals, √5 = 2.236.
        Assert.Equal(Math.Sqrt(5).ToString("0.000"), AtrDic("LENGTH"))
        ' The marker has no SLOPE tag and stays at its inserted Z 7. The anchor was moved to 0.
        Assert.Equal(7.0, Db.StubObjects().OfType(Of BlockReference)().Single(Function(b) b.Name = "D9DMARK").Position.Z, 6)
    End Sub

    ' Three-node-square grid from a plane 1..9 eastward, cell 5: the middle column is 5. The
    ' same plane saved as a triangulation file, picked with no objects picked, gives the same grid.
    <Fact>
    Public Sub SurGridCreate_GridFileFromPointsHasPlaneValues()
        ' TmpFil clears the target, so ChkGrd can only read this run's grid.
        Dim TarFil As String = TmpFil("SurfaceDialogMak.asc")
        ' The plane runs from Z 1 on the west edge to Z 9 on the east. Cells of 5 over a 10-unit
        ' side give nodes at 0, 5 and 10 each way: 1, 5 and 9 along any row.
        Dim SelTxt As String = AddEnts("D9D-GRDMAK", Square(14000, 14000, 1, 9, 9, 1))
        Using Dlg As New TorneTix.SurGridCreate
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("SngPag")
            Dlg.SngObj.Checked = True : Dlg.MthTri.Checked = True
            Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.SrcSel.PerformClick()
            Dlg.CelSiz.Text = "5"
            Dlg.SngExt.Checked = True : Dlg.ExtFil.Text = TarFil
            Dlg.Accept.PerformClick()
        End Using
        Dim GrdHdr As New TorneTix.GridSupport.GridHeader
        Dim GrdDat(,) As Double = Nothing
        ' ChkGrd reuses the header and data variables, so the second call reads the rewritten file
        ' into the same arrays.
        Dim ChkGrd = Sub()
                         Assert.True(TorneTix.ComSurFileIO.ReadGridFile(TarFil, GrdHdr, GrdDat, False))
                         Assert.Equal(3, GrdDat.GetLength(0)) : Assert.Equal(3, GrdDat.GetLength(1))
                         ' Row 1 is the middle row, Y 14005. Its three nodes read west to east as
                         ' 1, 5 and 9.
                         Assert.Equal(1.0, GrdDat(1, 0), 6) : Assert.Equal(5.0, GrdDat(1, 1), 6) : Assert.Equal(9.0, GrdDat(1, 2), 6)
                     End Sub
        ChkGrd()
        Dim TinFil As String = TmpFil("SurfaceDialogMak.mst")
        Dim SrcTin As New TorneTix.TinSurface
        ' The TIN is built from the same four corner points that Square gives, so both sources
        ' describe one plane.
        SrcTin.SetPoints(Square(14000, 14000, 1, 9, 9, 1).Select(Function(e) DirectCast(e, DBPoint).Position).ToList())
        SrcTin.Build(True) : SrcTin.SaveFile(TinFil)
        ' The first grid is deleted, so the second ChkGrd cannot pass on the first run's file.
        IO.File.Delete(TarFil)
        Using Dlg As New TorneTix.SurGridCreate
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("SngPag")
            ' SngTin reads the saved triangulation file, and no objects are selected for this run.
            Dlg.SngTin.Checked = True : Dlg.SrcInf.Text = TinFil
            Dlg.CelSiz.Text = "5"
            Dlg.SngExt.Checked = True : Dlg.ExtFil.Text = TarFil
            Dlg.Accept.PerformClick()
        End Using
        ChkGrd()
    End Sub

    ' One grid per layer, kept in the drawing, carries the layer name and the description.
    <Fact>
    Public Sub SurGridCreate_LayerGridCarriesDescription()
        AddEnts("D9D-GRDLAY", Square(14100, 14000, 1, 9, 9, 1))
        Using Dlg As New TorneTix.SurGridCreate
            Dlg.Show()
            Dlg.TabCon.SelectedTab = Dlg.TabCon.TabPages("MulPag")
            ' Only D9D-GRDLAY is checked, and every other listed layer is unchecked, so one grid
            ' is made.
            For LayIdx As Integer = 0 To Dlg.LayLst.Items.Count - 1
                Dlg.LayLst.SetItemChecked(LayIdx, CStr(Dlg.LayLst.Items(LayIdx)) = "D9D-GRDLAY")
            Next
            Dlg.MthTri.Checked = True : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Dlg.CelSiz.Text = "5" : Dlg.GrdDes.Text = "Site"
            ' MulDwg keeps the grid in the drawing. [LayNam] in the name takes the layer's name.
            Dlg.MulDwg.Checked = True : Dlg.MulNam.Text = "[LayNam]"
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim LayGrd As New TorneTix.GridSurface
            ' The stored grid loads as GRD[D9D-GRDLAY]EMB, so the name from [LayNam] sits inside
            ' that wrapper.
            Assert.True(LayGrd.LoadGrid("GRD[D9D-GRDLAY]EMB"))
            ' The description puts the bracketed layer name before the typed text, Site.
            Assert.Equal("[D9D-GRDLAY] Site", LayGrd.Description)
        End Using
    End Sub

    ' Save before any grid is loaded does nothing.
    <Fact>
    Public Sub SurGridEdit_SaveBeforeLoadWritesNothing()
        Dim TarFil As String = TmpFil("SurfaceDialogEdt0.asc")
        Using Dlg As New TorneTix.SurGridEdit
            Dlg.Show()
            ' The save is clicked while a target path is answered for the Specify Target File
            ' dialog. No file may result.
            Answering("Specify Target File", TarFil, Sub() Dlg.FilSav.PerformClick())
        End Using
        Assert.False(IO.File.Exists(TarFil))
    End Sub

    ' Loads a 2x2 grid, adds 10 to the top-left cell (data row 1), saves as .asc.
    <Fact>
    Public Sub SurGridEdit_AddToCellIsSaved()
        ' Both files go through TmpFil, so neither is left over from an earlier run.
        Dim SrcFil As String = TmpFil("SurfaceDialogEdt.asc"), TarFil As String = TmpFil("SurfaceDialogEdt2.asc")
        IO.File.WriteAllText(SrcFil, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 100" & vbLf & "yllcorner 200" & vbLf &
                             "cellsize 5" & vbLf & "nodata_value -32767" & vbLf & "3 4" & vbLf & "1 2" & vbLf)
        Using Dlg As New TorneTix.SurGridEdit
            Dlg.Show()
            Answering("Open Source File", SrcFil, Sub() Dlg.FilLod.PerformClick())
            ' The view's first row is the northern data line, 3 4, so cell (0,0) shows 3, the
            ' north-west value.
            Assert.Equal(3.0, CDbl(Dlg.WrkGrd.Item(0, 0).Value), 6)
            ' Only the north-west cell is selected, so the Add touches that value alone.
            Dlg.WrkGrd.ClearSelection() : Dlg.WrkGrd.Item(0, 0).Selected = True
            Dlg.FacOpt.Text = "Add" : Dlg.FacVal.Text = "10"
            Dlg.FacPrc.PerformClick()
            Answering("Specify Target File", TarFil, Sub() Dlg.FilSav.PerformClick())
        End Using
        Dim GrdHdr As New TorneTix.GridSupport.GridHeader
        Dim GrdDat(,) As Double = Nothing
        Assert.True(TorneTix.ComSurFileIO.ReadGridFile(TarFil, GrdHdr, GrdDat, False))
        ' After reading back, row 1 is north and row 0 south. The north-west 3 + 10 = 13, and the
        ' south-west 1 is unchanged.
        Assert.Equal(13.0, GrdDat(1, 0), 6) : Assert.Equal(1.0, GrdDat(0, 0), 6)
        ' The header's highest elevation is taken from the edited values. It was 4 before, and it
        ' is now 13.
        Assert.Equal(13.0, GrdHdr.ElvMax, 6)
    End Sub

    ' A spot picked on a TIN rising eastward gets the elevation there in its ZVALUE attribute.
    <Fact>
    Public Sub SurSpotAnno_SpotTakesSurfaceElevation()
        ' The corners are Z 0, 10, 10 and 0, so Z = X − 16000. At 16004, Z is 4.
        MakeTin("D9DSPOT", 16000, 16000, 10, 0, 10, 10, 0)
        ' A spot (or a slope arrow) picked at 16004,16005, drawn on its own layer.
        Dim PikSpt As Action(Of Boolean, String) = Sub(GenSpt, LayNam)
                                                       Using Dlg As New TorneTix.SurSpotAnno
                                                           Dlg.Show()
                                                           Dlg.SurNam.Text = "D9DSPOT" : Dlg.GenSpt.Checked = GenSpt : Dlg.GenSlp.Checked = Not GenSpt : Dlg.MthRnd.Checked = True
                                                           Dlg.DrwLay.Text = LayNam : Dlg.DelOld.Checked = False
                                                           ' One pick, then an empty line that ends the
                                                           ' picking, before Accept draws.
                                                           Console.SetIn(New IO.StringReader("16004,16005" & vbLf & vbLf))
                                                           Dlg.PikRnd.PerformClick()
                                                           Dlg.Accept.PerformClick()
                                                       End Using
                                                   End Sub
        PikSpt(True, "D9D-SPOT")
        ' Each pick is drawn on its own layer, so Single finds exactly the block from that run.
        Dim SptRef As BlockReference = Db.StubObjects().OfType(Of BlockReference)().Single(Function(b) Not b.IsErased AndAlso b.Layer = "D9D-SPOT")
        Assert.Equal(4.0, SptRef.Position.Z, 6)
        ' The expected text is 4 formatted with the same format the program uses, so the check
        ' does not depend on that format's digits.
        Assert.Equal(4.0.ToString(TorneTix.MapDefault.SurSptFmt), TorneTix.SupExtBlockRef.GetAttributes(SptRef)("ZVALUE"))
        ' A slope arrow there (the shipped SurSlpArr) shows the steepest grade, falling westward.
        PikSpt(False, "D9D-SLOPE")
        Dim SlpRef As BlockReference = Db.StubObjects().OfType(Of BlockReference)().Single(Function(b) Not b.IsErased AndAlso b.Layer = "D9D-SLOPE")
        ' Z changes 10 per 10 units, a grade of 100%. It is written negative with one decimal.
        Assert.Equal("-100.0%", TorneTix.SupExtBlockRef.GetAttributes(SlpRef)("LABEL"))
    End Sub

    ' With Delete Old on, a line carrying the update xdata is passed over, and the spot is
    ' drawn at the scale typed in the form.
    <Fact>
    Public Sub SurSpotAnno_DeleteOldPassesOverLinesAndTakesTypedScale()
        MakeTin("D9DSPOTSCL", 16200, 16200, 10, 0, 10, 10, 0)
        ' This line sits north of the TIN at Y 16220, away from the spot. It is drawn before the
        ' run.
        Dim TagLin As New Line(New Point3d(16200, 16220, 0), New Point3d(16210, 16220, 0))
        AddEnts("D9D-SPOTLIN", TagLin)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered before the xdata that names it is attached.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_UPDATE")
            CType(TagLin.ObjectId.GetObject(OpenMode.ForWrite), Entity).XData = New ResultBuffer(New TypedValue(1001, "DSMW_UPDATE"), New TypedValue(1000, "SE1"))
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.SurSpotAnno
            Dlg.Show()
            Dlg.SurNam.Text = "D9DSPOTSCL" : Dlg.GenSpt.Checked = True : Dlg.MthRnd.Checked = True
            ' The typed scale of 4.00 must reach the block's scale factors. DelOld is on for this
            ' run.
            Dlg.DrwLay.Text = "D9D-SPOTSCL" : Dlg.DelOld.Checked = True : Dlg.DrwScl.Text = "4.00"
            Console.SetIn(New IO.StringReader("16204,16205" & vbLf & vbLf))
            Dlg.PikRnd.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Dim SptRef As BlockReference = Db.StubObjects().OfType(Of BlockReference)().Single(Function(b) Not b.IsErased AndAlso b.Layer = "D9D-SPOTSCL")
        ' The X scale factor of the spot equals the typed 4.
        Assert.Equal(4.0, SptRef.ScaleFactors.X, 6)
    End Sub

    ' Quick make: four points give a new TIN of two triangles.
    <Fact>
    Public Sub SurCmdUtils_QuickMakeBuildsTinFromPoints()
        Dim SelTxt As String = AddEnts("D9D-QUIMAK", Square(17000, 17000, 1, 2, 3, 4))
        Dim OldNam As List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The existing surface names are recorded first, so exactly one new name can be found
            ' after the run.
            OldNam = TorneTix.Surfaces.GetNameDict.Keys.ToList()
        End Using
        ' The selection line comes first, then the answer Standard.
        Console.SetIn(New IO.StringReader(SelTxt & "Standard" & vbLf))
        TorneTix.SurCmdUtils.QuickMake()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Except leaves only the names added by QuickMake. Single fails if it made none or
            ' more than one.
            Dim NewNam As String = TorneTix.Surfaces.GetNameDict.Keys.Except(OldNam).Single()
            Dim StaDic = TorneTix.Surfaces.GetStatDict(NewNam)
            Assert.Equal("4", StaDic("NumberOfPoints"))
            Assert.Equal("2", StaDic("NumberOfTriangles"))
        End Using
    End Sub

    ' Contour labels at the ends of a contour at 105.5: two labels whose field shows 105.5.
    <Fact>
    Public Sub SurCmdUtils_ContourLabelsAtEnds()
        ' The contour's height comes from the polyline's Elevation, 105.5. It runs 100 units east
        ' from 18000,18000.
        Dim ConPln As New Polyline With {.Elevation = 105.5}
        ConPln.AddVertexAt(0, New Point2d(18000, 18000), 0, 0, 0) : ConPln.AddVertexAt(1, New Point2d(18100, 18000), 0, 0, 0)
        Dim SelTxt As String = AddEnts("D9D-CONLAB", ConPln)
        Console.SetIn(New IO.StringReader("Ends" & vbLf & SelTxt))
        TorneTix.SurCmdUtils.ContourLabels()
        ' The labels are limited to Y 18000 between the two ends and ordered by X, so the east end
        ' comes last.
        Dim LabLst = Db.StubObjects().OfType(Of MText)().Where(Function(m) Not m.IsErased AndAlso m.Location.Y = 18000 AndAlso m.Location.X >= 18000 AndAlso m.Location.X <= 18100).OrderBy(Function(m) m.Location.X).ToList()
        Assert.Equal(2, LabLst.Count)
        Assert.Equal(105.5, LabLst(0).Location.Z, 6)
        Assert.Equal(18100.0, LabLst(1).Location.X, 6)
        ' The text of each label shows 105.5.
        Assert.All(LabLst, Sub(m) Assert.Equal("105.5", m.Text))
    End Sub

    ' Section breaks: each picked point gets the next break name; after Interval 50 the next
    ' run's tags offer stations 0 and 50; Process puts each section at the station of the tag
    ' nearest it (0 and 50 on a northward alignment).
    <Fact>
    Public Sub SurCmdUtils_SectionBreaksAreNumbered()
        ' The break name D9DEP# numbers each picked point: D9DEP1 at 19000,19000 and D9DEP2 at
        ' 19010,19000. An empty line ends the picks.
        Console.SetIn(New IO.StringReader("Breaks" & vbLf & "D9DEP#" & vbLf & "19000,19000" & vbLf & "19010,19000" & vbLf & vbLf))
        TorneTix.SurCmdUtils.SectToPlan()
        Dim BrkLst = Db.StubObjects().OfType(Of DBText)().Where(Function(t) Not t.IsErased AndAlso t.TextString.StartsWith("D9DEP")).ToList()
        Assert.Equal({"D9DEP1", "D9DEP2"}, BrkLst.Select(Function(t) t.TextString))
        Assert.Equal(19010.0, BrkLst(1).AlignmentPoint.X, 6)
        ' Interval 50 is set in a run of its own, before the tags.
        Console.SetIn(New IO.StringReader("Interval" & vbLf & "50" & vbLf))
        TorneTix.SurCmdUtils.SectToPlan()
        ' Two tags are placed at 19000,19100 and 19010,19100 with the answer 7. The trailing empty
        ' lines close the run.
        Console.SetIn(New IO.StringReader("Tag" & vbLf & "19000,19100" & vbLf & vbLf & "7" & vbLf & "19010,19100" & vbLf & vbLf & vbLf & vbLf))
        TorneTix.SurCmdUtils.SectToPlan()
        Dim TagLst = Db.StubObjects().OfType(Of MText)().Where(Function(m) Not m.IsErased AndAlso m.Location.Y = 19100).OrderBy(Function(m) m.Location.X).ToList()
        ' The contents are station, then the MText paragraph break \P, then 7. Stations step by
        ' the interval of 50.
        Assert.Equal({"0\P7", "50\P7"}, TagLst.Select(Function(m) m.Contents))
        ' The alignment runs north from 19500,0 to 19500,100. A station s lies at Y = s.
        Dim AliHnd = TorneTix.Alignments.CreateFromPoly(New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(19500, 0, 0), 0), New TorneTix.Vertex3d(New Point3d(19500, 100, 0), 0)}, "D9DSEC", 0).HorOid.Handle.ToString()
        Dim SelTxt = String.Join(" ", TagLst.Select(Function(m) m.Handle.ToString()))
        For Each SecX In {19000.0, 19010.0}
            Dim SecPln As New Polyline
            ' Each section line crosses Y 19100 beside its tag, running from X − 3 to X + 1, so
            ' the nearest tag is the one at its own X.
            SecPln.AddVertexAt(0, New Point2d(SecX - 3, 19101), 0, 0, 0) : SecPln.AddVertexAt(1, New Point2d(SecX + 1, 19099), 0, 0, 0)
            SelTxt &= " " & AddEnts("D9D-SEC", SecPln).Trim()
        Next
        ' The Process answers are the alignment handle, the selection of tags and sections, and 1.
        Dim SecLst = Added(Of Polyline3d)(Sub() RunJob(AddressOf TorneTix.SurCmdUtils.SectToPlan, "Process", AliHnd, SelTxt, "1"))
        ' The sections land at Y 0 and 50, the stations of their nearest tags. They are sorted
        ' because the order in which they are added is not checked.
        Assert.Equal({0.0, 50.0}, SecLst.Select(Function(p) Math.Round(p.StartPoint.Y, 6)).OrderBy(Function(y) y))
    End Sub

    ' Surface boundary: the outline of a one-square TIN is that square.
    <Fact>
    Public Sub SurCmdUtils_DrawBoundaryOutlinesTheTin()
        ' The one-square TIN covers 20000,20000 to 20010,20010.
        MakeTin("D9DBND", 20000, 20000, 10, 1, 2, 3, 4)
        Answering("Select Surface", "D9DBND", Sub() TorneTix.SurCmdUtils.DrawBoundary())
        ' The filter keeps only polylines that start inside this square, so boundaries of other
        ' surfaces in the drawing are left out.
        Dim BndPln As Polyline = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not p.IsErased AndAlso p.NumberOfVertices > 0 AndAlso p.GetPoint2dAt(0).X >= 20000 AndAlso p.GetPoint2dAt(0).X <= 20010 AndAlso p.GetPoint2dAt(0).Y >= 20000)
        Assert.Equal(4, BndPln.NumberOfVertices)
        ' Four vertices enclosing 100 give the 10 by 10 square, with no edge along the diagonal.
        Assert.Equal(100.0, BndPln.Area, 6)
    End Sub

    ' LiDAR tiles: a LAS file of three points (two ground, one building) gives its tile outline and label.
    <Fact>
    Public Sub SurLidarUtils_DrawTilesOutlinesAndCountsTheFile()
        ' Each point is given as X, Y, Z and class: two of class 2 and one of class 6. The X
        ' extent 21000 to 21020 and Y extent 21000 to 21010 enclose 20 × 10 = 200.
        Dim LasNam As String = WriteLas(TmpFil("D9DTILE.las"), {21000, 21000, 1, 2}, {21020, 21010, 2, 2}, {21010, 21005, 3, 6})
        ' Yes is queued before the file dialog is answered.
        Console.SetIn(New IO.StringReader("Yes" & vbLf))
        Answering("Select Lidar Files", LasNam, Sub() TorneTix.SurLidarUtils.DrawTiles())
        Dim TilPln As Polyline = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not p.IsErased AndAlso p.NumberOfVertices = 4 AndAlso p.GetPoint2dAt(0).X >= 21000 AndAlso p.GetPoint2dAt(0).X <= 21020)
        Assert.Equal(200.0, TilPln.Area, 6)
        ' The tile's elevation is 3, the highest Z of the three points.
        Assert.Equal(3.0, TilPln.Elevation, 6)
        Dim TilTxt As MText = Db.StubObjects().OfType(Of MText)().Single(Function(m) Not m.IsErased AndAlso m.Contents.StartsWith("D9DTILE"))
        Assert.Contains("3 Total Points", TilTxt.Contents)
        ' The class names are taken from CldClassString, so each count line is checked as count,
        ' name and class number in brackets.
        Assert.Contains("2 " & TorneTix.CloudSupport.CldClassString(2) & " (2)", TilTxt.Contents)
        Assert.Contains("1 " & TorneTix.CloudSupport.CldClassString(6) & " (6)", TilTxt.Contents)
    End Sub

End Class
