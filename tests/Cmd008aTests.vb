Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Cmd008a command modules, run behind their licence checks as a licensed user reaches them.</summary>
Public Class Cmd008aTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Runs a job with the prompts answered by the lines; returns the ids it added to the drawing.
    Private Shared Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of ObjectId)
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        Console.SetIn(New IO.StringReader(String.Join(vbLf, LinArr) & vbLf))
        JobAct()
        Return Db.StubObjects().Select(Function(o) o.ObjectId).Where(Function(i) Not OldIds.Contains(i)).ToList()
    End Function

    ' Adds a line to model space and returns it.
    Private Shared Function AddLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Line
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite).ObjectId, OpenMode.ForWrite)
            Dim NewLin As New Line(BegPnt, EndPnt)
            MdlSpc.AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
            Return NewLin
        End Using
    End Function

#Region "Jobs"

    <Fact>
    Public Sub CrvPntPntPnt_ThreePointsDrawTheArcThroughThem()
        Dim NewIds = RunJob(AddressOf TorneTix.CrvCmdUtils.PntPntPnt, "5000,0", "5010,10", "5020,0")
        Dim NewArc As Arc = NewIds.Select(Function(i) TryCast(i.GetObject(OpenMode.ForRead), Arc)).Single(Function(a) a IsNot Nothing)
        Assert.Equal(5010.0, NewArc.Center.X, 6)
        Assert.Equal(0.0, NewArc.Center.Y, 6)
        Assert.Equal(10.0, NewArc.Radius, 6)
    End Sub

    <Fact>
    Public Sub ExtDataCopy_TargetTakesTheSourceValues()
        Dim SrcLin = AddLine(New Point3d(6000, 0, 0), New Point3d(6010, 0, 0))
        Dim TrgLin = AddLine(New Point3d(6000, 5, 0), New Point3d(6010, 5, 0))
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_XDATA")
            Dim SrcEnt As Entity = SrcLin.ObjectId.GetObject(OpenMode.ForWrite)
            TorneTix.SupExtEntity.SetExtended(SrcEnt, New Dictionary(Of String, String) From {{"NAME", "MH-7"}, {"RIM", "101.5"}}, "DSMW_XDATA")
            Trn.Commit()
        End Using
        RunJob(AddressOf TorneTix.ExtDataCmds.Commands, "Copy", SrcLin.Handle.ToString(), TrgLin.Handle.ToString(), "Yes")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim TrgDic = TorneTix.SupExtEntity.GetExtended(TrgLin.ObjectId.GetObject(OpenMode.ForRead), "DSMW_XDATA")
            Assert.Equal("MH-7", TrgDic("NAME"))
            Assert.Equal("101.5", TrgDic("RIM"))
        End Using
    End Sub

    <Fact>
    Public Sub AliLabelStaOfs_DefinesTheLabelBlockEvenWhenNoAlignmentIsPicked()
        RunJob(AddressOf TorneTix.AliCmdUtils.LabelStaOfs, "")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            Assert.True(BlkTbl.Has("AliStaOfs"))
            Dim BlkRec As BlockTableRecord = BlkTbl("AliStaOfs").GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            Assert.Equal(2, EntLst.OfType(Of Line).Count)
            Dim TagLst = EntLst.OfType(Of AttributeDefinition).Select(Function(a) a.Tag).ToList()
            Assert.Equal({"STATION", "OFFSET"}, TagLst)
            Dim OfsDef = EntLst.OfType(Of AttributeDefinition).Single(Function(a) a.Tag = "OFFSET")
            Assert.Equal(-1.25, OfsDef.Position.Y, 6)
        End Using
    End Sub

    <Fact>
    Public Sub DrwParkParams_WholeAngleIsAcceptedWithOK()
        Using Dlg As New TorneTix.DrwParkCls
            Dlg.Show()
            Dlg.StaAng.Text = "60"
            Dlg.StaLen.Value = 18.5D
            Dlg.Accept.PerformClick()
            Assert.Equal(System.Windows.Forms.DialogResult.OK, Dlg.DialogResult)
            Assert.False(Dlg.Visible)
            Assert.Equal(60, TorneTix.SupExtStrings.ToInteger(Dlg.StaAng.Text))
        End Using
    End Sub

#End Region

End Class
