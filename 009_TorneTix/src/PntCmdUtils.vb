' Implements the interactive survey-point commands: editing point attributes, averaging,
' converting drawing objects into points, drawing through points, finding duplicates, setting
' elevations, grouping, hyperlinking, inversing, intersecting, offsetting, renumbering, rotating,
' scaling, selecting, snapping and reporting. Most commands follow one pattern. They prompt
' through the active editor, seed each prompt from a value remembered in the registry and write
' the answer back. They open one transaction on the active database and gather SurveyPoint lists
' through the Points module. They then push changes back through Points.Add, Update, Relocate,
' SetElevation or SetRotation before committing. Many early exits jump to a label placed just
' before Commit, so the transaction is closed on those paths. The private helpers at the end are
' shared: DupRecComp orders records for Duplicates, and InversePoint and InverseMiddle print the
' lines used by every Inverse mode.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Holds only command routines and private helpers, with no module-level state. Values that carry
''' over between runs live in the registry under per-command section names such as "PntEdtAtt". Each
''' is read with a fallback default and written back after a successful prompt.
''' </summary>
Public Module PntCmdUtils

  ''' <summary>
  ''' One comparison record per point for Duplicates. KeyStr is the formatted coordinate key,
  ''' optionally with the description. PntNam is the point number that DupRecComp uses to break
  ''' ties. PntOid is the entity erased when the record turns out to be a duplicate.
  ''' </summary>
  Private Structure DupRecType
    Dim KeyStr As String
    Dim PntNam As String
    Dim PntOid As ObjectId
  End Structure


