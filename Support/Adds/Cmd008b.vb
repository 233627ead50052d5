Imports System.IO
Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The drawing unit codes (INSUNITS) that the map imports scale by.</summary>
Public Enum GetInsUnits As Integer
    InMeters = 6
    InYards = 10
    InUSFeet = 21
End Enum

Partial Public Module SupGenConvert

#Region "Handles"
    ''' <summary>A hexadecimal handle string as its decimal value (e.g. "1F" gives 31).</summary>
    Public Function ObjHnd2Dec(ByVal HndStr As String) As Long
        Return Convert.ToInt64(HndStr.Trim, 16)
    End Function
#End Region

End Module

Partial Public Module SupGenMath

#Region "Angles"
    ''' <summary>
    ''' The angle turned clockwise at VtxPnt from the direction to BakPnt to the direction to ForPnt
    ''' (0 to 360 degrees, or radians when DegFlg is False); three points in a line give 180.
    ''' </summary>
    Public Function Angle3P(ByVal VtxPnt As Point3d, ByVal BakPnt As Point3d, ByVal ForPnt As Point3d, Optional ByVal DegFlg As Boolean = True) As Double
        Dim AngVal As Double = AzimuthNormal(Azimuth(VtxPnt, ForPnt) - Azimuth(VtxPnt, BakPnt))
        Return If(DegFlg, AngVal, AngVal * Math.PI / 180.0)
    End Function
#End Region

End Module

Partial Public Module SupGenSystem

#Region "Backups"
    ''' <summary>
    ''' Copies an existing file to FilNam.bak before it is rewritten. OvrBak False keeps an earlier
    ''' backup (the first original stays); True replaces it.
    ''' </summary>
    Public Sub BackupFile(ByVal FilNam As String, ByVal OvrBak As Boolean)
        FilNam = FilNam.Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(FilNam) Then Exit Sub
        Dim BakNam As String = FilNam & ".bak"
        If File.Exists(BakNam) AndAlso Not OvrBak Then Exit Sub
        File.Copy(FilNam, BakNam, True)
    End Sub
#End Region

End Module

Partial Public Module SupExtPoint3d

#Region "Extents"
    ''' <summary>The lower and upper corners (X, Y and Z) of a list of points.</summary>
    Public Sub PntExtents(ByVal PntLst As List(Of Point3d), ByRef PntMin As Point3d, ByRef PntMax As Point3d)
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Exit Sub
        PntMin = New Point3d(PntLst.Min(Function(p) p.X), PntLst.Min(Function(p) p.Y), PntLst.Min(Function(p) p.Z))
        PntMax = New Point3d(PntLst.Max(Function(p) p.X), PntLst.Max(Function(p) p.Y), PntLst.Max(Function(p) p.Z))
    End Sub
#End Region

End Module

Partial Public Module SupExtPolyline

#Region "Vertices"
    ''' <summary>The index of the vertex nearest ChkPnt in plan, or -1 when none lies within TolDis.</summary>
    <Extension>
    Public Function IndexOf(ByVal WrkPln As Polyline, ByVal ChkPnt As Point3d, ByVal TolDis As Double) As Integer
        Dim BstIdx As Integer = -1, BstDis As Double = Double.MaxValue
        For VtxIdx As Integer = 0 To WrkPln.NumberOfVertices - 1
            Dim VtxPnt As Point2d = WrkPln.GetPoint2dAt(VtxIdx)
            Dim VtxDis As Double = VtxPnt.GetDistanceTo(New Point2d(ChkPnt.X, ChkPnt.Y))
            If VtxDis <= TolDis AndAlso VtxDis < BstDis Then
                BstIdx = VtxIdx
                BstDis = VtxDis
            End If
        Next
        Return BstIdx
    End Function
#End Region

End Module

Partial Public Module SupExtCurve

#Region "Elevations"
    ''' <summary>The elevation of the curve at the plan position of ChkPnt (the nearest curve point seen from above).</summary>
    <Extension>
    Public Function ElevationAtPoint(ByVal WrkCrv As Curve, ByVal ChkPnt As Point3d) As Double
        Return WrkCrv.GetClosestPointTo(ChkPnt, Vector3d.ZAxis, False).Z
    End Function
#End Region

End Module

Partial Public Module SupExtDictionary

