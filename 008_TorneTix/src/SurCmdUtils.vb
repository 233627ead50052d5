Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports System.Windows.Forms
Imports System.IO

Imports TorneTix.ClipEngine

''' <summary>
''' Surface command bodies. Most commands read their last option from the registry under "MapWorks"
''' and write the choice back, so defaults carry over between runs.
''' </summary>
Public Module SurCmdUtils

#Region "Average Offset"

    ''' <summary>
    ''' Measures the separation between two surfaces. From a vertex of each primary triangle, a ray
    ''' along that triangle's normal is intersected with the secondary surface, and the hit
    ''' distances are summarised.
    ''' </summary>
    Public Sub AverageOffset()

        ' Both surface picks are held for the whole command: the primary surface supplies the ray
        ' start points and directions, and the secondary surface is the one those rays are
        ' intersected with.
        SetCommandHelp(ActEdt, "")

        Dim Action As String = "SurAvgOfs"

        Dim SurInfPri As Surfaces.SurfaceInfo
        Dim SurInfSec As Surfaces.SurfaceInfo

        Dim SurKeyPri As String
        Dim SurTinPri As TinSurface

        Dim SurKeySec As String
        Dim SurTinSec As TinSurface

        Dim Started As Date

        ' AvgDis gets one distance for each primary triangle whose ray produced a valid hit on the
        ' secondary surface. Triangles without a hit add nothing, so the reported figures cover
        ' hits only.
        Dim AvgDis As List(Of Double)

        Dim PriTriangles As List(Of Triangle)
        Dim SecTriangles As List(Of Triangle)

        Dim PosBasic As Integer

        Dim PntCenter As Point3d
        Dim PntIntercept As Point3d

        Dim TriBasic As Triangle

        Dim PntFinal As Point3d
        Dim TriCurrent As Triangle

        ' A single transaction spans both selections and the whole measurement. It is committed at
        ' the end even when a selection is rejected and nothing was measured.
        Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

            EchoString(ActEdt, "DS> Select Primary Surface ...")
            ' The secondary surface is asked for only when this primary pick reports ValRes True.
            ' A failed pick at either prompt ends the command with no output.
            SurInfPri = Surfaces.EditorSelect

            If SurInfPri.ValRes = True Then

                EchoString(ActEdt, "DS> Select Secondary Surface ...")
                SurInfSec = Surfaces.EditorSelect

                If SurInfSec.ValRes = True Then

                    ' Each picked surface name is turned into its key by KeyName, and that key is
                    ' what the TinSurface constructor receives.
                    SurKeyPri = Surfaces.KeyName(SurInfPri.SurNam)
                    SurKeySec = Surfaces.KeyName(SurInfSec.SurNam)

                    SurTinPri = New TinSurface(SurKeyPri)
                    SurTinSec = New TinSurface(SurKeySec)

                    If SurTinPri IsNot Nothing Then
                        If SurTinSec IsNot Nothing Then

                            ' Started times only the triangle extraction, which is echoed as
                            ' elapsed seconds to four decimals.
                            Started = Now
                            AvgDis = New List(Of Double)

                            EchoString(ActEdt, "DS> Obtaining Triangles ... ", False) : DoEvents()
                            ' Both triangle lists are built once, before the loop. Every primary
                            ' triangle's lookup then searches the same secondary list instead of
                            ' asking the surface again.
                            PriTriangles = SurTinPri.GetTrianglesBasic
                            SecTriangles = SurTinSec.GetTrianglesBasic
                            EchoString(ActEdt, "DS> Obtaining Triangles ... " & Now.Subtract(Started).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                            For Each TriBasic In PriTriangles

                                ' The ray starts at the triangle's first vertex, PointA, and runs
                                ' along that triangle's Normal. The measured separation therefore
                                ' follows the primary surface's local normal, not the vertical.
                                PntCenter = TriBasic.PointA

                                ' Intersection supplies a second point on the ray. RayIntersects
                                ' on the secondary triangle under the start point then gives the
                                ' final hit.
                                PntIntercept = SurTinSec.Intersection(PntCenter, PntCenter.Add(TriBasic.Normal))

                                ' -1 means no secondary triangle lies under the point, and that
                                ' primary triangle is skipped.
                                PosBasic = TriangleList.FindTriangleAt(SecTriangles, PntCenter)

                                If PosBasic > -1 Then
                                    ' Only this one secondary triangle, the one found under the
                                    ' start point, is tested for the hit.
                                    TriCurrent = SecTriangles(PosBasic)
                                    PntFinal = TriCurrent.RayIntersects(PntCenter, PntIntercept)

                                    ' Points that IsValid rejects are neither drawn nor counted.
                                    If SupExtPoint3d.IsValid(PntFinal) Then
                                        EchoString(ActEdt, "", True)
                                        ' Each hit is drawn as a temporary line in colour 1.
                                        DrawLine(ActEdt, PntCenter, PntFinal, 1)
                                        ' Each entry runs from the start vertex to the hit point,
                                        ' one entry per successful primary triangle.
                                        AvgDis.Add(SupGenMath.Distance(PntCenter, PntFinal, True))
                                    End If

                                End If

                            Next

                            ' Statistics are reported only when there is at least one hit, so an
                            ' empty list is never averaged.
                            If AvgDis.Count > 0 Then
                                ' The three figures are printed to three decimals. For hits of
                                ' 0.5, 1.0 and 1.5 the lines read 1.000, 0.500 and 1.500.
                                EchoString(ActEdt, "Average: " & SupGenDouble.Average(AvgDis).ToString("0.000"), True)
                                EchoString(ActEdt, "Minimum: " & SupGenDouble.Minimum(AvgDis).ToString("0.000"), True)
                                EchoString(ActEdt, "Maximum: " & SupGenDouble.Maximum(AvgDis).ToString("0.000"), True)
                            End If

                            ' The surface objects are released once the report is printed; the
                            ' triangle lists go out of scope with the method.
                            SurTinPri = Nothing
                            SurTinSec = Nothing

                        End If
                    End If
                End If
            End If

            TrnDB.Commit()

        End Using


    End Sub

#End Region

#Region "Draw Boundary"

    ''' <summary>
    ''' Outlines a surface by unioning all its triangles in plan.
    ''' </summary>
    Public Sub DrawBoundary()

        Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Model space is opened for write before any geometry is built, because every outline
            ' polyline is appended there inside this same transaction.
            Dim BlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)

            EchoString(ActEdt, "DS> Select Surface ...")
            ' The picked surface's KeyNam is passed straight to TinSurface, which supplies the
            ' triangles used below.
            Dim TinInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
            Dim TinSur As New TinSurface(TinInf.KeyNam)

            ' Clipper works on integers, so coordinates are scaled by 10000, keeping four
            ' decimals. For example, X 1234.56789 becomes 12345679 and comes back as 1234.5679.
            Dim PntSca As Double = 10000

            ' Only the X and Y of each triangle vertex are used from here on, so the outline that
            ' results is flat.
            Dim TriList As List(Of Triangle) = TinSur.GetTrianglesBasic
            ' One Clipper instance collects every triangle as a subject path. No clip paths are
            ' added, so the union works on the subjects alone.
            Dim CliEng As New Clipper

            For Each TriBasic As Triangle In TriList
                Dim PntList As New List(Of IntPoint)
                ' CLng rounds each scaled coordinate to the nearest whole number, with halves
                ' going to the even neighbour: 2.5 becomes 2 and 3.5 becomes 4.
                PntList.Add(New IntPoint(CLng(TriBasic.PointA.X * PntSca), CLng(TriBasic.PointA.Y * PntSca)))
                PntList.Add(New IntPoint(CLng(TriBasic.PointB.X * PntSca), CLng(TriBasic.PointB.Y * PntSca)))
                PntList.Add(New IntPoint(CLng(TriBasic.PointC.X * PntSca), CLng(TriBasic.PointC.Y * PntSca)))
                ' The closed flag marks each triangle as a polygon rather than an open line.
                CliEng.AddPath(PntList, PolyType.ptSubject, True)
            Next

            ' SolIntPnt receives every result ring as a flat list of integer paths, outer
            ' boundaries and holes alike.
            Dim SolIntPnt As New List(Of List(Of IntPoint))

            ' The union merges shared triangle edges. Each result path becomes a closed polyline,
            ' including hole rings.
            If CliEng.Execute(ClipType.ctUnion, SolIntPnt, PolyFillType.pftEvenOdd) Then
                ' With even-odd filling, an area covered by two overlapping triangles counts as
                ' outside. Triangles that only share edges merge into one region.
                If SolIntPnt.Count > 0 Then
                    For Each DR As List(Of IntPoint) In SolIntPnt
                        Dim Pnts As New List(Of Point3d)
                        Dim DrawPly As New Polyline
                        ' Each integer vertex is divided by the same scale to return to drawing
                        ' units. The vertices carry no Z, so the outline lies in its own plane
                        ' whatever the surface elevations are.
                        For N As Integer = 0 To DR.Count - 1
                            DrawPly.AddVertexAt(N, New Point2d(DR(N).X / PntSca, DR(N).Y / PntSca), 0, 0, 0)
                        Next
                        DrawPly.Closed = True
                        ' Polylines whose Area is negative are not appended; only those with an
                        ' Area of zero or more reach the drawing.
                        If DrawPly.Area >= 0 Then
                            ' SetDatabaseDefaults gives the outline the current layer, colour and
                            ' other drawing defaults before it is appended.
                            DrawPly.SetDatabaseDefaults
                            BlkRec.AppendEntity(DrawPly)
                            TrnDB.AddNewlyCreatedDBObject(DrawPly, True)
                        Else
                            ' A rejected polyline was never added to the database, so it has to be
                            ' disposed here.
                            DrawPly.Dispose
                        End If
                    Next
                End If
            End If

            ' The clipper and surface references are dropped before the commit; the outlines
            ' already belong to the transaction.
            CliEng = Nothing

            TinSur = Nothing

            ' The commit makes all appended outlines part of the drawing in one step.
            TrnDB.Commit()
        End Using

    End Sub

#End Region

