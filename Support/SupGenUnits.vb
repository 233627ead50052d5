Imports System.Globalization

''' <summary>
''' Length units by the drawing unit codes (INSUNITS: 1 inches, 2 feet, 6 meters, 21 US survey
''' feet, ...), plus the old survey units chain, link and rod. Scale factors go through meters.
''' </summary>
Public Module SupGenUnits

#Region "Types"

    ''' <summary>The drawing unit codes. PrjPrf, the project's preferred unit, is the drawing's own (INSUNITS).</summary>
    Public Enum UnitEnum
        PrjPrf = -1
        Unitless = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
        Microinches = 8
        Mils = 9
        Yards = 10
        Angstroms = 11
        Nanometers = 12
        Microns = 13
        Decimeters = 14
        Decameters = 15
        Hectometers = 16
        Gigameters = 17
        AstronomicalUnits = 18
        LightYears = 19
        Parsecs = 20
        USSurveyFeet = 21
    End Enum

    ''' <summary>Survey units outside the drawing codes (Gunter's chain of 66 US survey feet).</summary>
    Public Enum UnitAdvanced
        eChain = 101
        eLink = 102
        eRod = 103
    End Enum

#End Region

#Region "Units"

    ' Meters per unit, by code.
    Private Function MetersPer(ByVal UniVal As Integer) As Double
        Const UsFoot As Double = 1200.0 / 3937.0
        Select Case UniVal
            Case 1 : Return 0.0254
            Case 2 : Return 0.3048
            Case 3 : Return 1609.344
            Case 4 : Return 0.001
            Case 5 : Return 0.01
            Case 6 : Return 1.0
            Case 7 : Return 1000.0
            Case 8 : Return 0.0000000254
            Case 9 : Return 0.0000254
            Case 10 : Return 0.9144
            Case 11 : Return 0.0000000001
            Case 12 : Return 0.000000001
            Case 13 : Return 0.000001
            Case 14 : Return 0.1
            Case 15 : Return 10.0
            Case 16 : Return 100.0
            Case 17 : Return 1000000000.0
            Case 18 : Return 149597870700.0
            Case 19 : Return 9460730472580800.0
            Case 20 : Return 3.0856775814913672E+16
            Case 21 : Return UsFoot
            Case UnitAdvanced.eChain : Return 66.0 * UsFoot
            Case UnitAdvanced.eLink : Return 0.66 * UsFoot
            Case UnitAdvanced.eRod : Return 16.5 * UsFoot
        End Select
        Return 0.0
    End Function

    ' A negative code (PrjPrf) stands for the drawing's own unit.
    Private Function ActualUnit(ByVal UniVal As Integer) As Integer
        If UniVal >= 0 Then Return UniVal
        Try
            Return Convert.ToInt32(Bricscad.ApplicationServices.Application.GetSystemVariable("INSUNITS"), CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>The factor that turns a length in SrcUni into TarUni: UnitScale(2, 6) gives 0.3048.
    ''' Unitless (or unknown) on either side gives 1.</summary>
    Public Function UnitScale(ByVal SrcUni As Integer, ByVal TarUni As Integer) As Double
        Dim SrcMet As Double = MetersPer(ActualUnit(SrcUni))
        Dim TarMet As Double = MetersPer(ActualUnit(TarUni))
        If SrcMet = 0.0 OrElse TarMet = 0.0 Then Return 1.0
        Return SrcMet / TarMet
    End Function

    ''' <summary>The unit's name: 2 gives "Feet", 21 "US Survey Feet".</summary>
    Public Function UnitName(ByVal UniVal As Integer) As String
        Select Case ActualUnit(UniVal)
            Case 0 : Return "Unitless"
            Case 1 : Return "Inches"
            Case 2 : Return "Feet"
            Case 3 : Return "Miles"
            Case 4 : Return "Millimeters"
            Case 5 : Return "Centimeters"
            Case 6 : Return "Meters"
            Case 7 : Return "Kilometers"
            Case 8 : Return "Microinches"
            Case 9 : Return "Mils"
            Case 10 : Return "Yards"
            Case 11 : Return "Angstroms"
            Case 12 : Return "Nanometers"
            Case 13 : Return "Microns"
            Case 14 : Return "Decimeters"
            Case 15 : Return "Decameters"
            Case 16 : Return "Hectometers"
            Case 17 : Return "Gigameters"
            Case 18 : Return "Astronomical Units"
            Case 19 : Return "Light Years"
            Case 20 : Return "Parsecs"
            Case 21 : Return "US Survey Feet"
            Case UnitAdvanced.eChain : Return "Chains"
            Case UnitAdvanced.eLink : Return "Links"
            Case UnitAdvanced.eRod : Return "Rods"
        End Select
        Return "Unknown"
    End Function

    ''' <summary>The drawing unit codes a user may pick, 0 to 21.</summary>
    Public Function UnitList() As List(Of Integer)
        Return Enumerable.Range(0, 22).ToList
    End Function

    ''' <summary>The code of a unit name as LandXML writes it (linearUnit/diameterUnit):
    ''' "meter" gives 6, "USSurveyFoot" 21, "foot" 2; an empty or unknown name gives 0.</summary>
    Public Function UnitValue(ByVal UniStr As String) As Integer
        If SupExtStrings.IsInvalid(UniStr) Then Return 0
        Select Case UniStr.Trim.Replace(" ", "").ToUpperInvariant
            Case "MILLIMETER", "MILLIMETERS", "MM" : Return 4
            Case "CENTIMETER", "CENTIMETERS", "CM" : Return 5
            Case "METER", "METERS", "METRE", "METRES", "M" : Return 6
            Case "KILOMETER", "KILOMETERS", "KM" : Return 7
            Case "INCH", "INCHES", "IN" : Return 1
            Case "FOOT", "FEET", "INTERNATIONALFOOT", "FT" : Return 2
            Case "USSURVEYFOOT", "USSURVEYFEET", "USFOOT", "USFT" : Return 21
            Case "MILE", "MILES" : Return 3
            Case "YARD", "YARDS" : Return 10
            Case "DECIMETER", "DECIMETERS" : Return 14
        End Select
        Return 0
    End Function

#End Region

End Module
