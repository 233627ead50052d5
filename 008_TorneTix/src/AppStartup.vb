' Hooks the add-in into the BricsCAD host when its assembly loads. Initialize registers the DLL
' for autoloading under the current user's registry key, loads the menu file if it is absent,
' installs display overrules, subscribes to document, command, database, cursor and
' system-variable events, and prints a load banner. AddDocEvents attaches per-document handlers to
' the active document and to each new one, and DocDestroyed detaches them. Between CmdStarted and
' CmdEnded, ObjOpenForMod collects ObjectIds into the shared AppUpdLst, which is passed to
' AppCommand.ObjectUpdate when the command ends. HovCallBack draws transient hover feedback, and
' TextSizeChange rescales tagged objects after TEXTSIZE is set.
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors

Imports Bricscad.Runtime
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices


Imports Surfaces = TorneTix.Surfaces
Imports Tolerance = TorneTix.SupGenMath

''' <summary>
''' Extension entry point that the host finds through IExtensionApplication. Its event handlers read
''' and write module-level state such as AppUpdLst, AppUpdAct and AppHovCen, which lives outside
''' this class.
''' </summary>
Public Class AppStartup
    Implements Runtime.IExtensionApplication

    ''' <summary>
    ''' Runs once, when the host loads the assembly. The order of steps matters: the registry and
    ''' the menu are handled first, and the overrule object must exist before its flags are read and
    ''' it is registered.
    ''' </summary>
    Sub Initialize() Implements Runtime.IExtensionApplication.Initialize
        Dim AppPth As String = My.Application.Info.DirectoryPath & "\"
        Dim AppDsc As String = My.Application.Info.Description()
        Dim AppLdr As String = AppPth & My.Application.Info.AssemblyName & ".dll"
        ' The autoload key is built under the host product's own registry root, so each host
        ' product keeps a separate registration.
        Dim SysKey As String = SupExtEditor.ProductKeyFull(SupExtEditor.ActEdt()) & "\Applications\MapWorks"
        Dim LodRef As Microsoft.Win32.RegistryKey
        Dim MsgStr As String

        ' Windows registry value names are case-insensitive, so this check also matches the
        ' DESCRIPTION value written below. A missing value means the application is registered for
        ' the first time.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & SysKey, "Description", Nothing) = Nothing Then
            LodRef = Nothing
            LodRef = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SysKey)
            LodRef.SetValue("DESCRIPTION", AppDsc, Microsoft.Win32.RegistryValueKind.String)
            LodRef.SetValue("LOADER", AppLdr, Microsoft.Win32.RegistryValueKind.String)
            ' LOADCTRLS 2 and MANAGED 1 are the demand-load flags that ask the host to load this
            ' file at startup as a managed assembly.
            LodRef.SetValue("LOADCTRLS", 2, Microsoft.Win32.RegistryValueKind.DWord)
            LodRef.SetValue("MANAGED", 1, Microsoft.Win32.RegistryValueKind.DWord)
            MsgStr = vbCr & "*** MapWorks Registered for Autoloading ***" & vbCrLf
            Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(MsgStr)
        Else
            LodRef = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SysKey, True)
            ' The paths are compared case-insensitively. Only the LOADER path is rewritten, so a
            ' DLL that was moved to another folder re-registers itself without touching the other
            ' values.
            If LodRef.GetValue("LOADER").ToString().ToUpper() <> AppLdr.ToUpper() Then
                LodRef.SetValue("LOADER", AppLdr, Microsoft.Win32.RegistryValueKind.String)
                MsgStr = vbCr & "*** MapWorks Autoloading Registration Updated ***" & vbCrLf
                Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(MsgStr)
            End If
        End If
        ' Both branches leave LodRef open, so it is closed here once.
        LodRef.Close()

        '=== Check for menu loaded, if not load it
        Dim TmpStr As String = "MapWorks"
        Dim Loaded As Boolean = False
        ' MenuGroups is a late-bound COM collection, so Men.Name is resolved at run time. The
        ' names are compared in upper case.
        For Each Men As Object In Bricscad.ApplicationServices.Application.AcadApplication.MenuGroups
            If Men.Name.ToUpper() = TmpStr.ToUpper() Then
                Loaded = True
                Exit For
            End If
        Next
        ' The .cui file is expected in the same folder as the assembly.
        If Not Loaded Then Bricscad.ApplicationServices.Application.AcadApplication.MenuGroups.Load(AppPth & TmpStr & ".cui")

        '=== Register Events (Newer added events to the list in AddDocEvents subroutine)
        AddHandler Bricscad.ApplicationServices.Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        AddHandler Bricscad.ApplicationServices.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler Bricscad.ApplicationServices.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocDestroyed

        '=== Establish Regeneration Overrule Object
        AppSupport.AppOvrObj = New RegenOverrule
        ' Each flag is read from the registry with False as the default, so a display type is
        ' overruled only when its setting is explicitly on.
        AppSupport.AppOvrObj.PrcArcObj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabArc", False)
        AppSupport.AppOvrObj.PrcLinObj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabLin", False)
        AppSupport.AppOvrObj.PrcFacObj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabFac", False)
        AppSupport.AppOvrObj.PrcFeaObj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabFea", False)
        AppSupport.AppOvrObj.PrcPlnObj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabPln", False)
        AppSupport.AppOvrObj.PrcPl3Obj = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", "LabPl3", False)
        ' One RegenOverrule instance is shared by every entity class it is registered for. This
        ' means its Prc flags act as common state for all of those classes.
        If AppSupport.AppOvrObj.PrcArcObj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Arc)), AppSupport.AppOvrObj, False)
        If AppSupport.AppOvrObj.PrcFacObj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Face)), AppSupport.AppOvrObj, False)
        If AppSupport.AppOvrObj.PrcLinObj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Line)), AppSupport.AppOvrObj, False)
        If AppSupport.AppOvrObj.PrcPlnObj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), AppSupport.AppOvrObj, False)
        If AppSupport.AppOvrObj.PrcPl3Obj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), AppSupport.AppOvrObj, False)

        ' When DisPlnLtp is set, Polyline3d needs the regen overrule even if its label flag is
        ' off. The check on PrcPl3Obj stops the same overrule from being added twice. A separate
        ' SnapOverrule is also added for Polyline3d.
        If DisPlnLtp Then
            If Not AppSupport.AppOvrObj.PrcPl3Obj Then Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), AppSupport.AppOvrObj, False)
            Dim SnpOvr As New SnapOverrule()
            Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), SnpOvr, False)
        End If
        ' Registered overrules take effect only after this global switch is turned on.
        Overrule.Overruling = True

        AddHandler Bricscad.ApplicationServices.Application.SystemVariableChanged, AddressOf SysVarChanged

        '=== Call the AddDocEvents subroutine for the active document
        AddDocEvents(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument)

        '=== Establish the ProductName and Revision for the Splash Screen
        Dim CadNam As String = IIf(TmpStr.StartsWith("C3D"), "Civil3D", SupExtEditor.ProductName(SupExtEditor.ActEdt()))
        ' The size of IntPtr in bytes times 8 gives the process bitness. For example, 8 bytes
        ' gives 64 and 4 bytes gives 32.
        Dim RevNum As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(IntPtr)) * 8

        '=== Display a command line "Splash" notification of loading success
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> AlreMex MapWorks " & My.Application.Info.Version.Major.ToString() & "." & My.Application.Info.Version.Minor.ToString() & " (" & RevNum.ToString() & "bit) for " & CadNam & " Loaded.", True)

        '=== Set help file
        SupExtEditor.SetHelpFile(SupExtEditor.ActEdt(), "Combined")

    End Sub

