' Turns a window of the drawing into a WMS GetMap request, downloads the answer to a file and
' inserts it as a raster image. WinSet keeps WinMin and WinMax as lower-left and upper-right. The
' form load sets them from the drawing's extents, and a later pick replaces them. Accept_Click
' checks the inputs and builds the request with WmsUrl, which converts both corners to latitude
' and longitude. It then downloads the file and inserts the image over the same window in drawing
' units. That way the image's footprint matches the box the server was asked to draw.
Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Builds a WMS GetMap request for a window of the drawing (its extents, or two picked
''' corners), taken to latitude and longitude through the drawing's system, fetches the image
''' and places it under the drawing's objects over that window.
''' </summary>
Public Class ImgWmsBuild
    ''' <summary>
    ''' The drawing window, lower left and upper right, in drawing coordinates.
    ''' </summary>
    Friend WinMin As Point3d, WinMax As Point3d
    Private ObjKey As String = "ImgWmsGet"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not SrvUrl.Text.IsValid OrElse Not SrvLay.Text.IsValid Then
            MsgBox("Server And Layers Are Required", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        ' A window with no width or height is refused here, which also keeps WmsUrl from dividing
        ' by a zero width when it derives the pixel height.
        If WinMax.X <= WinMin.X OrElse WinMax.Y <= WinMin.Y Then
            MsgBox("Window Has No Area", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        Dim ReqUrl As String = WmsUrl()
        ' The image is kept beside the drawing (the temp folder for an unsaved one), so the
        ' drawing's image link stays valid.
        Dim ImgDir As String = IIf(ActEdt.Titled, DwgPath(ActEdt), Path.GetTempPath)
        Dim ImgExt As String = IIf(ImgFmt.Text.ToLower.Contains("png"), ".png", ".jpg")
        ' The file name carries the current time to the second, so each request writes a file of
        ' its own.
        Dim ImgFil As String = Path.Combine(ImgDir, "WMS " & Now.ToString("yyyyMMdd HHmmss") & ImgExt)
        EchoString(ActEdt, "DS> Requesting: " & ReqUrl, True)
        Try
            Using WebCli As New Net.WebClient
                ' DownloadFile saves whatever body the server sends, so an error answer still
                ' lands in the file and is only caught when the image is loaded below.
                WebCli.DownloadFile(ReqUrl, ImgFil)
            End Using
        Catch ex As Exception
            MsgBox("Request Failed: " & ex.Message, MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End Try
        Using DbsTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' Leaving through Exit Sub disposes the transaction without Commit, so nothing is
            ' added for an unreadable file.
            Dim ImgDef As RasterImageDef = ImageLoad(ActDbs, ImgFil)
            If ImgDef Is Nothing Then
                ' A server error comes back as text, not as an image.
                MsgBox("Server Returned No Image: " & ImgFil, MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
            End If
            ' The image is inserted at the lower-left corner and scaled to the window's width and
            ' height, covering exactly the area the request's box describes.
            Dim ImgRef As RasterImage = SupExtBlockRec.AddImage(CurSpc, ImgDef, WinMin, WinMax.X - WinMin.X, WinMax.Y - WinMin.Y)
            ' Moving it to the bottom of the draw order keeps the drawing's own objects visible
            ' above the image.
            SupExtBlockRec.MoveToBottom(CurSpc, ImgRef.ObjectId)
            DbsTrn.Commit()
        End Using
        EchoString(ActEdt, "The imported image(s) should be used for general reference", True)
        EchoString(ActEdt, "only.  Use extreme caution when tracing geometry onto images", True)
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The GetMap request (WMS 1.1.1, EPSG:4326): the window's corners in longitude and
    ''' latitude give the box, the height in pixels follows the window's shape.
    ''' </summary>
    Friend Function WmsUrl() As String
        Dim GeoMin As Point3d = Project.ToLatLon(WinMin)
        Dim GeoMax As Point3d = Project.ToLatLon(WinMax)
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Taking the min and max of each axis keeps the box as lower-left then upper-right,
        ' whatever order the converted corners come in. The invariant culture gives a "." decimal
        ' point in any locale, and up to eight decimals are written with trailing zeros dropped,
        ' so -122.5 is written as "-122.5".
        Dim BoxStr As String = String.Join(",", {Math.Min(GeoMin.X, GeoMax.X), Math.Min(GeoMin.Y, GeoMax.Y), Math.Max(GeoMin.X, GeoMax.X), Math.Max(GeoMin.Y, GeoMax.Y)}.Select(Function(v) v.ToString("0.########", Inv)))
        ' The height keeps the window's shape: a width of 1024 pixels over a window 200 wide and
        ' 100 high gives 1024 × 100 / 200 = 512. Math.Max below keeps a very flat window from
        ' asking for zero rows.
        Dim PixHgt As Integer = CInt(Math.Round(ImgWid.Value * (WinMax.Y - WinMin.Y) / (WinMax.X - WinMin.X)))
        ' The separator is "?" when the server text has no query, nothing when it already ends in
        ' "?" or "&", and "&" otherwise.
        Dim SepChr As String = IIf(SrvUrl.Text.Contains("?"), IIf(SrvUrl.Text.EndsWith("?") Or SrvUrl.Text.EndsWith("&"), "", "&"), "?")
        Return SrvUrl.Text & SepChr & "SERVICE=WMS&VERSION=1.1.1&REQUEST=GetMap" &
            "&LAYERS=" & Uri.EscapeDataString(SrvLay.Text) & "&STYLES=&SRS=EPSG:4326" &
            "&BBOX=" & BoxStr & "&WIDTH=" & CInt(ImgWid.Value).ToString & "&HEIGHT=" & Math.Max(1, PixHgt).ToString &
            "&FORMAT=" & Uri.EscapeDataString(ImgFmt.Text) & "&TRANSPARENT=" & IIf(ImgFmt.Text.ToLower.Contains("png"), "TRUE", "FALSE")
    End Function

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Settings are stored on every close, including Cancel and Escape.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "SrvUrl", SrvUrl.Text)
        RegPutValue("MapWorks", ObjKey, "SrvLay", SrvLay.Text)
        RegPutValue("MapWorks", ObjKey, "ImgFmt", ImgFmt.Text)
        RegPutValue("MapWorks", ObjKey, "ImgWid", ImgWid.Value)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        ImgFmt.Items.AddRange({"image/png", "image/jpeg"})
        SrvUrl.Text = RegGetValue("MapWorks", ObjKey, "SrvUrl", "")
        SrvLay.Text = RegGetValue("MapWorks", ObjKey, "SrvLay", "")
        ImgFmt.Text = RegGetValue("MapWorks", ObjKey, "ImgFmt", "image/png")
        ImgWid.Value = CDec(RegGetValue("MapWorks", ObjKey, "ImgWid", 1024))
        ' The window starts as the drawing's extents.
        WinSet(ActDbs.Extmin, ActDbs.Extmax)
        KeyPreview = True
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' The corners are sorted per axis and Z is dropped: picks (10,50) and (30,20) give WinMin
    ''' (10,20) and WinMax (30,50).
    ''' </summary>
    Friend Sub WinSet(PntOne As Point3d, PntTwo As Point3d)
        WinMin = New Point3d(Math.Min(PntOne.X, PntTwo.X), Math.Min(PntOne.Y, PntTwo.Y), 0)
        WinMax = New Point3d(Math.Max(PntOne.X, PntTwo.X), Math.Max(PntOne.Y, PntTwo.Y), 0)
        WinRes.Text = WinMin.X.ToString("0.00") & ", " & WinMin.Y.ToString("0.00") & " > " & WinMax.X.ToString("0.00") & ", " & WinMax.Y.ToString("0.00")
    End Sub

    Private Sub WinPik_Click(sender As Object, e As EventArgs) Handles WinPik.Click
        ' The form is hidden so the points can be picked in the drawing. It is shown again below
        ' whether or not the pick succeeds.
        FormHide(ActEdt, Me)
        Dim PntRes As Bricscad.EditorInput.PromptPointResult = ActEdt.GetPoint(vbLf & "DS> First Corner: ")
        If PntRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim CorRes As Bricscad.EditorInput.PromptPointResult = ActEdt.GetCorner(vbLf & "DS> Other Corner: ", PntRes.Value)
            ' On a cancelled pick the previous window stays as it was.
            If CorRes.Status = Bricscad.EditorInput.PromptStatus.OK Then WinSet(PntRes.Value, CorRes.Value)
        End If
        FormShow(ActEdt, Me)
    End Sub

End Class
