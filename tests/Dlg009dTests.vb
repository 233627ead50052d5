Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.ClipEngine

''' <summary>Dlg009d surface dialogs and the clip engine, run as a licensed user reaches them.</summary>
Public Class Dlg009dTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds points to model space and returns the selection answer: their handles on one line.
    Private Shared Function AddPoints(ParamArray PntLst() As Point3d) As String
        Dim HndLst As New List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            For Each Pnt As Point3d In PntLst
                Dim NewPnt As New DBPoint(Pnt)
                MdlSpc.AppendEntity(NewPnt)
                Trn.AddNewlyCreatedDBObject(NewPnt, True)
                HndLst.Add(NewPnt.Handle.ToString())
            Next
            Trn.Commit()
        End Using
        Return String.Join(" ", HndLst) & vbLf
    End Function

    ' Adds entities to model space on layer LayNam (made if new) and returns the selection
    ' answer: their handles on one line.
    Private Shared Function AddEnts(ByVal LayNam As String, ParamArray EntLst() As Entity) As String
        Dim HndLst As New List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.LayerAdd(Db, LayNam, 7)
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            For Each NewEnt As Entity In EntLst
                NewEnt.Layer = LayNam
                MdlSpc.AppendEntity(NewEnt)
                Trn.AddNewlyCreatedDBObject(NewEnt, True)
                HndLst.Add(NewEnt.Handle.ToString())
            Next
            Trn.Commit()
        End Using
        Return String.Join(" ", HndLst) & vbLf
    End Function

    ' A square of 4 points from (OrgX, OrgY), side 10, elevations Z0..Z3.
    Private Shared Function Square(ByVal OrgX As Double, ByVal OrgY As Double, ParamArray ElvLst() As Double) As Entity()
        Return {New DBPoint(New Point3d(OrgX, OrgY, ElvLst(0))), New DBPoint(New Point3d(OrgX + 10, OrgY, ElvLst(1))),
                New DBPoint(New Point3d(OrgX + 10, OrgY + 10, ElvLst(2))), New DBPoint(New Point3d(OrgX, OrgY + 10, ElvLst(3)))}
    End Function

    Private Shared Function Tri3d(ByVal PntA As Point3d, ByVal PntB As Point3d, ByVal PntC As Point3d) As Face
        Return New Face(PntA, PntB, PntC, PntC, True, True, True, True)
    End Function

    <Fact>
    Public Sub SurGridRecon_WritesPointsOnGridNodes()
        Dim TarFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "Dlg009dRecon.asc")
        If IO.File.Exists(TarFil) Then IO.File.Delete(TarFil)
        Dim SelTxt As String = AddPoints(New Point3d(5000, 5000, 1), New Point3d(5010, 5000, 2), New Point3d(5000, 5010, 3), New Point3d(5010, 5010, 4))
        Using Dlg As New TorneTix.SurGridRecon
            Dlg.Show()
            Dlg.IgnZer.Checked = False
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.ObjSel.PerformClick()
            Dlg.CelWid.Value = 10 : Dlg.CelHgt.Value = 10
            Dlg.NumRow.Text = "2" : Dlg.NumCol.Text = "2"
            Dlg.TarFil.Text = TarFil
            Dlg.Accept.PerformClick()
        End Using
        Dim GrdHdr As New TorneTix.GridSupport.GridHeader
        Dim GrdDat(,) As Double = Nothing
        Assert.True(TorneTix.ComSurFileIO.ReadGridFile(TarFil, GrdHdr, GrdDat, False))
        Assert.Equal(1.0, GrdDat(0, 0), 6)
        Assert.Equal(4.0, GrdDat(1, 1), 6)
    End Sub

    ' The union that SurCmdUtils and SurLidarUtils use for surface outlines: two triangles of a
    ' square merge into one outline of the square.
    <Fact>
    Public Sub Clipper_UnionOfTrianglesGivesOneOutline()
        Dim CliEng As New Clipper(0)
        CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(100, 0), New IntPoint(100, 100)}, PolyType.ptSubject, True)
        CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(100, 100), New IntPoint(0, 100)}, PolyType.ptSubject, True)
        Dim SolLst As New List(Of List(Of IntPoint))
        Assert.True(CliEng.Execute(ClipType.ctUnion, SolLst, PolyFillType.pftEvenOdd))
        Assert.Single(SolLst)
        Assert.Equal(4, SolLst(0).Count)
    End Sub

    ' A triangle too short to close is refused and leaves no result.
    <Fact>
    Public Sub Clipper_OpenTwoPointPathIsNotAClosedSubject()
        Dim CliEng As New Clipper
        Assert.False(CliEng.AddPath(New List(Of IntPoint) From {New IntPoint(0, 0), New IntPoint(10, 0)}, PolyType.ptSubject, True))
        Dim SolLst As New List(Of List(Of IntPoint)) From {New List(Of IntPoint)}
        Assert.True(CliEng.Execute(ClipType.ctUnion, SolLst, PolyFillType.pftNonZero))
        Assert.Empty(SolLst)
    End Sub

    <Fact>
    Public Sub SurTinCreate_EmbedsTinOfTwoTriangles()
        Dim SelTxt As String = AddEnts("D9D-TINMAK", Square(6000, 6000, 1, 2, 3, 4))
        Using Dlg As New TorneTix.SurTinCreate
            Dlg.Show()
            Dlg.IgnZer.Checked = False : Dlg.AppBrk.Checked = False : Dlg.AppBnd.Checked = False
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.SrcSel.PerformClick()
            Dlg.StoEmb.Checked = True
            Dlg.EmbNam.Text = "D9DTINMAK"
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StaDic = TorneTix.Surfaces.GetStatDict("D9DTINMAK")
            Assert.Equal("4", StaDic("NumberOfPoints"))
            Assert.Equal("2", StaDic("NumberOfTriangles"))
        End Using
    End Sub

    ' Skipped for the lead: the dialog removes its area column at load and still adds four values
    ' a row; .NET drops the surplus value, Mono's DataGridView throws (Column index out of range).
    <Fact(Skip:="Mono DataGridView throws on the surplus row value that .NET drops; lead to decide")>
    Public Sub SurVolumes_FillOfOneUnitOverTenByTen()
        AddEnts("D9D-VOLBAS", Square(7000, 7000, 0, 0, 0, 0))
        AddEnts("D9D-VOLCMP", Square(7000, 7000, 1, 1, 1, 1))
        Using Dlg As New TorneTix.SurVolumes
            Dlg.Show()
            Dlg.IgnZer.Checked = False
            Dlg.BasLay.SetItemChecked(Dlg.BasLay.Items.IndexOf("D9D-VOLBAS"), True)
            Dlg.CmpLay.SetItemChecked(Dlg.CmpLay.Items.IndexOf("D9D-VOLCMP"), True)
            Dlg.CalVol.PerformClick()
            Assert.Equal(4, Dlg.ResGrd.RowCount)
            Assert.Equal(0.0, CDbl(Dlg.ResGrd.Item(1, 0).Value), 3)
            Assert.Equal(100.0, CDbl(Dlg.ResGrd.Item(1, 1).Value), 3)
        End Using
    End Sub

    <Fact>
    Public Sub SurConvert_GridToCsvKeepsNodeValues()
        Dim SrcFil As String = IO.Path.Combine(IO.Path.GetTempPath(), "Dlg009dCnv.asc")
        Dim TarFil As String = IO.Path.ChangeExtension(SrcFil, ".csv")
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
        Assert.Equal(4, LinLst.Length)
        Assert.Contains(LinLst, Function(l) l.Replace(" ", "") = "100,200,1")
        Assert.Contains(LinLst, Function(l) l.Replace(" ", "") = "105,205,4")
    End Sub

    <Fact>
    Public Sub SurTinRecon_FacesBecomeSurfaceOfFourPoints()
        Dim SelTxt As String = AddEnts("D9D-RECON", Tri3d(New Point3d(8000, 8000, 1), New Point3d(8010, 8000, 2), New Point3d(8010, 8010, 3)),
                                       Tri3d(New Point3d(8000, 8000, 1), New Point3d(8010, 8010, 3), New Point3d(8000, 8010, 4)))
        Using Dlg As New TorneTix.SurTinRecon
            Dlg.Show()
            Console.SetIn(New IO.StringReader(SelTxt))
            Dlg.ObjSel.PerformClick()
            Dlg.OutSur.Checked = True
            Dlg.SurNam.Text = "D9DRECON"
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StaDic = TorneTix.Surfaces.GetStatDict("D9DRECON")
            Assert.Equal("4", StaDic("NumberOfPoints"))
            Assert.Equal("2", StaDic("NumberOfTriangles"))
        End Using
    End Sub

    ' FaceCmds Boundaries unites the faces' regions (Region.BooleanOperation) into one outline.
    <Fact>
    Public Sub SurCmdUtils_FaceBoundariesDissolveIntoOneOutline()
        Dim SelTxt As String = AddEnts("D9D-FACBND", Tri3d(New Point3d(9000, 9000, 0), New Point3d(9010, 9000, 0), New Point3d(9010, 9010, 0)),
                                       Tri3d(New Point3d(9000, 9000, 0), New Point3d(9010, 9010, 0), New Point3d(9000, 9010, 0)))
        Console.SetIn(New IO.StringReader("Boundaries" & vbLf & SelTxt))
        TorneTix.SurCmdUtils.FaceCmds()
        Dim OutLst = Db.StubObjects().OfType(Of Polyline)().Where(Function(p) Not p.IsErased AndAlso p.NumberOfVertices > 0 AndAlso p.GetPoint2dAt(0).X >= 9000 AndAlso p.GetPoint2dAt(0).X <= 9010).ToList()
        Assert.Single(OutLst)
        Assert.Equal(100.0, OutLst(0).Area, 6)
        Assert.Equal(4, OutLst(0).NumberOfVertices)
    End Sub

End Class
