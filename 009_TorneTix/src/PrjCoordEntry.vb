' Converts single coordinate pairs from one coordinate system to another inside a Bricscad dialog
' and appends each result to a grid. The user picks an entry method (UseEnt 1 to 6), which sets
' which box holds which ordinate and whether the values are decimal or DMS text. The values can be
' typed or picked in the drawing. ProcessRow builds a point from them, passes it to
' Project.TransformPoint and adds a row to the grid. Setting a source system reads its type and
' switches the method between the projected ones (1, 2) and the geographic ones (3 to 6). The
' systems, the method and the option boxes are read from the registry on load and written back on
' closing.
Imports System.Windows.Forms
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports BricscadDb = Bricscad.DatabaseServices
Imports BricscadEditor = Bricscad.EditorInput
Imports BricscadGeom = Teigha.Geometry

Public Class PrjCoordEntry

  ''' <summary>
  ''' Holds the chosen entry method, from 0 (none chosen) to 6. Methods 1 and 2 take
  ''' northing/easting in either order, 3 and 4 take latitude/longitude, and 5 and 6 take the same
  ''' as DMS text.
  ''' </summary>
  Private UseEnt As Integer = 0
  Private WasPik As Boolean = False
  ''' <summary>
  ''' Used both as the registry section for this form's settings and as the help topic key.
  ''' </summary>
  Private ObjKey As String = "PrjCrdEnt"

  Private Sub Cancel_Click() Handles Cancel.Click
    Close()
  End Sub

  Private Sub Entry1_Click(sender As Object, e As System.EventArgs) Handles Entry1.Click
    LabOne.Text = "Northing:" : LabTwo.Text = "Easting:"
    UseEnt = 1
  End Sub

  Private Sub Entry2_Click(sender As Object, e As System.EventArgs) Handles Entry2.Click
    LabOne.Text = "Easting:" : LabTwo.Text = "Northing:"
    UseEnt = 2
  End Sub

  Private Sub Entry3_Click(sender As Object, e As System.EventArgs) Handles Entry3.Click
    LabOne.Text = "Latitude:" : LabTwo.Text = "Longitude:"
    UseEnt = 3
  End Sub

  Private Sub Entry4_Click(sender As Object, e As System.EventArgs) Handles Entry4.Click
    LabOne.Text = "Longitude:" : LabTwo.Text = "Latitude:"
    UseEnt = 4
  End Sub

  Private Sub Entry5_Click(sender As Object, e As System.EventArgs) Handles Entry5.Click
    LabOne.Text = "Latitude:" : LabTwo.Text = "Longitude:"
    UseEnt = 5
  End Sub

  Private Sub Entry6_Click(sender As Object, e As System.EventArgs) Handles Entry6.Click
    LabOne.Text = "Longitude:" : LabTwo.Text = "Latitude:"
    UseEnt = 6
  End Sub

  Private Sub EntOne_GotFocus(sender As Object, e As System.EventArgs) Handles EntOne.GotFocus
    ' Selecting the whole text on focus lets the next keystroke replace the old value; an empty
    ' box is left alone.
    If EntOne.Text.IsValid Then
      EntOne.SelectionStart = 0
      EntOne.SelectionLength = Len(EntOne.Text)
    End If
  End Sub

  Private Sub EntTwo_GotFocus(sender As Object, e As System.EventArgs) Handles EntTwo.GotFocus
    If EntTwo.Text.IsValid Then
      EntTwo.SelectionStart = 0
      EntTwo.SelectionLength = Len(EntTwo.Text)
    End If
  End Sub

  Private Sub EntTwo_KeyDown1(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles EntTwo.KeyDown
    ' Only Enter in the second box runs a conversion, so Enter in the first box does nothing here.
    If e.KeyCode = Keys.Enter Then
      ProcessRow()
    End If
  End Sub

  Private Sub Help_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click, Help.Click
    ActEdt.ShowHelp(ObjKey)
  End Sub

  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    ' The last source and target go under the shared PrjGenCfg section rather than ObjKey. The
    ' method is stored as text, which Load turns back into a number with CInt.
    SupExtRegistry.RegPutValue("MapWorks", "PrjGenCfg", "LstSrc", SrcTxt.Text)
    SupExtRegistry.RegPutValue("MapWorks", "PrjGenCfg", "LstTar", TarTxt.Text)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "LstEnt", Format(UseEnt))
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ResFmt", ResFmt.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry1", Entry1.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry2", Entry2.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry3", Entry3.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry4", Entry4.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry5", Entry5.Checked)
    SupExtRegistry.RegPutValue("MapWorks", ObjKey, "Entry6", Entry6.Checked)
  End Sub

  ''' <summary>
  ''' Load event for the form
  ''' </summary>
  Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
    Dim TmpSrc As String, TmpTar As String, TmpEnt As String

    ' On a single-line If, both the Dim and the SetDark call run only when the theme is dark.
    If ActEdt.DarkTheme Then Dim tCtl As Control = Me : tCtl.SetDark()
    If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

    TmpSrc = SupExtRegistry.RegGetValue("MapWorks", "PrjGenCfg", "LstSrc", "")
    TmpTar = SupExtRegistry.RegGetValue("MapWorks", "PrjGenCfg", "LstTar", "")
    TmpEnt = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "LstEnt", "")

    ResFmt.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ResFmt", False)
    Entry1.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry1", True)
    Entry2.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry2", False)
    Entry3.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry3", False)
    Entry4.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry4", False)
    Entry5.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry5", False)
    Entry6.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "Entry6", False)

    ' A stored value that is numeric is treated as an EPSG code and replaced by its alias before
    ' use.
    If TmpSrc.IsValid AndAlso IsNumeric(TmpSrc) Then TmpSrc = Project.FindAliasFromEpsg(CInt(TmpSrc))
    If TmpTar.IsValid AndAlso IsNumeric(TmpTar) Then TmpTar = Project.FindAliasFromEpsg(CInt(TmpTar))
    ' All four statements depend on the If, so the systems are restored only when both values are
    ' valid. UseEnt is still 0 at this point, so SrcTxt_Validated skips its method check here.
    If TmpSrc.IsValid And TmpTar.IsValid Then SrcTxt.Text = TmpSrc : SrcTxt_Validated(Nothing, Nothing) : TarTxt.Text = TmpTar : TarTxt_Validated(Nothing, Nothing)

    If TmpEnt.IsValid Then
      UseEnt = CInt(TmpEnt)
      ' Setting Checked in code does not raise Click, so each case calls the handler to set the
      ' labels and UseEnt. A number outside 1 to 6 sets UseEnt but changes no button.
      Select Case UseEnt
          Case 1 : Entry1.Checked = True : Entry1_Click(Nothing, Nothing)
          Case 2 : Entry2.Checked = True : Entry2_Click(Nothing, Nothing)
          Case 3 : Entry3.Checked = True : Entry3_Click(Nothing, Nothing)
          Case 4 : Entry4.Checked = True : Entry4_Click(Nothing, Nothing)
          Case 5 : Entry5.Checked = True : Entry5_Click(Nothing, Nothing)
          Case 6 : Entry6.Checked = True : Entry6_Click(Nothing, Nothing)
      End Select
    End If

    ResGrd.ColumnHeadersHeight = 36
    ' Runs the source check again now that UseEnt is restored, so the method is matched to the
    ' system type. For example, a geographic source with a stored method 2 switches to method 3.
    SrcTxt_Validated(Nothing, Nothing)

    ' When run from a path containing ".bundle", the system boxes cannot be typed in; SrcSel and
    ' TarSel still set them in code.
    If My.Application.Info.DirectoryPath.Contains(".bundle") Then SrcTxt.ReadOnly = True : TarTxt.ReadOnly = True
    Cancel.Focus()
  End Sub

  Private Sub PikPnt_Click(sender As Object, e As EventArgs) Handles PikPnt.Click
    ' The dialog is hidden while the pick runs in the drawing and shown again whatever the prompt
    ' status.
    Hide()
    Dim ThePrompt As New BricscadEditor.PromptPointOptions(vbCrLf & "DS> Pick Point:")
    Dim Result As BricscadEditor.PromptPointResult

    Result = ActEdt.GetPoint(ThePrompt)
    If Result.Status = BricscadEditor.PromptStatus.OK Then
      Select Case UseEnt
        ' For methods 1, 3 and 5 the picked Y goes to the first box; for 2, 4 and 6 the picked X
        ' goes there. The DMS methods get the picked degrees as DMS text, as Dms2DD reads them.
        Case 1, 3 : EntOne.Text = Result.Value.Y.ToString() : EntTwo.Text = Result.Value.X.ToString()
        Case 2, 4 : EntOne.Text = Result.Value.X.ToString() : EntTwo.Text = Result.Value.Y.ToString()
        Case 5 : EntOne.Text = Dd2Dms(Result.Value.Y, 4) : EntTwo.Text = Dd2Dms(Result.Value.X, 4)
        Case 6 : EntOne.Text = Dd2Dms(Result.Value.X, 4) : EntTwo.Text = Dd2Dms(Result.Value.Y, 4)
      End Select
      ' A picked point is converted at once, without a press of Enter or PrcEnt.
      WasPik = True : EntTwo.Focus() : Call ProcessRow()
    End If
    Show()
  End Sub

  Private Sub PrcEnt_Click(sender As Object, e As System.EventArgs) Handles PrcEnt.Click
    Call Me.ProcessRow()
  End Sub

  Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
    ' An empty return from SelectSystem, such as a cancelled choice, leaves the source unchanged.
    Dim RetVal As String = SelectSystem(SrcTxt.Text)

    If RetVal.Length > 0 Then SrcTxt.Text = RetVal : SrcTxt_Validated(Nothing, Nothing)
  End Sub

  Private Sub SrcTxt_Validated(sender As Object, e As EventArgs) Handles SrcTxt.Validated
    If SrcTxt.TextLength > 0 Then
      ' Numeric text is taken as an EPSG code and replaced by its alias, so later lookups and the
      ' grid use the alias.
      If IsNumeric(SrcTxt.Text) Then SrcTxt.Text = FindAliasFromEpsg(CInt(SrcTxt.Text))
      Dim SysRec As Project.PrjDatRec = SystemDetails(SrcTxt.Text)
      With SysRec

        SrcDes.Text = Project.DisplayDescription(SysRec)

        ' The source system's unit name is shown beside both boxes in title case.
        UniOne.Text = SupGenUnits.UnitName(.UniVal).ToCase(CaseMethod.Title)
        UniTwo.Text = SupGenUnits.UnitName(.UniVal).ToCase(CaseMethod.Title)

        ' Methods above 2 are geographic, so a "P" system falls back to method 1 and a "G" system
        ' moves to method 3. UseEnt 0 is left as it is.
        If UseEnt > 0 Then
          If .SysTyp = "P" Then
            If UseEnt > 2 Then Entry1_Click(Nothing, Nothing)
          ElseIf .SysTyp = "G" Then
            If UseEnt < 3 Then Entry3_Click(Nothing, Nothing)
          End If
        End If
      End With
    End If
  End Sub

  Private Sub ShoHlp_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click
    ActEdt.ShowHelp(ObjKey)
  End Sub

  Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click
    Dim RetVal As String = SelectSystem(TarTxt.Text)

    If RetVal.Length > 0 Then TarTxt.Text = RetVal : TarTxt_Validated(Nothing, Nothing)
  End Sub

  Private Sub TarTxt_Validated(sender As Object, e As EventArgs) Handles TarTxt.Validated
    If TarTxt.TextLength > 0 Then
      ' Unlike the source, the target only updates its description and changes no units or method.
      If IsNumeric(TarTxt.Text) Then TarTxt.Text = FindAliasFromEpsg(CInt(TarTxt.Text))
      Dim SysRec As Project.PrjDatRec = SystemDetails(TarTxt.Text)
      TarDes.Text = Project.DisplayDescription(SysRec)
    End If
  End Sub

  Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
    ResGrd.SendToClipboard
  End Sub

  Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
    ResGrd.SendToExcel(False)
  End Sub

  Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
    ' Only clears the grid rows; the systems and entry boxes keep their values.
    ResGrd.Rows.Clear()
  End Sub

  Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
    ResGrd.SendToBrowser
  End Sub

  Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
    ResGrd.SendToFile
  End Sub

  Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
    ResGrd.SendToTable
  End Sub

  Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
    ResGrd.SendToWord(False)
  End Sub

  ''' <summary>
  ''' For a "G" system, only the geographic buttons 3 to 6 are enabled; any other type enables only
  ''' 1 and 2. A checked button that becomes disabled is moved to the first enabled one.
  ''' </summary>
  Private Sub DoGraySet(SrcTyp As String)
    If SrcTyp = "G" Then
      Entry1.Enabled = False : Entry2.Enabled = False : Entry3.Enabled = True : Entry4.Enabled = True : Entry5.Enabled = True : Entry6.Enabled = True
      If Entry1.Checked Or Entry2.Checked Then Entry3.Checked = True
    Else
      Entry1.Enabled = True : Entry2.Enabled = True : Entry3.Enabled = False : Entry4.Enabled = False : Entry5.Enabled = False : Entry6.Enabled = False
      If Entry3.Checked Or Entry4.Checked Or Entry5.Checked Or Entry6.Checked Then Entry1.Checked = True
    End If
  End Sub

  Private Sub ProcessRow()
    Dim TmpNor As Double, TmpEas As Double, CkFlg As Boolean, SrcPnt As BricscadGeom.Point3d, DstPnt As BricscadGeom.Point3d

    ' If either box is empty, or a box of methods 1 to 4 is not a number, nothing happens and no
    ' message is shown.
    If EntOne.Text.IsValid And EntTwo.Text.IsValid Then
      CkFlg = True
      Select Case UseEnt
          Case 1, 3
            ' Methods 1 and 3 read north or latitude from the first box, and methods 2 and 4 read
            ' it from the second. For method 2 with "500000" and "4100000", TmpNor is 4100000 and
            ' TmpEas is 500000.
            If IsNumeric(EntOne.Text) And IsNumeric(EntTwo.Text) Then TmpNor = CDbl(EntOne.Text) : TmpEas = CDbl(EntTwo.Text) Else CkFlg = False
          Case 2, 4
            If IsNumeric(EntOne.Text) And IsNumeric(EntTwo.Text) Then TmpNor = CDbl(EntTwo.Text) : TmpEas = CDbl(EntOne.Text) Else CkFlg = False
          ' The DMS methods have no numeric check; whatever Dms2DD returns is used.
          Case 5 : TmpNor = Dms2DD(EntOne.Text) : TmpEas = Dms2DD(EntTwo.Text)
          Case 6 : TmpNor = Dms2DD(EntTwo.Text) : TmpEas = Dms2DD(EntOne.Text)
          Case Else : MsgBox("No Entry Method Selected", vbExclamation, Text) : CkFlg = False
      End Select
      If CkFlg Then
        ' X holds the easting or longitude and Y the northing or latitude, with Z set to 0.
        SrcPnt = New BricscadGeom.Point3d(TmpEas, TmpNor, 0)
        DstPnt = Project.TransformPoint(SrcTxt.Text, TarTxt.Text, SrcPnt)
        If DstPnt.IsValid Then
          ' The row shows the source, the input N/E, the target and the result Y/X, each rounded
          ' to four decimals for display.
          ResGrd.Rows.Add(SrcTxt.Text, TmpNor.ToString("0.0000"), TmpEas.ToString("0.0000"), TarTxt.Text, DstPnt.Y.ToString("0.0000"), DstPnt.X.ToString("0.0000"))
          ' The new row is selected and scrolled into view, so the latest result stays visible as
          ' rows build up.
          ResGrd.Rows(ResGrd.Rows.Count - 1).Selected = True : ResGrd.FirstDisplayedScrollingRowIndex = ResGrd.Rows.Count - 1
        Else
          MsgBox("Error Projecting Coordinates", vbExclamation, Text)
        End If
        ' Focus returns to the first box, where its text is selected for the next entry.
        EntOne.Focus()
      End If
    End If
  End Sub

End Class
