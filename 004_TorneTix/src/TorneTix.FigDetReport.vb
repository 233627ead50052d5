' Builds an HTML figure detail report for a line, polyline or 3D polyline picked in the drawing,
' and shows it in the form's WebWin browser control. FigSel_Click prompts for the entity, reads
' its vertices into FigDat and calls GenReport. GenReport writes a row per vertex and a row per
' leg with direction, distance, optional curve data and elevation statistics, then summary rows
' for count, area, perimeter, weighted grades and closure. Display options are restored from the
' registry on Load and saved on FormClosing under the same names. Each option change rebuilds the
' report from the stored FigDat without picking again.
#If ACAD Then
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
#Else
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
#End If
Imports System
Imports System.Windows.Forms

Public Class FigDetReport

    ''' <summary>
    ''' True until MainForm_Load has restored all saved options; handlers check it so that setting
    ''' control values during load does not start report builds.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Set once a figure has been picked and reported; NumDec and the show toggles only rebuild the
    ''' report after this.
    ''' </summary>
    Private FigPik As Boolean = False
    ''' <summary>
    ''' Vertices of the picked figure, each with a point and the bulge of the leg that starts at it.
    ''' It stays Nothing until a pick succeeds, and GenReport returns early while it is.
    ''' </summary>
    Private FigDat As List(Of TorneTix.Vertex3d)

    ''' <summary>
    ''' Help topic key passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "FigDetRep"

    ''' <summary>
    ''' Hides the form so the user can pick in the drawing, then shows it again whether the pick
    ''' succeeded or was cancelled. Only lines, polylines and 3D polylines are accepted, including
    ''' those on locked layers.
    ''' </summary>
    Private Sub FigSel_Click(sender As System.Object, e As System.EventArgs) Handles FigSel.Click

        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        Dim PEO As New PromptEntityOptions(vbLf + "DS> Select Figure: ")
        PEO.SetRejectMessage(vbLf + "DS> Selection Error !")
        PEO.AddAllowedClass(GetType(Line), True)
        PEO.AddAllowedClass(GetType(Polyline), True)
        PEO.AddAllowedClass(GetType(Polyline3d), True)
        PEO.AllowObjectOnLockedLayer = True
        Dim PER As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(PEO)
        ' On cancel or a rejected pick, FigDat and the report already shown stay as they were.
        ' KeyPreview is set again so Escape still closes the form.
        If PER.Status <> PromptStatus.OK Then
            SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
            KeyPreview = True
            Return
        End If
        Dim FigId As ObjectId = PER.ObjectId
#If ACAD Then
        Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
#Else
        Using Trans As Teigha.DatabaseServices.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
#End If
#If ACAD Then
            ' The entity is opened for read only, and the report is built while the transaction is
            ' still open.
            Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity = Trans.GetObject(FigId, OpenMode.ForRead)
#Else
            Dim Ent As Teigha.DatabaseServices.Entity = Trans.GetObject(FigId, OpenMode.ForRead)
#End If
            FigDat = SupExtFigures.GetData(Ent)
            ' A closed entity repeats its first vertex at the end so the loop also walks the
            ' closing leg (one ending on its start has it already). The vertex count in the
            ' report therefore includes this duplicate.
            If SupExtEntity.IsClosed(Ent) AndAlso Not Vertex3dList.IsClosed(FigDat) Then FigDat.Add(FigDat(0))
            GenReport()
            ' FigPik is set after the first report so that later option changes rebuild from
            ' FigDat.
            FigPik = True
        End Using
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
        KeyPreview = True

    End Sub

    ''' <summary>
    ''' Rebuilds the whole report from FigDat and the current option controls; FigDat is the only
    ''' thing kept from earlier builds. Header cells and body cells are appended under the same
    ''' conditions and in the same order. Any new column must therefore be added in the header
    ''' block, in the leg row and, where needed, in the padding cells of both row kinds.
    ''' </summary>
    Private Sub GenReport()

        If FigDat Is Nothing Then Return

#If ACAD Then
        Dim CurDat As String = CStr(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGPREFIX")) + CStr(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DWGNAME"))
