Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Helpers for object ids: conversions, lists, and the defining points of entities.</summary>
Public Module SupExtObjectId

#Region "Conversions"

    ''' <summary>
    ''' The id in the active drawing of a mixed value: an id, a handle, a handle as hex text or
    ''' number, or an object. Null when it points at nothing.
    ''' </summary>
    Public Function ObjMix2Oid(ObjMix As Object) As ObjectId
        If ObjMix Is Nothing Then Return ObjectId.Null
        If TypeOf ObjMix Is ObjectId Then Return DirectCast(ObjMix, ObjectId)
        If TypeOf ObjMix Is DBObject Then Return DirectCast(ObjMix, DBObject).ObjectId
        Dim HndVal As Long
        If TypeOf ObjMix Is Handle Then
            HndVal = DirectCast(ObjMix, Handle).Value
        ElseIf TypeOf ObjMix Is Long OrElse TypeOf ObjMix Is Integer Then
            HndVal = Convert.ToInt64(ObjMix)
        ElseIf Not Long.TryParse(ObjMix.ToString().Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, HndVal) Then
            Return ObjectId.Null
        End If
        Dim RetOid As ObjectId = ObjectId.Null
        SupExtDatabase.ActDbs.TryGetObjectId(New Handle(HndVal), RetOid)
        Return RetOid
    End Function

    ''' <summary>The handle of an object as hex text.</summary>
    <Extension>
    Public Function HandleString(CurOid As ObjectId) As String
        Return CurOid.Handle.ToString()
    End Function

    ''' <summary>The id as the number field codes use (%&lt;\_ObjId n&gt;%).</summary>
    <Extension>
    Public Function AsString(CurOid As ObjectId) As String
        Return CurOid.OldIdPtr.ToInt64().ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Lists"

    ''' <summary>A list holding one id.</summary>
    <Extension>
    Public Function ToList(CurOid As ObjectId) As List(Of ObjectId)
        Return New List(Of ObjectId) From {CurOid}
    End Function

    ''' <summary>Adds an id to a list when it is not there yet.</summary>
    <Extension>
    Public Sub CheckAdd(OidLst As List(Of ObjectId), CurOid As ObjectId)
        If Not OidLst.Contains(CurOid) Then OidLst.Add(CurOid)
    End Sub

    ''' <summary>The ids of a list as an ObjectIdCollection.</summary>
    <Extension>
    Public Function ToCollection(OidLst As List(Of ObjectId)) As ObjectIdCollection
        Return New ObjectIdCollection(OidLst.ToArray())
    End Function

#End Region

#Region "Points"

    ''' <summary>
    ''' The defining points of an entity: polyline vertices, line ends, arc center/start/end,
    ''' circle center, face corners, the position of points, blocks and texts (and the alignment
    ''' point of aligned texts). Empty for other entities.
    ''' </summary>
    <Extension>
    Public Function GetPoints(CurOid As ObjectId) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim CurEnt As Entity = TryCast(CurOid.GetObject(OpenMode.ForRead), Entity)
        Select Case True
            Case TypeOf CurEnt Is Polyline
                Dim CurPln As Polyline = CurEnt
                For VtxIdx As Integer = 0 To CurPln.NumberOfVertices - 1
                    PntLst.Add(CurPln.GetPoint3dAt(VtxIdx))
                Next
            Case TypeOf CurEnt Is Polyline3d
                For Each VtxOid As ObjectId In DirectCast(CurEnt, Polyline3d)
                    PntLst.Add(DirectCast(VtxOid.GetObject(OpenMode.ForRead), PolylineVertex3d).Position)
                Next
            Case TypeOf CurEnt Is Line
                PntLst.Add(DirectCast(CurEnt, Line).StartPoint) : PntLst.Add(DirectCast(CurEnt, Line).EndPoint)
            Case TypeOf CurEnt Is Arc
                Dim CurArc As Arc = CurEnt
                PntLst.Add(CurArc.Center) : PntLst.Add(CurArc.StartPoint) : PntLst.Add(CurArc.EndPoint)
            Case TypeOf CurEnt Is Circle
                PntLst.Add(DirectCast(CurEnt, Circle).Center)
            Case TypeOf CurEnt Is Face
                For VtxIdx As Short = 0 To 3
                    PntLst.Add(DirectCast(CurEnt, Face).GetVertexAt(VtxIdx))
                Next
            Case TypeOf CurEnt Is DBPoint
                PntLst.Add(DirectCast(CurEnt, DBPoint).Position)
            Case TypeOf CurEnt Is BlockReference
                PntLst.Add(DirectCast(CurEnt, BlockReference).Position)
            Case TypeOf CurEnt Is DBText
                Dim CurTxt As DBText = CurEnt
                PntLst.Add(CurTxt.Position)
                If Not CurTxt.IsDefaultAlignment Then PntLst.Add(CurTxt.AlignmentPoint)
            Case TypeOf CurEnt Is MText
                PntLst.Add(DirectCast(CurEnt, MText).Location)
        End Select
        Return PntLst
    End Function

    ''' <summary>
    ''' Writes back the points GetPoints gave (in the same order, after moving them) and scales
    ''' sizes (text heights, block scales, radii, widths) by SclFac. False when the entity has no
    ''' points here or the count does not match.
    ''' </summary>
    Public Function SetPoints(CurOid As ObjectId, PntLst As List(Of Point3d), SclFac As Double) As Boolean
        Dim CurEnt As Entity = TryCast(CurOid.GetObject(OpenMode.ForWrite), Entity)
        If CurEnt Is Nothing OrElse PntLst Is Nothing Then Return False
        Dim OldCnt As Integer = GetPoints(CurOid).Count
        If OldCnt = 0 OrElse OldCnt <> PntLst.Count Then Return False
        Select Case True
            Case TypeOf CurEnt Is Polyline
                Dim CurPln As Polyline = CurEnt
                CurPln.Elevation = PntLst(0).Z
                For VtxIdx As Integer = 0 To PntLst.Count - 1
                    CurPln.SetPointAt(VtxIdx, New Point2d(PntLst(VtxIdx).X, PntLst(VtxIdx).Y))
                    CurPln.SetStartWidthAt(VtxIdx, CurPln.GetStartWidthAt(VtxIdx) * SclFac)
                    CurPln.SetEndWidthAt(VtxIdx, CurPln.GetEndWidthAt(VtxIdx) * SclFac)
                Next
            Case TypeOf CurEnt Is Polyline3d
                Dim VtxIdx As Integer = 0
                For Each VtxOid As ObjectId In DirectCast(CurEnt, Polyline3d)
                    DirectCast(VtxOid.GetObject(OpenMode.ForWrite), PolylineVertex3d).Position = PntLst(VtxIdx)
                    VtxIdx += 1
                Next
            Case TypeOf CurEnt Is Line
                DirectCast(CurEnt, Line).StartPoint = PntLst(0) : DirectCast(CurEnt, Line).EndPoint = PntLst(1)
            Case TypeOf CurEnt Is Arc
                Dim CurArc As Arc = CurEnt
                CurArc.Center = PntLst(0)
                CurArc.Radius = New Point2d(PntLst(0).X, PntLst(0).Y).GetDistanceTo(New Point2d(PntLst(1).X, PntLst(1).Y))
                CurArc.StartAngle = Math.Atan2(PntLst(1).Y - PntLst(0).Y, PntLst(1).X - PntLst(0).X)
                CurArc.EndAngle = Math.Atan2(PntLst(2).Y - PntLst(0).Y, PntLst(2).X - PntLst(0).X)
            Case TypeOf CurEnt Is Circle
                DirectCast(CurEnt, Circle).Center = PntLst(0)
                DirectCast(CurEnt, Circle).Radius *= SclFac
            Case TypeOf CurEnt Is Face
                For VtxIdx As Short = 0 To 3
                    DirectCast(CurEnt, Face).SetVertexAt(VtxIdx, PntLst(VtxIdx))
                Next
            Case TypeOf CurEnt Is DBPoint
                DirectCast(CurEnt, DBPoint).Position = PntLst(0)
            Case TypeOf CurEnt Is BlockReference
                Dim CurRef As BlockReference = CurEnt
                ' Moved and scaled with its attributes.
                CurRef.TransformBy(Matrix3d.Scaling(SclFac, PntLst(0)) * Matrix3d.Displacement(PntLst(0) - CurRef.Position))
            Case TypeOf CurEnt Is DBText
                Dim CurTxt As DBText = CurEnt
                CurTxt.Position = PntLst(0)
                If PntLst.Count > 1 Then CurTxt.AlignmentPoint = PntLst(1)
                CurTxt.Height *= SclFac
            Case TypeOf CurEnt Is MText
                Dim CurMtx As MText = CurEnt
                CurMtx.Location = PntLst(0)
                CurMtx.TextHeight *= SclFac
                CurMtx.Width *= SclFac
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A polyline (not in the drawing) joining lines and arcs end to end, in chain order from
    ''' the first one; closed when the chain returns to its start. Nothing when none join.
    ''' </summary>
    <Extension>
    Public Function ToPolyline(OidLst As List(Of ObjectId)) As Polyline
        ' Each piece: start, end and bulge.
        Dim PcsLst As New List(Of Tuple(Of Point3d, Point3d, Double))
        For Each CurOid In OidLst
            Dim CurEnt As Entity = TryCast(CurOid.GetObject(OpenMode.ForRead), Entity)
            If TypeOf CurEnt Is Line Then
                PcsLst.Add(Tuple.Create(DirectCast(CurEnt, Line).StartPoint, DirectCast(CurEnt, Line).EndPoint, 0.0))
            ElseIf TypeOf CurEnt Is Arc Then
                Dim CurArc As Arc = CurEnt
                Dim TotAng As Double = CurArc.EndAngle - CurArc.StartAngle
                If TotAng < 0 Then TotAng += 2 * Math.PI
                PcsLst.Add(Tuple.Create(CurArc.StartPoint, CurArc.EndPoint, Math.Tan(TotAng / 4)))
            End If
        Next
        If PcsLst.Count = 0 Then Return Nothing
        Dim FuzTol As New Tolerance(0.000001, 0.000001)
        Dim NewPln As New Polyline()
        NewPln.Elevation = PcsLst(0).Item1.Z
        Dim CurPcs = PcsLst(0) : PcsLst.RemoveAt(0)
        NewPln.AddVertexAt(0, New Point2d(CurPcs.Item1.X, CurPcs.Item1.Y), CurPcs.Item3, 0, 0)
        Dim EndPnt As Point3d = CurPcs.Item2
        Dim BegPnt As Point3d = CurPcs.Item1
        Do While PcsLst.Count > 0
            Dim NxtIdx As Integer = PcsLst.FindIndex(Function(p) p.Item1.IsEqualTo(EndPnt, FuzTol) OrElse p.Item2.IsEqualTo(EndPnt, FuzTol))
            If NxtIdx < 0 Then Exit Do
            Dim NxtPcs = PcsLst(NxtIdx) : PcsLst.RemoveAt(NxtIdx)
            ' A piece met at its end is walked backwards, with its bulge negated.
            If Not NxtPcs.Item1.IsEqualTo(EndPnt, FuzTol) Then NxtPcs = Tuple.Create(NxtPcs.Item2, NxtPcs.Item1, -NxtPcs.Item3)
            NewPln.AddVertexAt(NewPln.NumberOfVertices, New Point2d(NxtPcs.Item1.X, NxtPcs.Item1.Y), NxtPcs.Item3, 0, 0)
            EndPnt = NxtPcs.Item2
        Loop
        If EndPnt.IsEqualTo(BegPnt, FuzTol) Then
            NewPln.Closed = True
        Else
            NewPln.AddVertexAt(NewPln.NumberOfVertices, New Point2d(EndPnt.X, EndPnt.Y), 0, 0, 0)
        End If
        Return NewPln
    End Function

#End Region

End Module
