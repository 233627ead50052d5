Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For 3D Faces
''' </summary>
''' <remarks>A triangle is a face whose fourth corner repeats the third.</remarks>
Public Module SupExtFace

#Region "Points"

    ''' <summary>
    ''' The four corners of the face
    ''' </summary>
    <Extension()>
    Public Function Points(ByVal WrkFac As Face) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        For VtxIdx As Short = 0 To 3
            PntLst.Add(WrkFac.GetVertexAt(VtxIdx))
        Next
        Return PntLst
    End Function

    ''' <summary>
    ''' The corners of the face in order, repeated corners left out
    ''' </summary>
    <Extension()>
    Public Function UniquePoints(ByVal WrkFac As Face) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        For Each FacPnt As Point3d In Points(WrkFac)
            If Not PntLst.Any(Function(p) p.IsEqualTo(FacPnt)) Then PntLst.Add(FacPnt)
        Next
        Return PntLst
    End Function

    ''' <summary>
    ''' Triangle: three distinct corners
    ''' </summary>
    Public Function IsTriangle(ByVal WrkFac As Face) As Boolean
        Return UniquePoints(WrkFac).Count = 3
    End Function

    ''' <summary>
    ''' Centroid: the mean of the distinct corners
    ''' </summary>
    <Extension()>
    Public Function Centroid(ByVal WrkFac As Face) As Point3d
        Dim PntLst As List(Of Point3d) = UniquePoints(WrkFac)
        Return New Point3d(PntLst.Average(Function(p) p.X), PntLst.Average(Function(p) p.Y), PntLst.Average(Function(p) p.Z))
    End Function

#End Region

#Region "Measures"

    ''' <summary>Twice the signed plan area of the outline (positive counter-clockwise).</summary>
    Private Function DblAre(ByVal PntLst As List(Of Point3d)) As Double
        Dim AreSum As Double = 0
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim CurPnt As Point3d = PntLst(PntIdx), NxtPnt As Point3d = PntLst((PntIdx + 1) Mod PntLst.Count)
            AreSum += CurPnt.X * NxtPnt.Y - NxtPnt.X * CurPnt.Y
        Next
        Return AreSum
    End Function

    ''' <summary>
    ''' Plan area of the face
    ''' </summary>
    <Extension()>
    Public Function Area2D(ByVal WrkFac As Face) As Double
        Return Math.Abs(DblAre(UniquePoints(WrkFac))) / 2.0
    End Function

    ''' <summary>
    ''' Clockwise in plan
    ''' </summary>
    Public Function IsClockwise(ByVal WrkFac As Face) As Boolean
        Return DblAre(UniquePoints(WrkFac)) < 0
    End Function

    ''' <summary>
    ''' Unit normal of the face, from its first three corners (counter-clockwise gives up)
    ''' </summary>
    <Extension()>
    Public Function Normal(ByVal WrkFac As Face) As Vector3d
        Dim PntLst As List(Of Point3d) = UniquePoints(WrkFac)
        If PntLst.Count < 3 Then Return Vector3d.ZAxis
        Dim NrmVec As Vector3d = PntLst(0).GetVectorTo(PntLst(1)).CrossProduct(PntLst(0).GetVectorTo(PntLst(2)))
        If NrmVec.IsZeroLength() Then Return Vector3d.ZAxis
        Return NrmVec.GetNormal()
    End Function

#End Region

#Region "Edits"

    ''' <summary>
    ''' Sets every corner to one elevation
    ''' </summary>
    Public Sub Flatten(ByVal WrkFac As Face, ByVal NewElv As Double)
        For VtxIdx As Short = 0 To 3
            Dim VtxPnt As Point3d = WrkFac.GetVertexAt(VtxIdx)
            WrkFac.SetVertexAt(VtxIdx, New Point3d(VtxPnt.X, VtxPnt.Y, NewElv))
        Next
    End Sub

    ''' <summary>
    ''' Reverses the order of the corners (a triangle keeps its third corner repeated)
    ''' </summary>
    <Extension()>
    Public Sub Reverse(ByVal WrkFac As Face)
        Dim PntLst As List(Of Point3d) = UniquePoints(WrkFac)
        PntLst.Reverse()
        While PntLst.Count < 4
            PntLst.Add(PntLst(PntLst.Count - 1))
        End While
        For VtxIdx As Short = 0 To 3
            WrkFac.SetVertexAt(VtxIdx, PntLst(VtxIdx))
        Next
    End Sub

    ''' <summary>
    ''' Splits the face into smaller faces: a triangle into DivCnt² triangles, a quadrilateral into
    ''' DivCnt × DivCnt quadrilaterals. The new faces are not in the drawing.
    ''' </summary>
    Public Function SubDivide(ByVal WrkFac As Face, ByVal DivCnt As Integer) As List(Of Face)
        Dim FacLst As New List(Of Face)
        If DivCnt < 1 Then DivCnt = 1
        Dim PntLst As List(Of Point3d) = UniquePoints(WrkFac)
        If PntLst.Count = 3 Then
            ' Barycentric grid: node (I, J) = A + (B - A) I/n + (C - A) J/n.
            Dim Nod = Function(I As Integer, J As Integer) PntLst(0) + PntLst(0).GetVectorTo(PntLst(1)) * (I / DivCnt) + PntLst(0).GetVectorTo(PntLst(2)) * (J / DivCnt)
            For I As Integer = 0 To DivCnt - 1
                For J As Integer = 0 To DivCnt - 1 - I
                    FacLst.Add(New Face(Nod(I, J), Nod(I + 1, J), Nod(I, J + 1), Nod(I, J + 1), True, True, True, True))
                    If I + J < DivCnt - 1 Then FacLst.Add(New Face(Nod(I + 1, J), Nod(I + 1, J + 1), Nod(I, J + 1), Nod(I, J + 1), True, True, True, True))
                Next
            Next
        ElseIf PntLst.Count = 4 Then
            ' Bilinear grid between the four corners.
            Dim Nod = Function(I As Integer, J As Integer) As Point3d
                          Dim U As Double = I / DivCnt, V As Double = J / DivCnt
                          Dim BotPnt As Point3d = PntLst(0) + PntLst(0).GetVectorTo(PntLst(1)) * U
                          Dim TopPnt As Point3d = PntLst(3) + PntLst(3).GetVectorTo(PntLst(2)) * U
                          Return BotPnt + BotPnt.GetVectorTo(TopPnt) * V
                      End Function
            For I As Integer = 0 To DivCnt - 1
                For J As Integer = 0 To DivCnt - 1
                    FacLst.Add(New Face(Nod(I, J), Nod(I + 1, J), Nod(I + 1, J + 1), Nod(I, J + 1), True, True, True, True))
                Next
            Next
        End If
        For Each NewFac As Face In FacLst
            NewFac.SetPropertiesFrom(WrkFac)
        Next
        Return FacLst
    End Function

#End Region

End Module
