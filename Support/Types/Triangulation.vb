''' <summary>Surface comparison results.</summary>
Public Class Triangulation

    ''' <summary>Cut and fill volumes and areas between a base and a compared surface.</summary>
    Public Structure VolResults
        Public CutVol As Double
        Public FilVol As Double
        Public CutAra As Double
        Public FilAra As Double
        Public FltAra As Double
        Public PriAra As Double
        Public SecAra As Double
        Public ValRes As Boolean
    End Structure

End Class
