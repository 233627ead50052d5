' Collects point locations in the drawing and inserts one annotation block at each, tagged with
' the chosen surface. Three pick handlers (polyline vertices, single picks and a snapped
' rectangular grid) each append to the shared PntLst and mark every point with a dot. Accept_Click
' then may erase earlier blocks made for the same key and surface, loads the block definition, and
' inserts, layers and tags each new block with DSMW_UPDATE and DSMW_XDATA xdata before handing it
' to AppCommand.ObjectUpdate. Form settings go to and from the registry under ObjKey on load and
' close, and two helpers keep controls enabled to match the GenSpt and Mth options.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

Public Class SurSpotAnno

    ''' <summary>
    ''' Shared by all three pick handlers, which only add to it; nothing here clears it, so points
    ''' from several picks build up until Accept_Click uses the whole list.
    ''' </summary>
    Dim PntLst As New List(Of Point3d)
    ''' <summary>
    ''' Names the registry section read in MainForm_Load and written in MainForm_FormClosing, and
    ''' the help topic opened by ShoHlp_Click.
    ''' </summary>
    Dim ObjKey As String = "SurSptAnn"

    ''' <summary>
    ''' Does nothing but warn when no points were picked; otherwise it clears the dots, erases old
    ''' blocks when asked, inserts one block per point inside a single transaction, then redraws and
    ''' closes the form.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        Dim Key As String
        Dim Loc As String

        If PntLst.Count > 0 Then

            SupExtEditor.DrawClear(SupExtEditor.ActEdt())

            If PntLst.Count > 0 Then

                Key = ""
                Loc = ""

                ' Key is written into each new block's xdata and is the value the delete pass
                ' compares, while Loc names both the block file to load and the block record
                ' inserted below.
                If GenSpt.Checked Then
                    Key = "SE1"
                    Loc = "SurSptElv"
                ElseIf GenSlp.Checked Then
                    Key = "SA1"
                    Loc = "SurSlpArr"
                End If

                ' When the block cannot be loaded, nothing is erased or inserted, but the view is
                ' still redrawn and the form still closes.
                If SupExtBlockRec.LoadFromPath(MapDefault.GenDatFol, Loc) Then

                    Dim SurId As ObjectId = Surfaces.GetObjectId(SurNam.Text)

                    If DelOld.Checked Then

                        Dim OldLst As New List(Of ObjectId)

                        Dim FltLst As New List(Of TypedValue)
                        ' Only entities carrying DSMW_UPDATE xdata are selected from the whole
                        ' drawing, so blocks made by other tools are never candidates for erasing.
                        FltLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                        Dim Fltr As New SelectionFilter(FltLst.ToArray)

                        Dim Ss = SupExtEditor.ActEdt.SelectAll(Fltr)
                        If Ss.Value IsNot Nothing Then

                            Using MyTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                Dim ObjLst = Ss.Value.GetObjectIds
                                For Each ObjId As ObjectId In ObjLst

                                    Dim GoodKey As Boolean = False
                                    Dim GoodSurf As Boolean = False

                                    ' Only objects carrying DSMW_UPDATE xdata that are
                                    ' BlockReferences are considered.
                                    Dim Ent As BlockReference = TryCast(ObjId.GetObject(OpenMode.ForRead), BlockReference)
                                    If Ent Is Nothing Then Continue For

                                    For Each TypVal As TypedValue In Ent.GetXDataForApplication("DSMW_UPDATE")

                                        If TypVal.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                            If TypVal.Value = Key Then GoodKey = True
                                        ElseIf TypVal.TypeCode = DxfCode.ExtendedDataHandle Then
                                            If SupExtResultBuffer.HandleEquals(TypVal, SurId) Then GoodSurf = True
                                        End If

                                    Next

                                    ' A block is erased when its xdata string equals Key and its
                                    ' stored handle points to SurId; for example, an "SE1" block
                                    ' made for the current surface is removed, while an "SA1"
                                    ' block is kept.
                                    If GoodKey AndAlso GoodSurf Then

                                        SupExtObjectId.CheckAdd(OldLst, ObjId)

                                    ElseIf GoodKey And Not GoodSurf Then

                                        ' Fallback for blocks whose stored handle does not match
                                        ' SurId, such as ones written when the surface had no
                                        ' valid id: they are still erased if their DSMW_XDATA
                                        ' SURNAM equals the chosen name, ignoring case.
                                        Dim PrmDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(Ent, "DSMW_XDATA")
                                        If PrmDic.ContainsKey("SURNAM") Then
                                            If PrmDic("SURNAM").ToUpper = SurNam.Text.ToUpper Then
                                                SupExtObjectId.CheckAdd(OldLst, ObjId)
                                            End If
                                        End If
                                    End If

                                Next

                                ' Erasing happens inside the same transaction, so the old blocks
                                ' are only gone once the commit below succeeds.
                                SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, OldLst)

                                MyTrans.Commit()
                            End Using
                        End If
                    End If

                    Dim AtrDic As New Dictionary(Of String, String)
                    AtrDic.Add("ZVALUE", "????")

                    ' Packs the two colour fields around a fixed 256, so ColNeg "1" and ColPos "5"
                    ' give "1,256,5"; it is only stored on blocks when GenSpt is checked.
                    Dim ColDic As String = ColNeg.Text & ",256," & ColPos.Text

                    ' The block size is the scale entered in the form, which defaults to the
                    ' editor's text size.
                    Dim Hit As Double = SupExtStrings.ToDouble(DrwScl.Text)
                    ' DrwRot is greyed out for GenSlp, but its current text is still read and
                    ' passed to every insert.
                    Dim Rot As Double = SupExtStrings.ToDouble(DrwRot.Text)

                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Generating: ", PntLst.Count)

                    Using MyTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                        Dim AtrRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        ' New inserts go into model space and reference the block record named by
                        ' Loc, which LoadFromPath has just made available.
                        Dim BlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, Loc, OpenMode.ForWrite)

                        For Each Pnt As Point3d In PntLst

                            Dim Blk As BlockReference = SupExtBlockRec.AddInsert(AtrRec, BlkRec, Pnt, Hit, Rot, AtrDic)

                            Blk.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, -1)

                            ' The application name must be registered in the database before xdata
                            ' naming it can be attached to the block.
                            SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_UPDATE")

                            Dim AppBuf As New ResultBuffer
                            AppBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                            AppBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Key))
                            ' The surface handle is written only when the name resolved to a valid
                            ' id; blocks without it can later be matched for erasing only through
                            ' SURNAM.
                            If SurId.IsValid Then AppBuf.Add(New TypedValue(DxfCode.ExtendedDataHandle, SurId.Handle))
                            Blk.XData = AppBuf

                            Dim PrmDic As New Dictionary(Of String, String)
                            PrmDic.Add("SURNAM", SurNam.Text)
                            If GenSpt.Checked Then PrmDic.Add("COLOPT", ColDic)
                            SupExtEntity.SetExtended(Blk, PrmDic, "DSMW_XDATA")

                            ' Each block is passed on right after its xdata is set, so the update
                            ' sees the key, the handle and SURNAM stored on it.
                            AppCommand.ObjectUpdate(SupExtObjectId.ToList(Blk.ObjectId))

                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                        Next

                        MyTrans.Commit()
                    End Using

                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                End If

                ' Reached whether or not the block loaded, so the view is refreshed and the form
                ' closes in both cases.
                SupExtEditor.Redraw(SupExtEditor.ActEdt, Nothing, 1)

                Close()

            End If
        Else
            ' The form stays open so the user can still pick points.
            MsgBox("No Points Designated", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        ' Clears the dots drawn while picking before the form closes without adding anything.
        SupExtEditor.DrawClear(SupExtEditor.ActEdt)

        Me.Close()

    End Sub

    ''' <summary>
    ''' The rotation and colour fields are enabled only for GenSpt, matching Accept_Click, which
    ''' stores COLOPT only in that case.
    ''' </summary>
    Private Sub DoGenGray()

        DrwRot.Enabled = GenSpt.Checked
        ColPos.Enabled = GenSpt.Checked
        ColNeg.Enabled = GenSpt.Checked

    End Sub
    ''' <summary>
    ''' Enables each pick button, and for the grid method its spacing fields, only while its own
    ''' method option is checked.
    ''' </summary>
    Private Sub DoMthGray()

        PikObj.Enabled = MthObj.Checked
        PikRnd.Enabled = MthRnd.Checked
        PikGrd.Enabled = MthGrd.Checked
        GrdXin.Enabled = MthGrd.Checked
        GrdYin.Enabled = MthGrd.Checked

    End Sub

    Private Sub GenSpt_CheckedChanged(sender As Object, e As EventArgs) Handles GenSpt.CheckedChanged
        DoGenGray()
    End Sub

    Private Sub GenSlp_CheckedChanged(sender As Object, e As EventArgs) Handles GenSlp.CheckedChanged
        DoGenGray()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Also runs after Accept_Click calls Close, so the values are saved on both accept and
        ' cancel; the scale, grid spacing and surface are not saved.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwRot", DrwRot.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ColPos", ColPos.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ColNeg", ColNeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)

    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Each setting falls back to the given default when the registry has no value yet, for
        ' example layer SPOTELEV and colours 5 and 1.
        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "SPOTELEV")

        DrwRot.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwRot", "0.00")
        ColPos.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ColPos", "5")
        ColNeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ColNeg", "1")
        DelOld.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DelOld", False)

        Using MyTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)

            ' The surface list is filled inside a transaction; when names exist the first one is
            ' selected so SurNam is never left empty.
            Dim SurLst = New List(Of String)(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            If SurLst.Count > 0 Then
                SurNam.Items.AddRange(SurLst.ToArray)
                SurNam.Text = SurNam.Items(0)
                Me.Opacity = 100
            End If

            MyTrans.Commit()

        End Using

        ' The snap unit is copied into the grid spacing only when both X and Y exceed 1; a snap of
        ' (0.5, 0.5) leaves the grid fields unchanged.
        DrwScl.Text = SupExtEditor.TextSize(SupExtEditor.ActEdt()).ToString("0.00")
        Dim SnpUnt = SupExtEditor.GetSnapUnit(SupExtEditor.ActEdt)
        If SnpUnt.X > 1 And SnpUnt.Y > 1 Then
            GrdXin.Text = Format(SnpUnt.X, "0.0")
            GrdYin.Text = Format(SnpUnt.Y, "0.0")
        End If

        DoMthGray()

    End Sub

    Private Sub MthGrd_CheckedChanged(sender As Object, e As EventArgs) Handles MthGrd.CheckedChanged
        DoMthGray()
    End Sub

    Private Sub MthObj_CheckedChanged(sender As Object, e As EventArgs) Handles MthObj.CheckedChanged
        DoMthGray()
    End Sub

    Private Sub MthRnd_CheckedChanged(sender As Object, e As EventArgs) Handles MthRnd.CheckedChanged
        DoMthGray()
    End Sub

    Private Sub PikGrd_Click(sender As Object, e As EventArgs) Handles PikGrd.Click

        ' The form is hidden so the user can pick in the drawing, and it is shown again at the end
        ' whatever the prompts returned.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Dim SnpPnt As Point3d = SupExtEditor.GetSnapUnit(SupExtEditor.ActEdt)
        ' The current snap unit and SNAPMODE are saved so they can be put back after snapping is
        ' forced on with the grid spacing, making the picked corners fall on grid points.
        Dim SnpMod As Short = Bricscad.ApplicationServices.Application.GetSystemVariable("SNAPMODE")

        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPMODE", "1")
        SupExtEditor.SetSnapUnit(SupExtEditor.ActEdt, New Point3d(SupExtStrings.ToDouble(GrdXin.Text), SupExtStrings.ToDouble(GrdYin.Text), 0))
        If SnpMod = 0 Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> SnapMode Temporarily Turned On ...", True)

        Dim PntOpt As New PromptPointOptions(vbCrLf & "DS> First Corner")
        Dim PntRes = SupExtEditor.ActEdt.GetPoint(PntOpt)

        If PntRes.Status = PromptStatus.OK Then

            Dim RecOpt As New PromptCornerOptions(vbCrLf & "DS> Other Corner", PntRes.Value)
            Dim RecRes = SupExtEditor.ActEdt.GetCorner(RecOpt)

            If RecRes.Status = PromptStatus.OK Then

                ' The extents sort the two corners, so the rectangle can be dragged in any
                ' direction and the loops below still run from minimum to maximum.
                Dim Extnts As New Extents3d
                Extnts.AddPoint(PntRes.Value)
                Extnts.AddPoint(RecRes.Value)

                Dim PntStpY As Double = SupExtStrings.ToDouble(GrdYin.Text)

                ' Rows go from the bottom edge to the top, each filled left to right at Z 0;
                ' corners (0,0) and (10,5) with spacing 5 give six points, (0,0), (5,0), (10,0),
                ' (0,5), (5,5) and (10,5).
                For PntY As Double = Extnts.MinPoint.Y To Extnts.MaxPoint.Y Step PntStpY
                    For PntX As Double = Extnts.MinPoint.X To Extnts.MaxPoint.X Step SupExtStrings.ToDouble(GrdXin.Text)

                        Dim Pnt As New Point3d(PntX, PntY, 0)

                        SupExtPoint3d.CheckAdd(PntLst, Pnt)
                        SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt, 3)

                    Next
                Next

            End If

        End If

        ' Runs even when either corner prompt was cancelled, so the user's snap settings are
        ' always put back.
        SupExtEditor.SetSnapUnit(SupExtEditor.ActEdt, SnpPnt)
        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPMODE", SnpMod.ToString)

        ' Shows the running total in PntLst, including points from earlier picks.
        MthFrm.Text = "Method (" & PntLst.Count.ToString & ") Points"
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub PikObj_Click(sender As Object, e As EventArgs) Handles PikObj.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Dim Filter As New List(Of TypedValue)
        ' Only lightweight polylines can be selected; the points taken from each are those
        ' returned by SupExtObjectId.GetPoints.
        Filter.Add(New TypedValue(DxfCode.Start, "LwPolyline"))
        Dim SltFlt As New SelectionFilter(Filter.ToArray)

        Dim Res = SupExtEditor.ActEdt.GetSelection(SltFlt)

        If Res.Status = PromptStatus.OK Then

            Using MyTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                For Each ObjId As ObjectId In Res.Value.GetObjectIds

                    For Each Pnt As Point3d In SupExtObjectId.GetPoints(DirectCast(ObjId.GetObject(OpenMode.ForRead), Entity).ObjectId)

                        SupExtPoint3d.CheckAdd(PntLst, Pnt)
                        SupExtEditor.DrawDot(SupExtEditor.ActEdt, Pnt, 3)

                    Next
                Next

                MyTrans.Commit()

            End Using
        End If

        MthFrm.Text = "Method (" & PntLst.Count.ToString & ") Points"
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub PikRnd_Click(sender As Object, e As EventArgs) Handles PikRnd.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Do

            ' AllowNone lets Enter end picking; Escape or any other result that is not OK also
            ' ends the loop.
            Dim PntOpt As New PromptPointOptions(vbCrLf & "DS> Pick Location (Enter to End):") : PntOpt.AllowNone = True
            Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt)
            If PntRes.Status <> PromptStatus.OK Then Exit Do

            SupExtPoint3d.CheckAdd(PntLst, PntRes.Value)
            SupExtEditor.DrawDot(SupExtEditor.ActEdt, PntRes.Value, 3)

        Loop

        MthFrm.Text = "Method (" & PntLst.Count.ToString & ") Points"
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ' The help topic is looked up by ObjKey.
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)

    End Sub

End Class