#Else
        Dim CurDat As String = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("DWGPREFIX")) + CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("DWGNAME"))
#End If

        ' When any vertex has a bulge, the Curve Data column is added and every leg row fills it,
        ' with an empty cell on straight legs, so the columns stay aligned.
        Dim HasCrv As Boolean = Vertex3dList.HasBulges(FigDat)

        ' Numeric format built from the decimal count in NumDec and the UseCom option, used for
        ' coordinates, distances and most figures.
        Dim StrFmt As String = TorneTix.SupGenFormat.FormatStr(CInt(NumDec.Text), UseCom.Checked)
        ' Only the first character of the font size text becomes the HTML size, so the default "2
        ' (10 pt)" gives size='2'.
        Dim FntBeg As String = "<font face='" + FntNam.Text + "' size='" + FntSiz.Text.Substring(0, 1) + "'>"
        Dim FntEnd As String = "</font>"

        ' Cell wrappers: each prefix opens a header or data cell with the font and a non-breaking
        ' space, and each suffix closes it, so every value has one space of padding on each side.
        Dim ChdTh As String = "<th>" + FntBeg + "&nbsp;"
        Dim ChdHd As String = "&nbsp;" + FntEnd + "</th>"
        Dim ChdBg As String = "<td>" + FntBeg + "&nbsp;"
        Dim ChdEn As String = "&nbsp;" + FntEnd + "</td>"

        ' Prefix for the curve in and out labels, giving "BrgIn:" or "AziIn:" according to the
        ' azimuth or bearing setting.
        Dim Deg As String = CStr(IIf(TorneTix.MapDefault.GenUseAzi, "Azi", "Brg"))

        Dim Sb As New System.Text.StringBuilder(100000)
        Sb.Append("<html><body>")
        Sb.Append("<title>" + CurDat + "</title>")
        Sb.Append(FntBeg + "<b>Figure Detail Report</b>" + FntEnd + "<br>")
        Sb.Append(FntBeg + "<b>" + CurDat + "</b>" + FntEnd + "<br>")
        Sb.Append(FntBeg + Format(Now, "Long Date") + "  " + Format(Now, "Long Time") + FntEnd + "<br>")

        Sb.Append("<table style='border-collapse: collapse' border='0' bordercolor='#000000' cellpadding='0'>")

        Sb.Append("<tr>")
        If ShoCrd.Checked Then
            Sb.Append(ChdTh + "Northing" + ChdHd)
            Sb.Append(ChdTh + "Easting" + ChdHd)
        End If
        If ShoElv.Checked Then
            Sb.Append(ChdTh + "Elevation" + ChdHd)
        End If
        Sb.Append(ChdTh + CStr(IIf(TorneTix.MapDefault.GenUseAzi, "Azimith", "Bearing")) + ChdHd)
        Sb.Append(ChdTh + "Distance" + ChdHd)
        If HasCrv Then
            Sb.Append(ChdTh + "Curve&nbsp;Data" + ChdHd)
        End If
        If ShoElv.Checked Then
            If SlpTog.Checked Then
                Sb.Append(ChdTh + "Slope" + ChdHd)
            End If
            If VerTog.Checked Then
                Sb.Append(ChdTh + "Vert" + ChdHd)
            End If
            If GrdTog.Checked Then
                Sb.Append(ChdTh + "Grade" + ChdHd)
            End If
            If DegTog.Checked Then
                Sb.Append(ChdTh + "Degree" + ChdHd)
            End If
            If RatTog.Checked Then
                Sb.Append(ChdTh + "Ratio" + ChdHd)
            End If
        End If
        Sb.Append("</tr>")

        Sb.Append("<br>")

#If ACAD Then
        ' BegPnt is the first vertex. CloPnt starts there and is walked leg by leg to measure the
        ' closure.
        Dim BegPnt As Autodesk.AutoCAD.Geometry.Point3d = FigDat.Item(0).Point
#Else
        Dim BegPnt As Teigha.Geometry.Point3d = FigDat.Item(0).Point
#End If
#If ACAD Then
        Dim CloPnt As Autodesk.AutoCAD.Geometry.Point3d = BegPnt
#Else
        Dim CloPnt As Teigha.Geometry.Point3d = BegPnt
