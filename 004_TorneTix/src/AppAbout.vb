Imports System.IO
Public NotInheritable Class AppAbout
    '
    '---------------------------------------------------------------------------------------------------------------------------
    '   Close our form
    '---------------------------------------------------------------------------------------------------------------------------
    '
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click

        '
        '--------------------------------------------------
        ' All done
        '--------------------------------------------------
        '
        Me.Close()

    End Sub
    '
    '---------------------------------------------------------------------------------------------------------------------------
    '   Close if escape key is pressed
    '---------------------------------------------------------------------------------------------------------------------------
    '
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' This form-level handler only sees Escape while a child control has focus because
        ' MainForm_Load sets KeyPreview to True.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    '
    '---------------------------------------------------------------------------------------------------------------------------
    '   Runs When The Form Is Loaded, Setup Information About Software
    '---------------------------------------------------------------------------------------------------------------------------
    '
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '
        '--------------------------------------------------
        ' Initialize
        '--------------------------------------------------
        '
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            ' The image key is chosen to match the active editor's theme, and SetDark is applied
            ' only in the dark case.
            PicBox.Image = ImgLst.Images.Item("logo-db")
            SupExtControls.SetDark(Me)
        Else
            PicBox.Image = ImgLst.Images.Item("logo-wb")
        End If
        ' The product name is fixed text here, while the labels below come from assembly metadata.
        PrdNam.Text = "MapWorks"
        PrdVer.Text = "Version " & My.Application.Info.Version.ToString()
        AsmNam.Text = My.Application.Info.AssemblyName & ".dll"
        CpyNot.Text = My.Application.Info.Copyright
        ComNam.Text = My.Application.Info.CompanyName
        FilDat.Text = File.GetLastWriteTime(My.Application.Info.DirectoryPath & "\" & AsmNam.Text)

        '
        '--------------------------------------------------
        ' Send key preview
        '--------------------------------------------------
        '
        Me.KeyPreview = True

        '
        '--------------------------------------------------
        ' Setup licenses
        '--------------------------------------------------
        '
        ModUpdList()

    End Sub
    '
    '---------------------------------------------------------------------------------------------------------------------------
    '   Process module licensing requests
    '---------------------------------------------------------------------------------------------------------------------------
    '
    Private Sub ModLic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModLic.Click

        '
        '--------------------------------------------------
        ' Declare
        '--------------------------------------------------
        '
        Dim s, mPrompt As String

        '
        '--------------------------------------------------
        ' Prompt for code
        '--------------------------------------------------
        '
        mPrompt = ""
        ' The prompt's line breaks are built with vbCrLf so the input window shows it as several
        ' short lines.
        mPrompt = mPrompt & "License Code:" & vbCrLf & vbCrLf
        mPrompt = mPrompt & "Enter the 24 character license code.  Do" & vbCrLf
        mPrompt = mPrompt & "not include quotation marks if the code" & vbCrLf
        mPrompt = mPrompt & "was supplied enclosed in them." & vbCrLf

        '
        '--------------------------------------------------
        ' Get code and assign
        '--------------------------------------------------
        '
        s = GenInputMod.InputWindow(mPrompt, Me.Text, "", SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt))).Trim
        ' Trim runs before the check, so surrounding spaces don't count toward the 24 characters.
        ' If IsValid rejects the text, nothing else happens: no message, no reset and no list
        ' rebuild.
        If SupExtStrings.IsValid(s) Then

            '
            '--------------------------------------------------
            ' Is valid and 24 chars
            '--------------------------------------------------
            '
            If s.Length = 24 Then

                '
                '--------------------------------------------------
                ' See if can set
                '--------------------------------------------------
                '
                If Not AppLicense.SysLicSetCode(s) Then
                    ' A failed SysLicSetCode only shows this message; the reset and list rebuild
                    ' below still run.
                    MsgBox("Error Creating License File", Microsoft.VisualBasic.MsgBoxStyle.Exclamation, "MapWorks License")
                End If

            Else
                '
                '--------------------------------------------------
                ' Number of characters was incorrect
                '--------------------------------------------------
                '
                MsgBox("The code entered was not 24 characters", Microsoft.VisualBasic.MsgBoxStyle.Exclamation, "MapWorks License")

            End If

            '
            '--------------------------------------------------
            ' Force updates, initialize
            '--------------------------------------------------
            '
            AppLicense.SysLicValReset()

            '
            '--------------------------------------------------
            ' List is updated
            '--------------------------------------------------
            '
            ModUpdList()

        End If

    End Sub
    '
    '---------------------------------------------------------------------------------------------------------------------------
    '   Refreshes the list of modules
    '---------------------------------------------------------------------------------------------------------------------------
    '
    Private Sub ModUpdList()

        '
        '--------------------------------------------------
        ' Declare
        '--------------------------------------------------
        '
        Dim n As Integer

        '
        '--------------------------------------------------
        ' Initialize
        '--------------------------------------------------
        '
        ModLst.Items.Clear()

        '
        '--------------------------------------------------
        ' Get license value
        '--------------------------------------------------
        '
        n = AppLicense.SysLicValue

        '
        '--------------------------------------------------
        ' Add items
        '--------------------------------------------------
        '
        ModLst.Items.Add("Base", ((n And 1) = 1))
        ' Each module is checked when its bit is set in the license value: Base is 1, Parcels 2,
        ' Points 4, Surfaces 8, Alignments 16, Sections 32 and GeoTech 64. For example, n = 5 (1 +
        ' 4) checks Base and Points and leaves the rest unchecked.
        ModLst.Items.Add("Parcels", ((n And 2) = 2))
        ModLst.Items.Add("Points", ((n And 4) = 4))
        ModLst.Items.Add("Surfaces", ((n And 8) = 8))
        ModLst.Items.Add("Alignments", ((n And 16) = 16))
        ModLst.Items.Add("Sections", ((n And 32) = 32))
        ModLst.Items.Add("GeoTech", ((n And 64) = 64))
        ' Sorting after the items are added reorders them alphabetically, so Alignments comes
        ' first. A row's position then no longer matches its bit order, and any code that reads
        ' checked items by index must allow for this.
        ModLst.Sorted = True

    End Sub

End Class
