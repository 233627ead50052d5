Imports System.Runtime.CompilerServices
Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BrxApp = Bricscad.ApplicationServices.Application

''' <summary>
''' The active drawing database and its tables: spaces, layers, linetypes, blocks, text and
''' dimension styles, registered applications, xrecords and the objects added lately.
''' </summary>
Public Module SupExtDatabase

#Region "Active"

    ''' <summary>The database of the active document.</summary>
    Public ReadOnly Property ActDbs As Database
        Get
            Return BrxApp.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    ''' <summary>Model space of a drawing, opened through its transaction manager.</summary>
    <Extension>
    Public Function ModelSpace(ActDbs As Database, Optional OpnMod As OpenMode = OpenMode.ForRead) As BlockTableRecord
        Dim BlkTbl As BlockTable = ActDbs.TransactionManager.GetObject(ActDbs.BlockTableId, OpenMode.ForRead)
        Return ActDbs.TransactionManager.GetObject(BlkTbl(BlockTableRecord.ModelSpace), OpnMod)
    End Function

    ' Runs an action inside a transaction of its own (nested in an open one, if any).
    Private Function InTrans(Of T)(ActDbs As Database, WrkFnc As Func(Of Transaction, T)) As T
        Using WrkTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            Dim RetVal As T = WrkFnc(WrkTrn)
            WrkTrn.Commit()
            Return RetVal
        End Using
    End Function

    ' The records of a symbol table: xref-dependent ones (name with "|") only when IncXrf.
    Private Function TableRecords(ActDbs As Database, TblOid As ObjectId, IncXrf As Boolean) As List(Of SymbolTableRecord)
        Return InTrans(ActDbs, Function(WrkTrn)
                                   Dim RecLst As New List(Of SymbolTableRecord)
                                   Dim SymTbl As SymbolTable = WrkTrn.GetObject(TblOid, OpenMode.ForRead)
                                   For Each RecOid As ObjectId In SymTbl
                                       Dim SymRec As SymbolTableRecord = WrkTrn.GetObject(RecOid, OpenMode.ForRead)
                                       If SymRec.IsDependent AndAlso Not IncXrf Then Continue For
                                       RecLst.Add(SymRec)
                                   Next
                                   Return RecLst
                               End Function)
    End Function

#End Region

#Region "Layers"

    ''' <summary>The id of a layer, added with a colour (ACI; -1 or less leaves the default) when missing; no name gives the current layer.</summary>
    Public Function LayerAdd(ActDbs As Database, LayNam As String, ColIdx As Integer) As ObjectId
        If String.IsNullOrEmpty(LayNam) Then Return ActDbs.Clayer
        Return InTrans(ActDbs, Function(WrkTrn)
                                   Dim LayTbl As LayerTable = WrkTrn.GetObject(ActDbs.LayerTableId, OpenMode.ForRead)
                                   If LayTbl.Has(LayNam) Then Return LayTbl(LayNam)
                                   Dim NewLay As New LayerTableRecord() With {.Name = LayNam}
                                   If ColIdx >= 0 Then NewLay.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(ColIdx))
                                   LayTbl.UpgradeOpen()
                                   Dim LayOid As ObjectId = LayTbl.Add(NewLay)
                                   WrkTrn.AddNewlyCreatedDBObject(NewLay, True)
                                   Return LayOid
                               End Function)
    End Function

    ''' <summary>The layer names, sorted; layers of xrefs only when IncXrf.</summary>
    Public Function LayerList(ActDbs As Database, IncXrf As Boolean) As List(Of String)
        Dim LayLst As List(Of String) = TableRecords(ActDbs, ActDbs.LayerTableId, IncXrf).Select(Function(r) r.Name).ToList()
        LayLst.Sort(StringComparer.OrdinalIgnoreCase)
        Return LayLst
    End Function

    ''' <summary>Each layer name with True when the layer is shown (neither off nor frozen).</summary>
    Public Function LayerVisDictionary(ActDbs As Database, IncXrf As Boolean) As Dictionary(Of String, Boolean)
        Dim VisDic As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each LayRec As LayerTableRecord In TableRecords(ActDbs, ActDbs.LayerTableId, IncXrf)
            VisDic(LayRec.Name) = Not LayRec.IsOff AndAlso Not LayRec.IsFrozen
        Next
        Return VisDic
    End Function

    ''' <summary>Erases every model space entity on a layer.</summary>
    Public Sub LayerEmpty(ActDbs As Database, LayNam As String)
        InTrans(ActDbs, Function(WrkTrn)
                            For Each EntOid As ObjectId In ModelSpace(ActDbs, OpenMode.ForRead)
                                Dim EntObj As Entity = WrkTrn.GetObject(EntOid, OpenMode.ForRead)
                                If String.Equals(EntObj.Layer, LayNam, StringComparison.OrdinalIgnoreCase) Then
                                    EntObj.UpgradeOpen()
                                    EntObj.Erase()
                                End If
                            Next
                            Return True
                        End Function)
    End Sub

