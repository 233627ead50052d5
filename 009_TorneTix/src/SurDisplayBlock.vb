Public Class SurDisplayBlock

    ''' <summary>
    ''' The same key names both the saved splitter setting and the help topic.
    ''' </summary>
    Private ObjKey As String = "SurDisBlk"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        If SurLst.SelectedIndex > -1 Then

            Dim DwgDat As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database

            Using Trans As Teigha.DatabaseServices.Transaction = DwgDat.TransactionManager.StartTransaction

                Dim BlkTbl As Teigha.DatabaseServices.BlockTable = DwgDat.BlockTableId.GetObject(Teigha.DatabaseServices.OpenMode.ForWrite)
                Dim BlkRec As Teigha.DatabaseServices.BlockTableRecord = Trans.GetObject(BlkTbl(Teigha.DatabaseServices.BlockTableRecord.ModelSpace), Teigha.DatabaseServices.OpenMode.ForWrite)

                Trans.Commit()

            End Using
            Me.Close()
        Else
            ' 48 shows the exclamation icon.
            MsgBox("No Surface Selected", 48, Me.Text)
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Runs on every close path (OK, Cancel, Escape), so the width restored in MainForm_Load is
        ' always saved.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)

    End Sub
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) = True Then
            Dim FrmCtl As Control = Me : SupExtControls.SetDark(FrmCtl)
        End If

        If Not System.Diagnostics.Debugger.IsAttached() Then
            Me.Text = "MapWorks " & Me.Text
        End If

        ' Falls back to the designer width (150) when no value has been saved yet.
        SplCon.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)

        ' Lets MainForm_KeyDown see Escape even when a child control has focus; without it, Escape
        ' would not close the form.
        Me.KeyPreview = True

    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    Private Sub SurLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SurLst.SelectedIndexChanged
        ' One selection leaves the status text unchanged; a cleared selection shows "(0) Surfaces
        ' Selected".
        If SurLst.SelectedItems.Count = 1 Then
        Else
            SurSta.Text = "(" & SurLst.SelectedItems.Count & ") Surfaces Selected"
        End If
    End Sub

End Class
