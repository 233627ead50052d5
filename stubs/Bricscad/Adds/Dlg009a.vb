' Stand-in for the BricsCAD host: members added for the plug-in's dialogs (Dlg009a):
' the drawing's pick-first selection change event (ExtDataEdit palette).
Namespace Bricscad.ApplicationServices
    Partial Public Class Document
        ''' <summary>Raised when the drawing's pick-first (implied) selection changes.</summary>
        Public Event ImpliedSelectionChanged As EventHandler
        Friend Sub OnImpliedSelectionChanged()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