#End Region

#Region "Linetypes"

    ''' <summary>
    ''' The id of a linetype. A missing one is loaded from the first linetype file found on the
    ''' search path (default.lin, acad.lin, acadiso.lin); if none defines it, Continuous is given.
    ''' </summary>
    Public Function LtypeAdd(ActDbs As Database, LtpNam As String) As ObjectId
        Return InTrans(ActDbs, Function(WrkTrn)
                                   Dim LtpTbl As LinetypeTable = WrkTrn.GetObject(ActDbs.LinetypeTableId, OpenMode.ForRead)
                                   If LtpTbl.Has(LtpNam) Then Return LtpTbl(LtpNam)
                                   Dim NewLtp As LinetypeTableRecord = LtypeFromFile(LtpNam)
                                   If NewLtp Is Nothing Then Return LtpTbl("Continuous")
                                   LtpTbl.UpgradeOpen()
                                   Dim LtpOid As ObjectId = LtpTbl.Add(NewLtp)
                                   WrkTrn.AddNewlyCreatedDBObject(NewLtp, True)
                                   Return LtpOid
                               End Function)
    End Function

    ' A linetype as a .lin file defines it: "*NAME,description" then "A,dash,gap,...".
    Private Function LtypeFromFile(LtpNam As String) As LinetypeTableRecord
        For Each LinFil In {"default.lin", "acad.lin", "acadiso.lin"}
            Dim LinPth As String = SupExtEditor.FindInPath(SupExtEditor.ActEdt, LinFil, True)
            If LinPth = "" Then Continue For
            Dim LinTxt() As String = File.ReadAllLines(LinPth)
            For LinIdx As Integer = 0 To LinTxt.Length - 2
                Dim HdrStr As String = LinTxt(LinIdx).Trim()
                If Not HdrStr.StartsWith("*") Then Continue For
                Dim HdrPrt() As String = HdrStr.Substring(1).Split(New Char() {","c}, 2)
                If Not String.Equals(HdrPrt(0).Trim(), LtpNam, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim NewLtp As New LinetypeTableRecord() With {.Name = HdrPrt(0).Trim(), .AsciiDescription = If(HdrPrt.Length > 1, HdrPrt(1).Trim(), "")}
                ' Dashes are the numbers after the alignment code; text and shape parts in [] are skipped.
                Dim PatStr As String = System.Text.RegularExpressions.Regex.Replace(LinTxt(LinIdx + 1), "\[[^\]]*\]", "")
                Dim DshLst As New List(Of Double)
                For Each DshStr In PatStr.Split(","c).Skip(1)
                    Dim DshVal As Double
                    If Double.TryParse(DshStr.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, DshVal) Then DshLst.Add(DshVal)
                Next
                NewLtp.NumDashes = DshLst.Count
                NewLtp.PatternLength = DshLst.Sum(Function(d) Math.Abs(d))
                Return NewLtp
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The linetype names, sorted; ByBlock and ByLayer only when IncSys.</summary>
    Public Function LtypeList(ActDbs As Database, IncSys As Boolean) As List(Of String)
        Dim LtpLst As List(Of String) = LtypeDictionary(ActDbs, IncSys).Keys.ToList()
        LtpLst.Sort(StringComparer.OrdinalIgnoreCase)
        Return LtpLst
    End Function

    ''' <summary>Each linetype name with its description; ByBlock and ByLayer only when IncSys.</summary>
    Public Function LtypeDictionary(ActDbs As Database, IncSys As Boolean) As Dictionary(Of String, String)
        Dim LtpDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each LtpRec As LinetypeTableRecord In TableRecords(ActDbs, ActDbs.LinetypeTableId, False)
            If Not IncSys AndAlso (LtpRec.Name.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) OrElse LtpRec.Name.Equals("ByLayer", StringComparison.OrdinalIgnoreCase)) Then Continue For
            LtpDic(LtpRec.Name) = LtpRec.AsciiDescription
        Next
        Return LtpDic
    End Function

#End Region

#Region "Styles"

    ''' <summary>Each text style name with its id.</summary>
    Public Function StyleDictionary(ActDbs As Database, IncXrf As Boolean) As Dictionary(Of String, ObjectId)
        Dim StyDic As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        For Each StyRec In TableRecords(ActDbs, ActDbs.TextStyleTableId, IncXrf)
            StyDic(StyRec.Name) = StyRec.ObjectId
        Next
        Return StyDic
    End Function

    ''' <summary>The dimension style names of the active drawing.</summary>
    Public Function DimStyleList(IncXrf As Boolean) As List(Of String)
        Return TableRecords(ActDbs, ActDbs.DimStyleTableId, IncXrf).Select(Function(r) r.Name).ToList()
    End Function

#End Region

#Region "Blocks"

    ' Block definitions, without the layouts; anonymous ones only when IncAno.
    Private Function BlockRecords(ActDbs As Database, IncAno As Boolean, IncXrf As Boolean) As List(Of BlockTableRecord)
        Return TableRecords(ActDbs, ActDbs.BlockTableId, IncXrf).Cast(Of BlockTableRecord)().Where(Function(b) Not b.IsLayout AndAlso (IncAno OrElse Not b.IsAnonymous) AndAlso (IncXrf OrElse Not b.IsFromExternalReference)).ToList()
    End Function

    ''' <summary>The block names, sorted: anonymous blocks only when IncAno, xrefs only when IncXrf.</summary>
    Public Function BlockList(ActDbs As Database, Optional IncAno As Boolean = False, Optional IncXrf As Boolean = False) As List(Of String)
        Dim BlkLst As List(Of String) = BlockRecords(ActDbs, IncAno, IncXrf).Select(Function(b) b.Name).ToList()
        BlkLst.Sort(StringComparer.OrdinalIgnoreCase)
        Return BlkLst
    End Function

    ''' <summary>Each block name with its description.</summary>
    Public Function BlockDictionary(ActDbs As Database, IncAno As Boolean, IncXrf As Boolean) As Dictionary(Of String, String)
        Dim BlkDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each BlkRec In BlockRecords(ActDbs, IncAno, IncXrf)
            BlkDic(BlkRec.Name) = BlkRec.Comments
        Next
        Return BlkDic
    End Function

    ''' <summary>A block definition by name, or Nothing when there is none.</summary>
    <Extension>
    Public Function BlockRecByName(ActDbs As Database, BlkNam As String, Optional OpnMod As OpenMode = OpenMode.ForRead) As BlockTableRecord
        Dim BlkTbl As BlockTable = ActDbs.TransactionManager.GetObject(ActDbs.BlockTableId, OpenMode.ForRead)
        If String.IsNullOrEmpty(BlkNam) OrElse Not BlkTbl.Has(BlkNam) Then Return Nothing
        Return ActDbs.TransactionManager.GetObject(BlkTbl(BlkNam), OpnMod)
    End Function

    ''' <summary>The id of a block definition, added empty when missing.</summary>
    Public Function BlockAdd(ActDbs As Database, BlkNam As String) As ObjectId
        Return InTrans(ActDbs, Function(WrkTrn)
                                   Dim BlkTbl As BlockTable = WrkTrn.GetObject(ActDbs.BlockTableId, OpenMode.ForRead)
                                   If BlkTbl.Has(BlkNam) Then Return BlkTbl(BlkNam)
                                   Dim NewBlk As New BlockTableRecord() With {.Name = BlkNam}
                                   BlkTbl.UpgradeOpen()
                                   Dim BlkOid As ObjectId = BlkTbl.Add(NewBlk)
                                   WrkTrn.AddNewlyCreatedDBObject(NewBlk, True)
                                   Return BlkOid
                               End Function)
    End Function

    ''' <summary>A new anonymous block definition (*U1, *U2, ...), open for write.</summary>
    Public Function BlockAddAnon(ActDbs As Database) As BlockTableRecord
        Dim BlkTbl As BlockTable = ActDbs.TransactionManager.GetObject(ActDbs.BlockTableId, OpenMode.ForWrite)
        Dim AnoIdx As Integer = 1
        While BlkTbl.Has("*U" & AnoIdx.ToString())
            AnoIdx += 1
        End While
        Dim NewBlk As New BlockTableRecord() With {.Name = "*U" & AnoIdx.ToString()}
        BlkTbl.Add(NewBlk)
        Dim TopTrn As Transaction = ActDbs.TransactionManager.TopTransaction
        If TopTrn IsNot Nothing Then TopTrn.AddNewlyCreatedDBObject(NewBlk, True)
        Return NewBlk
    End Function

#End Region

#Region "Applications and Xrecords"

    ''' <summary>Registers an application name for xdata, when not yet registered.</summary>
    <Extension>
    Public Sub RegAppAdd(ActDbs As Database, AppNam As String)
        InTrans(ActDbs, Function(WrkTrn)
                            Dim AppTbl As RegAppTable = WrkTrn.GetObject(ActDbs.RegAppTableId, OpenMode.ForRead)
                            If AppTbl.Has(AppNam) Then Return False
                            Dim NewApp As New RegAppTableRecord() With {.Name = AppNam}
                            AppTbl.UpgradeOpen()
                            AppTbl.Add(NewApp)
                            WrkTrn.AddNewlyCreatedDBObject(NewApp, True)
                            Return True
                        End Function)
    End Sub

    ''' <summary>True when an application name is registered.</summary>
    Public Function HasAppId(ActDbs As Database, AppNam As String) As Boolean
        Return InTrans(ActDbs, Function(WrkTrn) DirectCast(WrkTrn.GetObject(ActDbs.RegAppTableId, OpenMode.ForRead), RegAppTable).Has(AppNam))
    End Function

    ''' <summary>The data of the xrecord KeyNam in the named dictionary DicNam, or Nothing.</summary>
    Public Function XRecordGet(ActDbs As Database, DicNam As String, KeyNam As String) As ResultBuffer
        Return InTrans(ActDbs, Function(WrkTrn)
                                   Dim NodDic As DBDictionary = WrkTrn.GetObject(ActDbs.NamedObjectsDictionaryId, OpenMode.ForRead)
                                   If Not NodDic.Contains(DicNam) Then Return Nothing
                                   Dim SubDic As DBDictionary = TryCast(WrkTrn.GetObject(NodDic.GetAt(DicNam), OpenMode.ForRead), DBDictionary)
                                   If SubDic Is Nothing OrElse Not SubDic.Contains(KeyNam) Then Return Nothing
                                   Dim XrcObj As Xrecord = TryCast(WrkTrn.GetObject(SubDic.GetAt(KeyNam), OpenMode.ForRead), Xrecord)
                                   If XrcObj Is Nothing Then Return Nothing
                                   Return XrcObj.Data
                               End Function)
    End Function

    ''' <summary>Stores data as the xrecord KeyNam in the named dictionary DicNam (both made when missing).</summary>
    Public Sub XRecordSet(ActDbs As Database, DicNam As String, KeyNam As String, XrcDat As ResultBuffer)
        InTrans(ActDbs, Function(WrkTrn)
                            Dim NodDic As DBDictionary = WrkTrn.GetObject(ActDbs.NamedObjectsDictionaryId, OpenMode.ForWrite)
                            Dim SubDic As DBDictionary
                            If NodDic.Contains(DicNam) Then
                                SubDic = WrkTrn.GetObject(NodDic.GetAt(DicNam), OpenMode.ForWrite)
                            Else
                                SubDic = New DBDictionary()
                                NodDic.SetAt(DicNam, SubDic)
                                WrkTrn.AddNewlyCreatedDBObject(SubDic, True)
                            End If
                            If SubDic.Contains(KeyNam) Then
                                Dim OldXrc As Xrecord = WrkTrn.GetObject(SubDic.GetAt(KeyNam), OpenMode.ForWrite)
                                OldXrc.Data = XrcDat
                            Else
                                Dim NewXrc As New Xrecord() With {.Data = XrcDat}
                                SubDic.SetAt(KeyNam, NewXrc)
                                WrkTrn.AddNewlyCreatedDBObject(NewXrc, True)
                            End If
                            Return True
                        End Function)
    End Sub

#End Region

#Region "Objects"

    ''' <summary>Erases the objects of a list (erased ones are skipped).</summary>
    Public Sub ObjectErase(ActDbs As Database, OidLst As List(Of ObjectId))
        InTrans(ActDbs, Function(WrkTrn)
                            For Each CurOid In OidLst
                                If CurOid.IsNull OrElse CurOid.IsErased Then Continue For
                                WrkTrn.GetObject(CurOid, OpenMode.ForWrite).Erase()
                            Next
                            Return True
                        End Function)
    End Sub

    ''' <summary>Erases one object.</summary>
    Public Sub ObjectErase(ActDbs As Database, CurOid As ObjectId)
        ObjectErase(ActDbs, New List(Of ObjectId) From {CurOid})
    End Sub

    ' Model space entities, in the order they were added.
    Private Function ModelIds(ActDbs As Database) As List(Of ObjectId)
        Return InTrans(ActDbs, Function(WrkTrn) ModelSpace(ActDbs, OpenMode.ForRead).Cast(Of ObjectId)().ToList())
    End Function

    ''' <summary>The model space entity added last (the one with the highest handle), or Null.</summary>
    Public Function LastObjectId(ActDbs As Database) As ObjectId
        Dim OidLst As List(Of ObjectId) = ModelIds(ActDbs)
        If OidLst.Count = 0 Then Return ObjectId.Null
        Return OidLst.OrderBy(Function(i) i.Handle.Value).Last()
    End Function

    ''' <summary>
    ''' The model space entities added after PreOid (its handle is higher), of type EntTyp when
    ''' given; all of them when PreOid is Null.
    ''' </summary>
    Public Function NewObjectIds(ActDbs As Database, PreOid As ObjectId, EntTyp As Type) As List(Of ObjectId)
        Dim PreHnd As Long = If(PreOid.IsNull, 0L, PreOid.Handle.Value)
        Dim NewLst As New List(Of ObjectId)
        InTrans(ActDbs, Function(WrkTrn)
                            For Each CurOid In ModelSpace(ActDbs, OpenMode.ForRead).Cast(Of ObjectId)().OrderBy(Function(i) i.Handle.Value)
                                If CurOid.Handle.Value <= PreHnd Then Continue For
                                If EntTyp IsNot Nothing AndAlso Not EntTyp.IsInstanceOfType(WrkTrn.GetObject(CurOid, OpenMode.ForRead)) Then Continue For
                                NewLst.Add(CurOid)
                            Next
                            Return True
                        End Function)
        Return NewLst
    End Function

#End Region

#Region "Images"
    ''' <summary>
    ''' The image definition of a file in the drawing's image dictionary, named after the file;
    ''' added and loaded when not there yet. Nothing when the file can not be read.
    ''' </summary>
    <Extension>
    Public Function ImageLoad(ByVal WrkDbs As Database, ByVal ImgPth As String) As RasterImageDef
        Dim ImgNam As String = Path.GetFileNameWithoutExtension(ImgPth.Replace("\", Path.DirectorySeparatorChar))
        Using ImgTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            Dim NodDic As DBDictionary = ImgTrn.GetObject(WrkDbs.NamedObjectsDictionaryId, OpenMode.ForWrite)
            Dim ImgDic As DBDictionary
            If NodDic.Contains("ACAD_IMAGE_DICT") Then
                ImgDic = ImgTrn.GetObject(NodDic.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForWrite)
            Else
                ImgDic = New DBDictionary
                NodDic.SetAt("ACAD_IMAGE_DICT", ImgDic)
                ImgTrn.AddNewlyCreatedDBObject(ImgDic, True)
            End If
            Dim ImgDef As RasterImageDef
            If ImgDic.Contains(ImgNam) Then
                ImgDef = ImgTrn.GetObject(ImgDic.GetAt(ImgNam), OpenMode.ForRead)
            Else
                ImgDef = New RasterImageDef
                ImgDef.SourceFileName = ImgPth
                Try
                    ImgDef.Load()
                Catch ex As Exception
                    Return Nothing
                End Try
                ImgDic.SetAt(ImgNam, ImgDef)
                ImgTrn.AddNewlyCreatedDBObject(ImgDef, True)
            End If
            ImgTrn.Commit()
            Return ImgDef
        End Using
    End Function
#End Region

#Region "Draw Order"
    ''' <summary>Brings the model space objects to the front of the drawing order, over what was drawn under them.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ModelFloat(ByVal ActDbs As Database, ByVal OidLst As List(Of ObjectId))
        Using WrkTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            SupExtBlockRec.MoveToTop(ModelSpace(ActDbs, OpenMode.ForWrite), OidLst)
            WrkTrn.Commit()
        End Using
    End Sub
#End Region

#Region "Blocks"
    ''' <summary>
    ''' BlockLoad: Defines The Block From A Drawing File (true when the definition is there)
    ''' </summary>
    Public Function BlockLoad(ByVal ActDbs As Database, ByVal FilNam As String, ByVal BlkNam As String) As Boolean
        Try
            Using SrcDbs As New Database(False, True)
                SrcDbs.ReadDwgFile(FilNam, IO.FileShare.Read, True, "")
                ActDbs.Insert(BlkNam, SrcDbs, True)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Blocks"
    ''' <summary>
    ''' Erases the drawn view blocks (comments "key,scale" written by the drawing routines) that no
    ''' block reference uses any more, e.g. a profile whose insert was cancelled or erased.
    ''' </summary>
    <Extension>
    Public Sub BlockAudit(ByVal WrkDbs As Database)
        Using AudTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            Dim BlkTbl As BlockTable = AudTrn.GetObject(WrkDbs.BlockTableId, OpenMode.ForRead)
            For Each BlkOid As ObjectId In BlkTbl
                Dim BlkRec As BlockTableRecord = AudTrn.GetObject(BlkOid, OpenMode.ForRead)
                If BlkRec.IsLayout OrElse BlkRec.IsFromExternalReference OrElse BlkRec.IsDependent Then Continue For
                Dim CmtPrt() As String = If(BlkRec.Comments, "").Split(","c)
                If CmtPrt.Length <> 2 OrElse CmtPrt(0).Length <> 17 OrElse Not IsNumeric(CmtPrt(0)) Then Continue For
                If BlkRec.GetBlockReferenceIds(True, False).Count > 0 Then Continue For
                BlkRec.UpgradeOpen()
                BlkRec.Erase()
            Next
            AudTrn.Commit()
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Adds a linetype named by its text: a dash, the text (in the named style), a gap, repeated.
    ''' An existing linetype of that name is kept.
    ''' </summary>
    <Extension()>
    Public Function LtypeAddText(ByVal ActDbs As Database, ByVal LtpTxt As String, ByVal StyNam As String) As ObjectId
        Using DocTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim NewLtp As LinetypeTableRecord = Nothing
            Dim TypTbl As LinetypeTable = DocTrn.GetObject(ActDbs.LinetypeTableId, OpenMode.ForRead)
            If TypTbl.Has(LtpTxt) Then Return TypTbl(LtpTxt)
            Dim StyTbl As TextStyleTable = DocTrn.GetObject(ActDbs.TextStyleTableId, OpenMode.ForRead)
            Dim StyOid As ObjectId = If(StyTbl.Has(StyNam), StyTbl(StyNam), ActDbs.Textstyle)
            ' Text height 0.1 and about 0.08 per character; the gap leaves room for the text.
            Dim TxtLen As Double = LtpTxt.Length * 0.08 + 0.1
            NewLtp = New LinetypeTableRecord With {.Name = LtpTxt, .AsciiDescription = "____ " & LtpTxt & " ____", .NumDashes = 2}
            NewLtp.SetDashLengthAt(0, 0.5)
            NewLtp.SetDashLengthAt(1, -TxtLen)
            NewLtp.SetShapeStyleAt(1, StyOid)
            NewLtp.SetShapeScaleAt(1, 0.1)
            NewLtp.SetShapeOffsetAt(1, New Vector2d(-TxtLen + 0.05, -0.05))
            NewLtp.SetTextAt(1, LtpTxt)
            NewLtp.PatternLength = 0.5 + TxtLen
            TypTbl.UpgradeOpen()
            Dim NewOid As ObjectId = TypTbl.Add(NewLtp)
            DocTrn.AddNewlyCreatedDBObject(NewLtp, True)
            DocTrn.Commit()
            Return NewOid
        End Using
    End Function

End Module
