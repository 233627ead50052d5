Imports System.Drawing.Font
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports Teigha.Geometry

''' <summary>
''' Convert Between 2D and 3D Point Collections
''' </summary>
''' <remarks></remarks>
Public Module SupExtPntCollection

    ''' <summary>
    ''' Convert List Of Collection
    ''' </summary>
    ''' <param name="ChkLst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToCollection(ByVal ChkLst As List(Of Point3d)) As Point3dCollection
        ' An empty list gives an empty collection without passing an empty array.
        If ChkLst.Count > 0 Then
            Return New Point3dCollection(ChkLst.ToArray)
        Else
            Return New Point3dCollection
        End If
    End Function

    ''' <summary>
    ''' 3D Collection to 2D
    ''' </summary>
    ''' <param name="ChkCol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function To2D(ByVal ChkCol As Point3dCollection) As Point2dCollection
        ' Z is dropped and the point order is kept.
        Dim RetPts As New Point2dCollection
        For Each VtxOne As Point3d In ChkCol
            RetPts.Add(New Point2d(VtxOne.X, VtxOne.Y))
        Next
        Return RetPts
    End Function

    ''' <summary>
    ''' Convert 2D Collection To 2D List
    ''' </summary>
    ''' <param name="ChkCol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToList(ByVal ChkCol As Point2dCollection) As List(Of Point2d)
        Return New List(Of Point2d)(ChkCol.ToArray)
    End Function

    ''' <summary>
    ''' Convert 3D Collection To 3D List
    ''' </summary>
    ''' <param name="ChkCol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToList3D(ByVal ChkCol As Point3dCollection) As List(Of Point3d)
        ' Points are copied one by one in enumeration order.
        Dim RetLst As New List(Of Point3d)
        For Each VtxOne As Point3d In ChkCol
            RetLst.Add(VtxOne)
        Next
        Return RetLst
    End Function

End Module
