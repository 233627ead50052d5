Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Module SupExtPoint3d

#Region "Point Lists"
    ''' <summary>
    ''' Flat: All Elevations Equal
    ''' </summary>
    ''' <param name="NumDec">Decimals the elevations are rounded to before comparing; -1 compares them exactly</param>
    <Extension>
    Public Function IsFlat(ByVal ElvLst As List(Of Double), Optional ByVal NumDec As Integer = -1) As Boolean
        If ElvLst Is Nothing OrElse ElvLst.Count < 2 Then Return True
        Dim FstElv As Double = If(NumDec < 0, ElvLst(0), Math.Round(ElvLst(0), NumDec))
        For Each CurElv As Double In ElvLst
            If Not If(NumDec < 0, CurElv, Math.Round(CurElv, NumDec)).Equals(FstElv) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' EndsWith: The Last Point Of The List Is The Point
    ''' </summary>
    <Extension>
    Public Function EndsWith(ByVal PntLst As List(Of Point3d), ByVal ChkPnt As Point3d) As Boolean
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Return False
        Return PntLst(PntLst.Count - 1).IsEqualTo(ChkPnt)
    End Function

    ''' <summary>
    ''' SetElevation: Every Point Of The List Takes The Elevation
    ''' </summary>
    <Extension>
    Public Sub SetElevation(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double)
        For PntIdx As Integer = 0 To PntLst.Count - 1
            PntLst(PntIdx) = New Point3d(PntLst(PntIdx).X, PntLst(PntIdx).Y, NewElv)
        Next
    End Sub

    ''' <summary>
    ''' PolyBldgClose: The Point That Closes A Building Square
    ''' </summary>
    ''' <remarks>
    ''' Where the line square off the last leg at the last point meets the line square off the first
    ''' leg at the first point, at the last point's elevation. Fewer than three points or parallel
    ''' lines give an invalid point (the origin).
    ''' </remarks>
    <Extension>
    Public Function PolyBldgClose(ByVal PntLst As List(Of Point3d)) As Point3d
        If PntLst Is Nothing OrElse PntLst.Count < 3 Then Return Point3d.Origin
        Dim FstPnt As Point3d = PntLst(0), SecPnt As Point3d = PntLst(1)
        Dim PrvPnt As Point3d = PntLst(PntLst.Count - 2), LstPnt As Point3d = PntLst(PntLst.Count - 1)
        'directions square to the first and the last leg
        Dim FstDx As Double = -(SecPnt.Y - FstPnt.Y), FstDy As Double = SecPnt.X - FstPnt.X
        Dim LstDx As Double = -(LstPnt.Y - PrvPnt.Y), LstDy As Double = LstPnt.X - PrvPnt.X
        Dim DenVal As Double = LstDx * FstDy - LstDy * FstDx
        If Math.Abs(DenVal) < 0.000000001 Then Return Point3d.Origin
        'LstPnt + t * LstDir = FstPnt + s * FstDir
        Dim ParVal As Double = ((FstPnt.X - LstPnt.X) * FstDy - (FstPnt.Y - LstPnt.Y) * FstDx) / DenVal
        Return New Point3d(LstPnt.X + ParVal * LstDx, LstPnt.Y + ParVal * LstDy, LstPnt.Z)
    End Function
#End Region

End Module

Partial Public Module SupExtCircularArc

#Region "Points"
    ''' <summary>
    ''' Points: The In-Between Points Of The Arc For A Middle Ordinate
    ''' </summary>
    ''' <remarks>
    ''' The arc is split into equal chords whose middle ordinate is no more than MidOrd; the points
    ''' between its start and end are returned (none when one chord serves or MidOrd is not positive).
    ''' </remarks>
    <Extension>
    Public Function Points(ByVal CirArc As CircularArc3d, ByVal MidOrd As Double) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim SwpAng As Double = CirArc.EndAngle - CirArc.StartAngle
        If MidOrd <= 0.0 OrElse CirArc.Radius <= 0.0 OrElse SwpAng <= 0.0 Then Return PntLst
        If MidOrd >= CirArc.Radius Then Return PntLst
        Dim ChdAng As Double = 2.0 * Math.Acos(1.0 - MidOrd / CirArc.Radius)
        Dim SegCnt As Integer = CInt(Math.Ceiling(SwpAng / ChdAng - 0.000000001))
        For SegIdx As Integer = 1 To SegCnt - 1
            PntLst.Add(CirArc.EvaluatePoint(CirArc.StartAngle + SwpAng * SegIdx / SegCnt))
        Next
        Return PntLst
    End Function
#End Region

End Module

Partial Public Module SupExtEntity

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

End Module

Partial Public Module SupExtText

#Region "Geometry"
    ''' <summary>
    ''' Outline of the mtext: its four corners, counter-clockwise from the lower left, along the
    ''' text's direction
    ''' </summary>
    Public Function Boundary(ByVal WrkTxt As MText) As List(Of Point3d)
        Dim BasPnt As Point3d = WrkTxt.Location
        ' The extents of the mtext turned level about its insertion point give its box.
        Dim LvlMat As Matrix3d = Matrix3d.Rotation(-WrkTxt.Rotation, Vector3d.ZAxis, BasPnt)
        Dim LvlExt As Extents3d = WrkTxt.GetTransformedCopy(LvlMat).GeometricExtents
        Dim BakMat As Matrix3d = LvlMat.Inverse()
        Return New List(Of Point3d) From {
            New Point3d(LvlExt.MinPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MinPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat)}
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Blocks"
    ''' <summary>
    ''' BlockLoad: Defines The Block From A Drawing File (true when the definition is there)
    ''' </summary>
    Public Function BlockLoad(ByVal ActDbs As Database, ByVal FilNam As String, ByVal BlkNam As String) As Boolean
        Try
            Using SrcDbs As New Database(False, True)
                SrcDbs.ReadDwgFile(FilNam, IO.FileShare.Read, True, "")
                ActDbs.Insert(BlkNam, SrcDbs, True)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Module
