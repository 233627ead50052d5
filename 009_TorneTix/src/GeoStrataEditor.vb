''' <summary>
''' Edits a strata definition file (code, name, hatch fill, colour, scale, angle, layer, ...),
''' the file the borehole columns and cylinders take their strata from.
''' </summary>
Public Class GeoStrataEditor
    Private StrTbl As DataTable
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Private ObjKey As String = "GeoStrEdt"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        WrkGrd.EndEdit()
        If Not StrFil.Text.IsValid Then
            MsgBox("No Strata File Designated", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        ' Every record needs a code, and no code may appear twice: the drawings look strata up
        ' by code.
        Dim CodLst As New List(Of String)
        For Each StrRow As DataRow In StrTbl.Rows
            If StrRow.RowState = DataRowState.Deleted Then Continue For
            Dim CodVal As String = IIf(IsDBNull(StrRow("Code")), "", StrRow("Code").ToString.Trim)
            If CodVal.Length = 0 Then
                MsgBox("Strata Code Missing", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
            End If
            If CodLst.Contains(CodVal.ToUpper) Then
                MsgBox("Strata Code Repeated: " & CodVal, MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
            End If
            CodLst.Add(CodVal.ToUpper)
        Next
        StrTbl.AcceptChanges()
        GeoBoreSupport.StrataTablePut(StrFil.Text, StrTbl)
        ActEdt.EchoString("DS> (" & StrTbl.Rows.Count.ToString & ") Strata Written To " & StrFil.Text, True)
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using Dlg As New OpenFileDialog
            Dlg.Filter = "Strata Files (*.csv;*.txt)|*.csv;*.txt|All Files (*.*)|*.*"
            Dlg.Title = "Select Strata File"
            Dlg.CheckFileExists = False
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then StrFil.Text = Dlg.FileName : StrLoad()
        End Using
    End Sub

    ''' <summary>
    ''' Reads the file named in StrFil; a file that does not exist yet gives an empty table.
    ''' </summary>
    Friend Sub StrLoad()
        StrTbl = GeoBoreSupport.StrataTableGet(StrFil.Text)
        WrkGrd.DataSource = StrTbl
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "StrFil", StrFil.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        StrFil.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "StrFil", MapDefault.GeoCstFil)
        StrLoad()
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub StrFil_Leave(sender As Object, e As EventArgs) Handles StrFil.Leave
        StrLoad()
    End Sub

End Class
