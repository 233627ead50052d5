' Fetches terrain elevations for geographic points from one of three web services, or builds
' elevation points from downloaded terrain image tiles. The provider is chosen at construction.
' ElevAtPoint and ElevAtPoints build a query URL for that provider, pass it through WebProcess,
' and pull the numbers out of the returned XML. The batch method sends up to 50 points per request
' to Bing or Google, and makes one request per point for USGS. TilePoints ignores the provider: it
' caches PNG tiles on disk, decodes each pixel into a height, and also fills MeshData when Index
' was set beforehand.
Imports System.Drawing
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class ComWebElev
	Public Enum WebProvider
		None = 0
		Bing = 1
		Google = 2
		USGS = 3
	End Enum
	''' <summary>
	''' Holds the provider passed to the constructor. With None, ElevAtPoint returns Double.MinValue
	''' and ElevAtPoints returns an empty list.
	''' </summary>
	Private _ProIdv As Integer
	Private _ApiKey As String = ""
	Public Property ApiKey() As String
		Get
			Return Me._ApiKey
		End Get
		Set(ByVal value As String)
			Me._ApiKey = value
		End Set
	End Property
	Public Function ElevAtPoint(ByVal GeoPnt As Point3d) As Double
		' Double.MinValue is the failure result for a missing Bing key, an unmatched provider or
		' an empty response.
		Dim RetVal As Double = Double.MinValue
		Select Case Me._ProIdv
			Case WebProvider.Bing
				If Me._ApiKey.IsValid Then
					Dim QryStr As String = "http://dev.virtualearth.net/REST/v1/Elevation/List?points=[y],[x]&output=xml&key=" & Me._ApiKey
					' Invariant culture keeps a period as the decimal mark whatever the machine
					' locale, so the URL parses the same everywhere.
					QryStr = QryStr.Replace("[x]", GeoPnt.X.ToString(System.Globalization.CultureInfo.InvariantCulture))
					QryStr = QryStr.Replace("[y]", GeoPnt.Y.ToString(System.Globalization.CultureInfo.InvariantCulture))
					Dim ResStr As String = Me.WebProcess(QryStr)
					' Both tags are part of the markers, so only the text of the single value
					' returned for one point is extracted.
					If ResStr.IsValid Then RetVal = ToDouble(Extract(ResStr, "<Elevations><int>", "</int></Elevations>"))
				End If
			Case WebProvider.Google
				Dim QryStr As String = "https://maps.googleapis.com/maps/api/elevation/xml?locations=[y],[x]"
				' Google accepts a request without a key, whereas the Bing branch sends nothing
				' and leaves the failure value when no key is set.
				If Me._ApiKey.IsValid Then QryStr &= "&key=" & Me._ApiKey
				QryStr = QryStr.Replace("[x]", GeoPnt.X.ToString(System.Globalization.CultureInfo.InvariantCulture))
				QryStr = QryStr.Replace("[y]", GeoPnt.Y.ToString(System.Globalization.CultureInfo.InvariantCulture))
				Dim ResStr As String = Me.WebProcess(QryStr)
				If ResStr.IsValid Then RetVal = ToDouble(Extract(ResStr, "<elevation>", "</elevation>"))
			Case WebProvider.USGS
				Dim QryStr As String = "http://nationalmap.gov/epqs/pqs.php?x=[x]&y=[y]&units=Meters&output=xml"
				QryStr = QryStr.Replace("[x]", GeoPnt.X.ToString(System.Globalization.CultureInfo.InvariantCulture))
				QryStr = QryStr.Replace("[y]", GeoPnt.Y.ToString(System.Globalization.CultureInfo.InvariantCulture))
				Dim ResStr As String = Me.WebProcess(QryStr)
				If ResStr.IsValid Then RetVal = ToDouble(Extract(ResStr, "<Elevation>", "</Elevation>"))
		End Select
		Return RetVal
	End Function
	''' <summary>
	''' Returns one elevation per input point in the same order, or an empty list when fewer values
	''' came back than points were sent.
	''' </summary>
	Public Function ElevAtPoints(ByVal GeoPts As List(Of Point3d)) As List(Of Double)
		Dim RetVal As New List(Of Double)
		Select Case Me._ProIdv
			Case WebProvider.Bing
				If Me._ApiKey.IsValid Then
					Dim MaxQty As Integer = 50
					Dim StrInt As Integer = 0
					Dim EndInt As Integer = MaxQty - 1
					' Progress counts requests, not points. For example, 120 points make
					' Ceiling(120/50)=3 steps, covering indices 0–49, 50–99 and 100–119.
					ProgressInit(ActEdt, "Evaluating: ", CLng(Math.Ceiling(GeoPts.Count / MaxQty)))
					Do While StrInt < GeoPts.Count
						' Clamps the final batch so the loop never indexes past the end of the
						' list.
						If EndInt > GeoPts.Count - 1 Then EndInt = GeoPts.Count - 1
						Dim PntSel As String = ""
						For I As Integer = StrInt To EndInt
							PntSel &= IIf(PntSel.Length <> 0, ",", "")
							PntSel &= GeoPts(I).Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & GeoPts(I).X.ToString(System.Globalization.CultureInfo.InvariantCulture)
						Next
						Dim QryStr As String = "http://dev.virtualearth.net/REST/v1/Elevation/List?points=" & PntSel & "&output=xml&key=" & Me._ApiKey
						Dim ResStr As String = Me.WebProcess(QryStr)
						If ResStr.IsValid Then
							Dim ResSel As String = Extract(ResStr, "<Elevations>", "</Elevations>")
							' Turns the run of int elements into a ¦-separated list, so Split
							' yields one string per elevation.
							ResSel = ResSel.Replace("</int><int>", "¦")
							ResSel = ResSel.Replace("<int>", "")
							ResSel = ResSel.Replace("</int>", "")
							Dim ResLst As New List(Of String)(ResSel.Split("¦"c))
							For Each StrVal As String In ResLst
								RetVal.Add(ToDouble(StrVal))
							Next
						End If
						ProgressBump(ActEdt)
						' Both bounds move together. A failed request adds no values, which later
						' makes the count check empty the whole result.
						StrInt += MaxQty : EndInt += MaxQty
					Loop
					ProgressStop(ActEdt)
				End If
			Case WebProvider.Google
				Dim MaxQty As Integer = 50
				Dim StrInt As Integer = 0
				Dim EndInt As Integer = MaxQty - 1
				ProgressInit(ActEdt, "Evaluating: ", CLng(Math.Ceiling(GeoPts.Count / MaxQty)))
				Do While StrInt < GeoPts.Count
					If EndInt > GeoPts.Count - 1 Then EndInt = GeoPts.Count - 1
					Dim PntSel As String = ""
					For I As Integer = StrInt To EndInt
						' Google separates points with a pipe, while Bing uses a comma between
						' them.
						PntSel &= IIf(PntSel.Length <> 0, "|", "")
						PntSel &= GeoPts(I).Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & GeoPts(I).X.ToString(System.Globalization.CultureInfo.InvariantCulture)
					Next
					Dim QryStr As String = "https://maps.googleapis.com/maps/api/elevation/xml?locations=" & PntSel & "&sensor=false"
					If Me._ApiKey.IsValid Then QryStr &= "&key=" & Me._ApiKey
					Dim ResStr As String = Me.WebProcess(QryStr)
					If ResStr.IsValid Then
						Dim XmlDoc As New System.Xml.XmlDocument
						' With no resolver, the parser will not fetch any external resource that
						' the response refers to.
						XmlDoc.XmlResolver = Nothing
						XmlDoc.LoadXml(ResStr)
						Dim XmlSet As System.Xml.XmlNodeList = XmlDoc.DocumentElement.ChildNodes
						For Each XmlIdv As System.Xml.XmlNode In XmlSet
							' Only result children carry an elevation, so status and other nodes
							' are skipped; the name is compared case-insensitively.
							If XmlIdv.Name.ToUpper = "RESULT" Then
								RetVal.Add(ToDouble(XmlIdv("elevation").InnerText))
							End If
						Next
					End If
					ProgressBump(ActEdt)
					StrInt += MaxQty : EndInt += MaxQty
				Loop
				ProgressStop(ActEdt)
			Case WebProvider.USGS
				ProgressInit(ActEdt, "Evaluating: ", GeoPts.Count)
				For Each GeoPnt As Point3d In GeoPts
					' A failed point contributes Double.MinValue rather than nothing, so the USGS
					' path keeps one entry per input point.
					RetVal.Add(Me.ElevAtPoint(GeoPnt))
					ProgressBump(ActEdt)
				Next
				ProgressStop(ActEdt)
		End Select
		' Callers get either a value for every point or an empty list, never a partial list whose
		' indices no longer line up with the input.
		If RetVal.Count < GeoPts.Count Then RetVal.Clear()
		Return RetVal
	End Function
	''' <summary>
	''' When True, TilePoints also builds a mesh index into _BldLst, so it has to be set before that
	''' call.
	''' </summary>
	Private _BldInd As Boolean = False
	Private _BldLst As New List(Of Integer)
	Public Property Index() As Boolean
		Get
			Return Me._BldInd
		End Get
		Set(ByVal value As Boolean)
			Me._BldInd = value
		End Set
	End Property
	Public ReadOnly Property MeshData() As List(Of Integer)
		Get
			Return Me._BldLst
		End Get
	End Property
	Public Sub New(ByVal ProIdv As WebProvider)
		Me._ProIdv = ProIdv
	End Sub
	Public Sub New(ByVal ProIdv As WebProvider, ByVal UseKey As String)
		Me._ProIdv = ProIdv : Me._ApiKey = UseKey
	End Sub