#Region "Contour Labels"

    ''' <summary>
    ''' Places contour labels by one of three keyword-chosen methods: at the ends or across the gap
    ''' of each selected curve, at individually picked points, or where a fence line crosses curves.
    ''' Every label goes through Surfaces.ConLabGenerate with a position and an angle. The chosen
    ''' method is written back to the registry for the next run.
    ''' </summary>
    Public Sub ContourLabels()

        SetCommandHelp(ActEdt, "")

        Dim Action As String = "SurConLab"

        Dim LabPrc As New PromptKeywordOptions(vbLf & "DS> Option ")
        LabPrc.Keywords.Add("Ends")
        LabPrc.Keywords.Add("Individual")
        LabPrc.Keywords.Add("Multiple")
        ' On first use the default is Multiple. After that it is whatever keyword was last
        ' accepted, read from LstOpt under this command's key.
        LabPrc.Keywords.Default = RegGetValue("MapWorks", Action, "LstOpt", "Multiple")

        Dim LabRes As PromptResult = ActEdt.GetKeywords(LabPrc)

        ' Any result other than OK, such as a cancel, ends the command without touching the
        ' registry or FIELDDISPLAY.
        If LabRes.Status = PromptStatus.OK Then

            RegPutValue("MapWorks", Action, "LstOpt", LabRes.StringResult)

            ' FIELDDISPLAY 0 hides the grey background drawn behind fields. It is changed only
            ' when the setting asks for it and the current value is 1.
            If MapDefault.DisFldOff AndAlso CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("FIELDDISPLAY")) = 1 Then
                Bricscad.ApplicationServices.Application.SetSystemVariable("FIELDDISPLAY", 0)
            End If

            Select Case LabRes.StringResult

                Case "Ends"

                    Dim FilTyp As New List(Of TypedValue)
                    ' The filter admits only curve entity types, so points, text and blocks caught
                    ' by the selection are dropped.
                    FilTyp.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))

                    Dim ConSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
                    If ConSet.Status = PromptStatus.OK Then

                        ' One transaction covers every label placed for the selection and is
                        ' committed once, after the loop.
                        Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                            For Each ConOid As ObjectId In ConSet.Value.GetObjectIds

                                Dim ConEnt As Entity = ConOid.GetObject(OpenMode.ForRead)
                                ' The curve's points are read in order, and the first and last are
                                ' compared below to decide whether the curve is closed.
                                Dim ConPts As List(Of Point3d) = SupExtEntity.Points(ConEnt, 0)

                                ' Curves giving fewer than two points are skipped, since no
                                ' direction can be taken from them.
                                If ConPts.Count >= 2 Then

                                    ' For an open contour, both ends are labelled when the gap
                                    ' between them exceeds five text heights; otherwise one label
                                    ' goes at the middle of the gap. With TEXTSIZE 2.5 the
                                    ' threshold is 12.5.
                                    If SupGenMath.PntEqual(ConPts(ConPts.Count - 1), ConPts(0), True, 0.00000001) = False Then

                                        ' With TEXTSIZE 2.5, an open contour whose ends are 20
                                        ' apart gets two end labels, while one whose ends are 10
                                        ' apart gets a single label in the gap.
                                        If SupGenMath.Distance(ConPts(ConPts.Count - 1), ConPts(0), False) > ActDbs.Textsize * 5 Then
                                            ' PntInd starts at the first vertex, so the start
                                            ' label's angle runs from vertex 0 to vertex 1.
                                            Dim PntInd As Integer = 0
                                            ' The start label is aligned along the first segment
                                            ' and the end label along the last.
                                            Surfaces.ConLabGenerate(ConPts(PntInd), SupGenMath.AngleMath(ConPts(PntInd), ConPts(PntInd + 1)), 6)
                                            ' For the end label the angle runs from the
                                            ' second-last vertex to the last, following the
                                            ' direction of the final segment.
                                            PntInd = ConPts.Count - 1
                                            Surfaces.ConLabGenerate(ConPts(PntInd), SupGenMath.AngleMath(ConPts(PntInd - 1), ConPts(PntInd)), 4)
                                        Else
                                            ' For ends at (10,0) and (0,0), the midpoint is (5,0),
                                            ' and the label angle is measured from the last point
                                            ' toward the first.
                                            Dim MidPnt As Point3d = SupExtPoint3d.HalfWayTo(ConPts(ConPts.Count - 1), ConPts(0))
                                            Surfaces.ConLabGenerate(MidPnt, SupGenMath.AngleMath(ConPts(ConPts.Count - 1), ConPts(0)), 5)
                                        End If

                                    ElseIf ConPts.Count > 3 Then

                                        ' A closed contour (first and last points equal within
                                        ' 1e-8) is labelled at its first vertex, aligned from the
                                        ' second vertex to the second-last across the closing
                                        ' vertex. More than 3 points are needed so that these two
                                        ' differ from the closing point.
                                        Surfaces.ConLabGenerate(ConPts(0), SupGenMath.AngleMath(ConPts(1), ConPts(ConPts.Count - 2)), 5)

                                    End If

                                End If

                            Next

                            TrnAct.Commit()

                        End Using

                    End If

                Case "Individual"

                    ' OSMODE is saved before it is changed so that it can be put back when the
                    ' picking loop ends.
                    Dim OsmPrv As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE"))
                    EchoString(ActEdt, "DS> Osnap set to Nearest, EndPoint ...", True)
                    ' OSMODE 513 is 512 (Nearest) plus 1 (Endpoint). The previous value is
                    ' restored after the loop.
                    Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 513)

                    ' Each pass places one label. The loop ends at the first prompt that is
                    ' cancelled or answered with Enter.
                    Do

                        Dim MidPrc As New PromptPointOptions(vbCrLf & "DS> Middle Point:")
                        ' AllowNone lets Enter end the loop instead of being treated as an invalid
                        ' answer.
                        MidPrc.AllowNone = True

                        Dim MidRes As PromptPointResult = ActEdt.GetPoint(MidPrc)
                        If MidRes.Status <> PromptStatus.OK Then Exit Do

                        Dim AliPrc As New PromptPointOptions(vbCrLf & "DS> Alignment Point:")
                        AliPrc.AllowNone = True
                        ' Using the middle point as the base point draws a rubber band from it
                        ' while the alignment point is picked.
                        AliPrc.UseBasePoint = True
                        AliPrc.BasePoint = MidRes.Value

                        Dim AliRes As PromptPointResult = ActEdt.GetPoint(AliPrc)
                        If AliRes.Status <> PromptStatus.OK Then Exit Do

                        ' Each label is committed in its own transaction, so labels already placed
                        ' stay if a later prompt is cancelled.
                        Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction
                            ' The label angle runs from the middle point toward the alignment
                            ' point.
                            Surfaces.ConLabGenerate(MidRes.Value, SupGenMath.AngleMath(MidRes.Value, AliRes.Value), 5)
                            TrnAct.Commit()
                        End Using

                    Loop

                    ' The saved osnap mode is restored only after the loop has ended.
                    Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", OsmPrv)

                Case "Multiple"

                    ' The beginning and ending points define the fence line whose crossings with
                    ' curves are labelled.
                    Dim BegPrc As New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
                    Dim BegRes As PromptPointResult = ActEdt.GetPoint(BegPrc)
                    If BegRes.Status = PromptStatus.OK Then

                        Dim EndPrc As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                        ' The beginning point is the base point, so a rubber band shows the fence
                        ' while its end is picked.
                        EndPrc.UseBasePoint = True
                        EndPrc.BasePoint = BegRes.Value

                        Dim EndRes As PromptPointResult = ActEdt.GetPoint(EndPrc)
                        If EndRes.Status = PromptStatus.OK Then

                            Dim IntPrc As New PromptDoubleOptions(vbCrLf & "DS> Interval (0=All):")
                            IntPrc.AllowNone = True
                            ' The interval default comes from UseInt under the same SurConLab key,
                            ' 10 on first use, and the answered value is written back.
                            IntPrc.DefaultValue = RegGetValue("MapWorks", "SurConLab", "UseInt", 10.0)

                            Dim IntRes As PromptDoubleResult = ActEdt.GetDouble(IntPrc)
                            ' Only a cancel stops here; any other status carries on with
                            ' IntRes.Value.
                            If IntRes.Status <> PromptStatus.Cancel Then

                                RegPutValue("MapWorks", "SurConLab", "UseInt", IntRes.Value)

                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                    Dim ModVal As Double = 0
                                    ' The dictionary created here is replaced by the one
                                    ' FencePoints returns. Because it is keyed by 3D point, each
                                    ' crossing location appears once.
                                    Dim FncPts As New Dictionary(Of Point3d, ObjectId)

                                    ' FencePoints is given the fence ends and the curve types.
                                    ' Only the keys, which are the 3D crossing points, are used
                                    ' below.
                                    FncPts = SupExtEditor.FencePoints(ActEdt, BegRes.Value, EndRes.Value, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE")

                                    For Each FncPnt As KeyValuePair(Of Point3d, ObjectId) In FncPts

                                        ' UsePnt starts as True, so with no interval every
                                        ' crossing is labelled.
                                        Dim UsePnt As Boolean = True

                                        ' With an interval, only crossings whose elevation is an
                                        ' exact multiple are labelled. Interval 10 labels Z 120
                                        ' (120 Mod 10 = 0) and skips Z 125. Mod on Doubles is
                                        ' exact, so 120.0000001 is skipped as well. An interval of
                                        ' 0 labels every crossing.
                                        If IntRes.Value > 0 Then
                                            ModVal = FncPnt.Key.Z Mod IntRes.Value
                                            ' A ModVal of exactly 0 keeps the point; any remainder
                                            ' drops it.
                                            UsePnt = IIf(ModVal <> 0, False, True)
                                        End If

                                        ' For a fence along angle 0, the labels stand at a quarter
                                        ' turn, Math.PI / 2.
                                        If UsePnt Then
                                            ' Labels stand perpendicular to the fence line.
                                            Surfaces.ConLabGenerate(FncPnt.Key, SupGenMath.AngleMath(BegRes.Value, EndRes.Value) + Math.PI / 2, 5)
                                        End If

                                    Next

                                    ' All fence labels are committed together.
                                    TrnAct.Commit()

                                End Using

                            End If

                        End If

                    End If

            End Select

        End If

    End Sub

#End Region

#Region "Export Points"

    ''' <summary>
    ''' Writes the points of the selected objects to a CSV file, a space-separated text file or an
    ''' MPB binary file. The points of every selected entity are gathered inside a read-only
    ''' transaction. Duplicates and zero points are then purged, and the file format follows from
    ''' the extension chosen. The number of points kept is echoed at the end.
    ''' </summary>
    Public Sub ExportPts()

        SetCommandHelp(ActEdt, "")

        EchoString(ActEdt, "DS> Select Surface Objects ...")

        ' No filter is applied, so every selected entity is asked for its points.
        Dim SurSet As PromptSelectionResult = ActEdt.GetSelection
        If SurSet.Status = PromptStatus.OK Then

            Using Dialog As New SaveFileDialog

                ' The first filter entry lists all three extensions together, and one entry per
                ' format follows it.
                Dialog.Filter = "All Supported Formats|*.csv;*.txt;*.mpb|Comma Separated X,Y,Z File (*.csv)|*.csv|Mass Points Binary (*.mpb)|*.mpb|Space Separated X Y Z File (*.txt)|*.txt"

                Dialog.Title = "Specify Output File"
                ' The suggested file name is the value DwgFull returns for the active editor, with
                ' its extension changed to .csv.
                Dialog.FileName = IO.Path.ChangeExtension(DwgFull(ActEdt), ".csv")

                ' Cancelling the dialog ends the command before any points are read.
                If Dialog.ShowDialog = DialogResult.OK Then

                    Dim FilOut As String = Dialog.FileName

                    Dim PtsOut As New List(Of Point3d)

                    ' The transaction is used only to open entities for read. It is committed once
                    ' every point is collected, before any file is written.
                    Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

                        For Each SurOid As ObjectId In SurSet.Value.GetObjectIds

                            Dim SurEnt As Entity = SurOid.GetObject(OpenMode.ForRead)

                            ' AddRange appends each entity's points after the previous ones, so
                            ' the output keeps selection order until duplicates are purged.
                            PtsOut.AddRange(SupExtEntity.Points(SurEnt, -1))

                        Next

                        TrnDB.Commit()

                    End Using

                    ' Duplicates and zero points are removed before counting, so the header count
                    ' and extents match the points written.
                    SupExtPoint3d.PurgeDups(PtsOut, False)
                    SupExtPoint3d.PurgeZero(PtsOut)

                    ' The extension decides the format, case-insensitively. Any other extension
                    ' writes no file, but the count is still reported.
                    Select Case IO.Path.GetExtension(FilOut.ToUpper)
                        Case ".MPB"

                            ' The value returned by DwgCodeGet is stored as the first Int32 after
                            ' the five-byte tag.
                            Dim IntCod As Integer = Project.DwgCodeGet
                            Dim IntPts As Integer = PtsOut.Count

                            ' Extents are taken from the purged list, so the header bounds match
                            ' the points written after them.
                            Dim Extent3D As Extents3d = SupExtPoint3d.Extents(PtsOut)

                            ' MPB layout, little-endian: the 5 ASCII bytes "MPB01" with no length
                            ' prefix (writing a byte array writes raw bytes), an Int32 drawing
                            ' code, an Int32 point count, then six doubles for min and max X,Y,Z,
                            ' then three doubles per point.
                            Using NewFile As BinaryWriter = New BinaryWriter(File.Open(FilOut, FileMode.Create), System.Text.Encoding.ASCII)

                                NewFile.Write(System.Text.Encoding.ASCII.GetBytes("MPB01"))
                                NewFile.Write(IntCod)
                                NewFile.Write(IntPts)

                                ' The header is 5+4+4+48 = 61 bytes. For example, 1000 points make
                                ' a file of 61 + 24000 = 24061 bytes.
                                NewFile.Write(Extent3D.MinPoint.X)
                                NewFile.Write(Extent3D.MinPoint.Y)
                                NewFile.Write(Extent3D.MinPoint.Z)
                                NewFile.Write(Extent3D.MaxPoint.X)
                                NewFile.Write(Extent3D.MaxPoint.Y)
                                NewFile.Write(Extent3D.MaxPoint.Z)

                                ' Continuing the 1000-point example from the header note, point 1
                                ' starts at byte offset 61, point 2 at 85 and the last point at
                                ' 24037.
                                For Each Pnt As Point3d In PtsOut

                                    NewFile.Write(Pnt.X)
                                    NewFile.Write(Pnt.Y)
                                    NewFile.Write(Pnt.Z)

                                Next

                                NewFile.Close()

                            End Using


                        Case ".CSV"

                            ' False overwrites any existing file instead of appending to it. ASCII
                            ' covers everything written: digits, signs, points, commas and
                            ' exponent letters.
                            Using NewFile As StreamWriter = New StreamWriter(FilOut, False, System.Text.Encoding.ASCII)
                                For Each Pnt As Point3d In PtsOut
                                    ' InvariantCulture fixes the decimal separator as a point, so
                                    ' X 1234.5 is written as 1234.5. A regional setting with a
                                    ' decimal comma would otherwise clash with the comma
                                    ' delimiter.
                                    NewFile.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", Pnt.X, Pnt.Y, Pnt.Z))
                                Next
                                NewFile.Close()
                            End Using

                        Case ".TXT"

                            Using NewFile As StreamWriter = New StreamWriter(FilOut, False, System.Text.Encoding.ASCII)
                                For Each Pnt As Point3d In PtsOut
                                    ' The text format differs from CSV only in its single-space
                                    ' delimiter, and it uses the same invariant formatting.
                                    NewFile.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", Pnt.X, Pnt.Y, Pnt.Z))
                                Next
                                NewFile.Close()
                            End Using

                    End Select

                    ' The count comes from the purged list, so for a supported extension it
                    ' matches the lines or records written.
                    EchoString(ActEdt, "DS> Total of (" & PtsOut.Count.ToString & ") Points Extracted")

                End If

            End Using

        End If

    End Sub

#End Region

#Region "Face Commands"

    ''' <summary>
    ''' Runs one of several 3DFACE operations picked by keyword, such as dissolving faces into
    ''' boundary polylines, reversing winding, showing or toggling edges, moving faces vertically,
    ''' exploding them into lines, placing points on them, drawing normals or offset copies,
    ''' rebuilding faces from lines, reporting statistics or subdividing. The chosen keyword is
    ''' saved to the registry and the matching entities are selected. The work for every option runs
    ''' inside one document lock and one transaction, committed at the end.
    ''' </summary>
    Public Sub FaceCmds()

        SetCommandHelp(ActEdt, "")

        Dim PrcOpt As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> Option:"))
        PrcOpt.Keywords.Add("Boundaries")
        PrcOpt.Keywords.Add("Direction")
        PrcOpt.Keywords.Add("edGes")
        PrcOpt.Keywords.Add("Elevation")
        PrcOpt.Keywords.Add("eXplode")
        PrcOpt.Keywords.Add("Location")
        PrcOpt.Keywords.Add("Normals")
        PrcOpt.Keywords.Add("Offsets")
        PrcOpt.Keywords.Add("Point")
        PrcOpt.Keywords.Add("Restore")
        PrcOpt.Keywords.Add("Stats")
        PrcOpt.Keywords.Add("subdiVide")
        ' The default keyword is the one last used, read from PrcOpt under SurFacCmd, with Stats
        ' on first use.
        PrcOpt.Keywords.Default = RegGetValue("MapWorks", "SurFacCmd", "PrcOpt", "Stats")

        Dim PrcRes As PromptResult = ActEdt.GetKeywords(PrcOpt)

        ' Both OK and Keyword results are accepted. Anything else, such as a cancel, ends the
        ' command before any selection.
        If PrcRes.Status = PromptStatus.OK Or PrcRes.Status = PromptStatus.Keyword Then

            RegPutValue("MapWorks", "SurFacCmd", "PrcOpt", PrcRes.StringResult)

            Dim FilTyp(0) As TypedValue
            ' Restore rebuilds faces from lines, so it selects LINE. Every other option selects
            ' 3DFACE.
            Dim EntTyp As String = IIf(PrcRes.StringResult.ToUpper = "RESTORE", "LINE", "3DFACE")
            ' The filter is a one-element array holding only the entity type chosen above.
            FilTyp.SetValue(New TypedValue(DxfCode.Start, EntTyp), 0)

            Dim FacFil As New SelectionFilter(FilTyp)
            Dim FacSet As PromptSelectionResult = ActEdt.GetSelection(FacFil)
            If FacSet.Status = PromptStatus.OK Then

                ' The ids are copied into a list so that every option can iterate them and Explode
                ' and Restore can pass them to ObjectErase.
                Dim FacLst As New List(Of ObjectId)(FacSet.Value.GetObjectIds)

                Dim ActDoc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument()
                Dim CurDwg As Database = ActDoc.Database

                ' The document lock is held for the whole transaction and released only after the
                ' commit.
                Using DocLocker As DocumentLock = ActDoc.LockDocument()

                    Using TrnAct As Transaction = CurDwg.TransactionManager.StartTransaction()

                        ' The block table is opened for write and model space is fetched from it.
                        ' Boundaries appends to this record, while the other options append to
                        ' ActSpc.
                        Dim BlkTbl As BlockTable = TrnAct.GetObject(CurDwg.BlockTableId, OpenMode.ForWrite)
                        Dim BlkMdl As BlockTableRecord = TrnAct.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                        ' Keywords are compared in upper case, so the capital shortcut letters in
                        ' the keyword names make no difference here.
                        Select Case PrcRes.StringResult.ToUpper

                            Case "BOUNDARIES"

                                ' Started times the whole dissolve, which is reported once the
                                ' polylines are added.
                                Dim Started As Date = Now
                                EchoString(ActEdt, "DS> Dissolving Faces, Forming Polylines ... ", False) : DoEvents()

                                Dim EdgCol As New DBObjectCollection

                                For Each FacOid As ObjectId In FacLst

                                    ' Each face is only read; the outline built from it is a
                                    ' separate polyline that is never added to the drawing.
                                    Dim TriFac As Face = FacOid.GetObject(OpenMode.ForRead)
                                    ' The points UniquePoints returns become the outline's
                                    ' vertices, in the order given.
                                    Dim FacPlyUni As List(Of Point3d) = SupExtFace.UniquePoints(TriFac)

                                    Dim EdgBnd As New Polyline(FacPlyUni.Count)

                                    For V As Integer = 0 To FacPlyUni.Count - 1
                                        ' To2D keeps X and Y, so each outline is the face's plan
                                        ' footprint.
                                        EdgBnd.AddVertexAt(V, SupExtPoint3d.To2D(FacPlyUni(V)), 0, 0, 0)
                                    Next
                                    EdgBnd.Closed = True
                                    ' Faces with zero plan area (vertical or collapsed) are left
                                    ' out of region building.
                                    If EdgBnd.Area > 0 Then
                                        EdgCol.Add(EdgBnd)
                                    End If

                                Next

                                ' CreateFromCurves makes regions from the closed outlines
                                ' collected in EdgCol. The first region then absorbs all the rest.
                                Dim RgnCol As DBObjectCollection = Region.CreateFromCurves(EdgCol)
                                ' The master region is disposed at the end of this block because
                                ' it only produces polylines and is never added to the drawing.
                                Using RgnMas As Region = RgnCol(0)
                                    Dim R As Integer
                                    For R = 1 To RgnCol.Count - 1
                                        ' 0 is BooleanOperationType.BoolUnite. Each region is
                                        ' merged into the first and then disposed, since it never
                                        ' enters the database.
                                        RgnMas.BooleanOperation(0, RgnCol(R))
                                        RgnCol(R).Dispose()
                                    Next

                                    ' ToPolylines turns the merged region into polylines. Each one
                                    ' is appended to model space and registered with the
                                    ' transaction.
                                    Dim MasOut As DBObjectCollection = SupExtRegion.ToPolylines(RgnMas)

                                    For Each DBO As DBObject In MasOut
                                        BlkMdl.AppendEntity(DBO)
                                        TrnAct.AddNewlyCreatedDBObject(DBO, True)
                                    Next

                                End Using

                                ' The face outlines were only inputs to region creation and were
                                ' never added to the database, so they are disposed here.
                                For Each FacOid As DBObject In EdgCol
                                    FacOid.Dispose()
                                Next

                                ' The closing echo reports the seconds spent building regions and
                                ' polylines, to four decimals.
                                EchoString(ActEdt, "DS> Dissolving Faces, Forming Polylines ... " & Now.Subtract(Started).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()


                            Case "DIRECTION"

                                Dim PrcDir As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> Set Direction "))
                                PrcDir.Keywords.Add("clockWise")
                                PrcDir.Keywords.Add("Counterclockwise")
                                ' Counterclockwise is the default answer.
                                PrcDir.Keywords.Default = "Counterclockwise"

                                Dim DirRes As PromptResult = ActEdt.GetKeywords(PrcDir)

                                If DirRes.Status = PromptStatus.OK Or DirRes.Status = PromptStatus.Keyword Then

                                    ' The comparison uses the keyword exactly as it was added, so
                                    ' only clockWise sets Clockwise to True.
                                    Dim Clockwise As Boolean = IIf(DirRes.StringResult = "clockWise", True, False)

                                    For Each FacOid As ObjectId In FacLst
                                        ' Faces are opened for read first, so faces that already
                                        ' have the requested winding are never upgraded.
                                        Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForRead)
                                        ' Only faces whose winding differs from the requested
                                        ' direction are opened for write and reversed.
                                        If SupExtFace.IsClockwise(FacEnt) <> Clockwise Then
                                            FacEnt.UpgradeOpen()
                                            SupExtFace.Reverse(FacEnt)
                                        End If
                                    Next

                                End If

                            Case "EDGES"

                                Dim PrcDis As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> SubOption:"))
                                PrcDis.Keywords.Add("Display")
                                PrcDis.Keywords.Add("oN")
                                PrcDis.Keywords.Add("Off")
                                PrcDis.Keywords.Default = "Display"

                                Dim ActRes As PromptResult = ActEdt.GetKeywords(PrcDis)
                                ' Only OK continues. All three sub-options work on every 3DFACE in
                                ' the drawing through SelectAll, not on the faces picked at the
                                ' start.
                                If ActRes.Status = PromptStatus.OK Then

                                    Dim ActOpt As String = ActRes.StringResult.ToUpper
                                    Dim EdgFil() As TypedValue

                                    Select Case ActOpt
                                        Case "DISPLAY"

                                            EchoString(ActEdt, "DS> Displaying All Faces ... ", False)

                                            EdgFil = New TypedValue(0) {}
                                            EdgFil(0) = New TypedValue(DxfCode.Start, "3DFACE")

                                            ' SelectAll with a 3DFACE filter returns every face in
                                            ' the drawing, whatever was selected earlier.
                                            Dim AllFac As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(EdgFil))
                                            If AllFac.Status = PromptStatus.OK Then

                                                For Each AllOid As ObjectId In AllFac.Value.GetObjectIds

                                                    ' Each face is opened for read only; DrawVector
                                                    ' changes the display, not the entity.
                                                    Dim FacEnt As Face = TrnAct.GetObject(AllOid, OpenMode.ForRead)

                                                    ' These are temporary vectors in colour 7 covering
                                                    ' every 3DFACE in the drawing, not just the
                                                    ' selection. They disappear on regen.
                                                    ActEdt.DrawVector(FacEnt.GetVertexAt(0), FacEnt.GetVertexAt(1), 7, False)
                                                    ActEdt.DrawVector(FacEnt.GetVertexAt(1), FacEnt.GetVertexAt(2), 7, False)
                                                    ActEdt.DrawVector(FacEnt.GetVertexAt(2), FacEnt.GetVertexAt(3), 7, False)
                                                    ActEdt.DrawVector(FacEnt.GetVertexAt(3), FacEnt.GetVertexAt(0), 7, False)

                                                Next

                                            End If

                                            EchoString(ActEdt, "DS> Displaying All Faces ... Done.", True)

                                        Case "ON"

                                            EchoString(ActEdt, "DS> Turning On All Face Edges ... ", False)

                                            EdgFil = New TypedValue(0) {}
                                            EdgFil(0) = New TypedValue(DxfCode.Start, "3DFACE")

                                            Dim AllFac As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(EdgFil))
                                            If AllFac.Status = PromptStatus.OK Then

                                                For Each AllOid As ObjectId In AllFac.Value.GetObjectIds

                                                    ' Faces are opened for write because their edge
                                                    ' visibility flags change.
                                                    Dim FacEnt As Face = TrnAct.GetObject(AllOid, OpenMode.ForWrite)
                                                    Dim FacVis As Short = 0
                                                    ' The loop runs for indices 0, 1, 2 and 3, covering
                                                    ' the four edges every 3DFACE stores.
                                                    Do
                                                        FacEnt.MakeEdgeVisibleAt(FacVis)
                                                        FacVis += 1
                                                    Loop Until FacVis > 3

                                                Next

                                            End If

                                            EchoString(ActEdt, "DS> Turning On All Face Edges ... Done.", True)

                                        Case "OFF"

                                            EchoString(ActEdt, "DS> Turning Off All Face Edges ... ", False)

                                            EdgFil = New TypedValue(0) {}
                                            EdgFil(0) = New TypedValue(DxfCode.Start, "3DFACE")

                                            Dim AllFac As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(EdgFil))
                                            If AllFac.Status = PromptStatus.OK Then

                                                For Each AllOid As ObjectId In AllFac.Value.GetObjectIds

                                                    ' The same four indices are made invisible, hiding
                                                    ' every edge while the face geometry stays
                                                    ' unchanged.
                                                    Dim FacEnt As Face = TrnAct.GetObject(AllOid, OpenMode.ForWrite)
                                                    Dim FacVis As Short = 0
                                                    Do
                                                        FacEnt.MakeEdgeInvisibleAt(FacVis)
                                                        FacVis += 1
                                                    Loop Until FacVis > 3

                                                Next

                                            End If

                                            EchoString(ActEdt, "DS> Turning Off All Face Edges ... Done.", True)

                                    End Select

                                End If

                            Case "ELEVATION"

                                Dim PrcElv As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> SubOption:"))
                                PrcElv.Keywords.Add("Flatten")
                                PrcElv.Keywords.Add("Elevate")
                                PrcElv.Keywords.Default = "Flatten"

                                Dim PrcRel As PromptResult = ActEdt.GetKeywords(PrcElv)
                                If PrcRel.Status = PromptStatus.OK Then


                                    Dim ActStr As String = ""

                                    ' The prompt text follows the sub-option: Flatten asks for an
                                    ' absolute elevation, and Elevate asks for a vertical
                                    ' difference.
                                    If PrcRel.StringResult = "Flatten" Then ActStr = "DS> Flatten Elevation:" Else ActStr = "DS> Vertical Difference:"

                                    Dim DbsPrc As New PromptDoubleOptions(vbCrLf & ActStr)
                                    ' Both prompts default to 0. With Elevate, an answer of 0
                                    ' leaves the faces untouched.
                                    DbsPrc.DefaultValue = 0

                                    Dim DbsRes As PromptDoubleResult = ActEdt.GetDouble(DbsPrc)
                                    If DbsRes.Status = PromptStatus.OK Then

                                        If PrcRel.StringResult = "Flatten" Then

                                            For Each FacOid As ObjectId In FacLst
                                                Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForWrite)
                                                ' Flatten receives the entered elevation for each
                                                ' selected face, opened for write.
                                                SupExtFace.Flatten(FacEnt, DbsRes.Value)
                                            Next

                                        Else

                                            ' A zero shift would move nothing, so it is skipped.
                                            If DbsRes.Value.Equals(0) = False Then
                                                Dim VctShft As New Vector3d(0, 0, DbsRes.Value)

                                                For Each FacOid As ObjectId In FacLst
                                                    Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForWrite)
                                                    ' Displacement by (0,0,d) moves every vertex by the
                                                    ' same amount. With d = -1.5, a face whose corners
                                                    ' sit at 100 ends at 98.5.
                                                    FacEnt.TransformBy(Matrix3d.Displacement(VctShft))
                                                Next

                                            End If

                                        End If
                                    End If

                                End If

                            Case "EXPLODE"

                                ' EdgLst collects the distinct edges of all selected faces before
                                ' any line is created.
                                Dim EdgLst As New List(Of Segment)

                                For Each FacOid As ObjectId In FacLst
                                    ' Faces are opened for write here although only their vertices
                                    ' are read. They are erased after the loop.
                                    Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForWrite)

                                    For N As Integer = 0 To 3
                                        Dim FrtInd As Integer = N
                                        ' Edge N joins vertex N to N+1, and edge 3 wraps back to
                                        ' vertex 0.
                                        Dim AftInd As Integer = IIf(N < 3, N + 1, 0)
                                        Dim NewSeg As New Segment(FacEnt.GetVertexAt(FrtInd), FacEnt.GetVertexAt(AftInd))
                                        ' Edges with no plan length (vertical, or from a repeated
                                        ' vertex) and edges already collected are skipped, so a
                                        ' shared edge becomes one line.
                                        If NewSeg.Length2D > 0 AndAlso SegmentList.Contains(EdgLst, NewSeg.BegPnt, NewSeg.EndPnt) = False Then
                                            EdgLst.Add(NewSeg)
                                        End If
                                    Next

                                Next

                                For Each TriEdge As Segment In EdgLst
                                    Dim NewLin As New Line(TriEdge.BegPnt, TriEdge.EndPnt)
                                    ActSpc.AppendEntity(NewLin)
                                    TrnAct.AddNewlyCreatedDBObject(NewLin, True)
                                Next

                                ' Faces are erased only after every edge line has been added.
                                ObjectErase(ActDbs, FacLst)

                            Case "LOCATION"

                                Dim LocPnt As Boolean = False

                                ' The picking loop runs until a prompt returns anything other than
                                ' OK.
                                Do While LocPnt = False

                                    Dim PntPrb As New PromptPointOptions(vbLf & "DS> Pick Point:")
                                    Dim PntRes As PromptPointResult = ActEdt.GetPoint(PntPrb)

                                    If PntRes.Status = PromptStatus.OK Then

                                        For Each FacId As ObjectId In FacLst
                                            ' Faces are tested in selection order, and only their
                                            ' distinct vertices enter the enclosure test.
                                            Dim FacEnt As Face = FacId.GetObject(OpenMode.ForRead)
                                            Dim TriUni As List(Of Point3d) = SupExtFace.UniquePoints(FacEnt)
                                            ' The first face enclosing the point supplies the
                                            ' elevation. Exit For stops there even when
                                            ' overlapping faces follow.
                                            If SupExtPoint3d.Encloses(TriUni, PntRes.Value) Then
                                                ' A Triangle is built from the face's distinct
                                                ' points, and it gives the elevation at the picked X
                                                ' and Y.
                                                Dim FacTri As New Triangle(TriUni)
                                                Dim PntVal As Double = FacTri.ElevationAt(PntRes.Value)
                                                ' Double.MinValue is treated as "no elevation
                                                ' found".
                                                If PntVal > Double.MinValue Then

                                                    Dim NewPts As New List(Of SurveyPoint)

                                                    Dim SurPnt As New SurveyPoint
                                                    SurPnt.Point = "<Auto>"
                                                    ' Northing takes the picked Y and Easting the picked
                                                    ' X, while the face elevation becomes the point's
                                                    ' elevation.
                                                    SurPnt.Northing = PntRes.Value.Y
                                                    SurPnt.Easting = PntRes.Value.X
                                                    SurPnt.Elevation = PntVal

                                                    NewPts.Add(SurPnt)

                                                    ' Points.Add returns the points it created; fewer
                                                    ' than requested means the point failed.
                                                    If Points.Add(NewPts, True, "").Count < NewPts.Count Then
                                                        EchoString(ActEdt, "DS> Error Creating Point !!!", True)
                                                    End If

                                                End If
                                                ' The triangle is released before the face loop is
                                                ' left.
                                                FacTri = Nothing
                                                Exit For
                                            End If
                                        Next

                                    Else

                                        ' Any non-OK result, including Enter or a cancel, ends
                                        ' location picking.
                                        LocPnt = True

                                    End If


                                Loop

                            Case "MERGE"

                                ' Merging needs at least two faces; with fewer, a message is
                                ' echoed instead.
                                If FacLst.Count > 1 Then

                                    ' DelCol holds faces absorbed into a neighbour, which are
                                    ' erased at the end. RemCol holds faces that have already
                                    ' absorbed one. Faces in either list are not processed again.
                                    Dim DelCol As New List(Of ObjectId)
                                    Dim RemCol As New List(Of ObjectId)

                                    For Each FacOid As ObjectId In FacLst
                                        If DelCol.Contains(FacOid) = False AndAlso RemCol.Contains(FacOid) = False Then

                                            Dim Tri1 As Face = FacOid.GetObject(OpenMode.ForWrite)
                                            ' Only faces with exactly three distinct points take
                                            ' part, as candidates for joining into one four-sided
                                            ' face.
                                            Dim Ply1 As List(Of Point3d) = SupExtFace.UniquePoints(Tri1)

                                            If Ply1.Count = 3 Then

                                                Dim Area1 As Double

                                                For Each RemOid As ObjectId In FacLst
                                                    If RemOid.Equals(FacOid) = False AndAlso DelCol.Contains(RemOid) = False AndAlso RemCol.Contains(RemOid) = False Then

                                                        Dim Tri2 As Face = RemOid.GetObject(OpenMode.ForWrite)
                                                        Dim Ply2 As List(Of Point3d) = SupExtFace.UniquePoints(Tri2)

                                                        If Ply2.Count = 3 Then

                                                            ' Contains returns the points the two triangles have
                                                            ' in common. Exactly two shared points means they
                                                            ' share an edge.
                                                            Dim Mat As List(Of Point3d) = SupExtPoint3d.Contains(Ply1, Ply2)
                                                            If Mat.Count = 2 Then

                                                                ' Area1 is the combined plan area of both triangles,
                                                                ' the value the merged outline has to match.
                                                                Area1 = Math.Abs(SupExtPoint3d.Area(Ply1)) + Math.Abs(SupExtPoint3d.Area(Ply2))

                                                                ' Removing both shared points from Ply2 leaves its
                                                                ' third vertex, the point to be inserted into Ply1.
                                                                Ply2.Remove(Mat(0))
                                                                Ply2.Remove(Mat(1))

                                                                Dim Ply3 As New List(Of Point3d)

                                                                ' The third vertex is tried at positions 1, 2 and 3
                                                                ' of a fresh copy of Ply1. For triangles
                                                                ' (0,0),(1,0),(1,1) and (0,0),(1,1),(0,1), inserting
                                                                ' (0,1) at position 3 gives the unit square, whose
                                                                ' area of 1 matches the two halves; positions 1 and
                                                                ' 2 give crossed outlines.
                                                                For V As Integer = 1 To 3

                                                                    Ply3 = New List(Of Point3d)(Ply1.ToArray)
                                                                    Ply3.Insert(V, Ply2(0))

                                                                    Dim Area3 As Double = Math.Abs(SupExtPoint3d.Area(Ply3))

                                                                    ' FuzzEqual compares the areas within 0.0001,
                                                                    ' allowing for rounding in the area sums.
                                                                    If SupGenDouble.FuzzEqual(Area3, Area1, 0.0001) Then

                                                                        ' The first face is rewritten with the four-point
                                                                        ' outline and coloured red, index 1, to show that it
                                                                        ' was merged.
                                                                        SupExtObjectId.SetPoints(Tri1.ObjectId, Ply3, 1)
                                                                        Tri1.ColorIndex = 1
                                                                        RemCol.Add(FacOid)
                                                                        DelCol.Add(RemOid)

                                                                    End If

                                                                Next

                                                            End If

                                                        End If

                                                    End If

                                                Next

                                            End If

                                        End If
                                    Next

                                    ' Faces absorbed into a neighbour are erased only after the
                                    ' whole loop has finished.
                                    ObjectErase(ActDbs, DelCol)

                                Else

                                    EchoString(ActEdt, "DS> Merge requires two or more selected faces !!!", True)

                                End If

                            Case "NORMALS"

                                Dim PrcDis As New PromptDoubleOptions(String.Concat(vbCrLf, "DS> Vector Scale:"))
                                ' With the default scale of 1, each normal is drawn at the length
                                ' SupExtFace.Normal returns.
                                PrcDis.DefaultValue = 1

                                Dim PntRes As PromptDoubleResult = ActEdt.GetDouble(PrcDis)
                                If PntRes.Status = PromptStatus.OK Then

                                    For Each FacOid As ObjectId In FacLst
                                        Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForRead)
                                        ' Only faces that IsTriangle accepts get a normal line;
                                        ' the rest are skipped.
                                        If SupExtFace.IsTriangle(FacEnt) = True Then
                                            Dim VecLin As New Line
                                            Using VecLin
                                                VecLin.SetDatabaseDefaults()
                                                Dim Normal As Vector3d = SupExtFace.Normal(FacEnt)
                                                ' The scale sets the line length; a negative scale
                                                ' points the line against the normal.
                                                Normal = Normal.MultiplyBy(PntRes.Value)
                                                VecLin.StartPoint = SupExtFace.Centroid(FacEnt)
                                                VecLin.EndPoint = VecLin.StartPoint.Add(Normal)
                                                ActSpc.AppendEntity(VecLin)
                                                TrnAct.AddNewlyCreatedDBObject(VecLin, True)
                                            End Using
                                        End If
                                    Next

                                End If

                            Case "OFFSETS"

                                Dim OffPrc As New PromptDoubleOptions(String.Concat(vbCrLf, "DS> Offset Distance:"))
                                ' The default offset distance is 1.
                                OffPrc.DefaultValue = 1

                                Dim DbsRes As PromptDoubleResult = ActEdt.GetDouble(OffPrc)
                                If DbsRes.Status = PromptStatus.OK Then

                                    For Each FacOid As ObjectId In FacLst
                                        Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForRead)
                                        If SupExtFace.IsTriangle(FacEnt) = True Then
                                            ' Clone gives a separate copy that is not yet in the
                                            ' database. It is put on the current layer before
                                            ' being appended.
                                            Dim TriCopy As Face = FacEnt.Clone
                                            Using TriCopy
                                                TriCopy.LayerId = ActDbs.Clayer
                                                ' 256 is ByLayer, so the copy takes the colour of
                                                ' the current layer.
                                                TriCopy.ColorIndex = 256
                                                Dim Normal As Vector3d = SupExtFace.Normal(FacEnt)
                                                Normal = Normal.MultiplyBy(DbsRes.Value)
                                                ' The copy moves along the face normal by the
                                                ' entered distance; a negative distance moves it to
                                                ' the other side.
                                                TriCopy.TransformBy(Matrix3d.Displacement(Normal))
                                                ActSpc.AppendEntity(TriCopy)
                                                TrnAct.AddNewlyCreatedDBObject(TriCopy, True)
                                            End Using
                                        End If
                                    Next

                                End If

                            Case "POINT"

                                Dim FacPre As New PromptPointOptions(String.Concat(vbLf, "DS> New Point:"))
                                Dim PntRes As PromptPointResult = ActEdt.GetPoint(FacPre)

                                If PntRes.Status = PromptStatus.OK Then

                                    ' GetRadius asks for a radius around the new point, and the
                                    ' value returned decides which vertices snap to it.
                                    Dim FacTyp As Double = SupExtEditor.GetRadius(ActEdt, PntRes.Value)

                                    If FacTyp > 0 Then

                                        For Each FacOid As ObjectId In FacLst

                                            ' Every selected face is opened for write, whether or
                                            ' not any of its vertices lie within the radius.
                                            Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForWrite)

                                            For N As Integer = 0 To 3

                                                Dim FacPnt As Point3d = FacEnt.GetVertexAt(N)

                                                ' Every vertex of every selected face within the
                                                ' picked radius moves onto the new point, joining
                                                ' adjacent faces there. A radius of zero or less
                                                ' changes nothing.
                                                If SupGenMath.Distance(FacPnt, PntRes.Value, False) <= FacTyp Then

                                                    ' A face whose corners all lie within the radius
                                                    ' ends with every vertex on the new point.
                                                    FacEnt.SetVertexAt(N, PntRes.Value)

                                                End If

                                            Next

                                        Next

                                    End If


                                End If

                            Case "RESTORE"

                                ' PrcCnt counts the regions handled and is reported at the end.
                                Dim PrcCnt As Integer = 0
                                Dim TriSeg As New List(Of Segment)
                                Dim SegPnt As New List(Of Point3d)

                                For Each LinOid As ObjectId In FacLst
                                    ' The selection filter allowed only LINE entities for this
                                    ' option, so each id opens as a Line.
                                    Dim LinEnt As Line = LinOid.GetObject(OpenMode.ForRead)

                                    ' SegPnt keeps each distinct 3D end point so that the
                                    ' flattened region vertices can recover their elevations
                                    ' below.
                                    SupExtPoint3d.CheckAdd(SegPnt, LinEnt.StartPoint)
                                    SupExtPoint3d.CheckAdd(SegPnt, LinEnt.EndPoint)

                                    ' Only lines with plan length that are not already collected
                                    ' become segments, the same rule Explode uses. A line drawn
                                    ' twice therefore counts once.
                                    Dim NewSeg As New Segment(LinEnt.StartPoint, LinEnt.EndPoint)
                                    If NewSeg.Length2D > 0 AndAlso SegmentList.Contains(TriSeg, NewSeg.BegPnt, NewSeg.EndPnt) = False Then
                                        TriSeg.Add(NewSeg)
                                    End If

                                Next

                                Dim EdgCol As New DBObjectCollection

                                For Each SegEdg As Segment In TriSeg
                                    ' Lines are flattened to Z 0 because region creation needs
                                    ' coplanar curves. Their elevations are recovered afterwards
                                    ' from SegPnt.
                                    Dim BegPnt As New Point3d(SegEdg.BegPnt.X, SegEdg.BegPnt.Y, 0)
                                    Dim EndPnt As New Point3d(SegEdg.EndPnt.X, SegEdg.EndPnt.Y, 0)
                                    ' The flattened lines exist only in memory and are disposed in
                                    ' the Finally block.
                                    EdgCol.Add(New Line(BegPnt, EndPnt))
                                Next

                                Try

                                    ' CreateFromCurves builds regions from the closed loops formed
                                    ' by the flattened lines.
                                    Dim RgnCol As DBObjectCollection = Region.CreateFromCurves(EdgCol)

                                    For Each RgnItm As Region In RgnCol
                                        ' Empty entries in the region collection are skipped.
                                        If RgnItm Is Nothing = False Then

                                            Dim DBCol As DBObjectCollection = SupExtRegion.ToPolylines(RgnItm)
                                            ' Only regions that convert to exactly one polyline
                                            ' can become faces.
                                            If DBCol.Count = 1 Then

                                                Dim OutPly As Polyline = DBCol(0)

                                                Using OutPly
                                                    ' Regions with any other vertex count are disposed
                                                    ' without producing a face.
                                                    If SupExtInteger.Between(OutPly.NumberOfVertices, 3, 4) = True Then

                                                        Dim PntLst As New List(Of Point3d)
                                                        Dim FacPnt As Point2d
                                                        For V As Integer = 0 To OutPly.NumberOfVertices - 1
                                                            FacPnt = OutPly.GetPoint2dAt(V)
                                                            ' The search takes the first stored 3D point whose
                                                            ' rounded X and Y match the region vertex. If none
                                                            ' matches, that vertex is missing from PntLst.
                                                            For N As Integer = 0 To SegPnt.Count - 1
                                                                ' Region vertices are matched back to 3D points by X
                                                                ' and Y rounded to 4 decimals. For example,
                                                                ' 100.00004 and 100.00001 both round to 100.0000 and
                                                                ' match.
                                                                If SupGenDouble.RoundTo(SegPnt(N).X, 4) = SupGenDouble.RoundTo(FacPnt.X, 4) Then
                                                                    If SupGenDouble.RoundTo(SegPnt(N).Y, 4) = SupGenDouble.RoundTo(FacPnt.Y, 4) Then
                                                                        PntLst.Add(SegPnt(N))
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next
                                                        Next

                                                        ' A triangle gets its first vertex repeated as the
                                                        ' fourth, so every new face has four vertices.
                                                        If PntLst.Count = 3 Then PntLst.Add(PntLst(0))
                                                        ' A region with an unmatched vertex ends with fewer
                                                        ' than four points and produces no face.
                                                        If PntLst.Count = 4 Then

                                                            Dim NewFac As New Face

                                                            ' The new face takes the drawing defaults before its
                                                            ' four vertices are set.
                                                            NewFac.SetDatabaseDefaults()
                                                            For I As Integer = 0 To 3
                                                                NewFac.SetVertexAt(I, PntLst(I))
                                                            Next

                                                            ' Restored faces go to ActSpc inside the same
                                                            ' transaction as the erase below.
                                                            ActSpc.AppendEntity(NewFac)
                                                            TrnAct.AddNewlyCreatedDBObject(NewFac, True)

                                                        End If

                                                        ' This counts every region with 3 or 4 vertices,
                                                        ' including ones whose vertices did not all match.
                                                        PrcCnt += 1

                                                    End If
                                                End Using
                                            End If
                                            ' The polyline collection is disposed whether or not
                                            ' it held exactly one polyline.
                                            CType(DBCol, IDisposable).Dispose()
                                        End If

                                        ' Each region is disposed after use, since none of them
                                        ' enters the database.
                                        CType(RgnItm, IDisposable).Dispose()

                                    Next

                                    ' With DELOBJ set to 1, the source lines are erased once the
                                    ' faces are built.
                                    If CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("DELOBJ")) = 1 Then ObjectErase(ActDbs, FacLst)

                                    EchoString(ActEdt, "DS> Restored (" & PrcCnt & ") 3dFace Objects")

                                Catch ex As Exception
                                    ' Any exception raised while building regions shows this
                                    ' message. Faces appended before the failure stay in the
                                    ' transaction, which is still committed below.
                                    MsgBox("Error Building Region Collection", MsgBoxStyle.Exclamation, "3dFace Reconstruct")
                                Finally
                                    ' The flattened lines never enter the database, so they are
                                    ' disposed whether region building succeeded or not.
                                    For Each LinItm As Line In EdgCol
                                        LinItm.Dispose()
                                    Next
                                End Try

                            Case "STATS"

                                Dim TriLst As New List(Of Triangle)

                                For Each FacOid As ObjectId In FacLst
                                    ' Faces are only read; each one contributes one or two
                                    ' triangles to the statistics.
                                    Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForRead)
                                    Dim AllPnt As List(Of Point3d) = SupExtFace.Points(FacEnt)
                                    Dim UniPnt As List(Of Point3d) = SupExtFace.UniquePoints(FacEnt)
                                    If UniPnt.Count = 3 Then
                                        TriLst.Add(New Triangle(UniPnt))
                                    Else
                                        ' A face with four distinct corners is split along the 0-2
                                        ' diagonal into two triangles for the statistics.
                                        TriLst.Add(New Triangle(AllPnt(0), AllPnt(1), AllPnt(2), 0))
                                        TriLst.Add(New Triangle(AllPnt(0), AllPnt(2), AllPnt(3), 0))
                                    End If
                                Next

                                ' Statistics returns named values as text, which are shown as rows
                                ' of a grid.
                                Dim TriSta As Dictionary(Of String, String) = TriangleList.Statistics(TriLst)

                                ' The grid exists only to format the output, and it is disposed
                                ' once PromptOutput has used it.
                                Using DtaGrd As New DataGridView
                                    SupExtDataGrid.FillFromDictionary(DtaGrd, TriSta)
                                    SupExtDataGrid.PromptOutput(DtaGrd)
                                End Using

                            Case "SUBDIVIDE"

                                Dim DivPrc As New PromptIntegerOptions(String.Concat(vbCrLf, "DS> Number of Divisions:"))
                                ' Zero and negative counts are refused at the prompt, so an OK
                                ' answer always gives SubDivide at least 1.
                                DivPrc.AllowZero = False
                                DivPrc.AllowNegative = False
                                DivPrc.DefaultValue = 10

                                Dim DicRes As PromptIntegerResult = ActEdt.GetInteger(DivPrc)
                                If DicRes.Status = PromptStatus.OK Then

                                    For Each FacOid As ObjectId In FacLst
                                        Dim FacEnt As Face = FacOid.GetObject(OpenMode.ForRead)
                                        ' The originals are kept, and the subdivided faces are
                                        ' added alongside them.
                                        Dim SubFac As List(Of Face) = SupExtFace.SubDivide(FacEnt, DicRes.Value)
                                        For Each NewFac As Face In SubFac
                                            ' Each new face receives the drawing defaults before
                                            ' it is appended to ActSpc.
                                            NewFac.SetDatabaseDefaults()
                                            ActSpc.AppendEntity(NewFac)
                                            TrnAct.AddNewlyCreatedDBObject(NewFac, True)
                                        Next
                                    Next

                                End If

                        End Select

                        ' One commit covers every option, so all changes made by the chosen option
                        ' appear together.
                        TrnAct.Commit()

                    End Using

                End Using

            End If

        End If

    End Sub

