' Looks up, identifies and converts coordinate systems for the active drawing from a projection
' table loaded once from the Projections.xsd and Projections.xml files beside the application.
' Initialize fills SysTbl and the derived name, code and category lookups, and most public members
' call it before reading them. The drawing's system code comes from the CGEOCS system variable or
' a "ProjCode" Xrecord (DwgCodeGet, DwgCodeSet). Proj4 definition strings from the PrjStr column
' drive every transform between that code and GeoSys or any other pair. FindProjection detects a
' system from data files and their companion definition files, and the Tile functions map lon/lat
' to map tile numbers.
Imports TorneTix.SupExtDatabase
Imports TorneTix.SupExtDictionary
Imports TorneTix.SupExtDocument
Imports TorneTix.SupExtEditor
Imports TorneTix.SupExtImage
Imports TorneTix.SupExtStrings
Imports TorneTix.SupGenConvert
Imports TorneTix.SupGenDouble
Imports TorneTix.SupGenFormat
Imports TorneTix.SupGenUnits
Imports TorneTix.SupExtExtents3d
Imports TorneTix.SupExtInteger
Imports TorneTix.SupExtPoint3d

Imports BApp = Bricscad.ApplicationServices.Application

Imports TDB = Teigha.DatabaseServices
Imports TGE = Teigha.Geometry