#Region "Subroutines"

  ''' <summary>
  ''' Edits one attribute reference picked inside a block. The nested pick lets the user reach the
  ''' attribute itself rather than the owning block reference. A pick that is not an attribute jumps
  ''' straight to the commit with nothing changed.
  ''' </summary>
  Public Sub Attribute()
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    'Prompt for the input
    Dim PntPmo As New PromptNestedEntityOptions(vbCrLf & "Select Attribute:")
    Dim PntPmr As PromptEntityResult = SupExtEditor.ActEdt.GetNestedEntity(PntPmo)
    If PntPmr.Status <> PromptStatus.OK Then Return

    Dim PntOid As ObjectId = PntPmr.ObjectId
    Dim OptVal As String = ""

    'Create a TransactionManager to improve performance.
    Dim NtrObj As Entity
    Dim AttRef As AttributeReference
    ' The attribute is opened for write inside the transaction. A cancelled sub-prompt jumps to
    ' SkpPnt, which still commits, so the attribute is simply left as it was rather than rolled
    ' back.
    Using AttTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      NtrObj = PntOid.GetObject(OpenMode.ForWrite)
      If TypeOf NtrObj Is AttributeReference Then AttRef = DirectCast(NtrObj, AttributeReference) Else GoTo SkpPnt

      'Get user selected method
      Dim KwOpts As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option:")
      KwOpts.Keywords.Add("Erase")
      KwOpts.Keywords.Add("Flip")
      KwOpts.Keywords.Add("Lock")
      KwOpts.Keywords.Add("Position")
      KwOpts.Keywords.Add("Rotation")
      KwOpts.Keywords.Add("Text")
      KwOpts.Keywords.Add("Unlock")
      KwOpts.Keywords.Add("Width")
      KwOpts.AllowNone = True
      ' The default option comes from the registry, and the chosen one is written back at once, so
      ' the next run offers the last option. "Position" applies only when nothing has been stored
      ' yet.
      KwOpts.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtAtt", "MthOpt", "Position")
      Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpts)
      If KwRes.Status <> PromptStatus.OK Then GoTo SkpPnt
      SupExtRegistry.RegPutValue("MapWorks", "PntEdtAtt", "MthOpt", KwRes.StringResult)
      OptVal = KwRes.StringResult

      Select Case OptVal
        Case "Erase" : AttRef.Erase()
        ' Rotating by pi about the Z axis, through the centre of the attribute's geometric
        ' extents, turns the text upside down in place. The text stays over the same spot instead
        ' of swinging around its insertion point.
        Case "Flip" : AttRef.TransformBy(Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), SupExtExtents3d.Center(AttRef.GeometricExtents)))
        Case "Lock" : AttRef.LockPositionInBlock = True
        Case "Position"
          ' Prompt for point in drawing
          Dim PtOpts As New PromptPointOptions(vbCrLf & "DS> New Point:")
          PtOpts.UseBasePoint = True
          PtOpts.BasePoint = AttRef.Position
          Dim PtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PtOpts)
          If PtRes.Status <> PromptStatus.OK Then GoTo SkpPnt

          'Displace Text
          Dim NewVec As Vector3d = AttRef.Position.GetVectorTo(PtRes.Value)
          AttRef.TransformBy(Matrix3d.Displacement(NewVec))

        Case "Rotation"
          ' Prompt for point in drawing
          Dim PtOpts As New PromptPointOptions(vbCrLf & "DS> Rotation Point:")
          PtOpts.UseBasePoint = True
          PtOpts.BasePoint = AttRef.Position
          Dim PtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PtOpts)
          If PtRes.Status <> PromptStatus.OK Then GoTo SkpPnt

          'Rotate to the desired direction
          Dim Rotation As Double = SupGenMath.Azimuth2Math(SupGenMath.Azimuth(AttRef.Position, PtRes.Value)) - AttRef.Rotation
          AttRef.TransformBy(Matrix3d.Rotation(Rotation, New Vector3d(0, 0, 1), AttRef.Position))

        Case "Text"
          'Prompt and Display LookUp Dialog.
          SupExtEditor.WindowsRect(SupExtEditor.ActEdt)
          ' The input window opens centred on the editor's window rectangle and is seeded with the
          ' current text. A result that IsValid rejects leaves the text unchanged.
          Dim NewTxt As String = GenInputMod.InputWindow("Attribute Edit:", "Attribute String", AttRef.TextString, SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt)))
          If Not SupExtStrings.IsValid(NewTxt) Then GoTo SkpPnt
          AttRef.TextString = NewTxt

        Case "Unlock" : AttRef.LockPositionInBlock = False
        Case "Width"
          Dim DoOpts As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Width Factor:")
          ' The width factor default is the last stored value, 1.0 on first use. The new factor is
          ' stored before it is applied.
          DoOpts.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtAtt", "WidVal", 1.0)
          Dim DoRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOpts)
          If DoRes.Status <> PromptStatus.OK Then GoTo SkpPnt
          SupExtRegistry.RegPutValue("MapWorks", "PntEdtAtt", "WidVal", DoRes.Value)
          AttRef.WidthFactor = DoRes.Value
      End Select
SkpPnt:
      AttTrn.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Collapses a selected group of points into one. The arithmetic mean of their coordinates
  ''' becomes the new location of a point the user chooses to keep, and every other selected point
  ''' is erased. Radial lines and azimuth/distance echoes show how far each point lies from the mean
  ''' before the choice is made.
  ''' </summary>
  Public Sub Average()
    'Average A Group of Selected Points
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using Atrn = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      Dim PntLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If PntLst.Count <= 0 Then GoTo SkpCmd
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & PntLst.Count.ToString & ") Points Selected.", True)
      Dim PntTot As Integer = PntLst.Count
      Dim NorCor As Double
      Dim EasCor As Double
      Dim ElvCor As Double
      ' Plain sums, later divided by the count. For example, northings 100, 102 and 106 sum to 308
      ' and average 102.6667. The division is reached only with at least one point, because of the
      ' count check above.
      For Each CurPnt As SurveyPoint In PntLst
        NorCor += CurPnt.Northing
        EasCor += CurPnt.Easting
        ElvCor += CurPnt.Elevation
      Next
      ' Point3d takes X, Y, Z, so easting goes first and northing second.
      Dim AveLoc As New Point3d(EasCor / PntTot, NorCor / PntTot, ElvCor / PntTot)
      SupExtEditor.DrawClear(SupExtEditor.ActEdt)
      For Each CurPnt As SurveyPoint In PntLst
        Dim CurLoc As Point3d = CurPnt.Location
        SupExtEditor.DrawLine(SupExtEditor.ActEdt, CurLoc, AveLoc, 7)
        Dim AziVal As String = SupGenFormat.FmtDmsAng(SupGenMath.Azimuth(CurLoc, AveLoc), 0)
        Dim DisVal As String = SupGenMath.Distance(CurLoc, AveLoc, False).ToString("0.0000")
        SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("P:{0}  A:{1}  D:{2}", CurPnt.Point, AziVal, DisVal), True)
      Next
      SupExtEditor.DrawDot(SupExtEditor.ActEdt, AveLoc, 10)
      ' The retained point is picked separately. A pick whose object id is not valid ends the
      ' command without moving or erasing anything.
      Dim PntPck As Points.PickPoint = Points.SelectPoint("DS> Retain Point:", Nothing)
      If PntPck.PntOid.IsValid = False Then GoTo SkpCmd
      Dim DelOid As New List(Of ObjectId)
      For Each CurPnt As SurveyPoint In PntLst
        ' Only the picked point moves to the mean, through Points.Relocate, so the stored survey
        ' data follows the block.
        If CurPnt.ObjectId.Equals(PntPck.PntOid) Then
          'Modify Surevy and Erase Block
          CurPnt.Location = AveLoc
          Points.Relocate(CurPnt)
        Else
          DelOid.Add(CurPnt.ObjectId)
        End If
      Next
      ' If the picked point was not among the selected ones, every selected id has landed in
      ' DelOid. This guard stops the command before it would erase the whole group.
      If DelOid.Count >= PntTot Then GoTo SkpCmd
      SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, DelOid)
      SupExtEditor.DrawClear(SupExtEditor.ActEdt)
SkpCmd:
      Atrn.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Makes one new survey point per selected object, at a centre computed from that object's
  ''' vertices by the chosen method. Coincident centres are merged before the points are added.
  ''' </summary>
  Public Sub Centroids()
    'Description: Create Points for Selected Multiple Lines
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim AcSsr As SelectionSet
    Dim AcSsp As PromptSelectionResult
    Dim SelFtr(0) As TypedValue

    AcSsp = SupExtEditor.ActEdt.GetSelection
    If AcSsp.Status <> PromptStatus.OK Then Exit Sub
    AcSsr = AcSsp.Value
    ' The index passed to Centroid is a position in this list, not in the keyword order: Average
    ' 0, Median 1, Standard 2, Extents 3, Inside 4. Reordering this list changes which method
    ' Centroid receives.
    Dim MthLst As New List(Of String)({"Average", "Median", "Standard", "Extents", "Inside"})
    Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Method ")
    KwOpt.Keywords.Add("Average")
    KwOpt.Keywords.Add("Extents")
    KwOpt.Keywords.Add("Inside")
    KwOpt.Keywords.Add("Median")
    KwOpt.Keywords.Add("Standard")
    KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntMulCmd", "CenMth", "Standard")
    Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
    If KwRes.Status <> PromptStatus.OK Then Exit Sub
    SupExtRegistry.RegPutValue("MapWorks", "PntMulCmd", "CenMth", KwRes.StringResult)
    'Start the Transaction
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim CenPts As New List(Of Point3d)
      Dim MyIds As New ObjectIdCollection(AcSsr.GetObjectIds)
      For Each ObjId As ObjectId In MyIds
        Dim NamEnt As Entity = ObjId.GetObject(OpenMode.ForRead)
        Dim MthIdx As Integer = MthLst.IndexOf(KwRes.StringResult)
        ' Vertices come from SupExtEntity.Points with -1 as its second argument, and the list
        ' feeds straight into Centroid with the index found above.
        Dim PlyLst As List(Of Point3d) = SupExtEntity.Points(NamEnt, -1)
        CenPts.Add(SupExtPoint3d.Centroid(PlyLst, MthIdx))
      Next
      ' PurgeDups runs over the centres before any point is created, so objects that share a
      ' centre yield a single point.
      SupExtPoint3d.PurgeDups(CenPts, False)
      Dim PtsLst As New List(Of SurveyPoint)
      For Each CurLoc As Point3d In CenPts
        PtsLst.Add(New SurveyPoint(CurLoc))
      Next
      Points.Add(PtsLst, False, "")
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Turns leaders and multileaders into survey points at their start points. A leader with no text
  ''' of its own takes the text of the nearest cluster of loose TEXT/MTEXT. The text lines are then
  ''' parsed into point number, elevation and description.
  ''' </summary>
  Public Sub ConvertLeaders()
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Dim CmdSfx As String = "PntCnvLea"
    Dim FltLst As New List(Of TypedValue)
    ' DXF group code 0 filters by entity type, and the comma list admits all four types in one
    ' selection.
    FltLst.Add(New TypedValue(0, "LEADER,MULTILEADER,MTEXT,TEXT"))
    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Leaders & Additional Text/Mtext ...", True)
    Dim SelFlt As SelectionFilter = New SelectionFilter(FltLst.ToArray)
    Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(SelFlt)
    If SelRes.Status <> PromptStatus.OK Then Exit Sub

    Dim DboMTx As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Bounding Box Expansion Scale:")
    ' The expansion scale is prompted with the remembered value as default, 0.75 on first use, and
    ' stored again after entry.
    DboMTx.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "SclOpt", 0.75)
    Dim DblMTx As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DboMTx)
    If DblMTx.Status <> PromptStatus.OK Then Exit Sub
    SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "SclOpt", DblMTx.Value)

    Dim LdrLst As New List(Of ObjectId)
    Dim TxtLst As New List(Of ObjectId)
    Dim SurLst As New List(Of SurveyPoint)
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      For Each CurOid As ObjectId In SelRes.Value.GetObjectIds
        Dim NamEnt As Entity = CurOid.GetObject(OpenMode.ForRead)
        If TypeOf NamEnt Is Leader Then
          LdrLst.Add(CurOid)
        ElseIf TypeOf NamEnt Is MLeader Then
          LdrLst.Add(CurOid)
        ElseIf TypeOf NamEnt Is MText Then
          TxtLst.Add(CurOid)
        ElseIf TypeOf NamEnt Is DBText Then
          TxtLst.Add(CurOid)
        End If
      Next
      ' Text already attached to a classic leader as its Annotation is taken out of the loose-text
      ' list. It is then neither clustered again nor offered to a different leader.
      For Each CurOid As ObjectId In LdrLst
        Dim NamEnt As Entity = CurOid.GetObject(OpenMode.ForRead)
        If TypeOf NamEnt Is Leader Then
          Dim LdrObj As Leader = CType(NamEnt, Leader)
          If TxtLst.Contains(LdrObj.Annotation) Then TxtLst.Remove(LdrObj.Annotation)
        End If
      Next
      Dim BegTim As DateTime = Now
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Text/Mtext Clusters ... ", False)
      SupGenSystem.DoEvents()
      ' MultipleClusters groups the remaining text ids. Each cluster's combined extents give one
      ' centre in CtrLst, so CtrLst and TxtGrp share the same indexes.
      Dim TxtGrp As List(Of List(Of ObjectId)) = SupExtText.MultipleClusters(TxtLst, 0.75)
      Dim CtrLst As New List(Of Point3d)
      For Each CurGrp As List(Of ObjectId) In TxtGrp
        Dim CurExt As New Extents3d
        Dim ExtSet As Boolean = False
        For Each CurOid As ObjectId In CurGrp
          Dim NamEnt As Entity = CurOid.GetObject(OpenMode.ForRead)
          ' The first entity seeds the box and later ones grow it. Seeding from a real box keeps
          ' the default, all-zero Extents3d from pulling the origin into the union.
          If ExtSet Then
            CurExt.AddExtents(NamEnt.GeometricExtents)
          Else
            CurExt = NamEnt.GeometricExtents
            ExtSet = True
          End If
        Next
        CtrLst.Add(SupExtExtents3d.Center(CurExt))
      Next
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Text/Mtext Clusters ... " & Now.Subtract(BegTim).TotalSeconds.ToString("0.0000 Seconds"), True)
      SupGenSystem.DoEvents()
      For Each CurOid As ObjectId In LdrLst
        Dim LdrBeg As Point3d = Nothing
        Dim LdrEnd As Point3d = Nothing
        Dim LdrTxt As String = ""
        Dim NamEnt As Entity = CurOid.GetObject(OpenMode.ForRead)
        If TypeOf NamEnt Is Leader Then
          Dim CurLdr As Leader = CType(NamEnt, Leader)
          LdrBeg = CurLdr.StartPoint
          LdrEnd = CurLdr.EndPoint
          LdrTxt = SupExtEntity.GetText(CurLdr, False)
        ElseIf TypeOf NamEnt Is MLeader Then
          Dim CurLdr As MLeader = CType(NamEnt, MLeader)
          LdrBeg = CurLdr.GetFirstVertex(0)
          LdrEnd = CurLdr.GetLastVertex(0)
          LdrTxt = SupExtEntity.GetText(CurLdr, False)
        End If
        ' The nearest cluster is the one whose centre is closest to the leader end point. For
        ' example, centres at distances 4.2, 1.5 and 9.0 choose index 1. With no clusters, MinIdx
        ' stays -1 and the text stays empty.
        If SupExtStrings.IsInvalid(LdrTxt) Then
          Dim MinIdx As Integer = -1
          Dim MinDis As Double = Double.MaxValue
          For Indy As Integer = 0 To TxtGrp.Count - 1
            Dim CurDis As Double = SupGenMath.Distance(LdrEnd, CtrLst(Indy), False)
            If CurDis < MinDis Then
              MinDis = CurDis
              MinIdx = Indy
            End If
          Next
          If MinIdx > -1 Then
            Dim CurGrp As List(Of ObjectId) = TxtGrp(MinIdx)
            For Each GrpOid As ObjectId In CurGrp
              Dim CurEnt As Entity = CType(GrpOid.GetObject(OpenMode.ForRead), Entity)
              ' A carriage return goes in only between pieces, so "A" then "B" becomes "A", CR,
              ' "B" with no leading separator. The same separator is used for the split below.
              LdrTxt &= IIf(SupExtStrings.IsValid(LdrTxt), ControlChars.Cr, "")
              LdrTxt &= SupExtEntity.GetText(CurEnt, False)
            Next
          End If
        End If
        ' A leader whose start point IsValid rejects produces no point at all.
        If SupExtPoint3d.IsValid(LdrBeg) Then
          Dim SurPnt As New SurveyPoint
          ' "<Auto>" stays as the number unless a whole-number line in the text supplies one.
          SurPnt.Point = "<Auto>"
          SurPnt.Location = LdrBeg
          If SupExtStrings.IsValid(LdrTxt) Then
            ' Lines are classified in order. Lines starting N= or E= are ignored. A line starting
            ' ELEV (any case) gives the elevation after stripping non-numbers. A numeric line with
            ' a decimal point is an elevation, and one without is the point number. Anything else
            ' becomes the raw description, and the last such line wins. For example, "101", "ELEV
            ' 52.30" and "TOP CURB" give number 101, elevation 52.30 and description TOP CURB.
            Dim SrcLst As New List(Of String)(LdrTxt.Split(New Char() {ControlChars.Cr}))
            For Each CurSrc As String In SrcLst
              If CurSrc.Trim.StartsWith("N=") Then Continue For
              If CurSrc.Trim.StartsWith("E=") Then Continue For
              If CurSrc.Trim.ToUpper.StartsWith("ELEV") Then
                CurSrc = SupExtStrings.StripNonNumber(CurSrc, True)
                SupExtPoint3d.SetElevAbsolute(SurPnt.Location, SupExtStrings.ToDouble(CurSrc))
              ElseIf IsNumeric(CurSrc) Then
                If CurSrc.Contains(".") Then
                  SupExtPoint3d.SetElevAbsolute(SurPnt.Location, SupExtStrings.ToDouble(CurSrc))
                Else
                  SurPnt.Point = CurSrc
                End If
              Else
                SurPnt.RawDescription = CurSrc
              End If
            Next
          End If
          SurLst.Add(SurPnt)
        End If
      Next
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... ", False)
      SupGenSystem.DoEvents()
      ' PointList.Audit receives the whole list before any point is posted to the drawing.
      PointList.Audit(SurLst)
      Points.Add(SurLst, False, "")
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... Done.", True)
      SupGenSystem.DoEvents()
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Replaces circles, block inserts and point objects with survey points at their centre,
  ''' insertion point or position. The source objects are erased afterwards only when DELOBJ asks
  ''' for it.
  ''' </summary>
  Public Sub ConvertNodes()
    'Convert All Selected Objects to Survey Points
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Convertable Objects ...")

    Dim CvtTyp As String = "CIRCLE,INSERT,POINT,POSITIONMARKER"
    Dim FltLst As New List(Of TypedValue)
    FltLst.Add(New TypedValue(0, CvtTyp))
    Dim SelFlt As SelectionFilter = New SelectionFilter(FltLst.ToArray)
    Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(SelFlt)
    If SelRes.Status <> PromptStatus.OK Then Exit Sub

    Dim ErsLst As New List(Of ObjectId)
    Dim SurLst As New List(Of SurveyPoint)
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      For Each CurOid As ObjectId In SelRes.Value.GetObjectIds
        Dim SurPnt As New SurveyPoint
        Dim NamEnt As Entity = CurOid.GetObject(OpenMode.ForWrite)
        ' The switch uses the runtime class name. An entity whose class is not one of these three
        ' keeps a default location and is skipped below, including anything admitted by
        ' POSITIONMARKER in the filter.
        Select Case NamEnt.GetType.Name
          Case "BlockReference"
            Dim NamBlk As BlockReference = CType(NamEnt, BlockReference)
            SurPnt.Location = NamBlk.Position
          Case "Circle"
            Dim NamCrl As Circle = CType(NamEnt, Circle)
            SurPnt.Location = NamCrl.Center
          Case "DBPoint"
            Dim NamPnt As DBPoint = CType(NamEnt, DBPoint)
            SurPnt.Location = NamPnt.Position
        End Select
        'Don't Add Invalid Points...
        If SurPnt.Location.Equals(New Point3d) Then Continue For
        SurLst.Add(SurPnt)
        ErsLst.Add(CurOid)
      Next
      'Erase Objects Converted to Points OK
      If Bricscad.ApplicationServices.Application.GetSystemVariable("DELOBJ") > 0 Then
        SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, ErsLst)
      End If
      Points.Add(SurLst, False, "")
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Draws an arc, line, multiline, polyline or spline through survey points picked one after
  ''' another. Each pick after the first uses the previous location as its rubber-band base.
  ''' </summary>
  Public Sub DrawLinear()
    'Draw Various Objects using points from the data base.
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim CurRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
      Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Object:")
      KwOpt.Keywords.Add("Arc")
      KwOpt.Keywords.Add("Line")
      KwOpt.Keywords.Add("Multiline")
      KwOpt.Keywords.Add("Polyline")
      KwOpt.Keywords.Add("Spline")
      KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntDrwLin", "ObjTyp", "Line")
      Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
      ' Both OK and Keyword statuses count as a valid choice here.
      If KwRes.Status <> PromptStatus.OK And KwRes.Status <> PromptStatus.Keyword Then GoTo SkpCmd
      Dim ObjTyp As String = KwRes.StringResult
      SupExtRegistry.RegPutValue("MapWorks", "PntDrwLin", "ObjTyp", ObjTyp)
      Select Case ObjTyp
        Case "Arc"
          Dim Pk3 As Points.PickPoint
          Dim Pk2 As Points.PickPoint
          Dim Pk1 As Points.PickPoint
          Pk1 = Points.SelectPoint("DS> First Point:", Nothing)
          If Pk1.ValPik = False Then GoTo SkpCmd
          Pk2 = Points.SelectPoint("DS> Second Point:", Pk1.PntLoc)
          If Pk2.ValPik = False Then GoTo SkpCmd
          Pk3 = Points.SelectPoint("DS> Third Point:", Pk2.PntLoc)
          If Pk3.ValPik = False Then GoTo SkpCmd
          ' The three picks define an arc through all three points. The arc goes into the model
          ' space record fetched above, while the other object types are added to the active
          ' space.
          Dim MyArc As New CircularArc3d(Pk1.PntLoc, Pk2.PntLoc, Pk3.PntLoc)
          SupExtBlockRec.AddArc(CurRec, MyArc)

        Case "Line"
          Dim Pk2 As Points.PickPoint
          Dim Pk1 As Points.PickPoint
          Pk1 = Points.SelectPoint("DS> First Point:", Nothing)
          If Pk1.ValPik = False Then GoTo SkpCmd
          Pk2 = Points.SelectPoint("DS> Second Point:", Pk1.PntLoc)
          If Pk2.ValPik = False Then GoTo SkpCmd
          SupExtBlockRec.AddLine(SupExtEditor.ActSpc, Pk1.PntLoc, Pk2.PntLoc)

        Case Else
          Dim Pk1 As Points.PickPoint
          Pk1 = Points.SelectPoint("DS> Begin Point:", Nothing)
          If Pk1.ValPik = True Then
            Dim PntVal As Boolean = False
            Dim MyLst As New List(Of Point3d)({Pk1.PntLoc})
            ' Picking continues until SelectPoint returns an invalid pick. After each added point,
            ' the preview is cleared and redrawn through all picks so far in colour 7.
            Do Until PntVal = True
              Dim Pk2 As Points.PickPoint
              Pk2 = Points.SelectPoint("DS> Next Point:", MyLst(MyLst.Count - 1))
              If Pk2.ValPik = True Then
                MyLst.Add(Pk2.PntLoc)
                SupExtEditor.DrawClear(SupExtEditor.ActEdt)
                SupExtEditor.DrawLines(SupExtEditor.ActEdt, MyLst, 7)
              Else
                PntVal = True
              End If
            Loop
            SupExtEditor.DrawClear(SupExtEditor.ActEdt)

            ' One point cannot form the object, so fewer than two picks ends the command without
            ' drawing.
            If MyLst.Count <= 1 Then GoTo SkpCmd
            ' With OSNAPZ equal to 1, every vertex is flattened onto the current ELEVATION before
            ' the object is built.
            If Bricscad.ApplicationServices.Application.GetSystemVariable("OSNAPZ") = 1 Then SupExtPoint3d.Flatten(MyLst, CDbl(Bricscad.ApplicationServices.Application.GetSystemVariable("ELEVATION")))
            Select Case ObjTyp
              Case "Multiline"
                SupExtBlockRec.AddMline(SupExtEditor.ActSpc, MyLst)

              Case "Polyline"
                ' When IsFlat (called with -1) judges the picks flat, a lightweight polyline is
                ' made. Otherwise a 3D polyline keeps each vertex's elevation.
                If SupExtPoint3d.IsFlat(MyLst, -1) = True Then
                  SupExtBlockRec.AddLwPolyline(SupExtEditor.ActSpc, MyLst, Nothing)
                Else
                  SupExtBlockRec.Add3dPolyline(SupExtEditor.ActSpc, MyLst)
                End If

              Case "Spline"
                SupExtBlockRec.AddSpline(SupExtEditor.ActSpc, MyLst)

            End Select
          End If
      End Select
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Finds points that share a coordinate key and erases all but the lowest-numbered point in each
  ''' set. On request, the key also includes elevation and description.
  ''' </summary>
  Public Sub Duplicates()
    'Examine points in the data base and locate the duplicates.
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Evaluate ...", True)
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      ' At least two points are needed. This also guarantees that DupRec(0) exists further down.
      If SurLst.Count <= 1 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient Number of Points to Compare !!!", True)
        GoTo Outta_Here
      End If
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & SurLst.Count.ToString & ") Points Selected.", True)


      Dim KwoDes As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Descriptions Must Match:")
      KwoDes.Keywords.Add("Yes")
      KwoDes.Keywords.Add("No")
      KwoDes.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtDup", "DesOpt", "Yes")
      KwoDes.AllowNone = True
      Dim KwrDes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoDes)
      If KwrDes.Status <> PromptStatus.OK Then GoTo Outta_Here

      Dim KwoElv As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Consider Elevation:")
      KwoElv.Keywords.Add("Yes")
      KwoElv.Keywords.Add("No")
      KwoElv.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtDup", "ElvOpt", "Yes")
      Dim KwrElv As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoElv)
      If KwrElv.Status <> PromptStatus.OK Then GoTo Outta_Here

      SupExtRegistry.RegPutValue("MapWorks", "PntEdtDup", "DesOpt", KwrDes.StringResult)
      SupExtRegistry.RegPutValue("MapWorks", "PntEdtDup", "ElvOpt", KwrElv.StringResult)
      Dim LupPrc As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC"))
      ' The key format follows LUPREC, so points equal at display precision compare equal. For
      ' example, LUPREC 2 gives "0000000000.00" and turns northing 1234.567 into "0000001234.57".
      ' LUPREC 0 rounds to whole units.
      Dim KeyFmt As String = IIf(LupPrc = 0, "0000000000", "0000000000." & StrDup(LupPrc, "0"))

      Dim DupRec As New List(Of DupRecType)
      For Each CurPnt As SurveyPoint In SurLst
        Dim KeyStr As String = ""

        If KwrElv.StringResult = "Yes" Then
          ' The parts are joined with a "¦" separator between fields.
          KeyStr = Format(CurPnt.Northing, KeyFmt) & "¦" & Format(CurPnt.Easting, KeyFmt) & "¦" & Format(CurPnt.Elevation, KeyFmt)
        Else
          KeyStr = Format(CurPnt.Northing, KeyFmt) & "¦" & Format(CurPnt.Easting, KeyFmt)
        End If
        If KwrDes.StringResult = "Yes" Then
          ' Trim drops surrounding spaces, so "CURB " and "CURB" produce the same key.
          KeyStr &= "¦" & Trim(CurPnt.RawDescription)
        End If
        Dim DupCur As New DupRecType
        DupCur.KeyStr = KeyStr
        DupCur.PntOid = CurPnt.ObjectId
        DupCur.PntNam = CurPnt.Point
        DupRec.Add(DupCur)
      Next
      ' After sorting with DupRecComp, equal keys sit together with the lowest point number first.
      DupRec.Sort(AddressOf DupRecComp)

      Dim DelPnt As New List(Of String)
      Dim DelOid As New List(Of ObjectId)
      ' CheCur is the first record of the current run of equal keys. Every later record with the
      ' same key is marked for erasing, and a different key starts a new run. For example, keys
      ' A(5), A(9), B(2), B(3) erase points 9 and 3.
      Dim CheCur As DupRecType = DupRec(0)

      For Index As Integer = 1 To DupRec.Count - 1
        Dim DupCur As DupRecType = DupRec(Index)
        If DupCur.KeyStr = CheCur.KeyStr Then
          'Handle Duplicates
          DelOid.Add(DupCur.PntOid)
          DelPnt.Add(DupCur.PntNam)
        Else
          CheCur = DupCur
        End If
      Next

      If DelOid.Count > 0 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Removing Duplicates: " & Points.RangeString(DelPnt), True)
        SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, DelOid)
      Else
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Qualifying Duplicates Found !!!" & Points.RangeString(DelPnt), True)
      End If
Outta_Here:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Changes the elevation of selected points by one of five methods. The methods are a fixed
  ''' value, an object snap at each point, a grade/ratio/slope/offset from a reference point, a
  ''' named surface, or a vertical shift.
  ''' </summary>
  Public Sub Elevation()
    'Compute Point Elevations using user defined methods.
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count <= 0 Then GoTo SkpCmd

      'Spit Out Original Points in Drawing
      Dim MinFil As Double = Double.MaxValue
      Dim MaxFil As Double = Double.MinValue
      For Each CurPnt As SurveyPoint In SurLst
        MinFil = Math.Min(MinFil, CurPnt.Elevation)
        MaxFil = Math.Max(MaxFil, CurPnt.Elevation)
      Next
      Dim RanVal As String = Format(MinFil, "0.00") & " > " & Format(MaxFil, "0.00")
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Range: " & RanVal, True)

      'Set Elevation Optione (Absolute, Objects, Relative, Surface, Vertical)
      Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Set Elevations:")
      KwOpt.Keywords.Add("Absolute")
      KwOpt.Keywords.Add("Objects")
      KwOpt.Keywords.Add("Relative")
      KwOpt.Keywords.Add("Surface")
      KwOpt.Keywords.Add("Vertical")
      KwOpt.AllowNone = True
      KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtElv", "MthOpt", "Vertical")
      Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
      If KwRes.Status <> PromptStatus.OK And KwRes.Status <> PromptStatus.Keyword Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", "PntEdtElv", "MthOpt", KwRes.StringResult)
      Select Case KwRes.StringResult
        Case "Absolute"
          'Prompt for Absolute Elevation
          Dim DoOpts As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> New Elevation:")
          Dim DoGet As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOpts)
          If DoGet.Status <> PromptStatus.OK Then GoTo SkpCmd
          For Each CurPnt As SurveyPoint In SurLst
            Points.SetElevation(CurPnt, DoGet.Value)
          Next

        Case "Objects"
          'Retrieve Elevation from Objects
          For Each CurPnt As SurveyPoint In SurLst
            Dim OscPts As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, CurPnt.Location, "", False)
            If SupExtPoint3d.IsValid(OscPts) = True Then Points.SetElevation(CurPnt, OscPts.Z)
          Next


        Case "Relative"

          'Prompt for Relative Height and Elevation and Relative Computation Method
          Dim RelMth As String = SupExtRegistry.RegGetValue("MapWorks", "PntEdtElv", "RelOpt", "Grade")
          Dim RefPnt As Points.PickPoint = Points.SelectPoint("DS> Reference Point:", Nothing)
          If RefPnt.ValPik = True Then
            Dim UsrCan As Boolean = False
            Do Until UsrCan = True
              Dim UntMsg As String = ""
              Select Case RelMth
                Case "Grade" : UntMsg = "Percent Grade"
                Case "Ratio" : UntMsg = "Ratio To One"
                Case "Slope" : UntMsg = "Degree of Slope"
                Case "Vertical" : UntMsg = "Vertical Difference"
              End Select

              Dim DoOpts As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> " & UntMsg & ":")
              DoOpts.Keywords.Add("Grade")
              DoOpts.Keywords.Add("Slope")
              DoOpts.Keywords.Add("Ratio")
              DoOpts.Keywords.Add("Vertical")
              DoOpts.Keywords.Default = RelMth
              ' Zero is refused at this prompt, and a keyword answer only changes the method and
              ' asks again.
              DoOpts.AllowZero = False
              Dim DoGet As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOpts)

              If DoGet.Status = PromptStatus.Keyword Then
                RelMth = DoGet.StringResult
              ElseIf DoGet.Status = PromptStatus.OK Then
                'Process List of Points
                For Each CurPnt As SurveyPoint In SurLst
                  Dim PntDis As Double = SupExtPoint3d.DistanceTo(RefPnt.PntLoc, CurPnt.Location, False)
                  Dim PntElv As Double = RefPnt.PntLoc.Z
                  Select Case RelMth
                    Case "Grade" : PntElv += PntDis * (DoGet.Value / 100)
                    Case "Ratio" : PntElv += PntDis / DoGet.Value
                    Case "Slope" : PntElv += PntDis * Math.Tan(SupGenDouble.ToRadians(DoGet.Value))
                    Case "Vertical" : PntElv += DoGet.Value
                  End Select
                  Dim OldElv As Double = CurPnt.Location.Z
                  ' Points already at the computed elevation are left alone rather than rewritten.
                  If OldElv.Equals(PntElv) = False Then
                    Points.SetElevation(CurPnt, PntElv)
                  End If
                Next
                UsrCan = True
              ElseIf DoGet.Status = PromptStatus.Cancel Then
                UsrCan = True
              End If
            Loop
          End If
          SupExtRegistry.RegPutValue("MapWorks", "PntEdtElv", "RelOpt", RelMth)


        Case "Surface"
          ' Surface names are the keys of Surfaces.GetNameDict. With more than one name, a
          ' numbered list is shown and the user types a 1-based number. An out-of-range number or
          ' a cancel leaves the name empty and ends the command.
          Dim SurNms As New List(Of String)(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
          If SurNms.Count > 0 Then
            Dim SurNam As String = ""
            If SurNms.Count > 1 Then
              SupExtEditor.ShowTextScreen(SupExtEditor.ActEdt)
              SupExtEditor.EchoString(SupExtEditor.ActEdt, "Defined Surfaces:", True)
              For Indy As Integer = 1 To SurNms.Count
                SupExtEditor.EchoString(SupExtEditor.ActEdt, Indy.ToString.PadLeft(3) & ". " & SurNms(Indy - 1), True)
              Next
              Dim IntOpt As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Surface:")
              Dim IntChs As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(IntOpt)
              If IntChs.Status = PromptStatus.OK AndAlso IntChs.Value >= 1 AndAlso IntChs.Value <= SurNms.Count Then SurNam = SurNms(IntChs.Value - 1)
            Else
              SurNam = SurNms(0)
              SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Only one surface, selection automatic.", True)
            End If
            If SupExtStrings.IsValid(SurNam) = False Then GoTo SkpCmd

            Dim PntLst As New List(Of Point3d)
            For Each CurPnt As SurveyPoint In SurLst
              PntLst.Add(CurPnt.Location)
            Next
            ' ElevatePoints receives the whole location list, and the Z of each entry is then read
            ' back by index. PntLst and SurLst must stay the same length and order for that to
            ' pair up.
            Surfaces.ElevatePoints(PntLst, SurNam)
            For Indy As Integer = 0 To SurLst.Count - 1
              Dim CurPnt As SurveyPoint = SurLst(Indy)
              Points.SetElevation(CurPnt, PntLst(Indy).Z)
              SurLst(Indy) = CurPnt
            Next
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & PntLst.Count & ") Points Updated.", True)

          Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Surfaces Defined !!!", True)
          End If

        ' Vertical adds the entered offset to each point's current elevation; zero is refused.
        Case "Vertical"
          Dim DoOpts As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Vert Offset:")
          DoOpts.AllowZero = False
          Dim DoGet As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOpts)
          If DoGet.Status = PromptStatus.OK Then
            'Process List of Points
            For Each CurPnt As SurveyPoint In SurLst
              Points.SetElevation(CurPnt, CurPnt.Elevation + DoGet.Value)
            Next
          End If
      End Select
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Lists, deletes or builds point groups. Numbers and Purge match group names with the VB Like
  ''' operator, so the default "*" matches every group. Surface sorts selected points against a
  ''' chosen surface into groups.
  ''' </summary>
  Public Sub GroupCommands()
    'Evaluate Points Regarding Some Surface

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim CmdSfx As String = "PntGrpCmd"
    Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option ")
    KwOpt.Keywords.Add("Numbers")
    KwOpt.Keywords.Add("Purge")
    KwOpt.Keywords.Add("Surface")
    KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "PriOpt", "Numbers")
    Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
    If KwRes.Status <> PromptStatus.OK Then Exit Sub
    SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "PriOpt", KwRes.StringResult)

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Select Case KwRes.StringResult
        Case "Numbers"
          Dim StgOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Groups Matching:")
          StgOpt.DefaultValue = "*"
          Dim StgRes As PromptResult = SupExtEditor.ActEdt.GetString(StgOpt)
          If StgRes.Status <> PromptStatus.OK Then GoTo SkpCmd

          Dim GrpStr As New List(Of String)
          Dim GrpMsk As String = StgRes.StringResult
          For Each GrpNam As String In Points.GroupNames()
            ' Each matching group is shown with its point range, or "(No Points)" when the range
            ' is not valid. The lines are sorted before echoing.
            If GrpNam Like GrpMsk Then
              Dim GrpRng As String = Points.GroupRange(GrpNam)
              If SupExtStrings.IsValid(GrpRng) = False Then GrpRng = "(No Points)"
              GrpStr.Add("DS> " & GrpNam & ": " & GrpRng)
            End If
          Next
          GrpStr.Sort()
          For Each CurStr As String In GrpStr
            SupExtEditor.EchoString(SupExtEditor.ActEdt, CurStr, True)
          Next

        Case "Purge"
          Dim StgOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Groups Matching:")
          StgOpt.DefaultValue = "*"
          Dim StgRes As PromptResult = SupExtEditor.ActEdt.GetString(StgOpt)
          If StgRes.Status <> PromptStatus.OK Then GoTo SkpCmd

          Dim GrpDel As String = StgRes.StringResult
          For Each GrpNam As String In Points.GroupNames()
            If GrpNam Like GrpDel Then
              Points.GroupDelete(GrpNam)
            End If
          Next

        Case "Surface"

          Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
          If SurLst.Count > 0 Then
            Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
            If SurInf.ValRes = True Then
              Dim CurDec As Integer = SupExtEditor.Decimals(SupExtEditor.ActEdt)
              Surfaces.Activate(SurInf.SurNam)

              Dim GrpDic As New Dictionary(Of String, List(Of String))
              For Each CurPnt As SurveyPoint In SurLst
                Dim GrpNam As String = ""
                ' The point-minus-surface difference is rounded to the editor's decimal count
                ' before the zero test. With 2 decimals, +0.004 rounds to 0.00 and goes to
                ' "<surface>-EQUALS". +0.006 becomes 0.01 and goes to "-ABOVE"; otherwise the raw
                ' sign picks ABOVE or BELOW.
                Dim SurZed As Double = Surfaces.ElevAtPoint(CurPnt.Location, SurInf.SurNam)
                Dim PntAbv As Double = SupGenDouble.Subtract(CurPnt.Elevation, SurZed)
                If SupGenDouble.RoundTo(PntAbv, CurDec).Equals(0) Then
                  GrpNam = SurInf.SurNam & "-" & "EQUALS"
                ElseIf PntAbv > 0 Then
                  GrpNam = SurInf.SurNam & "-" & "ABOVE"
                ElseIf PntAbv < 0 Then
                  GrpNam = SurInf.SurNam & "-" & "BELOW"
                End If
                ' The dictionary collects point numbers per group name. Groups are created and
                ' filled only after all points are classified.
                If GrpDic.ContainsKey(GrpNam) = False Then
                  GrpDic.Add(GrpNam, New List(Of String)({CurPnt.Point}))
                Else
                  GrpDic(GrpNam).Add(CurPnt.Point)
                End If
              Next
              If GrpDic.Count > 0 Then
                For Each KeyVal As KeyValuePair(Of String, List(Of String)) In GrpDic
                  Points.GroupAdd(KeyVal.Key)
                  Points.GroupPointsAdd(KeyVal.Key, KeyVal.Value)
                Next
              End If
            End If
          End If
      End Select
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Attaches image files as hyperlinks to survey points. A settings loop lets the user change
  ''' extension, folder, regex mask, relative-path use and name source until Enter starts the run.
  ''' Any other prompt result ends the command without saving.
  ''' </summary>
  Public Sub HyperLink()
    'Hyperlink Images To Items
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Dim CmdSfx As String = "PntHypDes"
    Dim NamSfx As String = SupExtEditor.FullName(SupExtEditor.ActEdt)
    ' The drawing's own folder is the default image folder until a folder has been stored.
    Dim BasDir As String = Path.GetDirectoryName(SupExtEditor.FullName(SupExtEditor.ActEdt))

    'Set Initial Constaints
    Dim ImgFol As String = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "ImgFol", BasDir)
    Dim ImgExt As String = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "ImgExt", "Jpg")
    ' The default mask "[^-]+$" takes the trailing run of characters containing no hyphen. For
    ' example, "IMG-0042" yields "0042".
    Dim MskStr As String = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "RegStr", "[^-]+$")
    Dim RelPth As String = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "RelPth", "Yes")
    Dim UseTyp As String = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "UseTyp", "Desc")
    Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option or <Enter to start>")
    KwOpt.Keywords.Add("Extension")
    KwOpt.Keywords.Add("Folder")
    KwOpt.Keywords.Add("Mask")
    KwOpt.Keywords.Add("Relative")
    KwOpt.Keywords.Add("Type")
    KwOpt.AllowNone = True

    Dim UsrCan As Boolean = False
    Do Until UsrCan = True
      SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Regex: {0}, Relative: {1}, Extension: {2}, Type: {3}", MskStr, RelPth, ImgExt, UseTyp), True)
      SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Folder: {0}", ImgFol), True)
      Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
      If KwRes.Status = PromptStatus.OK Then
        Select Case KwRes.StringResult.ToUpper
          Case "EXTENSION"
            Dim KwExt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> File Extension:")
            KwExt.Keywords.Add("Bmp")
            KwExt.Keywords.Add("Gif")
            KwExt.Keywords.Add("Jpg")
            KwExt.Keywords.Add("Png")
            KwExt.Keywords.Add("Tif")
            KwExt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "ImgExt", ImgExt)
            Dim ResExt As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwExt)
            If ResExt.Status = PromptStatus.OK Or ResExt.Status = PromptStatus.Keyword Then
              ImgExt = ResExt.StringResult
            End If

          Case "FOLDER"
            Using fbd As New FolderBrowserDialog
              fbd.Description = "Select Image Folder"
              fbd.ShowNewFolderButton = False
              fbd.SelectedPath = ImgFol
              If fbd.ShowDialog() = DialogResult.OK Then ImgFol = fbd.SelectedPath
            End Using

          Case "MASK"
            Dim StgOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Regex String:")
            StgOpt.DefaultValue = MskStr
            Dim StgRes As PromptResult = SupExtEditor.ActEdt.GetString(StgOpt)
            If StgRes.Status = PromptStatus.OK Then MskStr = StgRes.StringResult

          Case "RELATIVE"
            Dim KwRel As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Relative Path:")
            KwRel.Keywords.Add("Yes")
            KwRel.Keywords.Add("No")
            KwRel.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "RelPth", RelPth)
            Dim ResRel As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwRel)

            If ResRel.Status = PromptStatus.OK Or ResRel.Status = PromptStatus.Keyword Then
              RelPth = ResRel.StringResult
            End If

          Case "TYPE"
            ' Type toggles between description and point number with no further prompt.
            UseTyp = IIf(UseTyp = "Desc", "Name", "Desc")

        End Select
      ElseIf KwRes.Status = PromptStatus.None Then
        'User Has Chosen Current Constraints
        SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "ImgFol", ImgFol)
        SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "ImgExt", ImgExt)
        SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "RegStr", MskStr)
        SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "RelPth", RelPth)
        SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "UseTyp", UseTyp)

        ' The settings were written to the registry just before this, so they persist even if the
        ' point selection is then cancelled.
        Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
          'Get the selection of points
          Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
          If SurLst.Count <= 0 Then GoTo SkpCmd
          For Each CurPnt As SurveyPoint In SurLst

            'Get our base file name.
            Dim BasNam As String = Regex.Match(IIf(UseTyp = "Desc", CurPnt.FullDescription, CurPnt.Point), MskStr).ToString
            If SupExtStrings.IsValid(BasNam) = True Then
              'Build our file into the designated folder
              Dim HypNam As String = ImgFol & "\" & BasNam & "." & ImgExt.ToLower

              If File.Exists(HypNam) = True Then

                Dim LnkStr As String = HypNam
                Dim EntObj As Entity = CurPnt.ObjectId.GetObject(OpenMode.ForWrite)

                'Handle Relative Path Option
                If RelPth.ToUpper = "YES" Then LnkStr = SupGenSystem.GetRelativePath(NamSfx, LnkStr)

                Using LnkLst As HyperLinkCollection = EntObj.Hyperlinks
                  Dim LnkObj As HyperLink = Nothing
                  If LnkLst.Count > 0 Then
                    For Each ObjLnk As HyperLink In LnkLst
                      ' An existing link with the same name, compared case-insensitively, is
                      ' removed before the new one is added. Repeated runs therefore do not pile
                      ' up duplicate links.
                      If ObjLnk.Name.ToUpper = LnkStr.ToUpper Then
                        LnkObj = ObjLnk
                        GoTo FndLnk
                      End If
                    Next
                  End If