#End If

        Dim Ctr As Integer
        Dim VrtLen As Double
#If ACAD Then
        Dim ChdMid As Autodesk.AutoCAD.Geometry.Point3d
#Else
        Dim ChdMid As Teigha.Geometry.Point3d
#End If
#If ACAD Then
        Dim VrtMid As Autodesk.AutoCAD.Geometry.Point3d
#Else
        Dim VrtMid As Teigha.Geometry.Point3d
#End If
#If ACAD Then
        Dim VrtFmA As Autodesk.AutoCAD.Geometry.Point3d
#Else
        Dim VrtFmA As Teigha.Geometry.Point3d
#End If
#If ACAD Then
        Dim VrtFmB As Autodesk.AutoCAD.Geometry.Point3d
#Else
        Dim VrtFmB As Teigha.Geometry.Point3d
#End If
        Dim ChdStr As String
        Dim ChdLen As Double
        Dim ChdFmt As String
        Dim FigLen As Double
        Dim ToSumDist As Double
        Dim WtgDeg As Double
        Dim WtgTot As Double
        Dim WtgRat As Double
        Dim WtgLen As Double
        ' Each pass writes an optional vertex row for FigDat(Ctr) and, except at the last vertex,
        ' a leg row for the leg from Ctr to Ctr+1. A figure with n vertices therefore gets n-1 leg
        ' rows.
        For Ctr = 0 To FigDat.Count - 1

            ' Vertex rows only appear when coordinates or elevations are shown. Y is written as
            ' Northing and X as Easting.
            If (ShoCrd.Checked Or ShoElv.Checked) Then
                Sb.Append("<tr>")
                If ShoCrd.Checked Then
                    Sb.Append(ChdBg + Format(FigDat(Ctr).Point.Y, StrFmt) + ChdEn)
                    Sb.Append(ChdBg + Format(FigDat(Ctr).Point.X, StrFmt) + ChdEn)
                End If
                If ShoElv.Checked Then
                    Sb.Append(ChdBg + Format(FigDat(Ctr).Point.Z, StrFmt) + ChdEn)
                End If
                Sb.Append("</tr>")
                Sb.AppendLine()
            End If

            If Ctr < (FigDat.Count - 1) Then
                Sb.Append("<tr>")

                ' Leg rows begin with empty cells under the coordinate and elevation columns so
                ' that direction and distance line up with their headers.
                If ShoCrd.Checked Then
                    Sb.Append("<td>&nbsp;</td>")
                    Sb.Append("<td>&nbsp;</td>")
                End If
                If ShoElv.Checked Then
                    Sb.Append("<td>&nbsp;</td>")
                End If


                VrtFmA = FigDat(Ctr + 0).Point
                VrtFmB = FigDat(Ctr + 1).Point
                ChdMid = SupExtPoint3d.HalfWayTo(VrtFmA, VrtFmB)

                Dim VrtAzi As Double = TorneTix.SupGenMath.Azimuth(VrtFmA, VrtFmB)
                Dim VrtDeg As String = CStr(IIf(TorneTix.MapDefault.GenUseAzi, TorneTix.SupGenFormat.FmtDmsAng(VrtAzi, 0), TorneTix.SupGenFormat.FmtBearing(VrtAzi, 0, 0)))

                ' With False as the third argument, Distance gives the horizontal length; it is
                ' called with True further down for the slope length.
                VrtLen = TorneTix.SupGenMath.Distance(VrtFmA, VrtFmB, False)
                ChdStr = Format(VrtLen, StrFmt)
                VrtMid = SupExtPoint3d.HalfWayTo(VrtFmA, VrtFmB)

                ' CloPnt is advanced using the direction and distance text just written to the
                ' report, converted back to numbers. The closure therefore measures how far the
                ' reported, rounded values miss the start point, not the exact geometry. At three
                ' decimals, a leg of 100.0004 moves CloPnt by 100.000.
                CloPnt = SupGenMath.PntPolar(CloPnt, SupGenConvert.Brg2Az(VrtDeg), SupExtStrings.ToDouble(ChdStr), Double.MinValue)

                Sb.Append(ChdBg.Replace("<td>", "<td valign='top' nowrap>") + VrtDeg.Replace(" ", "&nbsp;") + ChdEn)
                Sb.Append(ChdBg.Replace("<td>", "<td valign='top' align='right'>") + ChdStr + ChdEn)

                ChdLen = 0

                ' Curve data comes from a GenCurve solved from the bulge and the chord length.
                ' ArcMid replaces the chord midpoint in VrtMid so the elevation block below fits
                ' its arc through the arc midpoint. ArcLen becomes this leg's share of FigLen.
                If HasCrv Then
                    If (FigDat.Item(Ctr).Bulge <> 0) Then
                        ChdFmt = ""
                        Dim Crv As New GenCurve("BC", FigDat.Item(Ctr).Bulge, VrtLen)
                        ' If GenCurve does not solve, the cell is written empty and ChdLen stays
                        ' 0, so this leg adds nothing to FigLen.
                        If Crv.CrvSol Then
                            Crv.BegPnt = VrtFmA
                            Crv.EndPnt = VrtFmB
                            Crv.SolvePoints()
                            VrtMid = Crv.ArcMid
                            ChdLen = Crv.ArcLen
