' Classifies shapefiles by their header, draws a DataSet of point and linear geometry into model
' space layer by layer, and prompts the user for a direction or a slope. DrawDataSet expects a
' "_ALLPTS_" table holding every coordinate and an "_ALLPRJ_" table naming each feature table with
' its shape type and EPSG code; feature rows point into the shared coordinate list through
' "_CRDBEG_" and "_CRDEND_". All layers are drawn, optionally reprojected to the drawing's code,
' and committed in a single transaction. GetDirection returns radians measured in the mathematical
' sense and GetSlope works in percent.
#Region "Imports"

Imports System.Text
Imports System.IO
Imports System.Math

Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
#End Region

Public Module ShapeSupport

	Public Enum ShapeType
		Null
		Point
		Polyline
		Polygon
		Mpolygon
	End Enum

	''' <summary>
	''' Returns Null when the file is missing, the first header integer is not 9994, or the shape
	''' type is not a point, polyline or polygon code; the Mpolygon member is never returned here.
	''' </summary>
	Public Function CheckType(ByVal ShpFil As String) As ShapeType
		CheckType = ShapeType.Null
		If File.Exists(ShpFil) = True Then
			Using ShpRdr As New BinaryReader(File.Open(ShpFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				If ShpRdr.ReadInt32(True) = 9994 Then
					' The shape type integer sits at byte offset 32 of the shapefile main header;
					' 1, 3 and 5 are the plain types and the 11/13/15 and 21/23/25 values are
					' their Z and M variants.
					ShpRdr.BaseStream.Seek(32, SeekOrigin.Begin)
					Select Case ShpRdr.ReadInt32()
						Case 1, 11, 21
							Return ShapeType.Point
						Case 3, 13, 23
							Return ShapeType.Polyline
						Case 5, 15, 25
							Return ShapeType.Polygon
						Case Else
							Return ShapeType.Null
					End Select
				Else
					ShpRdr.Close()
				End If
			End Using
		End If
	End Function

End Module

Friend Module ComSupport

	''' <summary>
	''' LayLst filters which feature tables are drawn, ImpExt copies attribute columns into extended
	''' data, and ZomExt zooms to the combined extents of every drawn layer.
	''' </summary>
	Public Sub DrawDataSet(ByVal DatSet As DataSet, ByVal LayLst As List(Of String), ByVal ImpExt As Boolean, Optional ByVal ZomExt As Boolean = True)
		Dim strt As DateTime = Now
		EchoString(ActEdt, "DS> Drawing Geometry ... ", False)
		DoEvents()
		Dim allext As New Extents3d
		Dim alldat As DataTable = DatSet.Tables("_ALLPTS_")
		Dim allpts As New List(Of Point3d)
		' An origin point is placed at index 0, so row n of "_ALLPTS_" (counting from zero) lands
		' at index n+1 and the "_CRDBEG_"/"_CRDEND_" values index this list directly.
		allpts.Add(New Point3d)
		For Each AllRow As DataRow In alldat.Rows
			Dim pnt As New Point3d(CDbl(AllRow("X")), CDbl(AllRow("Y")), CDbl(AllRow("Z")))
			allpts.Add(pnt)
		Next

		'Gather the available Projections
		Dim allprjdat As DataTable = DatSet.Tables("_ALLPRJ_")

		Dim CurDwg As Document = Application.DocumentManager.MdiActiveDocument
		Dim CurDat As Database = CurDwg.Database
		Using DwgTrn As Transaction = ActDbs.TransactionManager.StartTransaction
			Dim DwgMsp As BlockTableRecord = ModelSpace(CurDat, OpenMode.ForWrite)
			Dim DwgCod As String = Project.DwgCodeGet()
			For Each PrjRow As DataRow In allprjdat.Rows
				Dim LayExt As New Extents3d
				Dim TblNam As String = CStr(PrjRow("TblNam"))
				Dim DoLay As Boolean = True
				' An empty layer list means every feature table is drawn.
				If LayLst.Count > 0 Then DoLay = LayLst.Contains(TblNam)
				If DoLay = True Then
					Dim DwgCod2 As String = Project.FindAliasFromEpsg(CInt(CStr(PrjRow("EpsCod"))))
					Dim ObjLst As New List(Of ObjectId)
					Dim LayTid As ObjectId = LayerAdd(CurDat, TblNam, -1)
					Dim DatTbl As DataTable = DatSet.Tables(TblNam)
					Select Case CStr(PrjRow("ShpTyp"))
						Case "Point"
							For Each CurRow As DataRow In DatTbl.Rows
								Dim SrtInd As Integer = CInt(CurRow("_CRDBEG_"))
								Dim CurPnt As Point3d = allpts(SrtInd)
								Dim DbPnt As DBPoint = AddPoint(DwgMsp, CurPnt)
								'Set the Associated Layer
								DbPnt.LayerId = LayTid
								'Set the Extended Data
								If ImpExt = True Then
									Dim CurDic As New Dictionary(Of String, String)
									For Each CurCol As DataColumn In DatTbl.Columns
										' Columns whose names begin or end with an underscore,
										' such as the coordinate range columns, are internal and
										' never written as extended data; null values are skipped
										' too.
										If CurCol.ColumnName.StartsWith("_") = False AndAlso CurCol.ColumnName.EndsWith("_") = False Then
											If Not IsDBNull(CurRow(CurCol.ColumnName)) Then
												CurDic.Add(CurCol.ColumnName, CStr(CurRow(CurCol.ColumnName)))
											End If
										End If
									Next
									SetExtended(DbPnt, CurDic, "DSMW_XDATA")
								End If
								LayExt.AddPoint(CurPnt)
								ObjLst.Add(DbPnt.ObjectId)
							Next
						Case "Polyline", "Polygon"
							For Each CurRow As DataRow In DatTbl.Rows
								Dim Txt1 As String = CurRow("_CRDBEG_").ToString
								Dim Txt2 As String = CurRow("_CRDEND_").ToString
								' Rows without a numeric coordinate range are skipped; the range
								' is inclusive, so begin 5 and end 9 produce a five-vertex
								' polyline.
								If IsNumeric(Txt1) = True AndAlso IsNumeric(Txt2) = True Then
									Dim DoClosed As Boolean = False
									Dim CrdLst As New List(Of Point3d)
									For Arr = CInt(Txt1) To CInt(Txt2)
										CrdLst.Add(allpts(Arr))
									Next
									'Test if the First and Last Coordinates are Equal
									If IsClosed(CrdLst) = True Then
										CrdLst = Closed(CrdLst, False, 0.00000001)
										DoClosed = True
									End If
									Dim CurPln As Polyline = AddLwPolyline(DwgMsp, CrdLst, Nothing)
									'Set the Associated Layer
									CurPln.LayerId = LayTid
									'Set the Closed Flag
									CurPln.Closed = DoClosed
									'Set the Extended Data
									If ImpExt = True Then
										Dim CurDic As New Dictionary(Of String, String)
										For Each CurCol As DataColumn In DatTbl.Columns
											If CurCol.ColumnName.StartsWith("_") = False AndAlso CurCol.ColumnName.EndsWith("_") = False Then
												If Not IsDBNull(CurRow(CurCol.ColumnName)) Then
													CurDic.Add(CurCol.ColumnName, CStr(CurRow(CurCol.ColumnName)))
												End If
											End If
										Next
										SetExtended(CurPln, CurDic, "DSMW_XDATA")
									End If
									LayExt.AddExtents(CurPln.GeometricExtents)
									ObjLst.Add(CurPln.ObjectId)
								End If
							Next
					End Select
					'Transform the Line to Current Projection
					If IsValid(DwgCod) = True AndAlso IsValid(DwgCod2) = True Then
						If DwgCod2.ToUpper <> DwgCod.ToUpper Then
							Using ActPrjBrs As New ProjectX(DwgCod2, DwgCod)
								ActPrjBrs.TransformObjects(ObjLst)
								ActPrjBrs.TransformExtents(LayExt)
							End Using
						End If
					End If
					allext.AddExtents(LayExt)
				End If
			Next
			' allext collects every layer's extents, so the zoom window spans all layers drawn in
			' this call.
			If ZomExt = True Then ZoomWindow(ActEdt(), allext.MinPoint, allext.MaxPoint, 0.05F)
			SetStatus(ActEdt(), "Committing Transaction")
			DoEvents()
			' Nothing drawn in the loop is persisted until this single commit.
			DwgTrn.Commit()
			SetStatus(ActEdt(), "")
			DoEvents()
		End Using
		EchoString(ActEdt(), "DS> Drawing Geometry ... " & Now.Subtract(strt).TotalSeconds.ToString("0.0000 Seconds"), True)
		DoEvents()
	End Sub

	''' <summary>
	''' Returns NaN when the keyword prompt or a follow-up prompt is cancelled or fails; otherwise
	''' the angle is in radians from the X axis, counterclockwise.
	''' </summary>
	Public Function GetDirection(ByVal CurEdt As Editor, ByVal PmtStr As String, Optional ByVal KeyStr As String = "AngOpt") As Double
		GetDirection = Double.NaN
		Dim PrpOpt As New PromptKeywordOptions(vbCrLf & "DS> " & PmtStr & ":")
		PrpOpt.Keywords.Add("Azimuth")
		PrpOpt.Keywords.Add("Bearing")
		PrpOpt.Keywords.Add("Insert")
		PrpOpt.Keywords.Add("Line")
		PrpOpt.Keywords.Add("North")
		PrpOpt.Keywords.Add("Points")
		' The last keyword chosen is stored in the registry under KeyStr and offered as the
		' default the next time.
		PrpOpt.Keywords.Default = RegGetValue("MapWorks", "AppGenSet", KeyStr, "Insert")
		Dim PrpRes As PromptResult = ActEdt().GetKeywords(PrpOpt)
		If PrpRes.Status = PromptStatus.Keyword Or PrpRes.Status = PromptStatus.OK Then
			Select Case PrpRes.StringResult
				Case "Azimuth"
					Dim AziOpt As New PromptStringOptions(vbCrLf & "DS> Azimuth (DDD.MMSS):")
					Dim AziRes As PromptResult = ActEdt.GetString(AziOpt)
					If AziRes.Status = PromptStatus.OK Then GetDirection = Azimuth2Math(Dms2DD(AziRes.StringResult))
				Case "Bearing"
					Dim BrgOpt As New PromptStringOptions(vbCrLf & "DS> Bearing (QDD.MMSS):")
					Dim BrgRes As PromptResult = ActEdt.GetString(BrgOpt)
					If BrgRes.Status = PromptStatus.OK Then GetDirection = Azimuth2Math(BrgQua2Az(BrgRes.StringResult))
				Case "Insert"
					Dim PrpEnt As New PromptEntityOptions(vbCrLf & "DS> Pick North Arrow:")
					PrpEnt.SetRejectMessage("Selection Error !!!")
					PrpEnt.AddAllowedClass(GetType(BlockReference), True)
					PrpEnt.AllowNone = False
					Dim PrpRes2 As PromptEntityResult = ActEdt().GetEntity(PrpEnt)
					If PrpRes2.Status = PromptStatus.OK Then
						Using Dbt As Transaction = ActDbs().TransactionManager.StartTransaction
							Dim BlkRef As BlockReference = PrpRes2.ObjectId.GetObject(OpenMode.ForRead)
							'The Rotation of the Block Reference is in Radian Mathematical Format ... rad
							GetDirection = BlkRef.Rotation
							Dbt.Commit()
						End Using
					End If
				Case "Line"
					Dim LinOpt As New PromptEntityOptions(vbLf & "DS> Select Linear Segment:")
					LinOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
					Dim LinRes As PromptEntityResult = ActEdt.GetEntity(LinOpt)
					If LinRes.Status = PromptStatus.OK Then
						' Starting from the nearest point on the picked segment, the midpoint and
						' an endpoint are snapped, and the direction runs from the midpoint
						' towards that endpoint.
						Dim NpEndPnt As Point3d = GetOsnap(ActEdt(), LinRes.PickedPoint, "_nea", True)
						Dim NpMidPnt As Point3d = GetOsnap(ActEdt(), NpEndPnt, "_mid", True)
						Dim CpEndPnt As Point3d = GetOsnap(ActEdt(), NpEndPnt, "_end", True)
						GetDirection = AngleMath(NpMidPnt, CpEndPnt)
					End If
				Case "North"
					'Just Pick North
					GetDirection = DivideBy(PI, 2) ' North is the Vertical Direction
				Case "Points"
					'Point Angle
					Using DbtPnt As Transaction = ActDbs.TransactionManager.StartTransaction
						Dim FrsPnt As Points.PickPoint = Points.SelectPoint("DS> First Point:", New Point3d)
						If FrsPnt.ValPik = True Then
							Dim ScnPnt As Points.PickPoint = Points.SelectPoint("DS> Second Point:", FrsPnt.PntLoc)
							If ScnPnt.ValPik = True Then
								GetDirection = AngleMath(FrsPnt.PntLoc, ScnPnt.PntLoc)
							End If
						End If
						DbtPnt.Commit()
					End Using
			End Select
			' The keyword is saved even when its follow-up prompt was cancelled and the result
			' stays NaN.
			RegPutValue("MapWorks", "AppGenSet", KeyStr, PrpRes.StringResult)
			EchoString(ActEdt(), String.Format("DS> Direction [{0}r], AZI:[{1}], BRG:[{2}]",
									   GetDirection.ToString("N6"),
									   FmtDmsAng(Math2Azimuth(GetDirection), 0),
									   FmtBearing(Math2Azimuth(GetDirection), 0, 0)), True)
		End If
	End Function

	''' <summary>
	''' SlpVal is a percentage read and written by reference; the result is True only when the
	''' prompt returns OK.
	''' </summary>
	Public Function GetSlope(ByVal CurEdt As Editor, ByVal PmtStr As String, ByRef SlpVal As Double) As Boolean
		GetSlope = False
		Dim SlpStr As String
		SlpStr = ""
		' The prompt shows the current slope three ways; for 50 this gives about 26.565°, 50% and
		' 2:1.
		SlpStr &= (ToDegrees(Atan(DivideBy(SlpVal, 100)))).ToString & "°, "
		SlpStr &= SlpVal.ToString & "%, "
		SlpStr &= MultiplyBy(DivideBy(1, SlpVal), 100).ToString & ":1"
		Dim SlpOpt As New PromptStringOptions(vbCrLf & "DS> " & PmtStr & " (" & SlpStr & "):")
		SlpOpt.DefaultValue = SlpVal.ToString
		SlpOpt.UseDefaultValue = True
		Dim SlpRes As PromptResult = ActEdt.GetString(SlpOpt)
		If SlpRes.Status = PromptStatus.OK Then
			If SlpRes.StringResult.Contains("°") = True Then
				' A degree entry is converted through its tangent, so 45° becomes 100%.
				SlpVal = Tan(Deg2Rad(ToDouble(SlpRes.StringResult.Replace("°", "")))) * 100
			ElseIf SlpRes.StringResult.Contains(":") = True Then
				Dim SplInp As New List(Of String)(SlpRes.StringResult.Split(":"c))
				' A ratio is read as run:rise, so "2:1" gives 1/2*100 = 50%.
				SlpVal = (ToDouble(SplInp.Item(1)) / ToDouble(SplInp.Item(0))) * 100
			ElseIf SlpRes.StringResult.Contains("%") = True Then
				SlpVal = ToDouble(SlpRes.StringResult.Replace("%", ""))
			Else
				' A bare number is taken as a percentage, the same as an entry with a "%" sign.
				SlpVal = ToDouble(SlpRes.StringResult)
			End If
			GetSlope = True
		End If
	End Function

End Module
