Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Place-name query: reads a GNIS-style, pipe-delimited names list from the source set in
''' QryUrl (a web address, or a local file; "{0}" in it is replaced by the name asked for), lists
''' the places whose name holds the query, and draws each checked place as a point with its name,
''' at its latitude/longitude converted to the drawing's system.
''' </summary>
Public Class PrjGnisQuery

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PrjGnsQue"

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        Dim PlcCnt As Integer = PlaceChecked()
        If PlcCnt = 0 Then
            MsgBox("No Places Checked", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Places Drawn: " & PlcCnt.ToString, True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub QrySrc_Click(sender As Object, e As EventArgs) Handles QrySrc.Click

        ResGrd.Rows.Clear()
        If QryNam.Text.Trim.Length = 0 OrElse QryUrl.Text.Trim.Length = 0 Then
            MsgBox("Name and Source are Required", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim ResTxt As String
        Try
            ResTxt = QueryText(QryUrl.Text.Trim, QryNam.Text.Trim)
        Catch ex As Exception
            MsgBox("Query Failed: " & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End Try

        For Each ResRow As String() In ParseNames(ResTxt, QryNam.Text.Trim, QrySta.Text.Trim)
            ResGrd.Rows.Add(New Object() {False, ResRow(0), ResRow(1), ResRow(2), ResRow(3), ResRow(4), ResRow(5)})
        Next

        ResFrm.Text = "Places (" & ResGrd.RowCount.ToString & ") Found"

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Query"

    ''' <summary>
    ''' Reads the source text: "{0}" in the address takes the escaped name, and a plain path is
    ''' read as a file.
    ''' </summary>
    Friend Shared Function QueryText(ByVal SrcUrl As String, ByVal NamStr As String) As String
        Dim UrlStr As String = SrcUrl.Replace("{0}", Uri.EscapeDataString(NamStr))
        If IO.File.Exists(UrlStr) Then Return IO.File.ReadAllText(UrlStr)
        Using WebCli As New Net.WebClient
            WebCli.Encoding = System.Text.Encoding.UTF8
            Return WebCli.DownloadString(UrlStr)
        End Using
    End Function

    ''' <summary>
    ''' The first line names the columns (FEATURE_NAME, FEATURE_CLASS, STATE_ALPHA, COUNTY_NAME,
    ''' PRIM_LAT_DEC, PRIM_LONG_DEC); rows whose name holds the query (any case) and, when given,
    ''' whose state matches are returned as name, class, state, county, latitude, longitude. Rows
    ''' without coordinates (0, 0) are left out.
    ''' </summary>
    Friend Shared Function ParseNames(ByVal ResTxt As String, ByVal NamStr As String, ByVal StaStr As String) As List(Of String())

        Dim RetLst As New List(Of String())
        Dim LinLst() As String = ResTxt.Replace(vbCr, "").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        If LinLst.Length < 2 Then Return RetLst

        Dim HedLst As New List(Of String)(LinLst(0).ToUpper.Split("|"c))
        Dim ColIdx() As Integer = {HedLst.IndexOf("FEATURE_NAME"), HedLst.IndexOf("FEATURE_CLASS"), HedLst.IndexOf("STATE_ALPHA"), _
                                   HedLst.IndexOf("COUNTY_NAME"), HedLst.IndexOf("PRIM_LAT_DEC"), HedLst.IndexOf("PRIM_LONG_DEC")}
        If ColIdx(0) < 0 OrElse ColIdx(4) < 0 OrElse ColIdx(5) < 0 Then Return RetLst

        For LinIdx As Integer = 1 To LinLst.Length - 1
            Dim ValLst() As String = LinLst(LinIdx).Split("|"c)
            Dim RowVal(5) As String
            For ValIdx As Integer = 0 To 5
                RowVal(ValIdx) = ""
                If ColIdx(ValIdx) >= 0 AndAlso ColIdx(ValIdx) < ValLst.Length Then RowVal(ValIdx) = ValLst(ColIdx(ValIdx)).Trim
            Next
            If RowVal(0).ToUpper.Contains(NamStr.ToUpper) = False Then Continue For
            If StaStr.Length > 0 AndAlso RowVal(2).ToUpper <> StaStr.ToUpper Then Continue For
            If SupExtStrings.ToDouble(RowVal(4)) = 0.0 AndAlso SupExtStrings.ToDouble(RowVal(5)) = 0.0 Then Continue For
            RetLst.Add(RowVal)
        Next

        Return RetLst

    End Function

    Private Function PlaceChecked() As Integer

        Dim PlcCnt As Integer = 0

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim LayOid As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, -1)
            Dim TxtSiz As Double = SupExtEditor.TextSize(SupExtEditor.ActEdt)

            For RowIdx As Integer = 0 To ResGrd.RowCount - 1
                If CBool(ResGrd.Item(0, RowIdx).Value) = False Then Continue For
                ' X takes the longitude and Y the latitude.
                Dim GeoPnt As New Point3d(SupExtStrings.ToDouble(CStr(ResGrd.Item(6, RowIdx).Value)), SupExtStrings.ToDouble(CStr(ResGrd.Item(5, RowIdx).Value)), 0.0)
                Dim DwgPnt As Point3d = Project.FromLatLon(GeoPnt)
                SupExtBlockRec.AddPoint(MdlSpc, DwgPnt).LayerId = LayOid
                Dim PlcTxt As New MText
                PlcTxt.SetDatabaseDefaults()
                PlcTxt.Location = DwgPnt
                PlcTxt.TextHeight = TxtSiz
                PlcTxt.Attachment = AttachmentPoint.BottomLeft
                PlcTxt.Contents = CStr(ResGrd.Item(1, RowIdx).Value)
                PlcTxt.LayerId = LayOid
                MdlSpc.AppendEntity(PlcTxt)
                ActTrn.AddNewlyCreatedDBObject(PlcTxt, True)
                PlcCnt += 1
            Next

            ActTrn.Commit()

        End Using

        Return PlcCnt

    End Function

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "QryUrl", QryUrl.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "QrySta", QrySta.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ' No source is built in: the names list or service is a setting.
        QryUrl.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "QryUrl", "")
        QrySta.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "QrySta", "")
        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "PLACENAMES")
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            ActTrn.Commit()
        End Using
    End Sub

#End Region

End Class
