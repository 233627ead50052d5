' Rebuilds a triangulated irregular network from selected drawing objects and either imports it as
' a named surface or writes it to a file. ObjSel_Click fills the selection list and enables
' Accept, and ExtSel_Click picks the export file and its write option. Accept_Click then turns the
' selection into a point list plus zero-based index triangles and hands both, with an extents
' header, to the TIN file writer. One selected object is read as a polyface or polygon mesh;
' several are read as 3D faces or 2D solids, whose shared corners are merged by rounding. The
' output choices are kept in the registry between sessions.
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SurTinRecon
    ''' <summary>
    ''' Write option passed to WriteTinFile for file output. ExtSel_Click sets it to 0 for non-STL
    ''' files, 1 for STL with a non-binary filter and 2 for a binary STL filter; surface import
    ''' always writes with 0.
    ''' </summary>
    Private TinOpt As Integer = 0
    ''' <summary>
    ''' Filled only by ObjSel_Click, and Accept stays disabled until that succeeds, so Accept_Click
    ''' reads it only after a selection.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    ''' <summary>
    ''' Serves both as the registry subkey for the saved checkbox states and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "SurTinRec"

    ''' <summary>
    ''' The form closes only after output has been attempted; validation or construction failures
    ''' show a message and leave it open.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click
        Dim ErrMsg As String = ""

        ' Surface name is checked before file name, the same precedence used when output is
        ' written.
        If OutSur.Checked And Not SupExtStrings.IsValid(SurNam.Text) Then
            ErrMsg = "No Surface Name Designated"
        ElseIf OutFil.Checked And Not SupExtStrings.IsValid(ExtFil.Text) Then
            ErrMsg = "No Output File Name Specified"
        End If

        ' An empty error message means validation passed.
        If SupExtStrings.IsInvalid(ErrMsg) Then
            Dim NewPts As New List(Of Point3d)
            Dim NewTris As New List(Of TinSupport.TinTriangle)

            Dim BgnTim As Date = Now
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building TinSurface ... ", False) : SupGenSystem.DoEvents()
            ' A lone object yields triangles only as a mesh polyline; any other single entity
            ' leaves both lists empty and ends at the "Could Not Construct TIN" message.
            If OidLst.Count = 1 Then
                Using DocTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim CurOid As ObjectId = OidLst.Item(0)
                    Dim CurEnt As Entity = CType(CurOid.GetObject(OpenMode.ForRead), Entity)
                    If TypeOf CurEnt Is PolyFaceMesh Then
                        Dim PolFace As PolyFaceMesh = DirectCast(CurEnt, PolyFaceMesh)
                        ' Vertex positions are appended in iteration order, so the 1-based indices
                        ' in face records map onto NewPts after subtracting one.
                        For Each VrtOid As ObjectId In PolFace
                            Dim VrtEnt As Entity = DirectCast(DocTrn.GetObject(VrtOid, OpenMode.ForRead), Entity)
                            If TypeOf VrtEnt Is PolyFaceMeshVertex Then
                                Dim FaceVrt As PolyFaceMeshVertex = DirectCast(VrtEnt, PolyFaceMeshVertex)
                                NewPts.Add(FaceVrt.Position)
                            ElseIf TypeOf VrtEnt Is FaceRecord Then
                                Dim FacLyr As FaceRecord = DirectCast(VrtEnt, FaceRecord)
                                ' Only triangular faces are kept: a zero fourth index, or a fourth
                                ' equal to the first, means three corners. Abs strips the sign
                                ' that marks an invisible edge. Example: record 1,-2,3,0 becomes
                                ' triangle 0,1,2, while a true quad 1,2,3,4 is skipped.
                                If FacLyr.GetVertexAt(3) = 0 OrElse Math.Abs(FacLyr.GetVertexAt(0)) = Math.Abs(FacLyr.GetVertexAt(3)) Then
                                    Dim NewTri As New TinSupport.TinTriangle
                                    NewTri.Id1 = CUInt(Math.Abs(FacLyr.GetVertexAt(0)) - 1)
                                    NewTri.Id2 = CUInt(Math.Abs(FacLyr.GetVertexAt(1)) - 1)
                                    NewTri.Id3 = CUInt(Math.Abs(FacLyr.GetVertexAt(2)) - 1)
                                    NewTris.Add(NewTri)
                                End If
                            End If
                        Next
                    ElseIf TypeOf CurEnt Is PolygonMesh Then
                        Dim PlgMsh As PolygonMesh = DirectCast(CurEnt, PolygonMesh)
                        ' Only simple meshes are triangulated; fitted or smoothed mesh types are
                        ' passed over.
                        If PlgMsh.PolyMeshType = PolyMeshType.SimpleMesh Then
                            For Each VrtOid As ObjectId In PlgMsh
                                Dim VrtEnt As Entity = DirectCast(DocTrn.GetObject(VrtOid, OpenMode.ForRead), Entity)
                                If TypeOf VrtEnt Is PolygonMeshVertex Then
                                    Dim PlmVrt As PolygonMeshVertex = DirectCast(VrtEnt, PolygonMeshVertex)
                                    NewPts.Add(PlmVrt.Position)
                                End If
                            Next
                            ' Holds the index of the first vertex in the current row and is
                            ' advanced by NumCol after each row.
                            Dim CurRow As Integer = 0 '  The use of a Row variable was just to enhance readability
                            Dim NumCol As Integer = PlgMsh.NSize
                            Dim NumRow As Integer = PlgMsh.MSize
                            Dim TotNdx As Integer = PlgMsh.NSize
                            Dim NewTri As New TinSupport.TinTriangle
                            If NewPts.Count = TotNdx * NumRow Then
                                '  It appears that every cell of the rectangular PolyFace Mesh has four vertexes
                                '  If this vertex count does not match the geometric counts we do not create Faces
                                '  This is mostly for rejecting LandDesktop non-linear grading surfaces
                                For PlmRow As Integer = 0 To NumRow - 2
                                    ' Each grid cell with first corner k = CurRow + PlmCol is
                                    ' split into (k+1, k, k+N) and (k+1, k+N, k+N+1). Example with
                                    ' NSize 3 and MSize 2: the cells give (1,0,3),(1,3,4) and
                                    ' (2,1,4),(2,4,5).
                                    For PlmCol As Integer = 0 To TotNdx - 2
                                        NewTri.Id1 = CUInt(CurRow + PlmCol + 1)
                                        NewTri.Id2 = CUInt(CurRow + PlmCol + 0)
                                        NewTri.Id3 = CUInt(CurRow + PlmCol + 0 + NumCol)
                                        NewTris.Add(NewTri)
                                        NewTri.Id1 = CUInt(CurRow + PlmCol + 1)
                                        NewTri.Id2 = CUInt(CurRow + PlmCol + 0 + NumCol)
                                        NewTri.Id3 = CUInt(CurRow + PlmCol + 1 + NumCol)
                                        NewTris.Add(NewTri)
                                    Next
                                    CurRow += NumCol
                                Next
                            End If
                        End If
                    End If
                    DocTrn.Commit()
                End Using
            Else
                Dim FndNdx As Integer = 0
                Dim SndLst As New List(Of List(Of Point3d))
                Using DocTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    Dim FacPts As New List(Of Point3d)
                    For Each CurOid As ObjectId In OidLst
                        ' A fresh list per entity keeps each face's corner set separate.
                        FacPts = New List(Of Point3d)
                        Dim CurEnt As Entity = CType(CurOid.GetObject(OpenMode.ForRead), Entity)
                        If TypeOf CurEnt Is Face Then
                            FacPts = SupExtFace.UniquePoints(CType(CurEnt, Face))
                        ElseIf TypeOf CurEnt Is Solid Then
                            FacPts = SupExtSolid2d.UniquePoints(CType(CurEnt, Solid))
                        End If
                        ' Orientation is normalised to clockwise, so every triangle built below
                        ' winds the same way.
                        If Not SupExtPoint3d.Clockwise(FacPts) Then FacPts.Reverse()
                        Dim CurPnt As New Point3d
                        Dim NewPnt As New List(Of Point3d)
                        For Each CurPnt In FacPts
                            ' Rounding to six decimals makes corners shared by adjacent faces
                            ' compare equal, so they collapse to one point and one index.
                            CurPnt = SupExtPoint3d.Rounded(CurPnt, 6)
                            NewPts.Add(CurPnt)
                            NewPnt.Add(CurPnt)
                        Next
                        ' SndLst keeps each face's corners in order for the index lookup after the
                        ' merge.
                        SndLst.Add(NewPnt)
                    Next
                    DocTrn.Commit()
                End Using
                ' NewPts becomes the merged point list. The binary search below depends on it
                ' being ordered as Compare3dByXY ranks points.
                SupExtPoint3d.PurgeDups(NewPts, False)
                Dim NewPntCmp As New Compare3dByXY
                For Each VrtLst As List(Of Point3d) In SndLst
                    Dim NewPtNdx As New List(Of Integer)
                    For Each Pt3d As Point3d In VrtLst
                        ' BinarySearch returns the matching position or a negative value when none
                        ' matches. Every corner must therefore still be findable by the comparer
                        ' after the purge.
                        FndNdx = NewPts.BinarySearch(Pt3d, NewPntCmp)
                        NewPtNdx.Add(FndNdx)
                    Next

                    Dim NewTri As New TinSupport.TinTriangle
                    ' Three corners give one triangle. Four give two triangles sharing the 0-2
                    ' diagonal, so indices a,b,c,d become (a,b,c) and (c,d,a). Other corner counts
                    ' are dropped.
                    If VrtLst.Count = 3 Then
                        NewTri.Id1 = CUInt(NewPtNdx.Item(0))
                        NewTri.Id2 = CUInt(NewPtNdx.Item(1))
                        NewTri.Id3 = CUInt(NewPtNdx.Item(2))
                        NewTris.Add(NewTri)
                    ElseIf VrtLst.Count = 4 Then
                        NewTri.Id1 = CUInt(NewPtNdx.Item(0))
                        NewTri.Id2 = CUInt(NewPtNdx.Item(1))
                        NewTri.Id3 = CUInt(NewPtNdx.Item(2))
                        NewTris.Add(NewTri)
                        NewTri.Id1 = CUInt(NewPtNdx.Item(2))
                        NewTri.Id2 = CUInt(NewPtNdx.Item(3))
                        NewTri.Id3 = CUInt(NewPtNdx.Item(0))
                        NewTris.Add(NewTri)
                    End If
                Next
            End If
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building TinSurface ... " & Now.Subtract(BgnTim).TotalSeconds.ToString("0.0000 Seconds"), True) : SupGenSystem.DoEvents()

            ' At least four points and two triangles are required before any output; smaller
            ' results only show the message.
            If NewPts.Count > 3 AndAlso NewTris.Count > 1 Then
                ' Header extents come from the minimum and maximum corners of all points.
                Dim OurExt As Extents3d = SupExtPoint3d.Extents(NewPts)

                Dim NewHdr As New TinSupport.OldHeader
                NewHdr.HdrStr = ""
                NewHdr.HdrVer = 0
                NewHdr.DesStr = "Built with Fabrikam TIN Reconstruct" & StrDup(80, " "c)
                NewHdr.EasMin = OurExt.MinPoint.X
                NewHdr.NorMin = OurExt.MinPoint.Y
                NewHdr.EasMax = OurExt.MaxPoint.X
                NewHdr.NorMax = OurExt.MaxPoint.Y
                NewHdr.ElvMin = OurExt.MinPoint.Z
                NewHdr.ElvMax = OurExt.MaxPoint.Z

                Dim NewTriLst As TinSupport.TinTriangle() = NewTris.ToArray
                Dim NewPtsLst As Point3d() = NewPts.ToArray
                ' No edge list is built; the writer receives Nothing.
                Dim NewEdgLst As TinSupport.TinEdge() = Nothing
                NewHdr.NumPts = NewPtsLst.Length
                NewHdr.NumTri = NewTriLst.Length
                ' Surface output wins when both boxes are checked, so only one target is written.
                If OutSur.Checked And SupExtStrings.IsValid(SurNam.Text) Then
                    Dim BgnTim1 As Date = Now
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Creating TinSurface (" & NewPts.Count.ToString("N0") & ") Points ... ", False) : SupGenSystem.DoEvents()
                    ' Import goes through a fixed temporary file, which is written with option 0,
                    ' imported under the chosen name and then deleted.
                    Dim TmpMst As String = IO.Path.GetTempPath & "tempfile.mst"
                    ComSurFileIO.WriteTinFile(TmpMst, 0, NewHdr, NewEdgLst, NewTriLst, NewPtsLst, Nothing)
                    Using DocTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        ' An import failure is only echoed to the command line; the form still
                        ' closes.
                        If Not Surfaces.Import(TmpMst, SurNam.Text) Then
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, vbCrLf & "DS> Error Importing Surface File !!!", True)
                        End If
                        DocTrn.Commit()
                    End Using
                    IO.File.Delete(TmpMst)
                    Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")
                ElseIf OutFil.Checked And SupExtStrings.IsValid(ExtFil.Text) Then
                    ' File output uses the option chosen in ExtSel_Click.
                    ComSurFileIO.WriteTinFile(ExtFil.Text, TinOpt, NewHdr, NewEdgLst, NewTriLst, NewPtsLst, Nothing)
                End If
                Close()
            Else
                MsgBox("Could Not Construct TIN", vbExclamation, Me.Text)
            End If
        Else
            MsgBox(ErrMsg, vbExclamation, Me.Text)
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub ExtSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtSel.Click
        Dim MsxDlg As New SaveFileDialog
        MsxDlg.Filter = SupExtStrings.ExtFilters(TinSupport.TinExportFilters())
        MsxDlg.Title = "Specify Target File"
        MsxDlg.OverwritePrompt = False
        MsxDlg.DefaultExt = "mst"
        If MsxDlg.ShowDialog = DialogResult.OK Then
            ExtFil.Text = MsxDlg.FileName
            TinOpt = 0
            ' STL files carry a text or binary choice that the extension cannot show, so it is
            ' read from the filter the user chose.
            If IO.Path.GetExtension(ExtFil.Text).ToUpper = ".STL" Then
                Dim FilLst As New List(Of String)(MsxDlg.Filter.Split(CChar("|")))
                ' Filter strings alternate description and pattern, so the 1-based FilterIndex n
                ' names description element (n-1)*2. For example, FilterIndex 3 reads element 4.
                If FilLst.Item((MsxDlg.FilterIndex - 1) * 2).ToUpper.Contains("BINARY") Then
                    TinOpt = 2
                Else
                    TinOpt = 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves both output checkboxes so MainForm_Load can restore them next time.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutFil", OutFil.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OutSur", OutSur.Checked)
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Restored with file output on and surface output off when nothing is stored.
        OutFil.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutFil", True)
        OutSur.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OutSur", False)
        SurNam.Text = SupExtDateTime.DateTimeKey(Nothing)

        ' Accept waits for a successful selection in ObjSel_Click.
        Accept.Enabled = False
        Cancel.Focus()
    End Sub

    Private Sub ObjSel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ObjSel.Click
        ' The form is hidden while the user picks in the drawing and shown again whatever the
        ' prompt returns.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)

        Dim ValTyp As New List(Of TypedValue)
        ' POLYLINE covers both polyface and polygon meshes for the single-object path; 3DFACE and
        ' SOLID feed the multi-object path.
        ValTyp.Add(New TypedValue(DxfCode.Start, "3DFACE,POLYLINE,SOLID"))
        Dim FltTyp As New SelectionFilter(ValTyp.ToArray)
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(FltTyp)
        ' If a user select one or more faces between other objects
        If SelRes.Status = PromptStatus.OK Then
            ObjRes.Text = "(" & SelRes.Value.GetObjectIds.Length & ") Objects"
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            Accept.Enabled = True
        End If

        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub
    ''' <summary>
    ''' Shared handler keeps each input enabled only while its output option is checked.
    ''' </summary>
    Private Sub OutMth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutFil.CheckedChanged, OutSur.CheckedChanged
        ExtFil.Enabled = OutFil.Checked : ExtSel.Enabled = OutFil.Checked
        SurNam.Enabled = OutSur.Checked
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

End Class
