Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha
Imports System.IO

''' <summary>
''' Holds a grid DEM: node elevations by row and column. Rows map to northing and columns to
''' easting, both counted from the extents minimum, so node (r, c) sits at (MinX + c * CelWid,
''' MinY + r * CelHgt). Nodes without elevation hold NulVal.
''' </summary>
Public Class GridSurface

#Region "Variables"
    Private _CurNam As String
    Private _CurKey As String

    Private _DesStr As String
    Private _PrjCod As String

    Private _DatTim As Date
    Private _RevNum As Integer
    Private _LnkFil As String

    Private _ExtBox As Extents3d
    Private _NumRow As Integer
    Private _NumCol As Integer
    Private _CelWid As Double
    Private _CelHgt As Double
    Private _NulVal As Double
    Private _ElvDat(,) As Double

    Private _ValSur As Boolean
    Private _ShoPmt As Boolean

    ''' <summary>
    ''' Returned by ElevationAt for a point off the grid or in a cell with a null corner.
    ''' </summary>
    Private Const NoElev As Double = -32767.0
#End Region

#Region "Constructors"
    Public Sub New()
        _CurNam = ""
        _CurKey = ""

        _DesStr = ""
        _PrjCod = ""

        _DatTim = Now
        _RevNum = 0
        _LnkFil = ""

        _ExtBox = New Extents3d
        _NumRow = 0
        _NumCol = 0
        _CelWid = 0.0
        _CelHgt = 0.0
        _NulVal = NoElev
        _ElvDat = New Double(-1, -1) {}

        _ValSur = False
        _ShoPmt = True
    End Sub

    ''' <summary>
    ''' An empty grid of square cells covering ExtBox: the node count is rounded up, so the
    ''' maximum corner may lie up to one cell past the given one. Example: X from 100 to 111
    ''' with 5-unit cells gives 4 columns at 100, 105, 110 and 115. All nodes start null, and
    ''' SurKey serves as key and name until SaveGrid names the grid.
    ''' </summary>
    Public Sub New(ByVal SurKey As String, ByVal ExtBox As Extents3d, ByVal CelSiz As Double)
        Me.New()

        _CurKey = SurKey
        _CurNam = SurKey

        _CelWid = CelSiz
        _CelHgt = CelSiz
        _NumCol = CInt(Math.Ceiling((ExtBox.MaxPoint.X - ExtBox.MinPoint.X) / CelSiz - 0.000001)) + 1
        _NumRow = CInt(Math.Ceiling((ExtBox.MaxPoint.Y - ExtBox.MinPoint.Y) / CelSiz - 0.000001)) + 1

        Dim MinPnt As Point3d = ExtBox.MinPoint
        Dim MaxPnt As New Point3d(MinPnt.X + (_NumCol - 1) * _CelWid, MinPnt.Y + (_NumRow - 1) * _CelHgt, ExtBox.MaxPoint.Z)
        _ExtBox = New Extents3d(MinPnt, MaxPnt)

        ResetNodes()
    End Sub
#End Region

#Region "Properties"
    Public Property Name() As String
        Get
            Return _CurNam
        End Get
        Set(ByVal value As String)
            _CurNam = value
        End Set
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return _CurKey
        End Get
    End Property

    Public Property Description() As String
        Get
            Return _DesStr
        End Get
        Set(ByVal value As String)
            _DesStr = value
        End Set
    End Property

    Public Property PrjCod() As String
        Get
            Return _PrjCod
        End Get
        Set(ByVal value As String)
            _PrjCod = value
        End Set
    End Property

    Public Property DatTim() As Date
        Get
            Return _DatTim
        End Get
        Set(ByVal value As Date)
            _DatTim = value
        End Set
    End Property

    Public Property LinkFile() As String
        Get
            Return _LnkFil
        End Get
        Set(ByVal value As String)
            _LnkFil = value
        End Set
    End Property

    Public Property IsValid() As Boolean
        Get
            Return _ValSur
        End Get
        Set(ByVal value As Boolean)
            _ValSur = value
        End Set
    End Property

    Public ReadOnly Property Extents() As Extents3d
        Get
            Return _ExtBox
        End Get
    End Property

    Public ReadOnly Property NumRow() As Integer
        Get
            Return _NumRow
        End Get
    End Property

    Public ReadOnly Property NumCol() As Integer
        Get
            Return _NumCol
        End Get
    End Property

    Public ReadOnly Property CelWid() As Double
        Get
            Return _CelWid
        End Get
    End Property

    Public ReadOnly Property CelHgt() As Double
        Get
            Return _CelHgt
        End Get
    End Property

    Public ReadOnly Property NulVal() As Double
        Get
            Return _NulVal
        End Get
    End Property

    ''' <summary>
    ''' One quadrangle per cell whose four corners all hold elevations, corners counterclockwise
    ''' from (row, col): (row, col), (row, col+1), (row+1, col+1), (row+1, col).
    ''' </summary>
    Public ReadOnly Property Quadrangles() As List(Of Quadrangle)
        Get
            Dim RetLst As New List(Of Quadrangle)
            For RowCnt As Integer = 0 To _NumRow - 2
                For ColCnt As Integer = 0 To _NumCol - 2
                    If CellValid(RowCnt, ColCnt) Then
                        RetLst.Add(New Quadrangle(NodePoint(RowCnt, ColCnt), NodePoint(RowCnt, ColCnt + 1),
                                                  NodePoint(RowCnt + 1, ColCnt + 1), NodePoint(RowCnt + 1, ColCnt)))
                    End If
                Next ColCnt
            Next RowCnt
            Return RetLst
        End Get
    End Property
