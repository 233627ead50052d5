' Registers drawing-editor commands with Bricscad through CommandMethod attributes on shared subs
' of the AppCommand partial class. Each command first asks SysLicValidate about one license tier
' (Base, Parcel, Points or Projection) and does nothing if that check fails; otherwise it calls a
' static helper or opens a modal dialog. Some commands add a second guard: the parcel reports
' count parcels inside a transaction, and most projection commands require Project.SystemAssigned.
' A few commands keep shared state between runs: AppHovPnt and AppLstOid for the hover toggle,
' AppLstGps for the last position, and CurTrk for a palette that is created once and reused.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports System.Collections.Generic
Imports System.Drawing
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TorneTix.Smd.Modeler
Imports TorneTix.Pnt
Imports TorneTix.Prj
Imports TorneTix.Utl
Imports Teigha.Runtime
Imports Bricscad.Windows
Imports TorneTix.Labels
Imports TorneTix.Parcels
Imports TorneTix.Pipes
Imports TorneTix.Strucs


Partial Public Class AppCommand

#Region "Plan Labels"

	''' <summary>
	''' The literal "LS1" is passed unchanged to MapLabels.LeaderTools. The label commands only need
	''' the Base tier.
	''' </summary>
	<CommandMethod("LabSegLea")> Public Shared Sub LabSegLea()
		If SysLicValidate(SysLic.Base) Then Call MapLabels.LeaderTools("LS1")
	End Sub

	<CommandMethod("LabSlpPrm")> Public Shared Sub LabSlpPrm()
		If SysLicValidate(SysLic.Base) Then Call MapLabels.SlopeLabel()
	End Sub

#End Region

#Region "Parcel Commands"

	''' <summary>
	''' Every command in the parcel region gates on SysLic.Parcel. Each one forwards to ParCmdUtils
	''' or opens a parcel dialog, and does nothing else when the check fails.
	''' </summary>
	<CommandMethod("ParBrkAll")> Public Shared Sub ParBrkAll()
		If SysLicValidate(SysLic.Parcel) Then Call ParCmdUtils.BreakAll()
	End Sub

	<CommandMethod("ParDedInp")> Public Shared Sub ParDedInp()
		If SysLicValidate(SysLic.Parcel) Then Call ParCmdUtils.DeedEntry()
	End Sub

	''' <summary>
	''' Opens the detail report only when at least one parcel exists, so the dialog is never shown
	''' over an empty list.
	''' </summary>
	<CommandMethod("ParDetRep")> Public Shared Sub ParDetRep()
		If SysLicValidate(SysLic.Parcel) Then
			Dim HasData As Boolean = False
			' Parcels.List is called inside a transaction on the active database. The transaction
			' is committed and disposed before any dialog opens, so the report dialog does not run
			' inside it.
			Using tr As Transaction = ActDbs().TransactionManager.StartTransaction()
				HasData = Parcels.List().Count > 0
				tr.Commit()
			End Using
			' When the count is zero, the user sees a "No Parcels Defined" warning box instead of
			' the report. No command-line message is written.
			If HasData Then
				Application.ShowModalDialog(New ParDetReport)
			Else
				MsgBox("No Parcels Defined", vbExclamation, "MapWorks")
			End If
		End If
	End Sub

	<CommandMethod("ParManDia")> Public Shared Sub ParManDia()
		If SysLicValidate(SysLic.Parcel) Then Application.ShowModalDialog(New ParManager)
	End Sub

	<CommandMethod("ParRedTxt")> Public Shared Sub ParRedTxt()
		If SysLicValidate(SysLic.Parcel) Then Application.ShowModalDialog(New ParLegReader)
	End Sub

	<CommandMethod("ParShpRed")> Public Shared Sub ParShpRed()
		If SysLicValidate(SysLic.Parcel) Then Application.ShowModalDialog(New ParShapeRead)
	End Sub

	<CommandMethod("ParShpWrt")> Public Shared Sub ParShpWrt()
		If SysLicValidate(SysLic.Parcel) Then Application.ShowModalDialog(New ParShapeWrite)
	End Sub

	''' <summary>
	''' Uses the same count-then-show pattern as ParDetRep. A change to how emptiness is tested
	''' should be made in both commands so they stay consistent.
	''' </summary>
	<CommandMethod("ParSumRep")> Public Shared Sub ParSumRep()
		If SysLicValidate(SysLic.Parcel) Then
			Dim HasData As Boolean = False
			Using tr As Transaction = ActDbs().TransactionManager.StartTransaction()
				HasData = Parcels.List().Count > 0
				tr.Commit()
			End Using
			If HasData Then
				Application.ShowModalDialog(New ParSumReport)
			Else
				MsgBox("No Parcels Defined", vbExclamation, "MapWorks")
			End If
		End If
	End Sub

	<CommandMethod("ParWrtDes")> Public Shared Sub ParWrtDes()
		If SysLicValidate(SysLic.Parcel) Then Application.ShowModalDialog(New ParLegWriter)
	End Sub

