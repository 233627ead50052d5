Imports System.Diagnostics
Imports System.IO

''' <summary>Runs the host program with the plug-in, as the README's start command does.</summary>
Public Module HostRun

    ''' <summary>Where the tests were built (tests/bin/Debug), also when the runner copies them.</summary>
    Public ReadOnly Property OutDir As String
        Get
            Return Path.GetDirectoryName(New Uri(GetType(HostRun).Assembly.CodeBase).LocalPath)
        End Get
    End Property

    ''' <summary>The checkout's root.</summary>
    Public ReadOnly Property RepDir As String
        Get
            Return Path.GetFullPath(Path.Combine(OutDir, "..", "..", ".."))
        End Get
    End Property

    ''' <summary>Feeds the lines to the host's standard input; returns its output and exit code.</summary>
    Public Function Run(ByVal InpTxt As String, ByRef ExiCod As Integer) As String
        Dim PrcInf As New ProcessStartInfo("mono", "stubs/CadHost/bin/Debug/CadHost.exe 008_TorneTix/src/bin/Debug/TorneTix.dll") With {
            .WorkingDirectory = RepDir, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        PrcInf.EnvironmentVariables("MONO_IOMAP") = "all"
        Using HstPrc As Process = Process.Start(PrcInf)
            Dim ErrTsk = HstPrc.StandardError.ReadToEndAsync()
            HstPrc.StandardInput.Write(InpTxt)
            HstPrc.StandardInput.Close()
            Dim OutTxt As String = HstPrc.StandardOutput.ReadToEnd()
            HstPrc.WaitForExit(120000)
            ExiCod = HstPrc.ExitCode
            Return OutTxt & ErrTsk.Result
        End Using
    End Function

End Module
