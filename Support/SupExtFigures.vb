Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Figures (linear survey features drawn as curves)
''' </summary>
''' <remarks>A figure's name and description are the NAME and DESC of its DSMW_XDATA.</remarks>
Public Module SupExtFigures

    ''' <summary>
    ''' Vertices of a figure with the bulge of the segment each one starts; a closed figure does
    ''' not repeat its first vertex
    ''' </summary>
    <Extension()>
    Public Function GetData(ByVal FigEnt As Entity) As List(Of Vertex3d)
        Dim VtxLst As New List(Of Vertex3d)
        Select Case True
            Case TypeOf FigEnt Is Polyline
                Dim FigPln As Polyline = FigEnt
                For VtxIdx As Integer = 0 To FigPln.NumberOfVertices - 1
                    ' The last vertex of an open polyline starts no segment.
                    Dim BulFac As Double = If(VtxIdx < FigPln.NumberOfVertices - 1 OrElse FigPln.Closed, FigPln.GetBulgeAt(VtxIdx), 0.0)
                    VtxLst.Add(New Vertex3d(FigPln.GetPoint3dAt(VtxIdx), BulFac))
                Next
            Case TypeOf FigEnt Is Arc
                Dim FigArc As Arc = FigEnt
                VtxLst.Add(New Vertex3d(FigArc.StartPoint, Math.Tan(FigArc.TotalAngle / 4.0)))
                VtxLst.Add(New Vertex3d(FigArc.EndPoint, 0.0))
            Case Else
                For Each FigPnt As Point3d In SupExtEntity.Points(FigEnt, 0)
                    VtxLst.Add(New Vertex3d(FigPnt, 0.0))
                Next
        End Select
        Return VtxLst
    End Function

    ''' <summary>
    ''' Name of a figure: its NAME, else its handle
    ''' </summary>
    Public Function GetName(ByVal FigEnt As Entity) As String
        Dim XdtDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(FigEnt, "DSMW_XDATA")
        For Each XdtPar As KeyValuePair(Of String, String) In XdtDic
            If XdtPar.Key.Equals("NAME", StringComparison.OrdinalIgnoreCase) AndAlso XdtPar.Value.Trim.Length > 0 Then Return XdtPar.Value
        Next
        Return FigEnt.Handle.ToString()
    End Function

    ''' <summary>
    ''' Measures of a figure, by six-letter keys: AreFlt, LenFlt, LenSlp, ElvMin/Max/Avg,
    ''' Grd* (percent), Slp* (degrees) and Rat* (run over rise) as Min/Max/Avg, Ovr (start to end)
    ''' and Wgt (weighted by plan length), VtxCnt, VtxClk, FigCls (ClsFlg), FigDes (DesTxt)
    ''' </summary>
    Public Function GetProperties(ByVal FigEnt As Entity) As Dictionary(Of String, Object)
        Dim RetDic As New Dictionary(Of String, Object)
        Dim VtxLst As List(Of Vertex3d) = GetData(FigEnt)
        Dim IsCls As Boolean = SupExtEntity.IsClosed(FigEnt)
        Dim PntLst As List(Of Point3d) = VtxLst.Select(Function(v) v.Point).ToList()
        ' Per segment: plan length, slope length and rise.
        Dim RunLst As New List(Of Double), SlpLst As New List(Of Double), RisLst As New List(Of Double)
        Dim SegCnt As Integer = If(IsCls AndAlso Not Vertex3dList.IsClosed(VtxLst), PntLst.Count, PntLst.Count - 1)
        Dim DblAre As Double = 0
        For SegIdx As Integer = 0 To SegCnt - 1
            Dim BegPnt As Point3d = PntLst(SegIdx), EndPnt As Point3d = PntLst((SegIdx + 1) Mod PntLst.Count)
            Dim ChdLen As Double = Math.Sqrt((EndPnt.X - BegPnt.X) ^ 2 + (EndPnt.Y - BegPnt.Y) ^ 2)
            Dim RunLen As Double = ChdLen
            Dim BulFac As Double = VtxLst(SegIdx).Bulge
            DblAre += BegPnt.X * EndPnt.Y - EndPnt.X * BegPnt.Y
            If BulFac <> 0 AndAlso ChdLen > 0 Then
                Dim SwpAng As Double = 4.0 * Math.Atan(BulFac)
                Dim RadLen As Double = ChdLen / (2.0 * Math.Sin(Math.Abs(SwpAng) / 2.0))
                RunLen = RadLen * Math.Abs(SwpAng)
                DblAre += RadLen * RadLen * (SwpAng - Math.Sin(SwpAng))
            End If
            Dim RisVal As Double = EndPnt.Z - BegPnt.Z
            RunLst.Add(RunLen)
            RisLst.Add(RisVal)
            SlpLst.Add(Math.Sqrt(RunLen * RunLen + RisVal * RisVal))
        Next
        Dim TotRun As Double = RunLst.Sum()
        RetDic.Add("AreFlt", If(IsCls, Math.Abs(DblAre) / 2.0, 0.0))
        RetDic.Add("LenFlt", TotRun)
        RetDic.Add("LenSlp", SlpLst.Sum())
        RetDic.Add("ElvMin", If(PntLst.Count > 0, PntLst.Min(Function(p) p.Z), 0.0))
        RetDic.Add("ElvMax", If(PntLst.Count > 0, PntLst.Max(Function(p) p.Z), 0.0))
        RetDic.Add("ElvAvg", If(PntLst.Count > 0, PntLst.Average(Function(p) p.Z), 0.0))
        ' Grade in percent, slope in degrees, ratio as run per unit of rise (0 when level).
        Dim GrdOf As Func(Of Double, Double, Double) = Function(RunLen As Double, RisVal As Double) If(RunLen > 0, RisVal / RunLen * 100.0, 0.0)
        Dim SlpOf As Func(Of Double, Double, Double) = Function(RunLen As Double, RisVal As Double) Math.Atan2(RisVal, RunLen) * 180.0 / Math.PI
        Dim RatOf As Func(Of Double, Double, Double) = Function(RunLen As Double, RisVal As Double) If(RisVal <> 0, RunLen / RisVal, 0.0)
        Dim OvrRis As Double = If(PntLst.Count > 1, PntLst(PntLst.Count - 1).Z - PntLst(0).Z, 0.0)
        For Each MsrDef In {Tuple.Create("Grd", GrdOf), Tuple.Create("Slp", SlpOf), Tuple.Create("Rat", RatOf)}
            Dim ValLst As New List(Of Double)
            Dim WgtSum As Double = 0
            For SegIdx As Integer = 0 To RunLst.Count - 1
                Dim SegVal As Double = MsrDef.Item2(RunLst(SegIdx), RisLst(SegIdx))
                ValLst.Add(SegVal)
                WgtSum += SegVal * RunLst(SegIdx)
            Next
            RetDic.Add(MsrDef.Item1 & "Min", If(ValLst.Count > 0, ValLst.Min(), 0.0))
            RetDic.Add(MsrDef.Item1 & "Max", If(ValLst.Count > 0, ValLst.Max(), 0.0))
            RetDic.Add(MsrDef.Item1 & "Avg", If(ValLst.Count > 0, ValLst.Average(), 0.0))
            RetDic.Add(MsrDef.Item1 & "Ovr", MsrDef.Item2(TotRun, OvrRis))
            RetDic.Add(MsrDef.Item1 & "Wgt", If(TotRun > 0, WgtSum / TotRun, 0.0))
        Next
        RetDic.Add("VtxCnt", PntLst.Count)
        RetDic.Add("VtxClk", DblAre < 0)
        RetDic.Add("FigCls", IsCls)
        RetDic.Add("ClsFlg", IsCls)
        Dim XdtDic As New Dictionary(Of String, String)(SupExtEntity.GetExtended(FigEnt, "DSMW_XDATA"), StringComparer.OrdinalIgnoreCase)
        Dim FigDes As String = If(XdtDic.ContainsKey("DESC"), XdtDic("DESC"), "")
        RetDic.Add("FigDes", FigDes)
        RetDic.Add("DesTxt", FigDes)
        Return RetDic
    End Function

End Module
