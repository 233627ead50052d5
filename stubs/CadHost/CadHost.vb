' Stand-in for BricsCAD's command line: `mono CadHost.exe <plug-in dll>` loads the plug-in as
' NETLOAD does, runs its Initialize, then reads lines from standard input: a command name runs
' that <CommandMethod>, a line (name args...) calls that <LispFunction>; after each one it prints
' what was added, changed or erased in the drawing, and what the drawable overrules drew if it regenerated.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices

Public Module HostMain

    ''' <summary>
    ''' Numbers are parsed and printed with the invariant culture, so "2.5" is read and written the
    ''' same way whatever the machine's locale is.
    ''' </summary>
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Command and Lisp names are matched ignoring case. If two methods claim the same name, the
    ''' first one LoadPlugin finds keeps it and the other is ignored without a message.
    ''' </summary>
    Private ReadOnly CmdMap As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly LspMap As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds one shared object per declaring class. Fields set by one command are therefore still
    ''' there for the next command or Lisp call of the same class.
    ''' </summary>
    Private ReadOnly InsMap As New Dictionary(Of Type, Object)
    ''' <summary>
    ''' Start classes are kept in load order, so RunHost can call Terminate on each of them once
    ''' input ends.
    ''' </summary>
    Private ReadOnly ExtApps As New List(Of IExtensionApplication)

    ' Changes of the running command: key (handle) -> kind ("added", "changed", "erased"; "gone" made and erased, not printed) and object, in order of first report.
    Private ReadOnly ChgKey As New List(Of String)
    ''' <summary>
    ''' Each value pairs the kind of change (Key) with the object last reported for it (Value),
    ''' keyed by the same string that ChgKey keeps in order.
    ''' </summary>
    Private ReadOnly ChgMap As New Dictionary(Of String, KeyValuePair(Of String, DBObject))
    ''' <summary>
    ''' This is the database whose three events are currently hooked. BeginWatch swaps the handlers
    ''' when another drawing becomes active.
    ''' </summary>
    Private Watched As Database

