' Reads and writes lidar point clouds through the LASzip library and an external packing tool.
' LidarReader opens a LAS/LAZ file, takes the extents, version and point count from its header,
' and then returns one point per GetPoint or GetRecord call until that count is reached.
' LidarWriter buffers points as comma-separated lines in a temporary text file. SaveAs passes that
' file to a tool unpacked into the temp folder, which writes the LAZ output. LidarConverter runs
' the same tool to re-encode an existing file.
#Region "Imports directives"
Imports BrxDbEnt = Teigha.BoundaryRepresentation
Imports BrxGeo = Teigha.Geometry
Imports BrxDbo = Teigha.DatabaseServices
Imports BrxCom = Teigha.Colors
Imports System.Drawing
Imports System.IO
Imports System.Globalization
#End Region

#Region "LidarTypes Namespace"
#Region "LidarReader Class"
''' <summary>
''' The Easting, Northing, Elevation, Classification, Intensity and Color properties hold the point
''' from the last GetPoint call; GetRecord leaves them unchanged.
''' </summary>
Public Class LidarReader
	Implements IDisposable

#Region "Constructors"
Public Sub New()
End Sub
#End Region

#Region "Descructors"
Private Disposed As Boolean = False
''' <summary>
''' Closes the LASzip reader only while a file is still open, so disposing after Close does nothing
''' more.
''' </summary>
Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
	If Not Me.Disposed Then
		If Disposing Then
			If _LazObj IsNot Nothing Then Close()
		End If
	End If
	Disposed = True
End Sub
Public Sub Dispose() Implements IDisposable.Dispose
	Dispose(True)
	GC.SuppressFinalize(Me)
End Sub
#End Region

#Region "Private Backing Fields"
Private _LazObj As LASzip.Net.laszip = Nothing
Private _PntCnt As UInt32 = 0
''' <summary>
''' One-based index of the next point to read. Open sets it to 1 and each read adds one, so reads
''' stop once it passes the point count.
''' </summary>
Private _PntInd As UInt32 = 0
Private _CrdArr(2) As Double
''' <summary>
''' This is never reset, so opening a second file on the same reader widens these extents to cover
''' both headers.
''' </summary>
Private _FilExt As New BrxDbo.Extents3d
Private _FilVer As Version
Private _PntNor As Double = 0
Private _PntEas As Double = 0
Private _PntElv As Double = 0
Private _PntCla As Int32 = 0
Private _PntInt As Int16 = 0
Private _PntCol As Color
#End Region

#Region "Public Interface"

