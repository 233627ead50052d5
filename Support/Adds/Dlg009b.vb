Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Partial Public Module SupExtPoint3d

#Region "Point Lists"
    ''' <summary>
    ''' Flat: All Elevations Equal
    ''' </summary>
    ''' <param name="NumDec">Decimals the elevations are rounded to before comparing; -1 compares them exactly</param>
    <Extension>
    Public Function IsFlat(ByVal ElvLst As List(Of Double), Optional ByVal NumDec As Integer = -1) As Boolean
        If ElvLst Is Nothing OrElse ElvLst.Count < 2 Then Return True
        Dim FstElv As Double = If(NumDec < 0, ElvLst(0), Math.Round(ElvLst(0), NumDec))
        For Each CurElv As Double In ElvLst
            If Not If(NumDec < 0, CurElv, Math.Round(CurElv, NumDec)).Equals(FstElv) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' EndsWith: The Last Point Of The List Is The Point
    ''' </summary>
    <Extension>
    Public Function EndsWith(ByVal PntLst As List(Of Point3d), ByVal ChkPnt As Point3d) As Boolean
        If PntLst Is Nothing OrElse PntLst.Count = 0 Then Return False
        Return PntLst(PntLst.Count - 1).IsEqualTo(ChkPnt)
    End Function

    ''' <summary>
    ''' SetElevation: Every Point Of The List Takes The Elevation
    ''' </summary>
    <Extension>
    Public Sub SetElevation(ByVal PntLst As List(Of Point3d), ByVal NewElv As Double)
        For PntIdx As Integer = 0 To PntLst.Count - 1
            PntLst(PntIdx) = New Point3d(PntLst(PntIdx).X, PntLst(PntIdx).Y, NewElv)
        Next
    End Sub

    ''' <summary>
    ''' PolyBldgClose: The Point That Closes A Building Square
    ''' </summary>
    ''' <remarks>
    ''' Where the line square off the last leg at the last point meets the line square off the first
    ''' leg at the first point, at the last point's elevation. Fewer than three points or parallel
    ''' lines give an invalid point (the origin).
    ''' </remarks>
    <Extension>
    Public Function PolyBldgClose(ByVal PntLst As List(Of Point3d)) As Point3d
        If PntLst Is Nothing OrElse PntLst.Count < 3 Then Return Point3d.Origin
        Dim FstPnt As Point3d = PntLst(0), SecPnt As Point3d = PntLst(1)
        Dim PrvPnt As Point3d = PntLst(PntLst.Count - 2), LstPnt As Point3d = PntLst(PntLst.Count - 1)
        'directions square to the first and the last leg
        Dim FstDx As Double = -(SecPnt.Y - FstPnt.Y), FstDy As Double = SecPnt.X - FstPnt.X
        Dim LstDx As Double = -(LstPnt.Y - PrvPnt.Y), LstDy As Double = LstPnt.X - PrvPnt.X
        Dim DenVal As Double = LstDx * FstDy - LstDy * FstDx
        If Math.Abs(DenVal) < 0.000000001 Then Return Point3d.Origin
        'LstPnt + t * LstDir = FstPnt + s * FstDir
        Dim ParVal As Double = ((FstPnt.X - LstPnt.X) * FstDy - (FstPnt.Y - LstPnt.Y) * FstDx) / DenVal
        Return New Point3d(LstPnt.X + ParVal * LstDx, LstPnt.Y + ParVal * LstDy, LstPnt.Z)
    End Function
#End Region

End Module

Partial Public Module SupExtCircularArc

