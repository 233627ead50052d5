' Holds a triangulated irregular network as a list of 3D points plus index triples into that list,
' and builds, edits, queries, stores and draws it. Triangles come from Build's mesher, from
' ConvertGrid or from a stored record. ApplyBoundaries and ApplyBreakLines then cut or split them
' in place, rewriting _PntLst and _TriLst together so every triangle id remains a valid point
' index. Edges are derived from the triangles by SetEdges and cached in _EdgLst, which the lazy
' readers rebuild only when it is empty. SaveTin and LoadTin share a positional xrecord layout in
' the drawing's named-objects dictionary, while SaveFile, LoadFile and SaveLink deal with external
' files.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha
Imports System.IO

''' <summary>
''' Instances start invalid. _ValSur becomes True only after Build with at least three points,
''' ConvertGrid, a full load, or a direct set through IsValid.
''' </summary>
Public Class TinSurface
    ''' <summary>
    ''' _CurNam is the bare surface name used for block, layer and key names. _CurKey is the full
    ''' dictionary key the surface was loaded from, such as TIN[name]EMB.
    ''' </summary>
    Private _CurNam As String
    Private _CurKey As String

    ''' <summary>
    ''' _DesStr is typed Object because LoadTin stores the raw xrecord value in it; Description
    ''' converts it with CStr.
    ''' </summary>
    Private _DesStr As Object
    Private _PrjCod As String

    ''' <summary>
    ''' _DatTim is the surface's build date, which is saved with the surface and reported as its
    ''' revision date.
    ''' </summary>
    Private _DatTim As Date
    Private _StoTim As Date

    ''' <summary>
    ''' _ExtBox is not kept in step with every edit. SetPoints, ApplyBoundaries, ConvertGrid,
    ''' LoadTin and GetHeader set it, while Build, ApplyBreakLines and PutIndexed leave it as it
    ''' was.
    ''' </summary>
    Private _ExtBox As Extents3d
    ''' <summary>
    ''' _EdgLst holds each distinct edge once, with Id1 &lt;= Id2. Its Int flag is True for edges
    ''' shared by more than one triangle. It is a cache that SetEdges rebuilds from _TriLst.
    ''' </summary>
    Private _EdgLst As List(Of TinSupport.TinEdge)
    ''' <summary>
    ''' _TriCnt and _PntCnt are stored counts that StatDict reports. They are set by LoadTin,
    ''' ApplyBoundaries and ApplyBreakLines, not read live from the lists.
    ''' </summary>
    Private _TriCnt As UInteger
    ''' <summary>
    ''' Each _TriLst entry is a triple of indices into _PntLst, so any change that reorders or
    ''' removes points must remap them, as ApplyBoundaries does.
    ''' </summary>
    Private _TriLst As List(Of TinSupport.TinTriangle)
    Private _PntCnt As UInteger
    Private _PntLst As List(Of Point3d)

    ''' <summary>
    ''' _RevNum stays 0 within this class and is only reported by StatDict.
    ''' </summary>
    Private _RevNum As Integer
    Private _LnkFil As String

    ''' <summary>
    ''' _UsePrg gates contour progress and messages, and _ShoPmt gates messages in Build and
    ''' LoadTin.
    ''' </summary>
    Private _UsePrg As Boolean
    ''' <summary>
    ''' _ValSur gates SaveFile, SaveTin and the extended part of StatDict.
    ''' </summary>
    Private _ValSur As Boolean
    Private _ShoPmt As Boolean

    ''' <summary>
    ''' Applies each tagged polyline in turn to the current triangles, so several boundaries
    ''' combine. An outer boundary keeps only triangles whose centroid lies inside it, and an inner
    ''' one drops those whose centroid lies inside. Polylines with fewer than three points are
    ''' skipped. After each pass, unused points are dropped and the counts, extents and edges are
    ''' rebuilt.
    ''' </summary>
    Public Sub ApplyBoundaries(ByVal OidLst As List(Of ObjectId))

        ' FOR EACH OBJECT IN SELECTION SET
        ' PULL DATA AND CREATE BOUNDARY IN TIN SURFACE

        Dim BndCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Surfaces.GetTaggedData(OidLst, "DSMW_BOUNDTAG", "")

        If BndCol.Count > 0 Then
            Dim KvpEdt As KeyValuePair(Of Integer, List(Of Point3d))

            For Each KvpEdt In BndCol
                Dim BndIsl As Integer = KvpEdt.Key ' 1=BNDOUT, 2=BNDINR
                Dim BndLst As List(Of Point3d) = KvpEdt.Value

                If BndLst IsNot Nothing AndAlso BndLst.Count > 2 Then
                    Dim InBnd As Boolean = False
                    Dim PntLst As New List(Of Point3d)
                    Dim DelLst As New List(Of TinSupport.TinTriangle)
                    ' The polygon's extents are computed once and passed to PntInPoly together
                    ' with the polygon for every centroid test.
                    Dim BndExt As Extents3d = BndLst.Extents

                    ' FIND TRIANGLES TO REMOVE
                    For Each TriInf As TinSupport.TinTriangle In _TriLst
                        ' PntLst is reused for each triangle, and clearing it leaves exactly the
                        ' three vertices for the centroid.
                        PntLst.Clear()
                        PntLst.Add(_PntLst(TriInf.Id1))
                        PntLst.Add(_PntLst(TriInf.Id2))
                        PntLst.Add(_PntLst(TriInf.Id3))

                        ' The centroid stands in for the whole triangle, so a triangle straddling
                        ' the boundary is kept or removed as a unit, depending on which side its
                        ' centroid falls.
                        InBnd = PntInPoly(PntLst.Centroid(SupExtPoint3d.CentroidMethod.Standard), BndExt, BndLst, False)

                        If BndIsl = 1 And Not InBnd Then
                            DelLst.Add(TriInf)
                        ElseIf BndIsl = 2 And InBnd Then
                            DelLst.Add(TriInf)
                        End If
                    Next TriInf

                    ' REMOVE TRIANGLES IN BOUNDARY AREA
                    For Each TriInf As TinSupport.TinTriangle In DelLst
                        ' Removal happens after the scan because removing from _TriLst inside its
                        ' own For Each would invalidate the enumerator.
                        _TriLst.Remove(TriInf)
                    Next TriInf

                    ' BUILD LIST OF ALL POINT INDICES
                    Dim AllLst As New List(Of Integer)
                    ' AllLst collects each point index still used by a surviving triangle.
                    For Each TriInf As TinSupport.TinTriangle In _TriLst
                        AllLst.CheckAdd(CInt(TriInf.Id1))
                        AllLst.CheckAdd(CInt(TriInf.Id2))
                        AllLst.CheckAdd(CInt(TriInf.Id3))
                    Next TriInf

                    ' RE-CALCULATE POINT LIST AND INDICES
                    If AllLst.Count < _PntLst.Count Then

                        ' Compaction runs only when some point is no longer referenced. Points
                        ' keep their relative order, and XrfDic maps each old index to its new
                        ' one. For example, with five points where the survivors use 0, 2, 3 and
                        ' 4, the map is 0 to 0, 2 to 1, 3 to 2 and 4 to 3, and point 1 is dropped.
                        Dim NewLst As New List(Of Point3d)
                        Dim XrfDic As New Dictionary(Of Integer, Integer)
                        For Pn1 As Integer = 0 To _PntLst.Count - 1
                            If AllLst.Contains(Pn1) Then
                                XrfDic.Add(Pn1, NewLst.Count)
                                NewLst.Add(_PntLst(Pn1))
                            End If
                        Next Pn1

                        ' The list object is refilled rather than replaced, so references obtained
                        ' earlier through Points see the compacted list.
                        _PntLst.Clear()
                        _PntLst.AddRange(NewLst.ToArray)

                        ' Every surviving triangle is remapped through XrfDic. Each of its ids is
                        ' present in the map because AllLst was built from these same triangles.
                        For Tr1 As Integer = 0 To _TriLst.Count - 1
                            Dim TriInf As TinSupport.TinTriangle = _TriLst(Tr1)
                            TriInf.Id1 = XrfDic(TriInf.Id1)
                            TriInf.Id2 = XrfDic(TriInf.Id2)
                            TriInf.Id3 = XrfDic(TriInf.Id3)
                            ' The remapped copy is stored back at the same index so the new ids
                            ' land in _TriLst.
                            _TriLst(Tr1) = TriInf
                        Next Tr1
                    End If

                    ' SET POINT AND TRIANGLE COUNTS AND EXTENTS
                    _PntCnt = _PntLst.Count
                    _TriCnt = _TriLst.Count
                    ' Extents are recomputed from the surviving points, so a boundary can shrink
                    ' the box.
                    _ExtBox = _PntLst.Extents

                    ' UPDATE EDGES
                    SetEdges()
                End If
            Next KvpEdt

        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Inserts breakline crossings into the triangulation. Each consecutive vertex pair of each
    ''' tagged polyline, optionally filtered by layer, splits every triangle side it crosses, and
    ''' each split triangle is retriangulated locally. Pairs that coincide with an existing TIN edge
    ''' are only counted and reported.
    ''' </summary>
    Public Sub ApplyBreakLines(ByVal OidLst As List(Of ObjectId), Optional ByVal LayNam As String = "")

        ' FOR EACH OBJECT IN SELECTION SET
        ' PULL DATA AND CREATE BREAKLINES IN TIN SURFACE

        Dim BrkCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Surfaces.GetTaggedData(OidLst, "DSMW_BREAKTAG", LayNam)

        ' PUT LIST INTO DICTIONARY ARRAY
        If BrkCol.Count > 0 Then
            ' SegTik counts breakline segments skipped because they match an existing edge.
            Dim SegTik As Integer = 0
            ' RefLst is built once from the edges as they stand before any breakline is applied,
            ' so edges created by earlier segments in this call are not in it.
            Dim RefLst As New List(Of Segment)
            ' Points returns _PntLst itself, so RefPts indexes the live point list.
            Dim RefPts As List(Of Point3d) = Points

            For Each TinEed As TinSupport.TinEdge In GetEdges()
                RefLst.Add(New Segment(RefPts(TinEed.Id1), RefPts(TinEed.Id2)))
            Next TinEed

            Dim KvpEdt As KeyValuePair(Of Integer, List(Of Point3d))

            For Each KvpEdt In BrkCol
                Dim BrkLst As List(Of Point3d) = KvpEdt.Value

                ' A polyline of n vertices gives n-1 segments, and a single vertex gives none.
                For VrtCnt As Integer = 0 To BrkLst.Count - 2

                    Dim BrkPt1 As Point3d = BrkLst(VrtCnt + 0)
                    Dim BrkPt2 As Point3d = BrkLst(VrtCnt + 1)

                    If Not SegmentList.Contains(RefLst, BrkPt1, BrkPt2) Then
                        Dim NewTri As New List(Of TinSupport.TinTriangle)

                        ' Every triangle is tested against this segment. Triangles it misses go
                        ' into NewTri unchanged, so NewTri ends up as the complete replacement
                        ' list.
                        For RefTri As Integer = 0 To _TriLst.Count - 1

                            ' TriLst starts with the triangle's three vertices and gains each
                            ' crossing point found on its sides.
                            Dim TriLst As New List(Of Point3d)
                            TriLst.Add(_PntLst(_TriLst(RefTri).Id1))
                            TriLst.Add(_PntLst(_TriLst(RefTri).Id2))
                            TriLst.Add(_PntLst(_TriLst(RefTri).Id3))

                            Dim ExtCnt As Integer = 0
                            Dim NxtCnt As Integer
                            Dim NewPnt As Point3d
                            Dim NewElv As Double
                            Dim NewTin As TinSurface

                            Do
                                ' NxtCnt pairs each vertex with the next one and wraps 2 back to
                                ' 0, so the loop visits sides 0-1, 1-2 and 2-0.
                                NxtCnt = IIf(ExtCnt < 2, ExtCnt + 1, 0)

                                ' A return of 1 from PntIntDirDir is taken as a crossing, with
                                ' NewPnt holding the crossing point.
                                If PntIntDirDir(BrkPt1, BrkPt2, TriLst(ExtCnt), TriLst(NxtCnt), NewPnt) = 1 Then
                                    ' A key of 1 takes the crossing elevation from the breakline,
                                    ' so the surface follows the line's grade there. Any other key
                                    ' keeps the triangle side's own elevation and only adds the
                                    ' vertex.
                                    If KvpEdt.Key = 1 Then
                                        ' INTERPOLATE BREAKLINE ELEV ON BRKPNT
                                        NewElv = PntElevOnLine(BrkPt1, BrkPt2, NewPnt)
                                    Else
                                        NewElv = PntElevOnLine(TriLst(ExtCnt), TriLst(NxtCnt), NewPnt)
                                    End If
                                    NewPnt.SetElevAbsolute(NewElv)

                                    ' A new point is appended only when the lookup on its 2D
                                    ' position finds no match. A crossing shared by two
                                    ' neighbouring triangles is therefore stored once, and both
                                    ' triangles refer to the same index.
                                    If _PntLst.IndexOf(NewPnt.To2D) = -1 Then
                                        _PntLst.Add(NewPnt)
                                    End If

                                    If TriLst.IndexOf(NewPnt.To2D) = -1 Then
                                        TriLst.Add(NewPnt)
                                    End If
                                End If

                                ExtCnt = ExtCnt + 1
                            Loop Until ExtCnt > 2

                            ' More than three points means the segment crossed this triangle. A
                            ' temporary surface, with progress and prompts off, triangulates just
                            ' these points.
                            If TriLst.Count > 3 Then
                                NewTin = New TinSurface
                                NewTin.ShowProgress = False
                                NewTin.ShowPrompt(False)
                                NewTin.SetPoints(TriLst)
                                NewTin.Build(True)

                                ' The temporary surface's triangles index its own point list, so
                                ' each vertex is looked up again in _PntLst by 2D position to get
                                ' its global index.
                                If NewTin._TriLst.Count > 0 Then
                                    For Each TinTri As TinSupport.TinTriangle In NewTin._TriLst
                                        Dim Trn1 As Point3d = NewTin._PntLst(TinTri.Id1)
                                        Dim Trn2 As Point3d = NewTin._PntLst(TinTri.Id2)
                                        Dim Trn3 As Point3d = NewTin._PntLst(TinTri.Id3)
                                        ' Triangles with an absolute area of 0.0001 or less are
                                        ' dropped, such as one formed by three collinear points
                                        ' along a side.
                                        If Math.Abs(Area(New List(Of Point3d) From {Trn1, Trn2, Trn3})) > 0.0001 Then
                                            Dim NewTriangle As New TinSupport.TinTriangle
                                            NewTriangle.Id1 = _PntLst.IndexOf(Trn1.To2D)
                                            NewTriangle.Id2 = _PntLst.IndexOf(Trn2.To2D)
                                            NewTriangle.Id3 = _PntLst.IndexOf(Trn3.To2D)
                                            NewTri.Add(NewTriangle)
                                        End If
                                    Next TinTri
                                End If

                            Else
                                NewTri.Add(_TriLst(RefTri))

                            End If

                        Next RefTri

                        ' The replacement happens once per breakline segment, so the next segment
                        ' sees the triangles already split by this one.
                        _TriLst.Clear()
                        _TriLst.AddRange(NewTri.ToArray)

                        ' SET POINT AND TRIANGLE COUNTS
                        _PntCnt = _PntLst.Count
                        _TriCnt = _TriLst.Count
                    Else

                        SegTik = SegTik + 1
                    End If

                Next VrtCnt
            Next KvpEdt

            If SegTik > 0 Then
                ' One summary message is echoed after all breaklines, not one per skipped segment.
                EchoString(ActEdt, "DS> Total of [" & SegTik & "] Break Segments Ignored !!!", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Triangulates _PntLst from scratch with the fast mesher and replaces _TriLst. It needs at
    ''' least three points; otherwise it returns False and leaves the triangles as they were.
    ''' Points, extents, counts and _EdgLst are not changed here, so cached edges stay as they were
    ''' until SetEdges runs.
    ''' </summary>
    Public Function Build(ByVal PreAud As Boolean) As Boolean
        Dim RetVal As Boolean = False

        'USING INTERNAL CODE
        If _PntLst.Count > 2 Then
            Dim MesDay As Date = Now

            If _ShoPmt Then
                EchoString(ActEdt, "DS> FastMesh Triangulation ... ", False)
                DoEvents()
            End If

            ' Vertices are passed in _PntLst order. The mesher's P0, P1 and P2 are stored directly
            ' as _PntLst indices, so the vertex list must stay in the same order as the points.
            Dim VerLst As New List(Of TinFastIds.Vertex)
            For Each CurPnt As Point3d In _PntLst
                VerLst.Add(New TinFastIds.Vertex(CurPnt))
            Next CurPnt

            Dim TinMesher As New TinFastIds.GenericMesher
            Dim InpMesh As TinFastIds.FastMesh = TinMesher.Triangulate(VerLst)

            _TriLst.Clear()
            Dim NewTri As New TinSupport.TinTriangle

            For Each SrcTri As TinFastIds.TriangleFast In InpMesh.Triangles
                NewTri.Id1 = SrcTri.P0
                NewTri.Id2 = SrcTri.P1
                NewTri.Id3 = SrcTri.P2
                _TriLst.Add(NewTri)
            Next SrcTri

            If _ShoPmt Then
                EchoString(ActEdt, "DS> FastMesh Triangulation ... " & Now.Subtract(MesDay).TotalSeconds.ToString("0.000 Seconds"), True)
                DoEvents()
            End If

            _ValSur = True
            RetVal = True
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Slices the triangles with a horizontal plane at each elevation in ConInt and returns joined
    ''' polylines, each lying at its own contour elevation. It returns an empty list when there are
    ''' no points, no triangles or no elevations. When BndCol is given, segments are broken where
    ''' the boundary polylines cross them and are passed through SegmentList.CleanupBounds before
    ''' joining.
    ''' </summary>
    Public Function Contours(ByVal ConInt As List(Of Double), Optional ByVal BndCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Nothing) As List(Of List(Of Point3d))
        ' /// 1. TURN LIST OF POINTS INTO TRIANGLES THEN FIND CONTOURS
        Dim BotTim As Date = Now
        Dim RetVal As New List(Of List(Of Point3d))

        If _UsePrg Then
            EchoString(ActEdt, "DS> Obtaining Contours ... ", False)
            DoEvents()
        End If

        ' BUILD TRIANGLES AS NEEDED
        If _PntLst.Count > 0 And _TriLst.Count > 0 And ConInt.Count > 0 Then
            Dim MinMax As List(Of Double)
            Dim Elv1, Elv2, Elv3 As Double
            Dim TriPt1, TriPt2 As Point3d
            Dim TriPt3 As Point3d
            Dim IntPt1X, IntPt2X As Double
            Dim IntPt1Y, IntPt2Y As Double

            If _UsePrg Then
                ProgressInit(ActEdt, "Contouring: ", ConInt.Count)
            End If

            ' All segments for one elevation are gathered before joining, so a returned polyline
            ' never mixes elevations.
            For Each ConElv As Double In ConInt
                Dim SegmntLst As New List(Of Segment)

                ' ONLY INTERSECTING TRIANGLES AND CROSSING SEGMENTS
                For Each FndTri As TinSupport.TinTriangle In _TriLst
                    TriPt1 = _PntLst(FndTri.Id1)
                    TriPt2 = _PntLst(FndTri.Id2)
                    TriPt3 = _PntLst(FndTri.Id3)

                    MinMax = New List(Of Double)({TriPt1.Z, TriPt2.Z, TriPt3.Z})
                    ' The Between test discards triangles whose Z range does not reach ConElv,
                    ' before any interpolation is done.
                    If SupGenDouble.Between(ConElv, SupGenDouble.Minimum(MinMax), SupGenDouble.Maximum(MinMax)) Then
                        ' Elv1 to Elv3 are the vertex heights relative to the contour plane. A
                        ' sign change along a side means the plane crosses that side.
                        Elv1 = TriPt1.Z - ConElv
                        Elv2 = TriPt2.Z - ConElv
                        Elv3 = TriPt3.Z - ConElv

                        ' EleChk becomes 2 only when one vertex's sign differs from both others. A
                        ' triangle lying flat on the plane, or touching it at a vertex with the
                        ' rest above, yields no segment.
                        Dim EleChk As Integer = -1

                        ' CHECK SIGNS
                        If Elv1 >= 0.0 AndAlso Elv2 >= 0.0 AndAlso Elv3 >= 0.0 Then
                            EleChk = 0
                        ElseIf Elv1 <= 0.0 AndAlso Elv2 <= 0.0 AndAlso Elv3 <= 0.0 Then
                            EleChk = 0
                        Else
                            ' CHECK 1ST PAIR
                            If Math.Sign(Elv1) <> Math.Sign(Elv2) AndAlso Math.Sign(Elv1) <> Math.Sign(Elv3) Then
                                ' This branch handles the case where vertex 1 has the odd sign,
                                ' and it interpolates along sides 1-3 and 1-2. Example: Z values
                                ' of 10, 14 and 12 at X 0, 8 and 10 with ConElv 11 give Elv -1, 3
                                ' and 1. Then IntPt1X = 0 + 1*10/2 = 5 and IntPt2X = 0 + 1*8/4 =
                                ' 2.
                                IntPt1X = TriPt1.X - (Elv1 * (TriPt3.X - TriPt1.X)) / (Elv3 - Elv1)
                                IntPt1Y = TriPt1.Y - (Elv1 * (TriPt3.Y - TriPt1.Y)) / (Elv3 - Elv1)
                                IntPt2X = TriPt1.X - (Elv1 * (TriPt2.X - TriPt1.X)) / (Elv2 - Elv1)
                                IntPt2Y = TriPt1.Y - (Elv1 * (TriPt2.Y - TriPt1.Y)) / (Elv2 - Elv1)
                                EleChk = 2
                                ' CHECK 2ND PAIR
                            ElseIf Math.Sign(Elv2) <> Math.Sign(Elv1) AndAlso Math.Sign(Elv2) <> Math.Sign(Elv3) Then
                                IntPt1X = TriPt2.X - (Elv2 * (TriPt3.X - TriPt2.X)) / (Elv3 - Elv2)
                                IntPt1Y = TriPt2.Y - (Elv2 * (TriPt3.Y - TriPt2.Y)) / (Elv3 - Elv2)
                                IntPt2X = TriPt2.X - (Elv2 * (TriPt1.X - TriPt2.X)) / (Elv1 - Elv2)
                                IntPt2Y = TriPt2.Y - (Elv2 * (TriPt1.Y - TriPt2.Y)) / (Elv1 - Elv2)
                                EleChk = 2
                                ' CHECK 3RD PAIR
                            ElseIf Math.Sign(Elv3) <> Math.Sign(Elv1) AndAlso Math.Sign(Elv3) <> Math.Sign(Elv2) Then
                                IntPt1X = TriPt3.X - (Elv3 * (TriPt1.X - TriPt3.X)) / (Elv1 - Elv3)
                                IntPt1Y = TriPt3.Y - (Elv3 * (TriPt1.Y - TriPt3.Y)) / (Elv1 - Elv3)
                                IntPt2X = TriPt3.X - (Elv3 * (TriPt2.X - TriPt3.X)) / (Elv2 - Elv3)
                                IntPt2Y = TriPt3.Y - (Elv3 * (TriPt2.Y - TriPt3.Y)) / (Elv2 - Elv3)
                                EleChk = 2
                            End If
                        End If

                        SupGenDouble.RoundTo(IntPt1X, 3)
                        'Y IS NOT ROUNDED, AS ROUNDING IT CAUSED SOME SEGMENTS TO BE MISSED

                        SupGenDouble.RoundTo(IntPt2X, 3)
                        'Y IS NOT ROUNDED, AS ROUNDING IT CAUSED SOME SEGMENTS TO BE MISSED

                        If EleChk = 2 Then
                            Dim Segmnt As New Segment
                            Segmnt.BegPnt = New Point3d(IntPt1X, IntPt1Y, ConElv)
                            Segmnt.EndPnt = New Point3d(IntPt2X, IntPt2Y, ConElv)
                            Segmnt.TagDbl = ConElv

                            SegmentList.CheckAdd(SegmntLst, Segmnt)
                        End If
                    End If
                Next FndTri

                ' JOIN THE VECTORS AT THIS CONTOUR ELEVATION
                If SegmntLst.Count > 0 Then

                    ' BreakCrossing runs once for every boundary before CleanupBounds is called
                    ' once with all of them.
                    If BndCol IsNot Nothing AndAlso BndCol.Count > 0 Then
                        For Each BndPts As KeyValuePair(Of Integer, List(Of Point3d)) In BndCol
                            SegmentList.BreakCrossing(SegmntLst, BndPts.Value)
                        Next BndPts

                        SegmentList.CleanupBounds(SegmntLst, BndCol)
                    End If

                    ' JoinVectors links this elevation's segments into polylines. These are
                    ' appended after those of earlier elevations, so the result follows the order
                    ' of ConInt.
                    RetVal.AddRange(SegmentList.JoinVectors(SegmntLst))
                End If

                ' BUMP PROGRESS
                If _UsePrg Then
                    ProgressBump(ActEdt)
                End If
            Next ConElv
            ' TURN OFF PROGRESS
            If _UsePrg Then
                ProgressStop(ActEdt)
            End If
        End If

        If _UsePrg Then
            EchoString(ActEdt, "DS> Obtaining Contours ... " & Now.Subtract(BotTim).TotalSeconds.ToString("0.000 Seconds"), True)
            DoEvents()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Turns a regular grid into a TIN. Each node value other than the grid's null value becomes a
    ''' point. Each cell yields two triangles when all four corners exist, one when exactly one
    ''' corner is null, and none otherwise. Triangles are appended to _TriLst, the project code and
    ''' date are copied from the grid, and the surface is marked valid.
    ''' </summary>
    Public Sub ConvertGrid(ByVal GrdObj As GridSurface)
        ' TRANSFER THE POINTS
        _PntLst.Clear()

        ' SET THE EXTENTS
        _ExtBox = GrdObj.Extents

        ' BUILD POINT LIST AND COMPLETE TRIANGLES
        Dim RefNdx(GrdObj.NumRow - 1, GrdObj.NumCol - 1) As Integer
        ' Node coordinates are the extents' minimum corner plus whole cells. With MinPoint.Y at
        ' 1000 and CelHgt at 5, row 3 sits at Y 1015.
        For RowCnt As Long = 0 To GrdObj.NumRow - 1
            Dim RowNor As Double = _ExtBox.MinPoint.Y + (RowCnt * GrdObj.CelHgt)

            For ColCnt As Long = 0 To GrdObj.NumCol - 1
                Dim ColEas As Double = _ExtBox.MinPoint.X + (ColCnt * GrdObj.CelWid)
                ' A node equal to NulVal gets -1 in RefNdx, so the cell pass can tell which
                ' corners exist.
                If GrdObj.ElevationAt(RowCnt, ColCnt) <> GrdObj.NulVal Then
                    _PntLst.Add(New Point3d(ColEas, RowNor, GrdObj.ElevationAt(RowCnt, ColCnt)))
                    RefNdx(RowCnt, ColCnt) = _PntLst.Count - 1
                Else
                    RefNdx(RowCnt, ColCnt) = -1
                End If
            Next ColCnt
        Next RowCnt

        ' CREATE THE TRIANGLES (2 PER CELL)
        ProgressInit(ActEdt, "Building Tin: ", GrdObj.NumRow)
        ' The cell pass stops one row and one column short because each cell also uses the nodes
        ' one row and one column beyond it.
        For RowCnt As UInteger = 0 To GrdObj.NumRow - 2
            For ColCnt As UInteger = 0 To GrdObj.NumCol - 2
                ' GET INDEX NUMBERS OF 4 VERTICES OF GRID CELL

                Dim Ndx1 As Integer = RefNdx(RowCnt + 0, ColCnt + 0)
                ' Ndx1 is the node at this row and column, Ndx2 is one row higher in Y, Ndx3 is
                ' one row and one column higher, and Ndx4 is one column higher in X.
                Dim Ndx2 As Integer = RefNdx(RowCnt + 1, ColCnt + 0)
                Dim Ndx3 As Integer = RefNdx(RowCnt + 1, ColCnt + 1)
                Dim Ndx4 As Integer = RefNdx(RowCnt + 0, ColCnt + 1)

                ' BUILD TRIANGLES FOR GRID CELL, TAKING CARE TO ORDER VERTICES COUNTERCLOCKWISE
                Dim Tri1, Tri2, Tri3, Tri4 As Boolean
                Dim Ndx11 As Boolean = IIf(Ndx1 > -1, True, False)
                Dim Ndx22 As Boolean = IIf(Ndx2 > -1, True, False)
                Dim Ndx33 As Boolean = IIf(Ndx3 > -1, True, False)
                Dim Ndx44 As Boolean = IIf(Ndx4 > -1, True, False)

                Tri1 = False
                Tri2 = False
                Tri3 = False
                Tri4 = False

                ' With all four corners present, the cell is split along the Ndx1 to Ndx3 diagonal
                ' into triangles 1-2-3 and 1-3-4. With one corner null, exactly one of the four
                ' tests passes; for example, a null Ndx3 leaves only Tri3, which is 1-2-4.
                If Ndx11 And Ndx22 And Ndx33 And Ndx44 Then
                    Tri1 = True
                    Tri2 = True

                Else
                    If Ndx11 And Ndx22 And Ndx33 Then Tri1 = True
                    If Ndx11 And Ndx33 And Ndx44 Then Tri2 = True
                    If Ndx11 And Ndx22 And Ndx44 Then Tri3 = True
                    If Ndx22 And Ndx33 And Ndx44 Then Tri4 = True

                End If

                If Tri1 Then
                    Dim NewTri As New TinSupport.TinTriangle
                    NewTri.Id1 = Ndx1
                    NewTri.Id2 = Ndx2
                    NewTri.Id3 = Ndx3
                    _TriLst.Add(NewTri)

                End If

                If Tri2 Then
                    Dim NewTri As New TinSupport.TinTriangle
                    NewTri.Id1 = Ndx1
                    NewTri.Id2 = Ndx3
                    NewTri.Id3 = Ndx4
                    _TriLst.Add(NewTri)

                End If

                If Tri3 Then
                    Dim NewTri As New TinSupport.TinTriangle
                    NewTri.Id1 = Ndx1
                    NewTri.Id2 = Ndx2
                    NewTri.Id3 = Ndx4
                    _TriLst.Add(NewTri)

                End If

                If Tri4 Then
                    Dim NewTri As New TinSupport.TinTriangle
                    NewTri.Id1 = Ndx2
                    NewTri.Id2 = Ndx3
                    NewTri.Id3 = Ndx4
                    _TriLst.Add(NewTri)

                End If

            Next ColCnt

            ' BUMP PROGRESS BAR
            ProgressBump(ActEdt)
        Next RowCnt

        ' TURN OFF PROGRESS BAR
        ProgressStop(ActEdt)

        ' FINISH UP
        _PrjCod = GrdObj.PrjCod
        _DatTim = GrdObj.DatTim

        _ValSur = True

        Exit Sub
    End Sub

    Public Property BuildDate() As Date
        Get
            Return _DatTim

        End Get
        Set(ByVal value As Date)
            _DatTim = value

        End Set
    End Property

    Public Property Description() As String
        Get
            Return CStr(_DesStr)

        End Get
        Set(ByVal value As String)
            _DesStr = value

        End Set
    End Property

    ''' <summary>
    ''' Draws into a block named after the surface, emptying the block first when it already
    ''' exists, so each call replaces what the last one drew. EntCnt counts the border as one, a
    ''' SubDMesh as one, each Face as one, and each contour polyline as one. A reference at the origin is inserted in model
    ''' space only when EntCnt is above zero.
    ''' </summary>
    Public Function DoDrawables() As Integer
        Dim EntCnt As Integer = 0

        ' FIND OR CREATE A BLOCK DEFINITION
        Dim TinBlk As BlockTableRecord = BlockRecByName(ActDbs, _CurNam, OpenMode.ForWrite)

        ' Reusing and emptying an existing block keeps references to it already in the drawing
        ' pointing at the new geometry.
        If TinBlk Is Nothing Then
            TinBlk = BlockAdd(ActDbs, _CurNam).GetObject(OpenMode.ForWrite)
        Else
            EmptyContents(TinBlk, Nothing)
        End If

        TinBlk.Comments = "MapWorks Surface Geometry Block"

        ' SURFACE BOUNDARY
        If MapDefault.SurDrwBnd Then
            Dim LayNam As String = _CurNam & "_BOUNDS"
            Dim LayIdn As ObjectId = LayerAdd(ActDbs, LayNam, 1)

            ' The border is drawn from the extents' corner ticks, not from the triangle hull.
            For Each SegEnt As Segment In _ExtBox.CornerTics
                Dim LinIdn As ObjectId = SupExtBlockRec.AddLine(TinBlk, SegEnt.BegPnt, SegEnt.EndPnt)
                CType(LinIdn.GetObject(OpenMode.ForWrite), Line).LayerId = LayIdn
            Next SegEnt

            ' ADD TO ENTITY COUNT
            EntCnt = EntCnt + 1
        End If

        ' TRIANGLES
        If MapDefault.SurDrwTin Then
            Dim LayNam As String = _CurNam & "_TRIANGLES"
            Dim LayIdn As ObjectId = LayerAdd(ActDbs, LayNam, 9)

            ' Up to SurDrwMax triangles go into one SubDMesh that uses _PntLst as its vertex
            ' array. Above that limit, each triangle becomes its own Face.
            If _TriLst.Count <= MapDefault.SurDrwMax Then
                ' SUBDMESH
                Dim FacLst As New Int32Collection
                For Each TinTri As TinSupport.TinTriangle In _TriLst
                    ' Each face in the collection is written as a vertex count followed by that
                    ' many vertex indices, so a triangle over points 4, 7 and 9 adds 3, 4, 7, 9.
                    FacLst.Add(3)

                    FacLst.Add(TinTri.Id1)
                    FacLst.Add(TinTri.Id2)
                    FacLst.Add(TinTri.Id3)
                Next TinTri

                Using NewMsh As New SubDMesh
                    NewMsh.SetDatabaseDefaults()
                    NewMsh.SetSubDMesh(_PntLst.ToCollection, FacLst, 0)

                    NewMsh.LayerId = LayIdn
                    TinBlk.AppendEntity(NewMsh)
                    ActTrn.AddNewlyCreatedDBObject(NewMsh, True)
                End Using
                ' ADD TO ENTITY COUNT
                EntCnt = EntCnt + 1

            Else
                Dim NewFce As Face
                For Each TinTri As TinSupport.TinTriangle In _TriLst
                    Dim Pt1 As Point3d = _PntLst(TinTri.Id1)
                    Dim Pt2 As Point3d = _PntLst(TinTri.Id2)
                    Dim Pt3 As Point3d = _PntLst(TinTri.Id3)
                    NewFce = New Face
                    NewFce.SetDatabaseDefaults()

                    NewFce.SetVertexAt(0, _PntLst(TinTri.Id1))
                    NewFce.SetVertexAt(1, _PntLst(TinTri.Id2))
                    NewFce.SetVertexAt(2, _PntLst(TinTri.Id3))
                    ' Setting the fourth vertex equal to the first makes the four-cornered Face a
                    ' triangle.
                    NewFce.SetVertexAt(3, _PntLst(TinTri.Id1))

                    NewFce.LayerId = LayIdn
                    TinBlk.AppendEntity(NewFce)
                    ActTrn.AddNewlyCreatedDBObject(NewFce, True)

                    ' ADD TO ENTITY COUNT
                    EntCnt = EntCnt + 1

                Next TinTri
            End If

        End If

        ' CONTOURS
        If MapDefault.SurDrwCon Then
            ' BUILD WITHIN FULL EXTENTS OF SURFACE
            Dim ConVal As Single = MapDefault.SurDrwInt
            ' Every multiple of five intervals is a major contour.
            Dim ConMaj As Single = ConVal * 5.0
            Dim ConInt As New List(Of Double)
            ' The contour range spans the Z range of _ExtBox, rounded by the interval with
            ' opposite signs at the low and high ends. Every interval step between the two ends
            ' becomes an elevation passed to Contours.
            Dim ConLow As Double = SupGenDouble.RoundBy(_ExtBox.MinPoint.Z, -ConVal)
            Dim ConTop As Double = SupGenDouble.RoundBy(_ExtBox.MaxPoint.Z, +ConVal)
            For ConElv As Double = ConLow To ConTop Step ConVal
                ConInt.Add(ConElv)
            Next ConElv

            ' CONTOUR LAYERS
            Dim MajLay As ObjectId = LayerAdd(ActDbs, _CurNam & "_CONTMAJ", 5)
            Dim MinLay As ObjectId = LayerAdd(ActDbs, _CurNam & "_CONTMIN", 8)

            ' GET ALL CONTOUR SEGMENTS FOR ELEVATION
            Dim ConAll As List(Of List(Of Point3d)) = Contours(ConInt, Nothing)

            ' BUILD POLYLINES FOR THE CONTOURS
            For Each ConPts As List(Of Point3d) In ConAll
                ' DETERMINE IF THIS IS A MAJOR / MINOR CONTOUR
                Dim ConElv As Double = Math.Round(ConPts(0).Z, 3)
                ' A contour is major when its elevation is a whole multiple of ConMaj. With an
                ' interval of 0.5, ConMaj is 2.5: 102.5 Mod 2.5 is 0, so that line is major, while
                ' 103 Mod 2.5 is 0.5, so it is minor. Rounding Z to three places and comparing
                ' within 0.0001 absorbs floating error.
                Dim MinMaj As Double = ConElv Mod ConMaj

                Dim CotLay As ObjectId = IIf(Math.Abs(MinMaj) < 0.0001, MajLay, MinLay)

                Using ConTur As New Polyline
                    ConTur.SetDatabaseDefaults()

                    ' Layer and colour both follow the same major or minor test.
                    ConTur.LayerId = IIf(Math.Abs(MinMaj) < 0.0001, MajLay, MinLay)
                    ConTur.ColorIndex = IIf(Math.Abs(MinMaj) < 0.0001, MapDefault.SurColMaj, MapDefault.SurColMin)

                    ConTur.Elevation = ConElv
                    ConTur.Plinegen = True

                    For Each ConPt As Point3d In ConPts
                        ' Vertices are added in the order Contours joined them. The shared Z lives
                        ' in Elevation, so only XY is passed.
                        ConTur.AddVertexAt(ConTur.NumberOfVertices, ConPt.To2D, 0.0, 0.0, 0.0)
                    Next ConPt

                    TinBlk.AppendEntity(ConTur)
                    ActTrn.AddNewlyCreatedDBObject(ConTur, True)

                    ' ADD TO ENTITY COUNT
                    EntCnt = EntCnt + 1
                End Using
            Next ConPts
        End If

        ' INSERT THE BLOCK NAMED AND MADE IF ANYTHING WAS ADDED
        If EntCnt > 0 Then
            Dim ModSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim BlkRef As New BlockReference(Point3d.Origin, TinBlk.ObjectId)
            BlkRef.SetDatabaseDefaults()

            ModSpc.AppendEntity(BlkRef)
            ActTrn.AddNewlyCreatedDBObject(BlkRef, True)
        End If

        ' SEND BACK NUMBER OF ENTITIES DRAWN
        Return EntCnt

    End Function

    ''' <summary>
    ''' Returns the interpolated Z from the first triangle, in list order, that encloses ChkPnt. It
    ''' returns -32767.0 when the point is outside _ExtBox or inside no triangle, so callers must
    ''' test for that value. The extents test skips the triangle scan for points off the surface's
    ''' box.
    ''' </summary>
    Public Function ElevationAt(ByVal ChkPnt As Point3d) As Double
        ' LOOP THROUGH EACH TRIANGLE AND TEST IF POINT IS IN
        Dim RetVal As Double = -32767.0
        If _ExtBox.Encloses(ChkPnt, True) Then
            For Each TinTri As TinSupport.TinTriangle In _TriLst
                Dim TriInf As New Triangle(_PntLst(TinTri.Id1), _PntLst(TinTri.Id2), _PntLst(TinTri.Id3), 0)
                If TriInf.Encloses(ChkPnt) Then
                    RetVal = TriInf.ElevationAt(ChkPnt)
                    Exit For
                End If
            Next TinTri
        End If

        Return RetVal
    End Function

    Public ReadOnly Property Extents() As Extents3d
        Get
            Return _ExtBox

        End Get

    End Property

    ''' <summary>
    ''' Scans the triangles in list order and returns the first whose outline encloses (x, y), built
    ''' together with its three point indices. It returns Nothing when no triangle encloses the
    ''' point. Unlike ElevationAt, there is no extents test first.
    ''' </summary>
    Public Function FindTriangleAtXY(ByVal x As Double, ByVal y As Double) As Triangle

        'VARIABLE DECLARATIONS
        Dim ChkPnt As New Point3d(x, y, 0)
        Dim RetTri As Triangle = Nothing

        'LOOP POINTS TO CREATE LINES
        For Each CurTri As TinSupport.TinTriangle In _TriLst
            Dim Vrt1 As Point3d = _PntLst(CurTri.Id1)
            Dim Vrt2 As Point3d = _PntLst(CurTri.Id2)
            Dim Vrt3 As Point3d = _PntLst(CurTri.Id3)

            'EXTERIOR BOUNDARY
            Dim TstTri As New Triangle(Vrt1, Vrt2, Vrt3, CurTri.Id1, CurTri.Id2, CurTri.Id3)
            If TstTri.Encloses(ChkPnt) Then
                RetTri = TstTri
                Exit For
            End If
        Next CurTri

        'RETURN VALUE
        Return RetTri

    End Function

    ''' <summary>
    ''' Joins every edge used by only one triangle into rings and returns the first ring that
    ''' JoinVectors produces. Edges are built here only when _EdgLst is empty, so SetEdges must run
    ''' after the triangles change for the border to match them.
    ''' </summary>
    Public Function GetBorder() As List(Of Point3d)
        ' NEED TO BUILD EDGES FIRST
        Dim RetPts As New List(Of Point3d)
        If _EdgLst.Count = 0 Then
            SetEdges()
        End If

        ' EACH EDGE WITH JUST ONE TRIANGLE IS A BORDER
        Dim ExtSeg As New List(Of Segment)
        For SegCnt As Integer = 0 To _EdgLst.Count - 1
            ' Int is False for an edge found in a single triangle, which places it on the outline
            ' or on the rim of a hole.
            If _EdgLst(SegCnt).Int = False Then
                Dim BegPnt As Point3d = _PntLst(_EdgLst(SegCnt).Id1)
                Dim EndPnt As Point3d = _PntLst(_EdgLst(SegCnt).Id2)
                ExtSeg.Add(New Segment(BegPnt, EndPnt, 0.0))
            End If
        Next SegCnt

        ' JOIN THE SEGMENTS INTO UNIQUE RINGS
        Dim NewRin As List(Of List(Of Point3d)) = SegmentList.JoinVectors(ExtSeg)

        ' RETURN THE OUTER BOUNDARY
        Return NewRin(0)

    End Function

    ''' <summary>
    ''' Returns the cached list itself, building it from the current triangles only when the cache
    ''' is empty. Callers that change the returned list change the surface's edge cache.
    ''' </summary>
    Public Function GetEdges() As List(Of TinSupport.TinEdge)
        ' SET EDGES
        If _EdgLst.Count = 0 Then
            SetEdges()
        End If

        ' RETURN LIST
        Return _EdgLst

    End Function

    ''' <summary>
    ''' Returns a new Face per triangle, not added to any database. The fourth corner repeats the
    ''' first, and the four True arguments make every edge visible.
    ''' </summary>
    Public Function GetFaces() As List(Of Face)
        Dim RetVal As New List(Of Face)

        ' EACH TRIANGLE IS A FACE
        For Each TriEnt As TinSupport.TinTriangle In _TriLst
            Dim VrtOne As Point3d = _PntLst(TriEnt.Id1)
            Dim VrtTwo As Point3d = _PntLst(TriEnt.Id2)
            Dim VrtThr As Point3d = _PntLst(TriEnt.Id3)
            Dim NewFac As Face
            Dim VrtOnr As Point3d = VrtOne
            NewFac = New Face(VrtOne, VrtTwo, VrtThr, VrtOnr, True, True, True, True)
            RetVal.Add(NewFac)
        Next TriEnt

        Return RetVal
    End Function

    ''' <summary>
    ''' Fills a fresh header through SetHeader, so its counts come from the live lists.
    ''' </summary>
    Public Function GetHeader() As TinSupport.OldHeader
        Dim RetVal As New TinSupport.OldHeader
        SetHeader(RetVal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns a map from point index to point for every point inside BoxExt. It pairs with
    ''' PutIndexed: a caller edits the values and writes them back under the same keys.
    ''' </summary>
    Public Function GetIndexed(ByVal BoxExt As Teigha.DatabaseServices.Extents3d) As Dictionary(Of Integer, Point3d)
        Dim RetDic As New Dictionary(Of Integer, Point3d)
        For PntCnt As Integer = 0 To _PntLst.Count - 1
            If BoxExt.Encloses(_PntLst(PntCnt), True) Then
                RetDic.Add(PntCnt, _PntLst(PntCnt))
            End If
        Next PntCnt

        Return RetDic
    End Function

    ''' <summary>
    ''' Each triangle contributes its three sides, and a side already present is skipped, so an edge
    ''' shared by two triangles appears once. Each check scans the whole list, so the cost grows
    ''' with the square of the edge count.
    ''' </summary>
    Public Function GetLines() As List(Of Line)
        Dim RetVal As New List(Of Line)

        ' THREE LINES FOR EACH TRIANGLE MAKE A SEGLST
        Dim LinLst As New List(Of Segment)
        For Each TriEnt As TinSupport.TinTriangle In _TriLst
            Dim P1 As Point3d = _PntLst(TriEnt.Id1)
            Dim P2 As Point3d = _PntLst(TriEnt.Id2)
            Dim P3 As Point3d = _PntLst(TriEnt.Id3)

            If Not SegmentList.Contains(LinLst, P1, P2) Then LinLst.Add(New Segment(P1, P2, 0.0))
            If Not SegmentList.Contains(LinLst, P2, P3) Then LinLst.Add(New Segment(P2, P3, 0.0))
            If Not SegmentList.Contains(LinLst, P3, P1) Then LinLst.Add(New Segment(P3, P1, 0.0))
        Next TriEnt

        ' TURN SEGMENT LIST INTO LINES
        For Each LinEnt As Segment In LinLst
            RetVal.Add(New Line(LinEnt.BegPnt, LinEnt.EndPnt))
        Next LinEnt

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the points inside BoxExt without their indices, so the results cannot be written
    ''' back with PutIndexed.
    ''' </summary>
    Public Function GetPoints(ByVal BoxExt As Teigha.DatabaseServices.Extents3d) As List(Of Point3d)
        ' RETURN ALL POINTS WITHIN SPECIFIED EXTENT
        Dim RetPts As New List(Of Point3d)
        For Each TinPnt As Point3d In _PntLst
            If BoxExt.Encloses(TinPnt, True) Then
                RetPts.Add(TinPnt)
            End If
        Next TinPnt

        Return RetPts
    End Function

    ''' <summary>
    ''' Returns _TriLst itself, so changes made through the result alter the surface directly.
    ''' </summary>
    Public Function GetTriangleIds() As List(Of TinSupport.TinTriangle)
        Return _TriLst
    End Function

    ''' <summary>
    ''' Builds a Triangle from each index triple without point ids; GetTrianglesIndexed keeps the
    ''' ids.
    ''' </summary>
    Public Function GetTrianglesBasic() As List(Of Triangle)
        Dim RetLst As New List(Of Triangle)
        For Each TriInf As TinSupport.TinTriangle In _TriLst
            RetLst.Add(New Triangle(_PntLst(TriInf.Id1), _PntLst(TriInf.Id2), _PntLst(TriInf.Id3), 0))
        Next TriInf

        Return RetLst
    End Function

    Public Function GetTrianglesIndexed() As List(Of Triangle)
        Dim RetLst As New List(Of Triangle)
        For Each TriInf As TinSupport.TinTriangle In _TriLst
            Dim Pt1 As Point3d = _PntLst(TriInf.Id1)
            Dim Pt2 As Point3d = _PntLst(TriInf.Id2)
            Dim Pt3 As Point3d = _PntLst(TriInf.Id3)
            Dim Triang As New Triangle(Pt1, Pt2, Pt3, TriInf.Id1, TriInf.Id2, TriInf.Id3)
            RetLst.Add(Triang)
        Next TriInf

        Return RetLst
    End Function

    ''' <summary>
    ''' Set only by LoadTin for embedded surfaces; it stays empty otherwise.
    ''' </summary>
    Public ReadOnly Property ID() As String
        Get
            Return _CurKey

        End Get
    End Property

    ''' <summary>
    ''' Returns the hit from the first triangle, in list order, whose intersection lies ahead of
    ''' PriPnt on the ray toward SecPnt (in any direction, due north or south too). This is not
    ''' necessarily the nearest hit. Point3d.Origin is returned when no triangle qualifies.
    ''' </summary>
    Public Function Intersection(ByVal PriPnt As Point3d, ByVal SecPnt As Point3d) As Point3d
        ' TEST EVERY TRIANGLE, FINDS THE FIRST INTERSECTION IN THE GIVEN DIRECTION
        Dim RetPnt As Point3d = Point3d.Origin
        Dim TmpPnt As Point3d
        For Each TriInf As TinSupport.TinTriangle In _TriLst
            ' A RayPlaneIntersect result of 1 counts as a hit, and a non-negative dot product
            ' keeps only hits not behind PriPnt. Example: from PriPnt (0,0,100) toward SecPnt
            ' (0,0,0), a hit at Z 50 gives (0,0,-50)·(0,0,-100) = 5000 and is taken. A hit at Z
            ' 150 gives -5000 and is skipped.
            If RayPlaneIntersect(PriPnt, SecPnt, _PntLst(TriInf.Id1), _PntLst(TriInf.Id2), _PntLst(TriInf.Id3), TmpPnt) = 1 AndAlso (TmpPnt - PriPnt).DotProduct(SecPnt - PriPnt) >= 0 Then
                RetPnt = TmpPnt
                Exit For
            End If
        Next TriInf

        Return RetPnt
    End Function

    ''' <summary>
    ''' The setter lets callers mark the surface valid or invalid directly, bypassing the builders
    ''' and loaders.
    ''' </summary>
    Public Property IsValid() As Boolean
        Get
            Return _ValSur

        End Get
        Set(ByVal value As Boolean)
            _ValSur = value

        End Set
    End Property

    Public Property LinkFile() As String
        Get
            Return _LnkFil

        End Get
        Set(ByVal Value As String)
            _LnkFil = Value

        End Set
    End Property

    ''' <summary>
    ''' Reads an external TIN file and replaces the points and triangles, plus the edges when the
    ''' file supplies them, and takes the surface name from the file name. FileLen raises an
    ''' exception for a missing file, so existence is checked before the call, as LoadTin does with
    ''' File.Exists. _PntCnt and _TriCnt are not set here.
    ''' </summary>
    Public Function LoadFile(ByVal FilNam As String) As Boolean
        ' RETURN VALUE
        Dim ValFlg As Boolean = False

        ' Any size: an MST02 file of a small TIN is under 200 bytes; ReadTinFile judges the content.
        If FileLen(FilNam) > 0 Then
            Dim TmpHdr As New TinSupport.OldHeader
            Dim TinEdg As TinSupport.TinEdge() = Nothing
            Dim TinTri As TinSupport.TinTriangle() = Nothing
            Dim TinPnt As Point3d() = Nothing

            If ComSurFileIO.ReadTinFile(FilNam, TmpHdr, TinEdg, TinTri, TinPnt, False) Then
                ' The private GetHeader copies the description, project code and date, and grows
                ' _ExtBox to include the header's corners. The box is extended rather than
                ' replaced, so it also keeps whatever it held before.
                GetHeader(TmpHdr)
                ' COPY POINTS
                _PntLst = New List(Of Point3d)(TinPnt)

                ' COPY EDGES
                If TinEdg IsNot Nothing Then
                    ' When the file holds no edges, _EdgLst keeps its previous content.
                    _EdgLst = New List(Of TinSupport.TinEdge)(TinEdg)
                End If

                ' COPY TRIANGLES
                _TriLst = New List(Of TinSupport.TinTriangle)(TinTri)

                ' SET FILE OBJECT NAME
                _CurNam = Path.GetFileNameWithoutExtension(FilNam)

                ' SET THE VALID FLAG
                _ValSur = True

                ' FLAG AS GOOD LOAD
                ValFlg = True

            End If
        End If

        Return ValFlg

    End Function

    ''' <summary>
    ''' Loads a surface stored in the drawing under KeyNam, choosing the method by the key's last
    ''' three characters. EMB reads geometry embedded in an xrecord, and LNK reads a file path and
    ''' loads that file. With HdrOnl, an embedded record yields only header fields, counts and
    ''' extents, and leaves points, triangles and the valid flag untouched. Returns False for an
    ''' invalid key, a missing sub-dictionary, a key not ending in EMB or LNK, or a linked file that
    ''' does not exist.
    ''' </summary>
    Public Function LoadTin(ByVal KeyNam As String, Optional ByVal HdrOnl As Boolean = False) As Boolean
        Dim RetVal As Boolean = False

        If KeyNam.IsValid Then
            ' GET DICTIONARY OBJECTS
            Dim NodDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)

            ' CHECK IF WE HAVE MWSHORTCUTS DICTIONARY
            If NodDic.Contains("MapWorks") Then
                ' GET MWSC DICTIONARY
                Dim SubDic As DBDictionary = NodDic.GetAt("MapWorks").GetObject(OpenMode.ForRead)

                ' SELECT THE TYPE OF DATA
                Dim DatTyp As String = Right(KeyNam, 3)

                ' EMBEDDED GEOM IN DRAWING
                If DatTyp = "EMB" Then
                    ' READ ALL OF THE GEOMETRY DATA
                    ' SET HEADER INFO
                    Dim BldDay As Date = Now
                    If _ShoPmt Then
                        EchoString(ActEdt, "DS> Reading TIN from Drawing ... ", False)
                    End If

                    Using SurXrc As Xrecord = SubDic.GetAt(KeyNam).GetObject(OpenMode.ForRead)
                        ' The record is read by position in the order SaveTin writes it. Index 0
                        ' is the header tag and is skipped; then come 1 the save time, 2 the
                        ' description, 3 the project code, 4 the build date, 5 to 10 the extents,
                        ' 11 the triangle tag and 12 the triangle count. Changing the order here
                        ' or in SaveTin breaks the other.
                        Dim DatFld As Array = SurXrc.Data.AsArray
                        Dim DatAvl As Long = 0

                        ' HEADER
                        DatAvl = DatAvl + 1

                        ' The save time is read into _DatTim and then overwritten by the build
                        ' date at index 4, so the surface keeps its build date.
                        _DatTim = DatFld(DatAvl).Value.ToString.ToDate
                        DatAvl = DatAvl + 1
                        _DesStr = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        _PrjCod = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        _DatTim = DatFld(DatAvl).Value.ToString.ToDate

                        ' READ THE EXTENTS
                        Dim ExtMndX As Double
                        Dim ExtMndY As Double
                        Dim ExtMndZ As Double
                        Dim ExtMxdX As Double
                        Dim ExtMxdY As Double
                        Dim ExtMxdZ As Double

                        DatAvl = DatAvl + 1
                        ExtMndX = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ExtMndY = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ExtMndZ = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ExtMxdX = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ExtMxdY = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ExtMxdZ = DatFld(DatAvl).Value

                        ' TRIANGLE INFORMATION
                        DatAvl = DatAvl + 1
                        Dim TriVrs As String = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        ' The count drives both paths below. The header-only path skips _TriCnt
                        ' times 3 slots, so the cursor reaches the point section at the same
                        ' place.
                        _TriCnt = DatFld(DatAvl).Value

                        ' ONLY PULL TRIANGLE DATA IF REQUESTED
                        If Not HdrOnl Then
                            ' READ EACH TRIANGLE
                            _TriLst = New List(Of TinSupport.TinTriangle)(_TriCnt)

                            Dim NewTri As New TinSupport.TinTriangle
                            ' DatAvl stays on the last value read, and each triangle reads the
                            ' three slots after it. With two triangles, the ids sit at 13 to 18
                            ' and DatAvl ends at 18, which puts the point tag at 19 and the point
                            ' count at 20.
                            For TriCnt As Integer = 0 To _TriCnt - 1
                                NewTri.Id1 = DatFld(DatAvl + 1).Value
                                NewTri.Id2 = DatFld(DatAvl + 2).Value
                                NewTri.Id3 = DatFld(DatAvl + 3).Value

                                _TriLst.Add(NewTri)

                                ' BUMP THE COUNTER
                                DatAvl = DatAvl + 3
                            Next TriCnt

                        Else
                            ' BUMP THE COUNTER
                            DatAvl = DatAvl + (_TriCnt * 3)
                        End If

                        ' POINT INFORMATION
                        DatAvl = DatAvl + 1
                        Dim PntVrs As String = DatFld(DatAvl).Value

                        DatAvl = DatAvl + 1
                        _PntCnt = DatFld(DatAvl).Value

                        ' ONLY PULL POINT DATA IF REQUESTED
                        If Not HdrOnl Then
                            ' READ EACH POINT
                            _PntLst = New List(Of Point3d)(_PntCnt)
                            ' Points are read the same way, three slots each, as X, Y then Z.
                            For PntCnt As Integer = 0 To _PntCnt - 1
                                Dim PntXee As Double = DatFld(DatAvl + 1).Value
                                Dim PntYen As Double = DatFld(DatAvl + 2).Value
                                Dim PntZee As Double = DatFld(DatAvl + 3).Value

                                _PntLst.Add(New Point3d(PntXee, PntYen, PntZee))

                                ' BUMP THE COUNTER
                                DatAvl = DatAvl + 3
                            Next PntCnt

                            ' RE-CALCULATE EXTENTS IF DEFAULTED
                            If SupGenDouble.FuzzEqual(SupGenDouble.Subtract(ExtMxdX, ExtMndX), 0.0, 0.00000001) Or
                                    SupGenDouble.FuzzEqual(SupGenDouble.Subtract(ExtMxdY, ExtMndY), 0.0, 0.00000001) Or
                                    SupGenDouble.FuzzEqual(SupGenDouble.Subtract(ExtMxdZ, ExtMndZ), 0.0, 0.00000001) Then

                                ' When any axis of the stored extents spans less than 1e-8, the
                                ' box is rebuilt from the points just read, so a record saved with
                                ' flat extents still gets usable ones.
                                Dim ExtBox As New Extents3d
                                For Each TinPnt As Point3d In _PntLst
                                    ExtBox.AddPoint(TinPnt)
                                Next TinPnt

                                ExtMndX = ExtBox.MinPoint.X
                                ExtMndY = ExtBox.MinPoint.Y
                                ExtMndZ = ExtBox.MinPoint.Z

                                ExtMxdX = ExtBox.MaxPoint.X
                                ExtMxdY = ExtBox.MaxPoint.Y
                                ExtMxdZ = ExtBox.MaxPoint.Z
                            End If

                        Else
                            ' BUMP THE COUNTER
                            DatAvl = DatAvl + (_PntCnt * 3)
                        End If

                        ' SET EXTENTS
                        Dim MinPnt As New Point3d(ExtMndX, ExtMndY, ExtMndZ)
                        Dim MaxPnt As New Point3d(ExtMxdX, ExtMxdY, ExtMxdZ)
                        _ExtBox = New Extents3d(MinPnt, MaxPnt)

                        ' SET OBJECT NAME
                        _CurNam = KeyNam.Extract("[", "]")

                        ' SET OBJECT KEY
                        _CurKey = KeyNam

                        ' SET LINK FILE NAME
                        _LnkFil = ""

                        ' SET VALID FLAG
                        If Not HdrOnl Then _ValSur = True

                    End Using

                    ' SET FLAG
                    Dim TotTim As String = Now.Subtract(BldDay).TotalSeconds.ToString("0.000")
                    If _ShoPmt Then
                        EchoString(ActEdt, "DS> Reading TIN from Drawing ... " & TotTim & " Seconds.", True)
                    End If
                    RetVal = True

                ElseIf DatTyp = "LNK" Then
                    ' READ LINK FILE NAME
                    Dim LnkFil As String = ""
                    ' The path is the second value of the record, after the tag SaveLink writes
                    ' first. A relative path is resolved against the drawing's full path before
                    ' the existence test. The file's write time placed in _DatTim is replaced by
                    ' the header date when LoadFile succeeds. RetVal reports only that the file
                    ' exists.
                    Using SurXrc As Xrecord = SubDic.GetAt(KeyNam).GetObject(OpenMode.ForRead)
                        Dim LnkDat As ResultBuffer = SurXrc.Data
                        LnkFil = LnkDat.AsArray(1).Value.ToString
                        LnkDat.Dispose()
                    End Using

                    ' EXPAND RELATIVE PATH
                    If IsRelativeName(LnkFil) Then LnkFil = GetRelativeRev(DwgFull(ActEdt), LnkFil)

                    ' TEST IF FILE EXISTS
                    If File.Exists(LnkFil) Then
                        ' SET THE DATE
                        _DatTim = Directory.GetLastWriteTime(LnkFil)

                        ' LOAD THE FILE
                        LoadFile(LnkFil)

                        ' SET DB OBJECT NAME
                        _LnkFil = LnkFil

                        ' SET FLAG
                        RetVal = True

                    End If
                End If
            End If
        End If
        Return RetVal

    End Function

    Public Property Name() As String
        Get
            Return _CurNam

        End Get
        Set(ByVal value As String)
            _CurNam = value

        End Set
    End Property

    ''' <summary>
    ''' Starts an empty, invalid surface with progress and prompt messages on. The lists are created
    ''' empty, so every method can count or scan them without null checks.
    ''' </summary>
    Public Sub New()
        ' INITIALIZE VARIABLES
        _CurNam = ""
        _CurKey = ""

        _DesStr = ""
        _PrjCod = ""

        _DatTim = Now
        _StoTim = Now

        _ExtBox = New Extents3d
        _EdgLst = New List(Of TinSupport.TinEdge)
        _TriLst = New List(Of TinSupport.TinTriangle)
        _PntLst = New List(Of Point3d)

        _RevNum = 0
        _LnkFil = ""

        _UsePrg = True
        _ValSur = False
        _ShoPmt = True

    End Sub

    ''' <summary>
    ''' Uses the same defaults as the parameterless constructor, then performs a full load of
    ''' SurKey. The load result is not returned, so callers check IsValid afterwards.
    ''' </summary>
    Public Sub New(ByVal SurKey As String)
        ' INITIALIZE VARIABLES
        _CurNam = ""
        _CurKey = ""

        _DesStr = ""
        _PrjCod = ""

        _DatTim = Now
        _StoTim = Now

        _ExtBox = New Extents3d
        _EdgLst = New List(Of TinSupport.TinEdge)
        _TriLst = New List(Of TinSupport.TinTriangle)
        _PntLst = New List(Of Point3d)

        _RevNum = 0
        _LnkFil = ""

        _UsePrg = True
        _ValSur = False
        _ShoPmt = True

        ' CALL SUB THAT ACTUALLY CONVERTS DATA
        LoadTin(SurKey, False)

    End Sub

    ''' <summary>
    ''' The getter and setter share the list itself rather than copying it. Setting it does not
    ''' recompute _ExtBox, unlike SetPoints.
    ''' </summary>
    Public Property Points() As List(Of Point3d)
        Get
            Return _PntLst
        End Get
        Set(ByVal value As List(Of Point3d))
            _PntLst = value

        End Set
    End Property

    Public Property PrjCod() As String
        Get
            Return _PrjCod

        End Get
        Set(ByVal Value As String)
            _PrjCod = Value

        End Set
    End Property

    ''' <summary>
    ''' Writes each value to its key's position in _PntLst; the keys must be valid indices, such as
    ''' those from GetIndexed. Triangles, edges and _ExtBox are left as they were.
    ''' </summary>
    Public Sub PutIndexed(ByVal ModDic As Dictionary(Of Integer, Point3d))
        For Each ModEnt As KeyValuePair(Of Integer, Point3d) In ModDic
            _PntLst(ModEnt.Key) = ModEnt.Value
        Next ModEnt

        Exit Sub
    End Sub

    Public Property ShowProgress() As Boolean
        Get
            Return _UsePrg

        End Get
        Set(ByVal value As Boolean)
            _UsePrg = value

        End Set
    End Property

    ''' <summary>
    ''' Writes the surface to an external file through ComSurFileIO, but only when it is valid.
    ''' Edges are built first if the cache is empty, so the file carries an edge list. OutOpt is
    ''' passed through unchanged. Returns False for an invalid surface, otherwise the writer's own
    ''' result.
    ''' </summary>
    Public Function SaveFile(ByVal FilNam As String, Optional ByVal OutOpt As Integer = 0) As Boolean
        ' CHECK TO SEE IF TIN IS VALID
        Dim RetVal As Boolean = False
        If _ValSur Then
            ' MAKE SURE EDGES ARE BUILT
            If _EdgLst.Count = 0 Then
                SetEdges()
            End If

            ' SET THE HEADER
            Dim TinHdr As New TinSupport.OldHeader
            SetHeader(TinHdr)

            ' CONVERT LISTS TO ARRAYS
            Dim TriLst As TinSupport.TinTriangle() = _TriLst.ToArray
            Dim EdgLst As TinSupport.TinEdge() = _EdgLst.ToArray
            Dim PntLst As Point3d() = _PntLst.ToArray

            ' SETUP HEADER COUNTERS
            TinHdr.NumPts = PntLst.Length
            ' The header counts are set again from the arrays actually written, which hold the
            ' same numbers SetHeader took from the lists.
            TinHdr.NumTri = TriLst.Length
            TinHdr.NumEdg = EdgLst.Length

            ' WRITE DATA
            RetVal = ComSurFileIO.WriteTinFile(FilNam, OutOpt, TinHdr, EdgLst, TriLst, PntLst, Nothing)
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Stores FilNam in the drawing under a key built from its file name: a file named Site.tin
    ''' gives TIN[Site]LNK. The record holds a tag followed by the path, matching the position
    ''' LoadTin reads. It returns True without checking the write.
    ''' </summary>
    Public Function SaveLink(ByVal FilNam As String) As Boolean
        ' BUILD DATA BUFFER
        Dim NewDat As New ResultBuffer
        NewDat.Add(New TypedValue(1000, "TINLNK1"))
        NewDat.Add(New TypedValue(1000, FilNam))

        ' BUILD KEY NAME
        Dim TinNam As String = Path.GetFileNameWithoutExtension(FilNam)
        Dim ObjKey As String = "TIN[" & TinNam & "]LNK"

        ' WRITE/OVER DATA TO RECORD
        XRecordSet(ActDbs, "MapWorks", ObjKey, NewDat)
        NewDat.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' Embeds the whole surface in the drawing as one xrecord keyed TIN[name]EMB, after optionally
    ''' renaming the surface. Nothing is written unless the surface is valid and has a name. The
    ''' value order is the layout LoadTin reads by position, so both must change together.
    ''' </summary>
    Public Function SaveTin(Optional SurNam As String = "") As Boolean
        ' FUNCTION VARIABLE
        Dim RetVal As Boolean = False

        ' SET NAME IF PASSED
        If SurNam.IsValid Then
            _CurNam = SurNam
        End If

        ' SAVE ONLY IF VALID
        If _ValSur And _CurNam.IsValid Then
            Dim BegTim As Date = Now

            EchoString(ActEdt, "DS> Saving TIN in Drawing ... ", False)
            DoEvents()

            ' 10000 is only the starting capacity; the list grows as needed.
            Dim DcoLst As New List(Of TypedValue)(10000)

            ' GENERAL HEADER INFO
            DcoLst.Add(New TypedValue(1000, "TINHDR1"))
            ' Group code 1000 holds strings, 1040 reals and 1071 32-bit integers. Dates are
            ' written as yyyyMMddHHmmss text, which LoadTin turns back into dates with ToDate.
            DcoLst.Add(New TypedValue(1000, Now.ToString("yyyyMMddHHmmss")))
            DcoLst.Add(New TypedValue(1000, _DesStr.Trim))
            DcoLst.Add(New TypedValue(1000, _PrjCod))
            DcoLst.Add(New TypedValue(1000, _DatTim.ToString("yyyyMMddHHmmss")))

            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.X))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.Y))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.Z))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.X))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.Y))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.Z))

            ' TRIANGLE INFO
            DcoLst.Add(New TypedValue(1000, "TINTRI1"))
            ' Each section is a tag, then a count, then three values per item, which lets LoadTin
            ' read or skip the section by count.
            DcoLst.Add(New TypedValue(1071, _TriLst.Count))
            For Each SurTri As TinSupport.TinTriangle In _TriLst
                DcoLst.Add(New TypedValue(1071, SurTri.Id1))
                DcoLst.Add(New TypedValue(1071, SurTri.Id2))
                DcoLst.Add(New TypedValue(1071, SurTri.Id3))
            Next SurTri

            ' POINT INFO
            DcoLst.Add(New TypedValue(1000, "TINPTS1"))
            DcoLst.Add(New TypedValue(1071, _PntLst.Count))
            For Each SurPnt As Point3d In _PntLst
                DcoLst.Add(New TypedValue(1040, SurPnt.X))
                DcoLst.Add(New TypedValue(1040, SurPnt.Y))
                DcoLst.Add(New TypedValue(1040, SurPnt.Z))
            Next SurPnt

            ' BUILD DICTIONARY NAME
            Dim ObjKey As String = "TIN[" & _CurNam & "]EMB"

            ' SET XRECORD
            Using SurDat As New ResultBuffer(DcoLst.ToArray)
                XRecordSet(ActDbs, "MapWorks", ObjKey, SurDat)
            End Using
            Dim TotTim As String = Now.Subtract(BegTim).TotalSeconds.ToString("0.000")

            EchoString(ActEdt, "DS> Saving TIN in Drawing ... " & TotTim & " Seconds.", True)

            ' SET RETURN VALUE
            RetVal = True
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Derives the distinct edges from _TriLst. Each side is stored with its smaller index first,
    ''' so the same side from two triangles becomes identical. Sorting with EdgeComp makes
    ''' duplicates adjacent, and each run collapses to one entry that is interior when the run is
    ''' longer than one. Example: triangles (0,1,2) and (2,1,3) give 0-1, 0-2, 1-2, 1-2, 1-3, 2-3.
    ''' The result is 0-1, 0-2, 1-3 and 2-3 on the border and 1-2 interior.
    ''' </summary>
    Public Sub SetEdges()

        ' HOLDER FOR CURRENT EDGE
        Dim NewEdg As New TinSupport.TinEdge
        NewEdg.Int = True

        ' GO THROUGH TRIANGLES AND BUILD EDGES
        Dim EdgLst As New List(Of TinSupport.TinEdge)
        Dim Ndx1, Ndx2, Ndx3 As Integer
        Dim EswNdx, EesNdx, NesNdx As Integer
        For Each PrjTri As TinSupport.TinTriangle In _TriLst
            Ndx1 = PrjTri.Id1
            EswNdx = PrjTri.Id2
            If Ndx1 > EswNdx Then SupGenShared.SwapWith(Of Integer)(Ndx1, EswNdx)

            Ndx2 = PrjTri.Id2
            EesNdx = PrjTri.Id3
            If Ndx2 > EesNdx Then SupGenShared.SwapWith(Of Integer)(Ndx2, EesNdx)

            Ndx3 = PrjTri.Id3
            NesNdx = PrjTri.Id1
            If Ndx3 > NesNdx Then SupGenShared.SwapWith(Of Integer)(Ndx3, NesNdx)

            ' WRITE THE EDGES
            NewEdg.Id1 = Ndx1
            NewEdg.Id2 = EswNdx
            EdgLst.Add(NewEdg)

            NewEdg.Id1 = Ndx2
            NewEdg.Id2 = EesNdx
            EdgLst.Add(NewEdg)

            NewEdg.Id1 = Ndx3
            NewEdg.Id2 = NesNdx
            EdgLst.Add(NewEdg)
        Next PrjTri

        ' SORT THE EDGES
        EdgLst.Sort(AddressOf EdgeComp)

        ' ADD ONE EMPTY EDGE TO END TO FORCE LAST ACTUAL EDGE
        NewEdg.Id1 = +2147483647
        ' The sentinel uses Integer.MaxValue for both ids, so it cannot match a real edge.
        ' Reaching it writes out the last real run. With no triangles the list holds only the
        ' sentinel, and _EdgLst ends up empty.
        NewEdg.Id2 = +2147483647
        EdgLst.Add(NewEdg)

        ' CLEAR EDGE LIST BEFORE PASSING THROUGH LIST
        _EdgLst.Clear()
        ' ParNdx counts the current run. It starts at 0 because the first element always matches
        ' ParId1 and ParId2, which brings it to 1.
        Dim ParNdx As Short = 0
        Dim ParId1 As Integer = EdgLst(0).Id1
        Dim ParId2 As Integer = EdgLst(0).Id2
        Dim ActEdg As New TinSupport.TinEdge
        For Each EdgInf As TinSupport.TinEdge In EdgLst
            If EdgInf.Id1 = ParId1 And EdgInf.Id2 = ParId2 Then
                ParNdx = ParNdx + 1
            Else
                ActEdg.Id1 = ParId1
                ActEdg.Id2 = ParId2
                ActEdg.Int = IIf(ParNdx > 1, True, False)
                _EdgLst.Add(ActEdg)

                ' RESET PREVIOUS NUMBERS
                ParId1 = EdgInf.Id1
                ParId2 = EdgInf.Id2
                ParNdx = 1
            End If
        Next EdgInf

        Exit Sub

    End Sub

    ''' <summary>
    ''' Copies the points into the existing list, so later changes to TinPts do not reach the
    ''' surface, and recomputes the extents. Triangles are not touched, so the indices in _TriLst
    ''' must still fit the new points.
    ''' </summary>
    Public Sub SetPoints(ByVal TinPts As List(Of Point3d))
        ' JUST COPY POINTS TO LIST
        _PntLst.Clear()
        _PntLst.AddRange(TinPts.ToArray)

        ' NOW COMPUTE EXTENTS
        _ExtBox = _PntLst.Extents

    End Sub

    ''' <summary>
    ''' Copies the triples into _TriLst without checking them against _PntLst and leaves _EdgLst
    ''' alone, so SetEdges must run for the edges to follow.
    ''' </summary>
    Public Sub SetTriangleIds(ByVal TriLst As List(Of TinSupport.TinTriangle))
        ' HOLDER FOR COMPUTED TRIANGLES IN TERMS OF POINT INDICES
        _TriLst.Clear()
        _TriLst.AddRange(TriLst.ToArray)

        Exit Sub

    End Sub

    Public Sub ShowPrompt(ByVal ShoPmt As Boolean)
        _ShoPmt = ShoPmt

    End Sub

    ''' <summary>
    ''' Builds display statistics as strings, formatted with two decimals and the full date/time
    ''' pattern in the current culture. Point and triangle counts come from the stored _PntCnt and
    ''' _TriCnt, not from the lists. Extended triangle statistics are added only when requested and
    ''' the surface is valid. Dictionary.Add throws on a duplicate key, so their keys must differ
    ''' from the ones set here.
    ''' </summary>
    Public Function StatDict(ByVal ExtPrm As Boolean) As Dictionary(Of String, String)
        ' FUNCTION VARIABLES
        Dim RetDic As New Dictionary(Of String, String)

        ' BUILD COMMON SURFACE PARAMETERS
        RetDic.Add("SurfaceName", _CurNam)
        RetDic.Add("SurfaceType", "TinSurface")
        RetDic.Add("Description", _DesStr)
        RetDic.Add("RevisionNumber", _RevNum.ToString)
        RetDic.Add("RevisionDate", _DatTim.ToString("F"))
        RetDic.Add("MinNorthing", _ExtBox.MinPoint.Y.ToString("F2"))
        RetDic.Add("MinEasting", _ExtBox.MinPoint.X.ToString("F2"))
        RetDic.Add("MaxNorthing", _ExtBox.MaxPoint.Y.ToString("F2"))
        RetDic.Add("MaxEasting", _ExtBox.MaxPoint.X.ToString("F2"))
        RetDic.Add("MinElevation", _ExtBox.MinPoint.Z.ToString("F2"))
        RetDic.Add("MaxElevation", _ExtBox.MaxPoint.Z.ToString("F2"))
        RetDic.Add("NumberOfPoints", _PntCnt.ToString)
        RetDic.Add("NumberOfTriangles", _TriCnt.ToString)

        ' BUILD UNIQUE TIN SURFACE PARAMETERS
        If ExtPrm And _ValSur Then
            ' EXTENDED STATISTICS
            ' Build list of duplicate Triangle objects
            Dim TriLst As New List(Of Triangle)
            For Each SurTri As TinSupport.TinTriangle In _TriLst
                Dim PntUno As Point3d = _PntLst(SurTri.Id1)
                Dim PntDos As Point3d = _PntLst(SurTri.Id2)
                Dim PntTre As Point3d = _PntLst(SurTri.Id3)
                TriLst.Add(New Triangle(PntUno, PntDos, PntTre, 0))
            Next SurTri

            ' BUILD TRIANGLE STATS INTO RETURN STRING DICTIONARY
            Dim TriSta As Dictionary(Of String, String) = TriangleList.Statistics(TriLst)

            ' COPY THE STRING DICTIONARY TO DICTIONARY
            For Each TriKvp As KeyValuePair(Of String, String) In TriSta
                RetDic.Add(TriKvp.Key, TriKvp.Value)
            Next TriKvp
        End If

        ' LAST
        RetDic.Add("CoordSystem", _PrjCod)
        RetDic.Add("LinkedFile", _LnkFil)

        Return RetDic

    End Function

    ''' <summary>
    ''' With MinLen 0, every triangle is returned; otherwise a triangle is kept when at least one
    ''' side is longer than MinLen. Example: sides of 3, 4 and 5 are kept for MinLen 4.5 because 5
    ''' exceeds it, and dropped for MinLen 6.
    ''' </summary>
    Public Function Triangles(Optional ByVal MinLen As Double = 0.0) As List(Of Triangle)
        Dim RetVal As New List(Of Triangle)
        Dim Pnt1, Pnt2, Pnt3 As Point3d
        If MinLen = 0.0 Then
            For Each PrjTri As TinSupport.TinTriangle In _TriLst
                Pnt1 = _PntLst(PrjTri.Id1)
                Pnt2 = _PntLst(PrjTri.Id2)
                Pnt3 = _PntLst(PrjTri.Id3)
                RetVal.Add(New Triangle(Pnt1, Pnt2, Pnt3, 0))
            Next PrjTri
        Else
            Dim Len1, Len2, Len3 As Double
            For Each PrjTri As TinSupport.TinTriangle In _TriLst
                Pnt1 = _PntLst(PrjTri.Id1)
                Pnt2 = _PntLst(PrjTri.Id2)
                Pnt3 = _PntLst(PrjTri.Id3)
                Len1 = Distance(Pnt1, Pnt2, False)
                Len2 = Distance(Pnt2, Pnt3, False)
                Len3 = Distance(Pnt3, Pnt1, False)

                If Len1 > MinLen OrElse Len2 > MinLen OrElse Len3 > MinLen Then
                    RetVal.Add(New Triangle(Pnt1, Pnt2, Pnt3, 0))
                End If

            Next PrjTri
        End If

        Return RetVal

    End Function

    ' PRIVATE SUBROUTINES
    Private Function EdgeComp(ByVal EdgOne As TinSupport.TinEdge, ByVal EdgTwo As TinSupport.TinEdge) As Integer
        ' Orders edges by Id1 and then by Id2, returning 0 only for identical pairs, which is what
        ' puts equal edges next to each other after the sort in SetEdges.
        Dim RetVal As Integer
        If EdgOne.Id1 < EdgTwo.Id1 Then
            RetVal = -1
        ElseIf EdgOne.Id1 > EdgTwo.Id1 Then
            RetVal = +1
        Else
            If EdgOne.Id2 < EdgTwo.Id2 Then
                RetVal = -1
            ElseIf EdgOne.Id2 > EdgTwo.Id2 Then
                RetVal = +1
            Else
                RetVal = 0
            End If
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Copies header fields into this surface. The project code comes back as text from the
    ''' header's numeric field, and the extents grow with AddPoint to include the header's corners.
    ''' </summary>
    Private Sub GetHeader(ByVal UseHed As TinSupport.OldHeader)

        ' PUT DATA BLOCK BACK TOGETHER
        _DesStr = UseHed.DesStr
        _PrjCod = UseHed.PrjCod.ToString
        _DatTim = UseHed.DatTim

        ' BUILD EXTENTS BOXES
        _ExtBox.AddPoint(New Point3d(UseHed.EasMin, UseHed.NorMin, UseHed.ElvMin))
        _ExtBox.AddPoint(New Point3d(UseHed.EasMax, UseHed.NorMax, UseHed.ElvMax))

    End Sub

    ''' <summary>
    ''' UseHed is ByRef so the assignments reach the caller's header. The text project code is
    ''' converted to the header's integer field with ToInteger, and the counts come from the live
    ''' lists, including the edge cache as it stands.
    ''' </summary>
    Private Sub SetHeader(ByRef UseHed As TinSupport.OldHeader)

        UseHed.CreNam = ""
        UseHed.HdrStr = "MapWorks Surface Tin"
        UseHed.HdrVer = 1

        UseHed.DesStr = _DesStr
        UseHed.PrjCod = _PrjCod.ToInteger
        UseHed.DatTim = _DatTim

        UseHed.EasMin = _ExtBox.MinPoint.X
        UseHed.NorMin = _ExtBox.MinPoint.Y
        UseHed.ElvMin = _ExtBox.MinPoint.Z

        UseHed.EasMax = _ExtBox.MaxPoint.X
        UseHed.NorMax = _ExtBox.MaxPoint.Y
        UseHed.ElvMax = _ExtBox.MaxPoint.Z

        UseHed.NumEdg = _EdgLst.Count
        UseHed.NumPts = _PntLst.Count
        UseHed.NumTri = _TriLst.Count

        Exit Sub
    End Sub

End Class
