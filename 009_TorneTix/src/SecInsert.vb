' Places the blocks that hold one alignment's sections into model space as an array, with its
' settings stored in the registry. Load restores the last used values, fills the alignment and
' layer lists and caches the drawing's block names, then builds the section list. Picking an
' alignment rebuilds that list from the cached names, sorted by station, and checks every entry.
' Accept inserts each checked block in one transaction under a document lock. Each section sits
' above the one before it, and when the draw method is index 0 the stack wraps into a new column
' once it passes the maximum distance.
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Public Class SecInsert
	''' <summary>
	''' Stays True while Load fills AliLst, because setting SelectedIndex there raises the change
	''' handler before BlkLst has been read.
	''' </summary>
	Private IsInit As Boolean = True
	''' <summary>
	''' Block names read once in Load and filtered by the alignment handler each time the alignment
	''' changes.
	''' </summary>
	Private BlkLst As List(Of String)
	Dim ObjKey As String = "SecInsMul"
	Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
		Dim DoIt As Boolean = True
		Dim InsBeg As Double = SupExtStrings.ToDouble(InsHor.Text)
		Dim InsTop As Double = SupExtStrings.ToDouble(InsVer.Text)
		' Upper Y limit for a column, for example a begin Y of 100 and a maximum distance of 500
		' give 600.
		Dim InsMax As Double = InsTop + SupExtStrings.ToDouble(MaxDis.Text)
		' Widest section placed so far in the current column of the sheet array.
		Dim ColWid As Double = 0
		' A 0,0 start usually means the pick button was never used, so the user may stop here and
		' nothing is drawn.
		If InsTop = 0 And InsBeg = 0 Then
			If MsgBox("The beginning insertion point coordinates are 0,0" & vbCrLf _
					  & "so it appears that the starting point was not picked." & vbCrLf & vbCrLf _
					  & "Do you wish to continue with these coordinates?", _
					  MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.No Then DoIt = False
		End If
		If DoIt Then
			Using objDocLck As DocumentLock = SupExtEditor.ActEdt.Document.LockDocument ' doc lock
				Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
					Dim WrkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(OpenMode.ForRead, False)
					Dim WrkSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
					Dim DrwLod As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, 8)
					Dim LayRec As LayerTableRecord = DrwLod.GetObject(OpenMode.ForWrite)
					' A frozen or hidden layer would leave the new inserts invisible.
					LayRec.IsFrozen = False ' make sure the insert layer
					LayRec.IsHidden = False ' is thawed and not hidden
					SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", SecLst.CheckedItems.Count) 'progress init
					For Each objSec As String In SecLst.CheckedItems
						' The checked names come from BlkLst, so each one is expected to exist in
						' the block table.
						Dim BlkNam As ObjectId = WrkTbl(objSec)
						Dim SecDat As BlockTableRecord = BlkNam.GetObject(OpenMode.ForRead, False)
						Dim InsPnt As New Teigha.Geometry.Point3d(InsBeg, InsTop, 0)
						' Height and width come from the block definition's extents, but the
						' insert point itself is not shifted by the extents' minimum corner.
						Dim SecBnd As Extents3d = SupExtBlockRec.Extents(SecDat)
						Using BlkIns As New BlockReference(InsPnt, WrkTbl(objSec))
							BlkIns.SetDatabaseDefaults()
							BlkIns.LayerId = DrwLod
							' Colour index 256 is ByLayer, so the inserts take the colour of the
							' layer.
							BlkIns.ColorIndex = 256
							BlkIns.ScaleFactors = New Teigha.Geometry.Scale3d(1, 1, 1)
							WrkSpc.AppendEntity(BlkIns)
							Trans.AddNewlyCreatedDBObject(BlkIns, True)
						End Using
						If DrwMth.SelectedIndex = 0 Then
							' The test runs after the section is placed, so the section that
							' crosses the limit stays in its column. The next section starts a new
							' column the column's widest section plus one gap to the right, back at the begin Y.
							ColWid = Math.Max(ColWid, SupExtExtents3d.Width(SecBnd))
							' With a limit of 600, a section placed at Y 550 with height 80
							' reaches 630, so the next one goes at begin X plus the widest width
							' plus the gap, back at the begin Y. Otherwise Y grows by height plus
							' gap, for example 100 + 80 + 10 = 190.
							If InsPnt.Y + SupExtExtents3d.Height(SecBnd) > InsMax Then
								InsBeg = InsBeg + ColWid + SupExtStrings.ToDouble(GapDis.Text)
								ColWid = 0
								InsTop = SupExtStrings.ToDouble(InsVer.Text)
							Else
								InsTop = InsTop + SupExtExtents3d.Height(SecBnd) + SupExtStrings.ToDouble(GapDis.Text)
							End If
						Else
							' Other methods build a single column with no height limit.
							InsTop = InsTop + SupExtExtents3d.Height(SecBnd) + SupExtStrings.ToDouble(GapDis.Text)
						End If
						SupExtEditor.ProgressBump(SupExtEditor.ActEdt) 'progress bump
					Next
					SupExtEditor.ProgressStop(SupExtEditor.ActEdt) ' progress stop
					' The transaction commits only after every insert is added, and the form
					' closes only when the user went ahead.
					Trans.Commit()
				End Using
			End Using
			Me.Close()
		End If
	End Sub
	Private Sub AliLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AliLst.SelectedIndexChanged
		If Not IsInit Then ' fill sections
			SecLst.Items.Clear()
			Dim SecDic As New SortedDictionary(Of Double, String)
			For Each BlkNam As String In BlkLst
				' Names must hold a plus sign and a space, split at the last space: "Main Road
				' 12+50" gives name "Main Road" and station 1250.
				If BlkNam.Contains("+") AndAlso BlkNam.Contains(" ") Then
					Dim objInt As Integer = BlkNam.LastIndexOf(" ")
					Dim secNam As String = BlkNam.Substring(0, objInt)
					Dim secNum As String = BlkNam.Substring(objInt + 1)
					' The alignment match ignores case, and the station value keys the sorted
					' dictionary so the list comes out in station order.
					If secNam.ToUpper = AliLst.Text.ToUpper Then SecDic.Add(CDbl(secNum.Replace("+", "")), BlkNam)
				End If
			Next
			If SecDic.Count > 0 Then
				For Each kvp As KeyValuePair(Of Double, String) In SecDic
					SecLst.Items.Add(kvp.Value)
				Next
			End If
			' A rebuilt list starts with every section checked.
			SelAll_Click(Nothing, Nothing)
		End If
	End Sub
	Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
		Me.Close()
	End Sub
	Private Sub DrwMth_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DrwMth.SelectedIndexChanged
		' Only method index 0 uses the maximum distance, so its controls are enabled just for that
		' method.
		Dim IsOrt As Boolean = IIf(DrwMth.SelectedIndex = 0, True, False)
		MaxLbl.Enabled = IsOrt
		MaxDis.Enabled = IsOrt
		MaxPik.Enabled = IsOrt
	End Sub
	Private Sub GapPik_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GapPik.Click
		' The form is hidden so the user can pick in the drawing, and it is shown again whatever
		' the prompt result.
		SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
		Dim GaoOpt As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Gap Distance:")
		Dim GapVal As Bricscad.EditorInput.PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(GaoOpt)
		If GapVal.Status = Bricscad.EditorInput.PromptStatus.OK Then
			' A cancelled prompt leaves the existing text unchanged, and a valid value is written
			' with three decimals.
			GapDis.Text = GapVal.Value.ToString("0.000")
		End If
		SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
	End Sub
	Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
		SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
	End Sub
	Private Sub InsPik_Click(ByVal sender As Object, ByVal e As EventArgs) Handles InsPik.Click
		SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
		Dim ptnOpt As New Bricscad.EditorInput.PromptPointOptions(vbCrLf & "DS> Pick Beginning Point:")
		Dim pntRes As Bricscad.EditorInput.PromptPointResult = SupExtEditor.ActEdt.GetPoint(ptnOpt)
		If pntRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
			' Only X and Y are kept, and Accept inserts at Z 0.
			InsHor.Text = pntRes.Value.X.ToString("0.000")
			InsVer.Text = pntRes.Value.Y.ToString("0.000")
		End If
		SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
	End Sub
	Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' Values are saved under ObjKey and read back in Load.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwMth", DrwMth.Text)
		SupExtRegistry.RegPutValue("MapWorks", ObjKey, "GapDis", GapDis.Text)
		SupExtRegistry.RegPutValue("MapWorks", ObjKey, "MaxDis", MaxDis.Text)
		SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
	End Sub
	Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
		' Defaults apply when nothing was saved: the first method, a gap of 10, a maximum of 500
		' and layer "Sections".
		DrwMth.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwMth", DrwMth.Items(0))
		GapDis.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "GapDis", "10.0")
		MaxDis.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "MaxDis", "500.0")
		DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "Sections")
		Using Trans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
			Dim AliNam As List(Of String) = Alignments.GetList
			If AliNam.Count > 0 Then
				AliLst.Items.AddRange(AliNam.ToArray)
				AliLst.SelectedIndex = 0
			End If
			DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
			BlkLst = SupExtDatabase.BlockList(SupExtDatabase.ActDbs, False, False)
			Trans.Commit()
		End Using
		' Clearing IsInit before the direct call lets the handler fill the section list for the
		' alignment selected above.
		IsInit = False
		AliLst_SelectedIndexChanged(Nothing, Nothing)
	End Sub
	Private Sub MaxPik_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MaxPik.Click
		SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
		Dim MaxOpt As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Maximum Distance:")
		Dim MaxVal As Bricscad.EditorInput.PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(MaxOpt)
		If MaxVal.Status = Bricscad.EditorInput.PromptStatus.OK Then
			MaxDis.Text = MaxVal.Value.ToString("0.000")
		End If
		SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
	End Sub
	Private Sub SelAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SelAll.Click
		' Also called from the alignment handler with Nothing arguments after a refill.
		For i As Integer = 0 To SecLst.Items.Count - 1
			SecLst.SetItemChecked(i, True)
		Next i
	End Sub
	Private Sub SelNon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SelNon.Click
		For i As Integer = 0 To SecLst.Items.Count - 1
			SecLst.SetItemChecked(i, False)
		Next i
	End Sub

End Class
