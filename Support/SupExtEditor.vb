Imports System.Runtime.CompilerServices
Imports System.Globalization
Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BrxApp = Bricscad.ApplicationServices.Application

''' <summary>
''' The active editor, document and spaces, command line messages, help, progress, temporary
''' drawing (vectors), zooming and the host's drawing and product settings.
''' </summary>
Public Module SupExtEditor

#Region "Types"

    ''' <summary>The CAD products the plug-in runs in.</summary>
    Public Enum ProductEnum
        AutoCAD = 0
        BricsCAD = 1
        IntelliCAD = 2
    End Enum

    ''' <summary>Colour numbers (ACI) for the temporary vectors.</summary>
    Public Enum DrawColor
        ByBlock = 0
        Red = 1
        Yellow = 2
        Green = 3
        Cyan = 4
        Blue = 5
        Magenta = 6
        White = 7
        Gray = 8
        LightGray = 9
        Orange = 30
        Brown = 32
    End Enum

    ''' <summary>A label text and the point it stands at.</summary>
    Public Structure PntLabType
        Public LabStr As String
        Public PntLoc As Point3d
        Public Sub New(TxtStr As String, TxtLoc As Point3d)
            LabStr = TxtStr
            PntLoc = TxtLoc
        End Sub
        Public Overrides Function ToString() As String
            Return LabStr & " @ " & PntLoc.ToString()
        End Function
    End Structure

#End Region

#Region "Active Objects"

    ''' <summary>The editor of the active document.</summary>
    Public ReadOnly Property ActEdt As Editor
        Get
            Return BrxApp.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    ''' <summary>The active document.</summary>
    Public ReadOnly Property ActDoc As Document
        Get
            Return BrxApp.DocumentManager.MdiActiveDocument
        End Get
    End Property

    ''' <summary>The innermost open transaction of the active drawing (Nothing if none).</summary>
    Public ReadOnly Property ActTrn As Transaction
        Get
            Return ActDoc.Database.TransactionManager.TopTransaction
        End Get
    End Property

    ''' <summary>The current space (model or paper) of the active drawing, open for write.</summary>
    Public ReadOnly Property ActSpc As BlockTableRecord
        Get
            Dim CurDbs As Database = ActDoc.Database
            Return CurDbs.TransactionManager.GetObject(CurDbs.CurrentSpaceId, OpenMode.ForWrite)
        End Get
    End Property

    ''' <summary>Model space of the active drawing, open for write.</summary>
    Public ReadOnly Property ActMod As BlockTableRecord
        Get
            Return SupExtDatabase.ModelSpace(ActDoc.Database, OpenMode.ForWrite)
        End Get
    End Property

    ' Transactions started by TransPush, ended by TransPop.
    Private ReadOnly TrnStk As New Stack(Of Transaction)

    ''' <summary>Starts a transaction on the editor's drawing, for code that opens ids directly.</summary>
    <Extension>
    Public Sub TransPush(ActEdt As Editor)
        TrnStk.Push(ActEdt.Document.Database.TransactionManager.StartTransaction())
    End Sub

    ''' <summary>Commits and ends the transaction of the last TransPush.</summary>
    <Extension>
    Public Sub TransPop(ActEdt As Editor)
        If TrnStk.Count = 0 Then Return
        Using CurTrn As Transaction = TrnStk.Pop()
            CurTrn.Commit()
        End Using
    End Sub

#End Region

#Region "System Variables"

    ' A host variable, or the host's default for a variable this host does not know.
    Private Function SysVar(VarNam As String, DftVal As Object) As Object
        Try
            Dim VarVal As Object = BrxApp.GetSystemVariable(VarNam)
            If VarVal Is Nothing Then Return DftVal
            Return VarVal
        Catch ex As System.Exception
            Return DftVal
        End Try
    End Function

    ''' <summary>The drawing's units (INSUNITS: 2 feet, 6 metres, ...), as the unit conversions take them.</summary>
    <Extension>
    Public Function Units(ActEdt As Editor) As Integer
        Return Convert.ToInt32(SysVar("INSUNITS", 0))
    End Function

    ''' <summary>The decimals shown for linear units (LUPREC).</summary>
    <Extension>
    Public Function Decimals(ActEdt As Editor) As Integer
        Return Convert.ToInt32(SysVar("LUPREC", 4))
    End Function

    ''' <summary>The current text height (TEXTSIZE).</summary>
    <Extension>
    Public Function TextSize(ActEdt As Editor) As Double
        Return Convert.ToDouble(SysVar("TEXTSIZE", ActEdt.Document.Database.Textsize))
    End Function

    ''' <summary>The pick box half size in drawing units (PICKBOX pixels scaled by the view).</summary>
    <Extension>
    Public Function PickSize(ActEdt As Editor) As Double
        Dim PikPix As Double = Convert.ToDouble(SysVar("PICKBOX", 3))
        Dim CurViw As ViewTableRecord = ActEdt.GetCurrentView()
        Dim ScrHgt As Double = ScreenSize().Y
        If ScrHgt <= 0 Then Return PikPix
        Return PikPix * CurViw.Height / ScrHgt
    End Function

    ''' <summary>The snap spacing (SNAPUNIT) as X and Y of a point.</summary>
    <Extension>
    Public Function GetSnapUnit(ActEdt As Editor) As Point3d
        Dim SnpVal As Object = SysVar("SNAPUNIT", New Point2d(0.5, 0.5))
        If TypeOf SnpVal Is Point3d Then Return DirectCast(SnpVal, Point3d)
        Dim SnpP2d As Point2d = DirectCast(SnpVal, Point2d)
        Return New Point3d(SnpP2d.X, SnpP2d.Y, 0)
    End Function

    ''' <summary>Sets the snap spacing (SNAPUNIT) from X and Y of a point.</summary>
    <Extension>
    Public Sub SetSnapUnit(ActEdt As Editor, SnpUnt As Point3d)
        BrxApp.SetSystemVariable("SNAPUNIT", New Point2d(SnpUnt.X, SnpUnt.Y))
    End Sub

    ''' <summary>Shows (True) or hides (False) the frames of wipeouts (WIPEOUTFRAME).</summary>
    <Extension>
    Public Sub WipeoutFrames(ActEdt As Editor, ShwFrm As Boolean)
        BrxApp.SetSystemVariable("WIPEOUTFRAME", If(ShwFrm, 1, 0))
    End Sub

    ''' <summary>True when the host's colour theme is dark (COLORTHEME 0).</summary>
    <Extension>
    Public Function DarkTheme(ActEdt As Editor) As Boolean
        Return Convert.ToInt32(SysVar("COLORTHEME", 1)) = 0
    End Function

    ' Screen size of the drawing window in pixels.
    Private Function ScreenSize() As Point2d
        Dim ScrVal As Object = SysVar("SCREENSIZE", New Point2d(800, 600))
        If TypeOf ScrVal Is Point2d Then Return DirectCast(ScrVal, Point2d)
        Dim ScrP3d As Point3d = DirectCast(ScrVal, Point3d)
        Return New Point2d(ScrP3d.X, ScrP3d.Y)
    End Function

