Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Jobs that failed here when tried by use (map files, pipes), run behind their licence checks.</summary>
Public Class MoreFaultTests

    ' MapFilExp: a 3D line exported by the dialog to OSM (its ways carry the login name when
    ' USERS1 is empty), GML (well formed, the id on the LineString) and FLT and PLN, whose
    ' LF-ended lines read back to the same vertices.
    <Fact>
    Public Sub MapExport_OsmGmlFltAndPlnFilesAreWrittenAndReadBack()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim VtxLst As New List(Of Point3d) From {New Point3d(500000, 5000000, 1), New Point3d(500010, 5000000, 2), New Point3d(500010, 5000010, 3)}
        Dim FigPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection(VtxLst.ToArray()), False)
        Dim FigHnd = AddEnt(FigPly)
        Dim FilBas = Path.Combine(Path.GetTempPath(), "MoreFault_" & Guid.NewGuid().ToString("N"))
        For Each FilExt In {".osm", ".gml", ".flt", ".pln"}
            Using Dlg As New TorneTix.MapExport
                Dlg.Show()
                Dlg.OptOth.Checked = True
                RunJob(Sub() Dlg.ObjSel.PerformClick(), FigHnd)
                Dlg.TarFil.Text = FilBas & FilExt
                RunJob(Sub() Dlg.Accept.PerformClick())
                Assert.False(Dlg.Visible)
            End Using
        Next
        Assert.Equal(Environment.UserName, XDocument.Load(FilBas & ".osm").Descendants("way").Single().Attribute("user").Value)
        Dim GmlXml As New Xml.XmlDocument
        GmlXml.Load(FilBas & ".gml")
        Assert.Equal(FigPly.Handle.Value.ToString(), GmlXml.GetElementsByTagName("gml:LineString")(0).Attributes("gml:id").Value)
        RunJob(Sub() Call New TorneTix.MapFile().Import(FilBas & ".gml"))
        For Each FilExt In {".flt", ".pln"}
            Dim InpMap As New TorneTix.MapFile
            RunJob(Sub() InpMap.Import(FilBas & FilExt))
            Assert.Equal(VtxLst, TorneTix.SupExtEntity.Points(InpMap.Entities.Single(), 0))
        Next
    End Sub

    ' PipDrwSol, Solids: a 40 m pipe from invert 96 to 93 becomes a solid along its axis.
    <Fact>
    Public Sub PipDraw3DGeom_SolidRunsAlongThePipe()
        Dim PipHnd As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StrOid As New List(Of ObjectId)
            For Each StrX In {9700.0, 9740.0}
                StrOid.Add(TorneTix.ComPipes.AddStructure2D(New TorneTix.NetStructure With {.StrNam = "MF" & StrX, .RimLoc = New Point2d(StrX, 0), .StrDia = 1.2, .TypNam = "Cylinder", .RimElv = 100, .SmpElv = 95}).ObjectId)
            Next
            Dim NewPip As New TorneTix.NetPipe With {.PipNam = "P1", .PipSiz = 0.6, .PipThk = 0.1, .TypNam = "Cylinder",
                .BegPnt = New Point2d(9700, 0), .EndPnt = New Point2d(9740, 0), .BegInv = 96, .EndInv = 93, .BegOid = StrOid(0), .EndOid = StrOid(1)}
            PipHnd = TorneTix.ComPipes.AddPipe2D(NewPip).Handle.ToString()
            Trn.Commit()
        End Using
        Dim PipSol = NewEnts(Of Solid3d)(AddressOf TorneTix.PipCmdUtils.Draw3DGeom, PipHnd, "Solids", "No").Single()
        Dim SolExt = PipSol.GeometricExtents
        Assert.Equal(New Point3d(9720, 0, 94.5), SolExt.MinPoint + (SolExt.MaxPoint - SolExt.MinPoint) / 2)
        ' Its round section (radius 0.6) leans with the 3 in 40 fall: 3 + 1.2 cos, 40 + 1.2 sin.
        Assert.Equal(40.09, SolExt.MaxPoint.X - SolExt.MinPoint.X, 2)
        Assert.Equal(4.197, SolExt.MaxPoint.Z - SolExt.MinPoint.Z, 3)
    End Sub

End Class