#End Region

#Region "Import Surface"

    ''' <summary>
    ''' Imports one or more surface files chosen in a dialog, sending each file to the grid or the
    ''' TIN importer according to its extension. The file name without its extension becomes the
    ''' surface name. Each import is timed and echoed, and a single transaction spans all files.
    ''' </summary>
    Public Sub Import()

        SetCommandHelp(ActEdt, "")

        Using Dialog As New OpenFileDialog
            Dialog.Title = "Select Surface Files"
            ' The dialog filter is built from the import format list, and several files can be
            ' picked at once.
            Dialog.Filter = ExtFilters(ComSurFileIO.SurImpFmtList)
            Dialog.Multiselect = True

            If Dialog.ShowDialog = DialogResult.OK Then

                ' The strings ExtString builds from the grid and TIN filters are upper-cased, so
                ' they can be searched with an upper-cased extension.
                Dim GrdTyp As String = ExtString(GridSupport.GrdImportFilters).ToUpper
                Dim TinTyp As String = ExtString(TinSupport.TinImportFilters).ToUpper

                ' All files share one transaction, committed after the last import.
                Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

                    For Each SurFil As String In Dialog.FileNames

                        Dim Started As Date = Now
                        Dim SurExt As String
                        ' The surface name is the file name without its extension, so site.tin
                        ' imports as site.
                        Dim SurNam As String = Path.GetFileNameWithoutExtension(SurFil)

                        EchoString(ActEdt, "DS> Importing File [" & SurNam & "] ... ", False) : DoEvents()

                        ' The extension, dot included, is upper-cased to match the upper-cased
                        ' filter strings.
                        SurExt = Path.GetExtension(SurFil).ToUpper

                        ' The extension is matched by substring against each filter string. Grid
                        ' formats are checked first, so an extension in both lists imports as a
                        ' grid. An unmatched extension imports nothing, but its timing is still
                        ' echoed.
                        If GrdTyp.Contains(SurExt) Then

                            Surfaces.ImportGrid(SurFil, SurNam)

                        ElseIf TinTyp.Contains(SurExt) Then

                            Surfaces.ImportTin(SurFil, SurNam)

                        End If

                        EchoString(ActEdt, "DS> Importing File [" & SurNam & "] ... " & Now.Subtract(Started).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                    Next

                    TrnDB.Commit()

                End Using

            End If

        End Using

    End Sub

#End Region

#Region "Point Edit"

    ''' <summary>
    ''' Changes surface elevations in one of two ways. The Boundary method sets or shifts every
    ''' point inside a picked closed object. The Tags method places temporary elevation tags in a
    ''' window and lets them be edited one at a time. TIN and grid surfaces are handled separately,
    ''' recognised by the prefix of their key, and both methods save the surface before the cached
    ''' surface is dropped.
    ''' </summary>
    Public Sub PointEdit()

        SetCommandHelp(ActEdt, "")

        Dim SurInf As New Surfaces.SurfaceInfo
        Dim SurAtt As String = "SurPntEdt"

        ' This transaction exists only for the surface pick, and it is committed at once, before
        ' any further prompting.
        Using TrnDis As Transaction = ActDbs.TransactionManager.StartTransaction

            EchoString(ActEdt, "DS> Select Surface ...")
            SurInf = Surfaces.EditorSelect
            TrnDis.Commit()

        End Using

        ' A failed pick ends the command without asking for a method.
        If SurInf.ValRes = True Then

            Dim PrcMth As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> Method:"))
            PrcMth.Keywords.Add("Boundary")
            PrcMth.Keywords.Add("Tags")
            ' The method default is the last one used, read from MthOpt, with Boundary on first
            ' use.
            PrcMth.Keywords.Default = RegGetValue("MapWorks", SurAtt, "MthOpt", "Boundary")

            Dim MthRes As PromptResult = ActEdt.GetKeywords(PrcMth)
            If MthRes.Status = PromptStatus.OK Or MthRes.Status = PromptStatus.Keyword Then

                RegPutValue("MapWorks", SurAtt, "MthOpt", MthRes.StringResult)

                Select Case MthRes.StringResult

                    Case "Boundary"

                        Dim CntPrc As New PromptEntityOptions(String.Concat(vbCrLf, "DS> Closed Object:"))
                        Dim RecFil As New List(Of TypedValue)
                        RecFil.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))

                        ' Any entity can be picked here; its points serve as the polygon for the
                        ' inside test.
                        Dim CntRes As PromptEntityResult = ActEdt.GetEntity(CntPrc)
                        If CntRes.Status = PromptStatus.OK Then

                            Dim ActPrc As New PromptKeywordOptions(String.Concat(vbCrLf, "DS> Change:"))
                            ActPrc.Keywords.Add("Absolute")
                            ActPrc.Keywords.Add("Relative")
                            ' The change mode default is read from VerOpt, Absolute on first use.
                            ' It is written back only after a value has been entered.
                            ActPrc.Keywords.Default = RegGetValue("MapWorks", SurAtt, "VerOpt", "Absolute")

                            Dim ActRes As PromptResult = ActEdt.GetKeywords(ActPrc)
                            If ActRes.Status = PromptStatus.OK Or ActRes.Status = PromptStatus.Keyword Then

                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                    ' AbsInt is 1 for Absolute and -1 for Relative; only the 1
                                    ' case is tested below.
                                    Dim AbsInt As Integer = IIf(ActRes.StringResult = "Absolute", 1, -1)

                                    Dim CntEnt As Entity = CntRes.ObjectId.GetObject(OpenMode.ForRead)
                                    ' The object's points form the polygon, and their extents are
                                    ' passed along with them to PntInPoly.
                                    Dim CntPnts As List(Of Point3d) = SupExtEntity.Points(CntEnt, -1)
                                    Dim CntExts As Extents3d = SupExtPoint3d.Extents(CntPnts)

                                    Dim DirPrc As New PromptDoubleOptions(String.Concat(vbCrLf, "DS> ", ActRes.StringResult, " Value:"))
                                    ' The value prompt defaults to the picked object's elevation.
                                    DirPrc.DefaultValue = SupExtEntity.GetElevation(CntEnt)

                                    Dim DirRes As PromptDoubleResult = ActEdt.GetDouble(DirPrc)
                                    If DirRes.Status = PromptStatus.OK Then

                                        RegPutValue("MapWorks", SurAtt, "VerOpt", ActRes.StringResult)

                                        Dim DirVal As Double = 0

                                        Dim SurNam As String = Surfaces.KeyName(SurInf.SurNam)

                                        ' The key prefix identifies the surface kind, and only TIN
                                        ' surfaces have their points edited here.
                                        If SurNam.StartsWith("TIN[") = True Then

                                            Dim SurTin As New TinSurface
                                            ' The TIN is loaded from its key. Its point list is
                                            ' edited and then written back.
                                            SurTin.LoadTin(SurNam, False)

                                            Dim SurPnt As List(Of Point3d) = SurTin.Points
                                            Dim CurPnt As Point3d

                                            ' Points are visited by index so that each changed
                                            ' point can be written back into the same slot of the
                                            ' list.
                                            For N As Integer = 0 To SurPnt.Count - 1
                                                CurPnt = SurPnt(N)
                                                ' Only TIN points inside the picked closed object
                                                ' change.
                                                If SupGenMath.PntInPoly(CurPnt, CntExts, CntPnts, False) Then
                                                    ' Absolute sets Z to the entered value, while
                                                    ' Relative adds it. For example, Relative 0.5 on a
                                                    ' point at 100.2 gives 100.7.
                                                    DirVal = IIf(AbsInt = 1, DirRes.Value, CurPnt.Z + DirRes.Value)
                                                    CurPnt = New Point3d(CurPnt.X, CurPnt.Y, DirVal)
                                                    SurPnt(N) = CurPnt
                                                End If
                                            Next

                                            ' SetPoints clears the live list before copying, so
                                            ' it takes a copy; it also recomputes the extents.
                                            SurTin.SetPoints(SurPnt.ToList)
                                            SurTin.SaveTin("")

                                            SurTin = Nothing

                                        ElseIf SurNam.StartsWith("GRD[") = True Then

                                            Dim SurGrd As New GridSurface
                                            ' The grid is loaded from its key, and its nodes are
                                            ' changed one at a time through SetValue.
                                            SurGrd.LoadGrid(SurNam)

                                            ' The grid nodes inside the picked closed object change
                                            ' as the TIN points do.
                                            For Each CurPnt As Point3d In SurGrd.GetPoints(CntExts)
                                                If SupGenMath.PntInPoly(CurPnt, CntExts, CntPnts, False) Then
                                                    DirVal = IIf(AbsInt = 1, DirRes.Value, CurPnt.Z + DirRes.Value)
                                                    SurGrd.SetValue(New Point3d(CurPnt.X, CurPnt.Y, DirVal))
                                                End If
                                            Next

                                            ' The edited grid is saved once every node inside the
                                            ' object has been changed.
                                            SurGrd.SaveGrid("")

                                            SurGrd = Nothing

                                        End If

                                    End If

                                    TrnAct.Commit()

                                End Using

                                ActEdt.Regen()

                            End If
                        End If

                    Case "Tags"

                        Dim FstPrc As New PromptPointOptions(String.Concat(vbCrLf, "DS> First Corner:"))
                        Dim FstPnt As PromptPointResult = ActEdt.GetPoint(FstPrc)
                        If FstPnt.Status = PromptStatus.OK Then


                            ' The corner prompt draws a rectangle from the first corner while the
                            ' second is picked.
                            Dim OthPrc As New PromptCornerOptions(String.Concat(vbCrLf, "DS> Other Corner:"), FstPnt.Value)
                            Dim OtrPnt As PromptPointResult = ActEdt.GetCorner(OthPrc)
                            If OtrPnt.Status = PromptStatus.OK Then

                                ' Extents built from both corners give the same window whichever
                                ' corner is picked first.
                                Dim CncExt As New Extents3d
                                CncExt.AddPoint(FstPnt.Value)
                                CncExt.AddPoint(OtrPnt.Value)

                                Dim NewPts As New List(Of Point3d)
                                Dim TxtCol As New List(Of ObjectId)
                                ' LUPREC sets the decimals shown. With 3, "F3" prints 12.3456 as
                                ' 12.346.
                                Dim TxtPrc As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC"))

                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                    Dim BlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)

                                    ' One tag per surface point (or grid node) inside the window.
                                    NewPts = Surfaces.GetPoints(SurInf.SurNam, CncExt)

                                    ' Tags are created in NewPts order and TxtCol records their
                                    ' ids in the same order. The write-back below pairs them by
                                    ' that shared order.
                                    For Each NewPnt As Point3d In NewPts
                                        Using TxtEnt As New MText
                                            TxtEnt.SetDatabaseDefaults()
                                            TxtEnt.Location = NewPnt
                                            ' Each tag shows the point's Z with LUPREC decimals
                                            ' and sits at the point's own location.
                                            TxtEnt.Contents = NewPnt.Z.ToString("F" & TxtPrc.ToString)
                                            BlkRec.AppendEntity(TxtEnt)
                                            TrnAct.AddNewlyCreatedDBObject(TxtEnt, True)
                                            TxtCol.Add(TxtEnt.ObjectId)
                                        End Using
                                    Next

                                    ' The tags are committed before editing starts, so they can be
                                    ' picked and opened in later transactions.
                                    TrnAct.Commit()

                                End Using

                                Dim AltDon As Boolean = False

                                Do While Not AltDon

                                    Dim EntPrc As New PromptEntityOptions(vbLf & "DS> Select Tag:")
                                    EntPrc.SetRejectMessage("DS> Selected Object Was Not Mtext !!!")
                                    ' The True flag restricts picks to MText itself; other objects
                                    ' get the reject message.
                                    EntPrc.AddAllowedClass(GetType(MText), True)
                                    ' AllowNone lets Enter finish the editing loop.
                                    EntPrc.AllowNone = True

                                    Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntPrc)
                                    If EntRes.Status = PromptStatus.OK Then

                                        ' Each edit runs and commits in its own transaction, so
                                        ' earlier edits remain if a later one is cancelled.
                                        Using TrnDoa As Transaction = ActDbs.TransactionManager.StartTransaction

                                            Dim TxtEnt As MText = EntRes.ObjectId.GetObject(OpenMode.ForWrite)

                                            Dim ElvPrc As New PromptDoubleOptions(String.Concat(vbCrLf, "DS> New Elevation:"))
                                            ' The elevation prompt defaults to the Z of the tag's
                                            ' current location.
                                            ElvPrc.DefaultValue = TxtEnt.Location.Z

                                            Dim TxtRes As PromptDoubleResult = ActEdt.GetDouble(ElvPrc)
                                            If TxtRes.Status = PromptStatus.OK Then

                                                ' The shown text is replaced with the new value at
                                                ' the same precision.
                                                TxtEnt.Contents = TxtRes.Value.ToString("F" & TxtPrc.ToString)
                                                SupExtPoint3d.SetElevAbsolute(TxtEnt.Location, TxtRes.Value)

                                            End If

                                            TrnDoa.Commit()

                                        End Using

                                    Else

                                        ' Enter or any non-OK result ends the loop, after which
                                        ' the temporary tags are erased.
                                        AltDon = True

                                    End If

                                Loop

                                Using TrnDis As Transaction = ActDbs.TransactionManager.StartTransaction

                                    ' Each tag's elevation goes back to the point it was made at,
                                    ' and the surface is saved, as the Boundary method does.
                                    Dim TagPts As List(Of Point3d) = TxtCol.Select(Function(T) CType(T.GetObject(OpenMode.ForRead), MText).Location).ToList
                                    ' The surface key is worked out again here, after all the tags
                                    ' have been edited.
                                    Dim SurNam As String = Surfaces.KeyName(SurInf.SurNam)
                                    If SurNam.StartsWith("TIN[") = True Then
                                        Dim SurTin As New TinSurface
                                        SurTin.LoadTin(SurNam, False)
                                        ' ToList gives a separate copy of the points to edit and
                                        ' then hand to SetPoints.
                                        Dim SurPnt As List(Of Point3d) = SurTin.Points.ToList
                                        For N As Integer = 0 To NewPts.Count - 1
                                            ' IndexOf finds a point by exact Point3d equality. A
                                            ' NewPts entry with no exactly equal TIN point leaves
                                            ' the TIN unchanged for that tag.
                                            Dim PntIdx As Integer = SurPnt.IndexOf(NewPts(N))
                                            If PntIdx > -1 Then SurPnt(PntIdx) = TagPts(N)
                                        Next
                                        ' SetPoints receives the edited copy before the TIN is
                                        ' saved.
                                        SurTin.SetPoints(SurPnt)
                                        SurTin.SaveTin("")
                                    ElseIf SurNam.StartsWith("GRD[") = True Then
                                        Dim SurGrd As New GridSurface
                                        SurGrd.LoadGrid(SurNam)
                                        ' For a grid, SetValue is called with each tag's location,
                                        ' in tag order.
                                        TagPts.ForEach(AddressOf SurGrd.SetValue)
                                        SurGrd.SaveGrid("")
                                    End If

                                    ' The tags are erased in the same transaction that saves the
                                    ' surface.
                                    ObjectErase(ActDbs, TxtCol)

                                    TrnDis.Commit()

                                End Using

                                ' Regenerating after the commit shows the drawing without the
                                ' erased tags.
                                ActEdt.Regen()

                            End If

                        End If


                End Select

                ' The edit was saved through its own surface object, so the module's cached
                ' surface is dropped and the next job loads the saved one.
                Surfaces.Deactivate()

            End If

        End If

    End Sub

