' Stand-in for the BricsCAD host's Teigha.DatabaseServices curves (line, arc, circle, ellipse,
' spline, polylines), each made of line and arc pieces so that parameters, distances and closest
' points are exact. Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    ''' <summary>One line or arc of a curve, over the curve's parameters P0 to P1.</summary>
    Friend Class CrvPiece
        Public BegPnt As Point3d, EndPnt As Point3d
        Public IsArc As Boolean
        Public Center As Point3d, Radius As Double, BegAng As Double, Sweep As Double
        Public P0 As Double, P1 As Double
        Public ReadOnly Property Length As Double
            Get
                If IsArc Then Return Math.Abs(Sweep) * Radius
                Return BegPnt.DistanceTo(EndPnt)
            End Get
        End Property
        Public Function PointAtFrac(f As Double) As Point3d
            If IsArc Then
                Dim Ang = BegAng + Sweep * f
                Return New Point3d(Center.X + Radius * Math.Cos(Ang), Center.Y + Radius * Math.Sin(Ang), BegPnt.Z + (EndPnt.Z - BegPnt.Z) * f)
            End If
            Return BegPnt + (EndPnt - BegPnt) * f
        End Function
        Public Function TangentAtFrac(f As Double) As Vector3d
            If IsArc Then
                Dim Ang = BegAng + Sweep * f
                Return New Vector3d(-Math.Sin(Ang), Math.Cos(Ang), 0) * (Math.Sign(Sweep) * Radius * Math.Abs(Sweep) / Math.Max(P1 - P0, 1.0E-300))
            End If
            Return (EndPnt - BegPnt) / Math.Max(P1 - P0, 1.0E-300)
        End Function
        ''' <summary>The fraction (0 to 1) of the point on this piece nearest to Pnt, in plan for arcs.</summary>
        Public Function ClosestFrac(pnt As Point3d) As Double
            If IsArc Then
                Dim Ang = Math.Atan2(pnt.Y - Center.Y, pnt.X - Center.X)
                Dim Rel = (Ang - BegAng) * Math.Sign(Sweep)
                Dim TwoPi = 2 * Math.PI
                Rel = ((Rel Mod TwoPi) + TwoPi) Mod TwoPi
                Dim SwpAbs = Math.Abs(Sweep)
                If Rel <= SwpAbs Then Return Rel / SwpAbs
                ' Outside the arc: the nearer end.
                Return If(pnt.DistanceTo(BegPnt) <= pnt.DistanceTo(EndPnt), 0.0, 1.0)
            End If
            Dim Vec = EndPnt - BegPnt
            Dim LenSq = Vec.DotProduct(Vec)
            If LenSq = 0 Then Return 0
            Return Math.Max(0, Math.Min(1, (pnt - BegPnt).DotProduct(Vec) / LenSq))
        End Function
        Public Shared Function Line(a As Point3d, b As Point3d, p0 As Double, p1 As Double) As CrvPiece
            Return New CrvPiece With {.BegPnt = a, .EndPnt = b, .P0 = p0, .P1 = p1}
        End Function
        ''' <summary>An arc from A to B whose bulge is the tangent of a quarter of its sweep.</summary>
        Public Shared Function Bulge(a As Point3d, b As Point3d, blg As Double, p0 As Double, p1 As Double) As CrvPiece
            If Math.Abs(blg) < 1.0E-12 OrElse a.DistanceTo(b) = 0 Then Return Line(a, b, p0, p1)
            Dim Swp = 4 * Math.Atan(blg)
            Dim Chd = Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
            Dim Rad = Chd / (2 * Math.Sin(Math.Abs(Swp) / 2))
            Dim MidX = (a.X + b.X) / 2, MidY = (a.Y + b.Y) / 2
            Dim Sag = Rad * Math.Cos(Swp / 2)
            ' The centre lies left of the chord for a counter-clockwise arc.
            Dim NrmX = -(b.Y - a.Y) / Chd, NrmY = (b.X - a.X) / Chd
            Dim Cen As New Point3d(MidX + NrmX * Sag * Math.Sign(blg), MidY + NrmY * Sag * Math.Sign(blg), a.Z)
            If Math.Abs(Swp) > Math.PI Then Cen = New Point3d(MidX + NrmX * Sag * Math.Sign(blg), MidY + NrmY * Sag * Math.Sign(blg), a.Z)
            Return New CrvPiece With {.BegPnt = a, .EndPnt = b, .IsArc = True, .Center = Cen, .Radius = Rad, .BegAng = Math.Atan2(a.Y - Cen.Y, a.X - Cen.X), .Sweep = Swp, .P0 = p0, .P1 = p1}
        End Function
    End Class

    Partial Public MustInherit Class Curve
        Inherits Entity
        Friend MustOverride Function Pieces() As List(Of CrvPiece)
        ''' <summary>
        ''' Curves that don't override this report False and drop any value set; the host works
        ''' closure out from the curve itself, so a closed spline reports True there but False here.
        ''' </summary>
        Public Overridable Property Closed As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overridable Property StartPoint As Point3d
            Get
                Return Pieces()(0).BegPnt
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public Overridable Property EndPoint As Point3d
            Get
                Dim PcsLst = Pieces()
                Return PcsLst(PcsLst.Count - 1).EndPnt
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public ReadOnly Property StartParam As Double
            Get
                Return Pieces()(0).P0
            End Get
        End Property
        Public ReadOnly Property EndParam As Double
            Get
                Dim PcsLst = Pieces()
                Return PcsLst(PcsLst.Count - 1).P1
            End Get
        End Property
        Public ReadOnly Property IsPlanar As Boolean
            Get
                ' Always True in this stub; the host checks the geometry, so a spline through fit
                ' points at different heights is not planar there.
                Return True
            End Get
        End Property
        Private Function PieceAt(param As Double) As CrvPiece
            Dim PcsLst = Pieces()
            If param < PcsLst(0).P0 - 1.0E-9 OrElse param > PcsLst(PcsLst.Count - 1).P1 + 1.0E-9 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            For Each Pce In PcsLst
                If param <= Pce.P1 Then Return Pce
            Next
            Return PcsLst(PcsLst.Count - 1)
        End Function
        Private Shared Function Frac(pce As CrvPiece, param As Double) As Double
            If pce.P1 = pce.P0 Then Return 0
            Return Math.Max(0, Math.Min(1, (param - pce.P0) / (pce.P1 - pce.P0)))
        End Function
        Public Function GetPointAtParameter(value As Double) As Point3d
            Dim Pce = PieceAt(value)
            Return Pce.PointAtFrac(Frac(Pce, value))
        End Function
        Public Function GetDistanceAtParameter(value As Double) As Double
            Dim Dst As Double = 0
            For Each Pce In Pieces()
                If value >= Pce.P1 Then
                    Dst += Pce.Length
                Else
                    Dst += Pce.Length * Frac(Pce, value)
                    Exit For
                End If
            Next
            Return Dst
        End Function
        Public Function GetParameterAtDistance(dist As Double) As Double
            Dim Acc As Double = 0
            Dim PcsLst = Pieces()
            If dist < -1.0E-9 OrElse dist > GetDistanceAtParameter(EndParam) + 1.0E-9 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            For Each Pce In PcsLst
                If Acc + Pce.Length >= dist Then
                    If Pce.Length = 0 Then Return Pce.P0
                    Return Pce.P0 + (Pce.P1 - Pce.P0) * (dist - Acc) / Pce.Length
                End If
                Acc += Pce.Length
            Next
            Return EndParam
        End Function
        Public Function GetPointAtDist(value As Double) As Point3d
            Return GetPointAtParameter(GetParameterAtDistance(value))
        End Function
        Public Function GetParameterAtPoint(point As Point3d) As Double
            Dim BstPar As Double = 0, BstDst As Double = Double.MaxValue
            For Each Pce In Pieces()
                Dim F = Pce.ClosestFrac(point)
                Dim Dst = Pce.PointAtFrac(F).DistanceTo(point)
                If Dst < BstDst Then
                    BstDst = Dst
                    BstPar = Pce.P0 + (Pce.P1 - Pce.P0) * F
                End If
            Next
            If BstDst > 0.0001 Then Throw New Teigha.Runtime.Exception(ErrorStatus.PointNotOnEntity)
            Return BstPar
        End Function
        Public Function GetDistAtPoint(point As Point3d) As Double
            Return GetDistanceAtParameter(GetParameterAtPoint(point))
        End Function
        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim BstPnt As Point3d = StartPoint, BstDst As Double = Double.MaxValue
            Dim PcsLst = Pieces()
            For i = 0 To PcsLst.Count - 1
                Dim Pce = PcsLst(i)
                Dim CanPnt As Point3d
                If extend AndAlso Not Pce.IsArc AndAlso (i = 0 OrElse i = PcsLst.Count - 1) AndAlso Not Closed Then
                    Dim Vec = Pce.EndPnt - Pce.BegPnt
                    Dim LenSq = Vec.DotProduct(Vec)
                    Dim T = If(LenSq = 0, 0, (givenPoint - Pce.BegPnt).DotProduct(Vec) / LenSq)
                    If i > 0 Then T = Math.Max(0, T)
                    If i < PcsLst.Count - 1 Then T = Math.Min(1, T)
                    CanPnt = Pce.BegPnt + Vec * T
                Else
                    CanPnt = Pce.PointAtFrac(Pce.ClosestFrac(givenPoint))
                End If
                Dim Dst = CanPnt.DistanceTo(givenPoint)
                If Dst < BstDst Then
                    BstDst = Dst
                    BstPnt = CanPnt
                End If
            Next
            Return BstPnt
        End Function
        Public Function GetClosestPointTo(givenPoint As Point3d, direction As Vector3d, extend As Boolean) As Point3d
            ' The direction is ignored here and the plain closest point is returned; the host
            ' projects the curve along that direction first.
            Return GetClosestPointTo(givenPoint, extend)
        End Function
        Public Function GetFirstDerivative(value As Double) As Vector3d
            Dim Pce = PieceAt(value)
            Return Pce.TangentAtFrac(Frac(Pce, value))
        End Function
        Public Function GetFirstDerivative(point As Point3d) As Vector3d
            Return GetFirstDerivative(GetParameterAtPoint(point))
        End Function
        Public Overridable ReadOnly Property Area As Double
            Get
                ' Shoelace sum over the chords plus the segments of the arcs.
                ' An open curve is measured as if closed by the chord from its end to its start.
                Dim Sum As Double = 0
                Dim PcsLst = Pieces()
                For Each Pce In PcsLst
                    Sum += Pce.BegPnt.X * Pce.EndPnt.Y - Pce.EndPnt.X * Pce.BegPnt.Y
                    If Pce.IsArc Then Sum += Pce.Radius * Pce.Radius * (Pce.Sweep - Math.Sin(Pce.Sweep))
                Next
                Dim FinPnt = PcsLst(PcsLst.Count - 1).EndPnt, BegPnt = PcsLst(0).BegPnt
                Sum += FinPnt.X * BegPnt.Y - BegPnt.X * FinPnt.Y
                Return Math.Abs(Sum / 2)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Pieces().Sum(Function(p) p.Length)
            End Get
        End Property
        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim ParLst As New DoubleCollection()
            For Each Pnt As Point3d In points
                ParLst.Add(GetParameterAtPoint(GetClosestPointTo(Pnt, False)))
            Next
            Return GetSplitCurves(ParLst)
        End Function
        ''' <summary>
        ''' Parts come back as Polyline3d objects (except for Line, which overrides StubSubCurve),
        ''' whereas the host splits an arc into arcs, a spline into splines and so on.
        ''' </summary>
        Public Overridable Function GetSplitCurves(parameters As DoubleCollection) As DBObjectCollection
            ' Each part is a polyline through the pieces between two split parameters.
            Dim ParLst = parameters.Cast(Of Double)().Where(Function(p) p > StartParam AndAlso p < EndParam).OrderBy(Function(p) p).ToList()
            ParLst.Insert(0, StartParam)
            ParLst.Add(EndParam)
            Dim ResCol As New DBObjectCollection()
            For i = 0 To ParLst.Count - 2
                ResCol.Add(StubSubCurve(ParLst(i), ParLst(i + 1)))
            Next
            Return ResCol
        End Function
        Friend Overridable Function StubSubCurve(p0 As Double, p1 As Double) As Curve
            Dim Pl3 As New Polyline3d()
            Pl3.SetPropertiesFrom(Me)
            Pl3.StubVertices.Add(GetPointAtParameter(p0))
            For Each Pce In Pieces()
                ' Each arc piece is cut into 16 chords, so the arc parts of a split are slightly
                ' shorter than they would be in the host.
                For k = 1 To If(Pce.IsArc, 16, 1)
                    Dim Par = Pce.P0 + (Pce.P1 - Pce.P0) * k / If(Pce.IsArc, 16, 1)
                    If Par > p0 AndAlso Par < p1 Then Pl3.StubVertices.Add(GetPointAtParameter(Par))
                Next
            Next
            Pl3.StubVertices.Add(GetPointAtParameter(p1))
            Return Pl3
        End Function
        Public Overridable Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            ' Line, Arc and Circle override this; ellipses and splines throw here, unlike the
            ' host, which can offset them.
            Throw New Teigha.Runtime.Exception(ErrorStatus.NotApplicable)
        End Function
        ''' <summary>
        ''' Empty here, so arcs, ellipses and splines keep their direction, where the host reverses
        ''' them; only Line overrides it in this file.
        ''' </summary>
        Public Overridable Sub ReverseCurve()
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim PntLst As New List(Of Point3d)
            For Each Pce In Pieces()
                PntLst.Add(Pce.BegPnt)
                If Pce.IsArc Then
                    For k = 1 To 15
                        PntLst.Add(Pce.PointAtFrac(k / 16.0))
                    Next
                End If
                PntLst.Add(Pce.EndPnt)
            Next
            Return PntLst
        End Function
    End Class

    Partial Public Class Line
        Inherits Curve
        Public Overrides Property StartPoint As Point3d
        Public Overrides Property EndPoint As Point3d
        Public Property Thickness As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1
            EndPoint = pointer2
        End Sub
        Public ReadOnly Property Delta As Vector3d
            Get
                Return EndPoint - StartPoint
            End Get
        End Property
        Public ReadOnly Property Angle As Double
            Get
                Dim Ang = Math.Atan2(EndPoint.Y - StartPoint.Y, EndPoint.X - StartPoint.X)
                If Ang < 0 Then Ang += 2 * Math.PI
                Return Ang
            End Get
        End Property
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Return New List(Of CrvPiece) From {CrvPiece.Line(StartPoint, EndPoint, 0, StartPoint.DistanceTo(EndPoint))}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform)
            EndPoint = EndPoint.TransformBy(transform)
        End Sub
        Public Overrides Sub ReverseCurve()
            Dim Tmp = StartPoint
            StartPoint = EndPoint
            EndPoint = Tmp
        End Sub
        Public Overrides Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            ' A positive distance offsets to the right of the direction of travel.
            Dim Dir = (EndPoint - StartPoint).GetNormal()
            Dim Off = New Vector3d(Dir.Y, -Dir.X, 0) * offsetDist
            Dim NewLin As New Line(StartPoint + Off, EndPoint + Off)
            NewLin.SetPropertiesFrom(Me)
            Return New DBObjectCollection From {NewLin}
        End Function
        Friend Overrides Function StubSubCurve(p0 As Double, p1 As Double) As Curve
            Dim NewLin As New Line(GetPointAtParameter(p0), GetPointAtParameter(p1))
            NewLin.SetPropertiesFrom(Me)
            Return NewLin
        End Function
        Public Overrides Function ToString() As String
            Return StubFmt(StartPoint) & "-" & StubFmt(EndPoint)
        End Function
    End Class

    Partial Public Class Arc
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property Thickness As Double
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, radius, startAngle, endAngle)
            Me.Normal = normal
        End Sub
        Public ReadOnly Property TotalAngle As Double
            Get
                Dim Tot = EndAngle - StartAngle
                While Tot <= 0
                    Tot += 2 * Math.PI
                End While
                Return Tot
            End Get
        End Property
        Public ReadOnly Property ArcLength As Double
            Get
                Return TotalAngle * Radius
            End Get
        End Property
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim Beg = New Point3d(Center.X + Radius * Math.Cos(StartAngle), Center.Y + Radius * Math.Sin(StartAngle), Center.Z)
            Dim Fin = New Point3d(Center.X + Radius * Math.Cos(StartAngle + TotalAngle), Center.Y + Radius * Math.Sin(StartAngle + TotalAngle), Center.Z)
            Return New List(Of CrvPiece) From {New CrvPiece With {.BegPnt = Beg, .EndPnt = Fin, .IsArc = True, .Center = Center, .Radius = Radius, .BegAng = StartAngle, .Sweep = TotalAngle, .P0 = StartAngle, .P1 = StartAngle + TotalAngle}}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim BegPnt = StartPoint.TransformBy(transform)
            Dim FinPnt = EndPoint.TransformBy(transform)
            Dim NewCen = Center.TransformBy(transform)
            Dim Scl = New Vector3d(1, 0, 0).TransformBy(transform).Length
            Dim Mir = New Vector3d(0, 0, 1).TransformBy(transform).Z < 0
            Center = NewCen
            Radius *= Scl
            StartAngle = Math.Atan2(BegPnt.Y - NewCen.Y, BegPnt.X - NewCen.X)
            EndAngle = Math.Atan2(FinPnt.Y - NewCen.Y, FinPnt.X - NewCen.X)
            If Mir Then
                Dim Tmp = StartAngle
                StartAngle = EndAngle
                EndAngle = Tmp
            End If
        End Sub
        Public Overrides Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            ' Counter-clockwise arcs: a positive distance grows the radius.
            Dim NewArc As New Arc(Center, Radius + offsetDist, StartAngle, EndAngle)
            NewArc.SetPropertiesFrom(Me)
            Return New DBObjectCollection From {NewArc}
        End Function
        Public Overrides Function ToString() As String
            Return "centre " & StubFmt(Center) & " r " & Radius.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " " & StubFmt(StartPoint) & "-" & StubFmt(EndPoint)
        End Function
    End Class

    Partial Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property Thickness As Double
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center
            Me.Normal = normal
            Me.Radius = radius
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Property Diameter As Double
            Get
                Return Radius * 2
            End Get
            Set(value As Double)
                Radius = value / 2
            End Set
        End Property
        Public ReadOnly Property Circumference As Double
            Get
                Return 2 * Math.PI * Radius
            End Get
        End Property
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim Beg = New Point3d(Center.X + Radius, Center.Y, Center.Z)
            Return New List(Of CrvPiece) From {New CrvPiece With {.BegPnt = Beg, .EndPnt = Beg, .IsArc = True, .Center = Center, .Radius = Radius, .BegAng = 0, .Sweep = 2 * Math.PI, .P0 = 0, .P1 = 2 * Math.PI}}
        End Function
        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.PI * Radius * Radius
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Radius *= New Vector3d(1, 0, 0).TransformBy(transform).Length
            Center = Center.TransformBy(transform)
        End Sub
        Public Overrides Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            Dim NewCir As New Circle(Center, Normal, Radius + offsetDist)
            NewCir.SetPropertiesFrom(Me)
            Return New DBObjectCollection From {NewCir}
        End Function
        Public Overrides Function ToString() As String
            Return "centre " & StubFmt(Center) & " r " & Radius.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>An ellipse: center, major axis (half the major diameter as a vector) and ratio.</summary>
    Partial Public Class Ellipse
        Inherits Curve
        Public Property Center As Point3d
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property MajorAxis As Vector3d = Vector3d.XAxis
        Public Property RadiusRatio As Double = 1.0
        Public Property StartAngle As Double
        Public Property EndAngle As Double = 2 * Math.PI
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Normal = unitNormal : Me.MajorAxis = majorAxis : Me.RadiusRatio = radiusRatio
            Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        Private Function PointAt(angVal As Double) As Point3d
            Dim MinAxs As Vector3d = Normal.CrossProduct(MajorAxis) * RadiusRatio
            Return Center + MajorAxis * Math.Cos(angVal) + MinAxs * Math.Sin(angVal)
        End Function
        ''' <summary>The ellipse as 64 chords per full turn.</summary>
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            ' Lengths, distances and closest points therefore come from the chords and run
            ' slightly short of the host's, while parameters stay the angles passed to PointAt.
            Dim SwpAng As Double = EndAngle - StartAngle
            If SwpAng <= 0 Then SwpAng += 2 * Math.PI
            Dim SegCnt As Integer = Math.Max(1, CInt(Math.Ceiling(SwpAng / (2 * Math.PI) * 64)))
            Dim PcsLst As New List(Of CrvPiece)
            For SegIdx As Integer = 0 To SegCnt - 1
                Dim AngOne As Double = StartAngle + SwpAng * SegIdx / SegCnt
                Dim AngTwo As Double = StartAngle + SwpAng * (SegIdx + 1) / SegCnt
                PcsLst.Add(CrvPiece.Line(PointAt(AngOne), PointAt(AngTwo), AngOne, AngTwo))
            Next
            Return PcsLst
        End Function
        Public Overrides Property Closed As Boolean
            Get
                Return EndAngle - StartAngle >= 2 * Math.PI - 0.000000001
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Center = Center.TransformBy(transform)
            MajorAxis = MajorAxis.TransformBy(transform)
            Normal = Normal.TransformBy(transform).GetNormal()
        End Sub
    End Class

    ''' <summary>A spline through fit points, measured along straight pieces between them.</summary>
    Partial Public Class Spline
        Inherits Curve
        Private m_Fit As New List(Of Point3d)
        Public Property Degree As Integer = 3
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The fit tolerance is ignored: the curve always passes through every fit point.
        ''' </summary>
        Public Sub New(fitPoints As Point3dCollection, order As Integer, fitTolerance As Double)
            For Each Pnt As Point3d In fitPoints
                m_Fit.Add(Pnt)
            Next
            Degree = Math.Max(1, order - 1)
        End Sub
        Public ReadOnly Property NumFitPoints As Integer
            Get
                Return m_Fit.Count
            End Get
        End Property
        Public Function GetFitPointAt(index As Integer) As Point3d
            Return m_Fit(index)
        End Function
        ''' <summary>
        ''' Parameter i sits at fit point i and each span is a straight chord, so points, lengths
        ''' and derivatives between fit points differ from the host's smooth spline with its own
        ''' parameter range.
        ''' </summary>
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PcsLst As New List(Of CrvPiece)
            If m_Fit.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            If m_Fit.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(m_Fit(0), m_Fit(0), 0, 0))
                Return PcsLst
            End If
            For i = 0 To m_Fit.Count - 2
                PcsLst.Add(CrvPiece.Line(m_Fit(i), m_Fit(i + 1), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Fit = m_Fit.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Fit = New List(Of Point3d)(m_Fit)
        End Sub
        Public Overrides Function ToString() As String
            Return "spline " & String.Join(" ", m_Fit.Select(Function(p) StubFmt(p)))
        End Function
        Public ReadOnly Property HasFitData As Boolean
            Get
                Return m_Fit.Count > 0
            End Get
        End Property
        Public Sub SetFitPointAt(index As Integer, point As Point3d)
            m_Fit(index) = point
        End Sub
    End Class

End Namespace
