Imports Teigha.DatabaseServices
Imports Teigha.Geometry

' Support members the Dlg009a dialogs call.

Partial Public Class GenCurve

#Region "Constructors"
    ''' <summary>Solves the arc from its begin and end point and the bulge of the begin vertex.</summary>
    Public Sub New(ByVal ArcBeg As Point3d, ByVal ArcEnd As Point3d, ByVal BulVal As Double)
        Me.New("BC", BulVal, SupGenMath.Distance(ArcBeg, ArcEnd, False))
        BegPnt = ArcBeg
        EndPnt = ArcEnd
        SolvePoints()
    End Sub
#End Region

#Region "Radial azimuths"
    ''' <summary>Azimuth from the begin point to the centre (radial in).</summary>
    Public ReadOnly Property BegCen As Double
        Get
            Return SupGenMath.Azimuth(BegPnt, CenPnt)
        End Get
    End Property
    ''' <summary>Azimuth from the centre to the end point (radial out).</summary>
    Public ReadOnly Property CenEnd As Double
        Get
            Return SupGenMath.Azimuth(CenPnt, EndPnt)
        End Get
    End Property
#End Region

End Class

Partial Public Module SupExtStrings

#Region "Mid"
    ''' <summary>Overwrites Length characters of Str from the 1-based Start with NewTxt, as the Mid statement; a start outside Str changes nothing.</summary>
    Public Sub SetMiddle(ByRef Str As String, ByVal Start As Integer, ByVal Length As Integer, ByVal NewTxt As String)
        If Start < 1 OrElse Start > Len(Str) OrElse Length < 1 Then Exit Sub
        Mid(Str, Start, Length) = NewTxt
    End Sub
#End Region

End Module

Partial Public Module SupExtPolyline

#Region "Vertices"
    ''' <summary>Removes the vertices that lie in line (plan view) with their neighbours between two straight segments.</summary>
    ''' <remarks>An open polyline keeps its end vertices; a closed one wraps round.</remarks>
    Public Sub RemoveInline(ByVal WrkPln As Polyline)
        Dim VtxIdx As Integer = If(WrkPln.Closed, 0, 1)
        While WrkPln.NumberOfVertices > 2 AndAlso VtxIdx < WrkPln.NumberOfVertices - If(WrkPln.Closed, 0, 1)
            Dim VtxCnt As Integer = WrkPln.NumberOfVertices
            Dim BakIdx As Integer = (VtxIdx - 1 + VtxCnt) Mod VtxCnt
            Dim ForIdx As Integer = (VtxIdx + 1) Mod VtxCnt
            If WrkPln.GetBulgeAt(BakIdx) = 0 AndAlso WrkPln.GetBulgeAt(VtxIdx) = 0 Then
                Dim CurPnt As Point3d = WrkPln.GetPoint3dAt(VtxIdx)
                Dim FotPnt As Point3d = SupGenMath.PntPerpendicular(WrkPln.GetPoint3dAt(BakIdx), WrkPln.GetPoint3dAt(ForIdx), CurPnt)
                If SupGenMath.Distance(FotPnt, CurPnt, False) <= 0.000001 Then
                    WrkPln.RemoveVertexAt(VtxIdx)
                    Continue While
                End If
            End If
            VtxIdx += 1
        End While
    End Sub
#End Region

End Module

Partial Public Module SupExtBlockRec

#Region "Hatches"
    ''' <summary>Adds a hatch of the named pattern and scale over the outline of an object.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddHatch(ByVal BlkRec As BlockTableRecord, ByVal ObjOid As ObjectId, ByVal PatNam As String, ByVal PatSca As Double) As Hatch
        Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
        Dim BndPts As New Point2dCollection
        For Each BndPnt As Point3d In SupExtEntity.Points(ObjEnt, 0.0)
            BndPts.Add(New Point2d(BndPnt.X, BndPnt.Y))
        Next
        Dim NewHat As New Hatch()
        NewHat.SetDatabaseDefaults(BlkRec.Database)
        BlkRec.AppendEntity(NewHat)
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(NewHat, True)
        NewHat.SetHatchPattern(HatchPatternType.PreDefined, PatNam)
        If PatSca > 0 Then NewHat.PatternScale = PatSca
        NewHat.AppendLoop(HatchLoopTypes.Outermost, BndPts, New DoubleCollection(New Double(BndPts.Count - 1) {}))
        NewHat.EvaluateHatch(True)
        Return NewHat
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Draw Order"
    ''' <summary>Brings the model space objects to the front of the drawing order, over what was drawn under them.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ModelFloat(ByVal ActDbs As Database, ByVal OidLst As List(Of ObjectId))
        Using WrkTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            SupExtBlockRec.MoveToTop(ModelSpace(ActDbs, OpenMode.ForWrite), OidLst)
            WrkTrn.Commit()
        End Using
    End Sub
#End Region

End Module
