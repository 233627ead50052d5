' Interactive survey-point commands for a Bricscad drawing. Each public Sub prompts through
' SupExtEditor.ActEdt and works either on SurveyPoint records from the Points module or on picked
' entities, making its changes inside a transaction on SupExtDatabase.ActDbs that it commits
' before it returns. Most prompt defaults come from SupExtRegistry.RegGetValue, and the accepted
' answer is written back with RegPutValue under the same keys, so the next run offers it again.
' New points go through Points.Add. Edits go through Points.Relocate, SetElevation, SetRotation or
' Update, or straight through the point's block reference. The private region holds the
' duplicate-key record, its comparer and the two inverse report helpers.
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Public Module PntCmdUtils

  ''' <summary>
  ''' Edits one attribute picked inside a block. GetNestedEntity lets the pick reach an
  ''' AttributeReference owned by a block reference. Any other picked entity falls through with no
  ''' change, though the transaction still commits. The chosen keyword decides which single property
  ''' changes, and it is stored before the edit runs, so it becomes the next default even if a
  ''' follow-up prompt is cancelled.
  ''' </summary>
  Public Sub Attribute()
    ' Every command starts by calling SetCommandHelp with an empty string on the active editor.
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim ENToptions As New PromptNestedEntityOptions(vbCrLf + "Select Attribute:")
    Dim ENTresult As PromptEntityResult
    ENTresult = SupExtEditor.ActEdt.GetNestedEntity(ENToptions)
    If ENTresult.Status = PromptStatus.OK Then
      Dim ENTobjid As ObjectId = ENTresult.ObjectId
      Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        ' The entity is opened ForWrite because the keyword branches below change the attribute in
        ' place.
        Dim ACTEnti As Entity = CType(ENTobjid.GetObject(OpenMode.ForWrite), Entity)
        'Check Selection Accordingly
        If TypeOf (ACTEnti) Is AttributeReference Then
          Dim ACTAttr As AttributeReference = CType(ACTEnti, AttributeReference)
          Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Option:")
          KYWoptions.Keywords.Add("Erase")
          KYWoptions.Keywords.Add("Flip")
          KYWoptions.Keywords.Add("Lock")
          KYWoptions.Keywords.Add("Position")
          KYWoptions.Keywords.Add("Rotation")
          KYWoptions.Keywords.Add("Text")
          KYWoptions.Keywords.Add("Unlock")
          KYWoptions.Keywords.Add("Width")
          ' AllowNone lets Enter through the prompt, but only a status of OK goes on to the edit.
          KYWoptions.AllowNone = True
          ' The last keyword used is offered as the default, with Position as the fallback.
          KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtAtt",
                                                                   "MthOpt", "Position")
          Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
          If KYWresult.Status = PromptStatus.OK Then
            'Manage Registry
            Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtAtt", "MthOpt",
                                            KYWresult.StringResult)
            'Process Selection
            Select Case KYWresult.StringResult
              Case "Erase"
                ACTAttr.Erase()
              Case "Flip"
                ' Flip turns the attribute 180 degrees (Math.PI) about the Z axis through the
                ' centre of its own geometric extents. The text therefore turns over in place
                ' instead of swinging around its insertion point.
                ACTAttr.TransformBy(Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1),
                                                      SupExtExtents3d.Center(ACTAttr.GeometricExtents)))
              Case "Lock"
                ' Lock and Unlock only toggle LockPositionInBlock; no geometry moves.
                ACTAttr.LockPositionInBlock = True
              Case "Position"
                Dim PNToptions As New PromptPointOptions(vbCrLf & "DS> New Point:")
                ' The rubber band starts at the attribute's current position, so the user sees the
                ' move as it is made.
                PNToptions.UseBasePoint = True
                PNToptions.BasePoint = ACTAttr.Position
                Dim PNTresult As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PNToptions)
                If PNTresult.Status = PromptStatus.OK Then
                  ' The vector from the current position to the picked point is applied as a
                  ' displacement, so the attribute lands exactly on the pick. For example, a move
                  ' from (10,5) to (14,8) shifts it by (4,3).
                  Dim ACTVect As Vector3d = ACTAttr.Position.GetVectorTo(PNTresult.Value)
                  ACTAttr.TransformBy(Matrix3d.Displacement(ACTVect))
                End If
              Case "Rotation"
                Dim PNToptions As New PromptPointOptions(vbCrLf & "DS> Rotation Point:")
                PNToptions.UseBasePoint = True
                PNToptions.BasePoint = ACTAttr.Position
                Dim PNTresult As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PNToptions)
                If PNTresult.Status = PromptStatus.OK Then
                  ' The picked point fixes the target direction. The azimuth from the attribute to
                  ' the pick is converted by Azimuth2Math, and subtracting the current Rotation
                  ' leaves only the turn still needed. With a current rotation of 0.5 and a target
                  ' of 1.2, the transform turns by 0.7, so the result equals the target instead of
                  ' adding to the old angle.
                  Dim ACTZim As Double = SupGenMath.Azimuth(ACTAttr.Position, PNTresult.Value)
                  Dim ACTDzm As Double = SupGenMath.Azimuth2Math(ACTZim)
                  Dim ACTRot As Double = ACTDzm - ACTAttr.Rotation
                  ACTAttr.TransformBy(Matrix3d.Rotation(ACTRot, New Vector3d(0, 0, 1), ACTAttr.Position))
                End If
              Case "Text"
                Dim EdtWra As Rectangle = SupExtEditor.WindowsRect(SupExtEditor.ActEdt)
                ' The input window opens centred on the editor window, pre-filled with the
                ' attribute's current text.
                Dim ATTstr As String = GenInputMod.InputWindow(
                  "Attribute Edit:", "Attribute String",
                  ACTAttr.TextString,
                  SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt)))
                ' The text is replaced only by a string that SupExtStrings.IsValid accepts;
                ' otherwise the attribute keeps its value.
                If SupExtStrings.IsValid(ATTstr) Then
                  ACTAttr.TextString = ATTstr
                End If
              Case "Unlock"
                ACTAttr.LockPositionInBlock = False
              Case "Width"
                Dim DBLoptions As New PromptDoubleOptions(vbCrLf & "DS> Width Factor:")
                ' The last width factor entered becomes the default, with 1.0 as the fallback. The
                ' accepted value is stored and then assigned straight to WidthFactor.
                DBLoptions.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtAtt",
                                                                     "WidVal", 1.0)
                Dim DBLresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DBLoptions)
                If DBLresult.Status = PromptStatus.OK Then
                  Call SupExtRegistry.RegPutValue(
                    "MapWorks", "PntEdtAtt", "WidVal", DBLresult.Value)
                  ACTAttr.WidthFactor = DBLresult.Value
                End If
            End Select
          End If
        End If
        ' Commit runs on every path through the block, including a non-attribute pick or a
        ' cancelled option; those paths simply change nothing.
        Call ACTTrans.Commit()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Replaces a group of points with their mean location. The mean of northing, easting and
  ''' elevation is shown with a line, an azimuth and a distance from each selected point. The user
  ''' then picks which point to keep: that point moves to the mean and the other selected points are
  ''' erased.
  ''' </summary>
  Public Sub Average()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim ACTPlty As Point3d
      Dim ACTList As List(Of SurveyPoint)
      Dim AvgX As Double
      Dim AvgY As Double
      Dim AvgZ As Double
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      ACTList = Points.SelectPoints("")
      ' An empty selection skips all the work, which also keeps the divisions by ACTNum away from
      ' zero.
      If ACTList.Count > 0 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & ACTList.Count.ToString & ") Points Selected.",
                                True)
        Dim ACTNum As Integer = ACTList.Count
        Dim ACTRec As SurveyPoint
        ' The sums run over every selected point and are divided only once, afterwards.
        For Each ACTRec In ACTList
          AvgY = AvgY + ACTRec.Northing
          AvgX = AvgX + ACTRec.Easting
          AvgZ = AvgZ + ACTRec.Elevation
        Next
        ' Point3d takes easting as X and northing as Y. For points (E 100, N 200, Z 10) and (E
        ' 104, N 206, Z 12), the mean is (102, 203, 11).
        ACTPlty = New Point3d(AvgX / ACTNum, AvgY / ACTNum, AvgZ / ACTNum)
        ' Earlier temporary graphics are cleared before the lines to the mean are drawn.
        SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        For Each ACTRec In ACTList
          Dim ACTCord As Point3d = ACTRec.Location
          SupExtEditor.DrawLine(SupExtEditor.ActEdt, ACTCord, ACTPlty, 7)
          ' The azimuth runs from each point toward the mean and is formatted as degrees, minutes
          ' and seconds. The distance uses the False form of SupGenMath.Distance, the same form
          ' that Offset labels H, and is printed to four decimals.
          Dim ACTAzmt As String = SupGenFormat.FmtDmsAng(SupGenMath.Azimuth(ACTCord, ACTPlty), 0)
          Dim ACTDist As Double = SupGenMath.Distance(ACTCord, ACTPlty, False)
          Dim ACTDvat As String = ACTDist.ToString("0.0000")
          SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                  String.Format("P:{0}  A:{1}  D:{2}", ACTRec.Point, ACTAzmt, ACTDvat), True)
        Next
        SupExtEditor.DrawDot(SupExtEditor.ActEdt, ACTPlty, DrawColor.Brown)
        ' The point to keep is picked from the drawing. When PntOid is not valid, every point is
        ' left untouched.
        Dim ACTPnto As Points.PickPoint = Points.SelectPoint("DS> Retain Point:", Nothing)
        If ACTPnto.PntOid.IsValid Then
          Dim PtyList As New List(Of ObjectId)
          For Each ACTRec In ACTList
            ' Only the record whose ObjectId matches the pick is moved, through Points.Relocate;
            ' every other selected point is queued for erasure.
            If ACTRec.ObjectId.Equals(ACTPnto.PntOid) Then
              ACTRec.Location = ACTPlty
              Call Points.Relocate(ACTRec)
            Else
              Call PtyList.Add(ACTRec.ObjectId)
            End If
          Next
          ' PtyList is shorter than the selection only when the picked point was one of the
          ' selected ones. If the user picked a point outside the selection, nothing is moved, and
          ' this test stops every selected point from being erased.
          If PtyList.Count < ACTNum Then Call SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, PtyList)
        End If
        ' The preview lines and dot are removed whether or not a point was kept.
        SupExtEditor.DrawClear(SupExtEditor.ActEdt)
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates one new survey point per selected entity, at a centroid of that entity's points. The
  ''' method keyword is mapped to a numeric index that is passed to SupExtPoint3d.Centroid.
  ''' Duplicate centroids are purged, and the remaining locations are added as new points in one
  ''' call.
  ''' </summary>
  Public Sub Centroids()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim ACTSels As PromptSelectionResult
    Dim ACTType(0) As TypedValue
    ACTSels = SupExtEditor.ActEdt.GetSelection()
    If ACTSels.Status = PromptStatus.OK Then
      ' The position of a word in TxtList is the index handed to Centroid: Average 0, Median 1,
      ' Standard 2, Extents 3, Inside 4. The keyword prompt lists the same words in alphabetical
      ' order, so only reordering TxtList, not the keywords, changes which method a word selects.
      Dim TxtList As New List(Of String) From {"Average", "Median", "Standard", "Extents", "Inside"}
      Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Method ")
      KYWoptions.Keywords.Add("Average")
      KYWoptions.Keywords.Add("Extents")
      KYWoptions.Keywords.Add("Inside")
      KYWoptions.Keywords.Add("Median")
      KYWoptions.Keywords.Add("Standard")
      ' The stored method becomes the default, with Standard as the fallback, and it is saved
      ' again after a valid answer.
      KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntMulCmd", "CenMth",
                                                               "Standard")
      Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
      If KYWresult.Status = PromptStatus.OK Then
        Call SupExtRegistry.RegPutValue("MapWorks", "PntMulCmd", "CenMth", KYWresult.StringResult)
        Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
          Dim PtsList As New List(Of Point3d)
          ' The selected ids are wrapped in an ObjectIdCollection and each entity is opened
          ' read-only; only new points are written.
          Dim ObjColl As New ObjectIdCollection(ACTSels.Value.GetObjectIds)
          For Each ACTItem In ObjColl
            Dim ACTEnti As Entity = CType(CType(ACTItem, ObjectId).GetObject(OpenMode.ForRead), Entity)
            Dim CenInd As Integer = TxtList.IndexOf(KYWresult.StringResult)
            ' SupExtEntity.Points gathers the points of each entity, and Centroid reduces them to
            ' one Point3d by the chosen index.
            Dim CenPts As List(Of Point3d) = SupExtEntity.Points(ACTEnti, -1.0)
            Call PtsList.Add(SupExtPoint3d.Centroid(CenPts, CType(CenInd, Short)))
          Next
          ' PurgeDups removes repeated locations, so two entities that share a centroid yield a
          ' single point.
          Call SupExtPoint3d.PurgeDups(PtsList, False)
          Dim SurLst As New List(Of SurveyPoint)
          For Each PtyRec As Point3d In PtsList
            ' Each remaining location becomes a SurveyPoint built directly from the Point3d.
            Call SurLst.Add(New SurveyPoint(PtyRec))
          Next
          ' All the centroid points are added together in one Points.Add call.
          Call Points.Add(SurLst, False, "")
          Call ACTTrans.Commit()
        End Using
      End If
    End If
  End Sub

  ''' <summary>
  ''' Turns leaders and multileaders into survey points at the leader start point. The text held by
  ''' the leader is read line by line for a point number, an elevation and a description. When the
  ''' leader has no text of its own, the nearest cluster of loose TEXT/MTEXT is read instead.
  ''' Selected text is grouped into clusters first, and the leader end is measured against each
  ''' cluster's centre.
  ''' </summary>
  Public Sub ConvertLeaders()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    ' Locker names the group of stored settings that this command reads and writes.
    Const Locker As String = "PntCnvLea"
    Dim EntType As New List(Of TypedValue)
    ' The DXF start-name filter limits the selection to the four entity types handled below.
    EntType.Add(New TypedValue(DxfCode.Start, "LEADER,MULTILEADER,MTEXT,TEXT"))
    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Leaders & Additional Text/Mtext ...", True)
    Dim EntFilt As New SelectionFilter(EntType.ToArray)
    Dim EntSele As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(EntFilt)
    'Process Selected Elements
    If EntSele.Status = PromptStatus.OK Then
      'Collect Bbx Percentage for Overdimension
      Dim BBfDbld As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf & "DS> Bounding Box Expansion Scale:")
      ' The expansion scale defaults to 0.75 when nothing is stored. It is handed to
      ' SupExtText.MultipleClusters, which decides which text items group together.
      BBfDbld.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", Locker, "SclOpt", 0.75)
      Dim BBfDblr As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(BBfDbld)
      If BBfDblr.Status = PromptStatus.OK Then
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "SclOpt", BBfDblr.Value)
        Dim ObjLdrs As New List(Of ObjectId)
        Dim ObjText As New List(Of ObjectId)
        Dim PntList As New List(Of SurveyPoint)
        Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
          For Each ACTOid As ObjectId In EntSele.Value.GetObjectIds
            Dim ACTEntt As Entity = CType(ACTOid.GetObject(OpenMode.ForRead), Entity)
            ' Select Case True takes the first TypeOf that matches. Leaders go to one list and
            ' text to the other; anything else is dropped.
            Select Case True
              Case TypeOf (ACTEntt) Is Leader : Call ObjLdrs.Add(ACTOid)
              Case TypeOf (ACTEntt) Is MLeader : Call ObjLdrs.Add(ACTOid)
              Case TypeOf (ACTEntt) Is MText : Call ObjText.Add(ACTOid)
              Case TypeOf (ACTEntt) Is DBText : Call ObjText.Add(ACTOid)
            End Select
          Next
          ' A Leader's own Annotation is taken out of the loose text, so another leader cannot
          ' also borrow it as a cluster. Only Leader exposes Annotation here, so MLeader content
          ' is not touched.
          For Each ACTCTxt As ObjectId In ObjLdrs
            Dim ACTEntt As Entity = CType(ACTCTxt.GetObject(OpenMode.ForRead), Entity)
            If TypeOf (ACTEntt) Is Leader Then
              Dim ACTLead As Leader = CType(ACTEntt, Leader)
              If ObjText.Contains(ACTLead.Annotation) Then Call ObjText.Remove(ACTLead.Annotation)
            End If
          Next
          'Collect all the text objects into selection sets (Clusters)
          Dim TxtTime As Date = Now
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Text/Mtext Clusters ... ", False)
          SupGenSystem.DoEvents()
          ' MultipleClusters returns one id list per cluster. BulClst is filled at the same
          ' indexes, so the two lists must stay parallel.
          Dim EntClst As List(Of List(Of ObjectId)) = SupExtText.MultipleClusters(ObjText, BBfDblr.Value)
          Dim BulClst As New List(Of Point3d)
          For Each EntCltr As List(Of ObjectId) In EntClst
            ' The first member's extents seed the box and every member's extents are merged in.
            ' The result is the cluster's overall box, whose centre is stored for the distance
            ' search.
            Dim BBfExtn As Extents3d = CType(EntCltr(0).GetObject(OpenMode.ForRead), Entity).GeometricExtents
            For Each EntMemb As ObjectId In EntCltr
              Dim ASLEntt As Entity = CType(EntMemb.GetObject(OpenMode.ForRead), Entity)
              Call BBfExtn.AddExtents(ASLEntt.GeometricExtents)
            Next
            Call BulClst.Add(SupExtExtents3d.Center(BBfExtn))
          Next
          ' The time elapsed since TxtTime is appended in seconds, to four decimals.
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Text/Mtext Clusters ... " &
                                  Now.Subtract(TxtTime).TotalSeconds.ToString("0.0000 Seconds"), True)
          SupGenSystem.DoEvents()

          ' Each leader contributes a start point, an end point and any text of its own.
          For Each ELDrfTxt As ObjectId In ObjLdrs
            Dim LdrStrt As New Point3d()
            Dim LdrTerm As New Point3d()
            Dim LdrAnno As String = ""
            Dim ACTEntt As Entity = CType(ELDrfTxt.GetObject(OpenMode.ForRead), Entity)
            If TypeOf (ACTEntt) Is Leader Then
              Dim ACTLdrs As Leader = CType(ACTEntt, Leader)
              ' For a Leader, StartPoint becomes the point location and EndPoint is used to look
              ' for nearby text.
              LdrStrt = ACTLdrs.StartPoint
              LdrTerm = ACTLdrs.EndPoint
              LdrAnno = SupExtEntity.GetText(ACTLdrs, False)
            ElseIf TypeOf (ACTEntt) Is MLeader Then
              Dim ACTLdrs As MLeader = CType(ACTEntt, MLeader)
              LdrStrt = ACTLdrs.GetFirstVertex(0)
              LdrTerm = ACTLdrs.GetLastVertex(0)
              LdrAnno = SupExtEntity.GetText(ACTLdrs, False)
            End If
            'Check for A Nearby Text Bulk
            If SupExtStrings.IsInvalid(LdrAnno) Then
              ' When the leader has no text, a linear search finds the cluster centre closest to
              ' the leader end. With centres 3.0 and 8.0 units away, index 0 wins. BBfIndx stays
              ' -1 when no clusters were built, so nothing is borrowed.
              Dim ACTDist As Double = Double.MaxValue
              Dim BBfIndx As Integer = -1
              For CltrInd As Integer = 0 To EntClst.Count - 1 Step +1
                Dim ACTRang As Double = SupGenMath.Distance(LdrTerm, BulClst(CltrInd), False)
                If ACTRang < ACTDist Then
                  ACTDist = ACTRang
                  BBfIndx = CltrInd
                End If
              Next
              If BBfIndx > -1 Then
                'Items Qualify - Check Entity Types and Process Accordingly
                Dim SELCltrMbrs As List(Of ObjectId) = EntClst(BBfIndx)
                For Each ACTOid As ObjectId In SELCltrMbrs
                  ACTEntt = CType(ACTOid.GetObject(OpenMode.ForRead), Entity)
                  ' Each member's text is appended, with a CR before every piece after the first
                  ' non-empty one. The parsing below therefore sees one line per member, in
                  ' cluster order.
                  LdrAnno = LdrAnno & CType(IIf(SupExtStrings.IsValid(LdrAnno), vbCr, ""), String) &
                            SupExtEntity.GetText(ACTEntt, False)
                Next
              End If
            End If
            'Process Text
            If SupExtPoint3d.IsValid(LdrStrt) Then
              Dim ACTPnty As New SurveyPoint
              ' The number starts as "<Auto>" and is replaced only if a line of the text supplies
              ' one.
              ACTPnty.Point = "<Auto>"
              ACTPnty.Location = LdrStrt
              If SupExtStrings.IsValid(LdrAnno) Then
                ' The text is split on CR. Lines starting with N= or E= are skipped, so
                ' coordinates are never taken from the text; the location always comes from the
                ' leader.
                For Each ACTItem As String In LdrAnno.Split(CType(vbCr, Char()))
                  If Not (ACTItem.Trim.StartsWith("N=") Or ACTItem.Trim.StartsWith("E=")) Then
                    If ACTItem.Trim.ToUpper.StartsWith("ELEV") Then
                      ACTItem = SupExtStrings.StripNonNumber(ACTItem, True)
                      SupExtPoint3d.SetElevAbsolute(ACTPnty.Location, SupExtStrings.ToDouble(ACTItem))
                    ElseIf IsNumeric(ACTItem) Then
                      If ACTItem.Contains(".") Then
                        SupExtPoint3d.SetElevAbsolute(ACTPnty.Location, SupExtStrings.ToDouble(ACTItem))
                      Else
                        ACTPnty.Point = ACTItem.Trim
                      End If
                    Else
                      ' Any other line becomes the raw description. A later line overwrites an
                      ' earlier one, so only the last such line survives. Paragraphs end in CR LF,
                      ' so a line split at the CR still starts with the LF.
                      ACTPnty.RawDescription = ACTItem.Trim
                    End If
                  End If
                Next
              End If
              ' Each leader with a valid start point adds exactly one point, whether or not any
              ' text was found.
              Call PntList.Add(ACTPnty)
            End If
          Next
          'Post the Points to the Drawing
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... ", False)
          SupGenSystem.DoEvents()
          ' PointList.Audit runs over the whole list before it is posted with Points.Add.
          Call PointList.Audit(PntList)
          Call Points.Add(PntList, False, "")
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... Done.", True)
          SupGenSystem.DoEvents()
          Call ACTTrans.Commit()
        End Using
      End If
    End If
  End Sub

  ''' <summary>
  ''' Converts circles, inserts, points and position markers into survey points at their centre or
  ''' position. The source objects are then erased when the DELOBJ system variable is above zero.
  ''' </summary>
  Public Sub ConvertNodes()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Convertable Objects ...")
    Dim EntType As New List(Of TypedValue)
    Dim EntTypN As String = "CIRCLE,INSERT,POINT,POSITIONMARKER"
    EntType.Add(New TypedValue(DxfCode.Start, EntTypN))
    Dim EntFilt As New SelectionFilter(EntType.ToArray)
    Dim EntSele As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(EntFilt)
    'Process Selected Elements
    If EntSele.Status = PromptStatus.OK Then
      Dim ObjList As New List(Of ObjectId)
      Dim PntList As New List(Of SurveyPoint)
      Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
        For Each ACTOid As ObjectId In EntSele.Value.GetObjectIds
          'Open & Process Entity
          Dim PntNode As New SurveyPoint With {.Point = "<Auto>"}
          ' The entity is opened ForWrite because the same objects may be erased later in the same
          ' transaction.
          Dim ACTEnti As Entity = CType(ACTOid.GetObject(OpenMode.ForWrite), Entity)
          ' The match is on the runtime type name, so only BlockReference, Circle and DBPoint set
          ' a location. Any other type keeps the location the new SurveyPoint started with.
          Select Case ACTEnti.GetType.Name
            Case "BlockReference"
              Dim ACTBkRf As BlockReference = CType(ACTEnti, BlockReference)
              PntNode.Location = ACTBkRf.Position
            Case "Circle"
              Dim ACTCirc As Circle = CType(ACTEnti, Circle)
              PntNode.Location = ACTCirc.Center
            Case "DBPoint"
              Dim ACTPont As DBPoint = CType(ACTEnti, DBPoint)
              PntNode.Location = ACTPont.Position
          End Select
          ' Entities whose location equals (0,0,0) are left out, so an unmatched type adds
          ' nothing, and an object that sits exactly at the origin is left out too. ObjList and
          ' PntList grow together, so only objects that were converted get erased.
          If Not PntNode.Location.Equals(New Point3d()) Then
            Call PntList.Add(PntNode)
            Call ObjList.Add(ACTOid)
          End If
        Next
        ' DELOBJ decides whether the converted source objects are erased; at 0 they stay in the
        ' drawing.
        If Bricscad.ApplicationServices.Application.GetSystemVariable("DELOBJ") >
           0 Then Call SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, ObjList)
        Call Points.Add(PntList, False, "")
        Call ACTTrans.Commit()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Draws an arc, line, multiline, polyline or spline through points picked with
  ''' Points.SelectPoint, with each pick rubber-banding from the previous one.
  ''' </summary>
  Public Sub DrawLinear()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'Open Model Space
      Dim ACTMspc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
      'Collect Line Type to Be Drawn
      Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Object:")
      KYWoptions.Keywords.Add("Arc")
      KYWoptions.Keywords.Add("Line")
      KYWoptions.Keywords.Add("Multiline")
      KYWoptions.Keywords.Add("Polyline")
      KYWoptions.Keywords.Add("Spline")
      KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntDrwLin",
                                                               "ObjTyp", "Line")
      Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
      'Check Result
      If KYWresult.Status = PromptStatus.OK Or KYWresult.Status = PromptStatus.Keyword Then
        Dim ObjType As String = KYWresult.StringResult
        Call SupExtRegistry.RegPutValue("MapWorks", "PntDrwLin", "ObjTyp", ObjType)
        Select Case ObjType
          Case "Arc"
            Dim PNToption As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
            If PNToption.ValPik Then
              Dim SndPoint As Points.PickPoint = Points.SelectPoint("DS> Second Point:", PNToption.PntLoc)
              If SndPoint.ValPik Then
                Dim ThdPoint As Points.PickPoint = Points.SelectPoint("DS> Third Point:", SndPoint.PntLoc)
                If ThdPoint.ValPik Then
                  ' The arc passes through the three picks in order, with the second pick lying on
                  ' the arc between the two ends.
                  Dim ACTArch As New CircularArc3d(PNToption.PntLoc, SndPoint.PntLoc, ThdPoint.PntLoc)
                  Dim NewArcs As Arc = SupExtBlockRec.AddArc(ACTMspc, ACTArch)
                End If
              End If
            End If
          Case "Line"
            Dim PNToption As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
            If PNToption.ValPik Then
              Dim PNPik2 As Points.PickPoint = Points.SelectPoint("DS> Second Point:", PNToption.PntLoc)
              If PNPik2.ValPik Then
                Call SupExtBlockRec.AddLine(SupExtEditor.ActSpc, PNToption.PntLoc, PNPik2.PntLoc)
              End If
            End If
          Case Else
            Dim PNToption As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
            If PNToption.ValPik Then
              Dim DrwDone As Boolean = False
              ' The list starts with the begin point, and each new pick is rubber-banded from the
              ' last point in the list.
              Dim NewPnts As New List(Of Point3d)(New Point3d() {PNToption.PntLoc})
              While Not DrwDone
                Dim ACTPnto As Points.PickPoint = Points.SelectPoint("DS> Next Point:", NewPnts(NewPnts.Count - 1))
                If ACTPnto.ValPik Then
                  Call NewPnts.Add(ACTPnto.PntLoc)
                  ' After every pick, the preview is cleared and redrawn as lines through all
                  ' points collected so far.
                  Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
                  Call SupExtEditor.DrawLines(SupExtEditor.ActEdt, NewPnts, DrawColor.White)
                Else
                  ' The first pick that is not valid ends the collection.
                  DrwDone = True
                End If
              End While
              Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
              ' A shape needs at least two points; with only the begin point, nothing is created.
              If NewPnts.Count > 1 Then
                ' When OSNAPZ is 1, all collected points are flattened to the current ELEVATION
                ' before the entity is made.
                If Bricscad.ApplicationServices.Application.GetSystemVariable("OSNAPZ") = 1 Then
                  Call SupExtPoint3d.Flatten(NewPnts, CType(Bricscad.ApplicationServices.Application.GetSystemVariable _
                    ("ELEVATION"), Double))
                End If
                Select Case ObjType
                  Case "Multiline"
                    Call SupExtBlockRec.AddMline(SupExtEditor.ActSpc, NewPnts)
                  Case "Polyline"
                    ' A flat point set becomes a lightweight polyline; any varying Z makes a 3D
                    ' polyline instead.
                    If SupExtPoint3d.IsFlat(NewPnts, -1) Then
                      Call SupExtBlockRec.AddLwPolyline(SupExtEditor.ActSpc, NewPnts, Nothing)
                    Else
                      Call SupExtBlockRec.Add3dPolyline(SupExtEditor.ActSpc, NewPnts)
                    End If
                  Case "Spline"
                    Call SupExtBlockRec.AddSpline(SupExtEditor.ActSpc, NewPnts)
                End Select
              End If
            End If
        End Select
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Erases points that share a key built from their coordinates, optionally their elevation and
  ''' optionally their description. The keys are sorted so that equal keys sit together with the
  ''' lowest point number first. The first point of each run is kept and the rest are erased.
  ''' </summary>
  Public Sub Duplicates()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Evaluate ...", True)
      Dim ACTList As List(Of SurveyPoint) = Points.SelectPoints("")
      ' At least two points are needed to compare; with fewer, the command ends with the warning
      ' below.
      If ACTList.Count > 1 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & ACTList.Count.ToString & ") Points Selected.",
                                True)
        'Consider Description
        Dim DESoptions As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Descriptions Must Match:")
        DESoptions.Keywords.Add("Yes")
        DESoptions.Keywords.Add("No")
        DESoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtDup",
                                                                 "DesOpt", "Yes")
        DESoptions.AllowNone = True
        Dim DESresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(DESoptions)
        If DESresult.Status = PromptStatus.OK Then
          ' CONSIDER THE ELEVATION
          Dim ELVoptions As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Consider Elevation:")
          ELVoptions.Keywords.Add("Yes")
          ELVoptions.Keywords.Add("No")
          ELVoptions.Keywords.Default =
            SupExtRegistry.RegGetValue(
              "MapWorks", "PntEdtDup", "ElvOpt", "Yes")
          Dim ELVresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(ELVoptions)
          If ELVresult.Status = PromptStatus.OK Then
            ' Both answers are stored only after both prompts have succeeded.
            Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtDup", "DesOpt",
                                            DESresult.StringResult)
            Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtDup", "ElvOpt",
                                            ELVresult.StringResult)
            'Set-Up the Sort Key String for the List
            Dim LupInt As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC"))
            Dim LupStr As String = CStr(IIf(LupInt = 0, "0000000000", "0000000000." & StrDup(LupInt, "0")))
            Dim DupLst As New List(Of DupRecType)
            For Each ACTPnty As SurveyPoint In ACTList
              Dim SrtKey As String = ""
              'Build Key String
              If ELVresult.StringResult = "Yes" Then
                ' The fields are joined with ¦, so northing, easting and elevation cannot run into
                ' each other.
                SrtKey =
                  Format(ACTPnty.Northing, LupStr) & "¦" & Format(ACTPnty.Easting, LupStr) & "¦" & Format(
                    ACTPnty.Elevation, LupStr)
              Else
                SrtKey =
                  Format(ACTPnty.Northing, LupStr) & "¦" & Format(ACTPnty.Easting, LupStr)
              End If
              ' With description matching on, the trimmed raw description is appended, so leading
              ' or trailing spaces do not separate otherwise equal points.
              If DESresult.StringResult = "Yes" Then SrtKey = SrtKey & "¦" & Trim(ACTPnty.RawDescription)
              Dim ACTNode As New DupRecType
              ACTNode.KeyStr = SrtKey
              ACTNode.PntOid = ACTPnty.ObjectId
              ACTNode.PntNam = ACTPnty.Point
              Call DupLst.Add(ACTNode)
            Next
            'Sort the List Appropriately to Start Comparing
            Call DupLst.Sort(AddressOf DupRecComp)
            Dim EraLst As New List(Of ObjectId)
            Dim DelLst As New List(Of String)
            ' The list has at least two entries here, so item 0 exists. ACTNode1 stays on the
            ' first record of the current run and moves only when the key changes. For sorted keys
            ' A(2), A(5), B(7), point 5 is erased and points 2 and 7 are kept.
            Dim ACTNode1 As DupRecType = DupLst.Item(0)
            For CtrLoop As Integer = +1 To DupLst.Count - 1 Step +1
              Dim ACTNode2 As DupRecType = DupLst.Item(CtrLoop)
              If ACTNode2.KeyStr = ACTNode1.KeyStr Then
                Call EraLst.Add(ACTNode2.PntOid)
                Call DelLst.Add(ACTNode2.PntNam)
              Else
                ACTNode1 = ACTNode2
              End If
            Next
            If EraLst.Count > 0 Then
              ' The names of the erased points are reported as a range string before the objects
              ' are removed.
              SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Removing Duplicates: " & Points.RangeString(DelLst),
                                      True)
              Call SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, EraLst)
            Else
              SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                      "DS> No Qualifying Duplicates Found !!!" & Points.RangeString(DelLst),
                                      True)
            End If
          End If
        End If
      Else
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient Number of Points to Compare !!!", True)
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Reports the elevation range of the selected points, then sets their elevations by one of five
  ''' methods: a fixed value, object snaps, a value relative to a reference point, a surface, or a
  ''' vertical shift.
  ''' </summary>
  Public Sub Elevation()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrance As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim ACTList As List(Of SurveyPoint) = Points.SelectPoints("")
      If ACTList.Count > 0 Then
        'Report Elevation Range
        Dim BgnDbl As Double = Double.MaxValue
        Dim EndDbl As Double = Double.MinValue
        For Each ACTPnty As SurveyPoint In ACTList
          BgnDbl = Math.Min(BgnDbl, ACTPnty.Elevation)
          EndDbl = Math.Max(EndDbl, ACTPnty.Elevation)
        Next
        Dim ElvRng As String = Format(BgnDbl, "0.00") & " > " & Format(EndDbl, "0.00")
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Range: " & ElvRng, True)
        Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Set Elevations:")
        KYWoptions.Keywords.Add("Absolute")
        KYWoptions.Keywords.Add("Objects")
        KYWoptions.Keywords.Add("Relative")
        KYWoptions.Keywords.Add("Surface")
        KYWoptions.Keywords.Add("Vertical")
        KYWoptions.AllowNone = True
        KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtElv",
                                                                 "MthOpt", "Vertical")
        Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
        ' OK and Keyword both count as a choice, and the choice is stored before it runs.
        If KYWresult.Status = PromptStatus.OK Or KYWresult.Status = PromptStatus.Keyword Then
          Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtElv", "MthOpt",
                                          KYWresult.StringResult)
          Select Case KYWresult.StringResult
            Case "Absolute"
              Dim PNToptions As New PromptDoubleOptions(vbCrLf + "DS> New Elevation:")
              ' Absolute gives every selected point the same entered elevation.
              Dim ACTRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PNToptions)
              If ACTRes1.Status = PromptStatus.OK Then
                For Each ACTPnty As SurveyPoint In ACTList
                  Call Points.SetElevation(ACTPnty, ACTRes1.Value)
                Next
              End If
            Case "Objects"
              For Each ACTPnty As SurveyPoint In ACTList
                ' Objects snaps at each point's location and takes the Z of the snapped point.
                ' Points where SupExtPoint3d.IsValid rejects the snap keep their elevation.
                Dim ACTOsnp As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, ACTPnty.Location, "", False)
                If SupExtPoint3d.IsValid(ACTOsnp) Then Call Points.SetElevation(ACTPnty, ACTOsnp.Z)
              Next
            Case "Relative"
              ' The relative operator starts from the stored RelOpt value, or Grade when nothing
              ' is stored.
              Dim VrtOper As String = SupExtRegistry.RegGetValue("MapWorks", "PntEdtElv",
                                                                      "RelOpt", "Grade")
              Dim PntSnap As Points.PickPoint = Points.SelectPoint("DS> Reference Point:", Nothing)
              If PntSnap.ValPik Then
                Dim RelDone As Boolean = False
                ' The loop lets the user switch operator by typing a keyword, which re-prompts
                ' with the new label. A number applies the operator and ends the loop, and Cancel
                ' ends it without change. Any other status repeats the prompt.
                While Not RelDone
                  'Collect Modifying Value
                  Dim MODprompt As String = ""
                  Select Case VrtOper
                    Case "Grade" : MODprompt = "Percent Grade"
                    Case "Ratio" : MODprompt = "Ratio To One"
                    Case "Slope" : MODprompt = "Degree of Slope"
                    Case "Vertical" : MODprompt = "Vertical Difference"
                  End Select
                  Dim VrtOptionDouble As PromptDoubleOptions =
                      New PromptDoubleOptions(vbCrLf + "DS> " & MODprompt & ":")
                  VrtOptionDouble.Keywords.Add("Grade")
                  VrtOptionDouble.Keywords.Add("Slope")
                  VrtOptionDouble.Keywords.Add("Ratio")
                  VrtOptionDouble.Keywords.Add("Vertical")
                  VrtOptionDouble.Keywords.Default = VrtOper
                  ' Zero is refused, which also keeps the Ratio division below from dividing by
                  ' zero.
                  VrtOptionDouble.AllowZero = False
                  Dim ValuResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(VrtOptionDouble)
                  If ValuResult.Status = PromptStatus.Keyword Then
                    VrtOper = ValuResult.StringResult
                  ElseIf ValuResult.Status = PromptStatus.OK Then
                    'Apply Vertical
                    For Each ACTPnty As SurveyPoint In ACTList
                      ' Each new elevation is the reference Z plus a rise over the horizontal
                      ' distance from the reference point. Over 50 units, Grade 2 adds 1.0, Ratio
                      ' 4 adds 12.5 and Slope 45 degrees adds 50. Vertical 3 adds 3 regardless of
                      ' distance.
                      Dim VecDist As Double = SupExtPoint3d.DistanceTo(PntSnap.PntLoc, ACTPnty.Location, False)
                      Dim NewElev As Double = PntSnap.PntLoc.Z
                      Select Case VrtOper
                        Case "Grade" : NewElev = NewElev + (VecDist * (ValuResult.Value / 100))
                        Case "Ratio" : NewElev = NewElev + (VecDist / ValuResult.Value)
                        Case "Slope" : NewElev = NewElev + (VecDist * Math.Tan(SupGenDouble.ToRadians(ValuResult.Value)))
                        Case "Vertical" : NewElev = NewElev + ValuResult.Value
                      End Select
                      ' Points that are already at the new elevation are not rewritten.
                      If Not ACTPnty.Location.Z.Equals(NewElev) Then
                        Call Points.SetElevation(ACTPnty, NewElev)
                      End If
                    Next
                    RelDone = True
                  ElseIf ValuResult.Status = PromptStatus.Cancel Then
                    RelDone = True
                  End If
                End While
              End If
              ' The operator is saved even when no value was applied, so a keyword switch is
              ' remembered for next time.
              Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtElv", "RelOpt", VrtOper)
            Case "Surface"
              ' The surface names come from the keys of Surfaces.GetNameDict.
              Dim SurFac As New List(Of String)(SupExtDictionary.KeyArray(Surfaces.GetNameDict()))
              If SurFac.Count > 0 Then
                Dim SurNam As String = ""
                If SurFac.Count > 1 Then
                  SupExtEditor.ShowTextScreen(SupExtEditor.ActEdt)
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "Defined Surfaces:", True)
                  ' Surfaces are listed from 1, and an entered number maps to index number minus
                  ' 1. A number outside 1 to count leaves SurNam unset, and the update below runs
                  ' only when SupExtStrings.IsValid accepts the name.
                  For SurInd As Integer = +1 To SurFac.Count Step +1
                    SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                            SurInd.ToString.PadLeft(3) & ". " & SurFac(SurInd - 1), True)
                  Next
                  Dim SuroOptionInteger As New PromptIntegerOptions(vbCrLf + "DS> Surface:")
                  Dim SuroResultInteger As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(SuroOptionInteger)
                  If SuroResultInteger.Status = PromptStatus.OK AndAlso SuroResultInteger.Value >= 1 AndAlso SuroResultInteger.Value <= SurFac.Count Then
                    SurNam = SurFac(SuroResultInteger.Value - 1)
                  End If
                Else
                  ' With exactly one surface, it is used without asking.
                  SurNam = SurFac(0)
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Only one surface, selection automatic.", True)
                End If
                If SupExtStrings.IsValid(SurNam) Then
                  Dim ElvList As New List(Of Point3d)
                  For Each ACTPnty As SurveyPoint In ACTList
                    Call ElvList.Add(ACTPnty.Location)
                  Next
                  ' ElevatePoints receives the point locations, and the Z values read back at the
                  ' same indexes are applied. ElvList and ACTList must therefore keep the same
                  ' order and length.
                  Call Surfaces.ElevatePoints(ElvList, SurNam)
                  For CtrLoop As Integer = 0 To ACTList.Count - 1 Step +1
                    Call Points.SetElevation(ACTList(CtrLoop), ElvList(CtrLoop).Z)
                  Next
                  SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                          "DS> Total of (" & ElvList.Count & ") Points Updated.", True)
                End If
              Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Surfaces Defined !!!", True)
              End If
            Case "Vertical"
              Dim VrtOption1 As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Vert Offset:")
              ' Zero is refused. The offset is added to each point's own elevation, so 101.25 with
              ' an offset of -0.5 becomes 100.75.
              VrtOption1.AllowZero = False
              Dim ValuResult1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(VrtOption1)
              If ValuResult1.Status = PromptStatus.OK Then
                For Each ACTPnty As SurveyPoint In ACTList
                  Call Points.SetElevation(ACTPnty, ACTPnty.Elevation + ValuResult1.Value)
                Next
              End If
          End Select
        End If
      End If
      Call ACTTrance.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Works with named point groups. Numbers lists the point range of each group whose name matches
  ''' a wildcard, and Purge deletes the matching groups. Surface sorts the selected points into
  ''' groups named after a surface with -ABOVE, -BELOW or -EQUALS appended.
  ''' </summary>
  Public Sub GroupCommands()

    Const Locker As String = "PntGrpCmd"
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Option ")
    KYWoptions.Keywords.Add("Numbers")
    KYWoptions.Keywords.Add("Purge")
    KYWoptions.Keywords.Add("Surface")
    KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", Locker, "PriOpt",
                                                             "Numbers")
    Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
    If KYWresult.Status = PromptStatus.OK Then
      Call SupExtRegistry.RegPutValue("MapWorks", Locker, "PriOpt", KYWresult.StringResult)
      Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        Select Case KYWresult.StringResult
          Case "Numbers"
            Dim SCHoptionStr As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Groups Matching:")
            ' The default * matches every group name under the VB Like operator used below.
            SCHoptionStr.DefaultValue = "*"
            Dim SCHresultStr As PromptResult = SupExtEditor.ActEdt.GetString(SCHoptionStr)
            If SCHresultStr.Status = PromptStatus.OK Then
              Dim ProRange As New List(Of String)
              Dim ChrString As String = SCHresultStr.StringResult
              For Each OvrNume As String In Points.GroupNames
                If OvrNume Like ChrString Then
                  ' A group with no points shows "(No Points)". The lines are sorted as whole
                  ' strings before printing, so they come out in group-name order.
                  Dim ProString As String = Points.GroupRange(OvrNume)
                  If Not SupExtStrings.IsValid(ProString) Then ProString = "(No Points)"
                  Call ProRange.Add("DS> " & OvrNume & ": " & ProString)
                End If
              Next
              Call ProRange.Sort()
              For Each ItmStr As String In ProRange
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, ItmStr, True)
              Next
            End If
          Case "Purge"
            Dim SCHoptionStr As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Groups Matching:")
            SCHoptionStr.DefaultValue = "*"
            Dim SCHresultStr As PromptResult = SupExtEditor.ActEdt.GetString(SCHoptionStr)
            If SCHresultStr.Status = PromptStatus.OK Then
              Dim ChrString As String = SCHresultStr.StringResult
              For Each OvrNume As String In Points.GroupNames
                If OvrNume Like ChrString Then
                  ' Every group whose name matches the pattern is deleted.
                  Call Points.GroupDelete(OvrNume)
                End If
              Next
            End If
          Case "Surface"
            Dim SurPnts As List(Of SurveyPoint) = Points.SelectPoints("")
            If SurPnts.Count > 0 Then
              ' The surface is chosen through Surfaces.EditorSelect, and only a valid result goes
              ' on.
              Dim SurVary As Surfaces.SurfaceInfo = Surfaces.EditorSelect
              If SurVary.ValRes Then
                ' The difference between point and surface elevation is rounded with RoundTo to
                ' the count from SupExtEditor.Decimals, and exactly 0 counts as EQUALS. With 2
                ' decimals, 0.004 rounds to 0 and gives EQUALS, while 0.006 gives ABOVE.
                Dim ConDstr As Integer = SupExtEditor.Decimals(SupExtEditor.ActEdt)
                Call Surfaces.Activate(SurVary.SurNam)
                Dim SurGrps As New Dictionary(Of String, List(Of String))
                For Each ACTPnty As SurveyPoint In SurPnts
                  Dim SurGrup As String = ""
                  Dim SurElev As Double = Surfaces.ElevAtPoint(ACTPnty.Location, SurVary.SurNam)
                  Dim RawDif As Double = SupGenDouble.Subtract(ACTPnty.Elevation, SurElev)
                  If SupGenDouble.RoundTo(RawDif, ConDstr).Equals(0.0) Then
                    SurGrup = SurVary.SurNam & "-EQUALS"
                  ElseIf RawDif > 0 Then
                    SurGrup = SurVary.SurNam & "-ABOVE"
                  ElseIf RawDif < 0 Then
                    SurGrup = SurVary.SurNam & "-BELOW"
                  End If
                  ' Point names are gathered per group name, so each group is created once and
                  ' filled with all of its points.
                  If Not SurGrps.ContainsKey(SurGrup) Then
                    Call SurGrps.Add(SurGrup, New List(Of String)(New String() {ACTPnty.Point}))
                  Else
                    Call SurGrps(SurGrup).Add(ACTPnty.Point)
                  End If
                Next
                If SurGrps.Count > 0 Then
                  For Each ACTPair As KeyValuePair(Of String, List(Of String)) In SurGrps
                    ' GroupAdd is called before GroupPointsAdd, and only for groups that received
                    ' points.
                    Call Points.GroupAdd(ACTPair.Key)
                    Call Points.GroupPointsAdd(ACTPair.Key, ACTPair.Value)
                  Next
                End If
              End If
            End If
        End Select
        Call ACTTrans.Commit()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Attaches an image hyperlink to each selected point. A regular expression run on the point's
  ''' full description, or on its number, yields a file base name. If that name with the chosen
  ''' extension exists in the image folder, a hyperlink to it replaces any existing link with the
  ''' same path. Settings are adjusted in a keyword loop and saved when the user presses Enter.
  ''' </summary>
  Public Sub HyperLink()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    'Define Routine Locker
    Dim Locker As String = "PntHypDes"
    'Define Operation Defaults
    Dim DftDwFl As String = SupExtEditor.FullName(SupExtEditor.ActEdt)
    ' The folder of the active drawing is the fallback image folder.
    Dim DftPath As String = IO.Path.GetDirectoryName(SupExtEditor.FullName(SupExtEditor.ActEdt))
    'KYW=Bmp,Gif,Jpg,Png,Tif; Default=Jpg
    Dim DftImFo As String = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                             "ImgFol", DftPath)
    Dim DftImTp As String = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                             "ImgExt", "Jpg")
    ' The default pattern [^-]+$ matches the characters after the last hyphen, so a description
    ' "FH-0012" looks for 0012.jpg. With no hyphen, it matches the whole string.
    Dim DftRegx As String = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                             "RegStr", "[^-]+$")
    'The Use Path
    Dim DftPthr As String = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                             "RelPth", "Yes")
    Dim DftUsTp As String = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                             "UseTyp", "Desc")
    'Build Options
    Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Option or <Enter to start>")
    KYWoptions.Keywords.Add("Extension")
    KYWoptions.Keywords.Add("Folder")
    KYWoptions.Keywords.Add("Mask")
    KYWoptions.Keywords.Add("Relative")
    KYWoptions.Keywords.Add("Type")
    KYWoptions.AllowNone = True
    Dim RDOnce As Boolean = False
    ' Each keyword changes one setting, then the settings are echoed and the prompt repeats. Enter
    ' (status None) saves all five values and runs the linking once. Any other status leaves
    ' without saving or linking.
    While Not RDOnce
      'Evaluate Option
      SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Regex: {0}, Relative: {1}, Extension: {2}, Type: {3}", DftRegx, DftPthr, DftImTp, DftUsTp), True)
      SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Folder: {0}", DftImFo), True)
      Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
      If KYWresult.Status = PromptStatus.OK Then
        Select Case KYWresult.StringResult.ToUpper
          Case "EXTENSION"
            Dim EXToptionK As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> File Extension:")
            EXToptionK.Keywords.Add("Bmp")
            EXToptionK.Keywords.Add("Gif")
            EXToptionK.Keywords.Add("Jpg")
            EXToptionK.Keywords.Add("Png")
            EXToptionK.Keywords.Add("Tif")
            ' The offered default is the stored extension, falling back to the current choice.
            EXToptionK.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                                     "ImgExt",
                                                                     DftImTp)
            Dim EXTresultK As PromptResult = SupExtEditor.ActEdt.GetKeywords(EXToptionK)
            If EXTresultK.Status = PromptStatus.OK Or EXTresultK.Status = PromptStatus.Keyword Then
              DftImTp = EXTresultK.StringResult
            End If
          Case "FOLDER"
            ' The dialog starts in the current image folder and offers no button for making new
            ' folders; only an OK result replaces the folder.
            Using FldrBrws As New System.Windows.Forms.FolderBrowserDialog
              With FldrBrws
                .Description = "Select Image Folder"
                .ShowNewFolderButton = False
                .SelectedPath = DftImFo
                Dim PathRslt As System.Windows.Forms.DialogResult = .ShowDialog()
                If PathRslt = System.Windows.Forms.DialogResult.OK Then
                  DftImFo = .SelectedPath
                End If
              End With
            End Using
          Case "MASK"
            Dim RegStrr As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Regex String:")
            RegStrr.DefaultValue = DftRegx
            Dim RegStrt As PromptResult = SupExtEditor.ActEdt.GetString(RegStrr)
            If RegStrt.Status = PromptStatus.OK Then
              DftRegx = RegStrt.StringResult
            End If
          Case "RELATIVE"
            Dim RELoptionK As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Relative Path:")
            RELoptionK.Keywords.Add("Yes")
            RELoptionK.Keywords.Add("No")
            RELoptionK.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", Locker, "RelPth",
                                                                     DftPthr)
            Dim RELresultK As PromptResult = SupExtEditor.ActEdt.GetKeywords(RELoptionK)
            If RELresultK.Status = PromptStatus.OK Or RELresultK.Status = PromptStatus.Keyword Then
              DftPthr = RELresultK.StringResult
            End If
          Case "TYPE"
            'Assume Name = Desc string
            DftUsTp = CStr(IIf(DftUsTp = "Desc", "Name", "Desc"))
        End Select
      ElseIf KYWresult.Status = PromptStatus.None Then
        'Save the Values
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "ImgFol", DftImFo)
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "ImgExt", DftImTp)
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "RegStr", DftRegx)
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "RelPth", DftPthr)
        Call SupExtRegistry.RegPutValue("MapWorks", Locker, "UseTyp", DftUsTp)
        'Collect List of points
        Using ACTTrance As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
          Dim ACTList As List(Of SurveyPoint) = Points.SelectPoints("")
          If ACTList.Count > 0 Then
            For Each ACTPnty As SurveyPoint In ACTList
              ' Desc searches the full description; Name searches the point number.
              Dim SCHString As String = CStr(IIf(DftUsTp = "Desc", ACTPnty.FullDescription, ACTPnty.Point))
              ' An empty match, or no match at all, leaves nothing to link for that point.
              Dim ImgString As String = Regex.Match(SCHString, DftRegx).ToString
              If SupExtStrings.IsValid(ImgString) Then
                ' The path is the folder, a backslash, the match and the lowercased extension, for
                ' example folder\0012.jpg.
                Dim FulAImag As String = DftImFo & "\" & ImgString & "." & DftImTp.ToLower
                ' A file that is not on disk is reported and that point is skipped.
                If IO.File.Exists(FulAImag) Then
                  Dim ACTNpath As String = FulAImag
                  Dim ACTOId As ObjectId = ACTPnty.ObjectId
                  Dim ACTEntt As Entity = CType(ACTOId.GetObject(OpenMode.ForWrite), Entity)
                  ' When Relative is Yes, the stored path is converted with GetRelativePath
                  ' against the drawing's full name.
                  If DftPthr.ToUpper = "YES" Then ACTNpath = SupGenSystem.GetRelativePath(DftDwFl, ACTNpath)
                  Using ACTLinks As HyperLinkCollection = ACTEntt.Hyperlinks
                    Dim ExtLink As Teigha.DatabaseServices.HyperLink = Nothing
                    If ACTLinks.Count > 0 Then
                      For Each ExsLink As Teigha.DatabaseServices.HyperLink In ACTLinks
                        ' Existing links are compared case-insensitively by name. The first match
                        ' is removed before the new link is added, so running the command again
                        ' does not pile up duplicate links.
                        If ExsLink.Name.ToUpper = ACTNpath.ToUpper Then
                          ExtLink = ExsLink
                          Exit For
                        End If
                      Next
                    End If
                    If ExtLink IsNot Nothing Then ACTLinks.Remove(ExtLink)
                    Using ACTLink As New Teigha.DatabaseServices.HyperLink
                      With ACTLink
                        .Name = ACTNpath
                        ' The link description is the file name without its extension.
                        .Description = IO.Path.GetFileNameWithoutExtension(ACTNpath)
                        ACTLinks.Add(ACTLink)
                      End With
                    End Using
                  End Using
                Else
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Image [" & FulAImag & "] Not Found", True)
                End If
              End If
            Next
          End If
          Call ACTTrance.Commit()
        End Using
        RDOnce = True
      Else
        RDOnce = True
      End If
    End While
  End Sub

  ''' <summary>
  ''' Places points along the line between two picked points at regular elevation steps. Each point
  ''' sits at the horizontal position where the straight grade from begin to end reaches that
  ''' elevation.
  ''' </summary>
  Public Sub Interp()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      'Get Points
      Dim PNToption As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If PNToption.ValPik Then
        Dim PNPik2 As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", PNToption.PntLoc)
        If PNPik2.ValPik Then
          Dim PNT_ELEV As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Begin Elev:")
          ' The default begin elevation is the integer part of the begin Z plus 1; for example,
          ' 101.7 gives 102.
          PNT_ELEV.DefaultValue = Fix(PNToption.PntLoc.Z) + 1
          Dim RES_ELEV As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PNT_ELEV)
          If RES_ELEV.Status = PromptStatus.OK Then
            Dim PNT_ELEV2 As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Increment:")
            PNT_ELEV2.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet",
                                                                "ElvInc", 1.0)
            Dim RES_ELEV2 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PNT_ELEV2)
            ' Only a positive increment goes on, and it is stored as the next default.
            If RES_ELEV2.Status = PromptStatus.OK AndAlso RES_ELEV2.Value > 0 Then
              Dim PntLst As New List(Of SurveyPoint)
              Call SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "ElvInc",
                                              RES_ELEV2.Value)
              ' The azimuth and horizontal distance of the begin-to-end line drive the placement;
              ' the rise is the end Z minus the begin Z.
              Dim ACTAnple As Double = SupGenMath.Azimuth(PNToption.PntLoc, PNPik2.PntLoc)
              'Get Distance
              Dim ACTHLen As Double = SupGenMath.Distance(PNToption.PntLoc, PNPik2.PntLoc, False)
              Dim ACTVLen As Double = PNPik2.PntLoc.Z - PNToption.PntLoc.Z
              ' ACTSlop is the horizontal run per unit of rise. With 100 units horizontal and 5
              ' units of rise, it is 20.
              Dim ACTSlop As Double = 1 / (ACTVLen / ACTHLen)
              ' Elevations run from the begin value up to the integer part of the end Z. With
              ' begin Z 100.5, end Z 105.5, 100 units horizontal, a start of 101 and an increment
              ' of 1, points are made at 101 to 105. They lie at 10, 30, 50, 70 and 90 units along
              ' the azimuth. When the end is lower than the start value, the loop makes no points.
              For ACTElev As Double = RES_ELEV.Value To Fix(PNPik2.PntLoc.Z) Step RES_ELEV2.Value
                Dim ACTDelt As Double = ACTElev - PNToption.PntLoc.Z
                Dim ACTFrac As Double = ACTSlop * ACTDelt
                Dim ACTPnto As Point3d = SupGenMath.PntPolar(PNToption.PntLoc, ACTAnple, ACTFrac, Double.MinValue)
                Dim ACTSurv As New SurveyPoint
                ACTSurv.Point = "<Auto>"
                ACTSurv.Northing = ACTPnto.Y
                ACTSurv.Easting = ACTPnto.X
                ACTSurv.Elevation = ACTElev
                ACTSurv.RawDescription = ""
                Call PntLst.Add(ACTSurv)
              Next
              ' Points.Add returns the points it created; fewer than requested triggers the error
              ' message.
              If Points.Add(PntLst, True, "").Count < PntLst.Count Then
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
              End If
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Reports distances, directions and curve data between picked points in one of four modes: arc
  ''' data around a hub, repeated point pairs, one hub to many points, or a running traverse.
  ''' </summary>
  Public Sub Inverse()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim UseRedl As Boolean = False
      Dim FMTform As String = SupGenFormat.FormatStr(CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC")), True)
      Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Method ")
      KYWoptions.Keywords.Add("Arc")
      KYWoptions.Keywords.Add("Normal")
      KYWoptions.Keywords.Add("Radial")
      KYWoptions.Keywords.Add("Sequential")
      KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntMulCmd",
                                                               "InvMth", "Normal")
      Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
      If KYWresult.Status = PromptStatus.OK Or KYWresult.Status = PromptStatus.Keyword Then
        ' The chosen method is stored before it runs.
        Dim ACTMthd As String = KYWresult.StringResult
        Call SupExtRegistry.RegPutValue("MapWorks", "PntMulCmd", "InvMth", ACTMthd)
        Select Case ACTMthd.ToUpper
          Case "ARC"
            Dim HubPtpk As Points.PickPoint = Points.SelectPoint("DS> Hub Point:", Nothing)
            If HubPtpk.ValPik Then
              Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Designate pick points in clockwise order !!!", True)
              Dim BegPtpk As Points.PickPoint = Points.SelectPoint("DS> 1st Point:", HubPtpk.PntLoc)
              If BegPtpk.ValPik Then
                Dim EndPtpk As Points.PickPoint = Points.SelectPoint("DS> 2nd Point:", HubPtpk.PntLoc)
                If EndPtpk.ValPik Then
                  Dim RadLen1 As Double = SupGenMath.Distance(HubPtpk.PntLoc, BegPtpk.PntLoc, False)
                  Dim RadLen2 As Double = SupGenMath.Distance(HubPtpk.PntLoc, EndPtpk.PntLoc, False)
                  ' The radius is the mean of the two hub distances; for example, 50.0 and 50.2
                  ' give 50.1.
                  Dim ArcRad As Double = (RadLen1 + RadLen2) * 0.5
                  Dim MdlPnt As Point3d = SupExtPoint3d.HalfWayTo(BegPtpk.PntLoc, EndPtpk.PntLoc)
                  ' A third arc point is found by going from the hub toward the chord midpoint by
                  ' the mean radius. The three points then fix the arc even when the two measured
                  ' radii differ slightly.
                  Dim ArcMid As Point3d = SupGenMath.PntPolar(HubPtpk.PntLoc, SupGenMath.Azimuth(HubPtpk.PntLoc, MdlPnt), ArcRad, Double.MinValue)

                  ' The variance between the two measured radii is printed as a percentage, next
                  ' to the mean.
                  SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                          "DS> Radius Variance " & SupGenDouble.Variance(RadLen1, RadLen2).ToString("0.0000") & "%, " & ArcRad.ToString("0.0000") & " Average", True)
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> " & StrDup(25, "-"), True)
                  Using ACTArco As New CircularArc3d(BegPtpk.PntLoc, ArcMid, EndPtpk.PntLoc)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcCot: " & SupExtCircularArc.ArcCotangent(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcLen: " & SupExtCircularArc.ArcLength3D(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ArcMid: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.ArcMidPoint(ACTArco), ""), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "BegAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.BeginAzimuth(ACTArco), 0), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "BulFac: " & SupExtCircularArc.BulgeFactor(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.ChordAzimuth(ACTArco), 0), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdBrg: " & SupGenFormat.FmtBearing(SupExtCircularArc.ChordAzimuth(ACTArco), 0, 0), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdLen: " & SupExtCircularArc.ChordDistance(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ChdMid: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.ChordMidPoint(ACTArco), ""), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "CrvDir: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.CurveDirection(ACTArco), 0), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DegCrv: " & SupExtCircularArc.DegreeOfCurve(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "EndAzi: " & SupGenFormat.FmtDmsAng(SupExtCircularArc.EndAzimuth(ACTArco), 0), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "ExtDis: " & SupExtCircularArc.ExternalDistance(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "IntAng: " & SupExtCircularArc.InteriorAngle(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "MidOrd: " & SupExtCircularArc.MiddleOrdinate(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "PntInt: " & SupExtPoint3d.ToStringXYZ(SupExtCircularArc.PointOfIntersection(ACTArco), ""), True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "RadLen: " & ACTArco.Radius.ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "SecAre: " & SupExtCircularArc.SecantArea(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "SegAre: " & SupExtCircularArc.SegmentArea(ACTArco).ToString, True)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "TanLen: " & SupExtCircularArc.TangentLength(ACTArco).ToString, True)
                  End Using
                End If
              End If
            End If
          Case "NORMAL"
            Dim RepInv As Boolean = False
            ' Pairs are inverted repeatedly until either pick is not valid.
            While Not RepInv
              Dim BegPnt As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
              If BegPnt.ValPik Then
                Dim EndPnt As Points.PickPoint = Points.SelectPoint("DS> Second Point:", BegPnt.PntLoc)
                If EndPnt.ValPik Then
                  Dim ViewExt As Extents3d = SupExtEditor.Extents(SupExtEditor.ActEdt)
                  ' When either point lies outside the current view extents, the view zooms to a
                  ' window around the two points before reporting.
                  If Not SupExtExtents3d.Encloses(ViewExt, BegPnt.PntLoc, True) Or Not SupExtExtents3d.Encloses(ViewExt, EndPnt.PntLoc, True) Then
                    Call SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, BegPnt.PntLoc, EndPnt.PntLoc, 0.1F)
                  End If
                  ' Each report prints the first point, then the line data from InverseMiddle,
                  ' then the second point.
                  Call InversePoint(BegPnt.PntNam, BegPnt.PntLoc)
                  Call InverseMiddle(BegPnt.PntLoc, EndPnt.PntLoc)
                  Call InversePoint(EndPnt.PntNam, EndPnt.PntLoc)
                  ' A temporary vector marks the pair. UseRedl records that vectors were drawn, so
                  ' the final Redraw runs.
                  SupExtEditor.ActEdt.DrawVector(BegPnt.PntLoc, EndPnt.PntLoc, 1, True)
                  UseRedl = True
                Else
                  RepInv = True
                End If
              Else
                RepInv = True
              End If
            End While
          Case "RADIAL"
            Dim HubPtpk As Points.PickPoint = Points.SelectPoint("DS> Hub Point:", Nothing)
            If HubPtpk.ValPik Then
              'Select Target Points
              Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Designate Target Points ...", True)
              ' The target points come from a selection set, not from single picks.
              Dim PntList As List(Of SurveyPoint) = Points.SelectPoints("")
              If PntList.Count > 0 Then
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, StrDup(50, "-"), True)
                ' The hub is printed again before each target, so every block of output stands
                ' alone between dashed lines.
                For Each ACTPoint As SurveyPoint In PntList
                  Call InversePoint(HubPtpk.PntNam, HubPtpk.PntLoc)
                  Call InverseMiddle(HubPtpk.PntLoc, ACTPoint.Location)
                  Call InversePoint(ACTPoint.Point, ACTPoint.Location)
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, StrDup(50, "-"), True)
                Next
              End If
            End If
          Case "SEQUENTIAL"
            Dim BeGPnt As Points.PickPoint = Points.SelectPoint("DS> First Point:", Nothing)
            If BeGPnt.ValPik Then
              Dim ACTDist As Double = 0.0
              Dim SeqDone As Boolean = False
              While Not SeqDone
                ' Each next pick rubber-bands from the previous point, because BeGPnt moves
                ' forward after every leg.
                Dim NxtPnto As Points.PickPoint = Points.SelectPoint("DS> Next Point:", BeGPnt.PntLoc)
                If NxtPnto.ValPik Then
                  Dim ViewExt As Extents3d = SupExtEditor.Extents(SupExtEditor.ActEdt)
                  If Not SupExtExtents3d.Encloses(ViewExt, BeGPnt.PntLoc, True) Or Not SupExtExtents3d.Encloses(ViewExt, NxtPnto.PntLoc, True) Then
                    Call SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, BeGPnt.PntLoc, NxtPnto.PntLoc, 0.1F)
                  End If
                  Call InversePoint(BeGPnt.PntNam, BeGPnt.PntLoc)
                  Call InverseMiddle(BeGPnt.PntLoc, NxtPnto.PntLoc)
                  Call InversePoint(NxtPnto.PntNam, NxtPnto.PntLoc)
                  ' Leg lengths are summed horizontally; legs of 10 and 15 give a total of 25.
                  ACTDist = ACTDist + SupGenMath.Distance(BeGPnt.PntLoc, NxtPnto.PntLoc, False)
                  SupExtEditor.ActEdt.DrawVector(BeGPnt.PntLoc, NxtPnto.PntLoc, 1, True)
                  BeGPnt = NxtPnto
                  UseRedl = True
                Else
                  SeqDone = True
                End If
              End While
              ' The running total is printed once, when the traverse ends.
              Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total Distance: " & ACTDist.ToString, True)
            End If
        End Select
      End If
      ' A redraw runs only when vectors were drawn.
      If UseRedl Then Call SupExtEditor.Redraw(SupExtEditor.ActEdt, Nothing, 1)
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates a point where two lines, each given by two picked points, intersect. Elevation and
  ''' description prompts appear only when the MapDefault flags ask for them, and the number comes
  ''' from Points.GetNext.
  ''' </summary>
  Public Sub Isect4Points()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim IswAnpL As Points.PickPoint = Points.SelectPoint("DS> Base Point One:", Nothing)
      If IswAnpL.ValPik Then
        Dim IswEndL As Points.PickPoint = Points.SelectPoint("DS> Ending Point One:", IswAnpL.PntLoc)
        If IswEndL.ValPik Then
          ' Each line is drawn in red as soon as it is defined, and the result is marked with a
          ' dot.
          SupExtEditor.DrawLine(SupExtEditor.ActEdt, IswAnpL.PntLoc, IswEndL.PntLoc, DrawColor.Red)
          Dim IswAnpR As Points.PickPoint = Points.SelectPoint("DS> Base Point Two:", Nothing)
          If IswAnpR.ValPik Then
            Dim IswEndR As Points.PickPoint = Points.SelectPoint("DS> Ending Point Two:", IswAnpR.PntLoc)
            If IswEndR.ValPik Then
              SupExtEditor.DrawLine(SupExtEditor.ActEdt, IswAnpR.PntLoc, IswEndR.PntLoc, DrawColor.Red)
              Dim WorkIsec As Point3d = Nothing
              ' PntIntDirDir writes the intersection into WorkIsec and returns a count; only a
              ' positive count creates a point.
              If SupGenMath.PntIntDirDir(IswAnpL.PntLoc, IswEndL.PntLoc, IswAnpR.PntLoc, IswEndR.PntLoc,
                                         WorkIsec) > 0 Then
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, WorkIsec, DrawColor.Brown)
                Dim NewPnty As New SurveyPoint
                ' Without the elevation prompt, or when it is cancelled, the new point keeps the
                ' elevation that a new SurveyPoint starts with.
                If MapDefault.PntPmtElv Then
                  Dim SELoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Point Elevation:")
                  Dim SELresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(SELoption)
                  If SELresult.Status = PromptStatus.OK Then
                    'Assign Point Elevation to Point
                    NewPnty.Elevation = SELresult.Value
                  End If
                End If
                'Query for Descriptions
                If MapDefault.PntPmtDes Then
                  Dim STRoption As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Point Description:")
                  Dim STRresult As PromptResult = SupExtEditor.ActEdt.GetString(STRoption)
                  If STRresult.Status = PromptStatus.OK Then
                    'Assign Point Description to Point
                    NewPnty.RawDescription = STRresult.StringResult
                  End If
                End If
                Dim AllPdes As New List(Of SurveyPoint)
                ' The number is taken from Points.GetNext before the point is added.
                NewPnty.Point = Points.GetNext().ToString
                NewPnty.Northing = WorkIsec.Y
                NewPnty.Easting = WorkIsec.X
                Call AllPdes.Add(NewPnty)
                ' Add is asked to create one point; a shorter result means it failed.
                If Points.Add(AllPdes, True, "").Count < AllPdes.Count Then
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
                End If
              End If
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    ' Temporary graphics are cleared after the transaction on every path, including cancelled
    ' prompts.
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point where two directions from two base points cross. Each direction is entered as
  ''' an angle and converted with Math2Azimuth; the rest follows the same steps as Isect4Points.
  ''' </summary>
  Public Sub IsectBrgBrg()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim IsecAnpL As Points.PickPoint = Points.SelectPoint("DS> Base Point One:", Nothing)
      If IsecAnpL.ValPik Then
        Dim IsecDirL As PromptAngleOptions = New PromptAngleOptions(vbCrLf + "DS> Direction One:")
        IsecDirL.BasePoint = IsecAnpL.PntLoc
        IsecDirL.UseBasePoint = True
        IsecDirL.UseAngleBase = False
        Dim IsecAziL As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(IsecDirL)
        If IsecAziL.Status = PromptStatus.OK Then
          ' The angle from GetAngle is turned into an azimuth so that DrawArrow and PntPolar
          ' receive the same kind of direction.
          Dim IsecAzmL As Double = SupGenMath.Math2Azimuth(IsecAziL.Value)
          SupExtEditor.DrawArrow(SupExtEditor.ActEdt, IsecAnpL.PntLoc, IsecAzmL, DrawColor.Brown)
          Dim IsecAnpR As Points.PickPoint = Points.SelectPoint("DS> Base Point Two:", Nothing)
          If IsecAnpR.ValPik Then
            Dim IsecDirR As PromptAngleOptions = New PromptAngleOptions(vbCrLf + "DS> Direction Two:")
            IsecDirR.BasePoint = IsecAnpR.PntLoc
            IsecDirR.UseBasePoint = True
            IsecDirR.UseAngleBase = False
            Dim IsecAziR As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(IsecDirR)
            If IsecAziR.Status = PromptStatus.OK Then
              Dim CalcIsec As Point3d = Point3d.Origin
              Dim IsecAzmR As Double = SupGenMath.Math2Azimuth(IsecAziR.Value)
              SupExtEditor.DrawArrow(SupExtEditor.ActEdt, IsecAnpR.PntLoc, IsecAzmR, DrawColor.Brown)
              ' A second point 100 units along each azimuth gives each line the two points that
              ' PntIntDirDir takes.
              Dim IsecEndL As Point3d = SupGenMath.PntPolar(IsecAnpL.PntLoc, IsecAzmL, 100, Double.MinValue)
              Dim IsecEndR As Point3d = SupGenMath.PntPolar(IsecAnpR.PntLoc, IsecAzmR, 100, Double.MinValue)
              ' Only a positive result count creates a point; otherwise the command ends with
              ' nothing added.
              If SupGenMath.PntIntDirDir(IsecAnpL.PntLoc, IsecEndL, IsecAnpR.PntLoc, IsecEndR, CalcIsec) > 0 Then
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, CalcIsec, DrawColor.Brown)
                Dim NewPnty As New SurveyPoint
                If MapDefault.PntPmtElv Then
                  Dim SELoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Point Elevation:")
                  Dim SELresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(SELoption)
                  If SELresult.Status = PromptStatus.OK Then
                    'Assign Point Elevation to Point
                    NewPnty.Elevation = SELresult.Value
                  End If
                End If
                'Query for Descriptions
                If MapDefault.PntPmtDes Then
                  Dim STRoption As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Point Description:")
                  Dim STRresult As PromptResult = SupExtEditor.ActEdt.GetString(STRoption)
                  If STRresult.Status = PromptStatus.OK Then
                    'Assign Point Description to Point
                    NewPnty.RawDescription = STRresult.StringResult
                  End If
                End If
                Dim AllPdes As New List(Of SurveyPoint)
                NewPnty.Point = Points.GetNext().ToString
                NewPnty.Northing = CalcIsec.Y
                NewPnty.Easting = CalcIsec.X
                Call AllPdes.Add(NewPnty)
                If Points.Add(AllPdes, True, "").Count < AllPdes.Count Then
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
                End If
              End If
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point where a direction from one base point meets a circle of given radius around a
  ''' second point. Up to two intersections are possible; with two, the user picks near the one
  ''' wanted.
  ''' </summary>
  Public Sub IsectBrgDis()
    'Intersection Between and Offset
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim BaseEnd As Points.PickPoint = Points.SelectPoint("DS> Base Point:", Nothing)
      If BaseEnd.ValPik Then
        Dim DirBeg As PromptAngleOptions = New PromptAngleOptions(vbCrLf + "DS> Direction:")
        DirBeg.BasePoint = BaseEnd.PntLoc
        DirBeg.UseBasePoint = True
        DirBeg.UseAngleBase = False
        Dim DirRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetAngle(DirBeg)
        If DirRes1.Status = PromptStatus.OK Then
          Dim BaseAzm As Double = SupGenMath.Math2Azimuth(DirRes1.Value)
          SupExtEditor.DrawArrow(SupExtEditor.ActEdt, BaseEnd.PntLoc, BaseAzm, DrawColor.Brown)
          Dim OfseEnd As Points.PickPoint = Points.SelectPoint("DS> Radial Point:", Nothing)
          If OfseEnd.ValPik Then
            Dim DisOpt1 As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Radial Distance:")
            DisOpt1.UseBasePoint = True
            DisOpt1.BasePoint = OfseEnd.PntLoc
            Dim DisRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DisOpt1)
            If DisRes1.Status = PromptStatus.OK Then
              Dim NewPnty As New SurveyPoint
              Dim AllPass As Boolean = False
              ' The radial point is marked before the intersection search so the circle's centre
              ' stays visible.
              SupExtEditor.DrawDot(SupExtEditor.ActEdt, OfseEnd.PntLoc, DrawColor.Brown)
              ' The direction line is given an end 32000 units along the azimuth for PntIntDirDis.
              Dim BrgEnd As Point3d = SupGenMath.PntPolar(BaseEnd.PntLoc, BaseAzm, 32000, Double.MinValue)
              Dim FstIntr As Point3d = Nothing
              Dim ScdIntr As Point3d = Nothing
              ' PntIntDirDis fills FstIntr and ScdIntr and returns how many were found. Any count
              ' other than 1 or 2 reports no intersection.
              Dim IsecQty As Integer = SupGenMath.PntIntDirDis(BaseEnd.PntLoc, BrgEnd, OfseEnd.PntLoc, DisRes1.Value, FstIntr, ScdIntr)
              Dim FinIsec As Point3d = Nothing
              Select Case IsecQty
                Case 1
                  SupExtEditor.DrawArrow(SupExtEditor.ActEdt, OfseEnd.PntLoc, SupGenMath.Azimuth(OfseEnd.PntLoc, FstIntr), DrawColor.Brown)
                  FinIsec = FstIntr
                  AllPass = True
                Case 2
                  'Both Points Will Have to Be Evaluated
                  SupExtEditor.GrMarker(FstIntr, 1)
                  SupExtEditor.GrMarker(ScdIntr, 1)
                  SupExtEditor.GrArrow(OfseEnd.PntLoc, SupGenMath.Azimuth(OfseEnd.PntLoc, FstIntr), 1)
                  SupExtEditor.GrArrow(OfseEnd.PntLoc, SupGenMath.Azimuth(OfseEnd.PntLoc, ScdIntr), 1)
                  'Get Picking Point
                  Dim PNToptions As PromptPointOptions = New PromptPointOptions(vbCrLf + "DS> Pick Near Desired Point:")
                  Dim PNTresult As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PNToptions)
                  If PNTresult.Status = PromptStatus.OK Then
                    ' The candidate nearer the pick wins, and a tie goes to the first. A pick 3
                    ' units from the first candidate and 7 from the second selects the first.
                    FinIsec = CType(IIf(SupGenMath.Distance(PNTresult.Value, FstIntr, False) <= SupGenMath.Distance(PNTresult.Value, ScdIntr, False), FstIntr, ScdIntr), Point3d)
                    AllPass = True
                  End If
                Case Else
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Intersection Found !!!", True)
              End Select
              ' AllPass is set only when an intersection was chosen, so a cancelled choice creates
              ' nothing.
              If AllPass Then
                If MapDefault.PntPmtElv Then
                  Dim ELVoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Point Elevation:")
                  Dim ELVresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ELVoption)
                  If ELVresult.Status = PromptStatus.OK Then
                    NewPnty.Elevation = ELVresult.Value
                  End If
                End If
                'Query for Descriptions
                If MapDefault.PntPmtDes Then
                  Dim STRoption As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Point Description:")
                  Dim STRresult As PromptResult = SupExtEditor.ActEdt.GetString(STRoption)
                  If STRresult.Status = PromptStatus.OK Then
                    NewPnty.RawDescription = STRresult.StringResult
                  End If
                End If
                Dim AllPdes As New List(Of SurveyPoint)
                NewPnty.Point = Points.GetNext().ToString
                NewPnty.Northing = FinIsec.Y
                NewPnty.Easting = FinIsec.X
                Call AllPdes.Add(NewPnty)
                If Points.Add(AllPdes, True, "").Count < AllPdes.Count Then
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating Point !!!", True)
                End If
              End If
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates a point at one of the two intersections of circles drawn at an entered distance around
  ''' each of two base points. The user picks near the intersection wanted.
  ''' </summary>
  Public Sub IsectDisDis()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim BaseEnd As Points.PickPoint = Points.SelectPoint("DS> Base Point One:", Nothing)
      If BaseEnd.ValPik Then
        Dim DisOpt0 As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Distance One:")
        DisOpt0.UseBasePoint = True
        DisOpt0.BasePoint = BaseEnd.PntLoc
        Dim DisRes0 As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DisOpt0)
        If DisRes0.Status = PromptStatus.OK Then
          Dim OfseEnd As Points.PickPoint = Points.SelectPoint("DS> Base Point Two:", Nothing)
          If OfseEnd.ValPik Then
            Dim DisOpt1 As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Distance Two:")
            DisOpt1.UseBasePoint = True
            DisOpt1.BasePoint = OfseEnd.PntLoc
            Dim DisRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DisOpt1)
            If DisRes1.Status = PromptStatus.OK Then
              Dim FstIntr As Point3d = Nothing
              Dim ScdIntr As Point3d = Nothing
              ' PntIntDisDis returns False when the circles do not meet, which reports no
              ' intersection. Otherwise both candidates are marked, with arrows from both base
              ' points.
              If SupGenMath.PntIntDisDis(BaseEnd.PntLoc, DisRes0.Value, OfseEnd.PntLoc, DisRes1.Value, FstIntr, ScdIntr) Then
                SupExtEditor.GrMarker(FstIntr, 1)
                SupExtEditor.GrMarker(ScdIntr, 1)
                SupExtEditor.GrArrow(BaseEnd.PntLoc, SupGenMath.Azimuth(BaseEnd.PntLoc, FstIntr), 1)
                SupExtEditor.GrArrow(BaseEnd.PntLoc, SupGenMath.Azimuth(BaseEnd.PntLoc, ScdIntr), 1)
                SupExtEditor.GrArrow(OfseEnd.PntLoc, SupGenMath.Azimuth(OfseEnd.PntLoc, FstIntr), 1)
                SupExtEditor.GrArrow(OfseEnd.PntLoc, SupGenMath.Azimuth(OfseEnd.PntLoc, ScdIntr), 1)
                'Query for Desired Point Relative to the Two Intersecting Points
                'Get Relevent Point
                Dim PNToptions As PromptPointOptions = New PromptPointOptions(vbCrLf + "DS> Pick Near Desired Point:")
                Dim PNTresult As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PNToptions)
                If PNTresult.Status = PromptStatus.OK Then
                  Dim NewPnty As New SurveyPoint
                  ' The candidate nearer the pick is used, and ties go to the first.
                  Dim FinIsec As Point3d = CType(IIf(SupGenMath.Distance(PNTresult.Value, FstIntr, False) <= SupGenMath.Distance(PNTresult.Value, ScdIntr, False), FstIntr, ScdIntr), Point3d)
                  If MapDefault.PntPmtElv Then
                    Dim ELVoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Point Elevation:")
                    Dim ELVresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ELVoption)
                    If ELVresult.Status = PromptStatus.OK Then
                      NewPnty.Elevation = ELVresult.Value
                    End If
                  End If
                  'Query for Descriptions
                  If MapDefault.PntPmtDes Then
                    Dim STRoption As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Point Description:")
                    Dim STRresult As PromptResult = SupExtEditor.ActEdt.GetString(STRoption)
                    If STRresult.Status = PromptStatus.OK Then
                      NewPnty.RawDescription = STRresult.StringResult
                    End If
                  End If
                  Dim AllPdes As New List(Of SurveyPoint)
                  NewPnty.Point = Points.GetNext().ToString
                  NewPnty.Northing = FinIsec.Y
                  NewPnty.Easting = FinIsec.X
                  Call AllPdes.Add(NewPnty)
                  If Points.Add(AllPdes, True, "").Count < AllPdes.Count Then
                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating Point !!!", True)
                  End If
                End If
              Else
                Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Intersection Found !!!", True)
              End If
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Prints the number, northing, easting, elevation and full description of each selected point.
  ''' Coordinates are formatted with the pattern SupGenFormat.FormatStr builds from LUPREC.
  ''' </summary>
  Public Sub List()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      Dim ACTList As List(Of SurveyPoint) = Points.SelectPoints("")
      If ACTList.Count > 0 Then
        Dim ACTForm As String = SupGenFormat.FormatStr(CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("LUPREC")), True)
        'Scan the List for the Operation
        For Each ACTPnty As SurveyPoint In ACTList
          SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("{0}  {1}  {2}  {3}  {4}",
                                                                     ACTPnty.Point, ACTPnty.Northing.ToString(ACTForm),
                                                                     ACTPnty.Easting.ToString(ACTForm),
                                                                     ACTPnty.Elevation.ToString(ACTForm),
                                                                     ACTPnty.FullDescription), True)
        Next
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates points offset left and right of a base line. Each horizontal distance locates a
  ''' station along the line from the begin point. At each station, a left offset and a right offset
  ''' may be entered, and each accepted one adds a point. Enter at the distance prompt ends the
  ''' loop, and all collected points are added at once.
  ''' </summary>
  Public Sub Offset()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim BeginPnt As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If BeginPnt.ValPik Then
        Dim ENDing As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", BeginPnt.PntLoc)
        If ENDing.ValPik Then
          ' The azimuth and the slope, horizontal and vertical lengths of the line are echoed
          ' once, labelled S, H and V.
          Dim LinAnpl As Double = SupGenMath.Azimuth(BeginPnt.PntLoc, ENDing.PntLoc)
          Dim LinZlen As Double = SupGenMath.Distance(BeginPnt.PntLoc, ENDing.PntLoc, True)
          Dim LinHlen As Double = SupGenMath.Distance(BeginPnt.PntLoc, ENDing.PntLoc, False)
          Dim LinVlen As Double = ENDing.PntLoc.Z - BeginPnt.PntLoc.Z
          SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                  "(" & BeginPnt.PntNam & ">" & ENDing.PntNam & ")  S:" & LinZlen.ToString("0.000") & "  H:" & LinHlen.ToString("0.000") & "  V:" & LinVlen.ToString("0.000"), True)

          Dim NewPnts As New List(Of SurveyPoint)
          Dim DisDone As Boolean = False
          SupExtEditor.DrawClear(SupExtEditor.ActEdt)
          While Not DisDone
            Dim DISoption As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Horizontal Distance:")
            ' AllowNone lets Enter end the loop, because any status other than OK sets DisDone.
            DISoption.AllowNone = True
            DISoption.UseBasePoint = True
            DISoption.BasePoint = BeginPnt.PntLoc
            Dim DISresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DISoption)
            If DISresult.Status = PromptStatus.OK Then
              'Locate Point on Line
              Dim StdPnt As Point3d = SupGenMath.PntPolar(BeginPnt.PntLoc, LinAnpl, DISresult.Value, Double.MinValue)
              'Draw the Base Line
              SupExtEditor.GrDraw(BeginPnt.PntLoc, StdPnt, -1, False)
              'Handle Offsets Left, Right & Both Left and Right
              'Next, Process Left Option (Don't Distinguish Between an Input Left or Right Distance)
              'Receive & Process a Normal Left Distance For a Standard Offset Left Handler
              Dim OFLazm As Double = SupGenMath.Azimuth(StdPnt, BeginPnt.PntLoc)
              SupExtEditor.GrMarker(StdPnt, -1)
              SupExtEditor.GrArrow(StdPnt, OFLazm + 90, -1)
              Dim LOFOption As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Left Offset:")
              LOFOption.AllowNone = True
              LOFOption.UseBasePoint = True
              LOFOption.BasePoint = StdPnt
              Dim LOFResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(LOFOption)
              ' The left offset is optional; Enter skips it and still asks for the right one.
              If LOFResult.Status = PromptStatus.OK Then
                Dim ACTOfst As Point3d = SupGenMath.PntPolar(StdPnt, OFLazm + 90, LOFResult.Value, Double.MinValue)
                Dim OFFPoint As New SurveyPoint
                OFFPoint.Point = "<Auto>"
                OFFPoint.Northing = ACTOfst.Y
                OFFPoint.Easting = ACTOfst.X
                ' Offset points take the Z of the station point.
                OFFPoint.Elevation = StdPnt.Z
                OFFPoint.RawDescription = ""
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, OFFPoint.Location, DrawColor.Brown)
                Call NewPnts.Add(OFFPoint)
              End If
              'Next Process the OffSet Right Point Distance Locator
              SupExtEditor.GrMarker(StdPnt, -1)
              SupExtEditor.GrArrow(StdPnt, OFLazm + 90, -1)
              SupExtEditor.GrMarker(StdPnt, -1)
              SupExtEditor.GrArrow(StdPnt, OFLazm + 270, -1)
              Dim ROFOption As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & "DS> Right Offset:")
              ROFOption.AllowNone = True
              ROFOption.UseBasePoint = True
              ROFOption.BasePoint = StdPnt
              Dim ROFResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(ROFOption)
              If ROFResult.Status = PromptStatus.OK Then
                Dim ACTOfst As Point3d = SupGenMath.PntPolar(StdPnt, OFLazm + 270, ROFResult.Value, Double.MinValue)
                Dim OFFPoint As New SurveyPoint
                OFFPoint.Point = "<Auto>"
                OFFPoint.Northing = ACTOfst.Y
                OFFPoint.Easting = ACTOfst.X
                OFFPoint.Elevation = StdPnt.Z
                OFFPoint.RawDescription = ""
                SupExtEditor.DrawDot(SupExtEditor.ActEdt, OFFPoint.Location, DrawColor.Brown)
                Call NewPnts.Add(OFFPoint)
              End If
              SupExtEditor.GrMarker(StdPnt, -1)
              SupExtEditor.GrArrow(StdPnt, OFLazm + 270, -1)
              'Draw the Base Line
              SupExtEditor.GrDraw(BeginPnt.PntLoc, StdPnt, -1, False)
            Else
              DisDone = True
            End If
          End While
          SupExtEditor.DrawClear(SupExtEditor.ActEdt)
          ' All offset points from every station are added in one call after the loop.
          If Points.Add(NewPnts, True, "").Count < NewPnts.Count Then
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Creates points along the line between two picked points at entered horizontal distances from
  ''' the begin point. Elevations are interpolated along the grade, and each description names the
  ''' two points and the distance.
  ''' </summary>
  Public Sub OnLine()
    ' Clearing first removes temporary graphics left by earlier commands before this one draws its
    ' line, start marker and direction arrow.
    Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim BeginPnt As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If BeginPnt.ValPik Then
        Dim ENDing As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", BeginPnt.PntLoc)
        If ENDing.ValPik Then
          Dim LinAnpl As Double = SupGenMath.Azimuth(BeginPnt.PntLoc, ENDing.PntLoc)
          Dim LinZlen As Double = SupGenMath.Distance(BeginPnt.PntLoc, ENDing.PntLoc, True)
          Dim LinHlen As Double = SupGenMath.Distance(BeginPnt.PntLoc, ENDing.PntLoc, False)
          Dim LinVlen As Double = ENDing.PntLoc.Z - BeginPnt.PntLoc.Z
          SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                  "(" & BeginPnt.PntNam & ">" & ENDing.PntNam & ")  S:" & LinZlen.ToString("0.000") & "  H:" & LinHlen.ToString("0.000") & "  V:" & LinVlen.ToString("0.000"), True)
          SupExtEditor.DrawLine(SupExtEditor.ActEdt, BeginPnt.PntLoc, ENDing.PntLoc, DrawColor.White)
          SupExtEditor.DrawTriangle(SupExtEditor.ActEdt, BeginPnt.PntLoc, DrawColor.Cyan)
          SupExtEditor.DrawArrow(SupExtEditor.ActEdt, ENDing.PntLoc, LinAnpl, DrawColor.Cyan)
          Dim NewPnts As New List(Of SurveyPoint)
          Dim DisDone As Boolean = False
          While Not DisDone
            Dim DISoption As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf + "DS> Horizontal Distance:")
            DISoption.AllowNone = True
            DISoption.UseBasePoint = True
            ' The rubber band for the distance starts at the begin point's X and Y, at Z 0.
            DISoption.BasePoint = New Point3d(BeginPnt.PntLoc.X, BeginPnt.PntLoc.Y, 0)
            Dim DISresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DISoption)
            If DISresult.Status = PromptStatus.OK Then
              Dim StdPnt As Point3d = SupGenMath.PntPolar(BeginPnt.PntLoc, LinAnpl, DISresult.Value, Double.MinValue)
              Dim StdSurv As New SurveyPoint
              StdSurv.Point = "<Auto>"
              StdSurv.Northing = StdPnt.Y
              StdSurv.Easting = StdPnt.X
              ' The grade share added to StdPnt.Z is LinVlen times the distance over the
              ' horizontal length. For a rise of 10 over 200 units, a distance of 50 adds 2.5.
              StdSurv.Elevation = StdPnt.Z + (LinVlen * (DISresult.Value / LinHlen))
              StdSurv.RawDescription = BeginPnt.PntNam & ":" & ENDing.PntNam & "@" & DISresult.Value.ToString("0.00")
              SupExtEditor.DrawDot(SupExtEditor.ActEdt, StdSurv.Location, DrawColor.Cyan)
              ' UpdateScreen shows each new dot before the next prompt.
              SupExtEditor.ActEdt.UpdateScreen()
              Call NewPnts.Add(StdSurv)
            Else
              DisDone = True
            End If
          End While
          If Points.Add(NewPnts, True, "").Count < NewPnts.Count Then
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Creates one point at the ending point's position, with an elevation set by a percent slope
  ''' from the begin point.
  ''' </summary>
  Public Sub OnSlope()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim BeginPnt As Points.PickPoint = Points.SelectPoint("DS> Begin Point:", Nothing)
      If BeginPnt.ValPik Then
        Dim ENDing As Points.PickPoint = Points.SelectPoint("DS> Ending Point:", BeginPnt.PntLoc)
        If ENDing.ValPik Then
          SupExtEditor.DrawLine(SupExtEditor.ActEdt, BeginPnt.PntLoc, ENDing.PntLoc, DrawColor.Green)
          SupExtEditor.DrawArrow(SupExtEditor.ActEdt, SupExtPoint3d.HalfWayTo(BeginPnt.PntLoc, ENDing.PntLoc),
                                 SupGenMath.Azimuth(BeginPnt.PntLoc, ENDing.PntLoc), DrawColor.White)
          SupExtEditor.DrawDot(SupExtEditor.ActEdt, ENDing.PntLoc, DrawColor.Blue)
          Dim SlopOption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Percent Slope:")
          ' Zero is refused. The fallback default is 10 percent, and the entered value is stored
          ' for next time.
          SlopOption.AllowZero = False
          SlopOption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet",
                                                                     "PerSlp", 10.0)
          Dim SlopResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(SlopOption)
          If SlopResult.Status = PromptStatus.OK Then
            Call SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PerSlp", SlopResult.Value)
            Dim XLin As Double = SupGenMath.Distance(BeginPnt.PntLoc, ENDing.PntLoc, False)
            Dim NewPnty As New SurveyPoint
            NewPnty.Point = "<Auto>"
            NewPnty.Location = ENDing.PntLoc
            ' The elevation is the begin Z plus the horizontal distance times percent/100; 80
            ' units at 2.5 percent adds 2.0.
            SupExtPoint3d.SetElevAbsolute(NewPnty.Location, BeginPnt.PntLoc.Z + (XLin * (SlopResult.Value / 100)))
            Dim NewPnts() As SurveyPoint = {NewPnty}
            Dim SatPnts As New List(Of SurveyPoint)(NewPnts)
            If Points.Add(SatPnts, True, "").Count < SatPnts.Count Then
              Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Creating One or More Points !!!", True)
            End If
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
  End Sub

  ''' <summary>
  ''' Changes the block references of the selected points: their layer, their rotation by one of
  ''' four methods, or their scale about each point's own position.
  ''' </summary>
  Public Sub Properties()
    'Set Top-Level Object
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      'Select the Points
      Dim PntList As List(Of SurveyPoint) = Points.SelectPoints("")
      If PntList.Count > 0 Then
        'Report How Many Points
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of " & "(" & PntList.Count.ToString & ")" &
                                " Points Selected.", True)
        Dim TopOption As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Property Option:")
        TopOption.Keywords.Add("Layer")
        TopOption.Keywords.Add("Rotation")
        TopOption.Keywords.Add("Scale")
        TopOption.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp",
                                                                "PrpOpt", "Rotation")
        Dim TopResult As PromptResult = SupExtEditor.ActEdt.GetKeywords(TopOption)
        If TopResult.Status = PromptStatus.OK Then
          'Save the Operation
          Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "PrpOpt",
                                          TopResult.StringResult)
          Select Case TopResult.StringResult
            Case "Layer"
              'Get the New Name
              Dim LayOption As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> New Layer: ")
              LayOption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp",
                                                                        "LayNam", "Points")
              Dim LayResult As PromptResult = SupExtEditor.ActEdt.GetString(LayOption)
              If LayResult.Status = PromptStatus.OK Then
                'Save the Registry Value
                Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "LayNam",
                                                LayResult.StringResult)
                ' LayerAdd supplies the layer id, and every selected point's block reference is
                ' moved to that layer.
                Dim LayerId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, LayResult.StringResult, -1)
                'Change Selected Items Accordingly
                For Each PntRec As SurveyPoint In PntList
                  Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(
                    OpenMode.ForWrite), BlockReference)
                  SurBkrf.LayerId = LayerId
                Next
              End If
            Case "Rotation"
              'Current Rotation Method
              Dim ROToption As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Rotation Method:")
              ROToption.Keywords.Add("Absolute")
              ROToption.Keywords.Add("Linework")
              ROToption.Keywords.Add("Relative")
              ROToption.Keywords.Add("Twisthorz")
              ROToption.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp",
                                                                      "RotOpt", "Absolute")
              Dim ROTresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(ROToption)
              If ROTresult.Status = PromptStatus.OK Then
                'Save the Value
                Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotOpt",
                                                ROTresult.StringResult)
                Select Case ROTresult.StringResult
                  Case "Absolute"
                    'Get the New Rotation Value
                    Dim ABSoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Rotation (Azimuth)")
                    ABSoption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks",
                                                                              "PntEdtPrp",
                                                                              "RotAbs", 90.0)
                    Dim ABSresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ABSoption)
                    If ABSresult.Status = PromptStatus.OK Then
                      ' The azimuth entered at the prompt is converted by Azimuth2Math into the
                      ' angle that is compared with the block's Rotation.
                      Dim FinAngle As Double = SupGenMath.Azimuth2Math(ABSresult.Value)
                      'Save Azimuth Value
                      Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotAbs",
                                                      ABSresult.Value)
                      For Each PntRec As SurveyPoint In PntList
                        Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(
                          OpenMode.ForWrite), BlockReference)
                        ' Blocks already within 0.0001 of the target are left alone. Others turn
                        ' by the difference about their own position, so they end at the target.
                        If Not SupGenDouble.FuzzEqual(SurBkrf.Rotation, FinAngle, 0.0001) Then
                          Dim DifAngle As Double = FinAngle - SurBkrf.Rotation
                          'Get Rotation Angle
                          SurBkrf.TransformBy(Matrix3d.Rotation(DifAngle, New Vector3d(0, 0, 1), SurBkrf.Position))
                        End If
                      Next
                    End If
                  Case "Linework"
                    'Collect the Line Work Entity
                    Dim LinePnts As New PromptEntityOptions(vbLf & "DS> Select Linear Object: ")
                    LinePnts.SetRejectMessage(vbLf & "DS> Selection Error !")
                    Dim LineRslt As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(LinePnts)
                    If LineRslt.Status = PromptStatus.OK Then
                      Dim ACTLine As Entity = CType(LineRslt.ObjectId.GetObject(OpenMode.ForRead), Entity)
                      ' Any entity is accepted at the prompt, and TryCast gives the curve used for
                      ' direction.
                      Dim ACTCrve As Curve = TryCast(ACTLine, Curve)
                      For Each PntRec As SurveyPoint In PntList
                        'Determine the Direction of the Item
                        Dim PntDirc As Double = SupExtCurve.DirectionAtPoint(ACTCrve, PntRec.Location, 0.01)
                        ' A NaN from SupExtCurve.DirectionAtPoint skips that point, leaving its
                        ' rotation unchanged.
                        If Not Double.IsNaN(PntDirc) Then
                          'Convert to Math Azimuth
                          Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(
                            OpenMode.ForWrite), BlockReference)
                          ' Subtracting the current rotation turns the block to the curve
                          ' direction instead of adding to its rotation.
                          Dim PntTang As Double = SupGenMath.Azimuth2Math(PntDirc) - SurBkrf.Rotation
                          SurBkrf.TransformBy(Matrix3d.Rotation(PntTang, New Vector3d(0, 0, 1), SurBkrf.Position))
                        End If
                      Next
                    End If
                  Case "Relative"
                    Dim DIFoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Rotation Angle")
                    DIFoption.AllowZero = False
                    DIFoption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks",
                                                                              "PntEdtPrp",
                                                                              "RotRel", 90.0)
                    Dim DIFresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DIFoption)
                    If DIFresult.Status = PromptStatus.OK Then
                      Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "RotRel",
                                                      DIFresult.Value)
                      For Each PntRec As SurveyPoint In PntList
                        'Get the Point
                        Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(
                          OpenMode.ForWrite), BlockReference)
                        ' The entered degrees are converted with Deg2Rad and passed through
                        ' Inverted. Each block then turns by that amount about its position.
                        Dim FNLAngle As Double = SupGenDouble.Inverted(SupGenMath.Deg2Rad(DIFresult.Value))
                        SurBkrf.TransformBy(Matrix3d.Rotation(FNLAngle, New Vector3d(0, 0, 1), SurBkrf.Position))
                      Next
                    End If
                  Case "Twisthorz"
                    Dim VIETwist As Double = CType(Bricscad.ApplicationServices.Application.GetSystemVariable(
                      "VIEWTWIST"), Double)
                    For Each PntRec As SurveyPoint In PntList
                      Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(
                        OpenMode.ForWrite), BlockReference)
                      ' Rotating by -Rotation - VIEWTWIST leaves each block at a rotation of
                      ' -VIEWTWIST, so it reads level in the twisted view. With a rotation of 0.3
                      ' and a twist of 0.5, the turn is -0.8, ending at -0.5.
                      Dim SurBang As Double = -SurBkrf.Rotation - VIETwist
                      SurBkrf.TransformBy(
                        Matrix3d.Rotation(SurBang, New Vector3d(0, 0, 1), SurBkrf.Position))
                    Next
                End Select
              End If
            Case "Scale"
              Dim SCLoption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Scale Factor:")
              ' Only positive factors are accepted. Each block scales about its own position, so
              ' the points do not move.
              SCLoption.AllowZero = False
              SCLoption.AllowNegative = False
              SCLoption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtPrp",
                                                                        "SclFac", 0.5)
              Dim SCLresult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(SCLoption)
              If SCLresult.Status = PromptStatus.OK Then
                Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtPrp", "SclFac",
                                                SCLresult.Value)
                For Each PntRec As SurveyPoint In PntList
                  'Get the Drawing Object Associated with Each of the Records
                  Dim SurBkrf As BlockReference = CType(PntRec.ObjectId.GetObject(OpenMode.ForWrite
                    ), BlockReference)
                  SurBkrf.TransformBy(Matrix3d.Scaling(SCLresult.Value, SurBkrf.Position))
                Next
              End If
          End Select
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Renumbers points by one of three modes and writes the new numbers into the number attributes
  ''' of each point block. Every current number is collected first, so the Increment and Sequential
  ''' modes can refuse numbers already in use.
  ''' </summary>
  Public Sub Renumber()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      ' All points are read so that their current numbers can be checked for clashes.
      Dim AllPnts As List(Of SurveyPoint) = Points.GetAll()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      Dim CurNums As New List(Of String)
      For Each PntRec As SurveyPoint In AllPnts
        Call CurNums.Add(PntRec.Point)
      Next
      'Get the Renumber Option
      Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Renumber Option ")
      KYWoptions.Keywords.Add("Database")
      KYWoptions.Keywords.Add("Increment")
      KYWoptions.Keywords.Add("Sequential")
      KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntEdtRen",
                                                               "DefOpt", "Database")
      Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
      If KYWresult.Status = PromptStatus.OK Then
        'Save Registry
        Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtRen", "DefOpt",
                                        KYWresult.StringResult)
        ' RenList collects every record whose number changed; only those have their attributes
        ' rewritten below.
        Dim RenList As New List(Of SurveyPoint)
        Select Case KYWresult.StringResult
          Case "Database"
            Dim STRorder As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf + "DS> Starting Number: ")
            STRorder.AllowZero = False
            STRorder.AllowNegative = False
            STRorder.DefaultValue = 1
            STRorder.UseDefaultValue = True
            Dim STRresult As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(STRorder)
            If STRresult.Status = PromptStatus.OK Then
              ' Database renumbers every point, in the order GetAll returned them, from the start
              ' value up. There is no clash check because every number is replaced.
              Dim PtyBase As Integer = STRresult.Value
              For Each PntRec As SurveyPoint In AllPnts
                PntRec.Point = PtyBase.ToString
                Call RenList.Add(PntRec)
                PtyBase = PtyBase + 1
              Next
            End If
          Case "Increment"
            'Point Selection Set
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
            Dim AreaPnts As List(Of SurveyPoint) = Points.SelectPoints("")
            If AreaPnts.Count > 0 Then
              Dim ADNSstr As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf + "DS> Amount to add (- to subtract): "
                )
              ADNSstr.AllowZero = False
              ADNSstr.AllowNegative = True
              Dim ADNSres As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(ADNSstr)
              If ADNSres.Status = PromptStatus.OK Then
                Dim ADMinor As Integer = ADNSres.Value
                'Process List Of Numbers
                If ADMinor <> 0 Then
                  Dim NumCrsh As Boolean = False
                  For Each PntRec As SurveyPoint In AreaPnts
                    ' The amount is added to each selected number, and if the result is already in
                    ' use the point keeps its number. Shifting 10 and 11 by +1 leaves 10 alone
                    ' because 11 exists, and moves 11 to 12 when 12 is free.
                    Dim NewNumn As Integer = SupExtStrings.ToInteger(PntRec.Point) + ADMinor
                    Dim NewNumc As String = NewNumn.ToString
                    ' CurNums is built before any change and is not updated, so the check is
                    ' against the numbers held before the command started.
                    If Not CurNums.Contains(NewNumc) Then
                      PntRec.Point = NewNumc
                      Call RenList.Add(PntRec)
                    Else
                      NumCrsh = True
                    End If
                  Next
                  If NumCrsh Then
                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                                 "DS> Unable to renumber one or more points !!!",
                                                 True)
                  End If
                End If
              End If
            End If
          Case "Sequential"
            'Point Selection Set
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
            Dim AreaPnts As List(Of SurveyPoint) = Points.SelectPoints("")
            If AreaPnts.Count > 0 Then
              Dim SEQStr As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf + "DS> Starting Number: ")
              SEQStr.AllowZero = False
              SEQStr.AllowNegative = False
              SEQStr.DefaultValue = 1
              SEQStr.UseDefaultValue = True
              Dim SEQRes As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(SEQStr)
              If SEQRes.Status = PromptStatus.OK Then
                Dim SEQBeg As Integer = SEQRes.Value
                Dim NumCrsh As Boolean = False
                For Each ASQ As SurveyPoint In AreaPnts
                  Dim ASQStr As String = SEQBeg.ToString
                  ' CurNums also holds the selected points' own numbers, so a point cannot be
                  ' given a number that it or any other point already has.
                  If Not CurNums.Contains(ASQStr) Then
                    ASQ.Point = ASQStr
                    Call RenList.Add(ASQ)
                  Else
                    NumCrsh = True
                  End If
                  ' The counter advances even after a clash, so each selected point keeps its
                  ' place in the sequence and a clash leaves a gap.
                  SEQBeg = SEQBeg + 1
                Next
                If NumCrsh Then
                  Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unable to renumber one or more points !!!",
                                               True)
                End If
              End If
            End If
        End Select
        'Update the CAD System Accordingly for All Types of Renumbering
        If RenList.Count > 0 Then
          'Get the Attribute and Relocate the Text Label 
          Dim PtyAtts As New List(Of String)(MapDefault.PntAttNam.Split(CType(",", Char())))
          For Each ASU As SurveyPoint In RenList
            'Find the Object Selected
            If ASU.ObjectId.IsValid Then
              Dim BerRef As BlockReference = CType(ASU.ObjectId.GetObject(OpenMode.ForWrite), BlockReference)
              For Each ABR As ObjectId In BerRef.AttributeCollection
                Dim ABA As AttributeReference = CType(ABR.GetObject(OpenMode.ForWrite), AttributeReference)
                ' Tags are compared in upper case, so only uppercase entries in PntAttNam can
                ' match. Each matching attribute receives the new number.
                If PtyAtts.Contains(ABA.Tag.ToUpper) Then ABA.TextString = ASU.Point
              Next
            End If
          Next
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Rotates the block of each selected point by a relative angle. The angle is added either to the
  ''' block's current rotation or to the direction of nearby geometry found with object snaps.
  ''' </summary>
  Public Sub Rotate()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Const Locker As String = "PntEdtRot"
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points ...", True)
      Dim PntList As List(Of SurveyPoint) = Points.SelectPoints("")
      If PntList.Count > 0 Then
        Dim ROToptions As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Snap Rotate To Geometry:")
        ROToptions.Keywords.Add("Yes")
        ROToptions.Keywords.Add("No")
        ' Enter is allowed at the snap question, but only status OK goes on.
        ROToptions.AllowNone = True
        ROToptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", Locker, "SnpGeo",
                                                                 "No")
        Dim ROTresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(ROToptions)
        If ROTresult.Status = PromptStatus.OK Then
          Dim ROToption As New PromptDoubleOptions(vbCrLf + "DS> Relative Rotation Angle:")
          ' The relative angle defaults to 0, so with snapping on, pressing Enter aligns points to
          ' the geometry with no extra turn.
          ROToption.DefaultValue = 0.0
          Dim ROTresul As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(ROToption)

          If ROTresul.Status = PromptStatus.OK Then
            ' The snap answer is stored only after the angle prompt succeeds.
            Call SupExtRegistry.RegPutValue("MapWorks", Locker, "SnpGeo", ROTresult.StringResult)
            For Each ACTPnty As SurveyPoint In PntList
              Dim ACTEnti As Entity = CType(ACTPnty.ObjectId.GetObject(OpenMode.ForWrite), Entity)
              If ROTresult.StringResult = "Yes" Then
                ' The nearest snap gives a point on the geometry, and an endpoint snap from there
                ' gives its direction (radians). The relative angle in degrees is converted to
                ' radians and added.
                Dim PNTclose As Point3d = SupExtEditor.ActEdt.Snap("_NEA", ACTPnty.Location)
                Dim PNTpoint As Point3d = SupExtEditor.ActEdt.Snap("_END", PNTclose)
                Dim PNTangle As Double = SupGenMath.AngleMath(PNTclose, PNTpoint)
                Points.SetRotation(ACTPnty, PNTangle + SupGenDouble.ToRadians(ROTresul.Value))
              Else
                ' Without the snap the relative angle turns the point from its current rotation.
                Points.SetRotation(ACTPnty, CType(ACTEnti, BlockReference).Rotation + SupGenDouble.ToRadians(ROTresul.Value))
              End If
            Next

          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Scales the coordinates of the selected points about a picked base point, and optionally their
  ''' elevations, then writes them back with Points.Update.
  ''' </summary>
  Public Sub Scale()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    'Select the Points or A Selection Set of Points
    Dim PntList As List(Of SurveyPoint) = Points.SelectPoints("")
    If PntList.Count > 0 Then
      Dim BSEOption As PromptPointOptions = New PromptPointOptions(vbCrLf + "DS> Base Point:")
      BSEOption.AllowArbitraryInput = True
      Dim BSEResult As PromptPointResult = SupExtEditor.ActEdt.GetPoint(BSEOption)
      If BSEResult.Status = PromptStatus.OK Then
        Dim SCLOption As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Scale Factor:")
        SCLOption.AllowZero = False
        SCLOption.AllowNegative = False
        ' The last factor used is offered as the default, and zero or negative factors are
        ' refused.
        SCLOption.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", "PntEdtScl",
                                                                  "SclFac", 3.2808)
        Dim SCLResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(SCLOption)
        If SCLResult.Status = PromptStatus.OK Then
          Dim ElvOption As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Scale Elevations")
          ElvOption.Keywords.Add("Yes")
          ElvOption.Keywords.Add("No")
          ElvOption.Keywords.Default = SupExtRegistry.RegGetValue(
            "MapWorks", "PntEdtScl", "SclElv", "No")
          Dim ElvResult As PromptResult = SupExtEditor.ActEdt.GetKeywords(ElvOption)
          If ElvResult.Status = PromptStatus.OK Then
            'Get the Appropriate Values Back
            Dim BasePoint As Point3d = BSEResult.Value
            Dim ScaleFact As Double = SCLResult.Value
            Dim ScaElevs As String = ElvResult.StringResult
            'Save The Default Values for the Next Go-Round
            Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtScl", "SclElv", ScaElevs)
            Call SupExtRegistry.RegPutValue("MapWorks", "PntEdtScl", "SclFac",
                                            ScaleFact)
            'Process Accordingly
            Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
              For Each ScaledPnt As SurveyPoint In PntList
                ' Each coordinate moves along its offset from the base. With a base northing of
                ' 1000, a northing of 1010 and a factor of 2, the result is 1020.
                ScaledPnt.Northing = BasePoint.Y + ((ScaledPnt.Northing - BasePoint.Y) * ScaleFact)
                ScaledPnt.Easting = BasePoint.X + ((ScaledPnt.Easting - BasePoint.X) * ScaleFact)
                ' Elevations scale about the base Z only when Yes is chosen.
                If ScaElevs.ToUpper = "YES" Then
                  ScaledPnt.Elevation = BasePoint.Z + ((ScaledPnt.Elevation - BasePoint.Z) * ScaleFact)
                End If
              Next
              'Update the Points
              Call Points.Update(PntList)
              Call ACTTrans.Commit()
            End Using
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Finds points by one criterion and makes them the editor's implied selection. The criteria are
  ''' duplicate numbers, a number range, description patterns, an elevation range, or position
  ''' relative to a surface.
  ''' </summary>
  Public Sub Selects()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      Dim AllPnts As List(Of SurveyPoint) = Points.GetAll()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      ' With no points in the drawing, nothing is prompted and only the not-found message appears.
      If AllPnts.Count > 0 Then
        Dim ObjLst As New List(Of ObjectId)
        Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Option ")
        KYWoptions.Keywords.Add("Duplicate")
        KYWoptions.Keywords.Add("Number")
        KYWoptions.Keywords.Add("Rawdesc")
        KYWoptions.Keywords.Add("Fulldesc")
        KYWoptions.Keywords.Add("Elevation")
        KYWoptions.Keywords.Add("Surface")
        KYWoptions.AllowNone = False
        KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntInqSel",
                                                                 "DefMth", "Number")
        Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
        If KYWresult.Status = PromptStatus.OK Then
          'Save the Current Default
          Call SupExtRegistry.RegPutValue("MapWorks", "PntInqSel", "DefMth",
                                          KYWresult.StringResult)
          'Process Accordingly
          Select Case KYWresult.StringResult
            Case "Duplicate"
              'Check for Duplicates and Quit - Nothing Else Needs Addressing.  Process as a Future Command
              'Enhancement For Now Leave as a Debug Routine
              Dim PntNams As New List(Of String)
              Dim ThisDwg As Database = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
              For Each ACTPnty As SurveyPoint In AllPnts
                ' Names already reported are kept in upper case in PntNams, so each duplicated
                ' number is handled once. Every pair is compared, so the work grows with the
                ' square of the point count.
                If Not PntNams.Contains(ACTPnty.Point.ToUpper) Then
                  'Begin Search for Duplicate Points
                  For Each DBLpnt As SurveyPoint In AllPnts
                    'Test for Same Point Object, Don't Process if True.
                    If Not ACTPnty.ObjectId = DBLpnt.ObjectId Then
                      ' Numbers are compared without regard to case, and a red line joins each
                      ' duplicate pair.
                      If ACTPnty.Point.ToUpper = DBLpnt.Point.ToUpper Then
                        'Info Dup Point P & Line
                        SupExtEditor.GrDraw(ACTPnty.Location, DBLpnt.Location, DrawColor.Red, True)
                        If Not PntNams.Contains(ACTPnty.Point) Then
                          SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                                  "DS> Point Number [" & ACTPnty.Point & "] Appears Duplicated !!!",
                                                  True)
                          PntNams.Add(ACTPnty.Point.ToUpper)
                          'Prep Object for Selection
                          If Not ObjLst.Contains(ACTPnty.ObjectId) Then Call ObjLst.Add(ACTPnty.ObjectId)
                        End If
                        'Prep Object for Selection
                        If Not ObjLst.Contains(DBLpnt.ObjectId) Then Call ObjLst.Add(DBLpnt.ObjectId)
                      End If
                    End If
                  Next
                End If
              Next
            Case "Number"
              Dim STRoptio1 As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Begin Number: ")
              Dim STRresul1 As PromptResult = SupExtEditor.ActEdt.GetString(STRoptio1)
              If STRresul1.Status = PromptStatus.OK Then
                Dim STRoptio2 As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Ending Number: ")
                Dim STRresul2 As PromptResult = SupExtEditor.ActEdt.GetString(STRoptio2)
                If STRresul2.Status = PromptStatus.OK Then
                  For Each ACTPnty As SurveyPoint In AllPnts
                    ' Only numeric point names are considered, and both bounds are inclusive after
                    ' conversion with ToInteger. Of existing numbers 5, 7, 9 and A7, the range 5
                    ' to 9 selects 5, 7 and 9.
                    If IsNumeric(ACTPnty.Point) Then
                      If SupExtStrings.ToInteger(ACTPnty.Point) >= SupExtStrings.ToInteger(STRresul1.StringResult) AndAlso
                         SupExtStrings.ToInteger(ACTPnty.Point) <= SupExtStrings.ToInteger(STRresul2.StringResult) Then
                        ObjLst.Add(ACTPnty.ObjectId)
                      End If
                    End If
                  Next
                End If
              End If
            Case "Rawdesc"
              Dim STRoptiona As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Raw Description Match: ")
              Dim STRresulta As PromptResult = SupExtEditor.ActEdt.GetString(STRoptiona)
              If STRresulta.Status = PromptStatus.OK Then
                For Each ACTPnty As SurveyPoint In AllPnts
                  ' Matching uses the VB Like operator, so *, ?, # and bracket lists act as
                  ' wildcards.
                  If ACTPnty.RawDescription Like STRresulta.StringResult Then
                    ObjLst.Add(ACTPnty.ObjectId)
                  End If
                Next
              End If
            Case "Fulldesc"
              Dim STRoptio1 As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Full Description Match: ")
              Dim STRresul1 As PromptResult = SupExtEditor.ActEdt.GetString(STRoptio1)
              If STRresul1.Status = PromptStatus.OK Then
                For Each ACTPnty As SurveyPoint In AllPnts
                  If ACTPnty.FullDescription Like STRresul1.StringResult Then
                    ObjLst.Add(ACTPnty.ObjectId)
                  End If
                Next
              End If
            Case "Elevation"
              'Need to Get Minimum to Maximum Elevation Range.
              Dim MinElev As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Minimum Elevation:")
              ' The prompt defaults span the whole range of Double, and both bounds are inclusive.
              MinElev.DefaultValue = Double.MinValue
              Dim MinResu As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(MinElev)
              If MinResu.Status = PromptStatus.OK Then
                Dim MaxElev As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Maximum Elevation:")
                MaxElev.DefaultValue = Double.MaxValue
                Dim MaxResu As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(MaxElev)
                If MaxResu.Status = PromptStatus.OK Then
                  For Each ACTPnty As SurveyPoint In AllPnts
                    If ACTPnty.Elevation >= MinResu.Value AndAlso ACTPnty.Elevation <= MaxResu.Value Then
                      ObjLst.Add(ACTPnty.ObjectId)
                    End If
                  Next
                End If
              End If
            Case "Surface"
              Dim SEAsurf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()
              If SEAsurf.ValRes Then
                'Get Option From User
                Dim SRFoption As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf + "DS> Select:")
                SRFoption.Keywords.Add("Above")
                SRFoption.Keywords.Add("Below")
                SRFoption.Keywords.Add("Equal")
                SRFoption.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntInqSel" _
                                                                        , "SurMth", "Above")
                Dim SRFresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(SRFoption)
                If SRFresult.Status = PromptStatus.OK Then
                  'Save the Option
                  Call SupExtRegistry.RegPutValue("MapWorks", "PntInqSel", "SurMth",
                                                  SRFresult.StringResult)
                  For Each ACTPnty As SurveyPoint In AllPnts
                    'Get the Surface Elevation at Point
                    Dim QueSurv As Double = Surfaces.ElevAtPoint(ACTPnty.Location, SEAsurf.SurNam)
                    Dim MakeSel As Boolean = False
                    ' A surface elevation above -9999 is required before a point can be compared;
                    ' otherwise the point is never selected.
                    If QueSurv > -9999 Then
                      Select Case SRFresult.StringResult
                        Case "Above" : MakeSel = ACTPnty.Elevation > QueSurv
                        Case "Below" : MakeSel = ACTPnty.Elevation < QueSurv
                        Case "Equal"
                          'Process Within a Given Tolerance
                          MakeSel = SupGenDouble.FuzzEqual(QueSurv, ACTPnty.Elevation, 0.001)
                      End Select
                    End If
                    If MakeSel Then ObjLst.Add(ACTPnty.ObjectId)
                  Next
                End If
              End If
          End Select
        End If
        If ObjLst.Count > 0 Then
          'Select the Items in AutoCAD's Display
          SupExtEditor.ActEdt.SetImpliedSelection(ObjLst.ToArray())
          SupExtEditor.ActEdt.SelectImplied()
          SupExtEditor.ActEdt.UpdateScreen()
          SupGenSystem.DoEvents()
        End If

        ' The count is reported even when it is zero.
        SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("DS> Total of [{0}] Points Found/Selected.", ObjLst.Count), True)
      Else
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Points Found !!!", True)
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Sets the next point number. The prompt offers the current Points.GetNext value and accepts
  ''' only a positive integer, which is passed to Points.SetNext.
  ''' </summary>
  Public Sub SetNext()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    'Get The Next Point Number
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      Dim SETopti As PromptIntegerOptions = New PromptIntegerOptions(vbCrLf + "DS> Set Number: ")
      SETopti.AllowZero = False
      SETopti.AllowNegative = False
      SETopti.DefaultValue = Points.GetNext()
      SETopti.UseDefaultValue = True
      Dim SETresu As PromptIntegerResult = SupExtEditor.ActEdt.GetInteger(SETopti)
      If SETresu.Status = PromptStatus.OK Then Call Points.SetNext(SETresu.Value)
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Draws a closed 3D polyline around the selected points, using a hull from HullGraham or
  ''' HullJarvis chosen by keyword, and reports how long the work took.
  ''' </summary>
  Public Sub Shrink()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    'Query the User for The Points
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      ' Model space is opened for writing so it can receive the hull polyline.
      Dim ModelSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
      'Select Area & Do a Shrink Wrapping Routine
      Dim AreaPnts As List(Of SurveyPoint) = Points.SelectPoints("")
      If AreaPnts.Count > 0 Then
        Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Method ")
        KYWoptions.Keywords.Add("Graham")
        KYWoptions.Keywords.Add("Jarvis")
        KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PntDrwWrp",
                                                                 "ConMth", "Graham")
        Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
        If KYWresult.Status = PromptStatus.OK Then
          'Save Operation Way
          Call SupExtRegistry.RegPutValue("MapWorks", "PntDrwWrp", "ConMth",
                                          KYWresult.StringResult)
          'Process the Requested Model
          Dim BB4Time As Date = Now
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Selected Points ... ", False)
          SupGenSystem.DoEvents()
          ' The point locations are taken from the survey records with PointList.Locations.
          Dim PNTlist As List(Of Point3d) = PointList.Locations(AreaPnts)
          Dim THULpts As New List(Of Point3d)
          If KYWresult.StringResult = "Graham" Then
            THULpts = SupExtPoint3d.HullGraham(PNTlist)
          ElseIf KYWresult.StringResult = "Jarvis" Then
            THULpts = SupExtPoint3d.HullJarvis(PNTlist)
          End If
          ' At least two hull points are needed to build the polyline.
          If THULpts.Count >= 2 Then
            ' The polyline is created closed, so the last hull point joins back to the first.
            Dim AreaM As Polyline3d = New Polyline3d(Poly3dType.SimplePoly, SupExtPntCollection.ToCollection(THULpts), True)
            Using AreaM
              AreaM.SetDatabaseDefaults()
              ModelSpc.AppendEntity(AreaM)
              ' The new entity is appended to model space and registered with the transaction
              ' before it commits.
              ACTTrans.AddNewlyCreatedDBObject(AreaM, True)
            End Using
          End If
          SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing Selected Points ... " &
                                  Now.Subtract(BB4Time).TotalSeconds.ToString("0.000 Seconds"), True)
          SupGenSystem.DoEvents()
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Moves the selected points horizontally onto geometry while keeping each point's elevation.
  ''' There are three methods: the closest point on a picked curve, an object snap, or the line
  ''' through each cross-section sample within a tolerance. Moved points are relocated together at
  ''' the end.
  ''' </summary>
  Public Sub Snap()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Const Locker As String = "PntEdtSnp"
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Points to Process ...", True)
      Dim ELMlist As List(Of SurveyPoint) = Points.SelectPoints("")
      If ELMlist.Count > 0 Then
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & ELMlist.Count.ToString & ") Points Selected.",
                                True)
        'Define Selection Method
        Dim KYWoptions As New PromptKeywordOptions(vbCrLf + "DS> Method ")
        KYWoptions.Keywords.Add("Line")
        KYWoptions.Keywords.Add("Osnap")
        KYWoptions.Keywords.Add("Samples")
        KYWoptions.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", Locker, "SnpMth",
                                                                 "Line")
        Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetKeywords(KYWoptions)
        If KYWresult.Status = PromptStatus.OK Then
          'Establish Container for Changed Points
          Dim ALTlist As New List(Of SurveyPoint)
          ' The method is stored as soon as it is chosen.
          Call SupExtRegistry.RegPutValue("MapWorks", Locker, "SnpMth", KYWresult.StringResult)
          Select Case KYWresult.StringResult
            Case "Line"
              Dim LINE_PTS As New PromptEntityOptions(vbLf & "DS> Select Linear Object: ")
              LINE_PTS.SetRejectMessage(vbLf & "DS> Selection Error !")
              Dim LINE_RES As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(LINE_PTS)
              If LINE_RES.Status = PromptStatus.OK Then
                Dim ACTLine As Entity = CType(LINE_RES.ObjectId.GetObject(OpenMode.ForRead), Entity)
                Dim ACTCrve As Curve = TryCast(ACTLine, Curve)
                ' A picked entity that is not a Curve is reported, and nothing moves.
                If Not ACTCrve Is Nothing Then
                  For Each SURV1 As SurveyPoint In ELMlist
                    ' GetClosestPointTo is called with extend True, so the nearest point may lie
                    ' on the curve's extension.
                    Dim SCLOSE As Point3d = ACTCrve.GetClosestPointTo(SURV1.Location, True)
                    ' Only X and Y change; the point keeps its elevation, as in every method here.
                    SURV1.Location = New Point3d(SCLOSE.X, SCLOSE.Y, SURV1.Elevation)
                    ALTlist.Add(SURV1)
                  Next
                Else
                  SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Linear Object > Curve Error !!!", True)
                End If
              End If
            Case "Osnap"
              For Each SURV2 As SurveyPoint In ELMlist
                ' Only a snap that SupExtPoint3d.IsValid accepts moves the point.
                Dim ACTSnap As Point3d = SupExtEditor.GetOsnap(SupExtEditor.ActEdt, SURV2.Location, "", True)
                If SupExtPoint3d.IsValid(ACTSnap) Then
                  SURV2.Location = New Point3d(ACTSnap.X, ACTSnap.Y, SURV2.Elevation)
                  ALTlist.Add(SURV2)
                End If
              Next
            Case "Samples"
              'Get the Values for Comparison
              Dim HorPair As Alignments.AlignInfo = Alignments.SelectAlignment()
              If HorPair.HorOid.IsValid Then
                'Get A Sample Series to Search Across
                Dim ACTSerz As String = ComSections.ChooseSeriesName(HorPair.HorOid)
                If SupExtStrings.IsValid(ACTSerz) Then
                  Dim DisOpt0 As PromptDistanceOptions =
                      New PromptDistanceOptions(vbCrLf + "DS> Distance Tolerance:")
                  DisOpt0.DefaultValue = SupExtRegistry.RegGetValue("MapWorks", Locker,
                                                                          "DisTol", 1.0)
                  Dim DisRes1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(DisOpt0)
                  If DisRes1.Status = PromptStatus.OK Then
                    Call SupExtRegistry.RegPutValue("MapWorks", Locker, "DisTol", DisRes1.Value)
                    'Get the Samples From the Drawing
                    Dim ACTMpls As Dictionary(Of Double, ObjectId) = ComSections.GetSampleIds(HorPair.HorOid, ACTSerz, False)
                    If ACTMpls.Count > 0 Then
                      For Each FOUsamp As KeyValuePair(Of Double, ObjectId) In ACTMpls
                        'Extract the Sample Points
                        Dim FilSpts As List(Of Point3d) = ComSections.GetSamplePoints(FOUsamp.Value, False)
                        'Set-Up Test Line
                        Using FAULCSeg As New LineSegment2d(SupExtPoint3d.To2D(SupExtPoint3d.First(FilSpts)), SupExtPoint3d.To2D(SupExtPoint3d.Last(FilSpts)))
                          For Each SURV3 As SurveyPoint In ELMlist
                            'Get Closest Point
                            Using ClosPnt2d As PointOnCurve2d = FAULCSeg.GetClosestPointTo(SupExtPoint3d.To2D(SURV3.Location))
                              'Test Point Against Line
                              If SupGenMath.Distance(SURV3.Location, SupExtPoint2d.To3D(ClosPnt2d.Point), False) <= DisRes1.Value Then
                                SURV3.Location = New Point3d(ClosPnt2d.Point.X, ClosPnt2d.Point.Y, SURV3.Elevation)
                                ALTlist.Add(SURV3)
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
          'Test for Empty
          If Not Points.Relocate(ALTlist) Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> One or more points were not moved !!!", True)
          End If
        End If
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

  ''' <summary>
  ''' Asks for an alignment, a station and an offset, turns them into a coordinate with
  ''' Alignments.PointLocation and types that coordinate into the active prompt. NumDim 3 adds a
  ''' zero Z.
  ''' </summary>
  Public Sub StaOffset(ByVal NumDim As Short)

    Dim ACTAlin As Alignments.AlignInfo = Alignments.SelectAlignment()
    If ACTAlin.HorOid.IsValid Then
      Dim PNTomSta As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Station:")
      Dim PNTresSta As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PNTomSta)
      If PNTresSta.Status = PromptStatus.OK Then
        Dim PNTomOff As PromptDoubleOptions = New PromptDoubleOptions(vbCrLf + "DS> Offset:")
        Dim PNTresOff As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(PNTomOff)
        If PNTresOff.Status = PromptStatus.OK Then
          'Run Sampling Routine and Get Back the Direction and Location of the Item
          Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim AMSnor As Double
            Dim AMSeas As Double
            ' Only a True result from PointLocation sends anything to the command line.
            If Alignments.PointLocation(ACTAlin.HorOid, PNTresSta.Value, PNTresOff.Value, AMSnor, AMSeas) Then
              'Set the Value on the Command Line and Press the Enter Button
              Dim ACTvals As String = ""
              ' This builds "easting,northing" and adds ",0.00" in 3D. Enter is appended so the
              ' text answers the prompt that is currently active.
              ACTvals = ACTvals & AMSeas.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & AMSnor.ToString(System.Globalization.CultureInfo.InvariantCulture)
              ' Invariant culture keeps a point as the decimal mark, so the comma stays free as
              ' the separator. An easting of 5012.5 and a northing of 2003.25 in 3D send
              ' "5012.5,2003.25,0.00".
              ACTvals = ACTvals & CStr(IIf(NumDim = 3, ",0.00", ""))
              ACTvals = ACTvals & vbCr
              Call SupExtEditor.SendCommand(SupExtEditor.ActEdt, ACTvals, False, True, True)
            End If
            Call ACTTrans.Commit()
          End Using
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reports used and free point numbers. The used numbers come from the range string of the group
  ''' "_All Points". The free numbers are the gaps below the highest used number, followed by an
  ''' open range from the next number up to Integer.MaxValue.
  ''' </summary>
  Public Sub Status()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    'Get the Used Point Range( Last Point )
    Dim PntUsed As String = "(No Points)"
    Dim PntFree As String = "(All Points)"
    Dim ProRange As String = String.Empty
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
      ' The transaction is needed only to read the group range.
      ProRange = Points.GroupRange("_All Points")
      Call ACTTrans.Commit()
    End Using
    If SupExtStrings.IsValid(ProRange) Then
      Dim PrjRng As List(Of String) = Points.RangeList(ProRange)
      ' This takes the last numeric entry of the expanded range as the highest used number. Every number
      ' from 1 to that value starts as free, and used ones are removed below.
      Dim LasNum As Integer = CInt(PrjRng.Where(Function(s) IsNumeric(s)).LastOrDefault())
      ' PntAll holds the numbers as strings: each Integer is converted on Add, and Remove converts
      ' the ToInteger result the same way, so "05" removes "5". When the range has no numeric
      ' entry, LasNum is 0 and the free text becomes "1-2147483647".
      Dim PntAll As New List(Of String)(LasNum)
      For NumInd As Integer = +1 To LasNum Step +1
        Call PntAll.Add(NumInd)
      Next
      For Each ItmStr As String In PrjRng
        Call PntAll.Remove(SupExtStrings.ToInteger(ItmStr))
      Next
      PntUsed = ProRange
      ' With used numbers 1-3, 5 and 8, the gaps 4, 6 and 7 are formatted by RangeString and
      ' followed by the open range from 9 to 2147483647.
      PntFree = CType(IIf(PntAll.Count > 0, Points.RangeString(PntAll) & ",", ""), String)
      PntFree = PntFree & Format(LasNum + 1, "") & "-" & Integer.MaxValue.ToString
      'Special Case, Update As Required
      If PntAll.Count = 0 Then
        ' With no gaps, only the open range remains.
        PntFree = PntFree.Replace(",", "")
      End If
    End If
    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Used: " & PntUsed, True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Free: " & PntFree, True)
  End Sub

  ''' <summary>
  ''' Types the coordinates of the points named in a number list into the active prompt, one point
  ''' per line, as X,Y,Z. With NumDim 3 the point's Z is sent; otherwise 0.00 is sent, so three
  ''' values always go out.
  ''' </summary>
  Public Sub TransCmd(ByVal NumDim As Integer)
    Dim STRstr1 As PromptStringOptions = New PromptStringOptions(vbCrLf + "DS> Point Number(s):")
    Dim STRres1 As PromptResult = SupExtEditor.ActEdt.GetString(STRstr1)
    If STRres1.Status = PromptStatus.OK Then
      Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
        ' RangeList expands the entered number text into single numbers, and GetList returns the
        ' matching points.
        Dim ACTnums As List(Of String) = Points.RangeList(STRres1.StringResult)
        Dim ACTList As List(Of SurveyPoint) = Points.GetList(ACTnums)
        If ACTList.Count > 0 Then
          ' The editor window is activated by its caption before the text is sent.
          AppActivate(SupExtEditor.Caption(SupExtEditor.ActEdt))
          'Process the File
          For Each ACTPnty As SurveyPoint In ACTList
            Dim ACTVals As String = ""
            ACTVals = ACTVals & ACTPnty.Location.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ACTVals = ACTVals & ACTPnty.Location.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ACTVals = ACTVals & CStr(IIf(NumDim = 3, ACTPnty.Location.Z.ToString(System.Globalization.CultureInfo.InvariantCulture), "0.00"))
            ' Each coordinate ends with a line feed, so every point answers one prompt in turn,
            ' and invariant culture keeps a point as the decimal mark.
            ACTVals = ACTVals & vbLf
            Call SupExtEditor.SendCommand(SupExtEditor.ActEdt, ACTVals, False, True, False)
          Next
        End If
        Call ACTTrans.Commit()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Zooms to points by number in a loop. Entering * fits every point in the drawing, any other
  ''' entry centres on the point with that exact number, and Enter or a cancelled prompt ends the
  ''' loop.
  ''' </summary>
  Public Sub ZoomTo()
    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Using ACTTrans As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
      Dim AllPnts As List(Of SurveyPoint) = Points.GetAll()
      SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... Done.", True)
      If AllPnts.Count > 0 Then
        Dim DoneIts As Boolean = False
        While Not DoneIts
          'Build the Prompt Options
          Dim KYWoptions As New PromptStringOptions(vbCrLf + "DS> Point ID: ")
          Dim KYWresult As PromptResult = SupExtEditor.ActEdt.GetString(KYWoptions)
          If KYWresult.Status = PromptStatus.OK Then
            'Handle the Options
            If KYWresult.StringResult.Length > 0 Then
              If KYWresult.StringResult = "*" Then
                ' The box starts at the first point and grows over all points, and the zoom window
                ' is built from its corners with 0.05 passed as the margin argument.
                Dim SumBox As New Extents3d(AllPnts(0).Location, AllPnts(0).Location)
                For Each ACTPnty As SurveyPoint In AllPnts
                  SumBox.AddPoint(ACTPnty.Location)
                Next
                SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, SumBox.MinPoint, SumBox.MaxPoint, 0.05F)
              Else
                ' The target starts invalid, so a number not in the drawing is reported as not found.
                Dim PNTTarg As New SurveyPoint With {.IsValid = False}
                For Each ACTPnty As SurveyPoint In AllPnts
                  ' The match is exact and case-sensitive on the point number.
                  If ACTPnty.Point.Equals(KYWresult.StringResult) Then
                    PNTTarg = ACTPnty
                    Exit For
                  End If
                Next
                If PNTTarg.IsValid Then
                  ' The view centres on the point, with the current VIEWSIZE passed as the size.
                  SupExtEditor.ZoomCenter(SupExtEditor.ActEdt, PNTTarg.Location,
                                          CDbl(Bricscad.ApplicationServices.Application.GetSystemVariable("VIEWSIZE")))
                  SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                          String.Format("Point {0}  N:{1}  E:{2}  Z:{3}  D:{4}", PNTTarg.Point,
                                                        PNTTarg.Northing, PNTTarg.Easting, PNTTarg.Elevation,
                                                        PNTTarg.RawDescription), True)
                Else
                  SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                          "DS> Point (" & KYWresult.StringResult & ") Not Found !!!", True)
                End If
              End If
            Else
              DoneIts = True
            End If
          Else
            DoneIts = True
          End If
        End While
      Else
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Points Found in Drawing !!!", True)
      End If
      Call ACTTrans.Commit()
    End Using
  End Sub

#Region "UtilityHandlers"
  ''' <summary>
  ''' One record per point for Duplicates, holding its comparison key, its number and its object id.
  ''' </summary>
  Private Structure DupRecType
    Public KeyStr As String
    Public PntNam As String
    Public PntOid As ObjectId
  End Structure
  ''' <summary>
  ''' Comparer for List.Sort in Duplicates. Different keys are ordered by string comparison. Equal
  ''' keys are ordered by the point number converted with ToInteger, so 9 sorts before 10, and equal
  ''' numbers compare as 0.
  ''' </summary>
  Private Function DupRecComp(ByVal RecOne As DupRecType, ByVal RecTwo As DupRecType) As Integer
    Dim RecRzp As Integer = +0
    If RecOne.KeyStr = RecTwo.KeyStr Then
      If SupExtStrings.ToInteger(RecOne.PntNam) > SupExtStrings.ToInteger(RecTwo.PntNam) Then
        RecRzp = +1
      ElseIf SupExtStrings.ToInteger(RecOne.PntNam) < SupExtStrings.ToInteger(RecTwo.PntNam) Then
        RecRzp = -1
      Else
        RecRzp = +0
      End If
    Else
      If RecOne.KeyStr > RecTwo.KeyStr Then
        RecRzp = +1
      ElseIf RecOne.KeyStr < RecTwo.KeyStr Then
        RecRzp = -1
      Else
        RecRzp = +0
      End If
    End If
    Return RecRzp
  End Function

  ''' <summary>
  ''' Prints the bearing, azimuth, horizontal and slope distances, coordinate deltas and the slope
  ''' in three forms for the line from BegPnt to EndPnt.
  ''' </summary>
  Private Sub InverseMiddle(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d)
    'Get Primary Information
    Dim LinAnp1 As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
    Dim LinDSlp As Double
    Dim LinHlen As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
    Dim LinZlen As Double = SupGenMath.Distance(BegPnt, EndPnt, True)
    Dim LinVlen As Double = EndPnt.Z - BegPnt.Z
    Dim LinHSlp As Double
    Dim LinVSlp As Double
    Dim LinG1 As Double = SupGenMath.Distance(BegPnt, EndPnt, False)
    ' The slope in percent is rise over horizontal times 100, and in degrees it is the arctangent
    ' of that ratio; a zero horizontal length gives 0 for both. For 100 horizontal and 5 rise,
    ' that is 5% and 2.8624 degrees.
    LinVSlp = CType(IIf(LinG1 > 0, LinVlen / LinG1 * 100, 0), Double)
    LinDSlp = CType(IIf(LinG1 > 0, SupGenConvert.Rad2Deg(Math.Atan(LinVlen / LinG1)), 0), Double)
    ' The ratio is horizontal per unit of rise, 20:1 for the same line, and it is 0 when the rise
    ' is 0.
    LinHSlp = CType(IIf(LinVlen <> 0, Math.Abs(LinG1) / Math.Abs(LinVlen), 0), Double)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  BR:{0:F4}  HD:{1:F4}", SupGenFormat.FmtBearing(LinAnp1, 0, 0), LinHlen), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  AZ:{0:F4}  SD:{1:F4}", SupGenFormat.FmtDmsAng(LinAnp1, 0), LinZlen), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt,
                            String.Format("  DX:{0:F4}  DY:{1:F4}  DZ:{2:F4}", EndPnt.X - BegPnt.X,
                                          EndPnt.Y - BegPnt.Y, EndPnt.Z - BegPnt.Z), True)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("  SL:{0:F4}%, {1:F4}°, {2:F4}:1", LinVSlp, LinDSlp, LinHSlp), True)
  End Sub

  ''' <summary>
  ''' Prints a point name with N taken from Y, E from X, and Z, each to four decimals.
  ''' </summary>
  Private Sub InversePoint(ByVal PntNam As String, ByVal PntLoc As Point3d)
    SupExtEditor.EchoString(SupExtEditor.ActEdt, String.Format("{0}  N:{1:F4}  E:{2:F4}  Z:{3:F4}", PntNam, PntLoc.Y, PntLoc.X, PntLoc.Z), True)
  End Sub

#End Region
End Module
