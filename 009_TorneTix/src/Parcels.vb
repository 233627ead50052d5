REM Module: Parcels
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
''' <summary>
''' Manages parcels, each stored as a named group whose dictionary key is ParPre followed by the
''' parcel name. Most members take the plain parcel name and add the prefix themselves. Several
''' members read the top transaction, so the caller must already have a transaction open.
''' </summary>
Public Module Parcels
    ''' <summary>
    ''' Snapshot of one parcel built by GetData. ValPar stays False unless a boundary polyline was
    ''' found or assembled, and in that case the geometry fields remain at their defaults.
    ''' </summary>
    Public Structure ParcelInfo
        Public AreVal As Double
        Public CenPnt As Point3d
        ''' <summary>
        ''' True when the boundary vertices wind clockwise, as decided by SupExtPoint3d.Clockwise.
        ''' </summary>
        Public ClkWis As Boolean
        Public DesVal As String
        ''' <summary>
        ''' Ends up holding the group's ObjectId once a boundary is found, even though GetData first
        ''' sets it to the polyline's id.
        ''' </summary>
        Public ObjOid As ObjectId
        ''' <summary>
        ''' Count of all group members, set before any member is examined.
        ''' </summary>
        Public ObjCnt As Integer
        Public ParNam As String
        Public PerVal As Double
        Public PlnObj As Teigha.DatabaseServices.Polyline
        Public SitNam As String
        ''' <summary>
        ''' Filled only when GetData is called with ExtDat set to True; otherwise it stays Nothing.
        ''' </summary>
        Public ExtDat As Dictionary(Of String, String)
        Public ValPar As Boolean
    End Structure
    ''' <summary>
    ''' Creates an empty, selectable group whose description is ParDes. Returns False without
    ''' changing anything when a group of that name already exists. Requires an open top
    ''' transaction.
    ''' </summary>
    Public Function AddByName(ByVal ParNam As String, Optional ByVal ParDes As String = "") As Boolean
        Dim ResBoo As Boolean = False

        Dim GrpNam As String = ParPre & ParNam

        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If Not GrpDic.Contains(GrpNam) Then
            Using NewGrp As New Teigha.DatabaseServices.Group(ParDes, True)
                ' The group must be added to the dictionary and then registered with the
                ' transaction, so that it is owned and committed along with the rest of the
                ' transaction's changes.
                GrpDic.SetAt(GrpNam, NewGrp)
                MyTra.AddNewlyCreatedDBObject(NewGrp, True)

                ResBoo = True
            End Using
        End If

        Return ResBoo
    End Function
    ''' <summary>
    ''' Builds text labels from every block insert in the drawing that carries XData registered as
    ''' DSMW_UPDATE and has both TOPLINE and BOTLINE attributes. Inserts that lack either attribute
    ''' are skipped. The function opens and commits its own transaction.
    ''' </summary>
    Public Function CollectLabels() As List(Of SupExtEditor.PntLabType)
        Dim ResLab As New List(Of SupExtEditor.PntLabType)

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Boundary Labels ... ", False)
        SupGenSystem.DoEvents()

        'Collect from selection set
        Dim PrsObj As PromptSelectionResult
        Dim FilLst As New List(Of TypedValue)
        ' DXF group 0 limits the selection to inserts, and group 1001 requires XData under that
        ' application name.
        FilLst.Add(New TypedValue(0, "INSERT"))
        FilLst.Add(New TypedValue(1001, "DSMW_UPDATE"))
        Dim BlkFil As New SelectionFilter(FilLst.ToArray)

        PrsObj = SupExtEditor.ActEdt.SelectAll(BlkFil)
        ' SelectAll yields no value when nothing matches, in which case an empty list is returned.
        If PrsObj.Value IsNot Nothing Then
            Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim MyOid As ObjectId
                For Each MyOid In PrsObj.Value.GetObjectIds
                    Dim MyBlk As BlockReference = MyOid.GetObject(OpenMode.ForRead)
                    Dim AtrDic As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(MyBlk)
                    If AtrDic.ContainsKey("TOPLINE") AndAlso AtrDic.ContainsKey("BOTLINE") Then
                        'Get a location
                        Dim LabLoc As Point3d = MyBlk.Position
                        ' Dynamic blocks with Angle and Distance properties get a label placed
                        ' halfway along that vector. For example, a Distance of 20 puts the label
                        ' 10 units from the insertion point in the converted azimuth direction.
                        ' Other inserts use their insertion point.
                        If MyBlk.IsDynamicBlock Then
                            Dim PrpDic As Dictionary(Of String, String) = SupExtBlockRef.GetProperties(MyBlk)
                            If PrpDic.ContainsKey("Angle") AndAlso PrpDic.ContainsKey("Distance") Then
                                Dim SiaAng As Double = SupGenMath.Math2Azimuth(SupExtStrings.ToDouble(PrpDic.Item("Angle")))
                                Dim SiaDis As Double = SupExtStrings.ToDouble(PrpDic.Item("Distance"))
                                LabLoc = SupGenMath.PntPolar(MyBlk.Position, SiaAng, SupGenDouble.MultiplyBy(SiaDis, 0.5), Double.MinValue)
                            End If
                        End If

                        Dim TopLin As String = AtrDic.Item("TOPLINE")
                        Dim BotLin As String = AtrDic.Item("BOTLINE")
                        Dim LabStr As String = "???"

                        ' If only the bottom line is numeric after special characters are
                        ' stripped, the top text comes first, as "Name 12.5". In every other case
                        ' the numeric-style bottom text leads.
                        If Not IsNumeric(SupExtStrings.StripSpecial(TopLin, "")) And IsNumeric(SupExtStrings.StripSpecial(BotLin, "")) Then
                            LabStr = SupExtStrings.StripSpaces(TopLin) & " " & SupExtStrings.StripSpecial(BotLin, ".")
                        Else
                            LabStr = SupExtStrings.StripSpecial(BotLin, ".") & " " & SupExtStrings.StripSpaces(TopLin)
                        End If

                        Dim NewLab As New SupExtEditor.PntLabType
                        NewLab.PntLoc = LabLoc
                        NewLab.LabStr = LabStr
                        ResLab.Add(NewLab)
                    End If
                Next
                MyTra.Commit()
            End Using
        End If

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Boundary Labels ... Done.", True)
        SupGenSystem.DoEvents()

        Return ResLab
    End Function
    ''' <summary>
    ''' Reads a parcel group and resolves its boundary. A member Polyline is used directly; if there
    ''' is none, more than two Arc or Line members are joined through SupExtObjectId.ToPolyline. A
    ''' member block reference fixes the start point and direction. The group must exist, because
    ''' the dictionary lookup is not guarded.
    ''' </summary>
    Public Function GetData(ByVal ParNam As String, Optional ByVal ExtDat As Boolean = False) As ParcelInfo
        Dim ResPar As New ParcelInfo
        Dim InsPnt As New Point3d
        ' Double.MinValue marks "no block reference found". Real rotations are at least 0, so the
        ' check against -1 further down tells the two cases apart.
        Dim InsRot As Double = Double.MinValue

        Dim GrpNam As String = ParPre & ParNam

        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForRead)
        Dim GrpOid As ObjectId = GrpDic.Item(GrpNam)
        Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpOid, OpenMode.ForRead)
        Dim MyOid As ObjectId

        Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)

        Dim PerOid As ObjectId = ObjectId.Null
        Dim ArcOid As New List(Of ObjectId)

        ResPar.ObjCnt = Objs.Count
        ResPar.DesVal = MyGrp.Description

        ' If the group has several polylines or block references, the last one enumerated wins.
        For Each MyOid In Objs
            Dim MyEnt As Entity = MyOid.GetObject(OpenMode.ForRead)
            If TypeOf MyEnt Is Teigha.DatabaseServices.Polyline Then
                PerOid = MyOid
            ElseIf TypeOf MyEnt Is Teigha.DatabaseServices.Arc Then    'WARN: Used with 3 points too many times
                ArcOid.Add(MyOid)
            ElseIf TypeOf MyEnt Is Teigha.DatabaseServices.BlockReference Then
                Dim MyRef As Teigha.DatabaseServices.BlockReference = MyEnt
                InsPnt = MyRef.Position
                InsRot = MyRef.Rotation
            ElseIf TypeOf MyEnt Is Teigha.DatabaseServices.Line Then    'WARN: Used with 3 points too many times
                ArcOid.Add(MyOid)
            End If
        Next

        Dim MyPer As Teigha.DatabaseServices.Polyline = Nothing
        If PerOid.IsValid Then
            MyPer = PerOid.GetObject(OpenMode.ForRead)
            ResPar.ObjOid = PerOid
        ElseIf ArcOid.Count > 2 Then
            MyPer = SupExtObjectId.ToPolyline(ArcOid)
        End If
        If MyPer IsNot Nothing Then
            'Force a start point
            If SupExtPoint3d.IsValid(InsPnt) Then
                ' The boundary is rotated so that it starts at the block's insertion point. Its
                ' direction is reversed when the first segment's angle does not match the block
                ' rotation within 1e-8.
                If Not SupExtPoint3d.FuzzEquals(MyPer.StartPoint, InsPnt, True) Then SupExtPolyline.SetOrigin(MyPer, InsPnt)
                If InsRot > -1 AndAlso Not SupGenDouble.FuzzEqual(SupGenMath.AngleMath(MyPer.StartPoint, MyPer.GetPoint3dAt(1)), InsRot, 0.00000001) Then SupExtPolyline.Reverse(MyPer)
            End If

            ResPar.PlnObj = MyPer
            ResPar.AreVal = MyPer.Area
            ' The centroid uses the AlwaysInside method, so for concave parcels the point lies
            ' within the boundary.
            ResPar.CenPnt = SupExtPoint3d.Centroid(SupExtEntity.Points(MyPer, -1), SupExtPoint3d.CentroidMethod.AlwaysInside)
            ResPar.ClkWis = SupExtPoint3d.Clockwise(SupExtCurve.Points(MyPer))
            ResPar.ObjOid = MyGrp.ObjectId
            ResPar.ParNam = ParNam
            ResPar.PerVal = MyPer.Length
            ResPar.ValPar = True
            ResPar.SitNam = ""
        End If

        If ExtDat Then
            ResPar.ExtDat = GetExtended(ParNam)
        End If

        Return ResPar
    End Function
    ''' <summary>
    ''' Erases the parcel group. When DelObj is set, all member entities are erased first. Returns
    ''' False if no group has that name.
    ''' </summary>
    Public Function Delete(ByVal ParNam As String, Optional ByVal DelObj As Boolean = False) As Boolean
        Dim ResBoo As Boolean = False

        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        Dim MyGrp As Teigha.DatabaseServices.Group
        Dim Objs As List(Of ObjectId)

        If GrpDic.Contains(GrpNam) Then
            MyGrp = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            If DelObj Then
                Objs = New List(Of ObjectId)(MyGrp.GetAllEntityIds)
                For Each ObjOid As ObjectId In Objs
                    Dim MyEnt As Entity
                    ' The final True argument forces entities on locked layers open, so their
                    ' erasure is not blocked by the layer lock.
                    MyEnt = ObjOid.GetObject(OpenMode.ForWrite, False, True)
                    MyEnt.Erase()
                Next
            End If
            MyGrp.Erase()
            ResBoo = True
        End If

        Return ResBoo
    End Function
    ''' <summary>
    ''' Returns the group's description, or an empty string if the group is missing. The pushed
    ''' transaction wraps the GetObject calls, and the pop after the lookup closes it.
    ''' </summary>
    Public Function DescGet(ByVal ParNam As String) As String
        Dim ResDes As String = ""
        SupExtEditor.TransPush(SupExtEditor.ActEdt)

        Dim GrpNam As String = ParPre & ParNam
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            ResDes = CType(GrpDic(GrpNam).GetObject(OpenMode.ForWrite), Teigha.DatabaseServices.Group).Description
        End If

        SupExtEditor.TransPop(SupExtEditor.ActEdt)
        Return ResDes
    End Function
    ''' <summary>
    ''' Sets the group description. This relies on a transaction that the caller already has open,
    ''' because ObjectId.GetObject opens objects through the top transaction.
    ''' </summary>
    Public Function DescPut(ByVal ParNam As String, ByVal NewDes As String) As Boolean
        Dim ResBoo As Boolean = False

        Dim GrpNam As String = ParPre & ParNam
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            CType(GrpDic(GrpNam).GetObject(OpenMode.ForWrite), Teigha.DatabaseServices.Group).Description = NewDes
            ResBoo = True
        End If

        Return ResBoo
    End Function
    Public Function Details() As List(Of ParcelInfo)
        Return New List(Of ParcelInfo)
    End Function
    ''' <summary>
    ''' Includes any group whose upper-cased name starts with ParPre, so the prefix match ignores
    ''' case. The keys keep the group's original name, prefix included.
    ''' </summary>
    Public Function Dictionary() As Dictionary(Of String, Teigha.DatabaseServices.ObjectId)
        'NOTE: Group name is the key, group ObjectId is the value
        Dim ResDic As New Dictionary(Of String, Teigha.DatabaseServices.ObjectId)

        Dim GrDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
        Dim MyEnt As System.Collections.DictionaryEntry = Nothing
        For Each MyEnt In GrDic
            Dim MyGrp As Teigha.DatabaseServices.Group = MyEnt.Value.GetObject(OpenMode.ForRead)
            If MyGrp.Name.ToUpper.StartsWith(ParPre) Then
                ResDic.Add(MyGrp.Name, CType(MyEnt.Value, ObjectId))
            End If
        Next

        Return ResDic
    End Function
    ''' <summary>
    ''' Decodes the XData written by SetExtended. Item 0 is the application name and item 1 is the
    ''' pair count. Items 2 onward hold "key¦value" strings. For example, a count of 2 reads items 2
    ''' and 3. Keys are matched without regard to case.
    ''' </summary>
    Public Function GetExtended(ByVal ParNam As String) As Dictionary(Of String, String)
        Dim ResDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim GrpNam As String = ParPre & ParNam
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
        If GrpDic.Contains(GrpNam) Then
            Dim PnLGrp As Teigha.DatabaseServices.Group = GrpDic(GrpNam).GetObject(OpenMode.ForRead)
            ' A group with no XData under DatAid yields an empty dictionary.
            If PnLGrp.GetXDataForApplication(DatAid) IsNot Nothing Then
                Dim XData As Array = PnLGrp.GetXDataForApplication(DatAid).AsArray
                Dim XCode As TypedValue = XData(1)
                For XFld As Integer = 1 To CInt(XCode.Value)
                    XCode = XData(1 + XFld)

                    Dim XKey As String = XCode.Value.ToString
                    Dim ParLst As New List(Of String)(XKey.Split(New Char() {"¦"c}))

                    ResDic.Add(ParLst(0), ParLst(1))
                Next
            End If
        End If

        Return ResDic
    End Function
    ''' <summary>
    ''' Replaces the group's entire XData with the pairs in ParDic. Each pair is written as one
    ''' ASCII string joined by ¦, after a 16-bit count. Keys and values must therefore not contain
    ''' ¦, or GetExtended will split them differently. Nothing happens if the group is missing.
    ''' </summary>
    Public Sub SetExtended(ByVal ParNam As String, ByVal ParDic As Dictionary(Of String, String),
                           Optional ByVal FldLst As List(Of SupExtDataTable.DataField) = Nothing)
        Dim GrpNam As String = ParPre & ParNam
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            ' The application name must be registered in the drawing before XData under it can be
            ' attached.
            SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, DatAid)
            Dim PnLGrp As Teigha.DatabaseServices.Group = GrpDic(GrpNam).GetObject(OpenMode.ForWrite)
            Using XBuf As New ResultBuffer
                XBuf.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), DatAid))
                XBuf.Add(New TypedValue(CInt(DxfCode.ExtendedDataInteger16), ParDic.Count))
                For Each MyKey As KeyValuePair(Of String, String) In ParDic
                    Dim HldStr As String = MyKey.Key & "¦" & MyKey.Value
                    XBuf.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), HldStr))
                Next
                PnLGrp.XData = XBuf
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Turns display highlighting of every group member on or off. The entities themselves are not
    ''' modified. A missing group is silently ignored.
    ''' </summary>
    Public Sub HighLight(ByVal ParNam As String, ByVal ShoLit As Boolean)
        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)
            For Each ObjOid As ObjectId In Objs
                Dim MyEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
                If ShoLit Then
                    MyEnt.Highlight()
                Else
                    MyEnt.Unhighlight()
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Merges the geometric extents of all members, with the first member initialising the box. An
    ''' empty or missing group returns a default Extents3d.
    ''' </summary>
    Public Function Extents(ByVal ParNam As String) As Teigha.DatabaseServices.Extents3d
        Dim ResExs As New Teigha.DatabaseServices.Extents3d
        Dim HasExs As Boolean = False

        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)
            For Each ObjOid As ObjectId In Objs
                Dim MyEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
                If HasExs Then
                    ResExs.AddExtents(MyEnt.GeometricExtents)
                Else
                    ResExs = MyEnt.GeometricExtents
                    HasExs = True
                End If
            Next
        End If

        Return ResExs
    End Function
    ''' <summary>
    ''' Returns parcel names with the 5-character "DSPS_" prefix removed. For example, "DSPS_12A"
    ''' yields "12A". The names are sorted so that numeric parts order by value through
    ''' SortNumericAlpha.
    ''' </summary>
    Public Function List() As List(Of String)
        Dim ResLst As New List(Of String)

        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
        Dim MyEnt As System.Collections.DictionaryEntry = Nothing
        For Each MyEnt In GrDic
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(CType(MyEnt.Value, ObjectId), OpenMode.ForRead)
            If MyGrp.Name.ToUpper.StartsWith(ParPre) Then
                ResLst.Add(MyGrp.Name.Substring(5))
            End If
        Next

        SupExtStrings.SortNumericAlpha(ResLst)
        Return ResLst
    End Function
    ''' <summary>
    ''' Appends an entity to the parcel group if it is not already a member. Returns True whenever
    ''' the group exists, including when the entity was already present, and False only when the
    ''' group is missing.
    ''' </summary>
    Public Function ObjectAdd(ByVal ParNam As String, ByVal AddOid As Teigha.DatabaseServices.ObjectId) As Boolean
        Dim ResBoo As Boolean = False

        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)
            If Not Objs.Contains(AddOid) Then
                Dim Adds As New ObjectIdCollection
                Adds.Add(AddOid)
                MyGrp.Append(Adds)
            End If
            ResBoo = True
        End If

        Return ResBoo
    End Function
    ''' <summary>
    ''' Describes each member in group order: block references by their block name, and other
    ''' entities by their .NET type name, such as "Polyline" or "Arc".
    ''' </summary>
    Public Function ObjectList(ByVal ParNam As String) As List(Of String)
        Dim ResLst As New List(Of String)

        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)
            For Each ObjOid As ObjectId In Objs
                Dim MyEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
                Dim EntNam As String = MyEnt.GetType.Name
                Select Case EntNam
                    Case "BlockReference"
                        Dim MyRef As Teigha.DatabaseServices.BlockReference = MyEnt
                        ResLst.Add(MyRef.Name)
                    Case Else
                        ResLst.Add(EntNam)
                End Select
            Next
        End If

        Return ResLst
    End Function
    ''' <summary>
    ''' Removes an entity from the group but does not erase it. Returns True whenever the group
    ''' exists, whether or not the entity was a member.
    ''' </summary>
    Public Function ObjectRemove(ByVal ParNam As String, ByVal RemOid As Teigha.DatabaseServices.ObjectId) As Boolean
        Dim ResBoo As Boolean = False

        Dim GrpNam As String = ParPre & ParNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = MyTra.GetObject(SupExtDatabase.ActDbs.GroupDictionaryId, OpenMode.ForWrite)
        If GrpDic.Contains(GrpNam) Then
            Dim MyGrp As Teigha.DatabaseServices.Group = MyTra.GetObject(GrpDic.Item(GrpNam), OpenMode.ForWrite)
            Dim Objs As New List(Of ObjectId)(MyGrp.GetAllEntityIds)
            If Objs.Contains(RemOid) Then
                Dim RemCol As New ObjectIdCollection
                RemCol.Add(RemOid)
                MyGrp.Remove(RemCol)
            End If
            ResBoo = True
        End If

        Return ResBoo
    End Function
    ''' <summary>
    ''' Renames a parcel by assigning the prefixed new name to the group's Name property. Nothing
    ''' changes, and False is returned, when the old name is missing or the new name is already in
    ''' use.
    ''' </summary>
    Public Function Rename(ByVal OldNam As String, ByVal NewNam As String) As Boolean
        Dim ResBoo As Boolean = False

        Dim OldGrp As String = ParPre & OldNam
        Dim NewGrp As String = ParPre & NewNam
        Dim MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        Dim GrpDic As DBDictionary = SupExtDatabase.ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
        If GrpDic.Contains(OldGrp) AndAlso Not GrpDic.Contains(NewGrp) Then
            CType(MyTra.GetObject(GrpDic.Item(OldGrp), OpenMode.ForWrite), Teigha.DatabaseServices.Group).Name = NewGrp
            ResBoo = True
        End If

        Return ResBoo
    End Function
    ''' <summary>
    ''' Dictionary() and List() compare upper-cased group names against this prefix, so it must stay
    ''' upper case for those matches to work.
    ''' </summary>
    Private Const ParPre As String = "DSPS_"
    ''' <summary>
    ''' Registered application name under which SetExtended writes, and GetExtended reads, the
    ''' parcel key/value XData.
    ''' </summary>
    Private Const DatAid As String = "DSPS_EXTDATA"

End Module
