' Shared names and text helpers for map labels. The three template functions fill a label pattern
' by replacing tokens of the form [XX,n], where n from 0 to 8 sets the decimal places. The values
' come from a curve, a line, or a sloped segment. TextRadial turns a string into one DBText per
' character laid along an arc around a centre point. It measures each glyph first so spacing
' follows character width, then rotates the whole run back so it sits centred on the insertion
' point.
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Module MapCommon
#Region "Blocks"
	''' <summary>
	''' Block and style names are kept as constants so every caller looks up the same strings.
	''' </summary>
	Public Const CrdBlk As String = "LabCrdBlk"
	Public Const CrvBlk As String = "LabCrvBlk"
	Public Const SlpBlk As String = "LabSlpBlk"
	Public Const TagBlk As String = "LabTagBlk"
#End Region
#Region "Styles"
	Public Const SlpSty As String = "MapSlpLab"
	Public Const FigSty As String = "MapFigDis"
	Public Const PerSty As String = "MapPerOfs"
#End Region
#Region "Curve Label Template"
	''' <summary>
	''' Each token is replaced for all nine precisions. A token with a precision above 8, or an
	''' unknown code, stays in the output unchanged.
	''' </summary>
	Public Function CrvTplEval(ByVal CrvInf As GenCurve, ByVal TplStr As String) As String
		Dim RetVal As String = CStr(TplStr.Clone)
		For I As Integer = 0 To 8
			Dim IdxStr As String = I.ToString
			Dim DptFmt As String = "0." & StrDup(I, "0")
			RetVal = RetVal.Replace("[AC," & IdxStr & "]", CrvInf.ArcCot.ToString(DptFmt))
			RetVal = RetVal.Replace("[AL," & IdxStr & "]", CrvInf.ArcLen.ToString(DptFmt))
			RetVal = RetVal.Replace("[AM," & IdxStr & "]", CrvInf.ArcMid.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[CB," & IdxStr & "]", SupGenFormat.FmtBearing(CrvInf.ChdAzi, I, 0))
			RetVal = RetVal.Replace("[CL," & IdxStr & "]", CrvInf.ChdDis.ToString(DptFmt))
			RetVal = RetVal.Replace("[CN," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.ChdAzi, I))
			RetVal = RetVal.Replace("[CP," & IdxStr & "]", CrvInf.CenPnt.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[DA," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.TotDeg, I))
			RetVal = RetVal.Replace("[DC," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.DegCrv, I))
			RetVal = RetVal.Replace("[EB," & IdxStr & "]", SupGenFormat.FmtBearing(CrvInf.EndAzi, I, 0))
			RetVal = RetVal.Replace("[ED," & IdxStr & "]", CrvInf.ExtDis.ToString(DptFmt))
			RetVal = RetVal.Replace("[EN," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.EndAzi, I))
			RetVal = RetVal.Replace("[EP," & IdxStr & "]", CrvInf.EndPnt.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[IA," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.IntAng, I))
			RetVal = RetVal.Replace("[IP," & IdxStr & "]", CrvInf.IntPnt.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[MO," & IdxStr & "]", CrvInf.MidOrd.ToString(DptFmt))
			RetVal = RetVal.Replace("[MP," & IdxStr & "]", CrvInf.ChdMid.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[RL," & IdxStr & "]", CrvInf.Radius.ToString(DptFmt))
			RetVal = RetVal.Replace("[SB," & IdxStr & "]", SupGenFormat.FmtBearing(CrvInf.BegAzi, I, 0))
			RetVal = RetVal.Replace("[SN," & IdxStr & "]", SupGenFormat.FmtDmsAng(CrvInf.BegAzi, I))
			RetVal = RetVal.Replace("[SP," & IdxStr & "]", CrvInf.BegPnt.ToStringXY(DptFmt))
			RetVal = RetVal.Replace("[TL," & IdxStr & "]", CrvInf.TanLen.ToString(DptFmt))
		Next
		Return RetVal
	End Function
	Public Function LinTplEval(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal TplStr As String) As String
		Dim RetVal As String = CStr(TplStr.Clone)
		' Azimuth and distance are computed once; only the formatting changes from token to token.
		Dim SrcAzi As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
		Dim SrcDis As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
		Dim BrgSpc As String = MapDefault.GenBrgSpc
		For I As Integer = 0 To 8
			Dim IdxStr As String = I.ToString
			Dim DptFmt As String = "0." & StrDup(I, "0")
			' Spaces inside the formatted bearing are replaced by the configured bearing spacer.
			RetVal = RetVal.Replace("[BR," & IdxStr & "]", FmtBearing(SrcAzi, I, 0).Replace(" ", BrgSpc))
			RetVal = RetVal.Replace("[NA," & IdxStr & "]", FmtDmsAng(SrcAzi, I))
			RetVal = RetVal.Replace("[SA," & IdxStr & "]", FmtDmsAng(SupGenMath.AzimuthSouth(SrcAzi), I))
			RetVal = RetVal.Replace("[HD," & IdxStr & "]", SrcDis.ToString(DptFmt))
		Next
		Return RetVal
	End Function
	Public Function SlpTplEval(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal TplStr As String) As String
		Dim RetVal As String = TplStr
		' The two Distance calls differ only in their last flag. The False result is the span that
		' the angle and percentage divide by.
		Dim SrcDis As Double = SupGenMath.Distance(BegPnt, EndPnt, True)
		Dim HrzDis As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
		Dim VrtDis As Double = EndPnt.Z - BegPnt.Z
		' IIf evaluates both branches, so the division still runs at zero span; on doubles it
		' gives infinity or NaN rather than an error, and 0 is chosen. Example: span 100 and rise
		' -5 give about 2.862 degrees, 5 percent and a ratio of 20, all positive.
		Dim SrcAng As Double = Math.Abs(IIf(HrzDis > 0, SupGenConvert.Rad2Deg(Math.Atan(VrtDis / HrzDis)), 0))
		Dim SrcPrc As Double = Math.Abs(IIf(HrzDis > 0, VrtDis / HrzDis * 100, 0))
		Dim VrtRat As Double = Math.Abs(IIf(VrtDis <> 0, Math.Abs(HrzDis) / Math.Abs(VrtDis), 0))
		For I As Integer = 0 To 8
			Dim IdxStr As String = I.ToString
			Dim DptFmt As String = "0." & StrDup(I, "0")
			RetVal = RetVal.Replace("[DS," & IdxStr & "]", SrcAng.ToString(DptFmt))
			RetVal = RetVal.Replace("[PG," & IdxStr & "]", SrcPrc.ToString(DptFmt))
			RetVal = RetVal.Replace("[SR," & IdxStr & "]", VrtRat.ToString(DptFmt))
			RetVal = RetVal.Replace("[SD," & IdxStr & "]", SrcDis.ToString(DptFmt))
			RetVal = RetVal.Replace("[HD," & IdxStr & "]", HrzDis.ToString(DptFmt))
			' The vertical difference keeps its sign, so a falling segment prints as a negative
			' number.
			RetVal = RetVal.Replace("[VD," & IdxStr & "]", VrtDis.ToString(DptFmt))
		Next
		Return RetVal
	End Function
#End Region
#Region "Text Radial And Inset"
	''' <summary>
	''' Returns new DBText objects, one for each non-space character. They are not added to any
	''' database by this function.
	''' </summary>
	Public Function TextRadial(ByVal TxtStr As String, ByVal CenPnt As Point3d, ByVal InsPnt As Point3d, ByVal TxtSty As String, ByVal TxtSiz As Double, ByVal LinNum As Integer, ByVal RevRes As Boolean) As List(Of DBText)
		Dim RetVal As New List(Of DBText)
		Dim StrSpc As Double = Val(MapDefault.LblCrvSpc)
		Dim ColCfg As New Dictionary(Of String, Single)
		Dim StrMax As Double = 0
		Dim StrLst As New List(Of Double)
		Dim TxtSid As ObjectId = ActDbs.Textstyle
		Dim TxtTbl As DatabaseServices.TextStyleTable = CType(ActDbs.TextStyleTableId.GetObject(OpenMode.ForRead), DatabaseServices.TextStyleTable)
		' Falls back to the database's current text style when the name fails the check or is not
		' in the table.
		If TxtSty.IsValid AndAlso TxtTbl.Has(TxtSty) Then
			TxtSid = CType(TxtTbl(TxtSty).GetObject(OpenMode.ForRead), TextStyleTableRecord).ObjectId
		End If
		For ItmIdx As Integer = 0 To TxtStr.Length - 1
			Dim ItmLen As Double = 0
			Dim ItmSel As String = TxtStr.Substring(ItmIdx, 1)
			' A space is measured as a dash, so the gap gets a real width.
			If ItmSel = " " Then ItmSel = "-"
			Using TxtTmp As New DatabaseServices.DBText
				TxtTmp.Height = TxtSiz
				TxtTmp.TextStyleId = TxtSid
				TxtTmp.TextString = ItmSel
				' The temporary text sits at the origin, so the X of its extents' maximum point
				' serves as its width.
				Dim TxtExt As Extents3d = TxtTmp.GeometricExtents
				Dim MaxPnt As Point3d = TxtExt.MaxPoint
				ItmLen = Math.Abs(MaxPnt.X)
			End Using
			' Zero-width glyphs get a quarter of the text height so every character still
			' advances. This also keeps StrMax above zero for any non-empty string with a positive
			' height.
			If ItmLen = 0 Then
				ItmLen = TxtSiz * 0.25
			Else
				If ColCfg.ContainsKey(ItmSel) Then ItmLen *= ColCfg.Item(ItmSel)
			End If
			' Each width is later scaled against the widest.
			StrLst.Add(ItmLen) : StrMax = Math.Max(StrMax, ItmLen)
		Next
		Dim DstMin As Double = 0.35
		Dim InsPt2 As Point3d = InsPnt
		Dim RadDis As Double = SupGenMath.Distance(CenPnt, InsPnt, False)
		' LinNum 1 moves the text outward from the centre by 0.35 heights. LinNum 2 moves it
		' inward and cuts the radius by four times that offset. Any other value keeps the
		' insertion radius.
		If LinNum = 1 Then
			InsPt2 = SupGenMath.PntPolar(InsPnt, SupGenMath.Azimuth(CenPnt, InsPnt), TxtSiz * DstMin, Double.MinValue)
			RadDis += TxtSiz * DstMin
		ElseIf LinNum = 2 Then
			InsPt2 = SupGenMath.PntPolar(InsPnt, SupGenMath.Azimuth(InsPnt, CenPnt), TxtSiz * DstMin)
			RadDis -= TxtSiz * DstMin * 4
		End If
		Dim TxtOfs As Double = 0
		Dim ItmSrc As String = ""
		Dim ItmPnt As New Point3d
		' AngChg comes from AngleInt over the centre, the shifted insertion point and a point 0.95
		' text heights to the side. The widest character's angular step is scaled from it.
		Dim UnitPnt As Point3d = SupGenMath.PntPolar(InsPnt, SupGenMath.Azimuth(CenPnt, InsPt2) + 90, TxtSiz * 0.95)
		Dim AngChg As Double = SupGenMath.AngleInt(CenPnt, InsPt2, UnitPnt)
		Dim AngOfs As Double = SupGenMath.Azimuth(CenPnt, InsPt2)
		Dim LenCfg As New Dictionary(Of String, Double)
		LenCfg.Add(".", 0.25) : LenCfg.Add("°", 0.35) : LenCfg.Add("'", 0.35)
		For ItmIdx As Integer = 0 To TxtStr.Length - 1
			' Each character advances by half its share, scaled by the spacing setting, before it
			' is placed, and by the other half after it is placed.
			Dim ItmLen As Double = (StrLst(ItmIdx) / StrMax) * AngChg / 2
			ItmSrc = TxtStr.Substring(ItmIdx, 1)
			' Dots, degree and minute marks get an extra angular nudge before placement. The nudge
			' is taken back afterwards, so the characters that follow are not shifted.
			Dim ItmAdd As Double = If(LenCfg.ContainsKey(ItmSrc), LenCfg.Item(ItmSrc), 0)
			AngOfs += ItmLen * StrSpc + ItmAdd
			ItmPnt = SupGenMath.PntPolar(CenPnt, AngOfs, RadDis)
			Dim NewTxt As New DBText
			NewTxt.SetDatabaseDefaults()
			NewTxt.Position = ItmPnt
			NewTxt.Rotation = SupGenMath.AngleMath(CenPnt, ItmPnt) + 4.7122
			NewTxt.TextString = ItmSrc
			NewTxt.TextStyleId = TxtSid
			NewTxt.Height = TxtSiz
			' A space still advances the angle but produces no text object.
			If NewTxt.TextString <> " " Then RetVal.Add(NewTxt)
			AngOfs += (ItmLen) - ItmAdd
			TxtOfs += ItmLen * 2
		Next
		' TxtOfs sums both half-widths of every character. Rotating each one back by half that
		' total centres the run on the insertion direction.
		Dim FnlCha As Double = TxtOfs * 0.5
		Dim FnlTxt As New List(Of DBText)
		For Each ChrTxt As DBText In RetVal
			ChrTxt.Position = SupGenMath.PntPolar(CenPnt, SupGenMath.Azimuth(CenPnt, ChrTxt.Position) - FnlCha, RadDis)
			ChrTxt.Rotation = SupGenMath.AngleMath(CenPnt, ChrTxt.Position) + 4.7122
			' Colour index 0 is the by-block colour, so the text follows the block it is placed
			' in.
			ChrTxt.ColorIndex = 0
			FnlTxt.Add(ChrTxt)
		Next : RetVal = FnlTxt
		Return RetVal
	End Function
#End Region
End Module
