''' <summary>
''' Integer helpers, called qualified (SupExtInteger.Between(...)). A class with shared members,
''' not a module: its names (ToDouble, Between, Add) are also members of SupExtStrings and
''' SupGenDouble, and a second module with them would make the unqualified calls of those names
''' ambiguous. The extension form (IntVal.ToDouble) is in SupExtStrings.
''' </summary>
Public NotInheritable Class SupExtInteger

    Private Sub New()
    End Sub

#Region "Integer"

    Public Shared Function ToDouble(ByVal IntVal As Integer) As Double
        Return CDbl(IntVal)
    End Function

    ''' <summary>True when the value lies between the two limits (in either order), limits included.</summary>
    Public Shared Function Between(ByVal IntVal As Integer, ByVal LimOne As Integer, ByVal LimTwo As Integer) As Boolean
        Return IntVal >= Math.Min(LimOne, LimTwo) AndAlso IntVal <= Math.Max(LimOne, LimTwo)
    End Function

    Public Shared Function Add(ByVal IntOne As Integer, ByVal IntTwo As Integer) As Integer
        Return IntOne + IntTwo
    End Function

    Public Shared Function IsOdd(ByVal IntVal As Integer) As Boolean
        Return IntVal Mod 2 <> 0
    End Function

#End Region

End Class
