' Builds a design pad from a closed polyline picked in the drawing. It reads slope, spacing and
' length settings from this form into a shared PadBuilder, and runs the builder's setup steps
' inside one transaction. It can let the user drag the result in a jig, then draws lines or 3D
' faces and can report elevations and volumes. Form settings are saved to the registry on close
' and restored on load. The builder stays on the form, so every draw and report step reads the
' state left by the last build.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Imports System.IO
Imports System.Runtime.InteropServices

Public Class SurPadDesign
    ''' <summary>
    ''' Stays True until Load finishes, so the slope values restored from the registry are not
    ''' overwritten when UseUni.Text is set and raises SelectedIndexChanged.
    ''' </summary>
    Dim IsInit As Boolean = True
    Dim ObjKey As String = "SurPadDes"
    ''' <summary>
    ''' Shared by Accept, DrawLines and the jig; its Get... results reflect the latest
    ''' Initialize/Build/Project calls.
    ''' </summary>
    Dim BldObj As New PadBuilder
    '
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        '
        If IsValid(SurNam.Text) Then
            ' The form is hidden so the user can pick in the drawing; the pick accepts only the
            ' three polyline classes below, including derived types.
            FormHide(ActEdt, Me, False)
            Dim PntOpt As New PromptEntityOptions(vbLf & "DS> Pad Object:")
            PntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
            PntOpt.AddAllowedClass(GetType(Polyline), True)
            PntOpt.AddAllowedClass(GetType(Polyline2d), True)
            PntOpt.AddAllowedClass(GetType(Polyline3d), True)
            Dim PntRes As PromptEntityResult = ActEdt.GetEntity(PntOpt)
            '
            If PntRes.Status = PromptStatus.OK Then
                '
                BldObj.AngSpc = AngSpc.Text.ToDouble
                ' Each unit becomes a rise-per-run factor, so all three defaults give 1.0:
                ' tan(45°) = 1, 100 / 100 = 1, and "1:1" gives 1 / 1.
                Select Case UseUni.Text
                    Case "Degree"
                        BldObj.CutFac = Math.Tan(Deg2Rad(CutSlp.Text))
                        BldObj.FilFac = Math.Tan(Deg2Rad(FilSlp.Text))
                    Case "Percent"
                        BldObj.CutFac = CutSlp.Text / 100
                        BldObj.FilFac = FilSlp.Text / 100
                    Case "Ratio"
                        ' Without a colon, Split would give one element and SplLst(1) would fail,
                        ' so the form closes with a message instead.
                        If Not CutSlp.Text.Contains(":") OrElse Not FilSlp.Text.Contains(":") Then
                            EchoString(ActEdt, "DS> Ratio Slope Must Be Written As a:b !!!", True)
                            Close()
                            Exit Sub
                        End If
                        Dim SplLst As New List(Of String)(CutSlp.Text.Split(":"c))
                        ' Ratio a:b is read as run:rise, so "2:1" gives 1 / 2 = 0.5 and "1:2"
                        ' gives 2.
                        BldObj.CutFac = SplLst(1) / SplLst(0)
                        SplLst = New List(Of String)(FilSlp.Text.Split(":"c))
                        BldObj.FilFac = SplLst(1) / SplLst(0)
                End Select
                BldObj.LinSpc = LinSpc.Text.ToDouble
                BldObj.VecLen = VecLen.Text.ToDouble
                BldObj.SurNam = SurNam.Text
                '
                Dim PadAdd As Boolean = False
                Dim PadLst As New List(Of Point3d)
                Dim SurLay As ObjectId
                Dim PadLay As ObjectId
                '
                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                    '
                    Dim PadObj As Entity = PntRes.ObjectId.GetObject(OpenMode.ForRead)
                    ' Open pads cannot be built; the flag stays False and nothing is drawn,
                    ' although the read-only transaction still commits.
                    If PadObj.IsClosed() Then
                        PadLst = Vertex3dList.Points(GetData(PadObj))
                        ' Ground-surface triangles go on a layer named after the surface with
                        ' "-FACES" appended; finish faces use the pad's own layer.
                        SurLay = LayerAdd(ActDbs, SurNam.Text & "-FACES", -1)
                        PadLay = PadObj.LayerId
                        ' These four calls run in sequence on the same builder before any of its
                        ' results are read below.
                        BldObj.Initialize(PadLst)
                        BldObj.BuildVectors()
                        BldObj.ProjectVectors()
                        BldObj.BuildBoundary()
                        PadAdd = True
                    Else
                        EchoString(ActEdt, "DS> Selected Pad Object Is Not Closed !!!", True)
                    End If
                    Trans.Commit()
                End Using
                '
                If PadAdd Then
                    '
                    Dim GetPad As Boolean = False
                    Dim PadBse As List(Of Point3d) = BldObj.GetPadBase
                    ' Without interactive mode, the pad base from the build is used as is.
                    If IntMod.Checked = False Then
                        GetPad = True
                    Else
                        Dim PadJig As New SurPadDesJig With {
                            .CalVol = True,
                            .SurNam = SurNam.Text
                        }
                        ' The jig receives the builder itself, so the pad base is read again after
                        ' a successful drag to pick up any change.
                        Dim UsrRes As PromptResult = PadJig.DragMe(PntRes.PickedPoint, BldObj)
                        If UsrRes.Status = PromptStatus.OK Then
                            PadBse = BldObj.GetPadBase
                            GetPad = True
                        End If
                        ' Clears the status text the jig may have left.
                        ActEdt.SetStatus("")
                    End If
                    '
                    If GetPad Then
                        '
                        If DrwLin.Checked Then
                            ' Lines and faces are exclusive; the ground surface is drawn only with
                            ' faces, because DrawOptionChange disables it in lines mode.
                            DrawLines(PadBse, BldObj.GetVectors, BldObj.GetBoundary, PntRes.ObjectId)
                        ElseIf DrwFac.Checked Then
                            DrawFaces(BldObj.GetFinishTri, PadLay)
                        End If
                        '
                        If DrwSur.Checked Then
                            DrawFaces(BldObj.GetGroundTri, SurLay)
                        End If
                    End If
                    '
                    If CalVol.Checked And PadBse.IsClosed Then
                        Dim StrTmp As String = vbCrLf
                        Dim BndExt As Extents3d = PadBse.Extents
                        StrTmp &= StrDup(30, "=") & vbCrLf
                        StrTmp &= "MinElv: " & BndExt.MinPoint.Z.ToString("0.0") & vbCrLf
                        StrTmp &= "MaxElv: " & BndExt.MaxPoint.Z.ToString("0.0")
                        Dim VolDic As Dictionary(Of String, String) = BldObj.CalcVolumes
                        For Each KeyVal As KeyValuePair(Of String, String) In VolDic
                            StrTmp &= IIf(IsValid(StrTmp), vbCrLf, "")
                            StrTmp &= KeyVal.Key & ": " & KeyVal.Value
                        Next
                        EchoString(ActEdt, StrTmp, True)
                    End If
                End If
            End If
            Close()
        Else
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    '
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        ' The builder is released on cancel; Close then triggers FormClosing, which still saves
        ' the settings.
        BldObj = Nothing
        Close()
    End Sub
    '
    Private Sub DrawOptionChange(sender As Object, e As EventArgs) Handles DrwFac.CheckedChanged, DrwLin.CheckedChanged
        ' Lines mode turns off and locks the ground-surface option; faces mode unlocks it without
        ' re-checking it.
        If DrwLin.Checked Then
            DrwSur.Checked = False
            DrwSur.Enabled = False
        Else
            DrwSur.Enabled = True
        End If
    End Sub
    '
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are stored on every close, whether the form closed through Accept, Cancel or
        ' the window, and Load reads them back.
        RegPutValue("MapWorks", ObjKey, "VecLen", VecLen.Text)
        RegPutValue("MapWorks", ObjKey, "LinSpc", LinSpc.Text)
        RegPutValue("MapWorks", ObjKey, "AngSpc", AngSpc.Text)
        RegPutValue("MapWorks", ObjKey, "CutSlp", CutSlp.Text)
        RegPutValue("MapWorks", ObjKey, "FilSlp", FilSlp.Text)
        RegPutValue("MapWorks", ObjKey, "UseUni", UseUni.Text)
        RegPutValue("MapWorks", ObjKey, "DrwFac", DrwFac.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwLin", DrwLin.Checked)
        RegPutValue("MapWorks", ObjKey, "DrwSur", DrwSur.Checked)
        RegPutValue("MapWorks", ObjKey, "IntMod", IntMod.Checked)
        RegPutValue("MapWorks", ObjKey, "CalVol", CalVol.Checked)
        RegPutValue("MapWorks", ObjKey, "GrpRes", GrpRes.Checked)
    End Sub
    '
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        ' The title gets the "MapWorks" prefix only outside a debugger.
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        UseUni.Items.AddRange({"Degree", "Percent", "Ratio"})
        VecLen.Text = RegGetValue("MapWorks", ObjKey, "VecLen", "50.0")
        LinSpc.Text = RegGetValue("MapWorks", ObjKey, "LinSpc", "5.0")
        AngSpc.Text = RegGetValue("MapWorks", ObjKey, "AngSpc", "10.0")
        ' The defaults of 100 percent match the reset values in UseUni_SelectedIndexChanged.
        CutSlp.Text = RegGetValue("MapWorks", ObjKey, "CutSlp", "100.0")
        FilSlp.Text = RegGetValue("MapWorks", ObjKey, "FilSlp", "100.0")
        UseUni.Text = RegGetValue("MapWorks", ObjKey, "UseUni", "Percent")
        DrwFac.Checked = RegGetValue("MapWorks", ObjKey, "DrwFac", False)
        DrwLin.Checked = RegGetValue("MapWorks", ObjKey, "DrwLin", True)
        DrwSur.Checked = RegGetValue("MapWorks", ObjKey, "DrwSur", False)
        IntMod.Checked = RegGetValue("MapWorks", ObjKey, "IntMod", False)
        CalVol.Checked = RegGetValue("MapWorks", ObjKey, "CalVol", False)
        GrpRes.Checked = RegGetValue("MapWorks", ObjKey, "GrpRes", True)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Surface names come from the drawing inside a transaction; Accept is disabled when
            ' there are none.
            SurNam.Items.AddRange(KeyArray(Surfaces.GetNameDict))
            If SurNam.Items.Count > 0 Then
                SurNam.Text = SurNam.Items(0)
            Else
                Accept.Enabled = False
            End If
            If SurNam.Items.Count > 0 Then
                ' A surface named like the drawing file is preferred over the first one in the
                ' list.
                Dim DwgNam As String = IO.Path.GetFileNameWithoutExtension(ActDbs.Filename)
                If SurNam.Items.Contains(DwgNam) Then
                    SurNam.Text = DwgNam
                Else
                    SurNam.SelectedIndex = 0
                End If
            End If
        End Using
        ' Syncs the surface option with the restored check states, since setting them during load
        ' may not raise CheckedChanged.
        DrawOptionChange(Nothing, Nothing)
        IsInit = False
        Accept.Focus()
    End Sub
    '
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    '
    Private Sub UseUni_SelectedIndexChanged(sender As Object, e As EventArgs) Handles UseUni.SelectedIndexChanged
        ' After load, changing the unit resets both slopes to equivalent defaults of 45°, 100% or
        ' 1:1, each giving a factor of 1.
        If Not IsInit Then
            Select Case UseUni.Text
                Case "Degree"
                    CutSlp.Text = "45.0"
                    FilSlp.Text = "45.0"
                Case "Percent"
                    CutSlp.Text = "100.0"
                    FilSlp.Text = "100.0"
                Case "Ratio"
                    CutSlp.Text = "1:1"
                    FilSlp.Text = "1:1"
            End Select
        End If
    End Sub
    '
    Private Sub DrawLines(PadLst As List(Of Point3d), VecLst As List(Of Segment), BndLst As List(Of Point3d), PadOid As ObjectId)
        ' Collects the ID of every entity created here so they can be grouped together.
        Dim DxfObjIds As New List(Of ObjectId)
        ' Used as the group's key in the group dictionary.
        Dim OpCd As String = DateTimeKey(Nothing)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BC As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim PadEnt As Entity = PadOid.GetObject(OpenMode.ForWrite)
            ' The new pad polyline is built from the builder's current pad base, and it takes the
            ' original entity's properties. The argument only decides whether this happens and
            ' whether the original is erased at the end.
            If PadLst IsNot Nothing Then
                Dim MyPad As Entity = BldObj.GetPadBase.ToPolyline
                MyPad.SetPropertiesFrom(PadEnt)
                BC.AppendEntity(MyPad)
                Trans.AddNewlyCreatedDBObject(MyPad, True)
                DxfObjIds.Add(MyPad.ObjectId)
            End If
            ' Each slope vector becomes a two-point 3D polyline with the pad's properties.
            For Each VecSeg As Segment In VecLst
                Dim PntLst As New List(Of Point3d)({VecSeg.BegPnt, VecSeg.EndPnt})
                Using PolEnt As New Polyline3d(Poly3dType.SimplePoly, PntLst.ToCollection, False)
                    PolEnt.SetPropertiesFrom(PadEnt)
                    BC.AppendEntity(PolEnt)
                    Trans.AddNewlyCreatedDBObject(PolEnt, True)
                    DxfObjIds.Add(PolEnt.ObjectId)
                End Using
            Next
            ' The boundary polyline is closed only when its point list is closed.
            Using BndEnt As New Polyline3d(Poly3dType.SimplePoly, BndLst.ToCollection, BndLst.IsClosed)
                BndEnt.SetPropertiesFrom(PadEnt)
                BC.AppendEntity(BndEnt)
                Trans.AddNewlyCreatedDBObject(BndEnt, True)
                DxfObjIds.Add(BndEnt.ObjectId)
            End Using
            If GrpRes.Checked Then
                Dim GrpDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                Dim DxfGrp As New Group("Added: " & Format(Now, ""), True)
                GrpDic.SetAt(OpCd, DxfGrp)
                ActTrn.AddNewlyCreatedDBObject(DxfGrp, True)
                DxfGrp.Append(DxfObjIds.ToCollection)
            End If
            ' The picked pad is erased after its replacement and the other results have been
            ' added.
            If PadLst IsNot Nothing Then
                PadEnt.Erase()
            End If
            Trans.Commit()
        End Using
    End Sub
    '
    Private Sub DrawFaces(TriLst As List(Of Triangle), LayOid As ObjectId)
        Dim DxfObjIds As New List(Of ObjectId)
        Dim OpCd As String = DateTimeKey(Nothing)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BC As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' Each triangle becomes a Face whose fourth vertex repeats the first, so the quad
            ' collapses to a triangle.
            For Each Tri As Triangle In TriLst
                Dim DxfFace As New Face
                DxfFace.SetDatabaseDefaults()
                DxfFace.SetVertexAt(0, Tri.PointA)
                DxfFace.SetVertexAt(1, Tri.PointB)
                DxfFace.SetVertexAt(2, Tri.PointC)
                DxfFace.SetVertexAt(3, Tri.PointA)
                ' Color 256 is ByLayer, so faces take the color of the target layer.
                DxfFace.ColorIndex = 256
                ' Faces stay on the default layer when no valid layer ID is given.
                If LayOid.IsValid Then DxfFace.LayerId = LayOid
                BC.AppendEntity(DxfFace)
                Trans.AddNewlyCreatedDBObject(DxfFace, True)
                DxfObjIds.Add(DxfFace.ObjectId)
            Next
            ' Groups all new faces under a key created for this call, as DrawLines does.
            If GrpRes.Checked Then
                Dim GrpDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                Dim DxfGrp As New Group("Added: " & Format(Now, ""), True)
                GrpDic.SetAt(OpCd, DxfGrp)
                ActTrn.AddNewlyCreatedDBObject(DxfGrp, True)
                DxfGrp.Append(DxfObjIds.ToCollection)
            End If
            Trans.Commit()
        End Using
    End Sub
End Class
