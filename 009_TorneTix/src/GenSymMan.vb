Imports System.IO
Imports BricscadApp = Bricscad.ApplicationServices.Application

Public Class GenSymMan
    ''' <summary>
    ''' Starts True so grid rebuilds stay blocked while the form loads; FillList also raises it
    ''' during list edits and then clears it to False.
    ''' </summary>
    Private IsInit As Boolean = True
    Private ObjKey As String = "GenSymMan"
    ''' <summary>
    ''' Symbol root folder, read from the registry when the form is created, defaulting to an empty
    ''' string. Each subfolder becomes an entry in FolLst, and the drawings in the chosen subfolder
    ''' fill the grid.
    ''' </summary>
    Private SymFol As String = RegGetValue("MapWorks", ObjKey, "SymFol", "")

    Private Sub FilGrd_CellContentDoubleClick(ByVal sender As Object, _
                                              ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FilGrd.CellContentDoubleClick
        ' Each handler does nothing when the CAD application has no open documents.
        If BricscadApp.DocumentManager.Count > 0 Then
            ' Only a double-click on the preview image column (0) inserts the symbol. Column 1
            ' carries the full drawing path in its Tag, set by FillGrid.
            If e.ColumnIndex = 0 Then
                Try
                    AppActivate(Caption(ActEdt))
                    Dim SymPat As String = FilGrd.Item(1, e.RowIndex).Tag.ToString()
                    ' IntelliCAD takes the path quoted, with forward slashes, on the same command
                    ' line. For example, C:\Sym\a.dwg becomes "C:/Sym/a.dwg" followed by a space.
                    If ProductType(ActEdt) = ProductEnum.IntelliCAD Then
                        'for IntelliCAD we need to do it another way...
                        SymPat = SymPat.Replace("\", "/")
                        SendCommand(ActEdt, "_-Insert """ & SymPat & """ ", False, True, True)
                    Else
                        ' Other products get the command and the path as separate inputs, each
                        ' ended by a carriage return.
                        SendCommand(ActEdt, "_-Insert" & vbCr & SymPat & vbCr, False, True, True)
                    End If
                Catch ex As Exception
                    ' Any failure in activation, tag lookup or command sending lands here with the
                    ' same message.
                    EchoString(ActEdt, "DS> Unable To Set Focus to CAD Engine !!!", True)
                End Try
            End If
        End If
    End Sub

    Private Sub FolLst_SelectedIndexChanged(ByVal sender As Object, _
                                            ByVal e As System.EventArgs) Handles FolLst.SelectedIndexChanged
        If BricscadApp.DocumentManager.Count > 0 Then
            ' Ignores selection changes raised while IsInit is True, such as when FillList clears
            ' the list.
            If Not IsInit Then
                FillGrid()
            End If
        End If
    End Sub

    Private Sub FolSel_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles FolSel.Click
        If BricscadApp.DocumentManager.Count > 0 Then
            Using BrwFol As New FolderBrowserDialog
                BrwFol.Description = "Select Symbol Folder"
                BrwFol.ShowNewFolderButton = True
                If IsValid(SymFol) Then BrwFol.SelectedPath = SymFol
                If BrwFol.ShowDialog = Windows.Forms.DialogResult.OK Then
                    SymFol = BrwFol.SelectedPath
                    ' The new folder is saved right away, so the next form load starts from it.
                    RegPutValue("MapWorks", ObjKey, "SymFol", SymFol)
                    StaLab.Text = SymFol
                    WebLod.Enabled = True
                    FillList()
                    ' Selecting index 0 raises FolLst_SelectedIndexChanged. FillList has already
                    ' reset IsInit to False, so that handler fills the grid.
                    If FolLst.Items.Count > 0 Then
                        FolLst.SelectedIndex = 0
                        SymInf.Enabled = True
                    End If
                End If
            End Using
        End If
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, _
                              ByVal e As System.EventArgs) Handles Me.Load
        'is this dark theme?
        If DarkTheme(ActEdt) Then SetDark(Me)
        'set form caption
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        ' The scale factor comes back as text, with 0.3 as the default. FillGrid converts it with
        ' CSng.
        SclFac.Text = RegGetValue("MapWorks", ObjKey, "SclFac", "0.3")
        If IsValid(SymFol) Then
            If Directory.Exists(SymFol) Then
                StaLab.Text = SymFol
                WebLod.Enabled = True
                FillList()
                If FolLst.Items.Count > 0 Then
                    FolLst.SelectedIndex = 0
                    SymInf.Enabled = True
                End If
                ' Runs after the selection change above has already filled the grid, so the grid
                ' is rebuilt again. With no subfolders, FolLst.Text is empty and the root folder
                ' itself is scanned.
                FillGrid()
            Else
                StaLab.Text = "Symbol Folder Doesn't Exist!"
            End If
        Else
            StaLab.Text = "Use System Settings to set symbol folder!"
        End If
        ' Only from here on do the FolLst and SclFac handlers rebuild the grid, unless FillList
        ' has already cleared the flag.
        IsInit = False
    End Sub

    Private Sub SclFac_SelectedIndexChanged(ByVal sender As Object, _
                                            ByVal e As System.EventArgs) Handles SclFac.SelectedIndexChanged
        If BricscadApp.DocumentManager.Count > 0 Then
            FillGrid()
        End If
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles ShoHlp.Click
        If BricscadApp.DocumentManager.Count > 0 Then
            ShowHelp(ActEdt, ObjKey)
        End If
    End Sub

    Private Sub SymInf_Click(ByVal sender As Object, _
                             ByVal e As System.EventArgs) Handles SymInf.Click
        ' CurrentCell is checked first, so an empty grid with no selection shows nothing.
        If BricscadApp.DocumentManager.Count > 0 AndAlso FilGrd.CurrentCell IsNot Nothing Then
            MsgBox(DwgInformation(CStr(FilGrd.Item(1, FilGrd.CurrentCell.RowIndex).Tag)), _
                   MsgBoxStyle.OkOnly, "Drawing Properties")
        End If
    End Sub

    Private Sub WebLod_Click(ByVal sender As Object, _
                             ByVal e As System.EventArgs) Handles WebLod.Click
        If BricscadApp.DocumentManager.Count > 0 Then
            If Directory.Exists(SymFol) Then
                If MsgBox("Download Sample Symbol Library?" & vbCrLf & vbCrLf & _
                          "The drawing files will be extracted to the target" & vbCrLf & _
                          "folders, replacing existing files of the same name!", _
                          MsgBoxStyle.OkCancel, _
                          "MapWorks Symbols") = MsgBoxResult.Ok Then
                    Dim WebNam As String = "https://www.vendor.example/patches/symbols.zip"
                    Dim ZipNam As String = IO.Path.GetTempPath & "symbols.zip"
                    ' Clears out any archive left in the temp folder by an earlier run before the
                    ' new download.
                    IO.File.Delete(ZipNam) 'delete if exists
                    Dim DwnTim As DateTime = Now
                    EchoString(ActEdt, "DS> Downloading Library ... ", False)
                    ' DoEvents lets the echoed status line show before the blocking download
                    ' starts.
                    DoEvents()
                    Try
                        My.Computer.Network.DownloadFile(WebNam, ZipNam)
                    Catch ex As Exception
                        EchoString(ActEdt, "DS> Unable To Download Library !!!", True)
                        Exit Sub
                    End Try
                    ' Elapsed time is measured from DwnTim. The extraction message later in this
                    ' handler uses the same start, so its time includes the download.
                    EchoString(ActEdt, "DS> Downloading Library ... " & Now.Subtract(DwnTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    DoEvents()
                    If IO.File.Exists(ZipNam) Then
                        EchoString(ActEdt, "DS> Extracting Library ... ", False)
                        DoEvents()
                        ' Extraction overwrites files of the same name in SymFol, as the prompt
                        ' warns. The archive is deleted afterwards.
                        DecompressZip(ZipNam, SymFol)
                        IO.File.Delete(ZipNam)
                        EchoString(ActEdt, "DS> Extracting Library ... " & Now.Subtract(DwnTim).TotalSeconds.ToString("0.000 Seconds"), True)
                        DoEvents()
                        ' The folder list is rebuilt because the archive may have added new
                        ' subfolders.
                        FillList()
                        If FolLst.Items.Count > 0 Then
                            FolLst.SelectedIndex = 0
                            SymInf.Enabled = True
                        End If
                    End If
                End If
            Else
                MsgBox("Select Symbol Folder First", MsgBoxStyle.Exclamation, Me.Text)
            End If
        End If
    End Sub

    Private Sub FillGrid()
        ' Skipped while IsInit is True. CSng below throws if SclFac holds non-numeric text.
        If Not IsInit Then
            '
            'check for symbols in that folder
            '
            Dim SymScl As Single = CSng(SclFac.Text)
            ' Only .dwg files directly inside the selected subfolder are listed, not files in its
            ' subfolders.
            Dim SymLst() As String = Directory.GetFiles(SymFol & "\" & FolLst.Text, "*.dwg")
            '
            'turn the fluttering off to make it faster
            '
            FilGrd.SuspendLayout()
            '
            'clear the grid
            '
            FilGrd.Rows.Clear()
            If SymLst.Length > 0 Then
                For Each SymPat As String In SymLst
                    ' The scale is passed through to DwgBitmap. The result may be Nothing, and the
                    ' row is still added.
                    Dim CurSym As Bitmap = DwgBitmap(SymPat, SymScl)
                    FilGrd.Rows.Add(New Object() {CurSym, Path.GetFileNameWithoutExtension(SymPat)})
                    ' The full path is stored in the name cell's Tag. Double-click insert and
                    ' SymInf both read it from there.
                    FilGrd.Item(1, FilGrd.RowCount - 1).Tag = SymPat
                    ' Row height is 15% taller than the image. For example, a 100-pixel bitmap
                    ' gives a row 115 pixels high. Rows without a bitmap keep the default height.
                    If CurSym IsNot Nothing Then FilGrd.Rows(FilGrd.RowCount - 1).Height = CInt(CurSym.Height * 1.15)
                Next
            End If
            FilGrd.ResumeLayout()
            FilGrd.AutoResizeColumns()
        End If
    End Sub

    Private Sub FillList()
        ' Raising the flag stops FolLst_SelectedIndexChanged, fired by Items.Clear, from
        ' rebuilding the grid with a stale folder name.
        IsInit = True
        FolLst.Items.Clear()
        Dim SymDir As String() = Directory.GetDirectories(SymFol, "*.*")
        For Each FolNam As String In SymDir
            ' Only the last path segment is stored. FillGrid rebuilds the full path as SymFol &
            ' "\" & name.
            FolLst.Items.Add(Path.GetFileName(FolNam))
        Next
        ' The flag is left False even during form load, so later selection changes do rebuild the
        ' grid.
        IsInit = False
    End Sub

End Class
