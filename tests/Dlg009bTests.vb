Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Dlg009b point and polyline dialogs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class Dlg009bTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds a lightweight polyline at the elevation to model space and returns it.
    Private Shared Function AddPline(ByVal ElvVal As Double, ByVal ParamArray PntArr() As Point2d) As Polyline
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

    <Fact>
    Public Sub PlcElevLabel_SelectedPolylineTakesItsElevationLinetype()
        Dim NewPln As Polyline = AddPline(412.3, New Point2d(3000, 0), New Point2d(3100, 0))
        Using Dlg As New TorneTix.PlcElevLabel
            Dlg.Show()
            Dlg.NumDec.Text = "2"
            Console.SetIn(New IO.StringReader(NewPln.Handle.ToString() & vbLf & vbLf))
            Dlg.SelPol.PerformClick()
        End Using
        Assert.Equal("412.30", NewPln.Linetype)
        Dim LtpTbl As LinetypeTable = Db.LinetypeTableId.GetObject(OpenMode.ForRead)
        Assert.True(LtpTbl.Has("412.30"))
        Dim LtpRec As LinetypeTableRecord = LtpTbl("412.30").GetObject(OpenMode.ForRead)
        Assert.Equal("412.30", LtpRec.TextAt(1))
    End Sub

End Class
