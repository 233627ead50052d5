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

#Region "Ini Files"
    ''' <summary>Reads the Key=Value lines of the [SecNam] section of an ini file into IniDic (a key already there is replaced). False when the file or section is missing.</summary>
    Public Function ReadIniFile(ByVal IniDic As Dictionary(Of String, String), ByVal FilNam As String, ByVal SecNam As String) As Boolean
        If Not IO.File.Exists(FilNam) Then Return False
        Dim InSec As Boolean = False, SecFnd As Boolean = False
        For Each IniLin As String In IO.File.ReadAllLines(FilNam)
            Dim CurLin As String = IniLin.Trim
            If CurLin.StartsWith("[") AndAlso CurLin.EndsWith("]") Then
                InSec = String.Equals(CurLin.Substring(1, CurLin.Length - 2).Trim, SecNam, StringComparison.OrdinalIgnoreCase)
                SecFnd = SecFnd OrElse InSec
            ElseIf InSec AndAlso CurLin.Contains("=") AndAlso Not CurLin.StartsWith(";") Then
                Dim EqlIdx As Integer = CurLin.IndexOf("=")
                IniDic(CurLin.Substring(0, EqlIdx).Trim) = CurLin.Substring(EqlIdx + 1).Trim
            End If
        Next
        Return SecFnd
    End Function

    ''' <summary>Writes IniDic as the Key=Value lines of the [SecNam] section of an ini file; the file's other sections are kept.</summary>
    Public Sub WriteIniFile(ByVal IniDic As Dictionary(Of String, String), ByVal FilNam As String, ByVal SecNam As String)
        Dim OutLst As New List(Of String)
        Dim InSec As Boolean = False
        If IO.File.Exists(FilNam) Then
            For Each IniLin As String In IO.File.ReadAllLines(FilNam)
                Dim CurLin As String = IniLin.Trim
                If CurLin.StartsWith("[") AndAlso CurLin.EndsWith("]") Then
                    InSec = String.Equals(CurLin.Substring(1, CurLin.Length - 2).Trim, SecNam, StringComparison.OrdinalIgnoreCase)
                End If
                If Not InSec Then OutLst.Add(IniLin)
            Next
        End If
        OutLst.Add("[" & SecNam & "]")
        For Each IniKvp As KeyValuePair(Of String, String) In IniDic
            OutLst.Add(IniKvp.Key & "=" & IniKvp.Value)
        Next
        IO.File.WriteAllLines(FilNam, OutLst)
    End Sub
#End Region

