' A Windows Forms dialog for browsing folders, listing the grid and TIN surface files found there,
' and showing the header of the file the user clicks. The folder tree fills lazily: each drive or
' folder node gets a "." placeholder child, which is swapped for its real subfolders when the node
' is expanded or selected. Selecting a folder sets CurPth and refills the file list. Clicking a
' file calls Preview, which reads the file through ComSurFileIO and stores its extents in MinPnt
' and MaxPnt for the draw, show and zoom buttons to use. IsInit silences the tree and list
' handlers while controls are rebuilt, and the folder, header-only flag and splitter width are
' saved to the registry under ObjKey.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SurReview
  ''' <summary>
  ''' Tree path of the last node DirTreAdd filled, so a second call for the same node in a row adds
  ''' nothing.
  ''' </summary>
  Private LstPth As String
  ''' <summary>
  ''' Starts True so handlers raised while the form loads do nothing until DirTreInit and
  ''' MainForm_Load clear it.
  ''' </summary>
  Private IsInit As Boolean = True
  ''' <summary>
  ''' CurPth is the folder shown, CurFil the full path of the last previewed file, and WrkPth the
  ''' folder read from the registry.
  ''' </summary>
  Private WrkPth, CurPth, CurFil As String
  '
  '  Grid Variables
  '
  Private GrdHed As GridSupport.GridHeader
  ''' <summary>
  ''' Passed with GrdHed to ComSurFileIO.ReadGridFile in Preview; only header values are displayed.
  ''' </summary>
  Private GrdDat(,) As Double
  '
  '  Tin Variables
  '
  Private TinHed As TinSupport.OldHeader
  ''' <summary>
  ''' Passed with TinHed, TinEdg and TinLnk to ComSurFileIO.ReadTinFile in Preview.
  ''' </summary>
  Private TinPts() As Point3d
  Private TinLnk() As TinSupport.TinTriangle
  Private TinEdg() As TinSupport.TinEdge
  ''' <summary>
  ''' Extents of the last file read successfully; until one is read they hold the default point
  ''' (0,0,0).
  ''' </summary>
  Private MinPnt, MaxPnt As Point3d
  '
  '  Shared Variables
  '
  Private ObjKey As String = "SurFilRev"
  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    WrkPth = CurPth
    Me.Close()
  End Sub
  Private Sub CpyClp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CpyClp.Click
    Clipboard.SetText(CurFil)
  End Sub
  ''' <summary>
  ''' Adds each subfolder of the directory whose path is the node's Name as a child keyed by its
  ''' full path, giving it a "." placeholder when it has subfolders of its own.
  ''' </summary>
  Private Sub DirTreAdd(ByVal ParNod As TreeNode)
    If ParNod Is Nothing Then Return
    If ParNod.FullPath = LstPth Then Return
    Dim ChdNod As New TreeNode
    Dim CurDir As New IO.DirectoryInfo(ParNod.Name)
    ' The whole attribute value must equal one of these numbers, so a folder with any other
    ' combination of attribute flags is left out of the tree.
    Dim Fltr As New List(Of Integer)({16, 17, 48, 8192 + 16, 8192 + 48})
    For Each DirI As IO.DirectoryInfo In CurDir.GetDirectories
      If Fltr.Contains(DirI.Attributes) Then
        ChdNod = ParNod.Nodes.Add(DirI.FullName, DirI.Name, 5, 5)
        Try
          ' If listing the child's subfolders is denied, the child simply gets no placeholder and
          ' no expand button.
          If DirI.GetDirectories.GetUpperBound(0) >= 0 Then ChdNod.Nodes.Add(".")
        Catch ex As UnauthorizedAccessException
        End Try
      End If
    Next
    LstPth = ParNod.FullPath
  End Sub
  Private Sub DirTre_AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles DirTre.AfterExpand
    If IsInit Then Return
    ' Only nodes still holding the placeholder are filled, and the placeholder is removed first so
    ' it does not remain among the real children.
    If e.Node.FirstNode.Text <> "." Then Return
    DirTre.Nodes.Remove(e.Node.FirstNode)
    DirTreAdd(e.Node)
  End Sub
  Private Sub DirTre_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles DirTre.AfterSelect
    If IsInit Then Return
    ' A folder with no children yet is filled on selection as well as on expansion.
    If e.Node.Nodes.Count = 0 Then DirTreAdd(e.Node)
    ' Node Names are full directory paths, so this gives the folder to list.
    CurPth = DirTre.SelectedNode.Name
    FileListFill()
    ' Leaves no row current, so nothing is previewed until a row is clicked.
    FilLst.CurrentCell = Nothing
  End Sub
  Private Sub DirTreInit()
    ' Kind is the image index shown for each drive node.
    Dim CurNod, RotNod As TreeNode, Kind As Short
    '
    '  Set Flags..
    '
    IsInit = True
    DirTre.Nodes.Clear()
    ' The root is keyed "Root"; FormClosing refuses to save that key as a folder.
    RotNod = DirTre.Nodes.Add("Root", "My Computer", 0, 0)
    For Each DrvI As IO.DriveInfo In IO.DriveInfo.GetDrives
      If DrvI.IsReady Then
        Select Case DrvI.DriveType
          Case IO.DriveType.CDRom : Kind = 2
          Case IO.DriveType.Fixed : Kind = 1
          Case IO.DriveType.Network : Kind = 3
          Case IO.DriveType.Removable : Kind = 4
          ' Any other drive type reuses the CD image.
          Case Else : Kind = 2
        End Select
        Dim RotPth As String = DrvI.RootDirectory.ToString.ToUpper
        ' For a drive "C:\" the key stays "C:\" and the text becomes the volume label followed by
        ' " (C:) ", with Mid dropping the trailing backslash.
        Dim RotDes As String = DrvI.VolumeLabel & " (" & Mid(RotPth, 1, Len(RotPth) - 1) & ") "
        CurNod = RotNod.Nodes.Add(RotPth, RotDes, Kind, Kind)
        CurNod.Nodes.Add(".")
      End If
    Next
    RotNod.Expand()
    IsInit = False
  End Sub
  ''' <summary>
  ''' Walks down the target path, filling and expanding each ancestor node so that the target's node
  ''' exists, then selects it.
  ''' </summary>
  Private Sub DirTreSet(ByVal TarFol As String)
    Dim CurNod, SubNod As TreeNode, CurDir As String = ""
    If IO.Directory.Exists(TarFol) Then
      ' Indexing by key looks only at top-level nodes, where only "Root" is, so for a folder path
      ' this is Nothing and the walk runs.
      CurNod = DirTre.Nodes(TarFol)
      If CurNod Is Nothing Then
        ' "D:\Data\Sur" splits into "D:", "Data" and "Sur", and CurDir grows to "D:\", "D:\Data"
        ' and "D:\Data\Sur", matching drive keys with their trailing backslash and folder keys
        ' without one.
        Dim DirSpl() As String = Split(TarFol, "\")
        For CurId As Short = 0 To UBound(DirSpl)
          If CurId = 0 Then
            CurDir = CurDir & DirSpl(CurId) & "\"
          ElseIf CurId = 1 Then
            CurDir = CurDir & DirSpl(CurId)
          Else
            CurDir = CurDir & "\" & DirSpl(CurId)
          End If
          Dim DrvNod() As TreeNode = DirTre.Nodes.Find(CurDir, True)
          If DrvNod.Length > 0 Then
            SubNod = DrvNod(0)
            ' The placeholder stays first, so the Expand below raises AfterExpand, which removes
            ' it; that handler's call to DirTreAdd then returns early because LstPth already
            ' matches.
            DirTreAdd(SubNod)
            SubNod.Expand()
          End If
        Next
      End If
    End If
    ' Top-level lookup again; MainForm_Load then finds the node with a recursive Find.
    CurNod = DirTre.Nodes(TarFol)
    DirTre.SelectedNode = CurNod
    DirTre.Focus()
  End Sub
  Private Sub ExtDrw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtDrw.Click
    ' "D" adds a rectangle entity, "S" draws temporary vectors, and "Z" zooms to the extents.
    ExtProcess("D")
  End Sub
  Private Sub ExtSho_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtSho.Click
    ExtProcess("S")
  End Sub
  Private Sub ExtZom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtZom.Click
    ExtProcess("Z")
  End Sub

  Private Sub FilLst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilLst.Click
    If IsInit Then Return
    If FilLst.Rows.Count <= 0 Then Return
    If FilLst.CurrentCell Is Nothing Then Return
    ' Column 0 holds the file name, which is joined to CurPth.
    Dim FilNam As String = FilLst(0, FilLst.CurrentCell.RowIndex).Value
    Dim FulPth As String = CurPth & "\" & FilNam
    If IO.File.Exists(FulPth) Then Preview(FulPth)
  End Sub
  Private Sub FileListFill()
    Dim Name, Size, Date_Renamed, Type As String
    If IsInit Then Return
    If IO.Directory.Exists(CurPth) = False Then Return
    FilLst.Rows.Clear()
    '
    '  Get List of Files..
    '
    Dim CurDir As New IO.DirectoryInfo(CurPth)
    Dim FilTyp As New List(Of String)
    ' Filter strings are ";"-separated patterns; a file is listed only when "*" plus its extension
    ' exactly equals one, case included.
    FilTyp.AddRange(SupExtStrings.ExtString(GridSupport.GrdImportFilters).Split(";"))
    FilTyp.AddRange(SupExtStrings.ExtString(TinSupport.TinImportFilters).Split(";"))
    ' Raised while rows are added so FilLst events stay quiet.
    IsInit = True
    For Each FilI As IO.FileInfo In CurDir.GetFiles("*.*")
      If FilTyp.Contains("*" & FilI.Extension) Then
        Name = FilI.Name
        ' Shows whole kilobytes, so 2,560,000 bytes gives "2,500 kb".
        Size = Format(FileLen(FilI.FullName) / 1024, "###,###,##0") & " kb"
        Date_Renamed = CStr(FilI.LastWriteTime)
        Type = ComSurFileIO.SurImpFmtDesc(FilI.Extension)
        FilLst.Rows.Add(Name, Size, Date_Renamed, Type)
      End If
    Next
    IsInit = False
  End Sub
  Private Sub Help_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Help.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
  End Sub
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    ' Only a real folder path containing a backslash is remembered.
    If CurPth <> "Root" And InStr(CurPth, "\") > 0 Then
      SupExtRegistry.RegPutValue("MapWorks", ObjKey, "WrkPth", CurPth)
    End If
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HdrOnl", HdrOnl.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
  End Sub
  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
    If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
    ' Falls back to the process's current directory when nothing is saved.
    WrkPth = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "WrkPth", CurDir())
    SplCon.SplitterDistance = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
    CurPth = WrkPth
    DirTreInit()
    DirTreSet(CurPth)
    ' A recursive search finds the folder node that DirTreSet built, since its own top-level
    ' lookup could not.
    Dim CurNod() As TreeNode = DirTre.Nodes.Find(CurPth, True)
    If CurNod.Length > 0 Then
      DirTre.SelectedNode = CurNod(0)
      CurPth = DirTre.SelectedNode.Name
    End If
    FileListFill()
    FilLst.CurrentCell = Nothing
    IsInit = False
    Cancel.Focus()
  End Sub
  Private Sub TbrCpy_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrCpy.Click
    SupExtDataGrid.SendToClipboard(ResGrd)
  End Sub
  Private Sub TbrSav_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrSav.Click
    SupExtDataGrid.SendToFile(ResGrd)
  End Sub
  Private Sub TbrPrt_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrPrt.Click
    SupExtDataGrid.SendToBrowser(ResGrd)
  End Sub
  Private Sub TbrTbl_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrTbl.Click
    If FilLst.CurrentCell Is Nothing Then Return
    ' Tags the grid with the previewed file's path in forward-slash form before sending the table.
    ResGrd.Tag = (CurPth & "\" & FilLst(0, FilLst.CurrentCell.RowIndex).Value).Replace("\", "/")
    SupExtDataGrid.SendToTable(ResGrd)
  End Sub
  Private Sub TbrExl_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrExl.Click
    SupExtDataGrid.SendToExcel(ResGrd, False)
  End Sub
  Private Sub TbrWrd_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TbrWrd.Click
    SupExtDataGrid.SendToWord(ResGrd, False)
  End Sub
  Private Sub ExtProcess(ByVal ProCmd As String)
    ' Local copies of the extents used by all three commands.
    Dim MinPnt As Point3d = Me.MinPnt, MaxPnt As Point3d = Me.MaxPnt
    Select Case ProCmd
      Case "D"
        Using TrnLck As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
          Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
          ' Vertices go lower-left, upper-left, upper-right, lower-right, and Closed joins the
          ' last back to the first.
          Dim CurPlg As Polyline = New Polyline(4)
          CurPlg.SetDatabaseDefaults()
          CurPlg.ColorIndex = 256
          CurPlg.Closed = True
          CurPlg.AddVertexAt(0, New Point2d(MinPnt.X, MinPnt.Y), 0, 0, 0)
          CurPlg.AddVertexAt(1, New Point2d(MinPnt.X, MaxPnt.Y), 0, 0, 0)
          CurPlg.AddVertexAt(2, New Point2d(MaxPnt.X, MaxPnt.Y), 0, 0, 0)
          CurPlg.AddVertexAt(3, New Point2d(MaxPnt.X, MinPnt.Y), 0, 0, 0)
          MdlSpc.AppendEntity(CurPlg)
          ' The new entity must be registered with the transaction; without Commit, disposing it
          ' would discard the rectangle.
          TrnLck.AddNewlyCreatedDBObject(CurPlg, True)
          TrnLck.Commit()
        End Using
      Case "S"
        ' Four temporary red vectors outline the extents at Z 0 and are not saved in the drawing.
        SupExtEditor.GrDraw(New Point3d(MinPnt.X, MinPnt.Y, 0), New Point3d(MinPnt.X, MaxPnt.Y, 0), 1, True)
        SupExtEditor.GrDraw(New Point3d(MinPnt.X, MaxPnt.Y, 0), New Point3d(MaxPnt.X, MaxPnt.Y, 0), 1, True)
        SupExtEditor.GrDraw(New Point3d(MaxPnt.X, MaxPnt.Y, 0), New Point3d(MaxPnt.X, MinPnt.Y, 0), 1, True)
        SupExtEditor.GrDraw(New Point3d(MaxPnt.X, MinPnt.Y, 0), New Point3d(MinPnt.X, MinPnt.Y, 0), 1, True)
        SupExtEditor.ActEdt.UpdateScreen()
      Case "Z"
        SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, MinPnt, MaxPnt, 0.1F)
    End Select
    ' Lets the editor repaint before control returns to the dialog.
    SupGenSystem.DoEvents()
  End Sub
  ''' <summary>
  ''' Chooses the reader by extension, checking grid filters before TIN ones, and fills ResGrd with
  ''' header values.
  ''' </summary>
  Private Sub Preview(ByVal FilNam As String)
    Dim ExtNam As String
    ResGrd.Rows.Clear()
    CurFil = FilNam
    DatFrm.Text = "File Data"
    ExtNam = IO.Path.GetExtension(FilNam)
    ' A substring test on the joined filter string, so an extension in both lists is read as a
    ' grid.
    If SupExtStrings.ExtString(GridSupport.GrdImportFilters).Contains(ExtNam) Then
      TypGrd.Checked = True
      ' On a failed read the grid stays empty, the title stays "File Data", and MinPnt and MaxPnt
      ' keep the previous file's extents.
      If ComSurFileIO.ReadGridFile(FilNam, GrdHed, GrdDat, HdrOnl.Checked) Then
        DatFrm.Text = IO.Path.GetFileName(FilNam)
        ' Any positive null value is shown as -32767.
        If GrdHed.NulVal > 0 Then GrdHed.NulVal = -32767
        MinPnt = New Point3d(GrdHed.EasMin, GrdHed.NorMin, GrdHed.ElvMin)
        MaxPnt = New Point3d(GrdHed.EasMax, GrdHed.NorMax, GrdHed.ElvMax)
        ResGrd.Rows.Clear()
        ResGrd.Rows.Add("LLX:", Format(GrdHed.EasMin, "0.0000"))
        ResGrd.Rows.Add("LLY:", Format(GrdHed.NorMin, "0.0000"))
        ResGrd.Rows.Add("URX:", Format(GrdHed.EasMax, "0.0000"))
        ResGrd.Rows.Add("URY:", Format(GrdHed.NorMax, "0.0000"))
        ResGrd.Rows.Add("MinElv:", Format(GrdHed.ElvMin, "0.0000"))
        ResGrd.Rows.Add("MaxElv:", Format(GrdHed.ElvMax, "0.0000"))
        ResGrd.Rows.Add("Rows:", Format(GrdHed.NumRow, "0"))
        ResGrd.Rows.Add("Cols:", Format(GrdHed.NumCol, "0"))
        ResGrd.Rows.Add("CelWid:", Format(GrdHed.CelWid, "0.0000"))
        ResGrd.Rows.Add("CelHgt:", Format(GrdHed.CelHgt, "0.0000"))
        ResGrd.Rows.Add("Rotate:", Format(GrdHed.Rotate, "0.0000"))
        ' An empty format string yields the value's default text form.
        ResGrd.Rows.Add("Null:", Format(GrdHed.NulVal, ""))
        ResGrd.Rows.Add("Desc:", GrdHed.DesStr)
        ResGrd.Rows.Add("ProjCode:", Format(GrdHed.PrjCod, "0"))
        ResGrd.Rows.Add("Creator:", GrdHed.CreNam)
        ResGrd.Rows.Add("Created:", Format(GrdHed.DatTim, ""))
      End If
    ElseIf SupExtStrings.ExtString(TinSupport.TinImportFilters).Contains(ExtNam) Then
      TypTin.Checked = True
      ' HdrOnl is passed so the reader can skip the body and load just the header.
      If ComSurFileIO.ReadTinFile(FilNam, TinHed, TinEdg, TinLnk, TinPts, HdrOnl.Checked) Then
        DatFrm.Text = IO.Path.GetFileName(FilNam)
        MinPnt = New Point3d(TinHed.EasMin, TinHed.NorMin, TinHed.ElvMin)
        MaxPnt = New Point3d(TinHed.EasMax, TinHed.NorMax, TinHed.ElvMax)
        ResGrd.Rows.Clear()
        ResGrd.Rows.Add("LLX:", Format(TinHed.EasMin, "0.0000"))
        ResGrd.Rows.Add("LLY:", Format(TinHed.NorMin, "0.0000"))
        ResGrd.Rows.Add("URX:", Format(TinHed.EasMax, "0.0000"))
        ResGrd.Rows.Add("URY:", Format(TinHed.NorMax, "0.0000"))
        ResGrd.Rows.Add("MinElv:", Format(TinHed.ElvMin, "0.0000"))
        ResGrd.Rows.Add("MaxElv:", Format(TinHed.ElvMax, "0.0000"))
        ResGrd.Rows.Add("Edges:", Format(TinHed.NumEdg, "0"))
        ResGrd.Rows.Add("Points:", Format(TinHed.NumPts, "0"))
        ResGrd.Rows.Add("Triangles:", Format(TinHed.NumTri, "0"))
        ResGrd.Rows.Add("Desc:", TinHed.DesStr)
        ResGrd.Rows.Add("ProjCode:", Format(TinHed.PrjCod, "0"))
        ResGrd.Rows.Add("Creator:", TinHed.CreNam)
        ResGrd.Rows.Add("Created:", Format(TinHed.DatTim, ""))
      End If
    End If
  End Sub
End Class
