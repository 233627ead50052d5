' Collects facts about a set of DWG drawings and writes them out in one of four forms: CSV, KML,
' an HTML report, or outlined frames with text in the active drawing. The facts are file name,
' fingerprint, thumbnail, extents, coordinate system code and summary or custom properties. On
' load, the saved options are read from the registry, and the active drawing's coordinate system
' is read into DwgSys; the options are written back on close. The accept handler gathers paths
' from a folder tree or a picked list, opens each eligible file in a side database, and fills one
' DataRecord per drawing before branching on the checked target. Checkbox handlers keep related
' controls enabled and the output file extension in step with the target.
Imports Teigha.Geometry
Imports System.Text

Public Class PrjDwgHarvest
    ''' <summary>
    ''' Coordinate system code of the active drawing, set in MainForm_Load. When it is invalid the
    ''' drawing target is disabled; otherwise it is the reprojection target for framed extents.
    ''' </summary>
    Private DwgSys As String = ""
    ''' <summary>
    ''' Registry subkey for this form's saved options, also passed as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PrjDwgHar"
    ''' <summary>
    ''' One record per drawing that was read without error. CrdSys stays Nothing unless the ProjCode
    ''' xrecord carries a recognised tag.
    ''' </summary>
    Private Structure DataRecord
        Dim DwgNam As String
        Dim DwgSig As String
        Dim CrdSys As String
        ''' <summary>
        ''' Taken from the drawing's Extmin and Extmax, in the drawing's own units and coordinate
        ''' system.
        ''' </summary>
        Dim MinPnt As Point3d
        Dim MaxPnt As Point3d
        Dim PrvBmp As Bitmap
        Dim PrpDat As Dictionary(Of String, String)
    End Structure
    ''' <summary>
    ''' The drawing target needs no output path because it writes into the active drawing. Every
    ''' other target needs TarFil filled.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        'Check All Values
        If IsValid(TarFil.Text) Or TarDwg.Checked Then
            Dim ErrMsg As String = ""
            Dim DwgCol As New List(Of String)
            ' If neither source option is checked, DwgCol stays empty with no error text, which
            ' ends in the No Qualifying Files Found message.
            If OptFol.Checked Then
                If IsValid(FolNam.Text) Then
                    ' AllDirectories searches the whole subtree below the top folder; a folder
                    ' with no drawings gives an empty array.
                    Dim AryLst() As String = IO.Directory.GetFiles(FolNam.Text, "*.dwg", IO.SearchOption.AllDirectories)
                    DwgCol.AddRange(AryLst)
                Else
                    ErrMsg = "No Top Folder Specified"
                End If
            ElseIf OptFil.Checked Then
                If FilLst.Items.Count > 0 Then
                    For Each tmpStg As String In FilLst.Items
                        DwgCol.Add(tmpStg)
                    Next
                Else
                    ErrMsg = "No Point Files Selected"
                End If
            End If

            ' An empty ErrMsg means the source step produced a list, though that list may still be
            ' empty.
            If Not IsValid(ErrMsg) Then
                If DwgCol.Count > 0 Then
                    Dim GrfDat As New List(Of DataRecord)
                    For Each DwgFil As String In DwgCol
                        EchoString(ActEdt, "DS> Processing [" & DwgFil & "]", True)
                        Dim SkiMsg As String = ""
                        ' The checks run in order and only the first matching reason is reported
                        ' for a file.
                        If Not IO.File.Exists(DwgFil) Then
                            SkiMsg = "Skipped, Drawing File Missing!"
                        ElseIf IO.File.Exists(DwgFil.ToLower.Replace("dwg", "dwl")) Then
                            SkiMsg = "Skipped, Drawing Lock Found!"
                        ElseIf ((IO.File.GetAttributes(DwgFil)) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                            SkiMsg = "Skipped, Drawing is Read Only!"
                        ElseIf DwgVersInt(DwgFil) > VersionNum(ActEdt()) Then
                            SkiMsg = "Skipped, Drawing Version Higher!"
                        End If

                        ' Only files with no skip reason are read. Skipped files are echoed but
                        ' still count in the Processed Total echoed below.
                        If SkiMsg.Length = 0 Then
                            Dim CurDrw As New DataRecord

                            ' The active database is kept so the Finally block can restore it as
                            ' the working database after each side read.
                            Dim CurDwg As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
                            Try
                                ' The database is built without a default drawing and without a
                                ' document, so it only holds what ReadDwgFile loads and is
                                ' disposed at the end of the Using.
                                Using Dbs As New Teigha.DatabaseServices.Database(False, True)
                                    ' The file is opened for shared reading, with no code page
                                    ' conversion and no password.
                                    Dbs.ReadDwgFile(DwgFil, IO.FileShare.Read, False, Nothing)
                                    Using Dbs.TransactionManager.StartTransaction()
                                        ' Making the side database the working one lets code that
                                        ' consults the working database resolve against the file
                                        ' being read. It must be restored in Finally, or later
                                        ' work would target a disposed database.
                                        Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = Dbs

                                        CurDrw.DwgNam = Dbs.Filename
                                        ' Braces are stripped from the fingerprint, so "{A1-B2}"
                                        ' becomes "A1-B2". The KML output uses it as a folder name
                                        ' and, with hyphens also removed, as the polygon name.
                                        CurDrw.DwgSig = Dbs.FingerprintGuid.Replace("{", "").Replace("}", "")
                                        CurDrw.PrvBmp = Dbs.ThumbnailBitmap
                                        CurDrw.MinPnt = Dbs.Extmin
                                        CurDrw.MaxPnt = Dbs.Extmax

                                        ' The first value of the xrecord is a format tag that
                                        ' decides how the second value is read.
                                        Dim ResBuf As Teigha.DatabaseServices.ResultBuffer = XRecordGet(Dbs, "MapWorks", "ProjCode")
                                        If ResBuf IsNot Nothing Then
                                            ' Tag "2.0A" stores an EPSG number that is turned into
                                            ' an alias, and tag "7.0" stores the code as text. Any
                                            ' other tag leaves CrdSys Nothing.
                                            If ResBuf.AsArray(0).Value.ToString = "2.0A" Then
                                                Dim EpsCod As Integer = CType(ResBuf.AsArray(1).Value, Integer)
                                                CurDrw.CrdSys = Project.FindAliasFromEpsg(EpsCod)
                                            ElseIf ResBuf.AsArray(0).Value.ToString = "7.0" Then
                                                CurDrw.CrdSys = CType(ResBuf.AsArray(1).Value, String)
                                            End If
                                        End If

                                        Dim DatBas As New Teigha.DatabaseServices.DatabaseSummaryInfoBuilder(Dbs.SummaryInfo)
                                        If DatBas IsNot Nothing Then
                                            ' Keys end in a colon so every writer below can print
                                            ' them directly as labels.
                                            CurDrw.PrpDat = New Dictionary(Of String, String)
                                            CurDrw.PrpDat.Add("Title:", DatBas.Title)
                                            CurDrw.PrpDat.Add("Subject:", DatBas.Subject)
                                            CurDrw.PrpDat.Add("Author:", DatBas.Author)
                                            CurDrw.PrpDat.Add("Keywords:", DatBas.Keywords)
                                            CurDrw.PrpDat.Add("Comments:", DatBas.Comments)
                                            CurDrw.PrpDat.Add("LastSavedBy:", DatBas.LastSavedBy)
                                            CurDrw.PrpDat.Add("RevisionNumber:", DatBas.RevisionNumber)
                                            CurDrw.PrpDat.Add("HyperlinkBase:", DatBas.HyperlinkBase)

                                            ' Custom properties come after the standard ones. A
                                            ' custom name such as "Title" maps to the key
                                            ' "Title:", which already exists, so it is dropped;
                                            ' without this check Dictionary.Add would throw on the
                                            ' duplicate.
                                            For Each TblEnt As DictionaryEntry In DatBas.CustomPropertyTable
                                                If Not CurDrw.PrpDat.ContainsKey(TblEnt.Key & ":") Then
                                                    CurDrw.PrpDat.Add(TblEnt.Key & ":", CType(TblEnt.Value, String))
                                                End If
                                            Next
                                        End If

                                    End Using
                                End Using
                            Catch ex As System.Exception
                                ' A drawing that cannot be read (corrupt, or failing partway) is
                                ' skipped like those above, and the working database is put back.
                                EchoString(ActEdt, "DS> Skipped, Drawing Could Not Be Read!", True)
                                ' Continue For skips adding the record, and the Finally block
                                ' still restores the working database before the next file.
                                Continue For
                            Finally
                                Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = CurDwg
                            End Try

                            ' The record is added only after the side database is disposed and the
                            ' working database is put back.
                            GrfDat.Add(CurDrw)
                        Else
                            EchoString(ActEdt, "DS> " & SkiMsg, True)

                        End If
                    Next
                    ' The total counts every gathered path, including those skipped or unreadable.
                    EchoString(ActEdt, "DS> Processed Total of (" & DwgCol.Count & ") Files", True)

                    ' GrfDat is empty when every file was skipped, which leads to the No Points
                    ' Collected message below.
                    If GrfDat.Count > 0 Then
                        If TarCsv.Checked Then
                            ' The file is overwritten and written in the system default encoding.
                            Using Tsw As New IO.StreamWriter(TarFil.Text, False, Encoding.Default)
                                ' North is Y and East is X, so each point is written as Y, X, Z to
                                ' match these headings.
                                Tsw.WriteLine("Name,CrdSys,MinNor,MinEas,MinElv,MaxNor,MaxEas,MaxElv,Properties")

                                For Each CurDrw As DataRecord In GrfDat
                                    Dim tmpStg As String = ""
                                    ' Only the name and coordinate system are quoted; the numbers
                                    ' are written as they convert to text.
                                    tmpStg = tmpStg & InQuotes(CurDrw.DwgNam, """") & ","
                                    tmpStg = tmpStg & InQuotes(CurDrw.CrdSys, """") & ","
                                    tmpStg = tmpStg & CurDrw.MinPnt.Y & ","
                                    tmpStg = tmpStg & CurDrw.MinPnt.X & ","
                                    tmpStg = tmpStg & CurDrw.MinPnt.Z & ","
                                    tmpStg = tmpStg & CurDrw.MaxPnt.Y & ","
                                    tmpStg = tmpStg & CurDrw.MaxPnt.X & ","
                                    tmpStg = tmpStg & CurDrw.MaxPnt.Z & ","
                                    If CurDrw.PrpDat IsNot Nothing Then
                                        For Each KevVal As KeyValuePair(Of String, String) In CurDrw.PrpDat
                                            ' All properties go into one trailing field as key,
                                            ' value and a space. Because keys end in a colon, this
                                            ' gives text such as "Title:Site Plan Author:Survey ".
                                            tmpStg = tmpStg & KevVal.Key & KevVal.Value & " "
                                        Next
                                    End If
                                    Tsw.WriteLine(tmpStg)
                                Next

                                Tsw.Close()
                            End Using
                            EchoString(ActEdt, "DS> Total of (" & GrfDat.Count.ToString & ") records written to file.", True)

                        ElseIf TarDwg.Checked Then
                            'Create New Boundary Frames in CAD Drawing.
                            Using Trans = ActDbs.TransactionManager.StartTransaction
                                ' Model space of the active drawing is opened for write inside the
                                ' transaction, so the frames and text appear only if the
                                ' transaction commits.
                                Dim BlkTbl As Teigha.DatabaseServices.BlockTableRecord = ModelSpace(ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)
                                For Each CurDrw As DataRecord In GrfDat
                                    ' Records without valid extents are not framed.
                                    If IsValid(CurDrw.MinPnt) AndAlso IsValid(CurDrw.MaxPnt) Then
                                        Dim CurExt As New Teigha.DatabaseServices.Extents3d(CurDrw.MinPnt, CurDrw.MaxPnt)
                                        ' Codes are compared without regard to case. Extents are
                                        ' reprojected only when the source drawing has a system
                                        ' and it differs from DwgSys; a drawing without one is
                                        ' framed where it lies.
                                        If IsValid(CurDrw.CrdSys) AndAlso Not CurDrw.CrdSys.ToUpper.Equals(DwgSys.ToUpper) Then
                                            CurExt = Project.TransformExtents(CurDrw.CrdSys, DwgSys, CurExt)
                                        End If
                                        ' Points2D gives the corner points of the extents. Closed
                                        ' joins the last point to the first, so unlike the KML
                                        ' ring no repeated point is added.
                                        Dim PolPnt As List(Of Point3d) = Points2D(CurExt)
                                        Dim Polyln As Teigha.DatabaseServices.Polyline = AddLwPolyline(BlkTbl, PolPnt, Nothing)
                                        Polyln.Closed = True

                                        Dim DbtMsg As String = ""
                                        ' "\P" is an MText paragraph break. Backslashes in the
                                        ' path are turned into slashes because a backslash starts
                                        ' an MText format code.
                                        DbtMsg = DbtMsg & "Name: " & CurDrw.DwgNam.Replace("\", "/") & "\P"
                                        DbtMsg = DbtMsg & "CrdSys: " & CurDrw.CrdSys & "\P"
                                        ' The text shows the original extents from the source
                                        ' drawing, even when the frame itself was reprojected.
                                        DbtMsg = DbtMsg & "MinNorth: " & CurDrw.MinPnt.Y & "\P"
                                        DbtMsg = DbtMsg & "MinEast: " & CurDrw.MinPnt.X & "\P"
                                        DbtMsg = DbtMsg & "MinElev: " & CurDrw.MinPnt.Z & "\P"
                                        DbtMsg = DbtMsg & "MaxNorth: " & CurDrw.MaxPnt.Y & "\P"
                                        DbtMsg = DbtMsg & "MaxEast: " & CurDrw.MaxPnt.X & "\P"
                                        DbtMsg = DbtMsg & "MaxElev: " & CurDrw.MaxPnt.Z & "\P"
                                        If CurDrw.PrpDat IsNot Nothing Then
                                            For Each KevVal As KeyValuePair(Of String, String) In CurDrw.PrpDat
                                                DbtMsg = DbtMsg & KevVal.Key & " " & KevVal.Value & "\P"
                                            Next
                                        End If
                                        ' The text is centred on the frame's geometric extents, so
                                        ' after reprojection it sits inside the transformed
                                        ' outline.
                                        AddMtext(BlkTbl, Center(Polyln.GeometricExtents), 0, Teigha.DatabaseServices.AttachmentPoint.MiddleCenter, DbtMsg)
                                    End If
                                Next

                                ' Without the commit, the transaction is rolled back when disposed
                                ' and nothing is added to the drawing.
                                Trans.Commit()
                            End Using

                        ElseIf TarKml.Checked Then
                            ' The builder starts with a large capacity because the whole document,
                            ' thumbnails included, is built in memory before a single write.
                            Dim tmpStr As New StringBuilder(100000)
                            tmpStr.AppendLine("<?xml version='1.0' encoding='UTF-8'?>")
                            tmpStr.AppendLine("<kml xmlns='http://earth.google.com/kml/2.2'>")

                            tmpStr.AppendLine(StrDup(1, vbTab) & "<Document>")
                            ' The "&" character is replaced because a bare ampersand is not valid
                            ' inside an XML element.
                            tmpStr.AppendLine(StrDup(2, vbTab) & "<name>" & IO.Path.GetFileNameWithoutExtension(TarFil.Text).Replace("&", "-") & "</name>")

                            tmpStr.AppendLine(StrDup(2, vbTab) & "<Style id='s_ylw-pushpin'>")
                            tmpStr.AppendLine(StrDup(3, vbTab) & "<IconStyle>")
                            tmpStr.AppendLine(StrDup(4, vbTab) & "<scale>1.0</scale>")
                            tmpStr.AppendLine(StrDup(4, vbTab) & "<Icon>")
                            tmpStr.AppendLine(StrDup(5, vbTab) & "<href>http://maps.google.com/mapfiles/kml/pushpin/ylw-pushpin.png</href>")
                            tmpStr.AppendLine(StrDup(4, vbTab) & "</Icon>")
                            tmpStr.AppendLine(StrDup(3, vbTab) & "</IconStyle>")
                            tmpStr.AppendLine(StrDup(2, vbTab) & "</Style>")

                            For Each CurDrw As DataRecord In GrfDat
                                ' Every KML coordinate is projected to LL84, so drawings without a
                                ' coordinate system are left out of the file even though they are
                                ' in GrfDat.
                                If IsValid(CurDrw.CrdSys) AndAlso IsValid(CurDrw.MinPnt) AndAlso IsValid(CurDrw.MaxPnt) Then
                                    tmpStr.AppendLine(StrDup(2, vbTab) & "<Folder>")
                                    tmpStr.AppendLine(StrDup(3, vbTab) & "<name>" & CurDrw.DwgSig & "</name>")

                                    ' The midpoint of the extents, once projected, gives the pin
                                    ' location and the latitude and longitude rows below.
                                    Dim CenPnt As Point3d = HalfWayTo(CurDrw.MinPnt, CurDrw.MaxPnt)
                                    Dim TrnPnt As Point3d = Project.TransformPoint(CurDrw.CrdSys, "LL84", CenPnt)

                                    Dim ExtDat As New Teigha.DatabaseServices.Extents3d(CurDrw.MinPnt, CurDrw.MaxPnt)
                                    ' The extents are projected first and the corners taken
                                    ' afterwards. The first corner is then appended, because a KML
                                    ' LinearRing must end on its starting point.
                                    Dim PolPnt As List(Of Point3d) = Points2D(Project.TransformExtents(CurDrw.CrdSys, "LL84", ExtDat))
                                    'Add Last Point To close
                                    PolPnt.Add(PolPnt(0))

                                    tmpStr.AppendLine(StrDup(3, vbTab) & "<Placemark>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "<Polygon>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<name>" & CurDrw.DwgSig.Replace("-", "") & "</name>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<altitudeMode>clampToGround</altitudeMode>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<outerBoundaryIs>")
                                    tmpStr.AppendLine(StrDup(6, vbTab) & "<LinearRing>")
                                    tmpStr.AppendLine(StrDup(7, vbTab) & "<coordinates>")
                                    For inc = 0 To PolPnt.Count - 1
                                        ' KML expects longitude, latitude, altitude in that order,
                                        ' which here is X, Y and Z of the projected point.
                                        tmpStr.AppendLine(StrDup(8, vbTab) & PolPnt(inc).X.ToString & "," & PolPnt(inc).Y.ToString & "," & FormatSig(PolPnt(inc).Z, 16))
                                    Next
                                    tmpStr.AppendLine(StrDup(7, vbTab) & "</coordinates>")
                                    tmpStr.AppendLine(StrDup(6, vbTab) & "</LinearRing>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "</outerBoundaryIs>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "</Polygon>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "<Style>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<LineStyle>")
                                    ' KML colours are alpha, blue, green, red: ff00ffff is opaque
                                    ' yellow, and the 4c fill is the same yellow at about 30
                                    ' percent opacity.
                                    tmpStr.AppendLine(StrDup(6, vbTab) & "<color>ff00ffff</color>")
                                    tmpStr.AppendLine(StrDup(6, vbTab) & "<width>2</width>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "</LineStyle>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<PolyStyle>")
                                    tmpStr.AppendLine(StrDup(6, vbTab) & "<color>4c00ffff</color>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "</PolyStyle>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "</Style>")
                                    tmpStr.AppendLine(StrDup(3, vbTab) & "</Placemark>")

                                    tmpStr.AppendLine(StrDup(3, vbTab) & "<Placemark>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "<name>" & IO.Path.GetFileNameWithoutExtension(CurDrw.DwgNam).Replace("&", "-") & "</name>")
                                    ' The description is wrapped in CDATA so the HTML table inside
                                    ' it does not need XML escaping.
                                    tmpStr.Append(StrDup(4, vbTab) & "<description><![CDATA[<table>")

                                    If CurDrw.PrvBmp IsNot Nothing Then
                                        ' When a thumbnail exists it is embedded as a base64 PNG
                                        ' data URI, so the KML needs no side files.
                                        tmpStr.Append("<td colspan='2'><img src='data:image/png;base64," & ToBase64(CurDrw.PrvBmp) & "'></td>")
                                    End If

                                    tmpStr.Append("<tr><td colspan='2' align='center'><b><a href='file:///" & CurDrw.DwgNam & "'>" & CurDrw.DwgNam & "</a></b></td></tr>")
                                    ' These rows show the unprojected extents in the drawing's own
                                    ' units.
                                    tmpStr.Append("<tr><td align='right'>Min&nbsp;Northing:</td><td><b>" & CurDrw.MinPnt.Y.ToString & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Min&nbsp;Easting:</td><td><b>" & CurDrw.MinPnt.X.ToString & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Min&nbsp;Elevation:</td><td><b>" & CurDrw.MinPnt.Z.ToString & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Max&nbsp;Northing:</td><td><b>" & CurDrw.MaxPnt.Y.ToString & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Max&nbsp;Easting:</td><td><b>" & CurDrw.MaxPnt.X.ToString & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Max&nbsp;Elevation:</td><td><b>" & CurDrw.MaxPnt.Z.ToString & "</b></td></tr>")

                                    ' The hemisphere letter comes from the sign: a positive value
                                    ' gives N or E, and zero or a negative value gives S or W.
                                    tmpStr.Append("<tr><td align='right'>Latitude:</td><td><b>" & FmtDmsAng(TrnPnt.Y, 2) & IIf(TrnPnt.Y > 0, " N", " S") & "</b></td></tr>")
                                    tmpStr.Append("<tr><td align='right'>Longitude:</td><td><b>" & FmtDmsAng(TrnPnt.X, 2) & IIf(TrnPnt.X > 0, " E", " W") & "</b></td></tr>")

                                    If CurDrw.PrpDat IsNot Nothing Then
                                        tmpStr.Append("<tr><td><hr></td><td><hr></td></tr>")
                                        For Each KevVal As KeyValuePair(Of String, String) In CurDrw.PrpDat
                                            Dim tmpStg As String = "<tr><td nowrap align='right'>" & KevVal.Key & "</td><td><b>" & KevVal.Value & "</b></td></tr>"
                                            tmpStr.Append(tmpStg)
                                        Next
                                    End If
                                    tmpStr.Append("</table>]]></description>" & vbCrLf)

                                    tmpStr.AppendLine(StrDup(4, vbTab) & "<styleUrl>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "#m_ylw-pushpin")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "</styleUrl>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "<Point>")
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "<coordinates>")
                                    ' The pin uses the projected centre point computed above.
                                    tmpStr.AppendLine(StrDup(6, vbTab) & ToStringXY(TrnPnt, ""))
                                    tmpStr.AppendLine(StrDup(5, vbTab) & "</coordinates>")
                                    tmpStr.AppendLine(StrDup(4, vbTab) & "</Point>")
                                    tmpStr.AppendLine(StrDup(3, vbTab) & "</Placemark>")
                                    tmpStr.AppendLine(StrDup(2, vbTab) & "</Folder>")
                                End If
                            Next
                            tmpStr.AppendLine(StrDup(1, vbTab) & "</Document>")
                            tmpStr.AppendLine("</kml>")

                            ' UTF-8 matches the encoding named in the XML declaration at the top
                            ' of the document.
                            Using Tsw As New IO.StreamWriter(TarFil.Text, False, Encoding.UTF8)
                                Tsw.Write(tmpStr.ToString)
                                Tsw.Close()
                            End Using

                        ElseIf TarRep.Checked Then
                            ' A WebBrowser control serves as the page that ReportGenerate fills
                            ' and SaveAsFile writes; it is disposed once the file is saved.
                            Using wbr As New WebBrowser
                                Dim RptTtl As String = "Drawing Harvest Report"
                                'Date
                                Dim RptHed As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                ' The report header holds only the current date and time, in long
                                ' formats.
                                RptHed.Add("Date/Time:", Format(Now, "Long Date") & "  " & Format(Now, "Long Time"))

                                'Points
                                Dim DatTbl As New DataTable
                                ' The columns match the row indexes used below: 0 is the name, 1
                                ' the system, 2 to 7 are north, east and elevation for min then
                                ' max, and 8 holds the properties.
                                DatTbl.TableName = "Points"
                                DatTbl.Columns.Add("Name", GetType(String))
                                DatTbl.Columns.Add("CrdSys", GetType(String))
                                DatTbl.Columns.Add("MinNorth", GetType(Double))
                                DatTbl.Columns.Add("MinEast", GetType(Double))
                                DatTbl.Columns.Add("MinElev", GetType(Double))
                                DatTbl.Columns.Add("MaxNorth", GetType(Double))
                                DatTbl.Columns.Add("MaxEast", GetType(Double))
                                DatTbl.Columns.Add("MaxElev", GetType(Double))
                                DatTbl.Columns.Add("Properties", GetType(String))
                                For Each Dc As DataRecord In GrfDat
                                    Dim Dr As DataRow = DatTbl.Rows.Add()
                                    Dr(0) = Dc.DwgNam
                                    Dr(1) = Dc.CrdSys
                                    Dr(2) = Dc.MinPnt.Y
                                    Dr(3) = Dc.MinPnt.X
                                    Dr(4) = Dc.MinPnt.Z
                                    Dr(5) = Dc.MaxPnt.Y
                                    Dr(6) = Dc.MaxPnt.X
                                    Dr(7) = Dc.MaxPnt.Z
                                    Dim PrpStr = ""
                                    If Dc.PrpDat IsNot Nothing Then
                                        For Each KevVal As KeyValuePair(Of String, String) In Dc.PrpDat
                                            ' Properties are separated by <br> because the report
                                            ' renders this cell as HTML.
                                            PrpStr = PrpStr & KevVal.Key & " " & KevVal.Value & "<br>"
                                        Next
                                    End If
                                    Dr(8) = PrpStr
                                Next
                                ' The footer is passed empty.
                                Dim RptFot As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                ReportGenerate(wbr, RptTtl, RptHed, DatTbl, RptFot)
                                SaveAsFile(wbr, TarFil.Text)
                            End Using
                            EchoString(ActEdt, "DS> Total of (" & GrfDat.Count.ToString & ") records written to file.", True)

                        End If
                        ' The output file is opened with its associated program, but only if a
                        ' file exists at that path.
                        If TarRun.Checked Then
                            If IO.File.Exists(TarFil.Text) Then
                                System.Diagnostics.Process.Start(TarFil.Text)
                            End If
                        End If

                        ' The form closes only after an output pass; every error path shows a
                        ' message and leaves the form open for correction.
                        Me.Close()
                    Else
                        MsgBox("No Points Collected", MsgBoxStyle.Exclamation, Me.Text)
                    End If
                Else
                    ErrMsg = "No Qualifying Files Found"
                    MsgBox(ErrMsg, MsgBoxStyle.Exclamation, Me.Text)
                End If
            Else
                MsgBox(ErrMsg, MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            ' This message is shown when no output path is given and the drawing target is not
            ' checked.
            MsgBox("No Output File", MsgBoxStyle.Exclamation, Nothing)
        End If

    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        ' Closing still raises FormClosing, so the current options are saved even on cancel.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Picking files replaces the whole list. The filter starts with drawings, followed by the
    ''' point import filters.
    ''' </summary>
    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using OpenDialog As New OpenFileDialog
            Dim TmpFmt As New List(Of String)
            TmpFmt.Add("CAD Drawings (*.dwg)")
            TmpFmt.AddRange(PntImportFilters.ToArray)

            OpenDialog.Filter = ExtFilters(TmpFmt)
            OpenDialog.Title = "Select Data Files"
            OpenDialog.Multiselect = True
            If (OpenDialog.ShowDialog = DialogResult.OK) Then
                FilLst.Items.Clear()
                For Each tmpStg As String In OpenDialog.FileNames
                    FilLst.Items.Add(tmpStg)
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Every option state is saved under ObjKey on any close, and the next load reads it back.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "OptFol", OptFol.Checked)
        RegPutValue("MapWorks", ObjKey, "OptFil", OptFil.Checked)
        RegPutValue("MapWorks", ObjKey, "TarCsv", TarCsv.Checked)
        RegPutValue("MapWorks", ObjKey, "TarDwg", TarDwg.Checked)
        RegPutValue("MapWorks", ObjKey, "TarKml", TarKml.Checked)
        RegPutValue("MapWorks", ObjKey, "TarRun", TarRun.Checked)
        RegPutValue("MapWorks", ObjKey, "TarRep", TarRep.Checked)
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt()) Then
            SetDark(Me)
        End If
        ' The product name is added to the title except while a debugger is attached.
        If Not System.Diagnostics.Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If

        'Void Controls 
        OptFol.Checked = RegGetValue("MapWorks", ObjKey, "OptFol", True)
        OptFil.Checked = RegGetValue("MapWorks", ObjKey, "OptFil", False)
        TarCsv.Checked = RegGetValue("MapWorks", ObjKey, "TarCsv", False)
        TarDwg.Checked = RegGetValue("MapWorks", ObjKey, "TarDwg", False)
        TarKml.Checked = RegGetValue("MapWorks", ObjKey, "TarKml", True)
        TarRun.Checked = RegGetValue("MapWorks", ObjKey, "TarRun", True)
        TarRep.Checked = RegGetValue("MapWorks", ObjKey, "TarRep", False)

        'Establish Top Folder 
        FolNam.Text = DwgPath(ActEdt)

        'Detect Project Coordinate System
        DwgSys = Project.DwgCodeGet()
        ' Without a project coordinate system the drawing target cannot reproject, so it is
        ' disabled and a saved drawing choice is moved to KML.
        If IsInvalid(DwgSys) Then
            TarDwg.Enabled = False
            If TarDwg.Checked Then
                TarKml.Checked = True
            End If
        End If

        'Set Operational Controls
        TargetCheckChange(Nothing, Nothing)

        Accept.Focus()
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    ''' <summary>
    ''' The filter follows the checked target. The drawing target needs no case because this button
    ''' is disabled while it is checked.
    ''' </summary>
    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click
        Using SaveDialog As New SaveFileDialog
            If TarCsv.Checked Then
                SaveDialog.Filter = "Comma Separated Values File (*.csv)|*.csv"
            ElseIf TarKml.Checked Then
                SaveDialog.Filter = "Keyhole Markup Language File (*.kml)|*.kml"
            ElseIf TarRep.Checked Then
                SaveDialog.Filter = "Hypertext Markup Language File (*.htm)|*.htm"
            End If
            SaveDialog.Title = "Designate Output File"

            If (SaveDialog.ShowDialog = DialogResult.OK) Then
                TarFil.Text = SaveDialog.FileName
            End If
        End Using
    End Sub
    ''' <summary>
    ''' CheckedChanged fires for both the control being cleared and the one being set, so this runs
    ''' twice per switch; only the second run sees the final state. The file controls are disabled
    ''' for the drawing target because it writes no file.
    ''' </summary>
    Private Sub TargetCheckChange(sender As Object, e As EventArgs) Handles TarDwg.CheckedChanged, TarCsv.CheckedChanged, TarKml.CheckedChanged, TarRep.CheckedChanged
        TarLbl.Enabled = Not TarDwg.Checked
        TarFil.Enabled = Not TarDwg.Checked
        TarSel.Enabled = Not TarDwg.Checked
        TarRun.Enabled = Not TarDwg.Checked

        If TarDwg.Checked = False Then
            If IsValid(TarFil.Text) Then
                Dim TmpExt As String = ""
                If TarCsv.Checked Then
                    TmpExt = ".csv"
                ElseIf TarKml.Checked Then
                    TmpExt = ".kml"
                ElseIf TarRep.Checked Then
                    TmpExt = ".htm"
                End If
                ' Only the extension is swapped; for example "C:\out\harvest.csv" becomes
                ' "C:\out\harvest.kml" when KML is checked. An empty path is left empty.
                TarFil.Text = IO.Path.ChangeExtension(TarFil.Text, TmpExt)
            End If
        End If
    End Sub
    Private Sub TopSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click
        Using FolderDialog As New FolderBrowserDialog
            FolderDialog.Description = "Top Folder"
            FolderDialog.ShowNewFolderButton = False
            If IsValid(FolNam.Text) Then
                ' The dialog is rooted at My Computer, so a starting path on any drive can be
                ' preselected.
                FolderDialog.RootFolder = Environment.SpecialFolder.MyComputer
                FolderDialog.SelectedPath = FolNam.Text & "\"
            End If
            If (FolderDialog.ShowDialog = DialogResult.OK) Then
                FolNam.Text = FolderDialog.SelectedPath
            End If
        End Using
    End Sub
    Private Sub SrcOpt_CheckedChanged(sender As Object, e As EventArgs) Handles OptFol.CheckedChanged, OptFil.CheckedChanged
        ' Only the controls for the chosen source stay enabled, which matches the branch that
        ' Accept_Click reads.
        FilLst.Enabled = OptFil.Checked
        FilSel.Enabled = OptFil.Checked
        FolNam.Enabled = OptFol.Checked
        FolSel.Enabled = OptFol.Checked
    End Sub
End Class
