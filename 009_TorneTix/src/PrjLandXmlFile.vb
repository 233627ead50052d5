' Reprojects a LandXML file from a source coordinate system to a target system and saves the
' result as a new file. The user picks the two systems by code and the two file paths, and each
' code's Validated handler looks up the system details into SrcDet or TarDet. Accept_Click loads
' the source XML and rewrites the Units element when the unit codes differ. It then drops the
' CoordinateSystem element, restamps the Application element, and walks the Alignments, CgPoints,
' Parcels and Surfaces groups. Along the way it passes every plan point through a ProjectX
' instance and multiplies lengths, stations, radii and elevation attributes by that instance's
' unit scale. The two system codes are saved to the registry when the form closes and restored and
' revalidated when it loads.
#Region "Imports statements"

Imports System.IO
Imports System.Text
Imports System.Xml

Imports Teigha.Geometry

#End Region

Public Class PrjLandXmlFile

#Region "Globals"

    ''' <summary>
    ''' Starts True and is cleared by MainForm_Load only after the stored codes have been restored
    ''' and validated.
    ''' </summary>
    Private IsInit As Boolean = True

    ''' <summary>
    ''' Used both as the registry key under which the two system codes are stored and restored and
    ''' as the help topic key passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "PrjXmlFil"

    ''' <summary>
    ''' Replaced each time SrcCod_Validated or TarCod_Validated succeeds; Accept_Click compares the
    ''' UniVal fields of the two records to decide whether the Units element is rewritten.
    ''' </summary>
    Private SrcDet As New Project.PrjDatRec
    Private TarDet As New Project.PrjDatRec

#End Region

#Region "Form Controls Events"

    ''' <summary>
    ''' Checks both file paths and shows a message for whichever is missing, source first. It then
    ''' edits the loaded XmlDocument in place and saves it to the target path. No element is read
    ''' back after it has been written, so the order of the group passes does not change the result.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If IsValid(SrcFil.Text) Then
            If IsValid(TarFil.Text) Then
                ' Start time for the elapsed seconds echoed once the file has been saved.
                Dim strt As Date = Now()

                ' DoEvents lets the progress message appear before the long synchronous pass
                ' starts.
                EchoString(ActEdt, "DS> Processing LandXML File ... ", False) : DoEvents()

                Using trn As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction()
                    ' Built from the two code boxes; every point transform and the unit factor
                    ' come from this one instance, and it is disposed only after the document has
                    ' been saved.
                    Using pjx As New ProjectX(SrcCod.Text, TarCod.Text)

                        ' Multiplied into every length, station, radius and elevation value
                        ' rewritten below; when it equals 1.0, the profile pass is skipped
                        ' entirely.
                        Dim unt As Double = pjx.UnitScale()

                        Dim doc As New XmlDocument

                        ' Load the LandXML file ..
                        doc.Load(SrcFil.Text)

                        ' Normalize the XML file ..
                        doc.Normalize()

                        ' Get the DocumentElement
                        Dim elx As XmlElement = doc.DocumentElement

                        ' Create an XmlNamespaceManager to resolve the default namespace.
                        Dim nsmng As New XmlNamespaceManager(doc.NameTable)
                        ' LandXML elements sit in the root's default namespace, and an unprefixed
                        ' XPath name would match only elements with no namespace. That is why the
                        ' root URI is bound to "lx" and every query uses lx:. nsuri is reused so
                        ' the new Units child is created in that same namespace.
                        Dim nsuri As String = doc.DocumentElement.NamespaceURI
                        nsmng.AddNamespace("lx", doc.DocumentElement.NamespaceURI)

                        ' Remove the Units node ..
                        If Not SrcDet.UniVal.Equals(TarDet.UniVal) Then
                            ' Only the first Units element in the document is used, and only its
                            ' first child is replaced; for a UniVal other than 2 or 6 the old
                            ' child is removed and nothing is appended.
                            Dim uni As XmlNode = doc.SelectSingleNode(".//lx:Units", nsmng)

                            ' Remove the existing Units element ..
                            uni.RemoveChild(uni.FirstChild)

                            ' Create a new Units element ..
                            Select Case TarDet.UniVal
                                ' Code 2 is the value the validators label FOOT, so it gets the
                                ' Imperial set of unit names.
                                Case 2

                                    Dim xLund As XmlElement = doc.CreateElement("Imperial", nsuri)
                                    xLund.SetAttribute("linearUnit", "foot")
                                    xLund.SetAttribute("areaUnit", "squareFoot")
                                    xLund.SetAttribute("volumeUnit", "cubicYard")
                                    xLund.SetAttribute("angularUnit", "decimal degrees")
                                    uni.AppendChild(xLund)

                                ' Code 6 is the value the validators label METER, so it gets the
                                ' Metric set of unit names.
                                Case 6

                                    Dim xLund As XmlElement = doc.CreateElement("Metric", nsuri)
                                    xLund.SetAttribute("linearUnit", "meter")
                                    xLund.SetAttribute("areaUnit", "squareMeter")
                                    xLund.SetAttribute("volumeUnit", "cubicMeter")
                                    xLund.SetAttribute("angularUnit", "decimal degrees")
                                    uni.AppendChild(xLund)

                            End Select
                        End If

                        ' Remove the CoordinateSystem element .. 
                        Dim crs As XmlNode = doc.SelectSingleNode(".//lx:CoordinateSystem", nsmng)
                        ' The element is removed from the root, so the saved file carries no
                        ' coordinate system description taken from the source.
                        If crs IsNot Nothing Then elx.RemoveChild(crs)

                        ' Takes the first Application element anywhere in the document; each named
                        ' attribute must already exist on it, because the code only sets their
                        ' text and never adds attributes.
                        Dim apn As XmlNode = doc.GetElementsByTagName("Application")(0)
                        apn.Attributes("name").InnerText = My.Application.Info.ProductName
                        apn.Attributes("desc").InnerText = My.Application.Info.Description
                        apn.Attributes("version").InnerText() = My.Application.Info.Version.ToString()
                        apn.Attributes("manufacturer").InnerText() = My.Application.Info.CompanyName
                        apn.Attributes("manufacturerURL").InnerText() = "www.vendor.example"
                        ' The time stamp is the last write time of the assembly's DLL in the
                        ' application folder, converted to text by Visual Basic's implicit Date to
                        ' String conversion.
                        apn.Attributes("timeStamp").InnerText() = File.GetLastWriteTime(My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".dll")

                        Dim objLst As XmlNodeList

                        ' Process the CoordGeom nodes in the Alignments group ...
                        objLst = elx.SelectNodes(".//lx:Alignments", nsmng)
                        ' Every Alignment under every Alignments group is handled in turn: first
                        ' its attributes, then its first CoordGeom, then its profile.
                        For Each objNod As XmlNode In objLst
                            Dim algLst As XmlNodeList = objNod.SelectNodes(".//lx:Alignment", nsmng)
                            For Each algNod As XmlNode In algLst

                                ' Adjust the length and staStart values for unit change
                                algNod.Attributes("length").InnerText = CDbl(algNod.Attributes("length").InnerText) * unt
                                algNod.Attributes("staStart").InnerText = CDbl(algNod.Attributes("staStart").InnerText) * unt

                                ' Only the first CoordGeom under the alignment is read; child
                                ' elements other than Line and Curve pass through unchanged.
                                Dim kidLst As XmlNodeList = algNod.SelectSingleNode(".//lx:CoordGeom", nsmng).ChildNodes
                                For Each objChl As XmlNode In kidLst
                                    Select Case objChl.Name
                                        Case "Line"
                                            ' Bearing and length are removed rather than
                                            ' recomputed, so no value measured in the source
                                            ' system stays beside the new end points.
                                            objChl.Attributes.RemoveNamedItem("dir")
                                            objChl.Attributes.RemoveNamedItem("length")

                                            Dim xStr As XmlNode = objChl("Start")
                                            ' Start and End text is parsed with the "NEZ" order
                                            ' argument, and each point is passed to TransformPoint
                                            ' before it is written back.
                                            Dim pt1 As Point3d = Str2P3D(xStr.InnerText, "NEZ")

                                            Dim xEnd As XmlElement = objChl("End")
                                            Dim pt2 As Point3d = Str2P3D(xEnd.InnerText, "NEZ")

                                            pjx.TransformPoint(pt1)
                                            pjx.TransformPoint(pt2)

                                            ' Y is written before X, the same order the breakline
                                            ' code below uses, where the first token of a point is
                                            ' stored in Y and written first.
                                            xStr.InnerText = String.Format("{0} {1}", pt1.Y, pt1.X)
                                            xEnd.InnerText = String.Format("{0} {1}", pt2.Y, pt2.X)

                                        Case "Curve"
                                            ' Every derived curve value is dropped; only the
                                            ' radius is kept, scaled, and the geometry is carried
                                            ' by the Start, Center and End points.
                                            objChl.Attributes.RemoveNamedItem("chord")
                                            objChl.Attributes.RemoveNamedItem("delta")
                                            objChl.Attributes.RemoveNamedItem("dirEnd")
                                            objChl.Attributes.RemoveNamedItem("dirStart")
                                            objChl.Attributes.RemoveNamedItem("external")
                                            objChl.Attributes.RemoveNamedItem("length")
                                            objChl.Attributes.RemoveNamedItem("midOrd")
                                            objChl.Attributes.RemoveNamedItem("tangent")

                                            ' Radius scales linearly: 50 with unt at 2 becomes
                                            ' 100.
                                            objChl.Attributes("radius").Value = CDbl(objChl.Attributes("radius").Value) * unt

                                            Dim xStr As XmlNode = objChl("Start")
                                            Dim pt1 As Point3d = Str2P3D(xStr.InnerText, "NEZ")

                                            Dim xCnt As XmlNode = objChl("Center")
                                            Dim pt2 As Point3d = Str2P3D(xCnt.InnerText, "NEZ")

                                            Dim xEnd As XmlElement = objChl("End")
                                            Dim pt3 As Point3d = Str2P3D(xEnd.InnerText, "NEZ")

                                            pjx.TransformPoint(pt1)
                                            pjx.TransformPoint(pt2)
                                            pjx.TransformPoint(pt3)

                                            xStr.InnerText = String.Format("{0} {1}", pt1.Y, pt1.X)
                                            xCnt.InnerText = String.Format("{0} {1}", pt2.Y, pt2.X)
                                            xEnd.InnerText = String.Format("{0} {1}", pt3.Y, pt3.X)

                                            ' Clean the PI element ..
                                            If objChl.LastChild.Name = "PI" Then objChl.RemoveChild(objChl.LastChild)

                                    End Select
                                Next

                                ' Process Profile node if under a different modulus
                                Dim prfLst As XmlNode = algNod.SelectSingleNode(".//lx:Profile", nsmng)
                                ' prfLst is the first Profile element under this alignment, not a
                                ' list; the Equals test is exact, so any factor other than exactly
                                ' 1.0 triggers the pass.
                                If Not unt.Equals(1.0) AndAlso prfLst IsNot Nothing Then
                                    ' Profiles hold station and elevation, not plan coordinates,
                                    ' so the projection does not touch them. They need rewriting
                                    ' only when the units change, and LandXML lets an alignment
                                    ' have none.
                                    For Each prfNod As XmlNode In prfLst.ChildNodes
                                        Select Case prfNod.Name
                                            Case "ProfSurf"
                                                Dim profStr As New StringBuilder
                                                ' The point list alternates station and elevation,
                                                ' and both are multiplied by unt: "100 5 200 6" with
                                                ' unt at 2 becomes "200 10 400 12".
                                                Dim profNod As XmlNode = prfNod.SelectSingleNode(".//lx:PntList2D", nsmng)
                                                Dim prfLst1 As New List(Of String)(profNod.InnerText.Split(" "))
                                                ' The token count divided by 2 gives the number of
                                                ' pairs: four tokens give two iterations, reading
                                                ' indexes 0 and 1, then 2 and 3.
                                                For inx As Integer = 1 To prfLst1.Count / 2
                                                    Dim sta As Double = ToDouble(prfLst1.Item(inx * 2 - 2)) * unt
                                                    Dim elv As Double = ToDouble(prfLst1.Item(inx * 2 - 1)) * unt

                                                    If profStr.Length > 0 Then profStr.Append(" ")
                                                    profStr.Append(String.Format("{0} {1}", sta, elv))
                                                Next
                                                profNod.InnerText = profStr.ToString

                                            Case "ProfAlign"
                                                For Each aliNod As XmlNode In prfNod.ChildNodes
                                                    Select Case aliNod.Name
                                                        Case "ParaCurve"
                                                            ' The curve length is scaled, and the text is
                                                            ' rebuilt from its first two tokens only, each
                                                            ' multiplied by unt; any further tokens are dropped.
                                                            aliNod.Attributes("length").Value = CDbl(aliNod.Attributes("length").Value) * unt
                                                            Dim prfLst1 As New List(Of String)(aliNod.InnerText.Split(" "))
                                                            Dim xCrds As Double = ToDouble(prfLst1.Item(0)) * unt
                                                            Dim yCrds As Double = ToDouble(prfLst1.Item(1)) * unt
                                                            aliNod.InnerText = xCrds.ToString & " " & yCrds.ToString

                                                        ' A PVI holds a station and an elevation, and both
                                                        ' are scaled the same way as the ParaCurve text.
                                                        Case "PVI"
                                                            Dim prfLst1 As New List(Of String)(aliNod.InnerText.Split(" "))
                                                            Dim xCrds As Double = ToDouble(prfLst1.Item(0)) * unt
                                                            Dim yCrds As Double = ToDouble(prfLst1.Item(1)) * unt
                                                            aliNod.InnerText = xCrds.ToString & " " & yCrds.ToString

                                                    End Select
                                                Next

                                        End Select
                                    Next

                                End If
                            Next
                        Next

                        ' Process the CgPoints group ...
                        objLst = elx.SelectNodes(".//lx:CgPoints", nsmng)
                        ' Every CgPoint below each CgPoints group is reprojected in place and
                        ' always written back with three values, Y, X and Z.
                        For Each objNod As XmlNode In objLst
                            Dim ptsLst As XmlNodeList = objNod.SelectNodes(".//lx:CgPoint", nsmng)
                            For Each objChl As XmlNode In ptsLst
                                Dim xStr As XmlNode = objChl
                                Dim pt As Point3d = Str2P3D(xStr.InnerText, "NEZ")
                                pjx.TransformPoint(pt)
                                xStr.InnerText = String.Format("{0} {1} {2}", pt.Y, pt.X, pt.Z)
                            Next
                        Next

                        ' Process the Parcel group 
                        objLst = elx.SelectNodes(".//lx:Parcels", nsmng)
                        ' Parcels get the same Line and Curve treatment as alignments, but without
                        ' station, length or profile handling.
                        For Each objNod As XmlNode In objLst
                            Dim parLst As XmlNodeList = objNod.SelectNodes(".//lx:Parcel", nsmng)
                            For Each parNod As XmlNode In parLst

                                ' Clear the "area" attribute
                                parNod.Attributes.RemoveNamedItem("area")

                                ' Only the first CoordGeom under the parcel is read, and its
                                ' children are handled exactly as in the alignment pass.
                                Dim kidLst As XmlNodeList = parNod.SelectSingleNode(".//lx:CoordGeom", nsmng).ChildNodes
                                For Each objChl As XmlNode In kidLst
                                    Select Case objChl.Name
                                        Case "Line"
                                            objChl.Attributes.RemoveNamedItem("dir")
                                            objChl.Attributes.RemoveNamedItem("length")

                                            Dim xStr As XmlNode = objChl("Start")
                                            Dim pt1 As Point3d = Str2P3D(xStr.InnerText, "NEZ")

                                            Dim xEnd As XmlElement = objChl("End")
                                            Dim pt2 As Point3d = Str2P3D(xEnd.InnerText, "NEZ")

                                            pjx.TransformPoint(pt1)
                                            pjx.TransformPoint(pt2)

                                            xStr.InnerText = String.Format("{0} {1}", pt1.Y, pt1.X)
                                            xEnd.InnerText = String.Format("{0} {1}", pt2.Y, pt2.X)

                                        Case "Curve"
                                            objChl.Attributes.RemoveNamedItem("chord")
                                            objChl.Attributes.RemoveNamedItem("delta")
                                            objChl.Attributes.RemoveNamedItem("dirEnd")
                                            objChl.Attributes.RemoveNamedItem("dirStart")
                                            objChl.Attributes.RemoveNamedItem("external")
                                            objChl.Attributes.RemoveNamedItem("length")
                                            objChl.Attributes.RemoveNamedItem("midOrd")
                                            objChl.Attributes.RemoveNamedItem("tangent")

                                            ' Radius scales by unt, as in the alignment pass: 50
                                            ' with unt at 2 becomes 100.
                                            objChl.Attributes("radius").Value = CDbl(objChl.Attributes("radius").Value) * unt

                                            Dim xStr As XmlNode = objChl("Start")
                                            Dim pt1 As Point3d = Str2P3D(xStr.InnerText, "NEZ")

                                            Dim xCnt As XmlNode = objChl("Center")
                                            Dim pt2 As Point3d = Str2P3D(xCnt.InnerText, "NEZ")

                                            Dim xEnd As XmlElement = objChl("End")
                                            Dim pt3 As Point3d = Str2P3D(xEnd.InnerText, "NEZ")

                                            pjx.TransformPoint(pt1)
                                            pjx.TransformPoint(pt2)
                                            pjx.TransformPoint(pt3)

                                            xStr.InnerText = String.Format("{0} {1}", pt1.Y, pt1.X)
                                            xCnt.InnerText = String.Format("{0} {1}", pt2.Y, pt2.X)
                                            xEnd.InnerText = String.Format("{0} {1}", pt3.Y, pt3.X)

                                            ' Clean the PI element ..
                                            If objChl.LastChild.Name = "PI" Then objChl.RemoveChild(objChl.LastChild)

                                    End Select
                                Next
                            Next
                        Next

                        ' Process the Surfaces grounp ..
                        objLst = elx.SelectNodes(".//lx:Surfaces", nsmng)
                        ' Each surface gets four passes in turn: Definition points, Breaklines,
                        ' Boundaries and Contours, each skipped when its element is absent.
                        For Each objNod As XmlNode In objLst
                            Dim srfLst As XmlNodeList = objNod.SelectNodes(".//lx:Surface", nsmng)
                            For Each srfNod As XmlNode In srfLst

                                ' The extremes are seeded at the opposite ends of the Double
                                ' range, so the first point processed sets both of them.
                                Dim pntMin As Double = Double.MaxValue
                                Dim pntMax As Double = Double.MinValue

                                ' Process the Definition group of the surface ...
                                Dim defMem As XmlNode = srfNod.SelectSingleNode(".//lx:Definition", nsmng)

                                ' Plan and surface areas would no longer match the reprojected
                                ' points, so both attributes are removed.
                                defMem.Attributes.RemoveNamedItem("area2DSurf")
                                defMem.Attributes.RemoveNamedItem("area3DSurf")

                                ' Process the Pnts collection ..
                                Dim defPts As XmlNode = defMem.SelectSingleNode(".//lx:Pnts", nsmng)
                                If defPts IsNot Nothing Then
                                    ' Enumerating an XmlNode yields its child nodes, so each point
                                    ' element under Pnts is parsed, transformed and rewritten as Y
                                    ' X Z.
                                    For Each defPnt As XmlNode In defPts
                                        Dim pt As Point3d = Str2P3D(defPnt.InnerText, "NEZ")
                                        pjx.TransformPoint(pt)
                                        defPnt.InnerText = String.Format("{0} {1} {2}", pt.Y, pt.X, pt.Z)

                                        ' The extremes are taken from the Z of the point after it
                                        ' has been passed to TransformPoint, not from the source
                                        ' text.
                                        pntMin = Math.Min(pntMin, pt.Z)
                                        pntMax = Math.Max(pntMax, pt.Z)
                                    Next

                                    ' Write the min/max
                                    defMem.Attributes("elevMin").InnerText = pntMin.ToString
                                    ' elevMin and elevMax must already exist on Definition,
                                    ' because only their text is set.
                                    defMem.Attributes("elevMax").InnerText = pntMax.ToString
                                End If

                                ' Process the Breaklines collection ..
                                Dim brkMem As XmlNode = srfNod.SelectSingleNode(".//lx:Breaklines", nsmng)
                                If brkMem IsNot Nothing Then

                                    ' Each child of Breaklines is one breakline, and its first
                                    ' PntList3D is rebuilt point by point.
                                    For Each brkNod As XmlNode In brkMem

                                        Dim pntStr As New StringBuilder
                                        Dim ptList As XmlNode = brkNod.SelectSingleNode(".//lx:PntList3D", nsmng)
                                        Dim azoLst As New List(Of String)(ptList.InnerText.Split(" "))
                                        ' Points come in triples, and the loop bound is converted
                                        ' to Integer: six tokens give (6 + 1) / 3 = 2.33, which
                                        ' becomes two iterations over indexes 0–2 and 3–5.
                                        For inx As Integer = 1 To (azoLst.Count + 1) / 3
                                            Dim ptX As Double = ToDouble(azoLst.Item(inx * 3 - 3))
                                            Dim ptY As Double = ToDouble(azoLst.Item(inx * 3 - 2))
                                            Dim ptA As Double = ToDouble(azoLst.Item(inx * 3 - 1))

                                            ' The first token goes into Y and Y is written first,
                                            ' so each point keeps its token order through the
                                            ' transform.
                                            Dim pta1 As New Point3d(ptY, ptX, ptA)
                                            pjx.TransformPoint(pta1)

                                            If pntStr.Length > 0 Then pntStr.Append(" ")
                                            pntStr.Append(String.Format("{0} {1} {2}", pta1.Y, pta1.X, pta1.Z))
                                        Next
                                        ptList.InnerText = pntStr.ToString

                                        ' Feature is optional in a breakline.
                                        Dim astNod As XmlNode = brkNod.SelectSingleNode(".//lx:Feature", nsmng)
                                        If astNod IsNot Nothing Then
                                            ' Every attribute named value on every child of the
                                            ' Feature is scaled by unt; other attributes are left
                                            ' unchanged.
                                            For Each asoNod As XmlNode In astNod.ChildNodes
                                                For Each asoAtt As XmlAttribute In asoNod.Attributes
                                                    If asoAtt.Name = "value" Then asoAtt.Value = CDbl(asoAtt.Value) * unt
                                                Next
                                            Next
                                        End If

                                    Next
                                End If

                                ' Process the Boundaries collection ..
                                Dim bndMem As XmlNode = srfNod.SelectSingleNode(".//lx:Boundaries", nsmng)
                                If bndMem IsNot Nothing Then

                                    ' Each boundary's first PntList3D is rebuilt exactly like a
                                    ' breakline's list; boundaries carry no Feature handling.
                                    For Each bndNod As XmlNode In bndMem

                                        Dim pntStr As New StringBuilder
                                        Dim ptList As XmlNode = bndNod.SelectSingleNode(".//lx:PntList3D", nsmng)
                                        Dim azoLst As New List(Of String)(ptList.InnerText.Split(" "))
                                        For inx As Integer = 1 To (azoLst.Count + 1) / 3
                                            Dim ptX As Double = ToDouble(azoLst.Item(inx * 3 - 3))
                                            Dim ptY As Double = ToDouble(azoLst.Item(inx * 3 - 2))
                                            Dim ptA As Double = ToDouble(azoLst.Item(inx * 3 - 1))

                                            Dim pta1 As New Point3d(ptY, ptX, ptA)
                                            pjx.TransformPoint(pta1)

                                            If pntStr.Length > 0 Then pntStr.Append(" ")
                                            pntStr.Append(String.Format("{0} {1} {2}", pta1.Y, pta1.X, pta1.Z))
                                        Next
                                        ptList.InnerText = pntStr.ToString

                                    Next
                                End If

                                ' Process the Contours collection ..
                                Dim ctrMem As XmlNode = srfNod.SelectSingleNode(".//lx:Contours", nsmng)
                                If ctrMem IsNot Nothing Then

                                    For Each ctrNod As XmlNode In ctrMem

                                        Dim pntStr As New StringBuilder
                                        Dim ptList As XmlNode = ctrNod.SelectSingleNode(".//lx:PntList2D", nsmng)
                                        Dim azoLst As New List(Of String)(ptList.InnerText.Split(" "))
                                        ' The contour's elevation lives in this attribute, so it
                                        ' is scaled here, while the point list holds only plan
                                        ' pairs.
                                        ctrNod.Attributes("elev").Value = CDbl(ctrNod.Attributes("elev").Value) * unt

                                        ' Pairs are counted as in the profile pass: six tokens
                                        ' give three points.
                                        For inx As Integer = 1 To azoLst.Count / 2
                                            Dim ptX As Double = ToDouble(azoLst.Item(inx * 2 - 2))
                                            Dim ptY As Double = ToDouble(azoLst.Item(inx * 2 - 1))

                                            ' Z is set to 0.0 only to build a 3D point, and only Y
                                            ' and X are written back to the list.
                                            Dim pta1 As New Point3d(ptY, ptX, 0.0)
                                            pjx.TransformPoint(pta1)

                                            If pntStr.Length > 0 Then pntStr.Append(" ")
                                            pntStr.Append(String.Format("{0} {1}", pta1.Y, pta1.X))
                                        Next
                                        ptList.InnerText = pntStr.ToString

                                    Next
                                End If

                            Next
                        Next

                        ' The edited document goes to the target path, and the source file on disk
                        ' is left unchanged.
                        doc.Save(TarFil.Text)

                    End Using

                    ' The commit runs after the ProjectX instance has been disposed and the file
                    ' has been written.
                    trn.Commit()

                End Using

                ' Elapsed time is shown to four decimal places, for example "DS> Processing
                ' LandXML File ... 1.2345 Seconds".
                EchoString(ActEdt, "DS> Processing LandXML File ... " & Now().Subtract(strt).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()

                ' Closing raises FormClosing, which saves the current system codes.
                Me.Close()

            Else
                MsgBox("No Target File Designated", vbExclamation, Me.Text)
            End If

        Else
            MsgBox("No Source File Designated", vbExclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' Cancel also goes through FormClosing, so the codes in the boxes are saved even when no file
    ''' is processed.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the codes as they stand in the boxes, after any validator has rewritten them, so the
    ''' next load restores the resolved codes.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        RegPutValue("MapWorks", ObjKey, "SrcCod", SrcCod.Text)
        RegPutValue("MapWorks", ObjKey, "TarCod", TarCod.Text)

    End Sub

    ''' <summary>
    ''' This fires for keys pressed in any control because MainForm_Load sets KeyPreview.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Applies the theme, restores the saved codes and revalidates them so the number, unit and
    ''' description fields are filled before the user acts.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If DarkTheme(ActEdt()) Then SetDark(Me)

        ' The "MapWorks " prefix is added to the title only when no debugger is attached.
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' An empty default leaves a code box blank, and its validator then clears the matching
        ' detail fields.
        SrcCod.Text = RegGetValue("MapWorks", ObjKey, "SrcCod", "")
        TarCod.Text = RegGetValue("MapWorks", ObjKey, "TarCod", "")

        ' Setting Text from code does not raise Validated, so the handlers are called directly to
        ' load SrcDet and TarDet.
        Call SrcCod_Validated(Nothing, Nothing)
        Call TarCod_Validated(Nothing, Nothing)

        Me.KeyPreview = True

        IsInit = False

        ' Focus goes to Accept so that Enter runs the conversion once both codes are restored.
        Call Accept.Focus()

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ' Opens help for this form using ObjKey as the topic key.
        ShowHelp(ActEdt, Me.ObjKey)

    End Sub

