Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports TorneTix.SupExtBinary
Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices



''' <summary>
''' Holds one regular elevation grid and hands it out in several forms. The grid has spacing
''' CellWidth by CellHeight, row 0 sits on the southern edge at _MinNor, and column 0 sits on the
''' western edge at _MinEas. Import fills every private field from one of several raster file types.
''' The point, triangle and export members only read those fields, and the list-returning ones give
''' back an empty list until Import has set _ValSur.
''' </summary>
Public Class GridFile
    Public Property CellHeight() As Double
        Get
            Return _CelHgt
        End Get
        Set(ByVal value As Double)
            _CelHgt = value
        End Set
    End Property
    Public Property CellWidth() As Double
        Get
            Return _CelWid
        End Get
        Set(ByVal value As Double)
            _CelWid = value
        End Set
    End Property
    Property ColumnCount() As Integer
        Get
            Return _NumCol
        End Get
        Set(ByVal value As Integer)
            _NumCol = value
        End Set
    End Property
    Property Creator() As String
        Get
            Return _CreNam
        End Get
        Set(ByVal value As String)
            _CreNam = value
        End Set
    End Property
    Property [DateTime]() As Date
        Get
            Return _DatTim
        End Get
        Set(ByVal value As Date)
            _DatTim = value
        End Set
    End Property
    Property Description() As String
        Get
            Return _DesStr
        End Get
        Set(ByVal value As String)
            _DesStr = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the array object itself, so a caller that writes into it changes this
    ''' grid directly. The setter does not check the new array's bounds against RowCount or
    ''' ColumnCount.
    ''' </summary>
    Public Property Elevations() As Double(,)
        Get
            Return _ElvDat
        End Get
        Set(ByVal value As Double(,))
            _ElvDat = value
        End Set
    End Property
    Property ElevUnits() As Integer
        Get
            Return _VerUni
        End Get
        Set(ByVal value As Integer)
            _VerUni = value
        End Set
    End Property
    ''' <summary>
    ''' The box is built from the six stored min/max fields, not from the data. Before Import,
    ''' MinPoint or MaxPoint has set them, the lows are Double.MaxValue and the highs
    ''' Double.MinValue, so the box is inverted.
    ''' </summary>
    Public ReadOnly Property Extents() As Extents3d
        Get
            Dim LowPnt As New Point3d(_MinEas, _MinNor, _MinElv)
            Dim HigPnt As New Point3d(_MaxEas, _MaxNor, _MaxElv)
            Return New Extents3d(LowPnt, HigPnt)
        End Get
    End Property
    ''' <summary>
    ''' Appends grid nodes to PntLst and triangles to TriLst, so both lists must already exist. The
    ''' first pass gives every non-null node an index into PntLst. The second pass walks each cell
    ''' from its south-west node and emits triangles that refer to those indices. Indices continue
    ''' from PntLst.Count, so a list that already holds 5 points gives the first node index 5.
    ''' </summary>
    Public Sub GetLinkData(ByRef PntLst As List(Of Point3d), ByRef TriLst As List(Of TinSupport.TinTriangle))
        ' Maps each grid node to its position in PntLst, or to -1 when the node holds the null
        ' elevation. The second pass reads corner validity from this map instead of from _ElvDat.
        Dim ValPnt(_NumRow - 1, _NumCol - 1) As Integer
        Dim RowInd, ColInd As Long
        Dim PntNor, PntEas As Double
        Dim ColIndUnt, RowIndUnt As UInteger
        Dim Val11, Val21, Val22, Val12 As Boolean
        Dim ElvSW, ElvNW, ElvNE, ElvSE As Integer
        Dim ElvT1, ElvT2, ElvT3, ElvT4 As Boolean
        Dim Tri1, Tri2, Tri3, Tri4 As TinSupport.TinTriangle
        For RowInd = 0 To _NumRow - 1
            PntNor = _MinNor + RowInd * _CelHgt
            For ColInd = 0 To _NumCol - 1
                PntEas = _MinEas + ColInd * _CelWid
                ' Only an exact match with _NulVal counts as missing, so a value that differs from
                ' the marker by any amount becomes a real point.
                If _ElvDat(RowInd, ColInd) <> _NulVal Then
                    PntLst.Add(New Point3d(PntEas, PntNor, _ElvDat(RowInd, ColInd)))
                    ValPnt(RowInd, ColInd) = PntLst.Count - 1
                Else
                    ValPnt(RowInd, ColInd) = -1
                End If
            Next
        Next

        'Build the link data using the point ID's...
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Building Tin: ", _NumRow)
        ' Both loops stop one short of the last row and column because each cell also reads the
        ' node above it and the node to its right.
        For RowIndUnt = 0UI To _NumRow - 2
            For ColIndUnt = 0UI To _NumCol - 2
                ' The corners are named by compass direction: SW is (r,c), NW is (r+1,c), NE is
                ' (r+1,c+1) and SE is (r,c+1).
                ElvSW = ValPnt(RowIndUnt + 0, ColIndUnt + 0)
                ElvNW = ValPnt(RowIndUnt + 1, ColIndUnt + 0)
                ElvNE = ValPnt(RowIndUnt + 1, ColIndUnt + 1)
                ElvSE = ValPnt(RowIndUnt + 0, ColIndUnt + 1)

                'See if points are valid...
                Val11 = IIf(ElvSW > -1, True, False)
                Val21 = IIf(ElvNW > -1, True, False)
                Val22 = IIf(ElvNE > -1, True, False)
                Val12 = IIf(ElvSE > -1, True, False)

                'Build tris taking into account invalid nodes...
                ElvT1 = False
                ElvT2 = False
                ElvT3 = False
                ElvT4 = False
                ' A cell with four valid corners is split along the SW–NE diagonal into T1 and T2.
                ' Otherwise each triangle whose three corners are all valid is built. If only NE
                ' is missing, only T3 (SW,NW,SE) qualifies; if only SW is missing, only T4
                ' qualifies. Three valid corners therefore give exactly one triangle, and two or
                ' fewer give none.
                If Val11 And Val21 And Val22 And Val12 Then
                    ElvT1 = True : ElvT2 = True
                Else
                    If Val11 And Val21 And Val22 Then ElvT1 = True
                    If Val11 And Val22 And Val12 Then ElvT2 = True
                    If Val11 And Val21 And Val12 Then ElvT3 = True
                    If Val21 And Val22 And Val12 Then ElvT4 = True
                End If

                'Add the triangles...
                If ElvT1 Then Tri1 = New TinSupport.TinTriangle With {.Id1 = ElvSW, .Id2 = ElvNW, .Id3 = ElvNE} : TriLst.Add(Tri1)
                If ElvT2 Then Tri2 = New TinSupport.TinTriangle With {.Id1 = ElvSW, .Id2 = ElvNE, .Id3 = ElvSE} : TriLst.Add(Tri2)
                If ElvT3 Then Tri3 = New TinSupport.TinTriangle With {.Id1 = ElvSW, .Id2 = ElvNW, .Id3 = ElvSE} : TriLst.Add(Tri3)
                If ElvT4 Then Tri4 = New TinSupport.TinTriangle With {.Id1 = ElvNW, .Id2 = ElvNE, .Id3 = ElvSE} : TriLst.Add(Tri4)

            Next

            'Bump the progress...
            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
        Next

        'Stop the progress display...
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

    End Sub
    ''' <summary>
    ''' True once an Import branch has finished loading a grid. Points and WritePoints check it
    ''' before touching _ElvDat.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean
        Get
            Return _ValSur
        End Get
    End Property
    ''' <summary>
    ''' Setting this property also overwrites the minimum elevation, not only the plan corner.
    ''' </summary>
    Public Property MinPoint() As Point3d
        Get
            Return New Point3d(_MinEas, _MinNor, _MinElv)
        End Get
        Set(ByVal value As Point3d)
            _MinEas = value.X
            _MinNor = value.Y
            _MinElv = value.Z
        End Set
    End Property
    Public Property MaxPoint() As Point3d
        Get
            Return New Point3d(_MaxEas, _MaxNor, _MaxElv)
        End Get
        Set(ByVal value As Point3d)
            _MaxEas = value.X
            _MaxNor = value.Y
            _MaxElv = value.Z
        End Set
    End Property
    Public Sub New()
        MyBase.New()
    End Sub
    Property NullValue() As Double
        Get
            Return _NulVal
        End Get
        Set(ByVal value As Double)
            _NulVal = value
        End Set
    End Property
    Property PlanUnits() As Integer
        Get
            Return _HorUni
        End Get
        Set(ByVal value As Integer)
            _HorUni = value
        End Set
    End Property
    ''' <summary>
    ''' Default indexer that returns every non-null node whose plan position lies inside the box,
    ''' with both edges inclusive; the Z range of LimExt is ignored. A row whose northing falls
    ''' outside the box is skipped before its columns are visited. An object that holds no loaded
    ''' grid returns an empty list rather than Nothing.
    ''' </summary>
    Default Public ReadOnly Property Points(ByVal LimExt As Extents3d) As List(Of Point3d)
        Get
            If _ValSur Then
                Dim RowInd As UInteger
                Dim ColInd As UInteger
                Dim PntEas As Double
                Dim PntNor As Double
                Dim PntLst As New List(Of Point3d)
                For RowInd = 0 To _NumRow - 1
                    PntNor = _MinNor + RowInd * _CelHgt
                    If PntNor >= LimExt.MinPoint.Y And PntNor <= LimExt.MaxPoint.Y Then
                        For ColInd = 0 To _NumCol - 1
                            PntEas = _MinEas + ColInd * _CelWid
                            If PntEas >= LimExt.MinPoint.X And PntEas <= LimExt.MaxPoint.X Then
                                If _ElvDat(RowInd, ColInd) <> _NulVal Then
                                    PntLst.Add(New Point3d(PntEas, PntNor, _ElvDat(RowInd, ColInd)))
                                End If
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
    ''' Thins the grid by taking every StpVal-th row and column, always starting at index 0. For
    ''' example, 10 rows with a step of 3 keep rows 0, 3, 6 and 9. Calling Points with no argument
    ''' uses a step of 1 and returns every non-null node.
    ''' </summary>
    Default Public ReadOnly Property Points(Optional ByVal StpVal As Integer = 1) As List(Of Point3d)
        Get
            If _ValSur Then
                Dim RowInd, ColInd As UInteger
                Dim PntEas, PntNor As Double
                Dim PntLst As New List(Of Point3d)

                For RowInd = 0 To _NumRow - 1 Step StpVal
                    PntNor = _MinNor + RowInd * _CelHgt
                    For ColInd = 0 To _NumCol - 1 Step StpVal
                        If _ElvDat(RowInd, ColInd) <> _NulVal Then
                            PntEas = _MinEas + ColInd * _CelWid
                            PntLst.Add(New Point3d(PntEas, PntNor, _ElvDat(RowInd, ColInd)))
                        End If
                    Next
                Next
                Return PntLst
            Else
                Return New List(Of Point3d)
            End If
        End Get
    End Property
    Public Property ProjectCode() As String
        Get
            Return _PrjCod
        End Get
        Set(ByVal value As String)
            _PrjCod = value
        End Set
    End Property
    ''' <summary>
    ''' Discards the current array and allocates a new one of RowCount by ColumnCount, so both
    ''' counts must be set first. Every cell is filled with SetVal. The ADF branch of Import calls
    ''' this with _NulVal, so cells in tiles it never reads stay null.
    ''' </summary>
    Public Sub ResetElevData(ByVal SetVal As Double)
        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
        Dim RowIdx, ColIdx As Integer

        For RowIdx = 0 To _NumRow - 1
            For ColIdx = 0 To _NumCol - 1
                _ElvDat(RowIdx, ColIdx) = SetVal
            Next
        Next
    End Sub
    Property Rotation() As Double
        Get
            Return _RotAng
        End Get
        Set(ByVal value As Double)
            _RotAng = value
        End Set
    End Property
    Property RowCount() As Integer
        Get
            Return _NumRow
        End Get
        Set(ByVal value As Integer)
            _NumRow = value
        End Set
    End Property
    ''' <summary>
    ''' Only stores the two bounds. Nothing checks them against the data, yet the ADF, GRD and DSRB
    ''' branches of Import use this range to null out cells.
    ''' </summary>
    Public Sub SetElevRange(ByVal MinElv As Double, ByVal MaxElv As Double)
        _MinElv = MinElv
        _MaxElv = MaxElv
    End Sub
    ''' <summary>
    ''' Writes X, Y and Z through SupExtBinary for each non-null node, row by row from south to
    ''' north, with no header or count. FileMode.Create replaces any existing file. When no grid is
    ''' loaded, the file is not opened at all.
    ''' </summary>
    Public Sub WritePoints(ByVal FilNam As String)
        If _ValSur Then
            Using BinWrt As New BinaryWriter(File.Open(FilNam, FileMode.Create))
                Dim RowInd, ColInd As UInteger
                Dim PntEas, PntNor As Double

                For RowInd = 0 To _NumRow - 1
                    PntNor = _MinNor + RowInd * _CelHgt
                    For ColInd = 0 To _NumCol - 1
                        If _ElvDat(RowInd, ColInd) <> _NulVal Then
                            PntEas = _MinEas + ColInd * _CelWid
                            SupExtBinary.WriteDouble(BinWrt, PntEas, 1)
                            SupExtBinary.WriteDouble(BinWrt, PntNor, 1)
                            SupExtBinary.WriteDouble(BinWrt, _ElvDat(RowInd, ColInd), 1)
                        End If
                    Next
                Next
                BinWrt.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Chooses a reader from the upper-cased file extension. Each reader fills the counts, spacing,
    ''' extents and null marker, and unless HdrOnl is set it also fills _ElvDat. The shared block at
    ''' the end then fills in maximum extents and an elevation range that a branch left at its
    ''' sentinel values. Unrecognised extensions are converted to a temporary .ASC file and imported
    ''' through a recursive call.
    ''' </summary>
    Public Sub Import(ByVal FilNam As String, Optional ByVal HdrOnl As Boolean = False)
        Dim CurCul As Globalization.CultureInfo
        CurCul = Threading.Thread.CurrentThread.CurrentCulture
        ' Switching to en-US makes the culture-sensitive conversions used below, such as CDbl,
        ' CInt and implicit string-to-number assignment, read "." as the decimal separator. The
        ' caller's culture is restored at the end.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

        Dim FilExt As String = Path.GetExtension(FilNam).ToUpper

        Select Case FilExt
            Case ".ADF"
                Dim ErrMsg As String = ""
                Dim BndNam As String
                Dim HdrNam As String
                Dim StaNam As String
                Dim IndNam As String
                ' The named file is read as the tile data. The header, bounds, statistics and
                ' tile-index files are fixed names looked up in the same folder.
                Dim FilDir As String = Path.GetDirectoryName(FilNam) & "\"

                BndNam = FilDir & "dblbnd.adf"
                HdrNam = FilDir & "hdr.adf"
                IndNam = FilDir & "w001001x.adf"
                StaNam = FilDir & "sta.adf"
                ' Each check overwrites ErrMsg, so when several files are missing only the last
                ' one in this order is reported. With the header and statistics files both
                ' missing, the message reads "Statistics File Not Found!".
                If Not File.Exists(BndNam) Then ErrMsg = "Boundary File Not Found!"
                If Not File.Exists(HdrNam) Then ErrMsg = "Header Data File Not Found!"
                If Not File.Exists(IndNam) Then ErrMsg = "Tile Index File Not Found!"
                If Not File.Exists(StaNam) Then ErrMsg = "Statistics File Not Found!"
                ' The read path runs when IsInvalid reports that ErrMsg still holds its initial
                ' value, which happens only when none of the four checks fired.
                If SupExtStrings.IsInvalid(ErrMsg) Then
                    _PrjCod = Project.FindProjection(FilNam)
                    Dim IntVal As Integer
                    Dim ValTyp As Integer
                    Dim TilCol As Integer
                    Dim TilRow As Integer
                    Dim CelNumRow As Integer
                    Dim CelNumCol As Integer

                    ' Fields are read at fixed positions, and each Seek is relative to the current
                    ' position. Reordering, adding or dropping any read therefore shifts every
                    ' field that follows it.
                    Using BinRdr As BinaryReader = New BinaryReader(File.Open(HdrNam, FileMode.Open, FileAccess.Read))
                        Dim StrVal As String = New String(BinRdr.ReadChars(8))
                        BinRdr.BaseStream.Seek(8, SeekOrigin.Current)
                        ValTyp = SupExtBinary.ReadInt32(BinRdr, True)
                        BinRdr.BaseStream.Seek(236, SeekOrigin.Current)
                        _CelWid = SupExtBinary.ReadDouble(BinRdr, True)
                        _CelHgt = SupExtBinary.ReadDouble(BinRdr, True)
                        BinRdr.BaseStream.Seek(16, SeekOrigin.Current)
                        CelNumRow = SupExtBinary.ReadInt32(BinRdr, True)
                        CelNumCol = SupExtBinary.ReadInt32(BinRdr, True)
                        TilCol = SupExtBinary.ReadInt32(BinRdr, True)
                        BinRdr.BaseStream.Seek(4, SeekOrigin.Current)
                        TilRow = SupExtBinary.ReadInt32(BinRdr, True)
                        BinRdr.Close()
                    End Using

                    'Get the limiting extents from the data boundary file...
                    Using BinRdr As BinaryReader = New BinaryReader(File.Open(BndNam, FileMode.Open, FileAccess.Read))
                        _MinEas = SupExtBinary.ReadDouble(BinRdr, True)
                        _MinNor = SupExtBinary.ReadDouble(BinRdr, True)
                        _MaxEas = SupExtBinary.ReadDouble(BinRdr, True)
                        _MaxNor = SupExtBinary.ReadDouble(BinRdr, True)
                        BinRdr.Close()
                    End Using
                    ' Assigning a Double to an Integer rounds to the nearest whole number. A width
                    ' of 1000 with 30-unit cells gives 33.33, which becomes 33 columns.
                    _NumCol = (_MaxEas - _MinEas) / _CelWid
                    _NumRow = (_MaxNor - _MinNor) / _CelHgt

                    'Get the Min & Max elevations form the Statistics File...
                    Using BinRdr As BinaryReader = New BinaryReader(File.Open(StaNam, FileMode.Open, FileAccess.Read))
                        _MinElv = SupExtBinary.ReadDouble(BinRdr, True)
                        _MaxElv = SupExtBinary.ReadDouble(BinRdr, True)
                        BinRdr.Close()
                    End Using

                    If Not HdrOnl Then
                        ' Only a ValTyp of 2 is decoded here. Any other value leaves the grid
                        ' unloaded and echoes a message.
                        If ValTyp = 2 Then
                            ResetElevData(_NulVal)
                            Dim TilPos As New Dictionary(Of Integer, Integer)

                            ' After a fixed header, the index file holds pairs of Int32 until the
                            ' end of the stream, one pair per tile. Each pair is stored under the
                            ' next sequential key. The stored value is the first number doubled,
                            ' or -1 when the second number is zero or less, and -1 marks a tile
                            ' that holds no data.
                            Using BinRdr As BinaryReader = New BinaryReader(File.Open(IndNam, FileMode.Open, FileAccess.Read))
                                Dim TilStr As String = New String(BinRdr.ReadChars(8))
                                BinRdr.BaseStream.Seek(16, SeekOrigin.Current)
                                Dim TilTyp As Integer = SupExtBinary.ReadInt32(BinRdr, True)
                                BinRdr.BaseStream.Seek(72, SeekOrigin.Current)

                                While BinRdr.BaseStream.Position < BinRdr.BaseStream.Length
                                    Dim BndCol As Integer = SupExtBinary.ReadInt32(BinRdr, True)
                                    Dim BndRow As Integer = SupExtBinary.ReadInt32(BinRdr, True)
                                    TilPos.Add(TilPos.Count, IIf(BndRow > 0, BndCol * 2, -1))
                                End While
                                BinRdr.Close()
                            End Using

                            ' Copies the offsets into a list that the extraction loop indexes by
                            ' tile number through TilCnt.
                            Dim TilPnt As List(Of Integer) = New List(Of Integer)
                            For Each TilKvp As KeyValuePair(Of Integer, Integer) In TilPos
                                TilPnt.Add(TilKvp.Value)
                            Next

                            Dim ValStr As String

                            Using BrnRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                                BrnRdr.BaseStream.Seek(0, SeekOrigin.Begin)
                                ValStr = New String(BrnRdr.ReadChars(8))
                                BrnRdr.BaseStream.Seek(16, SeekOrigin.Current)
                                Dim VerVal As Integer = SupExtBinary.ReadInt32(BrnRdr, True)
                                BrnRdr.BaseStream.Seek(72, SeekOrigin.Current)

                                Dim TilCnt As Integer
                                Dim TilHgt As Integer
                                Dim TilWid As Integer
                                Dim RowPos As Integer
                                Dim ColPos As Integer
                                Dim ColBas As Integer
                                Dim RowBas As Integer
                                Dim FilVal As Single
                                Dim ValBts() As Byte
                                TilCnt = 0
                                ' TilWid is the number of tiles across, rounded up: 1000 columns
                                ' at 256 per tile gives (1000 + 255) \ 256 = 4. TilHgt divides the
                                ' index entry count by that, so 20 entries give 5 rows of tiles.
                                TilWid = (_NumCol + TilCol - 1) \ TilCol
                                TilHgt = TilPos.Count \ TilWid
                                FilVal = 0.0F
                                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Extracting: ", TilHgt)
                                For TilBsl As Integer = 0 To TilHgt - 1
                                    RowBas = TilBsl * TilRow
                                    For TilVrt As Integer = 0 To TilWid - 1
                                        ColBas = TilVrt * TilCol
                                        ' An empty tile still uses up an index entry, so TilCnt
                                        ' must advance before the loop moves on to the next tile.
                                        If TilPnt(TilCnt) < 0 Then TilCnt += 1 : Continue For
                                        ' Every tile is reached by an absolute seek, so reading
                                        ' stops early in one tile never misaligns the next.
                                        BrnRdr.BaseStream.Seek(TilPnt(TilCnt) + 2, SeekOrigin.Begin)
                                        For RowInd As Integer = 0 To TilRow - 1
                                            RowPos = RowBas + RowInd
                                            ' Rows that fall below the grid's last row are not
                                            ' read at all. Columns past the right edge are read
                                            ' and thrown away, which keeps the stream aligned
                                            ' within the row.
                                            If RowPos < _NumRow Then
                                                For ColInd As Integer = 0 To TilCol - 1
                                                    ColPos = ColBas + ColInd
                                                    ' Reversing the four bytes before
                                                    ' BitConverter.ToSingle turns big-endian floats into
                                                    ' the little-endian order that BitConverter expects
                                                    ' on Windows.
                                                    ValBts = BrnRdr.ReadBytes(4) : Array.Reverse(ValBts)
                                                    FilVal = BitConverter.ToSingle(ValBts, 0)
                                                    If ColPos < _NumCol Then
                                                        ' Tile rows run from the north edge downward, so the
                                                        ' row index is flipped. With 500 rows, RowPos 0
                                                        ' lands in index 499, the northernmost row.
                                                        _ElvDat((_NumRow - RowPos) - 1, ColPos) = FilVal
                                                    End If
                                                Next
                                            End If
                                        Next
                                        TilCnt += 1
                                    Next
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                Next
                                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                BrnRdr.Close()
                            End Using

                            Dim ElvVal As Double
                            ' Any cell outside the statistics file's min–max range is replaced
                            ' with the null marker, so Points and GetLinkData skip it.
                            For RowInd As Integer = 0 To _NumRow - 1
                                For ColInd As Integer = 0 To _NumCol - 1
                                    ElvVal = _ElvDat(RowInd, ColInd)
                                    If ElvVal < _MinElv OrElse ElvVal > _MaxElv Then
                                        _ElvDat(RowInd, ColInd) = _NulVal
                                    End If
                                Next
                            Next
                            _ValSur = True
                        Else
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unsupported Integer File Format !!!", True)
                        End If
                    End If

                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error: " & ErrMsg, True)
                End If


            ' The header is exactly six lines, each holding a keyword and a value. Commas are
            ' turned into points before splitting on single spaces. The keys are matched without
            ' regard to case.
            Case ".ASC"
                Using FilRdr As StreamReader = New StreamReader(FilNam)
                    Dim CelCnt As Integer = 1
                    Dim HdrLin As String
                    Dim HdrVec As List(Of String)
                    Dim HdrKey As String
                    Dim CelXVl As Double = 0
                    Dim CelYVl As Double = 0
                    Do
                        HdrLin = SupExtStrings.StripDouble(FilRdr.ReadLine.Trim).Replace(",", ".")
                        HdrVec = New List(Of String)(HdrLin.Split(" "c))
                        HdrKey = HdrVec(0).ToLower
                        Select Case HdrKey
                            Case "ncols" : _NumCol = SupExtStrings.ToInteger(HdrVec(1))
                            Case "nrows" : _NumRow = SupExtStrings.ToInteger(HdrVec(1))
                            Case "xllcenter" : CelXVl = SupExtStrings.ToDouble(HdrVec(1))
                            Case "yllcenter" : CelYVl = SupExtStrings.ToDouble(HdrVec(1))
                            Case "xllcorner" : _MinEas = SupExtStrings.ToDouble(HdrVec(1))
                            Case "yllcorner" : _MinNor = SupExtStrings.ToDouble(HdrVec(1))
                            Case "cellsize" : _CelWid = SupExtStrings.ToDouble(HdrVec(1)) : _CelHgt = SupExtStrings.ToDouble(HdrVec(1))
                            Case "nodata_value" : _NulVal = SupExtStrings.ToDouble(HdrVec(1))
                        End Select
                        CelCnt += 1
                    Loop Until CelCnt > 6

                    ' Centre-registered headers are turned into a lower-left corner by subtracting
                    ' half a cell. An xllcenter of 100.5 with a cellsize of 1 gives a _MinEas of
                    ' 100.
                    If CelXVl <> 0 And CelYVl <> 0 Then
                        _MinEas = CelXVl - (_CelWid / 2)
                        _MinNor = CelYVl - (_CelHgt / 2)
                    End If
                    ' The maximum is the last node's position, using n - 1 intervals. For example,
                    ' 100 rows of 10-unit cells from a _MinNor of 0 give a _MaxNor of 990.
                    _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                    _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))

                    If Not HdrOnl Then
                        Dim RowSrt As String = ""
                        Dim RowVec As New List(Of String)
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)

                        ' Data lines list the north row first, so rows fill from the top index
                        ' down. Each line is one row and must hold at least _NumCol values.
                        For RowIdx As Integer = _NumRow - 1 To 0 Step -1
                            RowSrt = SupExtStrings.StripDouble(FilRdr.ReadLine.Trim).Replace(",", ".")
                            RowVec = New List(Of String)(RowSrt.Split(" "c))
                            For ColIdx As Integer = 0 To _NumCol - 1
                                _ElvDat(RowIdx, ColIdx) = SupExtStrings.ToDouble(RowVec(ColIdx))
                            Next
                        Next
                        _ValSur = True
                    End If

                    FilRdr.Close()
                End Using


            ' BinaryReader reads little-endian values. The 3-character version text decides
            ' whether PrjNum and the ZeeCon multiplier follow the fixed header fields.
            Case ".BT"
                Using BinRdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    Dim PrjNum As Integer = 0
                    Dim ZeeCon As Single = 1.0
                    Dim HdrSig As String = New String(BinRdr.ReadChars(7))
                    Dim VerTyp As String = New String(BinRdr.ReadChars(3))
                    If HdrSig = "binterr" Then
                        _NumCol = BinRdr.ReadInt32
                        _NumRow = BinRdr.ReadInt32
                        Dim VarSiz As Int16 = BinRdr.ReadInt16
                        Dim IsInt As Int16 = BinRdr.ReadInt16
                        Dim PlnUni As Int16 = BinRdr.ReadInt16
                        Dim VerUni As Int16 = BinRdr.ReadInt16
                        Dim NulVal As Int16 = BinRdr.ReadInt16
                        _MinEas = BinRdr.ReadDouble
                        _MaxEas = BinRdr.ReadDouble
                        _MinNor = BinRdr.ReadDouble
                        _MaxNor = BinRdr.ReadDouble
                        _MinElv = Double.MaxValue
                        _MaxElv = Double.MinValue
                        If SupExtStrings.ToSingle(VerTyp) > 1.1 Then PrjNum = BinRdr.ReadInt16
                        If SupExtStrings.ToSingle(VerTyp) > 1.2 Then ZeeCon = BinRdr.ReadSingle
                        ' Spacing spreads the extent over n - 1 intervals, so a 0–1000 range with
                        ' 101 columns gives 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        If Not HdrOnl Then
                            Dim ElvVal As Double = 0.0
                            ' Elevation samples begin at byte 256, whatever the header length.
                            BinRdr.BaseStream.Seek(256, SeekOrigin.Begin)
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                            ' Samples are stored column by column, so the outer loop walks columns
                            ' and the inner loop walks rows from south to north.
                            For ColInd As UInteger = 0 To _NumCol - 1
                                For RowInd As UInteger = 0 To _NumRow - 1
                                    ' Only two sample encodings are read: 4-byte Singles when
                                    ' IsInt is 1, and 2-byte Int16 values when IsInt is 0. Each is
                                    ' multiplied by ZeeCon.
                                    If IsInt = 1 And VarSiz = 4 Then
                                        ElvVal = BinRdr.ReadSingle * ZeeCon
                                    ElseIf IsInt = 0 And VarSiz = 2 Then
                                        ElvVal = BinRdr.ReadInt16 * ZeeCon
                                    End If
                                    _ElvDat(RowInd, ColInd) = ElvVal
                                    ' The range is tracked while reading. This moves both bounds
                                    ' off their sentinels, so the shared block at the end of
                                    ' Import does not rescan the grid.
                                    _MinElv = Math.Min(ElvVal, _MinElv)
                                    _MaxElv = Math.Max(ElvVal, _MaxElv)
                                Next
                            Next
                        End If
                        ' The null marker is always set to -32768 here. The header's own Int16
                        ' field read into NulVal goes into _PrjCod instead when it is above 100,
                        ' and otherwise _PrjCod becomes 0.
                        _NulVal = -32768
                        _PrjCod = IIf(NulVal > 100, NulVal, 0)
                        ' Choose is 1-based, so PlnUni 0 maps to "Degrees" and 3 to "US Survey
                        ' Feet". Choose returns Nothing for any other value, which leaves only the
                        ' label text.
                        _DesStr = "Horz Units: " & Choose(PlnUni + 1, "Degrees", "Meters", "International Feet", "US Survey Feet")
                        _ValSur = True
                    End If
                    BinRdr.Close()
                End Using

