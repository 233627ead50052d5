Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Unpacks zip archives: one named file (the helper programs packed in SupportExec.bin) or a
''' whole archive into a folder.
''' </summary>
Public Module GenCompression

    ''' <summary>
    ''' Writes the archive entry with this file name (found in any folder of the archive, case
    ''' ignored) into the folder, over any older copy; False when the archive or the entry is missing.
    ''' </summary>
    Public Function DecompressFile(ByVal ZipPth As String, ByVal EntNam As String, ByVal TarFol As String) As Boolean
        If Not File.Exists(ZipPth) Then Return False
        Using ZipArc As ZipArchive = ZipFile.OpenRead(ZipPth)
            Dim ZipEnt As ZipArchiveEntry = ZipArc.Entries.FirstOrDefault(Function(e) String.Equals(e.Name, EntNam, StringComparison.OrdinalIgnoreCase))
            If ZipEnt Is Nothing Then Return False
            Directory.CreateDirectory(TarFol)
            ZipEnt.ExtractToFile(Path.Combine(TarFol, ZipEnt.Name), True)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Unpacks the whole archive into the folder, keeping its sub folders and replacing files
    ''' already there; False when the archive is missing.
    ''' </summary>
    Public Function DecompressZip(ByVal ZipPth As String, ByVal TarFol As String) As Boolean
        If Not File.Exists(ZipPth) Then Return False
        Directory.CreateDirectory(TarFol)
        Using ZipArc As ZipArchive = ZipFile.OpenRead(ZipPth)
            For Each ZipEnt As ZipArchiveEntry In ZipArc.Entries
                Dim TarPth As String = Path.GetFullPath(Path.Combine(TarFol, ZipEnt.FullName))
                ' Folder entries have no name.
                If ZipEnt.Name.Length = 0 Then
                    Directory.CreateDirectory(TarPth)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(TarPth))
                    ZipEnt.ExtractToFile(TarPth, True)
                End If
            Next
        End Using
        Return True
    End Function

End Module
