' Turns selected block inserts into survey points on a form. The user names block types in BlkLst,
' either typed or taken from an example insert, then selects inserts through a filtered prompt
' that fills BlkCol and enables Accept. Accept reads each insert inside one transaction and builds
' a SurveyPoint list. Values come from attributes, matched against the comma lists of tag names in
' BlkPnt, BlkDes and BlkElv, or, for blocks without attributes, from the texts and leaders in the
' block definition. It can then erase the source inserts, and it posts the points to the group in
' PntGrp. Settings are loaded from the registry on Load and saved on FormClosing under the
' MapWorks/ObjKey section.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class PntConvBlock

    'Block-Objects.

    Private BlkCol As New List(Of ObjectId)

    'General Variable(s).

    Private ObjKey As String = "PntCnvBlk"

#Region "Button Methods"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            '-- OPEN TABLE.
            Dim BlkTab As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)

            '-- INITIALISE PROGRESS METER.
            ActEdt.ProgressInit("Processing:", BlkCol.Count)

            '-- CONVERSION.
            Dim SrvPnt As New List(Of SurveyPoint)
            For Each ThsId As ObjectId In BlkCol

                ' Opened for write and forced open even on locked layers, so inserts on locked
                ' layers are still read.
                Dim BlkRef As BlockReference = ThsId.GetObject(OpenMode.ForWrite, False, True)

                'INITIALISE POINT OBJECT DEFAULTS.
                Dim Pnt As String = "<Auto>"
                Dim Loc As Point3d = BlkRef.Position
                Dim Dsc As String = ""

                'FIND VALUES. 
                'BLOCK -BUGFIX, EVEN ATTRIBUTE INFO IS MISSING.
                If BlkRef.AttributeCollection.Count > 0 Then
                    For Each ObjId As ObjectId In BlkRef.AttributeCollection
                        Dim AttRef As AttributeReference = Trans.GetObject(ObjId, OpenMode.ForRead)
                        Dim AttRefTag As String = AttRef.Tag
                        Dim AttRefVal As String = AttRef.TextString
                        ' Each test searches the whole comma list as text, so tag PN matches the
                        ' default list POINT,PN,PNTNO,PT#. The point list is tested first, then
                        ' description, then elevation, so a tag found in two lists takes the
                        ' earlier role.
                        If BlkPnt.Text.ToUpper.Contains(AttRefTag.ToUpper) Then
                            Pnt = AttRefVal
                        ElseIf BlkDes.Text.ToUpper.Contains(AttRefTag.ToUpper) Then
                            Dsc = AttRefVal
                        ElseIf BlkElv.Text.Equals("*") OrElse BlkElv.Text.ToUpper.Contains(AttRefTag.ToUpper) Then
                            ' Attribute elevations are applied only when BlkObt is checked.
                            ' Otherwise the point keeps the insert's own Z.
                            If BlkObt.Checked Then
                                ' The value is stripped before use and applied only if IsNumeric
                                ' accepts what remains. A non-numeric value is ignored and the Z
                                ' stays unchanged.
                                AttRefVal = StripSpecial(StripAlpha(AttRefVal), ".")
                                If IsNumeric(AttRefVal) Then Loc.SetElevAbsolute(Val(AttRefVal))
                            End If
                        End If
                    Next
                Else
                    ' Without attributes, the block definition is scanned. Later entities
                    ' overwrite values set by earlier ones.
                    Dim BlkRec As BlockTableRecord = BlkTab(BlkRef.Name).GetObject(OpenMode.ForRead)
                    For Each Id As ObjectId In BlkRec
                        Dim Ent As Entity = Trans.GetObject(Id, OpenMode.ForRead)
                        If TypeOf Ent Is Leader Then
                            If BlkPos.Text.StartsWith("Leader") Then
                                Dim Lwr As Leader = Ent
                                ' A leader start at Z = 0 replaces only X and Y, keeping any
                                ' elevation found so far. A non-zero Z replaces the whole
                                ' location.
                                If Lwr.StartPoint.Z.Equals(0.0#) Then
                                    Loc = New Point3d(Lwr.StartPoint.X, Lwr.StartPoint.Y, Loc.Z)
                                Else
                                    Loc = Lwr.StartPoint
                                End If
                            End If
                        ElseIf Ent.HasText Then
                            Dim EntTxt As String = Ent.GetText(True)
                            ' Texts starting with N= or E= are skipped.
                            If Not EntTxt.Trim.StartsWith("N=") AndAlso Not EntTxt.Trim.StartsWith("E=") Then
                                ' After cleaning, a numeric text containing "." becomes the
                                ' elevation, and a numeric text without one becomes the point
                                ' number. For example, 12.35 sets Z = 12.35 and 104 sets point
                                ' 104. Any other text becomes the description.
                                EntTxt = StripNonNumber(EntTxt, True)
                                If IsNumeric(EntTxt) Then
                                    If EntTxt.Contains(".") Then
                                        Loc.SetElevAbsolute(ToDouble(EntTxt))
                                    Else
                                        Pnt = EntTxt
                                    End If
                                Else
                                    Dsc = EntTxt
                                End If
                            End If
                        End If
                    Next
                End If

                'CREATE POINT.
                If Loc.IsValid Then
                    Dim NewSrvPnt As New SurveyPoint
                    NewSrvPnt.Point = Pnt
                    NewSrvPnt.Location = Loc
                    ' The new point takes the layer of its source insert.
                    NewSrvPnt.Layer = BlkRef.Layer
                    NewSrvPnt.RawDescription = Dsc
                    SrvPnt.Add(NewSrvPnt)
                End If

                'INCREMENT PROGRESS METER.
                ActEdt.ProgressBump()
            Next
            ActEdt.ProgressStop()

            '-- DELETE THE POINT(S).
            If BlkDel.Checked Then
                ' Erasing runs only after every insert has been read, so no conversion reads an
                ' erased object.
                For Each ThsId As ObjectId In BlkCol
                    Dim BlkRef As BlockReference = ThsId.GetObject(OpenMode.ForWrite)
                    ' SRVPNO1 inserts are erased through their owning groups. A group whose name
                    ' does not start with DSPG and that holds exactly three entities has all its
                    ' valid members erased, then the group itself. Other groups are left as they
                    ' are.
                    If BlkRef.Name.ToUpper = "SRVPNO1" Then
                        'CIVIL3D-ONLY, ERASE ATTRIBUTED POINT GROUP.
                        Dim GrpIds As List(Of ObjectId) = GroupOwnerIds(ThsId)
                        For Each GrpSub In GrpIds
                            Dim GrpObj As Group = GrpSub.GetObject(OpenMode.ForWrite)
                            If Not GrpObj.Name.StartsWith("DSPG") And GrpObj.NumEntities = 3 Then 'POINT GROUP CIRCLE, CROSSHAIR & BLOCK.
                                Dim ObjIds As List(Of ObjectId) = ObjectIds(GrpObj)
                                For Each ObjSub In ObjIds
                                    If ObjSub.IsValid Then Dim Obj As Entity = ObjSub.GetObject(OpenMode.ForWrite) : Obj.Erase()
                                Next
                                GrpObj.Erase()
                            End If
                        Next
                    Else
                        ' Any other block type is erased directly.
                        BlkRef.Erase()
                    End If
                Next
            End If

            '-- DATABASE CONVERSION.
            ActEdt.EchoString("DS> Posting Points to Drawing ... ")
            DoEvents()
            ' The list is audited before it is added to the point group chosen in PntGrp.
            PointList.Audit(SrvPnt)
            Points.Add(SrvPnt, False, PntGrp.Text)
            ActEdt.EchoString("DS> Posting Points to Drawing ... Done.", True)
            DoEvents()

            ' The erasures above persist only through this commit. An exception earlier disposes
            ' the transaction uncommitted.
            Trans.Commit()
        End Using
        ' Closing raises FormClosing, which saves the current settings.
        Me.Close()
    End Sub

    ''' <summary>
    ''' The three Blk*ar buttons each append a picked attribute tag to one role's list: point,
    ''' elevation or description.
    ''' </summary>
    Private Sub BlkPar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkPar.Click
        BlockSuppPick(BlkPnt)
    End Sub

    Private Sub BlkEar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkEar.Click
        BlockSuppPick(BlkElv)
    End Sub

    Private Sub BlkDar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkDar.Click
        BlockSuppPick(BlkDes)
    End Sub

    Private Sub BlkPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkPik.Click
        ' Accepts only BlockReference entities and copies the chosen insert's block name into
        ' BlkLst.
        Dim PtOp As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Example Insert: ")
        PtOp.SetRejectMessage(vbLf & "DS> Selection Error !")
        PtOp.AddAllowedClass(GetType(BlockReference), True)
        Dim PtRs As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetEntity(PtOp)
        If PtRs.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim ObjId As ObjectId = PtRs.ObjectId
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BlkRef As BlockReference = ObjId.GetObject(OpenMode.ForRead)
                BlkLst.Text = BlkRef.Name
                Trans.Commit()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds the selection filter. One selected entry other than "*" filters by that name, "*"
    ''' allows any insert, and several entries are wrapped in an &lt;OR ... OR&gt; group. The form
    ''' is hidden during the prompt and shown again afterwards.
    ''' </summary>
    Private Sub BlkSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlkSel.Click
        ActEdt.FormHide(Me)
        Dim FltLst As New List(Of TypedValue)
        FltLst.Add(New TypedValue(DxfCode.Start, "INSERT"))
        If BlkLst.SelectedItems.Count = 1 Then
            If Not BlkLst.Text = "*" Then FltLst.Add(New TypedValue(DxfCode.BlockName, BlkLst.Text))
        Else
            FltLst.Add(New TypedValue(DxfCode.Operator, "<OR"))
            For Each BlkItem As String In BlkLst.SelectedItems
                FltLst.Add(New TypedValue(DxfCode.BlockName, BlkItem))
            Next
            FltLst.Add(New TypedValue(DxfCode.Operator, "OR>"))
        End If
        ActEdt.EchoString("DS> Select Blocks to process...", True)
        Dim SelFlt As New Bricscad.EditorInput.SelectionFilter(FltLst.ToArray)
        Dim SelRes As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        ' A cancelled selection leaves BlkCol and the Accept button unchanged.
        If SelRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            BlkCol = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            Accept.Enabled = BlkCol.Count > 0
        End If
        ActEdt.FormShow(Me)
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ActEdt.ShowHelp(ObjKey)
    End Sub

    'Form Method(s).

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Saves the three tag lists, both check boxes and the BlkPos index. Load restores them
        ' with the same keys.
        RegPutValue("MapWorks", ObjKey, "BlkPnt", BlkPnt.Text)
        RegPutValue("MapWorks", ObjKey, "BlkElv", BlkElv.Text)
        RegPutValue("MapWorks", ObjKey, "BlkDes", BlkDes.Text)
        RegPutValue("MapWorks", ObjKey, "BlkObt", BlkObt.Checked)
        RegPutValue("MapWorks", ObjKey, "BlkDel", BlkDel.Checked)
        RegPutValue("MapWorks", ObjKey, "BlkPos", BlkPos.SelectedIndex)
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The form is passed through a Control variable because SetDark expects that type.
        If ActEdt.DarkTheme() Then Dim Ctl As Control = Me : SetDark(Ctl)

        'TITLE NOTATION.
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Defaults apply the first time the form runs, before any values have been saved.
        BlkPnt.Text = RegGetValue("MapWorks", ObjKey, "BlkPnt", "POINT,PN,PNTNO,PT#")
        BlkElv.Text = RegGetValue("MapWorks", ObjKey, "BlkElv", "ELEVATION,ELEV,ELEV2,PNTELV,ZC")
        BlkDes.Text = RegGetValue("MapWorks", ObjKey, "BlkDes", "DESCRIPTION,DESC,DESC2,PNTDES,PD")
        BlkObt.Checked = RegGetValue("MapWorks", ObjKey, "BlkObt", False)
        BlkDel.Checked = RegGetValue("MapWorks", ObjKey, "BlkDel", True)
        BlkPos.SelectedIndex = RegGetValue("MapWorks", ObjKey, "BlkPos", 0)

        'BLOCK LIST.
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'BLOCK LIST.
            BlkLst.Items.AddRange(BlockList(ActDbs, False, False).ToArray)
            ' "*" is appended after the drawing's block names and selected by default, meaning any
            ' block.
            BlkLst.Items.Add("*")
            BlkLst.Text = "*"

            'GROUP-LIST.
            Dim PntLstGrp As List(Of String) = Points.GroupNames
            ' The first group name becomes the default. With no groups, PntGrp is left empty.
            If PntLstGrp.Count > 0 Then
                PntGrp.Items.AddRange(PntLstGrp.ToArray)
                PntGrp.Text = PntGrp.Items.Item(0)
            End If

            Trans.Commit()
        End Using
    End Sub

    'General Procedure(s).

    Private Sub BlockSuppPick(ByRef TxtCon As TextBox)
        ' Hides the form for a nested pick and ignores anything that is not an attribute. A new
        ' uppercase tag is appended and the list re-sorted. For example, "POINT,PN" plus tag NUM
        ' gives "NUM,PN,POINT". A tag already found anywhere in the text is not added.
        Const PmpStr As String = vbCrLf & "Select Attribute:"
        ActEdt.FormHide(Me)
        Dim NesOpt As Bricscad.EditorInput.PromptNestedEntityOptions = New Bricscad.EditorInput.PromptNestedEntityOptions(PmpStr)
        Dim NesRes As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetNestedEntity(NesOpt)
        If NesRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim NesId As ObjectId = NesRes.ObjectId
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim AttRef As Entity = NesId.GetObject(OpenMode.ForRead)
                If TypeOf AttRef Is Teigha.DatabaseServices.AttributeReference Then
                    Dim NewTag As String = CType(AttRef, AttributeReference).Tag.ToUpper
                    If Not TxtCon.Text.ToUpper.Contains(NewTag) Then
                        TxtCon.Text &= "," & NewTag
                        Dim CurMpr As List(Of String) = New List(Of String)(TxtCon.Text.Split(","c))
                        CurMpr.Sort()
                        TxtCon.Text = Join(CurMpr.ToArray, ",")
                    End If
                End If
            End Using
        End If
        ' The form is shown again whether or not the pick succeeded.
        ActEdt.FormShow(Me)
    End Sub

#End Region

End Class
