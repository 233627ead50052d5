' Stand-in for the BricsCAD host: members added for the Support library (Forms).
' A grid sent to the drawing (SupExtDataGrid.SendToTable) carries its cell colours into the
' table cells.

Namespace Teigha.DatabaseServices

    Partial Public Class Cell
        ''' <summary>The cell's fill; Nothing means no fill.</summary>
        Public Property BackgroundColor As Teigha.Colors.Color
    End Class

End Namespace
