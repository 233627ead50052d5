' Stand-in for the BricsCAD host's Teigha.DatabaseServices: the drawing database, ids, handles,
' transactions and the xdata buffers, held in memory. Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Partial Public Structure Handle
        Private ReadOnly m_Val As Long
        Public Sub New(value As Long)
            m_Val = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return m_Val
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return m_Val.ToString("X")
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Handle AndAlso DirectCast(obj, Handle).m_Val = m_Val
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return m_Val.GetHashCode()
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.m_Val = b.m_Val
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.m_Val <> b.m_Val
        End Operator
    End Structure

    ''' <summary>Points at one object of one database; Null points at none.</summary>
    Partial Public Structure ObjectId
        Implements IComparable(Of ObjectId)
        Friend ReadOnly m_Slot As IdSlot
        Friend Sub New(obj As DBObject)
            m_Slot = obj.Slot
        End Sub
        Friend ReadOnly Property m_Obj As DBObject
            Get
                If m_Slot Is Nothing Then Return Nothing
                Return m_Slot.Obj
            End Get
        End Property
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return m_Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return m_Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return m_Obj IsNot Nothing AndAlso m_Obj.IsErased
            End Get
        End Property
        ''' <summary>
        ''' This only reports the object's own erased flag; the real property is also True when an
        ''' owner of the object is erased.
        ''' </summary>
        Public ReadOnly Property IsEffectivelyErased As Boolean
            Get
                Return IsErased
            End Get
        End Property
        Public ReadOnly Property IsResident As Boolean
            Get
                Return m_Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                If m_Obj Is Nothing Then Return New Handle(0)
                Return m_Obj.Handle
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                If m_Obj Is Nothing Then Return Nothing
                Return m_Obj.Database
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                If m_Obj Is Nothing Then Return Nothing
                Return RXClass.GetClass(m_Obj.GetType())
            End Get
        End Property
        ''' <summary>
        ''' The real property gives the address of the native object; this stub returns the handle
        ''' number instead.
        ''' </summary>
        Public ReadOnly Property OldIdPtr As IntPtr
            Get
                Return New IntPtr(Handle.Value)
            End Get
        End Property
        Public Function GetObject(mode As OpenMode) As DBObject
            Return GetObject(mode, False, False)
        End Function
        Public Function GetObject(mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(mode, openErased, False)
        End Function
        ''' <summary>
        ''' This stub opens objects without an active transaction and never checks for locked
        ''' layers, so forceOpenOnLockedLayer has no effect. The real call refuses to open an entity
        ''' on a locked layer for write unless that flag is True.
        ''' </summary>
        Public Function GetObject(mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If m_Obj Is Nothing Then Throw New Teigha.Runtime.Exception(ErrorStatus.NullObjectId)
            If m_Obj.IsErased AndAlso Not openErased Then Throw New Teigha.Runtime.Exception(ErrorStatus.WasErased)
            If m_Obj.Database IsNot Nothing Then m_Obj.Database.NoteOpened(m_Obj, mode)
            Return m_Obj
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).m_Slot Is m_Slot
        End Function
        Public Overrides Function GetHashCode() As Integer
            If m_Slot Is Nothing Then Return 0
            Return m_Slot.GetHashCode()
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.m_Slot Is b.m_Slot
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.m_Slot IsNot b.m_Slot
        End Operator
        Public Function CompareTo(other As ObjectId) As Integer Implements IComparable(Of ObjectId).CompareTo
            Return Handle.Value.CompareTo(other.Handle.Value)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.Value.ToString() & ")"
        End Function
        ' Ids order as their handles, so a later object has the greater id.
        Public Shared Operator >(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) > 0
        End Operator
        Public Shared Operator <(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) < 0
        End Operator
    End Structure

    ''' <summary>What an id points at; swapping ids swaps what their slots hold.</summary>
    Friend Class IdSlot
        Public Obj As DBObject
    End Class

    Partial Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            For Each Oid In ids
                Add(Oid)
            Next
        End Sub
        Public Sub CopyTo(ary As ObjectId(), index As Integer)
            MyBase.CopyTo(ary, index)
        End Sub
    End Class

    Partial Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject
        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub
    End Class
    Partial Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        Public ReadOnly Property Erased As Boolean
        Public Sub New(obj As DBObject, erased As Boolean)
            MyBase.New(obj)
            Me.Erased = erased
        End Sub
    End Class
    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(sender As Object, e As ObjectErasedEventArgs)

    ''' <summary>The drawing: its objects by handle, its symbol tables and named dictionary.</summary>
    Partial Public Class Database
        Implements IDisposable
        Private ReadOnly m_Objs As New Dictionary(Of Long, DBObject)
        Private m_NextHandle As Long = 1
        Private ReadOnly m_TrnMgr As TransactionManager
        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler
        Public Event ObjectOpenedForModify As ObjectEventHandler

        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId
        Public ReadOnly Property RegAppTableId As ObjectId
        Public ReadOnly Property DimStyleTableId As ObjectId
        Public ReadOnly Property ViewTableId As ObjectId
        Public ReadOnly Property UcsTableId As ObjectId
        Public ReadOnly Property ViewportTableId As ObjectId
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
        Public ReadOnly Property GroupDictionaryId As ObjectId
        Public ReadOnly Property LayoutDictionaryId As ObjectId
        Public Property Clayer As ObjectId
        Public Property Textstyle As ObjectId
        Public Property Celtype As ObjectId
        Public Property Textsize As Double = 2.5
        Public Property Pdmode As Integer = 0
        Public Property Pdsize As Double = 0
        Public Property Insunits As UnitsValue = UnitsValue.Meters
        Public Property Ltscale As Double = 1.0
        Public Property Celweight As LineWeight = LineWeight.ByLayer
        Public Property Cecolor As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
        Public Property Filename As String = ""
        Public Property Extmin As Point3d = New Point3d(0, 0, 0)
        Public Property Extmax As Point3d = New Point3d(0, 0, 0)
        Public Property TileMode As Boolean = True
        Public Property Angbase As Double = 0
        Public Property Angdir As Boolean = False
        Public Property Pline As Boolean = False

        Public Sub New()
            Me.New(True, False)
        End Sub
        ''' <summary>
        ''' Both arguments are ignored in this stub, so the default tables, spaces and records are
        ''' always built. The real constructor makes an empty database when buildDefaultDrawing is
        ''' False.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            m_TrnMgr = New TransactionManager(Me)
            BlockTableId = AddRoot(New BlockTable())
            LayerTableId = AddRoot(New LayerTable())
            TextStyleTableId = AddRoot(New TextStyleTable())
            LinetypeTableId = AddRoot(New LinetypeTable())
            RegAppTableId = AddRoot(New RegAppTable())
            DimStyleTableId = AddRoot(New DimStyleTable())
            ViewTableId = AddRoot(New ViewTable())
            UcsTableId = AddRoot(New UcsTable())
            ViewportTableId = AddRoot(New ViewportTable())
            NamedObjectsDictionaryId = AddRoot(New DBDictionary())
            Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
            GroupDictionaryId = NodDic.SetAt("ACAD_GROUP", New DBDictionary())
            LayoutDictionaryId = NodDic.SetAt("ACAD_LAYOUT", New DBDictionary())
            Dim BlkTbl As BlockTable = BlockTableId.m_Obj
            Dim MdlSpc As New BlockTableRecord() With {.Name = BlockTableRecord.ModelSpace}
            BlkTbl.Add(MdlSpc)
            BlkTbl.Add(New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace})
            CurrentSpaceId = MdlSpc.ObjectId
            Dim LayTbl As LayerTable = LayerTableId.m_Obj
            Clayer = LayTbl.Add(New LayerTableRecord() With {.Name = "0"})
            Dim LtpTbl As LinetypeTable = LinetypeTableId.m_Obj
            LtpTbl.Add(New LinetypeTableRecord() With {.Name = "ByBlock"})
            Celtype = LtpTbl.Add(New LinetypeTableRecord() With {.Name = "ByLayer"})
            LtpTbl.Add(New LinetypeTableRecord() With {.Name = "Continuous"})
            Dim StyTbl As TextStyleTable = TextStyleTableId.m_Obj
            Textstyle = StyTbl.Add(New TextStyleTableRecord() With {.Name = "Standard", .FileName = "arial.ttf"})
            Dim AppTbl As RegAppTable = RegAppTableId.m_Obj
            AppTbl.Add(New RegAppTableRecord() With {.Name = "ACAD"})
            Dim DimTbl As DimStyleTable = DimStyleTableId.m_Obj
            DimTbl.Add(New DimStyleTableRecord() With {.Name = "Standard"})
        End Sub

        Private Function AddRoot(obj As DBObject) As ObjectId
            Return AddObject(obj, ObjectId.Null)
        End Function

        Public Property CurrentSpaceId As ObjectId

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return m_TrnMgr
            End Get
        End Property

        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property

        ''' <summary>Gives the object a handle and id in this database and reports it appended.</summary>
        Friend Function AddObject(obj As DBObject, ownerId As ObjectId) As ObjectId
            If obj.Database Is Me Then Return obj.ObjectId
            obj.Database = Me
            obj.HandleValue = m_NextHandle
            m_NextHandle += 1
            obj.OwnerId = ownerId
            obj.Slot = New IdSlot With {.Obj = obj}
            m_Objs(obj.HandleValue) = obj
            m_TrnMgr.NoteAdded(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
            Return obj.ObjectId
        End Function

        Friend Sub SwapIds(a As DBObject, b As DBObject)
            m_Objs(a.HandleValue) = a
            m_Objs(b.HandleValue) = b
        End Sub

        Friend Sub NoteOpened(obj As DBObject, mode As OpenMode)
            If mode = OpenMode.ForWrite Then
                RaiseEvent ObjectOpenedForModify(Me, New ObjectEventArgs(obj))
                m_TrnMgr.NoteModified(obj)
            End If
        End Sub
        Friend Sub NoteModified(obj As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(obj))
        End Sub
        Friend Sub NoteErased(obj As DBObject, erased As Boolean)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(obj, erased))
        End Sub
        Friend Sub RemoveObject(obj As DBObject)
            m_Objs.Remove(obj.HandleValue)
            Dim OwnObj = obj.OwnerId.m_Obj
            If TypeOf OwnObj Is BlockTableRecord Then DirectCast(OwnObj, BlockTableRecord).EntIds.Remove(obj.ObjectId)
            If TypeOf OwnObj Is SymbolTable Then DirectCast(OwnObj, SymbolTable).Recs.Remove(TryCast(obj, SymbolTableRecord))
            If TypeOf OwnObj Is DBDictionary Then DirectCast(OwnObj, DBDictionary).m_Ent.RemoveAll(Function(e) e.Value = obj.ObjectId)
        End Sub

        ''' <summary>
        ''' This stub ignores xRefId, and with createIfNotFound True it returns Null for an unknown
        ''' handle. The real call makes a new id for that handle instead.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, xRefId As Integer) As ObjectId
            Dim Obj As DBObject = Nothing
            If m_Objs.TryGetValue(objHandle.Value, Obj) Then Return Obj.ObjectId
            If createIfNotFound Then Return ObjectId.Null
            Throw New Teigha.Runtime.Exception(ErrorStatus.UnknownHandle)
        End Function
        Public Function TryGetObjectId(objHandle As Handle, ByRef id As ObjectId) As Boolean
            Dim Obj As DBObject = Nothing
            If m_Objs.TryGetValue(objHandle.Value, Obj) Then
                id = Obj.ObjectId
                Return True
            End If
            id = ObjectId.Null
            Return False
        End Function

        ''' <summary>Every object of the drawing, in the order they were added.</summary>
        Public Function StubObjects() As IEnumerable(Of DBObject)
            Return m_Objs.Values.ToList()
        End Function

        Public Sub UpdateExt(bestFit As Boolean)
            Dim ExtAll As Extents3d? = Nothing
            For Each Obj In m_Objs.Values
                Dim Ent = TryCast(Obj, Entity)
                If Ent Is Nothing OrElse Ent.IsErased OrElse Ent.OwnerId <> CurrentSpaceId Then Continue For
                Try
                    Dim EntExt = Ent.GeometricExtents
                    If ExtAll.HasValue Then
                        Dim Tmp = ExtAll.Value
                        Tmp.AddExtents(EntExt)
                        ExtAll = Tmp
                    Else
                        ExtAll = EntExt
                    End If
                Catch ex As System.Exception
                End Try
            Next
            If ExtAll.HasValue Then
                Extmin = ExtAll.Value.MinPoint
                Extmax = ExtAll.Value.MaxPoint
            End If
        End Sub

        ''' <summary>
        ''' This does nothing in this stub; the real Dispose frees the native database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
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
        ''' <summary>Linear units: 2 decimal.</summary>
        Public Property Lunits As Integer = 2
        ''' <summary>Decimal places of linear values.</summary>
        Public Property Luprec As Integer = 4
        ''' <summary>The dictionary of multiline styles (made on first use in the named objects dictionary).</summary>
        Public ReadOnly Property MLStyleDictionaryId As ObjectId
            Get
                Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
                If NodDic.Contains("ACAD_MLINESTYLE") Then Return NodDic.GetAt("ACAD_MLINESTYLE")
                Return NodDic.SetAt("ACAD_MLINESTYLE", New DBDictionary())
            End Get
        End Property
        ''' <summary>The id of layer "0".</summary>
        Public ReadOnly Property LayerZero As ObjectId
            Get
                Return SymbolTable.FindId(Me, LayerTableId, "0")
            End Get
        End Property
        Private m_DimSty As ObjectId
        ''' <summary>The current dimension style (Standard until set).</summary>
        Public Property Dimstyle As ObjectId
            Get
                If m_DimSty.IsNull Then m_DimSty = SymbolTable.FindId(Me, DimStyleTableId, "Standard")
                Return m_DimSty
            End Get
            Set(value As ObjectId)
                m_DimSty = value
            End Set
        End Property
        Public Property Dimscale As Double = 1.0
        ''' <summary>Leaves in the collection only the ids nothing refers to (a block definition is
        ''' referred to by a block reference that is not erased).</summary>
        Public Sub Purge(ids As ObjectIdCollection)
            ' This stub only counts block definitions used by block references that are not
            ' erased. Layers, linetypes, text styles and other records that entities refer to are
            ' not counted, unlike in the real Purge.
            Dim UsdIds As New HashSet(Of ObjectId)
            For Each Obj In StubObjects()
                Dim BlkRef = TryCast(Obj, BlockReference)
                If BlkRef IsNot Nothing AndAlso Not BlkRef.IsErased Then UsdIds.Add(BlkRef.BlockTableRecord)
            Next
            For Idx = ids.Count - 1 To 0 Step -1
                If UsdIds.Contains(ids(Idx)) Then ids.RemoveAt(Idx)
            Next
        End Sub
        ''' <summary>The ACAD_MATERIAL dictionary of the named objects (made on first use).</summary>
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
                If Not NodDic.Contains("ACAD_MATERIAL") Then NodDic.SetAt("ACAD_MATERIAL", New DBDictionary())
                Return NodDic.GetAt("ACAD_MATERIAL")
            End Get
        End Property
        ''' <summary>
        ''' Defines the linetypes of a .lin file whose names match the pattern ("*" for all):
        ''' "*NAME,description" lines, each followed by its "A,dash,dash,..." line, where a text
        ''' element ["text",style,S=scale,R=angle,X=x,Y=y] belongs to the dash before it. A name
        ''' already defined raises DuplicateRecordName.
        ''' </summary>
        Public Sub LoadLineTypeFile(ltName As String, fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Linetype file not found.", fileName)
            Dim LtpTbl As LinetypeTable = LinetypeTableId.m_Obj
            Dim StyTbl As TextStyleTable = TextStyleTableId.m_Obj
            Dim LinArr() As String = IO.File.ReadAllLines(fileName)
            For LinIdx As Integer = 0 To LinArr.Length - 2
                Dim HdrStr As String = LinArr(LinIdx).Trim
                If Not HdrStr.StartsWith("*") Then Continue For
                Dim SepIdx As Integer = HdrStr.IndexOf(","c)
                Dim LtpNam As String = If(SepIdx < 0, HdrStr.Substring(1), HdrStr.Substring(1, SepIdx - 1)).Trim
                If Not LtpNam.ToUpperInvariant Like ltName.ToUpperInvariant Then Continue For
                If LtpTbl.Has(LtpNam) Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.DuplicateRecordName)
                Dim LtpRec As New LinetypeTableRecord With {.Name = LtpNam, .AsciiDescription = If(SepIdx < 0, "", HdrStr.Substring(SepIdx + 1))}
                Dim DshCnt As Integer = 0
                Dim PatLen As Double = 0.0
                For Each ElmStr As String In LinElements(LinArr(LinIdx + 1).Trim)
                    If ElmStr.StartsWith("[") Then
                        Dim TxtArr() As String = ElmStr.Trim("["c, "]"c).Split(","c)
                        Dim DshIdx As Integer = Math.Max(DshCnt - 1, 0)
                        LtpRec.SetTextAt(DshIdx, TxtArr(0).Trim.Trim(""""c))
                        If TxtArr.Length > 1 AndAlso StyTbl.Has(TxtArr(1).Trim) Then LtpRec.SetShapeStyleAt(DshIdx, StyTbl(TxtArr(1).Trim))
                        Dim OffX As Double = 0.0, OffY As Double = 0.0
                        For Each ArgStr As String In TxtArr.Skip(2)
                            Dim ArgVal As Double = Val(ArgStr.Substring(ArgStr.IndexOf("="c) + 1))
                            ' The R= rotation of a text element matches no case here, so it is
                            ' read and then dropped; the real loader applies it to the element.
                            Select Case ArgStr.Trim.ToUpperInvariant.Substring(0, 1)
                                Case "S" : LtpRec.SetShapeScaleAt(DshIdx, ArgVal)
                                Case "X" : OffX = ArgVal
                                Case "Y" : OffY = ArgVal
                            End Select
                        Next
                        LtpRec.SetShapeOffsetAt(DshIdx, New Vector2d(OffX, OffY))
                    ElseIf ElmStr <> "A" Then
                        Dim DshLen As Double = Val(ElmStr)
                        LtpRec.SetDashLengthAt(DshCnt, DshLen)
                        PatLen += Math.Abs(DshLen)
                        DshCnt += 1
                    End If
                Next
                LtpRec.NumDashes = DshCnt
                LtpRec.PatternLength = PatLen
                LtpTbl.Add(LtpRec)
            Next
        End Sub

        ''' <summary>The comma-separated elements of a pattern line, a bracketed element kept whole.</summary>
        Private Shared Function LinElements(patLine As String) As List(Of String)
            Dim ElmLst As New List(Of String)
            Dim CurStr As String = ""
            Dim InBrk As Boolean = False
            For Each ChrVal As Char In patLine
                If ChrVal = "["c Then InBrk = True
                If ChrVal = "]"c Then InBrk = False
                If ChrVal = ","c AndAlso Not InBrk Then
                    ElmLst.Add(CurStr.Trim) : CurStr = ""
                Else
                    CurStr &= ChrVal
                End If
            Next
            If CurStr.Trim <> "" Then ElmLst.Add(CurStr.Trim)
            Return ElmLst
        End Function
        ' Drawing extents (ImgCmdUtils.WorldCommand "Drawings").
        ''' <summary>A drawing shown in no window has no view to zoom: its extents are brought up to its model space.</summary>
        Public Sub ZoomExtents()
            UpdateExt(True)
        End Sub
        Private ReadOnly m_FngGid As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Private m_SumInf As New DatabaseSummaryInfo
        ''' <summary>The drawing's identity, in braces; made once with the database.</summary>
        Public ReadOnly Property FingerprintGuid As String
            Get
                Return m_FngGid
            End Get
        End Property
        ''' <summary>The saved preview image; the stand-in saves none, so Nothing.</summary>
        Public ReadOnly Property ThumbnailBitmap As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>The drawing properties (title, author, custom properties).</summary>
        Public Property SummaryInfo As DatabaseSummaryInfo
            Get
                Return m_SumInf
            End Get
            Set(value As DatabaseSummaryInfo)
                m_SumInf = value
            End Set
        End Property
    End Class

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
        UsSurveyFeet = 21
    End Enum

    ''' <summary>Hands out the transactions; the innermost open one is the top transaction.</summary>
    Partial Public Class TransactionManager
        Private ReadOnly m_Db As Database
        Private ReadOnly m_Stack As New List(Of Transaction)
        Friend Sub New(db As Database)
            m_Db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim Trn As New Transaction(m_Db, Me)
            m_Stack.Add(Trn)
            Return Trn
        End Function
        ''' <summary>
        ''' This returns an ordinary Transaction pushed on the stack, so it becomes the top
        ''' transaction. The real call gives an OpenCloseTransaction that is kept outside the
        ''' manager's nesting.
        ''' </summary>
        Public Function StartOpenCloseTransaction() As Transaction
            Return StartTransaction()
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                If m_Stack.Count = 0 Then Return Nothing
                Return m_Stack(m_Stack.Count - 1)
            End Get
        End Property
        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return m_Stack.Count
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return id.GetObject(mode, openErased)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            Return id.GetObject(mode, openErased)
        End Function
        ''' <summary>
        ''' This does nothing in this stub, because AddObject already records new objects with the
        ''' top transaction. In the real API, an object not passed here is not tracked by the
        ''' transaction at all.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        ''' <summary>
        ''' Both graphics calls do nothing in this stub, since it draws nothing.
        ''' </summary>
        Public Sub QueueForGraphicsFlush()
        End Sub
        Public Sub FlushGraphics()
        End Sub
        Friend Sub Finish(trn As Transaction)
            m_Stack.Remove(trn)
        End Sub
        Friend Sub NoteAdded(obj As DBObject)
            If m_Stack.Count > 0 Then m_Stack(m_Stack.Count - 1).Added.Add(obj)
        End Sub
        Friend Sub NoteModified(obj As DBObject)
            If m_Stack.Count > 0 Then m_Stack(m_Stack.Count - 1).Modified.Add(obj)
        End Sub
    End Class

    ''' <summary>
    ''' Objects are changed in place. Commit reports the objects opened for write (and not erased) as modified; an
    ''' abort (or a Dispose without Commit) takes back the objects added under it.
    ''' </summary>
    Partial Public Class Transaction
        Implements IDisposable
        Private ReadOnly m_Db As Database
        Private ReadOnly m_Mgr As TransactionManager
        Private m_Done As Boolean
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly Modified As New HashSet(Of DBObject)
        Friend Sub New(db As Database, mgr As TransactionManager)
            m_Db = db
            m_Mgr = mgr
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return m_Mgr
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return id.GetObject(mode, openErased)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            Return id.GetObject(mode, openErased)
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
            If m_Done Then Return
            m_Done = True
            m_Mgr.Finish(Me)
            Dim Outer = m_Mgr.TopTransaction
            If Outer IsNot Nothing Then
                Outer.Added.AddRange(Added)
                For Each Obj In Modified
                    Outer.Modified.Add(Obj)
                Next
            Else
                For Each Obj In Modified
                    If Not Added.Contains(Obj) AndAlso Obj.Database IsNot Nothing AndAlso Not Obj.IsErased Then m_Db.NoteModified(Obj)
                Next
            End If
        End Sub
        ''' <summary>
        ''' This only takes back the objects added under the transaction. Changes made in place to
        ''' existing objects stay, while a real abort undoes them too.
        ''' </summary>
        Public Sub Abort()
            If m_Done Then Return
            m_Done = True
            m_Mgr.Finish(Me)
            For Each Obj In Added
                m_Db.RemoveObject(Obj)
                Obj.Database = Nothing
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_Done Then Abort()
        End Sub
    End Class

    Partial Public Class OpenCloseTransaction
        Inherits Transaction
        Friend Sub New(db As Database, mgr As TransactionManager)
            MyBase.New(db, mgr)
        End Sub
    End Class

    ''' <summary>The database that commands work in (the active drawing's unless one is set).</summary>
    Partial Public Class HostApplicationServices
        Private Shared m_WrkDbs As Database
        Public Shared Property WorkingDatabase As Database
            Get
                If m_WrkDbs IsNot Nothing Then Return m_WrkDbs
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            End Get
            Set(value As Database)
                m_WrkDbs = value
            End Set
        End Property
    End Class

    ''' <summary>A drawing's summary properties.</summary>
    Public Class DatabaseSummaryInfo
        Public Property Title As String = ""
        Public Property Subject As String = ""
        Public Property Author As String = ""
        Public Property Keywords As String = ""
        Public Property Comments As String = ""
        Public Property LastSavedBy As String = ""
        Public Property RevisionNumber As String = ""
        Public Property HyperlinkBase As String = ""
        Public ReadOnly Property CustomProperties As New Dictionary(Of String, String)
    End Class

    ''' <summary>Editable copy of a drawing's summary properties.</summary>
    Public Class DatabaseSummaryInfoBuilder
        Public Property Title As String
        Public Property Subject As String
        Public Property Author As String
        Public Property Keywords As String
        Public Property Comments As String
        Public Property LastSavedBy As String
        Public Property RevisionNumber As String
        Public Property HyperlinkBase As String
        Public ReadOnly Property CustomPropertyTable As System.Collections.IDictionary
        Public Sub New(info As DatabaseSummaryInfo)
            Title = info.Title : Subject = info.Subject : Author = info.Author : Keywords = info.Keywords
            Comments = info.Comments : LastSavedBy = info.LastSavedBy : RevisionNumber = info.RevisionNumber
            HyperlinkBase = info.HyperlinkBase
            CustomPropertyTable = New System.Collections.Hashtable(info.CustomProperties)
        End Sub
    End Class

End Namespace
