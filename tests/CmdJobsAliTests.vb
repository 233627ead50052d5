Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Alignment, draw, bore, parcel, structure, profile and section command jobs, run behind their licence checks as a licensed user reaches them.</summary>
Public Class CmdJobsAliTests

    ' A straight alignment from the first point to the second, starting at station 0; returns its handle.
    Private Shared Function AddAli(ByVal AliNam As String, ByVal BegX As Double, ByVal BegY As Double, ByVal EndX As Double, ByVal EndY As Double) As String
        Dim VtxLst As New List(Of TorneTix.Vertex3d) From {New TorneTix.Vertex3d(New Point3d(BegX, BegY, 0), 0), New TorneTix.Vertex3d(New Point3d(EndX, EndY, 0), 0)}
        Return TorneTix.Alignments.CreateFromPoly(VtxLst, AliNam, 0).HorOid.Handle.ToString()
    End Function

    ' Posts survey points at the places (east, north); returns their handles joined for a selection.
    Private Shared Function AddSurPnts(ByVal ParamArray XyArr() As Double) As String
        Dim PntLst As New List(Of SurveyPoint)
        For Idx As Integer = 0 To XyArr.Length - 1 Step 2
            PntLst.Add(New SurveyPoint With {.Point = "<Auto>", .Easting = XyArr(Idx), .Northing = XyArr(Idx + 1), .Elevation = 10, .RawDescription = "CJA"})
        Next
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim OidLst = TorneTix.Points.Add(PntLst, True, "")
            Trn.Commit()
            Return String.Join(" ", OidLst.Select(Function(i) i.Handle.ToString()))
        End Using
    End Function

    Private Shared Function EntAt(Of T As DBObject)(ByVal EntHnd As String) As T
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Return CType(TorneTix.SupExtObjectId.ObjMix2Oid(EntHnd).GetObject(OpenMode.ForRead), T)
        End Using
    End Function