FndLnk:
                  If LnkObj IsNot Nothing Then LnkLst.Remove(LnkObj)
                  Using HypObj As New HyperLink
                    HypObj.Name = LnkStr
                    ' The link description is the file name without its extension.
                    HypObj.Description = Path.GetFileNameWithoutExtension(LnkStr)
                    LnkLst.Add(HypObj)
                  End Using
                End Using
              Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Image [" & HypNam & "] Not Found", True)
              End If
            End If
          Next
SkpCmd:
          MyTra.Commit()
        End Using
        UsrCan = True
      Else
        UsrCan = True
      End If
    Loop
  End Sub

  ''' <summary>
  ''' Creates points at regular elevation steps along the line between two picked points. Each point
  ''' sits where the straight grade between them reaches that elevation.
  ''' </summary>
  Public Sub Interp()
    'Interpolate Between Two Selected Points
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim Pk1 As Points.PickPoint
      Pk1 = Points.SelectPoint("DS> Begin Point:", Nothing)
      If Pk1.ValPik = False Then GoTo SkpCmd
      Dim Pk2 As Points.PickPoint
      Pk2 = Points.SelectPoint("DS> Ending Point:", Pk1.PntLoc)
      If Pk2.ValPik = False Then GoTo SkpCmd
      Dim DoOpts As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Begin Elev:")
      ' The default start elevation is the first point's Z truncated, plus one. For example, Z
      ' 100.3 gives 101.
      DoOpts.DefaultValue = Fix(Pk1.PntLoc.Z) + 1
      Dim DoGet As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOpts)
      If DoGet.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim DoOptzIncrement As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Increment:")
      DoOptzIncrement.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "ElvInc", 1.0)
      Dim DoGetIncrement As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoOptzIncrement)
      If DoGetIncrement.Status <> PromptStatus.OK Then GoTo SkpCmd
      ' A zero or negative increment ends the command, since the stepping loop needs a positive
      ' step.
      If DoGetIncrement.Value <= 0 Then GoTo SkpCmd
      Dim SurLst As New List(Of SurveyPoint)
      SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "ElvInc", DoGetIncrement.Value)
      Dim CurAzi As Double = SupGenMath.Azimuth(Pk1.PntLoc, Pk2.PntLoc)
      Dim CurHzd As Double = SupGenMath.Distance(Pk1.PntLoc, Pk2.PntLoc, False)
      Dim CurVtd As Double = Pk2.PntLoc.Z - Pk1.PntLoc.Z
      ' CurSlp is horizontal distance per unit of rise. For example, 55 horizontal and 5.5 rise
      ' give 10.
      Dim CurSlp As Double = 1 / (CurVtd / CurHzd)
      ' Elevations run from the start value to the truncated end Z in steps of the increment. For
      ' example, start 101, end Z 105.8 and step 1 give 101 through 105. When the truncated end
      ' lies below the start, the loop body does not run and no points are added.
      For CurZed As Double = DoGet.Value To Fix(Pk2.PntLoc.Z) Step DoGetIncrement.Value
        Dim CurDzv As Double = CurZed - Pk1.PntLoc.Z
        ' Distance along the line is the rise above the first point times CurSlp. For example,
        ' (101 - 100.3) * 10 = 7.0 from the first point along its azimuth.
        Dim CurDis As Double = CurSlp * CurDzv
        Dim NewPnt As Point3d = SupGenMath.PntPolar(Pk1.PntLoc, CurAzi, CurDis, Double.MinValue)
        Dim NewPar As New SurveyPoint()
        NewPar.Point = "<Auto>"
        NewPar.Northing = NewPnt.Y
        NewPar.Easting = NewPnt.X
        NewPar.Elevation = CurZed
        NewPar.RawDescription = ""
        SurLst.Add(NewPar)
      Next
      ' Points.Add returns the created points. A result shorter than the input means at least one
      ' failed, and only a message is echoed.
      If Points.Add(SurLst, True, "").Count < SurLst.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Reports bearings, distances, slopes and curve data between picked points. Arc builds a curve
  ''' from a hub and two points, and Normal repeats two-point inverses. Radial inverses from one hub
  ''' to each selected point, and Sequential chains picks while keeping a running horizontal total.
  ''' </summary>
  Public Sub Inverse()
    'Query Database Points and Compute Inverses
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim RetVal As Boolean
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      RetVal = False
      Dim SfmPnt As String = SupGenFormat.FormatStr(CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC")), True)
      Dim KwoMth As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Method ")
      KwoMth.Keywords.Add("Arc")
      KwoMth.Keywords.Add("Normal")
      KwoMth.Keywords.Add("Radial")
      KwoMth.Keywords.Add("Sequential")
      KwoMth.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntMulCmd", "InvMth", "Normal")
      Dim KwrMth As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoMth)
      If KwrMth.Status <> PromptStatus.OK And KwrMth.Status <> PromptStatus.Keyword Then GoTo SkpCmd
      Dim CurMth As String = KwrMth.StringResult
      SupExtRegistry.RegPutValue("MapWorks", "PntMulCmd", "InvMth", CurMth)

      Select Case CurMth.ToUpper
        Case "ARC"
          Dim PkHub As Points.PickPoint = Points.SelectPoint("DS> Hub Point:", Nothing)
          If PkHub.ValPik = False Then GoTo SkpCmd
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Designate pick points in clockwise order !!!", True)
          Dim PkOne As Points.PickPoint = Points.SelectPoint("DS> 1st Point:", PkHub.PntLoc)
          If PkOne.ValPik = False Then GoTo SkpCmd
          Dim PkTwo As Points.PickPoint = Points.SelectPoint("DS> 2nd Point:", PkHub.PntLoc)
          If PkTwo.ValPik = False Then GoTo SkpCmd


          ' The radius is the mean of the two hub distances. The arc's middle point lies on the
          ' azimuth from the hub through the chord midpoint, at that radius. The three points
          ' given to CircularArc3d then agree with the averaged radius even when the two picks
          ' differ slightly. The difference between the two distances is echoed as a variance
          ' percentage.
          Dim HubOne As Double = SupGenMath.Distance(PkHub.PntLoc, PkOne.PntLoc, False)
          Dim HubTwo As Double = SupGenMath.Distance(PkHub.PntLoc, PkTwo.PntLoc, False)
          Dim RadAvg As Double = (HubOne + HubTwo) * 0.5
          Dim MidPnt As Point3d = SupExtPoint3d.HalfWayTo(PkOne.PntLoc, PkTwo.PntLoc)
          Dim ArcMid As Point3d = SupGenMath.PntPolar(PkHub.PntLoc, SupGenMath.Azimuth(PkHub.PntLoc, MidPnt), RadAvg, Double.MinValue)

          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Radius Variance " & SupGenDouble.Variance(HubOne, HubTwo).ToString("0.0000") & "%, " & RadAvg.ToString("0.0000") & " Average", True)
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & StrDup(25, "-"), True)

          ' The arc is disposed after the report. Each line echoes one quantity computed from it,
          ' in alphabetical order of its label.
          Using CurArc As New CircularArc3d(PkOne.PntLoc, ArcMid, PkTwo.PntLoc)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcCot: " & SupExtCircularArc.ArcCotangent(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcLen: " & SupExtCircularArc.ArcLength3D(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcMid: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.ArcMidPoint(CurArc), ""), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "BegAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.BeginAzimuth(CurArc), 0), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "BulFac: " & SupExtCircularArc.BulgeFactor(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.ChordAzimuth(CurArc), 0), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdBrg: " & SupGenFormat.FmtBearing(SupExtCircularArc.ChordAzimuth(CurArc), 0, 0), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdLen: " & SupExtCircularArc.ChordDistance(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdMid: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.ChordMidPoint(CurArc), ""), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "CrvDir: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.CurveDirection(CurArc), 0), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DegCrv: " & SupExtCircularArc.DegreeOfCurve(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "EndAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.EndAzimuth(CurArc), 0), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "ExtDis: " & SupExtCircularArc.ExternalDistance(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "IntAng: " & SupExtCircularArc.InteriorAngle(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "MidOrd: " & SupExtCircularArc.MiddleOrdinate(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "PntInt: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.PointOfIntersection(CurArc), ""), True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "RadLen: " & CurArc.Radius.ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "SecAre: " & SupExtCircularArc.SecantArea(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "SegAre: " & SupExtCircularArc.SegmentArea(CurArc).ToString, True)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "TanLen: " & SupExtCircularArc.TangentLength(CurArc).ToString, True)
          End Using
        Case "NORMAL"
          Dim DisByPan As Boolean = False
          ' Normal keeps asking for pairs until either pick is invalid. Each pair zooms only when
          ' a point lies outside the current view extents, with a 0.1 margin, and a vector is
          ' drawn between the two.
          Do Until DisByPan = True
            Dim Pk1 As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
            If Pk1.ValPik = True Then
              Dim Pk2 As Points.PickPoint = Points.SelectPoint("DS> Second Point:", Pk1.PntLoc)
              If Pk2.ValPik = True Then
                Dim CurExt As Extents3d = SupExtEditor.Extents(SupExtEditor.ActEdt)
                If Not (SupExtExtents3d.Encloses(CurExt, Pk1.PntLoc, True)) Or Not (SupExtExtents3d.Encloses(CurExt, Pk2.PntLoc, True)) Then SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, Pk1.PntLoc, Pk2.PntLoc, 0.1F)
                InversePoint(Pk1.PntNam, Pk1.PntLoc)
                InverseMiddle(Pk1.PntLoc, Pk2.PntLoc)
                InversePoint(Pk2.PntNam, Pk2.PntLoc)
                SupExtEditor.ActEdt.DrawVector(Pk1.PntLoc, Pk2.PntLoc, 1, True)
                RetVal = True
              Else
                DisByPan = True
              End If
            Else
              DisByPan = True
            End If
          Loop
        Case "RADIAL"
          Dim PkHub As Points.PickPoint = Points.SelectPoint("DS> Hub Point:", Nothing)
          If PkHub.ValPik = False Then GoTo SkpCmd
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Designate Target Points ...", True)
          Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
          If SurLst.Count <= 0 Then GoTo SkpCmd
          SupExtEditor.EchoString(SupExtEditor.ActEdt, StrDup(50, "-"), True)
          For Each CurPnt As SurveyPoint In SurLst
            ' The hub line is printed again for each target, so each block of output stands alone
            ' between dashed separators.
            InversePoint(PkHub.PntNam, PkHub.PntLoc)
            InverseMiddle(PkHub.PntLoc, CurPnt.Location)
            InversePoint(CurPnt.Point, CurPnt.Location)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, StrDup(50, "-"), True)
          Next
        Case "SEQUENTIAL"
          Dim PkBeg As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
          If PkBeg.ValPik = False Then GoTo SkpCmd
          Dim RunDis As Double = 0
          Dim UsrCan As Boolean = False
          Do Until UsrCan = True
            Dim PkEnd As Points.PickPoint = Points.SelectPoint("DS> Next Point:", PkBeg.PntLoc)
            ' An invalid pick ends the chain. After each leg, the end point becomes the next begin
            ' point, so legs join end to end.
            If PkEnd.ValPik = False Then UsrCan = True : Continue Do
            Dim CurExt As Extents3d = SupExtEditor.Extents(SupExtEditor.ActEdt)
            If Not (SupExtExtents3d.Encloses(CurExt, PkBeg.PntLoc, True)) Or Not (SupExtExtents3d.Encloses(CurExt, PkEnd.PntLoc, True)) Then SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, PkBeg.PntLoc, PkEnd.PntLoc, 0.1F)
            InversePoint(PkBeg.PntNam, PkBeg.PntLoc)
            InverseMiddle(PkBeg.PntLoc, PkEnd.PntLoc)
            InversePoint(PkEnd.PntNam, PkEnd.PntLoc)
            ' The running total adds horizontal distances only.
            RunDis += SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, False)
            SupExtEditor.ActEdt.DrawVector(PkBeg.PntLoc, PkEnd.PntLoc, 1, True)
            PkBeg = PkEnd
            RetVal = True
          Loop
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total Distance: " & RunDis.ToString, True)
      End Select
SkpCmd:
      ' A redraw is requested only when Normal or Sequential drew a vector.
      If RetVal = True Then
        SupExtEditor.Redraw(SupExtEditor.ActEdt, Nothing, 1)
      End If
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates a point where the line through the first pair of picks meets the line through the
  ''' second pair, when PntIntDirDir reports a result greater than zero.
  ''' </summary>
  Public Sub Isect4Points()
    'compute intersection from four points

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim Pk1, Pk2, Pk3, Pk4 As Points.PickPoint
      Pk1 = Points.SelectPoint("DS> Base Point One:", Nothing)
      If Pk1.ValPik = False Then GoTo SkpCmd
      Pk2 = Points.SelectPoint("DS> Ending Point One:", Pk1.PntLoc)
      If Pk2.ValPik = False Then GoTo SkpCmd
      SupExtEditor.DrawLine(SupExtEditor.ActEdt, Pk1.PntLoc, Pk2.PntLoc, 1)
      Pk3 = Points.SelectPoint("DS> Base Point Two:", Nothing)
      If Pk3.ValPik = False Then GoTo SkpCmd
      Pk4 = Points.SelectPoint("DS> Ending Point Two:", Pk3.PntLoc)
      If Pk4.ValPik = False Then GoTo SkpCmd
      SupExtEditor.DrawLine(SupExtEditor.ActEdt, Pk3.PntLoc, Pk4.PntLoc, 1)
      Dim IntPnt As Point3d
      If SupGenMath.PntIntDirDir(Pk1.PntLoc, Pk2.PntLoc, Pk3.PntLoc, Pk4.PntLoc, IntPnt) > 0 Then
        SupExtEditor.DrawDot(SupExtEditor.ActEdt, IntPnt, 10)
        Dim NewPnt As New SurveyPoint
        ' Elevation and description are asked only when the MapDefault flags call for them. A
        ' cancelled answer leaves the new point's value as it was.
        If MapDefault.PntPmtElv = True Then
          Dim PmtOpt As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Point Elevation:")

          Dim PmtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PmtOpt)
          If PmtRes.Status = PromptStatus.OK Then
            NewPnt.Elevation = PmtRes.Value
          End If
        End If
        If MapDefault.PntPmtDes = True Then
          Dim PmtOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point Description:")
          Dim PmtRes As PromptResult = SupExtEditor.ActEdt.GetString(PmtOpt)
          If PmtRes.Status = PromptStatus.OK Then
            NewPnt.RawDescription = PmtRes.StringResult
          End If
        End If
        Dim Sld As New List(Of SurveyPoint)
        ' The number comes from Points.GetNext. Only northing and easting come from the
        ' intersection; elevation comes from the optional prompt above.
        NewPnt.Point = Points.GetNext.ToString
        NewPnt.Northing = IntPnt.Y
        NewPnt.Easting = IntPnt.X
        Sld.Add(NewPnt)
        If Points.Add(Sld, True, "").Count < Sld.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
      End If
SkpCmd:
      MyTra.Commit()
    End Using
    ' Temporary graphics are cleared after the transaction, on every exit path, since each jump
    ' lands inside the Using block.
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point where two directions cross, each given as a base point and an angle.
  ''' </summary>
  Public Sub IsectBrgBrg()
    'Create a new point using intersection of two bearings

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim Pk1 As Points.PickPoint
      Dim Pk2 As Points.PickPoint
      Pk1 = Points.SelectPoint("DS> Base Point One:", Nothing)
      If Pk1.ValPik = False Then GoTo SkpCmd
      Dim PmtOpt As PromptAngleOptions = New PromptAngleOptions(vbCrLf & "DS> Direction One:")
      PmtOpt.BasePoint = Pk1.PntLoc
      PmtOpt.UseBasePoint = True
      ' The angle base is off, and the returned math angle is converted to an azimuth with
      ' Math2Azimuth before use.
      PmtOpt.UseAngleBase = False
      Dim PmtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(PmtOpt)
      If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim AzmOne As Double = SupGenMath.Math2Azimuth(PmtRes.Value)
      SupExtEditor.DrawArrow(SupExtEditor.ActEdt, Pk1.PntLoc, AzmOne, 10)
      Pk2 = Points.SelectPoint("DS> Base Point Two:", Nothing)
      If Pk2.ValPik = False Then GoTo SkpCmd
      Dim PmtTwo As PromptAngleOptions = New PromptAngleOptions(vbCrLf & "DS> Direction Two:")
      PmtTwo.BasePoint = Pk2.PntLoc
      PmtTwo.UseBasePoint = True
      PmtTwo.UseAngleBase = False
      Dim PmtVal As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(PmtTwo)
      If PmtVal.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim IntPnt As Point3d = Point3d.Origin
      Dim AzmTwo As Double = SupGenMath.Math2Azimuth(PmtVal.Value)
      SupExtEditor.DrawArrow(SupExtEditor.ActEdt, Pk2.PntLoc, AzmTwo, 10)
      ' Each direction becomes a second point 100 units out along its azimuth, so PntIntDirDir can
      ' work from two point pairs.
      Dim AzmLnOne As Point3d = SupGenMath.PntPolar(Pk1.PntLoc, AzmOne, 100, Double.MinValue)
      Dim AzmLnTwo As Point3d = SupGenMath.PntPolar(Pk2.PntLoc, AzmTwo, 100, Double.MinValue)
      If SupGenMath.PntIntDirDir(Pk1.PntLoc, AzmLnOne, Pk2.PntLoc, AzmLnTwo, IntPnt) > 0 Then
        SupExtEditor.DrawDot(SupExtEditor.ActEdt, IntPnt, 10)
        Dim NewPnt As New SurveyPoint
        If MapDefault.PntPmtElv = True Then
          Dim ElvOpt As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Point Elevation:")

          Dim ElvRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ElvOpt)
          If ElvRes.Status = PromptStatus.OK Then
            NewPnt.Elevation = ElvRes.Value
          End If
        End If
        If MapDefault.PntPmtDes = True Then
          Dim DesOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point Description:")
          Dim DesRes As PromptResult = SupExtEditor.ActEdt.GetString(DesOpt)
          If DesRes.Status = PromptStatus.OK Then
            NewPnt.RawDescription = DesRes.StringResult
          End If
        End If
        Dim Sld As New List(Of SurveyPoint)
        NewPnt.Point = Points.GetNext.ToString
        NewPnt.Northing = IntPnt.Y
        NewPnt.Easting = IntPnt.X
        Sld.Add(NewPnt)
        If Points.Add(Sld, True, "").Count < Sld.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
      End If
