' Stand-in for the plug-in's licence module, whose key scheme is not known here. It stores a code
' entered in the About box and validates none: every check refuses, whatever is stored.
Public Enum eModules
    Base = 1
    Parcels = 2
    Points = 4
    Surfaces = 8
    Alignments = 16
    Sections = 32
    Geology = 64
    DwgMenus = 1
    Labels = 1
End Enum

Public Enum SysLic
    Base = 1
    Parcel = 2
    Points = 4
    Surfaces = 8
    Alignments = 16
    Sections = 32
    Geology = 64
    Projection = 1
End Enum

Public Module AppLicense

    ''' <summary>Always False: no code is validated by the stand-in.</summary>
    Public Function SysLicValidate(ByVal ModNum As Integer) As Boolean
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Module not licensed.", True)
        Return False
    End Function

    ''' <summary>The licensed modules as bits; none with the stand-in.</summary>
    Public Function SysLicValue() As Integer
        Return 0
    End Function

    ''' <summary>Stores the code entered; True when it was saved.</summary>
    Public Function SysLicSetCode(ByVal LicCod As String) As Boolean
        Try
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TorneTix\License").SetValue("Code", LicCod)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub SysLicValReset()
    End Sub

End Module