#End Region

#Region "Selectors"

    ''' <summary>
    ''' A numeric entry is first turned into an alias with FindAliasFromEpsg. The system details are
    ''' then looked up, and on success the code, number and description fields are filled from
    ''' SrcDet. When ValRes is false, SrcDet is still replaced but the display fields keep their
    ''' previous text.
    ''' </summary>
    Private Sub SrcCod_Validated(sender As Object, e As EventArgs) Handles SrcCod.Validated
        If IsValid(SrcCod.Text) Then
            If IsNumeric(SrcCod.Text) Then
                SrcCod.Text = Project.FindAliasFromEpsg(SrcCod.Text)
            End If
            SrcDet = Project.SystemDetails(SrcCod.Text)
            If SrcDet.ValRes Then
                SrcCod.Text = SrcDet.AutCod
                SrcNum.Text = SrcDet.EpsCod
                SrcDes.Text = SrcDet.DesStr
                ' Only systems whose SysTyp is "P" get a unit label; codes 2 and 6 map to FOOT and
                ' METER, and any other code leaves the label text as it was.
                If SrcDet.SysTyp = "P" Then
                    Select Case SrcDet.UniVal
                        Case 2
                            SrcUni.Text = "FOOT"
                        Case 6
                            SrcUni.Text = "METER"
                    End Select
                    ' The unit code is kept in Tag, with 0 when the system type is not "P".
                    SrcUni.Tag = SrcDet.UniVal
                Else
                    SrcUni.Tag = 0
                End If
                ' The description gets the unit label, passed through ToCase with
                ' CaseMethod.Title, and then " / " followed by SysRef when SysRef is set.
                If IsValid(SrcUni.Text) Then SrcDes.Text &= " " & SrcUni.Text.ToCase(CaseMethod.Title)
                If IsValid(SrcDet.SysRef) Then SrcDes.Text &= " / " & SrcDet.SysRef
            End If
        Else
            ' An empty or invalid code clears the number, unit and description fields but leaves
            ' SrcDet as it was.
            SrcNum.Text = ""
            SrcUni.Text = ""
            SrcDes.Text = ""
        End If
    End Sub

    Private Sub SrcDia_Click(sender As Object, e As EventArgs) Handles SrcDia.Click
        ' SelectSystem is given the current code; the box changes only when a valid code comes
        ' back, and then the validator is called directly, as in MainForm_Load.
        Dim Sup As String = Project.SelectSystem(SrcCod.Text)
        If IsValid(Sup) Then SrcCod.Text = Sup : Call SrcCod_Validated(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Picking a source also proposes a target beside it: "site.xml" gives "site (Projected).xml"
    ''' in the same folder, replacing any target typed earlier.
    ''' </summary>
    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
        Using dia As New OpenFileDialog
            dia.Filter = "LandXml Files (*.xml)|*.xml"
            dia.Title = "Specify Output File"
            dia.InitialDirectory = DwgPath(ActEdt)
            If dia.ShowDialog() = DialogResult.OK Then
                SrcFil.Text = dia.FileName
                TarFil.Text = IO.Path.GetDirectoryName(dia.FileName) & "\" & IO.Path.GetFileNameWithoutExtension(dia.FileName) & " (Projected).xml"
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors SrcCod_Validated for the target code, filling TarDet and the target display fields
    ''' in the same way.
    ''' </summary>
    Private Sub TarCod_Validated(sender As Object, e As EventArgs) Handles TarCod.Validated
        If IsValid(TarCod.Text) Then
            If IsNumeric(TarCod.Text) Then
                Me.TarCod.Text = Project.FindAliasFromEpsg(TarCod.Text)
            End If
            TarDet = Project.SystemDetails(TarCod.Text)
            If TarDet.ValRes Then
                TarCod.Text = TarDet.AutCod
                TarNum.Text = TarDet.EpsCod
                TarDes.Text = TarDet.DesStr
                If TarDet.SysTyp = "P" Then
                    Select Case TarDet.UniVal
                        Case 2
                            TarUni.Text = "FOOT"
                        Case 6
                            TarUni.Text = "METER"
                    End Select
                    TarUni.Tag = TarDet.UniVal
                Else
                    TarUni.Tag = 0
                End If
                If IsValid(TarUni.Text) Then TarDes.Text &= " " & TarUni.Text.ToCase(CaseMethod.Title)
                If IsValid(TarDet.SysRef) Then TarDes.Text &= " / " & TarDet.SysRef
            End If
        Else
            TarNum.Text = ""
            TarUni.Text = ""
            TarDes.Text = ""
        End If
    End Sub

    Private Sub TarDia_Click(sender As Object, e As EventArgs) Handles TarDia.Click
        ' Same flow as SrcDia_Click, applied to the target code box and its validator.
        Dim Sup As String = Project.SelectSystem(TarCod.Text)
        If IsValid(Sup) Then TarCod.Text = Sup : Call TarCod_Validated(Nothing, Nothing)

    End Sub

    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click

        Using dia As New SaveFileDialog
            dia.Filter = "LandXml Files (*.xml)|*.xml"
            dia.Title = "Specify Output File"
            dia.InitialDirectory = DwgPath(ActEdt)
            If IsValid(TarCod.Text) AndAlso IsValid(SrcFil.Text) Then
                ' This suggests a name tagged with the target code, such as "site (CODE).xml" in
                ' the source's folder. It is skipped when no target code or source file is set.
                dia.FileName = System.IO.Path.GetDirectoryName(SrcFil.Text) & "\" & System.IO.Path.GetFileNameWithoutExtension(SrcFil.Text) & " (" & TarCod.Text & ").xml"
            End If
            ' The path is taken only when the dialog returns OK; otherwise the target box keeps
            ' its previous value.
            If dia.ShowDialog() = DialogResult.OK Then
                TarFil.Text = dia.FileName
            End If
        End Using

    End Sub

#End Region

End Class
