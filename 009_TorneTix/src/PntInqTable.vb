Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dialog that draws a table of the drawing's points (a group, optionally a number range) as
''' lines and text, its upper left corner at a picked point: a title row, a heading row, and a
''' row per point with the chosen columns.
''' </summary>
Public Class PntInqTable

    Private ObjKey As String = "PntInqTbl"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' A height of zero or less is rejected because every row height and column width is a
        ' multiple of it.
        Dim TxtSiz As Double = ToDouble(TxtHgt.Text)
        If TxtSiz <= 0 Then
            MsgBox("Text Height Must Be Above Zero", vbExclamation, Text) : Exit Sub
        End If
        Dim PntLst As List(Of SurveyPoint) = PntFileExport.GroupPoints(GrpLst.Text, NumRng.Text)
        If PntLst.Count = 0 Then
            MsgBox("No Points To Tabulate", vbExclamation, Text) : Exit Sub
        End If
        ' The form is hidden while the corner is picked.
        FormHide(ActEdt, Me)
        Dim PtrRes As PromptPointResult = ActEdt.GetPoint(New PromptPointOptions(vbLf & "DS> Table Upper Left Corner:"))
        ' If the pick is cancelled, the form comes back open with its settings; only a drawn table
        ' closes it.
        If PtrRes.Status = PromptStatus.OK Then
            TableDraw(PntLst, PtrRes.Value, TxtSiz)
            FormShow(ActEdt, Me)
            Me.Close()
        Else
            FormShow(ActEdt, Me)
        End If
    End Sub

    ''' <summary>
    ''' The table's cells: a row per point of the chosen columns, the heading row first.
    ''' </summary>
    Private Function TableRows(PntLst As List(Of SurveyPoint)) As List(Of List(Of String))
        ' NumDec.Text goes straight into the format string; "3" gives F3, so 1000.5 prints as
        ' 1000.500.
        Dim NumFmt As String = "F" & NumDec.Text
        Dim RowLst As New List(Of List(Of String))
        ' The point name column is always present, and the other columns follow in a fixed order.
        Dim HdrRow As New List(Of String) From {"POINT"}
        If ColNor.Checked Then HdrRow.Add("NORTHING")
        If ColEas.Checked Then HdrRow.Add("EASTING")
        If ColElv.Checked Then HdrRow.Add("ELEVATION")
        If ColDes.Checked Then HdrRow.Add("DESCRIPTION")
        ' The heading row goes first, and every point row applies the same checks, so all rows
        ' have as many cells as RowLst(0).
        RowLst.Add(HdrRow)
        For Each Pnt As SurveyPoint In PntLst
            Dim CurRow As New List(Of String) From {Pnt.Point}
            If ColNor.Checked Then CurRow.Add(Pnt.Northing.ToString(NumFmt))
            If ColEas.Checked Then CurRow.Add(Pnt.Easting.ToString(NumFmt))
            If ColElv.Checked Then CurRow.Add(Pnt.Elevation.ToString(NumFmt))
            If ColDes.Checked Then CurRow.Add(Pnt.RawDescription)
            RowLst.Add(CurRow)
        Next
        Return RowLst
    End Function

    ''' <summary>
    ''' Draws the table: rows two text heights tall, each column as wide as its longest text
    ''' (a character taken as one text height) plus one text height.
    ''' </summary>
    Private Sub TableDraw(PntLst As List(Of SurveyPoint), CrnPnt As Point3d, TxtSiz As Double)
        Dim RowLst As List(Of List(Of String)) = TableRows(PntLst)
        ' A row is two text heights tall, which leaves half a height of margin above and below the
        ' text.
        Dim RowHgt As Double = TxtSiz * 2
        Dim ColWid As New List(Of Double)
        For ColIdx As Integer = 0 To RowLst(0).Count - 1
            ' With text height 0.2, a column whose longest entry is "NORTHING" (8 characters) is
            ' (8 + 1) x 0.2 = 1.8 wide.
            ColWid.Add((RowLst.Max(Function(r) r(ColIdx).Length) + 1) * TxtSiz)
        Next
        Dim TblWid As Double = ColWid.Sum
        ' The height counts one row more than RowLst for the title; three points give four rows
        ' plus the title, so five row heights.
        Dim TblHgt As Double = RowHgt * (RowLst.Count + 1)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' Every line and text goes into model space.
            Dim MdlSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' EntAdd appends each new entity and registers it with the transaction, so it is kept
            ' only when Commit runs.
            Dim EntAdd = Sub(NewEnt As Entity)
                             MdlSpc.AppendEntity(NewEnt)
                             Trans.AddNewlyCreatedDBObject(NewEnt, True)
                         End Sub
            Dim TxtAdd = Sub(TxtStr As String, TxtPos As Point3d)
                             EntAdd(New DBText With {.TextString = TxtStr, .Position = TxtPos, .Height = TxtSiz})
                         End Sub
            ' Horizontal lines: the top, under the title, and under each row.
            For RowIdx As Integer = 0 To RowLst.Count + 1
                ' The index runs from 0 to Count + 1, giving Count + 2 lines; with three points
                ' that is six lines, and all Z values are 0 whatever the picked point's Z.
                Dim LinY As Double = CrnPnt.Y - RowIdx * RowHgt
                EntAdd(New Line(New Point3d(CrnPnt.X, LinY, 0), New Point3d(CrnPnt.X + TblWid, LinY, 0)))
            Next
            ' Vertical lines: the sides over the whole table, the column lines below the title.
            EntAdd(New Line(New Point3d(CrnPnt.X, CrnPnt.Y, 0), New Point3d(CrnPnt.X, CrnPnt.Y - TblHgt, 0)))
            ' ColX moves right by each width in turn, so each column's right line sits at its
            ' running total.
            Dim ColX As Double = CrnPnt.X
            For ColIdx As Integer = 0 To ColWid.Count - 1
                ColX += ColWid(ColIdx)
                ' Column lines start one row down so the title row stays a single cell, except the
                ' last one, which is the table's right side and runs from the top.
                EntAdd(New Line(New Point3d(ColX, CrnPnt.Y - IIf(ColIdx = ColWid.Count - 1, 0, RowHgt), 0), New Point3d(ColX, CrnPnt.Y - TblHgt, 0)))
            Next
            ' The title sits half a text height in from the left line and up from the title row's
            ' bottom line.
            TxtAdd("POINT TABLE", New Point3d(CrnPnt.X + TxtSiz / 2, CrnPnt.Y - RowHgt + TxtSiz / 2, 0))
            For RowIdx As Integer = 0 To RowLst.Count - 1
                ColX = CrnPnt.X
                For ColIdx As Integer = 0 To ColWid.Count - 1
                    ' Row index RowIdx sits in table band RowIdx + 1, counting the title as band
                    ' 0, so the heading row fills the band just under the title.
                    TxtAdd(RowLst(RowIdx)(ColIdx), New Point3d(ColX + TxtSiz / 2, CrnPnt.Y - (RowIdx + 2) * RowHgt + TxtSiz / 2, 0))
                    ColX += ColWid(ColIdx)
                Next
            Next
            ' Nothing is kept in the drawing unless the transaction reaches this commit.
            Trans.Commit()
        End Using
        EchoString(ActEdt, "DS> Point Table of (" & PntLst.Count & ") Points Drawn.", True)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
        RegPutValue("MapWorks", ObjKey, "TxtHgt", TxtHgt.Text)
        RegPutValue("MapWorks", ObjKey, "NumDec", NumDec.Text)
        RegPutValue("MapWorks", ObjKey, "ColNor", ColNor.Checked)
        RegPutValue("MapWorks", ObjKey, "ColEas", ColEas.Checked)
        RegPutValue("MapWorks", ObjKey, "ColElv", ColElv.Checked)
        RegPutValue("MapWorks", ObjKey, "ColDes", ColDes.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        PntFileExport.GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
        ' The decimal places offered run from 0 to 4, but a typed value still reaches the format
        ' string.
        NumDec.Items.AddRange({"0", "1", "2", "3", "4"})
        ' Without a saved value, the places default to the editor's Decimals setting.
        NumDec.Text = RegGetValue("MapWorks", ObjKey, "NumDec", CStr(Decimals(ActEdt)))
        ' Without a saved height, the drawing's current text size is used.
        TxtHgt.Text = RegGetValue("MapWorks", ObjKey, "TxtHgt", CStr(ActDbs.Textsize))
        ColNor.Checked = RegGetValue("MapWorks", ObjKey, "ColNor", True)
        ColEas.Checked = RegGetValue("MapWorks", ObjKey, "ColEas", True)
        ColElv.Checked = RegGetValue("MapWorks", ObjKey, "ColElv", True)
        ColDes.Checked = RegGetValue("MapWorks", ObjKey, "ColDes", True)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
