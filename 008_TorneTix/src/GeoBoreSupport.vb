' Stores borehole layer tables on drawing block references and moves them between drawings and
' bore or strata files. Bore tables are DataTables whose rows are layers. SetBoreData flattens one
' into "¦"-separated text values in an xrecord under the block's extension dictionary, and
' GetBoreData rebuilds it. GetBoreHead reads header key/value pairs from the block's xdata, and
' CoresInDrawing finds bore blocks by that same xdata application name. CoreProRead loads either a
' fixed-record binary layout (version 2.0) or a line-based text layout (version 3.0), while
' CoreProWrite always saves the text layout. The drawing methods rely on the shared active
' database, editor and transaction, and SetBoreData needs that transaction open because it adds
' new objects to it.
Imports System.IO
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Every format in this module separates fields with "¦", and each reader splits on that same
''' character to recover rows and headers.
''' </summary>
Module GeoBoreSupport
    'Dictionaries, xrecords, and fields for bores
    Public GeoDatNam As String = "DSMW_GEOBOREDATA"
    ''' <summary>
    ''' Key of the dictionary created inside each bore block's extension dictionary; it holds the
    ''' bore table xrecord.
    ''' </summary>
    Private DicNam As String = "DSMW_GEOBOREDICT"
    ''' <summary>
    ''' Key of the xrecord inside that dictionary; its data is the flattened bore table written by
    ''' SetBoreData.
    ''' </summary>
    Private PriRec As String = "BOREDATA"

    ''' <summary>
    ''' Rebuilds the table from the text values SetBoreData writes: three info lines, a header line
    ''' of column names, then one line per row. An entity with no extension dictionary, no bore
    ''' dictionary, no xrecord or fewer than four values yields an empty table with no columns.
    ''' </summary>
    Public Function GetBoreData(ByVal PrcOid As ObjectId) As DataTable
        ' Get the BoreData xrecord datatable from the block reference in PrcOid
        Dim HolDat As New DataTable

        Using BloRec As Teigha.DatabaseServices.Entity = PrcOid.GetObject(OpenMode.ForRead)
            Dim EftOid As ObjectId = BloRec.ExtensionDictionary
            If Not EftOid.IsNull Then
                Using ObjDic As DBDictionary = EftOid.GetObject(OpenMode.ForWrite, False)
                    If ObjDic.Contains(DicNam) Then
                        Dim GeoDic As DBDictionary = ObjDic.GetAt(DicNam).GetObject(OpenMode.ForRead)
                        If GeoDic.Contains(PriRec) Then
                            Dim IdXrc As Xrecord = GeoDic.GetAt(PriRec).GetObject(OpenMode.ForRead)
                            Dim TdvLst As New List(Of String)
                            ' Each typed value is converted to text whatever its type code, so
                            ' list positions match positions in the xrecord.
                            For Each tdvVal As Teigha.DatabaseServices.TypedValue In IdXrc.Data
                                TdvLst.Add(tdvVal.Value.ToString)
                            Next
                            If TdvLst.Count > 3 Then
                                Dim VerNum As Integer = SplitLast(TdvLst(0), "¦") ' Data version
                                ' Row and column counts come from lines such as "DataRows¦5" that
                                ' SetBoreData writes, and they drive the loops below rather than
                                ' the number of values actually present.
                                Dim LinCnt As Integer = SplitLast(TdvLst(1), "¦") ' Count of lines
                                Dim ColCnt As Integer = SplitLast(TdvLst(2), "¦") ' Count of columns
                                Dim HdrLin As String = TdvLst(3) ' Header line with field names
                                ' Column order follows the header line, so field j of every row
                                ' maps to header j.
                                Dim Headers As New List(Of String)(HdrLin.Split("¦"))
                                For Each Head As String In Headers
                                    ' Types are chosen by name, ignoring case, so "Thick", "Depth"
                                    ' and "Elevation" come back as Double and every other column
                                    ' comes back as String, including ones NewBoreFields created
                                    ' as Long.
                                    Select Case Head.ToUpper
                                        Case "THICK", "DEPTH", "ELEVATION"
                                            HolDat.Columns.Add(Head, GetType(Double))
                                        Case Else
                                            HolDat.Columns.Add(Head, GetType(String))
                                    End Select
                                Next
                                ' Row i lives at list index i + 3, after the three info lines and
                                ' the header; with LinCnt 2 the rows are read from indexes 4 and
                                ' 5.
                                For i = 1 To LinCnt
                                    Dim HolRow As DataRow = HolDat.NewRow
                                    Dim DatVal As String = TdvLst(i + 3) ' record line of fields
                                    Dim Values As List(Of String) = DatVal.Split("¦").ToList
                                    ' Rows with fewer fields than ColCnt are padded with empty
                                    ' strings, so "CL¦Coal" in an 8-column table gains six blanks
                                    ' and every index below stays in range.
                                    For j = Values.Count To ColCnt - 1
                                        Values.Add("")
                                    Next
                                    For j = 1 To ColCnt
                                        ' An empty field becomes 0.0 in a Double column, while a
                                        ' String column keeps DBNull; SetBoreData writes DBNull as
                                        ' empty, so string nulls survive a round trip but numeric
                                        ' nulls return as zero.
                                        If Values(j - 1) = "" Then
                                            If HolDat.Columns(j - 1).DataType Is System.Type.GetType("System.Double") Then
                                                HolRow(j - 1) = 0.0
                                            End If
                                        Else
                                            ' Non-empty text is assigned as is and the DataRow
                                            ' converts it to the column type, so a Double column
                                            ' needs text that parses as a number.
                                            HolRow(j - 1) = Values(j - 1)
                                        End If
                                    Next
                                    HolDat.Rows.Add(HolRow)
                                Next
                            End If
                        End If
                    End If
                End Using
            End If
        End Using
        Return HolDat
    End Function

    ''' <summary>
    ''' Reads header fields stored as xdata under GeoDatNam on a block reference, where each ASCII
    ''' string item has the form "key¦value". Items with other type codes, such as the application
    ''' name entry, are skipped.
    ''' </summary>
    Public Function GetBoreHead(ByVal PrcOid As ObjectId) As Dictionary(Of String, String)
        Dim RlsDic As New Dictionary(Of String, String)
        Dim BloRef As BlockReference = PrcOid.GetObject(OpenMode.ForRead)
        Dim RscBuf As ResultBuffer = BloRef.GetXDataForApplication(GeoDatNam)
        If RscBuf IsNot Nothing Then
            For Each TdpVal As TypedValue In RscBuf
                If TdpVal.TypeCode = DxfCode.ExtendedDataAsciiString Then
                    Dim RecStr As List(Of String) = (TdpVal.Value.ToString().Split("¦")).ToList
                    ' Only the first two parts are used, so "Name¦A¦B" yields key "Name" with
                    ' value "A"; a repeated key makes Dictionary.Add throw.
                    RlsDic.Add(RecStr(0), RecStr(1))
                End If
            Next
        End If
        ' With no xdata for the application, the dictionary is returned empty.
        Return RlsDic
    End Function

    ''' <summary>
    ''' Builds the default empty bore table. The three numeric columns use the same names that
    ''' GetBoreData types as Double, so the column types survive a save and reload.
    ''' </summary>
    Public Function NewBoreEmpty() As DataTable
        Dim NewTab As New DataTable
        With NewTab
            .Columns.Add("Code", GetType(String))
            .Columns.Add("Description", GetType(String))
            .Columns.Add("Thick", GetType(Double))
            .Columns.Add("Depth", GetType(Double))
            .Columns.Add("Elevation", GetType(Double))
            .Columns.Add("Strata", GetType(String))
            .Columns.Add("Split", GetType(String))
            .Columns.Add("Comment", GetType(String))
        End With
        Return NewTab
    End Function

    ''' <summary>
    ''' Column order follows the dictionary's enumeration order. Type names are compared ignoring
    ''' case, and only "DOUBLE" and "LONG" map to numeric types; anything else becomes String.
    ''' </summary>
    Public Function NewBoreFields(ByVal ColDic As Dictionary(Of String, String)) As DataTable
        ' Create a new datatable with fields defined in column dictionary
        Dim NewTab As New DataTable
        For Each ColKvp As KeyValuePair(Of String, String) In ColDic
            Select Case ColKvp.Value.ToUpper
                Case "DOUBLE"
                    NewTab.Columns.Add(ColKvp.Key, GetType(Double))
                Case "LONG"
                    NewTab.Columns.Add(ColKvp.Key, GetType(Long))
                Case Else
                    NewTab.Columns.Add(ColKvp.Key, GetType(String))
            End Select
        Next
        Return NewTab
    End Function

    ''' <summary>
    ''' Stores the flattened table in the PriRec xrecord, creating the extension dictionary, the
    ''' DicNam dictionary and the xrecord when absent. If the xrecord already exists, its data is
    ''' replaced. Must run inside the active transaction, because the block is opened through it and
    ''' new objects are added to ActTrn.
    ''' </summary>
    Public Function SetBoreData(ByVal PrcOid As ObjectId, ByVal HolDat As DataTable) As Boolean
        'Write the bore core data to the BoreData xrecord on the 
        'DSMW_GEOBOREDICT extension dictionary on the borehole block
        Dim Status As Boolean = False
        Using NewRsbuf As New ResultBuffer
            ' put in the information line
            With NewRsbuf
                ' Info lines hold the version, row count and column count after the separator, in
                ' the order GetBoreData reads them back.
                .Add(New TypedValue(DxfCode.Text, "DataVers¦1"))
                .Add(New TypedValue(DxfCode.Text, "DataRows¦" & HolDat.Rows.Count.ToString))
                .Add(New TypedValue(DxfCode.Text, "DataCols¦" & HolDat.Columns.Count.ToString))
            End With
            ' put in the header names
            Dim NamLin As String = ""
            ' Header line with column names joined by "¦", such as "Code¦Description¦Thick" for
            ' three columns; GetBoreData splits it to restore the names.
            For Each DatCol As System.Data.DataColumn In HolDat.Columns
                NamLin &= IIf(NamLin.Length > 0, "¦", "")
                NamLin &= DatCol.ColumnName
            Next
            NewRsbuf.Add(New TypedValue(DxfCode.Text, NamLin))
            ' put in the rows of information
            For Each DatRow As DataRow In HolDat.Rows
                Dim OutTxt As String = ""
                For Each ItmVal In DatRow.ItemArray
                    ' DBNull becomes an empty field so each row keeps one field per column, which
                    ' preserves the positional mapping on read.
                    If IsDBNull(ItmVal) Then ItmVal = ""
                    OutTxt &= IIf(OutTxt.Length > 0, "¦", "")
                    OutTxt &= ItmVal
                Next
                ' One text value is added per row, so a table of 3 rows and 8 columns produces 4 +
                ' 3 = 7 values in the xrecord.
                NewRsbuf.Add(New TypedValue(DxfCode.Text, OutTxt))
            Next
            ' Get the current core ( borehole block)
            Dim BloRef As Teigha.DatabaseServices.Entity = PrcOid.GetObject(OpenMode.ForWrite)
            ' Get or create the extension dictionary on this entity
            Dim EftOid As ObjectId = BloRef.ExtensionDictionary
            ' A block with no extension dictionary gets one before the bore dictionary is looked
            ' up.
            If EftOid.IsNull Then
                BloRef.CreateExtensionDictionary()
                EftOid = BloRef.ExtensionDictionary
            End If
            Using ObjDic As DBDictionary = EftOid.GetObject(OpenMode.ForWrite, False)
                ' Get or create the MapWorks geobore dictionary on the extension dictionary
                Dim GeoDic As DBDictionary
                If ObjDic.Contains(DicNam) Then
                    GeoDic = ObjDic.GetAt(DicNam).GetObject(OpenMode.ForWrite)
                Else
                    GeoDic = New DBDictionary
                    ObjDic.SetAt(DicNam, GeoDic)
                    ' New objects are registered with the transaction after SetAt so they are
                    ' committed with it.
                    ActTrn.AddNewlyCreatedDBObject(GeoDic, True)
                End If
                ' Get or create the geobore information xrecord on the MapWorks geobore dictionary
                Dim IdXrc As New Xrecord
                If GeoDic.Contains(PriRec) Then
                    ' The existing xrecord's data is replaced wholesale, so rows removed from the
                    ' table also disappear from the drawing.
                    IdXrc = GeoDic.GetAt(PriRec).GetObject(OpenMode.ForWrite)
                    IdXrc.Data = NewRsbuf
                Else
                    IdXrc.Data = NewRsbuf
                    GeoDic.SetAt(PriRec, IdXrc)
                    ActTrn.AddNewlyCreatedDBObject(IdXrc, True)
                End If
                IdXrc.Dispose()
                GeoDic.Dispose()
                ' True is set only after the xrecord holds its data; an exception before this
                ' propagates instead of returning False.
                Status = True
            End Using
        End Using
        Return Status
    End Function


    ''' <summary>
    ''' Makes sure the bore block definition GeoBorBlk exists in the active database, building it
    ''' with AddStrings when missing. Returns True only when the definition was created in this
    ''' call, and False when it already existed.
    ''' </summary>
    Public Function CoreBlockCheck() As Boolean
        Dim Status As Boolean = False
        Using mytrn As Transaction = ActDbs.TransactionManager.StartTransaction
            If Not BlockList(ActDbs, False, False).Contains(GeoBorBlk) Then
                Dim BlkOid As ObjectId = BlockAdd(ActDbs, GeoBorBlk)
                Dim BlkRec As BlockTableRecord = BlkOid.GetObject(OpenMode.ForWrite)
                Dim StrLst As New List(Of String)
                StrLst.Add("PO,0,0.0,0.0")
                StrLst.Add("LC,0,0.0,0.0,0.25")
                StrLst.Add("LC,0,0.0,0.0,0.50")
                StrLst.Add("TA,0,0.0,1.0,NAME,1.0,BC")
                StrLst.Add("TA,0,0.0,-1.0,COLLAR,1.0,TC")
                AddStrings(BlkRec, StrLst)
                Status = True
            End If
            ' The transaction is committed in both cases; when nothing was added, the commit
            ' carries no changes.
            mytrn.Commit()
        End Using
        Return Status
    End Function

    ''' <summary>
    ''' Maps each bore name to a block reference that has xdata for GeoDatNam. The name is the text
    ''' after the separator in the second xdata item, since the first item is the application name
    ''' entry. Names are sorted ignoring case and only the first reference found is kept, so "BH1"
    ''' and "bh1" count as one bore.
    ''' </summary>
    Public Function CoresInDrawing() As Dictionary(Of String, ObjectId)
        ' Get the list of cores in the drawing
        Dim CorLst As New SortedDictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Dim FltLst As New List(Of TypedValue)
        FltLst.Add(New TypedValue(DxfCode.Start, "INSERT"))
        FltLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, GeoDatNam))
        Dim SltFlt As New SelectionFilter(FltLst.ToArray)
        ' SelectAll searches the whole drawing without prompting; if selection does not succeed,
        ' for example when nothing matches, the result is empty.
        Dim PrbRes As PromptSelectionResult = ActEdt.SelectAll(SltFlt)
        If PrbRes.Status = PromptStatus.OK Then
            Dim SltOid() As ObjectId = PrbRes.Value.GetObjectIds
            For Each BorOid As ObjectId In SltOid
                Dim BloRec As BlockReference = BorOid.GetObject(OpenMode.ForRead)
                Dim RscDat As Array = BloRec.GetXDataForApplication(GeoDatNam).AsArray
                Dim CorNam As String = SplitLast(CType(RscDat(1), TypedValue).Value.ToString, "¦")
                If Not CorLst.ContainsKey(CorNam) Then
                    CorLst.Add(CorNam, BorOid)
                End If
            Next
        End If
        ' The sorted entries are copied into a plain Dictionary for the caller.
        Return CorLst.ToDictionary
    End Function

    ''' <summary>
    ''' Loads a bore file into the caller's header dictionary and table, both of which must already
    ''' exist because they are cleared first. The format comes from the line after a first line of
    ''' "VERSION:": "2.0" is read as binary fixed records and "3.0" as text lines. Any other value
    ''' leaves both empty and returns False.
    ''' </summary>
    Public Function CoreProRead(ByVal FilNam As String, ByRef HdrDic As Dictionary(Of String, String), ByRef HolDat As DataTable) As Boolean
        'Read from a CorePro file
        Dim Status As Boolean = False
        Dim FilVer As String = ""
        HdrDic.Clear()
        HolDat.Rows.Clear()
        HolDat.Columns.Clear()
        ' get the file versioning and reset stream
        Using FilStm As New StreamReader(FilNam, System.Text.Encoding.Default)
            ' This first reader only sniffs the version and is then closed, so each branch reopens
            ' the file from the start.
            If FilStm.ReadLine() = "VERSION:" Then
                FilVer = FilStm.ReadLine()
            End If
            FilStm.Close()
        End Using
        ' set up for 2.0 version old sequential access file
        Dim TotMoi, TotAsh, TotBtu, TotSul, TotNps, TotPar, TotSdi As Double
        Select Case FilVer
            Case "2.0"
                Dim VersRead As cpVersionId
                Dim Head20 As cp20Header
                Dim Rec20 As cp20Record
                Dim FilNum As Integer = FreeFile()
                ' version 2.0 file
                FileOpen(FilNum, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                ' The version block and header are read with FileGet in structure field order, so
                ' the file must match the cpVersionId and cp20Header layouts byte for byte.
                FileGet(FilNum, VersRead)
                FileGet(FilNum, Head20)
                ' Fixed-length strings are padded, hence TrimEnd on each text header field.
                HdrDic.Add("Name", Head20.Core.TrimEnd)
                HdrDic.Add("North", Head20.North.ToString)
                HdrDic.Add("East", Head20.East.ToString)
                HdrDic.Add("Collar", Head20.Collar.ToString)
                HdrDic.Add("County", Head20.County.TrimEnd)
                HdrDic.Add("Location", Head20.Located.TrimEnd)
                HdrDic.Add("Quad", Head20.Quad.TrimEnd)
                HdrDic.Add("Driller", Head20.Driller.TrimEnd)
                HdrDic.Add("DrillDate", Head20.DrillDate.TrimEnd)
                HdrDic.Add("Comments", Head20.Comment.TrimEnd)
                Dim QulTyp As String = ""
                ' Records are read twice. This first pass sums each quality value to decide which
                ' optional columns to create, then Seek returns to the first record for the second
                ' pass. If every record has Moist 0, TotMoi stays 0 and no Moisture column is
                ' added.
                Dim CurPos As Integer = Seek(FilNum)
                For i = 1 To Head20.Items
                    FileGet(FilNum, Rec20)
                    QulTyp &= Rec20.Qtype.Trim
                    TotMoi += Rec20.Moist
                    TotAsh += Rec20.Ash
                    TotSul += Rec20.Sulf
                    TotBtu += Rec20.Btu
                    TotNps += Rec20.Np
                    TotPar += Rec20.Pa
                    TotSdi += Rec20.Sdi
                Next
                Seek(FilNum, CurPos)
                ' set up data table
                Dim ColStr As String = "Code¦Description¦Thick¦Depth¦Elevation¦Strata¦Comment"
                ' QualType is added only when IsValid accepts the concatenation of every record's
                ' quality type.
                If IsValid(QulTyp) Then ColStr &= "¦QualType"
                If TotMoi > 0 Then ColStr &= "¦Moisture"
                If TotAsh > 0 Then ColStr &= "¦Ash"
                If TotSul > 0 Then ColStr &= "¦Sulfur"
                If TotBtu > 0 Then ColStr &= "¦BTU"
                If TotNps > 0 Then ColStr &= "¦NP"
                If TotPar > 0 Then ColStr &= "¦PA"
                If TotSdi > 0 Then ColStr &= "¦SDI"
                ' The "*" column carries each record's Mark value but is removed before returning,
                ' so callers never see it.
                ColStr &= "¦*"
                Dim ColLst As New List(Of String)(ColStr.Split("¦"))
                For Each ColNam As String In ColLst
                    ' Every column here is String, including the numeric ones, so Thick, Depth and
                    ' Elevation hold the text form of the converted value.
                    HolDat.Columns.Add(ColNam, GetType(String))
                Next
                ' get the string records
                For j = 1 To Head20.Items
                    FileGet(FilNum, Rec20)
                    Dim NewRow As DataRow = HolDat.NewRow
                    NewRow.Item("Code") = Rec20.Tcd.Trim
                    NewRow.Item("Description") = Rec20.Des.Trim
                    NewRow.Item("Thick") = ToDouble(Rec20.Thk.ToString)
                    NewRow.Item("Depth") = ToDouble(Rec20.Dep.ToString)
                    NewRow.Item("Elevation") = ToDouble(Rec20.Elv.ToString)
                    NewRow.Item("Strata") = Rec20.ISeam.Trim
                    NewRow.Item("Comment") = Rec20.Comm.Trim
                    ' Optional values are written only when the first pass created their column.
                    If HolDat.Columns.Contains("QualType") Then NewRow.Item("QualType") = Rec20.Qtype.Trim
                    If HolDat.Columns.Contains("Moisture") Then NewRow.Item("Moisture") = Rec20.Moist.ToString
                    If HolDat.Columns.Contains("Ash") Then NewRow.Item("Ash") = Rec20.Ash.ToString
                    If HolDat.Columns.Contains("Sulfur") Then NewRow.Item("Sulfur") = Rec20.Sulf.ToString
                    If HolDat.Columns.Contains("BTU") Then NewRow.Item("BTU") = Rec20.Btu.ToString
                    If HolDat.Columns.Contains("NP") Then NewRow.Item("NP") = Rec20.Np.ToString
                    If HolDat.Columns.Contains("PA") Then NewRow.Item("PA") = Rec20.Pa.ToString
                    If HolDat.Columns.Contains("SDI") Then NewRow.Item("SDI") = Rec20.Sdi.ToString
                    NewRow.Item("*") = Rec20.Mark.ToString
                    HolDat.Rows.Add(NewRow)
                Next
                FileClose(FilNum)
                Status = True
            ' The 3.0 layout is the one CoreProWrite produces: two version lines, a header count,
            ' that many "key¦value" lines, a row count, a column count, a column name line and one
            ' line per row.
            Case "3.0"
                Using StrRdr As New StreamReader(FilNam, System.Text.Encoding.Default)
                    ' These two reads step past the "VERSION:" and "3.0" lines.
                    Dim CorNam As String = StrRdr.ReadLine
                    Dim HlcNam As String = StrRdr.ReadLine
                    ' Count lines are converted to Integer implicitly, so a non-numeric line
                    ' throws.
                    Dim HdrQty As Integer = StrRdr.ReadLine
                    For J = 1 To HdrQty
                        Dim HdrLin As String = StrRdr.ReadLine
                        Dim HdrWrd() As String = HdrLin.Split("¦")
                        ' Header lines use the same key¦value form as GetBoreHead, and only the
                        ' first two parts are kept.
                        HdrDic.Add(HdrWrd(0), HdrWrd(1))
                    Next
                    Dim RowQty As Integer = StrRdr.ReadLine
                    Dim ColQty As Integer = StrRdr.ReadLine
                    Dim ColNam As String = StrRdr.ReadLine
                    Dim ColNams As List(Of String) = ColNam.Split("¦").ToList
                    For Each ColHed As String In ColNams
                        HolDat.Columns.Add(ColHed, GetType(String))
                    Next
                    For i As Integer = 1 To RowQty
                        Dim SetLin As String = StrRdr.ReadLine
                        Dim Setted As String() = SetLin.Split("¦")
                        Dim NewRow As DataRow = HolDat.NewRow
                        ' Only the first ColQty fields are read, and all columns are String, so
                        ' numeric values stay as text.
                        For j As Integer = 1 To ColQty
                            NewRow(j - 1) = Setted(j - 1)
                        Next
                        HolDat.Rows.Add(NewRow)
                    Next

                    ' A column spelled "Stata" is renamed to "Strata" unless a "Strata" column
                    ' already exists, in which case both are kept.
                    If HolDat.Columns.Contains("Stata") Then
                        If Not HolDat.Columns.Contains("Strata") Then
                            HolDat.Columns("Stata").ColumnName = "Strata"
                        End If
                    End If
                    StrRdr.Close()
                    Status = True
                End Using
        End Select

        ' Removing "*" after the Select covers both branches.
        If HolDat.Columns.Contains("*") Then HolDat.Columns.Remove("*")
        Return Status
    End Function

    ''' <summary>
    ''' Saves the header dictionary and table in the 3.0 text layout that CoreProRead parses, so
    ''' values must not contain "¦". With MakBak set and the file present, any previous .bak beside
    ''' it is replaced by a copy of the current file before overwriting.
    ''' </summary>
    Public Function CoreProWrite(ByVal FilNam As String, ByVal HdrDic As Dictionary(Of String, String), ByVal HolDat As DataTable, Optional ByVal MakBak As Boolean = False) As Boolean
        Dim Status As Boolean = False
        If MakBak Then
            If File.Exists(FilNam) Then
                Dim BakNam As String = Path.ChangeExtension(FilNam, ".bak")
                ' File.Delete does not fail when the backup is absent, and File.Copy without
                ' overwrite needs the target gone.
                File.Delete(BakNam)
                File.Copy(FilNam, BakNam)
            End If
        End If
        Using mystm As New StreamWriter(FilNam, False, System.Text.Encoding.Default)
            ' use the 3.0 version file format
            mystm.WriteLine("VERSION:")
            mystm.WriteLine("3.0")
            ' For example, two header entries and a 3-row, 4-column table give 2 + 1 + 2 + 2 + 1 +
            ' 3 = 11 lines.
            mystm.WriteLine(HdrDic.Count.ToString)
            For Each HdrLin As KeyValuePair(Of String, String) In HdrDic
                mystm.WriteLine(HdrLin.Key & "¦" & HdrLin.Value)
            Next
            mystm.WriteLine(HolDat.Rows.Count.ToString)
            mystm.WriteLine(HolDat.Columns.Count.ToString)
            Dim ColLin As String = ""
            For Each DatCol As System.Data.DataColumn In HolDat.Columns
                ColLin &= IIf(ColLin.Length > 0, "¦", "")
                ColLin &= DatCol.ColumnName
            Next
            mystm.WriteLine(ColLin)
            For Each HolRow As DataRow In HolDat.Rows
                Dim RowTex As String = ""
                For Each RowVal In HolRow.ItemArray
                    ' DBNull becomes empty text, and other values are converted to String by the
                    ' assignment.
                    Dim ItmVal As String = If(IsDBNull(RowVal), "", RowVal)
                    RowTex &= IIf(RowTex.Length > 0, "¦", "")
                    RowTex &= ItmVal
                Next
                mystm.WriteLine(RowTex)
            Next
            mystm.Close()
            Status = True
        End Using
        Return Status
    End Function

    ''' <summary>
    ''' Gets a datatable of strata records
    ''' </summary>
    ''' <param name="FilNam">File with strata records</param>
    ''' <returns>datatable of strata records</returns>
    Public Function StrataTableGet(ByVal FilNam As String) As DataTable
        ' Unlike StrataTableNew, only Scale is typed (Single) here, while Color and Angle stay as
        ' text. If the file is missing, this empty table is returned.
        Dim NewTab As New DataTable
        With NewTab
            .TableName = "Strata"
            .Columns.Add("Code", GetType(String))
            .Columns.Add("Strata", GetType(String))
            .Columns.Add("Fill", GetType(String))
            .Columns.Add("Color", GetType(String))
            .Columns.Add("Scale", GetType(Single))
            .Columns.Add("Angle", GetType(String))
            .Columns.Add("Layer", GetType(String))
            .Columns.Add("Material", GetType(String))
            .Columns.Add("Highlight", GetType(String))
        End With

        If File.Exists(FilNam) Then
            Using StrRdr As New StreamReader(FilNam, System.Text.Encoding.Default)
                ' The first line is a format header and the second is a record count; only that
                ' many record lines are read.
                Dim RecHdr As String = StrRdr.ReadLine()
                Dim RecQty As Integer = StrRdr.ReadLine()
                For J = 1 To RecQty
                    Dim RecLin As String = StrRdr.ReadLine()
                    Dim RecWrd() As String = RecLin.Split("¦")
                    Dim NewRow As DataRow = NewTab.NewRow
                    For i = 1 To NewTab.Columns.Count
                        ' Fields that are missing or fail conversion, such as non-numeric Scale
                        ' text, fall into the empty Catch and the cell stays DBNull.
                        Try
                            NewRow(i - 1) = RecWrd(i - 1)
                        Catch ex As Exception

                        End Try
                    Next
                    ' Files whose header starts with "CorePro" are multiplied by 10 on Scale, so
                    ' 0.5 becomes 5. Files written by StrataTablePut have a different header and
                    ' are not scaled again.
                    If RecHdr.StartsWith("CorePro") AndAlso Not IsDBNull(NewRow.Item("Scale")) Then
                        NewRow.Item("Scale") *= 10.0
                    End If
                    NewTab.Rows.Add(NewRow)
                Next
                StrRdr.Close()
            End Using
        End If
        Return NewTab
    End Function

    ''' <summary>
    ''' Creates a new strata record datatable
    ''' </summary>
    ''' <returns>new strata record datatable</returns>
    Public Function StrataTableNew() As DataTable
        ' Same columns as StrataTableGet, but Color is Long and Angle is Short.
        Dim NewTab As New DataTable
        With NewTab
            .TableName = "Strata"
            .Columns.Add("Code", GetType(String))
            .Columns.Add("Strata", GetType(String))
            .Columns.Add("Fill", GetType(String))
            .Columns.Add("Color", GetType(Long))
            .Columns.Add("Scale", GetType(Single))
            .Columns.Add("Angle", GetType(Short))
            .Columns.Add("Layer", GetType(String))
            .Columns.Add("Material", GetType(String))
            .Columns.Add("Highlight", GetType(String))
        End With
        Return NewTab
    End Function

    ''' <summary>
    ''' Writes a strata record datatable to a csv file
    ''' </summary>
    ''' <param name="FilNam">csv file name</param>
    ''' <param name="DatTbl">datatable to write</param>
    Public Sub StrataTablePut(ByVal FilNam As String, ByVal DatTbl As DataTable)
        ' Writes a header line, a row count, then each row's values joined by "¦" in column order,
        ' matching what StrataTableGet reads; DBNull becomes an empty field.
        Using StrWrt As New StreamWriter(FilNam, False, System.Text.Encoding.Default)
            ' This header does not start with "CorePro", so reading the file back leaves Scale
            ' unchanged.
            StrWrt.WriteLine("MapWorks Strata Table 3.0")
            StrWrt.WriteLine(DatTbl.Rows.Count.ToString)
            For Each NewRow As DataRow In DatTbl.Rows
                Dim LinTxt As String = ""
                For Each ItmVal In NewRow.ItemArray
                    Dim ValTxt As String = ""
                    If Not IsDBNull(ItmVal) Then ValTxt = ItmVal
                    LinTxt &= IIf(LinTxt.Length > 0, "¦", "")
                    LinTxt &= ValTxt
                Next
                StrWrt.WriteLine(LinTxt)
            Next
            StrWrt.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Layout of the 2.0 version block that FileGet reads first; the fixed string widths set its
    ''' byte size, so changing them shifts everything after it.
    ''' </summary>
    Private Structure cpVersionId
        <VBFixedString(10)> Public ReadWord As String
        <VBFixedString(6)> Public ReadVers As String  ' "2.0"
    End Structure

    ''' <summary>
    ''' Header record layout. Field order and VBFixedString widths determine where each value is
    ''' read, and Items sets how many cp20Record entries follow.
    ''' </summary>
    Private Structure cp20Header
        Public Items As Short                        ' Number of Items
        <VBFixedString(12)> Public Core As String          ' Core name
        Public North As Double                        ' North Coordinate
        Public East As Double                         ' East Coordinate
        Public Collar As Single                      ' Collar Elevation
        Public Depth As Single                       ' Depth of Core
        <VBFixedString(12)> Public Quad As String          ' Quadrangle
        <VBFixedString(12)> Public County As String        ' County
        <VBFixedString(30)> Public Driller As String       ' Driller
        <VBFixedString(10)> Public DrillDate As String     ' Date Drilled
        <VBFixedString(10)> Public PostDate As String      ' Date Posted
        <VBFixedString(8)> Public PostTime As String     ' Time Posted
        Public Index As Integer                      ' Coordinate Index of Borehole
        <VBFixedString(1)> Public Dlog As String      ' Downdriller Log
        <VBFixedString(1)> Public Qdat As String      ' Quality Data
        <VBFixedString(1)> Public Elog As String      ' Electric Log
        <VBFixedString(50)> Public Located As String   ' Location
        <VBFixedString(50)> Public Comment As String   ' Comments
    End Structure

    ''' <summary>
    ''' Layer record layout repeated Items times after the header. CoreProRead reads the records
    ''' twice via Seek, so any size change shifts every later record.
    ''' </summary>
    Private Structure cp20Record
        <VBFixedString(4)> Public Tcd As String      ' Acronym code
        <VBFixedString(30)> Public Des As String  ' Description
        Public Thk As Single            ' Thickness
        Public Dep As Single            ' Depth
        Public Elv As Single           ' Elevation
        <VBFixedString(8)> Public ISeam As String    ' Interburden/Seammame
        <VBFixedString(20)> Public Comm As String  ' Comments
        <VBFixedString(1)> Public Qtype As String ' Quality type
        Public Moist As Single          ' Moisture
        Public Ash As Single            ' Ash (DRY)
        Public Sulf As Single           ' Sulfur
        Public Btu As Short             ' BTU
        Public Np As Single             ' Neutralizing Power
        Public Pa As Single             ' Potential Acidity
        Public Sdi As Single            ' Swelling Dilatometer Index
        Public Mark As Short            ' Mark
    End Structure


End Module
