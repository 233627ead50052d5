Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Surface file reading and writing in header and array form, handed to TinFile and GridFile.
''' </summary>
Public Module ComSurFileIO

#Region "Structures"
    ''' <summary>
    ''' For one triangle, the 1-based index of the triangle across each side: Id1 across
    ''' corners 1-2, Id2 across 2-3 and Id3 across 3-1; 0 where the side is a border.
    ''' </summary>
    Public Structure TinNeighbor
        Public Id1 As Integer
        Public Id2 As Integer
        Public Id3 As Integer
    End Structure
#End Region

#Region "Tin Files"
    ''' <summary>
    ''' Reads any TIN file TinFile reads into a header and arrays. With HdrOnl set only the
    ''' header is filled. Edges are built from the triangles when the file holds none.
    ''' </summary>
    Public Function ReadTinFile(ByVal FilNam As String, ByRef TinHdr As TinSupport.OldHeader, ByRef TinEdg() As TinSupport.TinEdge,
                                ByRef TinTri() As TinSupport.TinTriangle, ByRef TinPnt() As Point3d, ByVal HdrOnl As Boolean) As Boolean
        Dim RetVal As Boolean = False

        If File.Exists(FilNam) Then
            Dim TinObj As New TinFile
            TinObj.Import(FilNam, HdrOnl)

            If TinObj.IsValid Then
                Dim TinExt As Extents3d = TinObj.Extents
                TinHdr.HdrStr = "MapWorks Surface Tin"
                TinHdr.HdrVer = 1
                TinHdr.DesStr = TinObj.Description
                TinHdr.PrjCod = CInt(Val(TinObj.ProjectCode))
                TinHdr.CreNam = TinObj.Creator
                TinHdr.DatTim = TinObj.DateTime
                TinHdr.EasMin = TinExt.MinPoint.X : TinHdr.NorMin = TinExt.MinPoint.Y : TinHdr.ElvMin = TinExt.MinPoint.Z
                TinHdr.EasMax = TinExt.MaxPoint.X : TinHdr.NorMax = TinExt.MaxPoint.Y : TinHdr.ElvMax = TinExt.MaxPoint.Z

                TinPnt = TinObj.Points.ToArray
                TinTri = TinObj.Triangles.ToArray
                TinEdg = TinObj.Edges.ToArray
                If TinEdg.Length = 0 AndAlso TinTri.Length > 0 Then TinEdgeSet(TinHdr, TinEdg, TinTri)

                ' A header-only read leaves the arrays empty, so the counts are the header's.
                TinHdr.NumPts = Math.Max(TinPnt.Length, TinObj.HeaderCounts(0))
                TinHdr.NumTri = Math.Max(TinTri.Length, TinObj.HeaderCounts(1))
                TinHdr.NumEdg = Math.Max(TinEdg.Length, TinObj.HeaderCounts(2))

                RetVal = True
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Writes the arrays in the format of the file extension through TinFile.Export, OutOpt
    ''' passed on. BdrPts is not written by any format and may be Nothing.
    ''' </summary>
    Public Function WriteTinFile(ByVal FilNam As String, ByVal OutOpt As Integer, ByVal TinHdr As TinSupport.OldHeader, ByVal TinEdg() As TinSupport.TinEdge,
                                 ByVal TinTri() As TinSupport.TinTriangle, ByVal TinPnt() As Point3d, ByVal BdrPts() As Point3d) As Boolean
        Dim TinObj As New TinFile
        TinObj.Description = If(TinHdr.DesStr, "").Trim
        TinObj.ProjectCode = TinHdr.PrjCod.ToString
        TinObj.Creator = If(TinHdr.CreNam, "").Trim
        TinObj.DateTime = TinHdr.DatTim
        TinObj.Extents = New Extents3d(New Point3d(TinHdr.EasMin, TinHdr.NorMin, TinHdr.ElvMin), New Point3d(TinHdr.EasMax, TinHdr.NorMax, TinHdr.ElvMax))

        TinObj.Points = New List(Of Point3d)(TinPnt)
        TinObj.Triangles = New List(Of TinSupport.TinTriangle)(TinTri)
        If TinEdg Is Nothing OrElse TinEdg.Length = 0 Then TinEdgeSet(TinHdr, TinEdg, TinTri)
        TinObj.Edges = New List(Of TinSupport.TinEdge)(TinEdg)

        Return TinObj.Export(FilNam, OutOpt)
    End Function

    ''' <summary>
    ''' Builds each triangle side once, lower index first, with Int True when two triangles
    ''' share it, and sets the header's edge count.
    ''' </summary>
    Public Sub TinEdgeSet(ByRef TinHdr As TinSupport.OldHeader, ByRef TinEdg() As TinSupport.TinEdge, ByVal TinTri() As TinSupport.TinTriangle)
        Dim EdgDic As New Dictionary(Of ULong, TinSupport.TinEdge)
        Dim EdgOrd As New List(Of ULong)

        For Each CurTri As TinSupport.TinTriangle In TinTri
            For Each EdgPar As UInteger() In {New UInteger() {CurTri.Id1, CurTri.Id2}, New UInteger() {CurTri.Id2, CurTri.Id3}, New UInteger() {CurTri.Id3, CurTri.Id1}}
                Dim NewEdg As New TinSupport.TinEdge
                NewEdg.Id1 = Math.Min(EdgPar(0), EdgPar(1))
                NewEdg.Id2 = Math.Max(EdgPar(0), EdgPar(1))
                Dim EdgKey As ULong = CULng(NewEdg.Id1) << 32 Or NewEdg.Id2

                If EdgDic.ContainsKey(EdgKey) Then
                    NewEdg.Int = True
                    EdgDic(EdgKey) = NewEdg
                Else
                    EdgDic.Add(EdgKey, NewEdg)
                    EdgOrd.Add(EdgKey)
                End If
            Next EdgPar
        Next CurTri

        EdgOrd.Sort()
        Dim EdgLst As New List(Of TinSupport.TinEdge)(EdgOrd.Count)
        For Each EdgKey As ULong In EdgOrd
            EdgLst.Add(EdgDic(EdgKey))
        Next EdgKey

        TinEdg = EdgLst.ToArray
        TinHdr.NumEdg = TinEdg.Length
    End Sub

    ''' <summary>
    ''' One TinNeighbor per triangle, in triangle order.
    ''' </summary>
    Public Function TinGetNeighbors(ByVal TinTri() As TinSupport.TinTriangle) As List(Of TinNeighbor)
        Dim EdgDic As New Dictionary(Of ULong, List(Of Integer))
        For TriInd As Integer = 0 To TinTri.Length - 1
            For Each EdgKey As ULong In TriSides(TinTri(TriInd))
                If Not EdgDic.ContainsKey(EdgKey) Then EdgDic.Add(EdgKey, New List(Of Integer))
                EdgDic(EdgKey).Add(TriInd)
            Next EdgKey
        Next TriInd

        Dim RetLst As New List(Of TinNeighbor)(TinTri.Length)
        For TriInd As Integer = 0 To TinTri.Length - 1
            Dim NbrVal(2) As Integer
            Dim SidKey As ULong() = TriSides(TinTri(TriInd))
            For SidInd As Integer = 0 To 2
                For Each OthInd As Integer In EdgDic(SidKey(SidInd))
                    If OthInd <> TriInd Then NbrVal(SidInd) = OthInd + 1
                Next OthInd
            Next SidInd
            RetLst.Add(New TinNeighbor With {.Id1 = NbrVal(0), .Id2 = NbrVal(1), .Id3 = NbrVal(2)})
        Next TriInd

        Return RetLst
    End Function

    Private Function TriSides(ByVal CurTri As TinSupport.TinTriangle) As ULong()
        Return New ULong() {SideKey(CurTri.Id1, CurTri.Id2), SideKey(CurTri.Id2, CurTri.Id3), SideKey(CurTri.Id3, CurTri.Id1)}
    End Function

    Private Function SideKey(ByVal IdOne As UInteger, ByVal IdTwo As UInteger) As ULong
        Return CULng(Math.Min(IdOne, IdTwo)) << 32 Or Math.Max(IdOne, IdTwo)
    End Function
