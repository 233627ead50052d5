' Manages civil TIN surfaces in the active drawing. Surfaces are found by name by selecting every
' TIN entity in the drawing, and one of them is cached as the current surface for elevation,
' contour, triangle and intersection queries. Activate and CheckSetCurrent fill the module-level
' cache (CurNam, CurTin and, for Activate only, the elevation range ElvLim). ElevAtPoint,
' ElevatePoints and Intersection call Activate themselves, but Contours and GetTriangleAt read the
' cache as it stands. Grids are imported by converting them to a temporary XML TIN and running the
' drawing's LandXML import command, and Export writes a surface as indexed points, triangles and
' edges. GetNameDict, Import and Rename treat surface names as unique regardless of case.
Option Explicit On

Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.Civil
Imports Bricscad.EditorInput

Public Module Surfaces

    ''' <summary>
    ''' Name of the cached surface, compared case-sensitively with incoming names; it is empty after
    ''' Deactivate, so any non-empty name then triggers a fresh lookup.
    ''' </summary>
    Private CurNam As String = ""
    ''' <summary>
    ''' Cached surface read by the query methods. It starts as a new object that is not in the
    ''' drawing, and Deactivate sets it to Nothing, which GetTriangleAt checks for.
    ''' </summary>
    Private CurTin As New Bricscad.Civil.TinSurface
    ''' <summary>
    ''' Lowest and highest Z of the cached surface's extents. Only Activate sets them
    ''' (CheckSetCurrent does not), and Intersection uses them to stretch its probe segment.
    ''' </summary>
    Private ElvLim As SupGenDouble.DoublePair

    ''' <summary>
    ''' Result of EditorSelect; ValRes is False in the default value, so callers test it before
    ''' trusting the other fields.
    ''' </summary>
    Public Structure SurfaceInfo
        Dim SurNam As String
        Dim SurDes As String
        Dim KeyNam As String
        Dim SurTyp As String
        Dim StoTyp As String
        Dim ObjOid As ObjectId
        Dim ValRes As Boolean
    End Structure

    ''' <summary>
    ''' Makes the named surface current and reports whether a switch actually happened.
    ''' </summary>
    Public Function Activate(ByVal SurNam As String) As Boolean

        Dim Btest As Boolean = False

        ' A switch happens only for a name that differs case-sensitively from the cache. Calling
        ' twice with "EG" returns True, then False, although the surface is active both times,
        ' while "eg" after "EG" looks the surface up again.
        If Not SurNam.Equals(CurNam) Then
            Dim TinOid As ObjectId = GetObjectId(SurNam)
            ' An unknown name leaves CurTin, CurNam and ElvLim untouched and returns False.
            If TinOid.IsValid Then
                Dim CurSur As Bricscad.Civil.TinSurface = CType(TinOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)
                ElvLim.Item1 = CurSur.GeometricExtents.MinPoint.Z
                ElvLim.Item2 = CurSur.GeometricExtents.MaxPoint.Z
                CurTin = CurSur
                CurNam = SurNam
                Btest = True
            End If
        End If

        Return Btest

    End Function

    ''' <summary>
    ''' Registers a grid or TIN file by a saved link only, named after the file without its
    ''' extension. Nothing is attached when that name is already in use, ignoring case, or when
    ''' FileType recognises neither kind.
    ''' </summary>
    Public Function Attach(ByVal FilNam As String) As Boolean

        Dim Attok As Boolean = False

        Dim SurNam As String = System.IO.Path.GetFileNameWithoutExtension(FilNam)
        If Not GetNameDict.ContainsKey(SurNam) Then

            Dim FilExt As String = System.IO.Path.GetExtension(FilNam).ToUpper
            Dim GrdExt As String = SupExtStrings.ExtString(GridSupport.GrdImportFilters).ToUpper
            Dim TinExt As String = SupExtStrings.ExtString(TinSupport.TinImportFilters).ToUpper

            ' FileType is tested for GRID before TIN, so an extension present in both filter lists
            ' is attached as a grid.
            If FileType(FilNam) = "GRID" Then
                Dim NewGrd As New GridSurface
                NewGrd.SaveLink(FilNam)
                Attok = True
            ElseIf FileType(FilNam) = "TIN" Then
                Dim NewTin As New TinSurface
                NewTin.SaveLink(FilNam)
                Attok = True
            End If

        End If

        Return Attok

    End Function

    ''' <summary>
    ''' Contours come from the cached surface rather than from a lookup of SurNam, so the caller
    ''' activates the wanted surface first. SurNam only has to pass IsValid, otherwise an empty list
    ''' is returned. Each inner list is one point collection from GetContoursAt at ConElv.
    ''' </summary>
    Public Function Contours(ByVal SurNam As String, ByVal ConElv As Double) _
    As List(Of List(Of Point3d))

        Dim ConLst As New List(Of List(Of Point3d))

        If SupExtStrings.IsValid(SurNam) Then

            For Each ConPts As Point3dCollection In CurTin.GetContoursAt(ConElv)
                ConLst.Add(SupExtPntCollection.ToList3D(ConPts))
            Next

        End If

        Return ConLst

    End Function

    ''' <summary>
    ''' Clears the cache so the next Activate or CheckSetCurrent with a non-empty name reloads.
    ''' Methods that read CurTin without switching first have no surface until then.
    ''' </summary>
    Public Sub Deactivate()

        ElvLim.Item1 = 0.0
        ElvLim.Item2 = 0.0
        CurTin = Nothing
        CurNam = ""

    End Sub

    ''' <summary>
    ''' Picks a surface for the user and describes it in a SurfaceInfo.
    ''' </summary>
    Public Function EditorSelect() As SurfaceInfo

        Dim CurEdt As Editor = SupExtEditor.ActEdt

        Dim CurSur As New SurfaceInfo
        Dim SelFil As New List(Of TypedValue)

        ' The DXF start-name filter limits SelectAll to TIN surface entities across the whole
        ' drawing.
        SelFil.Add(New TypedValue(DxfCode.Start, "BsysCvDbTinSurface"))
        Dim Filter As New SelectionFilter(SelFil.ToArray)
        Dim SelRes As PromptSelectionResult = CurEdt.SelectAll(Filter)

        If SelRes.Status = PromptStatus.OK Then

            Dim CurOid As ObjectId = ObjectId.Null
            ' With exactly one TIN in the drawing it is taken without prompting. With several, the
            ' user picks one, and a cancelled pick leaves CurOid Null, so ValRes stays False.
            If SelRes.Value.GetObjectIds.Length = 1 Then
                CurOid = SelRes.Value.GetObjectIds(0)
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> One Surface Defined, Selection is Automatic", True)
            Else

                Dim OptTin As New PromptEntityOptions(vbLf & "DS> Select Surface: ")
                OptTin.SetRejectMessage(vbLf & "DS> Selection Error !")
                ' The exact-match flag True limits the pick to TinSurface entities; anything else
                ' triggers the reject message above.
                OptTin.AddAllowedClass(GetType(Bricscad.Civil.TinSurface), True)

                Dim EntRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(OptTin)
                If EntRes.Status = PromptStatus.OK Then
                    CurOid = EntRes.ObjectId
                End If

            End If

            If CurOid.IsValid Then

                Dim CurTin As Bricscad.Civil.TinSurface
                CurTin = CType(CurOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)

                ' An unnamed surface gets a date-time key as its name and a fixed description.
                ' UpgradeOpen is needed to write them, so selection can change the drawing.
                If CurTin.Name Is Nothing Then
                    CurTin.UpgradeOpen()
                    CurTin.Name = SupExtDateTime.DateTimeKey(Nothing)
                    CurTin.Description = "Previously Unnamed Surface"
                End If

                CurSur.SurNam = CurTin.Name

                If CurTin.Description Is Nothing Then
                    CurSur.SurDes = ""
                Else
                    CurSur.SurDes = CurTin.Description
                End If

                ' A surface from the drawing carries no key, and its type and storage are always
                ' recorded as TIN and DWG.
                CurSur.KeyNam = ""
                CurSur.ObjOid = CurTin.ObjectId
                CurSur.SurTyp = "TIN"
                CurSur.StoTyp = "DWG"

                CurSur.ValRes = True

            End If

        End If

        Return CurSur

    End Function

    ''' <summary>
    ''' Returns the surface Z under ChkPnt, switching the cache first when SurNam differs. Any
    ''' exception from the lookup yields -32767 instead of propagating.
    ''' </summary>
    Public Function ElevAtPoint(ByVal ChkPnt As Point3d, ByVal SurNam As String) As Double

        Dim Elev As Double = -32767

        If Not SurNam.Equals(CurNam) Then
            Activate(SurNam)
        End If

        Try
            Elev = CurTin.GetElevationAtPoint(ChkPnt)
        Catch ex As Exception
        End Try

        Return Elev

    End Function

    ''' <summary>
    ''' Replaces the Z of each point in PntLst with the elevation of the named surface below it.
    ''' </summary>
    Public Sub ElevatePoints(ByRef PntLst As List(Of Point3d), Optional ByVal SurNam As String = "")

        ' An empty or invalid SurNam leaves every point unchanged.
        If SupExtStrings.IsValid(SurNam) Then

            If Not SurNam.Equals(CurNam) Then
                Activate(SurNam)
            End If

            ' Points are rewritten in the caller's ByRef list, one index at a time, so the list's
            ' order and count are kept.
            For Pc As Integer = 0 To PntLst.Count - 1

                Dim BasPnt As Point3d = PntLst(Pc)

                Try

                    Dim PntElv As Double = CurTin.GetElevationAtPoint(BasPnt)
                    SupExtPoint3d.SetElevAbsolute(PntLst(Pc), PntElv)

                Catch ex As Exception

                    ' NaN lets callers single out failed points with Double.IsNaN.
                    SupExtPoint3d.SetElevAbsolute(PntLst(Pc), Double.NaN) ' Bad Things Happen To Good Points Sometimes

                End Try

            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes the named surface to FilNam as a header, sorted vertices, triangles by vertex index
    ''' and edges. It returns the writer's result, or False when the name is not found.
    ''' </summary>
    Public Function Export(ByVal SurNam As String, ByVal FilNam As String, ByVal OutOpt As Integer) _
    As Boolean

        Dim RetVal As Boolean = False

        Dim GeoOid As ObjectId = GetObjectId(SurNam)
        If GeoOid.IsValid Then

            Using Trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                Dim NewTin As Bricscad.Civil.TinSurface = CType(GeoOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)

                Dim NewHdr As New TinSupport.OldHeader

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Tin Surface Data ...", False)

                NewHdr.HdrStr = ""
                NewHdr.CreNam = "AlreMex Civil/Survey"
                NewHdr.DesStr = NewTin.Description
                NewHdr.EasMin = NewTin.GeometricExtents.MinPoint.X
                NewHdr.NorMin = NewTin.GeometricExtents.MinPoint.Y
                NewHdr.EasMax = NewTin.GeometricExtents.MaxPoint.X
                NewHdr.NorMax = NewTin.GeometricExtents.MaxPoint.Y
                NewHdr.ElvMin = NewTin.GeometricExtents.MinPoint.Z
                NewHdr.ElvMax = NewTin.GeometricExtents.MaxPoint.Z

                ' Vertices are sorted with Point3dByXY; a point's position in this sorted list is
                ' the index the triangles refer to in the file.
                Dim NewLst As New List(Of Point3d)
                For Each StvVtx As Bricscad.Civil.TinSurfaceVertex In NewTin.Vertices
                    NewLst.Add(StvVtx.Location)
                Next
                NewLst.Sort(AddressOf SupExtPoint3d.Point3dByXY)
                NewHdr.NumPts = NewLst.Count

                ' Compare3dByXY has to order points the same way as Point3dByXY, or BinarySearch
                ' cannot find the corners. A miss gives a negative index, which CUInt cannot
                ' convert, so it throws.
                Dim NewCmp As New Compare3dByXY
                Dim NewTri As New List(Of TinSupport.TinTriangle)
                For Each NewStr As TinSurfaceTriangle In NewTin.Triangles
                    Dim TriIds As New TinSupport.TinTriangle
                    TriIds.Id1 = CUInt(NewLst.BinarySearch(NewStr.Vertex1.Location, NewCmp))
                    TriIds.Id2 = CUInt(NewLst.BinarySearch(NewStr.Vertex2.Location, NewCmp))
                    TriIds.Id3 = CUInt(NewLst.BinarySearch(NewStr.Vertex3.Location, NewCmp))
                    NewTri.Add(TriIds)
                Next
                NewHdr.NumTri = NewTri.Count

                Dim IdxTri As TinSupport.TinTriangle() = NewTri.ToArray
                ' IdxEdg goes to TinEdgeSet as Nothing, and TinEdgeSet runs before WriteTinFile,
                ' which takes the edges next to the triangles and points.
                Dim IdxEdg As TinSupport.TinEdge() = Nothing

                ComSurFileIO.TinEdgeSet(NewHdr, IdxEdg, IdxTri)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Tin Surface Data ... Done.", True)
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Writing Tin Export File ...", False)

                ' OutOpt is passed unchanged to the writer, and the writer's Boolean becomes the
                ' return value.
                RetVal = ComSurFileIO.WriteTinFile(FilNam, OutOpt, NewHdr, IdxEdg, IdxTri, NewLst.ToArray, Nothing)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Writing Tin Export File ... Done.", True)

                Trx.Commit()

            End Using

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Assumes SurNam names an existing surface; GetObjectId returns a Null id when it does not.
    ''' </summary>
    Public Function Extents(ByVal SurNam As String) As Extents3d

        Return CType(GetObjectId(SurNam).GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface).GeometricExtents

    End Function

    ''' <summary>
    ''' Classifies a file as "GRID" or "TIN" from its extension, or returns "" when neither import
    ''' filter contains it.
    ''' </summary>
    Public Function FileType(ByVal FilNam As String) As String

        Dim FilTyp As String = ""

        Dim FilExt As String = System.IO.Path.GetExtension(FilNam).ToUpper
        Dim GrdExt As String = SupExtStrings.ExtString(GridSupport.GrdImportFilters()).ToUpper
        Dim TinExt As String = SupExtStrings.ExtString(TinSupport.TinImportFilters()).ToUpper

        ' The test is a substring search of the joined filter text, upper-cased on both sides.
        ' ".xyz" therefore matches if ".XYZ" appears anywhere in the grid filters, and an empty
        ' extension matches the grid text because every string contains "".
        If GrdExt.Contains(FilExt) Then
            FilTyp = "GRID"
        ElseIf TinExt.Contains(FilExt) Then
            FilTyp = "TIN"
        End If

        Return FilTyp

    End Function

    ''' <summary>
    ''' Finds a surface's ObjectId by name, ignoring case; returns ObjectId.Null when none matches
    ''' or the selection fails.
    ''' </summary>
    Public Function GetObjectId(ByVal SurNam As String) As ObjectId

        Dim FndOid As ObjectId = ObjectId.Null

        Dim SelFil As New List(Of TypedValue)

        SelFil.Add(New TypedValue(DxfCode.Start, "BsysCvDbTinSurface"))
        Dim Lclftr As New SelectionFilter(SelFil.ToArray)
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(Lclftr)

        If SelRes.Status = PromptStatus.OK Then

            For Each TinOid As ObjectId In SelRes.Value.GetObjectIds()

                Dim CurTin As Bricscad.Civil.TinSurface
                CurTin = CType(TinOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)

                ' Unnamed surfaces are skipped, and the first match wins. With "Eg" and "EG" both
                ' present, whichever SelectAll lists first is returned.
                If CurTin.Name IsNot Nothing AndAlso CurTin.Name.ToUpper.Equals(SurNam.ToUpper) Then

                    FndOid = CurTin.ObjectId
                    Exit For

                End If

            Next

        End If

        Return FndOid

    End Function

    ''' <summary>
    ''' Lists every surface name in the drawing, each mapped to "TIN".
    ''' </summary>
    Public Function GetNameDict() As Dictionary(Of String, String)

        ' OrdinalIgnoreCase means two surfaces whose names differ only in case share one entry.
        Dim NamDic As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim SelFil As New List(Of TypedValue)

        SelFil.Add(New TypedValue(DxfCode.Start, "BsysCvDbTinSurface"))
        Dim Lclftr As New SelectionFilter(SelFil.ToArray)
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(Lclftr)

        If SelRes.Status = PromptStatus.OK Then

            For Each TinOid As ObjectId In SelRes.Value.GetObjectIds

                Using CurTin As Bricscad.Civil.TinSurface = CType(TinOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)

                    ' A surface with an invalid name is renamed to a date-time key here, so merely
                    ' listing names can write to the drawing.
                    If SupExtStrings.IsInvalid(CurTin.Name) Then
                        CurTin.UpgradeOpen()
                        CurTin.Name = SupExtDateTime.DateTimeKey(Nothing)
                    End If
                    ' The ContainsKey guard keeps a second surface whose name differs only in case
                    ' from throwing on Add; that name is just left out.
                    If Not NamDic.ContainsKey(CurTin.Name) Then NamDic.Add(CurTin.Name, "TIN")

                End Using

            Next

        End If

        ' The copy keeps case-insensitive lookup, so Import, Attach and Rename can test
        ' ContainsKey with any casing.
        Dim FinDic As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each NamKvp As KeyValuePair(Of String, String) In NamDic
            FinDic.Add(NamKvp.Key, NamKvp.Value)
        Next

        Return FinDic

    End Function

    Public Function GetPoints(ByVal SurNam As String) As List(Of Point3d)

        CheckSetCurrent(SurNam)

        Return New List(Of Point3d)

    End Function

    Public Function GetPoints(ByVal SurNam As String, ByVal BoxExt As Extents3d) As List(Of Point3d)

        CheckSetCurrent(SurNam)

        Return New List(Of Point3d)

    End Function

    ''' <summary>
    ''' Builds a dictionary of text values describing the named surface: name, type, description and
    ''' extents with four decimals, plus point, triangle, area, length and slope figures when ExtSta
    ''' is True.
    ''' </summary>
    Public Function GetStatDict(ByVal SurNam As String, _
                                Optional ByVal ExtSta As Boolean = False) As Dictionary(Of String, String)

        Dim StaDic As New Dictionary(Of String, String)

        Dim SelFil As New List(Of TypedValue)

        SelFil.Add(New TypedValue(DxfCode.Start, "BsysCvDbTinSurface"))
        Dim Lclftr As New SelectionFilter(SelFil.ToArray)
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(Lclftr)

        If SelRes.Status = PromptStatus.OK Then

            For Each TinOid As ObjectId In SelRes.Value.GetObjectIds()

                Dim CurSur As Bricscad.Civil.TinSurface = _
                    CType(TinOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)

                ' Names are matched ignoring case, and unnamed surfaces never match.
                If SupExtStrings.IsValid(CurSur.Name) AndAlso CurSur.Name.ToUpper.Equals(SurNam.ToUpper) Then

                    StaDic.Add("SurfaceName", CurSur.Name)
                    StaDic.Add("SurfaceType", "TIN")
                    StaDic.Add("Description", CurSur.Description)
                    StaDic.Add("MinNorthing", CurSur.GeometricExtents.MinPoint.Y.ToString("F4"))
                    StaDic.Add("MinEasting", CurSur.GeometricExtents.MinPoint.X.ToString("F4"))
                    StaDic.Add("MaxEasting", CurSur.GeometricExtents.MaxPoint.X.ToString("F4"))
                    StaDic.Add("MaxNorthing", CurSur.GeometricExtents.MaxPoint.Y.ToString("F4"))
                    StaDic.Add("MinElevation", CurSur.GeometricExtents.MinPoint.Z.ToString("F4"))
                    StaDic.Add("MaxElevation", CurSur.GeometricExtents.MaxPoint.Z.ToString("F4"))

                    If ExtSta Then

                        Dim NumTri As UInteger = 0
                        Dim TotSa2 As Double = 0.0
                        Dim TotSa3 As Double = 0.0
                        Dim LstAr2 As New List(Of Double)
                        Dim LstLen As New List(Of Double)
                        Dim LstSlo As New List(Of Double)
                        Dim LstAr3 As New List(Of Double)
                        ' Each triangle adds its plan and 3D area to the totals and its three side
                        ' lengths to LstLen. An edge shared by two triangles is therefore listed
                        ' twice, which leaves the minimum and maximum lengths unchanged.
                        For Each TriStr As TinSurfaceTriangle In CurSur.Triangles

                            Dim Pnt1 As Point3d = TriStr.Vertex1.Location
                            Dim Pnt2 As Point3d = TriStr.Vertex2.Location
                            Dim Pnt3 As Point3d = TriStr.Vertex3.Location

                            Dim CurTri As New Triangle(Pnt1, Pnt2, Pnt3, 0)
                            TotSa2 += CurTri.Area2D
                            TotSa3 += CurTri.Area3D

                            LstAr2.Add(CurTri.Area2D)
                            LstLen.Add(CurTri.SideAB)
                            LstLen.Add(CurTri.SideBC)
                            LstLen.Add(CurTri.SideCA)
                            LstAr3.Add(CurTri.Area3D)
                            LstSlo.Add(CurTri.Slope)

                            NumTri += 1

                        Next

                        Dim NumPts As UInteger = 0
                        Dim LstElv As New List(Of Double)
                        ' Z values of all vertices feed the median elevation, and the loop also
                        ' counts the points.
                        For Each VtxStr As TinSurfaceVertex In CurSur.Vertices
                            LstElv.Add(VtxStr.Location.Z)
                            NumPts += 1
                        Next

                        StaDic.Add("Number of Points", CStr(NumPts))
                        StaDic.Add("Median Elevation", SupGenDouble.Median(LstElv).ToString("F4"))
                        StaDic.Add("Number of Triangles", CStr(NumTri))
                        StaDic.Add("2D Surface Area", TotSa2.ToString("F4"))
                        StaDic.Add("3D Surface Area", TotSa3.ToString("F4"))
                        StaDic.Add("Maximum Triangle Area", SupGenDouble.Maximum(LstAr2).ToString("F4"))
                        StaDic.Add("Minimum Triangle Area", SupGenDouble.Minimum(LstAr2).ToString("F4"))
                        StaDic.Add("Maximum Triangle Length", SupGenDouble.Maximum(LstLen).ToString("F4"))
                        StaDic.Add("Minimum Triangle Length", SupGenDouble.Minimum(LstLen).ToString("F4"))
                        StaDic.Add("Minimum Slope", SupGenDouble.Minimum(LstSlo).ToString("F4"))
                        StaDic.Add("Maximum Slope", SupGenDouble.Maximum(LstSlo).ToString("F4"))
                        ' The average takes the per-triangle slopes together with the 3D areas in
                        ' the same order. This key ends in a colon, unlike the others, so lookups
                        ' must include it.
                        StaDic.Add("Average Slope:", SupGenDouble.Average(LstSlo, LstAr3).ToString("F4"))

                    End If

                End If

            Next

        End If

        Return StaDic

    End Function

    ''' <summary>
    ''' Loads a linked surface by name and returns its header, points, triangle indices, edges and
    ''' border through the ByRef arguments.
    ''' </summary>
    Public Sub GetTinData(ByVal SurNam As String, _
                          ByRef TinHed As TinSupport.OldHeader, _
                          ByRef TinPts() As Point3d, _
                          ByRef TinTri() As TinSupport.TinTriangle, _
                          ByRef TinEdg() As TinSupport.TinEdge, _
                          ByRef BdrPts() As Point3d)

        ' The key from KeyName picks the loader: a "TIN[" prefix loads the stored TIN, and a
        ' "GRD[" prefix loads the grid and triangulates it. With neither prefix, the outputs come
        ' from a TinSurface that was never loaded.
        Dim KeyStr As String = KeyName(SurNam)

        Dim NewTin As New TinSurface
        If KeyStr.StartsWith("TIN[") Then

            NewTin.LoadTin(KeyStr, False)

        ElseIf KeyStr.StartsWith("GRD[") Then

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Converting Grid to Tin ... ", False)
            Dim NewGrd As New GridSurface
            NewGrd.LoadGrid(KeyStr)
            NewTin.ConvertGrid(NewGrd)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Converting Grid to Tin ... Done.", True)

        End If

        ' All five outputs are overwritten, whatever values they held on entry.
        TinPts = NewTin.Points.ToArray
        TinTri = NewTin.GetTriangleIds.ToArray
        TinEdg = NewTin.GetEdges.ToArray
        BdrPts = NewTin.GetBorder.ToArray

        TinHed = NewTin.GetHeader

        NewTin = Nothing

    End Sub

    ''' <summary>
    ''' Returns the first triangle of the cached surface that contains ChkPnt, or Nothing when there
    ''' is none or the cache was cleared. SurNam does not switch the cache here.
    ''' </summary>
    Public Function GetTriangleAt(ByVal ChkPnt As Point3d, _
                                  ByVal SurNam As String) As Triangle

        Dim SurTri As Triangle = Nothing

        If CurTin IsNot Nothing Then

            For Each TriStr As TinSurfaceTriangle In CurTin.GetTrianglesAt(ChkPnt)
                SurTri = New Triangle(TriStr.Vertex1.Location, TriStr.Vertex2.Location, TriStr.Vertex3.Location, 0)
                Exit For
            Next

        End If

        Return SurTri

    End Function

    ''' <summary>
    ''' Imports a grid or TIN file as a new drawing surface unless a surface with that name already
    ''' exists.
    ''' </summary>
    Public Function Import(ByVal FilNam As String, _
                           Optional ByVal SurNam As String = "") As Boolean

        Dim TheStatus As Boolean = False

        ' The default name is the upper-cased file name without its extension; "...\ground.xml"
        ' gives GROUND.
        If SurNam = "" Then
            SurNam = System.IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper
        End If

        ' The check ignores case, so GROUND is refused while ground exists, and the error is
        ' echoed instead.
        If Not GetNameDict.ContainsKey(SurNam) Then

            If FileType(FilNam) = "GRID" Then
                TheStatus = ImportGrid(FilNam, SurNam)
            ElseIf FileType(FilNam) = "TIN" Then
                TheStatus = ImportTin(FilNam, SurNam)
            End If

        Else

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Surface Import Error, [" & SurNam & "] Already Exists !!!", True)

        End If

        Return TheStatus

    End Function

    ''' <summary>
    ''' Converts a grid file to a TIN, writes it as XML to a fixed file name in the temp folder,
    ''' imports that, then deletes it.
    ''' </summary>
    Public Function ImportGrid(ByVal FilNam As String, _
                               ByVal SurNam As String) As Boolean

        Dim TheStatus As Boolean = False

        Dim TmpFil As String = System.IO.Path.GetTempPath & "tempfile.xml"

        Dim NewGrd As New GridSurface
        NewGrd.LoadFile(FilNam)

        Dim NewTin As New TinSurface
        NewTin.ConvertGrid(NewGrd)
        NewTin.SaveFile(TmpFil, TinModes.XML)

        NewGrd = Nothing
        ' The result is ImportTin's, that is, whether the number of surfaces in the drawing grew.
        TheStatus = ImportTin(TmpFil, SurNam)

        System.IO.File.Delete(TmpFil)

        Return TheStatus

    End Function

    ''' <summary>
    ''' Imports a TIN file by running the LandXML import command with FilNam as its file argument.
    ''' </summary>
    Public Function ImportTin(ByVal FilNam As String, _
                              ByVal SurNam As String) As Boolean

        Dim TheStatus As Boolean = False

        If SurNam = "" Then
            SurNam = System.IO.Path.GetFileNameWithoutExtension(FilNam).ToUpper
        End If

        ' Success is measured by counting TIN entities before and after the command, so the result
        ' is True only if at least one new surface appeared.
        Dim SurCnt As Integer = SurfaceCount()
        ' With dialogs and echo off, the command takes its file path from the argument list. Both
        ' variables are then set to 1, not restored to their earlier values.
        Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", 0)
        Bricscad.ApplicationServices.Application.SetSystemVariable("FILEDIA", 0)
        Using ComCmd As New ResultBuffer()
            ComCmd.Add(New TypedValue(Teigha.Runtime.LispDataType.Text, "_LANDXMLIMPORT"))
            ComCmd.Add(New TypedValue(Teigha.Runtime.LispDataType.Text, FilNam))
            ComCmd.Add(New TypedValue(Teigha.Runtime.LispDataType.Text, "_N"))
            Bricscad.Global.Editor.Command(ComCmd)
        End Using
        Bricscad.ApplicationServices.Application.SetSystemVariable("FILEDIA", 1)
        Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", 1)

        TheStatus = SurfaceCount() > SurCnt

        Return TheStatus

    End Function

    ''' <summary>
    ''' Counts TIN surface entities in the drawing; a failed or empty selection counts as 0.
    ''' </summary>
    Private Function SurfaceCount() As Integer

        Dim SelFil As New List(Of TypedValue)
        SelFil.Add(New TypedValue(DxfCode.Start, "BsysCvDbTinSurface"))
        Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SelFil.ToArray))
        If SelRes.Status = PromptStatus.OK AndAlso SelRes.Value IsNot Nothing Then
            Return SelRes.Value.Count
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Returns the first point where the line through PriPnt and SecPnt meets the named surface,
    ''' after lengthening the segment so it spans the surface's elevation range.
    ''' </summary>
    Public Function Intersection(ByVal SurNam As String, ByVal PriPnt As Point3d, ByVal SecPnt As Point3d) As Point3d

        Dim IntPnt As New Point3d

        If Not SurNam.Equals(CurNam) Then
            Activate(SurNam)
        End If

        Using NewSeg As New LineSegment3d(PriPnt, SecPnt)

            ' With ElvLim 100..200, a PriPnt Z of 150 gives PriFac = 100/|200-150|*2 = 4, and a
            ' SecPnt Z of 120 gives SecFac = 100/|120-100|*2 = 10. Each end is scaled about the
            ' opposite end in turn, stretching the segment outward.
            Dim PriFac As Double = (ElvLim.Item2 - ElvLim.Item1) / Math.Abs(ElvLim.Item2 - PriPnt.Z) * 2.0
            Dim SecFac As Double = (ElvLim.Item2 - ElvLim.Item1) / Math.Abs(SecPnt.Z - ElvLim.Item1) * 2.0

            ' A Z exactly at the limit makes the divisor zero, giving Infinity or NaN, and that
            ' scaling step is skipped.
            If Not (Double.IsInfinity(PriFac) OrElse Double.IsNaN(PriFac)) Then NewSeg.ScaleBy(PriFac, SecPnt)
            PriPnt = NewSeg.StartPoint

            If Not (Double.IsInfinity(SecFac) OrElse Double.IsNaN(SecFac)) Then NewSeg.ScaleBy(SecFac, PriPnt)
            SecPnt = NewSeg.EndPoint

        End Using

        Dim IntPts As Point3dCollection = New Point3dCollection
        ' The intersection type is passed as 0 and only the first hit is used. With no hit, the
        ' result is the default Point3d at the origin.
        IntPts = CurTin.GetIntersectionsWithLine(PriPnt, SecPnt, CType(0, TinSurfaceIntersectType), False)

        If IntPts IsNot Nothing AndAlso IntPts.Count > 0 Then
            IntPnt = IntPts(0)
        End If

        Return IntPnt

    End Function

    ''' <summary>
    ''' Finds the key for a surface in a named sub-dictionary of the drawing's named objects
    ''' dictionary, or "" when none exists.
    ''' </summary>
    Public Function KeyName(ByVal SurNam As String) As String

        Dim GrdKey As String = ""

        Dim MwkDic As DBDictionary
        MwkDic = CType(SupExtDatabase.ActDbs.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)

        If MwkDic.Contains("MapWorks") Then

            Dim MwkDcm As DBDictionary = CType(MwkDic.GetAt("MapWorks").GetObject(OpenMode.ForRead), DBDictionary)

            For Each MwkEnt As System.Collections.DictionaryEntry In MwkDcm

                Dim SurKey As String = MwkEnt.Key.ToString
                ' Only keys with brackets are considered. "TIN[EG]" yields "EG", which matches
                ' SurNam "eg" because both sides are upper-cased, and the first match ends the
                ' search.
                If SurKey.Contains("[") AndAlso SurKey.Contains("]") Then
                    Dim NamCom As String = SupExtStrings.Extract(SurKey, "[", "]")
                    If SurNam.ToUpper = NamCom.ToUpper Then
                        GrdKey = SurKey
                        Exit For
                    End If
                End If

            Next

        End If

        Return GrdKey

    End Function

    ''' <summary>
    ''' Gathers the raw points of every cloud, grid or TIN file in FilLst into one list, in file
    ''' order.
    ''' </summary>
    Public Function QuickCollect(ByVal FilLst As List(Of String)) As List(Of Point3d)

        Dim AllPnt As New List(Of Point3d)

        Dim FilFnd As Boolean = False
        If FilLst.Count > 0 Then

            For Each CurFil As String In FilLst

                Dim CurExt As String = System.IO.Path.GetExtension(CurFil)

                ' Filters are tried cloud, then grid, then TIN, so the first filter containing the
                ' extension decides the reader. Files matching none are skipped.
                If SupExtStrings.ExtContains(CloudSupport.CldImportFilters, CurExt) Then

                    Using CloFil As New CloudFile
                        CloFil.Import(CurFil, False)
                        AllPnt.AddRange(CloFil.Points(1))
                    End Using

                ElseIf SupExtStrings.ExtContains(GridSupport.GrdImportFilters, CurExt) Then

                    Dim GrdFil As New GridFile
                    GrdFil.Import(CurFil, False)
                    AllPnt.AddRange(GrdFil(1).ToArray)
                    GrdFil = Nothing

                ElseIf SupExtStrings.ExtContains(TinSupport.TinImportFilters, CurExt) Then

                    Dim TinFil As New TinFile
                    TinFil.Import(CurFil, False)
                    AllPnt.AddRange(TinFil.Points.ToArray)
                    TinFil = Nothing

                End If

            Next

        End If

        Return AllPnt

    End Function

    ''' <summary>
    ''' Builds a new TIN surface in model space from the given points under SurNam, without checking
    ''' whether that name is already in use.
    ''' </summary>
    Public Function QuickMakeTin(ByVal PntLst As List(Of Point3d), _
                                 ByVal SurNam As String) As Boolean

        ' Duplicates are purged from the caller's own list before the points are added.
        SupExtPoint3d.PurgeDups(PntLst, False)

        Using Trx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Dim ModSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

            Dim NewSur As New Bricscad.Civil.TinSurface
            NewSur.Name = SurNam
            ' Defaults are set before points and style. The entity is appended to model space and
            ' registered with the transaction before Commit, so it is stored in the drawing.
            NewSur.SetDatabaseDefaults(SupExtDatabase.ActDbs)

            NewSur.AddPoints(SupExtPntCollection.ToCollection(PntLst))
            NewSur.Style = CType(1, TinSurfaceStyle)
            ModSpc.AppendEntity(NewSur)
            Trx.AddNewlyCreatedDBObject(NewSur, True)

            Trx.Commit()

        End Using

        Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "Surfaces")

        ' True is returned whenever no exception escapes.
        Return True

    End Function

    ''' <summary>
    ''' Renames a surface unless NewNam is already taken, ignoring case, so "eg" to "EG" is refused
    ''' because both share one dictionary entry.
    ''' </summary>
    Public Function Rename(ByVal OldNam As String, _
                           ByVal NewNam As String) As Boolean

        Dim ReTest As Boolean = False

        If Not (GetNameDict.ContainsKey(NewNam)) Then

            Dim CurTin As Bricscad.Civil.TinSurface
            CurTin = CType(GetObjectId(OldNam).GetObject(OpenMode.ForWrite), Bricscad.Civil.TinSurface)
            CurTin.Name = NewNam
            ReTest = True

        End If

        Return ReTest

    End Function

    ''' <summary>
    ''' Erases the named surface together with entities tied to it through the update xdata, then
    ''' returns True.
    ''' </summary>
    Public Function Remove(ByVal SurNam As String) As Boolean

        Dim TinOid As ObjectId = GetObjectId(SurNam)

        Dim SurTin As Bricscad.Civil.TinSurface = CType(TinOid.GetObject(OpenMode.ForWrite), Bricscad.Civil.TinSurface)
        ' When the surface carries update xdata, its third value identifies a group; the group's
        ' entities and the group itself are erased along with the surface.
        If SurTin.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing Then
            Dim GrpOid As ObjectId = SupExtObjectId.ObjMix2Oid(CType(SurTin.GetXDataForApplication("DSMW_UPDATE").AsArray()(2), TypedValue).Value)
            Dim UpdGrp As Group = CType(GrpOid.GetObject(OpenMode.ForWrite), Group)
            SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, UpdGrp.GetAllEntityIds)
            UpdGrp.Erase()
        End If
        SurTin.Erase()

        Dim EraLst As New List(Of ObjectId)

        Dim SelFil As New List(Of TypedValue)
        ' Every entity tagged with the same application is then examined; the cast below requires
        ' each one to be a block reference.
        SelFil.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        Dim UpdFtr As New SelectionFilter(SelFil.ToArray)
        Dim UpdRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SelFil.ToArray))
        If UpdRes.Value IsNot Nothing Then

            For Each UpdOid As ObjectId In UpdRes.Value.GetObjectIds
                Dim GotXdt As Boolean = False
                Dim UpdEnt As BlockReference = CType(UpdOid.GetObject(OpenMode.ForRead), BlockReference)
                ' A block is tied to the removed surface when one of its xdata handles equals the
                ' surface's id.
                For Each UpdTyp As TypedValue In UpdEnt.GetXDataForApplication("DSMW_UPDATE")
                    If UpdTyp.TypeCode = DxfCode.ExtendedDataHandle Then
                        If SupExtResultBuffer.HandleEquals(UpdTyp, TinOid) Then
                            GotXdt = True
                        End If
                    End If
                Next

                If GotXdt Then
                    SupExtObjectId.CheckAdd(EraLst, UpdOid)
                Else
                    ' Otherwise it is still erased when its other xdata names the surface under
                    ' SURNAM, compared ignoring case.
                    Dim UpdDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(UpdEnt, "DSMW_XDATA")
                    If UpdDic.ContainsKey("SURNAM") AndAlso _
                       UpdDic("SURNAM").ToUpper = SurNam.ToUpper Then
                        SupExtObjectId.CheckAdd(EraLst, UpdOid)
                    End If
                End If
            Next

            SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, EraLst)
        End If

        Return True

    End Function

    Public Function Samples(ByVal SurNam As String, ByVal PntLst As List(Of Point3d)) As List(Of Point3d)

        Dim SamPts As New List(Of Point3d)

        Return SamPts

    End Function

    ''' <summary>
    ''' Switches CurTin and CurNam like Activate but leaves ElvLim unchanged, so Intersection still
    ''' sees the elevation range of the last surface Activate loaded.
    ''' </summary>
    Private Sub CheckSetCurrent(ByVal SurNam As String)

        If Not SurNam.Equals(CurNam) Then
            Dim TinOid As ObjectId = GetObjectId(SurNam)
            If TinOid.IsValid Then
                CurTin = CType(TinOid.GetObject(OpenMode.ForRead), Bricscad.Civil.TinSurface)
                CurNam = SurNam
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates a background-filled MText label at ConPnt whose content is a field reading the
    ''' label's own insertion point.
    ''' </summary>
    Public Function ConLabGenerate(ByVal ConPnt As Point3d, _
                                   ByVal RotAng As Double, _
                                   Optional ByVal MtxAtt As Integer = 5) As ObjectId

        Dim MtxOid As ObjectId = ObjectId.Null
        Dim DecPnt As Integer = 0
        ' Rounding 12.3456 to 3 places gives "12.346", so DecPnt = 6 - 2 - 1 = 3 and the field
        ' shows three decimals. Only a "." separator is looked for; without one DecPnt stays 0.
        Dim RndVal As Double = Math.Round(ConPnt.Z, 3)
        Dim RndStr As String = RndVal.ToString
        If RndStr.Contains(".") Then
            DecPnt = RndStr.Length - RndStr.IndexOf(".") - 1
        End If

        ' For azimuths over 180 degrees the text turns half a revolution, and attachments 4 and 6
        ' (middle-left and middle-right in AttachmentPoint) swap so the anchor stays on the same
        ' side of the point.
        If SupGenMath.Math2Azimuth(RotAng) > 180.0 Then
            RotAng += Math.PI
            If MtxAtt = 6 Then
                MtxAtt = 4
            ElseIf MtxAtt = 4 Then
                MtxAtt = 6
            End If
        End If

        Dim NewMtx As New MText
        NewMtx.SetDatabaseDefaults()
        NewMtx.TextHeight = SupExtEditor.TextSize(SupExtEditor.ActEdt)
        NewMtx.Location = ConPnt
        NewMtx.Rotation = RotAng
        NewMtx.Attachment = CType(MtxAtt, AttachmentPoint)
        NewMtx.Contents = "???"
        NewMtx.BackgroundFill = True
        NewMtx.BackgroundScaleFactor = 1.4
        NewMtx.UseBackgroundColor = True

        ' The label is appended and registered first because the field below needs its ObjectId.
        SupExtEditor.ActMod.AppendEntity(NewMtx)
        SupExtEditor.ActTrn.AddNewlyCreatedDBObject(NewMtx, True)

        ' The parentheses that ObjectId.ToString puts around the id are stripped so the number
        ' fits the field's object reference.
        Dim RepStr As String = NewMtx.ObjectId.ToString.Replace("(", "")
        RepStr = RepStr.Replace(")", "")
        Dim FldStr As String = "\AcObjProp Object(%<\_ObjId " & RepStr & ">%).InsertionPoint " _
                             & " \f " & SupExtStrings.InQuotes("%lu2%pt4%pr" & DecPnt.ToString, """")

        SupExtText.SetTextAsField(NewMtx, FldStr)

        Return NewMtx.ObjectId

    End Function

    ''' <summary>
    ''' Collects, for each entity carrying AppNam xdata, its integer id from that xdata and its
    ''' points. LayNam, when given, is a comma-separated list of layers that limits which entities
    ''' count.
    ''' </summary>
    Public Function GetTaggedData(ByVal ObjLst As List(Of ObjectId), _
                                  ByVal AppNam As String, _
                                  Optional ByVal LayNam As String = "") As List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        Dim ObjPts As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))

        Dim DsmKey As New List(Of String)
        If SupExtStrings.IsValid(LayNam) Then
            DsmKey.AddRange(LayNam.ToUpper.Split(CChar(",")))
        End If

        Dim ActDbs As Database = SupExtDatabase.ActDbs
        ' Nothing is collected when AppNam is not registered in the drawing.
        If SupExtDatabase.HasAppId(ActDbs, AppNam) Then

            Dim OidLst As New List(Of ObjectId)
            ' A Nothing ObjLst selects every entity tagged with AppNam, but an empty ObjLst
            ' selects none, so the result is empty.
            If ObjLst IsNot Nothing Then
                If ObjLst.Count > 0 Then
                    OidLst.AddRange(ObjLst.ToArray)
                End If
            Else
                Dim SelFil As New List(Of TypedValue)
                SelFil.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppNam))
                Dim DsmFtr As New SelectionFilter(SelFil.ToArray)
                Dim DsmRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(SelFil.ToArray))
                If DsmRes.Value IsNot Nothing Then
                    OidLst.AddRange(DsmRes.Value.GetObjectIds)
                End If
            End If

            For Each RefOid As ObjectId In OidLst

                Dim RndTyp As Short() = Nothing
                Dim ClgVal As Object() = Nothing

                Dim RefEnt As Teigha.DatabaseServices.Entity = CType(RefOid.GetObject(OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                Dim ClgChk As Boolean = True
                If SupExtStrings.IsValid(LayNam) Then
                    ' Layer names are upper-cased on both sides, so "Ground,Road" matches layer
                    ' GROUND.
                    ClgChk = DsmKey.Contains(RefEnt.Layer.ToUpper)
                End If

                If ClgChk Then

                    If SupExtEntity.XdataGet(RefEnt, AppNam, RndTyp, ClgVal) Then

                        Dim CLGPTS As List(Of Point3d) = SupExtEntity.Points(RefEnt, 0.0)
                        ' The second xdata value is the integer id for each entity's point list;
                        ' entities whose xdata cannot be read are skipped.
                        Dim CLGID As Integer = CInt(ClgVal(1))
                        ObjPts.Add(New KeyValuePair(Of Integer, List(Of Point3d))(CLGID, CLGPTS))

                    End If

                End If

            Next

        End If

        Return ObjPts

    End Function

End Module
