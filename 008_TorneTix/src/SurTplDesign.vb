' Builds 3D corridor linework in the drawing by sweeping a cross-section template block along a
' picked path polyline. The form takes a surface, a template block and a station interval. Accept
' reads the block's polyline vertices as offset/height pairs, its MText as labels for those
' vertices, and its rays as side slopes cast onto the surface from the outer vertices. Each
' station with at least two distinct points becomes a cross-section 3D polyline, and points
' sharing a label, plus the left and right slope hits, are then joined along the path. Load
' restores the interval and grouping option from the registry, and Closing saves them.
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Class SurTplDesign
    ''' <summary>
    ''' Stays True until MainForm_Load has filled the lists, so BlkLst_SelectedIndexChanged builds
    ''' no preview while the form is still being set up.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Names both the registry subkey under "MapWorks" that holds the saved settings and the help
    ''' topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurTplDes"

#Region "Form Controls"

    ''' <summary>
    ''' Reads the template, steps along the path, writes the section and longitudinal polylines and
    ''' optionally groups them, all in one transaction committed at the end. The form closes after
    ''' the path prompt even if no path was picked; the message boxes appear only when the surface
    ''' or block name fails validation.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        If SupExtStrings.IsValid(SurNam.Text) = True Then
            If SupExtStrings.IsValid(BlkLst.Text) = True Then
                ' The form is hidden so the user can pick the path in the drawing.
                SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
                Dim DBEnt As New PromptEntityOptions(vbLf & "DS> Path Object:")
                DBEnt.SetRejectMessage(vbLf & "DS> Selection Error !")
                ' Only these three polyline kinds are accepted as a path.
                DBEnt.AddAllowedClass(GetType(Polyline), True)
                DBEnt.AddAllowedClass(GetType(Polyline2d), True)
                DBEnt.AddAllowedClass(GetType(Polyline3d), True)
                Dim DBEntRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(DBEnt)
                If DBEntRes.Status = PromptStatus.OK Then
                    Dim EntLst As New List(Of ObjectId)()
                    ' Becomes the group dictionary key when grouping is on.
                    Dim TmpKey As String = SupExtDateTime.DateTimeKey()
                    Using DbsTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        Dim CurBtr As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs)
                        Dim PthCur As Entity = DBEntRes.ObjectId.GetObject(OpenMode.ForRead)
                        Dim MapBtr As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, BlkLst.Text)
                        Dim BtrPnt As New List(Of Point2d)
                        Dim BtrTxt As New Dictionary(Of String, Point2d)
                        Dim BtrRay As New List(Of KeyValuePair(Of Point2d, Point2d))
                        ' MText contents must be unique within the block, since Dictionary.Add
                        ' throws on a repeated key.
                        For Each BtrId As ObjectId In MapBtr
                            Dim TmpEnt As Entity = BtrId.GetObject(OpenMode.ForRead)
                            If TypeOf TmpEnt Is MText Then
                                Dim TmpTxt As MText = TmpEnt
                                BtrTxt.Add(TmpTxt.Text, SupExtPoint3d.To2D(TmpTxt.Location))
                            ElseIf TypeOf TmpEnt Is Polyline Then
                                Dim TmpPln As Polyline = TmpEnt
                                ' Vertices are appended in block order, so the order of the
                                ' block's polylines and their vertices sets the order of points in
                                ' every section.
                                For Each TmpPnt As Point3d In SupExtCurve.Points(TmpPln)
                                    BtrPnt.Add(New Point2d(TmpPnt.X, TmpPnt.Y))
                                Next
                            ElseIf TypeOf TmpEnt Is Ray Then
                                Dim TmpRay As Ray = TmpEnt
                                BtrRay.Add(New KeyValuePair(Of Point2d, Point2d) _
                                           (SupExtPoint3d.To2D(TmpRay.BasePoint), _
                                            SupExtPoint3d.To2D(TmpRay.SecondPoint)))
                            End If
                        Next
                        ' At least two template points are needed; otherwise no section or
                        ' longitudinal polyline is made.
                        If BtrPnt.Count > 1 Then
                            Dim CrvTmp As Curve = PthCur
                            ' Spacing and directions are measured on the flattened copy, so
                            ' stations are evenly spaced in plan while the original curve still
                            ' supplies elevations.
                            Dim CrvFlt As Curve = SupExtCurve.Flattened(CrvTmp)
                            Dim CrvLen As Double = SupExtCurve.Length2D(CrvFlt)
                            ' Assigning a Double to an Integer rounds to the nearest whole number.
                            ' Example: length 103 and interval 10 give 10.3, so 10 steps of 10.3
                            ' each, and the last station lands on the path end.
                            Dim SteCnt As Integer = CrvLen / TarInt.Value
                            Dim CrvStp As Double = CrvLen / SteCnt
                            Dim PolCen As String = SupExtDateTime.DateTimeKey() & "-"
                            Dim PolGrp As New Dictionary(Of String, List(Of Point3d))()
                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Evaluating:", CrvLen / CrvStp)
                            ' The 0.0001 tolerance keeps the final station when accumulated
                            ' rounding pushes the running distance just past CrvLen; the example
                            ' above yields 11 stations, 0 through 103.
                            For CrvDst As Double = 0 To CrvLen + 0.0001 Step CrvStp
                                Dim CrvPnt As Point3d = SupExtCurve.PointAtDist(CrvFlt, CrvDst, True)
                                Dim CrvDir As Double = SupExtCurve.DirectionAtPoint(CrvFlt, CrvPnt)
                                ' The station is carried back to the original curve through its
                                ' parameter, so CrvPnt2 takes the path's real elevation while its
                                ' plan position comes from the flattened copy.
                                Dim CrvPrm As Double = CrvFlt.GetParameterAtPoint(CrvPnt)
                                Dim CrvPnt2 As Point3d = CrvTmp.GetPointAtParameter(CrvPrm)
                                ' Negative template offsets are placed along CrvDir+270 and
                                ' positive ones along CrvDir+90, on opposite sides perpendicular
                                ' to the path.
                                Dim MapDirLft As Double = CrvDir + 270.0
                                Dim MapDirRgt As Double = CrvDir + 90.0
                                Dim PolPnt As New List(Of Point3d)
                                For Each BtrTmp As Point2d In BtrPnt
                                    Dim BtrPnt3d As Point3d
                                    ' Example: vertex (-3.5, 0.2) at a station with Z 12.0 gives a
                                    ' point 3.5 units along MapDirLft at Z 12.2.
                                    If BtrTmp.X = 0.0 Then
                                        BtrPnt3d = CrvPnt2
                                    ElseIf BtrTmp.X < 0.0 Then
                                        BtrPnt3d = SupGenMath.PntPolar(CrvPnt2, MapDirLft, Math.Abs(BtrTmp.X), Nothing)
                                    ElseIf BtrTmp.X > 0.0 Then
                                        BtrPnt3d = SupGenMath.PntPolar(CrvPnt2, MapDirRgt, Math.Abs(BtrTmp.X), Nothing)
                                    End If
                                    SupExtPoint3d.SetElevAbsolute(BtrPnt3d, CrvPnt2.Z + BtrTmp.Y)
                                    ' An MText whose location exactly equals a template vertex
                                    ' labels it; that vertex's point at every station joins a
                                    ' group keyed by prefix plus text, later drawn as one line
                                    ' along the path.
                                    For Each KvpTxt As KeyValuePair(Of String, Point2d) In BtrTxt
                                        Dim GrpKey As String = PolCen & KvpTxt.Key
                                        If KvpTxt.Value.Equals(BtrTmp) = True Then
                                            If PolGrp.ContainsKey(GrpKey) = False Then
                                                PolGrp.Add(GrpKey, New List(Of Point3d) From {BtrPnt3d})
                                            Else
                                                PolGrp(GrpKey).Add(BtrPnt3d)
                                            End If
                                        End If
                                    Next
                                    PolPnt.Add(BtrPnt3d)
                                Next
                                'FINISHED ADDING PNTS, NOW CHECK RAYS:
                                Dim RayInc As Double = 100.0
                                ' Left hits are inserted before the template vertices, so later
                                ' rays find their base that many places further on in PolPnt.
                                Dim RayOfs As Integer = 0
                                ' Each ray's horizontal direction in the block picks the side. A
                                ' leftward ray bases on the first occurrence of its base vertex, a
                                ' rightward one on the last. Vertical rays, and rays whose base is
                                ' not a template vertex, are skipped.
                                For Each RayTmp As KeyValuePair(Of Point2d, Point2d) In BtrRay
                                    Dim RayTgt As Point2d = RayTmp.Key
                                    Dim RayMand As Point2d = RayTmp.Value
                                    Dim RayPos As Integer = -1
                                    Dim RayAng As Double = Nothing
                                    If RayMand.X < RayTgt.X Then
                                        RayAng = MapDirLft
                                        RayPos = BtrPnt.IndexOf(RayTgt)
                                    ElseIf RayMand.X > RayTgt.X Then
                                        RayAng = MapDirRgt
                                        RayPos = BtrPnt.LastIndexOf(RayTgt)
                                    End If
                                    If RayPos > -1 Then
                                        ' RayOfs shifts the index past left hits already inserted
                                        ' at the front for this station.
                                        Dim RayBse As Point3d = PolPnt(RayPos + RayOfs)
                                        Dim RayElvChg As Double = Surfaces.ElevAtPoint(RayBse, SurNam.Text)
                                        Dim RayDltPrj As Double = RayElvChg - RayBse.Z
                                        Dim RayDltIns As Double = RayMand.Y - RayTgt.Y
                                        Dim RayDltHrz As Double = RayMand.X - RayTgt.X
                                        ' Slope is rise over horizontal run. Example: a ray from
                                        ' (5,0) to (7,-1) gives -0.5, so the probe point lies 100
                                        ' units out and 50 units below the base.
                                        Dim RayDltAng As Double = RayDltIns / Math.Abs(RayDltHrz)
                                        Dim RayDltDst As Double = RayInc * RayDltAng
                                        Dim RayPnt2 As Point3d = SupGenMath.PntPolar(RayBse, RayAng, RayInc, RayBse.Z + RayDltDst)
                                        ' A result equal to the origin is taken as no intersection
                                        ' with the surface.
                                        Dim RayInt As Point3d = Surfaces.Intersection(SurNam.Text, RayBse, RayPnt2)
                                        If RayInt.Equals(New Point3d()) = False Then
                                            ' Only rays from the first or last template vertex add
                                            ' points. A left hit goes to the front of the section
                                            ' and a right hit to the end, so the section runs edge
                                            ' to edge; both are also collected in the LFT and RGT
                                            ' groups.
                                            If RayPos = 0 Then
                                                PolPnt.Insert(RayPos, RayInt)
                                                RayOfs += 1
                                                Dim GrpLeft As String = PolCen & "LFT"
                                                If PolGrp.ContainsKey(GrpLeft) = False Then
                                                    PolGrp.Add(GrpLeft, New List(Of Point3d) From {RayInt})
                                                Else
                                                    PolGrp(GrpLeft).Add(RayInt)
                                                End If
                                            ElseIf RayPos = BtrPnt.Count - 1 Then
                                                PolPnt.Add(RayInt)
                                                Dim GrpRight As String = PolCen & "RGT"
                                                If PolGrp.ContainsKey(GrpRight) = False Then
                                                    PolGrp.Add(GrpRight, New List(Of Point3d) From {RayInt})
                                                Else
                                                    PolGrp(GrpRight).Add(RayInt)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ' If fewer than two points remain after duplicates are removed,
                                ' the station adds no polyline.
                                SupExtPoint3d.PurgeDups(PolPnt)
                                If PolPnt.Count > 1 Then
                                    Using NewPly3d As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PolPnt), False)
                                        NewPly3d.SetDatabaseDefaults()
                                        ' Copies layer, colour and other entity properties from
                                        ' the path onto each new polyline.
                                        NewPly3d.SetPropertiesFrom(PthCur)
                                        CurBtr.AppendEntity(NewPly3d)
                                        DbsTrn.AddNewlyCreatedDBObject(NewPly3d, True)
                                        EntLst.Add(NewPly3d.ObjectId)
                                    End Using
                                End If
                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
                                ' Lets the progress display and UI update during the station loop.
                                SupGenSystem.DoEvents()
                            Next
                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
                            'PRODUCT RESULTS CONNECTING POINTS OF EACH TYPE INTO SEPARATE POLYLINES:
                            For Each KvpTmp As KeyValuePair(Of String, List(Of Point3d)) In PolGrp
                                ' Each label group and the LFT/RGT hit lists are joined in station
                                ' order; a group with only one point is skipped.
                                If KvpTmp.Value.Count > 1 Then
                                    Using NewPly3d As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(KvpTmp.Value), False)
                                        NewPly3d.SetDatabaseDefaults()
                                        NewPly3d.SetPropertiesFrom(PthCur)
                                        CurBtr.AppendEntity(NewPly3d)
                                        DbsTrn.AddNewlyCreatedDBObject(NewPly3d, True)
                                        EntLst.Add(NewPly3d.ObjectId)
                                    End Using
                                End If
                            Next
                        End If
                        ' Groups all polylines created here under TmpKey, with a name built from
                        ' the current time.
                        If GrpRes.Checked = True Then
                            Dim NewObj As ObjectIdCollection = SupExtObjectId.ToCollection(EntLst)
                            NewObj.Add(DBEntRes.ObjectId)
                            Dim GrpObj As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
                            Dim NewGrp As New Teigha.DatabaseServices.Group("Added: " & Format(Now), True)
                            GrpObj.SetAt(TmpKey, NewGrp)
                            SupExtEditor.ActTrn.AddNewlyCreatedDBObject(NewGrp, True)
                            NewGrp.Append(SupExtObjectId.ToCollection(EntLst))
                        End If
                        DbsTrn.Commit()
                    End Using
                End If
                Me.Close()
            Else
                MsgBox("No Block Selected", MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    ''' <summary>
    ''' On AutoCAD a preview is rendered to the picture box size; on BricsCAD the block's stored
    ''' icon is stretched to fit. Other products leave the image unchanged.
    ''' </summary>
    Private Sub BlkLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BlkLst.SelectedIndexChanged
        If IsInit = False Then
            Using BlkTrn As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                Dim CurBtr As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, BlkLst.Text, OpenMode.ForRead)
                If SupExtEditor.ProductType(SupExtEditor.ActEdt) = SupExtEditor.ProductEnum.AutoCAD Then
                    PrvImg.Image = SupExtBlockRec.ImageCapture(CurBtr, PrvImg.Width, PrvImg.Height, 0.95)
                ElseIf SupExtEditor.ProductType(SupExtEditor.ActEdt) = SupExtEditor.ProductEnum.BricsCAD Then
                    PrvImg.Image = CurBtr.PreviewIcon
                    PrvImg.SizeMode = PictureBoxSizeMode.StretchImage
                End If
                BlkTrn.Commit()
            End Using
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Saves the interval and grouping choice so the next Load restores them.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarInt", TarInt.Value)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GrpRes", GrpRes.Checked)
    End Sub
    ''' <summary>
    ''' Restores settings, defaulting to 10.0 and False, then fills both lists inside a transaction.
    ''' The first surface is preselected, and Accept is disabled when either list is empty.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) = True Then
            SupExtControls.SetDark(Me)
        End If
        ' The "MapWorks" title prefix is added only outside the debugger.
        If System.Diagnostics.Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If
        TarInt.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarInt", 10.0)
        GrpRes.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GrpRes", False)
        Using DbsTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
            BlkLst.Items.AddRange(SupExtDatabase.BlockList(SupExtDatabase.ActDbs, False, False).ToArray)
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict()))
            If SurNam.Items.Count > 0 Then
                SurNam.Text = SurNam.Items(0)
            Else
                Me.Accept.Enabled = False
            End If
            If BlkLst.Items.Count = 0 Then
                Me.Accept.Enabled = False
            End If
            DbsTrn.Commit()
        End Using
        ' From here on, block selection changes refresh the preview.
        IsInit = False
        Accept.Focus()
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ' ObjKey doubles as the help topic key.
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

End Class
