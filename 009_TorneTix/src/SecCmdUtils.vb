' Provides four editor commands that move cross-section data between the drawing and HEC-RAS text
' files or a report grid. HecRasExport gathers an alignment, optional bank polylines, a surface
' and a sample series, and builds the geometry file line by line in a list. HecRasImport reads an
' exported file twice: the first pass draws labelled polylines, and the second builds TIN
' surfaces, a boundary and levee polylines. PolyProperties stamps 3D polylines that cross an
' alignment with station and length XData, and SampleExport reports offset and elevation pairs
' along each sample. Every station and offset comes from Alignments.StationOffset, which is always
' called with Y before X.
#Region "Imports Statements"

Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports BDB = Teigha.DatabaseServices
Imports BA = Bricscad.ApplicationServices
Imports BE = Bricscad.EditorInput
Imports TG = Teigha.Geometry

Imports System.Text
Imports System.Windows.Forms

#End Region

''' <summary>
''' The module has no fields, so each command keeps its working state in locals and every run starts
''' fresh.
''' </summary>
Module SecCmdUtils

    ''' <summary>
    ''' Prompts in a fixed order: alignment, optional bank polylines, surface, then series name. Any
    ''' step that fails ends the command quietly, and the file is written only when the save dialog
    ''' is confirmed.
    ''' </summary>
    Public Sub HecRasExport()

        Call SetCommandHelp(ActEdt, "")

        Dim oAlignInfo As Alignments.AlignInfo = Alignments.SelectAlignment

        ' Returns before any other prompt, so cancelling the alignment pick leaves the drawing
        ' untouched.
        If Not oAlignInfo.HorOid.IsValid Then Return

        Dim oPLineLeftOid As ObjectId = ObjectId.Null
        Dim oPLineRightOid As ObjectId = ObjectId.Null

        Dim oTypSvs As New List(Of TypedValue)

        Call EchoString(ActEdt, "DS> Optional Bank Polylines ...", True)

        ' Matches lightweight polylines only, so heavy 2D and 3D polylines cannot be chosen as
        ' bank lines.
        oTypSvs.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))

        Dim oSelFil As New Bricscad.EditorInput.SelectionFilter(oTypSvs.ToArray)

        Dim oPmtSelRes As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection(oSelFil)

        ' A cancelled or empty selection leaves Value as Nothing, and both bank ids then stay
        ' Null, which turns off all bank output further down.
        If oPmtSelRes.Value IsNot Nothing Then

            Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each oObjId As ObjectId In oPmtSelRes.Value.GetObjectIds

                    ' GetObject resolves through the transaction started just above, so this loop
                    ' must stay inside that Using block.
                    Dim oPLine As Polyline = oObjId.GetObject(OpenMode.ForWrite)

                    ' Closed polylines are skipped; only open lines are treated as candidate
                    ' banks.
                    If Not oPLine.Closed Then

                        ' n_stat and n_offs are overwritten at each vertex; only the running sum
                        ' of offsets is kept.
                        Dim n_stat As Double = 0.0
                        Dim n_offs As Double = 0.0
                        Dim n_sums As Double = 0.0

                        With oPLine

                            For n As Integer = 0 To .NumberOfVertices - 1

                                Dim oP2D As Point2d = .GetPoint2dAt(n)

                                Call Alignments.StationOffset(oAlignInfo.HorOid, oP2D.Y, oP2D.X, n_stat, n_offs)

                                ' The sign of the summed vertex offsets decides the side. Offsets
                                ' -12, -9 and -15 sum to -36, so the line is left; a line that
                                ' straddles the centreline goes to whichever side outweighs. A
                                ' later line on the same side replaces an earlier one.
                                n_sums += n_offs

                            Next n

                        End With

                        '-- Determine if Left or Right of CL

                        If n_sums < 0.0 Then

                            oPLineLeftOid = oPLine.ObjectId

                        Else

                            oPLineRightOid = oPLine.ObjectId

                        End If

                    End If

                Next

                ' Commits the read of the bank lines; the selected polylines themselves are not
                ' changed.
                oTrans.Commit()

            End Using

        End If

        ' This transaction stays open until the file is written, and the later GetObject calls on
        ' the bank lines depend on it.
        Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

            '-- Choose SurNam and SerNam Here !!!

            Dim oSurInfo As Surfaces.SurfaceInfo = Surfaces.EditorSelect

            If oSurInfo.ValRes Then

                Dim sSerNam As String = ComSections.ChooseSeriesName(oAlignInfo.HorOid)

                If SupExtStrings.IsValid(sSerNam) Then

                    '-- First determine if we need to flip the samples
                    '-- Do we need to flip sections

                    Dim stkLines As New List(Of String)

                    ' Ground elevations at both ends of the alignment decide the direction. For
                    ' example, begin 120.4 and end 123.1 give true, so the banks are swapped and
                    ' every section's points are reversed.
                    Dim n_elev_of_begpoint = Surfaces.ElevAtPoint(oAlignInfo.BegPnt, oSurInfo.SurNam)
                    Dim n_elev_of_endpoint = Surfaces.ElevAtPoint(oAlignInfo.EndPnt, oSurInfo.SurNam)
                    Dim bl_needtoflip = n_elev_of_endpoint > n_elev_of_begpoint

                    '-- If need to flip swap Left with Right variables

                    If bl_needtoflip Then Call SupGenShared.SwapWith(oPLineLeftOid, oPLineRightOid)

                    ' Keys are stations. Sections are written in the order this dictionary yields
                    ' them, and the flip flag is passed on so the samples match the swapped banks.
                    Dim oDicStaSam As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(oAlignInfo.HorOid, sSerNam, bl_needtoflip)

                    If oDicStaSam.Count > 0 Then

                        ' From here on stkLines is filled; if no samples exist it stays empty and
                        ' the save dialog is never shown.
                        Call SupExtEditor.EchoString(ActEdt, "DS> Total of (" & oDicStaSam.Count & ") Sample Objects Found ...", False)

                        Dim sAliHan As String = SupExtObjectId.HandleString(oAlignInfo.HorOid)
                        Dim sSurHan As String = SupExtObjectId.HandleString(Surfaces.GetObjectId(oSurInfo.SurNam))

                        ' Joins the upper-cased handles of alignment and surface, so handles "1a3"
                        ' and "2f" give "1A3-2F". This name is reused as STREAM ID in every block.
                        Dim sGeoNam As String = sAliHan.ToUpper & "-" & sSurHan.ToUpper

                        stkLines.Add(sGeoNam)

                        stkLines.Add("")
                        ' Format "F" is the full date and time pattern of the current culture, so
                        ' this line's text varies with machine settings.
                        stkLines.Add("# Geometry input file created on " & Now.ToString("F"))
                        stkLines.Add("# by AlreMex (http://www.alremex.com) C3DTools/MapWorks products.")
                        stkLines.Add("")
                        stkLines.Add("BEGIN HEADER:")
                        stkLines.Add("  NUMBER OF REACHES: 1")
                        ' Equals the number of samples, matching the one CROSS-SECTION block
                        ' written for each sample below.
                        stkLines.Add("  NUMBER OF CROSS-SECTIONS: " & oDicStaSam.Count)
                        stkLines.Add("  UNITS: " & AppShared.InsUniDes)
                        stkLines.Add("END HEADER:")
                        stkLines.Add("")
                        stkLines.Add("BEGIN STREAM NETWORK:")

                        Dim lsnet_XYZ As New List(Of Point3d)

                        ' Takes the alignment polyline's vertices only, so a curved segment
                        ' contributes just its end vertices to the stream network.
                        Using oPoly As BDB.Polyline = Alignments.GetPolyLine(oAlignInfo.HorOid)

                            For k As Integer = 0 To oPoly.NumberOfVertices - 1

                                lsnet_XYZ.Add(oPoly.GetPoint3dAt(k))

                            Next

                            ' Replaces each vertex's Z with the surface elevation before the
                            ' ENDPOINT and CENTERLINE lines use it.
                            Call Surfaces.ElevatePoints(lsnet_XYZ, oSurInfo.SurNam)

                        End Using

                        ' ENDPOINT numbers run from 1, so FROM POINT 1 and TO POINT Count below
                        ' name the first and last vertex.
                        For i As Integer = 1 To lsnet_XYZ.Count

                            With lsnet_XYZ.Item(i - 1)

                                stkLines.Add(String.Format("  ENDPOINT: {0:F2}, {1:F2}, {2:F2}, {3}", .X, .Y, .Z, i))

                            End With

                        Next

                        stkLines.Add("")
                        stkLines.Add("REACH:")
                        stkLines.Add("  STREAM ID: " & sGeoNam)
                        stkLines.Add("  REACH ID: " & oAlignInfo.AliNam)
                        stkLines.Add("  FROM POINT: 1")
                        stkLines.Add("  TO POINT: " & lsnet_XYZ.Count)
                        stkLines.Add("")
                        stkLines.Add("  CENTERLINE:")

                        For i As Integer = 1 To lsnet_XYZ.Count

                            With lsnet_XYZ.Item(i - 1)

                                Dim n_sta As Double = 0.0 : Dim n_off As Double = 0.0

                                ' Each centerline vertex is written with its own alignment station
                                ' as the fourth value.
                                Call Alignments.StationOffset(oAlignInfo.HorOid, .Y, .X, n_sta, n_off)

                                stkLines.Add(String.Format("    {0:F2}, {1:F2}, {2:F2}, {3:F2}", .X, .Y, .Z, n_sta))

                            End With

                        Next

                        stkLines.Add("END:")
                        stkLines.Add("")
                        stkLines.Add("END STREAM NETWORK:")
                        stkLines.Add("")
                        stkLines.Add("BEGIN CROSS-SECTIONS:")
                        stkLines.Add("")

                        ' BEGIN CROSS-SECTIONS:
                        ' 
                        '   CROSS-SECTION:
                        '     STREAM ID: 2YR-COND
                        '     REACH ID: Canal Centerline
                        '     STATION: 0.0
                        '     BANK POSITIONS: 138.4, 317.22
                        '     REACH LENGTHS: 63.5702, 48.1708, 63.5702
                        '
                        '     CUT LINE:
                        '       752842.242, 3502879.726
                        '       752916.934, 3502850.851
                        '       753062.162, 3502788.995
                        '       753120.926, 3502770.886
                        '       753184.496, 3502764.219
                        '       753262.208, 3502744.38
                        '       753311.686, 3502731.727
                        '       753366.773, 3502751.233
                        '       753438.71, 3502776.729
                        ' 
                        '     SURFACE LINE:
                        '       2064.35, 7207.46
                        '       2072.28, 7206.23
                        '       2087.56, 7202.99
                        '       2093.52, 7201.09
                        '       2099.57, 7200.39
                        '       2106.00, 7199.85
                        '       2110.67, 7199.48
                        '       2115.24, 7199.88
                        '       2123.45, 7201.44
                        ' 
                        '   END:

                        Dim n_i As Integer = 0

                        ' Bank crossing points and bank distances for the current section; the
                        ' previous-point copies below let reach lengths be measured between
                        ' consecutive sections.
                        Dim n_secbnkpnt_lx As New Point3d
                        Dim n_secbnkpnt_rx As New Point3d
                        Dim n_secbnkdis_lx As Double = 0.0
                        Dim n_secbnkdis_rx As Double = 0.0

                        Dim n_prevpntleft_xx As New Point3d
                        Dim n_prevpntrghtxx As New Point3d
                        ' Station of the previous section, used for the channel reach length.
                        Dim n_priorstalenx3D As Double = 0.0

                        ' n_i counts processed sections; zero marks the first, which has no
                        ' predecessor for reach lengths.
                        For Each oPair As KeyValuePair(Of Double, ObjectId) In oDicStaSam

                            ' lsXYZ becomes the cut line and may lose a vertex or its Z. lsXYZprn
                            ' keeps the full sampled points, at the surface's elevation, for the
                            ' surface line.
                            Dim lsXYZ As List(Of Point3d) = ComSections.GetSamplePoints(oPair.Value, False)
                            ' Copied before ElevatePoints runs, so elevating lsXYZprn leaves lsXYZ
                            ' with the sample's own Z values.
                            Dim lsXYZprn As New List(Of Point3d)(lsXYZ.ToArray)
                            Call Surfaces.ElevatePoints(lsXYZprn, oSurInfo.SurNam)

                            '-- This logic now handles cutlines that intersect the Alignment more
                            '-- than once, which happen for sections at long tangent intersection points

                            Using oPollVoid As Polyline = Alignments.GetPolyLine(oAlignInfo.HorOid)

                                ' The section is flattened to Z 0, so the crossing with the
                                ' alignment is found in plan.
                                Using oSectPoly As Polyline = SupExtPoint3d.ToPolyline(SupExtPoint3d.Flattened(lsXYZprn, 0.0))

                                    Dim oP3dColl As New Point3dCollection

                                    ' OnBothOperands counts only crossings that lie within both
                                    ' curves, with no extension of either.
                                    oPollVoid.IntersectWith(oSectPoly, Intersect.OnBothOperands, oP3dColl, Nothing, Nothing)

                                    ' Only a single crossing is handled; with zero or several
                                    ' crossings the cut line is written unchanged.
                                    If oP3dColl.Count = 1 Then

                                        '-- Void will intersect at a single point
                                        '-- but cutline will intersect Void at two points (unless end on)

                                        Dim n_index As Integer = SupExtPoint3d.IndexOf(lsXYZprn, SupExtPoint3d.To2D(oP3dColl(0)))

                                        If n_index > -1 Then

                                            ' The index comes from the unflipped copy and is used
                                            ' on lsXYZ. This works only because both lists still
                                            ' hold the same points (in plan) in the same order here.
                                            Dim lsInXYZ As New List(Of Point3d)(New Point3d() {lsXYZ(n_index)})

                                            ' The vertex at the crossing is passed to
                                            ' RemoveInline, and the result is flattened, so the
                                            ' cut line loses its Z values here.
                                            lsXYZ = SupExtPoint3d.Flattened(SupExtPoint3d.RemoveInline(lsXYZ, lsInXYZ), 0.0)

                                        End If

                                    End If

                                End Using

                            End Using

                            ' Reversal comes after the crossing step, so the vertex index above
                            ' was still taken in the original order.
                            If bl_needtoflip Then

                                Call lsXYZ.Reverse()
                                Call lsXYZprn.Reverse()

                            End If

                            stkLines.Add("  CROSS-SECTION:")
                            stkLines.Add("    STREAM ID: " & sGeoNam)
                            stkLines.Add("    REACH ID: " & oAlignInfo.AliNam)
                            stkLines.Add(String.Format("    STATION: {0:F2}", oPair.Key))

                            ' Without either bank line, no BANK POSITIONS, REACH LENGTHS or place
                            ' markers are written for any section.
                            If (oPLineLeftOid.IsValid Or oPLineRightOid.IsValid) Then

                                ' -1 marks a bank that was not crossed; a real position is a
                                ' fraction from 0 to 1.
                                Dim n_perlef As Double = -1.0 : Dim n_perrgt As Double = -1.0
                                ' Reset for each section, so a bank with no crossing reports a
                                ' reach length of 0.
                                n_secbnkdis_lx = 0.0 : n_secbnkdis_rx = 0.0

                                ' Built from lsXYZ after any reversal, so positions are measured
                                ' from the first point of the cut line as written.
                                Using oSectPoly As Polyline = SupExtPoint3d.ToPolyline(SupExtPoint3d.Flattened(lsXYZ, 0.0))

                                    If oPLineLeftOid.IsValid Then

                                        Dim oP3d_coll As New Point3dCollection

                                        Dim oPollLeft As Polyline = oPLineLeftOid.GetObject(OpenMode.ForRead)

                                        ' ExtendArgument counts crossings on the extension of the
                                        ' bank line only. A bank line that stops short of a section can
                                        ' still give a position, but only a single crossing is
                                        ' accepted.
                                        oSectPoly.IntersectWith(oPollLeft, Intersect.ExtendArgument, oP3d_coll, Nothing, Nothing)

                                        ' More than one crossing is treated the same as none and
                                        ' leaves the sentinel in place.
                                        If oP3d_coll.Count = 1 Then

                                            ' Turns distance along the section into a fraction of
                                            ' its length: a crossing 30 along a 120-long section
                                            ' gives 0.25.
                                            n_perlef = oSectPoly.GetDistAtPoint(oP3d_coll(0)) / oSectPoly.Length
                                            n_secbnkpnt_lx = oP3d_coll(0)

                                            ' Distance along the bank line from the previous
                                            ' section's crossing to this one; the first section
                                            ' has no previous point, so it is skipped.
                                            If n_i > 0 Then n_secbnkdis_lx = SupExtCurve.Between(oPollLeft, n_prevpntleft_xx, n_secbnkpnt_lx)

                                        End If

                                    End If

                                    If oPLineRightOid.IsValid Then

                                        Dim oP3d_coll As New Point3dCollection

                                        Dim oPollRght As Polyline = oPLineRightOid.GetObject(OpenMode.ForRead)

                                        oSectPoly.IntersectWith(oPollRght, Intersect.ExtendArgument, oP3d_coll, Nothing, Nothing)

                                        If oP3d_coll.Count = 1 Then

                                            n_perrgt = oSectPoly.GetDistAtPoint(oP3d_coll(0)) / oSectPoly.Length
                                            n_secbnkpnt_rx = oP3d_coll(0)

                                            ' Same measure for the right bank, using the right
                                            ' line's previous crossing.
                                            If n_i > 0 Then n_secbnkdis_rx = SupExtCurve.Between(oPollRght, n_prevpntrghtxx, n_secbnkpnt_rx)

                                        End If

                                    End If

                                End Using

                                ' BANK POSITIONS is written only when both banks gave a fraction.
                                If n_perlef > -1.0 AndAlso CDbl(n_perrgt.ToString) > -1.0 Then

                                    stkLines.Add(String.Format("    BANK POSITIONS: {0:F4}, {1:F4}", n_perlef, n_perrgt))

                                End If

                                If n_i > 0 Then

                                    ' Lengths run from the previous section to this one: left
                                    ' bank, channel, right bank. Prior station 100 and current
                                    ' 163.57 give a channel length of 63.57.
                                    Dim s_lenstr As String = String.Format("    REACH LENGTHS: {0:F4}, {1:F4}, {2:F4}", n_secbnkdis_lx, Math.Abs(oPair.Key - n_priorstalenx3D), n_secbnkdis_rx)

                                    ' Searching from the end finds the newest marker, which
                                    ' belongs to the previous section, so its lengths land in its
                                    ' own block.
                                    For i As Integer = stkLines.Count - 1 To 0 Step -1

                                        If stkLines.Item(i) = "***LASTPLACEMARKER***" Then

                                            '-- Replace last place marker with completed string, bail

                                            stkLines.Item(i) = s_lenstr : Exit For

                                        End If

                                    Next

                                End If

                                ' The last section adds no marker, so every marker written is
                                ' replaced when the next section is processed.
                                If n_i < oDicStaSam.Count - 1 Then

                                    '-- More to process, add a place marker

                                    stkLines.Add("***LASTPLACEMARKER***")

                                End If

                            End If

                            stkLines.Add("")
                            stkLines.Add("    CUT LINE:")

                            ' Cut-line X and Y use default formatting at full precision, unlike
                            ' the F2 used elsewhere.
                            For Each p3d As Point3d In lsXYZ

                                With p3d

                                    stkLines.Add(String.Format("      {0}, {1}", .X, .Y))

                                End With

                            Next

                            stkLines.Add("")
                            stkLines.Add("    SURFACE LINE:")

                            ' The surface line writes X, Y and surface Z for each point of the
                            ' elevated copy.
                            For Each p3d As Point3d In lsXYZprn

                                With p3d

                                    stkLines.Add(String.Format("      {0:F2}, {1:F2}, {2:F2}", .X, .Y, .Z))

                                End With

                            Next

                            stkLines.Add("")
                            stkLines.Add("  END:")
                            stkLines.Add("")
                            stkLines.Add("")

                            '-- Set Prior variables

                            n_priorstalenx3D = oPair.Key
                            ' Bank points are not reset between sections, so a section with no
                            ' crossing keeps the last point found.
                            n_prevpntleft_xx = n_secbnkpnt_lx
                            n_prevpntrghtxx = n_secbnkpnt_rx

                            ' Incremented last, so n_i is 0 throughout the first section's
                            ' processing.
                            n_i += 1

                        Next

                        stkLines.Add("END CROSS-SECTIONS:")
                        stkLines.Add("")

                    Else

                        Call SupExtEditor.EchoString(ActEdt, "DS> No Sample Objects Found !!!", True)

                    End If

                    If stkLines.Count > 0 Then

                        Using ofdSaveFile As New SaveFileDialog

                            ofdSaveFile.Filter = "HEC-RAS Geometry Files (*.geo)|*.geo"

                            ofdSaveFile.Title = "Designate Output File"

                            ' Suggests the drawing's folder plus the alignment name with a .geo
                            ' extension.
                            ofdSaveFile.FileName = SupExtEditor.DwgPath(ActEdt) & oAlignInfo.AliNam & ".geo"

                            If ofdSaveFile.ShowDialog = DialogResult.OK Then

                                Call SupExtStrings.SaveFile(stkLines, ofdSaveFile.FileName)

                            End If

                        End Using

                    End If

                End If

            End If

            ' Committed on every path, including when the surface, the series or the save dialog
            ' is cancelled.
            oTrans.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Reads a HEC-RAS export twice. The first pass draws the CENTERLINE, CUT LINE and POLYGON
    ''' blocks as labelled polylines. The second pass tracks header and section state to collect cut
    ''' lines, bank and levee points, and water elevations for each profile, then builds one TIN per
    ''' profile, a closed boundary and the levee polylines.
    ''' </summary>
    Public Sub HecRasImport()

        Call SetCommandHelp(ActEdt, "")

        Using ofdDialog As New OpenFileDialog

            ' Only names ending in .RASexport.sdf are listed.
            ofdDialog.Filter = "HEC-RAS GIS Export Files (*.sdf)|*.RASexport.sdf"
            ofdDialog.Title = "Select Text File"

            If ofdDialog.ShowDialog = DialogResult.OK Then

                ' For "River.RASexport.sdf" this gives "River"; every layer created below starts
                ' with this name.
                Dim s_tinnam As String = System.IO.Path.GetFileNameWithoutExtension(ofdDialog.FileName).Replace(".RASexport", "")

                Dim lsLines As New List(Of String)(IO.File.ReadAllLines(ofdDialog.FileName))
                ' Block headers that start a run of point lines; a trimmed line is compared after
                ' upper-casing.
                Dim lsPltDes As New List(Of String)(New String() {"CENTERLINE:", "CUT LINE:", "POLYGON:"})

                Dim n_lin As Integer = 0
                Dim s_sta As String = ""
                Dim s_lin As String = ""
                Dim s_des As String = ""
                Dim n_sta As Double = -1.0

                Dim stkIsl As New List(Of KeyValuePair(Of String, List(Of Point3d)))

                Do While n_lin < lsLines.Count

                    s_lin = lsLines.Item(n_lin).Trim

                    ' A numeric station is reformatted with two decimals; a later PROFILE ID or
                    ' REACH ID line overwrites it with plain text.
                    If s_lin.ToUpper.StartsWith("STATION:") Then

                        n_sta = SupExtStrings.ToDouble(SupExtStrings.SplitLast(s_lin, ":"))
                        s_sta = n_sta.ToString("0.00")

                    ElseIf s_lin.ToUpper.StartsWith("PROFILE ID:") Then

                        s_sta = SupExtStrings.SplitLast(s_lin, ":").Trim

                    ElseIf s_lin.ToUpper.StartsWith("REACH ID:") Then

                        s_sta = SupExtStrings.SplitLast(s_lin, ":").Trim

                    ElseIf lsPltDes.Contains(s_lin.ToUpper) Then

                        ' Steps past the header line; the description drops its colon, so "CUT
                        ' LINE:" becomes "CUT LINE".
                        n_lin += 1 : s_des = s_lin.Replace(":", "")

                        Dim lsXYZ As New List(Of Point3d) : Dim looDone As Boolean = False

                        ' Point lines are read until the first line holding a colon, which ends
                        ' the block; n_lin is left pointing at that line.
                        Do While Not looDone

                            s_lin = lsLines.Item(n_lin)

                            If Not s_lin.Contains(":") Then

                                lsXYZ.Add(SupGenConvert.Str2P3D(s_lin, "XYZ"))

                                n_lin += 1

                            Else

                                looDone = True

                            End If

                        Loop

                        '-- Don't want to use a leading | unless station is there
                        '-- Tinleg handles like this, etc

                        s_des = CStr(IIf(SupExtStrings.IsValid(s_sta), s_des & "|" & s_sta, s_des))

                        ' The key takes the form "CUT LINE|105.00", or just the description when
                        ' no station or id was read.
                        stkIsl.Add(New KeyValuePair(Of String, List(Of Point3d))(s_des, lsXYZ))

                        ' Cleared so the next block gets a suffix only if a new station or id line
                        ' comes first.
                        s_sta = ""

                    End If

                    n_lin += 1

                Loop

                If stkIsl.Count > 0 Then

                    Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

                        ' Model space is opened for write through this transaction to append the
                        ' polylines and labels.
                        Dim oBlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                        For Each oPair As KeyValuePair(Of String, List(Of Point3d)) In stkIsl

                            '-- Check that there is a station listed for this

                            Dim s_pltdes As String = oPair.Key
                            Dim s_pltsta As String = ""

                            If oPair.Key.Contains("|") Then

                                ' The part before the bar names the layer and the part after is
                                ' the label text.
                                s_pltdes = SupExtStrings.SplitFirst(oPair.Key, "|")
                                s_pltsta = SupExtStrings.SplitLast(oPair.Key, "|")

                                ' Numeric stations are formatted as station text with 2 decimals;
                                ' ids such as reach names are kept as they are.
                                If IsNumeric(s_pltsta) Then s_pltsta = SupGenFormat.FmtStation(SupExtStrings.ToDouble(s_pltsta), 2)

                            End If

                            Dim oPoly As Entity = SupExtBlockRec.AddPolylineX(oBlkRec, oPair.Value, Nothing)

                            ' The layer name joins file and description, for example "River (CUT
                            ' LINE)"; LayerAdd returns its id.
                            oPoly.LayerId = LayerAdd(ActDbs, s_tinnam & " (" & s_pltdes & ")", -1)

                            If SupExtStrings.IsValid(s_pltsta) Then

                                Dim p_pstn As Point3d = oPair.Value.Item(0)
                                ' The label sits at the first vertex and is rotated along the
                                ' first segment, so this step needs a block with at least two
                                ' points.
                                Dim n_rota As Double = SupGenMath.AngleMath(oPair.Value.Item(0), oPair.Value.Item(1))
                                Dim oMText As MText = SupExtBlockRec.AddMtext(oBlkRec, p_pstn, n_rota, AttachmentPoint.BottomLeft, s_pltsta).GetObject(OpenMode.ForWrite)

                                oMText.LayerId = oPoly.LayerId

                            End If

                        Next

                        oTrans.Commit()

                    End Using

                End If

                ' Second pass: s_rowtyp is "HDR" inside the header, "SEC" inside a cross-section
                ' and empty after an END: line, and it decides how each row is read.
                Dim s_rowtyp As String = ""
                Dim n_secnum As Integer = 0
                Dim n_secsta As Double = 0.0
                ' Start at the extreme values so the first station read becomes both the lowest
                ' and the highest.
                Dim n_stalef As Double = Double.MaxValue
                Dim n_stargt As Double = Double.MinValue
                Dim o_prflns As New List(Of String)
                Dim o_cutlns As New List(Of Point3d)
                Dim o_leftnd As New List(Of Point3d)
                Dim o_rgtnds As New List(Of Point3d)
                ' The default surface and layer prefix comes from a date-time key until a STREAM
                ' ID line replaces it.
                Dim s_lastdt As String = SupExtDateTime.DateTimeKey(Nothing)
                Dim o_levees As New Dictionary(Of String, List(Of Point3d))
                Dim o_surlns As New Dictionary(Of String, List(Of Point3d))
                Dim o_staxyz As New SortedDictionary(Of Double, List(Of Point3d))

                For n_ndx As Integer = 0 To lsLines.Count - 1

                    Dim s_row As String = lsLines.Item(n_ndx).Trim

                    ' Blank rows are skipped and never change the state.
                    If SupExtStrings.IsValid(s_row) Then

                        ' 1. Check to see if in a recognized kind of line

                        If s_row.ToUpper = "BEGIN HEADER:" Then

                            s_rowtyp = "HDR"

                        ElseIf s_row.ToUpper = "CROSS-SECTION:" Then

                            s_rowtyp = "SEC"

                        ElseIf s_row.ToUpper = "END:" Then

                            s_rowtyp = ""

                        ElseIf s_rowtyp = "HDR" Then

                            If s_row.ToUpper.StartsWith("NUMBER OF PROFILES:") Then

                                ' The profile count must come before PROFILE NAMES, since it sets
                                ' how many following lines are taken as names.
                                n_secnum = CInt(SupExtStrings.SplitLast(s_row, ":"))

                            ElseIf s_row.ToUpper = "PROFILE NAMES:" Then

                                For n_idx As Integer = 0 To n_secnum - 1

                                    Call o_prflns.Add(lsLines.Item(n_ndx + n_idx + 1))

                                Next

                                ' Changing the For variable skips the name lines, so they are not
                                ' read again as rows.
                                n_ndx += n_secnum

                            End If

                        ElseIf s_rowtyp = "SEC" Then

                            Dim s_str As String = s_row.ToUpper

                            If s_str.StartsWith("STREAM ID:") Then

                                s_lastdt = SupExtStrings.SplitLast(s_row, ":").Trim
                                Continue For

                            ElseIf s_str.StartsWith("STATION:") Then

                                ' Stored so the CUT LINE, BANK POSITIONS and LEVEE POSITIONS rows
                                ' that follow use this section's station.
                                n_secsta = SupExtStrings.ToDouble(SupExtStrings.SplitLast(s_row, ":"))

                            ElseIf s_str = "CUT LINE:" Then

                                o_cutlns.Clear()

                                Dim b_isdone As Boolean = False

                                While Not b_isdone

                                    ' Looks one line ahead and advances n_ndx only for point
                                    ' lines, so the line with the colon is read normally on the
                                    ' next iteration.
                                    Dim s_pnt As String = lsLines.Item(n_ndx + 1)

                                    If Not s_pnt.Contains(":") Then

                                        o_cutlns.Add(SupGenConvert.Str2P3D(s_pnt, "XYZ"))

                                        n_ndx += 1

                                    Else

                                        b_isdone = True

                                    End If

                                End While

                                ' Raw first and last cut points collect the left and right edges
                                ' used for the boundary.
                                o_leftnd.Add(SupExtPoint3d.First(o_cutlns))
                                o_rgtnds.Add(SupExtPoint3d.Last(o_cutlns))
                                ' SortedDictionary.Add throws on a repeated key, so every section
                                ' station must be unique; entries stay sorted by station.
                                o_staxyz.Add(n_secsta, SupExtPoint3d.EndsStriped(SupExtPoint3d.Flattened(o_cutlns, 0.0)))
                                n_stalef = Math.Min(n_stalef, n_secsta)
                                n_stargt = Math.Max(n_stargt, n_secsta)

                            ElseIf s_str.StartsWith("BANK POSITIONS:") Then

                                '-- The points should all now be located on the sample which is formed from the cutlines

                                Using oPoly As Polyline = SupExtPoint3d.ToPolyline(o_cutlns)

                                    Dim s_nodes As String = SupExtStrings.SplitLast(s_row, ":").Trim
                                    Dim lsPerc As New List(Of String)(s_nodes.Split(",".ToCharArray))

                                    For n_idx As Integer = 0 To lsPerc.Count - 1

                                        Dim s_perc = lsPerc.Item(n_idx)
                                        ' Each comma-separated fraction becomes a point along the
                                        ' cut line and is inserted into it, so bank nodes become
                                        ' vertices.
                                        Dim p_noda = SupExtCurve.PointAtPerc(oPoly, SupExtStrings.ToDouble(s_perc), True)

                                        Call SupExtPoint3d.InsertOnline(o_cutlns, p_noda)

                                    Next

                                End Using

                                ' Replaces the stored section so it includes the inserted bank
                                ' vertices.
                                o_staxyz.Item(n_secsta) = SupExtPoint3d.EndsStriped(SupExtPoint3d.Flattened(o_cutlns, 0.0))

                            ElseIf s_str = "LEVEE POSITIONS:" Then

                                Using oPoly As Polyline = SupExtPoint3d.ToPolyline(o_cutlns)

                                    '-- Go thru DXdx entries until hits :

                                    Dim b_isdone As Boolean = False

                                    While Not b_isdone

                                        Dim s_line As String = lsLines.Item(n_ndx + 1).Trim

                                        If Not s_line.Contains(":") Then

                                            Dim lsData As New List(Of String)(s_line.Split(",".ToCharArray))

                                            ' Each row is "id, fraction, elevation". The fraction
                                            ' places the point along the cut line and the third
                                            ' field becomes its Z.
                                            Dim p_point As Point3d = SupExtCurve.PointAtPerc(oPoly, SupExtStrings.ToDouble(lsData.Item(1)), True)

                                            Dim p_noda As New Point3d(p_point.X, p_point.Y, SupExtStrings.ToDouble(lsData.Item(2)))

                                            ' Points are grouped by the first field across all
                                            ' sections, so each id becomes one levee polyline in
                                            ' section order.
                                            If Not o_levees.ContainsKey(lsData.Item(0)) Then

                                                Call o_levees.Add(lsData.Item(0), New List(Of Point3d)(New Point3d() {p_noda}))

                                            Else

                                                Call o_levees.Item(lsData.Item(0)).Add(p_noda)

                                            End If

                                            n_ndx += 1

                                        Else

                                            b_isdone = True

                                        End If

                                    End While

                                End Using

                            ElseIf s_str.StartsWith("WATER ELEVATION:") Then

                                Dim s_result As String = s_row.Substring(s_row.IndexOf(":") + 1).Trim
                                ' Spaces are stripped so the comma split yields clean numbers.
                                Dim s_smashd As String = SupExtStrings.StripSpaces(s_result)
                                Dim lsElevs As New List(Of String)(s_smashd.Split(",".ToCharArray))

                                ' The row is used only when it gives exactly one elevation per
                                ' profile name; otherwise it is ignored.
                                If lsElevs.Count = o_prflns.Count Then

                                    Dim n_index As Integer = 0

                                    For Each s_profln As String In o_prflns

                                        Dim o_survrt As New List(Of Point3d)

                                        For Each p_nd3 As Point3d In o_cutlns

                                            ' Every cut-line point gets this profile's single
                                            ' water elevation; with profiles PF 1 and PF 2 and
                                            ' "101.2, 102.5", PF 1 gets all points at Z 101.2.
                                            Dim n_stgdwn As Double = SupExtStrings.ToDouble(lsElevs.Item(n_index))
                                            Dim p_nd3dw As New Point3d(p_nd3.X, p_nd3.Y, n_stgdwn)

                                            o_survrt.Add(p_nd3dw)

                                        Next

                                        ' Points are added to the profile's list in every section,
                                        ' so each profile ends up with one cloud spanning all
                                        ' sections.
                                        If Not o_surlns.ContainsKey(s_profln) Then

                                            Call o_surlns.Add(s_profln, o_survrt)

                                        Else

                                            '-- Now add points at end

                                            Dim oTmpXYZ As List(Of Point3d) = o_surlns.Item(s_profln)

                                            For Each p_nd3 As Point3d In o_survrt

                                                Call oTmpXYZ.Add(p_nd3)

                                            Next

                                            o_surlns.Item(s_profln) = oTmpXYZ

                                        End If

                                        n_index += 1

                                    Next

                                End If

                            End If

                        End If

                    End If

                Next

                ' Runs only when at least one water-elevation row matched the profile count;
                ' otherwise no surfaces, boundary or levees are drawn.
                If o_surlns.Count > 0 Then

                    Dim oBoundary As New List(Of Point3d)

                    ' The ring joins the left ends, the section at the lowest station, the
                    ' reversed right ends, and the reversed section at the highest station.
                    Call oBoundary.AddRange(SupExtPoint3d.Flattened(o_leftnd, 0.0).ToArray)
                    Call oBoundary.AddRange(o_staxyz.Item(n_stalef).ToArray)
                    Call oBoundary.AddRange(SupExtPoint3d.Flattened(SupExtPoint3d.Reversed(o_rgtnds), 0.0))
                    Call oBoundary.AddRange(SupExtPoint3d.Reversed(o_staxyz.Item(n_stargt)))

                    Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

                        Dim oBlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                        For Each oPair As KeyValuePair(Of String, List(Of Point3d)) In o_surlns

                            Dim oXYZ As List(Of Point3d) = oPair.Value

                            Dim n_start As Date = Now

                            ' Duplicate points are purged before the count test, since shared
                            ' vertices can repeat between sections.
                            Call SupExtPoint3d.PurgeDups(oXYZ, False)

                            ' A TIN needs at least three points to form a triangle.
                            If oXYZ.Count > 2 Then

                                ' The surface name joins the stream name and the profile, for
                                ' example "River (PF 1)".
                                Dim s_surnam As String = s_lastdt & " (" & oPair.Key & ")"

                                Call EchoString(ActEdt, "DS> Creating TinSurface [" & s_surnam & "] with (" & oXYZ.Count & ") Points ... ", False)

                                ' Lets the editor repaint the progress message before the slower
                                ' build starts.
                                Call SupGenSystem.DoEvents()

                                Dim oTinSur As New TinSurface

                                ' Points are set, the triangles built, and the surface saved under
                                ' the name above.
                                Call oTinSur.SetPoints(oXYZ)
                                Call oTinSur.Build(True)
                                Call oTinSur.SaveTin(s_surnam)

                                ' Repeats the message with the elapsed build time in seconds.
                                Call EchoString(ActEdt, "DS> Creating TinSurface [" & s_surnam & "] with (" & oXYZ.Count & ") Points ... " & Now.Subtract(n_start).TotalSeconds.ToString("0.000 Seconds"), True)

                                Call SupGenSystem.DoEvents()

                            End If

                        Next

                        '-- Draw Perimeter Boundary

                        Dim oBndLine = CType(SupExtBlockRec.AddPolylineX(oBlkRec, oBoundary, Nothing), Polyline)
                        oBndLine.LayerId = LayerAdd(ActDbs, s_lastdt & " (" & "Boundary" & ")", -1)
                        ' Closing the polyline joins the last highest-station point back to the
                        ' first left end.
                        oBndLine.Closed = True

                        '-- Check to see if Levees exist

                        If o_levees.Count > 0 Then

                            ' One layer holds all levees, and each levee id gets its own polyline.
                            Dim n_lyrleveey As ObjectId = LayerAdd(ActDbs, s_lastdt & " (" & "Levees" & ")", -1)

                            For Each oPair As KeyValuePair(Of String, List(Of Point3d)) In o_levees

                                '-- Create Polylines

                                Dim oPline As Entity = SupExtBlockRec.AddPolylineX(oBlkRec, oPair.Value, Nothing)

                                oPline.LayerId = n_lyrleveey

                            Next

                        End If

                        oTrans.Commit()

                    End Using

                End If

            End If

        End Using

    End Sub

    ''' <summary>
    ''' For each selected 3D polyline that crosses the alignment once, at one of its own vertices,
    ''' stores the alignment name, series name, station and the lengths behind and ahead of the
    ''' crossing as XData. Lines that fail are left selected for the user to check.
    ''' </summary>
    Public Sub PolyProperties()

        Call DrawClear(ActEdt)
        Call SetCommandHelp(ActEdt, "")

        Dim oTypSvs As New List(Of TypedValue)

        Call EchoString(ActEdt, "DS> Select 3dPolys Crossing Alignment ...", True)

        ' The DXF name POLYLINE covers heavy 2D and 3D polylines; the TypeOf test below keeps only
        ' the 3D ones.
        oTypSvs.Add(New TypedValue(DxfCode.Start, "POLYLINE"))

        Dim oSelFil As New Bricscad.EditorInput.SelectionFilter(oTypSvs.ToArray)

        Dim oPmtSelRes As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection(oSelFil)

        If oPmtSelRes.Status = PromptStatus.OK Then

            Dim oAlignInfo As Alignments.AlignInfo = Alignments.SelectAlignment

            If oAlignInfo.HorOid.IsValid Then

                Dim oPmtStrOpt As New Bricscad.EditorInput.PromptStringOptions(vbCrLf & "DS> Enter Series Name:")
                ' Spaces are allowed so a series name can contain several words.
                oPmtStrOpt.AllowSpaces = True
                Dim oPmtStrRes As Bricscad.EditorInput.PromptResult = ActEdt.GetString(oPmtStrOpt)

                If oPmtStrRes.Status = PromptStatus.OK Then

                    Dim lsObjIds As New List(Of BDB.ObjectId)

                    Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

                        ' Opened as a lightweight Polyline, so the alignment object must be one
                        ' for this conversion to succeed.
                        Dim oAliPol As Polyline = oAlignInfo.HorOid.GetObject(OpenMode.ForRead)

                        For Each oObjId As BDB.ObjectId In oPmtSelRes.Value.GetObjectIds

                            Dim l_done As Boolean = False

                            Dim oEnt As Entity = oObjId.GetObject(OpenMode.ForWrite)

                            If TypeOf oEnt Is Polyline3d Then

                                Dim oPline As Polyline3d = CType(oEnt, Polyline3d)

                                ' Vertices are read into a list; the flattened copy finds the
                                ' crossing and the original list gives the distances.
                                Dim oStkXY As List(Of Point3d) = SupExtObjectId.GetPoints(oPline.ObjectId)

                                Using oPoly As Polyline = SupExtPoint3d.ToPolyline(SupExtPoint3d.Flattened(oStkXY, 0.0))

                                    Dim oP3dColl As New Point3dCollection

                                    oAliPol.IntersectWith(oPoly, Intersect.OnBothOperands, oP3dColl, Nothing, Nothing)

                                    ' Exactly one crossing is required; zero or several leave the
                                    ' line unprocessed.
                                    If oP3dColl.Count = 1 Then

                                        ' The crossing must match a vertex in plan; otherwise
                                        ' n_index is -1 and the line is unprocessed.
                                        Dim n_index As Integer = SupExtPoint3d.IndexOf(oStkXY, SupExtPoint3d.To2D(oP3dColl(0)))

                                        '-- Compute Station/Offset of Intersect

                                        If n_index > -1 Then

                                            Dim n_sta As Double = 0.0
                                            Dim n_off As Double = 0.0

                                            ' XData is written only when StationOffset succeeds,
                                            ' which stops a failed projection from being stored.
                                            If Alignments.StationOffset(oAlignInfo.HorOid, oP3dColl(0).Y, oP3dColl(0).X, n_sta, n_off) Then

                                                Dim n_dis_bak As Double = 0.0
                                                Dim n_dis_fwd As Double = 0.0

                                                ' Sums segments from the crossing vertex back to the
                                                ' first vertex. With five vertices 10 apart and the
                                                ' crossing at index 2, the back length is 20 and the
                                                ' forward length is 20.
                                                For i As Integer = n_index To 1 Step -1

                                                    n_dis_bak = n_dis_bak + SupGenMath.Distance(oStkXY.Item(i), oStkXY.Item(i - 1), False)

                                                Next

                                                For i As Integer = n_index To oStkXY.Count - 2

                                                    n_dis_fwd = n_dis_fwd + SupGenMath.Distance(oStkXY.Item(i), oStkXY.Item(i + 1), False)

                                                Next

                                                '-- XDATA to Polyline !

                                                Call RegAppAdd(ActDbs, "DSMW_SECSRC")

                                                Using oReBuf As New ResultBuffer

                                                    ' Layout: application name, "1.0", alignment name,
                                                    ' series name, station, back length, forward length.
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_SECSRC"))
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "1.0"))

                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, oAlignInfo.AliNam))
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, oPmtStrRes.StringResult))
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, n_sta.ToString(MapDefault.AliStaFmt)))

                                                    ' The back length is stored with a leading minus
                                                    ' sign, "-20.00" in the example above.
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "-" & n_dis_bak.ToString("0.00")))
                                                    Call oReBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, n_dis_fwd.ToString("0.00")))

                                                    oPline.XData = oReBuf

                                                End Using

                                                l_done = True

                                            End If

                                        End If

                                    End If

                                End Using

                            End If

                            ' Anything not marked, whether wrong type, no single crossing or
                            ' failed station, is kept for reselection.
                            If Not l_done Then lsObjIds.Add(oObjId)

                        Next

                        Call oTrans.Commit()

                    End Using

                    If lsObjIds.Count > 0 Then

                        Call EchoString(ActEdt, "DS> (" & lsObjIds.Count & ") Selected Polylines Not Processed !!!", True)

                        ' Reselects the unprocessed polylines so the user can see which ones were
                        ' skipped.
                        ActEdt.SetImpliedSelection(lsObjIds.ToArray)

                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a Station, Offset, Elevation grid for each sample of a series. In All mode it lists
    ''' every point Surfaces.Samples returns with its alignment offset. Otherwise it measures the
    ''' requested offsets along the sample from its centre vertex, takes the surface elevation
    ''' there, and marks each point with a dot.
    ''' </summary>
    Public Sub SampleExport()

        Call DrawClear(ActEdt)
        Call SetCommandHelp(ActEdt, "")

        Dim oAlignInfo As Alignments.AlignInfo = Alignments.SelectAlignment

        If Not oAlignInfo.HorOid.IsValid Then Return

        Using oTrans As Transaction = ActDbs.TransactionManager.StartTransaction

            '-- Choose SurNam and SerNam Here !!!

            Dim oSurInfo As Surfaces.SurfaceInfo = Surfaces.EditorSelect

            If oSurInfo.ValRes Then

                Dim sSerNam As String = ComSections.ChooseSeriesName(oAlignInfo.HorOid)

                If SupExtStrings.IsValid(sSerNam) Then

                    ' False requests the samples unflipped, so offsets keep their sign relative to
                    ' the alignment.
                    Dim oDicStaSam As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(oAlignInfo.HorOid, sSerNam, False)

                    If oDicStaSam.Count > 0 Then

                        Call SupExtEditor.EchoString(ActEdt, "DS> Enter All to process all Tin intersections crossing sample,", True)
                        Call SupExtEditor.EchoString(ActEdt, "DS> or specific offsets separated by commas (like -10,0,10).", True)

                        Dim oPmtStrOpt As New Bricscad.EditorInput.PromptStringOptions(vbCrLf & "DS> Desired Offsets:")
                        oPmtStrOpt.DefaultValue = "All"
                        Dim oPmtStrRes As Bricscad.EditorInput.PromptResult = ActEdt.GetString(oPmtStrOpt)

                        If oPmtStrRes.Status = PromptStatus.OK Then

                            Dim stkDbls As New List(Of Double)

                            ' Only the exact text All selects All mode; any other entry is split
                            ' on commas into numbers.
                            If oPmtStrRes.StringResult <> "All" Then

                                Dim lsDes As New List(Of String)(oPmtStrRes.StringResult.Split(",".ToCharArray))

                                For Each sDes As String In lsDes

                                    stkDbls.Add(SupExtStrings.ToDouble(sDes))

                                Next

                            End If

                            Call SupExtEditor.EchoString(ActEdt, "DS> (" & oDicStaSam.Count & ") Sample Objects Found ...", False)

                            Using oGridView As New DataGridView

                                oGridView.AllowUserToAddRows = False
                                oGridView.RowHeadersVisible = False
                                oGridView.Columns.Add("COL000", "Station")
                                oGridView.Columns.Add("COL001", "Offset")
                                oGridView.Columns.Add("COL002", "Elevation")

                                oGridView.Tag = "Section Sample Report"

                                For Each oPair As KeyValuePair(Of Double, ObjectId) In oDicStaSam

                                    ' Each sample adds a row that carries only its station,
                                    ' followed by rows that carry only offset and elevation.
                                    Dim n_row As Integer = oGridView.Rows.Add()

                                    oGridView(0, n_row).Value = oPair.Key

                                    Dim stkXYZ As List(Of Point3d) = ComSections.GetSamplePoints(oPair.Value, False)

                                    If oPmtStrRes.StringResult = "All" Then

                                        ' Points come from the surface along the sample's points
                                        ' and keep their surface Z as elevation.
                                        Dim oInXSec As List(Of Point3d) = Surfaces.Samples(oSurInfo.SurNam, stkXYZ)

                                        For Each p3d As Point3d In oInXSec

                                            Dim n_sta As Double = 0.0 : Dim n_off As Double = 0.0

                                            ' Points whose station and offset cannot be computed
                                            ' are left out of the grid.
                                            If Alignments.StationOffset(oAlignInfo.HorOid, p3d.Y, p3d.X, n_sta, n_off) Then

                                                Dim n_rowx As Integer = oGridView.Rows.Add()

                                                oGridView(1, n_rowx).Value = n_off
                                                oGridView(2, n_rowx).Value = p3d.Z

                                            End If

                                        Next

                                    Else

                                        '-- Process DatGrd to locate offsets
                                        '-- Separate into right and left stacks

                                        Dim p_point As New Point3d
                                        ' Sorted by offset, from most negative to most positive; a
                                        ' repeated offset makes Add throw.
                                        Dim oResults As New SortedDictionary(Of Double, Point3d)

                                        For Each p3d As Point3d In stkXYZ

                                            Dim n_sta As Double = 0.0 : Dim n_off As Double = 0.0

                                            If Alignments.StationOffset(oAlignInfo.HorOid, p3d.Y, p3d.X, n_sta, n_off) Then

                                                Call oResults.Add(n_off, p3d)

                                            End If

                                        Next

                                        ' A vertex at exactly offset 0.0 is required as the
                                        ' centre; without one, the sample gets no offset rows.
                                        If oResults.ContainsKey(0.0) Then

                                            Dim stkLeft As New List(Of Point3d)
                                            Dim stkRght As New List(Of Point3d)

                                            For Each oPair2 As KeyValuePair(Of Double, Point3d) In oResults

                                                If oPair2.Key < 0 Then

                                                    Call stkLeft.Add(oPair2.Value)

                                                ElseIf oPair2.Key > 0 Then

                                                    Call stkRght.Add(oPair2.Value)

                                                ElseIf oPair2.Key = 0.0 Then

                                                    ' The centre vertex starts both sides, so distances
                                                    ' on each side are measured from it.
                                                    Call stkLeft.Add(oPair2.Value)
                                                    Call stkRght.Add(oPair2.Value)

                                                    p_point = oPair2.Value

                                                End If

                                            Next

                                            '-- Run from point to beginning

                                            Call stkLeft.Reverse()

                                            ' After the left stack is reversed, both polylines
                                            ' start at the centre, and a requested offset becomes
                                            ' a distance along them: -10 means 10 along the left
                                            ' one.
                                            Dim oLeftPol As Polyline = SupExtPoint3d.ToPolyline(stkLeft)
                                            Dim oRghtPol As Polyline = SupExtPoint3d.ToPolyline(stkRght)

                                            For Each n_off As Double In stkDbls

                                                Dim p_noda As New Point3d()

                                                If n_off < 0.0 Then

                                                    p_noda = SupExtCurve.PointAtDist(oLeftPol, Math.Abs(n_off), False)

                                                ElseIf n_off > 0.0 Then

                                                    p_noda = SupExtCurve.PointAtDist(oRghtPol, Math.Abs(n_off), False)

                                                ElseIf n_off = 0.0 Then

                                                    ' Offset 0 uses the centre vertex directly.
                                                    p_noda = p_point

                                                End If

                                                ' The elevation is read from the surface at the
                                                ' measured point, not taken from the sample.
                                                Dim n_elev As Double = Surfaces.ElevAtPoint(p_noda, oSurInfo.SurNam)

                                                Dim p_nod2 As New Point3d(p_noda.X, p_noda.Y, n_elev)

                                                ' Marks each reported point in the drawing with
                                                ' colour 5.
                                                Call DrawDot(ActEdt, p_nod2, 5)

                                                Dim n_rowx As Integer = oGridView.Rows.Add()

                                                oGridView(1, n_rowx).Value = n_off
                                                oGridView(2, n_rowx).Value = n_elev

                                            Next

                                            ' These polylines are created outside any Using block,
                                            ' so they are disposed here.
                                            Call oLeftPol.Dispose()
                                            Call oRghtPol.Dispose()

                                        End If

                                    End If

                                Next

                                ' The filled grid is handed to PromptOutput before the Using block
                                ' disposes it.
                                Call SupExtDataGrid.PromptOutput(oGridView)

                            End Using

                        End If

                    Else

                        Call SupExtEditor.EchoString(ActEdt, "DS> No Sample Objects Found !!!", True)

                    End If

                End If

            End If

            ' Committed on every path, including when the user cancels a prompt.
            oTrans.Commit()

        End Using

    End Sub

End Module
