' Samples elevations from checked surfaces along a picked path and draws them as a profile grid
' placed as a block. The user either picks an entity or two points to form the path;
' PolyPathSample then fills WrkCol, DrwLst and the station/elevation bounds, which the grid fields
' and Accept_Click read afterwards. Sampling must run before Accept, because Accept only draws
' what the last sample left in those lists. The form's settings go to the registry on closing and
' are read back on loading.
Imports System.Collections.Generic
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Brx = Bricscad
Public Class ProSample
  ''' <summary>
  ''' Used both as the registry section for this form's own settings and as the help key.
  ''' </summary>
  Private ObjKey As String = "ProSmpSur"

  Private OrgOfs As Double = 0

  ''' <summary>
  ''' Station and elevation bounds over every surface of the last sample, so the grid encloses all
  ''' the profile lines together.
  ''' </summary>
  Private MinSta As Double
  Private MaxSta As Double
  Private MinElv As Double
  Private MaxElv As Double

  Private Structure ProPntType
    Dim LayNam As String
    Dim PntLoc As Point3d
  End Structure
  ''' <summary>
  ''' One entry per sampled point that got an elevation, carrying the surface name as its layer;
  ''' drawn as points on Accept when DrwPts is checked.
  ''' </summary>
  Private DrwLst As New List(Of ProPntType)

  ''' <summary>
  ''' One list of station/elevation points per checked surface that gave any elevation, in station
  ''' order.
  ''' </summary>
  Private WrkCol As New List(Of List(Of Point2d))

#Region "Project Sample"

#Region "Project Sample - Parts"

  ''' <summary>
  ''' Everything is created in one transaction, so the points, grid, profile lines and block
  ''' reference are committed together. If the final point pick is cancelled, the drawn block is
  ''' still committed but no reference to it is inserted.
  ''' </summary>
  Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
    Using TrnMgr As Transaction = ActDbs.TransactionManager.StartTransaction
      Dim BlkTblRcd As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

      If DrwPts.Checked = True Then
        For Each PntItm As ProPntType In DrwLst
          Dim TmpPnt As New DBPoint
          TmpPnt.SetDatabaseDefaults()
          TmpPnt.Position = PntItm.PntLoc
          ' Each point goes on a layer named after the surface it was sampled from.
          TmpPnt.LayerId = LayerAdd(ActDbs, PntItm.LayNam, -1)
          BlkTblRcd.AppendEntity(TmpPnt)
          TrnMgr.AddNewlyCreatedDBObject(TmpPnt, True)
        Next
      End If

      BlockAudit(ActDbs)

      Dim StrLnk As String = ProNam.Text
      Dim PntMin As New Point3d(ToDouble(GrdLft.Text), ToDouble(GrdBot.Text), 0)
      Dim PntMax As New Point3d(ToDouble(GrdRgt.Text), ToDouble(GrdTop.Text), 0)
      Dim ColTmp As New List(Of Long) From {7, 1, 5, 6, 3}

      DrawInit(StrLnk, ToDouble(VerScl.Text))
      DrawSetParms(GrdLay.Text, TxtLay.Text, ToDouble(TxtHgt.Text))

      ' The grid extents come from the Grd* fields, which PolyPathSample fills through the two
      ' Validated handlers after each sample.
      DrawGrid(StrLnk, PntMin, PntMax, New Point3d(ToDouble(HorInt.Text), ToDouble(VerInt.Text), 0))

      Dim ColNdx As Byte = 0
      ' Each sampled surface gets its own profile line. The colour index steps up for each and
      ' goes back to 0 once it passes the list size.
      For Each CurItm As List(Of Point2d) In WrkCol
        DrawView(StrLnk, CurItm, ColNdx, ObjectId.Null, "Continuous")
        ColNdx = CByte(IIf(ColNdx < ColTmp.Count, ColNdx + 1, 0))
      Next

      ' The form is hidden and closed before the pick so it no longer covers the drawing while the
      ' user places the profile.
      Opacity = 0
      Me.Close()
      DoEvents()

      Dim PntOpt As New Brx.EditorInput.PromptPointOptions(vbCrLf + "DS> Pick Lower Left Point:")
      Dim PntRes As Brx.EditorInput.PromptPointResult = ActEdt.GetPoint(PntOpt)
      If PntRes.Status = Brx.EditorInput.PromptStatus.OK Then
        Dim BlkTmp As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)
        ' Looks up the block table entry named StrLnk, the same name passed to every Draw call
        ' above.
        Dim BlkTrc As BlockTableRecord = BlkTmp(StrLnk).GetObject(OpenMode.ForRead, False)
        Using BrfIns As New BlockReference(PntRes.Value, BlkTmp(StrLnk))
          BrfIns.SetDatabaseDefaults()
          BrfIns.ScaleFactors = New Scale3d(1, 1, 1)
          BlkTblRcd.AppendEntity(BrfIns)
          TrnMgr.AddNewlyCreatedDBObject(BrfIns, True)
        End Using
      End If

      TrnMgr.Commit()
    End Using
  End Sub
  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    Me.Close()
  End Sub
  Private Sub HelpShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpShow.Click
    ShowHelp(ActEdt, ObjKey)
  End Sub
  ''' <summary>
  ''' The grid starts at station 0 and ends at MaxSta passed through RoundBy with the horizontal
  ''' interval.
  ''' </summary>
  Private Sub HorInt_Validated(sender As Object, e As System.EventArgs) Handles HorInt.Validated
    GrdLft.Text = "0.00"
    GrdRgt.Text = RoundBy(MaxSta, +ToDouble(HorInt.Text)).ToString("0.00")
  End Sub
  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    ' Grid and text settings share the SecGenSet section, while the sample spacing and point
    ' option are kept under this form's own key.
    RegPutValue("MapWorks", "SecGenSet", "HorInt", HorInt.Text)
    RegPutValue("MapWorks", "SecGenSet", "VerInt", VerInt.Text)
    RegPutValue("MapWorks", "SecGenSet", "VerScl", VerScl.Text)
    RegPutValue("MapWorks", "SecGenSet", "GrdLay", GrdLay.Text)
    RegPutValue("MapWorks", "SecGenSet", "TxtLay", TxtLay.Text)
    RegPutValue("MapWorks", "SecGenSet", "TxtHgt", TxtHgt.Text)

    RegPutValue("MapWorks", ObjKey, "SmpDis", SmpDis.Text)

    RegPutValue("MapWorks", ObjKey, "DrwPts", DrwPts.Checked)
  End Sub
  Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    If DarkTheme(ActEdt) = True Then SetDark(Me)

    If Debugger.IsAttached = False Then
      Me.Text = "MapWorks " + Me.Text
    End If

    HorInt.Text = RegGetValue("MapWorks", "SecGenSet", "HorInt", "10.0")
    VerInt.Text = RegGetValue("MapWorks", "SecGenSet", "VerInt", "10.0")
    VerScl.Text = RegGetValue("MapWorks", "SecGenSet", "VerScl", "1.0")
    GrdLay.Text = RegGetValue("MapWorks", "SecGenSet", "GrdLay", "0")
    TxtLay.Text = RegGetValue("MapWorks", "SecGenSet", "TxtLay", "0")
    TxtHgt.Text = RegGetValue("MapWorks", "SecGenSet", "TxtHgt", "0.5")

    SmpDis.Text = RegGetValue("MapWorks", ObjKey, "SmpDis", "10.0")

    ' The stored value is read with a Boolean default, matching the Checked value written on
    ' closing.
    DrwPts.Checked = RegGetValue("MapWorks", ObjKey, "DrwPts", False)

    Using Tm As Transaction = ActDbs.TransactionManager.StartTransaction
      ProNam.Text = DateTimeKey(Nothing)

      GrdLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
      SurLst.Items.AddRange(KeyArray(Surfaces.GetNameDict))
    End Using

    ' A surface whose name matches the drawing's file name, ignoring case, is pre-checked, and a
    ' lone surface is always checked. The selection is cleared afterwards without touching the
    ' checks.
    If SurLst.Items.Count > 0 Then
      Dim DwgNam As String = IO.Path.GetFileNameWithoutExtension(DwgName(ActEdt))
      For CurNdx As Integer = 0 To SurLst.Items.Count - 1
        If SurLst.Items(CurNdx).ToString.ToUpper = DwgNam.ToUpper Then SurLst.SetItemChecked(CurNdx, True)
      Next

      If SurLst.Items.Count = 1 Then SurLst.SetItemChecked(0, True)

      SurLst.SelectedIndex = -1
    End If
  End Sub
  Private Sub PikObj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PikObj.Click
    ' Sampling needs at least one checked surface, since the loop in PolyPathSample walks only the
    ' checked items.
    If SurLst.CheckedItems.Count > 0 Then
      FormHide(ActEdt, Me, False)

      Dim PntOpt As New Brx.EditorInput.PromptEntityOptions(vbLf + "DS> Select Profile Path:")
      PntOpt.SetRejectMessage(vbLf + "DS> Selection Error !")
      Dim PntRes As Brx.EditorInput.PromptEntityResult = ActEdt.GetEntity(PntOpt)
      If PntRes.Status = Brx.EditorInput.PromptStatus.OK Then
        Using Tm As Transaction = ActDbs.TransactionManager.StartTransaction
          ' The picked entity's vertex list becomes the path; the form is shown again whether or
          ' not the pick succeeded.
          Dim PntLst As List(Of Point3d) = SupExtEntity.Points(PntRes.ObjectId.GetObject(OpenMode.ForRead), -1)
          PolyPathSample(PntLst)
          Tm.Commit()
        End Using
      End If

      FormShow(ActEdt, Me, False)
    Else
      MsgBox("No Surfaces Selected", MsgBoxStyle.Exclamation, Me.Text)
    End If
  End Sub
  Private Sub PikPts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PikPts.Click
    FormHide(ActEdt, Me, False)

    Dim PntOpt As New Brx.EditorInput.PromptPointOptions(vbCrLf + "DS> Starting Point:")
    ' Two picks give a straight two-vertex path; the second pick is rubber-banded from the first.
    Dim PntLocCrnStrtRes As Brx.EditorInput.PromptPointResult = ActEdt.GetPoint(PntOpt)
    If PntLocCrnStrtRes.Status = Brx.EditorInput.PromptStatus.OK Then
      Dim PntEndOpt As New Brx.EditorInput.PromptPointOptions(vbCrLf + "DS> Ending Point:")
      PntEndOpt.UseBasePoint = True
      PntEndOpt.BasePoint = PntLocCrnStrtRes.Value
      Dim PntLocCrnEndRes As Brx.EditorInput.PromptPointResult = ActEdt.GetPoint(PntEndOpt)
      If PntLocCrnEndRes.Status = Brx.EditorInput.PromptStatus.OK Then
        Dim PntLst As New List(Of Point3d)
        PntLst.Add(PntLocCrnStrtRes.Value)
        PntLst.Add(PntLocCrnEndRes.Value)

        Using Tm As Transaction = ActDbs.TransactionManager.StartTransaction
          PolyPathSample(PntLst)
          Tm.Commit()
        End Using
      End If
    End If

    FormShow(ActEdt, Me, False)
  End Sub
  Private Sub SelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelAll.Click
    For CurNdx As Integer = 0 To SurLst.Items.Count - 1
      SurLst.SetItemChecked(CurNdx, True)
    Next
  End Sub
  Private Sub SelNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelNon.Click
    For CurNdx As Integer = 0 To SurLst.Items.Count - 1
      SurLst.SetItemChecked(CurNdx, False)
    Next
  End Sub
  Private Sub SmpPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SmpPik.Click
    Dim DisOpt As New Brx.EditorInput.PromptDistanceOptions(vbCrLf + "DS> Sample Distance:")
    DisOpt.AllowZero = False
    DisOpt.AllowNegative = False
    Dim DisRes As Brx.EditorInput.PromptDoubleResult = ActEdt.GetDistance(DisOpt)
    ' The distance is shown rounded to a whole number, so a pick of 12.6 becomes 13.
    If DisRes.Status = Brx.EditorInput.PromptStatus.OK Then SmpDis.Text = DisRes.Value.ToString("0")
  End Sub
  Private Sub VerInt_Validated(sender As Object, e As System.EventArgs) Handles VerInt.Validated
    ' The top uses a positive interval and the bottom a negative one in RoundBy, keeping the
    ' elevation range inside the grid.
    GrdTop.Text = RoundBy(ToDouble(ElvMax.Text), +ToDouble(VerInt.Text)).ToString("0.00")
    GrdBot.Text = RoundBy(ToDouble(ElvMin.Text), -ToDouble(VerInt.Text)).ToString("0.00")
  End Sub

