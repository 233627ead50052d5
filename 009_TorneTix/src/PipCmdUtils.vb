' Holds two commands for sewer networks. Import reads the Manholes and Pipes tables of a chosen
' .sdb database and draws them as a new network. SegmentProps sets the diameter or the slope of
' selected pipe multilines. Import first turns every table row into a NetStructure or NetPipe
' keyed by its ID, then draws all structures, then draws the pipes. Each pipe's upstream and
' downstream structures are looked up by ID among those just drawn, so the structures must be
' placed first. Everything drawn goes on a layer named after the database file and is registered
' with NetworkAdd before a single commit; the view then zooms to the drawn extents.
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Module PipCmdUtils
    ''' <summary>
    ''' Nothing happens unless a file is picked. Both tables must have rows, or a message box is
    ''' shown and nothing is drawn.
    ''' </summary>
    Public Sub Import()
        '---------------------------------------------------------------------------------------
        Using NetFile As New OpenFileDialog
            NetFile.Filter = "InRoads Storm & Sanitary Database (*.sdb)|*.sdb"
            NetFile.Title = "Select Database File"
            '-----------------------------------------------------------------------------------
            If (NetFile.ShowDialog = DialogResult.OK) Then

                '-----------------------------------------------------------------------------------------------------------
                Call SupExtEditor.WipeoutFrames(SupExtEditor.ActEdt, False)
                '-----------------------------------------------------------------------------------------------------------

                Dim NetPlnXtnt As New Extents3d
                ' A new Extents3d holds nothing yet, so this flag marks whether the first drawn
                ' entity has set the extents. Each later entity is added to them.
                Dim NetHasXtnt As Boolean = False
                ' The file name without its extension names both the layer and the network.
                Dim NetFilNam As String = IO.Path.GetFileNameWithoutExtension(NetFile.FileName)

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Manholes Table ... ", False)
                ' DoEvents lets the editor show the progress text before the table read holds the
                ' thread.
                Call SupGenSystem.DoEvents()
                Dim ShtTabl As DataTable = DbGetDataTable(NetFile.FileName, "Manholes")
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Manholes Table ... Done.", True)
                Call SupGenSystem.DoEvents()

                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Pipes Table ... ", False)
                Call SupGenSystem.DoEvents()
                Dim PipTabl As DataTable = DbGetDataTable(NetFile.FileName, "Pipes")
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Pipes Table ... Done.", True)
                Call SupGenSystem.DoEvents()

                If ShtTabl.Rows.Count > 0 AndAlso PipTabl.Rows.Count > 0 Then

                    '-------------------------------------------------------------------------------------------------------
                    Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                        '-------------------------------------------------------------------------------------------------------

                        Dim ActSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        ' Rows are kept by ID. Dictionary.Add throws on a repeated ID, which ends
                        ' the import with the transaction disposed uncommitted.
                        Dim StrLst As New Dictionary(Of String, NetStructure)
                        Dim PipLst As New Dictionary(Of String, NetPipe)

                        '-------------------------------------------------------------------------------------------------------
                        Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Structures:", ShtTabl.Rows.Count)
                        '-------------------------------------------------------------------------------------------------------
                        For Each RowInfo As DataRow In ShtTabl.Rows
                            Dim ShtLofo As New NetStructure : With ShtLofo
                                .StrNam = RowInfo.Item("ID")
                                .RimLoc = New Point2d(CDbl(RowInfo.Item("X")), CDbl(RowInfo.Item("Y")))
                                .RimElv = CDbl(RowInfo.Item("RimElevation"))
                                .InvInn = CDbl(RowInfo.Item("InvertIn"))
                                .InvOut = CDbl(RowInfo.Item("InvertOut"))
                                .StrMat = CStr(RowInfo.Item("Material"))
                                ' Structure thickness is divided by 12. The size is the mean of
                                ' Length and Width, so 48 by 60 gives 54. Shapes other than
                                ' Circular leave TypNam at the value NetStructure starts with.
                                .StrThk = RowInfo.Item("Thickness") / 12
                                .StrDia = (RowInfo.Item("Length") + RowInfo.Item("Width")) * 0.5
                                .StrAng = CDbl(RowInfo.Item("Angle"))
                                If RowInfo.Item("Shape") = "Circular" Then
                                    .TypNam = "Cylinder"
                                End If

                            End With

                            '---------------------------------------------------------------
                            StrLst.Add(ShtLofo.StrNam, ShtLofo)
                            Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                            '---------------------------------------------------------------
                        Next
                        Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                        '-------------------------------------------------------------------------------------------------------

                        '-------------------------------------------------------------------------------------------------------
                        Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Pipes:", PipTabl.Rows.Count)
                        '-------------------------------------------------------------------------------------------------------
                        For Each RowInfo As DataRow In PipTabl.Rows
                            Dim PipLofo As New NetPipe : With PipLofo
                                .PipNam = CStr(RowInfo.Item("ID"))
                                .BegPnt = New Point2d(CDbl(RowInfo.Item("XBegin")), CDbl(RowInfo.Item("YBegin")))
                                .EndPnt = New Point2d(CDbl(RowInfo.Item("XEnd")), CDbl(RowInfo.Item("YEnd")))
                                ' UpstreamID and DownstreamID name structure IDs. They are turned
                                ' into object ids only after the structures are drawn.
                                .BegStr = CStr(RowInfo.Item("UpstreamID"))
                                .EndStr = CStr(RowInfo.Item("DownstreamID"))
                                .BegInv = CDbl(RowInfo.Item("InvertIn"))
                                .EndInv = CDbl(RowInfo.Item("InvertOut"))
                                .PipMat = CStr(RowInfo.Item("Material"))
                                .PipThk = CDbl(RowInfo.Item("Thickness"))
                                If RowInfo.Item("Shape") = "Circular" Then
                                    ' Only circular pipes get a size: the mean of Height and Width
                                    ' divided by 12, so 24 by 24 gives 2. Other shapes keep the
                                    ' starting PipSiz and TypNam.
                                    .PipSiz = (RowInfo.Item("Height") + RowInfo.Item("Width")) * 0.5 / 12
                                    .TypNam = "Cylinder"
                                End If
                            End With
                            '---------------------------------------------------------------
                            PipLst.Add(PipLofo.PipNam, PipLofo)
                            Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                            '---------------------------------------------------------------
                        Next
                        Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                        '-------------------------------------------------------------------------------------------------------

                        Dim NetLayr As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, NetFilNam, -1)
                        Dim AllStrs As New Dictionary(Of String, ObjectId)
                        Dim AllPips As New Dictionary(Of String, ObjectId)

                        '-------------------------------------------------------------------------------------------------------
                        For Each StrPair As KeyValuePair(Of String, NetStructure) In StrLst
                            Dim StrLofo As NetStructure = StrPair.Value
                            ' AddStructure2D returns the new block reference, and its extents feed
                            ' the zoom window.
                            Dim StrOid As BlockReference = AddStructure2D(StrLofo)
                            If NetHasXtnt Then
                                Call NetPlnXtnt.AddExtents(StrOid.GeometricExtents)
                            Else
                                NetPlnXtnt = StrOid.GeometricExtents
                                NetHasXtnt = True
                            End If
                            StrOid.LayerId = NetLayr
                            StrLofo.StrOid = StrOid.ObjectId
                            Call AllStrs.Add(StrLofo.StrNam, StrOid.ObjectId)
                        Next
                        '-------------------------------------------------------------------------------------------------------

                        '-------------------------------------------------------------------------------------------------------
                        For Each PipPair As KeyValuePair(Of String, NetPipe) In PipLst
                            Dim PipLofo As NetPipe = PipPair.Value
                            ' A pipe's upstream and downstream IDs must name rows of the Manholes
                            ' table. A missing one makes Item throw KeyNotFoundException, and the
                            ' import stops uncommitted.
                            PipLofo.BegOid = AllStrs.Item(PipLofo.BegStr)
                            PipLofo.EndOid = AllStrs.Item(PipLofo.EndStr)
                            ' AddPipe2D gets the pipe with the ids of its end structures already
                            ' set.
                            Dim PipOid As Mline = AddPipe2D(PipLofo)
                            If NetHasXtnt Then
                                Call NetPlnXtnt.AddExtents(PipOid.GeometricExtents)
                            Else
                                NetPlnXtnt = PipOid.GeometricExtents
                                NetHasXtnt = True
                            End If
                            PipOid.LayerId = NetLayr
                            PipLofo.PipOid = PipOid.ObjectId
                            Call AllPips.Add(PipLofo.PipNam, PipOid.ObjectId)
                        Next
                        '-------------------------------------------------------------------------------------------------------

                        If AllStrs.Count > 0 AndAlso AllPips.Count > 0 Then
                            '-------------------------------------------------------------------------------------------------------
                            For Each PipPair As KeyValuePair(Of String, ObjectId) In AllPips
                                ' Each entry is read, given its pipe id and stored back, so PipLst
                                ' holds the ids whether NetPipe is a class or a structure.
                                Dim PipLofo As NetPipe = PipLst.Item(PipPair.Key)
                                PipLofo.PipOid = PipPair.Value
                                PipLst.Item(PipPair.Key) = PipLofo
                            Next
                            '-------------------------------------------------------------------------------------------------------
                            Call NetworkAdd(NetFilNam, SupExtDictionary.ToList(AllStrs), SupExtDictionary.ToList(AllPips))
                            Call SupExtBlockRec.MoveToTop(ActSpc, SupExtDictionary.ToList(AllStrs))
                            '-------------------------------------------------------------------------------------------------------
                        End If

                        '-------------------------------------------------------------------------------------------------------
                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Committing Transaction ... ", False)
                        ' DoEvents again lets the message show before the commit writes every
                        ' drawn entity at once.
                        Call SupGenSystem.DoEvents()
                        Call ThisTrans.Commit()
                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Committing Transaction ... Done.", True)
                        Call SupGenSystem.DoEvents()
                        ' The zoom covers the extents gathered from every drawn structure and
                        ' pipe, passing 0.05 to ZoomWindow.
                        Call SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, NetPlnXtnt.MinPoint, NetPlnXtnt.MaxPoint, 0.05)
                    End Using
                    '-------------------------------------------------------------------------------------------------------
                Else
                    MsgBox("Could not find suitable sanitary sewer parts", MsgBoxStyle.Exclamation, "Network Import")
                End If

            End If
        End Using
    End Sub

    ''' <summary>
    ''' Changes either the diameter or the slope of each selected pipe. One pipe is enough.
    ''' </summary>
    Public Sub SegmentProps()
        '---------------------------------------------------------------
        Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        '---------------------------------------------------------------
        Dim PipMlns As List(Of ObjectId) = SelectPipes(SupExtEditor.ActEdt)
        If PipMlns.Count > 0 Then
            SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Total of [" & PipMlns.Count.ToString & "] pipes found.")

            Dim PjsOpts As New Bricscad.EditorInput.PromptKeywordOptions(
                "" & vbCrLf &
                "DS> Option:"
            )
            PjsOpts.Keywords.Add("Diameter")
            PjsOpts.Keywords.Add("Slope")
            PjsOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "PriOpt", "Diameter")
            Dim PjsRslt As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts)
            If PjsRslt.Status = Bricscad.EditorInput.PromptStatus.OK Then
                Call SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "PriOpt", PjsRslt.StringResult)
                '-------------------------------------------------------------------------------------
                Using ThisTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                    '-------------------------------------------------------------------------------------
                    Select Case PjsRslt.StringResult.ToUpper
                        Case Is = "DIAMETER"
                            Dim PjsOptd As New Bricscad.EditorInput.PromptDoubleOptions(
                                "" & vbCrLf &
                                "DS> New Diameter:"
                            )
                            ' The default is the last diameter entered, or 12 when none is stored.
                            PjsOptd.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "NewDia", 12.0)
                            Dim PjsRsld As Bricscad.EditorInput.PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PjsOptd)
                            If PjsRsld.Status = Bricscad.EditorInput.PromptStatus.OK Then
                                For Each PipOid As ObjectId In PipMlns
                                    Call SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "NewDia", PjsRsld.Value)
                                    ' The pipe's size is its multiline scale, which GetPipeInfo reads back.
                                    Dim PipMln As Mline = PipOid.GetObject(OpenMode.ForWrite)
                                    ' Setting Scale to 12, for example, makes 12 the size read
                                    ' back for that pipe.
                                    PipMln.Scale = PjsRsld.Value
                                Next
                            End If
                        Case Is = "SLOPE"
                            Dim PjsOptd As New Bricscad.EditorInput.PromptDoubleOptions(
                                "" & vbCrLf &
                                "DS> New Slope:"
                            )
                            PjsOptd.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "NewSlp", 1.0)
                            Dim PjsRsld As Bricscad.EditorInput.PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PjsOptd)
                            If PjsRsld.Status = Bricscad.EditorInput.PromptStatus.OK Then
                                Dim PjsOpts2 As New Bricscad.EditorInput.PromptKeywordOptions(
                                    "" & vbCrLf &
                                    "DS> Option:"
                                )
                                PjsOpts2.Keywords.Add("Begin")
                                PjsOpts2.Keywords.Add("End")
                                PjsOpts2.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "SlpFix", "Begin")
                                Dim PjsRslt2 As Bricscad.EditorInput.PromptResult = SupExtEditor.ActEdt.GetKeywords(PjsOpts2)
                                If PjsRslt2.Status = Bricscad.EditorInput.PromptStatus.OK Then
                                    Call SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "NewSlp", PjsRsld.Value)
                                    Call SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "SlpFix", PjsRslt2.StringResult)
                                    ' The slope is entered as a percent, so 1.0 becomes 0.01.
                                    Dim PjsRsdr As Double = SupGenDouble.DivideBy(PjsRsld.Value, 100)
                                    For Each PipOid As ObjectId In PipMlns
                                        ' The fixed end keeps its invert; the other falls from it
                                        ' by the slope over the pipe's length in plan.
                                        Dim PipMln As Mline = PipOid.GetObject(OpenMode.ForWrite)
                                        ' The length is the plan distance between the multiline's
                                        ' first two vertices.
                                        Dim PipLen As Double = SupExtPoint3d.To2D(PipMln.VertexAt(0)).GetDistanceTo(SupExtPoint3d.To2D(PipMln.VertexAt(1)))
                                        Dim DicExt As Dictionary(Of String, String) = SupExtEntity.GetExtended(PipMln, "DSMW_XDATA")
                                        ' Take a plan length of 50, BEGINV 100 and slope 2 with
                                        ' Begin fixed: ENDINV becomes 99. With End fixed and
                                        ' ENDINV 99, BEGINV becomes 100. A negative slope makes
                                        ' the free end higher. The pipe's DSMW_XDATA must hold
                                        ' BEGINV and ENDINV as numbers.
                                        If PjsRslt2.StringResult = "Begin" Then
                                            DicExt.Item("ENDINV") = (CDbl(DicExt.Item("BEGINV")) - PjsRsdr * PipLen).ToString
                                        Else
                                            DicExt.Item("BEGINV") = (CDbl(DicExt.Item("ENDINV")) + PjsRsdr * PipLen).ToString
                                        End If
                                        ' Only the extended data changes; the multiline's vertices
                                        ' keep their Z.
                                        Call SupExtEntity.SetExtended(PipMln, DicExt, "DSMW_XDATA")
                                    Next
                                End If
                            End If
                    End Select
                    '-------------------------------------------------------------------------------------
                    Call ThisTrans.Commit()
                    '-------------------------------------------------------------------------------------
                End Using
            End If
        End If
        '---------------------------------------------------------------
    End Sub
End Module
