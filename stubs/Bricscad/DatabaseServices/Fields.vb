' Stand-in for the BricsCAD host's Teigha.DatabaseServices fields: a field's code and the text it
' evaluates to (object properties found by handle). Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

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
        Private m_Chd As New SortedDictionary(Of Integer, Field)
        Public Property EvaluationOption As Integer
        ''' <summary>A field from a text holding field placeholders (textField True) or from a field code.</summary>
        Public Sub New(value As String, textField As Boolean)
            m_Cod = value
        End Sub
        Public Function GetFieldCodeWithChildren() As FieldCodeWithChildren
            Dim CodChd As New FieldCodeWithChildren With {.FieldCode = m_Cod}
            For Each KeyVal In m_Chd
                CodChd.Add(KeyVal.Key, KeyVal.Value)
            Next
            Return CodChd
        End Function
        Public Sub SetFieldCodeWithChildren(fieldCode As FieldCodeWithChildren)
            m_Cod = fieldCode.FieldCode
            m_Chd = New SortedDictionary(Of Integer, Field)(fieldCode.Children)
        End Sub
        ''' <summary>Evaluates the children, puts their values in place of their placeholders, then the object properties.</summary>
        Public Sub Evaluate(evalOption As Integer, db As Database)
            Dim SavCod As String = m_Cod
            For Each KeyVal In m_Chd
                KeyVal.Value.Evaluate(evalOption, db)
                m_Cod = m_Cod.Replace("%<\_FldIdx " & KeyVal.Key.ToString() & ">%", KeyVal.Value.Value)
            Next
            ' A bare child code ("\AcObjProp ...") is read as one field.
            If m_Cod.StartsWith("\") Then m_Cod = "%<" & m_Cod & ">%"
            Evaluate(db)
            m_Cod = SavCod
        End Sub
    End Class

    ''' <summary>A field code whose "%&lt;\_FldIdx n&gt;%" placeholders the child fields fill.</summary>
    Public Class FieldCodeWithChildren
        Public Property FieldCode As String = ""
        Friend ReadOnly Children As New SortedDictionary(Of Integer, Field)
        Public Sub Add(index As Integer, field As Field)
            Children(index) = field
        End Sub
    End Class

End Namespace
