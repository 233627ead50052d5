' Collects drawing entities picked by the user and writes them to a map file through
' MapFile.Export. A selection fills a list of object ids that Accept later opens inside a
' transaction, and Accept is enabled only after a successful selection. The output is either a
' folder plus base name forming a .shp path or a single target file, chosen by two option buttons.
' Their state is saved to the registry on close and restored on load, under the key held in
' ObjKey.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class MapExport
    ''' <summary>
    ''' Replaced whole on each successful selection, never appended to; Accept reads it as the set
    ''' to export.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Serves as both the registry subkey for saved options and the help topic.
    ''' </summary>
    Private ObjKey As String = "MapFilExp"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' Collect Output Path...
        Dim OutPth As String = ""
        ' Set when a required field is blank, so the export is skipped and the form stays open for
        ' correction.
        Dim ErrPth As Boolean = False
        If OptShp.Checked Then
            If ShpPth.Text.Length > 0 Then
                If ShpBas.Text.Length > 0 Then
                    ' For example, ShpPth "D:\Maps" and ShpBas "Site1" give "D:\Maps\Site1.shp".
                    OutPth = ShpPth.Text & "\" & ShpBas.Text & ".shp"
                Else
                    MsgBox("ShapeFile Base is Blank", MsgBoxStyle.Exclamation, Me.Text)
                    ErrPth = True
                End If
            Else
                MsgBox("ShapeFile Path is Blank", MsgBoxStyle.Exclamation, Me.Text)
                ErrPth = True
            End If
        Else
            If TarFil.Text.Length > 0 Then
                OutPth = TarFil.Text
            Else
                MsgBox("No Output File Designated", MsgBoxStyle.Exclamation, Me.Text)
                ErrPth = True
            End If
        End If

        ' Accept...
        If ErrPth = False Then
            Using Dt As Transaction = ActDbs.TransactionManager.StartTransaction
                ModelSpace(ActDbs, OpenMode.ForWrite)
                EchoString(ActEdt, "DS> Collecting Object Information ... ", False)
                Dim ObjLst As New List(Of Entity)
                For Each Oid As ObjectId In OidLst
                    ' GetObject uses the transaction started above, so the entities are read and
                    ' exported before Commit and the transaction's end.
                    ObjLst.Add(Oid.GetObject(OpenMode.ForRead))
                Next
                EchoString(ActEdt, "DS> Collecting Object Information ... Done.", True)
                Dim MapFil As New MapFile
                MapFil.Entities = ObjLst
                MapFil.Export(OutPth)
                Dt.Commit()
            End Using
            Me.Close()
        Else
            ' Clearing DialogResult stops a modal form from closing after the error message.
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs on every close, including Cancel, so the chosen output option persists either way.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Store Parameters in Registry...
        RegPutValue("MapWorks", ObjKey, "OptShp", OptShp.Checked)
        RegPutValue("MapWorks", ObjKey, "OptOth", OptOth.Checked)

    End Sub
    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        ' Theme...
        If DarkTheme(ActEdt) Then
            Dim Ctl As Control = Me
            SetDark(Ctl)
        End If

        ' Title...
        If Debugger.IsAttached = False Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ' Retrieve Previous Settings...
        OptShp.Checked = RegGetValue("MapWorks", ObjKey, "OptShp", False)
        ' With no stored values, the form opens with the other-file option selected.
        OptOth.Checked = RegGetValue("MapWorks", ObjKey, "OptOth", True)

        ' Output Path...
        ShpPth.Text = DwgPath(ActEdt)
        ' Strings.Left keeps the first five characters, so "Parcel" becomes "Parce"; shorter names
        ' are kept whole.
        ShpBas.Text = Strings.Left(DwgName(ActEdt), 5)

        ' Focus...
        ObjSel.Focus()

    End Sub

    Private Sub ObjSel_Click(sender As Object, e As EventArgs) Handles ObjSel.Click

        ' Form Hider...
        FormHide(ActEdt, Me, False)

        ' Accept...
        Dim Rs As Bricscad.EditorInput.PromptSelectionResult = ActEdt.GetSelection
        If Rs.Status = Bricscad.EditorInput.PromptStatus.OK Then
            ' A cancelled prompt leaves the previous list, count text and Accept state unchanged.
            OidLst = New List(Of ObjectId)(Rs.Value.GetObjectIds)
            ObjRes.Text = "(" & Format(OidLst.Count) & ") Objects Selected"
            Accept.Enabled = True
        End If

        ' Form Show ...
        FormShow(ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Both option buttons share this handler, so only the controls for the checked output mode
    ''' stay enabled.
    ''' </summary>
    Private Sub OutOptionChanged(sender As Object, e As EventArgs) Handles OptOth.CheckedChanged, OptShp.CheckedChanged
        ShpLb1.Enabled = OptShp.Checked
        ShpLb2.Enabled = OptShp.Checked
        ShpLb3.Enabled = OptShp.Checked
        ShpPth.Enabled = OptShp.Checked
        ShpBas.Enabled = OptShp.Checked
        ShpSel.Enabled = OptShp.Checked
        TarLbl.Enabled = OptOth.Checked
        TarFil.Enabled = OptOth.Checked
        TarSel.Enabled = OptOth.Checked
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    Private Sub ShpSel_Click(sender As Object, e As EventArgs) Handles ShpSel.Click

        ' Select Folder...
        Using Dlg As New Windows.Forms.FolderBrowserDialog
            Dlg.Description = "Output Folder"
            Dlg.ShowNewFolderButton = False
            Dlg.SelectedPath = DwgPath(ActEdt)
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then ShpPth.Text = Dlg.SelectedPath
        End Using

    End Sub

    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click

        ' Collect and Trim Filters...
        Dim Flrs As List(Of String) = MapExportFilters()
        ' Shapefile output goes through the folder and base-name fields, so its filter is dropped
        ' here. Remove needs an exact string match and does nothing otherwise.
        Flrs.Remove("ESRI Shape File (*.shp)")

        ' Select Target File...
        Using Dlg As New Windows.Forms.SaveFileDialog
            Dlg.Filter = ExtFilters(Flrs)
            Dlg.Title = "Specify Target File"
            ' Choosing an existing file gives no overwrite confirmation.
            Dlg.OverwritePrompt = False
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then TarFil.Text = Dlg.FileName
        End Using

    End Sub

End Class
