Imports System.Globalization

''' <summary>
''' Text formats for angles (DMS azimuths, quadrant bearings, latitudes and longitudes), stations
''' and number masks. Numbers are written with the invariant culture.
''' </summary>
Public Module SupGenFormat

#Region "Angles"

    ''' <summary>An angle in degrees as DMS, seconds with NumDec decimals: 45.50417 with 0 gives 45°30'15",
    ''' with 2 gives 45°30'15.01".</summary>
    Public Function FmtDmsAng(ByVal DecDeg As Double, ByVal NumDec As Integer) As String
        Return SupGenConvert.Dd2Dms(DecDeg, NumDec)
    End Function

    ''' <summary>An azimuth in degrees as a quadrant bearing. BrgSty 0: N 45°30'15" E (blanks around
    ''' the angle, for labels and reports); 1: N45.3015E (DD.MMSS, for traverse records);
    ''' 2: N45-30-15E (two-digit parts, so that without the dashes it reads N453015E).</summary>
    Public Function FmtBearing(ByVal AziDeg As Double, ByVal NumDec As Integer, ByVal BrgSty As Integer) As String
        Dim AziVal As Double = AziDeg Mod 360.0
        If AziVal < 0.0 Then AziVal += 360.0
        Dim NorSou As String, EasWes As String, AngVal As Double
        If AziVal <= 90.0 Then
            NorSou = "N" : EasWes = "E" : AngVal = AziVal
        ElseIf AziVal <= 180.0 Then
            NorSou = "S" : EasWes = "E" : AngVal = 180.0 - AziVal
        ElseIf AziVal <= 270.0 Then
            NorSou = "S" : EasWes = "W" : AngVal = AziVal - 180.0
        Else
            NorSou = "N" : EasWes = "W" : AngVal = 360.0 - AziVal
        End If
        Dim DegVal As Integer, MinVal As Integer, SecVal As Double
        SupGenConvert.DmsParts(AngVal, NumDec, DegVal, MinVal, SecVal)
        Dim MinStr As String = MinVal.ToString("00", CultureInfo.InvariantCulture)
        Dim SecStr As String = SupGenConvert.SecondsText(SecVal, NumDec)
        Select Case BrgSty
            Case 1
                Return NorSou & DegVal.ToString("00", CultureInfo.InvariantCulture) & "." & MinStr & SecStr.Replace(".", "") & EasWes
            Case 2
                Return NorSou & DegVal.ToString("00", CultureInfo.InvariantCulture) & "-" & MinStr & "-" & SecStr & EasWes
            Case Else
                Return NorSou & " " & DegVal.ToString(CultureInfo.InvariantCulture) & "°" & MinStr & "'" & SecStr & """" & " " & EasWes
        End Select
    End Function

    ''' <summary>A latitude as DMS with its hemisphere: -33.5 gives 33°30'00" S.</summary>
    Public Function FmtLatitude(ByVal LatDeg As Double, ByVal NumDec As Integer) As String
        Return SupGenConvert.Dd2Dms(Math.Abs(LatDeg), NumDec) & If(LatDeg >= 0.0, " N", " S")
    End Function

    ''' <summary>A longitude as DMS with its hemisphere: -80.25 gives 80°15'00" W.</summary>
    Public Function FmtLongitude(ByVal LonDeg As Double, ByVal NumDec As Integer) As String
        Return SupGenConvert.Dd2Dms(Math.Abs(LonDeg), NumDec) & If(LonDeg >= 0.0, " E", " W")
    End Function

#End Region

#Region "Numbers"

    ''' <summary>A station: hundreds, a plus, then the rest with NumDec decimals: 1234.5 with 2 gives 12+34.50.</summary>
    Public Function FmtStation(ByVal StaVal As Double, ByVal NumDec As Integer) As String
        NumDec = Math.Max(0, Math.Min(8, NumDec))
        Dim AbsVal As Double = Math.Round(Math.Abs(StaVal), NumDec, MidpointRounding.AwayFromZero)
        Dim HunVal As Double = Math.Floor(AbsVal / 100.0)
        Dim RstVal As Double = Math.Round(AbsVal - HunVal * 100.0, NumDec, MidpointRounding.AwayFromZero)
        If RstVal >= 100.0 Then RstVal -= 100.0 : HunVal += 1
        Dim RstFmt As String = "00" & If(NumDec > 0, "." & New String("0"c, NumDec), "")
        Return If(StaVal < 0.0 AndAlso AbsVal > 0.0, "-", "") & HunVal.ToString("0", CultureInfo.InvariantCulture) & "+" & RstVal.ToString(RstFmt, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A number mask with NumDec decimals, with thousands separators when UseCom:
    ''' FormatStr(3, False) gives "0.000", FormatStr(2, True) "#,##0.00".</summary>
    Public Function FormatStr(ByVal NumDec As Integer, Optional ByVal UseCom As Boolean = False) As String
        NumDec = Math.Max(0, Math.Min(15, NumDec))
        Return If(UseCom, "#,##0", "0") & If(NumDec > 0, "." & New String("0"c, NumDec), "")
    End Function

    ''' <summary>The value with SigDig significant digits, invariant culture: FormatSig(123.456789, 4) gives "123.5".</summary>
    Public Function FormatSig(ByVal DblVal As Double, ByVal SigDig As Integer) As String
        Return DblVal.ToString("G" & Math.Max(1, Math.Min(17, SigDig)).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function

#End Region

End Module