Public Module Project
    ''' <summary>
    ''' Maps system codes to the names used in projection definition strings. EvaluatePrjString
    ''' fills it from Projections.dat on first use, not Initialize.
    ''' </summary>
    Private KeyDic As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set only after Initialize has loaded every table, so later calls to Initialize skip the
    ''' load.
    ''' </summary>
    Private RefIni As Boolean = False
    ''' <summary>
    ''' Lookup from AutCod to EpsCod. It holds only rows with a valid name and a positive code, so
    ''' it can be smaller than SysTbl.
    ''' </summary>
    Private NamTbl As New DataTable
    ''' <summary>
    ''' Column indexes into SysTbl for AutCod, EpsCod and PrjStr, set once by Initialize.
    ''' </summary>
    Private NamCol As Integer
    ''' <summary>
    ''' The same pairs as NamTbl with the columns reversed, used to find a code from an EPSG number.
    ''' </summary>
    Private NumTbl As New DataTable
    Private NumCol As Integer
    Private PrjCol As Integer
    ''' <summary>
    ''' Category per AutCod, either "Primary, Secondary", the primary group alone, or empty. The
    ''' first row seen for a name wins.
    ''' </summary>
    Private CatDic As New SortedDictionary(Of String, String)
    ''' <summary>
    ''' Category names shown by Categories. The same list instance is sorted and returned to
    ''' callers.
    ''' </summary>
    Private CatLst As New List(Of String)
    ''' <summary>
    ''' The SysRec table read from Projections.xml. Until Initialize runs it is an empty table with
    ''' no columns.
    ''' </summary>
    Private SysTbl As New DataTable

    ''' <summary>
    ''' Row and column numbers of one map tile at a zoom level, as computed by TileNumbers.
    ''' </summary>
    Public Structure RowColItem
        Dim RowVal As Integer
        Dim ColVal As Integer
    End Structure

    ''' <summary>
    ''' Inclusive tile bounds from TileWindow, plus the row, column and total tile counts they span.
    ''' </summary>
    Public Structure RowColWind
        Dim RowMin As Integer
        Dim ColMin As Integer
        Dim RowMax As Integer
        Dim ColMax As Integer
        Dim RowCnt As Integer
        Dim ColCnt As Integer
        Dim TotCnt As Integer
    End Structure

    ''' <summary>
    ''' One system's details as filled by SystemDetails. GeoMin and GeoMax hold lon/lat bounds,
    ''' CrdMin and CrdMax hold easting/northing bounds, and ValRes is True only when the name
    ''' matched exactly one row.
    ''' </summary>
    Public Structure PrjDatRec
        Dim PriGrp As String
        Dim SecGrp As String
        Dim EpsCod As Integer
        Dim AutCod As String
        Dim DesStr As String
        Dim GeoMin As TGE.Point3d
        Dim GeoMax As TGE.Point3d
        Dim CrdMin As TGE.Point3d
        Dim CrdMax As TGE.Point3d
        Dim SysRef As String
        Dim SysAdj As String
        Dim SysTyp As String
        Dim UniVal As Integer
        Dim ValRes As Boolean
    End Structure

    ''' <summary>
    ''' Unit value of the named system. It is 0 when the name is not in the table, because
    ''' SystemDetails then returns a default record.
    ''' </summary>
    Public Function CadUnits(ChkSys As String) As Integer
        Return SystemDetails(ChkSys).UniVal
    End Function

    ''' <summary>
    ''' Returns the module's own category list sorted in place, so the caller and later calls share
    ''' one instance.
    ''' </summary>
    Public Function Categories() As List(Of String)

        Dim CatLst As New List(Of String)

        Initialize()
        ' Replaces the new empty list with the shared module list, so the sort below reorders the
        ' shared list.
        CatLst = Project.CatLst
        CatLst.Sort()
        Return CatLst

    End Function

    ''' <summary>
    ''' Builds a label of the form "[code/EPSG] description unit / reference". The bracket part and
    ''' the reference part are added only when their values are valid.
    ''' </summary>
    Public Function DisplayDescription(SysDet As PrjDatRec) As String

        Dim ChkStr As String = ""

        ' The integer code becomes text here, so a missing code shows up as "0" rather than an
        ' empty string.
        Dim EpsVal As String = SysDet.EpsCod
        Dim AutVal As String = SysDet.AutCod

        If AutVal.IsValid AndAlso EpsVal.IsValid Then
            ChkStr &= ("[" & AutVal & "/" & EpsVal & "] ")
        ElseIf AutVal.IsValid Then
            ChkStr &= ("[" & AutVal & "] ")
        End If

        ChkStr &= (SysDet.DesStr)
        ChkStr &= (" " & UnitName(SysDet.UniVal))
        If SysDet.SysRef.IsValid Then ChkStr &= (" / " & SysDet.SysRef)

        ' Collapses a doubled unit word, for example a description ending in "Foot" followed by
        ' the unit name "Foot".
        ChkStr = ChkStr.Replace("Foot Foot", "Foot")
        ChkStr = ChkStr.Replace("Meter Meter", "Meter")

        Return ChkStr

    End Function

    ''' <summary>
    ''' Reads the drawing's system code from the CGEOCS system variable. It falls back to the
    ''' Xrecord written by DwgCodeSet when the read throws, or, for the BricsCAD product type, when
    ''' the value comes back invalid. Any other product type returns an empty string.
    ''' </summary>
    Public Function DwgCodeGet() As String

        Dim GeoDwg = ""

        ' For these two product types a failed read is caught, and the Xrecord is used in its
        ' place.
        If ActEdt.ProductType = ProductEnum.AutoCAD Then
            Try
                GeoDwg = BApp.GetSystemVariable("CGEOCS").ToString
            Catch AcedEx As System.Exception
                GeoDwg = EvaluateDwgXrecord()
            End Try
        ElseIf ActEdt.ProductType = ProductEnum.BricsCAD Then
            GeoDwg = BApp.GetSystemVariable("CGEOCS").ToString
            ' Here the variable read is not wrapped, so only an invalid value leads to the Xrecord
            ' fallback.
            If GeoDwg.IsInvalid Then GeoDwg = EvaluateDwgXrecord()
        ElseIf ActEdt.ProductType = ProductEnum.IntelliCAD Then
            Try
                GeoDwg = BApp.GetSystemVariable("CGEOCS").ToString
            Catch AcedEx As System.Exception
                GeoDwg = EvaluateDwgXrecord()
            End Try
        End If

        Return GeoDwg

    End Function

    ''' <summary>
    ''' Stores the system name in the "ProjCode" Xrecord so EvaluateDwgXrecord can read it back. It
    ''' always returns True.
    ''' </summary>
    Public Function DwgCodeSet(SysNam As String) As Boolean

        'Prime Xrecord buffer with coordinate system and code
        Using ResBuf As New TDB.ResultBuffer
            ' A version tag of "7.0" tells EvaluateDwgXrecord that the second value is the system
            ' name itself, not an EPSG number.
            ResBuf.Add(New TDB.TypedValue(TDB.DxfCode.ExtendedDataAsciiString, "7.0"))
            ResBuf.Add(New TDB.TypedValue(TDB.DxfCode.ExtendedDataAsciiString, SysNam))
            XRecordSet(ActDbs, "MapWorks", "ProjCode", ResBuf)
        End Using

        Return True

    End Function

    ''' <summary>
    ''' Returns the AutCod for an EPSG number, or an empty string when the number has no row or has
    ''' more than one.
    ''' </summary>
    Public Function FindAliasFromEpsg(SysNum As Integer) As String

        Dim ChkFnd As String = ""
        Dim NamRow As DataRow()

        Initialize()

        ' Searches NumTbl, which holds only rows with a valid name and positive code. A number of
        ' 0 or below therefore never matches.
        NamRow = NumTbl.Select("EpsCod = '" & SysNum.ToString & "'")

        If NamRow.Length = 1 Then
            ChkFnd = NamRow(0)("AutCod")
        End If

        Return ChkFnd

    End Function

    ''' <summary>
    ''' Returns the category stored for a system code. Initialize normally fills CatDic, so the loop
    ''' below runs only when it is still empty after loading.
    ''' </summary>
    Public Function FindCategory(SysNam As String) As String

        Initialize()

        ' The fallback keys each row by its category text (or its name when no group is set) and
        ' stores empty values. A repeated key makes Add throw.
        If CatDic.Count = 0 Then

            For RowIdx As Integer = 0 To SysTbl.Rows.Count - 1
                Dim ChkAid As String = ""
                Dim AutVal As String = SysTbl.Rows(RowIdx)(NamCol)
                Dim PriVal As String = SysTbl.Rows(RowIdx)("PriGrp")
                Dim SecVal As String = SysTbl.Rows(RowIdx)("SecGrp")
                If PriVal.IsValid AndAlso SecVal.IsValid Then
                    AutVal = PriVal & ", " & SecVal
                ElseIf PriVal.IsValid Then
                    AutVal = PriVal
                End If
                CatDic.Add(AutVal, ChkAid)
            Next

        End If

        ' Indexing the dictionary throws KeyNotFoundException for a name it does not hold.
        Return CatDic(SysNam)

    End Function

    ''' <summary>
    ''' Returns the EPSG number for a code from NamTbl. It returns 0 when there is no match or more
    ''' than one.
    ''' </summary>
    Public Function FindEpsgFromAlias(SysNam As String) As Integer

        Dim ChkFnd As Integer = 0
        Dim NamRow As DataRow()

        Initialize()

        NamRow = NamTbl.Select("AutCod = '" & SysNam & "'")

        ' The stored Integer is returned as is. A code without a positive EPSG value never reaches
        ' NamTbl.
        If NamRow.Length = 1 Then
            ChkFnd = NamRow(0)("EpsCod")
        End If

        Return ChkFnd

    End Function

    ''' <summary>
    ''' Works out the system code for a data file, choosing the method by upper-cased extension. It
    ''' returns an empty string when nothing is found.
    ''' </summary>
    Public Function FindProjection(FilNam As String) As String

        Dim ChkSys As String = ""
        Dim ChkExt As String = IO.Path.GetExtension(FilNam.ToUpper)

        'DEM File
        Select Case ChkExt
            ' These DEM extensions are always taken as LL83, with no file read.
            Case ".DT0", ".DT1"
                ChkSys = "LL83"
            Case ".KML", ".KMZ", ".GPX", ".OSM"
                ' These formats are always treated as the module's geographic system.
                ChkSys = GeoSys
            Case ".LAS", ".LAZ" ' LiDAR File
                ' The LAS header is opened only to read its variable-length records. The reader is
                ' closed in the Finally block even if parsing throws.
                Dim ExtLas As New LASzip.Net.laszip
                ExtLas.open_reader(FilNam, True)
                Try
                ' Every record is visited with no early exit, so a later record that yields a code
                ' replaces one found earlier.
                For EpsIdx As Integer = 0 To ExtLas.header.vlrs.Count - 1
                    Dim ChkVrl = ExtLas.header.vlrs(EpsIdx)
                    Select Case ChkVrl.record_id
                        Case 34735
                            'Skip since is projection info,but not needed here
                        Case 34736
                            'Skip since is projection info,but not needed here
                        Case 2112
                            ' Only the PROJCS[...] part of the text is kept, with spaces turned
                            ' into underscores before it is matched against the names in
                            ' Projections.dat.
                            If ChkVrl.data IsNot Nothing Then
                                Dim DatStr As String = System.Text.Encoding.ASCII.GetString(ChkVrl.data)
                                DatStr = DatStr.Extract("PROJCS[", "]").Replace(Chr(32), Chr(95))
                                ChkSys = EvaluatePrjString("PROJCS[" & DatStr & "]")
                            End If
                        ' This record is read as pipe-separated tags. The text after the last "="
                        ' of the "PCS NAME" tag becomes the name to match. Without pipes, the
                        ' whole text is matched.
                        Case 34737
                            Dim PrjStr As String = System.Text.Encoding.ASCII.GetString(ChkVrl.data)
                            If PrjStr.Contains("|") Then
                                Dim StrLst As New List(Of String)(PrjStr.Split("|"c))
                                For Each TagStr As String In StrLst
                                    If TagStr.ToUpper.StartsWith("PCS NAME") Then
                                        PrjStr = TagStr.ToUpper.SplitLast("=").Trim
                                        Exit For
                                    End If
                                Next
                            End If
                            ChkSys = EvaluatePrjString(PrjStr)
                    End Select
                Next
                Finally
                    ' Closing here releases the file before any companion XML next to it is
                    ' opened.
                    ExtLas.close_reader()
                End Try
                ExtLas = Nothing

                ' Companion XML files are tried in a fixed order, and each is read only while no
                ' code has been found: name.xml, then name.las.xml, then name_metadata.xml.
                If ChkSys.IsInvalid Then

                    'Try for companion file <xXx.xml>
                    Dim MetaXml As String = IO.Path.ChangeExtension(FilNam, ".xml")
                    If IO.File.Exists(MetaXml) Then ChkSys = EvaluateXmlFile(MetaXml)

                End If

                If ChkSys.IsInvalid Then

                    'Try for companion file <xXx.las.xml>
                    Dim MetaXml As String = FilNam & ".xml"
                    If IO.File.Exists(MetaXml) Then ChkSys = EvaluateXmlFile(MetaXml)

                End If

                If ChkSys.IsInvalid Then

                    'Try for companion file <xXx_metadata.xml>
                    Dim MetaXml As String = FilNam.Replace(IO.Path.GetExtension(FilNam), "") & "_metadata.xml"
                    If IO.File.Exists(MetaXml) Then ChkSys = EvaluateXmlFile(MetaXml)

                End If

            Case ".TIF" ' GeoTIFF File
                ' The GeoTIFF key directory (tag 34735) is read as 16-bit values. Element 15, when
                ' positive, is passed as an EPSG number to FindAliasFromEpsg.
                Using FleStrV As New IO.FileStream(FilNam, IO.FileMode.Open, IO.FileAccess.Read)
                    Try
                        Using TifImg As Bitmap = Image.FromStream(FleStrV)
                        Dim TifEps As New List(Of Integer)
                        For Each ChkItm In TifImg.PropertyItems
                            If ChkItm.Id = 34735 Then
                                ' Any failure while decoding the image or its tags is swallowed,
                                ' and ChkSys then stays empty.
                                Dim ChkLst As List(Of Short) = TifImg.GetPropertyItem(34735).ToInt16List
                                If ChkLst(15) > 0 Then ChkSys = FindAliasFromEpsg(ChkLst(15))
                            End If
                        Next
                        End Using

                    Catch TifExn As Exception
                        'Do nothing
                    End Try
                End Using
            ' For any other extension, companion definition files are listed and tried in order
            ' until one gives a valid code.
            Case Else
                'Common coordinate system definition file
                Dim SupFil As New List(Of String)
                ' An Arc/Info grid's w001001.adf takes its definition only from prj.adf in the
                ' same folder.
                If FilNam.ToUpper.EndsWith("W001001.ADF") Then
                    SupFil.Add(IO.Path.GetDirectoryName(FilNam) & "\prj.adf")
                Else
                    SupFil.Add(IO.Path.ChangeExtension(FilNam, ".prj"))
                    SupFil.Add(IO.Path.ChangeExtension(FilNam, ".xml"))
                    SupFil.Add(IO.Path.GetDirectoryName(FilNam) & "\" & IO.Path.GetFileNameWithoutExtension(FilNam) & "_meta.xml")
                    SupFil.Add(IO.Path.GetDirectoryName(FilNam) & "\" & IO.Path.GetFileNameWithoutExtension(FilNam) & "_meta.prj")
                    SupFil.Add(FilNam & ".xml")
                End If

                ' Files that do not exist are skipped. The loop stops at the first file that gives
                ' a valid code.
                For Each PrjFil As String In SupFil

                    If IO.File.Exists(PrjFil) Then

                        Dim PrjExt As String = IO.Path.GetExtension(PrjFil).ToUpper

                        If PrjExt = ".ADF" Then 'Arc/Info Grid Projection
                            'PROJECTION     UTM     <Both Versions>
                            'UNITS          METERS
                            'SPHEROID       GRS80
                            'XSHIFT         0.000000
                            'YSHIFT         0.000000
                            'PARAMETERS
                            '16
                            '0.000000
                            Dim PrjDic As New Dictionary(Of String, String)
                            ' Reads the grid definition as KEY VALUE lines. Each line is
                            ' upper-cased and trimmed, special characters are blanked and doubled
                            ' spaces are removed.
                            Using PrjStr As New IO.StreamReader(PrjFil, System.Text.Encoding.Default)
                                Do While PrjStr.Peek >= 0
                                    Dim NamStr As String
                                    Dim SegLst As List(Of String)
                                    NamStr = StripDouble(BlankSpecial(PrjStr.ReadLine.Trim.ToUpper))
                                    SegLst = New List(Of String)(NamStr.Trim.Split(" "c))
                                    ' Only lines that split into exactly two words are kept, so
                                    ' PARAMETERS and its numeric lines are ignored. A repeated
                                    ' two-word key makes Add throw.
                                    If SegLst.Count = 2 Then PrjDic.Add(SegLst(0), SegLst(1))
                                Loop
                                PrjStr.Close()
                            End Using
                            ' Both PROJECTION and DATUM must be present. Any other projection name
                            ' leaves ChkSys empty, and the next companion file is tried.
                            If PrjDic.Count > 0 AndAlso (PrjDic.ContainsKey("PROJECTION") And PrjDic.ContainsKey("DATUM")) Then
                                If PrjDic("PROJECTION") = "GEOGRAPHIC" Then
                                    ' A geographic grid becomes LL83 when the datum is NAD83, and
                                    ' LL otherwise.
                                    ChkSys = IIf(PrjDic("DATUM") = "NAD83", "LL83", "LL")
                                ElseIf PrjDic("PROJECTION") = "STATEPLANE" Then
                                    If PrjDic.ContainsKey("FIPSZONE") And PrjDic.ContainsKey("UNITS") Then
                                        ' For example, FIPSZONE 0402, DATUM NAD83 and UNITS FEET
                                        ' call StateFips("0402", "83", "F"), which returns
                                        ' "CA-II".
                                        ChkSys = StateFips(PrjDic("FIPSZONE"), PrjDic("DATUM").Replace("NAD", ""), PrjDic("UNITS").Substring(0, 1))
                                    End If
                                End If
                            End If
                        ElseIf PrjExt = ".PRJ" Then 'ARC GIS Projection
                            ' The whole .prj text is upper-cased before matching, and
                            ' EvaluatePrjString compares names in upper case.
                            Dim ChkFil = IO.File.ReadAllText(PrjFil).ToUpper
                            If ChkFil.IsValid Then ChkSys = EvaluatePrjString(ChkFil)
                        ElseIf PrjExt = ".XML" Then
                            ' An XML input never reads an XML companion as its own definition.
                            If IO.Path.GetExtension(FilNam.ToUpper) <> ".XML" Then ChkSys = EvaluateXmlFile(PrjFil)
                        End If

                    End If

                    If ChkSys.IsValid Then Exit For

                Next

        End Select

        Return ChkSys

    End Function

    ''' <summary>
    ''' Lists the codes, sorted and without duplicates, of systems in the drawing's units whose
    ''' easting/northing extents contain the point. Progress is reported once for each table row.
    ''' </summary>
    Public Function FindSystems(ChkPnt As TGE.Point3d, DwgUni As TDB.UnitsValue) As List(Of String)

        Dim OutLst As New List(Of String)

        Initialize()

        ProgressInit(ActEdt, "Evaluating:", SysTbl.Rows.Count)

        For Each ChkRow As DataRow In SysTbl.Rows
            ' Rows with a null unit value or a different unit are skipped. The comparison is
            ' against the UnitsValue passed in.
            If Not IsDBNull(ChkRow("UniVal")) AndAlso (ChkRow("UniVal") = DwgUni) Then
                If (Not IsDBNull(ChkRow("EasMin"))) AndAlso (Not IsDBNull(ChkRow("NorMin"))) Then
                    If (Not IsDBNull(ChkRow("EasMax"))) AndAlso (Not IsDBNull(ChkRow("NorMax"))) Then
                        'Calculate system extents
                        Dim MinPnt As New TGE.Point3d(ChkRow("EasMin"), ChkRow("NorMin"), 0.0)
                        Dim MaxPnt As New TGE.Point3d(ChkRow("EasMax"), ChkRow("NorMax"), 0.0)
                        Dim PrjExt As New TDB.Extents3d(MinPnt, MaxPnt)
                        ' Encloses is called with True, so a point exactly on a boundary may count
                        ' as inside under that tolerance.
                        If PrjExt.Encloses(ChkPnt, True) Then
                            Dim SysAdd As Boolean = Not OutLst.Contains(ChkRow("AutCod"))
                            If SysAdd Then OutLst.Add(ChkRow("AutCod"))
                        End If
                    End If
                End If
            End If
            ProgressBump(ActEdt)
        Next

        ProgressStop(ActEdt)

        ' The sort is ordinal by code text, not by extent size or closeness to the point.
        OutLst.Sort()

        Return OutLst

    End Function

    ''' <summary>
    ''' Converts one lon/lat point in degrees into the drawing's system. The input comes back
    ''' unchanged when the drawing has no valid code or already uses GeoSys.
    ''' </summary>
    Public Function FromLatLon(GeoPnt As TGE.Point3d, Optional NumDec As Integer = -1) As TGE.Point3d

        Dim PrjPnt As TGE.Point3d = GeoPnt

        Initialize()

        Dim SysCod As String = DwgCodeGet()

        ' The drawing's code must exist in SysTbl, because the row below is indexed without a
        ' length check.
        If SysCod.IsValid AndAlso SysCod <> GeoSys Then

            ' LL84 is read as the source definition whatever the point's own datum.
            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = 'LL84'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = '" & SysCod & "'")

            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then

                Dim X0(0), Y0(0), Z0(0) As Double
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)

                ' Proj4 works in radians on the geographic side, so X (longitude) and Y (latitude)
                ' are converted here. The projected output stays in linear units.
                X0(0) = GeoPnt.X * Proj4CSharp.Proj4CSharp.DEG_TO_RAD
                Y0(0) = GeoPnt.Y * Proj4CSharp.Proj4CSharp.DEG_TO_RAD
                SrcPrj.Transform(TarPrj, 1, 1, X0, Y0, Z0)

                Dim NewAbs As Double = Y0(0)
                Dim NewOrd As Double = X0(0)
                ' Z is rescaled by the ratio between the two systems' units and is not passed
                ' through the transform.
                Dim EleFac = ElevationScale(GeoSys, SysCod)
                Dim NewElv As Double = GeoPnt.Z * EleFac

                PrjPnt = New TGE.Point3d(NewOrd, NewAbs, NewElv)

            End If

        Else
            PrjPnt = GeoPnt
        End If

        ' Only X and Y are rounded. A NumDec of -1, the default, skips rounding.
        If NumDec > -1 Then
            PrjPnt = New TGE.Point3d(Math.Round(PrjPnt.X, NumDec), Math.Round(PrjPnt.Y, NumDec), PrjPnt.Z)
        End If

        Return PrjPnt

    End Function

    ''' <summary>
    ''' List form of FromLatLon that sends every point through one Transform call. A stride of 1
    ''' means the points sit next to each other in the arrays.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function FromLatLon(GeoPts As List(Of TGE.Point3d), Optional NumDec As Integer = -1) As List(Of TGE.Point3d)

        Dim PrjPts As New List(Of TGE.Point3d)

        Initialize()

        Dim SysCod As String = DwgCodeGet()

        ' As in the single-point form, the input list is copied unchanged when the drawing has no
        ' valid code or uses GeoSys.
        If SysCod.IsValid AndAlso SysCod <> GeoSys Then

            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = 'LL84'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = '" & SysCod & "'")

            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then

                ' The Z buffer stays zero for the transform, and elevations are scaled from the
                ' input points afterwards.
                Dim X0(GeoPts.Count - 1), Y0(GeoPts.Count - 1), Z0(GeoPts.Count - 1) As Double
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)

                'Initialize input data
                For VrtItr As Integer = 0 To GeoPts.Count - 1
                    X0(VrtItr) = GeoPts(VrtItr).X * Proj4CSharp.Proj4CSharp.DEG_TO_RAD
                    Y0(VrtItr) = GeoPts(VrtItr).Y * Proj4CSharp.Proj4CSharp.DEG_TO_RAD
                Next

                'Perform transformation
                SrcPrj.Transform(TarPrj, GeoPts.Count, 1, X0, Y0, Z0)

                'determine elevation scale
                Dim EleFac = ElevationScale(GeoSys, SysCod)

                'Convert results to output data
                For VrtItr As Integer = 0 To GeoPts.Count - 1

                    Dim NewAbs As Double = Y0(VrtItr)
                    Dim NewOrd As Double = X0(VrtItr)
                    Dim NewElv As Double = GeoPts(VrtItr).Z * EleFac

                    ' Each result is rounded with RoundTo here, while the single-point form uses
                    ' Math.Round.
                    If NumDec > -1 Then
                        NewAbs = RoundTo(NewAbs, NumDec)
                        NewOrd = RoundTo(NewOrd, NumDec)
                    End If

                    PrjPts.Add(New TGE.Point3d(NewOrd, NewAbs, NewElv))

                Next

            End If

        Else
            ' When the definition strings are invalid, the result is an empty list, not a copy of
            ' the input.
            PrjPts.AddRange(GeoPts.ToArray)
        End If

        Return PrjPts

    End Function

    ''' <summary>
    ''' True only when exactly one row has this code and its SysTyp is "P". An unknown name returns
    ''' False.
    ''' </summary>
    Public Function IsProjected(SysNam As String) As Boolean

        Dim ChkPrj As Boolean = False

        Initialize()

        Dim SysArr = SysTbl.Select("AutCod = '" & SysNam & "'")
        If SysArr.Length = 1 Then
            ChkPrj = IIf(SysArr(0)("SysTyp") = "P", True, False)
        End If

        Return ChkPrj

    End Function

    ''' <summary>
    ''' Shows the system picker with OldVal in its text box and returns that box's text after the
    ''' dialog closes. The dialog result is not checked.
    ''' </summary>
    Public Function SelectSystem(Optional OldVal As String = "") As String

        Dim NewPcs As String = ""

        Using NewDis As New ComSysSelect
            NewDis.PasVal.Text = OldVal
            ' Shown modally through the host application, so the call blocks until the dialog is
            ' dismissed.
            BApp.ShowModalDialog(NewDis)
            NewPcs = NewDis.PasVal.Text
        End Using

        Return NewPcs

    End Function

    ''' <summary>
    ''' CatNam is a "Primary, Secondary" pair, matched exactly against PriGrp and SecGrp, or a
    ''' lone primary group, matched against PriGrp for rows without a secondary group.
    ''' </summary>
    Public Function Systems(CatNam As String) As List(Of PrjDatRec)

        Dim SysSet As New List(Of PrjDatRec)
        ' Splits "Primary, Secondary" on ", ". For example, "Alpha, Beta" gives Alpha and Beta,
        ' while "Alpha" alone gives a single group and matches only rows whose SecGrp is empty.
        Dim GrpSet As New List(Of String)(CatNam.Replace(", ", "|").Split("|"c))
        ' SysTbl is read directly without Initialize, so the table must already be loaded, for
        ' example by Categories.
        Dim NamIdx As Integer = SysTbl.Columns.IndexOf("PriGrp")
        Dim NumIdx As Integer = SysTbl.Columns.IndexOf("SecGrp")

        For RowIdx As Integer = 0 To SysTbl.Rows.Count - 1
            Dim ChkRow As DataRow = SysTbl.Rows(RowIdx)
            ' A row matches when PriGrp equals the first part and either SecGrp equals the second
            ' part or, when only one part was given, SecGrp is empty.
            If ChkRow(NamIdx).Equals(GrpSet(0)) AndAlso If(GrpSet.Count > 1, ChkRow(NumIdx).Equals(GrpSet(1)), Not ChkRow(NumIdx).ToString.IsValid) Then
                Dim Res1Dat As PrjDatRec = SystemDetails(ChkRow(NamCol))
                ' A record is added only when SystemDetails found exactly one row for the code,
                ' because only then are PriGrp and SecGrp set.
                If Res1Dat.PriGrp IsNot Nothing AndAlso Res1Dat.SecGrp IsNot Nothing Then SysSet.Add(Res1Dat)
            End If
        Next

        Return SysSet

    End Function

    ''' <summary>
    ''' True when DwgCodeGet returns a valid code. The call runs inside a transaction on the active
    ''' database, which is committed.
    ''' </summary>
    Public Function SystemAssigned() As Boolean

        Dim SysAss As Boolean = False

        Using ActTrn = ActDbs.TransactionManager.StartTransaction
            SysAss = IsValid(Project.DwgCodeGet)
            ActTrn.Commit()
        End Using

        Return SysAss

    End Function

    ''' <summary>
    ''' Fills a PrjDatRec for the named system, or for the drawing's own code when the name is
    ''' empty. ValRes stays False unless exactly one row matches.
    ''' </summary>
    Public Function SystemDetails(Optional SysNam As String = "") As PrjDatRec

        Dim NewPrj As New PrjDatRec

        ' An empty name means the drawing's current system, read through DwgCodeGet.
        If SysNam = "" Then SysNam = DwgCodeGet()

        Initialize()

        If SysNam.IsValid Then

            Dim SysArr As DataRow() = SysTbl.Select("AutCod = '" & SysNam & "'")

            ' Zero or several matching rows leave every field at its default.
            If SysArr.Length = 1 Then
                NewPrj.AutCod = SysArr(0)("AutCod")
                NewPrj.EpsCod = SysArr(0)("EpsCod")
                NewPrj.PriGrp = SysArr(0)("PriGrp")
                NewPrj.SecGrp = SysArr(0)("SecGrp")
                NewPrj.DesStr = SysArr(0)("DesStr")
                NewPrj.SysTyp = SysArr(0)("SysTyp")
                ' Each extent corner is set only when both of its columns are non-null. Otherwise
                ' it keeps the default point at the origin.
                If Not IsDBNull(SysArr(0)("EasMin")) AndAlso Not IsDBNull(SysArr(0)("NorMin")) Then NewPrj.CrdMin = New TGE.Point3d(SysArr(0)("EasMin"), SysArr(0)("NorMin"), 0.0)
                If Not IsDBNull(SysArr(0)("EasMax")) AndAlso Not IsDBNull(SysArr(0)("NorMax")) Then NewPrj.CrdMax = New TGE.Point3d(SysArr(0)("EasMax"), SysArr(0)("NorMax"), 0.0)
                If Not IsDBNull(SysArr(0)("LonMin")) AndAlso Not IsDBNull(SysArr(0)("LatMin")) Then NewPrj.GeoMin = New TGE.Point3d(SysArr(0)("LonMin"), SysArr(0)("LatMin"), 0.0)
                If Not IsDBNull(SysArr(0)("LonMax")) AndAlso Not IsDBNull(SysArr(0)("LatMax")) Then NewPrj.GeoMax = New TGE.Point3d(SysArr(0)("LonMax"), SysArr(0)("LatMax"), 0.0)
                NewPrj.UniVal = SysArr(0)("UniVal")
                If Not IsDBNull(SysArr(0)("SysRef")) Then NewPrj.SysRef = SysArr(0)("SysRef")
                NewPrj.ValRes = True
            End If

        End If

        Return NewPrj

    End Function

    ''' <summary>
    ''' Fills placeholders in a template from a point. A projected system fills &lt;X&gt; and
    ''' &lt;Y&gt;, and a geographic one fills &lt;XD&gt;, &lt;YD&gt;, &lt;X&gt; and &lt;Y&gt;.
    ''' </summary>
    Public Function TemplateUpdate(SrcTpl As String, SysNam As String, PntLoc As TGE.Point3d, Optional DecPre As Integer = 2) As String

        Dim TarTpl As String = SrcTpl

        ' For example, with DecPre 2 the X value 123.456 becomes "123.46".
        If IsProjected(SysNam) Then
            TarTpl = TarTpl.Replace("<X>", PntLoc.X.ToString("F" & DecPre.ToString))
            TarTpl = TarTpl.Replace("<Y>", PntLoc.Y.ToString("F" & DecPre.ToString))
        Else
            ' Decimal-degree placeholders are filled first. <X> is not a substring of <XD>, so the
            ' later replacements cannot change these values.
            TarTpl = TarTpl.Replace("<XD>", PntLoc.X.ToString("F" & DecPre.ToString))
            TarTpl = TarTpl.Replace("<YD>", PntLoc.Y.ToString("F" & DecPre.ToString))
            ' Latitude and longitude text comes from FmtLatitude and FmtLongitude with the same
            ' precision.
            TarTpl = TarTpl.Replace("<Y>", FmtLatitude(PntLoc.Y, DecPre))
            TarTpl = TarTpl.Replace("<X>", FmtLongitude(PntLoc.X, DecPre))
        End If

        Return TarTpl

    End Function

    ''' <summary>
    ''' Converts a point in the drawing's projected system into lon/lat degrees. The point comes
    ''' back unchanged when the drawing has no valid code or already uses GeoSys.
    ''' </summary>
    Public Function ToLatLon(WldPnt As TGE.Point3d, Optional PrcElv As Boolean = False) As TGE.Point3d

        Dim LstPnt As New TGE.Point3d

        Initialize()

        Dim SysCod As String = DwgCodeGet()

        ' If either definition string is invalid, the default point at the origin is returned.
        If SysCod.IsValid AndAlso SysCod <> GeoSys Then

            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = '" & SysCod & "'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = 'LL84'")

            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then

                ' Projected input is passed to Proj4 in its own linear units. Only the geographic
                ' output is converted from radians to degrees.
                Dim X0() As Double = {WldPnt.X}
                Dim Y0() As Double = {WldPnt.Y}
                Dim Z0(0) As Double
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)
                Dim EleFac As Double

                ' Z0 starts at zero, so without PrcElv the result's elevation is whatever the
                ' transform leaves in Z0.
                SrcPrj.Transform(TarPrj, 1, 1, X0, Y0, Z0)
                X0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                Y0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG

                LstPnt = New TGE.Point3d(X0(0), Y0(0), Z0(0))

                ' With PrcElv, the input elevation is rescaled from the drawing's units to GeoSys
                ' units.
                If PrcElv Then
                    EleFac = ElevationScale(SysCod, GeoSys)
                    LstPnt.SetElevAbsolute(WldPnt.Z * EleFac)
                End If

            End If

        Else
            ' Same pass-through as FromLatLon when no conversion is needed.
            LstPnt = WldPnt
        End If

        Return LstPnt

    End Function

    ''' <summary>
    ''' List form of ToLatLon, sending all points through one Transform call with a stride of 1.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ToLatLon(WldPts As List(Of TGE.Point3d), Optional PrcElv As Boolean = False) As List(Of TGE.Point3d)

        Dim LstPts As New List(Of TGE.Point3d)

        Initialize()

        Dim SysCod As String = DwgCodeGet()

        If SysCod.IsValid AndAlso SysCod <> GeoSys Then

            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = '" & SysCod & "'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = 'LL84'")

            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then

                ' The Z buffer starts at zero and is overwritten only when PrcElv is set.
                Dim X0(WldPts.Count - 1), Y0(WldPts.Count - 1), Z0(WldPts.Count - 1) As Double
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)
                Dim EleFac As Double

                'Load points into transformation buffer
                For VrtItr As Integer = 0 To WldPts.Count - 1
                    X0(VrtItr) = WldPts(VrtItr).X
                    Y0(VrtItr) = WldPts(VrtItr).Y
                Next
                ' X and Y come back in radians and are converted to degrees in the loop below.
                SrcPrj.Transform(TarPrj, WldPts.Count, 1, X0, Y0, Z0)

                'Performs specific conversions
                EleFac = ElevationScale(SysCod, GeoSys)
                For VrtItr As Integer = 0 To WldPts.Count - 1
                    X0(VrtItr) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                    Y0(VrtItr) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                    ' Elevations are taken from the input points and scaled, not from the
                    ' transform output.
                    If PrcElv Then Z0(VrtItr) = WldPts(VrtItr).Z * EleFac
                    LstPts.Add(New TGE.Point3d(X0(VrtItr), Y0(VrtItr), Z0(VrtItr)))
                Next

            End If

        Else
            LstPts.AddRange(WldPts.ToArray)
        End If

        Return LstPts

    End Function

    ''' <summary>
    ''' Transforms only the two stored corners and adds them to a new Extents3d, so the result is
    ''' reordered into min and max. The other two corners of the box are not transformed.
    ''' </summary>
    Public Function TransformExtents(SrcNam As String, TarNam As String, PrjExt As TDB.Extents3d) As TDB.Extents3d

        Dim NewExt As New TDB.Extents3d

        ' If TransformPoint cannot build both definitions, it returns the origin, and that point
        ' is added here.
        NewExt.AddPoint(TransformPoint(SrcNam, TarNam, PrjExt.MinPoint))
        NewExt.AddPoint(TransformPoint(SrcNam, TarNam, PrjExt.MaxPoint))

        Return NewExt

    End Function

    ''' <summary>
    ''' Rewrites a binary file of X, Y, Z double triples from one system to another. The output goes
    ''' to a temporary file, which is then copied over the original.
    ''' </summary>
    Public Sub TransformFile(SrcNam As String, TarNam As String, FilNam As String)

        If IO.File.Exists(FilNam) Then

            Dim X0(0), Y0(0), Z0(0) As Double
            ' SysTbl is read without Initialize, so both codes must exist in an already loaded
            ' table.
            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = '" & SrcNam & "'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = '" & TarNam & "'")
            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then
                ' Writing to a separate temp file keeps the source readable while it is streamed.
                ' The original is replaced only after both streams close.
                Dim VerStr As String = IO.Path.GetTempFileName
                Dim EleScl = ElevationScale(SrcNam, TarNam)
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)
                Using BinRdr As New IO.BinaryReader(IO.File.Open(FilNam, IO.FileMode.Open, IO.FileAccess.Read))
                    Using BinWtr As New IO.BinaryWriter(IO.File.Open(VerStr, IO.FileMode.Create))
                        ' Each record is three 8-byte doubles. A file whose length is not a
                        ' multiple of 24 makes ReadDouble throw at the end.
                        Do While BinRdr.BaseStream.Position < BinRdr.BaseStream.Length
                            Dim OrdOrg As Double = BinRdr.ReadDouble
                            Dim AbsOrg As Double = BinRdr.ReadDouble
                            Dim EleOrg As Double = BinRdr.ReadDouble
                            ' Geographic sources are stored in degrees and given to Proj4 in
                            ' radians. Geographic targets are turned back into degrees below.
                            X0(0) = IIf(SrcPrj.IsLatLong, OrdOrg * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, OrdOrg)
                            Y0(0) = IIf(SrcPrj.IsLatLong, AbsOrg * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, AbsOrg)
                            Z0(0) = EleOrg
                            SrcPrj.Transform(TarPrj, 1, 1, X0, Y0, Z0)
                            If TarPrj.IsLatLong Then
                                X0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                                Y0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                            End If
                            Z0(0) *= EleScl
                            BinWtr.Write(X0(0))
                            BinWtr.Write(Y0(0))
                            BinWtr.Write(Z0(0))
                        Loop
                        BinWtr.Close()
                    End Using
                    BinRdr.Close()
                End Using
                ' The copy overwrites the original, and the temporary file is then deleted.
                IO.File.Copy(VerStr, FilNam, True)
                IO.File.Delete(VerStr)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Transforms one point between two named systems. Identical names return the point as is.
    ''' Invalid definitions return the origin.
    ''' </summary>
    Public Function TransformPoint(SrcNam As String, TarNam As String, PrjPnt As TGE.Point3d) As TGE.Point3d

        Dim NewPnt As New TGE.Point3d

        'Apply transformation only to different systems
        If Not SrcNam.Equals(TarNam) Then

            Initialize()

            'Set up X0, Y0 and Z0 the coordinates to be transformed
            Dim X0(0), Y0(0), Z0(0) As Double
            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = '" & SrcNam & "'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = '" & TarNam & "'")
            Dim FilPrj As String = SrcRow(0)(PrjCol)
            Dim TarStr As String = TarRow(0)(PrjCol)
            Dim EleScl = ElevationScale(SrcNam, TarNam)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)
                ' Degrees go to radians only when the source definition is geographic, and radians
                ' go back to degrees only when the target is.
                X0(0) = IIf(SrcPrj.IsLatLong, PrjPnt.X * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PrjPnt.X)
                Y0(0) = IIf(SrcPrj.IsLatLong, PrjPnt.Y * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PrjPnt.Y)
                ' Z is kept out of the transform and scaled separately by the unit ratio, as the
                ' last line of this branch shows.
                Z0(0) = 0.0
                SrcPrj.Transform(TarPrj, 1, 1, X0, Y0, Z0)
                If TarPrj.IsLatLong Then
                    X0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                    Y0(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                End If
                ' For example, going from a foot-based to a metre-based system, UnitScale supplies
                ' the factor applied to Z.
                NewPnt = New TGE.Point3d(X0(0), Y0(0), PrjPnt.Z * EleScl)
            End If

        Else
            ' Identical codes skip Initialize and all table lookups.
            NewPnt = PrjPnt
        End If

        Return NewPnt

    End Function

    ''' <summary>
    ''' List form of TransformPoint. Here Z goes through the transform and is then scaled, while the
    ''' single-point form passes zero.
    ''' </summary>
    Public Function TransformPoints(SrcNam As String, TarNam As String, PrjPts As List(Of TGE.Point3d)) As List(Of TGE.Point3d)

        Dim NewPts As New List(Of TGE.Point3d)

        'Apply transformation only to different systems
        If Not SrcNam.Equals(TarNam) Then

            Initialize()

            'Assign units scale for vertices
            Dim SrcRow As DataRow() = SysTbl.Select("AutCod = '" & SrcNam & "'")
            Dim TarRow As DataRow() = SysTbl.Select("AutCod = '" & TarNam & "'")
            Dim FilPrj, TarStr As String
            FilPrj = SrcRow(0)(PrjCol)
            TarStr = TarRow(0)(PrjCol)
            ' Both rows are indexed without a length check, so each code must be in the table.
            Dim EleScl = ElevationScale(SrcNam, TarNam)

            If FilPrj.IsValid AndAlso TarStr.IsValid Then

                'Set up X0, Y0 and Z0 the coordinates to be transformed
                Dim X0(PrjPts.Count - 1), Y0(PrjPts.Count - 1), Z0(PrjPts.Count - 1) As Double
                Dim SrcPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(FilPrj)
                Dim TarPrj = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarStr)
                For VrtItr As Integer = 0 To PrjPts.Count - 1
                    X0(VrtItr) = IIf(SrcPrj.IsLatLong, PrjPts(VrtItr).X * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PrjPts(VrtItr).X)
                    Y0(VrtItr) = IIf(SrcPrj.IsLatLong, PrjPts(VrtItr).Y * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PrjPts(VrtItr).Y)
                    Z0(VrtItr) = PrjPts(VrtItr).Z
                Next
                ' One call handles every point, with a stride of 1 between neighbouring array
                ' elements.
                SrcPrj.Transform(TarPrj, PrjPts.Count, 1, X0, Y0, Z0)
                If TarPrj.IsLatLong Then
                    For VrtItr As Integer = 0 To PrjPts.Count - 1
                        X0(VrtItr) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                        Y0(VrtItr) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
                    Next
                End If
                For VrtItr As Integer = 0 To PrjPts.Count - 1
                    NewPts.Add(New TGE.Point3d(X0(VrtItr), Y0(VrtItr), Z0(VrtItr) * EleScl))
                Next

            End If

        Else
            ' Identical codes return the caller's own list instance, not a copy.
            NewPts = PrjPts
        End If

        Return NewPts

    End Function

    ''' <summary>
    ''' Returns the WktStr column of the first row with this code, or an empty string when none
    ''' matches.
    ''' </summary>
    Public Function WktInfo(SysNam As String) As String

        Dim ChkDat As String = ""
        Dim SysArr As DataRow()

        Initialize()
        SysArr = SysTbl.Select("AutCod = '" & SysNam & "'")
        If SysArr.Length > 0 Then ChkDat = SysArr(0)("WktStr")

        Return ChkDat

    End Function

    ''' <summary>
    ''' Serialises the first row matching the code as XML text. An unknown code gives an empty
    ''' string.
    ''' </summary>
    Public Function XmlInfo(SysNam As String) As String

        Dim ChkStr As String = ""
        Dim SysArr As DataRow()

        Initialize()
        SysArr = SysTbl.Select("AutCod = '" & SysNam & "'")
        ' The entry is written as a one-row copy of the systems table.
        If SysArr.Length > 0 Then
            ' Clone copies only the table's structure, so ImportRow then adds a single copy of the
            ' matched row.
            Dim XmlTbl As DataTable = SysTbl.Clone()
            XmlTbl.ImportRow(SysArr(0))
            Using XmlWrt As New IO.StringWriter
                XmlTbl.WriteXml(XmlWrt)
                ChkStr = XmlWrt.ToString
            End Using
        End If

        Return ChkStr

    End Function
    ''' <summary>
    ''' Maps a projection definition string to a system code. It returns GeoSys for any text naming
    ''' WGS_1984 and otherwise looks the quoted name up in Projections.dat.
    ''' </summary>
    Public Function EvaluatePrjString(PrjStr As String) As String

        Dim ChkSys As String = ""

        ' Line breaks are removed so a multi-line .prj file is matched as one string.
        PrjStr = PrjStr.Replace(Chr(13) & Chr(10), "").Replace(Chr(10), "")

        Dim FstLtr As String = PrjStr.Substring(0, 6)

        ' This test runs on the whole string, so a projected definition whose datum is WGS_1984
        ' also returns GeoSys.
        If PrjStr.Contains("WGS_1984") Then
            ChkSys = GeoSys
        Else
            ' Loaded once, and only here. If the file yields no entries, the load is tried again
            ' on every call.
            If KeyDic.Count = 0 Then
                Dim ExePth As String = My.Application.Info.DirectoryPath
                Dim PrjFil As String = ExePth & "\" & "Projections.dat"
                ReadCsvFile(KeyDic, PrjFil)
            End If

            If KeyDic.Count > 0 Then
                Dim NamStr As String = ""
                ' Only the text between the first two double quotes is matched. For example,
                ' PROJCS["Zone_A",GEOGCS[...]] gives "ZONE_A".
                If PrjStr.Contains(Chr(34)) Then
                    Dim QutPos1 = PrjStr.IndexOf(Chr(34))
                    Dim QutPos2 = PrjStr.IndexOf(Chr(34), QutPos1 + 1)
                    NamStr = PrjStr.Substring(QutPos1 + 1, QutPos2 - QutPos1 - 1).ToUpper
                Else
                    NamStr = PrjStr.ToUpper
                End If
                ' Linear search over the values. When several codes share a name, the first one in
                ' dictionary order wins.
                For Each ChkItm As KeyValuePair(Of String, String) In KeyDic
                    If ChkItm.Value.ToUpper = NamStr Then
                        ChkSys = ChkItm.Key.Trim
                        Exit For
                    End If
                Next
            End If
        End If

        Return ChkSys

    End Function

    ''' <summary>
    ''' Reads the "ProjCode" Xrecord. Version "7.0" holds the code directly and "2.0A" holds an EPSG
    ''' number to convert, while any other version or a missing record gives an empty string.
    ''' </summary>
    Private Function EvaluateDwgXrecord() As String

        Dim PrjDef As String = ""
        'Evaluate drawing XRecords
        TransPush(ActEdt)
        ' The read runs between TransPush and TransPop, so it has a transaction whether or not the
        ' caller opened one.
        Using XrcDat As TDB.ResultBuffer = XRecordGet(ActDbs, "MapWorks", "ProjCode")
            If XrcDat IsNot Nothing Then
                ' The first value is the version tag written by DwgCodeSet or by older records,
                ' and the second holds the payload.
                If XrcDat.AsArray(0).Value.ToString = "2.0A" Then
                    PrjDef = FindAliasFromEpsg(XrcDat.AsArray(1).Value)
                ElseIf XrcDat.AsArray(0).Value.ToString = "7.0" Then
                    PrjDef = XrcDat.AsArray(1).Value
                End If
            End If
        End Using
        TransPop(ActEdt)

        Return PrjDef

    End Function

    ''' <summary>
    ''' Detects a system code from an XML metadata file by trying three layouts in turn. It returns
    ''' an empty string when none of them yields a code.
    ''' </summary>
    Private Function EvaluateXmlFile(ChkFil As String) As String
        Dim PrjDef As String = ""
        Dim XmlDoc As New System.Xml.XmlDocument
        ' Setting the resolver to Nothing means external DTDs and entities are not fetched while
        ' loading.
        XmlDoc.XmlResolver = Nothing
        XmlDoc.Load(ChkFil)
        XmlDoc.Normalize()
        ' In this layout the EPSG number is read from the code attribute of the identCode node and
        ' turned into a code.
        If XmlDoc.DocumentElement.InnerXml.StartsWith("<Esri>") Then
            Dim SysZnd As System.Xml.XmlElement = XmlDoc.SelectSingleNode("metadata/refSysInfo/RefSystem/refSysID/identCode")
            If SysZnd IsNot Nothing Then PrjDef = FindAliasFromEpsg(SysZnd.GetAttribute("code").ToInteger)
        ElseIf XmlDoc.DocumentElement.InnerXml.ToUpper.Contains("USGS.GOV") Or XmlDoc.InnerXml.ToUpper.Contains("FGDC.GOV") Then
            If XmlDoc.DocumentType IsNot Nothing Then
                'Read if USGS FGDC schema understand and contains zone info
                Dim UtmZnd As System.Xml.XmlElement = XmlDoc.SelectSingleNode("metadata/spref/horizsys/planar/gridsys/utm/utmzone")
                Dim DatZnd As System.Xml.XmlElement = XmlDoc.SelectSingleNode("metadata/spref/horizsys/geodetic/horizdn")
                If UtmZnd IsNot Nothing AndAlso DatZnd IsNot Nothing Then
                    Dim SteBas As String = UtmZnd.InnerText
                    Dim DatPrs As New List(Of String)(DatZnd.InnerText.Split(" "c))
                    ' For example, utmzone " 10 " with a datum name that has the word 1983 gives
                    ' "UTM83-10". Other datums leave the result empty.
                    If DatPrs.Trimmed.Contains("1983") Then PrjDef = "UTM83-" & SteBas.Trim.ToInteger
                End If
            Else
                'Read if USGS PDF schema understand and contains projection info
                Dim CodTag As System.Xml.XmlElement = XmlDoc.SelectSingleNode("Metadata/MapProjectionDefinition")
                If CodTag IsNot Nothing AndAlso CodTag.InnerText.IsValid Then PrjDef = EvaluatePrjString(CodTag.InnerText)
            End If
        Else
            'Search for EPSG code
            Dim RawDat As String = XmlDoc.DocumentElement.InnerXml.ToUpper
            ' For any other XML, the text after the first "EPSG::" up to the next "<" is taken as
            ' the EPSG number.
            If RawDat.Contains("EPSG::") Then
                Dim EpsPos = RawDat.IndexOf("EPSG::")
                If EpsPos > -1 Then
                    Dim EndPos As Integer = RawDat.IndexOf("<", EpsPos)
                    ' For example, "EPSG::1234</code>" gives "1234", which is converted to an
                    ' Integer when passed to FindAliasFromEpsg.
                    Dim CodStr As String = RawDat.Substring(EpsPos + 6, EndPos - EpsPos - 6)
                    If CodStr.IsValid Then PrjDef = FindAliasFromEpsg(CodStr)
                End If
            End If
        End If
        Return PrjDef
    End Function

    ''' <summary>
    ''' Factor that converts elevations from the first system's units to the second's, based on the
    ''' UniVal of each. An unknown code contributes a unit value of 0.
    ''' </summary>
    Public Function ElevationScale(CodOne As String, CodTwo As String) As Double

        Dim OneDat As PrjDatRec = SystemDetails(CodOne)
        Dim TwoDat As PrjDatRec = SystemDetails(CodTwo)

        Return UnitScale(OneDat.UniVal, TwoDat.UniVal)

    End Function

    ''' <summary>
    ''' Loads the projection table and builds NamTbl, NumTbl, CatDic and CatLst on first call. Later
    ''' calls return at once.
    ''' </summary>
    Public Sub Initialize()

        If Not RefIni Then

            'Record current time as start time
            Dim SrdTim As DateTime = Now

            EchoString(ActEdt, "DS> Initializing Projection Data ... ", False)

            'Set up naming table
            NamTbl.Columns.Add("AutCod", GetType(String))
            NamTbl.Columns.Add("EpsCod", GetType(Integer))
            NumTbl.Columns.Add("EpsCod", GetType(Integer))
            NumTbl.Columns.Add("AutCod", GetType(String))
            ' The schema is read before the data so the columns get their declared types, such as
            ' Integer for EpsCod.
            Dim PrjSet As New DataSet
            Dim Prjbse As String = My.Application.Info.DirectoryPath & "\Projections"
            PrjSet.ReadXmlSchema(Prjbse & ".xsd")
            PrjSet.ReadXml(Prjbse & ".xml")
            ' NamCol, NumCol and PrjCol are cached so later lookups index columns by number.
            SysTbl = PrjSet.Tables("SysRec")
            NamCol = SysTbl.Columns.IndexOf("AutCod")
            NumCol = SysTbl.Columns.IndexOf("EpsCod")
            PrjCol = SysTbl.Columns.IndexOf("PrjStr")
            ' Every row is read as a String name and an Integer code, so a null in either column
            ' throws during the load.
            For RowIdx As Integer = 0 To SysTbl.Rows.Count - 1
                Dim AutVal As String = SysTbl.Rows(RowIdx)(NamCol)
                Dim CodVal As Integer = SysTbl.Rows(RowIdx)(NumCol)
                'Create Name table
                If AutVal.IsValid And CodVal > 0 Then
                    NamTbl.Rows.Add(AutVal, CodVal)
                    NumTbl.Rows.Add(CodVal, AutVal)
                End If
                'Add category group and category list
                Dim CatNam As String = ""
                Dim PriVal As String = SysTbl.Rows(RowIdx)("PriGrp")
                Dim SecVal As String = SysTbl.Rows(RowIdx)("SecGrp")
                If PriVal.IsValid AndAlso SecVal.IsValid Then
                    CatNam = PriVal & ", " & SecVal
                ElseIf PriVal.IsValid Then
                    CatNam = PriVal
                End If
                ' The first category for a name is kept, and later rows with the same name are
                ' ignored.
                If Not CatDic.ContainsKey(AutVal) Then CatDic.Add(AutVal, CatNam)
                CheckAdd(CatLst, CatNam)
            Next

            EchoString(ActEdt, "DS> Initializing Projection Data ... " & Now.Subtract(SrdTim).TotalSeconds.ToString("0.0000 Seconds"), True)

            ' Set last, so a failed load is not marked as done.
            RefIni = True

        End If

    End Sub

    ''' <summary>
    ''' Code of the geographic system used as the lon/lat side of FromLatLon and ToLatLon, and
    ''' returned for WGS_1984 definitions.
    ''' </summary>
    Public Const GeoSys As String = "LL84"

    ''' <summary>
    ''' Returns the Proj4 definition for a code. Initialize must already have run, and a valid code
    ''' that is not in the table makes the index throw.
    ''' </summary>
    Public Function GetPrjString(SysNam As String) As String

        Dim ChkDef As String = ""

        If SysNam.IsValid Then
            ChkDef = SysTbl.Select("AutCod = '" & SysNam & "'")(0)(PrjCol)
        End If

        Return ChkDef

    End Function

    ''' <summary>
    ''' Maps one ProjCS name to a system code and returns an empty string for any other name.
    ''' </summary>
    Private Function ProjCsLookup(FndStr As String) As String
        Dim ChkSys As String = ""
        Select Case FndStr
            'Common county projection
            Case "CALIFORNIA_II_FIPS_0402_FEET"
                ChkSys = "CA83-IIF"
        End Select
        Return ChkSys
    End Function

    ''' <summary>
    ''' Converts a tile's top-left corner to lon/lat degrees with the standard Web Mercator tile
    ''' formula. For example, column 0, row 0 at zoom 0 gives longitude -180 and latitude about
    ''' 85.05.
    ''' </summary>
    Public Function TileCoordinates(ColVal As Integer, RowVal As Integer, Z As Integer) As TGE.Point3d

        ' Latitude is atan(sinh(pi - 2*pi*row/2^Z)), so larger row numbers are further south.
        Dim LatVal As Double = Rad2Deg(Math.Atan(Math.Sinh(Math.PI - (2.0 * Math.PI * RowVal.ToDouble) / Math.Pow(2.0, Z.ToDouble))))
        Dim LonVal As Double = ColVal.ToDouble / Math.Pow(2.0, Z.ToDouble) * 360.0 - 180.0

        Return New TGE.Point3d(LonVal, LatVal, 0.0)

    End Function

    ''' <summary>
    ''' Returns the four corners of the whole tile window in this order: south-west, north-west,
    ''' north-east, south-east. Adding 1 to the max row and column reaches the far edges of the last
    ''' tiles.
    ''' </summary>
    Public Function TileExtents(TilItm As RowColWind, UseLev As Integer) As List(Of TGE.Point3d)
        Dim BndLst As New List(Of TGE.Point3d)
        ' Row RowMax+1 is the bottom edge of the window, because rows grow southwards.
        BndLst.Add(TileCoordinates(TilItm.ColMin + 0, TilItm.RowMax + 1, UseLev))
        BndLst.Add(TileCoordinates(TilItm.ColMin + 0, TilItm.RowMin + 0, UseLev))
        BndLst.Add(TileCoordinates(TilItm.ColMax + 1, TilItm.RowMin + 0, UseLev))
        BndLst.Add(TileCoordinates(TilItm.ColMax + 1, TilItm.RowMax + 1, UseLev))
        Return BndLst
    End Function

    ''' <summary>
    ''' Corners of a single tile, in the same order as the window form above.
    ''' </summary>
    Public Function TileExtents(RowVal As Integer, ColVal As Integer, UseLev As Integer) As List(Of TGE.Point3d)
        Dim BndLst As New List(Of TGE.Point3d)
        BndLst.Add(TileCoordinates(ColVal + 0, RowVal + 1, UseLev))
        BndLst.Add(TileCoordinates(ColVal + 0, RowVal + 0, UseLev))
        BndLst.Add(TileCoordinates(ColVal + 1, RowVal + 0, UseLev))
        BndLst.Add(TileCoordinates(ColVal + 1, RowVal + 1, UseLev))
        Return BndLst
    End Function

    ''' <summary>
    ''' Takes a RowColItem and hands its row and column to the overload above.
    ''' </summary>
    Public Function TileExtents(TilItm As RowColItem, UseLev As Integer) As List(Of TGE.Point3d)
        Return TileExtents(TilItm.RowVal, TilItm.ColVal, UseLev)
    End Function

    ''' <summary>
    ''' Converts lon (X) and lat (Y) in degrees to Web Mercator tile numbers. For example, (0, 0) at
    ''' level 1 gives column 1, row 1.
    ''' </summary>
    Public Function TileNumbers(LatLon As TGE.Point3d, UseLev As Integer) As RowColItem
        Dim RclItm As RowColItem
        ' Column is floor((lon + 180) / 360 * 2^level). For example, at level 1, longitude 0 gives
        ' floor(1) = 1.
        RclItm.ColVal = CType((Math.Floor((LatLon.X + 180) / 360 * Math.Pow(2, UseLev))), Integer)
        ' Row is floor((1 - ln(tan(lat) + sec(lat)) / pi) / 2 * 2^level). For example, at level 1,
        ' latitude 0 gives floor(1) = 1.
        RclItm.RowVal = CType((Math.Floor((1 - Math.Log(Math.Tan(LatLon.Y * Math.PI / 180) + 1 / Math.Cos(LatLon.Y * Math.PI / 180)) / Math.PI) / 2 * Math.Pow(2, UseLev))), Integer)
        Return RclItm
    End Function

    ''' <summary>
    ''' The same formula as the Point3d overload, taking latitude first and longitude second.
    ''' </summary>
    Public Function TileNumbers(LatDec As Double, LonDec As Double, UseLev As Integer) As RowColItem
        Dim RclItm As RowColItem
        RclItm.ColVal = CType((Math.Floor((LonDec + 180) / 360 * Math.Pow(2, UseLev))), Integer)
        RclItm.RowVal = CType((Math.Floor((1 - Math.Log(Math.Tan(LatDec * Math.PI / 180) + 1 / Math.Cos(LatDec * Math.PI / 180)) / Math.PI) / 2 * Math.Pow(2, UseLev))), Integer)
        Return RclItm
    End Function

    ''' <summary>
    ''' Computes the inclusive range of tiles that covers a lon/lat extent, with row, column and
    ''' total counts.
    ''' </summary>
    Public Function TileWindow(GeoExt As TDB.Extents3d, UseLev As Integer) As RowColWind

        Dim TilWnd As New RowColWind

        ' The minimum point gives the west column and the south row. The maximum point gives the
        ' east column and the north row.
        Dim RclWst As Integer = CType((Math.Floor((GeoExt.MinPoint.X + 180) / 360 * Math.Pow(2, UseLev))), Integer)
        Dim RclSth As Integer = CType((Math.Floor((1 - Math.Log(Math.Tan(GeoExt.MinPoint.Y * Math.PI / 180) + 1 / Math.Cos(GeoExt.MinPoint.Y * Math.PI / 180)) / Math.PI) / 2 * Math.Pow(2, UseLev))), Integer)
        Dim RclEst As Integer = CType((Math.Floor((GeoExt.MaxPoint.X + 180) / 360 * Math.Pow(2, UseLev))), Integer)
        Dim RclNth As Integer = CType((Math.Floor((1 - Math.Log(Math.Tan(GeoExt.MaxPoint.Y * Math.PI / 180) + 1 / Math.Cos(GeoExt.MaxPoint.Y * Math.PI / 180)) / Math.PI) / 2 * Math.Pow(2, UseLev))), Integer)

        ' Rows grow southwards, so the south row is the larger one. Min and Max put each pair in
        ' order whichever corner produced it.
        TilWnd.ColMin = Math.Min(RclWst, RclEst)
        TilWnd.ColMax = Math.Max(RclWst, RclEst)
        TilWnd.RowMin = Math.Min(RclNth, RclSth)
        TilWnd.RowMax = Math.Max(RclNth, RclSth)
        ' Counts are inclusive. For example, columns 3 to 5 and rows 7 to 8 give 3 columns, 2 rows
        ' and 6 tiles.
        TilWnd.ColCnt = TilWnd.ColMax - TilWnd.ColMin + 1
        TilWnd.RowCnt = TilWnd.RowMax - TilWnd.RowMin + 1
        TilWnd.TotCnt = TilWnd.RowCnt * TilWnd.ColCnt

        Return TilWnd

    End Function

    ''' <summary>
    ''' Maps a four-digit state plane zone string to a short zone code. Only zone 1601 uses the
    ''' datum and unit arguments, and unlisted zones return "???".
    ''' </summary>
    Private Function StateFips(FipVal As String, DatStr As String, UniSuf As String) As String

        Dim SplVal As String = "???"

        Select Case FipVal
            Case "0101" : SplVal = "AL-E"
            Case "0102" : SplVal = "AL-W"
            Case "0201" : SplVal = "AZ-E"
            Case "0202" : SplVal = "AZ-C"
            Case "0203" : SplVal = "AZ-W"
            Case "0301" : SplVal = "AR-N"
            Case "0302" : SplVal = "AR-S"
            Case "0401" : SplVal = "CA-I"
            Case "0402" : SplVal = "CA-II"
            Case "0403" : SplVal = "CA-III"
            Case "0404" : SplVal = "CA-IV"
            Case "0405" : SplVal = "CA-V"
            Case "0406" : SplVal = "CA-VI"
            Case "0407" : SplVal = "CA-VII"
            Case "0501" : SplVal = "CO-N"
            Case "0502" : SplVal = "CO-C"
            Case "0503" : SplVal = "CO-S"
            Case "0600" : SplVal = "CT"
            Case "0700" : SplVal = "DE"
            Case "0901" : SplVal = "FL-E"
            Case "0902" : SplVal = "FL-W"
            Case "0903" : SplVal = "FL-N" ' No Design given
            Case "1001" : SplVal = "GA-E"
            Case "1002" : SplVal = "GA-W"
            Case "1101" : SplVal = "ID-E"
            Case "1102" : SplVal = "ID-C"
            Case "1103" : SplVal = "ID-W"
            Case "1201" : SplVal = "IL-E"
            Case "1202" : SplVal = "IL-W"
            Case "1301" : SplVal = "IN-E"
            Case "1302" : SplVal = "IN-W"
            Case "1401" : SplVal = "IA-N" ' No Design given
            Case "1402" : SplVal = "IA-S" ' No Design given
            Case "1501" : SplVal = "KS-N"
            Case "1502" : SplVal = "KS-S"
            Case "1600" : SplVal = "KY" ' No Design given
            ' For example, a datum of "83" and a unit suffix of "F" give "KY83-F", and any other
            ' datum gives "KY-F".
            Case "1601" : SplVal = "KY" & IIf(DatStr = "83", "83-" & UniSuf, "-" & UniSuf) ' No Design given
            Case "1602" : SplVal = "KY-S" ' No Design given
            Case "1701" : SplVal = "LA-N"
            Case "1702" : SplVal = "LA-S"
            Case "1703" : SplVal = "LA-O" ' No Design given
            Case "1801" : SplVal = "ME-E"
            Case "1802" : SplVal = "ME-W"
            Case "1900" : SplVal = "MD"
            Case "2001" : SplVal = "MA-M"
            Case "2002" : SplVal = "MA-I"
            Case "2101" : SplVal = "MI-E"
            Case "2102" : SplVal = "MI-C"
            Case "2103" : SplVal = "MI-W"
            Case "2111" : SplVal = "MI-N"
            Case "2112" : SplVal = "MI-C" 'Duplicate
            Case "2113" : SplVal = "MI-S"
            Case "2201" : SplVal = "MN-N"
            Case "2202" : SplVal = "MN-C"
            Case "2203" : SplVal = "MN-S"
            Case "2301" : SplVal = "MS-E"
            Case "2302" : SplVal = "MS-W"
            Case "2401" : SplVal = "MO-E"
            Case "2402" : SplVal = "MO-C"
            Case "2403" : SplVal = "MO-W"
            Case "2500" : SplVal = "MT"
            Case "2501" : SplVal = "MT-N"
            Case "2502" : SplVal = "MT-C"
            Case "2503" : SplVal = "MT-S"
            Case "2600" : SplVal = "NE"
            Case "2601" : SplVal = "NE-N"
            Case "2602" : SplVal = "NE-S"
            Case "2701" : SplVal = "NV-E" ' No Design given
            Case "2702" : SplVal = "NV-C" ' No Design given
            Case "2703" : SplVal = "NV-W" ' No Design given
            Case "2800" : SplVal = "NH"
            Case "2900" : SplVal = "NJ"
            Case "3001" : SplVal = "NM-E"
            Case "3002" : SplVal = "NM-C"
            Case "3003" : SplVal = "NM-W"
            Case "3101" : SplVal = "NY-E"
            Case "3102" : SplVal = "NY-C"
            Case "3103" : SplVal = "NY-W"
            Case "3104" : SplVal = "NY-LI" ' No Design given
            Case "3200" : SplVal = "NC"
            Case "3301" : SplVal = "ND-N"
            Case "3302" : SplVal = "ND-S"
            Case "3400" : SplVal = "VT"
            Case "3401" : SplVal = "OH-N"
            Case "3402" : SplVal = "OH-S"
            Case "3501" : SplVal = "OK-N" ' No Design given
            Case "3502" : SplVal = "OK-S" ' No Design given
            Case "3601" : SplVal = "OR-N"
            Case "3602" : SplVal = "OR-S"
            Case "3701" : SplVal = "PA-N"
            Case "3702" : SplVal = "PA-S"
            Case "3800" : SplVal = "RI"
            Case "3900" : SplVal = "SC"
            Case "3901" : SplVal = "SC-N"
            Case "3902" : SplVal = "SC-S"
            Case "4001" : SplVal = "SD-N"
            Case "4002" : SplVal = "SD-S"
            Case "4100" : SplVal = "TN"
            Case "4201" : SplVal = "TX-N" ' No Design given
            Case "4202" : SplVal = "TX-N-C" ' No Design given
            Case "4203" : SplVal = "TX-C" ' No Design given
            Case "4204" : SplVal = "TX-S-C" ' No Design given
            Case "4205" : SplVal = "TX-S" ' No Design given
            Case "4301" : SplVal = "UT-N" ' No Design given
            Case "4302" : SplVal = "UT-C" ' No Design given
            Case "4303" : SplVal = "UT-S" ' No Design given
            Case "4400" : SplVal = "VT"
            Case "4501" : SplVal = "VA-N"
            Case "4502" : SplVal = "VA-S"
            Case "4601" : SplVal = "WA-N"
            Case "4602" : SplVal = "WA-S"
            Case "4701" : SplVal = "WV-N"
            Case "4702" : SplVal = "WV-S"
            Case "4801" : SplVal = "WI-N"
            Case "4802" : SplVal = "WI-C"
            Case "4803" : SplVal = "WI-S"
            Case "4901" : SplVal = "WY-E"
            Case "4902" : SplVal = "WY-E-C"
            Case "4903" : SplVal = "WY-W-C"
            Case "4904" : SplVal = "WY-W"
            Case "5001" : SplVal = "AK-01"
            Case "5002" : SplVal = "AK-02"
            Case "5003" : SplVal = "AK-03"
            Case "5004" : SplVal = "AK-04"
            Case "5005" : SplVal = "AK-05"
            Case "5006" : SplVal = "AK-06"
            Case "5007" : SplVal = "AK-07"
            Case "5008" : SplVal = "AK-08"
            Case "5009" : SplVal = "AK-09"
            Case "5010" : SplVal = "AK-10"
            Case "5101" : SplVal = "HI-1"
            Case "5102" : SplVal = "HI-2"
            Case "5103" : SplVal = "HI-3"
            Case "5104" : SplVal = "HI-4"
            Case "5105" : SplVal = "HI-5"
            ' This is the same "???" the variable starts with, so an unknown zone never returns an
            ' empty string.
            Case Else : SplVal = "???"
        End Select

        Return SplVal

    End Function

End Module
