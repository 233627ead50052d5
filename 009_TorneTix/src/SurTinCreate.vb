' Builds a TIN surface from points taken from drawing entities the user selects, then stores it
' either embedded under a name or in an external file. SrcSel_Click fills the shared point list,
' the object list and the extents. Accept_Click then builds, refines and saves the surface from
' that state within one transaction. The checkbox and radio choices are read from the registry on
' load and written back on closing, all under the ObjKey section.
Option Explicit On

Imports System.IO

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows

Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation

Public Class SurTinCreate

#Region " Class Data "

    ''' <summary>
    ''' Export option passed to SaveFile, set by ExtSel_Click: 0 for any non-STL file, 2 for STL
    ''' chosen through a filter whose description contains "BINARY", otherwise 1.
    ''' </summary>
    Private TinOpt As Integer
    ''' <summary>
    ''' Objects from the last successful selection, reused by Accept_Click as both break lines and
    ''' boundaries.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    Private PntLst As List(Of Point3d) = New List(Of Point3d)
    ''' <summary>
    ''' Extents of the filtered point set, recorded by SrcSel_Click alongside PntLst.
    ''' </summary>
    Private MinPnt As Point3d
    Private MaxPnt As Point3d
    ''' <summary>
    ''' Registry section and help topic key for this form.
    ''' </summary>
    Private ObjKey As String = "SurTinMak"

#End Region

#Region " Primary Accept/Cancel Buttons' Event Handlers "

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Model space is opened for write inside this transaction before the surface is
            ' created.
            ModelSpace(ActDbs, OpenMode.ForWrite)

            Dim Tin As TinSurface = New TinSurface()

            Tin.Description = TinDes.Text

            ' The surface is first triangulated from the bare points; break lines and boundaries
            ' are applied afterwards, and edges are set only after both.
            Tin.SetPoints(PntLst)
            Tin.Build(True)

            If AppBrk.Checked Then Tin.ApplyBreakLines(OidLst, "")
            If AppBnd.Checked Then Tin.ApplyBoundaries(OidLst)

            Tin.SetEdges()

            ' If neither storage option is checked, the surface is built but not saved; a link is
            ' written only when the file write succeeds.
            If StoEmb.Checked Then
                Tin.SaveTin(EmbNam.Text)
            ElseIf StoExt.Checked Then
                If Tin.SaveFile(ExtFil.Text, TinOpt) Then
                    If LnkExt.Checked Then Tin.SaveLink(ExtFil.Text)
                Else
                    MsgBox("Error Writing TIN File", MsgBoxStyle.Exclamation, Me.Text)

                End If

            End If

            ' The transaction commits even when the file write failed, after the message box.
            Tx.Commit()

            Application.SetSystemVariable("USERS4", "Surfaces")

        End Using

        Me.Close()

    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

#End Region

#Region " Secondary Event Handlers "

    Private Sub ExtSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtSel.Click

        Dim FilDlg As SaveFileDialog = New SaveFileDialog
        FilDlg.Filter = ExtFilters(TinExportFilters)
        FilDlg.Title = "Specify Target File"
        ' Overwrite prompting is off, so picking an existing file gives no warning here.
        FilDlg.OverwritePrompt = False
        FilDlg.DefaultExt = "mst"

        If FilDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            ExtFil.Text = FilDlg.FileName
            TinOpt = 0
            If Path.GetExtension(ExtFil.Text).ToUpper = ".STL" Then
                ' Filter alternates description and pattern, and FilterIndex is 1-based, so index
                ' k's description sits at element (k-1)*2; for index 2 that is element 2.
                If FilDlg.Filter.Split("|"c)((FilDlg.FilterIndex - 1) * 2).ToUpper.Contains("BINARY") Then
                    TinOpt = 2
                Else
                    TinOpt = 1
                End If
            End If

        End If


    End Sub
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBnd", AppBnd.Checked)
        RegPutValue("MapWorks", ObjKey, "AppBrk", AppBrk.Checked)
        RegPutValue("MapWorks", ObjKey, "StoEmb", StoEmb.Checked)
        RegPutValue("MapWorks", ObjKey, "StoExt", StoExt.Checked)

    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Form Caption
        '             
        If DarkTheme(ActEdt) Then SetDark(Me)
        ' The caption prefix is skipped while a debugger is attached.
        If Not (Debugger.IsAttached) Then Me.Text = "MapWorks " & Me.Text

        ' Restore Retained Settings
        '
        IgnZer.Checked = RegGetValue("MapWorks", ObjKey, "IgnZer", True)

        AppBnd.Checked = RegGetValue("MapWorks", ObjKey, "AppBnd", True)
        AppBrk.Checked = RegGetValue("MapWorks", ObjKey, "AppBrk", True)

        StoEmb.Checked = RegGetValue("MapWorks", ObjKey, "StoEmb", True)
        StoExt.Checked = RegGetValue("MapWorks", ObjKey, "StoExt", False)

        ' The embedded name defaults to a key generated from the current date and time.
        EmbNam.Text = DateTimeKey(Nothing)

        Cancel.Focus() ' Default To Cancel

    End Sub
    Private Sub SrcSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SrcSel.Click

        ' The form is hidden during picking and shown again at the end, whether or not the
        ' selection succeeded.
        FormHide(ActEdt, Me, False)

        Dim FilLst As List(Of TypedValue) = New List(Of TypedValue)
        ' A start-type filter of "*" accepts entities of any type.
        FilLst.Add(New TypedValue(CInt(DxfCode.Start), "*"))

        EchoString(ActEdt, "DS> Select Surface Objects ...", True)

        Dim SelFil As SelectionFilter = New SelectionFilter(FilLst.ToArray)

        Dim PmtSelRes As PromptSelectionResult = ActEdt.GetSelection(SelFil)

        Dim PntAry As List(Of Point3d)
        Dim BndBox As Extents3d

        If PmtSelRes.Status = PromptStatus.OK Then

            PntAry = New List(Of Point3d)

            OidLst = New List(Of ObjectId)(PmtSelRes.Value.GetObjectIds)

            ProgressInit(ActEdt, "Evaluating", OidLst.Count)

            Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each Oid As ObjectId In OidLst
                    Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)

                    ' Points from every selected entity are pooled before any filtering.
                    PntAry.AddRange(SupExtEntity.Points(Ent, -1))

                    ProgressBump(ActEdt)

                Next

            End Using

            ProgressStop(ActEdt)

            ' Remove Duplicates 
            '
            PurgeDups(PntAry, False)

            ' Purge Zero Elevation If Requested
            '
            If IgnZer.Checked Then PurgeZero(PntAry)

            ' A new selection replaces, rather than extends, the previous point set.
            PntLst = New List(Of Point3d)(PntAry)

            SrcRes.Text = "(" & PntLst.Count.ToString & ") Points Extracted"

            BndBox = SupExtPoint3d.Extents(PntAry)

            MinPnt = BndBox.MinPoint
            MaxPnt = BndBox.MaxPoint

            Accept.Enabled = True

        End If

        FormShow(ActEdt, Me, False)

    End Sub
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub
    ''' <summary>
    ''' Shared by both storage radio buttons, so only the chosen method's inputs are enabled.
    ''' </summary>
    Private Sub StoMth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StoEmb.CheckedChanged, StoExt.CheckedChanged

        EmbNam.Enabled = StoEmb.Checked
        ExtFil.Enabled = StoExt.Checked
        ExtSel.Enabled = StoExt.Checked
        LnkExt.Enabled = StoExt.Checked
        ExtFil.BackColor = IIf(StoExt.Checked, SystemColors.Window, SystemColors.Control)

    End Sub

#End Region

End Class
