' Edits a list of horizontal and vertical offsets linked to a selected Polyline or Polyline3d,
' previews them as a section sketch and saves them as offset entities plus XData on that curve.
' FigLod_Click stores the picked curve in FigOid and fills WrkGrd from its DSMW_FEALNKOFS XData.
' Grid edits run PreviewUpdate and RedrawAll on PicPan. FigSav_Click erases the entities recorded
' by handle, creates new ones through Offsets and rewrites the XData. IsInit holds back previews
' while rows are filled in bulk, and LstOfs keeps the last saved pairs, which are persisted in the
' registry at close and reloaded by GetLst_Click.
Imports Bricscad.ApplicationServices
Imports Bricscad.Runtime
Imports Bricscad.EditorInput
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports System.Globalization.NumberStyles
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO

Public Class FigLinkOffsets

    ''' <summary>
    ''' Starts True so that CellValueChanged raised while the form is being built does no preview;
    ''' MainForm_Load clears it at the end.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Last saved offsets as "off,hgt" pairs joined by "|", written in invariant culture, e.g.
    ''' "1.5,0.2|-3,0".
    ''' </summary>
    Private LstOfs As String = ""
    Private FigOid As ObjectId = ObjectId.Null
    Private FigPts As New List(Of Point3d)
    Private OffCol As New ObjectIdCollection
    Private ObjKey As String = "FigLnkOfs"

    ''' <summary>
    ''' Rebuilds the grid from LstOfs with the handle column set to 0, so a later save erases
    ''' nothing and only creates new entities.
    ''' </summary>
    Private Sub GetLst_Click(sender As Object, e As EventArgs) Handles GetLst.Click
        Dim LstStr() As String
        Dim NewStr() As String
        If LstOfs.Length > 0 Then
            WrkGrd.Rows.Clear()
            LstStr = LstOfs.Split("|"c)
            ' No preview while a row is being filled.
            IsInit = True
            For Each NewVal As String In LstStr
                NewStr = NewVal.Split(","c)
                WrkGrd.Rows.Add(Double.Parse(NewStr(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(NewStr(1), Globalization.CultureInfo.InvariantCulture), 0)
            Next
            IsInit = False
            PreviewUpdate()
            RedrawAll(PicPan)
        Else
            MsgBox("No Previous Offsets Stored")
        End If
    End Sub

    ''' <summary>
    ''' Saves the three settings under the ObjKey section, which are the same keys that
    ''' MainForm_Load reads back.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        RegPutValue("MapWorks", ObjKey, "AddSur", AddSur.Checked)
        RegPutValue("MapWorks", ObjKey, "FloDir", FloDir.Text)
        RegPutValue("MapWorks", ObjKey, "LstOfs", LstOfs)
        DrawClear(ActEdt)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' KeyPreview lets MainForm_KeyDown see Escape even while the grid has focus.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        AddSur.Checked = RegGetValue("MapWorks", ObjKey, "AddSur", True)
        FloDir.Text = RegGetValue("MapWorks", ObjKey, "FloDir", "Normal")
        LstOfs = RegGetValue("MapWorks", ObjKey, "LstOfs", "")
        Me.KeyPreview = True
        IsInit = False
    End Sub

    Private Sub FigLod_Click(sender As Object, e As EventArgs) Handles FigLod.Click
        Dim ObjBuf As ResultBuffer
        Dim ObjVal As Array
        Dim StrFlo As String
        Dim ObjPB As Double
        Dim ObjLD As Double
        Dim ObjTK As Integer
        Dim ObjCt As Integer
        Dim EntStg As String
        Dim EntHnd As Long

        ' The form stays hidden during the pick and is shown again at the end, whether or not a
        ' curve was selected.
        FormHide(ActEdt, Me, False)

        Dim FigEnt As New PromptEntityOptions(ControlChars.Lf & "DS> Select Figure: ")
        FigEnt.SetRejectMessage(ControlChars.Lf & "DS> Selection Error !")
        FigEnt.AddAllowedClass(GetType(Polyline), True)
        FigEnt.AddAllowedClass(GetType(Polyline3d), True)
        Dim FigRes As PromptEntityResult = ActEdt.GetEntity(FigEnt)

        If FigRes.Status = PromptStatus.OK Then
            WrkGrd.Rows.Clear()
            FigOid = FigRes.ObjectId
            Dim CurDbs As Database = Application.DocumentManager.MdiActiveDocument.Database
            Using CurTrs As Transaction = CurDbs.TransactionManager.StartTransaction
                Dim FigCrv As Curve = CType(FigOid.GetObject(OpenMode.ForRead), Curve)
                FigPts = SupExtEntity.Points(FigCrv, 0)
                ' Takes the point 1 unit along the curve, or the end point when the curve is
                ' shorter (a 0.4-long curve gives its end), so the pointer shows the start
                ' direction.
                Dim NxtPnt As Point3d = FigCrv.GetPointAtDist(Math.Min(1, FigCrv.GetDistanceAtParameter(FigCrv.EndParam)))
                Dim NxtAng As Double = Azimuth(FigCrv.StartPoint, NxtPnt)
                DrawPointer(ActEdt, FigCrv.StartPoint, NxtAng, 10)
                ActEdt.UpdateScreen()
                ' Stored offsets are read only when the curve carries XData and the DSMW_FEALNKOFS
                ' application is registered.
                If Not (FigCrv.XData Is Nothing) Then
                    If HasAppId(ActDbs, "DSMW_FEALNKOFS") Then
                        ObjBuf = FigCrv.GetXDataForApplication("DSMW_FEALNKOFS")
                        If ObjBuf IsNot Nothing Then
                            ObjVal = ObjBuf.AsArray()
                            If ObjVal.Length > 0 Then
                                ' Layout: index 0 is the application name, 1 the version, 2 the
                                ' flow letter, 3 the count, then one triple per offset from index
                                ' 4: offset, height, handle. Two offsets occupy indices 4–6 and
                                ' 7–9.
                                If CType(ObjVal(1), TypedValue).Value = "1.0" Then
                                    StrFlo = CStr(CType(ObjVal(2), TypedValue).Value)
                                    ObjCt = CInt(CType(ObjVal(3), TypedValue).Value)
                                    ObjTK = 4
                                    ' No preview while a row is being filled.
                                    IsInit = True
                                    For IntI As Integer = 1 To ObjCt
                                        ObjPB = CDbl(CType(ObjVal(ObjTK + 0), TypedValue).Value)
                                        ObjLD = CDbl(CType(ObjVal(ObjTK + 1), TypedValue).Value)
                                        EntStg = CType(ObjVal(ObjTK + 2), TypedValue).Value.ToString()
                                        ' The stored handle is hex text, and it is parsed into the
                                        ' number shown in the handle column.
                                        EntHnd = Integer.Parse(EntStg, Globalization.NumberStyles.HexNumber)
                                        WrkGrd.Rows.Add(ObjPB, ObjLD, EntHnd)
                                        ObjTK += 3
                                    Next
                                    IsInit = False
                                End If
                            End If
                        End If
                    End If
                End If
                ' These controls are enabled after any successful pick, even when no stored
                ' offsets were found.
                AddSur.Enabled = True
                FigSav.Enabled = True
                OfsLbl.Enabled = True
                FloDir.Enabled = True
                PreviewUpdate()
                RedrawAll(PicPan)
            End Using
        End If
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub FigSav_Click(sender As Object, e As EventArgs) Handles FigSav.Click
        Dim CurDbs As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim FigOff As Double
        Dim FigHgt As Double
        Dim StrTyp As String
        Dim FigLst As New List(Of ObjectId)
        Dim NwtLst As List(Of ObjectId)
        Dim FigOb As Curve
        Dim EntTK As Long
        Dim ValOid As ObjectId
        Dim FigObj As Curve
        Dim ValBuf As ResultBuffer
        Dim FldOff As Double
        Dim FldHgt As Double

        ' The loops stop at RowCount - 2, which leaves out the grid's last row, the empty entry
        ' row.
        If WrkGrd.RowCount > 1 Then
            FigLst = New List(Of ObjectId)
            Using CurTrn As Transaction = CurDbs.TransactionManager.StartTransaction
                FigOb = CType(FigOid.GetObject(OpenMode.ForRead), Curve)
                For IntK As Integer = 0 To WrkGrd.RowCount - 2
                    FigOff = CDbl(WrkGrd.Item(0, IntK).Value)
                    FigHgt = CDbl(WrkGrd.Item(1, IntK).Value)
                    StrTyp = CStr(WrkGrd.Item(2, IntK).Value)
                    ' A positive handle means an earlier save made this row's entity, so it is
                    ' erased first and saving again replaces it instead of adding a duplicate.
                    If ToInteger(StrTyp) > 0 Then
                        EntTK = CLng(WrkGrd.Item(2, IntK).Value)
                        ValOid = CurDbs.GetObjectId(False, New Handle(EntTK), 0)
                        ObjectErase(CurDbs, ValOid)
                    End If
                    NwtLst = Offsets(FigOb, FloDir.Text, FigOff, FigHgt)
                    ' Only calls that return exactly one entity are counted, so FigLst lines up
                    ' with the grid rows only when every row succeeded.
                    If NwtLst.Count = 1 Then FigLst.Add(NwtLst(0))
                Next
                CurTrn.Commit()
            End Using
            ' XData is rewritten only when each row produced one entity. Otherwise the new
            ' entities stay, but the curve keeps its old link data.
            If FigLst.Count = WrkGrd.RowCount - 1 Then
                Using LndTrn As Transaction = CurDbs.TransactionManager.StartTransaction
                    RegAppAdd(CurDbs, "DSMW_UPDATE")
                    FigObj = CType(FigOid.GetObject(OpenMode.ForWrite), Curve)
                    ValBuf = New ResultBuffer
                    ValBuf.Add(New TypedValue(1001, "DSMW_UPDATE"))
                    ValBuf.Add(New TypedValue(1000, "FLO"))
                    FigObj.XData = ValBuf
                    RegAppAdd(CurDbs, "DSMW_FEALNKOFS")
                    ValBuf = New ResultBuffer
                    ValBuf.Add(New TypedValue(1001, "DSMW_FEALNKOFS"))
                    ValBuf.Add(New TypedValue(1000, "1.0")) : Rem Application Version
                    ' Stores just the first letter of the direction text, e.g. "Normal" becomes
                    ' "N".
                    ValBuf.Add(New TypedValue(1000, FloDir.Text.Substring(0, 1))) : Rem Flow Direction
                    ValBuf.Add(New TypedValue(1070, FigLst.Count)) : Rem Number Of Offsets
                    For IntK As Integer = 0 To WrkGrd.RowCount - 2
                        FldOff = CDbl(WrkGrd.Item(0, IntK).Value)
                        FldHgt = CDbl(WrkGrd.Item(1, IntK).Value)
                        ' A row's triple is written only when SupGenDouble.Add returns nonzero for
                        ' its offset and height.
                        If SupGenDouble.Add(FldOff, FldHgt) <> 0 Then
                            ValBuf.Add(New TypedValue(1040, FldOff))
                            ValBuf.Add(New TypedValue(1040, FldHgt))
                            ValBuf.Add(New TypedValue(1005, FigLst(IntK).Handle))
                            ' The new handle goes back into the grid, so the next save in this
                            ' session erases this entity.
                            WrkGrd.Item(2, IntK).Value = FigLst(IntK).Handle
                        End If
                    Next
                    FigObj.XData = ValBuf
                    LndTrn.Commit()
                    ' Clearing FigOid and disabling the controls makes a new figure pick necessary
                    ' before the next save.
                    FigOid = ObjectId.Null
                    AddSur.Enabled = False
                    FigSav.Enabled = False
                    OfsLbl.Enabled = False
                    FloDir.Enabled = False
                    ActEdt.Regen()
                End Using
            End If
        Else
            ' With no offset rows, each buffer holds only an application name, so the curve's data
            ' for that application is cleared.
            Using CurTrn As Transaction = CurDbs.TransactionManager.StartTransaction
                RegAppAdd(CurDbs, "DSMW_UPDATE")
                RegAppAdd(CurDbs, "DSMW_FEALNKOFS")
                FigObj = CType(FigOid.GetObject(OpenMode.ForWrite), Curve)
                FigObj.XData = New ResultBuffer(New TypedValue(1001, "DSMW_UPDATE"))
                FigObj.XData = New ResultBuffer(New TypedValue(1001, "DSMW_FEALNKOFS"))
                CurTrn.Commit()
            End Using
        End If
        With ActEdt
            If WrkGrd.RowCount > 1 Then
                ' LstOfs is replaced only when rows exist. The IIf adds "|" before every pair
                ' except the first.
                LstOfs = ""
                For IntJ As Integer = 0 To WrkGrd.RowCount - 2
                    LstOfs &= IIf(LstOfs.Length > 0, "|", "")
                    LstOfs &= CDbl(WrkGrd(0, IntJ).Value).ToString(Globalization.CultureInfo.InvariantCulture) & "," & CDbl(WrkGrd(1, IntJ).Value).ToString(Globalization.CultureInfo.InvariantCulture)
                Next
            End If
            .UpdateScreen()
        End With
    End Sub

    Private Sub PicPan_Paint(sender As Object, e As PaintEventArgs) Handles PicPan.Paint
        ' Nothing is drawn until at least one offset row exists.
        If WrkGrd.RowCount > 1 Then
            ResizeAll(PicPan)
            RedrawAll(PicPan)
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub WrkGrd_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEnter
        ' Tabbing past column 2 keeps the handle column out of manual editing.
        If e.ColumnIndex = 2 Then SendKeys.Send("{tab}")
    End Sub

    Private Sub WrkGrd_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles WrkGrd.CellValidating
        If e.ColumnIndex < 2 Then
            If Not IsNumeric(e.FormattedValue) Then
                MsgBox("Value Must Be Numeric", vbExclamation, Me.Text)
                ' Cancelling keeps the focus in the cell until a numeric value is entered.
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub WrkGrd_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellValueChanged
        If Not IsInit Then
            PreviewUpdate()
            RedrawAll(PicPan)
        End If
    End Sub

    Private Sub WrkGrd_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles WrkGrd.DefaultValuesNeeded
        With e.Row
            .Cells("HorFld").Value = 0.0
            .Cells("VerFld").Value = 0.0
            ' An empty handle marks a row with no linked entity yet.
            .Cells("HndFld").Value = ""
        End With
    End Sub

    ''' <summary>
    ''' Fits the view to the offset points with a 0.25 margin on each side. Then it draws a circle
    ''' at the origin, which stands for the figure, and joins the origin and all offset points in
    ''' sorted order. Rows (-2,1) and (3,-0.5) give the window X from -2.25 to 3.25 and the segments
    ''' (-2,1)-(0,0) and (0,0)-(3,-0.5).
    ''' </summary>
    Private Sub PreviewUpdate()
        Dim FigOff As Double
        Dim FigHgt As Double
        Dim FigPbe As Point2d
        Dim LodExt As New Extents2d
        Dim FigLst As List(Of Point2d)
        Dim PbeOff As Double
        Dim PbeHgt As Double

        If WrkGrd.RowCount > 1 Then
            For IntI As Integer = 0 To WrkGrd.RowCount - 2
                FigOff = ToDouble(WrkGrd.Item(0, IntI).Value.ToString())
                FigHgt = ToDouble(WrkGrd.Item(1, IntI).Value.ToString())
                FigPbe = New Point2d(FigOff, FigHgt)
                LodExt.AddPoint(FigPbe)
            Next
            SetWindow(PicPan, LodExt.MinPoint.X - 0.25, LodExt.MinPoint.Y - 0.25, LodExt.MaxPoint.X + 0.25, LodExt.MaxPoint.Y + 0.25)
            ClearOverlays(PicPan)
            AddOverlay(PicPan, "C|0.0|0.0|6")
            If WrkGrd.RowCount > 1 Then
                FigLst = New List(Of Point2d)
                FigLst.Add(New Point2d(0, 0))
                For IntI As Integer = 0 To WrkGrd.RowCount - 2
                    PbeOff = ToDouble(WrkGrd.Item(0, IntI).Value.ToString())
                    PbeHgt = ToDouble(WrkGrd.Item(1, IntI).Value.ToString())
                    FigLst.Add(New Point2d(PbeOff, PbeHgt))
                Next
                FigLst.Sort(AddressOf PrePointComp)
                For IntI As Integer = 1 To FigLst.Count - 1
                    AddOverlay(PicPan, "L|" &
                               FigLst(IntI - 1).X & "|" &
                               FigLst(IntI - 1).Y & "|" &
                               FigLst(IntI - 0).X & "|" &
                               FigLst(IntI - 0).Y)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Orders points by X ascending and breaks ties on Y ascending. Equal points give 0.
    ''' </summary>
    Private Function PrePointComp(PntOne As Point2d, PntTwo As Point2d) As Integer
        If PntOne.X = PntTwo.X AndAlso PntOne.Y = PntTwo.Y Then Return 0
        If (PntOne.X < PntTwo.X) Then Return -1
        If (PntOne.X = PntTwo.X AndAlso PntOne.Y < PntTwo.Y) Then Return -1
        Return 1
    End Function

End Class
