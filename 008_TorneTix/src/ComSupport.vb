' Turns an imported DataSet of tables into drawing entities, and asks the user at the command line
' for a direction or a slope. DrawDataSet loads the shared point list in _ALLPTS_, then walks the
' table catalogue in _ALLPRJ_ inside one transaction. For each table it builds points or
' lightweight polylines on a layer of its own, can attach the table's columns as extended data,
' and reprojects when the table's coordinate code differs from the drawing's. It then zooms to
' everything drawn. GetDirection offers six ways to get an angle in radians and keeps the last
' choice in the registry, while GetSlope takes degree, ratio or percent text and returns it as a
' percent.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Math
Imports System.ComponentModel
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
'-----------------------------------------------------------------------------------------------------------
''' <summary>
''' Draws imported dataset tables into model space and prompts the user for directions and slopes.
''' </summary>
Module ComSupport
    '===================================================================================
    Sub DrawDataSet(DatSet As DataSet, LayLst As List(Of String), ImpExt As Boolean, Optional ZomExt As Boolean = True)
        '-------------------------------------------------------------------------------
        'TEST DRAW PERFORMANCE
        '-------------------------------------------------------------------------------
        Dim BegDat As Date = Now
        ' Timing starts before any table is read, so the seconds echoed at the end cover point
        ' loading, entity creation, reprojection, zoom and commit. DoEvents lets the message
        ' appear before the long work begins.
        EchoString(ActEdt, "DS> Drawing Geometry ... ", False) : DoEvents()
        '------------------------------------------------------------------------------------
        Dim CadDwg As Database
        ' Grows with each table's extents after any reprojection, so the final zoom window is in
        ' drawing coordinates and covers every table drawn.
        Dim CadExt As Extents3d : CadExt = New Extents3d()
        '------------------------------------------------------------------------------------
        Dim DbfPts As DataTable : DbfPts = DatSet.Tables("_ALLPTS_")
        ' A blank point takes position 0 so that the indices stored in _CRDBEG_ and _CRDEND_ count
        ' from 1: index 1 is the first row of _ALLPTS_, index 2 the second, and so on.
        Dim CadPts As New List(Of Point3d) : CadPts.Add(New Point3d())
        For Each DbfRow As DataRow In DbfPts.Rows
            ' Each coordinate row becomes one 3D point; X, Y and Z are converted implicitly, so
            ' every row must hold numeric values in all three fields.
            Dim CadPnt As New Point3d(DbfRow("X"), DbfRow("Y"), DbfRow("Z"))
            CadPts.Add(CadPnt)
        Next
        '------------------------------------------------------------------------------------
        Dim DbfPrj As DataTable : DbfPrj = DatSet.Tables("_ALLPRJ_")
        CadDwg = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database()
        ' All entities of all selected tables are created in this one transaction and committed
        ' together after the zoom.
        Using CadTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            Dim CadSpc As BlockTableRecord = ModelSpace(CadDwg, OpenMode.ForWrite)
            Dim CadCodDwg As String = Project.DwgCodeGet()
            For Each DbfPrjRw As DataRow In DbfPrj.Rows
                ' Extents for this table alone are kept apart so they can be reprojected together
                ' with this table's objects before being merged into CadExt.
                Dim CadExtTbl As New Extents3d : CadExtTbl = New Extents3d()
                Dim DbfTblNam As String = DbfPrjRw("TblNam") : Dim ValLay As Boolean = True
                ' An empty layer list means every table in _ALLPRJ_ is drawn; otherwise only
                ' tables whose name is in the list, matched case-sensitively by List.Contains.
                If LayLst.Count > 0 Then ValLay = LayLst.Contains(DbfTblNam)
                If ValLay = True Then
                    Dim DbfTblCod As String = DbfPrjRw("EpsCod")
                    ' Turns the table's EPSG code into the project alias form so it can be
                    ' compared with the drawing code once the table's entities exist.
                    Dim CadCodPrj As String = Project.FindAliasFromEpsg(DbfTblCod)
                    Dim CadObjIds As New List(Of ObjectId)
                    ' Each table gets a layer named after the table, and every entity created for
                    ' that table is placed on it.
                    Dim CadLayObj As ObjectId = LayerAdd(CadDwg, DbfTblNam, -1)
                    Dim DbfTbl As DataTable : DbfTbl = DatSet.Tables(DbfTblNam)
                    Dim DbfShpTyp As String : DbfShpTyp = DbfPrjRw("ShpTyp")
                    Select Case DbfShpTyp
                        ' Point tables use only the begin index of each row, giving one DBPoint
                        ' per row at CadPts(_CRDBEG_).
                        Case "Point"
                            '---------------------------------------------------------------------------------------
                            For Each DbfTblRow As DataRow In DbfTbl.Rows
                                '-----------------------------------------------------------------------------------
                                Dim CadBegIdx As Integer = DbfTblRow("_CRDBEG_")
                                Dim CadPntLoc As Point3d : CadPntLoc = CadPts(CadBegIdx)
                                Dim cadDbPoint As DBPoint
                                cadDbPoint = SupExtBlockRec.AddPoint(CadSpc, CadPntLoc)
                                '-----------------------------------------------------------------------------------
                                cadDbPoint.LayerId = CadLayObj
                                '-----------------------------------------------------------------------------------
                                If ImpExt = True Then
                                    Dim DicDat As New Dictionary(Of String, String)
                                    For Each DbfTblCol As DataColumn In DbfTbl.Columns
                                        ' Columns whose names start or end with an underscore,
                                        ' such as _CRDBEG_, are internal and are left out; null
                                        ' cells are skipped as well, so only filled attributes go
                                        ' into the DSMW_XDATA extended data.
                                        If DbfTblCol.ColumnName.StartsWith("_") = False AndAlso
                                            DbfTblCol.ColumnName.EndsWith("_") = False AndAlso
                                            IsDBNull(DbfTblRow(DbfTblCol.ColumnName)) = False Then
                                            DicDat.Add(DbfTblCol.ColumnName, DbfTblRow(DbfTblCol.ColumnName))
                                        End If
                                    Next
                                    '-------------------------------------------------------------------------------
                                    SupExtEntity.SetExtended(cadDbPoint, DicDat, "DSMW_XDATA")
                                    '-------------------------------------------------------------------------------
                                End If
                                ' Table extents grow point by point in the table's own
                                ' coordinates; any reprojection is applied to the whole box
                                ' afterwards.
                                CadExtTbl.AddPoint(CadPntLoc)
                                CadObjIds.Add(cadDbPoint.ObjectId)
                            Next
                        Case "Polyline", "Polygon"
                            '---------------------------------------------------------------------------------------
                            For Each DbfTblRow As DataRow In DbfTbl.Rows
                                '-----------------------------------------------------------------------------------
                                Dim CadBegIdx As String = DbfTblRow("_CRDBEG_").ToString()
                                Dim CadEndIdx As String = DbfTblRow("_CRDEND_").ToString()
                                If IsNumeric(CadBegIdx) AndAlso
                                    IsNumeric(CadEndIdx) Then
                                    '-------------------------------------------------------------------------------
                                    Dim CadSegClo As Boolean = False
                                    Dim CadPntLst As New List(Of Point3d)
                                    ' The range is inclusive: begin 5 and end 8 gather CadPts 5,
                                    ' 6, 7 and 8, four vertices taken from rows 5 to 8 of
                                    ' _ALLPTS_.
                                    For CadIdx As Integer = CadBegIdx To CadEndIdx
                                        CadPntLst.Add(CadPts(CadIdx))
                                    Next
                                    ' When the vertex list tests as closed, it is rebuilt by
                                    ' SupExtPoint3d.Closed with a 1e-8 tolerance and the
                                    ' polyline's Closed flag is set.
                                    If SupExtPoint3d.IsClosed(CadPntLst) = True Then
                                        CadPntLst = SupExtPoint3d.Closed(CadPntLst, False, 0.00000001)
                                        CadSegClo = True
                                    End If
                                    Dim CadPolyLine As Polyline
                                    '-------------------------------------------------------------------------------
                                    CadPolyLine = SupExtBlockRec.AddLwPolyline(CadSpc, CadPntLst, Nothing)
                                    '-------------------------------------------------------------------------------
                                    CadPolyLine.LayerId = CadLayObj
                                    ' Polyline and Polygon rows are handled identically; whether
                                    ' the entity ends up closed depends only on the vertex test
                                    ' above, not on ShpTyp.
                                    CadPolyLine.Closed = CadSegClo
                                    '-------------------------------------------------------------------------------
                                    If ImpExt = True Then
                                        Dim DicDat As New Dictionary(Of String, String)
                                        For Each DbfTblCol As DataColumn In DbfTbl.Columns
                                            If DbfTblCol.ColumnName.StartsWith("_") = False AndAlso
                                                DbfTblCol.ColumnName.EndsWith("_") = False AndAlso
                                                IsDBNull(DbfTblRow(DbfTblCol.ColumnName)) = False Then
                                                DicDat.Add(DbfTblCol.ColumnName, DbfTblRow(DbfTblCol.ColumnName))
                                            End If
                                        Next
                                        '---------------------------------------------------------------------------
                                        SupExtEntity.SetExtended(CadPolyLine, DicDat, "DSMW_XDATA")
                                        '---------------------------------------------------------------------------
                                    End If
                                    ' GeometricExtents is read after AddLwPolyline has created the
                                    ' entity with its vertices, so the box reflects the drawn
                                    ' shape.
                                    CadExtTbl.AddExtents(CadPolyLine.GeometricExtents)
                                    CadObjIds.Add(CadPolyLine.ObjectId)
                                End If
                            Next
                    End Select
                    ' Reprojection happens only when both codes are valid and differ ignoring
                    ' case; otherwise the table's coordinates are used as they are.
                    If SupExtStrings.IsValid(CadCodDwg) = True AndAlso
                        SupExtStrings.IsValid(CadCodPrj) = True AndAlso Not (CadCodPrj.ToUpper = CadCodDwg.ToUpper) Then
                        Using CadPrjXfo As New ProjectX(CadCodPrj, CadCodDwg)
                            ' Objects and extents pass through the same ProjectX instance, so the
                            ' zoom window follows the moved geometry.
                            CadPrjXfo.TransformObjects(CadObjIds)
                            CadPrjXfo.TransformExtents(CadExtTbl)
                        End Using
                    End If
                    '--------------------------------------------------------------------------------------------
                    CadExt.AddExtents(CadExtTbl)
                End If
            Next
            '----------------------------------------------------------------------------------------------------
            If ZomExt = True Then ZoomWindow(ActEdt, CadExt.MinPoint, CadExt.MaxPoint, 0.05F)
            ' The status line shows while Commit runs and is cleared once it returns; each
            ' DoEvents lets the message repaint.
            SetStatus(ActEdt, "Committing Transaction") : DoEvents()
            CadTrn.Commit() : SetStatus(ActEdt, "") : DoEvents()
        End Using
        '-------------------------------------------------------------------------------
        EchoString(ActEdt, "DS> Drawing Geometry ... " &
                   Now.Subtract(BegDat).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
    End Sub
    '===================================================================================
    Function GetDirection(CurEdt As Editor, PmtStr As String, Optional KeyStr As String = "AngOpt") As Double
        '-------------------------------------------------------------------------------
        GetDirection = Double.NaN
        '-------------------------------------------------------------------------------
        Dim PmtKwd As New PromptKeywordOptions(vbCrLf & "DS> " & PmtStr & ":")
        PmtKwd.Keywords.Add("Azimuth") : PmtKwd.Keywords.Add("Bearing")
        PmtKwd.Keywords.Add("Insert") : PmtKwd.Keywords.Add("Line")
        PmtKwd.Keywords.Add("North") : PmtKwd.Keywords.Add("Points")
        ' The default keyword is the method chosen last time under this KeyStr in the MapWorks
        ' registry section, or Insert if none is stored, so callers passing their own KeyStr keep
        ' separate defaults.
        PmtKwd.Keywords.Default = RegGetValue("MapWorks", "AppGenSet", KeyStr, "Insert")
        Dim KwdRes As PromptResult = ActEdt.GetKeywords(PmtKwd)
        ' Both OK and Keyword statuses count as a choice; on cancel the function returns NaN
        ' without echoing or saving anything.
        If KwdRes.Status = PromptStatus.OK Or KwdRes.Status = PromptStatus.Keyword Then
                ''''''''''''''''''''''''''''''''''''''''
                Select Case KwdRes.StringResult
                    Case "Azimuth"
                        Dim PmtStr01 As New PromptStringOptions(vbCrLf & "DS> Azimuth (DDD.MMSS):")
                        '--------------------------------------------------------------------------
                        Dim AzmRes As PromptResult = ActEdt.GetString(PmtStr01)
                        If AzmRes.Status = PromptStatus.OK Then
                            ' The text is read as degrees, minutes and seconds packed as DDD.MMSS,
                            ' turned into decimal degrees, then converted from azimuth to a
                            ' mathematical angle.
                            Dim AzmAng As Double = Dms2DD(AzmRes.StringResult)
                            GetDirection = Azimuth2Math(AzmAng)
                        End If
                    Case "Bearing"
                        Dim PmtStr01 As New PromptStringOptions(vbCrLf & "DS> Bearing (QDD.MMSS):")
                        '--------------------------------------------------------------------------
                        Dim BrgRes As PromptResult = ActEdt.GetString(PmtStr01)
                        If BrgRes.Status = PromptStatus.OK Then
                            ' Quadrant bearing text is turned into an azimuth first, so Azimuth
                            ' and Bearing both finish with the same conversion.
                            Dim AzmAng As Double = BrgQua2Az(BrgRes.StringResult)
                            GetDirection = Azimuth2Math(AzmAng)
                        End If
                    Case "Insert"
                        Dim PmtStr01 As New PromptEntityOptions(vbCrLf & "DS> Pick North Arrow:")
                        '--------------------------------------------------------------------------
                        PmtStr01.SetRejectMessage("Selection Error !!!")
                        '--------------------------------------------------------------------------
                        PmtStr01.AddAllowedClass(GetType(BlockReference), True) : PmtStr01.AllowNone = False
                        '--------------------------------------------------------------------------
                        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(PmtStr01)
                        If EntRes.Status = PromptStatus.OK Then
                            Using CadTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
                                Dim CadBrf As BlockReference
                                CadBrf = EntRes.ObjectId.GetObject(OpenMode.ForRead)
                                ' Only block references can be picked, and the block's rotation is
                                ' returned unchanged, so a north arrow inserted at zero rotation
                                ' gives 0.
                                GetDirection = CadBrf.Rotation
                                CadTrn.Commit()
                            End Using
                        End If
                    Case "Line"
                        Dim PmtStr01 As New PromptEntityOptions(vbLf & "DS> Select Linear Segment:")
                        '--------------------------------------------------------------------------
                        PmtStr01.SetRejectMessage(vbLf & "DS> Selection Error !")
                        Dim LinRes As PromptEntityResult
                        LinRes = ActEdt.GetEntity(PmtStr01)
                        If LinRes.Status = PromptStatus.OK Then
                            Dim PntOsn As Point3d
                            ' The pick is first snapped onto the segment, and the midpoint and
                            ' endpoint snaps are taken from that point. The direction runs from
                            ' the midpoint toward the endpoint the snap returns, so the end picked
                            ' nearer decides which way the angle points.
                            PntOsn = GetOsnap(ActEdt, LinRes.PickedPoint, "_nea", True)
                            Dim MidPnt As Point3d
                            MidPnt = GetOsnap(ActEdt, PntOsn, "_mid", True)
                            Dim EndPnt As Point3d
                            EndPnt = GetOsnap(ActEdt, PntOsn, "_end", True)
                            GetDirection = AngleMath(MidPnt, EndPnt)
                        End If
                    '----------------------------------------------------------------------
                    Case "North"
                        ' North is the fixed angle PI/2, the positive Y direction in mathematical
                        ' convention.
                        GetDirection = DivideBy(PI, 2)
                    Case "Points"
                        ' The direction runs from the first picked point to the second; if either
                        ' pick is not valid, the result stays NaN.
                        Using CadTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
                            Dim FstPnt As Points.PickPoint
                            FstPnt = Points.SelectPoint("DS> First Point:", Nothing)
                            If FstPnt.ValPik = True Then
                                Dim SndPnt As Points.PickPoint
                                SndPnt = Points.SelectPoint("DS> Second Point:", FstPnt.PntLoc)
                                If SndPnt.ValPik = True Then
                                    GetDirection = AngleMath(FstPnt.PntLoc, SndPnt.PntLoc)
                                End If
                            End If
                            CadTrn.Commit()
                        End Using
                End Select
                '----------------------------------------------------------------------
                RegPutValue("MapWorks", "AppGenSet", KeyStr, KwdRes.StringResult)
                '--------------------------------------------------------------------------
                EchoString(ActEdt, String.Format("DS> Direction [{0}r], AZI:[{1}], BRG:[{2}]",
                                                 GetDirection.ToString("N6"),
                                                 FmtDmsAng(Math2Azimuth(GetDirection), 0),
                                                 FmtBearing(Math2Azimuth(GetDirection), 0, 0)), True)
        End If
    End Function
    '===================================================================================
    Function GetSlope(CurEdt As Editor, PmtStr As String, ByRef SlpVal As Double) As Boolean
        '-------------------------------------------------------------------------------
        GetSlope = False : Dim DefVal As String
        '-------------------------------------------------------------------------------
        DefVal = "" : DefVal &= ToDegrees(Atan(DivideBy(SlpVal, 100))).ToString() & "°, "
        DefVal &= SlpVal.ToString() & "%, "
        DefVal &= MultiplyBy(DivideBy(1, SlpVal), 100).ToString() & ":1"
        Dim SlpPrm As New PromptStringOptions(vbCrLf & "DS> " & PmtStr & " (" & DefVal & "):")
        ' Pressing Enter returns the current value as plain text, which falls through to the
        ' bare-number branch, so SlpVal keeps its value and the function still returns True.
        SlpPrm.DefaultValue = SlpVal.ToString() : SlpPrm.UseDefaultValue = True
        Dim AziRes As PromptResult = ActEdt.GetString(SlpPrm)
        If AziRes.Status = PromptStatus.OK Then
            ' The unit is picked by the symbol in the text, tested in this order: degrees, ratio,
            ' percent, then a bare number taken as percent. For example, 45° gives tan(45°)×100 =
            ' 100.
            If AziRes.StringResult.Contains("°") Then
                SlpVal = Math.Tan(Deg2Rad(SupExtStrings.ToDouble(AziRes.StringResult.Replace("°", "")))) * 100
            ElseIf AziRes.StringResult.Contains(":") Then
                Dim SlpLst As New List(Of String)(AziRes.StringResult.Split(":"c))
                ' A ratio is read as run over rise, so 2:1 gives 1/2×100 = 50, matching the ratio
                ' form shown in the prompt.
                SlpVal = (SupExtStrings.ToDouble(SlpLst(1)) / SupExtStrings.ToDouble(SlpLst(0))) * 100
            ElseIf AziRes.StringResult.Contains("%") Then
                SlpVal = SupExtStrings.ToDouble(AziRes.StringResult.Replace("%", ""))
            Else
                SlpVal = SupExtStrings.ToDouble(AziRes.StringResult)
            End If
            '----------------------------------------------------------------------------
            GetSlope = True
        End If
    End Function
    '===================================================================================
End Module
