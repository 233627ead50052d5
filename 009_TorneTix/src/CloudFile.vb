' Holds a point cloud as a list of CloudPoint records, along with running coordinate bounds, an
' optional limit box and a list of accepted class values, and moves it between that list and files
' in several formats chosen by extension. Import appends records to the list and sets the bounds
' either record by record through UpdateExtents or straight from a file header; the LAS, LAZ and
' MPB readers also use HeaderPass to skip a whole file whose header box misses Limits. The Apply
' methods only set S to 0 on records that fail a test, so filters can be chained and their results
' inspected through Points, and Compact then removes those records. Export calls Compact before
' writing, which makes the removals permanent for this object. Limits, ClassLimits and Color have
' to be set before the Import or Add calls they should affect.
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports LASzip.Net

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dispose only releases the record list; no field holds a file handle, because each Import and
''' Export branch opens and closes its own reader or writer.
''' </summary>
Public Class CloudFile : Implements IDisposable
    ''' <summary>
    ''' Records in load order. Every Apply method reads an entry, changes it and stores it back at
    ''' the same index, so the edit reaches the list whether or not CloudPoint is copied on read.
    ''' </summary>
    Private _DatLst As List(Of CloudPoint)

    ''' <summary>
    ''' Count taken from a header-only Import (HdrOnl) of CL3, LAS, LAZ or MPB files, and from every
    ''' PTS import; other paths leave it unchanged.
    ''' </summary>
    Private _HdrCnt As UInteger
    ''' <summary>
    ''' Set True at the end of each handled extension branch of Import; an unrecognised extension
    ''' leaves it as it was.
    ''' </summary>
    Private _ValFil As Boolean
    ''' <summary>
    ''' Changed only through ProjectCode; neither Import nor Export reads or writes it.
    ''' </summary>
    Private _PrjCod As String
    ''' <summary>
    ''' When True, the CSV/TXT export writes a fourth column holding C.
    ''' </summary>
    Private _HasCls As Boolean
    Private _HasInt As Boolean
    ''' <summary>
    ''' Set by ApplyColorByClass; the CL3 and PCD exports write per-record colour only when it is
    ''' True.
    ''' </summary>
    Private _HasCol As Boolean

    ''' <summary>
    ''' Box that UpdateExtents and HeaderPass test against, but only while _LimAct is True; the
    ''' Limits setter is the only place that turns checking on.
    ''' </summary>
    Private _LimExt As Extents3d
    Private _LimAct As Boolean

    ''' <summary>
    ''' The running bounds start inverted, with min at Double.MaxValue and max at Double.MinValue,
    ''' so the first UpdateExtents call sets both to that record's coordinate. The LAS, LAZ, MPB and
    ''' PCG readers overwrite them from the file header instead.
    ''' </summary>
    Private _MinEas As Double
    Private _MinNor As Double
    Private _MinElv As Double
    Private _MaxEas As Double
    Private _MaxNor As Double
    Private _MaxElv As Double

    ''' <summary>
    ''' 256 flags indexed by class value and read by the default HasClass property; an entry counts
    ''' only when it equals 1.
    ''' </summary>
    Private _ClsArr As Byte()
    ''' <summary>
    ''' Class values the LAS and LAZ readers keep; a record whose class byte is not in this list is
    ''' dropped at load time.
    ''' </summary>
    Private _ClsLim As List(Of Byte)

    ''' <summary>
    ''' Colour copied into R, G and B by AddList(Point3d) and both AddPoint overloads; Color.Empty
    ''' gives 0, 0, 0.
    ''' </summary>
    Private _CurCol As Color

#Region "Initialization and Deallocation"
    ''' <summary>
    ''' Leaves the cloud empty, with limits inactive and every class from 0 through 254 accepted.
    ''' </summary>
    Public Sub New()
        _DatLst = New List(Of CloudPoint)
        _HdrCnt = 0

        _ValFil = False

        _PrjCod = ""

        _HasCls = False
        _HasInt = False
        _HasCol = False

        ' Spans every Double value; it is not consulted until the Limits setter replaces it and
        ' sets _LimAct.
        _LimExt = New Extents3d(New Point3d(Double.MinValue, Double.MinValue, Double.MinValue),
                                New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue))
        _LimAct = False

        _MinEas = Double.MaxValue
        _MinNor = Double.MaxValue
        _MinElv = Double.MaxValue

        _MaxEas = Double.MinValue
        _MaxNor = Double.MinValue
        _MaxElv = Double.MinValue

        ' All 256 entries start at 0, so HasClass returns False for every index while they stay
        ' that way.
        _ClsArr = New Byte(255) {}
        _ClsLim = New List(Of Byte)

        _CurCol = Color.Empty

        _Disposed = False

        '' Initialize the classification limits ...
        _ClsLim = New List(Of Byte)
        ' The loop stops at 254, so class 255 is not in the default list, and LAS or LAZ records
        ' carrying it are dropped unless ClassLimits is replaced.
        For CurFil As Byte = 0 To 254
            _ClsLim.Add(CurFil)
        Next
    End Sub
