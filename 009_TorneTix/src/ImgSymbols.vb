Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Places a symbol block at the place each geotagged photo was taken (its GPS latitude and
''' longitude taken into the drawing's system), linked to the photo by a hyperlink, so that
''' ImgLnkIns shows it and ImgGpsUpd can write a moved symbol back to the photo.
''' </summary>
Public Class ImgSymbols
    ''' <summary>
    ''' Used as the registry key and as the help topic.
    ''' </summary>
    Private ObjKey As String = "ImgSymPlc"
    ''' <summary>
    ''' The symbol made when the drawing has no block of the chosen name.
    ''' </summary>
    Private Const SymBlk As String = "GpsCamera"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If ImgLst.Items.Count = 0 Then
            MsgBox("No Images Designated", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        If Not BlkLst.Text.IsValid Then BlkLst.Text = SymBlk
        Dim SymCnt As Integer = 0
        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim BlkDef As BlockTableRecord = SymbolBlock(BlkLst.Text)
            Dim LayOid As ObjectId = LayerAdd(ActDbs, SymLay.Text, -1)
            For Each ImgItm As Object In ImgLst.Items
                Dim ImgFil As String = ImgItm.ToString
                Dim ImgInf As ImageInfo = GetGeoInfo(ImgFil)
                Dim LatLon As New Point3d(ImgInf.LngVal, ImgInf.LatVal, ImgInf.AltVal)
                ' A photo without a position is reported and left out.
                If LatLon.Equals(Point3d.Origin) Then
                    EchoString(ActEdt, "DS> [" & Path.GetFileNameWithoutExtension(ImgFil) & "] Ignored, Zero Lat/Long !!!", True)
                    Continue For
                End If
                Dim SymPnt As Point3d = Project.FromLatLon(LatLon, -1)
                If Not UseElv.Checked Then SymPnt = New Point3d(SymPnt.X, SymPnt.Y, 0)
                Dim SymRef As BlockReference = SupExtBlockRec.AddInsert(CurSpc, BlkDef, SymPnt, CDbl(SymScl.Value), 0, Nothing)
                SymRef.LayerId = LayOid
                ' A link relative to the drawing's folder keeps working when both move together.
                Dim LnkNam As String = ImgFil
                If RelLnk.Checked AndAlso ActEdt.Titled AndAlso Path.GetDirectoryName(ImgFil).StartsWith(DwgPath(ActEdt).TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase) Then
                    LnkNam = ImgFil.Substring(DwgPath(ActEdt).TrimEnd("\"c, "/"c).Length + 1)
                End If
                SymRef.Hyperlinks.Add(New HyperLink With {.Name = LnkNam, .Description = Path.GetFileName(ImgFil)})
                SymCnt += 1
            Next
            DbsTrn.Commit()
        End Using
        EchoString(ActEdt, "DS> Total of (" & SymCnt.ToString & ") Image Symbols Placed.", True)
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The named block; when the drawing lacks it, a camera symbol of that name is made: a unit
    ''' circle with a tick toward the view direction (up).
    ''' </summary>
    Private Function SymbolBlock(BlkNam As String) As BlockTableRecord
        Dim BlkDef As BlockTableRecord = BlockRecByName(ActDbs, BlkNam)
        If BlkDef IsNot Nothing Then Return BlkDef
        BlkDef = BlockAdd(ActDbs, BlkNam).GetObject(OpenMode.ForWrite)
        SupExtBlockRec.AddCircle(BlkDef, Point3d.Origin, 0.5)
        SupExtBlockRec.AddLine(BlkDef, New Point3d(0, 0.5, 0), New Point3d(0, 1.0, 0))
        Return BlkDef
    End Function

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ImgAdd_Click(sender As Object, e As EventArgs) Handles ImgAdd.Click
        Using ImgDlg As New OpenFileDialog
            ImgDlg.Filter = "All Supported Formats|*.jpg;*.tif|Joint Photographic Experts Group (*.jpg)|*.jpg|Tagged Image File (*.tif)|*.tif"
            ImgDlg.Title = "Select Images"
            ImgDlg.Multiselect = True
            If ImgDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                For Each ImgFil As String In ImgDlg.FileNames
                    If Not ImgLst.Items.Contains(ImgFil) Then ImgLst.Items.Add(ImgFil)
                Next
            End If
        End Using
    End Sub

    Private Sub ImgDel_Click(sender As Object, e As EventArgs) Handles ImgDel.Click
        If ImgLst.SelectedIndex >= 0 Then ImgLst.Items.RemoveAt(ImgLst.SelectedIndex)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        RegPutValue("MapWorks", ObjKey, "BlkLst", BlkLst.Text)
        RegPutValue("MapWorks", ObjKey, "SymLay", SymLay.Text)
        RegPutValue("MapWorks", ObjKey, "SymScl", SymScl.Value)
        RegPutValue("MapWorks", ObjKey, "UseElv", UseElv.Checked)
        RegPutValue("MapWorks", ObjKey, "RelLnk", RelLnk.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        Using ActDbs.TransactionManager.StartTransaction
            BlkLst.Items.AddRange(BlockList(ActDbs).ToArray)
            SymLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
        End Using
        BlkLst.Text = RegGetValue("MapWorks", ObjKey, "BlkLst", SymBlk)
        SymLay.Text = RegGetValue("MapWorks", ObjKey, "SymLay", "ImgSymbols")
        SymScl.Value = CDec(RegGetValue("MapWorks", ObjKey, "SymScl", 1.0))
        UseElv.Checked = RegGetValue("MapWorks", ObjKey, "UseElv", False)
        RelLnk.Checked = RegGetValue("MapWorks", ObjKey, "RelLnk", False)
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
