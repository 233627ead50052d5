' Draws a grid of a second coordinate system over the drawing. The user names the alternate system
' and an interval, picks a window in drawing coordinates, and saving draws lines and labels laid
' out in the alternate system and transformed into the drawing's system. CrdPik_Click converts the
' picked window into the alternate system, and BuildGrids converts each grid node back.
' TbrSav_Click keeps the result in an anonymous block with XData, which TbrOpn_Click reads back
' for editing. SysNam_Validated must run before the interval is parsed, because it sets LatLon,
' which decides whether the interval is read as seconds of arc or as plane units. BlkOid, RefOid
' and WinPik carry the edit state between opening, picking and saving, and the settings persist in
' the registry between sessions.
#Region "Imports"

Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

#End Region

''' <summary>
''' Lines, ticks and labels all go into one block definition, so a saved grid is handled and
''' re-edited as a single reference.
''' </summary>
Public Class PrjAltGrid

#Region "Locals"

    ''' <summary>
    ''' XData application name; TbrOpn_Click ignores any block reference that carries none under it,
    ''' and TbrSav_Click registers it before writing.
    ''' </summary>
    Private AidNam As String = "DSCS_ALTGRID"
    ''' <summary>
    ''' Display and label options, edited through the property grid and stored both in the registry
    ''' and in each saved block's XData.
    ''' </summary>
    Private AltSet As New AltSetClass

    ''' <summary>
    ''' Default system used when the registry holds no saved SysNam.
    ''' </summary>
    Private AltSys As String = AppSupport.AppAltSys
    ''' <summary>
    ''' Block definition and reference of the grid being edited. While null, TbrSav_Click creates
    ''' new ones; after an open or a first save they point at existing objects, so the next save
    ''' rebuilds the same block in place.
    ''' </summary>
    Private BlkOid As ObjectId = ObjectId.Null
    Private RefOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Coordinate system code of the drawing, read once when the form is created; the pick and
    ''' build transforms run between it and SysNam.
    ''' </summary>
    Private DwgSys As String = Project.DwgCodeGet

    ''' <summary>
    ''' True for a geographic alternate system; set by SysNam_Validated and read when parsing the
    ''' interval, formatting coordinates and building the grid.
    ''' </summary>
    Private LatLon As Boolean = True
    ''' <summary>
    ''' Registry subkey for the saved settings, also used as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PrjAltGrd"
    ''' <summary>
    ''' Set once a window has been picked or a grid opened; TbrSav_Click refuses to save until then,
    ''' and TbrNew_Click clears it.
    ''' </summary>
    Private WinPik As Boolean = False

    Private IsInit As Boolean = True


#End Region