SkpCmd:
      MyTra.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point where a direction from one point meets a circle of given radius around a
  ''' second point.
  ''' </summary>
  Public Sub IsectBrgDis()
    'Create a new point using intersection of two bearings

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim FstPnt As Points.PickPoint = Points.SelectPoint("DS> Base Point:", Nothing)
      If FstPnt.ValPik = False Then GoTo SkpCmd
      Dim PmtOpt As PromptAngleOptions = New PromptAngleOptions(vbCrLf & "DS> Direction:")
      PmtOpt.BasePoint = FstPnt.PntLoc
      PmtOpt.UseBasePoint = True
      PmtOpt.UseAngleBase = False
      Dim PmtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(PmtOpt)
      If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim CurAzm As Double = SupGenMath.Math2Azimuth(PmtRes.Value)
      SupExtEditor.DrawArrow(SupExtEditor.ActEdt, FstPnt.PntLoc, CurAzm, 10)
      Dim SecPnt As Points.PickPoint = Points.SelectPoint("DS> Radial Point:", Nothing)
      If SecPnt.ValPik = False Then GoTo SkpCmd
      Dim PmtTwo As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Radial Distance:")
      PmtTwo.UseBasePoint = True
      PmtTwo.BasePoint = SecPnt.PntLoc
      Dim PmtVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(PmtTwo)
      If PmtVal.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim NewPnt As New SurveyPoint
      Dim NewLoc As Point3d
      Dim NewBln As Boolean = False
      SupExtEditor.DrawDot(SupExtEditor.ActEdt, SecPnt.PntLoc, 10)
      Dim Bk1, Bk2 As Point3d
      ' The direction is represented by a second point 32000 units along it.
      Dim AzmLne As Point3d = SupGenMath.PntPolar(FstPnt.PntLoc, CurAzm, 32000, Double.MinValue)
      ' The return value picks the case. With one crossing it is used directly. With two, both are
      ' marked and the user picks near the wanted one. Anything else reports no intersection.
      Select Case SupGenMath.PntIntDirDis(FstPnt.PntLoc, AzmLne, SecPnt.PntLoc, PmtVal.Value, Bk1, Bk2)
        Case 1
          SupExtEditor.DrawArrow(SupExtEditor.ActEdt, SecPnt.PntLoc, SupGenMath.Azimuth(SecPnt.PntLoc, Bk1), 10)
          NewLoc = Bk1
          NewBln = True
        Case 2
          SupExtEditor.GrMarker(Bk1, 1)
          SupExtEditor.GrMarker(Bk2, 1)
          SupExtEditor.GrArrow(SecPnt.PntLoc, SupGenMath.Azimuth(SecPnt.PntLoc, Bk1), 1)
          SupExtEditor.GrArrow(SecPnt.PntLoc, SupGenMath.Azimuth(SecPnt.PntLoc, Bk2), 1)
          Dim PmtOpz As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Near Desired Point:")
          Dim PmtRez As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PmtOpz)
          If PmtRez.Status <> PromptStatus.OK Then GoTo SkpCmd
          ' The candidate nearer to the pick wins, and a tie goes to Bk1 because the test is <=.
          NewLoc = CType(IIf(SupGenMath.Distance(PmtRez.Value, Bk1, False) <= SupGenMath.Distance(PmtRez.Value, Bk2, False), Bk1, Bk2), Point3d)
          NewBln = True
        Case Else
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Intersection Found !!!", True)
      End Select
      If NewBln = True Then
        If MapDefault.PntPmtElv = True Then
          Dim ElvOpt As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Point Elevation:")

          Dim ElvRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ElvOpt)
          If ElvRes.Status = PromptStatus.OK Then
            NewPnt.Elevation = ElvRes.Value
          End If
        End If
        If MapDefault.PntPmtDes = True Then
          Dim DesOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point Description:")
          Dim DesRes As PromptResult = SupExtEditor.ActEdt.GetString(DesOpt)
          If DesRes.Status = PromptStatus.OK Then
            NewPnt.RawDescription = DesRes.StringResult
          End If
        End If
        Dim Sld As New List(Of SurveyPoint)
        NewPnt.Point = Points.GetNext.ToString
        NewPnt.Northing = NewLoc.Y
        NewPnt.Easting = NewLoc.X
        Sld.Add(NewPnt)
        If Points.Add(Sld, True, "").Count < Sld.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating Point !!!", True)
      End If
