' Drives a form that converts drawing objects from one coordinate system to another. The user
' names a source and a target system, then picks objects or takes all of model space.
' CalculateProjection gathers their combined extents and shows both the original corners and those
' corners converted to the target system. Accept_Click hands the same object list to ProjectX for
' the actual transformation, then uses the stored corners to zoom, optionally splitting the screen
' into two viewports, one on the original extents and one on the projected extents. The last
' systems and end options are read from the registry on load and written back on closing.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Acaex = Bricscad.EditorInput
Imports Acd = Teigha.DatabaseServices
Imports acg = Teigha.Geometry

Partial Public Class PrjObjectTran

#Region "   Data Members"

    ''' <summary>
    ''' Corners of the selection's extents before conversion, written by CalculateProjection and
    ''' read by Accept_Click to zoom one of the split viewports.
    ''' </summary>
    Private OrgMin As Point3d
    Private OrgMax As Point3d
    ''' <summary>
    ''' The same corners after TransformPoint converts them to the target system; used by every zoom
    ''' after the transformation.
    ''' </summary>
    Private PrjMin As Point3d
    Private PrjMax As Point3d
    ''' <summary>
    ''' Objects to transform; each selection replaces the whole list rather than adding to it.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' Registry key for this tool's end-view options and the help topic passed to ShowHelp; the
    ''' system names are stored under a separate key.
    ''' </summary>
    Private ObjKey As String = "PrjObjTrn"

#End Region

