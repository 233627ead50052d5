' Turns selected text labels in the drawing into survey points, either by reading each text
' directly or by pairing it with nearby geometry that marks the real position. GeoSel fills TxtCol
' with a type-filtered selection, and Accept_Click reads it. In Accept_Click, text is split from
' geometry, geometry becomes candidate points (node centres, crossings of short lines, or centres
' of small shapes), and each candidate takes the string of the text whose boundary corner lies
' nearest within MaxDis. The points are posted through Points.Add, and in the same transaction the
' source objects are optionally erased or joined to their text by red leader lines. Form options
' are read from the registry on load and written back on close.
Imports TD = Teigha.DatabaseServices
Imports TG = Teigha.Geometry

Public Class PntConvText

    ''' <summary>
    ''' Registry subkey for the saved settings, and the help topic key passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "PntCnvTxt"
    ''' <summary>
    ''' Selected object ids, replaced by GeoSel on each successful selection and read by
    ''' Accept_Click; it starts empty and Accept stays disabled until a selection holds at least one
    ''' object.
    ''' </summary>
    Private TxtCol As New List(Of TD.ObjectId)

    ''' <summary>
    ''' Pair of endpoints, used both for short candidate lines whose extensions are intersected and
    ''' for leader lines from a found point to the text corner it matched.
    ''' </summary>
    Private Structure CheckVector
        Dim BegPnt As TG.Point3d
        Dim EndPnt As TG.Point3d
    End Structure

    ''' <summary>
    ''' Text string with the corner points of its boundary from SupExtText.Boundary; distances are
    ''' measured to these corners, not to the text insertion point.
    ''' </summary>
    Private Structure TextBounds
        Dim TxtStr As String
        Dim BndPts As List(Of TG.Point3d)
    End Structure

    ''' <summary>
    ''' One text's nearest in-range corner and its string, kept while two texts are combined into
    ''' one number.
    ''' </summary>
    Private Structure DoubleData
        Dim FndPnt As TG.Point3d
        Dim FndStr As String
    End Structure

    ''' <summary>
    ''' Works from the options checked at click time, not those used when selecting, so objects of
    ''' kinds the current mode does not handle are skipped, e.g. lines picked under OthLin give no
    ''' point under OthNod. AftObj gathers what the delete option erases, LinPar the leader lines
    ''' and SrvPnt the points to post.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        Dim AftObj As New List(Of TD.ObjectId)
        Dim LinPar As New List(Of CheckVector)
        Dim SrvPnt As New List(Of SurveyPoint)

        ' All reads and writes share this transaction; if anything throws before Commit, disposing
        ' it discards the entities erased or added through it.
        Using TR As TD.Transaction = ActDbs.TransactionManager.StartTransaction
            Dim MsBlk As TD.BlockTableRecord = ModelSpace(ActDbs, TD.OpenMode.ForWrite)

            'IF THEY SELECT NO MODIFY, JUST PROCESS VALUES
            'AND RETURN BEFORE PROCESSING ANY GEOMETRY AT ALL.
            If OthNon.Checked = True Then
                ' Text-only mode: each object's own insertion point becomes the point and its
                ' string fills one field; a non-text object left from another mode's selection
                ' gives a point at the default location with an empty string.
                For Each TxjObj As TD.ObjectId In TxtCol
                    Dim TxjStr As String = ""
                    Dim SrvPtj As New SurveyPoint
                    Dim TxjEnt As TD.Entity = TxjObj.GetObject(TD.OpenMode.ForRead)
                    If TypeOf TxjEnt Is TD.MText Then
                        Dim TxjTxt As TD.MText = TxjEnt
                        SrvPtj.Location = TxjTxt.Location
                        TxjStr = TxjTxt.Text
                    ElseIf TypeOf TxjEnt Is TD.DBText Then
                        Dim TxjTxt As TD.DBText = TxjEnt
                        SrvPtj.Location = TxjTxt.Position
                        TxjStr = TxjTxt.TextString
                    End If
                    ' Only one field is filled; TxtNoe and TxtEl2 have no branch here, so with
                    ' those options the point keeps just its location.
                    If TxtNum.Checked = True Then
                        SrvPtj.Point = TxjStr
                    ElseIf TxtEl1.Checked = True Then
                        SetElevAbsolute(SrvPtj.Location, ToDouble(StripNonNumber(TxjStr, True)))
                    ElseIf TxtDes.Checked = True Then
                        SrvPtj.RawDescription = TxjStr
                    End If
                    SrvPnt.Add(SrvPtj)
                    AftObj.Add(TxjObj)
                Next
                ' Jumps past all geometry matching, so LinPar stays empty and only posting, the
                ' optional erase and the commit remain.
                GoTo Finished
            End If

            'STEP 1: SEPARATE TEXT OBJECTS FROM ALL OTHER OBJECTS
            Dim GeoObj As New List(Of TD.ObjectId)
            Dim TxtPar As New List(Of TextBounds)
            ' Every selected object enters AftObj here, text or not, so the delete option removes
            ' the whole selection.
            For Each TxjObj As TD.ObjectId In TxtCol
                Dim TxjEnt As TD.Entity = TR.GetObject(TxjObj, TD.OpenMode.ForRead)
                Dim TxjSet As New TextBounds
                If TypeOf TxjEnt Is TD.MText Then
                    Dim TxjTxt As TD.MText = TxjEnt
                    Dim TxjStr As String = TxjTxt.Text
                    ' MText lines are joined with "|" so a two-line label, such as number over
                    ' elevation, can later be split by TxtNoe into its first and last parts.
                    TxjStr = TxjStr.Replace(vbCrLf, "|")
                    TxjSet.BndPts = SupExtText.Boundary(TxjTxt)
                    TxjSet.TxtStr = TxjStr
                    TxtPar.Add(TxjSet)
                ElseIf TypeOf TxjEnt Is TD.DBText Then
                    Dim TxjTxt As TD.DBText = TxjEnt
                    TxjSet.BndPts = SupExtText.Boundary(TxjTxt)
                    TxjSet.TxtStr = TxjTxt.TextString
                    TxtPar.Add(TxjSet)
                Else
                    GeoObj.Add(TxjObj)
                End If
                AftObj.Add(TxjObj)
            Next

            'STEP 2: NOW TRY TO ASSOCIATE THE "OTHER OBJECTS" TO "TEXT OBJECTS"
            Dim ProPnt As New List(Of TG.Point3d)
            ' Each mode turns GeoObj into candidate points in ProPnt; entity types a mode does not
            ' handle add no point.
            If OthNod.Checked = True Then
                For Each TxjObj As TD.ObjectId In GeoObj
                    Dim TxjEnt As TD.Entity = TR.GetObject(TxjObj, TD.OpenMode.ForRead)
                    If TypeOf TxjEnt Is TD.Circle Then
                        Dim TxjCir As TD.Circle = TxjEnt
                        ProPnt.Add(TxjCir.Center)
                    ElseIf TypeOf TxjEnt Is TD.Ellipse Then
                        Dim TxjEli As TD.Ellipse = TxjEnt
                        ProPnt.Add(TxjEli.Center)
                    ElseIf TypeOf TxjEnt Is TD.BlockReference Then
                        Dim TxjBlk As TD.BlockReference = TxjEnt
                        ProPnt.Add(TxjBlk.Position)
                    ElseIf TypeOf TxjEnt Is TD.DBPoint Then
                        Dim TxjPnt As TD.DBPoint = TxjEnt
                        ProPnt.Add(TxjPnt.Position)
                    End If
                    AftObj.Add(TxjObj)
                Next

                'NOTE: IGNORING THE OPTION TO ASSOCIATE MULTIPLE TEXT LINES TO 1 LINE WORK.
                'NO NEED. ONLY NEED TO ASSOCIATE LINE TO SPACED WORDS.
            ElseIf OthLin.Checked = True Then
                ' LinLen caps the 2D length of lines taken as tick marks; non-numeric text in the
                ' box makes CDbl throw.
                Dim LinMax As Double = CDbl(LinLen.Text)
                Dim ValLin As New Dictionary(Of TD.ObjectId, CheckVector)
                For Each TxjObj As TD.ObjectId In GeoObj
                    Dim TxjEnt As TD.Line = TryCast(TR.GetObject(TxjObj, TD.OpenMode.ForRead), TD.Line)
                    If TxjEnt IsNot Nothing AndAlso TxjEnt.Length2D <= LinMax Then
                        Dim GeoVec As New CheckVector
                        GeoVec.BegPnt = TxjEnt.StartPoint
                        GeoVec.EndPnt = TxjEnt.EndPoint
                        ValLin.Add(TxjObj, GeoVec)
                    End If
                    AftObj.Add(TxjObj)
                Next

                'NOW FIND INTERSECTIONS WITH EXTENDED LINES.
                For Each CurKey As TD.ObjectId In GeoObj
                    If ValLin.ContainsKey(CurKey) = True Then
                        Dim CurVec As CheckVector = ValLin(CurKey)
                        For Each NxtKey As TD.ObjectId In GeoObj
                            If CurKey.Equals(NxtKey) = False Then
                                Dim IntPnt As New TG.Point3d
                                If ValLin.ContainsKey(NxtKey) = True Then
                                    Dim NxtVec As CheckVector = ValLin(NxtKey)
                                    If PntIntDirDir(CurVec.BegPnt, CurVec.EndPnt, _
                                                    NxtVec.BegPnt, NxtVec.EndPnt, IntPnt) = 1 Then
                                        ' The crossing takes a Z only when both lines are level
                                        ' and at the same height; otherwise it keeps the Z that
                                        ' PntIntDirDir returned.
                                        If CurVec.BegPnt.Z.Equals(CurVec.EndPnt.Z) = True _
                                            AndAlso NxtVec.BegPnt.Z.Equals(NxtVec.EndPnt.Z) = True Then
                                            If CurVec.BegPnt.Z.Equals(NxtVec.BegPnt.Z) = True Then
                                                IntPnt = New TG.Point3d(IntPnt.X, IntPnt.Y, CurVec.BegPnt.Z)
                                            End If
                                        End If
                                        If ProPnt.Contains(IntPnt) = False Then ProPnt.Add(IntPnt)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            ElseIf OthCen.Checked = True Then
                ' An object counts only if its extents are at most LinLen both wide and high, and
                ' the extents centre becomes the point; e.g. with LinLen 5.0 a 0.8 by 0.8 square
                ' qualifies and a 6 by 1 rectangle does not.
                Dim ValDis As Double = CDbl(LinLen.Text)
                For Each TxjObj As TD.ObjectId In GeoObj
                    Dim TxjEnt As TD.Entity = TxjObj.GetObject(TD.OpenMode.ForRead)
                    Dim GeoExt As TD.Extents3d = TxjEnt.GeometricExtents
                    If SupExtExtents3d.Width(GeoExt) <= ValDis AndAlso _
                        SupExtExtents3d.Height(GeoExt) <= ValDis Then
                        ProPnt.Add(SupExtExtents3d.Center(GeoExt))
                    End If
                Next
            End If

            ' Debug aid: draws each text boundary as a closed blue polyline so the corners used
            ' for matching can be checked.
            If Debugger.IsAttached = True Then
                For Each TxjBox As TextBounds In TxtPar
                    Dim PlnBox As TD.Polyline = ToPolyline(TxjBox.BndPts)
                    PlnBox.ColorIndex = 5
                    PlnBox.Closed = True
                    MsBlk.AppendEntity(PlnBox)
                    TR.AddNewlyCreatedDBObject(PlnBox, True)
                Next
            End If
            If ProPnt.Count > 0 Then
                Dim DisMax As Double = ToDouble(MaxDis.Text)
                ProgressInit(ActEdt, "Evaluating: ", ProPnt.Count)
                ' Each candidate point yields exactly one SurveyPoint; the number stays "<Auto>"
                ' unless TxtNum or TxtNoe assigns a matched string.
                For Each TxjPnt As TG.Point3d In ProPnt
                    Dim FndTxt As String = "<Auto>"
                    Dim FndDes As String = ""
                    Dim FndEl1 As String = ""
                    Dim FndCrn As New List(Of TG.Point3d)
                    If TxtNon.Checked = False Then
                        Dim FndStr As String = ""
                        Dim FndNow As Double = Double.MaxValue
                        ' Single-text match: the one corner nearest the point across all texts
                        ' within MaxDis wins, and on an exact tie the later text replaces the
                        ' earlier.
                        If TxtEl2.Checked = False Then
                            Dim NewPnt As New TG.Point3d
                            For Each TxjBox As TextBounds In TxtPar
                                For Each TxjBnd As TG.Point3d In TxjBox.BndPts
                                    Dim TxjDis As Double = Distance(TxjPnt, TxjBnd, False)
                                    If TxjDis <= DisMax AndAlso TxjDis <= FndNow Then
                                        FndStr = TxjBox.TxtStr
                                        NewPnt = TxjBnd
                                        FndNow = TxjDis
                                    End If
                                Next
                            Next
                            If FndStr.Length > 0 Then
                                FndCrn.Add(NewPnt)
                            End If
                        Else
                            ' Two-text match for elevations written as whole and decimal parts in
                            ' separate texts: each text gives its nearest in-range corner, keyed
                            ' by distance so the keys sort nearest first.
                            Dim SrtNow As New SortedDictionary(Of Double, DoubleData)

                            For Each TxjBox As TextBounds In TxtPar
                                Dim NewPnt As New TG.Point3d
                                For Each TxjBnd As TG.Point3d In TxjBox.BndPts
                                    Dim TxjDis As Double = Distance(TxjPnt, TxjBnd, False)
                                    If TxjDis <= DisMax AndAlso TxjDis <= FndNow Then
                                        NewPnt = TxjBnd
                                        FndNow = TxjDis
                                    End If
                                Next
                                ' NewPnt stays the default point when none of this box's corners
                                ' were in range, and IsValid decides whether the box is kept.
                                If SupExtPoint3d.IsValid(NewPnt) = True Then
                                    Dim TxjSet As New DoubleData
                                    TxjSet.FndPnt = NewPnt
                                    TxjSet.FndStr = TxjBox.TxtStr
                                    ' Equal distances would collide as keys, so a later one is
                                    ' raised by 1e-8 until unique, which keeps both entries in
                                    ' arrival order.
                                    If SrtNow.ContainsKey(FndNow) = False Then
                                        SrtNow.Add(FndNow, TxjSet)
                                    Else
                                        FndNow = FndNow + (10 ^ -8)
                                        Do While SrtNow.ContainsKey(FndNow) = True
                                            FndNow = FndNow + (10 ^ -8)
                                        Loop
                                        SrtNow.Add(FndNow, TxjSet)
                                    End If
                                End If
                                ' Reset so each text's nearest corner is judged on its own rather
                                ' than against earlier texts.
                                FndNow = Double.MaxValue
                            Next

                            ' The two nearest texts are joined with "." in left-to-right order,
                            ' judged by whether the nearest corner lies left of the point; e.g.
                            ' nearest "102" on the left and next "45" gives "102.45", and nearest
                            ' "45" on the right gives the same. With fewer than two texts in range
                            ' nothing is matched.
                            If SrtNow.Count >= 2 Then
                                Dim SrtNam As New List(Of Double)(SrtNow.Keys)
                                Dim SrtPnt As DoubleData = SrtNow(SrtNam(0))
                                Dim SrtBeg As DoubleData = SrtNow(SrtNam(1))
                                If SrtPnt.FndPnt.X < TxjPnt.X Then
                                    FndStr = SrtPnt.FndStr & "." & SrtBeg.FndStr
                                Else
                                    FndStr = SrtBeg.FndStr & "." & SrtPnt.FndStr
                                End If
                                FndCrn.Add(SrtPnt.FndPnt)
                                FndCrn.Add(SrtBeg.FndPnt)
                            End If
                        End If

                        ' The matched string goes to one field by option; TxtNoe reads the first
                        ' "|"-separated line as the number and the last as the elevation.
                        If FndStr.Length > 0 Then
                            If TxtNum.Checked = True Then
                                FndTxt = FndStr
                            ElseIf TxtEl1.Checked = True Or TxtEl2.Checked = True Then
                                FndEl1 = FndStr
                            ElseIf TxtDes.Checked = True Then
                                FndDes = FndStr
                            ElseIf TxtNoe.Checked = True Then
                                FndTxt = SupExtStrings.SplitFirst(FndStr, "|")
                                FndEl1 = SupExtStrings.SplitLast(FndStr, "|")
                            End If

                            ' A space is read as the decimal mark when the elevation has no dot,
                            ' e.g. "102 45" becomes "102.45" after StripDouble; when a dot is
                            ' present spaces are removed, e.g. "102. 45" becomes "102.45".
                            If FndEl1.Contains(" ") = True Then
                                If FndEl1.Contains(".") = False Then
                                    FndEl1 = StripDouble(FndEl1)
                                    FndEl1 = FndEl1.Replace(" ", ".")
                                Else
                                    FndEl1 = FndEl1.Replace(" ", "")
                                End If
                            End If

                            ' Only numeric elevation text is applied; it goes to SetElevAbsolute
                            ' with the point before TxjPnt is used as the SurveyPoint location.
                            If IsNumeric(FndEl1) = True Then
                                SetElevAbsolute(TxjPnt, CDbl(FndEl1))
                            End If
                        End If
                    End If

                    Dim TxjOut As New SurveyPoint
                    TxjOut.Point = FndTxt
                    TxjOut.Location = TxjPnt
                    TxjOut.RawDescription = FndDes
                    SrvPnt.Add(TxjOut)

                    ' One leader per matched corner: one for a single-text match, two for a
                    ' combined match, none otherwise.
                    For Each CrnPnt As TG.Point3d In FndCrn
                        Dim LinNew As New CheckVector
                        LinNew.BegPnt = TxjPnt
                        LinNew.EndPnt = CrnPnt
                        LinPar.Add(LinNew)
                    Next
                    ProgressBump(ActEdt)
                Next
                ProgressStop(ActEdt)
            End If
