Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Block Table Records (spaces and block definitions)
''' </summary>
''' <remarks>New entities take the drawing's defaults and join the running transaction.</remarks>
Public Module SupExtBlockRec

#Region "Helpers"

    ''' <summary>Appends an entity to the block with the drawing's defaults.</summary>
    Private Function AddEnt(ByVal BlkRec As BlockTableRecord, ByVal NewEnt As Entity) As ObjectId
        NewEnt.SetDatabaseDefaults(BlkRec.Database)
        Dim NewOid As ObjectId = BlkRec.AppendEntity(NewEnt)
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(NewEnt, True)
        Return NewOid
    End Function

    ''' <summary>The active drawing.</summary>
    Private Function ActDbs() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

#End Region

#Region "Lines & Curves"

    ''' <summary>
    ''' Adds a line
    ''' </summary>
    <Extension()>
    Public Function AddLine(ByVal BlkRec As BlockTableRecord, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As ObjectId
        Return AddEnt(BlkRec, New Line(BegPnt, EndPnt))
    End Function

    ''' <summary>
    ''' Adds a line at zero elevation from coordinates
    ''' </summary>
    <Extension()>
    Public Function AddLine(ByVal BlkRec As BlockTableRecord, ByVal BegEas As Double, ByVal BegNor As Double, ByVal EndEas As Double, ByVal EndNor As Double) As ObjectId
        Return AddLine(BlkRec, New Point3d(BegEas, BegNor, 0), New Point3d(EndEas, EndNor, 0))
    End Function

    ''' <summary>
    ''' Adds a circle
    ''' </summary>
    <Extension()>
    Public Function AddCircle(ByVal BlkRec As BlockTableRecord, ByVal CenPnt As Point3d, ByVal RadLen As Double) As Circle
        Dim NewCir As New Circle(CenPnt, Vector3d.ZAxis, RadLen)
        AddEnt(BlkRec, NewCir)
        Return NewCir
    End Function

    ''' <summary>
    ''' Adds an arc from its centre, radius and angles (radians, counter-clockwise)
    ''' </summary>
    <Extension()>
    Public Function AddArc(ByVal BlkRec As BlockTableRecord, ByVal CenPnt As Point3d, ByVal RadLen As Double, ByVal BegAng As Double, ByVal EndAng As Double) As Arc
        Dim NewArc As New Arc(CenPnt, RadLen, BegAng, EndAng)
        AddEnt(BlkRec, NewArc)
        Return NewArc
    End Function

    ''' <summary>
    ''' Adds the arc of a circular arc (a clockwise one is drawn from its end)
    ''' </summary>
    <Extension()>
    Public Function AddArc(ByVal BlkRec As BlockTableRecord, ByVal CirArc As CircularArc3d) As Arc
        Dim CenPnt As Point3d = CirArc.Center
        Dim BegPnt As Point3d = CirArc.StartPoint, EndPnt As Point3d = CirArc.EndPoint
        Dim BegAng As Double = Math.Atan2(BegPnt.Y - CenPnt.Y, BegPnt.X - CenPnt.X)
        Dim EndAng As Double = Math.Atan2(EndPnt.Y - CenPnt.Y, EndPnt.X - CenPnt.X)
        If CirArc.Normal.Z < 0 Then
            Dim TmpAng As Double = BegAng : BegAng = EndAng : EndAng = TmpAng
        End If
        Return AddArc(BlkRec, CenPnt, CirArc.Radius, BegAng, EndAng)
    End Function

    ''' <summary>
    ''' Adds a light weight polyline through the points (at the first point's elevation)
    ''' </summary>
    ''' <param name="BlgLst">Bulge of each vertex, or Nothing for straight segments</param>
    Public Function AddLwPolyline(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d), ByVal BlgLst As List(Of Double)) As Polyline
        Dim NewPln As New Polyline()
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim BulFac As Double = If(BlgLst IsNot Nothing AndAlso PntIdx < BlgLst.Count, BlgLst(PntIdx), 0.0)
            NewPln.AddVertexAt(PntIdx, New Point2d(PntLst(PntIdx).X, PntLst(PntIdx).Y), BulFac, 0, 0)
        Next
        If PntLst.Count > 0 Then NewPln.Elevation = PntLst(0).Z
        AddEnt(BlkRec, NewPln)
        Return NewPln
    End Function

    ''' <summary>
    ''' Adds a 3D polyline through the points
    ''' </summary>
    Public Function Add3dPolyline(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d)) As Polyline3d
        Dim PntCol As New Point3dCollection()
        For Each CurPnt As Point3d In PntLst
            PntCol.Add(CurPnt)
        Next
        Dim NewPly As New Polyline3d(Poly3dType.SimplePoly, PntCol, False)
        AddEnt(BlkRec, NewPly)
        Return NewPly
    End Function

    ''' <summary>
    ''' Adds a polyline through the points: a light weight one when all share one elevation,
    ''' otherwise a 3D one
    ''' </summary>
    Public Function AddPolylineX(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d), ByVal BlgLst As List(Of Double)) As Entity
        If PntLst.Count = 0 OrElse PntLst.All(Function(p) Math.Abs(p.Z - PntLst(0).Z) < 0.00000001) Then Return AddLwPolyline(BlkRec, PntLst, BlgLst)
        Return Add3dPolyline(BlkRec, PntLst)
    End Function

    ''' <summary>
    ''' Adds a two-point polyline of constant width
    ''' </summary>
    Public Function AddPolyline(ByVal BlkRec As BlockTableRecord, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal PlnWid As Double) As Polyline
        Dim NewPln As Polyline = AddLwPolyline(BlkRec, New List(Of Point3d) From {BegPnt, EndPnt}, Nothing)
        NewPln.ConstantWidth = PlnWid
        Return NewPln
    End Function

    ''' <summary>
    ''' Adds a spline fitted through the points
    ''' </summary>
    Public Function AddSpline(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d)) As Spline
        Dim PntCol As New Point3dCollection()
        For Each CurPnt As Point3d In PntLst
            PntCol.Add(CurPnt)
        Next
        Dim NewSpl As New Spline(PntCol, 4, 0.0)
        AddEnt(BlkRec, NewSpl)
        Return NewSpl
    End Function

    ''' <summary>
    ''' Adds a multiline through the points
    ''' </summary>
    Public Function AddMline(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d)) As Mline
        Dim NewMln As New Mline()
        For Each CurPnt As Point3d In PntLst
            NewMln.AppendSegment(CurPnt)
        Next
        AddEnt(BlkRec, NewMln)
        Return NewMln
    End Function

#End Region

#Region "Points, Text, Blocks & Images"

    ''' <summary>
    ''' Adds a point
    ''' </summary>
    Public Function AddPoint(ByVal BlkRec As BlockTableRecord, ByVal PntLoc As Point3d) As DBPoint
        Dim NewPnt As New DBPoint(PntLoc)
        AddEnt(BlkRec, NewPnt)
        Return NewPnt
    End Function

    ''' <summary>
    ''' Adds mtext in the drawing's text size
    ''' </summary>
    ''' <param name="TxtLoc">Location (Nothing for the origin)</param>
    ''' <param name="TxtRot">Rotation, radians</param>
    ''' <param name="TxtAtt">Attachment point</param>
    Public Function AddMtext(ByVal BlkRec As BlockTableRecord, ByVal TxtLoc As Point3d, ByVal TxtRot As Double, ByVal TxtAtt As AttachmentPoint, ByVal TxtStr As String) As ObjectId
        Dim NewMtx As New MText()
        NewMtx.SetDatabaseDefaults(BlkRec.Database)
        NewMtx.Location = TxtLoc
        NewMtx.Rotation = TxtRot
        NewMtx.Attachment = TxtAtt
        NewMtx.TextHeight = BlkRec.Database.Textsize
        NewMtx.TextStyleId = BlkRec.Database.Textstyle
        NewMtx.Contents = TxtStr
        Return AddEnt(BlkRec, NewMtx)
    End Function

    ''' <summary>
    ''' Inserts a block with its attributes
    ''' </summary>
    ''' <param name="BlkDef">Block definition</param>
    ''' <param name="InsSca">Scale, all axes</param>
    ''' <param name="InsRot">Rotation, radians</param>
    ''' <param name="AtrDic">Attribute texts by tag (Nothing keeps the definitions' texts)</param>
    <Extension()>
    Public Function AddInsert(ByVal BlkRec As BlockTableRecord, ByVal BlkDef As BlockTableRecord, ByVal InsPnt As Point3d, ByVal InsSca As Double, ByVal InsRot As Double, ByVal AtrDic As Dictionary(Of String, String)) As BlockReference
        Dim NewRef As New BlockReference(InsPnt, BlkDef.ObjectId)
        NewRef.ScaleFactors = New Scale3d(InsSca)
        NewRef.Rotation = InsRot
        AddEnt(BlkRec, NewRef)
        Dim KeyDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If AtrDic IsNot Nothing Then
            For Each AtrPar As KeyValuePair(Of String, String) In AtrDic
                KeyDic(AtrPar.Key) = AtrPar.Value
            Next
        End If
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        For Each DefOid As ObjectId In BlkDef
            Dim AtrDef As AttributeDefinition = TryCast(DefOid.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AtrDef Is Nothing OrElse AtrDef.Constant Then Continue For
            Dim AtrRef As New AttributeReference()
            AtrRef.SetAttributeFromBlock(AtrDef, NewRef.BlockTransform)
            If KeyDic.ContainsKey(AtrDef.Tag) Then AtrRef.TextString = KeyDic(AtrDef.Tag)
            NewRef.AttributeCollection.AppendAttribute(AtrRef)
            If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(AtrRef, True)
        Next
        Return NewRef
    End Function

    ''' <summary>
    ''' Places an image with its lower left corner at a point, at a width and height
    ''' </summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal InsPnt As Point3d, ByVal ImgWid As Double, ByVal ImgHgt As Double) As RasterImage
        Dim NewImg As New RasterImage()
        NewImg.ImageDefId = ImgDef.ObjectId
        NewImg.Orientation = New CoordinateSystem3d(InsPnt, New Vector3d(ImgWid, 0, 0), New Vector3d(0, ImgHgt, 0))
        AddEnt(BlkRec, NewImg)
        Return NewImg
    End Function

    ''' <summary>
    ''' Makes sure a block is defined: true when the drawing has it or it loads from
    ''' "folder\name.dwg"
    ''' </summary>
    Public Function LoadFromPath(ByVal FolPth As String, ByVal BlkNam As String) As Boolean
        Dim WrkDbs As Database = ActDbs()
        Using BlkTrn As Transaction = WrkDbs.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = WrkDbs.BlockTableId.GetObject(OpenMode.ForRead)
            If BlkTbl.Has(BlkNam) Then Return True
        End Using
        Dim FilNam As String = IO.Path.Combine(If(FolPth, ""), BlkNam & ".dwg")
        If Not IO.File.Exists(FilNam) Then Return False
        Try
            Using SrcDbs As New Database(False, True)
                SrcDbs.ReadDwgFile(FilNam, IO.FileShare.Read, True, "")
                Using BlkTrn As Transaction = WrkDbs.TransactionManager.StartTransaction()
                    WrkDbs.Insert(BlkNam, SrcDbs, True)
                    BlkTrn.Commit()
                End Using
            End Using
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

