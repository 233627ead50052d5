' A drawable overrule that adds grade and station graphics to arcs, lines, faces, polylines and 3D
' polylines. Shared flags choose the classes and the graphics, so setting them through any
' instance affects all of them. WorldDraw reads the flags on every draw, takes vertices from
' SupExtFigures and measures each segment. It colours segments through RangeColor and places
' labels through DrawText, which sizes text with ExtentsBox from Support. Colouring by grade
' replaces the base drawing and needs both DrwSegCol and a non-empty DrwSlpDic.
Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.GraphicsInterface

''' <summary>
''' The flags form two tiers: DrwVtxTic, DrwVtxSta and DrwVtxElv act only under DrwVtxLbl, and
''' DrwSegGrd, DrwSegDis and DrwSegArr act only under DrwSegLbl.
''' </summary>
Public Class RegenOverrule
    Inherits DrawableOverrule

    ''' <summary>
    ''' Shared backing fields hold one setting for the whole process.
    ''' </summary>
    Private Shared PrcArc As Boolean = False
    Public Property PrcArcObj() As Boolean
        Get
            Return PrcArc
        End Get
        Set(ByVal Value As Boolean)
            PrcArc = Value
        End Set
    End Property

    Private Shared PrcLin As Boolean = False
    Public Property PrcLinObj() As Boolean
        Get
            Return PrcLin
        End Get
        Set(ByVal Value As Boolean)
            PrcLin = Value
        End Set
    End Property

    Private Shared PrcFac As Boolean = False
    Public Property PrcFacObj() As Boolean
        Get
            Return PrcFac
        End Get
        Set(ByVal Value As Boolean)
            PrcFac = Value
        End Set
    End Property

    Private Shared PrcFea As Boolean = False
    Public Property PrcFeaObj() As Boolean
        Get
            Return PrcFea
        End Get
        Set(ByVal Value As Boolean)
            PrcFea = Value
        End Set
    End Property

    Private Shared PrcPln As Boolean = False
    Public Property PrcPlnObj() As Boolean
        Get
            Return PrcPln
        End Get
        Set(ByVal Value As Boolean)
            PrcPln = Value
        End Set
    End Property

    Private Shared PrcPl3 As Boolean = False
    Public Property PrcPl3Obj() As Boolean
        Get
            Return PrcPl3
        End Get
        Set(ByVal Value As Boolean)
            PrcPl3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Has effect only together with a non-empty DrwSlpDic.
    ''' </summary>
    Private Shared SegCol As Boolean = False
    Public Property DrwSegCol() As Boolean
        Get
            Return SegCol
        End Get
        Set(ByVal Value As Boolean)
            SegCol = Value
        End Set
    End Property

    Private Shared SegLbl As Boolean = False
    Public Property DrwSegLbl() As Boolean
        Get
            Return SegLbl
        End Get
        Set(ByVal Value As Boolean)
            SegLbl = Value
        End Set
    End Property

    Private Shared SegArr As Boolean = False
    Public Property DrwSegArr() As Boolean
        Get
            Return SegArr
        End Get
        Set(ByVal Value As Boolean)
            SegArr = Value
        End Set
    End Property

    Private Shared SegGrd As Boolean = False
    Public Property DrwSegGrd() As Boolean
        Get
            Return SegGrd
        End Get
        Set(ByVal Value As Boolean)
            SegGrd = Value
        End Set
    End Property

    Private Shared SegDis As Boolean = False
    Public Property DrwSegDis() As Boolean
        Get
            Return SegDis
        End Get
        Set(ByVal Value As Boolean)
            SegDis = Value
        End Set
    End Property

    ''' <summary>
    ''' Keys are absolute grade thresholds in percent, and values are segment colours. It starts as
    ''' Nothing, which keeps colouring off.
    ''' </summary>
    Private Shared SlpDic As Dictionary(Of Double, System.Drawing.Color)
    Public Property DrwSlpDic() As Dictionary(Of Double, System.Drawing.Color)
        Get
            Return SlpDic
        End Get
        Set(ByVal Value As Dictionary(Of Double, System.Drawing.Color))
            SlpDic = Value
        End Set
    End Property

    Private Shared VtxLbl As Boolean = False
    Public Property DrwVtxLbl() As Boolean
        Get
            Return VtxLbl
        End Get
        Set(ByVal Value As Boolean)
            VtxLbl = Value
        End Set
    End Property
    Private Shared VtxTic As Boolean = False
    Public Property DrwVtxTic() As Boolean
        Get
            Return VtxTic
        End Get
        Set(ByVal Value As Boolean)
            VtxTic = Value
        End Set
    End Property
    Private Shared VtxSta As Boolean = False
    Public Property DrwVtxSta() As Boolean
        Get
            Return VtxSta
        End Get
        Set(ByVal Value As Boolean)
            VtxSta = Value
        End Set
    End Property
    Private Shared VtxElv As Boolean = False
    Public Property DrwVtxElv() As Boolean
        Get
            Return VtxElv
        End Get
        Set(ByVal Value As Boolean)
            VtxElv = Value
        End Set
    End Property

    ''' <summary>
    ''' Draws the entity, then what the flags ask for along its vertices: each segment in the colour
    ''' of its grade (DrwSlpDic, in place of the entity's own colour), labelled with its grade and
    ''' length and an arrow down the slope; each vertex with a tick, its station from the first vertex
    ''' (in the alignment station format) and its elevation. A class whose flag is off gets nothing
    ''' more: Polyline3d keeps the overrule for its linetype display.
    ''' </summary>
    Public Overrides Function WorldDraw(ByVal drawable As Drawable, ByVal wd As WorldDraw) As Boolean
        ' A drawable that is not an entity gets only the base drawing.
        Dim WrkEnt As Entity = TryCast(drawable, Entity)
        Dim PrcObj As Boolean = (TypeOf WrkEnt Is Arc AndAlso PrcArc) OrElse (TypeOf WrkEnt Is Line AndAlso PrcLin) OrElse (TypeOf WrkEnt Is Face AndAlso PrcFac) OrElse
                                (TypeOf WrkEnt Is Polyline AndAlso PrcPln) OrElse (TypeOf WrkEnt Is Polyline3d AndAlso PrcPl3)
        Dim UseCol As Boolean = PrcObj AndAlso SegCol AndAlso SlpDic IsNot Nothing AndAlso SlpDic.Count > 0
        ' Skipping the base drawing keeps the entity from appearing twice beneath the coloured
        ' segments drawn below.
        If Not UseCol Then MyBase.WorldDraw(drawable, wd)
        If Not PrcObj Then Return True
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(WrkEnt)
        ' Faces, and closed figures whose list does not repeat the first point, get a closing
        ' segment. A closed polyline with 4 vertices has 4 segments, while an open one has 3.
        Dim SegCnt As Integer = If(TypeOf WrkEnt Is Face OrElse (SupExtEntity.IsClosed(WrkEnt) AndAlso Not Vertex3dList.IsClosed(VtxLst)), VtxLst.Count, VtxLst.Count - 1)
        ' Every label offset and arrow size is a multiple of the current editor text size.
        Dim TxtSty As New TextStyle With {.TextSize = SupExtEditor.TextSize(SupExtEditor.ActEdt())}
        Dim TxtHgt As Double = TxtSty.TextSize
        Dim StaVal As Double = 0
        ' The colour is captured before the loop, because colouring overwrites the trait for each
        ' segment.
        Dim EntClr As EntityColor = wd.SubEntityTraits.TrueColor
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            ' Fewer than two distinct vertices draw nothing extra, which also keeps VtxIdx - 1
            ' from going below zero.
            If SegCnt < 1 Then Exit For
            ' Mod wraps the closing segment back to the first vertex.
            Dim BegPnt As Point3d = VtxLst(VtxIdx).Point, EndPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
            ' The last vertex of an open figure takes the direction of the segment ending there.
            Dim SegAzi As Double = If(VtxIdx < SegCnt, SupGenMath.Azimuth(BegPnt, EndPnt), SupGenMath.Azimuth(VtxLst(VtxIdx - 1).Point, BegPnt))
            If VtxLbl Then
                ' In the figure's own colour, not the last segment's.
                If UseCol Then wd.SubEntityTraits.TrueColor = EntClr
                ' The tick is one text height long, across the segment direction.
                If VtxTic Then wd.Geometry.WorldLine(SupGenMath.PntPolar(BegPnt, SegAzi - 90, TxtHgt / 2), SupGenMath.PntPolar(BegPnt, SegAzi + 90, TxtHgt / 2))
                ' The station is the running sum of earlier segment lengths: lengths 10 and 15
                ' give 0, 10 and 25.
                If VtxSta Then DrawText(wd, SupGenMath.PntPolar(BegPnt, SegAzi - 90, TxtHgt * 1.5), SegAzi, TxtSty, StaVal.ToString(Alignments.StationFormat(ObjectId.Null)))
                If VtxElv Then DrawText(wd, SupGenMath.PntPolar(BegPnt, SegAzi + 90, TxtHgt * 1.5), SegAzi, TxtSty, BegPnt.Z.ToString("0.000"))
            End If
            If VtxIdx < SegCnt Then
                ' An arc segment (bulge) is drawn through its middle point; its grade is over its length.
                Dim BulFac As Double = VtxLst(VtxIdx).Bulge
                ' The chord midpoint is moved perpendicular by bulge × chord / 2. From (0,0) to
                ' (2,0) with bulge 1 this gives (1,-1), the counter-clockwise semicircle, and a
                ' zero bulge gives the chord midpoint.
                Dim MidPnt As New Point3d((BegPnt.X + EndPnt.X + (EndPnt.Y - BegPnt.Y) * BulFac) / 2, (BegPnt.Y + EndPnt.Y - (EndPnt.X - BegPnt.X) * BulFac) / 2, (BegPnt.Z + EndPnt.Z) / 2)
                Dim SegLen As Double = FigCmdUtils.SegLength(BegPnt, EndPnt, BulFac)
                ' Grade is rise over run in percent, so a 2 rise over 50 gives 4%, and a
                ' zero-length segment gets 0.
                Dim GrdVal As Double = If(SegLen > 0, (EndPnt.Z - BegPnt.Z) / SegLen * 100, 0)
                If UseCol Then
                    Dim SegClr As System.Drawing.Color = RangeColor(SlpDic, GrdVal)
                    wd.SubEntityTraits.TrueColor = New EntityColor(SegClr.R, SegClr.G, SegClr.B)
                    If BulFac = 0 Then wd.Geometry.WorldLine(BegPnt, EndPnt) Else wd.Geometry.CircularArc(BegPnt, MidPnt, EndPnt, ArcType.ArcSimple)
                End If
                If SegLbl Then
                    ' The grade goes one text height to the left of the segment and the length to
                    ' the right.
                    If SegGrd Then DrawText(wd, SupGenMath.PntPolar(MidPnt, SegAzi - 90, TxtHgt), SegAzi, TxtSty, GrdVal.ToString("0.00") & "%")
                    If SegDis Then DrawText(wd, SupGenMath.PntPolar(MidPnt, SegAzi + 90, TxtHgt), SegAzi, TxtSty, SegLen.ToString("0.00"))
                    If SegArr AndAlso GrdVal <> 0 Then
                        ' Above the grade, pointing down the slope.
                        Dim DwnAzi As Double = If(GrdVal < 0, SegAzi, SegAzi + 180)
                        ' The shaft is two text heights long and sits 2.5 heights to the left, and
                        ' its barbs are half a height long at ±150°.
                        Dim TipPnt As Point3d = SupGenMath.PntPolar(SupGenMath.PntPolar(MidPnt, SegAzi - 90, TxtHgt * 2.5), DwnAzi, TxtHgt)
                        wd.Geometry.WorldLine(SupGenMath.PntPolar(TipPnt, DwnAzi + 180, TxtHgt * 2), TipPnt)
                        wd.Geometry.WorldLine(SupGenMath.PntPolar(TipPnt, DwnAzi + 150, TxtHgt / 2), TipPnt)
                        wd.Geometry.WorldLine(SupGenMath.PntPolar(TipPnt, DwnAzi - 150, TxtHgt / 2), TipPnt)
                    End If
                End If
                ' Only real segments add to the station, so the last vertex of an open figure gets
                ' the total length.
                StaVal += SegLen
            End If
        Next
        Return True
    End Function

    ''' <summary>A text centred on a point along an azimuth, turned so that it reads from left to right</summary>
    Private Sub DrawText(ByVal wd As WorldDraw, ByVal CenPnt As Point3d, ByVal TxtAzi As Double, ByVal TxtSty As TextStyle, ByVal TxtStr As String)
        ' Folding into [0,180) flips downward directions, so 270 becomes 90 and text never reads
        ' upside down.
        Dim AziVal As Double = SupGenMath.AzimuthNormal(TxtAzi) Mod 180
        Dim TxtExt As Extents2d = ExtentsBox(TxtSty, TxtStr, True, False, wd)
        ' The insertion point moves back half the estimated width along the reading direction and
        ' half the height to its right, which lies below the baseline.
        Dim InsPnt As Point3d = SupGenMath.PntPolar(SupGenMath.PntPolar(CenPnt, AziVal + 180, TxtExt.MaxPoint.X / 2), AziVal + 90, TxtExt.MaxPoint.Y / 2)
        ' The direction vector (sin, cos) measures azimuth clockwise from +Y.
        wd.Geometry.Text(InsPnt, Vector3d.ZAxis, New Vector3d(Math.Sin(SupGenMath.Deg2Rad(AziVal)), Math.Cos(SupGenMath.Deg2Rad(AziVal)), 0), TxtStr, True, TxtSty)
    End Sub

End Class
