Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The map export dialog writing OSM, GML, FLT and PLN files that read back, run behind its licence check.</summary>
Public Class MapExportFormatTests

    ' MapFilExp: a 3D line exported by the dialog to OSM (its ways carry the login name when
    ' USERS1 is empty), GML (well formed, the id on the LineString) and FLT and PLN, whose
    ' LF-ended lines read back to the same vertices. (The name's apostrophe and ampersand leave
    ' the GML well formed.)
    <Fact>
    Public Sub MapExport_OsmGmlFltAndPlnFilesAreWrittenAndReadBack()
        RunJob(Sub() TorneTix.Project.DwgCodeSet("UTM84-33N"))
        Dim VtxLst As New List(Of Point3d) From {New Point3d(500000, 5000000, 1), New Point3d(500010, 5000000, 2), New Point3d(500010, 5000010, 3)}
        Dim FigPly As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection(VtxLst.ToArray()), False)
        Dim FigHnd = AddEnt(FigPly)
        Dim FilBas = Path.Combine(Path.GetTempPath(), "MapExport_O'Brien&" & Guid.NewGuid().ToString("N"))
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

End Class
