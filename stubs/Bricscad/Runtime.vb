' Stand-in for the host's Teigha.Runtime namespace (extension start, command and Lisp
' attributes, the host's exception), written from what the plug-in calls.
' RXObject, RXClass and DisposableWrapper stand in another file.
Namespace Teigha.Runtime

    ''' <summary>A plug-in's start class: the host calls Initialize after loading, Terminate at close.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPaperSpace = 64
        NoOem = 256
        Undefined = 512
        InProgress = 1024
        Defun = 2048
        NoNewStack = 65536
        NoInternalLock = 131072
        DocReadLock = 524288
        DocExclusiveLock = 1048576
        Session = 2097152
        Interruptible = 4194304
        NoHistory = 8388608
        NoUndoMarker = 16777216
        NoBlockEditor = 33554432
        NoActionRecording = 67108864
        ActionMacro = 134217728
        NoInferConstraint = 1073741824
    End Enum

    ''' <summary>Marks a method as a command of the host's command line.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.New(Nothing, globalName, Nothing, CommandFlags.Modal)
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.New(Nothing, globalName, Nothing, flags)
        End Sub

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.New(groupName, globalName, Nothing, flags)
        End Sub

        Public Sub New(groupName As String, globalName As String, localizedNameId As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.LocalizedNameId = localizedNameId
            Me.Flags = flags
        End Sub

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property LocalizedNameId As String
        Public ReadOnly Property Flags As CommandFlags
    End Class

    ''' <summary>Marks a method as a function callable from Lisp: (name args...).</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

    ''' <summary>Type codes of values passed to and from Lisp.</summary>
    Public Enum LispDataType
        None = 5000
        [Double] = 5001
        Point2d = 5002
        Int16 = 5003
        Angle = 5004
        Text = 5005
        ObjectId = 5006
        SelectionSet = 5007
        Orientation = 5008
        Point3d = 5009
        Int32 = 5010
        Void = 5014
        ListBegin = 5016
        ListEnd = 5017
        DottedPair = 5018
        Nil = 5019
        T_atom = 5021
    End Enum

    ''' <summary>Outcome codes carried by the host's exception.</summary>
    Public Enum ErrorStatus
        OK = 0
        InvalidInput
        NullObjectId
        KeyNotFound
        WasErased
        DuplicateKey
        NotApplicable
        PointNotOnEntity
        UnknownHandle
        InvalidExtents
        NoDatabase
        DuplicateRecordName
    End Enum

    ''' <summary>The exception the host's API throws, carrying an ErrorStatus.</summary>
    Partial Public Class Exception
        Inherits System.Exception

        Public Sub New()
            Me.New(ErrorStatus.NotApplicable)
        End Sub

        Public Sub New(status As ErrorStatus)
            MyBase.New(status.ToString())
            Me.ErrorStatus = status
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            Me.ErrorStatus = status
        End Sub

        Public ReadOnly Property ErrorStatus As ErrorStatus
    End Class

    ''' <summary>The host's exception thrown for a failed ErrorStatus.</summary>
    Partial Public Class ErrorStatusException
        Inherits Exception

        Public Sub New(status As ErrorStatus)
            MyBase.New(status)
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(status, message)
        End Sub
    End Class

End Namespace
