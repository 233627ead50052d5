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

    ' Points.Add posts inserts of the point block only when the drawing defines it (no point
    ' block drawing is read here), so the block is defined as a user's drawing holds it.
    Private Shared Sub DefinePointBlock()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            If Not BlkTbl.Has(TorneTix.MapDefault.PntSymNam) Then
                Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, TorneTix.MapDefault.PntSymNam).GetObject(OpenMode.ForWrite)
                For Each AtrTag In {"POINT", "DESCRIPTION", "ELEVATION"}
                    Dim AtrDef As New AttributeDefinition(Point3d.Origin, "", AtrTag, AtrTag, ObjectId.Null)
                    BlkRec.AppendEntity(AtrDef)
                    Trn.AddNewlyCreatedDBObject(AtrDef, True)
                Next
            End If
            Trn.Commit()
        End Using
    End Sub

    ' The point inserts at the spot, with their POINT attribute text.
    Private Shared Function PointsAt(ByVal EasVal As Double, ByVal NorVal As Double) As List(Of String)
        Dim PntLst As New List(Of String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each BlkRef As BlockReference In Db.StubObjects().OfType(Of BlockReference)()
                If BlkRef.IsErased OrElse BlkRef.Position.DistanceTo(New Point3d(EasVal, NorVal, BlkRef.Position.Z)) > 0.001 Then Continue For
                For Each AtrOid As ObjectId In BlkRef.AttributeCollection
                    Dim AtrRef As AttributeReference = Trn.GetObject(AtrOid, OpenMode.ForRead)
                    If AtrRef.Tag = "POINT" Then PntLst.Add(AtrRef.TextString)
                Next
            Next
        End Using
        Return PntLst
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

    <Fact>
    Public Sub ParLegWriter_SelectedPolylineGivesItsCourses()
        Dim BndPln As Polyline = AddPline(0, New Point2d(5000, 5000), New Point2d(5000, 5100), New Point2d(5100, 5100), New Point2d(5100, 5000))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            CType(Trn.GetObject(BndPln.ObjectId, OpenMode.ForWrite), Polyline).Closed = True
            Trn.Commit()
        End Using
        Using Dlg As New TorneTix.ParLegWriter
            Dlg.Show()
            Console.SetIn(New IO.StringReader(BndPln.Handle.ToString() & vbLf & vbLf))
            Dlg.SelPln.PerformClick()
            Assert.StartsWith("Legal Description", Dlg.RtfBox.Text)
            Assert.Equal(4, Dlg.RtfBox.Text.Split({"a distance of 100.00 feet"}, StringSplitOptions.None).Length - 1)
            Assert.Contains("containing 10000.00 square feet or 0.230 acres", Dlg.RtfBox.Text)
            Assert.StartsWith("<b>Legal Description</b><br><br>Beginning", Dlg.RtfBox.GetHtml())
        End Using
    End Sub

    <Fact>
    Public Sub ParLegReader_CoursesDrawAsPolyline()
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Using Dlg As New TorneTix.ParLegReader
            Dlg.Show()
            Dlg.DesRaw.Text = "THENCE N 00°00'00"" E 100.00 FEET; THENCE S 90°00'00"" E 50.00 FEET; THENCE S 00°00'00"" W 100.00 FEET TO THE POINT OF BEGINNING."
            Dlg.PrcTxt.PerformClick()
            Assert.Equal("S900000E", Dlg.WrkGrd(0, 2).Value)
            Dlg.DrwRes.PerformClick()
        End Using
        Dim NewPln As Polyline = Db.StubObjects().OfType(Of Polyline)().Single(Function(p) Not OldIds.Contains(p.ObjectId))
        ' Rows start at 5000 N, 10000 E; the polyline is left open.
        Assert.Equal(4, NewPln.NumberOfVertices)
        Assert.True(NewPln.GetPoint2dAt(2).IsEqualTo(New Point2d(10050, 5100)))
        Assert.True(NewPln.GetPoint2dAt(3).IsEqualTo(New Point2d(10050, 5000)))
    End Sub

    <Fact>
    Public Sub PntAddDialog_ProcessPostsPointAndAdvancesNumber()
        DefinePointBlock()
        Using Dlg As New TorneTix.PntAddDialog
            Dlg.Show()
            Dlg.PntNum.Text = "9001" : Dlg.PntNor.Text = "7000.5" : Dlg.PntEas.Text = "3000.25"
            Dlg.PntElv.Text = "12.5" : Dlg.PntDes.Text = "IRON ROD"
            Dlg.Process.PerformClick()
            Assert.Equal("9002", Dlg.PntNum.Text)
        End Using
        Assert.Equal({"9001"}, PointsAt(3000.25, 7000.5).ToArray)
    End Sub

    <Fact>
    Public Sub PntAddGrid_PostsOnePointPerGridNode()
        DefinePointBlock()
        Using Dlg As New TorneTix.PntAddGrid
            Dlg.Show()
            Dlg.LowNor.Text = "8000" : Dlg.HghNor.Text = "8010" : Dlg.IntVer.Text = "5"
            Dlg.LowEas.Text = "4000" : Dlg.HghEas.Text = "4006" : Dlg.IntHor.Text = "3"
            Dlg.PntElv.Text = "1.0"
            Dlg.Accept.PerformClick()
        End Using
        For Each NorVal As Double In {8000, 8005, 8010}
            For Each EasVal As Double In {4000, 4003, 4006}
                Assert.Equal(1, PointsAt(EasVal, NorVal).Count)
            Next
        Next
    End Sub

    <Fact>
    Public Sub PlcIndexLayer_SplitsContoursIntoMajorAndMinor()
        Dim MajPln As Polyline = AddPline(100.0, New Point2d(6000, 0), New Point2d(6010, 0))
        Dim MinPln As Polyline = AddPline(90.0, New Point2d(6000, 5), New Point2d(6010, 5))
        Using Dlg As New TorneTix.PlcIndexLayer
            Dlg.Show()
            Dlg.MajInt.Text = "20" : Dlg.MajLay.Text = "DLG009B-MAJ" : Dlg.MinLay.Text = "DLG009B-MIN"
            Console.SetIn(New IO.StringReader(MajPln.Handle.ToString() & " " & MinPln.Handle.ToString() & vbLf))
            Dlg.SelPol.PerformClick()
            Dlg.Accept.PerformClick()
        End Using
        Assert.Equal("DLG009B-MAJ", MajPln.Layer)
        Assert.Equal("DLG009B-MIN", MinPln.Layer)
    End Sub

End Class
