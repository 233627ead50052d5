Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices

''' <summary>Helpers for result buffer and xdata values.</summary>
Public Module SupExtResultBuffer

#Region "Handles"

    ''' <summary>True when a value (a handle, a hex handle text or an id) points at the object of ObjOid.</summary>
    <Extension>
    Public Function HandleEquals(TypVal As TypedValue, ObjOid As ObjectId) As Boolean
        If ObjOid.IsNull OrElse TypVal.Value Is Nothing Then Return False
        If TypeOf TypVal.Value Is ObjectId Then Return DirectCast(TypVal.Value, ObjectId) = ObjOid
        If TypeOf TypVal.Value Is Handle Then Return DirectCast(TypVal.Value, Handle) = ObjOid.Handle
        Dim HndVal As Long
        If Long.TryParse(TypVal.Value.ToString().Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, HndVal) Then Return HndVal = ObjOid.Handle.Value
        Return False
    End Function

#End Region

End Module
