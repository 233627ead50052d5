Imports System.IO
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Jobs that a fault of the host stand-in or of the shipped data made fail (issue 12).</summary>
Public Class HostFaultTests

    ''' <summary>The LISP surface maker takes its files as a list: only the second one exists.</summary>
    <Fact>
    Public Sub LispMakeTinTakesAListOfFiles()
        Dim XyzPth As String = Path.Combine(Path.GetTempPath(), "HostFaultB.xyz")
        File.WriteAllText(XyzPth, "0 0 10" & vbLf & "10 0 11" & vbLf & "0 10 12" & vbLf & "10 10 13" & vbLf)
        Dim ExiCod As Integer
        Dim OutTxt As String = HostRun.Run("(dsmw_maketin (""" & XyzPth & ".none"" """ & XyzPth & """) ""LspTin"" (0 0 0) (0 0 0))" & vbLf, ExiCod)
        Assert.Contains(vbLf & "T" & vbLf, OutTxt.Replace(vbCr, ""))
        Assert.Contains("block LspTin at (0,0,0)", OutTxt)
    End Sub

End Class
