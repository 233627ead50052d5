' Builds a parcel summary report in a form: the user picks parcels in ParLst and ticks report
' fields in FldGrd, and GenReport walks each selected parcel's polyline, computes the chosen
' values into a DataTable and renders it as HTML in WebWin. The grid's row order and check boxes
' decide which columns exist and in what order, and the move buttons, cell edits and ticks re-run
' GenReport when a parcel is selected. Closure fields run a traverse from the bearing, distance
' and curve labels found on each edge, and Dim fields measure offsets to the nearest alignment.
' Field layout, splitter sizes and the chord option are kept in the registry between sessions,
' while the HTML style controls re-render the cached table without recomputing it.
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class ParSumReport
    ''' <summary>
    ''' Starts True so the style handlers below ignore the change events Load raises while it
    ''' restores settings; Load clears it at the end, and a cell edit sets it again until
    ''' CellEndEdit.
    ''' </summary>
    Private IsInit As Boolean = True
    Private RepTit As String = ""
    ''' <summary>
    ''' Title, header and table of the last report, kept so the style handlers and export buttons
    ''' can re-render or send it without recomputing; RepTbl stays Nothing until GenReport first
    ''' runs.
    ''' </summary>
    Private RepHdr As Dictionary(Of String, String)
    Private RepTbl As DataTable
    ' Alignment Data
    Private AliDic As New Dictionary(Of String, ObjectId)
    ' Label List
    Private LabLst As New List(Of SupExtEditor.PntLabType)
    ''' <summary>
    ''' Registry section name for this form's saved settings and the topic passed to the help
    ''' viewer.
    ''' </summary>
    Private ObjKey As String = "ParSumRep"

    ''' <summary>
    ''' Each move button reorders the selected field rows, which sets the column order of the next
    ''' report, then regenerates it if any parcel is selected.
    ''' </summary>
    Private Sub FldBot_Click(sender As Object, e As EventArgs) Handles FldBot.Click
        SupExtDataGrid.MoveRowsToBottom(Me.FldGrd)
        If ParLst.SelectedIndex > -1 Then GenReport()
    End Sub

    Private Sub FldDnn_Click(sender As Object, e As EventArgs) Handles FldDnn.Click
        SupExtDataGrid.MoveRowsDown(Me.FldGrd)
        If ParLst.SelectedIndex > -1 Then GenReport()
    End Sub

    Private Sub FldTop_Click(sender As Object, e As EventArgs) Handles FldTop.Click
        SupExtDataGrid.MoveRowsToTop(Me.FldGrd)
        If ParLst.SelectedIndex > -1 Then GenReport()
    End Sub

    Private Sub FldUpp_Click(sender As Object, e As EventArgs) Handles FldUpp.Click
        SupExtDataGrid.MoveRowsUp(Me.FldGrd)
        If ParLst.SelectedIndex > -1 Then GenReport()
    End Sub

    ''' <summary>
    ''' While a cell is being edited IsInit is held True, so the style handlers do nothing until the
    ''' edit ends and the report is rebuilt.
    ''' </summary>
    Private Sub FldGrd_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles FldGrd.CellBeginEdit
        IsInit = True
    End Sub

    Private Sub FldGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles FldGrd.CellEndEdit
        IsInit = False
        If ParLst.SelectedIndex > -1 Then GenReport()
    End Sub

    Private Sub FldGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles FldGrd.CurrentCellDirtyStateChanged
        ' Commit a check box cell as soon as it is clicked and refresh the report
        If FldGrd.IsCurrentCellDirty Then
            ' Without CommitEdit the grid would still hold the old tick when GenReport reads
            ' column 1.
            If FldGrd.Columns(FldGrd.CurrentCell.ColumnIndex).CellType Is GetType(DataGridViewCheckBoxCell) Then
                FldGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
                If ParLst.SelectedIndex > -1 Then GenReport()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds RepHdr and RepTbl from scratch on every call. Ticked grid rows become columns named
    ''' by their column 2 caption, each selected parcel becomes a row, and a final unnamed row holds
    ''' the sums of Double columns. Column 0 holds the field key with a trailing colon, which is
    ''' what the Select Case and prefix tests match.
    ''' </summary>
    Private Sub GenReport()
        ' Report Header
        RepHdr = New Dictionary(Of String, String)
        RepHdr.Add("Drawing:", SupExtEditor.DwgFull(SupExtEditor.ActEdt()))
        RepHdr.Add("Date/Time:", Format(Now(), "Long Date") & "  " & Format(Now(), "Long Time"))

        Dim IsClo As Boolean = False
        Dim IsDim As Boolean = False
        Dim AreStr As String = ""
        Dim AreDic As New Dictionary(Of String, Double)

        ' Collect Report Info From the Field Listing
        RepTbl = New DataTable
        RepTbl.Columns.Add("Name", GetType(String))
        ' Column type follows the field key: the two counts are Integer, text and coordinate
        ' listings are String, and every other field is Double, which also puts it in the summary
        ' row totals.
        Dim IntLst As New List(Of String)({"ParNumSeg:", "ParNumVtx:"})
        Dim StrLst As New List(Of String)({"CloDirAzi:", "CloDirBrg:", "CloRatVal:", "CloTrvDat:", "CloPntCrd:", "ParDesTxt:", "ParPntCrd:", "ParExtDat:", "DimAliNam:", "ParOrgPnt:"})
        For FldLpk As Integer = 0 To FldGrd.RowCount - 1
            If FldGrd(1, FldLpk).Value = True Then
                If StrLst.Contains(FldGrd(0, FldLpk).Value) Then
                    RepTbl.Columns.Add(FldGrd(2, FldLpk).Value, GetType(String))
                ElseIf IntLst.Contains(FldGrd(0, FldLpk).Value) Then
                    RepTbl.Columns.Add(FldGrd(2, FldLpk).Value, GetType(Integer))
                Else
                    RepTbl.Columns.Add(FldGrd(2, FldLpk).Value, GetType(Double))
                End If
                ' Any ticked Clo or Dim field turns on the closure traverse or alignment work for
                ' every parcel. AreStr keeps the caption of the percent column so it can be filled
                ' once all areas are known.
                If FldGrd(0, FldLpk).Value.ToString.StartsWith("Clo") Then IsClo = True
                If FldGrd(0, FldLpk).Value.ToString.StartsWith("Dim") Then IsDim = True
                If FldGrd(0, FldLpk).Value = "ParPerAre:" Then AreStr = FldGrd(2, FldLpk).Value
            End If
        Next

        ' Labels and alignments are fetched once and cached in LabLst and AliDic, so later
        ' regenerations reuse them; an empty result is fetched again on the next call.
        If IsClo And LabLst.Count = 0 Then LabLst = Parcels.CollectLabels()

        If IsDim And AliDic.Count = 0 Then
            Using AliTrn As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
                AliDic = Alignments.GetDictionary()
                AliTrn.Commit()
            End Using
        End If

        ' Parcel Loop
        Using ParTrn As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Processing:", ParLst.SelectedItems.Count - 1)
            For PpkLpk As Integer = 0 To ParLst.SelectedItems.Count - 1

                Dim ParNam As String = ParLst.SelectedItems(PpkLpk)

                ' DoEvents lets the status label repaint during the parcel loop.
                StaLab.Text = "Evaluating Parcel (" & ParNam & ") ... "
                SupGenSystem.DoEvents()

                ' The polyline returned here is disposed at the end of this iteration, after every
                ' value has been read from it.
                Dim ParInf As Parcels.ParcelInfo = Parcels.GetData(ParNam, False)
                Dim ParPly As Polyline = ParInf.PlnObj

                ' Forcing clockwise order before reading midpoints and vertices gives the traverse
                ' and the WhichSide tests below a fixed winding; EdgPntLst holds one midpoint per
                ' edge, indexed from 0 like the vertices.
                SupExtPolyline.Clockwise(ParPly)
                Dim EdgPntLst As List(Of Point3d) = SupExtCurve.MidPoints(ParPly)

                Dim VtxLst As List(Of Point3d) = Nothing
                Dim BlgNum As List(Of Double) = Nothing
                SupExtPolyline.GetData(ParPly, VtxLst, BlgNum)

                Dim Closure As New Dictionary(Of String, String)
                Dim DirAzi As String = ""
                Dim SegBrg As String = ""
                Dim Extended As New Dictionary(Of String, String)

                If IsClo Then
                    Dim NoLab As Boolean = False
                    Dim LabDic As New Dictionary(Of Integer, String)
                    ' Each label is placed on the segment it lies on. Segment returns a parameter
                    ' and Fix + 1 makes it a 1-based segment number, so 2.4 maps to segment 3,
                    ' matching the vertex loop below. Labels off the parcel (-1) are ignored. A
                    ' second label on the same segment is joined with a space so text starting
                    ' with N or S stays in front: an existing 120.00' plus a new N45E gives N45E
                    ' 120.00'.
                    For Each LabObj As SupExtEditor.PntLabType In LabLst
                        Dim SegNum As Double = SupExtCurve.Segment(ParPly, LabObj.PntLoc)
                        If SegNum > -1 Then
                            Dim SegVal As Integer = Fix(SegNum) + 1
                            If Not LabDic.ContainsKey(SegVal) Then
                                LabDic.Add(SegVal, LabObj.LabStr.ToUpper)
                            ElseIf LabDic(SegVal).StartsWith("N") Or LabDic(SegVal).StartsWith("S") Then
                                LabDic(SegVal) = LabDic(SegVal).Trim & " " & LabObj.LabStr.ToUpper.Trim
                            Else
                                LabDic(SegVal) = LabObj.LabStr.ToUpper.Trim & " " & LabDic(SegVal).Trim
                            End If
                        End If
                    Next
                    ' Builds the traverse data listing, one line per segment such as (1) N45E
                    ' 120.00'. A segment with no label, or with a label of one word, sets NoLab;
                    ' then no closure values are computed and Closure stays empty.
                    For VtxLpk As Integer = 1 To ParPly.NumberOfVertices
                        SegBrg &= IIf(SegBrg.Length > 0, vbCrLf, "")
                        If LabDic.ContainsKey(VtxLpk) Then
                            SegBrg &= "(" & Format(VtxLpk, "") & ") " & LabDic(VtxLpk)
                            If Not LabDic(VtxLpk).Contains(" ") Then NoLab = True
                        Else
                            SegBrg &= "(" & Format(VtxLpk, "") & ")"
                            NoLab = True
                        End If
                    Next
                    ' The traverse starts at the polyline start point and advances SegPnt by the
                    ' labelled values rather than the drawn vertices, so the gap between its end
                    ' and the start measures how well the labels close. TsumX collects area and
                    ' TsumY the traversed length.
                    If Not NoLab Then
                        Dim TsumX As Double = 0.0
                        Dim TsumY As Double = 0.0
                        Dim SegPt1 As Point3d = ParPly.StartPoint
                        Dim SegPnt As Point3d = ParPly.StartPoint
                        DirAzi &= "N:" & SegPt1.Y.ToString("0.000") & " E:" & SegPt1.X.ToString("0.000")
                        For VtxLpk As Integer = 1 To ParPly.NumberOfVertices
                            Dim SegDir As String = ""
                            Dim SegDis As String = ""
                            Dim SegPt2 As Point3d = ParPly.GetPoint3dAt(VtxLpk - 1)
                            Dim SegPt3 As Point3d = ParPly.GetPoint3dAt(IIf(VtxLpk < ParPly.NumberOfVertices, VtxLpk, 0))
                            ' Tokens are split on single spaces. A token starting with N or S and
                            ' ending with E or W is the bearing, and any other token that is
                            ' numeric once apostrophes are removed is the distance. A segment with
                            ' both is a line; otherwise it is read as a curve.
                            Dim SegStr As New List(Of String)(LabDic(VtxLpk).Split(" "))
                            If SegStr.Count > 1 Then
                                For Each BrgStr As String In SegStr
                                    If BrgStr.StartsWith("N") Or BrgStr.StartsWith("S") Then
                                        If BrgStr.EndsWith("E") Or BrgStr.EndsWith("W") Then
                                            SegDir = BrgStr
                                        End If
                                    Else
                                        BrgStr = BrgStr.Replace("'", "")
                                        If IsNumeric(BrgStr) Then
                                            SegDis = BrgStr
                                        End If
                                    End If
                                Next
                                If SegDir.Length > 0 AndAlso SegDis.Length > 0 Then
                                    Dim SegAzi As Double = SupGenConvert.Brg2Az(SegDir)
                                    Dim SegLen As Double = SegDis
                                    ' A label may read against the drawn direction. If the label
                                    ' converts to 45 and the edge is drawn at 225, their
                                    ' difference is 180, so SegAzi becomes 225 and the traverse
                                    ' follows the drawn direction.
                                    If SupGenDouble.FuzzEqual(Math.Abs(SupGenMath.Azimuth(SegPt2, SegPt3) - SegAzi), 180.0, 0.0001) Then
                                        SegAzi += 180.0
                                    End If
                                    SegPnt = SupGenMath.PntPolar(SegPnt, SegAzi, SegLen, Double.MinValue)
                                    DirAzi &= vbCrLf & "N:" & SegPnt.Y.ToString("0.000") & " E:" & SegPnt.X.ToString("0.000")
                                    ' Trapezoid term (x2 - x1)(y2 + y1)/2 between consecutive
                                    ' traverse points; summed around the figure it gives the
                                    ' signed enclosed area, whose absolute value is reported as
                                    ' TrvAre.
                                    TsumX += (SegPnt.X - SegPt1.X) * (SegPnt.Y + SegPt1.Y) * 0.5
                                    TsumY += SegLen
                                    SegPt1 = SegPnt
                                Else
                                    Dim ChdDis As Double = -1.0
                                    Dim ChdLft As Double = 0.0
                                    Dim ChdLen As Double = -1.0
                                    Dim ChdDeg As Double = -1.0
                                    Dim SegAng As Double = -1.0
                                    Dim ChdRad As Double = -1.0
                                    Dim MdpChd As Point3d
                                    ' Curve labels are read as code=value tokens: D= and ?= give
                                    ' the central angle in degrees-minutes-seconds, L= the arc
                                    ' length and R= the radius, each with a trailing apostrophe
                                    ' dropped. Codes that are not given stay at -1.
                                    For Each CodStr As String In SegStr
                                        If CodStr.Length > 1 AndAlso CodStr.Substring(1, 1) = "=" Then
                                            Dim ValStr As String = CodStr.Substring(2)
                                            If ValStr.EndsWith("'") Then ValStr = ValStr.Substring(0, ValStr.Length - 1)
                                            Select Case CodStr.Substring(0, 1)
                                                Case "D"
                                                    ChdDeg = SupGenMath.Deg2Rad(SupGenConvert.Dms2DD(ValStr))
                                                Case "L"
                                                    ChdDis = SupExtStrings.ToDouble(ValStr)
                                                Case "R"
                                                    ChdRad = SupExtStrings.ToDouble(ValStr)
                                                Case Chr(63)
                                                    ChdDeg = SupGenMath.Deg2Rad(SupGenConvert.Dms2DD(ValStr))
                                            End Select
                                        End If
                                    Next
                                    If ChdLft = 0.0 Then ChdLft = Math.Tan(ChdDeg * 0.25)
                                    ' Missing values are derived from the others, with angles in
                                    ' radians. With R=100 and L=157.08 the angle is 1.5708 (90
                                    ' degrees), the chord is 2*100*sin(45) = 141.42, and the sag
                                    ' area R*R*(angle - sin angle)/2 between arc and chord is
                                    ' 10000*0.5708/2 = 2854.
                                    If ChdDeg < 0.0 Then ChdDeg = ChdDis / ChdRad
                                    If ChdDis < 0.0 Then ChdDis = ChdDeg * ChdRad
                                    If ChdLen < 0.0 Then ChdLen = Math.Abs(2.0 * ChdRad * Math.Sin(ChdDeg * 0.5))
                                    Dim ChdSag As Double = Math.Abs(ChdRad * ChdRad * (ChdDeg - Math.Sin(ChdDeg)) * 0.5)
                                    Dim BrgAzi As Double = 0.0
                                    Dim NxtAzi As Double = 0.0
                                    SegAng = SupGenConvert.Rad2Deg(ChdDeg)
                                    ' VtxBrg is the angle between the chord and the radius at the
                                    ' curve start, (180 - angle)/2. The side of the chord holding
                                    ' the arc midpoint chooses the turn toward the centre. With
                                    ' chord azimuth 90, an angle of 90 and the midpoint on the
                                    ' positive side, BrgAzi = 45 and NxtAzi = 45 + 180 - 90 = 135,
                                    ' and the two 100-unit legs end 141.42 from the start along
                                    ' azimuth 90.
                                    Dim VtxBrg As Double = (180.0 - SegAng) * 0.5
                                    Dim CurAzi As Double = SupGenMath.Azimuth(SegPt2, SegPt3)
                                    MdpChd = EdgPntLst(VtxLpk - 1)
                                    If SupExtPoint3d.WhichSide(MdpChd, SegPt2, SegPt3) > 0 Then
                                        BrgAzi = SupGenMath.AzimuthNormal(CurAzi - VtxBrg)
                                        NxtAzi = SupGenMath.AzimuthNormal(BrgAzi + 180.0 - SegAng)
                                    Else
                                        BrgAzi = SupGenMath.AzimuthNormal(CurAzi + VtxBrg)
                                        NxtAzi = SupGenMath.AzimuthNormal(BrgAzi + 180.0 + SegAng)
                                    End If
                                    ' Goes R from SegPnt to the centre, then R out to the curve
                                    ' end. The start here is the running traverse point, not the
                                    ' drawn vertex.
                                    SegPnt = SupGenMath.PntPolar(SupGenMath.PntPolar(SegPnt, BrgAzi, ChdRad, Double.MinValue), NxtAzi, ChdRad, Double.MinValue)
                                    DirAzi &= vbCrLf & "N:" & SegPnt.Y.ToString("0.000") & " E:" & SegPnt.X.ToString("0.000")
                                    ' The total length uses the chord when CloChd is ticked and
                                    ' the arc length otherwise, which changes TotDis and the
                                    ' closure ratio.
                                    TsumY += IIf(CloChd.Checked, ChdLen, ChdDis)
                                    TsumX += (SegPnt.X - SegPt1.X) * (SegPnt.Y + SegPt1.Y) * 0.5
                                    ' Besides the chord's trapezoid term, the sag area is added,
                                    ' passed through SupGenDouble.Inverted when the arc midpoint
                                    ' lies inside the drawn vertex polygon, so the area follows
                                    ' the arc rather than the chord.
                                    TsumX += IIf(SupExtPoint3d.Encloses(VtxLst, MdpChd), SupGenDouble.Inverted(ChdSag), ChdSag)
                                    SegPt1 = SegPnt
                                End If
                            End If
                        Next
                        ' Misclosure is the distance from the traverse end back to the polyline
                        ' start, and the ratio is total length over it: 1200 / 0.05 = 24000, shown
                        ' as 1/24,000 with commas on or 1/24000 with them off. A traverse that
                        ' closes exactly gives a zero divisor, and Double division then yields
                        ' infinity rather than an error.
                        Dim ModDir As Double = SupGenMath.Distance(SegPnt, ParPly.StartPoint, False)
                        Dim RatVal As Double = TsumY / ModDir
                        ' Keys match the six characters after the Clo prefix of the field keys, so
                        ' CloDirAzi: later reads DirAzi.
                        Closure.Add("TrvAre", Math.Abs(TsumX))
                        Closure.Add("NorDif", Math.Abs(SegPnt.Y - ParPly.StartPoint.Y).ToString("0.00"))
                        Closure.Add("EasDif", Math.Abs(SegPnt.X - ParPly.StartPoint.X).ToString("0.00"))
                        Closure.Add("DirAzi", SupGenFormat.FmtDmsAng(SupGenMath.Azimuth(SegPnt, ParPly.StartPoint), 0))
                        Closure.Add("DirBrg", SupGenFormat.FmtBearing(SupGenMath.Azimuth(SegPnt, ParPly.StartPoint), 0, 0))
                        Closure.Add("DisErr", ModDir.ToString("0.0000"))
                        Closure.Add("TotDis", TsumY.ToString("0.00"))
                        Closure.Add("RatVal", "1/" & RatVal.ToString(IIf(UseCom.Checked, "#,0", "0")))
                    End If
                End If

                ' Every vertex is projected onto each alignment; the alignment giving the smallest
                ' absolute offset of any vertex wins, and then the largest absolute offset of any
                ' vertex from that same alignment is found. With offsets 12, 15 and 140, MinOfs is
                ' 12, MaxOfs 140 and EstDep 128. Coordinates go in as north then east. Otherwise
                ' Extended stays empty and the Dim columns get null.
                If IsDim And AliDic.Count > 0 Then
                    Dim AliNam As String = ""
                    Dim MinOfs As Double = Double.MaxValue
                    Dim AbsOfs As Double
                    Dim AliSta, AliOfs As Double
                    For Each PfvFnd As KeyValuePair(Of String, ObjectId) In AliDic
                        For Each VtxPnt As Point3d In VtxLst
                            Call Alignments.StationOffset(PfvFnd.Value, VtxPnt.Y, VtxPnt.X, AliSta, AliOfs)
                            If Math.Abs(AliOfs) < MinOfs Then
                                AliNam = PfvFnd.Key
                                MinOfs = Math.Abs(AliOfs)
                            End If
                        Next
                    Next
                    If SupExtStrings.IsValid(AliNam) Then
                        Dim AliObj As ObjectId = AliDic(AliNam)
                        Dim MaxOfs As Double = Double.MinValue
                        For Each EdgPnt As Point3d In VtxLst
                            Call Alignments.StationOffset(AliObj, EdgPnt.Y, EdgPnt.X, AliSta, AliOfs)
                            AbsOfs = Math.Abs(AliOfs)
                            If AbsOfs > MaxOfs Then MaxOfs = AbsOfs
                        Next
                        Extended.Add("AliNam", AliNam.Replace("| ", ""))
                        Extended.Add("MinOfs", MinOfs)
                        Extended.Add("MaxOfs", MaxOfs)
                        Extended.Add("EstDep", MaxOfs - MinOfs)
                        Extended.Add("AvgWid", 0.0)
                        Extended.Add("MinWid", 0.0)
                        Extended.Add("MaxWid", 0.0)
                    End If
                End If

                ' Every selected parcel gets a row and an entry in AreDic, even when the checks
                ' below reject it and its row keeps only the name.
                Dim Drow As DataRow = RepTbl.Rows.Add
                Drow("Name") = ParNam
                AreDic.Add(ParNam, ParPly.Area)

                Dim ParCen As Point3d = SupExtPoint3d.Centroid(SupExtCurve.Points(ParPly), SupExtPoint3d.CentroidMethod.Standard)
                Dim AreVar As Double = SupGenDouble.Variance(ParPly.Area, ParPly.Area)
                ' Field values are written only when this area check is within 1e-8 and the
                ' polyline is closed; otherwise a message goes to the command line instead.
                If SupGenDouble.FuzzEqual(AreVar, 0.0, 0.00000001) Then
                    If ParPly.Closed Then
                        ' Walks the grid again so each ticked field writes into its column, found
                        ' by the caption in grid column 2.
                        For RowLpk As Integer = 0 To FldGrd.RowCount - 1
                            If FldGrd(1, RowLpk).Value = True Then
                                Select Case FldGrd(0, RowLpk).Value
                                    Case "ParExtDat:"
                                        Dim ExtStr As String = ""
                                        For Each XtdPnt As KeyValuePair(Of String, String) In Parcels.GetExtended(ParNam)
                                            ExtStr &= IIf(ExtStr.Length > 0, vbCrLf, "")
                                            ExtStr &= XtdPnt.Key & ": " & XtdPnt.Value
                                        Next
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ExtStr
                                    Case "ParTotAre:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParPly.Area
                                    Case "ParPerAre"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = 0.0
                                    Case "ParTotAcr:"
                                        ' 43560 is square feet per acre, so acres assume drawing
                                        ' units of feet.
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParPly.Area / 43560.0
                                    Case "ParTotPer:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParPly.Length
                                    Case "ParPntCrd:"
                                        Dim ParCrd As String = ""
                                        For Each PntVtx As Point3d In VtxLst
                                            ParCrd &= IIf(ParCrd.Length > 0, vbCrLf, "")
                                            ParCrd &= "N:" & PntVtx.Y.ToString("0.000") & " E:" & PntVtx.X.ToString("0.000")
                                        Next
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParCrd
                                    Case "ParNumSeg:"
                                        ' On a closed polyline the end parameter equals the number
                                        ' of segments, the closing edge included.
                                        Drow.Item(FldGrd(2, RowLpk).Value) = SupGenDouble.ToInteger(ParPly.EndParam)
                                    Case "ParNumVtx:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParPly.NumberOfVertices
                                    Case "ParCenNor:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParCen.Y
                                    Case "ParCenEas:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParCen.X
                                    Case "ParDesTxt:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = ParInf.DesVal
                                    Case "CloPntCrd:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = DirAzi
                                    Case "CloTrvDat:"
                                        Drow.Item(FldGrd(2, RowLpk).Value) = SegBrg
                                    Case "ParOrgPnt:"
                                        Dim OrgPnt As String = ""
                                        OrgPnt &= "N:" & VtxLst(0).Y.ToString("0.000") & vbCrLf & "E:" & VtxLst(0).X.ToString("0.000")
                                        Drow.Item(FldGrd(2, RowLpk).Value) = OrgPnt
                                    Case Else
                                        ' Remaining Clo and Dim keys look up by the six characters
                                        ' after the prefix, e.g. CloDirAzi: reads
                                        ' Closure("DirAzi") and DimMinOfs: reads
                                        ' Extended("MinOfs"); an empty dictionary writes null.
                                        If FldGrd(0, RowLpk).Value.StartsWith("Clo") Then
                                            If Closure.Count > 0 Then
                                                Drow.Item(FldGrd(2, RowLpk).Value) = Closure(FldGrd(0, RowLpk).Value.Substring(3, 6))
                                            Else
                                                Drow.Item(FldGrd(2, RowLpk).Value) = DBNull.Value
                                            End If
                                        ElseIf FldGrd(0, RowLpk).Value.StartsWith("Dim") Then
                                            If Extended.Count > 0 Then
                                                Drow.Item(FldGrd(2, RowLpk).Value) = Extended(FldGrd(0, RowLpk).Value.Substring(3, 6))
                                            Else
                                                Drow.Item(FldGrd(2, RowLpk).Value) = DBNull.Value
                                            End If
                                        End If
                                End Select
                            End If
                        Next ' RowLpk
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Parcel (" & ParInf.ParNam & ") Object Is Open !!!", True)
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Parcel (" & ParInf.ParNam & ") Area Mismatch, " & AreVar.ToString("0.0000") & "% !!!", True)
                End If

                ' Nothing after this line reads ParPly.
                ParPly.Dispose()

                SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
            Next ' PpkLpk
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
            StaLab.Text = "Evaluating Parcels ... Done."
            SupGenSystem.DoEvents()
        End Using
        ' Percent is each row's share of the summed area of all selected parcels, rejected ones
        ' included: areas 250 and 750 give 25 and 75. It runs after the loop because the total
        ' needs every area, and rows are matched to AreDic by Name.
        If SupExtStrings.IsValid(AreStr) Then
            Dim TotAre As Double = 0.0
            For Each AreVal As KeyValuePair(Of String, Double) In AreDic
                TotAre += AreVal.Value
            Next
            For Each AreVal As KeyValuePair(Of String, Double) In AreDic
                For RowLpk As Integer = 0 To RepTbl.Rows.Count - 1
                    Dim Drow As DataRow = RepTbl.Rows(RowLpk)
                    Dim ParNam As String = Drow("Name")
                    Drow(AreStr) = AreDic(ParNam) / TotAre * 100.0
                Next
            Next
        End If

        ' The extra row has no Name and holds the sum of each Double column, skipping nulls;
        ' String and Integer columns stay blank, and the percent column totals about 100.
        Dim Srow As DataRow = RepTbl.Rows.Add
        For Each DCol As DataColumn In RepTbl.Columns
            If DCol.DataType.Equals(GetType(Double)) Then
                Dim ColSum As Double = 0.0
                For RowLpk As Integer = 0 To RepTbl.Rows.Count - 1
                    If Not IsDBNull(RepTbl.Rows(RowLpk).Item(DCol.ColumnName)) Then ColSum += RepTbl.Rows(RowLpk).Item(DCol.ColumnName)
                Next
                Srow.Item(DCol.ColumnName) = ColSum
            End If
        Next

        ' Web Display Report
        RepTit = "Parcel Summary Report"
        ' Rendering uses WebWin's current style settings; the style handlers call the same method
        ' with the cached title, header and table.
        SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Splitter positions are stored as Panel1 widths and restored into SplitterDistance by
        ' Load.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HorSpl", HorSpl.Panel1.Width)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "VerSpl", VerSpl.Panel1.Width)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "CloChd", CloChd.Checked)

        ' Each grid row is saved as key¦flag¦caption under Fld000, Fld001 and so on, with the
        ' colon dropped and the tick as 1 or 0: CInt(True) is -1 in Visual Basic, so Abs gives 1.
        ' FldCnt tells Load how many entries to read back.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FldCnt", FldGrd.RowCount)
        For FldLpk As Integer = 0 To FldGrd.RowCount - 1
            Dim FldNam As String = "Fld" & Format(FldLpk, "000")
            Dim FldStr As String = FldGrd(0, FldLpk).Value.ToString.Replace(":", "") & "¦" & Math.Abs(CInt(FldGrd(1, FldLpk).Value)) & "¦" & FldGrd(2, FldLpk).Value
            SupExtRegistry.RegPutValue("MapWorks", ObjKey, FldNam, FldStr)
        Next
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' Restores settings before the form is shown. IsInit stays True until the last line, so
    ''' setting the style controls here does not trigger a re-render before any report exists.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set Dark Theme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then
            SupExtControls.SetDark(Me)
        End If

        ' Set Form Title
        If Not System.Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text

        ' Set Available Fonts
        For Each FamObj As FontFamily In System.Drawing.FontFamily.Families
            HtmFnt.Items.Add(FamObj.Name)
        Next

        HorSpl.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "HorSpl", HorSpl.Panel1.Width)
        VerSpl.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "VerSpl", VerSpl.Panel1.Width)
        CloChd.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "CloChd", False)

        ' Saved fields come first in their saved order; any standard field missing from the saved
        ' layout is then appended with its default tick and caption.
        Dim ParFld As New Dictionary(Of String, String)
        For FldLpk As Integer = 0 To SupExtRegistry.RegGetValue("MapWorks", ObjKey, "FldCnt", 0) - 1
            Dim FldNam As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Fld" & Format(FldLpk, "000"), "")
            Dim FldLst As New List(Of String)(FldNam.Split("¦"))
            ParFld.Add(FldLst(0), FldLst(1) & "¦" & FldLst(2))
        Next

        ' Defaults as key¦tick¦caption; only Area, Perimeter and Description start ticked.
        Dim StdFld As New List(Of String)
        StdFld.Add("ParTotAre¦1¦Area")
        StdFld.Add("ParTotPer¦1¦Perimeter")
        StdFld.Add("ParTotAcr¦0¦Acres")
        StdFld.Add("ParPntCrd¦0¦Coordinates")
        StdFld.Add("ParNumSeg¦0¦Segments")
        StdFld.Add("ParNumVtx¦0¦Vertices")
        StdFld.Add("ParCenNor¦0¦CenNorth")
        StdFld.Add("ParCenEas¦0¦CenEast")
        StdFld.Add("CloDirAzi¦0¦CloAzimuth")
        StdFld.Add("CloDirBrg¦0¦CloBearing")
        StdFld.Add("CloPntCrd¦0¦CloCoord")
        StdFld.Add("CloNorDif¦0¦CloNorth")
        StdFld.Add("CloEasDif¦0¦CloEast")
        StdFld.Add("CloTrvDat¦0¦CloData")
        StdFld.Add("CloDisErr¦0¦CloError")
        StdFld.Add("CloTotDis¦0¦CloTotal")
        StdFld.Add("CloRatVal¦0¦CloRatio")
        StdFld.Add("CloTrvAre¦0¦CloArea")
        StdFld.Add("ParDesTxt¦1¦Description")
        StdFld.Add("ParExtDat¦0¦Extended")
        StdFld.Add("DimAliNam¦0¦Alignment")
        StdFld.Add("DimMinOfs¦0¦MinOffset")
        StdFld.Add("DimMaxOfs¦0¦MaxOffset")
        StdFld.Add("DimEstDep¦0¦EstDepth")
        StdFld.Add("ParOrgPnt¦0¦ParOrgPnt")
        StdFld.Add("ParPerAre¦0¦Percent")

        For Each FldStr As String In StdFld
            Dim FldLst As New List(Of String)(FldStr.Split("¦"))
            If Not ParFld.ContainsKey(FldLst(0)) Then ParFld.Add(FldLst(0), FldLst(1) & "¦" & FldLst(2))
        Next

        ' Only keys that begin one of the standard entries are shown, so a saved key not in that
        ' list is dropped. The colon is added back to match the keys GenReport tests, and CBool
        ' turns the stored 1 or 0 into the check box value.
        For Each ParKey As KeyValuePair(Of String, String) In ParFld
            Dim FldLst As New List(Of String)(ParKey.Value.Split("¦"))
            Dim FldSel As Boolean = False
            For Each FldStr As String In StdFld
                If FldStr.StartsWith(ParKey.Key) Then
                    FldSel = True
                    Exit For
                End If
            Next
            If FldSel Then FldGrd.Rows.Add({ParKey.Key & ":", CBool(FldLst(0)), FldLst(1)})
        Next

        ' Parcel names are read inside a committed transaction; the local ParLst shadows the list
        ' box, hence Me.ParLst.
        Using ParTrn As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
            Dim ParLst As List(Of String) = Parcels.List()
            If ParLst.Count > 0 Then Me.ParLst.Items.AddRange(ParLst.ToArray())
            ParTrn.Commit()
        End Using

        HtmBdr.Checked = SupExtWebBrowser.ReportBorder(WebWin)
        HtmFnt.Text = SupExtWebBrowser.ReportFont(WebWin)
        ' Stored size and padding are 1-based while the combo indexes start at 0; decimals map
        ' straight to the index.
        HtmSiz.SelectedIndex = SupExtWebBrowser.ReportSize(WebWin) - 1
        HtmPad.SelectedIndex = SupExtWebBrowser.ReportPadding(WebWin) - 1
        NumDec.SelectedIndex = SupExtWebBrowser.ReportDecimals(WebWin)
        UseCom.Checked = SupExtWebBrowser.ReportCommas(WebWin)

        IsInit = False
    End Sub

    ''' <summary>
    ''' Runs once the form is visible: selects every parcel and builds the first report, then clears
    ''' the grid's current cell and turns on KeyPreview so Escape reaches MainForm_KeyDown.
    ''' </summary>
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        SupGenSystem.DoEvents()

        Call ParAllNonClick(ParAll, Nothing)
        Call GenReport()

        FldGrd.CurrentCell = Nothing
        Me.KeyPreview = True
    End Sub

    ''' <summary>
    ''' Shared by the All and None buttons: sender Is ParAll selects every item, and the other
    ''' button clears them.
    ''' </summary>
    Private Sub ParAllNonClick(ByVal sender As Object, ByVal e As EventArgs) Handles ParAll.Click, ParNon.Click
        For Lpk As Integer = 0 To ParLst.Items.Count - 1
            ParLst.SetSelected(Lpk, sender Is ParAll)
        Next
    End Sub

    Private Sub ParGen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ParGen.Click
        Call GenReport()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        Call SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TbrBro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrBro.Click
        SupExtWebBrowser.SendToBrowser(WebWin)
    End Sub

    Private Sub TbrCpy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrCpy.Click
        SupExtWebBrowser.SendToClipboard(WebWin)
    End Sub

    Private Sub TbrExl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrExl.Click
        SupExtWebBrowser.SendToExcel(WebWin)
    End Sub

    ''' <summary>
    ''' The export helpers take a grid, so the table is copied into a throwaway DataGridView;
    ''' AllowUserToAddRows is turned off first so the empty new-row line is not exported.
    ''' </summary>
    Private Sub TbrExp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrExp.Click
        If RepTbl IsNot Nothing Then
            ' Send to File
            Using ExpGrd As New DataGridView
                ExpGrd.AllowUserToAddRows = False
                SupExtDataGrid.FillFromData(ExpGrd, RepTbl)
                SupExtDataGrid.SendToFile(ExpGrd)
            End Using
        Else
            MsgBox("No Report Data Generated", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub

    Private Sub TbrMtx_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrMtx.Click
        SupExtWebBrowser.SendToMtext(WebWin)
    End Sub

    Private Sub TbrSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrSav.Click
        WebWin.ShowSaveAsDialog()
    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        ' The form is hidden while the table is sent to the drawing and shown again afterwards.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Using RepGrd As New DataGridView
            SupExtDataGrid.FillFromData(RepGrd, RepTbl)
            SupExtDataGrid.SendToTable(RepGrd)
        End Using

        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
    End Sub

    Private Sub TbrWrd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrWrd.Click
        SupExtWebBrowser.SendToWord(WebWin)
    End Sub

    ''' <summary>
    ''' Each style handler stores the setting in WebWin and re-renders the cached report; while
    ''' IsInit is True it does nothing.
    ''' </summary>
    Private Sub HtmBdr_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles HtmBdr.CheckedChanged
        If Not IsInit Then
            SupExtWebBrowser.SetReportBorder(WebWin, HtmBdr.Checked)
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

    Private Sub HtmFnt_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles HtmFnt.SelectedIndexChanged
        If Not IsInit Then
            SupExtWebBrowser.SetReportFont(WebWin, HtmFnt.Text)
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

    Private Sub HtmPad_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles HtmPad.SelectedIndexChanged
        If Not IsInit Then
            SupExtWebBrowser.SetReportPadding(WebWin, HtmPad.Text)
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

    Private Sub HtmSiz_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles HtmSiz.SelectedIndexChanged
        If Not IsInit Then
            ' Only the first character of the selected item text is stored as the size.
            SupExtWebBrowser.SetReportSize(WebWin, HtmSiz.Text.Substring(0, 1))
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

    Private Sub NumDec_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles NumDec.SelectedIndexChanged
        If Not IsInit Then
            SupExtWebBrowser.SetReportDecimals(WebWin, NumDec.Text)
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

    Private Sub UseCom_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UseCom.CheckedChanged
        If Not IsInit Then
            SupExtWebBrowser.SetReportCommas(WebWin, UseCom.Checked)
            SupExtWebBrowser.ReportGenerate(WebWin, RepTit, RepHdr, RepTbl, Nothing)
        End If
    End Sub

End Class
