' Stand-in for the BricsCAD host's Teigha.DatabaseServices: objects with their fields, entities,
' xdata buffers and extents. Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.Colors

Namespace Teigha.DatabaseServices

    Partial Public Structure TypedValue
        Private ReadOnly m_Cod As Short
        Private ReadOnly m_Val As Object
        Public Sub New(typeCode As Integer)
            m_Cod = CShort(typeCode)
        End Sub
        Public Sub New(typeCode As Integer, value As Object)
            m_Cod = CShort(typeCode)
            m_Val = value
        End Sub
        Public ReadOnly Property TypeCode As Short
            Get
                Return m_Cod
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return m_Val
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & m_Cod.ToString() & "," & If(m_Val Is Nothing, "", m_Val.ToString()) & ")"
        End Function
    End Structure

    Partial Public Class ResultBuffer
        Implements IEnumerable, IDisposable
        Private ReadOnly m_Lst As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ParamArray values As TypedValue())
            m_Lst.AddRange(values)
        End Sub
        Public Sub Add(value As TypedValue)
            m_Lst.Add(value)
        End Sub
        Public Function AsArray() As TypedValue()
            Return m_Lst.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Lst.GetEnumerator()
        End Function
        ''' <summary>
        ''' Dispose does nothing in this stub, while the real ResultBuffer releases the native
        ''' buffer it wraps.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & String.Join(" ", m_Lst.Select(Function(t) t.ToString())) & ")"
        End Function
    End Class

    Public Enum DxfCode
        Invalid = -9999
        Start = 0
        Text = 1
        BlockName = 2
        AttributeTag = 2
        ShapeName = 2
        SymbolTableName = 2
        AttributePrompt = 3
        LinetypeName = 6
        TextStyleName = 7
        LayerName = 8
        XCoordinate = 10
        Real = 40
        TxtSize = 40
        ViewportVisibility = 67
        Int16 = 70
        Color = 62
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataBinaryChunk = 1004
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataWorldXCoordinate = 1011
        ExtendedDataWorldXDisp = 1012
        ExtendedDataWorldXDir = 1013
        ExtendedDataReal = 1040
        ExtendedDataDist = 1041
        ExtendedDataScale = 1042
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
        [Operator] = -4
        Handle = 5
        SoftPointerId = 330
        HardPointerId = 340
    End Enum

    Partial Public Class DBObject
        Inherits Teigha.GraphicsInterface.Drawable
        Friend HandleValue As Long
        Friend Slot As IdSlot
        Private m_Db As Database
        Private m_Erased As Boolean
        Private ReadOnly m_XData As New List(Of List(Of TypedValue))
        Private m_ExtDic As ObjectId

        Public Property Database As Database
            Get
                Return m_Db
            End Get
            Friend Set(value As Database)
                m_Db = value
            End Set
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                If m_Db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property
        Public Overrides ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property
        Public Property OwnerId As ObjectId
        Public ReadOnly Property IsErased As Boolean
            Get
                Return m_Erased
            End Get
        End Property
        Public ReadOnly Property IsNewObject As Boolean
            Get
                Return m_Db Is Nothing
            End Get
        End Property
        ''' <summary>
        ''' This is always True in this stub, whatever mode the object was opened in; the real
        ''' property is False for an object opened only for read.
        ''' </summary>
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsReadEnabled As Boolean
            Get
                Return True
            End Get
        End Property
        Public Sub UpgradeOpen()
            If m_Db IsNot Nothing Then m_Db.NoteOpened(Me, OpenMode.ForWrite)
        End Sub
        ''' <summary>
        ''' This does nothing in this stub, while the real call turns an object opened for write
        ''' back into one opened for read.
        ''' </summary>
        Public Sub DowngradeOpen()
        End Sub
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        Public Sub [Erase](erasing As Boolean)
            If m_Erased = erasing Then Return
            m_Erased = erasing
            If m_Db IsNot Nothing Then m_Db.NoteErased(Me, erasing)
        End Sub

        ''' <summary>The xdata of every application, each run starting with its 1001 name.</summary>
        Public Property XData As ResultBuffer
            Get
                If m_XData.Count = 0 Then Return Nothing
                Dim ResBuf As New ResultBuffer()
                For Each AppLst In m_XData
                    For Each TypVal In AppLst
                        ResBuf.Add(TypVal)
                    Next
                Next
                Return ResBuf
            End Get
            Set(value As ResultBuffer)
                ' Setting xdata replaces the runs of the applications it names; a run holding only
                ' the application name removes that application's xdata.
                If value Is Nothing Then Return
                ' Unlike the real setter, this stub does not check that each application name is
                ' registered in the RegAppTable, and it does not require the object to be open for
                ' write. The real setter throws for an unregistered name.
                Dim CurLst As List(Of TypedValue) = Nothing
                Dim NewRuns As New List(Of List(Of TypedValue))
                For Each TypVal As TypedValue In value
                    If TypVal.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        CurLst = New List(Of TypedValue) From {TypVal}
                        NewRuns.Add(CurLst)
                    ElseIf CurLst IsNot Nothing Then
                        CurLst.Add(TypVal)
                    End If
                Next
                For Each Run In NewRuns
                    Dim AppNam As String = CStr(Run(0).Value)
                    m_XData.RemoveAll(Function(r) String.Equals(CStr(r(0).Value), AppNam, StringComparison.OrdinalIgnoreCase))
                    If Run.Count > 1 Then m_XData.Add(Run)
                Next
            End Set
        End Property
        Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
            For Each Run In m_XData
                If String.Equals(CStr(Run(0).Value), applicationName, StringComparison.OrdinalIgnoreCase) Then Return New ResultBuffer(Run.ToArray())
            Next
            Return Nothing
        End Function

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return m_ExtDic
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            If Not m_ExtDic.IsNull Then Return
            Dim ExtDic As New DBDictionary()
            If m_Db IsNot Nothing Then
                m_ExtDic = m_Db.AddObject(ExtDic, ObjectId)
            End If
        End Sub
        ''' <summary>
        ''' This stub only clears the id, and the dictionary object stays in the database. The real
        ''' call erases an empty extension dictionary and refuses to release one that still holds
        ''' entries.
        ''' </summary>
        Public Sub ReleaseExtensionDictionary()
            m_ExtDic = ObjectId.Null
        End Sub

        Public Overridable Function Clone() As Object
            Dim Cpy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            Cpy.m_Db = Nothing
            Cpy.HandleValue = 0
            Cpy.Slot = Nothing
            Cpy.m_Erased = False
            Cpy.m_ExtDic = ObjectId.Null
            Cpy.ReplaceXData(m_XData)
            Cpy.CloneParts()
            Return Cpy
        End Function
        Private Sub ReplaceXData(src As List(Of List(Of TypedValue)))
            Dim Lst = src.Select(Function(r) New List(Of TypedValue)(r)).ToList()
            Dim Fld = GetType(DBObject).GetField("m_XData", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Fld.SetValue(Me, New List(Of List(Of TypedValue))(Lst))
        End Sub
        ''' <summary>Deep-copies the lists an entity keeps, after a memberwise clone.</summary>
        Protected Overridable Sub CloneParts()
        End Sub

        ''' <summary>
        ''' Both flags are ignored in this stub, so xdata and extension dictionaries always stay
        ''' with their objects; the real call swaps them when the matching flag is True.
        ''' </summary>
        Public Sub SwapIdWith(otherId As ObjectId, swapXdata As Boolean, swapExtDict As Boolean)
            Dim Oth As DBObject = otherId.m_Obj
            If Oth Is Nothing OrElse m_Db Is Nothing Then Return
            Dim TmpHnd = HandleValue
            HandleValue = Oth.HandleValue
            Oth.HandleValue = TmpHnd
            Dim TmpSlt = Slot
            Slot = Oth.Slot
            Oth.Slot = TmpSlt
            Slot.Obj = Me
            Oth.Slot.Obj = Oth
            m_Db.SwapIds(Me, Oth)
            Dim TmpOwn = OwnerId
            OwnerId = Oth.OwnerId
            Oth.OwnerId = TmpOwn
        End Sub

        Public Overrides Function ToString() As String
            Return Me.GetType().Name
        End Function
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
        ' Annotative flag (EpaSwmmImport).
        Public Property Annotative As Boolean
    End Class

    Partial Public Structure Extents3d
        Private m_Min As Point3d
        Private m_Max As Point3d
        ' False while nothing was added (a zeroed value is empty, so a first point at the origin counts).
        Private m_Has As Boolean
        Public Sub New(min As Point3d, max As Point3d)
            m_Min = min
            m_Max = max
            m_Has = True
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return m_Min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return m_Max
            End Get
        End Property
        Public Sub AddPoint(pnt As Point3d)
            If Not m_Has Then
                m_Min = pnt
                m_Max = pnt
                m_Has = True
                Return
            End If
            m_Min = New Point3d(Math.Min(m_Min.X, pnt.X), Math.Min(m_Min.Y, pnt.Y), Math.Min(m_Min.Z, pnt.Z))
            m_Max = New Point3d(Math.Max(m_Max.X, pnt.X), Math.Max(m_Max.Y, pnt.Y), Math.Max(m_Max.Z, pnt.Z))
        End Sub
        Public Sub AddExtents(ext As Extents3d)
            AddPoint(ext.MinPoint)
            AddPoint(ext.MaxPoint)
        End Sub
        Public Sub [Set](min As Point3d, max As Point3d)
            m_Min = min
            m_Max = max
            m_Has = True
        End Sub
        Public Sub TransformBy(mat As Matrix3d)
            Dim A = m_Min.TransformBy(mat)
            Dim B = m_Max.TransformBy(mat)
            m_Min = New Point3d(Math.Min(A.X, B.X), Math.Min(A.Y, B.Y), Math.Min(A.Z, B.Z))
            m_Max = New Point3d(Math.Max(A.X, B.X), Math.Max(A.Y, B.Y), Math.Max(A.Z, B.Z))
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & m_Min.ToString() & "," & m_Max.ToString() & ")"
        End Function
        ''' <summary>Both corners equal within the global tolerance.</summary>
        Public Function IsEqualTo(other As Extents3d) As Boolean
            Return MinPoint.IsEqualTo(other.MinPoint) AndAlso MaxPoint.IsEqualTo(other.MaxPoint)
        End Function
    End Structure

    Partial Public Structure Extents2d
        Private m_Min As Point2d
        Private m_Max As Point2d
        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            m_Min = New Point2d(Math.Min(minX, maxX), Math.Min(minY, maxY))
            m_Max = New Point2d(Math.Max(minX, maxX), Math.Max(minY, maxY))
        End Sub
        Public ReadOnly Property MinPoint As Point2d
            Get
                Return m_Min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return m_Max
            End Get
        End Property
        ''' <summary>Grows the extents to take in the point (empty extents start at it).</summary>
        Public Sub AddPoint(point As Point2d)
            If m_Min = m_Max AndAlso m_Min = Point2d.Origin Then
                m_Min = point : m_Max = point
            Else
                m_Min = New Point2d(Math.Min(m_Min.X, point.X), Math.Min(m_Min.Y, point.Y))
                m_Max = New Point2d(Math.Max(m_Max.X, point.X), Math.Max(m_Max.Y, point.Y))
            End If
        End Sub
    End Structure


End Namespace
