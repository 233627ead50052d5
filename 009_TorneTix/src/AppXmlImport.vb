' Imports a LandXML file into the active drawing from a dialog whose toggles choose which sections
' to read: points and point groups, alignments, pipe networks, parcels, and surfaces with their
' breaklines, boundaries, contours and data points. Accept_Click loads the XML and maps the root
' namespace to the prefix lx. It reads the diameter scale from the Units element, then works
' through the enabled sections in a fixed order inside one transaction on model space and commits
' once at the end. Points come first because parcel geometry can refer to them by name through the
' shared pnts list. Pipe structures are drawn before pipes so each pipe can be tied to the
' ObjectIds of its ends. MainForm_Load restores every toggle and layer name from the registry and
' fills the layer boxes, and FormClosing writes them back under the same keys.
Imports System.IO

Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Geometry
Imports System.Xml

''' <summary>
''' Dialog form. Accept_Click does all of the importing, while the other handlers pick the file,
''' keep settings across sessions and enable or disable dependent controls.
''' </summary>
Public Class AppXmlImport

  ''' <summary>
  ''' Stays True while the form is being set up and is cleared at the end of MainForm_Load, once
  ''' every control holds its restored value.
  ''' </summary>
  Private IsInit As Boolean = True
  ''' <summary>
  ''' Serves both as the registry subkey under which the dialog's settings are stored and as the
  ''' help topic key passed to ShowHelp.
  ''' </summary>
  Private ObjKey As String = "DwgXmlImp"

  ''' <summary>
  ''' Runs the whole import in one pass. Nothing is read unless the path in FilNam is valid and the
  ''' file exists; otherwise the user gets a message and the dialog stays open. After a successful
  ''' commit the elapsed time is echoed, USERS4 is set and the form closes.
  ''' </summary>
  Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click

    If SupExtStrings.IsValid(FilNam.Text) AndAlso File.Exists(FilNam.Text) Then

      '
      '---purge structures pipes
      '
      If Me.PipTog.Checked = True Then SupExtEditor.WipeoutFrames(SupExtEditor.ActEdt(), False)

      '---start import---

      Dim begTim As Date = Now
      ' DoEvents gives the host a chance to show this message before the long-running import
      ' starts.
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing LandXML File ... ", False)
      SupGenSystem.DoEvents()

      '-------------open model space blocktablerecord for write-----------------
      Using _tr As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()

        ' Model space is opened for write once. Every polyline, 3D polyline and text created below
        ' is appended to it and registered with _tr, so they are all written by the single commit
        ' at the end.
        Dim msBtr As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs(), OpenMode.ForWrite)

        '-------------get name of selected xmlfile-------------------------------
        With FilNam

          Dim xDoc As New XmlDocument
          ' With no resolver, Load does not fetch external DTDs or entities referenced by the
          ' file.
          xDoc.XmlResolver = Nothing
          xDoc.Load(.Text)
          ' Normalize merges adjacent text nodes, so the InnerText of a coordinate element is read
          ' as one string.
          xDoc.Normalize()
          Dim xRoot As XmlElement = xDoc.DocumentElement

          '-------------get the namespace manager----------------------------------
          Dim nspMgr As New XmlNamespaceManager(xDoc.NameTable)
          ' LandXML elements live in the root's default namespace. XPath cannot match a default
          ' namespace without a prefix, so the namespace is bound to lx and every query below uses
          ' lx:.
          nspMgr.AddNamespace("lx", xDoc.DocumentElement.NamespaceURI)

          '-------------select the units-------------------------------------------
          Dim xUnits As XmlNode = xRoot.SelectNodes(".//lx:Units", nspMgr).Item(0).FirstChild
          ' FirstChild of the first Units element is the unit-system element, such as Metric or
          ' Imperial, whose attributes carry linearUnit and diameterUnit. A file without Units
          ' fails here, before anything is drawn.
          Dim linUnits As String = xUnits.Attributes.GetNamedItem("linearUnit").Value
          ' diaScale converts values in diameterUnit into linearUnit. Every structure and pipe
          ' diameter is multiplied by it so that sizes match the coordinate units.
          Dim diaScale As Double = SupGenUnits.UnitScale(
           SupGenUnits.UnitValue(SupGenXmlFile.TryFetch(xUnits.Attributes, "diameterUnit")), SupGenUnits.UnitValue(linUnits))

          '---------------------------------------------------------------------------
          '---create points----------------------------------------------------------
          '---------------------------------------------------------------------------
          Dim pnts As New List(Of SurveyPoint)

          '-------------for points read points first, because they are referenced---
          '-------------in alignments and parcels.
          If Me.PntTog.Checked = True Then

            ' Maps each point group name to the point names it references. The names are collected
            ' during the scan and turned into groups only after the points exist.
            Dim grms As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

            '-------------select points nodes--------------------------------------
            Dim xPnts As XmlNodeList = xRoot.SelectNodes(".//lx:CgPoints", nspMgr)

            ' Each CgPoints element is scanned. Every CgPoint found anywhere beneath it is either
            ' a coordinate or a reference.
            For Each xPnt As XmlNode In xPnts

              '-------------select point nodes-----------------------------------
              Dim iNodLst As XmlNodeList = xPnt.SelectNodes(".//lx:CgPoint", nspMgr)
              For Each xNod As XmlNode In iNodLst

                ' A CgPoint with no coordinate text refers to a point defined elsewhere. Its
                ' pntRef is recorded under the name of the parent CgPoints element, and no new
                ' point is created.
                If SupExtStrings.IsInvalid(xNod.InnerText) Then
                  Dim grmNam As String = xNod.ParentNode.Attributes("name").InnerText
                  Dim pntRef As String = xNod.Attributes("pntRef").Value
                  If Not grms.ContainsKey(grmNam) Then
                    ' The first reference for a group starts its list and later ones append.
                    ' Duplicates within a group are kept as listed.
                    grms.Add(grmNam, New List(Of String)({pntRef}))
                  Else
                    grms(grmNam).Add(pntRef)
                  End If
                Else
                  '---------------create point----------------------------------
                  Dim pnt As New SurveyPoint
                  ' The NEZ order string tells Str2P3D how the text is ordered. The code then
                  ' reads the result's Y as northing, X as easting and Z as elevation.
                  Dim pnt3D As Point3d = SupGenConvert.Str2P3D(xNod.InnerText, "NEZ")
                  pnt.Point = xNod.Attributes.GetNamedItem("name").Value
                  pnt.Northing = pnt3D.Y
                  pnt.Easting = pnt3D.X
                  pnt.Elevation = pnt3D.Z
                  ' The code attribute is optional. When it is absent, GetNamedItem returns
                  ' Nothing and .Value throws, so the catch leaves both descriptions unset.
                  Try
                    pnt.RawDescription = xNod.Attributes.GetNamedItem("code").Value
                    pnt.FullDescription = pnt.RawDescription
                  Catch ex As Exception
                  End Try
                  ' Each point goes on the layer typed in the dialog, not on a layer taken from
                  ' the file.
                  pnt.Layer = PntLay.Text
                  pnts.Add(pnt)
                End If
              Next
            Next

            '-------add points to editor----------------------------------------
            Points.Add(pnts, False, "")

            '---design groups
            If grms.Count > 0 Then
              ' Runs only after Points.Add has received all points, so each group is created and
              ' then filled with the point names gathered in grms.
              For Each item As KeyValuePair(Of String, List(Of String)) In grms
                Points.GroupAdd(item.Key)
                Points.GroupPointsAdd(item.Key, item.Value)
              Next
            End If
          End If

          '---------------------------------------------------------------------------
          '---create alignments------------------------------------------------------
          '___________________________________________________________________________
          If Me.AliTog.Checked = True Then

            '---save target database---------------------------------------------------
            Dim targetDb As Database = SupExtDatabase.ActDbs

            '---ensure layer exists----------------------------------------------------
            Dim iLayId As ObjectId = SupExtDatabase.LayerAdd(targetDb, AliLay.Text, -1)

            '---set alignment names------------------------------------------------------

            Dim aliNams As List(Of String) = SupExtStrings.ToUpper(Alignments.GetList)

            '-------------select alignments nodes----------------------------------
            Dim xAliss As XmlNodeList = xRoot.SelectNodes(".//lx:Alignments", nspMgr)

            ' Every Alignments element is visited, and within it every Alignment element. Each
            ' Alignment becomes one polyline plus its info record.
            For Each xAlis As XmlNode In xAliss

              '-------------read individual alignments ----------------------------------
              Dim xAlins As XmlNodeList = xAlis.SelectNodes(".//lx:Alignment", nspMgr)

              For Each xAlin As XmlNode In xAlins

                '-------------read list of vertices----------------------------------
                Dim vrts As New List(Of Vertex3d)
                ' CoordGeom's children are taken in file order, and each one contributes its End
                ' point as a new vertex. Only the first child's Start is used, so consecutive
                ' elements are taken to join end to start.
                Dim cgs As XmlNode = xAlin.SelectSingleNode(".//lx:CoordGeom", nspMgr)
                For Each cg As XmlNode In cgs.ChildNodes
                  ' Any element other than Curve, such as Line, keeps this zero bulge and becomes
                  ' a straight segment.
                  Dim vblg As Double = 0                                          'default bulge
                  Dim xSta As XmlNode = cg.SelectNodes(".//lx:Start", nspMgr).Item(0)
                  Dim xEnd As XmlNode = cg.SelectNodes(".//lx:End", nspMgr).Item(0)
                  Dim vSta As Point3d = SupGenConvert.Str2P3D(xSta.InnerText, "NE")
                  Dim vEnd As Point3d = SupGenConvert.Str2P3D(xEnd.InnerText, "NE")
                  ' For a Curve, the arc is rebuilt from start, center and end, and only the size
                  ' of its bulge is taken from BulgeFactor. The sign comes from rot: negative for
                  ' clockwise and positive for counterclockwise, as polyline bulges require. A rot
                  ' value other than cw or ccw leaves the bulge at zero.
                  If cg.Name = "Curve" Then
                    Dim center As Point3d = SupGenConvert.Str2P3D(cg.SelectNodes(".//lx:Center", nspMgr).Item(0).InnerText, "NE")
                    Dim arc As CircularArc3d = CircularArcBy.CenterEnds(vSta, center, vEnd)
                    If cg.Attributes("rot").InnerText = "cw" Then
                      vblg = -Math.Abs(SupExtCircularArc.BulgeFactor(arc))
                    ElseIf cg.Attributes("rot").InnerText = "ccw" Then
                      vblg = +Math.Abs(SupExtCircularArc.BulgeFactor(arc))
                    End If
                  End If

                  '-------------add vertices-------------------------------------
                  If vrts.Count = 0 Then
                    Dim iVrt As New Vertex3d With {.Point = vSta}
                    vrts.Add(iVrt)                          'first vertex
                  End If
                  Dim eVrt As New Vertex3d With {.Point = vEnd}
                  vrts.Add(eVrt)                              'end vertex
                  ' A bulge belongs to the segment that starts at a vertex, so it is stored on the
                  ' vertex before the one just added. Example: Line then Curve gives vertices S,
                  ' E1, E2; the Line puts 0 on S, the Curve puts its bulge on E1, and E2 keeps 0.
                  vrts.Item(vrts.Count - 2).Bulge = vblg       'set prev bulge
                Next

                '-------------select alignment----------------------------------------
                Dim aliPln As New Polyline
                ' Database defaults are applied before the layer, so the alignment layer chosen in
                ' the dialog is not replaced by the current layer.
                aliPln.SetDatabaseDefaults()
                aliPln.LayerId = iLayId
                ' Vertices are inserted at increasing indexes, so each call appends. To2D drops
                ' the elevation, which makes the alignment flat.
                For iVrt = 0 To vrts.Count - 1
                  Dim otPnt As Point3d = vrts.Item(iVrt).Point
                  Dim otBlg As Double = vrts.Item(iVrt).Bulge
                  aliPln.AddVertexAt(iVrt, SupExtPoint3d.To2D(otPnt), otBlg, 0, 0)
                Next
                msBtr.AppendEntity(aliPln)
                _tr.AddNewlyCreatedDBObject(aliPln, True)

                '-------------set Info Extension-------------------------------------
                Dim algInf As New Alignments.AlignInfo
                Dim aliNam As String = xAlin.Attributes.GetNamedItem("name").Value
                ' If the name already exists, a DateTimeKey replaces it. Names are compared
                ' case-insensitively against names in the drawing and names imported earlier in
                ' this run. aliNams receives the name from the file, not the replacement, so a
                ' third duplicate is still detected.
                algInf.AliNam = IIf(aliNams.Contains(aliNam.ToUpper), SupExtDateTime.DateTimeKey(Nothing), aliNam)
                ' desc and staStart are read without a fallback, so an Alignment lacking either
                ' attribute stops the import.
                algInf.AliDes = xAlin.Attributes.GetNamedItem("desc").Value
                algInf.BegSta = xAlin.Attributes.GetNamedItem("staStart").Value
                ' aliPln has been appended above, so its ObjectId is already valid here.
                algInf.HorOid = aliPln.ObjectId
                Alignments.SetInfo(algInf)
                aliNams.Add(aliNam.ToUpper)

              Next

            Next

          End If

          '---------------------------------------------------------------------------
          '---create Structures and Pipes-------------------------------------------
          '---------------------------------------------------------------------------
          If Me.PipTog.Checked = True Then

            '-------------select network nodes----------------------------------
            Dim xNets As XmlNodeList = xRoot.SelectNodes(".//lx:PipeNetworks", nspMgr)

            ' Each PipeNetworks element, and then each PipeNetwork within it, is handled
            ' separately. strs and pips are rebuilt per network, so structure and pipe names only
            ' need to be unique inside one network.
            For Each xNet As XmlNode In xNets
              Dim xNtws As XmlNodeList = xNet.SelectNodes(".//lx:PipeNetwork", nspMgr)
              For Each xNtw As XmlNode In xNtws
                Dim netNam As String = xNtw.Attributes.GetNamedItem("name").Value
                Dim netDes As String = SupGenXmlFile.TryFetch(xNtw.Attributes, "desc")
                Dim refAli As String = SupGenXmlFile.TryFetch(xNtw.Attributes, "alignmentRef")
                Dim xStrs As XmlNode = xNtw.SelectSingleNode(".//lx:Structs", nspMgr)
                Dim xPips As XmlNode = xNtw.SelectSingleNode(".//lx:Pipes", nspMgr)
                ' A network is skipped unless it has both a Structs and a Pipes element.
                If (xStrs IsNot Nothing) AndAlso (xPips IsNot Nothing) Then

                  '-------------------create structures in network-----------------------
                  Dim strs As Dictionary(Of String, NetStructure) = New Dictionary(Of String, NetStructure)
                  Dim pips As Dictionary(Of String, NetPipe) = New Dictionary(Of String, NetPipe)

                  '-------------------ensure levels are defined in database-------------
                  SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs(), netNam, -1)
                  Dim strLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs(), StrLay.Text, -1)
                  Dim pipLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs(), PipLay.Text, -1)

                  '-------------------select structure nodes-----------------------------
                  For Each xStr As XmlNode In xStrs

                    '-------------------create netstructure structure---------------------------
                    Dim aStr As New NetStructure
                    ' name, desc and elevSump are required; a structure missing any of them stops
                    ' the import.
                    aStr.StrNam = xStr.Attributes.GetNamedItem("name").Value
                    aStr.StrDes = xStr.Attributes.GetNamedItem("desc").Value
                    aStr.SmpElv = xStr.Attributes.GetNamedItem("elevSump").Value

                    '-------------------select circular structure-------------------------
                    Dim xCst As XmlNode = xStr.SelectNodes(".//lx:CircStruct", nspMgr).Item(0)
                    ' Only circular structures get a location, rim elevation, material, diameter
                    ' and thickness. Any other structure keeps those fields at their defaults.
                    If xCst IsNot Nothing Then

                      Dim xCtr As XmlNode = xStr.SelectNodes(".//lx:Center", nspMgr).Item(0)
                      Dim nodLoc As New List(Of String)(xCtr.InnerText.Trim().Split(" "c))
                      ' Center text is northing then easting, so the second token becomes X.
                      ' Example: "5000.0 2000.0" gives RimLoc (2000.0, 5000.0).
                      aStr.RimLoc = New Point2d(SupExtStrings.ToDouble(nodLoc.Item(1)), SupExtStrings.ToDouble(nodLoc.Item(0)))
                      aStr.RimElv = xStr.Attributes.GetNamedItem("elevRim").Value
                      aStr.StrMat = SupGenXmlFile.TryFetch(xCst.Attributes, "material")
                      ' The diameter is converted with diaScale, while the thickness is taken as
                      ' written.
                      aStr.StrDia = xCst.Attributes.GetNamedItem("diameter").Value * diaScale
                      aStr.StrThk = xCst.Attributes.GetNamedItem("thickness").Value
                      aStr.TypNam = "Cylinder"

                    End If

                    '-------------------------pipe inverts--------------------------------
                    Dim xInvs As XmlNodeList = xStr.SelectNodes(".//lx:Invert", nspMgr)
                    For Each xInv As XmlNode In xInvs
                      ' An Invert with flowDir "in" sets the inflow elevation, and "out" sets the
                      ' outflow elevation. When several inverts share a direction, the last one
                      ' listed wins; other flowDir values are ignored.
                      If xInv.Attributes.GetNamedItem("flowDir").Value = "in" Then
                        aStr.InvInn = xInv.Attributes.GetNamedItem("elev").Value
                      ElseIf xInv.Attributes.GetNamedItem("flowDir").Value = "out" Then
                        aStr.InvOut = xInv.Attributes.GetNamedItem("elev").Value
                      End If
                    Next
                    ' Keyed by structure name so that pipes can look up their ends. A duplicate
                    ' name within the network throws.
                    strs.Add(aStr.StrNam, aStr)

                  Next

                  '-------------------create netpipes in network----------------------------
                  For Each xPip As XmlNode In xPips

                    '-------------------create netpipe------------------------------------
                    Dim aPip As New NetPipe
                    aPip.PipNam = xPip.Attributes.GetNamedItem("name").Value
                    aPip.PipDes = xPip.Attributes.GetNamedItem("desc").Value
                    aPip.BegStr = xPip.Attributes.GetNamedItem("refStart").Value
                    aPip.EndStr = xPip.Attributes.GetNamedItem("refEnd").Value
                    ' refStart and refEnd must name structures of this network; an unknown name
                    ' throws KeyNotFoundException.
                    Dim begStr As NetStructure = strs(aPip.BegStr)
                    Dim endStr As NetStructure = strs(aPip.EndStr)
                    ' A pipe runs from the start structure's outflow invert to the end structure's
                    ' inflow invert, with both ends placed at the structures' rim locations.
                    ' Example: refStart S1 with InvOut 10.2 and refEnd S2 with InvInn 9.8 give
                    ' BegInv 10.2 and EndInv 9.8.
                    aPip.BegPnt = begStr.RimLoc
                    aPip.BegInv = begStr.InvOut
                    aPip.EndPnt = endStr.RimLoc
                    aPip.EndInv = endStr.InvInn

                    '-------------------select circular pipes-----------------------------
                    If xPip.SelectNodes(".//lx:CircPipe", nspMgr).Count > 0 Then
                      aPip.TypNam = "Cylinder"
                      Dim xCPip As XmlNode = xPip.SelectNodes(".//lx:CircPipe", nspMgr).Item(0)
                      aPip.PipSiz = xCPip.Attributes.GetNamedItem("diameter").Value * diaScale
                      aPip.PipMat = SupGenXmlFile.TryFetch(xCPip.Attributes, "material")
                      aPip.PipThk = xCPip.Attributes.GetNamedItem("thickness").Value
                    End If

                    '-------------------Add to list--------------------------------------
                    pips.Add(aPip.PipNam, aPip)

                  Next

                  '-------------------Add structures in pipenetwork-------------------
                  Dim strOids As Dictionary(Of String, ObjectId) = New Dictionary(Of String, ObjectId)
                  Dim pipOids As Dictionary(Of String, ObjectId) = New Dictionary(Of String, ObjectId)

                  ' Structures are drawn before any pipe, so strOids holds each structure's
                  ' ObjectId by the time pipes are linked to their ends.
                  For Each keyval As KeyValuePair(Of String, NetStructure) In strs
                    Dim aStr As NetStructure = keyval.Value
                    Dim dStr As BlockReference = ComPipes.AddStructure2D(aStr)        'Bricscad.Addstructure2d not specific enough
                    dStr.LayerId = strLayId
                    aStr.StrOid = dStr.ObjectId
                    strOids.Add(aStr.StrNam, dStr.ObjectId)
                  Next

                  '-------------------Add pipes in pipenetwork-------------------------------
                  For Each keyval As KeyValuePair(Of String, NetPipe) In pips
                    Dim aPip As NetPipe = keyval.Value
                    ' Both pipe ends are tied to the drawn structures by name through strOids
                    ' before AddPipe2D draws the pipe.
                    aPip.BegOid = strOids.Item(aPip.BegStr)
                    aPip.EndOid = strOids.Item(aPip.EndStr)
                    Dim dPip As Mline = ComPipes.AddPipe2D(aPip)                      'Bricscad.AddPipe2d not specific enough
                    dPip.LayerId = pipLayId
                    aPip.PipOid = dPip.ObjectId
                    pipOids.Add(aPip.PipNam, dPip.ObjectId)
                  Next

                  ' The network is registered only when at least one structure and one pipe were
                  ' drawn.
                  If (strOids.Count > 0) AndAlso (pipOids.Count > 0) Then
                    '-------------------update pipes to correct oid-----------------------
                    For Each keyval As KeyValuePair(Of String, ObjectId) In pipOids
                      ' pips is brought in line with the drawn pipe ObjectIds before the network
                      ' is recorded with the structure and pipe ids.
                      Dim aPip As NetPipe = pips(keyval.Key)
                      aPip.PipOid = keyval.Value
                      pips.Item(keyval.Key) = aPip
                    Next
                    ComPipes.NetworkAdd(netNam, SupExtDictionary.ToList(strOids), SupExtDictionary.ToList(pipOids))
                    ' Moving the structures to the top of model space's draw order keeps them
                    ' visible over the pipes that end at them.
                    SupExtBlockRec.MoveToTop(msBtr, SupExtDictionary.ToList(strOids))
                  End If

                End If
              Next
            Next

          End If

          '---------------------------------------------------------------------------
          '--create parcels ---------------------------------------------------------
          '___________________________________________________________________________
          If Me.ParTog.Checked = True Then

            '---set parcel names---------------------------------------------------------
            Dim parNams As List(Of String) = SupExtStrings.ToUpper(Parcels.List)

            '-------------save target database--------------------------------------
            Dim targetDb As Database = SupExtDatabase.ActDbs

            '-------------ensure layer exists--------------------------------------
            Dim pnLayId As ObjectId = SupExtDatabase.LayerAdd(targetDb, ParLay.Text, -1)

            '-------------select parcel nodes --------------------------------------
            Dim xParss As XmlNodeList = xRoot.SelectNodes(".//lx:Parcels", nspMgr)

            '---combine footprint name with id. If footprint names are same they would
            '   overwrite eachother in editor. Unfortunately, parcels are referenced
            '   by an id, not a by name.
            For Each xPars As XmlNode In xParss
              ' The Parcels element's name prefixes every parcel in it, so parcels with the same
              ' name in different groups stay distinct.
              Dim parPfx As String = SupGenXmlFile.TryFetch(xPars.Attributes, "name")
              Dim xPars2 As XmlNodeList = xPars.SelectNodes(".//lx:Parcel", nspMgr)
              For Each xPar As XmlNode In xPars2

                '---------------select parcel vertices----------------------------
                Dim vrts As New List(Of Vertex3d)
                Dim xCgm As XmlNode = xPar.SelectSingleNode(".//lx:CoordGeom", nspMgr)
                ' Vertices are built the same way as for alignments: the first Start, then each
                ' End, with each bulge stored on the vertex before.
                For Each xCur As XmlNode In xCgm.ChildNodes
                  Dim vblg As Double = 0
                  Dim xSta As XmlNode = xCur.SelectNodes(".//lx:Start", nspMgr).Item(0)
                  Dim xEnd As XmlNode = xCur.SelectNodes(".//lx:End", nspMgr).Item(0)

                  Dim vSta As Point3d = SupGenConvert.Str2P3D(xSta.InnerText, "NE")
                  Dim vEnd As Point3d = SupGenConvert.Str2P3D(xEnd.InnerText, "NE")
                  ' When neither Start nor End text parses into a valid point, the ends come from
                  ' pntRef attributes instead and are looked up by name in pnts. pnts is filled
                  ' only when the points toggle is on.
                  If Not SupExtPoint3d.IsValid(vSta) AndAlso Not SupExtPoint3d.IsValid(vEnd) Then
                    Dim xChds As XmlNodeList = xCur.ChildNodes
                    For Each xChd As XmlNode In xChds
                      Select Case xChd.Name
                        Case "Start"
                          Dim staRef As String = xChd.Attributes.GetNamedItem("pntRef").Value
                          vSta = pnts(PointList.IndexOf(pnts, staRef)).Location
                        Case "End"
                          Dim endRef As String = xChd.Attributes.GetNamedItem("pntRef").Value
                          vEnd = pnts(PointList.IndexOf(pnts, endRef)).Location
                      End Select
                    Next

                  End If
                  If xCur.Name = "Curve" Then
                    Dim center As Point3d = SupGenConvert.Str2P3D(xCur.SelectNodes(".//lx:Center", nspMgr).Item(0).InnerText, "NE")
                    Dim arc As CircularArc3d = CircularArcBy.CenterEnds(vSta, center, vEnd)
                    If xCur.Attributes("rot").InnerText = "cw" Then
                      vblg = -Math.Abs(SupExtCircularArc.BulgeFactor(arc))
                    ElseIf xCur.Attributes("rot").InnerText = "ccw" Then
                      vblg = +Math.Abs(SupExtCircularArc.BulgeFactor(arc))
                    End If
                  End If

                  If vrts.Count = 0 Then
                    Dim iVrt As New Vertex3d With {.Point = vSta}
                    vrts.Add(iVrt)                          'first vertex
                  End If
                  Dim eVrt As New Vertex3d With {.Point = vEnd}
                  vrts.Add(eVrt)                              'end vertex
                  vrts.Item(vrts.Count - 2).Bulge = vblg       'set prev bulge
                Next

                '-------------add parcel to editor------------------------------------
                Dim parPln As New Polyline
                ' The outline follows the alignment pattern: defaults first, then the parcel
                ' layer, then the vertices appended in order with their bulges and with the
                ' elevation dropped.
                parPln.SetDatabaseDefaults()
                parPln.LayerId = pnLayId
                For iVrt = 0 To vrts.Count - 1
                  Dim itPnt As Point3d = vrts.Item(iVrt).Point
                  Dim itBlg As Double = vrts.Item(iVrt).Bulge
                  parPln.AddVertexAt(iVrt, SupExtPoint3d.To2D(itPnt), itBlg, 0, 0)
                Next
                ' The outline is appended and registered before its ObjectId is handed to
                ' Parcels.ObjectAdd.
                msBtr.AppendEntity(parPln)
                _tr.AddNewlyCreatedDBObject(parPln, True)

                '-------------set parcel name-----------------------------------------
                Dim parNam As String = xPar.Attributes.GetNamedItem("name").Value
                ' The prefixed parcel name is tested against parNams, which holds existing parcel
                ' names plus the combined names added below. A match swaps the bare name for a
                ' DateTimeKey, still prefixed.
                parNam = parPfx & " " & IIf(parNams.Contains((parPfx & " " & parNam).ToUpper), SupExtDateTime.DateTimeKey(Nothing), parNam)

                ' desc is optional here, unlike for alignments.
                Dim parDes As String = SupGenXmlFile.TryFetch(xPar.Attributes, "desc")
                ' The parcel record is created under the final, possibly renamed, name. Both the
                ' outline and its label are attached to it.
                Parcels.AddByName(parNam, parDes)
                Parcels.ObjectAdd(parNam, parPln.ObjectId)

                '-------------add parcel txt -----------------------------------------
                Dim parTxt As New MText
                parTxt.SetDatabaseDefaults()
                parTxt.LayerId = pnLayId
                parTxt.Attachment = AttachmentPoint.MiddleCenter
                ' The label is centered on a centroid computed from the outline's points with the
                ' AlwaysInside method. It shows the name above the description.
                parTxt.Location = SupExtPoint3d.Centroid(SupExtCurve.Points(parPln), SupExtPoint3d.CentroidMethod.AlwaysInside)
                parTxt.Contents = parNam & vbCrLf & parDes
                msBtr.AppendEntity(parTxt)
                _tr.AddNewlyCreatedDBObject(parTxt, True)
                Parcels.ObjectAdd(parNam, parTxt.ObjectId)

                '---set up parcel names ----------------------------------------------
                parNams.Add(parNam.ToUpper)

              Next
            Next
          End If

          '---------------------------------------------------------------------------
          '--create tin surfaces ----------------------------------------------------
          '___________________________________________________________________________
          If Me.SurTog.Checked = True Then

            '-------------select surface nodes-----------------------------------------
            Dim xSurs As XmlNodeList = xRoot.SelectNodes(".//lx:Surfaces", nspMgr)

            ' Each Surface is handled on its own. The TIN is built first, then breaklines,
            ' boundaries, contours and data points, each only if its toggle is on and the section
            ' exists.
            For Each xSrs As XmlNode In xSurs
              Dim xSurs2 As XmlNodeList = xSrs.SelectNodes(".//lx:Surface", nspMgr)
              For Each xSur As XmlNode In xSurs2


                '-------------read surface name ---------------------------------
                Dim srfNam As String = xSur.Attributes.GetNamedItem("name").Value
                Dim srfDes As String = SupGenXmlFile.TryFetch(xSur.Attributes, "desc")

                '-------------select definition node----------------------------
                Dim xDef As XmlNode = xSur.SelectSingleNode(".//lx:Definition", nspMgr)

                '-------------select points node-------------------------------
                Dim xPts As XmlNode = xDef.SelectSingleNode(".//lx:Pnts", nspMgr)

                '-------------read tin dtm---------------------------------------
                If xDef.Attributes("surfType").Value = "TIN" Then

                  '-------------create lists to hold points and triangles--------
                  Dim pntId As Integer = 0
                  ' tinPts holds vertices in file order, and tinPrs maps each point id from the
                  ' file to its index in tinPts. Faces refer to ids, which need not start at zero.
                  ' Surfaces of any other surfType skip this block but still get their other
                  ' sections.
                  Dim tinPts As New List(Of Point3d)
                  Dim tinPrs As New Dictionary(Of Integer, Integer)
                  For Each xPt As XmlNode In xPts
                    ' The id attribute is converted to Integer; a repeated id throws on
                    ' tinPrs.Add.
                    pntId = xPt.Attributes.GetNamedItem("id").Value
                    tinPts.Add(SupGenConvert.Str2P3D(xPt.InnerText, "NEZ"))
                    tinPrs.Add(pntId, tinPts.Count - 1)
                  Next
                  Dim tinTriangles As New List(Of TinSupport.TinTriangle)
                  Dim xFaces As XmlNode = xDef.SelectSingleNode(".//lx:Faces", nspMgr)
                  For Each xFac As XmlNode In xFaces
                    ' Each face lists three point ids. Example: if ids 17, 18 and 20 were read as
                    ' the 1st, 2nd and 4th points, face "17 18 20" yields Id1 0, Id2 1 and Id3 3.
                    Dim nodStr = New List(Of String)(xFac.InnerText.Trim().Split(" "c))
                    Dim tinTriangle As New TinSupport.TinTriangle
                    tinTriangle.Id1 = tinPrs.Item(nodStr.Item(0))
                    tinTriangle.Id2 = tinPrs.Item(nodStr.Item(1))
                    tinTriangle.Id3 = tinPrs.Item(nodStr.Item(2))

                    tinTriangles.Add(tinTriangle)
                  Next

                  '-------------create tin surface-------------------------------
                  Dim tinSur As New TinSurface With {.Description = srfDes}
                  ' Points must be set before the triangle ids that index into them. The surface
                  ' is then marked valid and saved under the file's surface name, and only then
                  ' are its drawables built.
                  tinSur.SetPoints(tinPts)
                  tinSur.SetTriangleIds(tinTriangles)
                  tinSur.IsValid = True
                  tinSur.ShowPrompt(False)
                  tinSur.SaveTin(srfNam)
                  tinSur.DoDrawables()

                End If

                '-------------read breaklines-----------------------------------
                If Me.BrkTog.Checked = True Then
                  '-------------select breaklines node----------------------------
                  Dim xBrks As XmlNode = xSur.SelectSingleNode(".//lx:Breaklines", nspMgr)

                  '-------------skip if not in file-------------------------------
                  If xBrks IsNot Nothing Then

                    '-------------ensure layer exists-------------------------------
                    Dim bkLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, BrkLay.Text, -1)

                    '-------------transform nodes into polylines--------------------
                    For Each xBrk As XmlNode In xBrks
                      ' Each breakline's text is a flat list of northing, easting, elevation
                      ' triples. Example: "100 200 5 110 210 6" has UBound 5, so nodCnt is 2,
                      ' giving vertices (200,100,5) and (210,110,6).
                      Dim nodStr As String = xBrk.InnerText.Trim()
                      Dim nodLst As String() = nodStr.Split(" "c)

                      Dim nodCnt As Integer = (UBound(nodLst) + 1) / 3
                      Dim vrts As New List(Of Point3d)
                      For nodNum = 1 To nodCnt
                        Dim nodY As Double = CType(nodLst(nodNum * 3 - 3), Double)
                        Dim nodX As Double = CType(nodLst(nodNum * 3 - 2), Double)
                        Dim nodZ As Double = IIf(UBound(nodLst) > 1, CType(nodLst(nodNum * 3 - 1), Double), 0)
                        ' The file lists northing, easting, elevation.
                        vrts.Add(New Point3d(nodX, nodY, nodZ))
                      Next

                      ' A SimplePoly 3D polyline, not closed, keeps the elevations. Color index
                      ' 256 is ByLayer, so the line shows in the breakline layer's color.
                      Dim polGeo As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(vrts), False)
                      With polGeo
                        .SetDatabaseDefaults()
                        .LayerId = bkLayId
                        .ColorIndex = 256
                      End With
                      msBtr.AppendEntity(polGeo)
                      _tr.AddNewlyCreatedDBObject(polGeo, True)

                    Next

                  End If
                End If

                '-------------read boundaries-----------------------------------
                If Me.BndTog.Checked = True Then
                  '-------------select boundaries node----------------------------
                  Dim xBnds As XmlNode = xSur.SelectSingleNode(".//lx:Boundaries", nspMgr)

                  '-------------skip if not in file-------------------------------
                  If xBnds IsNot Nothing Then

                    '-------------ensure layer exists-------------------------------
                    Dim bdLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, BndLay.Text, -1)

                    '-------------transform nodes into polylines--------------------
                    For Each xBnd As XmlNode In xBnds
                      ' Boundaries are parsed exactly like breaklines, as northing, easting,
                      ' elevation triples, and are drawn as 3D polylines on the boundary layer.
                      Dim nodStr As String = xBnd.InnerText.Trim()
                      Dim nodLst As String() = nodStr.Split(" "c)

                      Dim nodCnt As Integer = (UBound(nodLst) + 1) / 3
                      Dim vrts As New List(Of Point3d)
                      For nodNum = 1 To nodCnt
                        Dim nodY As Double = CType(nodLst(nodNum * 3 - 3), Double)
                        Dim nodX As Double = CType(nodLst(nodNum * 3 - 2), Double)
                        Dim nodZ As Double = IIf(UBound(nodLst) > 1, CType(nodLst(nodNum * 3 - 1), Double), 0)
                        vrts.Add(New Point3d(nodX, nodY, nodZ))
                      Next

                      Dim polGeo As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(vrts), False)
                      With polGeo
                        .SetDatabaseDefaults()
                        .LayerId = bdLayId
                        .ColorIndex = 256
                      End With
                      msBtr.AppendEntity(polGeo)
                      _tr.AddNewlyCreatedDBObject(polGeo, True)

                    Next

                  End If
                End If

                '-------------read contours-----------------------------------
                If Me.ConTog.Checked = True Then
                  '-------------select contours node-----------------------------
                  Dim xCnts As XmlNode = xSur.SelectSingleNode(".//lx:Contours", nspMgr)

                  '-------------skip if not in file-------------------------------
                  If xCnts IsNot Nothing Then

                    '-------------ensure layer exists-------------------------------
                    Dim cnLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, ConLay.Text, -1)

                    '-------------read contours individually ------------------------
                    For Each xCon As XmlNode In xCnts

                      Dim vrts As New List(Of Point2d)
                      Dim xPnts As XmlNode = xCon.SelectSingleNode(".//lx:PntList2D", nspMgr)
                      ' Like the other coordinate lists, this text is trimmed before it is
                      ' split on single spaces.
                      Dim nodLst As New List(Of String)(xPnts.InnerText.Trim().Split(" "c))
                      ' PntList2D holds northing, easting pairs. Example: "100 200 110 210" has 4
                      ' tokens, giving 2 vertices, (200,100) and (210,110).
                      Dim nodCnt As Integer = nodLst.Count / 2
                      For nodNum = 1 To nodCnt
                        Dim nodY As Double = SupExtStrings.ToDouble(nodLst.Item(nodNum * 2 - 2))
                        Dim nodX As Double = SupExtStrings.ToDouble(nodLst.Item(nodNum * 2 - 1))
                        vrts.Add(New Point2d(nodX, nodY))
                      Next
                      Dim polo As New Polyline
                      polo.SetDatabaseDefaults()
                      polo.LayerId = cnLayId
                      ' The contour's height comes from its elev attribute and becomes the flat
                      ' polyline's elevation. Its vertices get no bulge.
                      polo.Elevation = xCon.Attributes("elev").Value
                      For iVrt = 0 To vrts.Count - 1
                        polo.AddVertexAt(iVrt, vrts.Item(iVrt), 0, 0, 0)
                      Next
                      msBtr.AppendEntity(polo)
                      _tr.AddNewlyCreatedDBObject(polo, True)

                    Next

                  End If
                End If

                '-------------read Datapoints-----------------------------------
                If Me.DatTog.Checked = True Then
                  '-------------select datapoints nodelist ------------------------
                  Dim xDats As XmlNodeList = xSur.SelectNodes(".//lx:DataPoints", nspMgr)

                  '-------------skip if not in file-------------------------------
                  If xDats IsNot Nothing Then

                    '-------------ensure layer exists-------------------------------
                    Dim dtLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DatLay.Text, -1)

                    '-------------read datapoints node -------------------------------
                    For Each xDat As XmlNode In xDats

                      ' name is required and desc optional. Both become the marker texts of every
                      ' point in the set.
                      Dim datNam As String = xDat.Attributes("name").Value
                      Dim datDes As String = SupGenXmlFile.TryFetch(xDat.Attributes, "desc")

                      '-------------read datapoints individually ------------------------
                      Dim xPnts As XmlNode = xDat.SelectSingleNode(".//lx:PntList3D", nspMgr)
                      Dim nodLst As New List(Of String)(xPnts.InnerText.Trim().Split(" "c))
                      ' PntList3D holds northing, easting, elevation triples. Example: 6 tokens
                      ' give (6+1)/3 = 2.33, stored as 2, so 2 markers are placed.
                      Dim nodCnt As Integer = (nodLst.Count + 1) / 3
                      For nodNum = 1 To nodCnt
                        Dim nodY As Double = SupExtStrings.ToDouble(nodLst.Item(nodNum * 3 - 3))
                        Dim nodX As Double = SupExtStrings.ToDouble(nodLst.Item(nodNum * 3 - 2))
                        Dim nodZ As Double = SupExtStrings.ToDouble(nodLst.Item(nodNum * 3 - 1))
                        Dim nodP3D As New Point3d(nodX, nodY, nodZ)
                        ' GeoMarker.Add returns an ObjectId. The marker is opened for write
                        ' through the current transaction so that its layer can be set to the data
                        ' points layer.
                        CType(GeoMarker.Add(New GeoMarker.MarkerData With {.InsPnt = nodP3D, .TxtStr = datNam, .NotStr = datDes}).GetObject(OpenMode.ForWrite), Entity).LayerId = dtLayId
                      Next
                    Next

                  End If
                End If

              Next
            Next
          End If

        End With

        ' This single commit writes every drawing entity created above. If an exception occurs
        ' first, the transaction is left uncommitted, and disposing it discards them.
        _tr.Commit()
      End Using

      ' Reports the seconds elapsed since begTim.
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing LandXML File ... " _
                             & Now.Subtract(begTim).TotalSeconds.ToString("0.0000 Seconds"), True)
      SupGenSystem.DoEvents()

      '---to pick up grips etc.
      Bricscad.ApplicationServices.Application.SetSystemVariable("USERS4", "All")

      '---close import dialogue
      Me.Close()

    Else
      MsgBox("No Input File Designated", MsgBoxStyle.Exclamation, Me.Text)
    End If
  End Sub


  Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
    Close()
  End Sub

  ''' <summary>
  ''' Puts the chosen path in FilNam; Accept_Click checks it again before importing.
  ''' </summary>
  Private Sub FilSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilSel.Click
    Using ofd As New OpenFileDialog
      ofd.Filter = "LandXml Files (*.xml)|*.xml"
      ofd.Title = "Specify Output File"
      If ofd.ShowDialog() = DialogResult.OK Then
        FilNam.Text = ofd.FileName
      End If
    End Using

  End Sub

  ''' <summary>
  ''' Whenever the form closes, by any route, the state of each toggle and each layer name is stored
  ''' under ObjKey, keyed by the control's name. MainForm_Load reads the same keys.
  ''' </summary>
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
    '-----------------------------------------------------------------------------------------------
    '---Save the values chosen by the user in the dialog. 
    '-----------------------------------------------------------------------------------------------
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AliTog", Me.AliTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AliLay", Me.AliLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ParTog", Me.ParTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ParLay", Me.ParLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PipTog", Me.PipTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PipLay", Me.PipLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "StrLay", Me.StrLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntTog", Me.PntTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntLay", Me.PntLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SurTog", Me.SurTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BndTog", Me.BndTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BndLay", Me.BndLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BrkTog", Me.BrkTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BrkLay", Me.BrkLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConTog", Me.ConTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ConLay", Me.ConLay.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DatTog", Me.DatTog.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DatLay", Me.DatLay.Text)
  End Sub

  ''' <summary>
  ''' Catches Escape pressed in any control, because KeyPreview is switched on in MainForm_Load.
  ''' </summary>
  Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
    If e.KeyCode = Keys.Escape Then
      Me.Close()
    End If
  End Sub

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    '-------------form setup---------------------------------------------------
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then SupExtControls.SetDark(Me)

    '-----------------------------------------------------------------------------------------------
    '---Load the last values from the registry
    '-----------------------------------------------------------------------------------------------
    Me.AliTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AliTog", True)
    ' Defaults apply when no value is stored yet: every toggle on, and each layer named after its
    ' kind of data.
    Me.AliLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AliLay", "Alignments")
    Me.ParTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ParTog", True)
    Me.ParLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ParLay", "Parcels")
    Me.PipTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PipTog", True)
    Me.PipLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PipLay", "Pipes")
    Me.StrLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "StrLay", "Structures")
    Me.PntTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntTog", True)
    Me.PntLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntLay", "Points")
    Me.SurTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SurTog", True)
    Me.BndTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BndTog", True)
    Me.BndLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BndLay", "Boundaries")
    Me.BrkTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BrkTog", True)
    Me.BrkLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BrkLay", "Breaklines")
    Me.ConTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConTog", True)
    Me.ConLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ConLay", "Contours")
    Me.DatTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DatTog", True)
    Me.DatLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DatLay", "DataPoints")

    '-----------------------------------------------------------------------------------------------
    '--Add the list of layers present in the drawing to the comboboxes
    '-----------------------------------------------------------------------------------------------
    Using _tr As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      ' The drawing's layer names are offered in seven of the layer boxes; PipLay and StrLay are
      ' not filled. The names are read inside a transaction that is committed right after.
      Dim fs As List(Of String) = SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False)
      Me.AliLay.Items.AddRange(fs.ToArray)
      Me.ParLay.Items.AddRange(fs.ToArray)
      Me.PntLay.Items.AddRange(fs.ToArray)
      Me.BndLay.Items.AddRange(fs.ToArray)
      Me.BrkLay.Items.AddRange(fs.ToArray)
      Me.ConLay.Items.AddRange(fs.ToArray)
      Me.DatLay.Items.AddRange(fs.ToArray)

      _tr.Commit()
    End Using

    '---setup default file name in debug mode
    If Debugger.IsAttached AndAlso SupExtEditor.Titled(SupExtEditor.ActEdt()) Then
      ' Only under a debugger, and only for a drawing that has a saved name, the input defaults to
      ' the drawing's path with the .xml extension.
      Me.FilNam.Text = Path.ChangeExtension(SupExtEditor.FullName(SupExtEditor.ActEdt()), ".xml")
    End If

    '-------------setup accept button------------------------------------------
    Me.KeyPreview = True
    IsInit = False
    Accept.Focus()
  End Sub

  ''' <summary>
  ''' The pipe and structure layer controls follow the pipe network toggle.
  ''' </summary>
  Private Sub NetTog_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PipTog.CheckedChanged
    PipLbl.Enabled = Me.PipTog.Checked
    PipLay.Enabled = Me.PipTog.Checked
    StrLbl.Enabled = Me.PipTog.Checked
    StrLay.Enabled = Me.PipTog.Checked
  End Sub

  Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt(), ObjKey)
  End Sub

  ''' <summary>
  ''' Breaklines, boundaries, contours and data points are read only inside the surface block, so
  ''' their controls are disabled whenever surfaces are off. Their checked state is kept but has no
  ''' effect until surfaces are switched back on.
  ''' </summary>
  Private Sub SurTog_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SurTog.CheckedChanged
    BndTog.Enabled = Me.SurTog.Checked
    BndLay.Enabled = Me.SurTog.Checked
    BrkTog.Enabled = Me.SurTog.Checked
    BrkLay.Enabled = Me.SurTog.Checked
    ConTog.Enabled = Me.SurTog.Checked
    ConLay.Enabled = Me.SurTog.Checked
    DatTog.Enabled = Me.SurTog.Checked
    DatLay.Enabled = Me.SurTog.Checked
  End Sub

End Class
