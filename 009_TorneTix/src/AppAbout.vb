' An about dialog that shows a dark or light logo to match the active editor's theme. It fills its
' labels from the assembly's metadata and file timestamp, and shows the licensed modules as
' checked list items. Entering a license code stores it, resets the cached license value, and
' rebuilds the list so the checks match the new code.
Option Explicit On
Option Strict On
Option Infer Off

Public NotInheritable Class AppAbout

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Me.Close()
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) = True Then
            PicBox.Image = ImgLst.Images("logo-db")
            SupExtControls.SetDark(Me)
        Else
            PicBox.Image = ImgLst.Images("logo-wb")
        End If
        Me.PrdNam.Text = "MapWorks"
        Me.PrdVer.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.AsmNam.Text = My.Application.Info.AssemblyName & ".dll"
        Me.CpyNot.Text = My.Application.Info.Copyright
        Me.ComNam.Text = My.Application.Info.CompanyName
        ' The file path is built from the assembly-name label, so that label must be filled first.
        Me.FilDat.Text = CStr(System.IO.File.GetLastWriteTime(My.Application.Info.DirectoryPath &
            "\" & Me.AsmNam.Text))
        ' Key preview lets the form see Escape even when a child control has focus.
        Me.KeyPreview = True
        ModUpdList()
    End Sub

    Private Sub ModLic_Click(sender As Object, e As EventArgs) Handles ModLic.Click
        Dim Txt As String = ""
        Dim Ttl As String = Me.Text
        Dim Def As String = ""
        Dim Rep As String
        'Add the text
        Txt &= "License Code:" & vbCrLf & vbCrLf
        Txt &= "Enter the 24 character license code.  Do" & vbCrLf
        Txt &= "not include quotation marks if the code" & vbCrLf
        Txt &= "was supplied enclosed in them." & vbCrLf
        ' The prompt is centered on the active editor's window. The reply is trimmed so
        ' surrounding spaces don't count toward the 24 characters.
        Rep = GenInputMod.InputWindow(Txt, Ttl, Def, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt))).Trim
        If SupExtStrings.IsValid(Rep) = True Then
            ' A code of any other length is not stored, but the license value is still reset and
            ' the list rebuilt.
            If Rep.Length = 24 Then
                If AppLicense.SysLicSetCode(Rep) = False Then
                    MsgBox("Error Creating License File", MsgBoxStyle.Exclamation, "MapWorks License")
                End If
            Else
                MsgBox("The code entered was not 24 characters", MsgBoxStyle.Exclamation, "MapWorks License")
            End If
            'Make sure it gets reloaded
            AppLicense.SysLicValReset()
            'Update the list
            ModUpdList()
        End If
    End Sub

    Private Sub ModUpdList()
        Dim LicVal As Integer
        ModLst.Items.Clear()
        LicVal = AppLicense.SysLicValue
        ' Each module is one bit of the license value. For example, a value of 5 (1+4) checks only
        ' Base and Points.
        ModLst.Items.Add("Base", ((LicVal And 1) = 1))
        ModLst.Items.Add("Parcels", ((LicVal And 2) = 2))
        ModLst.Items.Add("Points", ((LicVal And 4) = 4))
        ModLst.Items.Add("Surfaces", ((LicVal And 8) = 8))
        ModLst.Items.Add("Alignments", ((LicVal And 16) = 16))
        ModLst.Items.Add("Sections", ((LicVal And 32) = 32))
        ModLst.Items.Add("GeoTech", ((LicVal And 64) = 64))
        ' Turning on sorting after the adds reorders the modules alphabetically.
        ModLst.Sorted = True
    End Sub

End Class
