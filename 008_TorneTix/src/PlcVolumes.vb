Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

''' <summary>
''' A window that lists contour areas, layer volumes and cumulative storage for a set of polylines,
''' and inserts a stage–volume graph block.
''' </summary>
Public Class PlcVolumes
#Region " Structure "
  'Store average contour area data.
  Private Structure AverageArea
    ''' <summary>
    ''' RecAre is the area at this elevation, and AvgAre is its mean with the area one level down.
    ''' CmpThk is the gap to that level, and StaDep is the height above the lowest level. RecVol is
    ''' the layer volume and TotVol the running total.
    ''' </summary>
    Dim RecAre As Double
    Dim AvgAre As Double
    Dim CmpThk As Double
    Dim StaDep As Double
    Dim RecVol As Double
    Dim TotVol As Double
  End Structure

  'Store contour volume data.
  Private Structure ContVolume
    Dim CmpThk As Double
    Dim StaDep As Double
    Dim RecVol As Double
    Dim TotVol As Double
  End Structure
#End Region

#Region " Declarations "
  ''' <summary>
  ''' Used both as the registry subkey for saved toolbar values and as the help topic key.
  ''' </summary>
  Private ObjKey As String = "PlcVolCal"
  Private GraRec As SupGenDouble.DoublePair = Nothing
  Private GraLst As New List(Of SupGenDouble.DoublePair)
  ''' <summary>
  ''' Set before the form loads. In Load, assigning it to GrpLst.Text selects the matching group,
  ''' which fires processing.
  ''' </summary>
  Public UseGrp As String = ""
#End Region

