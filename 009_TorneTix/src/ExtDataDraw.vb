' Collects picked objects in ObjSel_Click and runs every checked grid row against each object's
' DSMW_XDATA pairs in Accept_Click, all inside one transaction. New geometry is stamped with
' AppNam xdata so that a later run can find and erase it. LoadControl and TblSav move the grid to
' and from a text file whose fields are separated by "¦". The load handler restores the file path
' and options from the registry. The closing handler writes them back only after Accept has
' committed, so a cancelled or failed run leaves the stored settings alone.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

''' <summary>
''' This dialog applies a table of rules to objects carrying DSMW_XDATA, drawing hatches, block
''' inserts or MText for each match. Rule tables are kept as .xdc control files.
''' </summary>
Public Class ExtDataDraw
    Private CurFil As String = ""
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Set to True only just before the commit in Accept_Click and back to False by Cancel, so
    ''' settings are stored only when a run has finished.
    ''' </summary>
    Private SavReg As Boolean = False
    ''' <summary>
    ''' Filled by ObjSel_Click and replaced whole on each pick. Accept_Click walks this list, so
    ''' Accept stays disabled until it has been filled.
    ''' </summary>
    Private OidLst As List(Of ObjectId) = New List(Of ObjectId)()
    ''' <summary>
    ''' Registered application name stamped on everything this dialog draws. The Delete Old Geometry
    ''' filter selects by this same name, so changing it orphans geometry drawn earlier.
    ''' </summary>
    Private AppNam As String = "ZALSANOR_XDATADRAW"
    ''' <summary>
    ''' Subkey under "MapWorks" for the stored settings, and also the topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ExtDatDrw"
    Private Const FrmCap As String = "XData Draw"
    ''' <summary>
    ''' Runs everything in one transaction. If any step throws, the Using block disposes it
    ''' uncommitted and the erase of old geometry is rolled back along with the new drawing.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AcdBlkTblRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' SelectAll with a regapp filter spans the whole drawing, not just OidLst, so every
            ' earlier output of this dialog is erased.
            If DelOld.Checked Then
                Dim AcdResBuf As List(Of TypedValue) = New List(Of TypedValue)()
                AcdResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppNam))
                Dim AcdSelFtr As SelectionFilter = New SelectionFilter(AcdResBuf.ToArray)
                Dim AcdSelStt As PromptSelectionResult = ActEdt.SelectAll(AcdSelFtr)
                If AcdSelStt.Value IsNot Nothing Then ObjectErase(ActDbs, New List(Of ObjectId)(AcdSelStt.Value.GetObjectIds))
            End If

            ' Collects every entity drawn in this run, so they can all receive the AppNam stamp
            ' after the loop.
            Dim ExtOidLst As List(Of ObjectId) = New List(Of ObjectId)()
            ' Source objects that received a hatch, passed later to ModelFloat.
            Dim OldOidLst As List(Of ObjectId) = New List(Of ObjectId)()
            ProgressInit(ActEdt, "Processing: ", OidLst.Count)
            For Each ObjOid As ObjectId In OidLst
                Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
                Dim ExtDat As Dictionary(Of String, String) = SupExtEntity.GetExtended(ObjEnt, "DSMW_XDATA")
                ' Objects with no DSMW_XDATA pairs draw nothing but still advance the progress
                ' count.
                If ExtDat.Count > 0 Then
                    ' Rows are tried in grid order and each one is independent, so one object can
                    ' match several rows and get several drawings.
                    For OptIdx As Integer = 0 To PrcGrd.RowCount - 1
                        If PrcGrd(0, OptIdx).Value = True Then
                            Dim Rulexp As Boolean = False
                            Dim Rultxt As String = PrcGrd(1, OptIdx).Value
                            If Rultxt Is Nothing Then Rultxt = ""
                            ' Uppercasing the whole rule also uppercases the comparison value,
                            ' while the xdata value SrcFnd keeps its own case.
                            Rultxt = Rultxt.Trim.ToUpper
                            If Rultxt.Length > 0 Then
                                ' Splits on single spaces into key, operator and value. Any tokens
                                ' past the third are glued back onto the value, so "TYPE = OLD
                                ' ROAD" gives ["TYPE", "=", "OLD ROAD"].
                                Dim Rullst As List(Of String) = New List(Of String)(Rultxt.Split(New Char() {" "}))
                                If Rullst.Count > 3 Then
                                    For RulIdx As Integer = 3 To Rullst.Count - 1
                                        Rullst(2) += " " & Rullst.Item(RulIdx)
                                    Next
                                    Rullst(2) = Rullst(2).Trim
                                    Rullst.RemoveRange(3, Rullst.Count - 3)
                                End If
                                ' Every pair whose key equals the rule key, ignoring case, is
                                ' tested. A True result is never reset, so one matching pair is
                                ' enough.
                                For Each ExtDrc As KeyValuePair(Of String, String) In ExtDat
                                    Select Case ExtDrc.Key.ToUpper
                                        Case Rullst(0).ToUpper
                                            Dim SrcFnd As String = ExtDrc.Value
                                            Dim ValFnd As String()
                                            ' A comma splits the value into bounds for "><". With
                                            ' other operators only the first part, ValFnd(0), is
                                            ' used.
                                            If Rullst(2).Contains(",") Then
                                                ValFnd = Rullst(2).Split(New Char() {","})
                                            Else
                                                ReDim ValFnd(0) : ValFnd(0) = Rullst(2)
                                            End If
                                            ' Takes the numeric branch only when both the xdata
                                            ' value and the first operand parse as numbers.
                                            ' Otherwise the comparison is done on the strings.
                                            If IsNumeric(SrcFnd) And IsNumeric(ValFnd(0)) Then
                                                Select Case Rullst(1)
                                                    Case "="
                                                        If CDbl(SrcFnd) = CDbl(ValFnd(0)) Then Rulexp = True
                                                    Case "<"
                                                        If CDbl(SrcFnd) < CDbl(ValFnd(0)) Then Rulexp = True
                                                    Case "<="
                                                        If CDbl(SrcFnd) <= CDbl(ValFnd(0)) Then Rulexp = True
                                                    Case ">"
                                                        If CDbl(SrcFnd) > CDbl(ValFnd(0)) Then Rulexp = True
                                                    Case ">="
                                                        If CDbl(SrcFnd) >= CDbl(ValFnd(0)) Then Rulexp = True
                                                    Case "<>"
                                                        If CDbl(SrcFnd) <> CDbl(ValFnd(0)) Then Rulexp = True
                                                    ' Open range that excludes both ends. For "WIDTH ><
                                                    ' 2,5", a value of 3 passes the test, but 2 and 5
                                                    ' fail it.
                                                    Case "><"
                                                        If CDbl(SrcFnd) > CDbl(ValFnd(0)) And
                                                            CDbl(SrcFnd) < CDbl(ValFnd(1)) Then Rulexp = True
                                                End Select
                                            Else
                                                ' String comparisons. "<" and ">" order the text
                                                ' rather than the numbers, so "10" < "9" here.
                                                Select Case Rullst(1)
                                                    Case "="
                                                        If SrcFnd = ValFnd(0) = True Then Rulexp = True
                                                    Case "<"
                                                        If SrcFnd < ValFnd(0) Then Rulexp = True
                                                    Case "<="
                                                        If SrcFnd <= ValFnd(0) Then Rulexp = True
                                                    Case ">"
                                                        If SrcFnd > ValFnd(0) Then Rulexp = True
                                                    Case ">="
                                                        If SrcFnd >= ValFnd(0) Then Rulexp = True
                                                    Case "<>"
                                                        If SrcFnd <> ValFnd(0) Then Rulexp = True
                                                    Case "><"
                                                        If SrcFnd > ValFnd(0) And
                                                            SrcFnd < ValFnd(1) Then Rulexp = True
                                                    ' IS, EW and SW exist only in this text branch. A
                                                    ' numeric value such as "123" tested with "SW 12"
                                                    ' goes to the numeric branch and matches nothing.
                                                    Case "IS"
                                                        If SrcFnd.ToUpper = ValFnd(0).ToUpper = True Then Rulexp = True
                                                    Case "EW"
                                                        If SrcFnd.ToUpper.EndsWith(ValFnd(0).ToUpper) Then Rulexp = True
                                                    Case "SW"
                                                        If SrcFnd.ToUpper.StartsWith(ValFnd(0).ToUpper) Then Rulexp = True
                                                End Select
                                            End If
                                    End Select
                                Next
                            Else
                                ' An empty rule matches every selected object that has DSMW_XDATA.
                                Rulexp = True
                            End If
                            ' Columns 2 to 8 hold Draw, Option, Size, Rotate, Layer, Color and
                            ' Linetype, the same order TblSav writes after the Rule column.
                            If Rulexp Then
                                Dim RulDrw As String = PrcGrd(2, OptIdx).Value
                                Dim RulOpt As String = PrcGrd(3, OptIdx).Value
                                Dim RulSiz As String = PrcGrd(4, OptIdx).Value
                                Dim RulRot As String = PrcGrd(5, OptIdx).Value
                                Dim RulLay As String = PrcGrd(6, OptIdx).Value
                                Dim RulCol As String = PrcGrd(7, OptIdx).Value
                                Dim RulLtp As String = PrcGrd(8, OptIdx).Value
                                ' Vertex list of the source object. The centroid, the area and the
                                ' {ANGLE} rotation are all derived from it.
                                Dim ObjPts As List(Of Point3d) = SupExtEntity.Points(ObjEnt, 0.0)
                                Select Case RulDrw.ToUpper
                                    Case "HATCH"
                                        ' Hatches only outlines that enclose area, so open objects
                                        ' and zero-area objects are skipped. Option is the pattern
                                        ' name and Size is the pattern scale.
                                        If Area(ObjPts) > 0.0 Then
                                            Dim ObjHat As Hatch = AddHatch(AcdBlkTblRec, ObjOid, RulOpt.ToUpper, ToDouble(RulSiz))
                                            ExtOidLst.Add(ObjHat.ObjectId)
                                            OldOidLst.Add(ObjOid)
                                        End If
                                    Case "INSERT"
                                        ' Placed at the centroid of the source points. Option must
                                        ' name a block already in the drawing's block table.
                                        Using ObjBlkRef As BlockReference = New BlockReference(Centroid(ObjPts, CentroidMethod.Standard), CType(ActDbs.BlockTableId.GetObject(OpenMode.ForRead), BlockTable).Item(RulOpt))
                                            ObjBlkRef.SetDatabaseDefaults()
                                            Dim ScaValue As Double = 1.0
                                            ' An empty Size keeps scale 1. "[KEY]" reads the scale
                                            ' from that xdata pair, so "[SCALE]" with SCALE=2.5
                                            ' gives a uniform 2.5. Any other text is parsed as a
                                            ' number.
                                            If RulSiz.Length > 0 Then
                                                If RulSiz.Length > 2 And RulSiz.StartsWith("[") And RulSiz.EndsWith("]") Then
                                                    ScaValue = CDbl(ExtDat(Mid(RulSiz, 2, Len(RulSiz) - 2)))
                                                Else
                                                    ScaValue = CDbl(RulSiz)
                                                End If
                                            End If
                                            ObjBlkRef.ScaleFactors = New Scale3d(ScaValue, ScaValue, ScaValue)
                                            If RulRot.Length > 0 Then
                                                ' "{ANGLE}" aligns the insert with the first segment
                                                ' and needs at least two points. Any other text is
                                                ' degrees converted to radians. Unlike MText,
                                                ' inserts have no "[KEY]" rotation and always set
                                                ' their layer from the literal Layer text.
                                                If RulRot = "{ANGLE}" Then
                                                    If ObjPts.Count >= 2 Then
                                                        ObjBlkRef.Rotation = AngleMath(ObjPts(0), ObjPts(1))
                                                    End If
                                                Else
                                                    ObjBlkRef.Rotation = Deg2Rad(ToDouble(RulRot))
                                                End If
                                            End If
                                            ObjBlkRef.LayerId = LayerAdd(ActDbs, RulLay, -1)
                                            ObjBlkRef.ColorIndex = SupExtColorAcd.String2Index(RulCol)
                                            AcdBlkTblRec.AppendEntity(ObjBlkRef)
                                            Trans.AddNewlyCreatedDBObject(ObjBlkRef, True)
                                            ExtOidLst.Add(ObjBlkRef.ObjectId)
                                        End Using
                                    Case "MTEXT"
                                        ' Replaces each "[KEY]" in the Option text with that xdata
                                        ' value. For "Lot [NUM]" with NUM=12, "[" is found at 5
                                        ' and "]" at 9. The text becomes "Lot 12" and the search
                                        ' resumes at 7, where InStr finds no "[" and the loop
                                        ' ends.
                                        Dim MtxPos As Integer = 1
                                        Dim MtxBuf As String = RulOpt
                                        Do
                                            MtxPos = InStr(MtxPos, MtxBuf, "[")
                                            If MtxPos > 0 Then
                                                Dim XdaPos As Integer = InStr(MtxPos, MtxBuf, "]")
                                                If XdaPos > 0 Then
                                                    Dim XdaStr As String = Mid(MtxBuf, MtxPos, XdaPos - MtxPos + 1)
                                                    Dim XdaKey As String = Mid(XdaStr, 2, Len(XdaStr) - 2)
                                                    If ExtDat.ContainsKey(XdaKey) Then
                                                        MtxBuf = MtxBuf.Replace(XdaStr, ExtDat(XdaKey))
                                                        ' Resumes just past the inserted value, so any "["
                                                        ' inside the substituted text is never treated as a
                                                        ' placeholder.
                                                        XdaPos = MtxPos + Len(ExtDat(XdaKey))
                                                    End If
                                                    ' For an unknown key the placeholder stays in the
                                                    ' text, and the search continues from its closing
                                                    ' "]".
                                                    MtxPos = XdaPos
                                                Else
                                                    ' A "[" with no later "]" ends the scan, leaving the
                                                    ' rest of the text as it is.
                                                    MtxPos = 0
                                                End If
                                            End If
                                        Loop While MtxPos <> 0
                                        Dim ObjMtx As MText = New MText()
                                        ' Maps the list index onto the 1-based AttachmentPoint
                                        ' values. The stored default index 4 becomes 5, which is
                                        ' middle-centre.
                                        ObjMtx.Attachment = MtxAli.SelectedIndex + 1
                                        ObjMtx.Location = Centroid(ObjPts, CentroidMethod.Standard)
                                        ObjMtx.Height = 1.0
                                        ' Same rule as the insert scale: empty means height 1,
                                        ' "[KEY]" reads the height from xdata, and anything else
                                        ' is parsed as a number.
                                        If RulSiz.Length > 0 Then
                                            If RulSiz.Length > 2 And RulSiz.StartsWith("[") And RulSiz.EndsWith("]") Then
                                                ObjMtx.Height = CDbl(ExtDat(Mid(RulSiz, 2, Len(RulSiz) - 2)))
                                            Else
                                                ObjMtx.Height = CDbl(RulSiz)
                                            End If
                                        End If
                                        If RulRot.Length > 0 Then
                                            If RulRot = "{ANGLE}" Then
                                                If ObjPts.Count >= 2 Then
                                                    ObjMtx.Rotation = AngleMath(ObjPts(0), ObjPts(1))
                                                End If
                                            ElseIf RulRot.Length > 2 And RulRot.StartsWith("[") And RulRot.EndsWith("]") Then
                                                ObjMtx.Rotation = Deg2Rad(CDbl(ExtDat(Mid(RulRot, 2, Len(RulRot) - 2))))
                                            Else
                                                ObjMtx.Rotation = Deg2Rad(CDbl(RulRot))
                                            End If
                                        End If
                                        ObjMtx.Contents = MtxBuf
                                        ' An empty Layer keeps the database default layer. "[KEY]"
                                        ' uses the xdata value as the layer name, which LayerAdd
                                        ' creates if needed.
                                        If RulLay.Length > 0 Then
                                            If RulLay.Length > 2 And RulLay.StartsWith("[") And RulLay.EndsWith("]") Then
                                                ObjMtx.LayerId = LayerAdd(ActDbs, ExtDat(Mid(RulLay, 2, Len(RulLay) - 2)), -1)
                                            Else
                                                ObjMtx.LayerId = LayerAdd(ActDbs, RulLay, -1)
                                            End If
                                        End If
                                        ' An empty Color gives index 256, which is ByLayer.
                                        If RulCol.Length > 0 Then
                                            ObjMtx.ColorIndex = SupExtColorAcd.String2Index(RulCol)
                                        Else
                                            ObjMtx.ColorIndex = 256
                                        End If
                                        AcdBlkTblRec.AppendEntity(ObjMtx)
                                        Trans.AddNewlyCreatedDBObject(ObjMtx, True)
                                        ExtOidLst.Add(ObjMtx.ObjectId)
                                End Select
                            End If
                        End If
                    Next
                End If
                ProgressBump(ActEdt)
            Next
            ProgressStop(ActEdt)
            ' The application name must be registered before any entity can carry xdata under it,
            ' so this comes before the stamping loop.
            RegAppAdd(ActDbs, AppNam)
            Using XOEBuf As New ResultBuffer()
                XOEBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppNam)) : XOEBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "2.0"))
                ' Every hatch, insert and MText drawn above is stamped with AppNam xdata holding
                ' "2.0", so that Delete Old Geometry finds it on the next run.
                For Each EntOid As ObjectId In ExtOidLst : CType(EntOid.GetObject(OpenMode.ForWrite), Entity).XData = XOEBuf : Next
            End Using
            ' Runs only when hatches were drawn. SORTENTS 127 turns on draw-order sorting for all
            ' operations before the source outlines are passed to ModelFloat.
            If OldOidLst.Count > 0 Then
                Application.SetSystemVariable("SORTENTS", 127)
                ModelFloat(ActDbs, OldOidLst)
            End If
            ' The flag is set before Commit, and Me.Close fires FormClosing, which saves the
            ' settings.
            SavReg = True : Trans.Commit()
        End Using
        Me.Close()
    End Sub
    ''' <summary>
    ''' Clearing the flag stops FormClosing from writing settings, even after an earlier successful
    ''' run in this session.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        SavReg = False : Me.Close()
    End Sub
    Private Sub ClpCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClpCut.Click
        Cut(PrcGrd)
    End Sub
    Private Sub ClpCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClpCpy.Click
        Copy(PrcGrd)
    End Sub
    Private Sub ClpPst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClpPst.Click
        Paste(PrcGrd)
    End Sub
    Private Sub ExpTbl_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles ExpTbl.Click
        SendToTable(PrcGrd)
    End Sub
    Private Sub ExpWrd_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles ExpWrd.Click
        SendToWord(PrcGrd, False)
    End Sub
    Private Sub ExpExl_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles ExpExl.Click
        SendToExcel(PrcGrd, False)
    End Sub
    ''' <summary>
    ''' Reads an .xdc file: a header "AlreMex XDC &lt;version&gt;", a row count, a column-title line
    ''' that is skipped, then one "¦"-separated line per row. A file with any other header leaves
    ''' the grid empty.
    ''' </summary>
    Private Sub LoadControl()
        If CurFil.Length > 0 AndAlso IO.File.Exists(CurFil) Then
            PrcGrd.Rows.Clear() : PrcGrd.SuspendLayout()
            Using ExtRdr = New IO.StreamReader(CurFil, System.Text.Encoding.Default)
                Dim ExtHdr As String = ExtRdr.ReadLine
                If ExtHdr.StartsWith("AlreMex XDC") Then
                    ' The count line must parse as an integer, because it is converted implicitly.
                    ' Rows.Add(RowCnt) adds that many blank rows, and the loop then fills them.
                    Dim RowCnt As Integer = ExtRdr.ReadLine : PrcGrd.Rows.Add(RowCnt) : ExtRdr.ReadLine
                    For RowIdx As Integer = 0 To RowCnt - 1
                        Dim ThsLin As String() = ExtRdr.ReadLine.Split(CChar("¦"))
                        For ColIdx As Integer = 0 To ThsLin.Length - 1
                            If ColIdx = 0 Then
                                ' Only "Y" checks the row. Any other text, including "y", leaves
                                ' it unchecked.
                                PrcGrd(ColIdx, RowIdx).Value = IIf(ThsLin(0) = "Y", True, False)
                            Else
                                If ColIdx <= 5 OrElse Not ExtHdr.EndsWith("1.0") Then PrcGrd(ColIdx, RowIdx).Value = ""
                                ' Version 1.0 files have no Rotate column, so from field 5 onward
                                ' each field moves one column right. Example: field 5 of a 1.0
                                ' line is Layer and goes into column 6. The blank written just
                                ' before leaves Rotate as "" rather than Nothing; past column 5 a
                                ' 1.0 line blanks nothing, which would clear the value just moved.
                                If ExtHdr.EndsWith("1.0") Then
                                    If ColIdx < 5 Then
                                        PrcGrd(ColIdx, RowIdx).Value = ThsLin(ColIdx).Trim
                                    Else
                                        PrcGrd(ColIdx + 1, RowIdx).Value = ThsLin(ColIdx).Trim
                                    End If
                                Else
                                    PrcGrd(ColIdx, RowIdx).Value = ThsLin(ColIdx).Trim
                                End If
                            End If
                        Next
                    Next
                End If
                ExtRdr.Close()
            End Using : PrcGrd.ResumeLayout()
            ' The caption and column layout are updated even when the header did not match and no
            ' rows were loaded.
            PrcGrd.Columns(0).Width = 24 : PrcGrd.Columns(7).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells : PrcGrd.Columns(9).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells : PrcGrd.CurrentCell = Nothing : Me.Text = "XData Draw - [" & CurFil & "]" : DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Stored only after a committed run, so changing options and then cancelling does not persist
    ''' them.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If SavReg Then
            RegPutValue("MapWorks", ObjKey, "CurFil", CurFil)
            RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)
            RegPutValue("MapWorks", ObjKey, "CloDat", CloDat.Checked)
            RegPutValue("MapWorks", ObjKey, "MtxAli", MtxAli.SelectedIndex)
        End If
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' Defaults apply when nothing is stored: Delete Old Geometry and CloDat both checked, and
        ' alignment index 4. The last file is reloaded if IsValid accepts the path.
        CurFil = RegGetValue("MapWorks", ObjKey, "CurFil", "") : DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)
        CloDat.Checked = RegGetValue("MapWorks", ObjKey, "CloDat", True) : MtxAli.SelectedIndex = RegGetValue("MapWorks", ObjKey, "MtxAli", 4) : IsInit = False
        If IsValid(CurFil) Then LoadControl()
        ' Accept_Click iterates OidLst, so Accept stays off until ObjSel_Click has supplied a
        ' selection.
        Accept.Enabled = False
    End Sub
    Private Sub ObjSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ObjSel.Click
        Dim AcdResBuf As List(Of TypedValue) = New List(Of TypedValue)()
        ' Only objects carrying DSMW_XDATA can be picked.
        AcdResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_XDATA")) : Dim SelFtr As SelectionFilter = New SelectionFilter(AcdResBuf.ToArray())
        Dim SelStt As PromptSelectionResult = ActEdt.GetSelection(SelFtr)
        If SelStt.Status = PromptStatus.OK Then
            ' A new pick replaces the earlier list rather than adding to it.
            OidLst = New List(Of ObjectId)(SelStt.Value.GetObjectIds()) : ObjRes.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"
            Accept.Enabled = True : Accept.Focus()
        End If
    End Sub
    Private Sub PrtDat_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles PrtDat.Click
        SendToBrowser(PrcGrd)
    End Sub
    Private Sub PrcGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PrcGrd.CurrentCellDirtyStateChanged
        ' Commits the edit as soon as the cell changes, so toggling a checkbox updates its Value
        ' at once instead of waiting until focus leaves the cell.
        If PrcGrd.IsCurrentCellDirty Then PrcGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub
    ''' <summary>
    ''' Fills user-added rows with "" rather than Nothing. Accept_Click calls ToUpper and Length on
    ''' these cells, which would throw on Nothing.
    ''' </summary>
    Private Sub PrcGrd_DefaultValuesNeeded(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs) Handles PrcGrd.DefaultValuesNeeded
        With e.Row
            .Cells("PrcTog").Value = True : .Cells("PrcRul").Value = ""
            .Cells("PrcDrw").Value = "" : .Cells("PrcOpt").Value = ""
            .Cells("PrcSiz").Value = "" : .Cells("PrcRot").Value = ""
            .Cells("PrcLay").Value = "" : .Cells("PrcCol").Value = ""
            .Cells("PrcLtp").Value = "" : .Cells("PrcDes").Value = ""
        End With
    End Sub
    Private Sub RowAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowAdd.Click
        ' Same reason as DefaultValuesNeeded: a new row is checked and all its text cells are set
        ' to "" rather than left as Nothing.
        SupExtDataGrid.RowAdd(PrcGrd) : PrcGrd.Item(0, PrcGrd.RowCount - 1).Value = True
        For ColIdx As Integer = 1 To PrcGrd.Columns.Count - 1 : PrcGrd.Item(ColIdx, PrcGrd.RowCount - 1).Value = "" : Next
    End Sub
    Private Sub RowDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowDel.Click
        RowDelete(PrcGrd)
    End Sub
    Private Sub RowDwn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowDwn.Click
        MoveRowsDown(PrcGrd)
    End Sub
    Private Sub RowIns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowIns.Click
        RowInsert(PrcGrd)
    End Sub
    Private Sub RowUpp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowUpp.Click
        MoveRowsUp(PrcGrd)
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    Private Sub TblNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TblNew.Click
        ' Clearing CurFil detaches the grid from the file that was open, so a later save asks for
        ' a path and the stored path becomes empty on the next committed run.
        PrcGrd.Rows.Clear() : Me.Text = FrmCap : CurFil = ""
    End Sub
    Private Sub TblOpn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TblOpn.Click
        Dim OptFrm As OpenFileDialog = New OpenFileDialog()
        OptFrm.Filter = "XData Control File (*.xdc)|*.xdc" : OptFrm.Title = "Select Data File"
        If OptFrm.ShowDialog() = DialogResult.OK Then CurFil = OptFrm.FileName : LoadControl() : Me.Focus()
    End Sub
    Private Sub TblSav_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TblSav.Click
        Dim SavFrm As SaveFileDialog = New SaveFileDialog()
        ' With OverwritePrompt off, choosing an existing file replaces it without asking.
        SavFrm.Filter = "XData Control File (*.xdc)|*.xdc" : SavFrm.Title = "Specify Output File" : SavFrm.OverwritePrompt = False
        If SavFrm.ShowDialog() = DialogResult.OK Then
            CurFil = SavFrm.FileName
            Using Writer As IO.StreamWriter = New IO.StreamWriter(CurFil, False, System.Text.Encoding.Default)
                ' Always writes version 2.0 with all grid columns. LoadControl then reads Rotate
                ' in its own column, without the version 1.0 shift.
                Writer.WriteLine("AlreMex XDC 2.0")
                Writer.WriteLine(PrcGrd.RowCount.ToString)
                Writer.WriteLine("*¦Rule¦Draw¦Option¦Size¦Rotate¦Layer¦Color¦Linetype¦Description")
                For RowIdx As Integer = 0 To PrcGrd.RowCount - 1
                    For ColIdx As Integer = 0 To PrcGrd.ColumnCount - 1
                        If ColIdx = 0 Then
                            ' Writes the toggle as "Y" or "N", the form LoadControl reads back.
                            Writer.Write(IIf(PrcGrd(ColIdx, RowIdx).Value = True, "Y", "N"))
                        Else
                            Dim FldVal As String = PrcGrd(ColIdx, RowIdx).Value
                            If FldVal Is Nothing Then FldVal = ""
                            Writer.Write(FldVal.Trim)
                        End If
                        ' Separators go only between fields, never after the last one.
                        Writer.Write(IIf(ColIdx < PrcGrd.ColumnCount - 1, "¦", ""))
                    Next
                    Writer.WriteLine()
                Next
                Writer.Close()
            End Using : Me.Text = "XData Draw - [" & CurFil & "]"
        End If
    End Sub
End Class
