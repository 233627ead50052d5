' Splits four-vertex polylines into a grid of rows and columns, drawing either the dividing lines
' or one closed polyline per cell. Figures come from one of two sources: a selection made with
' SelObj and kept in OidLst, or interior points the user picks, where a -BOUNDARY command builds a
' temporary polyline that is processed and then erased. Accept_Click checks the counts, passes
' each figure to BndProcess, and then reports any figure that was skipped. Settings are read from
' the registry on load and written back on close only when DialogResult is OK.
Imports System.Windows.Forms
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Oid = Teigha.DatabaseServices.ObjectId

Public Class FigSubdivide

    ''' <summary>
    ''' Replaced as a whole by each successful selection in SelObj_Click, and empty until then, so
    ''' accepting in selection mode without selecting processes nothing.
    ''' </summary>
    Private OidLst As New List(Of Oid)
    ''' <summary>
    ''' Used both as the registry subkey for the dialog settings and as the help topic key.
    ''' </summary>
    Private ObjKey As String = "FigSubDiv"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Dim FigCte As Boolean = False
        Try
            ' The parsed values are thrown away here; the only purpose is to fail on text that
            ' does not convert to Short. BndProcess parses the same text again.
            Dim ChkCol As Short = CShort(NumCol.Text)
            Dim ChkRow As Short = CShort(NumRow.Text)
        Catch
            MsgBox("The number of rows and columns must be numbers.")
            Exit Sub
        End Try
        If BndPln.Checked Then
            ProgressInit(ActEdt, "Processing: ", OidLst.Count)
            For Each ObjOid As Oid In OidLst
                If Not BndProcess(ObjOid) Then FigCte = True
                ProgressBump(ActEdt)
            Next
            ProgressStop(ActEdt)
        Else
            ' CMDECHO is saved and set to 0 while the boundary command runs, then restored after
            ' the pick loop ends.
            Dim CadEcho As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("CMDECHO"))
            Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", 0)
            Me.Hide()
            ' The loop repeats until the point prompt returns any status other than OK, such as a
            ' cancel.
            While True
                Dim PtrOpt As New PromptPointOptions(vbCrLf & "DS> Interior Point:")
                Dim PtrRes As PromptPointResult = ActEdt.GetPoint(PtrOpt)
                If PtrRes.Status = PromptStatus.OK Then
                    ' Captures the last object id before the boundary command runs. A larger id
                    ' afterwards means the command created a new entity; when no boundary is found
                    ' the id is unchanged and nothing is processed for that pick.
                    Dim BndCte As Oid = LastObjectId(ActDbs)
                    Dim BndWcs As Point3d = PtrRes.Value
                    ' Only the X and Y of the picked point are passed to the command, so its Z is
                    ' dropped.
                    Dim BndUcs As New Point2d(BndWcs.X, BndWcs.Y)
                    Using RetBuf As New ResultBuffer
                        RetBuf.Add(New TypedValue(LispDataType.Text, "_-BOUNDARY"))
                        RetBuf.Add(New TypedValue(LispDataType.Point2d, BndUcs))
                        RetBuf.Add(New TypedValue(LispDataType.Text, ""))
                        RunCommand(RetBuf)
                    End Using
                    Dim BndMax As Oid = LastObjectId(ActDbs)
                    If BndMax > BndCte Then
                        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
                            Dim BndEnt As Entity = BndMax.GetObject(OpenMode.ForWrite)
                            If TypeOf BndEnt Is Polyline Then
                                Dim BndPly As Polyline = BndEnt
                                RemoveInline(BndPly)
                                If Not BndProcess(BndMax) Then FigCte = True
                            End If
                            ' Commits before erasing so that the grid BndProcess added in its own
                            ' inner transaction is kept, while the temporary boundary itself is
                            ' removed.
                            Trans.Commit()
                        End Using
                        ObjectErase(ActDbs, BndMax)
                    End If
                Else
                    Exit While
                End If
            End While
            Bricscad.ApplicationServices.Application.SetSystemVariable("CMDECHO", CadEcho)
        End If
        ' FigCte is set whenever BndProcess returned False, in either mode.
        If FigCte Then MsgBox("One or more polygons contained more or less" & vbCrLf & _
                              "than four points and were not processed.")
        Me.Close()
    End Sub

    Private Sub BndOptChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BndPln.CheckedChanged, BndPik.CheckedChanged
        ' The selection button and its count label are usable only in selection mode.
        SelObj.Enabled = BndPln.Checked
        SelInf.Enabled = BndPln.Checked
    End Sub

    ''' <summary>
    ''' Returns False, without drawing anything, when the id does not open as a Polyline or the
    ''' polyline does not have exactly four vertices. Otherwise it adds the generated entities to
    ''' model space inside its own transaction.
    ''' </summary>
    Private Function BndProcess(ByVal ObjOid As Oid) As Boolean
        BndProcess = True
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim BlkTbr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            Dim FigPly As Polyline = TryCast(ObjOid.GetObject(OpenMode.ForRead), Polyline)
            If FigPly IsNot Nothing AndAlso FigPly.NumberOfVertices = 4 Then
                Dim W0, W1, W2, W3 As Point3d
                ' With NorOri checked, corners are taken as the vertices closest to the
                ' bounding-box corners, regardless of vertex order. For vertices
                ' (10,0),(10,5),(0,5),(0,0) this gives W0=(0,0), W1=(0,5), W2=(10,5) and
                ' W3=(10,0). Without it, the vertex order is used as stored.
                If NorOri.Checked Then
                    Dim PntLst As New List(Of Point3d)(FigPly.Points)
                    Dim PntMin As Point3d
                    Dim PntMax As Point3d
                    PntExtents(PntLst, PntMin, PntMax)
                    W0 = PntLst.ClosestTo(New Point3d(PntMin.X, PntMin.Y, 0), 0)
                    W1 = PntLst.ClosestTo(New Point3d(PntMin.X, PntMax.Y, 0), 0)
                    W2 = PntLst.ClosestTo(New Point3d(PntMax.X, PntMax.Y, 0), 0)
                    W3 = PntLst.ClosestTo(New Point3d(PntMax.X, PntMin.Y, 0), 0)
                Else
                    W0 = FigPly.GetPoint3dAt(0)
                    W1 = FigPly.GetPoint3dAt(1)
                    W2 = FigPly.GetPoint3dAt(2)
                    W3 = FigPly.GetPoint3dAt(3)
                End If
                Dim C As Short = CShort(NumCol.Text)
                Dim R As Short = CShort(NumRow.Text)
                ' Each edge is divided on its own: opposite edges W0-W3 and W1-W2 split by C, and
                ' W0-W1 and W3-W2 split by R. This lets division points match up even on
                ' non-parallel quadrilaterals. For example, W0-W3 of length 10 with C=4 gives
                ' DisB=2.5, so column lines start 2.5, 5 and 7.5 from W0.
                Dim DisA As Double = Distance(W1, W2, False) / C
                Dim DisB As Double = Distance(W0, W3, False) / C
                Dim DisD As Double = Distance(W0, W1, False) / R
                Dim DisC As Double = Distance(W3, W2, False) / R
                If GenLin.Checked Then
                    Dim Seg As New Segment
                    ' Draws C-1 interior lines from edge W0-W3 to edge W1-W2; with C=1 nothing is
                    ' drawn. The row loop below does the same with R.
                    For Col As Int32 = 1 To C - 1
                        Seg.BegPnt = PntPolar(W0, Azimuth(W0, W3), DisB * Col, Double.MinValue)
                        Seg.EndPnt = PntPolar(W1, Azimuth(W1, W2), DisA * Col, Double.MinValue)
                        AddLine(BlkTbr, Seg.BegPnt, Seg.EndPnt)
                    Next Col
                    For Row As Int32 = 1 To R - 1
                        Seg.BegPnt = PntPolar(W0, Azimuth(W0, W1), DisD * Row, Double.MinValue)
                        Seg.EndPnt = PntPolar(W3, Azimuth(W3, W2), DisC * Row, Double.MinValue)
                        AddLine(BlkTbr, Seg.BegPnt, Seg.EndPnt)
                    Next Row
                Else
                    ' Index 0 holds the lower row line or left column line of a cell, and index 1
                    ' the next one. IntDB0 and IntDB1 hold the row line's ends on edges W0-W1 and
                    ' W3-W2; IntDB2 and IntDB3 hold the column line's ends on edges W0-W3 and
                    ' W1-W2.
                    Dim IntDB0(1) As Point3d
                    Dim IntDB1(1) As Point3d
                    Dim IntDB2(1) As Point3d
                    Dim IntDB3(1) As Point3d
                    Dim IntIpt As Point3d
                    Dim FigPnt As New List(Of Point3d)
                    ' Pre-fills four slots so that indices 0 to 3 can be assigned for each cell.
                    ' The same list is reused and handed to AddLwPolyline for every cell.
                    For Pnt As Int32 = 0 To 3
                        FigPnt.Add(IntIpt)
                    Next Pnt
                    For Row As Int32 = 0 To R - 1
                        IntDB0(0) = PntPolar(W0, Azimuth(W0, W1), DisD * Row, Double.MinValue)
                        IntDB1(0) = PntPolar(W3, Azimuth(W3, W2), DisC * Row, Double.MinValue)
                        IntDB0(1) = PntPolar(W0, Azimuth(W0, W1), DisD * (Row + 1), Double.MinValue)
                        IntDB1(1) = PntPolar(W3, Azimuth(W3, W2), DisC * (Row + 1), Double.MinValue)
                        For Col As Int32 = 0 To C - 1
                            IntDB2(0) = PntPolar(W0, Azimuth(W0, W3), DisB * Col, Double.MinValue)
                            IntDB3(0) = PntPolar(W1, Azimuth(W1, W2), DisA * Col, Double.MinValue)
                            IntDB2(1) = PntPolar(W0, Azimuth(W0, W3), DisB * (Col + 1), Double.MinValue)
                            IntDB3(1) = PntPolar(W1, Azimuth(W1, W2), DisA * (Col + 1), Double.MinValue)
                            ' Each corner is the point PntIntDirDir writes to IntIpt for one row
                            ' line and one column line, taken in the order lower-left,
                            ' lower-right, upper-right, upper-left.
                            PntIntDirDir(IntDB0(0), IntDB1(0), IntDB2(0), IntDB3(0), IntIpt)
                            FigPnt(0) = IntIpt
                            PntIntDirDir(IntDB0(0), IntDB1(0), IntDB2(1), IntDB3(1), IntIpt)
                            FigPnt(1) = IntIpt
                            PntIntDirDir(IntDB0(1), IntDB1(1), IntDB2(1), IntDB3(1), IntIpt)
                            FigPnt(2) = IntIpt
                            PntIntDirDir(IntDB0(1), IntDB1(1), IntDB2(0), IntDB3(0), IntIpt)
                            FigPnt(3) = IntIpt
                            ' Adds one polyline per cell, so R*C in total; a 4 by 4 grid gives 16.
                            AddLwPolyline(BlkTbr, FigPnt, Nothing)
                        Next Col
                    Next Row
                End If
            Else
                BndProcess = False
            End If
            Trans.Commit()
        End Using
    End Function

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are written only when the dialog closes with an OK result.
        If DialogResult = Windows.Forms.DialogResult.OK Then
            RegPutValue("MapWorks", ObjKey, "NumRow", NumRow.Text)
            RegPutValue("MapWorks", ObjKey, "NumCol", NumCol.Text)
            RegPutValue("MapWorks", ObjKey, "BndPln", BndPln.Checked)
            RegPutValue("MapWorks", ObjKey, "BndPik", BndPik.Checked)
            RegPutValue("MapWorks", ObjKey, "GenLin", GenLin.Checked)
            RegPutValue("MapWorks", ObjKey, "GenPln", GenPln.Checked)
            RegPutValue("MapWorks", ObjKey, "NorOri", NorOri.Checked)
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' On first use the defaults are a 4 by 4 grid, selection mode, line output and normalized
        ' orientation.
        NumRow.Text = RegGetValue("MapWorks", ObjKey, "NumRow", "4")
        NumCol.Text = RegGetValue("MapWorks", ObjKey, "NumCol", "4")
        BndPln.Checked = RegGetValue("MapWorks", ObjKey, "BndPln", True)
        BndPik.Checked = RegGetValue("MapWorks", ObjKey, "BndPik", False)
        GenLin.Checked = RegGetValue("MapWorks", ObjKey, "GenLin", True)
        GenPln.Checked = RegGetValue("MapWorks", ObjKey, "GenPln", False)
        NorOri.Checked = RegGetValue("MapWorks", ObjKey, "NorOri", True)
    End Sub

    Private Sub SelObj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelObj.Click
        ActEdt.WriteMessage(vbLf & "DS> Select Figures ...")
        Dim FilDxf As New List(Of TypedValue)
        ' The filter admits arcs, lines, multilines and splines, but BndProcess acts only on
        ' entities that open as Polyline with four vertices. Every other entity is counted as
        ' skipped.
        FilDxf.Add(New TypedValue(DxfCode.Start, "ARC,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
        Dim FilObc As New SelectionFilter(FilDxf.ToArray)
        Dim PrmRes As PromptSelectionResult = ActEdt.GetSelection(FilObc)
        If PrmRes.Status = PromptStatus.OK Then
            OidLst = New List(Of Oid)(PrmRes.Value.GetObjectIds)
            SelInf.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"
        End If
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ' The registry key name also serves as the help topic.
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class ' FigSubdivide
