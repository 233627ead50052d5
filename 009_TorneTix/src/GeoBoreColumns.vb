' Turns borehole records found in the drawing into strata column blocks and inserts them into
' model space. MainForm_Load restores saved settings, fills WrkDic and CorLst, and FieldsUpdate
' lists the data columns of the selected boreholes. CorAdd_Click copies the chosen names and
' fields into SeqGrd, which can also be saved to or loaded from a .ccs text file. Accept_Click
' then works in one transaction: it rebuilds one BORE_ block per grid row, storing a placement
' point in InsDic, and then inserts every block from InsDic. The dialog settings are written back
' when the form closes.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports Teigha.Runtime

Public Class GeoBoreColumns

    ''' <summary>
    ''' Set by CorAll_Click and CorNon_Click while they change many selections, so
    ''' CorLst_SelectedIndexChanged skips FieldsUpdate on each change and the field list is rebuilt
    ''' once at the end.
    ''' </summary>
    Dim IsInit As Boolean = False                 'Initialization Flag

    ''' <summary>
    ''' Used as the settings subkey in MainForm_Load and MainForm_FormClosing, and as the help topic
    ''' in ShoHlp_Click.
    ''' </summary>
    Dim ObjKey As String = "GeoBorCol"

    ''' <summary>
    ''' Stays Null until AliPik_Click gets a polyline; CorAdd_Click fills in a default offset only
    ''' while it is not valid.
    ''' </summary>
    Dim AliOid As ObjectId = ObjectId.Null        'Alignment Polyline Ent Id

    ''' <summary>
    ''' Filled once in MainForm_Load from CoresInDrawing; FieldsUpdate and Accept_Click look up
    ''' borehole names here, so a grid name missing from it raises KeyNotFoundException.
    ''' </summary>
    Dim WrkDic As Dictionary(Of String, ObjectId) 'Working Boreholes Dictionary

    ''' <summary>
    ''' Filled by the assembling pass of Accept_Click and read by its inserting pass; Add throws if
    ''' two grid rows produce the same block name.
    ''' </summary>
    Dim InsDic As New Dictionary(Of String, Point3d) 'Boreholes Insertion Dictionary

    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click

        ' The code treats the last grid row as the blank entry row, so at least two rows means at
        ' least one borehole, and the loops stop at RowCount - 2.
        If SeqGrd.RowCount > 1 Then

            ' Each text box is parsed once into its Tag, and the drawing code below does its
            ' arithmetic on these late-bound Tag values.
            CorWid.Tag = ToDouble(CorWid.Text)
            ElvSiz.Tag = ToDouble(ElvSiz.Text)
            LabMin.Tag = ToDouble(LabMin.Text)
            LblSiz.Tag = ToDouble(LblSiz.Text)
            SclFac.Tag = ToDouble(SclFac.Text)

            ' Starts at Double.MinValue so that the first section-mode row sets it; it only
            ' matters when InsBor is unchecked.
            Dim MaxElv As Double = Double.MinValue
            ' The column is centred on local X = 0, e.g. CorWid 10 gives MinCol -5 and MaxCol 5.
            Dim MinCol As Double = (0 - CorWid.Tag / 2)
            Dim MaxCol As Double = (0 + CorWid.Tag / 2)

            ' Each row of FilTbl is matched to a stratum by Code and gives that stratum's Fill,
            ' Scale, Angle, Color and Layer.
            Dim FilTbl As DataTable = StrataTableGet(GeoCstFil)

            ProgressInit(ActEdt, "Assembling: ", SeqGrd.RowCount)

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Opened here for the inserting pass later in this transaction; BlkTbl is used
                ' only to find existing BORE_ blocks.
                Dim MspRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Dim TblOid As ObjectId = ActDbs.BlockTableId
                Dim BlkTbl As BlockTable = TblOid.GetObject(OpenMode.ForWrite)

                For SeqRow As Integer = 0 To SeqGrd.RowCount - 2

                    ' The grid columns are the borehole name (the WrkDic key), the offset text and
                    ' a comma-separated list of field names.
                    Dim CorNam As String = SeqGrd.Item(0, SeqRow).Value
                    Dim CorOfs As String = SeqGrd.Item(1, SeqRow).Value
                    Dim FldStr As String = SeqGrd.Item(2, SeqRow).Value

                    Dim Fields As New List(Of String)
                    ' A blank field column leaves Fields empty, which turns off the strata labels
                    ' for this borehole.
                    If IsValid(FldStr) Then Fields.AddRange(FldStr.Split(CChar(",")))

                    Dim BorOid As ObjectId = WrkDic.Item(CorNam)
                    Dim BorRef As BlockReference = BorOid.GetObject(OpenMode.ForRead)

                    Dim BorHead As Dictionary(Of String, String) = GetBoreHead(WrkDic.Item(CorNam))
                    Dim BorData As DataTable = GetBoreData(WrkDic.Item(CorNam))

                    ' An inline MText font code that goes in front of the title and every label;
                    ' an empty LblFnt leaves the text style's font.
                    Dim LabSty = IIf(LblFnt.Text.Length > 0, "\f" & LblFnt.Text & ";", "")

                    Dim BlkNam As String = "BORE_" & CorNam

                    ' The Z of the borehole reference is the top elevation, and all Y values in
                    ' the block are elevations, e.g. Z 125.4 puts the column top at Y 125.4.
                    Dim InsOfs As Double = BorRef.Position.Z

                    Dim BlkOid As ObjectId = ObjectId.Null
                    Dim BlkRec As BlockTableRecord = Nothing

                    ' An existing block of this name is emptied and redrawn rather than recreated,
                    ' so reruns reuse the same definition.
                    If BlkTbl.Has(BlkNam) Then

                        BlkOid = BlkTbl.Item(BlkNam)
                        BlkRec = BlkOid.GetObject(OpenMode.ForWrite)

                        EmptyContents(BlkRec, Nothing)

                    Else

                        BlkOid = BlockAdd(ActDbs, BlkNam)
                        BlkRec = BlkOid.GetObject(OpenMode.ForWrite)

                    End If

                    ' The base point is the top centre of the column, so an insert placed at a
                    ' point shows the column top there.
                    BlkRec.Origin = New Point3d(0, InsOfs, 0)

                    ' The title sits 0.75 label heights above the top, anchored bottom-centre.
                    Dim TxtPnt As New Point3d(0, InsOfs + (LblSiz.Tag * 0.75), 0)
                    ' Relative height codes enlarge the name line and shrink the second paragraph,
                    ' which holds the top elevation to two decimals.
                    Dim TxtStr As String = LabSty & "\H2.0x;" & CorNam & "\P" &
                        "\H0.5x;" & InsOfs.ToString("F2")
                    ' BlkOid now holds the MText id; the block id is not needed again in this
                    ' iteration.
                    BlkOid = AddMtext(BlkRec, TxtPnt, 0, AttachmentPoint.BottomCenter, TxtStr)

                    Dim MrxTxt As MText = BlkOid.GetObject(OpenMode.ForWrite)
                    MrxTxt.TextHeight = LblSiz.Tag

                    ' Walks down the column; each stratum starts where the one above ended.
                    Dim HilDepth As Double = InsOfs

                    'Draw column

                    For Hole As Integer = 0 To BorData.Rows.Count - 1

                        ' Defaults used when no FilTbl row matches the code or a column is DBNull:
                        ' no fill, layer 0, scale 1, no rotation, color 7.
                        Dim PatFil As String = ""
                        Dim PatLay As String = "0"
                        Dim PatSca As Single = 1
                        Dim PatRot As Single = 0
                        Dim PatCol As Integer = 7

                        Dim HlCode As String = BorData.Rows(Hole).Item("Code")

                        ' The first FilTbl row whose Code matches wins; Exit For ignores later
                        ' duplicates.
                        For Each FilRow As DataRow In FilTbl.Rows

                            If CStr(FilRow.Item("Code")) = HlCode Then

                                PatFil = FilRow.Item("Fill")
                                If Not IsDBNull(FilRow.Item("Scale")) Then PatSca = FilRow.Item("Scale")
                                If Not IsDBNull(FilRow.Item("Angle")) AndAlso
                                    IsValid(FilRow.Item("Angle").ToString) Then PatRot = Deg2Rad(FilRow.Item("Angle"))
                                PatCol = String2Index(FilRow.Item("Color"))
                                If Not IsDBNull(FilRow.Item("Layer")) Then PatLay = FilRow.Item("Layer")

                                Exit For

                            End If

                        Next

                        ' Thickness in elevation units, read from each stratum row.
                        Dim SgmThk As Double = BorData.Rows(Hole).Item("Thick")

                        ' A stratum with no fill gets no hatch but still takes up depth, so the
                        ' column shows a gap there.
                        If IsValid(PatFil) Then

                            ' Rectangle from the current depth down by one thickness, e.g. top
                            ' 125, Thick 2.5, CorWid 10 gives corners (-5,125), (-5,122.5),
                            ' (5,122.5), (5,125).
                            Dim PntLst As New List(Of Point3d)
                            PntLst.Add(New Point3d(MinCol, HilDepth, 0))
                            PntLst.Add(New Point3d(MinCol, HilDepth - SgmThk, 0))
                            PntLst.Add(New Point3d(MaxCol, HilDepth - SgmThk, 0))
                            PntLst.Add(New Point3d(MaxCol, HilDepth, 0))
                            Dim HatEnt As Hatch = AddHatch(BlkRec, PntLst, PatFil, PatSca, PatRot, False, False)

                            HatEnt.LayerId = LayerAdd(ActDbs, PatLay, -1)
                            HatEnt.ColorIndex = PatCol

                        End If

                        ' Moves the start of the next stratum to this one's bottom.
                        HilDepth -= SgmThk

                    Next

                    ' A second pass walks the same thicknesses again to draw the divider lines and
                    ' labels; afterwards CorDep is the bottom elevation.
                    Dim CorDep As Double = InsOfs

                    ' Line across the column top, matching the first stratum's upper edge.
                    Dim MinPnt As New Point3d(MinCol, CorDep, 0)
                    Dim MaxPnt As New Point3d(MaxCol, CorDep, 0)
                    Dim MinBar As ObjectId = AddLine(BlkRec, MinPnt, MaxPnt)
                    Dim MinLin As Line = MinBar.GetObject(OpenMode.ForWrite)

                    For Hole As Integer = 0 To BorData.Rows.Count - 1

                        Dim SgmThk As Double = BorData.Rows(Hole).Item("Thick")
                        CorDep -= SgmThk

                        ' Only strata at least LabMin thick are labelled, e.g. with LabMin 1.0 a
                        ' 0.8 layer gets no label but still gets its divider line.
                        If SgmThk >= LabMin.Tag AndAlso Fields.Count > 0 Then

                            Dim MtxStr As String = ""

                            ' The values are joined with two spaces in the order of Fields, which
                            ' is the FldLst order saved when the row was added.
                            For Each Field As String In Fields

                                MtxStr &= IIf(MtxStr.Length > 0, "  ", "") &
                                    BorData.Rows(Hole).Item(Field)

                            Next

                            ' Labels start 1.5 label heights right of the column, anchored
                            ' MiddleLeft at the layer's vertical middle.
                            Dim MtxOfs = MaxCol + (LblSiz.Tag * 1.5)
                            Dim MtxPnt As New Point3d(MtxOfs, CorDep + (SgmThk / 2), 0)
                            Dim MtxOid As ObjectId = AddMtext(BlkRec, MtxPnt, 0, AttachmentPoint.MiddleLeft,
                                LabSty & MtxStr)

                            Dim LabTxt As MText = MtxOid.GetObject(OpenMode.ForWrite)
                            LabTxt.TextHeight = LblSiz.Tag

                        End If

                        ' Divider at each stratum's bottom, drawn whether or not the stratum was
                        ' labelled.
                        Dim RowPnt As New Point3d(MinCol, CorDep, 0)
                        Dim IntPnt As New Point3d(MaxCol, CorDep, 0)
                        Dim RowBar As ObjectId = AddLine(BlkRec, RowPnt, IntPnt)
                        Dim RowLin As Line = RowBar.GetObject(OpenMode.ForWrite)

                    Next

                    ' Both side edges run from the top elevation to the bottom that the divider
                    ' loop reached.
                    Dim LeaPnt As New Point3d(MinCol, InsOfs, 0)
                    Dim CorPnt As New Point3d(MinCol, CorDep, 0)
                    Dim LinOid As ObjectId = AddLine(BlkRec, LeaPnt, CorPnt)
                    Dim LinEnt As Line = LinOid.GetObject(OpenMode.ForWrite)

                    LeaPnt = New Point3d(MaxCol, InsOfs, 0)
                    CorPnt = New Point3d(MaxCol, CorDep, 0)
                    LinOid = AddLine(BlkRec, LeaPnt, CorPnt)
                    LinEnt = LinOid.GetObject(OpenMode.ForWrite)

                    If ElvBar.Checked Then

                        ElvInt.Tag = ToDouble(ElvInt.Text)

                        ' From the column leftward: the axis at 2 label heights, tick lines from 2
                        ' to 3, and right-aligned numbers ending at 3.5.
                        Dim ElvLft As Double = (MinCol - (LblSiz.Tag * 3.5))
                        Dim ElvMin As Double = (MinCol - (LblSiz.Tag * 3))
                        Dim ElvMax As Double = (MinCol - (LblSiz.Tag * 2))
                        ' RoundBy gets the interval as positive at the top and negative at the
                        ' bottom; the range between them sets the extent of the axis and the
                        ' ticks.
                        Dim ElvBeg As Double = RoundBy(InsOfs, (0 + ElvInt.Tag))
                        Dim ElvEnd As Double = RoundBy(CorDep, (0 - ElvInt.Tag))

                        AddLine(BlkRec, ElvMax, ElvBeg, ElvMax, ElvEnd)

                        ' Ticks run upward from ElvEnd to ElvBeg in steps of ElvInt, each labelled
                        ' with its elevation to no decimals at ElvSiz height.
                        For ElvCur As Double = ElvEnd To ElvBeg Step ElvInt.Tag
                            AddLine(BlkRec, ElvMin, ElvCur, ElvMax, ElvCur)
                            Dim ElvPos As New Point3d(ElvLft, ElvCur, 0)
                            Dim ElvOid As ObjectId = AddMtext(BlkRec, ElvPos, 0.0, AttachmentPoint.MiddleRight,
                                ElvCur.ToString("F0"))
                            Dim ElvTxt As MText = ElvOid.GetObject(OpenMode.ForWrite)
                            ElvTxt.TextHeight = ElvSiz.Tag
                        Next

                    End If

                    ' Borehole mode keeps the reference's own position. Section mode stores the
                    ' grid offset as X and the top elevation as Y, and records the highest top for
                    ' alignment.
                    If InsBor.Checked Then
                        InsDic.Add(BlkNam, BorRef.Position)
                    Else
                        InsDic.Add(BlkNam, New Point3d(ToDouble(CorOfs), InsOfs, 0))
                        MaxElv = Math.Max(MaxElv, InsOfs)
                    End If

                    ProgressBump(ActEdt)

                Next

                ProgressStop(ActEdt)

                ' Read before the loop because the local InsHor and InsVer Doubles declared inside
                ' it hide the text boxes of the same names.
                Dim InsPnt As New Point3d(ToDouble(InsHor.Text), ToDouble(InsVer.Text), 0)

                ProgressInit(ActEdt, "Inserting: ", SeqGrd.RowCount)

                For Each KeyVal As KeyValuePair(Of String, Point3d) In InsDic

                    Dim BlkNam As String = KeyVal.Key
                    Dim BlkLoc As Point3d = KeyVal.Value

                    Dim InsHor As Double
                    Dim InsVer As Double

                    ' In section mode X is spread by offset × SclFac, and each top drops below
                    ' InsPnt.Y by its height under MaxElv × SclFac. So the highest column meets
                    ' InsPnt.Y, e.g. InsPnt (1000,500), SclFac 10, offset 50, top 120, MaxElv 125
                    ' gives (1500,450).
                    If Not InsBor.Checked Then
                        InsHor = (InsPnt.X + (BlkLoc.X * SclFac.Tag))
                        InsVer = (InsPnt.Y - ((MaxElv - BlkLoc.Y) * SclFac.Tag))
                    Else
                        ' In borehole mode InsPnt acts as the X/Y shift that the form's labels
                        ' show, added to each borehole's own position.
                        InsHor = (BlkLoc.X + InsPnt.X)
                        InsVer = (BlkLoc.Y + InsPnt.Y)
                    End If

                    Dim InsPos As Point3d = New Point3d(InsHor, InsVer, 0)

                    Dim BkRec As BlockTableRecord = BlockRecByName(ActDbs, BlkNam, OpenMode.ForRead)
                    ' SclFac is passed as the insert scale, matching the spacing factor used for
                    ' the position above.
                    Dim InsRef As BlockReference = AddInsert(MspRec, BkRec, InsPos, SclFac.Tag, 0, Nothing)

                    ' Every insert goes to the LayNam layer, which LayerAdd is asked to provide.
                    InsRef.LayerId = LayerAdd(ActDbs, LayNam.Text, -1)

                    ProgressBump(ActEdt)

                Next

                ProgressStop(ActEdt)

                ' One commit covers all block edits and inserts; an exception before this point
                ' leaves the transaction uncommitted.
                Trans.Commit()

            End Using

            ' Closes the form only after a commit; the empty-grid branch keeps it open.
            Close()

        Else

            'Nothing to do ...

            MsgBox("Nothing to Do!", MsgBoxStyle.Exclamation, Text)

        End If

    End Sub

    Private Sub AliPik_Click(sender As System.Object, e As System.EventArgs) Handles AliPik.Click

        ' The form is hidden so the user can pick in the drawing, and shown again afterwards.
        FormHide(ActEdt, Me, False)

        Dim EntOpt As New PromptEntityOptions("" & vbLf & "DS> Alignment Polyline:")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Only Polyline entities pass, with exact class matching; other picks get the reject
        ' message.
        EntOpt.AddAllowedClass(GetType(Polyline), True)
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        ' A cancelled pick keeps the earlier AliOid.
        If EntRes.Status = PromptStatus.OK Then AliOid = EntRes.ObjectId

        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub CorAdd_Click(sender As System.Object, e As System.EventArgs) Handles CorAdd.Click

        ' Each selected borehole becomes one grid row unless a row already has that name.
        If CorLst.SelectedItems.Count > 0 Then

            For Each CorNam As String In CorLst.SelectedItems

                Dim CorFnd As Boolean = False

                For SeqRow As Integer = 0 To SeqGrd.RowCount - 2
                    If SeqGrd.Item(0, SeqRow).Value = CorNam Then
                        CorFnd = True
                        Exit For
                    End If
                Next

                If Not CorFnd Then

                    ' Builds the comma-separated field list in FldLst's current order, which later
                    ' sets the label order in Accept_Click.
                    Dim FldStr As String = ""
                    For Each FldNam As String In FldLst.SelectedItems
                        FldStr &= IIf(FldStr.Length > 0, ",", "") & FldNam
                    Next

                    Dim DefStr As String = ""
                    ' Spaces offsets by row count, e.g. DefOfs 50 with two rows already present
                    ' (RowCount 3) gives "100.00".
                    If Not AliOid.IsValid Then DefStr = Format((SeqGrd.RowCount - 1) * ToDouble(DefOfs.Text), "0.00")

                    SeqGrd.Rows.Add(CorNam, DefStr, FldStr)

                End If

            Next

        End If

    End Sub

    Private Sub CorAll_Click(sender As System.Object, e As System.EventArgs) Handles CorAll.Click

        ' Guarding with IsInit means the loop causes no FieldsUpdate calls, and the explicit call
        ' below rebuilds the list once.
        IsInit = True

        For Row As Integer = 0 To CorLst.Items.Count - 1
            CorLst.SetSelected(Row, True)
        Next

        FieldsUpdate()

        IsInit = False

    End Sub

    Private Sub CorLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles CorLst.SelectedIndexChanged

        ' Rebuilds the field list after user selection changes, but not during the bulk changes
        ' made by CorAll_Click and CorNon_Click.
        If Not IsInit Then FieldsUpdate()

    End Sub


    Private Sub CorNon_Click(sender As System.Object, e As System.EventArgs) Handles CorNon.Click

        IsInit = True

        For Row As Integer = 0 To CorLst.Items.Count - 1
            CorLst.SetSelected(Row, False)
        Next

        FieldsUpdate()

        IsInit = False

    End Sub

    Private Sub CorSel_Click(sender As System.Object, e As System.EventArgs) Handles CorSel.Click

        FormHide(ActEdt, Me, False)

        Dim ValLst As New List(Of TypedValue)

        EchoString(ActEdt, "DS> Select Boreholes Process ...", True)

        ' Only block inserts carrying extended data for the GeoDatNam application can be selected.
        ValLst.Add(New TypedValue(DxfCode.Start, "INSERT"))
        ValLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, GeoDatNam))

        Dim FilTer As New SelectionFilter(ValLst.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(FilTer)

        If SelRes.Status = PromptStatus.OK Then

            Dim BlkLst As New List(Of ObjectId)(SelRes.Value.GetObjectIds)

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each BlkOid As ObjectId In BlkLst

                    Dim BlkRef As BlockReference = BlkOid.GetObject(OpenMode.ForRead)
                    ' The second xdata item holds a text whose part after the last ¦ is
                    ' upper-cased and matched against CorLst names.
                    Dim XData As TypedValue = BlkRef.GetXDataForApplication(GeoDatNam).AsArray(1)

                    Dim RecKey As String = SplitLast(XData.Value.ToString, "¦")

                    For Idx As Integer = 0 To CorLst.Items.Count - 1
                        ' Matches are added to the current selection; nothing is deselected, and
                        ' each change runs FieldsUpdate.
                        If CorLst.Items(Idx) = RecKey.ToUpper Then CorLst.SetSelected(Idx, True)
                    Next

                Next

                Trans.Commit()

            End Using

        End If

        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click

        Close()


    End Sub

    Private Sub FieldsUpdate()

        ' Clearing here throws away any order set with FldUpp_Click or FldDnn_Click.
        FldLst.Items.Clear()

        Dim SelFie As New List(Of String)

        ' Collects the union of column names across all selected boreholes, each name once, then
        ' sorts it alphabetically.
        For Each CorNam As String In CorLst.SelectedItems

            Dim BorDat As DataTable = GetBoreData(WrkDic.Item(CorNam))

            For Each FieCol As DataColumn In BorDat.Columns

                If Not SelFie.Contains(FieCol.ColumnName) Then
                    SelFie.Add(FieCol.ColumnName)
                End If

            Next

        Next

        SelFie.Sort()

        FldLst.Items.AddRange(SelFie.ToArray)

    End Sub

    Private Sub FldAll_Click(sender As System.Object, e As System.EventArgs) Handles FldAll.Click

        For Row As Integer = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(Row, True)
        Next

    End Sub

    Private Sub FldDnn_Click(sender As System.Object, e As System.EventArgs) Handles FldDnn.Click

        ' Move down, e.g. [A,B,C] with A selected: inserting B at 0 gives [B,A,B,C] as the
        ' selection shifts to A, and removing index 2 leaves [B,A,C].
        If FldLst.SelectedIndex >= 0 AndAlso FldLst.SelectedIndex < FldLst.Items.Count - 1 Then
            FldLst.Items.Insert(FldLst.SelectedIndex, FldLst.Items.Item(FldLst.SelectedIndex + 1))
            FldLst.Items.RemoveAt(FldLst.SelectedIndex + 1)
        End If

    End Sub

    Private Sub FldNon_Click(sender As System.Object, e As System.EventArgs) Handles FldNon.Click

        For Row As Integer = 0 To FldLst.Items.Count - 1
            FldLst.SetSelected(Row, False)
        Next

    End Sub

    Private Sub FldUpp_Click(sender As System.Object, e As System.EventArgs) Handles FldUpp.Click

        ' Move up, e.g. [A,B,C] with B selected: inserting A at 2 gives [A,B,A,C], and removing
        ' index 0 leaves [B,A,C] with B still selected.
        If FldLst.SelectedIndex > 0 Then
            FldLst.Items.Insert(FldLst.SelectedIndex + 1, FldLst.Items.Item(FldLst.SelectedIndex - 1))
            FldLst.Items.RemoveAt(FldLst.SelectedIndex - 1)
        End If

    End Sub

    Private Sub InsCor_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles InsBor.CheckedChanged

        ' Borehole mode places columns at their own positions, so the alignment pick, point pick
        ' and hole offsets are turned off, and the two boxes are relabelled as X/Y offsets.
        AliPik.Enabled = Not InsBor.Checked
        InsPik.Enabled = Not InsBor.Checked
        HolOfs.Visible = Not InsBor.Checked

        If Not InsBor.Checked Then
            InsLb1.Text = "Insertion N:"
            InsLb2.Text = "E:"
        Else
            InsLb1.Text = "Offset Y:"
            InsLb2.Text = "X:"
        End If

    End Sub

    Private Sub InsPik_Click(sender As System.Object, e As System.EventArgs) Handles InsPik.Click

        Dim InsOpt As New PromptPointOptions(vbCrLf & "DS> Pick Initial Point (Upper Left Corner):")
        Dim InsRes As PromptPointResult = ActEdt.GetPoint(InsOpt)

        If InsRes.Status = PromptStatus.OK Then

            ' Fills the text boxes that Accept_Click reads for InsPnt, at three decimals.
            InsHor.Text = Format(InsRes.Value.X, "F3")
            InsVer.Text = Format(InsRes.Value.Y, "F3")

        End If

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' The raw text of each setting is stored, not the parsed Tag values.
        RegPutValue("MapWorks", ObjKey, "InsBor", InsBor.Checked)
        RegPutValue("MapWorks", ObjKey, "CorWid", CorWid.Text)
        RegPutValue("MapWorks", ObjKey, "DefOfs", DefOfs.Text)
        RegPutValue("MapWorks", ObjKey, "ElvBar", ElvBar.Checked)
        RegPutValue("MapWorks", ObjKey, "ElvInt", ElvInt.Text)
        RegPutValue("MapWorks", ObjKey, "ElvSiz", ElvSiz.Text)
        RegPutValue("MapWorks", ObjKey, "LabMin", LabMin.Text)
        RegPutValue("MapWorks", ObjKey, "LblSiz", LblSiz.Text)
        RegPutValue("MapWorks", ObjKey, "LayNam", LayNam.Text)
        RegPutValue("MapWorks", ObjKey, "LblFnt", LblFnt.Text)
        RegPutValue("MapWorks", ObjKey, "SclFac", SclFac.Text)

    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If DarkTheme(ActEdt) Then SetDark(Me)

        If Not Debugger.IsAttached Then

            Text = "MapWorks " & Me.Text

        End If

        ' Each setting is read back with a default for first use; the layer defaults to the
        ' current layer from CLAYER.
        InsBor.Checked = RegGetValue("MapWorks", ObjKey, "InsBor", False)
        CorWid.Text = RegGetValue("MapWorks", ObjKey, "CorWid", "10.0")
        DefOfs.Text = RegGetValue("MapWorks", ObjKey, "DefOfs", "50.0")
        ElvBar.Checked = RegGetValue("MapWorks", ObjKey, "ElvBar", True)
        ElvInt.Text = RegGetValue("MapWorks", ObjKey, "ElvInt", "10.0")
        ElvSiz.Text = RegGetValue("MapWorks", ObjKey, "ElvSiz", "1.00")
        LabMin.Text = RegGetValue("MapWorks", ObjKey, "LabMin", "1.00")
        LblSiz.Text = RegGetValue("MapWorks", ObjKey, "LblSiz", "0.80")
        LayNam.Text = RegGetValue("MapWorks", ObjKey, "LayNam", Bricscad.ApplicationServices.Application.GetSystemVariable("CLAYER"))
        LblFnt.Text = RegGetValue("MapWorks", ObjKey, "LblFnt", "")
        SclFac.Text = RegGetValue("MapWorks", ObjKey, "SclFac", "10.0")

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' The open transaction covers reading the layer list and the borehole references.
            LayNam.Items.AddRange(LayerList(ActDbs, False).ToArray)

            WrkDic = CoresInDrawing()

            If WrkDic.Count > 0 Then

                For Each KeyVal As KeyValuePair(Of String, ObjectId) In WrkDic
                    CorLst.Items.Add(KeyVal.Key)
                Next

                ' Sorting is switched on only while loading so the initial list is alphabetical,
                ' and CorAll_Click then selects every name and builds the field list.
                CorLst.Sorted = True
                CorAll_Click(Nothing, Nothing)

            End If

            Trans.Commit()

        End Using

        ' With sorting off, later list changes keep their positions.
        CorLst.Sorted = False

    End Sub


    ''' <summary>
    ''' A drawing without boreholes shows a warning and disables Accept, so Accept_Click never runs
    ''' on an empty WrkDic.
    ''' </summary>
    Private Sub MainForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        'Check if Initiated

        If WrkDic.Count = 0 Then

            MsgBox("No Boreholes Defined in Drawing", MsgBoxStyle.Exclamation, Me.Text)

            Accept.Enabled = False

        End If

    End Sub

    Private Sub RowDel_Click(sender As System.Object, e As System.EventArgs) Handles RowDel.Click

        RowDelete(SeqGrd)

    End Sub

    Private Sub RowUp_Click(sender As System.Object, e As System.EventArgs) Handles RowUp.Click

        MoveRowsUp(SeqGrd)

    End Sub

    Private Sub RowDown_Click(sender As System.Object, e As System.EventArgs) Handles RowDown.Click

        MoveRowsDown(SeqGrd)

    End Sub

    Private Sub SeqNew_Click(sender As System.Object, e As System.EventArgs) Handles SeqNew.Click

        SeqGrd.Rows.Clear()

    End Sub

    Private Sub SeqLod_Click(sender As System.Object, e As System.EventArgs) Handles SeqLod.Click

        Using IptFlg As New OpenFileDialog
            IptFlg.Filter = "Core Column Sequence (*.ccs)|*.ccs"
            IptFlg.InitialDirectory = DwgPath(ActEdt)
            IptFlg.Title = "Load Data File"

            If IptFlg.ShowDialog = DialogResult.OK Then

                Using IptStr As New IO.StreamReader(IptFlg.FileName, System.Text.Encoding.Default)

                    ' The file layout is a header line, which is ignored, then a row count, then
                    ' one line per row with three fields split on ¦; a line with fewer than three
                    ' fields throws.
                    Dim HdrLin As String = IptStr.ReadLine
                    Dim RecCnt As Integer = CInt(IptStr.ReadLine)

                    SeqGrd.Rows.Clear()
                    ' Pre-creates RecCnt rows ahead of the blank entry row, and the loop then
                    ' fills them by index.
                    SeqGrd.Rows.Add(RecCnt)

                    For RowPos As Int16 = 0 To RecCnt - 1

                        Dim RowData As String() = IptStr.ReadLine.Split(CChar(ChrW(&HA6)))

                        For ColPos As Int16 = 0 To 2
                            SeqGrd.Item(ColPos, RowPos).Value = RowData(ColPos)
                        Next

                    Next

                    IptStr.Close()

                End Using

            End If
        End Using

    End Sub

    Private Sub SeqSav_Click(sender As System.Object, e As System.EventArgs) Handles SeqSav.Click

        Dim ExpFlg As New SaveFileDialog
        ExpFlg.Filter = "Core Column Sequence (*.ccs)|*.ccs"
        ExpFlg.Title = "Create Data File"

        If ExpFlg.ShowDialog = DialogResult.OK Then

            Using ExpStr As New IO.StreamWriter(ExpFlg.FileName, False, System.Text.Encoding.Default)

                ' Writes the layout that SeqLod_Click reads; the count excludes the blank entry
                ' row.
                ExpStr.WriteLine("Core Column Sequence 3.0")
                ExpStr.WriteLine(SeqGrd.RowCount - 1)

                For RowPos As Int16 = 0 To SeqGrd.RowCount - 2

                    ' Fields are joined with ¦ and written as they are, so a value that contains ¦
                    ' would break the row apart on loading.
                    ExpStr.WriteLine(String.Format("{0}" & ChrW(&HA6) & "{1}" & ChrW(&HA6) & "{2}",
                        SeqGrd.Item(0, RowPos).Value, SeqGrd.Item(1, RowPos).Value, SeqGrd.Item(2, RowPos).Value))

                Next

                ExpStr.Close()

            End Using

        End If

    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub


    Private Sub SrtAsc_Click(sender As System.Object, e As System.EventArgs) Handles SrtAsc.Click

        ' Sorts the sequence grid ascending by borehole name (column 0).
        Sort(SeqGrd, 0, "A")

    End Sub

    Private Sub TbrExl_Click(sender As System.Object, e As System.EventArgs) Handles TbrExl.Click

        SendToExcel(SeqGrd, False)

    End Sub

    Private Sub TbrPrt_Click(sender As System.Object, e As System.EventArgs) Handles TbrPrt.Click

        SendToBrowser(SeqGrd)

    End Sub

    Private Sub TbrTbl_Click(sender As System.Object, e As System.EventArgs) Handles TbrTbl.Click

        SendToTable(SeqGrd)

    End Sub

    Private Sub TbrWrd_Click(sender As System.Object, e As System.EventArgs) Handles TbrWrd.Click

        SendToWord(SeqGrd, False)

    End Sub

End Class
