Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Regions
''' </summary>
Public Module SupExtRegion

    ''' <summary>
    ''' The region's boundary loops as closed polylines (lines and arcs of the exploded region
    ''' chained end to end); the polylines are not in the drawing
    ''' </summary>
    Public Function ToPolylines(ByVal WrkRgn As Region) As DBObjectCollection
        Dim RetCol As New DBObjectCollection()
        ' Each piece as start, end, bulge.
        Dim PceLst As New List(Of Tuple(Of Point3d, Point3d, Double))
        Using ExpCol As New DBObjectCollection()
            WrkRgn.Explode(ExpCol)
            For Each ExpObj As DBObject In ExpCol
                If TypeOf ExpObj Is Line Then
                    Dim ExpLin As Line = ExpObj
                    PceLst.Add(Tuple.Create(ExpLin.StartPoint, ExpLin.EndPoint, 0.0))
                ElseIf TypeOf ExpObj Is Arc Then
                    Dim ExpArc As Arc = ExpObj
                    PceLst.Add(Tuple.Create(ExpArc.StartPoint, ExpArc.EndPoint, Math.Tan(ExpArc.TotalAngle / 4.0)))
                ElseIf TypeOf ExpObj Is Circle Then
                    Dim ExpCir As Circle = ExpObj
                    Dim BegPnt As Point3d = ExpCir.Center + New Vector3d(ExpCir.Radius, 0, 0)
                    Dim MidPnt As Point3d = ExpCir.Center - New Vector3d(ExpCir.Radius, 0, 0)
                    PceLst.Add(Tuple.Create(BegPnt, MidPnt, 1.0))
                    PceLst.Add(Tuple.Create(MidPnt, BegPnt, 1.0))
                End If
            Next
        End Using
        Const PntTol As Double = 0.000001
        Do While PceLst.Count > 0
            ' Start a loop with the first piece left and follow the piece whose end meets the last.
            Dim LopLst As New List(Of Tuple(Of Point3d, Point3d, Double)) From {PceLst(0)}
            PceLst.RemoveAt(0)
            Do
                Dim LstPnt As Point3d = LopLst(LopLst.Count - 1).Item2
                If LstPnt.DistanceTo(LopLst(0).Item1) < PntTol Then Exit Do
                Dim NxtIdx As Integer = PceLst.FindIndex(Function(p) p.Item1.DistanceTo(LstPnt) < PntTol OrElse p.Item2.DistanceTo(LstPnt) < PntTol)
                If NxtIdx < 0 Then Exit Do
                Dim NxtPce = PceLst(NxtIdx)
                PceLst.RemoveAt(NxtIdx)
                ' A piece met at its end is turned round; its bulge changes sign.
                If NxtPce.Item1.DistanceTo(LstPnt) >= PntTol Then NxtPce = Tuple.Create(NxtPce.Item2, NxtPce.Item1, -NxtPce.Item3)
                LopLst.Add(NxtPce)
            Loop
            Dim NewPln As New Polyline()
            NewPln.SetPropertiesFrom(WrkRgn)
            NewPln.Elevation = LopLst(0).Item1.Z
            For PceIdx As Integer = 0 To LopLst.Count - 1
                NewPln.AddVertexAt(PceIdx, New Point2d(LopLst(PceIdx).Item1.X, LopLst(PceIdx).Item1.Y), LopLst(PceIdx).Item3, 0, 0)
            Next
            NewPln.Closed = LopLst(LopLst.Count - 1).Item2.DistanceTo(LopLst(0).Item1) < PntTol
            If Not NewPln.Closed Then
                Dim EndPnt As Point3d = LopLst(LopLst.Count - 1).Item2
                NewPln.AddVertexAt(NewPln.NumberOfVertices, New Point2d(EndPnt.X, EndPnt.Y), 0, 0, 0)
            End If
            RetCol.Add(NewPln)
        Loop
        Return RetCol
    End Function

End Module
