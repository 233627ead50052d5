Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Lists picked drawing points with their coordinates in the alternate system (the PrjAltSys
''' setting), for copying or saving.
''' </summary>
Public Class PrjAltList

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PrjAltLst"

#Region "Buttons"

    ''' <summary>
    ''' Accept and Cancel both just close the form, so the list survives only through copy or save.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub CpyClp_Click(sender As Object, e As EventArgs) Handles CpyClp.Click
        ' An empty grid copies nothing, so the clipboard keeps what it held before.
        If PntGrd.RowCount > 0 Then Clipboard.SetText(ListText)
    End Sub

    Private Sub LstClr_Click(sender As Object, e As EventArgs) Handles LstClr.Click
        ' Clearing the grid also restarts the Id numbering, because AddPoint numbers each row from
        ' the current row count.
        PntGrd.Rows.Clear()
    End Sub

    ''' <summary>
    ''' The form is hidden while the editor prompts, so the user can pick in the drawing, and it is
    ''' shown again once picking ends.
    ''' </summary>
    Private Sub PikPnt_Click(sender As Object, e As EventArgs) Handles PikPnt.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        ' Each accepted pick adds its row at once, so the points picked before Enter or Escape
        ' stay in the list.
        Do
            ' Enter, Escape or any other non-OK status ends the picking.
            Dim PntOpt As New PromptPointOptions(vbCrLf & "DS> Pick Location (Enter to End):") : PntOpt.AllowNone = True
            Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt)
            If PntRes.Status <> PromptStatus.OK Then Exit Do
            AddPoint(PntRes.Value)
        Loop

        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    Private Sub SavFil_Click(sender As Object, e As EventArgs) Handles SavFil.Click
        If PntGrd.RowCount = 0 Then Exit Sub
        Using FilDlg As New SaveFileDialog
            ' Both filter choices save the same comma-separated ListText; only the file extension
            ' differs.
            FilDlg.Filter = "Text File (*.txt)|*.txt|Comma Separated Values (*.csv)|*.csv"
            FilDlg.Title = "Save Coordinate List"
            If FilDlg.ShowDialog = DialogResult.OK Then IO.File.WriteAllText(FilDlg.FileName, ListText)
        End Using
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
        ' SelectSystem starts from the current name. A result that is not valid, for example when
        ' the selection is cancelled, leaves SysNam as it was.
        Dim PrjSys As String = Project.SelectSystem(SysNam.Text)
        If SupExtStrings.IsValid(PrjSys) Then SysNam.Text = PrjSys
    End Sub

#End Region

#Region "List"

    ''' <summary>
    ''' One row: drawing north and east, then the alternate north/latitude and east/longitude.
    ''' Geographic systems keep 8 decimals, projected ones 3.
    ''' </summary>
    Friend Sub AddPoint(ByVal DwgPnt As Point3d)

        ' Converts from the drawing's system to the chosen one. X holds east and Y holds north in
        ' both points.
        Dim AltPnt As Point3d = Project.TransformPoint(Project.DwgCodeGet, SysNam.Text, DwgPnt)
        Dim AltFmt As String = "0.000"
        ' For example, a lat/long system shows 45.12345678, while a projected one shows
        ' 512345.678.
        If Project.IsProjected(SysNam.Text) = False Then AltFmt = "0.00000000"

        ' Columns are Id, drawing north, drawing east, alternate north and alternate east; the Id
        ' is one more than the current row count, so the third pick gets "3".
        PntGrd.Rows.Add(New Object() {(PntGrd.RowCount + 1).ToString, DwgPnt.Y.ToString("0.000"), DwgPnt.X.ToString("0.000"), _
                                      AltPnt.Y.ToString(AltFmt), AltPnt.X.ToString(AltFmt)})

    End Sub

    ''' <summary>
    ''' Builds a header that names the alternate system, then one comma-joined line per grid row in
    ''' column order; system "XY" gives the header "Id,North,East,XY North,XY East".
    ''' </summary>
    Private Function ListText() As String
        Dim LstStr As New System.Text.StringBuilder
        LstStr.AppendLine("Id,North,East," & SysNam.Text & " North," & SysNam.Text & " East")
        For RowIdx As Integer = 0 To PntGrd.RowCount - 1
            Dim ValLst As New List(Of String)
            For ColIdx As Integer = 0 To PntGrd.ColumnCount - 1
                ValLst.Add(CStr(PntGrd.Item(ColIdx, RowIdx).Value))
            Next
            LstStr.AppendLine(String.Join(",", ValLst))
        Next
        Return LstStr.ToString
    End Function

    Private Sub SysNam_TextChanged(sender As Object, e As EventArgs) Handles SysNam.TextChanged
        SysDes.Text = Project.SystemDetails(SysNam.Text).DesStr
        ' Rows made for another system no longer match it.
        PntGrd.Rows.Clear()
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stored under the shared "PrjAltCrd" key that PrjCursorTrack also reads, so the system
        ' chosen here becomes its alternate system too.
        SupExtRegistry.RegPutValue("MapWorks", "PrjAltCrd", "AltSys", SysNam.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' Setting SysNam from the registry raises SysNam_TextChanged, which fills the description and
    ''' clears the still-empty grid.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' The same setting as the alternate system dialog (PrjAltSysSet).
        SysNam.Text = SupExtRegistry.RegGetValue("MapWorks", "PrjAltCrd", "AltSys", AppAltSys)
        ' Shows the drawing's system code, which AddPoint uses as the source of every conversion.
        DwgSys.Text = Project.DwgCodeGet
    End Sub

#End Region

End Class
