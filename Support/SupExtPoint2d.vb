Imports System.Drawing.Font
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For 2D Points
''' </summary>
Public Module SupExtPoint2d

#Region "Validation"

    ''' <summary>
    ''' Check Valid
    ''' </summary>
    ''' <param name="WrkPnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function IsValid(ByVal WrkPnt As Point2d) As Boolean
        Dim RetVal As Boolean = False
        ' A point is invalid if either coordinate has a magnitude of 1E20 or more. It is also
        ' invalid if it is the origin, which is what an unset point holds.
        If Math.Abs(WrkPnt.X) < 1.0E+20 AndAlso Math.Abs(WrkPnt.Y) < 1.0E+20 Then
            RetVal = Not (WrkPnt.X = 0 AndAlso WrkPnt.Y = 0)
        End If
        Return RetVal
    End Function


    ''' <summary>
    ''' Convert To 3D
    ''' </summary>
    ''' <param name="CnvPnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function To3D(ByVal CnvPnt As Point2d) As Point3d
        ' Z is set to 0.
        Return New Point3d(CnvPnt.X, CnvPnt.Y, 0)
    End Function

    ''' <summary>
    ''' Convert To 3D
    ''' </summary>
    ''' <param name="CnvPnt"></param>
    ''' <param name="UseElv"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function To3D(ByVal CnvPnt As Point2d, ByVal UseElv As Double) As Point3d
        Return New Point3d(CnvPnt.X, CnvPnt.Y, UseElv)
    End Function

#End Region

#Region "Utilities"

    ''' <summary>
    ''' To String XY
    ''' </summary>
    ''' <param name="CnvPnt"></param>
    ''' <param name="FmtStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToStringXY(ByVal CnvPnt As Point2d, Optional ByVal FmtStr As String = "") As String
        Return CnvPnt.X.ToString(FmtStr) & "," & CnvPnt.Y.ToString(FmtStr)
    End Function

    ''' <summary>
    ''' Check Add
    ''' </summary>
    ''' <param name="WrkLst"></param>
    ''' <param name="ChkPnt"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CheckAdd(ByRef WrkLst As List(Of Point2d), ByVal ChkPnt As Point2d)
        ' IndexOf compares using Point2d.Equals and scans the whole list, so each call takes time
        ' linear in the list length.
        If WrkLst.IndexOf(ChkPnt) = -1 Then
            WrkLst.Add(ChkPnt)
        End If
    End Sub

    ''' <summary>
    ''' Purge Duplicate Points From List
    ''' </summary>
    ''' <param name="ChkPts"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub PurgeDups(ByRef ChkPts As List(Of Point2d), Optional ByVal KepOrd As Boolean = False)
        ' Lists of zero or one point are left untouched.
        If ChkPts.Count > 1 Then
            Dim SrtLst As New List(Of Point2d)(ChkPts)
            SrtLst.Sort(AddressOf Point2dByXY)
            ' The first sorted point seeds the result, so the loop skips it as its own duplicate.
            ' After sorting, points with equal X and Y are adjacent, so comparing with the last
            ' kept point drops every repeat.
            Dim RetLst As New List(Of Point2d)(New Point2d() {SrtLst(0)})
            Dim LstPnt As Point2d = RetLst(0)
            For Each PntOne As Point2d In SrtLst
                If PntOne.Equals(LstPnt) Then
                    Continue For
                Else
                    RetLst.Add(PntOne)
                    LstPnt = PntOne
                End If
            Next
            ' ChkPts is replaced only when something was removed. Otherwise the caller keeps its
            ' original list in its original order, even when KepOrd is False.
            If RetLst.Count < SrtLst.Count Then
                If KepOrd Then
                    Dim KepLst As New List(Of Point2d)(RetLst.Count)
                    For Each VtxOne As Point2d In ChkPts
                        If RetLst.Contains(VtxOne) Then
                            KepLst.Add(VtxOne)
                            ' Each point is removed once kept, so only its first occurrence in
                            ' ChkPts survives and the original order is preserved.
                            RetLst.Remove(VtxOne)
                        End If
                    Next
                    ' Because ChkPts is ByRef, the caller's variable receives the new list.
                    ChkPts = KepLst
                Else
                    ChkPts = RetLst
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Convert 2D List To 3D List
    ''' </summary>
    ''' <param name="ChkLst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function To3D(ByVal ChkLst As List(Of Point2d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        For Each VtxOne As Point2d In ChkLst
            ' Z is set to 0 for every point.
            RetLst.Add(New Point3d(VtxOne.X, VtxOne.Y, 0))
        Next
        Return RetLst
    End Function

    ''' <summary>
    ''' Convert List To Collection
    ''' </summary>
    ''' <param name="ChkLst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToCollection(ByVal ChkLst As List(Of Point2d)) As Point2dCollection
        If ChkLst.Count > 0 Then
            Return New Point2dCollection(ChkLst.ToArray)
        Else
            Return New Point2dCollection
        End If
    End Function

#End Region

#Region "IComparable"

    Public Structure Point2dPair

        Public Item1 As Point2d
        Public Item2 As Point2d

    End Structure

    ''' <summary>
    ''' Compare Two Point2d By X, Y
    ''' </summary>
    ''' <param name="PntOne"></param>
    ''' <param name="PntTwo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Point2dByXY(ByVal PntOne As Point2d, ByVal PntTwo As Point2d) As Integer
        ' Orders ascending by X, then by Y.
        If PntOne.X = PntTwo.X AndAlso PntOne.Y = PntTwo.Y Then
            Return 0
        ElseIf PntOne.X < PntTwo.X Then
            Return -1
        ElseIf PntOne.X = PntTwo.X AndAlso PntOne.Y < PntTwo.Y Then
            Return -1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Compare Two Point2d By Y, X
    ''' </summary>
    ''' <param name="PntOne"></param>
    ''' <param name="PntTwo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Point2dByYX(ByVal PntOne As Point2d, ByVal PntTwo As Point2d) As Integer
        ' Orders ascending by Y, then by X.
        If PntOne.Y = PntTwo.Y AndAlso PntOne.X = PntTwo.X Then
            Return 0
        ElseIf PntOne.Y < PntTwo.Y Then
            Return -1
        ElseIf PntOne.Y = PntTwo.Y AndAlso PntOne.X < PntTwo.X Then
            Return -1
        Else
            Return 1
        End If
    End Function

#End Region

End Module

#Region "IComparer"

''' <summary>
''' Sorts descending by Y, then ascending by X: the top row comes first, left to right within each
''' row.
''' </summary>
Friend Class SortPoints2d
    Implements IComparer(Of Point2d)

    ''' <summary>
    ''' Compare
    ''' </summary>
    ''' <param name="PntOne"></param>
    ''' <param name="PntTwo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Compare(ByVal PntOne As Point2d, ByVal PntTwo As Point2d) As Integer Implements IComparer(Of Point2d).Compare

        If PntOne.Y = PntTwo.Y AndAlso PntOne.X = PntTwo.X Then
            Return 0
        ElseIf PntOne.Y > PntTwo.Y Then
            Return -1
        ElseIf PntOne.Y = PntTwo.Y AndAlso PntOne.X < PntTwo.X Then
            Return -1
        Else
            Return 1
        End If

    End Function

End Class

#End Region
