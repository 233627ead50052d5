Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Entities (points, elevation, text, extended data)
''' </summary>
Public Module SupExtEntity

    ''' <summary>Separator of key and value in the "key¦value" strings of extended data.</summary>
    Private Const XdtSep As Char = "¦"c

#Region "Geometry"

    ''' <summary>
    ''' Points of an entity
    ''' </summary>
    ''' <param name="WrkEnt">Entity</param>
    ''' <param name="IntDis">Interval: above zero the curve is walked at this spacing (its
    ''' vertices kept); zero or less gives the vertices. Arcs and circles without an interval give
    ''' 36 points a turn. Closed curves do not repeat their first point.</param>
    ''' <returns>Empty for an entity without points</returns>
    <Extension()>
    Public Function Points(ByVal WrkEnt As Entity, ByVal IntDis As Double) As List(Of Point3d)
        Dim PntLst As List(Of Point3d) = VertexPoints(WrkEnt)
        Dim WrkCrv As Curve = TryCast(WrkEnt, Curve)
        If IntDis <= 0 OrElse WrkCrv Is Nothing OrElse PntLst.Count = 0 Then Return PntLst
        ' Stations every interval, plus the vertices so that corners are kept.
        Dim CrvLen As Double = WrkCrv.GetDistanceAtParameter(WrkCrv.EndParam)
        Dim StaLst As New List(Of Double)
        Dim CurSta As Double = 0.0
        Do While CurSta < CrvLen
            StaLst.Add(CurSta)
            CurSta += IntDis
        Loop
        StaLst.Add(CrvLen)
        If Not (TypeOf WrkEnt Is Arc OrElse TypeOf WrkEnt Is Circle) Then
            For Each VtxPnt As Point3d In PntLst
                StaLst.Add(WrkCrv.GetDistAtPoint(WrkCrv.GetClosestPointTo(VtxPnt, False)))
            Next
        End If
        StaLst.Sort()
        Dim RetLst As New List(Of Point3d)
        Dim PrvSta As Double = Double.MinValue
        For Each StaVal As Double In StaLst
            If StaVal - PrvSta < 0.000001 Then Continue For
            RetLst.Add(WrkCrv.GetPointAtDist(Math.Min(StaVal, CrvLen)))
            PrvSta = StaVal
        Next
        If WrkCrv.Closed AndAlso RetLst.Count > 1 AndAlso RetLst(RetLst.Count - 1).DistanceTo(RetLst(0)) < 0.000001 Then RetLst.RemoveAt(RetLst.Count - 1)
        Return RetLst
    End Function

    ''' <summary>The defining points of an entity, by its type.</summary>
    Private Function VertexPoints(ByVal WrkEnt As Entity) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Select Case True
            Case TypeOf WrkEnt Is Polyline
                Dim WrkPln As Polyline = WrkEnt
                For VtxIdx As Integer = 0 To WrkPln.NumberOfVertices - 1
                    PntLst.Add(WrkPln.GetPoint3dAt(VtxIdx))
                Next
            Case TypeOf WrkEnt Is Polyline3d, TypeOf WrkEnt Is Leader, TypeOf WrkEnt Is Spline
                ' Vertex k sits at parameter k.
                Dim WrkCrv As Curve = WrkEnt
                Dim LstIdx As Integer = CInt(Math.Round(WrkCrv.EndParam)) - If(WrkCrv.Closed, 1, 0)
                For VtxIdx As Integer = 0 To LstIdx
                    PntLst.Add(WrkCrv.GetPointAtParameter(VtxIdx))
                Next
            Case TypeOf WrkEnt Is Line
                PntLst.Add(CType(WrkEnt, Line).StartPoint)
                PntLst.Add(CType(WrkEnt, Line).EndPoint)
            Case TypeOf WrkEnt Is Arc, TypeOf WrkEnt Is Circle
                Dim WrkCrv As Curve = WrkEnt
                Dim SwpAng As Double = WrkCrv.EndParam - WrkCrv.StartParam
                Dim PceCnt As Integer = Math.Max(1, CInt(Math.Ceiling(SwpAng / (Math.PI / 18.0))))
                Dim LstIdx As Integer = If(TypeOf WrkEnt Is Circle, PceCnt - 1, PceCnt)
                For PceIdx As Integer = 0 To LstIdx
                    PntLst.Add(WrkCrv.GetPointAtParameter(WrkCrv.StartParam + SwpAng * PceIdx / PceCnt))
                Next
            Case TypeOf WrkEnt Is Curve
                PntLst.Add(CType(WrkEnt, Curve).StartPoint)
                PntLst.Add(CType(WrkEnt, Curve).EndPoint)
            Case TypeOf WrkEnt Is DBPoint
                PntLst.Add(CType(WrkEnt, DBPoint).Position)
            Case TypeOf WrkEnt Is BlockReference
                PntLst.Add(CType(WrkEnt, BlockReference).Position)
            Case TypeOf WrkEnt Is DBText
                Dim WrkTxt As DBText = WrkEnt
                PntLst.Add(If(WrkTxt.IsDefaultAlignment, WrkTxt.Position, WrkTxt.AlignmentPoint))
            Case TypeOf WrkEnt Is MText
                PntLst.Add(CType(WrkEnt, MText).Location)
            Case TypeOf WrkEnt Is Face
                PntLst.AddRange(SupExtFace.UniquePoints(CType(WrkEnt, Face)))
            Case TypeOf WrkEnt Is Solid
                PntLst.AddRange(SupExtSolid2d.UniquePoints(CType(WrkEnt, Solid)))
            Case TypeOf WrkEnt Is Mline
                Dim WrkMln As Mline = WrkEnt
                For VtxIdx As Integer = 0 To WrkMln.NumberOfVertices - 1
                    PntLst.Add(WrkMln.VertexAt(VtxIdx))
                Next
            Case TypeOf WrkEnt Is RasterImage
                PntLst.AddRange(SupExtRasterRef.Corners(CType(WrkEnt, RasterImage)))
            Case TypeOf WrkEnt Is Region
                Using RegCol As DBObjectCollection = SupExtRegion.ToPolylines(CType(WrkEnt, Region))
                    For Each RegPln As Polyline In RegCol
                        PntLst.AddRange(VertexPoints(RegPln))
                    Next
                End Using
        End Select
        Return PntLst
    End Function

    ''' <summary>
    ''' Closed: a closed curve (or one ending where it starts), a face, solid or region
    ''' </summary>
    <Extension()>
    Public Function IsClosed(ByVal WrkEnt As Entity) As Boolean
        If TypeOf WrkEnt Is Curve Then
            Dim WrkCrv As Curve = WrkEnt
            If WrkCrv.Closed Then Return True
            If TypeOf WrkEnt Is Line Then Return False
            Return WrkCrv.GetDistanceAtParameter(WrkCrv.EndParam) > 0 AndAlso WrkCrv.StartPoint.DistanceTo(WrkCrv.EndPoint) < 0.00000001
        End If
        Return TypeOf WrkEnt Is Face OrElse TypeOf WrkEnt Is Solid OrElse TypeOf WrkEnt Is Region
    End Function

    ''' <summary>
    ''' Extents of a set of entities (those without extents are left out)
    ''' </summary>
    <Extension()>
    Public Function Extents(ByVal EntLst As List(Of Entity)) As Extents3d
        Dim RetExt As Extents3d? = Nothing
        For Each WrkEnt As Entity In EntLst
            Dim EntExt As Extents3d
            Try
                EntExt = WrkEnt.GeometricExtents
            Catch ex As System.Exception
                Continue For
            End Try
            If RetExt.HasValue Then
                Dim TmpExt As Extents3d = RetExt.Value
                TmpExt.AddExtents(EntExt)
                RetExt = TmpExt
            Else
                RetExt = EntExt
            End If
        Next
        Return If(RetExt.HasValue, RetExt.Value, New Extents3d())
    End Function

#End Region

#Region "Elevation"

    ''' <summary>
    ''' Elevation of an entity: its Z (a polyline's elevation, a 3D polyline's first vertex)
    ''' </summary>
    Public Function GetElevation(ByVal WrkEnt As Entity) As Double
        Select Case True
            Case TypeOf WrkEnt Is Polyline : Return CType(WrkEnt, Polyline).Elevation
            Case TypeOf WrkEnt Is Arc : Return CType(WrkEnt, Arc).Center.Z
            Case TypeOf WrkEnt Is Circle : Return CType(WrkEnt, Circle).Center.Z
            Case TypeOf WrkEnt Is Curve : Return CType(WrkEnt, Curve).StartPoint.Z
            Case TypeOf WrkEnt Is DBPoint : Return CType(WrkEnt, DBPoint).Position.Z
            Case TypeOf WrkEnt Is BlockReference : Return CType(WrkEnt, BlockReference).Position.Z
            Case TypeOf WrkEnt Is DBText : Return CType(WrkEnt, DBText).Position.Z
            Case TypeOf WrkEnt Is MText : Return CType(WrkEnt, MText).Location.Z
        End Select
        Dim PntLst As List(Of Point3d) = VertexPoints(WrkEnt)
        If PntLst.Count > 0 Then Return PntLst(0).Z
        Return 0.0
    End Function

    ''' <summary>
    ''' Sets the elevation of an entity: every point of it moves to this Z
    ''' </summary>
    <Extension()>
    Public Sub SetElevation(ByVal WrkEnt As Entity, ByVal NewElv As Double)
        Dim AtZ = Function(SrcPnt As Point3d) New Point3d(SrcPnt.X, SrcPnt.Y, NewElv)
        Select Case True
            Case TypeOf WrkEnt Is Polyline
                CType(WrkEnt, Polyline).Elevation = NewElv
            Case TypeOf WrkEnt Is Polyline3d
                Dim WrkPly As Polyline3d = WrkEnt
                Dim VtxCnt As Integer = 0
                For Each VtxOid As ObjectId In WrkPly
                    Dim WrkVtx As PolylineVertex3d = VtxOid.GetObject(OpenMode.ForWrite)
                    WrkVtx.Position = AtZ(WrkVtx.Position)
                    VtxCnt += 1
                Next
                ' A 3D polyline not yet in a drawing is moved as a whole.
                If VtxCnt = 0 Then WrkPly.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, NewElv - WrkPly.StartPoint.Z)))
            Case TypeOf WrkEnt Is Line
                Dim WrkLin As Line = WrkEnt
                WrkLin.StartPoint = AtZ(WrkLin.StartPoint)
                WrkLin.EndPoint = AtZ(WrkLin.EndPoint)
            Case TypeOf WrkEnt Is Arc
                CType(WrkEnt, Arc).Center = AtZ(CType(WrkEnt, Arc).Center)
            Case TypeOf WrkEnt Is Circle
                CType(WrkEnt, Circle).Center = AtZ(CType(WrkEnt, Circle).Center)
            Case TypeOf WrkEnt Is DBPoint
                CType(WrkEnt, DBPoint).Position = AtZ(CType(WrkEnt, DBPoint).Position)
            Case TypeOf WrkEnt Is BlockReference
                Dim WrkBlk As BlockReference = WrkEnt
                Dim DltVec As New Vector3d(0, 0, NewElv - WrkBlk.Position.Z)
                WrkBlk.TransformBy(Matrix3d.Displacement(DltVec))
            Case TypeOf WrkEnt Is DBText
                Dim WrkTxt As DBText = WrkEnt
                WrkTxt.Position = AtZ(WrkTxt.Position)
                WrkTxt.AlignmentPoint = AtZ(WrkTxt.AlignmentPoint)
            Case TypeOf WrkEnt Is MText
                CType(WrkEnt, MText).Location = AtZ(CType(WrkEnt, MText).Location)
            Case TypeOf WrkEnt Is Face
                SupExtFace.Flatten(CType(WrkEnt, Face), NewElv)
            Case Else
                ' Other entities are moved by the difference to their first point.
                Dim PntLst As List(Of Point3d) = VertexPoints(WrkEnt)
                If PntLst.Count > 0 Then WrkEnt.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, NewElv - PntLst(0).Z)))
        End Select
    End Sub

#End Region

#Region "Text"

    ''' <summary>
    ''' Has text: text, mtext, attributes, and leaders carrying mtext
    ''' </summary>
    <Extension()>
    Public Function HasText(ByVal WrkEnt As Entity) As Boolean
        If TypeOf WrkEnt Is DBText OrElse TypeOf WrkEnt Is MText Then Return True
        If TypeOf WrkEnt Is MLeader Then Return CType(WrkEnt, MLeader).MText IsNot Nothing
        If TypeOf WrkEnt Is Leader Then Return Not CType(WrkEnt, Leader).Annotation.IsNull
        Return False
    End Function

    ''' <summary>
    ''' Text of an entity
    ''' </summary>
    ''' <param name="WrkEnt">Text, mtext, attribute, leader or multileader</param>
    ''' <param name="RawFmt">True keeps the mtext format codes; False gives the plain text</param>
    ''' <returns>Empty when the entity carries no text</returns>
    <Extension()>
    Public Function GetText(ByVal WrkEnt As Entity, ByVal RawFmt As Boolean) As String
        Select Case True
            Case TypeOf WrkEnt Is DBText
                Return CType(WrkEnt, DBText).TextString
            Case TypeOf WrkEnt Is MText
                Dim WrkMtx As MText = WrkEnt
                Return If(RawFmt, WrkMtx.Contents, WrkMtx.Text)
            Case TypeOf WrkEnt Is MLeader
                Dim WrkMtx As MText = CType(WrkEnt, MLeader).MText
                If WrkMtx Is Nothing Then Return ""
                Return If(RawFmt, WrkMtx.Contents, WrkMtx.Text)
            Case TypeOf WrkEnt Is Leader
                Dim AnoOid As ObjectId = CType(WrkEnt, Leader).Annotation
                If AnoOid.IsNull OrElse AnoOid.IsErased Then Return ""
                Dim AnoEnt As Entity = TryCast(AnoOid.GetObject(OpenMode.ForRead), Entity)
                If AnoEnt Is Nothing OrElse TypeOf AnoEnt Is Leader Then Return ""
                Return GetText(AnoEnt, RawFmt)
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Updates the entity on screen; a block reference also has the fields of its attributes
    ''' evaluated again
    ''' </summary>
    <Extension()>
    Public Sub Update(ByVal WrkEnt As Entity)
        If TypeOf WrkEnt Is BlockReference Then
            For Each AtrOid As ObjectId In CType(WrkEnt, BlockReference).AttributeCollection
                Dim AtrRef As AttributeReference = AtrOid.GetObject(OpenMode.ForWrite)
                If AtrRef.HasFields Then SupExtText.FieldUpdate(AtrRef)
                AtrRef.RecordGraphicsModified(True)
            Next
        ElseIf WrkEnt.HasFields Then
            SupExtText.FieldUpdate(WrkEnt)
        End If
        WrkEnt.RecordGraphicsModified(True)
        WrkEnt.Draw()
    End Sub