#Region " Form Events "
  Private Sub Cancel_Click(sender As Object, e As EventArgs)
    Close()
  End Sub

  Private Sub GrpLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GrpLst.SelectedIndexChanged
    ' Nothing is processed when no group name is shown.
    If SupExtStrings.IsValid(GrpLst.Text) Then
      'Group name from selected item.
      Dim GrpNam As String = "DSCG_" & GrpLst.Text

      'Set Database Transaction.
      Using T As Transaction = ActDbs.TransactionManager.StartTransaction
        'Get Group from selected Group name.
        Dim Grp As Group = SupExtGroup.GroupByName(GrpNam)
        'Process Group.
        ProcessSet(Grp.ObjectId)
        'Commit Transaction.
        T.Commit()
      End Using
    End If
  End Sub

  Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
    ' These settings are read back in MainForm_Load, which falls back to defaults when none are
    ' stored.
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TbrMth", TbrMth.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HorDiv", HorDiv.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvInc", ElvInc.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SclFac", SclFac.Text)
  End Sub

  Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    ' This works because Load sets KeyPreview, so the form sees the key before the focused control
    ' does.
    If e.KeyCode = Keys.Escape Then Close()
  End Sub

  Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    'Check Form Theme.
    If SupExtEditor.DarkTheme(ActEdt) Then
      SupExtControls.SetDark(Me)
    End If

    'Add Version to Text.
    If Debugger.IsAttached = False Then Text = "MapWorks " & Text

    'Set ToolBar Values.
    TbrMth.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TbrMth", "ContourArea")
    ' Default values apply until the form has been closed once.
    HorDiv.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "HorDiv", "1000")
    ElvInc.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvInc", "1.0")
    SclFac.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SclFac", "10.0")

    Using T As Transaction = ActDbs.TransactionManager.StartTransaction

      'Add groups to list.
      For Each GrpNam In SupExtGroup.GroupList
        ' The five-character group-name prefix is dropped for display. GrpLst_SelectedIndexChanged
        ' prepends "DSCG_" again to find the group.
        GrpLst.Items.Add(GrpNam.Substring(5))
      Next

      'Enable list
      GrpLst.Enabled = GrpLst.Items.Count > 0

      'End Transaction.
      T.Commit()
    End Using

    'Disable Graph button.
    GraStr.Enabled = False

    'Enable Form KeyDown.
    KeyPreview = True

    'If a Group was selected when it was drawn, select it on the combo list.
    If SupExtStrings.IsValid(UseGrp) Then GrpLst.Text = UseGrp
  End Sub

  Private Sub SelPol_Click(sender As Object, e As EventArgs) Handles SelPol.Click
    'Hide Form.
    Hide()
    ' The form stays hidden and disabled while the editor prompts. It is re-enabled and shown
    ' whatever the selection result.
    Enabled = False

    'Msg to User.
    ActEdt.WriteMessage(vbLf & "DS> Select Polylines ...")

    'Set Filter Data.
    Dim Filter As SelectionFilter
    Dim FilLst As New List(Of TypedValue)
    ' Only lightweight polylines can be picked, so every group member read later is a Polyline.
    FilLst.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
    Filter = New Bricscad.EditorInput.SelectionFilter(FilLst.ToArray)

    'Get Selection Set.
    Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(Filter)

    'Process Selection.
    If SelRes.Status = PromptStatus.OK Then
      'Reset Combo.
      GrpLst.SelectedIndex = -1

      'Initilize Group ObjectId.
      Dim GrpOid As ObjectId = ObjectId.Null

      'Set Database Transaction.
      Using T As Transaction = ActDbs.TransactionManager.StartTransaction

        'Add new Group.
        Dim GrpKey As String = SupExtDateTime.DateTimeKey(Nothing)
        ' A temporary group with a date-time key gathers the picked polylines, so the same
        ' group-based processing applies. It is erased before the commit, so it is not kept in the
        ' drawing.
        Dim Grp As Group = SupExtGroup.GroupAdd(GrpKey, "")

        'Add Selected ObjectIds to group.
        SupExtGroup.AddObjectIds(Grp, SelRes.Value.GetObjectIds)

        'Process Group.
        ProcessSet(Grp.ObjectId)

        'Erase the Group and release the object.
        Grp.Erase()
        Grp.Dispose()

        'Commit Transaction.
        T.Commit()
      End Using
    End If

    'Show user form.
    Enabled = True
    Show()
  End Sub

  Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
    SupExtEditor.ShowHelp(ActEdt, ObjKey)
  End Sub

  Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
    SupExtDataGrid.SendToBrowser(WrkGrd)
  End Sub

  Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
    SupExtDataGrid.SendToClipboard(WrkGrd)
  End Sub

  Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
    SupExtDataGrid.SendToExcel(WrkGrd, False)
  End Sub

  Private Sub TbrGra_Click_1(sender As Object, e As EventArgs) Handles TbrGra.Click
    ' A graph is only drawn once ProcessSet has produced data.
    If GraLst.Count > 0 Then GraphGenerate()
  End Sub

  Private Sub TbrMth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TbrMth.SelectedIndexChanged
    ' Switching method recomputes the currently selected group. The handler ignores its arguments,
    ' so passing Nothing is fine.
    If SupExtStrings.IsValid(GrpLst.Text) Then GrpLst_SelectedIndexChanged(Nothing, Nothing)
  End Sub

  Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
    SupExtDataGrid.SendToFile(WrkGrd)
  End Sub

  Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
    SupExtDataGrid.SendToTable(WrkGrd)
  End Sub

  Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
    SupExtDataGrid.SendToWord(WrkGrd, False)
  End Sub
#End Region

