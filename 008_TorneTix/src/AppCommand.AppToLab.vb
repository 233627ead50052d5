' Registers the add-in's command-line commands and one LISP function on the shared AppCommand
' class. Almost every command first asks AppLicense.SysLicValidate about one eModules value. Only
' when that returns True does it open a form through Application.ShowModalDialog or call a routine
' on a helper module, and several image commands also need Project.SystemAssigned. Two palette
' sets are kept in shared fields, built on first use and then only shown again. The LISP function
' reads file names, a type string and two corner points from its argument buffer, gathers points,
' clips them to a box and asks Surfaces to build a surface, answering T or nil.
Imports Bricscad.Windows
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix.Generic
Imports System.IO

Partial Public Class AppCommand

#Region "Palette Loader"

    ''' <summary>
    ''' Exposed to LISP under the name dsmw_maketin. The argument buffer is read by position: index
    ''' 0 and the fourth-from-last item are skipped, indexes 1 to Length-5 are file paths, and the
    ''' last three are the type string and the two corner points. With 8 items, the files are items
    ''' 1 to 3, item 4 is skipped, item 5 is the type and items 6 and 7 are the corners. Fewer than
    ''' three items make the reads below fail with an index error.
    ''' </summary>
    <LispFunction("dsmw_maketin")> _
    Public Shared Function dsmw_makesurface(ArgBuf As ResultBuffer) As ResultBuffer     'Make Surface From Select Files

        ' Stays False unless QuickMakeTin actually runs and reports success, so every path that
        ' skips surface creation ends in a nil answer.
        Dim bOK As Boolean = False
        Dim rVal As Array
        Dim Extents As New Extents3d()
        ' Holds only the paths that exist on disk, in the order they were passed.
        Dim sFiles As New List(Of String)

        ' AsArray gives the items as an untyped Array, so each element is cast to TypedValue
        ' before its Value is read.
        rVal = ArgBuf.AsArray()

        Dim sCnt As Integer
        Dim tPts As List(Of Point3d)
        Dim sTyp As String
        Dim sTmp As String
        Dim Pt1 As Point3d
        Dim Pt2 As Point3d

        'Set Variables
        sTyp = CType(CType(rVal(rVal.Length - 3), TypedValue).Value, String)
        ' The corners are cast straight to Point3d, so the caller must pass point values in the
        ' last two places; any other data type makes the cast throw.
        Pt1 = CType(CType(rVal(rVal.Length - 2), TypedValue).Value, Point3d)
        Pt2 = CType(CType(rVal(rVal.Length - 1), TypedValue).Value, Point3d)

        ' When the buffer has five or fewer items, the upper bound is below 1 and no file is read,
        ' which leaves sFiles empty and the answer nil.
        For sCnt = 1 To rVal.Length - 5
            sTmp = CType(CType(rVal(sCnt), TypedValue).Value, String)
            ' Forward slashes in the LISP path strings become backslashes before the existence
            ' check. A path that doesn't exist is dropped without any message.
            sTmp = sTmp.Replace("/", "\")
            If File.Exists(sTmp) Then
                sFiles.Add(sTmp)
            End If
        Next sCnt

        'Create Points
        If sFiles.Count > 0 Then
            ' All surviving files go to Surfaces.QuickCollect in a single call, and the list it
            ' returns is what the rest of the method clips and triangulates.
            tPts = Surfaces.QuickCollect(sFiles)
            ' Clipping happens only when both corners pass SupExtPoint3d.IsValid; otherwise every
            ' collected point is kept.
            If SupExtPoint3d.IsValid(Pt1) AndAlso SupExtPoint3d.IsValid(Pt2) Then
                ' A fresh box is grown from the two corners alone, so their order doesn't matter:
                ' (10,0,0) and (0,5,0) give a minimum of (0,0,0) and a maximum of (10,5,0).
                Extents = New Extents3d()
                Extents.AddPoint(Pt1)
                Extents.AddPoint(Pt2)
                tPts = SupExtPoint3d.InteriorPts(tPts, Extents)
            End If
            ' An empty list, whether it comes from the files or from clipping, skips surface
            ' creation and leaves bOK False. sTyp is handed on unchanged.
            If tPts.Count > 0 Then bOK = Surfaces.QuickMakeTin(tPts, sTyp)
        End If

        ' T_atom and Nil are the LISP true and false answers, so a LISP caller can test the result
        ' directly.
        If bOK = True Then
            Return New ResultBuffer(New TypedValue(LispDataType.T_atom))
        Else
            Return New ResultBuffer(New TypedValue(LispDataType.Nil))
        End If

    End Function

    <CommandMethod("AppSetDia")>
    Public Shared Sub AppSetDia()
        ' The settings form opens without any module check, unlike most commands below.
        Dim MsuFrm As MapSetForm = New MapSetForm
        ' ShowModalDialog blocks until the form closes, so the command ends only after the user
        ' has finished with it.
        Application.ShowModalDialog(MsuFrm)
    End Sub
    <CommandMethod("DwgPrjTre")>
    Public Shared Sub DwgPrjTre()
        ' Every gated command follows this pattern. A result other than True ends the command, and
        ' this code prints no message.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            ' The palette set lives in the shared PrjTre field, so it is built once per session
            ' with its fixed GUID and one AppProject control. Later runs only make the existing
            ' set visible again.
            If PrjTre Is Nothing Then
                PrjTre = New PaletteSet("DwgPrjTre", New Guid("256EDE1B-A412-458C-8069-3117C2B152B3"))
                Dim F As New AppProject
                PrjTre.Add("DwgPrjTre", F)
                ' Keeps the palette from being shrunk below 120 by 100 pixels.
                PrjTre.MinimumSize = New System.Drawing.Size(120, 100)
            End If
            ' Setting Visible on every run also brings back a palette the user has closed.
            PrjTre.Visible = True
        End If
    End Sub
    <CommandMethod("DwgXmlExp")>
    Public Shared Sub DwgXmlExp()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            ' Export and import each create a new form instance per run, so no form state carries
            ' over between runs.
            Dim xFrm As AppXmlExport = New AppXmlExport
            Application.ShowModalDialog(xFrm)
        End If
    End Sub
    <CommandMethod("DwgXmlImp")>
    Public Shared Sub DwgXmlImp()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            Dim xFrm As AppXmlImport = New AppXmlImport
            Application.ShowModalDialog(xFrm)
        End If
    End Sub
    <CommandMethod("AboutTorneTix")> _
    Public Shared Sub AppShoAbo()
        ' The about form opens without any module check.
        Application.ShowModalDialog(New AppAbout)
    End Sub
    <CommandMethod("AppShoHlp")> _
    Public Shared Sub AppShoHlp()
        ' ShowHelp is called on the active editor with a fixed topic string and no module check.
        ShowHelp(ActEdt, "@support")
    End Sub
    <CommandMethod("GMCLEAR")> _
    Public Shared Sub GMCLEAR()
        ' DrawClear runs on ActEdt directly, also without a module check.
        DrawClear(ActEdt)
    End Sub
    <CommandMethod("GMCUI")>
    Public Shared Sub GMCUI()
        ' Loads the menu when its group is not loaded, as the start does.
        For Each Men As Object In Bricscad.ApplicationServices.Application.AcadApplication.MenuGroups
            ' Menu groups are read as late-bound Objects, so Name is resolved at run time. The
            ' name is upper-cased, so any casing of the group name counts as already loaded and
            ' ends the command.
            If Men.Name.ToUpper() = "MAPWORKS" Then Exit Sub
        Next
        ' Reached only when no group matched. The .cui file is taken from the folder of the
        ' running assembly.
        Bricscad.ApplicationServices.Application.AcadApplication.MenuGroups.Load(My.Application.Info.DirectoryPath & "\MapWorks.cui")
    End Sub
    <CommandMethod("GMGETKEY")> _
    Public Shared Sub GMGETKEY()
        ' GetMacAddress supplies the key, and IsValid decides which message box appears. On
        ' success the key itself is used as the message box title.
        Dim sKEY As String = GetMacAddress()
        If IsValid(sKEY) = True Then
            MsgBox("Key Copied To Clipboard ... Ready To Paste", MsgBoxStyle.Exclamation, sKEY)
        Else
            MsgBox("Unable To Obtain Key ... Failed !!!", MsgBoxStyle.Critical)
        End If
    End Sub

#End Region

#Region "Command List"

    <CommandMethod("AliBlkPlc")>
    Public Shared Sub AliBlkPlc()
        ' The alignment commands check eModules.Alignments, then either open a form modally or
        ' call a routine that takes no arguments.
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliBlkPlace)
        End If
    End Sub
    <CommandMethod("AliCnvEnt")>
    Public Shared Sub AliCnvEnt()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call ConvertEnts()
        End If
    End Sub
    <CommandMethod("AliDetRep")>
    Public Shared Sub AliDetRep()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliDetReport)
        End If
    End Sub
    <CommandMethod("AliLabEdg")>
    Public Shared Sub AliLabEdg()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliLabEdges)
        End If
    End Sub
    <CommandMethod("AliLabOfs")>
    Public Shared Sub AliLabOfs()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call LabelStaOfs()
        End If
    End Sub
    <CommandMethod("AliMakPol")>
    Public Shared Sub AliMakPol()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call CreatePolys()
        End If
    End Sub
    <CommandMethod("AliPntAdd")>
    Public Shared Sub AliPntAdd()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliPntAdd)
        End If
    End Sub
    <CommandMethod("AliPntImp")>
    Public Shared Sub AliPntImp()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliPntImport)
        End If
    End Sub
    <CommandMethod("AliPntInv")>
    Public Shared Sub AliPntInv()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call PointInverse()
        End If
    End Sub
    <CommandMethod("AliPntRot")> _
    Public Shared Sub AliPntRot()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call RotatePts()
        End If
    End Sub
    <CommandMethod("AliSetPrp")>
    Public Shared Sub AliSetPrp()
        ' This one checks eModules.Labels rather than eModules.Alignments, so it follows that
        ' module's result.
        If AppLicense.SysLicValidate(eModules.Labels) = True Then
            Application.ShowModalDialog(New AliProperties)
        End If
    End Sub
    <CommandMethod("AliSmpFig")> _
    Public Shared Sub AliSmpFig()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliSample)
        End If
    End Sub
    <CommandMethod("AliSnpPts")>
    Public Shared Sub AliSnpPts()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call SnapPoints()
        End If
    End Sub
    <CommandMethod("AliStaCen")> _
    Public Shared Sub AliStaCen()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Application.ShowModalDialog(New AliStation)
        End If
    End Sub
    <CommandMethod("AliTagRel")> _
    Public Shared Sub AliTagRel()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call TagRelatives()
        End If
    End Sub
    <CommandMethod("AliZomSta")> _
    Public Shared Sub AliZomSta()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then
            Call ZoomSta()
        End If
    End Sub
#End Region

#Region "2D Station Offset"
    ''' <summary>
    ''' CommandFlags.Transparent lets SO2 run while another command is waiting for input. Both
    ''' station-offset commands share StaOffTrans and differ only in the number they pass, 2 here
    ''' and 3 below.
    ''' </summary>
    <CommandMethod("SO2", CommandFlags.Transparent)> _
    Public Shared Sub StaOfs2D()
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then Call StaOffTrans(2)
    End Sub
