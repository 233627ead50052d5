Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Samples a surface along the sample lines of an alignment's series: each sample line gives a
''' 3D polyline on the ground (Surfaces.Samples), tagged as a section source of that series.
''' </summary>
Public Class SecSampleSurface

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SecSmpSur"
    Dim IsInit As Boolean = True

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(AliLst.Text) = False OrElse SupExtStrings.IsValid(SerLst.Text) = False Then
            MsgBox("No Alignment or Series Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If SupExtStrings.IsValid(SurNam.Text) = False Then
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim SecCnt As Integer = SampleAll()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Sections Sampled: " & SecCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Sampling"

    ''' <summary>
    ''' One 3D polyline per sample line: its left, centre and right points and every crossing of
    ''' a surface edge between them, at the surface elevation. Returns how many were drawn.
    ''' </summary>
    Private Function SampleAll() As Integer
        ' A sample line off the surface gets no elevations (-32767), so it is skipped.
        Return SampleSeries(AliLst.Text, SerLst.Text, DrwLay.Text, Function(SmpPts) Surfaces.Samples(SurNam.Text, SmpPts).FindAll(Function(GndPnt) GndPnt.Z > -32767))
    End Function

    ''' <summary>
    ''' One 3D polyline per sample line of the alignment's series, through the points SecPts gives
    ''' for the sample line's points (fewer than two: none), on the layer and tagged as a section
    ''' source of the series. Returns how many were drawn.
    ''' </summary>
    Friend Shared Function SampleSeries(AliNam As String, SerNam As String, LayNam As String, SecPts As Func(Of List(Of Point3d), List(Of Point3d))) As Integer

        Dim SecCnt As Integer = 0

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Dim AliInf As Alignments.AlignInfo = Alignments.GetInfo(AliNam)
            If AliInf.HorOid.IsValid Then

                Dim SmpDic As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(AliInf.HorOid, SerNam, False)
                Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                Dim LayOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, LayNam, -1)
                SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, "DSMW_SECSRC")

                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Sampling: ", SmpDic.Count)
                For Each SmpKvp As KeyValuePair(Of Double, ObjectId) In SmpDic
                    Dim PolPts As List(Of Point3d) = SecPts(ComSections.GetSamplePoints(SmpKvp.Value, False))
                    If PolPts.Count > 1 Then
                        Dim SecPol As Polyline3d = SupExtBlockRec.Add3dPolyline(MdlSpc, PolPts)
                        SecPol.LayerId = LayOid
                        ComSections.SetSectionInfo(SecPol, New ComSections.SectionInfo With {.AliOid = AliInf.HorOid, .SerNam = SerNam})
                        SecCnt += 1
                    End If
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

            End If

            ActTrn.Commit()

        End Using

        Return SecCnt

    End Function

    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SerLst.Items.Clear()
            SerLst.Items.AddRange(ComSections.GetSeriesNames(Alignments.GetInfo(AliLst.Text).HorOid).ToArray)
            If SerLst.Items.Count > 0 Then SerLst.SelectedIndex = 0
            ActTrn.Commit()
        End Using
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "SECSURFACE")

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            AliLst.Items.AddRange(Alignments.GetList.ToArray)
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            If SurNam.Items.Count > 0 Then SurNam.SelectedIndex = 0
            ActTrn.Commit()
        End Using

        IsInit = False
        If AliLst.Items.Count > 0 Then AliLst.SelectedIndex = 0

    End Sub

#End Region

End Class
