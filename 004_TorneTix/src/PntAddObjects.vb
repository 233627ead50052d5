' Creates survey points from drawing entities the user picks on screen. ObjSel_Click fills OidLst
' with the selection and enables Accept; Accept_Click then collects candidate locations from those
' entities according to the chosen options, drops duplicates and points too close to existing
' ones, numbers the rest and posts them to the chosen point group. The option settings are
' restored on load and saved on closing under ObjKey, so they carry over between uses of the
' dialog.
#If Not GlobalDbg Then    'Global Debug flag

#If ACAD Then
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
#Else
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
#End If

Public Class PntAddObjects
  ''' <summary>
  ''' Ids from the last successful selection, read by Accept_Click; a new selection replaces the
  ''' whole list.
  ''' </summary>
  Private OidLst                            As New List(Of ObjectId)

  ''' <summary>
  ''' Key under which the option settings are stored, also used as the help topic.
  ''' </summary>
  Private ObjKey                            As String = "PntAddObj"

#Region "Private Methods"

  Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
    Dim InpPnt                              As List(Of Point3d)
    Dim ExiPnt                              As List(Of Point3d)
    Dim AllPnt                              As List(Of Point3d)
    Dim WrkPnt                              As List(Of SurveyPoint)
    Dim NewPnt                              As SurveyPoint
    Dim Ctr1                                As Integer
    Dim Mesage                              As String = String.Empty
    Dim T1                                  As DateTime

    T1 = Now

    ActEdt.EchoString("DS> Processing Specifications ... ", False)

    DoEvents()

    Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
      ' When the starting number is already taken, nothing is created and the message below keeps
      ' the form open so the number can be changed.
      If Points.GetNumbers.Contains(BegNum.Text.ToInteger) = False Then
        InpPnt = New List(Of Point3d)
        ExiPnt = New List(Of Point3d)
        ' Seeded with every existing point location; accepted new points are appended later, so
        ' the distance test also applies between new points.
        For Each ActPnt As SurveyPoint In Points.GetAll
          ExiPnt.Add(ActPnt.Location)
        Next
        Dim Thrshld As Double = DisDis.Text.ToDouble
        ' Vertices take precedence; otherwise only the first checked of end points, geometric
        ' center or interval spacing is used for each entity.
        If PtsAlo.Checked = True Then
          For Each ActOid As ObjectId In OidLst
#If ACAD Then
            Dim ActEnt As Entity = ActOid.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
#Else
            Dim ActEnt As Entity = ActOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
#End If
            If PrcVtx.Checked = True Then
              'Add all entity vertices
              InpPnt.AddRange(ActEnt.Points(0.0).ToArray)
            Else
              If PrcEnd.Checked = True Then
                ' Only curves have start and end points; other entities add nothing here.
                Dim Ent2d As Curve = TryCast(ActEnt, Curve)
                If Ent2d IsNot Nothing Then
                  'Add start and end only
                  InpPnt.Add(Ent2d.StartPoint)
                  InpPnt.Add(Ent2d.EndPoint)
                End If
              ElseIf PrcGeo.Checked = True Then
                'Add geometric center
                InpPnt.Add(ActEnt.GeometricExtents.Center)
              ElseIf PrcInt.Checked = True Then
                'Add every interval
                InpPnt.AddRange(ActEnt.Points(IntDis.Text.ToDouble).ToArray)
              End If
            End If
          Next
        End If
        ' Every ordered pair is visited, so A with B and B with A both add their intersections
        ' before the duplicate purge below.
        If PtsInt.Checked = True Then
          For Each ActOid1 As ObjectId In OidLst
            For Each ActOid2 As ObjectId In OidLst
              If ActOid2.Equals(ActOid1) = False Then
                Dim Ent1 As Entity = ActOid1.GetObject(OpenMode.ForRead)
                Dim Ent2 As Entity = ActOid2.GetObject(OpenMode.ForRead)
                ' Only pairs where both entities are linear are intersected; other pairs add
                ' nothing.
                If Ent1.IsLinear = True Then
                  If Ent2.IsLinear = True Then
                    InpPnt.AddRange(Ent1.IntersectPoints(Ent2).ToArray)
                  End If
                End If

              End If
            Next
          Next
        End If
        ActEdt.SetStatus("Purging Duplicates")
        DoEvents()
        SupExtPoint3d.PurgeDups(InpPnt, False)
        ActEdt.SetStatus("")
        AllPnt = New List(Of Point3d)
        ' With no existing points the distance filter is skipped entirely, so new points are not
        ' checked against each other. Example with threshold 1.0 and an existing point at (0,0,0):
        ' (0.5,0,0) is rejected at distance 0.5, (2,0,0) is accepted and added to ExiPnt, and a
        ' later (2.3,0,0) is then rejected.
        If ExiPnt.Count > 0 Then
          For Each LocPnt As Point3d In InpPnt
            If ExiPnt.Contains(LocPnt) = False Then
              Dim ChkOut As Boolean = False
              ' A threshold of zero or less excludes only exact matches from the Contains test
              ' above.
              If Thrshld > 0.0 Then
                For Each TP2D2 As Point3d In ExiPnt
                  If Distance(LocPnt, TP2D2, False) < Thrshld Then ChkOut = True : Exit For
                Next
              End If
              If ChkOut = False Then
                AllPnt.Add(LocPnt) : ExiPnt.Add(LocPnt)
              End If
            End If
          Next
        Else
          AllPnt = InpPnt
        End If
        WrkPnt = New List(Of SurveyPoint)
        ' Numbers start at BegNum and step by IntNum, e.g. start 100 with increment 5 gives 100,
        ' 105, 110.
        Ctr1 = BegNum.Text.ToInteger
        For Each LocPnt As Point3d In AllPnt
          NewPnt = New SurveyPoint
          NewPnt.Point = Ctr1.ToString
          NewPnt.Location = LocPnt
          ' Numeric text is used directly as the elevation; any other valid text is treated as a
          ' surface name and the elevation is read from that surface at the point's location.
          If PntElv.Text.IsValid = True Then
            If IsNumeric(PntElv.Text) = True Then
              NewPnt.Elevation = PntElv.Text
            Else
              NewPnt.Elevation = Surfaces.ElevAtPoint(NewPnt.Location, PntElv.Text)
            End If
          End If
          NewPnt.RawDescription = PntDes.Text
          NewPnt.FullDescription = PntDes.Text
          WrkPnt.Add(NewPnt)
          Ctr1 = Ctr1 + IntNum.Text.ToInteger
        Next
        ' An empty result only echoes a notice; Mesage stays empty, so the form still closes.
        If WrkPnt.Count > 0 Then
          ActEdt.SetStatus("Posting Points")
          DoEvents()
          Points.Add(WrkPnt, False, PntGrp.Text)
          ActEdt.SetStatus("")
        Else
          ActEdt.EchoString("DS> No Qualifying Points Found !!!", True)
          DoEvents()
        End If
      Else
        Mesage = "Specified Starting Point Exists"
      End If
      ' Reached on both branches, including when the starting number was rejected.
      ActTrn.Commit()
    End Using

    ActEdt.EchoString("DS> Processing Specifications ... " & Now.Subtract(T1).TotalSeconds.ToString("0.0000 Seconds"), True)

    DoEvents()

    ' The form stays open only when a message was set, so the user can correct the input and try
    ' again.
    If Mesage.IsValid = True Then
      MsgBox(Mesage, MsgBoxStyle.Exclamation, Text)
    Else
      Me.Close()
    End If
  End Sub

  Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
    'Simply close this dialog
    Me.Close()
  End Sub

  Private Sub ObjSel_Click(sender As System.Object, e As System.EventArgs) Handles ObjSel.Click
    Dim LocSst As PromptSelectionResult
    Dim SelFlt As SelectionFilter
    Dim MyTvs As New List(Of TypedValue)
    Dim MyFlb As String

    'Temporarily hide the form
    ActEdt.FormHide(Me, False)

    'Start the selection process
    ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")

    'Build a filter list so that only 
    'entities are selected
    MyFlb = "ARC,3DFACE,INSERT,LINE,LWPOLYLINE,MLINE,POINT," & _
            "POLYLINE,SPLINE,AECC_PARCEL_SEGMENT"
    ' DxfCode.Start with a comma-separated list limits the selection to those entity type names.
    MyTvs.Add(New TypedValue(DxfCode.Start, MyFlb))

    'Assign the filter
    SelFlt = New SelectionFilter(MyTvs.ToArray)

    'Request that the objects be selected on the screen
    LocSst = ActEdt.GetSelection(SelFlt)

    'If things went well
    If LocSst.Status = PromptStatus.OK Then
      ' Only a successful selection replaces the list; a cancelled one keeps the previous list and
      ' Accept state.
      OidLst = New List(Of ObjectId)(LocSst.Value.GetObjectIds)

      ObjRes.Text = "(" & Format(Me.OidLst.Count, "") & _
                                ") Objects Selected"

      Accept.Enabled = True
    End If

    'Make this form visible again
    ActEdt.FormShow(Me, False)

    'Set the focus back to this form
    Accept.Focus()
  End Sub

  ''' <summary>
  ''' Only the option checkboxes, interval, threshold and increment are saved; start number,
  ''' elevation, description and group are filled fresh on each load.
  ''' </summary>
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    RegPutValue("MapWorks", ObjKey, "PtsAlo", PtsAlo.Checked)
    RegPutValue("MapWorks", ObjKey, "PrcVtx", PrcVtx.Checked)
    RegPutValue("MapWorks", ObjKey, "PrcEnd", PrcEnd.Checked)
    RegPutValue("MapWorks", ObjKey, "PrcGeo", PrcGeo.Checked)
    RegPutValue("MapWorks", ObjKey, "PrcInt", PrcInt.Checked)
    RegPutValue("MapWorks", ObjKey, "PtsInt", PtsInt.Checked)
    RegPutValue("MapWorks", ObjKey, "IntDis", IntDis.Text)
    RegPutValue("MapWorks", ObjKey, "DisDis", DisDis.Text)
    RegPutValue("MapWorks", ObjKey, "IntNum", IntNum.Text)
  End Sub

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim CurTrn      As Transaction
    Dim CurGrp      As List(Of String)

    If ActEdt.DarkTheme = True Then SetDark(Me)

    ' The title prefix is added only when no debugger is attached.
    If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

    PtsAlo.Checked = RegGetValue("MapWorks", ObjKey, "PtsAlo", True)
    PrcEnd.Checked = RegGetValue("MapWorks", ObjKey, "PrcEnd", False)
    PrcVtx.Checked = RegGetValue("MapWorks", ObjKey, "PrcVtx", True)
    PrcGeo.Checked = RegGetValue("MapWorks", ObjKey, "PrcGeo", False)
    PrcInt.Checked = RegGetValue("MapWorks", ObjKey, "PrcInt", False)
    PtsInt.Checked = RegGetValue("MapWorks", ObjKey, "PtsInt", False)
    IntDis.Text = RegGetValue("MapWorks", ObjKey, "IntDis", "10.0")
    DisDis.Text = RegGetValue("MapWorks", ObjKey, "DisDis", "1.0")
    IntNum.Text = RegGetValue("MapWorks", ObjKey, "IntNum", "1")

    CurTrn = ActDbs.TransactionManager.StartTransaction
    Try
      ' Proposes the next free point number as the start, which Accept_Click checks again before
      ' creating points.
      BegNum.Text = Points.GetNext.ToString

      PntElv.Items.AddRange(Surfaces.GetNameDict.KeyArray)

      CurGrp = Points.GroupNames
      If CurGrp.Count > 0 Then
        PntGrp.Items.AddRange(CurGrp.ToArray)
        ' The first existing group is preselected; with no groups the field is left as it is.
        PntGrp.Text = PntGrp.Items(0)
      End If

      CurTrn.Commit()
    Finally
      If CurTrn IsNot Nothing Then CurTrn.Dispose()
    End Try
    ' Accept stays disabled until ObjSel_Click completes a selection.
    Accept.Enabled = False
  End Sub

  ''' <summary>
  ''' Runs on a change of either checkbox; the per-entity options are enabled only while PtsAlo is
  ''' checked, and the intersection option is not affected.
  ''' </summary>
  Private Sub PtsOpt_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles PtsInt.CheckedChanged, PtsAlo.CheckedChanged
    Dim ChkVal As Boolean = PtsAlo.Checked

    PrcVtx.Enabled = ChkVal
    PrcEnd.Enabled = ChkVal
    PrcGeo.Enabled = ChkVal
    PrcInt.Enabled = ChkVal
    IntDis.Enabled = ChkVal
    IntLbl.Enabled = ChkVal
  End Sub

  ''' <summary>
  ''' Help is opened for the topic keyed by ObjKey.
  ''' </summary>
  Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
    ActEdt.ShowHelp(ObjKey)
  End Sub

#End Region

End Class

#End If