#End Region

#Region "Contents"

    ''' <summary>
    ''' Erases the block's entities; with a list of type names ("DBText", "Line" ...) only those
    ''' </summary>
    Public Sub EmptyContents(ByVal BlkRec As BlockTableRecord, ByVal TypLst As List(Of String))
        For Each EntOid As ObjectId In BlkRec.Cast(Of ObjectId)().ToList()
            Dim BlkEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
            If TypLst IsNot Nothing AndAlso Not TypLst.Contains(BlkEnt.GetType().Name, StringComparer.OrdinalIgnoreCase) Then Continue For
            BlkEnt.UpgradeOpen()
            BlkEnt.Erase()
        Next
    End Sub

    ''' <summary>
    ''' Extents of the block's entities
    ''' </summary>
    <Extension()>
    Public Function Extents(ByVal BlkRec As BlockTableRecord) As Extents3d
        Dim EntLst As New List(Of Entity)
        For Each EntOid As ObjectId In BlkRec
            EntLst.Add(EntOid.GetObject(OpenMode.ForRead))
        Next
        Return SupExtEntity.Extents(EntLst)
    End Function

    ''' <summary>
    ''' Number of references of each block (by name) in this space
    ''' </summary>
    Public Function InsertCounts(ByVal BlkRec As BlockTableRecord) As Dictionary(Of String, Integer)
        Dim RetDic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each EntOid As ObjectId In BlkRec
            Dim BlkRef As BlockReference = TryCast(EntOid.GetObject(OpenMode.ForRead), BlockReference)
            If BlkRef Is Nothing Then Continue For
            Dim BlkNam As String = BlkRef.Name
            If RetDic.ContainsKey(BlkNam) Then RetDic(BlkNam) += 1 Else RetDic.Add(BlkNam, 1)
        Next
        Return RetDic
    End Function

    ''' <summary>
    ''' Brings entities to the front of the block's drawing order
    ''' </summary>
    Public Sub MoveToTop(ByVal BlkRec As BlockTableRecord, ByVal OidLst As IEnumerable(Of ObjectId))
        Dim DrwOrd As DrawOrderTable = BlkRec.DrawOrderTableId.GetObject(OpenMode.ForWrite)
        DrwOrd.MoveToTop(New ObjectIdCollection(OidLst.ToArray()))
    End Sub

    ''' <summary>
    ''' Sends an entity to the back of the block's drawing order
    ''' </summary>
    Public Sub MoveToBottom(ByVal BlkRec As BlockTableRecord, ByVal EntOid As ObjectId)
        Dim DrwOrd As DrawOrderTable = BlkRec.DrawOrderTableId.GetObject(OpenMode.ForWrite)
        DrwOrd.MoveToBottom(New ObjectIdCollection(New ObjectId() {EntOid}))
    End Sub

    ''' <summary>
    ''' Picture of the block: its entities drawn black on white, centred, filling the given share
    ''' of the picture
    ''' </summary>
    Public Function ImageCapture(ByVal BlkRec As BlockTableRecord, ByVal ImgWid As Integer, ByVal ImgHgt As Integer, ByVal FilFac As Double) As System.Drawing.Image
        Dim NewBmp As New System.Drawing.Bitmap(Math.Max(1, ImgWid), Math.Max(1, ImgHgt))
        Using GrpObj As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(NewBmp)
            GrpObj.Clear(System.Drawing.Color.White)
            Dim PthLst As New List(Of List(Of Point3d))
            For Each EntOid As ObjectId In BlkRec
                Dim BlkEnt As Entity = EntOid.GetObject(OpenMode.ForRead)
                Dim PntLst As List(Of Point3d) = SupExtEntity.Points(BlkEnt, 0)
                If SupExtEntity.IsClosed(BlkEnt) AndAlso PntLst.Count > 2 Then PntLst.Add(PntLst(0))
                If PntLst.Count > 0 Then PthLst.Add(PntLst)
            Next
            Dim AllPnt As List(Of Point3d) = PthLst.SelectMany(Function(p) p).ToList()
            If AllPnt.Count = 0 Then Return NewBmp
            Dim MinX As Double = AllPnt.Min(Function(p) p.X), MaxX As Double = AllPnt.Max(Function(p) p.X)
            Dim MinY As Double = AllPnt.Min(Function(p) p.Y), MaxY As Double = AllPnt.Max(Function(p) p.Y)
            Dim SclFac As Double = FilFac * Math.Min(ImgWid / Math.Max(MaxX - MinX, 0.000001), ImgHgt / Math.Max(MaxY - MinY, 0.000001))
            Dim CenX As Double = (MinX + MaxX) / 2, CenY As Double = (MinY + MaxY) / 2
            ' Drawing Y runs up, picture Y runs down.
            Dim ToPix = Function(DwgPnt As Point3d) New System.Drawing.PointF(CSng(ImgWid / 2 + (DwgPnt.X - CenX) * SclFac), CSng(ImgHgt / 2 - (DwgPnt.Y - CenY) * SclFac))
            Using PenObj As New System.Drawing.Pen(System.Drawing.Color.Black, 1)
                For Each PntLst As List(Of Point3d) In PthLst
                    If PntLst.Count = 1 Then
                        Dim PixPnt = ToPix(PntLst(0))
                        GrpObj.FillRectangle(System.Drawing.Brushes.Black, PixPnt.X - 1, PixPnt.Y - 1, 2, 2)
                    Else
                        GrpObj.DrawLines(PenObj, PntLst.Select(Function(p) ToPix(p)).ToArray())
                    End If
                Next
            End Using
        End Using
        Return NewBmp
    End Function

#End Region

#Region "Shape Strings"

    ''' <summary>
    ''' Adds the entities of a symbol, one shape string each:
    ''' "LL,Lay,X1,Y1,X2,Y2" line, "LC,Lay,X,Y,Rad" circle, "PO,Lay,X,Y" point,
    ''' "TA,Lay,X,Y,Tag,Hgt,Jus" attribute (Jus: T/M/B then L/C/R, e.g. BL, TC),
    ''' "WO,CI,Rad,Stp" circular wipeout, a vertex every Stp degrees.
    ''' </summary>
    <Extension()>
    Public Sub AddStrings(ByVal BlkRec As BlockTableRecord, ByVal StrLst As List(Of String))
        For Each ShpStr As String In StrLst
            Dim ShpArr() As String = ShpStr.Split(","c)
            If ShpArr.Length < 3 Then Continue For
            Dim ShpLay As String = ShpArr(1).Trim
            Dim NewEnt As Entity = Nothing
            Select Case ShpArr(0).Trim.ToUpper
                Case "LL"
                    NewEnt = New Line(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0), New Point3d(ShpNum(ShpArr, 4), ShpNum(ShpArr, 5), 0))
                Case "LC"
                    NewEnt = New Circle(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0), Vector3d.ZAxis, ShpNum(ShpArr, 4))
                Case "PO"
                    NewEnt = New DBPoint(New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0))
                Case "TA"
                    Dim AtrDef As New AttributeDefinition()
                    AtrDef.SetDatabaseDefaults(BlkRec.Database)
                    AtrDef.Position = New Point3d(ShpNum(ShpArr, 2), ShpNum(ShpArr, 3), 0)
                    AtrDef.Tag = ShpArr(4).Trim
                    AtrDef.Prompt = ShpArr(4).Trim
                    AtrDef.TextString = ""
                    AtrDef.Height = ShpNum(ShpArr, 5)
                    AtrDef.TextStyleId = BlkRec.Database.Textstyle
                    Dim JusStr As String = If(ShpArr.Length > 6, ShpArr(6).Trim.ToUpper, "BL")
                    If JusStr <> "BL" Then
                        Select Case JusStr.Substring(0, 1)
                            Case "T" : AtrDef.VerticalMode = TextVerticalMode.TextTop
                            Case "M" : AtrDef.VerticalMode = TextVerticalMode.TextVerticalMid
                            Case Else : AtrDef.VerticalMode = TextVerticalMode.TextBottom
                        End Select
                        Select Case JusStr.Substring(JusStr.Length - 1)
                            Case "C" : AtrDef.HorizontalMode = TextHorizontalMode.TextCenter
                            Case "R" : AtrDef.HorizontalMode = TextHorizontalMode.TextRight
                            Case Else : AtrDef.HorizontalMode = TextHorizontalMode.TextLeft
                        End Select
                        AtrDef.AlignmentPoint = AtrDef.Position
                    End If
                    NewEnt = AtrDef
                Case "WO"
                    ' Circular wipeout: its frame is the circle as a polygon
                    Dim RadLen As Double = ShpNum(ShpArr, 2)
                    Dim StpAng As Double = If(ShpArr.Length > 3, ShpNum(ShpArr, 3), 10.0)
                    If StpAng <= 0 Then StpAng = 10.0
                    Dim FrmPts As New Point2dCollection
                    For AngDeg As Double = 0 To 360 - StpAng / 2 Step StpAng
                        FrmPts.Add(New Point2d(RadLen * Math.Cos(AngDeg * Math.PI / 180), RadLen * Math.Sin(AngDeg * Math.PI / 180)))
                    Next
                    FrmPts.Add(FrmPts(0))
                    Dim NewWip As New Wipeout()
                    NewWip.SetFrom(FrmPts, Vector3d.ZAxis)
                    NewEnt = NewWip
                    ShpLay = "0"
            End Select
            If NewEnt Is Nothing Then Continue For
            AddEnt(BlkRec, NewEnt)
            If ShpLay <> "" Then NewEnt.Layer = ShpLay
        Next
    End Sub

    ''' <summary>The number at an index of a shape string (0 when missing or bad).</summary>
    Private Function ShpNum(ByVal ShpArr() As String, ByVal ShpIdx As Integer) As Double
        Dim NumVal As Double = 0
        If ShpIdx < ShpArr.Length Then Double.TryParse(ShpArr(ShpIdx).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, NumVal)
        Return NumVal
    End Function

