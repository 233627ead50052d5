' Collects a map grid specification in a dialog and draws it into the drawing as one block. The
' user enters or picks a lower-left and upper-right window, then chooses intervals, tic size and
' label options. Accept builds the lines, tics, border sides and labels into the block record from
' BlockAddAnon, using coordinates relative to the lower-left corner. It then inserts a single
' reference at that corner in model space, all within one transaction. Corner picking temporarily
' sets snap to the grid intervals and restores it afterwards, and the form's options, but not the
' window, are read from the registry on load and written back on close.
Imports Teigha.Colors
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports BDocMan = Bricscad.ApplicationServices.DocumentManager
Imports BReturn = Bricscad.EditorInput.PromptStatus
Imports BLock = Bricscad.ApplicationServices.DocumentLock
Imports BrxDb = Bricscad.DatabaseServices
Imports BrxEd = Bricscad.EditorInput
Public Class DrwMapGrid
    ''' <summary>
    ''' Registry key under the MapWorks section for this dialog's settings, also passed to ShowHelp
    ''' as the help topic.
    ''' </summary>
    Private ObjKey As String = "DrwMapGrd"
    ''' <summary>
    ''' Validates the window and intervals, then builds the grid with every point offset by the
    ''' lower-left corner, so the block's origin is that corner. For example, eastings 1000 to 1350
    ''' with interval 100 give lines at x offsets 0, 100, 200 and 300, since 1400 passes the end. If
    ''' anything throws before Commit, disposing the transaction discards everything added.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        If LowEas.Text.Length = 0 Or HghEas.Text.Length = 0 Or LowNor.Text.Length = 0 Or HghNor.Text.Length = 0 Then
            MsgBox("No Grid Window Designated", MsgBoxStyle.Exclamation, Me.Text)
            ' Setting None keeps the dialog open if the button carries a DialogResult, so the user
            ' can correct the entry.
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End If
        ' A zero step would never advance the For loops below.
        If ToDouble(HorInt.Text) = 0 Or ToDouble(VerInt.Text) = 0 Then
            MsgBox("Grid Interval Cannot Be Zero", MsgBoxStyle.Exclamation, Me.Text)
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End If
        Dim dStaX As Double
        Dim dStaY As Double
        Dim dEndX As Double
        Dim dEndY As Double
        Dim dLabX As Double
        Dim dLabY As Double
        Dim TrnMgr As TransactionManager = ActDbs.TransactionManager
        Using LenTrx As Transaction = TrnMgr.StartTransaction
            Dim dDfWdh As Double
            Dim dHrzTxtScl As Double
            ' Gap between the grid edge and the labels, 1.2 times the current text size; with text
            ' size 2.5 the labels sit 3.0 outside the edge, and the same gap is used in both
            ' directions.
            dDfWdh = ActDbs.Textsize * 1.2
            dHrzTxtScl = ActDbs.Textsize * 1.2

            Dim BlkDyn As BlockTableRecord
            Dim BlkTbl As BlockTable
            Dim BlkSym As ObjectId
            Dim MdlSpc As BlockTableRecord
            Dim Ins As Point3d

            MdlSpc = ModelSpace(ActDbs, OpenMode.ForWrite)
            BlkSym = ActDbs.BlockTableId
            BlkTbl = BlkSym.GetObject(OpenMode.ForRead, False)
            BlkDyn = BlockAddAnon(ActDbs)

            Dim dWid As Double
            Dim dGrdStaEas As Double
            Dim dGrdEndEas As Double
            Dim dGrdIntEas As Double
            Dim dGrdStaNor As Double
            Dim dGrdEndNor As Double
            Dim dGrdIntNor As Double

            ' Half the tic size: tics are centred on their grid point, and full lines overshoot
            ' the window by this amount at each end, so TicSiz 10 gives 5 on each side.
            dWid = ToDouble(TicSiz.Text) * 0.5
            dGrdStaEas = ToDouble(LowEas.Text)
            dGrdEndEas = ToDouble(HghEas.Text)
            dGrdIntEas = ToDouble(HorInt.Text)
            dGrdStaNor = ToDouble(LowNor.Text)
            dGrdEndNor = ToDouble(HghNor.Text)
            dGrdIntNor = ToDouble(VerInt.Text)

            ' Eastings loop: each easting gets a vertical line or a column of vertical tics, plus
            ' optional bottom and top labels.
            If HorDrw.Checked Then
            For dEas As Double = dGrdStaEas To dGrdEndEas Step dGrdIntEas
                dStaX = dEas - dGrdStaEas
                dEndX = dEas - dGrdStaEas
                If IntLin.Checked Then
                    ' The full line spans the whole window height plus the overshoot, from -dWid
                    ' up to (HghNor - LowNor) + dWid.
                    dStaY = dGrdStaNor - dWid - dGrdStaNor
                    dEndY = dGrdEndNor + dWid - dGrdStaNor
                    Using SclLin As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                        SclLin.SetDatabaseDefaults()
                        BlkDyn.AppendEntity(SclLin)
                        LenTrx.AddNewlyCreatedDBObject(SclLin, True)
                    End Using
                Else
                    ' Tic mode draws a short vertical segment at every northing along this
                    ' easting; together with the horizontal tics of the northings loop, each
                    ' intersection is marked with a cross.
                    For dNor As Double = dGrdStaNor To dGrdEndNor Step dGrdIntNor
                        dStaY = dNor - dGrdStaNor - dWid
                        dEndY = dNor - dGrdStaNor + dWid
                        Using SclLin2 As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                            SclLin2.SetDatabaseDefaults()
                            BlkDyn.AppendEntity(SclLin2)
                            LenTrx.AddNewlyCreatedDBObject(SclLin2, True)
                        End Using
                    Next
                End If
                dLabX = dEas - dGrdStaEas
                If LabBot.Checked Then
                    Using MtxTxtMls As New MText()
                        With MtxTxtMls
                            .SetDatabaseDefaults()
                            .Attachment = AttachmentPoint.TopCenter
                            ' Reduces to -dDfWdh, so with the top centre anchored the label hangs
                            ' below the bottom edge.
                            dLabY = dGrdStaNor - dGrdStaNor - dDfWdh
                            .Location = New Point3d(dLabX, dLabY, 0.0)
                            ' The label shows the true easting, not the offset, wrapped in the
                            ' form's prefix and suffix, with decimals taken from NumDec.
                            .Contents = HorPre.Text & Format(dEas, FormatStr(NumDec.Text, False)) & HorSuf.Text
                        End With
                        BlkDyn.AppendEntity(MtxTxtMls)
                        LenTrx.AddNewlyCreatedDBObject(MtxTxtMls, True)
                    End Using
                End If 'bottom
                If LabTop.Checked Then
                    Using MtxTxtPls As New MText()
                        With MtxTxtPls
                            .SetDatabaseDefaults()
                            .Attachment = AttachmentPoint.BottomCenter
                            ' Window height plus the gap, with the bottom centre anchored, so the
                            ' text sits above the top edge.
                            dLabY = dGrdEndNor - dGrdStaNor + dDfWdh
                            .Location = New Point3d(dLabX, dLabY, 0.0)
                            .Contents = HorPre.Text & Format(dEas, FormatStr(NumDec.Text, False)) & HorSuf.Text
                        End With
                        BlkDyn.AppendEntity(MtxTxtPls)
                        LenTrx.AddNewlyCreatedDBObject(MtxTxtPls, True)
                    End Using
                End If 'top
            Next
            End If

            ' Northings loop mirrors the eastings loop with the axes swapped: horizontal lines or
            ' tics, and left or right labels showing the true northing.
            If VerDrw.Checked Then
            For dNor As Double = dGrdStaNor To dGrdEndNor Step dGrdIntNor
                dStaY = dNor - dGrdStaNor
                dEndY = dNor - dGrdStaNor
                If IntLin.Checked Then
                    dStaX = dGrdStaEas - dWid - dGrdStaEas
                    dEndX = dGrdEndEas + dWid - dGrdStaEas
                    Using SclLin As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                        SclLin.SetDatabaseDefaults()
                        BlkDyn.AppendEntity(SclLin)
                        LenTrx.AddNewlyCreatedDBObject(SclLin, True)
                    End Using
                Else
                    For dEas As Double = dGrdStaEas To dGrdEndEas Step dGrdIntEas
                        dStaX = dEas - dGrdStaEas - dWid
                        dEndX = dEas - dGrdStaEas + dWid
                        Using SclLin2 As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                            SclLin2.SetDatabaseDefaults()
                            BlkDyn.AppendEntity(SclLin2)
                            LenTrx.AddNewlyCreatedDBObject(SclLin2, True)
                        End Using
                    Next
                End If
                dLabY = dNor - dGrdStaNor
                If LabLft.Checked Then
                    Using MtxTxtMls As New MText()
                        With MtxTxtMls
                            .SetDatabaseDefaults()
                            .Attachment = AttachmentPoint.MiddleRight
                            ' Reduces to -dHrzTxtScl; anchored at its middle right, the text ends
                            ' just left of the left edge.
                            dLabX = dGrdStaEas - dGrdStaEas - dHrzTxtScl
                            .Location = New Point3d(dLabX, dLabY, 0.0)
                            .Contents = VerPre.Text & Format(dNor, FormatStr(NumDec.Text, False)) & VerSuf.Text
                        End With
                        BlkDyn.AppendEntity(MtxTxtMls)
                        LenTrx.AddNewlyCreatedDBObject(MtxTxtMls, True)
                    End Using
                End If 'left
                If LabRgt.Checked Then
                    Using MtxTxtPls As New MText()
                        With MtxTxtPls
                            .SetDatabaseDefaults()
                            .Attachment = AttachmentPoint.MiddleLeft
                            ' Window width plus the gap; anchored at its middle left, the text
                            ' starts just right of the right edge.
                            dLabX = dGrdEndEas - dGrdStaEas + dHrzTxtScl
                            .Location = New Point3d(dLabX, dLabY, 0.0)
                            .Contents = VerPre.Text & Format(dNor, FormatStr(NumDec.Text, False)) & VerSuf.Text
                        End With
                        BlkDyn.AppendEntity(MtxTxtPls)
                        LenTrx.AddNewlyCreatedDBObject(MtxTxtPls, True)
                    End Using
                End If 'right
            Next
            End If

            ' A border is drawn only in Tics mode, each side only when its tic option is checked. In
            ' Lines mode the outer edge comes from the first and last grid lines, which reach the
            ' corner only when the extents are whole multiples of the interval.
            If IntTic.Checked Then
                ' The sides run around the window from the origin: left goes up, top goes right,
                ' right goes down and bottom returns left, each using the full window width and
                ' height rather than the last grid position.
                dStaX = 0.0
                dStaY = 0.0
                dEndX = 0.0
                dEndY = dGrdEndNor - dGrdStaNor
                If TicLft.Checked Then
                Using SclTic As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                    SclTic.SetDatabaseDefaults()
                    BlkDyn.AppendEntity(SclTic)
                    LenTrx.AddNewlyCreatedDBObject(SclTic, True)
                End Using
                End If

                dStaX = 0.0
                dStaY = dGrdEndNor - dGrdStaNor
                dEndX = dGrdEndEas - dGrdStaEas
                dEndY = dGrdEndNor - dGrdStaNor
                If TicTop.Checked Then
                Using SclTic As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                    SclTic.SetDatabaseDefaults()
                    BlkDyn.AppendEntity(SclTic)
                    LenTrx.AddNewlyCreatedDBObject(SclTic, True)
                End Using
                End If

                dStaX = dGrdEndEas - dGrdStaEas
                dStaY = dGrdEndNor - dGrdStaNor
                dEndX = dGrdEndEas - dGrdStaEas
                dEndY = 0.0
                If TicRgt.Checked Then
                Using SclTic As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                    SclTic.SetDatabaseDefaults()
                    BlkDyn.AppendEntity(SclTic)
                    LenTrx.AddNewlyCreatedDBObject(SclTic, True)
                End Using
                End If

                dStaX = dGrdEndEas - dGrdStaEas
                dStaY = 0.0
                dEndX = 0.0
                dEndY = 0.0
                If TicBot.Checked Then
                Using SclTic As New Line(New Point3d(dStaX, dStaY, 0.0), New Point3d(dEndX, dEndY, 0.0))
                    SclTic.SetDatabaseDefaults()
                    BlkDyn.AppendEntity(SclTic)
                    LenTrx.AddNewlyCreatedDBObject(SclTic, True)
                End Using
                End If

            End If
            ' Inserting at the true lower-left corner with unit scale maps the block's offsets
            ' back onto the entered window.
            Ins = New Point3d(dGrdStaEas, dGrdStaNor, 0.0)
            Using BlkRef As New BlockReference(Ins, BlkDyn.ObjectId)
                With BlkRef
                    .SetDatabaseDefaults()
                    .ScaleFactors = New Scale3d(1, 1, 1)
                End With
                MdlSpc.AppendEntity(BlkRef)
                LenTrx.AddNewlyCreatedDBObject(BlkRef, True)
            End Using
            LenTrx.Commit()

        End Using
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closing raises FormClosing, so the options are saved even when the dialog is cancelled.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves every option except the four window coordinates, which must be entered or picked again
    ''' each time; runs on every close path, including Accept, Cancel and Escape.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "LabTop", LabTop.Checked)
        RegPutValue("MapWorks", ObjKey, "LabBot", LabBot.Checked)
        RegPutValue("MapWorks", ObjKey, "LabLft", LabLft.Checked)
        RegPutValue("MapWorks", ObjKey, "LabRgt", LabRgt.Checked)
        RegPutValue("MapWorks", ObjKey, "HorDrw", HorDrw.Checked)
        RegPutValue("MapWorks", ObjKey, "HorInt", HorInt.Text)
        RegPutValue("MapWorks", ObjKey, "HorPre", HorPre.Text)
        RegPutValue("MapWorks", ObjKey, "HorSuf", HorSuf.Text)
        RegPutValue("MapWorks", ObjKey, "VerDrw", VerDrw.Checked)
        RegPutValue("MapWorks", ObjKey, "VerInt", VerInt.Text)
        RegPutValue("MapWorks", ObjKey, "VerPre", VerPre.Text)
        RegPutValue("MapWorks", ObjKey, "VerSuf", VerSuf.Text)
        RegPutValue("MapWorks", ObjKey, "TicTop", TicTop.Checked)
        RegPutValue("MapWorks", ObjKey, "TicBot", TicBot.Checked)
        RegPutValue("MapWorks", ObjKey, "TicLft", TicLft.Checked)
        RegPutValue("MapWorks", ObjKey, "TicRgt", TicRgt.Checked)
        RegPutValue("MapWorks", ObjKey, "TicSiz", TicSiz.Text)
        RegPutValue("MapWorks", ObjKey, "IntLin", IntLin.Checked)
        RegPutValue("MapWorks", ObjKey, "IntTic", IntTic.Checked)
        RegPutValue("MapWorks", ObjKey, "NumDec", NumDec.Text)
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then Me.Close()
    End Sub

    ''' <summary>
    ''' Restores the saved options, using the defaults shown when none are stored. Setting a Checked
    ''' value runs the HorDrw and VerDrw handlers only when it differs from the control's current
    ''' state.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        LabTop.Checked = RegGetValue("MapWorks", ObjKey, "LabTop", True)
        LabBot.Checked = RegGetValue("MapWorks", ObjKey, "LabBot", True)
        LabLft.Checked = RegGetValue("MapWorks", ObjKey, "LabLft", True)
        LabRgt.Checked = RegGetValue("MapWorks", ObjKey, "LabRgt", True)
        HorDrw.Checked = RegGetValue("MapWorks", ObjKey, "HorDrw", True)
        HorInt.Text = RegGetValue("MapWorks", ObjKey, "HorInt", "100.00")
        HorPre.Text = RegGetValue("MapWorks", ObjKey, "HorPre", "")
        HorSuf.Text = RegGetValue("MapWorks", ObjKey, "HorSuf", " E")
        VerDrw.Checked = RegGetValue("MapWorks", ObjKey, "VerDrw", True)
        VerInt.Text = RegGetValue("MapWorks", ObjKey, "VerInt", "100.00")
        VerPre.Text = RegGetValue("MapWorks", ObjKey, "VerPre", "")
        VerSuf.Text = RegGetValue("MapWorks", ObjKey, "VerSuf", " N")
        TicTop.Checked = RegGetValue("MapWorks", ObjKey, "TicTop", True)
        TicBot.Checked = RegGetValue("MapWorks", ObjKey, "TicBot", True)
        TicLft.Checked = RegGetValue("MapWorks", ObjKey, "TicLft", True)
        TicRgt.Checked = RegGetValue("MapWorks", ObjKey, "TicRgt", True)
        TicSiz.Text = RegGetValue("MapWorks", ObjKey, "TicSiz", "10.0")
        IntLin.Checked = RegGetValue("MapWorks", ObjKey, "IntLin", False)
        IntTic.Checked = RegGetValue("MapWorks", ObjKey, "IntTic", True)
        NumDec.Text = RegGetValue("MapWorks", ObjKey, "NumDec", "0")

        ' Lets the form receive Escape in KeyDown even when a control has focus.
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Hides the form so the user can pick the window in the drawing, with snap forced on and
    ''' spaced at the grid intervals. With intervals of 100 and 100, both picked corners fall on the
    ''' 100 by 100 snap grid.
    ''' </summary>
    Private Sub CrdPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CrdPik.Click
        FormHide(ActEdt, Me, False)
        Dim fSnp As Short = BricscadApp.GetSystemVariable("SNAPMODE")
        BricscadApp.SetSystemVariable("SNAPMODE", CShort(1))
        Dim oSnpUnt As Object = BricscadApp.GetSystemVariable("SNAPUNIT")
        BricscadApp.SetSystemVariable("SNAPUNIT", New Point2d(ToDouble(HorInt.Text), ToDouble(VerInt.Text)))
        EchoString(ActEdt, "Snap Temporarily Set (" & HorInt.Text & "," & VerInt.Text & ")", True)
        Dim FstRes As BrxEd.PromptPointResult
        Dim SecRes As BrxEd.PromptPointResult
        Dim PcpUsr As BrxEd.PromptPointOptions
        PcpUsr = New BrxEd.PromptPointOptions(vbCrLf & "DS> Lower Left Corner:")
        FstRes = ActEdt.GetPoint(PcpUsr)
        If FstRes.Status = BReturn.OK Then
            Dim PccUsr As BrxEd.PromptCornerOptions
            ' The corner prompt rubber-bands a rectangle from the first point.
            PccUsr = New BrxEd.PromptCornerOptions(vbCrLf & "DS> Upper Right Corner:", FstRes.Value)
            PccUsr.BasePoint = FstRes.Value
            SecRes = ActEdt.GetCorner(PccUsr)
            If SecRes.Status = BReturn.OK Then
                ' Coordinates are written with two decimals and only when both picks succeed;
                ' otherwise the previous window text stays.
                LowEas.Text = Format(FstRes.Value.X, "0.00")
                LowNor.Text = Format(FstRes.Value.Y, "0.00")
                HghEas.Text = Format(SecRes.Value.X, "0.00")
                HghNor.Text = Format(SecRes.Value.Y, "0.00")
            End If
        End If
        ' Snap mode and unit are restored, and the form shown again, whether or not the picks
        ' succeeded.
        BricscadApp.SetSystemVariable("SNAPMODE", fSnp)
        BricscadApp.SetSystemVariable("SNAPUNIT", oSnpUnt)
        FormShow(ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Enables the easting interval, prefix and suffix only while that direction is drawn, and
    ''' paints disabled boxes in the form colour.
    ''' </summary>
    Private Sub HorDrw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HorDrw.CheckedChanged
        HorInt.Enabled = HorDrw.Checked
        HorPre.Enabled = HorDrw.Checked
        HorSuf.Enabled = HorDrw.Checked

        If HorDrw.Checked Then
            HorInt.BackColor = System.Drawing.SystemColors.Window
            HorPre.BackColor = System.Drawing.SystemColors.Window
            HorSuf.BackColor = System.Drawing.SystemColors.Window
        Else
            HorInt.BackColor = Me.BackColor
            HorPre.BackColor = Me.BackColor
            HorSuf.BackColor = Me.BackColor
        End If
    End Sub
    ''' <summary>
    ''' Does the same for the northing interval, prefix and suffix.
    ''' </summary>
    Private Sub VerDrw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerDrw.CheckedChanged
        VerInt.Enabled = VerDrw.Checked
        VerPre.Enabled = VerDrw.Checked
        VerSuf.Enabled = VerDrw.Checked

        If VerDrw.Checked Then
            VerInt.BackColor = System.Drawing.SystemColors.Window
            VerPre.BackColor = System.Drawing.SystemColors.Window
            VerSuf.BackColor = System.Drawing.SystemColors.Window
        Else
            VerInt.BackColor = Me.BackColor
            VerPre.BackColor = Me.BackColor
            VerSuf.BackColor = Me.BackColor
        End If
    End Sub

End Class