''' <summary>
''' Reads the next point into the private fields and advances the index. GetRecord uses the same
''' index, so mixing the two calls splits the points between them. After the last point it returns
''' without changing any field.
''' </summary>
Public Sub GetPoint()
	If (_PntInd > _PntCnt) Then Exit Sub
	_LazObj.read_point()
	_LazObj.get_coordinates(_CrdArr)
	_PntEas = _CrdArr(0)
	_PntNor = _CrdArr(1)
	_PntElv = _CrdArr(2)
	_PntCla = _LazObj.point.classification
	' Intensities above 1024 are divided by 1024 and rounded into Int16. For example, 65535 / 1024
	' = 63.999, which becomes 64; values of 1024 or less pass through unchanged.
	If _LazObj.point.intensity > 1024 Then
		_PntInt = _LazObj.point.intensity / 1024
	Else
		_PntInt = _LazObj.point.intensity
	End If
	Dim txClr As UShort() = _LazObj.point.rgb
	' If any channel is above 255, all three are divided by 256 together so their ratios hold. For
	' example, 65535 \ 256 gives 255.
	If txClr(0) > 255 OrElse txClr(1) > 255 OrElse txClr(2) > 255 Then
		txClr(0) \= 256
		txClr(1) \= 256
		txClr(2) \= 256
	End If
	_PntCol = Color.FromArgb(txClr(0), txClr(1), txClr(2))
	_PntInd += 1
End Sub

''' <summary>
''' Returns a new CloudPoint instead of filling the fields, with the raw intensity and the same
''' colour scaling as GetPoint. After the end it returns a CloudPoint with nothing read into it.
''' </summary>
Public Function GetRecord() As CloudSupport.CloudPoint
	Dim tmpPnt As New CloudSupport.CloudPoint
	If (_PntInd > _PntCnt) Then Return tmpPnt
	_LazObj.read_point()
	_LazObj.get_coordinates(_CrdArr)
	tmpPnt.X = _CrdArr(0)
	tmpPnt.Y = _CrdArr(1)
	tmpPnt.Z = _CrdArr(2)
	tmpPnt.C = _LazObj.point.classification
	tmpPnt.I = _LazObj.point.intensity
	Dim txClr As UShort() = _LazObj.point.rgb
	If txClr(0) > 255 OrElse txClr(1) > 255 OrElse txClr(2) > 255 Then
		txClr(0) \= 256
		txClr(1) \= 256
		txClr(2) \= 256
	End If
	tmpPnt.R = txClr(0)
	tmpPnt.G = txClr(1)
	tmpPnt.B = txClr(2)
	_PntInd += 1
	Return tmpPnt
End Function

Public ReadOnly Property Classification As Int32
	Get
		Return _PntCla
	End Get
End Property

Public Sub Close()
	_LazObj.close_reader()
	_LazObj = Nothing
End Sub

Public ReadOnly Property Color As Color
	Get
		Return _PntCol
	End Get
End Property

Public ReadOnly Property Easting As Double
	Get
		Return _PntEas
	End Get
End Property

Public ReadOnly Property Elevation As Double
	Get
		Return _PntElv
	End Get
End Property

Public ReadOnly Property Extents As BrxDbo.Extents3d
	Get
		Return _FilExt
	End Get
End Property

Public ReadOnly Property Intensity As Int16
	Get
		Return _PntInt
	End Get
End Property

Public ReadOnly Property Northing As Double
	Get
		Return _PntNor
	End Get
End Property

''' <summary>
''' Closes any earlier file first, then reads only header data; no point is read until GetPoint or
''' GetRecord. Returns False when the header reports no points.
''' </summary>
Public Function Open(ByVal LazFil As String) As Boolean
	If _LazObj IsNot Nothing Then Close()
	_LazObj = New LASzip.Net.laszip
	_LazObj.open_reader(LazFil, Nothing)
	Dim Min3d As New BrxGeo.Point3d(_LazObj.header.min_x, _LazObj.header.min_y, _LazObj.header.min_z)
	Dim Max3d As New BrxGeo.Point3d(_LazObj.header.max_x, _LazObj.header.max_y, _LazObj.header.max_z)
	_FilExt.AddExtents(New BrxDbo.Extents3d(Min3d, Max3d))
	_FilVer = New Version(_LazObj.header.version_major, _LazObj.header.version_minor)
	_PntCnt = _LazObj.header.number_of_point_records
	' LAS 1.4 files may leave the legacy 32-bit count at zero and store the total only in the
	' extended count, so that value is used instead.
	If _PntCnt = 0 Then _PntCnt = _LazObj.header.extended_number_of_point_records
	_PntInd = 1
	Return (_PntCnt > 0)
End Function

Public ReadOnly Property PointCount As UInt32
	Get
		Return _PntCnt
	End Get
End Property

Public ReadOnly Property Version As Version
	Get
		Return _FilVer
	End Get
End Property

#End Region

End Class
#End Region

#Region "LidarWriter Class"
''' <summary>
''' Collects points as text lines and builds a LAZ file only in SaveAs; Abort and Dispose delete the
''' temporary file instead.
''' </summary>
Public Class LidarWriter
	Implements IDisposable

	''' <summary>
	''' Ends writing without producing output. The stream is closed before the delete because an
	''' open writer keeps the file locked.
	''' </summary>
	Public Sub Abort()
		_TarStr.Close()
		_TarStr.Dispose()
		File.Delete(_TmpFil)
	End Sub

	''' <summary>
	''' Each new writer uses its own uniquely named file in the temp folder.
	''' </summary>
	Public Sub New()
		_BegTim = Now
		' A GUID without hyphens gives each writer its own temporary file, so several writers can
		' run at once.
		_TmpFil = Path.GetTempPath() & Guid.NewGuid().ToString("N") & ".txt"
		_TarStr = New StreamWriter(_TmpFil, False, System.Text.Encoding.Default)
		' _CmdEch still holds its initial True here, so this message always appears, even if
		' CommandEcho is set to False later.
		If _CmdEch Then
			SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Storing Lidar Points ... ", False)
			SupGenSystem.DoEvents()
		End If
	End Sub

