' Lets the user resize a circle by dragging a distance from its fixed center. Sampler stores each
' new distance in JigRad, and Update then writes it to the circle and shows it in the MODEMACRO
' status text.
Imports Bricscad.ApplicationServices
Imports Bricscad.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Friend Class CircleJig
  Inherits EntityJig
#Region "Variables"
  Private JigCir As Circle
  Private JigRad As Double
  Private JigCen As Point3d
#End Region
#Region "Constructor"
  ''' <summary>
  ''' The circle's existing radius seeds JigRad, so a first sample equal to it counts as no change.
  ''' </summary>
  Sub New(ByVal UseCir As Circle)
    MyBase.New(UseCir)
    ' Save the variables we use
    JigCir = UseCir
    JigRad = JigCir.Radius
    JigCen = JigCir.Center
  End Sub
#End Region
#Region "Update"
  Protected Overrides Function Update() As Boolean
    JigCir.Radius = JigRad
    Bricscad.ApplicationServices.Application.SetSystemVariable("MODEMACRO", CObj(JigCir.Radius.ToString("0.000")))
    Return True
  End Function
#End Region
#Region "Sampler"
  Protected Overrides Function Sampler(ByVal JigPmt As JigPrompts) As SamplerStatus
    ' Getting Radius from User
    Dim JPO As New JigPromptDistanceOptions(vbLf & "DS> Radius:")
    With JPO
      .BasePoint = JigCen
      .UseBasePoint = True
      ' Zero and negative distances are refused by the prompt itself.
      .UserInputControls = Bricscad.EditorInput.UserInputControls.NoZeroResponseAccepted Or Bricscad.EditorInput.UserInputControls.NoNegativeResponseAccepted
    End With
    ' Get the prompt's response
    Dim DPres As PromptDoubleResult = JigPmt.AcquireDistance(JPO)
    If DPres.Status = PromptStatus.OK Then
      ' An unchanged distance skips Update and the redraw.
      If DPres.Value = JigRad Then
        Return SamplerStatus.NoChange
      Else
        JigRad = DPres.Value
        Return SamplerStatus.OK
      End If
    End If
    ' Any status other than OK ends the drag as cancelled.
    Return SamplerStatus.Cancel
  End Function
#End Region
End Class
