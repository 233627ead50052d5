Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A small pick list built in code: the names of a dictionary with their descriptions, and
''' OK / Cancel.
''' </summary>
Public Module GenSelectMod

    ''' <summary>
    ''' Lets the user pick from the keys of the dictionary (its values are shown as descriptions).
    ''' Returns the key picked, the keys picked joined by commas when MulSel allows several, or ""
    ''' when nothing is picked or the list is cancelled.
    ''' </summary>
    Public Function SelectItem(ByVal TtlStr As String, ByVal ItmDic As Dictionary(Of String, String), ByVal MulSel As Boolean) As String
        Using SelFrm As New Form
            SelFrm.Text = If(TtlStr, "")
            SelFrm.FormBorderStyle = FormBorderStyle.SizableToolWindow
            SelFrm.ShowInTaskbar = False
            SelFrm.StartPosition = FormStartPosition.CenterScreen
            SelFrm.ClientSize = New Size(420, 320)
            SelFrm.MinimumSize = New Size(260, 200)

            Dim ItmLst As New ListView With {.View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = MulSel,
                                             .Location = New Point(8, 8), .Size = New Size(404, 268),
                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
            ItmLst.Columns.Add("Name", 160)
            ItmLst.Columns.Add("Description", 230)
            If ItmDic IsNot Nothing Then
                For Each ItmPar As KeyValuePair(Of String, String) In ItmDic
                    ItmLst.Items.Add(New ListViewItem({ItmPar.Key, If(ItmPar.Value, "")}))
                Next
            End If
            If ItmLst.Items.Count > 0 Then ItmLst.Items(0).Selected = True
            SelFrm.Controls.Add(ItmLst)

            Dim OkaBtn As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(256, 286), .Width = 75, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            Dim CanBtn As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(337, 286), .Width = 75, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            SelFrm.Controls.Add(OkaBtn) : SelFrm.Controls.Add(CanBtn)
            SelFrm.AcceptButton = OkaBtn : SelFrm.CancelButton = CanBtn
            ' A double click picks the item.
            AddHandler ItmLst.ItemActivate, Sub() SelFrm.DialogResult = DialogResult.OK

            If SelFrm.ShowDialog() <> DialogResult.OK Then Return ""
            Dim KeyLst As List(Of String) = ItmLst.SelectedItems.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList()
            Return String.Join(",", KeyLst)
        End Using
    End Function

End Module
