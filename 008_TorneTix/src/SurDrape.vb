' Drapes selected drawing entities onto a named surface through a dialog: the user picks a
' surface, an interval and a set of objects, and Accept rewrites each object's elevations from
' Surfaces.ElevAtPoint. Faces and raster images can be replaced by a polygon mesh built by the
' nested DrapeMesh grid. Lines and polylines become 3D polylines, optionally densified at the
' interval. Other entities are only shifted vertically. The selection kept in OidLst must be
' filled by SelObj_Click before Accept is enabled, and the interval text is saved to and loaded
' from the registry under ObjKey when the form closes and loads.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.GraphicsInterface
Imports Teigha.Geometry
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Math
Imports TE = Teigha.DatabaseServices
Imports RtExcept = Teigha.Runtime.ErrorStatusException

''' <summary>
''' Form class whose handlers share OidLst and the IntVal, SurNam and VerOfs controls; every drape
''' goes through SurfacePoint.
''' </summary>
Public Class SurDrape
'
'---------------------------------------------------------------------------------
'
    'dcl
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Key used both as the registry section for the saved interval and as the help topic passed to
    ''' ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurDrpObj"
'
'---------------------------------------------------------------------------------
'
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Accept.Click
        '
        'called to drape the entities in the selection set
        '----------------------------------------------------
        '
        Dim IntDst As Double = Abs(Val(IntVal.Text))
        ' The progress count is one step per selected object; ProgressBump runs once per loop pass
        ' and ProgressStop after the commit.
        ProgressInit(ActEdt, "Processing: ", OidLst.Count)
        Dim CurDbs As Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        ' All edits share this one transaction, so an exception before Commit leaves the drawing
        ' unchanged for every object.
        Using T As Transaction = CurDbs.TransactionManager.StartTransaction
            Dim SpcRec As BlockTableRecord = T.GetObject(CurDbs.CurrentSpaceId, OpenMode.ForWrite)
            For Each OidObj As ObjectId In OidLst
                ' Opening with the last argument True lets entities on locked layers be written
                ' too.
                Dim EntObj As Entity = T.GetObject(OidObj, OpenMode.ForWrite, False, True)
                ' Matching is by exact runtime class name, so DXF POLYLINE arrives as Polyline2d
                ' or Polyline3d and any class not listed here falls through to the vertical move.
                Select Case EntObj.GetType.Name
                    Case "Face"
                        '
                        'drape corners, then mesh if large enough
                        '-------------------------------
                        '
                        Dim FacObj As Face = EntObj
                        ' All four corners are draped first, so a face that is too small,
                        ' degenerate or too dense to mesh still ends up on the surface.
                        For VtxInd As Short = 0 To 3
                            FacObj.SetVertexAt(VtxInd, SurfacePoint(FacObj.GetVertexAt(VtxInd)))
                        Next
                        If IntDst > 0 Then
                            ' A mesh is only attempted when the face has four distinct corners, so
                            ' a triangular face with a repeated vertex stays a draped face.
                            Dim UnqPts As List(Of Point3d) = SupExtFace.UniquePoints(FacObj)
                            If UnqPts.Count = 4 Then
                                ' The face must cover more than four interval-squares in plan;
                                ' with an interval of 25 its 2D area must exceed 2500, which
                                ' otherwise would give only the minimum 2 by 2 grid.
                                If SupExtFace.Area2D(FacObj) > IntDst * IntDst * 4 Then
                                    Dim FacMsh As New DrapeMesh(SupExtFace.Points(FacObj), IntDst)
                                    ' The vertex total must stay below Short.MaxValue (32767); for
                                    ' example a 200 by 200 grid has 40000 vertices and is rejected
                                    ' with a message, leaving the draped face in place.
                                    If FacMsh.TotalCells < Short.MaxValue Then
                                        For RowInd As Integer = 0 To FacMsh.RowCnt - 1
                                            For ColInd As Integer = 0 To FacMsh.ColCnt - 1
                                                ' Grid points come out flat from DrapeMesh and are
                                                ' replaced one by one with their surface elevation
                                                ' before the mesh entity is built.
                                                Dim MshPnt As Point3d = FacMsh(RowInd, ColInd)
                                                FacMsh(RowInd, ColInd) = SurfacePoint(MshPnt)
                                            Next
                                        Next
                                        Dim FacPlm As PolygonMesh = FacMsh.ToPolygonMesh
                                        FacPlm.SetPropertiesFrom(EntObj)
                                        SpcRec.AppendEntity(FacPlm)
                                        T.AddNewlyCreatedDBObject(FacPlm, True)
                                        ' The face is erased only after the replacement mesh has
                                        ' been added, taking its properties from the face.
                                        FacObj.Erase()
                                    Else
                                        EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                                    End If
                                End If
                            End If
                        End If
                    Case "Line", "Polyline", "Polyline2d"
                        '
                        'replace with draped 3d polyline
                        '-------------------------------
                        '
                        Dim IsClosed As Boolean = False
                        ' Vertices gathered here are used only when no interval is set; with an
                        ' interval they are replaced by the densified list, while IsClosed is
                        ' still taken from the original.
                        Dim PntLst As New List(Of Point3d)
                        If TypeOf EntObj Is Line Then
                            Dim LinObj As Line = EntObj
                            PntLst.Add(LinObj.StartPoint)
                            PntLst.Add(LinObj.EndPoint)
                        ElseIf TypeOf EntObj Is Polyline Then
                            Dim PlnObj As Polyline = EntObj
                            For VtxInd As Integer = 0 To PlnObj.NumberOfVertices - 1
                                PntLst.Add(PlnObj.GetPoint3dAt(VtxInd))
                            Next
                            IsClosed = PlnObj.Closed
                        ElseIf TypeOf EntObj Is Polyline2d Then
                            Dim Pl2Obj As Polyline2d = EntObj
                            For Each VtxOid As ObjectId In Pl2Obj
                                Dim VtxObj As Vertex2d = T.GetObject(VtxOid, OpenMode.ForRead, False, True)
                                PntLst.Add(VtxObj.Position)
                            Next
                            IsClosed = Pl2Obj.Closed
                        End If
                        If IntDst > 0 Then
                            ' SupExtEntity.Points is given the interval to produce points along
                            ' the entity, so straight segments follow the terrain between the
                            ' original vertices.
                            PntLst = SupExtEntity.Points(EntObj, IntDst)
                        End If
                        For PntInd As Integer = 0 To PntLst.Count - 1
                            PntLst(PntInd) = SurfacePoint(PntLst(PntInd))
                        Next
                        ' The new 3D polyline is a SimplePoly through the draped points, closed if
                        ' the source was closed.
                        Using NewPln As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(PntLst), IsClosed)
                            NewPln.SetDatabaseDefaults(CurDbs)
                            NewPln.SetPropertiesFrom(EntObj)
                            SpcRec.AppendEntity(NewPln)
                            T.AddNewlyCreatedDBObject(NewPln, True)
                            ' Swapping IDs makes the new polyline carry the original ObjectId, so
                            ' anything referring to the old entity now refers to the draped one;
                            ' the old entity, now holding the new ID, is then erased.
                            NewPln.SwapIdWith(EntObj.ObjectId, True, True)
                            EntObj.Erase(True)
                        End Using
                    Case "Polyline3d"
                        '
                        'drape each vertex
                        '-------------------------------
                        '
                        Dim Pl3Obj As Polyline3d = EntObj
                        ' A 3D polyline keeps its vertices and only their positions change, so no
                        ' densifying happens for this type.
                        For Each VtxOid As ObjectId In Pl3Obj
                            ' Each vertex must be opened for write separately because vertices are
                            ' their own database objects.
                            Dim VtxObj As PolylineVertex3d = T.GetObject(VtxOid, OpenMode.ForWrite, False, True)
                            VtxObj.Position = SurfacePoint(VtxObj.Position)
                        Next
                    Case "RasterImage"
                        '
                        'build draped mesh with image material
                        '-------------------------------
                        '
                        Dim RasImg As RasterImage = EntObj
                        ' GetAngleTo gives the unsigned angle between the image X axis and world
                        ' X, so only images within 0.0001 radians of unrotated are meshed.
                        Dim RotAng As Double = RasImg.Orientation.Xaxis.GetAngleTo(New Vector3d(1, 0, 0))
                        If SupGenDouble.FuzzEqual(RotAng, 0, 0.0001) Then
                            Dim CrnPts As List(Of Point3d) = SupExtRasterRef.Corners(RasImg)
                            ' The image is meshed only when an interval is set; with no interval
                            ' nothing is built and the image entity itself is never changed in
                            ' this case.
                            If IntDst > 0 Then
                            ' The four image corners drive the grid, so the mesh covers the image
                            ' outline with the same row and column spacing rules as faces.
                            Dim RasMsh As New DrapeMesh(CrnPts, IntDst)
                            If RasMsh.TotalCells < Short.MaxValue Then
                                For RowInd As Integer = 0 To RasMsh.RowCnt - 1
                                    For ColInd As Integer = 0 To RasMsh.ColCnt - 1
                                        Dim MshPnt As Point3d = RasMsh(RowInd, ColInd)
                                        RasMsh(RowInd, ColInd) = SurfacePoint(MshPnt)
                                    Next
                                Next
                                Dim RasPlm As PolygonMesh = RasMsh.ToPolygonMesh
                                RasPlm.SetPropertiesFrom(EntObj)
                                SpcRec.AppendEntity(RasPlm)
                                T.AddNewlyCreatedDBObject(RasPlm, True)
                                ' The material maps the image file onto the new mesh; when
                                ' MaterialFromImage returns Null the mesh is kept without a
                                ' material.
                                Dim MatOid As ObjectId = MaterialFromImage(RasImg)
                                If Not MatOid.IsNull Then
                                    RasPlm.MaterialId = MatOid
                                End If
                            Else
                                EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                            End If
                            End If
                        Else
                            EchoString(ActEdt, "DS> Rotated Images Currently UnSupported !!!", True)
                        End If
                    Case "Spline"
                        '
                        'drape fit points
                        '-------------------------------
                        '
                        Dim SplObj As Spline = EntObj
                        ' Only fit points are draped; a spline with no fit data is left unchanged.
                        If SplObj.HasFitData Then
                            For FitInd As Integer = 0 To SplObj.NumFitPoints - 1
                                SplObj.SetFitPointAt(FitInd, SurfacePoint(SplObj.GetFitPointAt(FitInd)))
                            Next
                        End If
                    Case Else
                        '
                        'move vertically by first point
                        '-------------------------------
                        '
                        Dim EntPts As List(Of Point3d) = SupExtEntity.Points(EntObj, -1)
                        Dim OldPnt As Point3d = EntPts(0)
                        Dim NewPnt As Point3d = SurfacePoint(OldPnt)
                        ' No transform is applied when the surface gives the same elevation, or
                        ' when SurfacePoint returns the point unchanged.
                        If NewPnt.Z <> OldPnt.Z Then
                            ' The displacement is the elevation difference at the first point; for
                            ' example a point at Z 10 over a surface value of 12.5 plus offset
                            ' moves the entity up 2.5.
                            Dim MovVec As New Vector3d(0, 0, NewPnt.Z - OldPnt.Z)
                            Dim MovMat As Matrix3d = Matrix3d.Displacement(MovVec)
                            EntObj.TransformBy(MovMat)
                        End If
                End Select
                ProgressBump(ActEdt)
            Next
            ' Commit happens once after the whole loop, so a partly processed selection is never
            ' saved.
            T.Commit()
        End Using
        ProgressStop(ActEdt)
        '
        'close
        '----------------------------------------------------
        '
        Me.Close()
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        '
        'close
        '----------------------------------------------------
        '
        Me.Close()
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub IntPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IntPik.Click
        '
        'get value from screen
        '--------------------------
        '
        Dim DstOpt As New PromptDistanceOptions(vbCrLf & "DS> Interval:")
        ' Zero and negative picks are refused, so a picked interval is always positive.
        DstOpt.AllowZero = False
        DstOpt.AllowNegative = False
        Dim DstRes As PromptDoubleResult = ActEdt.GetDistance(DstOpt)
        ' Cancelling the pick leaves the current interval text as it was.
        If DstRes.Status <> PromptStatus.OK Then Exit Sub
        ' Two decimals in invariant culture keep the period decimal sign that Val in Accept_Click
        ' expects.
        IntVal.Text = DstRes.Value.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        '
        'save current interval value
        '----------------------------------------------------
        '
        RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Text)
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
        'dark theme
        '----------------------------------------------------
        '
        If ActEdt.DarkTheme Then SetDark(Me)
        '
        'normal window ornamentation
        '----------------------------------------------------
        '
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        '
        'Assign interval value from registry
        '----------------------------------------------------
        '
        IntVal.Text = RegGetValue("MapWorks", ObjKey, "IntVal", "25.0")
        '
        '
        'all surfaces
        '--------------------------------------
        '
        Using T = ActDbs.TransactionManager.StartTransaction
            ' Surface names come from the keys of the surface name dictionary, read inside a
            ' transaction.
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            If SurNam.Items.Count > 0 Then
                SurNam.Text = SurNam.Items(0)
            Else
                ' With no surfaces there is nothing to drape onto, so Accept stays disabled.
                Accept.Enabled = False
            End If
            If SurNam.Items.Count > 0 Then
                ' When a surface has the same name as the drawing file without its extension, it
                ' is preferred over the first entry.
                Dim dbsNam As String = Path.GetFileNameWithoutExtension(ActDbs.Filename)
                If SurNam.Items.Contains(dbsNam) Then
                    SurNam.Text = dbsNam
                Else
                    SurNam.SelectedIndex = 0
                End If
            End If
        End Using
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub SelObj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelObj.Click
        '
        'hide form
        '----------------------------------------------------
        '
        FormHide(ActEdt, Me, False)
        '
        'retrieve selection set
        '--------------------------
        '
        Dim slcFlt As SelectionFilter
        Dim slcFlr As New List(Of TE.TypedValue)
        ' The filter limits selection to entity types Accept_Click handles by name or by vertical
        ' move, including IMAGE for raster meshing.
        slcFlr.Add(New TE.TypedValue(DxfCode.Start, "3DFACE,3DPOLYLINE,ARC,CIRCLE,ELLIPSE,IMAGE," & _
            "INSERT,LINE,LWPOLYLINE,MLINE,MTEXT,POINT,POLYLINE,SOLID,SPLINE"))
        slcFlt = New SelectionFilter(slcFlr.ToArray)
        Dim slcPmt As PromptSelectionResult = ActEdt.GetSelection(slcFlt)
        If slcPmt.Status = PromptStatus.OK Then
            ' Each successful selection replaces the previous list rather than adding to it; a
            ' cancelled selection keeps the old list and button state.
            OidLst = New List(Of ObjectId)(slcPmt.Value.GetObjectIds)
            ResStr.Text = "(" & OidLst.Count.ToString & ") Objects"
            Accept.Enabled = True
        End If
        '
        'reshow form
        '-------------------------------
        '
        FormShow(ActEdt, Me, False)
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        '
        'show help
        '----------------------------------------------------
        '
        ShowHelp(ActEdt, ObjKey)
        '
    End Sub
'
'---------------------------------------------------------------------------------
'
    Public Function MaterialFromImage(ByVal ImgRef As RasterImage) As ObjectId
        '
        'dcl
        '---------------------------------
        'return value
        '--------------------------------
        Dim RetVal As ObjectId = ObjectId.Null
        'image definition
        '--------------------------------
        Dim RasDef As RasterImageDef
        'image file
        '--------------------------------
        Dim RasFil As String 'image file
        '
        'get texture from image definition
        '--------------------------------------------------
        '
        'definition
        '-------------------------------
        Dim OidRas As ObjectId = ImgRef.ImageDefId
        '
        RasDef = OidRas.GetObject(OpenMode.ForRead)
        ' ActiveFileName is the path actually used to load the image, and the material is built
        ' only if that file exists.
        RasFil = RasDef.ActiveFileName
        '
        'if texture file available
        '-----------------------------------
        '
        If File.Exists(RasFil) Then
            '
            'dcl texture info variables
            '--------------------------------------------------
            '
            Dim RasTxf As MaterialTexture
            Dim MatMap As MaterialMap
            Dim Mtrl As Material
            Dim MplTrn As Double
            Dim Mapper As Mapper
            Dim MatClr As MaterialColor
            Dim MatDif As MaterialDiffuseComponent
            Dim MatNam As String
            '
            '
            'initialize mapper range
            '-----------------------------------
            '
            Dim MpbTrn As New Matrix3d
            ' The material is named after the uppercased image file name, so images sharing a file
            ' name share one material.
            MatNam = Path.GetFileNameWithoutExtension(RasFil).ToUpper
            '
            'get rotation adjustment
            '--------------------------------------------
            '
            With ImgRef.Orientation
                ' The negated angle between the image X axis and world X is the rotation the
                ' mapper would need.
                MplTrn = 0 - .Xaxis.GetAngleTo(New Vector3d(1, 0, 0))
            End With
            If SupGenDouble.FuzzEqual(MplTrn, 0, 0.0001) Then
                ' Only an unrotated image gets past this check, so the mapper transform is always
                ' a zero rotation about the origin.
                MpbTrn = Matrix3d.Rotation(0, Vector3d.ZAxis, New Point3d(0, 0, 0))
            Else
                ' A rotated image gets no material and returns Null immediately.
                EchoString(ActEdt, "DS> Rotated Images Currently Not Supported !!!", True)
                Return ObjectId.Null
            End If
            '
            'color
            '--------------------------------
            Dim DifClr As New EntityColor(150, 150, 150)
            '
            'open materials dictionary
            '--------------------------------
            Dim MtlDic As DBDictionary = ActDbs.MaterialDictionaryId.GetObject(OpenMode.ForWrite)
            '
            'add material if not already exists
            '------------------------------------------------
            '
            If Not MtlDic.Contains(MatNam) Then
                '
                'set planar mapper
                '--------------------------------
                '
                Mapper = New Mapper(Projection.Planar, Tiling.Crop, Tiling.Crop, AutoTransform.TransformObject, MpbTrn)
                '
                'set map
                '---------------------------------
                '
                RasTxf = New MaterialTexture
                ' Map blend factor 1 with file source makes the image file the texture.
                MatMap = New MaterialMap(Source.File, RasFil, RasTxf, 1, Mapper)
                '
                'set color
                '------------------------------
                '
                MatClr = New MaterialColor(Teigha.GraphicsInterface.Method.Override, 1, DifClr)
                '
                'set setdiffuse
                '---------------------------
                '
                MatDif = New MaterialDiffuseComponent(MatClr, MatMap)
                '
                'set material
                '------------------------------
                '
                Mtrl = New Material
                ' The same image map is used for both diffuse and reflection, with reflectivity
                ' and self illumination at 1.
                With Mtrl
                    .Name = MatNam
                    .Description = "Added by MapWorks [" & Now.ToString & "]"
                    .Diffuse = MatDif
                    .Reflectivity = 1
                    .Reflection = MatMap
                    .SelfIllumination = 1
                End With
                '
                'make entry
                '------------------------------
                '
                RetVal = MtlDic.SetAt(MatNam, Mtrl)
                ActTrn.AddNewlyCreatedDBObject(Mtrl, True)
                '
            Else
                '
                RetVal = MtlDic(MatNam)
                '
            End If
            '
        End If
        '
        Return RetVal
        '
    End Function
'
'---------------------------------------------------------------------------------
'
    Private Function SurfacePoint(ByVal PrcPnt As Point3d) As Point3d
        '
        'dcl
        '-----------------------------------
        Dim PntElv As Double
        'look
        '-----------------------------------
        PntElv = Surfaces.ElevAtPoint(PrcPnt, SurNam.Text)
        ' When ElevAtPoint returns a value above -9999 the point keeps X and Y and takes that
        ' elevation plus the vertical offset; otherwise the input point is returned unchanged and
        ' the entity is left at its old height there.
        If PntElv > -9999 Then
            SurfacePoint = New Point3d(PrcPnt.X, PrcPnt.Y, PntElv + VerOfs.Text.ToDouble)
        Else
            SurfacePoint = PrcPnt
        End If
        '
    End Function
'
'---------------------------------------------------------------------------------
'
    Private Class DrapeMesh
        'local vars
        '-------------------------------
        Private _ExtBox As Extents3d
        ''' <summary>
        ''' Grid of mesh vertices indexed row, column; rows run from the bottom side to the top side
        ''' and columns from the left side to the right side.
        ''' </summary>
        Private _PntArr(,) As Point3d
        Private _RowCnt As Integer
        Private _ColCnt As Integer
        Private _TopWid As Double
        Private _BotWid As Double
        Private _LftHgt As Double
        Private _RgtHgt As Double
        Private _AvgWid As Double
        Private _AvgHgt As Double
        Private _TopInt As Double
        Private _BotInt As Double
        Private _LftInt As Double
        Private _RgtInt As Double
        '
        'constructor
        '------------------------------------------------------------------
        '
        Public Sub New(ByVal BoxPts As List(Of Point3d), ByVal TarInt As Double)
            '
            'overall extents
            '-----------------------------------
            '
            _ExtBox = SupExtPoint3d.Extents(BoxPts)
            'corner and working points
            '--------------------------------
            Dim PntA As Point3d
            Dim PntB As Point3d
            Dim PntD As Point3d
            Dim PntE As Point3d
            Dim LftPnt As Point3d
            Dim RgtPnt As Point3d
            Dim IntPnt As Point3d
            'set extreme corners
            '--------------------------------
            PntA = SupExtPoint3d.ClosestTo(BoxPts, New Point3d(_ExtBox.MinPoint.X, _ExtBox.MinPoint.Y, 0), 0)
            PntD = SupExtPoint3d.ClosestTo(BoxPts, New Point3d(_ExtBox.MinPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            PntE = SupExtPoint3d.ClosestTo(BoxPts, New Point3d(_ExtBox.MaxPoint.X, _ExtBox.MaxPoint.Y, 0), 0)
            PntB = SupExtPoint3d.ClosestTo(BoxPts, New Point3d(_ExtBox.MaxPoint.X, _ExtBox.MinPoint.Y, 0), 0)
            'set sides
            '--------------------------------
            _TopWid = SupGenMath.Distance(PntD, PntE, False)
            _BotWid = SupGenMath.Distance(PntA, PntB, False)
            _LftHgt = SupGenMath.Distance(PntA, PntD, False)
            _RgtHgt = SupGenMath.Distance(PntB, PntE, False)
            ' Averaging opposite sides gives one width and one height even when the outline is not
            ' a rectangle.
            _AvgWid = (_TopWid + _BotWid) * 0.5
            _AvgHgt = (_LftHgt + _RgtHgt) * 0.5
            'set sizes
            '--------------------------------
            _RowCnt = Max(2, CInt(Int(_AvgHgt / TarInt)))
            _ColCnt = Max(2, CInt(Int(_AvgWid / TarInt)))
            'set intervals
            '---------------------------------
            _TopInt = SupGenMath.Distance(PntD, PntE, False) / (_ColCnt - 1)
            _BotInt = SupGenMath.Distance(PntA, PntB, False) / (_ColCnt - 1)
            ' Dividing by count minus one places the first and last grid lines exactly on the
            ' opposite sides; this is why counts are held at 2 or more.
            _LftInt = SupGenMath.Distance(PntA, PntD, False) / (_RowCnt - 1)
            _RgtInt = SupGenMath.Distance(PntB, PntE, False) / (_RowCnt - 1)
            'set array
            '---------------------------------
            ReDim _PntArr(_RowCnt - 1, _ColCnt - 1)
            Dim RowInd As Integer
            Dim ColInd As Integer
            Dim BotPnt As Point3d
            Dim TopPnt As Point3d
            For RowInd = 0 To _RowCnt - 1
                'set rows
                LftPnt = SupGenMath.PntPolar(PntA, SupGenMath.Azimuth(PntA, PntD), _LftInt * RowInd, Double.MinValue)
                RgtPnt = SupGenMath.PntPolar(PntB, SupGenMath.Azimuth(PntB, PntE), _RgtInt * RowInd, Double.MinValue)
                For ColInd = 0 To _ColCnt - 1
                    'set columns
                    BotPnt = SupGenMath.PntPolar(PntA, SupGenMath.Azimuth(PntA, PntB), _BotInt * ColInd, Double.MinValue)
                    TopPnt = SupGenMath.PntPolar(PntD, SupGenMath.Azimuth(PntD, PntE), _TopInt * ColInd, Double.MinValue)
                    'set final
                    '-------------------------------
                    SupGenMath.PntIntDirDir(LftPnt, RgtPnt, BotPnt, TopPnt, IntPnt)
                    _PntArr(RowInd, ColInd) = IntPnt
                    'end loops
                    '-------------------------------
                Next
            Next
            '
        End Sub
        '
        'properties
        '-------------------------------------
        '
        Default Public Property [Point](ByVal RowInd As Integer, ByVal ColInd As Integer) As Point3d
            Get
                ' Accept_Click uses this indexer to read each flat grid point and write back its
                ' draped copy before ToPolygonMesh is called.
                Return _PntArr(RowInd, ColInd)
            End Get
            Set(ByVal value As Point3d)
                _PntArr(RowInd, ColInd) = value
            End Set
        End Property
        '
        Public ReadOnly Property Points() As List(Of Point3d)
            Get
                ' The list is rebuilt on every read, in row-major order.
                Points = New List(Of Point3d)
                Dim RowInd As Integer
                Dim ColInd As Integer
                For RowInd = 0 To _RowCnt - 1
                    For ColInd = 0 To _ColCnt - 1
                        Points.Add(_PntArr(RowInd, ColInd))
                    Next
                Next
            End Get
        End Property
        '
        Public ReadOnly Property RowCnt() As Integer
            Get
                Return _RowCnt
            End Get
        End Property
        '
        Public ReadOnly Property ColCnt() As Integer
            Get
                Return _ColCnt
            End Get
        End Property
        '
        Public ReadOnly Property TotalCells() As Integer
            Get
                ' Equals the vertex count of the mesh built by ToPolygonMesh, which the caller
                ' checks against Short.MaxValue.
                Return _RowCnt * _ColCnt
            End Get
        End Property
        '
        'methods
        '--------------------------------------------
        '
        Public Function ToPolygonMesh() As PolygonMesh
            '
            Dim PnlPnt As New Point3dCollection
            Dim RowInd As Integer
            Dim ColInd As Integer
            For RowInd = 0 To _RowCnt - 1
                For ColInd = 0 To _ColCnt - 1
                    ' Vertices are added row by row, the order PolygonMesh expects for an M by N
                    ' mesh.
                    PnlPnt.Add(_PntArr(RowInd, ColInd))
                Next
            Next
            ' A simple mesh with RowCnt by ColCnt vertices, open in both directions.
            ToPolygonMesh = New PolygonMesh(PolyMeshType.SimpleMesh, _RowCnt, _ColCnt, PnlPnt, False, False)
            '
        End Function
        '
    End Class
    '
End Class