#End Region

#Region "Drawing File"

    ''' <summary>The full file name of the editor's drawing.</summary>
    <Extension>
    Public Function FullName(ActEdt As Editor) As String
        Return ActEdt.Document.Name
    End Function

    ''' <summary>The full file name of the editor's drawing (same as FullName).</summary>
    <Extension>
    Public Function DwgFull(ActEdt As Editor) As String
        Return ActEdt.Document.Name
    End Function

    ''' <summary>The folder of the drawing, ending with a separator ("" when it has none).</summary>
    <Extension>
    Public Function DwgPath(ActEdt As Editor) As String
        Dim DirNam As String = Path.GetDirectoryName(ActEdt.Document.Name)
        If String.IsNullOrEmpty(DirNam) Then Return ""
        Return DirNam & Path.DirectorySeparatorChar
    End Function

    ''' <summary>The drawing's folder, as the host's DWGPREFIX gives it.</summary>
    <Extension>
    Public Function Prefix(ActEdt As Editor) As String
        Return DwgPath(ActEdt)
    End Function

    ''' <summary>The file name of the drawing, with extension.</summary>
    <Extension>
    Public Function DwgName(ActEdt As Editor) As String
        Return Path.GetFileName(ActEdt.Document.Name)
    End Function

    ''' <summary>True when the drawing has been saved under a name.</summary>
    <Extension>
    Public Function Titled(ActEdt As Editor) As Boolean
        Dim DwgFil As String = ActEdt.Document.Name
        Return Path.IsPathRooted(DwgFil) AndAlso File.Exists(DwgFil)
    End Function

    ''' <summary>The DWG format number of a drawing file, from its header: "AC1032" gives 1032 (0 if unreadable).</summary>
    Public Function DwgVersInt(DwgFil As String) As Integer
        Try
            Using FilStm As New FileStream(DwgFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim HdrByt(5) As Byte
                If FilStm.Read(HdrByt, 0, 6) < 6 Then Return 0
                Dim HdrStr As String = System.Text.Encoding.ASCII.GetString(HdrByt)
                Dim VerNum As Integer
                If HdrStr.StartsWith("AC") AndAlso Integer.TryParse(HdrStr.Substring(2), VerNum) Then Return VerNum
            End Using
        Catch ex As System.Exception
        End Try
        Return 0
    End Function

    ''' <summary>The newest DWG format number the running host reads (compare with DwgVersInt).</summary>
    <Extension>
    Public Function VersionNum(ActEdt As Editor) As Integer
        Dim VerStr As String = CStr(SysVar("ACADVER", BrxApp.Version.ToString()))
        Dim VerMaj As Integer = 0
        Dim NumStr As String = New String(VerStr.TakeWhile(Function(c) Char.IsDigit(c)).ToArray())
        Integer.TryParse(NumStr, VerMaj)
        If ProductType(ActEdt) = ProductEnum.AutoCAD Then
            ' ACADVER R24 and later write 2018 files, R19 to R23 2010/2013, R17 2007, R16 2004.
            If VerMaj >= 24 Then Return 1032
            If VerMaj >= 22 Then Return 1027
            If VerMaj >= 19 Then Return 1024
            If VerMaj >= 17 Then Return 1021
            Return 1018
        End If
        ' BricsCAD V18 and later read 2018 files, V13 to V17 2013 files.
        If VerMaj >= 18 Then Return 1032
        If VerMaj >= 13 Then Return 1027
        Return 1024
    End Function

    ''' <summary>Number of entities in model space.</summary>
    <Extension>
    Public Function ModelCount(ActEdt As Editor) As Integer
        Dim CurDbs As Database = ActEdt.Document.Database
        Dim EntCnt As Integer = 0
        Using CurTrn As Transaction = CurDbs.TransactionManager.StartTransaction()
            For Each EntOid As ObjectId In SupExtDatabase.ModelSpace(CurDbs, OpenMode.ForRead)
                EntCnt += 1
            Next
            CurTrn.Commit()
        End Using
        Return EntCnt
    End Function

    ''' <summary>True when model space holds a raster image.</summary>
    <Extension>
    Public Function HasImages(ActEdt As Editor) As Boolean
        Dim CurDbs As Database = ActEdt.Document.Database
        Using CurTrn As Transaction = CurDbs.TransactionManager.StartTransaction()
            For Each EntOid As ObjectId In SupExtDatabase.ModelSpace(CurDbs, OpenMode.ForRead)
                Dim EntObj As DBObject = CurTrn.GetObject(EntOid, OpenMode.ForRead)
                If EntObj.GetType().Name = "RasterImage" Then Return True
            Next
            CurTrn.Commit()
        End Using
        Return False
    End Function

    ''' <summary>The image file types raster images can be attached from, as file dialog headers.</summary>
    <Extension>
    Public Function ImageFormats(ActEdt As Editor) As List(Of String)
        Dim FmtLst As New List(Of String) From {
            "Bitmap Image (*.bmp)",
            "ECW Image (*.ecw)",
            "GIF Image (*.gif)",
            "JPEG 2000 Image (*.jp2)",
            "JPEG Image (*.jpg)",
            "JPEG Image (*.jpeg)",
            "MrSID Image (*.sid)",
            "PNG Image (*.png)",
            "TIFF Image (*.tif)",
            "TIFF Image (*.tiff)"}
        Return FmtLst
    End Function

    ''' <summary>
    ''' Looks for a file in the drawing's folder (when UseDwg), the host's support folders
    ''' (ACADPREFIX) and the plug-in's folder. Returns its full name, or "" when not found.
    ''' </summary>
    <Extension>
    Public Function FindInPath(ActEdt As Editor, FilNam As String, UseDwg As Boolean) As String
        If String.IsNullOrEmpty(FilNam) Then Return ""
        If Path.IsPathRooted(FilNam) AndAlso File.Exists(FilNam) Then Return FilNam
        Dim DirLst As New List(Of String)
        If UseDwg Then DirLst.Add(DwgPath(ActEdt))
        DirLst.AddRange(CStr(SysVar("ACADPREFIX", "")).Split(";"c))
        DirLst.Add(Path.GetDirectoryName(GetType(SupExtEditor).Assembly.Location))
        For Each DirNam In DirLst
            If String.IsNullOrEmpty(DirNam) Then Continue For
            Dim FulNam As String = Path.Combine(DirNam.Trim(), FilNam)
            If File.Exists(FulNam) Then Return Path.GetFullPath(FulNam)
        Next
        Return ""
    End Function

    ''' <summary>Finds the drawing file of a block name: first in FolNam (when given), then on the search path.</summary>
    <Extension>
    Public Function FindDrawing(ActEdt As Editor, DwgNam As String, FolNam As String) As String
        Dim FilNam As String = If(Path.HasExtension(DwgNam), DwgNam, DwgNam & ".dwg")
        If Not String.IsNullOrEmpty(FolNam) Then
            Dim FulNam As String = Path.Combine(FolNam, FilNam)
            If File.Exists(FulNam) Then Return FulNam
        End If
        Return FindInPath(ActEdt, FilNam, True)
    End Function

