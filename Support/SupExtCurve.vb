Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Curves (lines, arcs, polylines)
''' </summary>
''' <remarks>Directions are azimuths in degrees (north 0, clockwise); distances run along the
''' curve from its start.</remarks>
Public Module SupExtCurve

    ''' <summary>
    ''' Selection filter value (group 0) taking every curve type
    ''' </summary>
    Public Const CurveSelect As String = "ARC,CIRCLE,ELLIPSE,LINE,LWPOLYLINE,POLYLINE,SPLINE"

#Region "Helpers"

    ''' <summary>Azimuth in degrees (north 0, clockwise) of a plan vector.</summary>
    Private Function VecAzi(DirVec As Vector3d) As Double
        Dim AziDeg As Double = Math.Atan2(DirVec.X, DirVec.Y) * 180.0 / Math.PI
        If AziDeg < 0 Then AziDeg += 360.0
        Return AziDeg
    End Function

    ''' <summary>Ray casting test of a point against a closed outline, in plan.</summary>
    Private Function InPoly(ByVal TstPnt As Point3d, ByVal PlyPnt As List(Of Point3d)) As Boolean
        Dim IsIns As Boolean = False
        Dim PrvIdx As Integer = PlyPnt.Count - 1
        For CurIdx As Integer = 0 To PlyPnt.Count - 1
            Dim CurPnt As Point3d = PlyPnt(CurIdx), PrvPnt As Point3d = PlyPnt(PrvIdx)
            If (CurPnt.Y > TstPnt.Y) <> (PrvPnt.Y > TstPnt.Y) AndAlso
               TstPnt.X < (PrvPnt.X - CurPnt.X) * (TstPnt.Y - CurPnt.Y) / (PrvPnt.Y - CurPnt.Y) + CurPnt.X Then IsIns = Not IsIns
            PrvIdx = CurIdx
        Next
        Return IsIns
    End Function

#End Region

#Region "Points"

    ''' <summary>
    ''' Vertices of the curve (see SupExtEntity.Points)
    ''' </summary>
    <Extension()>
    Public Function Points(ByVal WrkCrv As Curve) As List(Of Point3d)
        Return SupExtEntity.Points(WrkCrv, 0)
    End Function

    ''' <summary>
    ''' Middle points of the segments of the polyline
    ''' </summary>
    Public Function MidPoints(ByVal WrkPln As Polyline) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        Dim SegCnt As Integer = CInt(Math.Round(WrkPln.EndParam))
        For SegIdx As Integer = 0 To SegCnt - 1
            RetLst.Add(WrkPln.GetPointAtParameter(SegIdx + 0.5))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Point at a distance along the curve
    ''' </summary>
    ''' <param name="ExtOut">True carries distances before the start or past the end on along the
    ''' end tangents; False stops at the ends</param>
    <Extension()>
    Public Function PointAtDist(ByVal WrkCrv As Curve, ByVal CrvDis As Double, ByVal ExtOut As Boolean) As Point3d
        Dim CrvLen As Double = WrkCrv.GetDistanceAtParameter(WrkCrv.EndParam)
        If CrvDis < 0 Then
            If Not ExtOut Then Return WrkCrv.StartPoint
            Return WrkCrv.StartPoint + WrkCrv.GetFirstDerivative(WrkCrv.StartParam).GetNormal() * CrvDis
        ElseIf CrvDis > CrvLen Then
            If Not ExtOut Then Return WrkCrv.EndPoint
            Return WrkCrv.EndPoint + WrkCrv.GetFirstDerivative(WrkCrv.EndParam).GetNormal() * (CrvDis - CrvLen)
        End If
        Return WrkCrv.GetPointAtDist(CrvDis)
    End Function

    ''' <summary>
    ''' Point at a fraction (0 to 1) of the curve's length
    ''' </summary>
    Public Function PointAtPerc(ByVal WrkCrv As Curve, ByVal PrcVal As Double, ByVal ExtOut As Boolean) As Point3d
        Dim CrvLen As Double = WrkCrv.GetDistanceAtParameter(WrkCrv.EndParam)
        Return PointAtDist(WrkCrv, CrvLen * PrcVal, ExtOut)
    End Function

