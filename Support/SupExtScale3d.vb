Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Scale Factors
''' </summary>
Public Module SupExtScale3d

#Region "Utilities"

    ''' <summary>
    ''' Average Of The X, Y And Z Scale Factors
    ''' </summary>
    Public Function Average(ByVal SclFac As Scale3d) As Double
        Return (SclFac.X + SclFac.Y + SclFac.Z) / 3.0
    End Function

#End Region

End Module