#End Region

#Region "Product"

    ''' <summary>The product name of the host (PRODUCT), such as "BricsCAD".</summary>
    <Extension>
    Public Function ProductName(ActEdt As Editor) As String
        Return CStr(SysVar("PRODUCT", "BricsCAD"))
    End Function

    ''' <summary>The host product as a ProductEnum.</summary>
    <Extension>
    Public Function ProductType(ActEdt As Editor) As ProductEnum
        Dim PrdNam As String = ProductName(ActEdt).ToUpperInvariant()
        If PrdNam.Contains("AUTOCAD") Then Return ProductEnum.AutoCAD
        If PrdNam.Contains("BRICSCAD") Then Return ProductEnum.BricsCAD
        Return ProductEnum.IntelliCAD
    End Function

    ''' <summary>
    ''' The host's registry key under HKEY_CURRENT_USER, such as
    ''' "Software\Bricsys\BricsCAD\V23x64\en_US" (plug-ins register under its "Applications").
    ''' </summary>
    <Extension>
    Public Function ProductKeyFull(ActEdt As Editor) As String
        Dim LocNam As String = CultureInfo.CurrentUICulture.Name.Replace("-", "_")
        If LocNam = "" Then LocNam = "en_US"
        Dim BitStr As String = If(Environment.Is64BitProcess, "x64", "x86")
        Select Case ProductType(ActEdt)
            Case ProductEnum.AutoCAD
                Return "Software\Autodesk\AutoCAD\R" & BrxApp.Version.Major.ToString() & "." & BrxApp.Version.Minor.ToString()
            Case Else
                Return "Software\Bricsys\" & ProductName(ActEdt) & "\V" & BrxApp.Version.Major.ToString() & BitStr & "\" & LocNam
        End Select
    End Function

    ''' <summary>The title of the host's main window.</summary>
    <Extension>
    Public Function Caption(ActEdt As Editor) As String
        Return BrxApp.MainWindow.Text
    End Function

    ''' <summary>The host's main window on the screen.</summary>
    <Extension>
    Public Function WindowsRect(ActEdt As Editor) As System.Drawing.Rectangle
        Return New System.Drawing.Rectangle(BrxApp.MainWindow.GetLocation(), BrxApp.MainWindow.GetSize())
    End Function

#End Region

#Region "Messages"

    ''' <summary>
    ''' Writes a message on the command line, from the start of the current line. EndLin True
    ''' ends the line; False leaves it open, for a status such as "Reading ... " that a later
    ''' "Reading ... Done." rewrites.
    ''' </summary>
    <Extension>
    Public Sub EchoString(ActEdt As Editor, TxtStr As String, Optional EndLin As Boolean = True)
        If EndLin Then
            ActEdt.WriteMessage(vbCr & TxtStr & vbLf)
        Else
            ActEdt.WriteMessage(vbCr & TxtStr)
        End If
    End Sub

    ' Status bar text.
    Private StsTxt As String = ""

    ''' <summary>Sets the status text shown while a command works ("" clears it).</summary>
    <Extension>
    Public Sub SetStatus(ActEdt As Editor, TxtStr As String)
        StsTxt = If(TxtStr, "")
        BrxApp.UpdateScreen()
    End Sub

    ''' <summary>Brings up the host's text window with the command history.</summary>
    <Extension>
    Public Sub ShowTextScreen(ActEdt As Editor)
        BrxApp.DisplayTextScreen = True
    End Sub

#End Region

#Region "Help"

    ' The help file and the topic of the running command.
    Private HlpFil As String = ""
    Private HlpTop As String = ""

    ''' <summary>Sets the help file: a .chm of that name in the plug-in's folder.</summary>
    <Extension>
    Public Sub SetHelpFile(ActEdt As Editor, HlpNam As String)
        Dim AppDir As String = Path.GetDirectoryName(GetType(SupExtEditor).Assembly.Location)
        HlpFil = Path.Combine(AppDir, If(Path.HasExtension(HlpNam), HlpNam, HlpNam & ".chm"))
    End Sub

    ''' <summary>Sets the help topic of the running command; "" takes the command's name.</summary>
    <Extension>
    Public Sub SetCommandHelp(ActEdt As Editor, TopNam As String)
        If String.IsNullOrEmpty(TopNam) Then TopNam = CStr(SysVar("CMDNAMES", ""))
        HlpTop = TopNam
    End Sub

    ''' <summary>Opens the help file at a topic ("" opens the topic of the running command).</summary>
    <Extension>
    Public Sub ShowHelp(ActEdt As Editor, TopKey As String)
        If String.IsNullOrEmpty(TopKey) Then TopKey = HlpTop
        If HlpFil = "" OrElse Not File.Exists(HlpFil) Then
            EchoString(ActEdt, "DS> Help file not found: " & If(HlpFil = "", "(not set)", HlpFil), True)
            Return
        End If
        If String.IsNullOrEmpty(TopKey) Then
            Help.ShowHelp(Nothing, HlpFil)
        Else
            Help.ShowHelp(Nothing, HlpFil, HelpNavigator.Topic, TopKey & ".htm")
        End If
    End Sub

