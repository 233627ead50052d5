' Stand-in for the BricsCAD host's Teigha.DatabaseServices regions and solids, with their own
' geometry. Written from the plug-in's calls.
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

End Namespace
