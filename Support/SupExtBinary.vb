Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' Binary records of file formats (shape/dbf, grids, TIN and point cloud files). Writers take a
''' count: its size is how many times the value is written (WriteByte(Wtr, 0, 100) writes the
''' 100 header bytes), a negative count writes the value big-endian (the shape file code 9994
''' and record headers). Readers take BigEnd for big-endian fields.
''' </summary>
Public Module SupExtBinary

#Region "Helpers"

    ' One byte per character (Latin-1), as the fixed text fields of these formats expect.
    Private ReadOnly BytEnc As Encoding = Encoding.GetEncoding(28591)

    ' Writes the bytes Count times, reversed when Count is negative.
    Private Sub WriteBytes(ByVal BinWrt As BinaryWriter, ByVal BytAry As Byte(), ByVal Count As Integer)
        If Count < 0 Then Array.Reverse(BytAry)
        For RepIdx As Integer = 1 To Math.Abs(Count)
            BinWrt.Write(BytAry)
        Next
    End Sub

    ' Reads ByteCount bytes, reversed when big-endian.
    Private Function ReadBytes(ByVal BinRdr As BinaryReader, ByVal ByteCount As Integer, ByVal BigEnd As Boolean) As Byte()
        Dim BytAry As Byte() = BinRdr.ReadBytes(ByteCount)
        If BytAry.Length < ByteCount Then Throw New EndOfStreamException
        If BigEnd Then Array.Reverse(BytAry)
        Return BytAry
    End Function

#End Region

#Region "Write"

    Public Sub WriteByte(ByVal BinWrt As BinaryWriter, ByVal ValNum As Byte, ByVal Count As Integer)
        WriteBytes(BinWrt, New Byte() {ValNum}, Count)
    End Sub

    ' The 16-bit writers keep the low two bytes, so header sums given as Integer and colours
    ' up to 65535 both fit.
    Public Sub WriteShort(ByVal BinWrt As BinaryWriter, ByVal ValNum As Integer, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(CUShort(ValNum And &HFFFF)), Count)
    End Sub

    Public Sub WriteInt16(ByVal BinWrt As BinaryWriter, ByVal ValNum As Integer, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(CUShort(ValNum And &HFFFF)), Count)
    End Sub

    Public Sub WriteUShort(ByVal BinWrt As BinaryWriter, ByVal ValNum As UShort, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteUInt16(ByVal BinWrt As BinaryWriter, ByVal ValNum As UShort, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteInt32(ByVal BinWrt As BinaryWriter, ByVal ValNum As Integer, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteUInt32(ByVal BinWrt As BinaryWriter, ByVal ValNum As UInteger, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteUInt64(ByVal BinWrt As BinaryWriter, ByVal ValNum As ULong, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteSingle(ByVal BinWrt As BinaryWriter, ByVal ValNum As Single, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    Public Sub WriteDouble(ByVal BinWrt As BinaryWriter, ByVal ValNum As Double, ByVal Count As Integer)
        WriteBytes(BinWrt, BitConverter.GetBytes(ValNum), Count)
    End Sub

    ''' <summary>Writes the characters one byte each (no length prefix). FldLen 0 writes the text as
    ''' it is; otherwise it is cut or padded with NULs to FldLen bytes ("CL3_0.7" in a 32-byte
    ''' header field). NulEnd adds a terminating NUL.</summary>
    Public Sub WriteString(ByVal BinWrt As BinaryWriter, ByVal TxtStr As String, ByVal FldLen As Integer, ByVal NulEnd As Boolean)
        If TxtStr Is Nothing Then TxtStr = ""
        Dim BytAry As Byte() = BytEnc.GetBytes(TxtStr)
        If FldLen > 0 AndAlso BytAry.Length <> FldLen Then Array.Resize(BytAry, FldLen)
        BinWrt.Write(BytAry)
        If NulEnd Then BinWrt.Write(CByte(0))
    End Sub

#End Region

#Region "Read"

    <Extension>
    Public Function ReadInt32(ByVal BinRdr As BinaryReader, ByVal BigEnd As Boolean) As Integer
        Return BitConverter.ToInt32(ReadBytes(BinRdr, 4, BigEnd), 0)
    End Function

    <Extension>
    Public Function ReadDouble(ByVal BinRdr As BinaryReader, ByVal BigEnd As Boolean) As Double
        Return BitConverter.ToDouble(ReadBytes(BinRdr, 8, BigEnd), 0)
    End Function

    ''' <summary>Reads a fixed field of FldLen bytes as text; NulCut ends it at the first NUL
    ''' (the 11-byte field names of a dbf header).</summary>
    Public Function ReadString(ByVal BinRdr As BinaryReader, ByVal FldLen As Integer, ByVal NulCut As Boolean) As String
        Dim BytAry As Byte() = BinRdr.ReadBytes(Math.Max(0, FldLen))
        Dim TxtStr As String = BytEnc.GetString(BytAry)
        If NulCut Then
            Dim NulPos As Integer = TxtStr.IndexOf(ControlChars.NullChar)
            If NulPos > -1 Then TxtStr = TxtStr.Substring(0, NulPos)
        End If
        Return TxtStr
    End Function

#End Region

End Module
