' Builds scaled section drawings inside a named block and lets the user label them afterwards.
' DrawInit creates or empties the block and stamps its Comments with a date key and the vertical
' scale. DrawSetParms sets the layers and text height. DrawGrid, DrawView and DrawLabel then add
' the grid, the profile polylines and text through the caller's top transaction, so one must
' already be open. AddLabels later reads the Comments stamp back from a picked block reference and
' keeps the block, reference, scale and profile in module fields. GenSlopeLabel and GenVertexLabel
' use those fields to write template-driven MText into the block definition.
#Region " IMPORTS "

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Math
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

#End Region

Module ComDrawing

#Region " DECLARATIONS "

    ''' <summary>
    ''' Vertices of the 3D polyline linked through DSMW_HANDREF xdata. GenSlopeLabel reads them by
    ''' the same index as the picked profile's vertices, so both must have the same vertex order and
    ''' count.
    ''' </summary>
    Private SrcPts As List(Of Point3d)

    ''' <summary>
    ''' Registry key under MapWorks that holds the two label templates and the last keyword option
    ''' chosen.
    ''' </summary>
    Private Const ObjKey As String = "ProLabSlp"

    ''' <summary>
    ''' Vertical exaggeration parsed from the block's Comments. Labels divide drawn Y differences by
    ''' it to get true vertical values.
    ''' </summary>
    Private ExaFac As Double = 1.0
    ''' <summary>
    ''' True only when the picked profile carries DSMW_HANDREF xdata whose linked object was read.
    ''' It switches GenSlopeLabel from drawing geometry to real 3D source distances.
    ''' </summary>
    Private SrcAct As Boolean = False

    ''' <summary>
    ''' Block definition origin, the base about which vertical scaling was applied. GenVertexLabel
    ''' unscales elevations around its Y.
    ''' </summary>
    Private BasPnt As Point3d = Point3d.Origin
    Private ProPln As Polyline = Nothing
    Private BlkOid As ObjectId = ObjectId.Null
    Private RefOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Inverse of the block reference transform. It maps picked world points into block-definition
    ''' coordinates, where the profile vertices live.
    ''' </summary>
    Private UseMat As Matrix3d = Nothing
    ''' <summary>
    ''' Label text height. The initializer reads the drawing's text size once, when the module is
    ''' first initialized, so later changes to it are not picked up.
    ''' </summary>
    Private UseSiz As Double = ActDbs.Textsize

    ''' <summary>
    ''' Label templates with [Token,n] placeholders, where n is the number of decimals (0 to 8).
    ''' </summary>
    Private SlpTpl As String = ""
    Private VtxTpl As String = ""
    ''' <summary>
    ''' Vertical scale for the drawing routines, set by DrawInit. Y values are stretched about the
    ''' block origin Y by this factor.
    ''' </summary>
    Private VerScl As Double = 1.0

    ''' <summary>
    ''' Layer names and grid text height, set through DrawSetParms. On layer 0, entities get color 0
    ''' (ByBlock); on other layers they get 256 (ByLayer).
    ''' </summary>
    Private _GrdLay As String = "0"
    Private _TxtLay As String = "0"
    Private _TxtHgt As Double = 1.0

