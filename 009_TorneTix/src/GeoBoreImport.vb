' Imports boreholes into the active drawing from one of four sources, chosen by the selected tab:
' a list of .hol files, a pair of CSV header and geology files, an .ags text file, or a database
' with point and sample tables. Each accept function builds, for every borehole, a name/value map,
' an xdata list and a segment table holding code, description, thickness, running depth and
' elevation. It then inserts the borehole block at the collar position, attaches the xdata and
' passes the table to GeoBoreSupport.SetBoreData, all inside one transaction that is committed
' after the loop. The file-picker and selection handlers fill each tab's combo boxes with field
' names and guessed defaults, and the accept functions later look up columns by those names, so
' the pickers must run first. The selected tab is saved to the registry on close and restored on
' load.
Imports Teigha.Geometry

Partial Public Class GeoBoreImport
#Region " Variables "
  ''' <summary>
  ''' Registry subkey under "MapWorks" for the last selected tab, and the topic key passed to the
  ''' help viewer.
  ''' </summary>
  Private ObjKey As String = "GeoBorImp"
  ''' <summary>
  ''' Code-to-strata lookup used by GinAccept for descriptions. It is filled only when the .cst file
  ''' exists and is kept between accepts, so a table loaded earlier stays in use if the file is
  ''' later missing.
  ''' </summary>
  Private StrTbl As System.Data.DataTable = Nothing
#End Region

#Region " Initialize "
#End Region

#Region " Button Control Handlers "
  Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
    Dim Sts As Boolean = False
    ' Dispatches on the selected tab's name. A tab not listed here leaves Sts False, so the form
    ' stays open.
    Select Case TabCon.SelectedTab.Name
      Case "ImpHol" : Sts = HolAccept()
      Case "ImpAsc" : Sts = AscAccept()
      Case "ImpGin" : Sts = GinAccept()
      Case "ImpAgs" : Sts = AgsAccept()
    End Select
    ' The dialog closes only when the import reports success, so a failed validation leaves the
    ' user's choices in place for correction.
    If Sts Then Close()
  End Sub
  Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
    Close()
  End Sub
#End Region

#Region " Window State "
  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    ' Stores the selected tab's name so that the next Load reopens the same import type.
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LstPag", TabCon.SelectedTab.Name)
  End Sub
  Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
    ' The "MapWorks " prefix is added to the caption only when no debugger is attached.
    If Not System.Diagnostics.Debugger.IsAttached Then Text = "MapWorks " & Text
    ' Falls back to "ImpHol" when no tab name has been stored yet.
    Dim tX As String = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LstPag", "ImpHol")
    TabCon.SelectedTab = TabCon.TabPages.Item(tX)
  End Sub
  Private Sub MainForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
    ' When the block check returns True, a note is echoed that the borehole block named in
    ' MapDefault.GeoBorBlk was defined and the drawing changed.
    If GeoBoreSupport.CoreBlockCheck() Then
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "Borehole Block [" & MapDefault.GeoBorBlk & "] Defined ... Drawing Modification Occurred.", True)
    End If
  End Sub
#End Region

#Region " Help Handler "
  Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
  End Sub
#End Region

#Region " CorePro "
  ''' <summary>
  ''' Imports each grid row in turn and returns True whenever the grid has rows, even if every read
  ''' failed. Rows whose file cannot be read are skipped without a message, and only successful rows
  ''' get a status text in column 2.
  ''' </summary>
  Private Function HolAccept() As Boolean
    Dim Sts As Boolean = False
    If HolGrd.RowCount > 0 Then
      SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", HolGrd.RowCount)
      ' One transaction covers every row, so an exception partway through disposes it without
      ' Commit and none of the inserts are kept.
      Using AcT As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
        Dim MSp As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)
        Dim BrkRec As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, Teigha.DatabaseServices.OpenMode.ForWrite)
        For Itr As Integer = 0 To HolGrd.RowCount - 1
          ' A fresh segment table and a case-insensitive map are made for each row, so no values
          ' carry over between holes.
          Dim BreSit As New System.Data.DataTable
          Dim BorMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
          ' Column 1 holds the directory with a trailing backslash (set in HolAdd_Click) and
          ' column 0 holds the file name, so "C:\data\" & "BH1.hol" gives the full path.
          If GeoBoreSupport.CoreProRead(CStr(HolGrd(1, Itr).Value & HolGrd(0, Itr).Value), BorMap, BreSit) Then
            Dim BorXtp As New List(Of Integer)
            Dim BorXdt As New List(Of Object)
            ' By DXF convention, group 1001 carries the registered application name and must come
            ' first; each following 1000 entry is a string of the form "key¦value".
            BorXtp.Add(1001) : BorXdt.Add(GeoBoreSupport.GeoDatNam)
            Dim BorPro As New Dictionary(Of String, String)
            ' Only keys that are exactly "NORTH" or "EAST" (compared in upper case) are kept out
            ' of the properties. A key such as "Northing" still sets Y below, but it is also
            ' written as a property.
            Dim ProPoi As New List(Of String)({"NORTH", "EAST"})
            ' Any coordinate with no matching key stays 0. If several keys start with the same
            ' prefix, the last one enumerated wins.
            Dim X As Double : Dim Y As Double : Dim Z As Double
            For Each FldVal As System.Collections.Generic.KeyValuePair(Of String, String) In BorMap
              If FldVal.Key.ToUpper.StartsWith("NORTH") Then Y = SupExtStrings.ToDouble(FldVal.Value)
              If FldVal.Key.ToUpper.StartsWith("EAST") Then X = SupExtStrings.ToDouble(FldVal.Value)
              ' COLLAR is not in ProPoi, so the elevation is also kept as a property.
              If FldVal.Key.ToUpper.StartsWith("COLLAR") Then Z = SupExtStrings.ToDouble(FldVal.Value)
              If Not ProPoi.Contains(FldVal.Key.ToUpper) Then
                BorXtp.Add(1000) : BorXdt.Add(FldVal.Key & "¦" & FldVal.Value)
                ' Upper-casing cannot create duplicate keys here, because BorMap is
                ' case-insensitive and its keys are already distinct without regard to case.
                BorPro.Add(FldVal.Key.ToUpper, FldVal.Value)
              End If
            Next
            Dim BorIns As New Point3d(X, Y, Z)
            ' The block is inserted at the parsed position with the default scale and zero
            ' rotation, and the property map is passed with it.
            Dim BorBlk As Teigha.DatabaseServices.BlockReference = SupExtBlockRec.AddInsert(MSp, BrkRec, BorIns, MapDefault.GeoBorScl, 0, BorPro)
            BorBlk.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
            SupExtEntity.XdataSet(BorBlk, BorXtp.ToArray, BorXdt.ToArray)
            ' The segment table is keyed to the new block's ObjectId, so this call must follow the
            ' insert.
            GeoBoreSupport.SetBoreData(BorBlk.ObjectId, BreSit)
            HolGrd(2, Itr).Value = "Borehole Imported Successfully"
          End If
          ' The progress bar advances for every row, including failed reads, so it reaches the
          ' total set in ProgressInit.
          SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
        Next
        AcT.Commit()
      End Using
      SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
      SupExtEditor.ActEdt.UpdateScreen()
      Sts = True
    Else
      MsgBox("Nothing To Do!", MsgBoxStyle.Exclamation, Text)
    End If
    Return Sts
  End Function
  Private Sub HolAdd_Click(sender As System.Object, e As System.EventArgs) Handles HolAdd.Click
    ' Multiselect adds one row per chosen file. The same file picked twice gives two rows, and
    ' that hole is imported twice.
    Using ObjFdg As New System.Windows.Forms.OpenFileDialog
      ObjFdg.Filter = "CorePro Drillhole Files (*.hol)|*.hol"
      ObjFdg.Title = "Select Hole Files"
      ObjFdg.Multiselect = True
      If ObjFdg.ShowDialog() = Windows.Forms.DialogResult.OK Then
        For Each ValFil As String In ObjFdg.FileNames
          Dim HolFil As String = System.IO.Path.GetFileName(ValFil)
          Dim HolPth As String = System.IO.Path.GetDirectoryName(ValFil) & "\"
          Me.HolGrd.Rows.Add(HolFil, HolPth)
        Next
      End If
    End Using
  End Sub
  Private Sub HolNew_Click(sender As System.Object, e As System.EventArgs) Handles HolNew.Click
    ' Empties the file list, and with it the status column.
    Me.HolGrd.Rows.Clear()
  End Sub
