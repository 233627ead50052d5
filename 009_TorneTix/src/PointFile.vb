' Reads survey points from many file layouts into one list of SurveyPoint objects, and writes that
' list back out in a similar set of layouts. Import picks a parser from the file's extension. Each
' parser appends the points it accepts to the shared list and passes each location to
' UpdateExtents, so the bounding box grows with every point read. IsValid turns True once a known
' extension has been parsed. Export picks a writer by extension in the same way. Repeated Import
' calls add to the same list rather than replacing it.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Class PointFile
#Region "Tripod Data Structures"

    ''' <summary>
    ''' Header of the .CR5 binary layout. With its fixed-length strings it takes 10 + 20 + 4 + 4 =
    ''' 38 bytes, which is the offset Import subtracts before counting records. Export stores the
    ''' lowest and highest numeric point names in Fst and Lst.
    ''' </summary>
    Private Structure TripodDataHeader
        <VBFixedString(10)> Public Fil As String
        <VBFixedString(20)> Public Fut As String
        Public Lst As Integer
        Public Fst As Integer
    End Structure

    ''' <summary>
    ''' One .CR5 point record of 4 + 8 + 8 + 8 + 17 = 45 bytes, the divisor Import uses to count
    ''' records. A Pnt of -1 marks a record that Import skips.
    ''' </summary>
    Private Structure TripodDataRecord
        Public Pnt As Integer
        Public Nor As Double
        Public Eas As Double
        Public Elv As Double
        ''' <summary>
        ''' Export pads the description with null characters, and FilePut then keeps only the first
        ''' 17. Import strips the terminator back off.
        ''' </summary>
        <VBFixedString(17)> Public Des As String
    End Structure

#End Region

#Region "SurvCADD Structures"
    ''' <summary>
    ''' Record of the older numeric .CRD layout, 8 × 3 + 32 = 56 bytes. No point name is stored, so
    ''' Import numbers these points by their position.
    ''' </summary>
    Private Structure SurvCADDNumRecord
        Public Nor As Double
        Public Eas As Double
        Public Elv As Double
        <VBFixedString(32)> Public Des As String
    End Structure

    ''' <summary>
    ''' Header of the newer .CRD layout, 8 + 3 × 32 = 104 bytes. Import recognises this layout when
    ''' FilFmt begins with New CRD Format and the bytes after the header divide evenly by 66.
    ''' </summary>
    Private Structure SurvCADDAlphaHeader
        Public Id As Double
        <VBFixedString(32)> Public DatTim As String
        <VBFixedString(32)> Public FilDes As String
        <VBFixedString(32)> Public FilFmt As String
    End Structure

    ''' <summary>
    ''' Record of the newer .CRD layout, 8 × 3 + 32 + 10 = 66 bytes, which carries the point name in
    ''' Id.
    ''' </summary>
    Private Structure SurvCADDAlphaRecord
        Public Nor As Double
        Public Eas As Double
        Public Elv As Double
        <VBFixedString(32)> Public Des As String
        <VBFixedString(10)> Public Id As String
    End Structure
#End Region

#Region "Base Properties"
    ' Base
    Private _CreNam As String = ""
    ''' <summary>
    ''' Creator, DateTime and Description are held for callers only; neither Import nor Export in
    ''' this class reads them.
    ''' </summary>
    Public Property Creator() As String
        Get
            Return _CreNam
        End Get
        Set(ByVal value As String)
            _CreNam = value
        End Set
    End Property
    ' Base
    Private _DatTim As DateTime = Now
    Public Property DateTime() As DateTime
        Get
            Return _DatTim
        End Get
        Set(ByVal value As DateTime)
            _DatTim = value
        End Set
    End Property
    ' Base
    Private _DesStr As String = ""
    Public Property Description() As String
        Get
            Return _DesStr
        End Get
        Set(ByVal value As String)
            _DesStr = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the box from the six running bounds kept by UpdateExtents, with X as easting, Y as
    ''' northing and Z as elevation. Before any point is imported, the minima still hold
    ''' Double.MaxValue and the maxima Double.MinValue, so the box only describes real data after at
    ''' least one point has been added.
    ''' </summary>
    Public ReadOnly Property Extents() As Extents3d
        Get
            Dim MinPnt As New Point3d(_MinEas, _MinNor, _MinElv)
            Dim MaxPnt As New Point3d(_MaxEas, _MaxNor, _MaxElv)
            Return New Extents3d(MinPnt, MaxPnt)
        End Get
    End Property
    ' Base
    Private _PntLst As New List(Of SurveyPoint)
    ''' <summary>
    ''' Exposes the live list that Import appends to. Assigning a new list does not recompute the
    ''' extents, which only track points passed through Import.
    ''' </summary>
    Public Property SurveyPoints() As List(Of SurveyPoint)
        Get
            Return _PntLst
        End Get
        Set(ByVal value As List(Of SurveyPoint))
            _PntLst = value
        End Set
    End Property

    Private _ValFil As Boolean = False
    ''' <summary>
    ''' True after Import has finished any recognised extension, even when that format yielded no
    ''' points (for example a failed signature check or missing columns). It stays False for an
    ''' unknown extension or when a parser throws.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _ValFil
        End Get
    End Property

#End Region

#Region "Misc Properties"
    ''' <summary>
    ''' Seeds the minima with the largest double and the maxima with the smallest, so the first
    ''' UpdateExtents call replaces all six with that point's coordinates.
    ''' </summary>
    Public Sub New()
        _MinEas = Double.MaxValue
        _MinNor = Double.MaxValue
        _MinElv = Double.MaxValue
        _MaxEas = Double.MinValue
        _MaxNor = Double.MinValue
        _MaxElv = Double.MinValue
    End Sub
    ' Main
    Private _PrjCod As String = ""
    ''' <summary>
    ''' Stored for callers; Import and Export do not use it.
    ''' </summary>
    Public Property ProjectCode() As String
        Get
            Return _PrjCod
        End Get
        Set(ByVal value As String)
            _PrjCod = value
        End Set
    End Property

    ''' <summary>
    ''' The six bounds are the running limits of every imported point and are changed only by
    ''' UpdateExtents.
    ''' </summary>
    Private _HorUni As Integer = 0
    Private _MinEas As Double
    Private _MinNor As Double
    Private _MinElv As Double
    Private _MaxEas As Double
    Private _MaxNor As Double
    Private _MaxElv As Double

#End Region