#Region "Points"
    ''' <summary>
    ''' Points: The In-Between Points Of The Arc For A Middle Ordinate
    ''' </summary>
    ''' <remarks>
    ''' The arc is split into equal chords whose middle ordinate is no more than MidOrd; the points
    ''' between its start and end are returned (none when one chord serves or MidOrd is not positive).
    ''' </remarks>
    <Extension>
    Public Function Points(ByVal CirArc As CircularArc3d, ByVal MidOrd As Double) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim SwpAng As Double = CirArc.EndAngle - CirArc.StartAngle
        If MidOrd <= 0.0 OrElse CirArc.Radius <= 0.0 OrElse SwpAng <= 0.0 Then Return PntLst
        If MidOrd >= CirArc.Radius Then Return PntLst
        Dim ChdAng As Double = 2.0 * Math.Acos(1.0 - MidOrd / CirArc.Radius)
        Dim SegCnt As Integer = CInt(Math.Ceiling(SwpAng / ChdAng - 0.000000001))
        For SegIdx As Integer = 1 To SegCnt - 1
            PntLst.Add(CirArc.EvaluatePoint(CirArc.StartAngle + SwpAng * SegIdx / SegCnt))
        Next
        Return PntLst
    End Function
#End Region

End Module

Partial Public Module SupExtEntity

#Region "Linework"
    ''' <summary>
    ''' IsLinear: The Entity Is Linework (a curve: line, arc, circle, polyline, ...)
    ''' </summary>
    <Extension>
    Public Function IsLinear(ByVal WrkEnt As Entity) As Boolean
        Return TypeOf WrkEnt Is Curve
    End Function

    ''' <summary>
    ''' IntersectPoints: Where The Two Entities Cross (on both)
    ''' </summary>
    <Extension>
    Public Function IntersectPoints(ByVal WrkEnt As Entity, ByVal OthEnt As Entity) As List(Of Point3d)
        Dim IntPts As New Point3dCollection
        WrkEnt.IntersectWith(OthEnt, Intersect.OnBothOperands, IntPts, IntPtr.Zero, IntPtr.Zero)
        Dim PntLst As New List(Of Point3d)
        For Each IntPnt As Point3d In IntPts
            PntLst.Add(IntPnt)
        Next
        Return PntLst
    End Function
#End Region

End Module

Partial Public Module SupExtText

#Region "Geometry"
    ''' <summary>
    ''' Outline of the mtext: its four corners, counter-clockwise from the lower left, along the
    ''' text's direction
    ''' </summary>
    Public Function Boundary(ByVal WrkTxt As MText) As List(Of Point3d)
        Dim BasPnt As Point3d = WrkTxt.Location
        ' The extents of the mtext turned level about its insertion point give its box.
        Dim LvlMat As Matrix3d = Matrix3d.Rotation(-WrkTxt.Rotation, Vector3d.ZAxis, BasPnt)
        Dim LvlExt As Extents3d = WrkTxt.GetTransformedCopy(LvlMat).GeometricExtents
        Dim BakMat As Matrix3d = LvlMat.Inverse()
        Return New List(Of Point3d) From {
            New Point3d(LvlExt.MinPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MinPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MaxPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat),
            New Point3d(LvlExt.MinPoint.X, LvlExt.MaxPoint.Y, BasPnt.Z).TransformBy(BakMat)}
    End Function
#End Region

End Module

Partial Public Module SupExtDatabase

#Region "Blocks"
    ''' <summary>
    ''' BlockLoad: Defines The Block From A Drawing File (true when the definition is there)
    ''' </summary>
    Public Function BlockLoad(ByVal ActDbs As Database, ByVal FilNam As String, ByVal BlkNam As String) As Boolean
        Try
            Using SrcDbs As New Database(False, True)
                SrcDbs.ReadDwgFile(FilNam, IO.FileShare.Read, True, "")
                ActDbs.Insert(BlkNam, SrcDbs, True)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Module

