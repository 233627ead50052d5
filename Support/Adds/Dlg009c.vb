Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Module SupGenSystem

#Region "Speech"
    ''' <summary>
    ''' Speaks the text with the system's speech engine. SpkFlg 1 returns at once (asynchronous),
    ''' 0 waits until done. Without a speech engine on the machine nothing is said.
    ''' </summary>
    Public Sub Speak(ByVal SpkTxt As String, ByVal SpkFlg As Integer)
        Dim SpkTyp As Type = Type.GetType("System.Speech.Synthesis.SpeechSynthesizer, System.Speech, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35", False)
        If SpkTyp Is Nothing OrElse String.IsNullOrEmpty(SpkTxt) Then Exit Sub
        Try
            Dim SpkObj As Object = Activator.CreateInstance(SpkTyp)
            If (SpkFlg And 1) = 1 Then
                SpkTyp.GetMethod("SpeakAsync", New Type() {GetType(String)}).Invoke(SpkObj, New Object() {SpkTxt})
            Else
                SpkTyp.GetMethod("Speak", New Type() {GetType(String)}).Invoke(SpkObj, New Object() {SpkTxt})
                CType(SpkObj, IDisposable).Dispose()
            End If
        Catch ex As Exception
            ' No voice installed: stay silent.
        End Try
    End Sub
#End Region

End Module

Partial Public Module SupExtEntity

#Region "Shown Properties"
    ''' <summary>The color index the entity is drawn with: ByLayer (256) gives the layer's color.</summary>
    <Extension>
    Public Function ColorShown(ByVal WrkEnt As Entity) As Integer
        If WrkEnt.ColorIndex <> 256 OrElse WrkEnt.LayerId.IsNull Then Return WrkEnt.ColorIndex
        Dim LayRec As LayerTableRecord = WrkEnt.LayerId.GetObject(OpenMode.ForRead)
        Return LayRec.Color.ColorIndex
    End Function

    ''' <summary>The linetype name the entity is drawn with: ByLayer gives the layer's linetype.</summary>
    <Extension>
    Public Function LtypeShown(ByVal WrkEnt As Entity) As String
        If Not String.Equals(WrkEnt.Linetype, "ByLayer", StringComparison.OrdinalIgnoreCase) OrElse WrkEnt.LayerId.IsNull Then Return WrkEnt.Linetype
        Dim LayRec As LayerTableRecord = WrkEnt.LayerId.GetObject(OpenMode.ForRead)
        If LayRec.LinetypeObjectId.IsNull Then Return "Continuous"
        Return CType(LayRec.LinetypeObjectId.GetObject(OpenMode.ForRead), LinetypeTableRecord).Name
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Blocks"
    ''' <summary>
    ''' Erases the drawn view blocks (comments "key,scale" written by the drawing routines) that no
    ''' block reference uses any more, e.g. a profile whose insert was cancelled or erased.
    ''' </summary>
    <Extension>
    Public Sub BlockAudit(ByVal WrkDbs As Database)
        Using AudTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            Dim BlkTbl As BlockTable = AudTrn.GetObject(WrkDbs.BlockTableId, OpenMode.ForRead)
            For Each BlkOid As ObjectId In BlkTbl
                Dim BlkRec As BlockTableRecord = AudTrn.GetObject(BlkOid, OpenMode.ForRead)
                If BlkRec.IsLayout OrElse BlkRec.IsFromExternalReference OrElse BlkRec.IsDependent Then Continue For
                Dim CmtPrt() As String = If(BlkRec.Comments, "").Split(","c)
                If CmtPrt.Length <> 2 OrElse CmtPrt(0).Length <> 17 OrElse Not IsNumeric(CmtPrt(0)) Then Continue For
                If BlkRec.GetBlockReferenceIds(True, False).Count > 0 Then Continue For
                BlkRec.UpgradeOpen()
                BlkRec.Erase()
            Next
            AudTrn.Commit()
        End Using
    End Sub
#End Region

End Module

Partial Public Module SupExtPoint3d

