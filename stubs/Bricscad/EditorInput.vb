' Stand-in for the BricsCAD host's Bricscad.EditorInput: the editor whose prompts read their
' answers from standard input, one line each, and whose messages go to standard output, and the
' jigs that sample through its prompts. Written from the plug-in's calls.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports System.Globalization
Imports Teigha.GraphicsInterface

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        Modeless = 5027
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
        Other = -5003
        OK = 5100
    End Enum

    Partial Public Class Keyword
        Public Property GlobalName As String
        Public Property LocalName As String
        Public Property DisplayName As String
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property IsReadOnly As Boolean
    End Class

    Partial Public Class KeywordCollection
        Implements IEnumerable
        Private ReadOnly m_Lst As New List(Of Keyword)
        Public Property [Default] As String = ""
        Public Sub Add(globalName As String)
            Add(globalName, globalName, globalName, True, True)
        End Sub
        Public Sub Add(globalName As String, localName As String)
            Add(globalName, localName, localName, True, True)
        End Sub
        Public Sub Add(globalName As String, localName As String, displayName As String)
            Add(globalName, localName, displayName, True, True)
        End Sub
        Public Sub Add(globalName As String, localName As String, displayName As String, visible As Boolean, enabled As Boolean)
            m_Lst.Add(New Keyword With {.GlobalName = globalName, .LocalName = localName, .DisplayName = displayName, .Visible = visible, .Enabled = enabled})
        End Sub
        Public Sub Clear()
            m_Lst.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return m_Lst.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Keyword
            Get
                Return m_Lst(index)
            End Get
        End Property
        Public Function GetDisplayString(showNoDefault As Boolean) As String
            If m_Lst.Count = 0 Then Return ""
            Return "[" & String.Join("/", m_Lst.Where(Function(k) k.Visible).Select(Function(k) k.DisplayName)) & "]"
        End Function
        ''' <summary>The keyword a typed answer stands for: a whole name, or the start of one.</summary>
        Friend Function Match(text As String) As Keyword
            Dim Hit = m_Lst.FirstOrDefault(Function(k) k.Enabled AndAlso (k.LocalName.Equals(text, StringComparison.OrdinalIgnoreCase) OrElse k.GlobalName.Equals(text, StringComparison.OrdinalIgnoreCase)))
            If Hit Is Nothing AndAlso text.Length > 0 Then Hit = m_Lst.FirstOrDefault(Function(k) k.Enabled AndAlso k.LocalName.StartsWith(text, StringComparison.OrdinalIgnoreCase))
            Return Hit
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Lst.GetEnumerator()
        End Function
    End Class

    Partial Public MustInherit Class PromptOptions
        Public Property Message As String = ""
        Public Property AppendKeywordsToMessage As Boolean = True
        Public Property IsReadOnly As Boolean
        Public ReadOnly Property Keywords As New KeywordCollection()
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
        Public Sub SetMessageAndKeywords(messageAndKeywords As String, globalKeywords As String)
            Message = messageAndKeywords
            For Each KeyWrd In globalKeywords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Keywords.Add(KeyWrd)
            Next
            AppendKeywordsToMessage = False
        End Sub
        Friend Function FullMessage() As String
            If AppendKeywordsToMessage AndAlso Keywords.Count > 0 Then Return Message & " " & Keywords.GetDisplayString(True) & ": "
            Return Message
        End Function
    End Class

    Partial Public MustInherit Class PromptEditorOptions
        Inherits PromptOptions
        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum UserInputControls
        Accept3dCoordinates = 128
        AcceptMouseUpAsPoint = 256
        AcceptOtherInputString = 2048
        AnyBlankTerminatesInput = 512
        DoNotEchoCancelForCtrlC = 4
        DoNotUpdateLastPoint = 8
        GovernedByOrthoMode = 1
        GovernedByUCSDetect = 4096
        InitialBlankTerminatesInput = 1024
        NoDwgLimitsChecking = 16
        NoNegativeResponseAccepted = 64
        NoZDirectionOrtho = 8192
        NoZeroResponseAccepted = 32
        NullResponseAccepted = 2
        UseBasePointElevation = 16384
    End Enum

    Partial Public Class PromptPointOptions
        Inherits PromptEditorOptions
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
        Public Property LimitsChecked As Boolean
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(messageAndKeywords As String, globalKeywords As String)
            MyBase.New("")
            SetMessageAndKeywords(messageAndKeywords, globalKeywords)
        End Sub
    End Class
    Partial Public Class PromptCornerOptions
        Inherits PromptPointOptions
        Public Sub New(message As String, basePoint As Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
            UseBasePoint = True
        End Sub
    End Class

    Partial Public Class PromptNumericalOptions
        Inherits PromptEditorOptions
        Public Property AllowNone As Boolean
        Public Property AllowZero As Boolean = True
        Public Property AllowNegative As Boolean = True
        Public Property AllowArbitraryInput As Boolean
        Public Property UseDefaultValue As Boolean
        Public Property UserInputControls As UserInputControls
        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Partial Public Class PromptDoubleOptions
        Inherits PromptNumericalOptions
        Private m_Def As Double
        Public Property DefaultValue As Double
            Get
                Return m_Def
            End Get
            Set(value As Double)
                m_Def = value
                UseDefaultValue = True
            End Set
        End Property
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(messageAndKeywords As String, globalKeywords As String)
            MyBase.New("")
            SetMessageAndKeywords(messageAndKeywords, globalKeywords)
        End Sub
    End Class
    Partial Public Class PromptDistanceOptions
        Inherits PromptDoubleOptions
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
        Public Property Only2d As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Partial Public Class PromptAngleOptions
        Inherits PromptDoubleOptions
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseAngleBase As Boolean
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Partial Public Class PromptIntegerOptions
        Inherits PromptNumericalOptions
        Private m_Def As Integer
        Public Property LowerLimit As Integer = Integer.MinValue
        Public Property UpperLimit As Integer = Integer.MaxValue
        Public Property DefaultValue As Integer
            Get
                Return m_Def
            End Get
            Set(value As Integer)
                m_Def = value
                UseDefaultValue = True
            End Set
        End Property
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(messageAndKeywords As String, globalKeywords As String, lowerLimit As Integer, upperLimit As Integer)
            MyBase.New("")
            SetMessageAndKeywords(messageAndKeywords, globalKeywords)
            Me.LowerLimit = lowerLimit
            Me.UpperLimit = upperLimit
        End Sub
    End Class
    Partial Public Class PromptStringOptions
        Inherits PromptEditorOptions
        Public Property AllowSpaces As Boolean
        Public Property DefaultValue As String = ""
        Public Property UseDefaultValue As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Partial Public Class PromptKeywordOptions
        Inherits PromptEditorOptions
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(messageAndKeywords As String, globalKeywords As String)
            MyBase.New("")
            SetMessageAndKeywords(messageAndKeywords, globalKeywords)
        End Sub
    End Class
    Partial Public Class PromptEntityOptions
        Inherits PromptEditorOptions
        Private ReadOnly m_Cls As New List(Of Type)
        Private m_RejMsg As String = "Invalid selection."
        Public Property AllowNone As Boolean
        Public Property AllowObjectOnLockedLayer As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub SetRejectMessage(message As String)
            m_RejMsg = message
        End Sub
        ''' <summary>
        ''' The exactMatch flag is ignored, so Allowed below accepts the class and every class
        ''' derived from it, while the host rejects derived classes when exactMatch is True. The
        ''' host also throws if SetRejectMessage was not called first, and this stub does not check
        ''' for that.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            m_Cls.Add(type)
        End Sub
        Public Sub RemoveAllowedClass(type As Type)
            m_Cls.Remove(type)
        End Sub
        Friend Function Allowed(obj As DBObject) As Boolean
            Return m_Cls.Count = 0 OrElse m_Cls.Any(Function(t) t.IsAssignableFrom(obj.GetType()))
        End Function
        Friend ReadOnly Property RejectMessage As String
            Get
                Return m_RejMsg
            End Get
        End Property
    End Class
    Partial Public Class PromptNestedEntityOptions
        Inherits PromptEntityOptions
        Public Property NonInteractivePickPoint As Point3d
        Public Property UseNonInteractivePickPoint As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Partial Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = "Select entities: "
        Public Property MessageForRemoval As String = "Remove entities: "
        Public Property SingleOnly As Boolean
        Public Property SinglePickInSpace As Boolean
        Public Property AllowDuplicates As Boolean
        Public Property RejectObjectsOnLockedLayers As Boolean
        Public Property RejectObjectsFromNonCurrentSpace As Boolean
        Public Property AllowSubSelections As Boolean
        Public ReadOnly Property Keywords As New KeywordCollection()
    End Class

    Partial Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, str As String)
            Me.Status = status
            StringResult = str
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & Status.ToString() & "," & StringResult & ")"
        End Function
    End Class
    Partial Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, str As String, value As Point3d)
            MyBase.New(status, str)
            Me.Value = value
        End Sub
    End Class
    Partial Public Class PromptDoubleResult
        Inherits PromptResult
        Public ReadOnly Property Value As Double
        Friend Sub New(status As PromptStatus, str As String, value As Double)
            MyBase.New(status, str)
            Me.Value = value
        End Sub
    End Class
    Partial Public Class PromptIntegerResult
        Inherits PromptResult
        Public ReadOnly Property Value As Integer
        Friend Sub New(status As PromptStatus, str As String, value As Integer)
            MyBase.New(status, str)
            Me.Value = value
        End Sub
    End Class
    Partial Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
        Friend Sub New(status As PromptStatus, str As String, id As ObjectId, pnt As Point3d)
            MyBase.New(status, str)
            ObjectId = id
            PickedPoint = pnt
        End Sub
    End Class
    Partial Public Class PromptNestedEntityResult
        Inherits PromptEntityResult
        Public Property Transform As Matrix3d = Matrix3d.Identity
        Friend Containers As ObjectId() = {}
        Friend Sub New(status As PromptStatus, str As String, id As ObjectId, pnt As Point3d)
            MyBase.New(status, str, id, pnt)
        End Sub
        Public Function GetContainers() As ObjectId()
            Return Containers
        End Function
    End Class

    Partial Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    ''' <summary>One crossing of a fence with a selected object.</summary>
    Public Class PickPointDescriptor
        Public ReadOnly Property PointOnLine As Point3d
        Public Sub New(pnt As Point3d)
            PointOnLine = pnt
        End Sub
    End Class

    ''' <summary>An object picked by a fence, with the points where the fence crosses it.</summary>
    Public Class FenceSelectedObject
        Inherits SelectedObject
        Private ReadOnly m_Pts As List(Of Point3d)
        Public Sub New(id As Teigha.DatabaseServices.ObjectId, pts As IEnumerable(Of Point3d))
            MyBase.New(id)
            m_Pts = pts.ToList()
        End Sub
        Public Function GetIntersectionPoints() As PickPointDescriptor()
            Return m_Pts.Select(Function(p) New PickPointDescriptor(p)).ToArray()
        End Function
    End Class

    Partial Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly m_Ids As List(Of ObjectId)
        Private ReadOnly m_Sel As List(Of SelectedObject)
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            m_Ids = ids.ToList()
            m_Sel = m_Ids.Select(Function(i) New SelectedObject(i)).ToList()
        End Sub
        Friend Sub New(sel As IEnumerable(Of SelectedObject))
            m_Sel = sel.ToList()
            m_Ids = m_Sel.Select(Function(o) o.ObjectId).ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return m_Ids.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return m_Sel(index)
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return m_Ids.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Sel.GetEnumerator()
        End Function
        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function
    End Class
    Partial Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status, "")
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Matches entities on DXF group codes: 0 type name, 2 block name, 8 layer, 1001 xdata
    ''' application, 62 colour; names take * and ? wildcards and comma-separated lists.
    ''' </summary>
    Partial Public Class SelectionFilter
        Private ReadOnly m_Val As TypedValue()
        Public Sub New(value As TypedValue())
            m_Val = value
        End Sub
        Public Function GetFilter() As TypedValue()
            Return m_Val
        End Function
        Friend Function Matches(ent As Entity) As Boolean
            Dim OrGrp = False, OrHit = False
            For Each TypVal In m_Val
                ' Only <OR and OR> are honoured here. Other -4 operators such as <AND, <NOT or
                ' <XOR are passed over, whereas the host evaluates them.
                If TypVal.TypeCode = -4 Then
                    Dim OpStr = CStr(TypVal.Value).ToUpperInvariant()
                    If OpStr = "<OR" Then
                        OrGrp = True : OrHit = False
                    ElseIf OpStr = "OR>" Then
                        OrGrp = False
                        If Not OrHit Then Return False
                    End If
                    Continue For
                End If
                Dim Hit = MatchOne(ent, TypVal)
                If OrGrp Then
                    If Hit Then OrHit = True
                ElseIf Not Hit Then
                    Return False
                End If
            Next
            Return True
        End Function
        Private Shared Function MatchOne(ent As Entity, tv As TypedValue) As Boolean
            Select Case tv.TypeCode
                Case 0 : Return WildMatch(Teigha.Runtime.RXClass.StubDxf(ent.GetType()), CStr(tv.Value)) OrElse (TypeOf ent Is Polyline AndAlso WildMatch("POLYLINE", CStr(tv.Value)))
                Case 2
                    Dim BlkRef = TryCast(ent, BlockReference)
                    Return BlkRef IsNot Nothing AndAlso WildMatch(BlkRef.Name, CStr(tv.Value))
                Case 8 : Return WildMatch(ent.Layer, CStr(tv.Value))
                Case 1001 : Return ent.GetXDataForApplication(CStr(tv.Value)) IsNot Nothing OrElse (CStr(tv.Value).Contains("*") AndAlso ent.XData IsNot Nothing)
                Case 62 : Return ent.ColorIndex = Convert.ToInt32(tv.Value)
                ' Layout name (410) and every group code not handled above match any entity in
                ' this stub, whereas the host filters on them.
                Case 410 : Return True
                Case Else : Return True
            End Select
        End Function
        Friend Shared Function WildMatch(text As String, pattern As String) As Boolean
            For Each Pat In pattern.Split(","c)
                ' A leading ~ matches anything but the pattern.
                If Pat.Trim().StartsWith("~") Then
                    If Not WildMatch(text, Pat.Trim().Substring(1)) Then Return True
                    Continue For
                End If
                ' A backquote makes the next character literal.
                Dim RegStr = "^" & System.Text.RegularExpressions.Regex.Replace(Pat.Trim(), "`(.)|(\*)|(\?)|.", Function(m) If(m.Groups(2).Success, ".*", If(m.Groups(3).Success, ".", System.Text.RegularExpressions.Regex.Escape(If(m.Groups(1).Success, m.Groups(1).Value, m.Value))))) & "$"
                If System.Text.RegularExpressions.Regex.IsMatch(text, RegStr, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

    Partial Public Class InputPointContext
        Public Property RawPoint As Point3d
        Public Property ComputedPoint As Point3d
        Friend PickedIds As New List(Of FullSubentityPath)
        Public Function GetPickedEntities() As FullSubentityPath()
            Return PickedIds.ToArray()
        End Function
    End Class
    Partial Public Class PointMonitorEventArgs
        Inherits EventArgs
        Public ReadOnly Property Context As InputPointContext
        Friend ReadOnly ToolTips As New List(Of String)
        Public Sub New(context As InputPointContext)
            Me.Context = context
        End Sub
        Public Sub AppendToolTipText(value As String)
            ToolTips.Add(value)
        End Sub
    End Class
    Public Delegate Sub PointMonitorEventHandler(sender As Object, e As PointMonitorEventArgs)

    ''' <summary>
    ''' Prompts print their message and read one line: a point "x,y[,z]", a number, a keyword or
    ''' text, an entity handle (hex), handles separated by spaces for a selection, an empty line
    ''' for Enter and "*cancel*" (or the end of input) for Esc.
    ''' </summary>
    Partial Public Class Editor
        Private ReadOnly m_Doc As Document
        Private Shared ReadOnly m_Queue As New Queue(Of String)
        Private m_LastPnt As Point3d
        Public Event PointMonitor As PointMonitorEventHandler
        Public Event PromptedForPoint As EventHandler
        Public Event SelectionAdded As EventHandler
        Friend Sub New(doc As Document)
            m_Doc = doc
        End Sub
        Public ReadOnly Property Document As Document
            Get
                Return m_Doc
            End Get
        End Property
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        ''' <summary>
        ''' Always True here; the host returns False while a command or prompt is active.
        ''' </summary>
        Public ReadOnly Property IsQuiescent As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Sub StubQueueInput(text As String)
            ' A CR or LF ends an entry, as Enter does.
            Dim InpTxt As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            If InpTxt.EndsWith(vbLf) Then InpTxt = InpTxt.Substring(0, InpTxt.Length - 1)
            For Each LinStr In InpTxt.Split(New Char() {ChrW(10)}, StringSplitOptions.None)
                m_Queue.Enqueue(LinStr.TrimEnd(" "c))
            Next
        End Sub
        ''' <summary>The next input line: queued input first, then standard input; Nothing at its end.</summary>
        Public Shared Function StubReadLine() As String
            If m_Queue.Count > 0 Then Return m_Queue.Dequeue()
            Return Console.In.ReadLine()
        End Function
        ''' <summary>Stand-in hook: runs the point monitor for a point, as a hover there would.</summary>
        Public Function StubHover(pnt As Point3d, picked As ObjectId()) As String()
            Dim Ctx As New InputPointContext With {.RawPoint = pnt, .ComputedPoint = pnt}
            If picked IsNot Nothing Then
                For Each Oid In picked
                    Ctx.PickedIds.Add(New FullSubentityPath(New ObjectId() {Oid}, New SubentityId()))
                Next
            End If
            Dim Args As New PointMonitorEventArgs(Ctx)
            RaiseEvent PointMonitor(Me, Args)
            Return Args.ToolTips.ToArray()
        End Function

        Public Sub WriteMessage(message As String)
            Console.Write(message.Replace(vbCr & vbLf, vbLf).Replace(vbCr, vbLf))
        End Sub
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            WriteMessage(String.Format(message, parameter))
        End Sub

        Private Function Ask(msg As String) As String
            Console.Write(msg)
            Dim LinStr = StubReadLine()
            If LinStr IsNot Nothing Then Console.WriteLine(LinStr) Else Console.WriteLine()
            Return LinStr
        End Function
        Private Shared Function IsCancel(text As String) As Boolean
            Return text Is Nothing OrElse text.Trim().Equals("*cancel*", StringComparison.OrdinalIgnoreCase)
        End Function
        Friend Shared Function ParsePoint(text As String, ByRef pnt As Point3d) As Boolean
            Dim Parts = text.Split(","c)
            If Parts.Length < 2 OrElse Parts.Length > 3 Then Return False
            Dim Vals(2) As Double
            For i = 0 To Parts.Length - 1
                If Not Double.TryParse(Parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Vals(i)) Then Return False
            Next
            pnt = New Point3d(Vals(0), Vals(1), Vals(2))
            Return True
        End Function
        Private Shared Function TryNum(text As String, ByRef val As Double) As Boolean
            Return Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, val)
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim LinStr = Ask(options.FullMessage())
                If IsCancel(LinStr) Then Return New PromptPointResult(PromptStatus.Cancel, "", Point3d.Origin)
                LinStr = LinStr.Trim()
                If LinStr = "" Then
                    If options.AllowNone Then Return New PromptPointResult(PromptStatus.None, "", Point3d.Origin)
                    Continue Do
                End If
                Dim Pnt As Point3d
                If ParsePoint(LinStr, Pnt) Then
                    m_LastPnt = Pnt
                    Return New PromptPointResult(PromptStatus.OK, "", Pnt)
                End If
                Dim KeyWrd = options.Keywords.Match(LinStr)
                If KeyWrd IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword, KeyWrd.GlobalName, Point3d.Origin)
                If options.AllowArbitraryInput Then Return New PromptPointResult(PromptStatus.Keyword, LinStr, Point3d.Origin)
                Console.WriteLine("Invalid point.")
            Loop
        End Function
        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Return GetPoint(options)
        End Function
        Public Function GetCorner(message As String, basePoint As Point3d) As PromptPointResult
            Return GetPoint(New PromptCornerOptions(message, basePoint))
        End Function

        Private Function AskNumber(options As PromptNumericalOptions, defVal As Double, isInt As Boolean, basePnt As Point3d?, isAngle As Boolean) As PromptDoubleResult
            Do
                Dim Msg = options.FullMessage()
                If options.UseDefaultValue Then Msg = Msg.TrimEnd(":"c, " "c) & " <" & defVal.ToString(CultureInfo.InvariantCulture) & ">: "
                Dim LinStr = Ask(Msg)
                If IsCancel(LinStr) Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                LinStr = LinStr.Trim()
                If LinStr = "" Then
                    If options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, "", defVal)
                    If options.AllowNone Then Return New PromptDoubleResult(PromptStatus.None, "", 0)
                    Continue Do
                End If
                Dim Val As Double
                Dim Pnt As Point3d
                If TryNum(LinStr, Val) Then
                    If isAngle Then Val = Val * Math.PI / 180
                ElseIf basePnt.HasValue AndAlso ParsePoint(LinStr, Pnt) Then
                    ' A point answers a distance or an angle prompt from its base point.
                    Val = If(isAngle, Math.Atan2(Pnt.Y - basePnt.Value.Y, Pnt.X - basePnt.Value.X), basePnt.Value.DistanceTo(Pnt))
                Else
                    Dim KeyWrd = options.Keywords.Match(LinStr)
                    If KeyWrd IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, KeyWrd.GlobalName, 0)
                    If options.AllowArbitraryInput Then Return New PromptDoubleResult(PromptStatus.Keyword, LinStr, 0)
                    Console.WriteLine("Requires numeric value.")
                    Continue Do
                End If
                If isInt AndAlso Val <> Math.Floor(Val) Then
                    Console.WriteLine("Requires an integer value.")
                    Continue Do
                End If
                If Not options.AllowZero AndAlso Val = 0 Then
                    Console.WriteLine("Value must be nonzero.")
                    Continue Do
                End If
                If Not options.AllowNegative AndAlso Val < 0 Then
                    Console.WriteLine("Value must be positive.")
                    Continue Do
                End If
                Return New PromptDoubleResult(PromptStatus.OK, "", Val)
            Loop
        End Function
        Public Function GetDouble(message As String) As PromptDoubleResult
            Return GetDouble(New PromptDoubleOptions(message))
        End Function
        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Return AskNumber(options, options.DefaultValue, False, Nothing, False)
        End Function
        Public Function GetDistance(message As String) As PromptDoubleResult
            Return GetDistance(New PromptDistanceOptions(message))
        End Function
        Public Function GetDistance(options As PromptDistanceOptions) As PromptDoubleResult
            Return AskNumber(options, options.DefaultValue, False, If(options.UseBasePoint, options.BasePoint, m_LastPnt), False)
        End Function
        Public Function GetAngle(message As String) As PromptDoubleResult
            Return GetAngle(New PromptAngleOptions(message))
        End Function
        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Return AskNumber(options, options.DefaultValue, False, If(options.UseBasePoint, options.BasePoint, m_LastPnt), True)
        End Function
        Public Function GetInteger(message As String) As PromptIntegerResult
            Return GetInteger(New PromptIntegerOptions(message))
        End Function
        Public Function GetInteger(options As PromptIntegerOptions) As PromptIntegerResult
            Do
                Dim Res = AskNumber(options, options.DefaultValue, True, Nothing, False)
                If Res.Status = PromptStatus.OK AndAlso (Res.Value < options.LowerLimit OrElse Res.Value > options.UpperLimit) Then
                    Console.WriteLine("Value out of range.")
                    Continue Do
                End If
                Return New PromptIntegerResult(Res.Status, Res.StringResult, CInt(Res.Value))
            Loop
        End Function
        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim LinStr = Ask(options.FullMessage())
            If IsCancel(LinStr) Then Return New PromptResult(PromptStatus.Cancel, "")
            If LinStr = "" AndAlso options.UseDefaultValue Then Return New PromptResult(PromptStatus.OK, options.DefaultValue)
            If Not options.AllowSpaces AndAlso LinStr.Contains(" ") Then LinStr = LinStr.Substring(0, LinStr.IndexOf(" "c))
            Return New PromptResult(PromptStatus.OK, LinStr)
        End Function
        Public Function GetKeywords(message As String, ParamArray globalKeywords As String()) As PromptResult
            Dim KeyOpt As New PromptKeywordOptions(message)
            For Each KeyWrd In globalKeywords
                KeyOpt.Keywords.Add(KeyWrd)
            Next
            Return GetKeywords(KeyOpt)
        End Function
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Do
                Dim Msg = options.FullMessage()
                If options.Keywords.Default <> "" Then Msg = Msg.TrimEnd(":"c, " "c) & " <" & options.Keywords.Default & ">: "
                Dim LinStr = Ask(Msg)
                If IsCancel(LinStr) Then Return New PromptResult(PromptStatus.Cancel, "")
                LinStr = LinStr.Trim()
                If LinStr = "" Then
                    If options.Keywords.Default <> "" Then Return New PromptResult(PromptStatus.OK, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                    Continue Do
                End If
                Dim KeyWrd = options.Keywords.Match(LinStr)
                If KeyWrd IsNot Nothing Then Return New PromptResult(PromptStatus.OK, KeyWrd.GlobalName)
                If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, LinStr)
                Console.WriteLine("Invalid option keyword.")
            Loop
        End Function

        ''' <summary>An entity answers as its handle, optionally followed by the picked point.</summary>
        Private Function ParseEntity(text As String, ByRef oid As ObjectId, ByRef pnt As Point3d) As Boolean
            Dim Parts = text.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length = 0 Then Return False
            Dim HndVal As Long
            If Not Long.TryParse(Parts(0), NumberStyles.HexNumber, CultureInfo.InvariantCulture, HndVal) Then Return False
            If Not m_Doc.Database.TryGetObjectId(New Handle(HndVal), oid) OrElse oid.IsErased Then Return False
            If Parts.Length > 1 AndAlso ParsePoint(Parts(1), pnt) Then Return True
            Dim Ent = TryCast(oid.GetObject(OpenMode.ForRead), Entity)
            pnt = Point3d.Origin
            If TypeOf Ent Is Curve Then
                Dim Crv As Curve = Ent
                pnt = Crv.GetPointAtParameter((Crv.StartParam + Crv.EndParam) / 2)
            ElseIf Ent IsNot Nothing Then
                Try
                    Dim Ext = Ent.GeometricExtents
                    pnt = Ext.MinPoint + (Ext.MaxPoint - Ext.MinPoint) / 2
                Catch ex As System.Exception
                End Try
            End If
            Return True
        End Function
        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim LinStr = Ask(options.FullMessage())
                If IsCancel(LinStr) Then Return New PromptEntityResult(PromptStatus.Cancel, "", ObjectId.Null, Point3d.Origin)
                LinStr = LinStr.Trim()
                If LinStr = "" Then
                    If options.AllowNone Then Return New PromptEntityResult(PromptStatus.None, "", ObjectId.Null, Point3d.Origin)
                    Continue Do
                End If
                Dim KeyWrd = options.Keywords.Match(LinStr)
                If KeyWrd IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword, KeyWrd.GlobalName, ObjectId.Null, Point3d.Origin)
                Dim Oid As ObjectId, Pnt As Point3d
                If ParseEntity(LinStr, Oid, Pnt) Then
                    If options.Allowed(Oid.GetObject(OpenMode.ForRead)) Then Return New PromptEntityResult(PromptStatus.OK, "", Oid, Pnt)
                    Console.WriteLine(options.RejectMessage)
                    Continue Do
                End If
                Console.WriteLine("Nothing selected.")
            Loop
        End Function
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Dim Res = GetEntity(options)
            Dim NstRes As New PromptNestedEntityResult(Res.Status, Res.StringResult, Res.ObjectId, Res.PickedPoint)
            ' An entity of a block definition is picked through the first reference to that block.
            If Res.Status = PromptStatus.OK Then
                Dim OwnId As ObjectId = DirectCast(Res.ObjectId.GetObject(OpenMode.ForRead), Entity).OwnerId
                Dim CntRef = m_Doc.Database.StubObjects().OfType(Of BlockReference)().FirstOrDefault(Function(r) Not r.IsErased AndAlso r.BlockTableRecord = OwnId)
                If CntRef IsNot Nothing Then NstRes.Containers = {CntRef.ObjectId} : NstRes.Transform = CntRef.BlockTransform
            End If
            Return NstRes
        End Function
        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return GetNestedEntity(New PromptNestedEntityOptions(message))
        End Function

        Private Function CurrentSpaceIds(filter As SelectionFilter) As List(Of ObjectId)
            Dim IdLst As New List(Of ObjectId)
            For Each Obj In m_Doc.Database.StubObjects()
                Dim Ent = TryCast(Obj, Entity)
                If Ent Is Nothing OrElse Ent.IsErased OrElse Ent.OwnerId <> m_Doc.Database.CurrentSpaceId Then Continue For
                If filter Is Nothing OrElse filter.Matches(Ent) Then IdLst.Add(Ent.ObjectId)
            Next
            Return IdLst
        End Function
        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function
        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function
        ''' <summary>One line of handles, or "all" for every entity the filter lets through.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim LinStr = Ask(options.MessageForAdding)
            If IsCancel(LinStr) Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            LinStr = LinStr.Trim()
            If LinStr = "" Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Dim IdLst As New List(Of ObjectId)
            If LinStr.Equals("all", StringComparison.OrdinalIgnoreCase) Then
                IdLst = CurrentSpaceIds(filter)
            Else
                For Each HndStr In LinStr.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Oid As ObjectId, Pnt As Point3d
                    If ParseEntity(HndStr, Oid, Pnt) Then
                        Dim Ent = TryCast(Oid.GetObject(OpenMode.ForRead), Entity)
                        If Ent IsNot Nothing AndAlso (filter Is Nothing OrElse filter.Matches(Ent)) AndAlso Not IdLst.Contains(Oid) Then IdLst.Add(Oid)
                    End If
                Next
            End If
            If options.SingleOnly AndAlso IdLst.Count > 1 Then IdLst = IdLst.Take(1).ToList()
            If IdLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(IdLst))
        End Function
        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim IdLst = CurrentSpaceIds(filter)
            If IdLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(IdLst))
        End Function
        ' The pick-first selection: kept until replaced, emptied or a command ends.
        Private m_Implied As New List(Of ObjectId)
        Public Function SelectImplied() As PromptSelectionResult
            If m_Implied.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(m_Implied))
        End Function
        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            m_Implied = If(selectedObjects, {}).ToList()
            m_Doc.OnImpliedSelectionChanged()
        End Sub
        ' Stand-in hook: a command's end drops the pick-first selection.
        Friend Sub ClearImplied()
            If m_Implied.Count > 0 Then SetImpliedSelection({})
        End Sub
        Public Function SelectWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return SelectBox(pt1, pt2, filter, False)
        End Function
        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return SelectBox(pt1, pt2, filter, True)
        End Function
        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d) As PromptSelectionResult
            Return SelectBox(pt1, pt2, Nothing, True)
        End Function
        ''' <summary>Window: extents wholly inside; crossing: extents overlapping the box.</summary>
        Private Function SelectBox(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter, crossing As Boolean) As PromptSelectionResult
            Dim MinX = Math.Min(pt1.X, pt2.X), MaxX = Math.Max(pt1.X, pt2.X), MinY = Math.Min(pt1.Y, pt2.Y), MaxY = Math.Max(pt1.Y, pt2.Y)
            Dim IdLst As New List(Of ObjectId)
            For Each Oid In CurrentSpaceIds(filter)
                Try
                    Dim Ext = DirectCast(Oid.GetObject(OpenMode.ForRead), Entity).GeometricExtents
                    Dim Inside = Ext.MinPoint.X >= MinX AndAlso Ext.MaxPoint.X <= MaxX AndAlso Ext.MinPoint.Y >= MinY AndAlso Ext.MaxPoint.Y <= MaxY
                    Dim Overlap = Ext.MinPoint.X <= MaxX AndAlso Ext.MaxPoint.X >= MinX AndAlso Ext.MinPoint.Y <= MaxY AndAlso Ext.MaxPoint.Y >= MinY
                    If Inside OrElse (crossing AndAlso Overlap) Then IdLst.Add(Oid)
                Catch ex As System.Exception
                End Try
            Next
            If IdLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(IdLst))
        End Function
        Public Function SelectWindowPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Dim PolPts = polygon.Cast(Of Point3d)().ToList()
            Dim IdLst As New List(Of ObjectId)
            For Each Oid In CurrentSpaceIds(filter)
                Try
                    Dim Ext = DirectCast(Oid.GetObject(OpenMode.ForRead), Entity).GeometricExtents
                    If InPoly(PolPts, Ext.MinPoint) AndAlso InPoly(PolPts, Ext.MaxPoint) AndAlso InPoly(PolPts, New Point3d(Ext.MinPoint.X, Ext.MaxPoint.Y, 0)) AndAlso InPoly(PolPts, New Point3d(Ext.MaxPoint.X, Ext.MinPoint.Y, 0)) Then IdLst.Add(Oid)
                Catch ex As System.Exception
                End Try
            Next
            If IdLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(IdLst))
        End Function
        ''' <summary>
        ''' Tests only the two corners and the centre of the extents against the polygon, so an
        ''' object that crosses the polygon with none of these points inside is missed. The host
        ''' picks every object the polygon touches.
        ''' </summary>
        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Dim PolPts = polygon.Cast(Of Point3d)().ToList()
            Dim IdLst As New List(Of ObjectId)
            For Each Oid In CurrentSpaceIds(filter)
                Try
                    Dim Ext = DirectCast(Oid.GetObject(OpenMode.ForRead), Entity).GeometricExtents
                    Dim Cen = Ext.MinPoint + (Ext.MaxPoint - Ext.MinPoint) / 2
                    If InPoly(PolPts, Ext.MinPoint) OrElse InPoly(PolPts, Ext.MaxPoint) OrElse InPoly(PolPts, Cen) Then IdLst.Add(Oid)
                Catch ex As System.Exception
                End Try
            Next
            If IdLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(IdLst))
        End Function
        Public Function SelectFence(fence As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Dim FenPln As New Polyline()
            Dim Idx = 0
            For Each Pnt As Point3d In fence
                FenPln.AddVertexAt(Idx, New Point2d(Pnt.X, Pnt.Y), 0, 0, 0)
                Idx += 1
            Next
            Dim SelLst As New List(Of SelectedObject)
            For Each Oid In CurrentSpaceIds(filter)
                Dim Ent = TryCast(Oid.GetObject(OpenMode.ForRead), Entity)
                Dim HitPts As New Point3dCollection()
                Ent.IntersectWith(FenPln, Intersect.OnBothOperands, HitPts, IntPtr.Zero, IntPtr.Zero)
                If HitPts.Count > 0 Then SelLst.Add(New FenceSelectedObject(Oid, HitPts.Cast(Of Point3d)()))
            Next
            If SelLst.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(SelLst))
        End Function
        Private Shared Function InPoly(pts As List(Of Point3d), p As Point3d) As Boolean
            Dim Inside = False
            Dim J = pts.Count - 1
            For i = 0 To pts.Count - 1
                If (pts(i).Y > p.Y) <> (pts(J).Y > p.Y) AndAlso p.X < (pts(J).X - pts(i).X) * (p.Y - pts(i).Y) / (pts(J).Y - pts(i).Y) + pts(i).X Then Inside = Not Inside
                J = i
            Next
            Return Inside
        End Function

        Public Sub Regen()
            StubRegen()
        End Sub
        ''' <summary>
        ''' These four methods are empty in this stub: nothing is shown, so screen and viewport
        ''' refreshes and forced pick mode have no effect.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub
        Public Sub UpdateTiledViewportsFromDatabase()
        End Sub
        Public Sub TurnForcedPickOn()
        End Sub
        Public Sub TurnForcedPickOff()
        End Sub
        Public Function GetCurrentView() As ViewTableRecord
            Return m_View
        End Function
        Public Sub SetCurrentView(value As ViewTableRecord)
            m_View = value
        End Sub
        Private m_View As New ViewTableRecord()
        ''' <summary>Temporary graphics are not kept; the count is, for the tests.</summary>
        Public Sub DrawVector(from As Point3d, [to] As Point3d, color As Integer, drawHighlighted As Boolean)
            StubVectorCount += 1
        End Sub
        Public Property StubVectorCount As Integer
        ''' <summary>
        ''' Object snap ("_end", "_mid", "_cen", "_nea", several joined by commas) on the drawing's
        ''' curves that pass within the aperture (10 pixels of the view) of the input; the nearest
        ''' end, mid or centre point of those wins, else the nearest point on them; else the input.
        ''' </summary>
        Public Function Snap(snapMode As String, input As Point3d) As Point3d
            Dim ApeDst As Double = CDbl(Application.GetSystemVariable("VIEWSIZE")) / CType(Application.GetSystemVariable("SCREENSIZE"), Point2d).Y * 10
            Dim ModLst = snapMode.ToLower().Replace("_", "").Split(","c)
            Dim PlnDst As Func(Of Point3d, Double) = Function(p) Math.Sqrt((p.X - input.X) ^ 2 + (p.Y - input.Y) ^ 2)
            Dim BstPnt As Point3d = input, BstDst As Double = Double.MaxValue
            Dim NeaPnt As Point3d = input, NeaDst As Double = ApeDst
            For Each Crv In m_Doc.Database.StubObjects().OfType(Of Curve)().Where(Function(c) Not c.IsErased)
                For Each Pce In Crv.Pieces()
                    Dim OnPnt As Point3d = Pce.PointAtFrac(Pce.ClosestFrac(input))
                    If PlnDst(OnPnt) > ApeDst Then Continue For
                    If ModLst.Contains("nea") AndAlso PlnDst(OnPnt) <= NeaDst Then NeaPnt = OnPnt : NeaDst = PlnDst(OnPnt)
                    Dim CanLst As New List(Of Point3d)
                    If ModLst.Contains("end") Then CanLst.AddRange({Pce.BegPnt, Pce.EndPnt})
                    If ModLst.Contains("mid") Then CanLst.Add(Pce.PointAtFrac(0.5))
                    If ModLst.Contains("cen") AndAlso Pce.IsArc Then CanLst.Add(Pce.Center)
                    For Each CanPnt In CanLst
                        If PlnDst(CanPnt) < BstDst Then BstPnt = CanPnt : BstDst = PlnDst(CanPnt)
                    Next
                Next
            Next
            Return If(BstDst < Double.MaxValue, BstPnt, NeaPnt)
        End Function
        ''' <summary>
        ''' Takes the pixel coordinates unchanged as world coordinates; the host maps the screen
        ''' point through the current view.
        ''' </summary>
        Public Function PointToWorld(pt As System.Drawing.Point) As Point3d
            Return New Point3d(pt.X, pt.Y, 0)
        End Function
        ''' <summary>
        ''' The closed boundary around a seed point: the visible curves of the current space (arcs as
        ''' chords of at most 5 degrees) are split where they meet, dangling ends are dropped, the
        ''' faces of the remaining network are walked, and the smallest face holding the seed comes
        ''' back as a closed polyline (not in the drawing). Empty when no face holds the seed.
        ''' Islands inside the face are not traced.
        ''' </summary>
        Public Function TraceBoundary(seedPoint As Point3d, detectIslands As Boolean) As DBObjectCollection
            Const Tol As Double = 0.000001
            ' 1. The pieces of every curve as straight segments
            Dim Segs As New List(Of Point2d())
            For Each Obj In m_Doc.Database.StubObjects()
                Dim Ent = TryCast(Obj, Entity)
                If Ent Is Nothing OrElse Ent.IsErased OrElse Not Ent.Visible OrElse Ent.OwnerId <> m_Doc.Database.CurrentSpaceId Then Continue For
                Dim Crvs As New List(Of Curve)
                If TypeOf Ent Is Curve Then Crvs.Add(DirectCast(Ent, Curve))
                If TypeOf Ent Is Region Then Crvs.AddRange(DirectCast(Ent, Region).Loops)
                For Each Crv In Crvs
                    For Each Pce In Crv.Pieces()
                        Dim NumChd = If(Pce.IsArc, Math.Max(1, CInt(Math.Ceiling(Math.Abs(Pce.Sweep) / (Math.PI / 36)))), 1)
                        For k = 0 To NumChd - 1
                            Dim A = Pce.PointAtFrac(k / NumChd), B = Pce.PointAtFrac((k + 1) / NumChd)
                            If A.DistanceTo(B) > Tol Then Segs.Add({New Point2d(A.X, A.Y), New Point2d(B.X, B.Y)})
                        Next
                    Next
                Next
            Next
            ' 2. Cuts where segments cross or touch (fractions along each)
            Dim Cuts = Segs.Select(Function(s) New List(Of Double) From {0.0, 1.0}).ToList()
            For i = 0 To Segs.Count - 1
                For j = i + 1 To Segs.Count - 1
                    Dim P = Segs(i)(0), R = Segs(i)(1) - P, Q = Segs(j)(0), S = Segs(j)(1) - Q
                    Dim Den = R.X * S.Y - R.Y * S.X, QP = Q - P
                    If Math.Abs(Den) > 0.000000001 * R.Length * S.Length Then
                        Dim T = (QP.X * S.Y - QP.Y * S.X) / Den, U = (QP.X * R.Y - QP.Y * R.X) / Den
                        If T > -Tol / R.Length AndAlso T < 1 + Tol / R.Length AndAlso U > -Tol / S.Length AndAlso U < 1 + Tol / S.Length Then
                            Cuts(i).Add(Math.Min(1, Math.Max(0, T)))
                            Cuts(j).Add(Math.Min(1, Math.Max(0, U)))
                        End If
                    ElseIf Math.Abs(QP.X * R.Y - QP.Y * R.X) <= Tol * R.Length Then
                        ' Collinear: each cuts the other at its ends
                        For Each E In {Segs(j)(0), Segs(j)(1)}
                            Dim T = (E - P).DotProduct(R) / R.DotProduct(R)
                            If T > 0 AndAlso T < 1 Then Cuts(i).Add(T)
                        Next
                        For Each E In {Segs(i)(0), Segs(i)(1)}
                            Dim U = (E - Q).DotProduct(S) / S.DotProduct(S)
                            If U > 0 AndAlso U < 1 Then Cuts(j).Add(U)
                        Next
                    End If
                Next
            Next
            ' 3. The network: nodes merged within the tolerance, edges between neighbouring cuts
            Dim Nodes As New List(Of Point2d), Adj As New List(Of HashSet(Of Integer))
            Dim NodeOf = Function(Pnt As Point2d) As Integer
                             For n = 0 To Nodes.Count - 1
                                 If Nodes(n).GetDistanceTo(Pnt) <= Tol * 10 Then Return n
                             Next
                             Nodes.Add(Pnt) : Adj.Add(New HashSet(Of Integer))
                             Return Nodes.Count - 1
                         End Function
            For i = 0 To Segs.Count - 1
                Dim Prv As Integer = -1
                For Each F In Cuts(i).Distinct().OrderBy(Function(x) x)
                    Dim Cur = NodeOf(Segs(i)(0) + (Segs(i)(1) - Segs(i)(0)) * F)
                    If Prv >= 0 AndAlso Prv <> Cur Then Adj(Prv).Add(Cur) : Adj(Cur).Add(Prv)
                    Prv = Cur
                Next
            Next
            ' Dangling ends bound no face
            Dim Dng = Enumerable.Range(0, Nodes.Count).Where(Function(n) Adj(n).Count = 1).ToList()
            Do While Dng.Count > 0
                Dim N = Dng(Dng.Count - 1) : Dng.RemoveAt(Dng.Count - 1)
                If Adj(N).Count <> 1 Then Continue Do
                Dim M = Adj(N).First()
                Adj(N).Clear() : Adj(M).Remove(N)
                If Adj(M).Count = 1 Then Dng.Add(M)
            Loop
            ' 4. The faces: leave each node by the edge next clockwise from the one arrived on
            Dim Ordr = Enumerable.Range(0, Nodes.Count).Select(Function(n) Adj(n).OrderBy(Function(m) Math.Atan2(Nodes(m).Y - Nodes(n).Y, Nodes(m).X - Nodes(n).X)).ToList()).ToList()
            Dim Seen As New HashSet(Of Long), BstLop As List(Of Point2d) = Nothing, BstAre As Double = Double.MaxValue
            Dim Seed As New Point2d(seedPoint.X, seedPoint.Y)
            For U0 = 0 To Nodes.Count - 1
                For Each V0 In Ordr(U0)
                    If Seen.Contains(CLng(U0) * Nodes.Count + V0) Then Continue For
                    Dim Lop As New List(Of Point2d), U = U0, V = V0
                    Do While Seen.Add(CLng(U) * Nodes.Count + V)
                        Lop.Add(Nodes(U))
                        Dim Nbr = Ordr(V), Idx = Nbr.IndexOf(U)
                        Dim W = Nbr((Idx - 1 + Nbr.Count) Mod Nbr.Count)
                        U = V : V = W
                    Loop
                    Dim Are As Double = 0, Ins As Boolean = False
                    For k = 0 To Lop.Count - 1
                        Dim A = Lop(k), B = Lop((k + 1) Mod Lop.Count)
                        Are += (A.X * B.Y - B.X * A.Y) / 2
                        If (A.Y > Seed.Y) <> (B.Y > Seed.Y) AndAlso Seed.X < A.X + (B.X - A.X) * (Seed.Y - A.Y) / (B.Y - A.Y) Then Ins = Not Ins
                    Next
                    If Ins AndAlso Are > 0 AndAlso Are < BstAre Then BstAre = Are : BstLop = Lop
                Next
            Next
            Dim RetCol As New DBObjectCollection()
            If BstLop Is Nothing Then Return RetCol
            ' 5. The face as a polyline, points in line with their neighbours left out
            Dim Pln As New Polyline()
            For k = 0 To BstLop.Count - 1
                Dim A = BstLop((k - 1 + BstLop.Count) Mod BstLop.Count), B = BstLop(k), C = BstLop((k + 1) Mod BstLop.Count)
                If Math.Abs((B - A).X * (C - B).Y - (B - A).Y * (C - B).X) <= 0.0000001 * (B - A).Length * (C - B).Length AndAlso (B - A).DotProduct(C - B) > 0 Then Continue For
                Pln.AddVertexAt(Pln.NumberOfVertices, B, 0, 0, 0)
            Next
            Pln.Closed = True
            RetCol.Add(Pln)
            Return RetCol
        End Function
        ''' <summary>
        ''' Runs a draw jig: samples until one sample is accepted (OK) or cancelled; a sample with no
        ''' change reads the next line. Each accepted sample is drawn once.
        ''' </summary>
        Public Function Drag(jig As DrawJig) As PromptResult
            Dim Pmt As New JigPrompts(Me)
            Do
                Select Case jig.StubSample(Pmt)
                    Case SamplerStatus.OK
                        jig.StubDraw()
                        Return New PromptResult(PromptStatus.OK, "")
                    Case SamplerStatus.Cancel
                        Return New PromptResult(PromptStatus.Cancel, "")
                End Select
                If Pmt.StubLastStatus = PromptStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel, "")
            Loop
        End Function
        ' The regeneration through the drawable overrules (RegenOverrule of FigLabInf). Editor.Regen hands
        ' each entity of the current space to the drawable overrules registered for its class (while
        ' overruling is on), with a WorldDraw whose geometry keeps what they draw: lines, arcs and texts,
        ' each with the true colour of the traits then; the host program prints it.
        ''' <summary>What the drawable overrules drew at the last regeneration: "type handle: item" (stand-in hook, read by the host).</summary>
        Public Shared ReadOnly StubRegenDrawn As New List(Of String)
        Friend Sub StubRegen()
            StubRegenDrawn.Clear()
            If Not Teigha.Runtime.Overrule.Overruling Then Return
            For Each Ent In m_Doc.Database.StubObjects().OfType(Of Entity)().Where(Function(e) Not e.IsErased AndAlso e.OwnerId = m_Doc.Database.CurrentSpaceId).ToList()
                For Each Reg In Teigha.Runtime.Overrule.StubRegistered().Where(Function(k) TypeOf k.Value Is Teigha.GraphicsInterface.DrawableOverrule AndAlso Ent.GetRXClass().IsDerivedFrom(k.Key)).ToList()
                    Dim WldDrw As New Teigha.GraphicsInterface.WorldDraw()
                    CType(Reg.Value, Teigha.GraphicsInterface.DrawableOverrule).WorldDraw(Ent, WldDrw)
                    StubRegenDrawn.AddRange(WldDrw.Geometry.StubDrawn.Select(Function(d) Ent.GetType().Name & " " & Ent.Handle.ToString() & ": " & d))
                Next
            Next
        End Sub
    End Class

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Partial Public Class JigPromptDistanceOptions
        Public Property Message As String = ""
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Partial Public Class JigPromptPointOptions
        Public Property Message As String = ""
        Public ReadOnly Property Keywords As New KeywordCollection()
        Public Property UserInputControls As UserInputControls
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Sub New()
        End Sub
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>The jig's prompts: each acquisition is one editor prompt (one line of input).</summary>
    Partial Public Class JigPrompts
        Private ReadOnly m_Edt As Editor
        Friend Sub New(edt As Editor)
            m_Edt = edt
        End Sub
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim Opt As New PromptDistanceOptions(options.Message)
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Return m_Edt.GetDistance(Opt)
        End Function
        ''' <summary>One point (or keyword) from one input line, as the editor's point prompt reads it.</summary>
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim Opt As New PromptPointOptions(options.Message)
            For Each KeyWrd As Keyword In options.Keywords
                Opt.Keywords.Add(KeyWrd.GlobalName, KeyWrd.LocalName, KeyWrd.DisplayName)
            Next
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Opt.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            Dim PntRes = m_Edt.GetPoint(Opt)
            StubLastStatus = PntRes.Status
            Return PntRes
        End Function
        ''' <summary>The status of the last acquisition (the jig ends when the input is cancelled).</summary>
        Friend StubLastStatus As PromptStatus = PromptStatus.OK
    End Class

    Partial Public MustInherit Class EntityJig
        Private ReadOnly m_Ent As Entity
        Protected Sub New(entity As Entity)
            m_Ent = entity
        End Sub
        Protected ReadOnly Property Entity As Entity
            Get
                Return m_Ent
            End Get
        End Property
        Protected MustOverride Function Update() As Boolean
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
    End Class

    ''' <summary>A jig that draws for itself: each input line is one cursor sample.</summary>
    Partial Public MustInherit Class DrawJig
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function WorldDraw(draw As WorldDraw) As Boolean
        ''' <summary>The last frame drawn (stand-in hook).</summary>
        Public Property StubLastDraw As WorldDraw
        Friend Function StubSample(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function
        Friend Sub StubDraw()
            StubLastDraw = New WorldDraw()
            WorldDraw(StubLastDraw)
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double = 100
        Public Property Width As Double = 100
        Public Property Target As Point3d
        Public Property ViewDirection As Vector3d = Vector3d.ZAxis
        Public Property ViewTwist As Double
    End Class
End Namespace