#End Region

#Region "Extended Data"

    ''' <summary>Registers an application name in the entity's drawing.</summary>
    Private Sub RegApp(ByVal WrkDbs As Database, ByVal AppNam As String)
        If WrkDbs Is Nothing Then Exit Sub
        Dim AppTbl As RegAppTable = WrkDbs.RegAppTableId.GetObject(OpenMode.ForRead)
        If Not AppTbl.Has(AppNam) Then
            AppTbl.UpgradeOpen()
            Dim AppRec As New RegAppTableRecord With {.Name = AppNam}
            AppTbl.Add(AppRec)
            Dim ActTrn As Transaction = WrkDbs.TransactionManager.TopTransaction
            If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(AppRec, True)
        End If
    End Sub

    ''' <summary>
    ''' Names of the applications holding extended data on the entity
    ''' </summary>
    Public Function XdataNames(ByVal WrkEnt As Entity) As List(Of String)
        Dim RetLst As New List(Of String)
        Dim XdtBuf As ResultBuffer = WrkEnt.XData
        If XdtBuf Is Nothing Then Return RetLst
        For Each TypVal As TypedValue In XdtBuf
            If TypVal.TypeCode = DxfCode.ExtendedDataRegAppName Then RetLst.Add(CStr(TypVal.Value))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Removes one application's extended data from the entity
    ''' </summary>
    Public Sub XdataDelete(ByVal WrkEnt As Entity, ByVal AppNam As String)
        If Not XdataNames(WrkEnt).Contains(AppNam, StringComparer.OrdinalIgnoreCase) Then Exit Sub
        ' A buffer holding only the name removes that application's data.
        WrkEnt.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, AppNam))
    End Sub

    ''' <summary>
    ''' Reads one application's extended data
    ''' </summary>
    ''' <param name="XdtTyp">Type codes, the application name (1001) first</param>
    ''' <param name="XdtVal">Values, the application name first</param>
    ''' <returns>False when the entity holds no data of the application</returns>
    Public Function XdataGet(ByVal WrkEnt As Entity, ByVal AppNam As String, ByRef XdtTyp() As Short, ByRef XdtVal() As Object) As Boolean
        Dim XdtBuf As ResultBuffer = WrkEnt.GetXDataForApplication(AppNam)
        If XdtBuf Is Nothing Then Return False
        Dim TypAry() As TypedValue = XdtBuf.AsArray()
        XdtTyp = TypAry.Select(Function(t) t.TypeCode).ToArray()
        XdtVal = TypAry.Select(Function(t) t.Value).ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Writes extended data from type codes and values; the first pair names the application
    ''' </summary>
    Public Sub XdataSet(ByVal WrkEnt As Entity, ByVal XdtTyp() As Short, ByVal XdtVal() As Object)
        XdataSet(WrkEnt, XdtTyp.Select(Function(t) CInt(t)).ToArray(), XdtVal)
    End Sub

    ''' <summary>
    ''' Writes extended data from type codes and values; the first pair names the application
    ''' </summary>
    Public Sub XdataSet(ByVal WrkEnt As Entity, ByVal XdtTyp() As Integer, ByVal XdtVal() As Object)
        Dim XdtBuf As New ResultBuffer()
        For XdtIdx As Integer = 0 To Math.Min(XdtTyp.Length, XdtVal.Length) - 1
            If XdtTyp(XdtIdx) = DxfCode.ExtendedDataRegAppName Then RegApp(WrkEnt.Database, CStr(XdtVal(XdtIdx)))
            XdtBuf.Add(New TypedValue(XdtTyp(XdtIdx), XdtVal(XdtIdx)))
        Next
        WrkEnt.XData = XdtBuf
    End Sub

    ''' <summary>
    ''' Extended data of an application as keys and values (each stored as "key¦value"; a key is found in any case, as the parking report reads "STYLE" of "Style")
    ''' </summary>
    ''' <returns>Empty when the entity holds no data of the application</returns>
    <Extension()>
    Public Function GetExtended(ByVal WrkEnt As Entity, ByVal AppNam As String) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim XdtBuf As ResultBuffer = WrkEnt.GetXDataForApplication(AppNam)
        If XdtBuf Is Nothing Then Return RetDic
        For Each TypVal As TypedValue In XdtBuf
            If TypVal.TypeCode <> DxfCode.ExtendedDataAsciiString Then Continue For
            Dim XdtStr As String = CStr(TypVal.Value)
            Dim SepIdx As Integer = XdtStr.IndexOf(XdtSep)
            If SepIdx < 0 Then Continue For
            ' A repeated key keeps its last value.
            RetDic(XdtStr.Substring(0, SepIdx)) = XdtStr.Substring(SepIdx + 1)
        Next
        Return RetDic
    End Function

    ''' <summary>
    ''' Replaces an application's extended data by keys and values (each stored as "key¦value")
    ''' </summary>
    ''' <returns>False when the data could not be written (more than the 16 KB an entity holds)</returns>
    <Extension()>
    Public Function SetExtended(ByVal WrkEnt As Entity, ByVal XdtDic As Dictionary(Of String, String), ByVal AppNam As String) As Boolean
        Try
            Dim XdtBuf As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, AppNam))
            Dim BytCnt As Integer = AppNam.Length
            For Each XdtPar As KeyValuePair(Of String, String) In XdtDic
                Dim XdtStr As String = XdtPar.Key & XdtSep & If(XdtPar.Value, "")
                ' A single xdata string holds at most 255 characters.
                If XdtStr.Length > 255 Then XdtStr = XdtStr.Substring(0, 255)
                BytCnt += XdtStr.Length + 3
                XdtBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, XdtStr))
            Next
            If BytCnt > 16383 Then Return False
            RegApp(WrkEnt.Database, AppNam)
            If XdtDic.Count = 0 Then
                XdataDelete(WrkEnt, AppNam)
            Else
                WrkEnt.XData = XdtBuf
            End If
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

#End Region

#Region "Linework"
    ''' <summary>
    ''' IsLinear: The Entity Is Linework (a curve: line, arc, circle, polyline, ...)
    ''' </summary>
    <Extension>
    Public Function IsLinear(ByVal WrkEnt As Entity) As Boolean
        Return TypeOf WrkEnt Is Curve
    End Function

    ''' <summary>
    ''' IntersectPoints: Where The Two Entities Cross (on both)
    ''' </summary>
    <Extension>
    Public Function IntersectPoints(ByVal WrkEnt As Entity, ByVal OthEnt As Entity) As List(Of Point3d)
        Dim IntPts As New Point3dCollection
        WrkEnt.IntersectWith(OthEnt, Intersect.OnBothOperands, IntPts, IntPtr.Zero, IntPtr.Zero)
        Dim PntLst As New List(Of Point3d)
        For Each IntPnt As Point3d In IntPts
            PntLst.Add(IntPnt)
        Next
        Return PntLst
    End Function
#End Region

#Region "Shown Properties"
    ''' <summary>The color index the entity is drawn with: ByLayer (256) gives the layer's color.</summary>
    <Extension>
    Public Function ColorShown(ByVal WrkEnt As Entity) As Integer
        If WrkEnt.ColorIndex <> 256 OrElse WrkEnt.LayerId.IsNull Then Return WrkEnt.ColorIndex
        Dim LayRec As LayerTableRecord = WrkEnt.LayerId.GetObject(OpenMode.ForRead)
        Return LayRec.Color.ColorIndex
    End Function

    ''' <summary>The linetype name the entity is drawn with: ByLayer gives the layer's linetype.</summary>
    <Extension>
    Public Function LtypeShown(ByVal WrkEnt As Entity) As String
        If Not String.Equals(WrkEnt.Linetype, "ByLayer", StringComparison.OrdinalIgnoreCase) OrElse WrkEnt.LayerId.IsNull Then Return WrkEnt.Linetype
        Dim LayRec As LayerTableRecord = WrkEnt.LayerId.GetObject(OpenMode.ForRead)
        If LayRec.LinetypeObjectId.IsNull Then Return "Continuous"
        Return CType(LayRec.LinetypeObjectId.GetObject(OpenMode.ForRead), LinetypeTableRecord).Name
    End Function
#End Region

    ''' <summary>
    ''' The entity's colour as a system colour (by layer and by block give their index colours)
    ''' </summary>
    <Extension()>
    Public Function TrueColor(ByVal WrkEnt As Entity) As System.Drawing.Color
        Return WrkEnt.Color.ColorValue
    End Function

End Module