#If ACAD Then
                            Dim CtrPnt As Autodesk.AutoCAD.Geometry.Point3d
#Else
                            Dim CtrPnt As Teigha.Geometry.Point3d
#End If
                            ' The center is offset from the chord midpoint by Radius minus the
                            ' middle ordinate, which is the distance from center to chord: with
                            ' radius 50 and middle ordinate 5 the offset is 45. A positive bulge
                            ' turns the offset 270 degrees from the chord direction and a negative
                            ' bulge 90 degrees, placing the center on opposite sides.
                            If (FigDat.Item(Ctr).Bulge > 0) Then
                                CtrPnt = TorneTix.SupGenMath.PntPolar(ChdMid, TorneTix.SupGenMath.Azimuth(VrtFmA, VrtFmB) + 270, Crv.Radius - Crv.MidOrd, Double.MinValue)
                            Else
                                CtrPnt = TorneTix.SupGenMath.PntPolar(ChdMid, TorneTix.SupGenMath.Azimuth(VrtFmA, VrtFmB) + 90, Crv.Radius - Crv.MidOrd, Double.MinValue)
                            End If
                            If ShoCrd.Checked Then
                                ChdFmt = ChdFmt + "Center:&nbsp;N:" + Format(CtrPnt.Y, StrFmt) + "&nbsp;E:" + Format(CtrPnt.X, StrFmt) + " "
                            End If
                            ' The in direction runs from the start point to the center and the out
                            ' direction from the center to the end point, so both follow radial
                            ' lines.
                            Dim IngAzi As Double = SupGenMath.Azimuth(VrtFmA, CtrPnt)
                            Dim EgrAzi As Double = SupGenMath.Azimuth(CtrPnt, VrtFmB)
                            Dim IngDeg As String
                            Dim EgrDeg As String
                            If TorneTix.MapDefault.GenUseAzi Then
                                IngDeg = TorneTix.SupGenFormat.FmtDmsAng(IngAzi, 0)
                                EgrDeg = TorneTix.SupGenFormat.FmtDmsAng(EgrAzi, 0)
                            Else
                                IngDeg = TorneTix.SupGenFormat.FmtBearing(IngAzi, 0, 0)
                                EgrDeg = TorneTix.SupGenFormat.FmtBearing(EgrAzi, 0, 0)
                            End If
                            ChdFmt = ChdFmt + Deg + "In:&nbsp;" + IngDeg.Replace(" ", "&nbsp;") + " "
                            ChdFmt = ChdFmt + Deg + "Out:&nbsp;" + EgrDeg.Replace(" ", "&nbsp;") + " "
                            ChdFmt = ChdFmt + "ArcLen:&nbsp;" + Format(Crv.ArcLen, StrFmt) + " "
                            ChdFmt = ChdFmt + "ChdLen:&nbsp;" + Format(Crv.ChdDis, StrFmt) + " "
                            ChdFmt = ChdFmt + "Delta:&nbsp;" + TorneTix.SupGenFormat.FmtDmsAng(Crv.TotDeg, 0) + " "
                            ChdFmt = ChdFmt + "Radius:&nbsp;" + Format(Crv.Radius, StrFmt) + " "
                            ChdFmt = ChdFmt + "Tangent:&nbsp;" + Format(Crv.TanLen, StrFmt)
                        End If
                        ' The padding is stripped so the long curve text can wrap at the plain
                        ' spaces between items. The &nbsp; inside each item keeps its label and
                        ' value together.
                        Sb.Append(ChdBg.Replace("&nbsp;", "") + ChdFmt + ChdEn.Replace("&nbsp;", ""))
                    Else
                        Sb.Append("<td>&nbsp;</td>")
                        ChdLen = VrtLen
                    End If
                Else
                    ChdLen = VrtLen
                End If

                ' FigLen uses arc length on curves and horizontal length on straight legs. It is
                ' the divisor for the closure ratio.
                FigLen += ChdLen

                ' Elevation statistics for the leg. On a curve, the arc through start, arc
                ' midpoint and end gives separate plan and 3D lengths. On a straight leg they are
                ' the horizontal and slope distances between the end points.
                If ShoElv.Checked Then
                    Dim CrvFmt As String = ""
                    Dim ArcLen2D As Double
                    Dim ArcLen3D As Double
                    If FigDat.Item(Ctr).Bulge <> 0 Then
                        Using CrvArc As CircularArc3d = New CircularArc3d(VrtFmA, VrtMid, VrtFmB)
                            ArcLen2D = SupExtCircularArc.ArcLength2D(CrvArc)
                            ArcLen3D = SupExtCircularArc.ArcLength3D(CrvArc)
                        End Using
                    Else
                        ArcLen2D = SupGenMath.Distance(VrtFmA, VrtFmB, False)
                        ArcLen3D = SupGenMath.Distance(VrtFmA, VrtFmB, True)
                    End If
                    ToSumDist += ArcLen3D
                    ' Grade is rise over plan length in percent, slope is its angle, and ratio is
                    ' plan length per unit of rise. A leg rising 2 over 100 gives grade 2, slope
                    ' about 1.146 degrees and ratio 50. Grade and slope are 0 when there is no
                    ' plan length, and the ratio is 0 on a level leg.
                    Dim VrtDlt As Double = VrtFmB.Z - VrtFmA.Z
                    Dim VrtGrd As Double = IIf(ArcLen2D > 0, VrtDlt / ArcLen2D * 100, 0)
                    Dim SlpDeg As Double = IIf(ArcLen2D > 0, SupGenConvert.Rad2Deg(Math.Atan(VrtDlt / ArcLen2D)), 0)
                    Dim VrtRat As Double = IIf(VrtDlt <> 0, Math.Abs(ArcLen2D) / Math.Abs(VrtDlt), 0)

                    ' A leg whose grade falls outside OutMin or OutMax still shows its own values
                    ' but is left out of the weighted averages. When a box fails
                    ' SupExtStrings.IsValid, that bound is not applied.
                    Dim InRang As Boolean = True
                    If SupExtStrings.IsValid(OutMin.Text) Then
                        If VrtGrd < SupExtStrings.ToDouble(OutMin.Text) Then InRang = False
                    End If
                    If SupExtStrings.IsValid(OutMax.Text) Then
                        If VrtGrd > SupExtStrings.ToDouble(OutMax.Text) Then InRang = False
                    End If
                    ' Each value is weighted by plan length, so each summary is the sum of value
                    ' times length over the total length. Legs of 100 at 2% and 50 at 8% give (200
                    ' + 400) / 150 = 4%.
                    If InRang Then
                        WtgDeg += SlpDeg * ArcLen2D
                        WtgTot += VrtGrd * ArcLen2D
                        WtgRat += VrtRat * ArcLen2D
                        WtgLen += ArcLen2D
                    End If

                    If SlpTog.Checked Then
                        Sb.Append(ChdBg + ArcLen3D.ToString(StrFmt) + ChdEn)
                    End If
                    If VerTog.Checked Then
                        Sb.Append(ChdBg + VrtDlt.ToString(StrFmt) + ChdEn)
                    End If
                    If GrdTog.Checked Then
                        Sb.Append(ChdBg + VrtGrd.ToString(StrFmt) + ChdEn)
                    End If
                    If DegTog.Checked Then
                        Sb.Append(ChdBg + SlpDeg.ToString(StrFmt) + ChdEn)
                    End If
                    If RatTog.Checked Then
                        Sb.Append(ChdBg + VrtRat.ToString(StrFmt) + ChdEn)
                    End If
                End If
                Sb.Append("</tr>")
                Sb.AppendLine()
            End If
        Next
        Sb.Append("</table>")

        Sb.Append("<table style='border-collapse: collapse' border='0' bordercolor='#000000' cellpadding='0'>")
        Sb.Append("<tr>")
        ' The summary rows form a separate two-column table of labels and values.
        Sb.Append(ChdBg + "Vertices:" + ChdEn)
        Sb.Append(ChdBg + FigDat.Count.ToString + ChdEn)
        Sb.Append("</tr>")

        ' Area and acres only appear when the vertex list ends on its start. This includes closed
        ' entities, because FigSel_Click appends the first vertex to them.
        If Vertex3dList.IsClosed(FigDat) Then
            Sb.Append("<tr>")
            Sb.Append(ChdBg + "Area:" + ChdEn)
            Sb.Append(ChdBg + Vertex3dList.Area(FigDat).ToString(StrFmt) + ChdEn)
            Sb.Append("</tr>")

