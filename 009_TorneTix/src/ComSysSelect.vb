' A dialog for choosing a coordinate system. Picking a category fills a grid from Project.Systems,
' and picking a unit hides the rows whose unit differs. Selecting a row shows the system's details
' and extents and draws its geographic box on the DwgVue map. The chosen code travels through
' PasVal in both directions: a value already in it when the form is shown selects that category
' and row, Accept writes the selected row's code back, and Cancel empties it. IsInit stops the
' selection handlers from running while the form loads or the grid refills.
Imports System.IO
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.Windows
Imports Teigha.Runtime
Imports Teigha.ApplicationServices
Imports Teigha.EditorInput

Public Class ComSysSelect
    ''' <summary>
    ''' Starts True so that category and selection events fired before Load finishes do nothing.
    ''' Load sets it False, and CatLst_SelectedIndexChanged sets it True again while it adds rows.
    ''' </summary>
    Dim IsInit As Boolean = True
    Dim ObjKey As String = "SupSysSel"
    ''' <summary>
    ''' Vector file loaded into DwgVue on Shown as the background map.
    ''' </summary>
    Dim VecFil As String = My.Application.Info.DirectoryPath & "\WorldLL.vec"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        ' Takes the code from column 0 of the current row. With an empty grid, PasVal keeps
        ' whatever value it already held.
        If WrkGrd.RowCount > 0 Then PasVal.Text = CStr(WrkGrd.Rows(WrkGrd.CurrentCell.RowIndex).Cells(0).Value)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        ' An empty PasVal tells the caller nothing was chosen.
        PasVal.Text = ""
        Me.Close()
    End Sub

    Private Sub CatLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CatLst.SelectedIndexChanged
        If IsInit = False AndAlso CatLst.SelectedIndex > -1 Then
            UniLst.Items.Clear()
            ' The blank first entry means no unit filter, which UniLst_SelectedIndexChanged
            ' handles by showing every row.
            UniLst.Items.Add("")
            WrkGrd.SuspendLayout()
            WrkGrd.Rows.Clear()
            ' Auto-sizing is switched off during the fill so columns are not re-measured for each
            ' added row. AutoResizeColumns runs once afterwards.
            For I As Integer = 0 To WrkGrd.ColumnCount - 1
                WrkGrd.Columns(I).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            Next I
            ' While this is True, SelectionChanged events raised by Rows.Add are ignored.
            IsInit = True
            Dim PjdDtrExs As List(Of Project.PrjDatRec) = Project.Systems(CatLst.Text)
            For Each CurDtr As Project.PrjDatRec In PjdDtrExs
                Dim RowNum As Integer = WrkGrd.Rows.Add(New Object() {CurDtr.AutCod, CurDtr.EpsCod, CurDtr.DesStr})
                ' The upper-cased unit name goes into the row Tag, and the unit filter compares it
                ' with UniLst.Text. A row whose unit is not valid gets no Tag, so it is hidden
                ' whenever a unit is chosen.
                Dim UniNam As String = UnitName(CurDtr.UniVal).ToUpper
                If IsValid(UniNam) Then
                    WrkGrd.Rows(RowNum).Tag = UniNam
                    If UniLst.Items.Contains(UniNam) = False Then UniLst.Items.Add(UniNam)
                End If
            Next
            IsInit = False
            WrkGrd.AutoResizeColumns()
            ' Column 2, the description, takes up the remaining width.
            WrkGrd.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            WrkGrd.Rows(0).Selected = True
            WrkGrd.ResumeLayout()
            ' Sorts by code, ascending. The handler is then called directly because the selection
            ' events raised during the fill were suppressed.
            SupExtDataGrid.Sort(WrkGrd, 0, "A")
            WrkGrd_SelectionChanged(Nothing, Nothing)
        End If
        WrkGrd.Focus()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Saved under MapWorks and ObjKey. Load reads the position, size and splitter values back,
        ' using the current values as defaults.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FrmTop", Me.Top)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FrmLft", Me.Left)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FrmWid", Me.Width)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "FrmHgt", Me.Height)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LstCat", CatLst.Text)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        ' The title gets a product prefix only when no debugger is attached.
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        Me.Left = RegGetValue("MapWorks", ObjKey, "FrmLft", Me.Left)
        Me.Top = RegGetValue("MapWorks", ObjKey, "FrmTop", Me.Top)
        Me.Width = RegGetValue("MapWorks", ObjKey, "FrmWid", Me.Width)
        Me.Height = RegGetValue("MapWorks", ObjKey, "FrmHgt", Me.Height)
        SplCon.SplitterDistance = RegGetValue("MapWorks", ObjKey, "SplCon", SplCon.Panel1.Width)

        ' No category is selected yet, so the grid stays empty until the user or Shown picks one.
        CatLst.Items.AddRange(Project.Categories.ToArray)

        ' Provisional unit entries. Choosing a category replaces them with the units its systems
        ' actually use.
        UniLst.Items.AddRange({"FOOT", "METER"})
        IsInit = False
    End Sub

    Private Sub MainForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Lets the form paint before the vector file is loaded.
        DoEvents()
        ClearAll(DwgVue)
        LoadVectors(DwgVue, VecFil)
        RedrawAll(DwgVue)

        If IsValid(PasVal.Text) Then
            ' Setting the text selects the category. That fires CatLst_SelectedIndexChanged, which
            ' fills the grid before the loop below searches it.
            CatLst.Text = Project.FindCategory(PasVal.Text)

            For I As Integer = 0 To WrkGrd.RowCount - 1
                ' The first row whose code equals PasVal becomes current and is scrolled into
                ' view.
                If WrkGrd.Rows(I).Cells(0).Value = PasVal.Text Then
                    WrkGrd.CurrentCell = WrkGrd(0, I)
                    WrkGrd.Rows(I).Selected = True
                    WrkGrd.FirstDisplayedScrollingRowIndex = I
                    Exit For
                End If
            Next
        End If
        DoEvents()
    End Sub

    Private Sub WrkGrd_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WrkGrd.SelectionChanged
        If IsInit = False AndAlso WrkGrd.CurrentCell IsNot Nothing Then
            Dim SysCod As String = CStr(WrkGrd.Rows(WrkGrd.CurrentCell.RowIndex).Cells(0).Value)
            WrkGrd.FirstDisplayedScrollingRowIndex = WrkGrd.CurrentCell.RowIndex

            Dim Details As Project.PrjDatRec = Project.SystemDetails(SysCod)
            SysNam.Text = Details.AutCod
            SysNum.Text = CStr(Details.EpsCod)
            SysRef.Text = Details.SysRef
            LatMin.Text = FmtDmsAng(Details.GeoMin.Y, 0)
            LonMin.Text = FmtDmsAng(Details.GeoMin.X, 0)
            LatMax.Text = FmtDmsAng(Details.GeoMax.Y, 0)
            LonMax.Text = FmtDmsAng(Details.GeoMax.X, 0)

            ' Stored projected extents count as absent when the four values sum to zero or less.
            ' For example, all zeros give a sum of 0, so the extents are derived from the
            ' geographic box instead.
            If Details.CrdMin.Y + Details.CrdMax.Y + Details.CrdMin.X + Details.CrdMax.X > 0 Then
                NorMin.Text = Details.CrdMin.Y.ToString("n0")
                EasMin.Text = Details.CrdMin.X.ToString("n0")
                NorMax.Text = Details.CrdMax.Y.ToString("n0")
                EasMax.Text = Details.CrdMax.X.ToString("n0")
            Else
                Using CurBlk As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim GeoMin As New Point3d(Details.GeoMin.X, Details.GeoMin.Y, 0)
                    Dim GeoMax As New Point3d(Details.GeoMax.X, Details.GeoMax.Y, 0)
                    Dim CrdMin As Point3d = Nothing
                    Dim CrdMax As Point3d = Nothing
                    ' A system of type "P" has its corners transformed from LL84. For "G",
                    ' latitude and longitude are shown as they are. Any other type leaves both
                    ' points at the origin, so 0 is displayed.
                    If Details.SysTyp = "P" Then
                        CrdMin = Project.TransformPoint("LL84", SysCod, GeoMin)
                        CrdMax = Project.TransformPoint("LL84", SysCod, GeoMax)
                    ElseIf Details.SysTyp = "G" Then
                        CrdMin = GeoMin
                        CrdMax = GeoMax
                    End If
                    NorMin.Text = CrdMin.Y.ToString("n0")
                    EasMin.Text = CrdMin.X.ToString("n0")
                    NorMax.Text = CrdMax.Y.ToString("n0")
                    EasMax.Text = CrdMax.X.ToString("n0")
                    CurBlk.Commit()
                End Using
            End If

            DesVal.Text = Details.DesStr

            Dim ActClr As Drawing.Color = SystemColors.GradientActiveCaption
            ' The two colour strings use the caption colour's R, G and B and differ only in their
            ' leading value: 255 for the fill and 75 for the outline.
            Dim ActFll As String = "255," & ActClr.R & "," & ActClr.G & "," & ActClr.B
            Dim ActLin As String = "75," & ActClr.R & "," & ActClr.G & "," & ActClr.B
            ClearOverlays(DwgVue)
            ' The view is padded by one unit on each side. Extents running from -10 to 5 in X give
            ' a window from -11 to 6.
            SetWindow(DwgVue, Details.GeoMin.X - 1, Details.GeoMin.Y - 1, Details.GeoMax.X + 1, Details.GeoMax.Y + 1)
            ' The overlay is a pipe-separated rectangle spec: "R", then min X, min Y, max X, max
            ' Y, fill colour and line colour.
            AddOverlay(DwgVue, "R|" & Details.GeoMin.X & "|" & Details.GeoMin.Y & "|" & Details.GeoMax.X & "|" & Details.GeoMax.Y & "|" & ActFll & "|" & ActLin)
            RedrawAll(DwgVue)

        End If
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt(), ObjKey)
    End Sub

    Private Sub UniLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UniLst.SelectedIndexChanged
        If CatLst.SelectedIndex > -1 Then
            WrkGrd.SuspendLayout()
            Dim RowNum As Integer = -1
            If IsValid(UniLst.Text) Then
                For I As Integer = 0 To WrkGrd.RowCount - 1
                    ' A row stays visible only when its Tag equals the chosen unit. RowNum records
                    ' the first visible row so the grid can scroll to it and select it.
                    WrkGrd.Rows(I).Visible = (WrkGrd.Rows(I).Tag = UniLst.Text)
                    If RowNum = -1 AndAlso WrkGrd.Rows(I).Visible = True Then RowNum = I
                Next
            Else
                For I As Integer = 0 To WrkGrd.RowCount - 1
                    WrkGrd.Rows(I).Visible = True
                Next
                ' A blank unit shows every row and returns to the first one.
                RowNum = 0
            End If
            WrkGrd.FirstDisplayedScrollingRowIndex = RowNum
            WrkGrd.Rows(RowNum).Selected = True
            WrkGrd.ResumeLayout()
        Else
            ' Without a category there is nothing to filter, so the unit choice is cleared.
            UniLst.SelectedIndex = -1
        End If
    End Sub

    Private Sub WktSho_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WktSho.Click
        If WrkGrd.CurrentCell Is Nothing Then Exit Sub
        Dim Wkt As String = Project.WktInfo(CStr(WrkGrd.Rows(WrkGrd.CurrentCell.RowIndex).Cells(0).Value))
        If IsValid(Wkt) Then
            ' Uses a fixed name in the temp folder, overwritten on each click, and opens it with
            ' the program registered for .txt files.
            Dim FilNam As String = System.IO.Path.GetTempPath() & "tempfile.txt"
            System.IO.File.WriteAllText(FilNam, Wkt)
            Process.Start(FilNam)
        End If
    End Sub

    Private Sub XmlSho_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XmlSho.Click
        If WrkGrd.CurrentCell Is Nothing Then Exit Sub
        Dim Xml As String = Project.XmlInfo(CStr(WrkGrd.Rows(WrkGrd.CurrentCell.RowIndex).Cells(0).Value))
        If IsValid(Xml) Then
            Dim FilNam As String = System.IO.Path.GetTempPath() & "tempfile.xml"
            System.IO.File.WriteAllText(FilNam, Xml)
            ' The XML is opened explicitly in iexplore.exe instead of the default handler.
            Process.Start("iexplore.exe", FilNam)
        End If
    End Sub
End Class