#End Region

#Region "Measures"

    ''' <summary>
    ''' Plan length of the curve
    ''' </summary>
    <Extension()>
    Public Function Length2D(ByVal WrkCrv As Curve) As Double
        Using FltCrv As Curve = Flattened(WrkCrv)
            Return FltCrv.GetDistanceAtParameter(FltCrv.EndParam)
        End Using
    End Function

    ''' <summary>
    ''' Distance along the curve between the points of it nearest to two points
    ''' </summary>
    <Extension()>
    Public Function Between(ByVal WrkCrv As Curve, ByVal OnePnt As Point3d, ByVal TwoPnt As Point3d) As Double
        Dim OneDis As Double = WrkCrv.GetDistAtPoint(WrkCrv.GetClosestPointTo(OnePnt, False))
        Dim TwoDis As Double = WrkCrv.GetDistAtPoint(WrkCrv.GetClosestPointTo(TwoPnt, False))
        Return Math.Abs(TwoDis - OneDis)
    End Function

    ''' <summary>
    ''' Parameter of the curve at a point on it (for a polyline the whole part is the segment
    ''' index); -1 when the point is more than 0.01 off the curve
    ''' </summary>
    Public Function Segment(ByVal WrkCrv As Curve, ByVal CrvPnt As Point3d) As Double
        Dim OnePnt As Point3d = WrkCrv.GetClosestPointTo(CrvPnt, False)
        If OnePnt.DistanceTo(CrvPnt) > 0.01 Then Return -1
        Return WrkCrv.GetParameterAtPoint(OnePnt)
    End Function

    ''' <summary>
    ''' Direction (azimuth, degrees) of the curve at the point of it nearest to a point
    ''' </summary>
    ''' <param name="MaxOff">Largest distance of the point from the curve</param>
    ''' <returns>NaN when the point is farther than MaxOff from the curve</returns>
    Public Function DirectionAtPoint(ByVal WrkCrv As Curve, ByVal CrvPnt As Point3d, Optional ByVal MaxOff As Double = 0.01) As Double
        Dim OnePnt As Point3d = WrkCrv.GetClosestPointTo(CrvPnt, False)
        If OnePnt.DistanceTo(CrvPnt) > MaxOff Then Return Double.NaN
        Dim DirVec As Vector3d = WrkCrv.GetFirstDerivative(WrkCrv.GetParameterAtPoint(OnePnt))
        If DirVec.X = 0 AndAlso DirVec.Y = 0 Then Return Double.NaN
        Return VecAzi(DirVec)
    End Function

    ''' <summary>
    ''' Distances along the curve where its arcs begin ("BC") and end ("EC"); where one arc ends
    ''' and the next begins, "BC"
    ''' </summary>
    Public Function CurveInfo(ByVal WrkCrv As Curve) As Dictionary(Of Double, String)
        Dim RetDic As New Dictionary(Of Double, String)
        If TypeOf WrkCrv Is Arc Then
            RetDic.Add(0.0, "BC")
            RetDic.Add(WrkCrv.GetDistanceAtParameter(WrkCrv.EndParam), "EC")
        ElseIf TypeOf WrkCrv Is Polyline Then
            Dim WrkPln As Polyline = WrkCrv
            Dim SegCnt As Integer = CInt(Math.Round(WrkPln.EndParam))
            For SegIdx As Integer = 0 To SegCnt - 1
                If WrkPln.GetBulgeAt(SegIdx) = 0 Then Continue For
                RetDic(WrkPln.GetDistanceAtParameter(SegIdx)) = "BC"
                Dim EndDis As Double = WrkPln.GetDistanceAtParameter(SegIdx + 1)
                If Not RetDic.ContainsKey(EndDis) Then RetDic.Add(EndDis, "EC")
            Next
        End If
        Return RetDic
    End Function

    ''' <summary>
    ''' Encloses: every vertex of the inner curve lies inside the outer closed curve (in plan)
    ''' </summary>
    <Extension()>
    Public Function Encloses(ByVal OutCrv As Curve, ByVal InnCrv As Curve) As Boolean
        ' Arcs of the outline are walked in short steps so that bulges count.
        Dim OutLen As Double = OutCrv.GetDistanceAtParameter(OutCrv.EndParam)
        Dim OutPnt As List(Of Point3d) = SupExtEntity.Points(OutCrv, OutLen / 720.0)
        If OutPnt.Count < 3 Then Return False
        For Each InnPnt As Point3d In SupExtEntity.Points(InnCrv, 0)
            If Not InPoly(InnPnt, OutPnt) Then Return False
        Next
        Return True
    End Function

#End Region

#Region "New Curves"

    ''' <summary>
    ''' Copy of the curve laid flat at zero elevation (not in the drawing)
    ''' </summary>
    Public Function Flattened(ByVal WrkCrv As Curve) As Curve
        ' Projection onto the XY plane.
        Dim FltMat As New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1})
        Return DirectCast(WrkCrv.GetTransformedCopy(FltMat), Curve)
    End Function

    ''' <summary>
    ''' Draws an offset of the curve beside it, raised or lowered, in the curve's own space
    ''' </summary>
    ''' <param name="FloDir">Flow direction: "N..." (normal) measures the side along the curve's
    ''' direction, "R..." (reversed) against it</param>
    ''' <param name="HorOfs">Horizontal offset: negative to the left, positive to the right</param>
    ''' <param name="VerOfs">Vertical difference added to the elevations</param>
    ''' <returns>Ids of the new curves</returns>
    Public Function Offsets(ByVal WrkCrv As Curve, ByVal FloDir As String, ByVal HorOfs As Double, ByVal VerOfs As Double) As List(Of ObjectId)
        Dim RetLst As New List(Of ObjectId)
        Dim OfsDis As Double = If(FloDir IsNot Nothing AndAlso FloDir.Trim.ToUpper.StartsWith("R"), -HorOfs, HorOfs)
        Dim NewCrv As New List(Of Curve)
        If TypeOf WrkCrv Is Polyline3d Then
            NewCrv.Add(Offset3d(CType(WrkCrv, Polyline3d), OfsDis, VerOfs))
        ElseIf OfsDis = 0 Then
            NewCrv.Add(DirectCast(WrkCrv.GetTransformedCopy(Matrix3d.Displacement(New Vector3d(0, 0, VerOfs))), Curve))
        Else
            For Each OfsObj As DBObject In WrkCrv.GetOffsetCurves(OfsDis)
                Dim OfsCrv As Curve = OfsObj
                OfsCrv.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, VerOfs)))
                NewCrv.Add(OfsCrv)
            Next
        End If
        Dim WrkDbs As Database = WrkCrv.Database
        Dim OwnOid As ObjectId = If(WrkCrv.OwnerId.IsNull, WrkDbs.CurrentSpaceId, WrkCrv.OwnerId)
        Dim OwnRec As BlockTableRecord = OwnOid.GetObject(OpenMode.ForWrite)
        Dim ActTrn As Transaction = WrkDbs.TransactionManager.TopTransaction
        For Each OfsCrv As Curve In NewCrv
            OfsCrv.SetPropertiesFrom(WrkCrv)
            RetLst.Add(OwnRec.AppendEntity(OfsCrv))
            If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(OfsCrv, True)
        Next
        Return RetLst
    End Function

    ''' <summary>Offset of a 3D polyline: each vertex moved in plan along the mitre of its two
    ''' segments (to the right for a positive distance) and raised.</summary>
    Private Function Offset3d(ByVal WrkPly As Polyline3d, ByVal OfsDis As Double, ByVal VerOfs As Double) As Polyline3d
        Dim PntLst As List(Of Point3d) = SupExtEntity.Points(WrkPly, 0)
        Dim IsCls As Boolean = WrkPly.Closed
        Dim PntCnt As Integer = PntLst.Count
        ' Right-hand unit normal of the segment from vertex I to I + 1.
        Dim RgtNrm = Function(I As Integer) As Vector3d
                         Dim DirVec As New Vector3d(PntLst((I + 1) Mod PntCnt).X - PntLst(I).X, PntLst((I + 1) Mod PntCnt).Y - PntLst(I).Y, 0)
                         If DirVec.IsZeroLength() Then Return New Vector3d(0, 0, 0)
                         DirVec = DirVec.GetNormal()
                         Return New Vector3d(DirVec.Y, -DirVec.X, 0)
                     End Function
        Dim OfsCol As New Point3dCollection()
        For VtxIdx As Integer = 0 To PntCnt - 1
            Dim HasPrv As Boolean = VtxIdx > 0 OrElse IsCls, HasNxt As Boolean = VtxIdx < PntCnt - 1 OrElse IsCls
            Dim PrvNrm As Vector3d = If(HasPrv, RgtNrm((VtxIdx - 1 + PntCnt) Mod PntCnt), New Vector3d(0, 0, 0))
            Dim NxtNrm As Vector3d = If(HasNxt, RgtNrm(VtxIdx), New Vector3d(0, 0, 0))
            Dim MitVec As Vector3d
            If Not HasPrv Then
                MitVec = NxtNrm
            ElseIf Not HasNxt Then
                MitVec = PrvNrm
            Else
                ' The mitre keeps the offset distance square to both segments.
                Dim DotVal As Double = PrvNrm.DotProduct(NxtNrm)
                MitVec = If(1.0 + DotVal < 0.000001, NxtNrm, (PrvNrm + NxtNrm) / (1.0 + DotVal))
            End If
            OfsCol.Add(PntLst(VtxIdx) + MitVec * OfsDis + New Vector3d(0, 0, VerOfs))
        Next
        Return New Polyline3d(Poly3dType.SimplePoly, OfsCol, IsCls)
    End Function

#End Region

#Region "Points Along"

    ''' <summary>The points of a curve at each distance along it from its start, in list order.</summary>
    <Extension()>
    Public Function PointsAtDist(ByVal WrkCrv As Curve, ByVal DstLst As List(Of Double)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        For Each CurDst As Double In DstLst
            RetLst.Add(WrkCrv.GetPointAtDist(CurDst))
        Next
        Return RetLst
    End Function

#End Region

#Region "Elevations"
    ''' <summary>The elevation of the curve at the plan position of ChkPnt (the nearest curve point seen from above).</summary>
    <Extension>
    Public Function ElevationAtPoint(ByVal WrkCrv As Curve, ByVal ChkPnt As Point3d) As Double
        Return WrkCrv.GetClosestPointTo(ChkPnt, Vector3d.ZAxis, False).Z
    End Function
#End Region

#Region "Station Offset"
    ''' <summary>
    ''' The distance along the curve to the foot of the perpendicular from ChkPnt, and the offset
    ''' to it (positive right of the curve's direction). False when no perpendicular falls on it.
    ''' </summary>
    Public Function PointDistOffset(ByVal WrkCrv As Curve, ByVal ChkPnt As Point3d, ByRef RetDis As Double, ByRef RetOfs As Double) As Boolean
        Dim FlaPnt As New Point3d(ChkPnt.X, ChkPnt.Y, 0)
        Dim CloPnt As Point3d = WrkCrv.GetClosestPointTo(FlaPnt, False)
        Dim CloPar As Double = WrkCrv.GetParameterAtPoint(CloPnt)
        Dim DirVec As Vector3d = WrkCrv.GetFirstDerivative(CloPar)
        Dim OfsVec As Vector3d = New Vector3d(FlaPnt.X - CloPnt.X, FlaPnt.Y - CloPnt.Y, 0)
        ' At an end the foot must still be square to the curve, else the point lies beyond it.
        If OfsVec.Length > 0.000001 AndAlso Math.Abs(DirVec.GetNormal.DotProduct(OfsVec.GetNormal)) > 0.0001 Then Return False
        RetDis = WrkCrv.GetDistAtPoint(CloPnt)
        Dim CrsVal As Double = DirVec.X * OfsVec.Y - DirVec.Y * OfsVec.X
        RetOfs = OfsVec.Length * If(CrsVal > 0, -1, 1)
        Return True
    End Function
#End Region

End Module
