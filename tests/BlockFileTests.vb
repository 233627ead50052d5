Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Jobs that load the block files shipped beside the plug-in, and jobs that read drawings the host saved, run behind their licence checks.</summary>
Public Class BlockFileTests

    ' The text of each attribute of an insert, by tag.
    Private Shared Function AtrTxt(ByVal BlkRef As BlockReference) As Dictionary(Of String, String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return TorneTix.SupExtBlockRef.GetAttributes(BlkRef)
        End Using
    End Function

    ' PntIntDis: the point symbol loads from the points folder; the new point shows its number,
    ' description and elevation (the symbol's field on the insert's Z) on the current layer.
    <Fact>
    Public Sub PntIsectDisDis_PostsThePointWithTheShippedSymbol()
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(AddressOf TorneTix.PntCmdUtils.IsectDisDis, "0,0", "10", "10,0", "10", "5,5", "12", "TREE")
        Dim NewRef = Db.StubObjects().OfType(Of BlockReference).Where(Function(b) Not OldIds.Contains(b.ObjectId) AndAlso Not b.IsErased).Single()
        Assert.Equal(TorneTix.MapDefault.PntSymNam, NewRef.Name)
        Assert.Equal(5.0, NewRef.Position.X, 6) : Assert.Equal(Math.Sqrt(75), NewRef.Position.Y, 6)
        Dim AtrDic = AtrTxt(NewRef)
        Assert.True(IsNumeric(AtrDic("POINT")))
        Assert.Equal("TREE", AtrDic("DESCRIPTION"))
        Assert.Equal("12.000", AtrDic("ELEVATION"))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal(CType(Db.Clayer.GetObject(OpenMode.ForRead), LayerTableRecord).Name, NewRef.Layer)
        End Using
    End Sub

End Class
