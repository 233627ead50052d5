' Moves drawing geometry to and from a file geodatabase folder by running external helper
' programs, with an XML DataSet in the temp folder as the exchange format. On load the form
' extracts the helpers and their libraries from a bundled archive into the temp folder, restores
' settings from the registry and reads the drawing's coordinate code. On closing it saves the
' settings and deletes those extracted files. For export, the select button groups picked entities
' by layer and kind with combined extents, and Accept turns them into tables, writes the XML and
' runs the export helper. For import, picking a folder runs the import helper and lists the tables
' it produced, and Accept draws the checked ones.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports System.IO
Imports System.IO.Compression
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

''' <summary>
''' Holds state shared between handlers: the drawing code read at load, the DataSet filled by an
''' import folder pick, and the two export dictionaries filled by the select button and read by
''' Accept.
''' </summary>
Public Class MapFileGdb

  ' *********************************************************************
  '
  ' ***************
  ' * Class Data  *
  ' ***************
  '
  Private DwgCod As String = ""
  ' *****
  ' * Workspace Constants
  ' *****
  '
  Private ObjKey As String = "MapFilGdb"

  ''' <summary>
  ''' Replaced by the import branch of FilSel and read by the import branch of Accept. The export
  ''' branch declares its own local DataSet of the same name, so export never reads or changes this
  ''' field.
  ''' </summary>
  Private DatSet As New DataSet
  ''' <summary>
  ''' Keyed exactly like ExpDic. Accept looks up ExtDic(TblNam) for every ExpDic key, so both
  ''' dictionaries must be filled and cleared together.
  ''' </summary>
  Private ExtDic As New Dictionary(Of String, Extents3d)
  ''' <summary>
  ''' Key is the upper-cased layer name plus a suffix naming the entity kind (_BI, _CI, _PT, _PL,
  ''' _PG). The value lists the ObjectIds of the entities under that key.
  ''' </summary>
  Private ExpDic As New Dictionary(Of String, List(Of ObjectId))

  ''' <summary>
  ''' GetTempPath ends with a separator, so plain concatenation gives a full path. These names must
  ''' match entries in the bundled archive, because MainForm_Load extracts them by file name.
  ''' </summary>
  Private ExpFil As String = Path.GetTempPath & "FileGDBEXP.exe"
  Private ImpFil As String = Path.GetTempPath & "FileGDBIMP.exe"
  Private WrpFil As String = Path.GetTempPath & "Esri.FileGDBAPI.dll"
  Private DllFil As String = Path.GetTempPath & "FileGDBAPI.dll"

  ' *********************************************************************
  '
  ' *****************************
  ' * Form And Control Routines *
  ' *****************************
  '
  Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click

    ' ***********************************
    ' * Get Source Selected For Routing *
    ' ***********************************
    '
    Select Case TabCon.SelectedTab.Name

      ' ImpGrd only has rows after FilSel has read a geodatabase, so an empty grid means no folder
      ' has been extracted yet.
      Case "ImpPag"

        ' ****************
        ' * Setup Import *
        ' ****************
        '
        If ImpGrd.RowCount > 0 Then

          ' Column 0 holds the checkbox and column 1 the table name, as the rows were added in
          ' FilSel. Only checked names are passed on, so unchecked tables are never drawn.
          Dim KeyLst As New List(Of String)
          For RowIdx As Integer = 0 To ImpGrd.RowCount - 1
            If ImpGrd(0, RowIdx).Value = True Then
              KeyLst.Add(CType(ImpGrd(1, RowIdx).Value, String))
            End If
          Next

          ' *******************
          ' * Route To Import *
          ' *******************
          '
          ComSupport.DrawDataSet(DatSet, KeyLst, ImpExt.Checked, ImpZom.Checked)

          ' The form closes only after DrawDataSet has returned, so drawing runs while the form is
          ' still open.
          Me.Close()

        Else

          ' *****************************
          ' * Cancelled -> Abort Import *
          ' *****************************
          '
          MsgBox("Nothing To Do!", vbOKOnly + vbExclamation, Text)

        End If

      ' Export needs ExpGrd rows, which only ExpSel fills, and a folder in FilFol. Every key in
      ' ExpDic is written, whatever the grid's checkboxes show.
      Case "ExpPag"

        ' ****************
        ' * Setup Export *
        ' ****************
        '
        If ExpGrd.RowCount > 0 Then

          ' ***************************************************
          ' * Is Output Folder Validly Specified - Then Write *
          ' ***************************************************
          '
          If IsValid(FilFol.Text) = True Then

            ' Both timing echoes measure from this start, so the second one reports the total time
            ' including the geometry pass.
            Dim StartDte As DateTime = Now

            ' ** Setup DataSet
            Dim DatSet As New DataSet
            DatSet.DataSetName = Path.GetFileNameWithoutExtension(FilFol.Text)

            ' _ALLPRJ_ gets one row per exported table, holding its extents, shape type, object
            ' count and coordinate system code.
            Dim AllPrjTbl As System.Data.DataTable = DatSet.Tables.Add
            AllPrjTbl.TableName = "_ALLPRJ_"
            AllPrjTbl.Columns.Add("TblNam", GetType(String))
            AllPrjTbl.Columns.Add("EasMin", GetType(Double))
            AllPrjTbl.Columns.Add("EasMax", GetType(Double))
            AllPrjTbl.Columns.Add("NorMin", GetType(Double))
            AllPrjTbl.Columns.Add("NorMax", GetType(Double))
            AllPrjTbl.Columns.Add("ElvMin", GetType(Double))
            AllPrjTbl.Columns.Add("ElvMax", GetType(Double))
            AllPrjTbl.Columns.Add("ShpTyp", GetType(String))
            AllPrjTbl.Columns.Add("RowCnt", GetType(Int32))
            AllPrjTbl.Columns.Add("EpsCod", GetType(Integer))

            Dim AllPtsTbl As System.Data.DataTable = DatSet.Tables.Add
            AllPtsTbl.TableName = "_ALLPTS_"
            AllPtsTbl.Columns.Add("I", GetType(Int32))
            AllPtsTbl.Columns.Add("X", GetType(Double))
            AllPtsTbl.Columns.Add("Y", GetType(Double))
            AllPtsTbl.Columns.Add("Z", GetType(Double))

            ' ** Loop Processing
            EchoString(ActEdt, "DS> Evaluating Geometry ... ", False)
            DoEvents()

            Dim DocDbs As Database = Application.DocumentManager.MdiActiveDocument.Database

            ' Entities are only opened for read. The commit just ends the transaction.
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction

              For Each KeyPair As KeyValuePair(Of String, List(Of ObjectId)) In ExpDic

                Dim TblNam As String = KeyPair.Key
                ' Keys end in an underscore and two letters, so the last two characters give the
                ' entity kind.
                Dim SufNam As String = TblNam.Substring(TblNam.Length - 2)
                Dim IdsLst As List(Of ObjectId) = KeyPair.Value
                Dim DwgExt As Extents3d = ExtDic(TblNam)

                Dim PrjRow As DataRow = AllPrjTbl.Rows.Add()
                PrjRow.Item("TblNam") = TblNam
                PrjRow.Item("EasMin") = DwgExt.MinPoint.X
                PrjRow.Item("EasMax") = DwgExt.MaxPoint.X
                PrjRow.Item("NorMin") = DwgExt.MinPoint.Y
                PrjRow.Item("NorMax") = DwgExt.MaxPoint.Y
                PrjRow.Item("ElvMin") = DwgExt.MinPoint.Z
                PrjRow.Item("ElvMax") = DwgExt.MaxPoint.Z
                PrjRow.Item("RowCnt") = IdsLst.Count

                ' A _BI key matches no case here, so ShpTyp stays empty for block tables.
                Select Case SufNam
                  Case "CI", "PT"
                    PrjRow.Item("ShpTyp") = "Point"
                  Case "PL"
                    PrjRow.Item("ShpTyp") = "Polyline"
                  Case "PG"
                    PrjRow.Item("ShpTyp") = "Polygon"
                End Select

                ' Every table gets the same code, taken from the drawing code read at load.
                PrjRow.Item("EpsCod") = Project.FindEpsgFromAlias(DwgCod)

                Dim RowTbl As System.Data.DataTable = DatSet.Tables.Add
                RowTbl.TableName = TblNam

                RowTbl.Columns.Add("_CRDBEG_", GetType(Int32))
                RowTbl.Columns.Add("_CRDEND_", GetType(Int32))
                RowTbl.Columns.Add("ObjHndVal", GetType(Int32))
                RowTbl.Columns.Add("ObjElvVal", GetType(Double))
                If SufNam = "CI" Then
                  RowTbl.Columns.Add("CirRadVal", GetType(Double))
                End If

                Dim ExtFldLst As List(Of DataField) = ExtendedFields(IdsLst)

                For Each ExtFld As DataField In ExtFldLst
                  With ExtFld
                    Select Case .FldTyp
                      Case "C"
                        RowTbl.Columns.Add(.FldNam, GetType(String))
                      Case "F"
                        RowTbl.Columns.Add(.FldNam, GetType(Double))
                      Case "N"
                        RowTbl.Columns.Add(.FldNam, GetType(Double))
                    End Select
                  End With
                Next

                For Each DwgRef As ObjectId In IdsLst
                  Dim DwgEnt As Entity = DwgRef.GetObject(OpenMode.ForRead)
                  Dim RowObj As DataRow = RowTbl.Rows.Add()
                  RowObj.Item("ObjHndVal") = DwgEnt.ObjectId.Handle.Value
                  Select Case SufNam
                    Case "BI", "CI", "PT"
                      ' ** Point
                      Dim DrwPnt As Point3d = Nothing
                      If SufNam = "BI" Then
                        ' ** Block
                        Dim BlkRef As BlockReference = DwgEnt
                        DrwPnt = BlkRef.Position
                      ElseIf SufNam = "CI" Then
                        ' ** Circle
                        Dim CirEnt As Circle = DwgEnt
                        RowObj.Item("CirRadVal") = CirEnt.Radius
                        DrwPnt = CirEnt.Center
                      ElseIf SufNam = "PT" Then
                        ' ** Point
                        Dim PntEnt As DBPoint = DwgEnt
                        DrwPnt = PntEnt.Position
                      End If
                      RowObj.Item("ObjElvVal") = DrwPnt.Z
                      ' Example: if _ALLPTS_ already holds 10 rows, RowNum is 11, both range ends
                      ' are 11, and one point row with I = 11 is added.
                      Dim RowNum As Integer = AllPtsTbl.Rows.Count + 1
                      RowObj.Item("_CRDBEG_") = RowNum
                      RowObj.Item("_CRDEND_") = RowNum

                      Dim PntObj As DataRow = AllPtsTbl.Rows.Add()
                      PntObj.Item("I") = RowNum
                      PntObj.Item("X") = DrwPnt.X
                      PntObj.Item("Y") = DrwPnt.Y
                      PntObj.Item("Z") = DrwPnt.Z

                    Case "PL", "PG"
                      ' ** Polyline or Polygon
                      IsClosed(DwgEnt)
                      ' Returns the vertex list that both the polygon check and the point rows
                      ' below use.
                      Dim SegLst As List(Of Point3d) = SupExtEntity.Points(DwgEnt, -1)
                      ' For "PG" tables the last entry of the point list, the closing repeat of
                      ' the first, is removed, so it is neither written to _ALLPTS_ nor counted
                      ' in _CRDEND_ (a shape flagged closed lists no such repeat).
                      If SufNam = "PG" AndAlso SupExtPoint3d.IsClosed(SegLst) Then
                        SegLst.RemoveAt(SegLst.Count - 1)
                      End If
                      ' Example: a 4-vertex polyline added when _ALLPTS_ holds 11 rows gives
                      ' _CRDBEG_ 12 and _CRDEND_ 15, and the loop writes rows with I = 12 to 15.
                      Dim RowNum As Integer = AllPtsTbl.Rows.Count + 1
                      RowObj.Item("_CRDBEG_") = RowNum
                      RowObj.Item("_CRDEND_") = RowNum + SegLst.Count - 1
                      ' The first vertex's Z gives the object elevation. SegLst must hold at least
                      ' one point here.
                      RowObj.Item("ObjElvVal") = SegLst(0).Z

                      For Each DrwPnt As Point3d In SegLst
                        Dim PntObj As DataRow = AllPtsTbl.Rows.Add()
                        PntObj.Item("I") = RowNum
                        PntObj.Item("X") = DrwPnt.X
                        PntObj.Item("Y") = DrwPnt.Y
                        PntObj.Item("Z") = DrwPnt.Z
                        RowNum += 1
                      Next

                  End Select

                  ' Reads the extended data stored under "DSMW_XDATA". Each returned key is used
                  ' directly as a column name of this table.
                  Dim FldDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(DwgEnt, "DSMW_XDATA")
                  For Each FldKey As KeyValuePair(Of String, String) In FldDic
                    RowObj.Item(FldKey.Key) = FldKey.Value
                  Next
                Next

              Next

              ActTrn.Commit()

            End Using

            EchoString(ActEdt, "DS> Evaluating Geometry ... " & Now.Subtract(StartDte).TotalSeconds.ToString("0.0000 Seconds"), True)
            DoEvents()

            ' ** Write XML Data
            Dim XmlNam As String = Path.GetTempPath & "tempfile"
            ' The same fixed base name is used for import and export. The helper receives it
            ' without an extension and finds the .xsd and .xml beside it.
            Dim XmlSch As String = XmlNam & ".xsd"
            Dim XmlFil As String = XmlNam & ".xml"

            ' The schema is written so the column types survive, because the XML alone would not
            ' keep them.
            DatSet.WriteXmlSchema(XmlSch)
            DatSet.WriteXml(XmlFil)

            ' ** Save Table
            Cursor = Cursors.WaitCursor

            ' The last folder segment is used only in the progress messages.
            Dim OutFol As String = SplitLast(FilFol.Text, "\")
            EchoString(ActEdt, "DS> Preparing FileGeodatabase [" & OutFol & "] ... ", False)
            DoEvents()

            ' The helper runs with no shell and no window, and the UI thread blocks on WaitForExit
            ' until it finishes. Its arguments are the XML base name then the output folder, each
            ' quoted so that paths with spaces stay whole.
            Using ExpCmd As New Process
              With ExpCmd
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                .StartInfo.Arguments = InQuotes(XmlNam, """") & " " & InQuotes(FilFol.Text, """")
                .StartInfo.FileName = ExpFil
                .Start()
                .WaitForExit()
              End With
            End Using

            EchoString(ActEdt, "DS> Preparing FileGeodatabase [" & OutFol & "] ... " & Now.Subtract(StartDte).TotalSeconds.ToString("0.0000 Seconds"), True)
            DoEvents()

            Cursor = Cursors.Default

            ' **
            ' * Clean Up Temp Files
            ' **
            '
            If Debugger.IsAttached = False Then
              ' These files stay on disk when a debugger is attached.
              File.Delete(XmlSch)
              File.Delete(XmlFil)
            End If

            DatSet = Nothing

            Me.Close()

          Else

            ' ***********************************
            ' * Cancelled -> Abort Export Setup *
            ' ***********************************
            '
            MsgBox("No Output Folder Designated!", vbOKOnly + vbExclamation, Text)

          End If

        Else

          ' ***********************************************
          ' * Cancelled -> Abort Export With No Selection *
          ' ***********************************************
          '
          MsgBox("Nothing To Do!", vbOKOnly + vbExclamation, Text)

        End If

    End Select

  End Sub

  Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click

    Me.Close()

  End Sub

  ''' <summary>
  ''' This only changes the grid checkboxes, which the export branch of Accept does not read.
  ''' </summary>
  Private Sub ExpAll_Click(sender As Object, e As System.EventArgs) Handles ExpAll.Click

    For RowIdx As Integer = 0 To ExpGrd.Rows.Count - 1
      ExpGrd(0, RowIdx).Value = True
    Next

  End Sub

  Private Sub ExpNon_Click(sender As Object, e As System.EventArgs) Handles ExpNon.Click

    For RowIdx As Integer = 0 To ExpGrd.Rows.Count - 1
      ExpGrd(0, RowIdx).Value = False
    Next

  End Sub

  ''' <summary>
  ''' The form is hidden while the user picks objects and shown again at the end whatever the
  ''' result. Both dictionaries are cleared only when the selection succeeds, so a cancelled pick
  ''' keeps the earlier grouping.
  ''' </summary>
  Private Sub ExpSel_Click(sender As System.Object, e As System.EventArgs) Handles ExpSel.Click

    FormHide(ActEdt, Me, False)

    Dim SelSet As PromptSelectionResult = ActEdt.GetSelection()
    If SelSet.Status = PromptStatus.OK Then

      ' *****************************
      ' * Compile List Of ObjectIds *
      ' *****************************
      '
      ExpDic.Clear()
      ExtDic.Clear()

      ' Fetched once for display in every grid row.
      Dim PrjNum As Integer = Project.FindEpsgFromAlias(DwgCod)

      Dim IdsLst As New List(Of ObjectId)(SelSet.Value.GetObjectIds)
      ExpRes.Text = "(" & Format(IdsLst.Count) & ") Objects Selected"

      Dim DocDbs As Database = Application.DocumentManager.MdiActiveDocument.Database

      Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction

        For Each DwgRef As ObjectId In IdsLst
          Dim DwgEnt As Entity = DwgRef.GetObject(OpenMode.ForRead)
          Dim DrwLyr As String = DwgEnt.Layer.ToUpper
          ' The closed flag decides between _PG and _PL for polylines.
          Dim DrwClo As Boolean = IsClosed(DwgEnt)
          Dim ObjTyp As String = SplitLast(DwgEnt.GetType().ToString(), "")
          ' Example: a closed polyline on layer "roads" is keyed "ROADS_PG". Types matching no
          ' case keep the bare upper-cased layer name as their key.
          Select Case ObjTyp
            Case "BlockREeference"
              Dim BlkRef As BlockReference = DwgEnt
              Dim BlkRec As BlockTableRecord = CType(BlkRef.BlockTableRecord.GetObject(OpenMode.ForRead), BlockTableRecord)
              DrwLyr = DrwLyr & "_BI"
            Case "Circle"
              ' ** Circle
              DrwLyr = DrwLyr & "_CI"
            Case "DBPoint"
              ' ** Point
              DrwLyr = DrwLyr & "_PT"
            Case "Polyline"
              ' ** Polyline Or Polygon
              DrwLyr = DrwLyr & IIf(DrwClo = True, "_PG", "_PL")
          End Select

          ' *
          ' * Layername Dictionary For Referenced Block
          ' *
          If ExpDic.ContainsKey(DrwLyr) = False Then
            ' The new list starts with this entity's id, and later entities with the same key are
            ' appended.
            ExpDic.Add(DrwLyr, SupExtObjectId.ToList(DwgRef))
          Else
            ExpDic(DrwLyr).Add(DwgRef)
          End If

          ' *
          ' * Layername Extents Dictionary For Block
          ' *
          If ExtDic.ContainsKey(DrwLyr) = False Then
            ' The first entity's extents start the key's box, and later entities enlarge it.
            ExtDic.Add(DrwLyr, DwgEnt.GeometricExtents)
          Else
            Dim LyrExt As Extents3d = ExtDic(DrwLyr)
            LyrExt.AddExtents(DwgEnt.GeometricExtents())
            ExtDic(DrwLyr) = LyrExt
          End If
        Next

        ActTrn.Commit()

      End Using

      ExpGrd.Rows.Clear()
      For Each KeyPair As KeyValuePair(Of String, List(Of ObjectId)) In ExpDic
        ' The grid columns are checkbox, key, object count, shape label, coordinate system code
        ' and drawing code.
        ExpGrd.Rows.Add(True, KeyPair.Key, KeyPair.Value.Count,
                        OutputType(KeyPair.Key),
                        PrjNum, DwgCod)
      Next
      ' Sorts ascending by the key column.
      SupExtDataGrid.Sort(ExpGrd, 1, "A")

      ' ***
      ' * Unselect Selected Option
      ' ***
      '
      ExpGrd.CurrentCell = Nothing

    End If

    FormShow(ActEdt, Me, False)

  End Sub

  ''' <summary>
  ''' On the import page, picking a folder immediately runs the import helper and fills the grid. On
  ''' the export page it only records the folder.
  ''' </summary>
  Private Sub FilSel_Click(sender As System.Object, e As System.EventArgs) Handles FilSel.Click

    ' *******************************************
    ' * Parse Control Selection As Applicable *
    ' *******************************************
    '
    Select Case TabCon.SelectedTab.Name

      Case "ImpPag"

        ' ****************
        ' * Setup Import *
        ' ****************
        '
        Using FolDlg As New FolderBrowserDialog
          With FolDlg
            .Description = "Select Folder"
            .ShowNewFolderButton = False
            .SelectedPath = FilFol.Text
          End With
          Select Case FolDlg.ShowDialog()
            Case DialogResult.OK
              FilFol.Text = FolDlg.SelectedPath

              Dim StartDte As DateTime = Now

              Dim FolNam As String = SplitLast(FilFol.Text, "\")

              Dim XmlNam As String = Path.GetTempPath & "tempfile"
              Dim XmlSch As String = XmlNam & ".xsd"
              Dim XmlFil As String = XmlNam & ".xml"

              ' Old files are deleted first so that the exists check below succeeds only if the
              ' helper wrote new ones. File.Delete does not fail when the file is absent.
              File.Delete(XmlSch)
              File.Delete(XmlFil)

              Cursor = Cursors.WaitCursor

              EchoString(ActEdt, "DS> Extracting FileGeodatabase [" & FolNam & "] ... ", False)
              DoEvents()

              Using ExtCmd As New Process
                With ExtCmd
                  .StartInfo.UseShellExecute = False
                  .StartInfo.RedirectStandardOutput = True
                  .StartInfo.CreateNoWindow = True
                  ' The arguments run the other way from export: the source folder first, then the
                  ' XML base name.
                  .StartInfo.Arguments = InQuotes(FilFol.Text, """") & " " & InQuotes(XmlNam, """")
                  .StartInfo.FileName = ImpFil
                  .Start()
                  .WaitForExit()
                End With
              End Using

              EchoString(ActEdt, "DS> Extracting FileGeodatabase [" & FolNam & "] ... " & Now.Subtract(StartDte).TotalSeconds.ToString("0.0000 Seconds"), True)
              DoEvents()

              Cursor = Cursors.Default

              ' ** Import XML Data
              If File.Exists(XmlSch) = True AndAlso
                     File.Exists(XmlFil) = True Then

                ' Replaces the class DataSet that the import branch of Accept will draw from.
                DatSet = New DataSet
                DatSet.ReadXmlSchema(XmlSch)
                DatSet.ReadXml(XmlFil)

                ImpGrd.Rows.Clear()

                Dim AllPrjTbl As System.Data.DataTable = DatSet.Tables("_ALLPRJ_")
                For Each PrjRow As DataRow In AllPrjTbl.Rows
                  ' A code of "0" means no coordinate system, so both the code and name columns
                  ' are left blank.
                  Dim Prjnum As String = PrjRow.Item("EpsCod")
                  Dim PrjNam As String = ""
                  If Prjnum <> "0" Then
                    PrjNam = Project.FindAliasFromEpsg(CInt(Prjnum))
                  Else
                    Prjnum = ""
                  End If
                  ImpGrd.Rows.Add(True, PrjRow.Item("TblNam"), PrjRow.Item("ShpTyp"), Prjnum, PrjNam)
                Next

                If Debugger.IsAttached = False Then
                  File.Delete(XmlSch)
                  File.Delete(XmlFil)
                End If

              Else

                MsgBox("Error Reading Source FileGBD Folder", vbOKOnly + vbExclamation, Text)

              End If

          End Select
        End Using

        ' ***
        ' * Unselect Selected Option
        ' ***
        '
        ImpGrd.CurrentCell = Nothing

      ' Export only stores the chosen folder here. Writing waits for Accept.
      Case "ExpPag"

        ' ****************
        ' * Setup Export *
        ' ****************
        '
        Using FolDlg As New FolderBrowserDialog
          With FolDlg
            .Description = "Output Folder"
            .ShowNewFolderButton = True
          End With
          Select Case FolDlg.ShowDialog()
            Case DialogResult.OK
              FilFol.Text = FolDlg.SelectedPath
          End Select
        End Using

    End Select

    ' Pumps pending UI messages after the blocking dialog and helper run.
    DoEvents()

  End Sub

  Private Sub ImpAll_Click(sender As System.Object, e As System.EventArgs) Handles ImpAll.Click

    For RowIdx As Integer = 0 To ImpGrd.Rows.Count - 1
      ImpGrd(0, RowIdx).Value = True
    Next

  End Sub

  Private Sub ImpNon_Click(sender As System.Object, e As System.EventArgs) Handles ImpNon.Click

    For RowIdx As Integer = 0 To ImpGrd.Rows.Count - 1
      ImpGrd(0, RowIdx).Value = False
    Next

  End Sub

  ''' <summary>
  ''' An empty result means no system was chosen. The choice is applied to grid rows that are
  ''' selected, not to checked rows, and fills columns 3 and 4.
  ''' </summary>
  Private Sub ImpSys_Click(sender As System.Object, e As System.EventArgs) Handles ImpSys.Click

    Dim CrdSys As String = Project.SelectSystem("")
    If CrdSys.Length > 0 Then
      For RowIdx As Integer = 0 To ImpGrd.RowCount - 1
        If ImpGrd.Rows(RowIdx).Selected = True Then
          ImpGrd(3, RowIdx).Value = Project.FindEpsgFromAlias(CrdSys)
          ImpGrd(4, RowIdx).Value = CrdSys
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Settings are stored under the MapWorks key with this form's key, and read back in
  ''' MainForm_Load.
  ''' </summary>
  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    ' *************************
    ' * Save Control Settings *
    ' *************************
    '
    RegPutValue("MapWorks", ObjKey, "ImpExt", ImpExt.Checked)
    RegPutValue("MapWorks", ObjKey, "ImpZom", ImpZom.Checked)

    RegPutValue("MapWorks", ObjKey, "LstPag", TabCon.SelectedTab.Name)

    ' ******************
    ' * Clean Up Files *
    ' ******************
    '
    File.Delete(ExpFil)
    ' Each file extracted at load is deleted here, so the helpers exist only while the form is
    ' open.
    File.Delete(ExpFil & ".config")
    File.Delete(ImpFil)
    File.Delete(ImpFil & ".config")
    File.Delete(WrpFil)
    File.Delete(DllFil)

  End Sub

  Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    ' *************************
    ' * Set Theme Environment *
    ' *************************
    '
    If DarkTheme(ActEdt) = True Then
      SetDark(Me)
    End If

    ' *******************
    ' * Set Environment *
    ' *******************
    '
    If Debugger.IsAttached = False Then
      ' The prefix is added only when no debugger is attached.
      Text = "MapWorks " & Text
    End If

    ' *************************
    ' * Get Control Settings *
    ' *************************
    '
    ImpExt.Checked = RegGetValue("MapWorks", ObjKey, "ImpExt", True)
    ' The defaults apply when no setting has been saved yet: extents on, zoom off.
    ImpZom.Checked = RegGetValue("MapWorks", ObjKey, "ImpZom", False)

    ' ***
    ' * Display Selected Workspace Page
    ' ***
    '
    Dim ObjPag As String = RegGetValue("MapWorks", ObjKey, "LstPag", "ImpPag")
    ' Pages are found by name, using the name saved at closing. The import page is the default.
    TabCon.SelectedTab = TabCon.TabPages(ObjPag)

    ' ************************
    ' * Get Code And Display *
    ' ************************
    '
    Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
      ' The drawing code feeds the export grid and the _ALLPRJ_ code, and also the title shown
      ' here.
      DwgCod = Project.DwgCodeGet()
      ' Without a valid code, the import coordinate system column is hidden and its button
      ' disabled.
      If IsValid(DwgCod) = True Then
        ' ** Display Code Description As Applicable
        Dim CrdSys As Project.PrjDatRec = Project.SystemDetails(DwgCod)
        Text &= " - " & Project.DisplayDescription(CrdSys)
      Else
        ' ** Recompile Column Styles
        ImpGrd.Columns("CrdSys").Visible = False
        ' ** Enable System Control
        ImpSys.Enabled = False
      End If
      ActTrn.Commit()
    End Using

    DoEvents()

    ' *********************************************
    ' * Decompress Support Executable To Temp Dir *
    ' *********************************************
    '
    Dim ExeFil As String = My.Application.Info.DirectoryPath & "\SupportExec.bin"

    ' Each call extracts one named entry of the archive in the application folder into the temp
    ' folder, matching the paths set in the fields.
    DecompressFile(ExeFil, Path.GetFileName(ExpFil), Path.GetTempPath)
    DecompressFile(ExeFil, Path.GetFileName(ExpFil & ".config"), Path.GetTempPath)
    DecompressFile(ExeFil, Path.GetFileName(ImpFil), Path.GetTempPath)
    DecompressFile(ExeFil, Path.GetFileName(ImpFil & ".config"), Path.GetTempPath)
    DecompressFile(ExeFil, Path.GetFileName(WrpFil), Path.GetTempPath)
    DecompressFile(ExeFil, Path.GetFileName(DllFil), Path.GetTempPath)

    ' *
    ' * Populate UI Field
    ' *
    '
    FilFol.Text = DwgPath(ActEdt)

  End Sub

  Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click

    ShowHelp(ActEdt, ObjKey)

  End Sub

  ' *********************************************************************
  '
  ' ********************
  ' * Helper Functions *
  ' ********************
  '
  Private Function OutputType(LayNam As String) As String

    ' "???" is returned for any suffix not listed, including _BI and keys that have no kind
    ' suffix.
    Dim OutTyp As String = "???"

    ' Takes the text after the last underscore, for example "ROADS_PG" gives "PG" and so
    ' "Polygon". A name with no underscore is compared whole, because LastIndexOf returns -1.
    Select Case LayNam.Substring(LayNam.LastIndexOf("_") + 1)
      Case "CI"
        OutTyp = "Point"
      Case "PL"
        OutTyp = "Polyline"
      Case "PG"
        OutTyp = "Polygon"
      Case "PT"
        OutTyp = "Point"
    End Select

    Return OutTyp

  End Function

End Class
