Imports Teigha.Geometry

''' <summary>
''' Makes plan circular arcs (CircularArc3d) from the parts a survey call gives. The arcs run from
''' the begin point to the end point; a clockwise one has its normal pointing down.
''' </summary>
''' <remarks>Deltas are degrees; ClkWis True turns right (clockwise), as ArcDirFromBulge and
''' TurnFromString give it.</remarks>
Public Module CircularArcBy

#Region "Helpers"

    ''' <summary>The arc about CenPnt from BegPnt sweeping DelRad (radians), turning as ClkWis says.</summary>
    Private Function ArcAbout(ByVal CenPnt As Point3d, ByVal BegPnt As Point3d, ByVal DelRad As Double, ByVal ClkWis As Boolean) As CircularArc3d
        Dim NrmVec As Vector3d = If(ClkWis, Vector3d.ZAxis.Negate(), Vector3d.ZAxis)
        Dim RefVec As Vector3d = CenPnt.GetVectorTo(BegPnt)
        Return New CircularArc3d(CenPnt, NrmVec, RefVec, RefVec.Length, 0.0, DelRad)
    End Function

    ''' <summary>The arc from BegPnt, tangent to the line from BacPnt through BegPnt, of radius and delta.</summary>
    Private Function ArcOnTangent(ByVal BegPnt As Point3d, ByVal BacPnt As Point3d, ByVal RadLen As Double, ByVal DelRad As Double, ByVal ClkWis As Boolean) As CircularArc3d
        ' The centre lies square off the tangent: to the right for a clockwise turn.
        Dim TanAzi As Double = SupGenMath.Azimuth(BacPnt, BegPnt)
        Dim CenPnt As Point3d = SupGenMath.PntPolar(BegPnt, TanAzi + If(ClkWis, 90.0, -90.0), RadLen, BegPnt.Z)
        Return ArcAbout(CenPnt, BegPnt, DelRad, ClkWis)
    End Function

#End Region

#Region "Factories"

    ''' <summary>The arc between two points with a polyline bulge (tan of a quarter of the delta).</summary>
    Public Function ChordBulge(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal BulFac As Double, ByVal ClkWis As Boolean) As CircularArc3d
        Dim ChdLen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
        Dim DelRad As Double = 4 * Math.Atan(Math.Abs(BulFac))
        Dim RadLen As Double = ChdLen / (2 * Math.Sin(DelRad / 2))
        ' From the chord's middle the centre lies r cos(delta / 2) square off the chord: right of it
        ' for a clockwise arc (left past a half circle, where the cosine turns negative).
        Dim MidPnt As Point3d = SupExtPoint3d.HalfWayTo(BegPnt, EndPnt)
        Dim ChdAzi As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
        Dim CenPnt As Point3d = SupGenMath.PntPolar(MidPnt, ChdAzi + If(ClkWis, 90.0, -90.0), RadLen * Math.Cos(DelRad / 2), MidPnt.Z)
        Return ArcAbout(CenPnt, BegPnt, DelRad, ClkWis)
    End Function

    ''' <summary>
    ''' The arc about a centre from the begin to the end point; it takes the shorter way round
    ''' (the end point is put on the circle of the begin point).
    ''' </summary>
    Public Function CenterEnds(ByVal BegPnt As Point3d, ByVal CenPnt As Point3d, ByVal EndPnt As Point3d) As CircularArc3d
        Dim BegVec As Vector3d = CenPnt.GetVectorTo(BegPnt), EndVec As Vector3d = CenPnt.GetVectorTo(EndPnt)
        ' A negative cross product means the short way turns clockwise.
        Dim ClkWis As Boolean = BegVec.X * EndVec.Y - BegVec.Y * EndVec.X < 0
        Dim DelRad As Double = Math.Abs(Math.Atan2(BegVec.X * EndVec.Y - BegVec.Y * EndVec.X, BegVec.X * EndVec.X + BegVec.Y * EndVec.Y))
        Return ArcAbout(CenPnt, BegPnt, DelRad, ClkWis)
    End Function

    ''' <summary>The arc going on from BegPnt (tangent to the line BacPnt - BegPnt) with a chord length and a radius.</summary>
    Public Function ChordRadius(ByVal BegPnt As Point3d, ByVal BacPnt As Point3d, ByVal ChdLen As Double, ByVal RadLen As Double, ByVal ClkWis As Boolean) As CircularArc3d
        Dim DelRad As Double = 2 * Math.Asin(Math.Min(1.0, ChdLen / (2 * RadLen)))
        Return ArcOnTangent(BegPnt, BacPnt, RadLen, DelRad, ClkWis)
    End Function

    ''' <summary>The arc going on from BegPnt (tangent to the line BacPnt - BegPnt) with a delta (degrees) and a radius.</summary>
    Public Function DeltaRadius(ByVal BegPnt As Point3d, ByVal BacPnt As Point3d, ByVal DelDeg As Double, ByVal RadLen As Double, ByVal ClkWis As Boolean) As CircularArc3d
        Return ArcOnTangent(BegPnt, BacPnt, RadLen, SupGenMath.Deg2Rad(DelDeg), ClkWis)
    End Function

#End Region

End Module
