' Stand-in for the BricsCAD host's Bricscad.ApplicationServices: the application with its one
' document, system variables and dialogs, and the menu groups of its COM object.
' Written from the plug-in's calls.
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput

Namespace Bricscad.ApplicationServices

    Partial Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property GlobalCommandName As String
        Public Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub
    End Class
    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    Partial Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class
    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Partial Public Class SystemVariableChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Name As String
        Public ReadOnly Property Changed As Boolean = True
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class
    Public Delegate Sub SystemVariableChangedEventHandler(sender As Object, e As SystemVariableChangedEventArgs)

    Partial Public Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' Does nothing here, so neither LockDocument overload locks anything; in the host,
        ''' disposing the lock releases the lock that LockDocument took on the document.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum DocumentLockMode
        NotLocked = 0
        AutoWrite = 1
        Read = 2
        ProtectedAutoWrite = 4
        Write = 8
        ExclusiveWrite = 16
    End Enum

    ''' <summary>The one drawing open in the stand-in, with its database and editor.</summary>
    Partial Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        ' An unsaved new drawing is named Drawing1.dwg in the user's documents folder.
        Friend Shared ReadOnly NewName As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Drawing1.dwg")
        Public Property Name As String = NewName
        Public ReadOnly Property UserData As New Hashtable()
        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event CommandCancelled As CommandEventHandler
        Public Event CommandFailed As CommandEventHandler
        Public Event BeginDocumentClose As EventHandler
        Friend Sub New()
            Database = New Database(True, False) With {.Filename = NewName}
            Editor = New Editor(Me)
        End Sub
        Public ReadOnly Property TransactionManager As Teigha.DatabaseServices.TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' Always False in this stub, whereas the host reports True for a drawing opened
                ' read-only.
                Return False
            End Get
        End Property
        Public ReadOnly Property CommandInProgress As String
            Get
                Return Application.StubCmdName
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
        Public Function LockDocument(lockMode As DocumentLockMode, globalCommandName As String, localCommandName As String, promptIfFails As Boolean) As DocumentLock
            Return New DocumentLock()
        End Function
        ''' <summary>The string is queued and read by the host program as the next input line(s).</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Editor.StubQueueInput(command)
        End Sub
        Public ReadOnly Property AcadDocument As Object
            Get
                ' Returns this Document itself, unlike the host, which gives its COM document
                ' object.
                Return Me
            End Get
        End Property
        Public Sub SendCommand(command As String)
            Editor.StubQueueInput(command)
        End Sub
        ''' <summary>Stand-in hook: the host program calls it before it runs a command.</summary>
        Public Sub RaiseCommandWillStart(globalName As String)
            Application.StubCmdName = globalName
            RaiseEvent CommandWillStart(Me, New CommandEventArgs(globalName))
        End Sub
        ''' <summary>Stand-in hook: the host program calls it after a command.</summary>
        Public Sub RaiseCommandEnded(globalName As String)
            RaiseEvent CommandEnded(Me, New CommandEventArgs(globalName))
            Application.StubCmdName = ""
            Editor.ClearImplied()
        End Sub
        ''' <summary>Raised when the drawing's pick-first (implied) selection changes.</summary>
        Public Event ImpliedSelectionChanged As EventHandler
        Friend Sub OnImpliedSelectionChanged()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Partial Public Class DocumentCollection
        Implements IEnumerable
        Private m_Doc As Document
        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentActivated As DocumentCollectionEventHandler
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                If m_Doc Is Nothing Then m_Doc = New Document()
                Return m_Doc
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                ' Fixed at one in this stub; the host counts every open drawing.
                Return 1
            End Get
        End Property
        Public Function GetDocument(db As Database) As Document
            If db Is MdiActiveDocument.Database Then Return m_Doc
            Return Nothing
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Document() {MdiActiveDocument}.GetEnumerator()
        End Function
        ''' <summary>Stand-in hook: starts a new empty drawing in place of the current one.</summary>
        Public Sub StubNewDocument()
            If m_Doc IsNot Nothing Then RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(m_Doc))
            m_Doc = New Document()
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(m_Doc))
            RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(m_Doc))
        End Sub
    End Class

    ''' <summary>The application: its documents, system variables, dialogs and COM object.</summary>
    Partial Public NotInheritable Class Application
        Private Shared ReadOnly m_Docs As New DocumentCollection()
        ''' <summary>
        ''' Apart from CMDNAMES, TEXTSIZE and CLAYER, which GetSystemVariable reads live, these are
        ''' fixed entries that only SetSystemVariable changes, while the host keeps many of them,
        ''' such as EXTMIN, VIEWCTR or DWGNAME, in step with the drawing and its view.
        ''' </summary>
        Private Shared ReadOnly m_SysVar As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"CMDNAMES", ""}, {"TEXTSIZE", 2.5}, {"OSMODE", 0}, {"CMDECHO", 1}, {"PDMODE", 0}, {"PDSIZE", 0.0},
            {"LUPREC", 4}, {"AUPREC", 4}, {"LUNITS", 2}, {"AUNITS", 0}, {"ANGBASE", 0.0}, {"ANGDIR", 0},
            {"CLAYER", "0"}, {"CTAB", "Model"}, {"TILEMODE", 1}, {"VIEWCTR", New Teigha.Geometry.Point3d(0, 0, 0)},
            {"VIEWSIZE", 100.0}, {"SCREENSIZE", New Teigha.Geometry.Point2d(800, 600)}, {"DWGPREFIX", IO.Path.GetDirectoryName(Document.NewName) & IO.Path.DirectorySeparatorChar}, {"DWGNAME", "Drawing1.dwg"},
            {"PRODUCT", "BricsCAD"}, {"_VERNUM", "23.1"}, {"ACADVER", "23.1 BricsCAD"}, {"PROGRAM", "bricscad"},
            {"INSUNITS", 6}, {"ELEVATION", 0.0}, {"THICKNESS", 0.0}, {"FILEDIA", 1}, {"PICKFIRST", 1}, {"ORTHOMODE", 0},
            {"SNAPMODE", 0}, {"GRIDMODE", 0}, {"DIMSCALE", 1.0}, {"LTSCALE", 1.0}, {"MEASUREMENT", 1}, {"PLINEWID", 0.0},
            {"HIGHLIGHT", 1}, {"LOCALE", "ENU"}, {"USERS1", ""}, {"USERS2", ""}, {"USERS3", ""}, {"USERS4", ""}, {"USERS5", ""}, {"LOGINNAME", Environment.UserName},
            {"USERI1", 0}, {"USERI2", 0}, {"USERR1", 0.0}, {"USERR2", 0.0}, {"EXTMIN", New Teigha.Geometry.Point3d(0, 0, 0)},
            {"EXTMAX", New Teigha.Geometry.Point3d(0, 0, 0)}, {"LASTPOINT", New Teigha.Geometry.Point3d(0, 0, 0)}, {"UCSXDIR", New Teigha.Geometry.Point3d(1, 0, 0)},
            {"CGEOCS", ""}, {"SNAPUNIT", New Teigha.Geometry.Point2d(0.5, 0.5)}, {"CECOLOR", "BYLAYER"}, {"CELTYPE", "BYLAYER"}, {"HPNAME", "SOLID"}, {"SHADEMODE", 0}, {"WORLDUCS", 1}, {"PERIMETER", 0.0}, {"AREA", 0.0}, {"FIELDDISPLAY", 1}, {"DELOBJ", 1}, {"OSNAPZ", 0}}
        Friend Shared StubCmdName As String = ""
        Public Shared Event SystemVariableChanged As SystemVariableChangedEventHandler
        Public Shared Event Idle As EventHandler
        Public Shared Event QuitWillStart As EventHandler

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return m_Docs
            End Get
        End Property
        Public Shared Function GetSystemVariable(name As String) As Object
            If name.Equals("CMDNAMES", StringComparison.OrdinalIgnoreCase) Then Return StubCmdName
            If name.Equals("TEXTSIZE", StringComparison.OrdinalIgnoreCase) Then Return m_Docs.MdiActiveDocument.Database.Textsize
            If name.Equals("CLAYER", StringComparison.OrdinalIgnoreCase) Then Return DirectCast(m_Docs.MdiActiveDocument.Database.Clayer.GetObject(OpenMode.ForRead), SymbolTableRecord).Name
            Dim Val As Object = Nothing
            If m_SysVar.TryGetValue(name, Val) Then Return Val
            Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
        End Function
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            Dim Db = m_Docs.MdiActiveDocument.Database
            If name.Equals("TEXTSIZE", StringComparison.OrdinalIgnoreCase) Then
                Db.Textsize = Convert.ToDouble(value)
            ElseIf name.Equals("CLAYER", StringComparison.OrdinalIgnoreCase) Then
                Dim LayTbl As LayerTable = Db.LayerTableId.GetObject(OpenMode.ForRead)
                Db.Clayer = LayTbl(CStr(value))
            Else
                m_SysVar(name) = value
            End If
            RaiseEvent SystemVariableChanged(Nothing, New SystemVariableChangedEventArgs(name.ToUpperInvariant()))
        End Sub
        Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return formToShow.ShowDialog()
        End Function
        Public Shared Function ShowModalDialog(owner As System.Windows.Forms.IWin32Window, formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return formToShow.ShowDialog(owner)
        End Function
        Public Shared Function ShowModalDialog(owner As System.Windows.Forms.IWin32Window, formToShow As System.Windows.Forms.Form, persist As Boolean) As System.Windows.Forms.DialogResult
            ' The persist argument is ignored here; the host uses it to keep and restore the
            ' dialog's size and position.
            Return formToShow.ShowDialog(owner)
        End Function
        Public Shared Sub ShowModelessDialog(formToShow As System.Windows.Forms.Form)
            formToShow.Show()
        End Sub
        Public Shared Sub ShowModelessDialog(owner As System.Windows.Forms.IWin32Window, formToShow As System.Windows.Forms.Form)
            formToShow.Show(owner)
        End Sub
        Public Shared Sub ShowAlertDialog(message As String)
            ' Writes the message to the console instead of showing the host's alert box.
            Console.WriteLine(message)
        End Sub
        Public Shared ReadOnly Property MainWindow As StubWindow
            Get
                Return StubWindow.Main
            End Get
        End Property
        Public Shared ReadOnly Property Version As Version
            Get
                Return New Version(23, 1)
            End Get
        End Property
        ''' <summary>
        ''' Empty in this stub; the host redraws its display here.
        ''' </summary>
        Public Shared Sub UpdateScreen()
        End Sub
        ''' <summary>The COM application: only its menu groups are used.</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return StubComApp.Instance
            End Get
        End Property
        ' Model space linetype scaling (GenLegends.LtypeLegend reads it): on, as in a new drawing.
        Shared Sub New()
            m_SysVar("MSLTSCALE") = 1
        End Sub
        ''' <summary>Whether the text window with the command history is shown.</summary>
        Public Shared Property DisplayTextScreen As Boolean
    End Class

    ''' <summary>The host's main window: a handle for dialogs to be owned by (none here).</summary>
    Partial Public Class StubWindow
        Implements System.Windows.Forms.IWin32Window
        Friend Shared ReadOnly Main As New StubWindow()
        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                ' Zero here, where the host gives the handle of its main window.
                Return IntPtr.Zero
            End Get
        End Property
        Public Property Text As String = "BricsCAD"
        Public Function GetLocation() As System.Drawing.Point
            Return New System.Drawing.Point(0, 0)
        End Function
        Public Function GetSize() As System.Drawing.Size
            Return New System.Drawing.Size(1280, 1024)
        End Function
    End Class

    Partial Public Class StubComApp
        Friend Shared ReadOnly Instance As New StubComApp()
        Public ReadOnly Property MenuGroups As New StubMenuGroups()
        Public ReadOnly Property Version As String = "23.1"
    End Class

    Partial Public Class StubMenuGroup
        Public Property Name As String
        Public Property MenuFileName As String
    End Class

    ''' <summary>The loaded menu groups; Load reads the group name from a .cui file's XML.</summary>
    Partial Public Class StubMenuGroups
        Implements IEnumerable
        Private ReadOnly m_Lst As New List(Of StubMenuGroup)
        Public ReadOnly Property Count As Integer
            Get
                Return m_Lst.Count
            End Get
        End Property
        Public Function Item(index As Object) As StubMenuGroup
            If TypeOf index Is String Then Return m_Lst.First(Function(g) g.Name.Equals(CStr(index), StringComparison.OrdinalIgnoreCase))
            Return m_Lst(CInt(index))
        End Function
        Public Function Load(menuFileName As String) As StubMenuGroup
            Dim FilNam = menuFileName.Replace("\", IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(FilNam) Then Throw New IO.FileNotFoundException("Menu file not found", menuFileName)
            Dim XmlDoc = System.Xml.Linq.XDocument.Load(FilNam)
            Dim GrpNam = XmlDoc.Descendants().Where(Function(e) e.Name.LocalName = "Name").Select(Function(e) e.Value).FirstOrDefault()
            If String.IsNullOrEmpty(GrpNam) Then Throw New IO.InvalidDataException("No menu group name in " & menuFileName)
            Dim Grp As New StubMenuGroup With {.Name = GrpNam, .MenuFileName = menuFileName}
            m_Lst.Add(Grp)
            Return Grp
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Lst.GetEnumerator()
        End Function
    End Class

End Namespace