''' <summary>
''' The legal description editors' rich text boxes: text and its bold, italic and underline runs to
''' and from the simple HTML the templates are kept in, highlights, find, and the text sent on to a
''' web browser or the drawing.
''' </summary>
Partial Public Module SupExtRichText

#Region "Html"
    ''' <summary>
    ''' SetHtml: Fills The Box From Html (b/strong, i/em, u, br and p with its align; other tags
    ''' are dropped, white space runs become one space as a browser shows them)
    ''' </summary>
    <Extension>
    Public Sub SetHtml(ByVal RtfBox As RichTextBox, ByVal HtmStr As String)
        Dim TxtBld As New System.Text.StringBuilder
        Dim RunLst As New List(Of Tuple(Of Integer, Integer, FontStyle))   'start, length, style
        Dim CenLst As New List(Of Tuple(Of Integer, Integer, HorizontalAlignment))   'paragraph start, end, alignment
        Dim BldCnt As Integer = 0, ItaCnt As Integer = 0, UndCnt As Integer = 0
        Dim ParBeg As Integer = 0
        Dim ParAln As HorizontalAlignment = HorizontalAlignment.Left
        Dim WrkStr As String = Regex.Replace(If(HtmStr, ""), "<(head|title|script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each TokMat As Match In Regex.Matches(WrkStr, "<[^>]*>|[^<]+")
            Dim TokStr As String = TokMat.Value
            If Not TokStr.StartsWith("<") Then
                Dim RunStr As String = System.Net.WebUtility.HtmlDecode(Regex.Replace(TokStr, "\s+", " ")).Replace(ChrW(160), " "c)
                'a space at a line start shows nothing
                If TxtBld.Length = 0 OrElse TxtBld(TxtBld.Length - 1) = vbLf Then RunStr = RunStr.TrimStart(" "c)
                If RunStr.Length = 0 Then Continue For
                Dim RunSty As FontStyle = FontStyle.Regular
                If BldCnt > 0 Then RunSty = RunSty Or FontStyle.Bold
                If ItaCnt > 0 Then RunSty = RunSty Or FontStyle.Italic
                If UndCnt > 0 Then RunSty = RunSty Or FontStyle.Underline
                If RunSty <> FontStyle.Regular Then RunLst.Add(Tuple.Create(TxtBld.Length, RunStr.Length, RunSty))
                TxtBld.Append(RunStr)
                Continue For
            End If
            Dim TagMat As Match = Regex.Match(TokStr, "^<\s*(/?)\s*(\w+)([^>]*)>")
            If Not TagMat.Success Then Continue For
            Dim EndTag As Boolean = TagMat.Groups(1).Value = "/"
            Dim StpVal As Integer = If(EndTag, -1, 1)
            Select Case TagMat.Groups(2).Value.ToLowerInvariant
                Case "b", "strong" : BldCnt = Math.Max(0, BldCnt + StpVal)
                Case "i", "em" : ItaCnt = Math.Max(0, ItaCnt + StpVal)
                Case "u" : UndCnt = Math.Max(0, UndCnt + StpVal)
                Case "br" : TxtBld.Append(vbLf)
                Case "p"
                    If EndTag Then
                        If ParAln <> HorizontalAlignment.Left Then CenLst.Add(Tuple.Create(ParBeg, TxtBld.Length, ParAln))
                        ParAln = HorizontalAlignment.Left
                    End If
                    'paragraphs stand apart by one empty line
                    If TxtBld.Length > 0 Then
                        Do While Not TxtBld.ToString.EndsWith(vbLf & vbLf)
                            TxtBld.Append(vbLf)
                        Loop
                    End If
                    If Not EndTag Then
                        ParBeg = TxtBld.Length
                        Dim AlnMat As Match = Regex.Match(TagMat.Groups(3).Value, "align\s*=\s*[""']?(\w+)", RegexOptions.IgnoreCase)
                        Select Case If(AlnMat.Success, AlnMat.Groups(1).Value.ToLowerInvariant, "")
                            Case "center" : ParAln = HorizontalAlignment.Center
                            Case "right" : ParAln = HorizontalAlignment.Right
                            Case Else : ParAln = HorizontalAlignment.Left
                        End Select
                    End If
            End Select
        Next
        If ParAln <> HorizontalAlignment.Left Then CenLst.Add(Tuple.Create(ParBeg, TxtBld.Length, ParAln))
        Dim TxtStr As String = TxtBld.ToString.TrimEnd(ChrW(10))
        RtfBox.Text = TxtStr
        Dim BasFnt As Font = RtfBox.Font
        For Each RunItm As Tuple(Of Integer, Integer, FontStyle) In RunLst
            If RunItm.Item1 >= TxtStr.Length Then Continue For
            RtfBox.Select(RunItm.Item1, Math.Min(RunItm.Item2, TxtStr.Length - RunItm.Item1))
            RtfBox.SelectionFont = New Font(BasFnt, RunItm.Item3)
        Next
        For Each ParItm As Tuple(Of Integer, Integer, HorizontalAlignment) In CenLst
            If ParItm.Item1 > TxtStr.Length Then Continue For
            RtfBox.Select(ParItm.Item1, Math.Max(0, Math.Min(ParItm.Item2, TxtStr.Length) - ParItm.Item1))
            RtfBox.SelectionAlignment = ParItm.Item3
        Next
        RtfBox.Select(0, 0)
    End Sub

    ''' <summary>
    ''' GetHtml: The Box's Text As Html (bold, italic and underline runs as b, i and u; line breaks
    ''' as br)
    ''' </summary>
    <Extension>
    Public Function GetHtml(ByVal RtfBox As RichTextBox) As String
        Dim TxtStr As String = RtfBox.Text
        Dim HtmBld As New System.Text.StringBuilder
        Dim SelBeg As Integer = RtfBox.SelectionStart, SelLen As Integer = RtfBox.SelectionLength
        Dim CurSty As FontStyle = FontStyle.Regular
        For ChrIdx As Integer = 0 To TxtStr.Length - 1
            Dim ChrVal As Char = TxtStr(ChrIdx)
            'a line break closes the runs (each line opens its own)
            Dim NewSty As FontStyle = FontStyle.Regular
            If ChrVal <> vbLf Then
                RtfBox.Select(ChrIdx, 1)
                Dim ChrFnt As Font = RtfBox.SelectionFont
                NewSty = If(ChrFnt Is Nothing, FontStyle.Regular, ChrFnt.Style) And (FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)
            End If
            If NewSty <> CurSty Then
                HtmBld.Append(StyleTags(CurSty, True))
                HtmBld.Append(StyleTags(NewSty, False))
                CurSty = NewSty
            End If
            Select Case ChrVal
                Case ChrW(10) : HtmBld.Append("<br>")
                Case ChrW(13)
                Case Else : HtmBld.Append(System.Net.WebUtility.HtmlEncode(ChrVal.ToString))
            End Select
        Next
        HtmBld.Append(StyleTags(CurSty, True))
        RtfBox.Select(SelBeg, SelLen)
        Return HtmBld.ToString
    End Function

    ''' <summary>The opening (or closing, in reverse order) b, i and u tags of a style.</summary>
    Private Function StyleTags(ByVal FntSty As FontStyle, ByVal EndTag As Boolean) As String
        Dim TagLst As New List(Of String)
        If (FntSty And FontStyle.Bold) <> 0 Then TagLst.Add("b")
        If (FntSty And FontStyle.Italic) <> 0 Then TagLst.Add("i")
        If (FntSty And FontStyle.Underline) <> 0 Then TagLst.Add("u")
        If EndTag Then
            TagLst.Reverse()
            Return String.Concat(TagLst.Select(Function(t) "</" & t & ">"))
        End If
        Return String.Concat(TagLst.Select(Function(t) "<" & t & ">"))
    End Function

    ''' <summary>
    ''' RichText: The Page The Browser Holds, As Rich Text (through SetHtml)
    ''' </summary>
    <Extension>
    Public Function RichText(ByVal WebWin As WebBrowser) As String
        Dim HtmStr As String = SupExtWebReport.GetDocument(WebWin)
        'a browser that renders nothing here still knows the file it was sent to
        If String.IsNullOrEmpty(HtmStr) AndAlso WebWin.Url IsNot Nothing AndAlso WebWin.Url.IsFile Then
            HtmStr = IO.File.ReadAllText(WebWin.Url.LocalPath)
        End If
        Using TmpBox As New RichTextBox
            TmpBox.SetHtml(HtmStr)
            Return TmpBox.Rtf
        End Using
    End Function
#End Region

#Region "Editing"
    ''' <summary>
    ''' SetBackColor: Highlights The Characters From BegIdx Up To (not including) EndIdx
    ''' </summary>
    <Extension>
    Public Sub SetBackColor(ByVal RtfBox As RichTextBox, ByVal BegIdx As Integer, ByVal EndIdx As Integer, ByVal BakClr As Color)
        If BegIdx < 0 OrElse EndIdx <= BegIdx OrElse BegIdx >= RtfBox.TextLength Then Exit Sub
        Dim SelBeg As Integer = RtfBox.SelectionStart, SelLen As Integer = RtfBox.SelectionLength
        RtfBox.Select(BegIdx, Math.Min(EndIdx, RtfBox.TextLength) - BegIdx)
        RtfBox.SelectionBackColor = BakClr
        RtfBox.Select(SelBeg, SelLen)
    End Sub

    Private FndStr As String = ""

    ''' <summary>
    ''' FindDialog: Asks For A Text And Selects Its Next Match After The Caret (case ignored),
    ''' searching again from the top when none follows
    ''' </summary>
    <Extension>
    Public Sub FindDialog(ByVal RtfBox As RichTextBox)
        Dim NewStr As String = InputBox("Find What:", "Find", FndStr)
        If NewStr.Length = 0 Then Exit Sub
        FndStr = NewStr
        Dim FndIdx As Integer = -1
        Dim BegIdx As Integer = RtfBox.SelectionStart + RtfBox.SelectionLength
        If BegIdx < RtfBox.TextLength Then FndIdx = RtfBox.Find(FndStr, BegIdx, RichTextBoxFinds.None)
        If FndIdx < 0 Then FndIdx = RtfBox.Find(FndStr, 0, RichTextBoxFinds.None)
        If FndIdx < 0 Then
            MsgBox("'" & FndStr & "' Not Found", MsgBoxStyle.Information, "Find")
        Else
            RtfBox.Select(FndIdx, FndStr.Length)
            RtfBox.ScrollToCaret()
        End If
        RtfBox.Focus()
    End Sub