#Region " Methods "
  Private Sub ProcessSet(PrcOid As ObjectId)
    'Suspend WrkGrd Layout.
    WrkGrd.SuspendLayout()

    'Clean Work Grid.
    WrkGrd.Rows.Clear()
    ' Columns are rebuilt each time because the two methods lay out different columns.
    WrkGrd.Columns.Clear()

    'Clean Graph data.
    GraLst.Clear()

    ' The method is chosen by the exact combo text. Any other text leaves the grid empty.
    If TbrMth.Text = "ContourArea" Then
      'Add Columns
      SupExtDataGrid.ColumnAdd(WrkGrd, "Contour", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Area", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "AvgArea", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Thick", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Depth", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Volume", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Cumulative", GetType(System.Double), 6, "0.00")

      'Process Elevation Areas.
      For Each EleAre In ElevAreaData(PrcOid, Nothing)
        'Add Row.
        Dim RowIdx As Integer = WrkGrd.Rows.Add

        'Add Data.
        WrkGrd(0, RowIdx).Value = EleAre.Key
        WrkGrd(1, RowIdx).Value = EleAre.Value.RecAre

        ' The first row (index 0) has no lower contour, so only its elevation and area are filled
        ' in and the derived cells are greyed.
        If RowIdx > 0 Then
          WrkGrd(2, RowIdx).Value = EleAre.Value.AvgAre
          WrkGrd(3, RowIdx).Value = EleAre.Value.CmpThk
          WrkGrd(4, RowIdx).Value = EleAre.Value.StaDep
          WrkGrd(5, RowIdx).Value = EleAre.Value.RecVol
          WrkGrd(6, RowIdx).Value = EleAre.Value.TotVol
        Else
          'Nullify data on the new row.
          For i As Integer = 2 To WrkGrd.ColumnCount - 1
            WrkGrd(i, WrkGrd.Rows.Count - 1).Style.BackColor = Color.LightGray
          Next
        End If

        'Update Graph Record.
        GraRec.Item1 = EleAre.Key
        ' The first row's TotVol is zero, so the graph starts at zero storage at the lowest
        ' contour.
        GraRec.Item2 = EleAre.Value.TotVol
        GraLst.Add(GraRec)
      Next
    ElseIf TbrMth.Text = "TrueVolume" Then
      'Add Columns
      SupExtDataGrid.ColumnAdd(WrkGrd, "Elevation", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Thick", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Depth", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Volume", GetType(System.Double), 6, "0.00")
      SupExtDataGrid.ColumnAdd(WrkGrd, "Cumulative", GetType(System.Double), 6, "0.00")

      'Process Elevation Volumes.
      For Each ElvVol In ContVolData(PrcOid)
        'Add Row.
        Dim RowIdx As Integer = WrkGrd.Rows.Add

        'Add Data.
        WrkGrd(0, RowIdx).Value = ElvVol.Key

        If RowIdx > 0 Then
          WrkGrd(1, RowIdx).Value = ElvVol.Value.CmpThk
          WrkGrd(2, RowIdx).Value = ElvVol.Value.StaDep
          WrkGrd(3, RowIdx).Value = ElvVol.Value.RecVol
          WrkGrd(4, RowIdx).Value = ElvVol.Value.TotVol
        Else
          'Nullify data on the new row.
          For i As Integer = 1 To WrkGrd.ColumnCount - 1
            WrkGrd(i, WrkGrd.Rows.Count - 1).Style.BackColor = Color.LightGray
          Next
        End If

        'Update Graph Record.
        GraRec.Item1 = ElvVol.Key
        GraRec.Item2 = ElvVol.Value.TotVol
        GraLst.Add(GraRec)
      Next
    End If

    'Clear cells.
    WrkGrd.CurrentCell = Nothing

    'Adjust Columns Widths.
    WrkGrd.AutoResizeColumns()

    'Resume WrkGrd Layout.
    WrkGrd.ResumeLayout()

    'Enable Graph button.
    GraStr.Enabled = True
  End Sub

  ''' <summary>
  ''' Returns one record per distinct polyline elevation, keyed by elevation and added in ascending
  ''' order.
  ''' </summary>
  Private Function ElevAreaData(PrcOid As ObjectId, PikPnt As Point3d) As Dictionary(Of Double, AverageArea)
    'Initialize Polylines list.
    Dim PlyLst As New List(Of Polyline)

    'Add polylines on group to list.
    Select Case SupExtStrings.SplitLast(PrcOid.GetObject(OpenMode.ForRead).GetType.ToString, "")
      ' Only a Group is read. Any other object leaves the list empty, and the function then
      ' returns an empty dictionary. Group members are read as Polyline.
      Case "Group"
        Dim Grp As Group = PrcOid.GetObject(OpenMode.ForRead)
        For Each Oid As ObjectId In SupExtGroup.ObjectIds(Grp)
          Dim CurPol As Polyline = Oid.GetObject(OpenMode.ForRead)
          PlyLst.Add(CurPol)
        Next
    End Select

    'Initialize area results.
    ElevAreaData = New Dictionary(Of Double, AverageArea)

    'Find Contour Areas on Group.
    If PlyLst.Count > 0 Then
      Dim RecVol As Double
      Dim PrvAre As Double
      Dim PrvElv As Double
      Dim CumVol As Double

      'Initialize area results.
      Dim Elv_Vol As New Dictionary(Of Double, Double)

      'Initialize Elevations List.
      Dim ElevLst As New List(Of Double)

      'Obtain Elevations on polylines list.
      For Each Pol In PlyLst
        SupGenDouble.CheckAdd(ElevLst, Pol.Elevation)
      Next

      'Sort Elevations list.
      ElevLst.Sort()

      'Find Area at each elevation.
      For Each Elv In ElevLst
        'Initialize Coincident Elevation polyline count and reset area.
        Dim PolCnt As Integer = 0
        Dim Contvol As Double = 0.0#

        'Find how many polylines match the current elevation.
        For Each Pol In PlyLst
          ' Elevations are matched by exact Double equality, so contours meant to share a level
          ' must carry exactly the same Elevation value.
          If Pol.Elevation.Equals(Elv) Then
            'Add the "matching" polyline Area.
            Contvol = Pol.Area
            PolCnt += 1
          End If
        Next

        'Add Area and Elevation to the Result list.
        If PolCnt = 1 Then
          Elv_Vol.Add(Elv, Contvol)
        Else
          'Initialize a list of Curves.
          Dim CurLst As New List(Of Curve)

          For Each Pol In PlyLst
            If Pol.Elevation.Equals(Elv) Then
              'Add Coincident Elevation Curve polyline to Curves list.
              CurLst.Add(Pol)
            End If
          Next

          'Calculate Contour Volume.
          Contvol = 0.0#
          ' When several curves share one elevation, a curve enclosed by an even number of other
          ' curves adds its area, and a curve enclosed by an odd number subtracts it. For example,
          ' an outer 500 around an inner 100 gives 500 - 100 = 400.
          For i As Integer = 0 To CurLst.Count - 1
            'Initialize count of inside curves.
            Dim EncLst As New List(Of Boolean)

            'Check if any is inside of another.
            Dim CurPol As Curve = CurLst.Item(i)
            For ii As Integer = 0 To CurLst.Count - 1
              If Not ii.Equals(i) Then
                Dim InsCur As Curve = CurLst.Item(ii)
                Dim Enclusion As Boolean = SupExtCurve.Encloses(InsCur, CurPol)
                EncLst.Add(Enclusion)
              End If
            Next

            'Add or Substract the area.
            If EncLst.FindAll(Function(Enc) Enc).Count Mod 2 = 1 Then
              'Substract Area.
              Contvol -= CurPol.Area
            Else
              'Add Area.
              Contvol += CurPol.Area
            End If
          Next

          'Add Contour Area and Elevation to the Result list.
          Elv_Vol.Add(Elv, Contvol)
        End If
      Next

      'Process areas.
      Dim IdxPnt As Integer = 0
      Dim Elv_AbsVol As New Dictionary(Of Double, Double)
      For Each Row In Elv_Vol
        ' The signed sum above could come out negative for curves that overlap without nesting.
        ' Taking the absolute value here keeps every area used below
        ' non-negative.
        Elv_AbsVol.Add(Row.Key, Math.Abs(Row.Value))
      Next

      For Each Row In Elv_AbsVol
        'Create new record.
        Dim NewRec As New AverageArea

        'Add Initial Record Values.
        NewRec.RecAre = Row.Value
        ' Depth is measured from the lowest contour, because ElevLst was sorted ascending. With
        ' levels 10, 12 and 15, the depths are 0, 2 and 5.
        NewRec.StaDep = Row.Key - ElevLst.Item(0)

        ' The lowest contour has no layer below it, so its thickness, average and volumes stay at
        ' zero. ProcessSet greys those cells out.
        If IdxPnt > 0 Then
          NewRec.CmpThk = Row.Key - PrvElv
          ' Average-end-area rule: the layer volume is the mean of this area and the one below,
          ' times the elevation gap. For example, areas 100 and 200 at elevations 10 and 12 give
          ' AvgAre 150, CmpThk 2 and RecVol 300.
          NewRec.AvgAre = (PrvAre + Row.Value) * 0.5
          RecVol = (Row.Value + PrvAre) * 0.5 * (Row.Key - PrvElv)
          NewRec.RecVol = RecVol
          NewRec.TotVol = CumVol + RecVol
        End If

        'Add record to Dictionary.
        ElevAreaData.Add(Row.Key, NewRec)

        'Update Variables
        CumVol += RecVol
        ' The previous-row values are updated only after this record is stored, so the next
        ' elevation pairs with this one. CumVol already includes this layer at that point.
        PrvAre = Row.Value
        PrvElv = Row.Key

        'Increase IndexPnt
        IdxPnt += 1
      Next
    End If

    'Return results.
    Return ElevAreaData
  End Function

  Private Function ContVolData(GrpOid As ObjectId) As Dictionary(Of Double, ContVolume)
    'Initialize Elevations List.
    Dim ElevLst As New List(Of Double)

    'Initialize Polylines list.
    Dim PlyLst As New List(Of Polyline)

    'Initialize the results dictionary.
    Dim ElevVols As New Dictionary(Of Double, ContVolume)

    'Add polylines on group to list.
    Select Case SupExtStrings.SplitLast(GrpOid.GetObject(OpenMode.ForRead).GetType.ToString, "")
      Case "Group"
        Dim Grp As Group = GrpOid.GetObject(OpenMode.ForRead)
        For Each Oid As ObjectId In SupExtGroup.ObjectIds(Grp)
          Dim CurPol As Polyline = Oid.GetObject(OpenMode.ForRead)
          SupGenDouble.CheckAdd(ElevLst, CurPol.Elevation)
          PlyLst.Add(CurPol)
        Next
    End Select

    'Order Elevation list.
    ElevLst.Sort()

    'Find Contour Areas on Group.
    If PlyLst.Count > 0 Then
      Dim FrsTim As DateTime = Now
      Dim EleAre As Dictionary(Of Double, AverageArea) = ElevAreaData(GrpOid, Nothing)
      Dim CumVol As Double = 0.0#
      For Idx As Integer = 0 To ElevLst.Count - 1
        Dim NewRec As New ContVolume
        NewRec.StaDep = ElevLst.Item(Idx) - ElevLst.Item(0)
        ' Each layer is the frustum between the contour areas below and above it,
        ' h/3 x (A1 + A2 + Sqrt(A1 x A2)), nearer the true volume than the average end areas.
        ' For example, areas 100 and 400 three apart give 700 (the average gives 750).
        If Idx > 0 Then
          Dim PrvAre As Double = EleAre.Item(ElevLst.Item(Idx - 1)).RecAre
          Dim CurAre As Double = EleAre.Item(ElevLst.Item(Idx)).RecAre
          NewRec.CmpThk = ElevLst.Item(Idx) - ElevLst.Item(Idx - 1)
          NewRec.RecVol = NewRec.CmpThk / 3 * (PrvAre + CurAre + Math.Sqrt(PrvAre * CurAre))
          CumVol += NewRec.RecVol
          NewRec.TotVol = CumVol
        End If
        ElevVols.Add(ElevLst.Item(Idx), NewRec)
      Next
      SupExtEditor.EchoString(ActEdt, "DS> Volume Processing Time ... " & Now.Subtract(FrsTim).TotalSeconds.ToString("0.0000 Seconds"), True)
    End If

    'Return results.
    Return ElevVols
  End Function

  Public Sub GraphGenerate()
    If SupExtStrings.ToDouble(ElvInc.Text) = 0 OrElse SupExtStrings.ToDouble(HorDiv.Text) = 0 Then Exit Sub

    'Set Editor Status.
    SupExtEditor.FormHide(ActEdt, Me, False)

    'Get Lower-Left Graph Point.
    Dim PlgPnt As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Graph Lower Left:")
    Dim PpgRes As PromptPointResult = ActEdt.GetPoint(PlgPnt)

    'Build Graph.
    If PpgRes.Status = PromptStatus.OK Then
      'Set Database Transaction.
      Using Myx As Transaction = ActDbs.TransactionManager.StartTransaction

        'Add the new block to your blocks table.
        Dim BlkRec As BlockTableRecord
        Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)
        Dim BlkKey As String = SupExtDateTime.DateTimeKey(Nothing)
        Dim BlkOid As ObjectId = SupExtDatabase.BlockAdd(ActDbs, BlkKey)
        BlkRec = BlkOid.GetObject(OpenMode.ForWrite)

        'Initialize Variables.
        Dim UniNam As String = SupGenUnits.UnitName(SupGenUnits.UnitEnum.PrjPrf)
        Dim MinEle As Double = Double.MaxValue
        Dim MaxEle As Double = Double.MinValue
        Dim MaxVol As Double = 0.0#

        'Get Graph data.
        For Each Dop As SupGenDouble.DoublePair In GraLst
          MinEle = Math.Min(MinEle, Dop.Item1)
          MaxEle = Math.Max(MaxEle, Dop.Item1)
          ' The last pair holds the largest cumulative volume. GraLst is filled in ascending
          ' elevation order, and each layer volume is non-negative, so the running total never
          ' decreases.
          MaxVol = Dop.Item2
        Next

        'Graph settings.
        Dim ColNum As Integer = 8
        Dim ModSca As Double = 0.1

        'Determine Max and Min values.
        Dim MinRnd As Double = SupGenDouble.RoundBy(MinEle, -(SupExtStrings.ToDouble(ElvInc.Text)))
        Dim MaxRnd As Double = SupGenDouble.RoundBy(MaxEle, (SupExtStrings.ToDouble(ElvInc.Text)))
        Dim DivVal As Double = SupExtStrings.ToDouble(HorDiv.Text)
        Dim MaxVal As Double = SupGenDouble.RoundBy(MaxVol, SupExtStrings.ToDouble(HorDiv.Text))

        Dim TxtPos As Double = Double.MaxValue

        Dim TxtSiz As Double = 0.5

        'Add Vertical Values
        BlkRec.Origin = New Point3d(0.0#, MinRnd, 0.0#)
        Dim IniHrz As Double = SupGenDouble.Negative(MODSCA)
        ' Volumes become horizontal drawing positions through HorDiv. The grid lines, labels,
        ' legend and curve all use this same mapping, so changing it in one place misaligns the
        ' graph.
        Dim DivPos As Double = SupGenDouble.DivideBy(MaxVal, SupExtStrings.ToDouble(HorDiv.Text))
        For i As Double = MinRnd To MaxRnd Step SupExtStrings.ToDouble(ElvInc.Text)
          Dim IniVer As ObjectId = SupExtBlockRec.AddLine(BlkRec, IniHrz, i, DivPos, i)
          Dim IniLin As Line = IniVer.GetObject(OpenMode.ForWrite)
          IniLin.LayerId = ActDbs.LayerZero
          IniLin.ColorIndex = ColNum

          Dim LabVal As ObjectId = SupExtBlockRec.AddMtext(BlkRec, New Point3d(IniHrz - MODSCA, i, 0.0#), 0.0#, AttachmentPoint.MiddleRight, i.ToString("0.0"))
          Dim TxtLen As MText = LabVal.GetObject(OpenMode.ForWrite)
          TxtPos = Math.Min(TxtPos, TxtLen.GeometricExtents.MinPoint.X)
          TxtLen.LayerId = ActDbs.LayerZero
          TxtLen.ColorIndex = ColNum
          TxtLen.TextHeight = TxtSiz
        Next

        'Add Horizontal Values
        For i As Double = 0.0# To MaxVal Step SupExtStrings.ToDouble(HorDiv.Text)
          Dim DivVal1 As Double = SupGenDouble.DivideBy(i, SupExtStrings.ToDouble(HorDiv.Text))
          Dim HrzOid As ObjectId = SupExtBlockRec.AddLine(BlkRec, DivVal1, MinRnd - MODSCA, DivVal1, MaxRnd)
          Dim IniLin As Line = HrzOid.GetObject(OpenMode.ForWrite)
          IniLin.LayerId = ActDbs.LayerZero
          IniLin.ColorIndex = ColNum
        Next

        'Add Horizontal Labels.
        For i As Double = 0.0# To MaxVal Step SupGenDouble.MultiplyBy(SupExtStrings.ToDouble(HorDiv.Text), 5)
          Dim DivVal1 As Double = SupGenDouble.DivideBy(i, SupExtStrings.ToDouble(HorDiv.Text))
          Dim MinTxt As ObjectId = SupExtBlockRec.AddMtext(BlkRec, New Point3d(DivVal1, MinRnd - SupGenDouble.MultiplyBy(MODSCA, 2), 0.0#), 0.0#, AttachmentPoint.TopCenter, i.ToString("0.0"))
          Dim HrzTxt As MText = MinTxt.GetObject(OpenMode.ForWrite)
          HrzTxt.LayerId = ActDbs.LayerZero
          HrzTxt.ColorIndex = ColNum
          HrzTxt.TextHeight = TxtSiz
        Next

        'Add Graph Data.
        Dim GraPnt As New List(Of Point3d)
        For Each Dop As SupGenDouble.DoublePair In GraLst
          ' Each point has cumulative volume on x and elevation on y. The points follow GraLst
          ' order, so the spline runs from the lowest elevation upward.
          GraPnt.Add(New Point3d(SupGenDouble.DivideBy(Dop.Item2, SupExtStrings.ToDouble(HorDiv.Text)), Dop.Item1, 0.0#))
        Next

        Dim Grafic As Spline = SupExtBlockRec.AddSpline(BlkRec, GraPnt)
        Grafic.LineWeight = LineWeight.LineWeight030
        Grafic.LayerId = ActDbs.LayerZero

        'Add Legend
        Dim Legend As ObjectId = SupExtBlockRec.AddMtext(BlkRec, New Point3d(SupGenDouble.DivideBy(SupGenDouble.MultiplyBy(MaxVal, 0.5), SupExtStrings.ToDouble(HorDiv.Text)), SupGenDouble.Subtract(MinRnd, 1), 0), 0.0#, AttachmentPoint.TopCenter, "Storage in Cubic " & UniNam)
        Dim StgVol As MText = Legend.GetObject(OpenMode.ForWrite)
        StgVol.TextHeight = TxtSiz * 1.5

        'Add Title.
        Dim Tittle As ObjectId = SupExtBlockRec.AddMtext(BlkRec, New Point3d(SupGenDouble.DivideBy(SupGenDouble.MultiplyBy(MaxVal, 0.5), SupExtStrings.ToDouble(HorDiv.Text)), SupGenDouble.Add(MaxRnd, 0.5), 0), 0.0#, AttachmentPoint.BottomCenter, "Stage Volume Graph")
        Dim SttLbl As MText = Tittle.GetObject(OpenMode.ForWrite)
        SttLbl.TextHeight = TxtSiz * 1.5

        'Add graph reference into the ModelSpace.
        Dim Imported As New BlockReference(PpgRes.Value, BlkRec.ObjectId)
        ' SclFac applies a uniform X, Y and Z scale to the whole inserted graph.
        Imported.ScaleFactors = New Scale3d((SupExtStrings.ToDouble(SclFac.Text)))
        ModSpc.AppendEntity(Imported)
        Myx.AddNewlyCreatedDBObject(Imported, True)

        'Commit Transaction.
        Myx.Commit()
      End Using
    End If

    'Set Editor Status.
    SupExtEditor.FormShow(ActEdt, Me, False)

    'Regen Model
    ActEdt.Regen()
  End Sub
#End Region
End Class
