' Reads northing and easting values from a range of rows in the running Excel instance's active
' sheet, transforms each point from a source to a target coordinate system, and writes the results
' back into other columns of the same rows. Column letters and the row range can be typed in, or
' taken from the current Excel selection through ExcelCurrent, which fills CurRow and CurCol for
' the selector buttons to read. When Accept runs, it turns the column letters into column numbers
' and stores them in each combo box's Tag before the row loop reads them. Column choices and the
' last source and target systems are saved to the registry on close and restored on load. Shown
' then refreshes the system descriptions.
#Region "References"
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
#End Region

Public Class PrjExcelParse
#Region "Declarations"
    ''' <summary>
    ''' Filled by ExcelCurrent and read by a selector button straight after. If Excel cannot be
    ''' reached, they keep their previous values.
    ''' </summary>
    Private CurRow As Integer
    Private CurCol As Integer
    ''' <summary>
    ''' Registry section and help key for this form's column settings. System choices are stored
    ''' under the separate "PrjGenSet" section instead.
    ''' </summary>
    Private ObjKey As String = "PrjExlPrc"
#End Region
#Region "Buttons"
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        '   'Perform The Transformation Job
        If SupExtStrings.IsValid(RowBeg.Text) AndAlso SupExtStrings.IsValid(RowEnd.Text) Then
            Dim oExl As Object
            Dim PrgOn As Boolean = False

            Try
                Dim tmpLst As New List(Of Object)
                ' Attaches to an Excel instance that is already running. If none is running, this
                ' throws, the catch shows the warning, and no cells are touched.
                oExl = GetObject(, "Excel.Application")
                'Need to convert from Alphabetic to Numeric System
                'Source Position Group Columns
                SrcNor.Tag = Asc(SrcNor.Text.ToUpper()) - 64
                SrcEas.Tag = Asc(SrcEas.Text.ToUpper()) - 64

                'Target Position Group Columns
                TarNor.Tag = Asc(TarNor.Text.ToUpper()) - 64
                TarEas.Tag = Asc(TarEas.Text.ToUpper()) - 64
                Dim i1 As Integer
                Dim i2 As Integer

                i1 = CInt(RowBeg.Text)
                i2 = CInt(RowEnd.Text)
                ' Inclusive row count for the progress bar, so rows 5 to 14 give 10 steps.
                Dim tmpRng As Integer = i2 - i1 + 1
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", tmpRng)
                ' Set only once the progress bar exists, so Finally does not stop one that was
                ' never started.
                PrgOn = True
                Dim NorVal, EasVal As Double
                Dim InpPnt, OutPnt As Point3d
#Region "Cell Processing"
                For cRow As Integer = i1 To i2
                    'POINT CONVERSION
                    NorVal = ValueCheck(CStr(oExl.Cells(cRow, SrcNor.Tag).Value))
                    EasVal = ValueCheck(CStr(oExl.Cells(cRow, SrcEas.Tag).Value))
                    ' Point3d takes X then Y, so easting goes in as X and northing as Y. The
                    ' result is unpacked the same way: Y goes to the northing column and X to the
                    ' easting column.
                    InpPnt = New Point3d(EasVal, NorVal, 0)

                    'Convert The Point
                    OutPnt = Project.TransformPoint(SrcTxt.Text, TarTxt.Text, InpPnt)
                    'WriteToWorkSheet
                    oExl.Cells(cRow, TarNor.Tag).Value = OutPnt.Y
                    oExl.Cells(cRow, TarEas.Tag).Value = OutPnt.X

                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
#End Region
            Catch ex As System.Exception
                ' Any failure lands here with the same message, including Excel access, bad cell
                ' text or the transform.
                MsgBox("Excel Does Not Appear Ready", MsgBoxStyle.Exclamation, Me.Text)
            Finally
                If PrgOn Then SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                oExl = Nothing
            End Try
            ' The form closes after a run whether it succeeded or not.
            Me.Close()
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub ExcelCurrent()
        Try
            Dim oExl As Object = GetObject(, "Excel.Application")
            ' For a range selection, Row and Column give its top-left cell. A selection that is
            ' not a range makes these lookups throw.
            Dim tmpRng As Object = oExl.Selection
            CurRow = tmpRng.Row
            CurCol = tmpRng.Column
        Catch ex As System.Exception
            MsgBox("Excel Does Not Appear Ready", MsgBoxStyle.Exclamation, Me.Text)
        Finally

        End Try
    End Sub
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Systems are saved under the shared section, separate from the column letters kept under
        ' ObjKey.
        Call SupExtRegistry.RegPutValue("MapWorks", "PrjGenSet", "LstSrc", SrcTxt.Text)
        Call SupExtRegistry.RegPutValue("MapWorks", "PrjGenSet", "LstTar", TarTxt.Text)
        Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SrcNor", SrcNor.Text)
        Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SrcEas", SrcEas.Text)
        Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarNor", TarNor.Text)
        Call SupExtRegistry.RegPutValue("MapWorks", ObjKey, "TarEas", TarEas.Text)
    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