#End Region

    ''' <summary>
    ''' Interactive command that picks a polyline nested directly in a section block reference and
    ''' captures the section's state into module fields. It then loops over keywords to place slope
    ''' or vertex labels until eXit or cancel.
    ''' </summary>
    Public Sub AddLabels()

        SetCommandHelp(ActEdt, "")

        'Get Templates From Registry
        SlpTpl = RegGetValue("MapWorks", ObjKey, "SlpTpl", "[PerGrd,1]%")
        VtxTpl = RegGetValue("MapWorks", ObjKey, "VtxTpl", "[PntElv,2]")

        Dim PntOpt As New PromptNestedEntityOptions(vbCrLf & "DS> Select Nested Polyline to Label:")
        Dim PntRes As PromptNestedEntityResult = ActEdt.GetNestedEntity(PntOpt)
        If PntRes.Status <> PromptStatus.OK Then Exit Sub
        ProPln = Nothing
        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim TmpEnt As Entity = PntRes.ObjectId.GetObject(OpenMode.ForRead)
            If TypeOf TmpEnt Is Polyline Then
                Dim OidCol As ObjectIdCollection = New ObjectIdCollection(PntRes.GetContainers)
                ' Only a polyline nested exactly one block deep is accepted. Any other case, or a
                ' block without a comma in Comments, leaves ProPln as Nothing, so the option loop
                ' below is skipped.
                If OidCol.Count = 1 Then
                    Dim TmpBrf As BlockReference = OidCol(0).GetObject(OpenMode.ForRead)
                    Dim TmpBtr As BlockTableRecord = TmpBrf.BlockTableRecord.GetObject(OpenMode.ForRead, False)
                    Dim StrLst As List(Of String) = Nothing
                    Dim UseStr As String = TmpBtr.Comments

                    UseMat = TmpBrf.BlockTransform.Inverse

                    ' A comma in Comments is taken as the DrawInit stamp "dateKey,scale". Item 1
                    ' becomes the exaggeration, and the first 8 characters of item 0 are echoed as
                    ' the date.
                    If UseStr.Contains(",") Then
                        StrLst = New List(Of String)(UseStr.Split(","c))

                        BasPnt = TmpBtr.Origin
                        ExaFac = ToDouble(StrLst(1))
                        BlkOid = TmpBtr.ObjectId
                        RefOid = TmpBrf.ObjectId

                        EchoString(ActEdt, $"DS> Block Name:[{TmpBtr.Name}]  Date:[{StrLst(0).Substring(0, 8)}]  VScale:[{ExaFac.ToString("0.00")}]", True)

                        If BlkOid.IsValid AndAlso RefOid.IsValid Then

                            ProPln = TmpEnt
                            SrcAct = False

                            Dim XdtTlr() As Short = Nothing
                            Dim XdtVal() As Object = Nothing

                            ' DSMW_HANDREF is written by DrawView with the source entity's handle
                            ' in value 1. When it is absent, slopes fall back to the drawn
                            ' geometry.
                            If XdataGet(ProPln, "DSMW_HANDREF", XdtTlr, XdtVal) Then

                                Dim UseOid As ObjectId = ObjectId.Null

                                ' The handle is read differently per host. On AutoCAD it is passed
                                ' through ObjHnd2Dec into a number for a new Handle; otherwise
                                ' value 1 is cast straight to a Handle.
                                If ProductType(ActEdt) = ProductEnum.AutoCAD Then

                                    Dim UseDec As Long = ObjHnd2Dec(XdtVal(1))

                                    UseOid = ActDbs.GetObjectId(False, New Handle(UseDec), 0)
                                Else
                                    Dim UseHnd As Handle = XdtVal(1)

                                    UseOid = ActDbs.GetObjectId(False, UseHnd, 0)
                                End If

                                ' The linked object is cast to Polyline3d, and its vertices become
                                ' SrcPts.
                                Dim UsePln As Polyline3d = UseOid.GetObject(OpenMode.ForRead)

                                SrcPts = UsePln.ObjectId.GetPoints
                                SrcAct = True

                            End If
                        End If
                    Else
                        EchoString(ActEdt, "DS> Does Not Appear To Be A MapWorks Section !!!", True)
                    End If
                End If
            End If
            DbsTrn.Commit()
        End Using

        If ProPln IsNot Nothing Then

            Dim UseExit As Boolean = False

            ' Keeps prompting until eXit or Esc. Each pass labels against the same captured
            ' profile and block.
            While Not UseExit
                Dim KeyOpt As New PromptKeywordOptions(vbLf & "DS> Option")

                KeyOpt.Keywords.Add("Slopes")
                KeyOpt.Keywords.Add("Templates")
                KeyOpt.Keywords.Add("Vertices")
                KeyOpt.Keywords.Add("eXit")
                KeyOpt.AllowNone = True
                ' The option chosen is stored back below and offered as the default on the next
                ' prompt or run.
                KeyOpt.Keywords.Default = RegGetValue("MapWorks", ObjKey, "LabOpt", "Slopes")

                Dim KeyRes As PromptResult = ActEdt.GetKeywords(KeyOpt)
                If KeyRes.Status = PromptStatus.OK Or KeyRes.Status = PromptStatus.None Then
                    RegPutValue("MapWorks", ObjKey, "LabOpt", KeyRes.StringResult)
                    Select Case KeyRes.StringResult
                        Case "Slopes"

                            ' The current object snap is saved so it can be restored after the two
                            ' picks, whether they succeed or not.
                            Dim SnpVal As Short = Application.GetSystemVariable("OSMODE")

                            'Set Osnap to EndPoint
                            EchoString(ActEdt, "DS> Osnap Temporarily Set to EndPoint ...", True)
                            Application.SetSystemVariable("OSMODE", 1)

                            Dim BegOpt As New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
                            Dim BegRes As PromptPointResult = ActEdt.GetPoint(BegOpt)
                            If BegRes.Status = PromptStatus.OK Then
                                Dim EndOpt As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                                EndOpt.UseBasePoint = True
                                EndOpt.BasePoint = BegRes.Value
                                Dim EndRes As PromptPointResult = ActEdt.GetPoint(EndOpt)
                                If EndRes.Status = PromptStatus.OK Then
                                    ' Picks are mapped into block space so they can be matched
                                    ' against the profile's own vertices. IndexOf, with
                                    ' Double.MaxValue as its tolerance argument, gives a vertex
                                    ' index for each pick.
                                    Dim TmpBeg As Point3d = BegRes.Value.TransformBy(UseMat)
                                    Dim TmpEnd As Point3d = EndRes.Value.TransformBy(UseMat)
                                    Dim IndBeg As Integer = ProPln.IndexOf(TmpBeg, Double.MaxValue)
                                    Dim IndEnd As Integer = ProPln.IndexOf(TmpEnd, Double.MaxValue)
                                    ' Indices are put in ascending order, so the pick order does
                                    ' not matter.
                                    If IndBeg > IndEnd Then
                                        Dim SwpInd As Integer = IndEnd
                                        IndEnd = IndBeg
                                        IndBeg = SwpInd
                                    End If
                                    ' Places one label per segment. For example, picks at vertices
                                    ' 2 and 5 label segments 2-3, 3-4 and 4-5, and equal indices
                                    ' label nothing.
                                    For ICnt As Integer = IndBeg To IndEnd - 1
                                        GenSlopeLabel(ProPln.GetPoint3dAt(ICnt), ProPln.GetPoint3dAt(ICnt + 1))
                                    Next
                                End If
                            End If

                            'Restore Osnap
                            Application.SetSystemVariable("OSMODE", SnpVal)

                        Case "Templates"
                            Dim UseStr As String = ""
                            ' Each template is replaced only when IsValid accepts the entered
                            ' text. Edits stay in the fields and are not written to the registry,
                            ' so the next AddLabels run reloads the stored templates.
                            UseStr = InputWindow("Enter Slope Template String", "Slope Template", SlpTpl, Center(ActEdt.WindowsRect))
                            If IsValid(UseStr) Then SlpTpl = UseStr
                            UseStr = InputWindow("Enter Vertex Template String", "Vertex Template", VtxTpl, Center(ActEdt.WindowsRect))
                            If IsValid(UseStr) Then VtxTpl = UseStr
                        Case "Vertices"

                            Dim SnpVal As Short = Application.GetSystemVariable("OSMODE")

                            'Set Osnap to EndPoint
                            EchoString(ActEdt, "DS> Osnap Temporarily Set to EndPoint ...", True)
                            Application.SetSystemVariable("OSMODE", 1)

                            Dim BegOpt As New PromptPointOptions(vbCrLf & "DS> Beginning Point:")
                            Dim BegRes As PromptPointResult = ActEdt.GetPoint(BegOpt)
                            If BegRes.Status = PromptStatus.OK Then
                                Dim EndOpt As New PromptPointOptions(vbCrLf & "DS> Ending Point:")
                                EndOpt.UseBasePoint = True
                                EndOpt.BasePoint = BegRes.Value
                                Dim EndRes As PromptPointResult = ActEdt.GetPoint(EndOpt)
                                If EndRes.Status = PromptStatus.OK Then
                                    Dim TmpBeg As Point3d = BegRes.Value.TransformBy(UseMat)
                                    Dim TmpEnd As Point3d = EndRes.Value.TransformBy(UseMat)
                                    Dim IndBeg As Integer = ProPln.IndexOf(TmpBeg, Double.MaxValue)
                                    Dim IndEnd As Integer = ProPln.IndexOf(TmpEnd, Double.MaxValue)
                                    If IndBeg > IndEnd Then
                                        Dim SwpInd As Integer = IndEnd
                                        IndEnd = IndBeg
                                        IndBeg = SwpInd
                                    End If
                                    ' The range here is inclusive. For example, picks at vertices
                                    ' 2 and 5 label vertices 2, 3, 4 and 5, and equal indices
                                    ' label a single vertex.
                                    For ICnt As Integer = IndBeg To IndEnd
                                        GenVertexLabel(ProPln.GetPoint3dAt(ICnt))
                                    Next
                                End If
                            End If

                            'Restore Osnap
                            Application.SetSystemVariable("OSMODE", SnpVal)

                        Case "eXit"
                            UseExit = True
                    End Select
                ElseIf KeyRes.Status = PromptStatus.Cancel Then
                    UseExit = True
                End If
            End While
        End If

    End Sub
    ''' <summary>
    ''' Adds a grid of lines and number labels to an existing block, doing nothing if the block is
    ''' missing. Grid values are in true units, and Y is stretched by VerScl about GrdMin.Y. It uses
    ''' the top transaction, so the caller must have one open.
    ''' </summary>
    Public Sub DrawGrid(ByVal BlkNam As String, ByVal GrdMin As Point3d, ByVal GrdMax As Point3d, ByVal GrdInt As Point3d)

        Dim BlkTbl As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)

        If BlkTbl.Has(BlkNam) Then

            Dim TmpBse As Point3d = New Point3d(GrdMin.X, GrdMin.Y, 0)
            Dim TmpTrn As Transaction = ActDbs.TransactionManager.TopTransaction
            Dim TmpBtr As BlockTableRecord = BlkTbl(BlkNam).GetObject(OpenMode.ForWrite)

            ' The block origin is moved to the grid minimum, and DrawView later scales about this
            ' origin's Y.
            TmpBtr.Origin() = New Point3d(GrdMin.X, GrdMin.Y, 0)

            ' Since TmpBse.Y equals GrdMin.Y, MinY reduces to GrdMin.Y minus half a text height,
            ' and MaxY to GrdMin.Y + (GrdMax.Y - GrdMin.Y) * VerScl. For example, 100 to 120 at
            ' scale 5 draws the lines up to 200.
            Dim MinY As Double = TmpBse.Y + (GrdMin.Y - TmpBse.Y) * VerScl - _TxtHgt / 2
            Dim MaxY As Double = TmpBse.Y + (GrdMax.Y - TmpBse.Y) * VerScl
            'Vertical Grid Lines And Labels
            For ICnt As Double = GrdMin.X To GrdMax.X Step GrdInt.X
                Dim VerBeg As Point3d = New Point3d(ICnt, MinY, 0)
                Dim VerEnd As Point3d = New Point3d(ICnt, MaxY, 0)
                Dim LinGrd As New Line(VerBeg, VerEnd)

                LinGrd.SetDatabaseDefaults()
                LinGrd.Layer = _GrdLay
                ' Color 0 (ByBlock) on layer 0 lets the grid take the reference's color; on other
                ' layers it is ByLayer.
                LinGrd.ColorIndex = IIf(_GrdLay = "0", 0, 256)
                TmpBtr.AppendEntity(LinGrd)
                TmpTrn.AddNewlyCreatedDBObject(LinGrd, True)

                Dim TxtVer As New MText
                TxtVer.SetDatabaseDefaults()
                TxtVer.Attachment = AttachmentPoint.TopCenter
                TxtVer.TextHeight = _TxtHgt
                ' X labels hang below the grid bottom, nearly one text height down, and are
                ' printed with no decimals.
                TxtVer.Location = New Point3d(ICnt, GrdMin.Y - _TxtHgt * 0.95, 0)
                TxtVer.Contents = ICnt.ToString("0")
                TxtVer.Layer = _GrdLay
                TxtVer.ColorIndex = IIf(_GrdLay = "0", 0, 256)
                TmpBtr.AppendEntity(TxtVer)
                TmpTrn.AddNewlyCreatedDBObject(TxtVer, True)
            Next
            'Horizontal Grid Lines And Labels
            Dim Vexcep As Double = GrdMin.X - _TxtHgt * 0.5
            Dim MaxX As Double = GrdMax.X
            For ICnt As Double = GrdMin.Y To GrdMax.Y Step GrdInt.Y
                Dim BegLev As Double = ICnt
                ' Lines are placed at the scaled level but labelled with the true value. For
                ' example, elevation 110 with base 100 and scale 5 is drawn at 150 and labelled
                ' 110.
                If VerScl <> 1 Then BegLev = TmpBse.Y + (ICnt - TmpBse.Y) * VerScl
                Dim HorBeg As Point3d = New Point3d(Vexcep, BegLev, 0)
                Dim HorEnd As Point3d = New Point3d(MaxX, BegLev, 0)
                Dim LinGrd As New Line(HorBeg, HorEnd)

                LinGrd.SetDatabaseDefaults()
                LinGrd.Layer = _GrdLay
                LinGrd.ColorIndex = IIf(_GrdLay = "0", 0, 256)
                TmpBtr.AppendEntity(LinGrd)
                TmpTrn.AddNewlyCreatedDBObject(LinGrd, True)

                Dim TxtHor As New MText
                TxtHor.SetDatabaseDefaults()
                TxtHor.Attachment = AttachmentPoint.MiddleRight
                TxtHor.TextHeight = _TxtHgt
                TxtHor.Location = New Point3d(HorBeg.X - _TxtHgt * 0.5, HorBeg.Y, 0)
                TxtHor.Contents = ICnt.ToString("0")
                TxtHor.Layer = _GrdLay
                TxtHor.ColorIndex = IIf(_GrdLay = "0", 0, 256)
                TmpBtr.AppendEntity(TxtHor)
                TmpTrn.AddNewlyCreatedDBObject(TxtHor, True)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Creates the named block if it is absent, or erases its contents if it exists. It stores the
    ''' vertical scale for the drawing routines and stamps Comments as "key,0.00", the format
    ''' AddLabels parses.
    ''' </summary>
    Public Sub DrawInit(ByVal BlkNam As String, ByVal UseScl As Double)
        Dim BlkTbl As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForWrite)
        Dim BlkBtr As BlockTableRecord = Nothing

        If BlkTbl.Has(BlkNam) = False Then
            BlockAdd(ActDbs, BlkNam)
            BlkBtr = BlkTbl(BlkNam).GetObject(OpenMode.ForWrite)
        Else
            BlkBtr = BlkTbl(BlkNam).GetObject(OpenMode.ForWrite)
            EmptyContents(BlkBtr, Nothing)
        End If

        VerScl = UseScl
        BlkBtr.Comments = DateTimeKey(Nothing) + "," + Format(UseScl, "0.00")

    End Sub
    ''' <summary>
    ''' Appends one MText to the named block through the top transaction. LabAtt is assigned as the
    ''' attachment value and LabRot as the rotation, and the height comes from LabHgt rather than
    ''' from DrawSetParms.
    ''' </summary>
    Public Sub DrawLabel(ByVal BlkNam As String, ByVal LabTxt As String, ByVal LabPos As Point3d, ByVal LabHgt As Double, ByVal LabAtt As Integer,
                         Optional ByVal LabRot As Double = 0)
        Dim TmpTrn As Transaction = ActDbs.TransactionManager.TopTransaction
        Dim BlkBtr As BlockTableRecord = BlockRecByName(ActDbs, BlkNam, OpenMode.ForWrite)
        Dim MtxExa As New MText
        MtxExa.Attachment() = LabAtt
        MtxExa.Layer() = _TxtLay
        MtxExa.ColorIndex() = IIf(_TxtLay = "0", 0, 256)
        MtxExa.TextHeight() = LabHgt
        MtxExa.Location() = LabPos
        MtxExa.Rotation() = LabRot
        MtxExa.Contents() = LabTxt
        BlkBtr.AppendEntity(MtxExa)
        TmpTrn.AddNewlyCreatedDBObject(MtxExa, True)
    End Sub
    ''' <summary>
    ''' Must be called before DrawGrid, DrawView and DrawLabel for these layers and the grid text
    ''' height to apply. Otherwise layer 0 and height 1 are used.
    ''' </summary>
    Public Sub DrawSetParms(ByVal GrdLay As String, ByVal TxtLay As String, ByVal TxtHgt As Double)
        _GrdLay = GrdLay
        _TxtLay = TxtLay
        _TxtHgt = TxtHgt
    End Sub
    ''' <summary>
    ''' Adds a lightweight polyline of the given points to an existing block. When SrcOid is valid,
    ''' it tags the polyline with DSMW_HANDREF xdata holding the source handle, so AddLabels can
    ''' find the 3D original.
    ''' </summary>
    Public Sub DrawView(ByVal BlkNam As String, ByVal PntLst As List(Of Point2d), ByVal UseCol As Long, ByVal SrcOid As ObjectId, Optional ByVal UseLtp As String = "Continuous")
        Dim BlkTbl As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)

        If BlkTbl.Has(BlkNam) Then

            Dim TmpTrn As Transaction = ActDbs.TransactionManager.TopTransaction
            Dim TmpBtr As BlockTableRecord = BlkTbl(BlkNam).GetObject(OpenMode.ForWrite)
            Dim BlkOrg As Point3d = TmpBtr.Origin
            Dim TmpPln As Polyline

            ' Y is stretched about the block origin Y; for example, Y 110 with origin 100 and
            ' scale 5 becomes 150. The list is a reference type, so the caller's points are
            ' replaced in place.
            If VerScl <> 1 Then
                For ICnt As Integer = 0 To PntLst.Count - 1
                    Dim SclX As Double = PntLst(ICnt).X
                    Dim SclY As Double = PntLst(ICnt).Y
                    If VerScl <> 1.0 Then SclY = BlkOrg.Y + (SclY - BlkOrg.Y) * VerScl
                    PntLst(ICnt) = New Point2d(SclX, SclY)
                Next
            End If

            TmpPln = New Polyline(PntLst.Count)
            TmpPln.SetDatabaseDefaults()
            TmpPln.ColorIndex = UseCol
            ' LtypeAdd supplies the linetype id for the given name, which defaults to Continuous.
            TmpPln.LinetypeId = LtypeAdd(ActDbs, UseLtp)

            For Each Pt2d As Point2d In PntLst
                ' Each vertex is appended at the end, keeping list order, with zero bulge and
                ' widths.
                TmpPln.AddVertexAt(TmpPln.NumberOfVertices, Pt2d, 0, 0, 0)
            Next

            TmpBtr.AppendEntity(TmpPln)
            TmpTrn.AddNewlyCreatedDBObject(TmpPln, True)

            If SrcOid.IsValid Then
                Dim XdtTlr(1) As Integer
                Dim XdtVal(1) As Object

                ' Group code 1001 names the application and 1005 holds a database handle, which is
                ' the layout AddLabels reads back.
                XdtTlr(0) = 1001
                XdtVal(0) = "DSMW_HANDREF"
                XdtTlr(1) = 1005
                XdtVal(1) = SrcOid.Handle
                XdataSet(TmpPln, XdtTlr, XdtVal)
            End If

        End If

    End Sub

#Region " FUNCTIONS & SUBROUTINES "

    ''' <summary>
    ''' Computes grade, angle, ratio and distances for one segment. It writes the slope template,
    ''' with placeholders filled, into the block definition near the segment midpoint, rotated along
    ''' the segment.
    ''' </summary>
    Private Sub GenSlopeLabel(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d)

        Dim VerDis As Double
        Dim HorDis As Double
        Dim UseDeg As Double
        Dim UseHyp As Double

        If SrcAct Then
            Dim BegInd As Integer
            Dim EndInd As Integer

            ' The segment ends are located as profile vertex indices so the same positions can be
            ' addressed in SrcPts. If several vertices match, the last one wins.
            For ICnt As Integer = 0 To ProPln.NumberOfVertices - 1
                If PntEqual(ProPln.GetPoint3dAt(ICnt), BegPnt, False, 0.00000001) Then BegInd = ICnt
                If PntEqual(ProPln.GetPoint3dAt(ICnt), EndPnt, False, 0.00000001) Then EndInd = ICnt
            Next

            ' When both indices are zero, as when neither end matches, both distances stay 0 and
            ' every value comes out 0.
            If BegInd + EndInd > 0 Then
                HorDis = 0.0
                For ICnt As Integer = BegInd To EndInd - 1
                    ' The run is the sum of source distances and the rise is the Z difference of
                    ' the 3D source, so no exaggeration applies.
                    HorDis += Distance(SrcPts(ICnt + 0), SrcPts(ICnt + 1), False)
                Next
                VerDis = SrcPts(EndInd).Z - SrcPts(BegInd).Z
            End If
        Else
            ' Without a source, run and rise come from the drawing, with the rise divided by the
            ' exaggeration. For example, dx 10 and dy 5 at factor 5 give rise 1, grade 10%, about
            ' 5.71 degrees, ratio 10 and slope distance about 10.05.
            HorDis = EndPnt.X - BegPnt.X
            VerDis = EndPnt.Y - BegPnt.Y

            If ExaFac <> 1.0 Then VerDis /= ExaFac
        End If

        UseHyp = Sqrt((HorDis ^ 2) + (VerDis ^ 2))

        Dim MidPnt As Point3d = HalfWayTo(BegPnt, EndPnt)
        ' The anchor is moved a third of the text height from the midpoint, along the azimuth plus
        ' 90, via PntPolar.
        MidPnt = PntPolar(MidPnt, Azimuth(EndPnt, BegPnt) + 90.0, UseSiz / 3.0, Double.MinValue)
        ' Angle and grade are 0 unless the run is positive, and the ratio is 0 for a flat segment,
        ' avoiding a division by zero. All three are taken as absolute values.
        UseDeg = Abs(IIf(HorDis > 0.0, Rad2Deg(Atan(VerDis / HorDis)), 0))
        Dim PerGrd As Double = Abs(IIf(HorDis > 0.0, VerDis / HorDis * 100.0, 0))
        Dim SlpRat As Double = Abs(IIf(VerDis <> 0.0, Abs(HorDis) / Abs(VerDis), 0))

        Using TmpTrn As Transaction = ActDbs.TransactionManager.StartTransaction()
            Dim TmpBtr As BlockTableRecord = BlkOid.GetObject(OpenMode.ForWrite)
            Dim BlkRef As BlockReference = RefOid.GetObject(OpenMode.ForWrite)

            Dim MtxLab = New MText()

            MtxLab.SetDatabaseDefaults()
            MtxLab.Location = MidPnt
            MtxLab.TextHeight = UseSiz
            MtxLab.Attachment = AttachmentPoint.BottomCenter
            MtxLab.Rotation = AngleMath(BegPnt, EndPnt)
            MtxLab.Contents = SlpTpl

            ' Each [Token,n] for n from 0 to 8 is replaced with its value at n decimals, so
            ' "[PerGrd,1]%" becomes "10.0%". Other tokens stay as typed.
            For ICnt As Integer = 0 To 8
                MtxLab.Contents = MtxLab.Contents.Replace("[DegSlp," + ICnt.ToString() + "]", (UseDeg).ToString("f" + ICnt.ToString()))
                MtxLab.Contents = MtxLab.Contents.Replace("[PerGrd," + ICnt.ToString() + "]", (PerGrd).ToString("f" + ICnt.ToString()))
                MtxLab.Contents = MtxLab.Contents.Replace("[SlpRat," + ICnt.ToString() + "]", (SlpRat).ToString("f" + ICnt.ToString()))
                MtxLab.Contents = MtxLab.Contents.Replace("[SlpDis," + ICnt.ToString() + "]", (UseHyp).ToString("f" + ICnt.ToString()))
                MtxLab.Contents = MtxLab.Contents.Replace("[HorDis," + ICnt.ToString() + "]", (HorDis).ToString("f" + ICnt.ToString()))
                MtxLab.Contents = MtxLab.Contents.Replace("[VerDis," + ICnt.ToString() + "]", (VerDis).ToString("f" + ICnt.ToString()))
            Next

            ' The text goes into the block definition, so every reference of that block shows it.
            ' Update then refreshes the picked reference.
            TmpBtr.AppendEntity(MtxLab)
            TmpTrn.AddNewlyCreatedDBObject(MtxLab, True)

            BlkRef.Update()

            TmpTrn.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Labels one profile vertex with its station (X) and true elevation, using the vertex
    ''' template, inside the block definition.
    ''' </summary>
    Private Sub GenVertexLabel(ByVal VtxPnt As Point3d)

        Dim VerDat As Double = VtxPnt.X
        ' Elevation is unscaled about the block origin; for example, Y 150 with base 100 and
        ' factor 5 gives 110.
        Dim VerElv As Double = BasPnt.Y + (VtxPnt.Y - BasPnt.Y) / ExaFac
        Dim MidPnt As Point3d = VtxPnt
        ' The anchor is offset half a text height along angle 180 via PntPolar, and the text hangs
        ' from it with top-center attachment.
        MidPnt = PntPolar(MidPnt, 180.0, UseSiz * 0.5, Double.MinValue)

        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim TmpBtr As BlockTableRecord = BlkOid.GetObject(OpenMode.ForWrite)
            Dim BlkRef As BlockReference = RefOid.GetObject(OpenMode.ForWrite)

            Dim TmpMtx As New MText

            TmpMtx.SetDatabaseDefaults()
            TmpMtx.Location = MidPnt
            TmpMtx.TextHeight = UseSiz
            TmpMtx.Attachment = AttachmentPoint.TopCenter
            TmpMtx.Contents = VtxTpl

            ' PntSta and PntElv tokens with 0 to 8 decimals are filled in the same way as the
            ' slope tokens.
            For ICnt As Integer = 0 To 8

                TmpMtx.Contents = TmpMtx.Contents.Replace("[PntSta," + ICnt.ToString() + "]", (VerDat).ToString("f" + ICnt.ToString()))
                TmpMtx.Contents = TmpMtx.Contents.Replace("[PntElv," + ICnt.ToString() + "]", (VerElv).ToString("f" + ICnt.ToString()))

            Next

            TmpBtr.AppendEntity(TmpMtx)
            DbsTrn.AddNewlyCreatedDBObject(TmpMtx, True)

            BlkRef.Update()

            DbsTrn.Commit()

        End Using

    End Sub

#End Region

End Module
