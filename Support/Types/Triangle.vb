Imports Teigha.Geometry

''' <summary>
''' A TIN triangle: its three points (with their surface ids when it comes from a surface), the
''' plane through them, and the contours that cross it.
''' </summary>
Public Class Triangle

#Region "Fields"
    Public Property PointA As Point3d
    Public Property PointB As Point3d
    Public Property PointC As Point3d
    Public Property Id1 As Integer
    Public Property Id2 As Integer
    Public Property Id3 As Integer
#End Region

#Region "Constructors"
    Public Sub New(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d, ByVal TriIdx As Integer)
        PointA = PntOne
        PointB = PntTwo
        PointC = PntThr
    End Sub

    Public Sub New(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d, ByVal IdxOne As Integer, ByVal IdxTwo As Integer, ByVal IdxThr As Integer)
        Me.New(PntOne, PntTwo, PntThr, 0)
        Id1 = IdxOne
        Id2 = IdxTwo
        Id3 = IdxThr
    End Sub

    ''' <summary>The first three points of the list.</summary>
    Public Sub New(ByVal PntLst As List(Of Point3d))
        Me.New(PntLst(0), PntLst(1), PntLst(2), 0)
    End Sub
#End Region

#Region "Points"
    ''' <summary>Point 0, 1 or 2 of the triangle.</summary>
    Default Public ReadOnly Property Item(ByVal PntIdx As Integer) As Point3d
        Get
            Select Case PntIdx
                Case 0 : Return PointA
                Case 1 : Return PointB
                Case Else : Return PointC
            End Select
        End Get
    End Property

    Public ReadOnly Property Points As List(Of Point3d)
        Get
            Return New List(Of Point3d) From {PointA, PointB, PointC}
        End Get
    End Property

    Public Property ElevationA As Double
        Get
            Return PointA.Z
        End Get
        Set(value As Double)
            PointA = New Point3d(PointA.X, PointA.Y, value)
        End Set
    End Property
    Public Property ElevationB As Double
        Get
            Return PointB.Z
        End Get
        Set(value As Double)
            PointB = New Point3d(PointB.X, PointB.Y, value)
        End Set
    End Property
    Public Property ElevationC As Double
        Get
            Return PointC.Z
        End Get
        Set(value As Double)
            PointC = New Point3d(PointC.X, PointC.Y, value)
        End Set
    End Property

    Public Function Clone() As Triangle
        Return New Triangle(PointA, PointB, PointC, Id1, Id2, Id3)
    End Function
#End Region