#End Region

#Region "Leaders"

    ''' <summary>
    ''' Adds a multileader from the labelled point to the text point, with the text there in the
    ''' drawing's text size
    ''' </summary>
    <Extension()>
    Public Function AddMleader(ByVal BlkRec As BlockTableRecord, ByVal TipPnt As Point3d, ByVal TxtPnt As Point3d, ByVal TxtStr As String) As ObjectId
        Dim NewMld As New MLeader()
        NewMld.SetDatabaseDefaults(BlkRec.Database)
        Dim LinIdx As Integer = NewMld.AddLeaderLine(TipPnt)
        NewMld.AddLastVertex(LinIdx, TxtPnt)
        Dim NewMtx As New MText()
        NewMtx.SetDatabaseDefaults(BlkRec.Database)
        NewMtx.Location = TxtPnt
        NewMtx.TextHeight = BlkRec.Database.Textsize
        NewMtx.TextStyleId = BlkRec.Database.Textstyle
        NewMtx.Attachment = If(TxtPnt.X < TipPnt.X, AttachmentPoint.MiddleRight, AttachmentPoint.MiddleLeft)
        NewMtx.Contents = TxtStr
        NewMld.ContentType = ContentType.MTextContent
        NewMld.MText = NewMtx
        Return AddEnt(BlkRec, NewMld)
    End Function

