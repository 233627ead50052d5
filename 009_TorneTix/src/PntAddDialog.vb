' Provides a BricsCAD dialog for adding survey points one at a time by number, group, northing,
' easting, elevation and description. On load it restores five retain checkboxes from the registry
' under ObjKey, fills the group and elevation lists, and proposes the next point number; on close
' it writes those checkboxes back. Picking a point hides the form, prompts in the editor and fills
' in the coordinates. Process builds a SurveyPoint, adds it through Points.Add inside a
' transaction, then advances the number and clears each field whose retain box is unchecked.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Teigha.Runtime

Public Class PntAddDialog

    ''' <summary>
    ''' True only between a successful add and the end of the field reset; while it is set,
    ''' Process_Click does nothing.
    ''' </summary>
    Dim AddAct As Boolean = False
    ''' <summary>
    ''' Registry subkey for the retain settings, and the topic passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "PntAddSng"

    'CLICK TO LET THE USER SELECT A POINTS NUMBER
    Private Sub NxtNum_Click(sender As Object, e As EventArgs) Handles NxtNum.Click
        ' GetNext runs inside a transaction on the active database; the whole proposed number is
        ' then selected so typing replaces it.
        Using Tm As Transaction = ActDbs().TransactionManager.StartTransaction()
            PntNum.Text = GetNext().ToString()
            PntNum.SelectionStart = 0
            PntNum.SelectionLength = Len(PntNum.Text)
            PntNum.Focus()
            Tm.Commit()
        End Using
    End Sub

    'CLOSE DIALOG
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saved on every close so the next Load restores the same retain choices.
        RegPutValue("MapWorks", ObjKey, "RetGrp", RetGrp.Checked)
        RegPutValue("MapWorks", ObjKey, "RetNor", RetNor.Checked)
        RegPutValue("MapWorks", ObjKey, "RetEas", RetEas.Checked)
        RegPutValue("MapWorks", ObjKey, "RetElv", RetElv.Checked)
        RegPutValue("MapWorks", ObjKey, "RetDes", RetDes.Checked)
    End Sub

    'ESC CLOSES THIS DIALOG
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    'LOAD DIALOG
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt()) Then SetDark(Me)
        ' The product prefix is added to the title only when no debugger is attached.
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        RetGrp.Checked = RegGetValue("MapWorks", ObjKey, "RetGrp", False)
        RetNor.Checked = RegGetValue("MapWorks", ObjKey, "RetNor", False)
        RetEas.Checked = RegGetValue("MapWorks", ObjKey, "RetEas", False)
        RetElv.Checked = RegGetValue("MapWorks", ObjKey, "RetElv", False)
        RetDes.Checked = RegGetValue("MapWorks", ObjKey, "RetDes", False)
        Using tr As Transaction = ActDbs().TransactionManager.StartTransaction()
            Dim GrpStr As List(Of String) = GroupNames()
            ' The group box is prefilled only when at least one group exists, and the first name
            ' becomes the default.
            If GrpStr.Count > 0 Then
                PntGrp.Items.AddRange(GrpStr.ToArray)
                PntGrp.Text = CStr(PntGrp.Items.Item(0))
            End If
            PntNum.Text = GetNext().ToString()
            ' The elevation box lists the keys of the name dictionary, so its text may be a name
            ' rather than a number; Process_Click passes such text to ElevAtPoint.
            PntElv.Items.AddRange(KeyArray(GetNameDict))
            tr.Commit()
        End Using
        KeyPreview = True
        DoEvents()
    End Sub

    'PICK POINT O THE SCREEN
    Private Sub PntPik_Click(sender As Object, e As EventArgs) Handles PntPik.Click
        ' The form is hidden so the drawing can be clicked, and it is shown again below whether or
        ' not the prompt succeeded.
        FormHide(ActEdt(), Me, False)
        Dim LlcOpt As New PromptPointOptions(vbCrLf & "DS> Point Location: ")
        Dim PqrPnt As PromptPointResult = ActEdt().GetPoint(LlcOpt)
        If PqrPnt.Status = PromptStatus.OK Then
            PntNor.Text = Format(PqrPnt.Value.Y, "0.00000000")
            PntEas.Text = Format(PqrPnt.Value.X, "0.00000000")
            ' The picked Z is copied only when elevation is not retained and the box is empty or
            ' numeric, so a chosen name is kept.
            If Not RetElv.Checked Then
                If PntElv.Text = "" Or IsNumeric(PntElv.Text) Then PntElv.Text = Format(PqrPnt.Value.Z, "0.00000000")
            End If
            PntElv.Focus()
        End If
        FormShow(ActEdt(), Me, False)
    End Sub

    'PROCESS POINT CREATION
    Private Sub Process_Click(sender As Object, e As EventArgs) Handles Process.Click
        If AddAct = False Then
            Using tr As Transaction = ActDbs().TransactionManager.StartTransaction()
                Dim SrvPnt As New SurveyPoint
                If IsNumeric(PntNor.Text) AndAlso IsNumeric(PntEas.Text) Then
                    SrvPnt.Point = PntNum.Text
                    SrvPnt.Northing = CDbl(PntNor.Text)
                    SrvPnt.Easting = CDbl(PntEas.Text)
                    ' An empty box gives 0 and a number is used as typed. Any other text is
                    ' resolved by ElevAtPoint, and its result is applied only when above -32000.
                    If PntElv.Text = "" Then
                        SrvPnt.Elevation = 0
                    ElseIf IsNumeric(PntElv.Text) Then
                        SrvPnt.Elevation = CDbl(PntElv.Text)
                    Else
                        Dim Elv As Double = ElevAtPoint(SrvPnt.Location, PntElv.Text)
                        If Elv > -32000 Then SetElevAbsolute(SrvPnt.Location, Elv)
                    End If
                    SrvPnt.RawDescription = PntDes.Text
                    SrvPnt.FullDescription = PntDes.Text
                    Dim PntLst As New List(Of SurveyPoint)({SrvPnt})
                    ' The add counts as successful only when Points.Add returns one entry for the
                    ' one point submitted.
                    If Points.Add(PntLst, True, PntGrp.Text).Count = PntLst.Count Then
                        AddAct = True
                        ' For example, "125" becomes "126", and "12.7" is rounded by CLng to 13
                        ' and becomes "14"; non-numeric text such as "A12" clears the field.
                        If IsNumeric(PntNum.Text) AndAlso Math.Abs(CDbl(PntNum.Text)) < Long.MaxValue Then
                            PntNum.Text = Format(CLng(PntNum.Text) + 1, "")
                        Else
                            PntNum.Text = ""
                        End If
                        ' Each unchecked retain box clears its field for the next entry.
                        If Not RetGrp.Checked Then PntGrp.Text = ""
                        If Not RetNor.Checked Then PntNor.Text = ""
                        If Not RetEas.Checked Then PntEas.Text = ""
                        If Not RetElv.Checked Then PntElv.Text = ""
                        If Not RetDes.Checked Then PntDes.Text = ""
                        PntNum.Focus()
                        AddAct = False
                    Else
                        MsgBox("Error Creating Point", MsgBoxStyle.Exclamation, Me.Text)
                    End If
                Else
                    MsgBox("Error Creating Point", MsgBoxStyle.Exclamation, Me.Text)
                End If
                ' The transaction is committed on the error paths too.
                tr.Commit()
            End Using
            ' Refreshes the editor display after the point is added.
            ActEdt().UpdateScreen()
            DoEvents()
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt(), ObjKey)
    End Sub

    Private Sub TilesKeyDown(sender As Object, e As KeyEventArgs) Handles PntNum.KeyDown, PntDes.KeyDown, PntElv.KeyDown, PntEas.KeyDown, PntNor.KeyDown
        ' Ctrl+Enter in any of the five entry fields acts as a click on Process.
        If e.Control And e.KeyCode = Keys.Enter Then Process.PerformClick()
    End Sub

End Class
