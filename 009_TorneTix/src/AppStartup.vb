' Sets up the plug-in when the host CAD application loads it. It registers this DLL for
' autoloading under the current user's registry, loads the menu group once, turns on regeneration
' overrules from saved label settings, and attaches document, command, database and point-monitor
' handlers. AddDocEvents attaches the per-document handlers for the active document, and
' DocCreated and DocDestroyed add and remove the same set for later documents. CmdStarted,
' ObjOpenForMod and CmdEnded share AppUpdAct and AppUpdLst: a command start empties the list,
' objects opened for modify that carry update xdata are queued, and the command end passes the
' queue to ObjectUpdate. HovCallBack draws transient feedback while AppHovPnt or AppHovTri is set.
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Implementing IExtensionApplication makes the host call Initialize when the assembly loads and
''' Terminate when it unloads.
''' </summary>
Public Class AppStartup : Implements IExtensionApplication

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' The trailing backslash lets file names be appended directly, as in the loader path and
        ' the menu file path.
        Dim AppFolder As String = My.Application.Info.DirectoryPath & "\"
        Dim AppDescr As String = My.Application.Info.Description
        Dim AppLoadr As String = AppFolder & My.Application.Info.AssemblyName & ".dll"

        ' The application key sits under the host product's registry root, in its Applications
        ' subkey, named by AppKey.
        Dim IniRoot As String = ProductKeyFull(ActEdt())
        Dim AppRoot As String = IniRoot & "\Applications\" & AppKey

        ' Registry value names are case-insensitive, so reading "Description" finds the
        ' "DESCRIPTION" value written below. A missing value is taken to mean the application is
        ' not yet registered, and the whole entry is created.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & AppRoot, "Description", Nothing) = Nothing Then
            Using BcEntry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AppRoot)
            ' The entry holds the description, the full path of this DLL as LOADER, and two
            ' numeric load settings.
            BcEntry.SetValue("DESCRIPTION", AppDescr, Microsoft.Win32.RegistryValueKind.String)
            BcEntry.SetValue("LOADER", AppLoadr, Microsoft.Win32.RegistryValueKind.String)
            BcEntry.SetValue("LOADCTRLS", 2, Microsoft.Win32.RegistryValueKind.DWord)
            BcEntry.SetValue("MANAGED", 1, Microsoft.Win32.RegistryValueKind.DWord)
            End Using
            '
            Dim PrmMsg As String = vbCr & "*** " & AppKey & " Registered for Autoloading ***" & vbCrLf
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(PrmMsg)
        Else
            ' For an existing entry only LOADER is checked. The other values are left as they
            ' were.
            Using BcEntry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AppRoot, True)
            Dim OldPath As String = BcEntry.GetValue("LOADER").ToString
            ' The comparison ignores case, so a path that differs only in letter case causes no
            ' write. A DLL moved to another folder rewrites the path and reports the update.
            If OldPath.ToUpper <> AppLoadr.ToUpper Then
                BcEntry.SetValue("LOADER", AppLoadr, Microsoft.Win32.RegistryValueKind.String)
                Dim UpdMsg As String = vbCr & "*** " & AppKey & " Autoloading Registration Updated ***" & vbCrLf
                Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(UpdMsg)
            End If
            End Using
        End If

        '
        'LOAD THE APPLICATION MENU
        '
        Dim MnuIsLod As Boolean = False
        ' The menu file is expected beside the DLL and is named after AppKey.
        Dim AppMnuFil As String = AppFolder & AppKey & ".cui"
        ' Loaded menu groups are matched by name without regard to case. This keeps a reload of
        ' the plug-in from loading the same menu group a second time.
        For Each CurGrp In Application.AcadApplication.MenuGroups
            If CurGrp.Name.ToUpper = AppKey.ToUpper Then MnuIsLod = True : Exit For
        Next
        'Load Project Support Menu
        If Not MnuIsLod Then Application.AcadApplication.MenuGroups.Load(AppMnuFil)
        '
        'DOCUMENT EVENTS
        '
        AddHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        ' DocActivated is attached but its body is empty.
        AddHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocDestroyed
        '
        'INITIATE THE REGENERATION OVERRULE & APPLY SETTINGS
        '
        AppOvrObj = New RegenOverrule
        AppOvrObj.PrcArcObj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabArc", False)
        AppOvrObj.PrcLinObj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabLin", False)
        AppOvrObj.PrcFacObj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabFac", False)
        AppOvrObj.PrcFeaObj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabFea", False)
        AppOvrObj.PrcPlnObj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabPln", False)
        AppOvrObj.PrcPl3Obj = SupExtRegistry.RegGetValue(AppKey, "FigLabInf", "LabPl3", False)
        '
        If AppOvrObj.PrcArcObj Then
            ' Each registration takes effect only once the global Overrule.Overruling switch is
            ' turned on further down.
            Overrule.AddOverrule(RXObject.GetClass(GetType(Arc)), AppOvrObj, False)
        End If
        If AppOvrObj.PrcFacObj Then
            Overrule.AddOverrule(RXObject.GetClass(GetType(Face)), AppOvrObj, False)
        End If
        If AppOvrObj.PrcLinObj Then
            Overrule.AddOverrule(RXObject.GetClass(GetType(Line)), AppOvrObj, False)
        End If
        If AppOvrObj.PrcPlnObj Then
            Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), AppOvrObj, False)
        End If
        If AppOvrObj.PrcPl3Obj Then
            Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), AppOvrObj, False)
        End If
        ' When DisPlnLtp is set, Polyline3d gets the shared overrule even if its label flag is
        ' off. The inner check stops it being added twice when the flag is already on. A new
        ' SnapOverrule is also registered for Polyline3d.
        If MapDefault.DisPlnLtp Then
            If Not AppOvrObj.PrcPl3Obj Then
                Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), AppOvrObj, False)
            End If
            Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), New SnapOverrule, False)
        End If
        '
        Overrule.Overruling = True
        '
        'DWGEDI EVENTS
        '
        AddHandler Application.SystemVariableChanged, AddressOf SysVarChanged
        '
        AddDocEvents(Application.DocumentManager.MdiActiveDocument)
        '
        Dim ShtNam As String = IIf(AppKey.StartsWith("C3D"), "Civil3D", ProductName(ActEdt()))
        ' The pointer size in bytes times 8 gives the bitness of the process, for example 8 × 8 =
        ' 64 in a 64-bit host.
        Dim BitVal As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(IntPtr)) * 8
        ' Only the major and minor version numbers appear, so version 3.1 prints as "3.1" whatever
        ' its build number.
        EchoString(ActEdt(), "DS> AlreMex MapWorks " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & " (" & BitVal.ToString & "bit) for " & ShtNam & " Loaded.", True)
        SetHelpFile(ActEdt(), "Combined")
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    ''' <summary>
    ''' Handlers are attached only when the document has a database. DocDestroyed removes the same
    ''' four handlers, so any change here must be mirrored there.
    ''' </summary>
    Private Sub AddDocEvents(ByVal UseDoc As Document)
        If UseDoc.Database IsNot Nothing Then
            AddHandler UseDoc.CommandWillStart, AddressOf CmdStarted
            AddHandler UseDoc.CommandEnded, AddressOf CmdEnded
            AddHandler UseDoc.Database.ObjectOpenedForModify, AddressOf ObjOpenForMod
            AddHandler UseDoc.Editor.PointMonitor, AddressOf HovCallBack
        End If
    End Sub

    ''' <summary>
    ''' REGENALL and U only clear the transient graphics and leave the update list untouched. For
    ''' any other command with dynamic updates enabled, the flag and list are reset so that only
    ''' objects modified during this command get queued.
    ''' </summary>
    Private Sub CmdStarted(ByVal sender As Object, ByVal e As CommandEventArgs)
        If e.GlobalCommandName.ToUpper = "REGENALL" Then
            DrawClear(ActEdt()) : Exit Sub
        ElseIf e.GlobalCommandName.ToUpper = "U" Then
            DrawClear(ActEdt()) : Exit Sub
        Else
            If MapDefault.GenDynUpd Then
                AppUpdAct = False
                AppUpdLst.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queued objects are updated only when dynamic updates are on and AppUpdAct is not set.
    ''' AppUpdAct also stops ObjOpenForMod from collecting, so updates run by a command do not queue
    ''' further updates.
    ''' </summary>
    Private Sub CmdEnded(ByVal sender As Object, ByVal e As CommandEventArgs)
        If MapDefault.GenDynUpd AndAlso Not AppUpdAct Then
            If AppUpdLst.Count > 0 Then ObjectUpdate(AppUpdLst)
        End If
    End Sub

    Private Sub DocActivated(sender As Object, e As DocumentCollectionEventArgs)

    End Sub

    Private Sub DocCreated(sender As Object, e As DocumentCollectionEventArgs)
        AddDocEvents(e.Document)
    End Sub

    Private Sub DocDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        If e.Document.Database IsNot Nothing Then
            RemoveHandler e.Document.CommandWillStart, AddressOf CmdStarted
            RemoveHandler e.Document.CommandEnded, AddressOf CmdEnded
            RemoveHandler e.Document.Database.ObjectOpenedForModify, AddressOf ObjOpenForMod
            RemoveHandler e.Document.Editor.PointMonitor, AddressOf HovCallBack
        End If
    End Sub

    ''' <summary>
    ''' Runs on every cursor move. Point mode reports a survey point symbol under the cursor.
    ''' Triangle mode draws the surface triangle under the cursor with its contours and slope, and
    ''' adds the elevation to the tooltip.
    ''' </summary>
    Private Sub HovCallBack(sender As Object, e As PointMonitorEventArgs)
        If AppHovPnt Then
            Dim HovPth() As FullSubentityPath = e.Context.GetPickedEntities
            If HovPth.Length > 0 Then
                ' The transaction exists only so GetObject can open entities for read. It is
                ' disposed without a commit.
                Using BlkTrs As Transaction = ActEdt.Document.TransactionManager.StartTransaction
                    For i As Integer = 0 To HovPth.Length - 1
                        Dim CurPth As FullSubentityPath = HovPth(i)
                        ' The first id in the subentity path is the top-level entity that was
                        ' picked.
                        Dim CurOid As ObjectId = CurPth.GetObjectIds()(0)

                        ' The last reported entity is skipped, so resting the cursor on the same
                        ' point does not report it again.
                        If Not CurOid.Equals(AppLstOid) Then
                            Dim CurEnt = CurOid.GetObject(OpenMode.ForRead)
                            Dim NxtPnt As Point3d = Nothing

                            ' Only block references whose block name equals the configured point
                            ' symbol name count as points.
                            If SplitLast(CurEnt.GetType.Name, "") = "BlockReference" Then
                                Dim CurBrf As BlockReference = CType(CurEnt, BlockReference)

                                If CurBrf.Name.Equals(MapDefault.PntSymNam) Then
                                    NxtPnt = CurBrf.Position

                                    ' Once PumpPntString accepts a point, its id is remembered and
                                    ' the remaining picked entities are ignored.
                                    If PumpPntString(ActEdt(), NxtPnt) Then
                                        AppLstOid = CurOid : Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End Using
            End If
        End If

        If AppHovTri Then
            Dim TriSpt As String = ""
            Dim TxtSiz As Double = ActDbs().Textsize
            Dim CurPnt As Point3d = e.Context.RawPoint

            Using ActTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                ' The elevation is read from the surface named by AppHovSur and formatted to two
                ' decimals, so 123.456 becomes "SimpleTin: 123.46".
                Dim SpnDis As Double = Surfaces.ElevAtPoint(CurPnt, AppHovSur)
                TriSpt = "SimpleTin: " & SpnDis.ToString("0.00")

                Dim CurTri As Triangle = Surfaces.GetTriangleAt(CurPnt, AppHovSur)
                If CurTri IsNot Nothing Then
                    ' The point from CurTri(2) serves both as the key compared with AppHovCen and
                    ' as the position of the slope label.
                    Dim TriCen As Point3d = CurTri(2)

                    ' Redrawing happens only when the cursor enters a different triangle. Holding
                    ' Shift skips the clear, so earlier triangles stay drawn and build up on
                    ' screen.
                    If Not TriCen.Equals(AppHovCen) Then
                        If Not My.Computer.Keyboard.ShiftKeyDown Then DrawClear(ActEdt())
                        ' The edges are drawn in colour index 7.
                        DrawLine(ActEdt(), CurTri.PointA, CurTri.PointB, 7)
                        DrawLine(ActEdt(), CurTri.PointB, CurTri.PointC, 7)
                        DrawLine(ActEdt(), CurTri.PointC, CurTri.PointA, 7)

                        ' Contours are generated at a 2.0 interval across the triangle.
                        Dim CurCnt As List(Of Segment) = CurTri.Contours(2.0)
                        '
                        'Loop through and draw the contours
                        '
                        For Each SegBlk As Segment In CurCnt
                            ' A contour whose start elevation is a multiple of 10 is drawn in
                            ' colour 5 with an elevation label, and the rest in colour 9. For
                            ' example, 40 Mod 10 = 0 gets a label, while 42 Mod 10 = 2 does not.
                            ' The test is exact floating-point equality.
                            Dim CntVal As Double = SegBlk.BegPnt.Z Mod 10
                            If CntVal.Equals(0) Then
                                Dim CurAzuth As Double = Azimuth(SegBlk.BegPnt, SegBlk.EndPnt)
                                ' Folding azimuths above 180 keeps labels from reading upside
                                ' down, so 250 becomes 70. The labels are 0.6 of the drawing text
                                ' size.
                                If CurAzuth > 180.0 Then CurAzuth = CurAzuth - 180.0
                                DrawLine(ActEdt(), SegBlk.BegPnt, SegBlk.EndPnt, 5)
                                DrawText(ActEdt(), SegBlk.MidPnt, SegBlk.BegPnt.Z.ToString("0"), TxtSiz * 0.6, Azimuth2Math(CurAzuth), 5)
                            Else
                                DrawLine(ActEdt(), SegBlk.BegPnt, SegBlk.EndPnt, 9)
                            End If
                        Next
                        '
                        Dim TriAsp As Double = CurTri.Aspect
                        Dim TriSlp As Double = CurTri.Slope
                        ' In the custom format the "<" is a literal character, so a slope of
                        ' -12.34 prints as "<12.3". The label is rotated by the triangle's aspect.
                        DrawText(ActEdt(), TriCen, Math.Abs(TriSlp).ToString("<0.0"), TxtSiz, Azimuth2Math(Math.Abs(TriAsp)), 1)
                        AppHovCen = TriCen
                    End If
                Else
                    ' Off the surface, the graphics are cleared and AppHovCen is reset, so the
                    ' next triangle found is always redrawn.
                    DrawClear(ActEdt()) : AppHovCen = Nothing
                End If

                CurPnt = Nothing
                ActTrs.Commit()
            End Using

            ' TriSpt is filled inside the transaction, and the tooltip is extended only when
            ' IsValid accepts it.
            If IsValid(TriSpt) Then e.AppendToolTipText(TriSpt)
        End If
    End Sub

    Private Sub ObjOpenForMod(ByVal o As Object, ByVal e As ObjectEventArgs)
        If Not AppUpdAct AndAlso MapDefault.GenDynUpd AndAlso Not e.DBObject.IsErased Then
            Dim CurOid As ObjectId = e.DBObject.ObjectId

            ' An object carrying DSMW_UPDATE xdata is queued once, because its id is checked
            ' against the list first.
            If e.DBObject.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing Then
                If Not AppUpdLst.Contains(CurOid) Then AppUpdLst.Add(CurOid)
            End If

            ' Every xdata item with group code 1005, the xdata database-handle code, is passed
            ' through ObjMix2Oid and queued. These ids are appended without the Contains check
            ' used above, so the same id can be queued more than once.
            If e.DBObject.GetXDataForApplication("DSCS_LNKGEOUPD") IsNot Nothing Then
                Using CurRbf As ResultBuffer = e.DBObject.GetXDataForApplication("DSCS_LNKGEOUPD")
                    Dim rbi As ResultBufferEnumerator = CurRbf.GetEnumerator()
                    While rbi.MoveNext
                        Dim CurTyp As TypedValue = rbi.Current
                        If CurTyp.TypeCode = 1005 Then
                            AppUpdLst.Add(ObjMix2Oid(CurTyp.Value))
                        End If
                    End While
                End Using
            End If
        End If
    End Sub

    Private Sub SysVarChanged(ByVal sender As Object, ByVal e As SystemVariableChangedEventArgs)
        ' Only a change to TEXTSIZE made while SETVAR is the running command triggers the resize.
        ' Changes made by other commands are ignored.
        If e.Name.ToUpper = "TEXTSIZE" And Application.GetSystemVariable("CMDNAMES").ToUpper = "SETVAR" Then TextSizeChange()
    End Sub

    ''' <summary>
    ''' Resizes survey points and tagged labels to the new TEXTSIZE inside one transaction, then
    ''' regenerates the drawing.
    ''' </summary>
    Private Sub TextSizeChange()
        If MapDefault.GenDynUpd Then
            Dim ActTxtSiz As Double = ActDbs.Textsize

            Using ActTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                '
                'Update the PntObjs
                '
                If MapDefault.PntSizUpd Then
                    Dim PntLst As List(Of SurveyPoint) = Points.GetAll
                    If PntLst.Count > 0 Then
                        ' All survey points are rescaled to the new text size when point resizing
                        ' is enabled.
                        Points.SetScale(PntLst, ActTxtSiz)
                    End If
                End If
                '
                'Update the labels
                '
                If MapDefault.LblSizUpd Then
                    Dim FltLst As New List(Of TypedValue)
                    ' Group code 1001 holds the xdata application name, so the selection picks up
                    ' every entity tagged with DSMW_UPDATE.
                    FltLst.Add(New TypedValue(1001, "DSMW_UPDATE"))
                    Dim CurAuf As New SelectionFilter(FltLst.ToArray)

                    Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(FltLst.ToArray))
                    If SelRes.Value IsNot Nothing Then
                        Dim TxtLst As New List(Of ObjectId)(SelRes.Value.GetObjectIds)
                        For Each TxtOid As ObjectId In TxtLst
                            Using CurEnt As Entity = TxtOid.GetObject(OpenMode.ForWrite)
                                ' The item at index 1, right after the application name, holds the
                                ' label type code that chooses how the entity is resized.
                                Dim UpdVal As String = CurEnt.GetXDataForApplication("DSMW_UPDATE").AsArray(1).Value
                                Select Case UpdVal
                                    ' An entity of type CLM is cast to MText and takes the new
                                    ' height directly.
                                    Case "CLM"
                                        Using CurMtx As MText = CType(CurEnt, MText)
                                            CurMtx.TextHeight = ActTxtSiz
                                        End Using
                                    ' For a DD1 block, each attribute moves by the change in
                                    ' height, in directions at 270 and 90 degrees from its
                                    ' rotation azimuth, so TOPLINE and BOTLINE shift to opposite
                                    ' sides. For example, going from 2.0 to 2.5 moves each one by
                                    ' 0.5. Shrinking the text gives a negative offset and moves
                                    ' them the other way.
                                    Case "DD1"
                                        Dim CurBrf As BlockReference = CType(CurEnt, BlockReference)
                                        If CurBrf.AttributeCollection.Count > 0 Then
                                            For Each AttOid As ObjectId In CurBrf.AttributeCollection
                                                Dim CurRef As AttributeReference = AttOid.GetObject(OpenMode.ForWrite)
                                                Dim RefAng As Double = Math2Azimuth(CurRef.Rotation)
                                                Dim RefOfs As Double = ActTxtSiz - CurRef.Height
                                                If CurRef.Tag = "TOPLINE" Then
                                                    CurRef.AlignmentPoint = PntPolar(CurRef.AlignmentPoint, RefAng + 270.0, RefOfs, Double.MinValue)
                                                ElseIf CurRef.Tag = "BOTLINE" Then
                                                    CurRef.AlignmentPoint = PntPolar(CurRef.AlignmentPoint, RefAng + 90.0, RefOfs, Double.MinValue)
                                                End If
                                                ' The height is set only after the alignment point
                                                ' has moved, because the offset above is computed
                                                ' from the old height.
                                                CurRef.Height = ActDbs.Textsize
                                                CurRef.Dispose()
                                            Next
                                        End If
                                End Select
                            End Using
                        Next
                    End If
                End If
                '
                ActTrs.Commit()
            End Using

            '
            'Regenerate the drawing
            '
            ActEdt.Regen()
        End If
    End Sub

End Class
