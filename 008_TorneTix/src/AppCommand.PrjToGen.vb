' Registers the plug-in's drawing commands with the CAD host and sends each one to a dialog, a
' palette or a static worker routine. Every command first calls AppLicense.SysLicValidate with a
' group number and returns silently when that call reports False, so nothing else in the command
' runs unless the check passes. Several map, lidar and publish commands add a second gate on
' Project.SystemAssigned and echo a prompt-line message instead of running when it is False.
' Dialog commands build a fresh form on each run and block in Application.ShowModalDialog. Palette
' commands keep one shared PaletteSet per tool in class-level fields, create it on first use and
' only make it visible on later runs.
Imports Bricscad.ApplicationServices
Imports Bricscad.Windows
Imports Teigha.Runtime

Partial Public Class AppCommand

#Region "Map Works Menu"

#Region "Project"

    ''' <summary>
    ''' The gated project commands share this shape: the licence check comes first, so an unlicensed
    ''' user never sees the drawing-system message, and control reaches the PrjCmdUtils worker only
    ''' when both checks pass.
    ''' </summary>
    <CommandMethod("PrjGooMap")>
    Public Shared Sub PrjGooMap()
        ' Group 1 is the number passed by the project, curve, extended data, system import, map
        ' file, object and general utility commands; the Boolean result alone decides whether the
        ' command continues.
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' When no drawing system is assigned the command only echoes a message and changes
        ' nothing, so GooMapCmds is reached solely with an assigned system.
        If Project.SystemAssigned Then
            PrjCmdUtils.GooMapCmds()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjMrkCmd")>
    Public Shared Sub PrjMrkCmd()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            ' GeoMrkCmds runs only after the same licence and drawing-system checks as PrjGooMap.
            PrjCmdUtils.GeoMrkCmds()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Unlike its neighbours in this region, the GPS track palette opens without the drawing-system
    ''' check; only the licence gate applies.
    ''' </summary>
    <CommandMethod("PrjGpsTrk")>
    Public Shared Sub PrjGpsTrk()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' GpsTrk is a shared field, so the palette set and its PrjGpsTrack control are built once
        ' and every later run reshows the same instance, keeping whatever state that control
        ' holds.
        If GpsTrk Is Nothing Then
            ' The fixed Guid lets the host recognise this palette set from one session to the next
            ' and restore its saved size and docking; a different Guid would make the host treat
            ' it as a new palette.
            GpsTrk = New PaletteSet("PrjGpsTrk", New Guid("02C4A2DA-CAF9-4DA2-82FC-CD714B2765A5"))
            Dim tempR As New PrjGpsTrack
            GpsTrk.Add("PrjGpsTrk", tempR)
            ' MinimumSize stops the user from shrinking the palette below 210 by 100.
            GpsTrk.MinimumSize = New Size(210, 100)
            ' KeepFocus keeps input focus in the palette rather than handing it back to the
            ' drawing window.
            GpsTrk.KeepFocus = True
        End If
        ' Set on every run, the first included, so a palette the user has closed reappears when
        ' the command is repeated.
        GpsTrk.Visible = True
    End Sub

    <CommandMethod("PrjGtfExp")>
    Public Shared Sub PrjGtfExp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            ' GTFS export and the import below both depend on an assigned drawing system, checked
            ' before PrjCmdUtils is called.
            PrjCmdUtils.GtfsExport()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjGtfImp")>
    Public Shared Sub PrjGtfImp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            PrjCmdUtils.GtfsImport()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjObjTrn")>
    Public Shared Sub PrjObjTrn()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' ShowModalDialog blocks the command until the form closes; a new PrjObjectTran is built
        ' each time, so no form state carries over between runs, and no drawing-system test is
        ' made here.
        Application.ShowModalDialog(New PrjObjectTran)
    End Sub

    <CommandMethod("PrjOsmVue")>
    Public Shared Sub PrjOsmVue()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            ' OsmSetView and OsmGetData below run only with an assigned drawing system.
            PrjCmdUtils.OsmSetView()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjOsmImp")>
    Public Shared Sub PrjOsmImp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            PrjCmdUtils.OsmGetData()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjSlpTil")>
    Public Shared Sub PrjSlpTil()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        If Project.SystemAssigned Then
            ' SlippyTiles has the same two gates as the other PrjCmdUtils commands in this region.
            PrjCmdUtils.SlippyTiles()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("PrjXmlFil")>
    Public Shared Sub PrjXmlFil()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' The LandXML dialog, like PrjObjTrn, is guarded only by the licence check.
        Application.ShowModalDialog(New PrjLandXmlFile)
    End Sub

#End Region

#Region "Profile"

    <CommandMethod("ProLabSlp")>
    Public Shared Sub ProLabSlp()
        ' Every profile and section command passes group 32 to the licence check instead of the 1
        ' used by the project commands.
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' AddLabels is called directly, with no dialog in between.
        ComDrawing.AddLabels()
    End Sub

    <CommandMethod("ProIntObj")>
    Public Shared Sub ProIntObj()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New ProObjects)
    End Sub

    <CommandMethod("ProFrmPln")>
    Public Shared Sub ProFrmPln()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New ProPolyline)
    End Sub

    <CommandMethod("ProSmpSur")>
    Public Shared Sub ProSmpSur()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New ProSample)
    End Sub

#End Region

#Region "Section"

    <CommandMethod("SecConPts")>
    Public Shared Sub SecConPts()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' Each section dialog command constructs its form anew, so settings held by the form last
        ' only for that one run.
        Application.ShowModalDialog(New SecConnect)
    End Sub

    <CommandMethod("SecInsMul")>
    Public Shared Sub SecInsMul()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecInsert)
    End Sub

    <CommandMethod("SecGenVue")>
    Public Shared Sub SecGenVue()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecGenerate)
    End Sub

    <CommandMethod("SecHecExp")>
    Public Shared Sub SecHecExp()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' HecRasExport and HecRasImport are called directly; any file choice or prompting happens
        ' inside SecCmdUtils.
        SecCmdUtils.HecRasExport()
    End Sub

    <CommandMethod("SecHecImp")>
    Public Shared Sub SecHecImp()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        SecCmdUtils.HecRasImport()
    End Sub

    <CommandMethod("SecIntObj")>
    Public Shared Sub SecIntObj()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecSampleObjects)
    End Sub

    <CommandMethod("SecPlnPrp")>
    Public Shared Sub SecPlnPrp()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        SecCmdUtils.PolyProperties()
    End Sub

    <CommandMethod("SecQuiRev")>
    Public Shared Sub SecQuiRev()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' The active editor's ProductType is compared with the AutoCAD member of ProductEnum; on
        ' any other engine the SecReview form is never built and only the unsupported-engine
        ' message is echoed.
        If SupExtEditor.ProductType(SupExtEditor.ActEdt) = SupExtEditor.ProductEnum.AutoCAD Then
            Application.ShowModalDialog(New SecReview)
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> CAD Engine does not support this command !!!", True)
        End If
    End Sub

    <CommandMethod("SecSmpExp")>
    Public Shared Sub SecSmpExp()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' SampleExport runs straight from the licence check, with no drawing-system gate.
        SecCmdUtils.SampleExport()
    End Sub

    <CommandMethod("SecSmpLid")>
    Public Shared Sub SecSmpLid()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecSampleLidar)
    End Sub

    <CommandMethod("SecSmpLin")>
    Public Shared Sub SecSmpLin()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecSampleLines)
    End Sub

    <CommandMethod("SecSmpSur")>
    Public Shared Sub SecSmpSur()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        Application.ShowModalDialog(New SecSampleSurface)
    End Sub

    <CommandMethod("SecVueSel")>
    Public Shared Sub SecVueSel()
        If AppLicense.SysLicValidate(32) = False Then Exit Sub
        ' SelVue follows the same build-once pattern as GpsTrk, but KeepFocus is not set here, so
        ' this palette keeps the host's default focus behaviour.
        If SelVue Is Nothing Then
            SelVue = New PaletteSet("SecVueSel", New Guid("6B94FC73-5E7F-46B4-9F99-32EFB38F7BD6"))
            Dim tempR As New SecViewSelect
            SelVue.Add("SelVueSel", tempR)
            ' The section view palette cannot be shrunk below 310 by 120.
            SelVue.MinimumSize = New Size(310, 120)
        End If
        SelVue.Visible = True
    End Sub

#End Region

#Region "Surface"

    <CommandMethod("SurCnvSec")>
    Public Shared Sub SurCnvSec()
        ' Surface commands mostly pass group 8 to the licence check.
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.SectToPlan()
    End Sub

    <CommandMethod("SurColRng")>
    Public Shared Sub SurColRng()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurColorRange)
    End Sub

    <CommandMethod("SurConGen")>
    Public Shared Sub SurConGen()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurContour)
    End Sub

    <CommandMethod("SurConLab")>
    Public Shared Sub SurConLab()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.ContourLabels()
    End Sub

    <CommandMethod("SurDatRep")>
    Public Shared Sub SurDatRep()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurDataReport)
    End Sub

    <CommandMethod("SurDisBlk")>
    Public Shared Sub SurDisBlk()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurDisplayBlock)
    End Sub

    <CommandMethod("SurDrpObj")>
    Public Shared Sub SurDrpObj()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurDrape)
    End Sub

    <CommandMethod("SurDrwBnd")>
    Public Shared Sub SurDrwBnd()
        ' SurDrwBnd passes 0 instead of 8, as do SurFilExp, SurFilImp and SurQuiMak, so those four
        ' surface commands are checked against a different group from the rest of this region.
        If AppLicense.SysLicValidate(0) = False Then Exit Sub
        SurCmdUtils.DrawBoundary()
    End Sub

    <CommandMethod("SurExpPts")>
    Public Shared Sub SurExpPts()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.ExportPts()
    End Sub

    <CommandMethod("SurFacCmd")>
    Public Shared Sub SurFacCmd()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.FaceCmds()
    End Sub

    <CommandMethod("SurFilCvt")>
    Public Shared Sub SurFilCvt()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurConvert)
    End Sub

    <CommandMethod("SurFilExp")>
    Public Shared Sub SurFilExp()
        If AppLicense.SysLicValidate(0) = False Then Exit Sub
        ' Group 0 again, although the other surface file dialogs in this region use 8.
        Application.ShowModalDialog(New SurFileExport)
    End Sub

    <CommandMethod("SurFilImp")>
    Public Shared Sub SurFilImp()
        If AppLicense.SysLicValidate(0) = False Then Exit Sub
        SurCmdUtils.Import()
    End Sub

    <CommandMethod("SurFilRev")>
    Public Shared Sub SurFilRev()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurReview)
    End Sub

    <CommandMethod("SurGrdEdt")>
    Public Shared Sub SurGrdEdt()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurGridEdit)
    End Sub

    <CommandMethod("SurGrdMak")>
    Public Shared Sub SurGrdMak()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurGridCreate)
    End Sub

    <CommandMethod("SurGrdPth")>
    Public Shared Sub SurGrdPth()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurGradePath)
    End Sub

    <CommandMethod("SurGrdRec")>
    Public Shared Sub SurGrdRec()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurGridRecon)
    End Sub

    <CommandMethod("SurGrdVec")>
    Public Shared Sub SurGrdVec()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurGradeVecs)
    End Sub

    <CommandMethod("SurLidCnv")>
    Public Shared Sub SurLidCnv()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' The lidar file routines in SurLidarUtils are called directly after the licence check;
        ' only ClassGround adds a drawing-system gate.
        SurLidarUtils.ConvertFiles()
    End Sub

    <CommandMethod("SurLidCol")>
    Public Shared Sub SurLidCol()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.ColorByImage()
    End Sub

    <CommandMethod("SurLidCom")>
    Public Shared Sub SurLidCom()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.CombineFiles()
    End Sub

    <CommandMethod("SurLidCrp")>
    Public Shared Sub SurLidCrp()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.CropBoundary()
    End Sub

    <CommandMethod("SurLidEdt")>
    Public Shared Sub SurLidEdt()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' CurLidEdt is built once and reused like the other palette fields, and its SurLidarEdit
        ' control stays alive between runs.
        If CurLidEdt Is Nothing Then
            CurLidEdt = New PaletteSet("SurLidEdt", New Guid("A515518E-6847-4603-9422-6DA10870940E"))
            Dim tempR As New SurLidarEdit
            CurLidEdt.Add("SurLidEdt", tempR)
            ' The lidar edit palette cannot be shrunk below 200 by 250.
            CurLidEdt.MinimumSize = New Drawing.Size(200, 250)
        End If
        CurLidEdt.Visible = True
    End Sub

    <CommandMethod("SurLidGnd")>
    Public Shared Sub SurLidGnd()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' ClassGround is the only lidar routine here that needs an assigned drawing system;
        ' without one the command echoes the message and stops.
        If Project.SystemAssigned Then
            SurLidarUtils.ClassGround()
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

    <CommandMethod("SurLidLst")>
    Public Shared Sub SurLidLst()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.ListReport()
    End Sub

    <CommandMethod("SurLidMak")>
    Public Shared Sub SurLidMak()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.DrawingMake()
    End Sub

    <CommandMethod("SurLidPad")>
    Public Shared Sub SurLidPad()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.BuildingPads()
    End Sub

    <CommandMethod("SurLidPlt")>
    Public Shared Sub SurLidPlt()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.PlotPoints()
    End Sub

    <CommandMethod("SurLidPrj")>
    Public Shared Sub SurLidPrj()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.ProjectTo()
    End Sub

    <CommandMethod("SurLidSpl")>
    Public Shared Sub SurLidSpl()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.SplitFile()
    End Sub

    <CommandMethod("SurLidTil")>
    Public Shared Sub SurLidTil()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurLidarUtils.DrawTiles()
    End Sub

    <CommandMethod("SurMakSol")>
    Public Shared Sub SurMakSol()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' SurMakSol and SurSolMak both open a new SurMakeSolid form, so the two command names
        ' behave the same.
        Application.ShowModalDialog(New SurMakeSolid)
    End Sub

    <CommandMethod("SurManDia")>
    Public Shared Sub SurManDia()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurManager)
    End Sub

    <CommandMethod("SurMasPts")>
    Public Shared Sub SurMasPts()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurMassPoints)
    End Sub

    <CommandMethod("SurMulPrc")>
    Public Shared Sub SurMulPrc()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurMultiProc)
    End Sub

    <CommandMethod("SurPadDes")>
    Public Shared Sub SurPadDes()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurPadDesign)
    End Sub

    <CommandMethod("SurPndSpl")>
    Public Shared Sub SurPndSpl()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' SpillPoint and PointEdit are plain SurCmdUtils calls guarded only by group 8.
        SurCmdUtils.SpillPoint()
    End Sub

    <CommandMethod("SurPntEdt")>
    Public Shared Sub SurPntEdt()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.PointEdit()
    End Sub

    <CommandMethod("SurPltAll")>
    Public Shared Sub SurPltAll()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurPlotAll)
    End Sub

    <CommandMethod("SurQuiMak")>
    Public Shared Sub SurQuiMak()
        If AppLicense.SysLicValidate(0) = False Then Exit Sub
        ' QuickMake is one of the four surface commands checked with group 0.
        SurCmdUtils.QuickMake()
    End Sub

    <CommandMethod("SurShpRed")>
    Public Shared Sub SurShpRed()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurShapeRead)
    End Sub

    <CommandMethod("SurSolMak")>
    Public Shared Sub SurSolMak()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurMakeSolid)
    End Sub

    <CommandMethod("SurSptAnn")>
    Public Shared Sub SurSptAnn()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurSpotAnno)
    End Sub

    <CommandMethod("SurTagBnd")>
    Public Shared Sub SurTagBnd()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' SurTagBnd and SurTagBrk share TagFigures; the string argument, BND here and BRK below,
        ' is the only difference between the two commands.
        SurCmdUtils.TagFigures("BND")
    End Sub

    <CommandMethod("SurTagBrk")>
    Public Shared Sub SurTagBrk()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        SurCmdUtils.TagFigures("BRK")
    End Sub

    <CommandMethod("SurTinMak")>
    Public Shared Sub SurTinMak()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurTinCreate)
    End Sub

    <CommandMethod("SurTinRec")>
    Public Shared Sub SurTinRec()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurTinRecon)
    End Sub

    <CommandMethod("SurTplDes")>
    Public Shared Sub SurTplDes()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurTplDesign)
    End Sub

    <CommandMethod("SurVolCal")>
    Public Shared Sub SurVolCal()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        Application.ShowModalDialog(New SurVolumes)
    End Sub

    <CommandMethod("SurWebElv")>
    Public Shared Sub SurWebElv()
        If AppLicense.SysLicValidate(8) = False Then Exit Sub
        ' SurWebElv is the only surface dialog that needs an assigned drawing system, checked
        ' before the SurWebElev form is built, so the form never opens without one.
        If Project.SystemAssigned Then
            Application.ShowModalDialog(New SurWebElev)
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
            Exit Sub
        End If
    End Sub

#End Region

#End Region

#Region "Custom"

#Region "Curves"

    <CommandMethod("CrvCalDia")>
    Public Shared Sub CrvCalDia()
        ' Curve commands all use group 1; except CrvCalDia, which opens a dialog, each calls a
        ' CrvCmdUtils routine directly.
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New CrvCalcDia)
    End Sub

    <CommandMethod("CrvDrwTan")>
    Public Shared Sub CrvDrwTan()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.DrawTangent()
    End Sub

    <CommandMethod("CrvGenCom")>
    Public Shared Sub CrvGenCom()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.Complement()
    End Sub

    <CommandMethod("CrvQuiFit")>
    Public Shared Sub CrvQuiFit()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.QuickFit()
    End Sub

    <CommandMethod("CrvGenDrl")>
    Public Shared Sub CrvGenDrl()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.DirRadLen()
    End Sub

    <CommandMethod("CrvGenPpp")>
    Public Shared Sub CrvGenPpp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.PntPntPnt()
    End Sub

    <CommandMethod("CrvGenRdd")>
    Public Shared Sub CrvGenRdd()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.RadDirDir()
    End Sub

    <CommandMethod("CrvGenRpp")>
    Public Shared Sub CrvGenRpp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.RadPntPnt()
    End Sub

    <CommandMethod("CrvGenPtt")>
    Public Shared Sub CrvGenPtt()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        CrvCmdUtils.PntTanTan()
    End Sub

#End Region

#Region "Extended Data"

    <CommandMethod("ExtDatCmd")>
    Public Shared Sub ExtDatCmd()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' ExtDataCmds.Commands runs with only the licence check, like the other extended data
        ' commands.
        ExtDataCmds.Commands()
    End Sub

    <CommandMethod("ExtDatDrw")>
    Public Shared Sub ExtDatDrw()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New ExtDataDraw)
    End Sub

    <CommandMethod("ExtDatEdt")>
    Public Shared Sub ExtDatEdt()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' The palette is built only when ExtEdt is still Nothing, and shown on every run.
        If ExtEdt Is Nothing Then
            ExtEdt = New PaletteSet("ExtDatEdt", New Guid("306D2836-4D7A-4229-BADD-8EF3CE4D5CA0"))
            ' The four style flags are combined with Or into one bit mask; leaving one out removes
            ' that snapping behaviour, menu or button from the palette frame.
            ExtEdt.Style = PaletteSetStyles.Snappable Or
                           PaletteSetStyles.ShowPropertiesMenu Or
                           PaletteSetStyles.ShowAutoHideButton Or
                           PaletteSetStyles.ShowCloseButton
            ' The extended data palette cannot be shrunk below 175 by 75.
            ExtEdt.MinimumSize = New Size(175, 75)
            ' On the first run the palette is made visible before ExtDataEdit is added, and it is
            ' set visible again at the end of the method.
            ExtEdt.Visible = True
            Dim tmpNode As New ExtDataEdit
            ExtEdt.Add("ExtDatEdt", tmpNode)
            ' DockStyle.Fill makes the ExtDataEdit control resize with the palette instead of
            ' keeping its designed size.
            tmpNode.Dock = DockStyle.Fill
            ' Unlike SelVue and CurLidEdt, this palette keeps focus, as GpsTrk and DmsDec do.
            ExtEdt.KeepFocus = True
        End If
        ExtEdt.Visible = True
    End Sub

    <CommandMethod("ExtDatMgr")>
    Public Shared Sub ExtDatMgr()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New ExtDataManager)
    End Sub
#End Region

#Region "System Import"

    <CommandMethod("EpaSwmImp")>
    Public Shared Sub EpaSwmImp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' The SWMM import dialog is opened with only the group 1 licence check.
        Application.ShowModalDialog(New EpaSwmmImport)
    End Sub

#End Region

#Region "Map File"

    <CommandMethod("MapFilExp")>
    Public Shared Sub MapFilExp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New MapExport)
    End Sub

    <CommandMethod("MapFilExt")>
    Public Shared Sub MapFilExt()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' FileExtents is called directly from GenCmdUtils; the other map file commands open
        ' dialogs.
        GenCmdUtils.FileExtents()
    End Sub

    <CommandMethod("MapFilGdb")>
    Public Shared Sub MapFilGdb()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New MapFileGdb)
    End Sub

    <CommandMethod("MapFilImp")>
    Public Shared Sub MapFilImp()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        Application.ShowModalDialog(New MapImport)
    End Sub

    <CommandMethod("MapFilPub")>
    Public Shared Sub MapFilPub()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' The empty-drawing test comes before the system test: with a ModelCount of 0 and no
        ' assigned system, the user sees only the empty-drawing message; with a count above 0 the
        ' drawing must still have an assigned system before MapPublish opens.
        If SupExtEditor.ModelCount(SupExtEditor.ActEdt()) > 0 Then
            If Project.SystemAssigned Then
                Application.ShowModalDialog(New MapPublish)
            Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing System Not Assigned!", True)
                Exit Sub
            End If
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing Appears Empty !!!", True)
            Exit Sub
        End If
    End Sub

#End Region

#Region "Object Import"

    <CommandMethod("ObjCrdTrn")>
    Public Shared Sub ObjCrdTrn()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' Transform runs straight from GenCmdUtils after the licence check, with no drawing-system
        ' gate.
        GenCmdUtils.Transform()
    End Sub

    <CommandMethod("ObjOrdLay")>
    Public Shared Sub ObjOrdLay()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' A new DisOrdByLayer form is shown modally on each run.
        Application.ShowModalDialog(New DisOrdByLayer)
    End Sub

#End Region

#Region "General Utilities"

    <CommandMethod("GenDmsDec")>
    Public Shared Sub GenDmsDec()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' DmsDec is built once and reshown on later runs, keeping focus like GpsTrk; at 525 by 100
        ' it has the widest minimum size of the palettes here.
        If DmsDec Is Nothing Then
            DmsDec = New PaletteSet("GenDmsDec", New Guid("A28C4761-6E7E-46AE-B61F-9C90064A9B71"))
            Dim tempR As New GenDmsConv
            DmsDec.Add("GenDmsDec", tempR)
            DmsDec.MinimumSize = New Size(525, 100)
            DmsDec.KeepFocus = True
        End If
        DmsDec.Visible = True
    End Sub

    <CommandMethod("GenLtpLeg")>
    Public Shared Sub GenLtpLeg()
        If AppLicense.SysLicValidate(1) = False Then Exit Sub
        ' LtypeLegend is called directly after the group 1 licence check.
        GenLegends.LtypeLegend()
    End Sub

#End Region

#End Region

End Class