#End Region

#Region "3D Station Offset"
    <CommandMethod("SO3", CommandFlags.Transparent)> _
    Public Shared Sub StaOfs3D()
        ' Passes 3 to StaOffTrans, with the same gate and transparent flag as SO2.
        If AppLicense.SysLicValidate(eModules.Alignments) = True Then Call StaOffTrans(3)
    End Sub
#End Region

#Region "New Draw Tools"

    <CommandMethod("DrwBufZon")>
    Public Shared Sub DrwBufZon()
        ' The drawing tools check eModules.DwgMenus. Most call DrwCmdUtils, while the map grid and
        ' slope-line tools open forms.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwCmdUtils.BufferZone()
    End Sub
    <CommandMethod("DrwFitLin")>
    Public Shared Sub DrwFitLin()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwCmdUtils.BestFitLine()
    End Sub
    <CommandMethod("DrwMapGrd")>
    Public Shared Sub DrwMapGrd()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New DrwMapGrid)
    End Sub
    <CommandMethod("DrwPlnMid")>
    Public Shared Sub DrwPlnMid()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwCmdUtils.PolylineMidway()
    End Sub
    <CommandMethod("DrwPrkGeo")>
    Public Shared Sub DrwPrkGeo()
        ' Parking is the one drawing tool handled by DrwParkMod rather than DrwCmdUtils.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwParkMod.Parking()
    End Sub
    <CommandMethod("DrwSlpLin")>
    Public Shared Sub DrwSlpLin()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New DrwSlopeLines)
    End Sub
    <CommandMethod("DrwThiPol")>
    Public Shared Sub DrwThiPol()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwCmdUtils.ThiessenPolygons()
    End Sub
    <CommandMethod("DrwTxtAlo")>
    Public Shared Sub DrwTxtAlo()
        ' Text along objects is handled by DrwTxtAlong.ObjectText.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call DrwTxtAlong.ObjectText()
    End Sub

