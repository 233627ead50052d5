Imports System.IO
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

''' <summary>
''' Figure commands: figures are the 2D and 3D polylines of linear survey features, named by the
''' NAME and DESC of their DSMW_XDATA. Each member is one command-line job of #Region "22 Figure
''' Optioons"; vertices are read with SupExtFigures.GetData (a vertex carries the bulge of the
''' segment it starts) and written back in place, so a figure keeps its handle and data.
''' </summary>
Public NotInheritable Class FigCmdUtils

    ' A class of shared members, not a module: a module's members would stand in the whole
    ' TorneTix namespace and hide System.Convert and the Sup* members of the same names.
    Private Sub New()
    End Sub

    'Keys
    Private Const FigApp As String = "DSMW_XDATA"
    ''' <summary>
    ''' Name of the extended-data application under which RemoveArcs stores each removed bulge,
    ''' keyed by vertex index, plus a VTXCNT entry. RestoreArcs reads those entries back and then
    ''' deletes them; FigApp holds the figure's own tags, such as NAME and DESC.
    ''' </summary>
    Private Const ArcApp As String = "DSMW_FIGARCS"

#Region "Helpers"

    ''' <summary>
    ''' Each use calls SupExtEditor.ActEdt again rather than keeping an editor, so the shared
    ''' members and the lambdas below reach the editor through one path.
    ''' </summary>
    Private Shared Function ActEdt() As Editor
        Return SupExtEditor.ActEdt
    End Function

    ''' <summary>Picks one figure; Null when cancelled</summary>
    Private Shared Function PickFigure(ByVal PmtStr As String, Optional ByVal Only3d As Boolean = False) As ObjectId
        ' The prompt starts with vbLf so it begins on a new command line; every prompt in this
        ' class follows the same "DS> text: " form.
        Dim FigOpt As New PromptEntityOptions(vbLf & "DS> " & PmtStr & ": ")
        FigOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' With exactMatch True only Polyline itself is accepted, not derived classes. When Only3d
        ' is set, only Polyline3d can be picked, which Grade and Linear need because they work
        ' with one elevation per vertex.
        If Not Only3d Then FigOpt.AddAllowedClass(GetType(Polyline), True)
        FigOpt.AddAllowedClass(GetType(Polyline3d), True)
        Dim FigRes As PromptEntityResult = ActEdt.GetEntity(FigOpt)
        ' A cancelled or failed pick returns ObjectId.Null. Callers test it with IsNull, and
        ' OnFigure also does nothing on Null.
        Return If(FigRes.Status = PromptStatus.OK, FigRes.ObjectId, ObjectId.Null)
    End Function

    ''' <summary>Selects figures (2D and 3D polylines); empty when nothing is selected</summary>
    Private Shared Function SelectFigures(Optional ByVal Only3d As Boolean = False) As List(Of ObjectId)
        Dim RetLst As New List(Of ObjectId)
        Dim SelOpt As New PromptSelectionOptions With {.MessageForAdding = vbLf & "DS> Select Figures: "}
        ' DXF type names filter the selection. The POLYLINE name takes in more entity kinds than
        ' these commands handle, so each selected object is opened and checked below.
        Dim SelFil As New SelectionFilter({New TypedValue(0, "LWPOLYLINE,POLYLINE")})
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelOpt, SelFil)
        If SelRes.Status <> PromptStatus.OK Then Return RetLst
        ' This transaction only reads the entities to check their types; nothing is changed before
        ' the commit.
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each SelOid As ObjectId In SelRes.Value.GetObjectIds
                Dim SelEnt As Entity = SelOid.GetObject(OpenMode.ForRead)
                ' A Polyline3d is always kept. A Polyline is kept only when Only3d is False, and
                ' any other object passed by the filter is dropped here.
                If TypeOf SelEnt Is Polyline3d OrElse (Not Only3d AndAlso TypeOf SelEnt Is Polyline) Then RetLst.Add(SelOid)
            Next
            Trans.Commit()
        End Using
        ' The list is empty on cancel, so callers check Count before asking anything more.
        Return RetLst
    End Function

    ''' <summary>Asks a number; Nothing when cancelled (Enter takes the default)</summary>
    Private Shared Function AskDouble(ByVal PmtStr As String, ByVal DefVal As Double, Optional ByVal AllNeg As Boolean = True, Optional ByVal AllZer As Boolean = True) As Double?
        ' UseDefaultValue makes Enter return DefVal. AllNeg and AllZer default to True, and
        ' callers pass False to demand a positive value, e.g. for areas, radii and spacings.
        Dim DblOpt As New PromptDoubleOptions(vbLf & "DS> " & PmtStr & ": ") With {.DefaultValue = DefVal, .UseDefaultValue = True, .AllowNegative = AllNeg, .AllowZero = AllZer}
        Dim DblRes As PromptDoubleResult = ActEdt.GetDouble(DblOpt)
        ' Cancel gives Nothing, so the caller sees HasValue False and stops.
        If DblRes.Status <> PromptStatus.OK Then Return Nothing
        Return DblRes.Value
    End Function

    ''' <summary>Asks a point; Nothing on Enter or cancel</summary>
    Private Shared Function AskPoint(ByVal PmtStr As String) As Point3d?
        ' AllowNone makes Enter return PromptStatus.None, which maps to Nothing like a cancel. The
        ' loop commands Delete and Insert end on it.
        Dim PntOpt As New PromptPointOptions(vbLf & "DS> " & PmtStr & ": ") With {.AllowNone = True}
        Dim PntRes As PromptPointResult = ActEdt.GetPoint(PntOpt)
        If PntRes.Status <> PromptStatus.OK Then Return Nothing
        Return PntRes.Value
    End Function

    ''' <summary>Writes the vertices back into the figure (same entity, same handle)</summary>
    Private Shared Sub SetData(ByVal FigEnt As Entity, ByVal VtxLst As List(Of Vertex3d), ByVal IsCls As Boolean)
        ' The 2D branch rebuilds the vertex list of the same Polyline in place, so the entity
        ' keeps its handle, extended data and properties.
        If TypeOf FigEnt Is Polyline Then
            Dim FigPln As Polyline = FigEnt
            ' The old count is captured before anything is added; the removal loop below depends
            ' on it.
            Dim OldCnt As Integer = FigPln.NumberOfVertices
            ' New vertices first, then the old ones off the front, so it never runs empty.
            For VtxIdx As Integer = 0 To VtxLst.Count - 1
                Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                ' New vertices go after all old ones at index OldCnt + VtxIdx, with zero widths.
                ' Only X and Y are used, because a 2D polyline has one elevation, set below.
                FigPln.AddVertexAt(OldCnt + VtxIdx, New Point2d(VtxPnt.X, VtxPnt.Y), VtxLst(VtxIdx).Bulge, 0, 0)
            Next
            ' Removing index 0 exactly OldCnt times drops the old vertices and leaves the new ones
            ' in order. Example: 3 old and 4 new give 7 vertices, and three removals at the front
            ' leave the 4 new.
            For VtxIdx As Integer = 1 To OldCnt
                FigPln.RemoveVertexAt(0)
            Next
            ' The whole 2D figure takes the Z of the first new vertex. An empty list leaves the
            ' old elevation in place.
            If VtxLst.Count > 0 Then FigPln.Elevation = VtxLst(0).Point.Z
            ' The closed flag decides whether the segment from the last vertex back to the first
            ' is drawn; the last vertex's bulge then shapes that closing segment.
            FigPln.Closed = IsCls
        Else
            Dim FigPl3 As Polyline3d = FigEnt
            ' SetData must run inside an open transaction, which OnFigure, ForEachFigure or
            ' Connect provide. New PolylineVertex3d objects are registered with that top
            ' transaction.
            Dim ActTrn As Transaction = FigEnt.Database.TransactionManager.TopTransaction
            ' The old vertex ids are taken before appending, so only they are erased afterwards.
            Dim OldIds As List(Of ObjectId) = FigPl3.Cast(Of ObjectId).ToList
            For Each CurVtx As Vertex3d In VtxLst
                ' A 3D polyline has no bulges, so only the point of each Vertex3d is used.
                Dim NewVtx As New PolylineVertex3d(CurVtx.Point)
                FigPl3.AppendVertex(NewVtx)
                ActTrn.AddNewlyCreatedDBObject(NewVtx, True)
            Next
            ' The old vertices are erased only after the new ones are appended, so the polyline is
            ' never left without vertices.
            For Each OldOid As ObjectId In OldIds
                OldOid.GetObject(OpenMode.ForWrite).Erase()
            Next
            FigPl3.Closed = IsCls
        End If
    End Sub

    ''' <summary>Adds a new figure beside the source (its layer, colour and figure data)</summary>
    Private Shared Function AddFigure(ByVal SrcEnt As Entity, ByVal VtxLst As List(Of Vertex3d), ByVal IsCls As Boolean, ByVal Is3d As Boolean) As Entity
        ' AddFigure needs an open transaction, because it appends to an owner block record and
        ' registers the entity with TopTransaction.
        Dim NewEnt As Entity
        If Is3d Then
            Dim PntCol As New Point3dCollection
            For Each CurVtx As Vertex3d In VtxLst
                PntCol.Add(CurVtx.Point)
            Next
            ' The 3D figure is a SimplePoly through the points; any bulges in the list are
            ' ignored.
            NewEnt = New Polyline3d(Poly3dType.SimplePoly, PntCol, IsCls)
        Else
            Dim NewPln As New Polyline
            For VtxIdx As Integer = 0 To VtxLst.Count - 1
                ' The 2D figure keeps each vertex's bulge, so arcs survive, e.g. in Break and in
                ' Convert back to 2D.
                NewPln.AddVertexAt(VtxIdx, New Point2d(VtxLst(VtxIdx).Point.X, VtxLst(VtxIdx).Point.Y), VtxLst(VtxIdx).Bulge, 0, 0)
            Next
            ' The elevation comes from the first vertex, so the list must hold at least one vertex
            ' for a 2D figure.
            NewPln.Elevation = VtxLst(0).Point.Z
            NewPln.Closed = IsCls
            NewEnt = NewPln
        End If
        Dim ActDbs As Database = SupExtDatabase.ActDbs
        ' With a source, layer, colour and the other common properties are copied from it. Without
        ' one, as in Traverse, the database defaults are used.
        If SrcEnt IsNot Nothing Then NewEnt.SetPropertiesFrom(SrcEnt) Else NewEnt.SetDatabaseDefaults()
        ' The new figure goes into the same block record as its source (for example model space),
        ' or into the current space when there is no source.
        Dim OwnOid As ObjectId = If(SrcEnt IsNot Nothing, SrcEnt.OwnerId, ActDbs.CurrentSpaceId)
        Dim OwnRec As BlockTableRecord = OwnOid.GetObject(OpenMode.ForWrite)
        OwnRec.AppendEntity(NewEnt)
        ActDbs.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(NewEnt, True)
        If SrcEnt IsNot Nothing Then
            ' The source's DSMW_XDATA pairs are copied, so the new figure carries the same NAME
            ' and DESC. Daylight then overwrites NAME.
            Dim XdtDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(SrcEnt, FigApp)
            If XdtDic.Count > 0 Then SupExtEntity.SetExtended(NewEnt, XdtDic, FigApp)
        End If
        Return NewEnt
    End Function

    ''' <summary>Point at a fraction of a segment (by angle on an arc); elevation linear</summary>
    Private Shared Function SegPoint(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal BulFac As Double, ByVal FrcVal As Double) As Point3d
        ' Elevation is interpolated linearly by the fraction on both straight and arc segments.
        Dim ZedVal As Double = BegPnt.Z + (EndPnt.Z - BegPnt.Z) * FrcVal
        ' A straight segment is plain linear interpolation in X and Y.
        If BulFac = 0 Then Return New Point3d(BegPnt.X + (EndPnt.X - BegPnt.X) * FrcVal, BegPnt.Y + (EndPnt.Y - BegPnt.Y) * FrcVal, ZedVal)
        ' The centre is left of the chord for a positive bulge: (L/2)(1-b²)/(2b) from its middle.
        Dim ChdX As Double = EndPnt.X - BegPnt.X, ChdY As Double = EndPnt.Y - BegPnt.Y
        ' CenFac is the centre's distance from the chord middle divided by the chord length.
        ' Example: bulge 0.4142 (a 90° arc) gives (1 − 0.1716)/1.6569 = 0.5, and bulge 1 (a
        ' semicircle) gives 0, a centre on the chord.
        Dim CenFac As Double = (1 - BulFac * BulFac) / (4 * BulFac)
        ' The offset runs along the chord's left normal (−ChdY, ChdX). For chord (0,0)-(2,0) and
        ' bulge 0.4142 the centre is (1, 0 + 2·0.5) = (1,1), with radius √2.
        Dim CenX As Double = (BegPnt.X + EndPnt.X) / 2 - ChdY * CenFac, CenY As Double = (BegPnt.Y + EndPnt.Y) / 2 + ChdX * CenFac
        ' The sweep 4·atan(bulge) is signed: a negative bulge rotates clockwise. The point's angle
        ' is that sweep times the fraction.
        Dim RotAng As Double = 4 * Math.Atan(BulFac) * FrcVal
        Dim RelX As Double = BegPnt.X - CenX, RelY As Double = BegPnt.Y - CenY
        ' The begin point is rotated about the centre. For the example above with fraction 1,
        ' relative (−1,−1) turned 90° becomes (1,−1), i.e. the end point (2,0).
        Return New Point3d(CenX + RelX * Math.Cos(RotAng) - RelY * Math.Sin(RotAng), CenY + RelX * Math.Sin(RotAng) + RelY * Math.Cos(RotAng), ZedVal)
    End Function

    ''' <summary>Bulge of a part of an arc segment (fraction of its sweep)</summary>
    Private Shared Function PartBulge(ByVal BulFac As Double, ByVal FrcVal As Double) As Double
        ' A bulge is tan(sweep/4), so a part of the sweep has bulge tan(atan(b)·f). Example: a
        ' semicircle (b = 1) halved gives tan(π/8) = 0.4142, a quarter arc. A straight segment
        ' stays 0.
        Return Math.Tan(Math.Atan(BulFac) * FrcVal)
    End Function

    ''' <summary>Plan length of a segment (arc length for a bulge)</summary>
    Friend Shared Function SegLength(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal BulFac As Double) As Double
        Dim ChdLen As Double = SupGenMath.Distance(BegPnt, EndPnt)
        ' A zero bulge would make sin(0) a divisor below, so straight and zero-length segments
        ' return the chord.
        If BulFac = 0 OrElse ChdLen = 0 Then Return ChdLen
        Dim SwpAng As Double = Math.Abs(4 * Math.Atan(BulFac))
        ' Arc length is radius times sweep, with radius = chord/(2·sin(sweep/2)). Example: bulge 1
        ' and chord 10 give sweep π, radius 5 and length 5π ≈ 15.708.
        Return ChdLen / (2 * Math.Sin(SwpAng / 2)) * SwpAng
    End Function

    ''' <summary>Index of the vertex nearest in plan</summary>
    Private Shared Function NearVertex(ByVal VtxLst As List(Of Vertex3d), ByVal PikPnt As Point3d) As Integer
        ' The scan starts at the first vertex. Strict "<" means a tie keeps the earlier vertex,
        ' and a one-vertex list returns 0.
        Dim RetIdx As Integer = 0
        For VtxIdx As Integer = 1 To VtxLst.Count - 1
            If SupGenMath.Distance(VtxLst(VtxIdx).Point, PikPnt) < SupGenMath.Distance(VtxLst(RetIdx).Point, PikPnt) Then RetIdx = VtxIdx
        Next
        Return RetIdx
    End Function

    ''' <summary>Segment nearest in plan and the fraction along it of the closest point</summary>
    Private Shared Function NearSegment(ByVal FigCrv As Curve, ByVal PikPnt As Point3d, ByRef FrcVal As Double) As Integer
        ' The search is done in plan: the pick is moved to Z 0 and matched against the curve that
        ' SupExtCurve.Flattened returns.
        Dim FltCrv As Curve = SupExtCurve.Flattened(FigCrv)
        Dim OnePnt As Point3d = FltCrv.GetClosestPointTo(New Point3d(PikPnt.X, PikPnt.Y, 0), False)
        ' The whole part of the parameter is taken as the segment index and the rest as the
        ' fraction along it, one unit per segment.
        Dim PrmVal As Double = FltCrv.GetParameterAtPoint(OnePnt)
        ' At the very end of an open figure the parameter equals EndParam. For 4 vertices that is
        ' 3.0, whose floor 3 has no segment, so it is held to 2, which gives fraction 1 on the
        ' last segment.
        Dim SegIdx As Integer = Math.Min(CInt(Math.Floor(PrmVal)), CInt(Math.Ceiling(FltCrv.EndParam)) - 1)
        ' FrcVal is returned through ByRef and lies in 0..1 along segment SegIdx.
        FrcVal = PrmVal - SegIdx
        Return SegIdx
    End Function

    ''' <summary>Reversed vertex list; bulges move to the segment starts and change sign</summary>
    Private Shared Function Reversed(ByVal VtxLst As List(Of Vertex3d)) As List(Of Vertex3d)
        Dim RetLst As New List(Of Vertex3d)
        Dim VtxCnt As Integer = VtxLst.Count
        ' The vertices are walked from last to first, so the first new vertex is the old last one.
        For VtxIdx As Integer = VtxCnt - 1 To 0 Step -1
            ' The segment that ran from old k−1 to old k now starts at old k, so that vertex takes
            ' −bulge(k−1). Example: points P0,P1,P2 with bulges b0,b1,0 become P2(−b1), P1(−b0),
            ' P0(0).
            RetLst.Add(New Vertex3d(VtxLst(VtxIdx).Point, If(VtxIdx > 0, -VtxLst(VtxIdx - 1).Bulge, 0.0)))
        Next
        Return RetLst
    End Function

    ''' <summary>Cumulative plan distance at each vertex</summary>
    Private Shared Function Stations(ByVal VtxLst As List(Of Vertex3d)) As List(Of Double)
        ' The first vertex is at station 0, so the list has one entry per vertex and indexes line
        ' up with VtxLst.
        Dim RetLst As New List(Of Double) From {0.0}
        For VtxIdx As Integer = 1 To VtxLst.Count - 1
            ' Each station adds the length of the segment leading into that vertex, with arc
            ' length for a bulge. A closed figure's closing segment is not counted.
            RetLst.Add(RetLst(VtxIdx - 1) + SegLength(VtxLst(VtxIdx - 1).Point, VtxLst(VtxIdx).Point, VtxLst(VtxIdx - 1).Bulge))
        Next
        Return RetLst
    End Function

    ''' <summary>Vertex with a new elevation</summary>
    Private Shared Function AtElev(ByVal CurVtx As Vertex3d, ByVal NewElv As Double) As Vertex3d
        ' Only Z changes; plan position and bulge are kept.
        Return New Vertex3d(New Point3d(CurVtx.Point.X, CurVtx.Point.Y, NewElv), CurVtx.Bulge)
    End Function

    ''' <summary>Runs a job on each selected figure inside one transaction; returns the count changed</summary>
    Private Shared Function ForEachFigure(ByVal FigLst As List(Of ObjectId), ByVal FigJob As Func(Of Entity, Boolean)) As Integer
        ' ForEachFigure returns the number of figures for which FigJob returned True, not the
        ' number selected.
        Dim ChgCnt As Integer = 0
        ' One transaction covers all figures. An exception inside a job leaves the Using without
        ' Commit, so none of the changes stay.
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            For Each FigOid As ObjectId In FigLst
                ' Each figure is opened for write even when the job only reads, as in Output.
                If FigJob(FigOid.GetObject(OpenMode.ForWrite)) Then ChgCnt += 1
            Next
            Trans.Commit()
        End Using
        Return ChgCnt
    End Function

    ''' <summary>Runs a job on one picked figure inside a transaction</summary>
    Private Shared Sub OnFigure(ByVal FigOid As ObjectId, ByVal FigJob As Action(Of Entity))
        ' A cancelled pick gives a Null id, and nothing is opened.
        If FigOid.IsNull Then Exit Sub
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' Even when the job leaves early through Exit Sub, Commit still runs; any change made
            ' before that point stays.
            FigJob(FigOid.GetObject(OpenMode.ForWrite))
            Trans.Commit()
        End Using
    End Sub

    ''' <summary>The figure's closed flag (one that only ends where it starts is open)</summary>
    Private Shared Function IsShut(ByVal FigEnt As Entity) As Boolean
        ' Both Polyline and Polyline3d are Curves, so one cast reads the flag for either kind.
        Return CType(FigEnt, Curve).Closed
    End Function

    Private Shared Sub Echo(ByVal MsgStr As String)
        ' Every message gets the "DS> " prefix on its own line.
        SupExtEditor.EchoString(ActEdt, "DS> " & MsgStr, True)
    End Sub

    ''' <summary>Signed plan area (positive counter-clockwise), arcs included</summary>
    Private Shared Function SignedArea(ByVal VtxLst As List(Of Vertex3d)) As Double
        ' The sum is the shoelace sum plus a circular-segment term for each arc; the final halving
        ' applies to both.
        Dim AreSum As Double = 0
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            ' Mod wraps the last vertex to the first, so the list is always treated as closed.
            Dim BegPnt As Point3d = VtxLst(VtxIdx).Point, EndPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
            ' This is the cross product of consecutive vertices, the shoelace term.
            AreSum += BegPnt.X * EndPnt.Y - EndPnt.X * BegPnt.Y
            Dim BulFac As Double = VtxLst(VtxIdx).Bulge
            If BulFac <> 0 Then
                ' The signed sweep makes a positive bulge (arc to the left of the segment) add
                ' area and a negative bulge subtract it.
                Dim SwpAng As Double = 4 * Math.Atan(BulFac)
                Dim RadLen As Double = SupGenMath.Distance(BegPnt, EndPnt) / (2 * Math.Sin(Math.Abs(SwpAng) / 2))
                ' This adds r²(θ − sin θ), halved below, the area between chord and arc. Example:
                ' a semicircle on chord 2 has r 1 and θ π, adding π/2, the half disc.
                AreSum += RadLen * RadLen * (SwpAng - Math.Sin(SwpAng))
            End If
        Next
        Return AreSum / 2
    End Function

    ''' <summary>Plan intersection of the lines through A1-A2 and B1-B2 (Nothing when parallel)</summary>
    Private Shared Function LineMeet(ByVal OneBeg As Point3d, ByVal OneEnd As Point3d, ByVal TwoBeg As Point3d, ByVal TwoEnd As Point3d) As Point3d?
        ' LineMeet solves OneBeg + t·One = TwoBeg + s·Two for t by Cramer's rule. The lines are
        ' unbounded, so t may fall outside 0..1.
        Dim OneX As Double = OneEnd.X - OneBeg.X, OneY As Double = OneEnd.Y - OneBeg.Y
        Dim TwoX As Double = TwoEnd.X - TwoBeg.X, TwoY As Double = TwoEnd.Y - TwoBeg.Y
        Dim DenVal As Double = OneX * TwoY - OneY * TwoX
        ' A near-zero cross product means parallel lines; the limit is absolute, not scaled by the
        ' lengths.
        If Math.Abs(DenVal) < 0.000000001 Then Return Nothing
        ' Example: One (0,0)-(1,0) and Two (2,−1)-(2,1) give DenVal 2 and ParVal ((2)·2 −
        ' (−1)·0)/2 = 2, i.e. the point (2,0).
        Dim ParVal As Double = ((TwoBeg.X - OneBeg.X) * TwoY - (TwoBeg.Y - OneBeg.Y) * TwoX) / DenVal
        ' The result takes OneBeg's Z; AreaSlide replaces it with the vertex's own Z.
        Return New Point3d(OneBeg.X + OneX * ParVal, OneBeg.Y + OneY * ParVal, OneBeg.Z)
    End Function

