' Windows form that extends anchor blocks down a slope to a second TIN surface. The user picks a
' block definition, the attribute tags to read and write, and a primary and a target surface. On
' Accept, each selected block reference is placed on the primary surface and a ray is cast from it
' along the block's rotation at the slope stored in its attribute. The ray's hit point on the
' target surface is drawn as a permanent line or temporary vector and written back to the block's
' attributes. Permanent lines get XData holding their block's handle, so a later run can find and
' erase them. Dialog choices are kept in the registry between sessions.
Imports Teigha.DatabaseServices
Imports TD = Teigha.DatabaseServices
Imports TM = Teigha.Geometry
Imports BE = Bricscad.EditorInput

Public Class SurGradeVecs

    '---------------------------------------------------------------------------------------------
    'Variables
    '---------------------------------------------------------------------------------------------

    Private IsInit As Boolean = True

    ''' <summary>
    ''' Serves as the registry subkey for saved dialog values and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "SurGrdVec"

    ''' <summary>
    ''' Surface display names are mapped to keys here; the keys fill both surface lists on load.
    ''' </summary>
    Private SurDic As Dictionary(Of String, String)

    ''' <summary>
    ''' Registered application name carried in the XData of generated lines; the delete step
    ''' searches for it with DXF code 1001.
    ''' </summary>
    Private Const AppNam As String = "DSCS_GRADEVEC"

    '-------------------------------------------------------------------------------------------
    'Procedures
    '---------------------------------------------------------------------------------------------

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        ' A slope tag is required because every block's slope is read from it; without one the
        ' form stays open and warns.
        If IsValid(SlpLst.Text) Then

            FormHide(ActEdt(), Me, False)

            ' Run length of the probe vector, so the rise below is run times slope percent over
            ' 100.
            Dim ElvVal As Double = 1.0


            Dim SelFlt As New List(Of TypedValue)
            EchoString(ActEdt(), "DS> Select Anchor Blocks ...", True)
            SelFlt.Add(New TypedValue(DxfCode.Start, "INSERT"))
            Dim BlkSet As BE.PromptSelectionResult = ActEdt.GetSelection(New BE.SelectionFilter(SelFlt.ToArray))
            If BlkSet.Status = BE.PromptStatus.OK Then
                Dim BlkAry As New List(Of TD.ObjectId)(BlkSet.Value.GetObjectIds())

                Using BlkTrn As TD.Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim BlkBtr As TD.BlockTableRecord = ModelSpace(ActDbs(), OpenMode.ForWrite)

                    ' Erases every entity carrying this application's XData, meaning lines linked
                    ' to blocks by earlier runs, before new ones are drawn.
                    If DelOld.Checked Then
                        If HasAppId(ActDbs(), AppNam) Then
                            Dim ProTrm As Date = Now
                            EchoString(ActEdt, "DS> Deleting Old Geometry ... ", False)
                            DoEvents()
                            Dim DelAry As List(Of TD.ObjectId) = New List(Of TD.ObjectId)
                            Dim FltCol As New List(Of TypedValue)
                            FltCol.Add(New TypedValue(1001, AppNam))
                            Dim FltSel As New BE.SelectionFilter(FltCol.ToArray)
                            Dim SelRes As BE.PromptSelectionResult = ActEdt.SelectAll(New BE.SelectionFilter(FltCol.ToArray))
                            ' SelectAll leaves Value as Nothing when no entity matches the filter.
                            If SelRes.Value IsNot Nothing Then
                                For Each SelId As TD.ObjectId In SelRes.Value.GetObjectIds
                                    CType(SelId.GetObject(OpenMode.ForWrite), TD.Entity).Erase()
                                Next
                            End If
                            EchoString(ActEdt, "DS> Deleting Old Geometry ... " & (Now.Subtract(ProTrm).TotalSeconds).ToString("0.0000 Seconds"), True)
                            DoEvents()
                        End If
                    End If

                    Dim PriNam As String = Surfaces.KeyName(PriLst.Text)
                    Dim TarNam As String = Surfaces.KeyName(TarLst.Text)
                    Dim CutSur As New TinSurface(PriNam)
                    Dim FilSur As New TinSurface(TarNam)

                    If CutSur IsNot Nothing AndAlso FilSur IsNot Nothing Then

                        Dim LnkLst As New List(Of ObjectIdPair)

                        ' The progress total equals the selection count, so every path through the
                        ' loop bumps exactly once, including skipped blocks.
                        ProgressInit(ActEdt, "Processing:", BlkAry.Count)
                        For Each BlkId As TD.ObjectId In BlkAry

                            'initialize the block
                            Dim TrgBlk As TD.BlockReference = BlkId.GetObject(OpenMode.ForRead)

                            'read the block attributes
                            Dim TrgAtb As Dictionary(Of String, String) = GetAttributes(TrgBlk)

                            ' Converts the block's rotation into an azimuth, which PntPolar takes
                            ' as the ray direction.
                            Dim TrgAng As Double = Math2Azimuth(TrgBlk.Rotation)
                            ' A selected block without the tag chosen in SlpLst has no slope, so
                            ' it is passed over and left as it is.
                            If Not TrgAtb.ContainsKey(SlpLst.Text) Then
                                ProgressBump(ActEdt)
                                Continue For
                            End If
                            Dim SurSlp As Double = ToSlope(TrgAtb(SlpLst.Text))

                            ' Height of the primary surface under the block's insertion point; the
                            ' ray starts here, not at the block's own Z.
                            Dim UpdElv As Double = CutSur.ElevationAt(TrgBlk.Position)
                            Dim OrgPnt As TM.Point3d = New TM.Point3d(TrgBlk.Position.X, TrgBlk.Position.Y, UpdElv)

                            Dim VecPnt As TM.Point3d = PntPolar(OrgPnt, TrgAng, ElvVal, Double.MinValue)
                            ' Raises or lowers the probe end by the slope; for example, a slope of
                            ' 2 gives a rise of 1.0 * 2 / 100 = 0.02 over the one-unit run.
                            SetElevAbsolute(VecPnt, VecPnt.Z + ElvVal * (SurSlp / 100))

                            ' Projects the ray from OrgPnt through VecPnt onto the target surface.
                            ' Rays that miss give an invalid point, and the block keeps its
                            ' geometry.
                            Dim AdjPnt As TM.Point3d = FilSur.Intersection(OrgPnt, VecPnt)

                            'set the new location
                            If IsValid(AdjPnt) Then

                                ' The block was opened for read; it must be upgraded before it can
                                ' be moved or its attributes changed.
                                TrgBlk.UpgradeOpen()

                                If SetElv.Checked Then
                                    ' OrgPnt shares the block's X and Y, so this displacement only
                                    ' moves the block vertically onto the primary surface.
                                    Dim DspVec As TM.Vector3d = TrgBlk.Position.GetVectorTo(OrgPnt)
                                    TrgBlk.TransformBy(TM.Matrix3d.Displacement(DspVec))
                                End If

                                'draw them based on requested type
                                If DrwLst.Text.Equals("Lines") Then

                                    Dim NewLin As New TD.Line
                                    NewLin.SetDatabaseDefaults()
                                    NewLin.SetPropertiesFrom(TrgBlk)
                                    NewLin.StartPoint = OrgPnt
                                    NewLin.EndPoint = AdjPnt
                                    BlkBtr.AppendEntity(NewLin)

                                    BlkTrn.AddNewlyCreatedDBObject(NewLin, True)

                                    ' Block and line ids are paired now and linked after the loop,
                                    ' so the application is registered once, only when at least
                                    ' one line exists.
                                    Dim objPair As New ObjectIdPair
                                    objPair.Item1 = TrgBlk.ObjectId
                                    objPair.Item2 = NewLin.ObjectId
                                    LnkLst.Add(objPair)

                                ElseIf DrwLst.Text.Equals("Temporary") Then
                                    ' Temporary vectors are display-only and take the block's
                                    ' colour as the nearest ACI index; they are never linked or
                                    ' erased by DelOld.
                                    DrawLine(ActEdt, OrgPnt, AdjPnt, ClosestACI(TrueColor(TrgBlk)))
                                End If

                                ' Each output tag is written only when a tag was chosen for it;
                                ' north and east come from the target hit point's Y and X.
                                If IsValid(HndLst.Text) Then TrgAtb(HndLst.Text) = TrgBlk.Handle.Value.ToString("X")
                                If IsValid(LenLst.Text) Then TrgAtb(LenLst.Text) = Distance(OrgPnt, AdjPnt, True).ToString("0.000")
                                If IsValid(NorLst.Text) Then TrgAtb(NorLst.Text) = AdjPnt.Y.ToString("0.000")
                                If IsValid(EasLst.Text) Then TrgAtb(EasLst.Text) = AdjPnt.X.ToString("0.000")
                                If IsValid(ElvLst.Text) Then TrgAtb(ElvLst.Text) = AdjPnt.Z.ToString("0.000")

                            End If

                            ' Runs for every block that reached this point, even without a hit,
                            ' writing the dictionary back unchanged in that case.
                            SetAttributes(TrgBlk, TrgAtb)

                            ProgressBump(ActEdt)

                        Next

                        ProgressStop(ActEdt)

                        If LnkLst.Count > 0 Then

                            'define the application, set return buffer, and link the line to the block
                            RegAppAdd(ActDbs(), AppNam)

                            For Each LnkLin As ObjectIdPair In LnkLst
                                ' Code 1005 stores a database handle, so each line records which
                                ' block it belongs to.
                                Using LnkBuf = New TD.ResultBuffer(New TD.TypedValue(1001, AppNam), New TD.TypedValue(1005, LnkLin.Item1.Handle))
                                    CType(LnkLin.Item2.GetObject(OpenMode.ForWrite), TD.Entity).XData = LnkBuf
                                End Using
                            Next

                        End If

                    End If

                    CutSur = Nothing
                    FilSur = Nothing

                    ' All erasures, moves, new lines and attribute edits become permanent together
                    ' at this single commit.
                    BlkTrn.Commit()

                End Using

                If DrwLst.Text.Equals("Temporary") Then EchoString(ActEdt, "DS> Use the GMCLEAR command to remove temporary geometry.", True)

            End If

            ' Closes the form also when the block selection was cancelled.
            Me.Close()

        Else
            MsgBox("No Source Slope Field Selected", vbExclamation, Me.Text)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Refills all six tag lists from the chosen block definition's attribute tags, then guesses
    ''' each by substring.
    ''' </summary>
    Private Sub BlkLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        Using DocTrn As TD.Transaction = ActDbs.TransactionManager.StartTransaction
            Dim HdrLst As List(Of String)
            HdrLst = TagList(BlockRecByName(ActDbs(), BlkLst.Text, OpenMode.ForRead))

            SetToList(HndLst, HdrLst)
            SetToList(SlpLst, HdrLst)
            SetToList(LenLst, HdrLst)
            SetToList(NorLst, HdrLst)
            SetToList(EasLst, HdrLst)
            SetToList(ElvLst, HdrLst)

            ' Each tag goes to the first list whose substring it contains, in this order, so a tag
            ' containing both HAND and LEN goes only to HndLst. When several tags match one list,
            ' the last one wins.
            For Each Field As String In HdrLst
                If Field.Contains("HAND") Then
                    HndLst.Text = Field
                ElseIf Field.Contains("SLO") Then
                    SlpLst.Text = Field
                ElseIf Field.Contains("LEN") Then
                    LenLst.Text = Field
                ElseIf Field.Contains("NOR") Then
                    NorLst.Text = Field
                ElseIf Field.Contains("EAS") Then
                    EasLst.Text = Field
                ElseIf Field.Contains("ELEV") Then
                    ElvLst.Text = Field
                End If
            Next
        End Using
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the draw mode and both check boxes so the next load restores them.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'update registry
        RegPutValue("MapWorks", ObjKey, "DrwLst", DrwLst.Text)
        RegPutValue("MapWorks", ObjKey, "SetElv", SetElv.Checked)
        RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Applies the theme and saved options, then fills the block and surface lists inside a
    ''' transaction.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'if theme active
        If DarkTheme(ActEdt) Then SetDark(Me)

        'set the form's title
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        'read any initial values - the new method requires the value type
        DrwLst.Text = RegGetValue("MapWorks", ObjKey, "DrwLst", "Temporary")
        SetElv.Checked = RegGetValue("MapWorks", ObjKey, "SetElv", True)
        DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)

        Using DocTrn As TD.Transaction = ActDbs.TransactionManager.StartTransaction
            SetToList(BlkLst, BlockList(ActDbs, False, True))

            SurDic = Surfaces.GetNameDict
            PriLst.Items.AddRange(KeyArray(SurDic))
            TarLst.Items.AddRange(KeyArray(SurDic))

            'preset to the 2 first surfaces found in the drawing
            If SurDic.Count >= 2 Then
                PriLst.SelectedIndex = 0
                TarLst.SelectedIndex = 1
            Else
                Accept.Enabled = False
            End If

        End Using

        ' Lets the form see Escape before child controls do, so MainForm_KeyDown can close it.
        Me.KeyPreview = True

        IsInit = False

    End Sub

    ''' <summary>
    ''' Picks the starting block in order of priority: the only block present, then one named
    ''' ANCHOR, then the saved BlkVal entry if it is still in the list.
    ''' </summary>
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If BlkLst.Items.Count = 1 Then
            BlkLst.SelectedIndex = 0
            Exit Sub
        End If

        If BlkLst.Items.Contains("ANCHOR") Then
            BlkLst.Text = "ANCHOR"
            Exit Sub
        End If

        'now read any saved values
        Dim SavBlk As String = RegGetValue("MapWorks", ObjKey, "BlkVal", "")
        If IsValid(SavBlk) Then
            If BlkLst.Items.Contains(SavBlk) Then
                BlkLst.Text = SavBlk
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens help for this dialog, using ObjKey as the topic.
    ''' </summary>
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt(), ObjKey)
    End Sub

End Class
