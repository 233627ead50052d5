' Stand-in for the BricsCAD host: members added for the plug-in's command modules (Cmd008a):
' the entity jig (CircleJig), removing ids from a group (Parcels), 2D extents and the text style of the graphics interface (Support.ExtentsBox),
' the wipeout of symbol blocks (SupExtBlockRec.AddStrings), entity hyperlinks (PntCmdUtils.HyperLink),
' multiline styles and 3D solids of pipe networks (ComPipes), the boundary trace around a seed point (DrwCmdUtils), the MSLTSCALE system variable (GenLegends).
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Partial Public Structure Extents2d
        Private m_Min As Point2d
        Private m_Max As Point2d
        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            m_Min = New Point2d(Math.Min(minX, maxX), Math.Min(minY, maxY))
            m_Max = New Point2d(Math.Max(minX, maxX), Math.Max(minY, maxY))
        End Sub
        Public ReadOnly Property MinPoint As Point2d
            Get
                Return m_Min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return m_Max
            End Get
        End Property
    End Structure
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class Group
        ''' <summary>Takes each of the ids out of the group (Parcels.ObjectRemove).</summary>
        Public Sub Remove(ids As ObjectIdCollection)
            For Each Oid As ObjectId In ids
                Remove(Oid)
            Next
        End Sub
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    Partial Public Class TextStyle
        Public Property TextSize As Double = 1.0
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Partial Public Class JigPromptDistanceOptions
        Public Property Message As String = ""
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>The jig's prompts: each acquisition is one editor prompt (one line of input).</summary>
    Partial Public Class JigPrompts
        Private ReadOnly m_Edt As Editor
        Friend Sub New(edt As Editor)
            m_Edt = edt
        End Sub
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim Opt As New PromptDistanceOptions(options.Message)
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Return m_Edt.GetDistance(Opt)
        End Function
    End Class

    Partial Public MustInherit Class EntityJig
        Private ReadOnly m_Ent As Entity
        Protected Sub New(entity As Entity)
            m_Ent = entity
        End Sub
        Protected ReadOnly Property Entity As Entity
            Get
                Return m_Ent
            End Get
        End Property
        Protected MustOverride Function Update() As Boolean
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    ''' <summary>A wipeout: a closed frame of points in a plane that hides what lies behind it.</summary>
    Partial Public Class Wipeout
        Inherits RasterImage
        Private m_Frm As New List(Of Point3d)
        Public Sub New()
        End Sub
        ''' <summary>Sets the frame from points in the plane of the normal (closed by repeating the first).</summary>
        Public Sub SetFrom(points As Point2dCollection, normal As Vector3d)
            m_Frm = New List(Of Point3d)
            For Each Pnt As Point2d In points
                m_Frm.Add(New Point3d(Pnt.X, Pnt.Y, 0))
            Next
        End Sub
        Public Function GetFrame() As Point3dCollection
            Dim PntCol As New Point3dCollection()
            For Each Pnt In m_Frm
                PntCol.Add(Pnt)
            Next
            Return PntCol
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Frm
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Frm = m_Frm.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "wipeout " & m_Frm.Count & " points"
        End Function
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    ''' <summary>A hyperlink on an entity: the target (Name), its text and a place in the target.</summary>
    Partial Public Class HyperLink
        Implements IDisposable
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The hyperlinks of one entity, kept with the entity.</summary>
    Partial Public Class HyperLinkCollection
        Inherits System.Collections.ObjectModel.Collection(Of HyperLink)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Entity
        Private m_Hyp As HyperLinkCollection
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                If m_Hyp Is Nothing Then m_Hyp = New HyperLinkCollection()
                Return m_Hyp
            End Get
        End Property
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class Database
        ''' <summary>The dictionary of multiline styles (made on first use in the named objects dictionary).</summary>
        Public ReadOnly Property MLStyleDictionaryId As ObjectId
            Get
                Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
                If NodDic.Contains("ACAD_MLINESTYLE") Then Return NodDic.GetAt("ACAD_MLINESTYLE")
                Return NodDic.SetAt("ACAD_MLINESTYLE", New DBDictionary())
            End Get
        End Property
    End Class

    ''' <summary>One line of a multiline style: its offset from the middle, colour and linetype.</summary>
    Partial Public Class MlineStyleElement
        Public Property Offset As Double
        Public Property Color As Teigha.Colors.Color
        Public Property LinetypeId As ObjectId
        Public Sub New(offset As Double, color As Teigha.Colors.Color, linetypeId As ObjectId)
            Me.Offset = offset
            Me.Color = color
            Me.LinetypeId = linetypeId
        End Sub
    End Class

    Partial Public Class MlineStyleElementCollection
        Inherits System.Collections.ObjectModel.Collection(Of MlineStyleElement)
        ''' <summary>Adds an element; the lines stay sorted by offset, highest first.</summary>
        Public Overloads Function Add(element As MlineStyleElement, checkIfReferenced As Boolean) As Integer
            Dim Idx = 0
            While Idx < Count AndAlso Item(Idx).Offset >= element.Offset
                Idx += 1
            End While
            Insert(Idx, element)
            Return Idx
        End Function
    End Class

    ''' <summary>A multiline style: its lines and how the ends are capped.</summary>
    Partial Public Class MlineStyle
        Inherits DBObject
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property StartAngle As Double = Math.PI / 2
        Public Property EndAngle As Double = Math.PI / 2
        Public Property StartInnerArcs As Boolean
        Public Property EndInnerArcs As Boolean
        Public Property StartSquareCap As Boolean
        Public Property EndSquareCap As Boolean
        Public Property StartRoundCap As Boolean
        Public Property EndRoundCap As Boolean
        Public Property Filled As Boolean
        Public ReadOnly Property Elements As New MlineStyleElementCollection()
        Public Sub New()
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
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Partial Public Class Editor
        ''' <summary>
        ''' The closed boundary around a seed point: the visible curves of the current space (arcs as
        ''' chords of at most 5 degrees) are split where they meet, dangling ends are dropped, the
        ''' faces of the remaining network are walked, and the smallest face holding the seed comes
        ''' back as a closed polyline (not in the drawing). Empty when no face holds the seed.
        ''' Islands inside the face are not traced.
        ''' </summary>
        Public Function TraceBoundary(seedPoint As Point3d, detectIslands As Boolean) As DBObjectCollection
            Const Tol As Double = 0.000001
            ' 1. The pieces of every curve as straight segments
            Dim Segs As New List(Of Point2d())
            For Each Obj In m_Doc.Database.StubObjects()
                Dim Ent = TryCast(Obj, Entity)
                If Ent Is Nothing OrElse Ent.IsErased OrElse Not Ent.Visible OrElse Ent.OwnerId <> m_Doc.Database.CurrentSpaceId Then Continue For
                Dim Crvs As New List(Of Curve)
                If TypeOf Ent Is Curve Then Crvs.Add(DirectCast(Ent, Curve))
                If TypeOf Ent Is Region Then Crvs.AddRange(DirectCast(Ent, Region).Loops)
                For Each Crv In Crvs
                    For Each Pce In Crv.Pieces()
                        Dim NumChd = If(Pce.IsArc, Math.Max(1, CInt(Math.Ceiling(Math.Abs(Pce.Sweep) / (Math.PI / 36)))), 1)
                        For k = 0 To NumChd - 1
                            Dim A = Pce.PointAtFrac(k / NumChd), B = Pce.PointAtFrac((k + 1) / NumChd)
                            If A.DistanceTo(B) > Tol Then Segs.Add({New Point2d(A.X, A.Y), New Point2d(B.X, B.Y)})
                        Next
                    Next
                Next
            Next
            ' 2. Cuts where segments cross or touch (fractions along each)
            Dim Cuts = Segs.Select(Function(s) New List(Of Double) From {0.0, 1.0}).ToList()
            For i = 0 To Segs.Count - 1
                For j = i + 1 To Segs.Count - 1
                    Dim P = Segs(i)(0), R = Segs(i)(1) - P, Q = Segs(j)(0), S = Segs(j)(1) - Q
                    Dim Den = R.X * S.Y - R.Y * S.X, QP = Q - P
                    If Math.Abs(Den) > 0.000000001 * R.Length * S.Length Then
                        Dim T = (QP.X * S.Y - QP.Y * S.X) / Den, U = (QP.X * R.Y - QP.Y * R.X) / Den
                        If T > -Tol / R.Length AndAlso T < 1 + Tol / R.Length AndAlso U > -Tol / S.Length AndAlso U < 1 + Tol / S.Length Then
                            Cuts(i).Add(Math.Min(1, Math.Max(0, T)))
                            Cuts(j).Add(Math.Min(1, Math.Max(0, U)))
                        End If
                    ElseIf Math.Abs(QP.X * R.Y - QP.Y * R.X) <= Tol * R.Length Then
                        ' Collinear: each cuts the other at its ends
                        For Each E In {Segs(j)(0), Segs(j)(1)}
                            Dim T = (E - P).DotProduct(R) / R.DotProduct(R)
                            If T > 0 AndAlso T < 1 Then Cuts(i).Add(T)
                        Next
                        For Each E In {Segs(i)(0), Segs(i)(1)}
                            Dim U = (E - Q).DotProduct(S) / S.DotProduct(S)
                            If U > 0 AndAlso U < 1 Then Cuts(j).Add(U)
                        Next
                    End If
                Next
            Next
            ' 3. The network: nodes merged within the tolerance, edges between neighbouring cuts
            Dim Nodes As New List(Of Point2d), Adj As New List(Of HashSet(Of Integer))
            Dim NodeOf = Function(Pnt As Point2d) As Integer
                             For n = 0 To Nodes.Count - 1
                                 If Nodes(n).GetDistanceTo(Pnt) <= Tol * 10 Then Return n
                             Next
                             Nodes.Add(Pnt) : Adj.Add(New HashSet(Of Integer))
                             Return Nodes.Count - 1
                         End Function
            For i = 0 To Segs.Count - 1
                Dim Prv As Integer = -1
                For Each F In Cuts(i).Distinct().OrderBy(Function(x) x)
                    Dim Cur = NodeOf(Segs(i)(0) + (Segs(i)(1) - Segs(i)(0)) * F)
                    If Prv >= 0 AndAlso Prv <> Cur Then Adj(Prv).Add(Cur) : Adj(Cur).Add(Prv)
                    Prv = Cur
                Next
            Next
            ' Dangling ends bound no face
            Dim Dng = Enumerable.Range(0, Nodes.Count).Where(Function(n) Adj(n).Count = 1).ToList()
            Do While Dng.Count > 0
                Dim N = Dng(Dng.Count - 1) : Dng.RemoveAt(Dng.Count - 1)
                If Adj(N).Count <> 1 Then Continue Do
                Dim M = Adj(N).First()
                Adj(N).Clear() : Adj(M).Remove(N)
                If Adj(M).Count = 1 Then Dng.Add(M)
            Loop
            ' 4. The faces: leave each node by the edge next clockwise from the one arrived on
            Dim Ordr = Enumerable.Range(0, Nodes.Count).Select(Function(n) Adj(n).OrderBy(Function(m) Math.Atan2(Nodes(m).Y - Nodes(n).Y, Nodes(m).X - Nodes(n).X)).ToList()).ToList()
            Dim Seen As New HashSet(Of Long), BstLop As List(Of Point2d) = Nothing, BstAre As Double = Double.MaxValue
            Dim Seed As New Point2d(seedPoint.X, seedPoint.Y)
            For U0 = 0 To Nodes.Count - 1
                For Each V0 In Ordr(U0)
                    If Seen.Contains(CLng(U0) * Nodes.Count + V0) Then Continue For
                    Dim Lop As New List(Of Point2d), U = U0, V = V0
                    Do While Seen.Add(CLng(U) * Nodes.Count + V)
                        Lop.Add(Nodes(U))
                        Dim Nbr = Ordr(V), Idx = Nbr.IndexOf(U)
                        Dim W = Nbr((Idx - 1 + Nbr.Count) Mod Nbr.Count)
                        U = V : V = W
                    Loop
                    Dim Are As Double = 0, Ins As Boolean = False
                    For k = 0 To Lop.Count - 1
                        Dim A = Lop(k), B = Lop((k + 1) Mod Lop.Count)
                        Are += (A.X * B.Y - B.X * A.Y) / 2
                        If (A.Y > Seed.Y) <> (B.Y > Seed.Y) AndAlso Seed.X < A.X + (B.X - A.X) * (Seed.Y - A.Y) / (B.Y - A.Y) Then Ins = Not Ins
                    Next
                    If Ins AndAlso Are > 0 AndAlso Are < BstAre Then BstAre = Are : BstLop = Lop
                Next
            Next
            Dim RetCol As New DBObjectCollection()
            If BstLop Is Nothing Then Return RetCol
            ' 5. The face as a polyline, points in line with their neighbours left out
            Dim Pln As New Polyline()
            For k = 0 To BstLop.Count - 1
                Dim A = BstLop((k - 1 + BstLop.Count) Mod BstLop.Count), B = BstLop(k), C = BstLop((k + 1) Mod BstLop.Count)
                If Math.Abs((B - A).X * (C - B).Y - (B - A).Y * (C - B).X) <= 0.0000001 * (B - A).Length * (C - B).Length AndAlso (B - A).DotProduct(C - B) > 0 Then Continue For
                Pln.AddVertexAt(Pln.NumberOfVertices, B, 0, 0, 0)
            Next
            Pln.Closed = True
            RetCol.Add(Pln)
            Return RetCol
        End Function
    End Class
End Namespace

Namespace Bricscad.ApplicationServices
    ' Model space linetype scaling (GenLegends.LtypeLegend reads it): on, as in a new drawing.
    Partial Public NotInheritable Class Application
        Shared Sub New()
            m_SysVar("MSLTSCALE") = 1
        End Sub
    End Class
End Namespace
