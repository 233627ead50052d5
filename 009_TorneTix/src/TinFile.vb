' Reads and writes a triangulated surface in several file layouts chosen by the file extension: a
' list of 3D points, triangles that refer to those points by zero-based index, optional edges, six
' extent values and a few descriptive fields. Import fills the private lists and extent fields,
' then sets IsValid when a reader finishes. Export writes that same state out and returns whether
' a writer ran. Both switch the thread culture to en-US for their run, so numbers parse and print
' with a point as the decimal separator, and restore the saved culture at the end. Several readers
' add to the lists the instance already holds rather than clearing them first.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Globalization
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class TinFile
    Private _CreNam As String = ""
    Public Property Creator As String
        Get
            Return _CreNam
        End Get
        Set(value As String)
            _CreNam = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at the construction time. The MST readers set it from the file, and the TN3, TS, TTM
    ''' and XML readers set it to Now. MST export writes it as a 14-character yyyyMMddHHmmss stamp.
    ''' </summary>
    Private _DatTim As Date = Now
    Public Property DateTime As Date
        Get
            Return _DatTim
        End Get
        Set(value As Date)
            _DatTim = value
        End Set
    End Property

    Private _DesStr As String = ""
    Public Property Description As String
        Get
            Return _DesStr
        End Get
        Set(value As String)
            _DesStr = value
        End Set
    End Property

    ''' <summary>
    ''' The maxima start at Double.MinValue and the minima (below) at Double.MaxValue, so the first
    ''' UpdateExtents call sets both bounds to that point. Until something sets them, Extents
    ''' returns a box whose minimum lies above its maximum.
    ''' </summary>
    Private _MaxEas As Double = Double.MinValue
    Private _MaxElv As Double = Double.MinValue
    Private _MaxNor As Double = Double.MinValue

    ''' <summary>
    ''' Each edge holds two point indices. The NET reader, the legacy MST reader and the TTM reader
    ''' fill this list, and the NET and TTM writers read it.
    ''' </summary>
    Private _EdgLst As List(Of TinEdge) = New List(Of TinEdge)
    Public Property Edges As List(Of TinEdge)
        Get
            Return _EdgLst
        End Get
        Set(value As List(Of TinEdge))
            _EdgLst = value
        End Set
    End Property

    Private _HdrCnt As Integer() = {0, 0, 0}
    ''' <summary>
    ''' The point, triangle and edge counts the file's header gives, kept by the readers that
    ''' honour HdrOnl (ITF, MST, TTM), so a header-only read still knows them; 0 where the file
    ''' holds no such count (ITF and MST02 hold no edges).
    ''' </summary>
    Public ReadOnly Property HeaderCounts As Integer()
        Get
            Return _HdrCnt
        End Get
    End Property

    Private _MinEas As Double = Double.MaxValue
    Private _MinElv As Double = Double.MaxValue
    Private _MinNor As Double = Double.MaxValue
    ''' <summary>
    ''' Built afresh on every get from the six fields, with X as easting, Y as northing and Z as
    ''' elevation. The TTM writer centres its stored offsets on this box, so setting Extents before
    ''' an export changes the bytes written.
    ''' </summary>
    Public Property Extents As Extents3d
        Get
            Dim MinPnt As Point3d = New Point3d(_MinEas, _MinNor, _MinElv)
            Dim MaxPnt As Point3d = New Point3d(_MaxEas, _MaxNor, _MaxElv)

            Return New Extents3d(MinPnt, MaxPnt)
        End Get
        Set(value As Extents3d)
            _MinEas = value.MinPoint.X
            _MinNor = value.MinPoint.Y
            _MinElv = value.MinPoint.Z

            _MaxEas = value.MaxPoint.X
            _MaxNor = value.MaxPoint.Y
            _MaxElv = value.MaxPoint.Z
        End Set
    End Property

    Private _HorUni As Integer = 0
    ''' <summary>
    ''' Set from the ITF header or the legacy MST header. The ITF writer stores its length and
    ''' characters, and that length also fixes where the ITF extents start.
    ''' </summary>
    Private _PrjCod As String = ""

    Private _PntLst As List(Of Point3d) = New List(Of Point3d)
    ''' <summary>
    ''' Filters on X and Y only, with both bounds inclusive; Z is ignored. For limits (0,0)-(10,10),
    ''' the point (10,5,99) is kept and (10.1,5,0) is dropped. The result is a new list, so adding
    ''' to it leaves the surface unchanged.
    ''' </summary>
    Public ReadOnly Property Points(ByVal LimExt As Extents3d) As List(Of Point3d)
        Get
            Dim RetLst As List(Of Point3d) = New List(Of Point3d)
            For Each CurPnt In _PntLst
                If (CurPnt.Y >= LimExt.MinPoint.Y And CurPnt.Y <= LimExt.MaxPoint.Y) Then
                    If (CurPnt.X >= LimExt.MinPoint.X And CurPnt.X <= LimExt.MaxPoint.X) Then
                        RetLst.Add(CurPnt)
                    End If
                End If
            Next

            Return RetLst
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored list itself. Triangles and edges index into it by position, so removing
    ''' or reordering points shifts every index that follows the change.
    ''' </summary>
    Public Property Points As List(Of Point3d)
        Get
            Return _PntLst
        End Get
        Set(value As List(Of Point3d))
            _PntLst = value
        End Set
    End Property

    Public ReadOnly Property PointCount As Integer
        Get
            Return _PntLst.Count
        End Get
    End Property

    Public Property ProjectCode As String
        Get
            Return _PrjCod
        End Get
        Set(value As String)
            _PrjCod = value
        End Set
    End Property

    ''' <summary>
    ''' Each triangle holds three zero-based indices into _PntLst. Every writer except CSV indexes
    ''' _PntLst or its neighbour data with them, so an index that is out of range throws during
    ''' Export.
    ''' </summary>
    Private _TriLst As List(Of TinTriangle) = New List(Of TinTriangle)
    Public Property Triangles As List(Of TinTriangle)
        Get
            Return _TriLst
        End Get
        Set(value As List(Of TinTriangle))
            _TriLst = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True by a reader when it completes. It stays False for an unknown extension, a TN3
    ''' file that is not in the ASCII layout, a TS file without its signature line, and an XML file
    ''' that does not have exactly one Surfaces element.
    ''' </summary>
    Private _ValSur As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _ValSur
        End Get
    End Property

    ''' <summary>
    ''' Holds one record from the companion point file of the TIN format. It is kept only until the
    ''' point-number filter decides which records become surface points.
    ''' </summary>
    Private Structure SvyPoint
        Public Point As String
        Public Easting As Double
        Public Northing As Double
        Public Elevation As Double
        Public Description As String
    End Structure

    ''' <summary>
    ''' The extension selects the reader. HdrOnl is honoured by the ITF, MST and TTM readers only;
    ''' every other reader loads the whole file whatever the flag says.
    ''' </summary>
    Public Sub Import(ByVal FilNam As String, Optional ByVal HdrOnl As Boolean = False)
        Dim BegTim As Date = Now
        ' Prints a start message, and the end of the method prints either the elapsed time,
        ' formatted like "1.234 Seconds", or an error line when IsValid is False.
        EchoString(ActEdt, "DS> Reading TIN File ... ", False)
        DoEvents()

        Dim SavCul As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Makes CDbl, CInt, the implicit string-to-Double conversions and ToString use en-US
        ' rules, so "1234.5" parses the same on any machine. The saved culture is put back after
        ' the Select.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        ' The extension is upper-cased, so ".itf" and ".ITF" take the same branch. For an
        ' extension that is not listed, nothing is read and IsValid keeps its previous value.
        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".ITF"
                ' ITF layout: a 5-character signature, then Int32 point count, Int32 triangle
                ' count, Int32 offset of the extents block, Int32 project length, and then the
                ' project characters.
                Using TinRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    TinRdr.BaseStream.Seek(0, SeekOrigin.Begin)
                    Dim HdrStr As String = New String(TinRdr.ReadChars(5))
                    Dim NumPts As Integer = TinRdr.ReadInt32
                    Dim NumTri As Integer = TinRdr.ReadInt32
                    ' Kept even for a header-only read. ITF holds no edge count, so the third slot
                    ' is 0.
                    _HdrCnt = {NumPts, NumTri, 0}

                    Dim HedByt As Integer = TinRdr.ReadInt32
                    Dim PrjLen As Integer = TinRdr.ReadInt32
                    ' BoundCount with an item size of 1 caps the character count at the bytes left
                    ' in the stream. A negative length becomes 0 and yields an empty project
                    ' string.
                    Dim PrjStr As String = New String(TinRdr.ReadChars(BoundCount(PrjLen, TinRdr.BaseStream, 1)))

                    ' A project string shorter than 20 characters is taken as the code itself. A
                    ' longer one is passed through Project.EvaluatePrjString, and its result
                    ' becomes the code.
                    If (PrjStr.Length < 20) Then
                        _PrjCod = PrjStr
                    Else
                        _PrjCod = Project.EvaluatePrjString(PrjStr)
                    End If

                    ' Positions at the stored header offset instead of relying on the bytes
                    ' consumed so far, so the extents block is found even if the project text was
                    ' read short.
                    TinRdr.BaseStream.Seek(HedByt, SeekOrigin.Begin)
                    ' Only TIN02 carries an extents block. Its order is MinEas, MaxNor, MaxEas,
                    ' MinNor (one corner's east and north, then the opposite corner's), followed
                    ' by two single-precision elevations.
                    If (HdrStr.ToUpper = "TIN02") Then
                        _MinEas = TinRdr.ReadDouble : _MaxNor = TinRdr.ReadDouble
                        _MaxEas = TinRdr.ReadDouble : _MinNor = TinRdr.ReadDouble
                        _MinElv = TinRdr.ReadSingle : _MaxElv = TinRdr.ReadSingle
                    End If

                    ' Points and triangles are read only for TIN01 and TIN02 files on a full read.
                    ' Any other signature ends with header values only, and IsValid is still set
                    ' to True below.
                    If (HdrOnl = False And (HdrStr.ToUpper = "TIN02" Or HdrStr.ToUpper = "TIN01")) Then
                        ' Each point record is 20 bytes (two doubles and a single), and BoundCount
                        ' uses that size to cap only the initial list capacity. The loop still
                        ' runs NumPts times, so a file shorter than its counts claim ends in an
                        ' EndOfStreamException from the reader.
                        _PntLst = New List(Of Point3d)(BoundCount(NumPts, TinRdr.BaseStream, 20))
                        For Ptr As Integer = 0 To (NumPts - 1)
                            Dim Eas As Double = TinRdr.ReadDouble
                            Dim Nor As Double = TinRdr.ReadDouble
                            ' Elevation is stored as a single, so it carries about seven
                            ' significant digits before it is widened into the Point3d.
                            Dim Elv As Single = TinRdr.ReadSingle

                            _PntLst.Add(New Point3d(Eas, Nor, Elv))
                        Next

                        'For TIN01 files create extents from points
                        If (HdrStr.ToUpper = "TIN01") Then
                            ' TIN01 has no extents block, so the extents come from the loaded
                            ' points. A header-only TIN01 read leaves the extents at their initial
                            ' values.
                            Dim TmpExt As Extents3d = SupExtPoint3d.Extents(_PntLst)
                            _MinEas = TmpExt.MinPoint.X : _MaxNor = TmpExt.MaxPoint.Y : _MaxEas = TmpExt.MaxPoint.X
                            _MinNor = TmpExt.MinPoint.Y : _MinElv = TmpExt.MinPoint.Z : _MaxElv = TmpExt.MaxPoint.Z
                        End If

                        ' Each triangle is three UInt32 indices, 12 bytes, and they are taken as
                        ' zero-based indices into the points just read.
                        _TriLst = New List(Of TinTriangle)(BoundCount(NumTri, TinRdr.BaseStream, 12))
                        Dim CurTri As TinTriangle = Nothing
                        For Ptr As Integer = 0 To (NumTri - 1)
                            CurTri.Id1 = TinRdr.ReadUInt32 : CurTri.Id2 = TinRdr.ReadUInt32
                            CurTri.Id3 = TinRdr.ReadUInt32

                            _TriLst.Add(CurTri)
                        Next
                    End If

                    TinRdr.Close()
                    _ValSur = True
                End Using
            Case ".MST"
                ' ASCII decoding makes each ReadChars character one byte, matching the single-byte
                ' text written by the MST writer.
                Using BinRdr As BinaryReader = New BinaryReader(File.OpenRead(FilNam), Encoding.ASCII)
                    Dim HdrStr As String = New String(BinRdr.ReadChars(5))

                    ' MST02 layout: signature, an Int16 description length, the description text,
                    ' a 14-character timestamp, six extent doubles, an Int32 point count with
                    ' 24-byte points, then an Int32 triangle count with three UInt32 indices per
                    ' triangle.
                    If HdrStr = "MST02" Then
                        Dim DesLen As Int16 = BinRdr.ReadInt16
                        _DesStr = New String(BinRdr.ReadChars(DesLen))
                        ' The 14 characters are in the yyyyMMddHHmmss form the MST writer
                        ' produces, and SupExtStrings.ToDate converts them.
                        Dim DatStr As String = New String(BinRdr.ReadChars(14))
                        _DatTim = SupExtStrings.ToDate(DatStr)

                        ' Minima come first, then maxima, each in easting, northing, elevation
                        ' order. This is the same order the writer uses.
                        _MinEas = BinRdr.ReadDouble
                        _MinNor = BinRdr.ReadDouble
                        _MinElv = BinRdr.ReadDouble

                        _MaxEas = BinRdr.ReadDouble
                        _MaxNor = BinRdr.ReadDouble
                        _MaxElv = BinRdr.ReadDouble

                        Dim NumPnts As Integer = BinRdr.ReadInt32
                        ' The triangle count follows the points; a header-only read skips to it.
                        If HdrOnl Then BinRdr.BaseStream.Seek(CLng(NumPnts) * 24, SeekOrigin.Current) : _HdrCnt = {NumPnts, BinRdr.ReadInt32, 0}

                        If Not HdrOnl Then
                            ' A full read replaces the point list but appends triangles to
                            ' whatever _TriLst already holds.
                            _PntLst = New List(Of Point3d)(BoundCount(NumPnts, BinRdr.BaseStream, 24))
                            For Ptr As Integer = 0 To NumPnts - 1
                                Dim Eas As Double = BinRdr.ReadDouble
                                Dim Nor As Double = BinRdr.ReadDouble
                                Dim Elv As Double = BinRdr.ReadDouble

                                _PntLst.Add(New Point3d(Eas, Nor, Elv))
                            Next

                            Dim Numtris As Integer = BinRdr.ReadInt32
                            Dim Curtri As TinTriangle = Nothing
                            For ptr As Integer = 0 To Numtris - 1
                                Curtri.Id1 = BinRdr.ReadUInt32
                                Curtri.Id2 = BinRdr.ReadUInt32
                                Curtri.Id3 = BinRdr.ReadUInt32

                                _TriLst.Add(Curtri)
                            Next
                        End If

                        BinRdr.Close()
                        _ValSur = True
                    Else
                        ' Any other signature is read as the legacy layout. The binary reader is
                        ' closed first, and the file is then reopened through the Visual Basic
                        ' file-number functions so that FileGet can fill whole structures.
                        BinRdr.Close()

                        'Handle the older legacy format
                        Dim UseHed As OldHeader = New OldHeader
                        Dim UseFil As Integer = FreeFile()
                        FileOpen(UseFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                        ' One FileGet reads the entire OldHeader structure. The file position then
                        ' sits just past it, so the point, edge and triangle arrays below are read
                        ' in sequence from there.
                        FileGet(UseFil, UseHed)
                        SetVarsFromHeader(UseHed)
                        ' Stored before the HdrOnl test, so header-only reads still report the
                        ' legacy counts, including edges.
                        _HdrCnt = {UseHed.NumPts, UseHed.NumTri, UseHed.NumEdg}

                        If Not HdrOnl Then
                            Dim CurPnt As Point3d = Nothing

                            ' Only this header signature leads to loading points, edges and
                            ' triangles. Any other legacy signature still marks the surface valid,
                            ' with only the header values set.
                            If (UseHed.HdrStr = "MapWorks Surface Tin") Then
                                ' Rejects negative counts and counts whose sum exceeds the file
                                ' length in bytes before any arrays are sized. For example, a
                                ' header claiming 10,000 points in a 4,000-byte file throws
                                ' InvalidDataException. Each element takes at least one byte, so
                                ' this is a loose bound that stops only counts no file of that
                                ' size could hold.
                                If (UseHed.NumPts < 0 OrElse UseHed.NumEdg < 0 OrElse UseHed.NumTri < 0 OrElse
                                    CLng(UseHed.NumPts) + CLng(UseHed.NumEdg) + CLng(UseHed.NumTri) > LOF(UseFil)) Then
                                    FileClose(UseFil)
                                    Throw New InvalidDataException("Surface counts exceed the file size.")
                                End If

                                ' The arrays are sized exactly to the counts. Each FileGet on an
                                ' array fills every element in order from the current position, so
                                ' the file must hold all points, then all edges, then all
                                ' triangles.
                                Dim AduPnt(0 To UseHed.NumPts - 1) As PointD3
                                Dim AduEdg(0 To UseHed.NumEdg - 1) As OldEdge
                                Dim AduTri(0 To UseHed.NumTri - 1) As OldTriangle

                                FileGet(UseFil, AduPnt)
                                FileGet(UseFil, AduEdg)
                                FileGet(UseFil, AduTri)

                                _PntLst = New List(Of Point3d)(UseHed.NumPts)
                                For PtrPnt As Integer = 0 To UseHed.NumPts - 1
                                    CurPnt = New Point3d(AduPnt(PtrPnt).X, AduPnt(PtrPnt).Y, AduPnt(PtrPnt).Z)
                                    _PntLst.Add(CurPnt)
                                Next

                                ' Edge and triangle indices are copied as stored, with no shift.
                                ' This assumes the legacy file already uses zero-based point
                                ' indices.
                                _EdgLst = New List(Of TinEdge)(UseHed.NumEdg)
                                For PtrEdg As Integer = 0 To UseHed.NumEdg - 1
                                    Dim CurEdg As TinEdge = Nothing
                                    CurEdg.Id1 = AduEdg(PtrEdg).Id1
                                    CurEdg.Id2 = AduEdg(PtrEdg).Id2
                                    _EdgLst.Add(CurEdg)
                                Next

                                _TriLst = New List(Of TinTriangle)(UseHed.NumTri)
                                For PtrTri As Integer = 0 To UseHed.NumTri - 1
                                    Dim CurTri As TinTriangle = Nothing
                                    CurTri.Id1 = AduTri(PtrTri).Id1
                                    CurTri.Id2 = AduTri(PtrTri).Id2
                                    CurTri.Id3 = AduTri(PtrTri).Id3

                                    _TriLst.Add(CurTri)
                                Next
                            End If
                        End If

                        FileClose(UseFil)

                        _ValSur = True
                    End If
                End Using
            Case ".NET"
                Dim CurIdx As String = ""
                ' Lines that equal one of these names, after trimming and upper-casing, switch the
                ' section that the following lines are read into.
                Dim PrsLst As List(Of String) = New List(Of String)({"NODES", "EDGES", "TRIANGLES"})

                Using NetRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)
                    Do While NetRdr.Peek >= 0
                        Dim CurStr As String = NetRdr.ReadLine.Trim.ToUpper
                        If (PrsLst.Contains(CurStr)) Then
                            CurIdx = CurStr
                        Else
                            ' Each data line is passed through SupExtStrings.StripDouble and then
                            ' split on single spaces. Field 0 is converted with CInt even though
                            ' its value is never used, so every data line, including any before
                            ' the first section name, must begin with a number.
                            CurStr = SupExtStrings.StripDouble(CurStr)
                            Dim NetFld As List(Of String) = New List(Of String)(CurStr.Split(" "))
                            Dim RcdNum As Integer = CInt(NetFld.Item(0))

                            Select Case CurIdx
                                ' Nodes are appended in file order and their record numbers are
                                ' ignored. Edges refer to nodes by 1-based position, so node
                                ' records must be listed as 1, 2, 3 and so on for those references
                                ' to land on the right points.
                                Case "NODES"
                                    Dim CurEas As Double = CDbl(NetFld.Item(1))
                                    Dim CurNor As Double = CDbl(NetFld.Item(2))
                                    Dim CurElv As Double = CDbl(NetFld.Item(3))
                                    Dim CurPnt As Point3d = New Point3d(CurEas, CurNor, CurElv)
                                    UpdateExtents(CurPnt)

                                    _PntLst.Add(CurPnt)
                                Case "EDGES"
                                    Dim CurEdg As TinEdge = Nothing
                                    ' Converts the 1-based node references to 0-based indices. For
                                    ' example, the line "3 5 9 1" gives an edge from index 4 to
                                    ' index 8.
                                    CurEdg.Id1 = CUInt(CDbl(NetFld.Item(1)) - 1)
                                    CurEdg.Id2 = CUInt(CDbl(NetFld.Item(2)) - 1)
                                    ' The stored flag is reduced by one and then converted to
                                    ' Boolean, so a stored 1 gives False and any other value gives
                                    ' True.
                                    CurEdg.Int = CBool(CDbl(NetFld(3)) - 1)
                                    _EdgLst.Add(CurEdg)
                                Case "TRIANGLES"
                                    'Create a list to hold triangles points
                                    '  We may add the same points multiple times as we don't have an adjacency array but we get a clean structure
                                    Dim LstTri As List(Of Integer) = New List(Of Integer)
                                    'Create triangles from structured file
                                    For Idx As Integer = 1 To 3
                                        ' Triangle fields are 1-based edge numbers looked up in
                                        ' _EdgLst, so the EDGES section must come before TRIANGLES
                                        ' in the file. The distinct endpoints of the three edges
                                        ' are collected in order of first appearance.
                                        Dim CurEdg As TinEdge = _EdgLst(CInt(CDbl(NetFld(Idx)) - 1))
                                        If Not LstTri.Contains(CInt(CurEdg.Id1)) Then LstTri.Add(CInt(CurEdg.Id1))
                                        If Not LstTri.Contains(CInt(CurEdg.Id2)) Then LstTri.Add(CInt(CurEdg.Id2))
                                    Next

                                    'Ensure we have 3 sides to a triangle
                                    If (LstTri.Count = 3) Then
                                        ' Exactly three distinct nodes means the edges close a
                                        ' triangle. For edges (0,1), (1,2) and (2,0), LstTri
                                        ' becomes [0,1,2]. Edge sets that do not give three
                                        ' distinct nodes are skipped.
                                        Dim LstPnt As List(Of Point3d) = New List(Of Point3d) From {_PntLst(LstTri(0)),
                                                                                                    _PntLst(LstTri(1)),
                                                                                                    _PntLst(LstTri(2))}
                                        ' When SupExtPoint3d.Clockwise reports True for the three
                                        ' points, reversing the order flips the winding, for
                                        ' example [0,1,2] becomes [2,1,0]. This gives every stored
                                        ' triangle the same winding.
                                        If (SupExtPoint3d.Clockwise(LstPnt)) Then LstTri.Reverse()

                                        Dim CurTri As TinTriangle = Nothing
                                        CurTri.Id1 = LstTri(0) : CurTri.Id2 = LstTri(1)
                                        CurTri.Id3 = LstTri(2)
                                        _TriLst.Add(CurTri)
                                    End If
                            End Select
                        End If
                    Loop
                    NetRdr.Close()

                    _DesStr = "Imported .NET file " & FilNam
                End Using

                _ValSur = True
            Case ".TIN"
                ' A .TIN file is read in one of two ways. If a .PNT file with the same name
                ' exists, points come from it and triangles from the .TIN file. Otherwise the .TIN
                ' file is read as a stream of typed records.
                Dim PntFil As String = Path.ChangeExtension(FilNam, ".PNT")
                'Read the Carlson P&L file if it exists
                If File.Exists(PntFil) Then
                    ' The point file has a 30-byte header, then 30-byte records: three doubles, an
                    ' Int32 number and an Int16 code. For example, 930 bytes gives (930 - 30) / 30
                    ' = 30 records.
                    Dim FilSiz As Integer = CInt((FileLen(PntFil) - 30) / 30)
                    Dim SvyLst As List(Of SvyPoint) = New List(Of SvyPoint)

                    Dim PntFilNum As Integer = FreeFile()
                    FileOpen(PntFilNum, PntFil, Microsoft.VisualBasic.OpenMode.Binary)
                    ' Reads and discards the 30-byte header so that FileGet starts at the first
                    ' record.
                    InputString(PntFilNum, 30)
                    For Idx As Integer = 0 To (FilSiz - 1)
                        Dim CurEas As Double
                        Dim CurNor As Double
                        Dim CurElv As Double
                        Dim CurNum As Integer
                        Dim CurDes As Int16

                        ' Each record holds easting, northing and elevation doubles, then the
                        ' point number and a description code. The code is kept only as text.
                        FileGet(PntFilNum, CurEas)
                        FileGet(PntFilNum, CurNor)
                        FileGet(PntFilNum, CurElv)
                        FileGet(PntFilNum, CurNum)
                        FileGet(PntFilNum, CurDes)

                        Dim CurSvy As SvyPoint = Nothing
                        CurSvy.Point = CStr(CurNum)
                        CurSvy.Northing = CurNor
                        CurSvy.Easting = CurEas
                        CurSvy.Elevation = CurElv
                        CurSvy.Description = CurDes.ToString

                        SvyLst.Add(CurSvy)
                    Next

                    FileClose(PntFilNum)

                    For Idx As Integer = 0 To (FilSiz - 1)
                        ' Only points numbered above 7 become surface points, and they are added
                        ' in file order. The triangle mapping below relies on that order.
                        If CDbl(SvyLst(Idx).Point) > 7 Then
                            Dim CurSvy As SvyPoint = SvyLst(Idx)
                            Dim CurPnt As Point3d = New Point3d(CurSvy.Easting, CurSvy.Northing, CurSvy.Elevation)
                            UpdateExtents(CurPnt)
                            _PntLst.Add(CurPnt)
                        End If
                    Next

                    Dim IdxFlgOff As Integer = 0
                    Dim MinAngDeg As Double

                    Dim TriFilNum As Integer = FreeFile()
                    FileOpen(TriFilNum, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                    ' Visual Basic file positions are 1-based, so position 1 is the first byte.
                    Seek(TriFilNum, 1)
                    ' The angle and flag values are read only to advance the position. The six
                    ' extents that follow replace the values the point loop built, in the order
                    ' MinEas, MinNor, MaxEas, MaxNor, MinElv, MaxElv.
                    FileGet(TriFilNum, MinAngDeg)
                    FileGet(TriFilNum, IdxFlgOff)

                    FileGet(TriFilNum, _MinEas)
                    FileGet(TriFilNum, _MinNor)
                    FileGet(TriFilNum, _MaxEas)
                    FileGet(TriFilNum, _MaxNor)
                    FileGet(TriFilNum, _MinElv)
                    FileGet(TriFilNum, _MaxElv)

                    ' 1-based position &H1D8 means 471 bytes are passed over before the first
                    ' triangle record.
                    Seek(TriFilNum, &H1D8)
                    ' The large upper bound only limits the loop. Reading actually stops when the
                    ' position reaches the end of the file.
                    For Idx As Integer = 1 To 1000000000
                        Dim PtrPnt1 As Integer
                        FileGet(TriFilNum, PtrPnt1)

                        Dim PtrPnt2 As Integer
                        FileGet(TriFilNum, PtrPnt2)

                        Dim PtrPnt3 As Integer
                        FileGet(TriFilNum, PtrPnt3)

                        ' A triangle is kept only when all three pointers are above 7, and each
                        ' pointer becomes pointer - 8. For example, (8, 9, 12) becomes (0, 1, 4).
                        ' This lines up with _PntLst only when the kept points were stored in
                        ' number order starting at 8 with no gaps.
                        If (PtrPnt1 > 7 And PtrPnt2 > 7 And PtrPnt3 > 7) Then
                            Dim CurTri As TinTriangle = Nothing
                            CurTri.Id1 = PtrPnt1 - 7 - 1
                            CurTri.Id2 = PtrPnt2 - 7 - 1
                            CurTri.Id3 = PtrPnt3 - 7 - 1
                            _TriLst.Add(CurTri)
                        End If

                        ' Skips the 19 bytes that follow the three pointers, so each triangle
                        ' record is 31 bytes.
                        InputString(TriFilNum, 19)
                        ' Seek returns the 1-based position of the next byte, so after the last
                        ' record it is past LOF and the loop ends.
                        If (Seek(TriFilNum) >= LOF(TriFilNum)) Then Exit For
                    Next
                    FileClose(TriFilNum)

                    _ValSur = True
                Else
                    Using TinRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                        ' Each record starts with a type byte, a length byte and a third byte. The
                        ' third byte is the header text length for type 0 and the first byte of
                        ' the payload for the other types, which is why those branches step back
                        ' one byte.
                        Do While TinRdr.PeekChar <> -1
                            Dim RcdTyp As Integer = TinRdr.ReadByte
                            Dim RcdLen As Integer = TinRdr.ReadByte
                            Dim HdrByt As Integer = TinRdr.ReadByte

                            Select Case RcdTyp
                                ' The header record is 254 more bytes. Its first HdrByt
                                ' characters, with nulls removed, must start with the expected
                                ' signature. Otherwise reading stops with the lists as they are,
                                ' and IsValid is still set to True.
                                Case &H0
                                    'Check Old Header
                                    Dim HedBuf As Byte() = TinRdr.ReadBytes(254)
                                    Dim HedStr As String = System.Text.Encoding.ASCII.GetString(HedBuf)
                                    If HedStr.Substring(0, HdrByt).Replace(vbNullChar, "").StartsWith("Carlson DTM") = False Then Exit Do
                                Case &H1
                                    ' After stepping back, an Int32 index and three doubles are
                                    ' read, so a point record is 2 + 4 + 24 = 30 bytes. The index
                                    ' is not used, and points keep their record order.
                                    TinRdr.BaseStream.Seek(-1, SeekOrigin.Current)

                                    Dim PntIdx As Long = TinRdr.ReadInt32
                                    Dim CurEas As Double = TinRdr.ReadDouble
                                    Dim CurNor As Double = TinRdr.ReadDouble
                                    Dim CurElv As Double = TinRdr.ReadDouble
                                    Dim CurPnt As Point3d = New Point3d(CurEas, CurNor, CurElv)
                                    UpdateExtents(CurPnt)
                                    _PntLst.Add(CurPnt)
                                Case &H4
                                    ' Three 1-based Int32 indices are converted to 0-based, and
                                    ' one trailing byte is skipped, giving a 15-byte record.
                                    TinRdr.BaseStream.Seek(-1, SeekOrigin.Current)
                                    Dim CurTri As TinTriangle = Nothing
                                    CurTri.Id1 = TinRdr.ReadInt32 - 1
                                    CurTri.Id2 = TinRdr.ReadInt32 - 1
                                    CurTri.Id3 = TinRdr.ReadInt32 - 1
                                    TinRdr.ReadByte()

                                    _TriLst.Add(CurTri)
                                Case Else
                                    ' Any other type skips RcdLen bytes counted from the third
                                    ' byte, so RcdLen covers everything after the type and length
                                    ' bytes.
                                    TinRdr.BaseStream.Seek(-1, SeekOrigin.Current)
                                    TinRdr.ReadBytes(RcdLen)
                            End Select
                        Loop

                        TinRdr.Close()
                        _ValSur = True
                    End Using
                End If
            Case ".TN3"
                'For an ASCII TN3 the beginning of the file will be TIN TRIANGLES
                Dim StrFil As Integer = FreeFile()
                FileOpen(StrFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary, OpenAccess.Read)
                ' The first 256 bytes (the whole file when shorter) are read as text only to tell
                ' the ASCII layout from any other; for anything else IsValid stays False.
                Dim HdrStr As String = InputString(StrFil, Math.Min(&H100, LOF(StrFil)))
                FileClose(StrFil)

                ' The ASCII check ignores case, and it matches the "TIN triangles" line the TN3
                ' writer produces.
                If (HdrStr.ToUpper.StartsWith("TIN TRIANGLES")) Then
                    Using TinRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)
                        ' The first line is the header, which is consumed here and not parsed
                        ' further.
                        Dim CurIdx As String = TinRdr.ReadLine.Trim.ToUpper

                        Do While TinRdr.Peek >= 0
                            Dim LstPnt As List(Of Point3d) = New List(Of Point3d)
                            Dim CurStr As String = TinRdr.ReadLine.Trim.ToUpper
                            ' Removes the space after each coordinate letter. For example, " N
                            ' 100.5',E 200.25',Z 10'" becomes "N100.5',E200.25',Z10'" before
                            ' SupExtStrings.StripDouble runs on the line.
                            CurStr = SupExtStrings.StripDouble(CurStr.Replace("N ", "N").Replace("E ", "E").Replace("Z ", "Z"))

                            Dim CurPnt As List(Of String) = New List(Of String)(CurStr.Split(" "))
                            ' A line counts only if it splits into exactly three tokens, one per
                            ' corner. Any other line is skipped without an error.
                            If (CurPnt.Count = 3) Then
                                For Each CurStg As String In CurPnt
                                    Dim CurNor As Double = 0
                                    Dim CurEas As Double = 0
                                    Dim CurElv As Double = 0

                                    ' Each corner is a comma-separated list of a letter followed
                                    ' by a number, with apostrophes removed. N sets Y, E sets X
                                    ' and Z sets elevation, and a letter that is missing leaves
                                    ' that coordinate at 0.
                                    Dim CurPnv As List(Of String) = New List(Of String)(CurStg.ToUpper.Split(","))
                                    For Each PntStg As String In CurPnv
                                        PntStg = PntStg.Replace("'", "")

                                        Select Case PntStg.Substring(0, 1)
                                            Case "N" : CurNor = SupExtStrings.ToDouble(PntStg.Substring(1))
                                            Case "E" : CurEas = SupExtStrings.ToDouble(PntStg.Substring(1))
                                            Case "Z" : CurElv = SupExtStrings.ToDouble(PntStg.Substring(1))
                                        End Select
                                    Next

                                    Dim NewPnt As Point3d = New Point3d(CurEas, CurNor, CurElv)
                                    ' The extents are widened by every corner, including corners
                                    ' repeated on other lines.
                                    UpdateExtents(NewPnt)
                                    LstPnt.Add(NewPnt)
                                Next

                                If (LstPnt.Count = 3) Then
                                    ' After CheckAdd, IndexOf returns the first stored point equal
                                    ' to each corner, and that becomes the triangle index. Each
                                    ' lookup scans the whole list, so the cost grows with points
                                    ' times triangles.
                                    CheckAdd(_PntLst, LstPnt(0)) : CheckAdd(_PntLst, LstPnt(1))
                                    CheckAdd(_PntLst, LstPnt(2))

                                    Dim NewTri As TinTriangle = Nothing
                                    NewTri.Id1 = _PntLst.IndexOf(LstPnt(0))
                                    NewTri.Id2 = _PntLst.IndexOf(LstPnt(1))
                                    NewTri.Id3 = _PntLst.IndexOf(LstPnt(2))
                                    _TriLst.Add(NewTri)
                                End If
                            End If
                        Loop

                        TinRdr.Close()

                        _DesStr = "Imported ASCII .TN3 file " & FilNam
                        _DatTim = Now
                    End Using

                    _ValSur = True
                Else
                    'Check if the file might beheader with file type
                    If (HdrStr.ToUpper.StartsWith("TOPCON TN3")) Then
                    End If
                End If
            Case ".TS"
                Using TinRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)
                    TinRdr.BaseStream.Seek(0, SeekOrigin.Begin)
                    ' Only the first line is tested for the signature. A file without it reads
                    ' nothing, and IsValid stays False.
                    If TinRdr.ReadLine.Trim.ToUpper.StartsWith("GOCAD TSURF") Then
                        ' Maps the vertex number in the file to its position in _PntLst, so vertex
                        ' numbers need not start at 1 or be consecutive. A repeated number makes
                        ' Dictionary.Add throw.
                        Dim TmpIdxDic As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
                        Do While TinRdr.Peek >= 0
                            Dim CurRcd As String = TinRdr.ReadLine.Trim.ToUpper
                            If (CurRcd.StartsWith("VRTX")) Then
                                Dim FldEnt As String = CurRcd.Substring(4).Trim
                                ' Fields are split on single spaces, so runs of spaces would
                                ' produce empty fields and shift the coordinates. Fields 1 to 3
                                ' are converted to Double implicitly, under the en-US culture set
                                ' earlier.
                                Dim PntFld As List(Of String) = New List(Of String)(FldEnt.Split(" "))
                                Dim NewPnt As Point3d = New Point3d(PntFld(1), PntFld(2), PntFld(3))
                                TmpIdxDic.Add(SupExtStrings.ToInteger(PntFld(0)), _PntLst.Count)

                                _PntLst.Add(NewPnt) : UpdateExtents(NewPnt)
                            ElseIf (CurRcd.StartsWith("TRGL")) Then
                                Dim FldEnt As String = CurRcd.Substring(4).Trim
                                Dim TriFld As List(Of String) = New List(Of String)(FldEnt.Split(" "))
                                Dim NewTri As TinTriangle = Nothing
                                ' A triangle that names a vertex not yet read throws
                                ' KeyNotFoundException, so VRTX lines must come before the TRGL
                                ' lines that use them.
                                NewTri.Id1 = TmpIdxDic(SupExtStrings.ToInteger(TriFld(0)))
                                NewTri.Id2 = TmpIdxDic(SupExtStrings.ToInteger(TriFld(1)))
                                NewTri.Id3 = TmpIdxDic(SupExtStrings.ToInteger(TriFld(2)))

                                _TriLst.Add(NewTri)
                            End If
                        Loop
                        TinRdr.Close()

                        _DesStr = "Imported GoCAD .TS file " & FilNam
                        _DatTim = Now
                        _ValSur = True
                    End If
                End Using
            Case ".TTM"
                Using TinRdr As BinaryReader = New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    ' Two leading bytes are skipped. The 20-character name and 32-character
                    ' description are read only to move past them, followed by three more skipped
                    ' bytes.
                    TinRdr.ReadByte() : TinRdr.ReadByte()
                    Dim TinNam As String = New String(TinRdr.ReadChars(&H14))
                    Dim TinDes As String = New String(TinRdr.ReadChars(&H20))
                    TinRdr.ReadByte() : TinRdr.ReadByte()
                    TinRdr.ReadByte()

                    ' The north and east base values are added to every stored vertex and
                    ' breakline offset. For example, a base north of 5,000,000 and a stored value
                    ' of 12.5 give 5,000,012.5.
                    Dim NorBas As Double = TinRdr.ReadDouble
                    Dim EasBas As Double = TinRdr.ReadDouble
                    ' Unlike ITF and MST, this header stores northing before easting.
                    _MinNor = TinRdr.ReadDouble : _MinEas = TinRdr.ReadDouble
                    _MaxNor = TinRdr.ReadDouble : _MaxEas = TinRdr.ReadDouble

                    ' Field sizes: 4 means single and 8 means double for coordinates and
                    ' elevation. For face indices, 2 means Int16 and 4 means Int32. A size not
                    ' listed reads nothing for that field.
                    Dim EasNorTyp As Byte = TinRdr.ReadByte
                    Dim VerTyp As Byte = TinRdr.ReadByte
                    Dim FacTyp As Byte = TinRdr.ReadByte
                    TinRdr.ReadByte()

                    ' Each block is described by a file offset, a record count and a record
                    ' length. The readers below seek to each offset, so the blocks can sit
                    ' anywhere in the file.
                    Dim VerPos As Integer = TinRdr.ReadInt32 : Dim VerCnt As Integer = TinRdr.ReadInt32
                    Dim VerLen As Int16 = TinRdr.ReadInt16

                    Dim FacPos As Integer = TinRdr.ReadInt32 : Dim FacCnt As Integer = TinRdr.ReadInt32
                    Dim FacLen As Int16 = TinRdr.ReadInt16

                    Dim EdgPos As Integer = TinRdr.ReadInt32 : Dim EdgCnt As Integer = TinRdr.ReadInt32
                    Dim EdgLen As Int16 = TinRdr.ReadInt16

                    Dim BrkPos As Integer = TinRdr.ReadInt32 : Dim BrkCnt As Integer = TinRdr.ReadInt32
                    _HdrCnt = {VerCnt, FacCnt, EdgCnt}
                    Dim BrkLen As Int16 = TinRdr.ReadInt16

                    ' The header holds no elevations, so they are rebuilt from the vertices. A
                    ' header-only read leaves them at the empty-box values.
                    _MinElv = Double.MaxValue : _MaxElv = Double.MinValue

                    'Load the vertices from the file
                    If (HdrOnl = False) Then
                        TinRdr.BaseStream.Seek(VerPos, SeekOrigin.Begin)
                        For VerIdx As Integer = 1 To VerCnt
                            Dim CurNor As Double : Dim CurEas As Double : Dim CurElv As Double
                            Select Case EasNorTyp
                                Case 4
                                    CurNor = NorBas + TinRdr.ReadSingle
                                    CurEas = EasBas + TinRdr.ReadSingle
                                Case 8
                                    CurNor = NorBas + TinRdr.ReadDouble
                                    CurEas = EasBas + TinRdr.ReadDouble
                            End Select

                            Select Case VerTyp
                                Case 4 : CurElv = TinRdr.ReadSingle
                                Case 8 : CurElv = TinRdr.ReadDouble
                            End Select

                            _PntLst.Add(New Point3d(CurEas, CurNor, CurElv))
                            _MinElv = Math.Min(_MinElv, CurElv)
                            _MaxElv = Math.Max(_MaxElv, CurElv)
                        Next

                        'Read the faces from the file
                        TinRdr.BaseStream.Seek(FacPos, SeekOrigin.Begin)
                        ' Face indices are 1-based and are converted to 0-based. The three further
                        ' values in each face record are skipped; the TTM writer stores neighbour
                        ' values there.
                        For FacIdx As Integer = 1 To FacCnt
                            Dim Ptr1 As Integer : Dim Ptr2 As Integer : Dim Ptr3 As Integer
                            Select Case FacTyp
                                Case 2
                                    Ptr1 = TinRdr.ReadInt16 : Ptr2 = TinRdr.ReadInt16 : Ptr3 = TinRdr.ReadInt16
                                    TinRdr.ReadInt16() : TinRdr.ReadInt16() : TinRdr.ReadInt16()
                                Case 4
                                    Ptr1 = TinRdr.ReadInt32 : Ptr2 = TinRdr.ReadInt32 : Ptr3 = TinRdr.ReadInt32
                                    TinRdr.ReadInt32() : TinRdr.ReadInt32() : TinRdr.ReadInt32()
                            End Select

                            Dim CurTri As TinTriangle = Nothing
                            CurTri.Id1 = Ptr1 - 1
                            CurTri.Id2 = Ptr2 - 1
                            CurTri.Id3 = Ptr3 - 1

                            _TriLst.Add(CurTri)
                        Next

                        'Read edges from file
                        TinRdr.BaseStream.Seek(EdgPos, SeekOrigin.Begin)
                        ' Edge record length 2 reads two bytes and length 4 reads two Int16
                        ' values. The values are stored as read.
                        For EdgIdx As Integer = 1 To EdgCnt
                            Dim Ptr1 As Integer : Dim Ptr2 As Integer
                            Select Case EdgLen
                                Case 2
                                    Ptr1 = TinRdr.ReadByte
                                    Ptr2 = TinRdr.ReadByte
                                Case 4
                                    Ptr1 = TinRdr.ReadInt16
                                    Ptr2 = TinRdr.ReadInt16
                            End Select

                            Dim CurEdg As TinEdge = Nothing
                            CurEdg.Id1 = Ptr1
                            CurEdg.Id2 = Ptr2

                            _EdgLst.Add(CurEdg)
                        Next

                        'Read breaklines from file
                        TinRdr.BaseStream.Seek(BrkPos, SeekOrigin.Begin)
                        ' Breakline records are read only to advance through the block and are not
                        ' kept.
                        For BrkIdx As Integer = 1 To BrkCnt
                            Dim CurNor As Double
                            Dim CurEas As Double
                            Dim CurCod As Int16

                            Select Case BrkLen
                                Case &H10
                                    CurNor = NorBas + TinRdr.ReadDouble
                                    CurEas = EasBas + TinRdr.ReadDouble
                                Case &H12
                                    CurNor = NorBas + TinRdr.ReadDouble
                                    CurEas = EasBas + TinRdr.ReadDouble
                                    CurCod = TinRdr.ReadInt16
                                Case Else
                            End Select
                        Next
                    End If

                    TinRdr.Close()
                    _DatTim = Now
                    _ValSur = True
                End Using
            Case ".XML"
                Dim XmlDoc As XmlDocument = New XmlDocument
                ' With no resolver, external DTDs and entities are not fetched while the document
                ' loads.
                XmlDoc.XmlResolver = Nothing
                XmlDoc.Load(FilNam)
                XmlDoc.Normalize()

                Dim XmlRot As XmlElement = XmlDoc.DocumentElement
                Dim XmlMgr As XmlNamespaceManager = New XmlNamespaceManager(XmlDoc.NameTable)
                ' Binds the prefix lx to the root element's namespace. XPath needs a prefix to
                ' match elements that sit in a default namespace, which a bare "Surfaces" would
                ' not match.
                XmlMgr.AddNamespace("lx", XmlDoc.DocumentElement.NamespaceURI)

                Dim XmlSur As XmlNodeList = XmlRot.SelectNodes(".//lx:Surfaces", XmlMgr)
                ' Nothing is read unless exactly one Surfaces element exists. IsValid then stays
                ' False.
                If (XmlSur.Count = 1) Then
                    ' One map serves every Surface element, so point ids must be unique across all
                    ' of them. Their points and faces merge into a single surface.
                    Dim PntIdx As Dictionary(Of UInteger, UInteger) = New Dictionary(Of UInteger, UInteger)
                    For Each CurSur As XmlNode In XmlSur
                        For Each DefSur As XmlNode In CurSur.SelectNodes(".//lx:Surface", XmlMgr)
                            Dim CurDef As XmlNode = DefSur.SelectSingleNode(".//lx:Pnts", XmlMgr)

                            ProgressInit(ActEdt, "Points: ", CurDef.ChildNodes.Count)
                            For Each CurNod As XmlNode In CurDef
                                Dim NodIdx As UInteger = CUInt(CurNod.Attributes.GetNamedItem("id").Value)
                                Dim NodFld As List(Of String) = New List(Of String)(CurNod.InnerText.Trim.Split(" "))
                                ' The text holds Y, then X, then elevation, which is the order the
                                ' XML writer uses. For example, "200 100 5" becomes the point
                                ' (100, 200, 5).
                                Dim CurPnt As Point3d = New Point3d(NodFld(1), NodFld(0), NodFld(2))

                                PntIdx.Add(NodIdx, _PntLst.Count)
                                UpdateExtents(CurPnt) : _PntLst.Add(CurPnt)
                                ProgressBump(ActEdt)
                            Next
                            ProgressStop(ActEdt)

                            Dim TriLis As XmlNode = DefSur.SelectSingleNode(".//lx:Faces", XmlMgr)
                            ProgressInit(ActEdt, "Faces: ", TriLis.ChildNodes.Count)
                            For Each CurTri As XmlNode In TriLis
                                Dim TriFld As List(Of String) = New List(Of String)(CurTri.InnerText.Trim.Split(" "))
                                Dim NewTri As TinTriangle = Nothing
                                ' Face fields are point ids, mapped to list positions through
                                ' PntIdx. An id that does not appear among the points throws
                                ' KeyNotFoundException.
                                NewTri.Id1 = PntIdx(SupExtStrings.ToInteger(TriFld(0)))
                                NewTri.Id2 = PntIdx(SupExtStrings.ToInteger(TriFld(1)))
                                NewTri.Id3 = PntIdx(SupExtStrings.ToInteger(TriFld(2)))

                                _TriLst.Add(NewTri)
                                ProgressBump(ActEdt)
                            Next
                            ProgressStop(ActEdt)
                        Next
                    Next

                    _DatTim = Now
                    _ValSur = True
                End If
        End Select

        Threading.Thread.CurrentThread.CurrentCulture = SavCul

        If _ValSur Then
            EchoString(ActEdt, "DS> Reading TIN File ... " & Now.Subtract(BegTim).TotalSeconds.ToString("0.000 Seconds"), True)
        Else
            EchoString(ActEdt, "DS> Reading TIN File ... Error Occurred!", True)
        End If
        DoEvents()
    End Sub

    ''' <summary>
    ''' The extension selects the writer. The result is True only when that writer finished; an
    ''' unknown extension returns False, and exceptions from file access propagate.
    ''' </summary>
    Public Function Export(ByVal FilNam As String, Optional ByVal FilOpt As Integer = 0) As Boolean
        Dim Retval As Boolean = False

        Dim SavCul As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".CSV"
                Using CsvWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    For Each CurPnt In _PntLst
                        ' One X,Y,Z line per point, with no header line. Triangles and edges are
                        ' not written.
                        CsvWtr.WriteLine(String.Format("{0},{1},{2}", CurPnt.X, CurPnt.Y, CurPnt.Z))
                    Next

                    CsvWtr.Close()
                    Retval = True
                End Using
            Case ".DXF"
                ' Writes a minimal text DXF: an empty HEADER section, then an ENTITIES section
                ' with one face per triangle.
                Using DxfWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    'Opening DXF header
                    DxfWtr.WriteLine("  0")
                    DxfWtr.WriteLine("SECTION")
                    'Dim commands And comments
                    DxfWtr.WriteLine("  2")
                    DxfWtr.WriteLine("HEADER")
                    'Ending the header section
                    DxfWtr.WriteLine("  0")
                    DxfWtr.WriteLine("ENDSEC")
                    'Beginning the entities section
                    DxfWtr.WriteLine("  0")
                    DxfWtr.WriteLine("SECTION")
                    'Beginning the table of dxf entities
                    DxfWtr.WriteLine("  2")
                    DxfWtr.WriteLine("ENTITIES")
                    'Writing all the 3dfaces to the DXF file

                    For Each CurTri In _TriLst
                        ' Each triangle becomes a 3DFACE on layer "0". Group codes 10/20/30 hold
                        ' the first corner, 11/21/31 the second and 12/22/32 the third.
                        DxfWtr.WriteLine("  0")
                        DxfWtr.WriteLine("3DFACE")
                        DxfWtr.WriteLine("  8")
                        DxfWtr.WriteLine("0")
                        DxfWtr.WriteLine(" 10")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id1).X.ToString)
                        DxfWtr.WriteLine(" 20")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id1).Y.ToString)
                        DxfWtr.WriteLine(" 30")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id1).Z.ToString)
                        DxfWtr.WriteLine(" 11")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id2).X.ToString)
                        DxfWtr.WriteLine(" 21")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id2).Y.ToString)
                        DxfWtr.WriteLine(" 31")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id2).Z.ToString)
                        DxfWtr.WriteLine(" 12")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).X.ToString)
                        DxfWtr.WriteLine(" 22")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).Y.ToString)
                        DxfWtr.WriteLine(" 32")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).Z.ToString)
                        ' The fourth corner repeats the third, which DXF reads as a three-sided
                        ' face.
                        DxfWtr.WriteLine(" 13")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).X.ToString)
                        DxfWtr.WriteLine(" 23")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).Y.ToString)
                        DxfWtr.WriteLine(" 33")
                        DxfWtr.WriteLine(_PntLst(CurTri.Id3).Z.ToString)
                    Next

                    'Ending the entities section
                    DxfWtr.WriteLine("  0")
                    DxfWtr.WriteLine("ENDSEC")

                    'Ending the dxf
                    DxfWtr.WriteLine("  0")
                    DxfWtr.WriteLine("EOF")
                    DxfWtr.Close()

                    Retval = True
                End Using
            Case ".ITF"
                Using ItfWtr As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create), System.Text.Encoding.ASCII)
                    ' The signature is written in lower case, and the ITF reader upper-cases it
                    ' before comparing.
                    WriteString(ItfWtr, "tin02", 5, False)

                    'Write the Index values
                    WriteInt32(ItfWtr, _PntLst.Count, 1)
                    WriteInt32(ItfWtr, _TriLst.Count, 1)
                    ' The signature (5 bytes) and four Int32 values (16 bytes) make 21 = &H15
                    ' bytes before the project code, so the extents begin just after it. With the
                    ' project "ABC", they begin at byte 24.
                    WriteInt32(ItfWtr, &H15 + _PrjCod.Length, 1)
                    WriteInt32(ItfWtr, _PrjCod.Length, 1)
                    WriteString(ItfWtr, _PrjCod, 0, False)

                    ' The extents are written in the same order the ITF reader reads them for
                    ' TIN02.
                    WriteDouble(ItfWtr, _MinEas, 1)
                    WriteDouble(ItfWtr, _MaxNor, 1)
                    WriteDouble(ItfWtr, _MaxEas, 1)
                    WriteDouble(ItfWtr, _MinNor, 1)
                    WriteSingle(ItfWtr, CSng(_MinElv), 1)
                    WriteSingle(ItfWtr, CSng(_MaxElv), 1)

                    ' Each point is 20 bytes. Elevation is narrowed to a single and keeps about
                    ' seven significant digits.
                    For Each CurPnt In _PntLst
                        WriteDouble(ItfWtr, CurPnt.X, 1)
                        WriteDouble(ItfWtr, CurPnt.Y, 1)
                        WriteSingle(ItfWtr, CSng(CurPnt.Z), 1)
                    Next

                    For Each CurTri In _TriLst
                        WriteInt32(ItfWtr, CurTri.Id1, 1)
                        WriteInt32(ItfWtr, CurTri.Id2, 1)
                        WriteInt32(ItfWtr, CurTri.Id3, 1)
                    Next

                    ItfWtr.Close()
                    Retval = True
                End Using
            Case ".MST"
                Using MstWtr As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create), System.Text.Encoding.ASCII)
                    MstWtr.Write(System.Text.Encoding.ASCII.GetBytes("MST02"))
                    ' The Int16 length prefix and ASCII bytes match what the MST02 reader reads
                    ' back for the description.
                    MstWtr.Write(CInt16(_DesStr.Length))
                    MstWtr.Write(System.Text.Encoding.ASCII.GetBytes(_DesStr))
                    ' Writes the 14-character timestamp that the reader passes to
                    ' SupExtStrings.ToDate.
                    MstWtr.Write(System.Text.Encoding.ASCII.GetBytes(_DatTim.ToString("yyyyMMddHHmmss")))

                    MstWtr.Write(_MinEas)
                    MstWtr.Write(_MinNor)
                    MstWtr.Write(_MinElv)
                    MstWtr.Write(_MaxEas)
                    MstWtr.Write(_MaxNor)
                    MstWtr.Write(_MaxElv)

                    ' Each count comes right before its block, so a header-only read can skip 24
                    ' bytes per point to reach the triangle count.
                    MstWtr.Write(CInt32(_PntLst.Count))
                    For Each CurPnt In _PntLst
                        MstWtr.Write(CurPnt.X)
                        MstWtr.Write(CurPnt.Y)
                        MstWtr.Write(CurPnt.Z)
                    Next

                    MstWtr.Write(CInt32(_TriLst.Count))
                    For Each CurTri In _TriLst
                        MstWtr.Write(CurTri.Id1)
                        MstWtr.Write(CurTri.Id2)
                        MstWtr.Write(CurTri.Id3)
                    Next

                    MstWtr.Close()
                    Retval = True
                End Using
            Case ".NET"
                Using NetWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    NetWtr.WriteLine("NODES")
                    For PntIdx As Integer = 0 To _PntLst.Count - 1
                        NetWtr.WriteLine(String.Format("{0} {1} {2} {3}", PntIdx + 1, _PntLst(PntIdx).X, _PntLst(PntIdx).Y, _PntLst(PntIdx).Z))
                    Next

                    NetWtr.WriteLine("EDGES")
                    For EdgIdx As Integer = 0 To _EdgLst.Count - 1
                        ' Edge node references are written 1-based to match the node record
                        ' numbers.
                        NetWtr.WriteLine(String.Format("{0} {1} {2} {3}", EdgIdx + 1, _EdgLst(EdgIdx).Id1 + 1, _EdgLst(EdgIdx).Id2 + 1, ToByte(_EdgLst(EdgIdx).Int)))
                    Next

                    NetWtr.WriteLine("TRIANGLES")
                    For TriIdx As Integer = 0 To _TriLst.Count - 1
                        Dim Idx1 As Integer = 0
                        Dim Idx2 As Integer = 0
                        Dim Idx3 As Integer = 0

                        'Determine index for Edge 1 of the triangle
                        Dim Edg1 As Integer = CInt(_TriLst(TriIdx).Id1)
                        Dim Edg2 As Integer = CInt(_TriLst(TriIdx).Id2)
                        ' Each side is normalised with the smaller node first. For triangle
                        ' (5,2,7), the sides become (2,5), (2,7) and (5,7). A side matches only an
                        ' edge stored with its smaller node first.
                        If (Edg1 > Edg2) Then SupGenShared.SwapWith(Edg1, Edg2)

                        'Determine index for Edge 2 of the triangle
                        Dim Edg3 As Integer = CInt(_TriLst(TriIdx).Id2)
                        Dim Edg4 As Integer = CInt(_TriLst(TriIdx).Id3)
                        If (Edg3 > Edg4) Then SupGenShared.SwapWith(Edg3, Edg4)

                        'Determine index for Edge 3 of the triangle
                        Dim Edg5 As Integer = CInt(_TriLst(TriIdx).Id3)
                        Dim Edg6 As Integer = CInt(_TriLst(TriIdx).Id1)
                        If (Edg5 > Edg6) Then SupGenShared.SwapWith(Edg5, Edg6)

                        ' Every edge is scanned for each triangle, so the cost grows with
                        ' triangles times edges. The last match wins, and an unmatched side
                        ' stays on the first edge. Node and edge references are written
                        ' 1-based, as the records are numbered and the reader takes them.
                        For EdgIdx As Integer = 0 To _EdgLst.Count - 1
                            If (_EdgLst(EdgIdx).Id1 = Edg1) AndAlso
                                (_EdgLst(EdgIdx).Id2 = Edg2) Then Idx1 = EdgIdx

                            If (_EdgLst(EdgIdx).Id1 = Edg3) AndAlso
                                (_EdgLst(EdgIdx).Id2 = Edg4) Then Idx2 = EdgIdx

                            If (_EdgLst(EdgIdx).Id1 = Edg5) AndAlso
                                (_EdgLst(EdgIdx).Id2 = Edg6) Then Idx3 = EdgIdx
                        Next

                        NetWtr.WriteLine(String.Format("{0} {1} {2} {3}", TriIdx + 1, Idx1 + 1, Idx2 + 1, Idx3 + 1))
                    Next
                    NetWtr.Close()
                    Retval = True
                End Using
            Case ".TN3"
                'For an ASCII TN3 the beginning of the file will be TIN TRIANGLES
                Using TinWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    TinWtr.WriteLine("TIN triangles")

                    ' N takes Y and E takes X. The reader removes the space after each letter and
                    ' the apostrophes, then parses the three corners.
                    Dim OutFmt As String = " N {0}',E {1}',Z {2}'    " &
                                           "N {3}',E {4}',Z {5}'    " &
                                           "N {6}',E {7}',Z {8}'    "
                    For CurTri As UInteger = 0 To _TriLst.Count - 1
                        Dim Pnt1 As Point3d = _PntLst(_TriLst(CurTri).Id1)
                        Dim Pnt2 As Point3d = _PntLst(_TriLst(CurTri).Id2)
                        Dim Pnt3 As Point3d = _PntLst(_TriLst(CurTri).Id3)

                        TinWtr.WriteLine(String.Format(OutFmt,
                                                        Pnt1.Y, Pnt1.X, Pnt1.Z,
                                                        Pnt2.Y, Pnt2.X, Pnt2.Z,
                                                        Pnt3.Y, Pnt3.X, Pnt3.Z))
                    Next

                    TinWtr.Close()
                    Retval = True
                End Using
            Case ".TS"
                Using TsWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    TsWtr.WriteLine("GOCAD TSurf 1")
                    TsWtr.WriteLine("HEADER {")
                    TsWtr.WriteLine("name:" & Path.GetFileNameWithoutExtension(FilNam))
                    TsWtr.WriteLine("}")
                    TsWtr.WriteLine("TFACE")

                    For PntIdx As Long = 0 To _PntLst.Count - 1
                        ' Vertex numbers are the list position plus one, and the TRGL lines below
                        ' use those same numbers.
                        TsWtr.WriteLine(String.Format("VRTX {0} {1} {2} {3}", PntIdx + 1,
                                                                              _PntLst(PntIdx).X,
                                                                              _PntLst(PntIdx).Y,
                                                                              _PntLst(PntIdx).Z))
                    Next

                    For TriIdx As Long = 0 To _TriLst.Count - 1
                        TsWtr.WriteLine(String.Format("TRGL {0} {1} {2}",
                                                      _TriLst(TriIdx).Id1 + 1,
                                                      _TriLst(TriIdx).Id2 + 1,
                                                      _TriLst(TriIdx).Id3 + 1))
                    Next

                    TsWtr.WriteLine("END")

                    TsWtr.Close()
                    Retval = True
                End Using
            Case ".TTM"
                ' The centre of the stored extents becomes the base point, and vertices are
                ' written as offsets from it.
                Dim CenPnt As Point3d = SupExtExtents3d.Center(Me.Extents)
                ' Yields one neighbour entry per triangle, in triangle order; BorIdx walks the two
                ' lists together.
                Dim BorTri As List(Of ComSurFileIO.TinNeighbor) = ComSurFileIO.TinGetNeighbors(_TriLst.ToArray)

                Dim SrfNam As String = (("TNL TIN DTM FILE" & StrDup(20, " "))).Substring(0, 20)
                ' With no valid description, the file name is used instead.
                If SupExtStrings.IsInvalid(_DesStr) Then _DesStr = Path.GetFileNameWithoutExtension(FilNam)
                ' Pads and truncates to 32 characters, the fixed width the TTM reader consumes.
                Dim SrfDes As String = ((_DesStr & StrDup(32, " "))).Substring(0, 32)

                ' The header takes 152 bytes, then 24 bytes per vertex, 12 per face and 4 per
                ' edge. For example, 100 points, 150 triangles and no edges give VerByt 2,552,
                ' FacByt 4,352 and EdgByt 4,352.
                Dim VerByt As Integer = 152 + _PntLst.Count * 8 * 3
                Dim FacByt As Integer = VerByt + _TriLst.Count * 4 * 3
                Dim EdgByt As Integer = FacByt + _EdgLst.Count * 2 * 2

                Using TsfWtr As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create), System.Text.Encoding.ASCII)
                    ' 2 bytes, the 20-character name, the 32-character description and 3 bytes
                    ' make 57 bytes, mirroring what the TTM reader skips.
                    WriteByte(TsfWtr, 1, 1)
                    WriteByte(TsfWtr, 0, 1)
                    WriteString(TsfWtr, SrfNam, 0, False)
                    WriteString(TsfWtr, SrfDes, 0, False)

                    WriteByte(TsfWtr, 1, 1)
                    WriteByte(TsfWtr, 1, 1)
                    WriteByte(TsfWtr, 1, 1)

                    ' The base northing and easting come first, then the extents with northing
                    ' before easting, matching the reader.
                    WriteDouble(TsfWtr, CenPnt.Y, 1)
                    WriteDouble(TsfWtr, CenPnt.X, 1)
                    WriteDouble(TsfWtr, _MinNor, 1)
                    WriteDouble(TsfWtr, _MinEas, 1)
                    WriteDouble(TsfWtr, _MaxNor, 1)
                    WriteDouble(TsfWtr, _MaxEas, 1)

                    ' 8 and 8 select double coordinates and elevation, 2 selects Int16 face
                    ' indices, and the last byte fills the slot the reader skips.
                    WriteByte(TsfWtr, 8, 1)
                    WriteByte(TsfWtr, 8, 1)
                    WriteByte(TsfWtr, 2, 1)
                    WriteByte(TsfWtr, 2, 1)

                    ' Block table: vertices at &H98 with 24-byte records, faces with 12-byte
                    ' records, edges with 4-byte records, and one 18-byte (&H12) breakline record
                    ' of two doubles and an Int16.
                    WriteInt32(TsfWtr, &H98, 1)
                    WriteInt32(TsfWtr, _PntLst.Count, 1)
                    WriteInt16(TsfWtr, &H18, 1)
                    WriteInt32(TsfWtr, VerByt, 1)
                    WriteInt32(TsfWtr, _TriLst.Count, 1)
                    WriteInt16(TsfWtr, &HC, 1)
                    WriteInt32(TsfWtr, FacByt, 1)
                    WriteInt32(TsfWtr, _EdgLst.Count, 1)
                    WriteInt16(TsfWtr, &H4, 1)
                    WriteInt32(TsfWtr, EdgByt, 1)
                    WriteInt32(TsfWtr, 1, 1)
                    WriteInt16(TsfWtr, &H12, 1)

                    ' The header written so far is 57 + 48 + 4 + 40 = 149 bytes, so 3 nulls pad it
                    ' to the vertex offset of 152.
                    WriteString(TsfWtr, StrDup(CInt(&H98 - TsfWtr.BaseStream.Position), ControlChars.NullChar), 0, False)
                    For Each CurVer In _PntLst
                        ' Offsets are stored northing first. Elevation is written as an absolute
                        ' value, since the header has no elevation base.
                        WriteDouble(TsfWtr, CurVer.Y - CenPnt.Y, 1)
                        WriteDouble(TsfWtr, CurVer.X - CenPnt.X, 1)
                        WriteDouble(TsfWtr, CurVer.Z, 1)
                    Next

                    Dim BorIdx As Integer = 0
                    For Each CurTri In _TriLst
                        ' Three 1-based Int16 indices are followed by that triangle's three
                        ' neighbour values, filling the 12-byte face record.
                        WriteInt16(TsfWtr, CurTri.Id1 + 1, 1)
                        WriteInt16(TsfWtr, CurTri.Id2 + 1, 1)
                        WriteInt16(TsfWtr, CurTri.Id3 + 1, 1)

                        WriteInt16(TsfWtr, BorTri(BorIdx).Id1, 1)
                        WriteInt16(TsfWtr, BorTri(BorIdx).Id2, 1)
                        WriteInt16(TsfWtr, BorTri(BorIdx).Id3, 1)

                        BorIdx += 1
                    Next

                    For Each CurEdg In _EdgLst
                        WriteInt16(TsfWtr, CurEdg.Id1 + 1, 1)
                        WriteInt16(TsfWtr, CurEdg.Id2 + 1, 1)
                    Next

                    ' Needs at least one triangle, since the breakline record is built from the
                    ' first one.
                    Dim FstTri As TinTriangle = _TriLst(0)
                    Dim CurPt1 As Point3d = _PntLst(FstTri.Id1)
                    Dim CurPt2 As Point3d = _PntLst(FstTri.Id2)
                    Dim CurPt3 As Point3d = _PntLst(FstTri.Id3)

                    ' The breakline is the single point that Triangle.Mass(-1) returns for the
                    ' first triangle, stored relative to the centre, with code 1.
                    Dim PntTri As Point3d = New Triangle(CurPt1, CurPt2, CurPt3, 0).Mass(-1)
                    WriteDouble(TsfWtr, PntTri.Y - CenPnt.Y, 1)
                    WriteDouble(TsfWtr, PntTri.X - CenPnt.X, 1)
                    WriteInt16(TsfWtr, 1, 1)
                    TsfWtr.Close()
                    Retval = True
                End Using
            Case ".XML"
                Using XmlWtr As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.Default)
                    XmlWtr.WriteLine("<?xml version=" & InQuotes("1.0", """") & "?>")
                    XmlWtr.WriteLine("<LandXML xmlns=" & InQuotes("http://www.landxml.org/schema/LandXML-1.2", """") &
                                             " xmlns:xsi=" & InQuotes("http://www.w3.org/2001/XMLSchema-instance", """") &
                                             " xsi:schemaLocation=" & InQuotes("http://www.landxml.org/schema/LandXML-1.0/LandXML-1.0.Xsd", """") &
                                             " version=" & InQuotes("1.0", """") &
                                             " date=" & InQuotes("2005-03-01", """") &
                                             " time=" & InQuotes("15:12:52", """") &
                                             " readOnly=" & InQuotes("false", """") &
                                             " language=" & InQuotes("English", """") & ">")
                    XmlWtr.WriteLine("  <Surfaces>")
                    XmlWtr.WriteLine("    <Surface name=" & InQuotes(Path.GetFileNameWithoutExtension(FilNam), """") & ">")
                    XmlWtr.WriteLine("      <Definition surfType=" & InQuotes("TIN", """") & ">")
                    XmlWtr.WriteLine("        <Pnts>")
                    For CurIdx As Long = 0 To _PntLst.Count - 1
                        ' Point ids are 0-based list positions, and the text order is Y, X, Z,
                        ' which is the order the XML reader swaps back.
                        XmlWtr.WriteLine(String.Format("          <P id='{0}'>{1} {2} {3}</P>".Replace("'", """"), CurIdx, _PntLst(CurIdx).Y, _PntLst(CurIdx).X, _PntLst(CurIdx).Z))
                    Next
                    XmlWtr.WriteLine("        </Pnts>")
                    XmlWtr.WriteLine("        <Faces>")
                    For CurIdx As Long = 0 To _TriLst.Count - 1
                        ' Faces use the same 0-based ids as the P id attributes, so the reader
                        ' resolves them through its id map.
                        XmlWtr.WriteLine(String.Format("          <F>{0} {1} {2}</F>", _TriLst(CurIdx).Id1, _TriLst(CurIdx).Id2, _TriLst(CurIdx).Id3))
                    Next
                    XmlWtr.WriteLine("        </Faces>")
                    XmlWtr.WriteLine("      </Definition>")
                    XmlWtr.WriteLine("    </Surface>")
                    XmlWtr.WriteLine("  </Surfaces>")
                    XmlWtr.WriteLine("</LandXML>")
                    XmlWtr.Close()

                    Retval = True
                End Using
        End Select
        Threading.Thread.CurrentThread.CurrentCulture = SavCul

        Return Retval
    End Function

    ''' <summary>
    ''' Copies the description, project, date and all six extents from the legacy header. Legacy
    ''' files therefore take their extents from the header and not from their points.
    ''' </summary>
    Private Sub SetVarsFromHeader(ByVal UseHed As OldHeader)
        _DesStr = UseHed.DesStr
        _PrjCod = UseHed.PrjCod.ToString
        _DatTim = UseHed.DatTim
        _MinEas = UseHed.EasMin : _MinNor = UseHed.NorMin : _MinElv = UseHed.ElvMin
        _MaxEas = UseHed.EasMax : _MaxNor = UseHed.NorMax : _MaxElv = UseHed.ElvMax
    End Sub

    ''' <summary>
    ''' Widens the running box to include the point on each axis. For example, after the points
    ''' (1,2,3) and (4,0,5), X spans 1 to 4, Y spans 0 to 2 and Z spans 3 to 5.
    ''' </summary>
    Private Sub UpdateExtents(ByVal AddPnt As Point3d)
        _MinNor = Math.Min(_MinNor, AddPnt.Y) : _MaxNor = Math.Max(_MaxNor, AddPnt.Y)
        _MinEas = Math.Min(_MinEas, AddPnt.X) : _MaxEas = Math.Max(_MaxEas, AddPnt.X)
        _MinElv = Math.Min(_MinElv, AddPnt.Z) : _MaxElv = Math.Max(_MaxElv, AddPnt.Z)
    End Sub

    ''' <summary>
    ''' Returns how many items of ItmSiz bytes could still fit between the stream position and its
    ''' end, capped at ItmCnt and never below 0. For example, with 1,000 bytes left and 20-byte
    ''' items, a count of 80 gives 50, and a count of -5 gives 0.
    ''' </summary>
    Private Shared Function BoundCount(ByVal ItmCnt As Integer, ByVal SrcStm As Stream, ByVal ItmSiz As Integer) As Integer
        Dim RemLen As Long = Math.Max(0L, SrcStm.Length - SrcStm.Position)
        Return CInt(Math.Max(0L, Math.Min(CLng(ItmCnt), RemLen \ ItmSiz)))
    End Function
End Class
