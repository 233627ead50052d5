' Draws rows of parking stalls as anonymous blocks in BricsCAD and reports on stall blocks already
' placed. Parking loads stall angle, length, width, stripe width and drawing style from the
' registry, then loops on a keyword prompt. Params edits the values in a dialog, Report tabulates
' selected stall blocks from their extended data, and Single or Double takes two picked points and
' draws one or two rows of stalls along that base line. Each drawn block carries Stalls, Style,
' Length, Width and Area under DSMW_XDATA, the data Report reads back. Ending the prompt writes
' the current values to the registry.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module DrwParkMod

    ''' <summary>
    ''' Runs as one interactive session: changes made through the prompts live only in the local
    ''' variables below until the loop ends, so a later drawing or report in the same session uses
    ''' the edited values.
    ''' </summary>
    Public Sub Parking()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        'Get defaults from registry 
        Dim RegKey As String = "DrwPrkGeo"
        Dim DrwEdg As String = SupExtRegistry.RegGetValue("MapWorks", RegKey, "DrwEdg", "On")
        Dim DrwMth As String = SupExtRegistry.RegGetValue("MapWorks", RegKey, "DrwMth", "Single")
        Dim StaAng As Double = SupExtRegistry.RegGetValue("MapWorks", RegKey, "StaAng", 90)
        Dim StaWid As Double = SupExtRegistry.RegGetValue("MapWorks", RegKey, "StaWid", 9.0)
        Dim StaLen As Double = SupExtRegistry.RegGetValue("MapWorks", RegKey, "StaLen", 19.0)
        Dim StrWid As Double = SupExtRegistry.RegGetValue("MapWorks", RegKey, "StrWid", 0.0)

        Dim BolDon As Boolean = False
        ' Each pass shows the current values, asks for one option and handles it; the loop ends
        ' only when the keyword prompt returns a status other than OK or Keyword.
        While BolDon = False 'Begin: Method Action Method Loop
            'Status of Method and Angle
            Dim msgStr As String = "DS> Angle:" & CStr(StaAng) & "°"
            ' The three distances are rounded to one decimal for display only; the variables keep
            ' full precision.
            msgStr = msgStr & ", Length:" & StaLen.ToString("0.0")
            msgStr = msgStr & ", Width:" & StaWid.ToString("0.0")
            msgStr = msgStr & ", Stripe:" & StrWid.ToString("0.0")

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "", True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, msgStr, True)

            Dim pk1 As PromptKeywordOptions = New PromptKeywordOptions("" & vbCrLf & "DS> Option ")
            pk1.Keywords.Add("Double")
            pk1.Keywords.Add("Params")
            pk1.Keywords.Add("Report")
            pk1.Keywords.Add("Single")
            ' The last drawing style chosen becomes the default keyword, so it carries over
            ' between passes and, through the registry, between runs.
            pk1.Keywords.Default = DrwMth
            pk1.AllowNone = True
            Dim pr1 As PromptResult = SupExtEditor.ActEdt.GetKeywords(pk1)

            If pr1.Status = PromptStatus.OK Or pr1.Status = PromptStatus.Keyword Then
                ' Upper-casing the result lets the case labels match; Single and Double reach Case
                ' Else.
                Select Case pr1.StringResult.ToUpper
                    Case "LENGTH" 'Get Stall Length
                        ' The prompt offers the current length as its default, and the variable
                        ' changes only when the prompt returns OK, so a cancel keeps the old
                        ' value.
                        Dim pd1 As PromptDoubleOptions = New PromptDoubleOptions("" & vbCrLf & "DS> Stall Length:")
                        pd1.DefaultValue = StaLen
                        Dim pr2 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(pd1)
                        If pr2.Status = PromptStatus.OK Then
                            StaLen = pr2.Value
                        End If
                    Case "PARAMS"
                        Dim MyEnv As Rectangle = SupExtEditor.WindowsRect(SupExtEditor.ActEdt)
                        Dim MyDlg As New DrwParkCls
                        ' Centres the dialog over the editor window: with a window top of 100, a
                        ' window height of 800 and a dialog 300 high, Top becomes 100 + (800 −
                        ' 300) / 2 = 350; Left is worked out the same way from the widths.
                        MyDlg.Top = MyEnv.Top + ((MyEnv.Height - MyDlg.Height) / 2)
                        MyDlg.Left = MyEnv.Left + ((MyEnv.Width - MyDlg.Width) / 2)
                        ' The angle goes into the dialog and comes back through integer
                        ' conversions, so after OK it holds a whole number of degrees.
                        MyDlg.StaAng.Text = SupGenDouble.ToInteger(StaAng)
                        MyDlg.StaLen.Value = StaLen
                        MyDlg.StaWid.Value = StaWid
                        MyDlg.StrWid.Value = StrWid
                        Bricscad.ApplicationServices.Application.ShowModalDialog(MyDlg)
                        ' Values are copied back only on OK; cancelling leaves all four settings
                        ' as they were, and the dialog is disposed either way.
                        If MyDlg.DialogResult = DialogResult.OK Then
                            StaAng = SupExtStrings.ToInteger(MyDlg.StaAng.Text)
                            StaLen = Convert.ToDouble(MyDlg.StaLen.Value)
                            StaWid = Convert.ToDouble(MyDlg.StaWid.Value)
                            StrWid = Convert.ToDouble(MyDlg.StrWid.Value)
                        End If
                        MyDlg.Dispose()
                        MyDlg = Nothing
                    Case "REPORT"
                        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Parking Blocks ...")
                        Dim SSTypVal As New List(Of TypedValue)
                        ' Only block references that pass both tests are kept: the block name must
                        ' match `*U*, where the backquote makes the first asterisk literal so only
                        ' names starting with *U pass, and the entity must carry DSMW_XDATA
                        ' extended data, as the blocks drawn below do.
                        SSTypVal.Add(New TypedValue(DxfCode.Operator, "<AND"))
                        SSTypVal.Add(New TypedValue(DxfCode.Start, "INSERT"))
                        SSTypVal.Add(New TypedValue(DxfCode.BlockName, "`*U*"))
                        SSTypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_XDATA"))
                        SSTypVal.Add(New TypedValue(DxfCode.Operator, "AND>"))
                        Dim SSF As New SelectionFilter(SSTypVal.ToArray)
                        Dim SSPr1 As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(SSF)
                        If SSPr1.Status = PromptStatus.OK Then
                            Dim Area As Double
                            Dim Stalls As Integer
                            Dim TotAre As Double = 0
                            Dim TotSta As Integer = 0
                            ' The transaction is used only to open the selected references for
                            ' reading, and it is committed after the table has been output.
                            Using Ta1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                Using DgvOut As New DataGridView
                                    DgvOut.AllowUserToAddRows = False
                                    DgvOut.RowHeadersVisible = False
                                    DgvOut.Columns.Add("COL000", "Stalls")
                                    DgvOut.Columns.Add("COL001", "Style")
                                    DgvOut.Columns.Add("COL002", "Length")
                                    DgvOut.Columns.Add("COL003", "Width")
                                    DgvOut.Columns.Add("COL004", "Area")
                                    DgvOut.Tag = "Parking Report"
                                    For Each ObjId In SSPr1.Value.GetObjectIds
                                        Dim StaXDt As Dictionary(Of String, String) = _
                                            SupExtEntity.GetExtended(CType(ObjId.GetObject(OpenMode.ForRead), BlockReference), "DSMW_XDATA")
                                        ' Area and Stalls are found by a case-insensitive key
                                        ' match and parsed to numbers; Style, Length and Width are
                                        ' looked up directly below and shown as stored strings.
                                        For Each KvPr1 As KeyValuePair(Of String, String) In StaXDt
                                            If KvPr1.Key.ToUpper = "AREA" Then
                                                Area = SupExtStrings.ToDouble(KvPr1.Value)
                                            ElseIf KvPr1.Key.ToUpper = "STALLS" Then
                                                Stalls = SupExtStrings.ToInteger(KvPr1.Value)
                                            End If
                                        Next
                                        'Add row data to output table.
                                        If Stalls > 0 And Area > 0 Then
                                            DgvOut.Rows.Add(Stalls.ToString, _
                                                            StaXDt("STYLE"), _
                                                            StaXDt("LENGTH"), _
                                                            StaXDt("WIDTH"), _
                                                            Area.ToString("0.000"))
                                            'Accumulate totals.
                                            TotAre += Area
                                            TotSta += Stalls
                                        End If
                                    Next
                                    ' A row of eight-dash separators is followed by the totals
                                    ' row; for example, blocks of 5 and 10 stalls with areas 855
                                    ' and 1710 give 15 and 2565.000.
                                    DgvOut.Rows.Add(StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"))
                                    DgvOut.Rows.Add(TotSta.ToString, "", "", "", TotAre.ToString("0.000"))
                                    'Output the DgvOut object to BricsCAD.
                                    SupExtDataGrid.PromptOutput(DgvOut)
                                End Using
                                Ta1.Commit()
                            End Using 'Ta1
                        End If
                    Case "STRIPE"
                        Dim pd1 As PromptDoubleOptions = New PromptDoubleOptions("" & vbCrLf & "DS> Stripe Width:")
                        pd1.DefaultValue = StrWid
                        Dim pr2 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(pd1)
                        If pr2.Status = PromptStatus.OK Then
                            StrWid = pr2.Value
                        End If
                    Case "WIDTH" 'Get Stall Width
                        Dim pd1 As PromptDoubleOptions = New PromptDoubleOptions("" & vbCrLf & "DS> Stall Width:")
                        pd1.DefaultValue = StaWid
                        Dim pr2 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(pd1)
                        If pr2.Status = PromptStatus.OK Then
                            StaWid = pr2.Value
                        End If
                    Case Else
                        ' Here the keyword is Single or Double; storing it makes it the next
                        ' default and the Style written into the block.
                        DrwMth = pr1.StringResult
                        Dim pp1 As PromptPointOptions = New PromptPointOptions("" & vbCrLf & "DS> First Point:")
                        Dim pr2 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(pp1)
                        If pr2.Status = PromptStatus.OK Then
                            Dim pp2 As PromptPointOptions = New PromptPointOptions("" & vbCrLf & "DS> Second Point:")
                            ' Using the first point as the base point gives a rubber-band line
                            ' while the second point is picked.
                            pp2.UseBasePoint = True
                            pp2.BasePoint = pr2.Value
                            Dim pr3 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(pp2)
                            If pr3.Status = PromptStatus.OK Then
                                'Make a list of points.
                                Dim Places As New List(Of Point3d)
                                Dim Lines As New List(Of Segment)
                                ' The direction and length come from the two picks, but the
                                ' geometry is built around the origin BegPnt; inserting the block
                                ' at the first picked point puts that origin there.
                                Dim BasAng As Double = SupGenMath.Azimuth(pr2.Value, pr3.Value)
                                Dim BasDis As Double = SupGenMath.Distance(pr2.Value, pr3.Value, False)

                                'Get the lengths of the parking area.
                                Dim BegPnt As New Point3d

                                ' The base line itself is the first segment added.
                                Dim EndPnt As Point3d = SupGenMath.PntPolar(BegPnt, BasAng, BasDis, Double.MinValue)
                                Lines.Add(New Segment(BegPnt, EndPnt))
                                'Establish the basic dimensions of the parking area.
                                Dim BasOfs As Double = StaWid
                                ' For any other angle the spacing is found geometrically: Pen is
                                ' the far end of a stall line at StaAng from the origin, Pen1 and
                                ' Pen2 come from PointLeft at stations 0 and StaLen with offset
                                ' StaWid, and the Y of where the Pen1–Pen2 line crosses the
                                ' direction toward (0, 100, 0) becomes the spacing.
                                If StaAng.Equals(90.0) = False Then
                                    Dim BasInt As New Point3d
                                    Dim Pen As Point3d = SupGenMath.PntPolar(Nothing, StaAng, StaLen, Double.MinValue)
                                    Dim Pen1 As Point3d = SupExtPoint3d.PointLeft(Nothing, Pen, 0, StaWid)
                                    Dim Pen2 As Point3d = SupExtPoint3d.PointLeft(Nothing, Pen, StaLen, StaWid)
                                    SupGenMath.PntIntDirDir(Nothing, New Point3d(0, 100, 0), Pen1, Pen2, BasInt)
                                    BasOfs = BasInt.Y
                                End If

                                Dim BegOft As Double = StaWid
                                Dim EndOft As Double = BasDis
                                Dim Inc As Double = BasOfs
                                ' Trace at 90° with width 9 and a base of 45: CurOft runs 9, 18,
                                ' 27, 36, 45. The last value is within 0.1 of the base length and
                                ' is skipped, so four stall lines are drawn and none lands on the
                                ' far end.
                                For CurOft As Double = BegOft To EndOft Step Inc
                                    If SupGenDouble.FuzzEqual(CurOft, BasDis, 0.1) = False Then
                                        Dim CurPnt As Point3d = SupGenMath.PntPolar(BegPnt, BasAng, CurOft, Double.MinValue)
                                        ' The foot of each stall line is kept so it can be added
                                        ' to the block as a point entity.
                                        Places.Add(CurPnt)
                                        ' These comparisons are case-sensitive and rely on the
                                        ' prompt returning the keywords exactly as they were
                                        ' declared.
                                        If pr1.StringResult = "Single" Then
                                            Dim StaPnt As Point3d = SupGenMath.PntPolar(CurPnt, BasAng + StaAng, StaLen, Double.MinValue)
                                            Lines.Add(New Segment(CurPnt, StaPnt))
                                        ElseIf pr1.StringResult = "Double" Then
                                            Dim StaPt1 As New Point3d
                                            Dim StaPt2 As New Point3d
                                            ' A double row draws a line on each side of the base;
                                            ' when the base azimuth is 180 or more, the stall
                                            ' angle is subtracted instead of added, so the lines
                                            ' lean the other way.
                                            If BasAng < 180 Then
                                                StaPt1 = SupGenMath.PntPolar(CurPnt, BasAng + StaAng, StaLen, Double.MinValue)
                                                StaPt2 = SupGenMath.PntPolar(CurPnt, BasAng + StaAng + 180, StaLen, Double.MinValue)
                                            Else
                                                StaPt1 = SupGenMath.PntPolar(CurPnt, BasAng - StaAng, StaLen, Double.MinValue)
                                                StaPt2 = SupGenMath.PntPolar(CurPnt, BasAng - StaAng + 180, StaLen, Double.MinValue)
                                            End If
                                            Lines.Add(New Segment(CurPnt, StaPt1))
                                            Lines.Add(New Segment(CurPnt, StaPt2))
                                        End If
                                    End If
                                Next
                                'Calculate the number of parking spots.
                                Dim BlkCnt As Integer = (BasDis \ BasOfs)
                                ' Example at 90°: 45 × 19 = 855, doubled to 1710 for a double row.
                                Dim BlkAre As Double = BasDis * StaLen * Math.Sin(StaAng * Math.PI / 180.0)
                                ' A double row doubles both the count and the area, matching the
                                ' two rows of lines drawn.
                                If pr1.StringResult = "Double" Then BlkCnt *= 2 : BlkAre *= 2
                                Using Ta1 As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                    ' Model space is opened for write because the block reference
                                    ' is appended there, while the new anonymous block receives
                                    ' all the geometry.
                                    Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                                    Dim AnoBlk As BlockTableRecord = SupExtDatabase.BlockAddAnon(SupExtDatabase.ActDbs)
                                    For Each Lin In Lines
                                        ' Every segment, including the base line, becomes a
                                        ' polyline with the stripe width, so a width of 0 gives
                                        ' thin lines.
                                        SupExtBlockRec.AddPolyline(AnoBlk, Lin.BegPnt, Lin.EndPnt, StrWid)
                                    Next
                                    For Each Pnt In Places
                                        SupExtBlockRec.AddPoint(AnoBlk, Pnt)
                                    Next
                                    ' Scale 1 and rotation 0 keep the block geometry exactly as
                                    ' built, with its origin on the first picked point.
                                    Dim insert As BlockReference = _
                                        SupExtBlockRec.AddInsert(MdlSpc, AnoBlk, pr2.Value, 1.0, 0.0, Nothing)
                                    'Process extended data for symbol.
                                    Dim StaXDt As New Dictionary(Of String, String)
                                    StaXDt.Add("Stalls", BlkCnt.ToString)
                                    StaXDt.Add("Style", DrwMth)
                                    StaXDt.Add("Length", StaLen.ToString("0.0"))
                                    StaXDt.Add("Width", StaWid.ToString("0.0"))
                                    StaXDt.Add("Area", BlkAre.ToString("0.000"))
                                    Dim Ent As Entity = insert
                                    SupExtEntity.SetExtended(Ent, StaXDt, "DSMW_XDATA")
                                    Ta1.Commit()
                                End Using 'Ta1
                                ' Redrawing shows the new block before the next prompt appears.
                                SupExtEditor.ActEdt.UpdateScreen()
                            End If
                        End If
                End Select

            Else
                BolDon = True
            End If
        End While 'End: Method Action Method Loop
        ' Runs on every exit from the loop, so the next run starts from the values last used,
        ' including the last drawing style.
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "DrwEdg", DrwEdg)
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "DrwMth", DrwMth)
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "StaAng", StaAng)
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "StaWid", StaWid)
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "StaLen", StaLen)
        SupExtRegistry.RegPutValue("MapWorks", RegKey, "StrWid", StrWid)
    End Sub
End Module
