Imports System.ComponentModel
Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' Settings kept in the registry under HKEY_CURRENT_USER\Software\AppNam\SecNam, one value per
''' key name, written as invariant text and read back as the type of the caller's default.
''' </summary>
Public Module SupExtRegistry

#Region "Values"

    ' The settings key of an application section.
    Private Function SectionPath(AppNam As String, SecNam As String) As String
        Return "Software\" & AppNam & "\" & SecNam
    End Function

    ''' <summary>
    ''' A stored setting, converted to the type of DftVal; DftVal when the setting is missing or
    ''' does not convert.
    ''' </summary>
    Public Function RegGetValue(Of T)(AppNam As String, SecNam As String, KeyNam As String, DftVal As T) As T
        Dim RawVal As Object
        Using SecKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SectionPath(AppNam, SecNam), False)
            If SecKey Is Nothing Then Return DftVal
            RawVal = SecKey.GetValue(KeyNam, Nothing)
        End Using
        If RawVal Is Nothing Then Return DftVal
        Dim ValTyp As Type = If(DftVal Is Nothing, GetType(T), DftVal.GetType())
        If ValTyp Is GetType(Object) OrElse ValTyp.IsInstanceOfType(RawVal) Then Return CType(RawVal, T)
        Try
            Dim TxtVal As String = Convert.ToString(RawVal, CultureInfo.InvariantCulture)
            Return CType(TypeDescriptor.GetConverter(ValTyp).ConvertFromInvariantString(TxtVal), T)
        Catch ex As Exception
            Return DftVal
        End Try
    End Function

    ''' <summary>Stores a setting as invariant text (Nothing stores "").</summary>
    Public Sub RegPutValue(Of T)(AppNam As String, SecNam As String, KeyNam As String, NewVal As T)
        Dim TxtVal As String = ""
        If NewVal IsNot Nothing Then
            If TypeOf NewVal Is String Then
                TxtVal = CStr(CObj(NewVal))
            Else
                TxtVal = TypeDescriptor.GetConverter(NewVal.GetType()).ConvertToInvariantString(NewVal)
            End If
        End If
        Using SecKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SectionPath(AppNam, SecNam))
            SecKey.SetValue(KeyNam, TxtVal, RegistryValueKind.String)
        End Using
    End Sub

#End Region

End Module
