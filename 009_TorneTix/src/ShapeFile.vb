Imports Teigha.DatabaseServices

Public Class ShapeFile : Implements IDisposable

	''' <summary>
	''' Numeric shape type code written into each record and into both headers; Create sets it to 1,
	''' 3 or 5, or 11, 13 or 15 when elevation is used, and Open reads it from offset 32 of the
	''' file.
	''' </summary>
	Private _ShpTyp As Integer = 0						' Shape Type
	''' <summary>
	''' Running extents: Open fills it from the file header, WritePoint and WritePoints grow it, and
	''' Dispose and WriteIndex write it into the headers.
	''' </summary>
	Private _ExtBox As New Extents3d					' Extent Box

	''' <summary>
	''' Set once WriteData has written the field part of the DBF header, so that part is written
	''' only once.
	''' </summary>
	Private _DbfHed As Boolean = False					' DBF Header Information
	''' <summary>
	''' Tolerance passed to SupExtPoint3d.Closed; Open lowers it to 1e-15 for small coordinate
	''' ranges.
	''' </summary>
	Private _ErrDis As Double = 0.00000001				' Error Distance
	Private _ErrLst As New List(Of String)				' Error List
	Private _FldLst As New List(Of SupExtDataTable.DataField)					' Data Field List
	''' <summary>
	''' Bytes per DBF record, including the leading flag byte; it is read from the DBF header in
	''' Open or summed on the first WriteData.
	''' </summary>
	Private _RecLen As Integer = 0						' Record Length

	''' <summary>
	''' Last record number written, starting at 1; Dispose also writes it as the DBF record count.
	''' </summary>
	Private _CurInd As UInt32 = 0						' Current Index
	Private _SysCod As UInt32 = 0						' System Code

	Private _ShpStr As IO.FileStream = Nothing			' Shape File Stream
	Private _ShpRed As IO.BinaryReader = Nothing		' Shape File Reader
	Private _ShpWrt As IO.BinaryWriter = Nothing		' Shape File Writer

	Private _DbfStr As IO.FileStream = Nothing			' Data File Stream
	Private _DbfRed As IO.BinaryReader = Nothing		' Data File Reader
	Private _DbfWrt As IO.BinaryWriter = Nothing		' Data File Writer

	''' <summary>
	''' Parallel to _ConLst, one entry per record. When writing it holds the byte offset of each
	''' record header. When reading it holds the offset just past the record's shape type integer.
	''' </summary>
	Private _PosLst As New List(Of Int32)				' File Position List
	''' <summary>
	''' Record content lengths in 16-bit words, as stored in the record headers.
	''' </summary>
	Private _ConLst As New List(Of Int32)				' Content Length List

	Private _EchoCmds As Boolean = True					' Echo Commands to Screen
	Private _Disposed As Boolean = False				' Disposed

	' **************************************************
	' ** Count Read Only Property
	' **************************************************

	Public ReadOnly Property Count() As UInt32
		Get
			' Counts indexed records, so it is zero until Open has built the index or records have
			' been written.
			Count = _PosLst.Count
		End Get
	End Property

	' **************************************************
	' ** Add Field Information to Field List
	' **************************************************

	Public Sub AddField(ByVal FldNam As String, ByVal FldTyp As String,
	   ByVal FldLen As Int32, Optional ByVal FldDec As Int32 = 0)

		' Fields must all be added before the first WriteData call, because that call writes the
		' DBF field descriptors only once.
		Dim SupFld As New SupExtDataTable.DataField

		With SupFld
			.FldNam = FldNam
			.FldTyp = FldTyp.Substring(0)
			.FldLen = FldLen
			.FldDec = FldDec
		End With

		_FldLst.Add(SupFld)

	End Sub

	' **************************************************
	' ** Create a New Shape File
	' **************************************************

	Public Sub Create(ByVal ShpFil As String, ByVal ShpTyp As ShapeSupport.ShapeType, Optional ByVal UseElv As Boolean = False)

		Dim DbfFil As String

		' **************************************************
		' ** Shape File
		' **************************************************

		IO.File.Delete(ShpFil)

		' The 100 bytes reserved next are rewritten by Dispose once the length and extents are
		' known.
		_ShpStr = New IO.FileStream(ShpFil, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite)
		_ShpWrt = New IO.BinaryWriter(_ShpStr)

		SupExtBinary.WriteByte(_ShpWrt, 0, 100)

		' Any other type leaves _ShpTyp at 0, and WritePoint and WritePoints then write no
		' geometry for it.
		Select Case ShpTyp
			Case ShapeSupport.ShapeType.Point : _ShpTyp = IIf(UseElv, 11, 1)
			Case ShapeSupport.ShapeType.Polyline : _ShpTyp = IIf(UseElv, 13, 3)
			Case ShapeSupport.ShapeType.Polygon : _ShpTyp = IIf(UseElv, 15, 5)
		End Select

		' **************************************************
		' ** Initialize DBF File
		' **************************************************

		DbfFil = IO.Path.ChangeExtension(_ShpStr.Name, ".dbf")
		IO.File.Delete(DbfFil)

		_DbfStr = New IO.FileStream(DbfFil, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite)
		_DbfWrt = New IO.BinaryWriter(_DbfStr)

		' The first 8 DBF bytes are written here, ending with a zero Int32 record count at offset
		' 4 that Dispose overwrites; WriteData continues the header from byte 8.
		SupExtBinary.WriteByte(_DbfWrt, 3, 1)
		SupExtBinary.WriteString(_DbfWrt, Chr("&H75"), 0, False)
		SupExtBinary.WriteString(_DbfWrt, Chr("&H08"), 0, False)
		SupExtBinary.WriteString(_DbfWrt, Chr("&H1D"), 0, False)
		SupExtBinary.WriteInt32(_DbfWrt, 0, 1)

	End Sub

	' **************************************************
	' ** Disposing Shape File
	' **************************************************

	Protected Overridable Sub Dispose(ByVal Disposing As Boolean)

		' The order matters here: the shape header must be rewritten before WriteIndex, and
		' _PosLst and _ConLst are cleared only after WriteIndex has used them.
		If Not (_Disposed) Then

			If (Disposing) Then

				If (_ShpRed IsNot Nothing) Then
					_ShpRed.Close()
					_ShpRed = Nothing
				End If

				If (_ShpWrt IsNot Nothing) Then
					' Rewrites the 100-byte header: the marker 9994 that Open checks, five zero
					' integers, the file length at offset 24, then 1000, the type at offset 32,
					' and eight doubles holding the XY extents, Z range and a zero pair.
					_ShpStr.Seek(0, IO.SeekOrigin.Begin)
					SupExtBinary.WriteInt32(_ShpWrt, 9994, -1)
					SupExtBinary.WriteInt32(_ShpWrt, 0, 5)
					' File length is stored in 16-bit words; a 1,000-byte file is stored as 500.
					SupExtBinary.WriteInt32(_ShpWrt, _ShpStr.Length \ 2, -1)
					SupExtBinary.WriteInt32(_ShpWrt, 1000, 1)
					SupExtBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.X, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.Y, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.X, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Y, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MinPoint.Z, 1)
					SupExtBinary.WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Z, 1)
					SupExtBinary.WriteDouble(_ShpWrt, 0, 1)
					SupExtBinary.WriteDouble(_ShpWrt, 0, 1)
					_ShpWrt.Close()
					_ShpWrt = Nothing
					WriteIndex()
				End If

				If (_ShpStr IsNot Nothing) Then
					_ShpStr.Close()
					_ShpStr = Nothing
				End If

				If (_DbfRed IsNot Nothing) Then
					_DbfRed.Close()
					_DbfRed = Nothing
				End If

				If (_DbfWrt IsNot Nothing) Then
					' Appends the &H1A end byte after the last record, then goes back to offset 4
					' to store the record count.
					SupExtBinary.WriteByte(_DbfWrt, &H1A, 1)
					_DbfStr.Seek(4, IO.SeekOrigin.Begin)
					' The record count is the number of shapes written, so each WritePoint or
					' WritePoints call needs a matching WriteData call.
					SupExtBinary.WriteInt32(_DbfWrt, _CurInd, 1)
					_DbfWrt.Close()
					_DbfWrt = Nothing
				End If

				If (_DbfStr IsNot Nothing) Then
					_DbfStr.Close()
					_DbfStr = Nothing
				End If

				_PosLst.Clear()
				_ConLst.Clear()

			End If

		End If

		_Disposed = True

	End Sub

	' **************************************************
	' ** Echo Commands Read/Write Property
	' **************************************************

	Public Property EchoCmds() As Boolean
		Get
			EchoCmds = _EchoCmds
		End Get
		Set(ByVal Value As Boolean)
			_EchoCmds = Value
		End Set
	End Property

	' **************************************************
	' ** Error List Read Only Property
	' **************************************************

	Public ReadOnly Property ErrorList() As List(Of String)
		Get
			ErrorList = _ErrLst
		End Get
	End Property

	' **************************************************
	' ** Extents Read/Write Property
	' **************************************************

	Public Property Extents() As Extents3d
		Get
			Extents = _ExtBox
		End Get
		Set(ByVal Value As Extents3d)
			_ExtBox = Value
		End Set
	End Property

	' **************************************************
	' ** Field List Read Only Property
	' **************************************************

	Public ReadOnly Property FieldList() As List(Of SupExtDataTable.DataField)
		Get
			FieldList = _FldLst
		End Get
	End Property

	' **************************************************
	' ** Open a Shape File
	' **************************************************

	Public Sub Open(ByVal ShpFil As String)

		Dim ShpPos As Int32, ShpLen As Int32
		Dim RecInd As Int32, ConLen As Int32
		Dim MinPtX As Double, MinPtY As Double, MinPtZ As Double
		Dim MaxPtX As Double, MaxPtY As Double, MaxPtZ As Double
		Dim SttTim As Date, DbfFil As String

		' **************************************************
		' ** Shape File
		' **************************************************

		If (IO.File.Exists(ShpFil)) Then

			_ShpStr = New IO.FileStream(ShpFil, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
			_ShpRed = New IO.BinaryReader(_ShpStr)

			' Parsing happens only when the first big-endian integer is 9994; otherwise the
			' streams stay open and the index stays empty.
			If (SupExtBinary.ReadInt32(_ShpRed, True) = 9994) Then

				_ShpRed.BaseStream.Seek(24, IO.SeekOrigin.Begin)
				' The header length is in 16-bit words, so doubling it gives the byte position
				' where the record loop stops.
				ShpLen = SupExtBinary.ReadInt32(_ShpRed, True) * 2

				_ShpRed.BaseStream.Seek(32, IO.SeekOrigin.Begin)
				_ShpTyp = _ShpRed.ReadInt32()
				MinPtX = _ShpRed.ReadDouble()
				MinPtY = _ShpRed.ReadDouble()
				MaxPtX = _ShpRed.ReadDouble()
				MaxPtY = _ShpRed.ReadDouble()
				MinPtZ = _ShpRed.ReadDouble()
				MaxPtZ = _ShpRed.ReadDouble()

				' A small extent gets a much finer tolerance; for example X from -10 to 20 and Y
				' from 40 to 60 give sums of 30 and 100, both under 360.
				If (Math.Abs(MinPtX) + Math.Abs(MaxPtX) < 360) AndAlso
				   (Math.Abs(MinPtY) + Math.Abs(MaxPtY) < 360) Then
					_ErrDis = 0.000000000000001
				End If

				' FlatTypes holds the 2D type codes, whose Z range is forced to zero here.
				If (FlatTypes().Contains(_ShpTyp)) Then MinPtZ = 0 : MaxPtZ = 0
				Dim MinPnt As New Teigha.Geometry.Point3d(MinPtX, MinPtY, MinPtZ)
				Dim MaxPnt As New Teigha.Geometry.Point3d(MaxPtX, MaxPtY, MaxPtZ)
				_ExtBox = New Extents3d
				_ExtBox.AddPoint(MinPnt)
				_ExtBox.AddPoint(MaxPnt)
				' Skips the last header pair so the stream sits at byte 100, the first record
				' header.
				_ShpRed.ReadDouble()
				_ShpRed.ReadDouble()

				' **************************************************
				' ** Build Index
				' **************************************************

				SttTim = Now

				If (_EchoCmds) Then
					SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building Index ... ", False)
					SupGenSystem.DoEvents()
				End If

				RecInd = 1

				' Each record header is a big-endian record number followed by a content length in
				' words, which is doubled to bytes here.
				While _ShpStr.Position < ShpLen
					ShpPos = SupExtBinary.ReadInt32(_ShpRed, True)
					ConLen = SupExtBinary.ReadInt32(_ShpRed, True) * 2

					' A record is indexed only when its number matches the expected sequence of 1,
					' 2, 3 and so on; only then is its content skipped.
					If (ShpPos = RecInd) Then
						' Adding 4 skips the record's shape type integer, so ReadPoint and
						' ReadPoints seek straight to the coordinates or the bounding box.
						_PosLst.Add(_ShpStr.Position + 4)
						_ConLst.Add(ConLen)
						_ShpStr.Seek(ConLen, IO.SeekOrigin.Current)
					End If

					RecInd += 1
				End While

				If (_EchoCmds) Then
					SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building Index ... " &
					   Now.Subtract(SttTim).TotalSeconds.ToString("0.0000 Seconds"), True)
					SupGenSystem.DoEvents()
				End If

				' **************************************************
				' ** Data File
				' **************************************************

				DbfFil = IO.Path.ChangeExtension(ShpFil, ".dbf")

				If (IO.File.Exists(DbfFil)) Then

					_DbfStr = New IO.FileStream(DbfFil, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
					_DbfRed = New IO.BinaryReader(_DbfStr)

					_DbfStr.Seek(4, IO.SeekOrigin.Begin)
					' Reads the DBF record count into RecInd, which nothing later in this method
					' uses.
					RecInd = _DbfRed.ReadUInt32()

					Dim SupFil As New SupExtDataTable.DataField
					' The next two UInt16 values are the header length and the record length;
					' skipping 20 bytes then reaches the field descriptors at byte 32.
					Dim DbfOff As Int16 = _DbfRed.ReadUInt16()
					_RecLen = _DbfRed.ReadUInt16()

					_DbfStr.Seek(20, IO.SeekOrigin.Current)

					' Each descriptor is 32 bytes: an 11-byte name, a 1-byte type, 4 skipped
					' bytes, then length, decimals and 14 skipped bytes. A header length of 129
					' gives 129 \ 32 - 1 = 3 fields.
					For Ind As Int32 = 1 To DbfOff \ 32 - 1
						SupFil = New SupExtDataTable.DataField
						SupFil.FldNam = SupExtBinary.ReadString(_DbfRed, 11, True)
						SupFil.FldTyp = SupExtBinary.ReadString(_DbfRed, 1, True)
						_DbfStr.Seek(4, IO.SeekOrigin.Current)
						SupFil.FldLen = _DbfRed.ReadByte()
						SupFil.FldDec = _DbfRed.ReadByte()
						_DbfStr.Seek(14, IO.SeekOrigin.Current)
						_FldLst.Add(SupFil)
					Next

					' Skips the one-byte terminator that follows the descriptors.
					_DbfStr.Seek(1, IO.SeekOrigin.Current)

				End If

			End If

		End If

	End Sub

	' **************************************************
	' ** Read Data Record Method
	' **************************************************

	Public Function ReadData(ByVal RecInd As Int32) As Dictionary(Of String, String)

		Dim DatPos As Long
		Dim DatBuf() As Byte
		Dim DatStr As String

		ReadData = New Dictionary(Of String, String)

		If (_DbfRed IsNot Nothing) Then

			' RecInd is zero-based. The 1 skips the header terminator; for example, 2 fields, a
			' record length of 21 and record 3 give 32 + 64 + 63 + 1 = 160.
			DatPos = 32 + _FldLst.Count * 32 + RecInd * _RecLen + 1
			_DbfStr.Seek(DatPos, IO.SeekOrigin.Begin)

			DatBuf = _DbfRed.ReadBytes(_RecLen)
			DatStr = ""
			' Starts at 1 because the first byte of each record is the deletion flag.
			DatPos = 1

			For Each _SupFld As SupExtDataTable.DataField In _FldLst
				DatStr = System.Text.Encoding.UTF8.GetString(DatBuf, DatPos, _SupFld.FldLen).Trim()
				If (_SupFld.FldTyp = "F" AndAlso DatStr.ToUpper().Contains("E+")) Then DatStr = SupExtStrings.ToDouble(DatStr).ToString()
				' If two fields share a name, the first one's value is kept.
				If (Not ReadData.ContainsKey(_SupFld.FldNam)) Then ReadData.Add(_SupFld.FldNam, DatStr)
				DatPos += _SupFld.FldLen
			Next

		End If

	End Function

	' **************************************************
	' ** Read Point Method
	' **************************************************

	Public Function ReadPoint(ByVal PntInd As Int32) As Teigha.Geometry.Point3d

		Dim PntExt As Teigha.Geometry.Point3d

		' PntInd indexes _PosLst from zero. For shape types other than 1, 21 and 11, nothing is
		' assigned, so the default Point3d is returned.
		_ShpRed.BaseStream.Seek(_PosLst(PntInd), IO.SeekOrigin.Begin)

		' **************************************************
		' ** Read Point
		' **************************************************

		If (_ShpTyp = 1 Or _ShpTyp = 21) Then
			Dim PntX As Double = _ShpRed.ReadDouble()
			Dim PntY As Double = _ShpRed.ReadDouble()
			PntExt = New Teigha.Geometry.Point3d(PntX, PntY, 0)
			ReadPoint = PntExt
		ElseIf (_ShpTyp = 11) Then
			Dim PntX As Double = _ShpRed.ReadDouble()
			Dim PntY As Double = _ShpRed.ReadDouble()
			Dim PntZ As Double = _ShpRed.ReadDouble()
			PntExt = New Teigha.Geometry.Point3d(PntX, PntY, PntZ)
			ReadPoint = PntExt
		End If

	End Function

	' **************************************************
	' ** Read Points Method
	' **************************************************

	Public Function ReadPoints(ByVal RecInd As Int32) As List(Of List(Of Teigha.Geometry.Point3d))

		Dim PrtCnt As Int32, PntCnt As Int32, PrtDat As New List(Of Int32)
		Dim DatPtX As New List(Of Double), DatPtY As New List(Of Double), DatPtZ As New List(Of Double)
		Dim PntStr As Int32, PntCou As Int32, PntLst As List(Of Teigha.Geometry.Point3d)

		ReadPoints = New List(Of List(Of Teigha.Geometry.Point3d))

		_ShpRed.BaseStream.Seek(_PosLst(RecInd), IO.SeekOrigin.Begin)
		' Skips the 32-byte record bounding box, reaching the part count and the point count.
		_ShpRed.BaseStream.Seek(32, IO.SeekOrigin.Current)

		PrtCnt = _ShpRed.ReadInt32()
		PntCnt = _ShpRed.ReadInt32()

		' Records with more than 128 parts are rejected with an error entry and return an empty
		' list.
		If (PrtCnt < 129) Then

			' Each point needs at least 16 bytes, so a count that needs more bytes than the record
			' holds is rejected; CLng keeps the product from overflowing.
			If (PntCnt < 0 OrElse CLng(PntCnt) * 16 > _ConLst(RecInd)) Then
				_ErrLst.Add("Record: (" & RecInd & ") Number of Points (" & PntCnt & ")")
				Exit Function
			End If

			' **************************************************
			' ** Read Parts
			' **************************************************

			For Prt As Int32 = 0 To PrtCnt - 1
				PrtDat.Add(_ShpRed.ReadInt32())
			Next

			' Part offsets index into the point array, so any offset below 0 or above PntCnt stops
			' the read.
			If (PrtDat.Exists(Function(PrtOff) PrtOff < 0 OrElse PrtOff > PntCnt)) Then
				_ErrLst.Add("Record: (" & RecInd & ") Part Offset Out of Range")
				Exit Function
			End If

			' **************************************************
			' ** Read Points
			' **************************************************

			For Pnt As Int32 = 0 To PntCnt - 1
				DatPtX.Add(_ShpRed.ReadDouble())
				DatPtY.Add(_ShpRed.ReadDouble())
			Next

			' **************************************************
			' ** Read Z
			' **************************************************

			If (_ShpTyp = 10 Or _ShpTyp = 13 Or _ShpTyp = 15) Then
				' Only types 10, 13 and 15 read Z values, after skipping the 16-byte Z range;
				' every other type gets Z = 0.
				_ShpRed.BaseStream.Seek(16, IO.SeekOrigin.Current)
				For Pnt As Int32 = 0 To PntCnt - 1
					DatPtZ.Add(_ShpRed.ReadDouble())
				Next
			Else
				For Pnt As Int32 = 0 To PntCnt - 1
					DatPtZ.Add(0)
				Next
			End If

			For Prt As Int32 = 0 To PrtCnt - 1

				PntCou = 0
				PntStr = PrtDat(Prt)

				' Each part runs up to the next part's offset, and the last part runs to PntCnt.
				' Offsets {0, 4} with 7 points give parts of 4 and 3 points.
				If (Prt < PrtCnt - 1) Then
					PntCou = PrtDat(Prt + 1) - PrtDat(Prt)
				Else
					PntCou = PntCnt - PrtDat(Prt)
				End If

				' Parts with fewer than two points are dropped rather than returned.
				If (PntCou > 1) Then

					PntLst = New List(Of Teigha.Geometry.Point3d)

					For Pnt As Int32 = 0 To PntCou - 1
						Dim PntX As Double = DatPtX(PntStr + Pnt)
						Dim PntY As Double = DatPtY(PntStr + Pnt)
						Dim PntZ As Double = DatPtZ(PntStr + Pnt)
						PntLst.Add(New Teigha.Geometry.Point3d(PntX, PntY, PntZ))
					Next

					' Polylines pass False and polygons pass True to SupExtPoint3d.Closed, both
					' with the _ErrDis tolerance.
					Select Case _ShpTyp
						Case 3, 13, 23 : PntLst = SupExtPoint3d.Closed(PntLst, False, _ErrDis)
						Case 5, 15, 25 : PntLst = SupExtPoint3d.Closed(PntLst, True, _ErrDis)
					End Select

					ReadPoints.Add(PntLst)

				End If

			Next

		Else

			' Early exits record the reason in ErrorList and return whatever list exists so far.
			_ErrLst.Add("Record: (" & RecInd & ") Number of Parts (" & PrtCnt & ")")

		End If

	End Function

	' **************************************************
	' ** Type Read/Write Property
	' **************************************************

	Public Property Type() As ShapeSupport.ShapeType
		Get
			' Codes are grouped by geometry, so 2D, Z and other variants of the same geometry map
			' to one enum value.
			Select Case _ShpTyp
				Case 1, 11, 21 : Type = ShapeSupport.ShapeType.Point
				Case 3, 13, 23 : Type = ShapeSupport.ShapeType.Polyline
				Case 5, 15, 25 : Type = ShapeSupport.ShapeType.Polygon
				Case Else : Type = ShapeSupport.ShapeType.Null
			End Select
		End Get
		Set(ByVal Value As ShapeSupport.ShapeType)
			' Stores the enum's numeric value directly, without the elevation mapping that Create
			' applies.
			_ShpTyp = Value
		End Set
	End Property

	' **************************************************
	' ** Write Data Method
	' **************************************************

	Public Sub WriteData(ByVal DatDic As Dictionary(Of String, String))

		Dim DatStr As String = ""

		' The first call finishes the DBF header that Create began. Fields added after this point
		' never reach the header.
		If (Not _DbfHed) Then
			' Header length is 32 file-header bytes, plus 32 per field, plus 1 terminator byte; 3
			' fields give 129, which Open turns back into 3 fields.
			SupExtBinary.WriteInt16(_DbfWrt, _FldLst.Count * 32 + 33, 1)
			For Each SupFld As SupExtDataTable.DataField In _FldLst
				_RecLen += SupFld.FldLen
			Next
			' Adds the deletion-flag byte, so fields of 10 and 5 give a record length of 16.
			_RecLen += 1
			SupExtBinary.WriteInt16(_DbfWrt, _RecLen, 1)
			SupExtBinary.WriteByte(_DbfWrt, 0, 20)
			For Each SupFld As SupExtDataTable.DataField In _FldLst
				' Names are cut or NUL-padded to 10 characters and followed by a NUL, filling the
				' 11-byte name slot that Open reads.
				SupExtBinary.WriteString(_DbfWrt, SupFld.FldNam.PadRight(10, Chr(0)).Substring(0, 10) & Chr(0), 0, False)
				SupExtBinary.WriteString(_DbfWrt, SupFld.FldTyp.Substring(0, 1), 0, False)
				SupExtBinary.WriteByte(_DbfWrt, 0, 4)
				SupExtBinary.WriteByte(_DbfWrt, SupFld.FldLen, 1)
				SupExtBinary.WriteByte(_DbfWrt, SupFld.FldDec, 1)
				SupExtBinary.WriteByte(_DbfWrt, 0, 14)
			Next
			' Writes the terminator that Open and ReadData skip over.
			SupExtBinary.WriteString(_DbfWrt, Chr("&H0D"), 0, False)
			_DbfHed = True
		End If

		For Each SupFld As SupExtDataTable.DataField In _FldLst

			Dim DatVal As String = ""

			For Each DatKey As KeyValuePair(Of String, String) In DatDic
				' Keys match field names regardless of case, and the first match wins; a field
				' with no matching key is written as blanks.
				If (DatKey.Key.ToUpper() = SupFld.FldNam.ToUpper()) Then

					Select Case SupFld.FldTyp
						Case "C" : DatVal = DatKey.Value.Trim()
						' Float values are written with FldDec fixed decimals in invariant
						' culture, so 3.14159 with 2 decimals becomes "3.14".
						Case "F" : Dim DatNum As Double = SupExtStrings.ToDouble(DatKey.Value.Trim()) : DatVal = DatNum.ToString("F" & SupFld.FldDec, Globalization.CultureInfo.InvariantCulture)
						' Logical fields keep only the first character of the value.
						Case "L" : DatVal = DatKey.Value.Substring(0, 1)
						Case "N" : Dim DatNum As Integer = SupExtStrings.ToInteger(DatKey.Value.Trim()) : DatVal = DatNum.ToString()
						Case Else : DatVal = DatKey.Value.Trim()
					End Select

					Exit For

				End If
			Next

			' Values are cut or padded to exactly FldLen. Character fields are left-aligned and
			' others right-aligned, so "42" in an N field of length 5 becomes "   42".
			If (DatVal.Length > SupFld.FldLen) Then
				DatVal = DatVal.Substring(0, SupFld.FldLen)
			ElseIf (DatVal.Length < SupFld.FldLen) Then
				Dim AddStr As String = StrDup(SupFld.FldLen - DatVal.Length, " ")
				DatVal = IIf(SupFld.FldTyp = "C", DatVal & AddStr, AddStr & DatVal)
			End If

			DatStr += DatVal

		Next

		' The leading blank is the deletion flag, which is followed by the joined field values at
		' _RecLen - 1 bytes.
		SupExtBinary.WriteString(_DbfWrt, " ", 0, False)
		SupExtBinary.WriteString(_DbfWrt, DatStr, _RecLen - 1, False)

	End Sub

	' **************************************************
	' ** Write Index Method
	' **************************************************

	Public Sub WriteIndex()

		Dim IdxFil As String = IO.Path.ChangeExtension(_ShpStr.Name, ".shx")
		Dim IdxWrt As IO.BinaryWriter

		' **************************************************
		' ** Shape File
		' **************************************************

		IO.File.Delete(IdxFil)

		' The index header repeats the shape header layout; its length at offset 24 is patched
		' after the entries are written.
		IdxWrt = New IO.BinaryWriter(IO.File.Open(IdxFil, IO.FileMode.Create))
		SupExtBinary.WriteInt32(IdxWrt, 9994, -1)
		For Ind As Integer = 1 To 5 : SupExtBinary.WriteInt32(IdxWrt, 0, 1) : Next
		SupExtBinary.WriteInt32(IdxWrt, 0, 1)
		SupExtBinary.WriteInt32(IdxWrt, 1000, 1)
		SupExtBinary.WriteInt32(IdxWrt, _ShpTyp, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MinPoint.X, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MinPoint.Y, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MaxPoint.X, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MaxPoint.Y, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MinPoint.Z, 1)
		SupExtBinary.WriteDouble(IdxWrt, _ExtBox.MaxPoint.Z, 1)
		SupExtBinary.WriteDouble(IdxWrt, 0, 1)
		SupExtBinary.WriteDouble(IdxWrt, 0, 1)

		' Each 8-byte entry holds a record offset in words and a content length in words; a record
		' header at byte 100 is stored as 50. The offsets come from _PosLst, so this assumes
		' records were written by this instance.
		For Ind As Integer = 0 To _ConLst.Count - 1
			SupExtBinary.WriteInt32(IdxWrt, _PosLst(Ind) \ 2, -1)
			SupExtBinary.WriteInt32(IdxWrt, _ConLst(Ind), -1)
		Next

		' Length in words: 3 records give 100 + 24 = 124 bytes, which is stored as 62 via
		' EndianInteger.
		IdxWrt.BaseStream.Seek(24, IO.SeekOrigin.Begin)
		IdxWrt.Write(SupGenConvert.EndianInteger(IdxWrt.BaseStream.Length \ 2))
		IdxWrt.Close()

	End Sub

	' **************************************************
	' ** Write Point Method
	' **************************************************

	Public Sub WritePoint(ByVal PntLoc As Teigha.Geometry.Point3d)

		_CurInd += 1
		' Records the header offset before writing, so WriteIndex can point at the record number.
		_PosLst.Add(_ShpStr.Position)

		SupExtBinary.WriteInt32(_ShpWrt, _CurInd, -1)

		If (_ShpTyp = 1 Or _ShpTyp = 21) Then
			' Content length in words: a 4-byte type plus two doubles is 20 bytes, or 10 words;
			' the XYZ form is 28 bytes, or 14 words.
			SupExtBinary.WriteInt32(_ShpWrt, 10, -1)
			SupExtBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntLoc.X, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntLoc.Y, 1)
			_ConLst.Add(10)
		ElseIf (_ShpTyp = 11) Then
			SupExtBinary.WriteInt32(_ShpWrt, 14, -1)
			SupExtBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntLoc.X, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntLoc.Y, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntLoc.Z, 1)
			_ConLst.Add(14)
		End If

		_ExtBox.AddPoint(PntLoc)

	End Sub

	' **************************************************
	' ** Write Points Method
	' **************************************************

	Public Sub WritePoints(ByVal DatLst As List(Of List(Of Teigha.Geometry.Point3d)))

		Dim PntCou As Integer = 0, PntExt As New Extents3d
		Dim PrtArr As New List(Of Integer), PntArr As New List(Of Teigha.Geometry.Point3d)
		Dim ConLen As Integer

		' Flattens all parts into one point list; PrtArr holds each part's starting index, so
		' parts of 4 and 3 points give offsets {0, 4}.
		For Each PntLst As List(Of Teigha.Geometry.Point3d) In DatLst
			PrtArr.Add(PntCou)
			For Each PntLoc As Teigha.Geometry.Point3d In PntLst
				PntExt.AddPoint(PntLoc)
				PntArr.Add(PntLoc)
				PntCou += 1
			Next
		Next

		_CurInd += 1
		_PosLst.Add(_ShpStr.Position)

		SupExtBinary.WriteInt32(_ShpWrt, _CurInd, -1)

		Select Case _ShpTyp
			' Bytes are 44 (type, box and two counts), plus 4 per part, plus 16 per point, halved
			' to words; one part of 3 points gives (44 + 4 + 48) / 2 = 48.
			Case 3, 5 : ConLen = ((44 + PrtArr.Count * 4 + PntArr.Count * 16) / 2)
			' The Z form adds 32 bytes for the Z and M ranges and 16 more per point for Z and M
			' values; one part of 3 points gives (76 + 4 + 96) / 2 = 88.
			Case 13, 15 : ConLen = ((76 + PrtArr.Count * 4 + PntArr.Count * 32) / 2)
		End Select

		SupExtBinary.WriteInt32(_ShpWrt, ConLen, -1)
		SupExtBinary.WriteInt32(_ShpWrt, _ShpTyp, 1)
		SupExtBinary.WriteDouble(_ShpWrt, PntExt.MinPoint.X, 1)
		SupExtBinary.WriteDouble(_ShpWrt, PntExt.MinPoint.Y, 1)
		SupExtBinary.WriteDouble(_ShpWrt, PntExt.MaxPoint.X, 1)
		SupExtBinary.WriteDouble(_ShpWrt, PntExt.MaxPoint.Y, 1)
		SupExtBinary.WriteInt32(_ShpWrt, PrtArr.Count, 1)
		SupExtBinary.WriteInt32(_ShpWrt, PntArr.Count, 1)

		For Each PrtDat As Integer In PrtArr
			SupExtBinary.WriteInt32(_ShpWrt, PrtDat, 1)
		Next

		For Ind As Integer = 0 To PntArr.Count - 1
			_ShpWrt.Write(PntArr(Ind).X)
			_ShpWrt.Write(PntArr(Ind).Y)
		Next

		If (_ShpTyp = 13 Or _ShpTyp = 15) Then
			' After the XY data come the Z range and the Z values, then a zero M range and one
			' zero M value per point, matching the 32 bytes per point counted above.
			SupExtBinary.WriteDouble(_ShpWrt, PntExt.MinPoint.Z, 1)
			SupExtBinary.WriteDouble(_ShpWrt, PntExt.MaxPoint.Z, 1)

			For Ind As Integer = 0 To PntArr.Count - 1
				_ShpWrt.Write(PntArr(Ind).Z)
			Next

			SupExtBinary.WriteDouble(_ShpWrt, 0, 1)
			SupExtBinary.WriteDouble(_ShpWrt, 0, 1)

			For Ind As Integer = 0 To PntArr.Count - 1
				_ShpWrt.Write(0.0)
			Next
		End If

		' The content length and the file extents are updated only after the record has been
		' written; the record's own box comes from PntExt.
		_ConLst.Add(ConLen)
		_ExtBox.AddExtents(PntExt)

	End Sub

	' **************************************************
	' ** Flat Z Types Method
	' **************************************************

	Private Function FlatTypes() As List(Of Int32)
		' Type codes whose Z range Open resets to zero.
		Return New List(Of Int32)({1, 3, 5, 5})
	End Function

	Private Sub Dispose() Implements IDisposable.Dispose
		' Runs the cleanup, which finishes the headers and the index, and skips finalization.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
