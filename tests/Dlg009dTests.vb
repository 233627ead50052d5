Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.ClipEngine

''' <summary>Dlg009d surface dialogs and the clip engine, run as a licensed user reaches them.</summary>
Public Class Dlg009dTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds points to model space and returns their handles, one a line.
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
        Return String.Join(vbLf, HndLst) & vbLf & vbLf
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

End Class
