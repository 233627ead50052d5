' Drapes selected drawing entities onto a named surface by replacing Z values with the surface
' elevation plus a vertical offset typed on the form. SelObj_Click stores the user's selection in
' OidLst. Accept_Click then opens every stored entity inside one transaction and picks a treatment
' from its runtime class name, with SurfacePoint supplying each new elevation. The nested
' DrapeMesh fills a four-cornered outline with a grid of points, so that faces and raster images
' can become polygon meshes that follow the terrain. MaterialFromImage gives a draped image mesh a
' material textured with that image's file, and the interval value is kept in the registry between
' sessions.
Imports System.IO
Imports ACSMGR = Autodesk.AutoCAD.ApplicationServices.Core
Imports ACAGIR = Autodesk.AutoCAD.GraphicsInterface
Imports OBJDXF = Autodesk.AutoCAD.DatabaseServices
Imports OBJGEO = Autodesk.AutoCAD.Geometry
Imports OBJGEX = Autodesk.AutoCAD.EditorInput
Imports OBJSYM = Autodesk.AutoCAD.Colors
Imports OBJTRN = Autodesk.AutoCAD.DatabaseServices.Transaction

Imports MapWorksMath.SupGenDouble
Imports MapWorksMath.SupGenMath

Imports SupExtPoint2d = MapWorksData.SupExtPoint2d
Imports SupExtPoint3d = MapWorksData.SupExtPoint3d