#Region "Start"

    <STAThread>
    Public Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono CadHost.exe <plug-in dll>")
            ' Exit code 2 means the command line was wrong; both other paths return 0.
            Return 2
        End If
        ' The host program is native: a plug-in sees no entry assembly (My.Application.Info then
        ' describes the plug-in itself). Running the command line in a second application domain
        ' gives the same view.
        If AppDomain.CurrentDomain.IsDefaultAppDomain() Then
            Dim CadDom As AppDomain = AppDomain.CreateDomain("BricsCAD", Nothing, AppDomain.CurrentDomain.SetupInformation)
            ' DoCallBack's delegate takes no arguments, so the plug-in path travels as domain
            ' data. It is made absolute here, against the default domain's current directory.
            CadDom.SetData("PlugIn", Path.GetFullPath(args(0)))
            CadDom.DoCallBack(AddressOf RunHost)
            ' Flushes anything the second domain left buffered before the process exits.
            Console.Out.Flush()
            Return 0
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The resolver is hooked first, then the plug-in is loaded and the command loop runs until
    ''' input ends. Each start class is then terminated, and one failing Terminate does not stop the
    ''' others.
    ''' </summary>
    Private Sub RunHost()
        ' The resolver must be in place before LoadPlugin, because GetTypes and Initialize are
        ' what trigger the plug-in's references to load.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLoaded
        LoadPlugin(CStr(AppDomain.CurrentDomain.GetData("PlugIn")))
        RunLoop()
        For Each App In ExtApps
            Try
                App.Terminate()
            Catch ex As System.Exception
                PrintError("Terminate", ex)
            End Try
        Next
        Console.Out.Flush()
    End Sub

    ' A plug-in binds to the stand-in assembly already loaded here (by simple name), never to a second copy.
    Private Function ResolveLoaded(sender As Object, e As ResolveEventArgs) As Assembly
        ' Only the simple name is compared, with version, culture and key ignored, so a plug-in
        ' built against another version still binds to the copy already loaded.
        Dim ReqNam As String = New AssemblyName(e.Name).Name
        For Each Asm In AppDomain.CurrentDomain.GetAssemblies()
            If String.Equals(Asm.GetName().Name, ReqNam, StringComparison.OrdinalIgnoreCase) Then Return Asm
        Next
        ' Fallback: look for "<name>.dll" next to the assembly that asked for it. An empty
        ' Location skips this step.
        If e.RequestingAssembly IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.RequestingAssembly.Location) Then
            Dim Cand As String = Path.Combine(Path.GetDirectoryName(e.RequestingAssembly.Location), ReqNam & ".dll")
            If File.Exists(Cand) Then Return Assembly.LoadFrom(Cand)
        End If
        Return Nothing
    End Function

    Private Sub LoadPlugin(DllPth As String)
        ' The stand-in is loaded first, so the plug-in's reference finds it.
        Dim StbAsm As Assembly = GetType(IExtensionApplication).Assembly
        Dim PlgAsm As Assembly = Assembly.LoadFrom(DllPth)
        Dim Types As Type()
        Try
            ' When some types fail to load, the exception still carries the ones that loaded, with
            ' Nothing in the failed slots. Those loaded types are kept, and each distinct loader
            ' message is printed once.
            Types = PlgAsm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            Types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            For Each LdrEx In ex.LoaderExceptions.Where(Function(x) x IsNot Nothing).Select(Function(x) x.Message).Distinct()
                Console.WriteLine("; load warning: " & LdrEx)
            Next
        End Try

        For Each Typ In Types
            Dim Mths As MethodInfo()
            Try
                ' Private and shared methods count too. DeclaredOnly keeps an inherited method
                ' from being found again under each derived class.
                Mths = Typ.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Catch ex As System.Exception
                Continue For
            End Try
            For Each Mth In Mths
                Try
                    ' A method may carry several attributes, and each name is registered. The
                    ' False argument means attributes on overridden base methods are not
                    ' inherited.
                    For Each Att As CommandMethodAttribute In Mth.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        If Not CmdMap.ContainsKey(Att.GlobalName) Then CmdMap(Att.GlobalName) = Mth
                    Next
                    For Each Att As LispFunctionAttribute In Mth.GetCustomAttributes(GetType(LispFunctionAttribute), False)
                        If Not LspMap.ContainsKey(Att.GlobalName) Then LspMap(Att.GlobalName) = Mth
                    Next
                Catch ex As System.Exception
                    Console.WriteLine("; cannot read attributes of " & Typ.FullName & "." & Mth.Name & ": " & ex.Message)
                End Try
            Next
        Next

        ' As NETLOAD: each start class is created and initialized.
        For Each Typ In Types.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t))
            Try
                ' Activator needs a public parameterless constructor. The app is added before
                ' Initialize, so Terminate is still called on it even if Initialize throws.
                Dim App As IExtensionApplication = CType(Activator.CreateInstance(Typ), IExtensionApplication)
                ExtApps.Add(App)
                App.Initialize()
            Catch ex As System.Exception
                PrintError("Initialize of " & Typ.FullName, ex)
            End Try
        Next
        ' The counts are of registered names, so one method with two command attributes counts
        ' twice.
        Console.WriteLine("; loaded " & Path.GetFileName(DllPth) & ": " & CmdMap.Count & " commands, " & LspMap.Count & " Lisp functions")
    End Sub

#End Region

#Region "Command line"

    Private Sub RunLoop()
        Do
            Console.Write("Command: ")
            Console.Out.Flush()
            ' Nothing from StubReadLine means input has ended, and that ends the loop.
            Dim Lin As String = Bricscad.EditorInput.Editor.StubReadLine()
            If Lin Is Nothing Then
                Console.WriteLine()
                Exit Do
            End If
            ' When input comes from a file or pipe it is not echoed by the console, so the line is
            ' written after the prompt to keep the transcript readable.
            If Console.IsInputRedirected Then Console.WriteLine(Lin)
            Lin = Lin.Trim()
            If Lin.Length = 0 Then Continue Do
            ' A leading "(" chooses a Lisp call. Anything else is taken as a command name.
            If Lin.StartsWith("(") Then
                RunLisp(Lin)
            Else
                RunCommand(Lin)
            End If
        Loop
    End Sub

    Private Sub RunCommand(Lin As String)
        ' Prefixes of the command line: ' transparent, _ untranslated, . built-in.
        Dim CmdNam As String = Lin.TrimStart("'"c, "_"c, "."c)
        Dim Mth As MethodInfo = Nothing
        If Not CmdMap.TryGetValue(CmdNam, Mth) Then
            Console.WriteLine("Unknown command """ & CmdNam.ToUpperInvariant() & """.  Press F1 for help.")
            Return
        End If
        Dim GlbNam As String = CmdNam.ToUpperInvariant()
        Dim Doc As Document = Nothing
        ' The report is reset before the command runs, so only this command's changes are printed.
        BeginWatch()
        Try
            Doc = Application.DocumentManager.MdiActiveDocument
            ' The document is taken before Invoke, so CommandEnded goes to the same document that
            ' got CommandWillStart. If reading the active document throws, Doc stays Nothing and
            ' neither event is raised.
            If Doc IsNot Nothing Then Doc.RaiseCommandWillStart(GlbNam)
            ' Commands are invoked with no arguments. A command method that declares parameters
            ' makes Invoke throw TargetParameterCountException, which PrintError reports.
            Mth.Invoke(InstanceFor(Mth), Nothing)
        Catch ex As System.Exception
            PrintError(GlbNam, ex)
        Finally
            ' CommandEnded is raised even when the command failed. Its own Try keeps an exception
            ' there from skipping PrintChanges.
            Try
                If Doc IsNot Nothing Then Doc.RaiseCommandEnded(GlbNam)
            Catch ex As System.Exception
                PrintError("CommandEnded of " & GlbNam, ex)
            End Try
        End Try
        PrintChanges()
    End Sub

    ''' <summary>
    ''' Only the first complete item on the line is read, so "(foo 1) rest" calls foo with 1 and the
    ''' rest is ignored.
    ''' </summary>
    Private Sub RunLisp(Lin As String)
        Dim Pos As Integer = 0
        Dim Lst As Object
        Try
            Lst = ParseItem(Lin, Pos)
        Catch ex As System.Exception
            Console.WriteLine("; error: " & ex.Message)
            Return
        End Try
        Dim Itms As List(Of Object) = TryCast(Lst, List(Of Object))
        ' "()" gives an empty list, and "(1 2)" starts with a number rather than a symbol, so both
        ' are rejected here.
        If Itms Is Nothing OrElse Itms.Count = 0 OrElse Not TypeOf Itms(0) Is LspSym Then
            Console.WriteLine("; error: bad function: " & Lin)
            Return
        End If
        Dim FunNam As String = CType(Itms(0), LspSym).Name
        Dim Mth As MethodInfo = Nothing
        If Not LspMap.TryGetValue(FunNam, Mth) Then
            Console.WriteLine("; error: no function definition: " & FunNam.ToUpperInvariant())
            Return
        End If
        Dim ArgBuf As ResultBuffer = Nothing
        Try
            Dim Vals As New List(Of TypedValue)
            For i As Integer = 1 To Itms.Count - 1
                AddTyped(Vals, Itms(i))
            Next
            ' With no arguments the function gets Nothing rather than an empty buffer.
            If Vals.Count > 0 Then ArgBuf = New ResultBuffer(Vals.ToArray())
        Catch ex As System.Exception
            Console.WriteLine("; error: " & ex.Message)
            Return
        End Try
        BeginWatch()
        Try
            ' A function declaring no parameters is called without arguments. Otherwise its single
            ' parameter receives the buffer, or Nothing when there were no arguments.
            Dim Ret As Object = Mth.Invoke(InstanceFor(Mth), If(Mth.GetParameters().Length = 0, Nothing, New Object() {ArgBuf}))
            Console.WriteLine(FormatResult(Ret))
        Catch ex As System.Exception
            PrintError(FunNam, ex)
        End Try
        PrintChanges()
    End Sub

    ' One instance per class for instance methods, created on first use.
    Private Function InstanceFor(Mth As MethodInfo) As Object
        ' A shared method needs no target object.
        If Mth.IsStatic Then Return Nothing
        Dim Ins As Object = Nothing
        If Not InsMap.TryGetValue(Mth.DeclaringType, Ins) Then
            ' The True argument allows a non-public parameterless constructor.
            Ins = Activator.CreateInstance(Mth.DeclaringType, True)
            InsMap(Mth.DeclaringType) = Ins
        End If
        Return Ins
    End Function

    Private Sub PrintError(Where As String, ex As System.Exception)
        ' An exception thrown inside an invoked method arrives wrapped in
        ' TargetInvocationException. The wrapper is dropped, so the message names the plug-in's
        ' own exception and its inner one.
        If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
            Dim Inr As System.Exception = ex.InnerException
            Console.WriteLine("; error in " & Where & ": " & Inr.GetType().FullName & ": " & Inr.Message)
            If Inr.InnerException IsNot Nothing Then Console.WriteLine(";   inner: " & Inr.InnerException.GetType().FullName & ": " & Inr.InnerException.Message)
            ' The plug-in's frames only, down to the host's Invoke.
            For Each Frm In If(Inr.StackTrace, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If Frm.Contains("System.Reflection.") Then Exit For
                Console.WriteLine(Frm.TrimEnd())
            Next
        Else
            Console.WriteLine("; error in " & Where & ": " & ex.GetType().FullName & ": " & ex.Message)
            If ex.InnerException IsNot Nothing Then Console.WriteLine(";   inner: " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
        End If
    End Sub

#End Region

#Region "Lisp values"

    ''' <summary>
    ''' Marks a bare token, so that the symbol foo is kept apart from the string "foo".
    ''' </summary>
    Private Class LspSym
        Public Name As String
        Public Sub New(Nam As String)
            Name = Nam
        End Sub
    End Class

    ' Reads one item at Pos: a list (...), a string "...", a number or a symbol.
    Private Function ParseItem(Txt As String, ByRef Pos As Integer) As Object
        ' This is recursive: each item leaves Pos just past its end. For example, (add 1 2.5 "a")
        ' gives a list of symbol add, Short 1, Double 2.5 and String "a". The error messages copy
        ' the host's wording.
        SkipBlanks(Txt, Pos)
        If Pos >= Txt.Length Then Throw New FormatException("malformed list on input")
        Dim Chr As Char = Txt(Pos)
        If Chr = "("c Then
            Pos += 1
            Dim Lst As New List(Of Object)
            Do
                SkipBlanks(Txt, Pos)
                If Pos >= Txt.Length Then Throw New FormatException("malformed list on input")
                If Txt(Pos) = ")"c Then
                    Pos += 1
                    Return Lst
                End If
                Lst.Add(ParseItem(Txt, Pos))
            Loop
        ElseIf Chr = """"c Then
            Pos += 1
            Dim Sb As New StringBuilder
            Do
                If Pos >= Txt.Length Then Throw New FormatException("malformed string on input")
                Dim C As Char = Txt(Pos)
                Pos += 1
                If C = """"c Then Exit Do
                ' Escapes: \n, \t and \r give line feed, tab and carriage return, and \e gives the
                ' escape character. Any other escaped character stands for itself, so \\ gives \
                ' and \" gives a quote.
                If C = "\"c AndAlso Pos < Txt.Length Then
                    Dim N As Char = Txt(Pos)
                    Pos += 1
                    Select Case N
                        Case "n"c : Sb.Append(vbLf)
                        Case "t"c : Sb.Append(vbTab)
                        Case "r"c : Sb.Append(vbCr)
                        Case "e"c : Sb.Append(ChrW(27))
                        Case Else : Sb.Append(N)
                    End Select
                Else
                    Sb.Append(C)
                End If
            Loop
            Return Sb.ToString()
        ElseIf Chr = "'"c Then
            ' A quoted item is taken as it stands.
            Pos += 1
            Return ParseItem(Txt, Pos)
        ElseIf Chr = ")"c Then
            Throw New FormatException("extra right paren on input")
        Else
            Dim Beg As Integer = Pos
            ' A token ends at white space, a parenthesis or a double quote. An apostrophe inside a
            ' token stays part of it.
            While Pos < Txt.Length AndAlso Not Char.IsWhiteSpace(Txt(Pos)) AndAlso Txt(Pos) <> "("c AndAlso Txt(Pos) <> ")"c AndAlso Txt(Pos) <> """"c
                Pos += 1
            End While
            Dim Tok As String = Txt.Substring(Beg, Pos - Beg)
            Dim LngVal As Long
            ' Whole numbers take the narrowest type: 100 is a Short, 40000 an Integer, and
            ' 3000000000 a Double. Signs are the only extra allowed, so "1e3" and "1.5" fail here
            ' and fall to the Double parse.
            If Long.TryParse(Tok, NumberStyles.AllowLeadingSign, Inv, LngVal) Then
                If LngVal >= Short.MinValue AndAlso LngVal <= Short.MaxValue Then Return CShort(LngVal)
                If LngVal >= Integer.MinValue AndAlso LngVal <= Integer.MaxValue Then Return CInt(LngVal)
                Return CDbl(LngVal)
            End If
            Dim DblVal As Double
            ' NumberStyles.Float allows a decimal point and an exponent but no thousands
            ' separator, so "1e3" gives 1000.0 while "1,000" becomes a symbol.
            If Double.TryParse(Tok, NumberStyles.Float, Inv, DblVal) Then Return DblVal
            ' Every other token, including nil and T, becomes a symbol. ToTypedValue decides what
            ' a symbol means.
            Return New LspSym(Tok)
        End If
    End Function

    Private Sub SkipBlanks(Txt As String, ByRef Pos As Integer)
        While Pos < Txt.Length AndAlso Char.IsWhiteSpace(Txt(Pos))
            Pos += 1
        End While
    End Sub

    ' A list that is not a point goes as ListBegin, its items, ListEnd.
    Private Sub AddTyped(Vals As List(Of TypedValue), Itm As Object)
        Dim Val As TypedValue = ToTypedValue(Itm)
        Vals.Add(Val)
        ' Only values that open a list are followed by their items. For example, (a "b" c) gives
        ' ListBegin, Nil, Text "b", Nil, ListEnd.
        If Val.TypeCode <> CInt(LispDataType.ListBegin) Then Return
        For Each SubItm In CType(Itm, List(Of Object))
            AddTyped(Vals, SubItm)
        Next
        Vals.Add(New TypedValue(CInt(LispDataType.ListEnd), Nothing))
    End Sub

    Private Function ToTypedValue(Itm As Object) As TypedValue
        If TypeOf Itm Is String Then Return New TypedValue(CInt(LispDataType.Text), Itm)
        If TypeOf Itm Is Short Then Return New TypedValue(CInt(LispDataType.Int16), Itm)
        If TypeOf Itm Is Integer Then Return New TypedValue(CInt(LispDataType.Int32), Itm)
        If TypeOf Itm Is Double Then Return New TypedValue(CInt(LispDataType.Double), Itm)
        If TypeOf Itm Is LspSym Then
            ' T is the true atom; any other (unbound) symbol evaluates to nil.
            If String.Equals(CType(Itm, LspSym).Name, "T", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(CInt(LispDataType.T_atom), Nothing)
            Return New TypedValue(CInt(LispDataType.Nil), Nothing)
        End If
        Dim Lst As List(Of Object) = TryCast(Itm, List(Of Object))
        ' Two or three numbers always make a point, with Z set to 0 for two. So (1 2) is passed as
        ' Point3d(1, 2, 0) and never as a list of two numbers.
        If Lst IsNot Nothing AndAlso (Lst.Count = 2 OrElse Lst.Count = 3) AndAlso Lst.All(Function(v) TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Double) Then
            Dim Crd As Double() = Lst.Select(Function(v) Convert.ToDouble(v, Inv)).ToArray()
            Return New TypedValue(CInt(LispDataType.Point3d), New Teigha.Geometry.Point3d(Crd(0), Crd(1), If(Crd.Length = 3, Crd(2), 0.0)))
        End If
        ' An empty list means nil, as in Lisp.
        If Lst IsNot Nothing AndAlso Lst.Count = 0 Then Return New TypedValue(CInt(LispDataType.Nil), Nothing)
        Return New TypedValue(CInt(LispDataType.ListBegin), Nothing)
    End Function

    ''' <summary>
    ''' Nothing prints nil. A buffer's values are printed one by one: one value prints bare, and
    ''' several are joined by spaces inside parentheses. For example, Short 5 and Text "a" give (5
    ''' "a"). The Replace calls drop the space that the "(" and ")" markers would leave inside
    ''' parentheses.
    ''' </summary>
    Private Function FormatResult(Ret As Object) As String
        If Ret Is Nothing Then Return "nil"
        Dim Buf As ResultBuffer = TryCast(Ret, ResultBuffer)
        If Buf IsNot Nothing Then
            Dim Vals As New List(Of String)
            For Each Val As TypedValue In Buf.AsArray()
                Vals.Add(FormatTyped(Val))
            Next
            If Vals.Count = 0 Then Return "nil"
            If Vals.Count = 1 Then Return Vals(0)
            Return ("(" & String.Join(" ", Vals) & ")").Replace("( ", "(").Replace(" )", ")")
        End If
        If TypeOf Ret Is TypedValue Then Return FormatTyped(CType(Ret, TypedValue))
        Return FormatValue(Ret)
    End Function

    Private Function FormatTyped(Val As TypedValue) As String
        ' TypeCode is compared as an integer against the LispDataType codes. Marker codes print as
        ' Lisp punctuation, and every other code prints its value.
        Select Case CInt(Val.TypeCode)
            Case LispDataType.T_atom : Return "T"
            Case LispDataType.Nil, LispDataType.None, LispDataType.Void : Return "nil"
            Case LispDataType.ListBegin : Return "("
            Case LispDataType.ListEnd : Return ")"
            Case LispDataType.DottedPair : Return "."
            Case Else : Return FormatValue(Val.Value)
        End Select
    End Function

    Private Function FormatValue(Val As Object) As String
        If Val Is Nothing Then Return "nil"
        ' Backslashes and quotes are escaped again, in the form ParseItem reads them.
        If TypeOf Val Is String Then Return """" & CStr(Val).Replace("\", "\\").Replace("""", "\""") & """"
        If TypeOf Val Is Boolean Then Return If(CBool(Val), "T", "nil")
        ' The "R" round-trip format prints enough digits that reading the text back gives the same
        ' Double.
        If TypeOf Val Is Double Then Return CDbl(Val).ToString("R", Inv)
        If TypeOf Val Is Teigha.Geometry.Point3d Then
            Dim P As Teigha.Geometry.Point3d = CType(Val, Teigha.Geometry.Point3d)
            Return "(" & P.X.ToString("R", Inv) & " " & P.Y.ToString("R", Inv) & " " & P.Z.ToString("R", Inv) & ")"
        End If
        ' Remaining values, such as Short and Integer, use their invariant text form.
        Return Convert.ToString(Val, Inv)
    End Function

