' Lets the user pick lightweight polylines and erases those whose elevation is not an exact
' multiple of the major interval typed on the form, keeping the rest. SelPol_Click hides the form,
' prompts for a selection, stores the object ids in OidLst and enables Accept. Accept_Click then
' opens each stored id for write in one transaction, erases the off-interval polylines and
' commits. The interval text is read from the registry under ObjKey when the form loads and
' written back when it closes.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Public Class PlcIntermediate
    '
    Dim OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' The same key names the registry section for the interval and the help topic shown by ShoHlp.
    ''' </summary>
    Dim ObjKey As String = "PlcDelInt"
    '
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click
        '
        Dim MajIntVal As Double
        ' Unparsable or zero input refocuses the box and leaves the form open, since a zero
        ' divisor gives no usable remainder.
        If Not Double.TryParse(MajInt.Text, MajIntVal) OrElse MajIntVal = 0 Then MajInt.Focus() : Exit Sub
        '
        Dim RetVal As New Dictionary(Of String, String)
        '
        Using myT As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            For Each AnOid As ObjectId In OidLst
                '
                Dim APolyline As Polyline = AnOid.GetObject(OpenMode.ForWrite)
                '
                Dim Remainder As Double = Math.Round(APolyline.Elevation, 3) Mod MajIntVal
                '
                Select Case Remainder              ' Compute Remainder when divided by Major Contour Interval
                    '
                    Case 0                         ' Perfect Division
                    ' Elevation is rounded to three decimals first, so with interval 10 an
                    ' elevation of 20.0004 becomes 20 with remainder 0 and is kept, while 25
                    ' leaves 5 and is erased.
                    Case Else                      ' Not a Perfect Division
                        '
                        APolyline.Erase()          ' Delete Intermediate polyline
                        '
                End Select
            Next
            '
            myT.Commit()
            '
        End Using
        '
        Me.Close()
        '
    End Sub
    '
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        ' Closing here still raises FormClosing, so the interval text is saved even when nothing
        ' is erased.
        Me.Close()
    End Sub
    '
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '
        RegPutValue("MapWorks", ObjKey, "MajInt", MajInt.Text)
        '
    End Sub
    '
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' The form follows the editor's dark theme when it is active.
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        '
        '
        MajInt.Text = RegGetValue("MapWorks", ObjKey, "MajInt", "10")
        '
        SelInf.Text = "" : Accept.Enabled = False : Cancel.Focus()
        '
        DoEvents()
        '
    End Sub
    '
    Private Sub SelPol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelPol.Click
        '
        Me.Hide() : ActEdt.WriteMessage(vbLf & "DS> Select Polylines ...")
        '
        Dim flist As New List(Of TypedValue)
        '
        flist.Add(New TypedValue(0, "LWPOLYLINE"))
        '
        Dim selFilter As New SelectionFilter(flist.ToArray)
        '
        Dim PSR As PromptSelectionResult = ActEdt.GetSelection(selFilter)
        '
        If PSR.Status = PromptStatus.OK Then
            '
            OidLst = New List(Of ObjectId)(PSR.Value.GetObjectIds)
            '
            SelInf.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"
            '
            Accept.Enabled = True
            '
        End If
        '
        Me.Show()
        '
    End Sub
    '
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    '
End Class