#End Region

#Region "Progress"

    ' The running progress: its message, steps done, step count and last percentage shown.
    Private PrgMsg As String = ""
    Private PrgCnt As Integer
    Private PrgMax As Integer
    Private PrgPct As Integer = -1

    ''' <summary>Starts a progress of MaxVal steps, shown as MsgStr and a percentage in the status.</summary>
    <Extension>
    Public Sub ProgressInit(ActEdt As Editor, MsgStr As String, MaxVal As Integer)
        PrgMsg = MsgStr
        PrgCnt = 0
        PrgMax = Math.Max(MaxVal, 1)
        PrgPct = -1
        ProgressShow(ActEdt)
    End Sub

    ''' <summary>One step of the running progress.</summary>
    <Extension>
    Public Sub ProgressBump(ActEdt As Editor)
        If PrgCnt < PrgMax Then PrgCnt += 1
        ProgressShow(ActEdt)
    End Sub

    ''' <summary>Ends the running progress and clears its status.</summary>
    <Extension>
    Public Sub ProgressStop(ActEdt As Editor)
        PrgMsg = "" : PrgCnt = 0 : PrgMax = 0 : PrgPct = -1
        SetStatus(ActEdt, "")
    End Sub

    ' The status is updated, and window messages handled, only when the percentage changes.
    Private Sub ProgressShow(ActEdt As Editor)
        Dim NewPct As Integer = CInt(Math.Floor(PrgCnt * 100.0 / PrgMax))
        If NewPct = PrgPct Then Return
        PrgPct = NewPct
        SetStatus(ActEdt, PrgMsg & " " & NewPct.ToString() & "%")
        System.Windows.Forms.Application.DoEvents()
    End Sub

#End Region

#Region "Forms"

    ' Opacity of modal forms hidden by FormHide.
    Private ReadOnly FrmOpa As New Dictionary(Of Form, Double)

    ''' <summary>
    ''' Hides a form while the user works in the drawing. A modal dialog is made fully
    ''' transparent rather than hidden, as hiding it would end its dialog. UpdScr redraws the screen.
    ''' </summary>
    <Extension>
    Public Sub FormHide(ActEdt As Editor, CurFrm As Form, Optional UpdScr As Boolean = False)
        If CurFrm.Modal Then
            If Not FrmOpa.ContainsKey(CurFrm) Then FrmOpa.Add(CurFrm, CurFrm.Opacity)
            CurFrm.Opacity = 0
        Else
            CurFrm.Hide()
        End If
        If UpdScr Then ActEdt.UpdateScreen()
    End Sub

    ''' <summary>Shows a form hidden by FormHide again and activates it. UpdScr redraws the screen.</summary>
    <Extension>
    Public Sub FormShow(ActEdt As Editor, CurFrm As Form, Optional UpdScr As Boolean = False)
        If FrmOpa.ContainsKey(CurFrm) Then
            CurFrm.Opacity = FrmOpa(CurFrm)
            FrmOpa.Remove(CurFrm)
        ElseIf Not CurFrm.Visible AndAlso Not CurFrm.Modal Then
            CurFrm.Show()
        End If
        If UpdScr Then ActEdt.UpdateScreen()
        CurFrm.Activate()
    End Sub

#End Region