#Region "Tile Surface"
	Public Function TilePoints(ByVal GeoExt As Extents3d, Optional ByVal ZomLev As Integer = 14) As List(Of Point3d)
		Dim RetVal As New List(Of Point3d)
		' Tiles are cached in this folder and reused, so a tile is downloaded only when its file
		' is missing.
		Dim StrFol As String = MapDefault.GenWebFol
		System.IO.Directory.CreateDirectory(StrFol)
		Dim RowCol As Project.RowColWind = Project.TileWindow(GeoExt, ZomLev)
		For FillRow As Integer = RowCol.RowMin To RowCol.RowMax
			For FillCol As Integer = RowCol.ColMin To RowCol.ColMax
				' The file name carries zoom, column and row, so tiles from different zoom levels
				' never overwrite each other.
				Dim StrFil As String = IO.Path.Combine(StrFol, "ZEN-" & CStr(ZomLev) & "-" & CStr(FillCol) & "-" & CStr(FillRow) & ".png")
				If Not IO.File.Exists(StrFil) Then
					Using ImgTil As Net.HttpWebResponse = CType(CType(Net.WebRequest.Create("http://s3.amazonaws.com/elevation-tiles-prod/terrarium/" & CStr(ZomLev) & "/" & CStr(FillCol) & "/" & CStr(FillRow) & ".png"), Net.HttpWebRequest).GetResponse, Net.HttpWebResponse)
						Using ImgElv As Image = Image.FromStream(ImgTil.GetResponseStream)
							ImgElv.Save(StrFil)
						End Using
						ImgTil.Close()
					End Using
				End If
				If System.IO.File.Exists(StrFil) Then
					Using BmpTil As Bitmap = CType(Image.FromFile(StrFil), Bitmap)
					' This tile's corner and its diagonal neighbour's corner bound the tile. Each
					' pixel step is the span divided by the bitmap's pixel count.
					Dim OrgPnt As Point3d = Project.TileCoordinates(FillCol + 0, FillRow + 0, ZomLev)
					Dim EndPnt As Point3d = Project.TileCoordinates(FillCol + 1, FillRow + 1, ZomLev)
					Dim ColInc As Double = (EndPnt.X - OrgPnt.X) / BmpTil.Width.ToDouble
					Dim RowInc As Double = (OrgPnt.Y - EndPnt.Y) / BmpTil.Height.ToDouble
					Dim GeoPnt As New Point3d
					Dim TilElv As Double = 0
					Dim TilEas As Double = 0
					Dim PixClr As Color
					Dim TilNrt As Double = OrgPnt.Y
					' Northing starts at the tile's top edge and drops by RowInc per row. Easting
					' restarts at the west edge for every row.
					For RowNum As Integer = 0 To BmpTil.Height - 1
						TilEas = OrgPnt.X
						For ColNum As Integer = 0 To BmpTil.Width - 1
							PixClr = BmpTil.GetPixel(ColNum, RowNum)
							' Worked value: R=128, G=10, B=128 gives 32768+10+0.5-32768 = 10.5.
							TilElv = (PixClr.R * 256 + PixClr.G) + (PixClr.B / 256) - 32768
							GeoPnt = New Point3d(TilEas, TilNrt, TilElv)
							If GeoExt.Encloses(GeoPnt, True) Then RetVal.Add(New Point3d(TilEas, TilNrt, TilElv))
							TilEas += ColInc
						Next
						TilNrt -= RowInc
					Next
					End Using
				End If
			Next
		Next
		If Me._BldInd = True Then
			' The mesh is built on a scaled copy, so the returned points keep their original
			' coordinates.
			Dim SclPts As New List(Of Point3d)(RetVal.ToArray)
			SclPts = SclPts.Scaled(100000)
			Me._BldLst = SclPts.MeshIndex
		End If
		Return RetVal
	End Function
#End Region
	''' <summary>
	''' Any exception, from the network or the read, is swallowed and returns an empty string;
	''' callers treat that as no data.
	''' </summary>
	Private Function WebProcess(ByVal QryStr As String) As String
		Dim RetVal As String = String.Empty
		Try
			Dim WebRes As Net.WebResponse = CType(Net.WebRequest.Create(QryStr), Net.HttpWebRequest).GetResponse
			Dim RdrStr As New System.IO.StreamReader(WebRes.GetResponseStream)
			RetVal = RdrStr.ReadToEnd() : RdrStr.Close()
		Catch ExcErr As Exception
		End Try
		Return RetVal
	End Function
End Class
