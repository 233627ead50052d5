Imports Teigha.DatabaseServices

''' <summary>
''' Edits the strata records stored on the borehole blocks of the drawing. Depth and elevation
''' follow from the thicknesses and the collar: each row's depth is the sum of the thicknesses
''' down to its base, its elevation the collar less that depth.
''' </summary>
Public Class GeoBoreEditor
    ''' <summary>
    ''' Borehole blocks by core name, filled on load.
    ''' </summary>
    Private WrkDic As New Dictionary(Of String, ObjectId)
    ''' <summary>
    ''' Tables read or edited so far, by core name; only these are written back on OK.
    ''' </summary>
    Private DatDic As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
    Private ColElv As Double = 0
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Private ObjKey As String = "GeoBorEdt"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        WrkGrd.EndEdit()
        Using LckDoc As Bricscad.ApplicationServices.DocumentLock = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument
            Using BorTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each DatPar As KeyValuePair(Of String, DataTable) In DatDic
                    Dim HdrDic As Dictionary(Of String, String) = GeoBoreSupport.GetBoreHead(WrkDic(DatPar.Key))
                    BoreCalc(DatPar.Value, CollarOf(HdrDic))
                    GeoBoreSupport.SetBoreData(WrkDic(DatPar.Key), DatPar.Value)
                Next
                BorTrn.Commit()
            End Using
        End Using
        ActEdt.EchoString("DS> (" & DatDic.Count.ToString & ") Boreholes Updated", True)
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Depth and elevation of each row from the thicknesses above it and the collar.
    ''' </summary>
    Friend Shared Sub BoreCalc(HolDat As DataTable, ColZ As Double)
        If Not (HolDat.Columns.Contains("Thick") And HolDat.Columns.Contains("Depth")) Then Exit Sub
        Dim TotDep As Double = 0
        For Each HolRow As DataRow In HolDat.Rows
            If HolRow.RowState = DataRowState.Deleted Then Continue For
            If Not IsDBNull(HolRow("Thick")) Then TotDep += CDbl(HolRow("Thick"))
            HolRow("Depth") = TotDep
            If HolDat.Columns.Contains("Elevation") Then HolRow("Elevation") = ColZ - TotDep
        Next
    End Sub

    Private Shared Function CollarOf(HdrDic As Dictionary(Of String, String)) As Double
        For Each HdrPar As KeyValuePair(Of String, String) In HdrDic
            If HdrPar.Key.ToUpper.StartsWith("COLLAR") Then Return SupExtStrings.ToDouble(HdrPar.Value)
        Next
        Return 0
    End Function

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub CorLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CorLst.SelectedIndexChanged
        WrkGrd.EndEdit()
        Dim CorNam As String = CorLst.Text
        If Not WrkDic.ContainsKey(CorNam) Then Exit Sub
        Using BorTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim HdrDic As Dictionary(Of String, String) = GeoBoreSupport.GetBoreHead(WrkDic(CorNam))
            ColElv = CollarOf(HdrDic)
            If Not DatDic.ContainsKey(CorNam) Then
                Dim HolDat As DataTable = GeoBoreSupport.GetBoreData(WrkDic(CorNam))
                ' A borehole without records gets the standard columns to fill in.
                If HolDat.Columns.Count = 0 Then HolDat = GeoBoreSupport.NewBoreEmpty
                DatDic.Add(CorNam, HolDat)
            End If
            BorCol.Text = "Collar: " & ColElv.ToString("0.00")
            BorTrn.Commit()
        End Using
        WrkGrd.DataSource = DatDic(CorNam)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        Using BorTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            WrkDic = GeoBoreSupport.CoresInDrawing()
            BorTrn.Commit()
        End Using
        For Each CorNam As String In WrkDic.Keys
            CorLst.Items.Add(CorNam)
        Next
        If CorLst.Items.Count > 0 Then
            CorLst.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "CorLst", "")
            If CorLst.SelectedIndex < 0 Then CorLst.SelectedIndex = 0
        Else
            Accept.Enabled = False
            BorCol.Text = "No Boreholes In Drawing"
        End If
        KeyPreview = True
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "CorLst", CorLst.Text)
    End Sub

    Private Sub ReCalc_Click(sender As Object, e As EventArgs) Handles ReCalc.Click
        WrkGrd.EndEdit()
        If DatDic.ContainsKey(CorLst.Text) Then BoreCalc(DatDic(CorLst.Text), ColElv)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