#End Region

#Region "Pipe Commands"

	''' <summary>
	''' The pipe commands gate on SysLic.Base rather than a pipe-specific tier, so any base license
	''' can run them.
	''' </summary>
	<CommandMethod("PipDrwSol")> Public Shared Sub PipDrwSol()
		If SysLicValidate(SysLic.Base) Then Call PipCmdUtils.Draw3DGeom()
	End Sub

	<CommandMethod("PipConFea")> Public Shared Sub PipConFea()
		If SysLicValidate(SysLic.Base) Then Call PipCmdUtils.Connect()
	End Sub

	<CommandMethod("PipNetImp")> Public Shared Sub PipNetImp()
		If SysLicValidate(SysLic.Base) Then Call PipCmdUtils.Import()
	End Sub

	''' <summary>
	''' PipCmdUtils and StrCmdUtils resolve through the TorneTix.Pipes and TorneTix.Strucs imports,
	''' while the other pipe commands name the Pipes namespace explicitly. Both forms refer to
	''' the same namespace.
	''' </summary>
	<CommandMethod("PipSegPrp")> Public Shared Sub PipSegPrp()
		If SysLicValidate(SysLic.Base) Then Call PipCmdUtils.SegmentProps()
	End Sub

	''' <summary>
	''' This pipe-region command forwards to StrCmdUtils.Rename, not to PipCmdUtils. Search for the
	''' helper by that name when tracing it.
	''' </summary>
	<CommandMethod("PipStrRen")> Public Shared Sub PipStrRen()
		If SysLicValidate(SysLic.Base) Then Call StrCmdUtils.Rename()
	End Sub

#End Region

#Region "Point Commands"

	''' <summary>
	''' Transparent toggle that can run while another command is active. It flips AppHovPnt and
	''' switches forced picking on or off to match. The toggle direction comes from the flag alone,
	''' not from the editor's real state, so anything else that changes forced picking must update
	''' AppHovPnt too. Otherwise the next HPP goes the wrong way.
	''' </summary>
	<CommandMethod("HPP", CommandFlags.Transparent)> Public Shared Sub PointPump()
		If SysLicValidate(SysLic.Points) Then
			' AppLstOid is cleared on every run, whether the toggle turns on or off. Any object
			' remembered from an earlier hover therefore does not carry over.
			AppLstOid = Nothing
			If Not AppHovPnt Then
				Call TurnForcedPickOn(ActEdt)
				AppHovPnt = True
			Else
				Call TurnForcedPickOff(ActEdt)
				AppHovPnt = False
			End If
			' IIf evaluates both branches and returns Object, and the concatenation turns the
			' result into text. The echo reads "Enabled." after turning on and "Disabled" after
			' turning off.
			Call EchoString(ActEdt, vbCr & "DS> Hover Point Pump ... " & IIf(AppHovPnt, "Enabled.", "Disabled"), True)
		End If
	End Sub

	''' <summary>
	''' PN2 and PN3 are both transparent. They differ only in the argument 2 or 3 passed to
	''' PntCmdUtils.TransCmd, so their behavior is chosen inside that one method.
	''' </summary>
	<CommandMethod("PN2", CommandFlags.Transparent)> Public Shared Sub TransPoint2D()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.TransCmd(2)
	End Sub

	<CommandMethod("PN3", CommandFlags.Transparent)> Public Shared Sub TransPoint3D()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.TransCmd(3)
	End Sub

	''' <summary>
	''' Every command in the point region gates on SysLic.Points. A command either calls a
	''' PntCmdUtils method, which does its own prompting, or opens a modal dialog that blocks the
	''' editor until it closes.
	''' </summary>
	<CommandMethod("PntAddCen")> Public Shared Sub PntAddCen()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Centroids()
	End Sub

	<CommandMethod("PntAddDif")> Public Shared Sub PntAddDif()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddDiff)
	End Sub

	<CommandMethod("PntAddGrd")> Public Shared Sub PntAddGrd()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddGrid)
	End Sub

	<CommandMethod("PntAddInt")> Public Shared Sub PntAddInt()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Interp()
	End Sub

	<CommandMethod("PntAddLin")> Public Shared Sub PntAddLin()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.OnLine()
	End Sub

	<CommandMethod("PntAddOfs")> Public Shared Sub PntAddOfs()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Offset()
	End Sub

	<CommandMethod("PntAddObj")> Public Shared Sub PntAddObj()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddObjects)
	End Sub

	<CommandMethod("PntAddRad")> Public Shared Sub PntAddRad()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddRadial)
	End Sub

	<CommandMethod("PntAddSlp")> Public Shared Sub PntAddSlp()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.OnSlope()
	End Sub

	<CommandMethod("PntAddSng")> Public Shared Sub PntAddSng()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddDialog)
	End Sub

	<CommandMethod("PntAddTrv")> Public Shared Sub PntAddTrv()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAddTraverse)
	End Sub

	<CommandMethod("PntCnvBlk")> Public Shared Sub PntCnvBlk()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntConvBlock)
	End Sub

	<CommandMethod("PntCnvLea")> Public Shared Sub PntCnvLea()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.ConvertLeaders()
	End Sub

	<CommandMethod("PntCnvNod")> Public Shared Sub PntCnvNod()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.ConvertNodes()
	End Sub

	<CommandMethod("PntCnvTxt")> Public Shared Sub PntCnvTxt()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntConvText)
	End Sub

	<CommandMethod("PntDrwLin")> Public Shared Sub PntDrwLin()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.DrawLinear()
	End Sub

	<CommandMethod("PntDrwAut")> Public Shared Sub PntDrwAut()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntAutoDraw)
	End Sub

	<CommandMethod("PntEdtAtt")> Public Shared Sub PntEdtAtt()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Attribute()
	End Sub

	<CommandMethod("PntEdtAvg")> Public Shared Sub PntEdtAvg()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Average()
	End Sub

	<CommandMethod("PntEdtClu")> Public Shared Sub PntEdtClu()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntEditClusters)
	End Sub

	<CommandMethod("PntEdtDup")> Public Shared Sub PntEdtDup()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Duplicates()
	End Sub

	<CommandMethod("PntEdtElv")> Public Shared Sub PntEdtElv()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Elevation()
	End Sub

	<CommandMethod("PntEdtPrp")> Public Shared Sub PntEdtPrp()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Properties()
	End Sub

	<CommandMethod("PntEdtRen")> Public Shared Sub PntEdtRen()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Renumber()
	End Sub

	<CommandMethod("PntEdtRot")> Public Shared Sub PntEdtRot()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Rotate()
	End Sub

	<CommandMethod("PntEdtScl")> Public Shared Sub PntEdtScl()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Scale()
	End Sub

	<CommandMethod("PntEdtSnp")> Public Shared Sub PntEdtSnp()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Snap()
	End Sub

	<CommandMethod("PntEdtSpr")> Public Shared Sub PntEdtSpr()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntEditSpread)
	End Sub

	<CommandMethod("PntEdtTrn")> Public Shared Sub PntEdtTrn()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntEditTransform)
	End Sub

	<CommandMethod("PntFilCmb")> Public Shared Sub PntFilCmb()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileCombine)
	End Sub

	<CommandMethod("PntFilCmp")> Public Shared Sub PntFilCmp()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileCompare)
	End Sub

	<CommandMethod("PntFilCnv")> Public Shared Sub PntFilCnv()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileConvert)
	End Sub

	<CommandMethod("PntFilExp")> Public Shared Sub PntFilExp()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileExport)
	End Sub

	<CommandMethod("PntFilHar")> Public Shared Sub PntFilHar()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileHarvest)
	End Sub

	<CommandMethod("PntFilImp")> Public Shared Sub PntFilImp()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileImport)
	End Sub

	<CommandMethod("PntFilTxt")> Public Shared Sub PntFilTxt()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileText)
	End Sub

	<CommandMethod("PntFilVue")> Public Shared Sub PntFilVue()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntFileView)
	End Sub

	<CommandMethod("PntGrpCmd")> Public Shared Sub PntGrpCmd()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.GroupCommands()
	End Sub

	<CommandMethod("PntGrpMgr")> Public Shared Sub PntGrpMgr()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntGroupMgr)
	End Sub

	<CommandMethod("PntInqCmp")> Public Shared Sub PntInqCmp()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntInqCompare)
	End Sub

	<CommandMethod("PntInqHyp")> Public Shared Sub PntInqHyp()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.HyperLink()
	End Sub

	<CommandMethod("PntInqInv")> Public Shared Sub PntInqInv()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Inverse()
	End Sub

	<CommandMethod("PntInqLst")> Public Shared Sub PntInqLst()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.List()
	End Sub

	<CommandMethod("PntInqRep")> Public Shared Sub PntInqRep()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntInqReport)
	End Sub

	<CommandMethod("PntInqSel")> Public Shared Sub PntInqSel()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Selects()
	End Sub

	<CommandMethod("PntInqSta")> Public Shared Sub PntInqSta()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Status()
	End Sub

	<CommandMethod("PntInqStk")> Public Shared Sub PntInqStk()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntInqStakeout)
	End Sub

	<CommandMethod("PntInqTbl")> Public Shared Sub PntInqTbl()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntInqTable)
	End Sub

	<CommandMethod("PntInqZom")> Public Shared Sub PntInqZom()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.ZoomTo()
	End Sub

	<CommandMethod("PntIntBrg")> Public Shared Sub PntIntBrg()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.IsectBrgBrg()
	End Sub

	<CommandMethod("PntIntBrd")> Public Shared Sub PntIntBrd()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.IsectBrgDis()
	End Sub

	<CommandMethod("PntIntDis")> Public Shared Sub PntIntDis()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.IsectDisDis()
	End Sub

	<CommandMethod("PntIntPts")> Public Shared Sub PntIntPts()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Isect4Points()
	End Sub

	''' <summary>
	''' The command name and the helper name differ here: PntDrwWrp calls PntCmdUtils.Shrink.
	''' </summary>
	<CommandMethod("PntDrwWrp")> Public Shared Sub PntDrwWrp()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.Shrink()
	End Sub

	<CommandMethod("PntSetNxt")> Public Shared Sub PntSetNxt()
		If SysLicValidate(SysLic.Points) Then Call PntCmdUtils.SetNext()
	End Sub

	<CommandMethod("PntShpRed")> Public Shared Sub PntShpRed()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntShapeRead)
	End Sub

	<CommandMethod("PntShpWrt")> Public Shared Sub PntShpWrt()
		If SysLicValidate(SysLic.Points) Then Application.ShowModalDialog(New PntShapeWrite)
	End Sub

#End Region

#Region "Plc Commands"

	''' <summary>
	''' Every command in this region gates on SysLic.Projection, not on a tier of its own. None of
	''' them checks Project.SystemAssigned.
	''' </summary>
	<CommandMethod("PlcDelInt")> Public Shared Sub PlcDelInt()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcIntermediate)
	End Sub

	<CommandMethod("PlcEdtElv")> Public Shared Sub PlcEdtElv()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcElevEdit)
	End Sub

	<CommandMethod("PlcGrpCmd")> Public Shared Sub PlcGrpCmd()
		If SysLicValidate(SysLic.Projection) Then Call PlcCmdUtils.ContourGroup()
	End Sub

	<CommandMethod("PlcLayInd")> Public Shared Sub PlcLayInd()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcIndexLayer)
	End Sub

	<CommandMethod("PlcLabElv")> Public Shared Sub PlcLabElv()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcElevLabel)
	End Sub

	<CommandMethod("PlcSetElv")> Public Shared Sub PlcSetElv()
		If SysLicValidate(SysLic.Projection) Then Call PlcCmdUtils.SetElevations()
	End Sub

	<CommandMethod("PlcShpRed")> Public Shared Sub PlcShpRed()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcShapeRead)
	End Sub

	<CommandMethod("PlcVolCal")> Public Shared Sub PlcVolCal()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PlcVolumes)
	End Sub

#End Region

#Region "Prj Commands"

	''' <summary>
	''' Transparent, so it can run inside another command's prompt. The alternate-coordinate entry
	''' runs only when the drawing has an assigned system. Otherwise the command only echoes a
	''' notice and returns.
	''' </summary>
	<CommandMethod("AC", CommandFlags.Transparent)> Public Shared Sub PrjAltEnt()
		If SysLicValidate(SysLic.Projection) Then
			' The same SystemAssigned guard and message are repeated in most Prj commands.
			' PrjCnvLlc, PrjCrdEnt, PrjDwgSys and PrjFndSys skip it, and PrjCurTrk and LGP have no
			' such check, so these run whether or not a system is assigned.
			If Project.SystemAssigned Then
				Call PrjCmdUtils.AltCrdEntry()
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	''' <summary>
	''' Transparent command that replays the stored AppLstGps position as typed input. When IsValid
	''' is false, it returns silently without any message.
	''' </summary>
	<CommandMethod("LGP", CommandFlags.Transparent)> Public Shared Sub PrjGpsPos()
		If SysLicValidate(SysLic.Projection) Then
			If AppLstGps.IsValid Then
				' Builds "X,Y,Z" followed by a carriage return, so a pending point prompt takes it
				' as a typed coordinate. InvariantCulture keeps a period as the decimal mark. For
				' example, X = 1234.5 under a comma-decimal culture would otherwise become
				' "1234,5" and break the comma-separated triple.
				Call SendCommand(ActEdt, AppLstGps.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & AppLstGps.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & AppLstGps.Z.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCr, False, True, True)
			End If
		End If
	End Sub

	<CommandMethod("PrjAltGrd")> Public Shared Sub PrjAltGrd()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjAltGrid)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjAltUdp")> Public Shared Sub PrjAltUdp()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Call PrjCmdUtils.AltPointUdp()
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjAltLbl")> Public Shared Sub PrjAltLbl()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Call PrjCmdUtils.AltLabels()
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjAltLst")> Public Shared Sub PrjAltLst()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjAltList)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjAltSys")> Public Shared Sub PrjAltSys()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjAltSysSet)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjBlkPlc")> Public Shared Sub PrjBlkPlc()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjBlkPlace)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjCnvLlc")> Public Shared Sub PrjCnvLlc()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PrjCnvLatLon)
	End Sub

	<CommandMethod("PrjCrdEnt")> Public Shared Sub PrjCrdEnt()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PrjCoordEntry)
	End Sub

	<CommandMethod("PrjCurTrk")> Public Shared Sub PrjCurTrk()
		' CurTrk is a shared field, so the palette set and its PrjCursorTrack control are built
		' only on the first run. Later runs just make the same instance visible again, so closing
		' the palette hides it rather than recreating it.
		If SysLicValidate(SysLic.Projection) Then
			If CurTrk Is Nothing Then
				' The GUID is a fixed literal, so the palette set is created with the same
				' identity on every run.
				CurTrk = New PaletteSet("PrjCurTrk", New Guid("1CE6A13F-A2E3-473F-BEAC-980A4BB56CE6"))
				Dim crd As New PrjCursorTrack
				CurTrk.Add("PrjCurTrk", crd)
				' Limits how small the user can drag the palette: 250 pixels wide by 100 high.
				CurTrk.MinimumSize = New Size(250, 100)
			End If
			CurTrk.Visible = True
		End If
	End Sub

	''' <summary>
	''' Unlike its Prj neighbors, PrjDwgHar gates on SysLic.Base and has no SystemAssigned check. It
	''' is available without a projection license.
	''' </summary>
	<CommandMethod("PrjDwgHar")> Public Shared Sub PrjDwgHar()
		If SysLicValidate(SysLic.Base) Then Application.ShowModalDialog(New PrjDwgHarvest)
	End Sub

	''' <summary>
	''' Opens without requiring an assigned system, so it stays reachable even when the other
	''' guarded commands refuse to run.
	''' </summary>
	<CommandMethod("PrjDwgSys")> Public Shared Sub PrjDwgSys()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PrjDwgSysSet)
	End Sub

	<CommandMethod("PrjExlPrc")> Public Shared Sub PrjExlPrc()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjExcelParse)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	''' <summary>
	''' Like PrjDwgSys, PrjFndSys has no SystemAssigned guard. It needs only the Projection tier.
	''' </summary>
	<CommandMethod("PrjFndSys")> Public Shared Sub PrjFndSys()
		If SysLicValidate(SysLic.Projection) Then Application.ShowModalDialog(New PrjFindSystem)
	End Sub

	''' <summary>
	''' PrjGeoCod and PrjGeoInv forward to PrjCmdUtils only after the system guard passes, so those
	''' helpers run only in drawings that have an assigned system.
	''' </summary>
	<CommandMethod("PrjGeoCod")> Public Shared Sub PrjGeoCod()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Call PrjCmdUtils.GeoCoding()
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	<CommandMethod("PrjGeoInv")> Public Shared Sub PrjGeoInv()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Call PrjCmdUtils.GeoInverse()
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub

	''' <summary>
	''' Opens its dialog only when a system is assigned. Otherwise it prints the same notice as the
	''' other guarded Prj commands.
	''' </summary>
	<CommandMethod("PrjGnsQue")> Public Shared Sub PrjGnsQue()
		If SysLicValidate(SysLic.Projection) Then
			If Project.SystemAssigned Then
				Application.ShowModalDialog(New PrjGnisQuery)
			Else
				Call EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
			End If
		End If
	End Sub


#End Region
End Class
