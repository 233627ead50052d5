' Partial form class with a helper that reports whether a string holds any character other than
' "0".
Partial Public Class PntAddTraverse
    Inherits System.Windows.Forms.Form

    Private Function NotAllZero(ByVal ChkStr As String) As Boolean
        Dim N As Short
        ' Starts False so an empty string, where the loop never runs, returns False; "0050" stops
        ' at N=3 and returns True.
        NotAllZero = False
        For N = 1 To Len(ChkStr)
            If Mid(ChkStr, N, 1) <> "0" Then
                NotAllZero = True
                Exit For
            End If
        Next N
    End Function
    Private Sub ProcClosure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrcBal.Click

    End Sub

End Class