#Region "Import Functions"
    ''' <summary>
    ''' Appends the points of one file to the list, choosing the parser from the extension without
    ''' regard to case; an unrecognised extension does nothing. Exceptions from I/O or malformed
    ''' data reach the caller, and points added before the failure stay in the list.
    ''' </summary>
    Sub Import(ByVal FilNam As String)

        ' No Error Handling here

        ' Parse File

        Select Case Path.GetExtension(FilNam).ToUpper

            Case ".ASC", ".TXT"

                ' The field order comes from a registry setting, default P,N,E,Z,D, and is
                ' uppercased so the lookups by letter match. It must name P, N, E and Z: IndexOf
                ' returns -1 for a missing letter, and the field lookup then throws.
                Dim FldTxt As String = SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "TxtFmt", "P,N,E,Z,D").ToUpper
                ' SplitChar chooses the separator from the order text itself.
                Dim FldLst As New List(Of String)(FldTxt.Split(SupExtStrings.SplitChar(FldTxt)))

                Dim InpLin As String
                Dim InpFld As List(Of String)
                Using SR As New StreamReader(FilNam, Encoding.Default)
                    Do While SR.Peek >= 0
                        InpLin = SR.ReadLine.Trim
                        InpFld = New List(Of String)(InpLin.Split(","))
                        If SupExtStrings.IsValid(InpFld(FldLst.IndexOf("N")).Trim) AndAlso SupExtStrings.IsValid(InpFld(FldLst.IndexOf("E")).Trim) Then
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = InpFld(FldLst.IndexOf("P")).Trim
                            TmpPnt.Northing = SupExtStrings.ToDouble(InpFld(FldLst.IndexOf("N")).Trim)
                            TmpPnt.Easting = SupExtStrings.ToDouble(InpFld(FldLst.IndexOf("E")).Trim)
                            TmpPnt.Elevation = SupExtStrings.ToDouble(InpFld(FldLst.IndexOf("Z")).Trim)
                            ' A description is read only when the order lists exactly five fields,
                            ' so an order of four leaves RawDescription at its default.
                            If FldLst.Count = 5 Then TmpPnt.RawDescription = InpFld(FldLst.IndexOf("D")).Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        End If
                    Loop
                    SR.Close()
                End Using

                _ValFil = True

            Case ".AUF"

                Dim InpLin As String
                Dim InpFld As List(Of String)
                Using SR As New StreamReader(FilNam, Encoding.Default)
                    Do While SR.Peek >= 0
                        ' Tabs become commas, so tab-separated and comma-separated lines parse the
                        ' same way. The layout is fixed as point, northing, easting, elevation and
                        ' an optional description.
                        InpLin = SR.ReadLine.Trim.Replace(vbTab, ",")
                        If SupExtStrings.IsValid(InpLin) Then
                            InpFld = New List(Of String)(InpLin.Split(","))
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = InpFld(0).Trim
                            TmpPnt.Northing = SupExtStrings.ToDouble(InpFld(1).Trim)
                            TmpPnt.Easting = SupExtStrings.ToDouble(InpFld(2).Trim)
                            TmpPnt.Elevation = SupExtStrings.ToDouble(InpFld(3).Trim)
                            ' Only exactly five fields give a description; a line with six or more
                            ' fields also gets none.
                            If InpFld.Count = 5 Then
                                TmpPnt.RawDescription = InpFld(4).Trim
                            Else
                                TmpPnt.RawDescription = ""
                            End If
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        End If
                    Loop
                    SR.Close()
                End Using

                _ValFil = True

            Case ".CAL"

                ' The whole file is buffered first, and a DO:END line is appended as a sentinel.
                ' Its END data triggers the flush of the last point in the loop below.
                Dim FilAra As New List(Of String)
                Dim InpLin As String
                Using SR As New StreamReader(FilNam, Encoding.Default)
                    Do While SR.Peek >= 0
                        InpLin = SR.ReadLine.Trim
                        FilAra.Add(InpLin)
                    Loop
                    SR.Close()
                End Using
                FilAra.Add("DO:END")

                Dim NamStr As String = ""
                Dim NorStr As String = ""
                Dim EasStr As String = ""
                Dim ElvStr As String = ""
                Dim DesStr As String = ""

                Dim ExtAct As String = ""
                Dim ExtFE As String = ""
                Dim ExtFG As String = ""
                Dim ExtGM As String = ""

                ' VrtDon holds the record types seen since the last flush, and a type that appears
                ' a second time means a new point has begun. TheBla lists the record types that
                ' are ignored entirely.
                Dim VrtDon As New List(Of String)
                Dim TheBla As New List(Of String) From {"DT", "ID", "PR", "VR"}

                ' Example: for PN:1, YY:10, XX:20, PN:2, the type PN is already in VrtDon when
                ' PN:2 arrives. Point 1 is emitted with northing 10 and easting 20, VrtDon is
                ' cleared, and PN:2 then starts the next point.
                For AudPnt As Integer = 0 To FilAra.Count - 1
                    Dim CurLin As String = FilAra(AudPnt)
                    ' The exact line AC:PR is skipped before splitting; any other AC record is
                    ' kept as an extended value.
                    If Not (CurLin.Equals("AC:PR")) Then
                        Dim InpPrt As New List(Of String)(CurLin.Split(":"))
                        Dim RecTyp As String = InpPrt(0)
                        ' Only the text between the first and second colon is used as data.
                        Dim RecDat As String = InpPrt(1)
                        If Not (TheBla.Contains(RecTyp.ToUpper)) Then
                            If VrtDon.Contains(RecTyp) OrElse RecDat = "END" Then
                                ' A group without valid northing and easting is not emitted,
                                ' although VrtDon is still cleared.
                                If SupExtStrings.IsValid(NorStr) AndAlso SupExtStrings.IsValid(EasStr) Then
                                    Dim TmpPnt As New SurveyPoint
                                    TmpPnt.Point = NamStr.Trim : NamStr = ""
                                    TmpPnt.Northing = SupExtStrings.ToDouble(NorStr) : NorStr = ""
                                    TmpPnt.Easting = SupExtStrings.ToDouble(EasStr) : EasStr = ""
                                    TmpPnt.Elevation = SupExtStrings.ToDouble(ElvStr) : ElvStr = ""
                                    TmpPnt.RawDescription = DesStr.Trim : DesStr = ""

                                    ' Each emitted point carries all four extended keys AC, FE, FG
                                    ' and GM, each empty when the group had no such record. The
                                    ' holders are reset so their values do not carry into the next
                                    ' point.
                                    Dim ExtLst As New Dictionary(Of String, String)
                                    ExtLst.Add("AC", ExtAct) : ExtAct = ""
                                    ExtLst.Add("FE", ExtFE) : ExtFE = ""
                                    ExtLst.Add("FG", ExtFG) : ExtFG = ""
                                    ExtLst.Add("GM", ExtGM) : ExtGM = ""

                                    TmpPnt.Extended = ExtLst

                                    UpdateExtents(TmpPnt.Location)
                                    _PntLst.Add(TmpPnt)
                                End If

                                VrtDon.Clear()
                            End If
                            ' Assignment happens after the flush, so the record that triggered it
                            ' belongs to the new point. The C spelling and the doubled-letter
                            ' spelling map to the same coordinate.
                            Select Case RecTyp
                                Case "AC" : ExtAct = RecDat.Trim
                                Case "FE" : ExtFE = RecDat.Trim
                                Case "FG" : ExtFG = RecDat.Trim
                                Case "GM" : ExtGM = RecDat.Trim
                                Case "PN" : NamStr = RecDat.Trim
                                Case "YC", "YY" : NorStr = RecDat.Trim
                                Case "XC", "XX" : EasStr = RecDat.Trim
                                Case "ZC", "ZZ" : ElvStr = RecDat.Trim
                                Case "DE" : DesStr = RecDat.Trim
                            End Select
                            ' Types in TheBla never reach this line, so they never trigger a
                            ' flush.
                            VrtDon.Add(RecTyp)
                        End If
                    End If
                Next

                _ValFil = True

            Case ".CGO"

                ' FreeFile hands out an unused file number for the file functions below, and
                ' FileClose releases it.
                Dim InpFil As Integer = FreeFile()
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                ' Only a file that starts with the 12-character signature is read; any other file
                ' adds nothing.
                If InputString(InpFil, 12) = "CTCOGO 1.00D" Then
                    ' These header fields are read and discarded. The reads only move the
                    ' position, and Seek then jumps to the first record at 1-based position 411.
                    Seek(InpFil, 28) : InputString(InpFil, 10)
                    Seek(InpFil, 83) : InputString(InpFil, 5) : InputString(InpFil, 10)
                    Seek(InpFil, 411)
                    Dim TmpPnt As SurveyPoint
                    Dim PntNum As Integer
                    Dim PntEas, PntNor As Double
                    Dim PntElvFlt As Single
                    Dim PntDes As String
                    ' Each record is 4 + 8 + 8 + 4 + 16 + 1 = 41 bytes: number, northing, easting,
                    ' single-precision elevation, a 16-character description and one skipped byte.
                    ' Do...Loop While reads at least one record before it compares the position
                    ' with the length.
                    Do
                        FileGet(InpFil, PntNum)
                        FileGet(InpFil, PntNor)
                        FileGet(InpFil, PntEas)
                        FileGet(InpFil, PntElvFlt)
                        PntDes = InputString(InpFil, 16) : InputString(InpFil, 1)
                        ' Records whose northing or easting is at or below the large negative
                        ' threshold are treated as empty slots and skipped.
                        If PntNor > -9999999999999.0 And PntEas > -9999999999999.0 Then
                            TmpPnt = New SurveyPoint
                            TmpPnt.Point = Format(PntNum, "0")
                            TmpPnt.Northing = PntNor
                            TmpPnt.Easting = PntEas
                            TmpPnt.Elevation = PntElvFlt
                            TmpPnt.RawDescription = PntDes.Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        End If
                    Loop While Seek(InpFil) < LOF(InpFil)
                End If
                FileClose(InpFil)

                _ValFil = True

            Case ".CGX"

                ' The copy overwrites any tempfile.mdb left in the temp folder, since the copy is
                ' deleted only after the table has been read without error. The same applies to
                ' .MDB and .ZAK.
                Dim TmpFil As String = Path.GetTempPath() & "tempfile.mdb"
                File.Copy(FilNam, TmpFil, True)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
                ' The copy is opened, not the source path. The table COORDS must have Name, North,
                ' East, Elev and Desc columns, and each value converts implicitly to the property
                ' type.
                Dim PntTab As DataTable = AppSupport.DbGetDataTable(TmpFil, "COORDS")
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)
                If PntTab.Rows.Count > 0 Then
                    For CurIdx As Integer = 0 To PntTab.Rows.Count - 1
                        Dim NewDon As New SurveyPoint
                        NewDon.Point = PntTab.Rows(CurIdx)("Name")
                        NewDon.Northing = PntTab.Rows(CurIdx)("North")
                        NewDon.Easting = PntTab.Rows(CurIdx)("East")
                        NewDon.Elevation = PntTab.Rows(CurIdx)("Elev")
                        NewDon.RawDescription = PntTab.Rows(CurIdx)("Desc")
                        UpdateExtents(NewDon.Location)
                        _PntLst.Add(NewDon)
                    Next
                End If
                File.Delete(TmpFil)

                _ValFil = True

            Case ".CR5"

                Dim TriHed As New TripodDataHeader
                Dim TriRcd As New TripodDataRecord

                Dim InpFil As Integer = FreeFile()
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                ' FileGet reads exactly 38 bytes because the fixed-length attributes set each
                ' string's width. Only the resulting position is used, not the header values.
                FileGet(InpFil, TriHed)

                ' The record count comes from the length: 38 header bytes followed by 45-byte
                ' records. Example: a 173-byte file gives (173 - 38) / 45 = 3, so MaxRcd is 2 and
                ' indexes 0 to 2 read three records. Int drops a trailing partial record.
                Dim MaxRcd As Integer = CInt(Int((LOF(InpFil) - 38) / 45)) - 1
                For RcdIdx As Integer = 0 To MaxRcd
                    FileGet(InpFil, TriRcd)
                    If TriRcd.Pnt <> -1 Then
                        Dim TmpPnt As New SurveyPoint
                        TmpPnt.Point = Format(TriRcd.Pnt, "0")
                        TmpPnt.Northing = TriRcd.Nor
                        TmpPnt.Easting = TriRcd.Eas
                        TmpPnt.Elevation = TriRcd.Elv
                        ' StripTerminator removes the null padding that Export writes.
                        TmpPnt.RawDescription = SupExtStrings.StripTerminator(TriRcd.Des).Trim
                        UpdateExtents(TmpPnt.Location)
                        _PntLst.Add(TmpPnt)
                    End If
                Next

                FileClose(InpFil)

                _ValFil = True

            Case ".CRD"    ' SurvCADD Data File

                ' ReadExt is cleared only in the layout identified by a leading a. The other two
                ' layouts then also look for a .vtt attribute file.
                Dim ReadExt As Boolean = True

                Dim InpFil As Integer = FreeFile()

                Dim RecCun As Integer
                Dim RcdNum, RcdSiz As Int16
                Dim EofLoc, RemByt As Integer
                Dim FilLoc As Int16
                Dim Cnt1, Cnt2 As Integer

                Dim SurHed As New SurvCADDAlphaHeader
                Dim SurRcd As New SurvCADDAlphaRecord

                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                EofLoc = LOF(InpFil)

                ' A file no longer than the 104-byte header is not parsed at all.
                If EofLoc > Len(SurHed) Then
                    Seek(InpFil, 1) : FileGet(InpFil, SurHed)
                    RemByt = EofLoc - Len(SurHed)
                    Dim FilFmt As String = SupExtStrings.StripTerminator(SurHed.FilFmt)
                    ' Example of the newer layout: a 236-byte file leaves RemByt at 132, which
                    ' divides by 66, so RecCun is 2. The format text must also match, so a numeric
                    ' file whose length happens to fit still falls through to the other layouts.
                    If RemByt Mod 66 = 0 And Left(FilFmt, 14) = "New CRD Format" Then
                        RecCun = RemByt / 66
                        For Cnt1 = 0 To RecCun - 1 'Alpha STAR Version
                            FileGet(InpFil, SurRcd)
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = SupExtStrings.StripTerminator(SurRcd.Id)
                            TmpPnt.Northing = SurRcd.Nor
                            TmpPnt.Easting = SurRcd.Eas
                            TmpPnt.Elevation = SurRcd.Elv
                            TmpPnt.RawDescription = SupExtStrings.StripTerminator(SurRcd.Des).Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        Next
                    Else
                        ' The first four bytes are read as a little-endian Integer. It equals the
                        ' code of a only when the first byte is a and the next three are zero.
                        Dim InpLin As Integer : Seek(InpFil, 1) : FileGet(InpFil, InpLin)
                        If InpLin <> Asc("a") Then

                            Dim SurNum As New SurvCADDNumRecord
                            ' The first 56-byte record is read and discarded, which is why one is
                            ' subtracted from the count. Example: a 224-byte file gives 224 / 56 -
                            ' 1 = 3 records, named 1, 2 and 3 by position.
                            Seek(InpFil, 1) : FileGet(InpFil, SurNum)
                            RecCun = EofLoc / Len(SurNum) - 1

                            For Cnt1 = 0 To RecCun - 1 'STAR Version
                                FileGet(InpFil, SurNum)
                                ' All-zero coordinates mark an empty slot. Its number is still
                                ' used up, so later points keep their position-based names.
                                If Not (SurNum.Nor = 0 And SurNum.Eas = 0 And SurNum.Elv = 0) Then
                                    Dim TmpPnt As New SurveyPoint
                                    TmpPnt.Point = Format(Cnt1 + 1, "0")
                                    TmpPnt.Northing = SurNum.Nor
                                    TmpPnt.Easting = SurNum.Eas
                                    TmpPnt.Elevation = SurNum.Elv
                                    TmpPnt.RawDescription = SupExtStrings.StripTerminator(SurNum.Des).Trim
                                    UpdateExtents(TmpPnt.Location)
                                    _PntLst.Add(TmpPnt)
                                End If
                            Next

                        Else

                            ReadExt = False
                            Dim HedLen, DatEnd, DatRem As Integer
                            ' The header integers are read in sequence. RcdSiz and DatEnd are used
                            ' below, while the reads into Cnt2 only move past fields.
                            Seek(InpFil, 1) : FileGet(InpFil, HedLen)
                            FileGet(InpFil, RcdSiz) : FileGet(InpFil, RcdNum) : FileGet(InpFil, Cnt2)
                            FileGet(InpFil, Cnt2) : FileGet(InpFil, Cnt2) : FileGet(InpFil, Cnt2) : FileGet(InpFil, Cnt2)
                            FileGet(InpFil, DatEnd) : FileGet(InpFil, DatRem) : FileGet(InpFil, Cnt2)

                            Dim ChkSng As String = ""
                            ' Scans for the two-character marker XX one byte at a time: each pass
                            ' reads two characters, then seeks back so the next pass starts one
                            ' byte further on.
                            Do Until ChkSng = "XX"
                                FilLoc = Seek(InpFil)
                                ChkSng = InputString(InpFil, 2)
                                FilLoc += 1
                                Seek(InpFil, FilLoc)
                            Loop

                            ' From the marker, the position moves to the end of that record, and
                            ' the code counts the whole records left before DatEnd. The / division
                            ' gives a Double that is rounded when stored in RecCun. BegLoc then
                            ' steps back RecCun records from DatEnd, so reading starts at the
                            ' first of them.
                            FilLoc += ((RcdSiz - 2) - 1)
                            RecCun = (DatEnd - FilLoc) / RcdSiz
                            Dim BegLoc As Int16 = DatEnd - (RecCun * RcdSiz) + 2
                            Seek(InpFil, BegLoc)

                            Dim PntRed As Integer = 0
                            Dim EofFnd As Boolean = False
                            Dim PntNum As String
                            Dim PntEas, PntNor, PntElv As Double
                            Dim PntDes As String
                            ' Stops at the seven-character sentinel name or after RecCun records,
                            ' whichever comes first.
                            Do While EofFnd = False

                                PntNum = InputString(InpFil, 7).Trim

                                If PntNum = "ÿÿÿÿÿÿÿ" Then
                                    EofFnd = True
                                Else
                                    FileGet(InpFil, PntNor)
                                    FileGet(InpFil, PntEas)
                                    ' Elevations below -9999 are stored as 0.
                                    FileGet(InpFil, PntElv) : PntElv = IIf(PntElv < -9999, 0, PntElv)
                                    ' Each record is a 7-character name plus three doubles (31
                                    ' bytes), and the description fills the remaining RcdSiz - 31
                                    ' characters.
                                    PntDes = InputString(InpFil, RcdSiz - 31).Trim
                                    PntRed += 1
                                    Dim TmpPnt As New SurveyPoint
                                    TmpPnt.Point = PntNum
                                    TmpPnt.Northing = PntNor
                                    TmpPnt.Easting = PntEas
                                    TmpPnt.Elevation = PntElv
                                    TmpPnt.RawDescription = PntDes.Trim
                                    UpdateExtents(TmpPnt.Location)
                                    _PntLst.Add(TmpPnt)
                                    If PntRed = RecCun Then EofFnd = True
                                End If

                            Loop

                        End If

                    End If

                End If

                FileClose(InpFil)

                ' An optional .vtt file beside the .CRD, with the same base name, attaches
                ' attribute values by name to points that have already been imported.
                If ReadExt = True Then
                    Dim VttFilNam As String = Path.ChangeExtension(FilNam, ".vtt")
                    If File.Exists(VttFilNam) Then
                        Using SR As New StreamReader(VttFilNam, Encoding.Default)

                            Dim ExtTyp As String = ""
                            Dim ExtNam As String = ""
                            Dim ExtLst As New Dictionary(Of String, String)

                            Do While SR.Peek >= 0
                                Dim InpLin As String = SR.ReadLine
                                ' A PT_ID: line opens a new block, and the attributes gathered for
                                ' the previous block are attached first.
                                If InpLin.StartsWith("PT_ID:") Then
                                    InpLin = SupExtStrings.StripDouble(InpLin)
                                    If ExtNam.Length > 0 Then
                                        ' Blocks whose name starts with RANGEPTS are discarded
                                        ' rather than matched to a point.
                                        If ExtNam.StartsWith("RANGEPTS") Then
                                            ExtLst.Clear()
                                        Else
                                            Dim PntIdx As Integer = PointList.IndexOf(_PntLst, ExtNam)
                                            ' A copy is stored because ExtLst is cleared and
                                            ' reused for the next block. A block that names no
                                            ' imported point is dropped, and when names repeat,
                                            ' PointList.IndexOf decides which point receives the
                                            ' values.
                                            If PntIdx > -1 Then _PntLst(PntIdx).Extended = New Dictionary(Of String, String)(ExtLst)
                                            ExtLst.Clear()
                                        End If
                                    End If
                                    ' Substring(6) drops the six characters of the PT_ID: prefix.
                                    ' The type is the last colon-separated part, uppercased, with
                                    ' .GIS removed.
                                    ExtNam = SupExtStrings.SplitFirst(InpLin, "").Substring(6)
                                    ExtTyp = SupExtStrings.SplitLast(SupExtStrings.SplitLast(InpLin, ""), ":").ToUpper.Replace(".GIS", "")

                                Else
                                    ' Each attribute line is split at its first comma into name
                                    ' and value, so a value may itself contain commas.
                                    Dim ComPos As Integer = InpLin.IndexOf(",")
                                    Dim ComNam As String = InpLin.Substring(0, ComPos)
                                    Dim ComVal As String = InpLin.Substring(ComPos + 1)
                                    ' A name that starts with the block type and an underscore
                                    ' loses that prefix. Example: type TREE with the line
                                    ' TREE_HEIGHT,12 gives the key VTT-TREE|HEIGHT with the value
                                    ' 12.
                                    If ComNam.ToUpper.StartsWith(ExtTyp.ToUpper & "_") Then
                                        ComNam = ComNam.Substring(ExtTyp.Length + 1)
                                    End If
                                    Dim CurNam As String = "VTT-" & ExtTyp & "|" & ComNam
                                    ' A name repeated within one block makes Add throw.
                                    ExtLst.Add(CurNam, ComVal)

                                End If
                            Loop

                            ' The last block has no PT_ID: line after it, so it is attached after
                            ' the loop.
                            If ExtNam.Length > 0 Then
                                Dim PntIdx As Integer = PointList.IndexOf(_PntLst, ExtNam)
                                If PntIdx > -1 Then _PntLst(PntIdx).Extended = New Dictionary(Of String, String)(ExtLst)
                                ExtLst.Clear()
                            End If

                            SR.Close()
                        End Using
                    End If
                End If

                _ValFil = True

            Case ".CSV"

                Dim InpTab As New DataTable
                ' LoadCSV fills the table, and FindColumn returns -1 for a column it cannot find.
                SupExtDataTable.LoadCSV(InpTab, FilNam)
                Dim PntPos As Integer = SupExtDataTable.FindColumn(InpTab, "P")
                Dim NorPos As Integer = SupExtDataTable.FindColumn(InpTab, "NOR")
                Dim EasPos As Integer = SupExtDataTable.FindColumn(InpTab, "EAS")
                Dim ElvPos As Integer = SupExtDataTable.FindColumn(InpTab, "ELE")
                Dim DesPos As Integer = SupExtDataTable.FindColumn(InpTab, "DES")

                ' The point, northing and easting columns are required; without them no row is
                ' read, but IsValid still turns True. Elevation and description are optional.
                If PntPos > -1 AndAlso NorPos > -1 AndAlso EasPos > -1 Then

                    For Each InpRcd As DataRow In InpTab.Rows

                        Dim TmpPnt As New SurveyPoint
                        Dim TmpLst As New Dictionary(Of String, String)

                        ' Each column goes to one place: a base property when its index matches,
                        ' otherwise the extended dictionary keyed by column name, with the value
                        ' left untrimmed.
                        For ClmIdx As Integer = 0 To InpTab.Columns.Count - 1
                            If ClmIdx = PntPos Then
                                TmpPnt.Point = InpRcd(ClmIdx).ToString.Trim
                            ElseIf ClmIdx = NorPos Then
                                TmpPnt.Northing = SupExtStrings.ToDouble(InpRcd(ClmIdx).ToString.Trim)
                            ElseIf ClmIdx = EasPos Then
                                TmpPnt.Easting = SupExtStrings.ToDouble(InpRcd(ClmIdx).ToString.Trim)
                            ElseIf ClmIdx = ElvPos Then
                                TmpPnt.Elevation = SupExtStrings.ToDouble(InpRcd(ClmIdx).ToString.Trim)
                            ElseIf ClmIdx = DesPos Then
                                TmpPnt.RawDescription = InpRcd(ClmIdx).ToString.Trim
                            Else
                                TmpLst.Add(InpTab.Columns(ClmIdx).ColumnName, InpRcd(ClmIdx).ToString)
                            End If
                        Next ClmIdx

                        ' Extended is set only when extra columns exist, so a file with only the
                        ' base columns leaves it at its default.
                        If TmpLst.Count > 0 Then TmpPnt.Extended = TmpLst
                        UpdateExtents(TmpPnt.Location)
                        _PntLst.Add(TmpPnt)

                    Next InpRcd

                End If

                _ValFil = True

            Case ".DAT"

                Using SR As New StreamReader(FilNam, Encoding.Default)
                    Do While SR.Peek >= 0
                        Dim InpLin As String = SR.ReadLine.Trim
                        If SupExtStrings.IsValid(InpLin) Then
                            ' The order is fixed as point, easting, northing, elevation,
                            ' description, with easting before northing just as Export writes it.
                            ' Every nonblank line needs all five fields.
                            Dim InpFld As New List(Of String)(InpLin.Split(","))
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = InpFld(0).Trim
                            TmpPnt.Easting = SupExtStrings.ToDouble(InpFld(1).Trim)
                            TmpPnt.Northing = SupExtStrings.ToDouble(InpFld(2).Trim)
                            TmpPnt.Elevation = SupExtStrings.ToDouble(InpFld(3).Trim)
                            TmpPnt.RawDescription = InpFld(4).Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        End If
                    Loop
                    SR.Close()
                End Using

                _ValFil = True

            Case ".GSI"

                Dim MyPnt As String = ""
                Dim InpLst As New List(Of String)
                Dim InpRcd As List(Of String) = New List(Of String)(File.ReadAllLines(FilNam))
                ' Words are 24 characters wide when the first line starts with *, otherwise 16.
                ' Asterisks are then removed from every line.
                Dim FldPos As Integer = IIf(InpRcd(0).StartsWith("*"), 24, 16)
                For Each InpLin As String In InpRcd
                    InpLin = InpLin.Replace("*", "")
                    ' A line starting with 11 opens a new point, so lines are joined until the
                    ' next 11. The text gathered so far is saved first.
                    If InpLin.StartsWith("11") Then
                        If SupExtStrings.IsValid(MyPnt) Then InpLst.Add(MyPnt)
                        MyPnt = ""
                    End If
                    MyPnt &= InpLin
                Next
                If SupExtStrings.IsValid(MyPnt) Then InpLst.Add(MyPnt)

                For Each InpLin As String In InpLst
                    Dim TmpPnt As New SurveyPoint
                    ' NaN marks northing and easting as not yet seen, so points lacking either are
                    ' dropped below.
                    TmpPnt.Northing = Double.NaN
                    TmpPnt.Easting = Double.NaN
                    Dim ClmLst As List(Of String) = SupExtStrings.SplitLength(InpLin, FldPos, True)
                    For Each StrFld As String In ClmLst
                        StrFld = StrFld.Trim
                        If SupExtStrings.IsValid(StrFld) Then
                            ' The first two characters give the word type. The data is the text
                            ' after the first eight characters, with leading zeros removed.
                            Dim ClmTyp As String = StrFld.Substring(0, 2)
                            Dim ClmDat As String = StrFld.Substring(8).TrimStart("0"c)
                            Select Case ClmTyp
                                Case "11" : TmpPnt.Point = ClmDat
                                ' Codes 41 to 49 and 71 to 79 are appended to the description,
                                ' separated by single spaces.
                                Case "41" To "49", "71" To "79" : TmpPnt.RawDescription &= IIf(TmpPnt.RawDescription.Length > 0, " ", "") : TmpPnt.RawDescription &= ClmDat.Trim
                                ' Plan coordinates carry an implied decimal point with three
                                ' decimals. Example: data 00012345678 trims to 12345678 and
                                ' becomes 12345.678.
                                Case "81", "84" : Dim iPrt As String = ClmDat.Substring(0, ClmDat.Length - 3) : Dim dPrt As String = ClmDat.Substring(ClmDat.Length - 3) : TmpPnt.Easting = CDbl(iPrt & "." & dPrt)
                                Case "82", "85" : Dim iPrt As String = ClmDat.Substring(0, ClmDat.Length - 3) : Dim dPrt As String = ClmDat.Substring(ClmDat.Length - 3) : TmpPnt.Northing = CDbl(iPrt & "." & dPrt)
                                ' Elevation carries two implied decimals, so 12345 becomes 123.45.
                                Case "83", "86" : Dim iPrt As String = ClmDat.Substring(0, ClmDat.Length - 2) : Dim dPrt As String = ClmDat.Substring(ClmDat.Length - 2) : TmpPnt.Elevation = CDbl(iPrt & "." & dPrt)
                            End Select
                        End If
                    Next StrFld
                    ' A point needs a name and both plan coordinates. Its trimmed description is
                    ' also copied to FullDescription.
                    If SupExtStrings.IsValid(TmpPnt.Point) Then
                        TmpPnt.RawDescription = TmpPnt.RawDescription.Trim
                        TmpPnt.FullDescription = TmpPnt.RawDescription
                        If Not Double.IsNaN(TmpPnt.Northing) AndAlso Not Double.IsNaN(TmpPnt.Easting) Then
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt) ' Only Point, North & East Required
                        End If
                    End If
                Next

                _ValFil = True

            Case ".JXL"

                Dim JxlXML As New XmlDocument
                ' Clearing the resolver stops the load from fetching external entities or DTDs.
                JxlXML.XmlResolver = Nothing
                JxlXML.Load(FilNam)
                If Not (JxlXML Is Nothing) Then
                    ' Every PointRecord element anywhere in the document becomes one point.
                    ' Records without grid values are still added, with their coordinates at the
                    ' defaults.
                    Dim PntLst As XmlNodeList = JxlXML.GetElementsByTagName("PointRecord")
                    For Each TmpNod As XmlNode In PntLst
                        Dim CurPnt As New SurveyPoint
                        For Each ChdNod As XmlNode In TmpNod
                            Select Case ChdNod.LocalName
                                Case "Name"
                                    CurPnt.Point = ChdNod.InnerText
                                ' When a record has both Grid and ComputedGrid, the later child in
                                ' document order wins. Val reads a leading number and returns 0
                                ' for text that has none.
                                Case "Grid", "ComputedGrid"
                                    CurPnt.Northing = Val(ChdNod.SelectSingleNode("North").InnerText)
                                    CurPnt.Easting = Val(ChdNod.SelectSingleNode("East").InnerText)
                                    CurPnt.Elevation = Val(ChdNod.SelectSingleNode("Elevation").InnerText)
                                Case "Code"
                                    CurPnt.RawDescription = ChdNod.InnerText
                            End Select
                        Next
                        UpdateExtents(CurPnt.Location)
                        _PntLst.Add(CurPnt)
                    Next
                End If

                _ValFil = True

            Case ".LUP"

                Using SR As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    ' Only version 3.0 is parsed; other versions add nothing.
                    Dim RcdBeg As String : RcdBeg = New String(SR.ReadChars(10))
                    Dim RcdVer As String : RcdVer = New String(SR.ReadChars(6))
                    If RcdVer.Trim = "3.0" Then
                        Dim RcdCnt, RcdIdx As Short : RcdCnt = SR.ReadInt16()
                        Dim RcdDes As String : RcdDes = New String(SR.ReadChars(40))
                        SR.ReadBytes(46)
                        ' A stored count n becomes n - 1, so the loop from 0 runs n times, and a
                        ' count of 0 gives -1 and skips the loop. The same pattern sizes the table
                        ' of 18-byte entries below.
                        Dim DesCnt As Short : DesCnt = SR.ReadInt16() - 1
                        Dim RcdJnk As Short, RcdAri As Integer
                        For RcdIdx = 0 To DesCnt
                            SR.ReadBytes(20)
                        Next
                        RcdJnk = SR.ReadInt16()
                        Dim LyrCnt As Integer : LyrCnt = SR.ReadInt16() - 1
                        For RcdAri = 0 To LyrCnt
                            SR.ReadBytes(18)
                        Next
                        ' Each record is read in full so the reader stays aligned, although only
                        ' the number, coordinates and trailing description are kept. The
                        ' description's length is given by StrPnt just before it.
                        For RcdIdx = 1 To RcdCnt
                            Dim PntSta As String : PntSta = New String(SR.ReadChars(8))
                            Dim IocHei As Short : IocHei = SR.ReadInt16()
                            Dim PntNum As String : PntNum = New String(SR.ReadChars(8))
                            Dim PntNor As Double : PntNor = SR.ReadDouble()
                            Dim PntEas As Double : PntEas = SR.ReadDouble()
                            Dim PntElv As Single : PntElv = SR.ReadSingle()
                            Dim PntLyr As Short : PntLyr = SR.ReadInt16()
                            Dim RcdCom As Short : RcdCom = SR.ReadInt16()
                            Dim RcdClr As Short : RcdClr = SR.ReadInt16()
                            Dim PntTyp As Short : PntTyp = SR.ReadInt16()
                            Dim PntLtp As Short : PntLtp = SR.ReadInt16()
                            Dim HedTgt As String : HedTgt = New String(SR.ReadChars(8))
                            Dim PntIFG As String : PntIFG = New String(SR.ReadChars(1))
                            Dim PntRef As String : PntRef = New String(SR.ReadChars(7))
                            Dim PolRpt As String : PolRpt = New String(SR.ReadChars(7))
                            Dim AngHrz As Single : AngHrz = SR.ReadSingle()
                            Dim AngZen As Single : AngZen = SR.ReadSingle()
                            Dim SldDis As Single : SldDis = SR.ReadSingle()
                            Dim StrPnt As Short : StrPnt = SR.ReadInt16()
                            Dim PntStr As String : PntStr = New String(SR.ReadChars(StrPnt))
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = PntNum
                            TmpPnt.Northing = PntNor
                            TmpPnt.Easting = PntEas
                            TmpPnt.Elevation = PntElv
                            TmpPnt.RawDescription = PntStr.Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        Next
                    End If
                    SR.Close()
                End Using

                _ValFil = True

            Case ".MDB"

                Dim TmpFil As String = Path.GetTempPath() & "tempfile.mdb"
                File.Copy(FilNam, TmpFil, True)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
                Dim PntTab As DataTable = AppSupport.DbGetDataTable(TmpFil, "POINTS")
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)
                If PntTab.Rows.Count > 0 Then
                    For CurIdx As Integer = 0 To PntTab.Rows.Count - 1
                        Dim NewDon As New SurveyPoint
                        ' Reads table POINTS with the columns PNO, NTH, EST, ELV and DSC, where
                        ' only the description is checked for null.
                        NewDon.Point = PntTab.Rows(CurIdx)("PNO")
                        NewDon.Northing = PntTab.Rows(CurIdx)("NTH")
                        NewDon.Easting = PntTab.Rows(CurIdx)("EST")
                        NewDon.Elevation = PntTab.Rows(CurIdx)("ELV")
                        If Not (IsDBNull(PntTab.Rows(CurIdx)("DSC"))) Then NewDon.RawDescription = PntTab.Rows(CurIdx)("DSC")
                        UpdateExtents(NewDon.Location)
                        _PntLst.Add(NewDon)
                    Next
                End If
                File.Delete(TmpFil)

                _ValFil = True

            Case ".PRO"

                Dim InpStr As String
                Dim InpFld As List(Of String)
                Using SR As New StreamReader(FilNam, Encoding.Default)
                    Do While SR.Peek >= 0
                        InpStr = SR.ReadLine.Trim
                        ' Only lines beginning with STORE carry points, and the point name is
                        ' whatever follows those five characters in the first field.
                        If InpStr.ToUpper.StartsWith("STORE") Then
                            InpFld = New List(Of String)(InpStr.Split(","))
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = InpFld(0).Trim.Substring(5)
                            ' The northing and easting strings convert implicitly to Double.
                            TmpPnt.Northing = InpFld(1).Trim
                            TmpPnt.Easting = InpFld(2).Trim
                            ' The fourth field holds elevation and description separated by an
                            ' asterisk, as Export writes it.
                            TmpPnt.Elevation = SupExtStrings.SplitFirst(InpFld(3).Trim, "*")
                            TmpPnt.RawDescription = SupExtStrings.SplitLast(InpFld(3).Trim, "*")
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        End If
                    Loop
                    SR.Close()
                End Using

                _ValFil = True

            Case ".TDS"

                Dim InpStr As String
                Dim InpNam As String
                Dim InpDes As String

                Dim InpFil As Integer = FreeFile()
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                ' Only files starting with the 25-character signature are read.
                If InputString(InpFil, 25) = "TDS Construction Job File" Then
                    ' Each record is 35 + 50 + 3 × 8 + 43 = 152 bytes. The count is the number of
                    ' whole 152-byte blocks past offset 3300, plus one.
                    Dim MaxRcd As Integer = (LOF(InpFil) - 3300) \ 152 + 1
                    If MaxRcd > 0 Then
                        Seek(InpFil, 3300)
                        Dim TmpEas As Double
                        Dim TmpNor As Double
                        Dim TmpElv As Double
                        For RcdIdx As Integer = 0 To MaxRcd - 1

                            InpNam = InputString(InpFil, 35)
                            InpDes = InputString(InpFil, 50)
                            FileGet(InpFil, TmpNor)
                            FileGet(InpFil, TmpEas)
                            FileGet(InpFil, TmpElv)
                            InputString(InpFil, 43)

                            ' Null padding is removed from the name and description before
                            ' trimming.
                            InpStr = InpNam.Replace(vbNullChar, "")
                            Dim TmpStr As String = InpDes.Replace(vbNullChar, "")
                            Dim TmpPnt As New SurveyPoint
                            TmpPnt.Point = InpStr.Trim
                            TmpPnt.Northing = TmpNor
                            TmpPnt.Easting = TmpEas
                            TmpPnt.Elevation = TmpElv
                            TmpPnt.RawDescription = TmpStr.Trim
                            UpdateExtents(TmpPnt.Location)
                            _PntLst.Add(TmpPnt)
                        Next
                    End If
                End If
                FileClose(InpFil)

                _ValFil = True

            Case ".XLS"

                Dim PntFld As String = ""
                Dim EasFld As String = ""
                Dim NorFld As String = ""
                Dim ElvFld As String = ""
                Dim SeqNum As UInteger = 1

                ' Only the first table is read, and its field list decides which columns are used.
                Dim TblLst As List(Of String) = AppSupport.DbGetTableList(FilNam)
                Dim FldLst As List(Of String) = AppSupport.DbGetFieldList(FilNam, TblLst(0))
                ' Each test overwrites the one before, so the last matching field wins. The point
                ' field is a name starting with P, and the coordinate fields are names containing
                ' NOR, EAS or ELE.
                For Each FldNam As String In FldLst
                    If FldNam.ToUpper.StartsWith("P") Then PntFld = FldNam
                    If FldNam.ToUpper.Contains("NOR") Then NorFld = FldNam
                    If FldNam.ToUpper.Contains("EAS") Then EasFld = FldNam
                    If FldNam.ToUpper.Contains("ELE") Then ElvFld = FldNam
                Next

                ' Northing and easting fields are required. Without them a message is echoed and
                ' nothing is read, yet IsValid still becomes True.
                If NorFld.Length > 0 AndAlso EasFld.Length > 0 Then

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
                    Dim PntTab As DataTable = AppSupport.DbGetDataTable(FilNam, TblLst(0))
                    SupExtDataTable.PurgeEmptyRows(PntTab)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)
                    If PntTab.Rows.Count > 0 Then
                        For CurRow As Integer = 0 To PntTab.Rows.Count - 1
                            Dim RowDsc As String = ""
                            Dim NewDon As New SurveyPoint
                            For CurCol As Integer = 0 To PntTab.Columns.Count - 1
                                Dim RowVal As String = ""
                                If Not (IsDBNull(PntTab.Rows(CurRow)(CurCol))) Then RowVal = PntTab.Rows(CurRow)(CurCol)
                                Select Case PntTab.Columns(CurCol).ColumnName
                                    Case PntFld
                                        NewDon.Point = RowVal
                                    Case NorFld
                                        ' A non-numeric cell leaves the coordinate at its default
                                        ' instead of failing.
                                        If IsNumeric(RowVal) Then NewDon.Northing = RowVal
                                    Case EasFld
                                        If IsNumeric(RowVal) Then NewDon.Easting = RowVal
                                    Case ElvFld
                                        If IsNumeric(RowVal) Then NewDon.Elevation = RowVal
                                    Case Else
                                        ' Every unmatched column is appended to the description,
                                        ' separated by spaces.
                                        RowDsc &= IIf(RowDsc.Length > 0, " ", "") : RowDsc &= PntTab.Rows(CurRow)(CurCol)
                                End Select
                            Next
                            ' Rows without a point name are numbered 1, 2, 3 and so on, in row
                            ' order.
                            If NewDon.Point = "" Then
                                NewDon.Point = SeqNum.ToString
                                SeqNum += 1
                            End If
                            NewDon.RawDescription = RowDsc
                            UpdateExtents(NewDon.Location)
                            _PntLst.Add(NewDon)
                        Next
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Cannot Find North/East Columns !!!", True)
                End If

                _ValFil = True

            Case ".ZAK"

                Dim TmpFil As String = Path.GetTempPath() & "tempfile.mdb"
                File.Copy(FilNam, TmpFil, True)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
                ' Reads table Coordinates with the columns P, N, E, Z and D.
                Dim PntTab As DataTable = AppSupport.DbGetDataTable(TmpFil, "Coordinates")
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)
                If PntTab.Rows.Count > 0 Then
                    For CurIdx As Integer = 0 To PntTab.Rows.Count - 1
                        Dim NewDon As New SurveyPoint
                        NewDon.Point = PntTab.Rows(CurIdx)("P")
                        NewDon.Northing = PntTab.Rows(CurIdx)("N")
                        NewDon.Easting = PntTab.Rows(CurIdx)("E")
                        NewDon.Elevation = PntTab.Rows(CurIdx)("Z")
                        NewDon.RawDescription = PntTab.Rows(CurIdx)("D")
                        UpdateExtents(NewDon.Location)
                        _PntLst.Add(NewDon)
                    Next
                End If
                File.Delete(TmpFil)

                _ValFil = True

        End Select

    End Sub

#End Region

#Region "Export Functions"
    ''' <summary>
    ''' Writes the whole point list to FilNam in the layout chosen by the extension, replacing any
    ''' existing file. It returns False only for an unknown extension, and write failures throw.
    ''' </summary>
    Function Export(ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False
        ' One file number serves whichever binary or Print-based branch runs.
        Dim InpFil As Integer = FreeFile()
        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".AUF"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    For Each TmpPnt As SurveyPoint In _PntLst
                        SupExtStrings.CharList(TmpPnt.Point, True)
                        SupExtStrings.CharList(TmpPnt.RawDescription, True)
                        ' Commas are removed from descriptions because the fields are
                        ' comma-separated; Import reads this layout back by position.
                        SW.WriteLine(String.Format("{0},{1},{2},{3},{4}", TmpPnt.Point, TmpPnt.Northing, TmpPnt.Easting, TmpPnt.Elevation, TmpPnt.RawDescription.Replace(",", "")))
                    Next
                End Using
                RetVal = True

            Case ".CAL"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    ' The AC:PD header comes first. Each point is then written as five records, so
                    ' on import the repeated PN starts the next point.
                    SW.WriteLine("AC:PD")
                    For Each TmpPnt As SurveyPoint In _PntLst
                        SW.WriteLine("PN:" & TmpPnt.Point)
                        SW.WriteLine("XX:" & CStr(TmpPnt.Easting))
                        SW.WriteLine("YY:" & CStr(TmpPnt.Northing))
                        SW.WriteLine("ZZ:" & CStr(TmpPnt.Elevation))
                        SW.WriteLine("DE:" & TmpPnt.RawDescription)
                    Next
                    SW.Close()
                    RetVal = True
                End Using

            Case ".CR5"   ' Tripod Data File
                ' Fst and Lst get the lowest and highest numeric point names, and names that are
                ' not numeric are left out of the range.
                Dim MinPnt As Integer = Integer.MaxValue
                Dim MaxPnt As Integer = Integer.MinValue
                For Each TmpPnt As SurveyPoint In _PntLst
                    If IsNumeric(TmpPnt.Point) Then
                        Dim TmpNum As Integer = TmpPnt.Point
                        MinPnt = Math.Min(MinPnt, TmpNum)
                        MaxPnt = Math.Max(MaxPnt, TmpNum)
                    End If
                Next
                ' Fst becomes -1 when the names do not run consecutively from the first point.
                ' IsSequential reads the first element, so this branch needs at least one point.
                If Not (IsSequential(_PntLst)) Then MinPnt = -1

                Dim TriHed As New TripodDataHeader
                TriHed.Fil = Path.GetFileNameWithoutExtension(FilNam)
                TriHed.Fut = "Created by AlreMex Civil/Survey"
                TriHed.Fst = MinPnt
                TriHed.Lst = MaxPnt

                Dim TriRcd As New TripodDataRecord
                ' The old file is deleted first because binary mode writes over existing bytes
                ' without shortening the file.
                If System.IO.File.Exists(FilNam) Then File.Delete(FilNam)
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                FilePut(InpFil, TriHed)
                For Each CurPnt As SurveyPoint In _PntLst
                    TriRcd.Pnt = CInt(CurPnt.Point & StrDup(10, Chr(0)))
                    TriRcd.Nor = CurPnt.Northing
                    TriRcd.Eas = CurPnt.Easting
                    TriRcd.Elv = CurPnt.Elevation
                    ' The null padding fills the fixed field, and FilePut cuts it to 17
                    ' characters.
                    TriRcd.Des = CurPnt.RawDescription & StrDup(32, Chr(0))
                    FilePut(InpFil, TriRcd)
                Next
                FileClose(InpFil)

                RetVal = True

            Case ".CRD"   ' Alpha STAR Version of the CRD File

                Dim SurHed As New SurvCADDAlphaHeader
                Dim SurRcd As New SurvCADDAlphaRecord

                ' The header names the newer layout, so Import takes the 66-byte record branch
                ' when it reads this file back.
                SurHed.DatTim = Format(Now, "MM/DD/YYYY") & StrDup(32, Chr(0))
                SurHed.FilDes = "Created by AlreMex Civil/Survey" & StrDup(32, Chr(0))
                SurHed.FilFmt = "New CRD Format" & StrDup(32, Chr(0))
                SurHed.Id = 0.0#

                If System.IO.File.Exists(FilNam) Then File.Delete(FilNam)
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                FilePut(InpFil, SurHed)
                For Each CurPnt As SurveyPoint In _PntLst
                    ' Names longer than 10 characters are cut to fit Id, and shorter ones are
                    ' padded with nulls.
                    SurRcd.Id = CurPnt.Point & StrDup(10, Chr(0))
                    SurRcd.Nor = CurPnt.Northing
                    SurRcd.Eas = CurPnt.Easting
                    SurRcd.Elv = CurPnt.Elevation
                    SurRcd.Des = CurPnt.RawDescription & StrDup(32, Chr(0))
                    FilePut(InpFil, SurRcd)
                Next
                FileClose(InpFil)

                RetVal = True

            Case ".CSV", ".TXT"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    ' Without extended values, every line has five comma-separated fields and
                    ' there is no header line.
                    If Not (PointList.HasExtended(_PntLst)) Then
                        For Each EntPnt As SurveyPoint In _PntLst
                            SW.WriteLine(String.Format("{0},{1},{2},{3},{4}", EntPnt.Point, EntPnt.Northing, EntPnt.Easting, EntPnt.Elevation, EntPnt.RawDescription.Replace(",", "")))
                        Next
                    Else
                        ' With extended values, a header line lists the columns from FieldList,
                        ' and each row adds one value per column after the five base fields. A
                        ' point without extended values writes only the base fields.
                        Dim ColLst As List(Of String) = PointList.FieldList(_PntLst, False)
                        SW.WriteLine(SupExtStrings.Joined(ColLst, ","))
                        For Each CurPnt As SurveyPoint In _PntLst
                            Dim OutLin = ""
                            OutLin += CurPnt.Point & ","
                            OutLin += CurPnt.Northing.ToString & ","
                            OutLin += CurPnt.Easting.ToString & ","
                            OutLin += CurPnt.Elevation.ToString & ","
                            OutLin += CurPnt.RawDescription.Replace(",", "")
                            If (Not CurPnt.Extended Is Nothing) AndAlso CurPnt.Extended.Count > 0 Then
                                Dim VttLst As Dictionary(Of String, String) = CurPnt.Extended
                                For Each VttFld As String In ColLst
                                    OutLin += ","
                                    ' A missing key still writes its comma, so later columns keep
                                    ' their positions.
                                    If VttLst.ContainsKey(VttFld) Then OutLin += VttLst(VttFld).Replace(",", "")
                                Next
                            End If
                            SW.WriteLine(OutLin)
                        Next
                    End If
                    RetVal = True
                End Using
                RetVal = True

            Case ".DXF"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    ' Writes a minimal DXF: a header that sets the point display variables, then
                    ' an ENTITIES section. The group codes are 8 for layer, 10, 20 and 30 for
                    ' coordinates, 38 for elevation, 40 for text height and 1 for text.
                    SW.WriteLine("  0")
                    SW.WriteLine("SECTION")
                    SW.WriteLine("  2")
                    SW.WriteLine("HEADER")
                    SW.WriteLine("  9")
                    SW.WriteLine("$PDMODE")
                    SW.WriteLine(" 70")
                    SW.WriteLine("32")
                    SW.WriteLine("  9")
                    SW.WriteLine("$PDSIZE")
                    SW.WriteLine(" 40")
                    SW.WriteLine("2.0")
                    SW.WriteLine("  0")
                    SW.WriteLine("ENDSEC")
                    SW.WriteLine("  0")
                    SW.WriteLine("SECTION")
                    SW.WriteLine("  2")
                    SW.WriteLine("ENTITIES")
                    For Each CurPnt As SurveyPoint In _PntLst
                        SW.WriteLine("  0")
                        SW.WriteLine("POINT")
                        SW.WriteLine("  8")
                        SW.WriteLine("0")
                        SW.WriteLine(" 10")
                        SW.WriteLine(CurPnt.Easting)
                        SW.WriteLine(" 20")
                        SW.WriteLine(CurPnt.Northing)
                        SW.WriteLine(" 38")
                        SW.WriteLine(CurPnt.Elevation)
                        ' Labels are placed 3 units east of the point, the name at its northing
                        ' and the description 5 units below, each 4.0 high.
                        If CurPnt.Point.Trim.Length > 0 Then
                            SW.WriteLine("  0")
                            SW.WriteLine("TEXT")
                            SW.WriteLine("  8")
                            SW.WriteLine("0")
                            SW.WriteLine(" 10")
                            SW.WriteLine(CurPnt.Easting + 3.0)
                            SW.WriteLine(" 20")
                            SW.WriteLine(CurPnt.Northing + 0.0)
                            SW.WriteLine(" 30")
                            SW.WriteLine(CurPnt.Elevation)
                            SW.WriteLine(" 40")
                            SW.WriteLine("4.0")
                            SW.WriteLine("  1")
                            SW.WriteLine(CurPnt.Point)
                        End If
                        If CurPnt.RawDescription.Trim.Length > 0 Then
                            SW.WriteLine("  0")
                            SW.WriteLine("TEXT")
                            SW.WriteLine("  8")
                            SW.WriteLine("0")
                            SW.WriteLine(" 10")
                            SW.WriteLine(CurPnt.Easting + 3.0)
                            SW.WriteLine(" 20")
                            SW.WriteLine(CurPnt.Northing - 5.0)
                            SW.WriteLine(" 30")
                            SW.WriteLine(CurPnt.Elevation)
                            SW.WriteLine(" 40")
                            SW.WriteLine("4.0")
                            SW.WriteLine("  1")
                            SW.WriteLine(CurPnt.RawDescription)
                        End If
                    Next
                    SW.WriteLine("  0")
                    SW.WriteLine("ENDSEC")
                    SW.WriteLine("  0")
                    SW.WriteLine("EOF")
                    SW.Close()
                End Using
                RetVal = True

            Case ".DAT"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    For Each TmpPnt As SurveyPoint In _PntLst
                        SW.WriteLine(String.Format("{0},{1},{2},{3},{4}", TmpPnt.Point, TmpPnt.Easting, TmpPnt.Northing, TmpPnt.Elevation, TmpPnt.RawDescription.Replace(",", "")))
                    Next
                End Using
                RetVal = True

            Case ".KML" 'Google Earth File

                ' The document is built in memory and written in one go as UTF-8, matching its XML
                ' declaration.
                Dim SB As New StringBuilder(100000)
                SB.AppendLine("<?xml version='1.0' encoding='UTF-8'?>")
                SB.AppendLine("<kml xmlns='http://earth.google.com/kml/2.2'>")
                SB.AppendLine(StrDup(1, vbTab) & "<Document>")
                SB.AppendLine(StrDup(2, vbTab) & "<name>" & Path.GetFileNameWithoutExtension(FilNam).Replace("&", "-") & "</name>")
                SB.AppendLine(StrDup(2, vbTab) & "<Style id='s_ylw-pushpin'>")
                SB.AppendLine(StrDup(3, vbTab) & "<IconStyle>")
                SB.AppendLine(StrDup(4, vbTab) & "<scale>1.2</scale>")
                SB.AppendLine(StrDup(4, vbTab) & "<Icon>")
                SB.AppendLine(StrDup(5, vbTab) & "<href>http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png</href>")
                SB.AppendLine(StrDup(4, vbTab) & "</Icon>")
                SB.AppendLine(StrDup(3, vbTab) & "</IconStyle>")
                SB.AppendLine(StrDup(2, vbTab) & "</Style>")
                SB.AppendLine(StrDup(2, vbTab) & "<StyleMap id='m_ylw-pushpin'>")
                SB.AppendLine(StrDup(3, vbTab) & "<Pair>")
                SB.AppendLine(StrDup(4, vbTab) & "<key>normal</key>")
                SB.AppendLine(StrDup(4, vbTab) & "<styleUrl>#s_ylw-pushpin</styleUrl>")
                SB.AppendLine(StrDup(3, vbTab) & "</Pair>")
                SB.AppendLine(StrDup(3, vbTab) & "<Pair>")
                SB.AppendLine(StrDup(4, vbTab) & "<key>highlight</key>")
                SB.AppendLine(StrDup(4, vbTab) & "<styleUrl>#s_ylw-pushpin_hl</styleUrl>")
                SB.AppendLine(StrDup(3, vbTab) & "</Pair>")
                SB.AppendLine(StrDup(2, vbTab) & "</StyleMap>")
                SB.AppendLine(StrDup(2, vbTab) & "<Style id='s_ylw-pushpin_hl'>")
                SB.AppendLine(StrDup(3, vbTab) & "<IconStyle>")
                SB.AppendLine(StrDup(4, vbTab) & "<scale>1.2</scale>")
                SB.AppendLine(StrDup(4, vbTab) & "<Icon>")
                SB.AppendLine(StrDup(5, vbTab) & "<href>http://maps.google.com/mapfiles/kml/shapes/placemark_circle_highlight.png</href>")
                SB.AppendLine(StrDup(4, vbTab) & "</Icon>")
                SB.AppendLine(StrDup(3, vbTab) & "</IconStyle>")
                SB.AppendLine(StrDup(2, vbTab) & "</Style>")

                For Each CurPnt As SurveyPoint In _PntLst
                    SB.AppendLine(StrDup(3, vbTab) & "<Placemark>")
                    ' The name element is escaped for XML, while inside the CDATA description
                    ' ampersands are replaced by plus signs instead.
                    SB.AppendLine(StrDup(4, vbTab) & "<name>" & Security.SecurityElement.Escape(CurPnt.Point) & "</name>")
                    ' Location.Y is shown as latitude and X as longitude. The hemisphere letter
                    ' depends on the sign, and zero is reported as S or W.
                    SB.Append(StrDup(4, vbTab) & "<description><![CDATA[<table>") : SB.Append("<tr><td align='right'>Point:</td><td><b>" & CurPnt.Point.Replace("&", "+") & "</b></td></tr>") : SB.Append("<tr><td align='right'>Description:</td><td><b>" & CurPnt.RawDescription.Replace("&", "+") & "</b></td></tr>") : SB.Append("<tr><td align='right'>Latitude:</td><td><b>" & SupGenFormat.FmtDmsAng(CurPnt.Location.Y, 2) & IIf(CurPnt.Location.Y > 0, " N", " S") & "</b></td></tr>") : SB.Append("<tr><td align='right'>Longitude:</td><td><b>" & SupGenFormat.FmtDmsAng(CurPnt.Location.X, 2) & IIf(CurPnt.Location.X > 0, " E", " W") & "</b></td></tr>") : SB.Append("</table>]]></description>" & vbCrLf)
                    SB.AppendLine(StrDup(4, vbTab) & "<styleUrl>")
                    SB.AppendLine(StrDup(5, vbTab) & "#m_ylw-pushpin")
                    SB.AppendLine(StrDup(4, vbTab) & "</styleUrl>")
                    SB.AppendLine(StrDup(4, vbTab) & "<Point>")
                    SB.AppendLine(StrDup(5, vbTab) & "<coordinates>")
                    SB.AppendLine(StrDup(6, vbTab) & CurPnt.Location.ToStringXY(""))
                    SB.AppendLine(StrDup(5, vbTab) & "</coordinates>")
                    SB.AppendLine(StrDup(4, vbTab) & "</Point>")
                    SB.AppendLine(StrDup(3, vbTab) & "</Placemark>")
                Next
                SB.AppendLine(StrDup(1, vbTab) & "</Document>")
                SB.AppendLine("</kml>")
                Using SW As New StreamWriter(FilNam, False, Encoding.UTF8)
                    SW.Write(SB.ToString)
                    SW.Close()
                End Using
                RetVal = True

            Case ".PRO"
                Dim NumFmt As String = "0.00000000"
                FileOpen(InpFil, FilNam, Microsoft.VisualBasic.OpenMode.Output)
                For Each CurPnt As SurveyPoint In _PntLst
                    ' Fields have fixed widths: the name is right-aligned in 6 characters,
                    ' northing and easting in 24, and elevation in 15, each with eight decimals.
                    ' Example: name 12 with northing 1234.5 gives four spaces then 12, and
                    ' 1234.50000000 padded to 24.
                    Print(InpFil, " STORE ")
                    Print(InpFil, Right(Space(6) & CurPnt.Point.Trim(), 6))
                    Print(InpFil, ",")
                    Print(InpFil, Right(Space(24) & Format(CurPnt.Northing, NumFmt), 24))
                    Print(InpFil, ",")
                    Print(InpFil, Right(Space(24) & Format(CurPnt.Easting, NumFmt), 24))
                    Print(InpFil, ",")
                    Print(InpFil, Right(Space(15) & Format(CurPnt.Elevation, NumFmt), 15))
                    Print(InpFil, " *")
                    Print(InpFil, CurPnt.RawDescription.Trim)
                    Print(InpFil, vbCrLf)
                Next
                FileClose(InpFil)
                RetVal = True

            Case ".SCR"
                Using SW As New StreamWriter(FilNam, False, Encoding.Default)
                    ' Produces a command script that draws a point, a circle and three attribute
                    ' definitions, makes them into block SVYPNT, then inserts one block per point.
                    SW.WriteLine("_POINT 0,0,0")
                    SW.WriteLine("_CIRCLE 0,0,0 0.5")
                    SW.WriteLine("-ATTDEF" & vbCrLf & vbCrLf & "DESC" & vbCrLf & "DESC" & vbCrLf & vbCrLf & "_J _C 0,-2 1 0")
                    SW.WriteLine("-ATTDEF" & vbCrLf & vbCrLf & "ELEV" & vbCrLf & "ELEV" & vbCrLf & vbCrLf & "1,-0.5 1 0")
                    SW.WriteLine("-ATTDEF" & vbCrLf & vbCrLf & "POINT" & vbCrLf & "POINT" & vbCrLf & vbCrLf & "_J _C 0,1 1 0")
                    SW.WriteLine("_ZOOM _EXTENTS")
                    SW.WriteLine("-BLOCK" & vbCrLf & "SVYPNT" & vbCrLf & "0,0 _C 2,-2 -2,2 ")
                    ' ATTREQ 1 and ATTDIA 0 make each insert ask for its attribute values on the
                    ' command line, and the three lines after each insert supply them.
                    SW.WriteLine("_ATTREQ 1")
                    SW.WriteLine("_ATTDIA 0")
                    For Each CurPnt As SurveyPoint In _PntLst
                        SW.WriteLine("-INSERT" & vbCrLf & "SVYPNT" & vbCrLf & CurPnt.Location.ToStringXYZ("") & vbCrLf & "1 1 0")
                        SW.WriteLine(CurPnt.Point)
                        SW.WriteLine(CurPnt.Elevation.ToString)
                        ' This is the only writer that uses FullDescription rather than
                        ' RawDescription.
                        SW.WriteLine(CurPnt.FullDescription)
                    Next
                    SW.WriteLine("_ZOOM _EXTENTS _ZOOM 0.95x")
                    SW.Close()
                End Using
                RetVal = True
            Case ".XML"
                ' Name and description are escaped. Numbers use CStr, which follows the current
                ' culture's number format.
                Using SW As New StreamWriter(FilNam, False, Encoding.UTF8)
                    SW.WriteLine("<?xml version='1.0'?>")
                    SW.WriteLine("<TableData>")
                    For Each CurPnt As SurveyPoint In _PntLst
                        SW.WriteLine((StrDup(1, vbTab) & "<PointData>"))
                        SW.WriteLine((StrDup(2, vbTab) & "<Name>" & Security.SecurityElement.Escape(CurPnt.Point) & "</Name>"))
                        SW.WriteLine((StrDup(2, vbTab) & "<Northing>" & CStr(CurPnt.Northing) & "</Northing>"))
                        SW.WriteLine((StrDup(2, vbTab) & "<Easting>" & CStr(CurPnt.Easting) & "</Easting>"))
                        SW.WriteLine((StrDup(2, vbTab) & "<Elevation>" & CStr(CurPnt.Elevation) & "</Elevation>"))
                        SW.WriteLine((StrDup(2, vbTab) & "<Description>" & Security.SecurityElement.Escape(CurPnt.RawDescription) & "</Description>"))
                        SW.WriteLine((StrDup(1, vbTab) & "</PointData>"))
                    Next
                    SW.WriteLine("</TableData>")
                    SW.Close()
                    RetVal = True
                End Using
                RetVal = True
        End Select
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True when the point names form a run that increases by one from the first name.
    ''' Example: 5, 6, 7 is sequential, while 5, 7 stops at 7 and returns False. The list must not
    ''' be empty.
    ''' </summary>
    Private Function IsSequential(ByVal PntLst As List(Of SurveyPoint)) As Boolean
        Dim RetVal As Boolean = True
        Dim PntNum As Integer = SupExtStrings.ToInteger(PntLst(0).Point)
        For Each EntPnt As SurveyPoint In PntLst
            If SupExtStrings.ToInteger(EntPnt.Point) = PntNum Then
                PntNum += 1
            Else
                RetVal = False
                Exit For
            End If
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Grows the six running bounds by one point. Because of the starting values set in the
    ''' constructor, the first point sets all six.
    ''' </summary>
    Private Sub UpdateExtents(ByVal AddPnt As Point3d)
        _MinNor = Math.Min(_MinNor, AddPnt.Y)
        _MaxNor = Math.Max(_MaxNor, AddPnt.Y)
        _MinEas = Math.Min(_MinEas, AddPnt.X)
        _MaxEas = Math.Max(_MaxEas, AddPnt.X)
        _MinElv = Math.Min(_MinElv, AddPnt.Z)
        _MaxElv = Math.Max(_MaxElv, AddPnt.Z)
    End Sub

#End Region

End Class
