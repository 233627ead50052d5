' Stand-in for the BricsCAD host's Teigha.DatabaseServices regions (their boolean operations handed
' to Clipper2) and solids, with their own geometry. Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A region: closed boundary loops, each kept as a closed polyline.</summary>
    Partial Public Class Region
        Inherits Entity
        Friend Loops As New List(Of Polyline)
        ' The plane's normal (a circle's own); the loops are kept flat about their centre.
        Friend Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        ''' <summary>One region for every closed curve of the set.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim RgnCol As New DBObjectCollection()
            For Each Obj In curveSegments
                Dim Crv = TryCast(Obj, Curve)
                If Crv Is Nothing OrElse Not Crv.Closed Then Continue For
                Dim Pln As Polyline = StubLoop(Crv)
                If Pln Is Nothing Then Continue For
                Dim Rgn As New Region()
                Rgn.SetPropertiesFrom(Crv)
                Rgn.Loops.Add(Pln)
                If TypeOf Crv Is Circle Then Rgn.Normal = DirectCast(Crv, Circle).Normal
                RgnCol.Add(Rgn)
            Next
            Return RgnCol
        End Function
        Private Shared Function StubLoop(crv As Curve) As Polyline
            Dim Pln As New Polyline()
            Dim Idx = 0
            For Each Pce In crv.Pieces()
                Dim Blg = If(Pce.IsArc, Math.Tan(Pce.Sweep / 4), 0.0)
                If Pce.IsArc AndAlso Math.Abs(Pce.Sweep) >= 2 * Math.PI - 0.000000001 Then
                    ' A full circle goes in as two half arcs.
                    Dim MidPnt = Pce.PointAtFrac(0.5)
                    Pln.AddVertexAt(Idx, New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y), Math.Tan(Pce.Sweep / 8), 0, 0)
                    Pln.AddVertexAt(Idx + 1, New Point2d(MidPnt.X, MidPnt.Y), Math.Tan(Pce.Sweep / 8), 0, 0)
                    Idx += 2
                Else
                    Pln.AddVertexAt(Idx, New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y), Blg, 0, 0)
                    Idx += 1
                End If
            Next
            Pln.Elevation = crv.StartPoint.Z
            Pln.Closed = True
            Return Pln
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return Loops.Sum(Function(l) l.Area)
            End Get
        End Property
        ''' <summary>The lines and arcs of the boundary loops.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each Pln In Loops
                Pln.SetPropertiesFrom(Me)
                Pln.Explode(entitySet)
            Next
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return Loops.SelectMany(Function(l) Enumerable.Range(0, l.NumberOfVertices).Select(Function(i) l.GetPoint3dAt(i)))
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each Pln In Loops
                Pln.TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            Loops = Loops.Select(Function(l) DirectCast(l.Clone(), Polyline)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "region " & String.Join(" | ", Loops.Select(Function(l) l.ToString()))
        End Function
        ' Clipper2 works to this many decimals; arcs go in as chords of at most this many degrees.
        Private Const ClpDec As Integer = 6
        Private Const ArcStp As Double = 5.0
        ''' <summary>
        ''' Unites, intersects or subtracts the other region's area into this one; the loops of the
        ''' result (outlines and holes) replace this region's, and the other region is left empty.
        ''' </summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            Dim ClpTyp As Clipper2Lib.ClipType
            Select Case operation
                Case BooleanOperationType.BoolUnite : ClpTyp = Clipper2Lib.ClipType.Union
                Case BooleanOperationType.BoolIntersect : ClpTyp = Clipper2Lib.ClipType.Intersection
                Case Else : ClpTyp = Clipper2Lib.ClipType.Difference
            End Select
            Dim Elv = If(Loops.Count > 0, Loops(0).Elevation, If(otherRegion.Loops.Count > 0, otherRegion.Loops(0).Elevation, 0.0))
            ' A region's own loops do not cross, so even-odd makes holes of the inner ones.
            Dim ResSet = Clipper2Lib.Clipper.BooleanOp(ClpTyp, LoopPaths(Me), LoopPaths(otherRegion), Clipper2Lib.FillRule.EvenOdd, ClpDec)
            Loops.Clear()
            For Each ResPth In ResSet
                Dim Pln As New Polyline()
                For Idx = 0 To ResPth.Count - 1
                    Pln.AddVertexAt(Idx, New Point2d(ResPth(Idx).x, ResPth(Idx).y), 0, 0, 0)
                Next
                Pln.Elevation = Elv
                Pln.Closed = True
                Loops.Add(Pln)
            Next
            otherRegion.Loops.Clear()
        End Sub
        Private Shared Function LoopPaths(rgn As Region) As Clipper2Lib.PathsD
            Dim PthSet As New Clipper2Lib.PathsD()
            For Each Pln In rgn.Loops
                Dim Pth As New Clipper2Lib.PathD()
                For Each Pce In Pln.Pieces()
                    Dim NumStp = If(Pce.IsArc, Math.Max(1, CInt(Math.Ceiling(Math.Abs(Pce.Sweep) * 180 / Math.PI / ArcStp))), 1)
                    For Stp = 0 To NumStp - 1
                        Dim Pnt = Pce.PointAtFrac(Stp / NumStp)
                        Pth.Add(New Clipper2Lib.PointD(Pnt.X, Pnt.Y))
                    Next
                Next
                If Pth.Count >= 3 Then PthSet.Add(Pth)
            Next
            Return PthSet
        End Function
    End Class

    ''' <summary>A 2D solid: four corners in the order 0, 1, 3, 2 around its outline.</summary>
    Partial Public Class Solid
        Inherits Entity
        Private m_Pts(3) As Point3d
        Public Property Thickness As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d)
            Me.New(pointer1, pointer2, pointer3, pointer3)
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            m_Pts(0) = pointer1 : m_Pts(1) = pointer2 : m_Pts(2) = pointer3 : m_Pts(3) = pointer4
        End Sub
        Public Function GetPointAt(index As Short) As Point3d
            Return m_Pts(index)
        End Function
        Public Sub SetPointAt(index As Short, point As Point3d)
            m_Pts(index) = point
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Pts.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i = 0 To 3
                m_Pts(i) = m_Pts(i).TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_Pts = DirectCast(m_Pts.Clone(), Point3d())
        End Sub
    End Class

    ''' <summary>A 3D solid, kept as the corner and ring points of its shape (for extents and transforms).</summary>
    Partial Public Class Solid3d
        Inherits Entity
        Private m_Pts As New List(Of Point3d)
        Public Sub New()
        End Sub
        ''' <summary>Sweeps the region's loops along its normal by the height; taper narrows the top.</summary>
        Public Sub Extrude(region As Region, height As Double, taperAngle As Double)
            ' The loops' corners, and their arcs by 10-degree steps (a circle is two half arcs).
            Dim BasPts = region.Loops.SelectMany(Function(l) l.Pieces().SelectMany(Function(p) Enumerable.Range(0, If(p.IsArc, 18, 1)).Select(Function(k) p.PointAtFrac(k / If(p.IsArc, 18, 1))))).ToList()
            If BasPts.Count = 0 Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            Dim CenPnt = New Point3d(BasPts.Average(Function(p) p.X), BasPts.Average(Function(p) p.Y), BasPts.Average(Function(p) p.Z))
            ' The flat loops are turned about their centre into the plane of the region's normal.
            Dim NrmVec = region.Normal.GetNormal()
            BasPts = BasPts.Select(Function(p) CenPnt + (p - CenPnt).TransformBy(Matrix3d.PlaneToWorld(NrmVec))).ToList()
            Dim TopOfs = height * Math.Tan(taperAngle)
            m_Pts = New List(Of Point3d)(BasPts)
            For Each Pnt In BasPts
                Dim RadVec = Pnt - CenPnt
                Dim TopVec = If(RadVec.Length > 0, RadVec * Math.Max(0, (RadVec.Length - TopOfs) / RadVec.Length), RadVec)
                m_Pts.Add(CenPnt + TopVec + NrmVec * height)
            Next
        End Sub
        ''' <summary>A frustum on the Z axis, centred on the origin: base radii x and y, top radius in x.</summary>
        Public Sub CreateFrustum(height As Double, xRadius As Double, yRadius As Double, topXRadius As Double)
            Dim TopY = If(xRadius <> 0, yRadius * topXRadius / xRadius, topXRadius)
            m_Pts = New List(Of Point3d)
            For Idx = 0 To 35
                Dim Ang = Idx * Math.PI / 18
                m_Pts.Add(New Point3d(xRadius * Math.Cos(Ang), yRadius * Math.Sin(Ang), -height / 2))
                m_Pts.Add(New Point3d(topXRadius * Math.Cos(Ang), TopY * Math.Sin(Ang), height / 2))
            Next
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Pts
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Pts = m_Pts.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            If m_Pts.Count = 0 Then Return "solid (empty)"
            Dim Ext = GeometricExtents
            Return "solid " & StubFmt(Ext.MinPoint) & " - " & StubFmt(Ext.MaxPoint)
        End Function
        ' Solid history flag (GeoBoreCylinders).
        Public Property RecordHistory As Boolean
    End Class

    ''' <summary>0 unites, as SurCmdUtils says of its BooleanOperation(0, ...).</summary>
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

End Namespace
