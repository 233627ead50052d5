' Builds the descriptive text of a polyline boundary from templates held in VarDic. It writes an
' opening clause for the first vertex and then one call per segment, handling straight legs and
' arcs separately. Arcs are classed as tangent, compound, reverse or non-tangent by comparing them
' with the segment before. That comparison depends on state carried between iterations: the
' previous point, the point before it, the previous arc's center and the previous bulge. A closed
' polyline seeds this state from its closing segment before the loop. When PriBnd is set, the same
' pass also writes raw traverse records and walks the calls from the start point to measure
' closure, sending the records to the clipboard or a file and the closure figures to the form.
Option Explicit On
Option Infer On

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Panel for the closure figures; at the end of Poly2String its Enabled state is set to PrcClo,
    ''' so it is usable only after a run that computed closure.
    ''' </summary>
    Friend WithEvents CloLyo As System.Windows.Forms.TableLayoutPanel

    ''' <summary>
    ''' Described points searched along each straight leg whose template has [PntDesc]-style pass
    ''' points; each entry supplies LocEas, LocNor and DesStr.
    ''' </summary>
    Private DesCol As List(Of PntDesRec)

    ''' <summary>
    ''' Returns the joined description of PrcPln. Vertex 0 is read unconditionally, so the polyline
    ''' needs at least one vertex. PriBnd adds the raw records and the closure computation to the
    ''' same pass.
    ''' </summary>
    Private Function Poly2String(ByVal PrcPln As Polyline, Optional ByVal PriBnd As Boolean = False) As String

        Dim BndStr As String = "", BrgStr As String = ""
        ' NumVer is the loop bound. For a closed polyline it is raised by one so the closing
        ' segment gets its own iteration.
        Dim NumVer As Integer = PrcPln.NumberOfVertices
        Dim PrvArc As Boolean
        Dim NxtPnt As Point3d, CurPnt As Point3d, PrvCen As Point3d, StaPnt As Point3d
        Dim PrvPnt As Point3d, LasPnt As Point3d, FirPnt As Point3d, ClsPnt As Point3d
        Dim CurBlg As Double, PrvBlg As Double = 0, CenX As Double, CenY As Double, LegDis As Double, ClsDis As Double = 0
        Dim LinStr As String, BegStr As String, SegStr As String

        ' A closed polyline's first segment follows its closing segment, so the point before it
        ' and any closing arc are loaded here for the first tangency test.
        If PrcPln.Closed Then
            LasPnt = PrcPln.GetPoint3dAt(NumVer - 1)
            CurBlg = PrcPln.GetBulgeAt(NumVer - 1)
            If CurBlg <> 0 Then
                PrvPnt = PrcPln.GetPoint3dAt(NumVer - 1)
                CurPnt = PrcPln.GetPoint3dAt(0)
                ' The center lies off the chord midpoint along the chord's perpendicular by (1/b −
                ' b)/4 of the chord vector. For example, bulge 1 (a half circle) gives PrvSag 0,
                ' so the center is the chord midpoint.
                Dim PrvSag As Double = (1 / CurBlg - CurBlg) * 0.5
                CenX = (PrvPnt.X + CurPnt.X - (CurPnt.Y - PrvPnt.Y) * PrvSag) / 2
                CenY = (PrvPnt.Y + CurPnt.Y + (CurPnt.X - PrvPnt.X) * PrvSag) / 2
                PrvCen = New Point3d(CenX, CenY, 0.0)
                PrvBlg = CurBlg
                PrvArc = True
            End If
            NumVer += 1
        Else
            ' Sentinel meaning that no segment precedes the first one. The first arc tests for it
            ' and gets an undecided tangency word.
            LasPnt = New Point3d(-999999999.0, -999999999.0, 0.0)
            PrvArc = False
        End If

        LinStr = ""
        BegStr = CStr(VarDic("BegTpl"))
        FirPnt = PrcPln.GetPoint3dAt(0)

        ' The point description is looked up only when the template asks for it; GetPointDes
        ' searches within the DesRad radius.
        If InStr(BegStr, "[PntDesc]") > 0 Then
            SegStr = ""
            SegStr = GetPointDes(FirPnt.Y, FirPnt.X, CDbl(VarDic("DesRad")))
            BegStr = BegStr.Replace("[PntDesc]", SegStr.ToCase(CInt(VarDic("DesCas"))))
        End If

        BegStr = BegStr.Replace("[PntNorth]", SpecFormat(FirPnt.Y, CrdMsk, CBool(VarDic("WrdCrd"))))
        BegStr = BegStr.Replace("[PntEast]", SpecFormat(FirPnt.X, CrdMsk, CBool(VarDic("WrdCrd"))))

        Dim AliSta As Double, AliOff As Double
        ' Station and offset are used only when an alignment is picked and StationOffset succeeds.
        ' Otherwise the alignment placeholders and braces stay in the text.
        If Me.AliLst.SelectedIndex > -1 AndAlso Alignments.StationOffset(Alignments.GetObjectId(Me.AliLst.Text), FirPnt.Y, FirPnt.X, AliSta, AliOff) Then
            ' Valid unless the tolerance is positive and the offset exceeds it; a tolerance of 0
            ' accepts any offset. For example, with TolVal 5 and AliOff −7.2 the result is
            ' invalid.
            Dim Valid As Boolean = CType(IIf(Convert.ToDouble(Me.TolVal.Value) > 0.0 AndAlso Math.Abs(AliOff) > Convert.ToDouble(Me.TolVal.Value), False, True), Boolean)
            If Valid Then
                ' With a "|" in the list text, the name starts two characters after the bar, so
                ' "Main | Road 1" gives "Road 1".
                BegStr = BegStr.Replace("[AliName]", CStr(IIf(Me.AliLst.Text.Contains("|"), Me.AliLst.Text.Substring(Me.AliLst.Text.IndexOf("|") + 2), Me.AliLst.Text)))
                BegStr = BegStr.Replace("[AliSide]", CStr(IIf(AliOff < 0.0, "left", "right")))
                BegStr = BegStr.Replace("[AliStation]", AliSta.ToString(MapDefault.AliStaFmt))
                BegStr = BegStr.Replace("[AliOffset]", Format(AliOff, DisMsk))
                ' Braces mark the optional alignment text. When the offset is valid they are
                ' removed and their content is kept; otherwise the braced part is passed to
                ' Extract.
                BegStr = BegStr.Replace("{", "").Replace("}", "")
            ElseIf BegStr.Contains("{") AndAlso BegStr.Contains("}") Then
                BegStr = BegStr.Extract("{", "}")
            End If
        End If

        LinStr &= BegStr
        ' PrvPnt is the start of the current segment throughout the loop.
        PrvPnt = FirPnt

        ' Raw records begin with the point-of-beginning record, and the closure walk starts at the
        ' first vertex with a running total of 0.
        If PriBnd Then
            BndStr = "SP,PN1,N " & Format(FirPnt.Y, "0.0000") & ",E " & Format(FirPnt.X, "0.0000") & ",EL0,--POB"
            ClsDis = 0.0
            StaPnt = FirPnt
            ClsPnt = StaPnt
        End If

        ' Segment Ptr1 runs from vertex Ptr1−1 to vertex Ptr1 and uses the bulge stored at its
        ' start vertex.
        For Ptr1 As Integer = 1 To NumVer - 1
            CurBlg = PrcPln.GetBulgeAt(Ptr1 - 1)
            ' The extra closing iteration has no vertex at Ptr1, so that segment ends back at the
            ' first vertex.
            If PrcPln.Closed And Ptr1 = (NumVer - 1) Then
                CurPnt = FirPnt
            Else
                CurPnt = PrcPln.GetPoint3dAt(Ptr1)
            End If

            If CurBlg = 0 Then
                SegStr = CStr(VarDic("LinSeg"))

                SegStr = SegStr.Replace("[NorAzi]", SpecDmsAng(Azimuth(PrvPnt, CurPnt), CInt(VarDic("PrcAng"))))
                SegStr = SegStr.Replace("[SouAzi]", SpecDmsAng(AzimuthSouth(Azimuth(PrvPnt, CurPnt)), CInt(VarDic("PrcAng"))))
                SegStr = SegStr.Replace("[Bearing]", SpecBearing(Azimuth(PrvPnt, CurPnt), CInt(VarDic("PrcAng"))))
                SegStr = SegStr.Replace("[CallNum]", Format(Ptr1, "0"))
                SegStr = SegStr.Replace("[CardMaj]", Cardinal(Azimuth(PrvPnt, CurPnt), False))
                SegStr = SegStr.Replace("[CardMin]", Cardinal(Azimuth(PrvPnt, CurPnt), True))
                SegStr = SegStr.Replace("[Distance]", SpecFormat(Distance(PrvPnt, CurPnt, False), DisMsk, CBool(VarDic("WrdDis"))))
                SegStr = SegStr.Replace("[DistanceW]", SpecFormat(Distance(PrvPnt, CurPnt, False), DisMsk, True))
                ' 3.280839895013123 is the number of feet in a meter: the F form multiplies by it
                ' and the M form divides by it.
                SegStr = SegStr.Replace("[DistanceF]", SpecFormat(Distance(PrvPnt, CurPnt, False) * 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                SegStr = SegStr.Replace("[DistanceM]", SpecFormat(Distance(PrvPnt, CurPnt, False) / 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))

                If SegStr.Contains("[PassPnts]") Then

                    Dim PasBas As String = ""
                    Dim PasStr As String = CStr(VarDic("PasStr"))
                    Dim PasAzi As Double = Azimuth(PrvPnt, CurPnt)
                    Dim PasDis As Double = Distance(PrvPnt, CurPnt, False)
                    Dim SegCol As New SortedDictionary(Of Double, String)

                    For Ptr2 As Integer = 0 To DesCol.Count - 1

                        Dim TesPnt As New Point3d(DesCol.Item(Ptr2).LocEas, DesCol.Item(Ptr2).LocNor, 0.0)
                        Dim TesAzi As Double = Azimuth(PrvPnt, TesPnt)
                        Dim TesDis As Double = Distance(PrvPnt, TesPnt, False)

                        ' A described point counts as passed when its direction from the leg start
                        ' matches the leg azimuth within 1e-8 and it is nearer than the leg's end.
                        ' Points behind the start have the opposite azimuth and are excluded.
                        If TesAzi.FuzzEqual(PasAzi, 0.00000001) AndAlso TesDis < PasDis Then
                            ' Equal distances are nudged apart so each point keeps its own key;
                            ' the SortedDictionary then lists the points in order from the leg
                            ' start.
                            Do While SegCol.ContainsKey(TesDis)
                                TesDis += 0.00000001
                            Loop
                            SegCol.Add(TesDis, DesCol.Item(Ptr2).DesStr)
                        End If

                    Next Ptr2

                    ' PasStr is split at its first " a ". The text before becomes the prefix, and
                    ' the text after becomes the per-point template with ")" removed, to be
                    ' restored once at the end.
                    Dim ThrPos As Integer = PasStr.IndexOf(" a ")
                    Dim PrePas As String = PasStr.Substring(0, ThrPos).Trim
                    Dim PosPas As String = PasStr.Substring(ThrPos).Trim.Replace(")", "")

                    ' With no points found, [PassPnts] is replaced by an empty string.
                    If SegCol.Count > 0 Then

                        PasBas = PrePas
                        Dim SegCnt As Integer = 0

                        ' Each point appends a filled copy of the template, with commas between
                        ' copies but none after the last. Two points give "prefix first, second".
                        For Each PasPnt As KeyValuePair(Of Double, String) In SegCol
                            Dim PasTmp As String = PosPas
                            PasTmp = PasTmp.Replace("{Distance}", SpecFormat(PasPnt.Key, DisMsk, CBool(VarDic("WrdDis"))))
                            PasTmp = PasTmp.Replace("{PntDesc}", PasPnt.Value)
                            PasBas &= " " & PasTmp
                            If SegCol.Count > 1 And SegCnt < (SegCol.Count - 1) Then PasBas &= ","
                            SegCnt += 1
                        Next

                        If PasStr.EndsWith(")") Then PasBas &= ")"

                    End If

                    SegStr = SegStr.Replace("[PassPnts]", PasBas)

                End If

                If PriBnd Then
                    ' The record and the closure walk format the same azimuth with different final
                    ' FmtBearing arguments; the walk converts its text back through Brg2Az.
                    Dim TmpBrg As String = FmtBearing(Azimuth(PrvPnt, CurPnt), 0, 1)
                    Dim TmpDis As String = Format(Distance(PrvPnt, CurPnt, False), DisMsk)
                    Dim TmpSeg As String = "TR,OP" & Format(Ptr1, "0") & ",FP" & Format(Ptr1 + 1, "0") & ",BR" & TmpBrg & ",VA0,HD" & TmpDis & ",--Line Call"
                    BndStr &= vbCrLf & TmpSeg
                    BrgStr = FmtBearing(Azimuth(PrvPnt, CurPnt), 0, 0)
                    TmpDis = Format(Distance(PrvPnt, CurPnt, False), DisMsk)
                    ' LegDis, the leg's distance, is parsed back from the DisMsk-formatted
                    ' text, and the bearing below from the formatted bearing, so the closure
                    ' measures the calls as written, not the exact geometry.
                    LegDis = TmpDis.ToDouble
                    ClsDis += LegDis
                    ClsPnt = PntPolar(ClsPnt, Brg2Az(BrgStr), LegDis, Double.MinValue)
                End If

                ' Clearing these makes the next arc compare itself with this straight leg instead
                ' of an earlier arc.
                PrvBlg = 0.0
                PrvArc = False

            Else
                ' GenCurve derives the center, intersection point, chord and lengths from the two
                ' ends and the bulge, and is disposed when the Using block ends.
                Using CurArc As New GenCurve(PrvPnt, CurPnt, CurBlg)

                    Dim PoiChk As Boolean = CBool(VarDic("PoiChk"))
                    ' TanTol is in arc seconds and is converted to degrees; for example, 5 seconds
                    ' gives about 0.001389 degrees.
                    Dim AngTol As Double = CDbl(VarDic("TanTol")) / 3600
                    Dim MyCrc As Boolean

                    ' The first segment of an open polyline has nothing to compare with, so the
                    ' word "tangent" is replaced by bold question marks.
                    If LasPnt.Y = -999999999.0 And LasPnt.X = -999999999.0 Then
                        SegStr = CStr(VarDic("CrvTan")).Replace("tangent", "<b>???????</b>")
                    Else
                        MyCrc = False
                        If PrvArc Then
                            ' The angle at the shared point between the previous center and this
                            ' center is accepted near 0, 90, 180, 270 or 360 degrees within
                            ' AngTol.
                            Dim TotAng As Double = Math.Abs(AngleInt(PrvPnt, PrvCen, CurArc.CenPnt))
                            Dim QuaTst As Double = 0.0
                            While QuaTst <= 360.0
                                If TotAng.FuzzEqual(QuaTst, AngTol) Then MyCrc = True
                                QuaTst += 90.0
                            End While
                        Else
                            If PoiChk Then
                                ' With PoiChk set, the arc counts as tangent when its intersection
                                ' point lies straight ahead of the previous line, that is, when
                                ' the angle is near 180.
                                If Math.Abs(AngleInt(PrvPnt, LasPnt, CurArc.IntPnt)).FuzzEqual(180.0, AngTol) Then MyCrc = True
                            End If
                            If Not MyCrc Then
                                ' Otherwise, the radius to the new center must stand square to the
                                ' previous line, at 90 or 270 degrees.
                                Dim TotAng As Double = Math.Abs(AngleInt(PrvPnt, LasPnt, CurArc.CenPnt))
                                If TotAng.FuzzEqual(90.0, AngTol) Then MyCrc = True
                                If TotAng.FuzzEqual(270.0, AngTol) Then MyCrc = True
                            End If
                        End If
                        If MyCrc Then
                            ' A tangent arc whose bulge sign differs from the previous bulge by
                            ' SignCompare uses the reverse template.
                            If Not SignCompare(CurBlg, PrvBlg) Then
                                SegStr = CStr(VarDic("CrvRev"))
                            Else
                                ' A tangent arc after an arc is compound, and after a straight leg
                                ' it is tangent.
                                If PrvArc AndAlso MyCrc Then
                                    SegStr = CStr(VarDic("CrvCom"))
                                Else
                                    SegStr = CStr(VarDic("CrvTan"))
                                End If
                            End If
                        Else
                            ' Arcs that fail every test use the non-tangent template.
                            SegStr = CStr(VarDic("CrvNon"))
                        End If
                    End If

                    SegStr = SegStr.Replace("[CallNum]", Format(Ptr1, "0"))
                    SegStr = SegStr.Replace("[CardMaj]", Cardinal(CurArc.ChdAzi, False))
                    SegStr = SegStr.Replace("[CardMin]", Cardinal(CurArc.ChdAzi, True))
                    SegStr = SegStr.Replace("[CenNorth]", SpecFormat(CurArc.CenPnt.Y, CrdMsk, CBool(VarDic("WrdCrd"))))
                    SegStr = SegStr.Replace("[CenEast]", SpecFormat(CurArc.CenPnt.X, CrdMsk, CBool(VarDic("WrdCrd"))))
                    SegStr = SegStr.Replace("[IntNorth]", SpecFormat(CurArc.IntPnt.Y, CrdMsk, CBool(VarDic("WrdCrd"))))
                    SegStr = SegStr.Replace("[IntEast]", SpecFormat(CurArc.IntPnt.X, CrdMsk, CBool(VarDic("WrdCrd"))))
                    SegStr = SegStr.Replace("[ArcLength]", SpecFormat(CurArc.ArcLen, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ArcLengthF]", SpecFormat(CurArc.ArcLen * 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ArcLengthM]", SpecFormat(CurArc.ArcLen / 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ArcLengthW]", SpecFormat(CurArc.ArcLen, DisMsk, True))
                    SegStr = SegStr.Replace("[BrgBegInt]", SpecBearing(Azimuth(CurArc.BegPnt, CurArc.IntPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[BrgIntEnd]", SpecBearing(Azimuth(CurArc.IntPnt, CurArc.EndPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[BrgCenBeg]", SpecBearing(Azimuth(CurArc.CenPnt, PrvPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[BrgBegCen]", SpecBearing(Azimuth(PrvPnt, CurArc.CenPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[BrgCenEnd]", SpecBearing(Azimuth(CurArc.CenPnt, CurPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[ChordBrg]", SpecBearing(CurArc.ChdAzi, CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[ChordDis]", SpecFormat(CurArc.ChdDis, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ChordDisF]", SpecFormat(CurArc.ChdDis * 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ChordDisM]", SpecFormat(CurArc.ChdDis / 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[ChordNor]", SpecDmsAng(CurArc.ChdAzi, CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[ChordSou]", SpecDmsAng(AzimuthSouth(CurArc.ChdAzi), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[ConcDir]", SpecBearing(Azimuth(CurArc.ArcMid, CurArc.CenPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[ConcCardMaj]", Cardinal(Azimuth(CurArc.ArcMid, CurArc.CenPnt), False))
                    SegStr = SegStr.Replace("[ConcCardMin]", Cardinal(Azimuth(CurArc.ArcMid, CurArc.CenPnt), True))
                    SegStr = SegStr.Replace("[External]", SpecFormat(CurArc.ExtDis, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[IntAngle]", SpecDmsAng(Rad2Deg(CurArc.IntAng), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[MidOrd]", SpecFormat(CurArc.MidOrd, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[NorBegCen]", SpecDmsAng(Azimuth(PrvPnt, CurArc.CenPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[NorCenEnd]", SpecDmsAng(Azimuth(CurArc.CenPnt, CurPnt), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[Radius]", SpecFormat(CurArc.Radius, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[RadiusF]", SpecFormat(CurArc.Radius * 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[RadiusM]", SpecFormat(CurArc.Radius / 3.280839895013123, DisMsk, CBool(VarDic("WrdDis"))))
                    SegStr = SegStr.Replace("[RadiusW]", SpecFormat(CurArc.Radius, DisMsk, True))
                    SegStr = SegStr.Replace("[RevNon]", CStr(IIf(SignCompare(CurBlg, PrvBlg), "", "reverse")))
                    SegStr = SegStr.Replace("[SouBegCen]", SpecDmsAng(AzimuthSouth(Azimuth(PrvPnt, CurArc.CenPnt)), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[SouCenEnd]", SpecDmsAng(AzimuthSouth(Azimuth(CurArc.CenPnt, CurPnt)), CInt(VarDic("PrcAng"))))
                    SegStr = SegStr.Replace("[Tangent]", SpecFormat(CurArc.TanLen, DisMsk, CBool(VarDic("WrdDis"))))
                    ' A negative bulge runs clockwise, so the call reads "right".
                    SegStr = SegStr.Replace("[TurningLR]", CStr(IIf(CurBlg < 0, "right", "left")))

                    If PriBnd Then
                        Dim TmpBrg As String = FmtBearing(Azimuth(PrvPnt, CurPnt), 0, 1)
                        Dim TmpDis As String = Format(Distance(PrvPnt, CurPnt, False), DisMsk)
                        ' Arcs enter the raw records and the closure walk as their chords, so they
                        ' carry a chord bearing and chord distance.
                        Dim TmpSeg As String = "TR,OP" & Format(Ptr1, "0") & ",FP" & Format(Ptr1 + 1, "0") & ",BR" & TmpBrg & ",VA0,HD" & TmpDis & ",--Chord Call"
                        BndStr &= vbCrLf & TmpSeg
                        BrgStr = FmtBearing(Azimuth(PrvPnt, CurPnt), 0, 0)
                        TmpDis = Format(Distance(PrvPnt, CurPnt, False), DisMsk)
                        LegDis = TmpDis.ToDouble
                        ClsDis += TmpDis.ToDouble
                        ClsPnt = PntPolar(ClsPnt, Brg2Az(BrgStr), LegDis, Double.MinValue)
                    End If

                    ' The center and bulge are kept for the next segment's tangency and reverse
                    ' tests.
                    PrvCen = CurArc.CenPnt
                    PrvBlg = CurBlg
                    PrvArc = True

                End Using
            End If

            ' The window shifts forward: the old start becomes the point before, and this
            ' segment's end becomes the next start.
            LasPnt = PrvPnt
            PrvPnt = CurPnt

            ' The closing segment ends with EndStr instead of the start point's coordinates and
            ' alignment data.
            If Ptr1 = (NumVer - 1) And PrcPln.Closed Then
                If VarDic("EndStr").ToString.IsValid Then
                    If InStr(SegStr, "[PntDesc]") > 0 Then
                        SegStr = SegStr.Replace("[PntDesc]", CStr(VarDic("EndStr")))
                        ' EndStr replaces [PntDesc], and "to a" is shortened to "to" before it.
                        SegStr = SegStr.Replace("to a", "to")
                    ElseIf SegStr.EndsWith(";") Then
                        ' When EndStr already begins with "to" in any case, no second "to" is
                        ' inserted after the semicolon is dropped.
                        If CStr(VarDic("EndStr")).ToUpper.Trim.StartsWith("TO") Then
                            SegStr = Mid(SegStr, 1, Len(SegStr) - 1) & " " & VarDic("EndStr")
                        Else
                            SegStr = Mid(SegStr, 1, Len(SegStr) - 1) & " to " & VarDic("EndStr")
                        End If
                    Else
                        SegStr = SegStr & " to " & VarDic("EndStr")
                    End If
                    If Me.AliLst.SelectedIndex > -1 Then
                        ' With an alignment picked, the text is cut right after the first EndStr,
                        ' dropping what follows. A position of 0 or −1 leaves the text unchanged.
                        Dim EndPos As Integer = SegStr.IndexOf(VarDic("EndStr"))
                        If EndPos > 0 Then
                            EndPos += VarDic("EndStr").Length
                            SegStr = SegStr.Substring(0, EndPos)
                        End If
                    End If
                End If
            Else
                ' NxtPnt is the segment's end vertex; its coordinates, description and alignment
                ' data complete this call.
                NxtPnt = PrcPln.GetPoint3dAt(Ptr1)

                SegStr = SegStr.Replace("[PntNorth]", SpecFormat(NxtPnt.Y, CrdMsk, CBool(VarDic("WrdCrd"))))
                SegStr = SegStr.Replace("[PntEast]", SpecFormat(NxtPnt.X, CrdMsk, CBool(VarDic("WrdCrd"))))

                If InStr(SegStr, "[PntDesc]") > 0 Then
                    Dim NxtDes As String = GetPointDes(NxtPnt.Y, NxtPnt.X, CDbl(VarDic("DesRad")))
                    SegStr = SegStr.Replace("[PntDesc]", NxtDes.ToCase(CInt(VarDic("DesCas"))))
                End If

                Dim NxtSta As Double, NxtOff As Double
                If Me.AliLst.SelectedIndex > -1 AndAlso Alignments.StationOffset(Alignments.GetObjectId(Me.AliLst.Text), NxtPnt.Y, NxtPnt.X, NxtSta, NxtOff) Then
                    Dim Valid As Boolean = CType(IIf(Convert.ToDouble(Me.TolVal.Value) > 0.0 AndAlso Math.Abs(NxtOff) > Convert.ToDouble(Me.TolVal.Value), False, True), Boolean)
                    If Valid Then
                        SegStr = SegStr.Replace("[AliName]", CStr(IIf(Me.AliLst.Text.Contains("|"), Me.AliLst.Text.Substring(Me.AliLst.Text.IndexOf("|") + 2), Me.AliLst.Text)))
                        SegStr = SegStr.Replace("[AliSide]", CStr(IIf(NxtOff < 0.0, "left", "right")))
                        SegStr = SegStr.Replace("[AliStation]", Format(NxtSta, MapDefault.AliStaFmt))
                        SegStr = SegStr.Replace("[AliOffset]", Format(NxtOff, DisMsk))
                        SegStr = SegStr.Replace("{", "").Replace("}", "")
                    ElseIf SegStr.Contains("{") AndAlso SegStr.Contains("}") Then
                        SegStr = SegStr.Extract("{", "}")
                    End If
                End If

            End If

            ' LinBrk gives the number of "<br>" tags placed before each call; 0 joins calls with a
            ' single space.
            If VarDic("LinBrk") > 0 Then
                For Ptr3 As Int16 = 1 To CShort(VarDic("LinBrk"))
                    LinStr &= "<br>"
                Next
                LinStr &= SegStr
            Else
                LinStr &= " " & SegStr
            End If

        Next

        If PriBnd Then
            ' RawOpt 1 copies the records, with a trailing line break, to the clipboard. RawOpt 2
            ' overwrites a file with the .RW5 extension beside the drawing. Other values output
            ' nothing.
            Select Case VarDic("RawOpt")
                Case 1
                    BndStr &= vbCrLf
                    My.Computer.Clipboard.SetText(BndStr)
                Case 2
                    Dim OutPth As String = IO.Path.ChangeExtension(DwgFull(ActEdt()), ".RW5")
                    Using ToWrt As New IO.StreamWriter(OutPth, False, System.Text.Encoding.Default)
                        ToWrt.WriteLine(BndStr)
                        ToWrt.Close()
                    End Using
            End Select

            If PrcClo Then

                Dim CloAry As New List(Of String)
                ' ClosureFill receives the figures in this order: north difference, east
                ' difference, direction from the walked end back to the start, misclosure, total
                ' length and ratio.
                CloAry.Add(Math.Abs(ClsPnt.Y - StaPnt.Y).ToString("0.000000"))
                CloAry.Add(Math.Abs(ClsPnt.X - StaPnt.X).ToString("0.000000"))
                CloAry.Add(FmtDmsAng(Azimuth(ClsPnt, StaPnt), CInt(VarDic("PrcAng"))))
                Dim MisDis As Double = Distance(ClsPnt, StaPnt, False)
                CloAry.Add(MisDis.ToString("0.000000"))
                CloAry.Add(ClsDis.ToString("0.000"))
                ' Ratio is total length over misclosure. For example, 1000 over 0.02 gives
                ' "1/50000". A zero misclosure keeps "1/Infinity", and any ratio above a million
                ' is shown as "1/1000000+".
                Dim MapPrc As String = "1/Infinity"
                If MisDis > 0.0 Then
                    Dim ErrRto As Double = ClsDis / MisDis
                    If ErrRto > 1000000.0 Then
                        MapPrc = "1/1000000+"
                    Else
                        MapPrc = "1/" & ErrRto.ToString("0")
                    End If
                End If
                CloAry.Add(MapPrc)

                ClosureFill(CloAry)
                Me.CloLyo.ResumeLayout()

            End If

        End If

        ' Part name and description are filled once over the joined text, so they can appear in
        ' any template.
        LinStr = LinStr.Replace("[ParName]", ParNam)
        LinStr = LinStr.Replace("[ParDesc]", ParDes)
        LinStr = LinStr.Replace("&nbsp;", " ")
        ' This is a single pass: four spaces become two, and three spaces become two.
        LinStr = LinStr.Replace("  ", " ")
        ' A positive DesCas applies the case setting to the whole text, after each description had
        ' already been cased on its own.
        If VarDic("DesCas") > 0 Then LinStr = LinStr.ToCase(CInt(VarDic("DesCas")))

        Me.CloLyo.Enabled = PrcClo
        ' DoEvents lets the form process pending messages, including the panel state change,
        ' before the text is returned.
        DoEvents()

        Return LinStr

    End Function

End Class
