' Runs a modeless form that reads NMEA position sentences from a serial GPS port and shows the
' converted drawing position in the active drawing. A one-second timer (GpsTim) parses each GPGGA
' sentence, sets CurPnt, redraws a dot, and can append to a recorded track, report station and
' offset on an alignment, and compare elevation against chosen surfaces. A second timer (GuiTim)
' turns CurPnt and a picked target into direction and distance, optionally spoken aloud. A third
' timer (MasTim) refreshes the fix status text and stops tracking when the command's form is
' hidden. Settings are read from the registry on load and written back when the window handle is
' destroyed.
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class PrjGpsTrack

#Region " Declarations "

    ''' <summary>
    ''' Drawing system code from Project.DwgCodeGet, refreshed on each document change; GPS tracking
    ''' will not start while it is not valid.
    ''' </summary>
    Dim DwgSys As String = ""
    ''' <summary>
    ''' Position seen on the previous guidance tick, used as the back point when turn direction is
    ''' spoken.
    ''' </summary>
    Dim LstPnt As New Point3d()
    ''' <summary>
    ''' Latest converted GPS position; reset to an empty point when tracking stops, so the marker
    ''' and guidance checks fail until the next fix.
    ''' </summary>
    Dim CurPnt As New Point3d()
    ''' <summary>
    ''' Set on load; the warning panel collapses once 15 seconds have passed since this time.
    ''' </summary>
    Dim FrmOpn As Date = Now
    Dim LstTim As Date = Now
    ''' <summary>
    ''' Satellite count from the last parsed GPGGA sentence; WasUpd tells MasTim that this and
    ''' LstTim hold a fresh fix to display.
    ''' </summary>
    Dim LstSat As Integer = 0
    Dim WasUpd As Boolean = False
    ''' <summary>
    ''' Guidance target picked in the drawing; guidance cannot start until it is a valid point.
    ''' </summary>
    Dim GuiTar As New Point3d()

    ''' <summary>
    ''' Recording flag: while True, each fix that moves the dot is appended to TrkLst, and
    ''' TrkEnd_Click turns the list into a 3D polyline.
    ''' </summary>
    Dim TrkAct As Boolean = False
    Dim TrkLst As New List(Of Point3d)
    ''' <summary>
    ''' Alignment used for station and offset; it is replaced only when a list entry is chosen or a
    ''' picked entity gives a valid HorOid.
    ''' </summary>
    Dim AliInf As New Alignments.AlignInfo()
    ''' <summary>
    ''' Registry subkey for the saved settings, also used as the help topic key.
    ''' </summary>
    Dim ObjKey As String = "PrjGpsTrk"

#End Region

#Region " Alignments "

    ''' <summary>
    ''' Reloads AliInf by the name chosen in the list, inside a transaction.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AliLst.SelectedIndexChanged
        Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Lets the user pick an alignment entity; the result is kept, and its name and station range
    ''' are echoed, only when GetInfo returns a valid HorOid.
    ''' </summary>
    Private Sub AliPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliPik.Click
        Dim Opt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        Dim Per As PromptEntityResult
        Opt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Per = ActEdt.GetEntity(Opt)
        If Per.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim AliOid As ObjectId
            AliOid = Per.ObjectId
            Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim PikInf As Alignments.AlignInfo = Alignments.GetInfo(AliOid)
                If PikInf.HorOid.IsValid Then
                    AliInf = PikInf
                    AliLst.Text = AliInf.AliNam
                    EchoString(ActEdt, "DS> Alignment: " & AliInf.AliNam & " (" & AliInf.BegSta.ToString("0.00") & " > " & AliInf.EndSta.ToString("0.00") & ")", True)
                End If
            End Using
        End If
    End Sub

    Private Sub AliTog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliTog.CheckedChanged
        AliFrm.Visible = AliTog.Checked
    End Sub

#End Region

#Region " Communication "

    ''' <summary>
    ''' The start button stays disabled until a port entry is chosen.
    ''' </summary>
    Private Sub ComLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComLst.SelectedIndexChanged
        If ComLst.SelectedIndex > -1 Then
            GpsAct.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' GpsAct.Tag holds the state: 0 means stopped and 1 means tracking, and it is set in the same
    ''' branch as GpsTim.Enabled, so a call while the timer runs always takes the stop branch.
    ''' </summary>
    Private Sub GpsAct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GpsAct.Click
        If GpsAct.Tag = 0 Then
            If SupExtStrings.IsValid(DwgSys) Then
                Me.Cursor = Cursors.WaitCursor : DoEvents()
                Try
                    ' The port is closed first so that a new port name and baud rate can be
                    ' assigned before it is opened again.
                    GpsSer.Close()
                    GpsSer.PortName = ComLst.Text
                    GpsSer.BaudRate = SupExtStrings.ToInteger(BauRat.Text)
                    GpsSer.Open()
                    GpsAct.Image = ImgLst.Images("StopBlack")
                    TooTip.SetToolTip(GpsAct, "Stop GPS Tracking")
                    GpsTim.Enabled = True
                    GpsAct.Tag = 1
                Catch ex As Exception
                    MessageBox.Show(ex.Message, ComLst.Text)
                End Try
                Me.Cursor = Cursors.Default : DoEvents()
            Else
                MsgBox("Current Drawing System Not Assigned!")
            End If
        Else
            GpsAct.Image = ImgLst.Images("PlayBlack")
            TooTip.SetToolTip(GpsAct, "Start GPS Tracking")
            GpsTim.Enabled = False
            ' Clearing CurPnt and the drawn dot makes the marker button and guidance do nothing
            ' until a new fix arrives.
            CurPnt = New Point3d()
            DrawClear(ActEdt)
            GpsAct.Tag = 0
            GpsSer.Close()
        End If
    End Sub

