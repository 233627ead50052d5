' Three editor commands work on drawn sewer networks. Rename renumbers selected structure blocks.
' Connect threads selected pipe multilines into one 3D polyline at a chosen pipe elevation.
' Draw3DGeom builds 3D bodies for selected structures and pipes. Each command prompts in the
' editor and takes its keyword default from the registry under MapWorks. Each makes all of its
' drawing changes inside one transaction that is committed only at the end, so a cancelled prompt
' or an exception leaves the drawing untouched.
Imports TorneTix.SupGenColor

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry

Public Module StrCmdUtils
    ''' <summary>
    ''' Renumbers the selected structures in one sequence. At least two must be selected; with
    ''' fewer, only a message is echoed.
    ''' </summary>
    Public Sub Rename()
        '---------------------------------------------------------------
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '---------------------------------------------------------------
        Dim Shts As List(Of ObjectId) = SelectStructures(SupExtEditor.ActEdt)
        If Shts.Count > 1 Then
            SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Total of [" & Shts.Count.ToString & "] structures selected.")
            '---------------------------------------------------------------
            Dim PjsOpts As New Bricscad.EditorInput.PromptKeywordOptions(
                "" & vbCrLf &
                "DS> Rename Method: "
            )
            PjsOpts.Keywords.Add("Picked")
            PjsOpts.Keywords.Add("Station")
            PjsOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipStrRen", "UseMth", "Station")
            Dim PjsRslt As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts)
            If (PjsRslt.Status = Bricscad.EditorInput.PromptStatus.OK) Then
                Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                    ' Every selected structure is opened for write up front, in selection order,
                    ' so item 0 is the first one picked and is the base for both rename methods.
                    Dim StrRefs As List(Of BlockReference) = Shts.Select(Function(S) CType(S.GetObject(OpenMode.ForWrite), BlockReference)).ToList
                    ' Station orders the structures by their distance from the first one picked,
                    ' which stands at station zero.
                    Dim BegPnt As Point3d = StrRefs.Item(0).Position
                    ' OrderBy is stable and the first structure lies at distance zero, so it stays
                    ' first, and structures at equal distance keep their picked order. Distance is
                    ' measured in plan, so Z is ignored. With Picked, the selection order is used
                    ' as it is.
                    If PjsRslt.StringResult = "Station" Then StrRefs = StrRefs.OrderBy(Function(R) SupExtPoint3d.To2D(R.Position).GetDistanceTo(SupExtPoint3d.To2D(BegPnt))).ToList
                    ' The new names go on from the first structure's name: its text, then its number
                    ' (1 when it has none) counting up, so MH7, MH2, MH9 become MH7, MH8, MH9.
                    Dim StrNam As String = GetStructInfo(StrRefs.Item(0)).StrNam
                    Dim NamPre As String = StrNam.TrimEnd("0123456789".ToCharArray)
                    ' Only trailing digits count as the number. MH12A has none, so the whole name
                    ' is the prefix and numbering starts at 1, giving MH12A1, MH12A2. An all-digit
                    ' name gives an empty prefix, so 40 goes on as 40, 41, 42. CInt drops leading
                    ' zeros, so MH007 goes on as MH7, MH8.
                    Dim NamNum As Integer = If(NamPre.Length < StrNam.Length, CInt(StrNam.Substring(NamPre.Length)), 1)
                    '---------------------------------------------------------------
                    For S As Integer = 0 To StrRefs.Count - 1
                        ' Adding S to the base number means the first structure gets its own
                        ' number again and each later one is one higher.
                        Dim NewNam As String = NamPre & (NamNum + S).ToString
                        ' The name is written both to the block's NAME attribute and to the NAME
                        ' entry of its DSMW_XDATA extended data, so the two stay in step. The
                        ' extended data dictionary is read, changed and written back whole, which
                        ' keeps its other entries.
                        Call SupExtBlockRef.SetAttributes(StrRefs.Item(S), New Dictionary(Of String, String) From {{"NAME", NewNam}})
                        Dim DicExt As Dictionary(Of String, String) = SupExtEntity.GetExtended(StrRefs.Item(S), "DSMW_XDATA")
                        DicExt.Item("NAME") = NewNam
                        Call SupExtEntity.SetExtended(StrRefs.Item(S), DicExt, "DSMW_XDATA")
                    Next
                    '---------------------------------------------------------------
                    ThisTrans.Commit()
                    '---------------------------------------------------------------
                End Using
            End If
        Else
            '--------------------------------------------------------------
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient number of structures selected !!!", True)
            '--------------------------------------------------------------
        End If
    End Sub
End Module

