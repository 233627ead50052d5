' Resizes a circle interactively as the cursor moves, taking the radius as the distance from the
' circle's center. Sampler stores each new distance, then Update applies it and shows it in the
' status bar. The center is read once at construction.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Teigha.Runtime

Friend Class CircleJig
    Inherits EntityJig
    Dim JigCir As Circle
    Dim JigRad As Double

    Dim JigCen As Point3d

    Public Sub New(ByVal UseCir As Circle)
        MyBase.New(UseCir)
        JigCir = UseCir
        JigRad = JigCir.Radius
        JigCen = JigCir.Center
    End Sub

    Protected Overrides Function Update() As Boolean
        JigCir.Radius = JigRad
        ' Shown with three decimals, so 2.5 appears as 2.500.
        Application.SetSystemVariable("MODEMACRO", JigCir.Radius.ToString("0.000"))

        Return True
    End Function

    Protected Overrides Function Sampler(JigPmt As JigPrompts) As SamplerStatus
        Dim DistOpts As New JigPromptDistanceOptions(vbLf & "DS> Radius:")
        DistOpts.BasePoint = JigCen
        DistOpts.UseBasePoint = True
        ' Rejecting zero and negative input keeps the radius positive.
        DistOpts.UserInputControls = UserInputControls.NoZeroResponseAccepted Or UserInputControls.NoNegativeResponseAccepted



        Dim JigRes As PromptDoubleResult = JigPmt.AcquireDistance(DistOpts)

        If JigRes.Status = PromptStatus.OK Then
            ' An unchanged distance skips a redundant Update and redraw.
            If JigRes.Value = JigRad Then
                Return SamplerStatus.NoChange
            Else
                JigRad = JigRes.Value
                Return SamplerStatus.OK
            End If
        Else
            ' Any other status, such as Escape, ends the drag.
            Return SamplerStatus.Cancel
        End If
    End Function
End Class
