' Drapes selected drawing objects onto a named surface by giving their points the surface
' elevation plus a vertical offset. SelObj_Click fills OidLst, and Accept_Click then walks that
' list inside one transaction, choosing a treatment by the entity's runtime type name. Faces and
' images can be replaced or overlaid by PolygonMeshes built with DrapeMesh, lines and 2D polylines
' are rebuilt as 3D polylines, 3D polylines and spline fit points are edited in place, and other
' entities are moved up or down as a whole. Every new elevation comes from SurfacePoint, and the
' interval text is kept in the registry under ObjKey between sessions.
Imports System.IO
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports GI = Autodesk.AutoCAD.GraphicsInterface

Public Class SurDrape

  ''' <summary>
  ''' Replaced as a whole by each successful selection in SelObj_Click and read by Accept_Click; it
  ''' stays empty until a selection succeeds.
  ''' </summary>
  Private OidLst As New List(Of ObjectId)                    'Object list
  ''' <summary>
  ''' Serves both as the registry key for the saved interval and as the help topic passed to
  ''' ShowHelp.
  ''' </summary>
  Private ObjKey As String = "SurDrpObj"

  ''' <summary>
  ''' Builds a grid of points across a four-cornered area by stepping along each edge separately, so
  ''' a quadrilateral that is not a rectangle still gets a grid that follows its edges; rows step
  ''' along the left and right edges, columns along the bottom and top.
  ''' </summary>
  Private Class DrapeMesh
    Dim _ExtBox As Extents3d                                 'Extents of area
    Private _PntArr(,) As Point3d                            'Draped Point Array
    Private _RowCnt As Integer                               'Row (Y Axis)
    Private _ColCnt As Integer                               'Column (X Axis)
    Private _TopWid As Double                                'Top (Max Y) Width
    Private _BotWid As Double                                'Bottom (Min Y) Width
    Private _LftHgt As Double                                'Left (Min X) Height
    Private _RgtHgt As Double                                'Right (Max X) Height
    Private _AvgWid As Double                                'Average width
    Private _AvgHgt As Double                                'Average height
    Private _TopInt As Double                                'Interval for Top
    Private _BotInt As Double                                'Interval for bottom
    Private _LftInt As Double                                'Interval for left
    Private _RgtInt As Double                                'Interval for right
    ''' <summary>
    ''' Default property, so Draped(r, c) and Draped.Point(r, c) both work; indexes are checked only
    ''' by the array itself.
    ''' </summary>
    Default Public Property Point(ByVal RowInd As Integer, _
                                  ByVal ColInd As Integer) As Point3d
      Get
        Return _PntArr(RowInd, ColInd)
      End Get
      Set(ByVal value As Point3d)
        _PntArr(RowInd, ColInd) = value
      End Set
    End Property
    ''' <summary>
    ''' Row-major order, the same order ToPolygonMesh feeds to the mesh.
    ''' </summary>
    Public ReadOnly Property Points As List(Of Point3d)
      Get
        Dim P3lRet As New List(Of Point3d)
        For X As Integer = 0 To _RowCnt - 1
          For Y As Integer = 0 To _ColCnt - 1
            P3lRet.Add(_PntArr(X, Y))
          Next
        Next
        Return P3lRet
      End Get
    End Property
    Public ReadOnly Property RowCnt As Integer
      Get
        RowCnt = _RowCnt
      End Get
    End Property
    Public ReadOnly Property ColCnt As Integer
      Get
        ColCnt = _ColCnt
      End Get
    End Property
    Public ReadOnly Property TotalCells As Integer
      Get
        TotalCells = _RowCnt * _ColCnt
      End Get
    End Property
    ''' <summary>
    ''' Each corner is the input point closest to a corner of the extents at Z 0, so the input
    ''' should have four distinct corners for the edges to make sense.
    ''' </summary>
    Public Sub New(ByVal BoxPts As List(Of Point3d), _
                   ByVal TarInt As Double)
      _ExtBox = BoxPts.Extents                                         'Extents of area
      'Get the points
      Dim BotLftPnt As Point3d = BoxPts.ClosestTo(New Point3d(_ExtBox.MinPoint.X, _
                                                              _ExtBox.MinPoint.Y, _
                                                              0), 0)
      Dim TopLftPnt As Point3d = BoxPts.ClosestTo(New Point3d(_ExtBox.MinPoint.X, _
                                                              _ExtBox.MaxPoint.Y, _
                                                              0), 0)
      Dim TopRgtPnt As Point3d = BoxPts.ClosestTo(New Point3d(_ExtBox.MaxPoint.X, _
                                                              _ExtBox.MaxPoint.Y, _
                                                              0), 0)
      Dim BotRgtPnt As Point3d = BoxPts.ClosestTo(New Point3d(_ExtBox.MaxPoint.X, _
                                                              _ExtBox.MinPoint.Y, _
                                                              0), 0)
      'Compute lengths and widths
      _TopWid = Distance(TopLftPnt, TopRgtPnt, False)
      _BotWid = Distance(BotLftPnt, BotRgtPnt, False)
      _LftHgt = Distance(BotLftPnt, TopLftPnt, False)
      _RgtHgt = Distance(BotRgtPnt, TopRgtPnt, False)
      _AvgWid = (_TopWid + _BotWid) * 0.5
      _AvgHgt = (_LftHgt + _RgtHgt) * 0.5
      'Compute row and column count
      _RowCnt = Math.Max(2, CInt(Math.Floor(_AvgHgt / TarInt)))
      _ColCnt = Math.Max(2, CInt(Math.Floor(_AvgWid / TarInt)))
      'Compute intervals
      _TopInt = Distance(TopLftPnt, TopRgtPnt, False) / (_ColCnt - 1)
      _BotInt = Distance(BotLftPnt, BotRgtPnt, False) / (_ColCnt - 1)
      _LftInt = Distance(BotLftPnt, TopLftPnt, False) / (_RowCnt - 1)
      _RgtInt = Distance(BotRgtPnt, TopRgtPnt, False) / (_RowCnt - 1)
      ' Sized only after the counts are known.
      ReDim _PntArr(0 To _RowCnt - 1, 0 To _ColCnt - 1)
      Dim BegLftPnt As Point3d = Nothing
      Dim BegRgtPnt As Point3d = Nothing
      Dim BegHrzPnt As Point3d = Nothing
      Dim EndHrzPnt As Point3d = Nothing
      Dim TmpPnt As Point3d = Nothing
      ' BegLftPnt and BegRgtPnt are the left and right edge points for this row, each the same
      ' number of steps up its own edge.
      For RowInd As Integer = 0 To _RowCnt - 1                         'Across
        BegLftPnt = PntPolar(BotLftPnt, _
                             Azimuth(BotLftPnt, TopLftPnt), _
                             _LftInt * RowInd, _
                             Double.MinValue)
        BegRgtPnt = PntPolar(BotRgtPnt, _
                             Azimuth(BotRgtPnt, TopRgtPnt), _
                             _RgtInt * RowInd, _
                             Double.MinValue)
        For ColInd As Integer = 0 To _ColCnt - 1                       'Down
          ' BegHrzPnt and EndHrzPnt are the bottom and top edge points for this column, so the
          ' grid lines join matching steps on opposite edges.
          BegHrzPnt = PntPolar(BotLftPnt, _
                               Azimuth(BotLftPnt, BotRgtPnt), _
                               _BotInt * ColInd, _
                               Double.MinValue)
          EndHrzPnt = PntPolar(TopLftPnt, _
                               Azimuth(TopLftPnt, TopRgtPnt), _
                               _TopInt * ColInd, _
                               Double.MinValue)
          ' PntIntDirDir is given the row's two edge points and the column's two edge points and
          ' leaves its result in TmpPnt, which becomes the grid point.
          PntIntDirDir(BegLftPnt, BegRgtPnt, _
                       BegHrzPnt, EndHrzPnt, _
                       TmpPnt)
          _PntArr(RowInd, ColInd) = TmpPnt
        Next
      Next
    End Sub
    Public Function ToPolygonMesh() As PolygonMesh
      Dim TmpCol As New Point3dCollection
      For X As Integer = 0 To _RowCnt - 1
        For Y As Integer = 0 To _ColCnt - 1
          TmpCol.Add(_PntArr(X, Y))
        Next
      Next
      ' The vertex order fed to the mesh matches its M = rows, N = columns layout, and the mesh is
      ' left open in both directions.
      ToPolygonMesh = New PolygonMesh(PolyMeshType.SimplePolyMesh, _
                                      _RowCnt, _
                                      _ColCnt, _
                                      TmpCol, _
                                      False, False)
    End Function
  End Class

  ''' <summary>
  ''' Reads the interval once, then changes every selected object in a single transaction that is
  ''' committed only after the loop; the progress bar is bumped once per object.
  ''' </summary>
  Private Sub Accept_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles Accept.Click
    Dim PosPnt As New Point3d                                        'Explode at
    Dim CurDbs As Database
    ' Val reads leading numeric text, so text that is not a number gives 0, which turns off
    ' densifying and meshing; Abs turns a negative entry into a positive interval.
    Dim ExpLen As Double = Math.Abs(Val(IntVal.Text))                'Explode length
    ProgressInit(ActEdt, "Processing: ", OidLst.Count)
    CurDbs = DocumentManager.MdiActiveDocument.Database
    With CurDbs
      Using Trn As Transaction = .TransactionManager.StartTransaction
        Dim BlkTblRec As BlockTableRecord = Trn.GetObject(.CurrentSpaceId, _
                                                          OpenMode.ForWrite)
        For Each CurOid As ObjectId In OidLst
          ' Opened with forceOpenOnLockedLayer set, so objects on locked layers are changed as
          ' well.
          Dim TmpEnt As Entity = Trn.GetObject(CurOid, OpenMode.ForWrite, False, True)
          ' Matching is on the exact class name, so any class not named below, including an arc,
          ' circle, insert or text, falls to Case Else.
          Select Case TmpEnt.GetType.Name
            Case "Face"
              Dim EntFac As Face = TmpEnt
              ' The face's own four vertices are always draped, so the face is on the surface even
              ' when no mesh replaces it.
              For VerInd As Short = 0 To 3                           'For each vertex
                EntFac.SetVertexAt(VerInd, _
                                   SurfacePoint(EntFac.GetVertexAt(VerInd)))
              Next
              If ExpLen > 0 Then
                Dim TmpLst As List(Of Point3d) = EntFac.UniquePoints
                If TmpLst.Count = 4 Then
                  ' The face must be larger than a square two intervals wide; with ExpLen 25 that
                  ' means an area above 2500.
                  If EntFac.Area2d > (ExpLen * ExpLen * 4) Then
                    Dim Draped As New DrapeMesh(EntFac.Points, ExpLen)
                    ' When the grid would have Short.MaxValue or more vertices, nothing more is
                    ' done and the draped face stays as it is.
                    If Draped.TotalCells < Short.MaxValue Then
                      For RowInd As Integer = 0 To Draped.RowCnt - 1
                        For ColInd As Integer = 0 To Draped.ColCnt - 1
                          Dim CurPnt As Point3d = Draped.Point(RowInd, ColInd)
                          Draped.Point(RowInd, ColInd) = SurfacePoint(CurPnt)
                        Next
                      Next
                      Dim DrapePlm As PolygonMesh = Draped.ToPolygonMesh
                      DrapePlm.SetPropertiesFrom(TmpEnt)
                      BlkTblRec.AppendEntity(DrapePlm)
                      Trn.AddNewlyCreatedDBObject(DrapePlm, True)
                      ' The face is erased only after the mesh that replaces it is in the
                      ' database.
                      EntFac.Erase()
                    End If
                  Else
                    EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                  End If
                End If
              End If
            ' Lines and 2D polylines cannot hold a different Z at each vertex, so their points are
            ' gathered, draped and used to build a new 3D polyline; Closed carries the source's
            ' closed state.
            Case "Line", "Polyline", "Polyline2d"
              'Get the points for the entity
              Dim Closed As Boolean = False
              Dim LocPntLst As New List(Of Point3d)
              If TypeOf TmpEnt Is Line Then
                Dim LocLin As Line = TmpEnt
                LocPntLst.Add(LocLin.StartPoint)
                LocPntLst.Add(LocLin.EndPoint)
              ElseIf TypeOf TmpEnt Is Polyline Then
                Dim LocPly As Polyline = TmpEnt
                For Indx As Integer = 0 To LocPly.NumberOfVertices - 1
                  LocPntLst.Add(LocPly.GetPoint3dAt(Indx))
                Next
                Closed = LocPly.Closed
              ElseIf TypeOf TmpEnt Is Polyline2d Then
                Dim LocPly As Polyline2d = TmpEnt
                ' Iterating a Polyline2d yields its vertex ObjectIds, which are opened for reading
                ' to get each position.
                For Each TmpId As ObjectId In LocPly
                  Dim TmpVer As Vertex2d = Trn.GetObject(TmpId, _
                                                         OpenMode.ForRead, _
                                                         False, True)
                  LocPntLst.Add(TmpVer.Position)
                Next
                Closed = LocPly.Closed
              End If
              'Densify points if needed
              If ExpLen > 0 Then
                ' With an interval set, the vertex list gathered above is replaced by the list
                ' Points returns for ExpLen, while Closed is kept.
                LocPntLst = TmpEnt.Points(ExpLen)
              End If
              For Indx As Integer = 0 To LocPntLst.Count - 1
                LocPntLst(Indx) = SurfacePoint(LocPntLst(Indx))
              Next
              Dim PlyObj As Polyline3d = _
                New Polyline3d(Poly3dType.SimplePoly, _
                               LocPntLst.ToCollection, _
                               Closed)
              ' The Using only disposes the managed wrapper once the polyline is owned by the
              ' database and transaction.
              Using PlyObj
                PlyObj.SetDatabaseDefaults(CurDbs)                   'SetDefaults
                PlyObj.SetPropertiesFrom(TmpEnt)                     'Dress
                BlkTblRec.AppendEntity(PlyObj)
                Trn.AddNewlyCreatedDBObject(PlyObj, True)
                ' Swapping ObjectIds, along with extended data and the extension dictionary, makes
                ' references to the source's id point at the new polyline; the source, now under
                ' the other id, is then erased.
                PlyObj.SwapIdWith(TmpEnt.ObjectId, True, True)
                TmpEnt.Erase(True)
              End Using
            ' Edited in place vertex by vertex; no densifying is done here even when an interval
            ' is set.
            Case "Polyline3d"
              Dim TopPlyObj As Polyline3d = TmpEnt
              For Each TmpId As ObjectId In TopPlyObj
                Dim VtxObj As _
                  PolylineVertex3d = Trn.GetObject(TmpId, _
                                                   OpenMode.ForWrite, _
                                                     False, True)
                VtxObj.Position = SurfacePoint(VtxObj.Position)
              Next
            ' An image is only overlaid, never changed or erased: a draped mesh is added over its
            ' corners, textured with a material made from the image file.
            Case "RasterImage"
              Dim ImgRef As RasterImage = TmpEnt
              Dim LocPnt As New Point3d(0, 0, 0)
              ' GetAngleTo returns an unsigned angle, so rotation in either direction gives a
              ' nonzero value and is turned away below.
              Dim RotAng As Double = ImgRef.Orientation.Xaxis.GetAngleTo(New Vector3d(1, 0, 0))
              If ExpLen <= 0 Then
                ' Meshing is off at a zero interval, so the image is left as it is.
              ElseIf FuzzEqual(RotAng, 0, 0.0001) Then
                Dim Boundary As List(Of Point3d) = ImgRef.Corners
                Dim Draped As New DrapeMesh(Boundary, ExpLen)
                If Draped.TotalCells < Short.MaxValue Then
                  For RowInd As Integer = 0 To Draped.RowCnt - 1
                    For ColInd As Integer = 0 To Draped.ColCnt - 1
                      Dim CurPnt As Point3d = Draped.Point(RowInd, ColInd)
                      Draped.Point(RowInd, ColInd) = SurfacePoint(CurPnt)
                    Next
                  Next
                  Dim DrapePlm As PolygonMesh = Draped.ToPolygonMesh
                  DrapePlm.SetPropertiesFrom(TmpEnt)
                  BlkTblRec.AppendEntity(DrapePlm)
                  Trn.AddNewlyCreatedDBObject(DrapePlm, True)
                  Dim SrcId As ObjectId = MaterialFromImage(ImgRef)
                  If Not SrcId.IsNull Then
                    DrapePlm.MaterialId = SrcId
                  End If
                Else
                  EchoString(ActEdt, "DS> Error, Point Count Exceeds Limits !!!", True)
                End If
              Else
                EchoString(ActEdt, "DS> Rotated Images Currently UnSupported !!!", True)
              End If
            ' Only fit points are moved, so a spline with no fit data is left unchanged.
            Case "Spline"
              Dim SplEnt As Spline = TmpEnt
              If SplEnt.HasFitData Then
                For FitInd As Integer = 0 To SplEnt.NumFitPoints - 1
                  Dim CurPnt As Point3d = SplEnt.GetFitPointAt(FitInd)
                  SplEnt.SetFitPointAt(FitInd, SurfacePoint(CurPnt))
                Next
              End If
            Case Else
              ' The whole entity is shifted by the Z change at its first point, so its shape is
              ' not draped; e.g. a first point at Z 0 over a surface of 12.5 moves it by (0, 0,
              ' 12.5), and a point with no surface elevation keeps its Z and does not move.
              Dim PntLst As List(Of Point3d) = TmpEnt.Points(-1)
              Dim AlfPnt As Point3d = PntLst(0)
              Dim OmgPnt As Point3d = SurfacePoint(AlfPnt)
              If OmgPnt.Z <> AlfPnt.Z Then                           'If different
                Dim LocVec As New Vector3d(0, 0, OmgPnt.Z - AlfPnt.Z)
                Dim MovMat As Matrix3d = Matrix3d.Displacement(LocVec)
                TmpEnt.TransformBy(MovMat)
              End If
          End Select
          ProgressBump(ActEdt)
        Next
        ' If an exception is thrown before this line, disposing the uncommitted transaction
        ' discards every change made in the loop.
        Trn.Commit()
      End Using
    End With
    ProgressStop(ActEdt)
    Me.Close()
  End Sub
  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    Me.Close()
  End Sub
  Private Sub IntPik_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles IntPik.Click
    ' Zero and negative distances are refused, so a picked interval always turns meshing and
    ' densifying on.
    Dim CurOpt As New PromptDistanceOptions(vbCrLf & "DS> Interval:")
    CurOpt.AllowZero = False
    CurOpt.AllowNegative = False
    Dim CurRes As PromptDoubleResult = ActEdt.GetDistance(CurOpt)
    If CurRes.Status = PromptStatus.OK Then
      ' Invariant formatting writes a period as the decimal sign, which is the only one Val reads.
      IntVal.Text = CurRes.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
    End If
  End Sub
  Private Sub MainForm_FormClosing(ByVal sender As Object, _
                                   ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    ' The text is saved as typed, even if it is not a number; Load reads it back with "25.0" as
    ' the default.
    RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Text)
  End Sub
  Private Sub MainForm_Load(ByVal sender As Object, _
                            ByVal e As System.EventArgs) Handles Me.Load
    If DarkTheme(ActEdt) = True Then
      SetDark(Me)
    End If
    ' The product prefix is added to the title only outside a debugger.
    If Debugger.IsAttached = False Then
      Me.Text = "MapWorks " & Me.Text
    End If
    IntVal.Text = RegGetValue("MapWorks", ObjKey, "IntVal", "25.0")
    Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
      ' Surface names are read inside a transaction on the active database.
      SurNam.Items.AddRange(KeyArray(Surfaces.GetNameDict))
      If SurNam.Items.Count > 0 Then
        SurNam.Text = SurNam.Items(0)
      Else
        ' With no surfaces there is nothing to drape onto, though a later successful selection in
        ' SelObj_Click enables Accept again.
        Accept.Enabled = False                                       'Cant accept
      End If
      'Try and default the surface to the name of the root drawing
      If SurNam.Items.Count > 0 Then
        ' A surface named like the drawing file, without its extension, is preferred over the
        ' first name in the list.
        Dim RotNam As String = Path.GetFileNameWithoutExtension(ActDbs.Filename)
        If SurNam.Items.Contains(RotNam) = True Then
          SurNam.Text = RotNam
        Else
          SurNam.SelectedIndex = 0
        End If
      End If
    End Using
  End Sub
  Private Sub SelObj_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles SelObj.Click
    ' The form is hidden during the pick so the drawing can be used, and shown again whatever the
    ' result.
    FormHide(ActEdt, Me, False)
    Dim TypLst As New List(Of TypedValue)
    ' Each DXF name here reaches Accept_Click either under a class name it handles or through Case
    ' Else.
    TypLst.Add(New TypedValue(CInt(DxfCode.Start), _
                              "3DFACE,3DPOLYLINE,ARC,CIRCLE,ELLIPSE,IMAGE,INSERT,LINE,LWPOLYLINE,MLINE,MTEXT,POINT,POLYLINE,SOLID,SPLINE"))
    Dim SelFlt As New SelectionFilter(TypLst.ToArray)
    Dim CurSel As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
    If CurSel.Status = PromptStatus.OK Then
      OidLst = New List(Of ObjectId)(CurSel.Value.GetObjectIds)
      ResStr.Text = "(" & OidLst.Count.ToString & ") Objects"
      Accept.Enabled = True
    End If
    FormShow(ActEdt, Me, False)
  End Sub
  Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
    ShowHelp(ActEdt, ObjKey)
  End Sub
  ''' <summary>
  ''' Returns ObjectId.Null when the image file is not found at its active path or the image is
  ''' rotated; otherwise it returns an existing material with the same name or creates one.
  ''' </summary>
  Public Function MaterialFromImage(ByVal ImgRef As RasterImage) As ObjectId
    Dim DefSrc As RasterImageDef = ImgRef.ImageDefId.GetObject(OpenMode.ForRead)
    Dim SrcFil As String = DefSrc.ActiveFileName
    MaterialFromImage = ObjectId.Null
    If System.IO.File.Exists(SrcFil) = True Then
      Dim XfmMat As New Matrix3d
      Dim MatNam As String = Path.GetFileNameWithoutExtension(SrcFil).ToUpper
      ' Negating the angle does not change the zero test below, and the rotation built for a zero
      ' angle is the identity.
      Dim RotAng As Double = 0 - ImgRef.Orientation.Xaxis.GetAngleTo(New Vector3d(1, 0, 0))
      If FuzzEqual(RotAng, 0, 0.0001) Then
        Dim CenPnt As New Point3d(0, 0, 0)
        XfmMat = Matrix3d.Rotation(0, _
                                   Vector3d.ZAxis, _
                                   CenPnt)
      Else
        EchoString(ActEdt, "DS> Rotated Images Currently Not Supported !!!", True)
        Return ObjectId.Null
      End If
      Dim ColDif As New EntityColor(150, 150, 150)
      Dim MatDct As DBDictionary = ActDbs.MaterialDictionaryId.GetObject(OpenMode.ForWrite)
      ' The key is the upper-cased file name without folder or extension, so images with the same
      ' name in different folders share the first material made.
      If MatDct.Contains(MatNam) = False Then
        Dim MatMap As New GI.Mapper( _
          GI.Projection.Planar, _
          GI.Tiling.Crop, _
          GI.Tiling.Crop, _
          GI.AutoTransform.[Object], _
          XfmMat)
        Dim SrcTxt As New GI.ImageFileTexture
        SrcTxt.SourceFileName = SrcFil
        ' The same texture map is used both for diffuse colour, over a grey override of 150, 150,
        ' 150, and for reflection.
        Dim MapTxt As New GI.MaterialMap(GI.Source.File, SrcTxt, 1.0, MatMap)
        Dim MatCol As New GI.MaterialColor( _
          GI.Method.Override, 1.0, ColDif)
        Dim MatDif As New GI.MaterialDiffuseComponent(MatCol, MapTxt)
        Dim NwMat As New Material
        NwMat.Name = MatNam
        NwMat.Description = "Added by MapWorks [" & Now.ToString & "]"
        NwMat.Diffuse = MatDif
        NwMat.Reflectivity = 1.0
        NwMat.Reflection = MapTxt
        NwMat.SelfIllumination = 1.0                                 'Convincing even in day light
        ' SetAt adds the material to the dictionary and returns its id, and the new object must
        ' then be registered with the transaction.
        MaterialFromImage = MatDct.SetAt(MatNam, NwMat)   'Set the material
        ActTrn.AddNewlyCreatedDBObject(NwMat, True)
      Else
        MaterialFromImage = MatDct.Item(MatNam)
      End If
    End If
  End Function
  ''' <summary>
  ''' Returns the point with Z set to the surface elevation at its X and Y plus the offset typed in
  ''' VerOfs, e.g. an elevation of 102.3 with an offset of 0.5 gives Z 102.8.
  ''' </summary>
  Private Function SurfacePoint(ByVal PrcPnt As Point3d) As Point3d
    Dim ElvVal As Double = Surfaces.ElevAtPoint(PrcPnt, SurNam.Text)
    ' Elevations at or below -9999 are treated as having no surface there, so the point comes back
    ' unchanged and the offset is not applied.
    If ElvVal > -9999 Then
      Return New Point3d(PrcPnt.X, _
                         PrcPnt.Y, _
                         ElvVal + VerOfs.Text.ToDouble())
    End If
    Return PrcPnt
  End Function
End Class
