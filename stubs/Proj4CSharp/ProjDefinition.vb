' Stand-in for the outside library Proj4CSharp: reading a PROJ.4 definition string into a ProjNET
' coordinate system (by way of a WKT text that ProjNET parses). A definition that already is a WKT
' text (PROJCS[...], GEOGCS[...]) is handed to ProjNET as it is.
' Read: +proj (longlat/latlong/lonlat, utm, tmerc, lcc, aea, merc, sterea, poly, laea, cass, omerc,
' krovak), +zone, +south, +lat_0, +lon_0, +lat_1, +lat_2, +lat_ts, +k/+k_0, +x_0, +y_0, +alpha,
' +gamma, +datum, +ellps, +a, +b, +rf, +f, +R, +towgs84, +units, +to_meter, +pm. Others are ignored.
Imports System.Globalization
Imports ProjNet.CoordinateSystems

Namespace Global.Proj4CSharp

    ''' <summary>
    ''' Turns a PROJ.4 definition into WKT for ProjNET. ReadParameters splits the string into
    ''' +key=value tokens, and ToWkt then works out the datum and ellipsoid in order: a named
    ''' ellipsoid first, then +R or +a, whose +rf, +f or +b override it. It pads a towgs84 shift
    ''' with zeros to seven values and resolves the prime meridian and linear unit. It writes a
    ''' GEOGCS, or a PROJCS whose parameters AddParms adds as name and value pairs. Any other +proj
    ''' value throws an ArgumentException, whereas PROJ.4 itself accepts many more projections.
    ''' </summary>
    Friend Module ProjDefinition

        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ' Ellipsoids: semi-major axis (m) and inverse flattening (0 = sphere).
        Private ReadOnly Ellipsoids As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase) From {
            {"WGS84", {6378137.0, 298.257223563}},
            {"GRS80", {6378137.0, 298.257222101}},
            {"WGS72", {6378135.0, 298.26}},
            {"GRS67", {6378160.0, 298.247167427}},
            {"clrk66", {6378206.4, 294.978698213898}},
            {"clrk80", {6378249.145, 293.4663}},
            {"intl", {6378388.0, 297.0}},
            {"bessel", {6377397.155, 299.1528128}},
            {"krass", {6378245.0, 298.3}},
            {"airy", {6377563.396, 299.3249646}},
            {"mod_airy", {6377340.189, 299.3249646}},
            {"aust_SA", {6378160.0, 298.25}},
            {"helmert", {6378200.0, 298.3}},
            {"sphere", {6370997.0, 0.0}}}

        ' Datums: ellipsoid name and shift to WGS 84. NAD27 takes the mean shift for the
        ' conterminous US in place of its shift grids (some metres off).
        Private ReadOnly Datums As New Dictionary(Of String, Tuple(Of String, String))(StringComparer.OrdinalIgnoreCase) From {
            {"WGS84", Tuple.Create("WGS84", "0,0,0")},
            {"NAD83", Tuple.Create("GRS80", "0,0,0")},
            {"NAD27", Tuple.Create("clrk66", "-8,160,176")},
            {"OSGB36", Tuple.Create("airy", "446.448,-125.157,542.06,0.15,0.247,0.842,-20.489")},
            {"potsdam", Tuple.Create("bessel", "598.1,73.7,418.2,0.202,0.045,-2.455,6.7")},
            {"GGRS87", Tuple.Create("GRS80", "-199.87,74.79,246.62")}}

        ' Linear units: metres per unit.
        Private ReadOnly Units As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"m", 1.0}, {"km", 1000.0}, {"cm", 0.01}, {"mm", 0.001},
            {"ft", 0.3048}, {"us-ft", 1200.0 / 3937.0}, {"yd", 0.9144}, {"us-yd", 3600.0 / 3937.0},
            {"in", 0.0254}, {"us-in", 100.0 / 3937.0}, {"mi", 1609.344}, {"us-mi", 6336000.0 / 3937.0},
            {"link", 0.201168}, {"us-ch", 79200.0 / 3937.0}, {"ch", 20.1168}, {"fath", 1.8288},
            {"kmi", 1852.0}, {"ind-ft", 0.30479841}, {"ind-yd", 0.91439523}}

        Private ReadOnly PrimeMeridians As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"greenwich", 0.0}, {"paris", 2.33722917}, {"lisbon", -9.131906111}, {"rome", 12.45233333},
            {"madrid", -3.687938889}, {"ferro", -17.66666667}, {"bern", 7.439583333}, {"brussels", 4.367975},
            {"oslo", 10.72291667}, {"athens", 23.7163375}, {"stockholm", 18.05827778}}

        Friend Function ToCoordinateSystem(Definition As String) As CoordinateSystem
            Dim DefTxt As String = If(Definition, "").Trim
            If Not DefTxt.StartsWith("+") AndAlso DefTxt.Contains("[") Then
                Return CType(New CoordinateSystemFactory().CreateFromWkt(DefTxt), CoordinateSystem)
            End If
            Return CType(New CoordinateSystemFactory().CreateFromWkt(ToWkt(DefTxt)), CoordinateSystem)
        End Function

        ''' <summary>Reads the +key=value pairs of a PROJ.4 string (keys lower case, flags map to "").</summary>
        Friend Function ReadParameters(Definition As String) As Dictionary(Of String, String)
            Dim ParDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each ParTxt As String In Definition.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim KeyTxt As String = ParTxt.TrimStart("+"c)
                Dim EquPos As Integer = KeyTxt.IndexOf("="c)
                If EquPos > 0 Then
                    ParDic(KeyTxt.Substring(0, EquPos)) = KeyTxt.Substring(EquPos + 1)
                ElseIf KeyTxt.Length > 0 Then
                    ParDic(KeyTxt) = ""
                End If
            Next
            Return ParDic
        End Function

        ''' <summary>Writes the WKT text of a PROJ.4 definition.</summary>
        Friend Function ToWkt(Definition As String) As String
            Dim ParDic = ReadParameters(Definition)
            If Not ParDic.ContainsKey("proj") Then Throw New ArgumentException("No +proj in projection definition: " & Definition)
            Dim PrjNam As String = ParDic("proj").ToLowerInvariant

            ' Datum and ellipsoid
            Dim EllNam As String = "WGS84"
            Dim ShfTxt As String = Nothing
            If ParDic.ContainsKey("datum") Then
                If Not Datums.ContainsKey(ParDic("datum")) Then Throw New ArgumentException("Unknown datum in projection definition: " & Definition)
                EllNam = Datums(ParDic("datum")).Item1
                ShfTxt = Datums(ParDic("datum")).Item2
            End If
            If ParDic.ContainsKey("ellps") Then
                If Not Ellipsoids.ContainsKey(ParDic("ellps")) Then Throw New ArgumentException("Unknown ellipsoid in projection definition: " & Definition)
                EllNam = ParDic("ellps")
            End If
            Dim SemMaj As Double = Ellipsoids(EllNam)(0)
            Dim InvFla As Double = Ellipsoids(EllNam)(1)
            If ParDic.ContainsKey("R") Then
                SemMaj = Num(ParDic("R")) : InvFla = 0.0
            ElseIf ParDic.ContainsKey("a") Then
                SemMaj = Num(ParDic("a"))
                If ParDic.ContainsKey("rf") Then
                    InvFla = Num(ParDic("rf"))
                ElseIf ParDic.ContainsKey("f") Then
                    Dim FlaVal = Num(ParDic("f"))
                    InvFla = If(FlaVal = 0.0, 0.0, 1.0 / FlaVal)
                ElseIf ParDic.ContainsKey("b") Then
                    Dim SemMin = Num(ParDic("b"))
                    InvFla = If(SemMin = SemMaj, 0.0, SemMaj / (SemMaj - SemMin))
                End If
            End If
            If ParDic.ContainsKey("towgs84") Then ShfTxt = ParDic("towgs84")
            Dim ShfVal As New List(Of Double)
            If ShfTxt IsNot Nothing Then
                For Each ValTxt In ShfTxt.Split(","c)
                    ShfVal.Add(Num(ValTxt))
                Next
                Do While ShfVal.Count < 7 : ShfVal.Add(0.0) : Loop
            End If

            Dim PrmMer As Double = 0.0
            If ParDic.ContainsKey("pm") Then
                If PrimeMeridians.ContainsKey(ParDic("pm")) Then PrmMer = PrimeMeridians(ParDic("pm")) Else PrmMer = Num(ParDic("pm"))
            End If

            Dim DatWkt As String = "DATUM[""D_" & EllNam & """,SPHEROID[""" & EllNam & """," & Txt(SemMaj) & "," & Txt(InvFla) & "]"
            If ShfVal.Count > 0 Then DatWkt &= ",TOWGS84[" & String.Join(",", ShfVal.Take(7).Select(Function(V) Txt(V))) & "]"
            DatWkt &= "]"
            Dim GeoWkt As String = "GEOGCS[""GCS_" & EllNam & """," & DatWkt & ",PRIMEM[""pm""," & Txt(PrmMer) & "],UNIT[""degree"",0.0174532925199433]]"

            If PrjNam = "longlat" OrElse PrjNam = "latlong" OrElse PrjNam = "lonlat" OrElse PrjNam = "latlon" Then Return GeoWkt

            ' Linear unit: false easting/northing are metres in PROJ.4 but units of the system in WKT.
            Dim UniNam As String = "metre"
            Dim UniFac As Double = 1.0
            If ParDic.ContainsKey("to_meter") Then
                UniNam = "unit" : UniFac = Num(ParDic("to_meter"))
            ElseIf ParDic.ContainsKey("units") Then
                If Not Units.ContainsKey(ParDic("units")) Then Throw New ArgumentException("Unknown units in projection definition: " & Definition)
                UniNam = ParDic("units") : UniFac = Units(ParDic("units"))
            End If

            Dim Lat0 = Num(ParDic, "lat_0"), Lon0 = Num(ParDic, "lon_0")
            Dim FalEas = Num(ParDic, "x_0") / UniFac, FalNor = Num(ParDic, "y_0") / UniFac
            Dim SclFac = If(ParDic.ContainsKey("k_0"), Num(ParDic("k_0")), If(ParDic.ContainsKey("k"), Num(ParDic("k")), 1.0))
            Dim PrmLst As New List(Of KeyValuePair(Of String, Double))
            Dim PrjCls As String

            Select Case PrjNam
                Case "utm"
                    ' A missing +zone gives zone 0 here, so the central meridian is -183, and
                    ' zones outside 1 to 60 pass unchecked. PROJ.4 instead takes the zone nearest
                    ' +lon_0 when +zone is absent and rejects an invalid zone number.
                    Dim ZonVal As Integer = CInt(Num(ParDic, "zone"))
                    PrjCls = "Transverse_Mercator"
                    Lat0 = 0.0 : Lon0 = ZonVal * 6 - 183 : SclFac = 0.9996
                    FalEas = 500000.0 / UniFac
                    FalNor = If(ParDic.ContainsKey("south"), 10000000.0 / UniFac, 0.0)
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0, "scale_factor", SclFac)
                Case "tmerc"
                    PrjCls = "Transverse_Mercator"
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0, "scale_factor", SclFac)
                Case "lcc"
                    PrjCls = "Lambert_Conformal_Conic_2SP"
                    Dim Lat1 = Num(ParDic, "lat_1")
                    Dim Lat2 = If(ParDic.ContainsKey("lat_2"), Num(ParDic("lat_2")), Lat1)
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0, "standard_parallel_1", Lat1, "standard_parallel_2", Lat2)
                Case "aea"
                    PrjCls = "Albers_Conic_Equal_Area"
                    Dim Lat1 = Num(ParDic, "lat_1")
                    Dim Lat2 = If(ParDic.ContainsKey("lat_2"), Num(ParDic("lat_2")), Lat1)
                    AddParms(PrmLst, "latitude_of_center", Lat0, "longitude_of_center", Lon0, "standard_parallel_1", Lat1, "standard_parallel_2", Lat2)
                Case "merc"
                    If ParDic.ContainsKey("lat_ts") Then
                        PrjCls = "Mercator_2SP"
                        AddParms(PrmLst, "standard_parallel_1", Num(ParDic("lat_ts")), "central_meridian", Lon0)
                    Else
                        PrjCls = "Mercator_1SP"
                        AddParms(PrmLst, "latitude_of_origin", 0.0, "central_meridian", Lon0, "scale_factor", SclFac)
                    End If
                Case "sterea"
                    PrjCls = "Oblique_Stereographic"
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0, "scale_factor", SclFac)
                Case "poly"
                    PrjCls = "Polyconic"
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0)
                Case "laea"
                    PrjCls = "Lambert_Azimuthal_Equal_Area"
                    AddParms(PrmLst, "latitude_of_center", Lat0, "longitude_of_center", Lon0)
                Case "cass"
                    PrjCls = "Cassini_Soldner"
                    AddParms(PrmLst, "latitude_of_origin", Lat0, "central_meridian", Lon0)
                Case "omerc"
                    PrjCls = "Hotine_Oblique_Mercator"
                    Dim Alpha = Num(ParDic, "alpha")
                    Dim Gamma = If(ParDic.ContainsKey("gamma"), Num(ParDic("gamma")), Alpha)
                    AddParms(PrmLst, "latitude_of_center", Lat0, "longitude_of_center", If(ParDic.ContainsKey("lonc"), Num(ParDic("lonc")), Lon0),
                             "azimuth", Alpha, "rectified_grid_angle", Gamma, "scale_factor", SclFac)
                Case "krovak"
                    PrjCls = "Krovak"
                    AddParms(PrmLst, "latitude_of_center", If(ParDic.ContainsKey("lat_0"), Lat0, 49.5), "longitude_of_center", If(ParDic.ContainsKey("lon_0"), Lon0, 24.83333333333333),
                             "azimuth", If(ParDic.ContainsKey("alpha"), Num(ParDic("alpha")), 30.28813972222222), "pseudo_standard_parallel_1", 78.5,
                             "scale_factor", If(ParDic.ContainsKey("k") OrElse ParDic.ContainsKey("k_0"), SclFac, 0.9999))
                Case Else
                    Throw New ArgumentException("Projection not supported: " & Definition)
            End Select
            AddParms(PrmLst, "false_easting", FalEas, "false_northing", FalNor)

            Dim PrjWkt As New Text.StringBuilder
            PrjWkt.Append("PROJCS[""" & PrjNam & """," & GeoWkt & ",PROJECTION[""" & PrjCls & """]")
            For Each PrmItm In PrmLst
                PrjWkt.Append(",PARAMETER[""" & PrmItm.Key & """," & Txt(PrmItm.Value) & "]")
            Next
            PrjWkt.Append(",UNIT[""" & UniNam & """," & Txt(UniFac) & "]]")
            Return PrjWkt.ToString
        End Function

        Private Sub AddParms(PrmLst As List(Of KeyValuePair(Of String, Double)), ParamArray NamVal As Object())
            For Idx As Integer = 0 To NamVal.Length - 2 Step 2
                PrmLst.Add(New KeyValuePair(Of String, Double)(CStr(NamVal(Idx)), CDbl(NamVal(Idx + 1))))
            Next
        End Sub

        Private Function Num(ParDic As Dictionary(Of String, String), KeyNam As String) As Double
            Return If(ParDic.ContainsKey(KeyNam), Num(ParDic(KeyNam)), 0.0)
        End Function

        ''' <summary>A number of a definition; angles may be written d/'/" with a N/S/E/W letter (e.g. 120d30'W).</summary>
        Private Function Num(ValTxt As String) As Double
            Dim NumTxt As String = ValTxt.Trim
            Dim SgnVal As Double = 1.0
            If NumTxt.Length > 0 AndAlso "NSEWnsew".Contains(NumTxt.Substring(NumTxt.Length - 1)) Then
                If "SWsw".Contains(NumTxt.Substring(NumTxt.Length - 1)) Then SgnVal = -1.0
                NumTxt = NumTxt.Substring(0, NumTxt.Length - 1)
            End If
            If NumTxt.Contains("d"c) OrElse NumTxt.Contains("D"c) Then
                Dim PrtArr = NumTxt.Split({"d"c, "D"c, "'"c, """"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim DegVal = Double.Parse(PrtArr(0), Inv)
                Dim AbsVal = Math.Abs(DegVal)
                If PrtArr.Length > 1 Then AbsVal += Double.Parse(PrtArr(1), Inv) / 60.0
                If PrtArr.Length > 2 Then AbsVal += Double.Parse(PrtArr(2), Inv) / 3600.0
                Return SgnVal * If(DegVal < 0 OrElse PrtArr(0).StartsWith("-"), -AbsVal, AbsVal)
            End If
            Return SgnVal * Double.Parse(NumTxt, Inv)
        End Function

        Private Function Txt(Val As Double) As String
            Return Val.ToString("R", Inv)
        End Function

    End Module

End Namespace
