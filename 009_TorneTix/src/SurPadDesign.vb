' Drives a BricsCAD dialog that designs a pad from a closed polyline. It reads slope and spacing
' settings, loads them and the polyline's points into a shared PadBuilder, then draws the result
' as lines or 3D faces and can also report elevations and volumes. Accept_Click calls the builder
' in a fixed order: set parameters, Initialize, BuildVectors, ProjectVectors, BuildBoundary, an
' optional jig, then drawing. DrawLines and DrawFaces read their data back from that same builder.
' Settings are saved under one registry key on FormClosing and restored on Load, and IsInit stops
' Load from triggering the unit-change defaults.
Imports System.Drawing.SystemColors
Imports System.IO
Imports System.Windows.Forms
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TorneTix.Generic
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SurPadDesign
    ''' <summary>
    ''' Stays True until Load finishes, so restoring UseUni.Text from the registry does not let
    ''' UseUni_SelectedIndexChanged overwrite the restored slope values.
    ''' </summary>
    Private IsInit As Boolean = True

    ''' <summary>
    ''' Serves as the registry subkey for the saved settings and as the topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurPadDes"
    ''' <summary>
    ''' A single builder serves the whole dialog. The jig changes it in place, and DrawLines reads
    ''' the pad base from it again rather than from its arguments.
    ''' </summary>
    Private BldObj As New PadBuilder

    Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
        Dim PadLay As ObjectId
        Dim FacLay As ObjectId

        If IsValid(SurNam.Text) Then

            ' Hides the dialog so the user can pick in the drawing. Every later path ends in
            ' Close, so the dialog is not shown again.
            FormHide(ActEdt, Me, False)

            Dim Opts As New PromptEntityOptions(vbLf & "DS> Pad Object:")
            Opts.SetRejectMessage(vbLf & "DS> Selection Error !")
            ' The True flag demands an exact type match, so only these three polyline classes can
            ' be picked.
            Opts.AddAllowedClass(GetType(Polyline), True)
            Opts.AddAllowedClass(GetType(Polyline2d), True)
            Opts.AddAllowedClass(GetType(Polyline3d), True)

            Dim EntRes As PromptEntityResult = ActEdt.GetEntity(Opts)

            If EntRes.Status = PromptStatus.OK Then

                '======================================================================
                ' initialize padding build object
                '------------------------------------------------------------------
                BldObj.AngSpc = AngSpc.Text.ToDouble

                ' Each unit becomes one factor. 45 Degree gives tan(45°) = 1.0, 100 Percent gives
                ' 1.0, and Ratio "2:1" gives 1 / 2 = 0.5, the second number divided by the first.
                ' Any other unit text leaves CutFac and FilFac at their previous values.
                Select Case UseUni.Text
                    Case "Degree"
                        BldObj.CutFac = Math.Tan(Deg2Rad(CDbl(CutSlp.Text)))
                        BldObj.FilFac = Math.Tan(Deg2Rad(CDbl(FilSlp.Text)))
                    Case "Percent"
                        BldObj.CutFac = CDbl(CutSlp.Text) / 100.0
                        BldObj.FilFac = CDbl(FilSlp.Text) / 100.0
                    Case "Ratio"
                        ' Both slopes must contain a colon. Otherwise the command ends here, with
                        ' the form already hidden and nothing built.
                        If Not CutSlp.Text.Contains(":") OrElse Not FilSlp.Text.Contains(":") Then
                            ActEdt.EchoString("DS> Ratio Slope Must Be Written As a:b !!!", True)
                            Close()
                            Exit Sub
                        End If
                        Dim StrLst As New List(Of String)(CutSlp.Text.Split(New Char() {":"c}))
                        BldObj.CutFac = CDbl(StrLst.Item(1)) / CDbl(StrLst.Item(0))

                        StrLst = New List(Of String)(FilSlp.Text.Split(New Char() {":"c}))
                        BldObj.FilFac = CDbl(StrLst.Item(1)) / CDbl(StrLst.Item(0))
                End Select

                BldObj.LinSpc = LinSpc.Text.ToDouble
                BldObj.VecLen = VecLen.Text.ToDouble
                BldObj.SurNam = SurNam.Text
                '------------------------------------------------------------------

                Dim IsClosed As Boolean = False
                Dim PadPnts As New List(Of Point3d)

                ' The builder steps run while the polyline is open in this transaction. They are
                ' called in this fixed order before any of the builder's Get methods are used
                ' below.
                Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim PadObj As Entity = EntRes.ObjectId.GetObject(OpenMode.ForRead)

                    If PadObj.IsClosed Then
                        ' get points and create layer
                        PadPnts = PadObj.GetData.Points
                        ' Ground faces go on a layer named after the surface plus "-FACES".
                        ' Finished-pad faces reuse the pad polyline's own layer.
                        FacLay = LayerAdd(ActDbs, SurNam.Text & "-FACES", -1)
                        PadLay = PadObj.LayerId

                        ' initialize builder object
                        BldObj.Initialize(PadPnts)
                        BldObj.BuildVectors()
                        BldObj.ProjectVectors()
                        BldObj.BuildBoundary()
                        IsClosed = True
                    Else
                        ActEdt.EchoString("DS> Selected Pad Object Is Not Closed !!!", True)
                    End If

                    ' Commits whether or not the polyline was closed. IsClosed carries the outcome
                    ' to the code after the transaction.
                    ActTrn.Commit()
                End Using

                If IsClosed Then

                    Dim IsRefine As Boolean = False
                    ' Holds the pad base as computed before any interactive editing. It is read
                    ' again from the builder only when the jig ends with OK.
                    Dim FinalPnts As List(Of Point3d) = BldObj.GetPadBase

                    ' Without interactive mode the computed pad is drawn at once. With it, drawing
                    ' happens only if the jig is accepted, although a cancelled jig still allows
                    ' the volume report below.
                    If Not IntMod.Checked Then
                        IsRefine = True
                    Else
                        Dim MyJig As New SurPadDesJig With {.CalVol = True, .SurNam = SurNam.Text}
                        If MyJig.DragMe(EntRes.PickedPoint, BldObj).Status = PromptStatus.OK Then
                            FinalPnts = BldObj.GetPadBase
                            IsRefine = True
                        End If

                        SetStatus(ActEdt, "")
                    End If

                    If IsRefine Then
                        ' Lines take priority over finished faces if both are checked. Ground
                        ' faces can be added unless lines are chosen, because DrawOptionChange
                        ' unchecks and disables DrwSur whenever DrwLin is on.
                        If DrwLin.Checked Then
                            Dim VecLst As List(Of Segment) = BldObj.GetVectors
                            Dim BndLst As List(Of Point3d) = BldObj.GetBoundary

                            ' draw the lines
                            DrawLines(FinalPnts, VecLst, BndLst, EntRes.ObjectId)
                        ElseIf DrwFac.Checked Then
                            Dim TriLst As List(Of Triangle) = BldObj.GetFinishTri
                            DrawFaces(TriLst, PadLay)
                        End If

                        If DrwSur.Checked Then
                            Dim GndTri As List(Of Triangle) = BldObj.GetGroundTri
                            DrawFaces(GndTri, FacLay)
                        End If
                    End If

                    ' The report needs a closed pad base. MinElv and MaxElv come from its Z
                    ' extents formatted to one decimal, so 12.345 prints as 12.3. One line per
                    ' CalcVolumes entry follows.
                    If CalVol.Checked And FinalPnts.IsClosed Then
                        Dim ReSults As String = vbNewLine

                        Dim MyExt As Extents3d = FinalPnts.Extents
                        ReSults &= StrDup(30, "=") & vbNewLine
                        ReSults &= "MinElv: " & MyExt.MinPoint.Z.ToString("0.0") & vbNewLine
                        ReSults &= "MaxElv: " & MyExt.MaxPoint.Z.ToString("0.0")

                        Dim VolDic As Dictionary(Of String, String) = BldObj.CalcVolumes()

                        For Each VolEnt As KeyValuePair(Of String, String) In VolDic
                            ' Puts each volume entry on its own line after the elevation text.
                            ReSults &= IIf(IsValid(ReSults), vbNewLine, "")
                            ReSults &= VolEnt.Key & ": " & VolEnt.Value
                        Next

                        ActEdt.EchoString(ReSults, True)
                    End If
                End If
            End If

            ' Reached whether the pick succeeded or was cancelled.
            Close()
        Else
            ' Without a surface name no pad can be built, and the dialog stays open for another
            ' choice.
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        ' cancel the object creation
        '------------------------------------------------------------------
        BldObj = Nothing

        Close()
    End Sub

    ''' <summary>
    ''' Runs for both draw options and once from Load, so DrwSur's state always follows DrwLin.
    ''' </summary>
    Private Sub DrawOptionChange(ByVal sender As Object, ByVal e As EventArgs) Handles DrwFac.CheckedChanged, DrwLin.CheckedChanged
        If DrwLin.Checked Then
            DrwSur.Checked = False
            DrwSur.Enabled = False
        Else
            DrwSur.Enabled = True
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saves every setting whenever the form closes, whether through Accept, Cancel or
        ' otherwise, so the next Load restores them.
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

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)

        If Not Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text
        UseUni.Items.AddRange(New String() {"Degree", "Percent", "Ratio"})

        ' Each value falls back to a default when nothing is stored. The slope defaults of 100.0
        ' match the Percent default unit, giving a factor of 1.0.
        VecLen.Text = RegGetValue("MapWorks", ObjKey, "VecLen", "50.0")
        LinSpc.Text = RegGetValue("MapWorks", ObjKey, "LinSpc", "5.0")
        AngSpc.Text = RegGetValue("MapWorks", ObjKey, "AngSpc", "10.0")
        CutSlp.Text = RegGetValue("MapWorks", ObjKey, "CutSlp", "100.0")
        FilSlp.Text = RegGetValue("MapWorks", ObjKey, "FilSlp", "100.0")
        UseUni.Text = RegGetValue("MapWorks", ObjKey, "UseUni", "Percent")

        ' Checkbox states are stored as Booleans, and each has its own default.
        DrwFac.Checked = RegGetValue("MapWorks", ObjKey, "DrwFac", False)
        DrwLin.Checked = RegGetValue("MapWorks", ObjKey, "DrwLin", True)
        DrwSur.Checked = RegGetValue("MapWorks", ObjKey, "DrwSur", False)

        IntMod.Checked = RegGetValue("MapWorks", ObjKey, "IntMod", False)
        CalVol.Checked = RegGetValue("MapWorks", ObjKey, "CalVol", False)
        GrpRes.Checked = RegGetValue("MapWorks", ObjKey, "GrpRes", True)

        ' Surface names come from the dictionary keys. With none, Accept is disabled. Otherwise
        ' the surface whose name equals the drawing's file name without extension is preferred
        ' over the first entry.
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' create directory surface list
            SurNam.Items.AddRange(Surfaces.GetNameDict.KeyArray)

            If SurNam.Items.Count > 0 Then
                SurNam.Text = CStr(SurNam.Items.Item(0))
            Else
                Accept.Enabled = False
            End If

            ' add and select current surface
            If SurNam.Items.Count > 0 Then
                Dim CurNam As String = Path.GetFileNameWithoutExtension(ActDbs.Filename)
                If SurNam.Items.Contains(CurNam) Then
                    SurNam.Text = CurNam
                Else
                    SurNam.SelectedIndex = 0
                End If
            End If
        End Using

        ' Called directly with no sender so the DrwLin rule applies to the restored checkbox
        ' states before IsInit is cleared.
        DrawOptionChange(Nothing, Nothing)
        IsInit = False

        Accept.Focus()
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub UseUni_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UseUni.SelectedIndexChanged
        ' After loading, choosing a unit resets both slopes to the value giving a factor of 1.0 in
        ' that unit. This keeps the slopes from staying on the old unit's scale.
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

    '==========================================================================
    ' Draw Lines
    '==========================================================================
    Private Sub DrawLines(ByVal PadLst As List(Of Point3d), ByVal VecLst As List(Of Segment), ByVal BndLst As List(Of Point3d), ByVal PadOid As ObjectId)
        ' The time-based key names the group dictionary entry, and DrawFaces builds its key the
        ' same way.
        Dim FinOids As New List(Of ObjectId)
        Dim TmeDsc As String = DateTimeKey(Nothing)

        ' draw all objects in 3D
        '------------------------------------------------------------------
        Using DrwTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ActBtr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' Opened for write because its properties are copied to every new entity and it may be
            ' erased at the end.
            Dim FinEnt As Entity = PadOid.GetObject(OpenMode.ForWrite)

            ' create the padding boundary
            If PadLst IsNot Nothing Then
                ' The new outline is built from BldObj.GetPadBase, so it includes any jig edits.
                ' PadLst only decides whether the outline is drawn.
                Dim MyPad As Entity = BldObj.GetPadBase.ToPolyline
                MyPad.SetPropertiesFrom(FinEnt)
                ActBtr.AppendEntity(MyPad)
                DrwTrn.AddNewlyCreatedDBObject(MyPad, add:=True)
                FinOids.Add(MyPad.ObjectId)
            End If

            ' create the line segments
            For Each SegObj As Segment In VecLst
                ' Each vector becomes an open two-vertex 3D polyline that takes the pad polyline's
                ' layer, color and other properties.
                Dim SegPnts As New List(Of Point3d)(New Point3d() {SegObj.BegPnt, SegObj.EndPnt})
                Using MyVec As New Polyline3d(Poly3dType.SimplePoly, SegPnts.ToCollection, False)
                    MyVec.SetPropertiesFrom(FinEnt)
                    ActBtr.AppendEntity(MyVec)
                    DrwTrn.AddNewlyCreatedDBObject(MyVec, add:=True)
                    FinOids.Add(MyVec.ObjectId)
                End Using
            Next

            ' create polyline of outer points
            Using MyBnd As New Polyline3d(Poly3dType.SimplePoly, BndLst.ToCollection, BndLst.IsClosed)
                MyBnd.SetPropertiesFrom(FinEnt)
                ActBtr.AppendEntity(MyBnd)
                DrwTrn.AddNewlyCreatedDBObject(MyBnd, add:=True)
                FinOids.Add(MyBnd.ObjectId)
            End Using

            ' add to a group if requested
            If GrpRes.Checked Then
                ' Collects every entity created above into one group under the time key, so they
                ' can be selected together.
                Dim MyGrpDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                Dim MyGrp As New Group("Added: " & Format(Now, ""), True)
                MyGrpDic.SetAt(TmeDsc, MyGrp)
                ActTrn.AddNewlyCreatedDBObject(MyGrp, add:=True)
                MyGrp.Append(FinOids.ToCollection)
            End If

            ' erase the inner polyline
            If PadLst IsNot Nothing Then
                ' Removes the picked polyline, since the new outline has already copied its
                ' properties and takes its place.
                FinEnt.Erase()
            End If

            DrwTrn.Commit()
        End Using
    End Sub

    '==========================================================================
    ' Draw Faces
    '==========================================================================
    Private Sub DrawFaces(ByVal TriLst As List(Of Triangle), ByVal LayOid As ObjectId)
        ' Turns each triangle into a Face on the given layer and optionally groups all of them.
        Dim FinOids As New List(Of ObjectId)
        Dim TmeDsc As String = DateTimeKey(Nothing)

        ' draw all faces in 3D
        '------------------------------------------------------------------
        Using DrwTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ActBtr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            ' create faces
            For Each TriObj As Triangle In TriLst
                Dim MyFac As New Face
                MyFac.SetDatabaseDefaults()

                ' A Face has four corners. Repeating PointA as the fourth gives a three-sided
                ' face.
                MyFac.SetVertexAt(0, TriObj.PointA)
                MyFac.SetVertexAt(1, TriObj.PointB)
                MyFac.SetVertexAt(2, TriObj.PointC)
                MyFac.SetVertexAt(3, TriObj.PointA)

                ' Color index 256 is ByLayer, so each face takes the color of its layer.
                MyFac.ColorIndex = 256

                ' set optional layer
                If LayOid.IsValid Then
                    MyFac.LayerId = LayOid
                End If

                ActBtr.AppendEntity(MyFac)
                DrwTrn.AddNewlyCreatedDBObject(MyFac, add:=True)
                FinOids.Add(MyFac.ObjectId)
            Next

            ' add to a group if requested
            If GrpRes.Checked Then
                Dim MyGrpDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                Dim MyGrp As New Group("Added: " & Format(Now, ""), True)
                MyGrpDic.SetAt(TmeDsc, MyGrp)
                ActTrn.AddNewlyCreatedDBObject(MyGrp, add:=True)
                MyGrp.Append(FinOids.ToCollection)
            End If

            DrwTrn.Commit()
        End Using
    End Sub
End Class