#End Region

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

    ''' <summary>Adds a hatch of the named pattern, scale and angle (radians) over a closed outline of points.</summary>
    ''' <remarks>HatAsc marks it associative; HatDbl crosses the pattern (double hatch).</remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddHatch(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d), ByVal PatNam As String, ByVal PatSca As Double, ByVal PatRot As Double, ByVal HatAsc As Boolean, ByVal HatDbl As Boolean) As Hatch
        Dim BndPts As New Point2dCollection
        For Each BndPnt As Point3d In PntLst
            BndPts.Add(New Point2d(BndPnt.X, BndPnt.Y))
        Next
        Dim NewHat As New Hatch()
        NewHat.SetDatabaseDefaults(BlkRec.Database)
        BlkRec.AppendEntity(NewHat)
        Dim ActTrn As Transaction = BlkRec.Database.TransactionManager.TopTransaction
        If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(NewHat, True)
        NewHat.SetHatchPattern(HatchPatternType.PreDefined, PatNam)
        If PatSca > 0 Then NewHat.PatternScale = PatSca
        NewHat.PatternAngle = PatRot
        NewHat.PatternDouble = HatDbl
        NewHat.Associative = HatAsc
        NewHat.AppendLoop(HatchLoopTypes.Outermost, BndPts, New DoubleCollection(New Double(BndPts.Count - 1) {}))
        NewHat.EvaluateHatch(True)
        Return NewHat
    End Function
