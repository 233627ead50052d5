Imports System.Runtime.CompilerServices

''' <summary>Generic helpers shared by every type.</summary>
Public Module SupGenShared

#Region "Values"

    ''' <summary>Swaps two values (or two variables, fields or properties).</summary>
    <Extension>
    Public Sub SwapWith(Of T)(ByRef FstVal As T, ByRef SecVal As T)
        Dim TmpVal As T = FstVal
        FstVal = SecVal
        SecVal = TmpVal
    End Sub

#End Region

End Module
