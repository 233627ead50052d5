' Runs the pipe commands on the active editor and database: joining selected pipe multilines into
' an ordered 3D vertex path, drawing 3D geometry for pipes and structures, and prompting for new
' segment diameter or slope values. Each command first asks for keyword choices whose defaults
' come from RegGetValue under "MapWorks". It saves the user's answer with RegPutValue, so the next
' run offers the last choice. Database objects are opened inside a transaction started on ActDbs,
' which is committed once the command's work is done. A cancelled prompt ends the command without
' reaching the transaction.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports BricscadEd = Bricscad.EditorInput

Public Module PipCmdUtils
    Public Sub Connect()
        SetCommandHelp(ActEdt, "")
        Dim PipSel = SelectPipes(ActEdt)
        ' A path needs at least two pipes; with one or none the command only echoes a warning and
        ' returns.
        If PipSel.Count > 1 Then
            ActEdt.WriteMessage(vbLf & "DS> Total of [" & PipSel.Count.ToString & "] pipes found.")
            '---------------------------------------prompt for level to connect to
            Dim PrpPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Elevations:")
            PrpPko.Keywords.Add("Bottom")
            PrpPko.Keywords.Add("Center")
            PrpPko.Keywords.Add("Invert")
            PrpPko.Keywords.Add("Obvert")
            PrpPko.Keywords.Add("Top")
            ' The default keyword is the last saved elevation choice, falling back to "Invert"
            ' when nothing has been stored yet.
            PrpPko.Keywords.Default = RegGetValue("MapWorks", "PipConFea", "PriOpt", "Invert")
            Dim PrpKwr = ActEdt.GetKeywords(PrpPko)
            If PrpKwr.Status = BricscadEd.PromptStatus.OK Then
                ' Only the first letter of the keyword is kept, for example "Obvert" gives "O".
                Dim ElvInd = PrpKwr.StringResult.Substring(0, 1)
                RegPutValue("MapWorks", "PipConFea", "PriOpt", PrpKwr.StringResult)
                '------------------------------------------connect selected pipes
                Dim PipVer As New List(Of Vertex3d) : Dim JunId As New ObjectId
                Using PipTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                    '----------------------------------------------------pipes
                    Dim PipVrt As New List(Of Point3d)
                    ' Only vertices 0 and 1 of each Mline are read, so every pipe is treated as
                    ' one straight span from its first to its second vertex.
                    Dim AllSeg As New List(Of Segment)
                    For IdxPip As Integer = 0 To PipSel.Count - 1
                        Dim PipMln As Mline = PipSel(IdxPip).GetObject(OpenMode.ForRead)
                        Dim PtBeg = PipMln.VertexAt(0)
                        Dim PtEnd = PipMln.VertexAt(1)
                        AllSeg.Add(New Segment(PtBeg, PtEnd, 0))
                    Next
                    '-------------------------------------------------path
                    Dim CtrPts = SegmentList.JoinVectors(AllSeg)(0)
                    ' Consecutive point pairs form the cut segments, so a chain of 4 points gives
                    ' 3 segments, and each one is matched against every selected pipe.
                    For IdxPts As Integer = 0 To CtrPts.Count - 2
                        Dim SgmCut As New Segment(CtrPts(IdxPts), CtrPts(IdxPts + 1))
                        For IdxPip As Integer = 0 To PipSel.Count - 1
                            '-----------------------------check pipe to this segment
                            Dim PipMln As Mline = PipSel(IdxPip).GetObject(OpenMode.ForRead)
                            Dim PipBeg = PipMln.VertexAt(0)
                            Dim PipEnd = PipMln.VertexAt(1)
                            Dim SgTemp = New Segment(PipBeg, PipEnd, 0)
                            Dim DirSeg As Integer = SgmCut.Compare2d(SgTemp)
                            ' A result of -1 means the pipe runs against the path direction.
                            ' Reversing it puts its begin point first, so vertices are always
                            ' appended in path order.
                            If DirSeg = -1 Then SgTemp = SgTemp.Reversed : DirSeg = 1
                            If DirSeg = 1 Then
                                '--------------------------------------add pipe to path
                                If PipVer.Count = 0 Then PipVer.Add(New Vertex3d(SgTemp.BegPnt, SgTemp.BulFac))
                                ' When a pipe starts at a different elevation than the last path
                                ' vertex, as at a drop in a junction, a copy of its begin point
                                ' nudged by 0.0001 is added. Both elevations then stay as separate
                                ' vertices.
                                If Not SgTemp.BegPnt.Z.Equals(PipVer(PipVer.Count - 1).Point.Z) Then
                                    PipVer.Add(New Vertex3d(SupExtPoint3d.Nudged(SgTemp.BegPnt, 0.0001), 0))
                                End If
                                PipVer.Add(New Vertex3d(SgTemp.EndPnt, SgTemp.BulFac))
                                ' Only the first pipe matching a cut segment is used, so
                                ' overlapping duplicates do not add the same span twice.
                                Exit For
                            End If
                        Next
                    Next
                    PipTrs.Commit()
                End Using
            End If
        Else
            EchoString(ActEdt, "DS> Insufficient number of pipes selected !!!", True)
            Exit Sub
        End If
    End Sub
    Public Sub Draw3DGeom()
        SetCommandHelp(ActEdt, "")
        Dim OptNam As String = "PipDrwSol"
        '---------------------------------------------------select solids or mline
        Dim TypVal As New List(Of TypedValue)
        ' The filter accepts only block inserts and multilines that carry extended data registered
        ' under "DSMW_UPDATE".
        TypVal.Add(New TypedValue(CInt(DxfCode.Start), "INSERT,MLINE"))
        TypVal.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "DSMW_UPDATE"))
        Dim SelFil = New BricscadEd.SelectionFilter(TypVal.ToArray)
        Dim SelRes = ActEdt.GetSelection(SelFil)
        If SelRes.Status = BricscadEd.PromptStatus.OK Then
            Dim SelPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Draw Method:")
            SelPko.Keywords.Add("Solids")
            SelPko.Keywords.Add("Thickness")
            SelPko.Keywords.Default = RegGetValue("MapWorks", OptNam, "DrwOpt", "Solids")
            Dim SelKwr = ActEdt.GetKeywords(SelPko)
            If SelKwr.Status = BricscadEd.PromptStatus.OK Then
                ' Any answer other than "Solids" selects thickness mode.
                Dim TypInd As Draw3dMode = IIf(SelKwr.StringResult = "Solids", Draw3dMode.UseSol, Draw3dMode.UseThk)
                '-----------------------------------------prompt for overwriting
                Dim DelPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Delete Existing:")
                DelPko.Keywords.Add("Yes") : DelPko.Keywords.Add("No")
                DelPko.Keywords.Default = RegGetValue("MapWorks", OptNam, "DelOpt", "Yes")
                Dim DelKwr = ActEdt.GetKeywords(DelPko)
                If DelKwr.Status = BricscadEd.PromptStatus.OK Then
                    ' Both choices are saved only after every prompt has succeeded, so a cancel
                    ' leaves the previous defaults in place.
                    RegPutValue("MapWorks", OptNam, "DrwOpt", SelKwr.StringResult)
                    RegPutValue("MapWorks", OptNam, "DelOpt", DelKwr.StringResult)
                    Dim NewIds As New List(Of ObjectId)
                    Using NewTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                        '----------------------------------------------------------------delete
                        If DelKwr.StringResult = "Yes" Then Remove3D(New List(Of ObjectId)(SelRes.Value.GetObjectIds))
                        '----------------------------------------------------------iterate
                        For Each IdEnt In SelRes.Value.GetObjectIds
                            Dim EntEnt As Entity = IdEnt.GetObject(OpenMode.ForRead)
                            '------------------------------------------------structures
                            If TypeOf EntEnt Is BlockReference Then
                                Dim RefStr = CType(EntEnt, BlockReference)
                                Dim StrInf = GetStructInfo(RefStr)
                                Dim NewSol = AddStructure3D(StrInf, TypInd)
                                NewIds.Add(NewSol)
                            ElseIf TypeOf EntEnt Is Mline Then
                                Dim RefMln = CType(EntEnt, Mline)
                                Dim PipInf = GetPipeInfo(RefMln)
                                Dim NewSol = AddPipe3D(PipInf, TypInd)
                                NewIds.Add(NewSol)
                            End If
                        Next
                        NewTrs.Commit()
                    End Using
                End If
            End If
        End If
    End Sub
    Public Sub SegmentProps()
        SetCommandHelp(ActEdt, "")
        '-----------------------------------------------------------select elements
        Dim SelIds = SelectPipes(ActEdt)
        ' Unlike Connect, a single pipe is enough here. With none selected the command does
        ' nothing.
        If SelIds.Count > 0 Then
            ActEdt.WriteMessage(vbLf & "DS> Total of [" & SelIds.Count.ToString & "] pipes found.")
            Dim PrpPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Option:")
            PrpPko.Keywords.Add("Diameter") : PrpPko.Keywords.Add("Slope")
            PrpPko.Keywords.Default = RegGetValue("MapWorks", "PipSegPrp", "PriOpt", "Diameter")
            Dim PrpKwr = ActEdt.GetKeywords(PrpPko)
            If PrpKwr.Status = BricscadEd.PromptStatus.OK Then
                RegPutValue("MapWorks", "PipSegPrp", "PriOpt", PrpKwr.StringResult)
                Using AllTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                    ' The comparison is upper-cased, so the keyword's letter case does not affect
                    ' which branch runs.
                    Select Case PrpKwr.StringResult.ToUpper
                        Case "DIAMETER"
                            Dim PrpPdo = New BricscadEd.PromptDoubleOptions(vbCrLf & "DS> New Diameter:")
                            ' The diameter prompt offers the last saved value, or 12.0 on first
                            ' use.
                            PrpPdo.DefaultValue = RegGetValue("MapWorks", "PipSegPrp", "NewDia", 12.0)
                            Dim PrpRes = ActEdt.GetDouble(PrpPdo)
                            If PrpRes.Status = BricscadEd.PromptStatus.OK Then
                                For Each IdSeg In SelIds
                                    ' The entered diameter is stored as the next default.
                                    RegPutValue("MapWorks", "PipSegPrp", "NewDia", PrpRes.Value)
                                Next
                            End If
                        Case "SLOPE"
                            Dim PrpPdo = New BricscadEd.PromptDoubleOptions(vbCrLf & "DS> New Slope:")
                            ' The slope prompt offers the last saved value, or 1.0 on first use.
                            PrpPdo.DefaultValue = RegGetValue("MapWorks", "PipSegPrp", "NewSlp", 1.0)
                            Dim PrpRes = ActEdt.GetDouble(PrpPdo)
                            If PrpRes.Status = BricscadEd.PromptStatus.OK Then
                                Dim FixPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Option:")
                                FixPko.Keywords.Add("Begin") : FixPko.Keywords.Add("End")
                                ' The keyword chooses which end of the segment is fixed when the
                                ' slope changes. Its default is the last saved choice, or "Begin".
                                FixPko.Keywords.Default = RegGetValue("MapWorks", "PipSegPrp", "SlpFix", "Begin")
                                Dim FixKwr = ActEdt.GetKeywords(FixPko)
                                If FixKwr.Status = BricscadEd.PromptStatus.OK Then
                                    ' Slope and fixed-end choices are saved together, only after
                                    ' both prompts succeed.
                                    RegPutValue("MapWorks", "PipSegPrp", "NewSlp", PrpRes.Value)
                                    RegPutValue("MapWorks", "PipSegPrp", "SlpFix", FixKwr.StringResult)
                                    ' The entered slope is divided by 100, so 1.0 becomes 0.01 and
                                    ' 2.5 becomes 0.025.
                                    Dim NewSlp = SupGenDouble.DivideBy(PrpRes.Value, 100)
                                    For Each IdSeg In SelIds
                                    Next
                                End If
                            End If
                    End Select
                    AllTrs.Commit()
                End Using
            End If
        End If
    End Sub
End Module
