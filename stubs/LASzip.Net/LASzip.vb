' Stand-in for the LASzip.Net library (LAS/LAZ point cloud files), written from the plug-in's
' calls. It reads and writes plain LAS 1.2 files (point formats 0 to 3; 1.4 files with formats 6
' to 8 are read too). Compression is not available here: a file asked to be written compressed is
' written as plain LAS, and a compressed file cannot be opened (open_reader returns 1).
Imports System.IO

Namespace LASzip.Net

    Public Class laszip_vlr
        Public reserved As UShort
        Public user_id As Byte() = New Byte(15) {}
        Public record_id As UShort
        Public record_length_after_header As UShort
        Public description As Byte() = New Byte(31) {}
        Public data As Byte() = New Byte() {}
    End Class

    Public Class laszip_header
        Public file_source_ID As UShort
        Public global_encoding As UShort
        Public version_major As Byte = 1
        Public version_minor As Byte = 2
        Public system_identifier As Byte() = New Byte(31) {}
        Public generating_software As Byte() = New Byte(31) {}
        Public file_creation_day As UShort
        Public file_creation_year As UShort
        Public header_size As UShort = 227
        Public offset_to_point_data As UInteger = 227
        Public number_of_variable_length_records As UInteger
        Public point_data_format As Byte = 2
        Public point_data_record_length As UShort = 26
        Public number_of_point_records As UInteger
        Public number_of_points_by_return As UInteger() = New UInteger(4) {}
        Public x_scale_factor As Double = 0.01
        Public y_scale_factor As Double = 0.01
        Public z_scale_factor As Double = 0.01
        Public x_offset As Double
        Public y_offset As Double
        Public z_offset As Double
        Public max_x As Double
        Public min_x As Double
        Public max_y As Double
        Public min_y As Double
        Public max_z As Double
        Public min_z As Double
        Public extended_number_of_point_records As ULong
        Public vlrs As New List(Of laszip_vlr)
    End Class

    Public Class laszip_point
        Public X As Integer
        Public Y As Integer
        Public Z As Integer
        Public intensity As UShort
        Public return_number As Byte = 1
        Public number_of_returns As Byte = 1
        Public classification As Byte
        Public scan_angle_rank As SByte
        Public user_data As Byte
        Public point_source_ID As UShort
        Public gps_time As Double
        Public rgb As UShort() = New UShort(3) {}
    End Class

    ''' <summary>One file open for reading or writing, with its header and current point.</summary>
    Public Class laszip
        Public header As New laszip_header()
        Public point As New laszip_point()
        Private m_Rdr As BinaryReader
        Private m_Wrt As BinaryWriter
        Private m_Cnt As ULong

        ''' <summary>Resets the header and point for a new file; 0 on success.</summary>
        Public Function clean() As Integer
            header = New laszip_header()
            point = New laszip_point()
            Return 0
        End Function

        Public Function open_reader(file_name As String, ByRef is_compressed As Boolean) As Integer
            Try
                m_Rdr = New BinaryReader(File.OpenRead(file_name))
                Dim Sig = New String(m_Rdr.ReadChars(4))
                If Sig <> "LASF" Then
                    m_Rdr.Close()
                    Return 1
                End If
                Dim Hdr As New laszip_header()
                Hdr.file_source_ID = m_Rdr.ReadUInt16()
                Hdr.global_encoding = m_Rdr.ReadUInt16()
                m_Rdr.ReadBytes(16)
                Hdr.version_major = m_Rdr.ReadByte()
                Hdr.version_minor = m_Rdr.ReadByte()
                Hdr.system_identifier = m_Rdr.ReadBytes(32)
                Hdr.generating_software = m_Rdr.ReadBytes(32)
                Hdr.file_creation_day = m_Rdr.ReadUInt16()
                Hdr.file_creation_year = m_Rdr.ReadUInt16()
                Hdr.header_size = m_Rdr.ReadUInt16()
                Hdr.offset_to_point_data = m_Rdr.ReadUInt32()
                Hdr.number_of_variable_length_records = m_Rdr.ReadUInt32()
                Dim FmtByt = m_Rdr.ReadByte()
                ' The top bits of the format mark a compressed file.
                is_compressed = (FmtByt And &HC0) <> 0
                If is_compressed Then
                    m_Rdr.Close()
                    Return 1
                End If
                Hdr.point_data_format = FmtByt
                Hdr.point_data_record_length = m_Rdr.ReadUInt16()
                Hdr.number_of_point_records = m_Rdr.ReadUInt32()
                For i = 0 To 4
                    Hdr.number_of_points_by_return(i) = m_Rdr.ReadUInt32()
                Next
                Hdr.x_scale_factor = m_Rdr.ReadDouble() : Hdr.y_scale_factor = m_Rdr.ReadDouble() : Hdr.z_scale_factor = m_Rdr.ReadDouble()
                Hdr.x_offset = m_Rdr.ReadDouble() : Hdr.y_offset = m_Rdr.ReadDouble() : Hdr.z_offset = m_Rdr.ReadDouble()
                Hdr.max_x = m_Rdr.ReadDouble() : Hdr.min_x = m_Rdr.ReadDouble()
                Hdr.max_y = m_Rdr.ReadDouble() : Hdr.min_y = m_Rdr.ReadDouble()
                Hdr.max_z = m_Rdr.ReadDouble() : Hdr.min_z = m_Rdr.ReadDouble()
                Hdr.extended_number_of_point_records = Hdr.number_of_point_records
                If Hdr.version_minor >= 4 AndAlso Hdr.header_size >= 375 Then
                    ' LAS 1.4: waveform start, EVLR start and count, then the 64-bit counts.
                    m_Rdr.BaseStream.Position = 247
                    Dim ExtCnt = m_Rdr.ReadUInt64()
                    If Hdr.number_of_point_records = 0 Then Hdr.extended_number_of_point_records = ExtCnt
                End If
                m_Rdr.BaseStream.Position = Hdr.header_size
                For VlrIdx As UInteger = 1 To Hdr.number_of_variable_length_records
                    Dim Vlr As New laszip_vlr()
                    Vlr.reserved = m_Rdr.ReadUInt16()
                    Vlr.user_id = m_Rdr.ReadBytes(16)
                    Vlr.record_id = m_Rdr.ReadUInt16()
                    Vlr.record_length_after_header = m_Rdr.ReadUInt16()
                    Vlr.description = m_Rdr.ReadBytes(32)
                    Vlr.data = m_Rdr.ReadBytes(Vlr.record_length_after_header)
                    Hdr.vlrs.Add(Vlr)
                Next
                m_Rdr.BaseStream.Position = Hdr.offset_to_point_data
                header = Hdr
                m_Cnt = 0
                Return 0
            Catch ex As Exception
                If m_Rdr IsNot Nothing Then m_Rdr.Close()
                Return 1
            End Try
        End Function

        ''' <summary>Reads the next point record into point; 0 on success.</summary>
        Public Function read_point() As Integer
            If m_Rdr Is Nothing Then Return 1
            Try
                Dim BegPos = m_Rdr.BaseStream.Position
                Dim Fmt = header.point_data_format
                point.X = m_Rdr.ReadInt32() : point.Y = m_Rdr.ReadInt32() : point.Z = m_Rdr.ReadInt32()
                point.intensity = m_Rdr.ReadUInt16()
                Dim HasRgb As Boolean
                If Fmt >= 6 Then
                    Dim RetByt = m_Rdr.ReadByte()
                    point.return_number = CByte(RetByt And 15)
                    point.number_of_returns = CByte(RetByt >> 4)
                    m_Rdr.ReadByte()
                    point.classification = m_Rdr.ReadByte()
                    point.user_data = m_Rdr.ReadByte()
                    m_Rdr.ReadInt16()
                    point.point_source_ID = m_Rdr.ReadUInt16()
                    point.gps_time = m_Rdr.ReadDouble()
                    HasRgb = Fmt = 7 OrElse Fmt = 8
                Else
                    Dim RetByt = m_Rdr.ReadByte()
                    point.return_number = CByte(RetByt And 7)
                    point.number_of_returns = CByte((RetByt >> 3) And 7)
                    point.classification = CByte(m_Rdr.ReadByte() And 31)
                    point.scan_angle_rank = m_Rdr.ReadSByte()
                    point.user_data = m_Rdr.ReadByte()
                    point.point_source_ID = m_Rdr.ReadUInt16()
                    If Fmt = 1 OrElse Fmt = 3 Then point.gps_time = m_Rdr.ReadDouble()
                    HasRgb = Fmt = 2 OrElse Fmt = 3
                End If
                If HasRgb Then
                    point.rgb(0) = m_Rdr.ReadUInt16() : point.rgb(1) = m_Rdr.ReadUInt16() : point.rgb(2) = m_Rdr.ReadUInt16()
                End If
                m_Rdr.BaseStream.Position = BegPos + header.point_data_record_length
                m_Cnt += 1UL
                Return 0
            Catch ex As EndOfStreamException
                Return 1
            End Try
        End Function

        ''' <summary>The current point's coordinates, scaled and offset as the header says.</summary>
        Public Function get_coordinates(coordinates As Double()) As Integer
            coordinates(0) = point.X * header.x_scale_factor + header.x_offset
            coordinates(1) = point.Y * header.y_scale_factor + header.y_offset
            coordinates(2) = point.Z * header.z_scale_factor + header.z_offset
            Return 0
        End Function

        Public Function set_coordinates(coordinates As Double()) As Integer
            point.X = CInt(Math.Round((coordinates(0) - header.x_offset) / header.x_scale_factor))
            point.Y = CInt(Math.Round((coordinates(1) - header.y_offset) / header.y_scale_factor))
            point.Z = CInt(Math.Round((coordinates(2) - header.z_offset) / header.z_scale_factor))
            Return 0
        End Function

        Public Function close_reader() As Integer
            If m_Rdr IsNot Nothing Then m_Rdr.Close()
            m_Rdr = Nothing
            Return 0
        End Function

        ''' <summary>Opens a LAS 1.2 file with point format 2 (colour); compression is not available.</summary>
        Public Function open_writer(file_name As String, compress As Boolean) As Integer
            Try
                m_Wrt = New BinaryWriter(File.Create(file_name))
                Dim Hdr = header
                ' Whatever the header holds, this stub writes a LAS 1.2 header with point format
                ' 2, a 26-byte record and no variable-length records, and it rewrites those fields
                ' in header itself; LASzip.Net writes the version, point format, record length and
                ' VLRs that the header gives.
                Hdr.version_major = 1 : Hdr.version_minor = 2
                Hdr.header_size = 227 : Hdr.offset_to_point_data = 227
                Hdr.number_of_variable_length_records = 0
                Hdr.point_data_format = 2 : Hdr.point_data_record_length = 26
                m_Wrt.Write("LASF".ToCharArray())
                m_Wrt.Write(Hdr.file_source_ID) : m_Wrt.Write(Hdr.global_encoding)
                m_Wrt.Write(New Byte(15) {})
                m_Wrt.Write(Hdr.version_major) : m_Wrt.Write(Hdr.version_minor)
                m_Wrt.Write(Fixed(Hdr.system_identifier, 32)) : m_Wrt.Write(Fixed(Hdr.generating_software, 32))
                m_Wrt.Write(Hdr.file_creation_day) : m_Wrt.Write(Hdr.file_creation_year)
                m_Wrt.Write(Hdr.header_size) : m_Wrt.Write(Hdr.offset_to_point_data)
                m_Wrt.Write(Hdr.number_of_variable_length_records)
                m_Wrt.Write(Hdr.point_data_format) : m_Wrt.Write(Hdr.point_data_record_length)
                m_Wrt.Write(Hdr.number_of_point_records)
                ' Only the first return count is written, and it is set to the whole point count;
                ' the rest are written as 0. LASzip.Net writes the header's
                ' number_of_points_by_return as given.
                For i = 0 To 4
                    m_Wrt.Write(If(i = 0, Hdr.number_of_point_records, 0UI))
                Next
                m_Wrt.Write(Hdr.x_scale_factor) : m_Wrt.Write(Hdr.y_scale_factor) : m_Wrt.Write(Hdr.z_scale_factor)
                m_Wrt.Write(Hdr.x_offset) : m_Wrt.Write(Hdr.y_offset) : m_Wrt.Write(Hdr.z_offset)
                m_Wrt.Write(Hdr.max_x) : m_Wrt.Write(Hdr.min_x) : m_Wrt.Write(Hdr.max_y) : m_Wrt.Write(Hdr.min_y)
                m_Wrt.Write(Hdr.max_z) : m_Wrt.Write(Hdr.min_z)
                Return 0
            Catch ex As Exception
                Return 1
            End Try
        End Function

        Private Shared Function Fixed(bytes As Byte(), size As Integer) As Byte()
            Dim Res(size - 1) As Byte
            Array.Copy(bytes, Res, Math.Min(size, bytes.Length))
            Return Res
        End Function

        Public Function write_point() As Integer
            If m_Wrt Is Nothing Then Return 1
            m_Wrt.Write(point.X) : m_Wrt.Write(point.Y) : m_Wrt.Write(point.Z)
            m_Wrt.Write(point.intensity)
            m_Wrt.Write(CByte((point.return_number And 7) Or ((point.number_of_returns And 7) << 3)))
            m_Wrt.Write(CByte(point.classification And 31))
            m_Wrt.Write(point.scan_angle_rank)
            m_Wrt.Write(point.user_data)
            m_Wrt.Write(point.point_source_ID)
            m_Wrt.Write(point.rgb(0)) : m_Wrt.Write(point.rgb(1)) : m_Wrt.Write(point.rgb(2))
            Return 0
        End Function

        Public Function close_writer() As Integer
            If m_Wrt IsNot Nothing Then m_Wrt.Close()
            m_Wrt = Nothing
            Return 0
        End Function

    End Class

End Namespace
