' Draws parking stall layouts as anonymous blocks and reports totals from blocks it drew before.
' Parking reads its last settings from the registry and then loops on a keyword prompt until the
' user leaves it. In that loop the user can edit the settings, draw a stall row between two picked
' points, or list the stall count and area of selected blocks. Each drawn block carries DSMW_XDATA
' extended data with its stalls, style, length, width and area, and the report reads that data
' back. The settings are written back to the registry only once the loop ends.
Imports System.Math
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Public Module DrwParkMod
  '=====================================================================================================================
  Public Sub Parking()
    SetCommandHelp(ActEdt, "")
    Dim DrwMthOfs As String = "DrwPrkGeo"
    ' Each setting comes from the MapWorks/DrwPrkGeo registry section, with a fallback default;
    ' DrwEdg is read and saved back but is not used anywhere else in this method.
    Dim DrwEdg As String = RegGetValue("MapWorks", DrwMthOfs, "DrwEdg", "On")
    Dim DrwMth As String = RegGetValue("MapWorks", DrwMthOfs, "DrwMth", "Single")
    Dim StaAng As Double = RegGetValue("MapWorks", DrwMthOfs, "StaAng", 90)
    Dim StaWid As Double = RegGetValue("MapWorks", DrwMthOfs, "StaWid", 9.0)
    Dim StaLen As Double = RegGetValue("MapWorks", DrwMthOfs, "StaLen", 19.0)
    Dim StrWid As Double = RegGetValue("MapWorks", DrwMthOfs, "StrWid", 0.0)
    '-------------------------------------------------------------------------------------------------------------------
    Dim QuitLpp As Boolean = False
    While Not QuitLpp
      ' The current settings are echoed at the top of every pass, so changes from any branch show
      ' on the next prompt.
      Dim DstMsg As String = "DS> Angle:" & StaAng & "°"
      DstMsg &= ", Length:" & StaLen.ToString("0.0")
      DstMsg &= ", Width:" & StaWid.ToString("0.0")
      DstMsg &= ", Stripe:" & StrWid.ToString("0.0")
      EchoString(ActEdt, String.Empty, True)
      EchoString(ActEdt, DstMsg, True)
      '-------------------------------------------------------------------------------------------------------------------
      Dim KeyOpt As New PromptKeywordOptions(vbCrLf & "DS> Option ")
      KeyOpt.Keywords.Add("Double")
      KeyOpt.Keywords.Add("Params")
      KeyOpt.Keywords.Add("Report")
      KeyOpt.Keywords.Add("Single")
      ' The last drawing style is offered as the default keyword, and the draw branch below
      ' updates it.
      KeyOpt.Keywords.Default = DrwMth
      KeyOpt.AllowNone = True
      Dim KeyOptResult As PromptResult = ActEdt.GetKeywords(KeyOpt)
      ' Any other status, such as a cancel, sets QuitLpp and ends the loop, which leads on to
      ' saving the settings.
      If KeyOptResult.Status = PromptStatus.OK Or KeyOptResult.Status = PromptStatus.Keyword Then
        Dim Result As String = KeyOptResult.StringResult.ToUpper
        ' The Length, Stripe and Width branches each replace one setting only when GetDouble
        ' returns OK, so a cancel keeps the old value.
        If Result = "LENGTH" Then                     'Length
          Dim DstOpt As New PromptDoubleOptions(vbCrLf & "DS> Stall Length:")
          DstOpt.DefaultValue = StaLen
          Dim DstOptRes As PromptDoubleResult = ActEdt.GetDouble(DstOpt)
          If DstOptRes.Status = PromptStatus.OK Then
            StaLen = DstOptRes.Value
          End If
        ElseIf Result = "PARAMS" Then                 'Params
          Dim WinRect As System.Drawing.Rectangle = WindowsRect(ActEdt)
          Dim DrwPrkDlg As New DrwParkCls()
          With DrwPrkDlg
            ' The dialog is centred over the editor window rectangle. For example, a window at top
            ' 0 that is 1000 high and a dialog 400 high gives a Top of 300.
            .Top = WinRect.Top + (WinRect.Height - .Height) / 2
            .Left = WinRect.Left + (WinRect.Width - .Width) / 2
            ' The angle is exchanged with the dialog as text through ToInteger, while the other
            ' three values are set directly.
            .StaAng.Text = SupGenDouble.ToInteger(StaAng)
            .StaLen.Value = StaLen
            .StaWid.Value = StaWid
            .StrWid.Value = StrWid
            Application.ShowModalDialog(DrwPrkDlg)
            ' Values are copied back only on OK, so a cancelled dialog leaves the settings
            ' unchanged.
            If .DialogResult = System.Windows.Forms.DialogResult.OK Then
              StaAng = SupExtStrings.ToInteger(.StaAng.Text)
              StaLen = .StaLen.Value
              StaWid = .StaWid.Value
              StrWid = .StrWid.Value
            End If
          End With
          DrwPrkDlg.Dispose()
          DrwPrkDlg = Nothing
        ElseIf Result = "REPORT" Then                 'Report
          ActEdt.WriteMessage(vbLf & "DS> Select Parking Blocks ...")
          Dim PmtFs As New List(Of TypedValue)
          ' The filter needs every condition at once: an INSERT, a block name matching the
          ' backquote-escaped pattern "`*U*" (anonymous blocks), and DSMW_XDATA extended data,
          ' which is what the draw branch attaches.
          PmtFs.Add(New TypedValue(CInt(DxfCode.Operator), "<AND"))
          PmtFs.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
          PmtFs.Add(New TypedValue(CInt(DxfCode.BlockName), "`*U*"))
          PmtFs.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "DSMW_XDATA"))
          PmtFs.Add(New TypedValue(CInt(DxfCode.Operator), "AND>"))
          Dim SelFlt As New SelectionFilter(PmtFs.ToArray)
          Dim PmtSs As PromptSelectionResult = ActEdt.GetSelection(SelFlt)

          If PmtSs.Status = PromptStatus.OK Then
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction()
              Using DtaGvw As New DataGridView
                With DtaGvw
                  .AllowUserToAddRows = False
                  .RowHeadersVisible = False
                  .Columns.Add("COL000", "Stalls")
                  .Columns.Add("COL001", "Style")
                  .Columns.Add("COL002", "Length")
                  .Columns.Add("COL003", "Width")
                  .Columns.Add("COL004", "Area")
                  .Tag = "Parking Report"
                End With
                Dim Area As Double           'Double
                Dim Stalls As Integer        'Integer
                Dim TotArea As Double = 0.0  'Double
                Dim TotStalls As Integer = 0 'Integer
                For Each BlkId As ObjectId In PmtSs.Value.GetObjectIds
                  Dim BlkRef As BlockReference = BlkId.GetObject(OpenMode.ForRead)
                  ' The extended data comes back as key/value strings, and the keys are matched
                  ' without regard to case.
                  Dim XdaBlk As Dictionary(Of String, String) = SupExtEntity.GetExtended(BlkRef, "DSMW_XDATA")
                  For Each Etm As KeyValuePair(Of String, String) In XdaBlk
                    If Etm.Key.ToUpper = "AREA" Then
                      Area = SupExtStrings.ToDouble(Etm.Value)
                    ElseIf Etm.Key.ToUpper = "STALLS" Then
                      Stalls = SupExtStrings.ToInteger(Etm.Value)
                    End If
                  Next
                  ' Only blocks with a positive stall count and a positive area add a row and add
                  ' to the totals.
                  If Stalls > 0 And Area > 0 Then
                    DtaGvw.Rows.Add(Stalls.ToString, XdaBlk("STYLE"), XdaBlk("LENGTH"), XdaBlk("WIDTH"), Area.ToString("0.000"))
                    TotArea += Area
                    TotStalls += Stalls
                  End If
                Next
                ' A row of dashes separates the block rows from the final totals row.
                DtaGvw.Rows.Add(StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"), StrDup(8, "-"))
                DtaGvw.Rows.Add(TotStalls.ToString, "", "", "", TotArea.ToString("0.000"))
                PromptOutput(DtaGvw)
              End Using
              ' The transaction is only used to open the selected references for reading, and it
              ' is committed once the report has been shown.
              Trans.Commit()
            End Using
          End If
        ElseIf Result = "STRIPE" Then                 'Stripe
          Dim DstOpt As New PromptDoubleOptions(vbCrLf & "DS> Stripe Width:")
          DstOpt.DefaultValue = StrWid
          Dim DstOptRes As PromptDoubleResult = ActEdt.GetDouble(DstOpt)
          If DstOptRes.Status = PromptStatus.OK Then
            StrWid = DstOptRes.Value
          End If
        ElseIf Result = "WIDTH" Then                  'Width
          Dim DstOpt As New PromptDoubleOptions(vbCrLf & "DS> Stall Width:")
          DstOpt.DefaultValue = StaWid
          Dim DstOptRes As PromptDoubleResult = ActEdt.GetDouble(DstOpt)
          If DstOptRes.Status = PromptStatus.OK Then
            StaWid = DstOptRes.Value
          End If
        Else
          ' Single and Double both reach this branch, and the chosen style becomes the saved
          ' default.
          DrwMth = KeyOptResult.StringResult
          '-----------------------------------------------------------------------------------------------------------------
          Dim PtnOpt As New PromptPointOptions(vbCrLf & "DS> First Point:")
          Dim PtnOptRes As PromptPointResult = ActEdt.GetPoint(PtnOpt)
          If PtnOptRes.Status = PromptStatus.OK Then
            Dim PtnOpt2 As New PromptPointOptions(vbCrLf & "DS> Second Point:")
            PtnOpt2.UseBasePoint = True
            PtnOpt2.BasePoint = PtnOptRes.Value
            Dim PtnOpt2Res As PromptPointResult = ActEdt.GetPoint(PtnOpt2)
            If PtnOpt2Res.Status = PromptStatus.OK Then
              Dim StaPly As New List(Of Point3d)
              Dim StaSeg As New List(Of Segment)
              ' The row is built around the origin, along the azimuth and length of the picked
              ' points, and later inserted at the first point. Pt01 to Pt02 is the row's base
              ' line.
              Dim SegAng As Double = Azimuth(PtnOptRes.Value, PtnOpt2Res.Value)
              Dim SegLen As Double = Distance(PtnOptRes.Value, PtnOpt2Res.Value, False)
              Dim Pt01 As New Point3d
              Dim Pt02 As Point3d = PntPolar(Pt01, SegAng, SegLen, Double.MinValue)
              StaSeg.Add(New Segment(Pt01, Pt02))
              'str..
              Dim SttStr As Double = StaWid
              If Not StaAng.Equals(90.0) Then
                Dim PtInt As New Point3d
                Dim PtAng As Point3d = PntPolar(New Point3d, StaAng, StaLen, Double.MinValue)
                Dim PtIns As Point3d = PointLeft(New Point3d, PtAng, 0, StaWid)
                Dim PtOfs As Point3d = PointLeft(New Point3d, PtAng, StaLen, StaWid)
                ' For other angles, a line offset left by StaWid from the angled stall line is
                ' intersected with the Y axis. PtInt.Y then becomes the spacing along the row, and
                ' StrVec is not used.
                Dim StrVec As Integer = PntIntDirDir(New Point3d, New Point3d(0, 100, 0), PtIns, PtOfs, PtInt)
                SttStr = PtInt.Y
              End If
              'Endof; str
              For Stt As Double = StaWid To SegLen Step SttStr
                If Not FuzzEqual(Stt, SegLen, 0.1) Then
                  Dim PtSte As Point3d = PntPolar(Pt01, SegAng, Stt, Double.MinValue)
                  ' Every stall position is also kept as a point, and these are added to the block
                  ' as point entities.
                  StaPly.Add(PtSte)
                  If KeyOptResult.StringResult = "Single" Then
                    ' A Single row gets one stall line of length StaLen, turned StaAng from the
                    ' row direction.
                    Dim PtLin As Point3d = PntPolar(PtSte, SegAng + StaAng, StaLen, Double.MinValue)
                    StaSeg.Add(New Segment(PtSte, PtLin))
                  ElseIf KeyOptResult.StringResult = "Double" Then
                    Dim PtLi1, PtLi2 As New Point3d
                    ' A Double row gets two opposite stall lines, one for each side. The angle is
                    ' added for azimuths below 180 and subtracted otherwise.
                    If SegAng < 180 Then
                      PtLi1 = PntPolar(PtSte, SegAng + StaAng, StaLen, Double.MinValue)
                      PtLi2 = PntPolar(PtSte, SegAng + StaAng + 180, StaLen, Double.MinValue)
                    Else
                      PtLi1 = PntPolar(PtSte, SegAng - StaAng, StaLen, Double.MinValue)
                      PtLi2 = PntPolar(PtSte, SegAng - StaAng + 180, StaLen, Double.MinValue)
                    End If
                    StaSeg.Add(New Segment(PtSte, PtLi1))
                    StaSeg.Add(New Segment(PtSte, PtLi2))
                  End If
                End If
              Next
              'Parking Block..
              Dim ParkStalls As Integer = SegLen \ SttStr
              ' The area is row length times stall length times the sine of the stall angle. For
              ' example, 45 × 19 × sin 90° gives 855.
              Dim ParkArea As Double = SegLen * StaLen * Sin(StaAng * PI / 180.0)
              If KeyOptResult.StringResult = "Double" Then
                ' A Double row has stalls on both sides, so the count and the area are doubled.
                ParkStalls *= 2
                ParkArea *= 2
              End If
              '-----------------------------------------------------------------------------------------------------------
              Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction()
                Dim ModSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                Dim BlkTbl As BlockTableRecord = BlockAddAnon(ActDbs)
                For Each Lin As Segment In StaSeg
                  ' Each segment, including the base line, becomes a polyline of stripe width in
                  ' the anonymous block.
                  AddPolyline(BlkTbl, Lin.BegPnt, Lin.EndPnt, StrWid)
                Next
                For Each Pnt As Point3d In StaPly
                  AddPoint(BlkTbl, Pnt)
                Next
                ' The block is inserted at the first picked point at scale 1 and rotation 0,
                ' because the geometry is already rotated by SegAng.
                Dim BlkRef As BlockReference = AddInsert(ModSpc, BlkTbl, PtnOptRes.Value, 1, 0, Nothing)
                Dim XdaBlk As New Dictionary(Of String, String)
                ' These keys are the ones the Report branch reads back; Length and Width are
                ' stored with one decimal and Area with three.
                XdaBlk.Add("Stalls", ParkStalls.ToString)
                XdaBlk.Add("Style", DrwMth)
                XdaBlk.Add("Length", StaLen.ToString("0.0"))
                XdaBlk.Add("Width", StaWid.ToString("0.0"))
                XdaBlk.Add("Area", ParkArea.ToString("0.000"))
                SupExtEntity.SetExtended(BlkRef, XdaBlk, "DSMW_XDATA")
                Trans.Commit()
              End Using
              '-----------------------------------------------------------------------------------------------------------
              ActEdt.UpdateScreen()
            End If
          End If
        End If
      Else
        QuitLpp = True
      End If
    End While
    ' All settings, including any changed in the loop, are saved for the next run.
    RegPutValue("MapWorks", DrwMthOfs, "DrwEdg", DrwEdg)
    RegPutValue("MapWorks", DrwMthOfs, "DrwMth", DrwMth)
    RegPutValue("MapWorks", DrwMthOfs, "StaAng", StaAng)
    RegPutValue("MapWorks", DrwMthOfs, "StaWid", StaWid)
    RegPutValue("MapWorks", DrwMthOfs, "StaLen", StaLen)
    RegPutValue("MapWorks", DrwMthOfs, "StrWid", StrWid)
  End Sub
End Module
