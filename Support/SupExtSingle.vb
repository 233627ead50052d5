''' <summary>
''' Single helpers, called qualified (SupExtSingle.ToDouble(...)). A class with shared members,
''' not a module, so that the unqualified ToDouble(...) calls find only SupExtStrings; the
''' extension form (SngVal.ToDouble) is in SupExtStrings.
''' </summary>
Public NotInheritable Class SupExtSingle

    Private Sub New()
    End Sub

#Region "Single"

    ''' <summary>The Single as the Double it reads as: 0.1F gives 0.1, not 0.100000001490116.</summary>
    Public Shared Function ToDouble(ByVal SngVal As Single) As Double
        Return SupExtStrings.ToDouble(SngVal)
    End Function

#End Region

End Class
