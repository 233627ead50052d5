' Converts surface files between grid, triangulation and CSV point formats, either one file at a
' time or as a batch listed in a grid control. Radio-button handlers set the source and target
' format codes. The file dialogs use those codes to pick their filters, and Accept_Click uses them
' to choose a branch that loads a GridSurface or TinSurface, converts it if needed, and saves it.
' In batch mode each file's type is found from its extension with SurImpType, and the output type
' from the chosen format entry with SurExpType. The output folder is kept in the registry between
' form loads and closes.
Imports System.Windows.Forms
Imports System.IO
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports torneTix.GlobalModule
Imports torneTix.SupExtEditor
Imports torneTix.SupExtRegistry
Imports torneTix.SupGenExtents
Imports torneTix.TinSupport
Imports torneTix.GridSupport
Imports torneTix.SupExtStrings
Imports torneTix.SupExtEntities
Imports torneTix.SupExtControls
Imports torneTix.SupGenSystem
Imports torneTix.SupGenFiles
Imports torneTix.SupExtDateTime
Imports torneTix.SupExtPoint3d
Imports torneTix.SupGenForms
Public Class SurConvert
	''' <summary>
	''' Set from the selected save filter (TarSel_Click) or from the batch format entry, then passed
	''' to GridSurface.SaveFile.
	''' </summary>
	Private GrdOpt As Integer	'Grid Convert Output Option
	Private TinOpt As Integer	'Triangulation Convert Output Option
	''' <summary>
	''' Format codes "GRD", "TIN" or "CSV", changed by the radio handlers; they choose the dialog
	''' filters and the Accept_Click branch.
	''' </summary>
	Private SrcFmt As String = "GRD" 'Source File Format
	Private TarFmt As String = "GRD" 'Target File Format
	Private GrdHed As GridSupport.GridHeader 'Grid Header
	Private GrdDat(,) As Double 'Grid Data
	Private TinHed As TinSupport.OldHeader 'Triangulation Header
	Private TinLnk() As TinSupport.TinTriangle 'Face Info (Indexed)
	Private TinEdg() As TinSupport.TinEdge 'Edge Info
	Private TinPts() As Point3d 'Vertices
	''' <summary>
	''' Used both as the registry value group for the output folder and as the help topic key.
	''' </summary>
	Private ObjKey As String = "SurFilCvt"
	Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
		' The cell size is read for every conversion but only used where a triangulation is turned
		' into a new grid, passed with the triangulation extents to the GridSurface constructor.
		Dim GrdSize As Double = ToDouble(TarSiz.Text)
		Select Case TabCon.SelectedTab.Name
			' Single-file mode checks both paths, runs one load, convert and save sequence, and
			' then closes the form; a missing path only shows a message and leaves the form open.
			Case "CnvSng"
				'Make sure we have both file specified
				If IsValid(SrcFil.Text) Then
					If IsValid(TarFil.Text) Then
						'Process based on Source Format type
						Select Case SrcFmt
							Case "GRD"
H00:							StaLbl.Text = "Reading the specified grid file into memory."
								' DoEvents lets the status label repaint before the long load or
								' save step blocks the UI thread.
								Call DoEvents() 'Allow Form to Refresh
								Dim ExpGrd As New GridSurface
								ExpGrd.LoadFile(SrcFil.Text)
								'Process based on Target Format type
								Select Case TarFmt
									Case "GRD"
H01:									StaLbl.Text = "Writing the data to the export file."
										Call DoEvents() 'Allow Form to Refresh
										Call ExpGrd.SaveFile(TarFil.Text, GrdOpt)
									Case "TIN"
H02:									StaLbl.Text = "Converting the grid to a triangulation."
										Call DoEvents() 'Allow Form to Refresh
										Dim ExpTin As New TinSurface
										' A grid target needs no conversion, but a TIN target is
										' built from the loaded grid before it is saved.
										Call ExpTin.ConvertGrid(ExpGrd)
										StaLbl.Text = "Writing the data to the export file."
										Call DoEvents() 'Allow Form to Refresh
										Call ExpTin.SaveFile(TarFil.Text, TinOpt)
									Case "CSV"
H03:									StaLbl.Text = "Extracting grid points to export file."
										Call DoEvents() 'Allow Form to Refresh
										' The extracted point list is written as CSV and then
										' cleared.
										Dim ExpPts As List(Of Point3d) = ExpGrd.GetPoints()
										Call Save(ExpPts, TarFil.Text)
										ExpPts.Clear()
								End Select
H04:							ExpGrd = Nothing
								Me.Close()
							Case "TIN"
H05:							StaLbl.Text = "Reading the specified triangulation file into memory."
								Call DoEvents() 'Allow Form to Refresh
								Dim ExpTin As New TinSurface
								ExpTin.LoadFile(SrcFil.Text)
								'Process based on Target Format type
								Select Case TarFmt
									Case "GRD"
H06:									StaLbl.Text = "Converting the triangulation to grid."
										Call DoEvents() 'Allow Form to Refresh
										' The new grid covers the triangulation extents at the
										' requested cell size, and ApplyTriangulation then fills
										' it from the faces.
										Dim ExpGrd As New GridSurface(DateTimeKey(Nothing), ExpTin.Extents, GrdSize)
										Call ExpGrd.ApplyTriangulation(ExpTin)
H07:									StaLbl.Text = "Writing the data to the export file."
										Call DoEvents() 'Allow Form to Refresh
										Call ExpGrd.SaveFile(TarFil.Text, GrdOpt)
									Case "TIN"
H08:									StaLbl.Text = "Writing the data to the export file."
										Call DoEvents() 'Allow Form to Refresh
										Call ExpTin.SaveFile(TarFil.Text, TinOpt)
									Case "CSV"
										Call Save(ExpTin.Points, TarFil.Text)
								End Select
								ExpTin = Nothing
								Me.Close()
						End Select
					Else
H09:					Call MsgBox("Target File Not Specified", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
					End If
				Else
H10:				Call MsgBox("Source File Not Specified", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
				End If
			' Batch mode needs an output format and at least one listed file; each row is
			' converted in turn, and then the form closes.
			Case "CnvMul"
				'Make sure we have both file specified
				If ExpFmt.Text.Length > 0 Then
					If MulGrd.RowCount > 0 Then
						'Determine the type of export
						Dim TarExt As String = ExpFmt.Text.Substring(ExpFmt.Text.Length - 5, 4).ToLower
						Dim ExpTyp As String = SurExpType(TarExt)
						' The grid save option comes from the format entry only when the target is
						' a .grd file; other grid targets keep the current GrdOpt.
						If TarExt = ".grd" Then GrdOpt = GrdOutputOption(ExpFmt.Text)
						'Loop through file entries
						For CurRow As Integer = 0 To MulGrd.Rows.Count - 1
							'Scroll to and select the current row
							MulGrd.FirstDisplayedScrollingRowIndex = CurRow
							' Scrolling to and selecting the row shows the user which file is
							' being converted.
							MulGrd.Rows(CurRow).Selected = True
							'Extract information from the current row
							Dim SrcNam As String = MulGrd.Item(1, CurRow).Value & MulGrd.Item(0, CurRow).Value
							' The output keeps the source name with only the extension swapped and
							' goes to the chosen output folder, or beside the source file when none
							' is set, e.g. C:\Data\site.grd becomes C:\Data\site.csv.
							Dim ExpFil As String = Path.ChangeExtension(SrcNam, TarExt.TrimStart("*"c))
							If OutFol.Text.Length > 0 Then ExpFil = Path.Combine(OutFol.Text, Path.GetFileName(ExpFil))
							' A three-letter result such as "GRD" is passed to SurImpType, which
							' then treats it as an extension and not as a path.
							Dim CurExt As String = Path.GetExtension(SrcNam).Replace(".", "").ToUpper
							'Process based on import file info
							Select Case SurImpType(CurExt)
								Case "GRD"
H11:								Dim ImpGrd As New GridSurface
									ImpGrd.LoadFile(SrcNam)
									Select Case ExpTyp
										Case "GRD"
H12:										ImpGrd.SaveFile(ExpFil, GrdOpt)
										Case "TIN"
H13:										Dim ExpTin As New TinSurface
											ExpTin.ConvertGrid(ImpGrd)
											ExpTin.SaveFile(ExpFil, TinOpt)
										Case "PNT"
											Dim ExpPts As List(Of Point3d) = ImpGrd.GetPoints()
											Call Save(ExpPts, ExpFil)
											ExpPts.Clear()
									End Select
									ImpGrd = Nothing
								Case "TIN"
H14:								Dim ImpTin As New TinSurface
									ImpTin.LoadFile(SrcNam)
									Select Case ExpTyp
										Case "GRD"
H15:										Dim ExpGrd As New GridSurface(DateTimeKey(Nothing), ImpTin.Extents, GrdSize)
											ExpGrd.ApplyTriangulation(ImpTin)
											ExpGrd.SaveFile(ExpFil, GrdOpt)
										Case "TIN"
H16:										ImpTin.SaveFile(ExpFil, TinOpt)
										Case "PNT"
											Call Save(ImpTin.Points, ExpFil)
									End Select
									ImpTin = Nothing
							End Select
							' Progress uses the zero-based row index, so with 4 files it reads 0,
							' 25, 50 and 75 and is then cleared after the loop rather than
							' reaching 100.
							Call SetStatus(ActEdt, Format(CurRow / MulGrd.Rows.Count * 100, "") & "%")
							Call DoEvents() 'Allow Form to Refresh
						Next
						Call SetStatus(ActEdt, "")
						Call DoEvents() 'Allow Form to Refresh
H17:					Me.Close()
					Else
H18:					Call MsgBox("No Files Selected", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
					End If
				Else
H19:				Call MsgBox("No Output Format Specified", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
				End If
		End Select
	End Sub
	Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
		'Close the form with NO action
		Me.Close()
	End Sub

	Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		' Saves the output folder so that MainForm_Load can restore it the next time the form
		' opens.
		Call RegPutValue("MapWorks", ObjKey, "OutFol", OutFol.Text)
	End Sub
	Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
		' Applies the dark theme when the editor uses one, and adds the product prefix to the
		' title except under a debugger.
		If DarkTheme(ActEdt) = True Then Call SetDark(Me)
		If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
		OutFol.Text = RegGetValue("MapWorks", ObjKey, "OutFol", "")
		Call MulFillOpts()
	End Sub
	Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
		Call ShowHelp(ActEdt, ObjKey)
	End Sub
	Private Sub SrcGrd_Click(sender As Object, e As EventArgs) Handles SrcGrd.Click
		SrcFmt = "GRD"
	End Sub
	Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
		Dim FilDlg As New Windows.Forms.OpenFileDialog
		Select Case SrcFmt
			Case "GRD"
				FilDlg.Filter = ExtFilters(GrdImportFilters())
			Case "TIN"
				FilDlg.Filter = ExtFilters(TinImportFilters())
		End Select
		FilDlg.Title = "Open Source File"
		If FilDlg.ShowDialog() = DialogResult.OK Then
			SrcFil.Text = FilDlg.FileName
		End If
	End Sub
	Private Sub SrcTin_Click(sender As Object, e As EventArgs) Handles SrcTin.Click
		SrcFmt = "TIN"
	End Sub
	Private Sub TarGrd_Click(sender As Object, e As EventArgs) Handles TarGrd.Click
		TarFmt = "GRD"
	End Sub
	Private Sub TarCsv_CheckedChanged(sender As Object, e As EventArgs) Handles TarCsv.CheckedChanged
		TarFmt = "CSV"
	End Sub
	Private Sub SourceTypeChanged(sender As Object, e As EventArgs) Handles SrcTin.CheckedChanged, SrcGrd.CheckedChanged
		' Changing the source type resets the target to the same type, so any earlier CSV target
		' choice is replaced by GRD or TIN.
		TarGrd.Checked = SrcGrd.Checked
		TarTin.Checked = SrcTin.Checked
		TarFmt = IIf(TarGrd.Checked, "GRD", "TIN")
	End Sub
	Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click
		Dim SavDlg As New Windows.Forms.SaveFileDialog
		Select Case TarFmt
			Case "GRD"
				SavDlg.Filter = ExtFilters(GrdExportFilters())
			Case "TIN"
				SavDlg.Filter = ExtFilters(TinExportFilters())
			Case "CSV"
				SavDlg.Filter = "Comma Separated Values File (*.csv)|*.csv"
		End Select
		SavDlg.Title = "Specify Target File"
		' Picking an existing file does not prompt for overwrite.
		SavDlg.OverwritePrompt = False
		If SavDlg.ShowDialog() = DialogResult.OK Then
			TarFil.Text = SavDlg.FileName
			' The grid output option is taken from the chosen filter only for .grd targets, so
			' other grid extensions keep the previous option.
			If TarFmt = "GRD" Then
				If Path.GetExtension(TarFil.Text).ToUpper = ".GRD" Then
					GrdOpt = GrdOutputOption(FilterString(SavDlg))
				End If
			End If
		End If
	End Sub
	Private Sub TarTin_Click(sender As Object, e As EventArgs) Handles TarTin.Click
		TarFmt = "TIN"
	End Sub
	Private Sub MulFillOpts()
		' The CSV entry is also the default, and its "(*.csv)" ending matches the extension
		' extraction in Accept_Click.
		Dim CsvStr As String = "Comma Separated Values X,Y,Z (*.csv)"
		ExpFmt.Items.AddRange(GrdExportFilters.ToArray)
		ExpFmt.Items.AddRange(TinExportFilters.ToArray)
		ExpFmt.Items.Add(CsvStr)
		' Sorting puts the grid, TIN and CSV entries in one alphabetical list.
		ExpFmt.Sorted = True
		ExpFmt.Text = CsvStr
	End Sub
	Private Sub MulAdd_Click(sender As Object, e As EventArgs) Handles MulAdd.Click
		Dim FilDlg As New OpenFileDialog
		FilDlg.Title = "Select Data Files"
		FilDlg.Filter = ExtFilters(GrdImportFilters.Concat(TinImportFilters).ToList)
		FilDlg.Multiselect = True
		If FilDlg.ShowDialog = DialogResult.OK Then
			For Each GrdFil As String In FilDlg.FileNames
				' The folder is stored with a trailing backslash so Accept_Click can join it to
				' the name by plain concatenation.
				Dim Pth As String = Path.GetDirectoryName(GrdFil) & "\"
				Dim Nam As String = Path.GetFileName(GrdFil)
				MulGrd.Rows.Add(Nam, Pth)
			Next
		End If
	End Sub

	Private Sub MulClr_Click(sender As Object, e As EventArgs) Handles MulClr.Click
		MulGrd.Rows.Clear()
	End Sub

	Private Sub MulSel_Click(sender As Object, e As EventArgs) Handles MulSel.Click
		Dim DirDlg As New FolderBrowserDialog
		DirDlg.Description = "Select Folder"
		DirDlg.ShowNewFolderButton = False
		' Opens at the current output folder when one is set.
		If OutFol.Text.Length > 0 Then DirDlg.SelectedPath = OutFol.Text
		If DirDlg.ShowDialog() = DialogResult.OK Then OutFol.Text = DirDlg.SelectedPath
	End Sub
	''' <summary>
	''' Maps an extension or path to "PNT" for CSV, otherwise to "GRD" or "TIN" by finding "*.EXT"
	''' in the export filter strings, and returns an empty string when nothing matches. A
	''' three-character input is taken as a bare extension; any other input goes through
	''' Path.GetExtension, so ".csv" becomes "CSV".
	''' </summary>
	Private Function SurExpType(ByVal ChkStr As String) As String
		SurExpType = ""
		'If the string is 3 character, then assume the extension was passed
		If ChkStr.Length = 3 Then
			ChkStr = ChkStr.ToUpper
		Else
			'Assume a complete file path was passed and get the extension
			ChkStr = Path.GetExtension(ChkStr).Replace(".", "").ToUpper
		End If
		Select Case ChkStr
			Case "CSV"
				SurExpType = "PNT"
			Case Else
				For Each GrdExt In GridSupport.GrdExportFilters()
					' InStrRev returns the match position, and any nonzero position counts as a
					' match; grid filters are searched first, so an extension in both lists is
					' classed as GRD.
					If InStrRev(GrdExt.ToUpper, "*." & ChkStr) Then
						SurExpType = "GRD"
						Exit For
					End If
				Next
				If SurExpType = "" Then
					For Each TinExt In TinSupport.TinExportFilters()
						If InStrRev(TinExt.ToUpper, "*." & ChkStr) Then
							SurExpType = "TIN"
							Exit For
						End If
					Next
				End If
		End Select
	End Function
	''' <summary>
	''' Works like SurExpType but checks the import filter lists, so it classifies source files for
	''' batch conversion.
	''' </summary>
	Private Function SurImpType(ByVal ChkStr As String) As String
		SurImpType = ""
		'If the string is 3 character, then assume the extension was passed
		If ChkStr.Length = 3 Then
			ChkStr = ChkStr.ToUpper
		Else
			'Assume a complete file path was passed and get the extension
			ChkStr = Path.GetExtension(ChkStr).Replace(".", "").ToUpper
		End If
		Select Case ChkStr
			Case "CSV"
				SurImpType = "PNT"
			Case Else
				For Each GrdExt In GridSupport.GrdImportFilters()
					If InStrRev(GrdExt.ToUpper, "*." & ChkStr) Then
						SurImpType = "GRD"
						Exit For
					End If
				Next
				If SurImpType = "" Then
					For Each TinExt In TinSupport.TinImportFilters()
						If InStrRev(TinExt.ToUpper, "*." & ChkStr) Then
							SurImpType = "TIN"
							Exit For
						End If
					Next
				End If
		End Select
	End Function
End Class