#End Region

#Region "Drawing changes"

    ' Watches the active drawing (again if another one became active) and clears the last report.
    Private Sub BeginWatch()
        ' The report is cleared before the early return below, so every command starts with an
        ' empty report.
        ChgKey.Clear()
        ChgMap.Clear()
        Dim Db As Database = Nothing
        Try
            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            If Doc IsNot Nothing Then Db = Doc.Database
        Catch ex As System.Exception
            Db = Nothing
        End Try
        ' If the drawing is unchanged, its handlers are already attached. Adding them again would
        ' note each event twice, and a second erase would turn a made-and-erased "gone" back into
        ' "erased".
        If Db Is Watched Then Return
        If Watched IsNot Nothing Then
            RemoveHandler Watched.ObjectAppended, AddressOf OnAppended
            RemoveHandler Watched.ObjectModified, AddressOf OnModified
            RemoveHandler Watched.ObjectErased, AddressOf OnErased
        End If
        Watched = Db
        If Db IsNot Nothing Then
            AddHandler Db.ObjectAppended, AddressOf OnAppended
            AddHandler Db.ObjectModified, AddressOf OnModified
            AddHandler Db.ObjectErased, AddressOf OnErased
        End If
    End Sub

    Private Function KeyOf(Obj As DBObject) As String
        Try
            ' The handle is the key, so reports of the same object from different events merge. If
            ' reading the handle throws, the object's identity hash prefixed with # is used
            ' instead.
            Return Obj.Handle.ToString()
        Catch ex As System.Exception
            Return "#" & System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj).ToString(Inv)
        End Try
    End Function

    ''' <summary>
    ''' The first report of an object sets its place in the printed order. Later reports only update
    ''' its kind, as the cases below show. For example, added then changed stays added, erased then
    ''' unerased becomes changed, and added, erased then unerased becomes added again.
    ''' </summary>
    Private Sub Note(Obj As DBObject, Kind As String)
        If Obj Is Nothing Then Return
        Dim Key As String = KeyOf(Obj)
        Dim Old As KeyValuePair(Of String, DBObject) = Nothing
        If Not ChgMap.TryGetValue(Key, Old) Then
            ChgKey.Add(Key)
            ChgMap(Key) = New KeyValuePair(Of String, DBObject)(If(Kind = "unerased", "changed", Kind), Obj)
            Return
        End If
        Select Case Kind
            Case "changed"
                ' Added, or erased, stays so; only the object is refreshed.
                ChgMap(Key) = New KeyValuePair(Of String, DBObject)(Old.Key, Obj)
            Case "erased"
                ' Made and erased in the same command: nothing is left in the drawing ("gone", not printed).
                ChgMap(Key) = New KeyValuePair(Of String, DBObject)(If(Old.Key = "added", "gone", "erased"), Obj)
            Case "unerased"
                ' Brought back in the same command: as it was before the erase.
                ChgMap(Key) = New KeyValuePair(Of String, DBObject)(If(Old.Key = "gone", "added", If(Old.Key = "erased", "changed", Old.Key)), Obj)
            Case Else
                ' This covers a repeated "added", which overwrites whatever kind was noted before.
                ChgMap(Key) = New KeyValuePair(Of String, DBObject)(Kind, Obj)
        End Select
    End Sub

    Private Sub OnAppended(sender As Object, e As ObjectEventArgs)
        Note(e.DBObject, "added")
    End Sub

    Private Sub OnModified(sender As Object, e As ObjectEventArgs)
        Note(e.DBObject, "changed")
    End Sub

    Private Sub OnErased(sender As Object, e As ObjectErasedEventArgs)
        ' An unerase brings the object back: reported as changed (as added when made in the same command).
        Note(e.DBObject, If(e.Erased, "erased", "unerased"))
    End Sub

    ''' <summary>
    ''' Each line reads: kind, class name, key, the layer for entities, then after a colon the
    ''' object's own text. Clearing afterwards keeps one command's report out of the next one.
    ''' </summary>
    Private Sub PrintChanges()
        For Each Key In ChgKey
            Dim Ent As KeyValuePair(Of String, DBObject) = ChgMap(Key)
            ' An object made and erased within the command left nothing in the drawing, so it is
            ' not reported.
            If Ent.Key = "gone" Then Continue For
            Dim Obj As DBObject = Ent.Value
            Dim Lin As New StringBuilder
            Lin.Append(Ent.Key).Append(" "c).Append(Obj.GetType().Name).Append(" "c).Append(Key)
            If TypeOf Obj Is Entity Then
                Dim LayNam As String
                Try
                    ' If reading Layer throws, "?" is printed instead, so one object cannot stop
                    ' the rest of the report.
                    LayNam = CType(Obj, Entity).Layer
                Catch ex As System.Exception
                    LayNam = "?"
                End Try
                Lin.Append(" layer ").Append(LayNam)
            End If
            Dim Geo As String
            Try
                ' If ToString throws, its message is printed in parentheses in place of the text.
                Geo = Obj.ToString()
            Catch ex As System.Exception
                Geo = "(" & ex.Message & ")"
            End Try
            Lin.Append(": ").Append(Geo)
            Console.WriteLine(Lin.ToString())
        Next
        ChgKey.Clear()
        ChgMap.Clear()
        ' What the drawable overrules drew when the command regenerated the drawing.
        For Each DrwStr In Bricscad.EditorInput.Editor.StubRegenDrawn
            Console.WriteLine("drawn " & DrwStr)
        Next
        ' The drawn list is emptied so the next command prints only what it regenerated itself.
        Bricscad.EditorInput.Editor.StubRegenDrawn.Clear()
    End Sub

#End Region

End Module