#End Region

#Region " Config "

    ''' <summary>
    ''' Runs when another document becomes current and once on load: it locks the document, reads
    ''' the drawing system code, and rebuilds the alignment list and the surface grid for that
    ''' drawing.
    ''' </summary>
    Private Sub DocActivated(sender As Object, e As Bricscad.ApplicationServices.DocumentCollectionEventArgs)
        Using TR As Transaction = ActDbs.TransactionManager.StartTransaction, DL As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
            DwgSys = Project.DwgCodeGet

            AliLst.Items.Clear()
            AliSta.Text = ""
            AliOfs.Text = ""
            Dim AliNms As List(Of String) = Alignments.GetList
            For Each AliStr As String In AliNms
                Me.AliLst.Items.Add(AliStr)
            Next

            SurGrd.Rows.Clear()
            Dim SurKey As List(Of String) = KeyList(Surfaces.GetNameDict())
            For Each SurStr As String In SurKey
                ' Each surface row starts with its update box checked and a surface elevation and
                ' difference of zero; GpsTim_Tick fills in the last two columns.
                SurGrd.Rows.Add(True, SurStr, 0.0#, 0.0#)
            Next
            SurGrd.CurrentCell = Nothing

            TR.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' A change to any system variable whose name ends in USERS5 reloads the same per-drawing data
    ''' as a document switch.
    ''' </summary>
    Private Sub SysVarChanged(sender As Object, e As Bricscad.ApplicationServices.SystemVariableChangedEventArgs)
        If e.Name.ToUpper().EndsWith("USERS5") Then
            DocActivated(Nothing, Nothing)
            EchoString(ActEdt, "DS> Detected Active Drawing System Change!", True)
        End If
    End Sub

    ''' <summary>
    ''' Saves every user setting under ObjKey, then stops the GPS timer and closes the port so no
    ''' tick runs after the form is gone.
    ''' </summary>
    Private Sub MainForm_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.HandleDestroyed
        RegPutValue("MapWorks", ObjKey, "BauRat", BauRat.Text)
        RegPutValue("MapWorks", ObjKey, "ComPrt", ComLst.Text)
        RegPutValue("MapWorks", ObjKey, "DotSiz", DotSiz.Text)
        RegPutValue("MapWorks", ObjKey, "GuiTog", GuiTog.Checked)
        RegPutValue("MapWorks", ObjKey, "GuiUpd", GuiUpd.Text)
        RegPutValue("MapWorks", ObjKey, "MrkTog", MrkTog.Checked)
        RegPutValue("MapWorks", ObjKey, "SpkTog", SpkTog.Checked)
        RegPutValue("MapWorks", ObjKey, "AliTog", AliTog.Checked)
        RegPutValue("MapWorks", ObjKey, "SurTog", SurTog.Checked)
        RegPutValue("MapWorks", ObjKey, "TrkTog", TrkTog.Checked)

        GpsTim.Enabled = False
        GpsSer.Close()
    End Sub

    ''' <summary>
    ''' On load the form hooks document switches, fills the data for the current drawing, and lists
    ''' the serial ports. It then restores settings with defaults of 4800 baud, dot size 10, a
    ''' 5-second guidance update and speech on, and shows only the panels whose toggles are on.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        AddHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        DocActivated(Nothing, Nothing)

        For Each Port As String In IO.Ports.SerialPort.GetPortNames()
            ComLst.Items.Add(Port)
        Next
        BauRat.Text = RegGetValue("MapWorks", ObjKey, "BauRat", "4800")
        ComLst.Text = RegGetValue("MapWorks", ObjKey, "ComPrt", "")
        DotSiz.Text = RegGetValue("MapWorks", ObjKey, "DotSiz", "10")
        GuiTog.Checked = RegGetValue("MapWorks", ObjKey, "GuiTog", False)
        GuiUpd.Text = RegGetValue("MapWorks", ObjKey, "GuiUpd", "5")
        MrkTog.Checked = RegGetValue("MapWorks", ObjKey, "MrkTog", False)
        SpkTog.Checked = RegGetValue("MapWorks", ObjKey, "SpkTog", True)
        AliTog.Checked = RegGetValue("MapWorks", ObjKey, "AliTog", False)
        SurTog.Checked = RegGetValue("MapWorks", ObjKey, "SurTog", False)
        TrkTog.Checked = RegGetValue("MapWorks", ObjKey, "TrkTog", False)
        GuiFrm.Visible = GuiTog.Checked
        MrkFrm.Visible = MrkTog.Checked
        AliFrm.Visible = AliTog.Checked
        SurFrm.Visible = SurTog.Checked
        TrkFrm.Visible = TrkTog.Checked

        ' Serial input is polled once per second; each tick reads whatever has been buffered since
        ' the last one.
        GpsTim.Interval = 1000
        FrmOpn = Now
    End Sub

    ''' <summary>
    ''' Housekeeping timer: shows the fix status once per new fix, collapses the warning panel after
    ''' 15 seconds, and stops tracking if the command's form has been hidden.
    ''' </summary>
    Private Sub MasTim_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MasTim.Tick
        If WasUpd = True Then
            ' For example, 8 satellites with the last fix 1.2 seconds ago gives "8 Satellites, 1.2
            ' Seconds"; WasUpd is cleared so the text is not rewritten until another fix.
            UpdInf.Text = LstSat.ToString & " Satellites, " & Now.Subtract(LstTim).TotalSeconds.ToString("0.0") & " Seconds"
            WasUpd = False
        End If

        If WrnFrm.Visible Then
            If Now.Subtract(FrmOpn).TotalSeconds > 15 Then
                ' Shrinks the panel by 5 pixels per step, with DoEvents letting it repaint so the
                ' close is animated.
                For I As Integer = WrnFrm.Height To 0 Step -5
                    WrnFrm.Height = I
                    DoEvents()
                Next
                WrnFrm.Visible = False
            End If
        End If

        ' GpsAct_Click is called while GpsTim is enabled, so it takes its stop branch and closes
        ' the port.
        If AppCommand.GpsTrk.Visible = False AndAlso GpsTim.Enabled = True Then
            GpsAct_Click(Nothing, Nothing)
            DrawClear(ActEdt)
        End If
    End Sub

#End Region

#Region " Guidance "

    ''' <summary>
    ''' Guidance needs a picked target; the button toggles GuiTim and its play/stop image together.
    ''' </summary>
    Private Sub GuiBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GuiBtn.Click
        If GuiTim.Enabled = False Then
            If SupExtPoint3d.IsValid(GuiTar) Then
                GuiBtn.Image = ImgLst.Images("StopBlack")
                TooTip.SetToolTip(GuiBtn, "Stop Guidance")
                GuiTim.Enabled = True
            Else
                MsgBox("No Target Picked")
            End If
        Else
            GuiBtn.Image = ImgLst.Images("PlayBlack")
            TooTip.SetToolTip(GuiBtn, "Start Guidance")
            GuiTim.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The form is disabled and the drawing window activated so that the point prompt gets input;
    ''' the form is enabled again whatever the prompt returns.
    ''' </summary>
    Private Sub GuiPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GuiPik.Click
        Me.Enabled = False
        AppActivate(Caption(ActEdt))
        Dim Opt As New PromptPointOptions(vbCrLf & "DS> Pick Target Point: ")
        Dim Per As PromptPointResult
        Per = ActEdt.GetPoint(Opt)
        If Per.Status = Bricscad.EditorInput.PromptStatus.OK Then
            GuiTar = Per.Value
            ' A triangle of size 10 marks the picked target in the drawing.
            DrawTriangle(ActEdt, Per.Value, 10)
            ActEdt.WriteMessage(GuiTar.ToString & vbCrLf)
        End If
        Me.Enabled = True
    End Sub

    ''' <summary>
    ''' Each tick compares the current fix with the target, using the fix from the previous tick as
    ''' the back point, then stores the current fix for the next tick.
    ''' </summary>
    Private Sub GuiTim_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GuiTim.Tick
        DirDistUpdate(CurPnt, GuiTar, LstPnt, SpkTog.Checked)
        LstPnt = CurPnt
    End Sub

    Private Sub GuiTog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GuiTog.CheckedChanged
        GuiFrm.Visible = GuiTog.Checked
        ' Hiding the guidance panel also stops guidance, so nothing is spoken or updated for a
        ' panel that is not shown.
        If GuiTim.Enabled = True And GuiTog.Checked = False Then
            GuiBtn.Image = ImgLst.Images("PlayBlack")
            TooTip.SetToolTip(GuiBtn, "Start Guidance")
            GuiTim.Enabled = False
        End If
    End Sub

    Private Sub GuiUpd_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GuiUpd.SelectedIndexChanged
        ' The list holds seconds, so "5" gives a 5000 ms tick.
        GuiTim.Interval = SupExtStrings.ToInteger(GuiUpd.Text) * 1000
    End Sub

    ''' <summary>
    ''' Shows the azimuth or bearing (by GenUseAzi) and the distance from BasPnt to ForPnt. When
    ''' CanSpk is set it also speaks the turn needed relative to BakPnt, then the distance in whole
    ''' feet. Nothing happens unless both BasPnt and ForPnt are valid.
    ''' </summary>
    Public Sub DirDistUpdate( _
    ByVal BasPnt As Point3d, _
    ByVal ForPnt As Point3d, _
    ByVal BakPnt As Point3d, _
    ByVal CanSpk As Boolean)

        If SupExtPoint3d.IsValid(BasPnt) And SupExtPoint3d.IsValid(ForPnt) Then
            Dim ForAzm As Double = Azimuth(BasPnt, ForPnt)
            Dim ForDst As Double = Distance(BasPnt, ForPnt, False)

            DirLab.Text = IIf(GenUseAzi, FmtDmsAng(ForAzm, 0), FmtBearing(ForAzm, 0, 0))
            DisLab.Text = ForDst.ToString("0.0")

            If CanSpk = True Then
                If SupExtPoint3d.IsValid(BakPnt) Then
                    Dim BakAzm As Double = Azimuth(BasPnt, BakPnt)
                    Dim CurAzm As Double = Azimuth(BasPnt, ForPnt)

                    ' The absolute three-point angle at BasPnt minus 180 is passed through RoundBy
                    ' with 5 and made an integer; for example, a 150 degree angle gives -30.
                    Dim AziChg As Integer = SupGenDouble.ToInteger(RoundBy(Math.Abs(Angle3P(BasPnt, BakPnt, ForPnt, True)) - 180, 5))

                    ' Changes of 5 or less are not spoken; a negative value is spoken as left, so
                    ' -30 becomes "30 degrees left".
                    If Math.Abs(AziChg) > 5 Then
                        Dim strDir As String = IIf(AziChg < 0, "left", "right")
                        Speak(Math.Abs(AziChg).ToString & " degrees " & strDir, 0)
                    End If
                End If

                ' The distance is spoken even without a valid back point, for example 123.6
                ' becomes "124 feet" if ToInteger rounds; the screen is then refreshed and events
                ' pumped.
                Speak(SupGenDouble.ToInteger(ForDst).ToString & " feet", 0)
                ActEdt.UpdateScreen()
                DoEvents()
            End If
        End If
    End Sub

#End Region

#Region " Help "

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

#End Region

#Region " Markers "

    ''' <summary>
    ''' Inserts the GeoPosMrk block, loaded from GenDatFol, at the current GPS position, scaled by
    ''' TEXTSIZE. Each attribute definition in the block is copied to the new reference, with NAME
    ''' and NOTES taken from the form. Nothing is inserted before a valid fix.
    ''' </summary>
    Private Sub MrkPos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MrkPos.Click
        If SupExtPoint3d.IsValid(CurPnt) Then
            Using DL As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
                Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim BltRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                    Dim TxtSiz As Double = Application.GetSystemVariable("TEXTSIZE")
                    Dim BlkKey As String = "GeoPosMrk"
                    If LoadFromPath(GenDatFol, BlkKey) = True Then
                        Dim BltTbl As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)
                        Dim BltDef As BlockTableRecord = BltTbl(BlkKey).GetObject(OpenMode.ForRead, False)

                        Using BltRef As New BlockReference(CurPnt, BltTbl(BlkKey))
                            BltRef.SetDatabaseDefaults()
                            BltRef.ScaleFactors = New Scale3d(TxtSiz, TxtSiz, TxtSiz)
                            BltRec.AppendEntity(BltRef)
                            TR.AddNewlyCreatedDBObject(BltRef, True)

                            If BltDef.HasAttributeDefinitions Then
                                ' Attribute references are not created by the BlockReference
                                ' constructor, so each definition is copied using the reference's
                                ' transform so that it lands at the same scale and position.
                                For Each BidOid As ObjectId In BltDef
                                    Dim BidEnt As Entity = TR.GetObject(BidOid, OpenMode.ForWrite)
                                    If TypeOf BidEnt Is AttributeDefinition Then
                                        Using AtdDef As AttributeDefinition = BidEnt
                                            Using AtrRef As New AttributeReference()
                                                AtrRef.SetDatabaseDefaults()
                                                AtrRef.SetAttributeFromBlock(AtdDef, BltRef.BlockTransform)
                                                Select Case AtrRef.Tag.ToUpper()
                                                    Case "NAME" : AtrRef.TextString = MrkNam.Text
                                                    Case "NOTES" : AtrRef.TextString = MrkDes.Text
                                                End Select
                                                BltRef.AttributeCollection.AppendAttribute(AtrRef)
                                                TR.AddNewlyCreatedDBObject(AtrRef, True)

                                                If AtrRef.HasFields = True Then
                                                    ' Attributes that contain fields are updated against
                                                    ' the new reference's ObjectId so that they reflect
                                                    ' this insertion.
                                                    FieldUpdate(AtrRef, BltRef.ObjectId)
                                                End If
                                            End Using
                                        End Using
                                    End If
                                Next
                            End If

                        End Using
                    End If

                    TR.Commit()
                End Using
            End Using

            ActEdt.UpdateScreen()
            ' A numeric name advances after each marker, so "7" becomes "8" for the next one;
            ' other names are left alone.
            If IsNumeric(MrkNam.Text) Then MrkNam.Text = SupExtStrings.ToInteger(MrkNam.Text) + 1
        End If
    End Sub

    Private Sub MrkTog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MrkTog.CheckedChanged
        MrkFrm.Visible = MrkTog.Checked
    End Sub

