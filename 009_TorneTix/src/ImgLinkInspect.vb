Imports System.IO
Imports Teigha.DatabaseServices

''' <summary>
''' Palette control of ImgLnkIns: shows the picture that a symbol links to (a block whose
''' hyperlink names an image file, as ImgSymPlc places them), with its path.
''' </summary>
Public Class ImgLinkInspect
    ''' <summary>
    ''' The image file shown, empty when none.
    ''' </summary>
    Friend ImgFil As String = ""

    ''' <summary>
    ''' The image file an entity links to: the last hyperlink naming a .jpg, .png or .tif,
    ''' a relative name taken from the drawing's folder, a missing one searched on the support
    ''' path. Empty when the entity has no such link.
    ''' </summary>
    Friend Shared Function LinkPath(CurEnt As Entity) As String
        Dim ImgNam As String = ""
        For Each ImgLnk As HyperLink In CurEnt.Hyperlinks
            Dim LnkExt As String = Path.GetExtension(ImgLnk.Name).ToUpper
            If Not (LnkExt = ".JPG" Or LnkExt = ".JPEG" Or LnkExt = ".PNG" Or LnkExt = ".TIF") Then Continue For
            If ImgLnk.SubLocation <> "" Then
                ImgNam = ImgLnk.SubLocation & ImgLnk.Name
            ElseIf IsRelativeName(ImgLnk.Name) Then
                ImgNam = GetRelativeRev(DwgFull(ActEdt), ImgLnk.Name)
            Else
                ImgNam = ImgLnk.Name
            End If
        Next
        If ImgNam <> "" AndAlso Not File.Exists(ImgNam) Then
            Dim RelPth As String = ActEdt.FindInPath(Path.GetFileName(ImgNam), True)
            If IsValid(RelPth) Then ImgNam = RelPth
        End If
        Return ImgNam
    End Function

    ''' <summary>
    ''' Shows the image of the entity; the picture is read through a copy in memory so the file
    ''' stays free to be edited.
    ''' </summary>
    Friend Sub LinkShow(EntOid As ObjectId)
        Using LckDoc As Bricscad.ApplicationServices.DocumentLock = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument
            Using LnkTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                ImgFil = LinkPath(EntOid.GetObject(OpenMode.ForRead))
                LnkTrn.Commit()
            End Using
        End Using
        If ImgBox.Image IsNot Nothing Then ImgBox.Image.Dispose() : ImgBox.Image = Nothing
        If ImgFil = "" Then
            LnkNam.Text = "No Image Link"
        ElseIf Not File.Exists(ImgFil) Then
            LnkNam.Text = "Not Found: " & ImgFil
            ImgFil = ""
        Else
            LnkNam.Text = ImgFil
            Using ImgStm As New MemoryStream(File.ReadAllBytes(ImgFil))
                ImgBox.Image = New Bitmap(Image.FromStream(ImgStm))
            End Using
        End If
        LnkOpn.Enabled = ImgFil <> ""
    End Sub

    Private Sub ImgLinkInspect_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        LnkOpn.Enabled = False
    End Sub

    Private Sub LnkOpn_Click(sender As Object, e As EventArgs) Handles LnkOpn.Click
        If File.Exists(ImgFil) Then Process.Start(ImgFil)
    End Sub

    Private Sub LnkSel_Click(sender As Object, e As EventArgs) Handles LnkSel.Click
        Dim EntPro As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Select Linked Symbol: ")
        Dim EntRes As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetEntity(EntPro)
        If EntRes.Status = Bricscad.EditorInput.PromptStatus.OK Then LinkShow(EntRes.ObjectId)
    End Sub

End Class
