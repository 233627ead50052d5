' Holds the plug-in's shared constants and module-wide state, which the startup handlers read and
' write, plus helpers that read database files through a separate executable. Each Db function
' unpacks that executable from a compressed support file into the temp folder. It then runs it
' hidden, with a verb argument and quoted paths, collects the result and deletes the executable.
' Table data comes back as XSD and XML files in the temp folder, while field and table names come
' back as lines on standard output.
Imports Teigha.Runtime
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module AppSupport
    '
    'APPLICATION CONSTANTS
    '
    Public Const AppKey As String = "MapWorks"
    Public Const AppIni As String = "MW"
    Public Const AppPntSel As String = "INSERT"

    ''' <summary>
    ''' These are xdata application names used to tag entities. AppStartup uses the literals
    ''' "DSMW_UPDATE" and "DSCS_LNKGEOUPD", which must stay equal to AidUpdSig and AidLnkGeo.
    ''' </summary>
    Public Const AidFigOfs As String = "DSMW_FEALNKOFS"
    Public Const AidUpdSig As String = "DSMW_UPDATE"
    Public Const AidBrkTag As String = "DSMW_BREAKTAG"
    Public Const AidBndTag As String = "DSMW_BOUNDTAG"
    Public Const AidSecTag As String = "DSMW_SECSRC"
    Public Const AidSmpTag As String = "DSMW_SECSMP"
    '
    Public Const AppSurBlk As String = "MapWorks Surface Geometry Block"
    Public Const AidLnkGeo As String = "DSCS_LNKGEOUPD"
    Public Const AppSet As String = "AppGenSet"
    '
    'APPLICATION DECLARATIONS
    '
    Public AppLstOid As ObjectId
    Public AppOvrObj As RegenOverrule
    '
    Public AppHovPnt As Boolean = False
    Public AppHovTri As Boolean = False
    ''' <summary>
    ''' Nothing gives the default point, which never matches a real triangle key, so the first
    ''' triangle hovered is always drawn.
    ''' </summary>
    Public AppHovCen As Point3d = Nothing
    Public AppHovSur As String = ""
    Public AppLstGps As Point3d = Nothing

    Public AppPntNam As Boolean = False
    ''' <summary>
    ''' This default is copied from MapDefault once, when the module is first used.
    ''' </summary>
    Public AppPntDec As Integer = MapDefault.PntDecTol

    Public AppDelLst As New List(Of String)
    '
    'DYNAMIC UPDATES
    '
    Public AppUpdAct As Boolean = False 'Updates are performed from a command
    ''' <summary>
    ''' ObjOpenForMod fills this list during a command, and CmdStarted empties it at the next
    ''' command start.
    ''' </summary>
    Public AppUpdLst As New List(Of ObjectId)
    '
    Public AppTopFol As String = My.Application.Info.DirectoryPath
    Public AppDatFol As String = My.Application.Info.DirectoryPath & "\Data"

    'Alternate crd display
    Public AppAltDec As Integer = SupExtRegistry.RegGetValue(AppKey, "PrjAltCrd", "AltDec", 2)
    Public AppAltSys As String = SupExtRegistry.RegGetValue(AppKey, "PrjAltCrd", "AltSys", "LL84")
    ''' <summary>
    ''' In these templates &lt;Y&gt; and &lt;X&gt; mark where the coordinates go, and \P is the
    ''' MText paragraph break.
    ''' </summary>
    Public AppAltSph As String = SupExtRegistry.RegGetValue(AppKey, "PrjAltCrd", "SphTpl", "<Y>\P<X>")
    Public AppAltPln As String = SupExtRegistry.RegGetValue(AppKey, "PrjAltCrd", "PlnTpl", "N:<Y>\PE:<X>")
    '
    'APPLICATION FUNCTIONS
    '
    Public Function DbGetDataTable(ByVal FilNam As String, ByVal TblNam As String) As DataTable
        ' Returns an empty table when the helper writes no schema file.
        Dim RtnTbl As New DataTable()

        'Executable name
        Dim ExePth As String = Path.GetTempPath & "DsDbsJet.exe"
        '
        GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", "DsDbsJet.exe", Path.GetTempPath)
        'XSD Schema
        Dim SchPth As String = Path.GetTempPath & "tempfile.xsd"
        'XML Data
        Dim XmlPth As String = Path.GetTempPath & "tempfile.xml"

        'Delete temporary files before exporting to avoid problems
        System.IO.File.Delete(SchPth) : System.IO.File.Delete(XmlPth)

        '
        'Create the process
        '
        Using ActPrc As New Process
            With ActPrc
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                ' Each path is wrapped in double quotes so that paths containing spaces reach the
                ' helper as single arguments.
                .StartInfo.Arguments = "/GetDataTable " & InQuotes(FilNam, """") & " " & InQuotes(TblNam, """") & " " & InQuotes(SchPth, """") & " " & InQuotes(XmlPth, """")
                .StartInfo.FileName = ExePth
                .Start()
                ' The call waits for the helper to exit before the output files are read.
                .WaitForExit()
            End With
        End Using
        '
        'Read and parse the File
        '
        If System.IO.File.Exists(SchPth) Then
            ' The schema is loaded first so that ReadXml fills typed columns. Both temp files are
            ' then removed.
            RtnTbl.ReadXmlSchema(SchPth) : RtnTbl.ReadXml(XmlPth)
            System.IO.File.Delete(SchPth) : System.IO.File.Delete(XmlPth)
        End If
        'Delete the executable
        System.IO.File.Delete(ExePth)
        Return RtnTbl
    End Function

    Public Function DbGetFieldList(ByVal FilNam As String, ByVal TblNam As String) As List(Of String)
        Dim RtnLst As New List(Of String)
        'Executable name
        Dim ExePth As String = Path.GetTempPath & "DsDbsJet.exe"
        '
        GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", "DsDbsJet.exe", Path.GetTempPath)
        '
        'Create the process
        '
        Dim DbMode As New Process
        With DbMode
            .StartInfo.UseShellExecute = False
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.CreateNoWindow = True
            .StartInfo.Arguments = "/GetFields " & InQuotes(FilNam, """") & " " & InQuotes(TblNam, """")
            .StartInfo.FileName = ExePth
            .Start()
        End With
        '
        'Read the return message into the list
        '
        Dim RtnVal As String = DbMode.StandardOutput.ReadToEnd
        ' Standard output is read to the end before waiting for exit, which avoids a deadlock if
        ' the output pipe fills.
        DbMode.WaitForExit()
        DbMode.Dispose()
        If IsValid(RtnVal) Then
            'Chomp the last CR off the string
            RtnVal = RtnVal.Substring(0, (RtnVal.Length - 2))
            ' The last two characters are removed, the text is split on CR, and the leftover LFs
            ' are stripped. For example, "A\r\nB\r\n" becomes "A\r\nB", then ["A", "\nB"], then
            ' ["A", "B"].
            Dim RtnLns() As String = RtnVal.Split(vbCr) : For Each FldStr As String In RtnLns : RtnLst.Add(FldStr.Replace(vbLf, "")) : Next
        End If
        'Delete the executable
        System.IO.File.Delete(ExePth)
        Return RtnLst
    End Function

    Public Function DbGetTableList(ByVal FilNam As String) As List(Of String)
        Dim RtnLst As New List(Of String)
        'Executable name
        Dim ExePth As String = Path.GetTempPath & "DsDbsJet.exe"
        GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", "DsDbsJet.exe", Path.GetTempPath)
        '
        'Create the process
        '
        Dim DbMode As New Process
        With DbMode
            .StartInfo.UseShellExecute = False
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.CreateNoWindow = True
            .StartInfo.Arguments = "/GetTables " & InQuotes(FilNam, """")
            .StartInfo.FileName = ExePth
            .Start()
        End With
        Dim RtnVal As String = DbMode.StandardOutput.ReadToEnd
        DbMode.WaitForExit()
        DbMode.Dispose()
        If IsValid(RtnVal) Then
            ' The output is parsed the same way as in DbGetFieldList, giving one table name per
            ' output line.
            RtnVal = RtnVal.Substring(0, (RtnVal.Length - 2))
            Dim RtnLns() As String = RtnVal.Split(vbCr) : For Each FldStr As String In RtnLns : RtnLst.Add(FldStr.Replace(vbLf, "")) : Next
        End If
        System.IO.File.Delete(ExePth)
        Return RtnLst
    End Function

    ''' <summary>
    ''' Returns the fixed value 21.99 whatever editor is passed in.
    ''' </summary>
    Public Function VersionMax(ByVal CurEdt As Editor) As Single
        Return 21.99
    End Function
End Module