#Region "Drawing Files"
    ''' <summary>Properties of a drawing file read from its header: name, folder, format version, size and dates, one per line.</summary>
    Public Function DwgInformation(ByVal FilNam As String) As String
        If Not IO.File.Exists(FilNam) Then Return "File not found: " & FilNam
        Dim VerCod As String = ""
        Using DwgStr As New IO.FileStream(FilNam, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim VerBuf(5) As Byte
            Dim BytCnt As Integer = DwgStr.Read(VerBuf, 0, 6)
            VerCod = System.Text.Encoding.ASCII.GetString(VerBuf, 0, BytCnt)
        End Using
        Dim VerNam As String
        Select Case VerCod
            Case "AC1012" : VerNam = "R13"
            Case "AC1014" : VerNam = "R14"
            Case "AC1015" : VerNam = "2000"
            Case "AC1018" : VerNam = "2004"
            Case "AC1021" : VerNam = "2007"
            Case "AC1024" : VerNam = "2010"
            Case "AC1027" : VerNam = "2013"
            Case "AC1032" : VerNam = "2018"
            Case Else : VerNam = "unknown"
        End Select
        Dim FilInf As New IO.FileInfo(FilNam)
        Return "Name: " & FilInf.Name & vbCrLf &
               "Folder: " & FilInf.DirectoryName & vbCrLf &
               "Format: " & VerCod & " (" & VerNam & ")" & vbCrLf &
               "Size: " & FilInf.Length.ToString("#,##0") & " bytes" & vbCrLf &
               "Created: " & FilInf.CreationTime.ToString & vbCrLf &
               "Modified: " & FilInf.LastWriteTime.ToString
    End Function
#End Region

#Region "Speech"
    ''' <summary>
    ''' Speaks the text with the system's speech engine. SpkFlg 1 returns at once (asynchronous),
    ''' 0 waits until done. Without a speech engine on the machine nothing is said.
    ''' </summary>
    Public Sub Speak(ByVal SpkTxt As String, ByVal SpkFlg As Integer)
        Dim SpkTyp As Type = Type.GetType("System.Speech.Synthesis.SpeechSynthesizer, System.Speech, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35", False)
        If SpkTyp Is Nothing OrElse String.IsNullOrEmpty(SpkTxt) Then Exit Sub
        Try
            Dim SpkObj As Object = Activator.CreateInstance(SpkTyp)
            If (SpkFlg And 1) = 1 Then
                SpkTyp.GetMethod("SpeakAsync", New Type() {GetType(String)}).Invoke(SpkObj, New Object() {SpkTxt})
            Else
                SpkTyp.GetMethod("Speak", New Type() {GetType(String)}).Invoke(SpkObj, New Object() {SpkTxt})
                CType(SpkObj, IDisposable).Dispose()
            End If
        Catch ex As Exception
            ' No voice installed: stay silent.
        End Try
    End Sub
#End Region

#Region "Relative Paths"
    ''' <summary>True for a path given relative to the drawing (".\x", "..\x" or no root).</summary>
    Public Function IsRelativeName(ByVal PthStr As String) As Boolean
        If String.IsNullOrEmpty(PthStr) Then Return False
        If PthStr.StartsWith(".") Then Return True
        Return Not (PthStr.StartsWith("\") OrElse PthStr.StartsWith("/") OrElse (PthStr.Length > 1 AndAlso PthStr(1) = ":"c))
    End Function

    ''' <summary>The full path of a relative path, taken from the folder of the base file.</summary>
    Public Function GetRelativeRev(ByVal BasFil As String, ByVal RelPth As String) As String
        Dim BasDir As String = Path.GetDirectoryName(BasFil.Replace("\", Path.DirectorySeparatorChar))
        Return Path.GetFullPath(Path.Combine(If(BasDir, ""), RelPth.Replace("\", Path.DirectorySeparatorChar)))
    End Function
#End Region

#Region "Files"
    ''' <summary>Reads "key,value" lines into the dictionary; a key already there keeps its value.</summary>
    Public Sub ReadCsvFile(ByRef KeyDic As Dictionary(Of String, String), ByVal FilNam As String)
        FilNam = FilNam.Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(FilNam) Then Exit Sub
        For Each LinStr As String In File.ReadAllLines(FilNam)
            Dim SepIdx As Integer = LinStr.IndexOf(","c)
            If SepIdx <= 0 Then Continue For
            Dim KeyStr As String = LinStr.Substring(0, SepIdx).Trim.Trim(""""c)
            If Not KeyDic.ContainsKey(KeyStr) Then KeyDic.Add(KeyStr, LinStr.Substring(SepIdx + 1).Trim.Trim(""""c))
        Next
    End Sub
#End Region

#Region "Windows"
    ' AppActivate stands in for the Microsoft.VisualBasic one, which under Mono looks for a process
    ' with that title: the host's window is the stand-in's own here.
    ''' <summary>Activates the host's window by its title; any other title goes to the run-time's AppActivate.</summary>
    Public Sub AppActivate(ByVal WinTtl As String)
        If WinTtl = Bricscad.ApplicationServices.Application.MainWindow.Text Then Exit Sub
        Microsoft.VisualBasic.Interaction.AppActivate(WinTtl)
    End Sub
#End Region

End Module
