Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.GraphicsSystem
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.GraphicsInterface
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports System.Windows.Forms

''' <summary>
''' Moving the cursor moves the pad by the offset from the last sampled point, then rebuilds the
''' vectors and boundary.
''' </summary>
Public Class SurPadDesJig
    Inherits DrawJig
    ' This class allows the user to perform a jig for a pad.
    ' It is similar to the other jigs used in this tool.
    Public JigPnt As Point3d
    Public CalVol As Boolean = False
    Public SurNam As String = ""
    Private BldCls As PadBuilder
    ''' <summary>
    ''' Stops a new rebuild from starting while one is still running.
    ''' </summary>
    Private PrcAct As Boolean = False
    Private MsgStr As String = ""
    Private LstPnt As Point3d = Nothing
    Public Function DragMe(ByRef BlkPnt As Point3d, ByRef UseCls As PadBuilder) As PromptResult
        ' Set up the current point.
        LstPnt = BlkPnt
        ' Set the pad builder.
        BldCls = UseCls
        ' Invoke the Drag as DrawJigs do not directly get input, the error checking is done in the Sampler routine.
        AddHandler ActEdt.PointMonitor, AddressOf CallBack
        DragMe = ActEdt.Drag(Me)
        RemoveHandler ActEdt.PointMonitor, AddressOf CallBack
    End Function
    Private Sub CallBack(sender As Object, e As PointMonitorEventArgs)
        If MsgStr.IsValid Then
            e.AppendToolTipText(MsgStr)
        End If
    End Sub
    Protected Overrides Function Sampler(ByVal JigPmt As JigPrompts) As SamplerStatus
        ' This routine is called each time the point is updated. This needs to track if the user moves the cursor or
        ' enters a keyword to raise or lower the pad.
        Dim PntOpt As New JigPromptPointOptions
        PntOpt.Keywords.Add("+")
        PntOpt.Keywords.Add("-")
        PntOpt.UserInputControls = UserInputControls.Accept3dCoordinates Or UserInputControls.NullResponseAccepted
        PntOpt.Message = "DS> Drop Point:"
        Dim PntRes As PromptPointResult = JigPmt.AcquirePoint(PntOpt)
        ' Keywords add plus or minus one unit of height to the offset.
        Dim TmpVec As Vector3d = If(PntRes.Status = PromptStatus.Keyword, New Vector3d(0, 0, 0), LstPnt.GetVectorTo(PntRes.Value))
        If PntRes.Status = PromptStatus.Keyword Then
            Dim TmpRes As String = PntRes.StringResult
            If TmpRes = "+" Then
                TmpVec = New Vector3d(TmpVec.X, TmpVec.Y, TmpVec.Z + 1.0)
            ElseIf TmpRes = "-" Then
                TmpVec = New Vector3d(TmpVec.X, TmpVec.Y, TmpVec.Z - 1.0)
            End If
        End If
        ' Nothing is rebuilt when there is no movement.
        If Not TmpVec.IsZeroLength AndAlso Not PrcAct Then
            PrcAct = True
            MsgStr = "Calculating ..."
            BldCls.MovePadBase(TmpVec)
            ' The extents are read after the move, so MinElv and MaxElv show the pad's current
            ' position.
            Dim LoopPts As List(Of Point3d) = BldCls.GetPadBase
            Dim ClpExt As Extents3d = LoopPts.Extents
            Using PadTr As Transaction = ActDbs.TransactionManager.StartTransaction()
                ' Each step uses the list the previous step produced.
                BldCls.BuildVectors()
                BldCls.ProjectVectors()
                BldCls.BuildBoundary()
                PadTr.Commit()
            End Using
            MsgStr = ""
            MsgStr &= "MinElv: " & ClpExt.MinPoint.Z.ToString("0.0") & vbCrLf
            MsgStr &= "MaxElv: " & ClpExt.MaxPoint.Z.ToString("0.0")
            If CalVol And LoopPts.IsClosed Then
                Dim VolDic As Dictionary(Of String, String) = BldCls.CalcVolumes()
                For Each LocPar In VolDic
                    MsgStr &= IIf(MsgStr.IsValid, vbCrLf, "")
                    MsgStr &= LocPar.Key & ": " & LocPar.Value
                Next
            End If
            ' Perform the update of the status bar.
            SetStatus(ActEdt, MsgStr.Replace(vbCrLf, "   "))
            PrcAct = False
        End If
        ' Finally check and make sure the last point and the current point are not the same.
        If PntRes.Status <> PromptStatus.Keyword Then LstPnt = PntRes.Value
        If PntRes.Value = JigPnt Then
            Sampler = SamplerStatus.NoChange
        Else
            JigPnt = PntRes.Value
            ' Any status other than OK, keywords included, returns Cancel.
            Sampler = If(PntRes.Status = PromptStatus.OK, SamplerStatus.OK, SamplerStatus.Cancel)
        End If
    End Function
    Protected Overrides Function WorldDraw(ByVal WldDrw As WorldDraw) As Boolean
        Dim VecPts As List(Of Point3d) = BldCls.GetPadBase()
        Dim VecSeg As List(Of Segment) = BldCls.GetVectors()
        Dim VecBnd As List(Of Point3d) = BldCls.GetBoundary()
        WldDrw.SubEntityTraits.Color = 8
        For CntPnt = 0 To VecPts.Count - 1
            ' The pad base and the boundary come back closed, so drawing consecutive pairs also
            ' draws the closing edge.
            If CntPnt > 0 Then WldDrw.Geometry.WorldLine(VecPts.Item(CntPnt - 1), VecPts.Item(CntPnt + 0))
        Next
        For CntSeg = 0 To VecSeg.Count - 1
            WldDrw.Geometry.WorldLine(VecSeg.Item(CntSeg).BegPnt, VecSeg.Item(CntSeg).EndPnt)
        Next
        For CntPnt = 0 To VecBnd.Count - 1
            If CntPnt > 0 Then WldDrw.Geometry.WorldLine(VecBnd.Item(CntPnt - 1), VecBnd.Item(CntPnt + 0))
        Next
        Return True
    End Function
End Class
