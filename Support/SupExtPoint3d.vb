Imports System.IO
Imports System.Runtime.CompilerServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

''' <summary>
''' Useful Supplemental Extensions For 3D Points And Point Lists
''' </summary>
''' <remarks>
''' Azimuths are degrees clockwise from north, as in SupGenMath. A Use3D flag of False measures
''' in plan (X and Y only). Point lists are polylines or polygons; a polygon may repeat its first
''' point at the end.
''' </remarks>
Public Module SupExtPoint3d

#Region "Enumerations"

    ''' <summary>
    ''' Centroid Methods (the values are the indexes of the method keywords Average, Median,
    ''' Standard, Extents and Inside)
    ''' </summary>
    Public Enum CentroidMethod
        Average = 0
        Median = 1
        Standard = 2
        Extents = 3
        AlwaysInside = 4
    End Enum

#End Region

#Region "Validation"

    ''' <summary>
    ''' Check Valid
    ''' </summary>
    ''' <remarks>
    ''' A point is invalid if any coordinate has a magnitude of 1E20 or more, or if it is the
    ''' origin, which is what an unset point or a snap that found nothing holds.
    ''' </remarks>
    <Extension>
    Public Function IsValid(ByVal WrkPnt As Point3d) As Boolean
        If Double.IsNaN(WrkPnt.X) OrElse Double.IsNaN(WrkPnt.Y) OrElse Double.IsNaN(WrkPnt.Z) Then Return False
        If Math.Abs(WrkPnt.X) >= 1.0E+20 OrElse Math.Abs(WrkPnt.Y) >= 1.0E+20 OrElse Math.Abs(WrkPnt.Z) >= 1.0E+20 Then Return False
        Return Not (WrkPnt.X = 0.0 AndAlso WrkPnt.Y = 0.0 AndAlso WrkPnt.Z = 0.0)
    End Function

    ''' <summary>
    ''' Closed: More Than Two Points And The Last Equal To The First
    ''' </summary>
    <Extension>
    Public Function IsClosed(ByVal ChkLst As List(Of Point3d)) As Boolean
        If ChkLst Is Nothing OrElse ChkLst.Count < 3 Then Return False
        Return ChkLst(0).IsEqualTo(ChkLst(ChkLst.Count - 1))
    End Function

    ''' <summary>
    ''' Flat: All Points At One Elevation
    ''' </summary>
    ''' <param name="NumDec">Decimals the elevations are rounded to before comparing; -1 compares them exactly</param>
    <Extension>
    Public Function IsFlat(ByVal ChkLst As List(Of Point3d), Optional ByVal NumDec As Integer = -1) As Boolean
        If ChkLst Is Nothing OrElse ChkLst.Count < 2 Then Return True
        Dim FstElv As Double = If(NumDec < 0, ChkLst(0).Z, Math.Round(ChkLst(0).Z, NumDec))
        For Each VtxOne As Point3d In ChkLst
            Dim CurElv As Double = If(NumDec < 0, VtxOne.Z, Math.Round(VtxOne.Z, NumDec))
            If Not CurElv.Equals(FstElv) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clockwise: The Points Turn Clockwise In Plan (negative signed area)
    ''' </summary>
    <Extension>
    Public Function Clockwise(ByVal ChkPts As IEnumerable(Of Point3d)) As Boolean
        Return Area(New List(Of Point3d)(ChkPts)) < 0.0
    End Function

    ''' <summary>
    ''' Polygon Encloses A Point (plan view)
    ''' </summary>
    <Extension>
    Public Function Encloses(ByVal PlyLst As List(Of Point3d), ByVal ChkPnt As Point3d) As Boolean
        Return SupGenMath.PntInPoly(ChkPnt, Extents(PlyLst), PlyLst, False)
    End Function

    ''' <summary>
    ''' Polygon Encloses Every Point Of Another List (plan view)
    ''' </summary>
    <Extension>
    Public Function Encloses(ByVal PlyLst As List(Of Point3d), ByVal ChkLst As List(Of Point3d)) As Boolean
        If ChkLst Is Nothing OrElse ChkLst.Count = 0 Then Return False
        Dim PlyExt As Extents3d = Extents(PlyLst)
        For Each ChkPnt As Point3d In ChkLst
            If Not SupGenMath.PntInPoly(ChkPnt, PlyExt, PlyLst, False) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Equal Within A Small Tolerance
    ''' </summary>
    ''' <param name="Use3D">True compares Z as well, False only X and Y</param>
    Public Function FuzzEquals(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, Optional ByVal Use3D As Boolean = True, Optional ByVal TolVal As Double = 0.0001) As Boolean
        Return SupGenMath.Distance(PntOne, PntTwo, Use3D) <= TolVal
    End Function

    ''' <summary>
    ''' Side Of The Line From BegPnt To EndPnt That A Point Lies On
    ''' </summary>
    ''' <returns>1 right, -1 left, 0 on the line</returns>
    Public Function WhichSide(ByVal ChkPnt As Point3d, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Integer
        Dim CrsVal As Double = (EndPnt.X - BegPnt.X) * (ChkPnt.Y - BegPnt.Y) - (EndPnt.Y - BegPnt.Y) * (ChkPnt.X - BegPnt.X)
        ' A positive cross product means a counterclockwise turn, so the point is on the left.
        If CrsVal > 0.0 Then Return -1
        If CrsVal < 0.0 Then Return 1
        Return 0
    End Function

#End Region

#Region "Conversion"

    ''' <summary>
    ''' Convert To 2D (Z is dropped)
    ''' </summary>
    <Extension>
    Public Function To2D(ByVal CnvPnt As Point3d) As Point2d
        Return New Point2d(CnvPnt.X, CnvPnt.Y)
    End Function

    ''' <summary>
    ''' To String X,Y,Z
    ''' </summary>
    <Extension>
    Public Function ToStringXYZ(ByVal CnvPnt As Point3d, Optional ByVal FmtStr As String = "") As String
        Return CnvPnt.X.ToString(FmtStr) & "," & CnvPnt.Y.ToString(FmtStr) & "," & CnvPnt.Z.ToString(FmtStr)
    End Function

    ''' <summary>
    ''' To String X,Y
    ''' </summary>
    <Extension>
    Public Function ToStringXY(ByVal CnvPnt As Point3d, Optional ByVal FmtStr As String = "") As String
        Return CnvPnt.X.ToString(FmtStr) & "," & CnvPnt.Y.ToString(FmtStr)
    End Function

    ''' <summary>
    ''' To String Y,X (e.g. latitude first for a geographic point)
    ''' </summary>
    Public Function ToStringYX(ByVal CnvPnt As Point3d, Optional ByVal FmtStr As String = "") As String
        Return CnvPnt.Y.ToString(FmtStr) & "," & CnvPnt.X.ToString(FmtStr)
    End Function

    ''' <summary>
    ''' Set From A String "X,Y[,Z]"
    ''' </summary>
    ''' <remarks>Missing or unreadable coordinates become 0; Nothing or an empty string leaves the point as it is.</remarks>
    <Extension>
    Public Sub SetByString(ByRef SetPnt As Point3d, ByVal PntStr As String)
        If PntStr Is Nothing OrElse PntStr.Trim.Length = 0 Then Exit Sub
        Dim CrdAry As String() = PntStr.Split(","c)
        Dim CrdVal(2) As Double
        For CrdIdx As Integer = 0 To Math.Min(2, CrdAry.Length - 1)
            CrdVal(CrdIdx) = ParseCoord(CrdAry(CrdIdx))
        Next
        SetPnt = New Point3d(CrdVal(0), CrdVal(1), CrdVal(2))
    End Sub

    ''' <summary>
    ''' Parse A List Of Points From A String
    ''' </summary>
    ''' <param name="PntStr">Points separated by white space, coordinates within a point by commas (as KML and GML write them)</param>
    ''' <param name="FmtStr">Order of the coordinates within a point, e.g. "X,Y,Z" or "Y,X"; coordinates not given are 0</param>
    Public Function PntParseStr(ByVal PntStr As String, ByVal FmtStr As String) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        If PntStr Is Nothing Then Return RetLst
        Dim FmtAry As String() = FmtStr.ToUpperInvariant.Split(","c)
        For Each PntTok As String In PntStr.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim CrdAry As String() = PntTok.Split(","c)
            Dim CrdVal(2) As Double
            For CrdIdx As Integer = 0 To Math.Min(FmtAry.Length, CrdAry.Length) - 1
                Select Case FmtAry(CrdIdx).Trim
                    Case "X" : CrdVal(0) = ParseCoord(CrdAry(CrdIdx))
                    Case "Y" : CrdVal(1) = ParseCoord(CrdAry(CrdIdx))
                    Case "Z" : CrdVal(2) = ParseCoord(CrdAry(CrdIdx))
                End Select
            Next
            RetLst.Add(New Point3d(CrdVal(0), CrdVal(1), CrdVal(2)))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Read One Coordinate, With A Point As Decimal Separator; Unreadable Text Gives 0
    ''' </summary>
    Private Function ParseCoord(ByVal CrdStr As String) As Double
        Dim RetVal As Double = 0.0
        Double.TryParse(CrdStr.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, RetVal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Lightweight Polyline Through The Points (not added to any drawing)
    ''' </summary>
    ''' <remarks>The polyline's elevation is the first point's Z; the caller sets Closed.</remarks>
    <Extension>
    Public Function ToPolyline(ByVal PntLst As List(Of Point3d)) As Polyline
        Dim RetPln As New Polyline(PntLst.Count)
        RetPln.SetDatabaseDefaults()
        For VtxIdx As Integer = 0 To PntLst.Count - 1
            RetPln.AddVertexAt(VtxIdx, To2D(PntLst(VtxIdx)), 0.0, 0.0, 0.0)
        Next
        If PntLst.Count > 0 Then RetPln.Elevation = PntLst(0).Z
        Return RetPln
    End Function

    ''' <summary>
    ''' Save The Points To A Text File, One "X,Y,Z" Line Each
    ''' </summary>
    Public Sub Save(ByVal PntLst As List(Of Point3d), ByVal FilNam As String)
        Using SavWrt As New StreamWriter(FilNam, False)
            For Each VtxOne As Point3d In PntLst
                SavWrt.WriteLine(ToStringXYZ(VtxOne, "R"))
            Next
        End Using
    End Sub

#End Region

#Region "Elevations"

    ''' <summary>
    ''' Set The Elevation (Z) Of A Point
    ''' </summary>
    <Extension>
    Public Sub SetElevAbsolute(ByRef SetPnt As Point3d, ByVal NewElv As Double)
        SetPnt = New Point3d(SetPnt.X, SetPnt.Y, NewElv)
    End Sub

    ''' <summary>
    ''' Set The Elevation Of A Point On The Grade Between Two Points
    ''' </summary>
    ''' <remarks>The point is projected in plan onto the line BegPnt-EndPnt and Z is interpolated there.</remarks>
    Public Sub SetElevOnGrade(ByRef SetPnt As Point3d, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d)
        Dim FotPnt As Point3d = SupGenMath.PntPerpendicular(BegPnt, EndPnt, SetPnt)
        SetPnt = New Point3d(SetPnt.X, SetPnt.Y, FotPnt.Z)
    End Sub

    ''' <summary>
    ''' Point Moved To An Elevation
    ''' </summary>
    Public Function Flattened(ByVal CnvPnt As Point3d, ByVal NewElv As Double) As Point3d
        Return New Point3d(CnvPnt.X, CnvPnt.Y, NewElv)
    End Function

    ''' <summary>
    ''' New List Of The Points Moved To An Elevation
    ''' </summary>
    Public Function Flattened(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst.Count)
        For Each VtxOne As Point3d In PntLst
            RetLst.Add(New Point3d(VtxOne.X, VtxOne.Y, NewElv))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Move Every Point Of The List To An Elevation (in place)
    ''' </summary>
    Public Sub Flatten(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double)
        For VtxIdx As Integer = 0 To PntLst.Count - 1
            PntLst(VtxIdx) = New Point3d(PntLst(VtxIdx).X, PntLst(VtxIdx).Y, NewElv)
        Next
    End Sub

    ''' <summary>
    ''' Slope To Another Point (rise over horizontal run, e.g. 0.05 for 5%)
    ''' </summary>
    Public Function SlopeTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Return SupGenMath.GradePerc(BegPnt, EndPnt) / 100.0
    End Function

    ''' <summary>
    ''' Lowest And Highest Point: Item 0 Is The Lowest, Item 1 The Highest
    ''' </summary>
    ''' <remarks>The first point found wins ties. An empty list gives an empty list.</remarks>
    Public Function HighLow(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Return RetLst
        Dim LowPnt As Point3d = PntLst(0)
        Dim HghPnt As Point3d = PntLst(0)
        For Each VtxOne As Point3d In PntLst
            If VtxOne.Z < LowPnt.Z Then LowPnt = VtxOne
            If VtxOne.Z > HghPnt.Z Then HghPnt = VtxOne
        Next
        RetLst.Add(LowPnt)
        RetLst.Add(HghPnt)
        Return RetLst
    End Function

    ''' <summary>
    ''' Remove The Points At Elevation Zero (in place)
    ''' </summary>
    Public Sub PurgeZero(ByRef PntLst As List(Of Point3d))
        PntLst.RemoveAll(Function(VtxOne) VtxOne.Z = 0.0)
    End Sub

#End Region

#Region "Locations"

    ''' <summary>
    ''' Point Half Way To Another
    ''' </summary>
    <Extension>
    Public Function HalfWayTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Point3d
        Return PartWayTo(BegPnt, EndPnt, 0.5)
    End Function

    ''' <summary>
    ''' Point Part Way To Another (0 gives BegPnt, 1 gives EndPnt, 0.25 a quarter of the way)
    ''' </summary>
    Public Function PartWayTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal PrtFac As Double) As Point3d
        Return New Point3d(BegPnt.X + (EndPnt.X - BegPnt.X) * PrtFac,
                           BegPnt.Y + (EndPnt.Y - BegPnt.Y) * PrtFac,
                           BegPnt.Z + (EndPnt.Z - BegPnt.Z) * PrtFac)
    End Function

    ''' <summary>
    ''' Distance To Another Point
    ''' </summary>
    ''' <param name="Use3D">True measures the slope distance, False the horizontal one</param>
    Public Function DistanceTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, Optional ByVal Use3D As Boolean = False) As Double
        Return SupGenMath.Distance(BegPnt, EndPnt, Use3D)
    End Function

    ''' <summary>
    ''' Point Moved A Tiny Distance In X And Y, So It No Longer Sits Exactly Over The Original
    ''' </summary>
    Public Function Nudged(ByVal CnvPnt As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(CnvPnt.X + DisVal, CnvPnt.Y + DisVal, CnvPnt.Z)
    End Function

    ''' <summary>
    ''' Point A Distance North
    ''' </summary>
    Public Function North(ByVal CnvPnt As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(CnvPnt.X, CnvPnt.Y + DisVal, CnvPnt.Z)
    End Function

    ''' <summary>
    ''' Point A Distance East
    ''' </summary>
    Public Function East(ByVal CnvPnt As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(CnvPnt.X + DisVal, CnvPnt.Y, CnvPnt.Z)
    End Function

    ''' <summary>
    ''' Point A Distance South
    ''' </summary>
    Public Function South(ByVal CnvPnt As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(CnvPnt.X, CnvPnt.Y - DisVal, CnvPnt.Z)
    End Function

    ''' <summary>
    ''' Point A Distance West
    ''' </summary>
    Public Function West(ByVal CnvPnt As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(CnvPnt.X - DisVal, CnvPnt.Y, CnvPnt.Z)
    End Function

    ''' <summary>
    ''' Point At An Azimuth (degrees, clockwise from north) And Horizontal Distance
    ''' </summary>
    Public Function PointPolar(ByVal BasPnt As Point3d, ByVal AziVal As Double, ByVal DisVal As Double) As Point3d
        Return SupGenMath.PntPolar(BasPnt, AziVal, DisVal)
    End Function

    ''' <summary>
    ''' Point At A Station Along The Line From BegPnt Toward EndPnt, Offset To The Left
    ''' </summary>
    ''' <param name="StaDis">Distance along the line from BegPnt</param>
    ''' <param name="OfsDis">Distance to the left of the line (negative goes right)</param>
    Public Function PointLeft(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal StaDis As Double, ByVal OfsDis As Double) As Point3d
        Dim LinAzi As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
        Dim StaPnt As Point3d = SupGenMath.PntPolar(BegPnt, LinAzi, StaDis)
        Return SupGenMath.PntPolar(StaPnt, LinAzi - 90.0, OfsDis)
    End Function

    ''' <summary>
    ''' Point With Each Coordinate Rounded To A Number Of Decimals
    ''' </summary>
    Public Function Rounded(ByVal CnvPnt As Point3d, ByVal NumDec As Integer) As Point3d
        Return New Point3d(Math.Round(CnvPnt.X, NumDec), Math.Round(CnvPnt.Y, NumDec), Math.Round(CnvPnt.Z, NumDec))
    End Function

    ''' <summary>
    ''' Point Scaled About A Base Point With A Factor Per Axis
    ''' </summary>
    Public Function ScaleBy(ByVal CnvPnt As Point3d, ByVal BasPnt As Point3d, ByVal SclFac As Scale3d) As Point3d
        Return New Point3d(BasPnt.X + (CnvPnt.X - BasPnt.X) * SclFac.X,
                           BasPnt.Y + (CnvPnt.Y - BasPnt.Y) * SclFac.Y,
                           BasPnt.Z + (CnvPnt.Z - BasPnt.Z) * SclFac.Z)
    End Function

#End Region

#Region "Lists"

    ''' <summary>
    ''' Extents Of A List Of Points
    ''' </summary>
    ''' <remarks>An empty list gives a new (unset) Extents3d.</remarks>
    <Extension>
    Public Function Extents(ByVal PntLst As IEnumerable(Of Point3d)) As Extents3d
        Dim RetExt As New Extents3d
        SupExtExtents3d.AddPoints(RetExt, New List(Of Point3d)(PntLst))
        Return RetExt
    End Function

    ''' <summary>
    ''' Points Of A List Lying Inside Extents (plan view, edges count as inside)
    ''' </summary>
    Public Function InteriorPts(ByVal PntLst As List(Of Point3d), ByVal LimExt As Extents3d) As List(Of Point3d)
        Return PntLst.FindAll(Function(VtxOne) SupExtExtents3d.Encloses(LimExt, VtxOne, True))
    End Function

    ''' <summary>
    ''' Check Add: Add The Point Unless The List Holds It Already
    ''' </summary>
    <Extension>
    Public Sub CheckAdd(ByRef WrkLst As List(Of Point3d), ByVal ChkPnt As Point3d)
        If WrkLst.IndexOf(ChkPnt) = -1 Then WrkLst.Add(ChkPnt)
    End Sub

    ''' <summary>
    ''' Purge Duplicate Points From List
    ''' </summary>
    ''' <param name="KepOrd">True keeps the first occurrences in their original order, False leaves the list sorted by X, Y and Z</param>
    ''' <remarks>ChkPts is replaced only when something was removed.</remarks>
    Public Sub PurgeDups(ByRef ChkPts As List(Of Point3d), Optional ByVal KepOrd As Boolean = False)
        If ChkPts.Count > 1 Then
            Dim SrtLst As New List(Of Point3d)(ChkPts)
            SrtLst.Sort(AddressOf Point3dByXY)
            ' After sorting, equal points are adjacent, so comparing with the last kept point drops every repeat.
            Dim RetLst As New List(Of Point3d)(New Point3d() {SrtLst(0)})
            Dim LstPnt As Point3d = RetLst(0)
            For Each PntOne As Point3d In SrtLst
                If PntOne.Equals(LstPnt) Then Continue For
                RetLst.Add(PntOne)
                LstPnt = PntOne
            Next
            If RetLst.Count < SrtLst.Count Then
                If KepOrd Then
                    Dim KepSet As New HashSet(Of Point3d)(RetLst)
                    Dim KepLst As New List(Of Point3d)(RetLst.Count)
                    For Each VtxOne As Point3d In ChkPts
                        ' Each point is taken off the set once kept, so only its first occurrence survives.
                        If KepSet.Remove(VtxOne) Then KepLst.Add(VtxOne)
                    Next
                    ChkPts = KepLst
                Else
                    ChkPts = RetLst
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Point Of The List Nearest A Location In Plan
    ''' </summary>
    ''' <param name="RnkIdx">0 gives the nearest point, 1 the second nearest, and so on</param>
    <Extension>
    Public Function ClosestTo(ByVal PntLst As List(Of Point3d), ByVal ChkPnt As Point3d, Optional ByVal RnkIdx As Integer = 0) As Point3d
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Return New Point3d
        Dim SrtLst As New List(Of Point3d)(PntLst)
        SortByDist(SrtLst, ChkPnt)
        Return SrtLst(Math.Max(0, Math.Min(RnkIdx, SrtLst.Count - 1)))
    End Function

    ''' <summary>
    ''' Sort The Points By Plan Distance From A Location, Nearest First (in place)
    ''' </summary>
    Public Sub SortByDist(ByRef PntLst As List(Of Point3d), ByVal RefPnt As Point3d)
        ' OrderBy is a stable sort, so points at equal distance keep their order.
        Dim SrtLst As List(Of Point3d) = PntLst.OrderBy(Function(VtxOne) SupGenMath.Distance(RefPnt, VtxOne, False)).ToList
        PntLst.Clear()
        PntLst.AddRange(SrtLst)
    End Sub

    ''' <summary>
    ''' New List Of A Ring: Trailing Points That Repeat The First (within a tolerance) Are Dropped,
    ''' Then The First Point Is Added Again At The End When AddEnd Is True
    ''' </summary>
    ''' <param name="AddEnd">True returns the ring closed by its first point, False open</param>
    ''' <param name="TolVal">Plan distance within which a last point repeats the first</param>
    <Extension>
    Public Function Closed(ByVal PntLst As List(Of Point3d), ByVal AddEnd As Boolean, Optional ByVal TolVal As Double = 0.00000001) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        While RetLst.Count > 1 AndAlso SupGenMath.Distance(RetLst(0), RetLst(RetLst.Count - 1), False) <= TolVal
            RetLst.RemoveAt(RetLst.Count - 1)
        End While
        If AddEnd AndAlso RetLst.Count > 1 Then RetLst.Add(RetLst(0))
        Return RetLst
    End Function

    ''' <summary>
    ''' Average Point
    ''' </summary>
    Public Function Average(ByVal PntLst As List(Of Point3d)) As Point3d
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Return New Point3d
        Dim SumX, SumY, SumZ As Double
        For Each VtxOne As Point3d In PntLst
            SumX += VtxOne.X : SumY += VtxOne.Y : SumZ += VtxOne.Z
        Next
        Return New Point3d(SumX / PntLst.Count, SumY / PntLst.Count, SumZ / PntLst.Count)
    End Function

    ''' <summary>
    ''' Centroid Of A Polygon By The Chosen Method
    ''' </summary>
    ''' <remarks>
    ''' Average: mean of the vertices. Median: median X, Y and Z. Standard: centroid of the area
    ''' (the vertex mean when the area is zero). Extents: centre of the extents. AlwaysInside: the
    ''' area centroid when it lies inside, otherwise the middle of the widest inside stretch of the
    ''' horizontal line through it. A repeated closing point is ignored; Z is the vertex mean
    ''' except for Median.
    ''' </remarks>
    <Extension>
    Public Function Centroid(ByVal PntLst As IEnumerable(Of Point3d), Optional ByVal CenMth As CentroidMethod = CentroidMethod.Standard) As Point3d
        Dim VtxLst As List(Of Point3d) = Closed(New List(Of Point3d)(PntLst), False, 0.0)
        If VtxLst.Count = 0 Then Return New Point3d
        Dim AvgPnt As Point3d = Average(VtxLst)
        Select Case CenMth
            Case CentroidMethod.Average
                Return AvgPnt
            Case CentroidMethod.Median
                Return New Point3d(Median(VtxLst.Select(Function(V) V.X)), Median(VtxLst.Select(Function(V) V.Y)), Median(VtxLst.Select(Function(V) V.Z)))
            Case CentroidMethod.Extents
                Dim CurExt As Extents3d = Extents(VtxLst)
                Return New Point3d((CurExt.MinPoint.X + CurExt.MaxPoint.X) / 2.0, (CurExt.MinPoint.Y + CurExt.MaxPoint.Y) / 2.0, AvgPnt.Z)
            Case CentroidMethod.AlwaysInside
                Dim CenPnt As Point3d = AreaCentroid(VtxLst, AvgPnt)
                If VtxLst.Count < 3 OrElse Encloses(VtxLst, CenPnt) Then Return CenPnt
                Return InsidePoint(VtxLst, CenPnt)
            Case Else
                Return AreaCentroid(VtxLst, AvgPnt)
        End Select
    End Function

    ''' <summary>
    ''' Centroid Of The Polygon's Area; The Vertex Mean When The Area Is Zero
    ''' </summary>
    Private Function AreaCentroid(ByVal VtxLst As List(Of Point3d), ByVal AvgPnt As Point3d) As Point3d
        Dim SumA, SumX, SumY As Double
        ' Coordinates are taken relative to the mean to keep precision with large survey values.
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            Dim PntA As Point3d = VtxLst(VtxIdx)
            Dim PntB As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count)
            Dim AX As Double = PntA.X - AvgPnt.X, AY As Double = PntA.Y - AvgPnt.Y
            Dim BX As Double = PntB.X - AvgPnt.X, BY As Double = PntB.Y - AvgPnt.Y
            Dim CrsVal As Double = AX * BY - BX * AY
            SumA += CrsVal
            SumX += (AX + BX) * CrsVal
            SumY += (AY + BY) * CrsVal
        Next
        If Math.Abs(SumA) < 0.000000000001 Then Return AvgPnt
        Return New Point3d(AvgPnt.X + SumX / (3.0 * SumA), AvgPnt.Y + SumY / (3.0 * SumA), AvgPnt.Z)
    End Function

    ''' <summary>
    ''' Middle Of The Widest Inside Stretch Of The Horizontal Line Through A Point
    ''' </summary>
    Private Function InsidePoint(ByVal VtxLst As List(Of Point3d), ByVal CenPnt As Point3d) As Point3d
        Dim CrsLst As New List(Of Double)
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            Dim PntA As Point3d = VtxLst(VtxIdx)
            Dim PntB As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count)
            ' Half-open test, so a vertex on the line is counted once.
            If (PntA.Y > CenPnt.Y) <> (PntB.Y > CenPnt.Y) Then
                CrsLst.Add(PntA.X + (CenPnt.Y - PntA.Y) * (PntB.X - PntA.X) / (PntB.Y - PntA.Y))
            End If
        Next
        CrsLst.Sort()
        Dim BstWid As Double = -1.0, BstMid As Double = CenPnt.X
        ' Crossings pair up as entry and exit, so each pair bounds an inside stretch.
        For CrsIdx As Integer = 0 To CrsLst.Count - 2 Step 2
            Dim CurWid As Double = CrsLst(CrsIdx + 1) - CrsLst(CrsIdx)
            If CurWid > BstWid Then
                BstWid = CurWid
                BstMid = (CrsLst(CrsIdx) + CrsLst(CrsIdx + 1)) / 2.0
            End If
        Next
        Return New Point3d(BstMid, CenPnt.Y, CenPnt.Z)
    End Function

    ''' <summary>
    ''' Median Of A Set Of Values (mean of the two middle ones for an even count)
    ''' </summary>
    Private Function Median(ByVal ValSeq As IEnumerable(Of Double)) As Double
        Dim ValLst As List(Of Double) = ValSeq.OrderBy(Function(V) V).ToList
        If ValLst.Count = 0 Then Return 0.0
        Dim MidIdx As Integer = ValLst.Count \ 2
        If ValLst.Count Mod 2 = 1 Then Return ValLst(MidIdx)
        Return (ValLst(MidIdx - 1) + ValLst(MidIdx)) / 2.0
    End Function

    ''' <summary>
    ''' Signed Plan Area (positive counterclockwise, negative clockwise)
    ''' </summary>
    Public Function Area(ByVal PntLst As List(Of Point3d)) As Double
        If PntLst Is Nothing OrElse PntLst.Count < 3 Then Return 0.0
        Dim SumVal As Double = 0.0
        Dim OrgPnt As Point3d = PntLst(0)
        For VtxIdx As Integer = 0 To PntLst.Count - 1
            Dim PntA As Point3d = PntLst(VtxIdx)
            Dim PntB As Point3d = PntLst((VtxIdx + 1) Mod PntLst.Count)
            SumVal += (PntA.X - OrgPnt.X) * (PntB.Y - OrgPnt.Y) - (PntB.X - OrgPnt.X) * (PntA.Y - OrgPnt.Y)
        Next
        Return SumVal / 2.0
    End Function

    ''' <summary>
    ''' Length Along The Points
    ''' </summary>
    ''' <param name="Use3D">True sums slope distances, False plan distances</param>
    Public Function Length(ByVal PntLst As List(Of Point3d), Optional ByVal Use3D As Boolean = False) As Double
        Dim RetVal As Double = 0.0
        For VtxIdx As Integer = 1 To PntLst.Count - 1
            RetVal += SupGenMath.Distance(PntLst(VtxIdx - 1), PntLst(VtxIdx), Use3D)
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' First Point
    ''' </summary>
    Public Function First(ByVal PntLst As List(Of Point3d)) As Point3d
        Return PntLst(0)
    End Function

    ''' <summary>
    ''' Last Point
    ''' </summary>
    Public Function Last(ByVal PntLst As List(Of Point3d)) As Point3d
        Return PntLst(PntLst.Count - 1)
    End Function

    ''' <summary>
    ''' New List In Reverse Order
    ''' </summary>
    Public Function Reversed(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        RetLst.Reverse()
        Return RetLst
    End Function

    ''' <summary>
    ''' New List Without Its First And Last Points
    ''' </summary>
    Public Function EndsStriped(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        If PntLst.Count <= 2 Then Return New List(Of Point3d)
        Return PntLst.GetRange(1, PntLst.Count - 2)
    End Function

    ''' <summary>
    ''' Index Of The First Point With The Plan Position Given, Or -1
    ''' </summary>
    <Extension>
    Public Function IndexOf(ByVal PntLst As List(Of Point3d), ByVal ChkPnt As Point2d) As Integer
        For VtxIdx As Integer = 0 To PntLst.Count - 1
            If To2D(PntLst(VtxIdx)).IsEqualTo(ChkPnt) Then Return VtxIdx
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Points Of The Second List That The First Also Holds
    ''' </summary>
    Public Function Contains(ByVal PntLst As List(Of Point3d), ByVal ChkLst As List(Of Point3d)) As List(Of Point3d)
        Return ChkLst.FindAll(Function(VtxOne) PntLst.Contains(VtxOne))
    End Function

    ''' <summary>
    ''' Insert A Point Into The First Segment It Lies On (plan view), Unless It Is Already A Vertex
    ''' </summary>
    ''' <remarks>A point on no segment is left out.</remarks>
    Public Sub InsertOnline(ByRef PntLst As List(Of Point3d), ByVal NewPnt As Point3d)
        For Each VtxOne As Point3d In PntLst
            If SupGenMath.PntEqual(VtxOne, NewPnt, False, 0.000001) Then Exit Sub
        Next
        For VtxIdx As Integer = 1 To PntLst.Count - 1
            Dim BegPnt As Point3d = PntLst(VtxIdx - 1)
            Dim EndPnt As Point3d = PntLst(VtxIdx)
            Dim FotPnt As Point3d = SupGenMath.PntPerpendicular(BegPnt, EndPnt, NewPnt)
            Dim SegLen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
            If SupGenMath.Distance(FotPnt, NewPnt, False) <= 0.000001 AndAlso
               SupGenMath.Distance(BegPnt, FotPnt, False) <= SegLen AndAlso SupGenMath.Distance(FotPnt, EndPnt, False) <= SegLen Then
                PntLst.Insert(VtxIdx, NewPnt)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' New List Without Those Points Of RemLst That Lie In Line (plan view) With Their Neighbours
    ''' </summary>
    ''' <remarks>End points have one neighbour and are always kept.</remarks>
    Public Function RemoveInline(ByVal PntLst As List(Of Point3d), ByVal RemLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        Dim VtxIdx As Integer = 1
        While VtxIdx < RetLst.Count - 1
            Dim CurPnt As Point3d = RetLst(VtxIdx)
            If RemLst.Contains(CurPnt) Then
                Dim FotPnt As Point3d = SupGenMath.PntPerpendicular(RetLst(VtxIdx - 1), RetLst(VtxIdx + 1), CurPnt)
                If SupGenMath.Distance(FotPnt, CurPnt, False) <= 0.000001 Then
                    RetLst.RemoveAt(VtxIdx)
                    Continue While
                End If
            End If
            VtxIdx += 1
        End While
        Return RetLst
    End Function

    ''' <summary>
    ''' New List With Points Added So No Segment Is Longer Than A Distance (plan view)
    ''' </summary>
    ''' <remarks>Added points are evenly spaced along each long segment with Z interpolated.</remarks>
    Public Function Densified(ByVal PntLst As List(Of Point3d), ByVal MaxDis As Double) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        If PntLst.Count = 0 Then Return RetLst
        RetLst.Add(PntLst(0))
        For VtxIdx As Integer = 1 To PntLst.Count - 1
            Dim BegPnt As Point3d = PntLst(VtxIdx - 1)
            Dim EndPnt As Point3d = PntLst(VtxIdx)
            Dim SegLen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
            If MaxDis > 0.0 AndAlso SegLen > MaxDis Then
                Dim PrtCnt As Integer = CInt(Math.Ceiling(SegLen / MaxDis))
                For PrtIdx As Integer = 1 To PrtCnt - 1
                    RetLst.Add(PartWayTo(BegPnt, EndPnt, PrtIdx / PrtCnt))
                Next
            End If
            RetLst.Add(EndPnt)
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Weed Vertices
    ''' </summary>
    ''' <param name="DefAng">Deflection in degrees below which a vertex may go</param>
    ''' <param name="MinDis">A vertex closer than this to the last kept vertex always goes</param>
    ''' <param name="MaxDis">A low-deflection vertex goes only while the span it leaves stays within this</param>
    ''' <remarks>The first and last points stay. The list is changed in place.</remarks>
    Public Sub Weed(ByVal PntLst As List(Of Point3d), ByVal DefAng As Double, ByVal MinDis As Double, ByVal MaxDis As Double)
        If PntLst.Count < 3 Then Exit Sub
        Dim KepLst As New List(Of Point3d) From {PntLst(0)}
        For VtxIdx As Integer = 1 To PntLst.Count - 2
            Dim KepPnt As Point3d = KepLst(KepLst.Count - 1)
            Dim CurPnt As Point3d = PntLst(VtxIdx)
            Dim NxtPnt As Point3d = PntLst(VtxIdx + 1)
            If SupGenMath.Distance(KepPnt, CurPnt, False) < MinDis Then Continue For
            ' Deflection is the change of direction at the vertex, 0 for a straight run.
            Dim DefVal As Double = SupGenMath.AngleInt(CurPnt, KepPnt, NxtPnt)
            DefVal = 180.0 - DefVal
            If DefVal < DefAng AndAlso SupGenMath.Distance(KepPnt, NxtPnt, False) <= MaxDis Then Continue For
            KepLst.Add(CurPnt)
        Next
        KepLst.Add(PntLst(PntLst.Count - 1))
        PntLst.Clear()
        PntLst.AddRange(KepLst)
    End Sub

    ''' <summary>
    ''' Bisector Rays From Every Vertex Of A Ring
    ''' </summary>
    ''' <param name="PntLst">Ring vertices (a repeated closing point is ignored)</param>
    ''' <param name="OfsDis">Length of each ray</param>
    ''' <param name="RgtSid">True casts the rays to the right of the travel direction, False to the left (outside a clockwise ring)</param>
    ''' <returns>One segment per vertex, from the vertex along the bisector of its corner; Z stays the vertex's</returns>
    Public Function Bisectors(ByVal PntLst As List(Of Point3d), ByVal OfsDis As Double, ByVal RgtSid As Boolean) As List(Of Segment)
        Dim RetLst As New List(Of Segment)
        Dim VtxLst As List(Of Point3d) = Closed(PntLst, False, 0.00000001)
        If VtxLst.Count < 3 Then Return RetLst
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            Dim PrvPnt As Point3d = VtxLst((VtxIdx + VtxLst.Count - 1) Mod VtxLst.Count)
            Dim CurPnt As Point3d = VtxLst(VtxIdx)
            Dim NxtPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count)
            ' The bisector bearing is the mean of the incoming and outgoing bearings turned 90°.
            Dim AziIn As Double = SupGenMath.Azimuth(PrvPnt, CurPnt)
            Dim AziOut As Double = SupGenMath.Azimuth(CurPnt, NxtPnt)
            Dim TrnVal As Double = SupGenMath.AzimuthNormal(AziOut - AziIn + 180.0) - 180.0
            Dim MidAzi As Double = AziIn + TrnVal / 2.0
            Dim RayAzi As Double = If(RgtSid, MidAzi + 90.0, MidAzi - 90.0)
            RetLst.Add(New Segment(CurPnt, SupGenMath.PntPolar(CurPnt, RayAzi, OfsDis)))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Convex Hull By Graham Scan (plan view, counterclockwise, no repeated closing point)
    ''' </summary>
    Public Function HullGraham(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim SrcLst As New List(Of Point3d)(PntLst)
        PurgeDups(SrcLst, False)
        If SrcLst.Count < 3 Then Return SrcLst
        ' The pivot is the lowest point, leftmost on ties; the rest are sorted by angle about it.
        Dim PvtPnt As Point3d = SrcLst.OrderBy(Function(V) V.Y).ThenBy(Function(V) V.X).First()
        SrcLst.Remove(PvtPnt)
        Dim SrtLst As List(Of Point3d) = SrcLst.OrderBy(Function(V) Math.Atan2(V.Y - PvtPnt.Y, V.X - PvtPnt.X)) _
                                               .ThenBy(Function(V) SupGenMath.Distance(PvtPnt, V, False)).ToList
        Dim HulLst As New List(Of Point3d) From {PvtPnt}
        For Each CurPnt As Point3d In SrtLst
            ' Points that make a clockwise or straight turn are popped off the hull.
            While HulLst.Count >= 2 AndAlso TurnCross(HulLst(HulLst.Count - 2), HulLst(HulLst.Count - 1), CurPnt) <= 0.0
                HulLst.RemoveAt(HulLst.Count - 1)
            End While
            HulLst.Add(CurPnt)
        Next
        Return HulLst
    End Function

    ''' <summary>
    ''' Convex Hull By Jarvis March (plan view, counterclockwise, no repeated closing point)
    ''' </summary>
    Public Function HullJarvis(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim SrcLst As New List(Of Point3d)(PntLst)
        PurgeDups(SrcLst, False)
        If SrcLst.Count < 3 Then Return SrcLst
        Dim HulLst As New List(Of Point3d)
        ' Start from the leftmost point, lowest on ties, which is always on the hull.
        Dim StrPnt As Point3d = SrcLst.OrderBy(Function(V) V.X).ThenBy(Function(V) V.Y).First()
        Dim CurPnt As Point3d = StrPnt
        Do
            HulLst.Add(CurPnt)
            Dim CndPnt As Point3d = If(SrcLst(0).Equals(CurPnt), SrcLst(1), SrcLst(0))
            For Each ChkPnt As Point3d In SrcLst
                If ChkPnt.Equals(CurPnt) Then Continue For
                Dim CrsVal As Double = TurnCross(CurPnt, CndPnt, ChkPnt)
                ' A point clockwise of the candidate wraps tighter; on a straight line the farther one is taken.
                If CrsVal < 0.0 OrElse (CrsVal = 0.0 AndAlso SupGenMath.Distance(CurPnt, ChkPnt, False) > SupGenMath.Distance(CurPnt, CndPnt, False)) Then
                    CndPnt = ChkPnt
                End If
            Next
            CurPnt = CndPnt
        Loop Until CurPnt.Equals(StrPnt) OrElse HulLst.Count > SrcLst.Count
        Return HulLst
    End Function

    ''' <summary>
    ''' Cross Product Of The Turn A-B-C In Plan (positive counterclockwise)
    ''' </summary>
    Private Function TurnCross(ByVal PntA As Point3d, ByVal PntB As Point3d, ByVal PntC As Point3d) As Double
        Return (PntB.X - PntA.X) * (PntC.Y - PntA.Y) - (PntB.Y - PntA.Y) * (PntC.X - PntA.X)
    End Function

#End Region

#Region "IComparable"

    ''' <summary>
    ''' Compare Two Point3d By X, Y (then Z)
    ''' </summary>
    Public Function Point3dByXY(ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Integer
        Dim RetVal As Integer = PntOne.X.CompareTo(PntTwo.X)
        If RetVal = 0 Then RetVal = PntOne.Y.CompareTo(PntTwo.Y)
        If RetVal = 0 Then RetVal = PntOne.Z.CompareTo(PntTwo.Z)
        Return RetVal
    End Function

    ''' <summary>
    ''' Compare Two Point3d By Y, X (then Z)
    ''' </summary>
    Public Function Point3dByYX(ByVal PntOne As Point3d, ByVal PntTwo As Point3d) As Integer
        Dim RetVal As Integer = PntOne.Y.CompareTo(PntTwo.Y)
        If RetVal = 0 Then RetVal = PntOne.X.CompareTo(PntTwo.X)
        If RetVal = 0 Then RetVal = PntOne.Z.CompareTo(PntTwo.Z)
        Return RetVal
    End Function

#End Region

#Region "Point Lists"

    ''' <summary>A copy of the points in order of X, then Y (then Z).</summary>
    <Extension()>
    Public Function Ordered(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        RetLst.Sort(AddressOf Point3dByXY)
        Return RetLst
    End Function

    ''' <summary>
    ''' A copy of the points turned about a base point by an angle in degrees, clockwise like an
    ''' azimuth (90 turns north into east); elevations are kept.
    ''' </summary>
    <Extension()>
    Public Function Rotated(ByVal PntLst As List(Of Point3d), ByVal BasPnt As Point3d, ByVal AngDeg As Double) As List(Of Point3d)
        Dim AngRad As Double = -AngDeg * Math.PI / 180.0
        Dim BasFlt As New Point3d(BasPnt.X, BasPnt.Y, 0)
        Dim RetLst As New List(Of Point3d)
        For Each CurPnt As Point3d In PntLst
            Dim RotPnt As Point3d = New Point3d(CurPnt.X, CurPnt.Y, 0).RotateBy(AngRad, Vector3d.ZAxis, BasFlt)
            RetLst.Add(New Point3d(RotPnt.X, RotPnt.Y, CurPnt.Z))
        Next
        Return RetLst
    End Function

#End Region

#Region "Extents"
    ''' <summary>The lower and upper corners (X, Y and Z) of a list of points.</summary>
    Public Sub PntExtents(ByVal PntLst As List(Of Point3d), ByRef PntMin As Point3d, ByRef PntMax As Point3d)
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Exit Sub
        PntMin = New Point3d(PntLst.Min(Function(p) p.X), PntLst.Min(Function(p) p.Y), PntLst.Min(Function(p) p.Z))
        PntMax = New Point3d(PntLst.Max(Function(p) p.X), PntLst.Max(Function(p) p.Y), PntLst.Max(Function(p) p.Z))
    End Sub
#End Region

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

#Region "Point Lists"
    ''' <summary>A copy of the points with every coordinate multiplied by SclFac (about the origin).</summary>
    <Extension>
    Public Function Scaled(ByVal PntLst As List(Of Point3d), ByVal SclFac As Double) As List(Of Point3d)
        Return PntLst.Select(Function(p) New Point3d(p.X * SclFac, p.Y * SclFac, p.Z * SclFac)).ToList
    End Function

    ''' <summary>
    ''' Face list of a plan (XY) Delaunay triangulation of the points, in mesh form: 3 and the three
    ''' point indices per face (e.g. 3,0,1,2,3,1,3,2). Points repeated in plan are used once.
    ''' </summary>
    <Extension>
    Public Function MeshIndex(ByVal PntLst As List(Of Point3d)) As List(Of Integer)
        Dim RetVal As New List(Of Integer)
        If PntLst.Count < 3 Then Return RetVal
        Dim MinX As Double = PntLst.Min(Function(p) p.X), MaxX As Double = PntLst.Max(Function(p) p.X)
        Dim MinY As Double = PntLst.Min(Function(p) p.Y), MaxY As Double = PntLst.Max(Function(p) p.Y)
        Dim DltMax As Double = Math.Max(Math.Max(MaxX - MinX, MaxY - MinY), 1.0) * 20.0
        Dim MidX As Double = (MinX + MaxX) / 2, MidY As Double = (MinY + MaxY) / 2
        ' Bowyer-Watson: start from a triangle around all points (indices -1, -2, -3).
        Dim VtxX As New Dictionary(Of Integer, Double), VtxY As New Dictionary(Of Integer, Double)
        VtxX(-1) = MidX - DltMax : VtxY(-1) = MidY - DltMax
        VtxX(-2) = MidX : VtxY(-2) = MidY + DltMax
        VtxX(-3) = MidX + DltMax : VtxY(-3) = MidY - DltMax
        Dim TriLst As New List(Of Integer())
        TriLst.Add(New Integer() {-1, -2, -3})
        Dim PlnSet As New HashSet(Of String)
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim CurPnt As Point3d = PntLst(PntIdx)
            If Not PlnSet.Add(CurPnt.X.ToString("R") & "," & CurPnt.Y.ToString("R")) Then Continue For
            VtxX(PntIdx) = CurPnt.X : VtxY(PntIdx) = CurPnt.Y
            Dim BadLst As List(Of Integer()) = TriLst.Where(Function(t) InCircle(VtxX, VtxY, t, CurPnt.X, CurPnt.Y)).ToList
            Dim EdgPnt As New Dictionary(Of String, Integer())
            Dim EdgNum As New Dictionary(Of String, Integer)
            For Each BadTri As Integer() In BadLst
                For EdgIdx As Integer = 0 To 2
                    Dim EdgA As Integer = BadTri(EdgIdx), EdgB As Integer = BadTri((EdgIdx + 1) Mod 3)
                    Dim EdgKey As String = Math.Min(EdgA, EdgB) & "," & Math.Max(EdgA, EdgB)
                    If EdgNum.ContainsKey(EdgKey) Then
                        EdgNum(EdgKey) += 1
                    Else
                        EdgNum(EdgKey) = 1
                        EdgPnt(EdgKey) = New Integer() {EdgA, EdgB}
                    End If
                Next
                TriLst.Remove(BadTri)
            Next
            ' The hole's outline (edges of one removed triangle only) is joined to the new point.
            For Each EdgKey As String In EdgNum.Keys
                If EdgNum(EdgKey) = 1 Then TriLst.Add(New Integer() {EdgPnt(EdgKey)(0), EdgPnt(EdgKey)(1), PntIdx})
            Next
        Next
        For Each CurTri As Integer() In TriLst
            If CurTri.Min < 0 Then Continue For
            ' Faces are given counter-clockwise in plan.
            Dim CrsVal As Double = (VtxX(CurTri(1)) - VtxX(CurTri(0))) * (VtxY(CurTri(2)) - VtxY(CurTri(0))) - (VtxY(CurTri(1)) - VtxY(CurTri(0))) * (VtxX(CurTri(2)) - VtxX(CurTri(0)))
            If Math.Abs(CrsVal) < 0.000000000001 Then Continue For
            RetVal.Add(3)
            If CrsVal > 0 Then RetVal.AddRange(CurTri) Else RetVal.AddRange(New Integer() {CurTri(0), CurTri(2), CurTri(1)})
        Next
        Return RetVal
    End Function

    ''' <summary>True when the point lies inside the circle through the triangle's corners.</summary>
    Private Function InCircle(ByVal VtxX As Dictionary(Of Integer, Double), ByVal VtxY As Dictionary(Of Integer, Double), ByVal CurTri As Integer(), ByVal PntX As Double, ByVal PntY As Double) As Boolean
        Dim AX As Double = VtxX(CurTri(0)) - PntX, AY As Double = VtxY(CurTri(0)) - PntY
        Dim BX As Double = VtxX(CurTri(1)) - PntX, BY As Double = VtxY(CurTri(1)) - PntY
        Dim CX As Double = VtxX(CurTri(2)) - PntX, CY As Double = VtxY(CurTri(2)) - PntY
        Dim DetVal As Double = (AX * AX + AY * AY) * (BX * CY - CX * BY) - (BX * BX + BY * BY) * (AX * CY - CX * AY) + (CX * CX + CY * CY) * (AX * BY - BX * AY)
        Dim OrnVal As Double = (VtxX(CurTri(1)) - VtxX(CurTri(0))) * (VtxY(CurTri(2)) - VtxY(CurTri(0))) - (VtxY(CurTri(1)) - VtxY(CurTri(0))) * (VtxX(CurTri(2)) - VtxX(CurTri(0)))
        Return If(OrnVal > 0, DetVal > 0, DetVal < 0)
    End Function
#End Region

End Module
