Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TorneTix

''' <summary>FigLabInf: the figure labels that the regen overrule draws, as the dialog sets them.</summary>
Public Class OverruleTests

    ' A 3D figure down 1 m over 10 m, then up 0.5 m over 20 m, labelled with everything and coloured
    ' from 5 % red, below green; DeleteLabels takes the labels off again.
    <Fact>
    Public Sub FigLabInf_DrawsTheLabelsAtTheRegen_AndDeleteLabelsTakesThemOff()
        ' The overrule object and the switch, as AppStartup sets them at load.
        If AppSupport.AppOvrObj Is Nothing Then AppSupport.AppOvrObj = New RegenOverrule
        Teigha.Runtime.Overrule.Overruling = True
        Dim FigHnd As String = AddEnt(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection({New Point3d(900, 0, 10), New Point3d(910, 0, 9), New Point3d(910, 20, 9.5)}), False))
        Dim IdlHnd As EventHandler = Sub(s, e)
                                         For Each LabDlg In Windows.Forms.Application.OpenForms.OfType(Of FigLabelOpt).ToArray()
                                             For Each ChkBox In {LabDlg.LabPl3, LabDlg.DrwCol, LabDlg.DrwSeg, LabDlg.SegArr, LabDlg.SegGrd, LabDlg.SegDis, LabDlg.DrwVtx, LabDlg.VtxTic, LabDlg.VtxSta, LabDlg.VtxElv}
                                                 ChkBox.Checked = True
                                             Next
                                             LabDlg.WrkGrd.Rows.Add("0", 0, 255, 0) : LabDlg.WrkGrd.Rows.Add("5", 255, 0, 0)
                                             LabDlg.Accept.PerformClick()
                                         Next
                                     End Sub
        AddHandler Windows.Forms.Application.Idle, IdlHnd
        Try
            RunJob(AddressOf FigCmdUtils.Labels)
        Finally
            RemoveHandler Windows.Forms.Application.Idle, IdlHnd
        End Try
        Dim DrwLst = Bricscad.EditorInput.Editor.StubRegenDrawn.Where(Function(d) d.StartsWith("Polyline3d " & FigHnd & ": ")).ToList
        Assert.Contains("Polyline3d " & FigHnd & ": line 900,0,10 - 910,0,9 colour 255,0,0", DrwLst)
        Assert.Contains("Polyline3d " & FigHnd & ": line 910,0,9 - 910,20,9.5 colour 0,255,0", DrwLst)
        For Each TxtStr In {"-10.00%", "2.50%", "10.00", "20.00", "0+00.00", "0+10.00", "0+30.00", "10.000", "9.000", "9.500"}
            Assert.Contains(DrwLst, Function(d) d.Contains(": text """ & TxtStr & """ at "))
        Next
        ' The vertex labels keep the figure's colour, not the last segment's.
        Assert.DoesNotContain(DrwLst, Function(d) d.Contains("""0+10.00""") AndAlso d.Contains(" colour "))
        ' Two segments, three ticks, two arrows of three strokes.
        Assert.Equal(11, DrwLst.Where(Function(d) d.Contains(": line ")).Count)
        RunJob(AddressOf FigCmdUtils.DeleteLabels)
        Assert.DoesNotContain(Bricscad.EditorInput.Editor.StubRegenDrawn, Function(d) d.StartsWith("Polyline3d " & FigHnd & ": "))
    End Sub

End Class