#Region "   Action Events"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' The transaction wraps the ProjectX work and is committed before the scripted commands
        ' below run, so those commands act on the moved objects.
        Using tr = ActDbs.TransactionManager.StartTransaction
            Using PrjPts As New ProjectX(SrcTxt.Text, TarTxt.Text)
                Dim XfmCnt As Integer

                Try
                    ' DIMSCALE is multiplied by the unit scale, e.g. 10 with a UnitScale of 2
                    ' becomes 20; any failure reading or setting it is swallowed so the
                    ' transformation still runs.
                    Dim DimScl = CDbl(Application.GetSystemVariable("DIMSCALE"))
                    Application.SetSystemVariable("DIMSCALE", DimScl * PrjPts.UnitScale)
                Catch ex As Exception
                End Try

                ' TransformObjects returns a collection whose count is reported against the number
                ' of objects submitted, e.g. "(12) of (15)".
                XfmCnt = PrjPts.TransformObjects(OidLst).Count

                EchoString(ActEdt, "DS> (" & XfmCnt & ") of (" & OidLst.Count & ") Objects Transformed.", True)
            End Using
            tr.Commit()
        End Using

        If EndPts.Checked Then

            ' Command echo is turned off while the scripted commands run and is set back to
            ' its previous value afterwards.
            Dim OldEcho = Application.GetSystemVariable("CMDECHO")
            Application.SetSystemVariable("CMDECHO", 0)
            Try

            ' Splits the view into two vertical viewports, the empty string answering the last
            ' prompt with Enter; the zooms happen only if the command reports OK.
            Using rbMv As New ResultBuffer
                rbMv.Add(New TypedValue(CInt(LispDataType.Text), "_-VPORTS"))
                rbMv.Add(New TypedValue(CInt(LispDataType.Text), "_2"))
                rbMv.Add(New TypedValue(CInt(LispDataType.Text), "_V"))
                rbMv.Add(New TypedValue(CInt(LispDataType.Text), ""))
                If RunCommand(rbMv) = PromptStatus.OK Then
                    ' Viewport 3 is zoomed to the original corners and viewport 2 to the projected
                    ' ones, each with a 0.05 margin argument.
                    Application.SetSystemVariable("CVPORT", CShort(3))
                    ZoomWindow(ActEdt, OrgMin, OrgMax, 0.05F)
                    Application.SetSystemVariable("CVPORT", CShort(2))
                    ZoomWindow(ActEdt, PrjMin, PrjMax, 0.05F)
                End If
            End Using

            ' Applies the current dimension style to everything: _ALL answers the object selection
            ' and the empty entry ends it, so existing dimensions take on the current settings,
            ' including the DIMSCALE set above.
            Using rbSt As New ResultBuffer
                rbSt.Add(New TypedValue(CInt(LispDataType.Text), "_-DIMSTYLE"))
                rbSt.Add(New TypedValue(CInt(LispDataType.Text), "_A"))
                rbSt.Add(New TypedValue(CInt(LispDataType.Text), "_ALL"))
                rbSt.Add(New TypedValue(CInt(LispDataType.Text), ""))
                RunCommand(rbSt)
            End Using

            Finally
                Application.SetSystemVariable("CMDECHO", OldEcho)
            End Try

        ElseIf EndZom.Checked Then

            ' Zoom-only end option fits the projected extents with no margin; when the third
            ' option is chosen the view is left as it is.
            ZoomWindow(ActEdt, PrjMin, PrjMax, 0.0F)

        End If

        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

    Private Sub MainForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ObjSel.Focus()

    End Sub

    ''' <summary>
    ''' Runs on every close, whether by Accept, Cancel or the window frame; the system names go
    ''' under the PrjGenSet key and the three end options under ObjKey.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        RegPutValue("MapWorks", "PrjGenSet", "LstSrc", SrcTxt.Text)
        RegPutValue("MapWorks", "PrjGenSet", "LstTar", TarTxt.Text)

        RegPutValue("MapWorks", ObjKey, "EndPts", EndPts.Checked)
        RegPutValue("MapWorks", ObjKey, "EndZom", EndZom.Checked)
        RegPutValue("MapWorks", ObjKey, "EndNon", EndNon.Checked)

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If DarkTheme(ActEdt) Then SetDark(Me)

        ' The title gets its prefix only when no debugger is attached.
        If Not (Debugger.IsAttached) Then Me.Text = "MapWorks " & Me.Text

        ' Stored systems are applied only when both pass IsValid, so one bad entry leaves both
        ' boxes at their designer values. On a first run EndPts defaults to checked.
        Dim Src As String = RegGetValue("MapWorks", "PrjGenSet", "LstSrc", "")
        Dim Tar As String = RegGetValue("MapWorks", "PrjGenSet", "LstTar", "")

        EndPts.Checked = RegGetValue("MapWorks", ObjKey, "EndPts", True)
        EndZom.Checked = RegGetValue("MapWorks", ObjKey, "EndZom", False)
        EndNon.Checked = RegGetValue("MapWorks", ObjKey, "EndNon", False)

        If IsValid(Src) And IsValid(Tar) Then
            SrcTxt.Text = Src
            TarTxt.Text = Tar
        End If

        ' When running from a .bundle folder the boxes are read-only, leaving the SrcSel and
        ' TarSel pickers as the way to change systems.
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then
            SrcTxt.ReadOnly = True
            TarTxt.ReadOnly = True
        End If

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' The Validated handlers ignore their arguments, so calling them with Nothing fills in the
        ' descriptions for the restored system names.
        SrcTxt_Validated(Nothing, Nothing)
        TarTxt_Validated(Nothing, Nothing)

    End Sub

    Private Sub MdlSel_Click(sender As Object, e As EventArgs) Handles MdlSel.Click

        OidLst = New List(Of ObjectId)

        Dim btr As BlockTableRecord
        ' Every entity id in model space replaces the previous list; the record is only iterated
        ' here.
        Using trans As Transaction = ActDbs.TransactionManager.StartTransaction()
            btr = ModelSpace(ActDbs, OpenMode.ForWrite)
            For Each id As ObjectId In btr
                OidLst.Add(id)
            Next
            trans.Commit()
        End Using

        CalculateProjection()

    End Sub

    Private Sub ObjSel_Click(sender As Object, e As EventArgs) Handles ObjSel.Click

        ' A cancelled or empty selection does not return OK, so the earlier list and displayed
        ' extents stay untouched.
        Dim PromptResult As PromptSelectionResult = ActEdt.GetSelection

        If PromptResult.Status = PromptStatus.OK Then

            OidLst = New List(Of ObjectId)(PromptResult.Value.GetObjectIds)

            CalculateProjection()

        End If

    End Sub

    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SrcSel.Click

        ' SelectSystem is given the current text; an empty result means nothing was picked, so the
        ' box keeps its value.
        Dim SysAlias$ = SelectSystem(SrcTxt.Text)

        If SysAlias$.Length > 0 Then

            SrcTxt.Text = SysAlias$

            SrcTxt_Validated(Nothing, Nothing)

        End If

    End Sub

    Private Sub SrcTxt_GotFocus(sender As Object, e As EventArgs) Handles SrcTxt.GotFocus

        SrcTxt.SelectAll()

    End Sub

    Private Sub SrcTxt_Validated(sender As Object, e As EventArgs) Handles SrcTxt.Validated

        If IsValid(SrcTxt.Text) Then

            ' A purely numeric entry is treated as an EPSG code and replaced with the alias
            ' FindAliasFromEpsg returns before the details are looked up.
            If IsNumeric(SrcTxt.Text) Then SrcTxt.Text = FindAliasFromEpsg(CInt(SrcTxt.Text))

            Dim PrjSys = SystemDetails(SrcTxt.Text)

            SrcDes.Text = DisplayDescription(PrjSys)

        End If

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub

    Private Sub TarSel_Click(sender As Object, e As EventArgs) Handles TarSel.Click

        Dim SysAlias$ = SelectSystem(TarTxt.Text)

        If SysAlias$.Length > 0 Then

            TarTxt.Text = SysAlias$

            TarTxt_Validated(Nothing, Nothing)

        End If

    End Sub

    Private Sub TarTxt_GotFocus(sender As Object, e As EventArgs) Handles TarTxt.GotFocus

        TarTxt.SelectAll()

    End Sub

    Private Sub TarTxt_Validated(sender As Object, e As EventArgs) Handles TarTxt.Validated

        ' Same steps as SrcTxt_Validated, applied to the target box and its description.
        If IsValid(TarTxt.Text) Then

            If IsNumeric(TarTxt.Text) Then TarTxt.Text = FindAliasFromEpsg(CInt(TarTxt.Text))

            Dim PrjSys = SystemDetails(TarTxt.Text)

            TarDes.Text = DisplayDescription(PrjSys)

        End If

    End Sub
    ''' <summary>
    ''' Extents and their projection are computed only when both system boxes hold text, but the
    ''' object count and the Accept button are updated either way.
    ''' </summary>
    Public Sub CalculateProjection()

        If SrcTxt.Text.Length > 0 AndAlso TarTxt.Text.Length > 0 Then

            Dim SrcExt As New Extents3d
            Dim bolRasImg As Boolean = False

            Using tr As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

                For Each Oid As ObjectId In OidLst

                    Dim ObjStt As Integer = 1

                    ' Objects on locked layers are still opened, since the last argument forces
                    ' it.
                    Dim ent As Entity = tr.GetObject(Oid, OpenMode.ForRead, False, True)

                    ' A raster image only sets a flag here; the warning appears once after the
                    ' extents are shown, however many images were found.
                    If TypeOf ent Is RasterImage Then

                        bolRasImg = True

                    End If

                    If (ObjStt <> 0) Then SrcExt.AddExtents(ent.GeometricExtents())

                Next

                tr.Commit()

            End Using

            ' The combined box of all entities; Y is displayed as northing and X as easting.
            OrgMin = SrcExt.MinPoint
            OrgMax = SrcExt.MaxPoint

            OrgLLN.Text = Format(OrgMin.Y, FormatStr(4, False))
            OrgLLE.Text = Format(OrgMin.X, FormatStr(4, False))
            OrgLLZ.Text = Format(OrgMin.Z, FormatStr(4, False))

            OrgURN.Text = Format(OrgMax.Y, FormatStr(4, False))
            OrgURE.Text = Format(OrgMax.X, FormatStr(4, False))
            OrgURZ.Text = Format(OrgMax.Z, FormatStr(4, False))

            ' Only the two corners are converted, so the projected box is built from them alone
            ' rather than from each object's converted geometry.
            PrjMin = TransformPoint(SrcTxt.Text, TarTxt.Text, OrgMin)
            PrjMax = TransformPoint(SrcTxt.Text, TarTxt.Text, OrgMax)

            PrjLLN.Text = Format(PrjMin.Y, FormatStr(4, False))
            PrjLLE.Text = Format(PrjMin.X, FormatStr(4, False))
            PrjLLZ.Text = Format(PrjMin.Z, FormatStr(4, False))

            PrjURN.Text = Format(PrjMax.Y, FormatStr(4, False))
            PrjURE.Text = Format(PrjMax.X, FormatStr(4, False))
            PrjURZ.Text = Format(PrjMax.Z, FormatStr(4, False))

            If bolRasImg Then MsgBox("" &
               "One or more raster images have been selected as part" & vbCrLf &
               "of the objects to be projected.  This tool will attempt" & vbCrLf &
               "to fit the image to the new system but the accuracy of" & vbCrLf &
               "the projection cannot be guaranteed because CAD engines" & vbCrLf &
               "do not have the ability the display the change.  As an" & vbCrLf &
               "example, a rectangular image can become a trapeziod." & vbCrLf &
               "" & vbCrLf &
               "Inspect all images after the transformation to determine" & vbCrLf &
               "if the results are acceptable and make manual adjustments" & vbCrLf &
               "as necessary.  An accurate polyline will be created on the" & vbCrLf &
               "same layer as the image for comparison." & vbCrLf,
               MsgBoxStyle.OkOnly, "Raster Image Detected")

        End If

        ObjRes.Text = "(" & Format(OidLst.Count, "") & ") Objects Selected"

        Accept.Enabled = True

    End Sub

#End Region

End Class
