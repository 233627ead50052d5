' Stand-in for the BricsCAD host: members added for the Support library (Entity).
' Entities the Support modules use that the stand-in lacked (table, leaders, region, 2D solid,
' raster image, spline, multiline), fields on objects, and the draw order of a block. Each keeps its
' own geometry; written from the calls of the plug-in and its Support library.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

#Region "Fields"

    ''' <summary>A field: its code and the text it last evaluated to.</summary>
    Partial Public Class Field
        Inherits DBObject
        Private m_Cod As String = ""
        Public Property Value As String = ""
        Public Sub New()
        End Sub
        Public Sub New(code As String)
            m_Cod = code
        End Sub
        Public Function GetFieldCode() As String
            Return m_Cod
        End Function
        Public Sub SetFieldCode(code As String)
            m_Cod = code
        End Sub
        ''' <summary>Replaces each %&lt;\AcObjProp Object(%&lt;\_ObjId N&gt;%).Prop \f "fmt"&gt;% by the property of the
        ''' object whose handle is N; %prN sets the decimals, %ptN picks coordinates (1 X, 2 Y, 4 Z).</summary>
        Public Sub Evaluate()
            Evaluate(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
        End Sub
        Public Sub Evaluate(db As Database)
            Dim RegExp As New System.Text.RegularExpressions.Regex("%<\\AcObjProp\s+Object\(%<\\_ObjId\s+(\d+)>%\)\.(\w+)\s*(?:\\f\s+""([^""]*)"")?\s*>%")
            Value = RegExp.Replace(m_Cod, Function(m) StubPropText(db, CLng(m.Groups(1).Value), m.Groups(2).Value, m.Groups(3).Value))
        End Sub
        Private Shared Function StubPropText(db As Database, hnd As Long, prpNam As String, fmt As String) As String
            If db Is Nothing Then Return "####"
            Dim Oid As ObjectId
            If Not db.TryGetObjectId(New Handle(hnd), Oid) Then Return "####"
            Dim Obj As DBObject = Oid.m_Obj
            Dim Val As Object = Nothing
            If prpNam = "InsertionPoint" Then
                If TypeOf Obj Is MText Then Val = DirectCast(Obj, MText).Location
                If TypeOf Obj Is BlockReference Then Val = DirectCast(Obj, BlockReference).Position
                If TypeOf Obj Is DBText Then Val = DirectCast(Obj, DBText).Position
            Else
                Dim Prp = Obj.GetType().GetProperty(prpNam)
                If Prp IsNot Nothing Then Val = Prp.GetValue(Obj, Nothing)
            End If
            If Val Is Nothing Then Return "####"
            Dim Dec As Integer = 4
            Dim PrcMat = System.Text.RegularExpressions.Regex.Match(fmt, "%pr(\d+)")
            If PrcMat.Success Then Dec = CInt(PrcMat.Groups(1).Value)
            Dim NumFmt As String = "0." & New String("0"c, Dec)
            If Dec = 0 Then NumFmt = "0"
            If TypeOf Val Is Point3d Then
                Dim Pnt As Point3d = DirectCast(Val, Point3d)
                Dim Bit As Integer = 7
                Dim PtMat = System.Text.RegularExpressions.Regex.Match(fmt, "%pt(\d+)")
                If PtMat.Success Then Bit = CInt(PtMat.Groups(1).Value)
                Dim Parts As New List(Of String)
                If (Bit And 1) <> 0 Then Parts.Add(Pnt.X.ToString(NumFmt))
                If (Bit And 2) <> 0 Then Parts.Add(Pnt.Y.ToString(NumFmt))
                If (Bit And 4) <> 0 Then Parts.Add(Pnt.Z.ToString(NumFmt))
                Return String.Join(",", Parts)
            End If
            If TypeOf Val Is Double OrElse TypeOf Val Is Single Then Return CDbl(Val).ToString(NumFmt)
            Return Val.ToString()
        End Function
    End Class

    Partial Public Class DBObject
        Private m_Fields As Dictionary(Of String, Field)
        Public ReadOnly Property HasFields As Boolean
            Get
                Return m_Fields IsNot Nothing AndAlso m_Fields.Count > 0
            End Get
        End Property
        Public Function SetField(propertyName As String, field As Field) As ObjectId
            If m_Fields Is Nothing Then m_Fields = New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)
            m_Fields(propertyName) = field
            If Database Is Nothing Then Return field.ObjectId
            ' In a drawing the field is kept in the object's extension dictionary, under ACAD_FIELD by its property.
            CreateExtensionDictionary()
            Dim ExtDic As DBDictionary = m_ExtDic.m_Obj
            If Not ExtDic.Contains("ACAD_FIELD") Then ExtDic.SetAt("ACAD_FIELD", New DBDictionary())
            Return DirectCast(ExtDic.GetAt("ACAD_FIELD").m_Obj, DBDictionary).SetAt(propertyName, field)
        End Function
        Public Function SetField(field As Field) As ObjectId
            Return SetField("TEXT", field)
        End Function
        Public Function GetField(propertyName As String) As ObjectId
            If m_Fields Is Nothing OrElse Not m_Fields.ContainsKey(propertyName) Then Return ObjectId.Null
            Return m_Fields(propertyName).ObjectId
        End Function
        Public Function GetField() As ObjectId
            Return GetField("TEXT")
        End Function
        ''' <summary>The fields by the property they fill (stand-in helper for the text they give).</summary>
        Public Function StubFields() As Dictionary(Of String, Field)
            If m_Fields Is Nothing Then Return New Dictionary(Of String, Field)
            Return m_Fields
        End Function
    End Class

