' Stand-in for the BricsCAD host's drawing files (Database.SaveAs and ReadDwgFile). No DWG reader or
' writer exists here: a drawing is saved in the stand-in's own form, plain XML that ReadDwgFile reads
' back, holding every object of the database with what it keeps (block definitions with their
' attribute definitions, inserts with their attributes, points, lines, polylines, arcs, circles,
' texts, layers and the other tables, xdata, extension dictionaries, fields, dynamic properties), the
' ids between them kept as references. Written from the plug-in's calls.
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Linq

Namespace Teigha.DatabaseServices

    Public Enum DwgVersion
        Current = 0
    End Enum

    Partial Public Class Database
        ''' <summary>Writes the drawing in the stand-in's own form.</summary>
        Friend Sub StubWriteFile(fileName As String)
            Dim DwgWrt As New StubDwgFile()
            DwgWrt.Write(Me, fileName)
        End Sub
        ''' <summary>Reads a drawing written by StubWriteFile into this database; any other file raises NotApplicable.</summary>
        Friend Sub StubReadFile(fileName As String)
            Dim DwgRdr As New StubDwgFile()
            Try
                DwgRdr.Read(Me, fileName)
            Catch ex As XmlException
                Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.NotApplicable)
            End Try
            Me.Filename = fileName
        End Sub
        ''' <summary>
        ''' Reads a drawing file into this database. The stand-in has no reader for the DWG format: it
        ''' reads the drawings SaveAs writes in its own form (DwgFile.vb); a missing file raises
        ''' FileNotFoundException, any other file NotApplicable.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Drawing file not found.", fileName)
            StubReadFile(fileName)
        End Sub
        ' Drawing save (ImgCmdUtils.WorldCommand "Drawings").
        ''' <summary>No DWG writer exists here: the file gets the stand-in's own drawing form (DwgFile.vb),
        ''' which ReadDwgFile reads back, and the drawing takes the file's name. The saved extents take
        ''' in model space, as the host keeps them while the drawing grows.</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            UpdateExt(True)
            StubWriteFile(fileName)
            Me.Filename = fileName
        End Sub
    End Class

    ''' <summary>
    ''' The file: one Object element per object reached from the database (its type, and its fields
    ''' as F elements, left out where they hold what a new object of that type holds); a value is
    ''' text, a Ref to another Object, a Slot (an id: the Object it points at) or nested fields.
    ''' Lists and dictionaries keep their Items.
    ''' </summary>
    Friend Class StubDwgFile
        Private Const FldFlg As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
        Private Shared ReadOnly s_Flds As New Dictionary(Of Type, Dictionary(Of String, FieldInfo))
        Private Shared ReadOnly s_Defs As New Dictionary(Of Type, Object)
        Private Shared ReadOnly s_Typs As New Dictionary(Of String, Type)
        Private m_Root As Database
        Private ReadOnly m_Ids As New Dictionary(Of Object, Integer)(New RefCmp())
        Private ReadOnly m_Todo As New Queue(Of Object)
        Private ReadOnly m_Objs As New Dictionary(Of Integer, Object)
        Private ReadOnly m_Slts As New Dictionary(Of Integer, IdSlot)

        Private Class RefCmp
            Implements IEqualityComparer(Of Object)
            Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function
            Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class

#Region "Types"

        Private Shared Function IsScalar(t As Type) As Boolean
            If t Is GetType(IntPtr) OrElse t Is GetType(UIntPtr) Then Return False
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime) OrElse t Is GetType(Guid)
        End Function
        ''' <summary>A structure of numbers only (points, vectors, ...), written as one row of them.</summary>
        Private Shared Function IsRow(t As Type) As Boolean
            Return t.IsValueType AndAlso Not IsScalar(t) AndAlso FldMap(t).Count > 0 AndAlso FldMap(t).Values.All(Function(f) f.FieldType.IsPrimitive AndAlso IsScalar(f.FieldType))
        End Function
        Private Shared Function IsSysCol(t As Type) As Boolean
            Return t.IsGenericType AndAlso (t.Namespace = "System.Collections.Generic" OrElse t.Namespace = "System.Collections.ObjectModel")
        End Function
        Private Shared Function IsDic(t As Type) As Boolean
            Return IsSysCol(t) AndAlso GetType(IDictionary).IsAssignableFrom(t)
        End Function
        Private Shared Function ColIfc(t As Type) As Type
            If Not IsSysCol(t) OrElse t.IsValueType Then Return Nothing
            Return t.GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(ICollection(Of )))
        End Function
        ''' <summary>What a drawing keeps: values, ids, the stand-in's and the plug-in's own types, arrays and lists of them.</summary>
        Private Shared Function CanKeep(t As Type) As Boolean
            If IsScalar(t) OrElse t Is GetType(IdSlot) Then Return True
            If GetType([Delegate]).IsAssignableFrom(t) OrElse GetType(Transaction).IsAssignableFrom(t) OrElse t Is GetType(TransactionManager) Then Return False
            If t.IsArray Then Return t.GetArrayRank() = 1 AndAlso CanKeep(t.GetElementType())
            If IsSysCol(t) Then Return t.IsValueType OrElse IsDic(t) OrElse ColIfc(t) IsNot Nothing
            Return t.Assembly Is GetType(Database).Assembly OrElse (t.Namespace IsNot Nothing AndAlso t.Namespace.StartsWith("TorneTix"))
        End Function
        ''' <summary>The fields of a type and its bases, by name (a name its base also uses gets the declaring type's name before it).</summary>
        Private Shared Function FldMap(t As Type) As Dictionary(Of String, FieldInfo)
            Dim Map As Dictionary(Of String, FieldInfo) = Nothing
            If s_Flds.TryGetValue(t, Map) Then Return Map
            Map = New Dictionary(Of String, FieldInfo)
            Dim CurTyp = t
            While CurTyp IsNot Nothing AndAlso CurTyp IsNot GetType(Object) AndAlso CurTyp IsNot GetType(ValueType)
                For Each Fld In CurTyp.GetFields(FldFlg)
                    Dim FldTyp = Fld.FieldType
                    If GetType([Delegate]).IsAssignableFrom(FldTyp) OrElse FldTyp Is GetType(IntPtr) OrElse FldTyp Is GetType(TransactionManager) OrElse GetType(Transaction).IsAssignableFrom(FldTyp) Then Continue For
                    Map(If(Map.ContainsKey(Fld.Name), CurTyp.Name & "." & Fld.Name, Fld.Name)) = Fld
                Next
                CurTyp = CurTyp.BaseType
            End While
            s_Flds(t) = Map
            Return Map
        End Function
        Private Shared Function HasNew(t As Type) As Boolean
            Return Not t.IsAbstract AndAlso t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing) IsNot Nothing
        End Function
        ''' <summary>A new object of the type as its constructor leaves it (Nothing when it has none that runs).</summary>
        Private Shared Function NewOf(t As Type) As Object
            If Not HasNew(t) Then Return Nothing
            Try
                Return Activator.CreateInstance(t, True)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function
        Private Shared Function DefOf(t As Type) As Object
            Dim DefObj As Object = Nothing
            If Not s_Defs.TryGetValue(t, DefObj) Then
                DefObj = NewOf(t)
                s_Defs(t) = DefObj
            End If
            Return DefObj
        End Function
        Private Shared Function TypNam(t As Type) As String
            If t.IsArray Then Return TypNam(t.GetElementType()) & "[]"
            If t.IsGenericType Then Return t.GetGenericTypeDefinition().FullName & "[" & String.Join(",", t.GetGenericArguments().Select(Function(a) "[" & TypNam(a) & "]")) & "]"
            Return t.FullName
        End Function
        Private Shared Function FindType(nam As String) As Type
            Dim FndTyp As Type = Nothing
            If s_Typs.TryGetValue(nam, FndTyp) Then Return FndTyp
            FndTyp = Type.GetType(nam, Nothing, Function(asm, tn, ign) If(asm IsNot Nothing, asm.GetType(tn),
                                            AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType(tn)).FirstOrDefault(Function(x) x IsNot Nothing)), True)
            s_Typs(nam) = FndTyp
            Return FndTyp
        End Function

#End Region

#Region "Write"

        Friend Sub Write(db As Database, fileName As String)
            m_Root = db
            RefOf(db)
            Dim DwgEl As New XElement("Drawing", New XAttribute("Form", "TorneTix stand-in drawing"))
            While m_Todo.Count > 0
                Dim Obj = m_Todo.Dequeue()
                DwgEl.Add(ObjEl(Obj, m_Ids(Obj)))
            End While
            Using XmlWrt = XmlWriter.Create(fileName, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False), .Indent = True, .NewLineHandling = NewLineHandling.Entitize})
                DwgEl.Save(XmlWrt)
            End Using
        End Sub

        Private Function RefOf(obj As Object) As Integer
            Dim ObjNum As Integer
            If Not m_Ids.TryGetValue(obj, ObjNum) Then
                ObjNum = m_Ids.Count + 1
                m_Ids(obj) = ObjNum
                m_Todo.Enqueue(obj)
            End If
            Return ObjNum
        End Function

        ' Objects of another drawing are not kept: ids to them are read back as null.
        Private Function IsForeign(obj As Object) As Boolean
            If TypeOf obj Is Database Then Return obj IsNot m_Root
            Return TypeOf obj Is DBObject AndAlso DirectCast(obj, DBObject).Database IsNot Nothing AndAlso DirectCast(obj, DBObject).Database IsNot m_Root
        End Function

        Private Function ObjEl(obj As Object, num As Integer) As XElement
            Dim t = obj.GetType()
            Dim ObjXel As New XElement("Object", New XAttribute("Id", num), New XAttribute("Type", TypNam(t)))
            If t.IsArray Then
                For Each Itm In DirectCast(obj, Array)
                    ObjXel.Add(ValEl("Item", t.GetElementType(), Itm))
                Next
            ElseIf IsDic(t) Then
                Dim KeyArg = t.GetInterfaces().First(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IDictionary(Of ,))).GetGenericArguments()
                If StringComparer.OrdinalIgnoreCase.Equals(t.GetProperty("Comparer")?.GetValue(obj, Nothing)) Then ObjXel.SetAttributeValue("Comparer", "OrdinalIgnoreCase")
                For Each DicEnt As DictionaryEntry In DirectCast(obj, IDictionary)
                    ObjXel.Add(New XElement("Item", ValEl("Key", KeyArg(0), DicEnt.Key), ValEl("Value", KeyArg(1), DicEnt.Value)))
                Next
            ElseIf ColIfc(t) IsNot Nothing Then
                If StringComparer.OrdinalIgnoreCase.Equals(t.GetProperty("Comparer")?.GetValue(obj, Nothing)) Then ObjXel.SetAttributeValue("Comparer", "OrdinalIgnoreCase")
                For Each Itm In DirectCast(obj, IEnumerable)
                    ObjXel.Add(ValEl("Item", ColIfc(t).GetGenericArguments()(0), Itm))
                Next
            Else
                Dim DefObj As Object = If(obj Is m_Root, Nothing, DefOf(t))
                For Each FldPar In FldMap(t)
                    Dim FldVal = FldPar.Value.GetValue(obj)
                    If FldVal IsNot Nothing AndAlso Not CanKeep(FldVal.GetType()) Then Continue For
                    If DefObj IsNot Nothing AndAlso SameVal(FldVal, FldPar.Value.GetValue(DefObj), 0) Then Continue For
                    ObjXel.Add(ValEl("F", FldPar.Value.FieldType, FldVal, FldPar.Key))
                Next
            End If
            Return ObjXel
        End Function

        Private Function ValEl(elNam As String, declared As Type, val As Object, Optional fldNam As String = Nothing) As XElement
            Dim ValXel As New XElement(elNam)
            If fldNam IsNot Nothing Then ValXel.SetAttributeValue("N", fldNam)
            If TypeOf val Is IdSlot Then val = DirectCast(val, IdSlot).Obj : declared = GetType(IdSlot)
            If val Is Nothing OrElse IsForeign(val) Then
                ValXel.SetAttributeValue("Null", "1")
                Return ValXel
            End If
            Dim t = val.GetType()
            If declared Is GetType(IdSlot) Then
                ValXel.SetAttributeValue("Slot", RefOf(val))
                Return ValXel
            End If
            If Not t.IsValueType AndAlso Not IsScalar(t) Then
                ValXel.SetAttributeValue("Ref", RefOf(val))
                Return ValXel
            End If
            If t IsNot declared Then ValXel.SetAttributeValue("Type", TypNam(t))
            If t Is GetType(ObjectId) Then
                ' An id is written as the object it points at.
                Dim IdObj = DirectCast(val, ObjectId).m_Obj
                If IdObj Is Nothing OrElse IsForeign(IdObj) Then ValXel.SetAttributeValue("Null", "1") Else ValXel.SetAttributeValue("Slot", RefOf(IdObj))
            ElseIf IsScalar(t) Then
                ValXel.Value = ScaTxt(val)
            ElseIf IsRow(t) Then
                ValXel.Value = String.Join(" ", FldMap(t).Values.Select(Function(f) ScaTxt(f.GetValue(val))))
            ElseIf t.IsValueType Then
                For Each FldPar In FldMap(t)
                    Dim FldVal = FldPar.Value.GetValue(val)
                    If FldVal IsNot Nothing AndAlso Not CanKeep(FldVal.GetType()) Then Continue For
                    ValXel.Add(ValEl("F", FldPar.Value.FieldType, FldVal, FldPar.Key))
                Next
            End If
            Return ValXel
        End Function

        Private Shared Function ScaTxt(val As Object) As String
            If TypeOf val Is Double Then Return DirectCast(val, Double).ToString("R", Globalization.CultureInfo.InvariantCulture)
            If TypeOf val Is Single Then Return DirectCast(val, Single).ToString("R", Globalization.CultureInfo.InvariantCulture)
            If TypeOf val Is Char Then Return AscW(DirectCast(val, Char)).ToString()
            If TypeOf val Is DateTime Then Return DirectCast(val, DateTime).ToString("o")
            If val.GetType().IsEnum Then Return val.ToString()
            Return Convert.ToString(val, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Whether a field holds what a new object's holds (values alike, empty lists, the stand-in's small objects field by field).</summary>
        Private Shared Function SameVal(a As Object, b As Object, depth As Integer) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Dim t = a.GetType()
            If t IsNot b.GetType() Then Return False
            If IsScalar(t) OrElse t.IsValueType Then Return a.Equals(b)
            If TypeOf a Is ICollection Then Return DirectCast(a, ICollection).Count = 0 AndAlso DirectCast(b, ICollection).Count = 0
            If TypeOf a Is DBObject OrElse TypeOf a Is Database OrElse TypeOf a Is IdSlot OrElse depth > 2 OrElse Not CanKeep(t) Then Return a Is b
            Return FldMap(t).Values.All(Function(f) SameVal(f.GetValue(a), f.GetValue(b), depth + 1))
        End Function

#End Region

#Region "Read"

        Friend Sub Read(db As Database, fileName As String)
            m_Root = db
            Dim DwgEl = XDocument.Load(fileName, LoadOptions.PreserveWhitespace).Root
            If DwgEl.Name <> "Drawing" Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.NotApplicable)
            Dim ObjEls = DwgEl.Elements("Object").ToList()
            ' Every object first, then their fields, then the lists (whose items may need their fields).
            For Each ObjXel In ObjEls
                Dim ObjNum = CInt(ObjXel.@Id)
                Dim t = FindType(ObjXel.@Type)
                If ObjNum = 1 Then
                    m_Objs(ObjNum) = db
                ElseIf t.IsArray Then
                    m_Objs(ObjNum) = Array.CreateInstance(t.GetElementType(), ObjXel.Elements("Item").Count())
                ElseIf ObjXel.@Comparer = "OrdinalIgnoreCase" Then
                    m_Objs(ObjNum) = Activator.CreateInstance(t, StringComparer.OrdinalIgnoreCase)
                Else
                    m_Objs(ObjNum) = If(NewOf(t), System.Runtime.Serialization.FormatterServices.GetUninitializedObject(t))
                End If
            Next
            For Each ObjXel In ObjEls
                Dim Obj = m_Objs(CInt(ObjXel.@Id))
                Dim t = Obj.GetType()
                If t.IsArray OrElse IsDic(t) OrElse ColIfc(t) IsNot Nothing Then Continue For
                SetFlds(Obj, ObjXel)
            Next
            For Each ObjXel In ObjEls
                Dim Obj = m_Objs(CInt(ObjXel.@Id))
                Dim t = Obj.GetType()
                If t.IsArray Then
                    Dim ItmNum As Integer = 0
                    For Each ItmXel In ObjXel.Elements("Item")
                        DirectCast(Obj, Array).SetValue(ValOf(ItmXel, t.GetElementType()), ItmNum)
                        ItmNum += 1
                    Next
                ElseIf IsDic(t) Then
                    Dim KeyArg = t.GetInterfaces().First(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IDictionary(Of ,))).GetGenericArguments()
                    DirectCast(Obj, IDictionary).Clear()
                    For Each ItmXel In ObjXel.Elements("Item")
                        DirectCast(Obj, IDictionary).Add(ValOf(ItmXel.Element("Key"), KeyArg(0)), ValOf(ItmXel.Element("Value"), KeyArg(1)))
                    Next
                ElseIf ColIfc(t) IsNot Nothing Then
                    Dim ColTyp = ColIfc(t)
                    ColTyp.GetMethod("Clear").Invoke(Obj, Nothing)
                    For Each ItmXel In ObjXel.Elements("Item")
                        ColTyp.GetMethod("Add").Invoke(Obj, {ValOf(ItmXel, ColTyp.GetGenericArguments()(0))})
                    Next
                End If
            Next
        End Sub

        Private Sub SetFlds(obj As Object, objXel As XElement)
            Dim Map = FldMap(obj.GetType())
            For Each FldXel In objXel.Elements("F")
                Dim Fld As FieldInfo = Nothing
                If Map.TryGetValue(FldXel.@N, Fld) Then Fld.SetValue(obj, ValOf(FldXel, Fld.FieldType))
            Next
        End Sub

        Private Function ValOf(valXel As XElement, declared As Type) As Object
            If valXel.@Null = "1" Then Return Nothing
            If valXel.@Slot IsNot Nothing AndAlso declared Is GetType(IdSlot) Then Return SlotOf(CInt(valXel.@Slot))
            If valXel.@Ref IsNot Nothing Then Return m_Objs(CInt(valXel.@Ref))
            Dim t = If(valXel.@Type Is Nothing, declared, FindType(valXel.@Type))
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then t = t.GetGenericArguments()(0)
            If IsScalar(t) Then Return ScaVal(t, valXel.Value)
            ' Typed ValueType, so that the fields are set on this box and not on a copy of it.
            Dim BoxVal As ValueType = DirectCast(Activator.CreateInstance(t), ValueType)
            If t Is GetType(ObjectId) Then
                If valXel.@Slot IsNot Nothing Then FldMap(t)("m_Slot").SetValue(BoxVal, SlotOf(CInt(valXel.@Slot)))
            ElseIf IsRow(t) Then
                Dim RowTxt = valXel.Value.Split(" "c)
                Dim RowNum As Integer = 0
                For Each Fld In FldMap(t).Values
                    Fld.SetValue(BoxVal, ScaVal(Fld.FieldType, RowTxt(RowNum)))
                    RowNum += 1
                Next
            Else
                Dim Map = FldMap(t)
                For Each FldXel In valXel.Elements("F")
                    Dim Fld As FieldInfo = Nothing
                    If Map.TryGetValue(FldXel.@N, Fld) Then Fld.SetValue(BoxVal, ValOf(FldXel, Fld.FieldType))
                Next
            End If
            Return BoxVal
        End Function

        Private Function SlotOf(objNum As Integer) As IdSlot
            Dim ObjSlt As IdSlot = Nothing
            If Not m_Slts.TryGetValue(objNum, ObjSlt) Then
                ObjSlt = New IdSlot With {.Obj = DirectCast(m_Objs(objNum), DBObject)}
                m_Slts(objNum) = ObjSlt
            End If
            Return ObjSlt
        End Function

        Private Shared Function ScaVal(t As Type, txt As String) As Object
            If t Is GetType(String) Then Return txt
            If t.IsEnum Then Return [Enum].Parse(t, txt)
            If t Is GetType(Char) Then Return ChrW(CInt(txt))
            If t Is GetType(Boolean) Then Return Boolean.Parse(txt)
            If t Is GetType(DateTime) Then Return DateTime.Parse(txt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
            If t Is GetType(Guid) Then Return New Guid(txt)
            Return Convert.ChangeType(txt, t, Globalization.CultureInfo.InvariantCulture)
        End Function

#End Region

    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public Class DBObject
        ''' <summary>A copy brought in from another drawing gets fields of its own, like those of its source.</summary>
        Friend Sub StubCopyFields(src As DBObject)
            m_Fields = Nothing
            For Each FldPar In src.StubFields()
                SetField(FldPar.Key, New Field(FldPar.Value.GetFieldCode()) With {.Value = FldPar.Value.Value})
            Next
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public Class DBText
        ''' <summary>A text in a drawing set to a field code ("%&lt;\AcObjProp ...&gt;%") gets that field as its TEXT
        ''' field and shows the value it evaluates to; any other text is kept as it is.</summary>
        Private Function StubFieldText(value As String) As String
            If Database Is Nothing OrElse value Is Nothing OrElse Not value.StartsWith("%<\") OrElse Not value.EndsWith(">%") Then Return value
            Dim TxtFld As New Field(value)
            SetField("TEXT", TxtFld)
            TxtFld.Evaluate(Database)
            Return TxtFld.Value
        End Function
    End Class

End Namespace
