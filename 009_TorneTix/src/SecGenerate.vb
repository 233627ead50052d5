' Builds cross-section drawings for one chosen alignment. Choosing an alignment fills the grid
' with one row per section and tags each row's first cell with that section's ObjectId. The same
' step collects the distinct row stations in StaLst. CalcRange then derives the offset extent and
' elevation range of the checked rows and sets the grid edges. Accept erases matching section
' blocks for the alignment, then draws, for each station, a grid, a label and every checked
' polyline as offset/elevation points. Dialog settings are read from the registry on load and
' written back on close.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Class SecGenerate
  '
  ' Global Variables
  '
  Private MaxLft As Double                                              ' Maximum Left Offset
  Private MaxRgt As Double                                              ' Maximum Right Offset
  ''' <summary>
  ''' Distinct row stations, sorted once loading ends; Accept groups grid rows by matching them
  ''' against these values.
  ''' </summary>
  Private StaLst As New List(Of Double)                                 ' Station List
  ''' <summary>
  ''' Replaced on each alignment change; Accept uses its HorOid to turn polyline vertices into
  ''' offsets.
  ''' </summary>
  Private AliInf As New Alignments.AlignInfo                            ' Alignment Information
  Private ObjKey As String = "SecGenVue"                                ' Help Key
  '
  '
  Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click
    '
    ' Clicked When Accept Button is Clicked
    '
    If SecGrd.RowCount > 0 Then
      ' Erasing and all drawing share this one transaction, committed only after the last station
      ' is drawn.
      Using TmpTrans As Transaction = ActDbs.TransactionManager.StartTransaction
        '
        ' Get Model Space
        '
        ModelSpace(ActDbs, OpenMode.ForWrite)
        '
        ' Erase All Profiles and Tables
        '
        For Each BlkNam As String In BlockList(ActDbs, False, False)
          ' A block is erased only when its name starts with the alignment name plus a space (the
          ' form SecNam takes below) and its Comments hold at least 16 characters, include a comma
          ' and begin with 16 numeric characters; other blocks with the prefix stay.
          If BlkNam.StartsWith(String.Concat(AliLst.Text, " ")) Then
            Dim CurBlk As BlockTableRecord = BlockRecByName(ActDbs, BlkNam, OpenMode.ForWrite)
            If CurBlk.IsErased = False Then
              If CurBlk.Comments.Length >= 16 AndAlso CurBlk.Comments.Contains(",") AndAlso IsNumeric(CurBlk.Comments.Substring(0, 16)) Then
                CurBlk.Erase()
              End If
            End If
          End If
        Next
        '
        '
        BlockAudit(ActDbs)
        '
        ' Set Up Layers
        '
        LayerAdd(ActDbs, GrdLay.Text, 8)
        LayerAdd(ActDbs, TxtLay.Text, 8)
        '
        '
        ProgressInit(ActEdt, "Processing: ", StaLst.Count)
        ' Each station gathers the checked rows whose station lies within 0.1 of it; station 150.0
        ' takes a row at 150.05 but not one at 150.2. Column 5 supplies the group's lowest
        ' elevation and column 6 its highest.
        For Each StaVal As Double In StaLst
          Dim GrdLst As New List(Of Integer)                        ' Grid List
          Dim MinElv As Double = Double.MaxValue                    ' Minimum Elevation
          Dim MaxElv As Double = Double.MinValue                    ' Maximum Elevation
          For CurRow As Integer = 0 To SecGrd.RowCount - 1
            If SecGrd.Item(0, CurRow).Value = True AndAlso FuzzEqual(SecGrd.Item(1, CurRow).Value, StaVal, 0.1) Then
              GrdLst.Add(CurRow)                                    ' Add to Grid List
              MinElv = Math.Min(MinElv, CDbl(SecGrd.Item(5, CurRow).Value))
              MaxElv = Math.Max(MaxElv, CDbl(SecGrd.Item(6, CurRow).Value))
            End If
          Next
          ' A station whose rows are all unchecked draws nothing but still advances the progress
          ' bar.
          If GrdLst.Count > 0 Then
            Dim FltLft As Double = GrdLft.Text.ToDouble             ' Grid Left
            ' The minimum elevation goes into PntMin with a negative interval and the maximum into
            ' PntMax with a positive one. HorInt_Validated uses the same sign convention.
            Dim FltBot As Double = RoundBy(MinElv, -VerInt.Text.ToDouble)
            Dim FltRgt As Double = GrdRgt.Text.ToDouble             ' Grid Right
            Dim FltTop As Double = RoundBy(MaxElv, +VerInt.Text.ToDouble)
            Dim PntMin As New Point3d(FltLft, FltBot, 0.0)          ' Minimum Point
            Dim PntMax As New Point3d(FltRgt, FltTop, 0.0)          ' Maximum Point
            Dim SecNam As String = String.Concat(AliLst.Text, " ", Format(StaVal, MapDefault.AliStaFmt)) ' Section Name
            DrawInit(SecNam, VerScl.Text.ToDouble)
            DrawSetParms(GrdLay.Text, TxtLay.Text, TxtHgt.Text.ToDouble)
            DrawGrid(SecNam, PntMin, PntMax, New Point3d(HorInt.Text.ToDouble, VerInt.Text.ToDouble, 0.0))
            ' The station label is centred at x 0, 3.5 text heights below the grid bottom, at
            ' twice the text height; with TxtHgt 0.5 and a bottom of 90 it sits at y 88.25 with
            ' height 1.0.
            DrawLabel(SecNam, Format(StaVal, MapDefault.AliStaFmt), New Point3d(0.0, PntMin.Y - TxtHgt.Text.ToDouble * 3.5, 0.0), TxtHgt.Text.ToDouble * 2, DrawLabelJustification.MiddleCentre, 0.0)
            For Each GrdRow As Integer In GrdLst
              Dim SecPly As New ObjectId
              ' The tag was set to the section's ObjectId when the grid was filled.
              SecPly = SecGrd.Item(0, GrdRow).Tag
              Dim SecRot As Double = CDbl(SecGrd.Item(3, GrdRow).Value)
              Dim CurPly As Polyline3d = SecPly.GetObject(OpenMode.ForRead)
              Dim TmpPnts As New List(Of Point2d)
              ' Each vertex is passed as Y then X to StationOffset; the returned station is
              ' ignored, the offset becomes x and the vertex Z becomes y. Vertices for which
              ' StationOffset returns False are left out, so the drawn line joins the remaining
              ' points.
              For Each CurPnt As Point3d In CurPly.Points
                Dim CurSta As Double
                Dim CurOff As Double
                If Alignments.StationOffset(AliInf.HorOid, CurPnt.Y, CurPnt.X, CurSta, CurOff) Then
                  TmpPnts.Add(New Point2d(CurOff, CurPnt.Z))
                End If
              Next
              DrawView(SecNam, TmpPnts, ColorShown(CurPly), ObjectId.Null, LtypeShown(CurPly))
            Next
          End If
          ProgressBump(ActEdt)
        Next
        ProgressStop(ActEdt)
        '
        '
        TmpTrans.Commit()
      End Using
      ' The form closes only after the commit; with an empty grid the message below shows instead
      ' and the form stays open.
      Close()
    Else
      MsgBox("No Section Series Defined", MsgBoxStyle.Exclamation, Me.Text)
    End If
  End Sub
  '
  '
  Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
    '
    ' Clicked When Cancel Button is Clicked
    '
    Close()
  End Sub
  '
  '
  Private Sub AliLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles AliLst.SelectedIndexChanged
    '
    SecGrd.Rows.Clear()
    ' Rows and stations from the previous alignment are cleared first, even when the new one has
    ' no valid HorOid.
    StaLst.Clear()
    Using TmpTrans As Transaction = ActDbs.TransactionManager.StartTransaction
      AliInf = Alignments.GetInfo(AliLst.Text)
      If AliInf.HorOid.IsValid Then
        CenBeg.Text = Format(AliInf.BegSta, MapDefault.AliStaFmt)
        ' Sections are read only when the database has this application id registered; otherwise
        ' the grid stays empty while Accept is still enabled.
        If HasAppId(ActDbs, "DSMW_SECSRC") Then
          Dim SecLst As List(Of ObjectId) = GetAllSectionIds(AliInf.HorOid)
          If SecLst.Count > 0 Then
            Dim RowSta As Double = 0
            ProgressInit(ActEdt, "Evaluating", SecLst.Count)
            For Each CurSec As ObjectId In SecLst
              Dim SecInf As SectionInfo = GetSectionInfo(CurSec.GetObject(OpenMode.ForRead), True)
              RowSta = RoundTo(SecInf.StaVal, 1)
              If StaLst.Count > 0 Then
                Dim NeaSta As Double = Closest(StaLst, SecInf.StaVal, False)
                ' A section within 0.11 of the nearest station already listed reuses that station,
                ' so sections at 100.0 and 100.04 share a row station and end up in one drawing.
                If Math.Abs(NeaSta - SecInf.StaVal) < 0.11 Then
                  RowSta = NeaSta
                End If
              End If
              SecGrd.Rows.Add(New Object() {True, RowSta, SecInf.SerNam, SecInf.BegOfs, SecInf.EndOfs, SecInf.MinElv, SecInf.MaxElv})
              SecGrd.Item(0, SecGrd.RowCount - 1).Tag = CurSec
              CheckAdd(StaLst, RowSta)
              ProgressBump(ActEdt)
            Next
            ProgressStop(ActEdt)
            ' Sorting follows the loop because sections can arrive in any station order.
            StaLst.Sort()
          End If
        End If
        Accept.Enabled = True
      End If
      TmpTrans.Commit()
      ' Sorted on the station values: Mono's column sort parses the formatted text (0+50.00).
      SecGrd.Sort(Comparer(Of DataGridViewRow).Create(Function(RowOne, RowTwo) CDbl(RowOne.Cells(1).Value).CompareTo(CDbl(RowTwo.Cells(1).Value))))
      ' Extents and elevation range are recomputed from the freshly loaded rows.
      CalcRange()
    End Using
  End Sub
  '
  '
  Private Sub HorInt_Validated(sender As Object, e As System.EventArgs) Handles HorInt.Validated
    ' MaxLft is rounded with a negative interval and MaxRgt with a positive one, the same sign
    ' convention Accept uses for elevations.
    GrdLft.Text = RoundBy(MaxLft, -HorInt.Text.ToDouble).ToString("0.00")
    GrdRgt.Text = RoundBy(MaxRgt, +HorInt.Text.ToDouble).ToString("0.00")
  End Sub
  '
  '
  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    '
    ' Clicked When Form Closing
    '
    RegPutValue("MapWorks", "SecGenSet", "HorInt", HorInt.Text)
    ' Runs on every close, whether through Cancel, after Accept, or otherwise.
    RegPutValue("MapWorks", "SecGenSet", "VerInt", VerInt.Text)
    RegPutValue("MapWorks", "SecGenSet", "VerScl", VerScl.Text)
    RegPutValue("MapWorks", "SecGenSet", "GrdLay", GrdLay.Text)
    RegPutValue("MapWorks", "SecGenSet", "TxtLay", TxtLay.Text)
    RegPutValue("MapWorks", "SecGenSet", "TxtHgt", TxtHgt.Text)
  End Sub
  '
  '
  Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
    '
    ' Initialize Dialog Box
    '
    If DarkTheme(ActEdt) Then
      SetDark(Me)
    End If
    ' The product prefix is added only when no debugger is attached.
    If System.Diagnostics.Debugger.IsAttached = False Then
      Me.Text = "MapWorks " & Me.Text
    End If
    '
    ' Set Form Values from Registry
    '
    HorInt.Text = RegGetValue("MapWorks", "SecGenSet", "HorInt", "10.0")
    VerInt.Text = RegGetValue("MapWorks", "SecGenSet", "VerInt", "10.0")
    VerScl.Text = RegGetValue("MapWorks", "SecGenSet", "VerScl", "1.0")
    GrdLay.Text = RegGetValue("MapWorks", "SecGenSet", "GrdLay", "0")
    TxtLay.Text = RegGetValue("MapWorks", "SecGenSet", "TxtLay", "0")
    TxtHgt.Text = RegGetValue("MapWorks", "SecGenSet", "TxtHgt", "0.5")
    '
    ' Make Sure We're Running Inside a Transaction
    '
    Using TmpTrans As Transaction = ActDbs.TransactionManager.StartTransaction
      '
      ' Collect List of Alignments
      '
      Dim PrfLst As List(Of String) = Alignments.GetList()
      If PrfLst.Count > 0 Then
        AliLst.Items.AddRange(PrfLst.ToArray)
        ' Setting index 0 raises SelectedIndexChanged, so the first alignment's sections load
        ' during form load.
        AliLst.SelectedIndex = 0
      End If
      '
      ' Collect List of Layers
      '
      Dim LayLst As List(Of String) = LayerList(ActDbs, False)
      ' Both layer pickers get the same layer list.
      GrdLay.Items.AddRange(LayLst.ToArray)
      TxtLay.Items.AddRange(LayLst.ToArray)
      '
      ' Commit Transaction
      '
      TmpTrans.Commit()
    End Using
  End Sub
  '
  '
  Private Sub SecGrd_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles SecGrd.CellContentClick
    '
    ' Clicked When Data Grid Cell Content is Clicked
    '
    CalcRange()
  End Sub
  '
  '
  Private Sub SecGrd_CurrentCellDirtyStateChanged(sender As Object, e As System.EventArgs) Handles SecGrd.CurrentCellDirtyStateChanged
    ' Committing the edit at once makes a checkbox change visible to the CalcRange call in
    ' CellContentClick.
    If SecGrd.IsCurrentCellDirty Then
      SecGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End If
  End Sub
  '
  '
  Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
    '
    ' Clicked When Show Help is Clicked
    '
    ShowHelp(ActEdt, ObjKey)
  End Sub
  '
  '
  Private Sub TbrCpy_Click(sender As Object, e As System.EventArgs) Handles TbrCpy.Click
    ' Each toolbar button hands the whole grid to a shared output routine.
    Copy(SecGrd)
  End Sub
  '
  Private Sub TbrExl_Click(sender As Object, e As System.EventArgs) Handles TbrExl.Click
    SendToExcel(SecGrd, False)
  End Sub
  '
  Private Sub TbrPrt_Click(sender As Object, e As System.EventArgs) Handles TbrPrt.Click
    SendToBrowser(SecGrd)
  End Sub
  '
  Private Sub TbrSav_Click(sender As Object, e As System.EventArgs) Handles TbrSav.Click
    SendToFile(SecGrd)
  End Sub
  '
  Private Sub TbrTbl_Click(sender As Object, e As System.EventArgs) Handles TbrTbl.Click
    SendToTable(SecGrd)
  End Sub
  '
  Private Sub TbrWrd_Click(sender As Object, e As System.EventArgs) Handles TbrWrd.Click
    SendToWord(SecGrd, False)
  End Sub
  '
  '
  Private Sub CalcRange()
    ' With an empty grid the previous extents and range text stay as they were.
    If SecGrd.RowCount > 0 Then
      ' MaxLft ends as the smallest begin offset (column 3) and MaxRgt as the largest end offset
      ' (column 4), taken over checked rows only.
      MaxLft = Double.MaxValue
      MaxRgt = Double.MinValue
      Dim MinElv As Double = Double.MaxValue
      Dim MaxElv As Double = Double.MinValue
      For CurRow As Integer = 0 To SecGrd.RowCount - 1
        If SecGrd.Item(0, CurRow).Value = True Then
          MaxLft = Math.Min(MaxLft, CDbl(SecGrd.Item(3, CurRow).Value))
          MaxRgt = Math.Max(MaxRgt, CDbl(SecGrd.Item(4, CurRow).Value))
          MinElv = Math.Min(MinElv, CDbl(SecGrd.Item(5, CurRow).Value))
          MaxElv = Math.Max(MaxElv, CDbl(SecGrd.Item(6, CurRow).Value))
        End If
      Next
      ' The range displays as minimum, ">", maximum, for example 87.25>104.10.
      ElvRng.Text = Format(MinElv, "0.00") & ">" & Format(MaxElv, "0.00")
      ' Called directly with Nothing so the grid edges follow the new extents.
      HorInt_Validated(Nothing, Nothing)
    End If
  End Sub
  '
End Class