#End Region

#Region "Grid Files"
    ''' <summary>
    ''' Reads any grid file GridFile reads into a header and a node array (row, column), rows
    ''' from the south. With HdrOnl set the array is left as it was.
    ''' </summary>
    Public Function ReadGridFile(ByVal FilNam As String, ByRef GrdHdr As GridSupport.GridHeader, ByRef GrdDat(,) As Double, ByVal HdrOnl As Boolean) As Boolean
        Dim RetVal As Boolean = False

        If File.Exists(FilNam) Then
            Dim GrdObj As New GridFile
            GrdObj.Import(FilNam, HdrOnl)

            If GrdObj.IsValid Then
                GrdHdr.HdrStr = GridSupport.GrdIds
                GrdHdr.HdrVer = 1
                GrdHdr.DesStr = GrdObj.Description
                GrdHdr.PrjCod = CInt(Val(GrdObj.ProjectCode))
                GrdHdr.CreNam = GrdObj.Creator
                GrdHdr.DatTim = GrdObj.DateTime
                GrdHdr.EasMin = GrdObj.MinPoint.X : GrdHdr.NorMin = GrdObj.MinPoint.Y : GrdHdr.ElvMin = GrdObj.MinPoint.Z
                GrdHdr.EasMax = GrdObj.MaxPoint.X : GrdHdr.NorMax = GrdObj.MaxPoint.Y : GrdHdr.ElvMax = GrdObj.MaxPoint.Z
                GrdHdr.NumRow = GrdObj.RowCount
                GrdHdr.NumCol = GrdObj.ColumnCount
                GrdHdr.CelWid = GrdObj.CellWidth
                GrdHdr.CelHgt = GrdObj.CellHeight
                GrdHdr.Rotate = GrdObj.Rotation
                GrdHdr.NulVal = GrdObj.NullValue

                If Not HdrOnl Then GrdDat = GrdObj.Elevations

                RetVal = True
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Writes a header and node array through GridFile.Export, GrdOpt picking the .grd format.
    ''' </summary>
    Public Function WriteGridFile(ByVal FilNam As String, ByVal GrdOpt As Integer, ByVal GrdHdr As GridSupport.GridHeader, ByVal GrdDat(,) As Double) As Boolean
        Dim GrdObj As New GridFile
        GrdObj.Description = If(GrdHdr.DesStr, "").Trim
        GrdObj.ProjectCode = GrdHdr.PrjCod.ToString
        GrdObj.Creator = If(GrdHdr.CreNam, "").Trim
        GrdObj.DateTime = GrdHdr.DatTim
        GrdObj.MinPoint = New Point3d(GrdHdr.EasMin, GrdHdr.NorMin, GrdHdr.ElvMin)
        GrdObj.MaxPoint = New Point3d(GrdHdr.EasMax, GrdHdr.NorMax, GrdHdr.ElvMax)
        GrdObj.RowCount = GrdHdr.NumRow
        GrdObj.ColumnCount = GrdHdr.NumCol
        GrdObj.CellWidth = GrdHdr.CelWid
        GrdObj.CellHeight = GrdHdr.CelHgt
        GrdObj.Rotation = GrdHdr.Rotate
        GrdObj.NullValue = GrdHdr.NulVal
        GrdObj.Elevations = GrdDat

        Return GrdObj.Export(FilNam, GrdOpt)
    End Function
#End Region

#Region "Formats"
    ''' <summary>
    ''' Every surface file label that can be imported, grids then TINs.
    ''' </summary>
    Public Function SurImpFmtList() As List(Of String)
        Dim RetLst As New List(Of String)(GridSupport.GrdImportFilters)
        RetLst.AddRange(TinSupport.TinImportFilters)
        Return RetLst
    End Function

    ''' <summary>
    ''' The label of the first import format whose pattern holds the extension, "" when none
    ''' does. Example: ".msg" gives "MapWorks Surface Grid (*.msg)".
    ''' </summary>
    Public Function SurImpFmtDesc(ByVal FilExt As String) As String
        Dim ExtPat As String = "*." & FilExt.TrimStart("."c).ToUpper & ")"
        For Each FmtStr As String In SurImpFmtList()
            If FmtStr.ToUpper.Contains(ExtPat) Then Return FmtStr
        Next FmtStr
        Return ""
    End Function
#End Region

End Module
