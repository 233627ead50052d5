' ObjectText collects settings for text drawn along an object and stores them as DSMW_UPDATE
' extended data on a block reference; Text turns those settings into one DBText per character
' placed along a curve. A picked block that already carries DSMW_UPDATE data fills the dialog from
' it and is reused; any other pick gets defaults and a new anonymous block reference at the picked
' point. The order of the extended data values written must match the indexes read back, so both
' sides change together. After writing, the block is handed to AppCommand.ObjectUpdate.
Imports System.Collections.Generic
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Module DrwTxtAlong
    ''' <summary>
    ''' Holds the same values ObjectText stores as extended data; LinPos and TxtRev keep the stored
    ''' integer forms.
    ''' </summary>
    Public Structure TextParameters
        Public DrwStr As String
        Public LinPos As Int16
        Public SpcFac As Single
        Public TxtHgt As Single
        Public TxtSty As ObjectId
        Public TxtRev As Int16
        Public VerOfs As Single
    End Structure
    ''' <summary>
    ''' Runs the whole edit inside one transaction, which is committed even when the dialog is
    ''' cancelled.
    ''' </summary>
    Public Sub ObjectText()
        SetCommandHelp(ActEdt, "")
        Dim AppNam As String = "DrwTxtAlo"
        Dim PrmPos As New PromptEntityOptions(vbCrLf & "DS> Select Existing Text or Linear Object at Start Point:")
        Dim PrmRes As PromptEntityResult = ActEdt.GetEntity(PrmPos)
        If (PrmRes.Status = PromptStatus.OK) = False Then Exit Sub
        Using DlgFrm As New DrwTxtAlongForm
            Using Tr As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BTbRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                ' Maps style names to ids; the style name chosen in the dialog must be one of
                ' these keys, because it is looked up again when the handle is written.
                Dim StyTab As Dictionary(Of String, ObjectId) = StyleDictionary(ActDbs, False)
                For Each Itm As KeyValuePair(Of String, ObjectId) In StyTab
                    DlgFrm.TxtSty.Items.Add(Itm.Key)
                Next
                Dim BlkRef As BlockReference = Nothing
                Dim ObjEnt As Entity = PrmRes.ObjectId.GetObject(OpenMode.ForWrite)
                If TypeOf (ObjEnt) Is BlockReference AndAlso ObjEnt.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing Then
                    ' Index 0 is the application name and index 1 the "TAO" tag, so the settings
                    ' start at index 2, in the order they are written below.
                    Dim BlkDat As Array = ObjEnt.GetXDataForApplication("DSMW_UPDATE").AsArray
                    Dim AppNm As String = CStr(BlkDat(1).Value)
                    DlgFrm.TxtStr.Text = CStr(BlkDat(2).Value)
                    ' LinPos is stored one-based, so a stored 2 selects list entry 1.
                    DlgFrm.LinPos.SelectedIndex = CInt(BlkDat(3).Value - 1)
                    DlgFrm.SpcFac.Value = CDec(BlkDat(4).Value)
                    DlgFrm.TxtHgt.Value = CDec(BlkDat(5).Value)
                    ' The style is stored as a handle and turned back into an ObjectId here.
                    Dim SyeId As ObjectId = ObjMix2Oid(BlkDat(6).Value.ToString)
                    Dim TxtSty As TextStyleTableRecord = SyeId.GetObject(OpenMode.ForRead)
                    DlgFrm.TxtSty.Text = TxtSty.Name
                    DlgFrm.TxtRev.Checked = BlkDat(7).Value
                    DlgFrm.VerOfs.Value = CDec(BlkDat(8).Value)
                Else
                    Dim TxtSty As TextStyleTableRecord = ActDbs.Textstyle.GetObject(OpenMode.ForRead)
                    DlgFrm.TxtStr.Text = ""
                    DlgFrm.LinPos.SelectedIndex = 0
                    DlgFrm.TxtSty.Text = TxtSty.Name
                    DlgFrm.TxtHgt.Value = ActDbs.Textsize
                    DlgFrm.TxtRev.Checked = False
                    ' Spacing and offset scale with text height: height 2.5 gives a spacing factor
                    ' of 0.0625 and an offset of 0.625.
                    DlgFrm.SpcFac.Value = DlgFrm.TxtHgt.Value * 0.025
                    DlgFrm.VerOfs.Value = DlgFrm.TxtHgt.Value * 0.25
                    If Debugger.IsAttached Then DlgFrm.TxtStr.Text = "1600 Pennsylvania Avenue"
                End If
                DlgFrm.ShowDialog()
                If DlgFrm.DialogResult = Windows.Forms.DialogResult.OK Then
                    ' Uses the same test as above, so the block whose data filled the dialog is
                    ' the one updated.
                    If TypeOf (ObjEnt) Is BlockReference AndAlso ObjEnt.GetXDataForApplication("DSMW_UPDATE") IsNot Nothing Then
                        BlkRef = ObjEnt
                    Else
                        ' A new reference is only added to model space when the pick was not an
                        ' existing tagged block.
                        BlkRef = New BlockReference(PrmRes.PickedPoint,
                            BlockAddAnon(ActDbs).ObjectId)
                        BlkRef.SetDatabaseDefaults()
                        BTbRec.AppendEntity(BlkRef)
                        Tr.AddNewlyCreatedDBObject(BlkRef, True)
                    End If
                    ' The application name must be registered before extended data that names it
                    ' can be assigned.
                    RegAppAdd(ActDbs, "DSMW_UPDATE")
                    Dim XdtBlk As New ResultBuffer
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "TAO"))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, DlgFrm.TxtStr.Text))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataInteger16, DlgFrm.LinPos.SelectedIndex + 1))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataReal, DlgFrm.SpcFac.Value))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataReal, DlgFrm.TxtHgt.Value))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataHandle, StyTab.Item(DlgFrm.TxtSty.Text).Handle))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataInteger16, SupExtBoolean.ToInteger(DlgFrm.TxtRev.Checked)))
                    XdtBlk.Add(New TypedValue(DxfCode.ExtendedDataReal, DlgFrm.VerOfs.Value))
                    ' Replaces the block's DSMW_UPDATE data with the full new set of values.
                    BlkRef.XData = XdtBlk
                    AppCommand.ObjectUpdate(BlkRef.ObjectId)
                End If
                Tr.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns new DBText objects that have not been added to any database; the caller must add or
    ''' dispose them.
    ''' </summary>
    Public Function Text(CrvObj As Curve, InsPnt As Point3d, TxtPrm As TextParameters) As List(Of DBText)
        Dim ResDat As New List(Of DBText)
        Dim MaxWid As Double = 0
        Dim ChrWid As New Dictionary(Of String, Single)
        For Ptr As Integer = 0 To TxtPrm.DrwStr.Length - 1
            Dim ChrWdt As Double = 0
            Dim CurStr As String = TxtPrm.DrwStr.Substring(Ptr, 1)
            If CurStr.Equals(" ") = False Then
                Using TxtObj As New DBText
                    TxtObj.TextStyleId = TxtPrm.TxtSty
                    TxtObj.TextString = CurStr
                    TxtObj.Height = TxtPrm.TxtHgt
                    ' With the text at the origin, the right edge of its extents serves as the
                    ' character's width.
                    ChrWdt = Math.Abs(TxtObj.GeometricExtents.MaxPoint.X)
                    MaxWid = Math.Max(MaxWid, ChrWdt)
                    ' Each character is measured, but only its first width is kept.
                    If ChrWid.ContainsKey(CurStr) = False Then _
                        ChrWid.Add(CurStr, CSng(ChrWdt))
                End Using
            End If
        Next
        Dim ChrSiz As Double = 0
        Dim Direct As Double = 0
        Dim BasPnt As Point3d = InsPnt
        ' Placement works in distance along the curve, starting from the insertion point.
        Dim LenPnt As Double = CrvObj.GetDistAtPoint(InsPnt)
        For Ptr As Integer = 0 To TxtPrm.DrwStr.Length - 1
            Dim NxtChr As Boolean = False
            ' Forward text stops past 99% of the 2D length, reversed text below 1%: on a 100-unit
            ' curve, at 99 or at 1.
            If TxtPrm.TxtRev = 0 Then
                NxtChr = (LenPnt > (Length2D(CrvObj) * 0.99))
            ElseIf TxtPrm.TxtRev = 1 Then
                NxtChr = (LenPnt < (Length2D(CrvObj) * 0.01))
            End If
            If NxtChr = True Then Exit For
            BasPnt = CrvObj.GetPointAtDist(LenPnt)
            Direct = DirectionAtPoint(CrvObj, BasPnt, 0.01)
            ' Reversed text turns the direction by 180 so characters read the other way along the
            ' curve.
            If TxtPrm.TxtRev = 1 Then _
                Direct = AzimuthNormal(Direct + 180)
            Dim CurChr As String = TxtPrm.DrwStr.Substring(Ptr, 1)
            If CurChr.Equals(" ") = False Then
                Dim TxtObj As New DBText
                TxtObj.SetDatabaseDefaults()
                ' LinPos 1 puts the baseline at an offset to one side; LinPos 2 puts the top at
                ' the same offset on the other side.
                If TxtPrm.LinPos = 1 Then
                    TxtObj.HorizontalMode = TextHorizontalMode.TextLeft
                    TxtObj.VerticalMode = TextVerticalMode.TextBase
                    TxtObj.Position = PointPolar(BasPnt, Direct + 270, TxtPrm.VerOfs)
                ElseIf TxtPrm.LinPos = 2 Then
                    TxtObj.HorizontalMode = TextHorizontalMode.TextLeft
                    TxtObj.VerticalMode = TextVerticalMode.TextTop
                    TxtObj.AlignmentPoint = PointPolar(BasPnt, Direct + 90, TxtPrm.VerOfs)
                End If
                TxtObj.Rotation = Azimuth2Math(Direct)
                TxtObj.TextString = CurChr
                TxtObj.TextStyleId = TxtPrm.TxtSty
                TxtObj.Height = TxtPrm.TxtHgt
                ResDat.Add(TxtObj)
                ChrSiz = ChrWid.Item(CurChr)
            Else
                ' A space advances by the widest measured character.
                ChrSiz = MaxWid
            End If
            If TxtPrm.TxtRev = 0 Then
                ' Each step adds the character width plus a gap of MaxWid times SpcFac: width 0.8,
                ' MaxWid 1.0 and SpcFac 0.1 advance 0.9.
                LenPnt += ChrSiz + (MaxWid * TxtPrm.SpcFac)
            ElseIf TxtPrm.TxtRev = 1 Then
                LenPnt -= ChrSiz + (MaxWid * TxtPrm.SpcFac)
            End If
        Next
        Return ResDat
    End Function
End Module
