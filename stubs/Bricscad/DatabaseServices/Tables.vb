' Stand-in for the BricsCAD host's Teigha.DatabaseServices symbol tables, dictionaries, xrecords,
' groups, the draw order of a block and materials. Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    Partial Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
        Public ReadOnly Property IsDependent As Boolean
            Get
                Return Name.Contains("|")
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Records by name, names compared without case.</summary>
    Partial Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Recs As New List(Of SymbolTableRecord)
        Public Function Has(key As String) As Boolean
            Return Find(key) IsNot Nothing
        End Function
        Public Function Has(id As ObjectId) As Boolean
            Return Recs.Any(Function(r) r.ObjectId = id AndAlso Not r.IsErased)
        End Function
        Private Function Find(key As String) As SymbolTableRecord
            Return Recs.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim Rec = Find(key)
                If Rec Is Nothing Then Throw New Teigha.Runtime.Exception(ErrorStatus.KeyNotFound)
                Return Rec.ObjectId
            End Get
        End Property
        Public Function Add(value As SymbolTableRecord) As ObjectId
            ' An anonymous block ("*U") is numbered: *U1, *U2 ...
            If TypeOf Me Is BlockTable AndAlso String.Equals(value.Name, "*U", StringComparison.OrdinalIgnoreCase) Then
                Dim AnoNum As Integer = 1
                While Has("*U" & AnoNum) : AnoNum += 1 : End While
                value.Name = "*U" & AnoNum
            End If
            If Has(value.Name) Then Throw New Teigha.Runtime.Exception(ErrorStatus.DuplicateRecordName)
            Recs.Add(value)
            If Database IsNot Nothing Then Return Database.AddObject(value, ObjectId)
            Return ObjectId.Null
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Recs.Where(Function(r) Not r.IsErased).Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Friend Shared Function FindId(db As Database, tblId As ObjectId?, name As String) As ObjectId
            If db Is Nothing OrElse Not tblId.HasValue Then Return ObjectId.Null
            Dim Tbl As SymbolTable = tblId.Value.m_Obj
            Dim Rec = Tbl.Find(name)
            If Rec Is Nothing Then Return ObjectId.Null
            Return Rec.ObjectId
        End Function
    End Class

    Partial Public Class BlockTable
        Inherits SymbolTable
    End Class
    Partial Public Class LayerTable
        Inherits SymbolTable
    End Class
    Partial Public Class TextStyleTable
        Inherits SymbolTable
    End Class
    Partial Public Class LinetypeTable
        Inherits SymbolTable
    End Class
    Partial Public Class RegAppTable
        Inherits SymbolTable
    End Class
    Partial Public Class DimStyleTable
        Inherits SymbolTable
    End Class
    Partial Public Class ViewTable
        Inherits SymbolTable
    End Class
    Partial Public Class UcsTable
        Inherits SymbolTable
    End Class
    Partial Public Class ViewportTable
        Inherits SymbolTable
    End Class

    Partial Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend ReadOnly EntIds As New List(Of ObjectId)
        Public Property Origin As Point3d
        Public Property Comments As String = ""
        Public Property Explodable As Boolean = True
        Public Property Units As UnitsValue = UnitsValue.Undefined
        Public Property BlockScaling As BlockScaling = BlockScaling.Any
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        ''' <summary>
        ''' Always False in this stub; the host's block record reports True for a block that comes
        ''' from an attached external reference.
        ''' </summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Always False in this stub; the host reports True when the block comes from an external
        ''' reference attached as an overlay.
        ''' </summary>
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>Stand-in: the properties a dynamic block definition gives its references (none for a plain block).</summary>
        Public ReadOnly Property StubDynamicProperties As New List(Of DynamicBlockReferenceProperty)
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return StubDynamicProperties.Count > 0
            End Get
        End Property
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return EntIds.Any(Function(i) TypeOf i.m_Obj Is AttributeDefinition AndAlso Not i.IsErased)
            End Get
        End Property
        Public Function AppendEntity(entity As Entity) As ObjectId
            If Database Is Nothing Then Throw New Teigha.Runtime.Exception(ErrorStatus.NoDatabase)
            Dim Oid = Database.AddObject(entity, ObjectId)
            EntIds.Add(Oid)
            If TypeOf entity Is BlockReference Then DirectCast(entity, BlockReference).StubAttach()
            If TypeOf entity Is Polyline3d Then DirectCast(entity, Polyline3d).StubAttach()
            Return Oid
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return EntIds.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim IdCol As New ObjectIdCollection()
            If Database Is Nothing Then Return IdCol
            For Each Obj In Database.StubObjects()
                Dim BlkRef = TryCast(Obj, BlockReference)
                If BlkRef IsNot Nothing AndAlso Not BlkRef.IsErased AndAlso BlkRef.BlockTableRecord = ObjectId Then IdCol.Add(BlkRef.ObjectId)
            Next
            Return IdCol
        End Function
        ''' <summary>
        ''' Always empty in this stub, whereas the host returns the anonymous blocks it has made for
        ''' the references of a dynamic block.
        ''' </summary>
        Public Function GetAnonymousBlockIds() As ObjectIdCollection
            Return New ObjectIdCollection()
        End Function
        Private m_DrwOrd As DrawOrderTable
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If m_DrwOrd Is Nothing Then m_DrwOrd = New DrawOrderTable() With {.Owner = Me}
                If Database IsNot Nothing AndAlso m_DrwOrd.Database Is Nothing Then Database.AddObject(m_DrwOrd, ObjectId)
                Return m_DrwOrd.ObjectId
            End Get
        End Property
        ''' <summary>The block's thumbnail; the stand-in keeps none until one is set.</summary>
        Public Property PreviewIcon As System.Drawing.Bitmap
    End Class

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
        ''' <summary>
        ''' The mask argument is ignored here and the list order is always returned; the host weighs
        ''' the mask against the SORTENTS setting to choose between the sorted order and the plain
        ''' order.
        ''' </summary>
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Return New ObjectIdCollection(Owner.EntIds.Where(Function(i) Not i.IsErased).ToArray())
        End Function
    End Class

    Public Enum BlockScaling
        Any = 0
        Uniform = 1
    End Enum

    Partial Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
        Private m_LtpOid As ObjectId
        ''' <summary>A layer whose linetype was never set draws Continuous.</summary>
        Public Property LinetypeObjectId As ObjectId
            Get
                If m_LtpOid.IsNull AndAlso Database IsNot Nothing Then Return SymbolTable.FindId(Database, Database.LinetypeTableId, "Continuous")
                Return m_LtpOid
            End Get
            Set(value As ObjectId)
                m_LtpOid = value
            End Set
        End Property
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Public Property IsOff As Boolean
        Public Property IsFrozen As Boolean
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property IsHidden As Boolean
        Public Property Description As String = ""
        Public Property Transparency As Transparency
        Public ReadOnly Property IsUsed As Boolean
            Get
                Return Database IsNot Nothing AndAlso Database.StubObjects().OfType(Of Entity)().Any(Function(e) Not e.IsErased AndAlso String.Equals(e.Layer, Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        ''' <summary>
        ''' Does nothing in this stub, because IsUsed above is worked out afresh on each read; on
        ''' the host, IsUsed only holds after this method has been called.
        ''' </summary>
        Public Sub GenerateUsageData()
        End Sub
    End Class

    Partial Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Public Property FileName As String = ""
        Public Property BigFontFileName As String = ""
        Public Property TextSize As Double
        Public Property XScale As Double = 1.0
        Public Property ObliquingAngle As Double
        Public Property Font As Teigha.GraphicsInterface.FontDescriptor
    End Class

    Partial Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Public Property AsciiDescription As String = ""
        Public Property PatternLength As Double
        Public Property NumDashes As Integer
        Public Property IsScaledToFit As Boolean
        Public Property Comments As String = ""
        ' The linetype's dashes: length (negative = gap) and an optional text or shape in a style.
        Private m_DshLen As New Dictionary(Of Integer, Double)
        Private m_DshTxt As New Dictionary(Of Integer, String)
        Private m_DshSty As New Dictionary(Of Integer, ObjectId)
        Private m_DshSca As New Dictionary(Of Integer, Double)
        Private m_DshOff As New Dictionary(Of Integer, Vector2d)
        Public Sub SetDashLengthAt(index As Integer, value As Double)
            m_DshLen(index) = value
        End Sub
        Public Function DashLengthAt(index As Integer) As Double
            Return If(m_DshLen.ContainsKey(index), m_DshLen(index), 0.0)
        End Function
        Public Sub SetTextAt(index As Integer, value As String)
            m_DshTxt(index) = value
        End Sub
        Public Function TextAt(index As Integer) As String
            Return If(m_DshTxt.ContainsKey(index), m_DshTxt(index), "")
        End Function
        Public Sub SetShapeStyleAt(index As Integer, value As ObjectId)
            m_DshSty(index) = value
        End Sub
        Public Sub SetShapeScaleAt(index As Integer, value As Double)
            m_DshSca(index) = value
        End Sub
        Public Sub SetShapeOffsetAt(index As Integer, value As Vector2d)
            m_DshOff(index) = value
        End Sub
    End Class

    Partial Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class
    Partial Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        ' The dimension variables the map labels set on a style.
        Public Property Dimasz As Double = 0.18
        Public Property Dimcen As Double = 0.09
        Public Property Dimdec As Integer = 4
        Public Property Dimsd1 As Boolean
        Public Property Dimsd2 As Boolean
        Public Property Dimse1 As Boolean
        Public Property Dimse2 As Boolean
        Public Property Dimtad As Integer
        Public Property Dimtmove As Integer
        Public Property Dimscale As Double = 1.0
        Public Property Dimtih As Boolean = True
        Public Property Dimtoh As Boolean = True
    End Class

    ''' <summary>Entries by name, names compared without case, in the order they were set.</summary>
    Partial Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly m_Ent As New List(Of KeyValuePair(Of String, ObjectId))
        Public Function Contains(entryName As String) As Boolean
            Return m_Ent.Any(Function(e) String.Equals(e.Key, entryName, StringComparison.OrdinalIgnoreCase) AndAlso Not e.Value.IsErased)
        End Function
        Public Function Contains(id As ObjectId) As Boolean
            Return m_Ent.Any(Function(e) e.Value = id)
        End Function
        Public Function GetAt(entryName As String) As ObjectId
            For Each Ent In m_Ent
                If String.Equals(Ent.Key, entryName, StringComparison.OrdinalIgnoreCase) AndAlso Not Ent.Value.IsErased Then Return Ent.Value
            Next
            Throw New Teigha.Runtime.Exception(ErrorStatus.KeyNotFound)
        End Function
        Default Public ReadOnly Property Item(entryName As String) As ObjectId
            Get
                Return GetAt(entryName)
            End Get
        End Property
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            m_Ent.RemoveAll(Function(e) String.Equals(e.Key, searchKey, StringComparison.OrdinalIgnoreCase))
            Dim Oid As ObjectId
            If Database IsNot Nothing Then
                Oid = Database.AddObject(newValue, ObjectId)
            Else
                Oid = newValue.ObjectId
            End If
            m_Ent.Add(New KeyValuePair(Of String, ObjectId)(searchKey, Oid))
            Return Oid
        End Function
        Public Sub Remove(entryName As String)
            m_Ent.RemoveAll(Function(e) String.Equals(e.Key, entryName, StringComparison.OrdinalIgnoreCase))
        End Sub
        Public Sub Remove(id As ObjectId)
            m_Ent.RemoveAll(Function(e) e.Value = id)
        End Sub
        Public Function NameAt(id As ObjectId) As String
            Return m_Ent.FirstOrDefault(Function(e) e.Value = id).Key
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return m_Ent.Where(Function(e) Not e.Value.IsErased).Count()
            End Get
        End Property
        ''' <summary>The entries as name (Key) and id (Value) pairs.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Ent.Where(Function(e) Not e.Value.IsErased).Select(Function(e) New DictionaryEntry(e.Key, e.Value)).ToList().GetEnumerator()
        End Function
        ''' <summary>Renames an entry, keeping its object.</summary>
        Public Sub SetName(oldName As String, newName As String)
            If Contains(newName) Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.DuplicateKey)
            Dim Oid As ObjectId = GetAt(oldName)
            Remove(oldName)
            m_Ent.Add(New KeyValuePair(Of String, ObjectId)(newName, Oid))
        End Sub
    End Class

    Partial Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(e As DBDictionaryEntry) As KeyValuePair(Of String, ObjectId)
            Return New KeyValuePair(Of String, ObjectId)(e.Key, e.Value)
        End Operator
    End Structure

    Partial Public Class Xrecord
        Inherits DBObject
        Public Property Data As ResultBuffer
        Public Property XlateReferences As Boolean
    End Class

    ''' <summary>A named set of entity ids, kept in the group dictionary.</summary>
    Partial Public Class Group
        Inherits DBObject
        Private ReadOnly m_Ids As New List(Of ObjectId)
        Public Property Description As String = ""
        Public Property Selectable As Boolean = True
        Public Sub New()
        End Sub
        Public Sub New(grpDesc As String, selectable As Boolean)
            Description = grpDesc
            Me.Selectable = selectable
        End Sub
        Public Property Name As String
            Get
                If OwnerId.IsNull Then Return ""
                Return DirectCast(OwnerId.m_Obj, DBDictionary).NameAt(ObjectId)
            End Get
            Set(value As String)
                ' Renaming a group renames its entry in the group dictionary.
                DirectCast(OwnerId.m_Obj, DBDictionary).SetName(Name, value)
            End Set
        End Property
        Public ReadOnly Property NumEntities As Integer
            Get
                Return m_Ids.Count
            End Get
        End Property
        Public Sub Append(id As ObjectId)
            m_Ids.Add(id)
        End Sub
        Public Sub Append(ids As ObjectIdCollection)
            m_Ids.AddRange(ids)
        End Sub
        Public Sub Remove(id As ObjectId)
            m_Ids.Remove(id)
        End Sub
        Public Sub Clear()
            m_Ids.Clear()
        End Sub
        Public Function Has(entity As Entity) As Boolean
            Return m_Ids.Contains(entity.ObjectId)
        End Function
        Public Function GetAllEntityIds() As ObjectId()
            Return m_Ids.Where(Function(i) Not i.IsErased).ToArray()
        End Function
        Public Overrides Function ToString() As String
            Return Name & " [" & String.Join(" ", m_Ids.Select(Function(i) i.Handle.ToString())) & "]"
        End Function
        ''' <summary>Takes each of the ids out of the group (Parcels.ObjectRemove).</summary>
        Public Sub Remove(ids As ObjectIdCollection)
            For Each Oid As ObjectId In ids
                Remove(Oid)
            Next
        End Sub
    End Class

    ''' <summary>A render material, kept in the drawing's material dictionary.</summary>
    Public Class Material
        Inherits DBObject
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Diffuse As Teigha.GraphicsInterface.MaterialDiffuseComponent
        Public Property Reflectivity As Double
        Public Property Reflection As Teigha.GraphicsInterface.MaterialMap
        Public Property SelfIllumination As Double
    End Class

    Public Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Dim BlkTbl As BlockTable = db.BlockTableId.m_Obj
            Return BlkTbl(BlockTableRecord.ModelSpace)
        End Function
        ''' <summary>The id of the "Continuous" linetype record of the database.</summary>
        Public Shared Function GetLinetypeContinuousId(database As Database) As ObjectId
            Dim LtpTbl As LinetypeTable = database.LinetypeTableId.m_Obj
            Return LtpTbl("Continuous")
        End Function
    End Class

End Namespace
