' Lists the block references returned by CoresInDrawing by their keys and zooms the editor onto
' the one picked. Loading fills WrkDic and the list under a document lock and transaction, and
' selection looks the chosen key up in WrkDic. The scale box starts at, and can be reset to, the
' current VIEWSIZE.
Imports Bricscad.ApplicationServices
Imports BrxDb = Teigha.DatabaseServices
Public Class GeoBoreZoom
    ''' <summary>
    ''' Maps each list entry's text to its block reference and is filled on load.
    ''' </summary>
    Private WrkDic As Dictionary(Of String, BrxDb.ObjectId)

    Private Sub CorLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CorLst.SelectedIndexChanged
        Using LckDoc As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
            Using FrmTrs As BrxDb.Transaction = ActDbs.TransactionManager.StartTransaction
                ' The list text is one of WrkDic's keys, and GetObject needs the open transaction.
                Dim ActBor As BrxDb.BlockReference = WrkDic.Item(CorLst.Text).GetObject(BrxDb.OpenMode.ForRead)
                ActEdt.ZoomCenter(ActBor.Position, SupExtStrings.ToDouble(ZomScl.Text))
                FrmTrs.Commit()
            End Using
        End Using
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme = True Then Me.SetDark()
        ' Shows two decimals, so 125.5 becomes "125.50".
        ZomScl.Text = CDbl(Application.GetSystemVariable("VIEWSIZE")).ToString("0.00")
        Using LckDoc As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
            Using FrmTrs As BrxDb.Transaction = ActDbs.TransactionManager.StartTransaction
                WrkDic = CoresInDrawing()
                If WrkDic.Count > 0 Then
                    For Each ActPar As KeyValuePair(Of String, BrxDb.ObjectId) In WrkDic
                        CorLst.Items.Add(ActPar.Key)
                    Next
                    ' Sorting reorders only the display, because lookups go by text.
                    CorLst.Sorted = True
                End If
                FrmTrs.Commit()
            End Using
        End Using

    End Sub


    Private Sub SclCur_Click(sender As Object, e As EventArgs) Handles SclCur.Click
        ZomScl.Text = CDbl(Application.GetSystemVariable("VIEWSIZE")).ToString("0.00")
    End Sub
End Class
