Imports System.Runtime.CompilerServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

''' <summary>
''' Useful Supplemental Extensions For 3D Extents
''' </summary>
''' <remarks>
''' Extents3d is a structure, so members that change it take it ByRef. A new Extents3d holds the
''' origin as both corners and counts as not yet set.
''' </remarks>
Public Module SupExtExtents3d

#Region "Validation"

    ''' <summary>
    ''' Check Valid: Set, Finite And With Each Minimum Not Above Its Maximum
    ''' </summary>
    <Extension>
    Public Function IsValid(ByVal ChkExt As Extents3d) As Boolean
        Dim MinPnt As Point3d = ChkExt.MinPoint
        Dim MaxPnt As Point3d = ChkExt.MaxPoint
        If IsUnset(ChkExt) Then Return False
        For Each CrdVal As Double In New Double() {MinPnt.X, MinPnt.Y, MinPnt.Z, MaxPnt.X, MaxPnt.Y, MaxPnt.Z}
            If Double.IsNaN(CrdVal) OrElse Math.Abs(CrdVal) >= 1.0E+20 Then Return False
        Next
        Return MinPnt.X <= MaxPnt.X AndAlso MinPnt.Y <= MaxPnt.Y AndAlso MinPnt.Z <= MaxPnt.Z
    End Function

    ''' <summary>
    ''' A new Extents3d, never given a point, has the origin as both corners.
    ''' </summary>
    Private Function IsUnset(ByVal ChkExt As Extents3d) As Boolean
        Return ChkExt.MinPoint.X = 0.0 AndAlso ChkExt.MinPoint.Y = 0.0 AndAlso ChkExt.MinPoint.Z = 0.0 AndAlso
               ChkExt.MaxPoint.X = 0.0 AndAlso ChkExt.MaxPoint.Y = 0.0 AndAlso ChkExt.MaxPoint.Z = 0.0
    End Function

    ''' <summary>
    ''' Point Inside The Extents (edges count as inside)
    ''' </summary>
    ''' <param name="UseFlt">True tests X and Y only, False tests Z as well</param>
    <Extension>
    Public Function Encloses(ByVal ChkExt As Extents3d, ByVal ChkPnt As Point3d, Optional ByVal UseFlt As Boolean = False) As Boolean
        If ChkPnt.X < ChkExt.MinPoint.X OrElse ChkPnt.X > ChkExt.MaxPoint.X Then Return False
        If ChkPnt.Y < ChkExt.MinPoint.Y OrElse ChkPnt.Y > ChkExt.MaxPoint.Y Then Return False
        If Not UseFlt AndAlso (ChkPnt.Z < ChkExt.MinPoint.Z OrElse ChkPnt.Z > ChkExt.MaxPoint.Z) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Two Extents Share Some Area (touching counts)
    ''' </summary>
    ''' <param name="UseFlt">True tests X and Y only, False tests Z as well</param>
    <Extension>
    Public Function Overlaps(ByVal ExtOne As Extents3d, ByVal ExtTwo As Extents3d, Optional ByVal UseFlt As Boolean = False) As Boolean
        If ExtOne.MaxPoint.X < ExtTwo.MinPoint.X OrElse ExtTwo.MaxPoint.X < ExtOne.MinPoint.X Then Return False
        If ExtOne.MaxPoint.Y < ExtTwo.MinPoint.Y OrElse ExtTwo.MaxPoint.Y < ExtOne.MinPoint.Y Then Return False
        If Not UseFlt AndAlso (ExtOne.MaxPoint.Z < ExtTwo.MinPoint.Z OrElse ExtTwo.MaxPoint.Z < ExtOne.MinPoint.Z) Then Return False
        Return True
    End Function

#End Region

#Region "Measures"

    ''' <summary>
    ''' Centre Point
    ''' </summary>
    <Extension>
    Public Function Center(ByVal CurExt As Extents3d) As Point3d
        Return New Point3d((CurExt.MinPoint.X + CurExt.MaxPoint.X) / 2.0,
                           (CurExt.MinPoint.Y + CurExt.MaxPoint.Y) / 2.0,
                           (CurExt.MinPoint.Z + CurExt.MaxPoint.Z) / 2.0)
    End Function

    ''' <summary>
    ''' Width Along X
    ''' </summary>
    <Extension>
    Public Function Width(ByVal CurExt As Extents3d) As Double
        Return CurExt.MaxPoint.X - CurExt.MinPoint.X
    End Function

    ''' <summary>
    ''' Height Along Y
    ''' </summary>
    <Extension>
    Public Function Height(ByVal CurExt As Extents3d) As Double
        Return CurExt.MaxPoint.Y - CurExt.MinPoint.Y
    End Function

    ''' <summary>
    ''' The Four Corners At Z 0, Counterclockwise From The Lower Left
    ''' </summary>
    <Extension>
    Public Function Points2D(ByVal CurExt As Extents3d) As List(Of Point3d)
        Dim MinPnt As Point3d = CurExt.MinPoint
        Dim MaxPnt As Point3d = CurExt.MaxPoint
        Return New List(Of Point3d) From {New Point3d(MinPnt.X, MinPnt.Y, 0.0),
                                          New Point3d(MaxPnt.X, MinPnt.Y, 0.0),
                                          New Point3d(MaxPnt.X, MaxPnt.Y, 0.0),
                                          New Point3d(MinPnt.X, MaxPnt.Y, 0.0)}
    End Function

    ''' <summary>
    ''' Corner Tics: Two Short Lines Along The Sides At Each Corner
    ''' </summary>
    ''' <remarks>Each tic is a tenth of the shorter side, e.g. 10 long on a 100 × 200 box. At the minimum Z.</remarks>
    <Extension>
    Public Function CornerTics(ByVal CurExt As Extents3d) As List(Of Segment)
        Dim RetLst As New List(Of Segment)
        Dim TicLen As Double = Math.Min(Width(CurExt), Height(CurExt)) / 10.0
        Dim ElvVal As Double = CurExt.MinPoint.Z
        Dim MinX As Double = CurExt.MinPoint.X, MinY As Double = CurExt.MinPoint.Y
        Dim MaxX As Double = CurExt.MaxPoint.X, MaxY As Double = CurExt.MaxPoint.Y
        ' Corner, then the signs that point the two tics along the sides into the box.
        Dim CrnLst As New List(Of Double()) From {New Double() {MinX, MinY, 1, 1},
                                                  New Double() {MaxX, MinY, -1, 1},
                                                  New Double() {MaxX, MaxY, -1, -1},
                                                  New Double() {MinX, MaxY, 1, -1}}
        For Each CrnVal As Double() In CrnLst
            Dim CrnPnt As New Point3d(CrnVal(0), CrnVal(1), ElvVal)
            RetLst.Add(New Segment(CrnPnt, New Point3d(CrnVal(0) + CrnVal(2) * TicLen, CrnVal(1), ElvVal)))
            RetLst.Add(New Segment(CrnPnt, New Point3d(CrnVal(0), CrnVal(1) + CrnVal(3) * TicLen, ElvVal)))
        Next
        Return RetLst
    End Function

#End Region

#Region "Changes"

    ''' <summary>
    ''' Initialize To The Widest Range, So Every Point Is Enclosed
    ''' </summary>
    <Extension>
    Public Sub Initialize(ByRef CurExt As Extents3d)
        CurExt = New Extents3d(New Point3d(Double.MinValue, Double.MinValue, Double.MinValue),
                               New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue))
    End Sub

    ''' <summary>
    ''' Grow The Extents To Cover A List Of Points
    ''' </summary>
    ''' <remarks>Extents not yet set start from the first point.</remarks>
    <Extension>
    Public Sub AddPoints(ByRef CurExt As Extents3d, ByVal PntLst As List(Of Point3d))
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Exit Sub
        Dim MinPnt As Point3d = CurExt.MinPoint
        Dim MaxPnt As Point3d = CurExt.MaxPoint
        Dim PntIdx As Integer = 0
        If IsUnset(CurExt) Then
            MinPnt = PntLst(0) : MaxPnt = PntLst(0) : PntIdx = 1
        End If
        For PntIdx = PntIdx To PntLst.Count - 1
            Dim CurPnt As Point3d = PntLst(PntIdx)
            MinPnt = New Point3d(Math.Min(MinPnt.X, CurPnt.X), Math.Min(MinPnt.Y, CurPnt.Y), Math.Min(MinPnt.Z, CurPnt.Z))
            MaxPnt = New Point3d(Math.Max(MaxPnt.X, CurPnt.X), Math.Max(MaxPnt.Y, CurPnt.Y), Math.Max(MaxPnt.Z, CurPnt.Z))
        Next
        CurExt = New Extents3d(MinPnt, MaxPnt)
    End Sub

    ''' <summary>
    ''' Extents Grown By A Distance On Every Side In X And Y
    ''' </summary>
    <Extension>
    Public Function ExpandBy(ByVal CurExt As Extents3d, ByVal DisVal As Double) As Extents3d
        Return New Extents3d(New Point3d(CurExt.MinPoint.X - DisVal, CurExt.MinPoint.Y - DisVal, CurExt.MinPoint.Z),
                             New Point3d(CurExt.MaxPoint.X + DisVal, CurExt.MaxPoint.Y + DisVal, CurExt.MaxPoint.Z))
    End Function

    ''' <summary>
    ''' Set One Limit. Extents not yet set first open to the widest range, so the limits that are
    ''' never set do not filter anything.
    ''' </summary>
    Private Sub SetLimit(ByRef CurExt As Extents3d, ByVal CrdIdx As Integer, ByVal IsMax As Boolean, ByVal NewVal As Double)
        If IsUnset(CurExt) Then Initialize(CurExt)
        Dim MinAry As Double() = CurExt.MinPoint.ToArray
        Dim MaxAry As Double() = CurExt.MaxPoint.ToArray
        If IsMax Then MaxAry(CrdIdx) = NewVal Else MinAry(CrdIdx) = NewVal
        CurExt = New Extents3d(New Point3d(MinAry), New Point3d(MaxAry))
    End Sub

    ''' <summary>
    ''' Set Minimum X
    ''' </summary>
    <Extension>
    Public Sub SetMinX(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 0, False, NewVal)
    End Sub

    ''' <summary>
    ''' Set Minimum Y
    ''' </summary>
    <Extension>
    Public Sub SetMinY(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 1, False, NewVal)
    End Sub

    ''' <summary>
    ''' Set Minimum Z
    ''' </summary>
    <Extension>
    Public Sub SetMinZ(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 2, False, NewVal)
    End Sub

    ''' <summary>
    ''' Set Maximum X
    ''' </summary>
    <Extension>
    Public Sub SetMaxX(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 0, True, NewVal)
    End Sub

    ''' <summary>
    ''' Set Maximum Y
    ''' </summary>
    <Extension>
    Public Sub SetMaxY(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 1, True, NewVal)
    End Sub

    ''' <summary>
    ''' Set Maximum Z
    ''' </summary>
    <Extension>
    Public Sub SetMaxZ(ByRef CurExt As Extents3d, ByVal NewVal As Double)
        SetLimit(CurExt, 2, True, NewVal)
    End Sub

#End Region

End Module
