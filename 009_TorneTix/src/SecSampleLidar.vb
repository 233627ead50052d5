' Draws cross-section profiles from a lidar point cloud. For every sample line of a chosen
' alignment and section series, it gathers LAS/LAZ points of the selected classes that lie within
' a tolerance of the line, and draws them as a 3D polyline or as points. Accept_Click does the
' work in one transaction: it turns the sample lines into 2D segments, reads the file once through
' LASzip, buckets the hits per sample line as OffsetPoint values, then orders each bucket with
' SortByOffset or SortByChain before drawing. MainForm_Load fills the lists and restores the
' settings that MainForm_FormClosing saves under ObjKey, and changing the alignment refills the
' series list.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports SUP
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad
Imports System.Windows.Forms

''' <summary>
''' Dialog whose Accept handler turns lidar returns near section sample lines into drawing geometry;
''' its options persist between sessions through the registry.
''' </summary>
Public Class SecSampleLidar

    ''' <summary>
    ''' One lidar hit assigned to a sample line: PrmVal is its position along the line, used for
    ''' ordering, and PntLoc is the location that gets drawn.
    ''' </summary>
    Public Structure OffsetPoint
        Dim PrmVal As Double
        ''' <summary>
        ''' Either the foot of the perpendicular on the sample line with the lidar elevation, or the
        ''' raw lidar XYZ, depending on SnpLin.
        ''' </summary>
        Dim PntLoc As Point3d
    End Structure

    Private AliDic As New Dictionary(Of String, ObjectId)
    ''' <summary>
    ''' Key for the registry values read in MainForm_Load and written in MainForm_FormClosing, and
    ''' the topic passed to the help viewer.
    ''' </summary>
    Private ObjKey As String = "SecSmpLid"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        ' The file name is only checked for being non-empty here; a path that cannot be opened is
        ' caught later by open_reader.
        If FilNam.Text.Length > 0 Then

            If SupExtStrings.IsValid(AliLst.Text) AndAlso SupExtStrings.IsValid(SerLst.Text) Then

                Dim DrwTyp As String = DrwLst.Text
                Dim DrwLay As String = Me.DrwLay.Text
                ' Entries are matched verbatim against the text of each point's classification
                ' number, so "2,6" selects classes 2 and 6; nothing is trimmed, so a space after a
                ' comma stays part of the entry.
                Dim ClsLst As New List(Of String)(ClsStr.Text.Split(CChar(",")))

                ' The lidar read runs inside this one transaction too; leaving early through Exit
                ' Sub or a failed alignment test disposes it uncommitted, so no geometry is kept.
                Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                    Dim AliInf As Alignments.AlignInfo = Alignments.GetInfo(Me.AliLst.Text)
                    If AliInf.HorOid.IsValid Then
                        ' Sample line ids keyed by a Double; if the series has none, the
                        ' transaction still commits with nothing added.
                        Dim SmpDic As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(AliInf.HorOid, SerLst.Text, False)
                        If SmpDic.Count > 0 Then
                            Dim OldDat As DateTime = Now()
                            Dim OfsTol As Double = SupExtStrings.ToDouble(Me.OfsTol.Text)
                            ' ------------------------------------------------------------------------------------------------------------------------------
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Qualifying Points ... ", False) : SupGenSystem.DoEvents()
                            Dim ColExt As Extents3d = Nothing
                            Dim SmpPtsDic As New Dictionary(Of ObjectId, SupExtPoint2d.Point2dPair)
                            Dim OfsPntDic As New Dictionary(Of ObjectId, List(Of OffsetPoint))
                            For Each SecKvp As KeyValuePair(Of Double, ObjectId) In SmpDic
                                ' Only the first and third returned points become the segment
                                ' ends, but every returned point widens the collection extents.
                                Dim SmpPts As List(Of Point3d) = ComSections.GetSamplePoints(SecKvp.Value, False)
                                Dim SecPts As New SupExtPoint2d.Point2dPair
                                SecPts.Item1 = SupExtPoint3d.To2D(SmpPts.Item(0))
                                SecPts.Item2 = SupExtPoint3d.To2D(SmpPts.Item(2))
                                SmpPtsDic.Add(SecKvp.Value, SecPts)
                                ' ColExt starts empty and grows to enclose every sample point of
                                ' every line.
                                SupExtExtents3d.AddPoints(ColExt, SmpPts)
                            Next
                            ' Padding by the tolerance keeps points near the outermost lines; with
                            ' extents 100 to 200 in X and OfsTol 5, X from 95 to 205 passes the
                            ' box test.
                            ColExt = SupExtExtents3d.ExpandBy(ColExt, OfsTol)
                            Dim LasFil As New LASzip.Net.laszip()
                            ' open_reader returns zero on success; on failure the sub exits inside
                            ' the Using, so the transaction is rolled back and the form stays
                            ' open.
                            If LasFil.open_reader(Me.FilNam.Text, True) <> 0 Then
                                MsgBox("Unable To Open Lidar File", MsgBoxStyle.Exclamation, Me.Text)
                                Exit Sub
                            End If
                            ' Reused buffer: get_coordinates fills X, Y and Z already scaled and
                            ' offset into real-world units.
                            Dim LasCrd(2) As Double
                            Try
                            Dim LasPntCnt As UInteger = LasFil.header.number_of_point_records
                            ' Files whose legacy 32-bit count is zero keep the total in the
                            ' extended 64-bit field introduced with LAS 1.4.
                            If LasPntCnt = 0 Then LasPntCnt = CUInt(LasFil.header.extended_number_of_point_records)
                            ' Points are read strictly in sequence; each read_point advances the
                            ' reader and replaces the current point.
                            For PntIdx As Integer = 0 To CInt(CLng(LasPntCnt) - 1)
                                LasFil.read_point()
                                LasFil.get_coordinates(LasCrd)
                                ' Cheap rejections come first, class membership and then the
                                ' padded bounding box, before the per-line test that costs one
                                ' closest-point query for every sample line.
                                If ClsLst.Contains(LasFil.point.classification.ToString) Then
                                    If LasCrd(0) >= ColExt.MinPoint.X Then
                                        If LasCrd(0) <= ColExt.MaxPoint.X Then
                                            If LasCrd(1) >= ColExt.MinPoint.Y Then
                                                If LasCrd(1) <= ColExt.MaxPoint.Y Then
                                                    ' A point is tested against every sample line and is
                                                    ' added to each line it is within the tolerance of,
                                                    ' so one return can appear in several sections.
                                                    For Each SecKvp As KeyValuePair(Of ObjectId, SupExtPoint2d.Point2dPair) In SmpPtsDic
                                                        Using SmpLin As New LineSegment2d(SecKvp.Value.Item1, SecKvp.Value.Item2)
                                                            Dim QryPnt As Point2d = New Point2d(LasCrd(0), LasCrd(1))
                                                            Using PntCur As PointOnCurve2d = SmpLin.GetClosestPointTo(QryPnt)
                                                                If PntCur.Parameter >= 0.0 AndAlso PntCur.Parameter <= 1.0 Then
                                                                    ' With OfsTol 5, a point 4.9 units from its foot on
                                                                    ' the line is kept and one 5.1 units away is
                                                                    ' dropped.
                                                                    If QryPnt.GetDistanceTo(PntCur.Point) <= OfsTol Then
                                                                        Dim OfsPnt As New OffsetPoint
                                                                        ' PrmVal holds the 0..1 parameter along the sample
                                                                        ' line. A point whose foot lies 40 m
                                                                        ' along a 100 m line gets 0.4.
                                                                        OfsPnt.PrmVal = PntCur.Parameter
                                                                        ' Snapping puts the point exactly on the section
                                                                        ' line so the drawn profile lies in the section's
                                                                        ' vertical plane; otherwise the scatter across the
                                                                        ' line is kept.
                                                                        If SnpLin.Checked Then
                                                                            OfsPnt.PntLoc = New Point3d(PntCur.Point.X, PntCur.Point.Y, LasCrd(2))
                                                                        Else
                                                                            OfsPnt.PntLoc = New Point3d(LasCrd(0), LasCrd(1), LasCrd(2))
                                                                        End If
                                                                        ' A line's list is created only on its first hit, so
                                                                        ' lines with no hits are absent from OfsPntDic and
                                                                        ' draw nothing.
                                                                        If OfsPntDic.ContainsKey(SecKvp.Key) = False Then
                                                                            OfsPntDic.Add(SecKvp.Key, New List(Of OffsetPoint)(New OffsetPoint() {OfsPnt}))
                                                                        Else
                                                                            OfsPntDic.Item(SecKvp.Key).Add(OfsPnt)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End Using
                                                        End Using
                                                    Next
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            Finally
                            ' The reader is closed before drawing starts, so the file is released
                            ' even when nothing is drawn or reading fails.
                            LasFil.close_reader()
                            End Try
                            LasFil = Nothing
                            ' Elapsed time counts from OldDat, taken before the sample lines were
                            ' collected, so it covers reading the whole file.
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Qualifying Points ... " & Now.Subtract(OldDat).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()
                            ' ------------------------------------------------------------------------------------------------------------------------------
                            If OfsPntDic.Count > 0 Then
                                Dim PntCnt As Integer = 0
                                Dim OldTmr As DateTime = Now()
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Drawing Resulting Geometry ... ", False) : SupGenSystem.DoEvents()
                                ' Layer used for every entity drawn below.
                                Dim LayOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay, -1)
                                For Each PntKvp As KeyValuePair(Of ObjectId, List(Of OffsetPoint)) In OfsPntDic
                                    Dim SrtPnts As New List(Of Point3d)
                                    ' If neither ordering option is checked, SrtPnts stays empty
                                    ' and that line is skipped.
                                    If OrdOfs.Checked = True Then
                                        ' Sorting reorders the stored list in place by position
                                        ' along the line, from the first sample point toward the
                                        ' third.
                                        PntKvp.Value.Sort(New Comparison(Of OffsetPoint)(AddressOf SortByOffset))
                                        For Each PntItm As OffsetPoint In PntKvp.Value
                                            SrtPnts.Add(PntItm.PntLoc)
                                        Next
                                    ElseIf OrdCha.Checked Then
                                        ' Chaining orders by nearest neighbour, starting from the
                                        ' lowest-parameter point, instead of by parameter alone;
                                        ' under a debugger the chained points are also written to
                                        ' a file.
                                        SrtPnts = SortByChain(PntKvp.Value)
                                        If Debugger.IsAttached Then SupExtPoint3d.Save(SrtPnts, "D:\Temp\Results.txt")
                                    End If
                                    ' A single hit cannot form a polyline, so lines with one point
                                    ' are skipped for both drawing types.
                                    If SrtPnts.Count > 1 Then
                                        ' Only the two listed drawing types produce geometry; any
                                        ' other text in DrwLst draws nothing.
                                        Select Case DrwTyp
                                            Case "3dPolyline"
                                                Dim PolObj As Polyline3d = SupExtBlockRec.Add3dPolyline(MdlSpc, SrtPnts)
                                                PolObj.LayerId = LayOid
                                                ' The application name is registered before the
                                                ' section XData is written; the tag links the
                                                ' polyline to its alignment and series, and
                                                ' SerPik_Click reads the series name back from it.
                                                SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_SECSRC")
                                                ComSections.SetSectionInfo(PolObj, New ComSections.SectionInfo With {.AliOid = AliInf.HorOid, .SerNam = Me.SerLst.Text})
                                            Case "Points"
                                                For Each SrtPnt As Point3d In SrtPnts
                                                    SupExtBlockRec.AddPoint(MdlSpc, SrtPnt).LayerId = LayOid
                                                Next
                                        End Select
                                    End If
                                    PntCnt += SrtPnts.Count
                                Next
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Drawing Resulting Geometry ... " & Now.Subtract(OldTmr).TotalSeconds.ToString("0.00 Seconds"), True) : SupGenSystem.DoEvents()
                            End If
                        End If
                        Trans.Commit()
                    End If
                End Using
                ' The form closes once the transaction ends, whether or not geometry was drawn; a
                ' failed file open exits earlier and leaves the form open.
                Me.Close()
            End If
        Else
            MsgBox("No Lidar File Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    ''' <summary>
    ''' Refills the series list for the newly selected alignment and selects its first series,
    ''' keeping SerLst in step with AliLst; it also runs when MainForm_Load sets the first index.
    ''' The transaction only reads and is disposed without commit.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AliLst.SelectedIndexChanged

        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim SerLst As List(Of String) = ComSections.GetSeriesNames(Alignments.GetInfo(Me.AliLst.Text).HorOid)
            Me.SerLst.Items.Clear()
            Me.SerLst.Items.AddRange(SerLst.ToArray)
            If Me.SerLst.Items.Count > 0 Then Me.SerLst.SelectedIndex = 0
        End Using

    End Sub

    ''' <summary>
    ''' Hides the dialog while the user picks an entity in the drawing and shows it again on both
    ''' the cancel and the success path; a valid alignment sets AliLst and echoes its name and
    ''' station range.
    ''' </summary>
    Private Sub AliPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliPik.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        Dim PntOpn As New PromptEntityOptions("" & Chr(10) & "DS> Select Alignment: ")
        PntOpn.SetRejectMessage("" & Chr(10) & "DS> Selection Error !")
        Dim PntRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PntOpn)
        If PntRes.Status <> PromptStatus.OK Then
            SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
            Exit Sub
        End If
        Dim AliObj As ObjectId = PntRes.ObjectId
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim AliInf As Alignments.AlignInfo = Alignments.GetInfo(AliObj)
            If AliInf.HorOid.IsValid = True Then
                Me.AliLst.Text = AliInf.AliNam
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
            End If
        End Using
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Choosing "SectionPoly" forces snapping on and locks the checkbox; any other choice unlocks
    ''' it but leaves its state as it was.
    ''' </summary>
    Private Sub DrwLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DrwLst.SelectedIndexChanged

        If DrwLst.Text = "SectionPoly" Then
            SnpLin.Checked = True
            SnpLin.Enabled = False
        Else
            SnpLin.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Only the path is stored here; the file is opened when Accept is pressed.
    ''' </summary>
    Private Sub FilSel_Click(sender As System.Object, e As System.EventArgs) Handles FilSel.Click

        Using FilDlg As New OpenFileDialog
            FilDlg.Filter = "All Supported Formats|*.las;*.laz|Lidar Format File (*.las)|*.las|Lidar Compressed File (*.laz)|*.laz"
            FilDlg.Title = "Select Lidar File"
            If FilDlg.ShowDialog = DialogResult.OK Then
                FilNam.Text = FilDlg.FileName
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Saves the current options each time the form closes, through either button or the window
    ''' frame, for MainForm_Load to read back.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLst", Me.DrwLst.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", Me.DrwLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OfsTol", Me.OfsTol.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ClsStr", Me.ClsStr.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SnpLin", Me.SnpLin.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OrdOfs", Me.OrdOfs.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OrdCha", Me.OrdCha.Checked)

    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            SupExtControls.SetDark(Me)
        End If

        If Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ' Stored options are restored, with defaults for a first run: tolerance 5.0, class list
        ' "2", layer LidarSamples, snapping and offset ordering on.
        Me.OfsTol.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OfsTol", "5.0")
        Me.ClsStr.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ClsStr", "2")
        Me.DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "LidarSamples")
        Me.SnpLin.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SnpLin", True)
        Me.OrdOfs.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OrdOfs", True)
        Me.OrdCha.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OrdCha", False)
        Me.DrwLst.Items.AddRange(New String() {"3dPolyline", "Points"})
        Me.DrwLst.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLst", "3dPolyline")

        Using SecTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' Layer and alignment names are read inside a transaction that is never committed,
            ' since nothing is changed.
            Me.DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            Dim AliLst As List(Of String) = Alignments.GetList()
            Me.AliLst.Items.AddRange(AliLst.ToArray)
        End Using

        ' Selecting the first alignment fires AliLst_SelectedIndexChanged, which fills the series
        ' list; with no alignments Accept is disabled.
        If Me.AliLst.Items.Count > 0 Then
            Me.AliLst.SelectedIndex = 0
        Else
            Me.Accept.Enabled = False
        End If

        If Debugger.IsAttached Then Me.FilNam.Text = "D:\Temp\LOW_WATER_DECIMATED.las"

    End Sub

    ''' <summary>
    ''' Unlike AliPik_Click this does not hide the form. If the picked entity carries DSMW_SECSRC
    ''' XData, as polylines drawn by Accept_Click do, its fourth XData value becomes the series
    ''' name; other entities leave SerLst unchanged.
    ''' </summary>
    Private Sub SerPik_Click(sender As System.Object, e As System.EventArgs) Handles SerPik.Click

        Dim PntOpn As New PromptEntityOptions("" & Chr(10) & "DS> Select Alignment: ")
        PntOpn.SetRejectMessage("" & Chr(10) & "DS> Selection Error !")
        Dim PntRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PntOpn)
        If PntRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If
        Dim AliObj As ObjectId = PntRes.ObjectId
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim AliEnt As Entity = AliObj.GetObject(OpenMode.ForRead)
            If SupExtEntity.XdataNames(AliEnt).Contains("DSMW_SECSRC") Then
                Dim XdtExt As System.Array = AliEnt.GetXDataForApplication("DSMW_SECSRC").AsArray
                Me.SerLst.Text = CType(XdtExt(3), Teigha.DatabaseServices.TypedValue).Value.ToString
            End If
        End Using

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click

        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)

    End Sub

    ''' <summary>
    ''' Orders hits by a greedy nearest-neighbour walk: it starts at the smallest PrmVal, taking the
    ''' first such point on ties, then repeatedly appends the unused point nearest the last one by
    ''' SupGenMath.Distance. Each step scans the whole list, so the work grows with the square of
    ''' the point count. Lists from Accept_Click always hold at least one point.
    ''' </summary>
    Public Function SortByChain(ByVal OfsLst As List(Of OffsetPoint)) As List(Of Point3d)

        ' ----------------------------------------------------------------------------------------------------------------------------------
        Dim SrtPts As New List(Of Point3d)
        ' Indices already chained; the loop ends once this holds as many entries as the input.
        Dim SrtIdx As New List(Of Integer)
        ' Rounded XY positions of points chained after the start; a candidate landing on one of
        ' them is not chosen in that pass.
        Dim SrtXyz As New List(Of Point2d)
        ' ----------------------------------------------------------------------------------------------------------------------------------
        Dim PntVal As Integer = -1
        Dim MinVal As Double = Double.MaxValue
        Dim MinPnt As New Point3d
        For Idx As Integer = 0 To OfsLst.Count - 1
            If OfsLst.Item(Idx).PrmVal < MinVal Then
                MinVal = OfsLst.Item(Idx).PrmVal
                MinPnt = OfsLst.Item(Idx).PntLoc
                PntVal = Idx
            End If
        Next
        Dim StrPnt As Point3d = MinPnt
        SrtPts.Add(StrPnt) : SrtIdx.Add(PntVal)
        Dim ChnDis As Double = 0.0
        ' ----------------------------------------------------------------------------------------------------------------------------------
        Do While SrtIdx.Count < OfsLst.Count
            ' MinDis resets each pass so the nearest candidate is measured from the current end of
            ' the chain.
            Dim MinDis As Double = Double.MaxValue
            For Idx As Integer = 0 To OfsLst.Count - 1
                Dim TstPnt As Point3d = OfsLst.Item(Idx).PntLoc
                Dim TstXyz As Point2d = SupExtPoint3d.To2D(SupExtPoint3d.Rounded(TstPnt, 2))
                If SrtIdx.Contains(Idx) = False Then
                    If SrtXyz.Contains(TstXyz) = False Then
                        ChnDis = SupGenMath.Distance(StrPnt, TstPnt, True)
                        If ChnDis < MinDis Then
                            PntVal = Idx : MinDis = ChnDis
                        End If
                    End If
                End If
            Next
            ' The chosen point becomes the reference for the next pass and its rounded position is
            ' recorded.
            StrPnt = OfsLst.Item(PntVal).PntLoc : SrtXyz.Add(SupExtPoint3d.To2D(SupExtPoint3d.Rounded(StrPnt, 2)))
            SrtIdx.Add(PntVal) : SrtPts.Add(OfsLst.Item(PntVal).PntLoc)
        Loop
        ' ----------------------------------------------------------------------------------------------------------------------------------
        Return SrtPts
        ' ----------------------------------------------------------------------------------------------------------------------------------

    End Function

    ''' <summary>
    ''' Comparison for List.Sort, ascending by PrmVal: hits at 0.7, 0.2 and 0.5 come out as 0.2,
    ''' 0.5, 0.7. Equal parameters return 0, and since List.Sort is not stable, such points may come
    ''' out in either order.
    ''' </summary>
    Public Function SortByOffset(ByVal PntOne As OffsetPoint, ByVal PntTwo As OffsetPoint) As Integer
        If PntOne.PrmVal < PntTwo.PrmVal Then
            Return -1
        ElseIf PntOne.PrmVal > PntTwo.PrmVal Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Class
