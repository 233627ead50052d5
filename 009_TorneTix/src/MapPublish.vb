Imports Teigha.DatabaseServices

''' <summary>
''' Publishes the drawing's model space, layer by layer as chosen, to one map file in the
''' drawing's coordinate system (GeoJSON, GML, GPX and OSM carry it as latitude and longitude).
''' </summary>
Public Class MapPublish
    ''' <summary>
    ''' This is both the registry subkey and the help topic.
    ''' </summary>
    Private ObjKey As String = "MapFilPub"

    ''' <summary>
    ''' Both checks reset DialogResult to None before leaving, so a dialog result already set for
    ''' the form is cleared and the dialog is not ended while the target or the layer choice is
    ''' missing.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If TarFil.Text.Length = 0 Then
            MsgBox("No Output File Designated", MsgBoxStyle.Exclamation, Me.Text)
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If
        If LayLst.CheckedItems.Count = 0 Then
            MsgBox("No Layers Chosen", MsgBoxStyle.Exclamation, Me.Text)
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If
        ' Layer names are matched without regard to case, so an entity on layer "ROAD" is picked
        ' up when "Road" is checked.
        Dim LayNms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each LayItm As Object In LayLst.CheckedItems
            LayNms.Add(LayItm.ToString)
        Next
        Using Dt As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ObjLst As New List(Of Entity)
            ' Every object in model space is opened and cast to Entity, and the checked layers
            ' decide which ones are kept; the list keeps model space order.
            For Each Oid As ObjectId In ModelSpace(ActDbs, OpenMode.ForRead)
                Dim CurEnt As Entity = Oid.GetObject(OpenMode.ForRead)
                If LayNms.Contains(CurEnt.Layer) Then ObjLst.Add(CurEnt)
            Next
            ' The count is reported before the export starts, so it shows even if writing the file
            ' fails.
            EchoString(ActEdt, "DS> Publishing (" & ObjLst.Count.ToString & ") Objects ... ", True)
            Dim MapFil As New MapFile
            MapFil.Entities = ObjLst
            ' The description is the target's file name without folder or extension; for example,
            ' a target of C:\maps\site.kml gives "site".
            MapFil.Description = IO.Path.GetFileNameWithoutExtension(TarFil.Text)
            ' The entities are only valid while this transaction is open.
            MapFil.Export(TarFil.Text)
            ' The commit comes after the export, and the objects were only opened for read.
            Dt.Commit()
        End Using
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' One handler serves both buttons: a click on LayAll checks every layer, and a click on LayNon
    ''' unchecks every one.
    ''' </summary>
    Private Sub LaySet_Click(sender As Object, e As EventArgs) Handles LayAll.Click, LayNon.Click
        For LayIdx As Integer = 0 To LayLst.Items.Count - 1
            LayLst.SetItemChecked(LayIdx, sender Is LayAll)
        Next
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The extension is stored only after an OK close, so Cancel or Escape keeps the format
        ' used last. GetExtension keeps the dot, for example ".kml", which matches the ".geojson"
        ' default read in MainForm_Load.
        If Not DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        RegPutValue("MapWorks", ObjKey, "TarExt", IO.Path.GetExtension(TarFil.Text))
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        ' Only the layers that hold model space objects are offered, all checked.
        Dim LayNms As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' This transaction only reads layer names and is disposed without a commit.
        Using Dt As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each Oid As ObjectId In ModelSpace(ActDbs, OpenMode.ForRead)
                ' The sorted set drops names that differ only in case and keeps the first one
                ' seen; for example, layers b, A and a list as A and b.
                LayNms.Add(CType(Oid.GetObject(OpenMode.ForRead), Entity).Layer)
            Next
        End Using
        For Each LayNam As String In LayNms
            LayLst.Items.Add(LayNam, True)
        Next
        ' The target defaults to the drawing's name with the format used last.
        TarFil.Text = IO.Path.Combine(DwgPath(ActEdt), IO.Path.GetFileNameWithoutExtension(DwgName(ActEdt)) & RegGetValue("MapWorks", ObjKey, "TarExt", ".geojson"))
        ' KeyPreview lets the form see Escape before the focused control does, so MainForm_KeyDown
        ' can close it.
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click
        Using Dlg As New Windows.Forms.SaveFileDialog
            ' The chosen file's extension later becomes the stored format when the dialog closes
            ' with OK.
            Dlg.Filter = ExtFilters(MapExportFilters())
            Dlg.Title = "Specify Target File"
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then TarFil.Text = Dlg.FileName
        End Using
    End Sub

End Class
