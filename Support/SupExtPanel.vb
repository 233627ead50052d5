' Draws a map-style picture on a WinForms Panel: polylines loaded from a binary file plus
' text-encoded overlay shapes, all given in world easting/northing and mapped to pixels. The
' methods share module-level state, so the window, pixel size and lists are the same for whichever
' panel is passed in, and AddOverlay, ClearAll and ClearOverlays ignore their Panel argument.
' SetWindow must run first: it fixes the world window through AdjustRatio and sets the flag
' without which RedrawAll draws nothing. ResizeAll refits that window to a new panel size and
' redraws. APX, APY and PixPnt map world to pixel, and WPE and WPN map back.
Imports System.Drawing.Font
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection

''' <summary>
''' Image Drawing Extensions for Panel
''' </summary>
''' <remarks></remarks>
Public Module SupExtPanel

#Region "Variables"

    ''' <summary>
    ''' World extent of the fitted window, set by AdjustRatio; it is the divisor in every
    ''' world/pixel conversion.
    ''' </summary>
    Private MapWid As Double
    Private MapHgt As Double
    ''' <summary>
    ''' Panel size in pixels as of the last SetWindow or ResizeAll.
    ''' </summary>
    Private PixWid As Double
    Private PixHgt As Double
    ''' <summary>
    ''' World window corners: PX1/PY1 lower-left, PX2/PY2 upper-right, after AdjustRatio has widened
    ''' them to the panel's aspect.
    ''' </summary>
    Private PX1 As Double
    Private PY1 As Double
    Private PX2 As Double
    Private PY2 As Double
    ''' <summary>
    ''' Stays False until SetWindow runs, so RedrawAll cannot draw with an unset window and zero
    ''' extents.
    ''' </summary>
    Private CanDrw As Boolean = False
    ''' <summary>
    ''' Overlay commands, each a pipe-separated string whose first field picks the shape in
    ''' RedrawAll.
    ''' </summary>
    Private DrwLst As New List(Of String)
    ''' <summary>
    ''' World units per pixel, the same on both axes so shapes are not stretched.
    ''' </summary>
    Private SclFac As Double = 1.0
    ''' <summary>
    ''' Path count read from the vector file; its sign selects the file's number format.
    ''' </summary>
    Private PlnCnt As Int64 = 0
    ''' <summary>
    ''' Polylines from LoadVectors, drawn beneath the overlays on each redraw.
    ''' </summary>
    Private PlnCol As New List(Of PolyPath)

#End Region

