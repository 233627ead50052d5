' Provides alignment commands for BricsCAD that share the active editor and database (ActEdt,
' ActDbs) and remember prompt choices under "MapWorks" registry keys. The commands convert curves
' into alignments, derive polylines from alignments, label station and offset with blocks or
' multileaders, and report inverses between picked points. Others rotate or move survey points
' against an alignment, turn a station and offset into coordinate input, tag polylines as named
' figures in XData, and zoom to a station. Most follow one path: pick an alignment, check its
' HorOid, get a station with StationOffset, turn it back into coordinates with PointLocation
' inside a transaction, then commit.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Module AliCmdUtils
    ''' <summary>
    ''' Convert Noncontiguous Entitities to Alignment
    ''' </summary>
    Public Sub ConvertEnts()
        Call SetCommandHelp(ActEdt, "")
        Dim StrKey As String = "AliCnvEnt"
        '----- Get Base Name
        Dim OptStr As New PromptStringOptions(ControlChars.CrLf & "DS> Base Name:")
        ' Pressing Enter accepts the default that DateTimeKey returns, so a base name is always
        ' available without typing.
        OptStr.DefaultValue = DateTimeKey(Nothing)
        Dim ResStr As PromptResult = ActEdt.GetString(OptStr)
        If ResStr.Status <> PromptStatus.OK Then Exit Sub
        '----- Get Begin Station
        Dim OptDbl As New PromptDoubleOptions(ControlChars.CrLf & "DS> Begin Station:")
        ' The last begin station is remembered under the AliCnvEnt registry key and is written
        ' back once the user accepts a value, so the next run offers it again.
        OptDbl.DefaultValue = RegGetValue("MapWorks", StrKey, "StaVal", 0.0)
        Dim ResDbl As PromptDoubleResult = ActEdt.GetDouble(OptDbl)
        If ResDbl.Status <> PromptStatus.OK Then Exit Sub
        '----- Init Variables
        Dim Num As Integer = 1
        ' Names are the base plus a counter padded to at least three digits, e.g. base "RD" gives
        ' "RD-001", "RD-002"; the 1000th entity gets "RD-1000".
        Dim StrNam As String = ResStr.StringResult & "-" & Num.ToString("000")
        ' Source curve ids, kept so they can be erased at the end when DELOBJ is set.
        Dim CrvOids As New List(Of ObjectId)
        ' Vertex lists keyed by generated name; each entry becomes one alignment in the processing
        ' loop below.
        Dim VerLst As New Dictionary(Of String, List(Of Vertex3d))
        Dim StaOfs As New Dictionary(Of String, List(Of Point2d))
        ' The source layer for each generated name, applied to the new alignment once it exists.
        Dim LayOids As New Dictionary(Of String, ObjectId)
        ' Pairs each created alignment's name with its horizontal entity id, filled after
        ' CreateFromPoly runs.
        Dim EntLst As New List(Of KeyValuePair(Of String, ObjectId))
        '----- Save Begin Station
        RegPutValue("MapWorks", StrKey, "StaVal", ResDbl.Value)
        '----- Get Objects
        Dim ArgTV As New List(Of TypedValue)
        ' Feature lines are accepted along with plain curves; their DXF name is tested again below
        ' to decide whether elevations are sampled.
        ArgTV.Add(New TypedValue(DxfCode.Start, "AECC_FEATURE_LINE,ARC,LINE,LWPOLYLINE,POLYLINE"))
        Dim SelFlt As New SelectionFilter(ArgTV.ToArray)
        Dim ResSel As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        If ResSel.Status = PromptStatus.OK Then
            '----- Open Data Transaction
            Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each ObjOid As ObjectId In ResSel.Value.GetObjectIds
                    Dim TmpEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
                    ' The Try has no Catch, so an exception from GetData or later steps ends the
                    ' whole command, and the alignments from earlier entities are never created.
                    Try
                        '----- Retrieve Alignment Vertices
                        Dim TmpVer As List(Of Vertex3d) = SupExtFigures.GetData(TmpEnt)
                        ' Dictionary.Add throws on a repeated key; the keys stay unique only
                        ' because the counter advances after every entity.
                        VerLst.Add(StrNam, TmpVer)
                        LayOids.Add(StrNam, TmpEnt.LayerId)
                        '----- Retrieve Poly Line Curve Parameters
                        If ObjOid.ObjectClass.DxfName.ToUpper = "POLYLINE" Or _
                           ObjOid.ObjectClass.DxfName.ToUpper = "AECC_FEATURE_LINE" Then
                            ' Only 3D polylines and feature lines reach this point; elevations are
                            ' taken from the original curve, while distances come from a flat
                            ' copy.
                            Using TmpCrv As Curve = TmpEnt
                                ' The temporary lightweight polyline is never added to the
                                ' database; it exists only to measure plan distance along the
                                ' vertices and is disposed here.
                                Using TmpPly As New Polyline(TmpVer.Count)
                                    '----- Add Temporary Polyline Vertices 
                                    For NumVer As Integer = 0 To TmpVer.Count - 1
                                        ' To2D drops the Z value, and the bulge is kept so arc
                                        ' segments measure with their true length; start and end
                                        ' widths are zero.
                                        TmpPly.AddVertexAt(NumVer, SupExtPoint3d.To2D(TmpVer(NumVer).Point), TmpVer(NumVer).Bulge, 0.0, 0.0)
                                    Next
                                    '----- Retrieve Temporary Polyline Curve Parameters
                                    Dim TmpOff As New List(Of Point2d)
                                    ' Stepping the parameter by 1.0 lands on each vertex, because
                                    ' a lightweight polyline's parameter equals its vertex index.
                                    ' For example, three vertices give parameters 0, 1, 2 and
                                    ' three pairs (0, d1, d1+d2) of plan distance and curve Z.
                                    For NumDis As Double = TmpPly.StartParam To TmpPly.EndParam Step 1.0
                                        Dim PlyPnt As Point3d = TmpPly.GetPointAtParameter(NumDis)
                                        ' This assumes the original curve's parameter also equals
                                        ' the vertex index, so both curves are sampled at the same
                                        ' vertex.
                                        Dim CrvPnt As Point3d = TmpCrv.GetPointAtParameter(NumDis)
                                        Dim PlyDis As Double = TmpPly.GetDistanceAtParameter(NumDis)
                                        TmpOff.Add(New Point2d(PlyDis, CrvPnt.Z))
                                    Next
                                    '----- Add Station Offset
                                    StaOfs.Add(StrNam, TmpOff)
                                End Using
                            End Using
                        End If
                        ' The next entity gets the next name, and the source id is recorded for
                        ' erasure only after its data was stored.
                        Num += 1
                        StrNam = ResStr.StringResult & "-" & Num.ToString("000")
                        CrvOids.Add(ObjOid)
                    Finally
                        If TmpEnt IsNot Nothing Then TmpEnt.Dispose()
                    End Try
                Next
                '----- Commit Data Transaction
                DatTrn.Commit()
            End Using
        End If
        '----- Process Alignments
        For Each TmpRec As KeyValuePair(Of String, List(Of Vertex3d)) In VerLst
            ' Each alignment is created with the same begin station entered at the prompt; the
            ' name returned in AliNam is the key used for the layer lookup below.
            Dim TmpInf As Alignments.AlignInfo = CreateFromPoly(TmpRec.Value, TmpRec.Key, ResDbl.Value, Nothing)
            EntLst.Add(New KeyValuePair(Of String, ObjectId)(TmpInf.AliNam, TmpInf.HorOid))
        Next
        '----- Open Data Transaction
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each TmpRec As KeyValuePair(Of String, ObjectId) In EntLst
                '----- Entity Defined ?
                If TmpRec.Value.IsValid Then
                    Dim TmpEnt As Entity = TmpRec.Value.GetObject(OpenMode.ForWrite)
                    Try
                        '----- Update Default Layer
                        TmpEnt.LayerId = LayOids(TmpRec.Key)
                    Finally
                        If TmpEnt IsNot Nothing Then TmpEnt.Dispose()
                    End Try
                End If
            Next
            '----- Check for Erase Objects
            If Bricscad.ApplicationServices.Application.GetSystemVariable("DELOBJ") > 0 Then ObjectErase(ActDbs, CrvOids)
            '----- Commit Data Transaction
            DatTrn.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Create Polyline from Noncontiguous Figure
    ''' </summary>
    Public Sub CreatePolys()
        Call SetCommandHelp(ActEdt, "")
        EchoString(ActEdt, "DS> Select Alignments to process ...", True)
        Dim StrKey As String = "AliMakPol"
        Dim AliOids As List(Of ObjectId) = SelectAlignments()
        ' An empty selection ends the command before any transaction is opened.
        If AliOids.Count = 0 Then Exit Sub
        Dim BtrAct As BlockTableRecord
        Dim RetPly As Polyline
        Dim TotPly As Integer = 0
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            BtrAct = ModelSpace(ActDbs, OpenMode.ForWrite)
            For Each AliOid As ObjectId In AliOids
                ' A Nothing return means no polyline could be made for that alignment; it is
                ' skipped and not counted.
                RetPly = GetPolyLine(AliOid)
                If RetPly IsNot Nothing Then
                    BtrAct.AppendEntity(RetPly)
                    ' The entity is registered with the transaction after it is appended, so the
                    ' commit makes it part of the drawing.
                    DatTrn.AddNewlyCreatedDBObject(RetPly, True)
                    TotPly += 1
                End If
            Next
            DatTrn.Commit()
        End Using
        EchoString(ActEdt, "DS> Total of (" & TotPly & ") Polylines added to drawing.", True)
    End Sub

    ''' <summary>
    ''' Label Station & Offset to Points
    ''' </summary>
    Public Sub LabelStaOfs()
        Call SetCommandHelp(ActEdt, "")
        Dim StrKey As String = "AliStaOfs"
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Open Block Table
            Dim BtbAct As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForWrite)
            ' The label block definition is created only once per drawing; later runs reuse it.
            ' Its attribute tags STATION and OFFSET match the dictionary keys filled in Block
            ' mode.
            If Not (BtbAct.Has(StrKey)) Then
                Using BtrNew As New BlockTableRecord ' Create Block Table Record
                    BtrNew.Name = StrKey '          Define Block Table Name
                    BtbAct.Add(BtrNew) '            Add Block Table Record
                    DatTrn.AddNewlyCreatedDBObject(BtrNew, True) '  Save Transaction Object
                    Dim LstStr As New List(Of String)
                    LstStr.Add("LL,0,-0.5,0.0,0.5,0.0")
                    LstStr.Add("LL,0,0.0,-0.5,0.0,0.5")
                    LstStr.Add("TA,0,0.75,0.25,STATION,1.0,BL")
                    LstStr.Add("TA,0,0.75,-1.25,OFFSET,1.0,BL")
                    ' AddStrings builds the block's geometry and attributes from these definition
                    ' strings.
                    AddStrings(BtrNew, LstStr)
                End Using
            End If
            '----- Commit Creation Transaction
            DatTrn.Commit()
        End Using
        ' The block definition is committed before an alignment is chosen, so it stays in the
        ' drawing even if selection is cancelled.
        Dim AliInf As AlignInfo = SelectAlignment()
        With AliInf
            If Not .HorOid.IsValid Then Exit Sub
            '----- Initialise Process Mode
            Dim PrcMod As String = RegGetValue("MapWorks", "AliStaOfs", "PrcMod", "Block")
            Dim PrcSto As Boolean = False
            ' Each pass labels the points it gathered; the loop ends only on cancel or on an empty
            ' Enter at the first prompt.
            Do Until PrcSto = True
                '----- Initialise Station & Leader Points
                Dim StaPnt As Point3d = Nothing
                Dim LstPnt As New List(Of Point3d)
                '----- Get 1st. Point
                Dim OptPnt As New PromptPointOptions(ControlChars.CrLf & "DS> {" & PrcMod & " Mode} Pick Point or:")
                ' Only the other mode is offered as a keyword, so choosing it switches modes
                ' through the Case Else branch below.
                If PrcMod = "Block" Then OptPnt.Keywords.Add("Leader")
                If PrcMod = "Leader" Then OptPnt.Keywords.Add("Block")
                OptPnt.Keywords.Add("Objects")
                OptPnt.Keywords.Add("Points")
                OptPnt.Keywords.Add("Random")
                OptPnt.Keywords.Add("Vertices")
                ' AllowNone lets an empty Enter return None, which ends the loop.
                OptPnt.AllowNone = True
                Dim PntRes As PromptPointResult = ActEdt.GetPoint(OptPnt)
                If PntRes.Status = PromptStatus.OK Then
                    LstPnt.Add(PntRes.Value)
                    '----- Get Leader Point ?
                    If PrcMod = "Leader" Then
                        Dim LeaOpt As New PromptPointOptions(ControlChars.CrLf & "DS> Leader Second Point:")
                        LeaOpt.UseBasePoint = True
                        LeaOpt.BasePoint = PntRes.Value
                        Dim LeaRes As PromptPointResult = ActEdt.GetPoint(LeaOpt)
                        If LeaRes.Status = PromptStatus.OK Then StaPnt = LeaRes.Value
                    End If
                ElseIf PntRes.Status = PromptStatus.Keyword Then
                    ' Each keyword branch only adds points to LstPnt; labelling happens once,
                    ' after the branch.
                    Select Case PntRes.StringResult
                        Case "Objects"
                            '----- Objects Pick Mode
                            Dim SelRes As PromptSelectionResult = ActEdt.GetSelection
                            If SelRes.Status = PromptStatus.OK Then
                                Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                    For Each SelOid As ObjectId In SelRes.Value.GetObjectIds
                                        Dim TmpEnt As Entity = SelOid.GetObject(OpenMode.ForRead)
                                        ' Every selected entity adds all points that
                                        ' SupExtEntity.Points returns for it.
                                        LstPnt.AddRange(SupExtEntity.Points(TmpEnt, 0.0).ToArray)
                                    Next
                                End Using
                            End If
                        Case "Points"
                            Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                EchoString(ActEdt, "DS> Select Points ...", True)
                                ' Survey point locations are added as they are; an empty selection
                                ' adds nothing, so no labels are made this pass.
                                Dim TmpPts As List(Of SurveyPoint) = SelectPoints("")
                                If TmpPts.Count > 0 Then
                                    For Each SrvPnt As SurveyPoint In TmpPts
                                        LstPnt.Add(SrvPnt.Location)
                                    Next
                                End If
                                '----- Commit Transaction
                                DatTrn.Commit()
                            End Using
                        Case "Random"
                            '----- Random Pick Mode
                            Dim PntSto As Boolean = False
                            ' Random picks repeat until Enter or cancel. A point picked twice is
                            ' ignored, and each accepted point is marked with a temporary dot that
                            ' DrawClear removes before labelling.
                            Do Until PntSto = True
                                Dim PntOpt As New PromptPointOptions(ControlChars.CrLf & "DS> Pick Point:")
                                PntOpt.AllowNone = True
                                Dim RndRes As PromptPointResult = ActEdt.GetPoint(PntOpt)
                                If RndRes.Status = PromptStatus.OK Then
                                    If Not LstPnt.Contains(RndRes.Value) Then
                                        DrawDot(ActEdt, RndRes.Value, 4)
                                        LstPnt.Add(RndRes.Value)
                                    End If
                                Else
                                    PntSto = True
                                End If
                            Loop
                        Case "Vertices"
                            Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                ' Vertices mode labels the alignment's own points, which gives
                                ' their stations at the alignment's own offset.
                                Dim TmpEnt As Entity = .HorOid.GetObject(OpenMode.ForRead)
                                LstPnt.AddRange(SupExtEntity.Points(TmpEnt, 0.0).ToArray)
                            End Using
                        Case Else
                            ' Only the mode keywords reach here. The new mode is saved to the
                            ' registry, and this pass labels nothing because no points were added.
                            PrcMod = PntRes.StringResult
                            RegPutValue("MapWorks", "AliStaOfs", "PrcMod", PrcMod)
                    End Select
                ElseIf PntRes.Status = PromptStatus.Cancel Then
                    PrcSto = True
                ElseIf PntRes.Status = PromptStatus.None Then
                    PrcSto = True
                End If
                '----- Station/Offset Label Process Loop
                If LstPnt.Count > 0 Then
                    ' Temporary dots from Random mode are cleared before the labels are drawn.
                    Call DrawClear(ActEdt)
                    Dim EntLst As New List(Of ObjectId)
                    Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim BtrAct As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        '----- Process Station Label Points
                        For Each TmpPnt As Point3d In LstPnt
                            Dim StaVal As Double
                            Dim OfsVal As Double
                            ' StationOffset takes northing (Y) before easting (X); points it
                            ' cannot place on the alignment are skipped without a label.
                            If StationOffset(.HorOid, TmpPnt.Y, TmpPnt.X, StaVal, OfsVal) Then
                                Select Case PrcMod
                                    Case "Block"
                                        ' Create Named Constants Dictionary
                                        Dim TmpBtr As BlockTableRecord = BlockRecByName(ActDbs, "AliStaOfs", OpenMode.ForWrite)
                                        Dim NewDic As New Dictionary(Of String, String)
                                        NewDic.Add("STATION", StaVal.ToString(AliStaFmt))
                                        NewDic.Add("OFFSET", OfsVal.ToString(FormatStr(ActDbs.Luprec, False)))
                                        ' The block is inserted at the point, scaled to the
                                        ' drawing's text size with zero rotation, and its
                                        ' attributes are filled from the dictionary.
                                        Dim TmpBli As BlockReference = AddInsert(BtrAct, TmpBtr, TmpPnt, ActDbs.Textsize, 0.0, NewDic)
                                        EntLst.Add(TmpBli.ObjectId)
                                    Case "Leader"
                                        ' Without a picked landing, the leader ends three text
                                        ' heights from the point along a polar direction of 45
                                        ' from it.
                                        If SupExtPoint3d.IsValid(StaPnt) = False Then StaPnt = PntPolar(TmpPnt, 45, ActDbs.Textsize * 3, Double.MinValue)
                                        Dim StaTxt As String = AliLeaFmt
                                        ' Placeholders [ST,n] and [OF,n] with n from 0 to 8 in
                                        ' AliLeaFmt are replaced with that many decimals. For
                                        ' example, station 1234.567 with [ST,2] gives "12+34.57",
                                        ' with [ST,0] gives "12+35", and offset -5.4321 with
                                        ' [OF,1] gives "-5.4".
                                        For i = 0 To 8
                                            StaTxt = StaTxt.Replace("[ST," & i.ToString & "]", StaVal.ToString("0+00." & StrDup(i, "0")))
                                            StaTxt = StaTxt.Replace("[OF," & i.ToString & "]", OfsVal.ToString("0." & StrDup(i, "0")))
                                        Next i
                                        Dim MleOid As ObjectId = AddMleader(BtrAct, TmpPnt, StaPnt, StaTxt)
                                        EntLst.Add(MleOid)
                                        ' Resetting means only the first labelled point of a pass
                                        ' uses a picked landing; later points fall back to the
                                        ' default.
                                        StaPnt = Nothing
                                End Select
                            End If
                        Next
                        '----- Define RegAPP if not defined
                        RegAppAdd(ActDbs, "DSMW_UPDATE")
                        Using ResBuf As New ResultBuffer
                            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "SO1"))
                            '        Parent Alignment Handle
                            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataHandle, .HorOid.Handle))
                            For Each TmpOid As ObjectId In EntLst
                                Dim TmpEnt As Entity = TmpOid.GetObject(OpenMode.ForWrite)
                                TmpEnt.XData = ResBuf
                            Next
                        End Using
                        DatTrn.Commit()
                    End Using
                End If
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Compute Inverse between two Points
    ''' </summary>
    Public Sub PointInverse()
        Call SetCommandHelp(ActEdt, "")
        Dim ClrDot As Boolean = False
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AliInf As AlignInfo = SelectAlignment()
            If AliInf.HorOid.IsValid Then
                ' PickPoint carries a validity flag (ValPik), the location (PntLoc) and the
                ' point's name (PntNam) used in the echo.
                Dim PntPck1, PntPck2 As PickPoint
                Dim PntSto As Boolean = False
                Do Until PntSto
                    '----- Select First Point
                    PntPck1 = SelectPoint("DS> First Point:", Nothing)
                    If PntPck1.ValPik Then
                        '----- Select Second Point
                        PntPck2 = SelectPoint("DS> Second Point:", Nothing)
                        If PntPck2.ValPik Then
                            Dim Sta1, Sta2, Nor1, Nor2, Est1, Est2, Ofs1, Ofs2 As Double
                            '----- Find Station/Offset
                            If StationOffset(AliInf.HorOid, PntPck1.PntLoc.Y, PntPck1.PntLoc.X, Sta1, Ofs1) AndAlso _
                               StationOffset(AliInf.HorOid, PntPck2.PntLoc.Y, PntPck2.PntLoc.X, Sta2, Ofs2) Then
                                '----- Find Locations
                                If PointLocation(AliInf.HorOid, Sta1, 0.0, Nor1, Est1) AndAlso _
                                   PointLocation(AliInf.HorOid, Sta2, 0.0, Nor2, Est2) Then
                                    ' These points are rebuilt on the centreline with zero offset,
                                    ' so the drawn line joins the two stations, not the picked
                                    ' points.
                                    Dim IniPnt As New Point3d(Est1, Nor1, 0.0)
                                    Dim EndPnt As New Point3d(Est2, Nor2, 0.0)
                                    Call DrawDot(ActEdt, IniPnt, 8)
                                    Call DrawDot(ActEdt, EndPnt, 8)
                                    Call DrawLine(ActEdt, IniPnt, EndPnt, 4)
                                    EchoString(ActEdt, String.Format("{0}  N:{1:F4}  E:{2:F4}  S:{3:F4}  O:{4:F4}", PntPck1.PntNam, PntPck1.PntLoc.Y, PntPck1.PntLoc.X, Sta1, Ofs1), True)
                                    ' The difference is second minus first, so it is negative when
                                    ' the second point lies back along the alignment; stations 100
                                    ' and 250.5 give 150.5000.
                                    EchoString(ActEdt, String.Format("     Station Difference: {0:F4}", Sta2 - Sta1), True)
                                    EchoString(ActEdt, String.Format("{0}  N:{1:F4}  E:{2:F4}  S:{3:F4}  O:{4:F4}", PntPck2.PntNam, PntPck2.PntLoc.Y, PntPck2.PntLoc.X, Sta2, Ofs2), True)
                                End If
                            End If
                            ' Set after any completed pair, even when a projection failed, so
                            ' temporary graphics are cleared once the loop ends.
                            ClrDot = True
                        Else
                            PntSto = True
                        End If
                    Else
                        PntSto = True
                    End If
                Loop
            End If
            DatTrn.Commit()
        End Using
        If ClrDot = True Then Call DrawClear(ActEdt)
    End Sub

    ''' <summary>
    ''' Rotate Points based on Station Location
    ''' </summary>
    Public Sub RotatePts()
        Call SetCommandHelp(ActEdt, "")
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            EchoString(ActEdt, "DS> Select Points ...", True)
            Dim TmpPts As List(Of SurveyPoint) = SelectPoints("")
            If TmpPts.Count > 0 Then
                Dim AliInf As AlignInfo = SelectAlignment()
                If AliInf.HorOid.IsValid Then
                    For Each SrvPnt As SurveyPoint In TmpPts
                        Dim TmpSta As Double
                        Dim TmpOfs As Double
                        ' Points that StationOffset or PointLocation cannot place keep their
                        ' existing rotation.
                        If StationOffset(AliInf.HorOid, SrvPnt.Northing, SrvPnt.Easting, TmpSta, TmpOfs) Then
                            Dim TmpNor As Double
                            Dim TmpEst As Double
                            If PointLocation(AliInf.HorOid, TmpSta, 0.0, TmpNor, TmpEst) Then
                                Dim TmpPnt1 As New Point3d(TmpEst, TmpNor, 0.0) ' Primary Point
                                ' A forward step is used when it stays within the end station;
                                ' otherwise a backward step is used. For example, station 500.000
                                ' on an alignment ending at 500.0005 gives 500.001, which is past
                                ' the end, so 499.999 is used.
                                Dim PtrSta As Double = TmpSta - 0.001
                                Dim NtrSta As Double = TmpSta + 0.001
                                If NtrSta <= AliInf.EndSta Then
                                    '----- Use Next Station Point for Azimuth Computation
                                    If PointLocation(AliInf.HorOid, NtrSta, 0.0, TmpNor, TmpEst) Then
                                        Dim TmpPnt2 As New Point3d(TmpEst, TmpNor, 0.0) ' Secondary Point
                                        Dim AzmAng As Double = Azimuth(TmpPnt1, TmpPnt2)
                                        ' Azimuth2Math turns the azimuth into the angle form that
                                        ' SetRotation takes.
                                        Dim AngRot As Double = Azimuth2Math(AzmAng)
                                        '----- Set Point Rotation
                                        SetRotation(SrvPnt, AngRot)
                                    End If
                                Else
                                    '----- Use Previous Station Point Azimuth Computation ?
                                    If PtrSta > 0.001 Then
                                        If PointLocation(AliInf.HorOid, PtrSta, 0.0, TmpNor, TmpEst) Then
                                            Dim TmpPnt2 As New Point3d(TmpEst, TmpNor, 0.0) ' Secondary Point
                                            ' Adding 180 reverses the azimuth taken toward the
                                            ' earlier station, so the rotation still faces
                                            ' up-station.
                                            Dim AzmAng As Double = Azimuth(TmpPnt1, TmpPnt2) + 180.0
                                            Dim AngRot As Double = Azimuth2Math(AzmAng)
                                            '----- Set Point Rotation
                                            SetRotation(SrvPnt, AngRot)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            '----- Commit Transaction
            DatTrn.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Snap/Relocate Points to Alignment Station Offset 
    ''' </summary>
    Public Sub SnapPoints()
        Call SetCommandHelp(ActEdt, "")
        Dim AliInf As AlignInfo = SelectAlignment()
        If AliInf.HorOid.IsValid = False Then Exit Sub
        Dim TmpPts As List(Of SurveyPoint) = SelectPoints("")
        If TmpPts.Count = 0 Then Exit Sub
        Dim OptDbl As New PromptDoubleOptions(ControlChars.CrLf & "DS> Offset:")
        OptDbl.DefaultValue = 0.0
        Dim ResDbl As PromptDoubleResult = ActEdt.GetDouble(OptDbl)
        If ResDbl.Status <> PromptStatus.OK Then Exit Sub
        Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim LstPts As New List(Of SurveyPoint)
            For Each SrvPnt As SurveyPoint In TmpPts
                Dim TmpSta As Double
                Dim TmpOfs As Double
                ' StationOffset takes northing before easting, matching the order used throughout
                ' the module.
                If StationOffset(AliInf.HorOid, SrvPnt.Northing, SrvPnt.Easting, TmpSta, TmpOfs) Then
                    Dim TmpNor As Double
                    Dim TmpEst As Double
                    If PointLocation(AliInf.HorOid, TmpSta, ResDbl.Value, TmpNor, TmpEst) Then
                        ' New coordinates are stored on the point objects, and only the points
                        ' that were placed are collected for Relocate.
                        SrvPnt.Northing = TmpNor
                        SrvPnt.Easting = TmpEst
                        LstPts.Add(SrvPnt)
                    End If
                End If
            Next
            ' Relocate is called only when at least one point was placed, so a selection where
            ' none could be placed changes nothing.
            If LstPts.Count > 0 Then Relocate(LstPts)
            DatTrn.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Translated Station offset to Location
    ''' </summary>
    Public Sub StaOffTrans(ByVal NumDim As Short)
        Call SetCommandHelp(ActEdt, "")
        Dim AliInf As AlignInfo = SelectAlignment()
        If AliInf.HorOid.IsValid Then
            Dim StaDbl As PromptDoubleResult
            Dim OfsDbl As PromptDoubleResult
            '----- Get Station
            Dim OptDbl As New PromptDoubleOptions(ControlChars.CrLf & "DS> Station:")
            ' The station prompt offers the alignment's begin station; the offset prompt has no
            ' default and must be typed.
            OptDbl.DefaultValue = AliInf.BegSta
            StaDbl = ActEdt.GetDouble(OptDbl)
            If StaDbl.Status <> PromptStatus.OK Then Exit Sub
            '----- Get Offset
            Dim OptOfs As New PromptDoubleOptions(ControlChars.CrLf & "DS> Offset:")
            OfsDbl = ActEdt.GetDouble(OptOfs)
            If OfsDbl.Status <> PromptStatus.OK Then Exit Sub
            Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim Nor, Est As Double
                If PointLocation(AliInf.HorOid, StaDbl.Value, OfsDbl.Value, Nor, Est) Then
                    '----- Generate and send Translate Command
                    Dim CmdStr As String = ""
                    ' The invariant culture keeps the decimal point a period, because a comma
                    ' separates the two coordinates in the input.
                    CmdStr = CmdStr & Est.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Nor.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    CmdStr = CmdStr & Chr(13)
                    Call SendCommand(ActEdt, CmdStr, False, True, True)
                End If
                DatTrn.Commit()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds or removes figure tags on polylines. Add stores a figure name and the alignment's
    ''' handle as DSMW_CENREL XData on each picked polyline, refusing names already related to that
    ''' alignment. Remove strips that XData from the selected polylines.
    ''' </summary>
    Public Sub TagRelatives()
        Dim StrKey As String = "AliTagRel"
        Dim PrmOpt As New PromptKeywordOptions(ControlChars.NewLine & "DS> Tag Option:")
        PrmOpt.Keywords.Add("Add")
        PrmOpt.Keywords.Add("Remove")
        PrmOpt.AllowNone = True
        ' The last chosen option is offered as the default, and the chosen option is saved back
        ' after either branch finishes.
        PrmOpt.Keywords.Default = RegGetValue("MapWorks", StrKey, "PriOpt", "Add")
        Dim PrmRes As PromptResult = ActEdt.GetKeywords(PrmOpt)
        ' An empty response with no result, or a cancel, ends the command before anything is
        ' saved.
        If Not (PrmRes.Status = PromptStatus.OK Or PrmRes.Status = PromptStatus.Keyword) Then Exit Sub
        Select Case PrmRes.StringResult
            Case "Add"
                Dim AliInf As AlignInfo = SelectAlignment()
                If Not (AliInf.HorOid.IsValid) Then Exit Sub
                Dim DicRel As New Dictionary(Of String, ObjectId)(System.StringComparer.OrdinalIgnoreCase)
                Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                    ' The map starts as the names already related to this alignment, as returned
                    ' by RelatedFigures; it is used for the duplicate check.
                    DicRel = RelatedFigures(AliInf.HorOid)
                    DatTrn.Commit()
                End Using
                Dim PntSto As Boolean = False
                While PntSto = False
                    Dim EntOpt As New PromptEntityOptions(ControlChars.NewLine & "DS> Select Polyline:")
                    EntOpt.SetRejectMessage(ControlChars.NewLine & "DS> Selection Error !")
                    ' Only polylines and 3D polylines can be picked; passing True allows exactly
                    ' these classes.
                    EntOpt.AddAllowedClass(GetType(Polyline), True)
                    EntOpt.AddAllowedClass(GetType(Polyline3d), True)
                    EntOpt.AllowNone = True
                    Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
                    If EntRes.Status <> PromptStatus.OK Then
                        PntSto = True
                    Else
                        Dim StrOpt As New PromptStringOptions(ControlChars.NewLine & "DS> Figure Name:")
                        Dim StrRes As PromptResult = ActEdt.GetString(StrOpt)
                        If StrRes.Status <> PromptStatus.OK Then
                            PntSto = True
                        Else
                            ' A name already related to this alignment is refused with a message
                            ' box, and the loop asks for another polyline.
                            If DicRel.ContainsKey(StrRes.StringResult) = False Then
                                Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                    RegAppAdd(ActDbs, "DSMW_CENREL")
                                    Using ResRel As New ResultBuffer
                                        ResRel.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENREL"))
                                        ResRel.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, StrRes.StringResult))
                                        ' The XData holds the figure name followed by the
                                        ' alignment's handle, which links the polyline to its
                                        ' alignment.
                                        ResRel.Add(New TypedValue(DxfCode.ExtendedDataHandle, AliInf.HorOid.Handle))
                                        Dim TmpEnt As Entity = EntRes.ObjectId.GetObject(OpenMode.ForWrite)
                                        TmpEnt.XData = ResRel
                                    End Using
                                    DatTrn.Commit()
                                End Using
                                ' The new name joins the local map, so picks later in the same
                                ' session cannot reuse it.
                                DicRel.Add(StrRes.StringResult, EntRes.ObjectId)
                            Else
                                MsgBox("Figure Name: [" & StrRes.StringResult & "] Already Exists", MsgBoxStyle.Exclamation, "MapWorks")
                            End If
                        End If
                    End If
                End While
            Case "Remove"
                Dim SelLst As New List(Of TypedValue)
                SelLst.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE,POLYLINE"))
                ' The filter only accepts polylines that already carry DSMW_CENREL XData.
                SelLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENREL"))
                Dim SelFlt As New SelectionFilter(SelLst.ToArray)
                Dim ResSel As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
                If ResSel.Status = PromptStatus.OK Then
                    Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                        For Each ObjOid As ObjectId In ResSel.Value.GetObjectIds
                            Dim TmpEnt As Entity = ObjOid.GetObject(OpenMode.ForWrite)
                            ' Assigning a buffer that holds only the application name removes that
                            ' application's XData from the entity and leaves other applications'
                            ' data in place.
                            TmpEnt.XData = New ResultBuffer(New TypedValue() _
                                                            {New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_CENREL")})
                        Next
                        DatTrn.Commit()
                    End Using
                End If
        End Select
        RegPutValue("MapWorks", StrKey, "PriOpt", PrmRes.StringResult)
    End Sub

    ''' <summary>
    ''' Zoom to Station on Alignment
    ''' </summary>
    Public Sub ZoomSta()
        Call SetCommandHelp(ActEdt, "")
        Dim AliInf As AlignInfo = SelectAlignment()
        If Not AliInf.HorOid.IsValid Then Exit Sub
        Dim ExtCod As Boolean = False
        Do Until ExtCod = True
            Dim OptSta As New PromptDoubleOptions(ControlChars.CrLf & "DS> Station:")
            OptSta.AllowNone = True
            Dim ResSta As PromptDoubleResult = ActEdt.GetDouble(OptSta)
            ' AllowNone lets an empty Enter end the loop; Continue Do goes back to the loop test,
            ' which now exits.
            If ResSta.Status <> PromptStatus.OK Then
                ExtCod = True
                Continue Do
            End If
            If Between(ResSta.Value, AliInf.BegSta, AliInf.EndSta) Then
                Dim TmpNor As Double = 0.0
                Dim TmpEst As Double = 0.0
                Using DatTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                    If PointLocation(AliInf.HorOid, ResSta.Value, 0.0, TmpNor, TmpEst) Then
                        Dim ZooPnt As New Point3d(TmpEst, TmpNor, 0.0)
                        Call ZoomCenter(ActEdt, ZooPnt, 0.0)
                        ' GrMarker draws a temporary marker at the zoomed point so the station can
                        ' be found in the view.
                        Call GrMarker(ZooPnt, 1)
                    End If
                    DatTrn.Commit()
                End Using
            Else
                ' The range is echoed with two decimals, e.g. "(0.00 > 1250.75)", so the user can
                ' enter a station inside it.
                EchoString(ActEdt, "DS> Station Outside Range (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
            End If
        Loop
    End Sub

End Module
