' Turns survey points into CAD linework and symbol blocks, driven by a grid of feature codes that
' can be loaded from and saved to a "¦"-delimited control file. Accept_Click reads points from a
' point group or a coordinate file. One of five coding methods then scans each point's description
' and fills a dictionary of line strings; each value holds a grid row index, a one-letter close
' class and a comma list of point names in which braces mark curve runs. A second pass turns each
' string into a polyline or spline, and a third places blocks at points whose codes carry a
' symbol, all inside one transaction. Every new entity is tagged with extended data under AppNam
' so a later run can erase it first, and dialog settings round-trip through the registry on load
' and close.
Imports System.IO
Imports System.Text
Imports BDB = Teigha.DatabaseServices
Imports BGE = Teigha.Geometry

Public Class PntAutoDraw
    ''' <summary>
    ''' Registered application name written as the first extended data item on each created entity,
    ''' and the same value the erase filter selects on, so output from earlier runs can be found
    ''' again.
    ''' </summary>
    Private AppNam As String = "DSMW_AUTODRAW"
    ''' <summary>
    ''' Registry key for all persisted dialog settings, also passed as the topic to the help call.
    ''' </summary>
    Private ObjKey As String = "PntDrwAut"
    ''' <summary>
    ''' Runs the whole job in one transaction that is committed only after lines, blocks and
    ''' extended data are written; when no points are found the Using block ends without Commit, so
    ''' nothing from this pass is kept.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Using DwgTrans As BDB.Transaction = ActDbs.TransactionManager.StartTransaction
            ' Model space is opened for write once here because every line, spline and block
            ' reference below is appended to it.
            Dim BlkTrec As BDB.BlockTableRecord = ModelSpace(ActDbs, BDB.OpenMode.ForWrite)
            Dim CurPnts As New List(Of SurveyPoint)
            ' The group option takes precedence; the file option also needs a valid path, and with
            ' neither the list stays empty and the user gets the "No Points Defined" message.
            If OptGrp.Checked Then
                CurPnts = GetGroup(GrpLst.Text)
            ElseIf OptFil.Checked And IsValid(SvyFil.Text) Then
                CurPnts = PntFileRead(SvyFil.Text)
            End If
            If CurPnts.Count > 0 Then
                Dim PntObj As SurveyPoint
                Dim NewIDs As New List(Of BDB.ObjectId)
                ' Shared output of every coding method: the key names one line string and the
                ' value is "row¦class¦points", where row is the grid row supplying type, layer,
                ' colour and linetype, class is one letter (C closes, B runs the building close,
                ' others stay open) and points is a comma list of point names with "{" opening and
                ' "}" ending a curve run.
                Dim NewLines As New Dictionary(Of String, String)
                Me.Cursor = Cursors.WaitCursor
                ' Lets the wait cursor repaint before the long processing loops begin.
                DoEvents()
                ' Scratch variables shared by several methods; the TGO branch depends on AftFlg
                ' still being False when it starts, which holds because only the FBK branch sets
                ' it.
                Dim TurArc, FstPla, SndPla As String
                Dim AftFlg, BefFlg As Boolean
                ' Counter used as a zero-padded key prefix, so each line string gets its own key
                ' even when one code produces several lines.
                Dim CntNum As Integer = 0
                Select Case PrcMth.Text
                    Case "CS Style Coding"
                        Dim PntLst As List(Of String)
                        ' First pass: any point whose description holds the token NE has its
                        ' elevation set to 0.0 before any line is built, so every line through it
                        ' sees the flattened value.
                        For FstPnt = 0 To CurPnts.Count - 1
                            If IsValid(CurPnts(FstPnt).RawDescription) Then
                                PntLst = New List(Of String)(CurPnts(FstPnt).RawDescription.Trim.ToUpper.Split(New Char() {" "c}))
                                If PntLst.Contains("NE") Then
                                    CurPnts(FstPnt).Elevation = 0.0
                                End If
                            End If
                        Next
                        ' The progress total equals the number of rows the loop below visits,
                        ' because the loop stops one short of the last grid row.
                        ProgressInit(ActEdt, "Evaluating:", WrkGrd.Rows.Count - 1)
                        ' Each toggled grid row becomes at most one line string; like the other
                        ' row loops here it skips the final grid row, the same row the save
                        ' routine leaves out.
                        For IdxOne = 0 To WrkGrd.Rows.Count - 2
                            If WrkGrd("ColTog", IdxOne).Value = True Then
                                FstPla = "N"
                                SndPla = ""
                                TurArc = ""
                                BefFlg = False
                                Dim DrwCod As String = WrkGrd("ColCod", IdxOne).Value.ToString.ToUpper
                                ' The class text, for example "OPEN", "CLOSE" or "BCLOSE", is
                                ' reduced to its first letter when the line is stored.
                                FstPla = WrkGrd("ColCls", IdxOne).Value.ToString.ToUpper
                                ' Key such as "00003¦FN": the counter keeps keys unique and the
                                ' code is kept for reading.
                                SndPla = CntNum.ToString("00000") & "¦" & DrwCod
                                ' Rows without a connect type collect no line here, although their
                                ' symbol column can still place blocks later.
                                If IsValid(WrkGrd("ColDrw", IdxOne).Value.ToString) Then
                                    ' Points are joined in list order, so the order of the group
                                    ' or file decides the drawing order.
                                    For FstPnt = 0 To CurPnts.Count - 1
                                        PntObj = CurPnts(FstPnt)
                                        If IsValid(PntObj.RawDescription) Then
                                            PntLst = New List(Of String)(PntObj.RawDescription.Trim.ToUpper.Split(New Char() {" "c}))
                                            If PntLst.Contains(DrwCod) Then
                                                Dim PntDes As String = PntObj.Point
                                                ' CLO or RECT on any member point changes the class
                                                ' of the whole line string, and it stays changed for
                                                ' the remaining points of that row.
                                                If PntLst.Contains("CLO") Then
                                                    FstPla = "C"
                                                ElseIf PntLst.Contains("RECT") Then
                                                    FstPla = "B"
                                                End If
                                                ' Worked case: points "1 PC", "2", "3 PT" build
                                                ' "{1,2,3}". A point carrying both PT and PC ends
                                                ' one curve and starts the next: TurArc gets ",5}"
                                                ' here, then the PC step below adds ",{5", giving
                                                ' "...,5},{5" so both curves share that point.
                                                If PntLst.Contains("PT") Then
                                                    If BefFlg Then
                                                        PntDes &= "}"
                                                        If PntLst.Contains("PC") Then
                                                            TurArc &= "," & PntDes
                                                            PntDes = PntDes.Replace("{", "").Replace("}", "")
                                                        End If
                                                        BefFlg = False
                                                    End If
                                                End If
                                                ' Opens a curve run only when none is open, so
                                                ' repeated PC tokens do not nest braces.
                                                If PntLst.Contains("PC") Then
                                                    If Not BefFlg Then
                                                        PntDes = "{" & PntDes
                                                        BefFlg = True
                                                    End If
                                                End If
                                                ' A comma goes in only after the first entry, so the
                                                ' list never starts with a separator.
                                                TurArc &= IIf(IsValid(TurArc), ",", "")
                                                TurArc &= PntDes
                                            End If
                                        End If
                                    Next
                                    If IsValid(TurArc) Then
                                        ' Stored value example: row 2, class "OPEN", points 1 to 3
                                        ' gives "2¦O¦1,2,3"; CntNum rises only when a line is
                                        ' stored, so keys stay consecutive.
                                        NewLines.Add(SndPla, IdxOne.ToString & "¦" & FstPla.Substring(0, 1) & "¦" & TurArc)
                                        CntNum += 1
                                    End If
                                End If
                            End If
                            ProgressBump(ActEdt)
                        Next
                        ProgressStop(ActEdt)
                    ' Descriptions take the form CODE.n.m with optional suffixes: each number
                    ' after the code names a separate line, so one point can join several lines,
                    ' and the suffix on the raw description steers curves and closing.
                    Case "EP Style Coding"
                        Dim CurPrm As String = ""
                        ' AdpLst holds line keys already finished by "+" or "!", DupLst collects
                        ' keys hit again after finishing, and NewLst records every key in creation
                        ' order for the report.
                        Dim AdpLst As New List(Of String)
                        Dim DupLst As New List(Of String)
                        Dim NewLst As New List(Of String)
                        For IdxOne = 0 To WrkGrd.Rows.Count - 2
                            If WrkGrd("ColTog", IdxOne).Value = True Then
                                If IsValid(WrkGrd("ColDrw", IdxOne).Value.ToString) Then
                                    ' Unlike the CS branch, the class is not upper-cased before
                                    ' its first letter is taken, so "Open", "Close" and "BClose"
                                    ' give O, C and B.
                                    FstPla = WrkGrd("ColCls", IdxOne).Value.ToString.Substring(0, 1)
                                    ' Dots are removed from the grid code so it can be compared
                                    ' with the first dot-separated part of a description.
                                    Dim DrwCod = WrkGrd("ColCod", IdxOne).Value.ToString.ToUpper.Replace(".", "")
                                    For Each PntObj In CurPnts
                                        Dim PntDes As String = PntObj.RawDescription
                                        If IsValid(PntDes) Then
                                            ' The suffix characters are stripped before splitting,
                                            ' but the checks below still read them from the
                                            ' unmodified RawDescription.
                                            PntDes = RemoveChars(PntDes, "+-!/")
                                            Dim DesLst = New List(Of String)(PntDes.ToUpper.Split(New Char() {"."c}))
                                            ' Needs at least one line number after the code; a
                                            ' bare code such as "FN" joins no line in this method.
                                            If DesLst(0).Equals(DrwCod.ToUpper) AndAlso DesLst.Count > 1 Then
                                                For FstStr = 1 To DesLst.Count - 1
                                                    ' Each line-number part is cleaned with
                                                    ' StripNonNumber, so parts that differ only in
                                                    ' non-numeric characters map to the same line key.
                                                    DesLst.Item(FstStr) = StripNonNumber(DesLst.Item(FstStr), True)
                                                Next
                                                For SndStr = 1 To DesLst.Count - 1
                                                    ' Example: "FN.1.2" yields keys "FN-1" and "FN-2",
                                                    ' so the point is appended to both lines.
                                                    Dim CurKey As String = DrwCod & "-" & DesLst(SndStr)
                                                    If Not AdpLst.Contains(CurKey) Then
                                                        Dim ObjLoc As String = PntObj.Point.ToString
                                                        ' A new key starts as "row¦class¦" with an empty
                                                        ' point list, which is why the separator check below
                                                        ' looks for a trailing "¦".
                                                        If Not NewLines.ContainsKey(CurKey) Then
                                                            NewLines.Add(CurKey, IdxOne.ToString & "¦" & FstPla & "¦")
                                                            NewLst.Add(CurKey)
                                                        End If
                                                        If Not NewLines(CurKey).EndsWith("¦") Then NewLines(CurKey) &= ","
                                                        NewLines(CurKey) &= ObjLoc
                                                        ' BefFlg and CurPrm carry across lines and rows, so
                                                        ' the closing brace goes onto whichever line the
                                                        ' next processed point joins.
                                                        If BefFlg Then NewLines(CurKey) &= "}" : BefFlg = False
                                                        ' A "-" point makes the previous point, this point
                                                        ' and the next point a curve. Trace for 10, 11-, 12:
                                                        ' "{10,11" after the insert, then "{10,11,12}" once
                                                        ' 12 adds the closing brace. If the previous point
                                                        ' has just closed a curve (line ends "},P"), the
                                                        ' previous point is repeated as the new opening,
                                                        ' giving "...,12},{12,13".
                                                        If PntObj.RawDescription.EndsWith("-") Then
                                                            If NewLines(CurKey).EndsWith("}," & ObjLoc) Then
                                                                NewLines(CurKey) = NewLines(CurKey).Substring(0, NewLines(CurKey).Length - ObjLoc.Length) & "{" & CurPrm & "," & ObjLoc
                                                            Else
                                                                Dim PrvStr As String = NewLines(CurKey)
                                                                ' Finds the last place the previous point starts a
                                                                ' list entry, after either a comma or the field
                                                                ' separator, and inserts "{" in front of it; if
                                                                ' neither is found no brace is added.
                                                                Dim PrvPos As Integer = Math.Max(PrvStr.LastIndexOf("," & CurPrm & ","), PrvStr.LastIndexOf("¦" & CurPrm & ","))
                                                                If PrvPos > -1 Then NewLines(CurKey) = PrvStr.Insert(PrvPos + 1, "{")
                                                            End If
                                                            BefFlg = True
                                                        End If
                                                        ' "+" rewrites the class field to C so the line is
                                                        ' drawn closed, and both "+" and "!" finish the
                                                        ' line, so later points naming it are reported as
                                                        ' duplicates.
                                                        If PntObj.RawDescription.EndsWith("+") Then
                                                            NewLines(CurKey) = NewLines(CurKey).Replace("¦" & FstPla & "¦", "¦C¦")
                                                            CheckAdd(AdpLst, CurKey)
                                                        ElseIf PntObj.RawDescription.EndsWith("!") Then
                                                            CheckAdd(AdpLst, CurKey)
                                                        End If
                                                        ' Remembers this point as the previous one for the
                                                        ' next "-" suffix, whichever line that suffix
                                                        ' belongs to.
                                                        CurPrm = ObjLoc
                                                    Else
                                                        CheckAdd(DupLst, CurKey)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                        ' The used and duplicate key lists are echoed to the command line only
                        ' when duplicates exist, sorted for easier reading.
                        If DupLst.Count > 0 Then
                            NewLst.Sort()
                            DupLst.Sort()
                            EchoString(ActEdt, vbCrLf & "DS> Used: " & Joined(NewLst, ", "), True)
                            EchoString(ActEdt, vbCrLf & "DS> Dups: " & Joined(DupLst, ", "), True)
                        End If
                    Case "FBK Style Coding"
                        'New format:
                        '12, CU:1, S, @T, @P, G
                        '13, CU:2, S, @T, @P, G
                        '16, CU:3, S, @T, @P, G
                        '18, C3:W3:23 @Z1:620.1172, S, @C1:4G @T, @P, G
                        '20, C3:W3:23 @Z1:630.1172, S, @C1:4G @T, @P, G
                        '22, MCS, S, @C1:4G @T, @P, MCE, S, @C1:4G @T, @P
                        'Convert to this:
                        '12, S, CU:1;
                        '13, S, CU:2;
                        '16, S, CU:3;
                        '18, S, C3:W3:23 @Z1:620.1172;
                        '20, S, C3:W3:23 @Z1:630.1172;
                        '22, S, CU:1 @ C1:4G @T, P; S, CU:1 @ C1:4G @T, P;
                        Dim PntLst As List(Of String)
                        ' CurPrm stores the last extended line value and CurKey names the line the
                        ' next "C" token will close; both carry from point to point.
                        Dim CurPrm As String = ""
                        Dim CurKey As String = ""
                        Dim CntPnt As Integer = 0
                        Dim LinMax As Integer = 0
                        ' Class letter of the last toggled row scanned; the "C" handling below
                        ' replaces this letter with C.
                        Dim CodCls As String = "O"
                        AftFlg = False
                        For PntIdx = 0 To CurPnts.Count - 1
                            PntObj = CurPnts(PntIdx)
                            If IsValid(PntObj.RawDescription) Then
                                ' Double spaces are collapsed once before splitting, so a run of
                                ' three or more spaces still leaves empty tokens.
                                PntLst = New List(Of String)(PntObj.RawDescription.Replace("  ", " ").Split(New Char() {" "c}))
                                ' C3 starts a three-point curve: the next three matched points are
                                ' wrapped as "{a,b,c}".
                                If PntLst.Contains("C3") Then
                                    AftFlg = True : CntPnt = 1 : LinMax = 3
                                ElseIf PntLst.Contains("MCS") Then
                                    AftFlg = True : CntPnt = 1
                                    ' MCS starts a curve whose length runs from this point to the
                                    ' first point at or after it carrying MCE, inclusive; MCS at
                                    ' index 5 and MCE at index 8 gives LinMax 4. If no MCE
                                    ' follows, LinMax keeps its previous value.
                                    For MceIdx = PntIdx To CurPnts.Count - 1
                                        If New List(Of String)(CurPnts(MceIdx).RawDescription.Split(New Char() {" "c})).Contains("MCE") Then
                                            LinMax = (MceIdx - PntIdx) + 1
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Each token of the point is tested against the toggled rows in
                                ' grid order, and a point joins only the first token that matches
                                ' for each row.
                                For IdxTwo = 0 To WrkGrd.Rows.Count - 2
                                    If WrkGrd("ColTog", IdxTwo).Value = True Then
                                        CodCls = WrkGrd("ColCls", IdxTwo).Value.ToString.Substring(0, 1)
                                        Dim DrwCod As String = WrkGrd("ColCod", IdxTwo).Value.ToString.ToUpper
                                        If IsValid(WrkGrd("ColDrw", IdxTwo).Value.ToString.ToUpper) Then
                                            For Each DrwPnt In PntLst
                                                ' Like treats the grid code as a pattern, and the
                                                ' token itself becomes the dictionary key, so a code
                                                ' such as "CU*" keeps "CU:1" and "CU:2" as separate
                                                ' lines.
                                                If DrwPnt Like DrwCod Then
                                                    Dim PntDes As String = PntObj.Point
                                                    ' Counting trace with LinMax 3: the first match adds
                                                    ' "{" and sets CntPnt to 2, the second raises it to
                                                    ' 3, and the third equals LinMax, adds "}" and
                                                    ' clears AftFlg.
                                                    If AftFlg Then
                                                        If CntPnt = 1 Then
                                                            PntDes = "{" & PntDes
                                                            CntPnt += 1
                                                        ElseIf CntPnt = LinMax Then
                                                            PntDes &= "}"
                                                            AftFlg = False
                                                        Else
                                                            CntPnt += 1
                                                        End If
                                                    End If
                                                    ' An existing line is extended with ","; otherwise a
                                                    ' new "row¦class¦point" entry starts under the
                                                    ' token.
                                                    If NewLines.ContainsKey(DrwPnt) Then
                                                        CurPrm = NewLines(DrwPnt) & "," & PntDes
                                                        NewLines(DrwPnt) = CurPrm
                                                        CurKey = DrwPnt
                                                    Else
                                                        CurKey = DrwPnt
                                                        NewLines.Add(DrwPnt, IdxTwo.ToString & "¦" & CodCls & "¦" & PntDes)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                ' A C token re-flags the most recently extended line as closed by
                                ' swapping its class field for C; the entry is removed and added
                                ' again with the new value.
                                If PntLst.Contains("C") AndAlso IsValid(CurKey) Then
                                    Dim LinStr As String = NewLines(CurKey)
                                    NewLines.Remove(CurKey)
                                    CurPrm = LinStr.Replace("¦" & CodCls & "¦", "¦C¦")
                                    NewLines.Add(CurKey, CurPrm)
                                End If
                            End If
                        Next
                    ' Simplest method: every point whose description contains the row's code is
                    ' joined in list order, with no curves or closing beyond the row's own class.
                    Case "Generic Connect"
                        Dim PntLst As List(Of String)
                        For IdxOne = 0 To WrkGrd.Rows.Count - 2
                            If WrkGrd("ColTog", IdxOne).Value = True Then
                                FstPla = ""
                                SndPla = ""
                                TurArc = ""
                                Dim DrwCod As String = WrkGrd("ColCod", IdxOne).Value.ToString.ToUpper
                                FstPla = WrkGrd("ColCls", IdxOne).Value.ToString.ToUpper
                                SndPla = CntNum.ToString("00000") & "¦" & DrwCod
                                If IsValid(WrkGrd("ColDrw", IdxOne).Value.ToString) Then
                                    For FstPnt = 0 To CurPnts.Count - 1
                                        PntObj = CurPnts(FstPnt)
                                        If IsValid(PntObj.RawDescription) Then
                                            PntLst = New List(Of String)(PntObj.RawDescription.Trim.ToUpper.Split(New Char() {" "c}))
                                            If PntLst.Contains(DrwCod) Then
                                                Dim PntDes As String = PntObj.Point
                                                TurArc &= IIf(IsValid(TurArc), ",", "")
                                                TurArc &= PntDes
                                            End If
                                        End If
                                    Next
                                    If IsValid(TurArc) Then
                                        NewLines.Add(SndPla, IdxOne.ToString & "¦" & FstPla.Substring(0, 1) & "¦" & TurArc)
                                        CntNum += 1
                                    End If
                                End If
                            End If
                        Next
                    Case "SDMS Figure Code"
                        ' This method needs the coordinate file path even when points come from a
                        ' group, because the file is read a second time for FE and PL records.
                        If IsValid(SvyFil.Text) Then
                            Dim CurDrw As String = ""
                            Points.Add(CurPnts, True, "")
                            Dim CurGrp As New Dictionary(Of String, String)
                            ' Points whose extended fields carry FE take that value as their
                            ' description, and points with a non-empty FG value are grouped into
                            ' that feature's point list in point order.
                            For Each CurPnt As SurveyPoint In CurPnts
                                Dim PntExt As Dictionary(Of String, String) = CurPnt.Extended
                                If PntExt IsNot Nothing Then
                                    If PntExt.Count > 0 Then
                                        If PntExt.ContainsKey("FE") Then CurPnt.RawDescription = PntExt("FE")
                                        If PntExt.ContainsKey("FG") Then
                                            CurDrw = PntExt("FG")
                                            If IsValid(CurDrw) Then
                                                If Not CurGrp.ContainsKey(CurDrw) Then
                                                    CurGrp.Add(CurDrw, CurPnt.Point)
                                                Else
                                                    CurGrp(CurDrw) &= "," & CurPnt.Point
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Second read of the file: an "FE:" line sets the current feature, and
                            ' each following "PL:" line adds its point range, expanded by
                            ' RangeList and joined with commas, to that feature.
                            Using File As New StreamReader(SvyFil.Text, Encoding.Default)
                                Dim FileStr As String
                                Do While File.Peek >= 0
                                    FileStr = File.ReadLine.Trim
                                    If FileStr.StartsWith("FE:") Then
                                        CurDrw = FileStr.Substring(3)
                                    ElseIf FileStr.StartsWith("PL:") Then
                                        FileStr = FileStr.Substring(3)
                                        Dim PntLst As String = Join(RangeList(FileStr).ToArray, ",")
                                        If Not CurGrp.ContainsKey(CurDrw) Then
                                            CurGrp.Add(CurDrw, PntLst)
                                        Else
                                            CurGrp(CurDrw) &= "," & PntLst
                                        End If
                                    End If
                                Loop
                                File.Close()
                            End Using
                            ' Each feature becomes one line string under its own name; a feature
                            ' with no matching grid code gets a new grid row added for it.
                            For Each FeaKey In CurGrp
                                Dim RowIdx As Integer = -1
                                For ThrIdx = 0 To WrkGrd.RowCount - 1
                                    If WrkGrd("ColCod", ThrIdx).Value = FeaKey.Key Then RowIdx = ThrIdx : Exit For
                                Next
                                ' New rows default to open and pick 2DPoly when IsFlat judges the
                                ' feature's point elevations flat, otherwise 3DPoly; names not
                                ' found in the point list add no elevation.
                                If RowIdx = -1 Then
                                    Dim OrdElv As List(Of Double) = New List(Of Double)
                                    For Each PntTst As String In RangeList(FeaKey.Value)
                                        Dim PntIdx As Integer = PointList.IndexOf(CurPnts, PntTst)
                                        If PntIdx > -1 Then
                                            Dim PntChk As SurveyPoint = CurPnts(PntIdx)
                                            OrdElv.Add(PntChk.Location.Z)
                                        End If
                                    Next
                                    ' The values follow the column order toggle, code, symbol,
                                    ' scale, connect, close, the Y/N column 6, layer, colour,
                                    ' linetype, description.
                                    RowIdx = WrkGrd.Rows.Add(True, FeaKey.Key, "", "", "", "Open", False, "", "", "", "")
                                    WrkGrd.Item("ColDrw", RowIdx).Value = IIf(IsFlat(OrdElv), "2DPoly", "3DPoly")
                                End If
                                ' The class is always O here, so features from this method are
                                ' drawn open.
                                NewLines.Add(FeaKey.Key, RowIdx & "¦" & "O" & "¦" & FeaKey.Value)
                                CntNum += 1
                            Next
                        Else
                            MsgBox("Data File Not Found", MsgBoxStyle.Exclamation, Text)
                        End If
                    ' A line opens on an S token and stays open across points until C, CR, F, a
                    ' new S directly after the code, or the end of the row's points; SC, FC and
                    ' JTP shape the point list while it is open.
                    Case "TGO Style Coding"
                        Dim PntLst As List(Of String)
                        ' TrvFlg tracks an open curve brace, FstStr holds the key of the open
                        ' line, and SndStr the current point name.
                        Dim TrvFlg As Boolean = False
                        Dim FstStr As String = ""
                        Dim SndStr As String = ""
                        For IdxOne = 0 To WrkGrd.Rows.Count - 2
                            If WrkGrd("ColTog", IdxOne).Value = True Then
                                Dim CodStr As String = WrkGrd("ColCod", IdxOne).Value.ToString.ToUpper
                                SndPla = WrkGrd("ColCls", IdxOne).Value.ToString.ToUpper
                                If IsValid(WrkGrd("ColDrw", IdxOne).Value.ToString) Then
                                    For FstPnt = 0 To CurPnts.Count - 1
                                        PntObj = CurPnts(FstPnt)
                                        If IsValid(PntObj.RawDescription) Then
                                            PntLst = New List(Of String)(PntObj.RawDescription.Trim.ToUpper.Split(New Char() {" "c}))
                                            If PntLst.Contains(CodStr) Then
                                                ' An S right after the code while a line is open
                                                ' ends that line first, closing any open curve, and
                                                ' the next step starts a fresh line at this point.
                                                If AftFlg And PntLst.Contains("S") AndAlso (PntLst.IndexOf("S") = PntLst.IndexOf(CodStr) + 1) Then
                                                    AftFlg = False : If TrvFlg And Not TurArc.EndsWith("}") Then TurArc &= "}"
                                                    If IsValid(TurArc) Then NewLines.Add(FstStr, IdxOne.ToString & "¦" & SndPla.Substring(0, 1) & "¦" & TurArc)
                                                End If
                                                ' Starting a line takes a new counter key and clears
                                                ' the point list and curve flag.
                                                If Not AftFlg And PntLst.Contains("S") Then
                                                    FstStr = CntNum.ToString("00000") & "¦" & CodStr
                                                    TurArc = "" : TrvFlg = False : AftFlg = True : CntNum += 1
                                                End If
                                                If AftFlg Then
                                                    SndStr = PntObj.Point
                                                    ' JTP replaces the whole point list with the token
                                                    ' that follows it, so the line restarts from that
                                                    ' named point.
                                                    If PntLst.Contains("JTP") Then TurArc = PntLst(PntLst.IndexOf("JTP") + 1)
                                                    ' SC within two tokens after the code opens a curve;
                                                    ' if a curve is already open, or this point also has
                                                    ' FC, the current point is first added with a
                                                    ' closing brace, so consecutive curves share it, for
                                                    ' example "{3,4,5},{5".
                                                    If PntLst.Contains("SC") AndAlso (PntLst.IndexOf("SC") - PntLst.IndexOf(CodStr) <= 2) Then
                                                        If TrvFlg Or PntLst.Contains("FC") Then TurArc &= "," & SndStr & "}"
                                                        TurArc &= IIf(IsValid(TurArc), ",", "") & "{" : TrvFlg = True
                                                    End If
                                                    ' Skips the comma when the list is empty or already
                                                    ' ends with a separator or an opening brace.
                                                    If Not (TurArc.EndsWith("¦") OrElse TurArc.EndsWith(",") OrElse TurArc.EndsWith("{")) Then
                                                        TurArc &= IIf(IsValid(TurArc), ",", "")
                                                    End If
                                                    TurArc &= SndStr
                                                    ' Trace for E1 S, E1, E1 SC, E1, E1 FC, E1 F: "1",
                                                    ' "1,2", "1,2,{3", "1,2,{3,4", "1,2,{3,4,5}", then
                                                    ' "1,2,{3,4,5},6" is stored by F with the row's
                                                    ' class.
                                                    If PntLst.Contains("FC") Then TurArc &= "}" : TrvFlg = False
                                                    ' C stores the line as closed and CR as class B;
                                                    ' both end the open line.
                                                    If PntLst.Contains("C") Then
                                                        If IsValid(TurArc) Then NewLines.Add(FstStr, IdxOne & "¦" & "C" & "¦" & TurArc)
                                                        AftFlg = False
                                                    End If
                                                    If PntLst.Contains("CR") Then
                                                        If IsValid(TurArc) Then NewLines.Add(FstStr, IdxOne & "¦" & "B" & "¦" & TurArc)
                                                        AftFlg = False
                                                    End If
                                                    ' F directly after the code ends the line with the
                                                    ' row's own class, closing any open curve brace
                                                    ' first.
                                                    If PntLst.Contains("F") AndAlso (PntLst.IndexOf("F") = PntLst.IndexOf(CodStr) + 1) Then
                                                        If TrvFlg And Not TurArc.EndsWith("}") Then TurArc &= "}"
                                                        If IsValid(TurArc) Then NewLines.Add(FstStr, IdxOne & "¦" & SndPla.Substring(0, 1) & "¦" & TurArc)
                                                        AftFlg = False
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                ' A line still open when the row's points run out is stored with
                                ' the row's class, and AftFlg is cleared so the next row starts
                                ' clean.
                                If AftFlg Then
                                    If TrvFlg And Not TurArc.EndsWith("}") Then TurArc &= "}"
                                    If IsValid(TurArc) Then NewLines.Add(FstStr, IdxOne & "¦" & SndPla.Substring(0, 1) & "¦" & TurArc)
                                End If
                                AftFlg = False
                            End If
                        Next
                End Select
                ' Erases every entity carrying this dialog's extended data before drawing, so a
                ' rerun replaces earlier output; it runs before the new entities are created and
                ' tagged, so they are not selected.
                If DelOld.Checked Then
                    Dim TypFilALV As New List(Of BDB.TypedValue)
                    TypFilALV.Add(New BDB.TypedValue(1001, AppNam))
                    Dim SSPrompt As New Bricscad.EditorInput.SelectionFilter(TypFilALV.ToArray)
                    Dim SSPromptResult = ActEdt.SelectAll(SSPrompt)
                    If SSPromptResult.Value IsNot Nothing Then
                        ObjectErase(ActDbs, New List(Of BDB.ObjectId)(SSPromptResult.Value.GetObjectIds))
                    End If
                End If
                ' MidOrd feeds the arc point generation used for the 3DPolyArc type.
                Dim LstDblMid As Double = ToDouble(MidOrd.Text)
                For Each NewLine In NewLines
                    Dim TurFld As String = NewLine.Value
                    ' Splits a stored value into row index, class letter and point list.
                    Dim NewFld As New List(Of String)(TurFld.Split(New Char() {"¦"c}))
                    Dim NewKey As String = DateTimeKey(Nothing)
                    ' The row index is converted from text, so grid type, flat flag, layer, colour
                    ' and linetype all come from the row that built the line.
                    Dim NewInt As Integer = NewFld(0)
                    Dim NewTyp As String = WrkGrd("ColDrw", NewInt).Value.ToString.ToUpper
                    ' Flattening applies when Flat All is checked or the row's own flat cell is
                    ' ticked.
                    Dim NewFlt As String = IIf(FltAll.Checked, "Y", IIf(WrkGrd("ColFlt", NewInt).Value = True, "Y", "N"))
                    Dim NewLay As String = WrkGrd("ColLay", NewInt).Value
                    Dim NewCol As String = WrkGrd("ColCol", NewInt).Value
                    Dim NewLtp As String = WrkGrd("ColLtp", NewInt).Value
                    Dim NewCls As Boolean = IIf(NewFld(1) = "C", True, False)
                    Dim NewPnt As List(Of String) = New List(Of String)(NewFld(2).Split(New Char() {","c}))
                    If NewPnt.Count > 0 Then
                        Dim PntLst As New List(Of BGE.Point3d)
                        Dim PntFac As New List(Of Double)
                        Dim ArcLst As New List(Of BGE.Point3d)
                        ' Without any brace the points become straight vertices with zero bulge;
                        ' any stray "}" is stripped before lookup.
                        If Not TurFld.Contains("{") Then
                            For Each NewPnt1 In NewPnt
                                NewPnt1 = NewPnt1.Replace("{", "").Replace("}", "")
                                PntLst.Add(PointList.LocationOf(CurPnts, NewPnt1))
                                PntFac.Add(0.0)
                            Next
                        Else
                            ' RemLst holds brace-free names at the same indexes as NewPnt, so a
                            ' curve found by braces in NewPnt is looked up by name in RemLst.
                            Dim RemLst As New List(Of String)(NewPnt.Count)
                            For Each NewPnt1 In NewPnt
                                RemLst.Add(NewPnt1.Replace("{", "").Replace("}", ""))
                            Next
                            ' Worked case: "1,{2,3,4},5" gives entries "1", "{2", "3", "4}", "5";
                            ' at index 1 the closing entry is index 3, so a three-point arc is
                            ' built through 2, 3 and 4 and the index jumps past 4 to 5.
                            For IdxOne = 0 To NewPnt.Count - 1
                                If NewPnt(IdxOne).StartsWith("{") Then
                                    Dim ArcSta As Integer = IdxOne
                                    Dim ArcEnd As Integer = 0
                                    For FstRmv = IdxOne + 1 To NewPnt.Count - 1
                                        If NewPnt(FstRmv).EndsWith("}") Then
                                            ArcEnd = FstRmv
                                            Exit For
                                        End If
                                    Next
                                    ' When no closing entry follows an opening one, nothing is
                                    ' added for that opening entry.
                                    If ArcEnd > 0 Then
                                        Dim ArcCnt As Integer = ArcEnd - ArcSta + 1
                                        ' Curves need at least three points; a two-point run is
                                        ' reported to the command line instead of being drawn.
                                        If ArcCnt > 2 Then
                                            Dim ArcGeo As New BGE.CircularArc3d
                                            Select Case NewLine.Key
                                                Case Else
                                                    ' Exactly three points define an arc through all
                                                    ' three; longer runs are fitted with SetWeighted
                                                    ' using equal weights of 1.0.
                                                    If ArcCnt = 3 Then
                                                        Dim Pnt1 As BGE.Point3d = PointList.LocationOf(CurPnts, RemLst(ArcSta + 0))
                                                        Dim Pnt2 As BGE.Point3d = PointList.LocationOf(CurPnts, RemLst(ArcSta + 1))
                                                        Dim Pnt3 As BGE.Point3d = PointList.LocationOf(CurPnts, RemLst(ArcSta + 2))
                                                        ArcGeo = New BGE.CircularArc3d(Pnt1, Pnt2, Pnt3)
                                                    Else 'Points Weighted
                                                        Dim ArcPnt As List(Of BGE.Point3d) = New List(Of BGE.Point3d)
                                                        Dim ArcFac As List(Of Double) = New List(Of Double)
                                                        For IdxArc = 0 To ArcCnt - 1
                                                            Dim CurArc As String = RemLst(ArcSta + IdxArc)
                                                            ArcPnt.Add(PointList.LocationOf(CurPnts, CurArc))
                                                            ArcFac.Add(1.0)
                                                        Next
                                                        ArcGeo.SetWeighted(ArcPnt, ArcFac)
                                                    End If
                                            End Select
                                            ' If the arc starts on the last vertex already listed,
                                            ' for example the shared point between two curves,
                                            ' that vertex takes the bulge instead of being added
                                            ' again.
                                            If Not PntLst.EndsWith(ArcGeo.StartPoint) Then
                                                PntLst.Add(ArcGeo.StartPoint)
                                                PntFac.Add(ArcGeo.BulgeFactor)
                                            Else
                                                PntFac(PntFac.Count - 1) = ArcGeo.BulgeFactor
                                            End If
                                            ' The bulge sits on the start vertex and applies to
                                            ' the segment to the end vertex, which gets 0.0 so the
                                            ' following segment is straight.
                                            PntLst.Add(ArcGeo.EndPoint)
                                            PntFac.Add(0.0)
                                            If Not ArcLst.EndsWith(ArcGeo.StartPoint) Then
                                                ArcLst.Add(ArcGeo.StartPoint)
                                            End If
                                            ' ArcLst keeps a densified copy of the path, with
                                            ' points generated along each arc using the MidOrd
                                            ' value, for the 3DPolyArc type.
                                            ArcLst.AddRange(ArcGeo.Points(LstDblMid))
                                            ArcLst.Add(ArcGeo.EndPoint)
                                            ArcGeo.Dispose()
                                            ' Moves the loop index to the arc's last entry; the
                                            ' loop's own step then lands on the entry after the
                                            ' curve.
                                            IdxOne += (ArcCnt - 1)
                                        Else
                                            EchoString(ActEdt, "Curve failure in the following line string:", True)
                                            EchoString(ActEdt, NewLine.Value, True)
                                        End If
                                    End If
                                Else
                                    ' Entries outside braces become straight vertices in both
                                    ' lists, and a repeat of the last arc point is not duplicated
                                    ' in ArcLst.
                                    Dim ArcPnt As BGE.Point3d = PointList.LocationOf(CurPnts, RemLst(IdxOne))
                                    PntLst.Add(ArcPnt)
                                    PntFac.Add(0.0)
                                    If Not ArcLst.EndsWith(ArcPnt) Then ArcLst.Add(ArcPnt)
                                End If
                            Next
                        End If
                        ' Flattening sets both point lists to elevation 0.0 before any entity is
                        ' built.
                        If NewFlt = "Y" Then
                            PntLst.SetElevation(0.0)
                            ArcLst.SetElevation(0.0)
                        End If
                        ' Class B appends the point from PolyBldgClose, when it is valid, and
                        ' closes the figure.
                        If NewFld(1) = "B" Then
                            Dim BldCls As BGE.Point3d = PntLst.PolyBldgClose
                            If BldCls.IsValid Then
                                PntLst.Add(BldCls)
                                PntFac.Add(0.0)
                                ArcLst.Add(BldCls)
                                NewCls = True
                            End If
                        End If
                        ' A line string needs at least two vertices to produce an entity.
                        If PntLst.Count > 1 Then
                            Select Case NewTyp
                                ' A lightweight polyline takes 2D vertices with their bulges and
                                ' one elevation taken from the first point; only the 2DPOLY case
                                ' is appended to model space.
                                Case "2DPOLY", "FEATURE"
                                    Using Cpy2D As New BDB.Polyline(PntLst.Count)
                                        Cpy2D.SetDatabaseDefaults()
                                        For IdxOne = 0 To PntLst.Count - 1
                                            Cpy2D.AddVertexAt(IdxOne, PntLst(IdxOne).To2D, PntFac(IdxOne), 0.0, 0.0)
                                        Next
                                        Cpy2D.Elevation = PntLst(0).Z
                                        Cpy2D.Closed = NewCls
                                        Cpy2D.LayerId = LayerAdd(ActDbs, NewLay, -1)
                                        Cpy2D.LinetypeId = LtypeAdd(ActDbs, NewLtp)
                                        Cpy2D.ColorIndex = String2Index(NewCol)
                                        ' Plinegen keeps the linetype pattern running continuously
                                        ' across vertices.
                                        Cpy2D.Plinegen = True
                                        If NewTyp = "2DPOLY" Then
                                            BlkTrec.AppendEntity(Cpy2D)
                                            DwgTrans.AddNewlyCreatedDBObject(Cpy2D, True)
                                            NewIDs.Add(Cpy2D.ObjectId)
                                        End If
                                    End Using
                                Case "2DPOLYFIT"
                                    ' A fit-curve 2D polyline is built from the vertex points
                                    ' only, with zero widths, so arc bulges from the braces are
                                    ' not used here.
                                    Using Cpy2F As New BDB.Polyline2d(BDB.Poly2dType.FitCurvePoly, SupExtPntCollection.ToCollection(PntLst), PntLst(0).Z, NewCls, 0.0, 0.0, Nothing)
                                        Cpy2F.SetDatabaseDefaults()
                                        Cpy2F.LayerId = LayerAdd(ActDbs, NewLay, -1)
                                        Cpy2F.LinetypeId = LtypeAdd(ActDbs, NewLtp)
                                        Cpy2F.ColorIndex = String2Index(NewCol)
                                        BlkTrec.AppendEntity(Cpy2F)
                                        DwgTrans.AddNewlyCreatedDBObject(Cpy2F, True)
                                        NewIDs.Add(Cpy2F.ObjectId)
                                    End Using
                                Case "3DPOLY", "3DPOLYARC", "3DPOLYSPL"
                                    Dim CpyPts As New BGE.Point3dCollection
                                    Dim CpyTyp As BDB.Poly3dType = BDB.Poly3dType.SimplePoly
                                    Select Case NewTyp
                                        Case "3DPOLY" : CpyPts = SupExtPntCollection.ToCollection(PntLst)
                                        ' 3DPolyArc uses the densified arc points when there are
                                        ' any, otherwise it falls back to the plain vertices;
                                        ' 3DPolySpl builds a cubic spline polyline from the plain
                                        ' vertices.
                                        Case "3DPOLYARC" : If ArcLst.Count > 0 Then CpyPts = SupExtPntCollection.ToCollection(ArcLst) Else CpyPts = SupExtPntCollection.ToCollection(PntLst)
                                        Case "3DPOLYSPL" : CpyPts = SupExtPntCollection.ToCollection(PntLst) : CpyTyp = BDB.Poly3dType.CubicSplinePoly
                                    End Select
                                    Using Cpy3D As New BDB.Polyline3d(CpyTyp, CpyPts, NewCls)
                                        Cpy3D.SetDatabaseDefaults()
                                        Cpy3D.LayerId = LayerAdd(ActDbs, NewLay, -1)
                                        Cpy3D.LinetypeId = LtypeAdd(ActDbs, NewLtp)
                                        Cpy3D.ColorIndex = String2Index(NewCol)
                                        BlkTrec.AppendEntity(Cpy3D)
                                        DwgTrans.AddNewlyCreatedDBObject(Cpy3D, True)
                                        NewIDs.Add(Cpy3D.ObjectId)
                                    End Using
                                Case "SPLINE"
                                    ' A fit-point spline of order 4 with zero fit tolerance
                                    ' through the plain vertices.
                                    Using Sp1Spl As New BDB.Spline(SupExtPntCollection.ToCollection(PntLst), 4, 0.0)
                                        Sp1Spl.SetDatabaseDefaults()
                                        Sp1Spl.LayerId = LayerAdd(ActDbs, NewLay, -1)
                                        Sp1Spl.LinetypeId = LtypeAdd(ActDbs, NewLtp)
                                        Sp1Spl.ColorIndex = String2Index(NewCol)
                                        BlkTrec.AppendEntity(Sp1Spl)
                                        DwgTrans.AddNewlyCreatedDBObject(Sp1Spl, True)
                                        NewIDs.Add(Sp1Spl.ObjectId)
                                    End Using
                            End Select
                        End If
                    End If
                Next
                ' Block names already defined in the drawing; names are added as loading is
                ' attempted so each symbol is looked up and loaded at most once per run.
                Dim BlkFil As List(Of String) = BlockList(ActDbs, False, False)
                For FstIdx = 0 To CurPnts.Count - 1
                    PntObj = CurPnts(FstIdx)
                    ' Symbol placement matches whole upper-cased description tokens against every
                    ' toggled row, so one point can receive several blocks.
                    Dim PntCod As New List(Of String)(PntObj.RawDescription.ToUpper.Split(New Char() {" "c}))
                    For NdxFea = 0 To WrkGrd.Rows.Count - 1
                        If WrkGrd("ColTog", NdxFea).Value = True Then
                            Dim FeaCod As String = UCase(WrkGrd("ColCod", NdxFea).Value)
                            If PntCod.Contains(FeaCod.ToUpper) Then
                                ' Forward slashes become backslashes, so a path written either way
                                ' is treated as a file path.
                                Dim FeaFil As String = (WrkGrd("ColSym", NdxFea).Value & "").Replace("/", "\")
                                If IsValid(FeaFil) Then
                                    Dim BlkFlt As String = IIf(FltAll.Checked, "Y", IIf(WrkGrd("ColFlt", NdxFea).Value = True, "Y", "N"))
                                    Dim BlkLay As String = WrkGrd("ColLay", NdxFea).Value
                                    Dim BlkCol As String = WrkGrd("ColCol", NdxFea).Value
                                    Dim BlkScl As String = WrkGrd("ColScl", NdxFea).Value
                                    ' An empty scale cell falls back to the LTSCALE system
                                    ' variable.
                                    Dim ScnDbl As Double = IIf(IsValid(BlkScl), ToDouble(BlkScl), Bricscad.ApplicationServices.Application.GetSystemVariable("LTSCALE"))
                                    ' Flattened blocks sit at the point's easting and northing
                                    ' with zero elevation; otherwise at its full location.
                                    Dim PfPnt As BGE.Point3d = IIf(BlkFlt = "Y", New BGE.Point3d(PntObj.Easting, PntObj.Northing, 0.0), PntObj.Location)
                                    Dim FeaNam As String = ""
                                    Dim FeaFrz As String = ""
                                    ' A value containing a backslash must be an existing file, and
                                    ' the block takes the file name without extension; a bare name
                                    ' is searched for with FindDrawing.
                                    If FeaFil.Contains("\") Then
                                        If File.Exists(FeaFil) Then FeaFrz = FeaFil : FeaNam = Path.GetFileNameWithoutExtension(FeaFil)
                                    Else
                                        FeaNam = FeaFil : FeaFrz = FindDrawing(ActEdt, FeaNam, "")
                                    End If
                                    If IsValid(FeaNam) Then
                                        Dim Loaded As Boolean = BlkFil.Contains(FeaNam)
                                        ' The name is recorded as soon as a load is attempted, so
                                        ' a failed load is not retried for later points.
                                        If Not Loaded AndAlso IsValid(FeaFrz) Then Loaded = BlockLoad(ActDbs, FeaFrz, FeaNam) : BlkFil.Add(FeaNam)
                                        If Loaded Then
                                            Using BlkDbs As BDB.BlockTable = ActDbs.BlockTableId.GetObject(BDB.OpenMode.ForRead)
                                                Using NewBlk As New BDB.BlockReference(PfPnt, BlkDbs(FeaNam))
                                                    NewBlk.SetDatabaseDefaults()
                                                    NewBlk.ScaleFactors = New BGE.Scale3d(ScnDbl, ScnDbl, ScnDbl)
                                                    NewBlk.LayerId = LayerAdd(ActDbs, BlkLay, -1)
                                                    NewBlk.ColorIndex = String2Index(BlkCol)
                                                    ' "!RA" takes the text after the tag up to the next
                                                    ' space as an angle, projects a point at that angle
                                                    ' and measures back from the insertion point, so the
                                                    ' angle passes through the same conversions as other
                                                    ' directions.
                                                    If PntObj.RawDescription.Contains("!RA") Then
                                                        Dim PntAng As String = Extract(PntObj.RawDescription, "!RA", " ")
                                                        Dim PntDir As BGE.Point3d = PntPolar(NewBlk.Position, ToDouble(PntAng), 1.0, Double.MinValue)
                                                        NewBlk.Rotation = AngleMath(NewBlk.Position, PntDir)
                                                    ElseIf PntObj.RawDescription.Contains("!RP") Then
                                                        ' "!RP" names another point; the block is rotated to
                                                        ' face it, and stays unrotated when the name gives
                                                        ' no valid location.
                                                        Dim OrtPnt As String = Extract(PntObj.RawDescription, "!RP", " ")
                                                        Dim LokPnt As BGE.Point3d = PointList.LocationOf(CurPnts, OrtPnt)
                                                        If LokPnt.IsValid Then NewBlk.Rotation = AngleMath(NewBlk.Position, LokPnt)
                                                    End If
                                                    BlkTrec.AppendEntity(NewBlk)
                                                    DwgTrans.AddNewlyCreatedDBObject(NewBlk, True)
                                                    NewIDs.Add(NewBlk.ObjectId)
                                                End Using
                                            End Using
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' The application name must be registered before extended data using it can be
                ' attached.
                RegAppAdd(ActDbs, AppNam)
                ' Every new line, spline and block gets the same two items: the application name
                ' and the text "2.0".
                Using RbfLib As New BDB.ResultBuffer
                    RbfLib.Add(New BDB.TypedValue(1001, AppNam))
                    RbfLib.Add(New BDB.TypedValue(1000, "2.0"))
                    For Each NewIDs1 As BDB.ObjectId In NewIDs
                        Using FfdObj As BDB.Entity = NewIDs1.GetObject(BDB.OpenMode.ForWrite)
                            FfdObj.XData = RbfLib
                        End Using
                    Next
                End Using
                ' The temporary group exists only for this run and is deleted after drawing.
                If GrpLst.Items.Contains("TempPointGroup") Then GroupDelete("TempPointGroup")
                ' Setting the result before closing lets the caller see that the drawing pass
                ' completed.
                Accept.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Cursor = Cursors.Default
                DoEvents()
                DwgTrans.Commit()
                Me.Close()
            Else
                MsgBox("No Points Defined", MsgBoxStyle.Exclamation, Me.Text)
            End If
        End Using
    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Hides the dialog while the temporary group is made and, on success, selects it in the group
    ''' list.
    ''' </summary>
    Private Sub GrpTmp_Click(sender As Object, e As EventArgs) Handles GrpTmp.Click
        FormHide(ActEdt, Me, False)
        Using CurTrans As BDB.Transaction = ActDbs.TransactionManager.StartTransaction
            If GroupMakeTemp() Then
                CheckAdd(GrpLst, "TempPointGroup")
                GrpLst.Text = "TempPointGroup"
            End If
            CurTrans.Commit()
        End Using
        FormShow(ActEdt, Me, False)
    End Sub
    ''' <summary>
    ''' Saves every option to the registry under ObjKey; the load handler reads the same names back.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "AdcFil", AdcFil.Text)
        RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
        RegPutValue("MapWorks", ObjKey, "FltAll", FltAll.Checked)
        RegPutValue("MapWorks", ObjKey, "OptGrp", OptGrp.Checked)
        RegPutValue("MapWorks", ObjKey, "OptFil", OptFil.Checked)
        RegPutValue("MapWorks", ObjKey, "MidOrd", MidOrd.Text)
        RegPutValue("MapWorks", ObjKey, "PrcMth", PrcMth.Text)
        RegPutValue("MapWorks", ObjKey, "SplSeg", SplSeg.Text)
        RegPutValue("MapWorks", ObjKey, "SplWgt", SplWgt.Text)
    End Sub
    ''' <summary>
    ''' Restores saved options with defaults, applies the dark theme when the editor uses one, and
    ''' prefixes the title outside the debugger.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        AdcFil.Text = RegGetValue("MapWorks", ObjKey, "AdcFil", "")
        DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)
        FltAll.Checked = RegGetValue("MapWorks", ObjKey, "FltAll", False)
        MidOrd.Text = RegGetValue("MapWorks", ObjKey, "MidOrd", "0.25")
        OptGrp.Checked = RegGetValue("MapWorks", ObjKey, "OptGrp", True)
        OptFil.Checked = RegGetValue("MapWorks", ObjKey, "OptFil", False)
        PrcMth.Text = RegGetValue("MapWorks", ObjKey, "PrcMth", "Generic Connect")
        SplSeg.Text = RegGetValue("MapWorks", ObjKey, "SplSeg", "8")
        SplWgt.Text = RegGetValue("MapWorks", ObjKey, "SplWgt", "0.6")
        ' Called directly so the group and file controls are enabled to match the restored
        ' options.
        OptPts_CheckedChanged(Nothing, Nothing)
        Using CurTrans As BDB.Transaction = ActDbs.TransactionManager.StartTransaction
            Dim GrpFil As List(Of String) = GroupNames()
            ' Accept is enabled here only when the drawing has point groups.
            If GrpFil.Count > 0 Then
                GrpLst.Items.AddRange(GrpFil.ToArray)
                GrpLst.SelectedIndex = 0
                Accept.Enabled = True
            End If
        End Using
        ' Combo items must match the stored cell text exactly; LoadControl rewrites older
        ' spellings to match these.
        Dim ColGrd0 As DataGridViewComboBoxColumn = DirectCast(WrkGrd.Columns("ColDrw"), DataGridViewComboBoxColumn)
        ColGrd0.Items.AddRange("(None)", "2DPoly", "2DPolyFit", "3DPoly", "3DPolyArc", "3DPolySpl", "Spline")
        Dim ColGrd1 As DataGridViewComboBoxColumn = DirectCast(WrkGrd.Columns("ColCls"), DataGridViewComboBoxColumn)
        ColGrd1.Items.AddRange("(None)", "Open", "Close", "BClose")
        LoadControl()
        Me.Cancel.Focus() 'Makes Grid Easier To Use
    End Sub
    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        WrkGrd.AutoResizeColumns()
    End Sub
    ''' <summary>
    ''' Enables only the controls that belong to the selected point source.
    ''' </summary>
    Private Sub OptPts_CheckedChanged(sender As Object, e As EventArgs) Handles OptFil.CheckedChanged, OptGrp.CheckedChanged
        GrpLst.Enabled = OptGrp.Checked : GrpTmp.Enabled = OptGrp.Checked
        SvyFil.Enabled = OptFil.Checked : SvySel.Enabled = OptFil.Checked
    End Sub
    ''' <summary>
    ''' Commits check box and combo edits immediately, so the value changes without the user leaving
    ''' the cell.
    ''' </summary>
    Private Sub WrkGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WrkGrd.CurrentCellDirtyStateChanged
        If WrkGrd.IsCurrentCellDirty Then WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub
    ''' <summary>
    ''' Handling the event with no body suppresses the grid's default error dialog, for example when
    ''' a stored value is not among a combo column's items.
    ''' </summary>
    Private Sub WrkGrd_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles WrkGrd.DataError
    End Sub
    ''' <summary>
    ''' New rows default to toggled on, connect type 2DPoly and class Open.
    ''' </summary>
    Private Sub WrkGrd_RowsAdded(sender As Object, e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded
        WrkGrd.Item(0, e.RowIndex).Value = True : WrkGrd.Item(4, e.RowIndex).Value = "2DPoly" : WrkGrd.Item(5, e.RowIndex).Value = "Open"
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    Private Sub SvySel_Click(sender As Object, e As EventArgs) Handles SvySel.Click
        Dim FileReq As New OpenFileDialog() With {.Filter = ExtFilters(PntImportFilters), .Title = "Select Coordinate File"}
        If FileReq.ShowDialog = System.Windows.Forms.DialogResult.OK Then SvyFil.Text = FileReq.FileName
        WrkGrd.Focus()
    End Sub
    ''' <summary>
    ''' Column 0 is the toggle that every drawing loop checks.
    ''' </summary>
    Private Sub TbrAll_Click(sender As Object, e As EventArgs) Handles TbrAll.Click
        For NumRws = 0 To WrkGrd.Rows.Count - 1
            WrkGrd.Item(0, NumRws).Value = True
        Next
    End Sub
    ''' <summary>
    ''' Scrolls to the end so the added row is visible.
    ''' </summary>
    Private Sub TbrAdd_Click(sender As Object, e As EventArgs) Handles TbrAdd.Click
        WrkGrd.Rows.Add() : WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.Rows.Count - 1
    End Sub
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        Copy(WrkGrd)
    End Sub
    Private Sub TbrCut_Click(sender As Object, e As EventArgs) Handles TbrCut.Click
        Cut(WrkGrd)
    End Sub
    Private Sub TbrDel_Click(sender As Object, e As EventArgs) Handles TbrDel.Click
        RowDelete(WrkGrd)
    End Sub
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SendToExcel(WrkGrd, False)
    End Sub
    Private Sub TbrIns_Click(sender As Object, e As EventArgs) Handles TbrIns.Click
        RowInsert(WrkGrd)
    End Sub
    Private Sub TbrMdn_Click(sender As Object, e As EventArgs) Handles TbrMdn.Click
        MoveRowsDown(WrkGrd)
    End Sub
    Private Sub TbrMup_Click(sender As Object, e As EventArgs) Handles TbrMup.Click
        MoveRowsUp(WrkGrd)
    End Sub
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        WrkGrd.Rows.Clear()
    End Sub
    Private Sub TbrNon_Click(sender As Object, e As EventArgs) Handles TbrNon.Click
        For NumRws = 0 To WrkGrd.Rows.Count - 1
            WrkGrd.Item(0, NumRws).Value = False
        Next
    End Sub
    ''' <summary>
    ''' Clears the grid before loading so rows from the previous control file are not kept.
    ''' </summary>
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click
        Dim FileReq As New OpenFileDialog() With {.Filter = "Auto Draw Control File (*.adc)|*.adc", .Title = "Select Data File"}
        If FileReq.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            WrkGrd.Rows.Clear() : AdcFil.Text = FileReq.FileName : LoadControl()
        End If
        WrkGrd.Focus()
    End Sub
    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        SendToBrowser(WrkGrd)
    End Sub
    Private Sub TbrPst_Click(sender As Object, e As EventArgs) Handles TbrPst.Click
        Paste(WrkGrd)
    End Sub
    ''' <summary>
    ''' Writes the control file LoadControl reads: a header line, the row count, a column title
    ''' line, then one "¦"-delimited line per row with columns 0 and 6 as Y or N.
    ''' </summary>
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        Dim FillNam As New SaveFileDialog() With {.Filter = "Auto Draw Control File (*.adc)|*.adc", .Title = "Create Data File", .OverwritePrompt = False}
        If FillNam.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            AdcFil.Text = FillNam.FileName
            FileOpen(1, AdcFil.Text, OpenMode.Output)
            PrintLine(1, "AlreMex ADC 1.0")
            ' The stored count and the row loop both leave out the final grid row.
            PrintLine(1, Format(WrkGrd.Rows.Count - 1))
            PrintLine(1, "*¦Code¦Symbol¦Scale¦Connect¦Close¦-¦Layer¦Color¦Linetype¦Description")
            For Row1 = 0 To WrkGrd.RowCount - 2
                For Col1 = 0 To WrkGrd.ColumnCount - 1
                    If Col1 = 0 Or Col1 = 6 Then
                        Print(1, IIf(WrkGrd.Item(Col1, Row1).Value = True, "Y", "N"))
                    Else
                        Print(1, Trim(WrkGrd.Item(Col1, Row1).Value))
                    End If
                    ' No separator follows the last column, and each row ends with a CRLF.
                    If Col1 < WrkGrd.Columns.Count - 1 Then Print(1, "¦")
                Next Col1
                Print(1, vbCrLf)
            Next Row1
            FileClose(1)
        End If
        WrkGrd.Focus()
    End Sub
    ''' <summary>
    ''' Sorts rows ascending on column 1, the code column.
    ''' </summary>
    Private Sub TbrSrt_Click(sender As Object, e As EventArgs) Handles TbrSrt.Click
        SupExtDataGrid.Sort(WrkGrd, 1, "A")
    End Sub
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        SendToTable(WrkGrd)
    End Sub
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SendToWord(WrkGrd, False)
    End Sub
    ''' <summary>
    ''' Compares two point names: numbers compare by integer value, any number sorts before any
    ''' text, and two texts compare as strings; "10" against "9" gives 1 and "5" against "A" gives
    ''' -1.
    ''' </summary>
    Private Function CompNumb(PntOne As String, PntTwo As String) As Integer
        If IsNumeric(PntOne) And IsNumeric(PntTwo) Then
            If ToInteger(PntOne) > ToInteger(PntTwo) Then Return 1 Else If ToInteger(PntOne) < ToInteger(PntTwo) Then Return -1 Else Return 0
        ElseIf IsNumeric(PntOne) And Not IsNumeric(PntTwo) Then
            Return -1
        ElseIf Not IsNumeric(PntOne) And IsNumeric(PntTwo) Then
            Return 1
        Else
            If PntOne > PntTwo Then Return 1 Else If PntOne < PntTwo Then Return -1 Else Return 0
        End If
    End Function
    ''' <summary>
    ''' Fills the grid from the control file named in AdcFil; a missing file or an unexpected first
    ''' line leaves the grid unchanged.
    ''' </summary>
    Private Sub LoadControl()
        WrkGrd.SuspendLayout()
        If File.Exists(AdcFil.Text) Then
            Using File As New StreamReader(AdcFil.Text, Encoding.Default)
                If File.ReadLine = "AlreMex ADC 1.0" Then
                    WrkGrd.Rows.Clear()
                    ' The second line gives the row count, and that many rows are added at once
                    ' before their cells are filled.
                    Dim TotRws As Integer = ToInteger(File.ReadLine)
                    For Col1 = 0 To WrkGrd.Columns.Count - 1
                        ' Auto-sizing is switched off while cells are filled and restored
                        ' afterwards.
                        WrkGrd.Columns(Col1).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    Next
                    WrkGrd.Rows.Add(TotRws)
                    ' Reads past the column title line before the data rows.
                    Dim FilStr As String = File.ReadLine
                    For Idx = 0 To TotRws - 1
                        FilStr = File.ReadLine.Trim
                        ' Older values "2Dpoly" and "Feature" are rewritten to "2DPoly" so they
                        ' match the combo column items.
                        FilStr = FilStr.Replace("2Dpoly", "2DPoly")
                        FilStr = FilStr.Replace("Feature", "2DPoly")
                        Dim LboLst As List(Of String) = New List(Of String)(FilStr.Split(New [Char]() {"¦"c}))
                        For Col1 = 0 To LboLst.Count - 1
                            ' Columns 0 and 6 hold booleans stored as Y or N; any other text reads
                            ' as False.
                            If Col1 = 0 Or Col1 = 6 Then
                                WrkGrd.Item(Col1, Idx).Value = IIf(LboLst(Col1) = "Y", True, False)
                            Else
                                WrkGrd.Item(Col1, Idx).Value = Trim(LboLst(Col1))
                            End If
                        Next Col1
                    Next Idx
                    ' All columns except the last size to their contents, and the last fills the
                    ' remaining width.
                    For Col1 = 0 To WrkGrd.Columns.Count - 2
                        WrkGrd.Columns(Col1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    Next Col1
                    WrkGrd.Columns(WrkGrd.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
                File.Close()
            End Using
        End If
        WrkGrd.ResumeLayout()
    End Sub
End Class
