' Refreshes a drawing object from a type code stored in its DSMW_UPDATE extended data. Element 1
' of that data picks one branch of a single Select Case, and the later elements carry that
' branch's arguments, such as handles, template strings, flags and scales. ObjectUpdate opens
' everything through the transaction manager's top transaction and registers new text with it, so
' a transaction must already be open when it is called. The branches rebuild labels, tables,
' block-definition contents, curve geometry and attributes from current geometry, surfaces,
' alignments and survey points. FL1 forwards to another object by handle through a recursive call,
' and FLO records its results in SwpDic and DelLst instead of applying them here.
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Partial Public Class AppCommand

    ''' <summary>
    ''' Reads the object's DSMW_UPDATE XData, then runs the branch named by the type code in element
    ''' 1. A code that matches no Case leaves the object unchanged. Each branch casts the entity to
    ''' the type it expects, such as BlockReference, Table, Leader, Curve or AlignedDimension. Some
    ''' branches test the type first, and the others rely on the type code matching the entity.
    ''' </summary>
    Public Shared Sub ObjectUpdate(ByVal ObjOid As ObjectId)

        ' An invalid id skips everything, so nothing is opened and nothing is disposed.
        If ObjOid.IsValid Then

            ' The method does not start a transaction of its own, so the caller must have one
            ' open. New DBText objects further down are registered with this same transaction so
            ' that they commit with it.
            Dim _TrnMngr As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
            ' The entity is opened for write up front because most branches change it in place:
            ' attributes, position, rotation, contents or geometry.
            Dim _ObjEnt As Entity = _TrnMngr.GetObject(ObjOid, OpenMode.ForWrite)
            Dim _ObjTyp As String
            ' Element 0 of the returned buffer is the registered application name. Element 1 is
            ' therefore the type code, and element 2 onward holds the arguments each branch reads
            ' by fixed index.
            Dim _XData As Array = _ObjEnt.GetXDataForApplication("DSMW_UPDATE").AsArray

            ' The code is compared as a string, so "AC1" and "ac1" are different cases, and only
            ' exact matches run a branch.
            _ObjTyp = CType(_XData(1), TypedValue).Value

            Select Case _ObjTyp

                ' Expects exactly four XData elements: the application name, the type code, a
                ' target system name and a template string. Any other length leaves the block
                ' untouched.
                Case "AC1"

                    If _XData.Length = 4 Then

                        ' Without a valid drawing code there is nothing to transform from, so the
                        ' TEXT attribute keeps its old value.
                        Dim _DwgCod As String = Project.DwgCodeGet
                        If SupExtStrings.IsValid(_DwgCod) Then

                            Dim _TarNam As String = CType(_XData(2), TypedValue).Value
                            Dim _TmpStr As String = CType(_XData(3), TypedValue).Value
                            Dim _BlkRef As BlockReference = _ObjEnt
                            Dim _BlkAtr As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_BlkRef)
                            ' Rewrites only the TEXT attribute. The template is filled with the
                            ' block's insertion point, first transformed from the drawing's system
                            ' _DwgCod into the system named in element 2. The other attributes go
                            ' back unchanged through SetAttributes.
                            _BlkAtr("TEXT") = Project.TemplateUpdate(_TmpStr, _TarNam, Project.TransformPoint(_DwgCod, _TarNam, _BlkRef.Position), AppSupport.AppAltDec)
                            SupExtBlockRef.SetAttributes(_BlkRef, _BlkAtr)

                        End If

                    End If

                Case "AC2"

                    ' Runs only for block references, because Block2Survey converts a block into a
                    ' SurveyPoint whose Extended map holds the coordinate fields being refreshed.
                    If TypeOf (_ObjEnt) Is BlockReference Then

                        Dim _DwgCod As String = Project.DwgCodeGet
                        If SupExtStrings.IsValid(_DwgCod) Then

                            Dim _Point As SurveyPoint = Points.Block2Survey(_ObjEnt)
                            Dim _PntExt As Dictionary(Of String, String) = _Point.Extended
                            Dim _SysPnt As New Dictionary(Of String, Point3d)
                            Dim _ExtIns As New Dictionary(Of String, String)

                            For Each _ExtPrp As KeyValuePair(Of String, String) In _PntExt
                                ' Extended keys follow "<system>_<axis>", e.g. "A_Northing". Each
                                ' system is transformed once and cached in _SysPnt. Northing takes
                                ' Y, Easting X and Elevation Z, and keys with other suffixes keep
                                ' their value.
                                If _ExtPrp.Key.Contains("_") Then
                                    ' Split on "_" turns "A_Northing" into ["A","Northing"]. A key
                                    ' with two underscores, such as "A_B_Northing", gives "B" as
                                    ' the suffix, so its value is kept, although system "A" is
                                    ' still transformed and cached.
                                    Dim _Values As New List(Of String)(_ExtPrp.Key.Split("_"c))
                                    ' The cache means a point with "A_Northing", "A_Easting" and
                                    ' "A_Elevation" calls TransformPoint only once for system "A".
                                    If Not _SysPnt.ContainsKey(_Values(0)) Then _SysPnt.Add(_Values(0), Project.TransformPoint(_DwgCod, _Values(0), _Point.Location))
                                    Select Case _Values(1)
                                        Case "Northing" : _ExtIns.Add(_ExtPrp.Key, _SysPnt(_Values(0)).Y.ToString)
                                        Case "Easting" : _ExtIns.Add(_ExtPrp.Key, _SysPnt(_Values(0)).X.ToString)
                                        Case "Elevation" : _ExtIns.Add(_ExtPrp.Key, _SysPnt(_Values(0)).Z.ToString)
                                    End Select
                                End If
                            Next

                            ' The new values are staged in _ExtIns and copied over only after the
                            ' first loop finishes. Writing into _PntExt while enumerating it would
                            ' make the enumerator throw InvalidOperationException.
                            For Each _ExtPrp As KeyValuePair(Of String, String) In _ExtIns
                                _PntExt(_ExtPrp.Key) = _ExtIns(_ExtPrp.Key)
                            Next

                            ' The edited map is assigned back and then saved with Points.Update.
                            ' Without the Update call, the recomputed coordinates would not
                            ' persist.
                            _Point.Extended = _PntExt
                            Points.Update(_Point)

                        End If

                    End If

                ' Rebuilds the curve label text inside the block's definition. The geometry comes
                ' from dynamic properties: Angle and Distance locate the arc's end from the
                ' insertion point, and LabPnt X/Y place a point on the arc.
                Case "CL1"

                    Dim _BlkTmp As BlockReference = _ObjEnt
                    Dim _BlkPrp As Dictionary(Of String, String) = SupExtBlockRef.GetProperties(_BlkTmp)
                    ' The block's own rotation is added to the Angle property, so rotating the
                    ' block turns the arc with it. Math2Azimuth then converts the sum into the
                    ' bearing PntPolar expects.
                    Dim _Angle As Double = _BlkTmp.Rotation + SupExtStrings.ToDouble(_BlkPrp("Angle"))
                    Dim _Bearing As Double = SupGenMath.Math2Azimuth(_Angle)
                    Dim _Distnc As Double = SupExtStrings.ToDouble(_BlkPrp("Distance"))

                    Dim _DifX As Double = SupExtStrings.ToDouble(_BlkPrp("LabPnt X"))
                    Dim _DifY As Double = SupExtStrings.ToDouble(_BlkPrp("LabPnt Y"))

                    Dim _ApxPnt As Point3d = _BlkTmp.Position
                    ' The arc's far end lies at the bearing and Distance from the insertion point,
                    ' which serves as the arc's first point.
                    Dim _ArcPnt As Point3d = SupGenMath.PntPolar(_ApxPnt, _Bearing, _Distnc, Double.MinValue)

                    ' The three points passed to GenCurve are start, mid and end. For example, a
                    ' position of (100,200,10), LabPnt of (5,3) and a far-end Z of 14 give a mid
                    ' point of (105,203,12), since Z is the average of the two ends.
                    Dim _MidPnt As New Point3d(_ApxPnt.X + _DifX, _ApxPnt.Y + _DifY, (_ApxPnt.Z + _ArcPnt.Z) / 2)
                    ' The Using block disposes the GenCurve once the labels are built. Everything
                    ' that reads it, including both CrvTplEval calls, stays inside.
                    Using _AliFcd As New GenCurve(_ApxPnt, _MidPnt, _ArcPnt)

                        ' The text goes into the block definition, which is drawn scaled, so
                        ' offsets are divided by the scale factors. With an X scale of 2, a LabPnt
                        ' X of 5 becomes 2.5 in block units and shows at 5 in the drawing.
                        Dim _DifxFac As Double = _DifX / _BlkTmp.ScaleFactors.X
                        Dim _DifyFac As Double = SupExtStrings.ToDouble(_BlkPrp("LabPnt Y")) / _BlkTmp.ScaleFactors.Y
                        Dim _ptGapOrg As Point3d = New Point3d(_DifxFac, _DifyFac, _BlkTmp.Position.Z)

                        ' The arc centre is taken relative to the insertion point and scaled the
                        ' same way. The result is the centre as seen inside the block definition.
                        Dim _DifxAri As Double = (_AliFcd.CenPnt.X - _ApxPnt.X) / _BlkTmp.ScaleFactors.X
                        Dim _DifYAri As Double = (_AliFcd.CenPnt.Y - _ApxPnt.Y) / _BlkTmp.ScaleFactors.Y
                        Dim _ptGapArc As Point3d = New Point3d(_DifxAri, _DifYAri, _BlkTmp.Position.Z)

                        Dim _OffStaT As Double = (_ArcPnt.X - _ApxPnt.X) / _BlkTmp.ScaleFactors.X
                        Dim _OffStaP As Double = (_ArcPnt.Y - _ApxPnt.Y) / _BlkTmp.ScaleFactors.Y

                        Dim _BlkRec As BlockTableRecord
                        ' Editing the block table record changes the definition, so every
                        ' reference sharing this block shows the new label text.
                        _BlkRec = _BlkTmp.BlockTableRecord.GetObject(OpenMode.ForWrite)

                        ' Removes the existing DBText from the definition before new text is
                        ' added, so repeated updates replace the labels instead of stacking
                        ' copies.
                        SupExtBlockRec.EmptyContents(_BlkRec, New List(Of String)({"DBText"}))

                        Dim _LblAlis As New List(Of DBText)

                        ' The top and bottom label templates are each evaluated against the same
                        ' curve. The two TextRadial calls differ only in the template and in the
                        ' sixth argument, 1 or 2.
                        Dim _LblcrvT As String = MapCommon.CrvTplEval(_AliFcd, MapDefault.LblCrvTop)
                        _LblAlis.AddRange(MapCommon.TextRadial(_LblcrvT, _ptGapArc, _ptGapOrg, "", 1, 1, False).ToArray)

                        Dim _LblcrvB As String = MapCommon.CrvTplEval(_AliFcd, MapDefault.LblCrvBot)
                        _LblAlis.AddRange(MapCommon.TextRadial(_LblcrvB, _ptGapArc, _ptGapOrg, "", 1, 2, False).ToArray)

                        ' Each new text is appended to the definition and then registered with the
                        ' transaction. That second step is required for new objects, or they are
                        ' not committed with the transaction.
                        For Each _TxtAli As DBText In _LblAlis
                            _BlkRec.AppendEntity(_TxtAli)
                            _TrnMngr.AddNewlyCreatedDBObject(_TxtAli, True)
                        Next

                        ' The reference is refreshed so its display picks up the changed
                        ' definition.
                        SupExtEntity.Update(_BlkTmp)

                    End Using

                Case "CLM"

                ' Rebuilds a line or curve table from every LabTagBlk tag block whose own type
                ' code matches the table's code. Rows are ordered by tag number, and bearing,
                ' distance and arc values are measured from the object each tag points to.
                Case "CT1", "LT1"
                    If TypeOf _ObjEnt Is Table Then
                        ' One numeric format string, built from the drawing's LUPREC setting, is
                        ' reused for every distance, length and radius cell below.
                        Dim _Format As String = SupGenFormat.FormatStr(SupExtDatabase.ActDbs.Luprec, False)
                        Dim _LabCrd As New SortedDictionary(Of Integer, String)
                        Dim _Filter1 As New List(Of TypedValue)
                        ' Group code 0 filters by entity type (INSERT, a block reference) and code
                        ' 2 by block name, so only LabTagBlk references are selected.
                        _Filter1.Add(New TypedValue(0, "INSERT"))
                        _Filter1.Add(New TypedValue(2, "LabTagBlk"))
                        Dim _SelFil1 As New SelectionFilter(_Filter1.ToArray)
                        ' Scans the whole drawing. If nothing matches, _LabCrd stays empty and the
                        ' table is cut back to its title and header rows.
                        Dim _SelSet1 As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(_SelFil1)
                        If _SelSet1.Status = PromptStatus.OK Then
                            Dim _ObjIds As ObjectId() = _SelSet1.Value.GetObjectIds
                            For _ObjInd = 0 To _ObjIds.Length - 1
                                Dim _LabPnt As BlockReference = _ObjIds(_ObjInd).GetObject(OpenMode.ForRead)
                                Dim _LabXdt As Array = _LabPnt.GetXDataForApplication("DSMW_UPDATE").AsArray
                                Dim _LabTyp As String = CType(_LabXdt(1), TypedValue).Value
                                ' Tags for the other table kind are skipped, so a CT1 table lists
                                ' only CT1 tags and an LT1 table only LT1 tags.
                                If _LabTyp = _ObjTyp Then
                                    Dim _Attrib As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_LabPnt)
                                    Dim _Attrbs As String = _Attrib("TAGATT")
                                    Dim _AttrPt As String = SupExtPoint3d.ToStringXYZ(_LabPnt.Position, "")
                                    ' The first character of the tag text is dropped and the rest
                                    ' is read as the row key. "L12" gives 12, so the
                                    ' SortedDictionary puts L2 before L10. Two tags with the same
                                    ' number make Add throw.
                                    Dim _LabPos As Integer = SupExtStrings.ToInteger(_Attrbs.Substring(1))
                                    Dim _LabHdl As String = CType(_LabXdt(2), TypedValue).Value.ToString
                                    ' Tag text, position and source handle are packed into one
                                    ' "¦"-separated string, which is split again when its row is
                                    ' filled.
                                    _LabCrd.Add(_LabPos, _Attrbs & "¦" & _AttrPt & "¦" & _LabHdl)
                                End If
                            Next
                        End If
                        Dim _CurTbl As Table = _ObjEnt
                        ' Rows 0 and 1 are the title and header, so the table needs tag count plus
                        ' 2 rows. With 5 tags and 4 rows, 5-4+2=3 rows are inserted at index 2.
                        ' With 3 tags and 8 rows, 8-3-2=3 rows are deleted from index 2.
                        If _CurTbl.Rows.Count < _LabCrd.Count + 2 Then
                            Dim _NewRow As Integer = _LabCrd.Count - _CurTbl.Rows.Count + 2
                            _CurTbl.InsertRows(2, 1, _NewRow)
                        ElseIf _CurTbl.Rows.Count > _LabCrd.Count + 2 Then
                            Dim _DelRow As Integer = _CurTbl.Rows.Count - _LabCrd.Count - 2
                            _CurTbl.DeleteRows(2, _DelRow)
                        End If
                        ' The last row acts as the formatting model. Each data row copies its
                        ' height and its cells' alignment, style and text height, and is then
                        ' blanked. With no tags, this index is the header row and the loop does
                        ' not run.
                        Dim _RowLst As Integer = _CurTbl.Rows.Count - 1
                        For _RowTab = 2 To _CurTbl.Rows.Count - 1
                            _CurTbl.Rows(_RowTab).Height = _CurTbl.Rows(_RowLst).Height
                            For _ColTab = 0 To _CurTbl.Columns.Count - 1
                                _CurTbl.Cells(_RowTab, _ColTab).Alignment = _CurTbl.Cells(_RowLst, _ColTab).Alignment
                                _CurTbl.Cells(_RowTab, _ColTab).Style = _CurTbl.Cells(_RowLst, _ColTab).Style
                                _CurTbl.Cells(_RowTab, _ColTab).TextHeight = _CurTbl.Cells(_RowLst, _ColTab).TextHeight
                                _CurTbl.Cells(_RowTab, _ColTab).Value = ""
                            Next
                        Next
                        Dim _RowCtr As Integer = 2
                        ' Rows are filled in ascending tag number, from row 2 down.
                        For Each _LabDat As KeyValuePair(Of Integer, String) In _LabCrd
                            Dim _LabInf As String() = _LabDat.Value.Split("¦"c)
                            Dim _Bulge As Double = 0
                            Dim _LabHdl As String = _LabInf(2)
                            Dim _LabIdt As ObjectId = ObjectId.Null
                            Dim _LabPnt As Point3d = SupGenConvert.Str2P3D(_LabInf(1), "XYZ")
                            ' Snap works only on what the view shows, so a tag outside the current
                            ' view extents gets a message instead of values. Its row stays blank,
                            ' and the counter still advances.
                            If SupExtExtents3d.Encloses(SupExtEditor.CurrExtents(SupExtEditor.ActEdt), _LabPnt, False) Then
                                Dim _LabSnp As Point3d = SupExtEditor.ActEdt.Snap("_nea", _LabPnt)
                                ' The handle is stored as hexadecimal text. For example, "1A3"
                                ' parses to 419.
                                Dim _ObjHdl As Integer = Int32.Parse(_LabHdl, Globalization.NumberStyles.HexNumber)
                                Try
                                    ' If the handle lookup throws, the fallback searches a 0.2 by
                                    ' 0.2 crossing window around the snapped point. It uses the
                                    ' result only when exactly one arc, line or polyline crosses
                                    ' the window, and otherwise the row stays blank.
                                    _LabIdt = SupExtDatabase.ActDbs.GetObjectId(False, New Handle(_ObjHdl), 0)
                                Catch ex As Teigha.Runtime.Exception
                                    Dim _MngPnt1 As Point3d = New Point3d(_LabSnp.X - 0.1, _LabSnp.Y - 0.1, _LabSnp.Z)
                                    Dim _MngPnt2 As Point3d = New Point3d(_LabSnp.X + 0.1, _LabSnp.Y + 0.1, _LabSnp.Z)
                                    Dim _MngExt As New Extents3d(_MngPnt1, _MngPnt2)
                                    Dim _SelFil2 As New SelectionFilter(New TypedValue() {New TypedValue(0, "ARC,LINE,POLYLINE")})
                                    Dim _SelSet2 As PromptSelectionResult = SupExtEditor.ActEdt.SelectCrossingWindow(_MngExt.MinPoint, _MngExt.MaxPoint, _SelFil2)
                                    If _SelSet2.Status = PromptStatus.OK Then
                                        Dim _ObjLst As New List(Of ObjectId)(_SelSet2.Value.GetObjectIds)
                                        If _ObjLst.Count = 1 Then _LabIdt = _ObjLst(0)
                                    End If
                                End Try
                                If _LabIdt.IsValid Then
                                    ' The arc stays default-constructed unless the source is an
                                    ' Arc or a polyline segment with a bulge. The DELTA, LENGTH
                                    ' and RADIUS cells read whatever it holds.
                                    Dim _ArcLin As New CircularArc3d
                                    Dim _StrPnt As Point3d
                                    Dim _EndPnt As Point3d
                                    Dim _SegPrm As Double
                                    Dim _LabEnt As Entity = _LabIdt.GetObject(OpenMode.ForRead)
                                    ' The last part of the .NET type name picks the case, so
                                    ' "Teigha.DatabaseServices.Arc" becomes "Arc". Other entity
                                    ' types leave the start and end points at their defaults.
                                    Select Case SupExtStrings.SplitLast(_LabEnt.GetType.ToString, ".")
                                        Case "Arc"
                                            Dim _EntArc As Arc = _LabEnt
                                            _StrPnt = _EntArc.StartPoint
                                            _EndPnt = _EntArc.EndPoint
                                            _ArcLin = New CircularArc3d(_StrPnt, SupExtArc.MidPoint(_EntArc), _EndPnt)
                                        Case "Line"
                                            Dim _LinEnt As Line = _LabEnt
                                            _StrPnt = _LinEnt.StartPoint
                                            _EndPnt = _LinEnt.EndPoint
                                        Case "Polyline"
                                            Dim _Polynd As Polyline = _LabEnt
                                            Dim _PolPnt As New List(Of Point3d)
                                            For _Coord = 0 To _Polynd.NumberOfVertices - 1
                                                _PolPnt.Add(_Polynd.GetPoint3dAt(_Coord))
                                            Next
                                            ' The curve parameter at the snap point is floored to
                                            ' a vertex index, so 2.4 means the segment from vertex
                                            ' 2 to vertex 3. On a 4-vertex polyline, a parameter
                                            ' of 3.5 gives index 3, and the end wraps to vertex 0.
                                            _SegPrm = SupExtCurve.Segment(_Polynd, _LabSnp)
                                            Dim _SegOrg As Integer = Math.Floor(_SegPrm)
                                            _StrPnt = _PolPnt(_SegOrg)
                                            If _SegOrg < _PolPnt.Count - 1 Then
                                                _EndPnt = _PolPnt(_SegOrg + 1)
                                            Else
                                                _EndPnt = _PolPnt(0)
                                            End If
                                            ' The bulge at the segment's start vertex decides
                                            ' whether the segment is an arc. A non-zero bulge
                                            ' builds the arc from the chord and the bulge, and its
                                            ' sign sets the direction.
                                            _Bulge = _Polynd.GetBulgeAt(_SegOrg)
                                            If _Bulge <> 0 Then _ArcLin = CircularArcBy.ChordBulge(_StrPnt, _EndPnt, _Bulge, SupExtCircularArc.ArcDirFromBulge(_Bulge))
                                    End Select
                                    ' Bearing and distance always use the straight chord from
                                    ' start to end, so for arcs the DISTANCE or CHORD cell holds
                                    ' the chord length, not the arc length.
                                    Dim _Bearing As Double = SupGenMath.Azimuth(_StrPnt, _EndPnt)
                                    Dim _DisCrd As Double = SupGenMath.Distance(_StrPnt, _EndPnt, False)
                                    Dim _BrgCrd As String = SupGenFormat.FmtBearing(_Bearing, 0, 0)
                                    Dim _DstCrd As String = Format(_DisCrd, _Format)
                                    ' Columns are matched by their header text in row 1, in upper
                                    ' case, with English or Spanish names. Any other header gets
                                    ' an empty cell.
                                    For _ColTab = 0 To _CurTbl.Columns.Count - 1
                                        Dim _ColHdr As String = _CurTbl.Cells(1, _ColTab).TextString
                                        Select Case _ColHdr.ToUpper
                                            Case "LINE", "CURVE", "LÍNEA", "CURVA"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = _LabInf(0)
                                            Case "BEARING", "RUMBO", "COJINETE"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = _BrgCrd
                                            Case "DISTANCE", "CHORD", "DISTANCIA"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = _DstCrd
                                            Case "DELTA"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = SupGenFormat.FmtDmsAng(SupGenDouble.ToDegrees(SupExtCircularArc.InteriorAngle(_ArcLin)), 0)
                                            Case "LENGTH", "LONGITUD"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = Format(SupExtCircularArc.ArcLength2D(_ArcLin), _Format)
                                            Case "RADIUS", "RADIO"
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = Format(_ArcLin.Radius, _Format)
                                            Case Else
                                                _CurTbl.Cells(_RowCtr, _ColTab).Value = ""
                                        End Select
                                    Next
                                    ' The arc is disposed per row because a new CircularArc3d is
                                    ' created for every tag.
                                    _ArcLin.Dispose()
                                End If
                            Else
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unable to snap to point outside viewport !!!", True)
                            End If
                            _RowCtr = _RowCtr + 1
                        Next
                    End If
                ' Fills the TOPLINE and BOTLINE attributes of a line label from its dynamic Angle
                ' and Distance properties. A block with no dynamic properties is left as it is.
                Case "DD1"
                    Dim _BlkTmp As BlockReference = _ObjEnt
                    Dim _BlkAtr As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_BlkTmp)
                    Dim _BlkPrp As Dictionary(Of String, String) = SupExtBlockRef.GetProperties(_BlkTmp)
                    If _BlkPrp.Count > 0 Then
                        ' The block's rotation plus the Angle property gives the direction, which
                        ' is converted to a bearing the same way as in the CL1 branch.
                        Dim _Angle As Double = _BlkTmp.Rotation + SupExtStrings.ToDouble(_BlkPrp("Angle"))
                        Dim _Bearing As Double = SupGenMath.Math2Azimuth(_Angle)
                        Dim _Distnc As Double = SupExtStrings.ToDouble(_BlkPrp("Distance"))
                        Dim _TopLin As String = MapDefault.LblLinTop
                        Dim _BotLin As String = MapDefault.LblLinBot
                        ' Placeholders carry a precision from 0 to 8: [BR,n] is the bearing,
                        ' [HD,n] the distance, [NA,n] the angle and [SA,n] the south azimuth.
                        ' [HD,2] with a distance of 12.3456 uses "0.00" and gives "12.35". Only
                        ' the top line swaps spaces in the bearing for GenBrgSpc.
                        For _Count = 0 To 8
                            _TopLin = _TopLin.Replace("[BR," & _Count.ToString & "]", SupGenFormat.FmtBearing(_Bearing, _Count, 0).Replace(" ", MapDefault.GenBrgSpc))
                            _TopLin = _TopLin.Replace("[HD," & _Count.ToString & "]", _Distnc.ToString("0." & StrDup(_Count, "0")))
                            _TopLin = _TopLin.Replace("[NA," & _Count.ToString & "]", SupGenFormat.FmtDmsAng(_Bearing, _Count))
                            _TopLin = _TopLin.Replace("[SA," & _Count.ToString & "]", SupGenFormat.FmtDmsAng(SupGenMath.AzimuthSouth(_Bearing), _Count))
                            _BotLin = _BotLin.Replace("[BR," & _Count.ToString & "]", SupGenFormat.FmtBearing(_Bearing, _Count, 0))
                            _BotLin = _BotLin.Replace("[HD," & _Count.ToString & "]", _Distnc.ToString("0." & StrDup(_Count, "0")))
                            _BotLin = _BotLin.Replace("[NA," & _Count.ToString & "]", SupGenFormat.FmtDmsAng(_Bearing, _Count))
                            _BotLin = _BotLin.Replace("[SA," & _Count.ToString & "]", SupGenFormat.FmtDmsAng(SupGenMath.AzimuthSouth(_Bearing), _Count))
                        Next
                        _BlkAtr.Item("TOPLINE") = _TopLin
                        _BlkAtr.Item("BOTLINE") = _BotLin
                        SupExtBlockRef.SetAttributes(_BlkTmp, _BlkAtr)
                        ' The attributes are reoriented only when the LblTxtOri setting is on.
                        If MapDefault.LblTxtOri Then SupExtBlockRef.AttrOrient(_BlkTmp)
                    End If

                ' Regenerates offset curves described by a second XData set, DSMW_FEALNKOFS, under
                ' layout "1.0". Element 2 is the initial offset, element 3 the count, and from
                ' element 4 each entry is a triple of size, next value and handle of the old
                ' offset curve.
                Case "FLO"
                    Dim _OfsRbf As ResultBuffer = _ObjEnt.GetXDataForApplication("DSMW_FEALNKOFS")
                    If Not _OfsRbf Is Nothing Then
                        Dim _OfsXdt As Array = _OfsRbf.AsArray
                        Dim _EdtCrv As Curve = _ObjEnt
                        If CType(_OfsXdt(1), TypedValue).Value = "1.0" Then
                            Dim _IniOfs As String = CType(_OfsXdt(2), TypedValue).Value
                            Dim _PlnOfs As Integer = CType(_OfsXdt(3), TypedValue).Value
                            Dim _VtcInc As Integer = 4
                            ' The index moves by 3 per entry. With a count of 2, the entries sit
                            ' at elements 4 to 6 and 7 to 9.
                            For _VtcCnt As Integer = 1 To _PlnOfs
                                Dim _SizVtc As Double = CType(_OfsXdt(_VtcInc + 0), TypedValue).Value
                                Dim _VtcNxt As Double = CType(_OfsXdt(_VtcInc + 1), TypedValue).Value
                                Dim _ObjHdl As String = CType(_OfsXdt(_VtcInc + 2), TypedValue).Value.ToString
                                Dim _ObjHnd As Long = Int32.Parse(_ObjHdl, Globalization.NumberStyles.HexNumber)
                                ' A zero handle skips creating the offset, but the index still
                                ' advances, so later triples stay aligned.
                                If _ObjHnd > 0 Then
                                    Dim _ObjIdt As ObjectId = SupExtDatabase.ActDbs.GetObjectId(False, New Handle(_ObjHnd), 0)
                                    Dim _EntOfs As Entity = _ObjIdt.GetObject(OpenMode.ForRead)
                                    ' Offsets creates new curves. If exactly one comes back, it
                                    ' takes the old curve's color, layer and linetype, and the
                                    ' old-to-new pair is recorded in SwpDic. Otherwise every
                                    ' created id goes to DelLst. The old curve is not erased here.
                                    Dim _ListOf As List(Of ObjectId) = SupExtCurve.Offsets(_EdtCrv, _IniOfs, _SizVtc, _VtcNxt)
                                    If _ListOf.Count = 1 Then
                                        Dim _ObjOfs As ObjectId = _ListOf(0)
                                        Dim _CrvOfs As Curve = _ObjOfs.GetObject(OpenMode.ForWrite)
                                        _CrvOfs.Color = _EntOfs.Color
                                        _CrvOfs.LayerId = _EntOfs.LayerId
                                        _CrvOfs.LinetypeId = _EntOfs.LinetypeId
                                        SwpDic.Add(_ObjIdt, _ListOf(0))
                                    Else
                                        DelLst.AddRange(_ListOf.ToArray)
                                    End If
                                End If
                                _VtcInc = _VtcInc + 3
                            Next
                        End If
                    End If

                Case "FL1"

                    ' Reads a handle from element 2 and runs ObjectUpdate on the object it names.
                    ' That object must carry its own DSMW_UPDATE data, because the recursive call
                    ' reads it at the top.
                    Dim _ObjHdl As String = CType(_XData(2), TypedValue).Value.ToString
                    Dim _ObjHnd As Long = Int32.Parse(_ObjHdl, Globalization.NumberStyles.HexNumber)
                    Dim _ObjIdt As ObjectId = SupExtDatabase.ActDbs.GetObjectId(False, New Handle(_ObjHnd), 0)
                    ObjectUpdate(_ObjIdt)

                Case "FU1"

                    ' For a block, each attribute reference with fields is opened for write and
                    ' updated. Any other entity has its own fields updated directly.
                    If TypeOf _ObjEnt Is BlockReference Then

                        Dim _BlkRef As BlockReference = _ObjEnt

                        Using _BlkRef

                            For Each _ObjRef As ObjectId In _BlkRef.AttributeCollection

                                Using _AttRef As AttributeReference = _ObjRef.GetObject(OpenMode.ForWrite)

                                    If _AttRef.HasFields Then SupExtText.FieldUpdate(_AttRef)

                                End Using

                            Next

                        End Using

                    Else

                        If _ObjEnt.HasFields Then SupExtText.FieldUpdate(_ObjEnt)

                    End If

                Case "LC1", "LS1"

                    ' "???" is what the leader shows when LS1 cannot work out what the leader
                    ' points at.
                    Dim _LabTxt As String = "???"
                    Dim _LabLea As Leader = _ObjEnt
                    Dim _StrPnt As Point3d = _LabLea.StartPoint
                    Dim _ObjLea As ObjectId
                    Select Case _ObjTyp
                        Case "LC1"
                            _LabTxt = MapDefault.LblLeaCrd
                            For _ObjCnt = 0 To 8
                                ' The placeholders use the leader's start point: [NC,n] takes Y,
                                ' [EC,n] takes X and [ZC,n] takes Z, each with n fixed decimals. A
                                ' Y of 1234.5 with [NC,3] becomes "1234.500".
                                _LabTxt = _LabTxt.Replace("[NC," & _ObjCnt.ToString & "]", _StrPnt.Y.ToString("f" & _ObjCnt.ToString))
                                _LabTxt = _LabTxt.Replace("[EC," & _ObjCnt.ToString & "]", _StrPnt.X.ToString("f" & _ObjCnt.ToString))
                                _LabTxt = _LabTxt.Replace("[ZC," & _ObjCnt.ToString & "]", _StrPnt.Z.ToString("f" & _ObjCnt.ToString))
                            Next
                        Case "LS1"
                            ' The leader is erased only while the three osnaps run, so it cannot
                            ' be the object snapped to. It is restored straight after.
                            _LabLea.Erase(True)
                            Dim _OsnCen As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, _StrPnt, "_CEN", True)
                            Dim _OsnMid As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, _StrPnt, "_MID", True)
                            Dim _OsnEnd As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, _StrPnt, "_END", True)
                            _LabLea.Erase(False)
                            ' A snap result equal to the origin counts as no snap. A midpoint and
                            ' an endpoint are both required, and the presence of a centre decides
                            ' between a line label and an arc label.
                            If Not _OsnMid.Equals(New Point3d) Then
                                If Not _OsnEnd.Equals(New Point3d) Then
                                    If _OsnCen.Equals(New Point3d) Then
                                        ' The endpoint is projected through the midpoint to twice
                                        ' their distance, giving the other end of the segment. An
                                        ' end of (0,0) and a mid of (5,0) give (10,0).
                                        Dim _SegExt As Point3d = SupGenMath.PntPolar(_OsnEnd, SupGenMath.Azimuth(_OsnEnd, _OsnMid), SupGenMath.Distance(_OsnEnd, _OsnMid, False) * 2, Double.MinValue)
                                        Dim _OsnLis0 As List(Of Point3d) = New List(Of Point3d)(New Point3d() {_OsnMid, _OsnEnd, _OsnCen})
                                        ' The line label is written only when the start point
                                        ' differs from the average of the three snap points, with
                                        ' the centre at the origin, by more than 1e-8. Otherwise
                                        ' "???" stays.
                                        If Not SupGenMath.PntEqual(_StrPnt, SupExtPoint3d.Average(_OsnLis0), False, 0.00000001) Then
                                            _LabTxt = MapCommon.LinTplEval(_SegExt, _OsnEnd, MapDefault.LblLeaLin)
                                        End If
                                    Else
                                        ' The arc's other end is rebuilt by turning the
                                        ' centre-to-mid azimuth by the interior angle, one way or
                                        ' the other depending on the winding of mid, end and
                                        ' centre. The radius is the centre-to-mid distance.
                                        Dim _ArcBeg As Point3d = Point3d.Origin
                                        Dim _InAngle As Double = SupGenMath.AngleInt(_OsnCen, _OsnMid, _OsnEnd)
                                        Dim _InicBr1 As Double = SupGenMath.Azimuth(_OsnCen, _OsnMid) + 360
                                        Dim _Ending1 As Double = SupGenMath.Azimuth(_OsnCen, _OsnEnd) + 360
                                        Dim _OsnLis1 As List(Of Point3d) = New List(Of Point3d)(New Point3d() {_OsnMid, _OsnEnd, _OsnCen})
                                        If SupExtPoint3d.Clockwise(_OsnLis1) Then
                                            _ArcBeg = SupGenMath.PntPolar(_OsnCen, _InicBr1 - _InAngle, SupGenMath.Distance(_OsnCen, _OsnMid, False), Double.MinValue)
                                        Else
                                            _ArcBeg = SupGenMath.PntPolar(_OsnCen, _InicBr1 + _InAngle, SupGenMath.Distance(_OsnCen, _OsnMid, False), Double.MinValue)
                                        End If
                                        Dim _ArcCrv As New GenCurve(_ArcBeg, _OsnMid, _OsnEnd)
                                        _LabTxt = MapCommon.CrvTplEval(_ArcCrv, MapDefault.LblLeaCrv)
                                    End If
                                End If
                            End If
                    End Select
                    ' The label text goes into the leader's annotation MText, which is opened for
                    ' write through the same transaction.
                    _ObjLea = _LabLea.Annotation
                    Dim _TxtLea As MText = _ObjLea.GetObject(OpenMode.ForWrite)
                    _TxtLea.Contents = _LabTxt

                Case "LL1"

                    ' Builds a linetype legend. Element 2 is a block-name prefix, element 3 the
                    ' block scale in the table and element 4 the linetype scale for the sample
                    ' line.
                    If TypeOf _ObjEnt Is Table Then

                        Dim _Table As Table = _ObjEnt
                        Dim _Symbol As String = CType(_XData(2), TypedValue).Value
                        Dim _Scalar As Single = CType(_XData(3), TypedValue).Value
                        Dim _Spacng As Single = CType(_XData(4), TypedValue).Value

                        Dim _BlkDct As Dictionary(Of String, String) = SupExtDatabase.BlockDictionary(SupExtDatabase.ActDbs, False, False)
                        Dim _LtpTab As Dictionary(Of String, String) = SupExtDatabase.LtypeDictionary(SupExtDatabase.ActDbs, False)
                        Dim _DwgMdl As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        Dim _LtpNam As New SortedDictionary(Of String, String)
                        ' Collects every linetype used in model space. An entity set to BYLAYER is
                        ' counted under its layer's linetype instead. A name missing from the
                        ' linetype dictionary makes Item throw.
                        For Each _ObjIdt As ObjectId In _DwgMdl
                            Dim _EntObj As Entity = _ObjIdt.GetObject(OpenMode.ForRead)
                            Dim _LinNam As String = _EntObj.Linetype
                            If _LinNam.ToUpper = "BYLAYER" Then
                                Dim _LayObj As LayerTableRecord = _EntObj.LayerId.GetObject(OpenMode.ForRead)
                                Dim _LtpObj As LinetypeTableRecord = _LayObj.LinetypeObjectId.GetObject(OpenMode.ForRead)
                                _LinNam = _LtpObj.Name
                            End If
                            If Not _LtpNam.ContainsKey(_LinNam) Then _LtpNam.Add(_LinNam, _LtpTab.Item(_LinNam))
                        Next

                        ' A "ByLayer" entry is dropped so it gets no legend row.
                        _LtpNam.Remove("ByLayer")

                        Dim _BlkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(OpenMode.ForWrite)
                        For Each _Ltype As KeyValuePair(Of String, String) In _LtpNam
                            ' One sample block is kept per linetype, named from the prefix and the
                            ' linetype in upper case. For example, "lt_" and "Dashed" give
                            ' "LT_DASHED".
                            Dim _BlkNam As String = _Symbol.ToUpper & _Ltype.Key.ToUpper
                            If Not _BlkTbl.Has(_BlkNam) Then
                                Dim _BlkRef As ObjectId = SupExtDatabase.BlockAdd(SupExtDatabase.ActDbs, _BlkNam)
                                Dim _LabRef As BlockTableRecord = _BlkRef.GetObject(OpenMode.ForWrite)
                                Dim _LinRef As Line = SupExtBlockRec.AddLine(_LabRef, 0, 0, 10, 0).GetObject(OpenMode.ForWrite)
                                _LinRef.Linetype = _Ltype.Key
                                _LinRef.LinetypeScale = _Spacng
                            Else
                                ' An existing sample block is emptied and redrawn, so a changed
                                ' spacing value reaches old samples as well. A new block gets the
                                ' same 10-unit line.
                                Dim _LabRef As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, _BlkNam, OpenMode.ForWrite)
                                SupExtBlockRec.EmptyContents(_LabRef, Nothing)
                                Dim _LinRef As Line = SupExtBlockRec.AddLine(_LabRef, 0, 0, 10, 0).GetObject(OpenMode.ForWrite)
                                _LinRef.Linetype = _Ltype.Key
                                _LinRef.LinetypeScale = _Spacng
                            End If
                        Next

                        ' The data rows are resized to one per linetype. Columns are matched by
                        ' their Name property, not by header text.
                        SupExtTable.SetDataRowCount(_Table, _LtpNam.Count, 1)
                        Dim _RowCnt As Integer = SupExtTable.FirstRow(_Table)
                        For Each _NamVal As KeyValuePair(Of String, String) In _LtpNam
                            For _col = 0 To _Table.Columns.Count - 1
                                Dim _ColCur As Column = _Table.Columns.Item(_col)
                                Select Case _ColCur.Name
                                    Case "Example" : SupExtTable.SetBlock(_Table, _RowCnt, _col, _Symbol & _NamVal.Key, _Scalar)
                                    Case "Name" : _Table.Cells(_RowCnt, _col).Value = _NamVal.Key
                                    Case "Description" : _Table.Cells(_RowCnt, _col).Value = _NamVal.Value
                                End Select
                            Next
                            _RowCnt = _RowCnt + 1
                        Next

                        ' The layout is regenerated so the new rows and cell contents are measured
                        ' and drawn.
                        _Table.GenerateLayout()

                    End If

                Case "PLG"

                    ' The DXF class name decides whether the object is rebuilt as an arc through
                    ' three block positions or as a line between two.
                    If ObjOid.ObjectClass.Name = "AcDbArc" Then

                        Dim _ObjPlg As Arc = ObjOid.GetObject(OpenMode.ForWrite)
                        Using _ObjPlg

                            Dim _PlgXdt As Array = _ObjEnt.GetXDataForApplication("DSMW_UPDATE").AsArray
                            Dim _HdlIni As String = CType(_PlgXdt(2), TypedValue).Value
                            ' Elements 3 to 5 are resolved to the three blocks whose positions
                            ' define the arc, in order along it.
                            Dim _OidAri As ObjectId = SupExtObjectId.ObjMix2Oid(CType(_PlgXdt(3), TypedValue).Value)
                            Dim _OidCtr As ObjectId = SupExtObjectId.ObjMix2Oid(CType(_PlgXdt(4), TypedValue).Value)
                            Dim _OidFna As ObjectId = SupExtObjectId.ObjMix2Oid(CType(_PlgXdt(5), TypedValue).Value)
                            Dim _PntIni As Point3d, _PntCtr As Point3d, _PntFna As Point3d
                            If _OidAri.IsValid AndAlso _OidCtr.IsValid AndAlso _OidFna.IsValid Then
                                Dim _BlkAri As BlockReference = _OidAri.GetObject(OpenMode.ForRead)
                                _PntIni = _BlkAri.Position
                                Dim _BlkCtr As BlockReference = _OidCtr.GetObject(OpenMode.ForRead)
                                _PntCtr = _BlkCtr.Position
                                Dim _BlkFna As BlockReference = _OidFna.GetObject(OpenMode.ForRead)
                                _PntFna = _BlkFna.Position
                            End If

                            ' The arc is rebuilt only when all three positions were read.
                            If SupExtPoint3d.IsValid(_PntIni) AndAlso SupExtPoint3d.IsValid(_PntCtr) AndAlso SupExtPoint3d.IsValid(_PntFna) Then
                                ' The three-point CircularArc3d constructor makes an arc passing
                                ' through all three points, with the second one on the arc. Every
                                ' point is flattened to Z 0 first.
                                Dim _ArcCur As New CircularArc3d(SupExtPoint3d.Flattened(_PntIni, 0), SupExtPoint3d.Flattened(_PntCtr, 0), SupExtPoint3d.Flattened(_PntFna, 0))
                                Using _ArcCur
                                    ' CircularArc3d angles are measured from its reference vector,
                                    ' while Arc angles are measured from the plane's X axis. The
                                    ' vector's angle is added to convert. A vector at 30 degrees
                                    ' turns a start angle of 0 into about 0.5236 radians.
                                    Dim _Angle As Double = _ArcCur.ReferenceVector.AngleOnPlane(New Plane(_ArcCur.Center, _ArcCur.Normal))
                                    _ObjPlg.Center = _ArcCur.Center
                                    _ObjPlg.Normal = _ArcCur.Normal
                                    _ObjPlg.StartAngle = _ArcCur.StartAngle + _Angle
                                    _ObjPlg.EndAngle = _ArcCur.EndAngle + _Angle
                                    _ObjPlg.Radius = _ArcCur.Radius
                                End Using
                            End If
                        End Using

                    ElseIf ObjOid.ObjectClass.Name = "AcDbLine" Then

                        Dim _ObjPlg As Line = ObjOid.GetObject(OpenMode.ForWrite)
                        Using _ObjPlg

                            Dim _PlgXdt As Array = _ObjEnt.GetXDataForApplication("DSMW_UPDATE").AsArray
                            ' Elements 2 and 3 name the blocks at the line's start and end. If
                            ' either id is invalid, the line keeps its current endpoints.
                            Dim _OidIni As ObjectId = SupExtObjectId.ObjMix2Oid(CType(_PlgXdt(2), TypedValue).Value)
                            Dim _OidFna As ObjectId = SupExtObjectId.ObjMix2Oid(CType(_PlgXdt(3), TypedValue).Value)
                            Dim _PntIni As Point3d, _PntFna As Point3d
                            If _OidIni.IsValid AndAlso _OidFna.IsValid Then
                                Dim _BlkIni As BlockReference = _OidIni.GetObject(OpenMode.ForRead)
                                _PntIni = _BlkIni.Position
                                Dim _BlkFna As BlockReference = _OidFna.GetObject(OpenMode.ForRead)
                                _PntFna = _BlkFna.Position
                            End If
                            If SupExtPoint3d.IsValid(_PntIni) AndAlso SupExtPoint3d.IsValid(_PntFna) Then
                                _ObjPlg.StartPoint = _PntIni
                                _ObjPlg.EndPoint = _PntFna
                            End If

                        End Using
                    End If

                Case "PT1"

                    ' Lists every point in a group. Element 2 holds an alignment handle, element 3
                    ' the group name and element 4 the title text.
                    If TypeOf _ObjEnt Is Table Then

                        Dim _MtrTbl As Table = _ObjEnt
                        Dim _AliHdl As String = CType(_XData(2), TypedValue).Value
                        Dim _GrpNam As String = CType(_XData(3), TypedValue).Value
                        Dim _LayNot As String = CType(_XData(4), TypedValue).Value
                        Dim _Format As String = SupGenFormat.FormatStr(SupExtDatabase.ActDbs.Luprec, False)
                        Dim _Station As Double = 0
                        Dim _OfsSid As Double = 0
                        Dim _StaFmt As String = MapDefault.AliStaFmt
                        Dim _AliOid As ObjectId = ObjectId.Null

                        If SupExtStrings.IsValid(_AliHdl) Then
                            Dim _ObjInf As Alignments.AlignInfo = Alignments.GetInfo(_AliHdl)
                            _AliOid = _ObjInf.HorOid
                        End If

                        Dim _NtsPtG As List(Of SurveyPoint) = Points.GetGroup(_GrpNam)
                        ' The table is sized to the point count plus 2 rows. Rows 3 and beyond
                        ' copy their height and cell formatting from row 2, the first data row.
                        _MtrTbl.SetSize(_NtsPtG.Count + 2, _MtrTbl.Columns.Count)
                        For _Rows = 3 To _MtrTbl.Rows.Count - 1
                            _MtrTbl.Rows(_Rows).Height = _MtrTbl.Rows(2).Height
                            For _Cols = 0 To _MtrTbl.Columns.Count - 1
                                _MtrTbl.Cells(_Rows, _Cols).Alignment = _MtrTbl.Cells(2, _Cols).Alignment
                                _MtrTbl.Cells(_Rows, _Cols).TextHeight = _MtrTbl.Cells(2, _Cols).TextHeight
                            Next
                        Next

                        ' "[AliNam]" in the title is replaced by the alignment handle string, even
                        ' when that string is empty.
                        _MtrTbl.Cells(0, 0).Value = _LayNot.Replace("[AliNam]", _AliHdl)

                        Dim _RowCtr As Integer = 2
                        For Each _NtsRow As SurveyPoint In _NtsPtG
                            ' Without an alignment, the STATION and OFFSET columns stay empty.
                            If _AliOid.IsValid Then Alignments.StationOffset(_AliOid, _NtsRow.Northing, _NtsRow.Easting, _Station, _OfsSid)
                            For _Cols = 0 To _MtrTbl.Columns.Count - 1
                                Dim _ColNam As String = _MtrTbl.Cells(1, _Cols).TextString
                                Select Case _ColNam.ToUpper
                                    ' Columns are matched by the header text in row 1, in English
                                    ' or Spanish. LATITUDE and LONGITUDE cells are left as they
                                    ' were, and any other header is blanked.
                                    Case "POINT", "PUNTO" : _MtrTbl.Cells(_RowCtr, _Cols).Value = _NtsRow.Point
                                    Case "NORTH", "NORTHING", "NORTE" : _MtrTbl.Cells(_RowCtr, _Cols).Value = _NtsRow.Northing.ToString(_Format)
                                    Case "EAST", "EASTING", "ESTE" : _MtrTbl.Cells(_RowCtr, _Cols).Value = _NtsRow.Easting.ToString(_Format)
                                    Case "ELEV", "ELEVATION", "ELEVACIÓN" : _MtrTbl.Cells(_RowCtr, _Cols).Value = _NtsRow.Elevation.ToString(_Format)
                                    Case "DESCRIPTION", "DESCRIPCIÓN" : _MtrTbl.Cells(_RowCtr, _Cols).Value = _NtsRow.RawDescription
                                    ' With no alignment, STATION and OFFSET are written as empty
                                    ' strings.
                                    Case "STATION", "ESTACIÓN" : _MtrTbl.Cells(_RowCtr, _Cols).Value = IIf(_AliOid.IsValid, _Station.ToString(_StaFmt), "")
                                    Case "OFFSET", "COMPENSAR" : _MtrTbl.Cells(_RowCtr, _Cols).Value = IIf(_AliOid.IsValid, _OfsSid.ToString(_Format), "")
                                    Case "LATITUDE", "LATITUD"
                                    Case "LONGITUDE", "LONGITUD"
                                    Case Else : _MtrTbl.Cells(_RowCtr, _Cols).Value = ""
                                End Select
                            Next
                            _RowCtr = _RowCtr + 1
                        Next
                        _MtrTbl.GenerateLayout()

                    End If

                ' Moves a slope-arrow block onto the surface named by SURNAM in its DSMW_XDATA,
                ' points it toward the steepest fall and writes the grade in LABEL. A surface
                ' value at or below -32767 takes the fallback branch.
                Case "SA1"
                    Dim _BlkRef As BlockReference = _ObjEnt
                    'get bearing for block rotation
                    Dim _BlkOri As Double = _BlkRef.Rotation
                    Dim _BlkAtr As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_BlkRef)
                    Dim _BlkXDt As Dictionary(Of String, String) = SupExtEntity.GetExtended(_BlkRef, "DSMW_XDATA")
                    Dim _SurNam As String = _BlkXDt("SURNAM")

                    'update elevation and block position and store slope
                    Dim _ApxElv As Double = Surfaces.ElevAtPoint(_BlkRef.Position, _SurNam)
                    If _ApxElv > -32767 Then

                        _BlkRef.Position = New Point3d(_BlkRef.Position.X, _BlkRef.Position.Y, _ApxElv)

                        'calculate steepest slope using polar points at 3 degree increments
                        'and update block rotation toward the point of steepest slope
                        Dim _AziApx As Point3d, _GrdPnt As Double, _GrdMin As Double = Double.MaxValue, _PntSlp As Point3d, _ElvApx As Double
                        ' Samples 121 directions, from 0 to 360 inclusive in steps of 3, at a
                        ' distance of 2 from the block. The sample with the lowest grade from the
                        ' block's position is kept.
                        For _Azimth As Double = 0 To 360 Step 3
                            _AziApx = SupGenMath.PntPolar(_BlkRef.Position, _Azimth, 2, Double.MinValue)
                            _ElvApx = Surfaces.ElevAtPoint(_AziApx, _SurNam)
                            _AziApx = New Point3d(_AziApx.X, _AziApx.Y, _ElvApx)
                            _GrdPnt = SupGenMath.GradePerc(_BlkRef.Position, _AziApx)
                            If _GrdPnt < _GrdMin Then
                                _PntSlp = _AziApx
                                _GrdMin = _GrdPnt
                            End If
                        Next
                        ' The new rotation is computed from the kept sample point and the block
                        ' position.
                        _BlkOri = SupGenMath.AngleMath(_PntSlp, _BlkRef.Position)

                        'set label block attribute value
                        _BlkAtr("LABEL") = Format(_GrdMin, "0.0") & "%"
                    Else
                        ' In the fallback, the block is dropped to Z 0 through a 2D round trip,
                        ' its rotation is reset to 0 and the label becomes "????".
                        _BlkRef.Position = SupExtPoint2d.To3D(SupExtPoint3d.To2D(_BlkRef.Position))
                        _BlkOri = 0
                        _BlkAtr("LABEL") = "????"
                    End If

                    Dim _DifNum As Double = _BlkOri - _BlkRef.Rotation
                    ' The block is turned by the difference from its current rotation, about a
                    ' vertical axis through its position. Applying a rotation matrix instead of
                    ' assigning Rotation turns the attached attributes along with the block.
                    _BlkRef.TransformBy(Matrix3d.Rotation(_DifNum, New Vector3d(0, 0, 1), _BlkRef.Position))

                    SupExtBlockRef.SetAttributes(_BlkRef, _BlkAtr)

                    If MapDefault.LblTxtOri Then SupExtBlockRef.AttrOrient(_BlkRef)

                Case "SE1"

                    ' Sets a spot elevation block's Z, its ZVALUE text, its color and its
                    ' visibility state from the surface height at its position.
                    Dim _BlkRef As BlockReference = _ObjEnt
                    Dim _BlkAtr As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_BlkRef)
                    Dim _BlkXDt As Dictionary(Of String, String) = SupExtEntity.GetExtended(_BlkRef, "DSMW_XDATA")
                    Dim _SurNam As String = _BlkXDt("SURNAM")
                    Dim _ColOpt As String = _BlkXDt("COLOPT")
                    Dim _ApxElv As Double = Surfaces.ElevAtPoint(_BlkRef.Position, _SurNam)
                    If _ApxElv > -32767 Then

                        _BlkRef.Position = New Point3d(_BlkRef.Position.X, _BlkRef.Position.Y, _ApxElv)
                        _BlkAtr("ZVALUE") = _ApxElv.ToString(MapDefault.SurSptFmt)
                        ' COLOPT holds three color indexes in the order negative, zero, positive.
                        ' With "1,7,3", an elevation of -2.5 gets color 1, 0 gets 7 and 4.2 gets
                        ' 3.
                        Dim _ColArr As String() = _ColOpt.Split(",")
                        If _ApxElv < 0 Then
                            _BlkRef.ColorIndex = SupExtStrings.ToInteger(_ColArr(0))
                        ElseIf _ApxElv > 0 Then
                            _BlkRef.ColorIndex = SupExtStrings.ToInteger(_ColArr(2))
                        Else
                            _BlkRef.ColorIndex = SupExtStrings.ToInteger(_ColArr(1))
                        End If

                    Else
                        _BlkAtr("ZVALUE") = "????"
                    End If
                    SupExtBlockRef.SetAttributes(_BlkRef, _BlkAtr)

                    ' The visibility state follows the sign of the value read. A failed lookup, at
                    ' or below -32767, is negative, so such a block also gets "Negative".
                    Dim _VisPrp As String = "Zero"
                    If _ApxElv < 0 Then
                        _VisPrp = "Negative"
                    ElseIf _ApxElv > 0 Then
                        _VisPrp = "Positive"
                    End If

                    Dim _BlkPrp As New Dictionary(Of String, String)
                    _BlkPrp.Add("Visibility", _VisPrp)
                    SupExtBlockRef.SetProperties(_BlkRef, _BlkPrp)

                Case "SL1"

                    ' The dimension's text override is replaced with the slope template evaluated
                    ' between its two extension-line points.
                    Dim _ObjDim As AlignedDimension = _ObjEnt
                    Dim _PntLn1 As Point3d = _ObjDim.XLine1Point
                    Dim _PntLn2 As Point3d = _ObjDim.XLine2Point
                    _ObjDim.DimensionText = MapCommon.SlpTplEval(_PntLn1, _PntLn2, MapDefault.LblSlpTpl)

                ' Labels a block or multileader with its station and offset along the alignment
                ' named in element 2. It measures from the block's position or from the first
                ' vertex of the multileader's first leader line.
                Case "SO1"

                    Dim _SnpPnt As Point3d
                    Dim _AliRef As Object = CType(_XData(2), TypedValue).Value
                    Dim _AliOid As ObjectId = SupExtObjectId.ObjMix2Oid(_AliRef)

                    If TypeOf _ObjEnt Is BlockReference Then
                        Dim _BlkRef As BlockReference = _ObjEnt
                        _SnpPnt = _BlkRef.Position
                    ElseIf TypeOf _ObjEnt Is MLeader Then
                        Dim _LaeRef As MLeader = _ObjEnt
                        _SnpPnt = _LaeRef.GetVertex(0, 0)
                    End If

                    Dim _StaNum As Double, _OffStd As Double
                    ' Y is passed as the northing and X as the easting. When StationOffset returns
                    ' False, neither kind of label changes.
                    If Alignments.StationOffset(_AliOid, _SnpPnt.Y, _SnpPnt.X, _StaNum, _OffStd) Then

                        Dim _StaStr As String = _StaNum.ToString(MapDefault.AliStaFmt)
                        Dim _OfsStr As String = _OffStd.ToString(SupGenFormat.FormatStr(SupExtDatabase.ActDbs.Luprec, False))

                        If TypeOf _ObjEnt Is BlockReference Then
                            Dim _BlkRef As BlockReference = _ObjEnt
                            Dim _BlkAtr As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(_BlkRef)
                            _BlkAtr("STATION") = _StaStr
                            _BlkAtr("OFFSET") = _OfsStr
                            SupExtBlockRef.SetAttributes(_BlkRef, _BlkAtr)
                        ElseIf TypeOf _ObjEnt Is MLeader Then
                            Dim _LaeRef As MLeader = _ObjEnt
                            Dim _LblLea As String = MapDefault.AliLeaFmt
                            For _ObjCnt = 0 To 8
                                ' [ST,n] uses "0+00." with n decimals, and "+" is a literal in
                                ' .NET custom formats, so 1234.5 with n=2 becomes "12+34.50".
                                ' [OF,n] gives the offset with n decimals.
                                _LblLea = _LblLea.Replace("[ST," & _ObjCnt.ToString & "]", _StaNum.ToString("0+00." & StrDup(_ObjCnt, "0")))
                                _LblLea = _LblLea.Replace("[OF," & _ObjCnt.ToString & "]", _OffStd.ToString("0." & StrDup(_ObjCnt, "0")))
                            Next
                            Dim _LaeTxt As MText = _LaeRef.MText
                            _LaeTxt.Contents = _LblLea
                            ' The MText is read, edited and assigned back to the MLeader's MText
                            ' property so the new contents take effect on the leader.
                            _LaeRef.MText = _LaeTxt
                        End If

                    End If

                Case "ST1"

                    ' Counts symbols into a table. Element 2 set to "Y" adds model-space block
                    ' insert counts, and element 3 set to "Y" adds point symbol counts. Element 4,
                    ' if present, is the block scale, and it is 0 otherwise.
                    If TypeOf _ObjEnt Is Table Then
                        Dim _StrTbl As Table = _ObjEnt
                        Dim _Insert As String = CType(_XData(2), TypedValue).Value
                        Dim _Without As String = CType(_XData(3), TypedValue).Value
                        Dim _Scalar As Double = 0
                        If _XData.Length > 4 Then _Scalar = CType(_XData(4), TypedValue).Value
                        Dim _BlkTab As Dictionary(Of String, String) = SupExtDatabase.BlockDictionary(SupExtDatabase.ActDbs, False, False)
                        Dim _DwgMdl As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        Dim _BlkCnt As New SortedDictionary(Of String, Integer)
                        If _Insert = "Y" Then
                            Dim _BlkIns As Dictionary(Of String, Integer) = SupExtBlockRec.InsertCounts(_DwgMdl)
                            For Each _BlkIdt As KeyValuePair(Of String, Integer) In _BlkIns
                                If Not _BlkCnt.ContainsKey(_BlkIdt.Key) Then
                                    _BlkCnt.Add(_BlkIdt.Key, _BlkIdt.Value)
                                Else
                                    ' Counts from both sources are added by name, so 3 inserts of
                                    ' "TREE" plus 2 point symbols named "TREE" make one row with
                                    ' 5.
                                    _BlkCnt(_BlkIdt.Key) = _BlkCnt(_BlkIdt.Key) + _BlkIdt.Value
                                End If
                            Next
                        End If
                        If _Without = "Y" Then
                            Dim _SymDct As Dictionary(Of String, Integer) = Points.GetSymbols()
                            For Each _SymIdt As KeyValuePair(Of String, Integer) In _SymDct
                                If Not _BlkCnt.ContainsKey(_SymIdt.Key) Then
                                    _BlkCnt.Add(_SymIdt.Key, _SymIdt.Value)
                                Else
                                    _BlkCnt(_SymIdt.Key) = _BlkCnt(_SymIdt.Key) + _SymIdt.Value
                                End If
                            Next
                        End If
                        SupExtTable.SetDataRowCount(_StrTbl, _BlkCnt.Count, 1)
                        Dim _RowCnt As Integer = SupExtTable.FirstRow(_StrTbl)
                        For Each _CntVal As KeyValuePair(Of String, Integer) In _BlkCnt
                            For _col = 0 To _StrTbl.Columns.Count - 1
                                Dim _ColTab As Column = _StrTbl.Columns.Item(_col)
                                Select Case _ColTab.Name
                                    Case "Symbol" : SupExtTable.SetBlock(_StrTbl, _RowCnt, _col, _CntVal.Key, _Scalar)
                                    Case "Name" : _StrTbl.Cells.Item(_RowCnt, _col).Value = _CntVal.Key
                                    Case "Count" : _StrTbl.Cells.Item(_RowCnt, _col).Value = _CntVal.Value
                                    ' The Description cell is set only when the block dictionary
                                    ' has that name, and otherwise keeps its previous value.
                                    Case "Description" : If _BlkTab.ContainsKey(_CntVal.Key) Then _StrTbl.Cells.Item(_RowCnt, _col).Value = _BlkTab(_CntVal.Key)
                                End Select
                            Next
                            _RowCnt = _RowCnt + 1
                        Next
                    End If

                ' Redraws text that follows a curve inside the block's definition. The text
                ' parameters are in elements 2 to 8. When no single curve lies under the block, a
                ' plain MText of the string is drawn instead.
                Case "TAO"

                    Dim _InsTxt As Boolean = False

                    Dim _TxtPar As DrwTxtAlong.TextParameters
                    _TxtPar.DrwStr = CType(_XData(2), TypedValue).Value
                    _TxtPar.LinPos = CType(_XData(3), TypedValue).Value
                    _TxtPar.SpcFac = CType(_XData(4), TypedValue).Value
                    _TxtPar.TxtHgt = CType(_XData(5), TypedValue).Value
                    _TxtPar.TxtSty = SupExtObjectId.ObjMix2Oid(CType(_XData(6), TypedValue).Value.ToString)
                    _TxtPar.TxtRev = CType(_XData(7), TypedValue).Value
                    _TxtPar.VerOfs = CType(_XData(8), TypedValue).Value

                    Dim _BlkRef As BlockReference = _ObjEnt
                    Dim _BlkRec As BlockTableRecord = _BlkRef.BlockTableRecord.GetObject(OpenMode.ForWrite)

                    ' The block position is snapped to the nearest curve point, and a 0.2 by 0.2
                    ' crossing window around it is searched for curves.
                    Dim _SnpPnt As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, _BlkRef.Position, "_nea", True)
                    Dim _MngPnt1 As Point3d = New Point3d(_SnpPnt.X - 0.1, _SnpPnt.Y - 0.1, _SnpPnt.Z)
                    Dim _MngPnt2 As Point3d = New Point3d(_SnpPnt.X + 0.1, _SnpPnt.Y + 0.1, _SnpPnt.Z)
                    Dim _MngExt As New Extents3d(_MngPnt1, _MngPnt2)
                    Dim _CrvFil As New SelectionFilter(New TypedValue() {New TypedValue(0, SupExtCurve.CurveSelect)})
                    Dim _AlgSet As PromptSelectionResult = SupExtEditor.ActEdt.SelectCrossingWindow(_MngExt.MinPoint, _MngExt.MaxPoint, _CrvFil)

                    ' On a failed selection Value is Nothing, so it is tested first. More than one
                    ' curve also falls through to the MText fallback.
                    If _AlgSet.Value IsNot Nothing AndAlso _AlgSet.Value.GetObjectIds.Length = 1 Then

                        SupExtBlockRec.EmptyContents(_BlkRec, Nothing)

                        Dim _AlgOid As ObjectId = _AlgSet.Value.GetObjectIds()(0)
                        Dim _ArcLin As Curve = _AlgOid.GetObject(OpenMode.ForRead)
                        Dim _LblTxt As List(Of DBText) = DrwTxtAlong.Text(_ArcLin, _SnpPnt, _TxtPar)

                        Dim _OriAtr As Point3d = _BlkRef.Position
                        ' The text is built in drawing coordinates. Shifting it by the vector from
                        ' the insertion point to the origin puts it relative to the block's base.
                        ' A position of (500,300,0) gives a shift of (-500,-300,0).
                        Dim _DspTns As Vector3d = _OriAtr.GetVectorTo(New Point3d)

                        For Each _TxtObj As DBText In _LblTxt
                            _TxtObj.TransformBy(Matrix3d.Displacement(_DspTns))
                            _BlkRec.AppendEntity(_TxtObj)
                            _TrnMngr.AddNewlyCreatedDBObject(_TxtObj, True)
                        Next

                        SupExtEntity.Update(_BlkRef)
                        _InsTxt = True

                    End If

                    ' The fallback clears the definition and adds one top-left MText at the
                    ' origin, using the string, height and style from the XData.
                    If Not _InsTxt Then
                        SupExtBlockRec.EmptyContents(_BlkRec, Nothing)
                        Dim _HrTxEid As ObjectId = SupExtBlockRec.AddMtext(_BlkRec, Nothing, 0, AttachmentPoint.TopLeft, _TxtPar.DrwStr)
                        Dim _HrTxt As MText = _HrTxEid.GetObject(OpenMode.ForWrite)
                        _HrTxt.TextHeight = _TxtPar.TxtHgt
                        _HrTxt.TextStyleId = _TxtPar.TxtSty
                        SupExtEntity.Update(_BlkRef)
                    End If

            End Select

            _ObjEnt.Dispose()

        End If

    End Sub

End Class
