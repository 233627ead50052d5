' Manages grid and TIN terrain surfaces that are stored as entries of a "MapWorks" dictionary
' under the drawing's named objects dictionary. Each entry key holds a type prefix and the user's
' surface name in square brackets, such as "GRD[Site]" or "TIN[Site]". GetNameDict and KeyName
' turn user names into those keys. Most queries go through CheckSetCurrent, or an inline copy of
' its steps, which loads the named surface into one of two module-level caches and records it in
' CurNam, so that repeated calls on one name skip reloading. Import, export, statistics, rename
' and removal work on fresh surface objects or on the dictionary itself. Contour labels and
' xdata-tagged geometry are handled at the end.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module Surfaces

    ''' <summary>
    ''' Filled only by EditorSelect. A default instance has ValRes False and empty strings, which
    ''' callers can use to tell that no surface was chosen.
    ''' </summary>
    Public Structure SurfaceInfo

        Public SurNam As String
        Public SurDes As String
        ''' <summary>
        ''' The full dictionary key, including the type prefix and the brackets around the name.
        ''' </summary>
        Public KeyNam As String
        ''' <summary>
        ''' The first three characters of KeyNam, which are "GRD" or "TIN" for keys that GetNameDict
        ''' recognises.
        ''' </summary>
        Public SurTyp As String
        ''' <summary>
        ''' The last three characters of KeyNam. For a key "TIN[Site]ABC" this gives "ABC", and for
        ''' "TIN[Site]" it gives "te]".
        ''' </summary>
        Public StoTyp As String
        Public ObjOid As ObjectId
        ''' <summary>
        ''' Set True only after EditorSelect receives a valid name. It stays False when the
        ''' selection is empty.
        ''' </summary>
        Public ValRes As Boolean

    End Structure

    ''' <summary>
    ''' Name of the surface held in the caches; "" means none. Equals compares it case-sensitively,
    ''' while the name dictionary ignores case, so "site" after "Site" reloads the same surface.
    ''' </summary>
    Private CurNam As String = ""
    ''' <summary>
    ''' Cache for a TIN surface. It is replaced with a new instance whenever a grid is loaded, so
    ''' the two caches never both hold the last-loaded surface.
    ''' </summary>
    Private CurTin As New TinSurface
    ''' <summary>
    ''' Cache for a grid surface. It is reset whenever a TIN is loaded, matching CurTin above.
    ''' </summary>
    Private CurGrd As New GridSurface

    ''' <summary>
    ''' An unknown name leaves the cache and CurNam unchanged, and returns False.
    ''' </summary>
    Public Function Activate(ByVal SurNam As String) As Boolean

        ' Unlike CheckSetCurrent, this reloads even when SurNam already equals CurNam, which
        ' forces a fresh read of the stored data.
        Dim RetVal As Boolean = False
        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

        If SurDic.ContainsKey(SurNam) Then

            Dim StrKey As String = Surfaces.KeyName(SurNam)

            ' The value is "GRID" or "TIN", as GetNameDict assigns it from the key prefix. Loading
            ' one type resets the other cache.
            If SurDic(SurNam) = "GRID" Then
                CurTin = New TinSurface
                CurGrd.LoadGrid(StrKey)
            ElseIf SurDic(SurNam) = "TIN" Then
                CurGrd = New GridSurface
                CurTin.LoadTin(StrKey, False)
            End If

            ' CurNam is updated whenever the name is known, even if the load leaves both caches
            ' invalid.
            CurNam = SurNam

        End If

        ' The result reflects whether a cache became valid. A known name whose load fails still
        ' returns False.
        If SurDic.ContainsKey(SurNam) AndAlso CurTin.IsValid Then
            RetVal = True

        ElseIf SurDic.ContainsKey(SurNam) AndAlso CurGrd.IsValid Then
            RetVal = True

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Records a link to an external surface file instead of copying its data. The name comes from
    ''' the file name, and the file type from its extension.
    ''' </summary>
    Public Function Attach(ByVal FilNam As String) As Boolean

        Dim RetVal As Boolean = False
        ' For "Site.asc" the surface name becomes "Site". Unlike Import, the case is kept.
        Dim SurNam As String = IO.Path.GetFileNameWithoutExtension(FilNam)

        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

        ' A name that already exists, matched without regard to case, returns False and nothing is
        ' linked.
        If SurDic.ContainsKey(SurNam) = False Then

            Dim FilExt As String = IO.Path.GetExtension(FilNam).ToUpper
            Dim GrdFil As String = SupExtStrings.ExtString(GridSupport.GrdImportFilters()).ToUpper
            Dim TinFil As String = SupExtStrings.ExtString(TinSupport.TinImportFilters()).ToUpper

            ' An extension in neither import filter makes FileType return "", so nothing is linked
            ' and the result stays False.
            If FileType(FilNam) = "GRID" Then

                Dim NewGrd As New GridSurface
                ' SaveLink is called on a new instance that is discarded at once, so the caches
                ' and CurNam are untouched.
                NewGrd.SaveLink(FilNam)
                NewGrd = Nothing

                RetVal = True

            ElseIf FileType(FilNam) = "TIN" Then

                Dim NewTin As New TinSurface
                NewTin.SaveLink(FilNam)
                NewTin = Nothing

                RetVal = True

            End If

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the contour polylines at one elevation, each as a list of points. An empty name
    ''' returns an empty list.
    ''' </summary>
    Public Function Contours(ByVal SurNam As String, _
                             ByVal ConElv As Double) As List(Of List(Of Point3d))

        Dim RetVal As New List(Of List(Of Point3d))

        If SupExtStrings.IsValid(SurNam) Then

            CheckSetCurrent(SurNam)
            Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict
            ' The surface Contours methods take a list of elevations, so the single ConElv is
            ' wrapped in a one-item list.
            Dim ConLst As New List(Of Double)(New Double() {ConElv})

            If SurDic(SurNam) = "GRID" Then

                ' SurNam is made current above, so the cache holds the named surface. An unknown
                ' name makes the indexer throw KeyNotFoundException.
                RetVal = CurGrd.Contours(ConLst, Nothing)

            ElseIf SurDic(SurNam) = "TIN" Then

                ' Progress display is turned off for this single contour and turned back on
                ' afterwards.
                CurTin.ShowProgress = False
                RetVal = CurTin.Contours(ConLst, Nothing)
                CurTin.ShowProgress = True

            End If

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Clears both caches and CurNam, so the next call by any name reloads from the drawing.
    ''' </summary>
    Public Sub Deactivate()

        CurTin = New TinSurface
        CurGrd = New GridSurface
        CurNam = ""

    End Sub

    ''' <summary>
    ''' Reads the MapWorks dictionary directly rather than through GetNameDict, so duplicates are
    ''' not renamed here. A repeated bracketed name makes Dictionary.Add throw, because this SurDic
    ''' is case-sensitive.
    ''' </summary>
    Public Function EditorSelect() As SurfaceInfo

        Dim RetVal As New SurfaceInfo

        Dim SurDic As New Dictionary(Of String, String)
        Dim ObjDic As New Dictionary(Of String, ObjectId)
        Dim DicPtr As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = DicPtr.GetObject(OpenMode.ForRead)

        If NamDic.Contains("MapWorks") Then

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            Dim SurDbd As DBDictionary = SurPtr.GetObject(OpenMode.ForRead)

            For Each DicEnt As DictionaryEntry In SurDbd

                Dim KeyNam As String = DicEnt.Key.ToString
                ' Keys without both brackets are not surfaces and are skipped.
                If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                    Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")

                    ' SurDic maps each user name to its full key, and ObjDic maps the same name to
                    ' the entry's ObjectId, so both can be read back after selection.
                    SurDic.Add(StrNam, CStr(DicEnt.Key))
                    ObjDic.Add(StrNam, DicEnt.Value)

                End If

            Next

        End If

        Dim SurNam As String = ""

        ' With exactly one surface there is no prompt. With none, the empty dictionary still goes
        ' to SelectItem.
        If SurDic.Count = 1 Then ' ONLY A SINGLE SURFACE.

            SurNam = SupExtDictionary.KeyList(SurDic)(0)

        Else

            SurNam = GenSelectMod.SelectItem("Select Surface", SurDic, False)

        End If

        ' Only a valid returned name fills the result. Otherwise the default SurfaceInfo, with
        ' ValRes False, is returned.
        If SupExtStrings.IsValid(SurNam) Then

            RetVal.SurNam = SurNam
            RetVal.KeyNam = SurDic(SurNam)
            ' For a key "TIN[Site]ABC", SurTyp is "TIN" and StoTyp is "ABC".
            RetVal.SurTyp = RetVal.KeyNam.Substring(0, 3)
            RetVal.StoTyp = RetVal.KeyNam.Substring(RetVal.KeyNam.Length - 3, 3)
            RetVal.ObjOid = ObjDic.Item(SurNam)
            RetVal.ValRes = True

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the surface elevation under ChkPnt. It returns -32767 when neither cache is valid
    ''' after the load step.
    ''' </summary>
    Public Function ElevAtPoint(ByVal ChkPnt As Point3d, _
                                ByVal SurNam As String) As Double

        Dim RetVal As Double = -32767

        ' These are the same steps as CheckSetCurrent. An unknown name leaves the cache untouched,
        ' so the answer then comes from whichever surface is already cached.
        If SurNam.Equals(CurNam) = False Then

            Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

            If SurDic.ContainsKey(SurNam) Then

                Dim StrKey As String = Surfaces.KeyName(SurNam)

                If SurDic(SurNam) = "GRID" Then
                    CurTin = New TinSurface
                    CurGrd.LoadGrid(StrKey)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurGrd = New GridSurface
                    CurTin.LoadTin(StrKey, False)
                End If

                CurNam = SurNam

            End If

        End If

        ' The TIN cache is tested first. Because a grid load resets CurTin, a loaded grid is
        ' reached through the ElseIf.
        If CurTin.IsValid Then
            RetVal = CurTin.ElevationAt(ChkPnt)

        ElseIf CurGrd.IsValid Then
            RetVal = CurGrd.ElevationAt(ChkPnt)

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Sets the Z of every point in PntLst from the named surface. An empty name leaves the list
    ''' unchanged.
    ''' </summary>
    Public Sub ElevatePoints(ByRef PntLst As List(Of Point3d), _
                                  Optional ByVal SurNam As String = "")

        If SupExtStrings.IsValid(SurNam) Then

            Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

            ' The cache is reloaded only when the name differs from CurNam. The type test below
            ' still uses the dictionary, so an unknown name throws KeyNotFoundException there.
            If SurNam.Equals(CurNam) = False Then

                If SurDic.ContainsKey(SurNam) Then

                    Dim StrKey As String = Surfaces.KeyName(SurNam)

                    If SurDic(SurNam) = "GRID" Then
                        CurTin = New TinSurface
                        CurGrd.LoadGrid(StrKey)
                    ElseIf SurDic(SurNam) = "TIN" Then
                        CurGrd = New GridSurface
                        CurTin.LoadTin(StrKey, False)
                    End If

                    CurNam = SurNam

                End If

            End If

            Dim PntElv As Double = 0

            If SurDic(SurNam) = "GRID" Then

                ' Grid points are elevated one at a time by sampling the grid at each point's
                ' location.
                For PntInd As Integer = 0 To PntLst.Count - 1
                    PntElv = CurGrd.ElevationAt(PntLst(PntInd))
                    SupExtPoint3d.SetElevAbsolute(PntLst(PntInd), PntElv)
                Next

            ElseIf SurDic(SurNam) = "TIN" Then

                ' The TIN path passes the full triangle list and the whole point list to
                ' TriangleList.ElevatePoints in one call, instead of sampling point by point.
                Dim TriLst As List(Of Triangle) = CurTin.GetTrianglesBasic
                TriangleList.ElevatePoints(TriLst, PntLst, True)

            End If

        End If

    End Sub

    Public Function Export(ByVal SurNam As String, _
                           ByVal FilNam As String, _
                           ByVal OutOpt As Integer) As Boolean

        Dim RetVal As Boolean = False

        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict
        Dim StrKey As String

        If SurDic.ContainsKey(SurNam) Then

            StrKey = Surfaces.KeyName(SurNam)

            ' The surface's own type picks the writer (the export formats .csv and .dxf are no
            ' import extension); the output format follows the extension of FilNam. An unknown
            ' surface name or a failed write returns False.
            If SurDic(SurNam) = "GRID" Then

                ' A new GridSurface is loaded just for the export, so the caches and CurNam stay
                ' as they were.
                Dim SavGrd As New GridSurface
                SavGrd.LoadGrid(StrKey)
                ' OutOpt is passed straight to SaveFile. What its values select is decided there.
                RetVal = SavGrd.SaveFile(FilNam, OutOpt)
                SavGrd = Nothing

            ElseIf SurDic(SurNam) = "TIN" Then

                Dim SavTin As New TinSurface
                SavTin.LoadTin(StrKey, False)
                RetVal = SavTin.SaveFile(FilNam, OutOpt)
                SavTin = Nothing

            End If

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the bounding box of the named surface after making it current.
    ''' </summary>
    Public Function Extents(ByVal SurNam As String) As Extents3d

        Dim SurExt As New Extents3d

        ' An unknown name makes the indexer throw. Any type other than "GRID" takes the TIN
        ' extents.
        CheckSetCurrent(SurNam) : SurExt = If(Surfaces.GetNameDict()(SurNam) = "GRID", CurGrd.Extents, CurTin.Extents)

        Return SurExt

    End Function

    ''' <summary>
    ''' Maps a file name to "GRID", "TIN" or "" by its extension alone. The file is not opened.
    ''' </summary>
    Public Function FileType(ByVal FilNam As String) As String
        Dim RetVal As String = ""

        Dim FilExt, grdFil, tinFil As String
        ' The extension keeps its dot and is upper-cased, so "x.abc" gives ".ABC".
        FilExt = IO.Path.GetExtension(FilNam).ToUpper

        ' GRID SURFACES.

        grdFil = SupExtStrings.ExtString(GridSupport.GrdImportFilters()).ToUpper

        ' TIN SURFACES.

        tinFil = SupExtStrings.ExtString(TorneTix.TinSupport.TinImportFilters()).ToUpper

        ' EXTENSION CHECKING.

        If SupExtStrings.ExtContains(GridSupport.GrdImportFilters(), FilExt) = True Then
            ' Grid filters are checked first, so an extension listed for both types maps to GRID.
            ' The whole extension is matched, so a file with no extension maps to neither.
            RetVal = "GRID"
        ElseIf SupExtStrings.ExtContains(TorneTix.TinSupport.TinImportFilters(), FilExt) = True Then
            ' An extension found in neither filter leaves RetVal as "".
            RetVal = "TIN"
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the ObjectId of the dictionary entry whose bracketed name equals SurNam. It returns
    ''' ObjectId.Null when there is no match.
    ''' </summary>
    Public Function GetObjectId(ByVal SurNam As String) As ObjectId

        Dim RetVal As ObjectId = ObjectId.Null

        Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

        If NamDic.Contains("MapWorks") Then

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            Dim SurDic As DBDictionary = SurPtr.GetObject(OpenMode.ForRead)

            For Each DicEnt As DictionaryEntry In SurDic

                Dim KeyNam As String = DicEnt.Key.ToString
                If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                    Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")

                    ' Equals is case-sensitive here, whereas KeyName and Remove compare
                    ' upper-cased names. "site" therefore finds nothing when the stored name is
                    ' "Site".
                    If StrNam.Equals(SurNam) Then

                        ' The first matching entry wins.
                        RetVal = DicEnt.Value
                        Exit For

                    End If

                End If

            Next

        End If

        Return RetVal

    End Function 'GET SELECTED SURFACE OBJECT ID.

    ''' <summary>
    ''' Builds the name-to-type map used by most methods: "GRID" for keys starting "GRD[" and "TIN"
    ''' for "TIN[". Along the way it renames duplicate names inside the drawing.
    ''' </summary>
    Public Function GetNameDict() As Dictionary(Of String, String)

        Dim RetVal As Dictionary(Of String, String)

        ' The ordinal, case-insensitive comparer makes "Site" and "SITE" count as duplicates, and
        ' keeps the collected names sorted.
        Dim SurDic As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim DupNam As Boolean = False

        Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

        If NamDic.Contains("MapWorks") Then

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            ' The dictionary is opened ForWrite because duplicate entries are given a new name
            ' after it is scanned.
            Dim SurDic2 As DBDictionary = SurPtr.GetObject(OpenMode.ForWrite)
            ' Renames are collected here and applied only after the scan, so the dictionary being
            ' enumerated is not changed mid-loop.
            Dim RenLst As New List(Of KeyValuePair(Of String, String))

            For Each NamEnt As DictionaryEntry In SurDic2

                Dim KeyNam As String = NamEnt.Key.ToString

                If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                    Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")
                    Dim ChkNam As String = ""

                    '--------------------------------------------
                    ' CHECKS FOR DUPLICATE NAMES MAY OCCUR IF
                    ' THERE IS ANY DATA CORRUPTION WITHIN
                    ' A DRAWING.  IF TWO OR MORE OBJECTS WITH
                    ' THE SAME NAME EXIST WITHIN A DRAWING;
                    ' THE FIRST OBJECT FOUND WILL BE USED.

                    If SurDic.ContainsKey(StrNam) Then
                        ' The duplicate gets a new name from DateTimeKey, while the entry found
                        ' first keeps the original name.
                        ChkNam = SupExtDateTime.DateTimeKey(Nothing)
                        ' The new key is the text up to and including "[", then the new name, then
                        ' everything after the old name. "TIN[Site]" with new name N becomes
                        ' "TIN[" & N & "]", keeping the bracket and any suffix.
                        KeyNam = KeyNam.Substring(0, KeyNam.IndexOf("[") + 1) & ChkNam & KeyNam.Substring(KeyNam.IndexOf("[") + 1 + StrNam.Length)
                        RenLst.Add(New KeyValuePair(Of String, String)(NamEnt.Key.ToString, KeyNam))
                        ' The renamed entry is added to the map under its new name, so it still
                        ' appears in the result.
                        StrNam = ChkNam
                        DupNam = True
                    End If

                    ' Bracketed keys with any other prefix are left out of the map.
                    If KeyNam.StartsWith("GRD[") Then

                        SurDic.Add(StrNam, "GRID")

                    ElseIf KeyNam.StartsWith("TIN[") Then

                        SurDic.Add(StrNam, "TIN")

                    End If

                End If

            Next

            For Each RenEnt As KeyValuePair(Of String, String) In RenLst
                SurDic2.SetName(RenEnt.Key, RenEnt.Value)
            Next

        End If

        ' One message covers all renames made in this call.
        If DupNam = True Then

            Dim ActEdt As Editor = SupExtEditor.ActEdt
            SupExtEditor.EchoString(ActEdt, "DS> " & _
                                    "One or more surface names " & _
                                    "were duplicates and were " & _
                                    "renamed !!!", True)

        End If

        ' NEED TO MAKE A COPY AS "CurrentCultureIgnoreCase" REFLECTS
        ' THAT USERS WILL USE A DICTIONARY'S IDENTIFIER (KEY) WHICH
        ' SINCE SHIPPING WITH ONLY ENGLISH USERS HAVE NO NEED FOR ANY
        ' OTHER DECLINATION.

        RetVal = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        ' The sorted map is copied into a Dictionary with a culture-aware, case-insensitive
        ' comparer, so lookups by callers also ignore case.
        For Each KvpEnt As KeyValuePair(Of String, String) In SurDic
            RetVal.Add(KvpEnt.Key, KvpEnt.Value)
        Next

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns every point of the named surface after making it current. An unknown name throws at
    ''' the indexer below.
    ''' </summary>
    Public Function GetPoints(ByVal SurNam As String) As List(Of Point3d)

        Dim RetVal As New List(Of Point3d)

        ' CHECKING IF SURACE IS CURRENT.

        CheckSetCurrent(SurNam)

        ' GET ALL THE POINTS FOR A SURFACE.

        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

        If SurDic(SurNam) = "GRID" Then

            ' Grids build their point list with GetPoints, while TINs expose their stored Points
            ' list.
            RetVal = CurGrd.GetPoints

        ElseIf SurDic(SurNam) = "TIN" Then

            RetVal = CurTin.Points

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Same as the overload above, but limited to points that the surface's GetPoints selects for
    ''' BoxExt.
    ''' </summary>
    Public Function GetPoints(ByVal SurNam As String, _
                              ByVal BoxExt As Extents3d) As List(Of Point3d)

        Dim RetVal As New List(Of Point3d)

        ' CHECKING IF SURACE IS CURRENT.

        CheckSetCurrent(SurNam)

        ' GET ALL THE POINTS FOR A SURFACE.

        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

        If SurDic(SurNam) = "GRID" Then

            RetVal = CurGrd.GetPoints(BoxExt)

        ElseIf SurDic(SurNam) = "TIN" Then

            RetVal = CurTin.GetPoints(BoxExt)

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Loads a separate copy of the surface to read its statistics. The locals CurGrd and CurTin
    ''' shadow the module caches, which stay untouched.
    ''' </summary>
    Public Function GetStatDict(ByVal SurNam As String, _
                                Optional ByVal ExtSta As Boolean = False) As Dictionary(Of String, String)

        Dim RetVal As New Dictionary(Of String, String)

        Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

        If NamDic.Contains("MapWorks") Then

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            Dim SurDic As DBDictionary = SurPtr.GetObject(OpenMode.ForRead)

            For Each NamEnt As DictionaryEntry In SurDic

                Dim KeyNam As String = NamEnt.Key.ToString
                If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                    Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")

                    ' The names are compared upper-cased. The loop has no Exit For, so if several
                    ' entries match, the last one's statistics are returned.
                    If StrNam.ToUpper = SurNam.ToUpper Then

                        If KeyNam.StartsWith("GRD[") Then

                            Dim CurGrd As New GridSurface
                            CurGrd.LoadGrid(KeyNam)
                            RetVal = CurGrd.StatDict(ExtSta)
                            CurGrd = Nothing

                        ElseIf KeyNam.StartsWith("TIN[") Then

                            Dim CurTin As New TinSurface
                            ' The second LoadTin argument is the negation of ExtSta. Extended
                            ' statistics therefore load with False, the same value the other
                            ' callers pass.
                            CurTin.LoadTin(KeyNam, Not ExtSta)
                            RetVal = CurTin.StatDict(ExtSta)
                            CurTin = Nothing

                        End If

                    End If

                End If

            Next

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Fills five ByRef outputs with raw TIN data for the named surface. A grid is converted to a
    ''' TIN first.
    ''' </summary>
    Public Sub GetTinData(ByVal SurNam As String, _
                          ByRef TinHed As TinSupport.OldHeader, _
                          ByRef TinPts() As Point3d, _
                          ByRef TinTri() As TinSupport.TinTriangle, _
                          ByRef TinEdg() As TinSupport.TinEdge, _
                          ByRef BdrPts() As Point3d)

        ' KeyName returns "" for an unknown name. Neither branch then runs, and the outputs come
        ' from the empty TinSurface created below.
        Dim StrKey As String = KeyName(SurNam)
        Dim CurTin As New TinSurface

        If StrKey.StartsWith("TIN[") Then

            ' *****************************
            ' *                           *
            ' *   TIN TO TIN CONVERSION   *
            ' *                           *
            ' *****************************

            CurTin.LoadTin(StrKey, False)

        ElseIf StrKey.StartsWith("GRD[") Then

            ' *****************************
            ' *                           *
            ' *   GRID TO TIN CONVERSION  *
            ' *                           *
            ' *****************************

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & _
                                    "Converting Grid to Tin ... ", False)

            Dim SrcGrd As New GridSurface
            SrcGrd.LoadGrid(StrKey)
            ' ConvertGrid fills CurTin from the loaded grid, so the reads below work the same way
            ' for both source types.
            CurTin.ConvertGrid(SrcGrd)

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & _
                                    "Converting Grid to Tin ... Done.", True)

        End If

        ' All five outputs are read from CurTin, whichever branch ran.
        TinPts = CurTin.Points.ToArray
        TinTri = CurTin.GetTriangleIds.ToArray
        TinEdg = CurTin.GetEdges.ToArray
        BdrPts = CurTin.GetBorder.ToArray
        TinHed = CurTin.GetHeader
        CurTin = Nothing

    End Sub

    Public Function GetTriangleAt(ByVal ChkPnt As Point3d, _
                                  ByVal SurNam As String) As Triangle

        Dim RetVal As Triangle = Nothing

        ' SurNam is made current first. The answer comes only from the cached TIN, and it is
        ' Nothing when that TIN is not valid.
        CheckSetCurrent(SurNam)
        If CurTin.IsValid Then

            ' Only X and Y are used to locate the triangle; the Z of ChkPnt is ignored.
            RetVal = CurTin.FindTriangleAtXY(ChkPnt.X, ChkPnt.Y)

        ElseIf CurGrd.IsValid Then
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Imports a grid or TIN file as a new stored surface. It returns False for an existing name or
    ''' an unrecognised extension.
    ''' </summary>
    Public Function Import(ByVal FilNam As String, _
                           Optional ByVal SurNam As String = "") As Boolean

        Dim RetVal As Boolean = False

        ' With no name given, the upper-cased file name is used, so "site.xyz" becomes "SITE".
        If SurNam = "" Then
            SurNam = IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper
        End If

        ' The existence test ignores case, so "Site" blocks importing "SITE". That case is
        ' reported on the command line.
        If Surfaces.GetNameDict.ContainsKey(SurNam) = False Then

            ' An extension matching neither filter falls through both branches and returns False
            ' without a message.
            If FileType(FilNam) = "GRID" Then

                RetVal = ImportGrid(FilNam, SurNam)

            ElseIf FileType(FilNam) = "TIN" Then

                RetVal = ImportTin(FilNam, SurNam)

            End If

        Else

            Dim ActEdt As Editor = SupExtEditor.ActEdt
            SupExtEditor.EchoString(ActEdt, "DS> Surface Import Error, [" & SurNam & "] Already Exists !!!", True)

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Loads the file into a new grid and stores it under SurNam. It returns True whenever LoadFile
    ''' and SaveGrid complete without throwing.
    ''' </summary>
    Public Function ImportGrid(ByVal FilNam As String, _
                               ByVal SurNam As String) As Boolean

        Dim RetVal As Boolean = False

        Dim ImpGrd As New GridSurface

        ImpGrd.LoadFile(FilNam)

        ImpGrd.SaveGrid(SurNam)
        ImpGrd = Nothing

        RetVal = True

        Return RetVal

    End Function

    Public Function ImportTin(ByVal FilNam As String, _
                              ByVal SurNam As String) As Boolean

        Dim RetVal As Boolean = False

        ' Applies the same default name as Import, so a direct call with "" still gets a name.
        If SurNam = "" Then
            SurNam = IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper
        End If

        Dim ImpTin As New TinSurface

        ImpTin.LoadFile(FilNam)

        ' SAVE DATA TO THE SURFACE DICTIONARY.

        ImpTin.SaveTin(SurNam)
        ImpTin = Nothing

        RetVal = True

        Return RetVal

    End Function

    ''' <summary>
    ''' Finds where the line from PriPnt to SecPnt meets the named surface, loading it into the
    ''' cache first if needed.
    ''' </summary>
    Public Function Intersection(ByVal SurNam As String, _
                                 ByVal PriPnt As Point3d, _
                                 ByVal SecPnt As Point3d) As Point3d

        ' A default Point3d, the origin, is returned when neither cache is valid.
        Dim RetPnt As New Point3d

        If SurNam.Equals(CurNam) = False Then

            Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict

            If SurDic.ContainsKey(SurNam) Then

                Dim StrKey As String = Surfaces.KeyName(SurNam)

                If SurDic(SurNam) = "GRID" Then
                    CurTin = New TinSurface
                    CurGrd.LoadGrid(StrKey)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurGrd = New GridSurface
                    CurTin.LoadTin(StrKey, False)
                End If

                CurNam = SurNam

            End If

        End If

        ' The TIN is tested first, as in ElevAtPoint. An unknown name answers from whatever
        ' surface is already cached.
        If CurTin.IsValid Then
            RetPnt = CurTin.Intersection(PriPnt, SecPnt)

        ElseIf CurGrd.IsValid Then
            RetPnt = CurGrd.Intersection(PriPnt, SecPnt)
        End If

        Return RetPnt

    End Function

    ''' <summary>
    ''' Returns the full dictionary key for a user name, compared without case, or "" when there is
    ''' none. The first match wins.
    ''' </summary>
    Public Function KeyName(ByVal SurNam As String) As String

        Dim RetVal As String = ""

        Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
        Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

        If NamDic.Contains("MapWorks") Then

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            Dim SurDic As DBDictionary = SurPtr.GetObject(OpenMode.ForRead)

            For Each NamEnt As DictionaryEntry In SurDic

                Dim KeyNam As String = NamEnt.Key.ToString
                If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                    Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")

                    If SurNam.ToUpper = StrNam.ToUpper Then

                        RetVal = KeyNam
                        Exit For

                    End If

                End If

            Next

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Collects raw points from a mix of files, chosen by extension. Cloud filters are tested
    ''' first, then grid, then TIN; other files are skipped.
    ''' </summary>
    Public Function QuickCollect(ByVal FilLst As List(Of String)) As List(Of Point3d)

        Dim RetVal As New List(Of Point3d)

        If FilLst.Count > 0 Then

            For Each FilPth As String In FilLst

                If SupExtStrings.ExtContains(CloudSupport.CldImportFilters, IO.Path.GetExtension(FilPth)) Then

                    ' The cloud reader is disposed by Using, while the grid and TIN readers below
                    ' are only released by setting them to Nothing.
                    Using NewCld As New CloudFile()

                        NewCld.Import(FilPth)
                        RetVal.AddRange(NewCld.Points(1))

                    End Using

                ElseIf SupExtStrings.ExtContains(GridSupport.GrdImportFilters, IO.Path.GetExtension(FilPth)) Then

                    Dim NewGrd As New GridFile

                    NewGrd.Import(FilPth)
                    ' The grid's point collection at index 1 is copied in with AddRange, so RetVal
                    ' does not share it.
                    RetVal.AddRange(NewGrd.Item(1).ToArray)

                    NewGrd = Nothing

                ElseIf SupExtStrings.ExtContains(TinSupport.TinImportFilters, IO.Path.GetExtension(FilPth)) Then

                    Dim NewTin As New TinFile

                    NewTin.Import(FilPth)
                    RetVal.AddRange(NewTin.Points.ToArray)

                    NewTin = Nothing

                End If

            Next

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Triangulates a point list into a new stored TIN named SurNam. It returns True once every
    ''' step completes without throwing.
    ''' </summary>
    Public Function QuickMakeTin(ByVal PntLst As List(Of Point3d), _
                                 ByVal SurNam As String) As Boolean

        Dim RetVal As Boolean = False

        ' Duplicate points are purged before triangulation, working on the caller's list object.
        SupExtPoint3d.PurgeDups(PntLst, False)

        ' The build, save and drawable creation all run inside one transaction, which is committed
        ' at the end.
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Dim NewTin As New TinSurface
            NewTin.Name = SurNam
            NewTin.SetPoints(PntLst)

            NewTin.Build(True)
            NewTin.SaveTin(SurNam)
            NewTin.DoDrawables()
            NewTin = Nothing

            ActTrn.Commit()

        End Using

        ' USERS4 is set to "Surfaces" only after the commit succeeds.
        Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")
        RetVal = True

        Return RetVal

    End Function

    ''' <summary>
    ''' Renames a stored surface by rewriting its dictionary key. It returns False if NewNam is
    ''' already used or OldNam is not found.
    ''' </summary>
    Public Function Rename(ByVal OldNam As String, ByVal NewNam As String) As Boolean

        Dim RetVal As Boolean = False

        If GetNameDict.ContainsKey(NewNam) = False Then

            ' KeyName gives "" for an unknown OldNam. Since no key is empty, the loop below then
            ' finds nothing and the result stays False.
            Dim KeyNam As String = KeyName(OldNam)

            Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
            Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

            Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
            Dim SurDic As DBDictionary = SurPtr.GetObject(OpenMode.ForWrite)

            For Each DicEnt As DictionaryEntry In SurDic

                If DicEnt.Key.ToString.Equals(KeyNam) Then

                    Dim OldStr As String = DicEnt.Key.ToString
                    Dim CurPtr As ObjectId = DicEnt.Value
                    Dim BrkPos As Integer = OldStr.IndexOf("[")
                    ' Only the bracketed name is replaced. "TIN[Old]" renamed to "New" becomes
                    ' "TIN[New]", and any text after "]" is kept.
                    Dim NewStr As String = OldStr.Substring(0, BrkPos + 1) & NewNam & _
                                           OldStr.Substring(BrkPos + 1 + SupExtStrings.Extract(OldStr, "[", "]").Length)

                    ' CurNam is not changed here, so a later call with the new name reloads the
                    ' surface.
                    SurDic.SetName(OldStr, NewStr)

                    RetVal = True

                    Exit For

                End If

            Next

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Deletes the dictionary entry whose bracketed name matches SurNam, ignoring case. The module
    ''' caches are left as they are.
    ''' </summary>
    Public Function Remove(ByVal SurNam As String) As Boolean

        Dim RetVal As Boolean = False

        If GetNameDict.ContainsKey(SurNam) = True Then

            Dim ObjDst As ObjectId = SupExtDatabase.ActDbs.NamedObjectsDictionaryId
            Dim NamDic As DBDictionary = ObjDst.GetObject(OpenMode.ForRead)

            If NamDic.Contains("MapWorks") Then

                Dim SurPtr As ObjectId = NamDic.GetAt("MapWorks")
                Dim SurDic As DBDictionary = SurPtr.GetObject(OpenMode.ForRead)

                For Each NamEnt As DictionaryEntry In SurDic

                    Dim KeyNam As String = NamEnt.Key.ToString
                    If KeyNam.Contains("[") AndAlso KeyNam.Contains("]") Then

                        Dim StrNam As String = SupExtStrings.Extract(KeyNam, "[", "]")

                        If StrNam.ToUpper = SurNam.ToUpper Then

                            ' The dictionary is opened ForRead for the scan and upgraded to write
                            ' only once a match is found.
                            SurDic.UpgradeOpen()
                            SurDic.Remove(KeyNam)

                            RetVal = True

                            ' Leaving the loop at once means no further enumeration happens after
                            ' the entry is removed.
                            Exit For

                        End If

                    End If

                Next

            End If

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Builds a ground profile along the polyline PntLst: each input point at surface elevation,
    ''' with every crossing of a face side inserted between consecutive points.
    ''' </summary>
    Public Function Samples(ByVal SurNam As String, _
                            ByVal PntLst As List(Of Point3d)) As List(Of Point3d)

        Dim RetLst As New List(Of Point3d)
        Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict
        Dim IntPnt As New Point3d

        If SurDic.ContainsKey(SurNam) Then

            ' The input points get their surface elevations here, and the named surface is loaded
            ' into the cache that the face loops below read.
            ElevatePoints(PntLst, SurNam)

            Dim PatLst As New List(Of List(Of Point3d))

            If SurDic(SurNam) = "GRID" Then

                ' PRIME POLYLINES WITH GRID FACES.

                For Each GrdQdr As Quadrangle In CurGrd.Quadrangles
                    ' Each face is closed by repeating its first vertex. A triangle's 3 points
                    ' become 4, so the side loop below visits sides 0-1, 1-2 and 2-0.
                    Dim PntAry As List(Of Point3d) = GrdQdr.Points
                    PntAry.Add(PntAry(0))
                    PatLst.Add(PntAry)
                Next

            ElseIf SurDic(SurNam) = "TIN" Then

                ' PRIME POLYLINES WITH TIN TRIANGLES.

                For Each TinTri As Triangle In CurTin.Triangles(0)
                    Dim PntAry As List(Of Point3d) = TinTri.Points
                    PntAry.Add(PntAry(0))
                    PatLst.Add(PntAry)
                Next

            End If

            '-------------------------------------------------------------------------------
            ' USE THE POINTS INPUT AS THE SAMPLES, BUT FIRST SET THEIR ELEVATION BASED ON
            ' THE SURFACE.  THEN INTERPOLATE WITH EACH OF THE GRID QUADRANGLE SIDES (EDGES)
            ' OR TRIANGLE SIDES (EDGES) TO GENERATE THE OVERALL POLYLINE VERTICES FOR EACH
            ' GRID/TIN FACE.  THE COMBINED PLANAR INTERSECTION(S) WITHIN EACH GRID/TIN FACE
            ' WITH A PROVIDED PLANAR POINT WILL GENERATE A POLYLINE ON THE ACTUAL GROUND.

            For PntInd As Integer = 0 To PntLst.Count - 1

                ' The first point has no preceding segment and is only added below. Every later
                ' point first adds the crossings of the segment that ends at it.
                If PntInd > 0 AndAlso PntInd < PntLst.Count Then

                    ' RETRIEVE ALL INTERSECTIONS WITH THE POLYLINE(S) AND 
                    ' SAVE THE HIGHEST POINT FROM THE REFERENCE POINT AS
                    ' THE LOWEST ELEVATION PROJECTION.

                    Dim PntSel As New List(Of Point3d)

                    For Each PatAry As List(Of Point3d) In PatLst              ' EACH SURFACE TRIANGLE OR GRID QUND.

                        For VerInd As Integer = 0 To PatAry.Count - 2                 ' EACH TRIANGLE SIDE OR GRID SIDE.

                            ' Only a result of 1 from PntIntDirDir counts as a crossing between
                            ' the sample segment and the face side.
                            If SupGenMath.PntIntDirDir(PntLst(PntInd - 1), PntLst(PntInd + 0), PatAry(VerInd + 0), PatAry(VerInd + 1), IntPnt) = 1 Then
                                ' The crossing takes its Z by interpolating along the face side it
                                ' lies on.
                                SupExtPoint3d.SetElevOnGrade(IntPnt, PatAry(VerInd + 0), PatAry(VerInd + 1))
                                ' Neighbouring faces share sides, so the same crossing can be
                                ' found more than once. It goes through CheckAdd rather than a
                                ' plain Add.
                                SupExtPoint3d.CheckAdd(PntSel, IntPnt)
                            End If

                        Next

                    Next

                    ' PUT THE INTERSECTION LIST IN PROPER DISTANCE ORDER.

                    SupExtPoint3d.SortByDist(PntSel, RetLst.Item(RetLst.Count - 1))

                    ' PntSel was sorted by distance from the previous sample, so ground vertices
                    ' are appended in order along the segment. A crossing on either end of the
                    ' segment is that sample point, which is added once on its own.
                    For Each InsPnt As Point3d In PntSel
                        If InsPnt.IsEqualTo(PntLst(PntInd - 1)) OrElse InsPnt.IsEqualTo(PntLst(PntInd)) Then Continue For
                        RetLst.Add(InsPnt)
                    Next

                End If

                ' PROCESS THE CURRENT SAMPLE POINT.

                RetLst.Add(PntLst(PntInd))

            Next

        End If

        Return RetLst

    End Function

    ''' <summary>
    ''' Loads SurNam into the caches only when it differs from CurNam, compared case-sensitively. An
    ''' unknown name leaves both caches and CurNam unchanged.
    ''' </summary>
    Private Sub CheckSetCurrent(ByVal SurNam As String)

        If SurNam.Equals(CurNam) = False Then

            Dim SurDic As Dictionary(Of String, String) = Surfaces.GetNameDict
            If SurDic.ContainsKey(SurNam) Then

                Dim StrKey As String = Surfaces.KeyName(SurNam)

                If SurDic(SurNam) = "GRID" Then
                    CurTin = New TinSurface
                    CurGrd.LoadGrid(StrKey)
                ElseIf SurDic(SurNam) = "TIN" Then
                    CurGrd = New GridSurface
                    CurTin.LoadTin(StrKey, False)
                End If

                CurNam = SurNam

            End If

        End If

    End Sub

    ''' <summary>
    ''' Creates a contour label at ConPnt whose text is a field showing the label's own elevation.
    ''' It returns the new MText's ObjectId.
    ''' </summary>
    Public Function ConLabGenerate(ByVal ConPnt As Point3d, _
                                   ByVal RotAng As Double, _
                                   Optional ByVal MtxAtt As Integer = 5) As ObjectId

        Dim RetVal As ObjectId = ObjectId.Null

        Dim DecCnt As Integer = 0

        ' The decimal count follows the rounded Z. 12.34567 rounds to 12.346, which gives 3; 100.5
        ' gives 1; 100 gives "100" and 0. In cultures that use a comma as the decimal separator,
        ' no "." is found and the count is 0.
        Dim TxtNum As Double = Math.Round(ConPnt.Z, 3)
        Dim ValStr As String = TxtNum.ToString
        If ValStr.Contains(".") Then DecCnt = ValStr.Length - ValStr.IndexOf(".") - 1

        ' CHECK TEXT ROTATION FOR "UPSIDE-DOWN" READABILITY.

        If SupGenMath.Math2Azimuth(RotAng) > 180 Then
            RotAng = RotAng + Math.PI

            ' SWITCH FLOWING TEXT ALIGNMENT TO REFLECT NEW ROTATION.

            If MtxAtt = 6 Then
                MtxAtt = 4
            ElseIf MtxAtt = 4 Then
                MtxAtt = 6
            End If

        End If

        Dim ConTxt As New MText
        ConTxt.SetDatabaseDefaults()
        ConTxt.TextHeight = SupExtEditor.TextSize(SupExtEditor.ActEdt)
        ConTxt.Location = ConPnt
        ConTxt.Rotation = RotAng
        ConTxt.Attachment = MtxAtt
        ' A placeholder that the field below replaces.
        ConTxt.Contents = "???"
        ConTxt.BackgroundFill = True
        ConTxt.BackgroundScaleFactor = 1.4
        ConTxt.UseBackgroundColor = True

        ' ADD CONTOUR TEXT TO DRAWING.

        SupExtEditor.ActMod.AppendEntity(ConTxt)
        SupExtEditor.ActTrn.AddNewlyCreatedDBObject(ConTxt, True)

        ' ObjectId.ToString wraps the id in parentheses. They are stripped so the bare number can
        ' go after _ObjId.
        Dim ObjStr As String = ConTxt.ObjectId.ToString.Replace("(", "").Replace(")", "")

        ' The field reads the label's own InsertionPoint, so moving the label updates the shown
        ' value. The format's precision is set from DecCnt.
        Dim FldLed As String = "\AcObjProp Object(%<\_ObjId "
        Dim FldTrl As String = ">%).InsertionPoint  " & _
                               "\f " & SupExtStrings.InQuotes("%lu2" & _
                                                              "%pt4" & _
                                                              "%pr" & DecCnt.ToString, _
                                                              Chr(34))

        SupExtText.SetTextAsField(ConTxt, FldLed & ObjStr & FldTrl)

        RetVal = ConTxt.ObjectId

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns one pair per matching entity: an integer read from its xdata under AppNam, and the
    ''' entity's points. A drawing without that registered application gives an empty list.
    ''' </summary>
    Public Function GetTaggedData(ByVal ObjLst As List(Of ObjectId), _
                                  ByVal AppNam As String, _
                                  Optional ByVal LayNam As String = "") As List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        Dim RetVal As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        Dim LayLst As New List(Of String)

        If SupExtStrings.IsValid(LayNam) Then
            ' LayNam is a comma-separated list, compared upper-cased. Spaces are not trimmed, so
            ' "A, B" yields " B".
            LayLst.AddRange(LayNam.ToUpper.Split(","c))
        End If

        Dim ActDbs As Database = SupExtDatabase.ActDbs

        If SupExtDatabase.HasAppId(ActDbs, AppNam) Then

            Dim SelLst As New List(Of ObjectId)

            ' Nothing means all entities carrying xdata for AppNam, selected with a 1001 filter.
            ' An empty, non-null list selects nothing.
            If ObjLst IsNot Nothing Then ' CHECK FOR PROVIDED OBJECTS.

                If ObjLst.Count > 0 Then SelLst.AddRange(ObjLst.ToArray)

            Else

                Dim SfLst As New List(Of TypedValue)
                SfLst.Add(New TypedValue(1001, AppNam))

                Dim SfBlk As New SelectionFilter(SfLst.ToArray)
                Dim SetRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SfLst.ToArray))

                ' SetRes.Value is Nothing when the selection finds no entities, so that case is
                ' skipped.
                If SetRes.Value IsNot Nothing Then SelLst.AddRange(SetRes.Value.GetObjectIds)

            End If

            Dim MarFlg As Boolean
            Dim PatLst As List(Of Point3d)

            For Each ObjId As ObjectId In SelLst

                Dim DatTyp() As Short = Nothing
                Dim DatVal() As Object = Nothing
                Dim CurEnt As Entity = ObjId.GetObject(OpenMode.ForRead)

                MarFlg = True
                If SupExtStrings.IsValid(LayNam) Then
                    ' An entity whose layer is not in the list is skipped only when a layer list
                    ' was given.
                    MarFlg = LayLst.Contains(CurEnt.Layer.ToUpper)
                End If

                If MarFlg = True Then
                    If SupExtEntity.XdataGet(CurEnt, AppNam, DatTyp, DatVal) Then
                        ' The xdata value at index 1, after the first value, is converted to the
                        ' integer key of the pair. A value that cannot convert makes CInt throw.
                        Dim MarFac As Integer = CInt(DatVal(1))
                        PatLst = SupExtEntity.Points(CurEnt, 0)
                        RetVal.Add(New KeyValuePair(Of Integer, List(Of Point3d))(MarFac, PatLst))
                    End If
                End If

            Next

        End If

        Return RetVal

    End Function

End Module