#Region "Conversion"
    ''' <summary>A sorted dictionary as a plain dictionary (same keys, values and key comparison).</summary>
    <Extension>
    Public Function ToDictionary(Of TKey, TValue)(ByVal SrtDic As SortedDictionary(Of TKey, TValue)) As Dictionary(Of TKey, TValue)
        Dim KeyCmp As IEqualityComparer(Of TKey) = TryCast(SrtDic.Comparer, IEqualityComparer(Of TKey))
        Dim RetDic As New Dictionary(Of TKey, TValue)(If(KeyCmp, EqualityComparer(Of TKey).Default))
        For Each KeyVal As KeyValuePair(Of TKey, TValue) In SrtDic
            RetDic.Add(KeyVal.Key, KeyVal.Value)
        Next
        Return RetDic
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Images"
    ''' <summary>
    ''' The image definition of a file in the drawing's image dictionary, named after the file;
    ''' added and loaded when not there yet. Nothing when the file can not be read.
    ''' </summary>
    <Extension>
    Public Function ImageLoad(ByVal WrkDbs As Database, ByVal ImgPth As String) As RasterImageDef
        Dim ImgNam As String = Path.GetFileNameWithoutExtension(ImgPth.Replace("\", Path.DirectorySeparatorChar))
        Using ImgTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            Dim NodDic As DBDictionary = ImgTrn.GetObject(WrkDbs.NamedObjectsDictionaryId, OpenMode.ForWrite)
            Dim ImgDic As DBDictionary
            If NodDic.Contains("ACAD_IMAGE_DICT") Then
                ImgDic = ImgTrn.GetObject(NodDic.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForWrite)
            Else
                ImgDic = New DBDictionary
                NodDic.SetAt("ACAD_IMAGE_DICT", ImgDic)
                ImgTrn.AddNewlyCreatedDBObject(ImgDic, True)
            End If
            Dim ImgDef As RasterImageDef
            If ImgDic.Contains(ImgNam) Then
                ImgDef = ImgTrn.GetObject(ImgDic.GetAt(ImgNam), OpenMode.ForRead)
            Else
                ImgDef = New RasterImageDef
                ImgDef.SourceFileName = ImgPth
                Try
                    ImgDef.Load()
                Catch ex As Exception
                    Return Nothing
                End Try
                ImgDic.SetAt(ImgNam, ImgDef)
                ImgTrn.AddNewlyCreatedDBObject(ImgDef, True)
            End If
            ImgTrn.Commit()
            Return ImgDef
        End Using
    End Function
#End Region

End Module

Partial Public Module SegmentList

#Region "Crossings"
    ''' <summary>
    ''' True when two segments of the list cross in plan. Segments that only meet at their ends
    ''' (e.g. a fan of vectors from one vertex) do not count.
    ''' </summary>
    <Extension>
    Public Function HasIntersects(ByVal SegLst As List(Of Segment)) As Boolean
        For OneIdx As Integer = 0 To SegLst.Count - 2
            For TwoIdx As Integer = OneIdx + 1 To SegLst.Count - 1
                If SegCross(SegLst(OneIdx), SegLst(TwoIdx)) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>True when the two segments cross strictly inside both (plan).</summary>
    Private Function SegCross(ByVal SegOne As Segment, ByVal SegTwo As Segment) As Boolean
        Dim DltOne As Vector2d = New Point2d(SegOne.EndPnt.X, SegOne.EndPnt.Y) - New Point2d(SegOne.BegPnt.X, SegOne.BegPnt.Y)
        Dim DltTwo As Vector2d = New Point2d(SegTwo.EndPnt.X, SegTwo.EndPnt.Y) - New Point2d(SegTwo.BegPnt.X, SegTwo.BegPnt.Y)
        Dim DenVal As Double = DltOne.X * DltTwo.Y - DltOne.Y * DltTwo.X
        If Math.Abs(DenVal) < 0.000000000001 Then Return False
        Dim BegDx As Double = SegTwo.BegPnt.X - SegOne.BegPnt.X, BegDy As Double = SegTwo.BegPnt.Y - SegOne.BegPnt.Y
        Dim FacOne As Double = (BegDx * DltTwo.Y - BegDy * DltTwo.X) / DenVal
        Dim FacTwo As Double = (BegDx * DltOne.Y - BegDy * DltOne.X) / DenVal
        Dim EpsVal As Double = 0.000001
        Return FacOne > EpsVal AndAlso FacOne < 1 - EpsVal AndAlso FacTwo > EpsVal AndAlso FacTwo < 1 - EpsVal
    End Function
#End Region

End Module
