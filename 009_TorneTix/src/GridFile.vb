Option Explicit On

Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Holds one regular elevation grid: plan extents, cell width and height, row and column counts, a
''' null marker and a 2-D array indexed (row, column). Row 0 is the minimum northing and column 0
''' the minimum easting. Import fills the grid from a file format chosen by extension. Points,
''' GetLinkData, WritePoints and GridNodePnt place cell (I,J) at MinEas + J*CellWidth, MinNor +
''' I*CellHeight.
''' </summary>
Public Class GridFile
    Public Property CellHeight As Double
        Get
            Return _CelHgt
        End Get
        Set(value As Double)
            _CelHgt = value
        End Set
    End Property
    Public Property CellWidth As Double
        Get
            Return _CelWid
        End Get
        Set(value As Double)
            _CelWid = value
        End Set
    End Property
    Public Property ColumnCount As Integer 'Meridian Columns (Eastings)
        Get
            Return _NumCol
        End Get
        Set(value As Integer)
            _NumCol = value
        End Set
    End Property
    Public Property Creator As String
        Get
            Return _CreNam
        End Get
        Set(value As String)
            _CreNam = value
        End Set
    End Property
    Public Property DateTime As DateTime
        Get
            Return _DatTim
        End Get
        Set(value As DateTime)
            _DatTim = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return _DesStr
        End Get
        Set(value As String)
            _DesStr = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the live array, so changes a caller makes to it change this grid. The
    ''' setter does not update RowCount or ColumnCount, so those must be kept in step with the
    ''' array's bounds by hand.
    ''' </summary>
    Public Property Elevations As Double(,)
        Get
            Return _ElvDat
        End Get
        Set(value As Double(,))
            _ElvDat = value
        End Set
    End Property
    Public Property ElevUnits As Integer
        Get
            Return _VerUni
        End Get
        Set(value As Integer)
            _VerUni = value
        End Set
    End Property
    ''' <summary>
    ''' Built from the stored min/max fields. Until Import, MinPoint/MaxPoint or SetElevRange sets
    ''' them, the mins hold Double.MaxValue and the maxes hold Double.MinValue.
    ''' </summary>
    ReadOnly Property Extents As Extents3d
        Get
            Dim MinPnt As New Point3d(_MinEas, _MinNor, _MinElv)
            Dim MaxPnt As New Point3d(_MaxEas, _MaxNor, _MaxElv)
            Return New Extents3d(MinPnt, MaxPnt)
        End Get
    End Property
    ''' <summary>
    ''' Appends to the caller's lists rather than replacing them. Point indexes are taken from
    ''' PntLst.Count after each Add, so triangles stay correct even when PntLst already holds
    ''' points. Each TinTriangle Id refers to a position in PntLst.
    ''' </summary>
    Sub GetLinkData(ByRef PntLst As List(Of Point3d), ByRef TriLst As List(Of TinSupport.TinTriangle))
        ' Maps every cell to the index of its point in PntLst, or -1 when the cell holds the null
        ' value. The triangle pass below reads only this map, not the elevations.
        Dim PntInd(_NumRow - 1, _NumCol - 1) As Integer
        For I As Long = 0 To _NumRow - 1
            Dim CurNor = _MinNor + (I * _CelHgt)
            For J As Long = 0 To _NumCol - 1
                Dim CurEas = _MinEas + (J * _CelWid)
                ' Exact equality with _NulVal decides which cells are missing. Any other value,
                ' however extreme, becomes a point.
                If _ElvDat(I, J) <> _NulVal Then
                    PntLst.Add(New Point3d(CurEas, CurNor, _ElvDat(I, J)))
                    PntInd(I, J) = PntLst.Count - 1
                Else
                    PntInd(I, J) = -1
                End If
            Next
        Next
        Call ProgressInit(ActEdt, "Building Tin: ", _NumRow)
        'Now We Build Triangles from Knowledge of Grid
        For I As UInt32 = 0 To _NumRow - 2
            For J As UInt32 = 0 To _NumCol - 2
                ' Suffixes are row-offset then column-offset: 01 is one row north of 00, and 10 is
                ' one column east. For I=2, J=5 the corners are cells (2,5), (3,5), (3,6) and
                ' (2,6).
                Dim NdeInd00 = PntInd(I + 0, J + 0)
                Dim NdeInd01 = PntInd(I + 1, J + 0)
                Dim NdeInd11 = PntInd(I + 1, J + 1)
                Dim NdeInd10 = PntInd(I + 0, J + 1)
                Dim Val00 = CBool(IIf(NdeInd00 > -1, True, False))
                Dim Val01 = CBool(IIf(NdeInd01 > -1, True, False))
                Dim Val11 = CBool(IIf(NdeInd11 > -1, True, False))
                Dim Val10 = CBool(IIf(NdeInd10 > -1, True, False))
                'Next We Need to Figure Out what Triangles to Cut
                Dim GenTri1 As Boolean = False
                Dim GenTri2 As Boolean = False
                Dim GenTri3 As Boolean = False
                Dim GenTri4 As Boolean = False

                ' With all four corners present, the square is split along the 00–11 diagonal into
                ' triangles 1 and 2. Otherwise a triangle is cut only when exactly three corners
                ' are present, and then exactly one of the four tests holds. Example: 00, 01 and
                ' 10 present and 11 null gives only triangle 3. With two or fewer corners the
                ' square is left open.
                If Val00 And Val01 And Val11 And Val10 Then
                    GenTri1 = True
                    GenTri2 = True
                Else
                    If Val00 And Val01 And Val11 Then GenTri1 = True
                    If Val00 And Val11 And Val10 Then GenTri2 = True
                    If Val00 And Val01 And Val10 Then GenTri3 = True
                    If Val01 And Val11 And Val10 Then GenTri4 = True
                End If

                'Now Create Triangles
                If GenTri1 Then
                    ' Every triangle here lists its corners clockwise in plan when CellWidth and
                    ' CellHeight are positive. Triangle 1 is (0,0), (0,1), (1,1) in cell units,
                    ' and its cross product (0,1)×(1,1) = -1. Triangles 2, 3 and 4 give -1 the
                    ' same way.
                    Dim CurTri As New TinSupport.TinTriangle
                    CurTri.Id1 = CUInt(NdeInd00)
                    CurTri.Id2 = CUInt(NdeInd01)
                    CurTri.Id3 = CUInt(NdeInd11)
                    TriLst.Add(CurTri)
                End If
                If GenTri2 Then
                    Dim CurTri As New TinSupport.TinTriangle
                    CurTri.Id1 = CUInt(NdeInd00)
                    CurTri.Id2 = CUInt(NdeInd11)
                    CurTri.Id3 = CUInt(NdeInd10)
                    TriLst.Add(CurTri)
                End If
                If GenTri3 Then
                    Dim CurTri As New TinSupport.TinTriangle
                    CurTri.Id1 = CUInt(NdeInd00)
                    CurTri.Id2 = CUInt(NdeInd01)
                    CurTri.Id3 = CUInt(NdeInd10)
                    TriLst.Add(CurTri)
                End If
                If GenTri4 Then
                    Dim CurTri As New TinSupport.TinTriangle
                    CurTri.Id1 = CUInt(NdeInd01)
                    CurTri.Id2 = CUInt(NdeInd11)
                    CurTri.Id3 = CUInt(NdeInd10)
                    TriLst.Add(CurTri)
                End If
            Next
            ' Progress advances once per row of squares, so the bar counts rows, not triangles.
            Call ProgressBump(ActEdt)
        Next
        Call ProgressStop(ActEdt)
    End Sub
    ''' <summary>
    ''' Only Import sets this flag true. Points and WritePoints return an empty list or write
    ''' nothing while it is false.
    ''' </summary>
    ReadOnly Property IsValid As Boolean
        Get
            Return _ValSur
        End Get
    End Property
    ''' <summary>
    ''' The setter copies the three coordinates into separate fields. It does not change row or
    ''' column counts or cell sizes, so those stay as they were.
    ''' </summary>
    Property MinPoint As Point3d
        Get
            Return New Point3d(_MinEas, _MinNor, _MinElv)
        End Get
        Set(value As Point3d)
            _MinEas = value.X
            _MinNor = value.Y
            _MinElv = value.Z
        End Set
    End Property
    Property MaxPoint As Point3d
        Get
            Return New Point3d(_MaxEas, _MaxNor, _MaxElv)
        End Get
        Set(value As Point3d)
            _MaxEas = value.X
            _MaxNor = value.Y
            _MaxElv = value.Z
        End Set
    End Property
    ''' <summary>
    ''' _DatTim defaults to the time the object is created. Cell sizes start at 0, so coordinates
    ''' collapse onto the origin until a size is set.
    ''' </summary>
    Private _CreNam As String = "", _DesStr As String = "", _PrjCod As String = "", _DatTim As DateTime = Now, _CelWid As Double = 0, _CelHgt As Double = 0
    ''' <summary>
    ''' _NulVal starts at -32767, which is kept by any import path that does not read or assign its
    ''' own null value. _RotAng is only stored and returned; the point coordinates computed in this
    ''' class do not use it.
    ''' </summary>
    Private _NumCol As Integer = 0, _NumRow As Integer = 0, _NulVal As Double = -32767, _RotAng As Double = 0, _ElvDat(,) As Double = Nothing, _ValSur As Boolean = False
    ''' <summary>
    ''' Minimums start at Double.MaxValue and maximums at Double.MinValue, so the first
    ''' Math.Min/Math.Max against a real value replaces them. Import's closing block treats these
    ''' starting values as "not yet known".
    ''' </summary>
    Private _HorUni As Integer = 0, _VerUni As Integer = 0, _MinEas As Double = Double.MaxValue, _MinNor As Double = Double.MaxValue, _MinElv As Double = Double.MaxValue, _MaxEas As Double = Double.MinValue, _MaxNor As Double = Double.MinValue, _MaxElv As Double = Double.MinValue
    Property NullValue As Double
        Get
            Return _NulVal
        End Get
        Set(value As Double)
            _NulVal = value
        End Set
    End Property
    Property PlanUnits As Integer
        Get
            Return _HorUni
        End Get
        Set(value As Integer)
            _HorUni = value
        End Set
    End Property
    ''' <summary>
    ''' Returns non-null nodes whose easting and northing fall inside LimExt, with both bounds
    ''' inclusive; LimExt's Z range is ignored. A row whose northing is outside the limits is
    ''' skipped without visiting its columns. An invalid grid yields an empty list.
    ''' </summary>
    ReadOnly Property Points(LimExt As Extents3d) As List(Of Point3d)
        Get
            If _ValSur Then
                Dim PntLst As New List(Of Point3d)
                For I As UInt32 = 0 To _NumRow - 1
                    Dim CurNor As Double = _MinNor + (I * _CelHgt)
                    If CurNor >= LimExt.MinPoint.Y And CurNor <= LimExt.MaxPoint.Y Then
                        For J As UInt32 = 0 To _NumCol - 1
                            Dim CurEas As Double = _MinEas + (J * _CelWid)
                            If CurEas >= LimExt.MinPoint.X And CurEas <= LimExt.MaxPoint.X Then
                                If _ElvDat(I, J) <> _NulVal Then PntLst.Add(New Point3d(CurEas, CurNor, _ElvDat(I, J)))
                            End If
                        Next
                    End If
                Next
                Return PntLst
            Else
                Return New List(Of Point3d)
            End If
        End Get
    End Property
    ''' <summary>
    ''' StpVal thins the grid by taking every StpVal-th row and column, each starting at 0. Example:
    ''' 5 rows with StpVal 2 reads rows 0, 2 and 4. Coordinates still come from the true indexes, so
    ''' thinned points keep their real positions.
    ''' </summary>
    ReadOnly Property Points(Optional StpVal As Integer = 1) As List(Of Point3d)
        Get
            If _ValSur Then
                Dim PntLst As New List(Of Point3d)
                For I As UInt32 = 0 To _NumRow - 1 Step StpVal
                    Dim CurNor As Double = _MinNor + (I * _CelHgt)
                    For J As UInt32 = 0 To _NumCol - 1 Step StpVal
                        If _ElvDat(I, J) <> _NulVal Then
                            Dim CurEas As Double = _MinEas + (J * _CelWid)
                            PntLst.Add(New Point3d(CurEas, CurNor, _ElvDat(I, J)))
                        End If
                    Next
                Next
                Return PntLst
            Else
                Return New List(Of Point3d)
            End If
        End Get
    End Property
    Property ProjectCode As String
        Get
            Return _PrjCod
        End Get
        Set(value As String)
            _PrjCod = value
        End Set
    End Property
    ''' <summary>
    ''' Reallocates the array from the current RowCount and ColumnCount, discarding earlier
    ''' contents, so both counts must be set first. Import calls this to prefill a grid with the
    ''' null value before scattering tiles into it.
    ''' </summary>
    Public Sub ResetElevData(SetVal As Double)
        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
        For I = 0 To _NumRow - 1
            For J = 0 To _NumCol - 1
                _ElvDat(I, J) = SetVal
            Next
        Next
    End Sub
    Property Rotation As Double
        Get
            Return _RotAng
        End Get
        Set(value As Double)
            _RotAng = value
        End Set
    End Property
    Property RowCount As Integer 'Lattitude Rows (Northings)
        Get
            Return _NumRow
        End Get
        Set(value As Integer)
            _NumRow = value
        End Set
    End Property
    ''' <summary>
    ''' Sets only the vertical range. Import's closing block rescans elevations only when one of
    ''' these still holds its starting sentinel.
    ''' </summary>
    Sub SetElevRange(MinElv As Double, MaxElv As Double)
        _MinElv = MinElv
        _MaxElv = MaxElv
    End Sub
    ''' <summary>
    ''' Writes one easting, northing, elevation triple of doubles per non-null cell, row by row from
    ''' row 0. There is no header or count, so a reader must take the file length divided by the
    ''' triple size. FileMode.Create truncates any existing file. Nothing is written when IsValid is
    ''' false.
    ''' </summary>
    Sub WritePoints(FilNam As String)
        If _ValSur Then
            Using Rdr As New BinaryWriter(File.Open(FilNam, FileMode.Create))
                For I As UInt32 = 0 To _NumRow - 1
                    Dim CurNor As Double = _MinNor + (I * _CelHgt)
                    For J As UInt32 = 0 To _NumCol - 1
                        If _ElvDat(I, J) <> _NulVal Then
                            Dim CurEas As Double = _MinEas + (J * _CelWid)
                            Call WriteDouble(Rdr, CurEas, 1)
                            Call WriteDouble(Rdr, CurNor, 1)
                            Call WriteDouble(Rdr, _ElvDat(I, J), 1)
                        End If
                    Next
                Next
                Rdr.Close()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Loads header and, unless HdrOnl is set, elevation data from FilNam, picking a parser by file
    ''' extension. The thread culture is switched to en-US so that CDbl, CInt and the string helpers
    ''' parse '.' as the decimal mark, and the earlier culture is put back at the end. Most parsers
    ''' set _ValSur; the shared block after the Select then derives any extents or elevation range
    ''' still unset.
    ''' </summary>
    Sub Import(FilNam As String, Optional HdrOnl As Boolean = False)
        Dim LocCultur = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        ' Extension matching is case-insensitive because of ToUpper.
        Select Case IO.Path.GetExtension(FilNam).ToUpper
            Case ".ADF"
                Dim MsgStr As String = ""
                ' FilNam names the data file. The boundary, header, tile index and statistics
                ' files are looked for under fixed names in the same directory.
                Dim FilNamBnd As String = IO.Path.GetDirectoryName(FilNam) & "\dblbnd.adf"
                Dim FilNamHdr As String = IO.Path.GetDirectoryName(FilNam) & "\hdr.adf"
                Dim FilNamIdx As String = IO.Path.GetDirectoryName(FilNam) & "\w001001x.adf"
                Dim FilNamSta As String = IO.Path.GetDirectoryName(FilNam) & "\sta.adf"
                ' Each test overwrites MsgStr, so when several companions are missing only the
                ' last one tested is reported.
                If Not IO.File.Exists(FilNamBnd) Then MsgStr = "Boundary File Not Found!"
                If Not IO.File.Exists(FilNamHdr) Then MsgStr = "Header Data File Not Found!"
                If Not IO.File.Exists(FilNamIdx) Then MsgStr = "Tile Index File Not Found!"
                If Not IO.File.Exists(FilNamSta) Then MsgStr = "Statistics File Not Found!"
                ' The Else branch near the end of this case echoes MsgStr as the error.
                If SupExtStrings.IsInvalid(MsgStr) Then
                    _PrjCod = Project.FindProjection(FilNam)
                    Dim MapCol As Integer, MapRow As Integer, ElvDatTyp As Integer
                    ' Reads the header at fixed offsets with Seek skips between them. It takes the
                    ' elevation data type, the cell width and height, and the tile width and
                    ' height in cells (MapCol, MapRow).
                    Using Rdr As New BinaryReader(File.Open(FilNamHdr, FileMode.Open, FileAccess.Read))
                        Dim StrInp = New String(Rdr.ReadChars(8))
                        Rdr.BaseStream.Seek(8, SeekOrigin.Current)
                        ElvDatTyp = ReadInt32(Rdr, True)
                        Rdr.BaseStream.Seek(236, SeekOrigin.Current)
                        _CelWid = ReadDouble(Rdr, True)
                        _CelHgt = ReadDouble(Rdr, True)
                        Rdr.BaseStream.Seek(16, SeekOrigin.Current)
                        Dim BltCol As Integer = ReadInt32(Rdr, True), BltRow As Integer = ReadInt32(Rdr, True)
                        MapCol = ReadInt32(Rdr, True)
                        Rdr.BaseStream.Seek(4, SeekOrigin.Current)
                        MapRow = ReadInt32(Rdr, True)
                        Rdr.Close()
                    End Using
                    ' The bounds file supplies the plan extents. The counts below divide each
                    ' extent by the cell size and round with CInt: a 1000-wide extent with 10-wide
                    ' cells gives 100 columns.
                    Using Rdr As New BinaryReader(File.Open(FilNamBnd, FileMode.Open, FileAccess.Read))
                        _MinEas = ReadDouble(Rdr, True)
                        _MinNor = ReadDouble(Rdr, True)
                        _MaxEas = ReadDouble(Rdr, True)
                        _MaxNor = ReadDouble(Rdr, True)
                        Rdr.Close()
                    End Using
                    _NumCol = CInt((_MaxEas - _MinEas) / _CelWid)
                    _NumRow = CInt((_MaxNor - _MinNor) / _CelHgt)
                    ' The statistics file supplies the elevation range. It is used again after the
                    ' tiles are read to null out values that fall outside it.
                    Using Rdr As New BinaryReader(File.Open(FilNamSta, FileMode.Open, FileAccess.Read))
                        _MinElv = ReadDouble(Rdr, True)
                        _MaxElv = ReadDouble(Rdr, True)
                        Rdr.Close()
                    End Using
                    ' Exit Select skips both the grid read and the setting of _ValSur, so the
                    ' closing block after the Select does not run for a header-only read of this
                    ' format.
                    If HdrOnl Then Exit Select
                    ' Only data type 2 is read, as big-endian 4-byte singles. Any other type
                    ' produces a message and leaves the grid unset.
                    If ElvDatTyp = 2 Then
                        ' The grid is prefilled with the null value, so cells covered by empty
                        ' tiles, or by no tile at all, stay null.
                        ResetElevData(_NulVal)
                        Dim TileDct As New Dictionary(Of Integer, Integer)
                        ' After its fixed header the index file is a run of (offset, size) Int32
                        ' pairs, one per tile, in tile order. The stored offset is doubled to get
                        ' the byte position used by the Seek below. A tile with size 0 or less is
                        ' marked -1 and skipped later.
                        Using Rdr As New BinaryReader(File.Open(FilNamIdx, FileMode.Open, FileAccess.Read))
                            Dim StrInp = New String(Rdr.ReadChars(8))
                            Rdr.BaseStream.Seek(16, SeekOrigin.Current)
                            Dim BltCol As Integer = ReadInt32(Rdr, True)
                            Rdr.BaseStream.Seek(72, SeekOrigin.Current)
                            While Rdr.BaseStream.Position < Rdr.BaseStream.Length
                                Dim CurOfs As Integer = ReadInt32(Rdr, True)
                                Dim CurSiz = ReadInt32(Rdr, True)
                                TileDct.Add(TileDct.Count, CInt(IIf(CurSiz > 0, CurOfs * 2, -1)))
                            End While
                            Rdr.Close()
                        End Using
                        Dim TilOfsLst As New List(Of Integer)
                        For Each kvp In TileDct
                            TilOfsLst.Add(kvp.Value)
                        Next
                        Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            Rdr.BaseStream.Seek(0, SeekOrigin.Begin)
                            Dim StrInp = New String(Rdr.ReadChars(8))
                            Rdr.BaseStream.Seek(16, SeekOrigin.Current)
                            Dim BltCol As Integer = ReadInt32(Rdr, True)
                            Rdr.BaseStream.Seek(72, SeekOrigin.Current)
                            Dim TilNum As Integer = 0
                            ' Ceiling division gives tiles per row: 1000 columns in 256-wide tiles
                            ' gives (1000 + 255) \ 256 = 4. The row count of tiles is the number
                            ' of index entries divided by that.
                            Dim TilColCnt As Integer = (_NumCol + MapCol - 1) \ MapCol
                            Dim TilRowCnt As Integer = TileDct.Count \ TilColCnt
                            Dim ElvVal As Single = 0
                            Call ProgressInit(ActEdt, "Extracting: ", TilRowCnt)
                            For i = 0 To TilRowCnt - 1
                                Dim RowStrInd As Integer = i * MapRow
                                For j = 0 To TilColCnt - 1
                                    Dim ColStrInd As Integer = j * MapCol
                                    ' An empty tile still advances TilNum, keeping the tile
                                    ' numbering in row-major order across the grid.
                                    If TilOfsLst(TilNum) < 0 Then TilNum += 1 : Continue For
                                    ' Reading starts 2 bytes past the tile's recorded position.
                                    Rdr.BaseStream.Seek(TilOfsLst(TilNum) + 2, SeekOrigin.Begin)
                                    ' Tile rows that lie beyond the grid's last row are not read.
                                    ' Columns past the grid's edge are still read and then
                                    ' dropped, which keeps the stream aligned to the start of the
                                    ' next tile row.
                                    For k = 0 To MapRow - 1
                                        Dim CurRow As Integer = RowStrInd + k
                                        If CurRow < _NumRow Then
                                            For m = 0 To MapCol - 1
                                                Dim CurCol As Integer = ColStrInd + m
                                                ' Reversing the four bytes turns the file's
                                                ' big-endian order into the little-endian order
                                                ' BitConverter.ToSingle expects on a little-endian
                                                ' host.
                                                Dim Bytes As Byte() = Rdr.ReadBytes(4)
                                                Array.Reverse(Bytes)
                                                ElvVal = BitConverter.ToSingle(Bytes, 0)
                                                ' Tiles run from the top of the map down, so rows
                                                ' are flipped to keep row 0 at the minimum northing.
                                                ' Example: with 500 rows, tile row 0 lands in array
                                                ' row 499.
                                                If CurCol < _NumCol Then _ElvDat(_NumRow - CurRow - 1, CurCol) = ElvVal
                                            Next
                                        End If
                                    Next
                                    TilNum += 1
                                Next
                                Call ProgressBump(ActEdt)
                            Next
                            Call ProgressStop(ActEdt)
                            Rdr.Close()
                        End Using
                        ' Any value outside the statistics range, including the prefilled null,
                        ' ends up as _NulVal.
                        For I = 0 To _NumRow - 1
                            For J = 0 To _NumCol - 1
                                Dim ElvVal As Double = _ElvDat(I, J)
                                If ElvVal < _MinElv OrElse ElvVal > _MaxElv Then _ElvDat(I, J) = _NulVal
                            Next
                        Next
                        _ValSur = True
                    Else
                        Call EchoString(ActEdt, "DS> Unsupported Integer File Format !!!", True)
                    End If
                Else
                    Call EchoString(ActEdt, "DS> Error: " & MsgStr, True)
                End If
            Case ".ASC"
                Using Rdr As New StreamReader(FilNam)
                    Dim VerNum As Single = 1.0
                    Dim CtrEasVal As Double = 0, CtrNorVal As Double = 0
                    For I = 1 To 6
                        ' Commas are turned into dots so comma-decimal files parse under en-US.
                        ' The line is split on single spaces, so the keyword is token 0 and its
                        ' value token 1. Exactly six header lines are read, whatever keywords they
                        ' hold.
                        Dim LinStr As String = StripDouble(Rdr.ReadLine.Trim).Replace(",", ".")
                        Dim StrLst As New List(Of String)(LinStr.Split(" "))
                        Select Case StrLst(0).ToLower
                            Case "ncols" : _NumCol = SupExtStrings.ToInteger(StrLst(1))
                            Case "nrows" : _NumRow = SupExtStrings.ToInteger(StrLst(1))
                            Case "xllcenter" : CtrEasVal = SupExtStrings.ToDouble(StrLst(1))
                            Case "yllcenter" : CtrNorVal = SupExtStrings.ToDouble(StrLst(1))
                            Case "xllcorner" : _MinEas = SupExtStrings.ToDouble(StrLst(1))
                            Case "yllcorner" : _MinNor = SupExtStrings.ToDouble(StrLst(1))
                            Case "cellsize" : _CelWid = SupExtStrings.ToDouble(StrLst(1)) : _CelHgt = SupExtStrings.ToDouble(StrLst(1))
                            Case "nodata_value" : _NulVal = SupExtStrings.ToDouble(StrLst(1))
                        End Select
                    Next
                    ' A centre-registered header is turned into a corner: xllcenter 1000 with
                    ' cellsize 10 gives _MinEas 995. The centre values are used only when both are
                    ' non-zero; otherwise any corner values read are kept.
                    If CtrEasVal <> 0 And CtrNorVal <> 0 Then
                        _MinEas = CtrEasVal - (_CelWid / 2)
                        _MinNor = CtrNorVal - (_CelHgt / 2)
                    End If
                    ' Maximums span ncols-1 and nrows-1 cells from the minimum. Example: minimum
                    ' 995, 100 columns of 10 gives _MaxEas 1985.
                    _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                    _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                    If Not HdrOnl Then
                        Dim CurLin = ""
                        Dim CurStrLst As New List(Of String)
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        ' Data lines arrive top row first and are stored from the last row
                        ' downward, so row 0 is the southern edge. Each line must hold at least
                        ' ncols space-separated values.
                        For I = _NumRow - 1 To 0 Step -1
                            CurLin = StripDouble(Rdr.ReadLine.Trim).Replace(",", ".")
                            CurStrLst = New List(Of String)(CurLin.Split(" "))
                            For J = 0 To _NumCol - 1
                                _ElvDat(I, J) = SupExtStrings.ToDouble(CurStrLst(J))
                            Next
                        Next
                    End If
                    ' Nodata cells keep the file's nodata value. It matches _NulVal only because
                    ' the nodata_value keyword sets it; a file without that keyword compares
                    ' against the default.
                    _ValSur = True
                    Rdr.Close()
                End Using
            Case ".BT"
                Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    ' The first 7 characters must read "binterr" for anything to be loaded. The
                    ' next 3 are parsed as a number that decides below whether two optional header
                    ' fields are present.
                    Dim VerNum As Single = 1.0, VerStr = New String(Rdr.ReadChars(7))
                    Dim DblStr = New String(Rdr.ReadChars(3))
                    If VerStr = "binterr" Then
                        _NumCol = Rdr.ReadInt32
                        _NumRow = Rdr.ReadInt32
                        ' Header fields are read in order as Int16s. BytCnt and CodTyp choose the
                        ' sample encoding: a 4-byte single when CodTyp is 1, a 2-byte Int16 when
                        ' CodTyp is 0. Only these two combinations read a sample.
                        Dim BytCnt As Int16 = Rdr.ReadInt16, CodTyp As Int16 = Rdr.ReadInt16, HrzUni As Int16 = Rdr.ReadInt16, VrtUni As Int16 = Rdr.ReadInt16, PrjCod As Int16 = Rdr.ReadInt16
                        _MinEas = Rdr.ReadDouble : _MaxEas = Rdr.ReadDouble : _MinNor = Rdr.ReadDouble : _MaxNor = Rdr.ReadDouble
                        _MinElv = Double.MaxValue : _MaxElv = Double.MinValue
                        ' Above 1.1 an extra Int16 is consumed. Above 1.2 a single is read into
                        ' VerNum, which multiplies every elevation below.
                        If SupExtStrings.ToSingle(DblStr) > 1.1 Then Call Rdr.ReadInt16()
                        If SupExtStrings.ToSingle(DblStr) > 1.2 Then VerNum = Rdr.ReadSingle
                        ' Cell size spreads the extent over n-1 intervals: easting 0 to 990 with
                        ' 100 columns gives 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        If Not HdrOnl Then
                            Dim ElvVal As Double = 0
                            ' Samples start at byte 256, whatever the header length.
                            Rdr.BaseStream.Seek(256, SeekOrigin.Begin)
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                            ' Samples are column-major: each column's rows run from row 0 up. They
                            ' are stored at (J, I) with no flip, so the first sample of a column
                            ' lands at the minimum northing.
                            For I As UInt32 = 0 To _NumCol - 1
                                For J As UInt32 = 0 To _NumRow - 1
                                    If CodTyp = 1 And BytCnt = 4 Then
                                        ElvVal = Rdr.ReadSingle * VerNum
                                    ElseIf CodTyp = 0 And BytCnt = 2 Then
                                        ElvVal = Rdr.ReadInt16 * VerNum
                                    End If
                                    _ElvDat(J, I) = ElvVal
                                    ' The range is tracked over every sample read.
                                    _MinElv = Math.Min(ElvVal, _MinElv)
                                    _MaxElv = Math.Max(ElvVal, _MaxElv)
                                Next
                            Next
                        End If
                        _NulVal = -32768
                        ' Projection codes above 100 are kept as text; anything else becomes "0".
                        _PrjCod = CType(IIf(PrjCod > 100, PrjCod, 0), String)
                        ' Choose is 1-based, so HrzUni 1 selects "Meters". An index outside 1..4
                        ' makes Choose return Nothing, and the description is then just the
                        ' prefix.
                        _DesStr = "Horz Units: " & Choose(HrzUni + 1, "Degrees", "Meters", "International Feet", "US Survey Feet")
                        _ValSur = True
                    End If
                    Rdr.Close()
                End Using
            Case ".DEM"
                Dim Pnts As New List(Of Point3d)
                Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    ' The file is fixed-width text in 1024-character blocks. The first 134
                    ' characters become the description, cell sizes come from two 12-character
                    ' fields at 816, and the profile count from a 6-character field at 858. Val
                    ' parses leading numeric text without regard to culture.
                    _DesStr = New String(Rdr.ReadChars(134))
                    Rdr.BaseStream.Seek(816, SeekOrigin.Begin)
                    _CelWid = Val(New String(Rdr.ReadChars(12)))
                    _CelHgt = Val(New String(Rdr.ReadChars(12)))
                    Rdr.BaseStream.Seek(858, SeekOrigin.Begin)
                    _NumCol = CInt(Val(New String(Rdr.ReadChars(6))))
                    Rdr.BaseStream.Seek(1024, SeekOrigin.Begin)
                    Call ProgressInit(ActEdt, "Reading:", _NumCol)
                    ' Each profile is one column. Its header is four 6-character integers and five
                    ' 24-character reals, followed by NumElv 6-character elevations stepping north
                    ' by the cell height from the profile's starting northing.
                    For i = 1 To _NumCol
                        Dim ColInd As Integer = CInt(Val(New String(Rdr.ReadChars(6))))
                        Dim RowInd As Integer = CInt(Val(New String(Rdr.ReadChars(6))))
                        Dim NumElv As Integer = CInt(Val(New String(Rdr.ReadChars(6))))
                        Dim NumPrf As Integer = CInt(Val(New String(Rdr.ReadChars(6))))
                        Dim StrPosEas As Double = Val(New String(Rdr.ReadChars(24)))
                        Dim CurPosNor As Double = Val(New String(Rdr.ReadChars(24)))
                        Dim ElvScl As Double = Val(New String(Rdr.ReadChars(24)))
                        Dim MinElv As Double = Val(New String(Rdr.ReadChars(24)))
                        Dim MaxElv As Double = Val(New String(Rdr.ReadChars(24)))
                        ' AccInd counts characters used in the current block; the profile header
                        ' takes 4*6 + 5*24 = 144, written as 6*24.
                        Dim AccInd As Integer = 6 * 24
                        For j = 0 To NumElv - 1
                            Dim CurElv As Double = Val(New String(Rdr.ReadChars(6)))
                            AccInd += 6
                            ' Once fewer than 6 characters remain in a block, the rest is skipped
                            ' and counting restarts. Example: AccInd reaches 1020, so 4 characters
                            ' are skipped to the next 1024 boundary.
                            If AccInd >= 1018 Then
                                Rdr.BaseStream.Seek(1024 - AccInd, SeekOrigin.Current)
                                AccInd = 0
                            End If
                            Pnts.Add(New Point3d(StrPosEas, CurPosNor, CurElv))
                            CurPosNor += _CelHgt
                        Next
                        ' The next profile starts on a fresh block: position 3100 gives 3.03,
                        ' which rounds up to block 4 and offset 4096. A position already on a
                        ' boundary stays put.
                        Dim CurPrf As Double = Rdr.BaseStream.Position / 1024
                        Dim NxtPrf As Integer = 0
                        If CurPrf - Fix(CurPrf) > 0 Then NxtPrf = CInt(Fix(CurPrf) + 1) Else NxtPrf = CInt(Fix(CurPrf))
                        Rdr.BaseStream.Seek(NxtPrf * 1024, SeekOrigin.Begin)
                        Call ProgressBump(ActEdt)
                    Next
                    Call ProgressStop(ActEdt)
                    Rdr.Close()
                End Using
                Dim CurExt As New Extents3d
                Call AddPoints(CurExt, Pnts)
                _MinNor = CurExt.MinPoint.Y
                _MinEas = CurExt.MinPoint.X
                _MinElv = CurExt.MinPoint.Z
                _MaxNor = CurExt.MaxPoint.Y
                _MaxEas = CurExt.MaxPoint.X
                _MaxElv = CurExt.MaxPoint.Z
                ' Rows come from the northing span: 300 at 30 per cell gives 11.
                _NumRow = CInt((_MaxNor - _MinNor) / _CelHgt + 1)
                _NulVal = -32767
                ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                For I As UInt32 = 0 To _NumRow - 1
                    For J As UInt32 = 0 To _NumCol - 1
                        _ElvDat(I, J) = _NulVal
                    Next
                Next
                For Each Pnt In Pnts
                    ' Fix truncates each offset to a cell: easting MinEas + 60 with 30-wide cells
                    ' gives column 2. Cells that no profile point reaches keep the null value.
                    Dim J As Integer = CInt(Fix((Pnt.X - _MinEas) / _CelWid))
                    Dim I As Integer = CInt(Fix((Pnt.Y - _MinNor) / _CelHgt))
                    _ElvDat(I, J) = Pnt.Z
                Next
                _ValSur = True
            Case ".DT0", ".DT1"
                ' Legacy VB file number 1 is used in Binary mode, and the file is read only when
                ' it starts with "UHL". Seek(1, 1) goes back to the first byte, because VB file
                ' positions are 1-based. The 80 and 648 characters that follow are therefore
                ' counted from the start of the file.
                FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                Dim TitStr = InputString(1, 3)
                If TitStr = "UHL" Then
                    Seek(1, 1)
                    TitStr = InputString(1, 80)
                    TitStr = InputString(1, 648)
                    ' Two fixed slices of the 648-character block are split into degree, minute
                    ' and second text and converted by Dms2DD. SWStr supplies _MinNor and NWStr,
                    ' with 3-digit degrees, supplies _MinEas.
                    Dim SWStr As String = Mid(TitStr, 186, 9), NWStr As String = Mid(TitStr, 195, 10)
                    _MinNor = Dms2DD(Mid(SWStr, 1, 2) & "°" & Mid(SWStr, 3, 2) & "'" & Mid(SWStr, 5, 2) & """")
                    _MinEas = Dms2DD(Mid(NWStr, 1, 3) & "°" & Mid(NWStr, 4, 2) & "'" & Mid(NWStr, 6, 2) & """")
                    ' Only the easting is negated, when NWStr ends in "W".
                    If Right(UCase(NWStr), 1) = "W" Then _MinEas = -_MinEas
                    _NumRow = CInt(Mid(TitStr, 282, 4))
                    _NumCol = CInt(Mid(TitStr, 286, 4))
                    ' 2700 further characters are skipped to reach the first column record.
                    TitStr = InputString(1, 2700)
                    Select Case IO.Path.GetExtension(FilNam).ToUpper
                        ' Cell sizes here are fixed by the extension, not read from the file.
                        Case ".DT0" : _CelWid = 1000 : _CelHgt = 1000
                        Case ".DT1" : _CelWid = 100 : _CelHgt = 100
                        Case ".DT2" : _CelWid = 30 : _CelHgt = 30
                    End Select
                    If Not HdrOnl Then
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        Dim GrdVal As Int16 = 0, ColVal As Int64 = 0, Rec As Int64 = 0
                        For I As Long = 0 To _NumCol - 1
                            ' Each column record must start with a byte of value 170. Any other
                            ' byte ends the read, and the remaining columns stay at the zeros
                            ' ReDim gives them.
                            If Asc(InputString(1, 1)) <> 170 Then Exit For
                            TitStr = InputString(1, 3)
                            ' The 3-character read and the two Int64 reads advance past the rest
                            ' of the record's header.
                            FileGet(1, ColVal)
                            FileGet(1, Rec)
                            For J As Long = 0 To _NumRow - 1
                                FileGet(1, GrdVal)
                                GrdVal = CShort(SupGenConvert.EndianInt32(GrdVal))
                                ' Storage is column-major with no flip, so a column's first sample
                                ' is row 0.
                                _ElvDat(J, I) = GrdVal
                            Next
                            ' Four trailing characters close each column record.
                            TitStr = InputString(1, 4)
                        Next
                    End If
                End If
                FileClose(1)
                _ValSur = True
            Case ".E00"
                Dim CurGrd As String = ""
                FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                Dim CurStr = InputString(1, 6)
                FileClose(1)
                If CurStr = "EXP  0" Then
                    Dim EndGrd As Boolean = False
                    ' NulVal is the file's own null threshold. Cells are marked with _NulVal, the
                    ' class's current null value, which this format does not set.
                    Dim NulVal As Double = 0, LinCnt As Long = 0, ColCnt As Long = 0
                    FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                    While Not EndGrd
                        Dim LinStr As String = LineInput(1)
                        Dim TypStr As String = Mid$(LinStr, 1, 3)
                        Select Case TypStr
                            ' The line after "GRD" holds fixed-width fields: 10 characters each
                            ' for columns and rows (each plus 1), a 2-character code, then the
                            ' null value. The next two lines give cell size and origin in
                            ' 21-character fields. One more line is read but not stored.
                            Case "GRD"
                                LinStr = LineInput(1)
                                _NumCol = CInt(Mid$(LinStr, 1, 10)) + 1
                                _NumRow = CInt(Mid$(LinStr, 11, 10)) + 1
                                Dim CodTyp As Short = CShort(Mid$(LinStr, 21, 2))
                                NulVal = CDbl(Mid$(LinStr, 23, Len(LinStr) - 22))
                                LinStr = LineInput(1)
                                _CelWid = CDbl(Mid$(LinStr, 1, 21))
                                _CelHgt = CDbl(Mid$(LinStr, 22, Len(LinStr) - 21))
                                LinStr = LineInput(1)
                                _MinEas = CDbl(Mid$(LinStr, 1, 21))
                                _MinNor = CDbl(Mid$(LinStr, 22, Len(LinStr) - 21))
                                LinStr = LineInput(1)
                                Dim ZeaCod As Double = CDbl(Mid$(LinStr, 1, 21))
                                Dim ExpAng As Double = CDbl(Mid$(LinStr, 22, Len(LinStr) - 21))
                                ' With HdrOnl the loop stops right after the header. Otherwise the
                                ' grid is prefilled with null and CurGrd marks later lines as
                                ' data.
                                If Not HdrOnl Then
                                    ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                    For LinCnt = 0 To _NumRow - 1
                                        For ColCnt = 0 To _NumCol - 1
                                            _ElvDat(LinCnt, ColCnt) = _NulVal
                                        Next
                                    Next
                                    LinCnt = 0 : ColCnt = 0 : CurGrd = "GRD"
                                Else
                                    EndGrd = True
                                End If
                            ' A line starting "EOG" ends the scan.
                            Case "EOG"
                                EndGrd = True
                            Case Else
                                ' A data line holds up to five 14-character fields, filled
                                ' row-major from row 0. A value at or below the file's null, or
                                ' below -32000, becomes _NulVal. When a row completes, Exit Do
                                ' drops any fields left on that line, so each row starts a new
                                ' line. Example: 12 columns arrive as lines of 5, 5 and 2.
                                If CurGrd = "GRD" Then
                                    Dim wdth As Short = 1, Iter As Short = 1
                                    Do
                                        Dim StrVal As String = Trim(Mid$(LinStr, wdth, 14))
                                        If SupExtStrings.IsValid(StrVal) Then
                                            Dim DblVal As Double = SupExtStrings.ToDouble(StrVal)
                                            If DblVal <= NulVal Or DblVal < -32000 Then
                                                _ElvDat(LinCnt, ColCnt) = _NulVal
                                            Else
                                                _ElvDat(LinCnt, ColCnt) = DblVal
                                            End If
                                            If ColCnt = _NumCol - 1 Then ColCnt = 0 : LinCnt += 1 : Exit Do Else ColCnt += 1
                                        End If
                                        wdth = CShort(wdth + 14) : Iter = CShort(Iter + 1)
                                    Loop Until Iter > 5
                                End If
                        End Select
                    End While
                End If
                FileClose(1)
                _ValSur = True
            Case ".GRD"
                FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                Dim TitStr As String = LineInput(1).Trim
                FileClose(1)
                ' The first line is read to choose a variant. Text starting "DS" selects by its
                ' first four characters uppercased; anything else is parsed as CSAG.
                Dim GrdTyp As String = CType(IIf(Mid$(TitStr, 1, 2) = "DS", UCase(Mid$(TitStr, 1, 4)), "CSAG"), String)
                Select Case GrdTyp
                    Case "DSAA"
                        ' The whole file is joined into one space-separated token stream. Token 0
                        ' is the keyword, 1–2 are columns and rows, 3–4 and 5–6 are the easting
                        ' and northing ranges, and 7–8 the elevation range. Values start at token
                        ' 9, because ElvNum is incremented before each use.
                        FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                        Dim NumStr As String = ""
                        While Not EOF(1)
                            TitStr = LineInput(1).Trim
                            If SupExtStrings.IsValid(TitStr) Then
                                TitStr = TitStr.Replace(vbLf, " ") : TitStr = TitStr.Replace(vbCr, " ")
                                TitStr = StripDouble(TitStr)
                                NumStr &= " " & TitStr
                            End If
                        End While
                        FileClose(1)
                        Dim StrArr As String() = NumStr.Trim.Split(" ")
                        _MinEas = StrArr(3).ToDouble
                        _MinNor = StrArr(5).ToDouble
                        _MaxEas = StrArr(4).ToDouble
                        _MaxNor = StrArr(6).ToDouble
                        _MinElv = StrArr(7).ToDouble
                        _MaxElv = StrArr(8).ToDouble
                        _NumRow = CLng(StrArr(2))
                        _NumCol = CLng(StrArr(1))
                        ' Nodes span n-1 cells: easting 0 to 100 with 11 columns gives 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        _NulVal = -32767
                        If Not HdrOnl Then
                            Dim ElvNum As Long = 8
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                            For I As Long = 0 To _NumRow - 1
                                For J As Long = 0 To _NumCol - 1
                                    ElvNum += 1
                                    Dim ElvVal As Double = StrArr(ElvNum).ToDouble
                                    ' Values outside the header's elevation range become _NulVal,
                                    ' which is the null marker for this format.
                                    If ElvVal < _MinElv Or ElvVal > _MaxElv Then
                                        _ElvDat(I, J) = _NulVal
                                    Else
                                        _ElvDat(I, J) = ElvVal
                                    End If
                                Next
                            Next
                        End If
                        _ValSur = True
                    Case "DSBB"
                        ' Layout: a 4-character marker, Int16 columns and rows, six doubles for
                        ' the three ranges, then row-major singles from row 0.
                        Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            Dim DsbDefStr As New String(Rdr.ReadChars(4))
                            _NumCol = CInt(Rdr.ReadInt16)
                            _NumRow = CInt(Rdr.ReadInt16)
                            _MinEas = Rdr.ReadDouble
                            _MaxEas = Rdr.ReadDouble
                            _MinNor = Rdr.ReadDouble
                            _MaxNor = Rdr.ReadDouble
                            _MinElv = Rdr.ReadDouble
                            _MaxElv = Rdr.ReadDouble
                            _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                            _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                            If Not HdrOnl Then
                                ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                For I As UInt32 = 0 To _NumRow - 1
                                    For J As UInt32 = 0 To _NumCol - 1
                                        Dim ElvVal As Single = Rdr.ReadSingle
                                        If ElvVal < _MinElv Or ElvVal > _MaxElv Then
                                            _ElvDat(I, J) = _NulVal
                                        Else
                                            _ElvDat(I, J) = SupExtSingle.ToDouble(ElvVal)
                                        End If
                                    Next
                                Next
                            End If
                            Rdr.Close()
                        End Using
                        _ValSur = True
                    Case "DSRB"
                        ' The file is a sequence of sections, each tagged by an Int32 ID and an
                        ' Int32 size. The ID's hex text picks the handler, and the loop runs until
                        ' the data section reaches the end of the stream or the ITLF tag is met.
                        Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            Dim SecEnd As Boolean = False, SecIde As String
                            While Not SecEnd
                                Dim SecNum As Int32 = Rdr.ReadInt32
                                Dim SecSiz = Rdr.ReadInt32
                                SecIde = Hex(SecNum)
                                Select Case SecIde
                                    Case "42525344" 'DSRB - Filliable
                                        Dim FilBeg As Int32 = Rdr.ReadInt32
                                    Case "44495247" 'GRID
                                        _NumRow = Rdr.ReadInt32 : _NumCol = Rdr.ReadInt32
                                        _MinEas = Rdr.ReadDouble : _MinNor = Rdr.ReadDouble
                                        _CelWid = Rdr.ReadDouble : _CelHgt = Rdr.ReadDouble
                                        _MinElv = Rdr.ReadDouble : _MaxElv = Rdr.ReadDouble
                                        _RotAng = Rdr.ReadDouble : _NulVal = Rdr.ReadDouble
                                        ' These maximums span n cells, not n-1; the closing block
                                        ' after the Select leaves non-zero maximums unchanged.
                                        _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                        _MaxEas = _MinEas + (_CelWid * _NumCol)
                                        ' A positive null marker is replaced by -32767.
                                        If _NulVal > 0 Then _NulVal = -32767
                                    Case "41544144" 'DATA
                                        If Not HdrOnl Then
                                            ' Row-major doubles from row 0. Values outside the
                                            ' header's range become _NulVal.
                                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1) : Dim CurVal As Double = 0, ElvDat As Double = 0
                                            For I As Long = 0 To _NumRow - 1
                                                For J As Long = 0 To _NumCol - 1
                                                    ElvDat = Rdr.ReadDouble
                                                    If ElvDat < _MinElv Or ElvDat > _MaxElv Then
                                                        _ElvDat(I, J) = _NulVal
                                                    Else
                                                        _ElvDat(I, J) = ElvDat
                                                    End If
                                                Next
                                            Next
                                            If Rdr.BaseStream.Position >= Rdr.BaseStream.Length Then SecEnd = True
                                        Else
                                            SecEnd = True
                                        End If
                                    Case "49544C46" 'ITLF
                                        SecEnd = True
                                End Select
                            End While
                            Rdr.Close()
                        End Using
                        _ValSur = True
                    Case "CSAG"
                        ' Six header lines give minimum northing, minimum easting, maximum
                        ' northing, maximum easting, then column and row spans. Counts are span+1
                        ' and cell size is extent/span: span 10 over 0–100 gives 11 nodes 10
                        ' apart. Values follow one per line, row-major, and "N" marks null.
                        FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                        Dim MinNor As Double = SupExtStrings.ToDouble(LineInput(1))
                        Dim MinEas As Double = SupExtStrings.ToDouble(LineInput(1))
                        Dim MaxNor As Double = SupExtStrings.ToDouble(LineInput(1))
                        Dim MaxEas As Double = SupExtStrings.ToDouble(LineInput(1))
                        Dim ColSpn As Double = SupExtStrings.ToDouble(LineInput(1))
                        Dim RowSpn As Double = SupExtStrings.ToDouble(LineInput(1))
                        _MinNor = MinNor : _MinEas = MinEas
                        _MaxNor = MaxNor : _MaxEas = MaxEas
                        _NumRow = CInt(RowSpn) + 1 : _NumCol = CInt(ColSpn) + 1
                        _CelWid = (MaxEas - MinEas) / ColSpn
                        _CelHgt = (MaxNor - MinNor) / RowSpn
                        _NulVal = -32767
                        If Not HdrOnl Then
                            ReDim _ElvDat(_NumRow, _NumCol)
                            Dim ElvVal As Double = 0
                            For I As UInt32 = 0 To _NumRow - 1
                                For J As UInt32 = 0 To _NumCol - 1
                                    Dim ValStr As String = LineInput(1).Trim
                                    If ValStr = "N" Then _ElvDat(I, J) = _NulVal Else _ElvDat(I, J) = SupExtStrings.ToDouble(ValStr)
                                Next
                            Next
                        End If
                        FileClose(1)
                        _ValSur = True
                End Select
            Case ".FLT"
                ' The header must sit beside the data file with the same name and a .hdr
                ' extension; without it only a message is echoed.
                Dim MapFilNam As String = Path.ChangeExtension(FilNam, ".hdr")
                If File.Exists(MapFilNam) Then
                    ' Assigning Nothing to a Double gives 0, so the centre test below falls back
                    ' to any corner values unless both centres were read as non-zero.
                    Dim ByteOrder As String = "LSBFIRST", CtrEasVal As Double = Nothing, CtrNorVal As Double = Nothing
                    Using Rdr As New StreamReader(MapFilNam, System.Text.Encoding.Default)
                        While Rdr.Peek >= 0
                            Dim LinStr As String = StripDouble(Rdr.ReadLine)
                            Dim LinStrLst As New List(Of String)(LinStr.Split(" "))
                            Select Case LinStrLst(0).ToLower
                                Case "ncols" : _NumCol = CInt(LinStrLst(1))
                                Case "nrows" : _NumRow = CInt(LinStrLst(1))
                                Case "xllcenter" : CtrEasVal = CDbl(LinStrLst(1))
                                Case "yllcenter" : CtrNorVal = CDbl(LinStrLst(1))
                                Case "xllcorner" : _MinEas = CDbl(LinStrLst(1))
                                Case "yllcorner" : _MinNor = CDbl(LinStrLst(1))
                                Case "cellsize" : _CelWid = CDbl(LinStrLst(1)) : _CelHgt = CDbl(LinStrLst(1))
                                Case "nodata_value" : _NulVal = CDbl(LinStrLst(1))
                                Case "byteorder" : ByteOrder = LinStrLst(1).ToUpper
                            End Select
                        End While
                        Rdr.Close()
                    End Using
                    If CtrEasVal <> 0 And CtrNorVal <> 0 Then
                        _MinEas = CtrEasVal - (_CelWid / 2)
                        _MinNor = CtrNorVal - (_CelHgt / 2)
                    End If
                    If Not HdrOnl Then
                        ' Data is treated as little-endian, which is what BinaryReader.ReadSingle
                        ' reads, unless byteorder names something other than LSBFIRST. Any other
                        ' value triggers the swap.
                        Dim BinIsLil As Boolean = CBool(IIf(ByteOrder = "LSBFIRST", True, False))
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        Using Rdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            For J As Long = _NumRow - 1 To 0 Step -1
                                For I As Long = 0 To _NumCol - 1
                                    Dim ElvVal As Single = Rdr.ReadSingle()
                                    If Not BinIsLil Then ElvVal = SupGenConvert.EndianSingle(ElvVal)
                                    ' The single is widened and compared exactly with _NulVal.
                                    ' When nodata_value was absent, the default -32767 is the
                                    ' marker.
                                    If ElvVal = _NulVal Then
                                        _ElvDat(J, I) = _NulVal
                                    Else
                                        _ElvDat(J, I) = SupExtSingle.ToDouble(ElvVal)
                                    End If
                                Next
                            Next
                            Rdr.Close()
                        End Using
                        ' _ValSur is set only after the data is read, so a header-only read of
                        ' this format leaves it unchanged.
                        _ValSur = True
                    End If
                Else
                    Call EchoString(ActEdt, "DS> Companion Header File (*.HDR) Missing !!!", True)
                End If
            Case ".GXF"
                Using Rdr As New StreamReader(FilNam, System.Text.Encoding.Default)
                    Dim LinStr As String, EleInd As Integer = 0
                    While Rdr.Peek >= 0
                        ' Keyword lines are matched uppercased, and each keyword's value is taken
                        ' from the line that follows it.
                        LinStr = Rdr.ReadLine.Trim.ToUpper
                        Select Case LinStr
                            Case "#DUMMY" : _NulVal = Val(Rdr.ReadLine.Trim)
                            Case "#POINTS" : _NumCol = CInt(Val(Rdr.ReadLine.Trim))
                            Case "#PTSEPARATION" : _CelWid = Val(Rdr.ReadLine.Trim)
                            Case "#ROTATION" : _RotAng = Val(Rdr.ReadLine.Trim)
                            Case "#ROWS" : _NumRow = CInt(Val(Rdr.ReadLine.Trim))
                            Case "#RWSEPARATION" : _CelHgt = Val(Rdr.ReadLine.Trim)
                            Case "#TITLE" : _DesStr = Rdr.ReadLine.Trim
                            Case "#XORIGIN" : _MinEas = Val(Rdr.ReadLine.Trim)
                            Case "#YORIGIN" : _MinNor = Val(Rdr.ReadLine.Trim)
                            Case "#ZMINIMUM" : _MinElv = Val(Rdr.ReadLine.Trim)
                            Case "#ZMAXIMUM" : _MaxElv = Val(Rdr.ReadLine.Trim)
                            ' After #GRID the inner loop reads the rest of the file, which also
                            ' ends the outer loop. Values split on single spaces fill rows from
                            ' row 0. A row advances only when the running count lands exactly on
                            ' the column count.
                            Case "#GRID"
                                ' Maximums here span n cells from the origin.
                                _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                _MaxEas = _MinEas + (_CelWid * _NumCol)
                                If Not HdrOnl Then
                                    Dim Wdth As Integer = 0, Hght As Integer = 0
                                    ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                    While Rdr.Peek >= 0
                                        Dim InpStr = Rdr.ReadLine
                                        Dim StrLst As New List(Of String)(InpStr.Split(" "))
                                        For I = 0 To StrLst.Count - 1
                                            _ElvDat(Hght, Wdth + I) = Val(StrLst(I))
                                        Next
                                        Wdth += StrLst.Count
                                        If Wdth = _NumCol Then Hght += 1 : Wdth = 0
                                    End While
                                End If
                        End Select
                    End While
                    Rdr.Close()
                End Using
                _ValSur = True
            Case ".MSG" 'MapWorks Surface Grid Format
                ' Files of 200 bytes or fewer are ignored and leave the grid untouched. FileGet
                ' reads the header structure in one call.
                If FileLen(FilNam) > 200 Then
                    Dim FilNum = FreeFile(), GrdHdr As New GridSupport.GridHeader
                    FileOpen(FilNum, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                    FileGet(FilNum, GrdHdr)
                    _CelHgt = GrdHdr.CelHgt : _CelWid = GrdHdr.CelWid
                    _CreNam = GrdHdr.CreNam : _DatTim = GrdHdr.DatTim : _DesStr = GrdHdr.DesStr
                    _MaxEas = GrdHdr.EasMax : _MinEas = GrdHdr.EasMin : _MaxElv = GrdHdr.ElvMax
                    _MinElv = GrdHdr.ElvMin : _MaxNor = GrdHdr.NorMax : _MinNor = GrdHdr.NorMin
                    _NulVal = GrdHdr.NulVal : _NumCol = GrdHdr.NumCol : _NumRow = GrdHdr.NumRow
                    _PrjCod = CStr(GrdHdr.PrjCod) : _RotAng = GrdHdr.Rotate
                    ' Elevations are read only when the header's marker text matches exactly.
                    ' Otherwise only the header fields are loaded, though _ValSur is still set.
                    If Not HdrOnl AndAlso GrdHdr.HdrStr = "MapWorks Surface Grid" Then
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        FileGet(FilNum, _ElvDat)
                    End If
                    FileClose(FilNum)
                    _ValSur = True
                End If
            Case Else
                ' For any other extension, a helper is unpacked from SupportExec.bin into the temp
                ' folder. It is run with -i input -o output to write an .asc file, and that file
                ' is imported by recursion.
                Dim ZipFilNam As String = System.IO.Path.GetTempPath() & "DemZip.exe"
                Dim TmpFilNam As String = System.IO.Path.GetTempPath() & "tempfile.asc"
                DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", IO.Path.GetFileName(ZipFilNam), System.IO.Path.GetTempPath)
                ' Any output left from an earlier run is removed first, so a failed conversion
                ' cannot import stale data. File.Delete does not throw when the file is absent.
                File.Delete(TmpFilNam)
                Using PrgObj As New Process
                    With PrgObj
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True
                        .StartInfo.Arguments = "-i " & InQuotes(FilNam, """") & " -o " & InQuotes(TmpFilNam, """")
                        .StartInfo.FileName = ZipFilNam
                        .Start()
                        ' Draining redirected output before WaitForExit stops the child blocking
                        ' on a full output pipe.
                        .StandardOutput.ReadToEnd()
                        .WaitForExit()
                    End With
                End Using
                If IO.File.Exists(TmpFilNam) Then
                    ' The recursive call always reads the full grid, even when HdrOnl was set. It
                    ' also saves and restores the culture itself, so the outer restore still puts
                    ' back the caller's culture.
                    Call Import(TmpFilNam)
                End If
                File.Delete(TmpFilNam)
                File.Delete(ZipFilNam)
        End Select
        If _ValSur Then
            ' Maximums are filled only when both are still 0 or the sentinel, and then span n-1
            ' cells. Example: MinEas 500, 20-wide cells, 11 columns gives 700.
            If (_MaxEas = 0 Or _MaxEas = Double.MinValue) And (_MaxNor = 0 Or _MaxNor = Double.MinValue) Then
                _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
            End If
            ' Elevation limits are rescanned when either one is still a sentinel, skipping null
            ' cells. A grid with no non-null cells gets 0 and 0.
            If Not HdrOnl AndAlso ((_MinElv = Double.MaxValue) Or (_MaxElv = Double.MinValue)) Then
                _MinElv = Double.MaxValue : _MaxElv = Double.MinValue
                For I As UInt32 = 0 To _NumRow - 1
                    For J As UInt32 = 0 To _NumCol - 1
                        Dim InpVal As Double = _ElvDat(I, J)
                        If InpVal <> _NulVal Then
                            _MaxElv = Math.Max(_MaxElv, InpVal) : _MinElv = Math.Min(_MinElv, InpVal)
                        End If
                    Next
                Next
                If ((_MinElv = Double.MaxValue) Or (_MaxElv = Double.MinValue)) Then _MinElv = 0 : _MaxElv = 0
            End If
        End If
        System.Threading.Thread.CurrentThread.CurrentCulture = LocCultur
    End Sub
    ''' <summary>
    ''' Returns the node's stored elevation even when it is the null value. Indexes outside the
    ''' array throw IndexOutOfRangeException.
    ''' </summary>
    Function GridNodePnt(RowInd As Int64, ColInd As Int64) As Point3d
        Dim CurEas As Double = _MinEas + (ColInd * _CelWid), CurNor As Double = _MinNor + (RowInd * _CelHgt)
        Dim CurElv = _ElvDat(RowInd, ColInd)
        Return New Point3d(CurEas, CurNor, CurElv)
    End Function
    ''' <summary>
    ''' Grows the extents to include AddPnt. The Max/Min sentinels from the field defaults let the
    ''' first point set both bounds.
    ''' </summary>
    Private Sub UpdateExtents(AddPnt As Point3d)
        _MinNor = Math.Min(_MinNor, AddPnt.Y) : _MaxNor = Math.Max(_MaxNor, AddPnt.Y)
        _MinEas = Math.Min(_MinEas, AddPnt.X) : _MaxEas = Math.Max(_MaxEas, AddPnt.X)
        _MinElv = Math.Min(_MinElv, AddPnt.Z) : _MaxElv = Math.Max(_MaxElv, AddPnt.Z)
    End Sub
End Class
