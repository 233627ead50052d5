Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Bricscad.EditorInput

''' <summary>
''' Several support modules declare the same member name for different types (IsValid for a
''' string, a point and extents, ...). A call without the module's name would be ambiguous between
''' them, so this module of the plug-in gathers those overloads, and each hands on to its module.
''' </summary>
Public Module SupOverloads

#Region "Add"
    ''' <summary>
    ''' Overloads sharing a name are told apart by argument types, so Add(2.0, 3.0) binds here and
    ''' hands both doubles to SupGenDouble.Add, while a MarkerData argument binds the next overload
    ''' instead.
    ''' </summary>
    Public Function Add(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        Return SupGenDouble.Add(DblOne, DblTwo)
    End Function
    Public Function Add(ByVal MrkDat As MarkerData) As ObjectId
        Return GeoMarker.Add(MrkDat)
    End Function
#End Region

#Region "Area"
    ''' <summary>
    ''' Resolved by list element type: a List(Of Point3d) goes to SupExtPoint3d.Area and a List(Of
    ''' Vertex3d) to Vertex3dList.Area, and the result is returned unchanged.
    ''' </summary>
    Public Function Area(ByVal PntLst As List(Of Point3d)) As Double
        Return SupExtPoint3d.Area(PntLst)
    End Function
    Public Function Area(ByVal VtxLst As List(Of Vertex3d)) As Double
        Return Vertex3dList.Area(VtxLst)
    End Function
#End Region

#Region "Average"
    ''' <summary>
    ''' The four Average overloads return different types: a point for a point list, and a Double
    ''' for a scale, a list of doubles, or doubles with weights.
    ''' </summary>
    Public Function Average(ByVal PntLst As List(Of Point3d)) As Point3d
        Return SupExtPoint3d.Average(PntLst)
    End Function
    Public Function Average(ByVal SclFac As Scale3d) As Double
        Return SupExtScale3d.Average(SclFac)
    End Function
    Public Function Average(ByVal DblLst As List(Of Double)) As Double
        Return SupGenDouble.Average(DblLst)
    End Function
    ''' <summary>
    ''' The values and their weights travel as two separate lists, and both are passed on in this
    ''' order to the two-list SupGenDouble.Average.
    ''' </summary>
    Public Function Average(ByVal DblLst As List(Of Double), ByVal WgtLst As List(Of Double)) As Double
        Return SupGenDouble.Average(DblLst, WgtLst)
    End Function
#End Region

#Region "Between"
    ''' <summary>
    ''' The return type depends on the overload: this curve form returns a Double, while three
    ''' Doubles bind the next form, so Between(5.0, 1.0, 10.0) yields a Boolean.
    ''' </summary>
    Public Function Between(ByVal WrkCrv As Curve, ByVal OnePnt As Point3d, ByVal TwoPnt As Point3d) As Double
        Return SupExtCurve.Between(WrkCrv, OnePnt, TwoPnt)
    End Function
    Public Function Between(ByVal DblVal As Double, ByVal LimOne As Double, ByVal LimTwo As Double) As Boolean
        Return SupGenDouble.Between(DblVal, LimOne, LimTwo)
    End Function
#End Region

#Region "Center"
    ''' <summary>
    ''' A rectangle argument resolves to the forms overload, which returns a Point rather than a
    ''' Point3d, so callers get different point types depending on what they pass.
    ''' </summary>
    Public Function Center(ByVal CurExt As Extents3d) As Point3d
        Return SupExtExtents3d.Center(CurExt)
    End Function
    Public Function Center(WinRec As Rectangle) As Point
        Return SupGenForms.Center(WinRec)
    End Function
#End Region

#Region "Centroid"
    Public Function Centroid(ByVal WrkFac As Face) As Point3d
        Return SupExtFace.Centroid(WrkFac)
    End Function
    ''' <summary>
    ''' CenMth defaults to CentroidMethod.Standard, and the default is filled in here before the
    ''' call, so SupExtPoint3d.Centroid always receives an explicit method.
    ''' </summary>
    Public Function Centroid(ByVal PntLst As IEnumerable(Of Point3d), Optional ByVal CenMth As CentroidMethod = CentroidMethod.Standard) As Point3d
        Return SupExtPoint3d.Centroid(PntLst, CenMth)
    End Function
#End Region

#Region "CheckAdd"
    ''' <summary>
    ''' An Integer list binds here by exact type and a Double list binds the Double form below, yet
    ''' both hand on to SupGenDouble.CheckAdd.
    ''' </summary>
    Public Sub CheckAdd(ByVal IntLst As List(Of Integer), ByVal IntVal As Integer)
        SupGenDouble.CheckAdd(IntLst, IntVal)
    End Sub
    Public Sub CheckAdd(OidLst As List(Of ObjectId), CurOid As ObjectId)
        SupExtObjectId.CheckAdd(OidLst, CurOid)
    End Sub
    ''' <summary>
    ''' The point list is taken ByRef, so if the called method replaces the list, the caller's
    ''' variable sees the new list provided SupExtPoint2d.CheckAdd takes it ByRef too.
    ''' </summary>
    Public Sub CheckAdd(ByRef WrkLst As List(Of Point2d), ByVal ChkPnt As Point2d)
        SupExtPoint2d.CheckAdd(WrkLst, ChkPnt)
    End Sub
    ''' <summary>
    ''' SampleAll in SecSampleObjects calls SupExtPoint3d.CheckAdd directly by module name; this
    ''' overload reaches the same method without the name, passing the list ByRef.
    ''' </summary>
    Public Sub CheckAdd(ByRef WrkLst As List(Of Point3d), ByVal ChkPnt As Point3d)
        SupExtPoint3d.CheckAdd(WrkLst, ChkPnt)
    End Sub
    Public Sub CheckAdd(ByVal StrLst As List(Of String), ByVal TxtStr As String)
        SupExtStrings.CheckAdd(StrLst, TxtStr)
    End Sub
    Public Sub CheckAdd(ByVal DblLst As List(Of Double), ByVal DblVal As Double)
        SupGenDouble.CheckAdd(DblLst, DblVal)
    End Sub
    ''' <summary>
    ''' A ComboBox argument binds here, so CheckAdd on a control goes to SupGenForms rather than to
    ''' the string-list overload above.
    ''' </summary>
    Public Sub CheckAdd(CmbBox As ComboBox, ItmStr As String)
        SupGenForms.CheckAdd(CmbBox, ItmStr)
    End Sub
    Public Sub CheckAdd(ByVal SegLst As List(Of Segment), ByVal NewSeg As Segment)
        SegmentList.CheckAdd(SegLst, NewSeg)
    End Sub
#End Region

#Region "Clockwise"
    ''' <summary>
    ''' The arc and point-list forms return a Boolean, while the Polyline form below is a Sub, so
    ''' calling Clockwise on a polyline gives back no value.
    ''' </summary>
    Public Function Clockwise(ByVal CirArc As CircularArc3d) As Boolean
        Return SupExtCircularArc.Clockwise(CirArc)
    End Function
    Public Function Clockwise(ByVal ChkPts As IEnumerable(Of Point3d)) As Boolean
        Return SupExtPoint3d.Clockwise(ChkPts)
    End Function
    ''' <summary>
    ''' Returns nothing, so any effect of this call can show only in the polyline object passed in.
    ''' </summary>
    Public Sub Clockwise(ByVal WrkPln As Polyline)
        SupExtPolyline.Clockwise(WrkPln)
    End Sub
#End Region

#Region "Contains"
    ''' <summary>
    ''' Unlike the other two Contains overloads, this one returns a List(Of Point3d) rather than a
    ''' Boolean, whatever SupExtPoint3d.Contains builds from the two lists.
    ''' </summary>
    Public Function Contains(ByVal PntLst As List(Of Point3d), ByVal ChkLst As List(Of Point3d)) As List(Of Point3d)
        Return SupExtPoint3d.Contains(PntLst, ChkLst)
    End Function
    Public Function Contains(ByVal StrLst As List(Of String), ByVal TxtStr As String, ByVal IgnCas As Boolean) As Boolean
        Return SupExtStrings.Contains(StrLst, TxtStr, IgnCas)
    End Function
    Public Function Contains(ByVal SegLst As List(Of Segment), ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Boolean
        Return SegmentList.Contains(SegLst, PntOne, PntTwo)
    End Function
#End Region

#Region "Encloses"
    ''' <summary>
    ''' Encloses resolves on its argument types: two curves, extents with a point, a point list with
    ''' one point, or a point list with another list.
    ''' </summary>
    Public Function Encloses(ByVal OutCrv As Curve, ByVal InnCrv As Curve) As Boolean
        Return SupExtCurve.Encloses(OutCrv, InnCrv)
    End Function
    ''' <summary>
    ''' UseFlt defaults to False here, and that value is passed explicitly to
    ''' SupExtExtents3d.Encloses when the caller leaves it out.
    ''' </summary>
    Public Function Encloses(ByVal ChkExt As Extents3d, ByVal ChkPnt As Point3d, Optional ByVal UseFlt As Boolean = False) As Boolean
        Return SupExtExtents3d.Encloses(ChkExt, ChkPnt, UseFlt)
    End Function
    Public Function Encloses(ByVal PlyLst As List(Of Point3d), ByVal ChkPnt As Point3d) As Boolean
        Return SupExtPoint3d.Encloses(PlyLst, ChkPnt)
    End Function
    Public Function Encloses(ByVal PlyLst As List(Of Point3d), ByVal ChkLst As List(Of Point3d)) As Boolean
        Return SupExtPoint3d.Encloses(PlyLst, ChkLst)
    End Function
#End Region

#Region "Extents"
    Public Function Extents(ByVal BlkRec As BlockTableRecord) As Extents3d
        Return SupExtBlockRec.Extents(BlkRec)
    End Function
    ''' <summary>
    ''' Taking the Editor lets a caller write Extents(SupExtEditor.ActEdt), in the same way the
    ''' forms pass ActEdt to other SupExtEditor calls.
    ''' </summary>
    Public Function Extents(ActEdt As Editor) As Extents3d
        Return SupExtEditor.Extents(ActEdt)
    End Function
    Public Function Extents(ByVal EntLst As List(Of Entity)) As Extents3d
        Return SupExtEntity.Extents(EntLst)
    End Function
    ''' <summary>
    ''' Declared for IEnumerable(Of Point3d), so a list, an array or any other sequence of points
    ''' binds here.
    ''' </summary>
    Public Function Extents(ByVal PntLst As IEnumerable(Of Point3d)) As Extents3d
        Return SupExtPoint3d.Extents(PntLst)
    End Function
#End Region

#Region "FieldUpdate"
    ''' <summary>
    ''' The attribute form also takes the block's ObjectId and passes both on, while the entity form
    ''' below needs only the entity.
    ''' </summary>
    Public Sub FieldUpdate(ByVal AttRef As AttributeReference, ByVal BlkOid As ObjectId)
        SupExtAttributeRef.FieldUpdate(AttRef, BlkOid)
    End Sub
    Public Sub FieldUpdate(ByVal WrkEnt As Entity)
        SupExtText.FieldUpdate(WrkEnt)
    End Sub
#End Region

#Region "Flatten"
    ''' <summary>
    ''' Flatten is a Sub, so its effect must show in the face or list passed in, whereas Flattened
    ''' below returns a new value instead.
    ''' </summary>
    Public Sub Flatten(ByVal WrkFac As Face, ByVal NewElv As Double)
        SupExtFace.Flatten(WrkFac, NewElv)
    End Sub
    Public Sub Flatten(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double)
        SupExtPoint3d.Flatten(PntLst, NewElv)
    End Sub
#End Region

#Region "Flattened"
    ''' <summary>
    ''' The three Flattened overloads return the same kind they take: a curve gives a Curve, a point
    ''' a Point3d, and a list a List(Of Point3d).
    ''' </summary>
    Public Function Flattened(ByVal WrkCrv As Curve) As Curve
        Return SupExtCurve.Flattened(WrkCrv)
    End Function
    Public Function Flattened(ByVal CnvPnt As Point3d, ByVal NewElv As Double) As Point3d
        Return SupExtPoint3d.Flattened(CnvPnt, NewElv)
    End Function
    Public Function Flattened(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double) As List(Of Point3d)
        Return SupExtPoint3d.Flattened(PntLst, NewElv)
    End Function
#End Region

#Region "GetData"
    Public Function GetData(ByVal FigEnt As Entity) As List(Of Vertex3d)
        Return SupExtFigures.GetData(FigEnt)
    End Function
    ''' <summary>
    ''' VtxLst and BlgLst are ByRef outputs passed straight through, so the caller supplies
    ''' variables for SupExtPolyline.GetData to fill rather than getting a return value.
    ''' </summary>
    Public Sub GetData(ByVal WrkPln As Polyline, ByRef VtxLst As List(Of Point3d), ByRef BlgLst As List(Of Double))
        SupExtPolyline.GetData(WrkPln, VtxLst, BlgLst)
    End Sub
    ''' <summary>
    ''' An ObjectId argument binds here and yields MarkerData, whereas an Entity binds the
    ''' vertex-list form above.
    ''' </summary>
    Public Function GetData(ByVal MrkOid As ObjectId) As MarkerData
        Return GeoMarker.GetData(MrkOid)
    End Function
#End Region

#Region "GetProperties"
    ''' <summary>
    ''' The two overloads return dictionaries with different value types, so the dictionary type a
    ''' caller receives depends on passing a BlockReference or an Entity.
    ''' </summary>
    Public Function GetProperties(ByVal BlkRef As BlockReference) As Dictionary(Of String, String)
        Return SupExtBlockRef.GetProperties(BlkRef)
    End Function
    Public Function GetProperties(ByVal FigEnt As Entity) As Dictionary(Of String, Object)
        Return SupExtFigures.GetProperties(FigEnt)
    End Function
#End Region

#Region "IndexOf"
    ''' <summary>
    ''' TolDis is passed on as given, and this polyline form is the only IndexOf that takes a
    ''' tolerance.
    ''' </summary>
    Public Function IndexOf(ByVal WrkPln As Polyline, ByVal ChkPnt As Point3d, ByVal TolDis As Double) As Integer
        Return SupExtPolyline.IndexOf(WrkPln, ChkPnt, TolDis)
    End Function
    ''' <summary>
    ''' The point searched for is a Point2d, although the list holds Point3d values.
    ''' </summary>
    Public Function IndexOf(ByVal PntLst As List(Of Point3d), ByVal ChkPnt As Point2d) As Integer
        Return SupExtPoint3d.IndexOf(PntLst, ChkPnt)
    End Function
    ''' <summary>
    ''' Three overloads search a SurveyPoint list by name, by ObjectId or by location, chosen by the
    ''' type of the second argument.
    ''' </summary>
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntNam As String) As Integer
        Return PointList.IndexOf(PntLst, PntNam)
    End Function
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntOid As ObjectId) As Integer
        Return PointList.IndexOf(PntLst, PntOid)
    End Function
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntLoc As Point3d) As Integer
        Return PointList.IndexOf(PntLst, PntLoc)
    End Function