#Region "Control Events"

    ''' <summary>
    ''' Validates the interval first so IntVal.Tag holds it in alternate-system units; a zero Tag
    ''' means the text did not parse, and no window is requested.
    ''' </summary>
    Private Sub CrdPik_Click(sender As Object, e As System.EventArgs) Handles CrdPik.Click

        Dim SrcPnt As Point3d
        Dim TrgPnt As Point3d
        Dim LowPnt As Point2d
        Dim HghPnt As Point2d

        IntVal_Validating(Nothing, Nothing)

        If IntVal.Tag > 0.0 Then

            ' The form is hidden so the user can pick in the drawing, and it is shown again
            ' whether or not the prompts are cancelled.
            FormHide(ActEdt, Me, False)
            Dim VptPnt As New PromptPointOptions(vbCrLf & "DS> Target Lower Left:")
            Dim StrRes As PromptPointResult = ActEdt.GetPoint(VptPnt)
            If StrRes.Status = PromptStatus.OK Then

                SrcPnt = StrRes.Value

                ' The corner prompt rubber-bands a rectangle from the first point; either diagonal
                ' order works because Extents3d keeps its own minimum and maximum.
                Dim VptCor As New PromptCornerOptions(vbCrLf & "DS> Target Upper Right:", StrRes.Value)
                VptCor.BasePoint = StrRes.Value
                Dim EndRes As PromptPointResult = ActEdt.GetCorner(VptCor)
                If EndRes.Status = PromptStatus.OK Then

                    TrgPnt = EndRes.Value

                    ' Transforms from the drawing system into the alternate one, the reverse
                    ' direction of the transform in BuildGrids.
                    Using PrjTrn As New ProjectX(DwgSys, SysNam.Text)

                        Dim Extent3d As New Extents3d(SrcPnt, SrcPnt)
                        Extent3d.AddPoint(SrcPnt)
                        Extent3d.AddPoint(TrgPnt)

                        ' The extents are converted as a whole, so MinPoint and MaxPoint
                        ' afterwards are alternate-system coordinates; in a geographic system X is
                        ' longitude and Y is latitude.
                        PrjTrn.TransformExtents(Extent3d)

                        ' The lower and upper corners differ only in the sign of the interval
                        ' handed to RoundBy.
                        LowPnt = New Point2d( _
                            RoundBy(Extent3d.MinPoint.X, 0.0 - IntVal.Tag), _
                            RoundBy(Extent3d.MinPoint.Y, 0.0 - IntVal.Tag))
                        HghPnt = New Point2d( _
                            RoundBy(Extent3d.MaxPoint.X, 0.0 + IntVal.Tag), _
                            RoundBy(Extent3d.MaxPoint.Y, 0.0 + IntVal.Tag))

                        ' Eight decimals keep geographic degrees precise: one second of arc is
                        ' about 0.00027778 degrees, which two decimals would lose.
                        Dim DecMsk As String = IIf(LatLon = False, "0.00", "0.00000000")

                        LowEas.Text = Format(LowPnt.X, DecMsk)
                        LowNor.Text = Format(LowPnt.Y, DecMsk)
                        HghEas.Text = Format(HghPnt.X, DecMsk)
                        HghNor.Text = Format(HghPnt.Y, DecMsk)

                    End Using

                    ' Only a completed two-corner pick enables saving; a cancelled prompt leaves
                    ' WinPik as it was.
                    WinPik = True

                End If

            End If

            FormShow(ActEdt, Me, False)

        Else
            MsgBox("Interval Not Set", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Sub

    Private Sub IntVal_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles IntVal.SelectedIndexChanged

        IntVal_Validating(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Recomputes IntVal.Tag from the text on every call, and is also called directly with null
    ''' arguments by the pick, load and open paths. Geographic intervals are typed in seconds,
    ''' optionally with a trailing s, and stored in degrees: 30 becomes 30 / 3600 = 0.00833333.
    ''' Plane intervals stay in system units.
    ''' </summary>
    Private Sub IntVal_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles IntVal.Validating

        ' Reset first, so text that fails IsValid leaves the interval at zero, which CrdPik_Click
        ' treats as not set.
        IntVal.Tag = 0.0

        If IntVal.Text.IsValid Then

            If Not LatLon Then IntVal.Tag = IntVal.Text.ToDouble Else IntVal.Tag = IntVal.Text.Replace("s", "").ToDouble / 3600.0

        End If

        ' Setting each up-down's Increment to the interval lets the spin arrows move a corner by
        ' exactly one grid step.
        LowNor.Increment = IntVal.Tag
        HghNor.Increment = IntVal.Tag
        LowEas.Increment = IntVal.Tag
        HghEas.Increment = IntVal.Tag

    End Sub

    ''' <summary>
    ''' Under a geographic system the right-hand longitude is echoed in a label beside the box; for
    ''' plane systems the label is hidden. The three handlers below do the same for the other
    ''' corners.
    ''' </summary>
    Private Sub HghEas_ValueChanged(sender As Object, e As System.EventArgs) Handles HghEas.ValueChanged

        If LatLon Then LabRgt.Text = FmtLongitude(HghEas.Value, 0)
        LabRgt.Visible = LatLon

    End Sub

    Private Sub HghNor_ValueChanged(sender As Object, e As System.EventArgs) Handles HghNor.ValueChanged

        If LatLon Then LabTop.Text = FmtLatitude(HghNor.Value, 0)
        LabTop.Visible = LatLon

    End Sub

    Private Sub LowEas_ValueChanged(sender As Object, e As System.EventArgs) Handles LowEas.ValueChanged

        If LatLon Then LabLft.Text = FmtLongitude(LowEas.Value, 0)
        LabLft.Visible = LatLon

    End Sub
    Private Sub LowNor_ValueChanged(sender As Object, e As System.EventArgs) Handles LowNor.ValueChanged

        If LatLon Then LabBot.Text = FmtLatitude(LowNor.Value, 0)
        LabBot.Visible = LatLon

    End Sub

    ''' <summary>
    ''' Saves the current system, interval and options under MapWorks; the value names must match
    ''' those read in MainForm_Load and TbrNew_Click. The window corners are not saved.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        RegPutValue("MapWorks", ObjKey, "SysNam", SysNam.Text)
        RegPutValue("MapWorks", ObjKey, "IntVal", IntVal.Text)
        RegPutValue("MapWorks", ObjKey, "CrdLft", AltSet.CrdLft)
        RegPutValue("MapWorks", ObjKey, "CrdRgt", AltSet.CrdRgt)
        RegPutValue("MapWorks", ObjKey, "CrdTop", AltSet.CrdTop)
        RegPutValue("MapWorks", ObjKey, "CrdBot", AltSet.CrdBot)
        RegPutValue("MapWorks", ObjKey, "CrdRot", AltSet.CrdRot)

        RegPutValue("MapWorks", ObjKey, "DrwCol", AltSet.DrwCol)
        RegPutValue("MapWorks", ObjKey, "DrwTic", AltSet.DrwTic)
        RegPutValue("MapWorks", ObjKey, "LayNam", AltSet.LayNam)
        RegPutValue("MapWorks", ObjKey, "LayLok", AltSet.LayLok)
        RegPutValue("MapWorks", ObjKey, "TicSiz", AltSet.TicSiz)
        RegPutValue("MapWorks", ObjKey, "TxtSiz", AltSet.TxtSiz)

    End Sub

    ''' <summary>
    ''' Escape reaches this handler from any child control because MainForm_Load sets KeyPreview.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Restores the last closed session from the registry, falling back to AltSys, an empty
    ''' interval and the listed defaults; tick and text sizes default from the editor's text size,
    ''' with ticks 1.5 times larger.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) Then SetDark(Me)

        SysNam.Text = RegGetValue("MapWorks", ObjKey, "SysNam", AltSys)
        IntVal.Text = RegGetValue("MapWorks", ObjKey, "IntVal", "")

        AltSet.CrdLft = RegGetValue("MapWorks", ObjKey, "CrdLft", True)
        AltSet.CrdRgt = RegGetValue("MapWorks", ObjKey, "CrdRgt", True)
        AltSet.CrdTop = RegGetValue("MapWorks", ObjKey, "CrdTop", True)
        AltSet.CrdBot = RegGetValue("MapWorks", ObjKey, "CrdBot", True)
        AltSet.CrdRot = RegGetValue("MapWorks", ObjKey, "CrdRot", False)

        AltSet.DrwCol = RegGetValue("MapWorks", ObjKey, "DrwCol", 0)
        AltSet.DrwTic = RegGetValue("MapWorks", ObjKey, "DrwTic", False)

        AltSet.LayNam = RegGetValue("MapWorks", ObjKey, "LayNam", "ALTPROJGRIDS")
        AltSet.LayLok = RegGetValue("MapWorks", ObjKey, "LayLok", True)
        AltSet.TicSiz = RegGetValue("MapWorks", ObjKey, "TicSiz", TextSize(ActEdt) * 1.5)
        AltSet.TxtSiz = RegGetValue("MapWorks", ObjKey, "TxtSiz", TextSize(ActEdt))

        ' SysNam_Validated must run before IntVal_Validating because it sets LatLon, which decides
        ' whether the interval is read as seconds or as plane units.
        If SysNam.Text.IsValid Then

            SysNam_Validated(Nothing, Nothing)
            IntVal_Validating(Nothing, Nothing)

        End If

        PrpGrd.SelectedObject = AltSet

        Me.KeyPreview = True
        ' The parsed interval is cleared here; the pick and open paths re-run IntVal_Validating
        ' before they use it.
        IntVal.Tag = 0.0


        ' When the assembly runs from a .bundle folder, the system name can only be changed
        ' through the selector button.
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then SysNam.ReadOnly = True

        ' Null ids make the first save create a new block rather than rewrite an existing one.
        BlkOid = ObjectId.Null
        RefOid = ObjectId.Null

        IsInit = False

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown

        If DarkTheme(ActEdt) Then
            PrpGrd.Focus()
            SendKeys.SendWait("{F4}{Esc}")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the name only when the selector returns a valid alias, then revalidates so the
    ''' description, interval list and LatLon follow the new system.
    ''' </summary>
    Private Sub SrcSel_Click(sender As System.Object, e As System.EventArgs) Handles SysSel.Click

        Dim [Alias] As String = Project.SelectSystem(SysNam.Text)
        If [Alias].IsValid Then

            SysNam.Text = [Alias]
            SysNam_Validated(Nothing, Nothing)

        End If

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As System.EventArgs) Handles ShoHlp.Click

        ActEdt.ShowHelp(ObjKey)

    End Sub

    ''' <summary>
    ''' Accepts an alias or a numeric code; numbers are looked up as EPSG codes and replaced by
    ''' their alias before SystemDetails is queried. When the details are not valid nothing is
    ''' changed, so the previous description and LatLon remain.
    ''' </summary>
    Private Sub SysNam_Validated(sender As Object, e As System.EventArgs) Handles SysNam.Validated

        If SysNam.Text.IsValid Then
            If IsNumeric(SysNam.Text) Then SysNam.Text = Project.FindAliasFromEpsg(CInt(SysNam.Text))

            Dim Details As Project.PrjDatRec = Project.SystemDetails(SysNam.Text)
            If Details.ValRes Then

                SysNam.Text = Details.AutCod
                SysDes.Text = Details.DesStr

                ' The interval choices are rebuilt for the system type: plane values in system
                ' units with whole-number corners, or geographic values in seconds with
                ' eight-decimal corners.
                IntVal.Items.Clear()

                If Details.SysTyp = "P" Then

                    SysTyp.Text = "Projected (Plane)"
                    IntVal.Items.AddRange(New String() {"10.0", "25.0", "50.0", "100.0", "200.0", "500.0", "1000.0"})

                    LowNor.DecimalPlaces = 0
                    HghNor.DecimalPlaces = 0
                    LowEas.DecimalPlaces = 0
                    HghEas.DecimalPlaces = 0

                    SysUni.Text = UnitName(Details.UniVal)

                    LatLon = False

                Else

                    SysTyp.Text = "GeoGraphic (Lat/Long)"
                    IntVal.Items.AddRange(New String() {"5", "10", "15", "20", "30", "60"})

                    LowNor.DecimalPlaces = 8
                    HghNor.DecimalPlaces = 8
                    LowEas.DecimalPlaces = 8
                    HghEas.DecimalPlaces = 8

                    SysUni.Text = "Seconds"

                    LatLon = True

                End If

                ' The description gains the title-cased unit name and, if present, the system
                ' reference after a slash.
                If SysUni.Text.IsValid Then SysDes.Text &= " " & SysUni.Text.ToCase(SupExtStrings.CaseMethod.Title)
                If Details.SysRef.IsValid Then SysDes.Text &= " / " & Details.SysRef

                CrdFrm.Enabled = True

            End If

        Else

            SysDes.Text = ""
            SysTyp.Text = ""
            SysUni.Text = ""

            ' An empty name disables the coordinate frame, so no window can be picked without a
            ' system.
            CrdFrm.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Starts a new grid: reloads the registry defaults and drops the opened block ids and the
    ''' window, so the next save creates a fresh block instead of overwriting the one last opened.
    ''' </summary>
    Private Sub TbrNew_Click(sender As System.Object, e As System.EventArgs) Handles TbrNew.Click

        SysNam.Text = RegGetValue("MapWorks", ObjKey, "SysNam", AltSys)
        IntVal.Text = RegGetValue("MapWorks", ObjKey, "IntVal", "")

        AltSet.CrdLft = RegGetValue("MapWorks", ObjKey, "CrdLft", True)
        AltSet.CrdRgt = RegGetValue("MapWorks", ObjKey, "CrdRgt", True)
        AltSet.CrdTop = RegGetValue("MapWorks", ObjKey, "CrdTop", True)
        AltSet.CrdBot = RegGetValue("MapWorks", ObjKey, "CrdBot", True)
        AltSet.CrdRot = RegGetValue("MapWorks", ObjKey, "CrdRot", False)

        AltSet.DrwCol = RegGetValue("MapWorks", ObjKey, "DrwCol", 0)
        AltSet.DrwTic = RegGetValue("MapWorks", ObjKey, "DrwTic", False)

        AltSet.LayNam = RegGetValue("MapWorks", ObjKey, "LayNam", "ALTPROJGRIDS")
        AltSet.LayLok = RegGetValue("MapWorks", ObjKey, "LayLok", True)
        AltSet.TicSiz = RegGetValue("MapWorks", ObjKey, "TicSiz", TextSize(ActEdt) * 1.5)
        AltSet.TxtSiz = RegGetValue("MapWorks", ObjKey, "TxtSiz", TextSize(ActEdt))

        IntVal.Tag = 0.0
        WinPik = False
        BlkOid = ObjectId.Null
        RefOid = ObjectId.Null

    End Sub

    ''' <summary>
    ''' Loads an existing grid for editing by reading back the XData written by TbrSav_Click, by
    ''' position in the same order.
    ''' </summary>
    Private Sub TbrOpn_Click(sender As Object, e As System.EventArgs) Handles TbrOpn.Click

        Dim BlkRef As BlockReference
        Dim XDatArr As Array

        FormHide(ActEdt, Me, False)

        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Select Alternate Grid:")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Grids live on a layer that TbrSav_Click may lock, so selection on locked layers must be
        ' allowed; only block references are accepted.
        EntOpt.AllowObjectOnLockedLayer = True
        EntOpt.AddAllowedClass(GetType(BlockReference), True)

        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then

            Using MgrTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                ' Opened with the force-open flag so a reference on a locked layer can still be
                ' read.
                Dim TrgEnt As Entity = EntRes.ObjectId.GetObject(OpenMode.ForWrite, False, True)
                If TrgEnt.GetXDataForApplication(AidNam) IsNot Nothing Then

                    BlkRef = CType(TrgEnt, BlockReference)

                    ' Positional layout: 0 application name, 1 format string, 2 system, 3 to 6
                    ' corner texts as low north, low east, high north and high east, 7 interval
                    ' text, 8 to 12 the four label flags and rotation, 13 colour, 14 tick flag, 15
                    ' layer, 16 lock, 17 tick size, 18 text size.
                    XDatArr = BlkRef.GetXDataForApplication(AidNam).AsArray
                    If XDatArr.Length > 0 Then

                        SysNam.Text = CStr(DirectCast(XDatArr(2), TypedValue).Value)
                        ' The system is validated before the corners are filled, so LatLon,
                        ' decimal places and the interval list match the stored system.
                        SysNam_Validated(Nothing, Nothing)

                        LowNor.Text = CStr(DirectCast(XDatArr(3), TypedValue).Value)
                        LowEas.Text = CStr(DirectCast(XDatArr(4), TypedValue).Value)
                        HghNor.Text = CStr(DirectCast(XDatArr(5), TypedValue).Value)
                        HghEas.Text = CStr(DirectCast(XDatArr(6), TypedValue).Value)
                        IntVal.Text = CStr(DirectCast(XDatArr(7), TypedValue).Value)

                        AltSet.CrdLft = CBool(DirectCast(XDatArr(8), TypedValue).Value)
                        AltSet.CrdRgt = CBool(DirectCast(XDatArr(9), TypedValue).Value)
                        AltSet.CrdTop = CBool(DirectCast(XDatArr(10), TypedValue).Value)
                        AltSet.CrdBot = CBool(DirectCast(XDatArr(11), TypedValue).Value)
                        AltSet.CrdRot = CBool(DirectCast(XDatArr(12), TypedValue).Value)

                        AltSet.DrwCol = CInt(DirectCast(XDatArr(13), TypedValue).Value)
                        AltSet.DrwTic = CBool(DirectCast(XDatArr(14), TypedValue).Value)

                        AltSet.LayNam = CStr(DirectCast(XDatArr(15), TypedValue).Value)
                        AltSet.LayLok = CBool(DirectCast(XDatArr(16), TypedValue).Value)
                        AltSet.TicSiz = CDbl(DirectCast(XDatArr(17), TypedValue).Value)
                        AltSet.TxtSiz = CDbl(DirectCast(XDatArr(18), TypedValue).Value)

                        ' Parses the restored interval last, once LatLon reflects the stored
                        ' system, so Tag is in the right units.
                        IntVal_Validating(Nothing, Nothing)

                        ' Keeping both ids makes the next save empty and refill this definition
                        ' and reuse this reference, rather than adding a new grid.
                        BlkOid = BlkRef.BlockTableRecord
                        RefOid = BlkRef.ObjectId
                        WinPik = True

                        EchoString(ActEdt, vbLf & "DS> Block (" & BlkRef.Name & ") Opened.", True)

                    End If

                End If

                ' Committed even when the entity lacked the XData; nothing was changed in that
                ' case.
                MgrTrn.Commit()
            End Using

        End If

        FormShow(ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Requires both a system and a picked or opened window. The corners are read back from the
    ''' boxes' text in alternate-system coordinates, with easting or longitude as X.
    ''' </summary>
    Private Sub TbrSav_Click(sender As System.Object, e As System.EventArgs) Handles TbrSav.Click

        Dim LlcPnt As Point3d
        Dim UrcPnt As Point3d

        Dim XDatBuf As ResultBuffer

        If SysNam.Text.IsValid Then

            If WinPik Then

                LlcPnt = New Point3d(LowEas.Text.ToDouble, LowNor.Text.ToDouble, 0.0)
                UrcPnt = New Point3d(HghEas.Text.ToDouble, HghNor.Text.ToDouble, 0.0)

                Using MgrTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    ' The grid layer is created if needed, and its lock state is set from the
                    ' options on every save.
                    Dim PrjLay As ObjectId = LayerAdd(ActDbs, AltSet.LayNam, -1)
                    CType(PrjLay.GetObject(OpenMode.ForWrite), LayerTableRecord).IsLocked = AltSet.LayLok

                    Dim BlkDef As BlockTableRecord = Nothing
                    ' New grids get an anonymous block; an existing one is emptied so BuildGrids
                    ' redraws into the same definition and every reference to it updates.
                    If BlkOid.IsNull Then

                        BlkOid = BlockAddAnon(ActDbs).ObjectId
                        BlkDef = CType(BlkOid.GetObject(OpenMode.ForWrite, False, True), BlockTableRecord)

                    Else

                        BlkDef = CType(BlkOid.GetObject(OpenMode.ForWrite, False, True), BlockTableRecord)
                        EmptyContents(BlkDef, Nothing)

                    End If

                    BuildGrids(BlkDef, LlcPnt, UrcPnt, CDbl(IntVal.Tag))

                    Dim BlkRef As BlockReference = Nothing
                    If RefOid.IsNull Then

                        ' The reference sits at the origin with default settings because
                        ' BuildGrids already places its contents at drawing coordinates.
                        BlkRef = New BlockReference(New Point3d, BlkOid)
                        BlkRef.SetDatabaseDefaults()
                        BlkRef.LayerId = LayerAdd(ActDbs, AltSet.LayNam, -1)

                        CurSpc.AppendEntity(BlkRef)
                        MgrTrn.AddNewlyCreatedDBObject(BlkRef, True)
                        RefOid = BlkRef.ObjectId

                    Else

                        BlkRef = CType(RefOid.GetObject(OpenMode.ForWrite, False, True), BlockReference)

                    End If

                    ' The application must be registered in the drawing before XData under its
                    ' name can be attached.
                    RegAppAdd(ActDbs, AidNam)

                    ' Written in the order TbrOpn_Click reads by index; booleans are stored as
                    ' 16-bit integers, which CBool turns back into flags. Adding or moving an item
                    ' shifts every later index on both sides.
                    XDatBuf = New ResultBuffer
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AidNam))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "1.0"))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, SysNam.Text))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, LowNor.Text))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, LowEas.Text))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, HghNor.Text))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, HghEas.Text))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, IntVal.Text))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdLft.ToInteger))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdRgt.ToInteger))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdTop.ToInteger))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdBot.ToInteger))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdRot.ToInteger))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.DrwCol))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.DrwTic.ToInteger))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, AltSet.LayNam))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.LayLok.ToInteger))

                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, AltSet.TicSiz))
                    XDatBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, AltSet.TxtSiz))

                    BlkRef.XData = XDatBuf

                    MgrTrn.Commit()

                    EchoString(ActEdt, vbLf & "DS> Block (" & BlkRef.Name & ") Saved.", True)

                End Using

                ' Regenerates the display so references to a rebuilt definition show its new
                ' contents.
                ActEdt.Regen()

            Else
                MsgBox("No Coordinate Window Picked", MsgBoxStyle.Exclamation, Me.Text)
            End If

        Else

            MsgBox("No Alternate System Assigned", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

#End Region

#Region "Grid Builder"

    ''' <summary>
    ''' Builds one row per northing or latitude and one column per easting or longitude. Each node
    ''' is transformed from the alternate system into the drawing's, so lines that are straight in
    ''' the alternate system may bend in the drawing. Corners may arrive in any order because of the
    ''' Min and Max below; GrdInt is in alternate-system units, which are degrees when LatLon is
    ''' set.
    ''' </summary>
    Sub BuildGrids(ByRef BlkDef As BlockTableRecord, LlcPnt As Point3d, UrcPnt As Point3d, GrdInt As Double)

        Dim PrjPnt As Point3d
        Dim PrjLft As Point3d
        Dim PrjRgt As Point3d

        Dim TxtVal As String = ""

        Dim LowNor As Double = Math.Min(LlcPnt.Y, UrcPnt.Y)
        Dim LowEas As Double = Math.Min(LlcPnt.X, UrcPnt.X)

        Dim HghNor As Double = Math.Max(LlcPnt.Y, UrcPnt.Y)
        Dim HghEas As Double = Math.Max(LlcPnt.X, UrcPnt.X)

        ' Geographic bounds are snapped to whole multiples of 5 seconds of arc (5 / 3600 =
        ' 0.00138889 degrees), and the interval to at least one such step. A 30 second interval,
        ' 0.00833333 degrees, gives 6 steps and stays 30 seconds; a typed 7 seconds gives 1.4,
        ' which CInt rounds to 1, so 5 seconds.
        If LatLon Then

            Dim MinVal As Double = 0.001388888888888889

            ' CInt rounds to the nearest whole step, so a bound may move up or down by up to 2.5
            ' seconds; for example 51.501 degrees is 37080.72 steps, rounded to 37081, giving
            ' 51.50138889.
            LowNor = CInt(LowNor / MinVal) * MinVal
            LowEas = CInt(LowEas / MinVal) * MinVal

            HghNor = CInt(HghNor / MinVal) * MinVal
            HghEas = CInt(HghEas / MinVal) * MinVal

            GrdInt = Math.Max(CInt(GrdInt / MinVal), 1) * MinVal

        End If

        Dim LstNor As New List(Of Double)
        ' Stepping a Double can stop short of the upper bound. For example, 1000 to 1250 by 100
        ' gives 1000, 1100 and 1200 only, so HghNor is passed to CheckAdd afterwards. Summed
        ' degree steps may land a rounding short of it instead: that step is dropped for it, or
        ' the last row would be drawn twice.
        For Interval As Double = LowNor To HghNor Step GrdInt
            LstNor.Add(Interval)
        Next
        ' The tolerance is a thousandth of the interval: with a 100 unit interval, a last value
        ' within 0.1 of HghNor is dropped.
        If HghNor - LstNor(LstNor.Count - 1) < GrdInt / 1000.0 Then LstNor.RemoveAt(LstNor.Count - 1)
        CheckAdd(LstNor, HghNor)

        Dim LstEas As New List(Of Double)
        For Interval As Double = LowEas To HghEas Step GrdInt
            LstEas.Add(Interval)
        Next
        ' Eastings or longitudes get the same stepping and end handling as the rows.
        If HghEas - LstEas(LstEas.Count - 1) < GrdInt / 1000.0 Then LstEas.RemoveAt(LstEas.Count - 1)
        CheckAdd(LstEas, HghEas)

        ' Transforms from the alternate system into the drawing's, the reverse of the pick in
        ' CrdPik_Click.
        Using PrjSys As New ProjectX(SysNam.Text, DwgSys)

            For Each TrgNor As Double In LstNor

                Dim GrdPnts As New List(Of Point3d)
                ' The row label is the formatted latitude, or the northing with group separators
                ' and no decimals, such as 1,250,000 in a culture that uses commas.
                TxtVal = IIf(LatLon, FmtLatitude(TrgNor, 0), TrgNor.ToString("N0"))

                For Each TrgEas As Double In LstEas

                    PrjPnt = New Point3d(TrgEas, TrgNor, 0.0)
                    PrjSys.TransformPoint(PrjPnt)
                    GrdPnts.Add(PrjPnt)

                Next

                ' In tick mode only interior rows become ticks; the first and last rows are still
                ' drawn as full polylines, framing the grid. Each node gets a segment built with
                ' West and East by TicSiz, only inward at the row's ends, then rotated about the
                ' node to the angle of the chord from the row's first to its last point.
                If AltSet.DrwTic And TrgNor > LowNor And TrgNor < HghNor Then

                    Dim Cnt As Integer = 0
                    Dim Rot As Double = AngleMath(GrdPnts(0), GrdPnts(GrdPnts.Count - 1))

                    For Each TicPnt In GrdPnts

                        If Cnt = 0 Then
                            PrjLft = TicPnt
                            PrjRgt = East(TicPnt, AltSet.TicSiz)

                        ElseIf Cnt = GrdPnts.Count - 1 Then

                            PrjLft = West(TicPnt, AltSet.TicSiz)
                            PrjRgt = TicPnt

                        Else

                            PrjLft = West(TicPnt, AltSet.TicSiz)
                            PrjRgt = East(TicPnt, AltSet.TicSiz)

                        End If

                        Dim LinOid As ObjectId = AddLine(BlkDef, PrjLft, PrjRgt)
                        With CType(LinOid.GetObject(OpenMode.ForWrite), Line)
                            .TransformBy(Matrix3d.Rotation(Rot, Vector3d.ZAxis, TicPnt))
                            ' Every entity gets DrwCol; the default of 0 is ByBlock, so the parts
                            ' take the colour of the reference.
                            .ColorIndex = AltSet.DrwCol
                        End With

                        Cnt += 1

                    Next

                Else
                    ' Otherwise the row is one lightweight polyline through all of its transformed
                    ' nodes.
                    AddLwPolyline(BlkDef, GrdPnts, Nothing).ColorIndex = AltSet.DrwCol
                End If

                ' Left and right labels get a leader of TxtSiz from the row's end node, then MText
                ' at twice TxtSiz. The left text is right-attached so it ends near the leader, and
                ' the right text is left-attached.
                If AltSet.CrdLft Then

                    Dim LftOid As ObjectId = AddLine(BlkDef, GrdPnts(0), West(GrdPnts(0), AltSet.TxtSiz))
                    CType(LftOid.GetObject(OpenMode.ForWrite), Line).ColorIndex = AltSet.DrwCol

                    Dim LblOid As ObjectId = AddMtext(BlkDef, West(GrdPnts(0), AltSet.TxtSiz * 2.0), 0.0, AttachmentPoint.MiddleRight, TxtVal)
                    With CType(LblOid.GetObject(OpenMode.ForWrite), MText)
                        .ColorIndex = AltSet.DrwCol
                        .TextHeight = AltSet.TxtSiz
                    End With

                End If

                If AltSet.CrdRgt Then

                    Dim RgtOid As ObjectId = AddLine(BlkDef, GrdPnts(GrdPnts.Count - 1), East(GrdPnts(GrdPnts.Count - 1), AltSet.TxtSiz))
                    CType(RgtOid.GetObject(OpenMode.ForWrite), Line).ColorIndex = AltSet.DrwCol

                    Dim LblOid As ObjectId = AddMtext(BlkDef, East(GrdPnts(GrdPnts.Count - 1), AltSet.TxtSiz * 2.0), 0.0, AttachmentPoint.MiddleLeft, TxtVal)
                    With CType(LblOid.GetObject(OpenMode.ForWrite), MText)
                        .ColorIndex = AltSet.DrwCol
                        .TextHeight = AltSet.TxtSiz
                    End With

                End If

            Next

            ' Columns repeat the row logic with nodes ordered from lowest to highest northing, so
            ' index 0 is the bottom end and the last index is the top.
            For Each TrgEas As Double In LstEas

                Dim GrdPnts As New List(Of Point3d)
                TxtVal = IIf(LatLon, FmtLongitude(TrgEas, 0), TrgEas.ToString("N0"))

                For Each TrgNor As Double In LstNor

                    PrjPnt = New Point3d(TrgEas, TrgNor, 0.0)
                    PrjSys.TransformPoint(PrjPnt)
                    GrdPnts.Add(PrjPnt)

                Next

                ' Ticks use the same horizontal segment as rows, rotated to the column's chord
                ' angle, so they lie along the column.
                If AltSet.DrwTic And TrgEas > LowEas And TrgEas < HghEas Then

                    Dim Cnt As Integer = 0
                    Dim Rot As Double = AngleMath(GrdPnts(0), GrdPnts(GrdPnts.Count - 1))

                    For Each TicPnt In GrdPnts

                        If Cnt = 0 Then
                            PrjLft = TicPnt
                            PrjRgt = East(TicPnt, AltSet.TicSiz)

                        ElseIf Cnt = GrdPnts.Count - 1 Then

                            PrjLft = West(TicPnt, AltSet.TicSiz)
                            PrjRgt = TicPnt

                        Else

                            PrjLft = West(TicPnt, AltSet.TicSiz)
                            PrjRgt = East(TicPnt, AltSet.TicSiz)

                        End If

                        Dim LinOid As ObjectId = AddLine(BlkDef, PrjLft, PrjRgt)
                        With CType(LinOid.GetObject(OpenMode.ForWrite), Line)
                            .TransformBy(Matrix3d.Rotation(Rot, Vector3d.ZAxis, TicPnt))
                            .ColorIndex = AltSet.DrwCol
                        End With

                        Cnt += 1

                    Next

                Else
                    AddLwPolyline(BlkDef, GrdPnts, Nothing).ColorIndex = AltSet.DrwCol
                End If

                ' Bottom and top labels sit below and above the column ends. With CrdRot the text
                ' turns a quarter turn and attaches at middle right below or middle left above, so
                ' it reads away from the grid.
                If AltSet.CrdBot Then

                    Dim BotOid As ObjectId = AddLine(BlkDef, GrdPnts(0), South(GrdPnts(0), AltSet.TxtSiz))
                    CType(BotOid.GetObject(OpenMode.ForWrite), Line).ColorIndex = AltSet.DrwCol

                    Dim TxtOid As ObjectId
                    Dim TxtHnd As MText = Nothing

                    If Not AltSet.CrdRot Then

                        TxtOid = AddMtext(BlkDef, South(GrdPnts(0), AltSet.TxtSiz * 2.0), 0.0, AttachmentPoint.TopCenter, TxtVal)
                        TxtHnd = CType(TxtOid.GetObject(OpenMode.ForWrite), MText)

                    Else

                        TxtOid = AddMtext(BlkDef, South(GrdPnts(0), AltSet.TxtSiz * 2.0), DivideBy(Math.PI, 2.0), AttachmentPoint.MiddleRight, TxtVal)
                        TxtHnd = CType(TxtOid.GetObject(OpenMode.ForWrite), MText)

                    End If

                    TxtHnd.ColorIndex = AltSet.DrwCol
                    TxtHnd.TextHeight = AltSet.TxtSiz

                End If

                If AltSet.CrdTop Then

                    Dim TopOid As ObjectId = AddLine(BlkDef, GrdPnts(GrdPnts.Count - 1), North(GrdPnts(GrdPnts.Count - 1), AltSet.TxtSiz))
                    CType(TopOid.GetObject(OpenMode.ForWrite), Line).ColorIndex = AltSet.DrwCol

                    Dim TxtOid As ObjectId
                    Dim TxtHnd As MText = Nothing

                    If Not AltSet.CrdRot Then

                        TxtOid = AddMtext(BlkDef, North(GrdPnts(GrdPnts.Count - 1), AltSet.TxtSiz * 2.0), 0.0, AttachmentPoint.BottomCenter, TxtVal)
                        TxtHnd = CType(TxtOid.GetObject(OpenMode.ForWrite), MText)

                    Else

                        TxtOid = AddMtext(BlkDef, North(GrdPnts(GrdPnts.Count - 1), AltSet.TxtSiz * 2.0), DivideBy(Math.PI, 2.0), AttachmentPoint.MiddleLeft, TxtVal)
                        TxtHnd = CType(TxtOid.GetObject(OpenMode.ForWrite), MText)

                    End If

                    TxtHnd.ColorIndex = AltSet.DrwCol
                    TxtHnd.TextHeight = AltSet.TxtSiz

                End If

            Next

        End Using

    End Sub

#End Region

End Class
