Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate

Namespace TinFastIds

#Region "Oriented Triangle"
    ''' <summary>
    ''' A triangle with an orientation: the neighbour across the side opposite corner Ori.
    ''' </summary>
    Public Structure Otri
        Friend tri As TriangleFast
        Friend orient As Integer
    End Structure
#End Region

#Region "Mesh"
    ''' <summary>
    ''' Result of GenericMesher.Triangulate: the input vertices and the Delaunay triangles.
    ''' </summary>
    Public Class FastMesh : Implements IMesh
        Friend VerLst As New List(Of Vertex)
        Friend TriLst As New List(Of TriangleFast)

        Public ReadOnly Property Vertices As ICollection(Of Vertex) Implements IMesh.Vertices
            Get
                Return VerLst
            End Get
        End Property

        Public ReadOnly Property Triangles As ICollection(Of TriangleFast) Implements IMesh.Triangles
            Get
                Return TriLst
            End Get
        End Property
    End Class
#End Region

#Region "Mesher"
    ''' <summary>
    ''' Delaunay triangulation of the vertices in plan, handed to NetTopologySuite. Each vertex
    ''' gets its list position as ID, so P0, P1 and P2 of a triangle index the input list. A
    ''' repeated X,Y takes the ID of its first occurrence. Corners run counterclockwise.
    ''' </summary>
    Public Class GenericMesher : Implements ITriangulator

        Public Function Triangulate(ByVal Vertexs As IList(Of Vertex)) As IMesh Implements ITriangulator.Triangulate
            Dim RetMsh As New FastMesh
            Dim VerDic As New Dictionary(Of Coordinate, Vertex)
            Dim CrdLst As New List(Of Coordinate)

            ' NUMBER THE VERTICES, FIRST OF EACH LOCATION WINS
            For VerInd As Integer = 0 To Vertexs.Count - 1
                Dim CurVer As Vertex = Vertexs(VerInd)
                CurVer.ID = VerInd
                RetMsh.VerLst.Add(CurVer)

                Dim VerCrd As New Coordinate(CurVer.X, CurVer.Y)
                If Not VerDic.ContainsKey(VerCrd) Then
                    VerDic.Add(VerCrd, CurVer)
                    CrdLst.Add(VerCrd)
                End If
            Next VerInd

            If CrdLst.Count < 3 Then Return RetMsh

            ' DELAUNAY BY NTS
            Dim TinBld As New DelaunayTriangulationBuilder
            TinBld.SetSites(CrdLst)
            Dim TriCrd As IList(Of Coordinate()) = TinBld.GetSubdivision.GetTriangleCoordinates(False)

            For Each TriRng As Coordinate() In TriCrd
                Dim Ver0 As Vertex = Nothing, Ver1 As Vertex = Nothing, Ver2 As Vertex = Nothing
                If Not VerDic.TryGetValue(New Coordinate(TriRng(0).X, TriRng(0).Y), Ver0) Then Continue For
                If Not VerDic.TryGetValue(New Coordinate(TriRng(1).X, TriRng(1).Y), Ver1) Then Continue For
                If Not VerDic.TryGetValue(New Coordinate(TriRng(2).X, TriRng(2).Y), Ver2) Then Continue For

                ' SKIP FLAT TRIANGLES, TURN CLOCKWISE ONES
                Dim CrsVal As Double = (Ver1.X - Ver0.X) * (Ver2.Y - Ver0.Y) - (Ver1.Y - Ver0.Y) * (Ver2.X - Ver0.X)
                If CrsVal = 0.0 Then Continue For
                If CrsVal < 0.0 Then
                    Dim SwpVer As Vertex = Ver1 : Ver1 = Ver2 : Ver2 = SwpVer
                End If

                Dim NewTri As New TriangleFast
                NewTri.ID = RetMsh.TriLst.Count
                NewTri.vertices(0) = Ver0
                NewTri.vertices(1) = Ver1
                NewTri.vertices(2) = Ver2
                RetMsh.TriLst.Add(NewTri)
            Next TriRng

            SetNeighbors(RetMsh.TriLst)

            Return RetMsh
        End Function

        ''' <summary>
        ''' Neighbour K of a triangle is the one sharing the side opposite corner K.
        ''' </summary>
        Private Sub SetNeighbors(ByVal TriLst As List(Of TriangleFast))
            Dim EdgDic As New Dictionary(Of Long, Otri)
            For Each CurTri As TriangleFast In TriLst
                For CorInd As Integer = 0 To 2
                    Dim IdOne As Long = CurTri.vertices((CorInd + 1) Mod 3).ID
                    Dim IdTwo As Long = CurTri.vertices((CorInd + 2) Mod 3).ID
                    Dim EdgKey As Long = Math.Min(IdOne, IdTwo) * &H100000000L + Math.Max(IdOne, IdTwo)
                    Dim OthTri As Otri
                    If EdgDic.TryGetValue(EdgKey, OthTri) Then
                        CurTri.neighbors(CorInd) = OthTri
                        OthTri.tri.neighbors(OthTri.orient) = New Otri With {.tri = CurTri, .orient = CorInd}
                    Else
                        EdgDic.Add(EdgKey, New Otri With {.tri = CurTri, .orient = CorInd})
                    End If
                Next CorInd
            Next CurTri
        End Sub

    End Class
#End Region

End Namespace