#Region "Commands"

    ''' <summary>Sends text to the command line as if typed (a carriage return ends an entry).</summary>
    <Extension>
    Public Sub SendCommand(ActEdt As Editor, CmdStr As String, ActDocFlg As Boolean, WrpUpFlg As Boolean, EchoFlg As Boolean)
        ActEdt.Document.SendStringToExecute(CmdStr, ActDocFlg, WrpUpFlg, EchoFlg)
    End Sub

    ''' <summary>
    ''' Runs a command given as a buffer of its entries (command name, points, numbers, texts),
    ''' each entry followed by Enter. Returns 5100 (RTNORM) when sent, -5001 (RTERROR) on a
    ''' value that cannot be entered.
    ''' </summary>
    Public Function RunCommand(CmdBuf As ResultBuffer) As Integer
        If CmdBuf Is Nothing Then Return -5001
        Dim CmdStr As New System.Text.StringBuilder()
        For Each TypVal As TypedValue In CmdBuf
            Dim ValStr As String
            Dim ValObj As Object = TypVal.Value
            If ValObj Is Nothing Then
                ValStr = ""
            ElseIf TypeOf ValObj Is Point3d Then
                Dim P3d As Point3d = DirectCast(ValObj, Point3d)
                ValStr = String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", P3d.X, P3d.Y, P3d.Z)
            ElseIf TypeOf ValObj Is Point2d Then
                Dim P2d As Point2d = DirectCast(ValObj, Point2d)
                ValStr = String.Format(CultureInfo.InvariantCulture, "{0},{1}", P2d.X, P2d.Y)
            ElseIf TypeOf ValObj Is ObjectId Then
                ValStr = DirectCast(ValObj, ObjectId).Handle.ToString()
            ElseIf TypeOf ValObj Is String Then
                ValStr = CStr(ValObj)
            ElseIf TypeOf ValObj Is IFormattable Then
                ValStr = DirectCast(ValObj, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                Return -5001
            End If
            CmdStr.Append(ValStr).Append(vbCr)
        Next
        ActDoc.SendStringToExecute(CmdStr.ToString(), False, False, False)
        Return 5100
    End Function

    ''' <summary>Turns forced picking on, so the point monitor sees the entities under the cursor.</summary>
    <Extension>
    Public Sub TurnForcedPickOn(ActEdt As Editor)
        ActEdt.TurnForcedPickOn()
    End Sub

    ''' <summary>Turns forced picking off.</summary>
    <Extension>
    Public Sub TurnForcedPickOff(ActEdt As Editor)
        ActEdt.TurnForcedPickOff()
    End Sub

    ''' <summary>
    ''' Enters a point as "X,Y,Z" and Enter into the running command (a point hovered over
    ''' answers its point prompt). Returns False when no command runs.
    ''' </summary>
    <Extension>
    Public Function PumpPntString(ActEdt As Editor, PntLoc As Point3d) As Boolean
        If CStr(SysVar("CMDNAMES", "")) = "" Then Return False
        ActEdt.Document.SendStringToExecute(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", PntLoc.X, PntLoc.Y, PntLoc.Z) & vbCr, True, False, False)
        Return True
    End Function

#End Region

#Region "Prompts"

    ''' <summary>
    ''' The point an object snap (such as "_nea", "_end", "_mid"; "" for the running OSMODE)
    ''' finds at PikPnt (a pick on a curve is its own nearest point). When nothing is found, UseZro
    ''' True gives the zero point, which its callers read as "found nothing", and False the null
    ''' point (SupGenNull.Point3d).
    ''' </summary>
    <Extension>
    Public Function GetOsnap(ActEdt As Editor, PikPnt As Point3d, OsnMod As String, UseZro As Boolean) As Point3d
        If String.IsNullOrEmpty(OsnMod) Then OsnMod = OsmodeString(Convert.ToInt32(SysVar("OSMODE", 0)))
        If OsnMod <> "" Then
            Dim SnpPnt As Point3d = ActEdt.Snap(OsnMod, PikPnt)
            ' A snap that gives the pick back found nothing, unless the pick is the snapped spot
            ' itself (a probe beside it snaps back to it).
            If Not SnpPnt.IsEqualTo(PikPnt) OrElse OsnMod.ToLower.Contains("nea") OrElse ActEdt.Snap(OsnMod, PikPnt + New Vector3d(0.000001, 0.000001, 0)).IsEqualTo(PikPnt) Then Return SnpPnt
        End If
        Return If(UseZro, New Point3d, SupGenNull.Point3d)
    End Function

    ' The snap modes of an OSMODE bit code, as "_end,_mid,...".
    Private Function OsmodeString(OsnBit As Integer) As String
        If (OsnBit And 16384) <> 0 Then Return ""
        Dim ModNam() As String = {"_end", "_mid", "_cen", "_nod", "_qua", "_int", "_ins", "_per", "_tan", "_nea", "", "_app", "_ext", "_par"}
        Dim ModLst As New List(Of String)
        For BitIdx As Integer = 0 To ModNam.Length - 1
            If (OsnBit And (1 << BitIdx)) <> 0 AndAlso ModNam(BitIdx) <> "" Then ModLst.Add(ModNam(BitIdx))
        Next
        Return String.Join(",", ModLst)
    End Function

    ''' <summary>Asks for a radius from a center point; 0 when cancelled or not given.</summary>
    <Extension>
    Public Function GetRadius(ActEdt As Editor, CenPnt As Point3d) As Double
        Dim RadOpt As New PromptDistanceOptions(vbLf & "DS> Radius:")
        RadOpt.BasePoint = CenPnt
        RadOpt.UseBasePoint = True
        RadOpt.AllowNegative = False
        RadOpt.AllowZero = False
        RadOpt.AllowNone = True
        Dim RadRes As PromptDoubleResult = ActEdt.GetDistance(RadOpt)
        If RadRes.Status <> PromptStatus.OK Then Return 0
        Return RadRes.Value
    End Function

    ''' <summary>
    ''' The points where the fence BegPnt-EndPnt crosses entities of the given DXF types
    ''' ("LINE,ARC,..."), each with the id of the entity crossed.
    ''' </summary>
    <Extension>
    Public Function FencePoints(ActEdt As Editor, BegPnt As Point3d, EndPnt As Point3d, EntTyp As String) As Dictionary(Of Point3d, ObjectId)
        Dim FncPts As New Dictionary(Of Point3d, ObjectId)
        Dim FncCol As New Point3dCollection()
        FncCol.Add(BegPnt) : FncCol.Add(EndPnt)
        Dim SelFlt As New SelectionFilter(New TypedValue() {New TypedValue(CInt(DxfCode.Start), EntTyp)})
        Dim SelRes As PromptSelectionResult = ActEdt.SelectFence(FncCol, SelFlt)
        If SelRes.Status <> PromptStatus.OK Then Return FncPts
        Dim FncLin As New Line(New Point3d(BegPnt.X, BegPnt.Y, 0), New Point3d(EndPnt.X, EndPnt.Y, 0))
            For Each EntOid As ObjectId In SelRes.Value.GetObjectIds()
                Dim EntObj As Entity = EntOid.GetObject(OpenMode.ForRead)
                Dim HitPts As New Point3dCollection()
                EntObj.IntersectWith(FncLin, Intersect.OnBothOperands, New Plane(), HitPts, IntPtr.Zero, IntPtr.Zero)
                For Each HitPnt As Point3d In HitPts
                    ' The crossing takes its elevation from the entity crossed.
                    Dim EntCrv As Curve = TryCast(EntObj, Curve)
                    If EntCrv IsNot Nothing Then HitPnt = EntCrv.GetClosestPointTo(HitPnt, Vector3d.ZAxis, False)
                    If Not FncPts.ContainsKey(HitPnt) Then FncPts.Add(HitPnt, EntOid)
                Next
            Next
        Return FncPts
    End Function

#End Region

#Region "Views"

    ' Views replaced by the zooms here, for ZoomPrevious.
    Private ReadOnly ViwStk As New Stack(Of ViewTableRecord)

    ' Sets the view to a center and size, keeping the old one for ZoomPrevious.
    Private Sub SetView(ActEdt As Editor, CenPnt As Point3d, ViwWid As Double, ViwHgt As Double)
        Dim OldViw As ViewTableRecord = ActEdt.GetCurrentView()
        ViwStk.Push(CopyView(OldViw))
        ' The window is widened or heightened to the screen's aspect ratio.
        Dim ScrSiz As Point2d = ScreenSize()
        If ScrSiz.X > 0 AndAlso ScrSiz.Y > 0 Then
            Dim ScrRat As Double = ScrSiz.X / ScrSiz.Y
            If ViwWid / Math.Max(ViwHgt, Double.Epsilon) > ScrRat Then ViwHgt = ViwWid / ScrRat Else ViwWid = ViwHgt * ScrRat
        End If
        Dim NewViw As ViewTableRecord = CopyView(OldViw)
        NewViw.CenterPoint = New Point2d(CenPnt.X, CenPnt.Y)
        NewViw.Width = ViwWid
        NewViw.Height = ViwHgt
        ActEdt.SetCurrentView(NewViw)
    End Sub

    Private Function CopyView(SrcViw As ViewTableRecord) As ViewTableRecord
        Return New ViewTableRecord() With {.CenterPoint = SrcViw.CenterPoint, .Height = SrcViw.Height, .Width = SrcViw.Width,
            .Target = SrcViw.Target, .ViewDirection = SrcViw.ViewDirection, .ViewTwist = SrcViw.ViewTwist}
    End Function

    ''' <summary>Zooms to the window of two corners plus a margin (0.05 = 5% of its size on each side).</summary>
    <Extension>
    Public Sub ZoomWindow(ActEdt As Editor, MinPnt As Point3d, MaxPnt As Point3d, MrgFac As Double)
        Dim ViwWid As Double = Math.Abs(MaxPnt.X - MinPnt.X) * (1 + 2 * MrgFac)
        Dim ViwHgt As Double = Math.Abs(MaxPnt.Y - MinPnt.Y) * (1 + 2 * MrgFac)
        ' A window of no size (one point) keeps the current view size.
        If ViwWid <= 0 AndAlso ViwHgt <= 0 Then
            Dim CurViw As ViewTableRecord = ActEdt.GetCurrentView()
            ViwWid = CurViw.Width : ViwHgt = CurViw.Height
        End If
        SetView(ActEdt, New Point3d((MinPnt.X + MaxPnt.X) / 2, (MinPnt.Y + MaxPnt.Y) / 2, 0), ViwWid, ViwHgt)
    End Sub

    ''' <summary>Centers the view on a point with a view height (0 or less keeps the current height).</summary>
    <Extension>
    Public Sub ZoomCenter(ActEdt As Editor, CenPnt As Point3d, ViwHgt As Double)
        Dim CurViw As ViewTableRecord = ActEdt.GetCurrentView()
        If ViwHgt <= 0 Then ViwHgt = CurViw.Height
        SetView(ActEdt, CenPnt, ViwHgt * CurViw.Width / Math.Max(CurViw.Height, Double.Epsilon), ViwHgt)
    End Sub

    ''' <summary>Goes back to the view before the last zoom made here.</summary>
    <Extension>
    Public Sub ZoomPrevious(ActEdt As Editor)
        If ViwStk.Count = 0 Then Return
        ActEdt.SetCurrentView(ViwStk.Pop())
    End Sub

    ''' <summary>The corners of the current view: lower left, lower right, upper right, upper left.</summary>
    <Extension>
    Public Function CurrWindow(ActEdt As Editor) As List(Of Point3d)
        Dim CurViw As ViewTableRecord = ActEdt.GetCurrentView()
        Dim HlfWid As Double = CurViw.Width / 2, HlfHgt As Double = CurViw.Height / 2
        Dim CenPnt As Point2d = CurViw.CenterPoint
        Return New List(Of Point3d) From {
            New Point3d(CenPnt.X - HlfWid, CenPnt.Y - HlfHgt, 0),
            New Point3d(CenPnt.X + HlfWid, CenPnt.Y - HlfHgt, 0),
            New Point3d(CenPnt.X + HlfWid, CenPnt.Y + HlfHgt, 0),
            New Point3d(CenPnt.X - HlfWid, CenPnt.Y + HlfHgt, 0)}
    End Function

    ''' <summary>The extents of the current view.</summary>
    <Extension>
    Public Function CurrExtents(ActEdt As Editor) As Extents3d
        Dim CurWin As List(Of Point3d) = CurrWindow(ActEdt)
        Return New Extents3d(CurWin(0), CurWin(2))
    End Function

    ''' <summary>The extents of the drawing's geometry in the current space.</summary>
    <Extension>
    Public Function Extents(ActEdt As Editor) As Extents3d
        Dim CurDbs As Database = ActEdt.Document.Database
        CurDbs.UpdateExt(True)
        Return New Extents3d(CurDbs.Extmin, CurDbs.Extmax)
    End Function

    ''' <summary>
    ''' Redraws: the whole screen when EntObj is Nothing (clearing temporary vectors), else one
    ''' entity by mode (1 show, 2 hide, 3 highlight, 4 unhighlight).
    ''' </summary>
    <Extension>
    Public Sub Redraw(ActEdt As Editor, EntObj As Entity, RdrMod As Integer)
        If EntObj Is Nothing Then
            ActEdt.Regen()
            Return
        End If
        Select Case RdrMod
            Case 1 : EntObj.Draw()
            Case 2 : EntObj.Unhighlight() : ActEdt.UpdateScreen()
            Case 3 : EntObj.Highlight()
            Case 4 : EntObj.Unhighlight()
        End Select
    End Sub

#End Region

#Region "Temporary Drawing"

    ' Marker size: a fraction of the view height.
    Private Function MarkSize(ActEdt As Editor, SclFac As Double) As Double
        Return ActEdt.GetCurrentView().Height * SclFac
    End Function

    ' A point at a distance along a survey azimuth (degrees clockwise from north).
    Private Function AzmPoint(BasPnt As Point3d, AzmDeg As Double, DisVal As Double) As Point3d
        Dim AzmRad As Double = AzmDeg * Math.PI / 180
        Return New Point3d(BasPnt.X + DisVal * Math.Sin(AzmRad), BasPnt.Y + DisVal * Math.Cos(AzmRad), BasPnt.Z)
    End Function

    ''' <summary>Clears the temporary vectors.</summary>
    <Extension>
    Public Sub DrawClear(ActEdt As Editor)
        ActEdt.Regen()
    End Sub

    ''' <summary>A temporary vector from BegPnt to EndPnt in a colour (ACI).</summary>
    <Extension>
    Public Sub DrawLine(ActEdt As Editor, BegPnt As Point3d, EndPnt As Point3d, ColIdx As Integer)
        ActEdt.DrawVector(BegPnt, EndPnt, ColIdx, False)
    End Sub

    ''' <summary>Temporary vectors joining a list of points.</summary>
    <Extension>
    Public Sub DrawLines(ActEdt As Editor, PntLst As List(Of Point3d), ColIdx As Integer)
        For PntIdx As Integer = 1 To PntLst.Count - 1
            ActEdt.DrawVector(PntLst(PntIdx - 1), PntLst(PntIdx), ColIdx, False)
        Next
    End Sub

    ''' <summary>A temporary dot (a small octagon with a cross) at a point.</summary>
    <Extension>
    Public Sub DrawDot(ActEdt As Editor, CenPnt As Point3d, ColIdx As Integer)
        Dim RadVal As Double = MarkSize(ActEdt, 0.005)
        Dim PrvPnt As Point3d = AzmPoint(CenPnt, 0, RadVal)
        For AngIdx As Integer = 1 To 8
            Dim NxtPnt As Point3d = AzmPoint(CenPnt, AngIdx * 45, RadVal)
            ActEdt.DrawVector(PrvPnt, NxtPnt, ColIdx, False)
            PrvPnt = NxtPnt
        Next
        ActEdt.DrawVector(AzmPoint(CenPnt, 0, RadVal), AzmPoint(CenPnt, 180, RadVal), ColIdx, False)
        ActEdt.DrawVector(AzmPoint(CenPnt, 90, RadVal), AzmPoint(CenPnt, 270, RadVal), ColIdx, False)
    End Sub

    ''' <summary>A temporary plus sign at a point.</summary>
    <Extension>
    Public Sub DrawPlus(ActEdt As Editor, CenPnt As Point3d, ColIdx As Integer)
        Dim HlfSiz As Double = MarkSize(ActEdt, 0.01)
        ActEdt.DrawVector(AzmPoint(CenPnt, 0, HlfSiz), AzmPoint(CenPnt, 180, HlfSiz), ColIdx, False)
        ActEdt.DrawVector(AzmPoint(CenPnt, 90, HlfSiz), AzmPoint(CenPnt, 270, HlfSiz), ColIdx, False)
    End Sub

    ''' <summary>A temporary triangle around a point.</summary>
    <Extension>
    Public Sub DrawTriangle(ActEdt As Editor, CenPnt As Point3d, ColIdx As Integer)
        Dim RadVal As Double = MarkSize(ActEdt, 0.01)
        Dim CorPts As New List(Of Point3d) From {AzmPoint(CenPnt, 0, RadVal), AzmPoint(CenPnt, 120, RadVal), AzmPoint(CenPnt, 240, RadVal), AzmPoint(CenPnt, 0, RadVal)}
        DrawLines(ActEdt, CorPts, ColIdx)
    End Sub

    ''' <summary>A temporary arrow whose head is at TipPnt, pointing along an azimuth (degrees).</summary>
    <Extension>
    Public Sub DrawArrow(ActEdt As Editor, TipPnt As Point3d, AzmDeg As Double, ColIdx As Integer)
        Dim ArwLen As Double = MarkSize(ActEdt, 0.04)
        ActEdt.DrawVector(AzmPoint(TipPnt, AzmDeg + 180, ArwLen), TipPnt, ColIdx, False)
        ActEdt.DrawVector(TipPnt, AzmPoint(TipPnt, AzmDeg + 160, ArwLen / 3), ColIdx, False)
        ActEdt.DrawVector(TipPnt, AzmPoint(TipPnt, AzmDeg + 200, ArwLen / 3), ColIdx, False)
    End Sub

    ''' <summary>A temporary pointer leaving BasPnt along an azimuth (degrees), its head at the far end.</summary>
    <Extension>
    Public Sub DrawPointer(ActEdt As Editor, BasPnt As Point3d, AzmDeg As Double, ColIdx As Integer)
        DrawArrow(ActEdt, AzmPoint(BasPnt, AzmDeg, MarkSize(ActEdt, 0.04)), AzmDeg, ColIdx)
    End Sub

    ' Strokes of the characters temporary text draws, in a 4 wide by 6 high cell: pairs of
    ' "x y" points, one stroke per ";"-separated run.
    Private ReadOnly ChrStk As New Dictionary(Of Char, String) From {
        {"0"c, "0 0,4 0,4 6,0 6,0 0,4 6"}, {"1"c, "1 5,2 6,2 0;1 0,3 0"}, {"2"c, "0 6,4 6,4 3,0 3,0 0,4 0"},
        {"3"c, "0 6,4 6,4 0,0 0;0 3,4 3"}, {"4"c, "0 6,0 3,4 3;4 6,4 0"}, {"5"c, "4 6,0 6,0 3,4 3,4 0,0 0"},
        {"6"c, "4 6,0 6,0 0,4 0,4 3,0 3"}, {"7"c, "0 6,4 6,4 0"}, {"8"c, "0 0,4 0,4 6,0 6,0 0;0 3,4 3"},
        {"9"c, "4 3,0 3,0 6,4 6,4 0,0 0"}, {"."c, "2 0,2 1"}, {","c, "2 1,1 -1"}, {"-"c, "0 3,4 3"}, {"+"c, "0 3,4 3;2 1,2 5"},
        {"<"c, "4 6,0 3,4 0"}, {">"c, "0 6,4 3,0 0"}, {"%"c, "0 0,4 6;0 6,1 5;3 1,4 0"}, {"="c, "0 2,4 2;0 4,4 4"},
        {"/"c, "0 0,4 6"}, {"'"c, "2 6,2 4"}, {"("c, "3 6,1 4,1 2,3 0"}, {")"c, "1 6,3 4,3 2,1 0"}}

    ''' <summary>
    ''' Temporary text: digits and signs as strokes, other characters as boxes, from its
    ''' lower left corner at InsPnt with a height and a rotation (radians).
    ''' </summary>
    <Extension>
    Public Sub DrawText(ActEdt As Editor, InsPnt As Point3d, TxtStr As String, TxtHgt As Double, TxtRot As Double, ColIdx As Integer)
        If String.IsNullOrEmpty(TxtStr) Then Return
        Dim UntSiz As Double = TxtHgt / 6
        Dim CosRot As Double = Math.Cos(TxtRot), SinRot As Double = Math.Sin(TxtRot)
        Dim ChrPnt = Function(ChrIdx As Integer, LocX As Double, LocY As Double) As Point3d
                         Dim DisX As Double = (ChrIdx * 6 + LocX) * UntSiz, DisY As Double = LocY * UntSiz
                         Return New Point3d(InsPnt.X + DisX * CosRot - DisY * SinRot, InsPnt.Y + DisX * SinRot + DisY * CosRot, InsPnt.Z)
                     End Function
        For ChrIdx As Integer = 0 To TxtStr.Length - 1
            Dim CurChr As Char = TxtStr(ChrIdx)
            If CurChr = " "c Then Continue For
            Dim StkStr As String = Nothing
            If Not ChrStk.TryGetValue(CurChr, StkStr) Then StkStr = "0 0,4 0,4 6,0 6,0 0"
            For Each StkRun As String In StkStr.Split(";"c)
                Dim RunPts = StkRun.Split(","c).Select(Function(s) s.Split(" "c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()).ToList()
                For PntIdx As Integer = 1 To RunPts.Count - 1
                    ActEdt.DrawVector(ChrPnt(ChrIdx, RunPts(PntIdx - 1)(0), RunPts(PntIdx - 1)(1)), ChrPnt(ChrIdx, RunPts(PntIdx)(0), RunPts(PntIdx)(1)), ColIdx, False)
                Next
            Next
        Next
    End Sub

    ''' <summary>A temporary vector on the active editor (like Lisp grdraw; a negative colour highlights).</summary>
    Public Sub GrDraw(BegPnt As Point3d, EndPnt As Point3d, ColIdx As Integer, HghLit As Boolean)
        ActEdt.DrawVector(BegPnt, EndPnt, ColIdx, HghLit OrElse ColIdx < 0)
    End Sub

    ''' <summary>A temporary X marker at a point on the active editor.</summary>
    Public Sub GrMarker(CenPnt As Point3d, ColIdx As Integer)
        Dim HlfSiz As Double = MarkSize(ActEdt, 0.01)
        GrDraw(AzmPoint(CenPnt, 45, HlfSiz), AzmPoint(CenPnt, 225, HlfSiz), ColIdx, False)
        GrDraw(AzmPoint(CenPnt, 135, HlfSiz), AzmPoint(CenPnt, 315, HlfSiz), ColIdx, False)
    End Sub

    ''' <summary>A temporary arrow on the active editor, head at TipPnt along an azimuth (degrees).</summary>
    Public Sub GrArrow(TipPnt As Point3d, AzmDeg As Double, ColIdx As Integer)
        Dim ArwLen As Double = MarkSize(ActEdt, 0.04)
        GrDraw(AzmPoint(TipPnt, AzmDeg + 180, ArwLen), TipPnt, ColIdx, False)
        GrDraw(TipPnt, AzmPoint(TipPnt, AzmDeg + 160, ArwLen / 3), ColIdx, False)
        GrDraw(TipPnt, AzmPoint(TipPnt, AzmDeg + 200, ArwLen / 3), ColIdx, False)
    End Sub

#End Region

#Region "Annotation"
    ''' <summary>
    ''' AddAllowed: The Prompt Takes The Annotation Objects That Carry Text (text, mtext, leader,
    ''' multileader)
    ''' </summary>
    <Extension>
    Public Sub AddAllowed(ByVal EntOpt As PromptEntityOptions)
        EntOpt.AddAllowedClass(GetType(DBText), False)
        EntOpt.AddAllowedClass(GetType(MText), False)
        EntOpt.AddAllowedClass(GetType(Leader), False)
        EntOpt.AddAllowedClass(GetType(MLeader), False)
    End Sub

    ''' <summary>
    ''' VisibleLabels: The Plain Text Of Each Visible Annotation Object Of The List, At Its
    ''' Location
    ''' </summary>
    ''' <remarks>
    ''' Visible: the object is not hidden and its layer is neither off nor frozen. A block reference
    ''' gives its visible attributes' texts joined by a space, at its position; text, mtext,
    ''' leaders and multileaders give their text at the text's location. Objects without text are
    ''' left out.
    ''' </remarks>
    Public Function VisibleLabels(ByVal ObjLst As List(Of ObjectId)) As List(Of PntLabType)
        Dim LabLst As New List(Of PntLabType)
        If ObjLst Is Nothing OrElse ObjLst.Count = 0 Then Return LabLst
        Dim WrkDbs As Database = ObjLst(0).Database
        Using ActTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            For Each ObjOid As ObjectId In ObjLst
                Dim WrkEnt As Entity = TryCast(ActTrn.GetObject(ObjOid, OpenMode.ForRead), Entity)
                If WrkEnt Is Nothing OrElse Not LabelShown(ActTrn, WrkEnt) Then Continue For
                Dim LabStr As String = ""
                Dim LabLoc As Point3d
                Select Case True
                    Case TypeOf WrkEnt Is BlockReference
                        Dim WrkBlk As BlockReference = WrkEnt
                        Dim AtrLst As New List(Of String)
                        For Each AtrOid As ObjectId In WrkBlk.AttributeCollection
                            Dim WrkAtr As AttributeReference = ActTrn.GetObject(AtrOid, OpenMode.ForRead)
                            If WrkAtr.Invisible OrElse Not LabelShown(ActTrn, WrkAtr) Then Continue For
                            If WrkAtr.TextString.Trim.Length > 0 Then AtrLst.Add(WrkAtr.TextString.Trim)
                        Next
                        LabStr = String.Join(" ", AtrLst)
                        LabLoc = WrkBlk.Position
                    Case TypeOf WrkEnt Is DBText
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, DBText).Position
                    Case TypeOf WrkEnt Is MText
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, MText).Location
                    Case TypeOf WrkEnt Is MLeader
                        If Not WrkEnt.HasText Then Continue For
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, MLeader).MText.Location
                    Case TypeOf WrkEnt Is Leader
                        If Not WrkEnt.HasText Then Continue For
                        LabStr = WrkEnt.GetText(False)
                        Dim AnoEnt As Entity = TryCast(ActTrn.GetObject(CType(WrkEnt, Leader).Annotation, OpenMode.ForRead), Entity)
                        If TypeOf AnoEnt Is MText Then LabLoc = CType(AnoEnt, MText).Location Else If TypeOf AnoEnt Is DBText Then LabLoc = CType(AnoEnt, DBText).Position
                End Select
                If LabStr.Trim.Length > 0 Then LabLst.Add(New PntLabType(LabStr.Trim, LabLoc))
            Next
            ActTrn.Commit()
        End Using
        Return LabLst
    End Function

    ''' <summary>The entity shows: not hidden, and its layer is on and thawed.</summary>
    Private Function LabelShown(ByVal ActTrn As Transaction, ByVal WrkEnt As Entity) As Boolean
        If Not WrkEnt.Visible Then Return False
        If WrkEnt.LayerId.IsNull Then Return True
        Dim LayRec As LayerTableRecord = TryCast(ActTrn.GetObject(WrkEnt.LayerId, OpenMode.ForRead), LayerTableRecord)
        Return LayRec Is Nothing OrElse Not (LayRec.IsOff OrElse LayRec.IsFrozen)
    End Function
#End Region

End Module
