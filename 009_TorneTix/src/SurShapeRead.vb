' Builds a named TIN surface from a point or polyline shapefile, using a chosen attribute field as
' the elevation of every point. The user works through it in order. MainForm_Load reads the
' drawing's projection code into DwgCod. ShpSel_Click then opens the file, shows its extents and
' fills FldLst and FldDic with the file's fields, and finds the file's projection code into
' FilCod. Accept_Click rereads the file, gives each point its field value as Z, purges duplicates,
' and projects the points from FilCod to DwgCod when both are set and differ. It then builds,
' saves and draws the surface inside one transaction. ExtSho_Click uses the same projection test
' to preview the file's extents in the drawing.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Public Class SurShapeRead

    ''' <summary>
    ''' Projection code of the drawing, set when the form loads; while it is blank FilCod is never
    ''' looked up, so no coordinate transformation takes place.
    ''' </summary>
    Private DwgCod As String = ""
    ''' <summary>
    ''' Projection code of the selected shapefile, written in ShpSel_Click only when DwgCod is
    ''' valid.
    ''' </summary>
    Private FilCod As String = ""
    ''' <summary>
    ''' Field definitions keyed by field name, rebuilt together with FldLst on each accepted file so
    ''' the two stay in step.
    ''' </summary>
    Private FldDic As New Dictionary(Of String, SupExtDataTable.DataField)
    Private ObjKey As String = "SurShpRed"

    ''' <summary>
    ''' Needs a non-blank surface name. When no record carries the selected field no points are
    ''' collected, nothing is built, and the form still closes.
    ''' </summary>
    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
        '
        ' Validate Data
        '
        If SupExtStrings.IsValid(SurNam.Text) Then
            '
            ' Read Shapefile Points
            '
            Dim Pnts As New List(Of Point3d)
            '
            Using Shap As New ShapeFile
                '
                Shap.EchoCmds = False
                ' The file is reopened from the path in ShpFil.Text rather than reusing the reader
                ' opened during file selection.
                Shap.Open(ShpFil.Text)
                Dim ElaTim As Date = Now
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Collecting Shape Points ... ", False)
                SupGenSystem.DoEvents()
                Dim RecCnt As Integer = Shap.Count
                If (Shap.Type = ShapeSupport.ShapeType.Point) Then
                    For RecNdx As Integer = 0 To RecCnt - 1
                        '
                        Dim CurPnt = Shap.ReadPoint(RecNdx)
                        ' A record whose attribute data lacks the selected field is skipped and
                        ' adds no points.
                        Dim CurDat As Dictionary(Of String, String) = Shap.ReadData(RecNdx)
                        If CurDat.ContainsKey(FldLst.Text) Then
                            ' The field text becomes the Z value. For example, a point at (100,
                            ' 200) whose field holds "12.5" is stored as (100, 200, 12.5).
                            Dim EleVal As Double = SupExtStrings.ToDouble(CurDat(FldLst.Text))
                            CurPnt = New Point3d(CurPnt.X, CurPnt.Y, EleVal)
                            Pnts.Add(CurPnt)
                        End If
                    Next RecNdx
                ElseIf (Shap.Type = ShapeSupport.ShapeType.Polyline) Then
                    For RecNdx As Integer = 0 To RecCnt - 1
                        '
                        Dim CurPnts As List(Of List(Of Point3d)) = Shap.ReadPoints(RecNdx)
                        Dim CurDat As Dictionary(Of String, String) = Shap.ReadData(RecNdx)
                        If CurDat.ContainsKey(FldLst.Text) Then
                            Dim EleVal As Double = SupExtStrings.ToDouble(CurDat(FldLst.Text))
                            For Each CurPnt In CurPnts
                                For Each SrcPnt As Point3d In CurPnt
                                    Dim WrkPnt = New Point3d(SrcPnt.X, SrcPnt.Y, EleVal)
                                    Pnts.Add(WrkPnt)
                                Next
                            Next
                        End If
                    Next RecNdx
                End If
                ' Rewrites the progress line with the point count and the elapsed time in seconds
                ' to three decimals.
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Collecting Shape Points (" + Pnts.Count.ToString("N0") + ") Points ... " + Now.Subtract(ElaTim).TotalSeconds.ToString("0.000 Seconds"), True)
                SupGenSystem.DoEvents()
            End Using
            '
            ' Check Points
            '
            If (Pnts.Count > 0) Then
                '
                ' Purge Duplicates
                '
                SupExtPoint3d.PurgeDups(Pnts, False)
                '
                ' Translate Points
                '
                If SupExtStrings.IsValid(FilCod) AndAlso SupExtStrings.IsValid(DwgCod) AndAlso Not FilCod.ToUpper.Equals(DwgCod.ToUpper) Then
                    ' Points are projected only when both codes are non-blank and differ ignoring
                    ' case, so "abc" and "ABC" count as the same system.
                    Pnts = Project.TransformPoints(FilCod, DwgCod, Pnts)
                End If
                '
                ' Create Tin Surface
                '
                Dim StdTim As Date = Now
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" + Pnts.Count.ToString("N0") + ") Points ... ", False)
                SupGenSystem.DoEvents()
                '
                Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    '
                    Dim TinSur As New TinSurface With {.Name = SurNam.Text, .Description = SurDes.Text}
                    ' The surface receives points already purged and projected, so it is built in
                    ' drawing coordinates.
                    TinSur.SetPoints(Pnts)
                    TinSur.Build(True)
                    '
                    ' Save Tin
                    '
                    TinSur.SaveTin(SurNam.Text)
                    '
                    ' Draw Tin
                    '
                    TinSur.DoDrawables()
                    '
                    ' Commit Transaction
                    '
                    Trans.Commit()
                    '
                End Using
                ' Same message as before the build, now followed by the elapsed build time.
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" + Pnts.Count.ToString("N0") + ") Points ... " + Now.Subtract(StdTim).TotalSeconds.ToString("0.000 Seconds"), True)
                SupGenSystem.DoEvents()
                '
            End If
            '
            ' Close Form
            '
            Me.Close()
            '
        Else
            '
            ' Invalid Name
            '
            MsgBox("Surface Name Cannot Be Blank", MsgBoxStyle.Exclamation, Me.Text)
            '
        End If
        '
        ' Return
        '
        Return
        '
    End Sub
    '
    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
        ' Closes without reading the file or creating anything.
        Me.Close()
    End Sub
    '
    Private Sub ExtSho_Click(sender As System.Object, e As System.EventArgs) Handles ExtSho.Click
        '
        ' Get Extents
        '
        Dim MinPnt As Point3d = New Point3d(CDbl(MinEas.Text), CDbl(MinNor.Text), 0)
        ' Corners come from the text boxes filled in ShpSel_Click at two decimals, and CDbl needs
        ' all four to hold numbers.
        Dim MaxPnt As Point3d = New Point3d(CDbl(MaxEas.Text), CDbl(MaxNor.Text), 0)
        Dim OutExt As Extents3d = New Extents3d(MinPnt, MaxPnt)
        '
        ' Is Projected
        '
        If (SupExtStrings.IsValid(FilCod) AndAlso SupExtStrings.IsValid(DwgCod) AndAlso Not FilCod.ToUpper.Equals(DwgCod.ToUpper)) Then
            '
            ' Get Projected Extents
            '
            OutExt = Project.TransformExtents(FilCod, DwgCod, OutExt)
            ' From here the outline is drawn with the projected corners, matching the zoom window.
            MinPnt = OutExt.MinPoint
            MaxPnt = OutExt.MaxPoint
            '
        End If
        '
        ' Zoom To Extents
        '
        SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, OutExt.MinPoint, OutExt.MaxPoint, 0.05F)
        '
        ' Draw Extents
        '
        SupExtEditor.GrDraw(New Point3d(MinPnt.X, MinPnt.Y, 0), New Point3d(MinPnt.X, MaxPnt.Y, 0), 1, True)
        ' With the line before, these four segments trace left, top, right and bottom edges,
        ' ending where the first began to close the rectangle.
        SupExtEditor.GrDraw(New Point3d(MinPnt.X, MaxPnt.Y, 0), New Point3d(MaxPnt.X, MaxPnt.Y, 0), 1, True)
        SupExtEditor.GrDraw(New Point3d(MaxPnt.X, MaxPnt.Y, 0), New Point3d(MaxPnt.X, MinPnt.Y, 0), 1, True)
        SupExtEditor.GrDraw(New Point3d(MaxPnt.X, MinPnt.Y, 0), New Point3d(MinPnt.X, MinPnt.Y, 0), 1, True)
        ' Refreshes the screen so the temporary outline appears at once.
        SupExtEditor.ActEdt.UpdateScreen()
        '
    End Sub

    ''' <summary>
    ''' Shows the type, length and decimals of the field chosen as elevation source.
    ''' </summary>
    Private Sub FldLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles FldLst.SelectedIndexChanged
        '
        ' Get Field
        '
        If Not FldDic.ContainsKey(FldLst.Text) Then Return
        ' Returns when the list text is not a known field name, for instance after the list has
        ' been cleared.
        Dim FldDat As SupExtDataTable.DataField = FldDic(FldLst.Text)
        ' A type code other than these six leaves FldTyp showing its previous text.
        Select Case FldDat.FldTyp
            Case "C"
                FldTyp.Text = "Character"
            Case "D"
                FldTyp.Text = "Date"
            Case "F"
                FldTyp.Text = "Floating"
            Case "L"
                FldTyp.Text = "Logical"
            Case "M"
                FldTyp.Text = "Memo"
            Case "N"
                FldTyp.Text = "Numeric"
        End Select
        FldLen.Text = FldDat.FldLen
        FldDec.Text = FldDat.FldDec

    End Sub

    Private Sub MainForm_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    '
    ' Load Form
    '
    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        '
        ' Set Dark
        '
        If (SupExtEditor.DarkTheme(SupExtEditor.ActEdt)) Then
            SupExtControls.SetDark(Me)
        End If
        '
        ' Set Title
        '
        If Not System.Diagnostics.Debugger.IsAttached Then
            ' The title prefix is added only when no debugger is attached.
            Me.Text = "MapWorks " + Me.Text
        End If
        '
        ' Start Transaction
        '
        Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            '
            ' Get Projection System
            '
            DwgCod = Project.DwgCodeGet
            ' When the drawing has a projection, its description is appended to the title, and the
            ' same code later drives point and extents transformation.
            If SupExtStrings.IsValid(DwgCod) Then
                Dim DwgRec As Project.PrjDatRec = Project.SystemDetails(DwgCod)
                Me.Text += " - " + Project.DisplayDescription(DwgRec)
            End If
            Trans.Commit()
            '
        End Using
        '
    End Sub

    '
    ' Click Help
    '
    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        ' Help is looked up by this form's key.
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    '
    ' Select File
    '
    Private Sub ShpSel_Click(sender As System.Object, e As System.EventArgs) Handles ShpSel.Click
        '
        ' Select Shapefile
        '
        Using Openx As New System.Windows.Forms.OpenFileDialog
            '
            Openx.Filter = "ESRI Files (*.shp)|*.shp"
            ' The filter limits the dialog to .shp files.
            Openx.Title = "Select Shape File"
            '
            If (Openx.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                '
                ShpFil.Text = Openx.FileName
                '
                ' Read Shape
                '
                Using Shapex As New ShapeFile
                    '
                    ' Open Shape
                    '
                    Shapex.Open(ShpFil.Text)
                    '
                    If (Shapex.Type = ShapeSupport.ShapeType.Point OrElse Shapex.Type = ShapeSupport.ShapeType.Polyline) Then
                        '
                        ' Show Layout
                        '
                        DatLyo.SuspendLayout()
                        '
                        ' Show Points
                        '
                        PntCnt.Text = Shapex.Count
                        ' Extents are written with two decimals and later parsed back in
                        ' ExtSho_Click.
                        MinNor.Text = Shapex.Extents.MinPoint.Y.ToString("0.00")
                        MinEas.Text = Shapex.Extents.MinPoint.X.ToString("0.00")
                        MaxNor.Text = Shapex.Extents.MaxPoint.Y.ToString("0.00")
                        MaxEas.Text = Shapex.Extents.MaxPoint.X.ToString("0.00")
                        '
                        ' Show Layout
                        '
                        DatLyo.ResumeLayout()
                        '
                        ' Get File Fields
                        '
                        FldLst.Items.Clear()
                        ' Clearing first keeps fields of a previously chosen file out of the
                        ' dictionary, where Dictionary.Add would throw on a repeated name.
                        FldDic.Clear()
                        For Each Fld As SupExtDataTable.DataField In Shapex.FieldList
                            FldDic.Add(Fld.FldNam, Fld)
                            FldLst.Items.Add(Fld.FldNam)
                        Next
                        If FldLst.Items.Count > 0 Then
                            ' Selecting the first field raises FldLst_SelectedIndexChanged, which
                            ' fills the type, length and decimals boxes; Accept is enabled only
                            ' when the file has at least one field.
                            FldLst.SelectedIndex = 0
                            Accept.Enabled = True
                        End If
                        '
                    Else
                        FldLst.Items.Clear()
                        FldDic.Clear()
                        ' An unsupported geometry type leaves no fields to pick and disables
                        ' Accept.
                        Accept.Enabled = False
                        MsgBox("Shape File Type Must Be Point Or Polyline", MsgBoxStyle.Exclamation, Me.Text)
                    End If
                End Using
                '
                ' Has File Projection
                '
                If (SupExtStrings.IsValid(DwgCod)) Then
                    ' The file's projection is looked up even when the geometry type was rejected
                    ' above.
                    FilCod = Project.FindProjection(ShpFil.Text)
                End If
                '
                ' Set Surface Name
                '
                Me.SurNam.Text = IO.Path.GetFileNameWithoutExtension(ShpFil.Text)
            End If
        End Using
    End Sub
End Class
