' Builds survey points in a fan around a chosen hub point, each at one horizontal distance from
' the hub and stepped by a fixed angle from a begin azimuth to an end azimuth. The hub must be
' picked first, since the distance and azimuth picks measure from it and the hub's elevation fills
' both transition fields. Accept turns the form values into a list of points and posts them to the
' selected point group. Each point's elevation is a typed value, a sampled surface, or a
' straight-line blend between the begin and end elevations. The increment and distance are saved
' when the form closes and restored when it loads.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class PntAddRadial
  ''' <summary>
  ''' Only HubPik_Click sets this field, and the other handlers check ValPik before they use PntLoc.
  ''' </summary>
  Private HubPnt As Points.PickPoint = Nothing

  ''' <summary>
  ''' Used both as the registry key for saved values and as the help topic.
  ''' </summary>
  Private ObjKey As String = "PntAddRad"

  Private Sub Accept_Click(sender As Object,
                           e As EventArgs) _
      Handles Accept.Click
    Dim TrnBegZ As Double
    Dim TrnIncZ As Double
    Dim TrnLocZ As Double

    If HubPnt.ValPik = True Then
      If SupExtStrings.IsValid(HorDis.Text) = True Then
        Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
          Dim ThisRadius As Double
          Dim ThisBegAzi As Double
          Dim ThisEndAzi As Double
          Dim ThisIncAng As Double

          ThisRadius = SupExtStrings.ToDouble(HorDis.Text)
          ThisBegAzi = SupExtStrings.ToDouble(BegAzi.Text)
          ThisEndAzi = SupExtStrings.ToDouble(EndAzi.Text)
          ' Lets the arc run across north: a begin of 350 and an end of 10 becomes 350 to 370.
          If ThisEndAzi < ThisBegAzi Then
            ThisEndAzi = ThisEndAzi + 360
          End If

          ThisIncAng = SupExtStrings.ToDouble(IncAng.Text)

          If OptTrn.Checked = True Then
            TrnBegZ = SupExtStrings.ToDouble(TrnBeg.Text)
            ' Splits the total elevation change evenly over the angle steps. For example, 100 to
            ' 110 over azimuths 0 to 90 at step 2 gives 45 steps of about 0.2222, so the 46th
            ' point, at 90, lands on 110. With a zero increment the loop below is skipped, so this
            ' value goes unused.
            TrnIncZ = (SupExtStrings.ToDouble(TrnEnd.Text) - TrnBegZ) / ((ThisEndAzi - ThisBegAzi) / ThisIncAng)
            TrnLocZ = TrnBegZ
          End If

          Dim PointList As New List(Of SurveyPoint)
          ' A For loop with Step 0 would never move forward, so a zero increment produces no
          ' points.
          If ThisIncAng <> 0 Then
            ' The end azimuth is included only when the span is an exact multiple of the step: 0
            ' to 5 at step 2 gives 0, 2 and 4. A negative step with begin below end runs no
            ' passes.
            For ThisAzi As Double = ThisBegAzi To ThisEndAzi Step ThisIncAng
              Dim ThisPoint As New SurveyPoint
              ThisPoint.Location = SupGenMath.PntPolar(HubPnt.PntLoc, ThisAzi, ThisRadius)
              ThisPoint.Point = "<Auto>"

              If OptTrn.Checked = True Then
                ThisPoint.Elevation = TrnLocZ
                TrnLocZ += TrnIncZ
              Else
                ' An empty field leaves the elevation at its default. Numeric text is used as
                ' given, and any other text is taken as a surface name from the list filled on
                ' load.
                If PntElv.Text.Length > 0 Then
                  If IsNumeric(PntElv.Text) = True Then
                    ThisPoint.Elevation = CDbl(PntElv.Text)
                  Else
                    ThisPoint.Elevation = Surfaces.ElevAtPoint(ThisPoint.Location, PntElv.Text)
                  End If
                End If
              End If

              ThisPoint.RawDescription = PntDes.Text

              PointList.Add(ThisPoint)
            Next
          End If

          ' The list stays empty when the step is zero or has the wrong sign for the range.
          If PointList.Count > 0 Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                    "DS> Posting Points to Drawing ... ",
                                    False)
            SupGenSystem.DoEvents()
            ' Points go into whatever group name the combo shows, which may be typed rather than
            ' picked.
            Points.Add(PointList,
                       False,
                       PntGrp.Text)
            SupExtEditor.EchoString(SupExtEditor.ActEdt(),
                                    "DS> Posting Points to Drawing ... Done.",
                                    True)
            SupGenSystem.DoEvents()
          Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                    "DS> No Qualifying Points Found !!!",
                                    True)
            SupGenSystem.DoEvents()
          End If

          ' Committed even when nothing was posted, and the form then closes either way.
          ThisTrans.Commit()
        End Using

        ' Closing raises FormClosing, which saves the increment and distance.
        Call Me.Close()
      Else
        MsgBox("No Horizontal Distance Specified",
               vbExclamation Or vbOKOnly,
               Me.Text)
      End If
    Else
      MsgBox("Hub Point Not Defined",
             vbExclamation Or vbOKOnly,
             Me.Text)
    End If
  End Sub

  ''' <summary>
  ''' The form is hidden so the user can pick in the drawing, measuring from the hub. The picked
  ''' math angle becomes an azimuth through Math2Azimuth and is shown to four decimals. The form
  ''' comes back whether or not the prompt succeeded.
  ''' </summary>
  Private Sub BegPik_Click(sender As Object,
                           e As EventArgs) Handles BegPik.Click
    Dim ThisAng As Double
    Dim ThisAzi As Double
    Dim ThisOpt As PromptAngleOptions
    Dim ThisRes As PromptDoubleResult

    If HubPnt.ValPik = True Then
      SupExtEditor.FormHide(SupExtEditor.ActEdt,
                            Me,
                            False)

      'Pick Angle ...
      ThisOpt = New PromptAngleOptions(vbCrLf & "DS> Begin Azimuth:")
      ThisOpt.BasePoint = HubPnt.PntLoc
      ThisOpt.UseBasePoint = True
      ThisOpt.UseAngleBase = False
      ThisRes = SupExtEditor.ActEdt.GetAngle(ThisOpt)

      ' On cancel or any other status, the text field keeps its old value.
      If ThisRes.Status = PromptStatus.OK Then
        ThisAng = ThisRes.Value

        'Update Display ...
        ThisAzi = SupGenMath.Math2Azimuth(ThisAng)
        BegAzi.Text = Format(ThisAzi,
                             "0.0000")
      End If

      SupExtEditor.FormShow(SupExtEditor.ActEdt,
                            Me,
                            False)
    Else
      MsgBox("Hub Point Not Defined",
             vbExclamation Or vbOKOnly,
             Me.Text)
    End If
  End Sub

  Private Sub Cancel_Click(sender As Object,
                           e As EventArgs) _
      Handles Cancel.Click
    Call Me.Close()
  End Sub

  ''' <summary>
  ''' Works the same way as BegPik_Click but fills the end azimuth. Accept adds 360 when that end
  ''' comes out below the begin.
  ''' </summary>
  Private Sub EndPik_Click(sender As Object,
                           e As EventArgs) _
      Handles EndPik.Click
    Dim ThisAng As Double
    Dim ThisAzi As Double
    Dim ThisOpt As PromptAngleOptions
    Dim ThisRes As PromptDoubleResult

    If HubPnt.ValPik = True Then
      SupExtEditor.FormHide(SupExtEditor.ActEdt,
                            Me,
                            False)

      'Pick Angle ...
      ThisOpt = New PromptAngleOptions(vbCrLf & "DS> Ending Azimuth:")
      ThisOpt.BasePoint = HubPnt.PntLoc
      ThisOpt.UseBasePoint = True
      ThisOpt.UseAngleBase = False
      ThisRes = SupExtEditor.ActEdt.GetAngle(ThisOpt)

      If ThisRes.Status = PromptStatus.OK Then
        ThisAng = ThisRes.Value

        'Update Display ...
        ThisAzi = SupGenMath.Math2Azimuth(ThisAng)
        EndAzi.Text = Format(ThisAzi,
                             "0.0000")
      End If

      SupExtEditor.FormShow(SupExtEditor.ActEdt,
                            Me,
                            False)
    Else
      MsgBox("Hub Point Not Defined",
             vbExclamation Or vbOKOnly,
             Me.Text)
    End If
  End Sub

  ''' <summary>
  ''' Measures the distance from the hub, so a hub is required first. A cancelled prompt leaves
  ''' HorDis unchanged.
  ''' </summary>
  Private Sub HorPik_Click(sender As Object,
                           e As EventArgs) _
      Handles HorPik.Click
    Dim ThisDis As Double
    Dim ThisOpt As PromptDistanceOptions
    Dim ThisRes As PromptDoubleResult

    If HubPnt.ValPik = False Then
      MsgBox("Hub Point Not Defined",
             vbExclamation Or vbOKOnly,
             Me.Text)
      Exit Sub
    End If

    SupExtEditor.FormHide(SupExtEditor.ActEdt,
                          Me,
                          False)

    'Pick Distance ...
    ThisOpt = New PromptDistanceOptions(vbCrLf & "DS> Horizontal Distance:")
    ThisOpt.UseBasePoint = True
    ThisOpt.BasePoint = HubPnt.PntLoc
    ThisRes = SupExtEditor.ActEdt.GetDistance(ThisOpt)

    If ThisRes.Status = PromptStatus.OK Then
      ThisDis = ThisRes.Value

      'Update Display ...
      HorDis.Text = Format(ThisDis,
                           "0.0000")
    End If

    SupExtEditor.FormShow(SupExtEditor.ActEdt,
                          Me,
                          False)
  End Sub

  ''' <summary>
  ''' Picks the hub inside a transaction so the point's data can be read.
  ''' </summary>
  Private Sub HubPik_Click(sender As Object,
                           e As EventArgs) _
      Handles HubPik.Click
    SupExtEditor.FormHide(SupExtEditor.ActEdt,
                          Me,
                          False)

    'Pick Hub ...
    Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      HubPnt =
          Points.SelectPoint("DS> Hub Point:", Nothing)

      'Extract Values ...
      If HubPnt.ValPik = True Then
        ' Both transition elevations start at the hub's Z, so by default a transition is flat at
        ' the hub height until the user edits them.
        HubTxt.Text = HubPnt.PntNam
        TrnBeg.Text = Format(HubPnt.PntLoc.Z, "0.0000")
        TrnEnd.Text = Format(HubPnt.PntLoc.Z, "0.0000")
      End If

      ThisTrans.Commit()
    End Using

    SupExtEditor.FormShow(SupExtEditor.ActEdt,
                          Me,
                          False)
  End Sub

  Private Sub HubTxt_Leave(sender As Object,
                           e As EventArgs) _
      Handles HubTxt.Leave
  End Sub

  ''' <summary>
  ''' Only the increment and the distance are kept between sessions; the azimuths, elevations and
  ''' hub are not.
  ''' </summary>
  Private Sub MainForm_FormClosing(sender As Object,
                             e As FormClosingEventArgs) _
      Handles Me.FormClosing
    Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IncAng", IncAng.Text)
    Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HorDis", HorDis.Text)
  End Sub

  Private Sub MainForm_Load(sender As Object,
                            e As EventArgs) _
      Handles MyBase.Load
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
      SupExtControls.SetDark(Me)
    End If

    If Debugger.IsAttached = False Then
      Me.Text = "MapWorks " & Me.Text
    End If

    ' When nothing has been saved yet, the defaults are a 2.0 step and a 10.0 distance.
    IncAng.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IncAng", "2.0")
    HorDis.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "HorDis", "10.0")

    Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim PntGrpNames As List(Of String)

      'Update List ...
      PntElv.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))

      'Update List ...
      PntGrpNames = Points.GroupNames()
      ' Selects the first group when any exist; otherwise the group text stays empty.
      If PntGrpNames.Count > 0 Then
        PntGrp.Items.AddRange(PntGrpNames.ToArray)
        PntGrp.Text = PntGrp.Items.Item(0)
      End If

      ThisTrans.Commit()
    End Using

    ' Brings the enabled fields into line with the option button state at start-up.
    Call DoGray()
  End Sub

  Private Sub OptFix_CheckedChanged(sender As Object,
                                       e As EventArgs) _
      Handles OptFix.CheckedChanged
    Call DoGray()
  End Sub

  Private Sub OptTrn_CheckedChanged(sender As Object,
                                       e As EventArgs) _
      Handles OptTrn.CheckedChanged
    Call DoGray()
  End Sub

  Private Sub ShoHlp_Click(sender As Object,
                           e As EventArgs) _
      Handles ShoHlp.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt,
                          ObjKey)
  End Sub

#Region "Supports"
  ''' <summary>
  ''' Enables either the fixed-elevation input or the pair of transition inputs and grays out the
  ''' others using the form's back color. Only OptFix is tested, so any other state means transition
  ''' mode, which matches Accept testing OptTrn.
  ''' </summary>
  Private Sub DoGray()
    If OptFix.Checked = True Then
      LabElv.Enabled = True
      PntElv.Enabled = True
      PntElv.BackColor = SystemColors.Window

      LabBeg.Enabled = False
      TrnBeg.Enabled = False
      TrnBeg.BackColor = MyBase.BackColor

      LabEnd.Enabled = False
      TrnEnd.Enabled = False
      TrnEnd.BackColor = MyBase.BackColor
    Else
      LabElv.Enabled = False
      PntElv.Enabled = False
      PntElv.BackColor = MyBase.BackColor

      LabBeg.Enabled = True
      TrnBeg.Enabled = True
      TrnBeg.BackColor = SystemColors.Window

      LabEnd.Enabled = True
      TrnEnd.Enabled = True
      TrnEnd.BackColor = SystemColors.Window
    End If
  End Sub
#End Region
End Class
