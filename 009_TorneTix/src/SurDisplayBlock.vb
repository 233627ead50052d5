''' <summary>
''' A dialog that lists the surfaces named in the active drawing and draws the selected ones into
''' model space as points, triangle faces, a boundary polyline and contours. Load fills the list
''' inside a transaction, restores the stored splitter width and applies the dark theme. Accept
''' reads each surface's TIN data and adds every chosen entity type inside one transaction,
''' committed once at the end. Closing the form by any route saves the splitter width under the same
''' key that Load reads.
''' </summary>
Public Class SurDisplayBlock

    ''' <summary>
    ''' Serves both as the registry key for the splitter width and as the help topic.
    ''' </summary>
    Private ObjKey As String = "SurDisBlk"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        ' A SelectedIndex of -1 means nothing is selected, so a warning is shown and the form
        ' stays open.
        If SurLst.SelectedIndex > -1 Then

            Dim DwgDat As Teigha.DatabaseServices.Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database

            ' If an exception escapes before Commit, disposing the uncommitted transaction
            ' discards every entity added for every surface.
            Using Trans As Teigha.DatabaseServices.Transaction = DwgDat.TransactionManager.StartTransaction

                Dim BlkTbl As Teigha.DatabaseServices.BlockTable = DwgDat.BlockTableId.GetObject(Teigha.DatabaseServices.OpenMode.ForWrite)
                Dim BlkRec As Teigha.DatabaseServices.BlockTableRecord = Trans.GetObject(BlkTbl(Teigha.DatabaseServices.BlockTableRecord.ModelSpace), Teigha.DatabaseServices.OpenMode.ForWrite)

                ' Each option draws on its layer, or on the surface's own layer as TinSurface names
                ' them when none is given; a layer asked empty is emptied once, before its first use.
                Dim EmpLst As New List(Of String)
                Dim DrwLay = Function(LayBox As TextBox, EmpBox As CheckBox, LayDef As String) As Teigha.DatabaseServices.ObjectId
                                 Dim LayNam As String = If(SupExtStrings.IsValid(LayBox.Text), LayBox.Text, LayDef)
                                 If EmpBox.Checked AndAlso Not EmpLst.Contains(LayNam) Then SupExtDatabase.LayerEmpty(DwgDat, LayNam) : EmpLst.Add(LayNam)
                                 Return SupExtDatabase.LayerAdd(DwgDat, LayNam, -1)
                             End Function

                For Each SurNam As String In SurLst.SelectedItems
                    ' A grid is read as the TIN it converts to.
                    Dim TinHed As TinSupport.OldHeader = Nothing
                    Dim TinPts() As Teigha.Geometry.Point3d = Nothing, BdrPts() As Teigha.Geometry.Point3d = Nothing
                    Dim TinTri() As TinSupport.TinTriangle = Nothing, TinEdg() As TinSupport.TinEdge = Nothing
                    ' Fills the header, points, triangles, edges and boundary arrays that the
                    ' drawing steps below read.
                    Surfaces.GetTinData(SurNam, TinHed, TinPts, TinTri, TinEdg, BdrPts)

                    If PntTog.Checked Then
                        ' The layer is resolved once per surface, before the loop, so all of that
                        ' surface's points share one layer id.
                        Dim LayIdn = DrwLay(PntLay, PntEmp, SurNam & "_POINTS")
                        For Each TinPnt In TinPts
                            SupExtBlockRec.AddPoint(BlkRec, TinPnt).LayerId = LayIdn
                        Next
                    End If

                    If FacTog.Checked Then
                        Dim LayIdn = DrwLay(FacLay, FacEmp, SurNam & "_TRIANGLES")
                        For Each TinTri1 In TinTri
                            ' Id1 to Id3 index into TinPts. The fourth corner repeats the first,
                            ' making a three-sided face, and the four True flags keep every edge
                            ' visible.
                            Dim NewFce As New Teigha.DatabaseServices.Face(TinPts(TinTri1.Id1), TinPts(TinTri1.Id2), TinPts(TinTri1.Id3), TinPts(TinTri1.Id1), True, True, True, True)
                            NewFce.LayerId = LayIdn
                            BlkRec.AppendEntity(NewFce)
                            Trans.AddNewlyCreatedDBObject(NewFce, True)
                        Next
                    End If

                    ' A polyline needs at least two vertices, so shorter boundaries are skipped.
                    If BdrTog.Checked AndAlso BdrPts.Length > 1 Then
                        SupExtBlockRec.Add3dPolyline(BlkRec, BdrPts.ToList).LayerId = DrwLay(BdrLay, BdrEmp, SurNam & "_BOUNDS")
                    End If

                    ' Contours at the drawing interval, every fifth one major, as TinSurface draws them.
                    If (MajTog.Checked OrElse MinTog.Checked) AndAlso TinPts.Length > 2 AndAlso Surfaces.Activate(SurNam) Then
                        Dim ConVal As Single = MapDefault.SurDrwInt
                        Dim ConMaj As Single = ConVal * 5.0
                        For ConElv As Double = SupGenDouble.RoundBy(TinPts.Min(Function(P) P.Z), -ConVal) To SupGenDouble.RoundBy(TinPts.Max(Function(P) P.Z), +ConVal) Step ConVal
                            ' With an interval of 0.5 the major step is 2.5, so 10.0 Mod 2.5 = 0
                            ' gives a major contour and 10.5 Mod 2.5 = 0.5 gives a minor one.
                            ' Rounding removes drift from the stepped loop, and Abs covers
                            ' negative elevations.
                            Dim IsMaj As Boolean = Math.Abs(Math.Round(ConElv, 3) Mod ConMaj) < 0.0001
                            ' Skips an elevation whose kind is switched off, so that kind's layer
                            ' is never created or emptied.
                            If Not If(IsMaj, MajTog.Checked, MinTog.Checked) Then Continue For
                            Dim LayIdn = If(IsMaj, DrwLay(MajLay, MajEmp, SurNam & "_CONTMAJ"), DrwLay(MinLay, MinEmp, SurNam & "_CONTMIN"))
                            ' One elevation may yield several separate point lists, each drawn as
                            ' its own polyline.
                            For Each ConPts As List(Of Teigha.Geometry.Point3d) In Surfaces.Contours(SurNam, ConElv)
                                SupExtBlockRec.AddLwPolyline(BlkRec, ConPts, Nothing).LayerId = LayIdn
                            Next
                        Next
                    End If
                Next

                Trans.Commit()

            End Using
            Me.Close()
        Else
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Saved on every close, whether by OK, Cancel or Escape.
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

        ' Falls back to the designer width when no value has been stored.
        SplCon.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)

        ' The surface names are read from the drawing, so the read runs within a transaction on
        ' the active database.
        Using Trans As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SurLst.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            Trans.Commit()
        End Using

        ' Lets the form see Escape before the focused control handles it.
        Me.KeyPreview = True

    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    Private Sub SurLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SurLst.SelectedIndexChanged
        ' OK is ready once a surface is selected.
        Accept.Enabled = SurLst.SelectedItems.Count > 0
        If SurLst.SelectedItems.Count = 1 Then
        Else
            ' Also shows "(0) Surfaces Selected" once the selection is cleared.
            SurSta.Text = "(" & SurLst.SelectedItems.Count & ") Surfaces Selected"
        End If
    End Sub

End Class
