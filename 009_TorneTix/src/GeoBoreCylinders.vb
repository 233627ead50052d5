' Borehole Cylinders

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Imports Bricscad.ApplicationServices
Imports Bricscad.Windows
Imports Bricscad.EditorInput

Public Class GeoBoreCylinders

    ''' <summary>
    ''' Serves as the registry section for this form's saved settings in FormClosing and
    ''' MainForm_Load, and as the help topic key in ShoHlp_Click.
    ''' </summary>
    Private ObjKey As String = "GeoBorCyl"
    ''' <summary>
    ''' Maps each borehole name shown in CorLst to the ObjectId of its block reference.
    ''' MainForm_Load fills it, and Accept_Click uses the selected list text as the lookup key.
    ''' </summary>
    Private WrkDic As System.Collections.Generic.Dictionary(Of String, ObjectId)

    ''' <summary>
    ''' For each selected borehole, reads its strata rows and stacks one shape per stratum downward
    ''' from the block's insertion elevation. A shape is either a circle with thickness or a 3D
    ''' solid cylinder, and each is styled from the code table. Each borehole's shapes form one
    ''' anonymous group, and all boreholes share a single transaction.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click

        If CorLst.SelectedItems.Count <= 0 Then
            MsgBox("Nothing to Do!", vbExclamation, Me.Text) : Exit Sub
        End If

        ' Passback
        DrwRad.Tag = ToDouble(DrwRad.Text)
        Dim CodTbl As DataTable = StrataTableGet(GeoCstFil)

        ProgressInit(ActEdt, "Processing: ", CorLst.SelectedItems.Count)

        Using BrsTrn = ActDbs.TransactionManager.StartTransaction

            Dim MSR As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            ' Walks every item and tests GetSelected, so CorIdx stays the true list index used to
            ' fetch the name.
            For CorIdx As Integer = 0 To CorLst.Items.Count - 1
                If CorLst.GetSelected(CorIdx) Then

                    Dim BorLst As New List(Of ObjectId)
                    Dim CorNam As String = CStr(CorLst.Items.Item((CorIdx)))
                    Dim BorBlk As ObjectId = WrkDic.Item(CorNam)

                    EchoString(ActEdt, "DS> Processing Borehole [" & CorNam & "]" & StrDup(10, " "), False)

                    ' Get Header
                    Dim BorHnd As BlockReference = CType(BorBlk.GetObject(OpenMode.ForRead), BlockReference)
                    Dim BorRbf As ResultBuffer = BorHnd.GetXDataForApplication(GeoDatNam)
                    Dim XInfo As Dictionary(Of String, String) = GetBoreHead(WrkDic.Item(CorNam))

                    ' Get Core
                    Dim ChnCor As DataTable = GetBoreData(WrkDic.Item(CorNam))

                    ' Running top of the current stratum; it starts at the insertion Z and drops
                    ' by each thickness. For example, Z=100 with thicknesses 2 then 3 gives strata
                    ' spanning 98–100 and 95–98.
                    Dim Zbot As Double = BorHnd.Position.Z

                    For ChnIdx As Integer = 0 To ChnCor.Rows.Count - 1

                        Dim BrkCod As String = CStr(ChnCor.Rows(ChnIdx)("Code"))
                        Dim BrkThk As Double = ToDouble(CStr(ChnCor.Rows(ChnIdx)("Thick")))

                        Dim SldHnd As Entity = Nothing
                        ' Centres the circle at the stratum's bottom elevation, Zbot minus its
                        ' thickness, and sets Thickness to the stratum thickness so the extrusion
                        ' spans that stratum.
                        If DrwCir.Checked Then

                            Dim CylPnt As New Point3d(BorHnd.Position.X, BorHnd.Position.Y, Zbot - BrkThk)
                            Dim SldCrc As Circle = SupExtBlockRec.AddCircle(MSR, BorHnd.Position, CDbl(DrwRad.Tag))
                            SldCrc.Center = New Point3d(BorHnd.Position.X, BorHnd.Position.Y, Zbot - BrkThk)
                            SldCrc.Thickness = BrkThk
                            SldHnd = SldCrc

                        ElseIf DrwSol.Checked Then

                            ' Draw Solid
                            Dim SldCyl As Solid3d = New Solid3d
                            ' CreateFrustum builds a cylinder centred on the origin, so the solid
                            ' is moved to the stratum's mid-height. With Zbot=100 and thickness 4,
                            ' the centre is at 98 and the solid spans 96–100.
                            Dim CylPnt As New Point3d(BorHnd.Position.X, BorHnd.Position.Y, Zbot - BrkThk * 0.5)
                            SldCyl.RecordHistory = False
                            SldCyl.CreateFrustum(BrkThk, CDbl(DrwRad.Tag), CDbl(DrwRad.Tag), CDbl(DrwRad.Tag))
                            MSR.AppendEntity(SldCyl)
                            BrsTrn.AddNewlyCreatedDBObject(SldCyl, True)
                            ' The displacement is applied after the solid is appended and
                            ' registered with the transaction, moving it from the origin to
                            ' CylPnt.
                            SldCyl.TransformBy(Matrix3d.Displacement(CylPnt - Point3d.Origin))
                            SldHnd = SldCyl

                        End If

                        ' Set Layer and Color from Codes Table
                        For CodIdx As Integer = 0 To CodTbl.Rows.Count - 1

                            ' Find Code
                            If CStr(CodTbl.Rows(CodIdx)("Code")) = BrkCod Then

                                ' Set Data
                                SldHnd.LayerId = LayerAdd(ActDbs, DrwLay.Text, -1)

                                If Not IsDBNull(CodTbl.Rows(CodIdx)("Color")) Then
                                    SldHnd.ColorIndex = SupExtColorAcd.String2Index(CStr(CodTbl.Rows(CodIdx)("Color")))
                                End If
                                If Not IsDBNull(CodTbl.Rows(CodIdx)("Layer")) Then
                                    SldHnd.LayerId = LayerAdd(ActDbs, CStr(CodTbl.Rows(CodIdx)("Layer")), -1)

                                End If
                                Exit For

                            End If

                        Next

                        ' Record
                        BorLst.Add(SldHnd.ObjectId)

                        ' Next Iteration
                        Zbot -= BrkThk

                    Next

                    ' Declare Group
                    GroupAddAnon(CorNam).AddObjectIds(BorLst.ToArray)

                    ProgressBump(ActEdt())

                End If

            Next

            ' Commits once, after every selected borehole is drawn, so all shapes and groups are
            ' saved together.
            BrsTrn.Commit()

        End Using

        EchoString(ActEdt(), "DS> Processing Boreholes ... Done." & StrDup(10, " "), True)

        ProgressStop(ActEdt())
        Me.Close()

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click

        ' Close
        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs whenever the form closes, including after Accept and Cancel. It writes the four drawing
    ''' options to the registry so MainForm_Load can restore them.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Passback
        RegPutValue("MapWorks", ObjKey, "DrwCir", DrwCir.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwSol", DrwSol.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        RegPutValue("MapWorks", ObjKey, "DrwRad", DrwRad.Text)

    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Settings
        DrwCir.Checked = RegGetValue("MapWorks", ObjKey, "DrwCir", True)
        DrwSol.Checked = RegGetValue("MapWorks", ObjKey, "DrwSol", False)
        DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "Cylinders")
        DrwRad.Text = RegGetValue("MapWorks", ObjKey, "DrwRad", "25.0")

        ' Find Corehole Blocks in Drawing
        Using BrsTrn = ActDbs.TransactionManager.StartTransaction

            ' Collects the borehole blocks inside an open transaction. Sorting is switched on
            ' after adding, so the list shows names alphabetically.
            WrkDic = GeoBoreSupport.CoresInDrawing()
            If WrkDic.Count > 0 Then
                For Each Keyval In WrkDic
                    CorLst.Items.Add(Keyval.Key)
                Next
                CorLst.Sorted = True
            End If

            BrsTrn.Commit()

        End Using

        ' Starts with every borehole selected.
        SelAll_Click(Nothing, Nothing)

    End Sub

    Private Sub SelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelAll.Click

        For WrkIdx As Integer = 0 To CorLst.Items.Count - 1
            CorLst.SetSelected(WrkIdx, True)
        Next
    End Sub

    Private Sub SelNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelNon.Click

        For WrkIdx As Integer = 0 To (CorLst.Items.Count - 1)
            CorLst.SetSelected(WrkIdx, False)
        Next

    End Sub

    ''' <summary>
    ''' Hides the form so the user can pick boreholes in the drawing. It then selects each list item
    ''' whose name matches a picked block, adding to the current selection without clearing it.
    ''' </summary>
    Private Sub SelDwg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelDwg.Click

        FormHide(ActEdt(), Me, False)

        ' Select Bulk Entities
        Dim ValSet As New List(Of TypedValue)

        EchoString(ActEdt(), "DS> Select Boreholes Process ...", True)

        ' The filter admits only block inserts that carry XData registered under GeoDatNam.
        ValSet.Add(New TypedValue(DxfCode.Start, "INSERT"))
        ValSet.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, GeoDatNam))
        Dim SelFlt As SelectionFilter = New SelectionFilter(ValSet.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)

        If SelRes.Status = PromptStatus.OK Then

            ' Bulk Selections
            Dim SelOls() As ObjectId = SelRes.Value.GetObjectIds
            Dim AllIds As List(Of ObjectId) = New List(Of ObjectId)(SelOls)

            ' Process Selected
            Using BrsTrn = ActDbs.TransactionManager.StartTransaction()

                For Each CorIds As ObjectId In AllIds

                    Dim BlkRef As BlockReference = CType(CorIds.GetObject(OpenMode.ForRead), BlockReference)
                    ' Takes the second XData value, after the application name, and keeps the text
                    ' after its last "¦" as the borehole name.
                    Dim LndNam As String = SplitLast(BlkRef.GetXDataForApplication(GeoDatNam).AsArray(1).Value.ToString, "¦")

                    For CorIdx As Integer = 0 To CorLst.Items.Count - 1

                        ' A list item is selected only when it equals the upper-cased name taken
                        ' from the XData.
                        If CorLst.Items.Item(CorIdx) = LndNam.ToUpper Then
                            CorLst.SetSelected(CorIdx, True)
                        End If
                    Next

                Next

                BrsTrn.Commit()

            End Using

        End If

        ' Shows the form again whether or not the selection prompt succeeded.
        FormShow(ActEdt(), Me, False)

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click

        ' Opens help using ObjKey as the topic key.
        ShowHelp(ActEdt, ObjKey)

    End Sub

End Class
