' Turns a picked 3D polyline into a profile, made of a list of station/elevation points, and draws
' it as a named view with a grid through ComDrawing. It then refreshes every existing insert of
' that view's block, or places one new insert. Load restores the saved settings and fills the
' layer and alignment lists. PlnSel_Click fills ProPts, the colour, linetype and object id, the
' elevation range and the grid limits, and then enables Accept. Accept_Click reads that shared
' state to draw. FormClosing saves the settings for the next run.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Imports Bricscad.EditorInput

Public Class ProPolyline

    ''' <summary>
    ''' These defaults apply until PlnSel_Click overwrites them with the picked polyline's shown
    ''' colour, shown linetype and object id.
    ''' </summary>
    Dim ObjCol As Long = 256
    Dim ObjOid As ObjectId = ObjectId.Null
    Dim ObjLtp As String = "Continuous"
    ''' <summary>
    ''' Profile points in polyline vertex order: X is the station and Y is the vertex Z elevation.
    ''' </summary>
    Dim ProPts As New List(Of Point2d)
    ''' <summary>
    ''' Names both the registry section for this form's own options and the help topic.
    ''' </summary>
    Dim ObjKey As String = "ProFrmPln"

    ''' <summary>
    ''' One transaction covers the view drawing and the insert step, so Commit at the end keeps both
    ''' together.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Using Trans = ActDbs.TransactionManager.StartTransaction
            Call BlockAudit(ActDbs)
            Dim VewNam As String = ProNam.Text

            Dim GrdLwr As Point3d = New Point3d(ToDouble(GrdLft.Text), ToDouble(GrdBot.Text), 0)
            Dim GrdUpr As Point3d = New Point3d(ToDouble(GrdRgt.Text), ToDouble(GrdTop.Text), 0)
            ' The view name is the block name searched for below, and PlnSel_Click sets it to the
            ' polyline's handle.
            Call ComDrawing.DrawInit(VewNam, ToDouble(VerScl.Text))
            Call ComDrawing.DrawSetParms(GrdLay.Text, TxtLay.Text, ToDouble(TxtHgt.Text))
            Call ComDrawing.DrawGrid(VewNam, GrdLwr, GrdUpr, New Point3d(ToDouble(HorInt.Text), ToDouble(VerInt.Text), 0))
            Call ComDrawing.DrawView(VewNam, ProPts, ObjCol, ObjOid, ObjLtp)

            ' The form is hidden and closed before the point prompt so the user can pick in the
            ' drawing. Close also runs FormClosing, which saves the settings.
            Opacity = 0
            Close()
            DoEvents()

            ' Draw or update single insert
            Dim Tys As New List(Of TypedValue)
            ' Matches only block references whose block name equals the view name.
            Tys.Add(New TypedValue(DxfCode.Start, "INSERT"))
            Tys.Add(New TypedValue(DxfCode.BlockName, VewNam))
            Dim BlkFlt As New SelectionFilter(Tys.ToArray)
            Dim BlkPrs = ActEdt.SelectAll(BlkFlt)
            If BlkPrs.Status = PromptStatus.OK Then
                For Each ObjOid As ObjectId In BlkPrs.Value.GetObjectIds
                    Call SupExtEntity.Update(CType(ObjOid.GetObject(OpenMode.ForWrite), Entity))
                Next
                Call EchoString(ActEdt, "DS> Existing insert(s) of " & VewNam & " detected and updated.", True)
            Else
                ' Runs only when no insert of this view exists. If the pick is cancelled, no
                ' insert is made, but the drawing done above is still committed.
                Dim BlkPtsIpo As New PromptPointOptions(vbCrLf & "DS> Pick Lower Left Point:")
                Dim BlkPtsRes As PromptPointResult = ActEdt.GetPoint(BlkPtsIpo)
                If BlkPtsRes.Status = PromptStatus.OK Then
                    Dim BlkTbl As BlockTable = CType(ActDbs.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
                    Dim BlkRec As BlockTableRecord = CType(BlkTbl(VewNam).GetObject(OpenMode.ForRead, False), BlockTableRecord)
                    Dim SymRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    ' The insert is made at the picked point with unit scale in model space.
                    Using BlkRef = New BlockReference(BlkPtsRes.Value, BlkTbl(VewNam))
                        BlkRef.SetDatabaseDefaults()
                        BlkRef.ScaleFactors = New Scale3d(1, 1, 1)
                        SymRec.AppendEntity(BlkRef)
                        Trans.AddNewlyCreatedDBObject(BlkRef, True)
                    End Using
                End If
            End If

            Trans.Commit()
        End Using
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub HelpShow_Click(sender As Object, e As EventArgs) Handles HelpShow.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub HorInt_Validated(sender As Object, e As EventArgs) Handles HorInt.Validated
        ' Without points there is no X range, so the grid limits are left as they are.
        If ProPts.Count = 0 Then Exit Sub
        ' The smallest and largest X are taken as the lowest and highest stations. Left and bottom
        ' pass the negated interval to RoundBy; right and top pass it unchanged.
        GrdLft.Text = RoundBy(ProPts.Min(Function(P) P.X), -ToDouble(HorInt.Text)).ToString("0.00")
        GrdRgt.Text = RoundBy(ProPts.Max(Function(P) P.X), ToDouble(HorInt.Text)).ToString("0.00")
    End Sub

    ''' <summary>
    ''' The second argument to AddAllowedClass is an exact-match flag, so only Polyline3d itself
    ''' passes, not derived classes.
    ''' </summary>
    Private Sub PlnSel_Click(sender As Object, e As EventArgs) Handles PlnSel.Click
        Dim PlnEnt As New PromptEntityOptions(vbLf & "DS> Select Profile Path:")
        PlnEnt.SetRejectMessage(vbLf & "DS> Selection Error !")
        PlnEnt.AddAllowedClass(GetType(Polyline3d), True)
        Dim PlnRes As PromptEntityResult = ActEdt.GetEntity(PlnEnt)
        If PlnRes.Status = PromptStatus.OK Then
            Using Trans = ActDbs.TransactionManager.StartTransaction
                Dim PlnDst, PlnOfs As Double

                With ProPts
                    .Clear()
                    ' The handle number becomes the view and block name, so each path gets its own
                    ' view.
                    ProNam.Text = PlnRes.ObjectId.Handle.Value.ToString

                    Dim PthPly As Polyline3d = CType(PlnRes.ObjectId.GetObject(OpenMode.ForRead), Polyline3d)
                    Call PthPly.GetData

                    ObjCol = PthPly.ColorShown
                    ObjLtp = PthPly.LtypeShown

                    ' If neither option is checked, no points are added, yet Accept is still
                    ' enabled.
                    If StaPth.Checked = True Then
                        For Each PntLoc As Point3d In PthPly.Points
                            ' The station is the length along the polyline to the vertex. For
                            ' example, vertices (0,0,5) and (3,4,6) give points (0,5) and (5,6).
                            PlnDst = PthPly.GetDistAtPoint(PntLoc)
                            .Add(New Point2d(PlnDst, PntLoc.Z))
                        Next
                    ElseIf StaAli.Checked = True Then
                        ' The alignment chosen in the list gives stations along that alignment
                        ' instead of along the path itself.
                        Dim AliObj As ObjectId = Alignments.GetObjectId(AliNam.Text)
                        For Each PntLoc As Point3d In PthPly.Points
                            ' Y is passed before X. Only the station is kept; the offset in PlnOfs
                            ' is ignored.
                            Call Alignments.StationOffset(AliObj, PntLoc.Y, PntLoc.X, PlnDst, PlnOfs)
                            .Add(New Point2d(PlnDst, PntLoc.Z))
                        Next
                    End If

                    ' The elevation range comes from the polyline's extents, not from ProPts.
                    ElvMin.Text = Format(PthPly.GeometricExtents.MinPoint.Z, "0.00")
                    ElvMax.Text = Format(PthPly.GeometricExtents.MaxPoint.Z, "0.00")
                    ' Order matters: HorInt needs ProPts already filled, and VerInt reads ElvMin
                    ' and ElvMax set just above.
                    Call HorInt_Validated(Nothing, Nothing)
                    Call VerInt_Validated(Nothing, Nothing)

                    ' Kept so that DrawView in Accept_Click receives the source polyline.
                    ObjOid = PthPly.ObjectId

                    Accept.Enabled = True
                End With

                Trans.Commit()

            End Using
        End If
    End Sub

    ''' <summary>
    ''' The grid and text settings go under SecGenSet, while the station options go under this
    ''' form's own key.
    ''' </summary>
    Private Sub ProPolyline_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", "SecGenSet", "HorInt", HorInt.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", "SecGenSet", "VerInt", VerInt.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", "SecGenSet", "VerScl", VerScl.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", "SecGenSet", "GrdLay", GrdLay.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", "SecGenSet", "TxtLay", TxtLay.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", "SecGenSet", "TxtHgt", TxtHgt.Text) ' Memorize for Next Command Run
        RegPutValue("MapWorks", ObjKey, "StaAli", StaAli.Checked) ' Memorize for Next Command Run
        RegPutValue("MapWorks", ObjKey, "StaPth", StaPth.Checked) ' Memorize for Next Command Run
    End Sub

    ''' <summary>
    ''' Restores the saved settings, falling back to the defaults given, and then lists the
    ''' drawing's layers and alignments.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) = True Then SetDark(Me)
        ' The title is prefixed only when no debugger is attached.
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

        HorInt.Text = RegGetValue("MapWorks", "SecGenSet", "HorInt", "10.0") ' Parameter
        VerInt.Text = RegGetValue("MapWorks", "SecGenSet", "VerInt", "10.0") ' Parameter
        VerScl.Text = RegGetValue("MapWorks", "SecGenSet", "VerScl", "1.0") ' Parameter
        GrdLay.Text = RegGetValue("MapWorks", "SecGenSet", "GrdLay", "0") ' Parameter
        TxtLay.Text = RegGetValue("MapWorks", "SecGenSet", "TxtLay", "0") ' Parameter
        TxtHgt.Text = RegGetValue("MapWorks", "SecGenSet", "TxtHgt", "0.5") ' Parameter
        StaAli.Checked = RegGetValue("MapWorks", ObjKey, "StaAli", False) ' Parameter
        StaPth.Checked = RegGetValue("MapWorks", ObjKey, "StaPth", True) ' Parameter

        Using Trans = ActDbs.TransactionManager.StartTransaction
            Dim VewSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            ' Drawing layer menu
            Dim LayLst As List(Of String) = LayerList(ActDbs, False)
            GrdLay.Items.AddRange(LayLst.ToArray)
            TxtLay.Items.AddRange(LayLst.ToArray)

            ' Alignment selection
            Dim AliLst As List(Of String) = Alignments.GetList
            ' With no alignments, alignment stationing is disabled and path stationing is forced
            ' on, overriding the restored choice.
            If AliLst.Count > 0 Then
                AliNam.Items.AddRange(AliLst.ToArray)
                AliNam.SelectedIndex = 0
                StaAli.Enabled = True
            Else
                AliNam.Enabled = False
                StaPth.Checked = True
                StaAli.Enabled = False
            End If

            Trans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' This mirrors HorInt_Validated: the top uses the interval as given and the bottom uses it
    ''' negated. With an interval of 10, RoundBy receives 10 for ElvMax and -10 for ElvMin.
    ''' </summary>
    Private Sub VerInt_Validated(sender As Object, e As EventArgs) Handles VerInt.Validated
        GrdTop.Text = RoundBy(ToDouble(ElvMax.Text), ToDouble(VerInt.Text)).ToString("0.00")
        GrdBot.Text = RoundBy(ToDouble(ElvMin.Text), -ToDouble(VerInt.Text)).ToString("0.00")
    End Sub
End Class