SkpCmd:
      MyTra.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point at one of the two crossings of two circles, each set by a base point and a
  ''' distance. Both crossings are marked with arrows from each base, and a pick nearest one
  ''' decides. A tie again goes to Bk1.
  ''' </summary>
  Public Sub IsectDisDis()
    'Create a new point using intersection of two distances

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim FstPnt As Points.PickPoint = Points.SelectPoint("DS> Base Point One:", Nothing)
      If FstPnt.ValPik = False Then GoTo SkpCmd
      Dim PmtOpt As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Distance One:")
      PmtOpt.UseBasePoint = True
      PmtOpt.BasePoint = FstPnt.PntLoc
      Dim PmtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(PmtOpt)
      If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd

      Dim SecPnt As Points.PickPoint = Points.SelectPoint("DS> Base Point Two:", Nothing)
      If SecPnt.ValPik = False Then GoTo SkpCmd
      Dim PmtTwo As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Distance Two:")
      PmtTwo.UseBasePoint = True
      PmtTwo.BasePoint = SecPnt.PntLoc
      Dim PmtVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(PmtTwo)
      If PmtVal.Status <> PromptStatus.OK Then GoTo SkpCmd

      Dim Bk1, Bk2 As Point3d
      If SupGenMath.PntIntDisDis(FstPnt.PntLoc, PmtRes.Value, SecPnt.PntLoc, PmtVal.Value, Bk1, Bk2) = True Then
        SupExtEditor.GrMarker(Bk1, 1)
        SupExtEditor.GrMarker(Bk2, 1)
        SupExtEditor.GrArrow(FstPnt.PntLoc, SupGenMath.Azimuth(FstPnt.PntLoc, Bk1), 1)
        SupExtEditor.GrArrow(FstPnt.PntLoc, SupGenMath.Azimuth(FstPnt.PntLoc, Bk2), 1)
        SupExtEditor.GrArrow(SecPnt.PntLoc, SupGenMath.Azimuth(SecPnt.PntLoc, Bk1), 1)
        SupExtEditor.GrArrow(SecPnt.PntLoc, SupGenMath.Azimuth(SecPnt.PntLoc, Bk2), 1)
        Dim PmtOpz As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Pick Near Desired Point:")
        Dim PmtRez As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PmtOpz)
        If PmtRez.Status = PromptStatus.OK Then
          Dim NewPnt As New SurveyPoint
          Dim NewLoc As Point3d = CType(IIf(SupGenMath.Distance(PmtRez.Value, Bk1, False) <= SupGenMath.Distance(PmtRez.Value, Bk2, False), Bk1, Bk2), Point3d)
          If MapDefault.PntPmtElv = True Then
            Dim PmtOpt1 As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Point Elevation:")
            Dim PmtRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PmtOpt1)
            If PmtRes1.Status = PromptStatus.OK Then
              NewPnt.Elevation = PmtRes1.Value
            End If
          End If
          If MapDefault.PntPmtDes = True Then
            Dim PmtOpz1 As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point Description:")
            Dim PmtRes1 As PromptResult = SupExtEditor.ActEdt.GetString(PmtOpz1)
            If PmtRes1.Status = PromptStatus.OK Then
              NewPnt.RawDescription = PmtRes1.StringResult
            End If
          End If
          Dim NewLst As New List(Of SurveyPoint)
          NewPnt.Point = Points.GetNext.ToString
          NewPnt.Northing = NewLoc.Y
          NewPnt.Easting = NewLoc.X
          NewLst.Add(NewPnt)
          If Points.Add(NewLst, True, "").Count < NewLst.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating Point !!!", True)
        End If
      Else
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Intersection Found !!!", True)
      End If
SkpCmd:
      MyTra.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Echoes number, northing, easting, elevation and full description for each selected point.
  ''' Coordinates are formatted with the LUPREC precision.
  ''' </summary>
  Public Sub List()
    'Query Database Points and List
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count > 0 Then
        Dim SfmPnt As String = SupGenFormat.FormatStr(CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC")), True)
        For Each CurPnt As SurveyPoint In SurLst
          SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("{0}  {1}  {2}  {3}  {4}", CurPnt.Point, CurPnt.Northing.ToString(SfmPnt), CurPnt.Easting.ToString(SfmPnt), CurPnt.Elevation.ToString(SfmPnt), CurPnt.FullDescription), True)
        Next
      End If
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates points at left and right offsets from stations along the line between two picked
  ''' points. It repeats until the station prompt returns anything other than a value.
  ''' </summary>
  Public Sub Offset()
    'Offset Station and Elevation off of a Line
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'Find Starting Location.
      Dim PkBeg As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If PkBeg.ValPik = False Then GoTo SkpCmd
      Dim PkEnd As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", PkBeg.PntLoc)
      If PkEnd.ValPik = False Then GoTo SkpCmd
      Dim AzmVal As Double = SupGenMath.Azimuth(PkBeg.PntLoc, PkEnd.PntLoc)
      Dim SlpDis As Double = SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, True)
      Dim HozDis As Double = SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, False)
      Dim VerDis As Double = PkEnd.PntLoc.Z - PkBeg.PntLoc.Z
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "(" & PkBeg.PntNam & ">" & PkEnd.PntNam & ")  S:" & SlpDis.ToString("0.000") & "  H:" & HozDis.ToString("0.000") & "  V:" & VerDis.ToString("0.000"), True)

      Dim SurLst As New List(Of SurveyPoint)
      Dim UsrCan As Boolean = False
      SupExtEditor.DrawClear(SupExtEditor.ActEdt)
      Do
        'Get Horizontal Distance and Create Radial Line at That Station
        Dim StaOpt As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Horizontal Distance:")
        StaOpt.AllowNone = True
        StaOpt.UseBasePoint = True
        StaOpt.BasePoint = PkBeg.PntLoc
        Dim StaVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(StaOpt)
        If StaVal.Status <> PromptStatus.OK Then UsrCan = True : Continue Do

        ' The station point is the begin point moved the entered horizontal distance along the
        ' line's azimuth. AzmRad is the azimuth from the station back to the begin point, and
        ' adding 90 or 270 gives the two perpendicular directions.
        Dim NewBeg As Point3d = SupGenMath.PntPolar(PkBeg.PntLoc, AzmVal, StaVal.Value, Double.MinValue)
        SupExtEditor.GrDraw(PkBeg.PntLoc, NewBeg, -1, False)
        Dim AzmRad As Double = SupGenMath.Azimuth(NewBeg, PkBeg.PntLoc)
        SupExtEditor.GrMarker(NewBeg, -1)
        SupExtEditor.GrArrow(NewBeg, AzmRad + 90, -1)

        'Get Left Offset
        Dim LftOpz As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Left Offset:")
        LftOpz.AllowNone = True
        LftOpz.UseBasePoint = True
        LftOpz.BasePoint = NewBeg
        Dim LftVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(LftOpz)
        If LftVal.Status = PromptStatus.OK Then
          ' Offset points take the station point's Z. Pressing Enter at an offset prompt creates
          ' nothing on that side.
          Dim NewPnt As Point3d = SupGenMath.PntPolar(NewBeg, AzmRad + 90, LftVal.Value, Double.MinValue)
          Dim NewPar As New SurveyPoint()
          NewPar.Point = "<Auto>"
          NewPar.Northing = NewPnt.Y
          NewPar.Easting = NewPnt.X
          NewPar.Elevation = NewBeg.Z
          NewPar.RawDescription = ""
          SupExtEditor.DrawDot(SupExtEditor.ActEdt, NewPar.Location, 10)
          SurLst.Add(NewPar)
        End If

        SupExtEditor.GrMarker(NewBeg, -1)
        SupExtEditor.GrArrow(NewBeg, AzmRad + 90, -1)

        SupExtEditor.GrMarker(NewBeg, -1)
        SupExtEditor.GrArrow(NewBeg, AzmRad + 270, -1)

        'Get Right Offset
        Dim RitOpz As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Right Offset:")
        RitOpz.AllowNone = True
        RitOpz.UseBasePoint = True
        RitOpz.BasePoint = NewBeg
        Dim RitVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(RitOpz)
        If RitVal.Status = PromptStatus.OK Then
          Dim NewPnt As Point3d = SupGenMath.PntPolar(NewBeg, AzmRad + 270, RitVal.Value, Double.MinValue)
          Dim NewPar As New SurveyPoint()
          NewPar.Point = "<Auto>"
          NewPar.Northing = NewPnt.Y
          NewPar.Easting = NewPnt.X
          NewPar.Elevation = NewBeg.Z
          NewPar.RawDescription = ""
          SupExtEditor.DrawDot(SupExtEditor.ActEdt, NewPar.Location, 10)
          SurLst.Add(NewPar)
        End If
        SupExtEditor.GrMarker(NewBeg, -1)
        SupExtEditor.GrArrow(NewBeg, AzmRad + 270, -1)
        SupExtEditor.GrDraw(PkBeg.PntLoc, NewBeg, -1, False)
      Loop Until UsrCan = True
      SupExtEditor.DrawClear(SupExtEditor.ActEdt)

      If Points.Add(SurLst, True, "").Count < SurLst.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates points at stations along the line between two picked points, with elevation
  ''' interpolated from the two points' Z values.
  ''' </summary>
  Public Sub OnLine()
    'Create Points on a Line
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'Find Starting Location.

      Dim PkBeg As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If PkBeg.ValPik = False Then GoTo SkpCmd
      Dim PkEnd As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", PkBeg.PntLoc)
      If PkEnd.ValPik = False Then GoTo SkpCmd
      Dim AzmVal As Double = SupGenMath.Azimuth(PkBeg.PntLoc, PkEnd.PntLoc)
      Dim SlpDis As Double = SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, True)
      Dim HozDis As Double = SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, False)
      Dim VerDis As Double = PkEnd.PntLoc.Z - PkBeg.PntLoc.Z
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "(" & PkBeg.PntNam & ">" & PkEnd.PntNam & ")  S:" & SlpDis.ToString("0.000") & "  H:" & HozDis.ToString("0.000") & "  V:" & VerDis.ToString("0.000"), True)
      SupExtEditor.DrawLine(SupExtEditor.ActEdt, PkBeg.PntLoc, PkEnd.PntLoc, 7)
      SupExtEditor.DrawTriangle(SupExtEditor.ActEdt, PkBeg.PntLoc, 8)
      SupExtEditor.DrawArrow(SupExtEditor.ActEdt, PkEnd.PntLoc, AzmVal, 8)

      Dim SurLst As New List(Of SurveyPoint)
      Dim UsrCan As Boolean = False
      Do
        Dim StaOpt As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Horizontal Distance:")
        StaOpt.AllowNone = True
        StaOpt.UseBasePoint = True
        ' The distance prompt's base point is the begin point with Z set to 0.
        StaOpt.BasePoint = New Point3d(PkBeg.PntLoc.X, PkBeg.PntLoc.Y, 0)
        Dim StaVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(StaOpt)
        If StaVal.Status <> PromptStatus.OK Then UsrCan = True : Continue Do

        Dim NewPnt As Point3d = SupGenMath.PntPolar(PkBeg.PntLoc, AzmVal, StaVal.Value, Double.MinValue)
        Dim NewPar As New SurveyPoint()
        NewPar.Point = "<Auto>"
        NewPar.Northing = NewPnt.Y
        NewPar.Easting = NewPnt.X
        ' Elevation is the Z of the polar result plus the rise in proportion to the station. For
        ' example, a rise of 2.0 over horizontal 50 at station 25 adds 1.0.
        NewPar.Elevation = NewPnt.Z + (VerDis * (StaVal.Value / HozDis))
        NewPar.RawDescription = PkBeg.PntNam & ":" & PkEnd.PntNam & "@" & StaVal.Value.ToString("0.00")
        SupExtEditor.DrawDot(SupExtEditor.ActEdt, NewPar.Location, 8)
        SupExtEditor.ActEdt.UpdateScreen()
        SurLst.Add(NewPar)
      Loop Until UsrCan = True
      If Points.Add(SurLst, True, "").Count < SurLst.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
SkpCmd:
      MyTra.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates one point at the end pick. Its elevation rises from the begin point at the entered
  ''' percent slope over the horizontal distance between them.
  ''' </summary>
  Public Sub OnSlope()
    'Create Points and Elevations using Percent Slope and Projection
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'Find Starting Location.
      Dim PkBeg As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If PkBeg.ValPik = False Then GoTo SkpCmd
      Dim PkEnd As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", PkBeg.PntLoc)
      If PkEnd.ValPik = False Then GoTo SkpCmd
      SupExtEditor.DrawLine(SupExtEditor.ActEdt, PkBeg.PntLoc, PkEnd.PntLoc, 4)
      SupExtEditor.DrawArrow(SupExtEditor.ActEdt, SupExtPoint3d.HalfWayTo(PkBeg.PntLoc, PkEnd.PntLoc), SupGenMath.Azimuth(PkBeg.PntLoc, PkEnd.PntLoc), 7)
      SupExtEditor.DrawDot(SupExtEditor.ActEdt, PkEnd.PntLoc, 5)
      'Find Percent Slope and Create New Elevation.
      Dim DblDoub As PromptDoubleOptions
      DblDoub = New PromptDoubleOptions(vbCrLf & "DS> Percent Slope:")
      DblDoub.AllowZero = False
      DblDoub.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "PerSlp", 10.0)
      Dim DblVal As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblDoub)
      If DblVal.Status <> PromptStatus.OK Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PerSlp", DblVal.Value)
      Dim AcDbl As Double = SupGenMath.Distance(PkBeg.PntLoc, PkEnd.PntLoc, False)
      Dim NewPnt As New SurveyPoint
      NewPnt.Point = "<Auto>"
      NewPnt.Location = PkEnd.PntLoc
      ' For example, begin Z 100, horizontal 40 and slope 2.5 percent give 100 + 40*0.025 = 101.0.
      ' A negative percent lowers the elevation; zero is refused.
      SupExtPoint3d.SetElevAbsolute(NewPnt.Location, PkBeg.PntLoc.Z + (AcDbl * (DblVal.Value / 100)))
      Dim SurLst As New List(Of SurveyPoint)({NewPnt})
      If Points.Add(SurLst, True, "").Count < SurLst.Count Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
SkpCmd:
      MyTra.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Changes layer, rotation or scale of the block references that represent selected points. Each
  ''' point's object id is cast to BlockReference.
  ''' </summary>
  Public Sub Properties()
    'Drawing Properties of Points - Layer, Rotation, Scale.
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count <= 0 Then GoTo SkpCmd
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & SurLst.Count.ToString & ") Points Selected.", True)
      Dim KwoPrp As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Property Option:")
      KwoPrp.Keywords.Add("Layer")
      KwoPrp.Keywords.Add("Rotation")
      KwoPrp.Keywords.Add("Scale")
      KwoPrp.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "PrpOpt", "Rotation")
      Dim KwrPrp As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoPrp)
      If KwrPrp.Status <> PromptStatus.OK Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "PrpOpt", KwrPrp.StringResult)
      Select Case KwrPrp.StringResult
        Case "Layer"
          Dim DefLay As String = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "LayNam", "Points")
          Dim PmtLay As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> New Layer: ")
          PmtLay.DefaultValue = DefLay
          Dim PmrLay As PromptResult = SupExtEditor.ActEdt.GetString(PmtLay)
          If PmrLay.Status <> PromptStatus.OK Then GoTo SkpCmd
          SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "LayNam", PmrLay.StringResult)
          ' LayerAdd is called with -1 as its third argument, and every selected block is moved
          ' onto the layer id it returns.
          Dim RetOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, PmrLay.StringResult, -1)
          Dim CurOid As ObjectId
          For Each CurPnt As SurveyPoint In SurLst
            CurOid = CurPnt.ObjectId
            Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
            SurBlk.LayerId = RetOid
          Next

        Case "Rotation"
          Dim KwoMth As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Rotation Method:")
          KwoMth.Keywords.Add("Absolute")
          KwoMth.Keywords.Add("Linework")
          KwoMth.Keywords.Add("Relative")
          KwoMth.Keywords.Add("Twisthorz")
          KwoMth.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "RotOpt", "Absolute")
          Dim KwrMth As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoMth)
          If KwrMth.Status <> PromptStatus.OK Then GoTo SkpCmd
          SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotOpt", KwrMth.StringResult)
          Select Case KwrMth.StringResult
            Case "Absolute"
              Dim DefAbs As Double = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "RotAbs", 90.0)
              Dim PmtAbs As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Rotation (Azimuth)")
              PmtAbs.DefaultValue = DefAbs
              Dim PmrAbs As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PmtAbs)
              If PmrAbs.Status <> PromptStatus.OK Then GoTo SkpCmd
              ' The azimuth entered in degrees is converted to a math angle. Blocks already within
              ' 1e-4 of it are left unchanged. The rest rotate by the difference about their
              ' insertion point, so all end at the same rotation.
              Dim CurRot As Double = SupGenMath.Azimuth2Math(PmrAbs.Value)
              SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotAbs", PmrAbs.Value)
              Dim CurOid As ObjectId
              For Each CurPnt As SurveyPoint In SurLst
                CurOid = CurPnt.ObjectId
                Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
                If SupGenDouble.FuzzEqual(SurBlk.Rotation, CurRot, 1.0 / 10000) = False Then
                  Dim NewRot As Double = CurRot - SurBlk.Rotation
                  SurBlk.TransformBy(Matrix3d.Rotation(NewRot, New Vector3d(0, 0, 1), SurBlk.Position))
                End If
              Next


            Case "Linework"
              Dim LinSur As PromptEntityOptions = New PromptEntityOptions("" & vbLf & "DS> Select Linear Object: ")
              LinSur.SetRejectMessage("" & vbLf & "DS> Selection Error !")
              Dim LinRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(LinSur)
              If LinRes.Status <> PromptStatus.OK Then GoTo SkpCmd
              Dim CurOid As ObjectId = LinRes.ObjectId
              Dim NamCrv As Curve = TryCast(CurOid.GetObject(OpenMode.ForRead), Curve)
              For Each CurPnt As SurveyPoint In SurLst
                ' The curve's direction near each point, found with tolerance 0.01, sets the new
                ' rotation. A NaN result leaves that point unchanged.
                Dim CurAng As Double = SupExtCurve.DirectionAtPoint(NamCrv, CurPnt.Location, 0.01)
                If Double.IsNaN(CurAng) = False Then
                  CurOid = CurPnt.ObjectId
                  Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
                  Dim NewRot As Double = SupGenMath.Azimuth2Math(CurAng) - SurBlk.Rotation
                  SurBlk.TransformBy(Matrix3d.Rotation(NewRot, New Vector3d(0, 0, 1), SurBlk.Position))
                End If
              Next

            Case "Relative"
              Dim DoRel As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Rotation Angle")
              DoRel.AllowZero = False
              DoRel.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "RotRel", 90.0)
              Dim DrRel As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoRel)
              If DrRel.Status <> PromptStatus.OK Then GoTo SkpCmd
              SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotRel", DrRel.Value)
              Dim CurOid As ObjectId
              For Each CurPnt As SurveyPoint In SurLst
                CurOid = CurPnt.ObjectId
                Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
                ' The entered angle is converted to radians and passed through Inverted. The
                ' result is applied on top of the block's current rotation.
                Dim NewRot As Double = SupGenDouble.Inverted(SupGenMath.Deg2Rad(DrRel.Value))
                SurBlk.TransformBy(Matrix3d.Rotation(NewRot, New Vector3d(0, 0, 1), SurBlk.Position))
              Next

            Case "Twisthorz"

              Dim CurTwo As Double = CDbl(Bricscad.ApplicationServices.Application.GetSystemVariable("VIEWTWIST"))
              Dim CurOid As ObjectId
              For Each CurPnt As SurveyPoint In SurLst
                CurOid = CurPnt.ObjectId
                Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
                ' Rotating by minus the current rotation minus VIEWTWIST leaves every block at
                ' rotation -VIEWTWIST, whatever it started at.
                Dim NewRot As Double = (-SurBlk.Rotation) - CurTwo
                SurBlk.TransformBy(Matrix3d.Rotation(NewRot, New Vector3d(0, 0, 1), SurBlk.Position))
              Next
          End Select
        Case "Scale"
          Dim DblVal As PromptDoubleOptions
          DblVal = New PromptDoubleOptions(vbCrLf & "DS> Scale Factor:")
          DblVal.AllowZero = False
          DblVal.AllowNegative = False
          DblVal.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp", "SclFac", 0.5)
          Dim DblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblVal)
          If DblRes.Status <> PromptStatus.OK Then GoTo SkpCmd
          SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "SclFac", DblRes.Value)

          Dim CurOid As ObjectId
          For Each CurPnt As SurveyPoint In SurLst
            CurOid = CurPnt.ObjectId
            Dim SurBlk As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)
            ' Scaling is about the block's insertion point, so position stays and only size
            ' changes. Zero and negative factors are refused.
            SurBlk.TransformBy(Matrix3d.Scaling(DblRes.Value, SurBlk.Position))
          Next
      End Select
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Renumbers points in one of three ways, then writes the new number into each block's number
  ''' attributes. Database renumbers every point in the drawing from a start value. Increment shifts
  ''' the selected numbers, and Sequential numbers the selection from a start value.
  ''' </summary>
  Public Sub Renumber()
    'Renumber Selected Points
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      ' DrwNum is a snapshot of every number in the drawing, taken before any change. Increment
      ' and Sequential check new numbers against it, and it is not updated as points are renamed.
      Dim DrwPnt As List(Of SurveyPoint) = Points.GetAll
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      Dim DrwNum As New List(Of String)
      For Each CurPnt As SurveyPoint In DrwPnt
        DrwNum.Add(CurPnt.Point)
      Next

      Dim KwoRen As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Renumber Option ")
      KwoRen.Keywords.Add("Database")
      KwoRen.Keywords.Add("Increment")
      KwoRen.Keywords.Add("Sequential")
      KwoRen.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtRen", "DefOpt", "Database")
      Dim KwrRen As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoRen)
      If KwrRen.Status <> PromptStatus.OK Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", "PntEdtRen", "DefOpt", KwrRen.StringResult)
      Dim NewLst As New List(Of SurveyPoint)

      Select Case KwrRen.StringResult
        Case "Database"
          Dim PmtOpt As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Starting Number: ")
          PmtOpt.AllowZero = False
          PmtOpt.AllowNegative = False
          PmtOpt.DefaultValue = 1
          PmtOpt.UseDefaultValue = True
          Dim PmtRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(PmtOpt)
          If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd
          Dim RenNum As Integer = PmtRes.Value
          ' Database renumbering follows GetAll order and does not consult DrwNum, since every
          ' point receives a new number.
          For Each CurPnt As SurveyPoint In DrwPnt
            CurPnt.Point = RenNum.ToString
            NewLst.Add(CurPnt)
            RenNum += 1
          Next
        Case "Increment"
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
          Dim SelPnt As List(Of SurveyPoint) = Points.SelectPoints("")
          If SelPnt.Count <= 0 Then GoTo SkpCmd
          Dim PmtOpt As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Amount to add (- to subtract): ")
          PmtOpt.AllowZero = False
          PmtOpt.AllowNegative = True
          Dim PmtRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(PmtOpt)
          If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd
          Dim RenInc As Integer = PmtRes.Value
          If RenInc = 0 Then GoTo SkpCmd
          Dim ErrBln As Boolean = False
          For Each CurPnt As SurveyPoint In SelPnt
            ' The new number is the numeric value of the old one plus the increment. For example,
            ' select 10 and 11 with +1 in a drawing holding 10 and 11. 11 is in the snapshot, so
            ' point 10 is skipped and flagged, while 12 is free and 11 becomes 12.
            Dim NewNum As Integer = SupExtStrings.ToInteger(CurPnt.Point) + RenInc
            Dim NewStr As String = NewNum.ToString
            If DrwNum.Contains(NewStr) = False Then
              CurPnt.Point = NewStr
              NewLst.Add(CurPnt)
            Else
              ErrBln = True
            End If
          Next
          If ErrBln = True Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unable to renumber one or more points !!!", True)
          End If
        Case "Sequential"
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
          Dim SelPnt As List(Of SurveyPoint) = Points.SelectPoints("")
          If SelPnt.Count <= 0 Then GoTo SkpCmd
          Dim PmtOpt As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Starting Number: ")
          PmtOpt.AllowZero = False
          PmtOpt.AllowNegative = False
          PmtOpt.DefaultValue = 1
          PmtOpt.UseDefaultValue = True
          Dim PmtRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(PmtOpt)
          If PmtRes.Status <> PromptStatus.OK Then GoTo SkpCmd
          Dim RenNum As Integer = PmtRes.Value
          Dim ErrBln As Boolean = False
          For Each CurPnt As SurveyPoint In SelPnt
            Dim NewStr As String = RenNum.ToString
            ' A number present anywhere in the snapshot is skipped, but RenNum still advances, so
            ' later points keep their planned numbers.
            If DrwNum.Contains(NewStr) = False Then
              CurPnt.Point = NewStr
              NewLst.Add(CurPnt)
            Else
              ErrBln = True
            End If
            RenNum += 1
          Next
          If ErrBln = True Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unable to renumber one or more points !!!", True)
          End If
      End Select
      If NewLst.Count > 0 Then
        'Update Block Attributes
        Dim AttLst As New List(Of String)(MapDefault.PntAttNam.Split(New Char() {","c}))
        For Each CurPnt As SurveyPoint In NewLst
          Dim CurOid As ObjectId = CurPnt.ObjectId
          If CurOid.IsValid Then
            CurOid = CurPnt.ObjectId
            Dim BlkRef As BlockReference = CType(CurOid.GetObject(OpenMode.ForWrite), BlockReference)

            For Each AttOid As ObjectId In BlkRef.AttributeCollection
              Dim AttRef As AttributeReference = CType(AttOid.GetObject(OpenMode.ForWrite), AttributeReference)
              If AttLst.Contains(AttRef.Tag.ToUpper) = True Then AttRef.TextString = CurPnt.Point
            Next
          End If
        Next
      End If
