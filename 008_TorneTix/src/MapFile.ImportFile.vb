' Reads one map file, choosing a parser by the file's extension, and turns its points, lines,
' texts, faces and images into entities that are appended to the shared list _EntLst. Most of them
' go on the layer _CurLay with colour index 256, which is ByLayer. Several branches also attach
' the source attributes as a string dictionary under the "DSMW_XDATA" application name through
' SupExtEntity.SetExtended, some of them only when _ExtDat is set. Each branch records success in
' _ValMap, which decides the closing message with its elapsed time. The .TAB branch converts its
' input to a MIF file with a separate program and then calls Import again on that file.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.Runtime

Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Collections.ObjectModel

Imports System.Xml
Imports System.Xml.XPath

Partial Public Class MapFile

#Region "Import"

    ''' <summary>
    ''' FilNam is matched only on its extension, compared in upper case, so ".bln" and ".BLN" take
    ''' the same branch. An extension with no Case leaves _ValMap as it stood before the call, and
    ''' the closing message then follows that earlier value. No exception is caught here, so a
    ''' parser that throws leaves the method before the closing message.
    ''' </summary>
    Public Sub Import(ByVal FilNam As String)

        ' Start time for the elapsed seconds printed in the closing message.
        Dim StartTime As Date = Now
        Dim SavTxtSize As Double = SupExtEditor.TextSize(SupExtEditor.ActEdt)


        ' Echoed before any parsing begins; the message at the end of the method reports the time
        ' taken or an error.
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Map File ... ", False)
        SupGenSystem.DoEvents()

        ' The name without folder or extension labels the GML progress messages and prefixes the
        ' layer names created by the XML branch.
        Dim NamNoExt As String = IO.Path.GetFileNameWithoutExtension(FilNam)

        Select Case IO.Path.GetExtension(FilNam).ToUpper

            Case ".BLN"
                ' A BLN file is a series of blocks: a header line whose first field is the vertex
                ' count, followed by exactly that many coordinate lines. Each block becomes one 2D
                ' polyline.
                Using SR As New StreamReader(FilNam)
                    Do While True
                        Dim CurLin As String = SR.ReadLine
                        If CurLin Is Nothing Then Exit Do
                        ' Double quotes are removed before splitting, so a header written as "5",1
                        ' still yields Arr(0) = 5.
                        Dim Arr() As String = CurLin.Replace(Chr(34), "").Replace(",,", "").Split(",")
                        ' The count is converted implicitly from text, so a header whose first
                        ' field is not a number stops the import with an exception.
                        Dim PntQty As Integer = Arr(0)
                        Dim PntCol As New List(Of Point3d)
                        ' The coordinate lines are consumed even for blocks that turn out too
                        ' short to draw, which keeps the next header aligned.
                        For i As Integer = 1 To PntQty
                            CurLin = SR.ReadLine
                            PntCol.Add(SupGenConvert.Str2P3D(CurLin, "XYZ"))
                        Next
                        If PntCol.Count > 1 Then
                            ' A lightweight polyline holds only X and Y per vertex; the Z of the
                            ' first point becomes the common Elevation and the Z values of the
                            ' other points are dropped.
                            Dim CurPln As New Polyline(PntCol.Count)
                            CurPln.SetDatabaseDefaults()
                            For j As Integer = 0 To PntCol.Count - 1
                                Dim Acp As Point3d = PntCol(j)
                                CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                            Next
                            CurPln.Elevation = PntCol(0).Z
                            CurPln.LayerId = _CurLay
                            CurPln.ColorIndex = 256
                            _EntLst.Add(CurPln)
                        End If
                    Loop
                    SR.Close()
                End Using
                ' Set as soon as the file has been read, whether or not any block produced a
                ' polyline.
                _ValMap = True

            Case ".CSV"
                ' --- This file is in Lat/Long.
                Using SR As New StreamReader(FilNam)
                    ' The first line is the column header and is consumed here.
                    Dim Lin As String = SR.ReadLine
                    ' Only a file whose header matches this text exactly, in case and in column
                    ' order, is read; for any other header no points are made, though _ValMap is
                    ' still set below.
                    If Lin = "VIDEO;DATE;TIME;LAT;LON;ALT_MTRS;SPEED_KMTRS;DIRECTION" Then
                        While SR.Peek >= 0
                            Dim CurSymStr As String = SR.ReadLine
                            ' Each row needs at least eight semicolon-separated columns, since
                            ' columns 0 to 7 are all read.
                            Dim Col As New List(Of String)(CurSymStr.Split(";"))

                            Dim DecLon As Double = 0.0, DecLat As Double = 0.0, M As Double = 0.0

                            ' Latitude and longitude come either as degrees and decimal minutes
                            ' separated by spaces, or as plain decimal numbers; a space in both
                            ' columns selects the first form.
                            If Col(3).Contains(" ") AndAlso Col(4).Contains(" ") Then
                                Dim LatLst As New List(Of String)(Col(3).Replace("'", " ").Split(" "))
                                ' --- Evaluate: 09 35.344477 N
                                DecLat = LatLst(0)
                                ' Minutes are divided by 60 and added to the whole degrees: for 09
                                ' 35.344477 N, 35.344477 / 60 = 0.5890746, giving 9.5890746.
                                DecLat += LatLst(1) / 60.0
                                ' The third word gives the hemisphere; only S makes the latitude
                                ' negative, any other word leaves it positive.
                                If LatLst(2) = "S" Then DecLat = -DecLat
                                Dim LonLst As New List(Of String)(Col(4).Replace("'", " ").Split(" "))
                                ' --- Evaluate: 035 19.926885 W
                                DecLon = LonLst(0)
                                ' Same rule for longitude: 035 19.926885 W gives 35 + 0.3321148 =
                                ' 35.3321148, and W then makes it -35.3321148.
                                DecLon += LonLst(1) / 60.0
                                If LonLst(2) = "W" Then DecLon = -DecLon
                            Else
                                ' --- Evaluate: 0.9068306, W027.3375798, 0.0, 103.656 
                                DecLat = CDbl(Col(3))
                                DecLon = CDbl(Col(4))
                            End If
                            ' The altitude column becomes Z; it is converted implicitly, so it
                            ' must hold a number.
                            M = Col(5)
                            ' X is longitude and Y latitude, left in decimal degrees with no
                            ' projection into drawing units.
                            Dim CurPnt As New Point3d(DecLon, DecLat, M)
                            ' The columns that are not coordinates travel with the point as
                            ' extended data; the keys are fixed, so Add never meets a duplicate.
                            Dim Dat As New Dictionary(Of String, String)
                            Dat.Add("Video", Col(0))
                            Dat.Add("Date", Col(1))
                            Dat.Add("Time", Col(2))
                            Dat.Add("Speed", Col(6))
                            Dat.Add("Direction", Col(7))
                            Dim CurHtp As New DBPoint(CurPnt)
                            CurHtp.SetDatabaseDefaults()
                            CurHtp.LayerId = _CurLay
                            CurHtp.ColorIndex = 256
                            ' Attached for every row, whatever the value of _ExtDat.
                            SupExtEntity.SetExtended(CurHtp, Dat, "DSMW_XDATA")
                            _EntLst.Add(CurHtp)
                        End While
                        SR.Close()
                    End If
                End Using
                _ValMap = True

            Case ".DLG", ".OPT"
                Dim DlgStr As String = ""
                Using SR As New StreamReader(FilNam)
                    ' The whole file is read into one string and split into rows below.
                    DlgStr = SR.ReadToEnd
                    Dim DelStr As String = ""
                    ' The line break is detected once for the whole file: CR LF when it appears
                    ' anywhere, otherwise LF. With neither, DelStr stays empty.
                    If DlgStr.Contains(Chr(13) & Chr(10)) Then
                        DelStr = Chr(13) & Chr(10)
                    ElseIf DlgStr.Contains(Chr(10)) Then
                        DelStr = Chr(10)
                    End If
                    Dim RowLst As New List(Of String)
                    ' Start columns of the three easting and northing fields on a coordinate row.
                    ' Each field is 11 wide and each pair takes 24 columns, so pair 2 starts at 25
                    ' and pair 3 at 49; index 0 is a placeholder so that n can run from 1 to 3.
                    Dim ColEas() As Integer = {0, 1, 25, 49}
                    Dim ColNor() As Integer = {0, 13, 37, 61}
                    Dim AsciRow() As String = DlgStr.Split(DelStr)
                    ' Rows 0 to 14 are the file header and are skipped. The pass at i =
                    ' AsciRow.Length, one past the last row, reads as an empty row.
                    For i As Integer = 15 To AsciRow.Length
                        ' Any LF the split leaves in a row is removed, so rows compare the same
                        ' whichever break the file uses.
                        Dim CurRow As String = If(i < AsciRow.Length, AsciRow(i).Replace(Chr(10), ""), "")
                        Dim NewRec As Boolean = False
                        If i = AsciRow.Length Then
                            NewRec = True
                        ElseIf CurRow.Length = 0 Then
                            NewRec = True
                        Else
                            ' A row that begins with anything other than a space starts a new
                            ' record; rows indented by a space continue the record before them.
                            ' The i > 15 test keeps the first record row from flushing a list that
                            ' is still empty.
                            If CurRow.Substring(0, 1) <> " " AndAlso i > 15 Then NewRec = True
                        End If
                        ' The collected record (header row plus continuation rows) is drawn when
                        ' the next record or an empty row begins, or after the last row, so a
                        ' file need not end in a line break.
                        If NewRec Then
                            ' RowLst(0) is the record's first row and its first character selects
                            ' the record type; an empty first row, left behind by a blank line,
                            ' draws nothing.
                            If RowLst(0).Length > 0 Then
                                Select Case RowLst(0).Substring(0, 1)
                                    Case "A"
                                        ' --- This row is a SPOT ELEVATION POINT
                                        ' --- Ex. A      128.8 GN  705463.87MN  928948.83       0.00
                                        Dim CurEast As Double = RowLst(0).Substring(7, 11).Trim
                                        ' Spot elevations take the easting from columns 7 to 17
                                        ' and the northing from columns 19 to 29; Z is set to 0
                                        ' rather than read.
                                        Dim CurNorth As Double = RowLst(0).Substring(19, 11).Trim
                                        Dim CurPnt As New Point3d(CurEast, CurNorth, 0.0)
                                        Dim CurHtp As New DBPoint(CurPnt)
                                        CurHtp.SetDatabaseDefaults()
                                        CurHtp.LayerId = _CurLay
                                        CurHtp.ColorIndex = 256
                                        _EntLst.Add(CurHtp)
                                    Case "L"
                                        ' --- This row is a POLYLINE
                                        ' --- Ex. L                                                        9
                                        '             713369.14  928899.26            713367.89  928876.09  
                                        ' --- Ex. L                                                       10
                                        '             713005.71  928709.84            712991.97  928709.84 
                                        '               713005.71  928713.64            712991.97  928713.64 
                                        '               713005.71  928717.21            712991.97  928717.21 
                                        '               713005.71  928720.01            713003.26  928719.85
                                        Dim PntQty As Integer = RowLst(0).Substring(43, 6)
                                        ' The vertex count sits in columns 43 to 48 of the header
                                        ' row; a line of one vertex or none is not drawn, and its
                                        ' continuation rows are dropped with the record.
                                        If PntQty > 1 Then
                                            Dim CurPln As New Polyline(PntQty)
                                            CurPln.SetDatabaseDefaults()
                                            ' Vertices start on the row after the header, three
                                            ' pairs per row. n picks the pair (1 to 3; index 0 of
                                            ' ColEas and ColNor is unused), with the easting at
                                            ' ColEas(n) and the northing at ColNor(n), each 11
                                            ' wide. m moves to the next row after the third pair.
                                            ' For example, vertex 4 is the first pair of the
                                            ' second coordinate row, read at columns 1 and 13.
                                            Dim m As Integer = 1
                                            ' Trace for 5 vertices: j = 1, 2, 3 read row 1 at
                                            ' pairs 1, 2, 3; after the third pair m becomes 2 and
                                            ' n returns to 1, so j = 4 and 5 read row 2 at pairs 1
                                            ' and 2.
                                            Dim n As Integer = 1
                                            For j As Integer = 1 To PntQty
                                                Dim CurEast As Double = RowLst(m).Substring(ColEas(n), 11).Trim
                                                Dim CurNorth As Double = RowLst(m).Substring(ColNor(n), 11).Trim
                                                CurPln.AddVertexAt(j - 1, New Point2d(CurEast, CurNorth), 0, 0, 0)
                                                m = IIf(n = 3, m + 1, m)
                                                n = IIf(n = 3, 1, n + 1)
                                            Next
                                            ' These records carry no height, so every line lies at
                                            ' elevation 0.
                                            CurPln.Elevation = 0.0
                                            CurPln.LayerId = _CurLay
                                            CurPln.ColorIndex = 256
                                            _EntLst.Add(CurPln)
                                        End If
                                    Case "N"
                                        ' --- This row is a NAME
                                        ' --- Ex. N 680131.39MN  724590.03         "69".163
                                        Dim CurEast As Double = RowLst(0).Substring(7, 11).Trim
                                        ' Name records use the same fixed columns as spot
                                        ' elevations; only the position is kept, and the quoted
                                        ' text after it is not read into the point.
                                        Dim CurNorth As Double = RowLst(0).Substring(19, 11).Trim
                                        Dim CurPnt As New Point3d(CurEast, CurNorth, 0.0)
                                        Dim CurHtp As New DBPoint(CurPnt)
                                        CurHtp.SetDatabaseDefaults()
                                        CurHtp.LayerId = _CurLay
                                        CurHtp.ColorIndex = 256
                                        _EntLst.Add(CurHtp)
                                End Select
                            End If
                            ' Emptied after each flush so the next record holds only its own rows.
                            RowLst.Clear()
                        End If
                        ' Every row is collected, including the row that just triggered the flush,
                        ' which becomes the first row of the new record; the empty row added on
                        ' the pass past the end is never drawn.
                        RowLst.Add(CurRow)
                    Next
                    SR.Close()
                End Using
                _ValMap = True

            Case ".FLT"
                ' Read as ASCII, so bytes above 127 arrive as '?'.
                Dim fString As String = File.ReadAllText(FilNam, System.Text.Encoding.ASCII)
                ' Lines end in CR LF, CR or LF.
                Dim LinLst As New List(Of String)(fString.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None))
                ' Only the first line is checked for a leading # and dropped.
                If LinLst(0).StartsWith("#") Then
                    LinLst.RemoveAt(0)
                End If
                ' Trailing lines that SupExtStrings.IsValid rejects after trimming are removed, so
                ' the END sentinel added next follows the last data line directly.
                Do While Not SupExtStrings.IsValid(LinLst(LinLst.Count - 1).Trim)
                    LinLst.RemoveAt(LinLst.Count - 1)
                Loop
                ' END is a sentinel rather than file content: reaching it closes the block still
                ' being collected, so the last block is drawn without a header after it.
                LinLst.Add("END")
                ' --- File Should be:
                ' --- End of File
                ' --- A blank Line
                ' --- "end" to close the block
                Dim Des As String = ""
                Dim PntColl As New List(Of Point3d)
                For i As Integer = 0 To LinLst.Count - 1
                    ' Each line is trimmed before testing, so indentation does not hide a header
                    ' letter.
                    Dim Cur As String = LinLst(i).Trim
                    ' A line that starts with a letter is a block header. It closes the
                    ' previous block before its own point is taken.
                    Dim HdrLin As Boolean = Char.IsLetter(Cur, 0)
                    ' Order matters here: the block collected so far is closed, with the
                    ' description taken from its own header, before the new header's point and
                    ' description are read below.
                    If Cur = "END" Or HdrLin Then
                        ' --- Have a line of data in PntCol and need to test for the END tag
                        ' --- The next line is a new block
                        If PntColl.Count > 0 Then
                            ' --- Add a line
                            Dim CurPlt As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PntColl), False)
                            ' A Polyline3d keeps the Z of every point, so blocks need not be flat;
                            ' the False argument leaves it open.
                            CurPlt.SetDatabaseDefaults()
                            CurPlt.LayerId = _CurLay
                            CurPlt.ColorIndex = 256
                            ' Only a description that IsValid accepts is stored, under the key
                            ' DESCRIPTION.
                            If SupExtStrings.IsValid(Des) Then
                                ' --- Add a record with the description of the block.
                                Dim CurXDat As New Dictionary(Of String, String)
                                CurXDat.Add("DESCRIPTION", Des)
                                SupExtEntity.SetExtended(CurPlt, CurXDat, "DSMW_XDATA")
                            End If
                            _EntLst.Add(CurPlt)
                            ' Cleared so the next block collects only its own points.
                            PntColl.Clear()
                        End If
                    End If
                    ' Header lines and plain data lines each give one point; only END gives none.
                    If Cur <> "END" Then
                        ' --- Drop the header's first letter; a sign or point starts a coordinate
                        If HdrLin Then Cur = Cur.Substring(1)
                        Dim AttArr As New List(Of String)(Cur.Split(" "))
                        Dim PntX As Double = SupExtStrings.ToDouble(AttArr(0))
                        Dim PntY As Double = SupExtStrings.ToDouble(AttArr(1))
                        Dim PntZ As Double = SupExtStrings.ToDouble(AttArr(2))
                        ' --- Collect the points
                        PntColl.Add(New Point3d(PntX, PntY, PntZ))
                        ' --- Evaluate: 3004644.25 175859.99 0.00 Hill    NOTE anything after the 3rd value is a description
                        If HdrLin Then
                            ' --- A header may carry a description for its point string ("Hill" for
                            ' --- example); one without keeps none from an earlier block
                            Des = ""
                            ' Every word after Z joins the description. For the words Hill and
                            ' Top, Des grows to " Hill  Top " and Trim leaves "Hill  Top", with
                            ' two spaces between the words.
                            For k As Integer = 3 To AttArr.Count - 1
                                Des &= " " & AttArr(k) & " "
                            Next
                            Des = Des.Trim
                        End If
                    End If
                Next
                _ValMap = True

            Case ".UNG", ".LF"
                ' Points gather here until an END line turns them into one polyline.
                Dim PntColl As New List(Of Point3d)
                Using SR As New StreamReader(FilNam)
                    While SR.Peek >= 0
                        Dim CurRow As New List(Of String)
                        ' Each line is trimmed and passed through SupExtStrings.StripDouble before
                        ' its fields are split.
                        Dim CurStr As String = SupExtStrings.StripDouble(SR.ReadLine().Trim)
                        If CurStr.Contains(",") Then
                            CurRow = New List(Of String)(CurStr.Split(","c))
                        End If
                        ' When a line holds both commas and spaces, this space split replaces the
                        ' comma split above.
                        If CurStr.Contains(" ") Then
                            CurRow = New List(Of String)(CurStr.Split(" "c))
                        End If
                        ' A line with neither separator is kept whole as a single field, which is
                        ' how END is recognised.
                        If CurRow.Count = 0 Then CurRow.Add(CurStr)
                        If CurRow.Count = 1 Then
                            ' END is matched in any case. With points pending, it draws them as
                            ' one 2D polyline at the Z of the first point.
                            If CurRow(0).ToUpper = "END" Then
                                ' --- An END without points closes the file
                                If PntColl.Count <= 0 Then Exit While
                                Dim MyPln As New Polyline(PntColl.Count)
                                MyPln.SetDatabaseDefaults()
                                For k As Integer = 0 To PntColl.Count - 1
                                    MyPln.AddVertexAt(k, New Point2d(PntColl(k).X, PntColl(k).Y), 0, 0, 0)
                                Next
                                MyPln.Elevation = PntColl(0).Z
                                MyPln.LayerId = _CurLay
                                MyPln.ColorIndex = 256
                                _EntLst.Add(MyPln)
                                ' Cleared so each END closes only the points read since the
                                ' previous one.
                                PntColl.Clear()
                            End If
                        ElseIf (CurRow.Count = 2) Then
                            ' Two fields give a point at Z 0 and three give X, Y and Z; lines with
                            ' four or more fields are skipped. The text is converted to Double
                            ' implicitly.
                            PntColl.Add(New Point3d(CurRow(0), CurRow(1), 0.0))
                        ElseIf (CurRow.Count = 3) Then
                            PntColl.Add(New Point3d(CurRow(0), CurRow(1), CurRow(2)))
                        End If
                    End While
                    SR.Close()
                End Using
                _ValMap = True

            Case ".GEN", ".MOS", ".INP"
                Dim CreStr As String = ""
                Dim LayNam As String = ""

                Dim LayFmt As Integer = 0
                Dim Scrape As New List(Of String)
                Dim Orn As New List(Of String)

                Dim RasPnt As New List(Of Point3d)
                Using SR As New StreamReader(FilNam, Encoding.Default)
                    SR.BaseStream.Seek(0, SeekOrigin.Begin)
                    While SR.Peek >= 0
                        ' Lines are trimmed, so fixed-width data below is measured from the first
                        ' non-blank character, and empty lines are skipped.
                        Dim Cur As String = SR.ReadLine().Trim
                        If Cur.Length = 0 Then Continue While
                        If Cur.ToUpper.StartsWith("CREA") Then
                            ' --- This line has the date the file was created
                            If Cur.Contains(",") Then
                                CreStr = Cur.Substring(Cur.LastIndexOf(",")).Trim
                            Else
                                CreStr = Cur.Substring(Cur.LastIndexOf(" ")).Trim
                            End If
                        ElseIf Cur.StartsWith("001") Then
                            ' --- This line has the layer format (RowOrder, RowWidth), ... 
                            Dim Indx1 As Integer = Cur.IndexOf("(")
                            ' The format is the text between the first ( and the first ) on the
                            ' 001 line.
                            Dim Indx2 As Integer = Cur.IndexOf(")")
                            Dim LayFmtStr As String = Cur.Substring(Indx1 + 1, Indx2 - Indx1 - 1)
                            ' Groups separated by ,/, become separate format strings: for
                            ' 001(2F10.2,/,3F12.3), Orn holds 2F10.2 and 3F12.3.
                            Orn = New List(Of String)(LayFmtStr.Replace(",/,", "|").Split("|"))
                        ElseIf Cur.StartsWith("003") Then
                            LayNam = ""
                            ' --- This line has the layer name
                            Cur = Cur.Replace("003ORDR", "003 ORDR")
                            ' A missing space after 003 is put back so that the code, the ORDR
                            ' word and the values come out as separate fields once spaces become
                            ' commas.
                            Cur = SupExtStrings.StripDouble(Cur).Replace(" ", ",")
                            Dim CurArr() As String = Cur.Split(",")
                            Dim Ordr As String = CurArr(2)
                            ' Fields from index 3 on that IsValid accepts are converted to
                            ' integers and joined with commas; fields 003, ORDR, X, 1, 2, 3 give
                            ' LayNam = 1,2,3, the value that selects point heights below.
                            For k As Integer = 3 To UBound(CurArr)
                                If SupExtStrings.IsValid(CurArr(k)) Then
                                    LayNam &= IIf(LayNam.Length > 0, ",", "")
                                    LayNam &= Trim(SupExtStrings.ToInteger(CurArr(k)))
                                End If
                            Next
                        ElseIf Cur.StartsWith("017") Then
                            ' Lines coded 017 are skipped.
                            Continue While
                        ElseIf Cur.StartsWith("080") Then
                            ' --- "SCRAPE" Line
                            Scrape = New List(Of String)(SupExtStrings.StripSpaces(Cur).Split(","c))
                            ' The SCRAPE fields are kept: field 1 becomes the NAME of each drawn
                            ' string, and a line starting with the last field is passed over by
                            ' the six-value branch.
                            LayFmt = 1
                        ElseIf Cur.StartsWith("999") Then
                            ' --- End of file
                            Exit While
                        Else
                            ' Any other line is data, but it is read only once a 001 line has
                            ' supplied a format; before that it is ignored.
                            If Orn.Count > 0 Then
                                ' --- Data is formatted as fixed text with the format coded in the 001 Line.
                                ' --- Collect the points and display them.
                                LayFmt = IIf(LayFmt = 0, 1, LayFmt)

                                ' LayFmt is 0 or 1 when this line is reached, and the IIf above
                                ' turns 0 into 1, so Orn(0), the first format group, is the one
                                ' used.
                                Dim FrmStr As String = Orn(LayFmt - 1)
                                ' The first character gives the number of values per line and
                                ' characters 3 and 4 their width, so 3F12.3 gives ValCnt = 3 and
                                ' ValSze = 12; the reading expects a one-digit count and a
                                ' two-digit width.
                                Dim ValCnt As Integer = Mid(FrmStr, 1, 1)
                                Dim ValSze As Integer = Mid(FrmStr, 3, 2)

                                ' --- Evaluate PointHeights
                                If LayNam = "1,2,3" Then
                                    ' --- PointHeights
                                    If Cur.Length <= ValCnt * ValSze Then
                                        ' Values are cut from fixed columns ValSze wide: with
                                        ' ValSze 10, E is characters 1 to 10, N 11 to 20 and M 21
                                        ' to 30. Val gives 0 for blank or missing text, and M is 0
                                        ' when only two values per line are declared.
                                        Dim E As Double = Val(Mid(Cur, ValSze * 0 + 1, ValSze))
                                        Dim N As Double = Val(Mid(Cur, ValSze * 1 + 1, ValSze))
                                        Dim M As Double = IIf(ValCnt = 3, Val(Mid(Cur, ValSze * 2 + 1, ValSze)), 0.0)
                                        ' A positive easting or northing adds a point, using
                                        ' absolute values; a line of two zeros ends the current
                                        ' point string.
                                        If E > 0 Or N > 0 Then
                                            RasPnt.Add(New Point3d(Math.Abs(E), Math.Abs(N), M))
                                        ElseIf E = 0 And N = 0 Then
                                            ' --- This is the end of the pnt recs.
                                            If RasPnt.Count = 1 Then
                                                ' --- add a data point
                                                Dim MyPnt As New DBPoint(RasPnt(0))
                                                ' A string of a single point becomes a DBPoint.
                                                MyPnt.SetDatabaseDefaults()
                                                MyPnt.LayerId = _CurLay
                                                MyPnt.ColorIndex = 256
                                                _EntLst.Add(MyPnt)
                                                RasPnt.Clear()
                                            ElseIf RasPnt.Count > 1 Then
                                                ' --- Checked for files with only one good point.
                                                If SupExtPoint3d.IsFlat(RasPnt, -1) Then
                                                    ' Longer strings become a 2D polyline at the first
                                                    ' point's Z when IsFlat accepts them, otherwise a
                                                    ' Polyline3d that keeps each Z. Both carry the
                                                    ' SCRAPE name, so an 080 line must come before the
                                                    ' data.
                                                    Dim CurPln As New Polyline(RasPnt.Count)
                                                    CurPln.SetDatabaseDefaults()
                                                    For j As Integer = 0 To RasPnt.Count - 1
                                                        Dim Acp As Point3d = RasPnt(j)
                                                        CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                                                    Next
                                                    CurPln.Elevation = RasPnt(0).Z
                                                    CurPln.LayerId = _CurLay
                                                    CurPln.ColorIndex = 256
                                                    Dim CurXDat As New Dictionary(Of String, String)
                                                    CurXDat.Add("NAME", Scrape(1))
                                                    SupExtEntity.SetExtended(CurPln, CurXDat, "DSMW_XDATA")
                                                    _EntLst.Add(CurPln)
                                                Else
                                                    Dim CurPln As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(RasPnt), False)
                                                    CurPln.SetDatabaseDefaults()
                                                    CurPln.LayerId = _CurLay
                                                    CurPln.ColorIndex = 256
                                                    Dim CurXDat As New Dictionary(Of String, String)
                                                    CurXDat.Add("NAME", Scrape(1))
                                                    SupExtEntity.SetExtended(CurPln, CurXDat, "DSMW_XDATA")
                                                    _EntLst.Add(CurPln)
                                                End If

                                                ' Cleared so the next string starts empty.
                                                RasPnt.Clear()
                                            End If
                                        ElseIf E < 0 And N > 0 Then
                                            ' --- Problem files here.  The E should be a positive number.
                                            RasPnt.Add(New Point3d(Math.Abs(E), Math.Abs(N), M))
                                        End If
                                    End If
                                ElseIf ValCnt = 6 And ValSze = 15 Then
                                    ' --- Very specific code
                                    If Cur.Length = ValCnt * ValSze Then
                                        ' Six values of width 15 fill exactly 90 characters, two
                                        ' 3D points per line. A line whose trimmed text starts
                                        ' with the last SCRAPE field is passed over.
                                        If Not Cur.Trim.StartsWith(Scrape(Scrape.Count - 1)) Then
                                            Dim x1 As Double = Cur.Substring(ValSze * 0, ValSze).Trim
                                            Dim y1 As Double = Cur.Substring(ValSze * 1, ValSze).Trim
                                            Dim z1 As Double = Cur.Substring(ValSze * 2, ValSze).Trim
                                            Dim x2 As Double = Cur.Substring(ValSze * 3, ValSze).Trim
                                            Dim y2 As Double = Cur.Substring(ValSze * 4, ValSze).Trim
                                            Dim z2 As Double = Cur.Substring(ValSze * 5, ValSze).Trim
                                            RasPnt.Add(New Point3d(x1, y1, z1))
                                            RasPnt.Add(New Point3d(x2, y2, z2))
                                            ' Every second line completes four corners, which
                                            ' become one Face with all edges visible; the list is
                                            ' then emptied for the next face.
                                            If RasPnt.Count = 4 Then
                                                Dim MyFce As New Face(RasPnt(0), RasPnt(1), RasPnt(2), RasPnt(3), True, True, True, True)
                                                MyFce.SetDatabaseDefaults()
                                                MyFce.LayerId = _CurLay
                                                MyFce.ColorIndex = 256
                                                _EntLst.Add(MyFce)
                                                RasPnt.Clear()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While
                    SR.Close()
                End Using
                _ValMap = True

            Case ".GEOJSON"
                ' Every coordinate goes through Project.FromLatLon, and nothing is read unless a
                ' drawing coordinate code is set; without one _ValMap is set False.
                Dim CrdSys As String = Project.DwgCodeGet
                If SupExtStrings.IsValid(CrdSys) Then

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating File Content ... ", False) : SupGenSystem.DoEvents()

                    ' The text is upper-cased, so geometry names match in any case, and property
                    ' names and values reach the extended data in upper case.
                    Dim InpStr As String = IO.File.ReadAllText(FilNam).Trim.ToUpper
                    ' --- Replace all '>' and '<' chars that the editors interpret as commands with a surrogate character.
                    InpStr = InpStr.Replace(">", "?").Replace("<", "?")
                    ' --- Replace all ":" in the properties section.
                    Dim ColonIndx As Integer = InpStr.IndexOf("PROPERTIES")
                    ' Within each properties object, from its first { up to the first } after it,
                    ' every : becomes ¦ so that a property survives the removal of : below as one
                    ' NAME¦VALUE token. Swapping one character for one keeps every index valid,
                    ' and the search resumes 10 characters on, past the word PROPERTIES.
                    Do While ColonIndx > -1
                        Dim CurlBraceIni As Integer = InpStr.IndexOf("{", ColonIndx)
                        Dim CurlBrace As Integer = InpStr.IndexOf("}", ColonIndx)
                        For k As Integer = CurlBraceIni To CurlBrace
                            If InpStr.Substring(k, 1) = ":" Then
                                InpStr = InpStr.Remove(k, 1).Insert(k, "¦")
                            End If
                        Next
                        ColonIndx = InpStr.IndexOf("PROPERTIES", ColonIndx + 10)
                    Loop
                    ' Inside each coordinates section, a comma that does not follow ']' (one
                    ' within a position, not one between positions) becomes '~'. After the
                    ' separators are removed, '~' and a space either side of it are turned back
                    ' into ',', which joins each longitude and latitude into one "X,Y" token,
                    ' whether the pair is written [1.5, 2.5], [1.5,2.5] or over several lines.
                    Dim CoordPos As Integer = InpStr.IndexOf("COORDINATES")
                    ' The section runs from the word COORDINATES to the first } after it.
                    Do While CoordPos > -1
                        ' --- Commas within a position marked
                        Dim Char1 As String = ""
                        Dim Char2 As String = ""
                        Dim CoordStr As String = InpStr.Substring(CoordPos, InpStr.IndexOf("}", CoordPos + 10) - CoordPos + 1)
                        For k As Integer = 0 To CoordStr.Length - 1
                            Char1 = CoordStr.Substring(k, 1)
                            If Char1 = "," And Char2 <> "]" Then
                                ' Each replacement swaps one character for one, so CoordPos + k
                                ' stays aligned with CoordStr.
                                InpStr = InpStr.Remove(CoordPos + k, 1).Insert(CoordPos + k, "~")
                            End If
                            Char2 = Char1
                        Next
                        CoordPos = InpStr.IndexOf("COORDINATES", CoordPos + 10)
                    Loop

                    ' Line breaks and tabs become spaces so the text can be split into tokens on
                    ' spaces.
                    InpStr = InpStr.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")

                    ' Brackets, commas, colons, quotes and the structural key words become spaces,
                    ' leaving geometry names, coordinate pairs and properties. FEATURECOLLECTION
                    ' and FEATURES are listed before FEATURE so the longer words are removed
                    ' whole.
                    Dim RmvLst As New List(Of String)({"{", "}", "[", "]", ",", ":", Chr(34),
                                                       "COORDINATES", "FEATURECOLLECTION", "FEATURES", "FEATURE", "GEOMETRY", "PROPERTIES", "TYPE"})
                    ' --- Ex. {"type": "Polygon", "coordinates": [[[...]]], "properties": {...}}
                    For Each RmvStr As String In RmvLst : InpStr = InpStr.Replace(RmvStr, "  ") : Next

                    ' After StripDouble, the Replace calls remove a space on each side of ¦ and
                    ' beside ~, then turn ~ back into the comma inside each coordinate pair.
                    InpStr = SupExtStrings.StripDouble(InpStr).Trim.Replace(" ¦ ", "¦").Replace(" ~", "~").Replace("~ ", "~").Replace("~", ",")

                    ' The END token is a sentinel that keeps the look-ahead Cur(i) inside the list
                    ' after the last feature.
                    Dim Cur As New List(Of String)(InpStr.Split(" "))
                    Cur.Add("END")

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating File Content ... Done.", True) : SupGenSystem.DoEvents()

                    Dim i As Integer = 0
                    Do While i < Cur.Count - 1
                        ' A POINT token is followed by one X,Y token, longitude first, as GeoJSON
                        ' orders positions.
                        If Cur(i) = "POINT" Then
                            i += 1
                            Dim Cord As New List(Of String)(Cur(i).Split(","))
                            Dim CurPnt As New Point3d(CDbl(Cord(0)), CDbl(Cord(1)), 0.0)
                            ' The longitude and latitude pair goes through Project.FromLatLon
                            ' before the DBPoint is made.
                            Dim NewPnt As Point3d = Project.FromLatLon(CurPnt, -1)
                            i += 1
                            Dim Atts As New Dictionary(Of String, String)
                            ' The NAME¦VALUE tokens that follow belong to this point; each is
                            ' split at ¦ into key and value.
                            Do While Cur(i).Contains("¦")
                                Dim PropCol As New List(Of String)(Cur(i).Split("¦"))
                                Atts.Add(PropCol(0), PropCol(1))
                                i += 1
                            Loop
                            Dim MyPnt As New DBPoint(NewPnt)
                            MyPnt.SetDatabaseDefaults()
                            MyPnt.LayerId = _CurLay
                            MyPnt.ColorIndex = 256
                            If Atts.Count > 0 Then SupExtEntity.SetExtended(MyPnt, Atts, "DSMW_XDATA")
                            _EntLst.Add(MyPnt)
                        ElseIf Cur(i) = "POLYGON" Or Cur(i) = "LINESTRING" Then
                            i += 1
                            Dim PlnLst As New List(Of Point3d)
                            ' Coordinate tokens are read up to the first key¦value token, or up
                            ' to the next geometry name or END when the feature has no
                            ' properties, so properties are bound to the geometry they follow in
                            ' the file. All rings of a polygon, holes included, end up in one
                            ' point list.
                            Do While Not Cur(i).Contains("¦") AndAlso IsNumeric(Cur(i).Split(",")(0))
                                ' Each coordinate token splits at its comma into X and Y, with Z
                                ' 0.
                                Dim Cord As New List(Of String)(Cur(i).Split(","))
                                PlnLst.Add(New Point3d(CDbl(Cord(0)), CDbl(Cord(1)), 0.0))
                                i += 1
                            Loop
                            Dim Atts As New Dictionary(Of String, String)
                            Do While Cur(i).Contains("¦")
                                Dim PropCol As New List(Of String)(Cur(i).Split("¦"))
                                Atts.Add(PropCol(0), PropCol(1))
                                i += 1
                            Loop
                            ' The whole list of points is converted in one call, and
                            ' SupExtPoint3d.ToPolyline returns the entity used for it.
                            Dim CoorLst As List(Of Point3d) = Project.FromLatLon(PlnLst, -1)
                            Dim NewPln As Entity = SupExtPoint3d.ToPolyline(CoorLst)
                            NewPln.LayerId = _CurLay
                            NewPln.ColorIndex = 256
                            If Atts.Count > 0 Then SupExtEntity.SetExtended(NewPln, Atts, "DSMW_XDATA")
                            _EntLst.Add(NewPln)
                        Else
                            ' --- Skip any token that does not start a supported geometry
                            i += 1
                        End If
                    Loop
                    _ValMap = True
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "Drawing System Not Set, File Not Created !!!", True)
                    _ValMap = False
                End If

            Case ".GML", ".GZ"
                ' The path actually loaded: a temporary decompressed copy for .GZ, the input
                ' itself for .GML.
                Dim File2Lod As String = ""

                If IO.Path.GetExtension(FilNam).ToUpper = ".GZ" Then
                    ' --- Decompress the file, this could take a while !
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & NamNoExt & "] Decompressing ... ", False)
                    ' GetTempFileName creates an empty file with a unique name, which File.Create
                    ' then overwrites.
                    File2Lod = IO.Path.GetTempFileName
                    Using FInStrm As FileStream = New FileStream(FilNam, FileMode.Open)
                        Using FOutStrm As FileStream = File.Create(File2Lod)
                            Using Dcmp As GZipStream = New GZipStream(FInStrm, System.IO.Compression.CompressionMode.Decompress)
                                ' New Byte(16384) has an upper bound of 16384, so the buffer holds
                                ' 16385 bytes. Read returns how many bytes it filled, and 0 only
                                ' at the end of the stream, which ends the copy.
                                Dim Buff As Byte() = New Byte(16384) {}
                                Dim Cnt As Integer = Dcmp.Read(Buff, 0, Buff.Length)
                                While (Cnt <> 0)
                                    FOutStrm.Write(Buff, 0, Cnt)
                                    Cnt = Dcmp.Read(Buff, 0, Buff.Length)
                                End While
                            End Using
                        End Using
                    End Using
                Else
                    File2Lod = FilNam
                End If

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & NamNoExt & "] Decompressing, Opening ... ", False)

                ' --- Get the layer data
                Dim GmlXml As New XmlDocument
                ' With no resolver, external DTDs and entities are not fetched while loading.
                GmlXml.XmlResolver = Nothing
                GmlXml.Load(File2Lod)
                ' --- Trim the spaces
                GmlXml.Normalize()
                Dim GmlRoot As XmlElement = GmlXml.DocumentElement

                Dim GmlNamMng As XmlNamespaceManager = New XmlNamespaceManager(GmlXml.NameTable)
                GmlNamMng.AddNamespace("osgb", GmlXml.DocumentElement.NamespaceURI)
                GmlNamMng.AddNamespace("gml", GmlXml.DocumentElement.NamespaceURI)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & NamNoExt & "] Decompressing, Opening, Extracting ...", False)

                ' --- Extract the Data
                Dim LayLst As New List(Of String)
                ' Direct children of the root with one of these local names have their
                ' gml:coordinates read as points or lines.
                LayLst.Add("addressPointMember")
                LayLst.Add("boundaryMember")
                LayLst.Add("cartographicMember")
                LayLst.Add("networkMember")
                LayLst.Add("roadInformationMember")
                LayLst.Add("topographicMember")
                ' Only the root's direct children are visited; features nested deeper are not
                ' reached by this loop.
                For Each Nod As XmlNode In GmlRoot
                    If Nod.LocalName = "cartographicMember" Then
                        ' A cartographic member is judged by its first child element: symbols are
                        ' skipped and text becomes MText. Other kinds draw nothing.
                        Dim Fst As XmlElement = Nod.FirstChild
                        Select Case Fst.LocalName
                            Case "CartographicSymbol"
                                ' --- Character shapes only
                                Continue For
                            Case "CartographicText"
                                ' --- Used for street names and other text information on the map.
                                Dim CurTxt As New MText
                                CurTxt.Attachment = AttachmentPoint.BottomLeft
                                ' The values are cut from the member's raw inner XML between
                                ' literal tags, so they are found only when the source uses these
                                ' exact gml: and osgb: prefixes.
                                CurTxt.Location = SupGenConvert.Str2P3D(SupExtStrings.Extract(Nod.InnerXml, "<gml:coordinates>", "</gml:coordinates>"), "XYZ")
                                CurTxt.Height = SupExtStrings.Extract(Nod.InnerXml, "<osgb:height>", "</osgb:height>")
                                ' The orientation is in tenths of a degree and Rotation in radians, so an
                                ' orientation of 900 gives a Rotation of PI / 2.
                                CurTxt.Rotation = SupGenMath.Deg2Rad(SupExtStrings.Extract(Nod.InnerXml, "<osgb:orientation>", "</osgb:orientation>") / 10.0)
                                CurTxt.Contents = SupExtStrings.Extract(Nod.InnerXml, "<osgb:textString>", "</osgb:textString>")
                                ' --- GML files always output text with "&amp;" in place of just "&".
                                CurTxt.Contents = CurTxt.Contents.Replace("&amp;", "&")
                                CurTxt.LayerId = _CurLay
                                CurTxt.ColorIndex = 256
                                _EntLst.Add(CurTxt)
                        End Select
                    Else
                        If LayLst.Contains(Nod.LocalName) Then
                            ' Every gml:coordinates string in the member is read, and a member may
                            ' hold several.
                            Dim PntStrLst As List(Of String) = SupExtStrings.ExtractList(Nod.InnerXml, "<gml:coordinates>", "</gml:coordinates>")
                            For Each PntStr As String In PntStrLst
                                PntStr = PntStr.Trim
                                If PntStr.Length > 0 Then
                                    ' Text with no space is a single X,Y tuple and becomes a
                                    ' DBPoint at Z 0.
                                    If Not PntStr.Contains(" ") Then
                                        If PntStr.Contains(",") Then
                                            Dim PntArr As New List(Of String)(PntStr.Split(","))
                                            Dim CurPnt As New Point3d(CDbl(PntArr(0)), CDbl(PntArr(1)), 0.0)
                                            Dim CurHtp As New DBPoint(CurPnt)
                                            CurHtp.SetDatabaseDefaults()
                                            CurHtp.LayerId = _CurLay
                                            CurHtp.ColorIndex = 256
                                            _EntLst.Add(CurHtp)
                                        End If
                                    Else
                                        '--- Evaluate type 7, "17 17 0 181100.21 7683.31,181123.37 7653.44,181132.14 7642.12..."
                                        Dim TrkLst As List(Of Point3d) = SupExtPoint3d.PntParseStr(PntStr, "X,Y,Z")
                                        ' Text with spaces is a list of tuples parsed by
                                        ' PntParseStr; two or more points make a 2D polyline at
                                        ' the first point's Z.
                                        If TrkLst.Count > 1 Then
                                            Dim CurPln As New Polyline(TrkLst.Count)
                                            CurPln.SetDatabaseDefaults()
                                            For j As Integer = 0 To TrkLst.Count - 1
                                                Dim Acp As Point3d = TrkLst(j)
                                                CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                                            Next
                                            CurPln.Elevation = TrkLst(0).Z
                                            CurPln.LayerId = _CurLay
                                            CurPln.ColorIndex = 256
                                            _EntLst.Add(CurPln)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
                ' For a root named CityModel, building geometry and attributes are read in a
                ' second pass over the whole document.
                If GmlXml.DocumentElement.LocalName = "CityModel" Then
                    ' --- Pull the Building attributes out and add them to the building entities.
                    Dim BldgCorners As New Dictionary(Of String, List(Of Point3d))
                    Dim XDatPair As New Dictionary(Of String, Dictionary(Of String, String))
                    ' Elements are matched by qualified name, so only posList elements written
                    ' with the gml prefix are found.
                    Dim XCoords As XmlNodeList = GmlXml.GetElementsByTagName("gml:posList")

                    If XCoords.Count > 0 Then
                        For Each XCoord As XmlNode In XCoords
                            Dim CurAppDatDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
                            Dim Ichrd As XmlNode = XCoord.ParentNode
                            ' Walks up from the coordinate list to the enclosing bldg:Building
                            ' element, whose gml:id keys both dictionaries.
                            Do While Ichrd.Name <> "bldg:Building"
                                Ichrd = Ichrd.ParentNode
                            Loop
                            Dim BILDwgId As String = Ichrd.Attributes.GetNamedItem("gml:id").Value
                            ' Several posList elements of one building share a single attribute
                            ' dictionary.
                            If XDatPair.ContainsKey(BILDwgId) Then
                                CurAppDatDic = XDatPair(BILDwgId)
                            Else
                                XDatPair.Add(BILDwgId, CurAppDatDic)
                            End If
                            For Each Bnod As XmlNode In Ichrd
                                Dim BNam As String = ""
                                Dim BVal As String = ""
                                ' Generic string attributes are keyed by their name attribute,
                                ' other children by their element name. A value over 32 characters
                                ' is skipped, and the first value for a key wins.
                                If Bnod.Name = "gen:stringAttribute" Then
                                    BNam = Bnod.Attributes.GetNamedItem("name").Value
                                Else
                                    BNam = Bnod.Name
                                End If
                                BVal = Bnod.InnerText
                                If Not CurAppDatDic.ContainsKey(BNam) AndAlso BVal.Length <= 32 Then
                                    CurAppDatDic.Add(BNam, BVal)
                                End If
                            Next
                            XDatPair(BILDwgId) = CurAppDatDic

                            Dim Indx As Integer = 0
                            Dim BildPlnColl As New List(Of Point3d)
                            Dim CoordLst As List(Of String) = New List(Of String)(XCoord.InnerText.Split(" "))
                            ' posList text is read as X Y Z triples split on single spaces: 15
                            ' values give Indx 0, 3, 6, 9 and 12, and so five points.
                            Do While Indx < CoordLst.Count - 1
                                Dim East As Double = SupExtStrings.ToDouble(CoordLst(Indx + 0))
                                Dim Nith As Double = SupExtStrings.ToDouble(CoordLst(Indx + 1))
                                Dim Elev As Double = SupExtStrings.ToDouble(CoordLst(Indx + 2))
                                BildPlnColl.Add(New Point3d(East, Nith, Elev))
                                Indx += 3
                            Loop
                            ' A list of exactly five points is taken as a closed four-corner ring:
                            ' its first four points become the corners of a Face, and the fifth,
                            ' repeating the first, is not used.
                            If BildPlnColl.Count = 5 Then
                                ' --- This extent is a rectangle
                                Dim ExtFac As New Face()
                                ExtFac.SetDatabaseDefaults()
                                ExtFac.LayerId = _CurLay
                                ExtFac.ColorIndex = 256
                                For Indx2 As Integer = 0 To 3
                                    ExtFac.SetVertexAt(Indx2, BildPlnColl(Indx2))
                                Next
                                _EntLst.Add(ExtFac)
                            Else
                                ' Other rings become a 2D polyline at the first point's Z when
                                ' IsFlat accepts them, otherwise a Polyline3d.
                                If SupExtPoint3d.IsFlat(BildPlnColl, -1) Then
                                    Dim CurPln As New Polyline(BildPlnColl.Count)
                                    CurPln.SetDatabaseDefaults()
                                    For j As Integer = 0 To BildPlnColl.Count - 1
                                        CurPln.AddVertexAt(j, SupExtPoint3d.To2D(BildPlnColl(j)), 0, 0, 0)
                                    Next
                                    CurPln.Elevation = BildPlnColl(0).Z
                                    CurPln.LayerId = _CurLay
                                    CurPln.ColorIndex = 256
                                    _EntLst.Add(CurPln)
                                Else
                                    Dim Pln3d As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(BildPlnColl), False)
                                    Pln3d.SetDatabaseDefaults()
                                    Pln3d.LayerId = _CurLay
                                    Pln3d.ColorIndex = 256
                                    _EntLst.Add(Pln3d)
                                End If
                            End If
                            ' --- Put the coordinates in the BldgCorners
                            If BldgCorners.ContainsKey(BILDwgId) Then
                                ' Later lists for the same building extend its point collection,
                                ' so the centroid below covers every surface read for it.
                                BldgCorners(BILDwgId).AddRange(BildPlnColl.ToArray)
                            Else
                                BldgCorners.Add(BILDwgId, BildPlnColl)
                            End If
                        Next
                    End If
                    ' --- Loop through the Dictionary of building extents and center the points in the footprint, add the XData for each Building at that location.
                    If XDatPair.Count > 0 Then
                        For Each XDPr As KeyValuePair(Of String, Dictionary(Of String, String)) In XDatPair
                            If BldgCorners.ContainsKey(XDPr.Key) Then
                                ' --- CntrPnt locates the center of all the coordinates of the building.
                                Dim CntrPnt As Point3d = SupExtPoint3d.Centroid(BldgCorners(XDPr.Key), SupExtPoint3d.CentroidMethod.AlwaysInside)
                                ' One point per building holds its attributes, placed where
                                ' SupExtPoint3d.Centroid puts it with the AlwaysInside method.
                                Dim CurHtp As New DBPoint(CntrPnt)
                                CurHtp.SetDatabaseDefaults()
                                CurHtp.LayerId = _CurLay
                                ' Colour 1 is red, which sets these attribute points apart from
                                ' the ByLayer geometry; their extended data is attached whatever
                                ' _ExtDat holds.
                                CurHtp.ColorIndex = 1
                                SupExtEntity.SetExtended(CurHtp, XDPr.Value, "DSMW_XDATA")
                                _EntLst.Add(CurHtp)
                            End If
                        Next
                    End If
                End If

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & NamNoExt & "] Decompressing, Opening, Extracting, Done.", True)

                ' Only the temporary copy is deleted; a .GML input is left in place.
                If IO.Path.GetExtension(FilNam).ToUpper = ".GZ" Then
                    IO.File.Delete(File2Lod)
                End If

                _ValMap = True

            Case ".GPX"
                ' --- http://www.topografix.com/gpx/1/1/gpx.xsd
                Dim GpxXml As New XmlDocument
                GpxXml.XmlResolver = Nothing
                GpxXml.Load(FilNam)
                GpxXml.Normalize()
                Dim GpxRoot As XmlElement = GpxXml.DocumentElement
                Dim GpxNamMng As XmlNamespaceManager = New XmlNamespaceManager(GpxXml.NameTable)
                GpxNamMng.AddNamespace("gpx", GpxXml.DocumentElement.NamespaceURI)

                ' ------------------------------------------------------------------------------------------------------------------------------------------------
                '                                                     TRACK POINTS INTO POLYLINES
                ' ------------------------------------------------------------------------------------------------------------------------------------------------

                ' --- Draws the GPX Routes points.
                Dim XNodLst As XmlNodeList = GpxRoot.SelectNodes(".//gpx:rte", GpxNamMng)
                ' Each route becomes one 2D polyline from its rtept elements, in document order.
                For Each CurLst As XmlNode In XNodLst
                    Dim Pts As New List(Of Point3d)
                    Dim XNods As XmlNodeList = CurLst.SelectNodes(".//gpx:rtept", GpxNamMng)
                    For Each ReadOut As XmlNode In XNods
                        ' lat and lon are attributes of each point, converted implicitly to
                        ' Double.
                        Dim DecLat As Double = ReadOut.Attributes.GetNamedItem("lat").Value
                        Dim DecLon As Double = ReadOut.Attributes.GetNamedItem("lon").Value
                        Dim DecEle As Double = 0.0
                        ' The elevation comes from a child named ele and stays 0 when there is
                        ' none; Val reads a leading number and gives 0 for text that is not one.
                        If ReadOut.ChildNodes.Count > 0 Then
                            For Each ChilNod As XmlNode In ReadOut.ChildNodes
                                If ChilNod.Name = "ele" Then DecEle = Val(ChilNod.InnerText)
                            Next
                        End If
                        ' X is longitude and Y latitude, in degrees; Z is the elevation.
                        Pts.Add(New Point3d(DecLon, DecLat, DecEle))
                    Next
                    ' A route with fewer than two points draws nothing, and the polyline keeps
                    ' only the first point's elevation.
                    If Pts.Count > 1 Then
                        Dim CurPln As New Polyline(Pts.Count)
                        CurPln.SetDatabaseDefaults()
                        For j As Integer = 0 To Pts.Count - 1
                            Dim Acp As Point3d = Pts(j)
                            CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                        Next
                        CurPln.Elevation = Pts(0).Z
                        CurPln.LayerId = _CurLay
                        CurPln.ColorIndex = 256
                        ' Every direct child of the route, rtept elements included, offers its
                        ' element name and text as extended data; the first of each name is kept,
                        ' and texts of 256 characters or more are skipped.
                        Dim XNmC As XmlNodeList = CurLst.ChildNodes
                        If XNmC.Count > 0 Then
                            Dim XDatDic As New Dictionary(Of String, String)
                            For Each CurNod As XmlNode In XNmC
                                If CurNod.InnerText.Length < 256 AndAlso Not XDatDic.ContainsKey(CurNod.Name) Then XDatDic.Add(CurNod.Name, CurNod.InnerText)
                            Next
                            SupExtEntity.SetExtended(CurPln, XDatDic, "DSMW_XDATA")
                        End If
                        _EntLst.Add(CurPln)
                        Pts.Clear()
                    End If
                Next
                ' --- Track (GPS shows track)
                Dim XTrk As XmlNodeList = GpxRoot.SelectNodes(".//gpx:trk", GpxNamMng)
                ' Each track segment becomes its own entity, so a track with three segments gives
                ' three.
                For Each CurLst As XmlNode In XTrk
                    ' --- Tracks can have multiple segments for each track
                    Dim XTrkSeg As XmlNodeList = CurLst.SelectNodes(".//gpx:trkseg", GpxNamMng)
                    For Each CurSeg As XmlNode In XTrkSeg
                        Dim Pts As New List(Of Point3d)
                        ' Only the trkpt children are track points, each with lat and lon
                        ' attributes; a segment's extensions element is no point.
                        For Each X As XmlNode In CurSeg.SelectNodes("gpx:trkpt", GpxNamMng)
                            Dim DecLat As Double = X.Attributes.GetNamedItem("lat").Value
                            Dim DecLon As Double = X.Attributes.GetNamedItem("lon").Value
                            Dim DecEle As Double = 0.0
                            For Each Chd As XmlNode In X.ChildNodes
                                Select Case Chd.LocalName.ToUpper
                                    Case "ELE" : DecEle = Val(Chd.InnerText)
                                End Select
                            Next
                            Pts.Add(New Point3d(DecLon, DecLat, DecEle))
                        Next
                        If Pts.Count > 1 Then
                            ' A flat segment becomes a 2D polyline with no extended data; a
                            ' segment whose heights vary becomes a Polyline3d that carries the
                            ' track's children as extended data.
                            If SupExtPoint3d.IsFlat(Pts, -1) Then
                                Dim CurPln As Polyline = New Polyline(Pts.Count)
                                CurPln.SetDatabaseDefaults()
                                For j As Integer = 0 To Pts.Count - 1
                                    Dim Acp As Point3d = Pts(j)
                                    CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                                Next
                                CurPln.Elevation = Pts(0).Z
                                CurPln.LayerId = _CurLay
                                CurPln.ColorIndex = 256
                                _EntLst.Add(CurPln)
                            Else
                                Dim CurP3D As Polyline3d = New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(Pts), False)
                                CurP3D.SetDatabaseDefaults()
                                CurP3D.LayerId = _CurLay
                                CurP3D.ColorIndex = 256
                                ' The data comes from the track, not the segment, so every segment
                                ' of a track carries the same values.
                                Dim XNmC As XmlNodeList = CurLst.ChildNodes
                                If XNmC.Count > 0 Then
                                    Dim XDatDic As New Dictionary(Of String, String)
                                    For Each CurNod As XmlNode In XNmC
                                        If CurNod.InnerText.Length < 256 AndAlso Not XDatDic.ContainsKey(CurNod.Name) Then XDatDic.Add(CurNod.Name, CurNod.InnerText)
                                    Next
                                    SupExtEntity.SetExtended(CurP3D, XDatDic, "DSMW_XDATA")
                                End If
                                _EntLst.Add(CurP3D)
                            End If
                            Pts.Clear()
                        End If
                    Next
                Next

                ' ------------------------------------------------------------------------------------------------------------------------------------------------
                '                                                     LOCATIONS INTO POINTS
                ' ------------------------------------------------------------------------------------------------------------------------------------------------

                ' --- Draws the GPX point locations.
                Dim XWayPT As XmlNodeList = GpxRoot.SelectNodes(".//gpx:wpt", GpxNamMng)
                ' Each waypoint becomes a DBPoint at its longitude, latitude and elevation.
                For Each CurPnt As XmlNode In XWayPT
                    Dim DecLat As Double = CurPnt.Attributes.GetNamedItem("lat").Value
                    Dim DecLon As Double = CurPnt.Attributes.GetNamedItem("lon").Value
                    Dim DecEle As Double = 0.0
                    For Each X As XmlNode In CurPnt.ChildNodes
                        Select Case X.LocalName.ToUpper
                            Case "ELE" : DecEle = Val(X.InnerText)
                        End Select
                    Next
                    Dim NewPnt As New Point3d(DecLon, DecLat, DecEle)
                    Dim CurHtp As New DBPoint(NewPnt)
                    CurHtp.SetDatabaseDefaults()
                    CurHtp.LayerId = _CurLay
                    CurHtp.ColorIndex = 256
                    Dim XNmC As XmlNodeList = CurPnt.ChildNodes
                    If XNmC.Count > 0 Then
                        Dim XDatDic As New Dictionary(Of String, String)
                        For Each CurNod As XmlNode In XNmC
                            ' As for routes and tracks, the first element of each name wins, so
                            ' a waypoint with two links keeps the first.
                            If CurNod.InnerText.Length < 256 AndAlso Not XDatDic.ContainsKey(CurNod.Name) Then XDatDic.Add(CurNod.Name, CurNod.InnerText)
                        Next
                        SupExtEntity.SetExtended(CurHtp, XDatDic, "DSMW_XDATA")
                    End If
                    _EntLst.Add(CurHtp)
                Next
                _ValMap = True

            Case ".KML", ".KMZ"
                ' The file to load; for a KMZ this is replaced by the KML found inside the
                ' extracted package.
                Dim KmlFilNam As String = FilNam
                Dim Tempfolder As String = ""

                If IO.Path.GetExtension(FilNam).ToUpper = ".KMZ" Then
                    ' --- This version of the kml will have icon links to a local folder with the name files.
                    ' --- Ex. http://maps.google.com/mapfiles/kml/pal4/icon35.png becomes: folder/icons/pal4icon35.png
                    Dim BaseFolder As String = IO.Path.GetTempPath
                    ' A new GUID names the extraction folder, so no two imports share one; the
                    ' folder is deleted after the placemarks are read.
                    Dim KmzGuid As Guid = Guid.NewGuid
                    Tempfolder = IO.Path.Combine(BaseFolder, KmzGuid.ToString.ToUpper)

                    ' --- New Temporary Location
                    IO.Directory.CreateDirectory(Tempfolder)
                    ' --- Decompress the KMZ File
                    GenCompression.DecompressZip(FilNam, Tempfolder)
                    ' doc.kml at the top of the package is tried first; when it is missing, a lone
                    ' .kml file at the top level is used instead.
                    KmlFilNam = Tempfolder & "\doc.kml"
                    ' --- if the doc.kml file does not exist, get the first file with a kml extension
                    If Not IO.File.Exists(KmlFilNam) Then
                        Dim Fil() As String = IO.Directory.GetFiles(Tempfolder, "*.kml")
                        If Fil.Length = 1 Then
                            KmlFilNam = Fil(0)
                        End If
                    End If
                End If

                Dim KmlXml As New XmlDocument
                ' With no resolver, external DTDs and entities are not fetched while loading.
                KmlXml.XmlResolver = Nothing
                KmlXml.Load(KmlFilNam)
                KmlXml.Normalize()
                Dim KmlRoot As XmlElement = KmlXml.DocumentElement
                Dim KmlNamMng As XmlNamespaceManager = New XmlNamespaceManager(KmlXml.NameTable)
                KmlNamMng.AddNamespace("kml", KmlXml.DocumentElement.NamespaceURI)

                ' --- Get the base unit number
                Dim InsUnt As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("INSUNITS"))

                ' Ground overlays and placemarks are gathered from anywhere in the document by tag
                ' name.
                Dim GrndOver As XmlNodeList = KmlRoot.GetElementsByTagName("GroundOverlay")

                Dim Plcmnts As XmlNodeList = KmlRoot.GetElementsByTagName("Placemark")

                For Each CurGrnd As XmlNode In GrndOver
                    Dim ImgPth As String = ""
                    Dim MyElev As Double
                    Dim Desc As String = ""
                    Dim South As String = ""
                    Dim West As String = ""
                    Dim North As String = ""
                    Dim East As String = ""

                    ' --- Description, LatLonBox, Icon, LookAt, Region, Altitude
                    For Each X As XmlNode In CurGrnd.ChildNodes
                        ' Overlay children are matched by their local name in upper case, so the
                        ' case of the element names in the file does not matter here.
                        Select Case X.LocalName.ToUpper
                            Case "ALTITUDE"
                                MyElev = CDbl(X.InnerText)
                            Case "DESCRIPTION" : Desc = X.InnerText
                            ' The href child must be spelled exactly, since X(...) looks it up by
                            ' name; the same holds for north, south, east and west.
                            Case "ICON" : ImgPth = X("href").InnerText
                            Case "LATLONBOX"
                                North = X("north").InnerText
                                South = X("south").InnerText
                                East = X("east").InnerText
                                West = X("west").InnerText
                        End Select
                    Next

                    ' Overlays with no image reference draw nothing.
                    If SupExtStrings.IsValid(ImgPth) Then
                        Dim ImgInPkg As Boolean = True
                        ' --- Do what is needed with a valid ImagPth
                        If IO.Path.GetExtension(FilNam).ToUpper = ".KMZ" Then
                            ' In a KMZ the image path is relative to the package: forward slashes
                            ' become backslashes, and the full path is resolved under the
                            ' extraction folder.
                            Dim ImagFilNam As String = IO.Path.GetFullPath(Tempfolder & "\" & ImgPth.Replace("/", "\"))
                            Dim TmpRoot As String = IO.Path.GetFullPath(Tempfolder).TrimEnd("\"c) & "\"
                            ' The resolved path must lie inside the extraction folder; a reference
                            ' that climbs out of it, such as ..\a.png, marks the image as not in
                            ' the package, and only the not-found message follows.
                            If ImagFilNam.StartsWith(TmpRoot, StringComparison.OrdinalIgnoreCase) Then
                                ' The image is copied beside the drawing, so its link outlives the
                                ' temporary folder; a file of the same name already there is kept
                                ' and used instead.
                                Dim DwgImg As String = SupExtEditor.DwgPath(SupExtEditor.ActEdt) & IO.Path.GetFileName(ImagFilNam)
                                If Not IO.File.Exists(DwgImg) Then File.Copy(ImagFilNam, DwgImg, False)
                                ImgPth = DwgImg
                            Else
                                ImgInPkg = False
                            End If
                        Else
                            ' For a KML, a bare file name is looked up in the folder of the KML
                            ' file; a path with a folder is used as written.
                            Dim MyDir As String = IO.Path.GetDirectoryName(ImgPth)
                            ' --- Need the file path and image name in ImgPth
                            If Not SupExtStrings.IsValid(MyDir) Then
                                ' --- The image is stored in the same folder as the original kmz/kml file.
                                ImgPth = IO.Path.GetDirectoryName(FilNam) & "\" & ImgPth
                            End If
                        End If

                        ' --- Now ImgPth has to have the full storage location and name
                        If ImgInPkg AndAlso IO.File.Exists(ImgPth) Then
                            ' ImageLoad gives the image definition, or Nothing, in which case no
                            ' image is made.
                            Dim Raster As RasterImageDef = SupExtDatabase.ImageLoad(SupExtDatabase.ActDbs, ImgPth)
                            If Raster IsNot Nothing Then
                                ' --- Create a New image
                                Dim New1 As New RasterImage
                                New1.SetDatabaseDefaults()

                                ' --- Assign the image definition to the new image
                                New1.ImageDefId = Raster.ObjectId

                                ' --- Locate the image in the one corner and measure out to full size with a coordinate system
                                Dim Wdth As Double = Math.Abs(SupExtStrings.ToDouble(East) - SupExtStrings.ToDouble(West))
                                Dim Hght As Double = Math.Abs(SupExtStrings.ToDouble(North) - SupExtStrings.ToDouble(South))

                                Dim Imag As Double
                                Dim Vct1 As Vector3d
                                Dim Vct2 As Vector3d
                                If Imag = 0.0 Then
                                    Vct1 = New Vector3d(Wdth, 0.0, 0.0)
                                    Vct2 = New Vector3d(0.0, Hght, 0.0)
                                End If
                                ' The image's origin is the box's south-west corner, and its U and
                                ' V vectors run the width along X and the height along Y, so the
                                ' image covers the box in degree units with no projection.
                                New1.Orientation = New CoordinateSystem3d(New Point3d(West, South, 0.0), Vct1, Vct2)
                                New1.DisplayOptions = ImageDisplayOptions.Show Or ImageDisplayOptions.ShowUnAligned
                                New1.ShowImage = True

                                If _ExtDat Then
                                    ' --- Assign the XData
                                    Dim CurXDat As New Dictionary(Of String, String)
                                    ' F4 gives four decimals, so an altitude of 12.5 is stored as
                                    ' 12.5000; the box edges are stored as the text they were read
                                    ' from.
                                    CurXDat.Add("ALTITUDE", MyElev.ToString("F4"))
                                    CurXDat.Add("DESCRIPTION", Desc)
                                    CurXDat.Add("LATMIN", South)
                                    CurXDat.Add("LONMIN", West)
                                    CurXDat.Add("LATMAX", North)
                                    CurXDat.Add("LONMAX", East)
                                    CurXDat.Add("TRANSFORM", "NO")
                                    SupExtEntity.SetExtended(New1, CurXDat, "DSMW_XDATA")
                                End If
                                New1.ImageTransparency = True
                                _EntLst.Add(New1)
                            End If
                        Else
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Image [" & ImgPth & "] Not Found !!!", True)
                        End If
                    End If
                Next

                ' --- Collect ALL the Styles in the current KML/Z file
                Dim StlPtbs As New Dictionary(Of String, XmlNode)
                ' Styles are indexed by upper-case id so that styleUrl references match in any
                ' case; a Style that has any attribute must have an id attribute.
                Dim Styls As XmlNodeList = KmlRoot.GetElementsByTagName("Style")
                For Each CurStl As XmlNode In Styls
                    If CurStl.Attributes.Count > 0 Then
                        StlPtbs.Add(CurStl.Attributes("id").Value.ToUpper, CurStl)
                    End If
                Next

                ' The progress bar advances once per placemark.
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", Plcmnts.Count)
                For Each CurPlcm As XmlNode In Plcmnts

                    Dim StlStr As String = ""
                    ' PlnElev keeps Double.MinValue unless a description table before the geometry
                    ' supplies an ELEVATION row; the value is handed to KmlPolyline.
                    Dim PlnElev As Double = Double.MinValue

                    ' --- This will store all the information with the polyline for polygon extraction.
                    Dim SaveDat As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                    ' Children are handled in document order, so a styleUrl or a description table
                    ' affects only geometry that follows it in the placemark.
                    For Each X As XmlNode In CurPlcm.ChildNodes
                        Select Case X.LocalName.ToUpper
                            Case "DESCRIPTION"
                                Dim DscStr As String = X.InnerText
                                ' Only a description holding an HTML table is read; each row
                                ' KmlTable returns is then split at | into name and value.
                                If DscStr.ToLower.Contains("</table>") Then
                                    ' --- Has a table in the description
                                    Dim TblLst As List(Of String) = KmlTable(DscStr)
                                    For Each TblRow As String In TblLst
                                        Dim TblCols As New List(Of String)(TblRow.Split("|"c))
                                        ' Rows that do not split into exactly two cells are
                                        ' ignored. Colons are dropped from the name, so Area:|12
                                        ' is stored as Area = 12.
                                        If TblCols.Count = 2 Then
                                            Dim Nam As String = TblCols(0).Replace(":", "")
                                            Dim Valu As String = TblCols(1)
                                            If Not SaveDat.ContainsKey(Nam) Then SaveDat.Add(Nam, Valu)
                                            ' The ELEVATION row, in any case, also sets the height
                                            ' passed for lines read later in this placemark.
                                            If Nam.ToUpper = "ELEVATION" Then PlnElev = SupExtStrings.ToDouble(Valu)
                                        End If
                                    Next
                                End If

                                Continue For
                            Case "EXTENDEDDATA"
                                For Each SubXNod As XmlNode In X
                                    If SubXNod.Name.ToUpper = "SCHEMADATA" Then
                                        For Each SdXNod As XmlNode In SubXNod
                                            For Each Atr As XmlNode In SdXNod.Attributes
                                                ' SaveDat compares keys case-insensitively. As for
                                                ' the description table, the first value for a name
                                                ' wins, so a SimpleData named like the Placemark's
                                                ' name or a table row keeps that value.
                                                If Not SaveDat.ContainsKey(Atr.Value) Then SaveDat.Add(Atr.Value, SdXNod.InnerText)
                                            Next
                                        Next
                                    End If
                                Next
                                Continue For
                            Case "NAME"
                                ' The placemark name goes in under the key Name.
                                SaveDat.Add("Name", X.InnerText)
                            Case "MULTIGEOMETRY"
                                ' --- This has more that one type of feature in the same polylines
                                For Each MulX As XmlNode In X
                                    ' Each part of a MultiGeometry becomes its own entity carrying
                                    ' the same placemark data, and for polygons and lines the same
                                    ' style.
                                    Select Case MulX.LocalName.ToUpper
                                        Case "POLYGON", "LINESTRING"
                                            ' KmlPolyline may return Nothing, and the part is then
                                            ' skipped.
                                            Dim WrkPgon As Polyline = KmlPolyline(MulX, _CurLay, PlnElev, "")
                                            If WrkPgon IsNot Nothing Then
                                                If StlStr.Length > 0 AndAlso StlPtbs.ContainsKey(StlStr.ToUpper) Then
                                                    KmlPolyStyle(WrkPgon, StlPtbs(StlStr.ToUpper), InsUnt)
                                                End If
                                                If _ExtDat Then SupExtEntity.SetExtended(WrkPgon, SaveDat, "DSMW_XDATA")
                                                _EntLst.Add(WrkPgon)
                                            End If
                                        Case "POINT"
                                            Dim WrkNod As DBPoint = KmlPoint(MulX, _CurLay)
                                            If _ExtDat Then SupExtEntity.SetExtended(WrkNod, SaveDat, "DSMW_XDATA")
                                            _EntLst.Add(WrkNod)
                                    End Select
                                Next
                                Continue For
                            Case "POINT"
                                Dim WrkNod As Entity = KmlPoint(X, _CurLay)
                                If _ExtDat Then SupExtEntity.SetExtended(WrkNod, SaveDat, "DSMW_XDATA")
                                _EntLst.Add(WrkNod)
                            Case "POLYGON", "LINESTRING"
                                Dim WrkPgon As Polyline = KmlPolyline(X, _CurLay, PlnElev, "")
                                If WrkPgon IsNot Nothing Then
                                    If StlStr.Length > 0 AndAlso StlPtbs.ContainsKey(StlStr.ToUpper) Then
                                        KmlPolyStyle(WrkPgon, StlPtbs(StlStr.ToUpper), InsUnt)
                                    End If
                                    If _ExtDat Then SupExtEntity.SetExtended(WrkPgon, SaveDat, "DSMW_XDATA")
                                    _EntLst.Add(WrkPgon)
                                End If
                            ' The leading # is removed, leaving the id that is looked up in
                            ' StlPtbs.
                            Case "STYLEURL"
                                ' --- <styleUrl>#WritingEnvironment_Style</styleUrl>
                                StlStr = X.InnerText.Replace("#", "")
                        End Select
                    Next
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                ' The extraction folder and its contents are removed; images copied beside the
                ' drawing remain.
                If Tempfolder.Length > 0 Then
                    IO.Directory.Delete(Tempfolder, True)
                End If

                _ValMap = True

            Case ".MIF"

                Dim BldStr As String = ""
                Dim MifPen As Long = 256
                ' MID rows are split on a comma until a DELIMITER line names another separator.
                Dim ColSep As String = ","
                ' The _EntLst index of each object's first entity. Each MID row belongs to one
                ' object and goes to all of its entities (each part of a multipart Pline or
                ' Region), after the entities that the list already held.
                Dim ObjIdx As New List(Of Integer)

                ' Column names, in file order, become the keys of each MID row's dictionary.
                Dim Cols As New List(Of String)
                Using SR As New StreamReader(FilNam)
                    While SR.Peek >= 0
                        BldStr = SR.ReadLine
                        If BldStr IsNot Nothing Then
                            If BldStr.Length > 0 Then
                                ' --- Remove extra space
                                BldStr = SupExtStrings.StripDouble(BldStr.Trim)
                                ' After trimming and StripDouble, the first space-separated word
                                ' names the section or object.
                                Dim Cur As New List(Of String)(BldStr.Split(" "))
                                Select Case Cur(0).ToUpper
                                    Case "COLUMNS"
                                        ' A COLUMNS n line is followed by n lines, each starting
                                        ' with a column name; the type after the name is not kept.
                                        Dim ColCnt As Integer = Cur(1)
                                        For i As Integer = 1 To ColCnt
                                            BldStr = SR.ReadLine.Trim
                                            Cur = New List(Of String)(BldStr.Split(" "))
                                            Cols.Add(Cur(0))
                                        Next
                                    Case "DELIMITER"
                                        ' The quotes around the delimiter are removed: Delimiter
                                        ' ";" gives ;.
                                        ColSep = Cur(1).Replace(Chr(34), "")
                                    Case "PEN"
                                        MifPen = SupExtColorSys.STR2RGB(Cur(1).Replace("(", "").Replace(")", ""))
                                    Case "LINE"
                                        ' A Line object gives start X Y and end X Y on the same
                                        ' line.
                                        Dim PntStr As Point3d = New Point3d(CDbl(Cur(1)), CDbl(Cur(2)), 0.0)
                                        Dim PntNds As Point3d = New Point3d(CDbl(Cur(3)), CDbl(Cur(4)), 0.0)
                                        Dim CurLin As New Line(PntStr, PntNds)
                                        CurLin.SetDatabaseDefaults()
                                        CurLin.LayerId = _CurLay
                                        CurLin.ColorIndex = 256
                                        ' The index is taken before the entity is added, so it
                                        ' points at the entity itself.
                                        ObjIdx.Add(_EntLst.Count)
                                        _EntLst.Add(CurLin)
                                    Case "POINT"
                                        Dim PntStr As Point3d = New Point3d(CDbl(Cur(1)), CDbl(Cur(2)), 0.0)
                                        Dim CurPnt As New DBPoint(PntStr)
                                        CurPnt.SetDatabaseDefaults()
                                        CurPnt.LayerId = _CurLay
                                        CurPnt.ColorIndex = 256
                                        ObjIdx.Add(_EntLst.Count)
                                        _EntLst.Add(CurPnt)
                                    Case "NONE", "TEXT", "ARC", "RECT", "ROUNDRECT", "ELLIPSE", "MULTIPOINT"
                                        ' --- Objects not drawn still own their MID row, with no entities
                                        ObjIdx.Add(_EntLst.Count)
                                    Case "PLINE", "REGION"
                                        Dim PlineQty As Integer = 1
                                        Dim RndPntQty As Integer = -1
                                        If Cur(0).ToUpper = "REGION" Then
                                            ' --- Files can have multiple types of type regions.  
                                            ' --- Ex.  Region 4
                                            PlineQty = CInt(Cur(1))
                                        Else
                                            If Cur(1).ToUpper = "MULTIPLE" Then
                                                ' --- Files can have multiple types of polylines 
                                                ' --- Ex:  Pline MULTIPLE 2
                                                PlineQty = CInt(Cur(2))
                                            Else
                                                ' --- Files can have single type polylines
                                                ' --- Ex:  Pline 5
                                                RndPntQty = CInt(Cur(1))
                                            End If
                                        End If
                                        ' The object's start index is taken before any of its
                                        ' polylines are added. Pline 5 reads five vertex lines at
                                        ' once, while Pline MULTIPLE 2 and Region 2 each read a
                                        ' count line before each of their two sections.
                                        ObjIdx.Add(_EntLst.Count)
                                        For PlnCnt As Integer = 1 To PlineQty
                                            If RndPntQty = -1 Or PlineQty > 1 Then
                                                ' --- Have the number of points listed here.
                                                RndPntQty = CInt(SR.ReadLine.Trim)
                                            End If
                                            Dim CurPln As Polyline = New Polyline(RndPntQty)
                                            CurPln.SetDatabaseDefaults()
                                            For j As Integer = 0 To RndPntQty - 1
                                                ' Each vertex line gives X and Y; the polyline is 2D
                                                ' at elevation 0.
                                                BldStr = SupExtStrings.StripDouble(SR.ReadLine.Trim)
                                                Dim BldArr() As String = BldStr.Split(" ")
                                                CurPln.AddVertexAt(j, New Point2d(CDbl(BldArr(0)), CDbl(BldArr(1))), 0, 0, 0)
                                            Next
                                            CurPln.Elevation = 0.0
                                            CurPln.LayerId = _CurLay
                                            CurPln.ColorIndex = 256
                                            _EntLst.Add(CurPln)
                                        Next
                                End Select
                            End If
                        End If
                    End While
                    SR.Close()
                End Using
                _ValMap = True

                ' --- Attributes will be in a .MID file with the same file name
                Dim MidFil As String = IO.Path.ChangeExtension(FilNam, ".mid")
                ' Without a MID file the entities keep no attributes.
                If File.Exists(MidFil) Then
                    ' --- Evaluate a Valid MIF File
                    Dim MifCnt As Integer = 0
                    ' The end of the last object.
                    ObjIdx.Add(_EntLst.Count)
                    ' Trace: a Point at index 0, then Pline MULTIPLE 2 at 1 and 2, make ObjIdx 0,
                    ' 1, 3 once the end is added; MID row 0 goes to entity 0 and row 1 to entities
                    ' 1 and 2.
                    Using SR As New StreamReader(MidFil, Encoding.Default)
                        While SR.Peek >= 0
                            ' --- This file could be ANY character set.
                            Dim MidStr As String = SR.ReadLine
                            ' Each row is split on the delimiter and its fields are matched to
                            ' Cols by position, so a row needs at least as many fields as there
                            ' are columns.
                            Dim Cur As New List(Of String)(MidStr.Split(ColSep))
                            ' --- Build a dictionary and assign to the current MIF Entity
                            Dim CurDatDic As New Dictionary(Of String, String)
                            For DatCnt As Integer = 0 To Cols.Count - 1
                                Dim HdrStr As String = Cols(DatCnt)
                                ' UnQuote removes the quotes around text fields before they are
                                ' stored.
                                Dim DatStr As String = SupExtStrings.UnQuote(Cur(DatCnt))
                                CurDatDic.Add(HdrStr, DatStr)
                            Next
                            ' --- Find the right entities to add the Dictionary to their XData as a ResBuf
                            For EntIdx As Integer = ObjIdx(MifCnt) To ObjIdx(MifCnt + 1) - 1
                                ' Rows pair with objects in order, and the extended data is
                                ' attached whatever _ExtDat holds.
                                Dim CurEnt As Entity = _EntLst(EntIdx)
                                SupExtEntity.SetExtended(CurEnt, CurDatDic, "DSMW_XDATA")
                            Next
                            MifCnt += 1
                        End While
                        SR.Close()
                    End Using
                End If


            Case ".OSM"
                ' --- Open Street Map

                Dim OsmXml As New XmlDocument
                OsmXml.XmlResolver = Nothing
                OsmXml.Load(FilNam)
                OsmXml.Normalize()
                Dim OsmRoot As XmlElement = OsmXml.DocumentElement
                Dim OsmNamMng As XmlNamespaceManager = New XmlNamespaceManager(OsmXml.NameTable)
                OsmNamMng.AddNamespace("osm", OsmXml.DocumentElement.NamespaceURI)

                ' --- Collect the Nodes in a collection
                Dim NodDic As New Dictionary(Of Long, Point3d)
                ' First pass: every node's id maps to its longitude and latitude so that ways can
                ' be built from references.
                Dim XNodLst As XmlNodeList = OsmRoot.SelectNodes(".//osm:node", OsmNamMng)
                For Each CurNod As XmlNode In XNodLst
                    Dim IDNum As Long = CurNod.Attributes.GetNamedItem("id").Value
                    Dim DecLon As Double = CurNod.Attributes.GetNamedItem("lon").Value
                    Dim DecLat As Double = CurNod.Attributes.GetNamedItem("lat").Value
                    NodDic.Add(IDNum, New Point3d(DecLon, DecLat, 0.0))
                Next

                Dim XWayLst As XmlNodeList = OsmRoot.SelectNodes(".//osm:way", OsmNamMng)
                For Each CurFrm As XmlNode In XWayLst
                    Dim PntCol As New List(Of Point3d)
                    ' A way lists its nodes as nd children with a ref attribute; each ref must
                    ' name a node read above.
                    Dim NodLst As XmlNodeList = CurFrm.SelectNodes("nd", OsmNamMng)
                    For Each CurNod As XmlNode In NodLst
                        Dim IDNum As Long = CurNod.Attributes.GetNamedItem("ref").Value
                        PntCol.Add(NodDic(IDNum))
                    Next

                    ' --- Get the att records
                    Dim AttDat As New Dictionary(Of String, String)
                    ' The way's own id is stored as OSMID, followed by each tag's k and v.
                    AttDat.Add("OSMID", CurFrm.Attributes.GetNamedItem("id").Value)
                    Dim TagLst As XmlNodeList = CurFrm.SelectNodes("tag", OsmNamMng)
                    For Each CurTag As XmlNode In TagLst
                        Dim Key As String = CurTag.Attributes.GetNamedItem("k").Value
                        Dim Val As String = CurTag.Attributes.GetNamedItem("v").Value
                        AttDat.Add(Key, Val)
                    Next

                    ' A way with fewer than two nodes draws nothing; the rest become 2D polylines
                    ' in degree coordinates.
                    If PntCol.Count > 1 Then
                        Dim CurPln As New Polyline(PntCol.Count)
                        CurPln.SetDatabaseDefaults()
                        For j As Long = 0 To PntCol.Count - 1
                            Dim Acp As Point3d = PntCol(j)
                            CurPln.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                        Next
                        CurPln.Elevation = PntCol(0).Z
                        CurPln.LayerId = _CurLay
                        CurPln.ColorIndex = 256
                        SupExtEntity.SetExtended(CurPln, AttDat, "DSMW_XDATA")
                        _EntLst.Add(CurPln)
                        PntCol.Clear()
                    End If
                Next
                _ValMap = True

            Case ".PLN"
                Dim WrkStr As String = ""
                Using SR As New StreamReader(FilNam)
                    WrkStr = SR.ReadToEnd
                    ' A file that does not start with POLYLINE draws nothing, though _ValMap is
                    ' still set.
                    If WrkStr.ToUpper.StartsWith("POLYLINE") Then
                        ' --- POLYLINE,0,0,00,
                        Dim ClrIdx As Integer = 7   ' --- 7=WHITE
                        ' Points of the string being read; ClrIdx holds its colour, 7 until the
                        ' first header gives one.
                        Dim PntLst As New List(Of Point3d)
                        ' Lines end in CR LF, CR or LF. The LF added makes the last line a blank
                        ' one, so the last string flushes even when the file has no final break.
                        Dim WrkArr() As String = (WrkStr & vbLf).Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                        For k As UInt32 = 0 To WrkArr.Length - 1
                            WrkArr(k) = WrkArr(k).Replace(Chr(10), "")
                            Dim NewRec As Boolean = False
                            ' A blank line or a POLYLINE header closes the current string.
                            If WrkArr(k).Length = 0 Then
                                NewRec = True
                            ElseIf WrkArr(k).ToUpper.StartsWith("POLYLINE") Then
                                NewRec = True
                            End If
                            If NewRec Then
                                ' The string is drawn before ClrIdx is updated, so it takes the
                                ' colour of its own header; strings of one point are dropped.
                                If PntLst.Count > 1 Then
                                    If SupExtPoint3d.IsFlat(PntLst, -1) Then
                                        Dim Prim As New Polyline(PntLst.Count)
                                        Prim.SetDatabaseDefaults()
                                        For j As Integer = 0 To PntLst.Count - 1
                                            Dim Acp As Point3d = PntLst(j)
                                            Prim.AddVertexAt(j, New Point2d(Acp.X, Acp.Y), 0, 0, 0)
                                        Next
                                        Prim.Elevation = PntLst(0).Z
                                        Prim.LayerId = _CurLay
                                        ' These entities use the header's colour index instead of
                                        ' ByLayer.
                                        Prim.ColorIndex = ClrIdx
                                        _EntLst.Add(Prim)
                                    Else
                                        Dim Prim As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PntLst), False)
                                        Prim.SetDatabaseDefaults()
                                        Prim.LayerId = _CurLay
                                        Prim.ColorIndex = ClrIdx
                                        _EntLst.Add(Prim)
                                    End If
                                    PntLst.Clear()
                                End If
                                If WrkArr(k).Length > 0 Then
                                    Dim TmpArr() As String = WrkArr(k).Split(",")
                                    ' The second comma field of the header is the colour:
                                    ' POLYLINE,3,0,00 gives colour 3.
                                    ClrIdx = SupExtStrings.ToInteger(TmpArr(1))
                                    PntLst.Clear()
                                End If
                            Else
                                ' Any other line is one point read in X, Y, Z order.
                                PntLst.Add(SupGenConvert.Str2P3D(WrkArr(k), "XYZ"))
                            End If
                        Next
                    End If
                    SR.Close()
                End Using
                _ValMap = True

            Case ".SHP"

                ' --- Initialize an ShapeFile Object to decode the SHP file.
                Using ShpFil As New ShapeFile
                    ' The ShapeFile object is disposed when the Using block ends.
                    ShpFil.Open(FilNam)
                    Dim RecCnt As Integer = CInt(ShpFil.Count)
                    ' Only point, polyline and polygon shape types are drawn; for other types no
                    ' entities are made, but errors are still reported.
                    If ShpFil.Type = ShapeSupport.ShapeType.Point Then
                        For k As Integer = 0 To RecCnt - 1
                            Dim RecPnt As Point3d = ShpFil.ReadPoint(k)
                            Dim MyPnt As New DBPoint(RecPnt)
                            MyPnt.SetDatabaseDefaults()
                            MyPnt.LayerId = _CurLay
                            MyPnt.ColorIndex = 256
                            ' Record attributes from ReadData are attached only when _ExtDat is
                            ' set.
                            If _ExtDat Then SupExtEntity.SetExtended(MyPnt, ShpFil.ReadData(k), "DSMW_XDATA")
                            _EntLst.Add(MyPnt)
                        Next
                    ElseIf ShpFil.Type = ShapeSupport.ShapeType.Polyline Or ShpFil.Type = ShapeSupport.ShapeType.Polygon Then
                        For k As Integer = 0 To RecCnt - 1
                            ' Each part of a record becomes its own entity with the same record
                            ' attributes; parts of fewer than two points are skipped.
                            Dim PnLsts As List(Of List(Of Point3d)) = ShpFil.ReadPoints(k)
                            If PnLsts.Count > 0 Then
                                For Each CoorLst As List(Of Point3d) In PnLsts
                                    If CoorLst.Count > 1 Then
                                        Dim CurEnt As Entity = SupExtPoint3d.ToPolyline(CoorLst)
                                        CurEnt.SetDatabaseDefaults()
                                        CurEnt.LayerId = _CurLay
                                        CurEnt.ColorIndex = 256
                                        If _ExtDat Then SupExtEntity.SetExtended(CurEnt, ShpFil.ReadData(k), "DSMW_XDATA")
                                        _EntLst.Add(CurEnt)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' --- At the end of importing the file, check for errors in the Error List
                    Dim ErrLst As List(Of String) = ShpFil.ErrorList
                    ' Errors collected by the reader are listed under the file name once all
                    ' records have been read.
                    If ErrLst.Count <> 0 Then
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Errors: " & IO.Path.GetFileNameWithoutExtension(FilNam), True)
                        For Each CurErr As String In ErrLst
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "  " & CurErr, True)
                        Next
                    End If
                End Using
                _ValMap = True

            Case ".TAB"
                ' --- Extract "Tab2Tab.exe" from SupportExec.bin in the installation directory to the TEMP directory,
                ' --- convert the incoming TAB file to a MIF, import the file and delete the three files.

                Dim T2TFile As String = IO.Path.GetTempPath & "Tab2Tab.exe"
                ' The converter is stored inside SupportExec.bin in the application folder and is
                ' unpacked to the temp folder on each import.
                Dim Compress As String = My.Application.Info.DirectoryPath & "\SupportExec.bin"

                GenCompression.DecompressFile(Compress, IO.Path.GetFileName(T2TFile), IO.Path.GetTempPath)

                ' The converter writes its MIF, with a MID of the same name beside it, to these
                ' fixed temp paths.
                Dim MifFile As String = IO.Path.GetTempPath & "Tab2Tab.mif"
                Dim MidFile As String = IO.Path.GetTempPath & "Tab2Tab.mid"

                ' --- Convert the file format
                IO.File.Delete(MifFile)
                ' The MIF was deleted just before this run, so the Exists test below sees only
                ' output from this conversion.
                Using MyExe As New Process
                    With MyExe
                        ' UseShellExecute must be False for output to be redirected, and the
                        ' program runs without a window.
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True
                        ' Both paths are quoted so that spaces in them survive as single
                        ' arguments.
                        .StartInfo.Arguments = SupExtStrings.InQuotes(FilNam, """") & " " & SupExtStrings.InQuotes(MifFile, """")
                        .StartInfo.FileName = T2TFile
                        .Start()
                        ' Waits for the converter to finish before looking for its output; when
                        ' the MIF exists, it is imported by a recursive call through the MIF
                        ' branch, and that call sets _ValMap.
                        .WaitForExit()
                    End With
                End Using

                ' --- Import the MIF file
                If IO.File.Exists(MifFile) Then Import(MifFile)

                ' --- Delete the three files.
                IO.File.Delete(MifFile)
                ' The converted files and the converter are removed after every run.
                IO.File.Delete(MidFile)
                IO.File.Delete(T2TFile)

            Case ".XML"

                Dim XmlXml As New XmlDocument
                XmlXml.XmlResolver = Nothing
                XmlXml.Load(FilNam)
                XmlXml.Normalize()
                Dim XmlRoot As XmlElement = XmlXml.DocumentElement
                Dim XmlNamMng As XmlNamespaceManager = New XmlNamespaceManager(XmlXml.NameTable)
                ' The document's default namespace is bound to lx because an XPath step with no
                ' prefix matches only elements in no namespace.
                XmlNamMng.AddNamespace("lx", XmlXml.DocumentElement.NamespaceURI)

                ' Alignment geometry goes on a layer named after the file with -Alignments
                ' appended.
                Dim HolLyr As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-Alignments", -1)

                Dim XAlignments As XmlNodeList = XmlRoot.SelectNodes(".//lx:Alignments", XmlNamMng)
                For Each CurNods As XmlNode In XAlignments
                    Dim XAlignmen As XmlNodeList = CurNods.SelectNodes(".//lx:Alignment", XmlNamMng)
                    For Each CurNod As XmlNode In XAlignmen
                        ' Each Alignment's CoordGeom holds Line and Curve children in order; other
                        ' child names are ignored.
                        Dim XCodGeom As XmlNode = CurNod.SelectSingleNode(".//lx:CoordGeom", XmlNamMng)
                        Dim CodGeoms As XmlNodeList = XCodGeom.ChildNodes
                        For Each NodSide As XmlNode In CodGeoms
                            Select Case NodSide.Name
                                Case "Line"
                                    Dim CurLin As New Line
                                    CurLin.LayerId = HolLyr
                                    CurLin.ColorIndex = 256
                                    For Each DetNode As XmlNode In NodSide.ChildNodes
                                        Select Case DetNode.Name.ToUpper
                                            ' Start and End are read in NEZ order, northing first.
                                            Case "START" : CurLin.StartPoint = SupGenConvert.Str2P3D(DetNode.InnerText, "NEZ")
                                            Case "END" : CurLin.EndPoint = SupGenConvert.Str2P3D(DetNode.InnerText, "NEZ")
                                        End Select
                                    Next
                                    _EntLst.Add(CurLin)
                                Case "Curve"
                                    Dim CenPnt As Point3d
                                    Dim Rotat As Boolean
                                    Dim Radius As Double
                                    Dim StpPnt As Point3d
                                    Dim EndPnt As Point3d
                                    For Each NodAttrb As XmlNode In NodSide.Attributes
                                        Select Case NodAttrb.Name.ToUpper
                                            ' rot="cw" sets Rotat; any other value, or none,
                                            ' counts as counter-clockwise.
                                            Case "ROT" : Rotat = IIf(NodAttrb.Value.ToUpper = "CW", True, False)
                                            Case "RADIUS" : Radius = NodAttrb.Value
                                        End Select
                                    Next
                                    For Each NodPoint As XmlNode In NodSide.ChildNodes
                                        Select Case NodPoint.Name.ToUpper
                                            Case "START" : StpPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                            Case "CENTER" : CenPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                            Case "END" : EndPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                        End Select
                                    Next
                                    Dim Sdes As Arc = Nothing
                                    Dim Norm As New Vector3d(0.0, 0.0, 1.0)
                                    ' An Arc always runs counter-clockwise from its start angle to
                                    ' its end angle, so a clockwise curve is built with its angles
                                    ' swapped: clockwise from 90 to 0 degrees becomes the arc from
                                    ' 0 to 90 degrees.
                                    If Rotat Then
                                        Sdes = New Arc(CenPnt, Norm, Radius, SupGenMath.AngleMath(CenPnt, EndPnt), SupGenMath.AngleMath(CenPnt, StpPnt))
                                    Else
                                        Sdes = New Arc(CenPnt, Norm, Radius, SupGenMath.AngleMath(CenPnt, StpPnt), SupGenMath.AngleMath(CenPnt, EndPnt))
                                    End If
                                    Sdes.SetDatabaseDefaults()
                                    Sdes.LayerId = HolLyr
                                    Sdes.ColorIndex = 256
                                    _EntLst.Add(Sdes)
                            End Select
                        Next
                    Next
                Next

                ' Parcel geometry and labels go on a layer named after the file with -Parcels
                ' appended.
                Dim ParLyr As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-Parcels", -1)

                Dim XParcels As XmlNodeList = XmlRoot.SelectNodes(".//lx:Parcels", XmlNamMng)
                For Each CurNods As XmlNode In XParcels
                    Dim XParcel As XmlNodeList = CurNods.SelectNodes(".//lx:Parcel", XmlNamMng)
                    For Each CurNod As XmlNode In XParcel
                        Dim XCodGeom As XmlNode = CurNod.SelectSingleNode(".//lx:CoordGeom", XmlNamMng)

                        Dim ParNam As String = CurNod.Attributes.GetNamedItem("name").Value
                        Dim ParAre As String = CurNod.Attributes.GetNamedItem("area").Value
                        ' The parcel's first child text is read as the label position in NEZ order
                        ' when shorter than 60 characters; the label shows the name and area
                        ' attributes on two lines at height 2.
                        If CurNod.FirstChild.InnerText.Length < 60 Then
                            Dim ParTex As New MText
                            ParTex.Attachment = AttachmentPoint.MiddleCenter
                            ParTex.Height = 2.0
                            ParTex.Contents = "Parcel: " & ParNam & ControlChars.CrLf & "Area: " & ParAre
                            ParTex.Location = SupGenConvert.Str2P3D(CurNod.FirstChild.InnerText, "NEZ")
                            ParTex.LayerId = ParLyr
                            ParTex.ColorIndex = 256
                            _EntLst.Add(ParTex)
                        End If

                        ' Parcel edges are read from CoordGeom in the same way as alignments.
                        Dim CodGeoms As XmlNodeList = XCodGeom.ChildNodes
                        For Each NodSide As XmlNode In CodGeoms
                            Select Case NodSide.Name
                                Case "Line"
                                    Dim CurLin As New Line
                                    For Each DetNode As XmlNode In NodSide.ChildNodes
                                        Select Case DetNode.Name.ToUpper
                                            Case "START" : CurLin.StartPoint = SupGenConvert.Str2P3D(DetNode.InnerText, "NEZ")
                                            Case "END" : CurLin.EndPoint = SupGenConvert.Str2P3D(DetNode.InnerText, "NEZ")
                                        End Select
                                    Next
                                    _EntLst.Add(CurLin)
                                Case "Curve"
                                    Dim CenPnt As Point3d
                                    Dim Rotat As Boolean
                                    Dim Radius As Double
                                    Dim StpPnt As Point3d
                                    Dim EndPnt As Point3d
                                    For Each NodAttrb As XmlNode In NodSide.Attributes
                                        Select Case NodAttrb.Name.ToUpper
                                            Case "ROT" : Rotat = IIf(NodAttrb.Value.ToUpper = "CW", True, False)
                                            Case "RADIUS" : Radius = NodAttrb.Value
                                        End Select
                                    Next
                                    For Each NodPoint As XmlNode In NodSide.ChildNodes
                                        Select Case NodPoint.Name.ToUpper
                                            Case "START" : StpPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                            Case "CENTER" : CenPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                            Case "END" : EndPnt = SupGenConvert.Str2P3D(NodPoint.InnerText, "NEZ")
                                        End Select
                                    Next
                                    Dim Sdes As Arc = Nothing
                                    Dim Norm As New Vector3d(0.0, 0.0, 1.0)
                                    If Rotat Then
                                        Sdes = New Arc(CenPnt, Norm, Radius, SupGenMath.AngleMath(CenPnt, EndPnt), SupGenMath.AngleMath(CenPnt, StpPnt))
                                    Else
                                        Sdes = New Arc(CenPnt, Norm, Radius, SupGenMath.AngleMath(CenPnt, StpPnt), SupGenMath.AngleMath(CenPnt, EndPnt))
                                    End If
                                    Sdes.SetDatabaseDefaults()
                                    _EntLst.Add(Sdes)
                            End Select
                        Next

                    Next
                Next

                ' --- Surfaces
                Dim XSurfaces As XmlNodeList = XmlRoot.SelectNodes(".//lx:Surfaces", XmlNamMng)
                For Each CurNods As XmlNode In XSurfaces
                    Dim XSurfaces2 As XmlNodeList = CurNods.SelectNodes(".//lx:Surface", XmlNamMng)
                    For Each CurNod As XmlNode In XSurfaces2
                        ' Surface point ids map to their points so that faces can refer to them.
                        Dim SurfPnts As New Dictionary(Of Integer, Point3d)
                        Dim SurfName As String = CurNod.Attributes.GetNamedItem("name").Value
                        ' --- <Definition surfType="TIN">
                        ' --- <Pnts>
                        Dim XPnts As XmlNode = CurNod.SelectSingleNode(".//lx:Pnts", XmlNamMng)
                        ' Faces are read only when the surface lists its points.
                        If XPnts IsNot Nothing Then
                            For Each XNode As XmlNode In XPnts
                                ' Each point's id attribute keys it, so ids must be unique within
                                ' a surface.
                                Dim PntId As Integer = XNode.Attributes.GetNamedItem("id").Value
                                SurfPnts.Add(PntId, SupGenConvert.Str2P3D(XNode.InnerText, "NEZ"))
                            Next
                            ' --- Get the Face Collection
                            Dim HolLye As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-" & SurfName & "-Faces", -1)
                            ' One layer per surface, named from the file and the surface name,
                            ' holds its faces.
                            Dim XFaceLst As XmlNode = CurNod.SelectSingleNode(".//lx:Faces", XmlNamMng)
                            For Each XNode As XmlNode In XFaceLst
                                Dim FacTri As New Face()
                                FacTri.SetDatabaseDefaults()
                                FacTri.LayerId = HolLye
                                FacTri.ColorIndex = 256
                                ' A face lists three point ids, and the fourth Face corner repeats
                                ' the first: ids 1 2 3 give corners P1, P2, P3, P1, a triangle.
                                Dim PntLst() As String = XNode.InnerText.Trim.Split(" ")
                                FacTri.SetVertexAt(0, SurfPnts(SupExtStrings.ToInteger(PntLst(0))))
                                FacTri.SetVertexAt(1, SurfPnts(SupExtStrings.ToInteger(PntLst(1))))
                                FacTri.SetVertexAt(2, SurfPnts(SupExtStrings.ToInteger(PntLst(2))))
                                FacTri.SetVertexAt(3, SurfPnts(SupExtStrings.ToInteger(PntLst(0))))
                                _EntLst.Add(FacTri)
                            Next
                        End If

                        Dim XBreaks As XmlNode = CurNod.SelectSingleNode(".//lx:Breaklines", XmlNamMng)
                        If XBreaks IsNot Nothing Then
                            Dim HolLye As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-" & SurfName & "-Breaklines", -1)
                            For Each BreakLines As XmlNode In XBreaks
                                ' --- Each line has its own data in XmlNode.InnerText
                                Dim ArrBreaks() As String = BreakLines.InnerText.Trim.Split(" ")
                                ' Values come in northing, easting, elevation triples, and the
                                ' point count is the number of values over 3: six values give two
                                ' points, with the first value of each triple becoming Y and the
                                ' second X.
                                Dim PntQty As Integer = (UBound(ArrBreaks) + 1) / 3
                                Dim PntLst As New List(Of Point3d)
                                ' --- North East Elev X Y Z 
                                For k As Integer = 1 To PntQty
                                    Dim Nrth As Double = ArrBreaks(k * 3 - 3)
                                    Dim East As Double = ArrBreaks(k * 3 - 2)
                                    Dim Elev As Double = IIf(UBound(ArrBreaks) > 1, CDbl(ArrBreaks(k * 3 - 1)), 0.0)
                                    PntLst.Add(New Point3d(East, Nrth, Elev))
                                Next
                                ' Each breakline becomes a Polyline3d on the surface's -Breaklines
                                ' layer.
                                Dim Prim As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PntLst), False)
                                Prim.SetDatabaseDefaults()
                                Prim.LayerId = HolLye
                                Prim.ColorIndex = 256
                                _EntLst.Add(Prim)
                            Next
                        End If

                        Dim XBounds As XmlNode = CurNod.SelectSingleNode(".//lx:Boundaries", XmlNamMng)
                        If XBounds IsNot Nothing Then
                            Dim HolLye As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-" & SurfName & "-Boundaries", -1)
                            ' Boundaries are read the same way as breaklines, onto a -Boundaries
                            ' layer.
                            For Each BoundLin As XmlNode In XBounds
                                ' --- Each line has its own data in XmlNode.InnerText
                                Dim ArrBreaks() As String = BoundLin.InnerText.Trim.Split(" ")
                                Dim PntQty As Integer = (UBound(ArrBreaks) + 1) / 3
                                Dim PntLst As New List(Of Point3d)
                                ' --- North East Elevation X Y Z 
                                For k As Integer = 1 To PntQty
                                    Dim Nrth As Double = ArrBreaks(k * 3 - 3)
                                    Dim East As Double = ArrBreaks(k * 3 - 2)
                                    Dim Elev As Double = IIf(UBound(ArrBreaks) > 1, CDbl(ArrBreaks(k * 3 - 1)), 0.0)
                                    PntLst.Add(New Point3d(East, Nrth, Elev))
                                Next
                                Dim Prim As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PntLst), False)
                                Prim.SetDatabaseDefaults()
                                Prim.LayerId = HolLye
                                Prim.ColorIndex = 256
                                _EntLst.Add(Prim)
                            Next
                        End If

                        Dim XPnts2 As XmlNodeList = CurNod.SelectNodes(".//lx:DataPoints", XmlNamMng)
                        If XPnts2 IsNot Nothing Then
                            Dim HolLye As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NamNoExt & "-" & SurfName & "-DataPoints", -1)
                            ' Each DataPoints element holds triples that become separate DBPoints
                            ' on a -DataPoints layer.
                            For Each DataLin As XmlNode In XPnts2
                                ' --- Each line has its own data in XmlNode.InnerText
                                Dim ArrBreaks() As String = DataLin.InnerText.Trim.Split(" ")
                                Dim PntQty As Integer = (UBound(ArrBreaks) + 1) / 3
                                ' --- North East Elevation X Y Z 
                                For k As Integer = 1 To PntQty
                                    Dim Nrth As Double = ArrBreaks(k * 3 - 3)
                                    Dim East As Double = ArrBreaks(k * 3 - 2)
                                    Dim Elev As Double = IIf(UBound(ArrBreaks) > 1, CDbl(ArrBreaks(k * 3 - 1)), 0.0)
                                    Dim CurHtp As New DBPoint(New Point3d(East, Nrth, Elev))
                                    CurHtp.SetDatabaseDefaults()
                                    CurHtp.LayerId = HolLye
                                    CurHtp.ColorIndex = 256
                                    _EntLst.Add(CurHtp)
                                Next
                            Next
                        End If
                    Next
                Next
                _ValMap = True

        End Select

        ' The elapsed time is shown to three decimals: 1.23456 seconds prints as 1.235 Seconds.
        If _ValMap Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Map File ... " & (Now.Subtract(StartTime).TotalSeconds).ToString("0.000 Seconds"), True)
            SupGenSystem.DoEvents()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Map File ... Error Occurred!", True)
            SupGenSystem.DoEvents()
        End If

    End Sub


#End Region

End Class
