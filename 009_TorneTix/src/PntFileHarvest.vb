''' <summary>
''' Dialog that gathers survey points from many drawings and point files and writes them out as CSV,
''' KML, an HTML point report or an HTML status report. Accept_Click does all the work: it builds a
''' path list either by searching a top folder for the checked extensions or from files picked by
''' hand, reads each drawing through a temporary database or each other file through PointSupport,
''' stamps every point with its source folder, file name and projection code, then writes the chosen
''' output. Load and FormClosing round-trip the tab, output choices and extension checks through the
''' registry under ObjKey, and the small handlers fill the path, folder and coordinate system boxes
''' that Accept_Click reads.
''' </summary>
Public Class PntFileHarvest

  ''' <summary>
  ''' Registry subkey under MapWorks for this dialog's settings, and the topic passed to ShowHelp.
  ''' </summary>
  Dim ObjKey As String = "PntFilHar"

  Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
    ' An output path is checked first; without one nothing is read. Msg holds the input problem
    ' found and, if set, is shown at the end instead of writing anything.
    If SupExtStrings.IsValid(TarFil.Text) Then
      Dim Msg = ""

      ' BasNams holds one entry per source base name, added through CheckAdd, and drives the KML
      ' folders; Pths is every file to read, in the order found.
      Dim BasNams As New List(Of String)
      Dim Pths As New List(Of String)

      If SrcTab.SelectedIndex = 0 Then
        If ExtLst.CheckedItems.Count > 0 Then
          If SupExtStrings.IsValid(TopFol.Text) Then
            For Each ExtStr As String In ExtLst.CheckedItems
              ' Each list item ends in a filter such as "(*.dwg)"; starting six characters from
              ' the end and taking five yields the search pattern "*.dwg". This assumes a
              ' three-letter extension.
              Dim Ext As String = ExtStr.Substring(ExtStr.Length - 6, 5)
              ' AllDirectories searches the whole tree under the top folder, and the matches for
              ' each checked pattern are appended one after another.
              Dim TmpFils = IO.Directory.GetFiles(TopFol.Text, Ext, IO.SearchOption.AllDirectories)
              Pths.AddRange(TmpFils)
            Next
          Else
            Msg = "No Top Folder Specified"
          End If
        Else
          Msg = "No File Extensions Checked"
        End If

      ElseIf SrcTab.SelectedIndex = 1 Then
        ' Hand-picked files come from FilSel_Click, which replaces the whole list on each
        ' confirmed pick.
        If FilLst.Items.Count > 0 Then
          For Each FilStr As String In FilLst.Items
            Pths.Add(FilStr)
          Next
        Else
          Msg = "No Point Files Selected"
        End If
      End If

      If Not SupExtStrings.IsValid(Msg) Then

        If Pths.Count > 0 Then

          ' ColAls gathers the points of every file; each point keeps its source in Extended and
          ' Layer so later steps can group them again.
          Dim ColAls As New List(Of SurveyPoint)

          For Each Pth As String In Pths

            Dim PntCol As New List(Of SurveyPoint)

            Dim OutDir As String = IO.Path.GetDirectoryName(Pth)
            Dim OutFil As String = IO.Path.GetFileName(Pth)
            Dim OutPrj As String = ""

            ' Each file base name becomes one KML Folder, and the folder is matched against
            ' Stat.Layer, which is set from the same base name below.
            SupExtStrings.CheckAdd(BasNams, IO.Path.GetFileNameWithoutExtension(OutFil))

            ' Drawings are read straight from their databases; any other extension goes to the
            ' point-file reader in the else branch.
            If IO.Path.GetExtension(Pth).ToUpper = ".DWG" Then

              Dim ErrMsg = ""
              ' The checks run in order and only the first failure is reported. A drawing beside a
              ' file of the same name ending in dwl is treated as open elsewhere, and one whose
              ' version number exceeds the running editor's is not read.
              If Not IO.File.Exists(Pth) Then
                ErrMsg = "Skipped, Drawing File Missing!"
              ElseIf IO.File.Exists(Pth.ToLower.Replace("dwg", "dwl")) Then
                ErrMsg = "Skipped, Drawing Lock Found!"
              ElseIf (IO.File.GetAttributes(Pth) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                ErrMsg = "Skipped, Drawing is Read Only!"
              ElseIf SupExtEditor.DwgVersInt(Pth) > SupExtEditor.VersionNum(SupExtEditor.ActEdt) Then
                ErrMsg = "Skipped, Drawing Version Higher!"
              End If

              If ErrMsg.Length = 0 Then

                ' The active document's database is kept so Finally can make it the working
                ' database again.
                Dim CurDb As Teigha.DatabaseServices.Database = _
                      Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database

                Try
                  ' The temporary database is created empty and without a document, then filled
                  ' from disk with read sharing, so the drawing is never opened in the editor.
                  Using TmpDb As New Teigha.DatabaseServices.Database(False, True)
                    TmpDb.ReadDwgFile(Pth, IO.FileShare.Read, False, Nothing)

                    Using Tx As Teigha.DatabaseServices.Transaction = TmpDb.TransactionManager.StartTransaction

                      ' Object access during the scan resolves against the working database, so it
                      ' points at the drawing being read until Finally restores it; leaving it on
                      ' a disposed database would break later commands.
                      Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = TmpDb

                      Dim Bt As Teigha.DatabaseServices.BlockTable = Tx.GetObject(TmpDb.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead)

                      Dim BtrId As Teigha.DatabaseServices.ObjectId = Bt(Teigha.DatabaseServices.BlockTableRecord.ModelSpace)
                      Dim Btr As Teigha.DatabaseServices.BlockTableRecord = BtrId.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)

                      ' The projection in the drawing's MapWorks ProjCode record depends on its
                      ' format marker: for "2.0A" the second value is an EPSG number turned into
                      ' an alias, for "7.0" it is the code itself. Any other marker, or no record,
                      ' leaves OutPrj empty so the dialog's target system is used later.
                      Dim XRec As Teigha.DatabaseServices.ResultBuffer = SupExtDatabase.XRecordGet(TmpDb, "MapWorks", "ProjCode")
                      If XRec IsNot Nothing Then
                        If XRec.AsArray(0).Value.ToString = "2.0A" Then
                          OutPrj = Project.FindAliasFromEpsg(CInt(XRec.AsArray(1).Value))
                        ElseIf XRec.AsArray(0).Value.ToString = "7.0" Then
                          OutPrj = CStr(XRec.AsArray(1).Value)
                        End If
                      End If

                      For Each BtrId In Btr
                        ' Erased entities are not opened, while entities on locked layers still
                        ' are.
                        Dim Ent As Object = BtrId.GetObject(Teigha.DatabaseServices.OpenMode.ForRead, False, True)
                        If TypeOf Ent Is Teigha.DatabaseServices.BlockReference Then

                          Dim BlkRef As Teigha.DatabaseServices.BlockReference = Ent

                          For Each AttId As Teigha.DatabaseServices.ObjectId In BlkRef.AttributeCollection
                            Dim AttRef As Teigha.DatabaseServices.AttributeReference = AttId.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
                            ' Contains tests the tag against the whole list text, so any tag found
                            ' inside it matches, not only whole entries. The first matching
                            ' attribute converts the block into one point and Exit For stops it
                            ' being added twice.
                            If "POINT,PN,PNTNUM,PNTNO,PT#".Contains(AttRef.Tag.ToUpper) Then
                              PntCol.Add(Points.Block2Survey(BlkRef))
                              Exit For
                            End If
                          Next

                        End If
                      Next

                    End Using
                  End Using
                Catch ex As System.Exception
                  ' A drawing that cannot be read (corrupt, or failing partway) is skipped like those
                  ' above, and the working database is put back.
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Skipped, Drawing Could Not Be Read!", True)
                  Continue For
                Finally
                  Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = CurDb
                End Try

              Else
                ' A failed check is echoed at the command line and the file adds no points, though
                ' its base name is already in BasNams.
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & ErrMsg, True)
              End If

            Else
              PntCol = PointSupport.PntFileRead(Pth)
            End If

            ' Layer is the bare base name so KML folders can match it; Tag is the drawing's
            ' projection code when there is one, else the system typed in the dialog, e.g. a
            ' drawing with no ProjCode record gets TarSys.Text.
            If PntCol.Count > 0 Then

              For Each Stat As SurveyPoint In PntCol
                ' Extended is created when missing, so after this loop every collected point has
                ' one; the CSV Case Else relies on that.
                If Stat.Extended Is Nothing Then
                  Stat.Extended = New Dictionary(Of String, String)
                End If
                Stat.Extended.Add("FILEPATH", SupExtStrings.InQuotes(OutDir, """"))
                Stat.Extended.Add("FILENAME", SupExtStrings.InQuotes(OutFil, """"))
                Stat.Extended.Add("FILECODE", SupExtStrings.InQuotes(OutPrj, """"))
                Stat.Layer = IO.Path.GetFileNameWithoutExtension(OutFil)
                Stat.Tag = IIf(SupExtStrings.IsValid(OutPrj), OutPrj, TarSys.Text)
                ColAls.Add(Stat)
              Next

            End If

          Next

          If ColAls.Count > 0 Then
            ' Only one target is written, tested in the order CSV, KML, point report, status
            ' report.
            If TarCsv.Checked Then
              ' The header is the field list for all points; each row then emits one value per
              ' header field in the same order, empty when a point lacks that extended key, so the
              ' columns stay aligned.
              Dim ExpFlds = PointList.FieldList(ColAls, False)
              ' The CSV uses the system default encoding and overwrites any existing file.
              Using CsvWrt As New IO.StreamWriter(TarFil.Text, False, System.Text.Encoding.Default)
                CsvWrt.WriteLine(Join(ExpFlds.ToArray, ","))
                For Each Pnt As SurveyPoint In ColAls
                  Dim CsvStr As String = ""
                  For Each Fld As String In ExpFlds
                    Dim CsvItm As String = ""
                    Select Case Fld
                      Case "Point" : CsvItm = Pnt.Point
                      Case "Northing" : CsvItm = Pnt.Northing.ToString
                      Case "Easting" : CsvItm = Pnt.Easting.ToString
                      Case "Elevation" : CsvItm = Pnt.Elevation.ToString
                      ' Double quotes in text fields become single quotes before the value is
                      ' joined into the row.
                      Case "Description" : CsvItm = Pnt.RawDescription.Replace("""", "'")
                      Case Else
                        If Pnt.Extended.ContainsKey(Fld) Then
                          CsvItm = Pnt.Extended.Item(Fld).Replace("""", "'")
                        End If
                    End Select
                    CsvStr &= IIf(CsvStr.Length > 0, ",", "") & CsvItm
                  Next
                  CsvWrt.WriteLine(CsvStr)
                Next
                CsvWrt.Close()
              End Using
              SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & ColAls.Count.ToString & ") points written to file.", True)
            ElseIf TarKml.Checked Then
              ' The KML is built in memory and written in one go at the end, as UTF-8 to match the
              ' declaration on its first line.
              Dim KmlTxt As New System.Text.StringBuilder(100000)
              ' Coordinates are transformed into the system named "4326"; with True as the
              ' condition IIf always picks that name.
              Dim PrjNam As String = IIf(True, "4326", "LL84")
              KmlTxt.AppendLine("<?xml version='1.0' encoding='UTF-8'?>")
              KmlTxt.AppendLine("<kml xmlns='http://earth.google.com/kml/2.2'>")
              KmlTxt.AppendLine(StrDup(1, vbTab) & "<Document>")
              ' Ampersands are replaced so the name does not break the XML.
              KmlTxt.AppendLine(StrDup(2, vbTab) & "<name>" & IO.Path.GetFileNameWithoutExtension(TarFil.Text).Replace("&", "-") & "</name>")
              ' Shared styles: the style map points the normal and highlight states at the two
              ' icon styles, and every placemark refers to the map.
              KmlTxt.AppendLine(StrDup(2, vbTab) & "<Style id='s_ylw-pushpin'>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "<IconStyle>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<scale>1.2</scale>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<Icon>")
              KmlTxt.AppendLine(StrDup(5, vbTab) & "<href>http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png</href>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "</Icon>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "</IconStyle>")
              KmlTxt.AppendLine(StrDup(2, vbTab) & "</Style>")
              KmlTxt.AppendLine(StrDup(2, vbTab) & "<StyleMap id='m_ylw-pushpin'>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "<Pair>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<key>normal</key>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<styleUrl>#s_ylw-pushpin</styleUrl>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "</Pair>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "<Pair>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<key>highlight</key>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<styleUrl>#s_ylw-pushpin_hl</styleUrl>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "</Pair>")
              KmlTxt.AppendLine(StrDup(2, vbTab) & "</StyleMap>")
              KmlTxt.AppendLine(StrDup(2, vbTab) & "<Style id='s_ylw-pushpin_hl'>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "<IconStyle>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<scale>1.2</scale>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "<Icon>")
              KmlTxt.AppendLine(StrDup(5, vbTab) & "<href>http://maps.google.com/mapfiles/kml/shapes/placemark_circle_highlight.png</href>")
              KmlTxt.AppendLine(StrDup(4, vbTab) & "</Icon>")
              KmlTxt.AppendLine(StrDup(3, vbTab) & "</IconStyle>")
              KmlTxt.AppendLine(StrDup(2, vbTab) & "</Style>")
              ' One Folder per source base name, holding the points whose Layer matches it
              ' case-insensitively. Points with an empty Tag have no source system to transform
              ' from and are left out, and a source with no points still gets an empty Folder.
              For Each FilStr As String In BasNams
                KmlTxt.AppendLine(StrDup(2, vbTab) & "<Folder>")
                KmlTxt.AppendLine(StrDup(3, vbTab) & "<name>" & FilStr.Replace("&", "-") & "</name>")
                For Each Pnt As SurveyPoint In ColAls
                  If Pnt.Layer.ToUpper = FilStr.ToUpper AndAlso SupExtStrings.IsValid(Pnt.Tag) Then

                    ' Loc is the point moved from its own system, named by Tag, into the KML
                    ' system; X is the longitude and Y the latitude, as the rows below show.
                    Dim Loc = Project.TransformPoint(Pnt.Tag, PrjNam, Pnt.Location)

                    KmlTxt.AppendLine(StrDup(3, vbTab) & "<Placemark>")
                    KmlTxt.AppendLine(StrDup(4, vbTab) & "<name>" & Pnt.Point & "</name>")

                    ' The description is an HTML table inside CDATA, so its markup is not parsed
                    ' as KML.
                    KmlTxt.Append(StrDup(4, vbTab) & "<description><![CDATA[<table>")
                    KmlTxt.Append("<tr><td align='right'>Point:</td><td><b>" & Pnt.Point.Replace("&", "+") & "</b></td></tr>")
                    KmlTxt.Append("<tr><td align='right'>Northing:</td><td><b>" & Pnt.Northing.ToString & "</b></td></tr>")
                    KmlTxt.Append("<tr><td align='right'>Easting:</td><td><b>" & Pnt.Easting.ToString & "</b></td></tr>")
                    KmlTxt.Append("<tr><td align='right'>Elevation:</td><td><b>" & Pnt.Elevation.ToString & "</b></td></tr>")
                    KmlTxt.Append("<tr><td align='right'>Description:</td><td><b>" & Pnt.RawDescription.Replace("&", "+") & "</b></td></tr>")
                    ' The hemisphere letter follows the sign: positive gives N or E, zero or below
                    ' gives S or W.
                    KmlTxt.Append("<tr><td align='right'>Latitude:</td><td><b>" & SupGenFormat.FmtDmsAng(Loc.Y, 2) & IIf(Loc.Y > 0.0, " N", " S") & "</b></td></tr>")
                    KmlTxt.Append("<tr><td align='right'>Longitude:</td><td><b>" & SupGenFormat.FmtDmsAng(Loc.X, 2) & IIf(Loc.X > 0.0, " E", " W") & "</b></td></tr>")

                    ' Extended entries, including the FILEPATH, FILENAME and FILECODE values added
                    ' during collection, follow a divider row.
                    If Pnt.Extended IsNot Nothing Then
                      KmlTxt.Append("<tr><td><hr></td><td><hr></td></tr>")
                      For Each Ent As KeyValuePair(Of String, String) In Pnt.Extended
                        Dim Txt As String = "<tr><td nowrap align='right'>" & Ent.Key & "</td><td><b>" & Ent.Value & "</b></td></tr>"
                        KmlTxt.Append(Txt)
                      Next
                    End If

                    KmlTxt.Append("</table>]]></description>" & vbCrLf)

                    KmlTxt.AppendLine(StrDup(4, vbTab) & "<styleUrl>")
                    KmlTxt.AppendLine(StrDup(5, vbTab) & "#m_ylw-pushpin")
                    KmlTxt.AppendLine(StrDup(4, vbTab) & "</styleUrl>")
                    KmlTxt.AppendLine(StrDup(4, vbTab) & "<Point>")
                    KmlTxt.AppendLine(StrDup(5, vbTab) & "<coordinates>")
                    ' KML coordinates put longitude before latitude, so X comes first.
                    KmlTxt.AppendLine(StrDup(6, vbTab) & SupExtPoint3d.ToStringXY(Loc, ""))
                    KmlTxt.AppendLine(StrDup(5, vbTab) & "</coordinates>")
                    KmlTxt.AppendLine(StrDup(4, vbTab) & "</Point>")
                    KmlTxt.AppendLine(StrDup(3, vbTab) & "</Placemark>")

                  End If
                Next
                KmlTxt.AppendLine(StrDup(2, vbTab) & "</Folder>")
              Next
              KmlTxt.AppendLine(StrDup(1, vbTab) & "</Document>")
              KmlTxt.AppendLine("</kml>")
              Using KmlWrt As New System.IO.StreamWriter(TarFil.Text, False, System.Text.Encoding.UTF8)
                KmlWrt.Write(KmlTxt.ToString)
                KmlWrt.Close()
              End Using

            ElseIf TarRep.Checked Then
              ' The report HTML is generated into a hidden browser control and saved from it, so
              ' the control only lives for this block.
              Using WebBrw As New System.Windows.Forms.WebBrowser

                Dim TitTxt = "Point Harvest Report"
                Dim HdrTxt As New Dictionary(Of String, String)
                HdrTxt.Add("Date/Time:", Format(Now, "Long Date") & "  " & Format(Now, "Long Time"))

                Dim TblDat As New System.Data.DataTable
                TblDat.TableName = "Points"
                TblDat.Columns.Add("Point", GetType(String))
                TblDat.Columns.Add("Northing", GetType(Double))
                TblDat.Columns.Add("Easting", GetType(Double))
                TblDat.Columns.Add("Elevation", GetType(Double))
                TblDat.Columns.Add("Description", GetType(String))
                TblDat.Columns.Add("Extended", GetType(String))

                ' One row per collected point. Extended is joined as key=value lines separated by
                ' CRLF, so a point carrying only the three source keys gives three lines in the
                ' last column.
                For Each Pnt As SurveyPoint In ColAls
                  Dim TblRow As System.Data.DataRow = TblDat.Rows.Add
                  TblRow(0) = Pnt.Point
                  TblRow(1) = Pnt.Northing
                  TblRow(2) = Pnt.Easting
                  TblRow(3) = Pnt.Elevation
                  TblRow(4) = Pnt.RawDescription
                  If Pnt.Extended IsNot Nothing Then
                    Dim ExtTxt = ""
                    For Each Ext As KeyValuePair(Of String, String) In Pnt.Extended
                      Dim ExtKey = Ext.Key
                      Dim ExtVal = Ext.Value
                      ExtTxt &= IIf(SupExtStrings.IsValid(ExtTxt), vbCrLf, "") & ExtKey & "=" & ExtVal
                    Next
                    TblRow(5) = ExtTxt
                  End If
                Next

                Dim OutTxt As New Dictionary(Of String, String)

                ' OutTxt is passed empty here; the status report uses the same argument for its
                ' duplicate messages.
                SupExtWebBrowser.ReportGenerate(WebBrw, TitTxt, HdrTxt, TblDat, OutTxt)

                SupExtWebBrowser.SaveAsFile(WebBrw, TarFil.Text)

              End Using
            ElseIf TarSta.Checked Then
              ' The status report has one row per source path, with its projection code, the point
              ' numbers it uses and the numbers still free.
              Using WebBrw As New System.Windows.Forms.WebBrowser

                Dim TitTxt = "Point Status Report"
                Dim HdrTxt As New Dictionary(Of String, String)
                HdrTxt.Add("Date/Time:", Format(Now, "Long Date") & "  " & Format(Now, "Long Time"))

                Dim TblDat As New System.Data.DataTable
                TblDat.TableName = "Status"
                TblDat.Columns.Add("Drawing", GetType(String))
                TblDat.Columns.Add("Code", GetType(String))
                TblDat.Columns.Add("Used", GetType(String))
                TblDat.Columns.Add("Free", GetType(String))

                For Each Pth As String In Pths

                  Dim DwgDir As String = IO.Path.GetDirectoryName(Pth)
                  Dim DwgFil As String = IO.Path.GetFileName(Pth)

                  Dim DwgCod = ""
                  Dim UsedPnts As New List(Of String)

                  ' Points are matched to the path by their stored folder and file name, compared
                  ' case-insensitively; the first nonempty FILECODE becomes the row's code.
                  For Each Pnt As SurveyPoint In ColAls
                    If Pnt.Extended IsNot Nothing Then
                      Dim PntDir As String = SupExtStrings.UnQuote(Pnt.Extended.Item("FILEPATH"))
                      Dim PntFil As String = SupExtStrings.UnQuote(Pnt.Extended.Item("FILENAME"))
                      Dim PntCod As String = SupExtStrings.UnQuote(Pnt.Extended.Item("FILECODE"))
                      If PntDir.ToUpper = DwgDir.ToUpper AndAlso PntFil.ToUpper = DwgFil.ToUpper Then
                        UsedPnts.Add(Pnt.Point)
                        If Not SupExtStrings.IsValid(DwgCod) And SupExtStrings.IsValid(PntCod) Then DwgCod = PntCod
                      End If
                    End If
                  Next

                  Dim TblRow As System.Data.DataRow = TblDat.Rows.Add
                  TblRow(0) = Pth
                  TblRow(1) = DwgCod

                  ' A path with no matched points keeps both placeholder texts.
                  Dim PntUse As String = "(No Points)"
                  Dim PntFrs As String = "(All Points)"
                  If UsedPnts.Count > 0 Then
                    Call SupExtStrings.SortNumericAlpha(UsedPnts)
                    ' This relies on the sort leaving the highest point number last. With used
                    ' points 1, 2 and 5, UsdMax is 5 and the free list starts as 1 to 5.
                    Dim UsdMax As Integer = CInt(UsedPnts(UsedPnts.Count - 1))
                    Dim FreLst As New List(Of String)(UsdMax)
                    For Idx As Integer = 1 To UsdMax
                      FreLst.Add(CStr(Idx))
                    Next
                    For Each Str As String In UsedPnts
                      ' Each used point goes through ToInteger and back to text so it matches the
                      ' plain numbers in the free list; Remove drops only the first match.
                      FreLst.Remove(CStr(SupExtStrings.ToInteger(Str)))
                    Next
                    PntUse = Points.RangeString(UsedPnts)
                    If FreLst.Count > 0 Then
                      ' Example: used 1, 2 and 5 leave 3 and 4 free, so Free is the range text of
                      ' 3 and 4, a comma, then 6-2147483647 for everything above the highest used
                      ' number. With no gaps below the highest number, Free keeps its starting
                      ' text.
                      PntFrs = IIf(FreLst.Count > 0, Points.RangeString(FreLst) & ",", "") & Format(UsdMax + 1, "") & "-" & Integer.MaxValue.ToString
                    End If
                  End If

                  TblRow(2) = PntUse
                  TblRow(3) = PntFrs

                Next

                Dim OutTxt As New Dictionary(Of String, String)
                Dim ErrTxt As New Dictionary(Of String, Integer)

                ' Counts each exact point name across all files; any name seen more than once gets
                ' a message in OutTxt keyed by that name.
                For Each Pnt As SurveyPoint In ColAls

                  If Not ErrTxt.ContainsKey(Pnt.Point) Then
                    ErrTxt.Add(Pnt.Point, 1)
                  Else
                    ErrTxt.Item(Pnt.Point) += 1
                  End If

                Next

                For Each Rpt As KeyValuePair(Of String, Integer) In ErrTxt
                  If Rpt.Value > 1 Then
                    Dim ErrPnt As String = Rpt.Key
                    Dim ErrMsg As String = "Duplicated in "
                    Dim Cnt As Integer = 0
                    For Each Pnt As SurveyPoint In ColAls
                      If Pnt.Point.ToUpper = ErrPnt.ToUpper Then
                        ErrMsg &= SupExtStrings.UnQuote(Pnt.Extended("FILENAME"))
                        ' The separator is left off after the last counted match, so a point found
                        ' in A.txt and B.txt gives "Duplicated in A.txt,B.txt".
                        ErrMsg &= IIf((Cnt + 1) = Rpt.Value, "", ",")
                        Cnt += 1
                      End If
                    Next
                    OutTxt.Add(ErrPnt, ErrMsg)
                  End If
                Next

                SupExtWebBrowser.ReportGenerate(WebBrw, TitTxt, HdrTxt, TblDat, OutTxt)

                SupExtWebBrowser.SaveAsFile(WebBrw, TarFil.Text)

              End Using
            End If
            ' The finished file can be opened with its associated program; the dialog closes after
            ' any write step.
            If TarRun.Checked AndAlso IO.File.Exists(TarFil.Text) Then
              Process.Start(TarFil.Text)
            End If
            Close()
          Else
            ' With no points the dialog stays open so the inputs can be changed.
            MsgBox("No Points Collected", vbExclamation, Text)
          End If
        Else
          ' Reached when the search or list gave no paths, including when neither source tab is
          ' selected.
          Msg = "No Qualifying Files Found"
        End If
      End If

      If SupExtStrings.IsValid(Msg) Then
        MsgBox(Msg, vbExclamation, Text)
        Exit Sub
      End If

    Else
      MsgBox("No Output File", vbExclamation)
      Exit Sub
    End If
  End Sub

  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    Close()
  End Sub

  Private Sub ExtAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtAll.Click
    For Idx As Integer = 0 To ExtLst.Items.Count - 1
      ExtLst.SetItemChecked(Idx, True)
    Next
  End Sub

  Private Sub ExtNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtNon.Click
    For Idx As Integer = 0 To ExtLst.Items.Count - 1
      ExtLst.SetItemChecked(Idx, False)
    Next
  End Sub

  ''' <summary>
  ''' Offers drawings plus every point import filter; a confirmed pick replaces the whole list,
  ''' while cancel keeps it.
  ''' </summary>
  Private Sub FilSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilSel.Click
    Using OpnDlg As New OpenFileDialog
      Dim PntFls As New List(Of String)
      PntFls.Add("CAD Drawings (*.dwg)")
      PntFls.AddRange(PointSupport.PntImportFilters.ToArray)
      OpnDlg.Filter = SupExtStrings.ExtFilters(PntFls)
      OpnDlg.Title = "Select Data Files"
      OpnDlg.Multiselect = True
      If OpnDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
        FilLst.Items.Clear()
        For Each Str As String In OpnDlg.FileNames
          FilLst.Items.Add(Str)
        Next
      End If
    End Using
  End Sub

  ''' <summary>
  ''' The settings saved here are read back in MainForm_Load. Each extension's check state is keyed
  ''' by its three letters in title case, e.g. "CAD Drawings (*.dwg)" is stored as ExtDwg.
  ''' </summary>
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SrcTab", SrcTab.SelectedIndex)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarCsv", TarCsv.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarKml", TarKml.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarRun", TarRun.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarRep", TarRep.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarSta", TarSta.Checked)
    For Idx As Integer = 0 To ExtLst.Items.Count - 1
      Dim Str As String = ExtLst.Items.Item(Idx)
      Dim Ext As String = Str.Substring(Str.Length - 4, 3)
      SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Ext" & SupExtStrings.ToCase(Ext, SupExtStrings.CaseMethod.Title), ExtLst.GetItemChecked(Idx))
    Next
  End Sub

  ''' <summary>
  ''' The extension list is sorted before filling, so its order is stable and each check is restored
  ''' from the same key written at closing. Every setting has a default for the first run.
  ''' </summary>
  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    Dim Ctl As Control
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
      Ctl = Me
      SupExtControls.SetDark(Ctl)
    End If
    ' The product prefix is added to the title except when running under a debugger.
    If Not Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text
    SrcTab.SelectedIndex = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SrcTab", 0)
    TarCsv.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarCsv", True)
    TarKml.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarKml", False)
    TarRun.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarRun", True)
    TarRep.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarRep", False)
    TarSta.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarSta", False)
    Dim FilExts As New List(Of String)
    FilExts.Add("CAD Drawings (*.dwg)")
    FilExts.AddRange(PointSupport.PntImportFilters.ToArray)
    FilExts.Sort()
    For Each FilStr As String In FilExts
      Dim FilExt = FilStr.Substring(FilStr.Length - 4, 3)
      Dim IsChk = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Ext" & SupExtStrings.ToCase(FilExt, SupExtStrings.CaseMethod.Title), False)
      ExtLst.Items.Add(FilStr, IsChk)
    Next
    ' The top folder starts at the current drawing's path.
    TopFol.Text = SupExtEditor.DwgPath(SupExtEditor.ActEdt)
    Accept.Focus()
  End Sub

  Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
  End Sub

  ''' <summary>
  ''' An empty result from the selector leaves the current system unchanged.
  ''' </summary>
  Private Sub TarGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarGet.Click
    Dim Sys = TorneTix.Project.SelectSystem(TarSys.Text)
    If SupExtStrings.IsValid(Sys) Then TarSys.Text = Sys
  End Sub

  ''' <summary>
  ''' The filter follows the current target: CSV, KML, otherwise HTML for both reports.
  ''' </summary>
  Private Sub TarSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarSel.Click
    Using SavDlg As New SaveFileDialog
      If TarCsv.Checked Then
        SavDlg.Filter = "Comma Separated Values File (*.csv)|*.csv"
      ElseIf TarKml.Checked Then
        SavDlg.Filter = "Keyhole Markup Language File (*.kml)|*.kml"
      Else
        SavDlg.Filter = "Hypertext Markup Language File (*.htm)|*.htm"
      End If
      SavDlg.Title = "Designate Output File"
      If SavDlg.ShowDialog() = DialogResult.OK Then
        TarFil.Text = SavDlg.FileName
      End If
    End Using
  End Sub

  ''' <summary>
  ''' The coordinate system controls are enabled only for KML, the one output that transforms
  ''' points. An existing output path has its extension switched to .kml or .csv to follow the
  ''' choice.
  ''' </summary>
  Private Sub TargetCheckChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarKml.CheckedChanged, TarCsv.CheckedChanged
    TarLbl.Enabled = TarKml.Checked
    TarSys.Enabled = TarKml.Checked
    TarGet.Enabled = TarKml.Checked
    If SupExtStrings.IsValid(TarFil.Text) Then
      Dim NewExt As String = IIf(TarKml.Checked, ".kml", ".csv")
      TarFil.Text = IO.Path.ChangeExtension(TarFil.Text, NewExt)
    End If
  End Sub

  ''' <summary>
  ''' When a folder is already set, browsing starts there under the computer root, with a trailing
  ''' backslash added to the path handed to the dialog.
  ''' </summary>
  Private Sub TopSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TopSel.Click
    Using FldDlg As New FolderBrowserDialog
      FldDlg.Description = "Top Folder"
      FldDlg.ShowNewFolderButton = False
      If SupExtStrings.IsValid(TopFol.Text) Then
        FldDlg.RootFolder = Environment.SpecialFolder.MyComputer
        FldDlg.SelectedPath = TopFol.Text & "\"
      End If
      If FldDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
        TopFol.Text = FldDlg.SelectedPath
      End If
    End Using
  End Sub

End Class
