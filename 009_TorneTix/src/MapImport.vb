' Imports the listed map files into model space in a single transaction. For each file, a MapFile
' reader is given a target layer when per-file layers are chosen, and the file is imported. Only
' the entities it returns that are not yet in the database are appended. The count echoed at the
' end is of those appended entities.
Imports Teigha.DatabaseServices

''' <summary>
''' Imports map files (shape, GeoJSON, KML, GML, MIF, LandXML, ...) into model space, each file
''' on a layer of its own name or all on the current layer.
''' </summary>
Public Class MapImport
    Private ObjKey As String = "MapFilImp"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If FilLst.Items.Count = 0 Then
            MsgBox("No Input File Designated", MsgBoxStyle.Exclamation, Me.Text)
            ' Clearing DialogResult keeps a modal dialog from closing, so the user can add files.
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If
        Dim EntCnt As Integer = 0
        Using Dt As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim MdlSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            For Each FilItm As Object In FilLst.Items
                Dim FilNam As String = FilItm.ToString
                ' A missing file is reported and skipped, and the remaining files are still
                ' imported.
                If Not IO.File.Exists(FilNam) Then
                    EchoString(ActEdt, "DS> (" & FilNam & ") No File Found", True) : Continue For
                End If
                Dim MapFil As New MapFile
                ' The layer is named after the file without its extension, so roads.shp goes on
                ' layer "roads". Otherwise LayerId is left unset.
                If LayFil.Checked Then MapFil.LayerId = LayerAdd(ActDbs, IO.Path.GetFileNameWithoutExtension(FilNam), -1)
                MapFil.Import(FilNam)
                ' The reader builds the entities; those not yet in the drawing are added here.
                For Each MapEnt As Entity In MapFil.Entities
                    ' An entity with an ObjectId is already in the database, so only new ones are
                    ' appended and counted.
                    If Not MapEnt.ObjectId.IsNull Then Continue For
                    MdlSpc.AppendEntity(MapEnt)
                    Dt.AddNewlyCreatedDBObject(MapEnt, True)
                    EntCnt += 1
                Next
            Next
            ' One commit covers every file. An exception before it disposes the transaction
            ' uncommitted, and nothing from any file is kept.
            Dt.Commit()
        End Using
        EchoString(ActEdt, "DS> (" & EntCnt.ToString & ") Map Objects Imported", True)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilAdd_Click(sender As Object, e As EventArgs) Handles FilAdd.Click
        Using Dlg As New Windows.Forms.OpenFileDialog
            Dlg.Filter = ExtFilters(MapImportFilters())
            Dlg.Title = "Specify Map Files"
            Dlg.Multiselect = True
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                For Each FilNam As String In Dlg.FileNames
                    ' Files already listed, by exact path text, are not added twice.
                    If Not FilLst.Items.Contains(FilNam) Then FilLst.Items.Add(FilNam)
                Next
            End If
        End Using
    End Sub

    Private Sub FilDel_Click(sender As Object, e As EventArgs) Handles FilDel.Click
        If FilLst.SelectedIndex >= 0 Then FilLst.Items.RemoveAt(FilLst.SelectedIndex)
    End Sub

    ''' <summary>
    ''' This runs on every close path, so the layer choice is saved even on Cancel.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "LayFil", LayFil.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        LayFil.Checked = RegGetValue("MapWorks", ObjKey, "LayFil", True)
        ' LayCur is set as the opposite of LayFil, so only LayFil needs storing.
        LayCur.Checked = Not LayFil.Checked
        KeyPreview = True
        FilAdd.Focus()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
