Imports System.IO
Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Module SupGenSystem

#Region "Relative Paths"
    ''' <summary>True for a path given relative to the drawing (".\x", "..\x" or no root).</summary>
    Public Function IsRelativeName(ByVal PthStr As String) As Boolean
        If String.IsNullOrEmpty(PthStr) Then Return False
        If PthStr.StartsWith(".") Then Return True
        Return Not (PthStr.StartsWith("\") OrElse PthStr.StartsWith("/") OrElse (PthStr.Length > 1 AndAlso PthStr(1) = ":"c))
    End Function

    ''' <summary>The full path of a relative path, taken from the folder of the base file.</summary>
    Public Function GetRelativeRev(ByVal BasFil As String, ByVal RelPth As String) As String
        Dim BasDir As String = Path.GetDirectoryName(BasFil.Replace("\", Path.DirectorySeparatorChar))
        Dim FulPth As String = Path.GetFullPath(Path.Combine(If(BasDir, ""), RelPth.Replace("\", Path.DirectorySeparatorChar)))
        Return FulPth
    End Function
#End Region

#Region "Files"
    ''' <summary>Reads "key,value" lines into the dictionary; a key already there keeps its value.</summary>
    Public Sub ReadCsvFile(ByRef KeyDic As Dictionary(Of String, String), ByVal FilNam As String)
        FilNam = FilNam.Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(FilNam) Then Exit Sub
        For Each LinStr As String In File.ReadAllLines(FilNam)
            Dim SepIdx As Integer = LinStr.IndexOf(","c)
            If SepIdx <= 0 Then Continue For
            Dim KeyStr As String = LinStr.Substring(0, SepIdx).Trim.Trim(""""c)
            If Not KeyDic.ContainsKey(KeyStr) Then KeyDic.Add(KeyStr, LinStr.Substring(SepIdx + 1).Trim.Trim(""""c))
        Next
    End Sub
#End Region

End Module

Partial Public Module SupGenMath

#Region "Elevations"
    ''' <summary>The elevation on the line BegPnt-EndPnt at the plan position of ChkPnt projected onto it.</summary>
    Public Function PntElevOnLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal ChkPnt As Point3d) As Double
        Dim DltX As Double = EndPnt.X - BegPnt.X, DltY As Double = EndPnt.Y - BegPnt.Y
        Dim LenSqr As Double = DltX * DltX + DltY * DltY
        If LenSqr = 0 Then Return BegPnt.Z
        Dim FacVal As Double = ((ChkPnt.X - BegPnt.X) * DltX + (ChkPnt.Y - BegPnt.Y) * DltY) / LenSqr
        Return BegPnt.Z + (EndPnt.Z - BegPnt.Z) * FacVal
    End Function

    ''' <summary>
    ''' Where the line through RayBeg and RayEnd meets the plane of the triangle A, B, C: 1 when
    ''' the point lies in the triangle, 2 when only on its plane, 0 when the line runs parallel.
    ''' </summary>
    Public Function RayPlaneIntersect(ByVal RayBeg As Point3d, ByVal RayEnd As Point3d, ByVal PntA As Point3d, ByVal PntB As Point3d, ByVal PntC As Point3d, ByRef HitPnt As Point3d) As Integer
        Dim NrmVec As Vector3d = (PntB - PntA).CrossProduct(PntC - PntA)
        Dim RayVec As Vector3d = RayEnd - RayBeg
        Dim DenVal As Double = NrmVec.DotProduct(RayVec)
        If Math.Abs(DenVal) < 0.000000000001 Then Return 0
        Dim FacVal As Double = NrmVec.DotProduct(PntA - RayBeg) / DenVal
        HitPnt = RayBeg + RayVec * FacVal
        Dim SidOne As Double = (PntB.X - PntA.X) * (HitPnt.Y - PntA.Y) - (PntB.Y - PntA.Y) * (HitPnt.X - PntA.X)
        Dim SidTwo As Double = (PntC.X - PntB.X) * (HitPnt.Y - PntB.Y) - (PntC.Y - PntB.Y) * (HitPnt.X - PntB.X)
        Dim SidThr As Double = (PntA.X - PntC.X) * (HitPnt.Y - PntC.Y) - (PntA.Y - PntC.Y) * (HitPnt.X - PntC.X)
        Dim HasNeg As Boolean = SidOne < 0 OrElse SidTwo < 0 OrElse SidThr < 0
        Dim HasPos As Boolean = SidOne > 0 OrElse SidTwo > 0 OrElse SidThr > 0
        Return If(HasNeg AndAlso HasPos, 2, 1)
    End Function
#End Region

End Module

Partial Public Module SupExtCurve

#Region "Station Offset"
    ''' <summary>
    ''' The distance along the curve to the foot of the perpendicular from ChkPnt, and the offset
    ''' to it (positive right of the curve's direction). False when no perpendicular falls on it.
    ''' </summary>
    Public Function PointDistOffset(ByVal WrkCrv As Curve, ByVal ChkPnt As Point3d, ByRef RetDis As Double, ByRef RetOfs As Double) As Boolean
        Dim FlaPnt As New Point3d(ChkPnt.X, ChkPnt.Y, 0)
        Dim CloPnt As Point3d = WrkCrv.GetClosestPointTo(FlaPnt, False)
        Dim CloPar As Double = WrkCrv.GetParameterAtPoint(CloPnt)
        Dim DirVec As Vector3d = WrkCrv.GetFirstDerivative(CloPar)
        Dim OfsVec As Vector3d = New Vector3d(FlaPnt.X - CloPnt.X, FlaPnt.Y - CloPnt.Y, 0)
        ' At an end the foot must still be square to the curve, else the point lies beyond it.
        If OfsVec.Length > 0.000001 AndAlso Math.Abs(DirVec.GetNormal.DotProduct(OfsVec.GetNormal)) > 0.0001 Then Return False
        RetDis = WrkCrv.GetDistAtPoint(CloPnt)
        Dim CrsVal As Double = DirVec.X * OfsVec.Y - DirVec.Y * OfsVec.X
        RetOfs = OfsVec.Length * If(CrsVal > 0, -1, 1)
        Return True
    End Function
#End Region

End Module

Partial Public Module SupExtImage

    ''' <summary>The property's value bytes read as 16-bit little-endian integers.</summary>
    <Extension>
    Public Function ToInt16List(ByVal PrpItm As System.Drawing.Imaging.PropertyItem) As List(Of Short)
        Dim RetLst As New List(Of Short)
        For BytIdx As Integer = 0 To PrpItm.Value.Length - 2 Step 2
            RetLst.Add(BitConverter.ToInt16(PrpItm.Value, BytIdx))
        Next
        Return RetLst
    End Function

End Module

Partial Public Module SupGenDouble

    ''' <summary>Adds the value when the list does not hold it yet.</summary>
    <Extension>
    Public Sub CheckAdd(ByVal IntLst As List(Of Integer), ByVal IntVal As Integer)
        If Not IntLst.Contains(IntVal) Then IntLst.Add(IntVal)
    End Sub

End Module
