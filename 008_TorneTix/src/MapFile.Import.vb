' Turns parts of a KML document into drawing entities. Colour strings in alpha-blue-green-red hex
' order become packed RGB values or Teigha colours. Placemark geometry becomes a lightweight
' polyline or a point on a given layer, and a line style sets width and colour on such a polyline
' through Gei2Color. An HTML table in a description is split into rows of pipe-joined cells. The
' helpers share no state, and WorldFile only groups raster placement values and corner points.
Imports System.Math
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Xml

Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.DatabaseServices

Imports TorneTix.LASlib
Imports Projections45

Partial Public Class MapFile

    ''' <summary>
    ''' The six doubles follow world-file line order (x pixel size, y rotation, x rotation, y pixel
    ''' size, upper-left x, upper-left y), and the four points hold the image corners.
    ''' </summary>
    Public Structure WorldFile
        Dim HorSiz As Double    'X Pixel Size
        Dim VerRot As Double    'Y Rotation
        Dim HorRot As Double    'X Rotation
        Dim VerSiz As Double    'Y Pixel Size
        Dim UlcHor As Double    'Upper Left Corner X Coordinate
        Dim UlcVer As Double    'Upper Left Corner Y Coordinate
        Dim ValRes As Boolean   'Valid Response
        Dim LlcPnt As Point3d   'Lower Left Corner
        Dim UlcPnt As Point3d   'Upper Left Corner
        Dim UrcPnt As Point3d   'Upper Right Corner
        Dim LrcPnt As Point3d   'Lower Right Corner
    End Structure

    ''' <summary>
    ''' Needs exactly eight hex digits in aabbggrr order, and any other length returns 0. Alpha is
    ''' parsed but dropped; "ff0000ff" gives red 255, so RGB packs it as 255.
    ''' </summary>
    Private Function GeiColor(ByVal GeiStr As String) As Long
        Dim RgbVal As Long = 0
        If (GeiStr.Length = 8) Then
            Dim ClrStr As String = GeiStr.ToUpper
            Dim Alf As Integer = CInt("&H" & ClrStr.Substring(0, 2))
            Dim Blu As Integer = CInt("&H" & ClrStr.Substring(2, 2))
            Dim Grn As Integer = CInt("&H" & ClrStr.Substring(4, 2))
            Dim Red As Integer = CInt("&H" & ClrStr.Substring(6, 2))
            RgbVal = RGB(Red, Grn, Blu)
        End If
        Return RgbVal
    End Function

    ''' <summary>
    ''' Parses the same way as GeiColor, but a wrong length yields black instead of 0.
    ''' </summary>
    Private Function Gei2Color(ByVal GeiStr As String) As Color
        Dim ClrBas As Color = Color.FromRgb(0, 0, 0)
        If (GeiStr.Length = 8) Then
            Dim ClrStr As String = GeiStr.ToUpper
            Dim Alf As Integer = CInt("&H" & ClrStr.Substring(0, 2))
            Dim Blu As Integer = CInt("&H" & ClrStr.Substring(2, 2))
            Dim Grn As Integer = CInt("&H" & ClrStr.Substring(4, 2))
            Dim Red As Integer = CInt("&H" & ClrStr.Substring(6, 2))
            ClrBas = Color.FromRgb(CByte(Red), CByte(Grn), CByte(Blu))
        End If
        Return ClrBas
    End Function

    ''' <summary>
    ''' Each child that gives two or more vertices builds a new polyline that replaces the previous
    ''' one, so the last such child wins; Nothing is returned when none qualifies.
    ''' </summary>
    Private Function KmlPolyline(ByVal SubNod As XmlNode, ByVal LayOid As ObjectId, ByVal OvrElv As Double, Optional StyNam As String = "") As Polyline
        Dim PlnObj As Polyline = Nothing
        Dim PrcNod As XmlNode
        For Each PrcNod In SubNod.ChildNodes
            Dim VrtLst As New List(Of Point3d)
            Dim SubVls As XmlNode
            Select Case PrcNod.LocalName
                Case "coordinates"
                    VrtLst = SupExtPoint3d.PntParseStr(PrcNod.InnerText.Trim, "X,Y,Z")
                Case "outerBoundaryIs", "innerBoundaryIs"
                    ' A boundary child must contain a LinearRing with a coordinates element.
                    Dim BndLin As XmlElement = PrcNod("LinearRing")
                    Dim CrdNod As XmlElement = BndLin("coordinates")
                    VrtLst = SupExtPoint3d.PntParseStr(CrdNod.InnerText.Trim, "X,Y,Z")
            End Select
            If VrtLst.Count > 1 Then
                PlnObj = New Polyline(VrtLst.Count)
                PlnObj.SetDatabaseDefaults()
                For VtxExp = 0 To VrtLst.Count - 1
                    Dim VrtPnt As Point3d = VrtLst(VtxExp)
                    PlnObj.AddVertexAt(VtxExp, New Point2d(VrtPnt.X, VrtPnt.Y), 0, 0, 0)
                Next
                ' Double.MinValue means there is no override, and the elevation comes from the
                ' first vertex's Z.
                PlnObj.Elevation = IIf(OvrElv > Double.MinValue, OvrElv, VrtLst(0).Z)
                PlnObj.Plinegen = True
                PlnObj.LayerId = LayOid
                ' Colour index 256 is ByLayer.
                PlnObj.ColorIndex = 256
            End If
        Next
        Return PlnObj
    End Function

    ''' <summary>
    ''' Only LineStyle width and colour are read. Width is scaled by the insertion units (feet ×1,
    ''' meters ×0.3, yards ×1/3), so "2" in a metre drawing gives 0.6; other units leave the width
    ''' unchanged.
    ''' </summary>
    Private Sub KmlPolyStyle(ByRef PlnObj As Polyline, ByVal StyNod As XmlNode, ByVal InsUni As Integer)
        For Each SubNod As XmlNode In StyNod.ChildNodes
            Select Case SubNod.LocalName.ToUpper
                Case "LINESTYLE"
                    Dim SubChd As XmlNode
                    For Each SubChd In SubNod.ChildNodes
                        Select Case SubChd.LocalName.ToUpper
                            Case "WIDTH" : Select Case InsUni
                                    Case GetInsUnits.InUSFeet : PlnObj.ConstantWidth = Val(SubChd.InnerText) * 1.0
                                    Case GetInsUnits.InMeters : PlnObj.ConstantWidth = Val(SubChd.InnerText) * 0.3
                                    Case GetInsUnits.InYards : PlnObj.ConstantWidth = Val(SubChd.InnerText) * (1.0 / 3.0)
                                End Select
                            Case "COLOR" : PlnObj.Color = Gei2Color(SubChd.InnerText)
                        End Select
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Coordinates read "lon,lat[,alt]", with lon as X and lat as Y; the altitude is parsed, but
    ''' the point is placed at Z 0.
    ''' </summary>
    Private Function KmlPoint(ByVal SubNod As XmlNode, ByVal LayOid As ObjectId) As DBPoint
        Dim PntObj As DBPoint
        Dim CrdNod As XmlElement = SubNod("coordinates")
        Dim CrdStr As String = CrdNod.InnerText.Trim
        Dim CrdLst As New List(Of String)(CrdStr.Split(CChar(",")))
        Dim VrtLon As Double = CDbl(CrdLst(0))
        Dim VrtALt As Double, VrtLat As Double = CDbl(CrdLst(1))
        If CrdLst.Count > 2 Then VrtALt = CDbl(CrdLst(2))
        Dim PntSet As New Point3d(VrtLon, VrtLat, 0.0)
        PntObj = New DBPoint(PntSet)
        PntObj.SetDatabaseDefaults()
        PntObj.LayerId = LayOid
        PntObj.ColorIndex = 256
        Return PntObj
    End Function

    ''' <summary>
    ''' Text between a '&gt;' and the next '&lt;' becomes a cell only when the preceding tag is
    ''' exactly "&lt;td&gt;", and a row closes when the tag after "&lt;/tr&gt;" is reached.
    ''' "&lt;table&gt;&lt;tr&gt;&lt;td&gt;A&lt;/td&gt;&lt;td&gt;B&lt;/td&gt;&lt;/tr&gt;&lt;/table&gt;"
    ''' gives ["A|B"], while empty cells and attributed tags add nothing.
    ''' </summary>
    Private Function KmlTable(ByVal PrcStr As String) As List(Of String)
        Dim TblLst As New List(Of String)
        Dim RowStr As String = ""
        Dim PrvTag As String = ""
        Dim NdxSta As Integer = 0
        Dim PrcInd As Integer = 0
        Dim TagStr As String
        Dim TagEnd As Integer
        Do
            PrcInd = PrcStr.IndexOf("<", PrcInd)
            If PrcInd > -1 Then
                ' PrcInd > NdxSta + 1 requires at least one character after the last '>'.
                If PrcInd > NdxSta + 1 And PrvTag = "<td>" Then
                    '=> Data Column
                    RowStr &= IIf(SupExtStrings.IsValid(RowStr), "|", "")
                    RowStr &= PrcStr.Substring(NdxSta + 1, PrcInd - NdxSta - 1)
                End If
                If PrvTag = "</tr>" Then
                    '=> End of Row
                    TblLst.Add(RowStr) : RowStr = ""
                End If
                TagEnd = PrcStr.IndexOf(">", PrcInd)
                TagStr = PrcStr.Substring(PrcInd, TagEnd - PrcInd + 1)
                PrvTag = TagStr
                PrcInd = TagEnd
                NdxSta = TagEnd
            End If
        Loop Until PrcInd = -1
        Return TblLst
    End Function

End Class