#End Region

#Region " Ascii "
  ''' <summary>
  ''' Returns True without condition. AscFld collects the four chosen header columns, which are
  ''' stored as the position and under NAME/COLLAR instead of being copied as extra properties.
  ''' </summary>
  Private Function AscAccept() As Boolean
    Dim AscFld As New List(Of String) : AscFld.Add(AscIds.Text)
    AscFld.Add(AscNor.Text) : AscFld.Add(AscEas.Text) : AscFld.Add(AscElv.Text)
    ' LoadCSV reads the files whose paths the pickers placed in the text boxes. The column names
    ' must match the headings that AscSe1/AscSe2 offered in the combos.
    Dim Hdr As New DataTable : SupExtDataTable.LoadCSV(Hdr, AscHdr.Text)
    Dim Geol As New DataTable : SupExtDataTable.LoadCSV(Geol, AscGeo.Text)
    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", Hdr.Rows.Count)
    Using AcT As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim MSp As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)
      Dim BrkRec As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, Teigha.DatabaseServices.OpenMode.ForWrite)
      For Each HdrRow As DataRow In Hdr.Rows
        ' CStr and CDbl throw on a null or non-numeric cell, which ends the Using block before
        ' Commit.
        Dim BorNam As String = CStr(HdrRow(AscIds.Text))
        Dim BorY As Double = CDbl(HdrRow(AscNor.Text))
        Dim BorX As Double = CDbl(HdrRow(AscEas.Text))
        Dim BorZ As Double = CDbl(HdrRow(AscElv.Text))
        ' COLLAR is formatted to two decimals, so an elevation of 101.5 is stored as "101.50".
        Dim BorMap As New Dictionary(Of String, String) : BorMap.Add("NAME", BorNam) : BorMap.Add("COLLAR", BorZ.ToString("F2"))
        For ICou As Integer = 0 To Hdr.Columns.Count - 1
          Dim FldNam As String = Hdr.Columns(ICou).ColumnName : Dim FldVal As String = CStr(HdrRow(FldNam))
          ' Every header column that is not one of the four mapped fields is copied under its own
          ' name.
          If Not AscFld.Contains(FldNam) Then BorMap.Add(FldNam, FldVal)
        Next
        Dim BorXtp As New List(Of Integer) : Dim BorXdt As New List(Of Object)
        BorXtp.Add(1001) : BorXdt.Add(GeoBoreSupport.GeoDatNam)
        For Each FldVal As System.Collections.Generic.KeyValuePair(Of String, String) In BorMap
          ' Every map entry, NAME and COLLAR included, becomes a 1000 string entry after the
          ' application name.
          BorXtp.Add(1000) : BorXdt.Add(FldVal.Key & "¦" & FldVal.Value)
        Next
        Dim BreSit As DataTable = GeoBoreSupport.NewBoreEmpty
        Dim BreGeo As New List(Of String)
        BreGeo.Add(AscIds.Text) : BreGeo.Add(AscCod.Text) : BreGeo.Add(AscDes.Text)
        BreGeo.Add(AscTh1.Text) : BreGeo.Add(AscTh2.Text) : BreGeo.Add(AscStr.Text)
        BreGeo.Add(AscCom.Text)
        ' Geology columns not mapped to a standard field become extra string columns, so their
        ' values travel with each segment. This runs once per hole because BreSit is new each
        ' time.
        Dim OthFld As New List(Of String)
        For ICou As Integer = 0 To Geol.Columns.Count - 1
          Dim FldNam As String = Geol.Columns(ICou).ColumnName
          If Not BreGeo.Contains(FldNam) AndAlso Not BreSit.Columns.Contains(FldNam) Then
            BreSit.Columns.Add(FldNam, GetType(System.String)) : OthFld.Add(FldNam)
          End If
        Next
        ' Selects this hole's geology rows. Single quotes are doubled for the DataTable filter
        ' syntax, so O'Neil becomes 'O''Neil'.
        Dim GeoRow As DataRow() = Geol.Select(AscIds.Text & " = '" & HdrRow(AscIds.Text).ToString.Replace("'", "''") & "'")
        ' A hole with no geology rows still gets an empty segment table attached.
        If GeoRow.Length > 0 Then
          ' Trk is the running depth below the collar and Trz the running elevation, both measured
          ' at the base of the last segment.
          Dim Trk As Double = 0 : Dim Trz As Double = BorZ
          For Itr As Integer = 0 To GeoRow.GetUpperBound(0)
            Dim GeoSgm As DataRow = GeoRow(Itr)
            Dim SgmThk As Double = 0
            ' With one thickness column the value is the thickness itself. With two, it is base
            ' minus top: 3.5 - 1.2 = 2.3. Val turns text that is not numeric into 0.
            If AscTh2.Text = "" Then
              SgmThk = Val(GeoSgm(AscTh1.Text))
            Else
              SgmThk = Val(GeoSgm(AscTh1.Text)) - Val(GeoSgm(AscTh2.Text))
            End If
            Dim BreSgm As DataRow = BreSit.NewRow
            BreSgm.Item("Code") = GeoSgm.Item(AscCod.Text)
            ' A blank code is replaced with "???" so that every segment has a code.
            If BreSgm.Item("Code") = "" Then BreSgm.Item("Code") = "???"
            BreSgm.Item("Description") = GeoSgm.Item(AscDes.Text)
            ' Depth and Elevation describe the segment's base. With a collar of 100, segments 2.3
            ' and 1.0 give Depth 2.3/3.3 and Elevation 97.7/96.7. Segments are taken in the order
            ' Select returns them, with no sort applied.
            BreSgm.Item("Thick") = SgmThk : BreSgm.Item("Depth") = Trk + SgmThk : BreSgm.Item("Elevation") = Trz - SgmThk
            ' AscStr's list starts with a blank entry, so leaving it blank writes an empty Strata.
            If AscStr.Text.Length > 0 Then BreSgm.Item("Strata") = GeoSgm(AscStr.Text) Else BreSgm.Item("Strata") = ""
            BreSgm.Item("Split") = ""
            BreSgm.Item("Comment") = GeoSgm.Item(AscCom.Text)
            For Each Fld As String In OthFld
              BreSgm.Item(Fld) = GeoSgm.Item(Fld)
            Next
            BreSit.Rows.Add(BreSgm)
            Trk = Trk + SgmThk : Trz = Trz - SgmThk
          Next
        End If
        Dim BorPos As New Point3d(BorX, BorY, BorZ)
        ' The insert uses BorMap, which holds NAME, COLLAR and the extra header columns.
        Dim BorBlk As Teigha.DatabaseServices.BlockReference = SupExtBlockRec.AddInsert(MSp, BrkRec, BorPos, MapDefault.GeoBorScl, 0, BorMap)
        BorBlk.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
        SupExtEntity.XdataSet(BorBlk, BorXtp.ToArray, BorXdt.ToArray)
        GeoBoreSupport.SetBoreData(BorBlk.ObjectId, BreSit)
        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
      Next
      SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
      SupExtEditor.ActEdt.UpdateScreen()
      AcT.Commit()
    End Using
    Return True
  End Function
  ''' <summary>
  ''' Reads only the first line of the chosen file and splits it on commas to list the header
  ''' columns in the four combos.
  ''' </summary>
  Private Sub AscSe1_Click(sender As System.Object, e As System.EventArgs) Handles AscSe1.Click
    Using ObjFdg As New System.Windows.Forms.OpenFileDialog
      ObjFdg.Filter = "All Supported Formats|*.csv;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Text Files (*.txt)|*.txt"
      ObjFdg.Title = "Select Header File"
      If ObjFdg.ShowDialog() = Windows.Forms.DialogResult.OK Then
        AscHdr.Text = ObjFdg.FileName
        AscIds.Items.Clear() : AscNor.Items.Clear() : AscEas.Items.Clear() : AscElv.Items.Clear()
        Dim IdsDef As String = "" : Dim NorDef As String = "" : Dim EasDef As String = "" : Dim ElvDef As String = ""
        Using ObjStm As New IO.StreamReader(AscHdr.Text, System.Text.Encoding.Default)
          Dim FldInp As String = ObjStm.ReadLine()
          Dim FldLst As New List(Of String)(FldInp.Split(","c))
          For Each FldNam As String In FldLst
            AscIds.Items.Add(FldNam) : AscNor.Items.Add(FldNam) : AscEas.Items.Add(FldNam) : AscElv.Items.Add(FldNam)
            ' The tests run in ElseIf order, and a later match overwrites an earlier one. A column
            ' is tested for ID first, so "WIDTH" is taken as the ID ahead of "HOLEID" if it comes
            ' later.
            If FldNam.ToUpper.Contains("ID") Then
              IdsDef = FldNam
            ElseIf FldNam.ToUpper.StartsWith("NORTH") Then
              NorDef = FldNam
            ElseIf FldNam.ToUpper.StartsWith("EAST") Then
              EasDef = FldNam
            ElseIf FldNam.ToUpper.Contains("GROUND") Or FldNam.ToUpper.Contains("COLLAR") Then
              ElvDef = FldNam
            End If
          Next
          ObjStm.Close()
        End Using
        ' IIf evaluates both branches, so Items(0) is always read. Split returns at least one
        ' element, so the list is never empty here.
        AscIds.Text = IIf(IdsDef.Length > 0, IdsDef, AscIds.Items(0))
        AscNor.Text = IIf(NorDef.Length > 0, NorDef, AscNor.Items(0))
        AscEas.Text = IIf(EasDef.Length > 0, EasDef, AscEas.Items(0))
        AscElv.Text = IIf(ElvDef.Length > 0, ElvDef, AscElv.Items(0))
      End If
    End Using
  End Sub
  ''' <summary>
  ''' Lists the geology file's columns in six combos and guesses defaults by exact upper-case
  ''' headings, with comments taken from any heading that starts with DESC.
  ''' </summary>
  Private Sub AscSe2_Click(sender As System.Object, e As System.EventArgs) Handles AscSe2.Click
    Using ObjFdg As New System.Windows.Forms.OpenFileDialog
      ObjFdg.Filter = "All Supported Formats|*.csv;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Text Files (*.txt)|*.txt"
      ObjFdg.Title = "Select Header File"
      If ObjFdg.ShowDialog() = Windows.Forms.DialogResult.OK Then
        AscGeo.Text = ObjFdg.FileName
        AscCod.Items.Clear() : AscDes.Items.Clear()
        ' Only AscStr gets a leading blank entry, so Strata can be left unset. AscTh2 has none and
        ' falls back to the first column when no DEPTHTOP heading is found; AscAccept uses the
        ' single-column thickness rule only when AscTh2's text is empty.
        AscTh1.Items.Clear() : AscTh2.Items.Clear() : AscStr.Items.Clear() : AscStr.Items.Add("") : AscCom.Items.Clear()
        Dim CodDef As String = "" : Dim DesDef As String = "" : Dim Th1Def As String = ""
        Dim Th2Def As String = "" : Dim StrDef As String = "" : Dim ComDef As String = ""
        Using ObjStm As New IO.StreamReader(AscGeo.Text, System.Text.Encoding.Default)
          Dim FldInp As String = ObjStm.ReadLine()
          Dim FldLst As New List(Of String)(FldInp.Split(","c))
          For Each FldNam As String In FldLst
            AscCod.Items.Add(FldNam) : AscDes.Items.Add(FldNam)
            AscTh1.Items.Add(FldNam) : AscTh2.Items.Add(FldNam) : AscStr.Items.Add(FldNam) : AscCom.Items.Add(FldNam)
            If FldNam.ToUpper = "LEGCODE" Then
              CodDef = FldNam
            ElseIf FldNam.ToUpper = "GEOLOGYCODE" Then
              DesDef = FldNam
            ElseIf FldNam.ToUpper = "DEPTHBASE" Then
              Th1Def = FldNam
            ElseIf FldNam.ToUpper = "DEPTHTOP" Then
              Th2Def = FldNam
            ElseIf FldNam.ToUpper.StartsWith("DESC") Then
              ComDef = FldNam
            End If
          Next
          ObjStm.Close()
        End Using
        AscCod.Text = IIf(CodDef.Length > 0, CodDef, AscCod.Items(0))
        AscDes.Text = IIf(DesDef.Length > 0, DesDef, AscDes.Items(0))
        AscTh1.Text = IIf(Th1Def.Length > 0, Th1Def, AscTh1.Items(0))
        AscTh2.Text = IIf(Th2Def.Length > 0, Th2Def, AscTh2.Items(0))
        ' StrDef is not set in the loop, so AscStr starts on its leading blank entry.
        AscStr.Text = IIf(StrDef.Length > 0, StrDef, AscStr.Items(0))
        AscCom.Text = IIf(ComDef.Length > 0, ComDef, AscCom.Items(0))
      End If
    End Using
  End Sub
