' A dialog that reads points from selected 3D faces and point entities, then writes them as a
' regular elevation grid file. ObjSel_Click fills WrkPts and the MinPnt/MaxPnt extents and enables
' Accept. The cell-size handlers use those extents to derive the row and column counts, and
' TarSel_Click sets the target path and GrdOpt. Accept_Click walks every grid node from the
' minimum corner. It looks up a point at exactly that XY, stores its Z or the null value, and
' passes the header and data to WriteGridFile.
Imports System.Math
Imports System.Windows.Forms.VisualStyles
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SurGridRecon

    ''' <summary>
    ''' Output format chosen from the save dialog's selected filter in TarSel_Click and passed
    ''' unchanged to WriteGridFile.
    ''' </summary>
    Private GrdOpt As Integer
    Private GrdHed As GridSupport.GridHeader
    ''' <summary>
    ''' Indexed (row, column), with row 0 at NorMin increasing northward and column 0 at EasMin
    ''' increasing eastward.
    ''' </summary>
    Private GrdDat(,) As Double
    ''' <summary>
    ''' Extents of the filtered selection, set in ObjSel_Click; they drive both the header bounds
    ''' and the row/column counts.
    ''' </summary>
    Private MinPnt As Point3d
    Private MaxPnt As Point3d
    Private WrkPts As New List(Of Point3d)

    ''' <summary>
    ''' Shared key for the registry setting and the help topic.
    ''' </summary>
    Private ObjKey As String = "SurGrdRec"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click


        ' NumRow/NumCol are blanked by the Validated handlers when a cell size is not positive, so
        ' this also rejects zero or negative sizes.
        If SupExtStrings.IsValid(CelWid.Text) AndAlso SupExtStrings.IsValid(CelHgt.Text) AndAlso NumRow.Text <> "" AndAlso NumCol.Text <> "" Then
            If WrkPts.Count > 0 Then


                'Fill the Header...
                GrdHed.HdrStr = ""
                GrdHed.HdrVer = 0         'DataFile Version
                GrdHed.DesStr = GrdDes.Text        'Static Description (80 Characters)
                GrdHed.PrjCod = 0           'Project Code
                GrdHed.DatTim = Now       'Creation Date and Time

                GrdHed.EasMin = MinPnt.X
                GrdHed.NorMin = MinPnt.Y
                GrdHed.EasMax = MaxPnt.X
                GrdHed.NorMax = MaxPnt.Y
                GrdHed.ElvMin = MinPnt.Z
                GrdHed.ElvMax = MaxPnt.Z

                ' CInt rounds a fractional count, e.g. extents 0..100 with height 30 give
                ' "4.333..." and 4 rows, so the grid can stop short of MaxPnt.
                GrdHed.NumRow = CInt(NumRow.Text) 'Number of Rows
                GrdHed.NumCol = CInt(NumCol.Text) 'Number of Columns
                GrdHed.CelWid = CDbl(CelWid.Text)    'Cell Width (Columnar Distance)
                GrdHed.CelHgt = CDbl(CelHgt.Text)    'Cell Height (Row Distance)
                GrdHed.Rotate = 0.0       'Rotation (Degrees)

                ' Every node without a matching point keeps this value.
                GrdHed.NulVal = -32767    'The Appropriate Null Value


                'Fill the Data...
                EchoString(ActEdt, "DS> Finding Grid Points ... ", False)
                DoEvents()


                '<< Determine the Grid....
                WrkPts.Sort(AddressOf SupExtPoint3d.Point3dByYX)

                ' Built from WrkPts after sorting, so an index found here is the same index into
                ' WrkPts for the Z lookup below.
                Dim Pt2D As List(Of Point2d) = New List(Of Point2d)
                For Each Pt3D As Point3d In WrkPts
                    Pt2D.Add(New Point2d(Pt3D.X, Pt3D.Y))
                Next Pt3D

                Dim DatVal As Double
                Dim DatNor As Double = GrdHed.NorMin

                ReDim GrdDat(GrdHed.NumRow - 1, GrdHed.NumCol - 1)
                For R = 0 To GrdHed.NumRow - 1
                    ' Starts one cell west of EasMin so the first increment lands exactly on
                    ' EasMin.
                    DatVal = GrdHed.EasMin - GrdHed.CelWid

                    For C = 0 To GrdHed.NumCol - 1
                        ' Positions accumulate by repeated addition, e.g. EasMin 10 and CelWid 5
                        ' give columns at 10, 15, 20.
                        DatVal = DatVal + GrdHed.CelWid

                        'Initialize it...
                        GrdDat(R, C) = GrdHed.NulVal


                        ' A node is filled only when a selected point equals its XY under Point2d
                        ' equality, so points off the lattice set by the minimum corner and cell
                        ' sizes are never used. Each lookup scans the whole list.
                        Dim Indx As Integer = Pt2D.IndexOf(New Point2d(DatVal, DatNor))
                        If (Indx > -1) Then
                            GrdDat(R, C) = WrkPts(Indx).Z
                        End If

                    Next C

                    ' Advances one row north; row 0 sits at NorMin.
                    DatNor = DatNor + GrdHed.CelHgt
                Next R

                'Echo Completion...
                EchoString(ActEdt, "DS> Finding Grid Points ... Done.", True)
                DoEvents()

                'Write the File...
                EchoString(ActEdt, "DS> Writing Grid File ... ", False)
                DoEvents()

                GrdHed.DesStr = GrdDes.Text        'Description (80 Characters)
                ' GrdOpt is whatever TarSel_Click last derived from the dialog filter.
                WriteGridFile(TarFil.Text, GrdOpt, GrdHed, GrdDat)

                'Echo Completion...
                EchoString(ActEdt, "DS> Writing Grid File ... Done.", True)
                DoEvents()

                Me.Close()

            Else
                MsgBox("No Points Specified!", MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("Specify Cell Width & Height!", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub CelPik_Click(sender As Object, e As EventArgs) Handles CelPik.Click

        ' Hides the dialog so the user can pick in the drawing; it is shown again at the end
        ' whether or not both picks succeed.
        FormHide(ActEdt, Me, False)

        Dim PntCur As PromptPointResult
        Dim PntOpt As PromptPointOptions

        PntOpt = New PromptPointOptions(vbCrLf & "DS> Pick Begin Point:")
        PntCur = ActEdt.GetPoint(PntOpt)
        If PntCur.Status = PromptStatus.OK Then
            Dim PntBeg As Point3d = PntCur.Value

            PntOpt = New PromptPointOptions(vbCrLf & "DS> Pick Reference Point (Up/Right):")
            PntCur = ActEdt.GetPoint(PntOpt)
            If PntCur.Status = PromptStatus.OK Then
                Dim PntEnd As Point3d = PntCur.Value

                ' The cell size is the offset between the two picks, e.g. (0,0) to (5,2.5) gives
                ' width 5.00 and height 2.50; picking down or left gives negatives, which blank
                ' the counts.
                CelWid.Text = Format(PntEnd.X - PntBeg.X, "0.00")
                CelHgt.Text = Format(PntEnd.Y - PntBeg.Y, "0.00")

                ' Setting Text in code does not raise Validated, so the counts are recomputed
                ' explicitly.
                CelWid_Validated(Nothing, Nothing)
                CelHgt_Validated(Nothing, Nothing)

            End If
        End If

        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub CelHgt_Validated(sender As Object, e As EventArgs) Handles CelHgt.Validated

        If Convert.ToDouble(CelHgt.Value) > 0.0 Then
            ' Count includes both edges, e.g. Y from 0 to 100 with height 25 gives 100/25+1 = 5
            ' rows.
            NumRow.Text = CStr((MaxPnt.Y - MinPnt.Y) / Convert.ToDouble(CelHgt.Value) + 1.0)
        Else
            NumRow.Text = ""
        End If

    End Sub

    Private Sub CelWid_Validated(sender As Object, e As EventArgs) Handles CelWid.Validated

        If Convert.ToDouble(CelWid.Value) > 0.0 Then
            NumCol.Text = CStr((MaxPnt.X - MinPnt.X) / Convert.ToDouble(CelWid.Value) + 1.0)
        Else
            NumCol.Text = ""
        End If

    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Persists the ignore-zero choice for the next session.
        RegPutValue("MapWorks", ObjKey, "IgnZer", IgnZer.Checked)
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        IgnZer.Checked = RegGetValue("MapWorks", ObjKey, "IgnZer", True)

        ' Accept stays off until ObjSel_Click has gathered points and extents.
        Accept.Enabled = False
        Cancel.Focus()

    End Sub

    Private Sub ObjSel_Click(sender As Object, e As EventArgs) Handles ObjSel.Click


        FormHide(ActEdt, Me, False)


        'Build Filter...
        Dim TypVal As New List(Of TypedValue)
        ' Limits the selection to 3DFACE and POINT entities.
        TypVal.Add(New TypedValue((DxfCode.Start), "3DFACE,POINT"))
        Dim SelFlt As New SelectionFilter((TypVal.ToArray))


        Dim PmtSet As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        If (PmtSet.Status = PromptStatus.OK) Then


            'Show Number Selected...
            ObjRes.Text = "(" & PmtSet.Value.GetObjectIds().Length & ") Objects"


            Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                'Collect All the Points...
                Dim WrkPnt As New List(Of Point3d)
                For Each ObjID As ObjectId In PmtSet.Value.GetObjectIds
                    Dim MyEnt As Entity = ObjID.GetObject(OpenMode.ForRead)
                    WrkPnt.AddRange(SupExtEntity.Points(MyEnt, -1.0))
                Next


                'Purge the Extra Points...
                SupExtPoint3d.PurgeDups(WrkPnt, False)
                If (IgnZer.Checked) Then SupExtPoint3d.PurgeZero(WrkPnt)

                'Fill the List...
                WrkPts.Clear()
                WrkPts.AddRange(WrkPnt.ToArray)


                ' Extents come from the filtered list, so ignored points do not widen the grid.
                Dim MinMax As Extents3d = SupExtPoint3d.Extents(WrkPnt)
                MinPnt = MinMax.MinPoint
                MaxPnt = MinMax.MaxPoint

                ' Counts depend on the extents, so they are refreshed for the new selection.
                If SupExtStrings.IsValid(CelWid.Text) Then CelWid_Validated(Nothing, Nothing)
                If SupExtStrings.IsValid(CelHgt.Text) Then CelHgt_Validated(Nothing, Nothing)

                CelWid.Enabled = True
                CelHgt.Enabled = True
                CelPik.Enabled = True
                Accept.Enabled = True


                ' Entities are only read; committing ends the transaction normally.
                DbsTrn.Commit()
            End Using

        End If


        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click

        Dim TmpDlg As New SaveFileDialog

        TmpDlg.Filter = SupExtStrings.ExtFilters(GridSupport.GrdExportFilters)
        TmpDlg.Title = "Specify Target File"
        ' No overwrite prompt is shown for an existing file.
        TmpDlg.OverwritePrompt = False
        TmpDlg.DefaultExt = "msg"

        If TmpDlg.ShowDialog() = DialogResult.OK Then
            TarFil.Text = TmpDlg.FileName
            ' Format is taken from the filter the user picked, not from the typed extension.
            GrdOpt = GridSupport.GrdOutputOption(SupGenForms.FilterString(TmpDlg))
        End If

    End Sub

End Class