#If ACAD Then
            ' INSUNITS 2 means the drawing units are feet, so the area is divided by 43560 square
            ' feet per acre.
            If SupExtStrings.ToInteger(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("INSUNITS").ToString) = 2 Then
#Else
            If SupExtStrings.ToInteger(Bricscad.ApplicationServices.Application.GetSystemVariable("INSUNITS").ToString) = 2 Then
#End If
                Sb.Append("<tr>")
                Sb.Append(ChdBg + "Acres:" + ChdEn)
                Sb.Append(ChdBg + SupGenDouble.DivideBy(Vertex3dList.Area(FigDat), 43560).ToString(StrFmt) + ChdEn)
                Sb.Append("</tr>")
            End If
        End If

        Sb.Append("<tr>")
        Sb.Append(ChdBg + "Perimeter:" + ChdEn)
        Sb.Append(ChdBg + Vertex3dList.Length(FigDat).ToString(StrFmt) + ChdEn)
        Sb.Append("</tr>")
        ' Slope Dist totals the 3D length of every leg. Each weighted row divides its sum from the
        ' loop by the total in-range plan length.
        If ShoElv.Checked Then
            If SlpTog.Checked Then
                Sb.Append("<tr>")
                Sb.Append(ChdBg + "Slope Dist:" + ChdEn)
                Sb.Append(ChdBg + ToSumDist.ToString(StrFmt) + ChdEn)
                Sb.Append("</tr>")
            End If
            If GrdTog.Checked Then
                Sb.Append("<tr>")
                Sb.Append(ChdBg + "Weighted (Grd):" + ChdEn)
                Sb.Append(ChdBg + SupGenDouble.DivideBy(WtgTot, WtgLen).ToString(StrFmt) + "%" + ChdEn)
                Sb.Append("</tr>")
            End If
            If DegTog.Checked Then
                Sb.Append("<tr>")
                Sb.Append(ChdBg + "Weighted (Deg):" + ChdEn)
                Sb.Append(ChdBg + SupGenDouble.DivideBy(WtgDeg, WtgLen).ToString(StrFmt) + "°" + ChdEn)
                Sb.Append("</tr>")
            End If
            If RatTog.Checked Then
                Sb.Append("<tr>")
                Sb.Append(ChdBg + "Weighted (Rat):" + ChdEn)
                ' The weighted ratio is rounded to a whole number, so 3.4 is written as "3:1".
                Sb.Append(ChdBg + SupGenDouble.DivideBy(WtgRat, WtgLen).ToString("F0") + ":1" + ChdEn)
                Sb.Append("</tr>")
            End If
        End If


        Sb.Append("<tr>")

        ' An open figure reports the horizontal gap from its last vertex back to its first, always
        ' at four decimals.
        If Not Vertex3dList.IsClosed(FigDat) Then
            Dim VrtLen1 As Double = TorneTix.SupGenMath.Distance(FigDat.Item(FigDat.Count - 1).Point, FigDat.Item(0).Point, False)
            Sb.Append("<tr>")
            Sb.Append(ChdBg + "Open Gap:" + ChdEn)
            Sb.Append(ChdBg + VrtLen1.ToString("F4") + ChdEn)
            Sb.Append("</tr>")
        Else
            ' The closing direction runs from the end of the walk of reported values back to the
            ' first vertex. It is always written as a bearing, whatever the azimuth setting.
            Sb.Append("<tr>")
            Sb.Append(ChdBg + "Closing Direction:" + ChdEn)
            Sb.Append(ChdBg + SupGenFormat.FmtBearing(SupGenMath.Azimuth(CloPnt, BegPnt), 0, 0) + ChdEn)
            Sb.Append("</tr>")
            Sb.Append("<tr>")
            Sb.Append(ChdBg + "Closure Error:" + ChdEn)
            Sb.Append(ChdBg + SupGenMath.Distance(CloPnt, BegPnt, False).ToString("0.000") + ChdEn)
            Sb.Append("</tr>")
            ' The closure ratio is figure length over closure error: a length of 1000 with an
            ' error of 0.05 gives 1/20000. Ratios above one million are written as 1/1000000+, and
            ' a zero error as 1/Infinity.
            Dim CloErr As Double = SupGenMath.Distance(CloPnt, BegPnt, False)
            Dim CloErz As String = "1/Infinity"
            If CloErr > 0 Then
                Dim CloRat As Double = FigLen / CloErr
                If CloRat > 1000000 Then
                    CloErz = "1/1000000+"
                Else
                    CloErz = "1/" + CloRat.ToString("0")
                End If
            End If
            Sb.Append("<tr>")
            Sb.Append(ChdBg + "Closure Ratio:" + ChdEn)
            Sb.Append(ChdBg + CloErz + ChdEn)
            Sb.Append("</tr>")
        End If
        Sb.Append("</tr>")

        Sb.Append("<br>")

        Sb.Append("</table>")

        Sb.Append("</body></html>")

        ' Setting DocumentText starts an asynchronous load. The loop pumps messages until the
        ' browser is no longer busy, so layout resumes and focus moves only once the new report is
        ' in place.
        WebWin.SuspendLayout()
        WebWin.DocumentText = Sb.ToString
        Do While WebWin.IsBusy
            SupGenSystem.DoEvents()
        Loop
        WebWin.ResumeLayout()
        WebWin.Focus()
        SupGenSystem.DoEvents()

    End Sub

    ''' <summary>
    ''' Saves every report option under the same registry names that MainForm_Load reads, so the
    ''' next session opens with the same settings.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "ShoCrd", ShoCrd.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "ShoElv", ShoElv.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "FntNam", FntNam.Text)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "FntSiz", FntSiz.Text)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "NumDec", NumDec.Text)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "UseCom", UseCom.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "SlpTog", SlpTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "VerTog", VerTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "GrdTog", GrdTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DegTog", DegTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "RatTog", RatTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "OutMin", OutMin.Text)
        SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "OutMax", OutMax.Text)

    End Sub

    ''' <summary>
    ''' Escape closes the form. KeyPreview lets the form see the key before the focused control
    ''' does.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Applies the dark theme when the editor uses one, fills the font list with the installed
    ''' families, then restores saved options, using defaults on a first run. IsInit is cleared last
    ''' so that none of these restores rebuilds the report.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "MapWorks " + Me.Text

        For Each FamInf As System.Drawing.FontFamily In System.Drawing.FontFamily.Families
            FntNam.Items.Add(FamInf.Name)
        Next
        ShoCrd.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "ShoCrd", False)
        ShoElv.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "ShoElv", False)
        FntNam.Text = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "FntNam", "Arial")
        FntSiz.Text = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "FntSiz", "2 (10 pt)")
        NumDec.Text = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "NumDec", "3")
        UseCom.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "UseCom", False)
        SlpTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "SlpTog", True)
        VerTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "VerTog", True)
        GrdTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "GrdTog", True)
        DegTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DegTog", False)
        RatTog.Checked = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "RatTog", False)
        OutMin.Text = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "OutMin", "-45.0")
        OutMax.Text = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "OutMax", "45.0")

        ' LowBar is shown only while elevations are shown, the same rule ShoTog_Click applies
        ' after a pick.
        LowBar.Visible = ShoElv.Checked

        KeyPreview = True
        IsInit = False

    End Sub

    ''' <summary>
    ''' Font changes rebuild once loading is done. GenReport returns at once if no figure has been
    ''' picked.
    ''' </summary>
    Private Sub FntNam_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles FntNam.SelectedIndexChanged
        If Not IsInit Then GenReport()
    End Sub

    Private Sub FntSiz_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles FntSiz.SelectedIndexChanged
        If Not IsInit Then GenReport()
    End Sub

    ''' <summary>
    ''' NumDec and the show toggles check FigPik instead of IsInit, so they only rebuild once a
    ''' figure exists.
    ''' </summary>
    Private Sub NumDec_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles NumDec.SelectedIndexChanged
        If FigPik Then GenReport()
    End Sub

    ''' <summary>
    ''' Shared by ShoCrd and ShoElv. After a pick, LowBar visibility follows ShoElv before the
    ''' report is rebuilt.
    ''' </summary>
    Private Sub ShoTog_Click(sender As System.Object, e As System.EventArgs) Handles ShoCrd.Click, ShoElv.Click
        If FigPik Then
            LowBar.Visible = ShoElv.Checked
            GenReport()
        End If
    End Sub

    ''' <summary>
    ''' Each toolbar button hands the WebWin content to a SupExtWebBrowser helper or dialog, so it
    ''' works on whatever report is currently shown.
    ''' </summary>
    Private Sub TbrBro_Click(sender As System.Object, e As System.EventArgs) Handles TbrBro.Click
        SupExtWebBrowser.SendToBrowser(WebWin)
    End Sub

    Private Sub TbrCpy_Click(sender As System.Object, e As System.EventArgs) Handles TbrCpy.Click
        SupExtWebBrowser.SendToClipboard(WebWin)
    End Sub

    Private Sub TbrExl_Click(sender As System.Object, e As System.EventArgs) Handles TbrExl.Click
        SupExtWebBrowser.SendToExcel(WebWin)
    End Sub

    Private Sub TbrHlp_Click(sender As System.Object, e As System.EventArgs) Handles TbrHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TbrSav_Click(sender As System.Object, e As System.EventArgs) Handles TbrSav.Click
        WebWin.ShowSaveAsDialog()
    End Sub

    Private Sub TbrWrd_Click(sender As System.Object, e As System.EventArgs) Handles TbrWrd.Click
        SupExtWebBrowser.SendToWord(WebWin)
    End Sub

    ''' <summary>
    ''' Runs without a guard. Before a pick, GenReport returns at once because FigDat is Nothing.
    ''' </summary>
    Private Sub UseCom_Click(sender As System.Object, e As System.EventArgs) Handles UseCom.Click
        GenReport()
    End Sub

    ''' <summary>
    ''' Column toggles rebuild once loading is done. While elevations are hidden they change no
    ''' columns, but the report is still rebuilt.
    ''' </summary>
    Private Sub SlpTog_Click(sender As Object, e As EventArgs) Handles SlpTog.Click
        If Not IsInit Then GenReport()
    End Sub

    Private Sub VerTog_Click(sender As Object, e As EventArgs) Handles VerTog.Click
        If Not IsInit Then GenReport()
    End Sub

    Private Sub GrdTog_Click(sender As Object, e As EventArgs) Handles GrdTog.Click
        If Not IsInit Then GenReport()
    End Sub

    Private Sub DegTog_Click(sender As Object, e As EventArgs) Handles DegTog.Click
        If Not IsInit Then GenReport()
    End Sub

    Private Sub RatTog_Click(sender As Object, e As EventArgs) Handles RatTog.Click
        If Not IsInit Then GenReport()
    End Sub

End Class