' Both paths meet here with SrvPnt and AftObj filled.
Finished:
            'PASS THE COLLECTED POINTS TO THE DRAWING.
            EchoString(ActEdt, _
                       "DS> Posting (" & SrvPnt.Count & ") Points to Drawing ... ", False)
            DoEvents()
            ' All points are posted in one call after matching ends.
            Points.Add(SrvPnt, False, "")
            EchoString(ActEdt, _
                       "DS> Posting (" & SrvPnt.Count & ") Points to Drawing ... " & _
                       "Done.", True)
            DoEvents()

            ' Erasing and leader drawing exclude each other; TxtNot does neither.
            If TxtDel.Checked = True Then
                'DELETE ALL OBJECTS.
                ObjectErase(ActDbs, AftObj)
            ElseIf TxtBet.Checked = True Then
                'CONNECT ALL TEXT OBJECTS WITH A LINE.
                For Each LinSet As CheckVector In LinPar
                    ' Leaders are red and only exist for geometry modes, since LinPar stays empty
                    ' in text-only mode.
                    Using NewLin As New TD.Line
                        NewLin.SetDatabaseDefaults()
                        NewLin.ColorIndex = 1
                        NewLin.StartPoint = LinSet.BegPnt
                        NewLin.EndPoint = LinSet.EndPnt
                        MsBlk.AppendEntity(NewLin)
                        TR.AddNewlyCreatedDBObject(NewLin, True)
                    End Using
                Next
            End If

            Dim StTime As Date = Now
            EchoString(ActEdt, "DS> Committing Transaction ... ", False)
            DoEvents()
            TR.Commit()
            EchoString(ActEdt, _
               "DS> Committing Transaction ... " & _
               Now.Subtract(StTime).TotalSeconds.ToString("0.000 Seconds"), True)
            DoEvents()
        End Using
        ' Closing also runs MainForm_FormClosing, which saves the options used for this run.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without touching the drawing; FormClosing still saves the settings.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub DisPik_Click(sender As Object, e As EventArgs) Handles DisPik.Click
        ' The form is hidden while the user picks a distance; a cancelled prompt leaves MaxDis
        ' unchanged, and an accepted value is shown to two decimals.
        FormHide(ActEdt, Me, False)
        Dim DisOpt As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Distance:")
        DisOpt.Only2d = True
        Dim DisRes As Bricscad.EditorInput.PromptDoubleResult = ActEdt.GetDistance(DisOpt)
        If DisRes.Status = Bricscad.EditorInput.PromptStatus.OK Then _
            MaxDis.Text = Format(DisRes.Value, "0.00")
        FormShow(ActEdt, Me, False)
    End Sub

    ''' <summary>
    ''' Group code 0 filters by entity type; the comma list always allows TEXT and MTEXT plus the
    ''' kinds the current mode turns into points. A cancelled selection keeps the previous TxtCol.
    ''' </summary>
    Private Sub GeoSel_Click(sender As Object, e As EventArgs) Handles GeoSel.Click
        FormHide(ActEdt, Me, False)
        Dim ObjTyp As String = "TEXT,MTEXT"
        If OthNod.Checked = True Then
            ObjTyp += ",CIRCLE,ELLIPSE,INSERT,POINT"
        ElseIf OthLin.Checked = True Then
            ObjTyp += ",LINE"
        ElseIf OthCen.Checked = True Then
            ObjTyp += ",LWPOLYLINE,POLYLINE,MLINE"
        End If
        Dim Filt As New List(Of TD.TypedValue)
        Filt.Add(New TD.TypedValue(0, ObjTyp))
        EchoString(ActEdt, "DS> Select " & ObjTyp & " to process...", True)
        Dim Tyfl As New Bricscad.EditorInput.SelectionFilter(Filt.ToArray)
        Dim ObjRes As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection(Tyfl)
        If ObjRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            TxtCol = New List(Of TD.ObjectId)(ObjRes.Value.GetObjectIds)
            Accept.Enabled = TxtCol.Count > 0
        End If
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub LenPik_Click(sender As Object, e As EventArgs) Handles LenPik.Click
        ' Works like DisPik but fills LinLen, the length or size limit for the line and shape
        ' modes.
        FormHide(ActEdt, Me, False)
        Dim LenOpt As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Distance:")
        LenOpt.Only2d = True
        Dim LenRes As Bricscad.EditorInput.PromptDoubleResult = ActEdt.GetDistance(LenOpt)
        If LenRes.Status = Bricscad.EditorInput.PromptStatus.OK Then _
            LinLen.Text = Format(LenRes.Value, "0.00")
        FormShow(ActEdt, Me, False)
    End Sub

    ''' <summary>
    ''' Each option is saved under MapWorks and ObjKey, and MainForm_Load reads it back under the
    ''' same value name.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "TxtDis", MaxDis.Text)
        RegPutValue("MapWorks", ObjKey, "TxtLen", LinLen.Text)
        RegPutValue("MapWorks", ObjKey, "TxtNum", TxtNum.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtEl1", TxtEl1.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtEl2", TxtEl2.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtNoe", TxtNoe.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtNon", TxtNon.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtDes", TxtDes.Checked)
        RegPutValue("MapWorks", ObjKey, "OthNon", OthNon.Checked)
        RegPutValue("MapWorks", ObjKey, "OthNod", OthNod.Checked)
        RegPutValue("MapWorks", ObjKey, "OthLin", OthLin.Checked)
        RegPutValue("MapWorks", ObjKey, "OthCen", OthCen.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtBet", TxtBet.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtDel", TxtDel.Checked)
        RegPutValue("MapWorks", ObjKey, "TxtNot", TxtNot.Checked)
    End Sub

    ''' <summary>
    ''' Restores the last settings; first-run defaults are a 10.0 search distance, a 5.0 length
    ''' limit, elevation text, line crossings and delete.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) = True Then
            Dim SetDrk As Windows.Forms.Control = Me
            SetDark(SetDrk)
        End If
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

        MaxDis.Text = RegGetValue("MapWorks", ObjKey, "TxtDis", "10.0")
        LinLen.Text = RegGetValue("MapWorks", ObjKey, "TxtLen", "5.0")
        TxtNum.Checked = RegGetValue("MapWorks", ObjKey, "TxtNum", False)
        TxtEl1.Checked = RegGetValue("MapWorks", ObjKey, "TxtEl1", True)
        TxtEl2.Checked = RegGetValue("MapWorks", ObjKey, "TxtEl2", False)
        TxtNoe.Checked = RegGetValue("MapWorks", ObjKey, "TxtNoe", False)
        TxtNon.Checked = RegGetValue("MapWorks", ObjKey, "TxtNon", False)
        TxtDes.Checked = RegGetValue("MapWorks", ObjKey, "TxtDes", False)
        OthNon.Checked = RegGetValue("MapWorks", ObjKey, "OthNon", False)
        OthNod.Checked = RegGetValue("MapWorks", ObjKey, "OthNod", False)
        OthLin.Checked = RegGetValue("MapWorks", ObjKey, "OthLin", True)
        OthCen.Checked = RegGetValue("MapWorks", ObjKey, "OthCen", False)
        TxtBet.Checked = RegGetValue("MapWorks", ObjKey, "TxtBet", False)
        TxtDel.Checked = RegGetValue("MapWorks", ObjKey, "TxtDel", True)
        TxtNot.Checked = RegGetValue("MapWorks", ObjKey, "TxtNot", False)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Text-only mode forces TxtNot and disables TxtBet, because it creates no leader lines; LinLen
    ''' and its pick button are enabled only for the line and shape modes. Since Load assigns these
    ''' Checked values, this can also run during loading.
    ''' </summary>
    Private Sub OptionChanged(sender As Object, e As EventArgs) Handles OthNon.CheckedChanged, OthNod.CheckedChanged, OthLin.CheckedChanged
        If OthNon.Checked = True Then
            TxtNot.Checked = True
            TxtBet.Enabled = False
        Else
            TxtBet.Enabled = True
        End If
        If OthLin.Checked = True OrElse OthCen.Checked = True Then
            LinLen.Enabled = True
            LenPik.Enabled = True
        Else
            LinLen.Enabled = False
            LenPik.Enabled = False
        End If
    End Sub

End Class