#Region "Descructors"
	Private Disposed As Boolean = False
	Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
		If Not Me.Disposed Then
			If Disposing Then
				If _TarStr IsNot Nothing Then _TarStr.Dispose()
				' Deleting a missing file does not throw, so this still works after SaveAs or
				' Abort has removed the file.
				If _TmpFil <> "" Then File.Delete(_TmpFil)
			End If
		End If
		Disposed = True
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

#Region "Private Backing Fields"
	Private _TmpFil As String = ""
	Private _HasCol As Boolean = False
	Private _HasInt As Boolean = False
	Private _TarStr As StreamWriter = Nothing
	Private _PntCnt As UInt32 = 0
	Private _PntNor As Double = 0
	Private _PntEas As Double = 0
	Private _PntElv As Double = 0
	Private _PntCla As Int32 = 0
	Private _PntInt As Int16 = 0
	Private _PntCol As Color
	Private _CmdEch As Boolean = True
	Private _BegTim As Date = Nothing
#End Region

#Region "Public Interface"

	''' <summary>
	''' Writes the values last given to SetPoint, SetClass, SetIntensity and SetColor. These are not
	''' cleared, so a value that is not set again repeats from the previous point. The invariant
	''' culture keeps a dot as the decimal separator, so commas only separate fields. The column
	''' order matches the parse string built in SaveAs.
	''' </summary>
	Public Sub AddPoint()
		If Not _HasInt AndAlso Not _HasCol Then
			_TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", _PntEas, _PntNor, _PntElv, _PntCla))
		ElseIf Not _HasInt AndAlso _HasCol Then
			_TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6}", _PntEas, _PntNor, _PntElv, _PntCla, _PntCol.R, _PntCol.G, _PntCol.B))
		ElseIf _HasInt AndAlso Not _HasCol Then
			_TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", _PntEas, _PntNor, _PntElv, _PntInt, _PntCla))
		ElseIf _HasInt AndAlso _HasCol Then
			_TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7}", _PntEas, _PntNor, _PntElv, _PntInt, _PntCla, _PntCol.R, _PntCol.G, _PntCol.B))
		End If
		_PntCnt += 1
	End Sub

	Public Property CommandEcho As Boolean
		Get
			Return _CmdEch
		End Get
		Set(ByVal value As Boolean)
			_CmdEch = value
		End Set
	End Property

	Public Property HasColor As Boolean
		Get
			Return _HasCol
		End Get
		Set(ByVal value As Boolean)
			_HasCol = value
		End Set
	End Property

	Public Property HasIntensity As Boolean
		Get
			Return _HasInt
		End Get
		Set(ByVal value As Boolean)
			_HasInt = value
		End Set
	End Property

	Public ReadOnly Property PointCount As UInt32
		Get
			Return _PntCnt
		End Get
	End Property

	Public Sub SetClass(ByVal PntCla As Int32)
		_PntCla = PntCla
	End Sub

	Public Sub SetColor(ByVal PntCol As Color)
		_PntCol = PntCol
	End Sub

	Public Sub SetColor(ByVal R As Int32, ByVal G As Int32, ByVal B As Int32)
		_PntCol = Color.FromArgb(255, R, G, B)
	End Sub

	Public Sub SetIntensity(ByVal PntInt As Int16)
		_PntInt = PntInt
	End Sub

	Public Sub SetPoint(ByVal PntEas As Double, ByVal PntNor As Double, ByVal PntElv As Double)
		_PntNor = PntNor
		_PntEas = PntEas
		_PntElv = PntElv
	End Sub

	''' <summary>
	''' Closes the text buffer, so AddPoint cannot follow. It then runs the packer and returns
	''' whether the LAZ file now exists.
	''' </summary>
	Public Function SaveAs(ByVal LazFil As String) As Boolean
		_TarStr.Close()
		_TarStr.Dispose()
		If _CmdEch Then
			SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Storing Lidar Points ... " & Now.Subtract(_BegTim).TotalSeconds.ToString("0.0000 Seconds"), True)
			SupGenSystem.DoEvents()
		End If
		' Remove The Lidar Files In Case They Already Exist
		File.Delete(LazFil)
		Dim TmpBeg As Date = Now()
		' Builds the column layout from the same flags AddPoint used. For example, with both flags
		' set it gives xyzicRGB, matching lines written as x,y,z,i,c,R,G,B.
		Dim ColStr As String = IIf(_HasInt, "xyzic", "xyzc")
		If _HasCol Then ColStr &= "RGB"
		If _CmdEch Then
			SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Packing LAZ File ... ", False)
			SupGenSystem.DoEvents()
		End If
		Dim ExeFil As String = Path.GetTempPath() & "LasZipCli.exe"
		' Unpacks the packer executable from the bundled archive into the temp folder before each
		' use; it is deleted again once packing ends.
		GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", Path.GetFileName(ExeFil), Path.GetTempPath)
		' Setup the process to execute the packer
		Using NewPro As New Process()
			With NewPro
				.StartInfo.UseShellExecute = False
				.StartInfo.RedirectStandardOutput = True
				.StartInfo.CreateNoWindow = True
				.StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(_TmpFil, Chr(34)) & " -o " & SupExtStrings.InQuotes(LazFil, Chr(34)) & " -iparse " & ColStr
				.StartInfo.FileName = ExeFil
				.Start()
				' Reading standard output to the end before WaitForExit keeps the tool from
				' blocking on a full output pipe.
				.StandardOutput.ReadToEnd()
				.WaitForExit()
			End With
		End Using
		If _CmdEch Then
			SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Packing LAZ File ... " & Now.Subtract(TmpBeg).TotalSeconds.ToString("0.0000 Seconds"), True)
			SupGenSystem.DoEvents()
		End If
		' Remove The Temporary Xyz File
		File.Delete(_TmpFil)
		' Remove The Temporary Exe File
		File.Delete(ExeFil)
		Return File.Exists(LazFil)
	End Function

#End Region

End Class
#End Region

#Region "LidarConverter Module"
Public Module LidarConverter
	''' <summary>
	''' Re-encodes SrcFil into TarFil with the bundled tool and the -compatible switch, and blocks
	''' until the tool exits. No result is checked or returned.
	''' </summary>
	Public Sub ProcessFile(ByVal SrcFil As String, ByVal TarFil As String)
		' Create The Conversion Executable
		Dim ExeFil As String = Path.GetTempPath() & "LasZipCli.exe"
		GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin", Path.GetFileName(ExeFil), Path.GetTempPath)
		' Setup the process to execute the converter
		Using NewPro As New Process()
			With NewPro
				.StartInfo.UseShellExecute = False
				.StartInfo.RedirectStandardOutput = True
				.StartInfo.CreateNoWindow = True
				.StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(SrcFil, Chr(34)) & " -compatible -o " & SupExtStrings.InQuotes(TarFil, Chr(34))
				.StartInfo.FileName = ExeFil
				.Start()
				.StandardOutput.ReadToEnd()
				.WaitForExit()
			End With
		End Using
		' Remove The Conversion Executable
		File.Delete(ExeFil)
	End Sub
End Module
#End Region
#End Region
