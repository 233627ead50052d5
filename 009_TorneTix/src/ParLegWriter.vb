' This form builds written legal descriptions of parcel boundaries inside the CAD editor and shows
' them in a rich-text editor. A boundary polyline reaches the shared BndPln field from one of
' three places: a parcel picked from the list, arcs and lines picked on screen, or a picked
' polyline. An optional reference polyline goes into RefPln, and each of these paths ends in
' ProcessPair. In multi-parcel mode the Process button walks every selected parcel and writes the
' text itself, wrapped in HTML with the header and footer templates. Load must run VariablesGet
' before anything reads VarDic. IsInit stops list events from firing while the selection is being
' rebuilt.
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput

Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Object shown in the property grid (set in Load), holding the per-leg settings.
    ''' </summary>
    Private LegSet As LegSetClass

    ''' <summary>
    ''' Used as the registry subkey for saved UI settings and as the help topic key.
    ''' </summary>
    Private ObjKey As String

    ''' <summary>
    ''' While True, ParLst selection changes are ignored so programmatic selection does not trigger
    ''' processing.
    ''' </summary>
    Private IsInit As Boolean

    ''' <summary>
    ''' Numeric format masks for distances, coordinates and two area units. They are built in Load
    ''' from the precision and thousands-separator settings.
    ''' </summary>
    Private DisMsk As String

    Private CrdMsk As String

    Private Ar1Msk As String

    Private Ar2Msk As String

    Private ParNam As String

    Private ParDes As String

    ''' <summary>
    ''' Optional reference polyline. Nothing means no reference leg is written.
    ''' </summary>
    Private RefPln As Polyline

    Private BndPln As Polyline

    ''' <summary>
    ''' Set False before a multi-parcel run and True once the combined text, closure included, has
    ''' been produced.
    ''' </summary>
    Private PrcClo As Boolean

    ''' <summary>
    ''' Template strings and settings loaded by VariablesGet and keyed by short names such as
    ''' "PrcDis" or "BndBeg".
    ''' </summary>
    Private VarDic As Dictionary(Of String, Object)

    Public Sub New()
        InitializeComponent()
        ObjKey = "ParWrtDes"
        VarDic = New Dictionary(Of String, Object)
        LegSet = New LegSetClass
        ' Point descriptions collected when a segment template uses [PNTDESC].
        DesCol = New List(Of PntDesRec)
        ' The drop-down lists of the grid, so VarDic keeps each choice as its position.
        CasLst = New DesCasCls().GetStandardValues(Nothing).Cast(Of String).ToList
        DesLst = New DesSrcCls().GetStandardValues(Nothing).Cast(Of String).ToList
        RawLst = New RawOptCls().GetStandardValues(Nothing).Cast(Of String).ToList
    End Sub

    Friend WithEvents SplCon As System.Windows.Forms.SplitContainer
    Friend WithEvents ParMul As System.Windows.Forms.CheckBox
    Friend WithEvents ParPrc As System.Windows.Forms.Button
    Friend WithEvents ParLst As System.Windows.Forms.ListBox
    Friend WithEvents TbrRev As System.Windows.Forms.ToolStripButton
    Friend WithEvents FntNam As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents FntSiz As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents RtfBox As System.Windows.Forms.RichTextBox
    Friend WithEvents SetRtb As System.Windows.Forms.RichTextBox
    Friend WithEvents SetLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrpGrd As System.Windows.Forms.PropertyGrid
    Friend WithEvents TplTyp As System.Windows.Forms.ComboBox
    Friend WithEvents TolVal As System.Windows.Forms.NumericUpDown
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Public WithEvents AliLbl As System.Windows.Forms.Label
    Public WithEvents TolLbl As System.Windows.Forms.Label
    Friend WithEvents RtfPan As System.Windows.Forms.Panel

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' The splitter position, multi-select mode, tolerance and font are saved under the same
        ' keys that Load reads back.
        RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
        RegPutValue("MapWorks", ObjKey, "ParMul", ParMul.Checked)
        RegPutValue("MapWorks", ObjKey, "TolVal", TolVal.Value)
        RegPutValue("MapWorks", ObjKey, "FntNam", FntNam.Text)
        RegPutValue("MapWorks", ObjKey, "FntSiz", FntSiz.Text)

        If RefPln IsNot Nothing Then RefPln.Dispose()
        If BndPln IsNot Nothing Then BndPln.Dispose()

    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Works for the whole form because Load sets KeyPreview, so the form sees keys before the
        ' focused control does.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) = True Then Call SetDark(Me)

        ' The product name is prefixed to the title only outside a debugging session.
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

        For Each AvaFnt As FontFamily In FontFamily.Families
            FntNam.Items.Add(AvaFnt.Name)
        Next

        ' Defaults to the current panel width when no value has been saved yet.
        SplCon.SplitterDistance = RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)

        ParMul.Checked = RegGetValue("MapWorks", ObjKey, "ParMul", False)

        TolVal.Value = RegGetValue("MapWorks", ObjKey, "TolVal", 0.0)

        FntNam.Text = RegGetValue("MapWorks", ObjKey, "FntNam", "Times New Roman")
        FntSiz.Text = RegGetValue("MapWorks", ObjKey, "FntSiz", "11.0")
        ' A font is built only when both the name and the size are non-empty. The settings box
        ' then shares the same font.
        If FntNam.Text.Length > 0 AndAlso FntSiz.Text.Length > 0 Then
            RtfBox.Font = New Font(FntNam.Text, ToSingle(FntSiz.Text), FontStyle.Regular)
            SetRtb.Font = RtfBox.Font
        End If

        ' VarDic must be filled here, because the lines below and every processing path index it
        ' directly; a missing key raises KeyNotFoundException.
        VariablesGet()

        PrpFieldsSet()

        Dim UseCom As Boolean = VarDic("UseCom")
        Dim PrcDis As Integer = VarDic("PrcDis")
        Dim PrcCrd As Integer = VarDic("PrcCrd")
        Dim PrcAr1 As Integer = VarDic("PrcAr1")
        Dim PrcAr2 As Integer = VarDic("PrcAr2")

        ' For example, UseCom True with PrcDis 2 gives "#,##0.00", so 1234.5 is shown as
        ' "1,234.50". UseCom False gives "0.00", shown as "1234.50".
        DisMsk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcDis, "0")
        CrdMsk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcCrd, "0")
        Ar1Msk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcAr1, "0")
        Ar2Msk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcAr2, "0")

        Using ActTra As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The alignment list is filled only when it is visible. With no alignments, the
            ' alignment and tolerance controls are disabled together.
            If AliLst.Visible = True Then
                Dim AddedLst As List(Of String) = Alignments.GetList()
                If AddedLst.Count > 0 Then
                    AliLst.Items.AddRange(AddedLst.ToArray)
                    AliLst.SelectedIndex = 0
                Else
                    AliLbl.Enabled = False : AliLst.Enabled = False : TolLbl.Enabled = False : TolVal.Enabled = False
                End If
            End If
            If ParLst.Visible = True Then
                Dim AddedLst As List(Of String) = Parcels.List
                If AddedLst.Count > 0 Then ParLst.Items.AddRange(AddedLst.ToArray)
            End If

            Dim CalDes As Boolean = False
            ' These are the segment template keys. Point descriptions are collected only if at
            ' least one of them contains [PNTDESC], with the check ignoring case.
            Dim DesKeyLst As New List(Of String) From {"LinSeg", "CrvTan", "CrvCom", "CrvRev", "CrvNon"}

            For Each DesKey As String In DesKeyLst
                If VarDic(DesKey).ToString.ToUpper.Contains("[PNTDESC]") = True Then CalDes = True
            Next

            If CalDes = True Then CollectDesc()
        End Using

        PrpGrd.SelectedObject = LegSet
        TplTyp.SelectedIndex = 0
        ' Called with Nothing, as each path does when no closure is yet available.
        ClosureFill(Nothing)

        SetLyo.Visible = False
        ' The rich-text panel fills the form and the settings layout starts hidden.
        RtfPan.Dock = DockStyle.Fill
        RtfPan.Visible = True
        RtfBox.Focus()

        Me.KeyPreview = True

        IsInit = False   '.Reset from processing

    End Sub

    Private Sub ParLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ParLst.SelectedIndexChanged
        ' The guards run in order: skip during programmatic changes, act only in single-select
        ' mode, and act only for a valid parcel name.
        If IsInit = True Then Exit Sub
        If ParLst.SelectionMode <> SelectionMode.One Then Exit Sub
        If IsValid(ParLst.Text) = False Then Exit Sub
        Using ActTra As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ActInf As Parcels.ParcelInfo = Parcels.GetData(ParLst.Text, False)
            ' Parcels carry no reference geometry, so any earlier reference leg is dropped.
            RefPln = Nothing
            BndPln = ActInf.PlnObj
            ParNam = ActInf.ParNam
            ParDes = ActInf.DesVal
            ' Called inside the open transaction, because the boundary polyline comes from the
            ' drawing.
            ProcessPair()
        End Using

    End Sub

    Private Sub ParPrc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ParPrc.Click

        ParNam = ""
        RefPln = Nothing
        Dim ActTpl As String = "" : ClosureFill(Nothing) : PrcClo = False

        Using ActTra As Transaction = ActDbs.TransactionManager.StartTransaction
            ProgressInit(ActEdt, "Processing:", ParLst.Items.Count)
            For idx As Integer = 0 To ParLst.Items.Count - 1
                ' Only selected items are written, but the progress bar advances once for every
                ' item in the list.
                If ParLst.GetSelected(idx) = True Then

                    Dim ActInf As Parcels.ParcelInfo = Parcels.GetData(ParLst.Items(idx), False)
                    BndPln = ActInf.PlnObj

                    If ActInf.SitNam.Length > 0 Then
                        ActTpl += "Site: " & ActInf.SitNam & ",  Parcel: " & ActInf.ParNam & ControlChars.NewLine & ControlChars.NewLine
                    Else
                        ActTpl += "Parcel: " & ActInf.ParNam & ControlChars.NewLine & ControlChars.NewLine
                    End If

                    ' The begin and end templates are reset from the boundary templates for each
                    ' parcel. The next line overwrites BegTpl with its area-substituted text, so
                    ' without the reset the next parcel would start from the previous parcel's
                    ' area.
                    VarDic("BegTpl") = VarDic("BndBeg")
                    VarDic("EndTpl") = VarDic("BndEnd")

                    VarDic("BegTpl") = AreaParse(BndPln.Area, VarDic("BegTpl"))
                    ' The boundary text is followed by the end template with this parcel's area
                    ' substituted.
                    Dim BndSrc As String = Poly2String(BndPln, True)
                    BndSrc += " " & AreaParse(BndPln.Area, VarDic("EndTpl"))
                    ActTpl += BndSrc & ControlChars.NewLine & ControlChars.NewLine
                End If
                ProgressBump(ActEdt)
            Next
            ProgressStop(ActEdt)
        End Using

        PrcClo = True    '.Closure added

        Dim HtmTpl As String = ""
        ' Each part goes in its own paragraph: header, all parcel texts, then footer.
        HtmTpl += "<html><body>"
        HtmTpl += "<p>" & HeaderFooter(VarDic("Header")) & "</p>"
        HtmTpl += "<p>" & ActTpl & "</p>"
        HtmTpl += "<p>" & HeaderFooter(VarDic("Footer")) & "</p>"
        HtmTpl += "</body></html>"

        ' The wait cursor and DoEvents let the form repaint before and after the possibly slow
        ' editor load.
        Me.Cursor = Cursors.WaitCursor : SupGenSystem.DoEvents()
        SetEditorContent(HtmTpl)
        Me.Cursor = Cursors.Default : SupGenSystem.DoEvents()

        ' Revise is disabled for combined multi-parcel output; the polyline path enables it.
        TbrRev.Enabled = False   '.Revise disabled

        SupGenSystem.DoEvents()

    End Sub

    Private Sub ParMul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ParMul.CheckedChanged
        IsInit = True    '.Processing

        ' The selection is cleared before switching mode so the loop below starts from a known
        ' state.
        ParLst.TopIndex = 0 : ParLst.SelectedIndex = -1
        If ParMul.Checked = True Then
            ParLst.SelectionMode = SelectionMode.MultiExtended
        Else
            ParLst.SelectionMode = SelectionMode.One
        End If
        ' Multi mode selects every parcel and single mode deselects all of them. IsInit keeps each
        ' SetSelected call from processing a parcel.
        For idx As Integer = 0 To ParLst.Items.Count - 1 : ParLst.SetSelected(idx, ParMul.Checked) : Next
        ' Only multi mode uses the Process button; single mode processes as soon as a parcel is
        ' selected.
        ParPrc.Enabled = ParMul.Checked
        PrcClo = False : ClosureFill(Nothing) : RtfBox.Clear()

        IsInit = False   '.Reset from processing

    End Sub

    Private Sub RtfBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles RtfBox.KeyDown
        If e.Control = True And e.KeyCode.ToString.ToUpper = "A" Then RtfBox.SelectAll()
    End Sub

    Private Sub SelGeo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelGeo.Click

        ParNam = "" : FormHide(ActEdt, Me, False)

        Dim TypLst As New List(Of TypedValue)
        ' Only arcs and lines can be picked. The same filter is reused for the reference
        ' selection.
        TypLst.Add(New TypedValue(DxfCode.Start, "ARC,LINE"))
        Dim TypFil As SelectionFilter = New SelectionFilter(TypLst.ToArray)

        Dim BndSel As New PromptSelectionOptions
        BndSel.MessageForAdding = "DS> Select Boundary Geometry:"
        Dim BndRes As PromptSelectionResult = ActEdt.GetSelection(BndSel, TypFil)

        If BndRes.Status = PromptStatus.OK Then
            ' The user's snap setting is saved here and restored after the picks. This happens
            ' only on this branch, because OSMODE is changed only here.
            Dim BndOsm As Integer = Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE")

            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 1)

            Dim PtOrg As New PromptPointOptions(ControlChars.NewLine & "DS> Origin Point of Legal Description:")
            Dim PtRes As PromptPointResult = ActEdt.GetPoint(PtOrg)
            If PtRes.Status = PromptStatus.OK Then

                Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 513)

                Dim PdOrg As New PromptPointOptions(ControlChars.NewLine & "DS> Second Point to Define Direction:")
                PdOrg.UseBasePoint = True
                PdOrg.BasePoint = PtRes.Value
                Dim PdRes As PromptPointResult = ActEdt.GetPoint(PdOrg)
                If PdRes.Status = PromptStatus.OK Then
                    Dim BndSet As List(Of ObjectId) = New List(Of ObjectId)(BndRes.Value.GetObjectIds)
                    Dim RefSet As List(Of ObjectId) = New List(Of ObjectId)

                    Dim RefSel As New PromptSelectionOptions
                    RefSel.MessageForAdding = "DS> Select Reference Geometry:"
                    Dim RefRes As PromptSelectionResult = ActEdt.GetSelection(RefSel, TypFil)
                    If RefRes.Status = PromptStatus.OK Then
                        RefSet = New List(Of ObjectId)(RefRes.Value.GetObjectIds)
                    End If

                    Using ActTra As Transaction = ActDbs.TransactionManager.StartTransaction
                        BndPln = ToPolyline(BndSet)
                        ' If the reference selection is cancelled or empty, RefPln stays Nothing.
                        RefPln = Nothing : If RefSet.Count > 0 Then RefPln = ToPolyline(RefSet)
                    End Using

                    ' Point3d.Equals is an exact comparison. Unless the picked origin matches the
                    ' start exactly, SetOrigin moves the start of the polyline to that point.
                    If PtRes.Value.Equals(BndPln.StartPoint) = False Then SetOrigin(BndPln, PtRes.Value)
                    Dim DirAzi As Double = Azimuth(PtRes.Value, PdRes.Value)
                    ' Compares the direction the user picked with the chord from the start point
                    ' to vertex 1. If they differ by more than 1e-8, the boundary is reversed so
                    ' the description runs the picked way.
                    Dim BndAzi As Double = Azimuth(BndPln.StartPoint, BndPln.GetPoint3dAt(1))
                    If FuzzEqual(DirAzi, BndAzi, 0.00000001) = False Then BndPln.ReverseCurve()

                    If RefPln IsNot Nothing Then
                        ' The reference polyline is reversed unless it already ends exactly at the
                        ' origin, so the reference leg leads into the point of beginning.
                        If PtRes.Value.Equals(RefPln.EndPoint) = False Then RefPln.ReverseCurve()
                    End If

                    ProcessPair()

                End If
            End If

            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", BndOsm)

        End If
        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub SelPln_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelPln.Click

        ParNam = "" : FormHide(ActEdt, Me, False)

        Dim BndOpt As New PromptEntityOptions(ControlChars.NewLine & "DS> Select Closed Polyline Boundary:")
        BndOpt.SetRejectMessage("Selection Error !!!")
        ' True restricts the pick to Polyline itself, not derived types.
        BndOpt.AddAllowedClass(GetType(Polyline), True)
        BndOpt.AllowNone = False
        Dim BndRes As PromptEntityResult = ActEdt.GetEntity(BndOpt)

        If BndRes.Status = PromptStatus.OK Then
            Dim RefId As ObjectId = ObjectId.Null
            Dim RefOpt As New PromptEntityOptions(ControlChars.NewLine & "DS> Select Reference Polyline (Enter to Bypass): ")
            RefOpt.SetRejectMessage("Selection Error !!!")
            RefOpt.AddAllowedClass(GetType(Polyline), True)
            ' Enter skips the reference pick. RefId then stays Null, IsValid is False, and RefPln
            ' remains Nothing.
            RefOpt.AllowNone = True
            Dim RefRes As PromptEntityResult = ActEdt.GetEntity(RefOpt)
            If RefRes.Status = PromptStatus.OK Then RefId = RefRes.ObjectId

            ' The form is shown again before processing so the output is visible.
            FormShow(ActEdt, Me, False)

            Using ActTra As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Both polylines are opened inside the transaction, and ProcessPair runs before it
                ' closes.
                BndPln = BndRes.ObjectId.GetObject(OpenMode.ForRead)
                RefPln = Nothing : If RefId.IsValid = True Then RefPln = RefId.GetObject(OpenMode.ForRead)

                ProcessPair()

                TbrRev.Enabled = True   '.Set display flag

            End Using
        Else
            FormShow(ActEdt, Me, False)
        End If
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ' Help is looked up by the same key used for the saved settings.
        ShowHelp(ActEdt, ObjKey)
    End Sub
End Class