#End Region

#Region "Images"
    ''' <summary>Places an image with its lower left corner at a point, ImgScl wide and as high as its pixels' ratio gives.</summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal InsPnt As Point3d, ByVal ImgScl As Double) As RasterImage
        Dim HgtRat As Double = If(ImgDef.Size.X > 0, ImgDef.Size.Y / ImgDef.Size.X, 1.0)
        Return AddImage(BlkRec, ImgDef, InsPnt, ImgScl, ImgScl * HgtRat)
    End Function

    ''' <summary>Places an image by its world file's six values: X pixel size, the two rotation terms,
    ''' Y pixel size (negative, rows run down), X and Y of the upper left pixel's centre.</summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal WldPrm As List(Of Double)) As RasterImage
        Dim ColVec As New Vector3d(WldPrm(0), WldPrm(1), 0)
        Dim RowVec As New Vector3d(WldPrm(2), WldPrm(3), 0)
        ' Upper left corner half a pixel out from the first pixel's centre; the lower left one the rows below.
        Dim UplPnt As Point3d = New Point3d(WldPrm(4), WldPrm(5), 0) - ColVec * 0.5 - RowVec * 0.5
        Dim NewImg As New RasterImage()
        NewImg.ImageDefId = ImgDef.ObjectId
        NewImg.Orientation = New CoordinateSystem3d(UplPnt + RowVec * ImgDef.Size.Y, ColVec * ImgDef.Size.X, -RowVec * ImgDef.Size.Y)
        AddEnt(BlkRec, NewImg)
        Return NewImg
    End Function
#End Region

    ''' <summary>
    ''' Adds a 3D face from its four corners (all edges visible)
    ''' </summary>
    <Extension()>
    Public Function AddFace(ByVal BlkRec As BlockTableRecord, ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d, ByVal PntFou As Point3d) As Face
        Dim NewFac As New Face(PntOne, PntTwo, PntThr, PntFou, True, True, True, True)
        AddEnt(BlkRec, NewFac)
        Return NewFac
    End Function

    ''' <summary>
    ''' Tags of the block's attribute definitions, in drawing order (constant ones too)
    ''' </summary>
    <Extension()>
    Public Function TagList(ByVal BlkRec As BlockTableRecord) As List(Of String)
        Dim TagLst As New List(Of String)
        If BlkRec Is Nothing Then Return TagLst
        For Each EntOid As ObjectId In BlkRec
            Dim AtrDef As AttributeDefinition = TryCast(EntOid.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AtrDef IsNot Nothing AndAlso Not TagLst.Contains(AtrDef.Tag) Then TagLst.Add(AtrDef.Tag)
        Next
        Return TagLst
    End Function

End Module
