' Rebuilds the parcel grid from the Parcels store: each key from Parcels.List becomes one row of
' key, ObjCnt as text and DesVal, read inside a transaction.
Imports System.Collections.Generic

Imports Teigha
Imports Teigha.DatabaseServices

Partial Public Class ParManager

    Private Sub ListUpdate()

        ' Layout is suspended during the clear-and-refill so the grid lays out once when resumed.
        ParGrd.SuspendLayout()

        ParGrd.Rows.Clear()

        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim ParLst As List(Of String) = Parcels.List()

            If ParLst IsNot Nothing Then

                If ParLst.Count > 0 Then

                    For Each ParKey As String In ParLst

                        Dim ParInf As Parcels.ParcelInfo = Parcels.GetData(ParKey, False)

                        ParGrd.Rows.Add(ParKey, ParInf.ObjCnt.ToString, ParInf.DesVal)

                    Next

                End If

            End If

            Trans.Commit()

        End Using

        ParGrd.ResumeLayout()

    End Sub

End Class
