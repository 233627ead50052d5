' The base namespace for MapWorks Mgd
Public Class DrwSlopeLines
  Private PriOid, SecOid As Teigha.DatabaseServices.ObjectId
  ''' <summary>
  ''' Used both as the settings section and as the help topic.
  ''' </summary>
  Private ObjKey As String = "DrwSlpLin"

  Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
    ' If objects have not been selected - advise the operator and exit 
    If PriOid.IsValid = False Then
      MsgBox("No Primary Object Selected", MsgBoxStyle.Exclamation, Text)
      Exit Sub
    ElseIf SecOid.IsValid = False Then
      MsgBox("No Secondary Object Selected", MsgBoxStyle.Exclamation, Text)
      Exit Sub
    End If

    ' The current database modelspace and spatial filter are used for object selection
    Using Trans As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction
      Dim BlkTbl As Teigha.DatabaseServices.BlockTable = ActDbs.BlockTableId.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
      Dim CurSpc As Teigha.DatabaseServices.BlockTableRecord = ModelSpace(ActDbs, Teigha.DatabaseServices.OpenMode.ForWrite)

      ' The Minor Percent control is limited to 5..95, so IncPer is 0.05..0.95; 25 gives 0.25.
      Dim IncPer As Double = CDbl(IntPer.Value) / 100

      ' Secondary intervals are maintained in a list
      Dim LinOid As Teigha.DatabaseServices.ObjectId = LayerAdd(ActDbs, DrwLay.Text, -1)
      ' Begin and End are added even when they fall off the spacing grid, so with Begin/End on, 0
      ' to 50 at 20 gives 0, 20, 40, 50.
      Dim StaLst As New List(Of Double)
      If BegEnd.Checked Then
        StaLst.Add(SupExtStrings.ToDouble(BegSta.Text))
        StaLst.Add(SupExtStrings.ToDouble(EndSta.Text))
      End If
      Dim BegNum As Double = SupExtStrings.ToDouble(BegSta.Text)
      Dim EndNum As Double = SupExtStrings.ToDouble(EndSta.Text)
      Dim StaInt As Double = SupExtStrings.ToDouble(LinSpc.Text)
      Dim IncPos As Boolean = (StaInt >= 0)
      Dim IntSta As Double = BegNum
      ' A zero spacing would never advance, so it adds no stations; a negative spacing walks down
      ' from BegNum, e.g. 0 to 50 at 20 gives 0, 20, 40.
      While StaInt <> 0 AndAlso ((IncPos AndAlso IntSta <= EndNum) OrElse (Not IncPos AndAlso IntSta >= EndNum))
        ' Exact match only; a grid station that differs from an end station by rounding is drawn
        ' twice.
        If Not StaLst.Contains(IntSta) Then StaLst.Add(IntSta)
        IntSta += StaInt
      End While

      ' If no items in list then exit
      If StaLst.Count <= 0 Then GoTo Complete
      ' Reached only when stations exist; an empty list jumps to Complete, which still commits and
      ' closes the form.
      StaLst.Sort()

      ' Secondary ordinates are maintained in a list
      Dim IntCnt As Integer = 0
      Dim OrdLst As New List(Of Teigha.DatabaseServices.ObjectId)

      ' The primary and secondary curves
      Dim PriCrv As Teigha.DatabaseServices.Curve = PriOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
      Dim PriFlt As Teigha.DatabaseServices.Curve = SupExtCurve.Flattened(PriCrv)
      Dim SecCrv As Teigha.DatabaseServices.Curve = SecOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
      Dim SecFlt As Teigha.DatabaseServices.Curve = SupExtCurve.Flattened(SecCrv)

      ' Initiate Progress Counter
      ProgressInit(ActEdt, "Processing: ", StaLst.Count)
      For Each Sta As Double In StaLst
        Dim CurOrg As Teigha.Geometry.Point3d = SupExtCurve.PointAtDist(PriFlt, Sta, False)
        Dim CurRef As Teigha.Geometry.Point3d
        ' Station 0 has nothing behind it, so the reference is taken 0.1 ahead and projected 0.2
        ' back through the origin, keeping the bearing pointing backward as with Sta - 0.1.
        If Sta = 0.0 Then
          CurRef = SupExtCurve.PointAtDist(PriFlt, Sta + 0.1, False)
          CurRef = SupGenMath.PntPolar(CurOrg, SupGenMath.Azimuth(CurRef, CurOrg), 0.2, Double.MinValue)
        Else
          CurRef = SupExtCurve.PointAtDist(PriFlt, Sta - 0.1, False)
        End If
        Dim CurBrg As Double = SupGenMath.Azimuth(CurOrg, CurRef)

        Dim BegPnt As Teigha.Geometry.Point3d
        Dim EndPnt As Teigha.Geometry.Point3d
        Dim IntPnt As Teigha.Geometry.Point3d

        ' Make the temporary line and compute intersection
        Dim IntPts As New Teigha.Geometry.Point3dCollection
        ' The cross line runs MaxLen out to each side of the primary point, so it is twice MaxLen
        ' long: 100 gives a 200 unit line.
        BegPnt = SupGenMath.PntPolar(CurOrg, CurBrg + 90, SupExtStrings.ToDouble(MaxLen.Text), 0.0)
        EndPnt = SupGenMath.PntPolar(CurOrg, CurBrg + 270, SupExtStrings.ToDouble(MaxLen.Text), 0.0)
        Dim TmpLin As New Teigha.DatabaseServices.Line(BegPnt, EndPnt)

        ' Compute secondary object for each primary point
        SecFlt.IntersectWith(TmpLin, Teigha.DatabaseServices.Intersect.OnBothOperands, IntPts, IntPtr.Zero, IntPtr.Zero)

        ' For all the intersections found - create an interval
        If IntPts.Count = 1 Then

          ' Compute begin and end
          IntPnt = IntPts.Item(0)
          ' Only a station whose cross line meets the secondary curve exactly once gets here; zero
          ' or several hits draw nothing and leave IntCnt unchanged. Intersections were found on
          ' flattened copies, so each point is mapped back onto the original curve by its share of
          ' the parameter range (a Line's parameter is its length, which flattening shortens).
          BegPnt = PriCrv.GetPointAtParameter(FlatParameter(PriCrv, PriFlt, CurOrg))
          EndPnt = SecCrv.GetPointAtParameter(FlatParameter(SecCrv, SecFlt, IntPnt))
          If TypEmb.Checked And SupExtInteger.IsOdd(IntCnt) Then EndPnt = SupExtPoint3d.PartWayTo(BegPnt, EndPnt, IncPer)

          ' Generate primary point
          Using NewLin As New Teigha.DatabaseServices.Line(BegPnt, EndPnt)
            NewLin.SetDatabaseDefaults()
            NewLin.LayerId = LinOid
            ' 256 is ByLayer, so colour follows the drawing layer.
            NewLin.ColorIndex = 256
            CurSpc.AppendEntity(NewLin)
            Trans.AddNewlyCreatedDBObject(NewLin, True)
            ' Every new line and block is collected so they can be grouped after the loop.
            OrdLst.Add(NewLin.ObjectId)
          End Using

          ' Generate slope if type specified
          If TypSlp.Checked AndAlso SlpPos.Text.Length + SlpNeg.Text.Length > 0 Then

            ' Setup for slope block insertion
            Dim SlpTxt As String = ""
            Dim InsPnt As New Teigha.Geometry.Point3d
            Dim SclVal As Double = 1.0
            Dim InsAng As Double = 0.0

            ' Get scale factor
            If SclFac.Text.ToUpper.EndsWith("X") Then
              ' A trailing X makes the scale relative to line length: "0.1X" on a 40 unit line
              ' gives 4.
              SclVal = SupGenMath.Distance(BegPnt, EndPnt, False) * SupExtStrings.ToDouble(SclFac.Text.ToUpper.Replace("X", ""))
            Else
              SclVal = SupExtStrings.ToDouble(SclFac.Text)
            End If

            ' Determine if positive or negative slope
            If EndPnt.Z > BegPnt.Z Then
              SlpTxt = SlpPos.Text
              InsPnt = EndPnt
              InsAng = SupGenMath.AngleMath(EndPnt, BegPnt)
            Else
              SlpTxt = SlpNeg.Text
              InsPnt = BegPnt
              InsAng = SupGenMath.AngleMath(BegPnt, EndPnt)
            End If

            ' If slope has valid name then insert block reference
            If SupExtStrings.IsValid(SlpTxt) Then
              Dim BlkOid As Teigha.DatabaseServices.ObjectId = BlkTbl.Item(SlpTxt)
              Dim BlkRec As Teigha.DatabaseServices.BlockTableRecord = BlkOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead, False)
              Using BlkRef As New Teigha.DatabaseServices.BlockReference(InsPnt, BlkTbl.Item(SlpTxt))
                BlkRef.SetDatabaseDefaults()
                BlkRef.ScaleFactors = New Teigha.Geometry.Scale3d(SclVal, SclVal, SclVal)
                BlkRef.LayerId = LinOid
                BlkRef.ColorIndex = 256
                BlkRef.Rotation = InsAng
                CurSpc.AppendEntity(BlkRef)
                Trans.AddNewlyCreatedDBObject(BlkRef, True)
                OrdLst.Add(BlkRef.ObjectId)
              End Using
            End If
          End If

          ' Bump interval count
          IntCnt += 1
        End If
        ' The cross line is never added to the database, so it must be disposed here.
        TmpLin.Dispose()
        ProgressBump(ActEdt)
      Next
      ProgressStop(ActEdt)

      ' Dispose of curves
      PriFlt.Dispose()
      ' Only the flattened copies are disposed; the originals belong to the transaction.
      SecFlt.Dispose()

      ' If grouped geometry checked - create new group if geometry is present
      If GrpGeo.Checked Then
        If OrdLst.Count > 0 Then
          Dim GrpStr As String = DateTimeKey(Nothing)
          Dim GrpDic As Teigha.DatabaseServices.DBDictionary = ActDbs.GroupDictionaryId.GetObject(Teigha.DatabaseServices.OpenMode.ForWrite)
          ' If a group with this key already exists, the new geometry stays ungrouped.
          If Not GrpDic.Contains(GrpStr) Then
            Dim GrpObj As New Teigha.DatabaseServices.Group("Added by MapWorks Slope Lines", True)
            GrpDic.SetAt(GrpStr, GrpObj)
            Trans.AddNewlyCreatedDBObject(GrpObj, True)
            GrpObj.Append(SupExtObjectId.ToCollection(OrdLst))
          End If
        End If
      End If

Complete:
      Trans.Commit()
    End Using

    ' Close the form
    Close()
  End Sub

  ''' <summary>
  ''' The parameter of the curve over a point of its flattened copy: the same share of the
  ''' parameter range (curves other than lines keep their range when flattened).
  ''' </summary>
  Private Function FlatParameter(ByVal OrgCrv As Teigha.DatabaseServices.Curve, ByVal FltCrv As Teigha.DatabaseServices.Curve, ByVal FltPnt As Teigha.Geometry.Point3d) As Double
    Dim FltShr As Double = (FltCrv.GetParameterAtPoint(FltPnt) - FltCrv.StartParam) / (FltCrv.EndParam - FltCrv.StartParam)
    Return OrgCrv.StartParam + FltShr * (OrgCrv.EndParam - OrgCrv.StartParam)
  End Function

  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    Close()
  End Sub

  Private Sub HelpShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HelpShow.Click
    ShowHelp(ActEdt, ObjKey)
  End Sub

  Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    ' Put option values to registry / ini file
    RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
    RegPutValue("MapWorks", ObjKey, "LinSpc", LinSpc.Text)
    RegPutValue("MapWorks", ObjKey, "MaxLen", MaxLen.Text)
    RegPutValue("MapWorks", ObjKey, "SlpPos", SlpPos.Text)
    RegPutValue("MapWorks", ObjKey, "SlpNeg", SlpNeg.Text)
    RegPutValue("MapWorks", ObjKey, "SclFac", SclFac.Text)
    RegPutValue("MapWorks", ObjKey, "BegEnd", BegEnd.Checked)
    RegPutValue("MapWorks", ObjKey, "GrpGeo", GrpGeo.Checked)
    RegPutValue("MapWorks", ObjKey, "TypEmb", TypEmb.Checked)
    RegPutValue("MapWorks", ObjKey, "IntLen", IntPer.Value)
    RegPutValue("MapWorks", ObjKey, "TypSlp", TypSlp.Checked)
  End Sub

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Set form colors to match AutoCAD Color Theme
    If DarkTheme(ActEdt) Then SupExtControls.SetDark(Me)

    If Not Debugger.IsAttached Then
      Text = "MapWorks " & Text
    End If

    ' Fill in values from the registry / ini file
    DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "SlopeLines")
    LinSpc.Text = RegGetValue("MapWorks", ObjKey, "LinSpc", "20.0")
    MaxLen.Text = RegGetValue("MapWorks", ObjKey, "MaxLen", "100.00")
    SclFac.Text = RegGetValue("MapWorks", ObjKey, "SclFac", "1.00")
    BegEnd.Checked = RegGetValue("MapWorks", ObjKey, "BegEnd", True)
    GrpGeo.Checked = RegGetValue("MapWorks", ObjKey, "GrpGeo", True)
    TypEmb.Checked = RegGetValue("MapWorks", ObjKey, "TypEmb", True)
    ' Stored under "IntLen" although the control is IntPer; keep the key in step with the one
    ' saved on closing. The default 50 lies within the control's 5..95 range.
    IntPer.Value = CDec(RegGetValue("MapWorks", ObjKey, "IntLen", 50.0))
    TypSlp.Checked = RegGetValue("MapWorks", ObjKey, "TypSlp", False)
    Dim PosNam As String = RegGetValue("MapWorks", ObjKey, "SlpPos", "")
    Dim NegNam As String = RegGetValue("MapWorks", ObjKey, "SlpNeg", "")

    ' Make sure there is only one transaction for combobox load
    Using Trans As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction()

      ' Collect all layers
      DrwLay.Items.AddRange(LayerList(ActDbs, False).ToArray)

      ' Collect all visible blocks
      SlpNeg.Items.AddRange(BlockList(ActDbs, False, False).ToArray)
      SlpPos.Items.AddRange(BlockList(ActDbs, False, False).ToArray)

      ' Commit now and close transaction
      Trans.Commit()
    End Using
    If SlpNeg.Items.Contains(NegNam) Then SlpNeg.Text = NegNam
    If SlpPos.Items.Contains(PosNam) Then SlpPos.Text = PosNam
  End Sub

  Private Sub PikLen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PikLen.Click
    Dim PdoPik As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Maximum Distance:")
    Dim PdrPik As Bricscad.EditorInput.PromptDoubleResult = ActEdt.GetDistance(PdoPik)
    If PdrPik.Status = Bricscad.EditorInput.PromptStatus.OK Then MaxLen.Text = PdrPik.Value.ToString("0.00")
  End Sub

  Private Sub PikSpc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PikSpc.Click
    Dim PdoPik As New Bricscad.EditorInput.PromptDistanceOptions(vbCrLf & "DS> Spacing Distance:")
    Dim PdrPik As Bricscad.EditorInput.PromptDoubleResult = ActEdt.GetDistance(PdoPik)
    If PdrPik.Status = Bricscad.EditorInput.PromptStatus.OK Then LinSpc.Text = PdrPik.Value.ToString("0.00")
  End Sub

  Private Sub PriSel_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles PriSel.Click
    ' Hide Form
    FormHide(ActEdt, Me, False)

    ' Object Selection
    Dim PeoPnt As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Primary Object:")
    PeoPnt.SetRejectMessage(vbLf & "DS> Selection Error !")
    PeoPnt.AddAllowedClass(GetType(Teigha.DatabaseServices.Curve), False)
    Dim PerPnt As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetEntity(PeoPnt)
    If PerPnt.Status = Bricscad.EditorInput.PromptStatus.OK Then
      ' Selected Object
      PriOid = PerPnt.ObjectId

      Using Trans As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction
        ' Open Selected Object and use length for end of object properties
        Dim PriCur As Teigha.DatabaseServices.Entity = PriOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
        Dim CrvFil As Teigha.DatabaseServices.Curve = PriCur
        ' This local hides the EndSta control, which is why the control is reached through Me
        ' below.
        Dim EndSta As Double = SupExtCurve.Length2D(CrvFil)
        PriTyp.Text = SupExtStrings.SplitLast(PriCur.GetType.ToString, "") & " (" & PriOid.Handle.ToString & ")"
        ' Picking a primary object resets the ending station to its full length in plan, as
        ' stations run along its flattened copy.
        Me.EndSta.Text = EndSta.ToString("0.00")

        Trans.Commit()
      End Using

    End If

    ' Make form visible
    FormShow(ActEdt, Me, False)
  End Sub

  Private Sub SecSel_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles SecSel.Click
    ' Hide Form
    FormHide(ActEdt, Me, False)

    ' Object Selection
    Dim PeoPnt As New Bricscad.EditorInput.PromptEntityOptions(vbLf & "DS> Secondary Object:")
    PeoPnt.SetRejectMessage(vbLf & "DS> Selection Error !")
    PeoPnt.AddAllowedClass(GetType(Teigha.DatabaseServices.Curve), False)
    Dim PerPnt As Bricscad.EditorInput.PromptEntityResult = ActEdt.GetEntity(PeoPnt)
    If PerPnt.Status = Bricscad.EditorInput.PromptStatus.OK Then
      ' Selected Object
      SecOid = PerPnt.ObjectId

      Using Trans As Teigha.DatabaseServices.Transaction = ActDbs.TransactionManager.StartTransaction
        ' Open Selected Object type
        Dim SecCur As Teigha.DatabaseServices.Entity = SecOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
        SecTyp.Text = SupExtStrings.SplitLast(SecCur.GetType.ToString, "") & " (" & SecOid.Handle.ToString & ")"
        Trans.Commit()
      End Using

    End If

    ' Make form visible
    FormShow(ActEdt, Me, False)
  End Sub

  ''' <summary>
  ''' Each style enables only its own inputs; the others stay saved but are ignored when drawing.
  ''' </summary>
  Private Sub TypeOptionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TypEmb.CheckedChanged, TypSlp.CheckedChanged
    LblInt.Enabled = TypEmb.Checked
    IntPer.Enabled = TypEmb.Checked
    LblPos.Enabled = TypSlp.Checked
    SlpPos.Enabled = TypSlp.Checked
    LblNeg.Enabled = TypSlp.Checked
    SlpNeg.Enabled = TypSlp.Checked
    LblScl.Enabled = TypSlp.Checked
    SclFac.Enabled = TypSlp.Checked
  End Sub

End Class
