' Builds 3D points in model space from borehole block references found in the drawing. On load,
' the borehole list is filled from CoresInDrawing and the output options are restored from the
' registry. Each change of borehole selection rebuilds the field list from the union of the
' selected boreholes' data columns. Accept then runs one transaction over the selected boreholes
' and places points at each borehole's XY in one of two modes: one point per strata and field with
' an aggregated Z, or one point per data row stepped down the hole.
Imports System.Linq

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports TorneTix.GeoBoreSupport

Public Class GeoBorePoints

  ''' <summary>
  ''' First and last row index at which a strata value occurs; the aggregation loops cover every row
  ''' in that range.
  ''' </summary>
  Private Structure RowIndex
    Dim BegInd As Integer
    Dim EndInd As Integer
  End Structure

  ''' <summary>
  ''' Shared scratch value. RowIndex is a structure, so a copy read from the dictionary must be
  ''' written back after it is changed.
  ''' </summary>
  Dim TmpInd As RowIndex
  ''' <summary>
  ''' True while the select-all or select-none buttons run, so each SetSelected does not rebuild the
  ''' field list.
  ''' </summary>
  Dim IsInit As Boolean = False
  ''' <summary>
  ''' Borehole name to block reference id. It is filled on load, and its keys are the borehole list
  ''' entries.
  ''' </summary>
  Dim WrkDic As Dictionary(Of String, ObjectId)
  ''' <summary>
  ''' Registry section for saved options and the help topic key.
  ''' </summary>
  Dim ObjKey As String = "GeoBorPts"

  Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

    ' With no borehole selected the click does nothing and shows no message.
    If CorLst.SelectedItems.Count > 0 Then

      ' A disabled field list, as in separate-points mode, lets processing go ahead without a
      ' field selection.
      If Not FldLst.Enabled Or FldLst.SelectedItems.Count > 0 Then

        ' Layers already prepared in this run, so an existing layer is emptied once and not again
        ' after earlier boreholes have put points on it.
        Dim BumLst As New List(Of String)

        ProgressInit(ActEdt(), "Collecting: ", CorLst.SelectedItems.Count)

        Using MyTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

          Dim BlkRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

          For Each KeyVal As String In CorLst.SelectedItems

            Dim BorId As ObjectId = WrkDic(KeyVal)

            EchoString(ActEdt(), "DS> Processing Borehole [" & KeyVal & "]" & StrDup(10, " "), False)

            Dim BorBlk As BlockReference = BorId.GetObject(OpenMode.ForRead)
            BorBlk.GetXDataForApplication(GeoDatNam)

            GetBoreHead(WrkDic.Item(KeyVal))

            Dim NewDat As DataTable = GetBoreData(WrkDic.Item(KeyVal))

            If ConStr.Checked Then ' Put Points On Each Strata Consolidated ...

              If NewDat.Columns.Contains("Strata") Then

                ' Find Stratas ...

                Dim StrIxs As Dictionary(Of String, RowIndex) = New Dictionary(Of String, RowIndex)

                ' Example: strata values A, A, B, A give A spanning rows 0 to 3 and B spanning 2
                ' to 2. Null values and values failing IsValid are skipped.
                For RowNdx As Integer = 0 To NewDat.Rows.Count - 1

                  Dim StrVal As String = ""

                  If Not IsDBNull(NewDat.Rows(RowNdx)("Strata")) Then StrVal = NewDat.Rows(RowNdx)("Strata")

                  If IsValid(StrVal) Then

                    If Not StrIxs.ContainsKey(StrVal) Then

                      TmpInd.BegInd = RowNdx
                      TmpInd.EndInd = RowNdx
                      StrIxs.Add(StrVal, TmpInd)

                    Else

                      TmpInd = StrIxs.Item(StrVal)
                      TmpInd.EndInd = RowNdx
                      StrIxs.Item(StrVal) = TmpInd

                    End If

                  End If

                Next

                For Each FldNam As String In FldLst.SelectedItems

                  For Each StrKV As KeyValuePair(Of String, RowIndex) In StrIxs

                    Dim StrTyp As Double = 0.0
                    Dim ValFlg As Boolean = False

                    ' Thick: the Z is the summed thickness over the strata range, e.g. 1.5 + 2.0
                    ' gives 3.5.
                    If FldNam = "Thick" Then

                      For NdxVal As Integer = StrKV.Value.BegInd To StrKV.Value.EndInd

                        StrTyp += CDbl(NewDat.Rows(NdxVal).Item(FldNam))

                      Next

                      ValFlg = True

                    ElseIf FldNam = "Elevation" Then

                      ' Elevation: the Z is the lowest value in the range. Starting at MaxValue
                      ' lets the first row set it.
                      StrTyp = Double.MaxValue

                      For NdxVal As Integer = StrKV.Value.BegInd To StrKV.Value.EndInd

                        StrTyp = Math.Min(StrTyp, CDbl(NewDat.Rows(NdxVal).Item(FldNam)))

                      Next

                      ValFlg = True

                    Else

                      ' Any other field gets a thickness-weighted mean of its numeric rows, e.g.
                      ' 10 at thickness 1 and 20 at thickness 3 give 70 / 4 = 17.5. With no
                      ' numeric row, no point is placed.
                      Dim DepTot As Double = 0.0
                      Dim VldTot As Double = 0.0
                      Dim VisTot As Double = 0.0
                      Dim VisAvg As Double = 0.0

                      For NdxVal As Integer = StrKV.Value.BegInd To StrKV.Value.EndInd

                        If IsNumeric(NewDat.Rows(NdxVal).Item(FldNam)) Then

                          DepTot = NewDat.Rows(NdxVal).Item("Thick")
                          VisAvg += DepTot * CDbl(NewDat.Rows(NdxVal).Item(FldNam))
                          VisTot += DepTot

                        End If

                        VldTot += DepTot

                      Next

                      If VisTot > 0 Then

                        StrTyp = VisAvg / VisTot
                        ValFlg = True

                      End If

                    End If

                    If ValFlg Then

                      ' Layer per strata and field, e.g. "Clay_Thick".
                      Dim LayNam As String = StrKV.Key & "_" & FldNam

                      If Not BumLst.Contains(LayNam) Then

                        ' A missing layer is created. An existing one is emptied of old objects
                        ' only when DelOld is checked.
                        If Not LayerList(ActDbs, False).Contains(LayNam) Then

                          LayerAdd(ActDbs, LayNam, -1)

                        ElseIf DelOld.Checked Then

                          LayerEmpty(ActDbs, LayNam)

                        End If

                        BumLst.Add(LayNam)

                      End If

                      ' XY comes from the borehole insertion point, and Z is the computed value
                      ' rather than a real elevation.
                      Dim DatPos As New Point3d(BorBlk.Position.X, BorBlk.Position.Y, StrTyp)

                      With AddPoint(BlkRec, DatPos)

                        .LayerId = LayerAdd(ActDbs, LayNam, -1)

                      End With

                    End If

                  Next

                Next

              Else

                ' This borehole yields no points, and the loop moves on to the next one.
                EchoString(ActEdt(), "DS> Borehole [" & KeyVal & "] contains no strata column!", True)

              End If

            ElseIf SepPts.Checked Then

              ' Separate points start at the block's Z and drop by each row's thickness, e.g. Z
              ' 100 with thicknesses 2 and 3 gives points at 100 and 98. Layers are named from the
              ' row code, as in "Code_Points".
              Dim SubEle As Double = BorBlk.Position.Z

              For RowIdx As Integer = 0 To NewDat.Rows.Count - 1

                Dim ItmCode As String = NewDat.Rows(RowIdx).Item("Code")
                Dim ItmThick As String = NewDat.Rows(RowIdx).Item("Thick")
                Dim ItmDesc As String = NewDat.Rows(RowIdx).Item("Description")

                Dim ThkVal As Double = ToDouble(ItmThick)
                Dim BumNam As String = ItmCode & "_Points"

                Dim DatPos As New Point3d(BorBlk.Position.X, BorBlk.Position.Y, SubEle)

                With AddPoint(BlkRec, DatPos)

                  .LayerId = LayerAdd(ActDbs, BumNam, -1)

                End With

                SubEle -= ThkVal

              Next

            End If

            ProgressBump(ActEdt())

          Next

          ' One commit covers every borehole, so all points are kept or none are.
          MyTrans.Commit()

        End Using

        ProgressStop(ActEdt())

        Close()

      Else

        ' Reached only when boreholes are selected but the enabled field list has no selection.
        MsgBox("Nothing to Do!", MsgBoxStyle.Exclamation, Text)

      End If

    End If

  End Sub

  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click

    Close()

  End Sub

  Private Sub CorAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CorAll.Click

    ' Suppress per-item field rebuilding, then rebuild once.
    IsInit = True

    For CorIdx As Integer = 0 To CorLst.Items.Count - 1

      CorLst.SetSelected(CorIdx, True)

    Next

    FieldsUpdate()

    IsInit = False

  End Sub

  Private Sub CorLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CorLst.SelectedIndexChanged

    If Not IsInit Then FieldsUpdate()

  End Sub

  Private Sub CorNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CorNon.Click

    IsInit = True

    For CorIdx As Integer = 0 To CorLst.Items.Count - 1

      CorLst.SetSelected(CorIdx, False)

    Next

    FieldsUpdate()

    IsInit = False

  End Sub

  Private Sub FldAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FldAll.Click

    For FldIdx As Integer = 0 To FldLst.Items.Count - 1

      FldLst.SetSelected(FldIdx, True)

    Next

  End Sub

  Private Sub FldNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FldNon.Click

    For FldIdx As Integer = 0 To FldLst.Items.Count - 1

      FldLst.SetSelected(FldIdx, False)

    Next

  End Sub

  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    ' Persist the output options for the next time the form opens.
    RegPutValue("MapWorks", ObjKey, "ConStr", ConStr.Checked)
    RegPutValue("MapWorks", ObjKey, "SepPts", SepPts.Checked)
    RegPutValue("MapWorks", ObjKey, "DelOld", DelOld.Checked)

  End Sub

  Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    If DarkTheme(ActEdt()) Then SetDark(Me)

    If Not Debugger.IsAttached Then Text = "MapWorks " & Text

    ' Defaults on first use are consolidated strata on, separate points off and delete-old on.
    ConStr.Checked = RegGetValue("MapWorks", ObjKey, "ConStr", True)
    SepPts.Checked = RegGetValue("MapWorks", ObjKey, "SepPts", False)
    DelOld.Checked = RegGetValue("MapWorks", ObjKey, "DelOld", True)

    Using MyTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

      WrkDic = CoresInDrawing()

      If WrkDic.Count > 0 Then

        For Each KeyVal As KeyValuePair(Of String, ObjectId) In WrkDic

          CorLst.Items.Add(KeyVal.Key)

        Next

        ' Setting Sorted after filling orders the names alphabetically.
        CorLst.Sorted = True

      End If

      MyTrans.Commit()

    End Using

  End Sub

  Private Sub OutputChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConStr.CheckedChanged, SepPts.CheckedChanged

    ' Separate-points mode uses no fields and never empties layers, so those controls are
    ' disabled.
    FldFrm.Enabled = Not SepPts.Checked
    DelOld.Enabled = Not SepPts.Checked

  End Sub

  Private Sub SelDwg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelDwg.Click

    ' The form is hidden so the user can pick in the drawing.
    FormHide(ActEdt, Me, False)

    Dim RbbFilter As New List(Of TypedValue)

    EchoString(ActEdt, "DS> Select Boreholes Process ...", True)

    ' Only block inserts carrying extended data for GeoDatNam pass the filter.
    RbbFilter.Add(New TypedValue(DxfCode.Start, "INSERT"))
    RbbFilter.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, GeoDatNam))

    Dim MyFilt As New SelectionFilter(RbbFilter.ToArray())
    Dim SelTyp As PromptSelectionResult = ActEdt.GetSelection(MyFilt)

    If SelTyp.Status = PromptStatus.OK Then

      Dim ObjLst As New List(Of ObjectId)(SelTyp.Value.GetObjectIds())

      Using MyTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

        For Each ObjId As ObjectId In ObjLst

          Dim TblBlk As BlockReference = ObjId.GetObject(OpenMode.ForRead)
          ' The name is taken as the text after the last "¦" in the second extended-data item, and
          ' its upper-case form is matched against the list entries.
          Dim DatStr As String = SplitLast(TblBlk.GetXDataForApplication(GeoDatNam).AsArray()(1).Value.ToString, "¦")

          ' Matches are added to the current selection. IsInit is not set here, so each match also
          ' triggers FieldsUpdate through SelectedIndexChanged.
          For CorIdx As Integer = 0 To CorLst.Items.Count - 1

            If CorLst.Items(CorIdx) = DatStr.ToUpper Then
              CorLst.SetSelected(CorIdx, True)
            End If

          Next

        Next

        MyTrans.Commit()

      End Using

      FieldsUpdate()

    End If

    ' The form reappears whether or not the selection succeeded.
    FormShow(ActEdt, Me, False)

  End Sub

  Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click

    ShowHelp(ActEdt, ObjKey)

  End Sub

  ''' <summary>
  ''' Replaces the field list with the sorted union of column names across the selected boreholes.
  ''' Earlier field selections are lost, and an empty borehole selection leaves the list empty.
  ''' </summary>
  Private Sub FieldsUpdate()

    FldLst.Items.Clear()

    Dim DatFld As New List(Of String)

    For Each BorKey As String In CorLst.SelectedItems

      Dim NewDat As DataTable = GetBoreData(WrkDic(BorKey))

      For Each NewFld As System.Data.DataColumn In NewDat.Columns

        If Not DatFld.Contains(NewFld.ColumnName) Then DatFld.Add(NewFld.ColumnName)

      Next

    Next

    DatFld.Sort()

    FldLst.Items.AddRange(DatFld.ToArray())

  End Sub

End Class
