Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Teigha.Geometry

''' <summary>
''' Conversions: angle texts (DMS, DDD.MMSS, bearings) to decimal degrees and back, coordinate
''' texts to points, byte order swaps for binary files and checked integer narrowing.
''' </summary>
Public Module SupGenConvert

#Region "Angles"

    Public Function Rad2Deg(ByVal RadVal As Double) As Double
        Return RadVal * 180.0 / Math.PI
    End Function

    ' The numbers of a text, in order: "45°30'15.5""" gives 45, 30, 15.5.
    Private Function NumberParts(ByVal TxtStr As String) As List(Of Double)
        Dim RetLst As New List(Of Double)
        For Each NumMat As Match In Regex.Matches(TxtStr, "\d+(\.\d*)?|\.\d+")
            RetLst.Add(Double.Parse(NumMat.Value, CultureInfo.InvariantCulture))
        Next
        Return RetLst
    End Function

    ' "45.3015" (DDD.MMSS) to decimal degrees: minutes are the first two decimals, seconds the
    ' rest, so "45.3" is 45°30' and "45.30155" is 45°30'15.5".
    Private Function PackedDms(ByVal NumStr As String) As Double
        Dim DotPos As Integer = NumStr.IndexOf("."c)
        If DotPos < 0 Then Return SupExtStrings.ToDouble(NumStr)
        Dim DegVal As Double = SupExtStrings.ToDouble(NumStr.Substring(0, DotPos))
        Dim FrcStr As String = NumStr.Substring(DotPos + 1).PadRight(4, "0"c)
        Dim MinVal As Double = SupExtStrings.ToDouble(FrcStr.Substring(0, 2))
        Dim SecVal As Double = SupExtStrings.ToDouble(FrcStr.Substring(2, 2) & "." & FrcStr.Substring(4))
        Return DegVal + MinVal / 60.0 + SecVal / 3600.0
    End Function

    ' Sign of an angle text: a leading minus, or a trailing/leading S or W hemisphere letter.
    Private Function AngleSign(ByRef TxtStr As String) As Double
        Dim SgnVal As Double = 1.0
        TxtStr = TxtStr.Trim.ToUpperInvariant
        If TxtStr.StartsWith("-") Then SgnVal = -1.0 : TxtStr = TxtStr.Substring(1).Trim
        If TxtStr.Length > 0 AndAlso "NSEW".IndexOf(TxtStr(TxtStr.Length - 1)) > -1 Then
            If "SW".IndexOf(TxtStr(TxtStr.Length - 1)) > -1 Then SgnVal = -SgnVal
            TxtStr = TxtStr.Substring(0, TxtStr.Length - 1).Trim
        ElseIf TxtStr.Length > 0 AndAlso "NSEW".IndexOf(TxtStr(0)) > -1 Then
            If "SW".IndexOf(TxtStr(0)) > -1 Then SgnVal = -SgnVal
            TxtStr = TxtStr.Substring(1).Trim
        End If
        Return SgnVal
    End Function

    ''' <summary>An angle text to decimal degrees: "45°30'15""", "45d30'15", "45 30 15" or the typed
    ''' form DDD.MMSS ("45.3015"). A leading minus or an S/W letter makes it negative.</summary>
    Public Function Dms2DD(ByVal DmsStr As String) As Double
        If SupExtStrings.IsInvalid(DmsStr) Then Return 0.0
        Dim TxtStr As String = DmsStr.Replace("%%d", "°").Replace("%%D", "°")
        Dim SgnVal As Double = AngleSign(TxtStr)
        Dim NumLst As List(Of Double) = NumberParts(TxtStr)
        If NumLst.Count = 0 Then Return 0.0
        If NumLst.Count = 1 Then
            ' A lone number with a degree mark is decimal degrees, without one DDD.MMSS.
            If Regex.IsMatch(TxtStr, "[°D]") Then Return SgnVal * NumLst(0)
            Return SgnVal * PackedDms(Regex.Match(TxtStr, "\d+(\.\d*)?|\.\d+").Value)
        End If
        Dim DegVal As Double = NumLst(0) + NumLst(1) / 60.0
        If NumLst.Count > 2 Then DegVal += NumLst(2) / 3600.0
        Return SgnVal * DegVal
    End Function

    ''' <summary>Degrees and decimal minutes to decimal degrees: "45° 30.25'" gives 45.5042; a single
    ''' number is read as DDDMM.mmm.</summary>
    Public Function Dm2DD(ByVal DmsStr As String) As Double
        If SupExtStrings.IsInvalid(DmsStr) Then Return 0.0
        Dim TxtStr As String = DmsStr.Replace("%%d", "°").Replace("%%D", "°")
        Dim SgnVal As Double = AngleSign(TxtStr)
        Dim NumLst As List(Of Double) = NumberParts(TxtStr)
        If NumLst.Count = 0 Then Return 0.0
        If NumLst.Count = 1 Then
            Dim DegVal As Double = Math.Floor(NumLst(0) / 100.0)
            Return SgnVal * (DegVal + (NumLst(0) - DegVal * 100.0) / 60.0)
        End If
        Dim RetVal As Double = NumLst(0) + NumLst(1) / 60.0
        If NumLst.Count > 2 Then RetVal += NumLst(2) / 3600.0
        Return SgnVal * RetVal
    End Function

    ''' <summary>Splits decimal degrees into whole degrees, minutes and seconds rounded to NumDec
    ''' decimals, carrying 60 seconds into a minute and 60 minutes into a degree.</summary>
    Friend Sub DmsParts(ByVal DecDeg As Double, ByVal NumDec As Integer, ByRef DegVal As Integer, ByRef MinVal As Integer, ByRef SecVal As Double)
        NumDec = Math.Max(0, Math.Min(8, NumDec))
        Dim AbsVal As Double = Math.Abs(DecDeg)
        DegVal = CInt(Math.Floor(AbsVal))
        Dim MinDbl As Double = (AbsVal - DegVal) * 60.0
        MinVal = CInt(Math.Floor(MinDbl))
        SecVal = Math.Round((MinDbl - MinVal) * 60.0, NumDec, MidpointRounding.AwayFromZero)
        If SecVal >= 60.0 Then SecVal -= 60.0 : MinVal += 1
        If MinVal >= 60 Then MinVal -= 60 : DegVal += 1
    End Sub

    ' Seconds as text, two digits before the point: 5.5 with 2 decimals gives "05.50".
    Friend Function SecondsText(ByVal SecVal As Double, ByVal NumDec As Integer) As String
        NumDec = Math.Max(0, Math.Min(8, NumDec))
        Return SecVal.ToString("00" & If(NumDec > 0, "." & New String("0"c, NumDec), ""), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Decimal degrees as DMS text: 45.50417 with 0 decimals gives 45°30'15".</summary>
    Public Function Dd2Dms(ByVal DecDeg As Double, ByVal NumDec As Integer) As String
        Dim DegVal As Integer, MinVal As Integer, SecVal As Double
        DmsParts(DecDeg, NumDec, DegVal, MinVal, SecVal)
        Dim SgnStr As String = If(DecDeg < 0.0 AndAlso (DegVal > 0 OrElse MinVal > 0 OrElse SecVal > 0.0), "-", "")
        Return SgnStr & DegVal.ToString(CultureInfo.InvariantCulture) & "°" & MinVal.ToString("00", CultureInfo.InvariantCulture) & "'" & SecondsText(SecVal, NumDec) & """"
    End Function

    ''' <summary>Decimal degrees in the typed form DDD.MMSS: 45.50417 with 0 decimals gives "45.3015";
    ''' NumDec adds decimals of seconds ("45.301550" for 2).</summary>
    Public Function Dec2Dms(ByVal DecDeg As Double, ByVal NumDec As Integer) As String
        Dim DegVal As Integer, MinVal As Integer, SecVal As Double
        DmsParts(DecDeg, NumDec, DegVal, MinVal, SecVal)
        Dim SgnStr As String = If(DecDeg < 0.0 AndAlso (DegVal > 0 OrElse MinVal > 0 OrElse SecVal > 0.0), "-", "")
        Return SgnStr & DegVal.ToString(CultureInfo.InvariantCulture) & "." & MinVal.ToString("00", CultureInfo.InvariantCulture) & SecondsText(SecVal, NumDec).Replace(".", "")
    End Function

    ''' <summary>Decimal degrees split into degree, minute and second texts for worded calls.</summary>
    Public Function Dd2DmsData(ByVal DecDeg As Double, ByVal NumDec As Integer) As DmsData
        Dim DegVal As Integer, MinVal As Integer, SecVal As Double
        DmsParts(DecDeg, NumDec, DegVal, MinVal, SecVal)
        Dim RetVal As New DmsData
        RetVal.Degrees = DegVal.ToString(CultureInfo.InvariantCulture)
        RetVal.Minutes = MinVal.ToString("00", CultureInfo.InvariantCulture)
        RetVal.Seconds = SecondsText(SecVal, NumDec)
        Return RetVal
    End Function

    ' Azimuth of a quadrant angle: N..E as is, S..E 180-a, S..W 180+a, N..W 360-a.
    Private Function QuadrantAzimuth(ByVal NorSou As Char, ByVal EasWes As Char, ByVal AngVal As Double) As Double
        Dim IsSou As Boolean = (NorSou = "S"c), IsWes As Boolean = (EasWes = "W"c)
        Dim AziVal As Double
        If Not IsSou AndAlso Not IsWes Then
            AziVal = AngVal
        ElseIf IsSou AndAlso Not IsWes Then
            AziVal = 180.0 - AngVal
        ElseIf IsSou AndAlso IsWes Then
            AziVal = 180.0 + AngVal
        Else
            AziVal = 360.0 - AngVal
        End If
        If AziVal >= 360.0 Then AziVal -= 360.0
        Return AziVal
    End Function

    ''' <summary>A bearing text to an azimuth in degrees. Takes "N 45°30'15"" E", "N45-30-15E",
    ''' the joined "N453015E" (DDMMSS), "N45.3015E" (DD.MMSS) and a bare angle (taken as N..E).</summary>
    Public Function Brg2Az(ByVal BrgStr As String) As Double
        If SupExtStrings.IsInvalid(BrgStr) Then Return 0.0
        Dim TxtStr As String = BrgStr.Trim.ToUpperInvariant.Replace("%%D", "°")
        Dim NorSou As Char = "N"c, EasWes As Char = "E"c
        If TxtStr.StartsWith("N") OrElse TxtStr.StartsWith("S") Then NorSou = TxtStr(0) : TxtStr = TxtStr.Substring(1)
        If TxtStr.EndsWith("E") OrElse TxtStr.EndsWith("W") Then EasWes = TxtStr(TxtStr.Length - 1) : TxtStr = TxtStr.Substring(0, TxtStr.Length - 1)
        TxtStr = TxtStr.Trim
        Dim AngVal As Double
        Dim NumLst As List(Of Double) = NumberParts(TxtStr)
        If NumLst.Count > 1 Then
            AngVal = NumLst(0) + NumLst(1) / 60.0
            If NumLst.Count > 2 Then AngVal += NumLst(2) / 3600.0
        ElseIf Regex.IsMatch(TxtStr, "^\d{4,}(\.\d*)?$") Then
            ' Joined DDMMSS(.ss): two digits of degrees, two of minutes, the rest seconds.
            Dim DigStr As String = TxtStr.Split("."c)(0).PadRight(6, "0"c)
            Dim FrcStr As String = If(TxtStr.Contains("."), TxtStr.Split("."c)(1), "")
            AngVal = SupExtStrings.ToDouble(DigStr.Substring(0, 2)) + SupExtStrings.ToDouble(DigStr.Substring(2, 2)) / 60.0 +
                     SupExtStrings.ToDouble(DigStr.Substring(4, 2) & "." & DigStr.Substring(6) & FrcStr) / 3600.0
        ElseIf TxtStr.Contains(".") Then
            AngVal = PackedDms(TxtStr)
        Else
            AngVal = SupExtStrings.ToDouble(TxtStr)
        End If
        Return QuadrantAzimuth(NorSou, EasWes, AngVal)
    End Function

    ''' <summary>A typed bearing QDD.MMSS to an azimuth: the leading digit is the quadrant
    ''' (1 NE, 2 SE, 3 SW, 4 NW), so "245.3015" is S 45°30'15" E, azimuth 134.4958.</summary>
    Public Function BrgQua2Az(ByVal BrgStr As String) As Double
        If SupExtStrings.IsInvalid(BrgStr) Then Return 0.0
        Dim TxtStr As String = BrgStr.Trim
        Dim QuaNum As Integer = AscW(TxtStr(0)) - AscW("0"c)
        Dim AngVal As Double = PackedDms(TxtStr.Substring(1))
        Select Case QuaNum
            Case 2 : Return QuadrantAzimuth("S"c, "E"c, AngVal)
            Case 3 : Return QuadrantAzimuth("S"c, "W"c, AngVal)
            Case 4 : Return QuadrantAzimuth("N"c, "W"c, AngVal)
            Case Else : Return QuadrantAzimuth("N"c, "E"c, AngVal)
        End Select
    End Function

