Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

' Support members the command modules call (Cmd008a): symbol blocks from shape strings
' (AliCmdUtils, ComPipes, GeoBoreSupport), station leaders (AliCmdUtils), whole numbers (DrwParkMod),
' point lists in order and turned, points along a curve (DrwCmdUtils).

Partial Public Module SupExtBlockRec

#Region "Shape Strings"

    ''' <summary>
    ''' Adds the entities of a symbol, one shape string each:
    ''' "LL,Lay,X1,Y1,X2,Y2" line, "LC,Lay,X,Y,Rad" circle, "PO,Lay,X,Y" point,
    ''' "TA,Lay,X,Y,Tag,Hgt,Jus" attribute (Jus: T/M/B then L/C/R, e.g. BL, TC),
    ''' "WO,CI,Rad,Stp" circular wipeout, a vertex every Stp degrees.
    ''' </summary>
    <Extension()>
    Public Sub AddStrings(ByVal BlkRec As BlockTableRecord, ByVal StrLst As List(Of String))
        For Each ShpStr As String In StrLst
            Dim ShpArr() As String = ShpStr.Split(","c)
            If ShpArr.Length < 3 Then Continue For
            Dim ShpLay As String = ShpArr(1).Trim
            Dim NewEnt As Entity = Nothing
            Select Case ShpArr(0).Trim.ToUpper
                Case "LL"
                    NewEnt = New Line(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0), New Point3d(ShpNum(ShpArr, 4), ShpNum(ShpArr, 5), 0))
                Case "LC"
                    NewEnt = New Circle(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0), Vector3d.ZAxis, ShpNum(ShpArr, 4))
                Case "PO"
                    NewEnt = New DBPoint(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0))
                Case "TA"
                    Dim AtrDef As New AttributeDefinition()
                    AtrDef.SetDatabaseDefaults(BlkRec.Database)
                    AtrDef.Position = New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0)
                    AtrDef.Tag = ShpArr(4).Trim
                    AtrDef.Prompt = ShpArr(4).Trim
                    AtrDef.TextString = ""
                    AtrDef.Height = ShpNum(ShpArr, 5)
                    AtrDef.TextStyleId = BlkRec.Database.Textstyle
                    Dim JusStr As String = If(ShpArr.Length > 6, ShpArr(6).Trim.ToUpper, "BL")
                    If JusStr <> "BL" Then
                        Select Case JusStr.Substring(0, 1)
                            Case "T" : AtrDef.VerticalMode = TextVerticalMode.TextTop
                            Case "M" : AtrDef.VerticalMode = TextVerticalMode.TextVerticalMid
                            Case Else : AtrDef.VerticalMode = TextVerticalMode.TextBottom
                        End Select
                        Select Case JusStr.Substring(JusStr.Length - 1)
                            Case "C" : AtrDef.HorizontalMode = TextHorizontalMode.TextCenter
                            Case "R" : AtrDef.HorizontalMode = TextHorizontalMode.TextRight
                            Case Else : AtrDef.HorizontalMode = TextHorizontalMode.TextLeft
                        End Select
                        AtrDef.AlignmentPoint = AtrDef.Position
                    End If
                    NewEnt = AtrDef
                Case "WO"
                    ' Circular wipeout: its frame is the circle as a polygon
                    Dim RadLen As Double = ShpNum(ShpArr, 2)
                    Dim StpAng As Double = If(ShpArr.Length > 3, ShpNum(ShpArr, 3), 10.0)
                    If StpAng <= 0 Then StpAng = 10.0
                    Dim FrmPts As New Point2dCollection
                    For AngDeg As Double = 0 To 360 - StpAng / 2 Step StpAng
                        FrmPts.Add(New Point2d(RadLen * Math.Cos(AngDeg * Math.PI / 180), RadLen * Math.Sin(AngDeg * Math.PI / 180)))
                    Next
                    FrmPts.Add(FrmPts(0))
                    Dim NewWip As New Wipeout()
                    NewWip.SetFrom(FrmPts, Vector3d.ZAxis)
                    NewEnt = NewWip
                    ShpLay = "0"
            End Select
            If NewEnt Is Nothing Then Continue For
            AddEnt(BlkRec, NewEnt)
            If ShpLay <> "" Then NewEnt.Layer = ShpLay
        Next
    End Sub

    ''' <summary>The number at an index of a shape string (0 when missing or bad).</summary>
    Private Function ShpNum(ByVal ShpArr() As String, ByVal ShpIdx As Integer) As Double
        Dim NumVal As Double = 0
        If ShpIdx < ShpArr.Length Then Double.TryParse(ShpArr(ShpIdx).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, NumVal)
        Return NumVal
    End Function

#End Region

#Region "Leaders"

    ''' <summary>
    ''' Adds a multileader from the labelled point to the text point, with the text there in the
    ''' drawing's text size
    ''' </summary>
    <Extension()>
    Public Function AddMleader(ByVal BlkRec As BlockTableRecord, ByVal TipPnt As Point3d, ByVal TxtPnt As Point3d, ByVal TxtStr As String) As ObjectId
        Dim NewMld As New MLeader()
        NewMld.SetDatabaseDefaults(BlkRec.Database)
        Dim LinIdx As Integer = NewMld.AddLeaderLine(TipPnt)
        NewMld.AddLastVertex(LinIdx, TxtPnt)
        Dim NewMtx As New MText()
        NewMtx.SetDatabaseDefaults(BlkRec.Database)
        NewMtx.Location = TxtPnt
        NewMtx.TextHeight = BlkRec.Database.Textsize
        NewMtx.TextStyleId = BlkRec.Database.Textstyle
        NewMtx.Attachment = If(TxtPnt.X < TipPnt.X, AttachmentPoint.MiddleRight, AttachmentPoint.MiddleLeft)
        NewMtx.Contents = TxtStr
        NewMld.ContentType = ContentType.MTextContent
        NewMld.MText = NewMtx
        Return AddEnt(BlkRec, NewMld)
    End Function

#End Region

End Module

Partial Public Module SupGenDouble

#Region "Whole Numbers"

    ''' <summary>Rounds to the nearest whole number, halves away from zero.</summary>
    Public Function ToInteger(ByVal DblVal As Double) As Integer
        Return CInt(Math.Round(DblVal, MidpointRounding.AwayFromZero))
    End Function