SkpCmd:
      MyTra.Commit()
    End Using

  End Sub

  ''' <summary>
  ''' Rotates the blocks of selected points. The rotation is either a relative angle added to the
  ''' current one, or the direction of nearby geometry plus that angle.
  ''' </summary>
  Public Sub Rotate()
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim CmdSfx As String = "PntEdtRot"

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points ...", True)
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count <= 0 Then GoTo SkpCmd
      'Set Snap Rotate to Geometry Yes/No
      Dim KwoSnp As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Snap Rotate To Geometry:")
      KwoSnp.Keywords.Add("Yes")
      KwoSnp.Keywords.Add("No")
      KwoSnp.AllowNone = True
      KwoSnp.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "SnpGeo", "No")
      Dim KwrSnp As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoSnp)
      If KwrSnp.Status <> PromptStatus.OK Then GoTo SkpCmd

      Dim DoRot As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Relative Rotation Angle:")
      DoRot.DefaultValue = 0

      Dim DrRot As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DoRot)
      If DrRot.Status <> PromptStatus.OK Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "SnpGeo", KwrSnp.StringResult)
      For Each CurPnt As SurveyPoint In SurLst
        Dim SurEnt As Entity = CType(CurPnt.ObjectId.GetObject(OpenMode.ForWrite), Entity)
        If KwrSnp.StringResult = "Yes" Then
          ' With snapping, a nearest snap from the point's location finds geometry, and an
          ' endpoint snap from there finds a segment end. The angle between the two, plus the
          ' relative angle, is treated as degrees and becomes the rotation.
          Dim PntOne As Point3d = SupExtEditor.ActEdt.Snap("_NEA", CurPnt.Location)
          Dim PntTwo As Point3d = SupExtEditor.ActEdt.Snap("_END", PntOne)
          Dim PntRot As Double = SupGenMath.AngleMath(PntOne, PntTwo)
          PntRot += DrRot.Value
          Points.SetRotation(CurPnt, SupGenDouble.ToRadians(PntRot))
        Else
          ' Without snapping, the entered degrees are converted to radians and added to the
          ' block's current rotation.
          Points.SetRotation(CurPnt, CType(SurEnt, BlockReference).Rotation + SupGenDouble.ToRadians(DrRot.Value))
        End If
      Next
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Scales each point's horizontal distance from a base point, and optionally its vertical one.
  ''' Selection and all prompts happen before the transaction opens.
  ''' </summary>
  Public Sub Scale()
    'Scale the northing and easting of selected points relative to a base point.
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
    If SurLst.Count <= 0 Then Exit Sub

    Dim PmtOpt As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Base Point:")
    PmtOpt.AllowArbitraryInput = True
    Dim PmtRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PmtOpt)
    If PmtRes.Status <> PromptStatus.OK Then Exit Sub
    Dim DblOpt As PromptDoubleOptions
    DblOpt = New PromptDoubleOptions(vbCrLf & "DS> Scale Factor:")
    DblOpt.AllowZero = False
    DblOpt.AllowNegative = False
    DblOpt.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtScl", "SclFac", 3.2808)
    Dim DblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpt)
    If DblRes.Status <> PromptStatus.OK Then Exit Sub
    Dim KwOpt As PromptKeywordOptions
    KwOpt = New PromptKeywordOptions(vbCrLf & "DS> Scale Elevations")
    KwOpt.Keywords.Add("Yes")
    KwOpt.Keywords.Add("No")
    KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtScl", "SclElv", "No")
    Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
    If KwRes.Status <> PromptStatus.OK Then Exit Sub
    Dim BasPnt As Point3d = PmtRes.Value
    Dim MthVal As Double = DblRes.Value
    Dim ZedChk As String = KwRes.StringResult
    SupExtRegistry.RegPutValue("MapWorks", "PntEdtScl", "SclElv", ZedChk)
    SupExtRegistry.RegPutValue("MapWorks", "PntEdtScl", "SclFac", MthVal)

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      For Each CurPnt As SurveyPoint In SurLst
        ' Each coordinate moves to base + (value - base) * factor. For example, base northing
        ' 1000, point 1100 and factor 2 give 1000 + 100*2 = 1200. A point at the base stays put.
        CurPnt.Northing = BasPnt.Y + ((CurPnt.Northing - BasPnt.Y) * MthVal)
        CurPnt.Easting = BasPnt.X + ((CurPnt.Easting - BasPnt.X) * MthVal)
        If ZedChk.ToUpper = "YES" Then
          CurPnt.Elevation = BasPnt.Z + ((CurPnt.Elevation - BasPnt.Z) * MthVal)
        End If
      Next
      ' Points.Update writes the whole changed list back in one call.
      Points.Update(SurLst)
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Builds a selection of point blocks by one of six criteria and makes it the editor's implied
  ''' selection, so a following command can act on it.
  ''' </summary>
  Public Sub Selects()
    'Select Points from Drawing - Various Methods
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      Dim DrwPnt As List(Of SurveyPoint) = Points.GetAll
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      If DrwPnt.Count <= 0 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Points Found !!!", True)
        GoTo SkpCmd
      End If

      Dim ObjLst As New List(Of ObjectId)
      Dim KwoSel As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option ")
      KwoSel.Keywords.Add("Duplicate")
      KwoSel.Keywords.Add("Number")
      KwoSel.Keywords.Add("Rawdesc")
      KwoSel.Keywords.Add("Fulldesc")
      KwoSel.Keywords.Add("Elevation")
      KwoSel.Keywords.Add("Surface")
      KwoSel.AllowNone = False
      KwoSel.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntInqSel", "DefMth", "Number")
      Dim KwrSel As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoSel)
      If KwrSel.Status <> PromptStatus.OK Then GoTo SelEnd
      SupExtRegistry.RegPutValue("MapWorks", "PntInqSel", "DefMth", KwrSel.StringResult)

      Select Case KwrSel.StringResult
        Case "Duplicate"
          Dim DupLst As New List(Of String)
          Dim MyDoc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
          Dim MyDbs As Database = MyDoc.Database
          ' Duplicate compares every point with every other, so the work grows with the square of
          ' the count. Names compare upper-case, and each duplicated name is reported once. Both
          ' members of each pair are added to the selection, with a line drawn between them.
          For Each PntOne As SurveyPoint In DrwPnt
            'Skip Point Over Previously Processed Numbers
            If DupLst.Contains(PntOne.Point.ToUpper) Then Continue For
            For Each PntTwo As SurveyPoint In DrwPnt
              If PntOne.ObjectId <> PntTwo.ObjectId Then   'Skip Self Comparisons
                If PntOne.Point.ToUpper = PntTwo.Point.ToUpper Then
                  SupExtEditor.GrDraw(PntOne.Location, PntTwo.Location, 1, True)
                  If Not DupLst.Contains(PntOne.Point) Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Point Number [" & PntOne.Point & "] Appears Duplicated !!!", True)
                    DupLst.Add(PntOne.Point.ToUpper)
                    If ObjLst.Contains(PntOne.ObjectId) = False Then ObjLst.Add(PntOne.ObjectId)
                  End If
                  If ObjLst.Contains(PntTwo.ObjectId) = False Then ObjLst.Add(PntTwo.ObjectId)
                End If
              End If
            Next
          Next
        Case "Number"
          Dim StgBeg As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Begin Number: ")
          Dim StrBeg As PromptResult = SupExtEditor.ActEdt.GetString(StgBeg)
          If StrBeg.Status <> PromptStatus.OK Then GoTo SelEnd
          Dim StgEnd As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Ending Number: ")
          Dim StrEnd As PromptResult = SupExtEditor.ActEdt.GetString(StgEnd)
          If StrEnd.Status <> PromptStatus.OK Then GoTo SelEnd
          For Each CurPnt As SurveyPoint In DrwPnt
            ' Only numeric point names are compared, inclusively against the begin and end values
            ' converted with ToInteger.
            If IsNumeric(CurPnt.Point) = True Then
              If SupExtStrings.ToInteger(CurPnt.Point) >= SupExtStrings.ToInteger(StrBeg.StringResult) Then
                If SupExtStrings.ToInteger(CurPnt.Point) <= SupExtStrings.ToInteger(StrEnd.StringResult) Then
                  ObjLst.Add(CurPnt.ObjectId)
                End If
              End If
            End If
          Next

        Case "Rawdesc"
          Dim StgMtc As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Raw Description Match: ")
          Dim StrMtc As PromptResult = SupExtEditor.ActEdt.GetString(StgMtc)
          If StrMtc.Status <> PromptStatus.OK Then GoTo SelEnd
          For Each CurPnt As SurveyPoint In DrwPnt
            ' Like is the VB pattern operator, so "*CURB*" matches any description containing
            ' CURB.
            If CurPnt.RawDescription Like StrMtc.StringResult Then ObjLst.Add(CurPnt.ObjectId)
          Next

        Case "Fulldesc"
          Dim StgMtc As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Full Description Match: ")
          Dim StrMtc As PromptResult = SupExtEditor.ActEdt.GetString(StgMtc)
          If StrMtc.Status <> PromptStatus.OK Then GoTo SelEnd
          For Each CurPnt As SurveyPoint In DrwPnt
            If CurPnt.FullDescription Like StrMtc.StringResult Then ObjLst.Add(CurPnt.ObjectId)
          Next

        Case "Elevation"
          Dim MinFil As Double
          Dim MaxFil As Double
          Dim DobFil As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Minimum Elevation:")
          ' The defaults are the extreme doubles, so pressing Enter at a prompt leaves that side
          ' unbounded.
          DobFil.DefaultValue = Double.MinValue
          Dim DblFil As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DobFil)
          If DblFil.Status <> PromptStatus.OK Then GoTo SelEnd
          MinFil = DblFil.Value
          Dim DobFial As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Maximum Elevation:")
          DobFial.DefaultValue = Double.MaxValue
          Dim DblFial As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DobFial)
          If DblFial.Status <> PromptStatus.OK Then GoTo SelEnd
          MaxFil = DblFial.Value
          For Each CurPnt As SurveyPoint In DrwPnt
            If CurPnt.Elevation >= MinFil Then
              If CurPnt.Elevation <= MaxFil Then
                ObjLst.Add(CurPnt.ObjectId)
              End If
            End If
          Next

        Case "Surface"
          Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
          If SurInf.ValRes = True Then
            Dim KwoAbv As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Select:")
            KwoAbv.Keywords.Add("Above")
            KwoAbv.Keywords.Add("Below")
            KwoAbv.Keywords.Add("Equal")
            KwoAbv.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntInqSel", "SurMth", "Above")
            Dim KwrAbv As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoAbv)
            If KwrAbv.Status <> PromptStatus.OK Then GoTo SelEnd
            SupExtRegistry.RegPutValue("MapWorks", "PntInqSel", "SurMth", KwrAbv.StringResult)
            For Each CurPnt As SurveyPoint In DrwPnt
              Dim SelFnd As Boolean = False
              Dim SurElv As Double = Surfaces.ElevAtPoint(CurPnt.Location, SurInf.SurNam)
              ' A surface elevation of -9999 or below counts as no value at that location, and
              ' that point is not selected.
              If SurElv > -9999 Then
                Select Case KwrAbv.StringResult
                  Case "Above" : SelFnd = (CurPnt.Elevation > SurElv)
                  Case "Below" : SelFnd = (CurPnt.Elevation < SurElv)
                  ' Equal allows a 0.001 tolerance between point and surface elevation.
                  Case "Equal" : SelFnd = (SupGenDouble.FuzzEqual(SurElv, CurPnt.Elevation, 0.001))
                End Select
              End If
              If SelFnd = True Then ObjLst.Add(CurPnt.ObjectId)
            Next
          End If
      End Select

