Imports Teigha.Colors

''' <summary>
''' Useful Supplemental Extensions For AutoCAD Colour Indexes
''' </summary>
Public Module SupExtColorAcd

    ''' <summary>
    ''' Colour index from a name ("Red" ... "White", "ByLayer", "ByBlock") or a number 0-256
    ''' </summary>
    ''' <returns>256 (by layer) for text that names no colour</returns>
    Public Function String2Index(ByVal ColStr As String) As Integer
        If ColStr Is Nothing Then Return 256
        Dim ColNam As String = ColStr.Trim.ToUpper
        Select Case ColNam
            Case "RED" : Return 1
            Case "YELLOW" : Return 2
            Case "GREEN" : Return 3
            Case "CYAN" : Return 4
            Case "BLUE" : Return 5
            Case "MAGENTA" : Return 6
            Case "WHITE", "BLACK" : Return 7
            Case "BYBLOCK" : Return 0
            Case "BYLAYER" : Return 256
        End Select
        Dim ColIdx As Integer
        If Integer.TryParse(ColNam, ColIdx) AndAlso ColIdx >= 0 AndAlso ColIdx <= 256 Then Return ColIdx
        Return 256
    End Function

    ''' <summary>
    ''' CAD true colour from a system colour
    ''' </summary>
    Public Function System2Color(ByVal SysCol As System.Drawing.Color) As Color
        Return Color.FromRgb(SysCol.R, SysCol.G, SysCol.B)
    End Function

#Region "Fixed Colours"

    ''' <summary>The colour that follows the layer (index 256).</summary>
    Public Function ByLayerColor() As Teigha.Colors.Color
        Return Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
    End Function

#End Region

    ''' <summary>
    ''' The colour index nearest to a system colour
    ''' </summary>
    Public Function ClosestACI(ByVal SysCol As System.Drawing.Color) As Short
        Return System2Color(SysCol).ColorIndex
    End Function

End Module
