Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dialog that writes the checked parcels' boundaries to an ESRI polygon shapefile with NAME,
''' DESC, AREA and PERIMETER fields (ParShapeRead reads such files back).
''' </summary>
Public Class ParShapeWrite

    ''' <summary>
    ''' Key passed to ShowHelp when F1 or the help button is used.
    ''' </summary>
    Private ObjKey As String = "ParShpWrt"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' Both checks run before the transaction and the shapefile are opened, so a rejected click
        ' creates no file.
        If ParLst.CheckedItems.Count = 0 Then
            MsgBox("No Parcels Checked", vbExclamation, Text) : Exit Sub
        End If
        If Not OutFil.Text.IsValid Then
            MsgBox("No Shape File Selected", vbExclamation, Text) : Exit Sub
        End If
        Dim ParCnt As Integer = 0
        EchoString(ActEdt, "DS> Writing Shape Parcels ... ", False)
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            Using ESR As New ShapeFile
                ' The extension is forced to .shp, so a typed name such as "lots.txt" is written
                ' as "lots.shp".
                ESR.Create(IO.Path.ChangeExtension(OutFil.Text, ".shp"), ShapeSupport.ShapeType.Polygon)
                ESR.AddField("NAME", "C", 32)
                ESR.AddField("DESC", "C", 64)
                ' AREA and PERIMETER are declared 18 wide with 4 decimals.
                ESR.AddField("AREA", "F", 18, 4)
                ESR.AddField("PERIMETER", "F", 18, 4)
                ' Parcels are written in the list's order, and each written parcel adds one shape
                ' and one record, so shapes and records stay paired.
                For Each ParNam As String In ParLst.CheckedItems
                    Dim ParInf As Parcels.ParcelInfo = Parcels.GetData(ParNam)
                    ' A parcel without a boundary is left out.
                    If Not ParInf.ValPar Then Continue For
                    ' WritePoints takes a list of rings, and each parcel supplies exactly one
                    ' ring.
                    ESR.WritePoints(New List(Of List(Of Point3d)) From {Ring(ParInf)})
                    ' WriteData takes the values in the order the fields were added.
                    ESR.WriteData(New Dictionary(Of String, String) From {{"NAME", ParNam}, {"DESC", If(ParInf.DesVal, "")},
                                  {"AREA", CStr(ParInf.AreVal)}, {"PERIMETER", CStr(ParInf.PerVal)}})
                    ' Only parcels that were written are counted, so skipped parcels are not in
                    ' the echoed total.
                    ParCnt += 1
                Next
            End Using
            ' The parcel data is read inside this transaction, and the file is finished when ESR
            ' is disposed at End Using.
            Trans.Commit()
        End Using
        EchoString(ActEdt, "DS> Writing Shape Parcels ... (" & ParCnt & ") Written.", True)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The boundary as a closed shapefile ring: clockwise, the first point repeated last, arcs
    ''' walked at a 360th of the perimeter.
    ''' </summary>
    Friend Shared Function Ring(ParInf As Parcels.ParcelInfo) As List(Of Point3d)
        Dim ParPln As Polyline = ParInf.PlnObj
        Dim HasArc As Boolean = False
        ' A single nonzero bulge on any vertex marks the boundary as having arcs.
        For Idx As Integer = 0 To ParPln.NumberOfVertices - 1
            If ParPln.GetBulgeAt(Idx) <> 0 Then HasArc = True
        Next
        ' With arcs, the step is the perimeter divided by 360, so a 720-unit boundary is sampled
        ' every 2 units; without arcs, -1 is passed as the step.
        Dim PntLst As List(Of Point3d) = SupExtEntity.Points(ParPln, IIf(HasArc, ParPln.Length / 360, -1))
        ' The first point is appended only when the last point lies more than 0.000001 away, so an
        ' already closed list is not given a duplicate point.
        If PntLst(PntLst.Count - 1).DistanceTo(PntLst(0)) > 0.000001 Then PntLst.Add(PntLst(0))
        ' Reversal happens after closing, so the repeated point stays at both ends.
        If Not ParInf.ClkWis Then PntLst.Reverse()
        Return PntLst
    End Function

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        ' The dialog opens on the current path, and the box changes only when the user confirms.
        Using SavFil As New SaveFileDialog With {.Filter = "ESRI Files (*.shp)|*.shp", .Title = "Select Shape File", .FileName = OutFil.Text}
            If SavFil.ShowDialog = DialogResult.OK Then OutFil.Text = SavFil.FileName
        End Using
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' Parcels are only read here, so the transaction is disposed without Commit, and every
        ' parcel starts checked.
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each ParNam As String In Parcels.List
                ParLst.Items.Add(ParNam, True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One handler serves both buttons: ParAll checks every item and ParNon clears every item.
    ''' </summary>
    Private Sub ParAllNonClick(sender As Object, e As EventArgs) Handles ParAll.Click, ParNon.Click
        For Idx As Integer = 0 To ParLst.Items.Count - 1
            ParLst.SetItemChecked(Idx, sender Is ParAll)
        Next
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