#End Region

#Region "Project Sample - Functions"

  ''' <summary>
  ''' Builds a flat polyline from the path, works out the stations to sample, then for each checked
  ''' surface reads an elevation at every station. Stations, elevations and bounds all restart here,
  ''' so each call replaces the previous sample.
  ''' </summary>
  Private Sub PolyPathSample(ByVal PntLst As List(Of Point3d))
    WrkCol.Clear()
    DrwLst.Clear()

    MinSta = Double.MaxValue
    MaxSta = Double.MinValue
    MinElv = Double.MaxValue
    MaxElv = Double.MinValue

    Dim PntInc As Double = ToDouble(SmpDis.Text)
    Dim DisLst As New List(Of Double)

    ' Vertices are added with zero bulge, so the path is straight segments between the given
    ' points and its Z values are dropped.
    Dim PlnTmp As Polyline = New Polyline(PntLst.Count)

    For PntNdx As Integer = 0 To PntLst.Count - 1
      PlnTmp.AddVertexAt(PntNdx, To2D(PntLst(PntNdx)), 0, 0, 0)
    Next

    DisLst.Add(0)
    If PntInc > 0 Then
      ' Stations run 0, PntInc, 2·PntInc and so on up to the path length, then the length itself
      ' unless the last step reached it (to within the rounding of the summed steps, which then
      ' gives way to the length). With a length of 25 and a spacing of 10 this gives 0, 10, 20,
      ' 25. A spacing of zero or less leaves only the two ends.
      For StpDis As Double = PntInc To PlnTmp.Length Step PntInc
        DisLst.Add(StpDis)
      Next
    End If
    If PlnTmp.Length - DisLst(DisLst.Count - 1) < 0.000001 Then DisLst(DisLst.Count - 1) = PlnTmp.Length Else DisLst.Add(PlnTmp.Length)

    ' Each path vertex's own station is added so the profile breaks at every bend. Vertices at 0,
    ' 15 and 25 with a spacing of 10 give 0, 10, 20, 25 plus 15, sorted to 0, 10, 15, 20, 25.
    For Each CurPnt As Point3d In PntLst
      Dim TmpDis As Double = PlnTmp.GetDistAtPoint(SupExtPoint3d.Flattened(CurPnt, 0.0))
      If DisLst.Contains(TmpDis) = False Then DisLst.Add(TmpDis)
    Next
    DisLst.Sort()

    Dim PntTmp As New List(Of Point3d)

    Dim ProPnt As New ProPntType

    ' Each surface is activated only for its own pass and deactivated afterwards.
    For Each SurNam As String In SurLst.CheckedItems
      Dim StrTim As Date = Now

      Surfaces.Activate(SurNam)

      Dim TmpLst As New List(Of Point2d)

      ProgressInit(ActEdt, SurNam, DisLst.Count)

      For Each DisItm As Double In DisLst
        Dim PntItm As Point3d = PlnTmp.GetPointAtDist(DisItm)
        Dim ElvItm As Double = Surfaces.ElevAtPoint(PntItm, SurNam)
        ' A returned elevation of -32767 is skipped, so that station gets no profile vertex, no
        ' point and no effect on the bounds.
        If ElvItm <> -32767 Then
          SetElevAbsolute(PntItm, ElvItm)

          MinSta = Math.Min(MinSta, DisItm)
          MaxSta = Math.Max(MaxSta, DisItm)
          MinElv = Math.Min(MinElv, ElvItm)
          MaxElv = Math.Max(MaxElv, ElvItm)

          TmpLst.Add(New Point2d(DisItm, PntItm.Z))

          ProPnt.LayNam = SurNam
          ProPnt.PntLoc = PntItm
          ' ProPnt is a structure, so Add stores a copy and reusing the same variable for the next
          ' point leaves earlier entries unchanged.
          DrwLst.Add(ProPnt)
        End If
        ProgressBump(ActEdt)
      Next

      ProgressStop(ActEdt)
      EchoString(ActEdt, "DS> Surface [" + SurNam + "] ... " + Now.Subtract(StrTim).TotalSeconds.ToString("0.000 Seconds"), True)
      DoEvents()

      ' A surface that returned no elevations adds no list, so WrkCol can hold fewer lists than
      ' there are checked surfaces.
      If TmpLst.Count > 0 Then WrkCol.Add(TmpLst)

      Surfaces.Deactivate()
    Next

    ' The bounds and grid fields are updated, and Accept is switched on, only when some surface
    ' returned an elevation.
    If WrkCol.Count > 0 Then
      ElvMin.Tag = MinElv
      ElvMin.Text = Format(ElvMin.Tag, "0.00")
      ElvMax.Tag = MaxElv
      ElvMax.Text = Format(ElvMax.Tag, "0.00")

      ' Calling both handlers directly recomputes the grid edges from the new station and
      ' elevation bounds.
      HorInt_Validated(Nothing, Nothing)
      VerInt_Validated(Nothing, Nothing)

      Accept.Enabled = True
    End If
  End Sub

#End Region

#End Region

End Class
