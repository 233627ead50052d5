Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Dlg009a dialogs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class Dlg009aTests

    Private Shared Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Adds a line to model space and returns its handle text.
    Private Shared Function AddLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Trn.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim MdlSpc As BlockTableRecord = Trn.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim NewLin As New Line(BegPnt, EndPnt)
            MdlSpc.AppendEntity(NewLin)
            Trn.AddNewlyCreatedDBObject(NewLin, True)
            Trn.Commit()
            Return NewLin.Handle.ToString()
        End Using
    End Function

    <Fact>
    Public Sub GenDmsConv_DmsToDecimal_KeepsSignOfDegrees()
        Using Frm As New Form, Pnl As New TorneTix.GenDmsConv
            Frm.Controls.Add(Pnl) : Frm.Show()
            Pnl.DmsLad.Value = -45 : Pnl.DmsLam.Value = 30 : Pnl.DmsLas.Value = 36
            Pnl.DmsLod.Value = 10 : Pnl.DmsLom.Value = 15 : Pnl.DmsLos.Value = 0
            Pnl.DmsCnv.PerformClick()
            Assert.Equal(-45.51, CDbl(Pnl.DmsLat.Text), 8)
            Assert.Equal(10.25, CDbl(Pnl.DmsLon.Text), 8)
        End Using
    End Sub

    <Fact>
    Public Sub GenDmsConv_DecimalToDms()
        Using Frm As New Form, Pnl As New TorneTix.GenDmsConv
            Frm.Controls.Add(Pnl) : Frm.Show()
            Pnl.TabCon.SelectedTab = CType(Pnl.BotLyo.Parent, TabPage)
            Pnl.DecLad.Value = 45.51D : Pnl.DecLod.Value = -10.25D
            Pnl.DecCnv.PerformClick()
            Assert.StartsWith("45°30'36", Pnl.DecLat.Text)
            Assert.StartsWith("-10°15'00", Pnl.DecLon.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DrwSlopeLines_DrawsOneLinePerStation()
        Dim PriHnd As String = AddLine(New Point3d(1000, 0, 0), New Point3d(1050, 0, 0))
        Dim SecHnd As String = AddLine(New Point3d(1000, 10, 0), New Point3d(1050, 10, 0))
        Dim OldCnt As Integer = Db.StubObjects().OfType(Of Line)().Count(Function(l) l.Layer = "DLG009A-SLOPE")
        Using Dlg As New TorneTix.DrwSlopeLines
            Dlg.Show()
            Console.SetIn(New IO.StringReader(PriHnd & vbLf))
            Dlg.PriSel.PerformClick()
            Console.SetIn(New IO.StringReader(SecHnd & vbLf))
            Dlg.SecSel.PerformClick()
            Dlg.BegEnd.Checked = True : Dlg.GrpGeo.Checked = False
            Dlg.TypEmb.Checked = False : Dlg.TypSlp.Checked = False
            Dlg.DrwLay.Text = "DLG009A-SLOPE"
            Dlg.BegSta.Text = "0" : Dlg.EndSta.Text = "50" : Dlg.LinSpc.Text = "20" : Dlg.MaxLen.Text = "100"
            Dlg.Accept.PerformClick()
        End Using
        ' Stations 0, 20, 40 and 50, each a line from the primary to the secondary line.
        Dim NewLin = Db.StubObjects().OfType(Of Line)().Where(Function(l) l.Layer = "DLG009A-SLOPE").ToList()
        Assert.Equal(4, NewLin.Count - OldCnt)
        Assert.Contains(NewLin, Function(l) Math.Abs(l.StartPoint.X - 1040) < 0.001 AndAlso Math.Abs(l.EndPoint.Y - 10) < 0.001)
    End Sub

    <Fact>
    Public Sub CrvCalcDia_DeltaRadius_SolvesCurve()
        Using Dlg As New TorneTix.CrvCalcDia
            Dlg.Show()
            Dlg.CmdLst.Text = "Delta, Radius"
            Dlg.DelAng.Text = "90" : Dlg.RadDis.Text = "100"
            Dlg.CalVal.PerformClick()
            Assert.Equal(157.07963268, CDbl(Dlg.ArcLen.Text), 6)
            Assert.Equal(141.42135624, CDbl(Dlg.ChdLen.Text), 6)
            Assert.Equal(100.0, CDbl(Dlg.TanDis.Text), 6)
        End Using
    End Sub

End Class
