' Builds a vertical profile along a path: the user either picks a curve (PikObj) or two points
' (PikPts), and IntersectObjs fence-selects objects on the checked layers, collects their crossing
' points with elevations in PlnPts, sorts them from the path start and turns them into
' distance/elevation pairs in ProPts. Those pairs fill the elevation boxes, and through the two
' Validated handlers the grid extents. Accept then draws the plan points if asked, calls the
' ComDrawing steps in order to build a block named after the profile, closes the form and inserts
' that block at a picked point. Grid and text settings are read from the registry on load and
' written back on close.
#Region " Imports "

Imports TD = Teigha
Imports BR = Bricscad

#End Region
Public Class ProObjects

#Region " Private "

  ''' <summary>
  ''' Plan-view intersection points carrying their elevation in Z, filled by IntersectObjs and
  ''' sorted by distance from the start of the path.
  ''' </summary>
  Private PlnPts As New List(Of TD.Geometry.Point3d)
  ''' <summary>
  ''' Profile points where X is the running distance along the sorted plan points and Y is the
  ''' elevation; they drive the grid extents and the drawn profile line.
  ''' </summary>
  Private ProPts As New List(Of TD.Geometry.Point2d)
  ''' <summary>
  ''' Registry section for this form's checkbox settings, also used as the help topic key.
  ''' </summary>
  Private ObjKey As String = "ProIntObj"

#End Region
#Region " Private "

  ''' <summary>
  ''' All work, including the block reference inserted after the form closes, runs in one
  ''' transaction; if the final pick is cancelled the plan points are still committed but no
  ''' reference is inserted.
  ''' </summary>
  Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click

    Using Trans As TD.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction

      Dim BlkTblRcd As TD.DatabaseServices.BlockTableRecord = ModelSpace(ActDbs, TD.DatabaseServices.OpenMode.ForWrite)

      'Draw the plan view points

      If DrwPts.Checked And PlnPts.Count > 0 Then
        For Each PlnPt As TD.Geometry.Point3d In PlnPts
          Dim DbPnt3d As New TD.DatabaseServices.DBPoint(PlnPt)
          DbPnt3d.SetDatabaseDefaults()
          BlkTblRcd.AppendEntity(DbPnt3d)
          Trans.AddNewlyCreatedDBObject(DbPnt3d, True)
        Next
      End If

      'Profile: set up a block table record to save the profile grid and text into

      BlockAudit(ActDbs)

      'Profile: Parameters for the block definition

      Dim ProNamStr As String = Me.ProNam.Text
      ' The grid corners come from the four grid boxes, which HorInt_Validated and
      ' VerInt_Validated fill from the profile.
      Dim GrdLefPnt As New TD.Geometry.Point3d(ToDouble(GrdLft.Text), ToDouble(GrdBot.Text), 0.0)
      Dim GrdRgtPnt As New TD.Geometry.Point3d(ToDouble(GrdRgt.Text), ToDouble(GrdTop.Text), 0.0)

      'Profile: Draw grid & text elements in world coordinates, then insert the whole block with a specific scale

      ComDrawing.DrawInit(ProNamStr, ToDouble(VerScl.Text))
      ' The calls run in order: init with the name and vertical scale, then the grid and text
      ' layers and text height, then the grid, then the profile line from ProPts in the current
      ' colour index with the Continuous linetype; the later BlkTbl(ProNamStr) lookup relies on a
      ' block of that name existing by then.
      ComDrawing.DrawSetParms(GrdLay.Text, TxtLay.Text, ToDouble(TxtHgt.Text))
      ComDrawing.DrawGrid(ProNamStr, GrdLefPnt, GrdRgtPnt, New TD.Geometry.Point3d(ToDouble(HorInt.Text), ToDouble(VerInt.Text), 0.0))
      ComDrawing.DrawView(ProNamStr, Me.ProPts, ActDbs.Cecolor.ColorIndex, TD.DatabaseServices.ObjectId.Null, "Continuous")

      'Now that is all finished and ready to go, hide the window and pause so we can adjust the view ...

      Me.Opacity = 0
      ' Setting Opacity to 0 before closing hides the window at once, and DoEvents lets the screen
      ' repaint so the drawing is visible for the pick.
      Me.Close()

      DoEvents()

      'Pause the session
      Dim Prs As New BR.EditorInput.PromptPointOptions(vbCrLf & "DS> Pick Lower Left Point:")
      Dim Prx As BR.EditorInput.PromptPointResult = ActEdt.GetPoint(Prs)

      ' The block reference is only inserted on OK.
      If Prx.Status = BR.EditorInput.PromptStatus.OK Then

        Dim BlkTbl As TD.DatabaseServices.BlockTable = ActDbs.BlockTableId.GetObject(TD.DatabaseServices.OpenMode.ForRead)
        Dim BlkDef As TD.DatabaseServices.BlockTableRecord = BlkTbl(ProNamStr).GetObject(TD.DatabaseServices.OpenMode.ForRead, False)

        ' The reference uses unit scale, so any scaling comes from the block contents as drawn.
        Using BlkRef As New TD.DatabaseServices.BlockReference(Prx.Value, BlkTbl(ProNamStr))
          BlkRef.SetDatabaseDefaults()
          BlkRef.ScaleFactors = New TD.Geometry.Scale3d(1, 1, 1)
          BlkTblRcd.AppendEntity(BlkRef)
          Trans.AddNewlyCreatedDBObject(BlkRef, True)
        End Using

      End If

      'Finished

      Trans.Commit()

    End Using

  End Sub

  Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click

    Me.Close()

  End Sub

  ''' <summary>
  ''' The grid always starts at distance 0; its right edge is the last profile point's X passed to
  ''' RoundBy with the horizontal interval. IntersectObjs also calls this directly with Nothing
  ''' arguments, which are not used.
  ''' </summary>
  Private Sub HorInt_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles HorInt.Validated

    Me.GrdLft.Text = "0.00"

    If ProPts.Count > 0 Then
      Me.GrdRgt.Text = RoundBy(ProPts.Item(ProPts.Count - 1).X, 0.0 + ToDouble(HorInt.Text)).ToString("0.00")
    End If

  End Sub

  ''' <summary>
  ''' Clears both point lists and disables Accept first, so a cancelled or empty selection leaves
  ''' Accept off until a profile exists. PntLst is the fence path; its first point is where
  ''' distances are measured from.
  ''' </summary>
  Private Sub IntersectObjs(ByVal PntLst As List(Of TD.Geometry.Point3d),
                            ByVal IgnOid As TD.DatabaseServices.ObjectId)

    PlnPts.Clear()
    ProPts.Clear()
    Me.Accept.Enabled = False

    'Get the selected layers to draw and build an array of type TypedValues from them

    Dim SelLayNam As String = String.Empty

    ' Checked layer names are joined with commas into a single layer filter, e.g. ROAD and KERB
    ' give "ROAD,KERB".
    For Each LayNam As String In ProLay.CheckedItems
      SelLayNam &= IIf(SelLayNam.Length > 0, ",", String.Empty)
      SelLayNam &= LayNam
    Next

    Dim SelLayFil As New List(Of TD.DatabaseServices.TypedValue)
    SelLayFil.Add(New TD.DatabaseServices.TypedValue(TD.DatabaseServices.DxfCode.LayerName, SelLayNam))
    Dim SelLayObj As New BR.EditorInput.SelectionFilter(SelLayFil.ToArray)

    'Select all objects crossed by the fence that are on the active layers

    Dim SelFen As BR.EditorInput.PromptSelectionResult = ActEdt.SelectFence(ToCollection(PntLst), SelLayObj)

    ' On any other status the lists stay empty, so the block below is skipped as well.
    If SelFen.Status = BR.EditorInput.PromptStatus.OK Then

      Using Trans As TD.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction

        For Each Enty As BR.EditorInput.SelectedObject In SelFen.Value

          'Ignore the actual path object itself

          If Not Enty.ObjectId.Equals(IgnOid) Then

            Dim AcEnt As TD.DatabaseServices.Entity = Enty.ObjectId.GetObject(TD.DatabaseServices.OpenMode.ForRead)

            'Get the intersection points of the lines in the plan view, and save them for later

            For Each Res As BR.EditorInput.PickPointDescriptor In CType(Enty, BR.EditorInput.FenceSelectedObject).GetIntersectionPoints

              'Convert the point to the current elevation of the path

              Dim IntPnt As TD.Geometry.Point3d = Res.PointOnLine

              If Not PlnPts.Contains(IntPnt) Then

                If TypeOf AcEnt Is TD.DatabaseServices.Polyline Then

                  ' A polyline has a single elevation, so the fence point's Z is set to it.
                  SetElevAbsolute(IntPnt, CType(AcEnt, TD.DatabaseServices.Polyline).Elevation)

                Else

                  ' Other curves: the fence point is mapped to a parameter and back to get the
                  ' curve's own point with its Z. If that throws, including when the entity is not
                  ' a Curve, the nearest object snap is used, and an origin result is treated as
                  ' no snap, keeping the fence point.
                  Try

                    Dim AcCrv As TD.DatabaseServices.Curve = TryCast(AcEnt, TD.DatabaseServices.Curve)

                    Dim ParVal As Double = AcCrv.GetParameterAtPoint(IntPnt)

                    IntPnt = AcCrv.GetPointAtParameter(ParVal)

                  Catch ex As Exception

                    Dim NotPnt As TD.Geometry.Point3d = GetOsnap(ActEdt, IntPnt, "_nea", True)

                    If Not NotPnt.Equals(TD.Geometry.Point3d.Origin) Then IntPnt = NotPnt

                  End Try

                End If

                'Check whether to ignore the zero elevations

                If Not (IgnZer.Checked And IntPnt.Z = 0.0) Then
                  ' With IgnZer checked, points lying exactly at Z = 0 are dropped.
                  PlnPts.Add(IntPnt)
                End If

              End If


            Next

          End If

        Next

        Trans.Commit()

      End Using

      ' Sorting by distance from the first path point puts the crossings in order along the path
      ' before distances are accumulated.
      SortByDist(PlnPts, PntLst.Item(0))

      ProPts.Clear()

      Dim RelDia As Double = 0.0

      If PlnPts.Count > 0 Then

        ' The first crossing sits at distance 0 with its own elevation.
        ProPts.Add(New TD.Geometry.Point2d(0.0, PlnPts(0).Z))

        For Num As Integer = 1 To PlnPts.Count - 1

          ' Distance adds up between consecutive sorted points, not along the path itself.
          ' Example: points at (0,0,5), (3,4,5) and (3,10,5) give profile points (0,5), (5,5) and
          ' (11,5).
          RelDia += Distance(PlnPts(Num - 1), PlnPts(Num), False)

          'Then set up the profile

          Dim ProPnt As New TD.Geometry.Point2d(RelDia, PlnPts(Num).Z)

          ' A repeated distance/elevation pair is added only once.
          If Not ProPts.Contains(ProPnt) Then ProPts.Add(ProPnt)

        Next

      End If

    End If

    If ProPts.Count > 0 Then

      Dim MinPnt As TD.Geometry.Point3d
      Dim MaxPnt As TD.Geometry.Point3d

      PntExtents(To3D(ProPts), MinPnt, MaxPnt)

      ' Tag keeps the unrounded value; VerInt_Validated reads the two-decimal Text instead.
      ElvMin.Tag = MinPnt.Y
      ElvMin.Text = Format(ElvMin.Tag, "0.00")
      ElvMax.Tag = MaxPnt.Y
      ElvMax.Text = Format(ElvMax.Tag, "0.00")

      ' A horizontal and vertical intervals

      HorInt_Validated(Nothing, Nothing)
      VerInt_Validated(Nothing, Nothing)

      Me.Accept.Enabled = True

    End If

  End Sub

  ''' <summary>
  ''' Grid and text settings are stored under "SecGenSet" and the checkbox flags under ObjKey;
  ''' MainForm_Load reads the same keys.
  ''' </summary>
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "HorInt", HorInt.Text)
    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "VerInt", VerInt.Text)
    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "VerScl", VerScl.Text)
    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "GrdLay", GrdLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "TxtLay", TxtLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", "SecGenSet", "TxtHgt", TxtHgt.Text)

    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwPts", DrwPts.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)

  End Sub

  ''' <summary>
  ''' The literal defaults apply when the registry holds no value yet.
  ''' </summary>
  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    'Theming

    If SupExtEditor.DarkTheme(ActEdt) Then SetDark(Me)
    ' The title is prefixed only when no debugger is attached.
    If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

    HorInt.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "HorInt", "10.0")
    VerInt.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "VerInt", "10.0")
    VerScl.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "VerScl", "1.0")
    GrdLay.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "GrdLay", "0")
    TxtLay.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "TxtLay", "0")
    TxtHgt.Text = SupExtRegistry.RegGetValue("MapWorks", "SecGenSet", "TxtHgt", "0.5")

    DrwPts.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwPts", False)
    IgnZer.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IgnZer", True)

    'Set up the sample layers

    Using Trans As TD.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction

      ' Each layer is listed and checked according to the Boolean that LayerVisDictionary returns
      ' for it.
      For Each LayDic As KeyValuePair(Of String, Boolean) In LayerVisDictionary(ActDbs, False)

        Dim ItmNdx As Integer = Me.ProLay.Items.Add(LayDic.Key)

        Me.ProLay.SetItemChecked(ItmNdx, LayDic.Value)

      Next

      'Set up the drawing layers

      Dim LayLst As List(Of String) = LayerList(ActDbs, False)

      Me.GrdLay.Items.AddRange(LayLst.ToArray)
      Me.TxtLay.Items.AddRange(LayLst.ToArray)

      'Add template data values

      Me.ProNam.Text = DateTimeKey(Nothing)

    End Using

  End Sub

  ''' <summary>
  ''' Only Curve-derived entities can be picked. Their points become the fence, and the curve's own
  ''' ObjectId is passed so the path does not intersect itself; it stays highlighted while the
  ''' intersections run.
  ''' </summary>
  Private Sub PikObj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PikObj.Click

    Dim Pmt As New BR.EditorInput.PromptEntityOptions(vbLf & "DS> Select Profile Path:")

    Pmt.SetRejectMessage(vbLf & "DS> Selection Error !")
    Pmt.AddAllowedClass(GetType(TD.DatabaseServices.Curve), False)

    Dim Enty As BR.EditorInput.PromptEntityResult = ActEdt.GetEntity(Pmt)

    If Enty.Status = BR.EditorInput.PromptStatus.OK Then

      Using Trans As TD.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction

        Dim AcCrv As TD.DatabaseServices.Curve = Enty.ObjectId.GetObject(TD.DatabaseServices.OpenMode.ForRead)

        AcCrv.Highlight()

        IntersectObjs(SupExtEntity.Points(AcCrv, -1.0), AcCrv.ObjectId)

        AcCrv.Unhighlight()

        Trans.Commit()

      End Using

    End If

    DoEvents()

  End Sub

  '=====

  Private Sub PikPts_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PikPts.Click

    'The highest and lowest elevations are found by the crossing selection, not from interactive input by the user

    FormHide(ActEdt, Me, False)

    ' Two picked points form a straight fence with no object to ignore. The form is hidden for the
    ' picks and shown again whether or not both succeed.
    Dim Pmt As New BR.EditorInput.PromptPointOptions(vbCrLf & "DS> Starting Point:")
    Dim RetPnt As BR.EditorInput.PromptPointResult = ActEdt.GetPoint(Pmt)

    If RetPnt.Status = BR.EditorInput.PromptStatus.OK Then


      Dim Pmt2 As New BR.EditorInput.PromptPointOptions(vbCrLf & "DS> Ending Point:")
      Pmt2.UseBasePoint = True
      Pmt2.BasePoint = RetPnt.Value
      Dim RetPnt2 As BR.EditorInput.PromptPointResult = ActEdt.GetPoint(Pmt2)

      If RetPnt2.Status = BR.EditorInput.PromptStatus.OK Then

        'Send the points to perform intersections

        Dim PntLst As New List(Of TD.Geometry.Point3d)

        PntLst.Add(RetPnt.Value)
        PntLst.Add(RetPnt2.Value)

        IntersectObjs(PntLst, TD.DatabaseServices.ObjectId.Null)

      End If

    End If

    FormShow(ActEdt, Me, False)

  End Sub

  ''' <summary>
  ''' Checks every layer in the sample list.
  ''' </summary>
  Private Sub SelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelAll.Click

    For Num As Integer = 0 To ProLay.Items.Count - 1

      ProLay.SetItemChecked(Num, True)

    Next

  End Sub

  ''' <summary>
  ''' Unchecks every layer in the sample list.
  ''' </summary>
  Private Sub SelNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelNon.Click

    For Num As Integer = 0 To Me.ProLay.Items.Count - 1

      Me.ProLay.SetItemChecked(Num, False)

    Next

  End Sub

  '=====

  Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click

    ' Help is keyed by ObjKey.
    ShowHelp(ActEdt, ObjKey)

  End Sub

  ''' <summary>
  ''' Grid top and bottom come from the displayed maximum and minimum elevations, passed to RoundBy
  ''' with the vertical interval as a positive step for the top and a negative one for the bottom.
  ''' </summary>
  Private Sub VerInt_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles VerInt.Validated

    Me.GrdTop.Text = RoundBy(ToDouble(Me.ElvMax.Text), 0.0 + ToDouble(VerInt.Text)).ToString("0.00")
    Me.GrdBot.Text = RoundBy(ToDouble(Me.ElvMin.Text), 0.0 - ToDouble(VerInt.Text)).ToString("0.00")

  End Sub

#End Region

End Class
