Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Helpers for lists of survey points: finding a point by name, object or place, its location,
''' the fields of the list and a check before the points are posted.
''' </summary>
Public Module PointList

#Region "Search"

    ''' <summary>The index of the point with this name (number), or -1.</summary>
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntNam As String) As Integer
        If PntNam Is Nothing Then Return -1
        Return PntLst.FindIndex(Function(p) p.Point = PntNam.Trim)
    End Function

    ''' <summary>The index of the point drawn by this object, or -1.</summary>
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntOid As ObjectId) As Integer
        Return PntLst.FindIndex(Function(p) p.ObjectId = PntOid)
    End Function

    ''' <summary>The index of the point at this place in plan, or -1.</summary>
    Public Function IndexOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntLoc As Point3d) As Integer
        Return PntLst.FindIndex(Function(p) SupExtPoint3d.FuzzEquals(p.Location, PntLoc, False))
    End Function

    ''' <summary>The location of the point with this name; the origin (not IsValid) when there is none.</summary>
    Public Function LocationOf(ByVal PntLst As List(Of SurveyPoint), ByVal PntNam As String) As Point3d
        Dim PntIdx As Integer = IndexOf(PntLst, PntNam)
        If PntIdx < 0 Then Return Point3d.Origin
        Return PntLst(PntIdx).Location
    End Function

    ''' <summary>The locations of all the points, in list order.</summary>
    Public Function Locations(ByVal PntLst As List(Of SurveyPoint)) As List(Of Point3d)
        Return PntLst.Select(Function(p) p.Location).ToList()
    End Function

#End Region

#Region "Fields"

    ''' <summary>True when any point carries extended data.</summary>
    Public Function HasExtended(ByVal PntLst As List(Of SurveyPoint)) As Boolean
        Return PntLst.Any(Function(p) p.Extended IsNot Nothing AndAlso p.Extended.Count > 0)
    End Function

    ''' <summary>
    ''' The field names of the list: Point, Northing, Easting, Elevation and Description (left out
    ''' with ExtOnl), then every extended key in the order first met.
    ''' </summary>
    Public Function FieldList(ByVal PntLst As List(Of SurveyPoint), ByVal ExtOnl As Boolean) As List(Of String)
        Dim RetLst As New List(Of String)
        If Not ExtOnl Then RetLst.AddRange({"Point", "Northing", "Easting", "Elevation", "Description"})
        For Each CurPnt As SurveyPoint In PntLst
            If CurPnt.Extended Is Nothing Then Continue For
            For Each ExtKey As String In CurPnt.Extended.Keys
                If Not RetLst.Contains(ExtKey) Then RetLst.Add(ExtKey)
            Next
        Next
        Return RetLst
    End Function

#End Region

#Region "Audit"

    ''' <summary>
    ''' Readies new points for posting: names are trimmed, and a point without a name or with a
    ''' name already used earlier in the list is set to "&lt;Auto&gt;", so that Points.Add numbers it;
    ''' missing descriptions become empty.
    ''' </summary>
    Public Sub Audit(ByVal PntLst As List(Of SurveyPoint))
        Dim UsdNam As New HashSet(Of String)
        For Each CurPnt As SurveyPoint In PntLst
            If CurPnt.RawDescription Is Nothing Then CurPnt.RawDescription = ""
            Dim PntNam As String = If(CurPnt.Point, "").Trim
            If PntNam.Length = 0 OrElse (PntNam <> "<Auto>" AndAlso UsdNam.Contains(PntNam)) Then PntNam = "<Auto>"
            If PntNam <> "<Auto>" Then UsdNam.Add(PntNam)
            CurPnt.Point = PntNam
        Next
    End Sub

#End Region

End Module