Public Class SurDrape

    ''' <summary>
    ''' Replaced whole on each successful selection and empty until then, so Accept with nothing
    ''' selected runs no iterations and commits an unchanged transaction.
    ''' </summary>
    Private OidLst As New List(Of OBJDXF.ObjectId)

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        ' Val yields 0 for text it cannot parse and Abs turns a negative entry positive, so "-10"
        ' becomes 10, while 0 means no resampling and only existing vertices are draped.
        Dim PrjInt As Double = Math.Abs(Val(IntVal.Text))

        ProgressInit(SupExtEditor.ActEdt, "Processing: ", OidLst.Count)

        Dim DwgDbs As OBJDXF.Database = ACSMGR.Application.DocumentManager.MdiActiveDocument.Database
        ' All edits share this transaction, which is committed only after the loop, so an
        ' exception partway through disposes it uncommitted and rolls back every entity.
        Using DwgTrn As OBJTRN = DwgDbs.TransactionManager.StartTransaction

            Dim DwgBlk As OBJDXF.BlockTableRecord = CType(DwgTrn.GetObject(DwgDbs.CurrentSpaceId, OBJDXF.OpenMode.ForWrite), OBJDXF.BlockTableRecord)

            For Each SrcOid As OBJDXF.ObjectId In OidLst

                ' The fourth argument forces the open on locked layers, so entities on locked
                ' layers are draped too.
                Dim SrcEnt As OBJDXF.Entity = CType(DwgTrn.GetObject(SrcOid, OBJDXF.OpenMode.ForWrite, False, True), OBJDXF.Entity)

                ' Dispatch uses the class name string: Face is a 3DFACE and Polyline is an
                ' LWPOLYLINE. Other selected types, such as arcs, circles, text and block inserts,
                ' reach Case Else and are only moved vertically.
                Select Case SrcEnt.GetType.Name

                    Case "Face"

                        Dim SrcFac As OBJDXF.Face = CType(SrcEnt, OBJDXF.Face)
                        ' The four corners are draped in place first, so the face keeps its new
                        ' shape even when the meshing below is skipped or refused.
                        For VtxInd As Int16 = 0 To 3
                            SrcFac.SetVertexAt(VtxInd, SurfacePoint(SrcFac.GetVertexAt(VtxInd)))
                        Next

                        ' *** If Interval Specified, Mesh Object & Erase Original
                        If PrjInt > 0 AndAlso SupExtFace.UniquePoints(SrcFac).Count = 4 Then

                            ' Meshing needs a planar area above four squared intervals. For
                            ' example, interval 25 needs an area over 2500. A face with a repeated
                            ' corner fails the four-unique-points test and stays a draped face.
                            If SupExtFace.Area2D(SrcFac) > (PrjInt * PrjInt * 4) Then

                                Dim FacMsh As New DrapeMesh(SupExtFace.Points(SrcFac), PrjInt)
                                ' TotalCells counts grid points, and the grid is refused at 32767
                                ' or more, so 200 by 200 (40000) is skipped and the draped face
                                ' remains.
                                If FacMsh.TotalCells < Short.MaxValue Then
                                    For RowInd As Int32 = 0 To FacMsh.RowCnt - 1
                                        For ColInd As Int32 = 0 To FacMsh.ColCnt - 1
                                            FacMsh(RowInd, ColInd) = SurfacePoint(FacMsh(RowInd, ColInd))
                                        Next
                                    Next
                                    Dim SrcMsh As OBJDXF.PolygonMesh = FacMsh.ToPolygonMesh
                                    SrcMsh.SetPropertiesFrom(SrcEnt)
                                    DwgBlk.AppendEntity(SrcMsh)
                                    DwgTrn.AddNewlyCreatedDBObject(SrcMsh, True)
                                    ' The face is erased only after the mesh is in the database,
                                    ' and it stays in place when the grid is refused.
                                    SrcFac.Erase()
                                End If

                            Else
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                            End If

                        End If


                    Case "Line", "Polyline", "Polyline2d"

                        ' Only Polyline and Polyline2d copy their closed flag, so a Line always
                        ' yields an open result.
                        Dim Closed As Boolean = False
                        Dim CrvPts As New List(Of OBJGEO.Point3d)

                        If TypeOf SrcEnt Is OBJDXF.Line Then
                            Dim SrcLin As OBJDXF.Line = CType(SrcEnt, OBJDXF.Line)
                            CrvPts.Add(SrcLin.StartPoint)
                            CrvPts.Add(SrcLin.EndPoint)

                        ElseIf TypeOf SrcEnt Is OBJDXF.Polyline Then
                            Dim SrcPly As OBJDXF.Polyline = CType(SrcEnt, OBJDXF.Polyline)
                            ' Only vertex positions are read, so without an interval any bulge
                            ' arcs in the source become straight segments in the 3D result.
                            For VrtInd As Int32 = 0 To SrcPly.NumberOfVertices - 1
                                CrvPts.Add(SrcPly.GetPoint3dAt(VrtInd))
                            Next
                            Closed = SrcPly.Closed

                        ElseIf TypeOf SrcEnt Is OBJDXF.Polyline2d Then
                            Dim Ply2D As OBJDXF.Polyline2d = CType(SrcEnt, OBJDXF.Polyline2d)
                            For Each VrtOid As Autodesk.AutoCAD.DatabaseServices.ObjectId In Ply2D
                                Dim Vrt2D As OBJDXF.Vertex2d = CType(DwgTrn.GetObject(VrtOid, OBJDXF.OpenMode.ForRead, False, True), OBJDXF.Vertex2d)
                                CrvPts.Add(Vrt2D.Position)
                            Next
                            Closed = Ply2D.Closed

                        End If

                        ' *** Rebuild Curve if Interval Specified
                        If PrjInt > 0 Then CrvPts = SupExtEntity.Points(SrcEnt, PrjInt)

                        ' *** Process Points & Create 3D Polyline
                        For PrcInd As Int32 = 0 To CrvPts.Count - 1
                            ' Each point, original vertex or resampled, keeps X and Y and takes
                            ' the surface Z. Points with no surface elevation come back unchanged.
                            CrvPts(PrcInd) = SurfacePoint(CrvPts(PrcInd))
                        Next
                        ' Every Line, Polyline and Polyline2d is replaced by a simple 3D polyline.
                        Using PlyRes As New OBJDXF.Polyline3d(OBJDXF.Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(CrvPts), Closed)
                            PlyRes.SetDatabaseDefaults(DwgDbs)
                            PlyRes.SetPropertiesFrom(SrcEnt)
                            DwgBlk.AppendEntity(PlyRes)
                            DwgTrn.AddNewlyCreatedDBObject(PlyRes, True)
                            ' SwapIdWith gives the new polyline the source's ObjectId and handle,
                            ' so existing references now reach the draped polyline. The erase that
                            ' follows removes the old geometry, which now carries the new id.
                            PlyRes.SwapIdWith(SrcEnt.ObjectId, True, True)
                            SrcEnt.Erase(True)
                        End Using

                    Case "Polyline3d"

                        Dim Ply3D As OBJDXF.Polyline3d = CType(SrcEnt, OBJDXF.Polyline3d)
                        For Each VrtOid As Autodesk.AutoCAD.DatabaseServices.ObjectId In Ply3D
                            ' 3D polylines are edited in place vertex by vertex, and the interval
                            ' is ignored for them.
                            Dim Vrt3D As OBJDXF.PolylineVertex3d = CType(DwgTrn.GetObject(VrtOid, OBJDXF.OpenMode.ForWrite, False, True), OBJDXF.PolylineVertex3d)
                            Vrt3D.Position = SurfacePoint(Vrt3D.Position)
                        Next


                    Case "RasterImage"

                        Dim ImgRef As OBJDXF.RasterImage = CType(SrcEnt, OBJDXF.RasterImage)
                        Dim ImgOrn As OBJGEO.CoordinateSystem3d = ImgRef.Orientation
                        Dim ImgXax As OBJGEO.Vector3d = ImgOrn.Xaxis
                        ' GetAngleTo returns an unsigned angle, so a rotation in either direction
                        ' gives a nonzero value and only unrotated images are draped.
                        Dim RotAzm As Double = ImgXax.GetAngleTo(New OBJGEO.Vector3d(1, 0, 0))

                        If FuzzEqual(RotAzm, 0, 0.0001) Then
                            Dim ImgPts As List(Of OBJGEO.Point3d) = SupExtRasterRef.Corners(ImgRef)
                            ' With no interval, DrapeMesh falls back to a 2 by 2 grid, so the mesh
                            ' is just the four draped corners. The image itself is not erased, and
                            ' the mesh is added alongside it.
                            Dim DrpMsh As New DrapeMesh(ImgPts, PrjInt)
                            If DrpMsh.TotalCells < Short.MaxValue Then
                                For RowInd As Int32 = 0 To DrpMsh.RowCnt - 1
                                    For ColInd As Int32 = 0 To DrpMsh.ColCnt - 1
                                        DrpMsh.Point(RowInd, ColInd) = SurfacePoint(DrpMsh.Point(RowInd, ColInd))
                                    Next
                                Next
                                Dim DrpPly As OBJDXF.PolygonMesh = DrpMsh.ToPolygonMesh
                                DrpPly.SetPropertiesFrom(SrcEnt)
                                DwgBlk.AppendEntity(DrpPly)
                                DwgTrn.AddNewlyCreatedDBObject(DrpPly, True)
                                Dim RefMat As OBJDXF.ObjectId = MaterialFromImage(ImgRef)
                                ' A null id, from a missing file or a rotated image, leaves the
                                ' mesh with its default material.
                                If Not RefMat.IsNull Then DrpPly.MaterialId = RefMat
                            Else
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                            End If
                        Else
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Rotated Images Currently UnSupported !!!", True)
                        End If

                    Case "Spline"

                        Dim Spl3D As OBJDXF.Spline = CType(SrcEnt, OBJDXF.Spline)
                        ' Only fit points are moved, so a spline without fit data is left
                        ' unchanged.
                        If Spl3D.HasFitData Then
                            For FpnInd As Int32 = 0 To Spl3D.NumFitPoints - 1
                                Spl3D.SetFitPointAt(FpnInd, SurfacePoint(Spl3D.GetFitPointAt(FpnInd)))
                            Next
                        End If

                    Case Else

                        ' Only the first point returned for the entity is sampled, and the whole
                        ' entity shifts by that point's change in Z, which keeps its shape. For
                        ' example, Z 10 draped to 12.5 moves it up 2.5. When no elevation is
                        ' found, the difference is zero and nothing moves.
                        Dim OrgPnt As OBJGEO.Point3d = SupExtEntity.Points(SrcEnt, -1)(0)
                        Dim PrcPnt As OBJGEO.Point3d = SurfacePoint(OrgPnt)
                        If PrcPnt.Z <> OrgPnt.Z Then
                            Dim OfsMtx As OBJGEO.Matrix3d = OBJGEO.Matrix3d.Displacement(New OBJGEO.Vector3d(0, 0, PrcPnt.Z - OrgPnt.Z))
                            SrcEnt.TransformBy(OfsMtx)
                        End If

                End Select

                ' Bumped once per selected id, which matches the count given to ProgressInit.
                ProgressBump(SupExtEditor.ActEdt)
            Next

            DwgTrn.Commit()
        End Using

        ProgressStop(SupExtEditor.ActEdt)

        Close()

    End Sub

    ''' <summary>
    ''' Holds a RowCnt by ColCnt grid spanning a quadrilateral. Its corners are the input points
    ''' nearest each corner of their extents. Rows run from the lower side to the upper side and
    ''' columns from the left side to the right side, stored row-major as PolygonMesh expects.
    ''' </summary>
    Private Class DrapeMesh

        Private _ExtBox As OBJDXF.Extents3d
        Private _PntArr As OBJGEO.Point3d(,)
        Private _RowCnt As Int32
        Private _ColCnt As Int32

        ''' <summary>
        ''' Lengths of the four sides. Their averages set the grid counts.
        ''' </summary>
        Private _TopWid As Double
        Private _BotWid As Double
        Private _LftHgt As Double
        Private _RgtHgt As Double

        Private _AvgWid As Double
        Private _AvgHgt As Double

        ''' <summary>
        ''' Per-side step lengths. Each side is split into equal steps, so opposite sides of a
        ''' non-rectangular outline get different spacing.
        ''' </summary>
        Private _TopInt As Double
        Private _BotInt As Double
        Private _LftInt As Double
        Private _RgtInt As Double

        Public ReadOnly Property ColCnt As Int32
            Get
                Return _ColCnt
            End Get
        End Property

        Public Sub New(ByVal BoxPts As List(Of OBJGEO.Point3d), ByVal TarInt As Double)

            _ExtBox = SupExtPoint3d.Extents(BoxPts)

            ' Each corner comes from the input list itself. Comparisons are made against extents
            ' corners placed at Z 0.
            Dim LwrLft As OBJGEO.Point3d = SupExtPoint3d.ClosestTo(BoxPts, New OBJGEO.Point3d(_ExtBox.MinPoint.X, _ExtBox.MinPoint.Y, 0), 0)
            Dim UprLft As OBJGEO.Point3d = SupExtPoint3d.ClosestTo(BoxPts, New OBJGEO.Point3d(_ExtBox.MinPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            Dim UprRgt As OBJGEO.Point3d = SupExtPoint3d.ClosestTo(BoxPts, New OBJGEO.Point3d(_ExtBox.MaxPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            Dim LwrRgt As OBJGEO.Point3d = SupExtPoint3d.ClosestTo(BoxPts, New OBJGEO.Point3d(_ExtBox.MaxPoint.X, _ExtBox.MinPoint.Y, 0), 0)

            _TopWid = Distance(UprLft, UprRgt, False)
            _BotWid = Distance(LwrLft, LwrRgt, False)
            _LftHgt = Distance(LwrLft, UprLft, False)
            _RgtHgt = Distance(LwrRgt, UprRgt, False)

            _AvgWid = (_TopWid + _BotWid) * 0.5
            _AvgHgt = (_LftHgt + _RgtHgt) * 0.5

            ' The count is the whole number of intervals, at least two, so the result is a point
            ' count, not a cell count. For example, an average width of 100 with interval 25 gives
            ' 4 columns, spaced 100 / 3 = 33.33 apart, so the actual spacing is wider than the
            ' interval.
            _RowCnt = Math.Max(2, If(TarInt > 0, CInt(Math.Floor(_AvgHgt / TarInt)), 2))
            _ColCnt = Math.Max(2, If(TarInt > 0, CInt(Math.Floor(_AvgWid / TarInt)), 2))

            ' For example, with 4 columns, a top side of 100 steps 33.33 and a bottom side of 90
            ' steps 30.
            _TopInt = Distance(UprLft, UprRgt, False) / (_ColCnt - 1)
            _BotInt = Distance(LwrLft, LwrRgt, False) / (_ColCnt - 1)
            _LftInt = Distance(LwrLft, UprLft, False) / (_RowCnt - 1)
            _RgtInt = Distance(LwrRgt, UprRgt, False) / (_RowCnt - 1)

            ReDim _PntArr(_RowCnt - 1, _ColCnt - 1)

            For RowInd As Int32 = 0 To _RowCnt - 1

                ' The row's left and right points sit the same number of steps along their sides,
                ' measured from the lower corners.
                Dim LftPnt As OBJGEO.Point3d = PntPolar(LwrLft, Azimuth(LwrLft, UprLft), _LftInt * RowInd, Double.MinValue)
                Dim RgtPnt As OBJGEO.Point3d = PntPolar(LwrRgt, Azimuth(LwrRgt, UprRgt), _RgtInt * RowInd, Double.MinValue)

                For ColInd As Int32 = 0 To _ColCnt - 1

                    Dim BotPnt As OBJGEO.Point3d = PntPolar(LwrLft, Azimuth(LwrLft, LwrRgt), _BotInt * ColInd, Double.MinValue)
                    Dim TopPnt As OBJGEO.Point3d = PntPolar(UprLft, Azimuth(UprLft, UprRgt), _TopInt * ColInd, Double.MinValue)

                    ' The grid point comes from PntIntDirDir, using the row's side points and the
                    ' column's bottom and top points. This column pair depends only on ColInd, so
                    ' it is recomputed for every row.
                    Dim MshPnt As OBJGEO.Point3d : PntIntDirDir(LftPnt, RgtPnt, BotPnt, TopPnt, MshPnt)
                    _PntArr(RowInd, ColInd) = MshPnt

                Next

            Next


        End Sub

        ''' <summary>
        ''' As the default property, it allows Mesh(r, c) syntax, and its setter lets Accept_Click
        ''' overwrite grid points with draped ones after construction.
        ''' </summary>
        Default Public Property Point(ByVal RowInd As Int32, ByVal ColInd As Int32) As OBJGEO.Point3d
            Get
                Return _PntArr(RowInd, ColInd)
            End Get
            Set(ByVal value As OBJGEO.Point3d)
                _PntArr(RowInd, ColInd) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new row-major list on each call, so edits to the list do not reach the grid.
        ''' </summary>
        Public ReadOnly Property Points As List(Of OBJGEO.Point3d)
            Get

                Dim RtnPts As New List(Of OBJGEO.Point3d)
                For RowInd As Int32 = 0 To _RowCnt - 1
                    For ColInd As Int32 = 0 To _ColCnt - 1
                        RtnPts.Add(_PntArr(RowInd, ColInd))
                    Next
                Next

                Return RtnPts

            End Get
        End Property

        Public ReadOnly Property RowCnt As Int32
            Get
                Return _RowCnt
            End Get
        End Property

        ''' <summary>
        ''' A point count rather than a face count. For example, 4 rows by 4 columns gives 16, not
        ''' 9.
        ''' </summary>
        Public ReadOnly Property TotalCells As Int32
            Get
                Return _RowCnt * _ColCnt
            End Get
        End Property


        Public Function ToPolygonMesh() As OBJDXF.PolygonMesh

            Dim TbvPts As New OBJGEO.Point3dCollection
            For RowInd As Int32 = 0 To _RowCnt - 1
                For ColInd As Int32 = 0 To _ColCnt - 1
                    TbvPts.Add(_PntArr(RowInd, ColInd))
                Next
            Next

            ' The row count is passed as the M size and the column count as N, matching the
            ' row-major point order. Neither direction is closed.
            Return New OBJDXF.PolygonMesh(OBJDXF.PolyMeshType.SimpleMesh, _RowCnt, _ColCnt, TbvPts, False, False)

        End Function

    End Class

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub IntPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IntPik.Click

        ' Zero and negative picks are rejected at the prompt. A cancelled pick leaves the text
        ' unchanged.
        Dim GetDst As New OBJGEX.PromptDistanceOptions(vbCrLf & "DS> Interval:")
        GetDst.AllowZero = False
        GetDst.AllowNegative = False

        Dim GetRes As OBJGEX.PromptDoubleResult = ActEdt.GetDistance(GetDst)

        ' Invariant two-decimal formatting keeps a period separator, which Val in Accept_Click
        ' reads regardless of locale.
        If GetRes.Status = OBJGEX.PromptStatus.OK Then IntVal.Text = GetRes.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Saved on every close, whether through Accept, Cancel or the window itself.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Text)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) Then
            SupExtControls.SetDark(Me)
        End If

        If Not System.Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text

        ' Restores the last interval, defaulting to "25.0" on first use.
        IntVal.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "IntVal", "25.0")

        Using DbsTrn As OBJTRN = ActDbs.TransactionManager.StartTransaction
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict()))
            If SurNam.Items.Count > 0 Then
                SurNam.Text = CStr(SurNam.Items(0))
            Else
                ' With no surfaces, Accept starts disabled.
                Accept.Enabled = False
            End If

            ' *** Select Surface Matching File Name
            If SurNam.Items.Count > 0 Then
                ' A surface whose name matches the drawing's file name is preferred over the first
                ' entry.
                Dim FilStr As String = Path.GetFileNameWithoutExtension(ActDbs.Filename)
                If SurNam.Items.Contains(FilStr) Then
                    SurNam.Text = FilStr
                Else
                    SurNam.SelectedIndex = 0
                End If
            End If

        End Using

    End Sub

    Private Sub SelObj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelObj.Click

        ' The form is hidden while the user picks in the drawing and shown again whatever the
        ' outcome.
        FormHide(ActEdt, Me, False)

        Dim SelFlt As New List(Of OBJDXF.TypedValue)
        SelFlt.Add(New OBJDXF.TypedValue(OBJDXF.DxfCode.Start, "3DFACE,3DPOLYLINE,ARC,CIRCLE,ELLIPSE,IMAGE,INSERT,LINE,LWPOLYLINE,MLINE,MTEXT,POINT,POLYLINE,SOLID,SPLINE"))
        Dim SelFil As New OBJGEX.SelectionFilter(SelFlt.ToArray)
        Dim SelRes As OBJGEX.PromptSelectionResult = ActEdt.GetSelection(SelFil)

        ' A cancelled or empty selection keeps the previous OidLst and label.
        If SelRes.Status = OBJGEX.PromptStatus.OK Then
            OidLst = New List(Of OBJDXF.ObjectId)(SelRes.Value.GetObjectIds)
            ResStr.Text = "(" & OidLst.Count.ToString & ") Objects"
            Accept.Enabled = True
        End If

        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Key used both for the registry value and for the help topic.
    ''' </summary>
    Private ObjKey As String = "SurDrpObj"

    ''' <summary>
    ''' Scales each of the first three rows of the upper 3 by 3 block to unit length and keeps the
    ''' translation column and bottom row. For example, a row of (2, 0, 0) becomes (1, 0, 0).
    ''' </summary>
    Public Sub RemoveScaling(ByRef mx As OBJGEO.Matrix3d)

        Dim VecLst As New List(Of OBJGEO.Vector3d)
        For VecInd As Int32 = 0 To 2
            Dim VecTmp As New OBJGEO.Vector3d(mx(VecInd, 0), mx(VecInd, 1), mx(VecInd, 2))
            VecTmp = VecTmp.GetNormal
            VecLst.Add(VecTmp)
        Next

        mx = New OBJGEO.Matrix3d(New Double() {VecLst(0).X, VecLst(0).Y, VecLst(0).Z, mx(0, 3), _
                                               VecLst(1).X, VecLst(1).Y, VecLst(1).Z, mx(1, 3), _
                                               VecLst(2).X, VecLst(2).Y, VecLst(2).Z, mx(2, 3), _
                                               mx(3, 0), mx(3, 1), mx(3, 2), mx(3, 3)})

    End Sub

    ''' <summary>
    ''' Returns the id of a material named after the image file's upper-cased base name, creating
    ''' the material when the dictionary lacks it. It returns Null when the file is missing or the
    ''' image is rotated.
    ''' </summary>
    Public Function MaterialFromImage(ByVal ImgRef As OBJDXF.RasterImage) As OBJDXF.ObjectId

        Dim ImgDid As OBJDXF.ObjectId = OBJDXF.ObjectId.Null

        Dim ImfDid As OBJDXF.ObjectId = ImgRef.ImageDefId
        Dim FilStr As String = CType(ImfDid.GetObject(OBJDXF.OpenMode.ForRead), OBJDXF.RasterImageDef).ActiveFileName
        If File.Exists(FilStr) Then

            Dim MapXfm As New OBJGEO.Matrix3d
            Dim MatNam As String = Path.GetFileNameWithoutExtension(FilStr).ToUpper

            ' *** Orientation Manipulated By Adjust Exterior Commands
            If FuzzEqual(-ImgRef.Orientation.Xaxis.GetAngleTo(New OBJGEO.Vector3d(1, 0, 0)), 0, 0.0001) Then
                ' A zero rotation is an identity transform, so the planar mapping is applied in
                ' the object's own frame unchanged.
                MapXfm = OBJGEO.Matrix3d.Rotation(0, OBJGEO.Vector3d.ZAxis, New OBJGEO.Point3d(0, 0, 0))
            Else
                ' *** Rotated Images Currently Not Supported
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Rotated Images Currently Not Supported !!!", True)
                Return OBJDXF.ObjectId.Null
            End If

            Dim MatClr As New OBJSYM.EntityColor(150, 150, 150)

            ' *** Update Material Dictionary
            Dim MatDid As OBJDXF.ObjectId = ActDbs.MaterialDictionaryId
            Dim MatDct As OBJDXF.DBDictionary = CType(MatDid.GetObject(OBJDXF.OpenMode.ForWrite), OBJDXF.DBDictionary)
            ' An existing material of that name is reused as it is. Images that share a base name
            ' in different folders therefore share one material.
            If Not MatDct.Contains(MatNam) Then

                Dim ImgMap As New ACAGIR.Mapper(ACAGIR.Projection.Planar, _
                                                ACAGIR.Tiling.Crop, _
                                                ACAGIR.Tiling.Crop, _
                                                ACAGIR.AutoTransform.[Object], _
                                                MapXfm)
                Dim ImgTex As New ACAGIR.ImageFileTexture
                ImgTex.SourceFileName = FilStr
                Dim ImgRem As New ACAGIR.MaterialMap(ACAGIR.Source.File, _
                                                     ImgTex, _
                                                     1, _
                                                     ImgMap)
                ' Override mixes the fixed grey with the image texture in the diffuse channel.
                Dim MatClc As New ACAGIR.MaterialColor(ACAGIR.Method.Override, 1, MatClr)
                Dim MatDif As New ACAGIR.MaterialDiffuseComponent(MatClc, ImgRem)

                Dim MatObj As New OBJDXF.Material
                MatObj.Name = MatNam
                MatObj.Description = "Added by MapWorks [" & Now.ToString & "]"
                MatObj.Diffuse = MatDif
                MatObj.Reflectivity = 1
                ' The same image map serves as both diffuse and reflection source.
                MatObj.Reflection = ImgRem
                MatObj.SelfIllumination = 1

                ImgDid = MatDct.SetAt(MatNam, MatObj)
                SupExtEditor.ActTrn.AddNewlyCreatedDBObject(MatObj, True)

            Else
                ImgDid = CType(MatDct(MatNam), OBJDXF.ObjectId)
            End If


        End If

        Return ImgDid


    End Function

    ''' <summary>
    ''' Samples the surface named in SurNam at the point's X and Y. A result of -9999 or lower
    ''' counts as no elevation, and the point returns unchanged.
    ''' </summary>
    Private Function SurfacePoint(ByVal PrcPnt As OBJGEO.Point3d) As OBJGEO.Point3d

        Dim SrfElv As Double = Surfaces.ElevAtPoint(PrcPnt, SurNam.Text)
        If SrfElv > -9999 Then

            ' The VerOfs text is read on every call. For example, surface 102.4 with offset 1.5
            ' gives Z 103.9.
            Return New OBJGEO.Point3d(PrcPnt.X, PrcPnt.Y, SrfElv + SupExtStrings.ToDouble(VerOfs.Text))

        Else
            ' **** Return Original Point
            Return PrcPnt
        End If


    End Function

End Class
