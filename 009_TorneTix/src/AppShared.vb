' Reads the running BricsCAD application's INSUNITS system variable in two ways: as a three-digit
' code appended to a base name, which the settings class uses to keep one value per drawing unit,
' and as a readable unit name. EntityData wraps one database object, opened for read when
' constructed, along with a classification string that can be set and read.
Imports BrxApp = Bricscad.ApplicationServices.Application
Imports TeighaDbx = Teigha.DatabaseServices
Public Module AppShared
    ''' <summary>
    ''' Appends the current INSUNITS code, padded to three digits, so with INSUNITS 4 a base of
    ''' AreTpl becomes AreTpl004. The unit is read on each call, so the same base gives a different
    ''' name after the unit changes.
    ''' </summary>
    Public Function InsUniNam(BasNam As String) As String 'Insert unit name suffix to base name 
        '  Parameters
        '    BasNam - Base name
        Return BasNam & Format(BrxApp.GetSystemVariable("INSUNITS"), "000")
    End Function
        Public Function InsUniDes() As String 'Get INSUNITS sysvar description 
        Dim UniDes As String = "Other"
        ' Codes 0 to 20 each get a name; any other value leaves the initial Other in place.
        Select Case CInt(BrxApp.GetSystemVariable("INSUNITS"))
            Case 0
                UniDes = "Unitless"
            Case 1
                UniDes = "Inches"
            Case 2
                UniDes = "Feet"
            Case 3
                UniDes = "Miles"
            Case 4
                UniDes = "Millimeters"
            Case 5
                UniDes = "Centimeters"
            Case 6
                UniDes = "Meters"
            Case 7
                UniDes = "Kilometers"
            Case 8
                UniDes = "Microinches"
            Case 9
                UniDes = "Mils"
            Case 10
                UniDes = "Yards"
            Case 11
                UniDes = "Angstroms"
            Case 12
                UniDes = "Nanometers"
            Case 13
                UniDes = "Microns"
            Case 14
                UniDes = "Decimeters"
            Case 15
                UniDes = "Dekameters"
            Case 16
                UniDes = "Hectometers"
            Case 17
                UniDes = "Gigameters"
            Case 18
                UniDes = "Astronomical Units"
            Case 19
                UniDes = "Light Years"
            Case 20
                UniDes = "Parsecs"
        End Select
        Return UniDes

    End Function
End Module
Public Class EntityData
    Implements IDisposable
    Private Disposed As Boolean = False 'Flags already disposed 
    Private _ClaNam As String 'Classification name
    Private _EntOid As TeighaDbx.ObjectId 'Entity objectid 
    Private _EntObj As TeighaDbx.DBObject 'Entity object
    ''' <summary>
    ''' Returns a new, empty list on each call.
    ''' </summary>
    Public Function GetClasses() As List(Of String)
        Dim CmpLst As New List(Of String)
        Return CmpLst
    End Function
    Public Property Classification() As String
        Get 'Get classification
            Return _ClaNam
        End Get
        Set(ByVal Value As String) 'Set classification
            '  Parameters
            '    Value - New classification
            _ClaNam = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new, empty list; ClsNam is not read.
    ''' </summary>
    Public Function GetFields(ClsNam As String) As List(Of SupExtDataTable.DataField)
        Dim DatFldLst As New List(Of SupExtDataTable.DataField)
        Return DatFldLst
    End Function
    Public Sub New(EntOid As TeighaDbx.ObjectId)
        _EntOid = EntOid
        ' The object is opened read-only once, here, and the class keeps that reference rather
        ' than reopening it.
        _EntObj = _EntOid.GetObject(TeighaDbx.OpenMode.ForRead)
    End Sub
    Protected Overridable Sub Dispose(Disposing As Boolean)
        ' Parameters
        '  Disposing - Indicates if objects are being disposed
        If Not Disposed Then

        End If 'If Not Disposed
        ' Set after the check so a later call sees the instance as already disposed.
        Disposed = True
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime to skip finalization of this instance, since disposal has already run.
        GC.SuppressFinalize(Me)
    End Sub
End Class
