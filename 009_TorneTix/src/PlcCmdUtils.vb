Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Contour (lightweight polyline) commands run from the command line.
''' </summary>
Public Module PlcCmdUtils

#Region "Contour Commands"
    ''' <summary>
    ''' Contours grouped by elevation: List echoes each elevation with its polyline count;
    ''' Select leaves the polylines of one elevation selected.
    ''' </summary>
    Public Sub ContourGroup()
        ' Registry section that remembers the option chosen last time.
        Const Locker As String = "PlcGrpCmd"
        Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Option ")
        KYWoptions.Keywords.Add("List")
        KYWoptions.Keywords.Add("Select")
        ' The default is the last accepted keyword, or List on the first run.
        KYWoptions.Keywords.Default = RegGetValue("MapWorks", Locker, "PriOpt", "List")
        Dim KYWresult As PromptResult = ActEdt.GetKeywords(KYWoptions)
        If KYWresult.Status <> PromptStatus.OK Then Exit Sub
        ' The choice is stored only after an accepted prompt, so a cancelled prompt leaves the
        ' stored default unchanged.
        RegPutValue("MapWorks", Locker, "PriOpt", KYWresult.StringResult)
        ' A SortedDictionary keeps the elevations ascending, so List echoes them from lowest to
        ' highest.
        Dim ElvDic As New SortedDictionary(Of Double, List(Of ObjectId))
        Using ACTTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each PlnOid As ObjectId In Contours()
                Dim PlnObj As Polyline = PlnOid.GetObject(OpenMode.ForRead)
                ' Elevations are rounded to 3 decimals, as PlcDelInt tests them.
                Dim PlnElv As Double = Math.Round(PlnObj.Elevation, 3)
                If Not ElvDic.ContainsKey(PlnElv) Then ElvDic.Add(PlnElv, New List(Of ObjectId))
                ElvDic(PlnElv).Add(PlnOid)
            Next
            ACTTrans.Commit()
        End Using
        ' The format follows the editor's decimal setting; for example, 2 gives "F2", so 12.5 is
        ' shown as "12.50".
        Dim NumFmt As String = "F" & Decimals(ActEdt)
        Select Case KYWresult.StringResult
            Case "List"
                If ElvDic.Count = 0 Then EchoString(ActEdt, "DS> No Contours Found.", True)
                For Each ElvKey As KeyValuePair(Of Double, List(Of ObjectId)) In ElvDic
                    EchoString(ActEdt, "DS> " & ElvKey.Key.ToString(NumFmt) & ": (" & ElvKey.Value.Count & ") Polylines", True)
                Next
            Case "Select"
                Dim ELVoptions As New PromptDoubleOptions(vbCrLf + "DS> Contour Elevation:")
                Dim ELVresult As PromptDoubleResult = ActEdt.GetDouble(ELVoptions)
                If ELVresult.Status = PromptStatus.OK Then
                    Dim OidLst As New List(Of ObjectId)
                    ' The typed value is rounded the same way as the keys, so 100.0004 finds the
                    ' 100.000 group. A missing key leaves OidLst as Nothing, and the next line
                    ' turns that into an empty list.
                    ElvDic.TryGetValue(Math.Round(ELVresult.Value, 3), OidLst)
                    If OidLst Is Nothing Then OidLst = New List(Of ObjectId)
                    ' Passing an empty array leaves nothing selected, and the echo then reports 0.
                    ActEdt.SetImpliedSelection(OidLst.ToArray)
                    EchoString(ActEdt, "DS> (" & OidLst.Count & ") Polylines Selected.", True)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The drawing's lightweight polylines.
    ''' </summary>
    Private Function Contours() As List(Of ObjectId)
        ' The filter uses DXF group code 0, the entity type, so only lightweight polylines are
        ' returned; any status other than OK gives an empty list.
        Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter({New TypedValue(0, "LWPOLYLINE")}))
        If SelRes.Status = PromptStatus.OK Then Return New List(Of ObjectId)(SelRes.Value.GetObjectIds)
        Return New List(Of ObjectId)
    End Function

    ''' <summary>
    ''' Sets contour elevations along a fence line: the polylines the line crosses, in order from
    ''' its first point, take the starting elevation and then one interval more each.
    ''' </summary>
    Public Sub SetElevations()
        Const Locker As String = "PlcSetElv"
        ' Both defaults come from the registry, starting at 0 and 1, and are saved only once both
        ' values are accepted.
        Dim BEGoptions As New PromptDoubleOptions(vbCrLf + "DS> Starting Elevation:") With {.DefaultValue = RegGetValue("MapWorks", Locker, "BegElv", 0.0)}
        Dim BEGresult As PromptDoubleResult = ActEdt.GetDouble(BEGoptions)
        If BEGresult.Status <> PromptStatus.OK Then Exit Sub
        Dim INToptions As New PromptDoubleOptions(vbCrLf + "DS> Contour Interval:") With {.DefaultValue = RegGetValue("MapWorks", Locker, "IntVal", 1.0)}
        Dim INTresult As PromptDoubleResult = ActEdt.GetDouble(INToptions)
        If INTresult.Status <> PromptStatus.OK Then Exit Sub
        RegPutValue("MapWorks", Locker, "BegElv", BEGresult.Value)
        RegPutValue("MapWorks", Locker, "IntVal", INTresult.Value)
        Dim FSTresult As PromptPointResult = ActEdt.GetPoint(vbCrLf + "DS> First Point of Line:")
        If FSTresult.Status <> PromptStatus.OK Then Exit Sub
        ' The base point draws a rubber band from the first point while the second point is
        ' picked.
        Dim SNDoptions As New PromptPointOptions(vbCrLf + "DS> Second Point of Line:") With {.UseBasePoint = True, .BasePoint = FSTresult.Value}
        Dim SNDresult As PromptPointResult = ActEdt.GetPoint(SNDoptions)
        If SNDresult.Status <> PromptStatus.OK Then Exit Sub
        ' Z is dropped so the fence line lies flat at elevation 0.
        Dim BegPnt As New Point3d(FSTresult.Value.X, FSTresult.Value.Y, 0)
        Dim EndPnt As New Point3d(SNDresult.Value.X, SNDresult.Value.Y, 0)
        Using ACTTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' A polyline crossed more than once is placed by its crossing nearest the first point.
            Dim CrsLst As New List(Of KeyValuePair(Of Double, Polyline))
            Using FncLin As New Line(BegPnt, EndPnt)
                For Each PlnOid As ObjectId In Contours()
                    Dim PlnObj As Polyline = PlnOid.GetObject(OpenMode.ForRead)
                    ' A copy moved to elevation 0 is tested, so the contour's current elevation
                    ' cannot stop it from meeting the flat fence line in plan.
                    Dim FlaPln As Polyline = PlnObj.Clone()
                    FlaPln.Elevation = 0
                    Dim IntPts As New Point3dCollection
                    ' OnBothOperands keeps only points that lie on both the fence segment and the
                    ' polyline, so contours beyond the line's ends are ignored.
                    FncLin.IntersectWith(FlaPln, Intersect.OnBothOperands, IntPts, IntPtr.Zero, IntPtr.Zero)
                    If IntPts.Count > 0 Then
                        Dim MinDis As Double = Double.MaxValue
                        For Each IntPnt As Point3d In IntPts
                            MinDis = Math.Min(MinDis, BegPnt.DistanceTo(New Point3d(IntPnt.X, IntPnt.Y, 0)))
                        Next
                        CrsLst.Add(New KeyValuePair(Of Double, Polyline)(MinDis, PlnObj))
                    End If
                Next
            End Using
            ' Sorting by nearest crossing sets the order. For example, with start 100, interval 2
            ' and crossings at 5, 12 and 30 units, the elevations become 100, 102 and 104, and a
            ' negative interval makes them descend.
            CrsLst.Sort(Function(One, Two) One.Key.CompareTo(Two.Key))
            For Idx As Integer = 0 To CrsLst.Count - 1
                Dim PlnObj As Polyline = CrsLst(Idx).Value
                ' The polylines were opened for read, so each one is upgraded before its elevation
                ' is written.
                PlnObj.UpgradeOpen()
                PlnObj.Elevation = BEGresult.Value + Idx * INTresult.Value
            Next
            ACTTrans.Commit()
            EchoString(ActEdt, "DS> (" & CrsLst.Count & ") Contour Elevations Set.", True)
        End Using
    End Sub
#End Region

End Module
