' Stand-in for the BricsCAD host's Teigha.DatabaseServices entities, with their own geometry.
' Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.Colors

Namespace Teigha.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Partial Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Int32Collection
        Inherits System.Collections.ObjectModel.Collection(Of Integer)
        Public Sub New()
        End Sub
        Public Sub New(capacity As Integer)
        End Sub
        ''' <summary>A collection holding the given values in order.</summary>
        Public Sub New(values As Integer())
            MyBase.New(New List(Of Integer)(values))
        End Sub
    End Class

    Partial Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property Linetype As String = "ByLayer"
        Public Property LinetypeScale As Double = 1.0
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property Visible As Boolean = True
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Transparency As Transparency
        Public Property PlotStyleName As String = "ByLayer"
        Public Property Material As String = "ByLayer"

        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Return SymbolTable.FindId(Database, Database?.LayerTableId, Layer)
            End Get
            Set(value As ObjectId)
                Layer = DirectCast(value.GetObject(OpenMode.ForRead), SymbolTableRecord).Name
            End Set
        End Property
        Public Property LinetypeId As ObjectId
            Get
                Return SymbolTable.FindId(Database, Database?.LinetypeTableId, Linetype)
            End Get
            Set(value As ObjectId)
                Linetype = DirectCast(value.GetObject(OpenMode.ForRead), SymbolTableRecord).Name
            End Set
        End Property
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property
        Public ReadOnly Property BlockName As String
            Get
                If OwnerId.IsNull Then Return ""
                Return DirectCast(OwnerId.m_Obj, BlockTableRecord).Name
            End Get
        End Property
        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
        End Sub
        Public Sub SetDatabaseDefaults(db As Database)
            ' Only the layer and colour are taken from the database in this stub. In BricsCAD,
            ' SetDatabaseDefaults also applies the current linetype, linetype scale, lineweight
            ' and the other current entity settings.
            If db Is Nothing Then Return
            Layer = DirectCast(db.Clayer.m_Obj, SymbolTableRecord).Name
            Color = db.Cecolor
        End Sub
        Public Sub SetPropertiesFrom(ent As Entity)
            Layer = ent.Layer
            Color = ent.Color
            Linetype = ent.Linetype
            LinetypeScale = ent.LinetypeScale
            LineWeight = ent.LineWeight
        End Sub
        ''' <summary>
        ''' Highlight, Unhighlight, Draw and RecordGraphicsModified do nothing in this stub. In
        ''' BricsCAD they change or redraw how the entity is shown on screen.
        ''' </summary>
        Public Sub Highlight()
        End Sub
        Public Sub Unhighlight()
        End Sub
        Public Sub Draw()
        End Sub
        Public Sub RecordGraphicsModified(setModified As Boolean)
        End Sub

        ''' <summary>The points that carry the entity's geometry, for extents and transforms.</summary>
        Protected Overridable Function StubPoints() As IEnumerable(Of Point3d)
            Return New Point3d() {}
        End Function
        ''' <summary>
        ''' The box is built only from the stub points, so it is an estimate for text and takes in
        ''' no curves. BricsCAD computes the extents from the entity's full geometry.
        ''' </summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim PntLst = StubPoints().ToList()
                If PntLst.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidExtents)
                Dim MinPnt = PntLst(0), MaxPnt = PntLst(0)
                For Each Pnt In PntLst
                    MinPnt = New Point3d(Math.Min(MinPnt.X, Pnt.X), Math.Min(MinPnt.Y, Pnt.Y), Math.Min(MinPnt.Z, Pnt.Z))
                    MaxPnt = New Point3d(Math.Max(MaxPnt.X, Pnt.X), Math.Max(MaxPnt.Y, Pnt.Y), Math.Max(MaxPnt.Z, Pnt.Z))
                Next
                Return New Extents3d(MinPnt, MaxPnt)
            End Get
        End Property
        ''' <summary>
        ''' The base version leaves the entity unchanged, so a subclass here without an override
        ''' ignores the matrix. In BricsCAD every entity is transformed.
        ''' </summary>
        Public Overridable Sub TransformBy(transform As Matrix3d)
        End Sub
        Public Function GetTransformedCopy(transform As Matrix3d) As Entity
            Dim Cpy As Entity = DirectCast(Clone(), Entity)
            Cpy.TransformBy(transform)
            Return Cpy
        End Function
        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New Teigha.Runtime.Exception(ErrorStatus.NotApplicable)
        End Sub
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            StubIntersect.Intersect(Me, entityPointer, intersectType, points)
        End Sub
        ''' <summary>
        ''' The projection plane is ignored, and the points are found as in the overload above.
        ''' BricsCAD first projects both entities onto that plane.
        ''' </summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, projectionPlane As Plane, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            StubIntersect.Intersect(Me, entityPointer, intersectType, points)
        End Sub
        Public Overrides Function ToString() As String
            Return String.Join(" ", StubPoints().Select(Function(p) StubFmt(p)))
        End Function
        Friend Shared Function StubFmt(p As Point3d) As String
            Return "(" & p.X.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "," & p.Y.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "," & p.Z.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
        Private m_Hyp As HyperLinkCollection
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                If m_Hyp Is Nothing Then m_Hyp = New HyperLinkCollection()
                Return m_Hyp
            End Get
        End Property
        Public Property MaterialId As ObjectId
        ''' <summary>The entity's own coordinate system; the stand-in's entities lie in the world system.</summary>
        Public Overridable ReadOnly Property Ecs As Matrix3d
            Get
                Return Matrix3d.Identity
            End Get
        End Property
    End Class

    ''' <summary>A hyperlink on an entity: the target (Name), its text and a place in the target.</summary>
    Partial Public Class HyperLink
        Implements IDisposable
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The hyperlinks of one entity, kept with the entity.</summary>
    Partial Public Class HyperLinkCollection
        Inherits System.Collections.ObjectModel.Collection(Of HyperLink)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Structure Transparency
        Public ReadOnly Property Alpha As Byte
        Public Sub New(alpha As Byte)
            Me.Alpha = alpha
        End Sub
    End Structure

    Partial Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Property Thickness As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum
    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum
    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
        BaseAlign = 13
        BottomAlign = 14
        MiddleAlign = 15
        TopAlign = 16
        BaseFit = 17
        BottomFit = 18
        MiddleFit = 19
        TopFit = 20
        BaseMid = 21
        BottomMid = 22
        MiddleMid = 23
        TopMid = 24
    End Enum
    Public Enum FlowDirection
        LeftToRight = 1
        RightToLeft = 2
        TopToBottom = 3
        BottomToTop = 4
        ByStyle = 5
    End Enum

    Partial Public Class DBText
        Inherits Entity
        Private m_TxtStr As String = ""
        ''' <summary>Text set to a field code in a drawing gets that field, and shows what it evaluates to (StubFieldText).</summary>
        Public Property TextString As String
            Get
                Return m_TxtStr
            End Get
            Set(value As String)
                m_TxtStr = StubFieldText(value)
            End Set
        End Property
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 2.5
        Public Property WidthFactor As Double = 1.0
        Public Property Rotation As Double
        Public Property Oblique As Double
        Public Property Thickness As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property TextStyleId As ObjectId
        Public Property TextStyleName As String = "Standard"
        Public Property HorizontalMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Public Property VerticalMode As TextVerticalMode = TextVerticalMode.TextBase
        Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft
        Public Property IsMirroredInX As Boolean
        Public Property IsMirroredInY As Boolean
        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase
            End Get
        End Property
        ''' <summary>
        ''' Empty in this stub, so justified text keeps its Position as set. In BricsCAD this
        ''' recomputes the position from the alignment point.
        ''' </summary>
        Public Sub AdjustAlignment(db As Database)
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            ' The text length is estimated as 0.8 times the height and width factor per character:
            ' "ABC" at height 2.5 and width factor 1 spans 2.5 × 1 × 3 × 0.8 = 6. BricsCAD
            ' measures the font's glyphs.
            Dim TxtVec = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0) * (Height * WidthFactor * TextString.Length * 0.8)
            ' Justified text is measured from its alignment point: centred half the length back, right-justified all of it.
            Dim BegPnt = If(IsDefaultAlignment, Position, AlignmentPoint - TxtVec * {0.0, 0.5, 1.0, 0.0, 0.5, 0.0}(HorizontalMode))
            Return {BegPnt, BegPnt + TxtVec}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim DirVec = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Position = Position.TransformBy(transform)
            AlignmentPoint = AlignmentPoint.TransformBy(transform)
            Rotation = Math.Atan2(DirVec.Y, DirVec.X)
            Height *= DirVec.Length
        End Sub
        Public Overrides Function ToString() As String
            Return """" & TextString & """ at " & StubFmt(If(IsDefaultAlignment, Position, AlignmentPoint)) & " h " & Height.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Partial Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Invisible As Boolean
        Public Property LockPositionInBlock As Boolean
        Public Property IsMTextAttribute As Boolean
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            TextStyleId = style
        End Sub
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            ' Only the properties below are copied, so width factor, oblique angle and text style
            ' keep the reference's own values. BricsCAD takes the text properties from the
            ' definition.
            Tag = attDef.Tag
            TextString = attDef.TextString
            Position = attDef.Position
            AlignmentPoint = attDef.AlignmentPoint
            Height = attDef.Height
            Rotation = attDef.Rotation
            HorizontalMode = attDef.HorizontalMode
            VerticalMode = attDef.VerticalMode
            Invisible = attDef.Invisible
            Layer = attDef.Layer
            Color = attDef.Color
            ' Placed, turned and scaled with the block.
            TransformBy(blockTransform)
        End Sub
        Public Sub SetAttributeFromBlock(blockTransform As Matrix3d)
        End Sub
        Public Overrides Function ToString() As String
            Return Tag & "=" & MyBase.ToString()
        End Function
    End Class

    Partial Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Invisible As Boolean
        Public Property Constant As Boolean
        Public Property Verifiable As Boolean
        Public Property Preset As Boolean
        Public Property LockPositionInBlock As Boolean
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            Me.Prompt = prompt
            TextStyleId = style
        End Sub
    End Class

    Partial Public Class MText
        Inherits Entity
        Public Property Contents As String = ""
        Public Property Location As Point3d
        Public Property TextHeight As Double = 2.5
        Public Property Rotation As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Attachment As AttachmentPoint = AttachmentPoint.TopLeft
        Public Property TextStyleId As ObjectId
        Public Property FlowDirection As FlowDirection = FlowDirection.LeftToRight
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property LineSpacingFactor As Double = 1.0
        Public Property BackgroundFill As Boolean
        Public Property UseBackgroundColor As Boolean
        Public Property BackgroundScaleFactor As Double = 1.5
        Public Property Direction As Vector3d
            Get
                Return New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0)
            End Get
            Set(value As Vector3d)
                Rotation = Math.Atan2(value.Y, value.X)
            End Set
        End Property
        ''' <summary>The contents less the format codes.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim TxtStr = System.Text.RegularExpressions.Regex.Replace(Contents, "\\[A-Za-z][^;\\{}]*;", "")
                TxtStr = TxtStr.Replace("\P", vbCrLf).Replace("{", "").Replace("}", "")
                Return TxtStr
            End Get
        End Property
        Public ReadOnly Property ActualHeight As Double
            Get
                ' The height and width are estimates from line and character counts, with no word
                ' wrap at Width. BricsCAD measures the laid-out text.
                Return TextHeight * LineSpacingFactor * (Text.Split(ChrW(10)).Length)
            End Get
        End Property
        Public ReadOnly Property ActualWidth As Double
            Get
                Return TextHeight * 0.8 * Text.Split(ChrW(10)).Max(Function(s) s.TrimEnd(ChrW(13)).Length)
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Location, Location + Direction * ActualWidth}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim DirVec = Direction.TransformBy(transform)
            Location = Location.TransformBy(transform)
            Rotation = Math.Atan2(DirVec.Y, DirVec.X)
            TextHeight *= DirVec.Length
        End Sub
        Public Overrides Function ToString() As String
            Return """" & Contents & """ at " & StubFmt(Location) & " h " & TextHeight.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Partial Public Class AttributeCollection
        Implements IEnumerable
        Friend ReadOnly Ids As New List(Of ObjectId)
        Private ReadOnly m_Own As BlockReference
        Friend Sub New(owner As BlockReference)
            m_Own = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Ids(index)
            End Get
        End Property
        Public Function AppendAttribute(attRef As AttributeReference) As ObjectId
            Dim Oid As ObjectId
            If m_Own.Database IsNot Nothing Then
                Oid = m_Own.Database.AddObject(attRef, m_Own.ObjectId)
            Else
                m_Own.PendingAtts.Add(attRef)
                Return ObjectId.Null
            End If
            Ids.Add(Oid)
            Return Oid
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As Scale3d = New Scale3d(1)
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property BlockTableRecord As ObjectId
        Friend ReadOnly PendingAtts As New List(Of AttributeReference)
        Private m_Atts As AttributeCollection
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                If m_Atts Is Nothing Then m_Atts = New AttributeCollection(Me)
                Return m_Atts
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                If BlockTableRecord.IsNull Then Return ""
                Return DirectCast(BlockTableRecord.m_Obj, BlockTableRecord).Name
            End Get
        End Property
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                ' This returns the reference's own block record. In BricsCAD, for a dynamic block
                ' shown through an anonymous block, this gives the dynamic definition instead.
                Return BlockTableRecord
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return Not BlockTableRecord.IsNull AndAlso DirectCast(BlockTableRecord.m_Obj, BlockTableRecord).IsDynamicBlock
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                ' The definition's base point goes to the insertion point.
                Dim BlkOrg As Point3d = If(BlockTableRecord.IsNull, Point3d.Origin, DirectCast(BlockTableRecord.m_Obj, BlockTableRecord).Origin)
                ' Only the X scale factor enters the matrix, so a reference with unequal X, Y and
                ' Z scales is placed as if scaled uniformly by X. BricsCAD applies all three
                ' factors.
                Return Matrix3d.Displacement(Position.GetAsVector()) * Matrix3d.Rotation(Rotation, Normal, Point3d.Origin) * Matrix3d.Scaling(ScaleFactors.X, Point3d.Origin) * Matrix3d.Displacement(Point3d.Origin - BlkOrg)
            End Get
        End Property
        Friend Sub StubAttach()
            For Each AtrRef In PendingAtts
                AttributeCollection.AppendAttribute(AtrRef)
            Next
            PendingAtts.Clear()
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim DirVec = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Position = Position.TransformBy(transform)
            Rotation = Math.Atan2(DirVec.Y, DirVec.X)
            ' All three factors are multiplied by the same length, and a mirroring matrix only
            ' changes the rotation. BricsCAD keeps non-uniform scaling and mirroring in the scale
            ' factors.
            ScaleFactors = New Scale3d(ScaleFactors.X * DirVec.Length, ScaleFactors.Y * DirVec.Length, ScaleFactors.Z * DirVec.Length)
            For Each AtrOid In AttributeCollection.Ids
                ' Moved with the insert, so changed with it.
                AtrOid.m_Obj.UpgradeOpen()
                DirectCast(AtrOid.m_Obj, Entity).TransformBy(transform)
            Next
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            If BlockTableRecord.IsNull Then Return
            Dim BlkRec As BlockTableRecord = BlockTableRecord.m_Obj
            Dim BlkMat = BlockTransform
            For Each EntOid In BlkRec.EntIds
                Dim Ent = TryCast(EntOid.m_Obj, Entity)
                If Ent Is Nothing OrElse TypeOf Ent Is AttributeDefinition Then Continue For
                entitySet.Add(Ent.GetTransformedCopy(BlkMat))
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            m_Atts = Nothing
        End Sub
        Public Overrides Function ToString() As String
            Return "block " & Name & " at " & StubFmt(Position) & " rot " & Rotation.ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        End Function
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
        ''' <summary>Adds the block's entities, placed as the reference shows them, to the space holding the reference.</summary>
        Public Sub ExplodeToOwnerSpace()
            Dim EntSet As New DBObjectCollection()
            Explode(EntSet)
            Dim OwnRec As BlockTableRecord = OwnerId.m_Obj
            Dim ActTrn = Database.TransactionManager.TopTransaction
            For Each Ent As Entity In EntSet
                OwnRec.AppendEntity(Ent)
                If ActTrn IsNot Nothing Then ActTrn.AddNewlyCreatedDBObject(Ent, True)
            Next
        End Sub
    End Class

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

    Partial Public Class Face
        Inherits Entity
        Private ReadOnly m_Vtx(3) As Point3d
        Private ReadOnly m_Vis(3) As Boolean
        Public Sub New()
            For i = 0 To 3
                m_Vis(i) = True
            Next
        End Sub
        Public Sub New(pointA As Point3d, pointB As Point3d, pointC As Point3d, pointD As Point3d, edge1Visibility As Boolean, edge2Visibility As Boolean, edge3Visibility As Boolean, edge4Visibility As Boolean)
            m_Vtx(0) = pointA : m_Vtx(1) = pointB : m_Vtx(2) = pointC : m_Vtx(3) = pointD
            m_Vis(0) = edge1Visibility : m_Vis(1) = edge2Visibility : m_Vis(2) = edge3Visibility : m_Vis(3) = edge4Visibility
        End Sub
        Public Function GetVertexAt(vertexIndex As Short) As Point3d
            Return m_Vtx(vertexIndex)
        End Function
        Public Sub SetVertexAt(vertexIndex As Short, point As Point3d)
            m_Vtx(vertexIndex) = point
        End Sub
        Public Function IsEdgeVisibleAt(index As Short) As Boolean
            Return m_Vis(index)
        End Function
        Public Sub MakeEdgeVisibleAt(index As Short)
            m_Vis(index) = True
        End Sub
        Public Sub MakeEdgeInvisibleAt(index As Short)
            m_Vis(index) = False
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Vtx.ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i = 0 To 3
                m_Vtx(i) = m_Vtx(i).TransformBy(transform)
            Next
        End Sub
        Protected Overrides Sub CloneParts()
            Dim Fld = GetType(Face).GetField("m_Vtx", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Fld.SetValue(Me, DirectCast(m_Vtx.Clone(), Point3d()))
            Dim FldVis = GetType(Face).GetField("m_Vis", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            FldVis.SetValue(Me, DirectCast(m_Vis.Clone(), Boolean()))
        End Sub
    End Class

    ''' <summary>A dimension measured between two extension line points, its line through a third.</summary>
    Partial Public Class AlignedDimension
        Inherits Entity
        Public Property XLine1Point As Point3d
        Public Property XLine2Point As Point3d
        Public Property DimLinePoint As Point3d
        Public Property DimensionText As String = ""
        Public Property DimensionStyle As ObjectId
        Public Property TextPosition As Point3d
        Public Sub New()
        End Sub
        Public Sub New(xLine1Point As Point3d, xLine2Point As Point3d, dimLinePoint As Point3d, dimensionText As String, dimensionStyle As ObjectId)
            Me.XLine1Point = xLine1Point
            Me.XLine2Point = xLine2Point
            Me.DimLinePoint = dimLinePoint
            Me.DimensionText = dimensionText
            Me.DimensionStyle = dimensionStyle
        End Sub
        Public ReadOnly Property Measurement As Double
            Get
                Return XLine1Point.DistanceTo(XLine2Point)
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {XLine1Point, XLine2Point, DimLinePoint}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            XLine1Point = XLine1Point.TransformBy(transform)
            XLine2Point = XLine2Point.TransformBy(transform)
            ' TextPosition is not moved with the other points in this stub. BricsCAD transforms it
            ' too.
            DimLinePoint = DimLinePoint.TransformBy(transform)
        End Sub
        Public Overrides Function ToString() As String
            Return StubFmt(XLine1Point) & "-" & StubFmt(XLine2Point) & " """ & DimensionText & """"
        End Function
        Public Property Elevation As Double
    End Class

    ''' <summary>A half-infinite line from its base point through its second point.</summary>
    Partial Public Class Ray
        Inherits Entity
        Public Property BasePoint As Point3d
        Public Property UnitDir As Vector3d = Vector3d.XAxis
        Public Property SecondPoint As Point3d
            Get
                Return BasePoint + UnitDir
            End Get
            Set(value As Point3d)
                UnitDir = (value - BasePoint).GetNormal()
            End Set
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return {BasePoint}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim SecPnt = SecondPoint.TransformBy(transform)
            BasePoint = BasePoint.TransformBy(transform)
            SecondPoint = SecPnt
        End Sub
    End Class

End Namespace
