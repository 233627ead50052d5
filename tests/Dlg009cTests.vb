Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Dlg009c projection and section dialogs, run as a licensed user reaches them.</summary>
Public Class Dlg009cTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds a block definition holding one line from 0,0 to Wid,Hgt.
    Private Shared Sub AddBlock(ByVal BlkNam As String, ByVal Wid As Double, ByVal Hgt As Double)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            Dim BlkRec As New BlockTableRecord With {.Name = BlkNam}
            BlkTbl.Add(BlkRec)
            Trn.AddNewlyCreatedDBObject(BlkRec, True)
            Dim NewLin As New Line(New Point3d(0, 0, 0), New Point3d(Wid, Hgt, 0))
            BlkRec.AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
        End Using
    End Sub

    ' SecInsMul: the checked section blocks of an alignment go in one column, each one block
    ' height plus the gap above the last.
    <Fact>
    Public Sub SecInsert_StacksSectionBlocks()
        AddBlock("D9C 1+000", 40, 10)
        AddBlock("D9C 1+050", 40, 10)
        Using Dlg As New TorneTix.SecInsert
            Dlg.Show()
            Dlg.AliLst.Items.Add("D9C")
            Dlg.AliLst.SelectedIndex = Dlg.AliLst.Items.Count - 1
            Assert.Equal(2, Dlg.SecLst.CheckedItems.Count)
            Dlg.InsHor.Text = "1000" : Dlg.InsVer.Text = "2000"
            Dlg.GapDis.Text = "5" : Dlg.MaxDis.Text = "500" : Dlg.DrwLay.Text = "D9CSections"
            Dlg.Accept.PerformClick()
        End Using
        Dim InsLst = Db.StubObjects().OfType(Of BlockReference)().Where(Function(r) Not r.IsErased AndAlso r.Layer = "D9CSections").OrderBy(Function(r) r.Position.Y).ToList
        Assert.Equal(2, InsLst.Count)
        Assert.Equal(New Point3d(1000, 2000, 0), InsLst(0).Position)
        Assert.Equal(New Point3d(1000, 2015, 0), InsLst(1).Position)
    End Sub

    ' The web elevation mesh rests on MeshIndex: four corners of a square give two faces.
    <Fact>
    Public Sub MeshIndex_SquareGivesTwoFaces()
        Dim PntLst As New List(Of Point3d) From {New Point3d(0, 0, 1), New Point3d(10, 0, 2), New Point3d(10, 10, 3), New Point3d(0, 10, 4)}
        Dim FacLst As List(Of Integer) = TorneTix.SupExtPoint3d.MeshIndex(PntLst)
        Assert.Equal(8, FacLst.Count)
        Assert.Equal(3, FacLst(0))
        Assert.Equal(3, FacLst(4))
        Assert.Equal({0, 1, 2, 3}, FacLst.Where(Function(v, i) i Mod 4 <> 0).Distinct.OrderBy(Function(v) v).ToArray)
    End Sub

End Class
