' Imports polygon shapefile records into model space as parcels. Choosing a .shp file reads the
' field list of its matching .dbf, which fills the name, description and extended-field choices
' and enables Accept. An optional window, typed in or picked on screen, limits which records are
' imported. On Accept, each qualifying record becomes a polyline plus a centred MText label, both
' registered with Parcels under a unique name, all inside one transaction committed after the
' loop.
Imports System.IO

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class ParShapeRead

  Private DbfFil As String = ""
  Private SitDic As New Dictionary(Of String, ObjectId)
  ''' <summary>
  ''' Serves as the registry section key for saved settings and as the help topic key.
  ''' </summary>
  Private ObjKey As String = "ParShpRed"

  ''' <summary>
  ''' Requires a shapefile and a name field; the area filter is used only when all four bound boxes
  ''' hold valid text, otherwise every record is imported.
  ''' </summary>
  Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click

    If (SupExtStrings.IsValid(ShpFil.Text)) Then
      If (SupExtStrings.IsValid(NamLst.Text)) Then
        Dim AriExt As Extents3d = Nothing, LimPnt As Boolean = False
        If (SupExtStrings.IsValid(NorMin.Text) AndAlso SupExtStrings.IsValid(EasMin.Text) AndAlso SupExtStrings.IsValid(NorMax.Text) AndAlso SupExtStrings.IsValid(EasMax.Text)) Then
          ' Easting text supplies X and northing text supplies Y, converted implicitly from the
          ' box strings.
          Dim PntMin As New Point3d(EasMin.Text, NorMin.Text, 0)
          Dim PntMax As New Point3d(EasMax.Text, NorMax.Text, 0)
          AriExt = New Extents3d(PntMin, PntMax)
          LimPnt = True
        End If
        Using SfLoc As New ShapeFile
          SfLoc.Open(ShpFil.Text)
          If (SfLoc.Type = ShapeSupport.ShapeType.Polygon) Then
            Dim MaxCnt As Integer = SfLoc.Count
            Dim StrTim = Now()
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Parcel Data ... ", False) : SupGenSystem.DoEvents()
            Using DbsTrn As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
              Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs(), OpenMode.ForWrite)

              ' Holds upper-cased names already in use, so duplicate checks ignore case; names
              ' created in this run are added at the end of each record so later records also
              ' collide with them.
              Dim ParLst As List(Of String) = Parcels.List

              SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", 100)
              ' Records with no name get this timestamp prefix plus a running counter, so the
              ' third unnamed record becomes the prefix followed by "-00003".
              Dim NamIdx As Integer = 0, ChkNam As String = DateTime.Now.ToString("yyyyMMddHHmmss")
              Dim PerOld As Integer = 0
              For Rd As Integer = 0 To MaxCnt - 1
                Dim Points = SfLoc.ReadPoints(Rd)
                Dim Record = SfLoc.ReadData(Rd)
                ' Only records whose point collection has exactly one entry are imported; others
                ' are skipped but still count toward progress.
                If (Points.Count = 1) Then
                  Dim JamLoc = Points.Item(0)
                  Dim AllIns As Boolean = True
                  If (LimPnt = True) Then
                    ' Tests overlap with the point extents, so a polygon crossing the window edge
                    ' is still imported.
                    AllIns = SupExtExtents3d.Overlaps(AriExt, SupExtPoint3d.Extents(JamLoc), True)
                  End If
                  If (AllIns) Then
                    Dim NewPly As Entity = SupExtPoint3d.ToPolyline(JamLoc)
                    NewPly.SetDatabaseDefaults()
                    NewPly.ColorIndex = 256
                    MdlSpc.AppendEntity(NewPly) : DbsTrn.AddNewlyCreatedDBObject(NewPly, True)

                    Dim PlyNam As String = SupExtDictionary.TryGetValue(Record, NamLst.Text, "")
                    If (SupExtStrings.IsInvalid(PlyNam)) Then
                      NamIdx += 1 : PlyNam = ChkNam & "-" & NamIdx.ToString("00000")
                    End If
                    ' A name already in the list is replaced by a key from
                    ' SupExtDateTime.DateTimeKey.
                    PlyNam = IIf(ParLst.Contains(PlyNam.ToUpper), SupExtDateTime.DateTimeKey(Nothing), PlyNam)

                    Dim SetDes As String = SupExtDictionary.TryGetValue(Record, DesLst.Text, "")
                    Parcels.AddByName(PlyNam, SetDes)
                    Parcels.ObjectAdd(PlyNam, NewPly.ObjectId)

                    Dim PlyMtx As New MText : PlyMtx.SetDatabaseDefaults()
                    PlyMtx.Attachment = AttachmentPoint.MiddleCenter
                    ' Places the label at a centroid computed with the AlwaysInside method from
                    ' the new polyline's points.
                    PlyMtx.Location = SupExtPoint3d.Centroid(SupExtEntity.Points(NewPly, Nothing), SupExtPoint3d.CentroidMethod.AlwaysInside)
                    PlyMtx.Contents = PlyNam & vbCrLf & SetDes
                    MdlSpc.AppendEntity(PlyMtx) : DbsTrn.AddNewlyCreatedDBObject(PlyMtx, True)
                    Parcels.ObjectAdd(PlyNam, PlyMtx.ObjectId)

                    Dim ExnDic As New Dictionary(Of String, String)
                    ' Copies the record value of every field whose grid row is ticked in column 0;
                    ' column 1 holds the field name used as the key.
                    For RowIdx As Integer = 0 To FldGrd.RowCount - 1
                      If FldGrd.Item(0, RowIdx).Value = True Then
                        Dim CelTxt As String = FldGrd.Item(1, RowIdx).Value
                        ExnDic.Add(CelTxt, Record(CelTxt))
                      End If
                    Next
                    ' Extended data is written only when at least one field was ticked.
                    If ExnDic.Count > 0 Then Parcels.SetExtended(PlyNam, ExnDic, Nothing)
                    ParLst.Add(PlyNam.ToUpper)
                  End If
                End If
                ' The division is floating point, then rounded to Integer: Rd 1 of 3 gives 33.33,
                ' stored as 33; bumping only when this changes keeps the bar to about the 100
                ' steps set in ProgressInit.
                Dim PerDon As Integer = (Rd / MaxCnt) * 100
                If (PerDon <> PerOld) Then
                  SupExtEditor.ProgressBump(SupExtEditor.ActEdt) : PerOld = PerDon
                  SupGenSystem.DoEvents()
                End If
              Next
              SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
              ' Polylines, labels and parcel data are committed together once every record has
              ' been read.
              DbsTrn.Commit()
            End Using
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Parcel Data ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents() : Me.Close()
          Else
            MsgBox("Shape Type Mismatch", MsgBoxStyle.Exclamation, Text)
          End If
        End Using
      Else
        MsgBox("No Parcel Name Field Specified", MsgBoxStyle.Exclamation, Text)
      End If
    Else
      MsgBox("No Shapefile Specified", MsgBoxStyle.Exclamation, Text)
    End If
  End Sub

  Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
    Me.Close()
  End Sub

  Private Sub FldAll_Click(sender As System.Object, e As System.EventArgs) Handles FldAll.Click
    For RowIdx As Integer = 0 To FldGrd.RowCount - 1
      FldGrd.Item(0, RowIdx).Value = True
    Next
  End Sub

  ''' <summary>
  ''' Flips each row's tick independently.
  ''' </summary>
  Private Sub FldInv_Click(sender As System.Object, e As System.EventArgs) Handles FldInv.Click
    For RowIdx As Integer = 0 To FldGrd.RowCount - 1
      FldGrd.Item(0, RowIdx).Value = Not FldGrd.Item(0, RowIdx).Value
    Next
  End Sub

  Private Sub FldNon_Click(sender As System.Object, e As System.EventArgs) Handles FldNon.Click
    For RowIdx As Integer = 0 To FldGrd.RowCount - 1
      FldGrd.Item(0, RowIdx).Value = False
    Next
  End Sub

  ''' <summary>
  ''' Saves the site field choice under the ObjKey section when the form closes.
  ''' </summary>
  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SitNam", SitLst.Text)
  End Sub

  Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) = True Then SupExtControls.SetDark(Me)

    ' The product prefix is added to the title only when no debugger is attached.
    If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

    SitLst.Enabled = False

  End Sub

  Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
    SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
  End Sub

  ''' <summary>
  ''' Accept becomes enabled only after a polygon shapefile with a matching .dbf of the same base
  ''' name is found.
  ''' </summary>
  Private Sub ShpSel_Click(sender As System.Object, e As System.EventArgs) Handles ShpSel.Click
    Using ShpDlg As OpenFileDialog = New OpenFileDialog()
      ShpDlg.Filter = "ESRI Files (*.shp)|*.shp"
      ShpDlg.Title = "Select Shape File"
      If (ShpDlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then
        ShpFil.Text = ShpDlg.FileName
        If (ShapeSupport.CheckType(ShpFil.Text) = ShapeSupport.ShapeType.Polygon) Then
          Dim DbfNam As String = Path.ChangeExtension(ShpFil.Text, ".dbf")
          If (IO.File.Exists(DbfNam)) Then
            Dim DbfFlds As List(Of SupExtDataTable.DataField) = SupExtDataTable.DbfFields(DbfNam)
            ' Clears earlier choices so a second file selection does not mix in old fields.
            SitLst.Items.Clear() : NamLst.Items.Clear() : DesLst.Items.Clear() : FldGrd.Rows.Clear()
            For Each FieLoc As SupExtDataTable.DataField In DbfFlds
              SitLst.Items.Add(FieLoc.FldNam)
              NamLst.Items.Add(FieLoc.FldNam)
              DesLst.Items.Add(FieLoc.FldNam)
              ' Every field starts ticked for extended data, along with its type, length and
              ' decimals for display.
              FldGrd.Rows.Add(New Object() {True, FieLoc.FldNam, FieLoc.FldTyp, FieLoc.FldLen, FieLoc.FldDec})
            Next
            FldGrd.Columns.Item(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            FldGrd.AutoResizeColumns()
            Accept.Enabled = True
          Else
            MsgBox("Corresponding Data File Missing !!!", MsgBoxStyle.Exclamation, Me.Text)
          End If
        Else
          MsgBox("Selected File Not Polygon Type !!!", MsgBoxStyle.Exclamation, Me.Text)
        End If
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Hides the form while corners are picked and shows it again whether or not both picks succeed.
  ''' </summary>
  Private Sub WinPik_Click(sender As System.Object, e As System.EventArgs) Handles WinPik.Click
    SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
    Dim LocExt As Extents3d = Nothing
    Dim PntOpt As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> First Corner:")
    Dim PntFst As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt)
    If (PntFst.Status = PromptStatus.OK) Then
      Dim CrnOpt As PromptCornerOptions = New PromptCornerOptions(vbCrLf & "DS> Other Corner:", PntFst.Value)
      Dim PntSec As PromptPointResult = SupExtEditor.ActEdt.GetCorner(CrnOpt)
      If (PntSec.Status = PromptStatus.OK) Then
        ' Growing an extents from the first point keeps min and max correct whichever corner is
        ' picked first.
        LocExt = New Extents3d(PntFst.Value, PntFst.Value) : LocExt.AddPoint(PntSec.Value)
        ' Bounds are written with three decimals, and Accept reads them back from these boxes.
        NorMin.Text = Format(LocExt.MinPoint.Y, "0.000")
        EasMin.Text = Format(LocExt.MinPoint.X, "0.000")
        NorMax.Text = Format(LocExt.MaxPoint.Y, "0.000")
        EasMax.Text = Format(LocExt.MaxPoint.X, "0.000")
      End If
    End If
    SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
  End Sub
End Class
