' Writes a shapefile set (the .shp geometry, the .shx index and the .dbf attribute table) and
' reads records back by position. Create opens the .shp and .dbf and writes placeholder headers.
' Each WritePoint or WritePoints call then appends one geometry record, logging its offset in
' _PosLst and its length in _ConLst and growing _ExtBox. WriteData appends the matching attribute
' row and writes the DBF field header on its first call. Dispose finishes both files, patching
' headers with the final length, extents and record count, and writes the .shx from the logged
' offsets, so it must run after the last record.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Math

Public Class ShapeFile : Implements IDisposable
    'Global Variables
    Private _ShpTyp As Integer
    ''' <summary>
    ''' _ExtBox is the overall bounding box, grown by every written record and written into the .shp
    ''' and .shx headers at close.
    ''' </summary>
    Private _ExtBox As Extents3d
    ''' <summary>
    ''' _DbfHed becomes True once WriteData has written the DBF field descriptors; fields added
    ''' after that are not reflected in the file.
    ''' </summary>
    Private _DbfHed As Boolean
    Private _ErrDis As Double
    Private _ErrLst As List(Of String)
    Private _FldLst As List(Of SupExtDataTable.DataField)
    ''' <summary>
    ''' _RecLen is the bytes per DBF row: the sum of the field lengths plus one leading
    ''' deletion-flag byte. It stays zero until the first WriteData, and ReadData uses it for its
    ''' offsets.
    ''' </summary>
    Private _RecLen As Integer
    ''' <summary>
    ''' _CurInd is the 1-based number of the last shape record written. Dispose also writes it as
    ''' the DBF record count, so each shape needs exactly one WriteData row.
    ''' </summary>
    Private _CurInd As UInteger
    Private _SysCod As UInteger
    Private _ShpStr As IO.FileStream
    Private _ShpRed As IO.BinaryReader
    Private _ShpWrt As IO.BinaryWriter
    Private _DbfStr As IO.FileStream
    Private _DbfRed As IO.BinaryReader
    Private _DbfWrt As IO.BinaryWriter
    ''' <summary>
    ''' _PosLst holds the byte offset in the .shp of each record's header, in write order. Its count
    ''' is Count, and the offsets are halved into the .shx entries.
    ''' </summary>
    Private _PosLst As List(Of Integer)
    ''' <summary>
    ''' _ConLst holds each record's content length in 16-bit words, paired by index with _PosLst
    ''' when the .shx is written.
    ''' </summary>
    Private _ConLst As List(Of Integer)

    Private _EchoCmds As Boolean
    Private _Disposed As Boolean

    Public ReadOnly Property Count As UInteger
        Get
            Return _PosLst.Count
        End Get
    End Property
    ''' <summary>
    ''' Appends a column definition. All fields must be added before the first WriteData, which
    ''' freezes the header and the row length. Only the first character of FldTyp goes into the
    ''' header, while WriteData and ReadData compare the full string against single letters.
    ''' </summary>
    Public Sub AddField(FldNam As String, FldTyp As String, FldLen As Integer, Optional FldDec As Integer = 0)
        Dim Fld As New SupExtDataTable.DataField
        Fld.FldNam = FldNam
        Fld.FldTyp = FldTyp.Substring(0)
        Fld.FldLen = FldLen
        Fld.FldDec = FldDec
        _FldLst.Add(Fld)
    End Sub
    ''' <summary>
    ''' Any existing .shp and .dbf at the path are deleted first. The .shp gets 100 placeholder
    ''' bytes that Dispose later overwrites with the real header.
    ''' </summary>
    Public Sub Create(ShpFil As String, ShpTyp As ShapeSupport.ShapeType, Optional UseElv As Boolean = False)
        Dim DbfFil As String

        'Create the Shape File
        IO.File.Delete(ShpFil)
        _ShpStr = New IO.FileStream(ShpFil, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite)
        _ShpWrt = New IO.BinaryWriter(_ShpStr)
        WriteByte(_ShpWrt, 0, 100)

        'Set the File Variables
        Select Case ShpTyp
            ' Point, Polyline and Polygon set a type here, and UseElv picks the Z variant (11, 13 or 15).
            Case ShapeSupport.ShapeType.Point : _ShpTyp = IIf(UseElv = True, 11, 1)
            Case ShapeSupport.ShapeType.Polyline : _ShpTyp = IIf(UseElv = True, 13, 3)
            Case ShapeSupport.ShapeType.Polygon : _ShpTyp = IIf(UseElv = True, 15, 5)
        End Select

        'Create the DBF File
        DbfFil = IO.Path.ChangeExtension(_ShpStr.Name, ".dbf")
        IO.File.Delete(DbfFil)
        _DbfStr = New IO.FileStream(DbfFil, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite)
        _DbfWrt = New IO.BinaryWriter(_DbfStr)
        ' Version byte 3 starts the DBF header and the three date bytes follow. Then comes a
        ' four-byte record count left at zero for Dispose to patch at offset 4. WriteData writes
        ' the remaining 24 bytes, making a 32-byte block.
        WriteByte(_DbfWrt, &H3, 1)
        WriteString(_DbfWrt, Chr("&H75"), 0, False)  '...Year (u - 117)
        WriteString(_DbfWrt, Chr("&H08"), 0, False)  '...Mont (7 - 8)
        WriteString(_DbfWrt, Chr("&H1D"), 0, False) '...Date (28 - 29)
        WriteInt32(_DbfWrt, 0, 1)
    End Sub
    ''' <summary>
    ''' Finalises both files when Disposing is True; later calls do nothing because _Disposed is
    ''' set. The order matters: the .shp header is rewritten before its writer closes, and
    ''' WriteIndex runs after that, reading _PosLst, _ConLst and _ExtBox before the lists are
    ''' cleared.
    ''' </summary>
    Protected Overridable Sub Dispose(Disposing As Boolean)
        If _Disposed = False Then
            If Disposing = True Then
                If _ShpRed IsNot Nothing Then
                    _ShpRed.Close()
                    _ShpRed = Nothing
                End If
                If _ShpWrt IsNot Nothing Then
                    ' Rewinds and overwrites the placeholder. In the shapefile layout the file
                    ' code and the file length in 16-bit words are big-endian, while version 1000,
                    ' the type, the XY box, the Z range and a zero M range are little-endian. One
                    ' 28-byte point record after the 100-byte header makes 128 bytes, stored as
                    ' 64.
                    _ShpStr.Seek(0, IO.SeekOrigin.Begin)
                    WriteInt32(_ShpWrt, 9994, -1)  'Initical Location
                    WriteInt32(_ShpWrt, 0, 5)
                    WriteInt32(_ShpWrt, _ShpStr.Length \ 2, -1)
                    WriteInt32(_ShpWrt, 1000, 1)
                    WriteInt32(_ShpWrt, _ShpTyp, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.X, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.Y, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.X, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Y, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.Z, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Z, 1)
                    WriteDouble(_ShpWrt, 0, 1)
                    WriteDouble(_ShpWrt, 0, 1)
                    _ShpWrt.Close()
                    _ShpWrt = Nothing
                    WriteIndex()
                End If
                If _ShpStr IsNot Nothing Then
                    _ShpStr.Close()
                    _ShpStr = Nothing
                End If


                If _DbfRed IsNot Nothing Then
                    _DbfRed.Close()
                    _DbfRed = Nothing
                End If
                If _DbfWrt IsNot Nothing Then
                    ' Appends the 0x1A end-of-file byte after the last row, then seeks back to
                    ' offset 4 to store _CurInd as the record count.
                    WriteByte(_DbfWrt, 26, 1)
                    _DbfStr.Seek(4, IO.SeekOrigin.Begin)
                    WriteInt32(_DbfWrt, _CurInd, 1)
                    _DbfWrt.Close()
                    _DbfWrt = Nothing
                End If
                If _DbfStr IsNot Nothing Then
                    _DbfStr.Close()
                    _DbfStr = Nothing
                End If

                'Clear Lists
                _PosLst.Clear()
                _ConLst.Clear()
            End If
        End If
        _Disposed = True
    End Sub
    Public Property EchoCmds As Boolean
        Get
            Return _EchoCmds
        End Get
        Set(value As Boolean)
            _EchoCmds = value
        End Set
    End Property
    Public ReadOnly Property ErrorList As List(Of String)
        Get
            Return _ErrLst
        End Get
    End Property
    Public Property Extents As Extents3d
        Get
            Return _ExtBox
        End Get
        Set(value As Extents3d)
            _ExtBox = value
        End Set
    End Property
    Public ReadOnly Property FieldList As List(Of SupExtDataTable.DataField)
        Get
            Return _FldLst
        End Get
    End Property
    ''' <summary>
    ''' Returns one DBF row as a map of field name to trimmed text. It is empty when no .dbf reader
    ''' is open, and a duplicate field name keeps its first value.
    ''' </summary>
    Public Function ReadData(RecInd As Integer) As Dictionary(Of String, String)
        Dim RecPos As Long
        Dim RecNum As Integer
        Dim RecDat() As Byte
        Dim RecVal As String
        Dim RecDic As New Dictionary(Of String, String)

        If _DbfRed IsNot Nothing Then
            ' The row offset adds the 32-byte header block, 32 bytes per descriptor, the one-byte
            ' 0x0D terminator (the trailing + 1) and RecInd whole rows. With 3 fields and _RecLen
            ' 31, row 2 starts at 32 + 96 + 62 + 1 = 191.
            RecPos = 32 + _FldLst.Count * 32 + RecInd * _RecLen + 1
            _DbfStr.Seek(RecPos, IO.SeekOrigin.Begin)
            RecDat = _DbfRed.ReadBytes(_RecLen)
            RecVal = ""

            'Read Fields
            RecNum = 1
            ' RecNum starts at 1 to skip the row's deletion-flag byte; fields are then sliced in
            ' _FldLst order by their lengths.
            For Each Fld In _FldLst
                RecVal = System.Text.Encoding.UTF8.GetString(RecDat, RecNum, Fld.FldLen).Trim
                If Fld.FldTyp = "F" Then
                    If RecVal.ToUpper.Contains("E+") Then RecVal = ToDouble(RecVal).ToString
                End If
                If RecDic.ContainsKey(Fld.FldNam) = False Then
                    RecDic.Add(Fld.FldNam, RecVal)
                End If
                RecNum += Fld.FldLen
            Next
        End If
        Return RecDic
    End Function
    ''' <summary>
    ''' Reads at the offset stored for PntInd: X and Y for types 1 and 21, or X, Y and Z for type
    ''' 11. Any other type returns the default Point3d.
    ''' </summary>
    Public Function ReadPoint(PntInd As Integer) As Point3d
        Dim PntLoc As Point3d = Nothing
        Dim PntEle As Double
        Dim PntX As Double
        Dim PntY As Double

        _ShpRed.BaseStream.Seek(_PosLst(PntInd), IO.SeekOrigin.Begin)

        If _ShpTyp = 1 Or _ShpTyp = 21 Then
            PntX = _ShpRed.ReadDouble()
            PntY = _ShpRed.ReadDouble()
            Return New Point3d(PntX, PntY, 0)
        ElseIf _ShpTyp = 11 Then
            PntX = _ShpRed.ReadDouble()
            PntY = _ShpRed.ReadDouble()
            PntEle = _ShpRed.ReadDouble()
            Return New Point3d(PntX, PntY, PntEle)
        End If

        Return PntLoc
    End Function
    ''' <summary>
    ''' Reads one multi-part record and returns one point list per part, dropping parts with fewer
    ''' than two points. A record claiming 129 or more parts is not read: an error naming it goes to
    ''' ErrorList and an empty list is returned.
    ''' </summary>
    Public Function ReadPoints(RecInd As Integer) As List(Of List(Of Point3d))
        Dim PrtCnt As Integer
        Dim PntCnt As Integer
        Dim PntLst As New List(Of List(Of Point3d))

        'Move to Record Start
        _ShpRed.BaseStream.Seek(_PosLst(RecInd), IO.SeekOrigin.Begin)
        _ShpRed.BaseStream.Seek(32, IO.SeekOrigin.Current)      '...Skip Bounding Box

        'Read Part and Point Count
        PrtCnt = _ShpRed.ReadInt32
        PntCnt = _ShpRed.ReadInt32
        If PrtCnt < 129 Then
            'Read Part List
            Dim PrtLst As New List(Of Integer)
            For X = 0 To PrtCnt - 1
                PrtLst.Add(_ShpRed.ReadInt32)
            Next

            'Read Point Lists
            Dim PntXLst As New List(Of Double)
            Dim PntYLst As New List(Of Double)
            Dim PntELst As New List(Of Double)
            For X = 0 To PntCnt - 1
                PntXLst.Add(_ShpRed.ReadDouble)
                PntYLst.Add(_ShpRed.ReadDouble)
            Next

            'Read Elevation
            If (_ShpTyp = 10) Or (_ShpTyp = 13) Or (_ShpTyp = 15) Then
                ' Skips the 16-byte Z range to reach the per-point Z values, which follow all the
                ' XY pairs. Other types get a Z of zero.
                _ShpRed.BaseStream.Seek(16, IO.SeekOrigin.Current)
                For Y = 0 To PntCnt - 1
                    PntELst.Add(_ShpRed.ReadDouble)
                Next
            Else
                For Y = 0 To PntCnt - 1
                    PntELst.Add(0.0)
                Next
            End If

            'Create List
            Dim PntInd As Integer
            Dim PntNum As Integer
            Dim PntLoc As Point3d
            Dim NewPnt As List(Of Point3d)
            Dim PntX, PntY, PntE As Double
            For X = 0 To PrtCnt - 1
                PntNum = 0
                PntInd = PrtLst(X)
                ' A part runs from its start index to the next part's start, and the last part
                ' runs to the point count. For example, parts {0, 5} with 9 points give 5 points
                ' (0-4) and 4 points (5-8).
                If X < PrtCnt - 1 Then
                    PntNum = PrtLst(X + 1) - PrtLst(X)
                Else
                    PntNum = PntCnt - PrtLst(X)
                End If

                'Add Points
                If PntNum > 1 Then
                    NewPnt = New List(Of Point3d)
                    For Y = 0 To PntNum - 1
                        PntX = PntXLst(PntInd + Y)
                        PntY = PntYLst(PntInd + Y)
                        PntE = PntELst(PntInd + Y)
                        NewPnt.Add(New Point3d(PntX, PntY, PntE))
                    Next

                    'Close Points
                    Select Case _ShpTyp
                        ' Each part goes through SupExtPoint3d.Closed with _ErrDis, passing True
                        ' for polygon codes and False for polyline codes.
                        Case 3, 13, 23 : NewPnt = SupExtPoint3d.Closed(NewPnt, False, _ErrDis)
                        Case 5, 15, 25 : NewPnt = SupExtPoint3d.Closed(NewPnt, True, _ErrDis)
                    End Select

                    PntLst.Add(NewPnt)
                End If
            Next
        Else
            _ErrLst.Add("Record: (" & RecInd & ") Number of Parts (" & PrtCnt & ")")
        End If
        Return PntLst
    End Function
    Public Property Type As ShapeSupport.ShapeType
        Get
            ' The getter folds the plain, Z (11, 13, 15) and M (21, 23, 25) codes into one kind
            ' each; any other code reports Null.
            Select Case _ShpTyp
                Case 1, 11, 21 : Return ShapeSupport.ShapeType.Point
                Case 3, 13, 23 : Return ShapeSupport.ShapeType.Polyline
                Case 5, 15, 25 : Return ShapeSupport.ShapeType.Polygon
            End Select
            Return ShapeSupport.ShapeType.Null
        End Get
        Set(value As ShapeSupport.ShapeType)
            _ShpTyp = value
        End Set
    End Property
    ''' <summary>
    ''' Appends one attribute row. The first call also finishes the header, so the field list and
    ''' _RecLen are fixed from then on.
    ''' </summary>
    Public Sub WriteData(DatDic As Dictionary(Of String, String))
        Dim DatVal As String

        'Write Header
        If _DbfHed = False Then
            ' Header length is the 32-byte header block, 32 bytes per descriptor and the 0x0D
            ' terminator, so 3 fields give 129.
            WriteInt16(_DbfWrt, _FldLst.Count * 32 + 33, 1)
            For Each Fld In _FldLst
                _RecLen += Fld.FldLen
            Next
            ' The extra byte is the row's deletion flag; fields of lengths 10, 12 and 8 make a row
            ' of 31.
            _RecLen += 1
            WriteInt16(_DbfWrt, _RecLen, 1)
            ' Twenty zero bytes complete the 32-byte header block started in Create.
            WriteByte(_DbfWrt, 0, 20)
            For Each Fld In _FldLst
                ' Names are cut to 10 characters and null-padded to 11 bytes.
                WriteString(_DbfWrt, Fld.FldNam.PadRight(10, Chr(0)).Substring(0, 10) & Chr(0), 0, False)
                ' Each descriptor is 32 bytes: an 11-byte name, 1 type byte, four zeros, the
                ' length, the decimals and 14 zeros.
                WriteString(_DbfWrt, Fld.FldTyp.Substring(0, 1), 0, False)
                WriteByte(_DbfWrt, 0, 4)
                WriteByte(_DbfWrt, Fld.FldLen, 1)
                WriteByte(_DbfWrt, Fld.FldDec, 1)
                WriteByte(_DbfWrt, 0, 14)
            Next
            ' 0x0D ends the descriptor array, and rows follow directly.
            WriteString(_DbfWrt, Chr("&H0D"), 0, False)
            _DbfHed = True
        End If

        DatVal = ""
        ' Values are appended in _FldLst order, a field missing from the dictionary as blanks.
        ' Key matching ignores case.
        For Each Fld In _FldLst
            Dim TmpVal As String = ""
            Dim TmpSpc As Integer
            Dim TmpFil As String
            For Each Dat In DatDic
                If Dat.Key.ToUpper = Fld.FldNam.ToUpper Then
                    Select Case Fld.FldTyp
                        Case "C" : TmpVal = Dat.Value.Trim
                        ' Floats are fixed to FldDec decimals with invariant culture, so the
                        ' separator is a period: '3.14159' with two decimals gives '3.14'.
                        Case "F" : TmpVal = ToDouble(Dat.Value.Trim).ToString("F" & Fld.FldDec, Globalization.CultureInfo.InvariantCulture)
                        ' Logical fields keep only the first character of the value.
                        Case "L" : TmpVal = Dat.Value.ToString.Substring(0, 1)
                        Case "N" : TmpVal = ToInteger(Dat.Value.Trim).ToString
                        Case Else
                            TmpVal = Dat.Value.Trim : TmpSpc = 0
                    End Select
                    Exit For
                End If
            Next

            'Check Field Length
            If TmpVal.Length > Fld.FldLen Then
                TmpVal = TmpVal.Substring(0, Fld.FldLen)
            ElseIf TmpVal.Length < Fld.FldLen Then
                TmpFil = StrDup(Fld.FldLen - TmpVal.Length, " ")
                TmpVal = IIf(Fld.FldTyp = "C", TmpVal & TmpFil, TmpFil & TmpVal)
            End If

            'Add to DatVal
            DatVal &= TmpVal
        Next

        ' A space in the flag byte marks the row as not deleted, and the values fill the remaining
        ' _RecLen - 1 bytes.
        WriteString(_DbfWrt, " ", 0, False)
        WriteString(_DbfWrt, DatVal, _RecLen - 1, False)
    End Sub
    ''' <summary>
    ''' Writes the .shx beside the .shp: the same 100-byte header, then one 8-byte entry per record.
    ''' Each entry holds the record offset in 16-bit words and its content length, both big-endian
    ''' as in the shapefile index layout. Dispose calls it once all records exist.
    ''' </summary>
    Public Sub WriteIndex()
        Dim ShxFil As String

        ShxFil = IO.Path.ChangeExtension(_ShpStr.Name, ".shx")
        IO.File.Delete(ShxFil)
        Dim Shp As New IO.BinaryWriter(IO.File.Open(ShxFil, IO.FileMode.Create))

        WriteInt32(Shp, 9994, -1)  'Initical Location
        For I = 1 To 5
            WriteInt32(Shp, 0, 1)
        Next
        ' The zero at offset 24 holds the place of the file length, which is patched at the end.
        WriteInt32(Shp, 0, 1)
        WriteInt32(Shp, 1000, 1)
        WriteInt32(Shp, _ShpTyp, 1)
        WriteDouble(Shp, _ExtBox.MinPoint.X, 1)
        WriteDouble(Shp, _ExtBox.MinPoint.Y, 1)
        WriteDouble(Shp, _ExtBox.MaxPoint.X, 1)
        WriteDouble(Shp, _ExtBox.MaxPoint.Y, 1)
        WriteDouble(Shp, _ExtBox.MinPoint.Z, 1)
        WriteDouble(Shp, _ExtBox.MaxPoint.Z, 1)
        WriteDouble(Shp, 0, 1)
        WriteDouble(Shp, 0, 1)

        For X = 0 To _ConLst.Count - 1
            ' A record at byte 100 is stored as offset 50.
            WriteInt32(Shp, _PosLst(X) \ 2, -1)
            WriteInt32(Shp, _ConLst(X), -1)
        Next

        ' Patches the file length in words: three records give 100 + 24 = 124 bytes, stored as 62.
        Shp.BaseStream.Seek(24, IO.SeekOrigin.Begin)
        Shp.Write(SupGenConvert.EndianInteger(Shp.BaseStream.Length \ 2))
        Shp.Close()
    End Sub
    ''' <summary>
    ''' Appends one point record. Its header holds the 1-based record number and the content length
    ''' in words: 10 for the type code plus XY (20 bytes), or 14 with Z (28 bytes). Other type codes
    ''' write only the record number and add no index length.
    ''' </summary>
    Public Sub WritePoint(PntLoc As Point3d)
        _CurInd += 1
        _PosLst.Add(_ShpStr.Position)

        WriteInt32(_ShpWrt, _CurInd, -1)

        If _ShpTyp = 1 Or _ShpTyp = 21 Then
            WriteInt32(_ShpWrt, 10, -1)  'Type, Length, Low, High
            WriteInt32(_ShpWrt, _ShpTyp, 1)
            WriteDouble(_ShpWrt, PntLoc.X, 1)
            WriteDouble(_ShpWrt, PntLoc.Y, 1)
            _ConLst.Add(10)
        ElseIf _ShpTyp = 11 Then
            WriteInt32(_ShpWrt, 14, -1)  'Type, Length, Low, High
            WriteInt32(_ShpWrt, _ShpTyp, 1)
            WriteDouble(_ShpWrt, PntLoc.X, 1)
            WriteDouble(_ShpWrt, PntLoc.Y, 1)
            WriteDouble(_ShpWrt, PntLoc.Z, 1)
            _ConLst.Add(14)
        End If

        ' The overall extents grow with every point, Z included, for the headers written at close.
        _ExtBox.AddPoint(PntLoc)
    End Sub
    ''' <summary>
    ''' Writes one polyline or polygon record from a list of parts, flattening them into one point
    ''' array with a start index per part. For example, rings of 5 and 4 points give part starts {0,
    ''' 5} and 9 points.
    ''' </summary>
    Public Sub WritePoints(DatLst As List(Of List(Of Point3d)))
        Dim PosOff As Integer = 0
        ' PntExt is this record's own box; it is written into the record and then merged into
        ' _ExtBox.
        Dim PntExt As New Extents3d

        Dim PrtLst As New List(Of Integer)
        Dim PntLst As New List(Of Point3d)

        'Realize Lists
        For Each PntCol In DatLst
            PrtLst.Add(PosOff)
            For Each PntLoc In PntCol
                PntExt.AddPoint(PntLoc)
                PntLst.Add(PntLoc)
                PosOff += 1
            Next
        Next

        'Start Record
        _CurInd += 1
        _PosLst.Add(_ShpStr.Position)
        WriteInt32(_ShpWrt, _CurInd, -1)

        'Calculate Length
        Dim SegLen As Integer = 0
        Select Case _ShpTyp
            ' 44 bytes cover type, box and the two counts. Types 13 and 15 add 32 for the Z and M ranges
            ' and 32 per point for XY, Z and M. E.g. a 2-part, 9-point polygon is (44+8+144)/2 =
            ' 98 words. Other types leave 0.
            Case 3, 5 : SegLen = (44 + PrtLst.Count * 4 + PntLst.Count * 16) / 2
            Case 13, 15 : SegLen = (76 + PrtLst.Count * 4 + PntLst.Count * 32) / 2
        End Select

        'Write Record
        WriteInt32(_ShpWrt, SegLen, -1)            '...Record Length
        WriteInt32(_ShpWrt, _ShpTyp, 1)            '...Record Type
        WriteDouble(_ShpWrt, PntExt.MinPoint.X, 1) '...Min X
        WriteDouble(_ShpWrt, PntExt.MinPoint.Y, 1) '...Min Y
        WriteDouble(_ShpWrt, PntExt.MaxPoint.X, 1) '...Max X
        WriteDouble(_ShpWrt, PntExt.MaxPoint.Y, 1) '...Max Y
        WriteInt32(_ShpWrt, PrtLst.Count, 1)     '...Number of Parts
        WriteInt32(_ShpWrt, PntLst.Count, 1)     '...Number of Points
        For Each Prt In PrtLst
            WriteInt32(_ShpWrt, Prt, 1)            '...Parts
        Next
        For X = 0 To PntLst.Count - 1
            ' XY pairs go through BinaryWriter.Write, which writes doubles little-endian.
            _ShpWrt.Write(PntLst(X).X)             '...Points
            _ShpWrt.Write(PntLst(X).Y)
        Next
        ' Z types append the Z range and the Z values, then a zero M range and a zero M per point,
        ' matching the 32 bytes per point counted in SegLen.
        If _ShpTyp = 13 Or _ShpTyp = 15 Then
            WriteDouble(_ShpWrt, PntExt.MinPoint.Z, 1) '...Min Z
            WriteDouble(_ShpWrt, PntExt.MaxPoint.Z, 1) '...Max Z
            For Y = 0 To PntLst.Count - 1
                _ShpWrt.Write(PntLst(Y).Z)             '...Point Elevation
            Next
            WriteDouble(_ShpWrt, 0.0, 1)              '...Min M
            WriteDouble(_ShpWrt, 0.0, 1)              '...Max M
            For M = 0 To PntLst.Count - 1
                _ShpWrt.Write(0.0)                    '...Point M
            Next
        End If

        'Add Item To Index List
        _ConLst.Add(SegLen)
        _ExtBox.AddExtents(PntExt)
    End Sub

    Private Function FlatTypes() As List(Of Integer)
        Return New List(Of Integer)({1, 3, 5, 5})
    End Function
    ''' <summary>
    ''' Disposing closes the streams and completes the files, and finalisation is suppressed.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
