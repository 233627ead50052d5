' Stand-in for the BricsCAD host: members added for the Support library (Editor).
Namespace Bricscad.ApplicationServices

    Partial Public NotInheritable Class Application
        ''' <summary>Whether the text window with the command history is shown.</summary>
        Public Shared Property DisplayTextScreen As Boolean
    End Class

End Namespace
