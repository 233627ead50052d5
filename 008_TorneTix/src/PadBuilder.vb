Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.GraphicsSystem
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.GraphicsInterface
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports System.Windows.Forms

''' <summary>
''' Call order matters: Initialize or MovePadBase clears the vector lists, BuildVectors fills
''' OrgLst, ProjectVectors copies it into PrjLst, and BuildBoundary reads PrjLst.
''' </summary>
Public Class PadBuilder
    ' This class builds a parking lot pad. This could be a parking lot, but could be used for any other type of pad also.
    ' The settings are:
    '  1. Angular width of vectors used to split the boundary.
    '  2. Vector length - how far away from the parking lot does this analysis gather data from? This should be longer
    '     than the longest vector's vertical extent.
    '     Note that the data gathered with a vector length of 50-100 may be sufficient for something like a parking lot and
    '     sidewalks.
    '  3. Distance between parallel vector lines. This is used to locate the sensor rows. The sensor density is a function
    '     of this value, the vector length and the angle used when splitting the boundary.
    Public AngSpc As Double = 10.0
    ''' <summary>
    ''' Multiplies VecLen to get the rise added to a vector end in cut; with VecLen 50 and CutFac
    ''' 0.5 the end is raised 25.
    ''' </summary>
    Public CutFac As Double = 1.0
    ''' <summary>
    ''' Multiplies VecLen to get the drop taken from a vector end in fill; with VecLen 50 and FilFac
    ''' 2.0 the end is lowered 100.
    ''' </summary>
    Public FilFac As Double = 1.0
    Public LinSpc As Double = 5.0
    Public SurNam As String = ""
    Public VecLen As Double = 50.0

    Private OrgLst As New List(Of Segment)
    Private PrjLst As New List(Of Segment)
    Private BndPts As New List(Of Point3d)
    Private PadPts As New List(Of Point3d)
    Private GrdLst As New List(Of Triangle) ' This list is all of the ground triangles.
    Private FinLst As New List(Of Triangle) ' This list is the triangulated finish surface.

    Public Sub BuildBoundary()
        ' This sub builds the boundary, the outer extent of the vectors. This is generally a rectangular shape that
        ' extends beyond what you would see as a pad. In reality, this normally extends out to where you want to compare
        ' this surface to tie into existing features, assuming the pad is being built parallel to an existing street,
        ' parking lot, sidewalk or similar.
        BndPts.Clear()
        For Each TmpSeg In PrjLst
            BndPts.Add(TmpSeg.EndPnt)
        Next
    End Sub

    ''' <summary>
    ''' OrgLst is not cleared here, so calling this twice without Initialize or MovePadBase in
    ''' between doubles every vector.
    ''' </summary>
    Public Sub BuildVectors()
        Dim Ist As Integer
        Dim Prv As Integer
        Dim TmpVec As Double
        Dim TmpVc2 As Double
        Dim TmpDst As Double
        Dim TmpLen As Double
        Dim TmpIdx As Integer
        Dim TmpCnt As Integer
        Dim TmpInc As Double
        Dim TmpAng As Double
        Dim TmpSp1 As Double
        Dim TmpSp2 As Double
        Dim DivAng As Double
        Dim DivCnt As Integer
        Dim AngInc As Double
        Dim TmpPt1 As Point3d
        Dim TmpPt2 As Point3d
        Dim TmpSeg As Segment
        Dim TmpPts As Point3d
        Dim ExtSeg As Segment
        Dim PerExt As Segment
        Dim CntOrg As Integer
        Dim CurSeg As Segment
        Dim ChkSeg As Segment
        Dim PntCnt As Integer
        Dim PntSeg As Segment
        For Ist = 0 To PadPts.Count - 1
            ' The azimuths to the previous and next points are used to fan the vectors out from each vertex.
            Prv = IIf(Ist = 0, PadPts.Count - 1, Ist - 1)
            Dim PrvPnt As Point3d = PadPts(Prv)
            Dim CurPnt As Point3d = PadPts(Ist)
            ' The next vertex wraps to index 0 after the last vertex.
            Dim NxtPnt As Point3d = PadPts(IIf(Ist < PadPts.Count - 1, Ist + 1, 0))
            ' Get the directions to the neighbouring points and the perpendicular directions at this vertex.
            TmpVec = SupGenMath.Azimuth(CurPnt, PrvPnt)
            TmpVc2 = SupGenMath.Azimuth(CurPnt, NxtPnt)
            ' These two perpendiculars bound the fan at this vertex; which side they face depends
            ' on the clockwise order set in Initialize.
            TmpSp1 = TmpVec + 90.0
            TmpSp2 = TmpVc2 + 270.0
            TmpPt1 = SupGenMath.PntPolar(CurPnt, TmpSp1, VecLen, Double.MinValue)
            TmpPt2 = SupGenMath.PntPolar(CurPnt, TmpSp2, VecLen, Double.MinValue)
            ' Find the included angle between the two perpendicular directions.
            DivAng = Angle3P(CurPnt, TmpPt1, TmpPt2, True)
            ' Now calculate the angle spacing between (lines) vectors.
            DivCnt = CInt(DivAng / AngSpc)
            AngInc = DivAng / DivCnt
            ' Now that the angle is determined, calculate a set of points at that location.
            Dim SegLst As New List(Of Segment)
            ' Both perpendiculars are excluded because the edge rows already cover them; a 90
            ' degree gap at 10 degrees gives fan vectors at +10 through +80, eight in all.
            For TmpAng = TmpSp1 + AngInc To TmpSp1 + DivAng - AngInc * 0.5 Step AngInc
                TmpPts = SupGenMath.PntPolar(CurPnt, TmpAng, VecLen, Double.MinValue)
                TmpSeg = New Segment
                TmpSeg.BegPnt = CurPnt
                TmpSeg.EndPnt = TmpPts
                SegLst.Add(TmpSeg)
            Next
            ' Now need to test if any of the fanned vectors ends inside the pad.
            Dim SndBit As Boolean = False
            ' A fan that points back into the pad gets no fan vectors at all.
            For Each PerExt In SegLst
                If PadPts.Encloses(PerExt.EndPnt) Then
                    SndBit = True
                    Exit For
                End If
            Next
            ' The fanned vectors are only kept when none of them ends inside the pad.
            If Not SndBit Then
                For Each PerExt In SegLst
                    OrgLst.Add(PerExt)
                Next
            End If
            ' Now need to find a set of start points between this point and the next point.
            ' Loop through the distance between the points taking increments equal the distance between parallel lines.
            TmpDst = 0.0
            TmpLen = Distance(CurPnt, NxtPnt, False)
            ' An edge of 23 with LinSpc 5 gives CInt(4.6) = 5 steps of 4.6.
            TmpCnt = CInt(TmpLen / LinSpc)
            TmpInc = TmpLen / TmpCnt
            ' The loop runs 0 To TmpCnt inclusive, so the last row starts on the next vertex,
            ' where that edge's first row also starts.
            For TmpIdx = 0 To TmpCnt
                PntSeg = New Segment
                PntSeg.BegPnt = SupGenMath.PntPolar(CurPnt, TmpVc2, TmpDst, Double.MinValue)
                PntSeg.EndPnt = SupGenMath.PntPolar(PntSeg.BegPnt, TmpVc2 + 270.0, VecLen, Double.MinValue)
                OrgLst.Add(PntSeg)
                TmpDst += TmpInc
            Next
        Next
        ' Now go through the segments looking for ones that have exactly the same start points. If there are two, then
        ' replace one with a segment ending halfway between both end points and remove the other.
        ExtSeg = New Segment
        Dim WchLst As New List(Of Segment)
        Dim CngDic As New Dictionary(Of Integer, Segment)
        For CntOrg = 0 To OrgLst.Count - 1
            PntCnt = 1
            CurSeg = OrgLst.Item(CntOrg)
            For Each ChkSeg In OrgLst
                If Not CurSeg.Equals(ChkSeg) Then
                    If ChkSeg.BegPnt.Equals(CurSeg.BegPnt) Then
                        ExtSeg = ChkSeg
                        PntCnt = PntCnt + 1
                    End If
                End If
            Next
            If PntCnt = 2 AndAlso Not WchLst.Contains(CurSeg) Then
                Dim NewPnt As Point3d = CurSeg.EndPnt.HalfWayTo(ExtSeg.EndPnt)
                Dim NewSeg As New Segment(CurSeg.BegPnt, NewPnt)
                CngDic.Add(CntOrg, NewSeg)
                WchLst.Add(ExtSeg)
            End If
        Next
        ' Changes are collected first and applied here because OrgLst cannot be modified while the
        ' For Each above walks it.
        For Each KeyPar In CngDic
            OrgLst.Item(KeyPar.Key) = KeyPar.Value
        Next
        For Each RemSeg In WchLst
            OrgLst.Remove(RemSeg)
        Next
    End Sub

    Public Function CalcVolumes() As Dictionary(Of String, String)
        Dim RsvDic As New Dictionary(Of String, String)
        Dim LocSgs As New List(Of Segment)(GetVectors())
        ' When projected vectors cross, no volumes are calculated and an empty dictionary is
        ' returned.
        If Not LocSgs.HasIntersects Then
            Using TmpTr As Transaction = ActDbs.TransactionManager.StartTransaction()
                Dim TmpCrv As Curve = TryCast(PadPts.ToPolyline, Curve)
                Dim TmpPts As New List(Of Point3d)
                Dim TmpPt3 As Point3d
                For Each StmSeg In LocSgs
                    ' The segments should be in order.
                    TmpPt3 = StmSeg.BegPnt
                    ' The pad side of each vector takes its elevation from the pad outline.
                    TmpPt3.SetElevAbsolute(TmpCrv.ElevationAtPoint(TmpPt3))
                    TmpPts.CheckAdd(TmpPt3)
                Next
                ' Now triangulate the points.
                GrdLst.Clear()
                FinLst = Triangulation.Triangulate(TmpPts, True)
                Dim NewTri As Triangle
                For Each TmpTri In FinLst
                    ' Now need to create the triangles.
                    NewTri = TmpTri.Clone
                    NewTri.ElevationA = ElevAtPoint(TmpTri.PointA, SurNam)
                    NewTri.ElevationB = ElevAtPoint(TmpTri.PointB, SurNam)
                    NewTri.ElevationC = ElevAtPoint(TmpTri.PointC, SurNam)
                    GrdLst.Add(NewTri)
                Next
                ' Repeating the first vector closes the ring, so the last strip joins back to the
                ' first.
                LocSgs.Add(LocSgs.Item(0))
                Dim FstSeg As Segment = LocSgs.Item(0)
                For SegCnt = 1 To LocSgs.Count - 1
                    Dim LstSeg As Segment = LocSgs.Item(SegCnt)
                    ' Consecutive vectors with the same start come from one vertex fan, so the
                    ' strip between them is a single triangle; otherwise it is a quadrilateral
                    ' split into two triangles.
                    If LstSeg.BegPnt.IsEqualTo(FstSeg.BegPnt) Then
                        ' The start points are identical.
                        ' Create a single triangle.
                        Dim FinTri As Triangle = New Triangle(LstSeg.BegPnt, LstSeg.EndPnt, FstSeg.EndPnt, 0)
                        FinLst.Add(FinTri)
                        ' Now create the ground triangles.
                        Dim GrdTr1 As Triangle = FinTri.Clone
                        ' Only the pad-side corners get surface elevations; vector ends that were
                        ' intersected in ProjectVectors already lie on the ground.
                        GrdTr1.ElevationA = ElevAtPoint(FinTri.PointA, SurNam)
                        GrdLst.Add(GrdTr1)
                    Else
                        ' Start points differ.
                        ' Create four triangles.
                        Dim FinTr1 As Triangle = New Triangle(FstSeg.BegPnt, FstSeg.EndPnt, LstSeg.EndPnt, 0)
                        Dim GrdTr1 As Triangle = FinTr1.Clone
                        GrdTr1.ElevationA = ElevAtPoint(FstSeg.BegPnt, SurNam)
                        Dim FinTr2 As Triangle = New Triangle(FstSeg.BegPnt, LstSeg.EndPnt, LstSeg.BegPnt, 0)
                        Dim GrdTr2 As Triangle = FinTr2.Clone
                        GrdTr2.ElevationA = ElevAtPoint(FstSeg.BegPnt, SurNam)
                        GrdTr2.ElevationC = ElevAtPoint(LstSeg.BegPnt, SurNam)
                        FinLst.Add(FinTr1)
                        FinLst.Add(FinTr2)
                        GrdLst.Add(GrdTr1)
                        GrdLst.Add(GrdTr2)
                    End If
                    FstSeg = LstSeg
                Next
                ' From here we can calculate the volumes.
                Dim TriVol As Triangulation.VolResults = GrdLst.Volumes(FinLst, True)
                ' Results are returned as text rounded to one decimal.
                RsvDic.Add("CutVol", TriVol.CutVol.ToString("0.0"))
                RsvDic.Add("FilVol", TriVol.FilVol.ToString("0.0"))
                RsvDic.Add("CutAre", TriVol.CutAra.ToString("0.0"))
                RsvDic.Add("FilAre", TriVol.FilAra.ToString("0.0"))
                RsvDic.Add("FltAre", TriVol.FltAra.ToString("0.0"))
                RsvDic.Add("PriAre", TriVol.PriAra.ToString("0.0"))
                RsvDic.Add("SecAre", TriVol.SecAra.ToString("0.0"))
                TmpTr.Commit()
            End Using
        End If
        Return RsvDic
    End Function

    Public Function GetBoundary() As List(Of Point3d)
        ' The result is a copy closed by repeating the first point. Item(0) throws if
        ' BuildBoundary produced no points.
        GetBoundary = New List(Of Point3d)(BndPts)
        GetBoundary.Add(GetBoundary.Item(0))
    End Function

    Public Function GetFinishTri() As List(Of Triangle)
        ' This is the live list, not a copy.
        GetFinishTri = FinLst
    End Function

    Public Function GetGroundTri() As List(Of Triangle)
        GetGroundTri = GrdLst
    End Function

    Public Function GetPadBase() As List(Of Point3d)
        GetPadBase = New List(Of Point3d)(PadPts)
        GetPadBase.Add(GetPadBase.Item(0))
    End Function

    Public Function GetVectors() As List(Of Segment)
        GetVectors = PrjLst
    End Function

    Public Sub Initialize(ByVal UsePts As List(Of Point3d))
        ' Note this routine could be used more than once, so need to clear the lists.
        If Not UsePts.Clockwise() Then UsePts.Reverse()
        PadPts = UsePts.Closed(False, 0.00000001)
        OrgLst.Clear()
        PrjLst.Clear()
    End Sub
    ''' <summary>
    ''' The vectors depend on the pad position, so they are cleared and must be rebuilt after a
    ''' move.
    ''' </summary>
    Public Sub MovePadBase(ByVal OfsVec As Vector3d)
        Dim CntPnt As Integer
        For CntPnt = 0 To PadPts.Count - 1
            PadPts(CntPnt) = New Point3d(PadPts(CntPnt).X + OfsVec.X, PadPts(CntPnt).Y + OfsVec.Y, PadPts(CntPnt).Z + OfsVec.Z)
        Next
        OrgLst.Clear()
        PrjLst.Clear()
    End Sub

    Public Sub ProjectVectors()
        PrjLst.Clear()
        Dim TmpElv As Double
        Dim TmpPt1 As Point3d
        Dim TmpPt2 As Point3d
        Dim TmpPt3 As Point3d
        For Each StmSeg In OrgLst
            ' Note this routine uses the projection distance to modify the stream angle.
            TmpPt1 = StmSeg.BegPnt
            TmpPt2 = StmSeg.EndPnt
            TmpElv = TmpPt2.Z
            Dim TmpDbl As Double = ElevAtPoint(StmSeg.BegPnt, SurNam)
            ' Values at or below -32767 mean no surface under the start point; the vector is then
            ' kept unprojected.
            If TmpDbl > -32767.0 Then
                ' Ground above the pad edge means cut, so the vector is aimed upward to meet the
                ' surface; otherwise it is aimed downward.
                If TmpDbl > StmSeg.BegPnt.Z Then
                    TmpElv += VecLen * CutFac
                Else
                    TmpElv -= VecLen * FilFac
                End If
                TmpPt2.SetElevAbsolute(TmpElv)
                TmpPt3 = Intersection(SurNam, TmpPt1, TmpPt2)
                ' A default Point3d means no intersection was found, and the end point is left
                ' unchanged.
                If Not TmpPt3.Equals(New Point3d()) Then
                    StmSeg.EndPnt = TmpPt3
                End If
            End If
            PrjLst.Add(StmSeg)
        Next
    End Sub
End Class
