Imports System.IO
Imports System.Net.NetworkInformation

''' <summary>System helpers: window messages, file names and paths, files in use, the machine key.</summary>
Public Module SupGenSystem

#Region "Messages"

    ''' <summary>Handles the window messages waiting, so forms and the host stay responsive during long work.</summary>
    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

#End Region

#Region "Files"

    ''' <summary>A file name with text appended to its name and a new extension: ("C:\a\b.las", " (Grounded)", ".laz") gives "C:\a\b (Grounded).laz".</summary>
    Public Function FileNameAppended(FilSpc As String, AppStr As String, NewExt As String) As String
        Dim DirNam As String = Path.GetDirectoryName(FilSpc)
        Dim FilNam As String = Path.GetFileNameWithoutExtension(FilSpc) & AppStr
        If String.IsNullOrEmpty(NewExt) Then NewExt = Path.GetExtension(FilSpc)
        If NewExt <> "" AndAlso Not NewExt.StartsWith(".") Then NewExt = "." & NewExt
        If String.IsNullOrEmpty(DirNam) Then Return FilNam & NewExt
        Return Path.Combine(DirNam, FilNam & NewExt)
    End Function

    ''' <summary>
    ''' The path of TarPth relative to the folder of the file BasFil, such as ".\Images\a.tif" or
    ''' "..\a.tif"; TarPth itself when the two share no root.
    ''' </summary>
    Public Function GetRelativePath(BasFil As String, TarPth As String) As String
        If String.IsNullOrEmpty(BasFil) OrElse String.IsNullOrEmpty(TarPth) Then Return TarPth
        Dim BasDir As String = Path.GetDirectoryName(Path.GetFullPath(BasFil))
        If String.IsNullOrEmpty(BasDir) Then Return TarPth
        Dim FulTar As String = Path.GetFullPath(TarPth)
        If Not String.Equals(Path.GetPathRoot(BasDir), Path.GetPathRoot(FulTar), StringComparison.OrdinalIgnoreCase) Then Return TarPth
        Dim SepChr As Char = Path.DirectorySeparatorChar
        Dim BasPrt() As String = BasDir.TrimEnd(SepChr).Split(SepChr)
        Dim TarPrt() As String = FulTar.Split(SepChr)
        Dim ComCnt As Integer = 0
        While ComCnt < BasPrt.Length AndAlso ComCnt < TarPrt.Length - 1 AndAlso String.Equals(BasPrt(ComCnt), TarPrt(ComCnt), StringComparison.OrdinalIgnoreCase)
            ComCnt += 1
        End While
        Dim RelPrt As New List(Of String)
        If ComCnt = BasPrt.Length Then RelPrt.Add(".")
        For UpIdx As Integer = ComCnt To BasPrt.Length - 1
            RelPrt.Add("..")
        Next
        RelPrt.AddRange(TarPrt.Skip(ComCnt))
        Return String.Join(SepChr.ToString(), RelPrt)
    End Function

    ''' <summary>True when a file exists and another process holds it open.</summary>
    Public Function FileInUse(FilNam As String) As Boolean
        If Not File.Exists(FilNam) Then Return False
        Try
            Using FilStm As New FileStream(FilNam, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        Catch ex As UnauthorizedAccessException
            Return True
        End Try
    End Function

#End Region

#Region "Machine"

    ''' <summary>
    ''' The physical address of the first working network adapter (12 hex digits), also put on
    ''' the clipboard; "" when there is none.
    ''' </summary>
    Public Function GetMacAddress() As String
        Dim MacStr As String = ""
        For Each NetAda As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If NetAda.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse NetAda.OperationalStatus <> OperationalStatus.Up Then Continue For
            Dim AdaStr As String = NetAda.GetPhysicalAddress().ToString()
            If AdaStr.Length = 12 AndAlso AdaStr <> "000000000000" Then MacStr = AdaStr : Exit For
        Next
        If MacStr <> "" Then
            Try
                Clipboard.SetText(MacStr)
            Catch ex As Exception
            End Try
        End If
        Return MacStr
    End Function

#End Region

#Region "Backups"
    ''' <summary>
    ''' Copies an existing file to FilNam.bak before it is rewritten. OvrBak False keeps an earlier
    ''' backup (the first original stays); True replaces it.
    ''' </summary>
    Public Sub BackupFile(ByVal FilNam As String, ByVal OvrBak As Boolean)
        FilNam = FilNam.Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(FilNam) Then Exit Sub
        Dim BakNam As String = FilNam & ".bak"
        If File.Exists(BakNam) AndAlso Not OvrBak Then Exit Sub
        File.Copy(FilNam, BakNam, True)
    End Sub
#End Region

End Module