#End Region

#Region " Speaker "

    ''' <summary>
    ''' Speaks a confirmation only when speech is turned on, not when it is turned off.
    ''' </summary>
    Private Sub SpkTog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpkTog.Click
        If SpkTog.Checked Then
            Speak("Speech Enabled", 0)
        End If
    End Sub

#End Region

#Region " Surfaces "

    Private Sub SurTog_CheckedChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SurTog.CheckedChanged
        SurFrm.Visible = SurTog.Checked
    End Sub

#End Region

#Region " Tracking "

    ''' <summary>
    ''' Toggles recording between active and paused; points already in TrkLst are kept while paused,
    ''' and the stop button is shown as available.
    ''' </summary>
    Private Sub TrkBeg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrkBeg.Click
        If TrkAct = False Then
            TrkBeg.Image = ImgLst.Images("PauseBlack")
            TooTip.SetToolTip(TrkBeg, "Pause Track Recording")
            TrkAct = True
        Else
            TrkBeg.Image = ImgLst.Images("PlayBlack")
            TooTip.SetToolTip(TrkBeg, "Start Track Recording")
            TrkAct = False
        End If
        TrkEnd.Image = ImgLst.Images("StopBlack")
    End Sub

    ''' <summary>
    ''' Writes the recorded track as a 3D polyline in model space, then clears the list and ends
    ''' recording whether or not any points existed.
    ''' </summary>
    Private Sub TrkEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrkEnd.Click
        TrkBeg.Image = ImgLst.Images("PlayBlack")
        TooTip.SetToolTip(TrkBeg, "Start Track Recording")
        TrkEnd.Image = ImgLst.Images("StopGray")

        If TrkLst.Count > 0 Then
            Using DL As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
                Dim TrkOid As ObjectId = ObjectId.Null
                ' The polyline is committed in its own transaction so that its ObjectId refers to
                ' a stored entity before the second transaction attaches NAME and DESC as extended
                ' data under DSMW_XDATA.
                Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim BltRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    Using TrkPoL As New Polyline3d(Poly3dType.SimplePoly, ToCollection(TrkLst), False)
                        TrkPoL.SetDatabaseDefaults()
                        BltRec.AppendEntity(TrkPoL)
                        TR.AddNewlyCreatedDBObject(TrkPoL, True)
                        TrkOid = TrkPoL.ObjectId
                    End Using
                    TR.Commit()
                End Using

                Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim TrkEnt As Entity = TrkOid.GetObject(OpenMode.ForRead)
                    Dim ExdDic As New Dictionary(Of String, String)
                    ExdDic.Add("NAME", TrkNam.Text)
                    ExdDic.Add("DESC", TrkDes.Text)
                    SupExtEntity.SetExtended(TrkEnt, ExdDic, "DSMW_XDATA")
                    TR.Commit()
                End Using
            End Using
        End If

        TrkLbl.Text = "..."
        TrkLst.Clear()
        TrkAct = False
    End Sub

    Private Sub TrkTog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrkTog.CheckedChanged
        TrkFrm.Visible = TrkTog.Checked
    End Sub

#End Region

#Region " Track - Gps "

    ''' <summary>
    ''' Splitting the buffered text on "$" gives one element per NMEA sentence without the leading
    ''' "$". Only a GPGGA sentence with 15 comma fields and a latitude or longitude present is used.
    ''' Fields 2 to 5 hold latitude and longitude in degrees and minutes with a hemisphere letter,
    ''' field 7 the satellite count and field 9 the altitude.
    ''' </summary>
    Private Sub GpsTim_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GpsTim.Tick
        If Application.DocumentManager.Count > 0 AndAlso GpsSer.IsOpen Then
            Dim LstStr As String() = GpsSer.ReadExisting.Split(CType("$", Char))
            For I As Integer = 0 To LstStr.Length - 1
                Dim GpsStr As String = LstStr(I)
                If GpsStr.Length > 0 Then
                    Dim GpsLst As String() = GpsStr.Split(CType(",", Char))
                    If GpsLst(0) = "GPGGA" And GpsLst.Length = 15 Then
                        If GpsLst(2).Length + GpsLst(4).Length > 0 Then
                            Dim LatDeg As String
                            Dim LatMin As String
                            Dim LatRaw As Double
                            Dim LatDec As Double
                            Dim LonDeg As String
                            Dim LonMin As String
                            Dim LonRaw As Double
                            Dim LonDec As Double

                            ' The two digits before the decimal point start the minutes. For
                            ' example, "4916.45" gives degrees "49" and minutes "16.45", so 49 +
                            ' 16.45/60 = 49.274167, positive for N and negative otherwise.
                            Dim IndLat As Integer = GpsLst(2).IndexOf(".")
                            LatDeg = GpsLst(2).Substring(0, IndLat - 2)
                            LatMin = GpsLst(2).Substring(IndLat - 2)
                            LatRaw = CDbl(LatDeg) + (ToDouble(LatMin) / 60)
                            LatDec = CDbl(IIf(GpsLst(3) = "N", Math.Abs(LatRaw), -Math.Abs(LatRaw)))

                            ' Longitude has three degree digits, but the same split works. For
                            ' example, "12311.12" gives 123 + 11.12/60 = 123.185333, negated
                            ' unless the hemisphere is E.
                            Dim IndLon As Integer = GpsLst(4).IndexOf(".")
                            LonDeg = GpsLst(4).Substring(0, IndLon - 2)
                            LonMin = GpsLst(4).Substring(IndLon - 2)
                            LonRaw = CDbl(LonDeg) + (ToDouble(LonMin) / 60)
                            LonDec = CDbl(IIf(GpsLst(5) = "E", Math.Abs(LonRaw), -Math.Abs(LonRaw)))

                            Dim Elevat As Double = ToDouble(GpsLst(9))

                            LatTxt.Text = FmtDmsAng(LatDec, 2)
                            LonTxt.Text = FmtDmsAng(LonDec, 2)
                            AltTxt.Text = Elevat.ToString("0.0")

                            LstSat = SupExtStrings.ToInteger(GpsLst(7))
                            ' X is longitude and Y is latitude, matching east and north;
                            ' Project.FromLatLon turns this into the drawing position stored in
                            ' CurPnt.
                            Dim GeoLoc As New Point3d(LonDec, LatDec, Elevat)
                            CurPnt = Project.FromLatLon(GeoLoc, -1)

                            ' Screen and data updates run only when the fix is more than 0.1 units
                            ' from the previous fix. Because AppLstGps is reset on every fix, slow
                            ' movement below 0.1 per fix does not add track points.
                            If Distance(AppLstGps, CurPnt, False) > 0.1 Then
                                DrawClear(ActEdt)
                                NorVal.Text = CurPnt.Y.ToString("0.0")
                                EasVal.Text = CurPnt.X.ToString("0.0")
                                ElvVal.Text = CurPnt.Z.ToString("0.0")

                                DrawDot(ActEdt, CurPnt, SupExtStrings.ToInteger(DotSiz.Text))

                                If TrkAct = True Then
                                    TrkLst.Add(CurPnt)
                                    TrkLbl.Text = "(" & TrkLst.Count & ") Points"
                                End If

                                ' Station and offset are found for CurPnt on the alignment held in
                                ' AliInf, and are shown only when StationOffset succeeds, so the
                                ' last good values stay on screen.
                                If AliTog.Checked = True And AliLst.SelectedIndex > -1 Then
                                    Using DL As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
                                        Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                                            Dim StaVal As Double, OfsVal As Double
                                            If Alignments.StationOffset(AliInf.HorOid, CurPnt.Y, CurPnt.X, StaVal, OfsVal) = True Then
                                                Me.AliSta.Text = StaVal.ToString(AliStaFmt)
                                                Me.AliOfs.Text = OfsVal.ToString("0.00")
                                            End If
                                        End Using
                                    End Using
                                End If

                                If SurTog.Checked = True And SurGrd.RowCount > 0 Then
                                    Using TR As Transaction = ActDbs.TransactionManager.StartTransaction
                                        For I1 As Integer = 0 To SurGrd.RowCount - 1
                                            ' Column 0 is the update checkbox and column 1 the
                                            ' surface name; values of -32000 and below are treated
                                            ' as no elevation and leave the row as it was.
                                            If SurGrd(0, I1).Value = True Then     '   Upd
                                                Dim CurSur As String = SurGrd(1, I1).Value     '   Nam
                                                Dim CurPtb As Point3d = CurPnt
                                                Dim CurVal As Double = Surfaces.ElevAtPoint(CurPtb, CurSur)
                                                If CurVal > -32000 Then
                                                    SetElevAbsolute(CurPtb, CurVal)
                                                    SurGrd(2, I1).Value = CurVal
                                                    ' Column 3 is the GPS elevation minus the surface
                                                    ' elevation; for example, 105.3 over a surface at
                                                    ' 100.0 shows 5.3.
                                                    SurGrd(3, I1).Value = CurPnt.Z - CurVal
                                                End If
                                            End If
                                        Next
                                        TR.Commit()
                                    End Using
                                End If
                            End If

                            ' These run for every usable GPGGA sentence, moved or not, so MasTim
                            ' can report the satellite count and fix age even while the dot stays
                            ' still.
                            AppLstGps = CurPnt
                            WasUpd = True
                            LstTim = Now
                        End If
                    End If
                End If
            Next
        End If
    End Sub

#End Region

End Class
