Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Windows.Forms

''' <summary>
''' Commands for pipe networks drawn as Mlines and block structures. Each command keeps its last
''' prompt choices in the registry under MapWorks, so they become the next defaults.
''' </summary>
Public Module PipCmdUtils
#Region "Connect"
    '' This function allows the user to pick a series of
    '' Pipes composed of Mlines so that a connected vertex
    '' list may be built for further processing or analysis.
    Public Sub Connect()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
        '' Allow the user to select a series of Mlines that
        '' will be used to create the structure solids
        Dim strOids As List(Of ObjectId) = ComPipes.SelectPipes(SupExtEditor.ActEdt())
        '' Check to see if 2 or more structures were selected
        If strOids.Count > 1 Then
            '' Acknowledge Structure Selection
            SupExtEditor.ActEdt().WriteMessage(ControlChars.Lf & "DS> Total of [" & strOids.Count.ToString & "] pipes found.")
            '' Prompt the user for the elevation for the network
            Dim prmRes As PromptResult
            ' Each keyword starts with a different letter (B, C, I, O, T), so the first character
            ' of the result is enough to tell the choice apart.
            Dim prmOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Elevations:")
            prmOpt.Keywords.Add("Bottom") : prmOpt.Keywords.Add("Center") : prmOpt.Keywords.Add("Invert")
            prmOpt.Keywords.Add("Obvert") : prmOpt.Keywords.Add("Top")
            ' The default is the last choice saved under PipConFea/PriOpt. Invert is used until a
            ' choice has been saved.
            prmOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipConFea", "PriOpt", "Invert")
            prmRes = SupExtEditor.ActEdt.GetKeywords(prmOpt)
            ' Only an OK result goes on. A cancelled prompt leaves the saved default as it was and
            ' opens no transaction.
            If prmRes.Status = PromptStatus.OK Then
                '' Open a list to hold the vertices that form a connected polyline
                Dim vtxPol As New List(Of Vertex3d), ssxOid As ObjectId = ObjectId.Null
                '' Check for top level structure
                Dim ovrKey As String = prmRes.StringResult.Substring(0, 1)
                '' Update overall elevation level used
                SupExtRegistry.RegPutValue("MapWorks", "PipConFea", "PriOpt", prmRes.StringResult)
                '' Open the active database
                Using actTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    '---------------------------------------------------
                    '' Open a list for all structures so that direction
                    '' can be recorded, and a list of all the segments
                    '' that will be used to form the polyline vertices
                    Dim vecPnt As New List(Of Point3d)
                    ' Only the first chain returned by JoinVectors (Item(0)) drives Part III.
                    ' scnSeg is reassigned for every pipe tested.
                    Dim segLst As New List(Of Segment), scnSeg As Segment
                    '' 31: Part I create a list of segments from the Mline vertices
                    '' ----------------------------------------------------------
                    For idx As Integer = 0 To strOids.Count - 1
                        '' Get the Pipe Characteristics
                        Dim actMln As Mline = strOids(idx).GetObject(OpenMode.ForRead)
                        '' Get the Start and End Point
                        Dim strPnt As Point3d = actMln.VertexAt(0)
                        ' Only vertices 0 and 1 are read, so each pipe is treated as one straight
                        ' run from its first to its second vertex.
                        Dim endPnt As Point3d = actMln.VertexAt(1)
                        '' Add the pipe as a segment for the connectivity analysis
                        segLst.Add(New Segment(strPnt, endPnt, 0.0))
                    Next
                    '' 32: Part II Analyze the connectivity of the segments
                    '' ------------------------------------------------------
                    vecPnt = SegmentList.JoinVectors(segLst).Item(0)
                    '' 33: Part III Now look for the segment that corresponds to Pipe vertex connectivity
                    '' -----------------------------------------------------------------------------------
                    For idy As Integer = 0 To vecPnt.Count - 2
                        '' Start a segment from the picked points
                        Dim ssgSeg As New Segment(vecPnt(idy), vecPnt(idy + 1))
                        '' ---------------------------------------------
                        '' Scan the existing pipes to extract elements
                        For idx As Integer = 0 To strOids.Count - 1
                            '' Open the existing structure
                            Dim chkMln As Mline = strOids(idx).GetObject(OpenMode.ForRead)
                            '' Get the start and end points
                            Dim srcPnt As Point3d = chkMln.VertexAt(0)
                            ' Every pipe is rebuilt as a segment on each pass of the outer loop.
                            ' The work grows as chain segments times pipes.
                            Dim endPnt As Point3d = chkMln.VertexAt(1)
                            '' Create a segment
                            scnSeg = New Segment(srcPnt, endPnt, 0.0)
                            '' See how the pline segment compares to the existing structure
                            Dim vtxRes As Integer = ssgSeg.Compare2d(scnSeg)
                            '' Check if we need to reverse
                            If vtxRes = -1 Then
                                ' A result of -1 means the pipe lines up with the chain segment
                                ' but runs the other way. Reversing it keeps the added vertices in
                                ' chain order, and the result is then treated as a match. Only the
                                ' first matching pipe is used, because of the Exit For below.
                                scnSeg = scnSeg.Reversed() : vtxRes = 1
                            End If
                            '' Evaluate the segment
                            If vtxRes = 1 Then
                                '' Add a vertex for the beginning, if it doesnt exist
                                If vtxPol.Count = 0 Then vtxPol.Add(New Vertex3d(scnSeg.BegPnt, scnSeg.BulFac))
                                '' Get the beginning point of the segment
                                Dim begPnt As Point3d = scnSeg.BegPnt
                                '' Establish if the beginning of the segment was part of the 
                                '' beginning of a pipe, as opposed to the end of a pipe
                                If Not CBool(begPnt.Z.Equals(vtxPol(vtxPol.Count - 1).Point.Z)) Then
                                    ' vtxPol always has at least one vertex here, since the first
                                    ' match seeds it. The Z values are compared exactly. Any
                                    ' difference adds a zero-bulge vertex, nudged by 0.0001, so
                                    ' the line steps down at the joint instead of sloping across
                                    ' it. For example, if the last vertex is at Z 100.00 and the
                                    ' next pipe begins at Z 99.50, one extra vertex goes in before
                                    ' that pipe's end vertex.
                                    vtxPol.Add(New Vertex3d(SupExtPoint3d.Nudged(scnSeg.BegPnt, 0.0001), 0.0))
                                End If
                                '' Add the ending vertex of the segment
                                vtxPol.Add(New Vertex3d(scnSeg.EndPnt, scnSeg.BulFac))
                                '' Stop the inner loop since a match took place
                                Exit For
                            End If
                        Next
                    Next
                    ' Objects here are opened only for read. The commit just ends the transaction
                    ' normally.
                    actTrn.Commit()
                    '--------------------------------------------
                End Using
            End If
        Else
            '' Provide information to the user as to how this command works
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Insufficient number of pipes selected !!!", True)
        End If
        '----------------------------------------------------------------
    End Sub
