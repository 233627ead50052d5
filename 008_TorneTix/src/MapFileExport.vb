' Writes the map's entities in `_EntLst` to one file, or to a set of files, whose format is chosen
' by the upper-cased extension of the target name. Each format branch walks `_EntLst` in order and
' reads each entity's vertices through `SupExtEntity.Points` or through `ExpPoints`, which also
' closes rings. Each loop is wrapped in `ProgressInit`, one `ProgressBump` per entity and
' `ProgressStop` on the active editor. The GeoJSON, GPX and OSM branches first need a drawing
' coordinate code from `Project.DwgCodeGet` so they can project vertices to lat/lon with
' `ProjectX`. Without that code they write nothing and make `Export` return False. The SHP branch
' splits entities by geometry kind and writes a .shp, .shx, .dbf and optional .prj for each kind.
Imports System.IO
Imports System.Text
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class MapFile

    ''' =====================================================================================================================
    ''' Saves the current map to new file.
    Public Function Export(FilNam As String) As Boolean

        ' Starts True and is set False only by the branches that need a drawing coordinate code
        ' and find none. Exceptions from file access are not caught in this method, so they reach
        ' the caller instead of turning into a False result.
        Dim SavOk As Boolean = True
        ' Start time, used for the elapsed seconds shown when the export finishes.
        Dim SavTim As Date = DateAndTime.Now

        ' `DoEvents` lets the editor paint the message before the long writing work blocks the UI
        ' thread.
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Writing Shape File ... ", False)
        SupGenSystem.DoEvents()

        ' Base name without folder or extension. It is used only to name the DBF tables of the SHP
        ' branch.
        Dim FilNamSav As String = Path.GetFileNameWithoutExtension(FilNam)

        ''' ===========================================================================================================================
        '''  Save map file.
        Select Case Path.GetExtension(FilNam).ToUpper
            ' Blanking-style text. For each entity there is a header line with the vertex count
            ' and ",1", then one "X,Y" line per vertex. Z is dropped.
            Case ".BLN"

                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                ' `Encoding.Default` writes in the system's ANSI code page. The False argument
                ' overwrites any existing file instead of appending.
                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst
                        ' `ExpPoints` repeats the first vertex of a closed entity. A closed
                        ' triangle therefore gives four points and the header line "4,1", so the
                        ' ring closes in the file.
                        Dim Pnts = ExpPoints(Ent, 0)
                        SavDat.WriteLine(Pnts.Count.ToString & ",1")
                        For Each Pnt In Pnts
                            SavDat.WriteLine(String.Format("{0},{1}", Pnt.X, Pnt.Y))
                        Next
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    SavDat.Close()

                End Using

            ' Breakline text. Each vertex goes on its own "X Y Z" line, and the first vertex of
            ' each entity is marked with "S" so a reader can tell where one breakline ends and the
            ' next begins.
            Case ".FLT"

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                    SavDat.WriteLine("# Autodesk User Defined Breakline File")
                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst
                        ' Uses `SupExtEntity.Points` directly, not `ExpPoints`, so a closed
                        ' entity's first vertex is not repeated here.
                        Dim Pnts = SupExtEntity.Points(Ent, 0)
                        For Idx = 0 To Pnts.Count - 1
                            Dim Pnt = Pnts(Idx)
                            ' For vertices (1,2,3) and (4,5,6) of one entity, this writes "S1 2 3"
                            ' and then " 4 5 6". The leading space keeps the columns aligned with
                            ' the "S" lines.
                            Dim Svr = CStr(IIf(Idx = 0, "S", " "))
                            SavDat.WriteLine(Svr + String.Format("{0} {1} {2}", Pnt.X, Pnt.Y, Pnt.Z))
                        Next
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    SavDat.Close()

                End Using

            ' GeoJSON FeatureCollection in WGS84 lat/lon. The whole text is built in memory and
            ' only written once every feature has been added, so a missing coordinate code leaves
            ' no file behind.
            Case ".GEOJSON"

                ' A GeoJSON file must carry geographic coordinates, so without a drawing
                ' coordinate system nothing is written.
                Dim DwgCod As String = Project.DwgCodeGet
                If DwgCod.IsValid Then

                    Dim EntCnt As Integer = 0

                    Dim SavCvs As New StringBuilder(100000)
                    ' The text is built with single quotes and turned into double quotes on write,
                    ' so literals need no escaping. Quotes and backslashes inside a value or text
                    ' are escaped first, so they are not turned.
                    SavCvs.AppendLine("{'type': 'FeatureCollection', 'features': [")

                    ' `ProjectX` converts from the drawing system to "LL84" and is disposed at the
                    ' end of the `Using`, after the last entity has been projected.
                    Using Prjn As New ProjectX(DwgCod, "LL84")

                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                        For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                            ' `ExpPoints` repeats the first vertex of a closed shape, so a polygon
                            ' ring ends on its starting point as GeoJSON requires.
                            Dim Vrts = ExpPoints(Ent, -1)
                            ' GeoJSON's right-hand rule wants exterior rings counter-clockwise, so
                            ' a ring found to be clockwise is reversed before projection.
                            If SupExtPoint3d.Clockwise(Vrts) Then Vrts.Reverse()
                            ' In the projected points X is longitude and Y is latitude. This
                            ' matches GeoJSON's [lon, lat] order written below.
                            Dim VrtsLtLn = Prjn.ToLatLon(Vrts)

                            ' Feature properties come from the entity's DSMW_XDATA extended data.
                            Dim Atts = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")
                            If SupExtEntity.HasText(Ent) Then
                                Atts.Add("text", SupExtEntity.GetText(Ent, False))
                            Else
                                ' A text entity adds its text as a "text" property. Any other
                                ' entity without attributes gets its handle in hexadecimal, so
                                ' every feature carries at least one property.
                                If Atts.Count = 0 Then Atts.Add("handle", Ent.ObjectId.Handle.Value.ToString("X"))
                            End If

                            SavCvs.AppendLine(StrDup(1, vbTab) + "{'type': 'Feature', 'geometry': {")

                            ' One vertex is written as a Point. More vertices become a LineString,
                            ' or a Polygon when the projected list is closed. A Polygon's
                            ' coordinates are an array of rings, hence the extra bracket level for
                            ' its single ring.
                            If VrtsLtLn.Count = 1 Then
                                SavCvs.AppendLine(StrDup(2, vbTab) + "'type': 'Point', 'coordinates':")
                                SavCvs.AppendLine(StrDup(3, vbTab) + "[" & VrtsLtLn(0).X.ToString & ", " & VrtsLtLn(0).Y.ToString & "]")
                            Else
                                If VrtsLtLn.IsClosed = False Then
                                    SavCvs.AppendLine(StrDup(2, vbTab) + "'type': 'LineString', 'coordinates': [")
                                Else
                                    SavCvs.AppendLine(StrDup(2, vbTab) + "'type': 'Polygon', 'coordinates': [[")
                                End If
                                For Idx = 0 To VrtsLtLn.Count - 1
                                    SavCvs.Append(StrDup(3, vbTab) + "[" & VrtsLtLn(Idx).X.ToString & ", " & VrtsLtLn(Idx).Y.ToString & "]")
                                    ' Every vertex but the last is followed by a comma. For three
                                    ' vertices, the first two lines end in "," and the third ends
                                    ' in nothing.
                                    SavCvs.AppendLine(CStr(IIf(Idx < VrtsLtLn.Count - 1, ",", "")))
                                Next
                                If VrtsLtLn.IsClosed = False Then
                                    SavCvs.AppendLine(StrDup(2, vbTab) + "]")
                                Else
                                    SavCvs.AppendLine(StrDup(2, vbTab) + "]]")
                                End If
                            End If
                            ' Closes the geometry object and opens the properties object of the
                            ' same feature.
                            SavCvs.AppendLine(StrDup(2, vbTab) + "},'properties': {")
                            For Each Att In Atts
                                ' Every property except the last is followed by a comma.
                                SavCvs.AppendLine(StrDup(3, vbTab) + "'" & Att.Key & "': '" & Att.Value.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)).Replace("'", "\u0027") & "'" & CStr(IIf(Att.Key <> Atts.Last.Key, ",", "")))
                            Next
                            SavCvs.AppendLine(StrDup(2, vbTab) + "}")
                            SavCvs.AppendLine(StrDup(1, vbTab) + "}")

                            EntCnt = EntCnt + 1
                            ' Features are separated by a comma line that is written after every
                            ' feature except the last. With three entities, commas follow the
                            ' first and second only. An empty list gives just the opening and
                            ' closing lines.
                            If EntCnt < _EntLst.Count Then SavCvs.AppendLine(StrDup(1, vbTab) + ",")

                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                        Next

                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    End Using

                    ' Closes the features array and the collection object opened before the loop.
                    SavCvs.AppendLine("]}")
                    ' `UTF8Encoding(False)` writes UTF-8 without a byte-order mark.
                    Using SavDat As New StreamWriter(FilNam, False, New System.Text.UTF8Encoding(False))
                        SavDat.Write(SavCvs.ToString.Replace("'", Chr(34)))
                        SavDat.Close()
                        SavOk = True
                    End Using

                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "Drawing System Not Set, File Not Created !!!", True)
                    SavOk = False
                End If

            ' GML FeatureCollection in drawing coordinates, tagged with the EPSG code of the
            ' drawing. Unlike the GeoJSON, GPX and OSM branches, it does not check the code before
            ' writing, and `SavOk` stays True.
            Case ".GML"

                Dim GmlFil As String = FilNam
                ' Overall extents of all exported entities, written as the collection's bounding
                ' envelope.
                Dim DwgExt As Extents3d = SupExtEntity.Extents(_EntLst)
                Dim DwgCod As String = Project.DwgCodeGet
                Dim GmlCvs As New StringBuilder(100000)
                Dim GmlAtt As New StringBuilder(1000)

                ' The schema location is the output name with a .xsd extension. The .xsd itself is
                ' not written here.
                Dim XsdGml As String = Path.ChangeExtension(GmlFil, ".xsd")
                ' The name is escaped, so an apostrophe or ampersand in it is not turned or left bare.
                Dim XsdNam As String = Security.SecurityElement.Escape(Path.GetFileNameWithoutExtension(XsdGml))

                ' Spaces in the base name are replaced by underscores.
                Dim GmlNam As String = Path.GetFileNameWithoutExtension(GmlFil).Replace(" ", "_")

                ' The markup is built with single quotes and, like the GeoJSON text, has them
                ' turned into double quotes when the file is written.
                GmlCvs.AppendLine(StrDup(0, vbTab) + "<?xml version='1.0' encoding='UTF-8'?>")
                GmlCvs.AppendLine(StrDup(0, vbTab) + "<gml:FeatureCollection xmlns:xsi='http://www.w3c.org/2001/XMLSchema-instance' xsi:schemaLocation='" & XsdNam & ".xsd' xmlns:ogr='http://ogr.maptools.org/' xmlns:gml='http://www.opengis.net/gml'>")

                ’ Write out coordinate system and extents
                GmlCvs.AppendLine(StrDup(1, vbTab) + "<gml:boundedBy>")
                ' The envelope is three-dimensional, and its srsName is the "EPSG:" prefix
                ' followed by the drawing code.
                GmlCvs.AppendLine(StrDup(2, vbTab) + "<gml:Envelope srsName='EPSG:" & DwgCod & "' srsDimension='3'>")
                ' The envelope corners are written Y, X, Z, while the vertex positions below are
                ' written X, Y, Z.
                GmlCvs.AppendLine(StrDup(3, vbTab) + String.Format("<gml:lowerCorner>{0} {1} {2}</gml:lowerCorner>", DwgExt.MinPoint.Y, DwgExt.MinPoint.X, DwgExt.MinPoint.Z))
                GmlCvs.AppendLine(StrDup(3, vbTab) + String.Format("<gml:upperCorner>{0} {1} {2}</gml:upperCorner>", DwgExt.MaxPoint.Y, DwgExt.MaxPoint.X, DwgExt.MaxPoint.Z))
                GmlCvs.AppendLine(StrDup(2, vbTab) + "</gml:Envelope>")
                GmlCvs.AppendLine(StrDup(1, vbTab) + "</gml:boundedBy>")

                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Exporting: ", _EntLst.Count)

                For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                    ' Vertices are taken without `ExpPoints`, so a closed entity's first point is
                    ' not repeated in its posList.
                    Dim Vrts = SupExtEntity.Points(Ent, 0)
                    GmlCvs.AppendLine(StrDup(1, vbTab) + "<gml:featureMember>")

                    If Vrts.Count = 1 Then
                        ’ Write out the ID for the point
                        GmlCvs.AppendLine(StrDup(2, vbTab) + "<gml:Point gml:id='" & CStr(Ent.ObjectId.Handle.Value) & "' srsName='http://www.opengis.net/def/crs/EPSG/0/" & DwgCod & "'>")
                        ' A single-vertex entity becomes a `gml:Point`. Its `gml:id` is the entity
                        ' handle in decimal, and its srsName is the EPSG URI form.
                        GmlCvs.AppendLine(StrDup(3, vbTab) + String.Format("<gml:pos srsDimension='3'>{0} {1} {2}</gml:pos>", Vrts(0).X, Vrts(0).Y, Vrts(0).Z))
                        GmlCvs.AppendLine(StrDup(2, vbTab) + "</gml:Point>")

                    Else

                        ' `Pos` collects all vertices as one space-separated list. Vertices
                        ' (1,2,3) and (4,5,6) give "1 2 3 4 5 6", with a space added before every
                        ' vertex but the first.
                        Dim Pos = ""
                        For Idx = 0 To Vrts.Count - 1
                            Pos = Pos & IIf(Idx > 0, " ", "")
                            Pos = Pos & String.Format("{0} {1} {2}", Vrts(Idx).X, Vrts(Idx).Y, Vrts(Idx).Z)
                        Next

                        ’ Write out the Multi Curve Property for the line
                        GmlCvs.AppendLine(StrDup(2, vbTab) + "<gml:curveProperty>")
                        GmlCvs.AppendLine(StrDup(3, vbTab) + "<gml:LineString gml:id='" & CStr(Ent.ObjectId.Handle.Value) & "' srsName='EPSG:" & DwgCod & "' srsDimension='3'>")
                        ' Each entity with more than one vertex becomes a LineString inside a
                        ' `curveProperty`. Closed shapes are still written as lines, not polygons.
                        GmlCvs.AppendLine(StrDup(4, vbTab) + "<gml:posList>" & Pos.Trim & "</gml:posList>")
                        GmlCvs.AppendLine(StrDup(3, vbTab) + "</gml:LineString>")
                        GmlCvs.AppendLine(StrDup(2, vbTab) + "</gml:curveProperty>")

                    End If

                    GmlCvs.AppendLine(StrDup(1, vbTab) + "</gml:featureMember>")

                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                Next

                GmlCvs.AppendLine(StrDup(0, vbTab) + "</gml:FeatureCollection>")

                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                ' `File.WriteAllText` without an encoding writes UTF-8 without a byte-order mark,
                ' which matches the encoding named in the XML declaration.
                System.IO.File.WriteAllText(GmlFil, GmlCvs.ToString.Replace("'", Chr(34)))

            ' GPX 1.1 in WGS84. Single vertices become waypoints and all other entities become
            ' tracks with one segment each.
            Case ".GPX"

                Dim DwgCod = Project.DwgCodeGet
                ' GPX needs lat/lon, so nothing is written without a drawing coordinate system.
                If DwgCod.IsValid Then

                    Using SavDat As New StreamWriter(FilNam, False, New System.Text.UTF8Encoding(False))

                        Using Prjn As New ProjectX(DwgCod, "LL84")

                            ' https://www.topografix.com/GPX/1/1/gpx.xsd

                            SavDat.WriteLine("<?xml version='1.0' encoding='utf-8'?>")
                            ' Unlike the GeoJSON and GML branches, the GPX text keeps its
                            ' single-quoted attributes, which XML accepts as they are. The
                            ' application's own version number is written into the creator
                            ' attribute.
                            SavDat.WriteLine("<gpx version='1.1' creator='AlreMex MapWorks http://www.mapworks-vendor.example " & My.Application.Info.Version.ToString & "'>")

                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                            For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                                ' Uses `Points` rather than `ExpPoints`, so the first point of a
                                ' closed entity is not repeated in its track.
                                Dim Vrts = SupExtEntity.Points(Ent, 0)
                                Dim VrtsLtLn = Prjn.ToLatLon(Vrts)

                                ' The UTC time is taken once per entity, so every track point of
                                ' one entity carries the same timestamp.
                                Dim TimStr = DateAndTime.Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")

                                Dim Atts = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")
                                ' A waypoint gets only lat and lon. Latitude is the projected Y
                                ' and longitude is the projected X, and no elevation or time is
                                ' written for it.
                                If VrtsLtLn.Count = 1 Then
                                    SavDat.WriteLine("  <wpt lat='" & VrtsLtLn(0).Y.ToString & "' lon='" & VrtsLtLn(0).X.ToString & "'></wpt>")
                                Else
                                    SavDat.WriteLine("  <trk>")
                                    ' The track name is the entity handle, so each track can be
                                    ' matched back to its drawing object.
                                    SavDat.WriteLine("    <name>" & Ent.ObjectId.Handle.ToString & "</name>")
                                    SavDat.WriteLine("    <trkseg>")
                                    For Each Pnt In VrtsLtLn
                                        SavDat.Write("      <trkpt lat='" & Pnt.Y.ToString & "' lon='" & Pnt.X.ToString & "'>")
                                        SavDat.Write("<ele>" & Pnt.Z.ToString & "</ele>")
                                        SavDat.Write("<time>" & TimStr & "</time>")
                                        SavDat.WriteLine("</trkpt>")
                                    Next
                                    ' Attribute values are XML-escaped with
                                    ' `SecurityElement.Escape`, and the attribute keys are used
                                    ' directly as element names. Only tracks carry attributes;
                                    ' waypoints get none.
                                    If Atts.Count > 0 Then
                                        SavDat.WriteLine("      <extensions>")
                                        For Each Att In Atts
                                            SavDat.Write("    <" & Att.Key & ">")
                                            SavDat.Write(Security.SecurityElement.Escape(Att.Value))
                                            SavDat.WriteLine("</" & Att.Key & ">")
                                        Next
                                        SavDat.WriteLine("      </extensions>")
                                    End If
                                    SavDat.WriteLine("    </trkseg>")
                                    SavDat.WriteLine("  </trk>")
                                End If

                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                            Next

                            SavDat.WriteLine("</gpx>")

                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                        End Using

                        ' Closes the writer once the projection has been disposed and `</gpx>` has
                        ' been written.
                        SavDat.Close()
                        SavOk = True

                    End Using

                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "Drawing System Not Set, File Not Created !!!", True)
                    SavOk = False
                End If

            ' One block per entity: a line with the entity handle in decimal, one "  X  Y  Z" line
            ' per vertex with two decimals each, then "END". For example, 1234.567 is written as
            ' 1234.57.
            Case ".LF"

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst
                        Dim Pnts = SupExtEntity.Points(Ent, 0)
                        SavDat.WriteLine(Ent.ObjectId.Handle.Value.ToString)
                        For Each Pnt In Pnts
                            SavDat.WriteLine(String.Format("  {0}  {1}  {2}", Format(Pnt.X, "0.00"), Format(Pnt.Y, "0.00"), Format(Pnt.Z, "0.00")))
                        Next
                        SavDat.WriteLine("END")
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    SavDat.Close()

                End Using

            ' MapInfo Interchange pair. The .mif holds the header and the geometry, and the .mid
            ' holds one attribute row per entity, in the same entity order.
            Case ".MIF"

                Dim Flds As New List(Of String)
                Dim Cols As New Dictionary(Of String, Integer)

                ' Each object's DSMW_XDATA gives the columns, as wide as their longest value, and
                ' its row of the .mid, the values quoted in column order.
                Dim EntAtts As New List(Of Dictionary(Of String, String))
                For Each Ent As Teigha.DatabaseServices.Entity In _EntLst
                    Dim Atts = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")
                    For Each Att In Atts
                        ' Widths start at 1, so a column whose values are all empty is still
                        ' declared as char(1). Values "AB" and "ABCDE" under one key give char(5).
                        Cols(Att.Key) = Math.Max(If(Cols.ContainsKey(Att.Key), Cols(Att.Key), 1), Att.Value.Length)
                    Next
                    EntAtts.Add(Atts)
                Next
                For Each Atts In EntAtts
                    ' Each row lists every column in the dictionary's key order, with an empty
                    ' value where this entity lacks that key. The header's column list below uses
                    ' the same order.
                    Flds.Add(String.Join(",", Cols.Keys.Select(Function(Key) If(Atts.ContainsKey(Key), Atts(Key), "").InQuotes(""""))))
                Next

                ''http://www.manifold.net/doc/mfd8/about_importing_arc_info_coverage_layers.htm

                Dim Extnts = SupExtEditor.Extents(SupExtEditor.ActEdt)

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    ' The header is fixed: version 300, Windows Latin 1 text, comma delimiter, a
                    ' non-earth plane in feet.
                    SavDat.WriteLine("VERSION 300")
                    SavDat.WriteLine("Charset " + ("WindowsLatin1").InQuotes(""""))
                    SavDat.WriteLine("DELIMITER " + (",").InQuotes(""""))

                    SavDat.WriteLine("CoordSys Nonearth")
                    SavDat.WriteLine("Units " + ("Feet").InQuotes(""""))

                    SavDat.WriteLine(String.Format("Bounds ({0},{1}) ({2},{3})", Extnts.MinPoint.X, Extnts.MinPoint.Y, Extnts.MaxPoint.X, Extnts.MaxPoint.Y))
                    ' The column count and the column lines must agree with the value count of
                    ' each .mid row. Both are taken from the same `Cols` dictionary.
                    SavDat.WriteLine("Columns " & Cols.Count)
                    For Each Col In Cols
                        SavDat.WriteLine(String.Format("  {0} char({1})", Col.Key, Col.Value))
                    Next

                    SavDat.WriteLine("DATA")

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                        ' `ExpPoints` repeats the first vertex of a closed entity. The REGION test
                        ' below depends on that to recognise closed shapes.
                        Dim Pnts = ExpPoints(Ent, 0)

                        ' One point gives a POINT, two give a LINE, and three or more give a
                        ' REGION when the first and last vertices coincide within 1E-8, or a PLINE
                        ' otherwise. Entities with no vertices fall into the PLINE case with a
                        ' count of 0.
                        If Pnts.Count = 1 Then
                            SavDat.WriteLine(String.Format("POINT {0} {1}", Pnts(0).X, Pnts(0).Y))
                        ElseIf Pnts.Count = 2 Then
                            SavDat.WriteLine(String.Format("LINE {0} {1} {2} {3}", Pnts(0).X, Pnts(0).Y, Pnts(1).X, Pnts(1).Y))
                        Else
                            If PntEqual(Pnts(0), Pnts(Pnts.Count - 1), False, 0.00000001) Then
                                SavDat.WriteLine("REGION 1")
                                ' A region is written as one polygon. Its point count goes on its
                                ' own line, and the repeated closing point is included in the
                                ' count.
                                SavDat.WriteLine(Pnts.Count)
                            Else
                                SavDat.WriteLine("PLINE " & Pnts.Count)
                            End If
                            For Each Pnt In Pnts
                                SavDat.WriteLine(String.Format("{0} {1}", Pnt.X, Pnt.Y))
                            Next
                        End If

                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    SavDat.Close()

                End Using

                ' The .mid file has the same name as the .mif, with a .mid extension.
                Dim FilNamMid = Path.ChangeExtension(FilNam, ".mid")

                Using SavDat As New StreamWriter(FilNamMid, False, System.Text.Encoding.Default)

                    ' With no attribute columns, the .mid file is still created, but left empty.
                    If Cols.Count > 0 Then
                        For Each Fld In Flds
                            SavDat.WriteLine(Fld)
                        Next
                    End If

                    SavDat.Close()

                End Using

            ' Text file with a fixed header, one record per entity, then "999" and "FINISH". Each
            ' record has a header line followed by one line per vertex, with X, Y and Z side by
            ' side in 23-character fields.
            Case ".MOS"    ’ MADCAP

                Dim EntCnt As Integer = 0

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    SavDat.WriteLine("MOSS")
                    ' The GENIO line carries the output name without folder or extension.
                    SavDat.WriteLine("GENIO," & Path.GetFileNameWithoutExtension(FilNam))
                    SavDat.WriteLine("017,NORM")
                    ' Each coordinate field is 23 characters wide with 17 digits. "E16" gives one
                    ' digit, 16 decimals and a three-digit exponent, so 1234.5 becomes
                    ' 1.2345000000000000E+003. Swapping E for D gives the Fortran double form. A
                    ' negative value takes "E15", one decimal fewer, so its sign keeps it 23 wide.
                    SavDat.WriteLine("001FORMAT(3D23.17)")
                    SavDat.WriteLine("003,ORDR,4=1,1,2,3,")

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Exporting: ", _EntLst.Count)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                        ' Entities with no vertices write no record, but `EntCnt` still increases
                        ' below, so record numbers can skip.
                        Dim Vrts = SupExtEntity.Points(Ent, 0)
                        If Vrts.Count > 0 Then

                            Dim Y = ""
                            Dim X = ""
                            Dim Z = ""

                            ' The record number is the entity's zero-based position in `_EntLst`,
                            ' written in hexadecimal. The tenth entity gives "9" and the eleventh
                            ' gives "A".
                            Dim RecNum As String = Conversion.Hex(EntCnt)
                            SavDat.WriteLine("080," & RecNum & ",7=3")
                            For Each Pnt In Vrts
                                ' For example, -2.5 formatted with "E15" becomes
                                ' -2.500000000000000D+000, which is 23 characters like a positive
                                ' value formatted with "E16".
                                Y = Pnt.Y.ToString(If(Pnt.Y < 0, "E15", "E16")).Replace("E", "D")
                                X = Pnt.X.ToString(If(Pnt.X < 0, "E15", "E16")).Replace("E", "D")
                                Z = Pnt.Z.ToString(If(Pnt.Z < 0, "E15", "E16")).Replace("E", "D")
                                SavDat.WriteLine(X + Y + Z)
                            Next
                            ' After the vertices, one more line is written with X and Y zero and
                            ' the Z of the record's last vertex.
                            Y = (0).ToString("E16").Replace("E", "D")
                            X = (0).ToString("E16").Replace("E", "D")
                            SavDat.WriteLine(X + Y + Z)

                        End If

                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                        ' Counted for every entity, including those without vertices, so the
                        ' hexadecimal record numbers follow positions in `_EntLst`.
                        EntCnt = EntCnt + 1

                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    SavDat.WriteLine("999")
                    SavDat.WriteLine("FINISH")

                    SavDat.Close()

                End Using

            ' OpenStreetMap XML 0.6 in WGS84. Ways are written during the loop, and all nodes are
            ' inserted afterwards where the NODELIST line stands. The bounds tokens are replaced
            ' once the lat/lon extents are known.
            Case ".OSM"

                Dim DwgCod As String = Project.DwgCodeGet
                If DwgCod.IsValid Then

                    Dim XmlTim As String = ""
                    ' Node and way ids count down from -1. In OSM files, negative ids mark objects
                    ' that have not yet been uploaded to a server.
                    Dim XmlNod As Integer = -1
                    Dim XmlWay As Integer = -1

                    ' Collects the lat/lon extents of all projected vertices for the bounds
                    ' element.
                    Dim XmlExt As New Extents3d

                    Dim XmlCvs As New StringBuilder(100000)
                    Dim XmlNodLst As New Dictionary(Of Integer, Point3d)

                    ' The user name comes from the USERS1 system variable, or from LOGINNAME when
                    ' USERS1 is not valid. It is XML-escaped once and used in every way and node.
                    Dim XmlUsr As String = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("USERS1"))
                    If XmlUsr.IsInvalid Then XmlUsr = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("LOGINNAME"))
                    XmlUsr = Security.SecurityElement.Escape(XmlUsr)

                    Using Prjn As New ProjectX(DwgCod, "LL84")

                        XmlCvs.AppendLine("<?xml version='1.0' encoding='UTF-8'?>")
                        XmlCvs.AppendLine("<osm version='0.6' generator='AlreMex MapWorks http://www.mapworks-vendor.example " & My.Application.Info.Version.ToString & "'>")
                        ' LATMIN, LONMIN, LATMAX and LONMAX are literal tokens that are replaced
                        ' with the real values after the loop.
                        XmlCvs.AppendLine(" <bounds minlat='LATMIN' minlon='LONMIN' maxlat='LATMAX' maxlon='LONMAX'/>")
                        ' Marks the line where the node elements go. The nodes must come before
                        ' the ways that reference them, but they are only known after every way
                        ' has been built.
                        XmlCvs.AppendLine("NODELIST")

                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                        For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                            Dim VrtsOsg = ExpPoints(Ent, 0)
                            Dim VrtsLtLn = Prjn.ToLatLon(VrtsOsg)

                            Dim Atts = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")

                            XmlTim = DateAndTime.Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")

                            ' The extents take in every entity's vertices, including single points
                            ' that produce no way.
                            XmlExt.AddExtents(SupExtPoint3d.Extents(VrtsLtLn))

                            ' Only entities with two or more vertices become ways. A single vertex
                            ' produces neither a way nor a node.
                            If VrtsLtLn.Count > 1 Then

                                XmlCvs.AppendLine(" <way id='" + XmlWay.ToString + "' visible='true' version='1' changeset='-1' timestamp='" + XmlTim +
                                                  "' user='" + XmlUsr + "' uid='-1'>")

                                Dim FstNod As Integer = XmlNod
                                ' The repeated closing vertex of a closed list is left out, so it
                                ' gets no node of its own. A closed square from `ExpPoints` has
                                ' five points: four nodes are made, -1 to -4, and the way lists
                                ' -1, -2, -3, -4 and then -1 again.
                                For Each Vrt In VrtsLtLn.Take(VrtsLtLn.Count - If(VrtsLtLn.IsClosed, 1, 0))
                                    XmlCvs.AppendLine("  <nd ref='" + (XmlNod).ToString + "'/>")
                                    ' Each vertex becomes its own node, so a vertex shared by two
                                    ' entities becomes separate nodes. Keys never collide because
                                    ' XmlNod only decreases.
                                    XmlNodLst.Add(XmlNod, Vrt)
                                    XmlNod = XmlNod - 1
                                Next
                                ' A closed shape ends on its first node, which closes the way.
                                If VrtsLtLn.IsClosed Then XmlCvs.AppendLine("  <nd ref='" + FstNod.ToString + "'/>")

                                If Atts.Count > 0 Then
                                    For Each Att In Atts
                                        ' The tag keys are written as they are, while the values
                                        ' are XML-escaped for the attribute.
                                        XmlCvs.AppendLine("  <tag k='" + Att.Key + "' v='" + Security.SecurityElement.Escape(Att.Value) + "'/>")
                                    Next
                                End If

                                XmlCvs.AppendLine(" </way>")

                            End If

                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                            ' The way id drops for every entity, even one that wrote no way. A
                            ' point followed by a line gives the line the id -2.
                            XmlWay = XmlWay - 1

                        Next

                        XmlCvs.AppendLine("</osm>")

                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    End Using

                    Dim XmlOut = XmlCvs.ToString

                    ' The bounds use the lat/lon extents: X is longitude and Y is latitude.
                    XmlOut = XmlOut.Replace("LONMIN", CStr(XmlExt.MinPoint.X))
                    XmlOut = XmlOut.Replace("LATMIN", CStr(XmlExt.MinPoint.Y))
                    XmlOut = XmlOut.Replace("LONMAX", CStr(XmlExt.MaxPoint.X))
                    XmlOut = XmlOut.Replace("LATMAX", CStr(XmlExt.MaxPoint.Y))

                    Dim XmlNodStr = ""
                    ' All nodes share one timestamp, taken when they are written.
                    XmlTim = DateAndTime.Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")

                    For Each Nod In XmlNodLst
                        ' Each node line ends with vbCrLf, and the string is built by
                        ' concatenating one node at a time.
                        XmlNodStr = XmlNodStr + " <node id='" + CStr(Nod.Key) + "' visible='true' version='2' changeset='-1' timestamp='" + XmlTim +
                                                "' user='" + XmlUsr + "' uid='-1' lat='" & Nod.Value.Y.ToString & "' lon='" & Nod.Value.X.ToString & "'/>" & vbCrLf
                    Next

                    ' Removes the final vbCrLf, because the NODELIST line already ends in a line
                    ' break from `AppendLine`. With no nodes, the token becomes an empty line.
                    If XmlNodStr.Length >= 2 Then XmlNodStr = XmlNodStr.Substring(0, XmlNodStr.Length - 2)
                    XmlOut = XmlOut.Replace("NODELIST", XmlNodStr)

                    Using SavDat As New StreamWriter(FilNam, False, New System.Text.UTF8Encoding(False))
                        SavDat.Write(XmlOut)
                        SavDat.Close()
                        SavOk = True
                    End Using
                    SavOk = True

                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "Drawing System Not Set, File Not Created !!!", True)
                    SavOk = False
                End If

            ' One "POLYLINE,<color index>" line per entity, followed by one "X,Y,Z" line per
            ' vertex. Closed entities do not repeat their first point.
            Case ".PLN"     ' 2D Stream File

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", _EntLst.Count)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst
                        Dim Pnts = SupExtEntity.Points(Ent, 0)
                        SavDat.WriteLine("POLYLINE," & Ent.ColorIndex)
                        For Each Pnt In Pnts
                            SavDat.WriteLine(String.Format("{0},{1},{2}", Pnt.X, Pnt.Y, Pnt.Z))
                        Next
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    SavDat.Close()

                End Using

            Case ".SHP"

                ’ http://www.esri.com/library/whitepapers/pdfs/shapefile.pdf
                ’ http://www.dbase.com/Knowledgebase/INT/db7_file_fmt.htm

                ’ 0=msShapeNull

                ’ 1 = msShapePoint
                ’   Byte Position   Field           Value           Type            Number      Byte Order
                ’   0               Shape Type      1               Integer         1           Little
                ’   4               X               X               Double          1           Little
                ’   12              Y               Y               Double          1           Little

                ’ 3 = msShapeArc
                ’   Byte Position  Field            Value           Type            Number      Byte Order
                ’   0              Shape Type       3               Integer         1           Little
                ’   4              Point Count      nPoints         Integer         1           Little
                ’   8              Parts (Index)    nParts          Integer         NumParts    Little
                ’   12+nParts*4    Points           X,Y             Double          NumPoints   x2 Little

                ’ 5 = msShapePolygon
                ’   Byte Position  Field            Value           Type            Number      Byte Order
                ’   0              Shape Type       5               Integer         1           Little
                ’   4              Point Count      nPoints         Integer         1           Little
                ’   8              Parts (Index)    nParts          Integer         NumParts    Little
                ’   12+nParts*4    Points           X,Y             Double          NumPoints   x2 Little

                ’ 8 = msShapeMultiPoint
                ’   Byte Position  Field            Value           Type            Number      Byte Order
                ’   0              Shape Type       8               Integer         1           Little
                ’   4              Point Count      nPoints         Integer         1           Little
                ’   8              Parts (Index)    nParts          Integer         NumParts    Little
                ’   12+nParts*4    Points           X,Y             Double          NumPoints   x2 Little

                ’ 11 = msShapePointZ
                ’   Byte Position   Field           Value           Type            Number      Byte Order
                ’   0                Shape Type      11              Integer         1           Little
                ’   4                X               X               Double          1           Little
                ’   12               Y               Y               Double          1           Little
                ’   20               Z               Z               Double          1           Little
                ’   28               M                               Double          1           Little

                ’ 13 = msShapeArcZ
                ’   Byte Position  Field            Value           Type            Number      Byte Order
                ’   0               Shape Type      13              Integer         1           Little
                ’ * =nPoints,Integer,1,Little
                ’ * =NumParts,Integer,NumParts,Little
                ’ * =NumPoints,Double,NumPoints,x2 Little
                ’ * =NumPoints,Double,NumPoints,x2 Little
                ’ * =NumPoints,Double,NumPoints,x2 Little

                ’ 15 = msShapeMultiPatch
                ’   Byte Position  Field            Value           Type            Number      Byte Order
                ’   0               Shape Type      15              Integer         1           Little
                ’ * =nPoints,Integer,1,Little
                ’ * =NumParts,Integer,NumParts,Little
                ’ * =NumPoints,Double,NumPoints,x2 Little
                ’ * =NumPoints,Double,NumPoints,x2 Little
                ’ * =NumPoints,Double,NumPoints,x2 Little
                ’ * =PartIndex,Integer,NumParts,Little -The last part index = NumPoints - 1
                ’ * PartType,Integer,NumParts,Little -Optional
                ’ Intel (PC) computers use the little-endian byte ordering.
                ’ Motorola (Mac) computers use the big-endian byte ordering.

                Dim ShpTyp As String = ""

                ' Object ids of the entities, grouped under PT, PL, PG or P3. Each group becomes
                ' its own set of files.
                Dim LayLst As New Dictionary(Of String, List(Of ObjectId))
                ' The exported vertices of each entity, kept so the grouping pass, the extents
                ' pass and the record pass all use the same point lists.
                Dim LayLstPnt As New Dictionary(Of ObjectId, List(Of Point3d))

                For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                    Dim Vrts = ExpPoints(Ent, 0)

                    ' A single vertex is PT. Several vertices that are not flat are P3. Flat
                    ' closed entities are PG, and other flat entities are PL. A closed entity that
                    ' is not flat goes to P3, not to PG.
                    If Vrts.Count = 1 Then
                        ShpTyp = "PT"
                    ElseIf Vrts.Count > 1 Then
                        If Vrts.IsFlat(-1) = False Then
                            ShpTyp = "P3"
                        ElseIf Ent.IsClosed Then
                            ShpTyp = "PG"
                        Else
                            ShpTyp = "PL"
                        End If
                    End If

                    ' Entities with no vertices are skipped. ShpTyp may still hold the previous
                    ' entity's key, so this check must stay in front of the grouping.
                    If Vrts.Count > 0 Then
                        LayLstPnt.Add(Ent.ObjectId, Vrts)
                        If LayLst.ContainsKey(ShpTyp) = False Then LayLst.Add(ShpTyp, New List(Of ObjectId))
                        LayLst(ShpTyp).Add(Ent.ObjectId)
                    End If

                Next

                ' For each group, the files are written in a fixed order: .shp geometry, .shx
                ' index built from the record lengths, .dbf attributes, and .prj projection.
                For Each Lay In LayLst

                    ' Shapefile type codes: 1 point, 3 polyline, 5 polygon, 13 polyline with Z.
                    Dim GeoTyp = 0
                    Select Case Lay.Key
                        Case "PT"
                            GeoTyp = 1  ’ Point
                        Case "PL"
                            GeoTyp = 3  ' Polyline
                        Case "PG"
                            GeoTyp = 5  ' Polygon
                        Case "P3"
                            GeoTyp = 13  ' Polyline Z
                    End Select

                    ' Extents start at the opposite extremes, so the first entity's extents
                    ' replace them.
                    Dim MinX As Double = Double.MaxValue : Dim MaxX As Double = Double.MinValue
                    Dim MinY As Double = Double.MaxValue : Dim MaxY As Double = Double.MinValue
                    Dim MinZ As Double = Double.MaxValue : Dim MaxZ As Double = Double.MinValue

                    Dim PntMin As Point3d : Dim PntMax As Point3d

                    Dim DbfFldLst As New List(Of String)

                    For Each Ent In Lay.Value

                        ' `PntExtents` is called with two `Point3d` variables that it fills with
                        ' the entity's minimum and maximum points. The group's bounding box in the
                        ' file header is the union of these.
                        PntExtents(LayLstPnt(Ent), PntMin, PntMax)

                        MinX = Math.Min(MinX, PntMin.X) : MaxX = Math.Max(MaxX, PntMax.X)
                        MinY = Math.Min(MinY, PntMin.Y) : MaxY = Math.Max(MaxY, PntMax.Y)
                        MinZ = Math.Min(MinZ, PntMin.Z) : MaxZ = Math.Max(MaxZ, PntMax.Z)

                        Dim EntOld = DirectCast(Ent.GetObject(OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        Dim AttOld = SupExtEntity.GetExtended(EntOld, "DSMW_XDATA")

                        For Each Att In AttOld
                            ' Keys are upper-cased and de-duplicated across the group. "Name" on
                            ' one entity and "NAME" on another become one column, NAME.
                            If DbfFldLst.Contains(Att.Key.ToUpper) = False Then DbfFldLst.Add(Att.Key.ToUpper)
                        Next

                    Next

                    ' The table name is the base name joined to the group key, for example
                    ' "roads_PL".
                    Dim SpfDb As New DataTable
                    SpfDb.TableName = FilNamSav & "_" & Lay.Key

                    SpfDb.Columns.Add("Handle", GetType(String))
                    SpfDb.Columns.Add("Layer", GetType(String))

                    ' P3 records carry Z in their geometry, so only the other groups get an
                    ' Elevation column. That column holds the first vertex's Z.
                    If Lay.Key <> "P3" Then SpfDb.Columns.Add("Elevation", GetType(Double))

                    ’ Add the fields from the Dbf header to the database for the record
                    For Each Fld In DbfFldLst
                        SpfDb.Columns.Add(Fld, GetType(String))
                    Next

                    Dim Ent0 As Teigha.DatabaseServices.Entity = Nothing

                    Dim RecLen = New List(Of Integer)
                    Dim RecAtt As New Dictionary(Of String, String)
                    Dim RecAttSof As New Dictionary(Of String, String)

                    Dim ShpPth = Path.GetDirectoryName(FilNam)
                    ' File names are the base name plus "_" plus the group key, in the target
                    ' folder. An export to roads.shp gives roads_PT.shp, roads_PL.shp and so on.
                    Dim ShpFil As String = Path.GetFileNameWithoutExtension(FilNam) + "_" + Lay.Key

                    Dim ShpFilNamShp As String = ShpPth + "\" + ShpFil + ".shp"
                    ' Earlier files of the same names are removed first. `File.Delete` raises no
                    ' error when a file is missing.
                    File.Delete(ShpFilNamShp)

                    Dim ShpFilNamShx As String = ShpPth + "\" + ShpFil + ".shx"
                    File.Delete(ShpFilNamShx)

                    Dim ShpFilNamDbf As String = ShpPth + "\" + ShpFil + ".dbf"
                    File.Delete(ShpFilNamDbf)

                    Dim ShpFilNamPrj As String = ShpPth + "\" + ShpFil + ".prj"
                    File.Delete(ShpFilNamPrj)

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry ... ", False)

                    ' The 100-byte header is 24 bytes of file code and unused words, 4 bytes of
                    ' length, 4 of version, 4 of shape type and eight doubles of bounds. The
                    ' values passed through `EndianInteger` are the ones marked big-endian in the
                    ' comments. `BinaryWriter.Write` puts the rest out little-endian.
                    Dim ShpDatBin As New BinaryWriter(File.Open(ShpFilNamShp, FileMode.Create))

                    ’ SHAPEFILE FILE HEADER.
                    ShpDatBin.Write(EndianInteger(9994))    ' Byte 0, Int-Big => 9994, File Code, always 9994, Integer, 1, Big

                    ShpDatBin.Write(EndianInteger(0))       ' Byte 4, Int-Big => 100, Unused, 0, Integer, 4, Big
                    ShpDatBin.Write(EndianInteger(0))
                    ShpDatBin.Write(EndianInteger(0))
                    ShpDatBin.Write(EndianInteger(0))
                    ShpDatBin.Write(EndianInteger(0))

                    ' Written as zero for now. The real length is only known after the last record
                    ' and is written over it at the end of the group.
                    ShpDatBin.Write(0)                      ' Byte 24, Int-Big, File Length, File Length, Integer, 1, Big

                    ShpDatBin.Write(1000)                   ' Byte 28, Int-Little, Version, Version, Integer, 1, Little
                    ShpDatBin.Write(GeoTyp)                 ' Byte 32, Int-Little, Shape Type (see page 4), Shape Type, Integer, 1, Little
                    ShpDatBin.Write(MinX)                   ' BoundingBoxXMin, Double, 1, Little
                    ShpDatBin.Write(MinY)                   ' BoundingBoxYMin, Double, 1, Little
                    ShpDatBin.Write(MaxX)                   ' BoundingBoxXMax, Double, 1, Little
                    ShpDatBin.Write(MaxY)                   ' BoundingBoxYMax, Double, 1, Little
                    ShpDatBin.Write(MinZ)                   ' BoundingBoxZMin, Double, 1, Little
                    ShpDatBin.Write(MaxZ)                   ' BoundingBoxZMax, Double, 1, Little
                    ShpDatBin.Write(0.0R)                   ' BoundingBoxMMin, Double, 1, Little Unused, with value of 0.0 if not measured 
                    ShpDatBin.Write(0.0R)                   ' BoundingBoxMMax, Double, 1, Little Unused, with value of 0.0 if not measured

                    ' Record numbers are 1-based, and `EntCnt` also tells the index loop how many
                    ' records were written.
                    Dim EntCnt = 0

                    For Each Ent In Lay.Value

                        EntCnt = EntCnt + 1
                        Dim EntLen = 0

                        ' The entity is opened for reading only to get its DSMW_XDATA and its
                        ' layer for the DBF row.
                        Ent0 = DirectCast(Ent.GetObject(OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        RecAttSof = SupExtEntity.GetExtended(Ent0, "DSMW_XDATA")

                        Select Case Lay.Key
                            Case "PL", "PG"

                                ' 3	PolyLine
                                ' Byte Position	Field	            Value	            Type	            Number	Byte Order
                                ' Byte 0          Shape Type	        Shape Type 3	    Integer             1      	Little
                                ' Byte 4	        Box	                Box	                Double              4	    Little
                                ' Byte 36	        NumParts	        NumParts	        Integer	            1	    Little
                                ' Byte 40	        NumPoints	        NumPoints	        Integer	            1	    Little
                                ' Byte 44        Parts               Parts	            Integer	            NumParts	Little
                                ' Byte X	        Points	            Points	            Point	            NumPoints	Little
                                ' Bytes	        X	                X	                Double	            1	    Little
                                ' Bytes        Y	                Y	                Double	            1	    Little

                                Dim LayLstPntPl = LayLstPnt(Ent)

                                Dim PntMinPl As Point3d : Dim PntMaxPl As Point3d
                                PntExtents(LayLstPntPl, PntMinPl, PntMaxPl)

                                Dim CntPlPnt = LayLstPntPl.Count

                                ' Content length in 16-bit words. The record holds the shape type
                                ' (4 bytes), the box (32), the part count (4), the point count (4)
                                ' and the single part index (4), which is 48 bytes, plus 16 bytes
                                ' per XY point. Three points give (48+48)/2 = 48 words.
                                EntLen = (48 + (CntPlPnt * 16)) / 2

                                ShpDatBin.Write(EndianInteger(EntCnt))      ' Byte 0, Int-Big, Record Number, Record Number, Integer, 1, Big 
                                ShpDatBin.Write(EndianInteger(EntLen))      ' Byte 4, Int-Big, Content Length, Content Length, Integer, 1, Big

                                ' PL and PG share this layout, and `GeoTyp` writes 3 or 5 to match
                                ' the group.
                                ShpDatBin.Write(GeoTyp)                     ' Byte 8, Int-Little, Shape Type, Shape Type, Integer, 1, Little
                                ShpDatBin.Write(PntMinPl.X)                 ' Box, Double, 4, Little
                                ShpDatBin.Write(PntMinPl.Y)
                                ShpDatBin.Write(PntMaxPl.X)
                                ShpDatBin.Write(PntMaxPl.Y)

                                ' Each entity is one part, whose point index starts at 0.
                                ShpDatBin.Write(1)                          ' NumParts, Integer, 1, Little
                                ShpDatBin.Write(CntPlPnt)                   ' NumPoints, Integer, 1, Little
                                ShpDatBin.Write(0)                          ' Parts, Integer, NumParts, Little

                                For Idx = 0 To CntPlPnt - 1
                                    ShpDatBin.Write(LayLstPntPl(Idx).X)     ' Points, Point, NumPoints, Little
                                    ShpDatBin.Write(LayLstPntPl(Idx).Y)
                                Next

                            Case "PT"

                                ' 1 Point
                                ' Byte Position	Field	    Value	        Type	        Number	Byte Order
                                ' Byte 0	    Shape Type	    Shape Type 1	Integer	        1	    Little
                                ' Byte 4	    X	            X	            Double	        1	    Little
                                ' Byte 12	    Y	            Y	            Double	        1	    Little

                                EntLen = 10

                                ShpDatBin.Write(EndianInteger(EntCnt))      ' Byte 0, Int-Big, Record Number, Record Number, Integer, 1, Big 
                                ShpDatBin.Write(EndianInteger(EntLen))      ' Byte 4, Int-Big, Content Length, Content Length, Integer, 1, Big

                                ShpDatBin.Write(1)                          ' Byte 8, Int-Little, Shape Type, Shape Type, Integer, 1, Little
                                ShpDatBin.Write(LayLstPnt(Ent)(0).X)        ' X, Double, 1, Little
                                ShpDatBin.Write(LayLstPnt(Ent)(0).Y)        ' Y, Double, 1, Little

                            Case "P3"

                                Dim LayLstPntPz = LayLstPnt(Ent)

                                Dim PntMinPz As Point3d : Dim PntMaxPz As Point3d
                                PntExtents(LayLstPntPz, PntMinPz, PntMaxPz)

                                Dim CntPzPnt = LayLstPntPz.Count

                                ' The 48-byte fixed part and 16 bytes per XY point are followed by
                                ' the Z range (16 bytes) and 8 bytes per Z value. Three points
                                ' give (64+72)/2 = 68 words. No M values are written.
                                EntLen = (64 + (CntPzPnt * 24)) / 2

                                ShpDatBin.Write(EndianInteger(EntCnt))      ' Byte 0, Int-Big, Record Number ,Record Number, Integer, 1, Big 
                                ShpDatBin.Write(EndianInteger(EntLen))      ' Byte 4, Int-Big, Content Length, Content Length, Integer, 1, Big

                                ShpDatBin.Write(13)                         ' Byte 8, Int-Little, Shape Type, Shape Type, Integer, 1, Little
                                ShpDatBin.Write(PntMinPz.X)                 ' Box, Double, 4, Little
                                ShpDatBin.Write(PntMinPz.Y)
                                ShpDatBin.Write(PntMaxPz.X)
                                ShpDatBin.Write(PntMaxPz.Y)

                                ShpDatBin.Write(1)                          ' NumParts, Integer, 1, Little
                                ShpDatBin.Write(CntPzPnt)                   ' NumPoints, Integer, 1, Little
                                ShpDatBin.Write(0)                          ' Parts, Integer, NumParts, Little

                                For Idx = 0 To CntPzPnt - 1
                                    ShpDatBin.Write(LayLstPntPz(Idx).X)     ' Points, Point, NumPoints, Little
                                    ShpDatBin.Write(LayLstPntPz(Idx).Y)
                                Next

                                ' The Z range and the Z array follow the XY points, in the same
                                ' vertex order.
                                ShpDatBin.Write(PntMinPz.Z)                 ' Z Range
                                ShpDatBin.Write(PntMaxPz.Z)

                                For Idx = 0 To CntPzPnt - 1
                                    ShpDatBin.Write(LayLstPntPz(Idx).Z)     ' Z Array
                                Next

                        End Select

                        ' RecLen keeps each record's content length in words, in record order, for
                        ' the index file. It must get exactly one entry per record written.
                        RecLen.Add(EntLen)

                        ' `Rows.Add()` with no values appends an empty row to the table and
                        ' returns it. That row is filled in below.
                        Dim NewRow As DataRow = SpfDb.Rows.Add()

                        ' Every column first gets 0.0 or an empty string, so entities that lack an
                        ' attribute leave no DBNull behind for the DBF writer.
                        For Fdx = 0 To SpfDb.Columns.Count - 1
                            If SpfDb.Columns(Fdx).DataType Is GetType(Double) Then
                                NewRow(Fdx) = 0.0R
                            ElseIf SpfDb.Columns(Fdx).DataType Is GetType(String) Then
                                NewRow(Fdx) = ""
                            End If
                        Next

                        ' Column names were upper-cased, but `DataColumnCollection` name lookups
                        ' ignore case, so mixed-case keys still find their column.
                        For Each Att In RecAttSof
                            If SpfDb.Columns.Contains(Att.Key) Then
                                NewRow(Att.Key) = Att.Value
                            End If
                        Next

                        ' Both values are taken from the entity: the handle in decimal, and the
                        ' layer name of the entity opened above.
                        NewRow("Handle") = Ent.Handle.Value.ToString
                        NewRow("Layer") = Ent0.Layer

                        If Lay.Key <> "P3" Then
                            NewRow("Elevation") = LayLstPnt(Ent)(0).Z
                        End If

                    Next

                    ' The .shp length is known only after all records are written. The writer
                    ' seeks back to byte 24 and writes the stream length in 16-bit words. A header
                    ' with one point record is 100+8+20 = 128 bytes, so the length is 64.
                    ShpDatBin.BaseStream.Seek(24, SeekOrigin.Begin)
                    ShpDatBin.Write(EndianInteger(CInt(ShpDatBin.BaseStream.Length / 2)))

                    ShpDatBin.Close()

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry, Index ... ", False)

                    ' The .shx header has the same 100-byte layout as the .shp header, followed by
                    ' eight bytes per record.
                    Dim ShpIdxBin As New BinaryWriter(File.Open(ShpFilNamShx, FileMode.Create))

                    ’ SHAPEFILE FILE HEADER.
                    ShpIdxBin.Write(EndianInteger(9994))    ' Byte 0, Int-Big => 9994, File Code, always 9994, Integer, 1, Big

                    For Idx = 1 To 5
                        ShpIdxBin.Write(EndianInteger(0))       ' Byte 4, Int-Big => 100, Unused, 0, Integer, 4, Big
                    Next

                    ShpIdxBin.Write(0)                      ' Byte 24, Int-Big, File Length, File Length, Integer, 1, Big

                    ShpIdxBin.Write(1000)                   ' Byte 28, Int-Little, Version, Version, Integer, 1, Little
                    ShpIdxBin.Write(GeoTyp)                 ' Byte 32, Int-Little, Shape Type (see page 4), Shape Type, Integer, 1, Little
                    ShpIdxBin.Write(MinX)                   ' BoundingBoxXMin, Double, 1, Little
                    ShpIdxBin.Write(MinY)                   ' BoundingBoxYMin, Double, 1, Little
                    ShpIdxBin.Write(MaxX)                   ' BoundingBoxXMax, Double, 1, Little
                    ShpIdxBin.Write(MaxY)                   ' BoundingBoxYMax, Double, 1, Little
                    ShpIdxBin.Write(MinZ)                   ' BoundingBoxZMin, Double, 1, Little
                    ShpIdxBin.Write(MaxZ)                   ' BoundingBoxZMax, Double, 1, Little
                    ShpIdxBin.Write(0.0R)                   ' BoundingBoxMMin, Double, 1, Little Unused, with value of 0.0 if not measured 
                    ShpIdxBin.Write(0.0R)                   ' BoundingBoxMMax, Double, 1, Little Unused, with value of 0.0 if not measured

                    ' Byte offset of the first record, just after the 100-byte header.
                    Dim RecInd = 100

                    For Idx = 0 To EntCnt - 1
                        ShpIdxBin.Write(EndianInteger(CInt(RecInd / 2)))    ' Byte 0, Int-Big, Offset, Offset, Integer, 1, Big 
                        ShpIdxBin.Write(EndianInteger(RecLen(Idx)))         ' Byte 4, Int-Big, Content Length, Content Length, Integer, 1, Big
                        ' Each record holds an 8-byte header plus its content. A first PL record
                        ' of 48 words starts at word 50, and the next starts at byte 100+96+8 =
                        ' 204, which is word 102.
                        RecInd = RecInd + (RecLen(Idx) * 2) + 8
                    Next

                    ShpIdxBin.BaseStream.Seek(24, SeekOrigin.Begin)
                    ' The .shx length is 100 bytes plus 8 per record, given in words. For three
                    ' records that is 124 bytes, written as 62.
                    ShpIdxBin.Write(EndianInteger(CInt(ShpIdxBin.BaseStream.Length / 2)))

                    ShpIdxBin.Close()

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry, Index, Database ... ", False)

                    ' The .dbf file gets one row per record, in the same order as the records in
                    ' the .shp file.
                    SupExtDataTable.SaveDBF(SpfDb, ShpFilNamDbf)

                    ' A .prj file is written only when WKT text is available for the drawing's
                    ' coordinate code. Otherwise the group ends without one.
                    Dim PrjWktStr = Project.WktInfo(Project.DwgCodeGet)
                    If PrjWktStr.IsValid Then
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry, Index, Database, Projection ... ", False)
                        System.IO.File.WriteAllText(ShpFilNamPrj, PrjWktStr)
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry, Index, Database, Projection, Done.", True)
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Lay.Key & "] Writing Geometry, Index, Database, Done.", True)
                    End If

                Next


            ' Each entity is written as one WKT-style line: "POINT (X Y Z)" for a single vertex,
            ' otherwise "LINESTRING (...)". Closed entities repeat their first vertex from
            ' `ExpPoints`.
            Case ".TXT"    ' Generic text file with 3D vertices only

                Using SavDat As New StreamWriter(FilNam, False, System.Text.Encoding.Default)

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Exporting: ", _EntLst.Count)

                    For Each Ent As Teigha.DatabaseServices.Entity In _EntLst

                        Dim Pnts = ExpPoints(Ent, 0)

                        If Pnts.Count = 1 Then
                            SavDat.WriteLine("POINT ({0} {1} {2})", Pnts(0).X, Pnts(0).Y, Pnts(0).Z)
                        Else
                            Dim Pts = "LINESTRING ("
                            For Idx = 0 To Pnts.Count - 1
                                Pts = Pts + String.Format("{0} {1} {2}", Pnts(Idx).X, Pnts(Idx).Y, Pnts(Idx).Z)
                                ' The vertices are separated by commas with no space after them,
                                ' so two vertices give "LINESTRING (1 2 3,4 5 6)".
                                Pts = Pts & IIf(Idx < Pnts.Count - 1, ",", "")
                            Next
                            Pts = Pts + ")"
                            SavDat.WriteLine(Pts)
                        End If

                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                    Next

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    SavDat.Close()

                End Using

            ' No branch body: nothing is written for .XML, and `SavOk` stays True. Any extension
            ' not listed above likewise writes nothing and reports success.
            Case ".XML"

        End Select

        ''' ===========================================================================================================================
        If SavOk Then
            ' The elapsed time is shown in seconds with three decimals, for example "2.417
            ' Seconds".
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Writing Map File ... " & DateAndTime.Now.Subtract(SavTim).TotalSeconds.ToString("0.000 Seconds"), True)
            SupGenSystem.DoEvents()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Writing Map File ... Error Occurred!", True)
            SupGenSystem.DoEvents()
        End If

        ' Returns False only when a branch that needs a coordinate code found none.
        Export = SavOk

    End Function

    ''' <summary>
    ''' Points of an entity as written out: a closed shape repeats its first point at the end
    ''' (SupExtEntity.Points does not), so that its ring closes.
    ''' </summary>
    Private Shared Function ExpPoints(ByVal Ent As Teigha.DatabaseServices.Entity, ByVal IntDis As Double) As List(Of Point3d)
        ' Closed entities with three or more points get their first point appended, unless
        ' `SupExtPoint3d.IsClosed` already reports the list closed, so no point is appended twice.
        ' A closed rectangle with four points returns five. Open entities, and closed ones with
        ' two or fewer points, come back unchanged.
        Dim PntLst As List(Of Point3d) = SupExtEntity.Points(Ent, IntDis)
        If SupExtEntity.IsClosed(Ent) AndAlso PntLst.Count > 2 AndAlso Not SupExtPoint3d.IsClosed(PntLst) Then PntLst.Add(PntLst(0))
        Return PntLst
    End Function

End Class
