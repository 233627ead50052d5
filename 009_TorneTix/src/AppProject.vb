Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Palette control of DwgPrjTre: a tree of what the drawing holds as project data (alignments,
''' parcels, surfaces, point groups, boreholes). Refresh reads the drawing again; a double
''' click or Zoom shows the chosen object.
''' </summary>
Public Class AppProject

    ''' <summary>
    ''' Rebuilds the tree from the drawing, one branch per kind, empty branches kept.
    ''' </summary>
    Friend Sub TreeFill()
        PrjTre.BeginUpdate()
        PrjTre.Nodes.Clear()
        Using LckDoc As Bricscad.ApplicationServices.DocumentLock = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument
            Using PrjTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim AliNod As TreeNode = PrjTre.Nodes.Add("Alignments", "Alignments")
                For Each AliNam As String In Alignments.GetList
                    AliNod.Nodes.Add(AliNam).Tag = Alignments.GetInfo(AliNam).HorOid
                Next
                Dim ParNod As TreeNode = PrjTre.Nodes.Add("Parcels", "Parcels")
                For Each ParNam As String In Parcels.List
                    ParNod.Nodes.Add(ParNam).Tag = ParNam
                Next
                Dim SurNod As TreeNode = PrjTre.Nodes.Add("Surfaces", "Surfaces")
                For Each SurNam As String In Surfaces.GetNameDict.Keys
                    SurNod.Nodes.Add(SurNam)
                Next
                Dim GrpNod As TreeNode = PrjTre.Nodes.Add("PointGroups", "Point Groups")
                For Each GrpNam As String In Points.GroupNames
                    GrpNod.Nodes.Add(GrpNam)
                Next
                Dim BorNod As TreeNode = PrjTre.Nodes.Add("Boreholes", "Boreholes")
                For Each BorPar As KeyValuePair(Of String, ObjectId) In GeoBoreSupport.CoresInDrawing
                    BorNod.Nodes.Add(BorPar.Key).Tag = BorPar.Value
                Next
                PrjTrn.Commit()
            End Using
        End Using
        ' Each branch shows its count, so empty kinds are seen at a glance.
        For Each KndNod As TreeNode In PrjTre.Nodes
            KndNod.Text &= " (" & KndNod.Nodes.Count.ToString & ")"
        Next
        PrjTre.EndUpdate()
    End Sub

    ''' <summary>
    ''' Zooms to the chosen alignment, parcel or borehole; other nodes have nothing to show.
    ''' </summary>
    Friend Sub TreeZoom(CurNod As TreeNode)
        If CurNod Is Nothing OrElse CurNod.Tag Is Nothing Then Exit Sub
        Using LckDoc As Bricscad.ApplicationServices.DocumentLock = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument
            Using PrjTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim ZomExt As Extents3d
                If TypeOf CurNod.Tag Is String Then
                    ZomExt = Parcels.Extents(CStr(CurNod.Tag))
                Else
                    Dim EntOid As ObjectId = CurNod.Tag
                    If Not EntOid.IsValid Then Exit Sub
                    ZomExt = CType(EntOid.GetObject(OpenMode.ForRead), Entity).GeometricExtents
                End If
                ZoomWindow(ActEdt, ZomExt.MinPoint, ZomExt.MaxPoint, 0.1)
                PrjTrn.Commit()
            End Using
        End Using
    End Sub

    Private Sub AppProject_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SupExtControls.SetDark(Me)
        TreeFill()
    End Sub

    Private Sub PrjRef_Click(sender As Object, e As EventArgs) Handles PrjRef.Click
        TreeFill()
    End Sub

    Private Sub PrjTre_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles PrjTre.NodeMouseDoubleClick
        TreeZoom(e.Node)
    End Sub

    Private Sub PrjZom_Click(sender As Object, e As EventArgs) Handles PrjZom.Click
        TreeZoom(PrjTre.SelectedNode)
    End Sub

End Class