#Region "Alignments"

    ''' <summary>
    ''' The converted line runs 50 units, and the job was given "100" as its start, so the new
    ''' alignment spans stations 100 to 150; its name takes the given prefix with a three-digit
    ''' counter, "-001" for the first curve.
    ''' </summary>
    <Fact>
    Public Sub AliCnvEnt_EachCurveBecomesANumberedAlignment()
        Dim LinHnd = AddEnt(New Line(New Point3d(30000, 0, 0), New Point3d(30050, 0, 0)))
        Dim NewPln = NewEnts(Of Polyline)(AddressOf TorneTix.AliCmdUtils.ConvertEnts, "CJACE", "100", LinHnd).Single()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim AliInf = TorneTix.Alignments.GetInfo(NewPln.ObjectId)
            Assert.Equal("CJACE-001", AliInf.AliNam)
            Assert.Equal(100.0, AliInf.BegSta, 6)
            Assert.Equal(150.0, AliInf.EndSta, 6)
        End Using
        ' The source line is erased once the conversion has used it, so the drawing keeps only the
        ' alignment.
        Assert.True(TorneTix.SupExtObjectId.ObjMix2Oid(LinHnd).IsErased)
    End Sub

    <Fact>
    Public Sub AliMakPol_PolylineAddedForThePickedAlignment()
        Dim AliHnd = AddAli("CJAMP", 30100, 0, 30140, 0)
        ' The picked alignment is given as its handle text, the form every pick answer in these
        ' tests takes.
        Dim NewPln = NewEnts(Of Polyline)(AddressOf TorneTix.AliCmdUtils.CreatePolys, AliHnd).Single()
        ' The alignment runs from 30100 to 30140 along Y = 0, so the new polyline must be 40 long.
        Assert.Equal(40.0, NewPln.Length, 6)
        ' The polyline is a plain copy and carries no DSMW_CENTAG xdata, so other alignment
        ' commands will not take it for an alignment.
        Assert.Null(NewPln.GetXDataForApplication("DSMW_CENTAG"))
    End Sub

    <Fact>
    Public Sub AliPntInv_PrintsStationsOffsetsAndTheirDifference()
        Dim AliHnd = AddAli("CJAPI", 30200, 0, 30300, 0)
        ' The alignment starts at 30200 and runs east from station 0, so the picks at X 30210 and
        ' 30240 fall at stations 10 and 40, 30 apart; their Y values of 3 and -4 are the offsets.
        Dim OutTxt = RunJob(AddressOf TorneTix.AliCmdUtils.PointInverse, AliHnd, "30210,3", "30240,-4")
        Assert.Contains("S:10.0000", OutTxt)
        Assert.Contains("S:40.0000", OutTxt)
        Assert.Contains("Station Difference: 30.0000", OutTxt)
    End Sub

    <Fact>
    Public Sub AliPntRot_PointTurnedToTheAlignmentDirection()
        ' The alignment runs from (30400,0) to (30440,40), which rises 40 over a run of 40, so its
        ' direction is 45 degrees.
        Dim AliHnd = AddAli("CJAPR", 30400, 0, 30440, 40)
        Dim PntHnd = AddSurPnts(30410, 5)
        RunJob(AddressOf TorneTix.AliCmdUtils.RotatePts, "Drawing", PntHnd, AliHnd)
        ' The point at (30410,5) is turned to the direction of the alignment, π/4 radians.
        Assert.Equal(Math.PI / 4, EntAt(Of BlockReference)(PntHnd).Rotation, 6)
    End Sub

    <Fact>
    Public Sub AliSnpPts_PointMovedToTheOffsetAtItsStation()
        Dim AliHnd = AddAli("CJASP", 30500, 0, 30560, 0)
        Dim PntHnd = AddSurPnts(30520, 7)
        ' Every object the job changes is recorded so the test can later check that the point's
        ' attributes were reported along with the block.
        Dim ModLst As New List(Of ObjectId)
        Dim ModHnd As ObjectEventHandler = Sub(s, e) ModLst.Add(e.DBObject.ObjectId)
        AddHandler Db.ObjectModified, ModHnd
        RunJob(AddressOf TorneTix.AliCmdUtils.SnapPoints, AliHnd, "Drawing", PntHnd, "2")
        ' The handler is taken off before any assert can fail, so later tests never add to this
        ' list.
        RemoveHandler Db.ObjectModified, ModHnd
        Dim PntPos = EntAt(Of BlockReference)(PntHnd).Position
        ' The point at X 30520 is at station 20 and stays there; only its offset is set to the
        ' answered 2.
        Assert.Equal(30520.0, PntPos.X, 6)
        ' Only the size of the offset is checked, since the side the point lands on depends on how
        ' the job signs offsets.
        Assert.Equal(2.0, Math.Abs(PntPos.Y), 6)
        ' Its texts moved with it, and are reported changed with it (as the host prints it).
        Assert.All(EntAt(Of BlockReference)(PntHnd).AttributeCollection.Cast(Of ObjectId)(), Sub(i) Assert.Contains(i, ModLst))
    End Sub

    <Fact>
    Public Sub SO2_StationOffsetIsTypedAsAPointIntoTheRunningPrompt()
        ' This alignment runs north from (30600,0), so station maps to Y and offset to a change in
        ' X.
        Dim AliHnd = AddAli("CJASO", 30600, 0, 30600, 80)
        Dim PikPnt As Point3d
        ' The job is left running while a new point prompt is opened, so the answers "30" and "5"
        ' have to reach that prompt as a station and an offset.
        RunJob(Sub()
                   TorneTix.AliCmdUtils.StaOffTrans(2)
                   PikPnt = TorneTix.SupExtEditor.ActEdt.GetPoint("Next point:").Value
               End Sub, AliHnd, "30", "5")
        ' Station 30 on a north-running alignment that starts at Y 0 gives Y = 30.
        Assert.Equal(30.0, PikPnt.Y, 6)
        ' The offset of 5 puts the point 5 away from X 30600 on one side or the other; the side is
        ' not checked.
        Assert.Equal(5.0, Math.Abs(PikPnt.X - 30600), 6)
    End Sub

    <Fact>
    Public Sub AliTagRel_AddTagsThePolylineWithNameAndAlignment()
        Dim AliHnd = AddAli("CJATR", 30700, 0, 30750, 0)
        Dim PlnHnd = AddEnt(New Line(New Point3d(30700, 5, 0), New Point3d(30750, 5, 0)))
        ' The figure must be a lightweight polyline, because TagRelatives is given this handle and
        ' the test reads it back as a Polyline.
        Dim FigPln As New Polyline()
        FigPln.AddVertexAt(0, New Point2d(30700, 5), 0, 0, 0) : FigPln.AddVertexAt(1, New Point2d(30750, 5), 0, 0, 0)
        PlnHnd = AddEnt(FigPln)
        ' The "Add" branch takes the alignment, then the figure, then the relation name "EOPL",
        ' and an empty answer closes the prompt.
        RunJob(AddressOf TorneTix.AliCmdUtils.TagRelatives, "Add", AliHnd, PlnHnd, "EOPL", "")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' RelatedFigures is read inside a transaction because it opens the alignment's
            ' objects; its keys are lower case, so "EOPL" is looked up as "eopl".
            Dim RelDic = TorneTix.Alignments.RelatedFigures(TorneTix.SupExtObjectId.ObjMix2Oid(AliHnd))
            Assert.Equal(PlnHnd, RelDic("eopl").Handle.ToString())
        End Using
        ' The "Remove" branch needs only the figure, because the tag on the figure is what links
        ' it back to its alignment.
        RunJob(AddressOf TorneTix.AliCmdUtils.TagRelatives, "Remove", PlnHnd)
        Assert.Null(EntAt(Of Polyline)(PlnHnd).GetXDataForApplication("DSMW_CENREL"))
    End Sub

    <Fact>
    Public Sub AliZomSta_ViewCentredOnTheStationAndOutOfRangeIsRefused()
        Dim AliHnd = AddAli("CJAZS", 30800, 0, 30900, 0)
        ' "250" is past the alignment's length of 100, so it is refused with the range message.
        ' The job then asks again, "60" is accepted, and the empty answer ends it.
        Dim OutTxt = RunJob(AddressOf TorneTix.AliCmdUtils.ZoomSta, AliHnd, "250", "60", "")
        Assert.Contains("Station Outside Range (0.00 > 100.00)", OutTxt)
        Dim CenPnt = TorneTix.SupExtEditor.ActEdt.GetCurrentView().CenterPoint
        ' Station 60 on an east-running alignment that starts at X 30800 puts the view centre at X
        ' 30860, on the line itself at Y 0.
        Assert.Equal(30860.0, CenPnt.X, 6)
        Assert.Equal(0.0, CenPnt.Y, 6)
    End Sub

#End Region

#Region "Draw, parcels, structures"

    ' Answers the first open form of type FrmTyp (once shown) with the action, from a timer, while the job runs.
    Private Shared Sub WithForm(Of FrmTyp As Windows.Forms.Form)(ByVal FrmAct As Action(Of FrmTyp), ByVal JobAct As Action)
        ' A Windows Forms timer ticks on this thread through its message loop, so it fires while
        ' the job's dialog is pumping messages, and it checks every 200 ms for a visible form of
        ' the type.
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        Dim OpnFrm = Windows.Forms.Application.OpenForms.OfType(Of FrmTyp).FirstOrDefault(Function(f) f.Visible)
                                        ' No matching form is open yet, so the timer waits for the
                                        ' next tick.
                                        If OpnFrm Is Nothing Then Return
                                        ' The timer stops before the action runs, so the form is
                                        ' answered once even if the action itself pumps messages.
                                        AnsTmr.Stop()
                                        FrmAct(OpnFrm)
                                    End Sub
            AnsTmr.Start()
            ' The job runs on this thread; if it never opens the form, the timer simply keeps
            ' ticking until Using disposes it.
            JobAct()
        End Using
    End Sub

    <Fact>
    Public Sub DrwTxtAlo_OneTextPerLetterAlongTheLine()
        Dim LinHnd = AddEnt(New Line(New Point3d(31100, 0, 0), New Point3d(31200, 0, 0)))
        Dim NewRef As BlockReference = Nothing
        WithForm(Of TorneTix.DrwTxtAlongForm)(Sub(f)
                                                 f.TxtStr.Text = "AB C"
                                                 f.Accept.PerformClick()
                                             End Sub, Sub() NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.DrwTxtAlong.ObjectText, LinHnd & " 31110,0").Single())
        Assert.Equal(31110.0, NewRef.Position.X, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Item 0 of the xdata is skipped, as it is the registered application name; items 1
            ' and 2 hold the tool tag "TAO" and the typed text.
            Assert.Equal({"TAO", "AB C"}, NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray().Skip(1).Take(2).Select(Function(v) CStr(v.Value)))
            Dim BlkRec As BlockTableRecord = NewRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim TxtLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of DBText).ToList()
            ' Each non-blank character becomes its own DBText in the label's block, so "AB C"
            ' yields A, B and C, and the space makes no text.
            Assert.Equal({"A", "B", "C"}, TxtLst.Select(Function(t) t.TextString))
        End Using
        ' A plain block (no label of this tool) picked on the line: a new label is made at the
        ' pick, and the block is left as it was.
        Dim BlkOid As ObjectId
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The block definition must be committed before a reference to it can be added to the
            ' drawing.
            BlkOid = TorneTix.SupExtDatabase.BlockAdd(Db, "CJATXB")
            Trn.Commit()
        End Using
        ' At 31150 the reference lies on the earlier line's path, but it is picked itself and
        ' carries no label xdata of this tool.
        Dim BlkHnd = AddEnt(New BlockReference(New Point3d(31150, 0, 0), BlkOid))
        WithForm(Of TorneTix.DrwTxtAlongForm)(Sub(f)
                                                 f.TxtStr.Text = "AB"
                                                 f.Accept.PerformClick()
                                             End Sub, Sub() NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.DrwTxtAlong.ObjectText, BlkHnd & " 31150,0").Single())
        Assert.Equal(31150.0, NewRef.Position.X, 6)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Assert.Equal({"TAO", "AB"}, NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray().Skip(1).Take(2).Select(Function(v) CStr(v.Value)))
            ' The picked plain block gains no DSMW_UPDATE xdata; only the new label carries it.
            Assert.Null(EntAt(Of BlockReference)(BlkHnd).GetXDataForApplication("DSMW_UPDATE"))
        End Using
    End Sub

    ' Editing a label: the dialog opens on the label's own text style (not the current one), which OK keeps.
    <Fact>
    Public Sub DrwTxtAlo_EditKeepsTheLabelsTextStyle()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim StyTbl As TextStyleTable = Db.TextStyleTableId.GetObject(OpenMode.ForWrite)
            ' The style is added only when missing, because other runs against the same drawing
            ' may have created it already.
            If Not StyTbl.Has("CJATXS") Then
                Dim NewSty As New TextStyleTableRecord With {.Name = "CJATXS"}
                StyTbl.Add(NewSty) : Trn.AddNewlyCreatedDBObject(NewSty, True)
            End If
            Trn.Commit()
        End Using
        Dim LinHnd = AddEnt(New Line(New Point3d(31100, 20, 0), New Point3d(31200, 20, 0)))
        Dim NewRef As BlockReference = Nothing
        WithForm(Of TorneTix.DrwTxtAlongForm)(Sub(f)
                                                 ' The label is created with CJATXS chosen in the
                                                 ' dialog, which need not be the drawing's current
                                                 ' style.
                                                 f.TxtStr.Text = "XY" : f.TxtSty.Text = "CJATXS"
                                                 f.Accept.PerformClick()
                                             End Sub, Sub() NewRef = NewEnts(Of BlockReference)(AddressOf TorneTix.DrwTxtAlong.ObjectText, LinHnd & " 31110,20").Single())
        Dim ShoSty As String = Nothing
        WithForm(Of TorneTix.DrwTxtAlongForm)(Sub(f)
                                                 ShoSty = f.TxtSty.Text
                                                 f.Accept.PerformClick()
                                             End Sub, Sub() RunJob(AddressOf TorneTix.DrwTxtAlong.ObjectText, NewRef.Handle.ToString() & " 31110,20"))
        ' The dialog showed the label's stored style, not the current one.
        Assert.Equal("CJATXS", ShoSty)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' Item 6 of the label's xdata holds the text style as handle text, resolved through
            ' ObjMix2Oid, and it still names CJATXS after the edit.
            Dim StyRec As TextStyleTableRecord = TorneTix.SupExtObjectId.ObjMix2Oid(NewRef.GetXDataForApplication("DSMW_UPDATE").AsArray()(6).Value.ToString()).GetObject(OpenMode.ForRead)
            Assert.Equal("CJATXS", StyRec.Name)
        End Using
    End Sub

    <Fact>
    Public Sub ParBrkAll_CrossingLinesBreakIntoFourAtAMarkedPoint()
        Dim HndOne = AddEnt(New Line(New Point3d(31300, 0, 0), New Point3d(31310, 0, 0)))
        ' The vertical line crosses the horizontal one at (31305,0), the middle of each.
        Dim HndTwo = AddEnt(New Line(New Point3d(31305, -5, 0), New Point3d(31305, 5, 0)))
        Dim NewEnt = NewEnts(Of Entity)(AddressOf TorneTix.ParCmdUtils.BreakAll, HndOne & " " & HndTwo)
        ' A DBPoint marks the crossing, and each line is split there into two halves of 5, giving
        ' four lines.
        Assert.Equal(New Point3d(31305, 0, 0), NewEnt.OfType(Of DBPoint).Single().Position)
        Assert.Equal(4, NewEnt.OfType(Of Line).Count)
        Assert.All(NewEnt.OfType(Of Line), Sub(l) Assert.Equal(5.0, l.Length, 6))
        ' The source lines are erased once their pieces exist.
        Assert.True(TorneTix.SupExtObjectId.ObjMix2Oid(HndOne).IsErased)
    End Sub

    <Fact>
    Public Sub ParBrkAll_DuplicateLineKeepsOneCopy()
        Dim HndOne = AddEnt(New Line(New Point3d(31400, 0, 0), New Point3d(31410, 0, 0)))
        ' This is an exact copy of the first line; after the break only one set of its pieces
        ' remains.
        Dim HndTwo = AddEnt(New Line(New Point3d(31400, 0, 0), New Point3d(31410, 0, 0)))
        Dim HndThr = AddEnt(New Line(New Point3d(31405, -5, 0), New Point3d(31405, 5, 0)))
        Dim NewLin = NewEnts(Of Line)(AddressOf TorneTix.ParCmdUtils.BreakAll, HndOne & " " & HndTwo & " " & HndThr)
        ' The horizontal pieces at Y 0 number two, not four, so the duplicate left no second copy;
        ' the vertical line also gives two pieces.
        Assert.Equal(2, NewLin.Where(Function(l) l.StartPoint.Y = 0 AndAlso l.EndPoint.Y = 0).Count)
        Assert.Equal(2, NewLin.Where(Function(l) l.StartPoint.X = 31405 AndAlso l.EndPoint.X = 31405).Count)
    End Sub

    <Fact>
    Public Sub ParDedInp_CallsDrawLinesAndEndWritesTheScriptWithClosure()
        ' The script goes beside the (new, unsaved) drawing, in its folder (not the working folder).
        Dim DwgDir = IO.Path.GetDirectoryName(TorneTix.SupExtEditor.ActEdt.Document.Name)
        ' A rooted folder shows the drawing has a real folder, so the script path is not resolved
        ' against the working folder.
        Assert.True(IO.Path.IsPathRooted(DwgDir))
        ' Two courses of 100 are entered and then "End"; the second course ends at (31700,100).
        Dim NewLin = NewEnts(Of Line)(AddressOf TorneTix.ParCmdUtils.DeedEntry, "CJADED", "31600,0", "190", "100", "100", "100", "End")
        Assert.Equal(New Point3d(31700, 100, 0), NewLin.Single(Function(l) l.StartPoint.X = 31700).EndPoint)
        Dim ScrLin = IO.File.ReadAllLines(IO.Path.Combine(DwgDir, "CJADED.scr"))
        ' The first eight lines of the script replay the command and its answers, with "End"
        ' written as "E".
        Assert.Equal({"ParDedInp", "CJADED", "31600,0", "190", "100", "100", "100", "E"}, ScrLin.Take(8))
        ' The end (31700,100) lies 100 east and 100 north of the start (31600,0), so the
        ' misclosure is √(100²+100²) = 141.4214.
        Assert.Contains("CloDis: 141.4214", ScrLin(8))
        ' The total length is 200, and 200 / 141.42 rounds to a closure ratio of 1/1.
        Assert.Equal("; TotDis: 200.0000 CloRat: 1/1", ScrLin(9))
        ' A deed that closes on its start ends as well, its script written with a zero misclosure.
        RunJob(AddressOf TorneTix.ParCmdUtils.DeedEntry, "CJADE2", "31800,0", "190", "100", "100", "100", "490", "100", "300", "100", "End")
        ScrLin = IO.File.ReadAllLines(IO.Path.Combine(DwgDir, "CJADE2.scr"))
        ' The header takes 3 lines, 8 answers follow for the four courses, then "E", so the
        ' closure lines come at index 12 and 13.
        Assert.Contains("CloDis: 0.0000", ScrLin(12))
        Assert.StartsWith("; TotDis: 400.0000 CloRat: 1/", ScrLin(13))
    End Sub

    <Fact>
    Public Sub PipStrRen_NoStructureSelectionEndsWithTheNotice()
        ' No answers are given, so the structure selection is empty and the job stops with its
        ' notice.
        Dim OutTxt = RunJob(AddressOf TorneTix.StrCmdUtils.Rename)
        Assert.Contains("DS> Insufficient number of structures selected !!!", OutTxt)
    End Sub

#End Region

#Region "Profiles and sections"

    ''' <summary>
    ''' Files the tests write go in a fixed folder under the temp path, shared by the export and
    ''' import tests.
    ''' </summary>
    Private Shared ReadOnly TmpDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "CmdJobsAliTests")

    ' A plane surface over OrgX..OrgX+100 by 0..100 at Z = (X - OrgX) / 10 + Y / 10, and an alignment
    ' along Y = 50 from OrgX eastwards (station 0) with one sample line across it at station 50
    ' (Y 40, 50, 60) in series SerNam; returns the alignment's handle.
    Private Shared Function AddSecAli(ByVal AliNam As String, ByVal SerNam As String, ByVal OrgX As Double) As String
        ' A 5 × 5 grid at 25 spacing covers the 100 × 100 square, so the TIN matches the plane
        ' exactly at every sample.
        Dim PntLst As New List(Of Point3d)
        For PntX As Double = 0 To 100 Step 25
            For PntY As Double = 0 To 100 Step 25
                PntLst.Add(New Point3d(OrgX + PntX, PntY, PntX / 10 + PntY / 10))
            Next
        Next
        ' The surface takes the alignment's name, which is later the answer to the "Select
        ' Surface" prompt.
        TorneTix.Surfaces.QuickMakeTin(PntLst, AliNam)
        Dim AliHnd = AddAli(AliNam, OrgX, 50, OrgX + 100, 50)
        Dim SmpPln As New Polyline()
        ' The sample line crosses at X OrgX+50, where Z = 5 + Y/10, which gives 9, 10 and 11 at Y
        ' 40, 50 and 60.
        For Each SmpY In {40, 50, 60}
            SmpPln.AddVertexAt(SmpPln.NumberOfVertices, New Point2d(OrgX + 50, SmpY), 0, 0, 0)
        Next
        AddEnt(SmpPln)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The application name is registered before SetSampleInfo writes DSMW_SECSMP xdata,
            ' since xdata needs a registered application.
            TorneTix.SupExtDatabase.RegAppAdd(Db, "DSMW_SECSMP")
            TorneTix.ComSections.SetSampleInfo(SmpPln.ObjectId.GetObject(OpenMode.ForWrite), New TorneTix.ComSections.SampleInfo With {.AliOid = TorneTix.SupExtObjectId.ObjMix2Oid(AliHnd), .SerNam = SerNam})
            Trn.Commit()
        End Using
        Return AliHnd
    End Function

    ' Takes the series' sample lines out again, so other classes' series lists stay as theirs.
    Private Shared Sub DropSeries(ByVal SerNam As String)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The list is built with ToList before any erase, so entities are not erased while the
            ' query is still being enumerated.
            For Each SmpEnt In Db.StubObjects().OfType(Of Polyline).Where(Function(p) Not p.IsErased AndAlso p.GetXDataForApplication("DSMW_SECSMP") IsNot Nothing).ToList()
                ' Item 3 of the DSMW_SECSMP xdata holds the series name; only lines of that series
                ' are erased.
                If CStr(SmpEnt.GetXDataForApplication("DSMW_SECSMP").AsArray()(3).Value) = SerNam Then CType(SmpEnt.ObjectId.GetObject(OpenMode.ForWrite), Entity).Erase()
            Next
            Trn.Commit()
        End Using
    End Sub

    ' The answer to the series prompt, which is asked only when the alignment has more than one series.
    Private Shared Function SerAns(ByVal AliHnd As String, ByVal SerNam As String) As String()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim SerLst = TorneTix.ComSections.GetSeriesNames(TorneTix.SupExtObjectId.ObjMix2Oid(AliHnd))
            ' The answer is the 1-based position of the series in the list; with a single series
            ' no prompt comes, so no answer is given.
            Return If(SerLst.Count > 1, {(SerLst.IndexOf(SerNam) + 1).ToString()}, {})
        End Using
    End Function

    ' A plain polyline, picked after a run on a profile, is no section: no options are offered for
    ' the earlier profile.
    <Fact>
    Public Sub ProLabSlp_PlainPolylineIsNoSectionAndLabelsNothing()
        ' The profile test runs first, so that the profile from its run is still what the labeling
        ' command remembers.
        ProLabSlp_SegmentsOfTheProfileGetTheirGrades()
        Dim NoxPln As New Polyline()
        NoxPln.AddVertexAt(0, New Point2d(31850, 0), 0, 0, 0) : NoxPln.AddVertexAt(1, New Point2d(31860, 0), 0, 0, 0)
        Dim PlnHnd = AddEnt(NoxPln)
        Dim OutTxt As String = Nothing
        ' The plain polyline is given with "eXit" ready as an answer; nothing may be added and no
        ' option prompt may be printed.
        Dim NewEnt = Added(Of Entity)(Sub() OutTxt = RunJob(AddressOf TorneTix.ComDrawing.AddLabels, PlnHnd, "eXit"))
        Assert.Empty(NewEnt)
        Assert.DoesNotContain("DS> Option", OutTxt)
    End Sub

    ' ProLabSlp on a profile view (ProPolyline's block, based at its lowest level): the segment
    ' between the picked vertices gets its grade from the 3D source line (30 run, 4 rise; not the
    ' next one, 50 run, 2 fall) as a text in the view block, and the picked vertices and those
    ' between them their elevations.
    <Fact>
    Public Sub ProLabSlp_SegmentsOfTheProfileGetTheirGrades()
        ' The first segment rises 4 (210 to 214) over a run of 30, which is 13.3%. The second runs
        ' 50 across, √(30²+40²), and falls 2, which is 4.0%.
        Dim PthHnd = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(33000, 0, 210), New Point3d(33030, 0, 214), New Point3d(33060, 40, 212)}), False))
        Dim VewNam As String
        Using Dlg As New TorneTix.ProPolyline
            Dlg.Show()
            Dlg.StaPth.Checked = True : Dlg.VerScl.Text = "1"
            ' The standard input supplies the path handle and the insertion point 33200,500 for
            ' the pick the button starts.
            Console.SetIn(New IO.StringReader(PthHnd & vbLf & "33200,500" & vbLf))
            Dlg.PlnSel.PerformClick()
            ' The profile name is read before OK, since the view block carries this name.
            VewNam = Dlg.ProNam.Text
            Dlg.Accept.PerformClick()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim InsRef = Db.StubObjects().OfType(Of BlockReference).Single(Function(r) Not r.IsErased AndAlso r.Name = VewNam)
            Dim BlkRec As BlockTableRecord = InsRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            ' The profile is the polyline with three vertices, one for each vertex of the 3D path.
            Dim VewPly = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Polyline).Single(Function(p) p.NumberOfVertices = 3)
            Dim VtxTxt As Func(Of Integer, String) = Function(i)
                                                         ' A vertex in block space is moved to world space by
                                                         ' adding the offset of the insertion point from the
                                                         ' block origin.
                                                         Dim WldPnt = VewPly.GetPoint3dAt(i) + (InsRef.Position - BlkRec.Origin)
                                                         Return WldPnt.X & "," & WldPnt.Y
                                                     End Function
            ' The view is picked at its middle vertex; "Slopes" labels the segment from vertex 0
            ' to 1, then "Vertices" from 0 to 2 labels all three elevations.
            RunJob(AddressOf TorneTix.ComDrawing.AddLabels, VewPly.Handle.ToString() & " " & VtxTxt(1), "Slopes", VtxTxt(0), VtxTxt(1), "Vertices", VtxTxt(0), VtxTxt(2), "eXit")
            Dim LabTxt = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of MText).Select(Function(m) m.Contents).ToList()
            Assert.Contains("13.3%", LabTxt) : Assert.DoesNotContain("4.0%", LabTxt)
            ' The three elevation labels follow the grade text, in order of the vertices.
            Assert.Equal({"210.00", "214.00", "212.00"}, LabTxt.Skip(LabTxt.IndexOf("13.3%") + 1))
        End Using
    End Sub

    ' ProLabSlp on a view drawn without a source line (as SecGenerate draws its sections), after a
    ' run on a profile that had one: the grade comes from the drawn view (10 run, 2 rise), not
    ' from the other profile's source line.
    <Fact>
    Public Sub ProLabSlp_ViewWithoutSourceLineGradesFromTheDrawing()
        ProLabSlp_SegmentsOfTheProfileGetTheirGrades()
        Dim VewHnd As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            TorneTix.ComDrawing.DrawInit("CJAPLS", 1.0)
            ' The view is drawn with ObjectId.Null as its source line, so no 3D path stands behind
            ' it.
            TorneTix.ComDrawing.DrawView("CJAPLS", New List(Of Point2d) From {New Point2d(0, 0), New Point2d(10, 2)}, 3, ObjectId.Null)
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockRecByName(Db, "CJAPLS", OpenMode.ForRead)
            ' The new block holds only the view polyline, so Single finds its handle.
            VewHnd = BlkRec.Cast(Of ObjectId).Single().Handle.ToString()
            AddEnt(New BlockReference(New Point3d(34000, 600, 0), BlkRec.ObjectId))
            Trn.Commit()
        End Using
        ' The picks at 34000,600 and 34010,602 span 10 across and 2 up in the drawn view, which is
        ' 20.0%.
        RunJob(AddressOf TorneTix.ComDrawing.AddLabels, VewHnd & " 34000,600", "Slopes", "34000,600", "34010,602", "eXit")
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockRecByName(Db, "CJAPLS", OpenMode.ForRead)
            ' The one MText is the grade of the drawn view; the 13.3% of the earlier profile must
            ' not appear.
            Assert.Equal({"20.0%"}, BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of MText).Select(Function(m) m.Contents))
        End Using
    End Sub

    <Fact>
    Public Sub SecSmpExp_SurfaceElevationsAtTheAskedOffsetsListed()
        Dim AliHnd = AddSecAli("CJASX", "CJASXS", 31900)
        Dim OutTxt As String = Nothing
        Try
            ' The offsets -5, 0 and 5 are sampled at station 50, and the list is sent to the
            ' screen; the series is dropped in Finally even when the job fails.
            Answering("Select Surface", "CJASX", Sub() OutTxt = RunJob(AddressOf TorneTix.SecCmdUtils.SampleExport, {AliHnd}.Concat(SerAns(AliHnd, "CJASXS")).Concat({"-5,0,5", "Screen"}).ToArray()))
        Finally
            DropSeries("CJASXS")
        End Try
        Dim RowLst = OutTxt.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).ToList()
        ' The station row "50" must come after at least one header row.
        Dim StaIdx = RowLst.IndexOf("50")
        Assert.True(StaIdx > 0, OutTxt)
        Dim ElvLst = RowLst.Skip(StaIdx + 1).Take(3).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
        Assert.Equal({"-5", "0", "5"}, ElvLst.Select(Function(r) r(0)))
        ' Offset 0 lies on the alignment at Y 50, where the surface is 5 + 50/10 = 10.
        Assert.Equal(10.0, CDbl(ElvLst(1)(1)), 6)
        ' The outer offsets fall at Y 45 and 55, giving 9.5 and 10.5; which side is negative
        ' depends on the job, so the values are sorted.
        Assert.Equal({9.5, 10.5}, {CDbl(ElvLst(0)(1)), CDbl(ElvLst(2)(1))}.OrderBy(Function(z) z))
    End Sub

    <Fact>
    Public Sub SecHecExp_GeometryFileHoldsReachAndCrossSection()
        Dim AliHnd = AddSecAli("CJAHE", "CJAHES", 32100)
        IO.Directory.CreateDirectory(TmpDir)
        Dim GeoFil = IO.Path.Combine(TmpDir, "CJAHE.geo")
        ' Any earlier file is deleted, so only a file written by this run can pass the asserts.
        IO.File.Delete(GeoFil)
        Try
            ' The output file prompt and the surface prompt are both answered from within the job,
            ' then the series is dropped.
            Answering("Designate Output File", GeoFil, Sub() Answering("Select Surface", "CJAHE", Sub() RunJob(AddressOf TorneTix.SecCmdUtils.HecRasExport, {AliHnd, ""}.Concat(SerAns(AliHnd, "CJAHES")).ToArray())))
        Finally
            DropSeries("CJAHES")
        End Try
        Dim GeoLin = IO.File.ReadAllLines(GeoFil).Select(Function(l) l.Trim()).ToList()
        Assert.Contains("NUMBER OF CROSS-SECTIONS: 1", GeoLin)
        Assert.Contains("REACH ID: CJAHE", GeoLin)
        Assert.Contains("STATION: 50.00", GeoLin)
        ' The alignment starts at (32100,50), where the surface is 0/10 + 50/10 = 5.
        Assert.Contains("ENDPOINT: 32100.00, 50.00, 5.00, 1", GeoLin)
        ' The end lies higher than the start, so the cut line runs flipped, right to left.
        Assert.Equal({"32150, 60", "32150, 40"}, GeoLin.SkipWhile(Function(l) l <> "CUT LINE:").Skip(1).Take(2))
        ' The surface line holds the surface's elevations under the sample line (9, 10, 11), flipped too.
        Assert.Equal({"32150.00, 60.00, 11.00", "32150.00, 50.00, 10.00", "32150.00, 40.00, 9.00"}, GeoLin.SkipWhile(Function(l) l <> "SURFACE LINE:").Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub SecHecImp_LinesOnLayersAndAWaterSurfacePerProfile()
        IO.Directory.CreateDirectory(TmpDir)
        Dim SdfFil = IO.Path.Combine(TmpDir, "CJAHR.RASexport.sdf")
        ' A fixed sample export is copied from the test data folder, overwriting any earlier copy.
        IO.File.Copy(IO.Path.Combine(HostRun.OutDir, "data", "CmdJobsAliTests", "CJAHR.RASexport.sdf"), SdfFil, True)
        Dim NewEnt As List(Of Entity) = Nothing
        Answering("Select Text File", SdfFil, Sub() NewEnt = NewEnts(Of Entity)(AddressOf TorneTix.SecCmdUtils.HecRasImport))
        ' The two cut lines go on the layer named from the reach with "(CUT LINE)", and a station
        ' label "0+80.00" marks a section.
        Assert.Equal(2, NewEnt.OfType(Of Polyline).Count(Function(p) p.Layer = "CJAHR (CUT LINE)"))
        Assert.Contains(NewEnt.OfType(Of MText), Function(t) t.Contents = "0+80.00")
        Assert.Single(NewEnt.OfType(Of Polyline), Function(p) p.Layer = "CJAHR (CENTERLINE)")
        Dim BndPln = NewEnt.OfType(Of Polyline).Single(Function(p) p.Layer = "CJAHR (Boundary)")
        Assert.True(BndPln.Closed)
        ' The first section's banks at 0.25 and 0.75 of its 20 long cut line (40..60).
        Dim BndVtx = Enumerable.Range(0, BndPln.NumberOfVertices).Select(Function(i) BndPln.GetPoint2dAt(i)).ToList()
        ' The first cut line runs from Y 40 to 60 at X 31720, so banks at 0.25 and 0.75 of its 20
        ' length fall at Y 45 and 55.
        Assert.Contains(New Point2d(31720, 45), BndVtx) : Assert.Contains(New Point2d(31720, 55), BndVtx)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            ' The water surface of profile "PF 1" becomes a surface named after the reach and that
            ' profile.
            Assert.True(TorneTix.Surfaces.GetObjectId("CJAHR (PF 1)").IsValid)
        End Using
    End Sub

#End Region

#Region "Boreholes"

    ' A borehole block as GeoBorImp leaves it at X, 0, collar ColElv, with layers (code, thickness) on it.
    Private Shared Function AddBore(ByVal BorNam As String, ByVal BorX As Double, ByVal ColElv As Double, ByVal ParamArray LayArr() As Object) As BlockReference
        ' The core block definition must exist before it is looked up by name, so the check runs
        ' first as a job.
        RunJob(Sub() TorneTix.GeoBoreSupport.CoreBlockCheck())
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkDef As BlockTableRecord = TorneTix.SupExtDatabase.BlockRecByName(Db, TorneTix.MapDefault.GeoBorBlk)
            Dim BorRef As BlockReference = TorneTix.SupExtBlockRec.AddInsert(TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite), BlkDef, New Point3d(BorX, 0, ColElv), 1, 0, Nothing)
            ' The xdata holds the GeoDatNam application and then NAME and COLLAR items, each
            ' joining a key and a value with ChrW(166); the collar uses two decimals.
            TorneTix.SupExtEntity.XdataSet(BorRef, New Integer() {1001, 1000, 1000}, New Object() {TorneTix.GeoBoreSupport.GeoDatNam, "NAME" & ChrW(166) & BorNam, "COLLAR" & ChrW(166) & ColElv.ToString("F2")})
            Dim HolDat As Data.DataTable = TorneTix.GeoBoreSupport.NewBoreEmpty()
            For Idx As Integer = 0 To LayArr.Length - 1 Step 2
                ' Arguments are read in pairs of code and thickness into the table's first and
                ' third columns, with every other column empty or zero.
                HolDat.Rows.Add(LayArr(Idx), "", LayArr(Idx + 1), 0.0, 0.0, "", "", "")
            Next
            TorneTix.GeoBoreSupport.SetBoreData(BorRef.ObjectId, HolDat)
            Trn.Commit()
            Return BorRef
        End Using
    End Function

    Private Shared Sub OnlyPick(ByVal CorLst As Windows.Forms.ListBox, ByVal BorNam As String)
        ' Boreholes from earlier tests stay in the list, so the selection is cleared to leave only
        ' this one picked; a name missing from the list gives index -1, and SetSelected throws.
        CorLst.ClearSelected()
        CorLst.SetSelected(CorLst.Items.IndexOf(BorNam), True)
    End Sub

    <Fact>
    Public Sub GeoBorCyl_OneThickCirclePerLayerDownFromTheCollar()
        AddBore("CJACYL", 32300, 50, "TS", 0.5, "CL", 2.0)
        Dim OldCst As String = TorneTix.MapDefault.GeoCstFil
        ' The strata file is swapped for the test's copy and restored in Finally, so later tests
        ' see the old setting.
        TorneTix.MapDefault.GeoCstFil = IO.Path.Combine(HostRun.OutDir, "data", "AlignmentDataAndBoreholeDialogTests", "bhstrata.txt")
        Dim NewCir As List(Of Circle) = Nothing
        Try
            Using Dlg As New TorneTix.GeoBoreCylinders
                Dlg.Show()
                OnlyPick(Dlg.CorLst, "CJACYL")
                Dlg.DrwCir.Checked = True : Dlg.DrwRad.Text = "1.5" : Dlg.DrwLay.Text = "CJACYL"
                NewCir = NewEnts(Of Circle)(Sub() Dlg.Accept.PerformClick())
            End Using
        Finally
            TorneTix.MapDefault.GeoCstFil = OldCst
        End Try
        ' The collar is at 50: TS spans 50 to 49.5 and CL spans 49.5 to 47.5, so each circle sits
        ' at the bottom of its layer.
        Assert.Equal({47.5, 49.5}, NewCir.Select(Function(c) Math.Round(c.Center.Z, 6)).OrderBy(Function(z) z))
        ' Sorted by Z, the thicknesses are 2.0 for CL at 47.5 and 0.5 for TS at 49.5; each
        ' circle's thickness runs up its layer.
        Assert.Equal({2.0, 0.5}, NewCir.OrderBy(Function(c) c.Center.Z).Select(Function(c) Math.Round(c.Thickness, 6)))
        Assert.All(NewCir, Sub(c) Assert.Equal(1.5, c.Radius, 6))
    End Sub

    <Fact>
    Public Sub GeoBorExp_CsvFilesHoldTheHeaderAndEachLayer()
        AddBore("CJAEXP", 32400, 20, "TS", 1.0, "CL", 3.0)
        Dim ExpDir = IO.Path.Combine(TmpDir, "Exp") & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(ExpDir)
        Using Dlg As New TorneTix.GeoBoreExport
            Dlg.Show()
            OnlyPick(Dlg.CorLst, "CJAEXP")
            Dlg.OptFil.Checked = True : Dlg.FmtLst.SelectedIndex = 0 : Dlg.FolVal.Text = ExpDir
            Dlg.Accept.PerformClick()
        End Using
        Dim HdrLin = IO.File.ReadAllLines(ExpDir & "header.csv")
        Assert.Equal(2, HdrLin.Length)
        ' After quotes are stripped, the row starts with the name, then Y 0, X 32400 and the
        ' collar at 20.
        Assert.StartsWith("CJAEXP,0,32400,20", HdrLin(1).Replace("""", ""))
        Dim HolLin = IO.File.ReadAllLines(ExpDir & "borehole.csv").Skip(1).Select(Function(l) l.Replace("""", "")).ToList()
        Assert.Equal(2, HolLin.Count)
        ' The export has one row per layer after the header, and the second row is the CL layer.
        Assert.StartsWith("CJAEXP,CL,", HolLin(1))
    End Sub

    ' Consolidated points: one point per strata, at the thickness-weighted mean of the picked field.
    <Fact>
    Public Sub GeoBorPts_ConsolidatedPointIsTheThicknessWeightedMeanOfTheField()
        Dim BorRef = AddBore("CJAPTS", 32600, 40, "TS", 1.0, "CL", 3.0)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim HolDat As Data.DataTable = TorneTix.GeoBoreSupport.GetBoreData(BorRef.ObjectId)
            ' Both rows get the same strata, so they merge into one point; Depth values 1 and 4
            ' give the field for the weighted mean.
            HolDat.Rows(0)("Depth") = 1.0 : HolDat.Rows(1)("Depth") = 4.0
            HolDat.Rows(0)("Strata") = "CJAS" : HolDat.Rows(1)("Strata") = "CJAS"
            TorneTix.GeoBoreSupport.SetBoreData(BorRef.ObjectId, HolDat)
            Trn.Commit()
        End Using
        Dim NewPnt As List(Of DBPoint) = Nothing
        Using Dlg As New TorneTix.GeoBorePoints
            Dlg.Show()
            Dlg.ConStr.Checked = True
            OnlyPick(Dlg.CorLst, "CJAPTS")
            Dlg.FldLst.SetSelected(Dlg.FldLst.Items.IndexOf("Depth"), True)
            NewPnt = NewEnts(Of DBPoint)(Sub() Dlg.Accept.PerformClick())
        End Using
        ' (1.0 x 1.0 + 3.0 x 4.0) / 4.0 = 3.25
        Assert.Equal("CJAS_Depth", NewPnt.Single().Layer)
        ' The mean becomes the point's Z.
        Assert.Equal(3.25, NewPnt.Single().Position.Z, 6)
    End Sub

    <Fact>
    Public Sub GeoBorZom_PickingABoreholeCentresTheViewOnItAtTheZoomHeight()
        AddBore("CJAZOM", 32500, 30, "TS", 1.0)
        Using Dlg As New TorneTix.GeoBoreZoom
            Dlg.Show()
            Dlg.ZomScl.Text = "40"
            ' Setting the selected item starts the zoom at once, before the dialog is disposed.
            Dlg.CorLst.SelectedItem = "CJAZOM"
        End Using
        Dim CurViw = TorneTix.SupExtEditor.ActEdt.GetCurrentView()
        Assert.Equal(32500.0, CurViw.CenterPoint.X, 6)
        Assert.Equal(0.0, CurViw.CenterPoint.Y, 6)
        ' The zoom height of 40 typed in the dialog becomes the view height.
        Assert.Equal(40.0, CurViw.Height, 6)
    End Sub

#End Region

#Region "Hover point"

    ' HPP: with the pump on (as the command's licensed branch sets it), hovering a survey point in
    ' a running command types that point in. Runs in a domain of its own, where the start wires the hover.
    <Fact>
    Public Sub HPP_HoveredSurveyPointIsTypedIntoTheRunningCommand()
        ' A separate domain keeps the hover wiring set up by Initialize from reaching the other
        ' tests; it loads from the output folder without shadow copies.
        Dim CadDom As AppDomain = AppDomain.CreateDomain("CJAHPP", Nothing, New AppDomainSetup With {.ApplicationBase = HostRun.OutDir, .ShadowCopyFiles = "false"})
        Try
            CadDom.DoCallBack(AddressOf HoverInDomain)
            ' The result comes back as a string through the domain's data, because the callback
            ' cannot return a value.
            Assert.Equal("32600,5,10", CStr(CadDom.GetData("Typed")))
        Finally
            AppDomain.Unload(CadDom)
        End Try
    End Sub

    Private Shared Sub HoverInDomain()
        ' The job's console output is silenced in this domain.
        Console.SetOut(New IO.StringWriter())
        Dim AppObj As New TorneTix.AppStartup()
        AppObj.Initialize()
        Dim PntOid = TorneTix.SupExtObjectId.ObjMix2Oid(AddSurPnts(32600, 5))
        Dim ActEdt = TorneTix.SupExtEditor.ActEdt
        ' The last picked object is cleared so no earlier pick can be typed instead of the hovered
        ' one.
        TorneTix.AppSupport.AppLstOid = Nothing
        TorneTix.SupExtEditor.TurnForcedPickOn(ActEdt)
        TorneTix.AppSupport.AppHovPnt = True
        ' The hover only types a point while a command runs, so LINE's start is raised before the
        ' hover.
        ActEdt.Document.RaiseCommandWillStart("LINE")
        ' The hover reports the point at (32600,5,10); its Z of 10 is the elevation AddSurPnts
        ' gives every point.
        ActEdt.StubHover(New Point3d(32600, 5, 10), {PntOid})
        Dim PikPnt = ActEdt.GetPoint("Next point:").Value
        ActEdt.Document.RaiseCommandEnded("LINE")
        ' The invariant culture keeps the decimal and list separators fixed, whatever culture the
        ' host runs in.
        AppDomain.CurrentDomain.SetData("Typed", String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", PikPnt.X, PikPnt.Y, PikPnt.Z))
    End Sub

#End Region

End Class
