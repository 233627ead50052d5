' FileLoad empties the working grid WrkGrd and refills it from a survey raw-data file, choosing a
' parser by the file's extension (DRD, FBK, GSI, GTS7, LUP, PRJ, RW5 or SDR). Some parsers add
' grid rows directly as 18-value object arrays, while the GSI, GTS7, LUP and PRJ parsers pass
' their values to AddRecord with a leading "T". Each parser keeps running local state, such as the
' current station, backsight and prism, that carries from line to line until a trigger line writes
' a row. While loading, the grid is disabled, its layout suspended and column autosizing switched
' off; afterwards autosizing is restored and the grid re-enabled. Progress messages are echoed to
' the active editor before and after parsing.
Imports System.IO
Imports System.Text

Partial Public Class PntAddTraverse
    Inherits Form

    Private Sub FileLoad(ByVal FilNam As String)
        ' The wait cursor is set and DoEvents is called so the cursor change is painted before the
        ' UI thread is held by parsing.
        Me.Cursor = Cursors.WaitCursor
        SupGenSystem.DoEvents()
        WrkGrd.Enabled = False
        ' SuspendLayout is paired with the ResumeLayout near the end, so the grid does not lay
        ' itself out again after every added row.
        WrkGrd.SuspendLayout()
        WrkGrd.Rows.Clear()                 ' Clear the Point's Grid in preparation for Appending

        ' Autosizing is switched off per column and grid-wide so adding rows does not trigger
        ' width recalculation; the AllCells/Fill modes are set again once every row is in.
        For icol As Integer = 0 To WrkGrd.ColumnCount - 1
            WrkGrd.Columns.Item(icol).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Next
        WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Raw Data File ... ", False)
        ' The extension is matched without its dot and upper-cased, so "survey.rw5" selects "RW5".
        ' An unknown or missing extension matches no case, which leaves the grid empty but still
        ' restores layout and the cursor below.
        Select Case Path.GetExtension(FilNam).Replace(".", "").ToUpper
            Case "DRD"          ' Device Raw Data
                Dim line As String
                ' Text formats are read with Encoding.Default, the system ANSI code page, so
                ' non-ASCII characters in names and notes decode as single bytes.
                Using reader As New StreamReader(FilNam, Encoding.Default)
                    line = reader.ReadLine
                    ' The first line must equal this header exactly; any other first line skips
                    ' the whole body and leaves the grid empty.
                    If line = "AlreMex RawData 1.0" Then
                        Dim cols() As String
                        ' Zero-based column indexes whose text is converted to Double; column 0 is
                        ' read as a Boolean and every other column is stored as text.
                        Dim numbers As New List(Of Integer)(New Integer() {7, 8, 9, 11, 12, 13, 14, 15, 16})
                        ' The second line holds the row count, and CInt throws if it is not
                        ' numeric. Rows.Add(nRows) creates all the empty rows up front, and the
                        ' following lines fill their cells by row and column index.
                        Dim nRows As Integer = CInt(reader.ReadLine)
                        WrkGrd.Rows.Add(nRows)
                        For r As Integer = 0 To (nRows - 1)
                            ' Each row line supplies one field per grid column, separated by the
                            ' "¦" character, in the same order as the grid columns.
                            cols = reader.ReadLine.Split("¦")

                            For c = 0 To cols.Length - 1
                                If c = 0 Then
                                    Dim a As String = cols(c)
                                    ' Column 0 is the check column; an empty field leaves the cell
                                    ' at its default, otherwise CBool converts text such as
                                    ' "True".
                                    If a.Length > 0 Then WrkGrd(c, r).Value = CBool(a)
                                Else
                                    If numbers.Contains(c) Then
                                        ' A numeric field is written only when IsValid accepts it,
                                        ' so rejected text leaves the cell empty instead of making
                                        ' CDbl throw.
                                        If SupExtStrings.IsValid(cols(c)) Then WrkGrd(c, r).Value = CDbl(cols(c))
                                    Else
                                        WrkGrd(c, r).Value = cols(c)
                                    End If
                                End If

                            Next
                        Next
                    End If
                    reader.Close()
                End Using

            Case "FBK"          ' TDS
                ' These values persist across lines: STN, BS, HORIZ and PRISM lines only update
                ' them, and the AD/F1/FC1 rows pick up whatever values were set most recently.
                ' Meth starts as "SS" and Rang as "AR".
                Dim Point As String = ""
                Dim Mode As String
                Dim Meth As String = "SS"
                Dim Rang As String = "AR"
                Dim Sstn1 As String = ""
                Dim SZRefN As String = ""
                Dim Prism As String = ""
                Dim prdh As String = ""
                Dim prdv As String = ""
                Dim brg1 As String = ""
                Dim brg2 As String = ""
                Dim brg3 As String = ""
                Dim dist As String = ""
                Dim SHRefN As String = ""
                Dim Paste As String
                Dim lst1 As List(Of String)

                Using reader As New StreamReader(FilNam, Encoding.Default)
                    While reader.Peek >= 0
                        ' Each line is trimmed and its runs of spaces collapsed before splitting
                        ' on a single space, so every token lands at a fixed index; each token is
                        ' then unquoted.
                        Dim Line As String = reader.ReadLine.Trim
                        Line = SupExtStrings.StripDouble(Line)      ' Remove Empty Double Spaces
                        lst1 = New List(Of String)(Line.Split(" "))
                        For i = 0 To lst1.Count - 1
                            lst1.Item(i) = SupExtStrings.UnQuote(lst1.Item(i))
                        Next
                        ' Token 0 is the record keyword, and it selects which state values the
                        ' rest of the line updates.
                        Paste = lst1.Item(0)         ' Get the Mode
                        Select Case Paste
                            ' Create the Traverse Main Instruction
                            Case "AD", "F1", "FC1"
                                ' "AD" marks a traverse ("TR") row; "F1" and "FC1" mark side shots
                                ' ("SS").
                                Meth = IIf(Paste = "AD", "TR", "SS")
                                ' Token positions map to the row as follows: 2 goes into brg1, 3
                                ' into prdh, 4 into dist and 5 into prdv. Paste is then reused to
                                ' carry the optional seventh token, a note written into the last
                                ' column.
                                prdh = Trim(lst1.Item(3))
                                prdv = Trim(lst1.Item(5))
                                dist = Trim(lst1.Item(4))
                                brg1 = Trim(lst1.Item(2))
                                Paste = If(lst1.Count > 6, lst1.Item(6), "")
                                ' Row layout used throughout: checked flag, occupied point,
                                ' method, angle mode, backsight, then horizontal angle, vertical
                                ' angle, distance and so on, with columns 14–16 left blank and the
                                ' note in column 17.
                                WrkGrd.Rows.Add(New Object() {True, Point, Meth, Rang, Sstn1, prdh, prdv, dist, SZRefN, Prism, brg1, brg2, brg3, SHRefN, "", "", "", Paste})

                            Case "BS"       ' BackSight
                                ' The backsight station set here is used by every later AD/F1/FC1
                                ' row until another BS line appears.
                                Sstn1 = Trim(lst1.Item(1))

                            Case "HORIZ"
                                ' Tokens 1 and 2 are joined; only "ANGLE RIGHT" is matched, and it
                                ' sets the same "AR" that Rang starts with, so any other phrase
                                ' leaves Rang unchanged.
                                Mode = lst1.Item(1) & " " & lst1.Item(2)
                                Select Case Mode
                                    Case "ANGLE RIGHT" : Rang = "AR"
                                End Select

                            Case "PRISM"
                                Prism = Trim(lst1.Item(1))

                            Case "NEZ"
                                Paste = If(lst1.Count > 5, lst1.Item(5), "")
                                ' NEZ lines add a stand-alone coordinate row ("SP") with tokens
                                ' 1–4 in columns 10–13 and an optional sixth token as the note.
                                WrkGrd.Rows.Add(New Object() {True, "", "SP", "", "", "", "", "", "", "", lst1.Item(1), lst1.Item(2), lst1.Item(3), lst1.Item(4), "", "", "", Paste})

                            Case "STN"
                                ' STN sets the occupied point and the value in SZRefN that later
                                ' observation rows copy.
                                Point = lst1.Item(1)
                                SZRefN = lst1.Item(2)

                            Case "ZD"
                                Mode = lst1.Item(1)
                                Select Case Mode
                                    ' VA lines produce nothing. A VD line adds a side-shot row
                                    ' with angle mode "AZ" and no backsight, taking tokens 3, 4,
                                    ' 5, 2 and 6 for the angle, distance, prism, target and note
                                    ' columns.
                                    Case "VA"
                                    Case "VD"
                                        WrkGrd.Rows.Add(New Object() {True, Point, "SS", "AZ", "", lst1.Item(3), "", lst1.Item(4), "", lst1.Item(5), lst1.Item(2), "", "", "", "", "", "", lst1.Item(6)})
                                End Select
                        End Select
                    End While
                    reader.Close()
                End Using

            Case "GSI"  ' ADXM
                Dim Mode As String = ""
                Dim Meth As String = "SS"
                Dim Rang As String = "AR"
                Dim Sstn As String = ""
                Dim bsPtN As String = ""
                Dim Prism As String = ""
                Dim prdh As String = ""
                Dim prdv As String = ""
                Dim brg1 As String = ""
                Dim brg2 As String = ""
                Dim brg3 As String = ""
                Dim SZRefN As String = ""
                Dim SHRefN As String = ""
                Dim targHt As String = ""
                Dim RecText As String = ""
                Dim LineLen As Integer
                Dim RecBounds As New List(Of String)
                ' The whole file is read at once because the lines have to be regrouped into
                ' records before any of them can be parsed.
                Dim FileLines As List(Of String) = New List(Of String)(System.IO.File.ReadAllLines(FilNam))
                ' The word width is taken from the first line only: 24 characters when it starts
                ' with "*", otherwise 16. This width then applies to every record in the file.
                LineLen = IIf(FileLines(0).StartsWith("*"), 24, 16)
                For Each GSILine In FileLines
                    GSILine = GSILine.Replace("*", "")
                    ' Lines are regrouped into records. Because the "*" is removed first, a line
                    ' starting "*11" also counts, and each line starting with "11" closes the text
                    ' gathered so far and starts a new record. For example, the lines "11A", "21B"
                    ' and "11C" become the records "11A21B" and "11C".
                    If GSILine.StartsWith("11") Then
                        If SupExtStrings.IsValid(RecText) Then
                            RecBounds.Add(RecText)
                        End If
                        RecText = ""
                    End If
                    RecText &= GSILine
                Next
                ' The last record has no following "11" line to close it, so it is added here.
                If SupExtStrings.IsValid(RecText) Then RecBounds.Add(RecText)
                Dim lst As List(Of String)
                ' Traverse thru the Lines comprising a COMPLETE Record
                For Each mRec As String In RecBounds
                    ' Only these four values are reset for each record. The angles, distances,
                    ' SZRefN, SHRefN and bsPtN keep their previous record's value when a record
                    ' lacks the matching word.
                    targHt = ""
                    prdv = ""
                    prdh = ""
                    Prism = ""
                    ' The concatenated record is cut into fixed-width words of LineLen characters,
                    ' and each non-blank word is parsed on its own.
                    lst = SupExtStrings.SplitLength(mRec, LineLen, True)
                    For Each sRec As String In lst
                        ' Traverse the Lines comprising a SingleGSI Record
                        If SupExtStrings.IsValid(Trim(sRec)) Then
                            sRec = Trim(sRec)
                            ' The first two characters give the word index used by the Select
                            ' below. fld4 is the value from the eighth character onward with its
                            ' leading zeros stripped, so an all-zero value becomes empty.
                            Dim fld1 As String = sRec.Substring(0, 2)
                            Dim fld2 As String = sRec.Substring(2, 4)
                            Dim fld3 As String = sRec.Substring(4, 1)
                            Dim fld4 As String = sRec.Substring(7).TrimStart("0")
                            ' Valid is used to choose the "0.0000"/"0.000" defaults for words 21,
                            ' 87 and 88, and to skip comment words 71–79.
                            Dim Valid As Boolean = NotAllZero(fld4)
                            Select Case fld1
                                Case "11"                       ' Backsight
                                    bsPtN = fld4
                                    ' Sstn takes the backsight point from the record's "11" word.
                                    ' It is cleared after each emitted record, so every record
                                    ' sets it again from its own "11" word.
                                    If Sstn = "" Then Sstn = bsPtN
                                Case "21"                       ' setAngRef1Dn(Value) Dms/Dec Angle	Direction reading from station to reference sight.. 0.0 to 360.0 degrees
                                    Dim v21 As String = fld4.PadLeft(6, "0"c)
                                    ' The digits are padded to six, then the decimal point is
                                    ' placed before the last five, and only four of those are
                                    ' kept. For example, "12345" becomes "012345" and then
                                    ' "0.1234", and "1800000" becomes "18.0000".
                                    brg1 = IIf(Valid, Mid(v21, 1, Len(v21) - 5) & "." & Mid(v21, Len(v21) - 4, 4), "0.0000")
                                Case "22"                       ' setLine1Dist(Value) Decimal Length	Distance from station to reference mark (or hi/hr point). 0.0 to 99999.999999 feet
                                    Dim v22 As String = fld4.PadLeft(6, "0"c)
                                    ' This uses the same formatting as word 21 but without the
                                    ' Valid check; an empty fld4 pads to "000000" and gives
                                    ' "0.0000".
                                    brg2 = Mid(v22, 1, Len(v22) - 5) & "." & Mid(v22, Len(v22) - 4, 4)
                                Case "31"                       ' setAngRef2Dn(Value) Dms/Dec Angle	Vertical reading from ground to reference mark. 0.0 to 90.0 degrees
                                    Dim v31 As String = fld4.PadLeft(4, "0"c)
                                    ' The value is padded to four digits and gets three decimals:
                                    ' "12345" becomes "12.345" and "5" becomes "0.005".
                                    brg3 = Mid(v31, 1, Len(v31) - 3) & "." & Strings.Right(v31, 3)
                                ' A string range on the two-character index covers the comment
                                ' words. Each valid one is appended to prdh with a single space
                                ' between pieces.
                                Case "71" To "79"               ' Comments
                                    If Valid Then
                                        prdh &= IIf(prdh.Length > 0, " ", "") : prdh &= fld4
                                    End If

                                ' Words 81/84 and 82/85 use the same three-decimal layout as word
                                ' 31; they fill prdv and Prism respectively.
                                Case "81", "84"
                                    Dim v81 As String = fld4.PadLeft(4, "0"c)
                                    prdv = Mid(v81, 1, Len(v81) - 3) & "." & Strings.Right(v81, 3)
                                Case "82", "85"                 ' setPrismHt(Value) Decimal Length   Height of reflector from ground. 
                                    Dim v82 As String = fld4.PadLeft(4, "0"c)
                                    Prism = Mid(v82, 1, Len(v82) - 3) & "." & Strings.Right(v82, 3)

                                Case "83", "86"
                                    ' ATRDegrees
                                    If fld4.Length > 2 Then
                                        targHt = Mid(fld4, 1, Len(fld4) - 2) & "." & Strings.Right(fld4, 2)
                                    Else
                                        ' One or two digits are read as hundredths, e.g. "5"
                                        ' becomes "0.05".
                                        targHt = "0." & fld4.PadLeft(2, "0"c)
                                    End If
                                Case "87"                   ' setPPM(Value) Integer 	Part per million. 0 to 99999 ppm
                                    ' An empty value gives "0.00", an all-zero value gives
                                    ' "0.000", and otherwise three decimals are inserted as for
                                    ' word 31.
                                    If SupExtStrings.IsValid(fld4.Trim) Then
                                        Dim v87 As String = fld4.PadLeft(4, "0"c)
                                        SZRefN = IIf(Valid, Mid(v87, 1, Len(v87) - 3) & "." & Strings.Right(v87, 3), "0.000")
                                    Else
                                        SZRefN = "0.00"
                                    End If
                                Case "88"                   ' setTempF(Value) Decimal Length	Integer 	Degrees in ‘F. -60 to 199.9 ‘F
                                    Dim v88 As String = fld4.PadLeft(4, "0"c)
                                    ' The temperature word follows the same three-decimal rule and
                                    ' falls back to "0.000" when the value is all zeros.
                                    SHRefN = IIf(Valid, Mid(v88, 1, Len(v88) - 3) & "." & Strings.Right(v88, 3), "0.000")
                            End Select
                        End If
                    Next
                    ' A record is written only when it yielded a station from its "11" word.
                    ' Clearing Sstn afterwards stops a later record without an "11" word from
                    ' reusing it.
                    If SupExtStrings.IsValid(Sstn) Then
                        ' Mode is passed as an empty string, since nothing in this branch assigns
                        ' it.
                        AddRecord("T", Sstn, Meth, Rang, Mode, brg1, brg2, brg3, SHRefN, SZRefN, bsPtN, Prism, prdv, targHt, prdh)
                        Sstn = ""
                    End If
                Next


            Case "GTS7"
                Dim Point As String = ""
                Dim Meth As String = "SS"
                Dim Sstn_1 As String = ""
                Dim Sstn_2 As String = ""
                Dim SZRefN As String = ""
                Dim Prism As String = ""
                Dim prdh As String = ""
                Dim prdv As String = ""
                Dim brg1 As String = ""
                Dim brg2 As String = ""
                Dim dist As String = ""
                Dim SHRefN As String = ""
                Dim targHt As String = ""

                Dim spcPos As Short
                Dim cFld, pFld, Params() As String

                Meth = "SS"
                pFld = ""
                ' Legacy VB file number 1 is used for the reads below, and the Finally block
                ' closes it even when a line fails to parse.
                FileOpen(1, FilNam, OpenMode.Input)         '  Open the file for Input
                Try
                Do
                    Dim line As String = LineInput(1)
                    ' InStr gives the 1-based position of the first space, and everything before
                    ' it is the record code. For example, "BS 101,1.500" gives cFld "BS" and
                    ' Params {"101", "1.500"}. A line with no space yields an empty code that
                    ' matches no case.
                    spcPos = CShort(InStr(line, " "))               ' Get End Location of 1st Variable
                    cFld = Trim(Mid(line, 1, spcPos))               ' Mode Type
                    Params = Split(Trim(Mid(line, spcPos + 1, 1024)), ",")
                    Select Case UCase(cFld)
                        Case "BKB"
                            ' BKB sets the backsight point and its azimuth. Only a later SD line
                            ' consumes these values.
                            Sstn_1 = Params(0)    ' BackSight 
                            prdv = Params(1)      ' BackSight Azimuth

                        Case "BS"
                            ' BS, FS and SS lines only store the target and prism and set the
                            ' method; nothing is written until the SD line that follows.
                            Sstn_1 = Params(0)
                            Prism = Params(1)
                            Meth = "TR"

                        Case "FS"
                            Sstn_2 = Params(0)
                            Prism = Params(1)
                            targHt = Params(2)
                            Meth = "TR"

                        Case "HV"
                            prdv = Params(0)
                            prdh = Params(1)

                        Case "SD"
                            prdv = Params(0)
                            prdh = Params(1)
                            brg1 = Params(2)

                            ' SD writes a record only when the line just before it was BS, FS or
                            ' SS, as recorded in pFld. BS produces an azimuth ("AZ") row toward
                            ' Sstn_1, while FS and SS produce angle-right rows from backsight
                            ' Sstn_1 to target Sstn_2. After any other line, such as HV, the SD
                            ' values are stored but nothing is written.
                            If pFld = "BS" Then
                                AddRecord("T", Point, Meth, "AZ", "", prdv, prdh, brg1, dist, Prism, Sstn_1, "", "", "", targHt)
                            ElseIf pFld = "FS" Then
                                AddRecord("T", Point, Meth, "AR", Sstn_1, prdv, prdh, brg1, dist, Prism, Sstn_2, SHRefN, SZRefN, brg2, targHt)
                            ElseIf pFld = "SS" Then
                                AddRecord("T", Point, Meth, "AR", Sstn_1, prdv, prdh, brg1, dist, Prism, Sstn_2, SHRefN, SZRefN, brg2, targHt)
                            End If

                            ' Coordinates and target height are cleared after each SD line so they
                            ' are not carried into the next observation; the station, prism and
                            ' method are kept.
                            SHRefN = "" : SZRefN = "" : brg2 = "" : targHt = ""

                        Case "SS"
                            Sstn_2 = Params(0)
                            Prism = Params(1)
                            targHt = Params(2)
                            Meth = "SS"

                        Case "STN"
                            Sstn_2 = Params(0)
                            ' STN makes this station the occupied point for later observations.
                            ' Its instrument height is kept in dist, which is the value passed in
                            ' that position to AddRecord.
                            dist = Params(1)      ' Instrument Height
                            targHt = Params(2)
                            Point = Sstn_2

                        Case "XYZ"
                            SZRefN = Params(0)
                            SHRefN = Params(1)
                            brg2 = Params(2)
                            ' An XYZ line directly after STN writes a coordinate row ("SP") for
                            ' that station. In every case the coordinates are cleared afterwards.
                            If pFld = "STN" Then
                                AddRecord("T", "", "SP", "", "", "", "", "", "", "", Sstn_2, SHRefN, SZRefN, brg2, targHt)
                            End If
                            SHRefN = "" : SZRefN = "" : brg2 = "" : targHt = ""
                    End Select
                    ' The code of the current line is remembered so the next SD or XYZ line can
                    ' tell what preceded it.
                    pFld = cFld
                Loop Until EOF(1)
                Finally
                    FileClose(1)
                End Try

            Case "LUP" ' LUP Link File Spreadsheet Data        
                WrkGrd.Rows.Clear()

                ' Fields are read in strict byte order, so every field must be consumed, used or
                ' not, to keep the reader aligned. ReadChars counts characters, so the fixed
                ' widths match byte widths only for single-byte text.
                Using reader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    Dim fileName = New String(reader.ReadChars(10))
                    ' Read  Orig File Name
                    Dim FileVers = New String(reader.ReadChars(6))
                    ' Read File Format Version(06/30/00) 2.x, 3.0 or 3.02
                    If FileVers.Trim = "3.0" Then
                        ' The header layout is: point count, a 40-character name, 46 skipped
                        ' bytes, a count of 20-byte blocks, the start record number, and then a
                        ' count of 18-byte attribute entries.
                        Dim nPnts = reader.ReadInt16()
                        Dim sngName = New String(reader.ReadChars(40))
                        Dim startTraverse As Short
                        reader.ReadBytes(46)
                        Dim nDCs = reader.ReadInt16()

                        For i As Short = 0 To (nDCs - 1)
                            reader.ReadBytes(20)
                            ' 3.02 read wall height, -1000 ceiling, -2000 no line
                            ' -3000 floor
                        Next
                        startTraverse = reader.ReadInt16()  ' First Traverse Instruction Record
                        ' The attribute count is read once, as the loop bound, and its entries are
                        ' skipped.
                        For i As Integer = 0 To (reader.ReadInt16() - 1)   ' No of Atts
                            reader.ReadBytes(18)
                            ' 3.02 added 14 bytes to attribute definition (4 wall ht, 6 label pos)
                        Next
                        ' Each point record has the following layout: 8-char name, Int16 mode,
                        ' 8-char target, two Doubles, a Single, five Int16s, 8-char number, 1-char
                        ' flag, two 7-char fields, three Singles, and finally an Int16 length
                        ' followed by that many characters.
                        For j As Short = 1 To nPnts
                            Dim inptnam = New String(reader.ReadChars(8))
                            Dim mode = reader.ReadInt16
                            Dim dctarget = New String(reader.ReadChars(8))
                            Dim dist = reader.ReadDouble
                            ' redundant for 3.0 or 3.02
                            Dim dirct = reader.ReadDouble
                            Dim pzz = reader.ReadSingle
                            reader.ReadInt16()                          ' which dc emerges from ('.' if unlinked)
                            reader.ReadInt16()                          ' Instance number of attribute (3.0+)
                            reader.ReadInt16()                          ' x offset
                            reader.ReadInt16()                          ' y offset
                            reader.ReadInt16()                          ' z offset

                            ' version 2.2
                            Dim num = New String(reader.ReadChars(8))
                            Dim flg = New String(reader.ReadChars(1))
                            ' TIN file flags A F N R L B S ...
                            ' if flag=0, A,F,N,R,L are not displayed on profiles etc
                            ' ver 2.2
                            Dim endAzimuthOrAngle = New String(reader.ReadChars(7))
                            Dim endDisOrRise = New String(reader.ReadChars(7))
                            Dim sx = reader.ReadSingle
                            Dim sy = reader.ReadSingle
                            Dim sz = reader.ReadSingle
                            ' coords of traverse end
                            ' ver 3.0
                            Dim rlen = reader.ReadInt16
                            ' length of remainder of record
                            Dim rdata = New String(reader.ReadChars(rlen))
                            ' Only modes below 3 become rows: mode 1 is written as "TR" and every
                            ' other such mode as "SS".
                            If mode < 3 Then
                                Dim Point As String = inptnam.Trim
                                Dim Meth As String = IIf(mode = 1, "TR", "SS")
                                Dim HrzAng As String = ""
                                ' The one-letter flag selects the horizontal angle mode. For "B",
                                ' the first digit of the 7-character angle field selects a
                                ' quadrant and is then replaced by a space, so the field keeps its
                                ' 7-character width.
                                Select Case flg                                 ' Trav File Format
                                    Case "A" : HrzAng = "AZ"
                                    Case "F" : HrzAng = "AR"
                                    Case "N" : HrzAng = "AL"
                                    Case "R" : HrzAng = "DR"
                                    Case "L" : HrzAng = "DL"
                                    Case "B"
                                        Select Case endAzimuthOrAngle.Substring(0, 1)        ' Trav File Format
                                            Case "9" : HrzAng = "NE"
                                            Case "3" : HrzAng = "SE"
                                            Case "1" : HrzAng = "SW"
                                            Case "7" : HrzAng = "NW"
                                        End Select
                                        endAzimuthOrAngle = " " & endAzimuthOrAngle.Substring(1, 6)
                                End Select
                                Dim VrtAng As String = num.Trim()
                                ' The 7-character field becomes three characters, a point and four
                                ' characters. For example, "0451230" becomes "045.1230"; a "B"
                                ' field "9451230" gives quadrant "NE" and " 45.1230", which is
                                ' trimmed to "45.1230".
                                Dim AzRefNo As String = endAzimuthOrAngle.Substring(0, 3) & "." & endAzimuthOrAngle.Substring(3, 4)    ' Trav File Format
                                Dim length As String = endDisOrRise.Substring(0, 3) & "." & endDisOrRise.Substring(3, 4)    ' Trav File Format
                                ' The Single and Double values are turned into text with the
                                ' current culture's number format.
                                Dim ShRefNo As String = sx.ToString
                                Dim segHt As String = sy.ToString
                                Dim dgn As String = sz.ToString
                                Dim target As String = dctarget.Trim
                                Dim distStr As String = dist.ToString
                                Dim dirStr As String = dirct.ToString
                                Dim pzStr As String = pzz.ToString
                                Dim insHt As String = rdata.Trim

                                AddRecord("T", Point, Meth, HrzAng, VrtAng, AzRefNo.Trim, length.Trim, ShRefNo, segHt, dgn, target, distStr, dirStr, pzStr, insHt)
                            End If
                            ' no img buff for ver 3.02
                        Next
                    End If
                    reader.Close()
                End Using

            Case "PRJ" ' LoadTraverseFromTDC
                Dim Mode As String = ""
                Dim typ As String = ""
                Dim dtype As String
                Dim drno As String
                Dim Point As String = ""
                Dim lpn$ = ""
                Dim ctrint$ = ""
                Dim azRefNo$ = ""
                Dim sectRefN$ = ""
                Dim offDist$ = ""
                Dim dRefN$ = ""
                Dim insHt$ = ""
                Dim alignDes$ = ""
                Dim lic$ = ""
                Dim dis$ = ""
                Dim slp$ = ""
                Dim llen$ = ""
                Dim ig$ = ""
                ' The project file also uses legacy file number 1, and the Finally block closes it
                ' on every exit path.
                FileOpen(1, FilNam, OpenMode.Input) ' Open the Prj file for input
                Try
                Do
                    Dim line As String = LineInput(1).Trim
                    ' Each line holds a two-letter code and, from the fourth character on, its
                    ' value. For example, "PN 1001" gives the code "PN" and the value "1001".
                    dtype = UCase(Mid(line, 1, 2))
                    drno = Mid(line, 4) ' Get the dr number
                    Select Case dtype
                        ' An "AC" line first writes out the observation gathered since the
                        ' previous AC line and then starts a new one. An observation is therefore
                        ' written only when another AC line follows it.
                        Case "AC"
                            If SupExtStrings.IsValid(typ) Then
                                Select Case typ
                                    Case "OS", "SS", "BS"
                                        ' When lpn is "SP", only the point and its X/Y/Z values
                                        ' are written. Otherwise the full station row is written,
                                        ' using the values gathered since the previous AC line.
                                        If lpn = "SP" Then
                                            AddRecord("T", "", lpn, "", "", "", "", "", "", "", lic, dis, slp, llen, ig)
                                        Else
                                            AddRecord("T", Point, lpn, ctrint, azRefNo, sectRefN, offDist, dRefN, insHt, alignDes, lic, dis, slp, llen, ig)
                                        End If
                                        ' Coordinates and the PD value are cleared after each
                                        ' written observation, while station, angle and height
                                        ' values carry over to the next one.
                                        dis = "" : slp = "" : llen = "" : ig = ""
                                    Case "PR"
                                End Select
                            End If
                            Mode = drno
                            ' OS and BS observations are written as "SP" coordinate rows and SS as
                            ' side shots. Any other mode leaves lpn as it was, and a "PR" mode
                            ' writes nothing.
                            Select Case Mode
                                Case "OS" : lpn = "SP"
                                Case "BS" : lpn = "SP"
                                Case "SS" : lpn = "SS"
                            End Select
                            typ = Mode

                        Case "DS" : dRefN = drno
                        ' A horizontal angle always sets the angle mode to "AR".
                        Case "HZ" : sectRefN = drno : ctrint = "AR"
                        Case "IH" : insHt = drno
                        Case "PD" : ig = drno
                        Case "PN" ' point number
                            ' What a point number means depends on the current AC mode: for OS it
                            ' is also the occupied station, for BS it is also the azimuth
                            ' reference, and for SS it is only the target.
                            Select Case Mode
                                Case "OS" : lic = drno : Point = drno
                                Case "SS" : lic = drno
                                Case "BS" : azRefNo = drno : lic = drno
                            End Select
                        Case "SH" : alignDes = drno
                        Case "VT" : offDist = drno
                        ' The X, Y and Z values are stored in slp, dis and llen, which fill the
                        ' last coordinate columns of the written row.
                        Case "XC", "XX" : slp = drno
                        Case "YC", "YY" : dis = drno
                        Case "ZC", "ZZ" : llen = drno
                    End Select
                Loop Until EOF(1)
                Finally
                    FileClose(1)
                End Try

            Case "RW5"      ' Rich Data Format
                Dim i As Integer = 0

                ' Types lists the record codes whose fields are parsed. Types2 lists the field
                ' keys that CurLine tracks.
                Dim Types As New List(Of String)(New String() {"BK", "OC", "SP", "TR", "SS", "FD", "FR", "BD", "BR", "LS"})
                Dim Types2 As New List(Of String)(New String() {"OP", "PC", "AT", "BP", "HA", "VA", "SD", "HI", "HR", "PT", "NC", "EC", "EL", "DE"})
                Dim CurLine As New Dictionary(Of String, String)
                Dim RngPnts As New List(Of String)

                ' Add the Key Fields
                For Each field As String In Types2
                    ' Every key is added up front so the CurLine.Item lookups below never meet a
                    ' missing key.
                    CurLine.Add(field, "")
                Next

                Using reader As New StreamReader(FilNam, Encoding.Default)
                    While reader.Peek >= 0
                        Dim Line As String = reader.ReadLine.Trim
                        ' Blank lines are skipped. Every other line is split on commas, and its
                        ' first field is the record code.
                        If SupExtStrings.IsValid(Line) Then
                            Dim cols As List(Of String) = New List(Of String)(Line.Split(","))
                            Dim InList = Types.Contains(cols(0))
                            ' Fields are parsed for known record codes, and also for "--" note
                            ' lines that contain both an ",OP" and an ",FP" field.
                            If Types.Contains(cols(0)) Or (Line.StartsWith("--") AndAlso Line.Contains(",OP") AndAlso Line.Contains(",FP")) Then
                                For k = 1 To cols.Count - 1
                                    ' Each field starts with a two-character label followed by its
                                    ' data. For example, "PN101" gives "PN" and "101", and "N
                                    ' 5000.0" gives the label "N " with the space included.
                                    Dim lbl As String = cols(k).Substring(0, 2)
                                    Dim Data As String = cols(k).Substring(2)
                                    Select Case lbl
                                        Case "PN" : CurLine("PT") = Data
                                        Case "N " : CurLine("NC") = Data
                                        Case "E " : CurLine("EC") = Data
                                        ' A horizontal distance is stored as the slope distance,
                                        ' with the vertical angle forced to "90.0000".
                                        Case "HD" : CurLine("SD") = Data : CurLine("VA") = "90.0000"
                                        Case "FP" : CurLine("PT") = Data
                                        Case "AZ", "AL", "AR", "DL", "DR" : CurLine("AT") = lbl : CurLine("HA") = Data
                                        ' A bearing keeps its first and last letters as the angle
                                        ' type and the part between them as the angle. For
                                        ' example, "N45.3000E" gives "NE" and "45.3000".
                                        Case "BR" : CurLine("AT") = Data.Substring(0, 1) & Data.Substring(Data.Length - 1, 1) : CurLine("HA") = Data.Substring(1, Data.Length - 2)
                                        Case "ZE" : CurLine("VA") = Data
                                        ' Vertical values always carry a sign: "2.5" becomes
                                        ' "+2.5", while "-2.5" is kept as it is.
                                        Case "VA" : CurLine("VA") = IIf(Data.StartsWith("-"), Data, "+" & Data)
                                        Case "--" : CurLine("DE") = Data
                                        Case Else
                                            ' Other labels are stored only when they match a
                                            ' tracked key, such as OP, BP, HI or HR; unknown
                                            ' labels are ignored.
                                            If CurLine.ContainsKey(lbl) Then CurLine.Item(lbl) = Data
                                    End Select
                                Next
                            End If

                            ' Add the Current Line
                            Select Case cols.Item(0).Substring(0, 2)
                                ' Only the first two characters of the record code are matched. SP
                                ' lines add a coordinate row and record the point so that later
                                ' "--" notes for it are not added again.
                                Case "SP"
                                    WrkGrd.Rows.Add(New Object() {True, "", "SP", "", "", "", "", "", "", "", CurLine.Item("PT"), CurLine.Item("NC"), CurLine.Item("EC"), CurLine.Item("EL"), "", "", "", CurLine.Item("DE")})
                                    RngPnts.Add(CurLine.Item("PT"))

                                Case "TR", "SS"
                                    ' Traverse and side-shot lines add checked observation rows
                                    ' that keep the raw record code as their method.
                                    WrkGrd.Rows.Add(New Object() {True, CurLine.Item("OP"), cols(0), CurLine.Item("AT"), CurLine.Item("BP"), CurLine.Item("HA"), CurLine.Item("VA"), CurLine.Item("SD"), CurLine.Item("HI"), CurLine.Item("HR"), CurLine.Item("PT"), "", "", "", "", "", "", CurLine.Item("DE")})
                                    RngPnts.Add(CurLine.Item("PT"))

                                Case "BD", "FD", "BR", "FR"
                                    ' Backsight and foresight check records are added unchecked
                                    ' and painted light grey from column 1 onward. They are not
                                    ' recorded as seen points.
                                    i = WrkGrd.Rows.Add(New Object() {False, CurLine.Item("OP"), cols(0), CurLine.Item("AT"), CurLine.Item("BP"), CurLine.Item("HA"), CurLine.Item("VA"), CurLine.Item("SD"), CurLine.Item("HI"), CurLine.Item("HR"), CurLine.Item("PT"), "", "", "", "", "", "", CurLine.Item("DE")})
                                    For c = 1 To WrkGrd.ColumnCount - 1
                                        WrkGrd.Item(c, i).Style.ForeColor = Color.FromArgb(255, 192, 192, 192)
                                    Next
                                Case "--"
                                    Dim AddNewPoint As Boolean = False
                                    ' A "--" note carrying both OP and FP for a point not seen
                                    ' before is added as a checked observation row shown in red.
                                    ' Any other note becomes an unchecked row holding the line
                                    ' text, shown only while ShoCom is checked.
                                    If Line.Contains(",OP") AndAlso Line.Contains(",FP") AndAlso
                                    Not RngPnts.Contains(CurLine.Item("PT")) Then
                                        RngPnts.Add(CurLine.Item("PT"))
                                        AddNewPoint = True

                                    End If
                                    If AddNewPoint Then
                                        i = WrkGrd.Rows.Add(New Object() {True, CurLine.Item("OP"), cols(0).Replace("--", ""), CurLine.Item("AT"), CurLine.Item("BP"), CurLine.Item("HA"), CurLine.Item("VA"), CurLine.Item("SD"), CurLine.Item("HI"), CurLine.Item("HR"), CurLine.Item("PT"), "", "", "", "", "", "", CurLine.Item("DE")})
                                        For c = 1 To WrkGrd.ColumnCount - 1
                                            WrkGrd.Item(c, i).Style.ForeColor = Color.FromArgb(255, 255, 0, 0)
                                        Next
                                    Else
                                        i = WrkGrd.Rows.Add(New Object() {False, "", "--", "", "", "", "", "", "", "", "", "", "", "", "", "", "", Line.Replace("--", "")}) : WrkGrd.Rows(i).Visible = ShoCom.Checked
                                    End If
                            End Select

                            ' Clear out all the Properties not in the Fill-Down List
                            Dim OKey As New List(Of String)(New String() {"OP", "BP", "HI", "HR"})
                            ' After each line, every tracked field except OP, BP, HI and HR is
                            ' cleared. The occupied point, backsight and the two heights therefore
                            ' fill down into later rows until a line sets them again.
                            For Each field As String In Types2
                                If Not OKey.Contains(field) Then CurLine.Item(field) = ""
                            Next
                        End If
                    End While
                    reader.Close()
                End Using

            Case "SDR"          ' SDR File
                Dim BakPnt As String = ""
                Dim InsHgt As Double
                Dim TargHt As Double
                Dim chkLeica As String = ""
                Dim LeicaPnts As New List(Of String)
                Using reader As New StreamReader(FilNam, Encoding.Default)
                    Dim Line = reader.ReadLine.Trim
                    ' The first line must start with "00NMSDR"; its characters 5–9, such as
                    ' "SDR33", choose the column layout. Any other header leaves the grid empty.
                    If Line.StartsWith("00NMSDR") Then
                        chkLeica = Line.Substring(4, 5)
                        If chkLeica = "SDR22" Then

                            Do While reader.Peek >= 0
                                Line = reader.ReadLine.Trim
                                ' Records are identified by their first two characters and read at
                                ' fixed column offsets. The "02", "03" and "07" records set the
                                ' instrument height, target height and backsight, which later "09"
                                ' rows use.
                                Select Case Line.Substring(0, 2)
                                    Case "02" : InsHgt = SupExtStrings.ToDouble(Line.Substring(38, 10).Trim)
                                    Case "03" : TargHt = SupExtStrings.ToDouble(Line.Substring(4).Trim)
                                    Case "07" : BakPnt = Line.Substring(8, 4).Trim
                                    Case "08"
                                        Dim Pnt = Line.Substring(4, 4).Trim
                                        Dim CntrDist = SupExtStrings.ToDouble(Line.Substring(8, 10).Trim)
                                        Dim LRPNTDist = SupExtStrings.ToDouble(Line.Substring(18, 10).Trim)
                                        Dim Transit = SupExtStrings.ToDouble(Line.Substring(28, 10).Trim)
                                        Dim Descript = Line.Substring(38).Trim
                                        ' A point already in the seen list is skipped. The three
                                        ' values are written in a different order from the order
                                        ' they are read: LRPNTDist goes into column 11, CntrDist
                                        ' into 12 and Transit into 13.
                                        If LeicaPnts.Contains(Pnt) Then Continue Do
                                        WrkGrd.Rows.Add(New Object() {True, "", "SP", "", "", "", "", "", "", "", Pnt, LRPNTDist, CntrDist, Transit, "", "", "", Descript})
                                        LeicaPnts.Add(Pnt)

                                    Case "09"
                                        Dim Pnt = Line.Substring(4, 4).Trim
                                        ' Both angles are converted from decimal degrees with
                                        ' Dec2Dms. The value at offset 32 fills the
                                        ' horizontal-angle column and the one at 22 the
                                        ' vertical-angle column.
                                        Dim dea = SupGenConvert.Dec2Dms(SupExtStrings.ToDouble(Line.Substring(32, 10).Trim), 0)
                                        Dim dnn = SupGenConvert.Dec2Dms(SupExtStrings.ToDouble(Line.Substring(22, 10).Trim), 0)
                                        Dim Dam = SupExtStrings.ToDouble(Line.Substring(12, 10).Trim)
                                        Dim Descript = Line.Substring(42).Trim
                                        Dim LnRPts = Line.Substring(8, 4).Trim

                                        ' The target shares the seen list with the "08" points, so
                                        ' an observation to a point that already has a coordinate
                                        ' row, or that was observed earlier, is skipped.
                                        If LeicaPnts.Contains(LnRPts) = False Then
                                            WrkGrd.Rows.Add(New Object() {True, Pnt, "SS", "AR", BakPnt, dea, dnn, Dam, InsHgt, TargHt, LnRPts, "", "", "", "", "", "", Descript})
                                            LeicaPnts.Add(LnRPts)
                                        End If
                                End Select
                            Loop
                        ElseIf chkLeica = "SDR33" Then
                            ' This is the same record handling as above, but with 16-character
                            ' point and number fields at wider offsets.
                            Do While reader.Peek >= 0
                                Line = reader.ReadLine.Trim
                                Select Case Line.Substring(0, 2)
                                    Case "02" : InsHgt = SupExtStrings.ToDouble(Line.Substring(68, 16).Trim)
                                    Case "03" : TargHt = SupExtStrings.ToDouble(Line.Substring(4).Trim)
                                    Case "07" : BakPnt = Line.Substring(20, 16).Trim
                                    Case "08"
                                        Dim Pnt = Line.Substring(4, 16).Trim
                                        Dim CntrDist = SupExtStrings.ToDouble(Line.Substring(20, 16).Trim)
                                        Dim LRPNTDist = SupExtStrings.ToDouble(Line.Substring(36, 16).Trim)
                                        Dim Transit = SupExtStrings.ToDouble(Line.Substring(52, 16).Trim)
                                        Dim Descript = Line.Substring(68).Trim
                                        If LeicaPnts.Contains(Pnt) Then Continue Do
                                        WrkGrd.Rows.Add(New Object() {True, "", "SP", "", "", "", "", "", "", "", Pnt, LRPNTDist, CntrDist, Transit, "", "", "", Descript})
                                        LeicaPnts.Add(Pnt)
                                    Case "09"
                                        Dim Pnt = Line.Substring(4, 16).Trim
                                        Dim dea = SupGenConvert.Dec2Dms(SupExtStrings.ToDouble(Line.Substring(68, 16).Trim), 0)
                                        Dim dnn = SupGenConvert.Dec2Dms(SupExtStrings.ToDouble(Line.Substring(52, 16).Trim), 0)
                                        Dim Dam = SupExtStrings.ToDouble(Line.Substring(36, 16).Trim)
                                        Dim Descript = Line.Substring(84).Trim
                                        Dim LnRPts = Line.Substring(20, 16).Trim

                                        If LeicaPnts.Contains(LnRPts) = False Then
                                            WrkGrd.Rows.Add(New Object() {True, Pnt, "SS", "AR", BakPnt, dea, dnn, Dam, InsHgt, TargHt, LnRPts, "", "", "", "", "", "", Descript})
                                            LeicaPnts.Add(LnRPts)
                                        End If
                                End Select
                            Loop
                        End If
                    End If
                    reader.Close()
                End Using

        End Select

        ' The True argument appears only on this closing message, the one printed after parsing
        ' ends.
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Raw Data File ... Done.", True)

        ' Set the Col Widths
        For cnt As Short = 0 To WrkGrd.ColumnCount - 2
            ' Every column except the last sizes to its content, and the last one fills the
            ' remaining width; AutoResizeColumns then applies the widths once to the loaded rows.
            WrkGrd.Columns.Item(cnt).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Next
        WrkGrd.Columns.Item(WrkGrd.ColumnCount - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        WrkGrd.AutoResizeColumns()
        WrkGrd.ResumeLayout()
        WrkGrd.Enabled = True
        Me.Cursor = Cursors.Default
        ' DoEvents lets the re-enabled grid and the default cursor be painted right away.
        SupGenSystem.DoEvents()
    End Sub

End Class