#End Region

#Region "Figure Commands"

    ''' <summary>
    ''' FFV: feeds the vertices of a figure, from one picked vertex to another, as points into the
    ''' running command (transparent use)
    ''' </summary>
    Public Shared Sub Follow()
        ' All three prompts come before any transaction, and a cancel at any of them sends
        ' nothing.
        Dim FigOid As ObjectId = PickFigure("Select Figure To Follow")
        If FigOid.IsNull Then Exit Sub
        Dim BegPnt As Point3d? = AskPoint("Follow From Vertex")
        If Not BegPnt.HasValue Then Exit Sub
        Dim EndPnt As Point3d? = AskPoint("Follow To Vertex")
        If Not EndPnt.HasValue Then Exit Sub
        Dim PntLst As New List(Of Point3d)
        ' The points are gathered inside the transaction and pumped only after it closes.
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             ' The picks choose the nearest vertices; the picked points themselves
                             ' are never sent.
                             Dim BegIdx As Integer = NearVertex(VtxLst, BegPnt.Value), EndIdx As Integer = NearVertex(VtxLst, EndPnt.Value)
                             ' A closed figure is followed forward round its start; an open one either way.
                             Dim StpVal As Integer = If(EndIdx >= BegIdx OrElse IsShut(FigEnt), 1, -1)
                             ' Example: a closed figure of 5 vertices followed from 3 to 1 gives
                             ' 3,4,0,1; an open one goes back 3,2,1.
                             Dim VtxIdx As Integer = BegIdx
                             Do
                                 PntLst.Add(VtxLst(VtxIdx).Point)
                                 ' The end vertex is added before the test, so it is included, and
                                 ' equal picks send one point.
                                 If VtxIdx = EndIdx Then Exit Do
                                 ' Adding Count before Mod keeps a −1 step from vertex 0 in range.
                                 VtxIdx = (VtxIdx + StpVal + VtxLst.Count) Mod VtxLst.Count
                             Loop
                         End Sub)
        For Each CurPnt As Point3d In PntLst
            ' The first False from PumpPntString stops the rest of the points, and the message
            ' reports how many were gathered.
            If Not SupExtEditor.PumpPntString(ActEdt, CurPnt) Then
                Echo("No Command Running To Follow: " & PntLst.Count & " Vertices.")
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' FigAreSld: slides one side of a closed figure parallel (its ends kept on the neighbouring
    ''' sides) until the figure holds the given area
    ''' </summary>
    Public Shared Sub AreaSlide()
        Dim FigOid As ObjectId = PickFigure("Select Closed Figure")
        If FigOid.IsNull Then Exit Sub
        Dim SidPnt As Point3d? = AskPoint("Pick Side To Slide")
        If Not SidPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             ' A figure that is not closed, or has fewer than 3 vertices, is left
                             ' unchanged; OnFigure still commits, with nothing to write.
                             If Not IsShut(FigEnt) OrElse VtxLst.Count < 3 Then Echo("Figure Must Be Closed.") : Exit Sub
                             Dim FrcVal As Double
                             ' The side runs from SidIdx to SidIdx+1. On a closed figure it may be
                             ' the closing segment, whose end NxtIdx wraps to 0.
                             Dim SidIdx As Integer = NearSegment(FigEnt, SidPnt.Value, FrcVal)
                             Dim VtxCnt As Integer = VtxLst.Count
                             ' PrvIdx starts the side before, and FarIdx ends the side after.
                             ' Example: side 2 of a triangle gives Prv 1, Nxt 0, Far 1, so both
                             ' neighbours share a vertex.
                             Dim PrvIdx As Integer = (SidIdx - 1 + VtxCnt) Mod VtxCnt, NxtIdx As Integer = (SidIdx + 1) Mod VtxCnt, FarIdx As Integer = (SidIdx + 2) Mod VtxCnt
                             ' All three segments must be straight, because the moved ends are
                             ' found by LineMeet on straight lines.
                             If VtxLst(PrvIdx).Bulge <> 0 OrElse VtxLst(SidIdx).Bulge <> 0 OrElse VtxLst(NxtIdx).Bulge <> 0 Then Echo("Side And Its Neighbours Must Be Straight.") : Exit Sub
                             ' The sign of the area tells the winding, used below for the outward
                             ' direction; its absolute value is the default offered.
                             Dim OldAre As Double = SignedArea(VtxLst)
                             ' Zero and negative areas are refused by the prompt.
                             Dim NewAre As Double? = AskDouble("New Area", Math.Abs(OldAre), False, False)
                             If Not NewAre.HasValue Then Exit Sub
                             Dim BegPnt As Point3d = VtxLst(SidIdx).Point, EndPnt As Point3d = VtxLst(NxtIdx).Point
                             Dim SidLen As Double = SupGenMath.Distance(BegPnt, EndPnt)
                             ' Outward unit normal: right of the side for a counter-clockwise figure.
                             Dim SgnVal As Double = If(OldAre > 0, 1.0, -1.0)
                             ' (dy, −dx)/length is the right-hand normal, and SgnVal flips it for
                             ' a clockwise figure. Example: bottom side (0,0)-(10,0) of a
                             ' counter-clockwise square gives (0,−1), pointing outside.
                             Dim NrmX As Double = SgnVal * (EndPnt.Y - BegPnt.Y) / SidLen, NrmY As Double = -SgnVal * (EndPnt.X - BegPnt.X) / SidLen
                             Dim TryLst As List(Of Vertex3d) = Nothing
                             ' AreAt shifts the side by SldDis along the normal, moves its two
                             ' ends to where the shifted line meets the neighbouring sides' lines,
                             ' and returns the resulting area. It also leaves that vertex list in
                             ' TryLst.
                             Dim AreAt = Function(SldDis As Double) As Double
                                             Dim OfsBeg As New Point3d(BegPnt.X + NrmX * SldDis, BegPnt.Y + NrmY * SldDis, BegPnt.Z)
                                             Dim OfsEnd As New Point3d(EndPnt.X + NrmX * SldDis, EndPnt.Y + NrmY * SldDis, EndPnt.Z)
                                             Dim NewBeg As Point3d? = LineMeet(OfsBeg, OfsEnd, VtxLst(PrvIdx).Point, BegPnt)
                                             Dim NewEnd As Point3d? = LineMeet(OfsBeg, OfsEnd, EndPnt, VtxLst(FarIdx).Point)
                                             ' Each try starts from a fresh copy of the original
                                             ' vertices, so tries do not build on each other.
                                             TryLst = New List(Of Vertex3d)(VtxLst)
                                             ' When LineMeet finds parallel lines, the plainly
                                             ' shifted point is used; each moved vertex keeps its
                                             ' original Z and gets bulge 0.
                                             TryLst(SidIdx) = New Vertex3d(New Point3d(If(NewBeg, OfsBeg).X, If(NewBeg, OfsBeg).Y, BegPnt.Z), 0)
                                             TryLst(NxtIdx) = New Vertex3d(New Point3d(If(NewEnd, OfsEnd).X, If(NewEnd, OfsEnd).Y, EndPnt.Z), 0)
                                             Return Math.Abs(SignedArea(TryLst))
                                         End Function
                             ' Secant steps from the side length as the first slope (area per unit slide).
                             Dim OfsDis As Double = (NewAre.Value - Math.Abs(OldAre)) / SidLen
                             ' Slide 0 with the old area is the second point the first secant step
                             ' needs.
                             Dim PrvDis As Double = 0, PrvAre As Double = Math.Abs(OldAre)
                             For IteCnt As Integer = 1 To 50
                                 Dim CurAre As Double = AreAt(OfsDis)
                                 ' The loop stops when the area is within 1e-7 of the target, or
                                 ' when it did not change, which would divide by zero below; at
                                 ' most 50 steps run.
                                 If Math.Abs(CurAre - NewAre.Value) < 0.0000001 OrElse CurAre = PrvAre Then Exit For
                                 ' The secant step: the next slide follows the line through the
                                 ' last two (slide, area) pairs to the target area.
                                 Dim NxtDis As Double = OfsDis + (NewAre.Value - CurAre) * (OfsDis - PrvDis) / (CurAre - PrvAre)
                                 PrvDis = OfsDis : PrvAre = CurAre : OfsDis = NxtDis
                             Next
                             ' AreAt runs once more so that TryLst holds the vertices for the
                             ' final OfsDis, since the loop may end after computing a slide it did
                             ' not try.
                             AreAt(OfsDis)
                             ' The figure is written back closed, in place.
                             SetData(FigEnt, TryLst, True)
                             Echo(String.Format("Side Slid {0:F3}, Area {1:F3}", OfsDis, Math.Abs(SignedArea(TryLst))))
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigAutCon: joins figures of one kind whose ends meet within a tolerance; a figure whose ends
    ''' then meet is closed
    ''' </summary>
    Public Shared Sub Connect()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        ' Joining needs at least two figures.
        If FigLst.Count < 2 Then Exit Sub
        ' The default tolerance is 0.01; zero is allowed, negative is not.
        Dim TolVal As Double? = AskDouble("Connect Tolerance", 0.01, False)
        If Not TolVal.HasValue Then Exit Sub
        Dim JoiCnt As Integer = 0
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' Passes repeat until one finds nothing to join. After each join the loops restart,
            ' because FigLst has just lost an item and cannot be enumerated further.
            Dim Fnd As Boolean = True
            While Fnd
                Fnd = False
                For Each OneOid As ObjectId In FigLst
                    ' Figures are reopened for write within the same transaction on each pass.
                    Dim OneEnt As Entity = OneOid.GetObject(OpenMode.ForWrite)
                    ' Closed figures are never joined.
                    If IsShut(OneEnt) Then Continue For
                    For Each TwoOid As ObjectId In FigLst
                        If TwoOid = OneOid Then Continue For
                        Dim TwoEnt As Entity = TwoOid.GetObject(OpenMode.ForWrite)
                        ' Only figures of the same class are joined, 2D with 2D and 3D with 3D.
                        If IsShut(TwoEnt) OrElse TwoEnt.GetType IsNot OneEnt.GetType Then Continue For
                        ' Both vertex lists are read fresh, so a figure extended earlier in this
                        ' transaction is seen with its new vertices.
                        Dim OneLst As List(Of Vertex3d) = SupExtFigures.GetData(OneEnt), TwoLst As List(Of Vertex3d) = SupExtFigures.GetData(TwoEnt)
                        Dim Meets = Function(APnt As Point3d, BPnt As Point3d) SupGenMath.Distance(APnt, BPnt) <= TolVal.Value
                        ' Turn the two so that the first ends where the second begins.
                        If Meets(OneLst.Last.Point, TwoLst.Last.Point) Then
                            ' End meets end: the second figure is reversed so it begins where the
                            ' first ends.
                            TwoLst = Reversed(TwoLst)
                        ElseIf Meets(OneLst(0).Point, TwoLst(0).Point) Then
                            ' Start meets start: the first figure is reversed so that its start
                            ' becomes its end.
                            OneLst = Reversed(OneLst)
                        ElseIf Meets(OneLst(0).Point, TwoLst.Last.Point) Then
                            ' The first figure's start meets the second's end: both are reversed,
                            ' giving the end-to-start case.
                            OneLst = Reversed(OneLst) : TwoLst = Reversed(TwoLst)
                        ElseIf Not Meets(OneLst.Last.Point, TwoLst(0).Point) Then
                            ' End-to-start already meets as it stands; any other pair is skipped.
                            Continue For
                        End If
                        ' The first figure's last vertex is dropped, since the second figure's
                        ' first vertex stands at it. Example: 3 and 4 vertices give 6.
                        Dim NewLst As New List(Of Vertex3d)(OneLst.Take(OneLst.Count - 1))
                        NewLst.AddRange(TwoLst)
                        ' A joined figure of more than 3 vertices whose ends meet is closed, and
                        ' its duplicate last vertex is removed.
                        Dim IsCls As Boolean = NewLst.Count > 3 AndAlso Meets(NewLst(0).Point, NewLst.Last.Point)
                        If IsCls Then NewLst.RemoveAt(NewLst.Count - 1)
                        ' The result is written into the first figure in place; the second is
                        ' erased and taken off the list.
                        SetData(OneEnt, NewLst, IsCls)
                        TwoEnt.Erase()
                        FigLst.Remove(TwoOid)
                        ' Fnd starts another pass over the shortened list.
                        JoiCnt += 1 : Fnd = True
                        Exit For
                    Next
                    If Fnd Then Exit For
                Next
            End While
            Trans.Commit()
        End Using
        Echo(JoiCnt & " Figure(s) Connected.")
    End Sub

    ''' <summary>
    ''' FigBrkOpt: breaks a figure at a point into two figures that both keep its data; a closed
    ''' figure is opened there instead
    ''' </summary>
    Public Shared Sub Break()
        Dim FigOid As ObjectId = PickFigure("Select Figure To Break")
        If FigOid.IsNull Then Exit Sub
        Dim BrkPnt As Point3d? = AskPoint("Break Point")
        If Not BrkPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim IsCls As Boolean = IsShut(FigEnt)
                             Dim FrcVal As Double
                             ' The break point is the nearest point on the figure, found as a
                             ' segment index and a fraction along it.
                             Dim SegIdx As Integer = NearSegment(FigEnt, BrkPnt.Value, FrcVal)
                             Dim SegBul As Double = VtxLst(SegIdx).Bulge
                             ' Mod lets the closing segment of a closed figure end at vertex 0.
                             Dim MidPnt As Point3d = SegPoint(VtxLst(SegIdx).Point, VtxLst((SegIdx + 1) Mod VtxLst.Count).Point, SegBul, FrcVal)
                             ' OneLst holds vertices 0..SegIdx.
                             Dim OneLst As List(Of Vertex3d) = VtxLst.Take(SegIdx + 1).ToList
                             ' The broken segment's first part gets the bulge of fraction FrcVal,
                             ' so the arc keeps its curve.
                             OneLst(SegIdx) = New Vertex3d(OneLst(SegIdx).Point, PartBulge(SegBul, FrcVal))
                             ' The break point ends the first part with bulge 0, since nothing
                             ' follows it there.
                             OneLst.Add(New Vertex3d(MidPnt, 0))
                             ' The second part starts at the break point with the bulge of the
                             ' rest of the segment, 1 − FrcVal.
                             Dim TwoLst As New List(Of Vertex3d) From {New Vertex3d(MidPnt, PartBulge(SegBul, 1 - FrcVal))}
                             ' The vertices after the broken segment follow; for a closed figure
                             ' broken on its closing segment there are none.
                             TwoLst.AddRange(VtxLst.Skip(SegIdx + 1))
                             If IsCls Then
                                 ' Closed: one open figure from the break round to the break.
                                 TwoLst.AddRange(OneLst)
                                 SetData(FigEnt, TwoLst, False)
                             Else
                                 ' The last vertex of the open second part leads nowhere, so its
                                 ' bulge is cleared.
                                 TwoLst(TwoLst.Count - 1) = New Vertex3d(TwoLst.Last.Point, 0)
                                 SetData(FigEnt, OneLst, False)
                                 ' The second part is a new entity with the source's layer, colour
                                 ' and figure data; the first part keeps the original handle.
                                 AddFigure(FigEnt, TwoLst, False, TypeOf FigEnt Is Polyline3d)
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigChgOrg: makes the vertex nearest a point the start of a closed figure
    ''' </summary>
    Public Shared Sub Origin()
        Dim FigOid As ObjectId = PickFigure("Select Closed Figure")
        If FigOid.IsNull Then Exit Sub
        Dim OrgPnt As Point3d? = AskPoint("New Origin")
        If Not OrgPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             ' Only a closed figure can change its start.
                             If Not IsShut(FigEnt) Then Echo("Figure Must Be Closed.") : Exit Sub
                             If TypeOf FigEnt Is Polyline Then
                                 ' 2D figures go to SupExtPolyline.SetOrigin; 3D figures are
                                 ' rotated here.
                                 SupExtPolyline.SetOrigin(FigEnt, OrgPnt.Value)
                             Else
                                 Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                 Dim OrgIdx As Integer = NearVertex(VtxLst, OrgPnt.Value)
                                 ' The list is rotated to start at the nearest vertex. Example: 5
                                 ' vertices and OrgIdx 2 give 2,3,4,0,1.
                                 SetData(FigEnt, VtxLst.Skip(OrgIdx).Concat(VtxLst.Take(OrgIdx)).ToList, True)
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigClsOpt: closes open figures (a last vertex on the first is dropped)
    ''' </summary>
    Public Shared Sub Close()
        Dim ClsCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   ' A figure already closed is left alone and not
                                                                   ' counted.
                                                                   If IsShut(FigEnt) Then Return False
                                                                   Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                                                   ' A last vertex lying on the first would become a
                                                                   ' zero-length closing segment, so it is dropped
                                                                   ' before closing.
                                                                   If VtxLst.Count > 2 AndAlso SupGenMath.Distance(VtxLst(0).Point, VtxLst.Last.Point, True) < 0.000001 Then VtxLst.RemoveAt(VtxLst.Count - 1)
                                                                   ' Fewer than 3 vertices cannot be closed into an
                                                                   ' area and are not counted.
                                                                   If VtxLst.Count < 3 Then Return False
                                                                   SetData(FigEnt, VtxLst, True)
                                                                   Return True
                                                               End Function)
        Echo(ClsCnt & " Figure(s) Closed.")
    End Sub

    ''' <summary>
    ''' FigCnvTyp: converts figures between 2D polylines (one elevation, arcs) and 3D polylines
    ''' (an elevation per vertex; arcs become chords at 5 degrees)
    ''' </summary>
    Public Shared Sub Convert()
        Dim TypOpt As New PromptKeywordOptions(vbLf & "DS> Convert Figures To")
        TypOpt.Keywords.Add("2D") : TypOpt.Keywords.Add("3D")
        TypOpt.Keywords.Default = "3D"
        Dim TypRes As PromptResult = ActEdt.GetKeywords(TypOpt)
        If TypRes.Status <> PromptStatus.OK Then Exit Sub
        ' Keywords come back as typed in the options, so the comparison is with "3D".
        Dim To3d As Boolean = TypRes.StringResult = "3D"
        Dim CnvCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   ' Figures already of the target kind are skipped.
                                                                   If (TypeOf FigEnt Is Polyline3d) = To3d Then Return False
                                                                   Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                                                   Dim IsCls As Boolean = IsShut(FigEnt)
                                                                   Dim NewLst As New List(Of Vertex3d)
                                                                   For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                                                       Dim CurVtx As Vertex3d = VtxLst(VtxIdx)
                                                                       ' Every original vertex is kept, with bulge 0,
                                                                       ' because the 3D figure cannot carry arcs.
                                                                       NewLst.Add(New Vertex3d(CurVtx.Point, 0))
                                                                       ' Straight segments and the last vertex of an open
                                                                       ' figure add no points.
                                                                       If CurVtx.Bulge = 0 OrElse (VtxIdx = VtxLst.Count - 1 AndAlso Not IsCls) Then Continue For
                                                                       Dim NxtPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
                                                                       ' The arc is cut into parts of at most 5°, never
                                                                       ' fewer than 2. Example: a semicircle (bulge 1)
                                                                       ' gives 36 parts, i.e. 35 added points; a 90° arc
                                                                       ' (bulge 0.4142) gives 18.
                                                                       Dim PrtCnt As Integer = Math.Max(2, CInt(Math.Ceiling(Math.Abs(4 * Math.Atan(CurVtx.Bulge)) * 180 / Math.PI / 5)))
                                                                       For PrtIdx As Integer = 1 To PrtCnt - 1
                                                                           ' The added points lie on the arc, with elevations
                                                                           ' interpolated between the segment's ends.
                                                                           NewLst.Add(New Vertex3d(SegPoint(CurVtx.Point, NxtPnt, CurVtx.Bulge, PrtIdx / PrtCnt), 0))
                                                                       Next
                                                                   Next
                                                                   ' Going to 3D uses the chorded list. Going to 2D
                                                                   ' uses the original list, which has no bulges, and
                                                                   ' AddFigure gives the whole figure the first
                                                                   ' vertex's Z.
                                                                   AddFigure(FigEnt, If(To3d, NewLst, VtxLst), IsCls, To3d)
                                                                   ' The source is erased, so a converted figure has a
                                                                   ' new handle, unlike the in-place commands.
                                                                   FigEnt.Erase()
                                                                   Return True
                                                               End Function)
        Echo(CnvCnt & " Figure(s) Converted.")
    End Sub

    ''' <summary>
    ''' FigDatOut: writes the figures' vertices to a comma separated file (name, vertex, X, Y, Z,
    ''' bulge, description)
    ''' </summary>
    Public Shared Sub Output()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        Dim FilOpt As New PromptStringOptions(vbLf & "DS> Output File: ") With {.AllowSpaces = True}
        Dim FilRes As PromptResult = ActEdt.GetString(FilOpt)
        ' An empty file name ends the command.
        If FilRes.Status <> PromptStatus.OK OrElse FilRes.StringResult.Trim.Length = 0 Then Exit Sub
        Dim LinCnt As Integer = 0
        ' False overwrites an existing file rather than appending.
        Using OutStr As New StreamWriter(FilRes.StringResult.Trim, False)
            OutStr.WriteLine("Name,Vertex,X,Y,Z,Bulge,Description")
            ' ForEachFigure is used for its transaction only. The job returns False, so its count
            ' is unused and LinCnt is counted instead.
            ForEachFigure(FigLst, Function(FigEnt As Entity)
                                      Dim FigNam As String = SupExtFigures.GetName(FigEnt)
                                      Dim FigDes As String = SupExtFigures.GetProperties(FigEnt)("FigDes")
                                      Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                      For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                          Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                                          ' The invariant culture writes '.' as the decimal mark,
                                          ' so the numbers never add commas to the line.
                                          OutStr.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2:F4},{3:F4},{4:F4},{5:F6},{6}", FigNam, VtxIdx + 1, VtxPnt.X, VtxPnt.Y, VtxPnt.Z, VtxLst(VtxIdx).Bulge, FigDes))
                                          LinCnt += 1
                                      Next
                                      Return False
                                  End Function)
        End Using
        Echo(LinCnt & " Vertices Written.")
    End Sub

    ''' <summary>
    ''' FigDelLbl: turns every figure label off (the labels are drawn by the regen overrule from
    ''' the FigLabInf settings)
    ''' </summary>
    Public Shared Sub DeleteLabels()
        ' These are the same six type flags that Labels stores, set to False.
        For Each KeyNam As String In {"LabArc", "LabLin", "LabFac", "LabFea", "LabPln", "LabPl3"}
            SupExtRegistry.RegPutValue("MapWorks", "FigLabInf", KeyNam, False)
        Next
        ' Without an overrule object there is nothing to detach; the registry is still cleared.
        If AppSupport.AppOvrObj IsNot Nothing Then
            With AppSupport.AppOvrObj
                ' Each call passes the current flag as WasOn and False as NowOn, so the overrule
                ' is removed only from classes where it was on.
                SetOverrule(GetType(Arc), .PrcArcObj, False) : SetOverrule(GetType(Face), .PrcFacObj, False) : SetOverrule(GetType(Line), .PrcLinObj, False)
                ' For Polyline3d, MapDefault.DisPlnLtp is ORed into both arguments, so while it is
                ' set the overrule stays on 3D polylines.
                SetOverrule(GetType(Polyline), .PrcPlnObj, False) : SetOverrule(GetType(Polyline3d), .PrcPl3Obj OrElse MapDefault.DisPlnLtp, MapDefault.DisPlnLtp)
                ' The flags are cleared only after the SetOverrule calls, which read their old
                ' values.
                .PrcArcObj = False : .PrcLinObj = False : .PrcFacObj = False
                .PrcFeaObj = False : .PrcPlnObj = False : .PrcPl3Obj = False
            End With
        End If
        ' Regen redraws the drawing without the labels the overrule drew.
        ActEdt.Regen()
        Echo("Figure Labels Off.")
    End Sub

    ''' <summary>
    ''' FigDifCmd: lists, at each vertex of one figure, the plan offset to another figure and the
    ''' elevation difference to it there
    ''' </summary>
    Public Shared Sub Difference()
        Dim OneOid As ObjectId = PickFigure("Select Base Figure")
        If OneOid.IsNull Then Exit Sub
        Dim TwoOid As ObjectId = PickFigure("Select Compare Figure")
        If TwoOid.IsNull Then Exit Sub
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim OneEnt As Entity = OneOid.GetObject(OpenMode.ForRead)
            Dim TwoCrv As Curve = TwoOid.GetObject(OpenMode.ForRead)
            ' The compare figure is used both as drawn, for elevations, and flattened, for plan
            ' distances.
            Dim FltCrv As Curve = SupExtCurve.Flattened(TwoCrv)
            Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(OneEnt)
            Echo("Vertex      Offset     Elev Diff")
            For VtxIdx As Integer = 0 To VtxLst.Count - 1
                Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                ' The vertex is dropped to Z 0 and matched against the nearest point on the
                ' flattened compare figure.
                Dim FltPnt As Point3d = FltCrv.GetClosestPointTo(New Point3d(VtxPnt.X, VtxPnt.Y, 0), False)
                ' The parameter found on the flattened curve is used on the real curve, so the
                ' elevation is read at the same plan position.
                Dim TwoPnt As Point3d = TwoCrv.GetPointAtParameter(FltCrv.GetParameterAtPoint(FltPnt))
                ' Vertices are numbered from 1; the difference is the compare figure's Z minus the
                ' vertex Z.
                Echo(String.Format("{0,6} {1,12:F3} {2,12:F3}", VtxIdx + 1, SupGenMath.Distance(VtxPnt, FltPnt), TwoPnt.Z - VtxPnt.Z))
            Next
            Trans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' FigDrwDay: draws the daylight line of a figure: where a slope from each vertex, on one side,
    ''' up in cut or down in fill, meets a surface
    ''' </summary>
    Public Shared Sub Daylight()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        ' The surface choice comes from Surfaces.EditorSelect, and ValRes False ends the command.
        Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
        If Not SurInf.ValRes Then Exit Sub
        Dim SidOpt As New PromptKeywordOptions(vbLf & "DS> Daylight Side")
        SidOpt.Keywords.Add("Left") : SidOpt.Keywords.Add("Right")
        SidOpt.Keywords.Default = "Right"
        Dim SidRes As PromptResult = ActEdt.GetKeywords(SidOpt)
        If SidRes.Status <> PromptStatus.OK Then Exit Sub
        ' The ratio is horizontal run per unit of rise, so 2 means 2 across for 1 up or down.
        Dim SlpRat As Double? = AskDouble("Slope Ratio (Run Per Rise)", 2.0, False, False)
        If Not SlpRat.HasValue Then Exit Sub
        ' Right adds 90° to the azimuth and Left subtracts it.
        Dim SidSgn As Double = If(SidRes.StringResult = "Right", 1.0, -1.0)
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim DayLst As New List(Of Vertex3d)
                             For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                 Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                                 ' Square to the figure there: the azimuth through the neighbours.
                                 Dim DirAzi As Double = SupGenMath.Azimuth(VtxLst(Math.Max(VtxIdx - 1, 0)).Point, VtxLst(Math.Min(VtxIdx + 1, VtxLst.Count - 1)).Point)
                                 ' With azimuths in degrees from north, +90 points to the right of
                                 ' the figure's direction.
                                 Dim OutAzi As Double = DirAzi + 90 * SidSgn
                                 ' SurElv gives the surface elevation at a distance along the
                                 ' outward line from this vertex.
                                 Dim SurElv = Function(DisVal As Double) Surfaces.ElevAtPoint(SupGenMath.PntPolar(VtxPnt, OutAzi, DisVal), SurInf.SurNam)
                                 Dim BasElv As Double = SurElv(0)
                                 ' When ElevAtPoint returns −32767 at the vertex itself, that
                                 ' vertex gets no daylight point.
                                 If BasElv = -32767 Then Continue For
                                 ' Ground above the vertex means cut, so the slope rises (+1);
                                 ' otherwise it falls (−1).
                                 Dim DirSgn As Double = If(BasElv > VtxPnt.Z, 1.0, -1.0)
                                 ' The gap is positive while the slope line has not reached the
                                 ' ground. Example: vertex Z 100, flat ground 104 and ratio 2 give
                                 ' cut, and the gap hits 0 at distance 8, where the slope reaches
                                 ' 104.
                                 Dim GapAt = Function(DisVal As Double) (SurElv(DisVal) - (VtxPnt.Z + DirSgn * DisVal / SlpRat.Value)) * DirSgn
                                 ' Step out until the slope passes the ground, then halve the step.
                                 Dim LowDis As Double = 0, HigDis As Double = -1
                                 ' Steps are one drawing unit, out to 1000 units.
                                 For StpDis As Double = 1 To 1000
                                     ' A −32767 elevation at a step ends the search for this
                                     ' vertex.
                                     If SurElv(StpDis) = -32767 Then Exit For
                                     If GapAt(StpDis) <= 0 Then HigDis = StpDis : Exit For
                                     LowDis = StpDis
                                 Next
                                 ' No crossing within the stepped range means no daylight point
                                 ' for this vertex.
                                 If HigDis < 0 Then Continue For
                                 For IteCnt As Integer = 1 To 40
                                     Dim MidDis As Double = (LowDis + HigDis) / 2
                                     ' Forty halvings shrink the one-unit bracket to about 1e-12
                                     ' units; LowDis stays short of the ground and HigDis at or
                                     ' past it.
                                     If GapAt(MidDis) > 0 Then LowDis = MidDis Else HigDis = MidDis
                                 Next
                                 ' The point's Z is on the slope line at HigDis, not read from the
                                 ' surface.
                                 DayLst.Add(New Vertex3d(SupGenMath.PntPolar(VtxPnt, OutAzi, HigDis, VtxPnt.Z + DirSgn * HigDis / SlpRat.Value), 0))
                             Next
                             ' Fewer than two found points cannot make a figure, and nothing is
                             ' drawn.
                             If DayLst.Count < 2 Then Echo("Daylight Not Found.") : Exit Sub
                             ' The daylight line is always a 3D figure, beside the source and with
                             ' its properties and data.
                             Dim DayEnt As Entity = AddFigure(FigEnt, DayLst, False, True)
                             ' NAME is set to the source name with "-DAY" added, so the new figure
                             ' is told apart from its source.
                             SupExtEntity.SetExtended(DayEnt, New Dictionary(Of String, String) From {{"NAME", SupExtFigures.GetName(FigEnt) & "-DAY"}}, FigApp)
                             Echo(DayLst.Count & " Daylight Points.")
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigDrwOfs: draws an offset of a figure, a horizontal distance to the right (negative left)
    ''' and raised by a vertical difference
    ''' </summary>
    Public Shared Sub Offsets()
        Dim FigOid As ObjectId = PickFigure("Select Figure To Offset")
        If FigOid.IsNull Then Exit Sub
        ' The offsets last used, kept in the registry, are offered as defaults.
        Dim HorOfs As Double? = AskDouble("Horizontal Offset (Right +)", SupExtRegistry.RegGetValue("MapWorks", "FigDrwOfs", "HorOfs", 1.0))
        If Not HorOfs.HasValue Then Exit Sub
        Dim VerOfs As Double? = AskDouble("Vertical Offset", SupExtRegistry.RegGetValue("MapWorks", "FigDrwOfs", "VerOfs", 0.0))
        If Not VerOfs.HasValue Then Exit Sub
        ' Both values are saved as soon as they are accepted, before any figure is opened.
        SupExtRegistry.RegPutValue("MapWorks", "FigDrwOfs", "HorOfs", HorOfs.Value)
        SupExtRegistry.RegPutValue("MapWorks", "FigDrwOfs", "VerOfs", VerOfs.Value)
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             ' SupExtCurve.Offsets does the drawing, with mode "Normal", and
                             ' returns the ids of the figures it drew.
                             Dim NewLst As List(Of ObjectId) = SupExtCurve.Offsets(FigEnt, "Normal", HorOfs.Value, VerOfs.Value)
                             Echo(NewLst.Count & " Offset Figure(s) Drawn.")
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigDrwTrv: draws a figure by traverse: a start point, then azimuth (degrees from north) and
    ''' distance courses until Enter
    ''' </summary>
    Public Shared Sub Traverse()
        Dim BegPnt As Point3d? = AskPoint("Traverse Start Point")
        If Not BegPnt.HasValue Then Exit Sub
        ' The start point is the first vertex; every course adds one more.
        Dim VtxLst As New List(Of Vertex3d) From {New Vertex3d(BegPnt.Value, 0)}
        Do
            ' AllowNone lets Enter end the traverse.
            Dim AziOpt As New PromptDoubleOptions(vbLf & "DS> Azimuth (Enter To End): ") With {.AllowNone = True}
            Dim AziRes As PromptDoubleResult = ActEdt.GetDouble(AziOpt)
            If AziRes.Status <> PromptStatus.OK Then Exit Do
            ' A course distance must be positive.
            Dim DisOpt As New PromptDistanceOptions(vbLf & "DS> Distance: ") With {.AllowNegative = False, .AllowZero = False}
            Dim DisRes As PromptDoubleResult = ActEdt.GetDistance(DisOpt)
            If DisRes.Status <> PromptStatus.OK Then Exit Do
            ' Each course runs from the last vertex, by azimuth and distance.
            VtxLst.Add(New Vertex3d(SupGenMath.PntPolar(VtxLst.Last.Point, AziRes.Value, DisRes.Value), 0))
        Loop
        ' Without at least one course nothing is drawn.
        If VtxLst.Count < 2 Then Exit Sub
        ' The name is asked before the transaction; a blank or cancelled name leaves the figure
        ' without NAME data.
        Dim NamRes As PromptResult = ActEdt.GetString(New PromptStringOptions(vbLf & "DS> Figure Name: ") With {.AllowSpaces = True})
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' With no source, the figure gets database defaults and goes into the current space as
            ' a 2D figure at the start point's Z.
            Dim FigEnt As Entity = AddFigure(Nothing, VtxLst, False, False)
            If NamRes.Status = PromptStatus.OK AndAlso NamRes.StringResult.Trim.Length > 0 Then SupExtEntity.SetExtended(FigEnt, New Dictionary(Of String, String) From {{"NAME", NamRes.StringResult.Trim}}, FigApp)
            Trans.Commit()
        End Using
        ' The distance from start to end is the traverse's misclosure when it is meant to return
        ' to its start.
        Dim ClsDis As Double = SupGenMath.Distance(VtxLst(0).Point, VtxLst.Last.Point)
        Echo(String.Format("{0} Courses, Start To End {1:F3}", VtxLst.Count - 1, ClsDis))
    End Sub

    ''' <summary>
    ''' FigElvOpt: sets figures to one elevation or raises them by a difference
    ''' </summary>
    Public Shared Sub Elevations()
        Dim ElvOpt As New PromptKeywordOptions(vbLf & "DS> Elevation Option")
        ElvOpt.Keywords.Add("Constant") : ElvOpt.Keywords.Add("Raise")
        ElvOpt.Keywords.Default = "Constant"
        Dim ElvRes As PromptResult = ActEdt.GetKeywords(ElvOpt)
        If ElvRes.Status <> PromptStatus.OK Then Exit Sub
        ' The keyword chooses between adding the value to each vertex and setting every vertex to
        ' it.
        Dim IsRai As Boolean = ElvRes.StringResult = "Raise"
        Dim ElvVal As Double? = AskDouble(If(IsRai, "Elevation Difference", "New Elevation"), 0.0)
        If Not ElvVal.HasValue Then Exit Sub
        Dim ChgCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                                                   ' For a 2D figure SetData keeps only the first
                                                                   ' vertex's Z, so Raise lifts the figure's single
                                                                   ' elevation.
                                                                   SetData(FigEnt, VtxLst.Select(Function(v) AtElev(v, If(IsRai, v.Point.Z + ElvVal.Value, ElvVal.Value))).ToList, IsShut(FigEnt))
                                                                   Return True
                                                               End Function)
        Echo(ChgCnt & " Figure(s) Changed.")
    End Sub

    ''' <summary>
    ''' FigGeoAud: audits figures: drops repeated vertices (within a tolerance) and reports the
    ''' figures with fewer than two vertices left
    ''' </summary>
    Public Shared Sub Audit()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        ' The default tolerance is 0.001; zero removes only exact repeats.
        Dim TolVal As Double? = AskDouble("Duplicate Tolerance", 0.001, False)
        If Not TolVal.HasValue Then Exit Sub
        Dim DupCnt As Integer = 0
        ForEachFigure(FigLst, Function(FigEnt As Entity)
                                  Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                  Dim IsCls As Boolean = IsShut(FigEnt)
                                  Dim NewLst As New List(Of Vertex3d)
                                  For Each CurVtx As Vertex3d In VtxLst
                                      ' A repeated vertex ends a zero-length segment: the earlier one stays.
                                      If NewLst.Count > 0 AndAlso SupGenMath.Distance(NewLst.Last.Point, CurVtx.Point, True) <= TolVal.Value Then Continue For
                                      NewLst.Add(CurVtx)
                                  Next
                                  ' On a closed figure, a last vertex on the first would repeat it
                                  ' through the closing segment, so it is dropped too.
                                  If IsCls AndAlso NewLst.Count > 1 AndAlso SupGenMath.Distance(NewLst(0).Point, NewLst.Last.Point, True) <= TolVal.Value Then NewLst.RemoveAt(NewLst.Count - 1)
                                  ' This warns only; such a figure is not written back.
                                  If NewLst.Count < 2 Then Echo("Figure " & SupExtFigures.GetName(FigEnt) & " Has Less Than Two Vertices.")
                                  ' Unchanged figures and ones with too few vertices are left as
                                  ' they are and not counted.
                                  If NewLst.Count = VtxLst.Count OrElse NewLst.Count < 2 Then Return False
                                  DupCnt += VtxLst.Count - NewLst.Count
                                  SetData(FigEnt, NewLst, IsCls)
                                  Echo("Figure " & SupExtFigures.GetName(FigEnt) & ": " & (VtxLst.Count - NewLst.Count) & " Duplicate(s) Removed.")
                                  Return True
                              End Function)
        ' The first count is every figure selected, not only those changed.
        Echo(FigLst.Count & " Figure(s) Audited, " & DupCnt & " Duplicate(s) Removed.")
    End Sub

    ''' <summary>
    ''' FigGrdElv: sets the elevations of a 3D figure from a start elevation and a grade (percent)
    ''' along its length
    ''' </summary>
    Public Shared Sub Grade()
        Dim FigOid As ObjectId = PickFigure("Select 3D Figure", True)
        If FigOid.IsNull Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             ' The prompts run inside OnFigure's transaction, so the default can
                             ' be the figure's first elevation.
                             Dim BegElv As Double? = AskDouble("Start Elevation", VtxLst(0).Point.Z)
                             If Not BegElv.HasValue Then Exit Sub
                             Dim GrdVal As Double? = AskDouble("Grade (%)", 0.0)
                             If Not GrdVal.HasValue Then Exit Sub
                             Dim StaLst As List(Of Double) = Stations(VtxLst)
                             ' Z = start + station × grade / 100. Example: 2% at station 50 gives
                             ' start + 1.0.
                             SetData(FigEnt, VtxLst.Select(Function(v, i) AtElev(v, BegElv.Value + StaLst(i) * GrdVal.Value / 100)).ToList, IsShut(FigEnt))
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigLabInf: the figure label settings (FigLabelOpt), kept in the registry and given to the
    ''' regen overrule that draws the labels
    ''' </summary>
    Public Shared Sub Labels()
        Using LabDlg As New FigLabelOpt
            ' The registry value names are mapped to the dialog's check boxes, so loading and
            ' saving use the same keys.
            Dim ChkDic As New Dictionary(Of String, Windows.Forms.CheckBox) From {
                {"LabArc", LabDlg.LabArc}, {"LabLin", LabDlg.LabLin}, {"LabFac", LabDlg.LabFac}, {"LabFea", LabDlg.LabFea},
                {"LabPln", LabDlg.LabPln}, {"LabPl3", LabDlg.LabPl3}, {"DrwCol", LabDlg.DrwCol}, {"DrwSeg", LabDlg.DrwSeg},
                {"SegArr", LabDlg.SegArr}, {"SegGrd", LabDlg.SegGrd}, {"SegDis", LabDlg.SegDis}, {"DrwVtx", LabDlg.DrwVtx},
                {"VtxTic", LabDlg.VtxTic}, {"VtxSta", LabDlg.VtxSta}, {"VtxElv", LabDlg.VtxElv}}
            For Each ChkPar As KeyValuePair(Of String, Windows.Forms.CheckBox) In ChkDic
                ' Missing settings load as False.
                ChkPar.Value.Checked = SupExtRegistry.RegGetValue("MapWorks", "FigLabInf", ChkPar.Key, False)
            Next
            ' On anything but OK nothing is saved or applied, and Using disposes the dialog.
            If Application.ShowModalDialog(LabDlg) <> Windows.Forms.DialogResult.OK Then Exit Sub
            For Each ChkPar As KeyValuePair(Of String, Windows.Forms.CheckBox) In ChkDic
                SupExtRegistry.RegPutValue("MapWorks", "FigLabInf", ChkPar.Key, ChkPar.Value.Checked)
            Next
            ' ApplyLabels runs before the dialog is disposed, because it reads its controls and
            ' grid.
            If AppSupport.AppOvrObj IsNot Nothing Then ApplyLabels(LabDlg)
        End Using
        ' Regen redraws the labels with the new settings.
        ActEdt.Regen()
    End Sub

    ''' <summary>Gives the dialog's choices and value colours to the regen overrule</summary>
    Private Shared Sub ApplyLabels(ByVal LabDlg As FigLabelOpt)
        With AppSupport.AppOvrObj
            ' The current flags are passed as WasOn before they are overwritten below; this order
            ' decides whether the overrule is added or removed.
            SetOverrule(GetType(Arc), .PrcArcObj, LabDlg.LabArc.Checked) : SetOverrule(GetType(Face), .PrcFacObj, LabDlg.LabFac.Checked) : SetOverrule(GetType(Line), .PrcLinObj, LabDlg.LabLin.Checked)
            ' MapDefault.DisPlnLtp keeps the overrule on 3D polylines even when their labels are
            ' off.
            SetOverrule(GetType(Polyline), .PrcPlnObj, LabDlg.LabPln.Checked) : SetOverrule(GetType(Polyline3d), .PrcPl3Obj OrElse MapDefault.DisPlnLtp, LabDlg.LabPl3.Checked OrElse MapDefault.DisPlnLtp)
            .PrcArcObj = LabDlg.LabArc.Checked : .PrcLinObj = LabDlg.LabLin.Checked : .PrcFacObj = LabDlg.LabFac.Checked
            .PrcFeaObj = LabDlg.LabFea.Checked : .PrcPlnObj = LabDlg.LabPln.Checked : .PrcPl3Obj = LabDlg.LabPl3.Checked
            .DrwSegCol = LabDlg.DrwCol.Checked : .DrwSegLbl = LabDlg.DrwSeg.Checked : .DrwSegArr = LabDlg.SegArr.Checked
            .DrwSegGrd = LabDlg.SegGrd.Checked : .DrwSegDis = LabDlg.SegDis.Checked : .DrwVtxLbl = LabDlg.DrwVtx.Checked
            .DrwVtxTic = LabDlg.VtxTic.Checked : .DrwVtxSta = LabDlg.VtxSta.Checked : .DrwVtxElv = LabDlg.VtxElv.Checked
            Dim SlpDic As New Dictionary(Of Double, System.Drawing.Color)
            ' The loop stops one row before the end, leaving out the grid's last row.
            For RowIdx As Integer = 0 To LabDlg.WrkGrd.RowCount - 2
                Dim RowCel As Windows.Forms.DataGridViewCellCollection = LabDlg.WrkGrd.Rows(RowIdx).Cells
                Dim RngVal As Double
                ' Only rows whose first cell parses as a number are used; a repeated number keeps
                ' its first row.
                If Double.TryParse(CStr(RowCel(0).Value), RngVal) AndAlso Not SlpDic.ContainsKey(RngVal) Then
                    ' Cells 1 to 3 are read as red, green and blue.
                    SlpDic.Add(RngVal, System.Drawing.Color.FromArgb(CInt(RowCel(1).Value), CInt(RowCel(2).Value), CInt(RowCel(3).Value)))
                End If
            Next
            ' The overrule gets a new dictionary rather than a changed one.
            .DrwSlpDic = SlpDic
        End With
    End Sub

    ''' <summary>
    ''' Attaches the regen overrule to a class whose label flag turns on, and takes it off when the
    ''' flag turns off (AppStartup attaches it at load to the classes flagged then)
    ''' </summary>
    Private Shared Sub SetOverrule(ByVal ObjTyp As Type, ByVal WasOn As Boolean, ByVal NowOn As Boolean)
        ' Only a change from off to on attaches the overrule, so a flag already on is not attached
        ' twice.
        If NowOn AndAlso Not WasOn Then Teigha.Runtime.Overrule.AddOverrule(Teigha.Runtime.RXObject.GetClass(ObjTyp), AppSupport.AppOvrObj, False)
        ' Only a change from on to off removes it.
        If WasOn AndAlso Not NowOn Then Teigha.Runtime.Overrule.RemoveOverrule(Teigha.Runtime.RXObject.GetClass(ObjTyp), AppSupport.AppOvrObj)
    End Sub

    ''' <summary>
    ''' FigMrkOpt: marks the vertices of a figure on screen with their numbers and its direction
    ''' (temporary graphics, gone at the next regen)
    ''' </summary>
    Public Shared Sub Mark()
        ' There is no IsNull check here; OnFigure does nothing for a cancelled pick.
        Dim FigOid As ObjectId = PickFigure("Select Figure To Mark")
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim TxtHgt As Double = SupExtEditor.TextSize(ActEdt)
                             For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                 SupExtEditor.DrawDot(ActEdt, VtxLst(VtxIdx).Point, 2)
                                 ' Vertex numbers start at 1, matching the report commands.
                                 SupExtEditor.DrawText(ActEdt, VtxLst(VtxIdx).Point, (VtxIdx + 1).ToString, TxtHgt, 0, 2)
                             Next
                             ' The pointer at the first vertex aims at the second, showing which
                             ' way the figure runs.
                             If VtxLst.Count > 1 Then SupExtEditor.DrawPointer(ActEdt, VtxLst(0).Point, SupGenMath.Azimuth(VtxLst(0).Point, VtxLst(1).Point), 1)
                             Echo(VtxLst.Count & " Vertices Marked.")
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigPntRep: reports the vertices of a figure: coordinates, the survey point standing on each,
    ''' and the course (azimuth, distance) to the next
    ''' </summary>
    Public Shared Sub PointReport()
        Dim FigOid As ObjectId = PickFigure("Select Figure To Report")
        If FigOid.IsNull Then Exit Sub
        ' All survey points are read once, before the transaction, and searched for each vertex.
        Dim SvyLst As List(Of SurveyPoint) = Points.GetAll()
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim IsCls As Boolean = IsShut(FigEnt)
                             Echo("Figure " & SupExtFigures.GetName(FigEnt))
                             Echo("Vtx  Point        Northing       Easting   Elevation   Azimuth   Distance")
                             For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                 Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                                 ' A vertex shows the first survey point within 0.001 of it, or
                                 ' "-".
                                 Dim SvyPnt As SurveyPoint = SvyLst.FirstOrDefault(Function(p) SupGenMath.Distance(p.Location, VtxPnt) <= 0.001)
                                 Dim CrsStr As String = ""
                                 ' The last vertex has a course only when the figure is closed,
                                 ' and that course returns to the first vertex.
                                 If VtxIdx < VtxLst.Count - 1 OrElse IsCls Then
                                     Dim NxtPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
                                     ' The azimuth is the chord direction, while the distance is
                                     ' the arc length on an arc segment.
                                     CrsStr = String.Format("{0,9:F4} {1,10:F3}", SupGenMath.Azimuth(VtxPnt, NxtPnt), SegLength(VtxPnt, NxtPnt, VtxLst(VtxIdx).Bulge))
                                 End If
                                 ' Northing is Y and Easting is X.
                                 Echo(String.Format("{0,3}  {1,-8} {2,12:F3} {3,12:F3} {4,10:F3}  {5}", VtxIdx + 1, If(SvyPnt IsNot Nothing, SvyPnt.Point, "-"), VtxPnt.Y, VtxPnt.X, VtxPnt.Z, CrsStr))
                             Next
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigPrjSur: projects 3D figures onto a surface (each vertex takes the surface elevation; a
    ''' vertex off the surface keeps its own)
    ''' </summary>
    Public Shared Sub Project()
        Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
        If Not SurInf.ValRes Then Exit Sub
        ' Only 3D figures are selected, since each vertex needs its own elevation.
        Dim PrjCnt As Integer = ForEachFigure(SelectFigures(True), Function(FigEnt As Entity)
                                                                       Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                                                       Dim NewLst As New List(Of Vertex3d)
                                                                       For Each CurVtx As Vertex3d In VtxLst
                                                                           Dim SurElv As Double = Surfaces.ElevAtPoint(CurVtx.Point, SurInf.SurNam)
                                                                           ' A vertex where ElevAtPoint returns −32767 keeps
                                                                           ' its point.
                                                                           NewLst.Add(If(SurElv = -32767, CurVtx, AtElev(CurVtx, SurElv)))
                                                                       Next
                                                                       SetData(FigEnt, NewLst, IsShut(FigEnt))
                                                                       Return True
                                                                   End Function)
        Echo(PrjCnt & " Figure(s) Projected To " & SurInf.SurNam & ".")
    End Sub

    ''' <summary>
    ''' FigRemArc: makes the arcs of 2D figures straight, keeping their bulges (DSMW_FIGARCS) for
    ''' RestoreArcs
    ''' </summary>
    Public Shared Sub RemoveArcs()
        Dim RemCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   ' Only 2D figures have bulges; others are not
                                                                   ' counted.
                                                                   If Not TypeOf FigEnt Is Polyline Then Return False
                                                                   Dim FigPln As Polyline = FigEnt
                                                                   Dim ArcDic As New Dictionary(Of String, String)
                                                                   For VtxIdx As Integer = 0 To FigPln.NumberOfVertices - 1
                                                                       If FigPln.GetBulgeAt(VtxIdx) = 0 Then Continue For
                                                                       ' The round-trip "R" format in the invariant culture
                                                                       ' lets RestoreArcs parse the exact same bulge.
                                                                       ArcDic.Add(VtxIdx.ToString, FigPln.GetBulgeAt(VtxIdx).ToString("R", Globalization.CultureInfo.InvariantCulture))
                                                                       FigPln.SetBulgeAt(VtxIdx, 0)
                                                                   Next
                                                                   ' A figure with no arcs gets no DSMW_FIGARCS data
                                                                   ' and is not counted.
                                                                   If ArcDic.Count = 0 Then Return False
                                                                   ' The vertex count is stored so RestoreArcs can tell
                                                                   ' when the stored indexes may no longer fit.
                                                                   ArcDic.Add("VTXCNT", FigPln.NumberOfVertices.ToString)
                                                                   SupExtEntity.SetExtended(FigPln, ArcDic, ArcApp)
                                                                   Return True
                                                               End Function)
        Echo(RemCnt & " Figure(s) Without Arcs.")
    End Sub

    ''' <summary>
    ''' FigResArc: gives 2D figures back the arcs that RemoveArcs kept (when their vertex count is
    ''' unchanged)
    ''' </summary>
    Public Shared Sub RestoreArcs()
        Dim ResCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   If Not TypeOf FigEnt Is Polyline Then Return False
                                                                   Dim FigPln As Polyline = FigEnt
                                                                   Dim ArcDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(FigPln, ArcApp)
                                                                   ' A figure without the stored count has nothing to
                                                                   ' restore.
                                                                   If Not ArcDic.ContainsKey("VTXCNT") Then Return False
                                                                   ' A changed count means the stored vertex indexes
                                                                   ' may point at other segments, so nothing is
                                                                   ' restored.
                                                                   If CInt(ArcDic("VTXCNT")) <> FigPln.NumberOfVertices Then
                                                                       Echo("Figure " & SupExtFigures.GetName(FigPln) & ": Vertices Changed, Arcs Not Restored.")
                                                                       Return False
                                                                   End If
                                                                   For Each ArcPar As KeyValuePair(Of String, String) In ArcDic
                                                                       If ArcPar.Key = "VTXCNT" Then Continue For
                                                                       ' Each stored key is a vertex index, and its value
                                                                       ' is that vertex's bulge.
                                                                       FigPln.SetBulgeAt(CInt(ArcPar.Key), Double.Parse(ArcPar.Value, Globalization.CultureInfo.InvariantCulture))
                                                                   Next
                                                                   ' The stored data is removed, so a second restore
                                                                   ' finds nothing.
                                                                   SupExtEntity.XdataDelete(FigPln, ArcApp)
                                                                   Return True
                                                               End Function)
        Echo(ResCnt & " Figure(s) With Arcs Restored.")
    End Sub

    ''' <summary>
    ''' FigSclOpt: scales figures in plan about a base point (elevations kept), e.g. grid to ground
    ''' </summary>
    Public Shared Sub Scale()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        Dim BasPnt As Point3d? = AskPoint("Base Point")
        If Not BasPnt.HasValue Then Exit Sub
        Dim SclFac As Double? = AskDouble("Scale Factor", 1.0, False, False)
        If Not SclFac.HasValue Then Exit Sub
        Dim SclVal As Double = SclFac.Value
        ' The matrix is row-major: X' = s·X + Bx(1 − s), and likewise for Y, with Z kept. Example:
        ' base X 100, s 2 and X 110 give 120, and the base point stays put.
        Dim SclMat As New Matrix3d(New Double() {SclVal, 0, 0, BasPnt.Value.X * (1 - SclVal), 0, SclVal, 0, BasPnt.Value.Y * (1 - SclVal), 0, 0, 1, 0, 0, 0, 0, 1})
        Dim SclCnt As Integer = ForEachFigure(FigLst, Function(FigEnt As Entity)
                                                          ' The entity is transformed in place, so it keeps
                                                          ' its handle and data.
                                                          FigEnt.TransformBy(SclMat)
                                                          Return True
                                                      End Function)
        Echo(SclCnt & " Figure(s) Scaled.")
    End Sub

    ''' <summary>
    ''' FigSegAdj: gives a straight segment of a figure a new length (its end vertex moves along it)
    ''' </summary>
    Public Shared Sub Segment()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        Dim SegPnt As Point3d? = AskPoint("Pick Segment")
        If Not SegPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim FrcVal As Double
                             Dim SegIdx As Integer = NearSegment(FigEnt, SegPnt.Value, FrcVal)
                             ' On a closed figure's closing segment the end vertex is vertex 0.
                             Dim EndIdx As Integer = (SegIdx + 1) Mod VtxLst.Count
                             ' Only a straight segment can be set to a length along its own
                             ' direction.
                             If VtxLst(SegIdx).Bulge <> 0 Then Echo("Segment Must Be Straight.") : Exit Sub
                             Dim BegPnt As Point3d = VtxLst(SegIdx).Point, EndPnt As Point3d = VtxLst(EndIdx).Point
                             Dim NewLen As Double? = AskDouble("New Length", SupGenMath.Distance(BegPnt, EndPnt), False, False)
                             If Not NewLen.HasValue Then Exit Sub
                             ' The end vertex moves along the segment's azimuth to the new length,
                             ' keeping its Z and its own bulge.
                             VtxLst(EndIdx) = New Vertex3d(SupGenMath.PntPolar(BegPnt, SupGenMath.Azimuth(BegPnt, EndPnt), NewLen.Value, EndPnt.Z), VtxLst(EndIdx).Bulge)
                             SetData(FigEnt, VtxLst, IsShut(FigEnt))
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigSegRev: reverses the direction of figures
    ''' </summary>
    Public Shared Sub Reverse()
        Dim RevCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   ' 2D figures go to SupExtPolyline.Reverse; 3D
                                                                   ' figures use the curve's own ReverseCurve.
                                                                   If TypeOf FigEnt Is Polyline Then SupExtPolyline.Reverse(FigEnt) Else CType(FigEnt, Curve).ReverseCurve()
                                                                   Return True
                                                               End Function)
        Echo(RevCnt & " Figure(s) Reversed.")
    End Sub

    ''' <summary>
    ''' FigSegStr: straightens a picked arc segment of a 2D figure; a fitted 3D figure goes back to
    ''' straight segments
    ''' </summary>
    Public Shared Sub Straighten()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        Dim SegPnt As Point3d? = AskPoint("Pick Segment")
        If Not SegPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             If TypeOf FigEnt Is Polyline3d Then
                                 ' For a 3D figure the picked point is not used; Straighten acts
                                 ' on the whole polyline.
                                 CType(FigEnt, Polyline3d).Straighten()
                             Else
                                 Dim FrcVal As Double
                                 ' Only the bulge of the picked segment is cleared; the vertices
                                 ' stay where they are.
                                 CType(FigEnt, Polyline).SetBulgeAt(NearSegment(FigEnt, SegPnt.Value, FrcVal), 0)
                             End If
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigSelCmd: selects the figures whose name, description or layer fits a pattern (wildcards)
    ''' </summary>
    Public Shared Sub SelectBy()
        Dim ByOpt As New PromptKeywordOptions(vbLf & "DS> Select Figures By")
        ByOpt.Keywords.Add("Name") : ByOpt.Keywords.Add("Description") : ByOpt.Keywords.Add("Layer")
        ByOpt.Keywords.Default = "Name"
        Dim ByRes As PromptResult = ActEdt.GetKeywords(ByOpt)
        If ByRes.Status <> PromptStatus.OK Then Exit Sub
        Dim PatRes As PromptResult = ActEdt.GetString(New PromptStringOptions(vbLf & "DS> Pattern (* ?): ") With {.AllowSpaces = True})
        If PatRes.Status <> PromptStatus.OK OrElse PatRes.StringResult.Trim.Length = 0 Then Exit Sub
        ' Pattern and text are both upper-cased, so Like matches regardless of case; Like also
        ' reads # and [ ].
        Dim PatStr As String = PatRes.StringResult.Trim.ToUpper
        Dim SelLst As New List(Of ObjectId)
        ' SelectAll searches the whole drawing, not a user selection.
        Dim AllRes As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter({New TypedValue(0, "LWPOLYLINE,POLYLINE")}))
        If AllRes.Status = PromptStatus.OK Then
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For Each FigOid As ObjectId In AllRes.Value.GetObjectIds
                    Dim FigEnt As Entity = FigOid.GetObject(OpenMode.ForRead)
                    ' The filter also passes other kinds, so only 2D and 3D figures are tested.
                    If Not (TypeOf FigEnt Is Polyline OrElse TypeOf FigEnt Is Polyline3d) Then Continue For
                    Dim ChkStr As String = FigText(ByRes.StringResult, FigEnt)
                    If ChkStr.ToUpper Like PatStr Then SelLst.Add(FigOid)
                Next
                Trans.Commit()
            End Using
        End If
        ' The matches become the implied selection for the next command, replacing any earlier
        ' one; an empty list clears it.
        ActEdt.SetImpliedSelection(SelLst.ToArray)
        Echo(SelLst.Count & " Figure(s) Selected.")
    End Sub

    ''' <summary>The figure's name, description or layer</summary>
    Private Shared Function FigText(ByVal ByNam As String, ByVal FigEnt As Entity) As String
        ' The keyword string chooses the text; anything but Name or Description falls to the
        ' layer.
        Select Case ByNam
            Case "Name" : Return SupExtFigures.GetName(FigEnt)
            Case "Description" : Return CStr(SupExtFigures.GetProperties(FigEnt)("FigDes"))
            Case Else : Return FigEnt.Layer
        End Select
    End Function

    ''' <summary>
    ''' FigSetClk: makes closed figures run clockwise
    ''' </summary>
    Public Shared Sub SetClkWise()
        Dim ClkCnt As Integer = ForEachFigure(SelectFigures(), Function(FigEnt As Entity)
                                                                   If Not IsShut(FigEnt) Then Return False
                                                                   ' A positive signed area means counter-clockwise, so
                                                                   ' only those are reversed; clockwise and zero-area
                                                                   ' figures are left and not counted.
                                                                   If SignedArea(SupExtFigures.GetData(FigEnt)) <= 0 Then Return False
                                                                   ' ReverseCurve serves both kinds here.
                                                                   CType(FigEnt, Curve).ReverseCurve()
                                                                   Return True
                                                               End Function)
        Echo(ClkCnt & " Figure(s) Reversed To Clockwise.")
    End Sub

    ''' <summary>
    ''' FigSnpPts: moves figure vertices onto the survey points within a tolerance (a 3D figure
    ''' takes their elevations too)
    ''' </summary>
    Public Shared Sub Snap()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        Dim TolVal As Double? = AskDouble("Snap Tolerance", 0.1, False)
        If Not TolVal.HasValue Then Exit Sub
        ' All survey points are read once for all figures.
        Dim SvyLst As List(Of SurveyPoint) = Points.GetAll()
        Dim SnpCnt As Integer = 0
        ForEachFigure(FigLst, Function(FigEnt As Entity)
                                  Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                  Dim FigSnp As Integer = 0
                                  For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                      Dim VtxPnt As Point3d = VtxLst(VtxIdx).Point
                                      ' The points are sorted by distance from each vertex to find
                                      ' the nearest; an empty point list gives Nothing.
                                      Dim SvyPnt As SurveyPoint = SvyLst.OrderBy(Function(p) SupGenMath.Distance(p.Location, VtxPnt)).FirstOrDefault
                                      If SvyPnt Is Nothing OrElse SupGenMath.Distance(SvyPnt.Location, VtxPnt) > TolVal.Value Then Continue For
                                      ' The vertex takes the point's full location, Z included,
                                      ' and keeps its bulge.
                                      VtxLst(VtxIdx) = New Vertex3d(SvyPnt.Location, VtxLst(VtxIdx).Bulge)
                                      FigSnp += 1
                                  Next
                                  If FigSnp = 0 Then Return False
                                  ' A 2D figure keeps its own elevation.
                                  If TypeOf FigEnt Is Polyline Then VtxLst = VtxLst.Select(Function(v) AtElev(v, CType(FigEnt, Polyline).Elevation)).ToList
                                  ' The figure is written back in place with its closed flag
                                  ' unchanged.
                                  SetData(FigEnt, VtxLst, IsShut(FigEnt))
                                  SnpCnt += FigSnp
                                  Return True
                              End Function)
        Echo(SnpCnt & " Vertices Snapped.")
    End Sub

    ''' <summary>
    ''' FigVtxCom: commits the vertices of a figure as survey points (next numbers, the figure name
    ''' as description), skipping vertices that already hold a point
    ''' </summary>
    Public Shared Sub Commit()
        Dim FigOid As ObjectId = PickFigure("Select Figure To Commit")
        If FigOid.IsNull Then Exit Sub
        ' Existing points are read once so that no vertex already holding a point gets a second
        ' one.
        Dim SvyLst As List(Of SurveyPoint) = Points.GetAll()
        Dim NewLst As New List(Of SurveyPoint)
        ' Numbers are handed out from Points.GetNext, one per new point, in vertex order.
        Dim NxtNum As Integer = Points.GetNext()
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim FigNam As String = SupExtFigures.GetName(FigEnt)
                             For Each CurVtx As Vertex3d In SupExtFigures.GetData(FigEnt)
                                 ' New points are checked too, so coincident vertices give only
                                 ' one point.
                                 If SvyLst.Concat(NewLst).Any(Function(p) SupGenMath.Distance(p.Location, CurVtx.Point) <= 0.001) Then Continue For
                                 ' Each new point takes the next number, with the figure name as
                                 ' its raw description.
                                 NewLst.Add(New SurveyPoint(CurVtx.Point) With {.Point = NxtNum.ToString, .RawDescription = FigNam})
                                 NxtNum += 1
                             Next
                         End Sub)
        Dim AddCnt As Integer = 0
        If NewLst.Count > 0 Then
            ' Points.Add posts into the open transaction.
            Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' AddCnt is the count of the list Points.Add returns, which is what the message
                ' reports.
                AddCnt = Points.Add(NewLst, False).Count
                Trans.Commit()
            End Using
        End If
        Echo(AddCnt & " Point(s) Committed.")
    End Sub

    ''' <summary>
    ''' FigVtxDel: deletes the vertices nearest the picked points (the segment left is straight)
    ''' </summary>
    Public Shared Sub Delete()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        Do
            Dim DelPnt As Point3d? = AskPoint("Pick Vertex To Delete (Enter To End)")
            If Not DelPnt.HasValue Then Exit Do
            OnFigure(FigOid, Sub(FigEnt As Entity)
                                 Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                 Dim IsCls As Boolean = IsShut(FigEnt)
                                 ' A closed figure keeps at least 3 vertices and an open one at
                                 ' least 2.
                                 If VtxLst.Count <= If(IsCls, 3, 2) Then Echo("Too Few Vertices To Delete.") : Exit Sub
                                 Dim DelIdx As Integer = NearVertex(VtxLst, DelPnt.Value)
                                 Dim PrvIdx As Integer = (DelIdx - 1 + VtxLst.Count) Mod VtxLst.Count
                                 ' The segment that ended at the deleted vertex now reaches the
                                 ' next one, so its bulge is cleared. An open figure's first
                                 ' vertex has no segment before it.
                                 If DelIdx > 0 OrElse IsCls Then VtxLst(PrvIdx) = New Vertex3d(VtxLst(PrvIdx).Point, 0)
                                 VtxLst.RemoveAt(DelIdx)
                                 ' Each deletion is written in its own transaction, so the next
                                 ' pick sees the changed figure.
                                 SetData(FigEnt, VtxLst, IsCls)
                             End Sub)
        Loop
    End Sub

    ''' <summary>
    ''' FigVtxDen: adds vertices so that no segment of the figures is longer than a spacing (arcs
    ''' are split along themselves, elevations interpolated)
    ''' </summary>
    Public Shared Sub Densify()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        Dim MaxDis As Double? = AskDouble("Maximum Spacing", SupExtRegistry.RegGetValue("MapWorks", "FigVtxDen", "MaxDis", 10.0), False, False)
        If Not MaxDis.HasValue Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", "FigVtxDen", "MaxDis", MaxDis.Value)
        Dim AddCnt As Integer = 0
        ForEachFigure(FigLst, Function(FigEnt As Entity)
                                  Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                  Dim IsCls As Boolean = IsShut(FigEnt)
                                  Dim NewLst As New List(Of Vertex3d)
                                  For VtxIdx As Integer = 0 To VtxLst.Count - 1
                                      Dim CurVtx As Vertex3d = VtxLst(VtxIdx)
                                      ' The last vertex of an open figure starts no segment, so it
                                      ' is added as it is and the loop ends.
                                      If VtxIdx = VtxLst.Count - 1 AndAlso Not IsCls Then NewLst.Add(CurVtx) : Exit For
                                      Dim NxtPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
                                      ' Parts = ceiling(length / spacing − 1e-9); the small
                                      ' subtraction keeps an exact multiple from rounding up.
                                      ' Example: length 20 and spacing 10 give 2 parts; 25 gives
                                      ' 3.
                                      Dim PrtCnt As Integer = Math.Max(1, CInt(Math.Ceiling(SegLength(CurVtx.Point, NxtPnt, CurVtx.Bulge) / MaxDis.Value - 0.000000001)))
                                      ' Each part of an arc gets the same bulge, a 1/PrtCnt share
                                      ' of the sweep.
                                      Dim PrtBul As Double = PartBulge(CurVtx.Bulge, 1.0 / PrtCnt)
                                      For PrtIdx As Integer = 0 To PrtCnt - 1
                                          ' Part 0 is the original vertex with the part bulge; the
                                          ' others are points along the segment.
                                          NewLst.Add(New Vertex3d(SegPoint(CurVtx.Point, NxtPnt, CurVtx.Bulge, PrtIdx / PrtCnt), PrtBul))
                                      Next
                                  Next
                                  ' An unchanged vertex count means nothing was added, and the
                                  ' figure is not written.
                                  If NewLst.Count = VtxLst.Count Then Return False
                                  AddCnt += NewLst.Count - VtxLst.Count
                                  SetData(FigEnt, NewLst, IsCls)
                                  Return True
                              End Function)
        Echo(AddCnt & " Vertices Added.")
    End Sub

    ''' <summary>
    ''' FigVtxEdt: moves a vertex of a figure to a new point (X,Y,Z; a 2D figure keeps its
    ''' elevation)
    ''' </summary>
    Public Shared Sub Edit()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        Dim VtxPnt As Point3d? = AskPoint("Pick Vertex To Edit")
        If Not VtxPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim VtxIdx As Integer = NearVertex(VtxLst, VtxPnt.Value)
                             Dim OldPnt As Point3d = VtxLst(VtxIdx).Point
                             Echo(String.Format("Vertex {0}: {1:F3},{2:F3},{3:F3}", VtxIdx + 1, OldPnt.X, OldPnt.Y, OldPnt.Z))
                             ' A typed X,Y,Z is accepted as well as a picked point.
                             Dim NewPnt As Point3d? = AskPoint("New Location X,Y,Z")
                             If Not NewPnt.HasValue Then Exit Sub
                             ' A 2D figure keeps the old Z, since it has one elevation.
                             Dim NewZed As Double = If(TypeOf FigEnt Is Polyline, OldPnt.Z, NewPnt.Value.Z)
                             ' The vertex keeps its own bulge, so the segment it starts stays an
                             ' arc if it was one.
                             VtxLst(VtxIdx) = New Vertex3d(New Point3d(NewPnt.Value.X, NewPnt.Value.Y, NewZed), VtxLst(VtxIdx).Bulge)
                             SetData(FigEnt, VtxLst, IsShut(FigEnt))
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigVtxFil: rounds a vertex of a 2D figure between two straight segments with an arc of a
    ''' radius (the vertex becomes the two tangent points)
    ''' </summary>
    Public Shared Sub Fillet()
        Dim FigOid As ObjectId = PickFigure("Select 2D Figure")
        If FigOid.IsNull Then Exit Sub
        Dim VtxPnt As Point3d? = AskPoint("Pick Vertex To Fillet")
        If Not VtxPnt.HasValue Then Exit Sub
        Dim RadVal As Double? = AskDouble("Fillet Radius", SupExtRegistry.RegGetValue("MapWorks", "FigVtxFil", "RadVal", 10.0), False, False)
        If Not RadVal.HasValue Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", "FigVtxFil", "RadVal", RadVal.Value)
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             If Not TypeOf FigEnt Is Polyline Then Echo("Figure Must Be 2D.") : Exit Sub
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim IsCls As Boolean = IsShut(FigEnt)
                             Dim VtxCnt As Integer = VtxLst.Count
                             Dim FilIdx As Integer = NearVertex(VtxLst, VtxPnt.Value)
                             ' An open figure's first and last vertices have only one segment, so
                             ' they cannot be rounded.
                             If Not IsCls AndAlso (FilIdx = 0 OrElse FilIdx = VtxCnt - 1) Then Echo("End Vertex Cannot Be Filleted.") : Exit Sub
                             Dim PrvIdx As Integer = (FilIdx - 1 + VtxCnt) Mod VtxCnt
                             ' The segment before the vertex and the one it starts must both be
                             ' straight.
                             If VtxLst(PrvIdx).Bulge <> 0 OrElse VtxLst(FilIdx).Bulge <> 0 Then Echo("Both Segments Must Be Straight.") : Exit Sub
                             Dim CorPnt As Point3d = VtxLst(FilIdx).Point
                             Dim PrvVec As Vector3d = (VtxLst(PrvIdx).Point - CorPnt), NxtVec As Vector3d = (VtxLst((FilIdx + 1) Mod VtxCnt).Point - CorPnt)
                             ' The legs are flattened to plan so the fillet is worked out in X and
                             ' Y.
                             PrvVec = New Vector3d(PrvVec.X, PrvVec.Y, 0) : NxtVec = New Vector3d(NxtVec.X, NxtVec.Y, 0)
                             ' HlfAng is half the angle between the two legs at the corner.
                             Dim HlfAng As Double = PrvVec.GetAngleTo(NxtVec) / 2
                             ' Half-angles near 0 (legs folded back) or near 90° (a straight line)
                             ' have no fillet.
                             If HlfAng < 0.000001 OrElse Math.PI / 2 - HlfAng < 0.000001 Then Echo("Segments Are In Line.") : Exit Sub
                             ' The tangent distance is R / tan(half-angle). Example: a 90° corner
                             ' has half-angle 45°, so the distance equals R.
                             Dim TanDis As Double = RadVal.Value / Math.Tan(HlfAng)
                             ' Both tangent points must lie on their legs.
                             If TanDis > PrvVec.Length OrElse TanDis > NxtVec.Length Then Echo("Radius Too Large For The Segments.") : Exit Sub
                             ' Turning left (counter-clockwise) gives a positive bulge.
                             Dim TrnSgn As Double = If(-PrvVec.X * NxtVec.Y + PrvVec.Y * NxtVec.X > 0, 1.0, -1.0)
                             ' The arc sweeps the deflection, π − 2·half-angle, and its bulge is
                             ' tan(sweep/4). Example: a 90° corner gives tan(22.5°) = 0.4142.
                             Dim FilBul As Double = TrnSgn * Math.Tan((Math.PI - 2 * HlfAng) / 4)
                             ' The corner vertex becomes the first tangent point, on the previous
                             ' leg, and starts the arc.
                             VtxLst(FilIdx) = New Vertex3d(CorPnt + PrvVec.GetNormal * TanDis, FilBul)
                             ' The second tangent point, on the next leg, starts the straight rest
                             ' of that leg.
                             VtxLst.Insert(FilIdx + 1, New Vertex3d(CorPnt + NxtVec.GetNormal * TanDis, 0))
                             SetData(FigEnt, VtxLst, IsCls)
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigVtxIns: inserts vertices on a figure at the picked points (arcs split, elevations
    ''' interpolated)
    ''' </summary>
    Public Shared Sub Insert()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        Do
            Dim InsPnt As Point3d? = AskPoint("Pick Point To Insert (Enter To End)")
            If Not InsPnt.HasValue Then Exit Do
            OnFigure(FigOid, Sub(FigEnt As Entity)
                                 Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                 Dim FrcVal As Double
                                 Dim SegIdx As Integer = NearSegment(FigEnt, InsPnt.Value, FrcVal)
                                 ' A pick too close to either end of its segment would duplicate
                                 ' an existing vertex.
                                 If FrcVal < 0.000001 OrElse FrcVal > 1 - 0.000001 Then Echo("Vertex Exists There.") : Exit Sub
                                 Dim SegBul As Double = VtxLst(SegIdx).Bulge
                                 Dim NewPnt As Point3d = SegPoint(VtxLst(SegIdx).Point, VtxLst((SegIdx + 1) Mod VtxLst.Count).Point, SegBul, FrcVal)
                                 ' The split segment's first part gets the bulge of its share of
                                 ' the sweep.
                                 VtxLst(SegIdx) = New Vertex3d(VtxLst(SegIdx).Point, PartBulge(SegBul, FrcVal))
                                 ' The new vertex starts the rest of the split segment, with the
                                 ' bulge of the remaining share.
                                 VtxLst.Insert(SegIdx + 1, New Vertex3d(NewPnt, PartBulge(SegBul, 1 - FrcVal)))
                                 SetData(FigEnt, VtxLst, IsShut(FigEnt))
                             End Sub)
        Loop
    End Sub

    ''' <summary>
    ''' FigVtxLin: interpolates the elevations of a 3D figure's vertices linearly (by distance)
    ''' between two picked vertices
    ''' </summary>
    Public Shared Sub Linear()
        Dim FigOid As ObjectId = PickFigure("Select 3D Figure", True)
        If FigOid.IsNull Then Exit Sub
        Dim BegPnt As Point3d? = AskPoint("From Vertex")
        If Not BegPnt.HasValue Then Exit Sub
        Dim EndPnt As Point3d? = AskPoint("To Vertex")
        If Not EndPnt.HasValue Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                             Dim BegIdx As Integer = NearVertex(VtxLst, BegPnt.Value), EndIdx As Integer = NearVertex(VtxLst, EndPnt.Value)
                             ' The picks are put in order so the loop below runs forward.
                             If BegIdx > EndIdx Then SupGenShared.SwapWith(BegIdx, EndIdx)
                             Dim StaLst As List(Of Double) = Stations(VtxLst)
                             Dim BegElv As Double = VtxLst(BegIdx).Point.Z, EndElv As Double = VtxLst(EndIdx).Point.Z
                             Dim RunLen As Double = StaLst(EndIdx) - StaLst(BegIdx)
                             ' Zero run length means nothing to interpolate between.
                             If RunLen <= 0 Then Exit Sub
                             For VtxIdx As Integer = BegIdx + 1 To EndIdx - 1
                                 ' Z runs linearly by station. Example: stations 0, 30 and 100
                                 ' with elevations 10 and 20 give 13 at 30.
                                 VtxLst(VtxIdx) = AtElev(VtxLst(VtxIdx), BegElv + (EndElv - BegElv) * (StaLst(VtxIdx) - StaLst(BegIdx)) / RunLen)
                             Next
                             SetData(FigEnt, VtxLst, IsShut(FigEnt))
                             Echo(Math.Max(0, EndIdx - BegIdx - 1) & " Vertices Interpolated.")
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigVtxTag: edits the tags (DSMW_XDATA keys such as NAME and DESC) of a figure, one tag and
    ''' value at a time until Enter
    ''' </summary>
    Public Shared Sub TagEdit()
        Dim FigOid As ObjectId = PickFigure("Select Figure")
        If FigOid.IsNull Then Exit Sub
        OnFigure(FigOid, Sub(FigEnt As Entity)
                             Dim XdtDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(FigEnt, FigApp)
                             For Each XdtPar As KeyValuePair(Of String, String) In XdtDic
                                 Echo(XdtPar.Key & " = " & XdtPar.Value)
                             Next
                             Do
                                 Dim TagRes As PromptResult = ActEdt.GetString(New PromptStringOptions(vbLf & "DS> Tag (Enter To End): "))
                                 If TagRes.Status <> PromptStatus.OK OrElse TagRes.StringResult.Trim.Length = 0 Then Exit Do
                                 ' Tag names are stored upper-cased.
                                 Dim TagNam As String = TagRes.StringResult.Trim.ToUpper
                                 Dim ValOpt As New PromptStringOptions(vbLf & "DS> Value: ") With {.AllowSpaces = True}
                                 ' An existing tag's value is offered, so Enter keeps it.
                                 If XdtDic.ContainsKey(TagNam) Then ValOpt.DefaultValue = XdtDic(TagNam) : ValOpt.UseDefaultValue = True
                                 Dim ValRes As PromptResult = ActEdt.GetString(ValOpt)
                                 ' Cancelling a value ends the loop, but the tags changed so far
                                 ' are still written below.
                                 If ValRes.Status <> PromptStatus.OK Then Exit Do
                                 ' The indexer adds a new tag or replaces an existing one.
                                 XdtDic(TagNam) = ValRes.StringResult
                             Loop
                             ' The whole dictionary is written back once, after the loop.
                             SupExtEntity.SetExtended(FigEnt, XdtDic, FigApp)
                         End Sub)
    End Sub

    ''' <summary>
    ''' FigVtxWed: weeds figures: drops the vertices that stand off the line between their kept
    ''' neighbours by less than a tolerance (in 3D, so grade breaks stay; arcs stay)
    ''' </summary>
    Public Shared Sub Weed()
        Dim FigLst As List(Of ObjectId) = SelectFigures()
        If FigLst.Count = 0 Then Exit Sub
        Dim TolVal As Double? = AskDouble("Weed Tolerance", SupExtRegistry.RegGetValue("MapWorks", "FigVtxWed", "TolVal", 0.01), False)
        If Not TolVal.HasValue Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", "FigVtxWed", "TolVal", TolVal.Value)
        Dim WedCnt As Integer = 0
        ForEachFigure(FigLst, Function(FigEnt As Entity)
                                  Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(FigEnt)
                                  Dim IsCls As Boolean = IsShut(FigEnt)
                                  ' The first vertex is always kept.
                                  Dim NewLst As New List(Of Vertex3d) From {VtxLst(0)}
                                  For VtxIdx As Integer = 1 To VtxLst.Count - 2
                                      Dim CurVtx As Vertex3d = VtxLst(VtxIdx)
                                      ' Each vertex is tested against the last kept vertex, not
                                      ' its original neighbour, so several weeded in a row cannot
                                      ' drift further than the tolerance.
                                      Dim KepPnt As Point3d = NewLst.Last.Point, NxtPnt As Point3d = VtxLst(VtxIdx + 1).Point
                                      Dim ChdLin As New LineSegment3d(KepPnt, NxtPnt)
                                      ' Any vertex touching an arc, before or after, is kept.
                                      Dim IsArc As Boolean = NewLst.Last.Bulge <> 0 OrElse CurVtx.Bulge <> 0
                                      ' The distance to the chord is measured in 3D, so a vertex
                                      ' that changes grade is kept even if it lies in line in
                                      ' plan.
                                      If IsArc OrElse KepPnt.DistanceTo(NxtPnt) = 0 OrElse ChdLin.GetClosestPointTo(CurVtx.Point).Point.DistanceTo(CurVtx.Point) > TolVal.Value Then NewLst.Add(CurVtx)
                                  Next
                                  ' The last vertex is always kept.
                                  If VtxLst.Count > 1 Then NewLst.Add(VtxLst.Last)
                                  ' An unchanged count means nothing was weeded, and the figure is
                                  ' not written.
                                  If NewLst.Count = VtxLst.Count Then Return False
                                  WedCnt += VtxLst.Count - NewLst.Count
                                  SetData(FigEnt, NewLst, IsCls)
                                  Return True
                              End Function)
        Echo(WedCnt & " Vertices Weeded.")
    End Sub

#End Region

End Class
