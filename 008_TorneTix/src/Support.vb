' Helpers for the overrule drawing: an estimated text box and the slope colour for a grade.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface

Module Support

    Function ExtentsBox(ByVal TxtSty As TextStyle, ByVal value1 As String, includeSpaces As Boolean, raw As Boolean, context As WorldDraw) As Extents2d
        ' Width is 0.95 text heights per character, so 4 characters at size 2 give 7.6 by 2.
        Return New Teigha.DatabaseServices.Extents2d(0, 0, (value1.Length * TxtSty.TextSize * 0.95), TxtSty.TextSize)
    End Function

    ''' <summary>
    ''' Later qualifying entries override earlier ones: with keys 0, 5 and 10 in that order, −7
    ''' gives the colour for 5; below every key gives black.
    ''' </summary>
    Public Function RangeColor(ByVal ChkDIc As Dictionary(Of Double, Color), ByVal SlpVal As Double) As Color
        Dim SlpCol As Color = Color.Black
        For Each SubCat As KeyValuePair(Of Double, Color) In ChkDIc
            If Math.Abs(SlpVal) >= SubCat.Key Then
                SlpCol = SubCat.Value
            End If
        Next
        Return SlpCol
    End Function
End Module