SelEnd:
      ' SetImpliedSelection followed by SelectImplied highlights the points. The count is echoed
      ' even when it is zero.
      If ObjLst.Count > 0 Then
        SupExtEditor.ActEdt.SetImpliedSelection(ObjLst.ToArray)
        SupExtEditor.ActEdt.SelectImplied()
        SupExtEditor.ActEdt.UpdateScreen()
        SupGenSystem.DoEvents()
      End If
      SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Total of [{0}] Points Found/Selected.", ObjLst.Count), True)
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Prompts with the current next number as default and stores the entered positive value as the
  ''' next number to hand out.
  ''' </summary>
  Public Sub SetNext()
    'Set Next Available Point Number
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim PmtOpt As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf & "DS> Set Number: ")
      PmtOpt.AllowZero = False
      PmtOpt.AllowNegative = False
      PmtOpt.DefaultValue = Points.GetNext
      PmtOpt.UseDefaultValue = True
      Dim PmtRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(PmtOpt)
      If PmtRes.Status = PromptStatus.OK Then
        Points.SetNext(PmtRes.Value)
      End If
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Builds a closed 3D polyline around the selected points with the Graham or Jarvis hull routine.
  ''' </summary>
  Public Sub Shrink()
    'Computes Outer Hull of Selected Points
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim CurRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

      'Get the selection of points
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count <= 0 Then GoTo SkpCmd

      Dim KwoMth As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Method ")
      KwoMth.Keywords.Add("Graham")
      KwoMth.Keywords.Add("Jarvis")
      KwoMth.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntDrwWrp", "ConMth", "Graham")
      Dim KwrMth As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwoMth)
      If KwrMth.Status <> PromptStatus.OK Then GoTo SkpCmd
      SupExtRegistry.RegPutValue("MapWorks", "PntDrwWrp", "ConMth", KwrMth.StringResult)

      Dim StpTim As DateTime = Now
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Selected Points ... ", False)
      SupGenSystem.DoEvents()
      Dim LocLst As List(Of Point3d) = PointList.Locations(SurLst)
      Dim OutLst As New List(Of Point3d)

      If KwrMth.StringResult = "Graham" Then
        OutLst = SupExtPoint3d.HullGraham(LocLst)
      ElseIf KwrMth.StringResult = "Jarvis" Then
        OutLst = SupExtPoint3d.HullJarvis(LocLst)
      End If
      ' At least two hull points are needed. The polyline takes database defaults before it is
      ' appended to model space and registered with the transaction.
      If OutLst.Count >= 2 Then
        Using MyPly As New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(OutLst), True)
          MyPly.SetDatabaseDefaults()
          CurRec.AppendEntity(MyPly)
          MyTra.AddNewlyCreatedDBObject(MyPly, True)
        End Using
      End If
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Selected Points ... " & Now.Subtract(StpTim).TotalSeconds.ToString("0.000 Seconds"), True)
      SupGenSystem.DoEvents()

SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Moves selected points horizontally onto geometry while keeping each point's elevation. The
  ''' target is the closest point on a picked curve, an object snap at each point, or the nearest
  ''' section sample line within a distance tolerance.
  ''' </summary>
  Public Sub Snap()
    'Snap Selected Points to Selected Object
    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim CmdSfx As String = "PntEdtSnp"
    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      Dim SurLst As List(Of SurveyPoint) = Points.SelectPoints("")
      If SurLst.Count <= 0 Then GoTo SkpCmd
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & SurLst.Count.ToString & ") Points Selected.", True)

      Dim KwOpt As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Method ")
      KwOpt.Keywords.Add("Line")
      KwOpt.Keywords.Add("Osnap")
      KwOpt.Keywords.Add("Samples")
      KwOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "SnpMth", "Line")
      Dim KwRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(KwOpt)
      If KwRes.Status <> PromptStatus.OK Then GoTo SkpCmd
      Dim NewSur As New List(Of SurveyPoint)
      SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "SnpMth", KwRes.StringResult)

      Select Case KwRes.StringResult
        Case "Line"
          Dim LinSur As PromptEntityOptions = New PromptEntityOptions("" & vbLf & "DS> Select Linear Object: ")
          LinSur.SetRejectMessage("" & vbLf & "DS> Selection Error !")
          Dim LinRes As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(LinSur)
          If LinRes.Status <> PromptStatus.OK Then GoTo SnpEnd
          Dim CurOid As ObjectId = LinRes.ObjectId
          Dim LinObj As Curve = TryCast(CurOid.GetObject(OpenMode.ForRead), Curve)
          If LinObj IsNot Nothing Then
            For Each CurPnt As SurveyPoint In SurLst
              ' The second argument, True, extends the curve, so points beyond its ends land on
              ' the extension.
              Dim ClsPnt As Point3d = LinObj.GetClosestPointTo(CurPnt.Location, True)
              CurPnt.Location = New Point3d(ClsPnt.X, ClsPnt.Y, CurPnt.Elevation)
              NewSur.Add(CurPnt)
            Next
          Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Linear Object > Curve Error !!!", True)
          End If

        Case "Osnap"
          For Each CurPnt As SurveyPoint In SurLst
            ' GetOsnap is called with True here, unlike Elevation's Objects method. Points without
            ' a valid snap are left out of the move.
            Dim OscPts As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, CurPnt.Location, "", True)
            If SupExtPoint3d.IsValid(OscPts) = True Then
              CurPnt.Location = New Point3d(OscPts.X, OscPts.Y, CurPnt.Elevation)
              NewSur.Add(CurPnt)
            End If
          Next

        Case "Samples"
          Dim SamAlg As Alignments.AlignInfo = Alignments.SelectAlignment()
          If SamAlg.HorOid.IsValid = True Then
            Dim PrfNam As String = ComSections.ChooseSeriesName(SamAlg.HorOid)
            If SupExtStrings.IsValid(PrfNam) = True Then
              Dim PmtOpt As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Distance Tolerance:")
              PmtOpt.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", CmdSfx, "DisTol", 1.0)
              Dim PmtRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(PmtOpt)
              If PmtRes.Status = PromptStatus.OK Then
                SupExtRegistry.RegPutValue("MapWorks", CmdSfx, "DisTol", PmtRes.Value)
                Dim SamLst As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(SamAlg.HorOid, PrfNam, False)
                If SamLst.Count > 0 Then
                  For Each KeyVal As KeyValuePair(Of Double, ObjectId) In SamLst
                    Dim PlyLst As List(Of Point3d) = ComSections.GetSamplePoints(KeyVal.Value, False)
                    ' Each sample becomes a 2D segment from its first to its last point, and
                    ' points within tolerance of the segment move onto it. A point near several
                    ' samples is moved once per match and appears in NewSur each time.
                    Using MySeg As New LineSegment2d(SupExtPoint3d.To2D(SupExtPoint3d.First(PlyLst)), SupExtPoint3d.To2D(SupExtPoint3d.Last(PlyLst)))
                      For Each CurPnt As SurveyPoint In SurLst
                        Using PtoCrv As PointOnCurve2d = MySeg.GetClosestPointTo(SupExtPoint3d.To2D(CurPnt.Location))
                          If SupGenMath.Distance(CurPnt.Location, SupExtPoint2d.To3D(PtoCrv.Point), False) <= PmtRes.Value Then
                            CurPnt.Location = New Point3d(PtoCrv.Point.X, PtoCrv.Point.Y, CurPnt.Elevation)
                            NewSur.Add(CurPnt)
                          End If
                        End Using
                      Next
                    End Using
                  Next
                Else
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Sample Objects Found !!!", True)
                End If
              End If
            End If
          End If

      End Select