#End Region

#Region "Draw 3D Geometry"
    '' This function allows the user to pick a series of
    '' structures that will be converted into 3D Solids to
    '' be used in analysis and visualization
    Public Sub Draw3DGeom()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
        '' Identify the selection option
        Dim selKey As String = "PipDrwSol", selVal As Draw3dMode
        '' Allow the user to select the crossing
        Dim tpvTyp As New List(Of TypedValue) : tpvTyp.Add(New TypedValue(DxfCode.Start, "INSERT,MLINE")) : tpvTyp.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        ' The filter ANDs its two conditions. An entity must be either a block reference or an
        ' Mline, and it must also carry DSMW_UPDATE xdata.
        Dim selTyp As New SelectionFilter(tpvTyp.ToArray)
        '' Prompt the user to select the elements
        Dim prsRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(selTyp)
        '' Check the status of the prompt
        If prsRes.Status = PromptStatus.OK Then
            '' Get the draw method
            Dim prmRes As PromptResult, prmOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Draw Method:")
            prmOpt.Keywords.Add("Solids") : prmOpt.Keywords.Add("Thickness")
            ' The last draw method saved under PipDrwSol/DrwOpt is the default. Solids is used
            ' until one has been saved.
            prmOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", selKey, "DrwOpt", "Solids")
            prmRes = SupExtEditor.ActEdt.GetKeywords(prmOpt)
            If prmRes.Status = PromptStatus.OK Then
                ' Solids maps to UseSol. The only other keyword, Thickness, maps to UseThk.
                selVal = CInt(IIf(prmRes.StringResult = "Solids", Draw3dMode.UseSol, Draw3dMode.UseThk))
                '' Get the deletion option
                Dim delRes As PromptResult, delOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Delete Existing:")
                delOpt.Keywords.Add("Yes") : delOpt.Keywords.Add("No")
                ' The default is the last answer saved under DelOpt. Yes is used until one has
                ' been saved.
                delOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", selKey, "DelOpt", "Yes")
                delRes = SupExtEditor.ActEdt.GetKeywords(delOpt)
                If delRes.Status = PromptStatus.OK Then
                    '' Save the draw and select option
                    SupExtRegistry.RegPutValue("MapWorks", selKey, "DrwOpt", prmRes.StringResult)
                    ' Both options are saved only after both prompts return OK. Cancelling the
                    ' delete prompt also drops the draw-method choice.
                    SupExtRegistry.RegPutValue("MapWorks", selKey, "DelOpt", delRes.StringResult)
                    '------------------------------------------------------------------
                    '' Collects the ids of the 3D Solids that are produced
                    Dim sidLst As New List(Of ObjectId)
                    '------------------------------------------------------------------
                    Using actTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        '------------------------------------------------------------------
                        '' Remove structures if prompted by the user
                        If delRes.StringResult = "Yes" Then Call ComPipes.Remove3D(New List(Of ObjectId)(prsRes.Value.GetObjectIds))
                        '' Cycle through the selection list and extract the pipes
                        For Each actOid As ObjectId In prsRes.Value.GetObjectIds
                            '------------------------------------------
                            Dim actEnt As Entity = actOid.GetObject(OpenMode.ForRead)
                            '' Check if the object is a structure and get the solids
                            If TypeOf (actEnt) Is BlockReference Then
                                ' When Delete Existing is Yes, Remove3D has already run on the
                                ' whole selection, in this same transaction, before the first new
                                ' solid is made. Block references are built as structures and
                                ' Mlines as pipes, both with the same Draw3dMode.
                                Dim solOid As ObjectId = ComPipes.AddStructure3D(ComPipes.GetStructInfo(actEnt), selVal)
                                '' Add the structures to the list
                                sidLst.Add(solOid)
                            ElseIf TypeOf (actEnt) Is Mline Then
                                ' Mlines go through the pipe path. Any other entity type is
                                ' skipped and adds nothing to sidLst.
                                Dim solOid As ObjectId = ComPipes.AddPipe3D(ComPipes.GetPipeInfo(actEnt), selVal)
                                '' Add the pipes to the list
                                sidLst.Add(solOid)
                            End If
                            '------------------------------------------
                        Next
                        '' Commit the transaction
                        actTrn.Commit()
                        '------------------------------------------------------------------
                    End Using
                    '------------------------------------------------------------------
                End If
            End If
        End If
    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Reads the Manholes and Pipes tables from an .sdb file and draws every structure, then every
    ''' pipe, on a layer named after the file. It then registers the network and zooms to it. All
    ''' drawing happens in one transaction, so an exception before the commit discards every change.
    ''' </summary>
    Public Sub Import()
        '' Prompt the user for a database file
        Using dbsDlg As New OpenFileDialog
            '' Define dlg props
            dbsDlg.Filter = "InRoads Storm & Sanitary Database (*.sdb)|*.sdb"
            dbsDlg.Title = "Select Database File"
            '' Prompt the user
            If dbsDlg.ShowDialog = DialogResult.OK Then
                '' Track the extremities of the network
                Call SupExtEditor.WipeoutFrames(SupExtEditor.ActEdt(), False)
                ' netExt starts empty and grows with each drawn structure and pipe. It gives the
                ' window used for the final zoom.
                Dim netExt As New Extents3d
                '' Establish the name of the network:
                Dim netNam As String = IO.Path.GetFileNameWithoutExtension(dbsDlg.FileName)
                '---------------------------------------------------------
                '' Step I: Read all the manholes
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading Manholes Table ... ", False) : Call SupGenSystem.DoEvents()
                ' Columns read from this table: ID, X, Y, RimElevation, InvertIn, InvertOut,
                ' Material, Thickness, Length, Width, Angle and Shape.
                Dim mhlTbl As DataTable = AppSupport.DbGetDataTable(dbsDlg.FileName, "Manholes")
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading Manholes Table ... Done.", True) : Call SupGenSystem.DoEvents()
                '---------------------------------------------------------
                '' Step II: Read all the pipes
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading Pipes Table ... ", False) : Call SupGenSystem.DoEvents()
                Dim pipTbl As DataTable = AppSupport.DbGetDataTable(dbsDlg.FileName, "Pipes")
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading Pipes Table ... Done.", True) : Call SupGenSystem.DoEvents()
                '---------------------------------------------------------
                '' Check if anything can be extracted
                If mhlTbl.Rows.Count > 0 AndAlso pipTbl.Rows.Count > 0 Then
                    ' Nothing is drawn unless both tables have at least one row. An empty table
                    ' only shows the message box.
                    Using actTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        '--------------------------------------------
                        '' Open the Database model space
                        Dim mdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        '' Step I: Create all the Structures
                        Dim mhlLst As New Dictionary(Of String, NetStructure), mhlDim As NetStructure, mhlOid As ObjectId
                        '' Manholes record
                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Structures:", mhlTbl.Rows.Count)
                        '' Add all the manholes into the model space
                        For Each mhlCur As DataRow In mhlTbl.Rows
                            '-------------------------------------
                            mhlDim = New NetStructure() : mhlDim.StrNam = mhlCur.Item("ID")
                            ' Each row must have a unique ID, because a duplicate makes
                            ' Dictionary.Add throw. A null cell in a converted column also throws,
                            ' and either case aborts the whole import.
                            mhlDim.RimLoc = New Point2d(mhlCur.Item("X"), mhlCur.Item("Y"))
                            mhlDim.RimElv = CDbl(mhlCur.Item("RimElevation"))
                            mhlDim.InvInn = CDbl(mhlCur.Item("InvertIn"))
                            mhlDim.InvOut = CDbl(mhlCur.Item("InvertOut"))
                            mhlDim.StrMat = CStr(mhlCur.Item("Material"))
                            ' Structure thickness is divided by 12. For example, a Thickness of 6
                            ' gives 0.5.
                            mhlDim.StrThk = (CDbl(mhlCur.Item("Thickness") / 12.0))
                            ' The diameter is the mean of Length and Width, with no division by
                            ' 12. For example, 48 and 60 give 54.
                            mhlDim.StrDia = ((mhlCur.Item("Length") + mhlCur.Item("Width")) * 0.5)
                            ' Angle is copied as read. Only a Circular shape sets TypNam. Any
                            ' other shape keeps the NetStructure default.
                            mhlDim.StrAng = mhlCur.Item("Angle")
                            '' Get the type of manhole
                            If (mhlCur.Item("Shape") = "Circular") Then mhlDim.TypNam = "Cylinder"
                            '' Cache the root
                            mhlLst.Add(mhlDim.StrNam, mhlDim)
                            '' Bump the manholes that have been created
                            Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
                            '-------------------------------------
                        Next
                        '' Kill the progress bar
                        Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
                        '-------------------------------------------------------
                        '' Step II: Create all the pipes 
                        Dim pipLst As New Dictionary(Of String, NetPipe), pipDim As NetPipe
                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Pipes:", pipTbl.Rows.Count)
                        ' Pipe IDs must be unique, for the same reason as manhole IDs.
                        For Each pipCur As DataRow In pipTbl.Rows
                            '-------------------------------------
                            pipDim = New NetPipe() : pipDim.PipNam = pipCur.Item("ID")
                            pipDim.BegPnt = New Point2d(pipCur.Item("XBegin"), pipCur.Item("YBegin"))
                            pipDim.EndPnt = New Point2d(pipCur.Item("XEnd"), pipCur.Item("YEnd"))
                            ' UpstreamID and DownstreamID must match a manhole ID. They are looked
                            ' up in strLst once all structures are drawn.
                            pipDim.BegStr = CStr(pipCur.Item("UpstreamID"))
                            pipDim.EndStr = CStr(pipCur.Item("DownstreamID"))
                            ' InvertIn becomes the begin invert and InvertOut the end invert.
                            pipDim.BegInv = CDbl(pipCur.Item("InvertIn"))
                            pipDim.EndInv = CDbl(pipCur.Item("InvertOut"))
                            pipDim.PipMat = CStr(pipCur.Item("Material"))
                            ' Pipe thickness is stored as read, unlike structure thickness, which
                            ' is divided by 12.
                            pipDim.PipThk = CDbl(pipCur.Item("Thickness"))
                            '' Check the type of circular riser being added
                            If (pipCur.Item("Shape") = "Circular") Then
                                ' The size is set only for circular pipes: the mean of Height and
                                ' Width, divided by 12. For example, 24 and 24 give 2.0. Other
                                ' shapes keep the NetPipe default size and type.
                                pipDim.PipSiz = CDbl((pipCur.Item("Height") + pipCur.Item("Width")) * 0.5 / 12.0)
                                pipDim.TypNam = "Cylinder"
                            End If
                            '' Cache the root
                            pipLst.Add(pipDim.PipNam, pipDim)
                            '' Bump the pipes that have been created
                            Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt())
                            '-------------------------------------
                        Next
                        '' Kill the progress bar
                        Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
                        '-------------------------------------------------------
                        '' Get the network layer id
                        Dim netLid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, netNam, -1)
                        '' Create the list of structures
                        Dim strLst As New Dictionary(Of String, ObjectId)
                        '' Add the manholes into the model space
                        For Each mhlCur As KeyValuePair(Of String, NetStructure) In mhlLst
                            '------------------------------------------------
                            '' Get the data of the current manhole
                            Dim mhlDat As NetStructure = mhlCur.Value
                            '' Create a structure
                            Dim strBlk As BlockReference = ComPipes.AddStructure2D(mhlDat)
                            '' Add the structure object id to the store
                            netExt.AddExtents(strBlk.GeometricExtents) : strBlk.LayerId = netLid
                            '' Save the objectId into the structure
                            mhlDat.StrOid = strBlk.ObjectId
                            '' Collect the ids that will be used later to update the pipes
                            strLst.Add(mhlDat.StrNam, strBlk.ObjectId)
                            '------------------------------------------------
                        Next
                        '' Create the list of pipes
                        Dim pipOid As New Dictionary(Of String, ObjectId)
                        ' Pipes are drawn after every structure has been drawn, so both end
                        ' structures already have ObjectIds to attach.
                        For Each pipCur As KeyValuePair(Of String, NetPipe) In pipLst
                            '------------------------------------------------
                            Dim pipDat As NetPipe = pipCur.Value
                            '' Update the beginning and ending pipe OIDs
                            pipDat.BegOid = strLst.Item(pipDat.BegStr)
                            ' A missing upstream or downstream ID throws KeyNotFoundException
                            ' here, and nothing from the import is committed.
                            pipDat.EndOid = strLst.Item(pipDat.EndStr)
                            '' Draw the pipe 
                            Dim pipMln As Mline = ComPipes.AddPipe2D(pipDat)
                            '' record the mline objectid
                            netExt.AddExtents(pipMln.GeometricExtents) : pipMln.LayerId = netLid
                            '' Save the data 
                            pipDat.PipOid = pipMln.ObjectId
                            '' Add the pipes to the list
                            pipOid.Add(pipDat.PipNam, pipMln.ObjectId)
                            '------------------------------------------------
                        Next
                        '' Establish the network
                        If strLst.Count > 0 AndAlso pipOid.Count > 0 Then
                            '' Update the pipe information with the appropriate ObjectIDs
                            For Each pipCur As KeyValuePair(Of String, ObjectId) In pipOid
                                '' Get the pipe reference that is being updated
                                Dim pipDat As NetPipe = pipLst.Item(pipCur.Key)
                                '' Update the object id of the pipe
                                pipDat.PipOid = pipCur.Value
                                '' Save the net pipe structure value
                                pipLst.Item(pipCur.Key) = pipDat
                            Next
                            '' Create the network dictionary entry
                            Call ComPipes.NetworkAdd(netNam, SupExtDictionary.ToList(strLst), SupExtDictionary.ToList(pipOid))
                            '' Establish the order of pipes
                            Call SupExtBlockRec.MoveToTop(mdlSpc, SupExtDictionary.ToList(strLst))
                        End If
                        '' Commit the transaction
                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Committing Transaction ... ", False) : Call SupGenSystem.DoEvents()
                        ' The commit must come before the zoom. Everything drawn above is
                        ' discarded if any step before this line throws.
                        actTrn.Commit()
                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Committing Transaction ... Done.", True) : Call SupGenSystem.DoEvents()
                        ' At least one structure has been drawn by this point, so netExt is not
                        ' empty.
                        Call SupExtEditor.ZoomWindow(SupExtEditor.ActEdt(), netExt.MinPoint, netExt.MaxPoint, 0.05F)
                        '--------------------------------------------
                    End Using
                Else
                    '' Advise the user that nothing can be done
                    MsgBox("Could not find suitable sanitary sewer parts", MsgBoxStyle.Exclamation, "Network Import")
                End If
            End If
        End Using
    End Sub

#End Region

#Region "Segment Properties"
    '' Allows resetting slopes
    Public Sub SegmentProps()
        '' Set help
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
        '' Allow the user to select a structure
        Dim pipOid As List(Of ObjectId) = ComPipes.SelectPipes(SupExtEditor.ActEdt())
        '' Check that the structure was selected
        If pipOid.Count > 0 Then
            '' Acknowledge Prompt for Selection Structure
            SupExtEditor.ActEdt().WriteMessage(ControlChars.Lf & "DS> Total of [" & pipOid.Count.ToString & "] pipes found.")
            '' Allow the user to establish the properties of the manhole that will be created
            Dim prmRes As PromptResult, prmOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Option:")
            ' The last choice saved under PipSegPrp/PriOpt is the default. Diameter is used until
            ' one has been saved.
            prmOpt.Keywords.Add("Diameter") : prmOpt.Keywords.Add("Slope")
            prmOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "PriOpt", "Diameter")
            prmRes = SupExtEditor.ActEdt.GetKeywords(prmOpt)
            '' Check if the entry is considered feasible
            If prmRes.Status = PromptStatus.OK Then
                '' Save the option into the registry
                SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "PriOpt", prmRes.StringResult)
                '' Update the pipes
                Using actTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    '----------------------------------------
                    '' Establish the option
                    Select Case prmRes.StringResult.ToUpper
                        ' The keyword is upper-cased before matching, so these cases compare
                        ' against capital letters.
                        Case Is = "DIAMETER"
                            '' Get the new diameter
                            Dim newDia As PromptDoubleResult, newOpt As New PromptDoubleOptions(ControlChars.CrLf & "DS> New Diameter:")
                            '' Set the default value
                            newOpt.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "NewDia", 12.0)
                            '' Prompt the user
                            newDia = SupExtEditor.ActEdt.GetDouble(newOpt)
                            '' Check if a value was picked
                            If newDia.Status = PromptStatus.OK Then
                                '' Update the pipes
                                For Each srcOid As ObjectId In pipOid
                                    '' Save the new diameter into the registry
                                    SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "NewDia", newDia.Value)
                                Next
                            End If
                        ' The default slope is the last value saved under NewSlp, or 1.0 until one
                        ' has been saved. The registry is written only after the Begin/End prompt
                        ' also returns OK.
                        Case Is = "SLOPE"
                            '' Get the new slope
                            Dim newSlp As PromptDoubleResult, newOpt As New PromptDoubleOptions(ControlChars.CrLf & "DS> New Slope:")
                            '' Set the default value
                            newOpt.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "NewSlp", 1.0)
                            '' Prompt the user
                            newSlp = SupExtEditor.ActEdt.GetDouble(newOpt)
                            '' Check if a value was picked
                            If newSlp.Status = PromptStatus.OK Then
                                '' Prompt the user for the option
                                Dim slpRes As PromptResult, slpOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Option:")
                                slpOpt.Keywords.Add("Begin") : slpOpt.Keywords.Add("End")
                                ' The Begin/End choice is saved under SlpFix. Begin is used until
                                ' a choice has been saved.
                                slpOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipSegPrp", "SlpFix", "Begin")
                                slpRes = SupExtEditor.ActEdt.GetKeywords(slpOpt)
                                '' Check the status of the response
                                If slpRes.Status = PromptStatus.OK Then
                                    '' Save the new slope into the registry
                                    SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "NewSlp", newSlp.Value)
                                    '' Save what element will be modified
                                    SupExtRegistry.RegPutValue("MapWorks", "PipSegPrp", "SlpFix", slpRes.StringResult)
                                    '' Change the value to a percentage
                                    Call SupGenDouble.DivideBy(newSlp.Value, 100.0)
                                    '' Update the pipes
                                    For Each srcOid As ObjectId In pipOid
                                    Next
                                End If
                            End If
                    End Select
                    '----------------------------------------
                    actTrn.Commit() ''
                    '----------------------------------------
                End Using
            End If
        End If
    End Sub
#End Region

End Module
