' Edits a color table in which each grid row pairs a numeric level (column 0) with red, green and
' blue channels (columns 1–3) and shows a swatch in column 4. Rows come from typing, from
' interpolating evenly between two picked colors, or from a "ColorMap 1 1" text file; the same
' format is written back on save. GenerateSample repaints a row's swatch after every change, and
' LstFil remembers the last file loaded or saved so the save dialog can offer it again. The table
' can also be sorted by level or sent to Excel, Word, a browser or a legend table.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class FigLabelOpt

    'Variables
    Private LstFil As String = ""

    'Keys
    Private ObjKey As String = "FigLabInf"

    'Classes
    Private Class RangeCompare
        Implements IComparer
        ''' <summary>
        ''' Orders grid rows by the numeric value in their first cell, ascending; a cell that cannot
        ''' convert to Double throws.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Dim Elm1 As DataGridViewRow = x
            Dim Elm2 As DataGridViewRow = y

            Dim V1 As Double = CDbl(Elm1.Cells(0).Value)
            Dim V2 As Double = CDbl(Elm2.Cells(0).Value)

            If V1 > V2 Then
                Return 1
            ElseIf V1 < V2 Then
                Return -1
            Else
                Return 0
            End If

        End Function
    End Class

    'Main Form
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

    Private Sub ColSel_Click(sender As Object, e As EventArgs) Handles ColSel.Click

        ' Only acts when a cell is selected; the dialog opens on the row's current color and, on
        ' OK, writes the chosen channels back and repaints that row's swatch.
        If WrkGrd.RowCount > 0 AndAlso WrkGrd.CurrentCell IsNot Nothing Then

            Dim R As String = WrkGrd(1, WrkGrd.CurrentCell.RowIndex).Value
            Dim G As String = WrkGrd(2, WrkGrd.CurrentCell.RowIndex).Value
            Dim B As String = WrkGrd(3, WrkGrd.CurrentCell.RowIndex).Value

            Dim CurClr As Color = Color.FromArgb(255, R, G, B)

            Using CurDlg As New ColorDialog With {
                .AllowFullOpen = True, .AnyColor = True, .Color = CurClr, .FullOpen = True}

                If CurDlg.ShowDialog = Windows.Forms.DialogResult.OK Then

                    With CurDlg.Color

                        WrkGrd(1, WrkGrd.CurrentCell.RowIndex).Value = .R
                        WrkGrd(2, WrkGrd.CurrentCell.RowIndex).Value = .G
                        WrkGrd(3, WrkGrd.CurrentCell.RowIndex).Value = .B

                    End With

                    GenerateSample(WrkGrd.CurrentCell.RowIndex)

                End If

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Segment options only apply while segment drawing is checked.
    ''' </summary>
    Private Sub DrwSeg_CheckedChanged(sender As Object, e As EventArgs) Handles DrwSeg.CheckedChanged

        SegArr.Enabled = DrwSeg.Checked
        SegGrd.Enabled = DrwSeg.Checked
        SegDis.Enabled = DrwSeg.Checked

    End Sub

    Private Sub DrwVtx_CheckedChanged(sender As Object, e As EventArgs) Handles DrwVtx.CheckedChanged

        VtxTic.Enabled = DrwVtx.Checked
        VtxSta.Enabled = DrwVtx.Checked
        VtxElv.Enabled = DrwVtx.Checked

    End Sub

    Private Sub GenSmp_Click(sender As Object, e As EventArgs) Handles GenSmp.Click

        ' Stops at RowCount - 2 so the grid's final row is skipped, as in saving.
        For I As Integer = 0 To WrkGrd.RowCount - 2

            GenerateSample(I)

        Next

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Dark Mode
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        'MapWorks
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        'Disable Features
        LabFea.Enabled = False
        ' The label features option is forced off whenever the form opens.
        LabFea.Checked = False

        'Dont Select the First Cell
        WrkGrd.CurrentCell = Nothing

    End Sub

    Private Sub RngBld_Click(sender As Object, e As EventArgs) Handles RngBld.Click

        ' Blank bounds show a warning, while non-numeric input or a zero interval leaves the grid
        ' unchanged with no message.
        If MinVal.Text.Length > 0 AndAlso MaxVal.Text.Length > 0 Then

            If IsNumeric(MinVal.Text) AndAlso IsNumeric(MaxVal.Text) AndAlso IsNumeric(IntVal.Text) _
                AndAlso CDbl(IntVal.Text) <> 0 Then

                ' The grid is cleared before the loop, so an interval whose sign cannot step from
                ' min to max leaves it empty.
                WrkGrd.Rows.Clear()

                Dim MinLvl As Double = MinVal.Text
                Dim MaxLvl As Double = MaxVal.Text
                Dim IntLvl As Double = IntVal.Text

                Dim MinClr As Color = RngMin.BackColor
                Dim MaxClr As Color = RngMax.BackColor

                Dim AdjRed As Integer = MaxClr.R - MinClr.R
                Dim AdjGrn As Integer = MaxClr.G - MinClr.G
                Dim AdjBlu As Integer = MaxClr.B - MinClr.B
                ' For example, min 0, max 10 and interval 5 give rows at 0, 5 and 10.
                Dim RowCnt As Integer = ((MaxLvl - MinLvl) / IntLvl) + 1

                For V As Double = MinLvl To MaxLvl Step IntLvl

                    'Variables
                    Dim RowNdx As Integer = WrkGrd.Rows.Add
                    ' RowAdj is the row's fraction of the way from min to max; with red 0 at min
                    ' and 200 at max, the 0, 5, 10 rows get red 0, 100 and 200. Equal bounds give
                    ' 0 rather than dividing by zero, so the single row takes the min color.
                    Dim RowAdj As Double = If(MaxLvl = MinLvl, 0, (V - MinLvl) / (MaxLvl - MinLvl))

                    'Row
                    WrkGrd(0, RowNdx).Value = V.ToString("f2")
                    WrkGrd(1, RowNdx).Value = CInt(MinClr.R + (AdjRed * RowAdj))
                    WrkGrd(2, RowNdx).Value = CInt(MinClr.G + (AdjGrn * RowAdj))
                    WrkGrd(3, RowNdx).Value = CInt(MinClr.B + (AdjBlu * RowAdj))

                    'Sample
                    GenerateSample(RowNdx)

                Next

            End If

        Else

            MsgBox("Min/Max Values Cannot Be Blank", MsgBoxStyle.Exclamation, Text)

        End If

    End Sub

    ''' <summary>
    ''' Shared by both endpoint buttons; each button's BackColor holds its endpoint color, which
    ''' RngBld reads when building.
    ''' </summary>
    Private Sub RngPik_Click(sender As Object, e As EventArgs) Handles RngMin.Click, RngMax.Click

        Using CurDlg As New ColorDialog With {.AllowFullOpen = True, .AnyColor = True, .FullOpen = True,
            .Color = sender.BackColor}

            If CurDlg.ShowDialog = Windows.Forms.DialogResult.OK Then

                sender.BackColor = CurDlg.Color

            End If

        End Using

    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click

        SupExtDataGrid.SendToExcel(WrkGrd, False)

    End Sub

    Private Sub TbrLod_Click(sender As Object, e As EventArgs) Handles TbrLod.Click

        Using CurFil As New OpenFileDialog With {.Filter = "Color Tables (*.clr)|*.clr", .Title = "Select Text File"}

            If CurFil.ShowDialog = DialogResult.OK Then LoadColorTable(CurFil.FileName)

        End Using

    End Sub

    'Help
    Private Sub TbrHlp_Click(sender As Object, e As EventArgs) Handles TbrHlp.Click

        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)

    End Sub

    'New
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click

        WrkGrd.Rows.Clear()

    End Sub

    'Print
    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click

        SupExtDataGrid.SendToBrowser(WrkGrd)

    End Sub

    'Save
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click

        Using CurFil As New SaveFileDialog With {.Filter = "Color Tables (*.clr)|*.clr", .Title = "Select Text File"}

            If LstFil.Length > 0 Then CurFil.FileName = LstFil

            If CurFil.ShowDialog = DialogResult.OK Then

                'Variables
                LstFil = CurFil.FileName

                ' Overwrites the file, writing the header line RngBld's loader checks for, then
                ' one "level R G B" line per row.
                Using CurStr As New StreamWriter(LstFil, False, Encoding.Default)

                    'Header
                    CurStr.WriteLine("ColorMap 1 1")

                    'Range Values
                    For I As Integer = 0 To WrkGrd.RowCount - 2

                        Dim R As Double = WrkGrd(0, I).Value
                        Dim G As String = WrkGrd(1, I).Value
                        Dim B As String = WrkGrd(2, I).Value
                        Dim A As String = WrkGrd(3, I).Value

                        Dim NewClr As Integer = RGB(G, B, A)

                        CurStr.WriteLine(String.Format("{0} {1} {2} {3}", R, G, B, A))

                    Next

                    'Close
                    CurStr.Close()

                End Using

            End If

        End Using

    End Sub

    'Sort
    Private Sub TbrSrt_Click(sender As Object, e As EventArgs) Handles TbrSrt.Click

        ' Sorting needs every row to have a numeric level, or the comparer fails.
        Me.WrkGrd.Sort(New RangeCompare)

    End Sub

    'Table
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click

        'Variables
        Dim NewTbl As DataGridView = SupExtDataGrid.Clone(WrkGrd)
        ' The copy keeps only the non-channel columns for the legend; the clone is disposed once
        ' SendToTable returns.
        NewTbl.Columns.Remove("ColRed")
        NewTbl.Columns.Remove("ColBlu")
        NewTbl.Columns.Remove("ColGrn")
        NewTbl.Tag = "Color Legend"

        'Table
        SupExtDataGrid.SendToTable(NewTbl)
        NewTbl.Dispose()

    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click

        SupExtDataGrid.SendToWord(WrkGrd, False)

    End Sub

    Private Sub WrkGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) _
        Handles WrkGrd.CurrentCellDirtyStateChanged

        ' Commits each edit at once so the typed value is in the cell before CellEndEdit repaints
        ' the swatch.
        If WrkGrd.IsCurrentCellDirty Then WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

    End Sub

    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) _
        Handles WrkGrd.CellEndEdit

        'Variables
        Dim RowNdx As Integer = e.RowIndex

        'Sample
        GenerateSample(RowNdx)

    End Sub

    ''' <summary>
    ''' Reads the three channel cells as text and skips painting if any fails IsChannel, so a bad
    ''' entry leaves the old swatch in place.
    ''' </summary>
    Private Sub GenerateSample(GrdRow As Integer)

        Dim R As String = WrkGrd(1, GrdRow).Value
        Dim G As String = WrkGrd(2, GrdRow).Value
        Dim B As String = WrkGrd(3, GrdRow).Value

        If Not (IsChannel(R) AndAlso IsChannel(G) AndAlso IsChannel(B)) Then Return
        Dim CurClr As Color = Color.FromArgb(255, R, G, B)

        WrkGrd(4, GrdRow).Style.BackColor = CurClr

    End Sub

    ''' <summary>
    ''' An empty cell (Nothing) passes. Otherwise the text must parse as a number that rounds into
    ''' 0–255, so "255.4" passes and "255.6" fails. Math.Round sends halves to the even value, so
    ''' "255.5" rounds to 256 and fails.
    ''' </summary>
    Private Function IsChannel(V As String) As Boolean

        Dim D As Double
        Return V Is Nothing OrElse (Double.TryParse(V, D) AndAlso Math.Round(D) >= 0 AndAlso Math.Round(D) <= 255)

    End Function

    Private Sub LoadColorTable(FilNam As String)

        If File.Exists(FilNam) Then

            'Read Text File
            Using StrRd As New System.IO.StreamReader(FilNam, System.Text.Encoding.Default)

                ' A file whose first line is not exactly this header leaves the grid untouched,
                ' yet still becomes LstFil below.
                If StrRd.ReadLine = "ColorMap 1 1" Then

                    'Disable Function
                    WrkGrd.SuspendLayout()
                    WrkGrd.Rows.Clear()

                    'Read Text
                    Do While StrRd.Peek >= 0

                        'Read Line
                        Dim Line As String = StrRd.ReadLine

                        'Split
                        Dim LineEle As New List(Of String)(Line.Split(" "c))
                        ' Lines with fewer than four space-separated parts are skipped. Parts
                        ' after the fourth are ignored, and the first part must convert to Double.
                        If LineEle.Count < 4 Then Continue Do

                        'Add Label
                        WrkGrd.Rows.Add(CDbl(LineEle(0)), LineEle(1), LineEle(2), LineEle(3))

                        'Set Sample
                        GenerateSample(WrkGrd.RowCount - 2)

                    Loop

                    'Enable Function
                    WrkGrd.ResumeLayout()

                End If

                'Update Last File
                LstFil = FilNam

                'Cleanup
                StrRd.Close()

            End Using

        End If

    End Sub

End Class