#End Region

#Region " Ags "
  ''' <summary>
  ''' Parses the text file into three tables (ABBR, HOLE, GEOL), then inserts one block per HOLE
  ''' row. Returns False only when no file name is given.
  ''' </summary>
  Private Function AgsAccept() As Boolean
    Dim Sts As Boolean = False
    Dim AgsFil As String = AgsDbs.Text
    If AgsFil.Length > 0 Then
      ' Cas holds the previous non-empty line. When that line ends with a comma, the current line
      ' is appended to it, so "A","B", followed by "C" becomes one record.
      Dim Cas As String = "" : Dim LinLst As New List(Of String)
      Using AgsStm As New IO.StreamReader(AgsFil, System.Text.Encoding.Default)
        While AgsStm.Peek >= 0
          Dim Lin As String = AgsStm.ReadLine
          If Lin.Length > 0 Then
            If Cas.EndsWith(",") Then LinLst(LinLst.Count - 1) = LinLst(LinLst.Count - 1) & Lin Else LinLst.Add(Lin)
            Cas = Lin
          End If
        End While
        AgsStm.Close()
      End Using
      Dim LynTxt As New List(Of String)
      For Each LynStr As String In LinLst
        ' Quote-comma-quote becomes the ¦ separator and all remaining quotes are dropped.
        ' "HOLE_ID","HOLE_NATE" becomes HOLE_ID¦HOLE_NATE, and commas inside quoted values are
        ' kept.
        LynStr = LynStr.Replace(""",""", "¦") : LynStr = LynStr.Replace("""", "")
        ' Units rows are dropped and do not reach any table.
        If Not LynStr.StartsWith("<UNITS>") Then
          ' A <CONT> row appends each of its fields from index 1 onward to the same field of the
          ' previous record. For example, A¦B¦C with <CONT>¦¦x gives A¦B¦Cx.
          If LynStr.StartsWith("<CONT>") Then
            Cas = LynTxt(LynTxt.Count - 1) : Dim NewZro As New List(Of String)(Cas.Split("¦"c))
            Dim NewPls As New List(Of String)(LynStr.Split("¦"c))
            For Tmp As Integer = 1 To NewPls.Count - 1 : NewZro(Tmp) = NewZro(Tmp) & NewPls(Tmp) : Next
            Cas = Join(NewZro.ToArray, "¦")
            LynTxt(LynTxt.Count - 1) = Cas
          Else
            LynTxt.Add(LynStr)
          End If
        End If
      Next
      LinLst.Clear() : LinLst.AddRange(LynTxt.ToArray)
      Dim HdrAbr As String = "" : Dim HdrAbt As New DataTable
      Dim HdrHlt As New DataTable : Dim HdrHlg As New DataTable
      For Itr As Integer = 0 To LinLst.Count - 1
        Dim LinStr As String = LinLst.Item(Itr)
        ' A line with no separator is a group heading such as **HOLE, which becomes HOLE. All
        ' following lines belong to that group until the next heading.
        If Not LinStr.Contains("¦") Then
          HdrAbr = LinStr.Replace("*", "")
        Else
          Dim ColLst As New List(Of String)(LinStr.Split("¦"c))
          ' Only the ABBR, HOLE and GEOL groups are kept. The first row of each names the columns,
          ' with * and ? removed (*HOLE_ID becomes HOLE_ID), and later rows fill cells by
          ' position.
          Select Case HdrAbr.ToUpper
            Case "ABBR"
              If HdrAbt.Columns.Count = 0 Then
                For Each ValCol As String In ColLst : ValCol = ValCol.Replace("*", "").Replace("?", "") : HdrAbt.Columns.Add(ValCol) : Next
              Else
                Dim RowNew As DataRow = HdrAbt.Rows.Add()
                For ItrVal As Integer = 0 To ColLst.Count - 1 : RowNew(ItrVal) = ColLst.Item(ItrVal) : Next
              End If
            Case "HOLE"
              If HdrHlt.Columns.Count = 0 Then
                For Each ValCol As String In ColLst : ValCol = ValCol.Replace("*", "").Replace("?", "") : HdrHlt.Columns.Add(ValCol) : Next
              Else
                Dim RowNew As DataRow = HdrHlt.Rows.Add()
                For ItrVal As Integer = 0 To ColLst.Count - 1 : RowNew(ItrVal) = ColLst.Item(ItrVal) : Next
              End If
            Case "GEOL"
              If HdrHlg.Columns.Count = 0 Then
                For Each ValCol As String In ColLst : ValCol = ValCol.Replace("*", "").Replace("?", "") : HdrHlg.Columns.Add(ValCol) : Next
              Else
                Dim RowNew As DataRow = HdrHlg.Rows.Add()
                For ItrVal As Integer = 0 To ColLst.Count - 1 : RowNew(ItrVal) = ColLst.Item(ItrVal) : Next
              End If
          End Select
        End If
      Next
      Using AcT As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
        Dim MSp As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)
        Dim BrkRec As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, Teigha.DatabaseServices.OpenMode.ForWrite)
        For Itr As Integer = 0 To HdrHlt.Rows.Count - 1
          Dim BorNam As String = CStr(HdrHlt.Rows.Item(Itr).Item("HOLE_ID"))
          ' Val maps blank or non-numeric text to 0. HOLE_NATE is easting (X), HOLE_NATN northing
          ' (Y) and HOLE_GL the ground level (Z).
          Dim BorX As Double = CDbl(Val(HdrHlt.Rows.Item(Itr).Item("HOLE_NATE")))
          Dim BorY As Double = CDbl(Val(HdrHlt.Rows.Item(Itr).Item("HOLE_NATN")))
          Dim BorZ As Double = CDbl(Val(HdrHlt.Rows.Item(Itr).Item("HOLE_GL")))
          Dim BorPos As New Point3d(BorX, BorY, BorZ)
          ' Zero values only produce a warning; the hole is still inserted at that position.
          If BorPos.X = 0 Or BorPos.Y = 0 Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Borehole [" & BorNam & "] Coordinates Absent !!!", True)
          If BorPos.Z = 0 Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Borehole [" & BorNam & "] Elevation Absent !!!", True)
          Dim BreSit As DataTable = GeoBoreSupport.NewBoreEmpty
          Dim GeoRow As DataRow() = HdrHlg.Select("HOLE_ID = '" & BorNam.Replace("'", "''") & "'")
          If GeoRow.Length > 0 Then
            Dim Trk As Double = 0 : Dim Trz As Double = BorPos.Z
            For Itr1 As Integer = 0 To GeoRow.GetUpperBound(0)
              Dim GeoSgm As DataRow = GeoRow(Itr1)
              ' The string cells are converted implicitly to Double. Abs makes the thickness
              ' independent of which value is larger: top 1.5 and base 4.0 give 2.5.
              Dim BgnDep As Double = GeoSgm("GEOL_TOP") : Dim EndDep As Double = GeoSgm("GEOL_BASE")
              Dim SgmThk As Double = Math.Abs(BgnDep - EndDep)
              Dim BreSgm As DataRow = BreSit.NewRow
              BreSgm.Item("Code") = GeoSgm.Item("GEOL_LEG")
              ' The description comes from ABBR_DESC only when exactly one ABBR row matches the
              ' legend code. With no ABBR table, or zero or several matches, GEOL_GEOL is used.
              Dim GeoDes() As DataRow = If(HdrAbt.Columns.Contains("ABBR_CODE"), HdrAbt.Select("ABBR_CODE = '" & GeoSgm("GEOL_LEG") & "'"), New DataRow() {})
              If GeoDes.Length = 1 Then
                BreSgm.Item("Description") = GeoDes(0).Item("ABBR_DESC")
              Else
                BreSgm.Item("Description") = GeoSgm.Item("GEOL_GEOL")
              End If
              BreSgm.Item("Comment") = GeoSgm.Item("GEOL_DESC")
              BreSgm.Item("Thick") = SgmThk : BreSgm.Item("Depth") = Trk + SgmThk : BreSgm.Item("Elevation") = Trz - SgmThk
              BreSgm.Item("Strata") = "" : BreSgm.Item("Split") = ""
              BreSit.Rows.Add(BreSgm) : Trk = Trk + SgmThk : Trz = Trz - SgmThk
            Next
          End If
          Dim BorXtp As New List(Of Integer) : Dim BorXdt As New List(Of Object)
          BorXtp.Add(1001) : BorXdt.Add(GeoBoreSupport.GeoDatNam)
          ' NAME is written first. The loop below adds every HOLE column except the three
          ' coordinate columns, so HOLE_ID appears both as NAME and as HOLE_ID.
          BorXtp.Add(1000) : BorXdt.Add("NAME¦" & BorNam)
          Dim BorMap As New Dictionary(Of String, String) : BorMap.Add("NAME", BorNam) : BorMap.Add("COLLAR", BorZ.ToString("F2"))
          Dim DbfKey As New List(Of String) : DbfKey.Add("HOLE_NATE") : DbfKey.Add("HOLE_NATN") : DbfKey.Add("HOLE_GL")
          For Each BorCol As DataColumn In HdrHlt.Columns
            Dim DbfNam As String = BorCol.ColumnName.ToUpper : Dim DbfHdr As String = CStr(HdrHlt.Rows.Item(Itr).Item(BorCol.ColumnName))
            ' Cuts the xdata value so that name plus value is at most 250 characters. A
            ' 300-character HOLE_REM value is cut to 242, since HOLE_REM has 8 characters. BorMap
            ' keeps the full value.
            If DbfNam.Length + DbfHdr.Length > 250 Then DbfHdr = DbfHdr.Substring(0, 250 - (DbfNam.Length))
            If Not DbfKey.Contains(DbfNam) Then
              BorXtp.Add(1000) : BorXdt.Add(DbfNam & "¦" & DbfHdr)
              BorMap.Add(BorCol.ColumnName.ToUpper, CStr(HdrHlt.Rows.Item(Itr).Item(BorCol.ColumnName)))
            End If
          Next
          Dim BorBlk As Teigha.DatabaseServices.BlockReference = SupExtBlockRec.AddInsert(MSp, BrkRec, BorPos, MapDefault.GeoBorScl, 0, BorMap)
          BorBlk.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
          SupExtEntity.XdataSet(BorBlk, BorXtp.ToArray, BorXdt.ToArray)
          GeoBoreSupport.SetBoreData(BorBlk.ObjectId, BreSit)
        Next
        AcT.Commit()
      End Using
      ' No progress bar is used in this path, only a screen refresh after Commit.
      SupExtEditor.ActEdt.UpdateScreen()
      Sts = True
    Else
      MsgBox("File Name is Blank", MsgBoxStyle.Exclamation, Text)
    End If
    Return Sts
  End Function
  Private Sub AgsSel_Click(sender As System.Object, e As System.EventArgs) Handles AgsSel.Click
    Using ObjFdg As New System.Windows.Forms.OpenFileDialog
      ObjFdg.Filter = "AGS Geology Projects|*.ags"
      ObjFdg.Title = "Select Project"
      If ObjFdg.ShowDialog() = Windows.Forms.DialogResult.OK Then
        AgsDbs.Text = ObjFdg.FileName
      End If
    End Using
  End Sub
#End Region

#Region " gINT "
  ''' <summary>
  ''' Validation runs from outside in. A blank database name or unselected tables show a message,
  ''' while a missing file or an empty point table returns False silently. Both tables are loaded
  ''' whole before the transaction starts.
  ''' </summary>
  Private Function GinAccept() As Boolean
    Dim Sts As Boolean = False
    If GinDbs.Text.Length > 0 Then
      If IO.File.Exists(GinDbs.Text) Then
        If GinPts.Text.Length > 0 AndAlso GinSmp.Text.Length > 0 Then
          ' The strata table is used only when no description column is chosen.
          If IO.File.Exists(GinCst.Text) Then StrTbl = GeoBoreSupport.StrataTableGet(GinCst.Text)
          ' DoEvents lets the wait cursor paint before the table loads block the UI thread.
          Cursor = Windows.Forms.Cursors.WaitCursor : SupGenSystem.DoEvents()
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
          Dim BorPnt As System.Data.DataTable = AppSupport.DbGetDataTable(GinDbs.Text, GinPts.Text)
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Sample Table ...", False)
          Dim BorGeo As System.Data.DataTable = AppSupport.DbGetDataTable(GinDbs.Text, GinSmp.Text)
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Sample Table ... Done.", True)
          Cursor = Windows.Forms.Cursors.Default : SupGenSystem.DoEvents()
          If BorPnt.Rows.Count > 0 Then
            Using AcT As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
              Dim MSp As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)
              Dim BrkRec As Teigha.DatabaseServices.BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, Teigha.DatabaseServices.OpenMode.ForWrite)
              SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", BorPnt.Rows.Count)
              For Itr As Integer = 0 To BorPnt.Rows.Count - 1
                Dim BorNam As String = CStr(BorPnt.Rows(Itr).Item(GinNam.Text))
                Dim BorMap As New Dictionary(Of String, String) : BorMap.Add("NAME", BorNam)
                Dim BorX As Double : Dim BorY As Double : Dim BorZ As Double
                ' COLLAR is reserved with 0 before the column scan, because BorZ is only known
                ' after it. The value is replaced once the loop has read the elevation column.
                BorMap.Add("COLLAR", BorZ.ToString("F2"))
                For ICou As Integer = 0 To BorPnt.Columns.Count - 1
                  Dim FldNam As String = BorPnt.Columns(ICou).ColumnName
                  ' The chosen name column is not one of these branches, so it is stored both as
                  ' NAME and under its own column name. The other mapped columns are excluded from
                  ' the map.
                  If FldNam = GinNor.Text Then
                    BorY = BorPnt.Rows(Itr).Item(ICou)
                  ElseIf FldNam = GinEas.Text Then
                    BorX = BorPnt.Rows(Itr).Item(ICou)
                  ElseIf FldNam = GinElv.Text Then
                    BorZ = BorPnt.Rows(Itr).Item(ICou)
                  ElseIf FldNam = GinTot.Text Then
                    Dim DepTot As Double = BorPnt.Rows(Itr).Item(ICou)
                  Else
                    Dim FldVal As String = ""
                    ' Null cells become empty strings so that every property has a value.
                    If Not IsDBNull(BorPnt.Rows(Itr).Item(ICou)) Then FldVal = BorPnt.Rows(Itr).Item(ICou).ToString
                    BorMap.Add(BorPnt.Columns(ICou).ColumnName, FldVal)
                  End If
                Next
                BorMap("COLLAR") = BorZ.ToString("F2")
                Dim BreSit As DataTable = GeoBoreSupport.NewBoreEmpty
                ' Segments are filtered by the hole name, with quotes doubled, and sorted by the
                ' top-depth column. This ascending order lets Trk and Trz accumulate from the
                ' collar downward.
                Dim GeoFil As String = GinNam.Text & " = '" & BorNam.Replace("'", "''") & "'"
                Dim GeoSrt As String = GinDep.Text & " ASC"
                Dim GeoRow As DataRow() = BorGeo.Select(GeoFil, GeoSrt)
                If GeoRow.Length > 0 Then
                  Dim Trk As Double = 0 : Dim Trz As Double = BorZ
                  For Itr1 As Integer = 0 To GeoRow.GetUpperBound(0)
                    Dim GeoSgm As DataRow = GeoRow(Itr1)
                    ' A null top or bottom gives an empty string, and that segment is skipped: no
                    ' row is added and the running depth does not advance.
                    Dim BgnDep As String = IIf(Not IsDBNull(GeoSgm.Item(GinDep.Text)), GeoSgm.Item(GinDep.Text), "")
                    Dim EndDep As String = IIf(Not IsDBNull(GeoSgm.Item(GinBot.Text)), GeoSgm.Item(GinBot.Text), "")
                    Dim SgmThk As Double = 0
                    If BgnDep.Length > 0 AndAlso EndDep.Length > 0 Then
                      ' The two strings are converted implicitly: Depth "2" and Bottom "5.5" give
                      ' a thickness of 3.5.
                      SgmThk = EndDep - BgnDep
                      Dim GeoCod As String = GeoSgm.Item(GinCod.Text).ToString : If GeoCod.Length = 0 Then GeoCod = "???"
                      Dim GeoDes As String = ""
                      ' The description comes from the chosen column. Otherwise it is the Strata
                      ' of the single strata-table row whose Code matches; if there is no match,
                      ' "NO DESCRIPTION" is used.
                      If GinDes.Text.Length > 0 Then
                        GeoDes = GeoSgm.Item(GinDes.Text)
                      Else
                        If StrTbl IsNot Nothing Then
                          Dim DesRow As DataRow() = StrTbl.Select("Code = " & "'" & GeoCod & "'")
                          If DesRow.Length = 1 Then GeoDes = DesRow(0).Item("Strata")
                        End If
                      End If
                      If GeoDes.Length = 0 Then GeoDes = "NO DESCRIPTION"
                      Dim GeoStr As String = "" : If GinStr.Text.Length > 0 Then GeoStr = GeoSgm.Item(GinStr.Text)
                      Dim GeoCom As String = "" : If GinCom.Text.Length > 0 Then GeoCom = GeoSgm.Item(GinCom.Text)
                      Dim BreSgm As DataRow = BreSit.NewRow
                      BreSgm.Item("Code") = GeoCod
                      BreSgm.Item("Description") = GeoDes
                      BreSgm.Item("Thick") = SgmThk : BreSgm.Item("Depth") = Trk + SgmThk : BreSgm.Item("Elevation") = Trz - SgmThk
                      BreSgm.Item("Strata") = GeoStr : BreSgm.Item("Split") = ""
                      BreSgm.Item("Comment") = GeoCom
                      BreSit.Rows.Add(BreSgm) : Trk = Trk + SgmThk : Trz = Trz - SgmThk
                    End If
                  Next
                End If
                Dim BorXtp As New List(Of Integer) : Dim BorXdt As New List(Of Object)
                BorXtp.Add(1001) : BorXdt.Add(GeoBoreSupport.GeoDatNam)
                For Each FldVal As System.Collections.Generic.KeyValuePair(Of String, String) In BorMap
                  BorXtp.Add(1000) : BorXdt.Add(FldVal.Key & "¦" & FldVal.Value)
                Next
                Dim BorPos As New Point3d(BorX, BorY, BorZ)
                Dim BorBlk As Teigha.DatabaseServices.BlockReference = SupExtBlockRec.AddInsert(MSp, BrkRec, BorPos, MapDefault.GeoBorScl, 0, BorMap)
                BorBlk.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
                SupExtEntity.XdataSet(BorBlk, BorXtp.ToArray, BorXdt.ToArray)
                GeoBoreSupport.SetBoreData(BorBlk.ObjectId, BreSit)
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
              Next
              AcT.Commit()
            End Using
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            SupExtEditor.ActEdt.UpdateScreen()
            ' The count is of all point rows, since every row is inserted.
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & BorPnt.Rows.Count.ToString & ") Boreholes Imported.", True)
            Sts = True
          End If
        Else
          MsgBox("Field Names Not Designated ... Evaluation Needed?", MsgBoxStyle.Exclamation, Text)
        End If
      End If
    Else
      MsgBox("No File Selected", MsgBoxStyle.Exclamation, Text)
    End If
    Return Sts
  End Function
  Private Sub GinCss_Click(sender As System.Object, e As System.EventArgs) Handles GinCss.Click
    ' Picks the code-to-strata table that GinAccept loads into StrTbl.
    Using FilDlg As New System.Windows.Forms.OpenFileDialog
      FilDlg.Filter = "Code Strata Tables|*.cst" : FilDlg.Title = "Select Table"
      If FilDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then GinCst.Text = FilDlg.FileName
    End Using
  End Sub
  ''' <summary>
  ''' Lists the database's tables in both table combos and preselects POINT, then LITHOLOGY or else
  ''' SAMPLE, when those names are present.
  ''' </summary>
  Private Sub GinEvl_Click(sender As System.Object, e As System.EventArgs) Handles GinEvl.Click
    If GinDbs.Text.Length > 0 Then
      If IO.File.Exists(GinDbs.Text) Then
        Cursor = Windows.Forms.Cursors.WaitCursor : SupGenSystem.DoEvents()
        Dim TblLst As List(Of String) = AppSupport.DbGetTableList(GinDbs.Text)
        GinPts.Items.Clear() : GinSmp.Items.Clear()
        GinPts.Items.AddRange(TblLst.ToArray)
        If SupGenForms.Includes(GinPts, "POINT") Then GinPts.Text = "POINT"
        GinSmp.Items.AddRange(TblLst.ToArray)
        If SupGenForms.Includes(GinSmp, "LITHOLOGY") Then
          GinSmp.Text = "LITHOLOGY"
        Else
          If SupGenForms.Includes(GinSmp, "SAMPLE") Then GinSmp.Text = "SAMPLE"
        End If
        Cursor = Windows.Forms.Cursors.Default : SupGenSystem.DoEvents()
      Else
        MsgBox("Specified File Not Found", MsgBoxStyle.Exclamation, Me.Text)
      End If
    Else
      MsgBox("No File Selected", MsgBoxStyle.Exclamation, Me.Text)
    End If
  End Sub
  ''' <summary>
  ''' Loads the chosen point table's fields into the five point-field combos and presets common
  ''' field names. The Try discards any error from setting these texts.
  ''' </summary>
  Private Sub GinPts_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles GinPts.SelectedIndexChanged
    Cursor = Windows.Forms.Cursors.WaitCursor : SupGenSystem.DoEvents()
    Dim PntLst As List(Of String) = AppSupport.DbGetFieldList(GinDbs.Text, GinPts.Text)
    GinNam.Items.Clear() : GinNor.Items.Clear() : GinEas.Items.Clear() : GinElv.Items.Clear() : GinTot.Items.Clear()
    GinNam.Items.AddRange(PntLst.ToArray)
    GinNor.Items.AddRange(PntLst.ToArray)
    GinEas.Items.AddRange(PntLst.ToArray)
    GinElv.Items.AddRange(PntLst.ToArray)
    GinTot.Items.AddRange(PntLst.ToArray)
    Try
      GinNam.Text = "PointID"
      GinNor.Text = "North"
      GinEas.Text = "East"
      GinElv.Text = "Elevation"
      GinTot.Text = "HoleDepth"
    Catch Ex As Exception
      'do nothing
    End Try
    Cursor = Windows.Forms.Cursors.Default : SupGenSystem.DoEvents()
  End Sub
  Private Sub GinSel_Click(sender As System.Object, e As System.EventArgs) Handles GinSel.Click
    ' Only the path is stored here; GinEvl_Click must be run to list the tables.
    Using ObjFdg As New System.Windows.Forms.OpenFileDialog
      ObjFdg.Filter = "gINT Databases|*.gpj;*.mdb" : ObjFdg.Title = "Select Database"
      If ObjFdg.ShowDialog = Windows.Forms.DialogResult.OK Then
        GinDbs.Text = ObjFdg.FileName
      End If
    End Using
  End Sub
  ''' <summary>
  ''' Loads the sample table's fields into the six segment-field combos. GinDes and GinStr are not
  ''' preset, so unless the user picks them, descriptions come from the strata table and Strata is
  ''' read only when a column is chosen.
  ''' </summary>
  Private Sub GinSmp_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles GinSmp.SelectedIndexChanged
    Cursor = Windows.Forms.Cursors.WaitCursor : SupGenSystem.DoEvents()
    Dim SmpLst As List(Of String) = AppSupport.DbGetFieldList(GinDbs.Text, GinSmp.Text)
    GinCod.Items.Clear() : GinDes.Items.Clear() : GinDep.Items.Clear() : GinBot.Items.Clear() : GinStr.Items.Clear() : GinCom.Items.Clear()
    GinCod.Items.AddRange(SmpLst.ToArray)
    GinDes.Items.AddRange(SmpLst.ToArray)
    GinDep.Items.AddRange(SmpLst.ToArray)
    GinBot.Items.AddRange(SmpLst.ToArray)
    GinStr.Items.AddRange(SmpLst.ToArray)
    GinCom.Items.AddRange(SmpLst.ToArray)
    Try
      GinCod.Text = "USCS"
      GinDep.Text = "Depth"
      GinBot.Text = "Bottom"
      GinCom.Text = "Description"
    Catch Ex As Exception
      'do nothing
    End Try
    Cursor = Windows.Forms.Cursors.Default : SupGenSystem.DoEvents()
  End Sub
#End Region
End Class
