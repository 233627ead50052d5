' Fetches terrain elevations from a web service for a window picked in the drawing, then writes
' them as points, a mesh, a surface or an exported point file. In the grid method, the grid pick
' fills WrkPts with evenly spaced drawing points, and Accept sends their lat/lon positions to
' ElevAtPoints. In the tile method, the tile pick stores only a window in TilExt, and Accept
' reprojects it to LL84 and asks TilePoints for points at the chosen zoom. Accept_Click validates
' the input, collects the points, converts them back from lat/lon and writes the output inside one
' transaction. MrkExi tracks temporary grid markers so that later steps can redraw them away, and
' the dialog settings go to the registry on close and come back on load.
Imports System.ComponentModel
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Teigha.GraphicsInterface

Public Class SurWebElev

	''' <summary>
	''' Filled in the Shown handler and copied into a saved grid surface's PrjCod; it stays empty
	''' until the form has been shown.
	''' </summary>
	Private DwgCod As String = ""
	''' <summary>
	''' True only when the grid method is active with server index 1; Accept then demands an API
	''' key.
	''' </summary>
	Private KeyReq As Boolean
	''' <summary>
	''' Set after the grid pick draws temporary markers; each picker, Cancel and Accept call Redraw
	''' to clear them.
	''' </summary>
	Private MrkExi As Boolean
	''' <summary>
	''' Replaced by each completed tile pick; Accept rejects the tile method while this is not
	''' valid.
	''' </summary>
	Private TilExt As Extents3d
	''' <summary>
	''' Grid positions in drawing coordinates with Z set to 0, rebuilt by each completed grid pick.
	''' </summary>
	Private WrkPts As List(Of Point3d)
	''' <summary>
	''' Serves both as the registry subkey under MapWorks and as the help topic key.
	''' </summary>
	Private ObjKey As String

	Public Sub New()

		KeyReq = False
		MrkExi = False
		TilExt = New Extents3d
		WrkPts = New List(Of Point3d)
		ObjKey = "SurWebElv"

		' This call is required by the designer.
		InitializeComponent()

	End Sub

	Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click

		' Later checks overwrite earlier ones, so only the last failing message is shown; an empty
		' string means all checks passed.
		Dim BadVal = ""
		If KeyReq And Not GrdApi.Text.IsValid Then BadVal = "Selected Server Requires Api Key"
		If GrdMth.Checked AndAlso WrkPts.Count = 0 Then BadVal = "No Grid Points Designated"
		If TilMth.Checked AndAlso Not TilExt.IsValid Then BadVal = "No Tile Window Designated"

		If BadVal = "" Then

			Dim FinPts As List(Of Point3d) = New List(Of Point3d)
			' The combo index is cast straight to WebProvider, so the order of the list items must
			' match the order of the enum.
			Dim PntWeb = New ComWebElev(CType(GrdSrv.SelectedIndex, ComWebElev.WebProvider))

			If GrdApi.Text.IsValid Then PntWeb.ApiKey = GrdApi.Text
			' The index request is made only for tile plus mesh, because only that branch reads
			' PntWeb.MeshData to build the mesh faces.
			If TilMth.Checked AndAlso OutMes.Checked Then
				PntWeb.Index = True
			End If

			Using PntTrx = ActDbs.TransactionManager.StartTransaction

				Dim CurSpc = ModelSpace(ActDbs, OpenMode.ForWrite)

				If TilMth.Checked Then

					Dim StrTim = Now
					EchoString(ActEdt, "DS> Obtaining Web Elevations ... ", False)
					DoEvents()

					' The picked window is reprojected from the drawing system to LL84 before the
					' tile request, and FromLatLon brings the returned points back to drawing
					' coordinates.
					Dim NewExt = TransformExtents(DwgCodeGet, "LL84", TilExt)
					FinPts = PntWeb _
						.TilePoints(NewExt, TilZom.Text.ToInteger) _
						.FromLatLon(2)

					EchoString(ActEdt, "DS> Obtaining Web Elevations ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
					DoEvents()

				ElseIf GrdMth.Checked Then

					Dim StrTim = Now
					EchoString(ActEdt, "DS> Obtaining Web Elevations ... ", False)
					DoEvents()

					Dim GeoPts = WrkPts.ToLatLon(False)
					Dim GeoElv = PntWeb.ElevAtPoints(GeoPts)

					' Elevations are paired with points by index, so any count mismatch leaves
					' FinPts empty and nothing is written, although the transaction still commits.
					If GeoElv.Count = GeoPts.Count Then

						Dim NewPts As New List(Of Point3d)
						For Ndx = 0 To GeoPts.Count - 1
							NewPts.Add(New Point3d(GeoPts(Ndx).X, GeoPts(Ndx).Y, GeoElv(Ndx)))
						Next
						FinPts = NewPts.FromLatLon(2)

					End If

					EchoString(ActEdt, "DS> Obtaining Web Elevations ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
					DoEvents()

				End If

				If FinPts.Count > 0 Then

					' The ElseIf chain means only the first checked output in this order is
					' produced.
					If OutPts.Checked Then

						Dim StrTim = Now
						Dim PntLyr = LayerAdd(ActDbs, PntLay.Text, -1)
						EchoString(ActEdt, "DS> Creating Point Objects ... ", False)
						DoEvents()

						For Each ltPnt In FinPts
							Using prtPnt = New DBPoint(ltPnt)
								prtPnt.LayerId = PntLyr
								CurSpc.AppendEntity(prtPnt)
								PntTrx.AddNewlyCreatedDBObject(prtPnt, True)
							End Using
						Next

						EchoString(ActEdt, "DS> Creating Point Objects ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.000 Seconds"), True)
						DoEvents()

					ElseIf OutFil.Checked Then

						' The file export works outside the drawing transaction and writes
						' directly to the path in ExtFil.
						Using PntFil As New CloudFile
							PntFil.AddList(FinPts)
							PntFil.Export(ExtFil.Text)
						End Using

					ElseIf OutMes.Checked Then

						Dim StrTim = Now
						Dim MshLyr = LayerAdd(ActDbs, MesLay.Text, -1)
						EchoString(ActEdt, "DS> Creating Mesh ... ", False)
						DoEvents()

						Dim ltMsh = New SubDMesh
						ltMsh.SetDatabaseDefaults()
						ltMsh.LayerId = MshLyr

						' A grid mesh is built from the point layout alone, while a tile mesh uses
						' the face index list returned by the web request.
						If GrdMth.Checked Then
							ltMsh.ApplyOrtho(FinPts)
						ElseIf TilMth.Checked Then
							Dim MshDat = New Int32Collection(PntWeb.MeshData.ToArray)
							' With five or fewer index entries a message is shown, but the mesh
							' entity is still appended below.
							If MshDat.Count > 5 Then
								ltMsh.SetSubDMesh(FinPts.ToCollection, MshDat, 0)
							Else
								MsgBox("Error Building Mesh Index", MsgBoxStyle.Exclamation)
							End If
						End If

						CurSpc.AppendEntity(ltMsh)
						PntTrx.AddNewlyCreatedDBObject(ltMsh, True)

						EchoString(ActEdt, "DS> Creating Mesh ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.000 Seconds"), True)
						DoEvents()

					ElseIf OutSur.Checked Then

						' The grid method saves a grid surface whose cell size is GrdInt and whose
						' extents are those of the points; the tile method saves a TIN instead.
						If GrdMth.Checked Then
							Dim PntExt = FinPts.Extents

							Dim GrdSur = New GridSurface(SurNam.Text, PntExt, Convert.ToDouble(GrdInt.Value))
							GrdSur.Description = "Generated by AlreMex Web Elevations"
							For Each ltPnt In FinPts
								GrdSur.SetValue(ltPnt)
							Next
							GrdSur.PrjCod = DwgCod
							GrdSur.IsValid = True
							GrdSur.SaveGrid(SurNam.Text)

							GrdSur = Nothing

						ElseIf TilMth.Checked Then

							Dim tinSur = New TinSurface
							tinSur.SetPoints(FinPts)
							tinSur.Build(True)
							tinSur.SaveTin(SurNam.Text)
							tinSur.DoDrawables()

						End If

					End If

					' Clears the grid markers once output is done.
					If MrkExi Then Redraw(ActEdt, Nothing, 1)

				End If

				PntTrx.Commit()
			End Using

			PntWeb = Nothing

			Close()

		Else
			MsgBox(BadVal, MsgBoxStyle.Exclamation, Text)
		End If

	End Sub

	Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

		If MrkExi Then Redraw(ActEdt, Nothing, 1)
		Close()

	End Sub

	Private Sub ExtSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtSel.Click

		Using SavFil = New SaveFileDialog
			' FilterIndex is 1-based, so the third export filter is preselected.
			SavFil.Filter = ExtFilters(CloudSupport.CldExportFilters)
			SavFil.Title = "Specify Output File"
			SavFil.FilterIndex = 3
			If SavFil.ShowDialog = System.Windows.Forms.DialogResult.OK Then
				ExtFil.Text = SavFil.FileName
			End If
		End Using
	End Sub

	Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing

		' The same twelve keys are read back in MainForm_Load, and the names must match on both
		' sides.
		RegPutValue("MapWorks", ObjKey, "GrdSrv", GrdSrv.SelectedIndex)
		RegPutValue("MapWorks", ObjKey, "GrdApi", GrdApi.Text)
		RegPutValue("MapWorks", ObjKey, "GrdMth", GrdMth.Checked)
		RegPutValue("MapWorks", ObjKey, "TilMth", TilMth.Checked)
		RegPutValue("MapWorks", ObjKey, "GrdInt", GrdInt.Value)
		RegPutValue("MapWorks", ObjKey, "TilZom", TilZom.Text)
		RegPutValue("MapWorks", ObjKey, "OutFil", OutFil.Checked)
		RegPutValue("MapWorks", ObjKey, "OutMes", OutMes.Checked)
		RegPutValue("MapWorks", ObjKey, "OutPts", OutPts.Checked)
		RegPutValue("MapWorks", ObjKey, "OutSur", OutSur.Checked)
		RegPutValue("MapWorks", ObjKey, "MesLay", MesLay.Text)
		RegPutValue("MapWorks", ObjKey, "PntLay", PntLay.Text)

	End Sub

	Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

		If DarkTheme(ActEdt) Then SetDark(Me)
		If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

		' Setting SelectedIndex raises WebSrv_SelectedIndexChanged, which sets KeyReq before
		' MethodChanged runs.
		GrdSrv.SelectedIndex = RegGetValue("MapWorks", ObjKey, "GrdSrv", 0)
		GrdApi.Text = RegGetValue("MapWorks", ObjKey, "GrdApi", "")
		GrdMth.Checked = RegGetValue("MapWorks", ObjKey, "GrdMth", False)
		' On first use the defaults are the tile method at zoom 14, point output and a grid
		' interval of 30.
		TilMth.Checked = RegGetValue("MapWorks", ObjKey, "TilMth", True)
		GrdInt.Value = CDec(RegGetValue("MapWorks", ObjKey, "GrdInt", 30.0))
		TilZom.Text = RegGetValue("MapWorks", ObjKey, "TilZom", "14")
		OutSur.Checked = RegGetValue("MapWorks", ObjKey, "OutSur", False)
		OutMes.Checked = RegGetValue("MapWorks", ObjKey, "OutMes", False)
		OutPts.Checked = RegGetValue("MapWorks", ObjKey, "OutPts", True)
		OutFil.Checked = RegGetValue("MapWorks", ObjKey, "OutFil", False)
		MesLay.Text = RegGetValue("MapWorks", ObjKey, "MesLay", "MESH")
		PntLay.Text = RegGetValue("MapWorks", ObjKey, "PntLay", "POINTS")
		' Called directly because CheckedChanged does not fire when a restored value equals the
		' designer value, which would leave the enabled states out of sync.
		MethodChanged(Nothing, Nothing)
		SurNam.Text = DateTimeKey(Nothing)

	End Sub

	Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

		' Lets the form finish painting before the drawing system lookup and any message box.
		System.Windows.Forms.Application.DoEvents()
		Using Trx = ActDbs.TransactionManager.StartTransaction
			DwgCod = DwgCodeGet()
			If DwgCod.IsValid Then
				Dim TmpRec = SystemDetails(DwgCod)
				Text &= " - " & DisplayDescription(TmpRec)
			Else
				' With no drawing system there is nothing to reproject against, so Accept stays
				' disabled for the life of the dialog.
				MsgBox("Current Drawing System Not Assigned!", MsgBoxStyle.Exclamation, Text)
				Accept.Enabled = False
			End If
			Trx.Commit()
		End Using

	End Sub

	Private Sub OutMth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OutFil.CheckedChanged, OutPts.CheckedChanged, OutSur.CheckedChanged, OutMes.CheckedChanged

		' Enables only the inputs that belong to the selected output.
		ExtFil.Enabled = OutFil.Checked
		ExtSel.Enabled = OutFil.Checked
		MesLay.Enabled = OutMes.Checked
		PntLay.Enabled = OutPts.Checked
		SurNam.Enabled = OutSur.Checked

	End Sub

	Private Sub PikGrd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrdPik.Click

		FormHide(ActEdt, Me, False)

		Dim KeyInt = GrdInt.Text.ToDouble
		' OSMODE, SNAPMODE and SNAPUNIT are saved here and restored after the prompts, whether or
		' not they were cancelled.
		Dim OsnMod = CShort(Application.GetSystemVariable("OSMODE"))
		Dim SnpOnn = CShort(Application.GetSystemVariable("SNAPMODE"))
		Dim SnpUnt = Application.GetSystemVariable("SNAPUNIT")

		' Set OSnap to none
		Application.SetSystemVariable("OSMODE", CShort(0))

		' Set SnapMode to On
		Application.SetSystemVariable("SNAPMODE", CShort(1))

		' Set SnapUnit to Interval Spacing
		Application.SetSystemVariable("SNAPUNIT", New Point2d(KeyInt, KeyInt))

		If SnpOnn = 0 Then EchoString(ActEdt, "DS> SnapMode Temporarily Turned On ...", True)

		If MrkExi Then Redraw(ActEdt, Nothing, 1) : DoEvents()

		Dim FstPik = New PromptPointOptions(vbCrLf & "DS> First Corner:")
		Dim FstPnt = ActEdt.GetPoint(FstPik)
		If FstPnt.Status = PromptStatus.OK Then

			Dim SecPik = New PromptCornerOptions(vbCrLf & "DS> Other Corner:", FstPnt.Value)
			Dim SecPnt = ActEdt.GetCorner(SecPik)
			If SecPnt.Status = PromptStatus.OK Then

				Dim PntExt = New Extents3d
				PntExt.AddPoint(FstPnt.Value)
				PntExt.AddPoint(SecPnt.Value)

				' WrkPts is cleared only after both corners are accepted, so a cancelled pick
				' keeps the previous grid and its count is reported again.
				WrkPts.Clear()

				With PntExt
					' The loops include the end value when it is reached exactly: for X from 0 to
					' 100 and Y from 0 to 60 at an interval of 30, X takes 0, 30, 60 and 90 and Y
					' takes 0, 30 and 60, giving 12 points.
					For PrmY = .MinPoint.Y To .MaxPoint.Y Step KeyInt
						For PrmX = .MinPoint.X To .MaxPoint.X Step KeyInt
							Dim NewPnt = New Point3d(PrmX, PrmY, 0)
							WrkPts.Add(NewPnt)
							' Draws a temporary marker that the later Redraw calls remove.
							GrMarker(NewPnt, 1)
						Next
					Next
				End With

				MrkExi = True
			End If
		End If

		Application.SetSystemVariable("SNAPUNIT", SnpUnt)
		Application.SetSystemVariable("SNAPMODE", SnpOnn)
		Application.SetSystemVariable("OSMODE", OsnMod)

		EchoString(ActEdt, "DS> Total of (" & WrkPts.Count.ToString & ") Ortho Grid Points", True)
		FormShow(ActEdt, Me, False)

	End Sub

	Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click

		Call ShowHelp(ActEdt, ObjKey)

	End Sub

	Private Sub TilPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TilPik.Click

		FormHide(ActEdt, Me, False)

		If MrkExi Then Redraw(ActEdt, Nothing, 1) : DoEvents()

		Dim FstPik = New PromptPointOptions(vbCrLf & "DS> First Corner:")
		Dim FstPnt = ActEdt.GetPoint(FstPik)
		If FstPnt.Status = PromptStatus.OK Then

			Dim SecPik = New PromptCornerOptions(vbCrLf & "DS> Other Corner:", FstPnt.Value)
			Dim SecPnt = ActEdt.GetCorner(SecPik)
			If SecPnt.Status = PromptStatus.OK Then

				' TilExt is replaced only when both corners are accepted.
				TilExt = New Extents3d
				TilExt.AddPoint(FstPnt.Value)
				TilExt.AddPoint(SecPnt.Value)

			End If
		End If

		FormShow(ActEdt, Me, False)

	End Sub

	Private Sub WebSrv_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrdSrv.SelectedIndexChanged

		' Index 1 requires a key, index 2 allows one without requiring it, and indexes 0 and 3
		' take no key.
		If GrdSrv.SelectedIndex = 0 Then
			KeyReq = False
			GrdApi.Enabled = False
		ElseIf GrdSrv.SelectedIndex = 1 Then
			KeyReq = True
			GrdApi.Enabled = True
		ElseIf GrdSrv.SelectedIndex = 2 Then
			KeyReq = False
			GrdApi.Enabled = True
		ElseIf GrdSrv.SelectedIndex = 3 Then
			KeyReq = False
			GrdApi.Enabled = False
		End If

	End Sub

	Private Sub MethodChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GrdMth.CheckedChanged, TilMth.CheckedChanged

		' grid layout
		GrdLbs.Enabled = GrdMth.Checked
		GrdSrv.Enabled = GrdMth.Checked
		GrdLba.Enabled = GrdMth.Checked
		GrdApi.Enabled = GrdMth.Checked
		GrdLbi.Enabled = GrdMth.Checked
		GrdLbr.Enabled = GrdMth.Checked
		GrdInt.Enabled = GrdMth.Checked
		GrdPik.Enabled = GrdMth.Checked

		' tile layout
		TilLbz.Enabled = TilMth.Checked
		TilZom.Enabled = TilMth.Checked
		TilLbr.Enabled = TilMth.Checked
		TilPik.Enabled = TilMth.Checked

		' The tile method never uses a key; the grid method gets the requirement back from the
		' current server index, but GrdApi stays enabled as set above even for servers 0 and 3.
		If TilMth.Checked Then
			KeyReq = False
			GrdApi.Enabled = False
		Else
			KeyReq = (GrdSrv.SelectedIndex = 1)
		End If

	End Sub

End Class