#End Region

#Region "Initialize"
    Public Sub Initialize(ByVal WrkTbl As Table, ByVal TblTit As String, ByVal ColLst As List(Of TableColumn))
        SupExtTable.Initialize(WrkTbl, TblTit, ColLst)
    End Sub
    ''' <summary>
    ''' Extents3d is a structure, so it is taken ByRef here; a change made by
    ''' SupExtExtents3d.Initialize reaches the caller's variable only if that method also takes it
    ''' ByRef.
    ''' </summary>
    Public Sub Initialize(ByRef CurExt As Extents3d)
        SupExtExtents3d.Initialize(CurExt)
    End Sub
#End Region

#Region "IsClosed"
    ''' <summary>
    ''' The argument type selects the closed check for an entity, a Point3d list, or a Vertex3d
    ''' list.
    ''' </summary>
    Public Function IsClosed(ByVal WrkEnt As Entity) As Boolean
        Return SupExtEntity.IsClosed(WrkEnt)
    End Function
    Public Function IsClosed(ByVal ChkLst As List(Of Point3d)) As Boolean
        Return SupExtPoint3d.IsClosed(ChkLst)
    End Function
    Public Function IsClosed(ByVal VtxLst As List(Of Vertex3d)) As Boolean
        Return Vertex3dList.IsClosed(VtxLst)
    End Function
#End Region

#Region "IsValid"
    Public Function IsValid(ByVal ChkExt As Extents3d) As Boolean
        Return SupExtExtents3d.IsValid(ChkExt)
    End Function
    Public Function IsValid(ByVal WrkPnt As Point2d) As Boolean
        Return SupExtPoint2d.IsValid(WrkPnt)
    End Function
    Public Function IsValid(ByVal WrkPnt As Point3d) As Boolean
        Return SupExtPoint3d.IsValid(WrkPnt)
    End Function
    ''' <summary>
    ''' Both forms call SupExtStrings.IsValid on the alignment, series and surface names by module
    ''' name before sampling; this overload reaches the same method without the prefix.
    ''' </summary>
    Public Function IsValid(ByVal TxtStr As String) As Boolean
        Return SupExtStrings.IsValid(TxtStr)
    End Function
#End Region

#Region "Length"
    ''' <summary>
    ''' Use3D defaults to False and is always passed on to SupExtPoint3d.Length, so the shown code
    ''' cannot leave the flag unset there.
    ''' </summary>
    Public Function Length(ByVal PntLst As List(Of Point3d), Optional ByVal Use3D As Boolean = False) As Double
        Return SupExtPoint3d.Length(PntLst, Use3D)
    End Function
    Public Function Length(ByVal VtxLst As List(Of Vertex3d)) As Double
        Return Vertex3dList.Length(VtxLst)
    End Function
#End Region

#Region "PurgeDups"
    ''' <summary>
    ''' The list is taken ByRef, and KepOrd defaults to False; both are handed to
    ''' SupExtPoint2d.PurgeDups as given.
    ''' </summary>
    Public Sub PurgeDups(ByRef ChkPts As List(Of Point2d), Optional ByVal KepOrd As Boolean = False)
        SupExtPoint2d.PurgeDups(ChkPts, KepOrd)
    End Sub
    Public Sub PurgeDups(ByRef ChkPts As List(Of Point3d), Optional ByVal KepOrd As Boolean = False)
        SupExtPoint3d.PurgeDups(ChkPts, KepOrd)
    End Sub
#End Region

#Region "RemoveInline"
    Public Sub RemoveInline(ByVal WrkPln As Polyline)
        SupExtPolyline.RemoveInline(WrkPln)
    End Sub
    ''' <summary>
    ''' The list form returns a new List(Of Point3d), while the polyline form above is a Sub that
    ''' returns nothing.
    ''' </summary>
    Public Function RemoveInline(ByVal PntLst As List(Of Point3d), ByVal RemLst As List(Of Point3d)) As List(Of Point3d)
        Return SupExtPoint3d.RemoveInline(PntLst, RemLst)
    End Function
#End Region

#Region "Reverse"
    Public Sub Reverse(ByVal WrkFac As Face)
        SupExtFace.Reverse(WrkFac)
    End Sub
    Public Sub Reverse(ByVal WrkPln As Polyline)
        SupExtPolyline.Reverse(WrkPln)
    End Sub
#End Region

#Region "SetElevation"
    ''' <summary>
    ''' The list form and the entity form each pass the single elevation value NewElv on to their
    ''' own module.
    ''' </summary>
    Public Sub SetElevation(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double)
        SupExtPoint3d.SetElevation(PntLst, NewElv)
    End Sub
    Public Sub SetElevation(ByVal WrkEnt As Entity, ByVal NewElv As Double)
        SupExtEntity.SetElevation(WrkEnt, NewElv)
    End Sub
#End Region

#Region "To2D"
    ''' <summary>
    ''' A Point3dCollection gives back a Point2dCollection, and a single Point3d gives back a
    ''' Point2d.
    ''' </summary>
    Public Function To2D(ByVal ChkCol As Point3dCollection) As Point2dCollection
        Return SupExtPntCollection.To2D(ChkCol)
    End Function
    Public Function To2D(ByVal CnvPnt As Point3d) As Point2d
        Return SupExtPoint3d.To2D(CnvPnt)
    End Function
#End Region

#Region "ToCollection"
    ''' <summary>
    ''' The element type picks the collection type returned: ObjectIdCollection, Point3dCollection
    ''' or Point2dCollection.
    ''' </summary>
    Public Function ToCollection(OidLst As List(Of ObjectId)) As ObjectIdCollection
        Return SupExtObjectId.ToCollection(OidLst)
    End Function
    Public Function ToCollection(ByVal ChkLst As List(Of Point3d)) As Point3dCollection
        Return SupExtPntCollection.ToCollection(ChkLst)
    End Function
    Public Function ToCollection(ByVal ChkLst As List(Of Point2d)) As Point2dCollection
        Return SupExtPoint2d.ToCollection(ChkLst)
    End Function
#End Region

#Region "ToDouble"
    Public Function ToDouble(ByVal PrpItm As Imaging.PropertyItem, ByVal BytOff As Integer) As Double
        Return SupExtImage.ToDouble(PrpItm, BytOff)
    End Function
    Public Function ToDouble(ByVal TxtStr As String) As Double
        Return SupExtStrings.ToDouble(TxtStr)
    End Function
    Public Function ToDouble(ByVal IntVal As Integer) As Double
        Return SupExtStrings.ToDouble(IntVal)
    End Function
    Public Function ToDouble(ByVal SngVal As Single) As Double
        Return SupExtStrings.ToDouble(SngVal)
    End Function
    Public Function ToDouble(ByVal DblVal As Double) As Double
        Return SupExtStrings.ToDouble(DblVal)
    End Function
#End Region

#Region "ToInteger"
    Public Function ToInteger(ByVal DblVal As Double) As Integer
        Return SupGenDouble.ToInteger(DblVal)
    End Function
    Public Function ToInteger(ByVal TxtStr As String) As Integer
        Return SupExtStrings.ToInteger(TxtStr)
    End Function
    ''' <summary>
    ''' A Boolean argument binds here by exact type instead of converting, and
    ''' SupExtStrings.ToInteger handles it.
    ''' </summary>
    Public Function ToInteger(ByVal BlnVal As Boolean) As Integer
        Return SupExtStrings.ToInteger(BlnVal)
    End Function
#End Region

#Region "ToList"
    ''' <summary>
    ''' K and V are inferred from the dictionary argument, so ToList(SomeDic) needs no type
    ''' arguments, and it returns a List(Of V).
    ''' </summary>
    Public Function ToList(Of K, V)(WrkDic As Dictionary(Of K, V)) As List(Of V)
        Return SupExtDictionary.ToList(Of K, V)(WrkDic)
    End Function
    Public Function ToList(CurOid As ObjectId) As List(Of ObjectId)
        Return SupExtObjectId.ToList(CurOid)
    End Function
    Public Function ToList(ByVal ChkCol As Point2dCollection) As List(Of Point2d)
        Return SupExtPntCollection.ToList(ChkCol)
    End Function
#End Region

#Region "ToPolyline"
    ''' <summary>
    ''' ToPolyline turns an ObjectId list, a Point3d list or a Segment list into a Polyline, each
    ''' through its own module.
    ''' </summary>
    Public Function ToPolyline(OidLst As List(Of ObjectId)) As Polyline
        Return SupExtObjectId.ToPolyline(OidLst)
    End Function
    Public Function ToPolyline(ByVal PntLst As List(Of Point3d)) As Polyline
        Return SupExtPoint3d.ToPolyline(PntLst)
    End Function
    Public Function ToPolyline(ByVal SegLst As List(Of Segment)) As Polyline
        Return SegmentList.ToPolyline(SegLst)
    End Function
#End Region

#Region "ToStringXY"
    Public Function ToStringXY(ByVal CnvPnt As Point2d, Optional ByVal FmtStr As String = "") As String
        Return SupExtPoint2d.ToStringXY(CnvPnt, FmtStr)
    End Function
    ''' <summary>
    ''' FmtStr is optional in both forms and is passed on unchanged as given.
    ''' </summary>
    Public Function ToStringXY(ByVal CnvPnt As Point3d, Optional ByVal FmtStr As String = "") As String
        Return SupExtPoint3d.ToStringXY(CnvPnt, FmtStr)
    End Function
#End Region

#Region "UniquePoints"
    Public Function UniquePoints(ByVal WrkFac As Face) As List(Of Point3d)
        Return SupExtFace.UniquePoints(WrkFac)
    End Function
    ''' <summary>
    ''' A Solid argument is forwarded to SupExtSolid2d, while a Face argument goes to SupExtFace.
    ''' </summary>
    Public Function UniquePoints(ByVal WrkSld As Solid) As List(Of Point3d)
        Return SupExtSolid2d.UniquePoints(WrkSld)
    End Function
#End Region

End Module