#End Region

#Region "Draw order"

    ''' <summary>The drawing order of a block's entities, kept as the order of the block's list.</summary>
    Partial Public Class DrawOrderTable
        Inherits DBObject
        Friend Owner As BlockTableRecord
        Public Sub MoveToTop(objectIds As ObjectIdCollection)
            For Each Oid In objectIds
                If Owner.EntIds.Remove(Oid) Then Owner.EntIds.Add(Oid)
            Next
        End Sub
        Public Sub MoveToBottom(objectIds As ObjectIdCollection)
            Dim Ids = objectIds.Where(Function(i) Owner.EntIds.Contains(i)).ToList()
            For Each Oid In Ids
                Owner.EntIds.Remove(Oid)
            Next
            Owner.EntIds.InsertRange(0, Ids)
        End Sub
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Return New ObjectIdCollection(Owner.EntIds.Where(Function(i) Not i.IsErased).ToArray())
        End Function
    End Class

    Partial Public Class BlockTableRecord
        Private m_DrwOrd As DrawOrderTable
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If m_DrwOrd Is Nothing Then m_DrwOrd = New DrawOrderTable() With {.Owner = Me}
                If Database IsNot Nothing AndAlso m_DrwOrd.Database Is Nothing Then Database.AddObject(m_DrwOrd, ObjectId)
                Return m_DrwOrd.ObjectId
            End Get
        End Property
    End Class

#End Region

#Region "Table"

    Partial Public Class Column
        Public Property Name As String = ""
        Public Property Width As Double = 10.0
    End Class

    Partial Public Class Row
        ''' <summary>The row's cell style: "_TITLE", "_HEADER" or "_DATA".</summary>
        Public Property Style As String = "_DATA"
        Public Property Height As Double = 5.0
    End Class

    Partial Public Class Cell
        Public Property Value As Object
        Public Property TextString As String
            Get
                Return If(Value Is Nothing, "", Value.ToString())
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property
        Public Property TextHeight As Double = 2.5
        Public Property Alignment As CellAlignment = CellAlignment.MiddleCenter
        ''' <summary>The block shown in the cell, Null for none.</summary>
        Public Property BlockTableRecordId As ObjectId
        Public Property BlockScale As Double = 1.0
        Friend Function MemberwiseCloneCell() As Object
            Return MemberwiseClone()
        End Function
    End Class

    Public Enum CellAlignment
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Partial Public Class TableColumns
        Inherits System.Collections.ObjectModel.Collection(Of Column)
    End Class
    Partial Public Class TableRows
        Inherits System.Collections.ObjectModel.Collection(Of Row)
    End Class

    ''' <summary>The table's cells by row and column.</summary>
    Partial Public Class TableCells
        Private ReadOnly m_Tbl As Table
        Friend Sub New(tbl As Table)
            m_Tbl = tbl
        End Sub
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return m_Tbl.CellList(row)(column)
            End Get
        End Property
    End Class

    ''' <summary>A table: rows and columns of cells, its top left corner at Position.</summary>
    Partial Public Class Table
        Inherits Entity
        Public Property Position As Point3d
        Public Property Direction As Vector3d = Vector3d.XAxis
        Public ReadOnly Property Columns As New TableColumns()
        Public ReadOnly Property Rows As New TableRows()
        Friend CellList As New List(Of List(Of Cell))
        Public ReadOnly Property Cells As TableCells
            Get
                Return New TableCells(Me)
            End Get
        End Property
        Public Sub SetSize(rows As Integer, columns As Integer)
            While Me.Columns.Count < columns
                Me.Columns.Add(New Column())
            End While
            While Me.Columns.Count > columns
                Me.Columns.RemoveAt(Me.Columns.Count - 1)
            End While
            For Each RowCel In CellList
                While RowCel.Count < columns
                    RowCel.Add(New Cell())
                End While
                While RowCel.Count > columns
                    RowCel.RemoveAt(RowCel.Count - 1)
                End While
            Next
            While Me.Rows.Count < rows
                InsertRows(Me.Rows.Count, 5.0, 1)
            End While
            If Me.Rows.Count > rows Then DeleteRows(rows, Me.Rows.Count - rows)
        End Sub
        ''' <summary>Inserts rows before the given row; they take the style of the row above.</summary>
        Public Sub InsertRows(row As Integer, height As Double, rows As Integer)
            For i = 0 To rows - 1
                Dim NewRow As New Row() With {.Height = height}
                If row > 0 AndAlso row - 1 < Me.Rows.Count Then NewRow.Style = Me.Rows(row - 1).Style
                Me.Rows.Insert(row, NewRow)
                CellList.Insert(row, Enumerable.Range(0, Columns.Count).Select(Function(c) New Cell()).ToList())
            Next
        End Sub
        Public Sub DeleteRows(row As Integer, rows As Integer)
            For i = 1 To rows
                Me.Rows.RemoveAt(row)
                CellList.RemoveAt(row)
            Next
        End Sub
        Public Sub GenerateLayout()
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim Wid = Columns.Sum(Function(c) c.Width), Hgt = Rows.Sum(Function(r) r.Height)
            Return {Position, Position + New Vector3d(Wid, -Hgt, 0)}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
        Protected Overrides Sub CloneParts()
            CellList = CellList.Select(Function(r) r.Select(Function(c) DirectCast(c.MemberwiseCloneCell(), Cell)).ToList()).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "table " & Rows.Count & "x" & Columns.Count & " at " & StubFmt(Position)
        End Function
    End Class