#End Region

#Region "22 Figure Optioons"
    ''' <summary>
    ''' FFV is the only transparent figure command, so it can be entered in the middle of another
    ''' command.
    ''' </summary>
    <CommandMethod("FFV", CommandFlags.Transparent)> _
    Public Shared Sub FigFolVtx()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Follow()
    End Sub
    ''' <summary>
    ''' The figure commands all use the DwgMenus check. Each calls one FigCmdUtils routine, except
    ''' the four that open forms: detail report, link offsets, subdivide and summary report.
    ''' </summary>
    <CommandMethod("FigAreSld")> _
    Public Shared Sub FigAreSld()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.AreaSlide()
    End Sub
    <CommandMethod("FigAutCon")> _
    Public Shared Sub FigAutCon()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Connect()
    End Sub
    <CommandMethod("FigBrkOpt")> _
    Public Shared Sub FigBrkOpt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Break()
    End Sub
    <CommandMethod("FigClsOpt")> _
    Public Shared Sub FigClsOpt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Close()
    End Sub
    <CommandMethod("FigChgOrg")> _
    Public Shared Sub FigChgOrg()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Origin()
    End Sub
    <CommandMethod("FigCnvTyp")> _
    Public Shared Sub FigCnvTyp()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Convert()
    End Sub
    <CommandMethod("FigDelLbl")> _
    Public Shared Sub FigDelLbl()
        ' DeleteLabels is called without the Call keyword, which behaves the same as the calls
        ' around it.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then FigCmdUtils.DeleteLabels()
    End Sub
    <CommandMethod("FigDatOut")> _
    Public Shared Sub FigDatOut()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Output()
    End Sub
    <CommandMethod("FigDetRep")>
    Public Shared Sub FigDetRep()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New FigDetReport)
    End Sub
    <CommandMethod("FigDifCmd")> _
    Public Shared Sub FigDifCmd()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Difference()
    End Sub
    <CommandMethod("FigDrwDay")> _
    Public Shared Sub FigDrwDay()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Daylight()
    End Sub
    <CommandMethod("FigDrwOfs")> _
    Public Shared Sub FigDrwOfs()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Offsets()
    End Sub
    <CommandMethod("FigDrwTrv")> _
    Public Shared Sub FigDrwTrv()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Traverse()
    End Sub
    <CommandMethod("FigElvOpt")> _
    Public Shared Sub FigElvOpt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Elevations()
    End Sub
    <CommandMethod("FigGeoAud")> _
    Public Shared Sub FigGeoAud()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Audit()
    End Sub
    <CommandMethod("FigGrdElv")> _
    Public Shared Sub FigGrdElv()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Grade()
    End Sub
    <CommandMethod("FigLabInf")>
    Public Shared Sub FigLabInf()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Labels()
    End Sub
    <CommandMethod("FigLnkOfs")> _
    Public Shared Sub FigLnkOfs()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New FigLinkOffsets)
    End Sub
    <CommandMethod("FigMrkOpt")> _
    Public Shared Sub FigMrkOpt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Mark()
    End Sub
    <CommandMethod("FigPntRep")> _
    Public Shared Sub FigPntRep()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.PointReport()
    End Sub
    <CommandMethod("FigPrjSur")> _
    Public Shared Sub FigPrjSur()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Project()
    End Sub
    <CommandMethod("FigRemArc")> _
    Public Shared Sub FigRemArc()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.RemoveArcs()
    End Sub
    <CommandMethod("FigResArc")> _
    Public Shared Sub FigResArc()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.RestoreArcs()
    End Sub
    <CommandMethod("FigSelCmd")> _
    Public Shared Sub FigSelCmd()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.SelectBy()
    End Sub
    <CommandMethod("FigSegAdj")> _
    Public Shared Sub FigSegAdj()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Segment()
    End Sub
    <CommandMethod("FigSegRev")> _
    Public Shared Sub FigSegRev()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Reverse()
    End Sub
    <CommandMethod("FigSegStr")> _
    Public Shared Sub FigSegStr()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Straighten()
    End Sub
    <CommandMethod("FigSclOpt")> _
    Public Shared Sub FigSclOpt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Scale()
    End Sub
    <CommandMethod("FigSetClk")> _
    Public Shared Sub FigSetClk()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.SetClkWise()
    End Sub
    <CommandMethod("FigSnpPts")> _
    Public Shared Sub FigSnpPts()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Snap()
    End Sub
    <CommandMethod("FigSubDiv")>
    Public Shared Sub FigSubDiv()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New FigSubdivide)
    End Sub
    <CommandMethod("FigSumRep")> _
    Public Shared Sub FigSumRep()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Application.ShowModalDialog(New FigSumReport)
    End Sub
    <CommandMethod("FigVtxCom")> _
    Public Shared Sub FigVtxCom()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Commit()
    End Sub
    <CommandMethod("FigVtxDel")> _
    Public Shared Sub FigVtxDel()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Delete()
    End Sub
    <CommandMethod("FigVtxDen")> _
    Public Shared Sub FigVtxDen()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Densify()
    End Sub
    <CommandMethod("FigVtxEdt")> _
    Public Shared Sub FigVtxEdt()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Edit()
    End Sub
    <CommandMethod("FigVtxFil")>
    Public Shared Sub FigVtxFil()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Fillet()
    End Sub
    <CommandMethod("FigVtxIns")> _
    Public Shared Sub FigVtxIns()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Insert()
    End Sub
    <CommandMethod("FigVtxLin")> _
    Public Shared Sub FigVtxLin()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Linear()
    End Sub
    <CommandMethod("FigVtxTag")> _
    Public Shared Sub FigVtxTag()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.TagEdit()
    End Sub
    <CommandMethod("FigVtxWed")> _
    Public Shared Sub FigVtxWed()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call FigCmdUtils.Weed()
    End Sub