'=====================================================================================================================
'=== Successive Doc Open Sub Procedures
'=====================================================================================================================
    Sub Terminate() Implements Runtime.IExtensionApplication.Terminate
    End Sub

    ''' <summary>
    ''' Documents without a database get no handlers. DocDestroyed applies the same test, so the
    ''' handlers are added and removed in matching pairs.
    ''' </summary>
    Private Sub AddDocEvents(ByVal UseDoc As Bricscad.ApplicationServices.Document)
        If UseDoc.Database() IsNot Nothing Then
            AddHandler UseDoc.CommandWillStart, AddressOf CmdStarted
            AddHandler UseDoc.CommandEnded, AddressOf CmdEnded
            AddHandler UseDoc.Database.ObjectOpenedForModify, AddressOf ObjOpenForMod
            AddHandler UseDoc.Editor.PointMonitor, AddressOf HovCallBack
        End If
    End Sub
    ''' <summary>
    ''' REGENALL and U clear the transient hover graphics. Any other command, when dynamic update is
    ''' on, resets AppUpdAct and empties AppUpdLst, so each command starts collecting from an empty
    ''' list.
    ''' </summary>
    Private Sub CmdStarted(sender As Object, e As CommandEventArgs)
        ''=== Clear the Last Hover
        If e.GlobalCommandName.ToUpper() = "REGENALL" Then
            SupExtEditor.DrawClear(SupExtEditor.ActEdt())
        ElseIf e.GlobalCommandName.ToUpper() = "U" Then
            SupExtEditor.DrawClear(SupExtEditor.ActEdt())
        Else
            If GenDynUpd Then
                AppUpdAct = False
                AppUpdLst.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The collected objects are updated only after the command has finished, and only if dynamic
    ''' update is on, no update is marked active, and at least one id was queued.
    ''' </summary>
    Private Sub CmdEnded(sender As Object, e As CommandEventArgs)
        If GenDynUpd AndAlso Not AppUpdAct AndAlso AppUpdLst.Count > 0 Then
            AppCommand.ObjectUpdate(AppUpdLst)
        End If
    End Sub
    Private Sub DocActivated(sender As Object, e As DocumentCollectionEventArgs)
    End Sub
    Private Sub DocCreated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        AddDocEvents(e.Document)
    End Sub
    ''' <summary>
    ''' This removes exactly the four handlers that AddDocEvents attached, so the closing document
    ''' stops raising callbacks into this class.
    ''' </summary>
    Private Sub DocDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        If e.Document.Database() IsNot Nothing Then
            RemoveHandler e.Document.CommandWillStart, AddressOf CmdStarted
            RemoveHandler e.Document.CommandEnded, AddressOf CmdEnded
            RemoveHandler e.Document.Database.ObjectOpenedForModify, AddressOf ObjOpenForMod
            RemoveHandler e.Document.Editor.PointMonitor, AddressOf HovCallBack
        End If
    End Sub

    ''' <summary>
    ''' Runs on every cursor move. The point part and the triangle part are independent and are each
    ''' gated by their own flag.
    ''' </summary>
    Private Sub HovCallBack(sender As Object, e As Bricscad.EditorInput.PointMonitorEventArgs)
        '=== Hover Point for Database Points
        If AppHovPnt Then
            Dim PikEnts As FullSubentityPath() = e.Context.GetPickedEntities()
            If PikEnts.Length > 0 Then
                ' The transaction is used only to open entities for reading. It is disposed
                ' without a commit, which simply ends it.
                Using SupExtEditor.ActEdt().Document.TransactionManager.StartTransaction
                    For Each EntPth In PikEnts
                        Dim ObjOid As ObjectId = EntPth.GetObjectIds()(0)
                        ' AppLstOid holds the last entity already reported, so hovering over the
                        ' same point block does not pump its coordinates again.
                        If Not ObjOid.Equals(AppLstOid) Then
                            Dim Entity As Entity = DirectCast(ObjOid.GetObject(OpenMode.ForRead), Entity)
                            Dim DscPnt As New Point3d
                            If SupExtStrings.SplitLast(Entity.GetType().Name, ".") = "BlockReference" Then
                                Dim BllBlk As BlockReference = Entity
                                If BllBlk.Name.Equals(PntSymNam) Then DscPnt = BllBlk.Position
                            End If

                            ' A default Point3d (the origin) stands for no match here. A block
                            ' placed exactly at the origin is therefore skipped. The search stops
                            ' at the first entity whose point PumpPntString accepts.
                            If DscPnt <> New Point3d() AndAlso SupExtEditor.PumpPntString(SupExtEditor.ActEdt(), DscPnt) Then
                                AppLstOid = ObjOid
                                Exit For
                            End If
                        End If
                    Next
                End Using
            End If
        End If

        '=== Hover Triangle for SimpleTin Surfaces
        If AppHovTri Then
            Dim HovStr As String = ""
            ' The current TEXTSIZE sets the label size. Contour labels use 0.6 of it and the slope
            ' label uses all of it.
            Dim TxtSiz As Double = ActDbs.Textsize
            Dim PikPnt As Point3d = e.Context.RawPoint

            Using PikTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim PikZed As Double = Surfaces.ElevAtPoint(PikPnt, AppHovSur)
                HovStr = "SimpleTin: " & PikZed.ToString("0.00")

                Dim DrwTri As Triangle = Surfaces.GetTriangleAt(PikPnt, AppHovSur)
                If DrwTri IsNot Nothing Then
                    ' The triangle's element 2 is kept in AppHovCen. The redraw below runs only
                    ' when this value changes, so moving within one triangle draws nothing new.
                    Dim CurCen As Point3d = DrwTri(2)
                    If Not CurCen.Equals(AppHovCen) Then
                        ' Holding Shift keeps earlier triangles on screen, so outlines build up as
                        ' the cursor moves.
                        If Not My.Computer.Keyboard.ShiftKeyDown Then SupExtEditor.DrawClear(SupExtEditor.ActEdt())
                        SupExtEditor.DrawLine(SupExtEditor.ActEdt(), DrwTri.PointA, DrwTri.PointB, 7)
                        SupExtEditor.DrawLine(SupExtEditor.ActEdt(), DrwTri.PointB, DrwTri.PointC, 7)
                        SupExtEditor.DrawLine(SupExtEditor.ActEdt(), DrwTri.PointC, DrwTri.PointA, 7)
                        Dim ConLst As List(Of Segment) = DrwTri.Contours(2)
                        For Each Segmnt In ConLst
                            ' Contours whose elevation is a multiple of 10 are drawn in color 5
                            ' with a label, and all others are drawn in color 9. For example, Z
                            ' 120 gives a remainder of 0 and a label of "120", while Z 122 gives a
                            ' remainder of 2 and a plain line.
                            Dim ModRem As Double = Segmnt.BegPnt.Z Mod 10
                            If ModRem.Equals(0.0#) Then
                                Dim Brgbeg As Double = SupGenMath.Azimuth(Segmnt.BegPnt, Segmnt.EndPnt)
                                ' Bearings above 180 are folded back by 180, so the label angle
                                ' stays in the 0 to 180 half. For example, 250 becomes 70.
                                If Brgbeg > 180 Then Brgbeg -= 180
                                SupExtEditor.DrawLine(SupExtEditor.ActEdt(), Segmnt.BegPnt, Segmnt.EndPnt, 5)
                                SupExtEditor.DrawText(SupExtEditor.ActEdt(), Segmnt.MidPnt, Segmnt.BegPnt.Z.ToString("0"), TxtSiz * 0.6, SupGenMath.Azimuth2Math(Brgbeg), 5)
                            Else
                                SupExtEditor.DrawLine(SupExtEditor.ActEdt(), Segmnt.BegPnt, Segmnt.EndPnt, 9)
                            End If
                        Next
                        Dim Aspect As Double = DrwTri.Aspect
                        Dim Slope As Double = DrwTri.Slope
                        ' The format "<0.0" prints a literal "<" before the rounded magnitude, so
                        ' a slope of -2.36 shows as "<2.4". The text is rotated by the absolute
                        ' aspect.
                        SupExtEditor.DrawText(SupExtEditor.ActEdt(), CurCen, Math.Abs(Slope).ToString("<0.0"), TxtSiz, SupGenMath.Azimuth2Math(Math.Abs(Aspect)), 1)
                        AppHovCen = CurCen
                    End If
                Else
                    ' With no triangle under the cursor, the graphics are cleared and AppHovCen is
                    ' reset, so the next triangle found is always drawn.
                    SupExtEditor.DrawClear(SupExtEditor.ActEdt())
                    AppHovCen = New Point3d
                End If

                PikTrn.Commit()
            End Using

            '=== If not a surface, setting the value to empty string disables the tooltip
            If SupExtStrings.IsValid(HovStr) Then e.AppendToolTipText(HovStr)
        End If
    End Sub

    Private Sub ObjOpenForMod(o As Object, e As ObjectEventArgs)
        ' Ids are collected only while dynamic update is on, AppUpdAct is false, and the object is
        ' not erased. AppUpdAct is cleared at every command start other than REGENALL and U.
        If Not AppUpdAct AndAlso GenDynUpd AndAlso Not e.DBObject.IsErased Then
            Dim ObjRef As ObjectId = e.DBObject.ObjectId
            ' Objects that carry the DSMW_UPDATE xdata are queued once each, because the Contains
            ' check prevents duplicates.
            If e.DBObject.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing AndAlso Not AppUpdLst.Contains(ObjRef) Then AppUpdLst.Add(ObjRef)
            If e.DBObject.GetXDataForApplication("DSCS_LNKGEOUPD") IsNot Nothing Then
                Using ResLst = e.DBObject.GetXDataForApplication("DSCS_LNKGEOUPD")
                    Dim TypVal As TypedValue
                    For Each TypVal In ResLst
                        ' Group code 1005 marks an xdata database handle. Each linked handle is
                        ' converted to an ObjectId and queued, so the objects it points to are
                        ' updated along with this one.
                        If TypVal.TypeCode = 1005 Then AppUpdLst.Add(SupExtObjectId.ObjMix2Oid(TypVal.Value))
                    Next
                End Using
            End If
        End If


    End Sub

    Private Sub SysVarChanged(sender As Object, e As SystemVariableChangedEventArgs)
        ' This reacts only when TEXTSIZE changes while SETVAR is the running command. TEXTSIZE
        ' changes made by any other command are ignored.
        If e.Name.ToUpper() = "TEXTSIZE" And Bricscad.ApplicationServices.Application.GetSystemVariable("CMDNAMES").ToUpper() = "SETVAR" Then
            TextSizeChange()
        End If
    End Sub

    Private Sub TextSizeChange()
        If GenDynUpd Then
            Dim TxtSiz As Double = ActDbs.Textsize

            ' The point rescale and the label edits share one transaction. They are committed
            ' together, and the drawing is regenerated afterwards.
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            '=== Update all MapWorks objects with the Update XData
                If PntSizUpd Then
                    Dim DbsSrv As List(Of SurveyPoint) = Points.GetAll()
                    If DbsSrv.Count > 0 Then Points.SetScale(DbsSrv, TxtSiz)
                End If
                If LblSizUpd Then
                    Dim UpdFlt As New List(Of TypedValue)
                    UpdFlt.Add(New TypedValue(1001, "DSMW_UPDATE"))
                    Dim ObjFlt As New SelectionFilter(UpdFlt.ToArray())
                    ' The 1001 filter selects every entity that carries DSMW_UPDATE xdata. Value
                    ' is Nothing when nothing matches.
                    Dim ObjPrr = SupExtEditor.ActEdt().SelectAll(New SelectionFilter(UpdFlt.ToArray()))
                    If ObjPrr.Value IsNot Nothing Then
                        Dim SelIds As New List(Of ObjectId)(ObjPrr.Value.GetObjectIds())
                        For Each ObjRef In SelIds
                            Using ObjEnt As Entity = DirectCast(ObjRef.GetObject(OpenMode.ForWrite), Entity)
                                Dim XBufAry As Array = ObjEnt.GetXDataForApplication("DSMW_UPDATE").AsArray()
                                ' Element 0 of the xdata buffer is the 1001 application name, so
                                ' element 1 holds the tag that picks the update kind below.
                                Dim TypObj As TypedValue = XBufAry(1)
                                Dim MsgUpd As String = TypObj.Value
                                Select Case MsgUpd
                                    Case "CLM"                   '=== Leader Text Object
                                        Using MtxObj As MText = ObjEnt
                                            MtxObj.TextHeight = TxtSiz
                                        End Using
                                    Case "DD1"                   '=== MWPS Database Object
                                        Dim BlkObj As BlockReference = ObjEnt
                                        If BlkObj.AttributeCollection.Count > 0 Then
                                            For Each AtrRef As ObjectId In BlkObj.AttributeCollection
                                                Dim AtrObj As AttributeReference = AtrRef.GetObject(OpenMode.ForWrite)
                                                Dim BlkAngle As Double = SupGenMath.Math2Azimuth(AtrObj.Rotation)
                                                ' TxtOffs is the change in height. For example,
                                                ' going from 2.0 to 3.0 gives 1.0: TOPLINE moves 1.0
                                                ' one way (azimuth plus 270) and BOTLINE moves 1.0
                                                ' the opposite way (azimuth plus 90). A smaller new
                                                ' size gives a negative offset, which moves them in
                                                ' the other directions.
                                                Dim TxtOffs As Double = TxtSiz - AtrObj.Height
                                                If AtrObj.Tag = "TOPLINE" Then
                                                    AtrObj.AlignmentPoint = SupGenMath.PntPolar(AtrObj.AlignmentPoint, BlkAngle + 270, TxtOffs)
                                                ElseIf AtrObj.Tag = "BOTLINE" Then
                                                    AtrObj.AlignmentPoint = SupGenMath.PntPolar(AtrObj.AlignmentPoint, BlkAngle + 90, TxtOffs)
                                                End If
                                                ' ActDbs.Textsize is the same value that was read
                                                ' into TxtSiz at the start, so every attribute ends
                                                ' up at the new text size.
                                                AtrObj.Height = ActDbs.Textsize
                                                AtrObj.Dispose()
                                            Next
                                        End If
                                End Select
                            End Using
                        Next
                    End If
                End If
                ActTrn.Commit()
            End Using

            '=== Request Regeneration
            SupExtEditor.ActEdt().Regen()
        End If
    End Sub

End Class