#End Region

#Region "Leaders"

    ''' <summary>A leader: its vertices and the MText it points at.</summary>
    Partial Public Class Leader
        Inherits Curve
        Private m_Vtx As New List(Of Point3d)
        Public Property Annotation As ObjectId
        Public Property HasArrowHead As Boolean = True
        Public Sub AppendVertex(point As Point3d)
            m_Vtx.Add(point)
        End Sub
        Public ReadOnly Property NumVertices As Integer
            Get
                Return m_Vtx.Count
            End Get
        End Property
        Public Function VertexAt(index As Integer) As Point3d
            Return m_Vtx(index)
        End Function
        Public Sub SetVertexAt(index As Integer, point As Point3d)
            m_Vtx(index) = point
        End Sub
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PcsLst As New List(Of CrvPiece)
            If m_Vtx.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            If m_Vtx.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(m_Vtx(0), m_Vtx(0), 0, 0))
                Return PcsLst
            End If
            For i = 0 To m_Vtx.Count - 2
                PcsLst.Add(CrvPiece.Line(m_Vtx(i), m_Vtx(i + 1), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Vtx = m_Vtx.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Vtx = New List(Of Point3d)(m_Vtx)
        End Sub
        Public Overrides Function ToString() As String
            Return "leader " & String.Join(" ", m_Vtx.Select(Function(p) StubFmt(p)))
        End Function
    End Class

    Public Enum ContentType
        NoneContent = 0
        BlockContent = 1
        MTextContent = 2
        ToleranceContent = 3
    End Enum

    ''' <summary>A multileader: leader lines (lists of vertices) and its MText content.</summary>
    Partial Public Class MLeader
        Inherits Entity
        Private m_Lns As New List(Of List(Of Point3d))
        Public Property MText As MText
        Public Property ContentType As ContentType = ContentType.MTextContent
        ''' <summary>Adds a leader line starting at the point; returns its index.</summary>
        Public Function AddLeaderLine(point As Point3d) As Integer
            m_Lns.Add(New List(Of Point3d) From {point})
            Return m_Lns.Count - 1
        End Function
        Public Sub AddLastVertex(leaderLineIndex As Integer, point As Point3d)
            m_Lns(leaderLineIndex).Add(point)
        End Sub
        Public Function GetFirstVertex(leaderLineIndex As Integer) As Point3d
            Return m_Lns(leaderLineIndex)(0)
        End Function
        Public Function GetLastVertex(leaderLineIndex As Integer) As Point3d
            Dim Lin = m_Lns(leaderLineIndex)
            Return Lin(Lin.Count - 1)
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim PntLst = m_Lns.SelectMany(Function(l) l).ToList()
            If MText IsNot Nothing Then PntLst.Add(MText.Location)
            Return PntLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Lns = m_Lns.Select(Function(l) l.Select(Function(p) p.TransformBy(transform)).ToList()).ToList()
            If MText IsNot Nothing Then MText.TransformBy(transform)
        End Sub
        Protected Overrides Sub CloneParts()
            m_Lns = m_Lns.Select(Function(l) New List(Of Point3d)(l)).ToList()
            If MText IsNot Nothing Then MText = DirectCast(MText.Clone(), MText)
        End Sub
        Public Overrides Function ToString() As String
            Return "mleader " & String.Join(" ", m_Lns.SelectMany(Function(l) l).Select(Function(p) StubFmt(p))) & If(MText Is Nothing, "", " " & MText.ToString())
        End Function
    End Class

#End Region

#Region "Region, Solid"

    ''' <summary>A region: closed boundary loops, each kept as a closed polyline.</summary>
    Partial Public Class Region
        Inherits Entity
        Friend Loops As New List(Of Polyline)
        ' The plane's normal (a circle's own); the loops are kept flat about their centre.
        Friend Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        ''' <summary>One region for every closed curve of the set.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim RgnCol As New DBObjectCollection()
            For Each Obj In curveSegments
                Dim Crv = TryCast(Obj, Curve)
                If Crv Is Nothing OrElse Not Crv.Closed Then Continue For
                Dim Pln As Polyline = StubLoop(Crv)
                If Pln Is Nothing Then Continue For
                Dim Rgn As New Region()
                Rgn.SetPropertiesFrom(Crv)
                Rgn.Loops.Add(Pln)
                If TypeOf Crv Is Circle Then Rgn.Normal = DirectCast(Crv, Circle).Normal
                RgnCol.Add(Rgn)
            Next
            Return RgnCol
        End Function
        Private Shared Function StubLoop(crv As Curve) As Polyline
            Dim Pln As New Polyline()
            Dim Idx = 0
            For Each Pce In crv.Pieces()
                Dim Blg = If(Pce.IsArc, Math.Tan(Pce.Sweep / 4), 0.0)
                If Pce.IsArc AndAlso Math.Abs(Pce.Sweep) >= 2 * Math.PI - 0.000000001 Then
                    ' A full circle goes in as two half arcs.
                    Dim MidPnt = Pce.PointAtFrac(0.5)
                    Pln.AddVertexAt(Idx, New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y), Math.Tan(Pce.Sweep / 8), 0, 0)
                    Pln.AddVertexAt(Idx + 1, New Point2d(MidPnt.X, MidPnt.Y), Math.Tan(Pce.Sweep / 8), 0, 0)
                    Idx += 2
                Else
                    Pln.AddVertexAt(Idx, New Point2d(Pce.BegPnt.X, Pce.BegPnt.Y), Blg, 0, 0)
                    Idx += 1
                End If
            Next
            Pln.Elevation = crv.StartPoint.Z
            Pln.Closed = True
            Return Pln
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return Loops.Sum(Function(l) l.Area)
            End Get
        End Property
        ''' <summary>The lines and arcs of the boundary loops.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each Pln In Loops
                Pln.SetPropertiesFrom(Me)
                Pln.Explode(entitySet)
            Next
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return Loops.SelectMany(Function(l) Enumerable.Range(0, l.NumberOfVertices).Select(Function(i) l.GetPoint3dAt(i)))
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each Pln In Loops
                Pln.TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            Loops = Loops.Select(Function(l) DirectCast(l.Clone(), Polyline)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "region " & String.Join(" | ", Loops.Select(Function(l) l.ToString()))
        End Function
    End Class

    ''' <summary>A 2D solid: four corners in the order 0, 1, 3, 2 around its outline.</summary>
    Partial Public Class Solid
        Inherits Entity
        Private m_Pts(3) As Point3d
        Public Property Thickness As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d)
            Me.New(pointer1, pointer2, pointer3, pointer3)
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            m_Pts(0) = pointer1 : m_Pts(1) = pointer2 : m_Pts(2) = pointer3 : m_Pts(3) = pointer4
        End Sub
        Public Function GetPointAt(index As Short) As Point3d
            Return m_Pts(index)
        End Function
        Public Sub SetPointAt(index As Short, point As Point3d)
            m_Pts(index) = point
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Pts.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i = 0 To 3
                m_Pts(i) = m_Pts(i).TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_Pts = DirectCast(m_Pts.Clone(), Point3d())
        End Sub
    End Class

#End Region

#Region "Raster image"

    ''' <summary>An image file: its path and its size in pixels.</summary>
    Partial Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String = ""
        Public Property ActiveFileName As String = ""
        Public Property Size As Vector2d
        Public Property ResolutionMMPerPixel As Vector2d = New Vector2d(1, 1)
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return Size.X > 0 AndAlso Size.Y > 0
            End Get
        End Property
        ''' <summary>Reads the pixel size from the file.</summary>
        Public Sub Load()
            Dim FilNam = If(ActiveFileName <> "", ActiveFileName, SourceFileName)
            If Not IO.File.Exists(FilNam) Then Throw New IO.FileNotFoundException("Image file not found.", FilNam)
            Dim OldSiz = Size
            Using Img = System.Drawing.Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(FilNam)))
                Size = New Vector2d(Img.Width, Img.Height)
            End Using
            ' The images keep their vectors per pixel: another pixel size resizes them about their corner.
            If OldSiz.X <= 0 OrElse OldSiz.Y <= 0 OrElse Database Is Nothing Then Return
            For Each ImgRef In Database.StubObjects().OfType(Of RasterImage)().Where(Function(r) r.ImageDefId = ObjectId)
                ImgRef.Orientation = New CoordinateSystem3d(ImgRef.Orientation.Origin, ImgRef.Orientation.Xaxis * (Size.X / OldSiz.X), ImgRef.Orientation.Yaxis * (Size.Y / OldSiz.Y))
            Next
        End Sub
    End Class

    ''' <summary>A placed image: lower left corner, the width (U) and height (V) vectors.</summary>
    Partial Public Class RasterImage
        Inherits Entity
        Public Property ImageDefId As ObjectId
        Public Property Orientation As CoordinateSystem3d = New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
        Public Property ShowImage As Boolean = True
        Public ReadOnly Property Width As Double
            Get
                Return Orientation.Xaxis.Length
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return Orientation.Yaxis.Length
            End Get
        End Property
        ''' <summary>The angle of the U vector; setting it turns the image about its corner.</summary>
        Public Property Rotation As Double
            Get
                Return Math.Atan2(Orientation.Xaxis.Y, Orientation.Xaxis.X)
            End Get
            Set(value As Double)
                Dim Org = Orientation.Origin
                Dim Mat = Matrix3d.Rotation(value - Rotation, Vector3d.ZAxis, Org)
                Orientation = New CoordinateSystem3d(Org, Orientation.Xaxis.TransformBy(Mat), Orientation.Yaxis.TransformBy(Mat))
            End Set
        End Property
        Public Function GetVertices() As Point3dCollection
            Dim Org = Orientation.Origin, U = Orientation.Xaxis, V = Orientation.Yaxis
            Dim PntCol As New Point3dCollection()
            For Each Pnt In {Org, Org + U, Org + U + V, Org + V, Org}
                PntCol.Add(Pnt)
            Next
            Return PntCol
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim Org = Orientation.Origin, U = Orientation.Xaxis, V = Orientation.Yaxis
            Return {Org, Org + U, Org + U + V, Org + V}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Orientation = New CoordinateSystem3d(Orientation.Origin.TransformBy(transform), Orientation.Xaxis.TransformBy(transform), Orientation.Yaxis.TransformBy(transform))
        End Sub
        Public Overrides Function ToString() As String
            Return "image " & String.Join(" ", StubPoints().Select(Function(p) StubFmt(p)))
        End Function
    End Class

#End Region

#Region "Spline, Mline"

    ''' <summary>A spline through fit points, measured along straight pieces between them.</summary>
    Partial Public Class Spline
        Inherits Curve
        Private m_Fit As New List(Of Point3d)
        Public Property Degree As Integer = 3
        Public Sub New()
        End Sub
        Public Sub New(fitPoints As Point3dCollection, order As Integer, fitTolerance As Double)
            For Each Pnt As Point3d In fitPoints
                m_Fit.Add(Pnt)
            Next
            Degree = Math.Max(1, order - 1)
        End Sub
        Public ReadOnly Property NumFitPoints As Integer
            Get
                Return m_Fit.Count
            End Get
        End Property
        Public Function GetFitPointAt(index As Integer) As Point3d
            Return m_Fit(index)
        End Function
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PcsLst As New List(Of CrvPiece)
            If m_Fit.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            If m_Fit.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(m_Fit(0), m_Fit(0), 0, 0))
                Return PcsLst
            End If
            For i = 0 To m_Fit.Count - 2
                PcsLst.Add(CrvPiece.Line(m_Fit(i), m_Fit(i + 1), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Fit = m_Fit.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Fit = New List(Of Point3d)(m_Fit)
        End Sub
        Public Overrides Function ToString() As String
            Return "spline " & String.Join(" ", m_Fit.Select(Function(p) StubFmt(p)))
        End Function
    End Class

    Public Enum MlineJustification
        Top = 0
        Zero = 1
        Bottom = 2
    End Enum

    ''' <summary>A multiline: its vertices, scale and justification.</summary>
    Partial Public Class Mline
        Inherits Entity
        Private m_Vtx As New List(Of Point3d)
        Public Property Scale As Double = 1.0
        Public Property Justification As MlineJustification = MlineJustification.Zero
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property IsClosed As Boolean
        Public Property Style As ObjectId
        Public Sub AppendSegment(newVertex As Point3d)
            m_Vtx.Add(newVertex)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return m_Vtx.Count
            End Get
        End Property
        Public Function VertexAt(index As Integer) As Point3d
            Return m_Vtx(index)
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Vtx.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Vtx = m_Vtx.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Vtx = New List(Of Point3d)(m_Vtx)
        End Sub
    End Class

#End Region

#Region "Dynamic block properties"

    ''' <summary>A named value of a dynamic block reference.</summary>
    Partial Public Class DynamicBlockReferenceProperty
        Public Property PropertyName As String = ""
        Public Property Value As Object
        Public Property [ReadOnly] As Boolean
        Public Property Description As String = ""
    End Class

    Partial Public Class DynamicBlockReferencePropertyCollection
        Inherits System.Collections.ObjectModel.Collection(Of DynamicBlockReferenceProperty)
    End Class

    Partial Public Class BlockReference
        Private m_DynPrp As DynamicBlockReferencePropertyCollection
        ''' <summary>The properties of a dynamic block's reference (its own copies of the definition's); empty for a plain block.</summary>
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                If m_DynPrp Is Nothing Then
                    m_DynPrp = New DynamicBlockReferencePropertyCollection()
                    If IsDynamicBlock Then
                        For Each DefPrp In DirectCast(BlockTableRecord.m_Obj, BlockTableRecord).StubDynamicProperties
                            m_DynPrp.Add(New DynamicBlockReferenceProperty With {.PropertyName = DefPrp.PropertyName, .Value = DefPrp.Value, .ReadOnly = DefPrp.ReadOnly, .Description = DefPrp.Description})
                        Next
                    End If
                End If
                Return m_DynPrp
            End Get
        End Property
    End Class

#End Region

#Region "Drawing files and block copies"

    Partial Public Class Database
        ''' <summary>
        ''' Reads a drawing file into this database. The stand-in has no reader for the DWG format: it
        ''' reads the drawings SaveAs writes in its own form (DwgFile.vb); a missing file raises
        ''' FileNotFoundException, any other file NotApplicable.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Drawing file not found.", fileName)
            StubReadFile(fileName)
        End Sub

        ''' <summary>
        ''' Copies the model space of another database into this one as a block definition of the
        ''' given name (an existing definition of that name is replaced in content), with the fields
        ''' of its entities and the dynamic properties of that space.
        ''' </summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim BlkTbl As BlockTable = BlockTableId.m_Obj
            Dim BlkRec As BlockTableRecord
            If BlkTbl.Has(blockName) Then
                BlkRec = BlkTbl(blockName).m_Obj
                For Each OldOid In BlkRec.EntIds.ToList()
                    OldOid.m_Obj.Erase(True)
                Next
            Else
                BlkRec = New BlockTableRecord() With {.Name = blockName}
                BlkTbl.Add(BlkRec)
            End If
            Dim SrcTbl As BlockTable = dataBase.BlockTableId.m_Obj
            Dim SrcSpc As BlockTableRecord = SrcTbl(BlockTableRecord.ModelSpace).m_Obj
            For Each SrcOid In SrcSpc.EntIds.Where(Function(i) Not i.IsErased).ToList()
                Dim NewEnt = DirectCast(DirectCast(SrcOid.m_Obj, Entity).Clone(), Entity)
                BlkRec.AppendEntity(NewEnt)
                NewEnt.StubCopyFields(SrcOid.m_Obj)
            Next
            ' A drawing saved with dynamic properties defines a dynamic block.
            BlkRec.StubDynamicProperties.Clear()
            For Each SrcPrp In SrcSpc.StubDynamicProperties
                BlkRec.StubDynamicProperties.Add(New DynamicBlockReferenceProperty With {.PropertyName = SrcPrp.PropertyName, .Value = SrcPrp.Value, .ReadOnly = SrcPrp.ReadOnly, .Description = SrcPrp.Description})
            Next
            Return BlkRec.ObjectId
        End Function
    End Class

#End Region

End Namespace
