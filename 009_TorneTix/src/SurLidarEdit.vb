' FilSel_Click or typing sets FilNam, and each change proposes an output name. PikWin_Click stores
' the plan window in WinExt and sets WinSet. Accept_Click requires an existing source, an output
' path that differs from it, and a picked window. It then runs Reclassify, which reads every point
' from the source and writes it to the output, and saves the class settings. The control is not
' closed, so the window and files stay set for further runs.
Imports Teigha.Geometry
Imports Bricscad.EditorInput

''' <summary>
''' Palette control of SurLidEdt: reclassifies the points of a LiDAR (LAS) file inside a picked
''' window, from the listed classes (all when none are listed) to a new class, and writes the
''' result to an output file.
''' </summary>
Public Class SurLidarEdit

    Dim ObjKey As String = "SurLidEdt"
    ''' <summary>
    ''' Holds the last picked window in drawing coordinates; each pick replaces it.
    ''' </summary>
    Dim WinExt As New Teigha.DatabaseServices.Extents3d
    ''' <summary>
    ''' A default Extents3d is not a picked window, so this flag is what tells Accept that one
    ''' exists.
    ''' </summary>
    Dim WinSet As Boolean = False

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If IO.File.Exists(FilNam.Text) = False Then
            MsgBox("Lidar File Not Found", MsgBoxStyle.Exclamation, "Lidar Edit")
            Exit Sub
        End If
        ' Both paths are made full before the comparison, so a relative and an absolute spelling
        ' of the source count as the same file.
        If SupExtStrings.IsValid(OutNam.Text) = False OrElse IO.Path.GetFullPath(OutNam.Text) = IO.Path.GetFullPath(FilNam.Text) Then
            MsgBox("Output File Must Differ From the Source", MsgBoxStyle.Exclamation, "Lidar Edit")
            Exit Sub
        End If
        If WinSet = False Then
            MsgBox("No Window Picked", MsgBoxStyle.Exclamation, "Lidar Edit")
            Exit Sub
        End If

        Dim ChgCnt As Integer = Reclassify()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Points Reclassified: " & ChgCnt.ToString, True)
        ' Settings are saved only after a run, not when the control closes.
        SaveSettings()

    End Sub

    Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click
        Using FilDlg As New OpenFileDialog
            FilDlg.Filter = "Lidar Format File (*.las)|*.las"
            FilDlg.Title = "Select Lidar File"
            If FilDlg.ShowDialog = DialogResult.OK Then FilNam.Text = FilDlg.FileName
        End Using
    End Sub

    Private Sub FilNam_TextChanged(sender As Object, e As EventArgs) Handles FilNam.TextChanged
        ' The output defaults to the source name with "_Edit", e.g. "Site.las" gives "Site_Edit.las".
        If FilNam.Text.Length > 0 Then
            ' Appending "" turns a Nothing directory, as for a root path, into an empty string
            ' before Path.Combine.
            OutNam.Text = IO.Path.Combine(IO.Path.GetDirectoryName(FilNam.Text) & "", IO.Path.GetFileNameWithoutExtension(FilNam.Text) & "_Edit" & IO.Path.GetExtension(FilNam.Text))
        End If
    End Sub

    Private Sub PikWin_Click(sender As Object, e As EventArgs) Handles PikWin.Click

        Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(New PromptPointOptions(vbCrLf & "DS> First Corner"))
        ' Cancelling either prompt returns early and keeps the earlier window.
        If PntRes.Status <> PromptStatus.OK Then Exit Sub
        Dim RecRes As PromptPointResult = SupExtEditor.ActEdt.GetCorner(New PromptCornerOptions(vbCrLf & "DS> Other Corner", PntRes.Value))
        If RecRes.Status <> PromptStatus.OK Then Exit Sub

        ' Adding both corners to fresh extents orders the minimum and maximum points whichever
        ' corner was picked first.
        WinExt = New Teigha.DatabaseServices.Extents3d
        WinExt.AddPoint(PntRes.Value)
        WinExt.AddPoint(RecRes.Value)
        WinSet = True
        WinLbl.Text = WinExt.MinPoint.X.ToString("0.00") & "," & WinExt.MinPoint.Y.ToString("0.00") & " - " & WinExt.MaxPoint.X.ToString("0.00") & "," & WinExt.MaxPoint.Y.ToString("0.00")

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Editing"

    ''' <summary>
    ''' Copies every point to the output; a point inside the window (plan X/Y, edges included)
    ''' whose class is listed takes the new class. Returns the points changed.
    ''' </summary>
    Private Function Reclassify() As Integer

        Dim ChgCnt As Integer = 0
        Dim ClsLst As New List(Of String)
        ' Each entry is turned into a number and back, so " 02" becomes "2" and matches a
        ' classification's ToString. Blank entries are dropped, and an empty list means every
        ' class.
        For Each ClsStr As String In OldCls.Text.Split(","c)
            If ClsStr.Trim.Length > 0 Then ClsLst.Add(CInt(ClsStr.Trim).ToString)
        Next
        Dim NewVal As Byte = CByte(NewCls.Value)

        Dim LasRdr As New LASzip.Net.laszip()
        Dim IsComp As Boolean = False
        LasRdr.open_reader(FilNam.Text, IsComp)
        ' When the older point-count field holds zero, the extended count is used instead.
        Dim LasPntCnt As Long = LasRdr.header.number_of_point_records
        If LasPntCnt = 0 Then LasPntCnt = CLng(LasRdr.header.extended_number_of_point_records)

        ' The writer takes the reader's header, so scale, offset and format are kept.
        Dim LasWrt As New LASzip.Net.laszip()
        LasWrt.header = LasRdr.header
        LasWrt.open_writer(OutNam.Text, False)

        Dim LasCrd(2) As Double
        ' Every point is read and written, so the output has as many points as the source.
        For PntIdx As Long = 0 To LasPntCnt - 1
            LasRdr.read_point()
            LasRdr.get_coordinates(LasCrd)
            ' The writer's point is set from the reader's point before the tests, so points
            ' outside the window or class list are written as they were read.
            LasWrt.point = LasRdr.point
            ' The test uses only X and Y, with the window edges included; Z is ignored.
            If LasCrd(0) >= WinExt.MinPoint.X AndAlso LasCrd(0) <= WinExt.MaxPoint.X AndAlso LasCrd(1) >= WinExt.MinPoint.Y AndAlso LasCrd(1) <= WinExt.MaxPoint.Y Then
                If ClsLst.Count = 0 OrElse ClsLst.Contains(LasRdr.point.classification.ToString) Then
                    ' A point already in the new class is written but not counted.
                    If LasWrt.point.classification <> NewVal Then
                        LasWrt.point.classification = NewVal
                        ChgCnt += 1
                    End If
                End If
            End If
            LasWrt.write_point()
        Next

        ' The writer is closed before the reader.
        LasWrt.close_writer()
        LasRdr.close_reader()

        Return ChgCnt

    End Function

#End Region

#Region "Control"

    Private Sub SaveSettings()
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OldCls", OldCls.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NewCls", CInt(NewCls.Value))
    End Sub

    Private Sub MainControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Defaults: source class "1" and new class 2.
        OldCls.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OldCls", "1")
        NewCls.Value = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NewCls", 2)
    End Sub

#End Region

End Class
