Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Places a block of the drawing at coordinates given in another system: each row of the grid
''' (north/latitude, east/longitude, elevation) is converted to the drawing's system and gets one
''' insert.
''' </summary>
Public Class PrjBlkPlace

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PrjBlkPlc"

#Region "Buttons"

    ''' <summary>
    ''' A block and a source system must both be chosen before anything is placed. After placing,
    ''' the count is echoed and the form closes, even when no row qualified and the count is 0.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(BlkNam.Text) = False Then
            MsgBox("No Block Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If SupExtStrings.IsValid(SysNam.Text) = False Then
            MsgBox("No Source System Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        ' All qualifying rows are placed in a single call, which returns how many inserts it made.
        Dim BlkCnt As Integer = PlaceAll()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Blocks Placed: " & BlkCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click
        ' A result that is not valid, for example from a cancelled selection, leaves the source
        ' system unchanged.
        Dim PrjSys As String = Project.SelectSystem(SysNam.Text)
        If SupExtStrings.IsValid(PrjSys) Then SysNam.Text = PrjSys
    End Sub

#End Region

#Region "Placing"

    ''' <summary>
    ''' Rows with a blank or non-numeric coordinate are skipped. Returns the inserts made.
    ''' </summary>
    Private Function PlaceAll() As Integer

        Dim BlkCnt As Integer = 0
        Dim DwgSys As String = Project.DwgCodeGet
        ' Text that converts to zero or below falls back to 1.0, so "-2" and "0" both place blocks
        ' at scale 1.0.
        Dim BlkSca As Double = SupExtStrings.ToDouble(DrwScl.Text)
        If BlkSca <= 0 Then BlkSca = 1.0

        ' Every insert is made in this one transaction and committed together at the end.
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            ' Model space is opened for write so inserts can be appended; the block definition is
            ' only read.
            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim BlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, BlkNam.Text, OpenMode.ForRead)
            ' Every insert made below is put on this layer.
            Dim LayOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, -1)

            For RowIdx As Integer = 0 To CrdGrd.RowCount - 1
                ' The grid's blank entry row at the bottom is skipped.
                If CrdGrd.Rows(RowIdx).IsNewRow Then Continue For
                Dim NorStr As String = CStr(CrdGrd.Item(0, RowIdx).Value)
                Dim EasStr As String = CStr(CrdGrd.Item(1, RowIdx).Value)
                ' North and east are both required: a row with "45.5" and a blank east is skipped
                ' and is not counted.
                If IsNumeric(NorStr) = False OrElse IsNumeric(EasStr) = False Then Continue For
                Dim ElvVal As Double = 0.0
                ' Elevation is optional; a blank or non-numeric third column gives 0.0.
                If IsNumeric(CrdGrd.Item(2, RowIdx).Value) Then ElvVal = SupExtStrings.ToDouble(CStr(CrdGrd.Item(2, RowIdx).Value))
                ' X takes the east (longitude) and Y the north (latitude).
                Dim SrcPnt As New Point3d(SupExtStrings.ToDouble(EasStr), SupExtStrings.ToDouble(NorStr), 0.0)
                ' Converts from the chosen source system to the drawing's system; the source point
                ' was given Z = 0.
                Dim DwgPnt As Point3d = Project.TransformPoint(SysNam.Text, DwgSys, SrcPnt)
                ' The Z of the insert comes from the grid's elevation column, not from the
                ' transformation.
                DwgPnt = New Point3d(DwgPnt.X, DwgPnt.Y, ElvVal)
                ' Each insert uses the chosen scale, a rotation of 0 and an empty attribute
                ' dictionary.
                Dim NewBlk As BlockReference = SupExtBlockRec.AddInsert(MdlSpc, BlkRec, DwgPnt, BlkSca, 0.0, New Dictionary(Of String, String))
                NewBlk.LayerId = LayOid
                ' Only rows that reached an insert are counted, so skipped rows never add to the
                ' echoed total.
                BlkCnt += 1
            Next

            ActTrn.Commit()

        End Using

        ' Returns the number of inserts, 0 when no row qualified.
        Return BlkCnt

    End Function

    Private Sub SysNam_TextChanged(sender As Object, e As EventArgs) Handles SysNam.TextChanged
        ' The description follows every change to the system name, including the one made at load.
        SysDes.Text = Project.SystemDetails(SysNam.Text).DesStr
    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' Saves all four settings on every close, Cancel included.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "SysNam", SysNam.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "BlkNam", BlkNam.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwScl", DrwScl.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' When nothing is saved, the defaults are source "LL84", layer "BLOCKS" and scale "1.00".
        SysNam.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "SysNam", "LL84")
        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "BLOCKS")
        DrwScl.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwScl", "1.00")

        ' The block table records are opened through GetObject, so the lists are read inside a
        ' transaction.
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            ' Named blocks only: no layouts, no anonymous or external blocks.
            Dim BlkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(OpenMode.ForRead)
            For Each BlkOid As ObjectId In BlkTbl
                Dim BlkRec As BlockTableRecord = BlkOid.GetObject(OpenMode.ForRead)
                ' Layouts and anonymous or externally referenced block definitions are left out of
                ' the block list.
                If BlkRec.IsLayout = False AndAlso BlkRec.IsAnonymous = False AndAlso BlkRec.IsFromExternalReference = False Then BlkNam.Items.Add(BlkRec.Name)
            Next
            ActTrn.Commit()
        End Using

        ' If the saved name matches a listed block, that block stays selected; otherwise the first
        ' listed block is selected. With no blocks in the drawing, nothing is selected and Accept
        ' will report no block.
        BlkNam.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "BlkNam", "")
        If BlkNam.SelectedIndex < 0 AndAlso BlkNam.Items.Count > 0 Then BlkNam.SelectedIndex = 0

    End Sub

#End Region

End Class
