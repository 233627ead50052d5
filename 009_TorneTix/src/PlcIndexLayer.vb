' Moves selected lightweight polylines onto two layers by elevation: a polyline whose elevation is
' a multiple of the major interval goes to the major layer, and every other one goes to the minor
' layer. Load fills both layer lists from the drawing and restores the last interval from the
' registry. Accept stays disabled until a selection succeeds, and closing the form saves the
' interval again.
Imports System.Windows.Forms
Imports Bricscad.EditorInput
Imports TorneTix.SupExtEditor
Imports TorneTix.SupExtControls
Imports TorneTix.SupExtDatabase
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Public Class PlcIndexLayer

#Region "Variables"
    Private LayLst As List(Of String)
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Serves both as the registry key for saved settings and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PlcLayInd"
#End Region

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Dim MajIntVal As Integer = ToInteger(MajInt.Text)
        If MajIntVal = 0 Then
            MessageBox.Show("Major interval must be a non-zero number.", Me.Text)
            MajInt.Focus()
            Return
        End If
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim MajLayId As ObjectId = LayerAdd(ActDbs, MajLay.Text, -1)
            Dim MinLayId As ObjectId = LayerAdd(ActDbs, MinLay.Text, -1)
            For Each TmpOid As ObjectId In OidLst
                Dim ActPly As Polyline = DirectCast(TmpOid.GetObject(OpenMode.ForWrite), Polyline)
                ' Rounding to three decimals absorbs tiny drift: 250.0004 becomes 250, and 250 Mod
                ' 10 = 0 gives major, while 245 or 12.5 leave a remainder and give minor.
                If Math.Round(ActPly.Elevation, 3) Mod MajIntVal = 0 Then
                    ActPly.LayerId = MajLayId
                Else
                    ActPly.LayerId = MinLayId
                End If
            Next
            ' Without Commit, the layer changes are discarded when the transaction is disposed.
            ActTrn.Commit()
        End Using

        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub HelpShow_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "MajInt", MajInt.Text)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then
            Me.Text = "MapWorks " & Me.Text
        End If
        MajInt.Text = RegGetValue("MapWorks", ObjKey, "MajInt", "10")
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            LayLst = LayerList(ActDbs, False)
            ActTrn.Commit()
        End Using
        ' The list is sorted once and then shared by both combo boxes.
        LayLst.Sort()
        MajLay.Items.AddRange(LayLst.ToArray)
        MajLay.Text = "CONTMAJ"
        MinLay.Items.AddRange(LayLst.ToArray)
        MinLay.Text = "CONTMIN"
        SelInf.Text = ""
        Accept.Enabled = False
        Cancel.Focus()
    End Sub

    Private Sub SelPol_Click(sender As Object, e As EventArgs) Handles SelPol.Click
        ' The form is hidden so the user can pick in the drawing, and it reappears whether or not
        ' the prompt succeeds.
        Me.Hide()
        ActEdt.WriteMessage(vbLf & "DS> Select Polylines ...")
        Dim TypVals As New List(Of TypedValue)
        ' DXF group code 0 filters by entity type.
        TypVals.Add(New TypedValue(0, "LWPOLYLINE"))
        Dim Filter As New SelectionFilter(TypVals.ToArray)
        Dim SelLst As PromptSelectionResult = ActEdt.GetSelection(Filter)
        If SelLst.Status = PromptStatus.OK Then
            ' A new selection replaces any earlier one.
            OidLst = New List(Of ObjectId)(SelLst.Value.GetObjectIds)
            SelInf.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"
            Accept.Enabled = True
        End If
        Me.Show()
    End Sub
#End Region

End Class