#Region "DEM"
            ' The file is made of fixed-width ASCII fields in 1024-byte blocks, and Val parses
            ' them without regard to culture. Each profile is one column of elevations running
            ' north from its start point. All samples are first collected as points and then
            ' binned into a grid sized from their extents.
            Case ".DEM"
                Dim PnlSiz As Integer = 1024
                Dim HdrPnl As Integer = 144
                Dim PnlPos As Integer
                Dim PrfRec As Double
                Dim PrfNum As Integer
                Dim PrfStr As String
                Dim NodVal As Double
                Dim PrfLen As Integer
                Dim PrfLen6 As Integer
                Dim ElvPnt As Point3d
                Dim PnlNum As Integer
                Dim PntLst As New List(Of Point3d)
                Using BinRdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    ' The first 134 characters become the description. The cell spacing sits at
                    ' byte 816 and the profile count at byte 858, which becomes _NumCol.
                    _DesStr = New String(BinRdr.ReadChars(134))
                    BinRdr.BaseStream.Seek(816, SeekOrigin.Begin)
                    _CelWid = Val(New String(BinRdr.ReadChars(12)))
                    _CelHgt = Val(New String(BinRdr.ReadChars(12)))

                    BinRdr.BaseStream.Seek(858, SeekOrigin.Begin)
                    _NumCol = Val(New String(BinRdr.ReadChars(6)))
                    ' Profiles start at the second 1024-byte block.
                    BinRdr.BaseStream.Seek(PnlSiz, SeekOrigin.Begin)
                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Reading:", _NumCol)
                    For PrfIdx As Integer = 1 To _NumCol
                        PrfLen = Val(New String(BinRdr.ReadChars(6)))
                        PrfNum = Val(New String(BinRdr.ReadChars(6)))
                        PrfLen6 = Val(New String(BinRdr.ReadChars(6)))
                        PnlNum = Val(New String(BinRdr.ReadChars(6)))
                        ElvPnt = New Point3d(Val(New String(BinRdr.ReadChars(24))), Val(New String(BinRdr.ReadChars(24))), Val(New String(BinRdr.ReadChars(24))))
                        NodVal = Val(New String(BinRdr.ReadChars(24)))
                        NodVal = Val(New String(BinRdr.ReadChars(24)))
                        ' A profile header uses 4 × 6 + 5 × 24 = 144 characters, so the first
                        ' elevation of a profile starts at that offset within its block.
                        PnlPos = HdrPnl
                        For StpIdx As Integer = 0 To PrfLen6 - 1
                            PrfStr = New String(BinRdr.ReadChars(6))
                            PrfRec = Val(PrfStr)
                            PnlPos += 6
                            ' Fields do not cross a block boundary. Starting at 144, the 146th
                            ' value brings PnlPos to 1020, so 4 bytes are skipped to reach the
                            ' next block. After that, each full block holds 170 values (170 × 6 =
                            ' 1020).
                            If PnlPos >= 1018 Then
                                BinRdr.BaseStream.Seek(PnlSiz - PnlPos, SeekOrigin.Current)
                                PnlPos = 0
                            End If
                            ' The X of a profile stays fixed while Y climbs by one cell per
                            ' sample.
                            PntLst.Add(New Point3d(ElvPnt.X, ElvPnt.Y, PrfRec))
                            ElvPnt = New Point3d(ElvPnt.X, ElvPnt.Y + _CelHgt, ElvPnt.Z)
                        Next
                        ' The next profile starts on a block boundary, so the position is rounded
                        ' up to a multiple of 1024. Position 5000 gives 4.88, so the reader seeks
                        ' to block 5 at 5120. An exact 6144 stays at block 6.
                        PrfRec = BinRdr.BaseStream.Position / PnlSiz
                        If (PrfRec - Fix(PrfRec)) > 0.0 Then
                            PnlNum = Fix(PrfRec) + 1.0
                        Else
                            PnlNum = Fix(PrfRec)
                        End If
                        BinRdr.BaseStream.Seek(PnlNum * PnlSiz, SeekOrigin.Begin)
                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    Next
                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                    BinRdr.Close()
                End Using

                Dim PntExt As New Extents3d
                SupExtExtents3d.AddPoints(PntExt, PntLst)
                _MinNor = PntExt.MinPoint.Y
                _MinEas = PntExt.MinPoint.X
                _MinElv = PntExt.MinPoint.Z
                _MaxNor = PntExt.MaxPoint.Y
                _MaxEas = PntExt.MaxPoint.X
                _MaxElv = PntExt.MaxPoint.Z
                ' Rows span the Y extent plus one, so Y values from 0 to 3000 at a spacing of 30
                ' give 101 rows.
                _NumRow = (_MaxNor - _MinNor) / _CelHgt + 1
                _NulVal = -32767.0

                ' Every cell starts as null, so nodes that no profile reaches stay missing.
                ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                For RowInd As UInteger = 0 To _NumRow - 1
                    For ColInd As UInteger = 0 To _NumCol - 1
                        _ElvDat(RowInd, ColInd) = _NulVal
                    Next
                Next

                Dim DisDes As Double
                Dim RowDes As Integer
                Dim ColDes As Integer
                ' Each point drops into the cell found by truncating its offset divided by the
                ' spacing. An X that is 59.9 past _MinEas with 30-unit cells lands in column 1.
                ' The column index stays below _NumCol only while the profiles are spaced one
                ' CellWidth apart. A later point that falls in the same cell overwrites the
                ' earlier one.
                For Each PntTmp As Point3d In PntLst
                    DisDes = PntTmp.X - _MinEas
                    ColDes = Fix(DisDes / _CelWid)
                    DisDes = PntTmp.Y - _MinNor
                    RowDes = Fix(DisDes / _CelHgt)
                    _ElvDat(RowDes, ColDes) = PntTmp.Z
                Next
                _ValSur = True