#End Region

End Module

Partial Public Module SupExtTable

#Region "Layout"

    ''' <summary>
    ''' Lays out a new table: a title row, a header row with the column names and one data row,
    ''' columns as wide as their width in text heights, data cells aligned per column
    ''' </summary>
    Public Sub Initialize(ByVal WrkTbl As Table, ByVal TblTit As String, ByVal ColLst As List(Of TableColumn))
        Dim WrkDbs As Database = If(WrkTbl.Database, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
        Dim TxtHgt As Double = WrkDbs.Textsize
        WrkTbl.SetDatabaseDefaults(WrkDbs)
        WrkTbl.SetSize(3, Math.Max(ColLst.Count, 1))
        WrkTbl.Rows(0).Style = "_TITLE"
        WrkTbl.Rows(1).Style = "_HEADER"
        WrkTbl.Rows(2).Style = "_DATA"
        For RowIdx As Integer = 0 To 2
            WrkTbl.Rows(RowIdx).Height = TxtHgt * 2
        Next
        WrkTbl.Cells(0, 0).Value = TblTit
        WrkTbl.Cells(0, 0).TextHeight = TxtHgt * 1.5
        For ColIdx As Integer = 0 To ColLst.Count - 1
            WrkTbl.Columns(ColIdx).Name = ColLst(ColIdx).ColNam
            WrkTbl.Columns(ColIdx).Width = ColLst(ColIdx).ColWid * TxtHgt
            WrkTbl.Cells(1, ColIdx).Value = ColLst(ColIdx).ColNam
            WrkTbl.Cells(1, ColIdx).TextHeight = TxtHgt
            WrkTbl.Cells(2, ColIdx).TextHeight = TxtHgt
            WrkTbl.Cells(2, ColIdx).Alignment = ColLst(ColIdx).ColAli
        Next
    End Sub

#End Region

End Module

Partial Public Module SupExtColorAcd

#Region "Fixed Colours"

    ''' <summary>The colour that follows the layer (index 256).</summary>
    Public Function ByLayerColor() As Teigha.Colors.Color
        Return Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
    End Function

#End Region

End Module

Partial Public Module SupExtPoint3d

#Region "Point Lists"

    ''' <summary>A copy of the points in order of X, then Y (then Z).</summary>
    <Extension()>
    Public Function Ordered(ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        RetLst.Sort(AddressOf Point3dByXY)
        Return RetLst
    End Function

    ''' <summary>
    ''' A copy of the points turned about a base point by an angle in degrees, clockwise like an
    ''' azimuth (90 turns north into east); elevations are kept.
    ''' </summary>
    <Extension()>
    Public Function Rotated(ByVal PntLst As List(Of Point3d), ByVal BasPnt As Point3d, ByVal AngDeg As Double) As List(Of Point3d)
        Dim AngRad As Double = -AngDeg * Math.PI / 180.0
        Dim BasFlt As New Point3d(BasPnt.X, BasPnt.Y, 0)
        Dim RetLst As New List(Of Point3d)
        For Each CurPnt As Point3d In PntLst
            Dim RotPnt As Point3d = New Point3d(CurPnt.X, CurPnt.Y, 0).RotateBy(AngRad, Vector3d.ZAxis, BasFlt)
            RetLst.Add(New Point3d(RotPnt.X, RotPnt.Y, CurPnt.Z))
        Next
        Return RetLst
    End Function

#End Region

End Module

Partial Public Module SupExtCurve

#Region "Points Along"

    ''' <summary>The points of a curve at each distance along it from its start, in list order.</summary>
    <Extension()>
    Public Function PointsAtDist(ByVal WrkCrv As Curve, ByVal DstLst As List(Of Double)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        For Each CurDst As Double In DstLst
            RetLst.Add(WrkCrv.GetPointAtDist(CurDst))
        Next
        Return RetLst
    End Function

#End Region

End Module
