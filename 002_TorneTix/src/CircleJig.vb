' Lets the user drag out a circle's radius interactively while its center stays fixed. Each sample
' in Sampler reads a distance from the center and stores it. Update then writes that stored radius
' to the circle and shows it in the status bar.
Imports System.Resources

Imports IntelliCAD
Imports IntelliCAD.ApplicationServices
Imports IntelliCAD.ApplicationServices.Core
Imports IntelliCAD.DatabaseServices
Imports IntelliCAD.Colors
Imports IntelliCAD.Geometry
Imports IntelliCAD.EditorInput


Friend Class CircleJig : Inherits IntelliCAD.EditorInput.EntityJig

    Private JigCir As Teigha.DatabaseServices.Circle
    Private JigRad As Double
    ''' <summary>
    ''' Captured once in the constructor and used as the prompt's base point, so the distance is
    ''' measured from the circle's original center.
    ''' </summary>
    Private JigCen As Teigha.Geometry.Point3d

    Public Sub New(ByVal UseCir As Teigha.DatabaseServices.Circle)
        MyBase.New(UseCir)

        JigCir = UseCir
        JigRad = JigCir.Radius
        JigCen = JigCir.Center
    End Sub

    Protected Overrides Function Update() As Boolean
        JigCir.Radius = JigRad

        ' Three decimals are kept, so a radius of 2.5 displays as "2.500".
        IntelliCAD.ApplicationServices.Core.Application.SetSystemVariable("MODEMACRO", JigCir.Radius.ToString("0.000"))

        Return True
    End Function

    Protected Overrides Function Sampler(ByVal JigPmt As IntelliCAD.EditorInput.JigPrompts) As IntelliCAD.EditorInput.SamplerStatus
        Dim JigOpt As New IntelliCAD.EditorInput.JigPromptDistanceOptions("" & vbLf & "DS> Radius:")
        JigOpt.BasePoint = JigCen
        JigOpt.UseBasePoint = True
        JigOpt.UserInputControls = IntelliCAD.EditorInput.UserInputControls.NoZeroResponseAccepted Or IntelliCAD.EditorInput.UserInputControls.NoNegativeResponseAccepted

        Dim JigRes As IntelliCAD.EditorInput.PromptDoubleResult = JigPmt.AcquireDistance(JigOpt)

        If JigRes.Status = IntelliCAD.EditorInput.PromptStatus.OK Then
            ' An unchanged distance reports NoChange, so the circle is not updated again.
            If JigRes.Value = JigRad Then
                Return IntelliCAD.EditorInput.SamplerStatus.NoChange
            Else
                JigRad = JigRes.Value

                Return IntelliCAD.EditorInput.SamplerStatus.OK
            End If
        Else
            ' Any status other than OK, such as the user cancelling, ends the jig.
            Return IntelliCAD.EditorInput.SamplerStatus.Cancel
        End If
    End Function

End Class
