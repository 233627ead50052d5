Imports Xunit

''' <summary>Dialogs whose designer loads an image list (ImgLst/BtnImg.ImageStream) from the form's resources.</summary>
Public Class ImageListTests

    <Fact>
    Public Sub AppAbout_Opens_NoModuleTicked()
        Using Dlg As New TorneTix.AppAbout
            Dlg.Show()
            Assert.Equal(7, Dlg.ModLst.Items.Count)
            Assert.Equal(0, Dlg.ModLst.CheckedItems.Count)
            Dlg.Accept.PerformClick()
            Assert.False(Dlg.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DrwMapGrid_OpensAndCancels()
        Using Dlg As New TorneTix.DrwMapGrid
            Dlg.Show()
            Assert.StartsWith("MapWorks ", Dlg.Text)
            Dlg.Cancel.PerformClick()
            Assert.False(Dlg.Visible)
        End Using
    End Sub

End Class