#End Region

#Region "QuickMake"

    ''' <summary>
    ''' Builds a TIN surface from the points of any selected objects. It can optionally replace or
    ''' adjust each point's elevation by the number of neighbours within a radius. The points are
    ''' collected, the density step runs if chosen, and duplicates are purged. At least three points
    ''' are needed before the TIN is built and saved under a key made from the current date and
    ''' time.
    ''' </summary>
    Public Sub QuickMake()

        SetCommandHelp(ActEdt, "")
        Dim Action As String = "SurQuiMak"

        Dim FilTyp As New List(Of TypedValue)

        EchoString(ActEdt, "DS> Select Surface Objects ...")
        ' "*" accepts every entity type.
        FilTyp.Add(New TypedValue(DxfCode.Start, "*"))
        Dim SurSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
        ' A cancelled selection leaves Value as Nothing, which ends the command before any further
        ' prompt.
        If SurSet.Value IsNot Nothing Then

            Dim PntOpt As New PromptKeywordOptions(vbLf & "DS> Option:")
            PntOpt.Keywords.Add("Density")
            PntOpt.Keywords.Add("Standard")

            ' The option default comes from PriOpt, Standard on first use.
            PntOpt.Keywords.Default = RegGetValue("MapWorks", Action, "PriOpt", "Standard")

            Dim OptRes As PromptResult = ActEdt.GetKeywords(PntOpt)

            ' Only OK continues, and the choice is saved before the transaction starts.
            If OptRes.Status = PromptStatus.OK Then

                Dim NewPts As New List(Of Point3d)

                RegPutValue("MapWorks", Action, "PriOpt", OptRes.StringResult)

                Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

                    Dim BlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)

                    Dim Before As Date = Now

                    EchoString(ActEdt, "DS> Collecting Points ... ", False) : DoEvents()

                    ' Each entity's points are appended in selection order; nothing is filtered at
                    ' this stage.
                    For Each SurOid As ObjectId In SurSet.Value.GetObjectIds

                        Dim SurEnt As Entity = SurOid.GetObject(OpenMode.ForRead)
                        Dim EntPts As List(Of Point3d) = SupExtEntity.Points(SurEnt, 0)

                        NewPts.AddRange(EntPts.ToArray)

                    Next

                    EchoString(ActEdt, "DS> Collecting Points ... " & Now.Subtract(Before).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                    If OptRes.StringResult = "Density" Then

                        Dim DenPrc As New PromptDistanceOptions(Environment.NewLine & "DS> Search Radius:")
                        ' The radius default comes from DenRad, 10 on first use.
                        DenPrc.DefaultValue = RegGetValue("MapWorks", Action, "DenRad", 10.0)
                        DenPrc.AllowNone = True

                        Dim DenRes As PromptDoubleResult = ActEdt.GetDistance(DenPrc)
                        ' Any status other than OK skips the density step and leaves the collected
                        ' points as they are.
                        If DenRes.Status = PromptStatus.OK Then

                            Dim FenPrc As New PromptKeywordOptions(vbLf & "DS> Elev Factor:")
                            FenPrc.Keywords.Add("Add")
                            FenPrc.Keywords.Add("Subtract")
                            FenPrc.Keywords.Add("Multiply")
                            FenPrc.Keywords.Add("Divide")
                            FenPrc.Keywords.Add("None")
                            ' The elevation factor default comes from DenOpt, None on first use.
                            FenPrc.Keywords.Default = RegGetValue("MapWorks", Action, "DenOpt", "None")
                            FenPrc.AllowNone = True

                            Dim FenRes As PromptResult = ActEdt.GetKeywords(FenPrc)
                            ' Only OK applies density; any other result builds the TIN from the
                            ' collected points unchanged.
                            If FenRes.Status = PromptStatus.OK Then

                                Before = Now
                                ' FlaPnt receives one adjusted point per input point, in the same
                                ' order.
                                Dim FlaPnt As New List(Of Point3d)
                                EchoString(ActEdt, "DS> Applying Density ... ", False) : DoEvents()
                                ' Density counts, for each point, the other points within the
                                ' radius. Every pair is compared, so 10,000 points need 100
                                ' million distance checks.
                                For Each PrbPnt As Point3d In NewPts

                                    ' LstCnt counts the neighbours of this one point and starts
                                    ' again at 0 for the next point.
                                    Dim LstCnt As Integer = 0
                                    For Each TmpPnt As Point3d In NewPts
                                        ' The equality test skips the point itself, and also any
                                        ' exact duplicate of it.
                                        If PrbPnt.Equals(TmpPnt) = False Then
                                            ' A point lying exactly at the radius counts as a
                                            ' neighbour.
                                            If SupExtPoint3d.DistanceTo(PrbPnt, TmpPnt, False) <= DenRes.Value Then
                                                LstCnt += 1
                                            End If
                                        End If
                                    Next

                                    Dim LstElv As Double = PrbPnt.Z
                                    Select Case FenRes.StringResult
                                        ' Add raises Z by the neighbour count; for example, Z 50
                                        ' with 7 neighbours becomes 57.
                                        Case "Add" : LstElv += LstCnt
                                        ' Subtract lowers Z by the count, so Z 50 with 7
                                        ' neighbours becomes 43.
                                        Case "Subtract" : LstElv -= LstCnt
                                        ' Multiply scales Z by the count, so Z 50 with 7
                                        ' neighbours becomes 350.
                                        Case "Multiply" : LstElv *= LstCnt
                                        ' Divide splits Z by the count, so Z 49 with 7 neighbours
                                        ' becomes 7.
                                        Case "Divide" : LstElv /= LstCnt
                                        ' None replaces Z with the count, turning the surface into
                                        ' a density map.
                                        Case "None" : LstElv = LstCnt
                                    End Select

                                    ' X and Y are kept; only Z changes.
                                    FlaPnt.Add(New Point3d(PrbPnt.X, PrbPnt.Y, LstElv))

                                Next

                                ' The adjusted points replace the collected list.
                                NewPts = New List(Of Point3d)(FlaPnt.ToArray)

                                EchoString(ActEdt, "DS> Applying Density ... " & Now.Subtract(Before).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                                ' The radius and factor are saved only after density has run.
                                RegPutValue("MapWorks", Action, "DenRad", DenRes.Value)
                                RegPutValue("MapWorks", Action, "DenOpt", FenRes.StringResult)

                                FlaPnt.Clear()

                            End If

                        End If

                    End If

                    ' Duplicates are removed after the density step, so the counts see the full
                    ' point set.
                    SupExtPoint3d.PurgeDups(NewPts, False)

                    ' A TIN needs at least three points.
                    If NewPts.Count > 2 Then

                        Before = Now
                        ' The surface key comes from the date and time, so each build gets a new
                        ' name.
                        Dim SurKey As String = SupExtDateTime.DateTimeKey(Nothing)

                        ' The echo shows the new key and the number of points left after purging.
                        EchoString(ActEdt, "DS> Creating TinSurface [" & SurKey & "] with (" & CStr(NewPts.Count) & ") Points ... ", False) : DoEvents()

                        Dim MakTin As New TinSurface
                        ' The points are set before Build is called, and SaveTin then stores the
                        ' built surface under SurKey.
                        MakTin.SetPoints(NewPts)
                        MakTin.Build(True)
                        MakTin.SaveTin(SurKey)
                        ' The local surface object is released once it has been saved.
                        MakTin = Nothing

                        ' USERS4 is one of the user string system variables. It is set to
                        ' "Surfaces" after each build.
                        Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")

                        EchoString(ActEdt, "DS> Creating TinSurface [" & SurKey & "] with (" & CStr(NewPts.Count) & ") Points ... " & Now.Subtract(Before).TotalSeconds.ToString("0.000 Seconds"), True) : DoEvents()

                    End If

                    ' The transaction is committed whether or not a TIN was built.
                    TrnDB.Commit()

                End Using

            End If

        End If

    End Sub

#End Region

#Region "SectToPlan"

    ''' <summary>
    ''' Turns cross-section drawings into plan geometry along a horizontal alignment. Tag writes
    ''' MText holding a station and an elevation at a reference mark on each section, and Breaks
    ''' writes numbered text on section vertices. Interval sets the station step used by Tag.
    ''' Process reads the selected polylines and texts and draws one 3D polyline per section plus
    ''' one per break name through the matching vertices.
    ''' </summary>
    Public Sub SectToPlan()

        SetCommandHelp(ActEdt, "")

        ' The station interval comes from SprInt, 100 on first use, and is echoed before the
        ' option prompt.
        Dim SprInt As Double = RegGetValue("MapWorks", "SurCnvSec", "SprInt", 100.0)
        EchoString(ActEdt, "DS> Current Interval (" & SprInt.ToString("0.00") & ")")

        Dim CldPrc As New PromptKeywordOptions(Environment.NewLine & "DS> Option ")
        CldPrc.Keywords.Add("Breaks")
        CldPrc.Keywords.Add("Interval")
        CldPrc.Keywords.Add("Process")
        CldPrc.Keywords.Add("Tag")
        ' The option default comes from KeyOpt, Tag on first use, and the chosen option is saved
        ' before it runs.
        CldPrc.Keywords.Default = RegGetValue("MapWorks", "SurCnvSec", "KeyOpt", "Tag")

        Dim CldRes As PromptResult = ActEdt.GetKeywords(CldPrc)
        If CldRes.Status = PromptStatus.OK Then

            RegPutValue("MapWorks", "SurCnvSec", "KeyOpt", CldRes.StringResult)

            Select Case CldRes.StringResult.ToUpper

                Case "BREAKS"

                    Dim IdsPrc As New PromptStringOptions(Environment.NewLine & "DS> Break ID String:")
                    ' The ID string default is the last one used, EP# on first use.
                    IdsPrc.DefaultValue = RegGetValue("MapWorks", "SurCnvSec", "IdsOpt", "EP#")

                    Dim StrRes As PromptResult = ActEdt.GetString(IdsPrc)
                    If StrRes.Status = PromptStatus.OK Then

                        RegPutValue("MapWorks", "SurCnvSec", "IdsOpt", StrRes.StringResult)

                        Dim OsmPrv As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE"))
                        EchoString(ActEdt, "DS> Osnap set to EndPoint ...", True)
                        ' OSMODE 1 is Endpoint only, so each break label's alignment point lands
                        ' exactly on a section polyline vertex, which Process needs when it finds
                        ' tags by exact coordinates.
                        Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 1)

                        ' Numbering restarts at 1 each time Breaks is run.
                        Dim BrkCnt As Integer = 1
                        Dim BrkNam As String

                        Dim BrkPnt As Boolean = False
                        Do While BrkPnt = False

                            Dim PntPrb As New PromptPointOptions(Environment.NewLine & "DS> Break Point:")
                            PntPrb.AllowNone = True

                            ' Enter, allowed by AllowNone, or any other non-OK result ends the
                            ' loop.
                            Dim PntRes As PromptPointResult = ActEdt.GetPoint(PntPrb)

                            If PntRes.Status = PromptStatus.OK Then

                                BrkNam = StrRes.StringResult
                                ' Every "#" in the ID string is replaced by the running count, so
                                ' "EP#" gives EP1, EP2, EP3.
                                BrkNam = BrkNam.Replace("#", BrkCnt.ToString)

                                ' Each break label is committed in its own transaction as soon as
                                ' it is placed.
                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction
                                    Dim BrkMod As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)
                                    Dim BrkTxt As New DBText
                                    BrkTxt.SetDatabaseDefaults()
                                    BrkTxt.TextString = BrkNam
                                    ' The text height is a quarter of TEXTSIZE; with TEXTSIZE 2.5
                                    ' the labels are 0.625 high.
                                    BrkTxt.Height = ActDbs.Textsize * 0.25
                                    ' Centre and middle alignment anchor the text at
                                    ' AlignmentPoint, which Process reads as the break location.
                                    BrkTxt.HorizontalMode = TextHorizontalMode.TextCenter
                                    BrkTxt.VerticalMode = TextVerticalMode.TextVerticalMid
                                    BrkTxt.AlignmentPoint = PntRes.Value
                                    BrkMod.AppendEntity(BrkTxt)
                                    TrnAct.AddNewlyCreatedDBObject(BrkTxt, True)
                                    TrnAct.Commit()
                                End Using

                                ' The counter advances only after a label has been placed.
                                BrkCnt += 1

                            Else

                                BrkPnt = True

                            End If

                        Loop

                        ' The saved osnap mode is restored after the loop ends.
                        Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", OsmPrv)

                    End If

                Case "INTERVAL"

                    Dim IntPrc As New PromptDoubleOptions(Environment.NewLine & "DS> Interval Value:")
                    IntPrc.DefaultValue = SprInt

                    Dim IntRes As PromptDoubleResult = ActEdt.GetDouble(IntPrc)
                    ' A new interval is stored only on OK; otherwise the current one stays.
                    If IntRes.Status = PromptStatus.OK Then
                        SprInt = IntRes.Value
                        RegPutValue("MapWorks", "SurCnvSec", "SprInt", SprInt)
                    End If

                Case "PROCESS"

                    ' SelectAlignment returns the alignment info, and a valid HorOid is required
                    ' before anything is selected.
                    Dim ActAli As Alignments.AlignInfo = Alignments.SelectAlignment
                    If ActAli.HorOid.IsValid Then

                        ActEdt.WriteMessage(vbLf & "DS> Select Section Polylines, Break & Tag Annotation  ...")

                        Dim FilTyp As New List(Of TypedValue)
                        ' The filter takes section polylines, break TEXT and tag MTEXT together in
                        ' one selection.
                        FilTyp.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE,MTEXT,TEXT"))
                        Dim SurSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
                        If SurSet.Status = PromptStatus.OK Then

                            Dim ExgPrc As New PromptDoubleOptions(Environment.NewLine & "DS> Exaggeration:")
                            ' Exaggeration defaults to 1, which treats vertical drawing distances
                            ' as true elevation differences.
                            ExgPrc.DefaultValue = 1
                            Dim ExgRes As PromptDoubleResult = ActEdt.GetDouble(ExgPrc)
                            If ExgRes.Status = PromptStatus.OK Then

                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction
                                    Dim BlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)

                                    ' SecPly lists the section polylines, and TagCol maps each
                                    ' break name to its layer. TagLst maps a break text's 2D point
                                    ' to its name, and RefPnt maps a tag's location to its station
                                    ' and elevation. TagInf maps each break name to its points,
                                    ' ordered by station.
                                    Dim SecPly As New List(Of ObjectId)
                                    Dim TagCol As New Dictionary(Of String, ObjectId)
                                    Dim TagLst As New Dictionary(Of Point2d, String)
                                    Dim RefPnt As New Dictionary(Of Point3d, Point2d)
                                    Dim TagInf As New Dictionary(Of String, SortedDictionary(Of Double, Point3d))

                                    For Each PopOid As ObjectId In SurSet.Value.GetObjectIds
                                        Dim PopEnt As Entity = PopOid.GetObject(OpenMode.ForRead)
                                        ' DBText covers the single-line TEXT entities written by
                                        ' Breaks, and MText covers the tags written by Tag.
                                        If TypeOf PopEnt Is DBText Then
                                            Dim BrkTxt As DBText = PopEnt
                                            ' Dictionary.Add throws on a repeated key, so two
                                            ' break texts at the same point stop the command. The
                                            ' same holds for two tag MTexts at the same location.
                                            TagLst.Add(SupExtPoint3d.To2D(BrkTxt.AlignmentPoint), BrkTxt.TextString)

                                            If TagInf.ContainsKey(BrkTxt.TextString) = False Then
                                                ' The first text seen with a given name supplies the
                                                ' layer for that whole break line.
                                                TagCol.Add(BrkTxt.TextString, BrkTxt.LayerId)
                                                TagInf.Add(BrkTxt.TextString, New SortedDictionary(Of Double, Point3d))
                                            End If

                                        ElseIf TypeOf PopEnt Is MText Then
                                            Dim BrtMtx As MText = PopEnt
                                            ' Each tag MText must hold at least two lines, station
                                            ' first and elevation second, as the Tag option writes
                                            ' them. With fewer lines, TxtVal(1) throws.
                                            Dim TxtVal() As String = BrtMtx.Text.Split(vbCr)
                                            ' The first line of the tag is parsed as the station.
                                            Dim BrkPrc As Double = SupExtStrings.ToDouble(TxtVal(0))
                                            Dim BrkElv As Double = SupExtStrings.ToDouble(TxtVal(1))
                                            Dim BrkPnt As New Point3d(BrtMtx.Location.X, BrtMtx.Location.Y, BrkElv)
                                            ' RefPnt is keyed by the tag's 3D location and stores
                                            ' the station as X and the elevation as Y of a
                                            ' Point2d.
                                            RefPnt.Add(BrtMtx.Location, New Point2d(BrkPrc, BrkElv))
                                        Else
                                            ' By the selection filter, anything that is not text
                                            ' or MText is an LWPOLYLINE, so SecPly holds only
                                            ' section polylines.
                                            SecPly.Add(PopOid)
                                        End If
                                    Next

                                    ' Without any tag MText no section can be placed, so an error
                                    ' is echoed instead.
                                    If RefPnt.Count > 0 Then

                                        Dim ExtNew As Extents3d
                                        Dim EntCnt As Point3d
                                        Dim RefPnt2 As Point2d
                                        Dim DisTre As Double
                                        Dim DisPrc As Double
                                        Dim DisElv As Double
                                        Dim SecPnts As List(Of Point3d)
                                        Dim LctNor As Double
                                        Dim LctEas As Double

                                        Dim CloVal As Double

                                        For Each SecOid As ObjectId In SecPly
                                            Dim SecPln As Polyline = SecOid.GetObject(OpenMode.ForRead)
                                            ' EntCnt starts at the centre of the section's extents
                                            ' and is replaced below by the nearest tag's location.
                                            EntCnt = SupExtExtents3d.Center(SecPln.GeometricExtents)

                                            Dim RefTre As New List(Of Point2d)
                                            ' CloVal starts at Double.MaxValue so the first tag
                                            ' checked is always taken and then replaced by any
                                            ' nearer one.
                                            CloVal = Double.MaxValue
                                            ' The nearest tag is found by distance from the centre
                                            ' of the section's extents (each tag measured from it, not
                                            ' from a nearer tag found on the way). EntCnt is then
                                            ' replaced by that tag's location, so the offsets below are
                                            ' measured from the tag.
                                            For Each TrePrc As KeyValuePair(Of Point3d, Point2d) In RefPnt
                                                DisTre = SupGenMath.Distance(SupExtExtents3d.Center(SecPln.GeometricExtents), TrePrc.Key, False)
                                                If DisTre < CloVal Then
                                                    RefPnt2 = TrePrc.Value
                                                    DisPrc = RefPnt2.X
                                                    DisElv = RefPnt2.Y
                                                    EntCnt = TrePrc.Key
                                                    CloVal = DisTre
                                                End If
                                            Next

                                            ' SecPnts gathers the placed vertices of this one
                                            ' section.
                                            SecPnts = New List(Of Point3d)
                                            ' Every vertex of a section uses the same station, the
                                            ' nearest tag's, so the vertices differ only in their
                                            ' offset and elevation.
                                            For N As Integer = 0 To SecPln.NumberOfVertices - 1
                                                Dim SecPnt As Point2d = SecPln.GetPoint2dAt(N)
                                                ' Offset is the horizontal distance from the nearest
                                                ' tag MText. The vertical drawing difference from
                                                ' that tag, times the exaggeration factor, is added
                                                ' to the tag's elevation.
                                                Dim EntOff As Double = SecPnt.X - EntCnt.X
                                                ' For example, a tag at (500,200) reading elevation
                                                ' 102.0 and a vertex at (512,203) give offset 12 and
                                                ' elevation 105.0 with factor 1. With factor 0.1 the
                                                ' elevation is 102.3.
                                                Dim SecDif As Double = (SecPnt.Y - EntCnt.Y) * ExgRes.Value
                                                ' SecVal is the vertex elevation: the tag's
                                                ' elevation plus the exaggerated vertical
                                                ' difference.
                                                Dim SecVal As Double = DisElv + SecDif
                                                ' PointLocation is given the station and the offset,
                                                ' which is negative to the left of the tag, and
                                                ' fills LctNor and LctEas. A vertex for which it
                                                ' returns False is left out.
                                                If Alignments.PointLocation(ActAli.HorOid, DisPrc, EntOff, LctNor, LctEas) = True Then
                                                    SecPnts.Add(New Point3d(LctEas, LctNor, SecVal))
                                                    ' Break tags are matched to section vertices by
                                                    ' exact 2D equality, so each break text must sit
                                                    ' exactly on a vertex. The Breaks option forces
                                                    ' Endpoint osnap to make that happen.
                                                    If TagLst.ContainsKey(SecPnt) = True Then
                                                        ' The break's name selects its station-sorted point
                                                        ' list, which is updated and stored back.
                                                        Dim TagNam As String = TagLst(SecPnt)
                                                        Dim TagPnt As SortedDictionary(Of Double, Point3d) = TagInf(TagNam)
                                                        ' For each break name, only the first vertex found
                                                        ' at a given station is kept. The SortedDictionary
                                                        ' orders the points by station, so the 3D polyline
                                                        ' runs along the alignment.
                                                        If TagPnt.ContainsKey(DisPrc) = False Then
                                                            TagPnt.Add(DisPrc, New Point3d(LctEas, LctNor, SecVal))
                                                        End If
                                                        TagInf(TagNam) = TagPnt
                                                    End If
                                                End If
                                            Next

                                            ' The section becomes an open, simple 3D polyline
                                            ' through the placed vertices.
                                            Dim OphPly As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(SecPnts), False)

                                            Using OphPly
                                                OphPly.SetDatabaseDefaults()
                                                ' SetPropertiesFrom copies the layer, colour and
                                                ' similar properties from the source section
                                                ' polyline.
                                                OphPly.SetPropertiesFrom(SecPln)
                                                BlkRec.AppendEntity(OphPly)
                                                TrnAct.AddNewlyCreatedDBObject(OphPly, True)
                                            End Using

                                        Next

                                        ' Each break name becomes one 3D polyline joining its
                                        ' points across sections, in station order.
                                        For Each TagLin As KeyValuePair(Of String, SortedDictionary(Of Double, Point3d)) In TagInf
                                            Dim BrkPnt2 As New List(Of Point3d)
                                            Dim BrkSor As SortedDictionary(Of Double, Point3d) = TagLin.Value
                                            For Each BrkPoi As KeyValuePair(Of Double, Point3d) In BrkSor
                                                BrkPnt2.Add(BrkPoi.Value)
                                            Next

                                            Dim BrkPly As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(BrkPnt2), False)

                                            Using BrkPly
                                                BrkPly.SetDatabaseDefaults()
                                                ' The break polyline goes on the layer of the first
                                                ' text seen with that name.
                                                BrkPly.LayerId = TagCol.Item(TagLin.Key)
                                                BlkRec.AppendEntity(BrkPly)
                                                TrnAct.AddNewlyCreatedDBObject(BrkPly, True)
                                            End Using

                                        Next

                                    Else

                                        EchoString(ActEdt, "DS> Error: No Tag Mtext Objects Selected !!!", True)

                                    End If

                                    ' All section and break polylines are committed together.
                                    TrnAct.Commit()

                                End Using

                            End If

                        End If

                    End If

                Case "TAG"

                    ' StaDef and ElvDef start at 0 each time Tag runs.
                    Dim StaDef As Double
                    Dim ElvDef As Double

                    Dim AddOne As Boolean = True

                    Do While AddOne

                        Dim LabPnt As New PromptPointOptions(Environment.NewLine & "DS> Mark Point:")
                        Dim TagPnt As PromptPointResult = ActEdt.GetPoint(LabPnt)
                        If TagPnt.Status = PromptStatus.OK Then

                            Dim StaPrc As New PromptDoubleOptions(Environment.NewLine & "DS> Station Value:")
                            StaPrc.DefaultValue = StaDef
                            ' UseDefaultValue lets Enter accept the station shown.
                            StaPrc.UseDefaultValue = True
                            Dim StaRes As PromptDoubleResult = ActEdt.GetDouble(StaPrc)
                            If StaRes.Status = PromptStatus.OK Then

                                Dim ElvPrc As New PromptDoubleOptions(Environment.NewLine & "DS> Elevation Value:")
                                ElvPrc.DefaultValue = ElvDef
                                ElvPrc.UseDefaultValue = True
                                Dim ElvRes As PromptDoubleResult = ActEdt.GetDouble(ElvPrc)
                                If ElvRes.Status = PromptStatus.OK Then

                                    Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction
                                        Dim TxtMod As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)
                                        Dim TxtNew As New MText
                                        TxtNew.SetDatabaseDefaults()
                                        ' "\P" is the MText paragraph break; Process splits the
                                        ' text back into station and elevation lines.
                                        TxtNew.Contents = StaRes.Value.ToString & "\P" & ElvRes.Value.ToString
                                        ' MiddleCenter attachment puts the picked mark at the
                                        ' centre of the text.
                                        TxtNew.Attachment = AttachmentPoint.MiddleCenter
                                        TxtNew.Location = TagPnt.Value
                                        ' A width of 0 turns off wrapping, so the two values stay
                                        ' on their own lines.
                                        TxtNew.Width = 0
                                        TxtMod.AppendEntity(TxtNew)
                                        TrnDB.AddNewlyCreatedDBObject(TxtNew, True)
                                        ' Each tag is committed as soon as it is placed.
                                        TrnDB.Commit()
                                    End Using

                                    ' The next elevation default is this answer.
                                    ElvDef = ElvRes.Value
                                    ' With SprInt (the last Interval, 100 at first) and StaDef starting at 0,
                                    ' successive default stations are 0, 100, 200. The default elevation is
                                    ' the last one entered.
                                    StaDef += SprInt

                                End If

                            End If

                        Else

                            ' Any non-OK result at the mark prompt, including a cancel or Enter,
                            ' ends tagging.
                            AddOne = False

                        End If

                    Loop

            End Select

        End If

    End Sub

