' Stand-in for the BricsCAD host's Teigha.DatabaseServices polylines: the light-weight Polyline
' (vertices with bulges at one elevation), the 2D polyline and the 3D polyline with their vertex objects.
' Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
        Point = 3
        Empty = 4
    End Enum

    Partial Public Class Polyline
        Inherits Curve
        Private Class PlnVtx
            Public Pnt As Point2d, Blg As Double, BegWid As Double, EndWid As Double
        End Class
        Private m_Vtx As New List(Of PlnVtx)
        Private m_Closed As Boolean
        Public Property Elevation As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property Thickness As Double
        Public Property Plinegen As Boolean
        Public Sub New()
        End Sub
        Public Sub New(vertices As Integer)
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return m_Vtx.Count
            End Get
        End Property
        Public ReadOnly Property HasBulges As Boolean
            Get
                Return m_Vtx.Any(Function(v) v.Blg <> 0)
            End Get
        End Property
        Public ReadOnly Property HasWidth As Boolean
            Get
                Return m_Vtx.Any(Function(v) v.BegWid <> 0 OrElse v.EndWid <> 0)
            End Get
        End Property
        Public ReadOnly Property IsOnlyLines As Boolean
            Get
                Return Not HasBulges
            End Get
        End Property
        Public Property ConstantWidth As Double
            Get
                If m_Vtx.Count = 0 Then Return 0
                Return m_Vtx(0).BegWid
            End Get
            Set(value As Double)
                For Each Vtx In m_Vtx
                    Vtx.BegWid = value
                    Vtx.EndWid = value
                Next
            End Set
        End Property
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            m_Vtx.Insert(index, New PlnVtx With {.Pnt = pt, .Blg = bulge, .BegWid = startWidth, .EndWid = endWidth})
        End Sub
        Public Sub RemoveVertexAt(index As Integer)
            m_Vtx.RemoveAt(index)
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return m_Vtx(index).Pnt
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(m_Vtx(index).Pnt.X, m_Vtx(index).Pnt.Y, Elevation)
        End Function
        Public Sub SetPointAt(index As Integer, pt As Point2d)
            m_Vtx(index).Pnt = pt
        End Sub
        Public Function GetBulgeAt(index As Integer) As Double
            Return m_Vtx(index).Blg
        End Function
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            m_Vtx(index).Blg = bulge
        End Sub
        Public Function GetStartWidthAt(index As Integer) As Double
            Return m_Vtx(index).BegWid
        End Function
        Public Function GetEndWidthAt(index As Integer) As Double
            Return m_Vtx(index).EndWid
        End Function
        Public Sub SetStartWidthAt(index As Integer, startWidth As Double)
            m_Vtx(index).BegWid = startWidth
        End Sub
        Public Sub SetEndWidthAt(index As Integer, endWidth As Double)
            m_Vtx(index).EndWid = endWidth
        End Sub
        Public Function GetSegmentType(index As Integer) As SegmentType
            ' A polyline with one vertex has no segments here, so index 0 gives Empty, while the
            ' host reports Point for a single-vertex polyline.
            If index >= SegCount() Then Return SegmentType.Empty
            Dim Nxt = m_Vtx((index + 1) Mod m_Vtx.Count)
            If m_Vtx(index).Pnt.IsEqualTo(Nxt.Pnt) Then Return SegmentType.Coincident
            Return If(m_Vtx(index).Blg = 0, SegmentType.Line, SegmentType.Arc)
        End Function
        Public Function GetLineSegmentAt(index As Integer) As LineSegment3d
            Dim Pce = Pieces()(index)
            Return New LineSegment3d(Pce.BegPnt, Pce.EndPnt)
        End Function
        Public Function GetLineSegment2dAt(index As Integer) As LineSegment2d
            Dim Pce = Pieces()(index)
            Return New LineSegment2d(New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y), New Point2d(Pce.EndPnt.X, Pce.EndPnt.Y))
        End Function
        Public Function GetArcSegmentAt(index As Integer) As CircularArc3d
            Dim Pce = Pieces()(index)
            Return New CircularArc3d(Pce.BegPnt, Pce.PointAtFrac(0.5), Pce.EndPnt)
        End Function
        Private Function SegCount() As Integer
            If m_Vtx.Count < 2 Then Return 0
            Return If(m_Closed, m_Vtx.Count, m_Vtx.Count - 1)
        End Function
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PcsLst As New List(Of CrvPiece)
            If m_Vtx.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            If m_Vtx.Count = 1 Then
                Dim OnePnt = GetPoint3dAt(0)
                PcsLst.Add(CrvPiece.Line(OnePnt, OnePnt, 0, 0))
                Return PcsLst
            End If
            For i = 0 To SegCount() - 1
                PcsLst.Add(CrvPiece.Bulge(GetPoint3dAt(i), GetPoint3dAt((i + 1) Mod m_Vtx.Count), m_Vtx(i).Blg, i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Normal is never changed, and each transformed point keeps only its X and Y. A
            ' transform that tilts the plane out of plan therefore flattens the polyline, whereas
            ' the host turns the normal with the transform. Here only the sign of the transformed
            ' Z axis decides whether the bulges flip.
            Dim Mir = New Vector3d(0, 0, 1).TransformBy(transform).Z < 0
            For Each Vtx In m_Vtx
                Dim NewPnt = New Point3d(Vtx.Pnt.X, Vtx.Pnt.Y, Elevation).TransformBy(transform)
                Vtx.Pnt = New Point2d(NewPnt.X, NewPnt.Y)
                If Mir Then Vtx.Blg = -Vtx.Blg
            Next
            Elevation = New Point3d(0, 0, Elevation).TransformBy(transform).Z
        End Sub
        Public Overrides Sub ReverseCurve()
            Dim NewLst As New List(Of PlnVtx)
            Dim Cnt = m_Vtx.Count
            For i = Cnt - 1 To 0 Step -1
                ' The bulge of a reversed segment is the negated bulge of the vertex before it.
                Dim PrvIdx = If(i = 0, Cnt - 1, i - 1)
                NewLst.Add(New PlnVtx With {.Pnt = m_Vtx(i).Pnt, .Blg = If(i = 0 AndAlso Not m_Closed, 0, -m_Vtx(PrvIdx).Blg), .BegWid = m_Vtx(i).EndWid, .EndWid = m_Vtx(i).BegWid})
            Next
            m_Vtx = NewLst
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each Pce In Pieces()
                Dim Ent As Curve
                If Pce.IsArc Then
                    Dim BegAng = If(Pce.Sweep > 0, Pce.BegAng, Pce.BegAng + Pce.Sweep)
                    Ent = New Arc(Pce.Center, Pce.Radius, BegAng, BegAng + Math.Abs(Pce.Sweep))
                Else
                    Ent = New Line(Pce.BegPnt, Pce.EndPnt)
                End If
                Ent.SetPropertiesFrom(Me)
                entitySet.Add(Ent)
            Next
        End Sub
        Public Overrides Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            ' Straight segments are moved to the right by the distance and joined at their
            ' intersections; arcs keep their centre and change their radius.
            Dim NewPln As New Polyline()
            NewPln.SetPropertiesFrom(Me)
            NewPln.Elevation = Elevation
            NewPln.Closed = m_Closed
            Dim PcsLst = Pieces()
            Dim OffLst As New List(Of Tuple(Of Point2d, Point2d))
            For Each Pce In PcsLst
                If Pce.IsArc Then
                    Dim Sgn = If(Pce.Sweep > 0, 1, -1)
                    Dim NewRad = Pce.Radius + offsetDist * Sgn
                    Dim A = New Point2d(Pce.Center.X + NewRad * Math.Cos(Pce.BegAng), Pce.Center.Y + NewRad * Math.Sin(Pce.BegAng))
                    Dim B = New Point2d(Pce.Center.X + NewRad * Math.Cos(Pce.BegAng + Pce.Sweep), Pce.Center.Y + NewRad * Math.Sin(Pce.BegAng + Pce.Sweep))
                    OffLst.Add(Tuple.Create(A, B))
                Else
                    Dim Dir = (Pce.EndPnt - Pce.BegPnt).GetNormal()
                    Dim Off = New Vector2d(Dir.Y, -Dir.X) * offsetDist
                    OffLst.Add(Tuple.Create(New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y) + Off, New Point2d(Pce.EndPnt.X, Pce.EndPnt.Y) + Off))
                End If
            Next
            ' Only two straight neighbours are joined at the crossing of their offset lines. Where
            ' an arc meets another piece, the offset ends stay where they fall. No segment that
            ' overlaps or shrinks to nothing is trimmed or removed, which the host's offset does.
            For i = 0 To OffLst.Count - 1
                Dim VtxPnt = OffLst(i).Item1
                If i > 0 OrElse m_Closed Then
                    Dim Prv = OffLst(If(i = 0, OffLst.Count - 1, i - 1))
                    If Not PcsLst(i).IsArc AndAlso Not PcsLst(If(i = 0, OffLst.Count - 1, i - 1)).IsArc Then
                        Dim Jnt = StubIntersect.LineLine2d(Prv.Item1, Prv.Item2, OffLst(i).Item1, OffLst(i).Item2)
                        If Jnt.HasValue Then VtxPnt = Jnt.Value
                    End If
                End If
                NewPln.AddVertexAt(NewPln.NumberOfVertices, VtxPnt, m_Vtx(i).Blg, 0, 0)
            Next
            If Not m_Closed Then
                Dim LstPce = OffLst(OffLst.Count - 1)
                NewPln.AddVertexAt(NewPln.NumberOfVertices, LstPce.Item2, 0, 0, 0)
            End If
            Return New DBObjectCollection From {NewPln}
        End Function
        Friend Overrides Function StubSubCurve(p0 As Double, p1 As Double) As Curve
            Dim NewPln As New Polyline()
            NewPln.SetPropertiesFrom(Me)
            NewPln.Elevation = Elevation
            Dim PcsLst = Pieces()
            Dim Idx = 0
            For Each Pce In PcsLst
                If Pce.P1 <= p0 OrElse Pce.P0 >= p1 Then Continue For
                Dim F0 = Math.Max(0, (p0 - Pce.P0) / (Pce.P1 - Pce.P0))
                Dim F1 = Math.Min(1, (p1 - Pce.P0) / (Pce.P1 - Pce.P0))
                Dim BegPnt = Pce.PointAtFrac(F0)
                Dim Blg = If(Pce.IsArc, Math.Tan(Pce.Sweep * (F1 - F0) / 4), 0)
                NewPln.AddVertexAt(Idx, New Point2d(BegPnt.X, BegPnt.Y), Blg, 0, 0)
                Idx += 1
            Next
            Dim FinPnt = GetPointAtParameter(p1)
            NewPln.AddVertexAt(Idx, New Point2d(FinPnt.X, FinPnt.Y), 0, 0, 0)
            Return NewPln
        End Function
        Protected Overrides Sub CloneParts()
            m_Vtx = m_Vtx.Select(Function(v) New PlnVtx With {.Pnt = v.Pnt, .Blg = v.Blg, .BegWid = v.BegWid, .EndWid = v.EndWid}).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return If(m_Closed, "closed ", "") & String.Join(" ", Enumerable.Range(0, m_Vtx.Count).Select(Function(i) StubFmt(GetPoint3dAt(i)) & If(m_Vtx(i).Blg <> 0, "b" & m_Vtx(i).Blg.ToString("0.####", Globalization.CultureInfo.InvariantCulture), "")))
        End Function
    End Class

    Public Enum Poly2dType
        SimplePoly = 0
        FitCurvePoly = 1
        QuadSplinePoly = 2
        CubicSplinePoly = 3
    End Enum

    ''' <summary>A vertex of a 2D polyline, an object of its own owned by the polyline.</summary>
    Partial Public Class Vertex2d
        Inherits Entity
        Public Property Position As Point3d
        Public Property Bulge As Double
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, bulge As Double, startWidth As Double, endWidth As Double, tangent As Double)
            ' The startWidth, endWidth and tangent arguments are dropped, so this vertex has no
            ' width or tangent; the host's Vertex2d keeps all three.
            Me.Position = position : Me.Bulge = bulge
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>The old-style 2D polyline (straight pieces); enumerating it gives its vertex ids.</summary>
    Partial Public Class Polyline2d
        Inherits Curve
        Implements IEnumerable
        Private m_VtxObj As New List(Of Vertex2d)
        Private m_Closed As Boolean
        Public Sub New()
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        Public Function AppendVertex(vertexToAppend As Vertex2d) As ObjectId
            m_VtxObj.Add(vertexToAppend)
            If Database IsNot Nothing Then Return Database.AddObject(vertexToAppend, ObjectId)
            Return ObjectId.Null
        End Function
        Private Function VtxPnts() As List(Of Point3d)
            If Database IsNot Nothing Then
                For Each Vtx In m_VtxObj
                    If Vtx.Database Is Nothing Then Database.AddObject(Vtx, ObjectId)
                Next
            End If
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToList()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            VtxPnts()
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.ObjectId).ToList().GetEnumerator()
        End Function
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PntLst = VtxPnts()
            If PntLst.Count = 0 Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            Dim PcsLst As New List(Of CrvPiece)
            If PntLst.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(PntLst(0), PntLst(0), 0, 0))
                Return PcsLst
            End If
            ' Vertex bulges and PolyType are ignored, so every segment here is a straight line; in
            ' the host a bulged vertex starts an arc, and the fit and spline types curve the
            ' polyline.
            Dim SegCnt = If(m_Closed, PntLst.Count, PntLst.Count - 1)
            For i = 0 To SegCnt - 1
                PcsLst.Add(CrvPiece.Line(PntLst(i), PntLst((i + 1) Mod PntLst.Count), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each Vtx In m_VtxObj
                Vtx.Position = Vtx.Position.TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_VtxObj = m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) New Vertex2d(v.Position, v.Bulge, 0, 0, 0)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return If(m_Closed, "closed ", "") & String.Join(" ", VtxPnts().Select(Function(p) StubFmt(p)))
        End Function
        Public Property PolyType As Poly2dType = Poly2dType.SimplePoly
        Public Property Elevation As Double
        ''' <summary>A 2D polyline through the points (at the elevation), with the bulges if given.</summary>
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            PolyType = type
            Me.Elevation = elevation
            Me.Closed = closed
            Dim VtxIdx As Integer = 0
            For Each VtxPnt As Point3d In vertices
                Dim BlgVal As Double = If(bulges IsNot Nothing AndAlso VtxIdx < bulges.Count, bulges(VtxIdx), 0.0)
                AppendVertex(New Vertex2d(New Point3d(VtxPnt.X, VtxPnt.Y, elevation), BlgVal, startWidth, endWidth, 0))
                VtxIdx += 1
            Next
        End Sub
    End Class

    Public Enum Poly3dType
        SimplePoly = 0
        QuadSplinePoly = 1
        CubicSplinePoly = 2
    End Enum
    Public Enum Vertex3dType
        SimpleVertex = 0
        ControlVertex = 1
        FitVertex = 2
    End Enum

    Partial Public Class PolylineVertex3d
        Inherits Entity
        Public Property Position As Point3d
        Public Property VertexType As Vertex3dType = Vertex3dType.SimpleVertex
        Public Sub New()
        End Sub
        Public Sub New(point As Point3d)
            Position = point
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>The 3D polyline; its vertices are objects of their own, owned by it.</summary>
    Partial Public Class Polyline3d
        Inherits Curve
        Implements IEnumerable
        Friend StubVertices As New List(Of Point3d)
        Private m_VtxObj As New List(Of PolylineVertex3d)
        Private m_Closed As Boolean
        Public Property PolyType As Poly3dType = Poly3dType.SimplePoly
        Public Sub New()
        End Sub
        Public Sub New(polyType As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            Me.PolyType = polyType
            For Each Pnt As Point3d In vertices
                StubVertices.Add(Pnt)
            Next
            m_Closed = closed
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        ''' <summary>The vertex positions, from the vertex objects once they are appended.</summary>
        Private Function VtxPnts() As List(Of Point3d)
            SyncVertices()
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToList()
        End Function
        Private Sub SyncVertices()
            If m_VtxObj.Count = 0 AndAlso StubVertices.Count > 0 Then
                For Each Pnt In StubVertices
                    m_VtxObj.Add(New PolylineVertex3d(Pnt))
                Next
            End If
            StubVertices.Clear()
            If Database IsNot Nothing Then
                For Each Vtx In m_VtxObj
                    If Vtx.Database Is Nothing Then Database.AddObject(Vtx, ObjectId)
                Next
            End If
        End Sub
        Public Function AppendVertex(vertexToAppend As PolylineVertex3d) As ObjectId
            SyncVertices()
            m_VtxObj.Add(vertexToAppend)
            If Database IsNot Nothing Then Return Database.AddObject(vertexToAppend, ObjectId)
            Return ObjectId.Null
        End Function
        Public Function InsertVertexAt(indexVertexId As ObjectId, newVertex As PolylineVertex3d) As ObjectId
            SyncVertices()
            Dim Idx = m_VtxObj.FindIndex(Function(v) v.ObjectId = indexVertexId)
            m_VtxObj.Insert(Idx + 1, newVertex)
            If Database IsNot Nothing Then Return Database.AddObject(newVertex, ObjectId)
            Return ObjectId.Null
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncVertices()
            Return m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.ObjectId).ToList().GetEnumerator()
        End Function
        Public Sub ConvertToPolyType(newVal As Poly3dType)
            ' Only the type value changes: no spline is fitted and the pieces stay straight
            ' through the same vertices, while the host's conversion reshapes the polyline into a
            ' spline.
            PolyType = newVal
        End Sub
        Public Sub Straighten()
            ' Only the type is reset here; the host's Straighten also removes the spline-fit
            ' vertices.
            PolyType = Poly3dType.SimplePoly
        End Sub
        Friend Sub StubAttach()
            SyncVertices()
        End Sub
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PntLst = VtxPnts()
            If PntLst.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            Dim PcsLst As New List(Of CrvPiece)
            If PntLst.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(PntLst(0), PntLst(0), 0, 0))
                Return PcsLst
            End If
            Dim SegCnt = If(m_Closed, PntLst.Count, PntLst.Count - 1)
            For i = 0 To SegCnt - 1
                PcsLst.Add(CrvPiece.Line(PntLst(i), PntLst((i + 1) Mod PntLst.Count), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            SyncVertices()
            For Each Vtx In m_VtxObj
                Vtx.Position = Vtx.Position.TransformBy(transform)
            Next
        End Sub
        Public Overrides Sub ReverseCurve()
            SyncVertices()
            Dim PntLst = m_VtxObj.Select(Function(v) v.Position).ToList()
            PntLst.Reverse()
            For i = 0 To PntLst.Count - 1
                m_VtxObj(i).Position = PntLst(i)
            Next
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each Pce In Pieces()
                Dim NewLin As New Line(Pce.BegPnt, Pce.EndPnt)
                NewLin.SetPropertiesFrom(Me)
                entitySet.Add(NewLin)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            Dim PntLst = If(m_VtxObj.Count > 0, m_VtxObj.Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToList(), New List(Of Point3d)(StubVertices))
            StubVertices = PntLst
            m_VtxObj = New List(Of PolylineVertex3d)
        End Sub
        Public Overrides Function ToString() As String
            Return If(m_Closed, "closed ", "") & String.Join(" ", VtxPnts().Select(Function(p) StubFmt(p)))
        End Function
    End Class

    ''' <summary>Intersections of the stand-in's curves, piece by piece, in plan.</summary>
    Friend Module StubIntersect
        Friend Function LineLine2d(a1 As Point2d, a2 As Point2d, b1 As Point2d, b2 As Point2d) As Point2d?
            Dim D = (a2.X - a1.X) * (b2.Y - b1.Y) - (a2.Y - a1.Y) * (b2.X - b1.X)
            If Math.Abs(D) < 1.0E-12 Then Return Nothing
            Dim T = ((b1.X - a1.X) * (b2.Y - b1.Y) - (b1.Y - a1.Y) * (b2.X - b1.X)) / D
            Return New Point2d(a1.X + (a2.X - a1.X) * T, a1.Y + (a2.Y - a1.Y) * T)
        End Function
        Friend Sub Intersect(ent1 As Entity, ent2 As Entity, mode As Intersect, points As Point3dCollection)
            Dim Crv1 = TryCast(ent1, Curve), Crv2 = TryCast(ent2, Curve)
            If Crv1 Is Nothing OrElse Crv2 Is Nothing Then Return
            Dim Ext1 = mode = DatabaseServices.Intersect.ExtendThis OrElse mode = DatabaseServices.Intersect.ExtendBoth
            Dim Ext2 = mode = DatabaseServices.Intersect.ExtendArgument OrElse mode = DatabaseServices.Intersect.ExtendBoth
            For Each P1 In Crv1.Pieces()
                For Each P2 In Crv2.Pieces()
                    ' Extension modes take effect only when the entity is a Line. Arcs and
                    ' polylines are intersected as they stand, where the host would extend them as
                    ' well, an arc to its full circle.
                    For Each Hit In PiecePiece(P1, P2, Ext1 AndAlso TypeOf ent1 Is Line, Ext2 AndAlso TypeOf ent2 Is Line)
                        Dim Dup = False
                        For Each Old As Point3d In points
                            If Old.DistanceTo(Hit) < 0.000001 Then Dup = True
                        Next
                        If Not Dup Then points.Add(Hit)
                    Next
                Next
            Next
        End Sub
        Private Function OnPiece(p As CrvPiece, pnt As Point3d, ext As Boolean) As Double?
            Dim F = p.ClosestFrac(pnt)
            If p.IsArc Then
                If p.PointAtFrac(F).DistanceTo(New Point3d(pnt.X, pnt.Y, p.PointAtFrac(F).Z)) < 0.000001 Then Return F
                Return Nothing
            End If
            Dim Vec = p.EndPnt - p.BegPnt
            Dim LenSq = Vec.X * Vec.X + Vec.Y * Vec.Y
            If LenSq = 0 Then Return Nothing
            Dim T = ((pnt.X - p.BegPnt.X) * Vec.X + (pnt.Y - p.BegPnt.Y) * Vec.Y) / LenSq
            If Not ext AndAlso (T < -0.000000001 OrElse T > 1.000000001) Then Return Nothing
            Return T
        End Function
        Private Function PiecePiece(a As CrvPiece, b As CrvPiece, extA As Boolean, extB As Boolean) As List(Of Point3d)
            Dim Cands As New List(Of Point2d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim Hit = LineLine2d(New Point2d(a.BegPnt.X, a.BegPnt.Y), New Point2d(a.EndPnt.X, a.EndPnt.Y), New Point2d(b.BegPnt.X, b.BegPnt.Y), New Point2d(b.EndPnt.X, b.EndPnt.Y))
                If Hit.HasValue Then Cands.Add(Hit.Value)
            ElseIf a.IsArc AndAlso b.IsArc Then
                Dim Dx = b.Center.X - a.Center.X, Dy = b.Center.Y - a.Center.Y
                Dim D = Math.Sqrt(Dx * Dx + Dy * Dy)
                If D > 0 AndAlso D <= a.Radius + b.Radius AndAlso D >= Math.Abs(a.Radius - b.Radius) Then
                    Dim L = (a.Radius * a.Radius - b.Radius * b.Radius + D * D) / (2 * D)
                    Dim H = Math.Sqrt(Math.Max(0, a.Radius * a.Radius - L * L))
                    Dim Mx = a.Center.X + Dx * L / D, My = a.Center.Y + Dy * L / D
                    Cands.Add(New Point2d(Mx + H * Dy / D, My - H * Dx / D))
                    If H > 0 Then Cands.Add(New Point2d(Mx - H * Dy / D, My + H * Dx / D))
                End If
            Else
                Dim Lin = If(a.IsArc, b, a), Arc = If(a.IsArc, a, b)
                Dim Dx = Lin.EndPnt.X - Lin.BegPnt.X, Dy = Lin.EndPnt.Y - Lin.BegPnt.Y
                Dim Fx = Lin.BegPnt.X - Arc.Center.X, Fy = Lin.BegPnt.Y - Arc.Center.Y
                Dim Qa = Dx * Dx + Dy * Dy, Qb = 2 * (Fx * Dx + Fy * Dy), Qc = Fx * Fx + Fy * Fy - Arc.Radius * Arc.Radius
                Dim Disc = Qb * Qb - 4 * Qa * Qc
                If Qa > 0 AndAlso Disc >= 0 Then
                    For Each Sgn In {-1, 1}
                        Dim T = (-Qb + Sgn * Math.Sqrt(Disc)) / (2 * Qa)
                        Cands.Add(New Point2d(Lin.BegPnt.X + Dx * T, Lin.BegPnt.Y + Dy * T))
                        If Disc = 0 Then Exit For
                    Next
                End If
            End If
            Dim Res As New List(Of Point3d)
            For Each C In Cands
                Dim Pnt = New Point3d(C.X, C.Y, 0)
                Dim Fa = OnPiece(a, Pnt, extA), Fb = OnPiece(b, Pnt, extB)
                If Fa.HasValue AndAlso Fb.HasValue Then
                    ' Crossings are found in plan and take the height of the first piece at that
                    ' spot, so curves that only cross when seen from above still give a point. The
                    ' host's IntersectWith without a projection plane needs them to meet in space.
                    Dim Z = If(a.IsArc, a.BegPnt.Z, a.BegPnt.Z + (a.EndPnt.Z - a.BegPnt.Z) * Fa.Value)
                    Res.Add(New Point3d(C.X, C.Y, Z))
                End If
            Next
            Return Res
        End Function
    End Module

End Namespace