#Region "Plane"
    ''' <summary>The upward unit normal of the plane through the three points.</summary>
    Public ReadOnly Property Normal As Vector3d
        Get
            Dim NrmVec As Vector3d = (PointB - PointA).CrossProduct(PointC - PointA)
            If NrmVec.Length = 0 Then Return Vector3d.ZAxis
            If NrmVec.Z < 0 Then NrmVec = NrmVec.Negate()
            Return NrmVec.GetNormal()
        End Get
    End Property

    Public ReadOnly Property Area2D As Double
        Get
            Return Math.Abs((PointB.X - PointA.X) * (PointC.Y - PointA.Y) - (PointC.X - PointA.X) * (PointB.Y - PointA.Y)) / 2
        End Get
    End Property

    Public ReadOnly Property Area3D As Double
        Get
            Return (PointB - PointA).CrossProduct(PointC - PointA).Length / 2
        End Get
    End Property

    ''' <summary>The steepest grade of the plane, in percent.</summary>
    Public ReadOnly Property Slope As Double
        Get
            Dim NrmVec As Vector3d = Normal
            If NrmVec.Z = 0 Then Return 0
            Return Math.Sqrt(NrmVec.X * NrmVec.X + NrmVec.Y * NrmVec.Y) / NrmVec.Z * 100
        End Get
    End Property

    ''' <summary>The azimuth (degrees clockwise from north) that the plane faces downhill.</summary>
    Public ReadOnly Property Aspect As Double
        Get
            Dim NrmVec As Vector3d = Normal
            If NrmVec.X = 0 AndAlso NrmVec.Y = 0 Then Return 0
            Dim AziVal As Double = SupGenConvert.Rad2Deg(Math.Atan2(NrmVec.X, NrmVec.Y))
            If AziVal < 0 Then AziVal += 360
            Return AziVal
        End Get
    End Property

    ''' <summary>True when the point lies inside the triangle or on its edges, in plan.</summary>
    Public Function Encloses(ByVal ChkPnt As Point3d) As Boolean
        Dim SidOne As Double = Cross2d(PointA, PointB, ChkPnt)
        Dim SidTwo As Double = Cross2d(PointB, PointC, ChkPnt)
        Dim SidThr As Double = Cross2d(PointC, PointA, ChkPnt)
        Dim HasNeg As Boolean = SidOne < 0 OrElse SidTwo < 0 OrElse SidThr < 0
        Dim HasPos As Boolean = SidOne > 0 OrElse SidTwo > 0 OrElse SidThr > 0
        Return Not (HasNeg AndAlso HasPos)
    End Function

    Private Shared Function Cross2d(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal ChkPnt As Point3d) As Double
        Return (PntTwo.X - PntOne.X) * (ChkPnt.Y - PntOne.Y) - (PntTwo.Y - PntOne.Y) * (ChkPnt.X - PntOne.X)
    End Function

    ''' <summary>The elevation of the plane at the point's X and Y.</summary>
    Public Function ElevationAt(ByVal ChkPnt As Point3d) As Double
        Dim NrmVec As Vector3d = (PointB - PointA).CrossProduct(PointC - PointA)
        If NrmVec.Z = 0 Then Return PointA.Z
        Return PointA.Z - (NrmVec.X * (ChkPnt.X - PointA.X) + NrmVec.Y * (ChkPnt.Y - PointA.Y)) / NrmVec.Z
    End Function
#End Region

#Region "Contours"
    ''' <summary>
    ''' The contour segments at every multiple of the interval that crosses the triangle; each
    ''' segment's points carry the contour elevation.
    ''' </summary>
    Public Function Contours(ByVal ConInt As Double) As List(Of Segment)
        Dim RetLst As New List(Of Segment)
        If ConInt <= 0 Then Return RetLst
        Dim MinElv As Double = Math.Min(PointA.Z, Math.Min(PointB.Z, PointC.Z))
        Dim MaxElv As Double = Math.Max(PointA.Z, Math.Max(PointB.Z, PointC.Z))
        Dim CurElv As Double = Math.Ceiling(MinElv / ConInt) * ConInt
        While CurElv <= MaxElv
            Dim CutPts As New List(Of Point3d)
            For Each EdgPts In {({PointA, PointB}), ({PointB, PointC}), ({PointC, PointA})}
                Dim BegZ As Double = EdgPts(0).Z, EndZ As Double = EdgPts(1).Z
                If BegZ = EndZ Then Continue For
                If (CurElv - BegZ) * (CurElv - EndZ) <= 0 Then
                    Dim FacVal As Double = (CurElv - BegZ) / (EndZ - BegZ)
                    Dim CutPnt As New Point3d(EdgPts(0).X + (EdgPts(1).X - EdgPts(0).X) * FacVal, EdgPts(0).Y + (EdgPts(1).Y - EdgPts(0).Y) * FacVal, CurElv)
                    If Not CutPts.Any(Function(p) p.IsEqualTo(CutPnt)) Then CutPts.Add(CutPnt)
                End If
            Next
            If CutPts.Count = 2 Then RetLst.Add(New Segment(CutPts(0), CutPts(1)))
            CurElv += ConInt
        End While
        Return RetLst
    End Function
#End Region

#Region "Grade"
    ''' <summary>The centre of mass (the mean of the corners), rounded to DecPnt decimals when 0 or more.</summary>
    Public Function Mass(Optional ByVal DecPnt As Integer = -1) As Point3d
        Dim CenPnt As New Point3d((PointA.X + PointB.X + PointC.X) / 3, (PointA.Y + PointB.Y + PointC.Y) / 3, (PointA.Z + PointB.Z + PointC.Z) / 3)
        If DecPnt >= 0 Then CenPnt = SupExtPoint3d.Rounded(CenPnt, DecPnt)
        Return CenPnt
    End Function

    ''' <summary>
    ''' The points on the sides of the triangle that are reached from StaPnt at the grade (percent,
    ''' up or down), rounded to DecPnt decimals. StaPnt lies on the triangle's plane.
    ''' </summary>
    Public Function ExitPoints(ByVal StaPnt As Point3d, ByVal DgnGrd As Double, ByVal DecPnt As Integer) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        Dim GrdFac As Double = DgnGrd / 100.0
        For Each EdgPts In {({PointA, PointB}), ({PointB, PointC}), ({PointC, PointA})}
            ' A point of the side is Beg + t (End - Beg); its rise from StaPnt squared equals the
            ' grade squared times its plan distance squared, a quadratic in t.
            Dim DxBeg As Double = EdgPts(0).X - StaPnt.X, DyBeg As Double = EdgPts(0).Y - StaPnt.Y, DzBeg As Double = EdgPts(0).Z - StaPnt.Z
            Dim DxEdg As Double = EdgPts(1).X - EdgPts(0).X, DyEdg As Double = EdgPts(1).Y - EdgPts(0).Y, DzEdg As Double = EdgPts(1).Z - EdgPts(0).Z
            Dim QuaA As Double = DzEdg * DzEdg - GrdFac * GrdFac * (DxEdg * DxEdg + DyEdg * DyEdg)
            Dim QuaB As Double = 2 * (DzBeg * DzEdg - GrdFac * GrdFac * (DxBeg * DxEdg + DyBeg * DyEdg))
            Dim QuaC As Double = DzBeg * DzBeg - GrdFac * GrdFac * (DxBeg * DxBeg + DyBeg * DyBeg)
            Dim FacLst As New List(Of Double)
            If Math.Abs(QuaA) < 0.000000000001 Then
                If Math.Abs(QuaB) > 0.000000000001 Then FacLst.Add(-QuaC / QuaB)
            Else
                Dim DscVal As Double = QuaB * QuaB - 4 * QuaA * QuaC
                If DscVal >= 0 Then
                    FacLst.Add((-QuaB + Math.Sqrt(DscVal)) / (2 * QuaA))
                    FacLst.Add((-QuaB - Math.Sqrt(DscVal)) / (2 * QuaA))
                End If
            End If
            For Each EdgFac As Double In FacLst
                If EdgFac < -0.000000001 OrElse EdgFac > 1.000000001 Then Continue For
                Dim ExtPnt As New Point3d(EdgPts(0).X + EdgFac * DxEdg, EdgPts(0).Y + EdgFac * DyEdg, EdgPts(0).Z + EdgFac * DzEdg)
                ' The start itself is no exit.
                If SupGenMath.Distance(StaPnt, ExtPnt, False) < 0.000001 Then Continue For
                ExtPnt = SupExtPoint3d.Rounded(ExtPnt, DecPnt)
                If Not RetLst.Any(Function(p) p.IsEqualTo(ExtPnt)) Then RetLst.Add(ExtPnt)
            Next
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' The least and the greatest grade (percent, as a size) from StaPnt to the sides of the
    ''' triangle, found along the sides in small steps.
    ''' </summary>
    Public Function GradeRange(ByVal StaPnt As Point3d, ByVal DgnGrd As Double) As List(Of Double)
        Dim MinGrd As Double = Double.MaxValue, MaxGrd As Double = Double.MinValue
        Const StpCnt As Integer = 360
        For Each EdgPts In {({PointA, PointB}), ({PointB, PointC}), ({PointC, PointA})}
            For StpIdx As Integer = 0 To StpCnt
                Dim EdgPnt As Point3d = SupExtPoint3d.PartWayTo(EdgPts(0), EdgPts(1), StpIdx / StpCnt)
                Dim RunLen As Double = SupGenMath.Distance(StaPnt, EdgPnt, False)
                If RunLen < 0.000001 Then Continue For
                Dim CurGrd As Double = Math.Abs(EdgPnt.Z - StaPnt.Z) / RunLen * 100.0
                MinGrd = Math.Min(MinGrd, CurGrd)
                MaxGrd = Math.Max(MaxGrd, CurGrd)
            Next
        Next
        If MinGrd = Double.MaxValue Then MinGrd = 0 : MaxGrd = 0
        Return New List(Of Double) From {MinGrd, MaxGrd}
    End Function

    ''' <summary>
    ''' Where the line through the two points meets the triangle's plane, when that point lies in
    ''' the triangle; otherwise the origin, which IsValid rejects.
    ''' </summary>
    Public Function RayIntersects(ByVal BegPnt As Point3d, ByVal DirPnt As Point3d) As Point3d
        Dim NrmVec As Vector3d = (PointB - PointA).CrossProduct(PointC - PointA)
        Dim RayVec As Vector3d = DirPnt - BegPnt
        Dim DenVal As Double = NrmVec.DotProduct(RayVec)
        If Math.Abs(DenVal) < 0.000000000001 Then Return Point3d.Origin
        Dim RayFac As Double = NrmVec.DotProduct(PointA - BegPnt) / DenVal
        Dim HitPnt As Point3d = BegPnt + RayVec * RayFac
        If Not Encloses(HitPnt) Then Return Point3d.Origin
        Return HitPnt
    End Function
#End Region

End Class
