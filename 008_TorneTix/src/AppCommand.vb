' Defines BricsCAD commands on the shared AppCommand class. TestProc runs the GDAL ogr2ogr tool as
' a child process to convert an input file to ESRI Shapefile, then echoes how long it took.
' UpdSelLnk selects the entities that carry extended data registered under DSMW_UPDATE and passes
' their ids to ObjectUpdate. ObjectUpdate handles every object that is not erased inside one
' document lock and one transaction. It then swaps ids for queued replacements, erases the queued
' objects and regenerates the display.
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports _acdb = Teigha.DatabaseServices
Imports _acge = Teigha.GraphicsInterface
Imports _actm = Teigha.TimeSavers
Imports _acrx = Teigha.Runtime
Imports _acpl = Teigha.PlottingServices
Imports _acgi = Teigha.GraphicsSystem
Imports _acgs = Teigha.GraphicsSystem
Imports _acbr = Bricscad.ApplicationServices
Imports _bcdb = Bricscad.DatabaseServices
Imports _bcwn = Bricscad.Windows
Imports _ed = Bricscad.EditorInput
Partial Public Class AppCommand

    ''' <summary>
    ''' Shared work state for ObjectUpdate. DelLst and SwpDic are cleared when an update starts and
    ''' read after the per-object pass, so entries added during that pass last for the whole update.
    ''' </summary>
    Private Shared DelLst As New List(Of _acdb.ObjectId)
    Private Shared SurLst As New List(Of _acdb.ObjectId)
    Private Shared SwpDic As New Dictionary(Of _acdb.ObjectId, _acdb.ObjectId)
    Public Shared PrjTre As _bcwn.PaletteSet = Nothing
    Private Shared LnkIns As _bcwn.PaletteSet = Nothing
    Public Shared CurTrk As _bcwn.PaletteSet = Nothing
    Public Shared GpsTrk As _bcwn.PaletteSet = Nothing
    Public Shared SelVue As _bcwn.PaletteSet = Nothing
    Public Shared CurLidEdt As _bcwn.PaletteSet = Nothing
    Private Shared ExtEdt As _bcwn.PaletteSet = Nothing
    Private Shared DmsDec As _bcwn.PaletteSet = Nothing
    Private Shared LibSym As _bcwn.PaletteSet = Nothing
    <_acrx.CommandMethod("TestProc")> _
     Public Shared Sub TestProc()
        Dim Ogr2Ogr As String = "E:\Programs\GDAL 3.21\bin"
        Dim Ogr2OgrExe As String = Ogr2Ogr & "\gdal\apps\ogr2ogr.exe"
        Dim InpFil As String = "D:\Temp\dkk_perceel.gml"
        Dim OutFil As String = "D:\Temp\Output"
        Dim StrTim As DateTime = Now
        Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating File ... ", False)
        Call SupGenSystem.DoEvents()
        Using Prcs As New System.Diagnostics.Process
            With Prcs
                With .StartInfo.EnvironmentVariables
                    ' Appending the tool folder to the child's PATH lets ogr2ogr find the
                    ' libraries beside it. Only the child's copy of the environment changes.
                    .Item("PATH") += IO.Path.PathSeparator & Ogr2Ogr
                End With
                .StartInfo.EnvironmentVariables.Add("GDAL_DATA", Ogr2Ogr & "\gdal-data")
                .StartInfo.EnvironmentVariables.Add("GDAL_DRIVER_PATH", Ogr2Ogr & "\gdal\plugins")
                .StartInfo.EnvironmentVariables.Add("PROJ_LIB", Ogr2Ogr & "\proj6\SHARE")
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                With .StartInfo
                    ' Each value is wrapped in double quotes so that the driver name and any path
                    ' containing spaces stay single arguments.
                    .Arguments = "-f " & SupExtStrings.InQuotes("ESRI Shapefile", """") & " " & SupExtStrings.InQuotes(OutFil, """") & " " & SupExtStrings.InQuotes(InpFil, """")
                End With
                .StartInfo.WorkingDirectory = IO.Path.GetDirectoryName(Ogr2OgrExe)
                .StartInfo.FileName = Ogr2OgrExe
                .Start()
                ' Reading standard output to the end before WaitForExit keeps the child from
                ' blocking on a full output pipe, which would hang both processes.
                .StandardOutput.ReadToEnd()
                .WaitForExit()
            End With
        End Using
        ' The same prefix is echoed again with the elapsed time appended. For example, a run of
        ' 1.5 s is shown as "1.5000 Seconds".
        Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating File ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
        Call SupGenSystem.DoEvents()
    End Sub
    <_acrx.CommandMethod("TestGM")> _
     Public Shared Sub TestGM()
    End Sub
    <_acrx.CommandMethod("UpdSelLnk")>
     Public Shared Sub UpdSelLnk()
        Dim SnpFil As New List(Of _acdb.TypedValue)
        ' This filter on the extended-data application name makes SelectAll return only entities
        ' that carry DSMW_UPDATE data.
        SnpFil.Add(New _acdb.TypedValue(_acdb.DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        Dim OutSel As _ed.SelectionFilter
        Dim UpdRes As _ed.PromptSelectionResult
        Dim UpdSet As List(Of _acdb.ObjectId)
        OutSel = New _ed.SelectionFilter(SnpFil.ToArray())
        UpdRes = SupExtEditor.ActEdt().SelectAll(New _ed.SelectionFilter(SnpFil.ToArray()))
        ' When nothing matches, Value is Nothing, so the command reports that no objects were
        ' found instead of calling ObjectUpdate.
        If (UpdRes.Value IsNot Nothing) Then
            UpdSet = New List(Of _acdb.ObjectId)(UpdRes.Value.GetObjectIds())
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Updating (" & UpdSet.Count & ") Objects ... ", False)
            Call SupGenSystem.DoEvents()
            Call AppCommand.ObjectUpdate(UpdSet)
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Updating (" & UpdSet.Count & ") Objects ... Done.", True)
            Call SupGenSystem.DoEvents()
        Else
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> No Updateable Objects Found !!!", True)
            Call SupGenSystem.DoEvents()
        End If
    End Sub
    Public Shared Sub ObjectUpdate(ByVal OidCol As List(Of _acdb.ObjectId))
        ' AppUpdAct stays True for the whole update and is reset only at the end. The shared lists
        ' are emptied so that no ids from an earlier run get swapped or erased.
        AppSupport.AppUpdAct = True : DelLst.Clear() : SwpDic.Clear()
        Using ActDocLock As _acbr.DocumentLock = SupExtEditor.ActDoc().LockDocument()
            Using PrjTrn As _acdb.Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
                For Each ObjIds As _acdb.ObjectId In OidCol
                    ' Erased ids are skipped. Anything the per-object overload adds to SwpDic or
                    ' DelLst is processed after this loop.
                    If (Not ObjIds.IsErased) Then
                        Call ObjectUpdate(ObjIds)
                    End If
                Next
                For Each DicEnt As KeyValuePair(Of _acdb.ObjectId, _acdb.ObjectId) In SwpDic
                    Dim AcdEnt As _acdb.Entity
                    Dim SrcOid As _acdb.ObjectId = DicEnt.Key
                    Dim DstOid As _acdb.ObjectId = DicEnt.Value
                    AcdEnt = PrjTrn.GetObject(DstOid, _acdb.OpenMode.ForWrite)
                    ' The id is queued before the swap. After SwapIdWith, that id points to the
                    ' object that held the source id, so erasing it removes the old object while
                    ' the replacement keeps the source id.
                    DelLst.Add(AcdEnt.ObjectId)
                    AcdEnt.SwapIdWith(SrcOid, True, True)
                Next
                For Each DltOid As _acdb.ObjectId In DelLst
                    Call SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs(), DltOid)
                Next
                ' Swaps and erasures become permanent only on Commit. If an exception is thrown
                ' before this line, disposing the transaction rolls them all back.
                PrjTrn.Commit()
            End Using
        End Using
        ' The regen runs after the lock and the transaction are released, so the screen shows the
        ' committed changes.
        Call _acbr.Application.DocumentManager.MdiActiveDocument.Editor.Regen()
        Call _acbr.Application.UpdateScreen()
        AppSupport.AppUpdLst.Clear() : AppSupport.AppUpdAct = False
    End Sub
End Class
