' Drives a dialog that collects settings for sampling points from a .las or .laz LiDAR file along
' an alignment. On load it restores the last settings from the registry and fills the
' drawing-type, layer and alignment lists. Choosing an alignment refills the series list, and
' closing the dialog writes most settings back. Pick buttons let the user take the alignment or
' series from an entity in the drawing. Two helpers order OffsetPoint values, either by PrmVal
' through a comparison or as a nearest-neighbour chain.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.AutoCAD.Colors

Partial Public Class SecSampleLidar
    Private AliDic As New Dictionary(Of String, ObjectId)
    ''' <summary>
    ''' Serves as the registry subkey for every saved setting and as the help topic key, so changing
    ''' it loses previously saved values.
    ''' </summary>
    Private ObjKey As String = "SecSmpLid"
    Public Sub New()
        InitializeComponent()
        ' Accept's click is wired here in code, while the other buttons use Handles clauses.
        AddHandler Accept.Click, AddressOf Accept_Click
    End Sub
    Private Sub AliLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliLst.SelectedIndexChanged
        ' The transaction stays open while GetInfo and GetSeriesNames read database objects; it is
        ' disposed without Commit because nothing is written.
        Using AcTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim AliInf As AlignInfo = GetInfo(AliLst.Text)
            Dim SerNam As List(Of String) = GetSeriesNames(AliInf.HorOid)
            SerLst.Items.Clear()
            SerLst.Items.AddRange(SerNam.ToArray)
            ' Only selects when series exist, because index 0 is out of range on an empty list.
            If SerLst.Items.Count > 0 Then
                SerLst.SelectedIndex = CInt(0)
            End If
        End Using
    End Sub
    Private Sub AliPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AliPik.Click
        ' Hides the dialog so the user can pick in the drawing; FormShow below runs whatever the
        ' prompt status is, so the dialog always comes back.
        FormHide(ActEdt, Me, False)
        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then
            Dim EntOid As ObjectId = EntRes.ObjectId
            Using AcTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim AliZer As AlignInfo = Alignments.GetInfo(EntOid)
                ' A picked entity that is not an alignment yields an invalid HorOid, and then
                ' nothing changes.
                If AliZer.HorOid.IsValid = True Then
                    AliLst.Text = AliZer.AliNam
                    EchoString(ActEdt, "DS> Alignment: " & AliZer.AliNam & " (" & AliZer.BegSta.ToString("0.00") & " > " & AliZer.EndSta.ToString("0.00") & ")", True)
                End If
            End Using
        End If
        FormShow(ActEdt, Me, False)
    End Sub
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub DrwLst_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DrwLst.SelectedIndexChanged
        ' For "SectionPoly" snapping is forced on and locked; any other choice unlocks the box but
        ' keeps its current state.
        If DrwLst.Text = "SectionPoly" Then
            SnpLin.Checked = True
            SnpLin.Enabled = False
        Else
            SnpLin.Enabled = True
        End If
    End Sub
    Private Sub FilSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilSel.Click
        Using OpnFilDlg As New OpenFileDialog
            ' The first filter entry covers both extensions, so the dialog opens showing .las and
            ' .laz files together.
            OpnFilDlg.Filter = "All Supported Formats|*.las;*.laz" & _
                               "|Lidar Format File (*.las)|*.las" & _
                               "|Lidar Compressed File (*.laz)|*.laz"
            OpnFilDlg.Title = "Select Lidar File"
            Dim ResVal As DialogResult = OpnFilDlg.ShowDialog
            If ResVal = System.Windows.Forms.DialogResult.OK Then
                FilNam.Text = OpnFilDlg.FileName
            End If
        End Using
    End Sub
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Saves seven settings; the file name and alignment are not persisted, so they start empty
        ' on each opening.
        RegPutValue("MapWorks", ObjKey, "DrwLst", DrwLst.Text)
        RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        RegPutValue("MapWorks", ObjKey, "OfsTol", OfsTol.Text)
        RegPutValue("MapWorks", ObjKey, "ClsStr", ClsStr.Text)
        RegPutValue("MapWorks", ObjKey, "SnpLin", SnpLin.Checked)
        RegPutValue("MapWorks", ObjKey, "OrdOfs", OrdOfs.Checked)
        RegPutValue("MapWorks", ObjKey, "OrdCha", OrdCha.Checked)
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text
        ' The fourth argument is the default used when nothing has been saved yet.
        OfsTol.Text = RegGetValue("MapWorks", ObjKey, "OfsTol", "5.0")
        ClsStr.Text = RegGetValue("MapWorks", ObjKey, "ClsStr", "2")
        DrwLay.Text = RegGetValue("MapWorks", ObjKey, "DrwLay", "LidarSamples")
        SnpLin.Checked = RegGetValue("MapWorks", ObjKey, "SnpLin", True)
        OrdOfs.Checked = RegGetValue("MapWorks", ObjKey, "OrdOfs", True)
        OrdCha.Checked = RegGetValue("MapWorks", ObjKey, "OrdCha", False)
        ' Items are added before the saved text is restored, so the stored choice matches an
        ' existing entry.
        DrwLst.Items.AddRange(New String() {"3dPolyline", "Points"})
        DrwLst.Text = RegGetValue("MapWorks", ObjKey, "DrwLst", "3dPolyline")
        Using AcTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
            Dim AliNam As List(Of String) = GetList()
            AliLst.Items.AddRange(AliNam.ToArray)
        End Using
        ' With no alignments in the drawing there is nothing to sample, so Accept is disabled.
        If AliLst.Items.Count > 0 Then
            AliLst.SelectedIndex = 0
        Else
            Accept.Enabled = False
        End If
        If Debugger.IsAttached = True Then
            FilNam.Text = "D:\Temp\LOW_WATER_DECIMATED.las"
        End If
    End Sub
    Private Sub SerPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SerPik.Click
        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then
            Dim EntZer As ObjectId = EntRes.ObjectId
            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim TmpEnt As Entity = DirectCast(EntZer.GetObject(OpenMode.ForRead), Entity)
                Dim CurDat As List(Of String) = SupExtEntity.XdataNames(TmpEnt)
                ' Checks that the application name is present before reading its xdata. Index 3 is
                ' the fourth typed value, counting the application name at index 0, so the xdata
                ' must hold at least four values.
                If CurDat.Contains("DSMW_SECSRC") = True Then
                    Dim CurArr As Array = TmpEnt.GetXDataForApplication("DSMW_SECSRC").AsArray
                    SerLst.Text = DirectCast(CurArr(3), TypedValue).Value.ToString
                End If
            End Using
        End If
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
    ''' <summary>
    ''' Starts at the point with the lowest PrmVal, then keeps appending the nearest unused point.
    ''' Example: A(PrmVal −3 at 0,0), B(1 at 5,0) and C(2 at 1,0) give A, then C at distance 1
    ''' (before B at 5), then B.
    ''' </summary>
    Public Function SortByChain(ByVal OfsLst As List(Of OffsetPoint)) As List(Of Point3d)
        Dim PntSrt As New List(Of Point3d)
        Dim IndLst As New List(Of Integer)
        Dim CurPnt As Point3d
        Dim CurDis As Double
        Dim SelInd As Integer
        Dim LstPnt3d As Point3d
        Dim Distan As Double
        Dim UniLst As New List(Of Point2d)
        Dim UniChk As Point2d
        Dim IndCnt As Integer
        SelInd = -1
        CurDis = Double.MaxValue
        CurPnt = New Point3d
        ' Ties on PrmVal keep the earliest index. An empty list leaves SelInd at −1 and CurPnt at
        ' the origin, so one origin point is returned.
        For IndCnt = 0 To OfsLst.Count - 1
            If OfsLst(IndCnt).PrmVal < CurDis Then
                CurDis = OfsLst(IndCnt).PrmVal
                CurPnt = OfsLst(IndCnt).PntLoc
                SelInd = IndCnt
            End If
        Next
        LstPnt3d = CurPnt
        PntSrt.Add(LstPnt3d)
        IndLst.Add(SelInd)
        Distan = 0
        ' Each pass adds one index, so a non-empty input yields exactly one output point per input
        ' point.
        Do While IndLst.Count < OfsLst.Count
            CurDis = Double.MaxValue
            For IndCnt = 0 To OfsLst.Count - 1
                ' Rounding to two decimals and dropping Z makes points at the same plan position
                ' count as duplicates of points already chained. The start point is never added to
                ' UniLst, so a duplicate of it can still be chosen.
                UniChk = SupExtPoint3d.To2D(SupExtPoint3d.Rounded(OfsLst(IndCnt).PntLoc, 2))
                If IndLst.Contains(IndCnt) = False AndAlso UniLst.Contains(UniChk) = False Then
                    Distan = Distance(LstPnt3d, OfsLst(IndCnt).PntLoc, True)
                    ' The strict comparison keeps the earliest index when distances are equal.
                    If Distan < CurDis Then
                        SelInd = IndCnt
                        CurDis = Distan
                    End If
                End If
            Next
            LstPnt3d = OfsLst(SelInd).PntLoc
            UniLst.Add(SupExtPoint3d.To2D(SupExtPoint3d.Rounded(LstPnt3d, 2)))
            IndLst.Add(SelInd)
            PntSrt.Add(OfsLst(SelInd).PntLoc)
        Loop
        Return PntSrt
    End Function
    ''' <summary>
    ''' A Comparison for List.Sort that orders points ascending by PrmVal; equal values return 0, so
    ''' their relative order is not guaranteed.
    ''' </summary>
    Public Function SortByOffset(ByVal PntOne As OffsetPoint, ByVal PntTwo As OffsetPoint) As Integer
        If PntOne.PrmVal < PntTwo.PrmVal Then
            Return -1
        ElseIf PntOne.PrmVal > PntTwo.PrmVal Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Pairs a sampled location with the value used to order it: SortByOffset sorts on it directly,
    ''' and SortByChain picks its start point from it.
    ''' </summary>
    Public Structure OffsetPoint
        Public PrmVal As Double
        Public PntLoc As Point3d
    End Structure
End Class