#Region "Point Lists"
    ''' <summary>A copy of the points with every coordinate multiplied by SclFac (about the origin).</summary>
    <Extension>
    Public Function Scaled(ByVal PntLst As List(Of Point3d), ByVal SclFac As Double) As List(Of Point3d)
        Return PntLst.Select(Function(p) New Point3d(p.X * SclFac, p.Y * SclFac, p.Z * SclFac)).ToList
    End Function

    ''' <summary>
    ''' Face list of a plan (XY) Delaunay triangulation of the points, in mesh form: 3 and the three
    ''' point indices per face (e.g. 3,0,1,2,3,1,3,2). Points repeated in plan are used once.
    ''' </summary>
    <Extension>
    Public Function MeshIndex(ByVal PntLst As List(Of Point3d)) As List(Of Integer)
        Dim RetVal As New List(Of Integer)
        If PntLst.Count < 3 Then Return RetVal
        Dim MinX As Double = PntLst.Min(Function(p) p.X), MaxX As Double = PntLst.Max(Function(p) p.X)
        Dim MinY As Double = PntLst.Min(Function(p) p.Y), MaxY As Double = PntLst.Max(Function(p) p.Y)
        Dim DltMax As Double = Math.Max(Math.Max(MaxX - MinX, MaxY - MinY), 1.0) * 20.0
        Dim MidX As Double = (MinX + MaxX) / 2, MidY As Double = (MinY + MaxY) / 2
        ' Bowyer-Watson: start from a triangle around all points (indices -1, -2, -3).
        Dim VtxX As New Dictionary(Of Integer, Double), VtxY As New Dictionary(Of Integer, Double)
        VtxX(-1) = MidX - DltMax : VtxY(-1) = MidY - DltMax
        VtxX(-2) = MidX : VtxY(-2) = MidY + DltMax
        VtxX(-3) = MidX + DltMax : VtxY(-3) = MidY - DltMax
        Dim TriLst As New List(Of Integer())
        TriLst.Add(New Integer() {-1, -2, -3})
        Dim PlnSet As New HashSet(Of String)
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim CurPnt As Point3d = PntLst(PntIdx)
            If Not PlnSet.Add(CurPnt.X.ToString("R") & "," & CurPnt.Y.ToString("R")) Then Continue For
            VtxX(PntIdx) = CurPnt.X : VtxY(PntIdx) = CurPnt.Y
            Dim BadLst As List(Of Integer()) = TriLst.Where(Function(t) InCircle(VtxX, VtxY, t, CurPnt.X, CurPnt.Y)).ToList
            Dim EdgPnt As New Dictionary(Of String, Integer())
            Dim EdgNum As New Dictionary(Of String, Integer)
            For Each BadTri As Integer() In BadLst
                For EdgIdx As Integer = 0 To 2
                    Dim EdgA As Integer = BadTri(EdgIdx), EdgB As Integer = BadTri((EdgIdx + 1) Mod 3)
                    Dim EdgKey As String = Math.Min(EdgA, EdgB) & "," & Math.Max(EdgA, EdgB)
                    If EdgNum.ContainsKey(EdgKey) Then
                        EdgNum(EdgKey) += 1
                    Else
                        EdgNum(EdgKey) = 1
                        EdgPnt(EdgKey) = New Integer() {EdgA, EdgB}
                    End If
                Next
                TriLst.Remove(BadTri)
            Next
            ' The hole's outline (edges of one removed triangle only) is joined to the new point.
            For Each EdgKey As String In EdgNum.Keys
                If EdgNum(EdgKey) = 1 Then TriLst.Add(New Integer() {EdgPnt(EdgKey)(0), EdgPnt(EdgKey)(1), PntIdx})
            Next
        Next
        For Each CurTri As Integer() In TriLst
            If CurTri.Min < 0 Then Continue For
            ' Faces are given counter-clockwise in plan.
            Dim CrsVal As Double = (VtxX(CurTri(1)) - VtxX(CurTri(0))) * (VtxY(CurTri(2)) - VtxY(CurTri(0))) - (VtxY(CurTri(1)) - VtxY(CurTri(0))) * (VtxX(CurTri(2)) - VtxX(CurTri(0)))
            If Math.Abs(CrsVal) < 0.000000000001 Then Continue For
            RetVal.Add(3)
            If CrsVal > 0 Then RetVal.AddRange(CurTri) Else RetVal.AddRange(New Integer() {CurTri(0), CurTri(2), CurTri(1)})
        Next
        Return RetVal
    End Function

    ''' <summary>True when the point lies inside the circle through the triangle's corners.</summary>
    Private Function InCircle(ByVal VtxX As Dictionary(Of Integer, Double), ByVal VtxY As Dictionary(Of Integer, Double), ByVal CurTri As Integer(), ByVal PntX As Double, ByVal PntY As Double) As Boolean
        Dim AX As Double = VtxX(CurTri(0)) - PntX, AY As Double = VtxY(CurTri(0)) - PntY
        Dim BX As Double = VtxX(CurTri(1)) - PntX, BY As Double = VtxY(CurTri(1)) - PntY
        Dim CX As Double = VtxX(CurTri(2)) - PntX, CY As Double = VtxY(CurTri(2)) - PntY
        Dim DetVal As Double = (AX * AX + AY * AY) * (BX * CY - CX * BY) - (BX * BX + BY * BY) * (AX * CY - CX * AY) + (CX * CX + CY * CY) * (AX * BY - BX * AY)
        Dim OrnVal As Double = (VtxX(CurTri(1)) - VtxX(CurTri(0))) * (VtxY(CurTri(2)) - VtxY(CurTri(0))) - (VtxY(CurTri(1)) - VtxY(CurTri(0))) * (VtxX(CurTri(2)) - VtxX(CurTri(0)))
        Return If(OrnVal > 0, DetVal > 0, DetVal < 0)
    End Function
