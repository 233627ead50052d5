''' <summary>
''' Boolean helpers, called qualified (SupExtBoolean.AllTrue(...)). A class with shared members,
''' not a module, so that the unqualified ToInteger(...) calls find only SupExtStrings; the
''' extension form (BlnVal.ToInteger) is in SupExtStrings.
''' </summary>
Public NotInheritable Class SupExtBoolean

    Private Sub New()
    End Sub

#Region "Boolean"

    ''' <summary>True when every item is True (an empty list counts as all True).</summary>
    Public Shared Function AllTrue(ByVal BlnLst As List(Of Boolean)) As Boolean
        If BlnLst Is Nothing Then Return True
        Return BlnLst.TrueForAll(Function(BlnVal) BlnVal)
    End Function

    ''' <summary>True when every item is False (an empty list counts as all False).</summary>
    Public Shared Function AllFalse(ByVal BlnLst As List(Of Boolean)) As Boolean
        If BlnLst Is Nothing Then Return True
        Return BlnLst.TrueForAll(Function(BlnVal) Not BlnVal)
    End Function

    ''' <summary>True gives 1, False gives 0.</summary>
    Public Shared Function ToInteger(ByVal BlnVal As Boolean) As Integer
        Return If(BlnVal, 1, 0)
    End Function

#End Region

End Class