#End Region

#Region "SpillPoint"

    ''' <summary>
    ''' Finds the spill level of a depression. Starting at the lowest surface point in a picked
    ''' rectangle, it raises contour levels while closed contours still enclose that point. It then
    ''' draws the last enclosing contour and marks where the ground falls away outside it.
    ''' </summary>
    Public Sub SpillPoint()

        ' DrawClear removes temporary graphics left by an earlier run before new markers are
        ' drawn.
        DrawClear(ActEdt)

        SetCommandHelp(ActEdt, "")

        Dim DonEdt As Boolean = False

        Dim Action As String = "SurPndSpl"

        Dim ConInt As Double
        Dim OfsDis As Double
        Dim DenVal As Double
        Dim SavPly As Boolean
        ' GrpKey is made once per run and names the group created for the boundaries.
        Dim GrpKey As String = SupExtDateTime.DateTimeKey(Nothing)

        ' These settings persist in the registry between sessions; the defaults shown apply on
        ' first use.
        ConInt = RegGetValue("MapWorks", Action, "ConInt", 0.5)
        OfsDis = RegGetValue("MapWorks", Action, "PrjDis", 5.0)
        DenVal = RegGetValue("MapWorks", Action, "DenVal", 0.0)
        ' SavPly comes from ShoRep and decides whether the volume report opens at the end.
        SavPly = RegGetValue("MapWorks", Action, "ShoRep", False)

        ' The loop repeats only while a keyword is chosen. A corner pick or a cancel ends it.
        Do While DonEdt = False

            ' The current interval, projection distance, densify value and report flag are echoed
            ' on each pass, the numbers to one decimal.
            EchoString(ActEdt, String.Format("DS> Interval:{0}, Project:{1}, Densify:{2}, Report:{3}", ConInt.ToString("0.0"), OfsDis.ToString("0.0"), DenVal.ToString("0.0"), SavPly))
            EchoString(ActEdt, "DS> Define Rectangle Enclosing Potential Low Point ...", True)

            Dim PntPrc As New PromptPointOptions(vbCrLf & "DS> First Corner:")
            ' The keywords are offered on the first corner prompt, so settings can be changed
            ' before a rectangle is picked.
            PntPrc.Keywords.Add("Densify")
            PntPrc.Keywords.Add("Interval")
            PntPrc.Keywords.Add("Project")
            PntPrc.Keywords.Add("Report")
            PntPrc.AllowNone = True

            Dim FstPnt As PromptPointResult = ActEdt.GetPoint(PntPrc)

            If FstPnt.Status = PromptStatus.OK Then

                Dim OthPrc As New PromptCornerOptions(vbCrLf & "DS> Other Corner:", FstPnt.Value)
                ' GetCorner draws a rectangle from the first corner while the other corner is
                ' picked.
                Dim OthPnt As PromptPointResult = ActEdt.GetCorner(OthPrc)
                If OthPnt.Status = PromptStatus.OK Then

                    Dim IntExt As New Extents3d

                    IntExt.AddPoint(FstPnt.Value)
                    IntExt.AddPoint(OthPnt.Value)

                    Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                        ' The surface is picked after the rectangle, inside the transaction.
                        Dim SurPri As Surfaces.SurfaceInfo = Surfaces.EditorSelect

                        If SurPri.ValRes = True Then

                            ' Only surface points within the rectangle's extents are collected for
                            ' the low point search.
                            Dim SurPnt As List(Of Point3d) = Surfaces.GetPoints(SurPri.SurNam, IntExt)
                            ' Index 0 of the HighLow result is used as the lowest surface point
                            ' inside the rectangle.
                            Dim LohFin As List(Of Point3d) = SupExtPoint3d.HighLow(SurPnt)
                            Dim LowPnt As Point3d = LohFin(0)

                            SupExtEditor.DrawTriangle(SupExtEditor.ActEdt, LowPnt, 4)
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Lowest Point (" & SupExtPoint3d.ToStringXYZ(LowPnt, "0.00") & ") Shown ...", True)

                            Dim DprPrc As New PromptPointOptions(vbLf & "DS> Depression Center (Enter to Use Point Shown):")
                            ' AllowNone lets Enter keep the marked low point.
                            DprPrc.AllowNone = True

                            Dim DprRes As PromptPointResult = ActEdt.GetPoint(DprPrc)
                            ' Enter (None) keeps the shown lowest point. A picked point takes its
                            ' elevation from the surface instead.
                            If DprRes.Status = PromptStatus.OK OrElse DprRes.Status = PromptStatus.None Then

                                Dim LowVal As Double

                                If DprRes.Status = PromptStatus.OK Then
                                    ' A picked centre takes its Z from the surface at that X and
                                    ' Y.
                                    LowVal = Surfaces.ElevAtPoint(DprRes.Value, SurPri.SurNam)
                                    LowPnt = New Point3d(DprRes.Value.X, DprRes.Value.Y, LowVal)
                                    EchoString(ActEdt, vbLf & "DS> Picked Point Elevation:" & LowVal.ToString("0.00"), True)
                                End If

                                ' Stated times both contour passes and the drawing that follows
                                ' them.
                                Dim Stated As Date = Now
                                Dim TopPnt As Double

                                ' Primar gathers contours that do not enclose the low point.
                                ' Bounds gathers the seed diamond and every enclosing contour.
                                Dim Primar As New List(Of List(Of Point3d))
                                Dim Bounds As New List(Of List(Of Point3d))

                                Dim TmpCol As New List(Of Point3d)
                                ' A 0.01-unit diamond around the low point seeds Bounds, so at
                                ' least one outline is drawn even when no contour encloses the
                                ' point.
                                TmpCol.Add(SupExtPoint3d.North(LowPnt, 0.01))
                                TmpCol.Add(SupExtPoint3d.East(LowPnt, 0.01))
                                TmpCol.Add(SupExtPoint3d.South(LowPnt, 0.01))
                                TmpCol.Add(SupExtPoint3d.West(LowPnt, 0.01))
                                Bounds.Add(TmpCol)

                                ' FndLow holds the highest level found so far that has a closed
                                ' contour around the low point.
                                Dim FndLow As Double = Double.MinValue

                                ' Only the surface's maximum Z is used, as the upper limit of both
                                ' passes.
                                Dim Extent As Extents3d = Surfaces.Extents(SurPri.SurNam)
                                Dim TinMin As Double = Extent.MinPoint.Z
                                Dim TinMax As Double = Extent.MaxPoint.Z


                                ' The primary pass starts at the low elevation rounded by ConInt
                                ' and steps by ConInt up to the surface's maximum elevation.
                                Dim StaVal As Double = SupGenDouble.RoundBy(LowPnt.Z, ConInt)
                                Dim Contur As List(Of List(Of Point3d))
                                Dim ConPrc As Double

                                ' With StaVal 98.0, ConInt 0.5 and TinMax 100.0, the levels traced
                                ' are 98.0, 98.5, 99.0 and so on.
                                For ConPrc = StaVal To TinMax Step ConInt

                                    EchoString(ActEdt, "DS> Primary Evaluation:" & ConPrc.ToString("0.00"), False)

                                    ' Contours returns the contour point lists at this level, and
                                    ' each one is tested below.
                                    Contur = Surfaces.Contours(SurPri.SurNam, ConPrc)

                                    If Contur.Count > 0 Then
                                        Dim LstVal As Boolean
                                        For Each TmpCon As List(Of Point3d) In Contur
                                            ' LstVal marks whether this contour became a boundary.
                                            LstVal = False

                                            ' Closed contours that enclose the low point become
                                            ' boundaries and raise FndLow to their level. Every
                                            ' other contour goes to Primar, to be tested later as
                                            ' an island inside the final contour.
                                            If SupExtPoint3d.IsClosed(TmpCon) AndAlso SupExtPoint3d.Encloses(TmpCon, LowPnt) Then
                                                Bounds.Add(TmpCon)
                                                FndLow = ConPrc
                                                LstVal = True
                                            End If

                                            If LstVal = False Then Primar.Add(TmpCon)

                                        Next
                                    Else
                                        ' An empty level above the start ends the pass. The start
                                        ' level itself may be empty without stopping it.
                                        If ConPrc > StaVal Then Exit For
                                    End If

                                Next

                                EchoString(ActEdt, "DS> Primary Evaluation Complete", True)

                                ' BndMst ends as the last closed contour around the low point
                                ' found by the secondary pass.
                                Dim BndMst As New List(Of Point3d)

                                ' The secondary pass refines FndLow in 0.01 steps. With FndLow at
                                ' 98.5 it tests 98.51, 98.52 and so on, keeping the last closed
                                ' contour around the low point, and stops at the first level that
                                ' returns no contours.
                                For ConPrc = FndLow + 0.01 To TinMax Step 0.01

                                    EchoString(ActEdt, "DS> Secondary Evaluation: " & ConPrc.ToString("0.00"), False)
                                    Dim LstVal As Boolean = False
                                    ' Each finer level is traced again on the same surface.
                                    Contur = Surfaces.Contours(SurPri.SurNam, ConPrc)
                                    If Contur.Count > 0 Then
                                        For Each ConCol As List(Of Point3d) In Contur
                                            If SupExtPoint3d.IsClosed(ConCol) AndAlso SupExtPoint3d.Encloses(ConCol, LowPnt) Then
                                                ' A copy is taken, so tracing later levels cannot
                                                ' change the kept contour.
                                                BndMst = New List(Of Point3d)(ConCol.ToArray())
                                                FndLow = ConPrc
                                            End If
                                        Next
                                    Else
                                        ' A level with no contours marks the end of the secondary
                                        ' pass.
                                        LstVal = True
                                    End If
                                    If LstVal = True Then Exit For
                                Next

                                EchoString(ActEdt, "DS> Secondary Evaluation Complete", True)


                                ' Islands and the final contour are added only when the secondary
                                ' pass found a contour.
                                If BndMst.Count > 0 Then
                                    For Each Bndn As List(Of Point3d) In Primar
                                        If SupExtPoint3d.IsClosed(Bndn) Then
                                            ' Closed primary contours lying inside the final
                                            ' contour are kept as islands.
                                            If SupExtPoint3d.Encloses(BndMst, Bndn) Then Bounds.Add(Bndn)
                                        End If
                                    Next
                                    Bounds.Add(BndMst)
                                End If

                                If Bounds.Count > 0 Then

                                    ' OidCol collects every polyline drawn so that they can all be
                                    ' grouped together.
                                    Dim OidCol As New List(Of ObjectId)

                                    For Each Bndn As List(Of Point3d) In Bounds
                                        ' Each boundary is closed to within 1e-8 before its
                                        ' winding is tested.
                                        Bndn = SupExtPoint3d.Closed(Bndn, False, 0.00000001)
                                        ' Every boundary is made clockwise so that the bisector
                                        ' directions below are consistent.
                                        If SupExtPoint3d.Clockwise(Bndn) = False Then Bndn.Reverse()
                                        ' AddPolylineX adds the boundary to ActSpc. It is then
                                        ' closed and coloured red, index 1.
                                        Dim Pline As Polyline = SupExtBlockRec.AddPolylineX(SupExtEditor.ActSpc, Bndn, Nothing)
                                        Pline.Closed = True
                                        OidCol.Add(Pline.ObjectId)
                                        Pline.ColorIndex = 1
                                        ' Exact comparison works because contours traced at a
                                        ' level carry that level as Z. Only contours at the final
                                        ' level get spill rays.
                                        If Bndn(0).Z.Equals(FndLow) Then
                                            Dim ClkWis As Boolean = Not SupExtPoint3d.Clockwise(Bndn)
                                            ' A non-zero densify value adds vertices along the
                                            ' final contour before the bisectors are built; 0
                                            ' leaves the contour as traced.
                                            If DenVal.Equals(0) = False Then Bndn = SupExtPoint3d.Densified(Bndn, DenVal)
                                            ' Bisectors project OfsDis from each vertex. A ray
                                            ' whose end lands outside the contour and whose slope
                                            ' is negative runs downhill away from the depression,
                                            ' and it is drawn with an arrow.
                                            Dim Segmnt As List(Of Segment) = SupExtPoint3d.Bisectors(Bndn, OfsDis, ClkWis)
                                            ' The final contour's extents are passed with it to
                                            ' PntInPoly for the outside test.
                                            Dim SpalPn As Extents3d = SupExtPoint3d.Extents(Bndn)

                                            For Each Beamer As Segment In Segmnt
                                                If SupGenMath.PntInPoly(Beamer.EndPnt, SpalPn, Bndn, False) = False Then
                                                    ' The ray end takes its Z from the surface, so the
                                                    ' segment's slope compares the ground at both ends.
                                                    Dim SegElv As Double = Surfaces.ElevAtPoint(Beamer.EndPnt, SurPri.SurNam)
                                                    SupExtPoint3d.SetElevAbsolute(Beamer.EndPnt, SegElv)
                                                    If Beamer.Slope < 0 Then
                                                        SupExtEditor.DrawLine(SupExtEditor.ActEdt, Beamer.BegPnt, Beamer.EndPnt, 7)
                                                        ' The arrow is placed at the ray end and points
                                                        ' along the ray's azimuth.
                                                        SupExtEditor.DrawArrow(SupExtEditor.ActEdt, Beamer.EndPnt, SupGenMath.Azimuth(Beamer.BegPnt, Beamer.EndPnt), 2)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' One group per command run, keyed by GrpKey, lets the report
                                    ' dialog find these polylines.
                                    Dim DbsGrp As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                                    Using AddGrp As New Group("Added: " & Now.ToString, True)
                                        ' The group is stored under DSCG_ followed by GrpKey, and
                                        ' its description carries the current time.
                                        DbsGrp.SetAt("DSCG_" & GrpKey, AddGrp)
                                        TrnAct.AddNewlyCreatedDBObject(AddGrp, True)
                                        ' The ids are added after the group has been registered
                                        ' with the transaction.
                                        SupExtGroup.AddObjectIds(AddGrp, OidCol.ToArray)
                                    End Using
                                    SupExtEditor.EchoString(SupExtEditor.ActEdt, vbLf & "DS> PolyContour Group: " & GrpKey, True)
                                    ' The final elevation reported is FndLow, the level of the
                                    ' last enclosing contour.
                                    SupExtEditor.EchoString(SupExtEditor.ActEdt, vbLf & "DS> Final Elevation: " & FndLow.ToString("0.00"), True)

                                End If

                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total Processing Time ... " & Now.Subtract(Stated).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                            End If

                        Else

                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Selecting Surface !!!", True)

                        End If

                        ' The transaction is committed even when the surface pick failed, in which
                        ' case nothing is drawn.
                        TrnAct.Commit()

                    End Using

                End If

                ' This is set even when the other corner is cancelled, so one rectangle pick
                ' always ends the loop.
                DonEdt = True

            Else

                If FstPnt.Status = PromptStatus.Keyword Then

                    Select Case FstPnt.StringResult

                        Case "Densify"

                            Dim ConPrc As New PromptDoubleOptions(vbCrLf & "DS> Densify Final Contour:")
                            ' Zero is allowed and means no densification; Enter keeps the current
                            ' value.
                            ConPrc.AllowZero = True
                            ConPrc.AllowNone = True
                            ConPrc.DefaultValue = DenVal

                            Dim ConRes As PromptDoubleResult = ActEdt.GetDouble(ConPrc)
                            If ConRes.Status = PromptStatus.OK Then
                                DenVal = ConRes.Value
                                RegPutValue("MapWorks", Action, "DenVal", DenVal)
                            End If

                        Case "Interval"

                            Dim IntPrc As New PromptDoubleOptions(vbCrLf & "DS> Standard Contour Interval:")
                            ' Zero is refused because the primary pass steps upward from the start
                            ' level by this interval.
                            IntPrc.AllowZero = False
                            IntPrc.AllowNone = True
                            IntPrc.DefaultValue = ConInt

                            Dim IntRes As PromptDoubleResult = ActEdt.GetDouble(IntPrc)
                            If IntRes.Status = PromptStatus.OK Then
                                ConInt = IntRes.Value
                                RegPutValue("MapWorks", Action, "ConInt", ConInt)
                            End If


                        Case "Project"

                            Dim OfsPrc As New PromptDoubleOptions(vbCrLf & "DS> Spillway Project Distance:")
                            ' The projection distance sets the length of each spill ray cast from
                            ' the final contour.
                            OfsPrc.AllowZero = True
                            OfsPrc.AllowNone = True
                            OfsPrc.DefaultValue = OfsDis

                            Dim OfsRes As PromptDoubleResult = ActEdt.GetDouble(OfsPrc)
                            If OfsRes.Status = PromptStatus.OK Then
                                OfsDis = OfsRes.Value
                                RegPutValue("MapWorks", Action, "PrjDis", OfsDis)
                            End If

                        Case "Report"

                            ' Report is a toggle, not a prompt; each choice flips the setting and
                            ' stores it.
                            SavPly = Not SavPly
                            RegPutValue("MapWorks", Action, "ShoRep", SavPly)

                    End Select

                ElseIf FstPnt.Status = PromptStatus.Cancel Then

                    ' A cancel at the first corner prompt ends the loop without running the
                    ' analysis.
                    DonEdt = True

                End If

            End If

        Loop

        ActEdt.Regen()

        If SavPly Then

            ' The dialog receives the group key, not the objects, and reads the boundaries through
            ' that group.
            Using RepVol As New PlcVolumes
                RepVol.UseGrp = GrpKey
                RepVol.ShowDialog()
            End Using

        End If

    End Sub

#End Region

#Region "Tag Figures"

    ''' <summary>
    ''' PrcOpt must be "BND" or "BRK". Anything else leaves SubTyp empty, and Assign would fail when
    ''' indexing it.
    ''' </summary>
    Public Sub TagFigures(PrcOpt As String)

        SetCommandHelp(ActEdt, "")

        ' TagKey is the XData application name. BND and BRK each use their own name, so boundary
        ' and break tags are stored independently.
        Dim TagKey As String = ""
        ' SubTyp holds the two sub-type names for the chosen kind, in the order that fixes their
        ' stored numbers.
        Dim SubTyp As New List(Of String)

        Select Case PrcOpt
            Case "BND"
                TagKey = "DSMW_BOUNDTAG"
                SubTyp.Add("Exterior")
                SubTyp.Add("Interior")
            Case "BRK"
                TagKey = "DSMW_BREAKTAG"
                SubTyp.Add("Hard")
                SubTyp.Add("Soft")
        End Select

        Dim EndPrc As Boolean = False

        ' The option prompt repeats until eXit, Enter or any result other than a keyword.
        Do While EndPrc = False

            Dim ActPrc As New PromptKeywordOptions(vbLf & "DS> Option ")
            ActPrc.Keywords.Add("Assign")
            ActPrc.Keywords.Add("Identify")
            ActPrc.Keywords.Add("Highlight")
            ActPrc.Keywords.Add("Remove")
            ActPrc.Keywords.Add("eXit")
            ActPrc.AllowNone = True
            ' Enter leaves the loop, either through the eXit default or through the None status
            ' handled at the end.
            ActPrc.Keywords.Default = "eXit"

            Dim ActRes As PromptResult = ActEdt.GetKeywords(ActPrc)

            If ActRes.Status = PromptStatus.OK Or ActRes.Status = PromptStatus.Keyword Then

                Select Case ActRes.StringResult.ToUpper

                    Case "ASSIGN"

                        Dim TypPrc As New PromptKeywordOptions(vbLf & "DS> Tag As ")
                        TypPrc.Keywords.Add(SubTyp(0))
                        TypPrc.Keywords.Add(SubTyp(1))
                        ' The first sub-type is the default: Exterior for boundaries and Hard for
                        ' breaks.
                        TypPrc.Keywords.Default = SubTyp(0)

                        Dim TypRes As PromptResult = ActEdt.GetKeywords(TypPrc)
                        If TypRes.Status = PromptStatus.OK Or TypRes.Status = PromptStatus.Keyword Then

                            Dim FilTyp As New List(Of TypedValue)
                            ' Only curve types can be tagged.
                            FilTyp.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))

                            Dim SurSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
                            If SurSet.Status = PromptStatus.OK Then

                                Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                    ' The application name must be registered before XData using
                                    ' it can be stored.
                                    RegAppAdd(ActDbs, TagKey)

                                    Using RslBuf As New ResultBuffer
                                        ' The first value in the buffer names the application, as
                                        ' XData requires.
                                        RslBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, TagKey))
                                        ' The stored sub-type is 1-based: Exterior or Hard is 1,
                                        ' Interior or Soft is 2. Identify subtracts 1 when reading
                                        ' it back.
                                        RslBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, SubTyp.IndexOf(TypRes.StringResult) + 1))
                                        Dim SurEnt As Entity
                                        ' The same buffer is assigned to every selected object, so
                                        ' all of them receive the same sub-type.
                                        For Each SurOid As ObjectId In SurSet.Value.GetObjectIds
                                            SurEnt = SurOid.GetObject(OpenMode.ForWrite)
                                            ' Assigning replaces any earlier tag of this key on
                                            ' the object.
                                            SurEnt.XData = RslBuf
                                        Next
                                    End Using

                                    TrnAct.Commit()

                                End Using

                            End If

                        End If

                    Case "IDENTIFY"

                        Dim SegPrc As New PromptEntityOptions(vbLf & "DS> Select Object:")
                        SegPrc.SetRejectMessage(vbLf & "DS> Selection Error !")

                        Dim SegRes As PromptEntityResult = ActEdt.GetEntity(SegPrc)
                        If SegRes.Status = PromptStatus.OK Then

                            Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                Dim SegEnt As Entity = SegRes.ObjectId.GetObject(OpenMode.ForRead)
                                ' XdataNames lists the applications that have data on the object,
                                ' and only an object holding TagKey is read.
                                If SupExtEntity.XdataNames(SegEnt).Contains(TagKey) Then
                                    ' In the returned array, index 0 holds the application name
                                    ' and index 1 the stored sub-type.
                                    Dim TagVal As Array = SegEnt.GetXDataForApplication(TagKey).AsArray
                                    Dim TagInd As Integer = TagVal(1).Value
                                    ' For a stored 2, SubTyp(1) is shown: Interior for boundaries
                                    ' and Soft for breaks.
                                    EchoString(ActEdt, "DS> Object Tagged as " & SubTyp(TagInd - 1) & " Breakline.", True)
                                Else
                                    EchoString(ActEdt, "DS> Object Has No Tag Designation!", True)
                                End If

                                TrnAct.Commit()

                            End Using

                        End If

                    Case "HIGHLIGHT"

                        EchoString(ActEdt, "DS> Select Objects to Evaluate ...")

                        Dim FilTyp As New List(Of TypedValue)
                        FilTyp.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))

                        Dim SegSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
                        If SegSet.Status = PromptStatus.OK Then

                            Dim PrcCnt As Integer = 0

                            Using TrnDB As Transaction = ActDbs.TransactionManager.StartTransaction

                                ' Objects are opened for read only, since highlighting does not
                                ' modify them.
                                For Each SegOid As ObjectId In SegSet.Value.GetObjectIds
                                    Dim SegEnt As Entity = SegOid.GetObject(OpenMode.ForRead)
                                    If SupExtEntity.XdataNames(SegEnt).Contains(TagKey) Then
                                        ' Highlighting affects the display only and clears on
                                        ' regen or reselection.
                                        SegEnt.Highlight()
                                        PrcCnt += 1
                                    End If
                                Next

                                TrnDB.Commit()

                            End Using

                            ' The echo reports the tagged objects against the total selected, for
                            ' example (3) of (10).
                            EchoString(ActEdt, "DS> " & TagKey & " (" & PrcCnt.ToString & ") of (" & SegSet.Value.GetObjectIds.Length.ToString & ") Objects Highlighted", True)

                        End If

                    Case "REMOVE"

                        EchoString(ActEdt, "DS> Select Objects to Remove Tags ...")

                        Dim FilTyp As New List(Of TypedValue)
                        FilTyp.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
                        ' Filtering on the application name means only tagged objects can be
                        ' picked.
                        FilTyp.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, TagKey))

                        Dim SegSet As PromptSelectionResult = ActEdt.GetSelection(New SelectionFilter(FilTyp.ToArray))
                        If SegSet.Status = PromptStatus.OK Then

                            Using TrnAct As Transaction = ActDbs.TransactionManager.StartTransaction

                                Using RslBuf As New ResultBuffer
                                    ' The buffer holds only the application name, with no values
                                    ' after it.
                                    RslBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, TagKey))
                                    Dim SegEnt As Entity
                                    For Each SegOid As ObjectId In SegSet.Value.GetObjectIds
                                        SegEnt = SegOid.GetObject(OpenMode.ForWrite)
                                        ' XData holding only the application name removes that
                                        ' application's data from the object.
                                        SegEnt.XData = RslBuf
                                    Next
                                End Using

                                ' The removal is committed once for all selected objects.
                                TrnAct.Commit()

                            End Using

                        End If

                    Case "EXIT"

                        EndPrc = True

                End Select

            Else

                ' Any result other than OK or Keyword, such as a cancel, ends the loop.
                EndPrc = True

            End If

        Loop

    End Sub

#End Region

End Module
