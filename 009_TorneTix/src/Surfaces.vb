' Manages terrain surfaces stored as entries of the drawing's "MapWorks" named-object dictionary,
' whose keys carry a type prefix ("GRD[" or "TIN[") and the surface name between square brackets.
' GetNameDict and KeyName translate between bare names and those keys, and most public routines
' call one of them first to look a surface up. One loaded surface is cached in CurNam, CurTin and
' CurGrd: CheckSetCurrent and the elevation and intersection queries reload it only when a
' different name is asked for, and Deactivate clears it. Export, GetStatDict and GetTinData work
' on temporary objects and leave the cache alone. Import, Attach and Export choose grid or TIN
' handling from the file extension through FileType.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput

Public Module Surfaces

    ''' <summary>
    ''' Empty when nothing is cached. Routines compare it with String.Equals, which is
    ''' case-sensitive, so asking for "site" after "SITE" causes a reload even though the name
    ''' lookups ignore case.
    ''' </summary>
    Private CurNam As String = ""        '         Currently loaded surface
    ''' <summary>
    ''' Together with CurGrd this forms a one-surface cache: only the object matching the type of
    ''' CurNam's key holds the current data, and the other may still hold an earlier surface.
    ''' </summary>
    Private CurTin As New TinSurface     '         Current TIN surface object 
    Private CurGrd As New GridSurface    '         Current GRD surface object

    ''' <summary>
    ''' Result of EditorSelect; when ValRes is False the other fields keep their default values.
    ''' </summary>
    Public Structure SurfaceInfo
        Public SurNam As String        '         Name
        Public SurDes As String        '         Optional file used to create (TIN)
        Public KeyNam As String        '         Key name in dictionary
        Public SurTyp As String        '         GRD or TIN
        Public StoTyp As String        '         N32, N64 or S16
        ''' <summary>
        ''' Filled from the value of the matching "MapWorks" entry, so it is the ObjectId stored
        ''' under that key.
        ''' </summary>
        Public ObjOid As ObjectId      '         Extension dictionary key name
        Public ValRes As Boolean       '         Valid response from getinfo dialog
    End Structure
    ''' <summary>
    ''' Loads the named surface into the cache every time, even when it is already current, then
    ''' records it in CurNam. The type recorded by GetNameDict selects LoadGrid or LoadTin.
    ''' </summary>
    Public Function Activate(ByVal SurNam As String) As Boolean
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        Dim KeyNam As String
        If SurDic.ContainsKey(SurNam) Then
            KeyNam = KeyName(SurNam)
            If SurDic(SurNam) = "GRID" Then
                CurGrd.LoadGrid(KeyNam)
            ElseIf SurDic(SurNam) = "TIN" Then
                CurTin.LoadTin(KeyNam, False)
            End If
            CurNam = SurNam
        End If
        ' The result reflects whether the named surface's object is valid. An unknown SurNam
        ' returns False and leaves the cache as it was.
        If Not SurDic.ContainsKey(SurNam) Then
            Return False
        ElseIf SurDic(SurNam) = "TIN" Then
            Return CurTin.IsValid
        ElseIf SurDic(SurNam) = "GRID" Then
            Return CurGrd.IsValid
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Records a link to FilNam as a new surface named after the file name without extension,
    ''' keeping its case. The duplicate check goes through GetNameDict, whose lookup ignores case,
    ''' so a file named Hill is refused when HILL exists. Nothing is loaded into the cache.
    ''' </summary>
    Public Function Attach(ByVal FilNam As String) As Boolean

        Dim SurNam As String = IO.Path.GetFileNameWithoutExtension(FilNam)
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.ContainsKey(SurNam) Then Return False

        Dim FilExt As String = IO.Path.GetExtension(FilNam).ToUpper
        Dim GrdTyp As String = ExtString(GridSupport.GrdImportFilters()).ToUpper
        Dim TinTyp As String = ExtString(TinSupport.TinImportFilters()).ToUpper

        ' FileType decides the branch; an extension of neither type returns False without creating
        ' a link.
        If FileType(FilNam) = "GRID" Then
            Dim TmpGrd As New GridSurface
            TmpGrd.SaveLink(FilNam)
            Return True
        ElseIf FileType(FilNam) = "TIN" Then
            Dim TmpTin As New TinSurface
            TmpTin.SaveLink(FilNam)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the contour lines at the single elevation ConElv, one point list per line; an empty
    ''' list comes back when IsValid rejects the name.
    ''' </summary>
    Public Function Contours(ByVal SurNam As String, ByVal ConElv As Double) As List(Of List(Of Point3d))

        Dim ConLst As New List(Of List(Of Point3d))
        If Not IsValid(SurNam) Then Return ConLst
        CheckSetCurrent(SurNam)

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        Dim ConElvs As New List(Of Double)(New Double() {ConElv})
        If SurDic.Item(SurNam) = "GRID" Then
            ' SurNam is made current first, so the cached objects hold the named surface.
            ConLst = CurGrd.Contours(ConElvs, Nothing)
        ElseIf SurDic.Item(SurNam) = "TIN" Then
            ' Progress display is turned off for this call and set back to True afterwards,
            ' whatever it was before.
            CurTin.ShowProgress = False
            ConLst = CurTin.Contours(ConElvs, Nothing)
            CurTin.ShowProgress = True
        End If
        Return ConLst

    End Function


    ''' <summary>
    ''' Drops the cached surface by replacing both objects, so the next query by any name reloads
    ''' from the drawing.
    ''' </summary>
    Public Sub Deactivate()
        CurTin = New TinSurface
        CurGrd = New GridSurface
        CurNam = ""
    End Sub

    ''' <summary>
    ''' Lets the user pick a stored surface. Entries are read straight from the "MapWorks"
    ''' dictionary rather than through GetNameDict, so duplicates are not renamed here; bracket
    ''' names are expected to be unique, as Dictionary.Add raises an exception on a repeated key and
    ''' its comparison here is case-sensitive.
    ''' </summary>
    Public Function EditorSelect() As SurfaceInfo

        Dim ResInf As New SurfaceInfo
        Dim SurLst As New Dictionary(Of String, String)         '    Surface names, Key
        Dim SurOid As New Dictionary(Of String, ObjectId)       '    Surface names, Obj ObjectId
        Dim SurNam As String

        Dim NamObj As ObjectId = ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = NamObj.GetObject(OpenMode.ForRead)
        If NamDic.Contains("MapWorks") Then
            Dim MdlObj As ObjectId = NamDic.GetAt("MapWorks")
            Dim MdlDic As DBDictionary = MdlObj.GetObject(OpenMode.ForRead)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    Dim KeyNam As String = Extract(KeyStr, "[", "]")
                    SurLst.Add(KeyNam, CStr(DicEnt.Key))
                    SurOid.Add(KeyNam, DicEnt.Value)
                End If
            Next
        End If

        SurNam = ""
        ' With exactly one surface it is chosen without prompting; otherwise SelectItem presents
        ' the names.
        If SurLst.Count = 1 Then SurNam = KeyList(SurLst)(0) Else SurNam = SelectItem("Select Surface", SurLst, False)

        If IsValid(SurNam) Then
            ResInf.SurNam = SurNam
            ResInf.KeyNam = SurLst(SurNam)
            ' Type and storage codes are cut from the two ends of the full key, e.g. "GRD[Pad]S16"
            ' gives SurTyp "GRD" and StoTyp "S16".
            ResInf.SurTyp = ResInf.KeyNam.Substring(0, 3)
            ResInf.StoTyp = ResInf.KeyNam.Substring(ResInf.KeyNam.Length - 3, 3)
            ResInf.ObjOid = SurOid(SurNam)
            ResInf.ValRes = True
        End If

        Return ResInf

    End Function

    ''' <summary>
    ''' Returns the surface Z under ChkPnt, or -32767 when no valid surface of the cached type
    ''' answers. The cache is reloaded only when SurNam differs from CurNam; the sampler is then
    ''' chosen by the prefix of CurNam's key, so a key starting with neither "TIN[" nor "GRD["
    ''' leaves the sentinel value.
    ''' </summary>
    Public Function ElevAtPoint(ByVal ChkPnt As Point3d, ByVal SurNam As String) As Double
        Dim ElvLvl As Double = -32767
        '  Check if same surface requested as active surface object
        If Not SurNam.Equals(CurNam) Then
            Dim SurDic As Dictionary(Of String, String) = GetNameDict()
            Dim KeyNam As String
            If SurDic.ContainsKey(SurNam) Then
                KeyNam = KeyName(SurNam)
                If SurDic(SurNam) = "GRID" Then
                    CurGrd.LoadGrid(KeyNam)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurTin.LoadTin(KeyNam, False)
                End If
                CurNam = SurNam
            End If
        End If

        Dim CurKey As String = KeyName(CurNam)
        If CurKey.StartsWith("TIN[") AndAlso CurTin.IsValid Then
            ElvLvl = CurTin.ElevationAt(ChkPnt)
        ElseIf CurKey.StartsWith("GRD[") AndAlso CurGrd.IsValid Then
            ElvLvl = CurGrd.ElevationAt(ChkPnt)
        End If

        Return ElvLvl

    End Function

    ''' <summary>
    ''' Drapes the points onto the surface by replacing their Z values in place, so the caller's
    ''' list is changed.
    ''' </summary>
    Public Sub ElevatePoints(ByRef PntLst As List(Of Point3d), Optional ByVal SurNam As String = "")
        '  Subroutine updates list of XY points adding Z values from surface
        If Not IsValid(SurNam) Then Exit Sub
        Dim KeyNam As String
        '  Check if same surface requested as active surface object
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If Not SurNam.Equals(CurNam) Then
            If SurDic.ContainsKey(SurNam) Then
                KeyNam = KeyName(SurNam)
                If SurDic(SurNam) = "GRID" Then
                    CurGrd.LoadGrid(KeyNam)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurTin.LoadTin(KeyNam, False)
                End If
                CurNam = SurNam
            End If
        End If
        Dim CurElv As Double = 0
        ' SurNam must be a stored surface here, since the dictionary indexer throws
        ' KeyNotFoundException for a missing key.
        If SurDic(SurNam) = "GRID" Then
            For CurPnt As Integer = 0 To PntLst.Count - 1 Step +1
                CurElv = CurGrd.ElevationAt(PntLst(CurPnt))
                ' Point3d is a structure, so the list indexer returns a copy; the copy gets its
                ' new Z and is written back, otherwise the list would stay unchanged.
                Dim TmpLoc As Point3d = PntLst(CurPnt)
                Call SetElevAbsolute(TmpLoc, CurElv)
                PntLst(CurPnt) = TmpLoc
            Next CurPnt
        ElseIf SurDic(SurNam) = "TIN" Then
            ' For a TIN the whole list is handed over at once together with the triangles of the
            ' cached TIN.
            TriangleList.ElevatePoints(CurTin.GetTrianglesBasic, PntLst, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes a stored surface to FilNam through temporary objects, so the cache is untouched. The
    ''' file format follows FilNam's extension via FileType and OutOpt goes to SaveFile unchanged;
    ''' False means the name is unknown or the extension is of neither type.
    ''' </summary>
    Public Function Export(ByVal SurNam As String, ByVal FilNam As String, ByVal OutOpt As Integer) As Boolean

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If Not SurDic.ContainsKey(SurNam) Then Return False
        Dim KeyNam As String = KeyName(SurNam)

        If FileType(FilNam) = "GRID" Then
            Dim TmpGrd As New GridSurface
            TmpGrd.LoadGrid(KeyNam)
            TmpGrd.SaveFile(FilNam, OutOpt)
            Return True
        ElseIf FileType(FilNam) = "TIN" Then
            Dim TmpTin As New TinSurface
            TmpTin.LoadTin(KeyNam, False)
            TmpTin.SaveFile(FilNam, OutOpt)
            Return True
        Else
            Return False
        End If

    End Function

    Public Function Extents(ByVal SurNam As String) As Extents3d
        Return New Extents3d
    End Function

    ''' <summary>
    ''' Maps a file name to "GRID", "TIN" or "" by its extension alone; the file itself is not
    ''' opened.
    ''' </summary>
    Public Function FileType(ByVal FilNam As String) As String

        '  Determine surface type from filename extension
        Dim FilExt As String = IO.Path.GetExtension(FilNam).ToUpper
        Dim GrdTyp As String = ExtString(GridSupport.GrdImportFilters()).ToUpper
        Dim TinTyp As String = ExtString(TinSupport.TinImportFilters()).ToUpper
        ' The whole extension is tested against the filter extensions. A file with no extension
        ' is reported as neither type.
        If ExtContains(GridSupport.GrdImportFilters(), FilExt) Then
            Return "GRID"
        ElseIf ExtContains(TinSupport.TinImportFilters(), FilExt) Then
            Return "TIN"
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns the ObjectId stored for the first entry whose bracket name equals SurNam exactly, or
    ''' ObjectId.Null. Unlike KeyName, the comparison here is case-sensitive.
    ''' </summary>
    Public Function GetObjectId(ByVal SurNam As String) As ObjectId
        
        '  Find dictionary entry key by name, just name is stored on object
        GetObjectId = ObjectId.Null
        Dim NamObj As ObjectId = ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = NamObj.GetObject(OpenMode.ForRead)
        If NamDic.Contains("MapWorks") Then
            Dim MdlObj As ObjectId = NamDic.GetAt("MapWorks")
            Dim MdlDic As DBDictionary = MdlObj.GetObject(OpenMode.ForRead)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    If Extract(KeyStr, "[", "]").Equals(SurNam) Then Return DicEnt.Value
                End If
            Next
        End If

        Return GetObjectId

    End Function

    ''' <summary>
    ''' Builds the name-to-type map ("GRID" or "TIN") that most routines use for lookups and
    ''' existence checks, and also repairs the drawing: when a key repeats a bracket name already
    ''' seen, ignoring case, that later key gets a fresh name from DateTimeKey. For example, with
    ''' "TIN[Site]N64" seen first, "GRD[SITE]S16" becomes "GRD[" plus the new name plus "]S16", and
    ''' the map lists both names. Bracketed keys with neither prefix are left out of the map.
    ''' </summary>
    Public Function GetNameDict() As Dictionary(Of String, String)

        Dim SurDic As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)       '        Surface name, GRID or TIN
        Dim DupNam As Boolean = False                                 ' Duplicate name flag
        Dim RenLst As New List(Of KeyValuePair(Of String, String))

        Dim NamObj As ObjectId = ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = NamObj.GetObject(OpenMode.ForRead)
        If NamDic.Contains("MapWorks") Then
            Dim MdlObj As ObjectId = NamDic.GetAt("MapWorks")
            ' Opened for write because duplicate keys are renamed after the scan.
            Dim MdlDic As DBDictionary = MdlObj.GetObject(OpenMode.ForWrite)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    Dim KeyNam As String = Extract(KeyStr, "[", "]")
                    If SurDic.ContainsKey(KeyNam) Then                      ' Duplicate name renamed with date
                        Dim NewNam As String = DateTimeKey(Nothing)
                        Dim OpnPos As Integer = KeyStr.IndexOf("[")
                        ' The text through "[" and the tail from "]" onward are kept, so the type
                        ' prefix and storage code survive the rename.
                        KeyStr = KeyStr.Substring(0, OpnPos + 1) & NewNam & KeyStr.Substring(KeyStr.IndexOf("]", OpnPos))
                        RenLst.Add(New KeyValuePair(Of String, String)(DicEnt.Key.ToString, KeyStr))
                        KeyNam = NewNam
                        DupNam = True
                    End If
                    If KeyStr.StartsWith("GRD[") Then
                        SurDic.Add(KeyNam, "GRID")
                    ElseIf KeyStr.StartsWith("TIN[") Then
                        SurDic.Add(KeyNam, "TIN")
                    End If
                End If
            Next
            ' Renames are collected during the scan and applied afterwards so the dictionary is
            ' not changed while it is being enumerated.
            For Each RenPar As KeyValuePair(Of String, String) In RenLst
                MdlDic.SetName(RenPar.Key, RenPar.Value)
            Next
        End If

        If DupNam Then EchoString(ActEdt, "DS> One or more surface names were duplicates and were renamed !!!", True)

        '  Convert sorted to unsorted
        Dim SurDic2 As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each DicEnt As KeyValuePair(Of String, String) In SurDic
            SurDic2.Add(DicEnt.Key, DicEnt.Value)
        Next

        Return SurDic2

    End Function

    ''' <summary>
    ''' Makes the surface current and returns all its points. SurNam must be stored, since the Item
    ''' lookup throws KeyNotFoundException otherwise.
    ''' </summary>
    Public Function GetPoints(ByVal SurNam As String) As List(Of Point3d)
        CheckSetCurrent(SurNam)
        Dim TmpLst As New List(Of Point3d)
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.Item(SurNam) = "GRID" Then
            TmpLst = CurGrd.GetPoints
        ElseIf SurDic.Item(SurNam) = "TIN" Then
            TmpLst = CurTin.Points
        End If
        Return TmpLst
    End Function
    ''' <summary>
    ''' Same as the overload above, but returns only the points the surface gives for BoxExt.
    ''' </summary>
    Public Function GetPoints(ByVal SurNam As String, ByVal BoxExt As Extents3d) As List(Of Point3d)
        CheckSetCurrent(SurNam)
        Dim TmpLst As New List(Of Point3d)
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.Item(SurNam) = "GRID" Then
            TmpLst = CurGrd.GetPoints(BoxExt)
        ElseIf SurDic.Item(SurNam) = "TIN" Then
            TmpLst = CurTin.GetPoints(BoxExt)
        End If
        Return TmpLst
    End Function

    ''' <summary>
    ''' Reads statistics through a temporary grid or TIN, leaving the cache alone; names match
    ''' case-insensitively and an unknown name yields an empty dictionary. For a TIN, LoadTin
    ''' receives the opposite of ExtSta as its second argument.
    ''' </summary>
    Public Function GetStatDict(ByVal SurNam As String, Optional ByVal ExtSta As Boolean = False) As Dictionary(Of String, String)
        GetStatDict = New Dictionary(Of String, String)
        Dim NamDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)
        If NamDic.Contains("MapWorks") Then
            Dim MdlDic As DBDictionary = NamDic.GetAt("MapWorks").GetObject(OpenMode.ForRead)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    If Extract(KeyStr, "[", "]").ToUpper = SurNam.ToUpper Then
                        If KeyStr.StartsWith("GRD[") Then
                            Dim TmpGrd As New GridSurface()
                            TmpGrd.LoadGrid(KeyStr)
                            GetStatDict = TmpGrd.StatDict(ExtSta)
                        ElseIf KeyStr.StartsWith("TIN[") Then
                            Dim TmpTin As New TinSurface()
                            TmpTin.LoadTin(KeyStr, Not ExtSta)
                            GetStatDict = TmpTin.StatDict(ExtSta)
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Fills the ByRef arrays with TIN data for a stored surface. A grid is first converted to a
    ''' TIN in memory, and the stored grid is not changed. The key comes from KeyName, so the name
    ''' match ignores case; a name that is not found leaves an unloaded TinSurface, and its data are
    ''' what get returned.
    ''' </summary>
    Public Sub GetTinData(ByVal SurNam As String, ByRef TinHed As TinSupport.OldHeader, ByRef TinPts() As Point3d, ByRef TinTri() As TinSupport.TinTriangle, ByRef TinEdg() As TinSupport.TinEdge, ByRef BdrPts() As Point3d)

        Dim KeyNam As String = KeyName(SurNam)
        '  Load tin or convert on the fly from grid
        Dim TmpTin As New TinSurface
        If KeyNam.StartsWith("TIN[") Then
            '  Surface is tin
            TmpTin.LoadTin(KeyNam, False)
        ElseIf KeyNam.StartsWith("GRD[") Then
            '  Surface is a grid - convert to tin on the fly
            EchoString(ActEdt, "DS> Converting Grid to Tin ... ", False)
            Dim TmpGrd As New GridSurface
            TmpGrd.LoadGrid(KeyNam)
            TmpTin.ConvertGrid(TmpGrd)
            EchoString(ActEdt, "DS> Converting Grid to Tin ... Done.", True)
        End If

        TinPts = TmpTin.Points.ToArray
        TinTri = TmpTin.GetTriangleIds.ToArray
        TinEdg = TmpTin.GetEdges.ToArray
        BdrPts = TmpTin.GetBorder.ToArray
        TinHed = TmpTin.GetHeader
        TmpTin = Nothing

    End Sub

    Public Function GetTriangleAt(ByVal ChkPnt As Point3d, ByVal SurNam As String) As Triangle

        GetTriangleAt = Nothing
        ' SurNam is made current first. Nothing is returned unless it names a TIN.
        CheckSetCurrent(SurNam)
        If KeyName(SurNam).StartsWith("TIN[") AndAlso CurTin.IsValid Then
            GetTriangleAt = CurTin.FindTriangleAtXY(ChkPnt.X, ChkPnt.Y)
        ElseIf CurGrd.IsValid Then
        End If
        Return GetTriangleAt
    End Function

    Public Function Import(ByVal FilNam As String, Optional ByVal SurNam As String = "") As Boolean
        ' An omitted name becomes the upper-cased file name without extension, e.g. a file named
        ' site with any extension gives SITE.
        If SurNam = "" Then SurNam = IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.ContainsKey(SurNam) Then
            EchoString(ActEdt, "DS> Surface Import Error, [" & SurNam & "] Already Exists !!!", True)
            Return False
        End If

        ' This is the entry point that refuses an existing name; ImportGrid and ImportTin store
        ' without that check.
        If FileType(FilNam) = "GRID" Then
            Return ImportGrid(FilNam, SurNam)
        ElseIf FileType(FilNam) = "TIN" Then
            Return ImportTin(FilNam, SurNam)
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Loads the file and stores it as SurNam. True is returned once LoadFile and SaveGrid have
    ''' run; the result does not reflect their outcome.
    ''' </summary>
    Public Function ImportGrid(ByVal FilNam As String, ByVal SurNam As String) As Boolean

        Dim GrdSur As New GridSurface
        GrdSur.LoadFile(FilNam)
        GrdSur.SaveGrid(SurNam)
        Return True

    End Function

    ''' <summary>
    ''' Applies the same name default as Import for direct callers, and stores without checking for
    ''' an existing name.
    ''' </summary>
    Public Function ImportTin(ByVal FilNam As String, ByVal SurNam As String) As Boolean

        If SurNam = "" Then SurNam = IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper
        Dim TinSur As New TinSurface
        TinSur.LoadFile(FilNam)
        TinSur.SaveTin(SurNam)
        Return True

    End Function

    ''' <summary>
    ''' Returns where the line from PriPnt to SecPnt meets the surface, or a default Point3d at the
    ''' origin when no cached surface of the key's type is valid. Loading follows the same rule as
    ''' ElevAtPoint.
    ''' </summary>
    Public Function Intersection(ByVal SurNam As String, ByVal PriPnt As Point3d, ByVal SecPnt As Point3d) As Point3d
        '  Currently does not check if line/point combo is inside or outside surface limits
        Intersection = New Point3d
        If Not SurNam.Equals(CurNam) Then
            Dim SurDic As Dictionary(Of String, String) = GetNameDict()
            Dim KeyNam As String
            If SurDic.ContainsKey(SurNam) Then
                KeyNam = KeyName(SurNam)
                If SurDic(SurNam) = "GRID" Then
                    CurGrd.LoadGrid(KeyNam)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurTin.LoadTin(KeyNam, False)
                End If
                CurNam = SurNam
            End If
        End If

        Dim CurKey As String = KeyName(CurNam)
        If CurKey.StartsWith("TIN[") AndAlso CurTin.IsValid Then
            Intersection = CurTin.Intersection(PriPnt, SecPnt)
        ElseIf CurKey.StartsWith("GRD[") AndAlso CurGrd.IsValid Then
            Intersection = CurGrd.Intersection(PriPnt, SecPnt)
        End If

        Return Intersection

    End Function
    
    ''' <summary>
    ''' Returns the full dictionary key, such as "TIN[Site]N64" for "site" since the match ignores
    ''' case, or "" when none exists. Callers test the result with StartsWith, so "" selects no
    ''' branch.
    ''' </summary>
    Public Function KeyName(ByVal SurNam As String) As String

        '  Find dictionary entry key by name, just name is stored on object
        KeyName = ""
        Dim NamDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)
        If NamDic.Contains("MapWorks") Then
            Dim MdlDic As DBDictionary = NamDic.GetAt("MapWorks").GetObject(OpenMode.ForRead)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    Dim KeyNam As String = Extract(KeyStr, "[", "]")
                    If SurNam.ToUpper = KeyNam.ToUpper Then Return KeyStr
                End If
            Next
        End If

        Return KeyName

    End Function
    ''' <summary>
    ''' Gathers raw points from several files into one list, choosing the reader by extension: cloud
    ''' filters first, then grid, then TIN. Files matching none are skipped, and an empty FilLst
    ''' gives an empty result. Neither the cache nor the drawing is touched.
    ''' </summary>
    Public Function QuickCollect(ByVal FilLst As List(Of String)) As List(Of Point3d)

        Dim CldPts As New List(Of Point3d)
        If FilLst.Count > 0 Then
            For Each FilNam As String In FilLst
                Dim CldExt As String = IO.Path.GetExtension(FilNam)
                If ExtContains(CloudSupport.CldImportFilters, CldExt) Then
                    ' The cloud reader is disposed by Using; the grid and TIN readers are only
                    ' released by setting them to Nothing.
                    Using CldFil As New CloudFile
                        CldFil.Import(FilNam, False)
                        CldPts.AddRange(CldFil.Points(1))
                    End Using
                ElseIf ExtContains(GridSupport.GrdImportFilters, CldExt) Then
                    Dim GrdFil As New GridFile
                    GrdFil.Import(FilNam, False)
                    CldPts.AddRange(GrdFil(1).ToArray)
                    GrdFil = Nothing
                ElseIf ExtContains(TinSupport.TinImportFilters, CldExt) Then
                    Dim TinFil As New TinFile
                    TinFil.Import(FilNam, False)
                    CldPts.AddRange(TinFil.Points.ToArray)
                    TinFil = Nothing
                End If
            Next
        End If
        Return CldPts

    End Function


    ''' <summary>
    ''' Removes duplicates with PurgeDups, then builds a TIN, saves it as SurNam and creates its
    ''' drawables inside one transaction committed at the end. An exception before Commit leaves the
    ''' transaction uncommitted when Using disposes it. True is returned whenever the routine
    ''' completes.
    ''' </summary>
    Public Function QuickMakeTin(ByVal PntLst As List(Of Point3d), ByVal SurNam As String) As Boolean

        '  Takes a list of points, creates a surface and stores without temporary file
        Call PurgeDups(PntLst, False)
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim TmpTin As New TinSurface With {.Name = SurNam}
            TmpTin.SetPoints(PntLst)
            TmpTin.Build(True)
            TmpTin.SaveTin(SurNam)
            TmpTin.DoDrawables()
            ActTrn.Commit()
        End Using
        ' After the commit, the USERS4 system variable is set to "Surfaces".
        Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")
        Return True

    End Function

    ''' <summary>
    ''' Renames the surface that KeyName finds for OldNam, ignoring case. False is returned when
    ''' NewNam already exists, ignoring case, or when OldNam is not found. The "MapWorks" dictionary
    ''' is read with GetAt, so it must exist.
    ''' </summary>
    Public Function Rename(ByVal OldNam As String, ByVal NewNam As String) As Boolean

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.ContainsKey(NewNam) Then Return False

        Rename = False
        Dim KeyNam As String = KeyName(OldNam)
        Dim NamDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)
        Dim NamObj As ObjectId = NamDic.GetAt("MapWorks")
        Dim MdlDic As DBDictionary = NamObj.GetObject(OpenMode.ForWrite)
        For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
            If DicEnt.Key.ToString.Equals(KeyNam) Then
                Dim TmpNam As String = DicEnt.Key.ToString
                Dim TmpObj As ObjectId = DicEnt.Value
                ' Only the name between the brackets is replaced, whatever its case.
                Dim OpnPos As Integer = TmpNam.IndexOf("[")
                ' Only the bracket name changes, e.g. "TIN[Old]N64" with NewNam "Ridge" becomes
                ' "TIN[Ridge]N64". Exit For then stops the enumeration once the dictionary has
                ' changed.
                Dim NewKey As String = TmpNam.Substring(0, OpnPos + 1) & NewNam & TmpNam.Substring(TmpNam.IndexOf("]", OpnPos))
                MdlDic.SetName(TmpNam, NewKey)
                Rename = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Deletes the dictionary entry of the named surface, or returns False when GetNameDict does
    ''' not list it. The dictionary is opened for read and upgraded to write only at the entry to
    ''' delete, and the loop exits at once because the dictionary has just changed.
    ''' </summary>
    Public Function Remove(ByVal SurNam As String) As Boolean

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If Not SurDic.ContainsKey(SurNam) Then Return False

        Remove = False
        Dim NamDic As DBDictionary = ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead)
        Dim MdlDic As DBDictionary
        If NamDic.Contains("MapWorks") Then
            MdlDic = NamDic.GetAt("MapWorks").GetObject(OpenMode.ForRead)
            For Each DicEnt As System.Collections.DictionaryEntry In MdlDic
                '  Copy dictionary key to temp name
                Dim KeyStr As String = DicEnt.Key.ToString
                If KeyStr.Contains("[") AndAlso KeyStr.Contains("]") Then
                    If Extract(KeyStr, "[", "]").ToUpper = SurNam.ToUpper Then
                        MdlDic.UpgradeOpen()
                        MdlDic.Remove(KeyStr)
                        Remove = True
                        Exit For
                    End If
                End If
            Next
        End If

    End Function


    ''' <summary>
    ''' Drapes PntLst first, so the caller's points get new Z values too. Then, for each segment, it
    ''' inserts every point where the segment crosses an edge of a grid cell or triangle. Every edge
    ''' is tested against every segment, so the work grows with their product.
    ''' </summary>
    Public Function Samples(ByVal SurNam As String, ByVal PntLst As List(Of Point3d)) As List(Of Point3d)

        '  Input is a list of points, possibly from a SDAT vertex fence,
        '  output is same points but with extra interpolated points.
        '  No extra vertices are inserted if PntLst is only 1 point long.
        Samples = New List(Of Point3d)
        Dim IntPnt As New Point3d

        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If SurDic.ContainsKey(SurNam) Then
            '  Assume elevations are drape from screen
            ElevatePoints(PntLst, SurNam)
            ' Each cell or triangle becomes a closed ring by repeating its first point, so the
            ' edge from the last vertex back to the first is tested as well.
            Dim XVrtLst As New List(Of List(Of Point3d))
            If SurDic(SurNam) = "GRID" Then
                Dim AllQds As List(Of Quadrangle) = CurGrd.Quadrangles
                For Each CurQdg As Quadrangle In AllQds
                    Dim QdgLst As List(Of Point3d) = CurQdg.Points
                    QdgLst.Add(QdgLst(0))
                    XVrtLst.Add(QdgLst)
                Next
            ElseIf SurDic(SurNam) = "TIN" Then
                Dim AllTrns As List(Of Triangle) = CurTin.Triangles(0)
                For Each CurTri As Triangle In AllTrns
                    Dim TrnLst As List(Of Point3d) = CurTri.Points
                    TrnLst.Add(TrnLst(0))
                    XVrtLst.Add(TrnLst)
                Next
            End If


            For CurPnt As Integer = 0 To PntLst.Count - 1 Step +1
                ' The first point has no preceding segment, so it is added without crossings.
                If CurPnt > 0 AndAlso CurPnt < PntLst.Count Then
                    Dim AddLst As New List(Of Point3d)
                    For Each VrtLst As List(Of Point3d) In XVrtLst
                        For CurSeg As Integer = 0 To VrtLst.Count - 2 Step +1
                            '  Check if line crosses current segment
                            If PntIntDirDir(PntLst(CurPnt - 1), PntLst(CurPnt + 0), VrtLst(CurSeg + 0), VrtLst(CurSeg + 1), IntPnt) = 1 Then
                                ' The crossing's Z is interpolated along the surface edge, not
                                ' along the fence segment.
                                SetElevOnGrade(IntPnt, VrtLst(CurSeg + 0), VrtLst(CurSeg + 1))
                                CheckAdd(AddLst, IntPnt)
                            End If
                        Next
                    Next
                    ' Crossings are sorted by distance from the previous fence point, which is the
                    ' last entry of Samples at this moment, so they go in order along the segment.
                    ' For example, a segment from (0,0) to (10,0) crossing edges at x=7 and x=3
                    ' inserts 3, then 7.
                    SortByDist(AddLst, Samples.Item(Samples.Count - 1))
                    For Each TmpPnt As Point3d In AddLst
                        Samples.Add(TmpPnt)
                    Next
                End If
                Samples.Add(PntLst(CurPnt))
            Next CurPnt
        End If

        Return Samples

    End Function

    ''' <summary>
    ''' Loads SurNam into the cache unless it is already current or is not stored; the query
    ''' routines call it so that CurTin or CurGrd holds the surface they need.
    ''' </summary>
    Private Sub CheckSetCurrent(ByVal SurNam As String)
        If SurNam.Equals(CurNam) Then Exit Sub
        Dim SurDic As Dictionary(Of String, String) = GetNameDict()
        If Not SurDic.ContainsKey(SurNam) Then Exit Sub
        Dim KeyNam As String = KeyName(SurNam)
        If SurDic.Item(SurNam) = "GRID" Then
            CurGrd.LoadGrid(KeyNam)
        ElseIf SurDic.Item(SurNam) = "TIN" Then
            CurTin.LoadTin(KeyNam, False)
        End If
        CurNam = SurNam
    End Sub

    ''' <summary>
    ''' Creates an MText elevation label at ConPnt whose text is a field reading the label's own
    ''' insertion point, so the shown value follows the label's Z. Returns the new ObjectId.
    ''' </summary>
    Public Function ConLabGenerate(ByVal ConPnt As Point3d, ByVal RotAng As Double, Optional ByVal MtxAtt As Integer = 5) As ObjectId

        '  Create MText at point with background mask, rotation passed as parameter
        ConLabGenerate = ObjectId.Null
        Dim ConDcp As Integer = 0                               '   Contour Decimal Places
        Dim ConVal As Double = Math.Round(ConPnt.Z, 3)          '   Contour Value
        Dim ConTxt As String = ConVal.ToString
        ' Decimal places come from the rounded value's text: Z 123.4567 rounds to 123.457 and
        ' gives 3, 100.5 gives 1, and 100.0 prints as "100" and gives 0.
        If ConTxt.Contains(".") Then ConDcp = ConTxt.Length - ConTxt.IndexOf(".") - 1

        '  Check for reverse reading labels.  Flip and change justification by 2.
        If Math2Azimuth(RotAng) > 180 Then
            RotAng += Math.PI
            If MtxAtt = 6 Then
                MtxAtt = 4
            ElseIf MtxAtt = 4 Then
                MtxAtt = 6
            End If
        End If

        Dim TxtFld As New MText
        TxtFld.SetDatabaseDefaults()
        TxtFld.TextHeight = TextSize(ActEdt)
        TxtFld.Location = ConPnt
        TxtFld.Rotation = RotAng
        TxtFld.Attachment = MtxAtt
        ' Placeholder text, replaced by the field once the entity has an ObjectId.
        TxtFld.Contents = "???"
        TxtFld.BackgroundFill = True
        TxtFld.BackgroundScaleFactor = 1.4
        TxtFld.UseBackgroundColor = True
        ActMod.AppendEntity(TxtFld)
        ActTrn.AddNewlyCreatedDBObject(TxtFld, True)
        '  Set text as field
        Dim ObjHdl As String = TxtFld.ObjectId.ToString.Replace("(", "").Replace(")", "")
        Dim Expr1 As String = "\AcObjProp Object(%<\_ObjId "
        ' The %pr part carries ConDcp, so the field shows as many decimals as the rounded
        ' elevation needed.
        Dim Expr2 As String = ">%).InsertionPoint  \f " & InQuotes("%lu2%pt4%pr" & ConDcp.ToString, """")
        Call SetTextAsField(TxtFld, Expr1 & ObjHdl & Expr2)
        Return TxtFld.ObjectId

    End Function

#Region "TAGGING DATA"

    ''' <summary>
    ''' Collects point lists from entities carrying xdata for AppNam, each paired with the integer
    ''' taken from the second xdata value (RbfVal(1)). Nothing is returned unless AppNam is
    ''' registered in the drawing.
    ''' </summary>
    Public Function GetTaggedData(ByVal ObjLst As List(Of ObjectId), ByVal AppNam As String, Optional ByVal LayNam As String = "") As List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        GetTaggedData = New List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        '  Logical layer names
        Dim LayLst As New List(Of String)
        ' LayNam is a comma-separated list matched upper-cased against entity layers; items are
        ' not trimmed, so "A, B" holds " B".
        If IsValid(LayNam) Then LayLst.AddRange(LayNam.ToUpper.Split(","c))

        Dim ActDwg As Database = ActDbs()
        If HasAppId(ActDwg, AppNam) Then
            '  Tagged objects either passed in list or picked from ss prompt
            Dim TagLst As New List(Of ObjectId)
            ' Nothing for ObjLst selects every entity in the drawing with xdata under AppNam
            ' (group code 1001), while an empty list selects nothing.
            If ObjLst Is Nothing Then
                Dim TypLst As New List(Of TypedValue)
                TypLst.Add(New TypedValue(1001, AppNam))
                Dim TagFlt As New SelectionFilter(TypLst.ToArray)
                Dim TagSel As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(TypLst.ToArray))
                If Not TagSel.Value Is Nothing Then TagLst.AddRange(TagSel.Value.GetObjectIds)
            ElseIf ObjLst.Count > 0 Then
                TagLst.AddRange(ObjLst.ToArray)
            End If
            '  Get dictionary of Oid, List(points)
            For Each TagOid As ObjectId In TagLst
                Dim ResBuf() As Short = Nothing
                Dim RbfVal() As Object = Nothing
                Dim TagEnt As Entity = TagOid.GetObject(OpenMode.ForRead)
                Dim LayOkd As Boolean = True                  ' Layer checking returns true unless explicit region of interest passed
                If IsValid(LayNam) Then LayOkd = LayLst.Contains(TagEnt.Layer.ToUpper)
                ' Entities failing the layer test, or whose xdata for AppNam is not read, are
                ' skipped.
                If LayOkd AndAlso XdataGet(TagEnt, AppNam, ResBuf, RbfVal) Then
                    Dim TagLst2 As List(Of Point3d) = Points(TagEnt, 0)
                    GetTaggedData.Add(New KeyValuePair(Of Integer, List(Of Point3d))(CInt(RbfVal(1)), TagLst2))
                End If
            Next
        End If

    End Function

#End Region

End Module