#End Region

End Module

Partial Public Module SupExtImage

#Region "Encoding"
    ''' <summary>The image as PNG bytes in base64 text (for data URIs, e.g. img src='data:image/png;base64,...').</summary>
    <Extension>
    Public Function ToBase64(ByVal WrkImg As System.Drawing.Image) As String
        If WrkImg Is Nothing Then Return ""
        Using ImgStm As New System.IO.MemoryStream
            WrkImg.Save(ImgStm, System.Drawing.Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(ImgStm.ToArray)
        End Using
    End Function
#End Region

End Module

''' <summary>
''' Where a drawn label sits on its point (DrawLabel takes it as the text's attachment number):
''' rows top, middle, bottom; columns left, centre, right.
''' </summary>
Public Enum DrawLabelJustification
    TopLeft = 1
    TopCentre = 2
    TopRight = 3
    MiddleLeft = 4
    MiddleCentre = 5
    MiddleRight = 6
    BottomLeft = 7
    BottomCentre = 8
    BottomRight = 9
End Enum

Partial Public Module SupExtSubDMesh

#Region "Ortho Grid"
    ''' <summary>
    ''' Makes the mesh from an ortho grid of points given row by row (each row west to east, rows
    ''' south to north, as the grid pick lays them out): a new row starts where X falls back. Each
    ''' cell of four neighbours becomes one quad face, e.g. 3 rows of 4 points give 6 faces.
    ''' </summary>
    <Extension>
    Public Sub ApplyOrtho(ByVal WrkMsh As SubDMesh, ByVal PntLst As List(Of Point3d))
        Dim RowBeg As New List(Of Integer) From {0}
        For PntIdx As Integer = 1 To PntLst.Count - 1
            If PntLst(PntIdx).X < PntLst(PntIdx - 1).X Then RowBeg.Add(PntIdx)
        Next
        RowBeg.Add(PntLst.Count)
        Dim FacLst As New Int32Collection
        For RowIdx As Integer = 0 To RowBeg.Count - 3
            Dim LowBeg As Integer = RowBeg(RowIdx), UppBeg As Integer = RowBeg(RowIdx + 1)
            Dim ColCnt As Integer = Math.Min(UppBeg - LowBeg, RowBeg(RowIdx + 2) - UppBeg)
            For ColIdx As Integer = 0 To ColCnt - 2
                ' Counter-clockwise in plan: lower left, lower right, upper right, upper left.
                For Each FacVal As Integer In New Integer() {4, LowBeg + ColIdx, LowBeg + ColIdx + 1, UppBeg + ColIdx + 1, UppBeg + ColIdx}
                    FacLst.Add(FacVal)
                Next
            Next
        Next
        WrkMsh.SetSubDMesh(New Point3dCollection(PntLst.ToArray), FacLst, 0)
    End Sub
#End Region

End Module