#End Region
#Region "Conditional Properties"
    ''' <summary>
    ''' Returns the live list, so adding to or removing from it changes which classes the next LAS
    ''' or LAZ Import keeps; the setter takes the caller's list without copying it.
    ''' </summary>
    Public Property ClassLimits() As List(Of Byte)
        Get
            Return _ClsLim
        End Get
        Set(SetVal As List(Of Byte))
            _ClsLim = SetVal
        End Set
    End Property
    ''' <summary>
    ''' Colour given to records later created by AddList(Point3d) and AddPoint; changing it does not
    ''' recolour records already held.
    ''' </summary>
    Public Property Color() As Color
        Get
            Return _CurCol
        End Get
        Set(SetCol As Color)
            _CurCol = SetCol
        End Set
    End Property
    ''' <summary>
    ''' Counts every held record, including those with S = 0 that Compact has not yet removed.
    ''' </summary>
    Public ReadOnly Property Count() As UInteger
        Get
            Return CUInt(_DatLst.Count)
        End Get
    End Property
    ''' <summary>
    ''' ClsInd is converted with CInt and used to index the 256-entry array, so values outside 0 to
    ''' 255 raise an index error rather than returning False.
    ''' </summary>
    Default Public ReadOnly Property HasClass(ClsInd As Object) As Boolean
        Get
            Return (_ClsArr(CInt(ClsInd)) = 1)
        End Get
    End Property
    Public ReadOnly Property HasClassifications() As Boolean
        Get
            Return _HasCls
        End Get
    End Property
    Public ReadOnly Property HasColor() As Boolean
        Get
            Return _HasCol
        End Get
    End Property
    Public ReadOnly Property HasIntensity() As Boolean
        Get
            Return _HasInt
        End Get
    End Property
    ''' <summary>
    ''' Meaningful only after a header-only Import or a PTS import; see _HdrCnt.
    ''' </summary>
    Public ReadOnly Property HeaderCount() As UInteger
        Get
            Return _HdrCnt
        End Get
    End Property
    ''' <summary>
    ''' Reports that a known extension was processed, not that any record was read: a CL3 file that
    ''' fails its tag check still leaves this True with no records added.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _ValFil
        End Get
    End Property
#End Region
#Region "Core Methods"
    ''' <summary>
    ''' Sets S = 0 on active records whose Z fails Between(Z, MinElv, MaxElv). Records already at 0
    ''' are skipped, so chained filters only ever narrow the active set, and nothing is removed
    ''' until Compact.
    ''' </summary>
    Public Sub ApplyAboveBelow(MinElv As Double, MaxElv As Double)
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 AndAlso Not Between(CurPnt.Z, MinElv, MaxElv) Then
                CurPnt.S = 0
                _DatLst(CurFil) = CurPnt
            End If
        Next
    End Sub
    ''' <summary>
    ''' Active records that PntInPoly places outside the boundary PntLst get S = 0. The boundary's
    ''' extents are computed once here and handed to every PntInPoly call rather than being
    ''' recomputed per record.
    ''' </summary>
    Public Sub ApplyBoundary(PntLst As List(Of Point3d))
        Dim ClsExt As Extents3d = SupExtPoint3d.Extents(PntLst)
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 AndAlso Not PntInPoly(New Point3d(CurPnt.X, CurPnt.Y, CurPnt.Z), ClsExt, PntLst, False) Then
                CurPnt.S = 0
                _DatLst(CurFil) = CurPnt
            End If
        Next
    End Sub
    ''' <summary>
    ''' Excludes rather than keeps: an active record whose C appears in ClsLst gets S = 0, and an
    ''' empty ClsLst marks nothing.
    ''' </summary>
    Public Sub ApplyClasses(ClsLst As List(Of Integer))
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 AndAlso ClsLst.Contains(CurPnt.C) Then
                CurPnt.S = 0
                _DatLst(CurFil) = CurPnt
            End If
        Next
    End Sub
    ''' <summary>
    ''' Recolours active records whose C is a key of ClsDic, copying only R, G and B of the mapped
    ''' colour; records with other classes keep their colour. _HasCol becomes True regardless, so
    ''' the CL3 and PCD exports then write colour for every record. Example: ClsDic(2) = Color.Red
    ''' sets a class-2 record to 255, 0, 0.
    ''' </summary>
    Public Sub ApplyColorByClass(ClsDic As Dictionary(Of Integer, Color))
        Dim CurCol As Color = Color.Empty
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 AndAlso ClsDic.ContainsKey(CurPnt.C) Then
                CurCol = ClsDic(CurPnt.C)
                CurPnt.R = CurCol.R
                CurPnt.G = CurCol.G
                CurPnt.B = CurCol.B
                _DatLst(CurFil) = CurPnt
            End If
        Next

        _HasCol = True
    End Sub
    ''' <summary>
    ''' Changes Z of active records relative to BasElv. Multiply and Divide scale the height above
    ''' BasElv, while Add and Subtract shift Z by FacVal because BasElv cancels out. Example: BasElv
    ''' 100 and Z 110 give 120 for Multiply by 2, 105 for Divide by 2 and 113 for Add 3. Invert
    ''' ignores both BasElv and FacVal and uses Inverted(Z). Divide with FacVal 0 gives an infinite
    ''' or NaN Z, since Double division does not throw.
    ''' </summary>
    Public Sub ApplyFactor(BasElv As Double, FacOpt As FactorMode, FacVal As Double)
        Dim NewElv As Double = 0
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 Then
                NewElv = CurPnt.Z

                Select Case FacOpt
                    Case FactorMode.Add
                        NewElv = BasElv + (NewElv - BasElv + FacVal)
                    Case FactorMode.Subtract
                        NewElv = BasElv + (NewElv - BasElv - FacVal)
                    Case FactorMode.Multiply
                        NewElv = BasElv + ((NewElv - BasElv) * FacVal)
                    Case FactorMode.Divide
                        NewElv = BasElv + ((NewElv - BasElv) / FacVal)
                    Case FactorMode.Invert
                        NewElv = Inverted(NewElv)
                End Select

                CurPnt.Z = NewElv
                _DatLst(CurFil) = CurPnt
            End If
        Next
    End Sub
    ''' <summary>
    ''' Thins near-duplicate records by comparing every active record with every other one, so the
    ''' cost grows with the square of Count. Two records are neighbours when their Z difference is
    ''' within VerTol and their XY distance is within HorTol. With RetInt -1 the higher record of a
    ''' pair gets S = 0, keeping the lower one; with RetInt 1 the lower record is marked, keeping
    ''' the higher one; any other RetInt marks nothing.
    ''' </summary>
    Public Sub ApplyRelative(HorTol As Double, VerTol As Double, RetInt As Integer)
        Dim CurDel As Integer, NewDel As Integer
        Dim CurDis As Double, CurDx As Double, CurDy As Double, CurDz As Double

        Dim CurPnt As CloudPoint
        Dim TmpPnt As CloudPoint

        ' Progress runs in 100 steps. The bar is bumped only when the whole-number percentage
        ' changes, and DoEvents lets the editor repaint during the long double loop.
        ProgressInit(ActEdt(), "Evaluating:", 100)

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 Then
                For SubFil As Integer = 0 To _DatLst.Count - 1
                    TmpPnt = _DatLst(SubFil)

                    ' SubFil's S is read fresh on every comparison, so a record marked earlier in
                    ' the pass is no longer used as a neighbour, and the result depends on list
                    ' order.
                    If TmpPnt.S = 1 AndAlso Not CurFil.Equals(SubFil) Then
                        CurDz = CurPnt.Z - TmpPnt.Z

                        ' The vertical test comes first, so the square root is taken only for
                        ' records within VerTol.
                        If Math.Abs(CurDz) <= VerTol Then
                            CurDx = CurPnt.X - TmpPnt.X
                            CurDy = CurPnt.Y - TmpPnt.Y

                            CurDis = Math.Sqrt(CurDy * CurDy + CurDx * CurDx)
                            If CurDis <= HorTol Then
                                ' Example: with HorTol 0.5 and VerTol 0.2, a current record at (0,
                                ' 0, 10.1) and another at (0.3, 0, 10.0) give dZ 0.1 and distance
                                ' 0.3, both within tolerance, and dZ > 0. RetInt -1 then marks the
                                ' current record and RetInt 1 marks the other. A pair with equal Z
                                ' is never marked, because both branches need dZ > 0.
                                If (RetInt = (-1) And CurDz > 0) Then
                                    TmpPnt = _DatLst(CurFil)
                                    TmpPnt.S = 0
                                    _DatLst(CurFil) = TmpPnt
                                ElseIf (RetInt = 1 And CurDz > 0) Then
                                    TmpPnt = _DatLst(SubFil)
                                    TmpPnt.S = 0
                                    _DatLst(SubFil) = TmpPnt
                                End If
                            End If
                        End If
                    End If
                Next

                ' Percentage of the outer index: with 201 records, index 50 gives 50 / 200 * 100 =
                ' 25. Only active outer records reach this line, so long stretches of marked
                ' records make the bar jump.
                NewDel = CInt((CurFil / (_DatLst.Count - 1)) * 100)
                If NewDel <> CurDel Then
                    ProgressBump(ActEdt())
                    CurDel = NewDel
                    DoEvents()
                End If
            End If
        Next

        ProgressStop(ActEdt())
    End Sub
    ''' <summary>
    ''' Keeps active records whose Z lies no more than TolVal above a multiple of IntVal and sets S
    ''' = 0 on the rest. Int floors, so the remainder is never negative. With IntVal 0.5 and TolVal
    ''' 0.01, Z 10.004 gives Int(20.008) = 20 and remainder 0.004, so it is kept; Z 9.998 gives
    ''' Int(19.996) = 19 and remainder 0.498, so it is marked even though it sits just below 10.
    ''' </summary>
    Public Sub ApplyThrowOut(IntVal As Double, TolVal As Double)
        Dim CurPnt As CloudPoint

        For CurFil As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(CurFil)

            If CurPnt.S = 1 Then
                If Math.Abs(CurPnt.Z - Int(CurPnt.Z / IntVal) * IntVal) > TolVal Then
                    CurPnt.S = 0
                    _DatLst(CurFil) = CurPnt
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes every record with S = 0. Indices are gathered in ascending order and removed in
    ''' reverse, so each RemoveAt leaves the waiting indices valid: with marked indices 2 and 5,
    ''' index 5 goes first and 2 still points at the right record. The bounds are not recomputed
    ''' afterwards.
    ''' </summary>
    Public Sub Compact()
        Dim PurLst As List(Of UInteger)

        ' This guard keeps Count - 1 from going negative in the UInteger loop below, which a
        ' UInteger counter cannot hold.
        If _DatLst.Count > 0 Then
            PurLst = New List(Of UInteger)

            For CurFil As UInteger = 0 To _DatLst.Count - 1
                If _DatLst(CurFil).S = 0 Then PurLst.Add(CurFil)
            Next

            If PurLst.Count > 0 Then
                PurLst.Reverse()

                For Each CurFil As UInteger In PurLst
                    _DatLst.RemoveAt(CurFil)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends records from FilNam to the existing list without clearing it. The reader is chosen
    ''' by the upper-cased extension, and an unknown extension does nothing. With HdrOnl, the CL3,
    ''' LAS, LAZ and MPB readers store only the header count in _HdrCnt, PCG skips its records
    ''' without storing a count, and the other readers ignore the flag.
    ''' </summary>
    Public Sub Import(FilNam As String, Optional HdrOnl As Boolean = False)
        Dim ValExt As String = Path.GetExtension(FilNam).ToUpper()

        Select Case ValExt
            ''================================================================================
            '' INR Format
            ''================================================================================
            Case ".CL3"
                ' CurFac stays 1.0 and is passed to MultiplyBy for each coordinate read below.
                Dim CurFac As Double = 1.0

                Dim ShtSiz As String
                Dim EasSiz As String

                Dim BitDep As Byte
                Dim DatCnt As Integer, TmpInt As Integer

                Using FilRdr As BinaryReader = New BinaryReader(File.OpenRead(FilNam), Encoding.ASCII)
                    ' The three tag characters are part of the 32-character header string, so the
                    ' stream is rewound before the header fields are read in order.
                    If New String(FilRdr.ReadChars(3)) = "CL3" Then
                        FilRdr.BaseStream.Seek(0, SeekOrigin.Begin)

                        ' The header fields land in locals only. Project code, factors and stored
                        ' bounds are not copied into fields, so the bounds come from UpdateExtents
                        ' record by record.
                        Dim HedStr As String = New String(FilRdr.ReadChars(32))
                        Dim PrjCod As String = New String(FilRdr.ReadChars(12))
                        ShtSiz = New String(FilRdr.ReadChars(4))
                        EasSiz = New String(FilRdr.ReadChars(4))

                        ' Both size fields need "." as their second character, as the "1.00"
                        ' strings written by Export have; otherwise no records are read and no
                        ' message is shown.
                        If (ShtSiz.Substring(1, 1) = ".") And (EasSiz.Substring(1, 1) = ".") Then
                            ' These 12-, 8- and 6-character fields line up with Export's third
                            ' 12-wide field, its 8-character yyyyMMdd date and its 6-character
                            ' HHmmss time.
                            Dim FreStr As String = New String(FilRdr.ReadChars(12))
                            Dim IntCod As String = New String(FilRdr.ReadChars(8))
                            Dim ColCod As String = New String(FilRdr.ReadChars(6))

                            Dim SupFac As Single = FilRdr.ReadSingle
                            Dim BasFac As Single = FilRdr.ReadSingle
                            Dim EvlFac As Single = FilRdr.ReadSingle
                            Dim NorFac As Single = FilRdr.ReadSingle

                            Dim MinElv As Single = FilRdr.ReadSingle
                            Dim MaxElv As Single = FilRdr.ReadSingle
                            Dim MinEas As Single = FilRdr.ReadSingle
                            Dim MinNor As Single = FilRdr.ReadSingle

                            ' Each record holds three Doubles and a Single (28 bytes), followed by
                            ' three colour bytes only when BitDep is 1, matching what Export
                            ' writes when _HasCol is set.
                            BitDep = FilRdr.ReadByte

                            TmpInt = CInt(FilRdr.ReadUInt32)
                            DatCnt = CInt(FilRdr.ReadUInt32)

                            ' Skips the single byte Export writes after the data count.
                            FilRdr.ReadByte()

                            If Not HdrOnl Then
                                For DatIdx As Integer = 1 To DatCnt
                                    Dim CurRec As CloudPoint = New CloudPoint

                                    CurRec.S = 1
                                    CurRec.C = 0

                                    CurRec.X = MultiplyBy(FilRdr.ReadDouble(), CurFac)
                                    CurRec.Y = MultiplyBy(FilRdr.ReadDouble(), CurFac)
                                    CurRec.Z = MultiplyBy(FilRdr.ReadDouble(), CurFac)
                                    ' The stored Single is scaled by 100 and Export divides by
                                    ' 100, so 0.37 becomes 37 and round-trips. CShort throws when
                                    ' the product exceeds the Short range.
                                    CurRec.I = CShort(FilRdr.ReadSingle() * 100)

                                    If BitDep = 1 Then
                                        CurRec.R = FilRdr.ReadByte
                                        CurRec.G = FilRdr.ReadByte
                                        CurRec.B = FilRdr.ReadByte
                                    End If

                                    UpdateExtents(CurRec)
                                    _DatLst.Add(CurRec)
                                Next
                            Else
                                ' Header-only mode stores the count and reads no records.
                                _HdrCnt = CUInt(DatCnt)
                            End If
                        End If
                    Else
                        ' Shown only when the first three characters fail the tag test; the Using
                        ' block still closes the stream.
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                    End If

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' CSV Format
            ''================================================================================
            Case ".CSV"
                ' Each line goes through StripDouble and has its spaces turned into commas, so
                ' comma- and space-separated lines both split on commas.
                Using FilRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)
                    Dim CurLin As String, CurLst As List(Of String)
                    Dim CurRec As CloudPoint

                    While FilRdr.Peek >= 0
                        CurLin = StripDouble(FilRdr.ReadLine()).Replace(" ", ",")
                        ' Skips header lines such as the X,Y,Z and X,Y,Z,Class lines Export
                        ' writes. Only the first three columns are read, so a class column is lost
                        ' on re-import.
                        If CurLin.ToUpper().StartsWith("X,Y,Z") Then Continue While
                        CurLst = New List(Of String)(CurLin.Split(","c))

                        CurRec = New CloudPoint
                        CurRec.S = 1
                        CurRec.C = 0

                        CurRec.X = ToDouble(CurLst(0))
                        CurRec.Y = ToDouble(CurLst(1))
                        CurRec.Z = ToDouble(CurLst(2))

                        UpdateExtents(CurRec)
                        _DatLst.Add(CurRec)
                    End While

                    FilRdr.Close()

                    _ValFil = True
                End Using
            ''================================================================================
            '' E57 Format
            ''================================================================================
            Case ".E57"
                ' A helper executable is unpacked from SupportExec.bin, found beside the
                ' application, into the temp folder; it is run once and deleted after its output
                ' has been read.
                Dim UnpackPth As String = String.Concat(Path.GetTempPath(), "E57Unpack.exe")
                DecompressFile(String.Concat(My.Application.Info.DirectoryPath, "\SupportExec.bin"), Path.GetFileName(UnpackPth), Path.GetTempPath)

                Dim DstPth As String = Path.GetTempPath()
                ' A fresh GUID-named subfolder keeps this run's output apart from other files in
                ' the temp folder, and the whole folder is deleted afterwards.
                Dim DstSub As String = Path.Combine(DstPth, Guid.NewGuid().ToString())
                Directory.CreateDirectory(DstSub)

                Dim DspTim As DateTime = Now()
                ' The same echo line is repeated with the elapsed seconds once the helper
                ' finishes.
                ActEdt.EchoString("DS> Unpacking E57 File ... ", False) : DoEvents()

                Using E57Proc As Process = New Process()
                    With E57Proc
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True

                        ' Both paths are quoted so that spaces in them survive as single
                        ' arguments. WaitForExit blocks until the helper ends, before the output
                        ' folder is scanned.
                        .StartInfo.Arguments = String.Concat(InQuotes(FilNam, """"), " --dst ", InQuotes(DstSub, """"))
                        .StartInfo.FileName = UnpackPth

                        .Start()
                        .WaitForExit()
                    End With
                End Using

                ActEdt.EchoString("DS> Unpacking E57 File ... " & Now.Subtract(DspTim).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                ' Exactly one CSV file is expected; none or several leave the list unchanged. Each
                ' row holds X, Y, Z and, when it has exactly six fields, R, G, B as byte values.
                Dim DatFil() As String = Directory.GetFiles(DstSub, "*.csv")
                If DatFil.Length = 1 Then
                    Using FilRdr As StreamReader = New StreamReader(DatFil(0), System.Text.Encoding.Default)
                        Dim CurLin As String, CurLst As List(Of String)
                        Dim CurRec As CloudPoint

                        While FilRdr.Peek >= 0
                            ' These rows are only trimmed, not passed through StripDouble, and are
                            ' split on commas alone.
                            CurLin = FilRdr.ReadLine().Trim()
                            CurLst = New List(Of String)(CurLin.Split(","c))

                            CurRec = New CloudPoint
                            CurRec.S = 1
                            CurRec.C = 0

                            CurRec.X = ToDouble(CurLst(0))
                            CurRec.Y = ToDouble(CurLst(1))
                            CurRec.Z = ToDouble(CurLst(2))

                            If CurLst.Count = 6 Then
                                CurRec.R = ToByte(CurLst(3))
                                CurRec.G = ToByte(CurLst(4))
                                CurRec.B = ToByte(CurLst(5))
                            End If

                            UpdateExtents(CurRec)
                            _DatLst.Add(CurRec)
                        End While

                        FilRdr.Close()
                    End Using
                End If

                Directory.Delete(DstSub, True)
                File.Delete(UnpackPth)

                _ValFil = True
            ''================================================================================
            '' LAS Format
            ''================================================================================
            Case ".LAS"
                ' Header fields are read in file order, but only the version, point-data offset,
                ' record format and length, record count, scale, offset and bounds are used.
                Dim PrvLen As Short = 0

                Dim VerMaj As Byte
                Dim VerMin As Byte
                Dim RecOff As ULong
                Dim RecCnt As ULong
                Dim EasFac As Double
                Dim NorFac As Double
                Dim ElvFac As Double
                Dim EasOff As Double
                Dim NorOff As Double
                Dim ElvOff As Double

                Using FilRdr As BinaryReader = New BinaryReader(File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    FilRdr.BaseStream.Seek(0, SeekOrigin.Begin)

                    If New String(FilRdr.ReadChars(4)) = "LASF" Then
                        Dim FilSrc As String : FilSrc = New String(FilRdr.ReadChars(20))
                        VerMaj = FilRdr.ReadByte : VerMin = FilRdr.ReadByte
                        Dim SysId As String : SysId = New String(FilRdr.ReadChars(70))

                        ' Offset of the first point record from the start of the file; the seek
                        ' below jumps straight to it, past any variable-length records.
                        RecOff = CULng(FilRdr.ReadInt32)

                        Dim ExtLen As String : ExtLen = New String(FilRdr.ReadChars(4))
                        ' Point data format and record length together pick the record layout
                        ' below.
                        Dim PrvCod As Byte : PrvCod = FilRdr.ReadByte
                        PrvLen = FilRdr.ReadInt16()
                        RecCnt = CULng(FilRdr.ReadInt32)
                        Dim RetLst As String : RetLst = New String(FilRdr.ReadChars(20))
                        EasFac = FilRdr.ReadDouble : NorFac = FilRdr.ReadDouble : ElvFac = FilRdr.ReadDouble
                        EasOff = FilRdr.ReadDouble : NorOff = FilRdr.ReadDouble : ElvOff = FilRdr.ReadDouble
                        ' The header stores each axis as max then min, hence the alternating read
                        ' order; these values become the object's bounds directly.
                        _MaxEas = FilRdr.ReadDouble : _MinEas = FilRdr.ReadDouble
                        _MaxNor = FilRdr.ReadDouble : _MinNor = FilRdr.ReadDouble
                        _MaxElv = FilRdr.ReadDouble : _MinElv = FilRdr.ReadDouble

                        ' Version 1.4 headers carry a 64-bit count 20 bytes further on, which
                        ' replaces the 32-bit count read above.
                        If (VerMaj = 1 And VerMin = 4) Then
                            FilRdr.ReadChars(20)
                            RecCnt = FilRdr.ReadUInt64()
                        End If

                        If Not HdrOnl Then
                            ' HeaderPass rejects the whole file when its header box misses Limits.
                            ' This path has no per-record limit test and does not call
                            ' UpdateExtents.
                            If HeaderPass() Then
                                FilRdr.BaseStream.Seek(CLng(RecOff), SeekOrigin.Begin)

                                For CurFil As Integer = 1 To CInt(RecCnt)
                                    Dim CurRec As CloudPoint = New CloudPoint : CurRec.S = 1

                                    ' Each raw Int32 coordinate is multiplied by the scale and
                                    ' added to the offset: raw 123456 with scale 0.01 and offset
                                    ' 500000 gives 501234.56.
                                    CurRec.X = (FilRdr.ReadInt32() * EasFac) + EasOff
                                    CurRec.Y = (FilRdr.ReadInt32() * NorFac) + NorOff
                                    CurRec.Z = (FilRdr.ReadInt32() * ElvFac) + ElvOff

                                    ' Every branch consumes exactly PrvLen bytes per record, which
                                    ' keeps the next record aligned. The fixed-length branches
                                    ' match only when PrvLen equals the length they read: 28 for
                                    ' format 1, and 25 or 26 for format 2.
                                    If PrvCod = 1 AndAlso PrvLen = 28 Then
                                        CurRec.I = CShort(FilRdr.ReadUInt16)
                                        FilRdr.ReadBytes(1) ' Return Count
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadByte()
                                        FilRdr.ReadByte()
                                        FilRdr.ReadUInt16()
                                        FilRdr.ReadDouble()
                                    ElseIf PrvCod = 2 AndAlso PrvLen = 25 Then
                                        CurRec.I = CShort(FilRdr.ReadUInt16)
                                        FilRdr.ReadBytes(1) ' Return Angle
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadByte()
                                        FilRdr.ReadUInt16()
                                        ' 16-bit colour is reduced to 8 bits by integer division:
                                        ' 51400 \ 256 = 200.
                                        CurRec.R = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.G = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.B = CByte(FilRdr.ReadUInt16 \ 256)
                                    ElseIf PrvCod = 2 AndAlso PrvLen = 26 Then
                                        CurRec.I = CShort(FilRdr.ReadUInt16)
                                        FilRdr.ReadBytes(1) ' Return Angle
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadByte()
                                        FilRdr.ReadByte()
                                        FilRdr.ReadUInt16()
                                        CurRec.R = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.G = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.B = CByte(FilRdr.ReadUInt16 \ 256)
                                    ElseIf PrvCod = 7 Then
                                        CurRec.I = CShort(FilRdr.ReadUInt16)
                                        FilRdr.ReadBytes(2) ' Return & No. of Returns
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadBytes(PrvLen - 23)
                                        CurRec.R = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.G = CByte(FilRdr.ReadUInt16 \ 256)
                                        CurRec.B = CByte(FilRdr.ReadUInt16 \ 256)
                                    ElseIf PrvCod >= 6 Then
                                        ' Formats 6, 8, 9 and 10 hold the class where format 7
                                        ' does, after two bytes of returns and flags; only the
                                        ' class is read.
                                        FilRdr.ReadBytes(4) ' Intensity + Return & Flags
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadBytes(PrvLen - 17)
                                    Else
                                        FilRdr.ReadBytes(3) ' Intensity + Return & Scan Direction
                                        CurRec.C = ClassValue(FilRdr.ReadByte)
                                        FilRdr.ReadBytes(PrvLen - 16)
                                    End If

                                    ' The ClassLimits filter runs after the record has been fully
                                    ' read, so the stream stays aligned when a record is dropped.
                                    If _ClsLim.Contains(CByte(CurRec.C)) Then
                                        _DatLst.Add(CurRec)
                                    End If
                                Next
                            End If
                        Else
                            ' Header-only mode stores the count, which for version 1.4 is the
                            ' 64-bit value narrowed to UInteger.
                            _HdrCnt = CUInt(RecCnt)
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                    End If

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' LAZ Format
            ''================================================================================
            Case ".LAZ"
                ' The LASzip reader decodes the file. Bounds are copied from its header, and
                ' records are not passed through UpdateExtents.
                Dim CurCla As Byte = 0

                Dim ZipRead As LASzip.Net.laszip = New LASzip.Net.laszip
                Dim IsComp As Boolean = True

                ZipRead.open_reader(FilNam, IsComp)

                ' The 32-bit point count from the header drives the loop.
                Dim RecCnt As UInteger = ZipRead.header.number_of_point_records

                _MinEas = ZipRead.header.min_x
                _MinNor = ZipRead.header.min_y
                _MinElv = ZipRead.header.min_z
                _MaxEas = ZipRead.header.max_x
                _MaxNor = ZipRead.header.max_y
                _MaxElv = ZipRead.header.max_z

                If Not HdrOnl Then
                    If HeaderPass() Then
                        Dim CurCoo(2) As Double
                        Dim CurRgb(4) As UShort

                        ' Converting to Long first means a count of 0 gives an upper bound of -1,
                        ' so the loop body never runs. get_coordinates fills CurCoo with Double
                        ' coordinates for the point just read.
                        For CurFil As Integer = 0 To CInt(CLng(RecCnt) - 1)
                            '' Read the next point ...
                            Dim PntRes As Integer = ZipRead.read_point()

                            '' Read the point coordinates ...
                            Dim CooRes As Integer = ZipRead.get_coordinates(CurCoo)

                            '' Read the point attributes ...
                            CurCla = ClassValue(ZipRead.point.classification)
                            ' rgb holds 16-bit channels; only the first three are used, each
                            ' divided by 256 as in the LAS reader.
                            CurRgb = ZipRead.point.rgb

                            '' Do we accept the current point ...
                            If _ClsLim.Contains(CurCla) Then
                                ' Records outside ClassLimits are still read and then discarded,
                                ' so the reader advances once per record either way.
                                Dim CurRec As CloudPoint = New CloudPoint

                                CurRec.S = 1
                                CurRec.X = CurCoo(0)
                                CurRec.Y = CurCoo(1)
                                CurRec.Z = CurCoo(2)
                                CurRec.C = CurCla

                                CurRec.R = CByte(CurRgb(0) \ 256)
                                CurRec.G = CByte(CurRgb(1) \ 256)
                                CurRec.B = CByte(CurRgb(2) \ 256)

                                _DatLst.Add(CurRec)
                            End If
                        Next
                    End If
                Else
                    _HdrCnt = RecCnt
                End If

                ' Closes the library reader after both the header-only and the full path.
                ZipRead.close_reader()

                _ValFil = True
            ''================================================================================
            '' MPB Format
            ''================================================================================
            Case ".MPB"
                ' Layout: a five-character tag, an Int32 project number, an Int32 count, six
                ' Doubles (min X, Y, Z then max X, Y, Z), and then the records; the tag's last two
                ' characters pick the record layout.
                Using FilRdr As BinaryReader = New BinaryReader(File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    Dim VerTxt As String : VerTxt = New String(FilRdr.ReadChars(5))

                    If VerTxt.StartsWith("MPB") Then
                        Dim PrjNum As Integer : PrjNum = FilRdr.ReadInt32
                        Dim PtCont As UInteger : PtCont = CUInt(FilRdr.ReadInt32)
                        _MinEas = FilRdr.ReadDouble : _MinNor = FilRdr.ReadDouble : _MinElv = FilRdr.ReadDouble
                        _MaxEas = FilRdr.ReadDouble : _MaxNor = FilRdr.ReadDouble : _MaxElv = FilRdr.ReadDouble

                        If Not HdrOnl Then
                            If HeaderPass() Then
                                ' MPB01 records are three Doubles (24 bytes) with C set to 0.
                                ' MPB02 adds an Int32 I, an Int16 C and three Int16 colour values
                                ' (36 bytes), the layout Export writes. A tag ending in anything
                                ' else reads no records.
                                If VerTxt.EndsWith("01") Then
                                    For CurIdx As UInteger = 1 To PtCont
                                        Dim CurRec As CloudPoint : CurRec = New CloudPoint : CurRec.S = 1 : CurRec.C = 0

                                        CurRec.X = FilRdr.ReadDouble : CurRec.Y = FilRdr.ReadDouble : CurRec.Z = FilRdr.ReadDouble()

                                        _DatLst.Add(CurRec)
                                    Next
                                ElseIf VerTxt.EndsWith("02") Then
                                    For CurIdx As UInteger = 1 To PtCont
                                        Dim CurRec As CloudPoint : CurRec = New CloudPoint : CurRec.S = 1

                                        CurRec.X = FilRdr.ReadDouble : CurRec.Y = FilRdr.ReadDouble : CurRec.Z = FilRdr.ReadDouble()
                                        CurRec.I = CShort(FilRdr.ReadInt32()) : CurRec.C = FilRdr.ReadInt16()
                                        CurRec.R = CByte(FilRdr.ReadInt16()) : CurRec.G = CByte(FilRdr.ReadInt16()) : CurRec.B = CByte(FilRdr.ReadInt16())

                                        _DatLst.Add(CurRec)
                                    Next
                                End If
                            End If
                        Else
                            ' Header-only mode stores the count from the header.
                            _HdrCnt = PtCont
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                    End If

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' PCD Format
            ''================================================================================
            Case ".PCD"
                ' After the first line, the header has to be exactly these ten lines in this
                ' order, because each line is read by position and only its keyword is stripped;
                ' only the POINTS value is used.
                Using FilRdr As StreamReader = New StreamReader(FilNam)
                    Dim FilHdr As String = FilRdr.ReadLine()

                    ' The first line only needs to contain "PCD", which the comment line written
                    ' by Export does.
                    If FilHdr.Contains("PCD") Then
                        Dim FilVer As String : FilVer = FilRdr.ReadLine().Replace("VERSION", "").Trim()
                        Dim FilFld As String : FilFld = FilRdr.ReadLine().Replace("FIELDS", "").Trim()
                        Dim FilSiz As String : FilSiz = FilRdr.ReadLine().Replace("SIZE", "").Trim()
                        Dim FilTyp As String : FilTyp = FilRdr.ReadLine().Replace("TYPE", "").Trim()
                        Dim FilCnt As String : FilCnt = FilRdr.ReadLine().Replace("COUNT", "").Trim()
                        Dim FilWid As String : FilWid = FilRdr.ReadLine().Replace("WIDTH", "").Trim()
                        Dim FilHei As String : FilHei = FilRdr.ReadLine().Replace("HEIGHT", "").Trim()
                        Dim FilVwp As String : FilVwp = FilRdr.ReadLine().Replace("VIEWPOINT", "").Trim()
                        Dim PtsCnt As String : PtsCnt = FilRdr.ReadLine().Replace("POINTS", "").Trim()

                        ' Only ascii data is read; any other DATA value leaves the list unchanged.
                        If FilRdr.ReadLine().Replace("DATA", "").Trim().ToUpper() = "ASCII" Then
                            Dim TmpCol As Integer : TmpCol = 0

                            For CurFil As Long = 1 To ToInteger(PtsCnt)
                                Dim CurLin As String : CurLin = FilRdr.ReadLine()
                                ' Values are split on single spaces, and a fourth value is taken
                                ' as a packed integer colour.
                                Dim CurLst As List(Of String) : CurLst = New List(Of String)(CurLin.Split(" "c))
                                Dim CurPnt As CloudPoint = New CloudPoint : CurPnt.S = 1 : CurPnt.C = 0

                                CurPnt.X = ToDouble(CurLst(0))
                                CurPnt.Y = ToDouble(CurLst(1))
                                CurPnt.Z = ToDouble(CurLst(2))

                                If CurLst.Count >= 4 Then
                                    TmpCol = ToInteger(CurLst(3))
                                    ' Unpacks the colour with shifts and masks: 13132850 gives R
                                    ' 200, G 100 and B 50, the reverse of the packing in Export.
                                    CurPnt.R = CByte((TmpCol >> 16) And 255)
                                    CurPnt.G = CByte((TmpCol >> 8) And 255)
                                    CurPnt.B = CByte((TmpCol >> 0) And 255)
                                End If

                                UpdateExtents(CurPnt)
                                _DatLst.Add(CurPnt)
                            Next
                        End If
                    End If

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' PCG Format
            ''================================================================================
            Case ".PCG"
                ' The three-character tag and 16 skipped bytes are followed by six Double bounds
                ' (min then max) and a base point, and the records start at a fixed offset of
                ' 19063.
                Using FilRdr As BinaryReader = New BinaryReader(File.OpenRead(FilNam), System.Text.Encoding.ASCII)
                    FilRdr.BaseStream.Seek(0, SeekOrigin.Begin)

                    Dim TmpTxt As String : TmpTxt = New String(FilRdr.ReadChars(3))
                    If TmpTxt.StartsWith("PCG") Then
                        FilRdr.ReadByte()
                        FilRdr.ReadByte()

                        FilRdr.ReadBytes(6)
                        FilRdr.ReadBytes(8)

                        _MinEas = FilRdr.ReadDouble() : _MinNor = FilRdr.ReadDouble() : _MinElv = FilRdr.ReadDouble()
                        _MaxEas = FilRdr.ReadDouble() : _MaxNor = FilRdr.ReadDouble() : _MaxElv = FilRdr.ReadDouble()

                        Dim BasEas As Double = FilRdr.ReadDouble()
                        Dim BasNor As Double = FilRdr.ReadDouble()
                        Dim BasElv As Double = FilRdr.ReadDouble()

                        FilRdr.BaseStream.Seek(19063, SeekOrigin.Begin)

                        ' Header-only mode skips the records but stores no count.
                        If Not HdrOnl Then
                            ' Each record holds three Singles added to the base point, 4 skipped
                            ' bytes and three colour bytes, 19 bytes in all. The loop runs only
                            ' while a whole record remains, so a trailing partial record is
                            ' ignored.
                            While FilRdr.BaseStream.Position <= (FilRdr.BaseStream.Length - 19)
                                Dim CurRec As CloudPoint = New CloudPoint

                                CurRec.S = 1
                                CurRec.C = 0
                                CurRec.X = BasEas + FilRdr.ReadSingle()
                                CurRec.Y = BasNor + FilRdr.ReadSingle()
                                CurRec.Z = BasElv + FilRdr.ReadSingle()

                                FilRdr.ReadBytes(4)

                                CurRec.R = FilRdr.ReadByte()
                                CurRec.G = FilRdr.ReadByte()
                                CurRec.B = FilRdr.ReadByte()

                                _DatLst.Add(CurRec)
                            End While
                        End If
                    Else
                        MsgBox("Invalid File Format! ", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                    End If

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' PTS Format
            ''================================================================================
            Case ".PTS"
                ' The first line is the record count, parsed by Val, which stops at the first
                ' non-numeric character; exactly that many lines are read afterwards.
                Using FilRdr As StreamReader = New StreamReader(FilNam)
                    Dim PtsCnt As Long : PtsCnt = CLng(Val(FilRdr.ReadLine().Trim()))

                    For CurFil As Long = 1 To PtsCnt
                        Dim CurLin As String : CurLin = FilRdr.ReadLine()
                        ' Fields must be separated by single spaces. A fourth field fills C, and
                        ' seven or more also fill R, G, B, matching the seven-column lines Export
                        ' writes.
                        Dim CurLst As List(Of String) : CurLst = New List(Of String)(CurLin.Split(" "c))
                        Dim CurPnt As CloudPoint : CurPnt = New CloudPoint : CurPnt.S = 1 : CurPnt.C = 0

                        CurPnt.X = ToDouble(CurLst(0))
                        CurPnt.Y = ToDouble(CurLst(1))
                        CurPnt.Z = ToDouble(CurLst(2))

                        If CurLst.Count >= 4 Then CurPnt.C = CShort(CurLst(3))
                        If CurLst.Count >= 7 Then
                            CurPnt.R = ToByte(CurLst(4))
                            CurPnt.G = ToByte(CurLst(5))
                            CurPnt.B = ToByte(CurLst(6))
                        End If

                        UpdateExtents(CurPnt)

                        _DatLst.Add(CurPnt)
                    Next

                    ' Unlike the other readers, PTS stores its count even on a full read.
                    _HdrCnt = CUInt(PtsCnt)

                    FilRdr.Close()
                End Using

                _ValFil = True
                _ValFil = True
            ''================================================================================
            '' XYZ Format
            ''================================================================================
            Case ".XYZ"
                ' The separator is fixed from the first line that holds a comma or a space and
                ' reused for every later line; StripDouble runs only after this detection.
                Dim DatSep As String = "", CurLin As String = ""

                Using FilRdr As StreamReader = New StreamReader(FilNam, System.Text.Encoding.Default)
                    Dim CurLst As List(Of String)
                    Dim CurRec As CloudPoint

                    While FilRdr.Peek >= 0
                        CurLin = FilRdr.ReadLine().Trim()

                        If DatSep.Length = 0 Then
                            If CurLin.Contains(",") Then
                                DatSep = ","
                            ElseIf CurLin.Contains(" ") Then
                                DatSep = " "
                            End If
                        End If

                        CurLin = StripDouble(CurLin)
                        CurLst = New List(Of String)(CurLin.Split(CChar(DatSep)))

                        CurRec = New CloudPoint
                        CurRec.S = 1
                        CurRec.C = 0

                        CurRec.X = ToDouble(CurLst(0))
                        CurRec.Y = ToDouble(CurLst(1))
                        CurRec.Z = ToDouble(CurLst(2))

                        UpdateExtents(CurRec)
                        _DatLst.Add(CurRec)
                    End While

                    FilRdr.Close()
                End Using

                _ValFil = True
            ''================================================================================
            '' XYZC / XYZI Format
            ''================================================================================
            Case ".XYZC", ".XYZI"
                ' Both extensions share this reader; TypExt decides whether the fourth field goes
                ' to C or to I.
                Dim TypExt As String = Path.GetExtension(FilNam).ToUpper()

                Using FilRdr As StreamReader = New StreamReader(FilNam)
                    Dim CurLin As String, CurLst As List(Of String)
                    Dim CurPnt As CloudPoint

                    While FilRdr.Peek >= 0
                        CurLin = FilRdr.ReadLine()
                        ' Splits on commas and spaces together and drops empty entries, so mixed
                        ' or repeated separators still give clean fields; every line needs at
                        ' least four fields.
                        CurLst = New List(Of String)(CurLin.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries))

                        CurPnt = New CloudPoint
                        CurPnt.S = 1 : CurPnt.C = 0
                        CurPnt.X = ToDouble(CurLst(0))
                        CurPnt.Y = ToDouble(CurLst(1))
                        CurPnt.Z = ToDouble(CurLst(2))

                        If TypExt = ".XYZC" Then
                            CurPnt.C = CShort(ToInteger(CurLst(3)))
                        ElseIf TypExt = ".XYZI" Then
                            CurPnt.I = CShort(ToInteger(CurLst(3)))
                        End If

                        UpdateExtents(CurPnt)
                        _DatLst.Add(CurPnt)
                    End While

                    FilRdr.Close()
                End Using

                _ValFil = True
        End Select
    End Sub
    ''' <summary>
    ''' Writes the held records to FilNam in the format chosen by extension and returns True once a
    ''' handled format has been written; an unknown extension writes nothing and returns False.
    ''' Compact runs first, so records with S = 0 are removed from this object, not just left out of
    ''' the file.
    ''' </summary>
    Public Function Export(FilNam As String) As Boolean
        'Compress
        Compact()

        Dim OutDon As Boolean = False
        Dim ValExt As String = Path.GetExtension(FilNam).ToUpper()

        Select Case ValExt
            ''================================================================================
            '' INR Format
            ''================================================================================
            Case ".CL3"
                ' FacMag stays 1.0, so coordinates are written unchanged.
                Dim FacMag As Double = 1.0

                Dim BitDep As Byte
                ' BitDep tells the CL3 reader whether three colour bytes follow each record.
                If _HasCol Then
                    BitDep = 1
                Else
                    BitDep = 0
                End If

                Using FilWrt As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create))
                    FilWrt.Seek(0, SeekOrigin.Begin)

                    ' The header mirrors the CL3 reader: the two size strings have "." as their
                    ' second character, which the reader checks before reading records. The factor
                    ' and bound fields are written as zero, and the reader keeps them only in
                    ' locals.
                    WriteString(FilWrt, "CL3_0.7", 32, False) ' Header
                    WriteString(FilWrt, "ABC1000", 12, False) ' Project Code
                    WriteString(FilWrt, "1.00", 0, False) ' Easting Size
                    WriteString(FilWrt, "1.00", 0, False) ' Northing Size
                    WriteString(FilWrt, "000001", 12, False) ' Flight Number
                    WriteString(FilWrt, Format(Now, "yyyyMMdd"), 0, False) ' Date Format
                    WriteString(FilWrt, Format(Now, "HHmmss"), 0, False) ' Date Format
                    WriteSingle(FilWrt, 0F, 1) ' Elevation Factor
                    WriteSingle(FilWrt, 0F, 1)  ' Basic Factor
                    WriteSingle(FilWrt, 0F, 1) ' Evals Factor
                    WriteSingle(FilWrt, 0F, 1) ' Norths factor
                    WriteSingle(FilWrt, 0F, 1) ' Max Elevation
                    WriteSingle(FilWrt, 0F, 1) ' Min Elevation
                    WriteSingle(FilWrt, 0F, 1) ' Min East
                    WriteSingle(FilWrt, 0F, 1) ' Min North
                    WriteByte(FilWrt, BitDep, 1)  ' Bit Depth
                    WriteUInt32(FilWrt, 1, 1) ' Clock Value
                    WriteUInt32(FilWrt, CUInt(_DatLst.Count), 1) ' Data Count
                    ' Byte that the CL3 reader skips after the data count.
                    WriteByte(FilWrt, 1, 1)

                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurRec As CloudPoint = _DatLst(CurFil)

                        WriteDouble(FilWrt, CurRec.X * FacMag, 1)
                        WriteDouble(FilWrt, CurRec.Y * FacMag, 1)
                        WriteDouble(FilWrt, CurRec.Z * FacMag, 1)

                        ' Reverses the reader's scaling by 100.
                        WriteSingle(FilWrt, CSng(CurRec.I / 100), 1)

                        If _HasCol Then
                            WriteByte(FilWrt, CurRec.R, 1)
                            WriteByte(FilWrt, CurRec.G, 1)
                            WriteByte(FilWrt, CurRec.B, 1)
                        End If
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' CSV && .TXT Format
            ''================================================================================
            Case ".CSV", ".TXT"
                ' The header line starts with X,Y,Z, so the CSV reader skips it on re-import;
                ' _HasCls decides whether C is added as a fourth column.
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, Encoding.ASCII)
                    If Not _HasCls Then
                        FilWrt.WriteLine("X,Y,Z")

                        For CurFil As Integer = 0 To _DatLst.Count - 1
                            Dim CurPnt As CloudPoint = _DatLst(CurFil)

                            FilWrt.WriteLine("{0},{1},{2}", CurPnt.X, CurPnt.Y, CurPnt.Z)
                        Next
                    Else
                        FilWrt.WriteLine("X,Y,Z,Class")

                        For CurFil As Integer = 0 To _DatLst.Count - 1
                            Dim CurPnt As CloudPoint = _DatLst(CurFil)

                            FilWrt.WriteLine("{0},{1},{2},{3}", CurPnt.X, CurPnt.Y, CurPnt.Z, CurPnt.C)
                        Next
                    End If

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' LAS Format
            ''================================================================================
            Case ".LAS"
                ' Writes a version 1.2 file with point format 2 and 26-byte records, the layout
                ' that Import's format 2, length 26 branch reads back.
                Dim HdrLod As Integer, HdrEnd As Integer

                ' Scale 0.01, with offsets equal to the minimum bounds, keeps two decimals: X
                ' 501234.567 with minimum 501000 is stored as CInt(23456.7) = 23457 and read back
                ' as 501234.57. A span wider than 21474836.47 units overflows CInt.
                Dim ScaFac As Double = 0.01
                Dim GenSof As String = "WINPC OTHER"
                Dim SysIdn As String = "AlreMex CloudFile Driver"

                Using FilWrt As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create))
                    FilWrt.Seek(0, SeekOrigin.Begin)

                    WriteString(FilWrt, "LASF", 0, False)

                    ' File source ID and global encoding, then a zeroed 16-byte GUID.
                    WriteUShort(FilWrt, 0, 1) : WriteUShort(FilWrt, 0, 1)
                    WriteUInt32(FilWrt, 0, 1)

                    WriteUShort(FilWrt, 0, 1)
                    WriteUShort(FilWrt, 0, 1)
                    WriteString(FilWrt, vbNullChar, 8, False)

                    ' Version major 1, minor 2.
                    WriteByte(FilWrt, 1, 1)
                    WriteByte(FilWrt, 2, 1)

                    WriteString(FilWrt, GenSof, 32, False) : WriteString(FilWrt, SysIdn, 32, False)

                    ' Creation day and year are left at zero.
                    WriteUShort(FilWrt, 0, 1)
                    WriteUShort(FilWrt, 0, 1)

                    ' Position of the header-size field, kept so that both it and the point-data
                    ' offset can be patched once the header length is known.
                    HdrLod = CInt(FilWrt.BaseStream.Position)
                    WriteUInt16(FilWrt, 0, 1)
                    WriteUInt32(FilWrt, 0, 1)

                    WriteUInt32(FilWrt, 0, 1)
                    ' Point format 2 with 26-byte records; the count is taken after Compact.
                    WriteByte(FilWrt, 2, 1)
                    WriteUShort(FilWrt, 26, 1)
                    WriteUInt32(FilWrt, CUInt(_DatLst.Count), 1)
                    WriteUInt32(FilWrt, 0, 5)
                    WriteDouble(FilWrt, ScaFac, 1) : WriteDouble(FilWrt, ScaFac, 1) : WriteDouble(FilWrt, ScaFac, 1)
                    ' The offsets are the minimum bounds, which the per-record values below are
                    ' measured from; the bound pairs then follow in the max-then-min order per
                    ' axis that the LAS reader expects.
                    WriteDouble(FilWrt, _MinEas, 1) : WriteDouble(FilWrt, _MinNor, 1) : WriteDouble(FilWrt, _MinElv, 1)

                    WriteDouble(FilWrt, _MaxEas, 1) : WriteDouble(FilWrt, _MinEas, 1)
                    WriteDouble(FilWrt, _MaxNor, 1) : WriteDouble(FilWrt, _MinNor, 1)
                    WriteDouble(FilWrt, _MaxElv, 1) : WriteDouble(FilWrt, _MinElv, 1)

                    ' The first record starts here, because no variable-length records are
                    ' written.
                    HdrEnd = CInt(FilWrt.BaseStream.Position)

                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        WriteInt32(FilWrt, CInt((CurPnt.X - _MinEas) / ScaFac), 1)
                        WriteInt32(FilWrt, CInt((CurPnt.Y - _MinNor) / ScaFac), 1)
                        WriteInt32(FilWrt, CInt((CurPnt.Z - _MinElv) / ScaFac), 1)

                        WriteUShort(FilWrt, CUShort(CurPnt.I), 1)

                        ' Return byte and class byte, then scan angle, user data and a zero point
                        ' source ID, before the three 16-bit colours.
                        WriteByte(FilWrt, 0, 1)
                        WriteByte(FilWrt, CByte(CurPnt.C), 1)

                        WriteByte(FilWrt, 0, 1)
                        WriteByte(FilWrt, 0, 1)

                        WriteShort(FilWrt, 0, 1)
                        ' 8-bit colour is scaled to 16 bits: 200 becomes 51200, which the reader
                        ' divides back to 200.
                        WriteUShort(FilWrt, CUShort(CurPnt.R * 256), 1)
                        WriteUShort(FilWrt, CUShort(CurPnt.G * 256), 1)
                        WriteUShort(FilWrt, CUShort(CurPnt.B * 256), 1)
                    Next

                    ' Patches the header size and the point-data offset with HdrEnd; the LAS
                    ' reader seeks to this offset to find the first record.
                    FilWrt.Seek(HdrLod, SeekOrigin.Begin)

                    WriteUInt16(FilWrt, CUShort(HdrEnd), 1)
                    WriteUInt64(FilWrt, CULng(HdrEnd), 1)

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' LAZ Format
            ''================================================================================
            Case ".LAZ"
                ' clean resets the library writer and returns 0 on success. Each later library
                ' call is checked the same way, and the first non-zero result ends the export with
                ' False.
                Dim ZipWrte As LASzip.Net.laszip = New LASzip.Net.laszip
                Dim DllVal As Integer = ZipWrte.clean()

                If DllVal = 0 Then
                    ' Both the 32-bit and the extended record counts are set.
                    ZipWrte.header.number_of_point_records = CUInt(_DatLst.Count)
                    ZipWrte.header.extended_number_of_point_records = CULng(_DatLst.Count)

                    ZipWrte.header.min_x = _MinEas
                    ZipWrte.header.min_y = _MinNor
                    ZipWrte.header.min_z = _MinElv

                    ZipWrte.header.max_x = _MaxEas
                    ZipWrte.header.max_y = _MaxNor
                    ZipWrte.header.max_z = _MaxElv

                    ' The offsets are RoundBy applied to the minimum bounds.
                    ZipWrte.header.x_offset = RoundBy(_MinEas, -1000)
                    ZipWrte.header.y_offset = RoundBy(_MinNor, -1000)
                    ZipWrte.header.z_offset = RoundBy(_MinElv, -100)

                    DllVal = ZipWrte.open_writer(FilNam, True)

                    If DllVal = 0 Then
                        Dim CurCoo(2) As Double

                        For CurFil As Integer = 0 To _DatLst.Count - 1
                            Dim CurRec As CloudPoint = _DatLst(CurFil)

                            CurCoo(0) = CurRec.X : CurCoo(1) = CurRec.Y : CurCoo(2) = CurRec.Z
                            ' set_coordinates hands the library the Double coordinates, which it
                            ' stores using the header's offsets.
                            ZipWrte.set_coordinates(CurCoo)

                            ZipWrte.point.classification = CByte(CurRec.C)

                            ' Colours are widened to 16 bits as in the LAS export, and the fourth
                            ' rgb entry is set to 255.
                            ZipWrte.point.rgb(0) = CUShort(CurRec.R * 256)
                            ZipWrte.point.rgb(1) = CUShort(CurRec.G * 256)
                            ZipWrte.point.rgb(2) = CUShort(CurRec.B * 256)
                            ZipWrte.point.rgb(3) = 255

                            DllVal = ZipWrte.write_point()

                            If DllVal <> 0 Then
                                Exit For
                            End If
                        Next

                        ' The writer is closed even after a failed write_point, and OutDon
                        ' reflects the last result.
                        ZipWrte.close_writer()

                        OutDon = CBool(IIf(DllVal = 0, True, False))

                        ZipWrte = Nothing
                    End If
                End If
            ''================================================================================
            '' MPB Format
            ''================================================================================
            Case ".MPB"
                ' The project number comes from the drawing code through ToInteger. The layout is
                ' the MPB02 one the reader handles: tag, Int32 number, Int32 count, min bounds,
                ' max bounds and 36-byte records.
                Dim DwgCod As String : DwgCod = Project.DwgCodeGet()

                Dim PrjNum As Integer : PrjNum = ToInteger(DwgCod)

                Using FilWrt As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create), Encoding.ASCII)
                    WriteString(FilWrt, "MPB02", 0, False)
                    WriteInt32(FilWrt, PrjNum, 1)
                    ' Count is an Integer, so BinaryWriter writes 4 bytes, matching the ReadInt32
                    ' in the MPB reader.
                    FilWrt.Write(_DatLst.Count)
                    FilWrt.Write(_MinEas) : FilWrt.Write(_MinNor) : FilWrt.Write(_MinElv)
                    FilWrt.Write(_MaxEas) : FilWrt.Write(_MaxNor) : FilWrt.Write(_MaxElv)

                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        WriteDouble(FilWrt, CurPnt.X, 1)
                        WriteDouble(FilWrt, CurPnt.Y, 1)
                        WriteDouble(FilWrt, CurPnt.Z, 1)

                        WriteInt32(FilWrt, CurPnt.I, 1)
                        WriteInt16(FilWrt, CurPnt.C, 1)

                        ' Colour bytes are widened to Int16 here and narrowed back with CByte on
                        ' import.
                        WriteInt16(FilWrt, CurPnt.R, 1)
                        WriteInt16(FilWrt, CurPnt.G, 1)
                        WriteInt16(FilWrt, CurPnt.B, 1)
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' PCD Format
            ''================================================================================
            Case ".PCD"
                ' Header lines come in the fixed order the PCD reader expects, and the first line
                ' contains "PCD" so the reader accepts it. WIDTH and HEIGHT carry the X and Y
                ' spans of the bounds, which the reader ignores.
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, Encoding.ASCII)
                    FilWrt.WriteLine("# .PCD v.7 - Point Cloud Data file format")
                    FilWrt.WriteLine("VERSION .7")
                    FilWrt.WriteLine("FIELDS x y z" & IIf(_HasCol, " rgb", ""))
                    FilWrt.WriteLine("SIZE 4 4 4 4")
                    FilWrt.WriteLine("TYPE F F F F")
                    FilWrt.WriteLine("COUNT 1 1 1 1")
                    FilWrt.WriteLine("WIDTH " & CStr(_MaxEas - _MinEas))
                    FilWrt.WriteLine("HEIGHT " & CStr(_MaxNor - _MinNor))
                    FilWrt.WriteLine("VIEWPOINT 0 0 0 1 0 0 0")
                    FilWrt.WriteLine("POINTS " & CStr(_DatLst.Count))
                    FilWrt.WriteLine("DATA ascii")

                    If Not _HasCol Then
                        For CurFil As Integer = 0 To _DatLst.Count - 1
                            Dim CurPnt As CloudPoint = _DatLst(CurFil)

                            FilWrt.WriteLine("{0} {1} {2}", CurPnt.X, CurPnt.Y, CurPnt.Z)
                        Next
                    Else
                        For CurFil As Integer = 0 To _DatLst.Count - 1
                            Dim CurPnt As CloudPoint = _DatLst(CurFil)
                            ' Packs colour as R << 16 Or G << 8 Or B: 200, 100 and 50 give
                            ' 13132850, which the PCD reader unpacks again.
                            Dim TmpInt As Integer = CInt(CurPnt.R) << 16 Or CInt(CurPnt.G) << 8 Or CInt(CurPnt.B)

                            FilWrt.WriteLine("{0} {1} {2} {3}", CurPnt.X, CurPnt.Y, CurPnt.Z, TmpInt)
                        Next
                    End If

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' PTS Format
            ''================================================================================
            Case ".PTS"
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    ' The count line comes first, then seven space-separated columns per record,
                    ' which the PTS reader maps back to X, Y, Z, C, R, G, B.
                    FilWrt.WriteLine(_DatLst.Count)

                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        FilWrt.WriteLine("{0} {1} {2} {3} {4} {5} {6}", CurPnt.X, CurPnt.Y, CurPnt.Z, CurPnt.C, CurPnt.R, CurPnt.G, CurPnt.B)
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' XYZ Format
            ''================================================================================
            Case ".XYZ"
                ' Space-separated output, so the XYZ reader detects a space separator on
                ' re-import.
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        FilWrt.WriteLine("{0} {1} {2}", CurPnt.X, CurPnt.Y, CurPnt.Z)
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' XYZC Format
            ''================================================================================
            Case ".XYZC"
                ' The fourth column holds C, which the XYZC reader reads back.
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        FilWrt.WriteLine("{0} {1} {2} {3}", CurPnt.X, CurPnt.Y, CurPnt.Z, CurPnt.C)
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
            ''================================================================================
            '' XYZI Format
            ''================================================================================
            Case ".XYZI"
                ' The fourth column holds I, which the XYZI reader reads back.
                Using FilWrt As StreamWriter = New StreamWriter(FilNam, False, System.Text.Encoding.ASCII)
                    For CurFil As Integer = 0 To _DatLst.Count - 1
                        Dim CurPnt As CloudPoint = _DatLst(CurFil)

                        FilWrt.WriteLine("{0} {1} {2} {3}", CurPnt.X, CurPnt.Y, CurPnt.Z, CurPnt.I)
                    Next

                    FilWrt.Close()
                End Using

                OutDon = True
        End Select

        ' Stays False for unknown extensions and for LAZ when a library call fails.
        Return OutDon
    End Function
#End Region
    ''' <summary>
    ''' True when any channel is above zero, so pure black counts as having no colour.
    ''' </summary>
    Private Function ColorValid(ChkRec As CloudPoint) As Boolean
        If ChkRec.R > 0 OrElse ChkRec.G > 0 OrElse ChkRec.B > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' With limits active, returns False when the header bounds lie wholly outside the Limits box
    ''' along any axis; any overlap passes. Example: a file spanning X 100 to 200 fails against a
    ''' limit of X 250 to 300 because 200 &lt; 250. It relies on the bounds fields having just been
    ''' read from the file header, which the LAS, LAZ and MPB readers do before calling it.
    ''' </summary>
    Private Function HeaderPass() As Boolean
        Dim SavFil As Boolean

        If _LimAct Then
            SavFil = True

            If _MaxEas < _LimExt.MinPoint.X Then
                SavFil = False
            ElseIf _MinEas > _LimExt.MaxPoint.X Then
                SavFil = False
            ElseIf _MaxNor < _LimExt.MinPoint.Y Then
                SavFil = False
            ElseIf _MinNor > _LimExt.MaxPoint.Y Then
                SavFil = False
            ElseIf _MaxElv < _LimExt.MinPoint.Z Then
                SavFil = False
            ElseIf _MinElv > _LimExt.MaxPoint.Z Then
                SavFil = False
            End If

            Return SavFil
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Widens the bounds to include AddRec. With limits active, a record that _LimExt.Encloses
    ''' rejects leaves the bounds unchanged, although callers still add the record itself.
    ''' </summary>
    Private Sub UpdateExtents(AddRec As CloudPoint)
        Dim ChkVal As Boolean = True

        If _LimAct Then
            ChkVal = _LimExt.Encloses(New Point3d(AddRec.X, AddRec.Y, AddRec.Z), False)
        End If

        If ChkVal Then
            _MinNor = Math.Min(_MinNor, AddRec.Y)
            _MaxNor = Math.Max(_MaxNor, AddRec.Y)

            _MinEas = Math.Min(_MinEas, AddRec.X)
            _MaxEas = Math.Max(_MaxEas, AddRec.X)

            _MinElv = Math.Min(_MinElv, AddRec.Z)
            _MaxElv = Math.Max(_MaxElv, AddRec.Z)
        End If
    End Sub
