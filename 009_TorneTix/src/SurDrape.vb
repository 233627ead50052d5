' Drapes the user's selected drawing entities onto a named surface by replacing point elevations
' with the surface elevation plus a vertical offset taken from the form. SelObj_Click fills the id
' list, and Accept_Click then walks it in one transaction, handling each entity by its runtime
' type name. Faces and unrotated raster images become polygon meshes sampled on the nested
' DrapeMesh grid. Lines and 2D polylines are rebuilt as densified 3D polylines that take over the
' original ObjectId, while 3D polylines and spline fit points are moved in place and other
' entities are shifted vertically as a whole. The interval text is loaded from the registry when
' the form loads and saved back when it closes.
Option Explicit On
Option Strict On

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SurDrape

    ''' <summary>
    ''' Replaced wholesale by each successful selection; Accept_Click processes exactly these ids.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Used as the registry key for the saved interval and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "SurDrpObj"

    ''' <summary>
    ''' Builds a rows-by-columns grid of points inside a four-sided outline so the outline can be
    ''' sampled at roughly the target interval and turned into a polygon mesh.
    ''' </summary>
    Private Class DrapeMesh
        Private _ExtBox As Extents3d
        Private _PntArr(,) As Point3d

        Private _RowCnt, _ColCnt As Integer
        Private _TopWid, _BotWid, _LftHgt, _RgtHgt As Double
        Private _AvgWid, _AvgHgt As Double
        Private _TopInt, _BotInt, _LftInt, _RgtInt As Double

        Public ReadOnly Property ColCnt() As Integer
            Get
                Return _ColCnt
            End Get
        End Property

        ''' <summary>
        ''' BoxPts is expected to hold the outline's corners; each corner is found as the point
        ''' nearest one corner of the 2D extents, so the outline may be skewed rather than
        ''' axis-aligned.
        ''' </summary>
        Public Sub New(ByVal BoxPts As List(Of Point3d),
                       ByVal TarInt As Double)
            _ExtBox = SupExtPoint3d.Extents(BoxPts)

            Dim PtSw As Point3d = ClosestTo(BoxPts, New Point3d(_ExtBox.MinPoint.X, _ExtBox.MinPoint.Y, 0), 0)
            Dim PtNw As Point3d = ClosestTo(BoxPts, New Point3d(_ExtBox.MinPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            Dim PtNe As Point3d = ClosestTo(BoxPts, New Point3d(_ExtBox.MaxPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            Dim PtSe As Point3d = ClosestTo(BoxPts, New Point3d(_ExtBox.MaxPoint.X, _ExtBox.MinPoint.Y, 0), 0)

            ' The two widths and two heights are measured separately because opposite edges of a
            ' skewed outline can differ in length.
            _TopWid = Distance(PtNw, PtNe, False)
            _BotWid = Distance(PtSw, PtSe, False)
            _LftHgt = Distance(PtSw, PtNw, False)
            _RgtHgt = Distance(PtSe, PtNe, False)

            ' The counts come from averaged edge lengths, so both rows share one column count and
            ' both columns share one row count.
            _AvgWid = (_TopWid + _BotWid) * 0.5
            _AvgHgt = (_LftHgt + _RgtHgt) * 0.5

            ' The count is the whole number of intervals, at least two. For example, an average
            ' height of 103.7 with interval 25 gives 4 rows.
            _RowCnt = Math.Max(2, CInt(Math.Floor(_AvgHgt / TarInt)))
            _ColCnt = Math.Max(2, CInt(Math.Floor(_AvgWid / TarInt)))

            ' Dividing by count minus one makes the first and last grid points land on the edge
            ' ends; for example, a 100 unit edge with 4 rows gives 33.33 steps at 0, 33.33, 66.67
            ' and 100.
            _TopInt = Distance(PtNw, PtNe, False) / (_ColCnt - 1)
            _BotInt = Distance(PtSw, PtSe, False) / (_ColCnt - 1)
            _LftInt = Distance(PtSw, PtNw, False) / (_RowCnt - 1)
            _RgtInt = Distance(PtSe, PtNe, False) / (_RowCnt - 1)

            ' The array is indexed row first, matching the order used by Points and ToPolygonMesh.
            ReDim _PntArr(_RowCnt - 1, _ColCnt - 1)

            Dim LftPnt, RgtPnt, BotPnt, TopPnt, MidPnt As Point3d

            ' Each row fixes a point on the left and right edges at the same fraction of their
            ' lengths, so rows follow the outline even when the two sides differ in length.
            For IdxRow As Integer = 0 To _RowCnt - 1
                LftPnt = PntPolar(PtSw, Azimuth(PtSw, PtNw), _LftInt * IdxRow, Double.MinValue)
                RgtPnt = PntPolar(PtSe, Azimuth(PtSe, PtNe), _RgtInt * IdxRow, Double.MinValue)
                For IdxCol As Integer = 0 To _ColCnt - 1
                    BotPnt = PntPolar(PtSw, Azimuth(PtSw, PtSe), _BotInt * IdxCol, Double.MinValue)
                    TopPnt = PntPolar(PtNw, Azimuth(PtNw, PtNe), _TopInt * IdxCol, Double.MinValue)

                    ' The row's left and right edge points and the column's bottom and top edge
                    ' points are passed to PntIntDirDir, which fills MidPnt with the grid point
                    ' for this cell.
                    PntIntDirDir(LftPnt, RgtPnt, BotPnt, TopPnt, MidPnt)
                    _PntArr(IdxRow, IdxCol) = MidPnt
                Next
            Next

        End Sub

        ''' <summary>
        ''' Default indexer, so callers can read and write grid points as MshObj(row, col) while
        ''' draping them.
        ''' </summary>
        Default Public Property Point(ByVal RowInd As Integer, ByVal ColInd As Integer) As Point3d
            Get
                Return _PntArr(RowInd, ColInd)
            End Get
            Set(ByVal value As Point3d)
                _PntArr(RowInd, ColInd) = value
            End Set
        End Property
        ''' <summary>
        ''' Returns a new list in row-major order on each call, so changes to the list do not reach
        ''' the grid.
        ''' </summary>
        Public ReadOnly Property Points() As List(Of Point3d)
            Get
                Points = New List(Of Point3d)
                For IdxRow As Integer = 0 To _RowCnt - 1
                    For IdxCol As Integer = 0 To _ColCnt - 1
                        Points.Add(_PntArr(IdxRow, IdxCol))
                    Next
                Next
            End Get
        End Property
        Public ReadOnly Property RowCnt() As Integer
            Get
                Return _RowCnt
            End Get
        End Property
        ''' <summary>
        ''' Counts grid points, not mesh faces; callers compare it with Short.MaxValue before
        ''' building a mesh.
        ''' </summary>
        Public ReadOnly Property TotalCells() As Integer
            Get
                Return _RowCnt * _ColCnt
            End Get
        End Property
        ''' <summary>
        ''' Points are added row by row, which is the vertex order PolygonMesh expects for an M by N
        ''' simple mesh.
        ''' </summary>
        Public Function ToPolygonMesh() As PolygonMesh
            Dim PntCol As New Point3dCollection
            For IdxRow As Integer = 0 To _RowCnt - 1
                For IdxCol As Integer = 0 To _ColCnt - 1
                    PntCol.Add(_PntArr(IdxRow, IdxCol))
                Next
            Next
            ' Rows become the M direction and columns the N direction; both closed flags are
            ' false, so the mesh is an open sheet.
            ToPolygonMesh = New PolygonMesh(PolyMeshType.SimpleMesh, _RowCnt, _ColCnt, PntCol, False, False)
        End Function
    End Class

    ''' <summary>
    ''' Each entity is opened for write, including those on locked layers, and all changes are
    ''' committed together at the end of the loop.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
        ' Val reads only a leading numeric part, so blank or non-numeric text gives 0, which turns
        ' off densifying and meshing.
        Dim TarInt As Double = Math.Abs(Val(IntVal.Text))

        ProgressInit(ActEdt, "Processing: ", OidLst.Count)

        Dim AppDoc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim AppDb As Database = AppDoc.Database
        Using AppTrn As Transaction = AppDb.TransactionManager.StartTransaction
            Dim BlkTbl As BlockTableRecord = CType(AppTrn.GetObject(AppDb.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)

            For Each TarOID As ObjectId In OidLst
                ' Entities are dispatched on their exact runtime type name, so subclasses of the
                ' named types fall to Case Else.
                Dim TarEnt As Entity = CType(AppTrn.GetObject(TarOID, OpenMode.ForWrite, False, True), Entity)
                Select Case TarEnt.GetType.Name

                    Case "Face"
                        Dim FacEnt As Face = CType(TarEnt, Face)

                        ' All four face vertices are draped first, so a face that is too small to
                        ' mesh still ends up on the surface.
                        For IdxVex As Short = 0 To 3
                            FacEnt.SetVertexAt(IdxVex, SurfacePoint(FacEnt.GetVertexAt(IdxVex)))
                        Next

                        ' Meshing is done only for true quadrilaterals, so triangular faces with a
                        ' repeated vertex stay as draped faces.
                        If TarInt > 0 AndAlso UniquePoints(FacEnt).Count = 4 Then
#Region "Drape Mesh"
                            ' The face must cover more than four squared intervals; for example,
                            ' with interval 25 it needs an area over 2500, roughly two cells by
                            ' two.
                            If SupExtFace.Area2D(FacEnt) > TarInt * TarInt * 4 Then
                                Dim MshObj As New DrapeMesh(SupExtFace.Points(FacEnt), TarInt)
                                ' When the grid has too many points, the draped face is kept and
                                ' no mesh is made.
                                If MshObj.TotalCells < Short.MaxValue Then
                                    For IdxRow As Integer = 0 To MshObj.RowCnt - 1
                                        For IdxCol As Integer = 0 To MshObj.ColCnt - 1
                                            Dim OrgPnt As Point3d = MshObj.Point(IdxRow, IdxCol)
                                            MshObj.Point(IdxRow, IdxCol) = SurfacePoint(OrgPnt)
                                        Next
                                    Next
                                    ' Grid points are interpolated from the already draped corners
                                    ' and then draped again, so interior points follow the surface
                                    ' instead of the face plane.
                                    Dim Msh3d As PolygonMesh = MshObj.ToPolygonMesh
                                    Msh3d.SetPropertiesFrom(FacEnt)
                                    BlkTbl.AppendEntity(Msh3d)
                                    AppTrn.AddNewlyCreatedDBObject(Msh3d, True)

                                    ' The face is erased only after its mesh has been added, so a
                                    ' face is never lost without a replacement.
                                    FacEnt.Erase()
                                End If
                            Else
                                EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                            End If
#End Region
                        End If

                    ' Each of these types is replaced by a new 3D polyline, because only 3D
                    ' polylines can hold a separate elevation at every vertex.
                    Case "Line", "Polyline", "Polyline2d"
                        Dim TarPnts As New List(Of Point3d)
                        Dim BlnCls As Boolean = False

                        If TypeOf TarEnt Is Line Then
                            'Locate Line Points
                            Dim LinEnt As Line = CType(TarEnt, Line)
                            TarPnts.Add(LinEnt.StartPoint)
                            TarPnts.Add(LinEnt.EndPoint)

                        ElseIf TypeOf TarEnt Is Polyline Then
                            'Locate Polyline Points
                            Dim PlnEnt As Polyline = CType(TarEnt, Polyline)
                            For PntIdx As Integer = 0 To PlnEnt.NumberOfVertices - 1
                                TarPnts.Add(PlnEnt.GetPoint3dAt(PntIdx))
                            Next
                            BlnCls = PlnEnt.Closed

                        ElseIf TypeOf TarEnt Is Polyline2d Then
                            'Locate Polyline Points
                            Dim PlnEnt As Polyline2d = CType(TarEnt, Polyline2d)
                            Dim VexIdx As ObjectId
                            Dim VexEnt As Vertex2d
                            For Each VexIdx In PlnEnt
                                VexEnt = CType(AppTrn.GetObject(VexIdx, OpenMode.ForRead, False, True), Vertex2d)
                                TarPnts.Add(VexEnt.Position)
                            Next
                            BlnCls = PlnEnt.Closed
                        End If
                        ' With a positive interval, the vertex list gathered above is replaced by
                        ' points sampled along the entity, so the gathered vertices are used only
                        ' when the interval is 0; the closed flag is used in both cases.
                        If TarInt > 0 Then
                            TarPnts = SupExtEntity.Points(TarEnt, TarInt)
                        End If

                        ' Points where SurfacePoint finds no surface keep their original Z.
                        For IdxPnt As Integer = 0 To TarPnts.Count - 1
                            TarPnts(IdxPnt) = SurfacePoint(TarPnts(IdxPnt))
                        Next

                        ' The new polyline copies the database defaults and then the source
                        ' entity's layer, color and similar properties.
                        Using Pln As New Polyline3d(Teigha.DatabaseServices.Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(TarPnts), BlnCls)
                            Pln.SetDatabaseDefaults(AppDb)
                            Pln.SetPropertiesFrom(TarEnt)
                            BlkTbl.AppendEntity(Pln)
                            AppTrn.AddNewlyCreatedDBObject(Pln, True)
                            ' Swapping ids gives the new polyline the original ObjectId together
                            ' with its xdata and extension dictionary, so references to the old
                            ' entity now point to the draped one.
                            Pln.SwapIdWith(TarEnt.ObjectId, True, True)
                            TarEnt.Erase(True)
                        End Using

                    Case "Polyline3d"
                        ' Existing 3D polyline vertices are moved in place without densifying, so
                        ' the interval has no effect here.
                        For Each VexIdx As ObjectId In CType(TarEnt, Polyline3d)
                            Dim VexEnt As PolylineVertex3d = CType(AppTrn.GetObject(VexIdx, OpenMode.ForWrite, False, True), PolylineVertex3d)
                            VexEnt.Position = SurfacePoint(VexEnt.Position)
                        Next

                    ' The image itself stays in place; only a draped mesh carrying the image as a
                    ' material is added.
                    Case "RasterImage"
                        Dim ImgEnt As RasterImage = CType(TarEnt, RasterImage)
                        Dim InsPnt As New Point3d(0, 0, 0)

                        Dim RasOrg As CoordinateSystem3d = ImgEnt.Orientation
                        Dim RasXax As Vector3d = RasOrg.Xaxis

                        If TarInt = 0 Then
                            ' Meshing is off at a zero interval, so the image is left as it is.
                        ElseIf FuzzEqual(RasXax.GetAngleTo(New Vector3d(1, 0, 0)), 0, 0.0001) Then
                            ' The image's corner points define the grid, so the mesh covers the
                            ' image's full footprint.
                            Dim TarCrd As List(Of Point3d) = Corners(ImgEnt)
                            Dim MshObj As New DrapeMesh(TarCrd, TarInt)
                            If MshObj.TotalCells < Short.MaxValue Then
                                For IdxRow As Integer = 0 To MshObj.RowCnt - 1
                                    For IdxCol As Integer = 0 To MshObj.ColCnt - 1
                                        Dim OrgPnt As Point3d = MshObj.Point(IdxRow, IdxCol)
                                        MshObj.Point(IdxRow, IdxCol) = SurfacePoint(OrgPnt)
                                    Next
                                Next
                                Dim Msh3d As PolygonMesh = MshObj.ToPolygonMesh
                                Msh3d.SetPropertiesFrom(ImgEnt)
                                BlkTbl.AppendEntity(Msh3d)
                                AppTrn.AddNewlyCreatedDBObject(Msh3d, True)

                                ' A null id from MaterialFromImage, meaning a missing file or a
                                ' rotated image, leaves the mesh without a material.
                                Dim NewMat As ObjectId = MaterialFromImage(ImgEnt)
                                If Not NewMat.IsNull Then
                                    Msh3d.MaterialId = NewMat
                                End If
                            Else
                                EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                            End If

                        Else
                            EchoString(ActEdt, "DS> Rotated Images Currently UnSupported !!!", True)
                        End If

                    Case "Spline"
                        Dim SplEnt As Spline = CType(TarEnt, Spline)
                        ' Only fit points are moved, so a spline defined by control points alone
                        ' is left unchanged.
                        If SplEnt.HasFitData Then
                            For IdxFit As Integer = 0 To SplEnt.NumFitPoints - 1
                                SplEnt.SetFitPointAt(IdxFit, SurfacePoint(SplEnt.GetFitPointAt(IdxFit)))
                            Next
                        End If

                    Case Else
                        ' The whole entity is moved by one vertical offset worked out from its
                        ' first point; for example, a first point at Z 10 over a surface at 12.5
                        ' moves the entity up 2.5.
                        Dim PrvPnt As Point3d = SupExtEntity.Points(TarEnt, -1)(0)
                        Dim NewPnt As Point3d = SurfacePoint(PrvPnt)
                        ' When no surface is found, SurfacePoint returns the same point, so the Z
                        ' values match and the entity is not moved.
                        If NewPnt.Z <> PrvPnt.Z Then
                            Dim TrnMtx As Matrix3d = Matrix3d.Displacement(New Vector3d(0, 0, NewPnt.Z - PrvPnt.Z))
                            TarEnt.TransformBy(TrnMtx)
                        End If

                End Select

                ' The progress bar advances once per selected id, matching the count given to
                ' ProgressInit.
                ProgressBump(ActEdt)
            Next
            AppTrn.Commit()
        End Using

        ProgressStop(ActEdt)

        ' The form closes after every run, so each new operation starts with a fresh selection.
        Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub IntPik_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IntPik.Click
        ' The prompt rejects zero and negative values, so a picked interval is always positive.
        Dim PntOpt As New PromptDistanceOptions(vbCrLf & "DS> Interval:")
        PntOpt.AllowZero = False
        PntOpt.AllowNegative = False
        Dim PntRes As PromptDoubleResult = ActEdt.GetDistance(PntOpt)
        If PntRes.Status = PromptStatus.OK Then
            ' Invariant formatting writes a period as the decimal mark, which is the only mark Val
            ' in Accept_Click reads.
            IntVal.Text = PntRes.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The raw text is saved, including any value the user typed that is not a number.
        RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Text)
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        If Not Debugger.IsAttached Then
            Text = "MapWorks " & Text
        End If

        ' Falls back to 25.0 when no value has been saved yet.
        IntVal.Text = RegGetValue("MapWorks", ObjKey, "IntVal", "25.0")

        Using AppTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' With no surfaces defined, Accept stays disabled because there is nothing to drape
            ' onto.
            SurNam.Items.AddRange(KeyArray(Surfaces.GetNameDict))
            If SurNam.Items.Count > 0 Then
                SurNam.Text = CStr(SurNam.Items(0))
            Else
                Accept.Enabled = False
            End If
            If SurNam.Items.Count > 0 Then
                ' A surface named like the drawing file is chosen first; otherwise the first
                ' surface in the list is used.
                Dim TarNam As String = IO.Path.GetFileNameWithoutExtension(ActDbs.Filename)
                If SurNam.Items.Contains(TarNam) Then
                    SurNam.Text = TarNam
                Else
                    SurNam.SelectedIndex = 0
                End If
            End If
        End Using

    End Sub

    Private Sub SelObj_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SelObj.Click
        FormHide(ActEdt, Me, False)
        Dim FltLst As New List(Of TypedValue)
        ' DXF group code 0 filters by entity type, and the comma list limits selection to the
        ' types that Accept_Click can process.
        FltLst.Add(New TypedValue(0, "3DFACE,3DPOLYLINE,ARC,CIRCLE,ELLIPSE,IMAGE,INSERT,LINE,LWPOLYLINE,MLINE,MTEXT,POINT,POLYLINE,SOLID,SPLINE"))
        Dim SelFlt As New SelectionFilter(FltLst.ToArray)

        Dim PrpRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        If PrpRes.Status = PromptStatus.OK Then
            ' A cancelled selection leaves the earlier list and count unchanged.
            OidLst = New List(Of ObjectId)(PrpRes.Value.GetObjectIds())
            ResStr.Text = "(" & OidLst.Count.ToString & ") Objects"
            Accept.Enabled = True
        End If
        ' The form is shown again whatever the selection result, because it was hidden for the
        ' pick.
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Normalizes each of the top three rows of the 3x3 part to unit length, removing scaling while
    ''' keeping the fourth column and the bottom row; for example, a row of (2, 0, 0) becomes (1, 0,
    ''' 0). The caller's matrix is replaced through ByRef.
    ''' </summary>
    Public Sub RemoveScaling(ByRef mx As Matrix3d)
        Dim sFactors As New List(Of Vector3d)

        For i As Integer = 0 To 2
            Dim v As New Vector3d(mx.ElementAt(i, 0), mx.ElementAt(i, 1), mx.ElementAt(i, 2))
            v = v.GetNormal()
            sFactors.Add(v)
        Next
        mx = New Matrix3d(New Double(15) {sFactors(0).X, sFactors(0).Y, sFactors(0).Z, mx.ElementAt(0, 3),
                                          sFactors(1).X, sFactors(1).Y, sFactors(1).Z, mx.ElementAt(1, 3),
                                          sFactors(2).X, sFactors(2).Y, sFactors(2).Z, mx.ElementAt(2, 3),
                                          mx.ElementAt(3, 0), mx.ElementAt(3, 1), mx.ElementAt(3, 2), mx.ElementAt(3, 3)})
    End Sub

    ''' <summary>
    ''' Returns the id of a material named after the image file, reusing an existing material of
    ''' that name, or ObjectId.Null when the file cannot be found or the image is rotated.
    ''' </summary>
    Public Function MaterialFromImage(ImgRef As RasterImage) As ObjectId
        Dim MatId As ObjectId = ObjectId.Null
        ' The image definition is opened through the active transaction, so this has to run inside
        ' Accept_Click's transaction.
        Dim ImgNam As String = DirectCast(ImgRef.ImageDefId.GetObject(OpenMode.ForRead), RasterImageDef).ActiveFileName
        If IO.File.Exists(ImgNam) Then
            Dim MapMtx As Matrix3d = New Matrix3d()
            Dim DefNam As String = IO.Path.GetFileNameWithoutExtension(ImgNam).ToUpper
            ' A rotation of zero gives an identity matrix, so the texture is mapped without any
            ' extra rotation.
            If FuzzEqual(-ImgRef.Orientation.Xaxis.GetAngleTo(New Vector3d(1, 0, 0)), 0, 0.0001) Then
                MapMtx = Matrix3d.Rotation(0, Vector3d.ZAxis, New Point3d(0, 0, 0))
            Else
                EchoString(ActEdt, "DS> Rotated Images Currently Not Supported !!!", True)
                Return ObjectId.Null
            End If

            ' Create a color
            Dim StdCol As Teigha.Colors.EntityColor = New Teigha.Colors.EntityColor(150, 150, 150)

            ' The material dictionary is opened for write only because a new entry may be added
            ' below.
            Dim MatDct As DBDictionary = DirectCast(ActDbs.MaterialDictionaryId.GetObject(OpenMode.ForWrite), DBDictionary)

            ' Check if the material exists before creating one
            If Not MatDct.Contains(DefNam) Then

                ' Create a mapper
                Dim Mapper As Teigha.GraphicsInterface.Mapper
                ' Planar projection with cropping on both axes keeps the texture from repeating
                ' across the mesh.
                Mapper = New Teigha.GraphicsInterface.Mapper(Teigha.GraphicsInterface.Projection.kPlanar,
                                                             Teigha.GraphicsInterface.Tiling.kCrop,
                                                             Teigha.GraphicsInterface.Tiling.kCrop,
                                                             Teigha.GraphicsInterface.AutoTransform.kObject,
                                                             MapMtx)


                ' Create the material map
                Dim Util As New Teigha.GraphicsInterface.MaterialTexture()
                Dim Reffer As New Teigha.GraphicsInterface.MaterialMap(Teigha.GraphicsInterface.Source.kFile,
                                                                       ImgNam, Util, 1.0, Mapper)


                ' Create the DiffuseComponent
                Dim MtlCol As Teigha.GraphicsInterface.MaterialColor
                MtlCol = New Teigha.GraphicsInterface.MaterialColor(Teigha.GraphicsInterface.Method.kOverride, 1.0, StdCol)

                Dim Algate As New Teigha.GraphicsInterface.MaterialDiffuseComponent(MtlCol, Reffer)


                ' Create material and set properties
                Dim MatNew As New Material

                MatNew.Name = DefNam
                MatNew.Description = "Added by MapWorks [" & Now.ToString & "]"
                MatNew.Diffuse = Algate
                MatNew.Reflectivity = 1.0
                MatNew.Reflection = Reffer
                MatNew.SelfIllumination = 1.0
                ' The upper-cased file name is both the dictionary key and the material name, so
                ' images sharing a file name share one material.
                MatId = MatDct.SetAt(DefNam, MatNew)

                ActTrn.AddNewlyCreatedDBObject(MatNew, True)

            Else
                ' The existing material is reused as it is, so changes to the image file path are
                ' not applied to it.
                MatId = MatDct(DefNam)
            End If

        End If

        Return MatId
    End Function

    ''' <summary>
    ''' Returns the point with its Z set to the selected surface's elevation plus the vertical
    ''' offset from the form.
    ''' </summary>
    Private Function SurfacePoint(PrcPnt As Point3d) As Point3d
        Dim ElvVal As Double = Surfaces.ElevAtPoint(PrcPnt, SurNam.Text)
        ' Elevations at or below -9999 mean no surface value at this point, and the point is
        ' returned unchanged; for example, an elevation of 102.4 with an offset of 0.5 gives Z
        ' 102.9.
        If ElvVal > -9999 Then
            SurfacePoint = New Point3d(PrcPnt.X, PrcPnt.Y, ElvVal + ToDouble(VerOfs.Text))
        Else
            SurfacePoint = PrcPnt
        End If
    End Function

End Class