#Region "Dark Mode"
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
#End Region
        Dim LstSrc As String = SupExtRegistry.RegGetValue("MapWorks", "PrjGenSet", "LstSrc", "")
        Dim LstTar As String = SupExtRegistry.RegGetValue("MapWorks", "PrjGenSet", "LstTar", "")

        'Load Registry Defaults If Available
        SrcNor.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SrcNor", "")
        SrcEas.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SrcEas", "")
        TarNor.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarNor", "")
        TarEas.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "TarEas", "")

        ' Starting at 64 adds "@" before A to Z, so each list holds 27 entries.
        For ChrCod As Byte = 64 To 90 'Use Alphabetic.
            Dim Letter As String = Chr(ChrCod)
            SrcNor.Items.Add(Letter)
            SrcEas.Items.Add(Letter)
            TarNor.Items.Add(Letter)
            TarEas.Items.Add(Letter)
        Next
        ' Systems are restored only when both are present, so a half-saved pair is ignored.
        If SupExtStrings.IsValid(LstSrc) And SupExtStrings.IsValid(LstTar) Then
            SrcTxt.Text = LstSrc
            TarTxt.Text = LstTar
        End If
        ' When running from a ".bundle" path, the system boxes cannot be typed into. They can
        ' still be set through the SrcSel and TarSel buttons, which assign Text in code.
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then
            SrcTxt.ReadOnly = True
            TarTxt.ReadOnly = True
        End If
    End Sub
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' Validated does not fire for text set during load, so it is called directly to show
        ' descriptions of the restored systems.
        SrcTxt_Validated(Nothing, Nothing)
        TarTxt_Validated(Nothing, Nothing)
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
#End Region
#Region "Selectors"
    Private Sub RowBge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowBge.Click
        ExcelCurrent()
        RowBeg.Text = CurRow.ToString
    End Sub
    Private Sub RowEge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowEge.Click
        ExcelCurrent()
        RowEnd.Text = CurRow.ToString
    End Sub
    Private Sub SrcEge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SrcEge.Click
        ExcelCurrent()
        ' Turns the column number back into a letter, so column 3 gives "C". Columns past 26 give
        ' characters beyond Z.
        SrcEas.Text = Chr(64 + CurCol)
    End Sub
    Private Sub SrcNge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SrcNge.Click
        ExcelCurrent()
        SrcNor.Text = Chr(64 + CurCol)
    End Sub
    Private Sub SrcSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SrcSel.Click
        Dim Sys As String = Project.SelectSystem(SrcTxt.Text)
        ' An empty result from the selector leaves the current system unchanged.
        If Sys.Length > 0 Then
            SrcTxt.Text = Sys
        End If
    End Sub
    Private Sub SrcTxt_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles SrcTxt.Validated
        If SrcTxt.TextLength > 0 Then
            Dim Sys As Project.PrjDatRec = Project.SystemDetails(SrcTxt.Text)
            ' The description changes only for a valid system; otherwise the previous description
            ' stays.
            If Sys.ValRes Then
                SrcDes.Text = Project.DisplayDescription(Sys)
            End If
        End If
    End Sub
    Private Sub TarEge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarEge.Click
        ExcelCurrent()
        TarEas.Text = Chr(64 + CurCol)
    End Sub
    Private Sub TarNge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TarNge.Click
        ExcelCurrent()
        TarNor.Text = Chr(64 + CurCol)
    End Sub
    Private Sub TarSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TarSel.Click
        Dim Sys As String = Project.SelectSystem(TarTxt.Text)
        If Sys.Length > 0 Then
            TarTxt.Text = Sys
        End If
    End Sub
    Private Sub TarTxt_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TarTxt.Validated
        If TarTxt.TextLength > 0 Then
            Dim Sys As Project.PrjDatRec = Project.SystemDetails(TarTxt.Text)
            If Sys.ValRes Then
                TarDes.Text = Project.DisplayDescription(Sys)
            End If
        End If
    End Sub
#End Region
#Region "Functions"
    ''' <summary>
    ''' Worked example: " 1 234.5 S" is trimmed and its spaces removed to give "1234.5S". The S is
    ''' then replaced by a leading minus, giving -1234.5. Only one upper-case suffix is stripped.
    ''' </summary>
    Private Function ValueCheck(ByVal InpStr As String) As Double
        '    Added 8.2.0
        '    Removes All Spaces And A Trailing N S E W Abbreviation, With S And W Made Negative
        Dim tmpStr As String = InpStr
        tmpStr = tmpStr.Trim
        tmpStr = tmpStr.Replace(" ", "")
        If tmpStr.EndsWith("N") Then
            tmpStr = tmpStr.Substring(0, tmpStr.Length - 1)
        ElseIf tmpStr.EndsWith("S") Then
            tmpStr = "-" & tmpStr.Substring(0, tmpStr.Length - 1)
        ElseIf tmpStr.EndsWith("E") Then
            tmpStr = tmpStr.Substring(0, tmpStr.Length - 1)
        ElseIf tmpStr.EndsWith("W") Then
            'Converts West As A Negative... Not really practical but for completeness only.
            tmpStr = "-" & tmpStr.Substring(0, tmpStr.Length - 1)
        End If
        ' CDbl parses with the current culture and throws on empty or still non-numeric text,
        ' which the caller's catch handles.
        ValueCheck = CDbl(tmpStr)
    End Function
#End Region
End Class