#End Region

            ' Uses legacy VB file I/O on file number 1, with 1-based positions. After the
            ' 3-character signature check, the reader returns to the first byte and reads fixed
            ' blocks of 80, 648 and 2700 characters. The origin and counts are cut from the
            ' 648-character block with 1-based Mid positions.
            Case ".DT0", ".DT1"
                FileOpen(1, FilNam, OpenMode.Binary)
                Dim StrBrn As String = InputString(1, 3)
                If StrBrn = "UHL" Then
                    Seek(1, 1)
                    StrBrn = InputString(1, 80)
                    StrBrn = InputString(1, 648)
                    Dim MinStr As String = Mid(StrBrn, 186, 9)
                    ' The degree, minute and second digits are rebuilt into D°M'S" text for
                    ' Dms2DD. Only the longitude's trailing W flips the sign.
                    Dim MinNor As String = Mid(MinStr, 1, 2) & "°" & Mid(MinStr, 3, 2) & "'" & Mid(MinStr, 5, 2) & """"
                    Dim MinStrEas As String = Mid(StrBrn, 195, 10)
                    Dim MinEas As String = Mid(MinStrEas, 1, 3) & "°" & Mid(MinStrEas, 4, 2) & "'" & Mid(MinStrEas, 6, 2) & """"
                    _MinNor = SupGenConvert.Dms2DD(MinNor)
                    _MinEas = SupGenConvert.Dms2DD(MinEas)
                    If Right(UCase(MinStrEas), 1) = "W" Then _MinEas = -_MinEas

                    ' The substrings are converted to Integer implicitly, under the en-US culture
                    ' set above.
                    _NumRow = Mid(StrBrn, 282, 4)
                    _NumCol = Mid(StrBrn, 286, 4)

                    StrBrn = InputString(1, 2700)
                    Select Case Path.GetExtension(FilNam).ToUpper
                        ' The spacing comes from the extension alone, not from any field in the
                        ' header.
                        Case ".DT0" : _CelWid = 1000 : _CelHgt = 1000
                        Case ".DT1" : _CelWid = 100 : _CelHgt = 100
                        Case ".DT2" : _CelWid = 30 : _CelHgt = 30
                    End Select
                    If Not HdrOnl Then
                        Dim Cck As String
                        Dim Chk As String
                        Dim Eof As String
                        Dim LonCnt As Long
                        Dim LatCnt As Long
                        Dim Elv As Short
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        ' Data is stored one column per record, with rows running south to north.
                        ' Each record starts with a marker byte, and reading stops at the first
                        ' column whose marker is not &HAA, which leaves later columns at 0.
                        For CurCol As Long = 0 To _NumCol - 1
                            Cck = InputString(1, 1)
                            If Not Asc(Cck) = &HAA Then Exit For '"xaa"
                            Chk = InputString(1, 3)        'Verification Checksum Value !!!!!!!!!! (Stored in the file)
                            ' VB Long is 8 bytes, so each FileGet into LonCnt or LatCnt reads 8
                            ' bytes.
                            FileGet(1, LonCnt)
                            FileGet(1, LatCnt)

                            For CurRow As Long = 0 To _NumRow - 1
                                ' Each elevation is a 2-byte Short read by FileGet and then passed
                                ' through EndianInt32 before it is stored.
                                FileGet(1, Elv)
                                Elv = SupGenConvert.EndianInt32(Elv)
                                _ElvDat(CurRow, CurCol) = Elv
                            Next
                            Eof = InputString(1, 4)        'Minus (Complemt of 2s) Sum of Elevations
                        Next
                    End If

                End If
                FileClose(1)
                _ValSur = True

            ' The first 6 characters are checked before the file is reopened and read line by
            ' line. Data is parsed only after a GRD section header, and an EOG line ends the loop.
            Case ".E00"
                Dim LasRec As String = ""
                FileOpen(1, FilNam, OpenMode.Input)
                Dim RecSig As String = InputString(1, 6)
                FileClose(1)
                If RecSig = "EXP  0" Then
                    Dim BlnEof As Boolean = False
                    Dim RowRes As Short
                    Dim NulVal As Double
                    Dim CurRow As Long
                    Dim CurCol As Long
                    FileOpen(1, FilNam, OpenMode.Input)
                    Do Until BlnEof
                        Dim CurLin As String = LineInput(1)
                        Select Case Mid(CurLin, 1, 3)
                            Case "GRD"
                                CurLin = LineInput(1)
                                ' The column and row counts are 10-character fields, each
                                ' increased by 1. The text after position 22 is the file's null
                                ' threshold.
                                _NumCol = CInt(Mid(CurLin, 1, 10)) + 1
                                _NumRow = CInt(Mid(CurLin, 11, 10)) + 1
                                RowRes = Mid(CurLin, 21, 2)
                                NulVal = Mid(CurLin, 23, Len(CurLin) - 22)
                                CurLin = LineInput(1)
                                _CelWid = Mid(CurLin, 1, 21)
                                _CelHgt = Mid(CurLin, 22, Len(CurLin) - 21)
                                CurLin = LineInput(1)
                                _MinEas = Mid(CurLin, 1, 21)
                                _MinNor = Mid(CurLin, 22, Len(CurLin) - 21)

                                CurLin = LineInput(1)
                                ' This line is consumed so that the data lines start right after
                                ' it. Its second field overwrites the first in ErrVal.
                                Dim ErrVal As Double = Mid(CurLin, 1, 21)
                                ErrVal = Mid(CurLin, 22, Len(CurLin) - 21)

                                If Not HdrOnl Then
                                    ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                    For CurRow = 0 To _NumRow - 1
                                        For CurCol = 0 To _NumCol - 1
                                            _ElvDat(CurRow, CurCol) = _NulVal
                                        Next
                                    Next
                                    CurRow = 0
                                    CurCol = 0
                                    LasRec = "GRD"
                                Else
                                    ' In header-only mode, reading stops as soon as the section
                                    ' header is parsed.
                                    BlnEof = True
                                End If
                            Case "EOG"
                                BlnEof = True
                            Case Else
                                Select Case LasRec
                                    Case "GRD"
                                        Dim LinPos As Short = 1
                                        ' Each line holds up to five 14-character values. When a
                                        ' row's last column is filled, the rest of the line is
                                        ' skipped, so every row starts on a fresh line. Rows fill
                                        ' in file order, so the first row read becomes row 0 at
                                        ' _MinNor.
                                        For LinIdx As Short = 1 To 5
                                            Dim CurVal As String = Trim(Mid(CurLin, LinPos, 14))
                                            If SupExtStrings.IsValid(CurVal) Then
                                                Dim CurElv As Double = SupExtStrings.ToDouble(CurVal)
                                                ' Values at or below the file's null threshold, or
                                                ' below -32000, become _NulVal.
                                                If CurElv <= NulVal Or CurElv < -32000 Then
                                                    _ElvDat(CurRow, CurCol) = _NulVal
                                                Else
                                                    _ElvDat(CurRow, CurCol) = CurElv
                                                End If
                                                If CurCol = _NumCol - 1 Then
                                                    CurCol = 0
                                                    CurRow += 1
                                                    Exit For
                                                Else
                                                    CurCol += 1
                                                End If
                                            End If
                                            LinPos += 14
                                        Next
                                End Select
                        End Select
                    Loop
                End If
                FileClose(1)
                _ValSur = True

            Case ".GRD"
                Dim PrfSig As String
                Dim PrfLin As String
                Dim PrfStr As String
                FileOpen(1, FilNam, OpenMode.Input)
                PrfLin = LineInput(1).Trim
                FileClose(1)
                ' A first line beginning with "DS" selects the variant by its first four
                ' characters. Every other first line is treated as the CSAG text layout.
                PrfSig = IIf(Mid(PrfLin, 1, 2) = "DS", UCase(Mid(PrfLin, 1, 4)), "CSAG")
                Select Case PrfSig
                    Case "DSAA"
                        ' The whole file is joined into one space-separated token list. Token 0 is
                        ' the signature, tokens 1 and 2 are the column and row counts, tokens 3–8
                        ' are the X, Y and Z ranges, and the data starts at token 9.
                        FileOpen(1, FilNam, OpenMode.Input)
                        PrfStr = ""
                        Do Until EOF(1)
                            PrfLin = LineInput(1).Trim
                            If SupExtStrings.IsValid(PrfLin) Then
                                PrfLin = PrfLin.Replace(vbLf, " ")
                                PrfLin = PrfLin.Replace(vbCr, " ")
                                PrfLin = SupExtStrings.StripDouble(PrfLin)
                                PrfStr = PrfStr & " " & PrfLin
                            End If
                        Loop
                        FileClose(1)
                        Dim PrfVec() As String = PrfStr.Trim.Split(" "c)
                        _MinEas = SupExtStrings.ToDouble(PrfVec(3))
                        _MinNor = SupExtStrings.ToDouble(PrfVec(5))
                        _MaxEas = SupExtStrings.ToDouble(PrfVec(4))
                        _MaxNor = SupExtStrings.ToDouble(PrfVec(6))
                        _MinElv = SupExtStrings.ToDouble(PrfVec(7))
                        _MaxElv = SupExtStrings.ToDouble(PrfVec(8))

                        _NumRow = CLng(PrfVec(2))
                        _NumCol = CLng(PrfVec(1))
                        ' Spacing uses n - 1 intervals: X from 0 to 100 over 11 columns gives 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        _NulVal = -32767

                        If Not HdrOnl Then
                            Dim CurVal As Double
                            Dim ColInd As Long
                            Dim RowInd As Long
                            ' ValIdx is incremented before each use, so starting at 8 makes the
                            ' first value token 9. The values fill rows from the south, one column
                            ' at a time.
                            Dim ValIdx As Long = 8
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)

                            For RowInd = 0 To _NumRow - 1
                                For ColInd = 0 To _NumCol - 1
                                    ValIdx += 1
                                    CurVal = SupExtStrings.ToDouble(PrfVec(ValIdx))
                                    If CurVal < _MinElv Or CurVal > _MaxElv Then
                                        _ElvDat(RowInd, ColInd) = _NulVal
                                    Else
                                        _ElvDat(RowInd, ColInd) = CurVal
                                    End If
                                Next
                            Next
                        End If
                        _ValSur = True
                    Case "DSBB"
                        Dim PrfIdn As String
                        ' All fields are little-endian. Two Int16 counts are followed by six
                        ' Doubles for the X, Y and Z ranges, and then one Single per node, row by
                        ' row.
                        Using BinRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            PrfIdn = New String(BinRdr.ReadChars(4))
                            _NumCol = BinRdr.ReadInt16
                            _NumRow = BinRdr.ReadInt16
                            _MinEas = BinRdr.ReadDouble
                            _MaxEas = BinRdr.ReadDouble
                            _MinNor = BinRdr.ReadDouble
                            _MaxNor = BinRdr.ReadDouble
                            _MinElv = BinRdr.ReadDouble
                            _MaxElv = BinRdr.ReadDouble

                            _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                            _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)

                            If Not HdrOnl Then
                                Dim CurVal As Single
                                ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                For RowInd As UInteger = 0 To _NumRow - 1
                                    For ColInd As UInteger = 0 To _NumCol - 1
                                        CurVal = BinRdr.ReadSingle
                                        ' Out-of-range values take _NulVal. This branch never
                                        ' assigns _NulVal, so the marker is the one left by an
                                        ' earlier Import or the default of -32767.
                                        If CurVal < _MinElv Or CurVal > _MaxElv Then
                                            _ElvDat(RowInd, ColInd) = _NulVal
                                        Else
                                            _ElvDat(RowInd, ColInd) = SupExtSingle.ToDouble(CurVal)
                                        End If
                                    Next
                                Next
                            End If
                            BinRdr.Close()
                        End Using
                        _ValSur = True

                    Case "DSRB"
                        Dim BlnEof As Boolean = False
                        Dim SubSiz As Integer
                        Dim ValInt As Integer
                        Dim ValLen As Integer
                        Dim ValDat As Double
                        ' The file is a series of tagged sections, each starting with an Int32 tag
                        ' and an Int32 length. The four tag characters, read as a little-endian
                        ' Int32, come out reversed in hex, which is why each constant reads
                        ' backwards against its name.
                        Using BinRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            While Not BlnEof
                                ValInt = BinRdr.ReadInt32
                                ValLen = BinRdr.ReadInt32
                                Select Case Hex(ValInt)
                                    Case "42525344" '"DSRB"
                                        SubSiz = BinRdr.ReadInt32
                                    Case "44495247" '"GRID"
                                        ' Rows come before columns in this section, the reverse of
                                        ' the DSAA and DSBB layouts.
                                        _NumRow = BinRdr.ReadInt32
                                        _NumCol = BinRdr.ReadInt32
                                        _MinEas = BinRdr.ReadDouble
                                        _MinNor = BinRdr.ReadDouble
                                        _CelWid = BinRdr.ReadDouble
                                        _CelHgt = BinRdr.ReadDouble
                                        _MinElv = BinRdr.ReadDouble
                                        _MaxElv = BinRdr.ReadDouble
                                        _RotAng = BinRdr.ReadDouble
                                        _NulVal = BinRdr.ReadDouble
                                        ' Here the maximum extents use n intervals rather than n -
                                        ' 1.
                                        _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                        _MaxEas = _MinEas + (_CelWid * _NumCol)
                                        ' A positive null value from the file is replaced with
                                        ' -32767.
                                        If _NulVal > 0.0 Then _NulVal = -32767
                                    Case "41544144" '"DATA"
                                        If Not HdrOnl Then
                                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                                            For RowInd As Long = 0 To _NumRow - 1
                                                For ColInd As Long = 0 To _NumCol - 1
                                                    ValDat = BinRdr.ReadDouble
                                                    If ValDat < _MinElv Or ValDat > _MaxElv Then
                                                        _ElvDat(RowInd, ColInd) = _NulVal
                                                    Else
                                                        _ElvDat(RowInd, ColInd) = ValDat
                                                    End If
                                                Next
                                            Next
                                            ' The loop ends after the data section only when the
                                            ' stream is exhausted. Otherwise it reads the next
                                            ' section tag.
                                            If BinRdr.BaseStream.Position >= BinRdr.BaseStream.Length Then BlnEof = True
                                        Else
                                            BlnEof = True
                                        End If
                                    Case "49544C46" '"FLTI"
                                        BlnEof = True
                                End Select
                            End While
                            BinRdr.Close()
                        End Using
                        _ValSur = True
                    Case "CSAG"
                        Dim YMinVal, XMinVal, YMaxVal, XMaxVal As Double
                        Dim XCoeVal, YCoeVal As Double


                        ' Six header lines give the Y minimum, X minimum, Y maximum and X maximum,
                        ' followed by the X and Y interval counts. The value lines that follow are
                        ' read from this same open file.
                        FileOpen(1, FilNam, OpenMode.Input)
                        YMinVal = SupExtStrings.ToDouble(LineInput(1))
                        XMinVal = SupExtStrings.ToDouble(LineInput(1))
                        YMaxVal = SupExtStrings.ToDouble(LineInput(1))
                        XMaxVal = SupExtStrings.ToDouble(LineInput(1))
                        XCoeVal = SupExtStrings.ToDouble(LineInput(1))
                        YCoeVal = SupExtStrings.ToDouble(LineInput(1))

                        _MinNor = YMinVal
                        _MinEas = XMinVal
                        _MaxNor = YMaxVal
                        _MaxEas = XMaxVal

                        ' Counts are intervals plus one, and spacing is the range over the
                        ' intervals. X from 0 to 100 with 10 intervals gives 11 columns of 10
                        ' units each.
                        _NumRow = CInt(YCoeVal) + 1
                        _NumCol = CInt(XCoeVal) + 1
                        _CelWid = (XMaxVal - XMinVal) / XCoeVal
                        _CelHgt = (YMaxVal - YMinVal) / YCoeVal
                        _NulVal = -32767.0

                        If Not HdrOnl Then
                            ReDim _ElvDat(_NumRow, _NumCol)
                            For RowCur As UInteger = 0 To _NumRow - 1
                                For ColCur As UInteger = 0 To _NumCol - 1
                                    PrfLin = LineInput(1).Trim
                                    ' Each node is one line, in row order from the south. A line
                                    ' holding just "N" marks a missing node.
                                    If PrfLin = "N" Then
                                        _ElvDat(RowCur, ColCur) = _NulVal
                                    Else
                                        _ElvDat(RowCur, ColCur) = SupExtStrings.ToDouble(PrfLin)
                                    End If
                                Next
                            Next
                        End If
                        FileClose(1)
                        _ValSur = True
                End Select

            Case ".FLT"
                ' The header is a separate file with the same base name and an .hdr extension.
                ' Without it nothing is read and a message is echoed.
                Dim FilHdr As String = Path.ChangeExtension(FilNam, ".hdr")
                If File.Exists(FilHdr) Then
                    Dim OrdByt As String = "LSBFIRST"
                    Dim OrdBln As Boolean
                    Dim HdrLin As String
                    Dim HdrVec As List(Of String)
                    Dim HdrKey As String
                    Dim CelXVl As Double
                    Dim CelYVl As Double
                    Using HdrRdr As StreamReader = New StreamReader(FilHdr, System.Text.Encoding.Default)
                        ' Unlike the ASC branch, every header line is read and matched by its
                        ' keyword. CDbl and CInt depend on the en-US culture set at the top of
                        ' Import.
                        While HdrRdr.Peek >= 0
                            HdrLin = SupExtStrings.StripDouble(HdrRdr.ReadLine)
                            HdrVec = New List(Of String)(HdrLin.Split(" "c))
                            HdrKey = HdrVec(0).ToLower
                            Select Case HdrKey
                                Case "ncols" : _NumCol = CInt(HdrVec(1))
                                Case "nrows" : _NumRow = CInt(HdrVec(1))
                                Case "xllcenter" : CelXVl = CDbl(HdrVec(1))
                                Case "yllcenter" : CelYVl = CDbl(HdrVec(1))
                                Case "xllcorner" : _MinEas = CDbl(HdrVec(1))
                                Case "yllcorner" : _MinNor = CDbl(HdrVec(1))
                                Case "cellsize" : _CelWid = CDbl(HdrVec(1)) : _CelHgt = CDbl(HdrVec(1))
                                Case "nodata_value" : _NulVal = CDbl(HdrVec(1))
                                Case "byteorder" : OrdByt = HdrVec(1).ToUpper
                            End Select
                        End While
                        HdrRdr.Close()
                    End Using
                    ' The same centre-to-corner shift as in the ASC branch. This branch leaves
                    ' _MaxEas and _MaxNor unset, so the shared block at the end fills them using n
                    ' - 1 intervals.
                    If CelXVl <> 0 And CelYVl <> 0 Then
                        _MinEas = CelXVl - (_CelWid / 2)
                        _MinNor = CelYVl - (_CelHgt / 2)
                    End If

                    If Not HdrOnl Then
                        ' Byte order defaults to LSBFIRST, which matches BinaryReader, so only
                        ' other values need each Single swapped.
                        OrdBln = IIf(OrdByt = "LSBFIRST", True, False)
                        ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                        Using BinRdr = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            Dim FilVal As Single
                            ' Values are stored as 4-byte Singles, north row first, so rows fill
                            ' from the top index down.
                            For RowIdx As Long = _NumRow - 1 To 0 Step -1
                                For ColIdx As Long = 0 To _NumCol - 1
                                    FilVal = BinRdr.ReadSingle
                                    If Not OrdBln Then FilVal = SupGenConvert.EndianSingle(FilVal)
                                    If FilVal = _NulVal Then
                                        _ElvDat(RowIdx, ColIdx) = _NulVal
                                    Else
                                        _ElvDat(RowIdx, ColIdx) = SupExtSingle.ToDouble(FilVal)
                                    End If
                                Next
                            Next
                            BinRdr.Close()
                        End Using
                        _ValSur = True
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Companion Header File (*.HDR) Missing !!!", True)
                End If

            Case ".GXF"
                Dim StrVar As String
                Using GxfRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)

                    ' Keyword lines are matched without regard to case, and each keyword's value
                    ' is on the following line. Val ignores culture and turns an empty or
                    ' non-numeric line into 0.
                    While GxfRdr.Peek >= 0
                        StrVar = GxfRdr.ReadLine.Trim
                        Select Case StrVar.ToUpper
                            Case "#DUMMY" : _NulVal = Val(GxfRdr.ReadLine.Trim)
                            Case "#POINTS" : _NumCol = Val(GxfRdr.ReadLine.Trim)
                            Case "#PTSEPARATION" : _CelWid = Val(GxfRdr.ReadLine.Trim)
                            Case "#ROTATION" : _RotAng = Val(GxfRdr.ReadLine.Trim)
                            Case "#ROWS" : _NumRow = Val(GxfRdr.ReadLine.Trim)
                            Case "#RWSEPARATION" : _CelHgt = Val(GxfRdr.ReadLine.Trim)
                            Case "#TITLE" : _DesStr = GxfRdr.ReadLine.Trim
                            Case "#XORIGIN" : _MinEas = Val(GxfRdr.ReadLine.Trim)
                            Case "#YORIGIN" : _MinNor = Val(GxfRdr.ReadLine.Trim)
                            Case "#ZMINIMUM" : _MinElv = Val(GxfRdr.ReadLine.Trim)
                            Case "#ZMAXIMUM" : _MaxElv = Val(GxfRdr.ReadLine.Trim)
                            ' The maximum extents here use n intervals rather than n - 1.
                            Case "#GRID"
                                _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                _MaxEas = _MinEas + (_CelWid * _NumCol)
                                If Not HdrOnl Then
                                    Dim ColIdx As Integer = 0
                                    Dim RowIdx As Integer = 0
                                    Dim RowVec As List(Of String)
                                    ReDim _ElvDat(_NumRow - 1, _NumCol - 1)

                                    ' Values run across lines until a row has _NumCol entries, and
                                    ' then the next row begins. Rows fill from row 0 at _MinNor.
                                    ' This inner loop reads to the end of the file, which also
                                    ' ends the outer loop.
                                    While GxfRdr.Peek >= 0
                                        RowVec = New List(Of String)(GxfRdr.ReadLine.Split(" "c))
                                        For RowNxt As Integer = 0 To RowVec.Count - 1
                                            _ElvDat(RowIdx, ColIdx + RowNxt) = Val(RowVec(RowNxt))
                                        Next
                                        ColIdx += RowVec.Count
                                        If ColIdx = _NumCol Then
                                            RowIdx += 1
                                            ColIdx = 0
                                        End If
                                    End While
                                End If
                        End Select
                    End While
                    GxfRdr.Close()
                End Using
                _ValSur = True

            Case ".MSG"
                ' Files of 200 bytes or less are ignored and leave the grid unloaded.
                If FileLen(FilNam) > 200 Then
                    Dim FilNum As Integer
                    Dim HdrVar As GridSupport.GridHeader

                    FilNum = FreeFile()
                    FileOpen(FilNum, FilNam, OpenMode.Binary)
                    ' FileGet fills the GridHeader structure from the file's start using that
                    ' structure's own field layout.
                    FileGet(FilNum, HdrVar)

                    _CelHgt = HdrVar.CelHgt
                    _CelWid = HdrVar.CelWid
                    _CreNam = HdrVar.CreNam
                    _DatTim = HdrVar.DatTim
                    _DesStr = HdrVar.DesStr
                    _MaxEas = HdrVar.EasMax
                    _MinEas = HdrVar.EasMin
                    _MaxElv = HdrVar.ElvMax
                    _MinElv = HdrVar.ElvMin
                    _MaxNor = HdrVar.NorMax
                    _MinNor = HdrVar.NorMin
                    _NulVal = HdrVar.NulVal
                    _NumCol = HdrVar.NumCol
                    _NumRow = HdrVar.NumRow
                    _PrjCod = HdrVar.PrjCod
                    _RotAng = HdrVar.Rotate
                    If Not HdrOnl Then
                        ' Elevations are read only when the header's text field matches the
                        ' expected signature. The array is sized first because FileGet fills an
                        ' array in its existing shape, straight after the header.
                        If HdrVar.HdrStr = "MapWorks Surface Grid" Then
                            ReDim _ElvDat(_NumRow - 1, _NumCol - 1)
                            FileGet(FilNum, _ElvDat)
                        End If
                    End If

                    FileClose(FilNum)

                    _ValSur = True
                End If


            Case Else
                ' The converter executable is unpacked from a bundle next to the running assembly
                ' into the temp folder. It writes an .ASC file, which is then imported through a
                ' recursive call.
                Dim TmpPth As String = Path.GetTempPath & "DemZip.exe"
                Dim TmpFil As String = Path.GetTempPath & "tempfile.asc"
                Dim CmpPth As String = My.Application.Info.DirectoryPath & "\" & "SupportExec.bin"
                GenCompression.DecompressFile(CmpPth, Path.GetFileName(TmpPth), Path.GetTempPath)
                ' Removing any earlier output first means File.Exists below reflects only this
                ' run. File.Delete does not throw for a missing file.
                File.Delete(TmpFil)
                Using Cnv As New Process
                    With Cnv
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True
                        .StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(FilNam, """") & " -o " & SupExtStrings.InQuotes(TmpFil, """")
                        .StartInfo.FileName = TmpPth
                        .Start()
                        ' The output is read to its end before WaitForExit, so the child cannot
                        ' block on a full output pipe while this process waits for it.
                        .StandardOutput.ReadToEnd()
                        .WaitForExit()
                    End With
                End Using

                ' The recursive call passes no HdrOnl, so the whole grid is read even when only
                ' the header was requested. That call also sets and restores the culture on its
                ' own.
                If File.Exists(TmpFil) Then Import(TmpFil)
                File.Delete(TmpFil)
                File.Delete(TmpPth)
        End Select

        'Set any undefined grid limits to MIN & MAX...
        If _ValSur Then
            ' The maximum extents are filled only when both are still 0 or the sentinel, using n -
            ' 1 intervals. For example, 100 columns of 10-unit cells from a _MinEas of 0 give a
            ' _MaxEas of 990.
            If (_MaxEas = 0 Or _MaxEas = Double.MinValue) And (_MaxNor = 0 Or _MaxNor = Double.MinValue) Then
                _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
            End If
            If Not HdrOnl Then
                ' The range is rebuilt from the non-null cells whenever either bound is still a
                ' sentinel. A grid with no valid cells ends with both bounds at 0, so Extents
                ' never holds the sentinels.
                If _MinElv = Double.MaxValue Or _MaxElv = Double.MinValue Then
                    _MinElv = Double.MaxValue
                    _MaxElv = Double.MinValue
                    Dim CelElv As Double
                    For CelPosRow As UInteger = 0 To _NumRow - 1
                        For CelPosCol As UInteger = 0 To _NumCol - 1
                            CelElv = _ElvDat(CelPosRow, CelPosCol)
                            If CelElv <> _NulVal Then
                                _MaxElv = Math.Max(_MaxElv, CelElv)
                                _MinElv = Math.Min(_MinElv, CelElv)
                            End If
                        Next
                    Next
                    If _MinElv = Double.MaxValue Or _MaxElv = Double.MinValue Then
                        _MinElv = 0 : _MaxElv = 0
                    End If
                End If
            End If
        End If

        ' Restores the culture that was captured on entry.
        Threading.Thread.CurrentThread.CurrentCulture = CurCul

    End Sub
    ''' <summary>
    ''' Returns the node's plan position and its stored Z without checking for the null marker. An
    ''' index outside the array throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GridNodePnt(ByVal RowInd As Long, ByVal ColInd As Long) As Point3d
        Dim PntEas As Double = _MinEas + (ColInd * _CelWid)
        Dim PntNor As Double = _MinNor + (RowInd * _CelHgt)
        Dim PntElv As Double = _ElvDat(RowInd, ColInd)
        Return New Point3d(PntEas, PntNor, PntElv)
    End Function
    ''' <summary>
    ''' Widens the six stored bounds to take in the point. Because the fields start at the opposite
    ''' extremes, the first call sets all six to that point.
    ''' </summary>
    Private Sub UpdateExtents(ByVal AddPnt As Point3d)
        _MinNor = Math.Min(_MinNor, AddPnt.Y)
        _MaxNor = Math.Max(_MaxNor, AddPnt.Y)
        _MinEas = Math.Min(_MinEas, AddPnt.X)
        _MaxEas = Math.Max(_MaxEas, AddPnt.X)
        _MinElv = Math.Min(_MinElv, AddPnt.Z)
        _MaxElv = Math.Max(_MaxElv, AddPnt.Z)
    End Sub
#Region "Private"
    Dim _CreNam As String = ""
    Dim _DesStr As String = ""
    Dim _PrjCod As String = ""
    Dim _DatTim As Date = Now
    Dim _CelWid As Double = 0.0
    Dim _CelHgt As Double = 0.0
    Dim _NumCol As Integer = 0
    Dim _NumRow As Integer = 0
    ''' <summary>
    ''' Used as the missing-node marker by every branch that does not set its own, and compared
    ''' exactly wherever nodes are filtered.
    ''' </summary>
    Dim _NulVal As Double = -32767.0
    ''' <summary>
    ''' Stored from the DSRB, GXF and MSG branches, but none of the members here apply it to node
    ''' coordinates.
    ''' </summary>
    Dim _RotAng As Double = 0.0
    ''' <summary>
    ''' Indexed as (row, column), with row 0 at _MinNor. It stays Nothing until an Import branch or
    ''' ResetElevData allocates it.
    ''' </summary>
    Dim _ElvDat(,) As Double = Nothing
    Dim _ValSur As Boolean = False
    Dim _HorUni As Integer = 0
    Dim _VerUni As Integer = 0
    ''' <summary>
    ''' The minimums start at Double.MaxValue and the maximums at Double.MinValue, so the first
    ''' Math.Min or Math.Max takes the real value. Import treats these values as unset.
    ''' </summary>
    Dim _MinEas As Double = Double.MaxValue
    Dim _MinNor As Double = Double.MaxValue
    Dim _MinElv As Double = Double.MaxValue
    Dim _MaxEas As Double = Double.MinValue
    Dim _MaxNor As Double = Double.MinValue
    Dim _MaxElv As Double = Double.MinValue
#End Region
End Class