#Region "Structures"

    ''' <summary>
    ''' One polyline with its stored bounding box; RedrawAll uses only the vertex list.
    ''' </summary>
    Private Structure PolyPath
        Dim MinPnt As PointF
        Dim MaxPnt As PointF
        Dim VtxLst As List(Of System.Drawing.PointF)
    End Structure

#End Region

#Region "OverLays"

    ''' <summary>
    ''' Add String To Overlay List
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <param name="DrwStr"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub AddOverlay(ByVal PicPan As Panel, ByVal DrwStr As String)
        ' No redraw happens here; the new shape appears on the next RedrawAll.
        DrwLst.Add(DrwStr)
    End Sub

    ''' <summary>
    ''' Clear All
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
   Public Sub ClearAll(ByVal PicPan As Panel)
        ' Drops both the loaded vectors and the overlays but keeps the window, so a redraw shows
        ' only a white panel.
        PlnCol = New List(Of PolyPath)
        DrwLst = New List(Of String)
    End Sub

    ''' <summary>
    ''' Clear Overlays
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
  Public Sub ClearOverlays(ByVal PicPan As Panel)
        ' Loaded vectors are kept; only the overlay strings are dropped.
        DrwLst = New List(Of String)
    End Sub

#End Region

#Region "Vectors"

    ''' <summary>
    ''' Load Overlay File
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <param name="FilNam"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub LoadVectors(ByVal PicPan As Panel, ByVal FilNam As String)

        ' Any earlier vectors are replaced, even when the file holds no paths.
        PlnCol = New List(Of PolyPath)

        Using WrkRdr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))

            ' Header: a positive count means 32-bit float coordinates, a negative count means
            ' Int16 values in hundredths, and zero loads nothing.
            PlnCnt = WrkRdr.ReadInt32()

            If PlnCnt > 0 Then

                For I As Integer = 0 To PlnCnt - 1

                    Dim PlnOne As New PolyPath

                    PlnOne.VtxLst = New List(Of PointF)

                    PlnOne.MinPnt.X = WrkRdr.ReadSingle
                    PlnOne.MinPnt.Y = WrkRdr.ReadSingle
                    PlnOne.MaxPnt.X = WrkRdr.ReadSingle
                    PlnOne.MaxPnt.Y = WrkRdr.ReadSingle

                    ' The vertex count is read once, when the loop bound is evaluated, and is then
                    ' followed by that many X,Y pairs.
                    For J As Integer = 0 To WrkRdr.ReadInt32 - 1
                        Dim WrkPnt As New PointF

                        WrkPnt.X = WrkRdr.ReadSingle
                        WrkPnt.Y = WrkRdr.ReadSingle
                        PlnOne.VtxLst.Add(WrkPnt)
                    Next
                    PlnCol.Add(PlnOne)
                Next

            ElseIf PlnCnt < 0 Then

                ' Compact format: the count's magnitude is the number of paths.
                For I As Integer = 0 To Math.Abs(PlnCnt) - 1

                    Dim PlnOne As New PolyPath

                    PlnOne.VtxLst = New List(Of PointF)

                    ' Each Int16 holds hundredths, so 12345 is read as 123.45; the range is about
                    ' ±327.67.
                    PlnOne.MinPnt.X = WrkRdr.ReadInt16 / 100
                    PlnOne.MinPnt.Y = WrkRdr.ReadInt16 / 100
                    PlnOne.MaxPnt.X = WrkRdr.ReadInt16 / 100
                    PlnOne.MaxPnt.Y = WrkRdr.ReadInt16 / 100

                    ' Here the vertex count is an Int16 rather than an Int32.
                    For J As Integer = 0 To WrkRdr.ReadInt16 - 1
                        Dim WrkPnt As New PointF

                        If PlnCnt < 0 Then
                            WrkPnt.X = WrkRdr.ReadInt16 / 100
                            WrkPnt.Y = WrkRdr.ReadInt16 / 100
                        Else
                            WrkPnt.X = WrkRdr.ReadSingle
                            WrkPnt.Y = WrkRdr.ReadSingle
                        End If
                        PlnOne.VtxLst.Add(WrkPnt)
                    Next
                    PlnCol.Add(PlnOne)
                Next

            End If

            WrkRdr.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Draw Whole Image
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub RedrawAll(ByVal PicPan As Panel)

        If CanDrw Then

            ' The panel is cleared first, so only what is drawn below stays visible.
            Using ClrGfx As Graphics = PicPan.CreateGraphics
                ClrGfx.Clear(Color.White)
            End Using

            Using g As Graphics = PicPan.CreateGraphics

                If PlnCol.Count > 0 Then
                    Using WrkPen As New Pen(Color.Black, 0)
                        ' Each path is turned into pixel points through APX/APY and drawn as an
                        ' open line.
                        For Each PlnOne As PolyPath In PlnCol
                            Dim VtxLst As New List(Of PointF)
                            For Each VtxOne As PointF In PlnOne.VtxLst
                                Dim WrkPnt As New PointF
                                WrkPnt.X = APX(VtxOne.X)
                                WrkPnt.Y = APY(VtxOne.Y)
                                VtxLst.Add(WrkPnt)
                            Next
                            g.DrawLines(Pens.Black, VtxLst.ToArray)
                        Next
                    End Using
                End If

                ' Overlays are drawn after the vectors, so they lie on top. Numeric fields are
                ' strings converted implicitly, so they follow the current culture's number
                ' format.
                For Each DrwLin As String In DrwLst
                    Dim DrwStrs As New List(Of String)(DrwLin.Split("|"))
                    ' Unknown shape codes fall through and draw nothing.
                    Select Case DrwStrs(0)
                        Case "C"
                            ' "C|"&E.ToString,fmtXY)&","&N.ToString,fmtXY)&"|"&R.ToString,fmtR)
                            Dim PenSiz As Single = ToSingle(DrwStrs(3))
                            Dim CtrX As Single = APX(DrwStrs(1))
                            Dim CtrY As Single = APY(DrwStrs(2))
                            g.DrawEllipse(Pens.Red, CtrX - PenSiz, CtrY - PenSiz, PenSiz * 2, PenSiz * 2)

                        Case "L"
                            ' L|E1|N1|E2|N2 draws one black segment between two world points.
                            g.DrawLine(Pens.Black, APX(DrwStrs(1)), APY(DrwStrs(2)), APX(DrwStrs(3)), APY(DrwStrs(4)))

                        Case "P"
                            Dim VtxLst As New List(Of PointF)
                            ' P|E,N|E,N|… is split per field on the comma, and each pair goes
                            ' through PixPnt.
                            For I As Integer = 1 To DrwStrs.Count - 1
                                Dim VtxPrts As New List(Of String)(DrwStrs(I).Split(","))
                                VtxLst.Add(PixPnt(VtxPrts(0), VtxPrts(1)))
                            Next
                            g.DrawLines(Pens.Black, VtxLst.ToArray)

                        Case "R"
                            ' R|E1|N1|E2|N2|A,R,G,B with an optional sixth field A,R,G,B for the
                            ' fill. The first corner is expected to be lower-left and the second
                            ' upper-right.
                            Dim AP1 As Point = New Point(APX(DrwStrs(1)), APY(DrwStrs(2)))
                            Dim AP2 As Point = New Point(APX(DrwStrs(3)), APY(DrwStrs(4)))
                            ' Because pixel Y runs downward, the upper-right corner gives the top
                            ' edge. For example, with a 200×200 panel showing 0..1000 by
                            ' -250..750, (0,0)-(1000,750) gives origin (0,0) and a size of
                            ' 200×200.
                            Dim RecOrg As New Point(AP1.X, AP2.Y)
                            Dim SizPt As New Size(Math.Abs(AP2.X - AP1.X), Math.Abs(AP2.Y - AP1.Y))
                            Dim NewRec As New Rectangle(RecOrg, SizPt)
                            Dim PenStrs As New List(Of String)(DrwStrs(5).Split(","))
                            Dim WrkPen As New Pen(Color.FromArgb(PenStrs(0), PenStrs(1), PenStrs(2), PenStrs(3)))
                            ' Seven fields mean a fill colour is present. The fill is drawn before
                            ' the outline so the outline stays visible.
                            If DrwStrs.Count = 7 Then
                                ' Process Solid
                                Dim BrsStrs As New List(Of String)(DrwStrs(6).Split(","))
                                Dim NewBrs As New SolidBrush(Color.FromArgb(BrsStrs(0), BrsStrs(1), BrsStrs(2), BrsStrs(3)))
                                g.FillRectangle(NewBrs, NewRec)
                                NewBrs.Dispose()
                            End If
                            ' Always draw box
                            g.DrawRectangle(WrkPen, NewRec)
                            WrkPen.Dispose()

                        ' T|E|N|S draws a red cross whose arms reach S pixels each way from the
                        ' point.
                        Case "T"
                            Dim SizVal As Single = DrwStrs(3)
                            g.DrawLine(Pens.Red, APX(DrwStrs(1)) - SizVal, APY(DrwStrs(2)), APX(DrwStrs(1)) + SizVal, APY(DrwStrs(2)))
                            g.DrawLine(Pens.Red, APX(DrwStrs(1)), APY(DrwStrs(2)) - SizVal, APX(DrwStrs(1)), APY(DrwStrs(2)) + SizVal)

                    End Select
                Next

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Resize Whole Image
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ResizeAll(ByVal PicPan As Panel)
        ' A zero size would make AdjustRatio divide by zero, for example while the form is
        ' minimised.
        If PicPan.Width = 0 OrElse PicPan.Height = 0 Then Exit Sub
        PixWid = PicPan.Width
        PixHgt = PicPan.Height
        ' The current window is refitted about its centre to the new aspect before redrawing.
        AdjustRatio(PicPan)
        RedrawAll(PicPan)
    End Sub

    ''' <summary>
    ''' Set New Window To Specified
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <param name="LLX"></param>
    ''' <param name="LLY"></param>
    ''' <param name="URX"></param>
    ''' <param name="URY"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SetWindow(ByVal PicPan As Panel, ByVal LLX As Double, ByVal LLY As Double, ByVal URX As Double, ByVal URY As Double)
        ' Nothing is drawn here; the caller must call RedrawAll to show the new window.
        PixWid = PicPan.Width
        PixHgt = PicPan.Height
        PX1 = LLX
        PX2 = URX
        PY1 = LLY
        PY2 = URY
        AdjustRatio(PicPan)
        CanDrw = True
    End Sub

    ''' <summary>
    ''' Adjust Ratio
    ''' </summary>
    ''' <param name="PicPan"></param>
    ''' <remarks></remarks>
    Private Sub AdjustRatio(ByVal PicPan As Panel)
        ' Both values are world units per pixel on each axis.
        Dim RatX As Double = (PX2 - PX1) / PicPan.Width
        Dim RatY As Double = (PY2 - PY1) / PicPan.Height
        ' The larger ratio is kept, so the whole requested window fits and the other axis is
        ' widened. For example, with 0..1000 by 0..500 on 200×200, RatX is 5 and RatY is 2.5, so
        ' SclFac is 5.
        If RatX > RatY Then
            SclFac = RatX
        Else
            SclFac = RatY
        End If
        Dim CtrX As Double = PX1 + (PX2 - PX1) * 0.5
        Dim CtrY As Double = PY1 + (PY2 - PY1) * 0.5
        ' The extents are rebuilt about the centre. In the example, the centre (500,250) gives X
        ' 0..1000 and Y -250..750.
        PX1 = CtrX - PicPan.Width * SclFac * 0.5
        PX2 = CtrX + PicPan.Width * SclFac * 0.5
        PY1 = CtrY - PicPan.Height * SclFac * 0.5
        PY2 = CtrY + PicPan.Height * SclFac * 0.5
        ' The extents now match the panel's aspect, so MapWid/PixWid equals MapHgt/PixHgt.
        MapWid = PX2 - PX1
        MapHgt = PY2 - PY1
    End Sub

    ''' <summary>
    ''' Convert Point To Pixel Location
    ''' </summary>
    ''' <param name="E"></param>
    ''' <param name="N"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PixPnt(ByVal E As Double, ByVal N As Double) As PointF
        Dim WrkPnt As New PointF
        ' Works the same as APX and APY combined, returned as one point.
        WrkPnt.X = PixWid * ((E - PX1) / MapWid)
        WrkPnt.Y = PixHgt * ((PY2 - N) / MapHgt)
        Return WrkPnt
    End Function

    ''' <summary>
    ''' Easting To Pixel
    ''' </summary>
    ''' <param name="E"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function APX(ByVal E As Double) As Single
        ' Linear map from easting to pixel column. In the example, E=500 gives 200*(500/1000)=100.
        Return PixWid * ((E - PX1) / MapWid)
    End Function

    ''' <summary>
    ''' Northing To Pixel
    ''' </summary>
    ''' <param name="N"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function APY(ByVal N As Double) As Single
        ' Measured from the top edge PY2, so a larger northing sits higher. N=750 gives 0, and
        ' N=-250 gives 200.
        Return PixHgt * ((PY2 - N) / MapHgt)
    End Function

    ''' <summary>
    ''' Pixel To Northing
    ''' </summary>
    ''' <param name="Y"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WPN(ByVal Y As Double) As Double
        ' Inverse of APY: pixel 0 gives PY2 and pixel PixHgt gives PY1.
        Return PY2 - ((Y / PixHgt) * MapHgt)
    End Function

    ''' <summary>
    ''' Pixel To Easting
    ''' </summary>
    ''' <param name="X"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WPE(ByVal X As Double) As Double
        ' Inverse of APX: pixel 0 gives PX1 and pixel PixWid gives PX1+MapWid.
        Return PX1 + ((X / PixWid) * MapWid)
    End Function

#End Region

End Module