SnpEnd:
      ' All moved points are relocated in one call. A jump to SnpEnd arrives here with whatever
      ' NewSur holds at that moment.
      If Points.Relocate(NewSur) = False Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> One or more points were not moved !!!", True)
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Converts a station and offset on a selected alignment to a coordinate and types it into the
  ''' command line, so it can answer a point prompt of a running command.
  ''' </summary>
  Public Sub StaOffset(ByVal NumDim As Short)
    'Pick Point in Drawing to Xfer to the Command Line
    Dim AliInf As Alignments.AlignInfo = Alignments.SelectAlignment()
    If AliInf.HorOid.IsValid = True Then
      Dim StaPmt As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Station:")
      Dim StaPmr As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(StaPmt)
      If StaPmr.Status = PromptStatus.OK Then
        Dim OfsPmt As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Offset:")
        Dim OfsPmr As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(OfsPmt)
        If OfsPmr.Status = PromptStatus.OK Then
          Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
            Dim NorVal, EasVal As Double
            ' The string is the easting, a comma, then the northing,
            ' plus ",0.00" for three dimensions. The trailing carriage return ends the input.
            If Alignments.PointLocation(AliInf.HorOid, StaPmr.Value, OfsPmr.Value, NorVal, EasVal) = True Then
              Dim CurVal As String = ""
              ' Invariant culture keeps the decimal separator a period whatever the locale, so it
              ' cannot be confused with the comma between coordinates.
              CurVal &= EasVal.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & NorVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
              CurVal &= IIf(NumDim = 3, ",0.00", "")
              CurVal &= vbCr
              SupExtEditor.SendCommand(SupExtEditor.ActEdt, CurVal, False, True, True)
            End If
            MyTra.Commit()
          End Using
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reports which point numbers are in use and which are free, based on the range of the "_All
  ''' Points" group.
  ''' </summary>
  Public Sub Status()
    'Tell User Used and Unused (Free) Points

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim UsdVal As String = "(No Points)"
    Dim FreVal As String = "(All Points)"

    Dim NamStr As String = String.Empty

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      NamStr = Points.GroupRange("_All Points")
      MyTra.Commit()
    End Using


    If SupExtStrings.IsValid(NamStr) Then
      ' The last range entry is taken as the highest used number. Every number from 1 to it starts
      ' in DrwLst as text, and each used number is removed, leaving the gaps. For example, used
      ' "1-3,5" leaves "4", so Free shows "4,6-2147483647"; with no gaps only "6-2147483647"
      ' remains.
      Dim RngLst As List(Of String) = Points.RangeList(NamStr)
      Dim PntMax As Integer = CInt(RngLst(RngLst.Count - 1))
      Dim DrwLst As New List(Of String)(PntMax)
      For Indy As Integer = 1 To PntMax
        DrwLst.Add(Indy)
      Next
      For Each ValStr As String In RngLst
        DrwLst.Remove(SupExtStrings.ToInteger(ValStr))
      Next
      UsdVal = NamStr
      FreVal = CStr(IIf(DrwLst.Count > 0, Points.RangeString(DrwLst) & ",", ""))
      FreVal &= Format(PntMax + 1) & "-" & Int32.MaxValue.ToString
      If DrwLst.Count = 0 Then FreVal = FreVal.Replace(",", "")
    End If

    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Used: " & UsdVal, True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Free: " & FreVal, True)
  End Sub

  ''' <summary>
  ''' Sends the coordinates of the listed point numbers to the command line as X,Y,Z text, one line
  ''' per point, to answer point prompts of a running command. When NumDim is not 3, Z is sent as
  ''' 0.00.
  ''' </summary>
  Public Sub TransCmd(ByVal NumDim As Integer)
    'Send real world Coordinates back to a command processor.

    Dim PmtObj As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point Number(s):")
    Dim PmtRes As PromptResult = SupExtEditor.ActEdt.GetString(PmtObj)
    If PmtRes.Status <> PromptStatus.OK Then Exit Sub

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim DirLst As List(Of SurveyPoint) = Points.GetList(Points.RangeList(PmtRes.StringResult))
      If DirLst.Count > 0 Then
        ' The editor window is activated first, so the sent text goes to it.
        AppActivate(SupExtEditor.Caption(SupExtEditor.ActEdt))
        For Each CurPnt As SurveyPoint In DirLst
          Dim CurVal As String = ""
          CurVal &= CurPnt.Location.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
          CurVal &= CurPnt.Location.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
          CurVal &= IIf(NumDim = 3, CurPnt.Location.Z.ToString(System.Globalization.CultureInfo.InvariantCulture), "0.00")
          CurVal &= vbLf
          SupExtEditor.SendCommand(SupExtEditor.ActEdt, CurVal, False, True, False)
        Next
      End If
      MyTra.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Repeatedly zooms to points named at the prompt until an empty answer or a cancel. "*" zooms to
  ''' the extents of all points, with a 0.05 margin.
  ''' </summary>
  Public Sub ZoomTo()
    'Zoom to Specific Point Location

    SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

    Using MyTra As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      Dim DrwPnt As List(Of SurveyPoint) = Points.GetAll
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      If DrwPnt.Count <= 0 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Points Found in Drawing !!!", True)
        GoTo SkpCmd
      End If

      Dim UsrCan As Boolean = False
      Do Until UsrCan = True
        Dim StgOpt As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Point ID: ")
        Dim StgRes As PromptResult = SupExtEditor.ActEdt.GetString(StgOpt)
        If StgRes.Status = PromptStatus.OK Then
          If StgRes.StringResult.Length <= 0 Then
            UsrCan = True
          ElseIf StgRes.StringResult = "*" Then
            'Zoom to Extents of All Points in Point Database
            Dim CurExt As New Extents3d(DrwPnt(0).Location, DrwPnt(0).Location)
            For Each CurPnt As SurveyPoint In DrwPnt
              CurExt.AddPoint(CurPnt.Location)
            Next
            SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, CurExt.MinPoint, CurExt.MaxPoint, 0.05F)
          Else
            Dim PntPar As New SurveyPoint()
            For Each CurPnt As SurveyPoint In DrwPnt
              ' The name match is exact and case-sensitive, and the first match wins.
              If CurPnt.Point.Equals(StgRes.StringResult) Then
                PntPar = CurPnt
                Exit For
              End If
            Next
            If PntPar.IsValid = True Then
              ' Passing VIEWSIZE keeps the current view height, so only the view centre changes.
              SupExtEditor.ZoomCenter(SupExtEditor.ActEdt, PntPar.Location, CDbl(Bricscad.ApplicationServices.Application.GetSystemVariable("VIEWSIZE")))
              SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("Point {0}  N:{1}  E:{2}  Z:{3}  D:{4}", PntPar.Point, PntPar.Northing, PntPar.Easting, PntPar.Elevation, PntPar.RawDescription), True)
            Else
              SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Point (" & StgRes.StringResult & ") Not Found !!!", True)
            End If
          End If
        Else
          UsrCan = True
        End If
      Loop
SkpCmd:
      MyTra.Commit()
    End Using
  End Sub

#End Region

#Region "Functions"
  ''' <summary>
  ''' Sort comparison for Duplicates. Records order by key string, and records with equal keys by
  ''' the numeric value of their point number, lower first. For example, the same key with numbers
  ''' "12" and "7" returns 1, putting 7 first so it is the one kept.
  ''' </summary>
  Private Function DupRecComp(ByVal RecOne As DupRecType, ByVal RecTwo As DupRecType) As Integer
    'Handle Same Point Numbers - lower wins
    If RecOne.KeyStr = RecTwo.KeyStr Then
      If SupExtStrings.ToInteger(RecOne.PntNam) > SupExtStrings.ToInteger(RecTwo.PntNam) Then Return 1
      If SupExtStrings.ToInteger(RecOne.PntNam) < SupExtStrings.ToInteger(RecTwo.PntNam) Then Return -1
      Return 0
    End If
    If RecOne.KeyStr > RecTwo.KeyStr Then Return 1
    If RecOne.KeyStr < RecTwo.KeyStr Then Return -1
    Return 0
  End Function

  ''' <summary>
  ''' Prints how two points relate. The lines cover bearing and azimuth, horizontal and slope
  ''' distance, coordinate differences, and slope as percent, degrees and horizontal-to-vertical
  ''' ratio.
  ''' </summary>
  Private Sub InverseMiddle(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d)
    'Queries and Prints Middle of Two Points in Inverse

    Dim AziVal As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
    Dim HozDis As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
    Dim SlpDis As Double = SupGenMath.Distance(BegPnt, EndPnt, True)
    Dim VerDis As Double = EndPnt.Z - BegPnt.Z
    Dim HorLen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
    ' For example, horizontal 50 with rise 2 gives 4 percent, atan(0.04) = 2.2906 degrees and
    ' ratio 25:1. A zero horizontal distance reports 0 percent and 0 degrees, and a zero rise
    ' reports ratio 0.
    Dim CurPct As Double = CDbl(IIf(HorLen > 0, ((VerDis / HorLen) * 100), 0))
    Dim CurDeg As Double = CDbl(IIf(HorLen > 0, SupGenConvert.Rad2Deg(Math.Atan(VerDis / HorLen)), 0))
    Dim CurRat As Double = CDbl(IIf(VerDis <> 0, Math.Abs(HorLen) / Math.Abs(VerDis), 0))

    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  BR:{0:F4}  HD:{1:F4}", SupGenFormat.FmtBearing(AziVal, 0, 0), HozDis), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  AZ:{0:F4}  SD:{1:F4}", SupGenFormat.FmtDmsAng(AziVal, 0), SlpDis), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  DX:{0:F4}  DY:{1:F4}  DZ:{2:F4}", EndPnt.X - BegPnt.X, EndPnt.Y - BegPnt.Y, EndPnt.Z - BegPnt.Z), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  SL:{0:F4}%, {1:F4}°, {2:F4}:1", CurPct, CurDeg, CurRat), True)
  End Sub

  ''' <summary>
  ''' Prints a point name with northing (Y), easting (X) and Z, each to four decimals.
  ''' </summary>
  Private Sub InversePoint(ByVal PntNam As String, ByVal PntLoc As Point3d)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("{0}  N:{1:F4}  E:{2:F4}  Z:{3:F4}", PntNam, PntLoc.Y, PntLoc.X, PntLoc.Z), True)
  End Sub

#End Region

End Module
