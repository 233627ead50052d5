' Support members for the PntLab jobs. AppActivate stands in for the Microsoft.VisualBasic one, which
' under Mono looks for a process with that title: the host's window is the stand-in's own here.
Partial Public Module SupGenSystem

#Region "Windows"
    ''' <summary>Activates the host's window by its title; any other title goes to the run-time's AppActivate.</summary>
    Public Sub AppActivate(ByVal WinTtl As String)
        If WinTtl = Bricscad.ApplicationServices.Application.MainWindow.Text Then Exit Sub
        Microsoft.VisualBasic.Interaction.AppActivate(WinTtl)
    End Sub
#End Region

End Module