#End Region

#Region "Points"

    ''' <summary>A coordinate text ("1.5,2.5,3" or "1.5 2.5 3") to a point. Order names the
    ''' fields: "XYZ", "NEZ" (north first, so the first number is Y) or "NE". Missing ones are 0.</summary>
    Public Function Str2P3D(ByVal CrdStr As String, ByVal Order As String) As Point3d
        If SupExtStrings.IsInvalid(CrdStr) Then Return Point3d.Origin
        Dim FldLst As String() = CrdStr.Trim.Split(New Char() {","c, " "c, ControlChars.Tab, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim XVal As Double = 0.0, YVal As Double = 0.0, ZVal As Double = 0.0
        Dim OrdStr As String = If(Order, "XYZ").ToUpperInvariant
        For FldIdx As Integer = 0 To Math.Min(FldLst.Length, OrdStr.Length) - 1
            Dim FldVal As Double = SupExtStrings.ToDouble(FldLst(FldIdx))
            Select Case OrdStr(FldIdx)
                Case "X"c, "E"c : XVal = FldVal
                Case "Y"c, "N"c : YVal = FldVal
                Case "Z"c : ZVal = FldVal
            End Select
        Next
        Return New Point3d(XVal, YVal, ZVal)
    End Function

#End Region

#Region "Byte order and narrowing"

    ''' <summary>The Integer with its four bytes reversed (big-endian fields of shape files).</summary>
    Public Function EndianInteger(ByVal IntVal As Integer) As Integer
        Dim BytAry As Byte() = BitConverter.GetBytes(IntVal)
        Array.Reverse(BytAry)
        Return BitConverter.ToInt32(BytAry, 0)
    End Function

    ''' <summary>The 16-bit value with its two bytes reversed (big-endian elevations of DTED/DEM grids).</summary>
    Public Function EndianInt32(ByVal ShtVal As Short) As Short
        Dim BytAry As Byte() = BitConverter.GetBytes(ShtVal)
        Array.Reverse(BytAry)
        Return BitConverter.ToInt16(BytAry, 0)
    End Function

    ''' <summary>The Single with its four bytes reversed.</summary>
    Public Function EndianSingle(ByVal SngVal As Single) As Single
        Dim BytAry As Byte() = BitConverter.GetBytes(SngVal)
        Array.Reverse(BytAry)
        Return BitConverter.ToSingle(BytAry, 0)
    End Function

    ''' <summary>The value as a 32-bit integer (rounded), so BinaryWriter.Write writes four bytes.</summary>
    Public Function CInt32(ByVal NumVal As Object) As Int32
        Return Convert.ToInt32(NumVal, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The value as a 16-bit integer (rounded), so BinaryWriter.Write writes two bytes.</summary>
    Public Function CInt16(ByVal NumVal As Object) As Int16
        Return Convert.ToInt16(NumVal, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A colour or flag value as a byte, held to 0..255: "300" gives 255, True gives 1.</summary>
    Public Function ToByte(ByVal NumVal As Object) As Byte
        If NumVal Is Nothing OrElse TypeOf NumVal Is DBNull Then Return 0
        If TypeOf NumVal Is Boolean Then Return CByte(If(CBool(NumVal), 1, 0))
        Dim DblVal As Double = If(TypeOf NumVal Is String, SupExtStrings.ToDouble(CStr(NumVal)), Convert.ToDouble(NumVal, CultureInfo.InvariantCulture))
        Return CByte(Math.Max(0.0, Math.Min(255.0, Math.Round(DblVal, MidpointRounding.AwayFromZero))))
    End Function

#End Region

#Region "Handles"
    ''' <summary>A hexadecimal handle string as its decimal value (e.g. "1F" gives 31).</summary>
    Public Function ObjHnd2Dec(ByVal HndStr As String) As Long
        Return Convert.ToInt64(HndStr.Trim, 16)
    End Function
#End Region

End Module