#End Region

#Region "Geology Commands"
    ''' <summary>
    ''' The geology commands check eModules.Geology, and each opens one form.
    ''' </summary>
    <CommandMethod("GeoBorCol")>
    Public Shared Sub GeoBorCol()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBoreColumns)
    End Sub
    <CommandMethod("GeoBorCyl")>
    Public Shared Sub GeoBorCyl()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBoreCylinders)
    End Sub
    <CommandMethod("GeoBorEdt")>
    Public Shared Sub GeoBorEdt()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBoreEditor)
    End Sub
    <CommandMethod("GeoBorExp")>
    Public Shared Sub GeoBorExp()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBoreExport)
    End Sub
    <CommandMethod("GeoBorImp")>
    Public Shared Sub GeoBorImp()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBoreImport)
    End Sub
    <CommandMethod("GeoBorPts")>
    Public Shared Sub GeoBorPts()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoBorePoints)
    End Sub
    <CommandMethod("GeoBorZom")> _
    Public Shared Sub GeoBorZom()
        ' Unlike the other geology forms, the zoom form is shown modeless. The command returns at
        ' once, and the drawing stays usable while the form is open.
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModelessDialog(New GeoBoreZoom)
    End Sub
    <CommandMethod("GeoStrEdt")>
    Public Shared Sub GeoStrEdt()
        If AppLicense.SysLicValidate(eModules.Geology) = True Then Application.ShowModalDialog(New GeoStrataEditor)
    End Sub
#End Region

#Region "Image Commands"
    <CommandMethod("ImgChgRes")> _
    Public Shared Sub ImgChgRes()
        ' Resolution and WorldCommand need only the DwgMenus check. The geo-insert, GPS update,
        ' symbol, tile and WMS commands also need an assigned drawing system.
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call ImgCmdUtils.Resolution()
    End Sub
    <CommandMethod("ImgGeoIns")> _
    Public Shared Sub ImgGeoIns()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            ' Without Project.SystemAssigned the command prints a notice on the active editor and
            ' does nothing else. The same notice text and True argument are used in each such
            ' branch.
            If Project.SystemAssigned Then
                Call ImgCmdUtils.GeoInsert()
            Else
                EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
            End If
        End If
    End Sub
    <CommandMethod("ImgGpsUpd")>
    Public Shared Sub ImgGpsUpd()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            If Project.SystemAssigned Then
                Call ImgCmdUtils.GpsUpdate()
            Else
                EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
            End If
        End If
    End Sub
    <CommandMethod("ImgLnkIns")>
    Public Shared Sub ImgLnkIns()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            ' Built once in the shared LnkIns field, like the project palette, with its own GUID
            ' and one ImgLinkInspect control. Later runs reuse it and only set it visible.
            If LnkIns Is Nothing Then
                LnkIns = New PaletteSet("ImgLnkIns", New Guid("DC9210A5-BF76-4053-9A8D-D5D906111573"))
                Dim F As New ImgLinkInspect
                LnkIns.Add("ImgLnkIns", F)
                LnkIns.MinimumSize = New System.Drawing.Size(100, 100)
            End If
            LnkIns.Visible = True
        End If
    End Sub
    <CommandMethod("ImgPltRas")>
    Public Shared Sub ImgPltRas()
        ' This command has no check at all and always just prints that the engine lacks support.
        EchoString(ActEdt, "DS> CAD Engine does not support this command !!!", True)
    End Sub
    <CommandMethod("ImgSymPlc")>
    Public Shared Sub ImgSymPlc()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            If Project.SystemAssigned Then
                Application.ShowModalDialog(New ImgSymbols)
            Else
                EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
            End If
        End If
    End Sub
    <CommandMethod("ImgTmsTil")> _
    Public Shared Sub ImgTmsTil()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            If Project.SystemAssigned Then
                Application.ShowModalDialog(New ImgTmsTiles)
            Else
                EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
            End If
        End If
    End Sub
    <CommandMethod("ImgWldCmd")> _
    Public Shared Sub ImgWldCmd()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then Call ImgCmdUtils.WorldCommand()
    End Sub
    <CommandMethod("ImgWmsGet")> _
    Public Shared Sub ImgWmsGet()
        If AppLicense.SysLicValidate(eModules.DwgMenus) = True Then
            If Project.SystemAssigned Then
                Application.ShowModalDialog(New ImgWmsBuild)
            Else
                EchoString(ActEdt, "DS> Current Drawing System Not Assigned!", True)
            End If
        End If
    End Sub
#End Region

#Region "Labels Options Commands"
    ''' <summary>
    ''' The label commands check eModules.Labels and call MapLabels routines.
    ''' </summary>
    <CommandMethod("LabCrdPnt")>
    Public Shared Sub LabCrdPnt()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.CoordBlock()
    End Sub
    <CommandMethod("LabCrdLea")>
    Public Shared Sub LabCrdLea()
        ' The leader tool is given the fixed argument LC1.
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.LeaderTools("LC1")
    End Sub
    <CommandMethod("LabCrvOne")>
    Public Shared Sub LabCrvOne()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.CrvLabOne()
    End Sub
    <CommandMethod("LabCrvPik")>
    Public Shared Sub LabCrvPik()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.CrvLabPik()
    End Sub
    <CommandMethod("LabCrvTbl")>
    Public Shared Sub LabCrvTbl()
        ' The curve and line tables share LineCurveTable. The letter passed, C here and L in
        ' LabLinTbl, is the only difference between them.
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.LineCurveTable("C")
    End Sub
    <CommandMethod("LabDirOne")>
    Public Shared Sub LabDirOne()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.DirDisOne()
    End Sub
    <CommandMethod("LabDirTwo")>
    Public Shared Sub LabDirTwo()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.DirDisTwo()
    End Sub
    <CommandMethod("LabFigDim")>
    Public Shared Sub LabFigDim()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.DimFigureDist()
    End Sub
    <CommandMethod("LabLinObj")>
    Public Shared Sub LabLinObj()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.Objects()
    End Sub
    <CommandMethod("LabLinTbl")>
    Public Shared Sub LabLinTbl()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.LineCurveTable("L")
    End Sub
    <CommandMethod("LabPerOfs")>
    Public Shared Sub LabPerOfs()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.DimPerpOffsets()
    End Sub
    <CommandMethod("LabPlnPrm")>
    Public Shared Sub LabPlnPrm()
        If AppLicense.SysLicValidate(eModules.Labels) = True Then Call MapLabels.PlnLabAdd()
    End Sub
#End Region

End Class
