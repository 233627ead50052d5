Imports System
Imports System.Windows.Forms

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AcadDwg = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Helpers here read INSUNITS from the active drawing on every call, so results follow whichever
''' drawing is current at that moment.
''' </summary>
Module AppShared
#Region "Public Procedures"
    ''' <summary>
    ''' InsUniNam : Composes a Insert Unit Dependent Named Setting String.
    ''' </summary>
    ''' <param name="BasNam">The Basic Setting Name.</param>
    ''' <returns>The Insert Unit Dependent Setting Name.</returns>
    ''' <remarks> By this approach default Settings will vary by Insert Unit.
    ''' </remarks>
    Public Function InsUniNam(ByVal BasNam As String) As String
        ' The unit code is padded to three digits and appended, e.g. "AreTpl" with INSUNITS 2
        ' gives "AreTpl002", so each insertion unit keeps its own stored setting.
        InsUniNam = BasNam & Format(AcadDwg.GetSystemVariable("INSUNITS"), "000")
    End Function
    ''' <summary>
    ''' InsUniDes : Translates Numerical Insert Units to Decriptive String Values.
    ''' </summary>
    ''' <returns>The String Value for Current Insert Units.</returns>
    ''' <remarks></remarks>
    Public Function InsUniDes() As String
        ' Any unit code outside 0 to 20 keeps this value.
        InsUniDes = "Other"
        Select Case CInt(AcadDwg.GetSystemVariable("INSUNITS"))
            Case 0 : InsUniDes = "Unitless"
            Case 1 : InsUniDes = "Inches"
            Case 2 : InsUniDes = "Feet"
            Case 3 : InsUniDes = "Miles"
            Case 4 : InsUniDes = "Millimeters"
            Case 5 : InsUniDes = "Centimeters"
            Case 6 : InsUniDes = "Meters"
            Case 7 : InsUniDes = "Kilometers"

            Case 8 : InsUniDes = "Microinches"
            Case 9 : InsUniDes = "Mils"
            Case 10 : InsUniDes = "Yards"
            Case 11 : InsUniDes = "Angstroms"
            Case 12 : InsUniDes = "Nanometers"
            Case 13 : InsUniDes = "Microns"
            Case 14 : InsUniDes = "Decimeters"
            Case 15 : InsUniDes = "Dekameters"
            Case 16 : InsUniDes = "Hectometers"
            Case 17 : InsUniDes = "Gigameters"
            Case 18 : InsUniDes = "Astronomical Units"
            Case 19 : InsUniDes = "Light Years"
            Case 20 : InsUniDes = "Parsecs"

        End Select
    End Function

#End Region
End Module
