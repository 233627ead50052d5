Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Text, MText And Their Fields
''' </summary>
Public Module SupExtText

#Region "Fields"

    ''' <summary>
    ''' Makes the mtext show a field: the code (wrapped in %&lt; &gt;% when bare) is set on the text
    ''' and evaluated
    ''' </summary>
    Public Sub SetTextAsField(ByVal WrkMtx As MText, ByVal FldCod As String)
        If Not FldCod.StartsWith("%<") Then FldCod = "%<" & FldCod & ">%"
        Dim NewFld As New Field(FldCod)
        WrkMtx.SetField("TEXT", NewFld)
        FieldUpdate(WrkMtx)
    End Sub

    ''' <summary>
    ''' Evaluates the entity's text field again and puts the result in its text
    ''' </summary>
    <Extension()>
    Public Sub FieldUpdate(ByVal WrkEnt As Entity)
        For Each FldPar As KeyValuePair(Of String, Field) In WrkEnt.StubFields()
            FldPar.Value.Evaluate(If(WrkEnt.Database, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database))
            If Not FldPar.Key.Equals("TEXT", StringComparison.OrdinalIgnoreCase) Then Continue For
            If TypeOf WrkEnt Is DBText Then
                CType(WrkEnt, DBText).TextString = FldPar.Value.Value
            ElseIf TypeOf WrkEnt Is MText Then
                CType(WrkEnt, MText).Contents = FldPar.Value.Value
            End If
        Next
    End Sub

#End Region

#Region "Geometry"

    ''' <summary>
    ''' Outline of the text: its four corners, counter-clockwise from the lower left, along the
    ''' text's direction
    ''' </summary>
    Public Function Boundary(ByVal WrkTxt As DBText) As List(Of Point3d)
        Dim BasPnt As Point3d = WrkTxt.Position
        ' The extents of the text turned level about its base point give its length and height.
        Dim LvlMat As Matrix3d = Matrix3d.Rotation(-WrkTxt.Rotation, Vector3d.ZAxis, BasPnt)
        Dim LvlExt As Extents3d = WrkTxt.GetTransformedCopy(LvlMat).GeometricExtents
        Dim MinX As Double = LvlExt.MinPoint.X, MaxX As Double = LvlExt.MaxPoint.X
        Dim MinY As Double = Math.Min(LvlExt.MinPoint.Y, BasPnt.Y)
        Dim MaxY As Double = Math.Max(LvlExt.MaxPoint.Y, BasPnt.Y + WrkTxt.Height)
        Dim BakMat As Matrix3d = LvlMat.Inverse()
        Return New List(Of Point3d) From {
            New Point3d(MinX, MinY, BasPnt.Z).TransformBy(BakMat),
            New Point3d(MaxX, MinY, BasPnt.Z).TransformBy(BakMat),
            New Point3d(MaxX, MaxY, BasPnt.Z).TransformBy(BakMat),
            New Point3d(MinX, MaxY, BasPnt.Z).TransformBy(BakMat)}
    End Function

    ''' <summary>
    ''' Groups text into clusters: the extents of each text, grown on every side by ExpSca times
    ''' its height, and texts whose grown extents overlap (directly or through others) share a
    ''' cluster
    ''' </summary>
    ''' <param name="OidLst">Text and mtext ids</param>
    ''' <param name="ExpSca">Growth, as a share of the text height</param>
    Public Function MultipleClusters(ByVal OidLst As List(Of ObjectId), ByVal ExpSca As Double) As List(Of List(Of ObjectId))
        Dim BoxLst As New List(Of Extents3d)
        Dim UseLst As New List(Of ObjectId)
        For Each TxtOid As ObjectId In OidLst
            Dim TxtEnt As Entity = TxtOid.GetObject(OpenMode.ForRead)
            Dim TxtHgt As Double = 0
            If TypeOf TxtEnt Is DBText Then TxtHgt = CType(TxtEnt, DBText).Height
            If TypeOf TxtEnt Is MText Then TxtHgt = CType(TxtEnt, MText).TextHeight
            Dim TxtExt As Extents3d
            Try
                TxtExt = TxtEnt.GeometricExtents
            Catch ex As System.Exception
                Continue For
            End Try
            Dim GrwVec As New Vector3d(TxtHgt * ExpSca, TxtHgt * ExpSca, 0)
            BoxLst.Add(New Extents3d(TxtExt.MinPoint - GrwVec, TxtExt.MaxPoint + GrwVec))
            UseLst.Add(TxtOid)
        Next
        ' Union-find over the overlapping boxes.
        Dim ParIdx As Integer() = Enumerable.Range(0, UseLst.Count).ToArray()
        Dim RootOf As Func(Of Integer, Integer) = Function(Idx As Integer)
                                                      While ParIdx(Idx) <> Idx
                                                          ParIdx(Idx) = ParIdx(ParIdx(Idx))
                                                          Idx = ParIdx(Idx)
                                                      End While
                                                      Return Idx
                                                  End Function
        For OneIdx As Integer = 0 To UseLst.Count - 1
            For TwoIdx As Integer = OneIdx + 1 To UseLst.Count - 1
                Dim OneBox As Extents3d = BoxLst(OneIdx), TwoBox As Extents3d = BoxLst(TwoIdx)
                If OneBox.MinPoint.X <= TwoBox.MaxPoint.X AndAlso TwoBox.MinPoint.X <= OneBox.MaxPoint.X AndAlso
                   OneBox.MinPoint.Y <= TwoBox.MaxPoint.Y AndAlso TwoBox.MinPoint.Y <= OneBox.MaxPoint.Y Then
                    ParIdx(RootOf(OneIdx)) = RootOf(TwoIdx)
                End If
            Next
        Next
        Dim GrpDic As New Dictionary(Of Integer, List(Of ObjectId))
        For TxtIdx As Integer = 0 To UseLst.Count - 1
            Dim RotIdx As Integer = RootOf(TxtIdx)
            If Not GrpDic.ContainsKey(RotIdx) Then GrpDic.Add(RotIdx, New List(Of ObjectId))
            GrpDic(RotIdx).Add(UseLst(TxtIdx))
        Next
        Return GrpDic.Values.ToList()
    End Function

#End Region

#Region "Geometry"
    ''' <summary>
    ''' Outline of the mtext: its four corners, counter-clockwise from the lower left, along the
    ''' text's direction
    ''' </summary>
    Public Function Boundary(ByVal WrkTxt As MText) As List(Of Point3d)
        Dim BasPnt As Point3d = WrkTxt.Location
        ' The extents of the mtext turned level about its insertion point give its box.
        Dim LvlMat As Matrix3d = Matrix3d.Rotation(-WrkTxt.Rotation, Vector3d.ZAxis, BasPnt)
        Dim LvlExt As Extents3d = WrkTxt.GetTransformedCopy(LvlMat).GeometricExtents
        Dim BakMat As Matrix3d = LvlMat.Inverse()
        Return New List(Of Point3d) From {
            New Point3d(LvlExt.MinPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MinPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat)}
    End Function
#End Region

End Module