Partial Public Module PipCmdUtils
    ''' <summary>
    ''' Builds one 3D polyline through the selected pipes at the chosen elevation. At least two
    ''' pipes are needed.
    ''' </summary>
    Public Sub Connect()
        '---------------------------------------------------------------
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '---------------------------------------------------------------
        Dim PipMlns As List(Of ObjectId) = SelectPipes(SupExtEditor.ActEdt)
        If PipMlns.Count > 1 Then
            SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Total of [" & PipMlns.Count.ToString & "] pipes found.")
            '---------------------------------------------------------------
            Dim PjsOpts As New Bricscad.EditorInput.PromptKeywordOptions(
                "" & vbCrLf &
                "DS> Elevations:"
            )
            PjsOpts.Keywords.Add("Bottom")
            PjsOpts.Keywords.Add("Center")
            PjsOpts.Keywords.Add("Invert")
            PjsOpts.Keywords.Add("Obvert")
            PjsOpts.Keywords.Add("Top")
            PjsOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipConFea", "PriOpt", "Invert")
            Dim PjsRslt As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts)
            If (PjsRslt.Status = Bricscad.EditorInput.PromptStatus.OK) Then
                Dim NetVect As New List(Of Vertex3d)
                Dim NetElev As ObjectId = ObjectId.Null
                Dim PjsElev As String = PjsRslt.StringResult.Substring(0, 1)
                '---------------------------------------------------------------------
                Call SupExtRegistry.RegPutValue("MapWorks", "PipConFea", "PriOpt", PjsRslt.StringResult)
                '---------------------------------------------------------------------
                Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                    Dim MlnList As New List(Of Point3d)
                    Dim VectList As New List(Of Segment)
                    '-------------------------------------------------------------------------
                    For M As Integer = 0 To PipMlns.Count - 1
                        Dim PipMln As Mline = PipMlns.Item(M).GetObject(OpenMode.ForRead)
                        Dim PipBeg As Point3d = PipMln.VertexAt(0)
                        Dim PipEnd As Point3d = PipMln.VertexAt(1)
                        ' Each pipe contributes the segment between its first two vertices, with
                        ' no bulge, so JoinVectors can link pipes that share ends into ordered
                        ' chains of points.
                        VectList.Add(New Segment(PipBeg, PipEnd, 0.0))
                    Next
                    ' Only the first chain is used. Selected pipes that do not join into it are
                    ' left out of the polyline.
                    MlnList = SegmentList.JoinVectors(VectList).Item(0)
                    '-------------------------------------------------------------------------
                    For M As Integer = 0 To MlnList.Count - 2
                        Dim ActVect As New Segment(MlnList.Item(M), MlnList.Item(M + 1))
                        For N As Integer = 0 To PipMlns.Count - 1
                            Dim PipMln As Mline = PipMlns.Item(N).GetObject(OpenMode.ForRead)
                            ' The ends take the chosen elevation: the invert is the inside bottom,
                            ' PipSiz the outside radius and PipThk the wall, as AddPipe3D draws them.
                            Dim PipInf As NetPipe = GetPipeInfo(PipMln)
                            Dim ElvOfs As Double = 0.0
                            ' With PipSiz 0.5 and PipThk 0.05, Bottom lies 0.05 below the invert,
                            ' Center 0.45 above it, Obvert 0.9 above and Top 0.95 above. The same
                            ' offset is added at both ends, so the pipe keeps its slope.
                            Select Case PjsElev
                                Case "B" : ElvOfs = -PipInf.PipThk
                                Case "C" : ElvOfs = PipInf.PipSiz - PipInf.PipThk
                                Case "O" : ElvOfs = 2 * (PipInf.PipSiz - PipInf.PipThk)
                                Case "T" : ElvOfs = 2 * PipInf.PipSiz - PipInf.PipThk
                            End Select
                            Dim PipBeg As New Point3d(PipMln.VertexAt(0).X, PipMln.VertexAt(0).Y, PipInf.BegInv + ElvOfs)
                            Dim PipEnd As New Point3d(PipMln.VertexAt(1).X, PipMln.VertexAt(1).Y, PipInf.EndInv + ElvOfs)
                            Dim PipVect As New Segment(PipBeg, PipEnd, 0.0)
                            ' Compare2d gives 1 when the pipe runs the same way as the step in
                            ' plan and -1 when it runs the other way. A reversed pipe is flipped,
                            ' so its begin point meets the previous step.
                            Dim Conect As Integer = ActVect.Compare2d(PipVect)
                            If Conect = -1 Then
                                PipVect = PipVect.Reversed
                                Conect = 1
                            End If
                            If Conect = 1 Then
                                '-------------------------------------------------------------------------
                                If NetVect.Count = 0 Then
                                    NetVect.Add(New Vertex3d(PipVect.BegPnt, PipVect.BulFac))
                                End If
                                '-------------------------------------------------------------------------
                                If Not PipVect.BegPnt.Z.Equals(NetVect.Item(NetVect.Count - 1).Point.Z) Then
                                    NetVect.Add(New Vertex3d(SupExtPoint3d.Nudged(PipVect.BegPnt, 0.0001), 0.0))
                                End If
                                NetVect.Add(New Vertex3d(PipVect.EndPnt, PipVect.BulFac))
                                ' Only the first pipe that matches a step is used. A step that no
                                ' pipe matches adds no vertex.
                                Exit For
                            End If
                        Next
                    Next
                    '-------------------------------------------------------------------------
                    ' The chain is drawn as one 3D polyline at the chosen elevations.
                    NetElev = SupExtBlockRec.Add3dPolyline(SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite), NetVect.Select(Function(V) V.Point).ToList).ObjectId
                    '-------------------------------------------------------------------------
                    Call ThisTrans.Commit()
                    '-------------------------------------------------------------------------
                End Using
            End If
        Else
            '---------------------------------------------------------------
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient number of pipes selected !!!", True)
            '---------------------------------------------------------------
        End If
    End Sub

    ''' <summary>
    ''' Adds 3D bodies for structure blocks and pipe multilines. The selection filter admits only
    ''' INSERT and MLINE entities that carry DSMW_UPDATE extended data.
    ''' </summary>
    Public Sub Draw3DGeom()
        '---------------------------------------------------------------
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '---------------------------------------------------------------
        Dim PipFile As String = "PipDrwSol"
        Dim PipType As New List(Of TypedValue)
        PipType.Add(New TypedValue(DxfCode.Start, "INSERT,MLINE"))
        PipType.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        Dim PipSelF As New Bricscad.EditorInput.SelectionFilter(PipType.ToArray)
        Dim PipSelR As Bricscad.EditorInput.PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(PipSelF)
        '---------------------------------------------------------------------------
        If (PipSelR.Status = Bricscad.EditorInput.PromptStatus.OK) Then
            Dim PjsOpts As New Bricscad.EditorInput.PromptKeywordOptions(
                "" & vbCrLf &
                "DS> Draw Method:"
            )
            PjsOpts.Keywords.Add("Solids")
            PjsOpts.Keywords.Add("Thickness")
            PjsOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", PipFile, "DrwOpt", "Solids")
            Dim PjsRslt As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts)
            If (PjsRslt.Status = Bricscad.EditorInput.PromptStatus.OK) Then
                ' Any answer other than Solids means Thickness.
                Dim DrwMod As Draw3dMode = CType(IIf(PjsRslt.StringResult = "Solids", Draw3dMode.UseSol, Draw3dMode.UseThk), Draw3dMode)
                Dim PjsOpts2 As New Bricscad.EditorInput.PromptKeywordOptions(
                    "" & vbCrLf &
                    "DS> Delete Existing:"
                )
                PjsOpts2.Keywords.Add("Yes")
                PjsOpts2.Keywords.Add("No")
                PjsOpts2.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", PipFile, "DelOpt", "Yes")
                Dim PjsRslt2 As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts2)
                If (PjsRslt2.Status = Bricscad.EditorInput.PromptStatus.OK) Then
                    ' Both choices are saved only after both prompts have been answered.
                    Call SupExtRegistry.RegPutValue("MapWorks", PipFile, "DrwOpt", PjsRslt.StringResult)
                    Call SupExtRegistry.RegPutValue("MapWorks", PipFile, "DelOpt", PjsRslt2.StringResult)
                    '-------------------------------------------------------------------------------------
                    Dim PipOids As New List(Of ObjectId)
                    Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                        If PjsRslt2.StringResult = "Yes" Then
                            ' With Yes, Remove3D gets every selected id before anything is drawn.
                            ' This runs inside the same transaction, so the removal and the new
                            ' bodies are committed together.
                            Call Remove3D(New List(Of ObjectId)(PipSelR.Value.GetObjectIds))
                        End If
                        '------------------------------------------------------------
                        For Each Oid As ObjectId In PipSelR.Value.GetObjectIds
                            Dim Ent1 As Entity = Oid.GetObject(OpenMode.ForRead)
                            ' Blocks are drawn as structures and multilines as pipes, the only two
                            ' types the filter lets through. Each call draws from the data
                            ' GetStructInfo or GetPipeInfo reads off the entity, in the mode
                            ' chosen above.
                            If TypeOf Ent1 Is BlockReference Then
                                Dim Sol3D As ObjectId = AddStructure3D(GetStructInfo(CType(Ent1, BlockReference)), DrwMod)
                                PipOids.Add(Sol3D)
                            ElseIf TypeOf Ent1 Is Mline Then
                                Dim Sol3D As ObjectId = AddPipe3D(GetPipeInfo(CType(Ent1, Mline)), DrwMod)
                                PipOids.Add(Sol3D)
                            End If
                        Next
                        '------------------------------------------------------------
                        Call ThisTrans.Commit()
                        '------------------------------------------------------------
                    End Using
                    '-------------------------------------------------------------------------------------------
                End If
            End If
        End If
    End Sub
End Module