#End Region

End Module

Partial Public Module SupExtDataGrid

#Region "Rich Text"
    ''' <summary>Opens the box's text as a page in the system's web browser (for printing).</summary>
    <Extension>
    Public Sub SendToBrowser(ByVal RtfBox As RichTextBox)
        SupExtWebReport.OpenInBrowser("<html><body><p>" & RtfBox.GetHtml() & "</p></body></html>")
    End Sub
#End Region

End Module

Partial Public Module SupExtWebReport

#Region "Rich Text"
    ''' <summary>
    ''' Places the box's text in the drawing as one MText at a picked point, its lines as MText
    ''' lines.
    ''' </summary>
    <Extension>
    Public Sub SendToMtext(ByVal RtfBox As RichTextBox)
        Dim TxtStr As String = RtfBox.Text
        If TxtStr.Trim.Length = 0 Then Exit Sub

        Dim ActDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim PntRes As PromptPointResult = ActDoc.Editor.GetPoint(New PromptPointOptions(vbLf & "DS> Pick Text Insertion Point: "))
        If PntRes.Status <> PromptStatus.OK Then Exit Sub

        ' MText needs its own backslashes and braces escaped; lines join with \P.
        Dim MtxStr As String = TxtStr.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
        MtxStr = String.Join("\P", MtxStr.Replace(vbCr, "").Split(ChrW(10)))

        Using ActDoc.LockDocument
            Dim ActDbs As Database = ActDoc.Database
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim CurSpc As BlockTableRecord = ActTrn.GetObject(ActDbs.CurrentSpaceId, OpenMode.ForWrite)
                Dim NewMtx As New MText
                NewMtx.SetDatabaseDefaults()
                NewMtx.Location = PntRes.Value.TransformBy(ActDoc.Editor.CurrentUserCoordinateSystem)
                NewMtx.TextHeight = ActDbs.Textsize
                NewMtx.Attachment = AttachmentPoint.TopLeft
                NewMtx.Contents = MtxStr
                CurSpc.AppendEntity(NewMtx)
                ActTrn.AddNewlyCreatedDBObject(NewMtx, True)
                ActTrn.Commit()
            End Using
        End Using
    End Sub
#End Region

End Module

Partial Public Module SupExtEditor

#Region "Annotation"
    ''' <summary>
    ''' AddAllowed: The Prompt Takes The Annotation Objects That Carry Text (text, mtext, leader,
    ''' multileader)
    ''' </summary>
    <Extension>
    Public Sub AddAllowed(ByVal EntOpt As PromptEntityOptions)
        EntOpt.AddAllowedClass(GetType(DBText), False)
        EntOpt.AddAllowedClass(GetType(MText), False)
        EntOpt.AddAllowedClass(GetType(Leader), False)
        EntOpt.AddAllowedClass(GetType(MLeader), False)
    End Sub

    ''' <summary>
    ''' VisibleLabels: The Plain Text Of Each Visible Annotation Object Of The List, At Its
    ''' Location
    ''' </summary>
    ''' <remarks>
    ''' Visible: the object is not hidden and its layer is neither off nor frozen. A block reference
    ''' gives its visible attributes' texts joined by a space, at its position; text, mtext,
    ''' leaders and multileaders give their text at the text's location. Objects without text are
    ''' left out.
    ''' </remarks>
    Public Function VisibleLabels(ByVal ObjLst As List(Of ObjectId)) As List(Of PntLabType)
        Dim LabLst As New List(Of PntLabType)
        If ObjLst Is Nothing OrElse ObjLst.Count = 0 Then Return LabLst
        Dim WrkDbs As Database = ObjLst(0).Database
        Using ActTrn As Transaction = WrkDbs.TransactionManager.StartTransaction
            For Each ObjOid As ObjectId In ObjLst
                Dim WrkEnt As Entity = TryCast(ActTrn.GetObject(ObjOid, OpenMode.ForRead), Entity)
                If WrkEnt Is Nothing OrElse Not LabelShown(ActTrn, WrkEnt) Then Continue For
                Dim LabStr As String = ""
                Dim LabLoc As Point3d
                Select Case True
                    Case TypeOf WrkEnt Is BlockReference
                        Dim WrkBlk As BlockReference = WrkEnt
                        Dim AtrLst As New List(Of String)
                        For Each AtrOid As ObjectId In WrkBlk.AttributeCollection
                            Dim WrkAtr As AttributeReference = ActTrn.GetObject(AtrOid, OpenMode.ForRead)
                            If WrkAtr.Invisible OrElse Not LabelShown(ActTrn, WrkAtr) Then Continue For
                            If WrkAtr.TextString.Trim.Length > 0 Then AtrLst.Add(WrkAtr.TextString.Trim)
                        Next
                        LabStr = String.Join(" ", AtrLst)
                        LabLoc = WrkBlk.Position
                    Case TypeOf WrkEnt Is DBText
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, DBText).Position
                    Case TypeOf WrkEnt Is MText
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, MText).Location
                    Case TypeOf WrkEnt Is MLeader
                        If Not WrkEnt.HasText Then Continue For
                        LabStr = WrkEnt.GetText(False) : LabLoc = CType(WrkEnt, MLeader).MText.Location
                    Case TypeOf WrkEnt Is Leader
                        If Not WrkEnt.HasText Then Continue For
                        LabStr = WrkEnt.GetText(False)
                        Dim AnoEnt As Entity = TryCast(ActTrn.GetObject(CType(WrkEnt, Leader).Annotation, OpenMode.ForRead), Entity)
                        If TypeOf AnoEnt Is MText Then LabLoc = CType(AnoEnt, MText).Location Else If TypeOf AnoEnt Is DBText Then LabLoc = CType(AnoEnt, DBText).Position
                End Select
                If LabStr.Trim.Length > 0 Then LabLst.Add(New PntLabType(LabStr.Trim, LabLoc))
            Next
            ActTrn.Commit()
        End Using
        Return LabLst
    End Function

    ''' <summary>The entity shows: not hidden, and its layer is on and thawed.</summary>
    Private Function LabelShown(ByVal ActTrn As Transaction, ByVal WrkEnt As Entity) As Boolean
        If Not WrkEnt.Visible Then Return False
        If WrkEnt.LayerId.IsNull Then Return True
        Dim LayRec As LayerTableRecord = TryCast(ActTrn.GetObject(WrkEnt.LayerId, OpenMode.ForRead), LayerTableRecord)
        Return LayRec Is Nothing OrElse Not (LayRec.IsOff OrElse LayRec.IsFrozen)
    End Function
#End Region

End Module