#Region "Structure Methods"
    Public Sub Add(AddRec As CloudPoint)
        UpdateExtents(AddRec)

        _DatLst.Add(AddRec)
    End Sub
    Public Sub AddList(AddLst As List(Of CloudPoint))
        ' The whole list is appended first and the bounds are widened afterwards; the order is
        ' harmless because UpdateExtents only reads each record.
        _DatLst.AddRange(AddLst.ToArray)

        For Each CurRec As CloudPoint In AddLst
            UpdateExtents(CurRec)
        Next
    End Sub
    ''' <summary>
    ''' New records get S = 1, C = 0 and the current Color, and they widen the bounds.
    ''' </summary>
    Public Sub AddList(PntLst As List(Of Point3d))
        For Each CurPnt As Point3d In PntLst
            Dim CurRec As CloudPoint = New CloudPoint
            CurRec.S = 1
            CurRec.C = 0
            CurRec.X = CurPnt.X
            CurRec.Y = CurPnt.Y
            CurRec.Z = CurPnt.Z

            CurRec.R = _CurCol.R
            CurRec.G = _CurCol.G
            CurRec.B = _CurCol.B

            UpdateExtents(CurRec)
            _DatLst.Add(CurRec)
        Next
    End Sub
    ''' <summary>
    ''' Unlike Add and AddList, this does not call UpdateExtents, so Extents and the bound-based
    ''' exports keep the previous bounds.
    ''' </summary>
    Public Sub AddPoint(PntRec As Point3d)
        Dim AddRec As CloudPoint = New CloudPoint
        AddRec.S = 1 : AddRec.C = 0
        AddRec.X = PntRec.X : AddRec.Y = PntRec.Y : AddRec.Z = PntRec.Z
        AddRec.R = _CurCol.R : AddRec.G = _CurCol.G : AddRec.B = _CurCol.B
        _DatLst.Add(AddRec)
    End Sub
    ''' <summary>
    ''' As with the Point3d overload, the bounds are not updated.
    ''' </summary>
    Public Sub AddPoint(X As Double, Y As Double, Z As Double)
        Dim AddRec As CloudPoint = New CloudPoint
        AddRec.S = 1 : AddRec.C = 0
        AddRec.X = X : AddRec.Y = Y : AddRec.Z = Z
        AddRec.R = _CurCol.R : AddRec.G = _CurCol.G : AddRec.B = _CurCol.B
        _DatLst.Add(AddRec)
    End Sub
    ''' <summary>
    ''' Setting any box turns limit checking on for later Imports and Adds; no member of this class
    ''' turns it back off.
    ''' </summary>
    Public Property Limits() As Extents3d
        Get
            Return _LimExt
        End Get
        Set(SetVal As Extents3d)
            _LimExt = SetVal
            _LimAct = True
        End Set
    End Property
    ''' <summary>
    ''' Built from the running bounds. Before any record or header has set them, min is
    ''' Double.MaxValue and max is Double.MinValue.
    ''' </summary>
    Public ReadOnly Property Extents() As Extents3d
        Get
            Dim MinExt As Point3d = New Point3d(_MinEas, _MinNor, _MinElv)
            Dim MaxExt As Point3d = New Point3d(_MaxEas, _MaxNor, _MaxElv)

            Return New Extents3d(MinExt, MaxExt)
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the live list; the setter replaces it without recomputing the bounds.
    ''' </summary>
    Public Property Records() As List(Of CloudPoint)
        Get
            Return _DatLst
        End Get
        Set(SetRecs As List(Of CloudPoint))
            _DatLst = SetRecs
        End Set
    End Property
    ''' <summary>
    ''' Returns new Point3d values for records whose S equals StaCod. The default of 1 gives the
    ''' active records, and 0 gives those marked by the Apply methods before Compact.
    ''' </summary>
    Public ReadOnly Property Points(Optional StaCod As Byte = 1) As List(Of Point3d)
        Get
            Dim RetLst As List(Of Point3d)

            RetLst = New List(Of Point3d)
            For Each CurRec As CloudPoint In _DatLst
                If CurRec.S = StaCod Then
                    RetLst.Add(New Point3d(CurRec.X, CurRec.Y, CurRec.Z))
                End If
            Next

            Return RetLst
        End Get
    End Property
    Public Property ProjectCode() As String
        Get
            Return _PrjCod
        End Get
        Set(SetVal As String)
            _PrjCod = SetVal
        End Set
    End Property
    ''' <summary>
    ''' RecInd is converted to Integer for indexing; setting a record does not update the bounds.
    ''' </summary>
    Public Property Record(RecInd As UInteger) As CloudPoint
        Get
            Return _DatLst(CInt(RecInd))
        End Get
        Set(SetPnt As CloudPoint)
            _DatLst(CInt(RecInd)) = SetPnt
        End Set
    End Property
    ''' <summary>
    ''' Sets C on every record, whatever its S.
    ''' </summary>
    Public Sub SetClassValue(ClaVal As Short)
        Dim CurPnt As CloudPoint

        For FilInd As Integer = 0 To _DatLst.Count - 1
            CurPnt = _DatLst(FilInd)
            CurPnt.C = ClaVal
            _DatLst(FilInd) = CurPnt
        Next
    End Sub
#End Region
#Region "Disposal Infrastructure"
    '' Detect Redundant Calls
    Private _Disposed As Boolean
    '' This Code Added By Visual Basic To Correctly Implement The Disposable Pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        '' Do Not Change This Code. Put Cleanup Code In Dispose(ByVal Disposing As Boolean) Below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Clears and drops the record list only on the first managed call; later calls skip the
    ''' cleanup, and any member that touches the list afterwards fails on the Nothing reference.
    ''' </summary>
    Protected Overridable Sub Dispose(Disposing As Boolean)
        If Not _Disposed Then
            If Disposing Then
                ''Managed
                _DatLst.Clear()
                _DatLst = Nothing
            End If
        End If

        _Disposed = True
    End Sub
#End Region
End Class