#End Region

#Region "Building"
    ''' <summary>
    ''' Each node inside a triangle of TinSur takes the elevation of that triangle's plane.
    ''' Nodes outside every triangle are left as they were. The grid becomes valid and takes the
    ''' TIN's project code.
    ''' </summary>
    Public Sub ApplyTriangulation(ByVal TinSur As TinSurface)
        Dim TinPts As List(Of Point3d) = TinSur.Points
        Dim MinPnt As Point3d = _ExtBox.MinPoint

        For Each TinTri As TinSupport.TinTriangle In TinSur.GetTriangleIds
            Dim PntOne As Point3d = TinPts(TinTri.Id1)
            Dim PntTwo As Point3d = TinPts(TinTri.Id2)
            Dim PntThr As Point3d = TinPts(TinTri.Id3)

            ' DOUBLE AREA, FLAT TRIANGLES ARE SKIPPED
            Dim DblAra As Double = (PntTwo.X - PntOne.X) * (PntThr.Y - PntOne.Y) - (PntTwo.Y - PntOne.Y) * (PntThr.X - PntOne.X)
            If Math.Abs(DblAra) < 0.000000001 Then Continue For

            ' NODE RANGE UNDER THE TRIANGLE
            Dim ColBeg As Integer = Math.Max(0, CInt(Math.Ceiling((Math.Min(PntOne.X, Math.Min(PntTwo.X, PntThr.X)) - MinPnt.X) / _CelWid - 0.000001)))
            Dim ColEnd As Integer = Math.Min(_NumCol - 1, CInt(Math.Floor((Math.Max(PntOne.X, Math.Max(PntTwo.X, PntThr.X)) - MinPnt.X) / _CelWid + 0.000001)))
            Dim RowBeg As Integer = Math.Max(0, CInt(Math.Ceiling((Math.Min(PntOne.Y, Math.Min(PntTwo.Y, PntThr.Y)) - MinPnt.Y) / _CelHgt - 0.000001)))
            Dim RowEnd As Integer = Math.Min(_NumRow - 1, CInt(Math.Floor((Math.Max(PntOne.Y, Math.Max(PntTwo.Y, PntThr.Y)) - MinPnt.Y) / _CelHgt + 0.000001)))

            For RowCnt As Integer = RowBeg To RowEnd
                Dim NodNor As Double = MinPnt.Y + RowCnt * _CelHgt
                For ColCnt As Integer = ColBeg To ColEnd
                    Dim NodEas As Double = MinPnt.X + ColCnt * _CelWid

                    ' BARYCENTRIC WEIGHTS, A NODE ON A SIDE COUNTS AS INSIDE
                    Dim WgtOne As Double = ((PntTwo.X - NodEas) * (PntThr.Y - NodNor) - (PntTwo.Y - NodNor) * (PntThr.X - NodEas)) / DblAra
                    Dim WgtTwo As Double = ((PntThr.X - NodEas) * (PntOne.Y - NodNor) - (PntThr.Y - NodNor) * (PntOne.X - NodEas)) / DblAra
                    Dim WgtThr As Double = 1.0 - WgtOne - WgtTwo
                    If WgtOne >= -0.000000001 AndAlso WgtTwo >= -0.000000001 AndAlso WgtThr >= -0.000000001 Then
                        _ElvDat(RowCnt, ColCnt) = WgtOne * PntOne.Z + WgtTwo * PntTwo.Z + WgtThr * PntThr.Z
                    End If
                Next ColCnt
            Next RowCnt
        Next TinTri

        _PrjCod = TinSur.PrjCod
        SetElevRange()
        _ValSur = True
    End Sub

    ''' <summary>
    ''' Inverse distance weighting: each node takes the mean of the points within InvRad of it
    ''' in plan, each weighted by 1 / distance ^ InvPow. A point on a node gives its own
    ''' elevation, and a node with no point in reach stays null.
    ''' </summary>
    Public Sub ApplyInvDist(ByVal PntLst As List(Of Point3d), ByVal InvRad As Double, ByVal InvPow As Double)
        Dim MinPnt As Point3d = _ExtBox.MinPoint

        For RowCnt As Integer = 0 To _NumRow - 1
            Dim NodNor As Double = MinPnt.Y + RowCnt * _CelHgt
            For ColCnt As Integer = 0 To _NumCol - 1
                Dim NodEas As Double = MinPnt.X + ColCnt * _CelWid
                Dim SumWgt As Double = 0.0
                Dim SumElv As Double = 0.0
                Dim HitElv As Double = 0.0
                Dim HitNod As Boolean = False

                For Each CurPnt As Point3d In PntLst
                    Dim PntDis As Double = Math.Sqrt((CurPnt.X - NodEas) ^ 2 + (CurPnt.Y - NodNor) ^ 2)
                    If PntDis < 0.000001 Then
                        HitElv = CurPnt.Z
                        HitNod = True
                        Exit For
                    ElseIf PntDis <= InvRad Then
                        Dim PntWgt As Double = 1.0 / (PntDis ^ InvPow)
                        SumWgt += PntWgt
                        SumElv += PntWgt * CurPnt.Z
                    End If
                Next CurPnt

                If HitNod Then
                    _ElvDat(RowCnt, ColCnt) = HitElv
                ElseIf SumWgt > 0.0 Then
                    _ElvDat(RowCnt, ColCnt) = SumElv / SumWgt
                Else
                    _ElvDat(RowCnt, ColCnt) = _NulVal
                End If
            Next ColCnt
        Next RowCnt

        SetElevRange()
        _ValSur = True
    End Sub

    ''' <summary>
    ''' BndTyp 1 keeps only the nodes inside the ring and nulls the rest, and BndTyp 2 nulls the
    ''' nodes inside. Rings with fewer than three vertices change nothing.
    ''' </summary>
    Public Sub ApplyBoundary(ByVal BndPts As List(Of Point3d), ByVal BndTyp As Integer)
        If BndPts Is Nothing OrElse BndPts.Count < 3 Then Exit Sub

        Dim MinPnt As Point3d = _ExtBox.MinPoint
        For RowCnt As Integer = 0 To _NumRow - 1
            Dim NodNor As Double = MinPnt.Y + RowCnt * _CelHgt
            For ColCnt As Integer = 0 To _NumCol - 1
                Dim NodEas As Double = MinPnt.X + ColCnt * _CelWid
                Dim NodIns As Boolean = PntInside(NodEas, NodNor, BndPts)

                If (BndTyp = 1 And Not NodIns) Or (BndTyp = 2 And NodIns) Then
                    _ElvDat(RowCnt, ColCnt) = _NulVal
                End If
            Next ColCnt
        Next RowCnt

        SetElevRange()
    End Sub

    ''' <summary>
    ''' Applies each tagged ring in turn, key 1 as an outer and key 2 as an inner boundary.
    ''' </summary>
    Public Sub ApplyBoundaries(ByVal BndCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))))
        If BndCol Is Nothing Then Exit Sub

        For Each KvpBnd As KeyValuePair(Of Integer, List(Of Point3d)) In BndCol
            ApplyBoundary(KvpBnd.Value, KvpBnd.Key)
        Next KvpBnd
    End Sub

    ''' <summary>
    ''' Sets the node nearest in plan to PntLoc to its Z, widening the Z range. Points off the
    ''' grid are ignored.
    ''' </summary>
    Public Sub SetValue(ByVal PntLoc As Point3d)
        Dim ColCnt As Integer = CInt(Math.Round((PntLoc.X - _ExtBox.MinPoint.X) / _CelWid))
        Dim RowCnt As Integer = CInt(Math.Round((PntLoc.Y - _ExtBox.MinPoint.Y) / _CelHgt))

        If RowCnt >= 0 AndAlso RowCnt < _NumRow AndAlso ColCnt >= 0 AndAlso ColCnt < _NumCol Then
            _ElvDat(RowCnt, ColCnt) = PntLoc.Z
            _ExtBox.AddPoint(NodePoint(RowCnt, ColCnt))
        End If
    End Sub
#End Region

#Region "Queries"
    ''' <summary>
    ''' Bilinear interpolation between the four corners of the cell holding ChkPnt. Returns
    ''' -32767.0 off the grid or when a corner is null. Example: corners 10, 12, 14 and 16 give
    ''' 13 at the cell centre.
    ''' </summary>
    Public Function ElevationAt(ByVal ChkPnt As Point3d) As Double
        If _NumRow < 2 Or _NumCol < 2 Then Return NoElev

        Dim ColPos As Double = (ChkPnt.X - _ExtBox.MinPoint.X) / _CelWid
        Dim RowPos As Double = (ChkPnt.Y - _ExtBox.MinPoint.Y) / _CelHgt
        If ColPos < -0.000001 Or RowPos < -0.000001 Or ColPos > _NumCol - 1 + 0.000001 Or RowPos > _NumRow - 1 + 0.000001 Then Return NoElev

        ' THE LAST ROW AND COLUMN BELONG TO THE CELL BEFORE THEM
        Dim ColCnt As Integer = Math.Min(_NumCol - 2, Math.Max(0, CInt(Math.Floor(ColPos))))
        Dim RowCnt As Integer = Math.Min(_NumRow - 2, Math.Max(0, CInt(Math.Floor(RowPos))))
        If Not CellValid(RowCnt, ColCnt) Then Return NoElev

        Dim ColFac As Double = ColPos - ColCnt
        Dim RowFac As Double = RowPos - RowCnt

        Dim ElvLow As Double = _ElvDat(RowCnt, ColCnt) * (1.0 - ColFac) + _ElvDat(RowCnt, ColCnt + 1) * ColFac
        Dim ElvTop As Double = _ElvDat(RowCnt + 1, ColCnt) * (1.0 - ColFac) + _ElvDat(RowCnt + 1, ColCnt + 1) * ColFac

        Return ElvLow * (1.0 - RowFac) + ElvTop * RowFac
    End Function

    ''' <summary>
    ''' The stored value of one node, NulVal included.
    ''' </summary>
    Public Function ElevationAt(ByVal RowInd As Long, ByVal ColInd As Long) As Double
        Return _ElvDat(RowInd, ColInd)
    End Function

    ''' <summary>
    ''' Every node holding an elevation, row by row.
    ''' </summary>
    Public Function GetPoints() As List(Of Point3d)
        Dim RetPts As New List(Of Point3d)
        For RowCnt As Integer = 0 To _NumRow - 1
            For ColCnt As Integer = 0 To _NumCol - 1
                If _ElvDat(RowCnt, ColCnt) <> _NulVal Then RetPts.Add(NodePoint(RowCnt, ColCnt))
            Next ColCnt
        Next RowCnt

        Return RetPts
    End Function

    ''' <summary>
    ''' The nodes holding an elevation inside BoxExt in plan, bounds included.
    ''' </summary>
    Public Function GetPoints(ByVal BoxExt As Extents3d) As List(Of Point3d)
        Dim RetPts As New List(Of Point3d)
        For Each GrdPnt As Point3d In GetPoints()
            If GrdPnt.X >= BoxExt.MinPoint.X AndAlso GrdPnt.X <= BoxExt.MaxPoint.X AndAlso
               GrdPnt.Y >= BoxExt.MinPoint.Y AndAlso GrdPnt.Y <= BoxExt.MaxPoint.Y Then
                RetPts.Add(GrdPnt)
            End If
        Next GrdPnt

        Return RetPts
    End Function

    ''' <summary>
    ''' Contours of the grid cut into two triangles per cell, as TinSurface.ConvertGrid builds
    ''' them, so grid and TIN give the same lines for the same cells.
    ''' </summary>
    Public Function Contours(ByVal ConInt As List(Of Double), Optional ByVal BndCol As List(Of KeyValuePair(Of Integer, List(Of Point3d))) = Nothing) As List(Of List(Of Point3d))
        Dim TmpTin As TinSurface = ToTin()
        Return TmpTin.Contours(ConInt, BndCol)
    End Function

    ''' <summary>
    ''' The ray from PriPnt toward SecPnt against the grid's triangles, with the rules of
    ''' TinSurface.Intersection. Point3d.Origin when nothing is hit.
    ''' </summary>
    Public Function Intersection(ByVal PriPnt As Point3d, ByVal SecPnt As Point3d) As Point3d
        Return ToTin().Intersection(PriPnt, SecPnt)
    End Function

    ''' <summary>
    ''' Keys as TinSurface.StatDict gives them where they apply. The extended statistics count
    ''' the valid and null nodes and give the mean node elevation.
    ''' </summary>
    Public Function StatDict(ByVal ExtPrm As Boolean) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)

        ' COMMON SURFACE PARAMETERS
        RetDic.Add("SurfaceName", _CurNam)
        RetDic.Add("SurfaceType", "GridSurface")
        RetDic.Add("Description", _DesStr)
        RetDic.Add("RevisionNumber", _RevNum.ToString)
        RetDic.Add("RevisionDate", _DatTim.ToString("F"))
        RetDic.Add("MinNorthing", _ExtBox.MinPoint.Y.ToString("F2"))
        RetDic.Add("MinEasting", _ExtBox.MinPoint.X.ToString("F2"))
        RetDic.Add("MaxNorthing", _ExtBox.MaxPoint.Y.ToString("F2"))
        RetDic.Add("MaxEasting", _ExtBox.MaxPoint.X.ToString("F2"))
        RetDic.Add("MinElevation", _ExtBox.MinPoint.Z.ToString("F2"))
        RetDic.Add("MaxElevation", _ExtBox.MaxPoint.Z.ToString("F2"))

        ' GRID PARAMETERS
        RetDic.Add("NumberOfRows", _NumRow.ToString)
        RetDic.Add("NumberOfColumns", _NumCol.ToString)
        RetDic.Add("CellWidth", _CelWid.ToString("F2"))
        RetDic.Add("CellHeight", _CelHgt.ToString("F2"))
        RetDic.Add("NullValue", _NulVal.ToString("F2"))

        ' EXTENDED STATISTICS
        If ExtPrm And _ValSur Then
            Dim ValCnt As Integer = 0
            Dim SumElv As Double = 0.0
            For Each ElvVal As Double In _ElvDat
                If ElvVal <> _NulVal Then
                    ValCnt += 1
                    SumElv += ElvVal
                End If
            Next ElvVal

            RetDic.Add("NumberOfNodes", ValCnt.ToString)
            RetDic.Add("NumberOfNullNodes", (_NumRow * _NumCol - ValCnt).ToString)
            RetDic.Add("MeanElevation", If(ValCnt > 0, SumElv / ValCnt, 0.0).ToString("F2"))
        End If

        ' LAST
        RetDic.Add("CoordSystem", _PrjCod)
        RetDic.Add("LinkedFile", _LnkFil)

        Return RetDic
    End Function

    ''' <summary>
    ''' Cut and fill between this grid (base) and CmpSur, cell by cell over the cells valid on
    ''' both, by the mean of the four corner differences. CmpSur above the base is fill, below
    ''' is cut, and within 0.001 is flat. Both grids must share extents and cell size, as their
    ''' callers build them; otherwise ValRes is False.
    ''' </summary>
    Public Function Volume(ByVal CmpSur As GridSurface) As Triangulation.VolResults
        Dim RetVal As New Triangulation.VolResults

        If _ValSur AndAlso CmpSur.IsValid AndAlso _NumRow = CmpSur.NumRow AndAlso _NumCol = CmpSur.NumCol AndAlso
           Math.Abs(_CelWid - CmpSur.CelWid) < 0.000001 AndAlso Math.Abs(_CelHgt - CmpSur.CelHgt) < 0.000001 Then

            Dim CelAra As Double = _CelWid * _CelHgt
            For RowCnt As Integer = 0 To _NumRow - 2
                For ColCnt As Integer = 0 To _NumCol - 2
                    Dim PriVal As Boolean = CellValid(RowCnt, ColCnt)
                    Dim SecVal As Boolean = CmpSur.CellValid(RowCnt, ColCnt)
                    If PriVal Then RetVal.PriAra += CelAra
                    If SecVal Then RetVal.SecAra += CelAra

                    If PriVal And SecVal Then
                        Dim DifElv As Double = (CmpSur.CellMean(RowCnt, ColCnt) - CellMean(RowCnt, ColCnt))
                        If DifElv > 0.001 Then
                            RetVal.FilVol += DifElv * CelAra
                            RetVal.FilAra += CelAra
                        ElseIf DifElv < -0.001 Then
                            RetVal.CutVol += -DifElv * CelAra
                            RetVal.CutAra += CelAra
                        Else
                            RetVal.FltAra += CelAra
                        End If
                    End If
                Next ColCnt
            Next RowCnt

            RetVal.ValRes = True
        End If

        Return RetVal
    End Function
#End Region

#Region "Storage"
    ''' <summary>
    ''' KeyNam ends in EMB for a grid stored in an Xrecord of the MapWorks dictionary, or in LNK
    ''' for a link to a grid file, as SaveGrid and SaveLink write them: GRD[name]EMB and
    ''' GRD[name]LNK. With HdrOnl set, the node values are not read.
    ''' </summary>
    Public Function LoadGrid(ByVal KeyNam As String, Optional ByVal HdrOnl As Boolean = False) As Boolean
        Dim RetVal As Boolean = False

        If KeyNam.IsValid Then
            Dim NodDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)

            If NodDic.Contains("MapWorks") Then
                Dim SubDic As DBDictionary = NodDic.GetAt("MapWorks").GetObject(OpenMode.ForRead)
                Dim DatTyp As String = Right(KeyNam, 3)

                If SubDic.Contains(KeyNam) AndAlso DatTyp = "EMB" Then
                    Dim BldDay As Date = Now
                    If _ShoPmt Then
                        EchoString(ActEdt, "DS> Reading GRID from Drawing ... ", False)
                    End If

                    ' Fields in the order SaveGrid writes them. Field 0, the GRDHDR1 tag, and
                    ' field 1, the save stamp, are skipped.
                    Using SurXrc As Xrecord = SubDic.GetAt(KeyNam).GetObject(OpenMode.ForRead)
                        Dim DatFld As Array = SurXrc.Data.AsArray
                        Dim DatAvl As Integer = 2

                        _DesStr = CStr(DatFld(DatAvl).Value) : DatAvl += 1
                        _PrjCod = CStr(DatFld(DatAvl).Value) : DatAvl += 1
                        _DatTim = DatFld(DatAvl).Value.ToString.ToDate : DatAvl += 1

                        Dim ExtVal(5) As Double
                        For ExtCnt As Integer = 0 To 5
                            ExtVal(ExtCnt) = DatFld(DatAvl).Value : DatAvl += 1
                        Next ExtCnt
                        _ExtBox = New Extents3d(New Point3d(ExtVal(0), ExtVal(1), ExtVal(2)), New Point3d(ExtVal(3), ExtVal(4), ExtVal(5)))

                        ' GRID DEFINITION, AFTER THE GRDDEF1 TAG
                        DatAvl += 1
                        _NumRow = DatFld(DatAvl).Value : DatAvl += 1
                        _NumCol = DatFld(DatAvl).Value : DatAvl += 1
                        _CelWid = DatFld(DatAvl).Value : DatAvl += 1
                        _CelHgt = DatFld(DatAvl).Value : DatAvl += 1
                        _NulVal = DatFld(DatAvl).Value : DatAvl += 1

                        ' NODE VALUES ROW BY ROW, AFTER THE GRDELV1 TAG
                        DatAvl += 1
                        If Not HdrOnl Then
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                            For RowCnt As Integer = 0 To _NumRow - 1
                                For ColCnt As Integer = 0 To _NumCol - 1
                                    _ElvDat(RowCnt, ColCnt) = DatFld(DatAvl).Value : DatAvl += 1
                                Next ColCnt
                            Next RowCnt
                        End If

                        _CurNam = KeyNam.Extract("[", "]")
                        _CurKey = KeyNam
                        _LnkFil = ""

                        If Not HdrOnl Then _ValSur = True
                    End Using

                    If _ShoPmt Then
                        EchoString(ActEdt, "DS> Reading GRID from Drawing ... " & Now.Subtract(BldDay).TotalSeconds.ToString("0.000") & " Seconds.", True)
                    End If
                    RetVal = True

                ElseIf SubDic.Contains(KeyNam) AndAlso DatTyp = "LNK" Then
                    Dim LnkFil As String = ""
                    Using SurXrc As Xrecord = SubDic.GetAt(KeyNam).GetObject(OpenMode.ForRead)
                        LnkFil = SurXrc.Data.AsArray(1).Value.ToString
                    End Using

                    ' EXPAND RELATIVE PATH
                    If IsRelativeName(LnkFil) Then LnkFil = GetRelativeRev(DwgFull(ActEdt), LnkFil)

                    If File.Exists(LnkFil) Then
                        RetVal = LoadFile(LnkFil)
                        _DatTim = File.GetLastWriteTime(LnkFil)
                        _CurNam = KeyNam.Extract("[", "]")
                        _CurKey = KeyNam
                        _LnkFil = LnkFil
                    End If
                End If
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Stores the grid in the drawing under GRD[name]EMB, the name taken from SurNam when
    ''' given. Nothing is written unless the grid is valid and named.
    ''' </summary>
    Public Function SaveGrid(Optional ByVal SurNam As String = "") As Boolean
        Dim RetVal As Boolean = False

        If SurNam.IsValid Then _CurNam = SurNam

        If _ValSur And _CurNam.IsValid Then
            Dim BegTim As Date = Now
            SetElevRange()
            EchoString(ActEdt, "DS> Saving GRID in Drawing ... ", False)

            ' Tag, save stamp, description, project code, build date, six extent values,
            ' GRDDEF1, rows, columns, cell width and height, null value, GRDELV1, then one real
            ' per node row by row. This is the order LoadGrid reads.
            Dim DcoLst As New List(Of TypedValue)(_NumRow * _NumCol + 20)
            DcoLst.Add(New TypedValue(1000, "GRDHDR1"))
            DcoLst.Add(New TypedValue(1000, Now.ToString("yyyyMMddHHmmss")))
            DcoLst.Add(New TypedValue(1000, If(_DesStr, "").Trim))
            DcoLst.Add(New TypedValue(1000, If(_PrjCod, "")))
            DcoLst.Add(New TypedValue(1000, _DatTim.ToString("yyyyMMddHHmmss")))

            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.X))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.Y))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MinPoint.Z))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.X))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.Y))
            DcoLst.Add(New TypedValue(1040, _ExtBox.MaxPoint.Z))

            DcoLst.Add(New TypedValue(1000, "GRDDEF1"))
            DcoLst.Add(New TypedValue(1071, _NumRow))
            DcoLst.Add(New TypedValue(1071, _NumCol))
            DcoLst.Add(New TypedValue(1040, _CelWid))
            DcoLst.Add(New TypedValue(1040, _CelHgt))
            DcoLst.Add(New TypedValue(1040, _NulVal))

            DcoLst.Add(New TypedValue(1000, "GRDELV1"))
            For RowCnt As Integer = 0 To _NumRow - 1
                For ColCnt As Integer = 0 To _NumCol - 1
                    DcoLst.Add(New TypedValue(1040, _ElvDat(RowCnt, ColCnt)))
                Next ColCnt
            Next RowCnt

            Dim ObjKey As String = "GRD[" & _CurNam & "]EMB"
            XRecordSet(ActDbs, "MapWorks", ObjKey, New ResultBuffer(DcoLst.ToArray))
            _CurKey = ObjKey

            EchoString(ActEdt, "DS> Saving GRID in Drawing ... " & Now.Subtract(BegTim).TotalSeconds.ToString("0.000") & " Seconds.", True)
            RetVal = True
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Stores only the file path, under GRD[file name]LNK. LoadGrid resolves a relative path
    ''' against the drawing. Always returns True.
    ''' </summary>
    Public Function SaveLink(ByVal FilNam As String) As Boolean
        Dim NewDat As New ResultBuffer
        NewDat.Add(New TypedValue(1000, "GRDLNK1"))
        NewDat.Add(New TypedValue(1000, FilNam))

        Dim ObjKey As String = "GRD[" & Path.GetFileNameWithoutExtension(FilNam) & "]LNK"
        XRecordSet(ActDbs, "MapWorks", ObjKey, NewDat)
        NewDat.Dispose()

        Return True
    End Function

    ''' <summary>
    ''' Reads any grid file GridFile reads. On success the nodes are replaced, the name becomes
    ''' the file name without its extension, and the grid is valid.
    ''' </summary>
    Public Function LoadFile(ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False

        If File.Exists(FilNam) Then
            Dim GrdFil As New GridFile
            GrdFil.Import(FilNam, False)

            If GrdFil.IsValid AndAlso GrdFil.Elevations IsNot Nothing Then
                _NumRow = GrdFil.RowCount
                _NumCol = GrdFil.ColumnCount
                _CelWid = GrdFil.CellWidth
                _CelHgt = GrdFil.CellHeight
                _NulVal = GrdFil.NullValue
                _DesStr = If(GrdFil.Description, "").Trim
                _PrjCod = GrdFil.ProjectCode
                _DatTim = GrdFil.DateTime

                ' NODE ARRAY SIZED TO THE GRID, WHATEVER THE READER ALLOCATED
                Dim FilDat(,) As Double = GrdFil.Elevations
                ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                For RowCnt As Integer = 0 To _NumRow - 1
                    For ColCnt As Integer = 0 To _NumCol - 1
                        _ElvDat(RowCnt, ColCnt) = FilDat(RowCnt, ColCnt)
                    Next ColCnt
                Next RowCnt

                Dim MinPnt As Point3d = GrdFil.MinPoint
                _ExtBox = New Extents3d(New Point3d(MinPnt.X, MinPnt.Y, 0.0), New Point3d(MinPnt.X + (_NumCol - 1) * _CelWid, MinPnt.Y + (_NumRow - 1) * _CelHgt, 0.0))
                SetElevRange()

                _CurNam = Path.GetFileNameWithoutExtension(FilNam)
                _ValSur = True
                RetVal = True
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Writes a valid grid in the format of the file extension, OutOpt choosing among the .grd
    ''' formats as GridSupport.GrdOutputOption gives it.
    ''' </summary>
    Public Function SaveFile(ByVal FilNam As String, Optional ByVal OutOpt As Integer = 0) As Boolean
        Dim RetVal As Boolean = False

        If _ValSur Then
            Dim GrdFil As New GridFile
            GrdFil.RowCount = _NumRow
            GrdFil.ColumnCount = _NumCol
            GrdFil.CellWidth = _CelWid
            GrdFil.CellHeight = _CelHgt
            GrdFil.NullValue = _NulVal
            GrdFil.Description = _DesStr
            GrdFil.ProjectCode = _PrjCod
            GrdFil.DateTime = _DatTim
            GrdFil.MinPoint = _ExtBox.MinPoint
            GrdFil.MaxPoint = _ExtBox.MaxPoint
            GrdFil.Elevations = _ElvDat

            RetVal = GrdFil.Export(FilNam, OutOpt)
        End If

        Return RetVal
    End Function
#End Region

#Region "Private"
    Private Sub ResetNodes()
        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
        For RowCnt As Integer = 0 To _NumRow - 1
            For ColCnt As Integer = 0 To _NumCol - 1
                _ElvDat(RowCnt, ColCnt) = _NulVal
            Next ColCnt
        Next RowCnt
    End Sub

    Private Function NodePoint(ByVal RowCnt As Integer, ByVal ColCnt As Integer) As Point3d
        Return New Point3d(_ExtBox.MinPoint.X + ColCnt * _CelWid, _ExtBox.MinPoint.Y + RowCnt * _CelHgt, _ElvDat(RowCnt, ColCnt))
    End Function

    Private Function CellValid(ByVal RowCnt As Integer, ByVal ColCnt As Integer) As Boolean
        Return _ElvDat(RowCnt, ColCnt) <> _NulVal AndAlso _ElvDat(RowCnt, ColCnt + 1) <> _NulVal AndAlso
               _ElvDat(RowCnt + 1, ColCnt) <> _NulVal AndAlso _ElvDat(RowCnt + 1, ColCnt + 1) <> _NulVal
    End Function

    Private Function CellMean(ByVal RowCnt As Integer, ByVal ColCnt As Integer) As Double
        Return (_ElvDat(RowCnt, ColCnt) + _ElvDat(RowCnt, ColCnt + 1) + _ElvDat(RowCnt + 1, ColCnt) + _ElvDat(RowCnt + 1, ColCnt + 1)) / 4.0
    End Function

    ''' <summary>
    ''' Sets the Z range of the extents from the nodes holding elevations, 0 to 0 when none do.
    ''' </summary>
    Private Sub SetElevRange()
        Dim MinElv As Double = Double.MaxValue
        Dim MaxElv As Double = Double.MinValue
        For Each ElvVal As Double In _ElvDat
            If ElvVal <> _NulVal Then
                MinElv = Math.Min(MinElv, ElvVal)
                MaxElv = Math.Max(MaxElv, ElvVal)
            End If
        Next ElvVal
        If MinElv > MaxElv Then MinElv = 0.0 : MaxElv = 0.0

        _ExtBox = New Extents3d(New Point3d(_ExtBox.MinPoint.X, _ExtBox.MinPoint.Y, MinElv), New Point3d(_ExtBox.MaxPoint.X, _ExtBox.MaxPoint.Y, MaxElv))
    End Sub

    ''' <summary>
    ''' Even-odd test in plan; the ring may be open or closed.
    ''' </summary>
    Private Shared Function PntInside(ByVal PntEas As Double, ByVal PntNor As Double, ByVal BndPts As List(Of Point3d)) As Boolean
        Dim RetVal As Boolean = False
        Dim PrvInd As Integer = BndPts.Count - 1
        For CurInd As Integer = 0 To BndPts.Count - 1
            Dim CurPnt As Point3d = BndPts(CurInd)
            Dim PrvPnt As Point3d = BndPts(PrvInd)
            If (CurPnt.Y > PntNor) <> (PrvPnt.Y > PntNor) Then
                Dim CrsEas As Double = CurPnt.X + (PntNor - CurPnt.Y) * (PrvPnt.X - CurPnt.X) / (PrvPnt.Y - CurPnt.Y)
                If PntEas < CrsEas Then RetVal = Not RetVal
            End If
            PrvInd = CurInd
        Next CurInd

        Return RetVal
    End Function

    ''' <summary>
    ''' The grid as a TIN of two triangles per cell, messages off.
    ''' </summary>
    Private Function ToTin() As TinSurface
        Dim TmpTin As New TinSurface
        TmpTin.ShowProgress = False
        TmpTin.ShowPrompt(False)
        TmpTin.ConvertGrid(Me)

        Return TmpTin
    End Function
#End Region

End Class
