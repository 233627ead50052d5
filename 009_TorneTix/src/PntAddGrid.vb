' Builds a rectangular grid of survey points from a dialog and posts them to the drawing. The load
' handler fills in defaults from the current surfaces, point groups and snap spacing. The pick
' button lets the user drag the grid's corners on screen instead of typing them. Accept checks the
' fields, walks northing and easting by their spacings to build the points, and hands the list to
' Points.Add in a single call.
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports System.Windows.Forms

Public Class PntAddGrid

    ''' <summary>
    ''' Key passed to ShowHelp to pick this dialog's help topic.
    ''' </summary>
    Dim ObjKey As String = "PntAddGrd"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        Dim Rtn As Boolean = True
        ' Blank fields and zero spacings are checked here. Either keeps the dialog open.
        If LowNor.Text = "" Then Rtn = False
        If LowEas.Text = "" Then Rtn = False
        If HghNor.Text = "" Then Rtn = False
        If HghEas.Text = "" Then Rtn = False
        If IntVer.Text = "" Then Rtn = False
        If IntHor.Text = "" Then Rtn = False
        ' A zero Step would never move the For loops below, so a zero spacing is rejected before
        ' any loop starts.
        If Rtn = True AndAlso (ToDouble(IntVer.Text) = 0 OrElse ToDouble(IntHor.Text) = 0) Then Rtn = False

        If Rtn = True Then

            Using ThisTrans As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim NewPnts As New List(Of SurveyPoint)

                Dim LowValNor As Double = ToDouble(LowNor.Text)
                Dim HghValNor As Double = ToDouble(HghNor.Text)
                Dim IntValNor As Double = ToDouble(IntVer.Text)
                ' Both bounds are inclusive. For example, northing 100 to 120 by 10 gives 100, 110
                ' and 120, and easting 50 to 70 by 10 also gives three values, so nine points are
                ' made. If the low value is above the high value with a positive spacing, no
                ' points are made and the "No Qualifying Points" message is shown instead.
                For Nor As Double = LowValNor To HghValNor Step IntValNor

                    Dim LowValEas As Double = ToDouble(LowEas.Text)
                    Dim HghValEas As Double = ToDouble(HghEas.Text)
                    Dim IntValEas As Double = ToDouble(IntHor.Text)
                    For Eas As Double = LowValEas To HghValEas Step IntValEas

                        Dim PntHld As New SurveyPoint
                        PntHld.Point = "<Auto>"
                        PntHld.Northing = Nor
                        PntHld.Easting = Eas
                        ' Numeric text is used as a fixed elevation. Any other text is taken as a
                        ' surface name, as listed by the load handler, and the elevation is read
                        ' from that surface at the point's location.
                        If IsNumeric(PntElv.Text) = True Then
                            PntHld.Elevation = ToDouble(PntElv.Text)
                        Else
                            PntHld.Elevation = Surfaces.ElevAtPoint(PntHld.Location, PntElv.Text)
                        End If
                        PntHld.RawDescription = PntDes.Text

                        NewPnts.Add(PntHld)

                    Next

                Next

                If NewPnts.Count > 0 Then
                    EchoString(ActEdt, "DS> Posting Points to Drawing ... ", False)
                    ' DoEvents lets the command-line message appear before the posting call runs.
                    DoEvents()
                    Points.Add(NewPnts, False, PntGrp.Text)
                    EchoString(ActEdt, "DS> Posting Points to Drawing ... Done.", True)
                    DoEvents()
                Else
                    EchoString(ActEdt, "DS> No Qualifying Points Found !!!", True)
                    DoEvents()
                End If

                ThisTrans.Commit()

                Me.Close()

            End Using

            Me.Close()

        Else

            MsgBox("One or more fields are blank, or a spacing is zero", MsgBoxStyle.Exclamation, Text)

        End If

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As System.Object, _
                     ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                     Handles Me.FormClosing


    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                                                               Handles Me.Load

        ' The dark theme is applied before the dialog is shown.
        If DarkTheme(ActEdt) Then SetDark(Me)

        ' The product name is added to the title only when no debugger is attached.
        If Debugger.IsAttached = False Then Me.Text = "MapWorks " & Me.Text

        Using ThisTrans As Transaction = ActDbs.TransactionManager.StartTransaction

            ' The elevation box offers the surface names, but it starts with the numeric text
            ' "0.00", so by default a flat elevation is used.
            PntElv.Items.AddRange(Surfaces.GetNameDict.KeyArray)
            PntElv.Text = "0.00"

            Dim GrpNams As List(Of String) = Points.GroupNames()

            ' With no existing groups, the group box keeps whatever text it already had.
            If GrpNams.Count > 0 Then
                PntGrp.Items.AddRange(GrpNams.ToArray)
                PntGrp.Text = PntGrp.Items(0)
            End If

            ' The default spacings come from SNAPUNIT, with X used for the easting spacing and Y
            ' for the northing spacing.
            Dim SnapUnt As Point2d = Bricscad.ApplicationServices.Application.GetSystemVariable("SNAPUNIT")
            IntHor.Text = Format(SnapUnt.X, "0.00")
            IntVer.Text = Format(SnapUnt.Y, "0.00")

            ThisTrans.Commit()

        End Using

    End Sub

    Private Sub PntPik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PntPik.Click

        'hides self
        FormHide(ActEdt, Me, False)

        ' The current snap settings are saved so they can be restored after the pick, whether it
        ' succeeds or is cancelled.
        Dim SnpVal As Int16 = Bricscad.ApplicationServices.Application.GetSystemVariable("SNAPMODE")
        Dim SnpUnt As Point2d = Bricscad.ApplicationServices.Application.GetSystemVariable("SNAPUNIT")

        'request point one
        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPMODE", CShort(1))
        ' The snap spacing is set to the grid spacing, so the picked corners land on grid
        ' positions.
        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPUNIT", New Point2d(ToDouble(IntHor.Text), ToDouble(IntVer.Text)))
        If SnpVal = 0 Then EchoString(ActEdt, "DS> SnapMode Temporarily Turned On ...", True)

        Dim Opt01 As New PromptPointOptions(vbCrLf & "DS> First Corner:")

        Dim Ptd01 As PromptPointResult = ActEdt.GetPoint(Opt01)

        If Ptd01.Status = PromptStatus.OK Then

            Dim Opt02 As New PromptCornerOptions(vbCrLf & "DS> Other Corner:", Ptd01.Value)

            Dim Ptd02 As PromptPointResult = ActEdt.GetCorner(Opt02)

            If Ptd02.Status = PromptStatus.OK Then

                ' Min and max are taken from the extents, so the picking order does not matter.
                ' For example, picking (150,200) and then (100,250) gives easting 100 to 150 and
                ' northing 200 to 250.
                Dim ExtPnt As New Extents3d(Ptd01.Value, Ptd01.Value)

                'add the points
                ExtPnt.AddPoint(Ptd01.Value)
                ExtPnt.AddPoint(Ptd02.Value)

                'write the coordinates
                LowNor.Text = Format(ExtPnt.MinPoint.Y, "0.00")
                LowEas.Text = Format(ExtPnt.MinPoint.X, "0.00")
                HghNor.Text = Format(ExtPnt.MaxPoint.Y, "0.00")
                HghEas.Text = Format(ExtPnt.MaxPoint.X, "0.00")

            End If

        End If


        ' The snap settings are restored on every path, including when either prompt is cancelled.
        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPUNIT", SnpUnt)
        Bricscad.ApplicationServices.Application.SetSystemVariable("SNAPMODE", SnpVal)

        'shows self
        FormShow(ActEdt, Me, False)

    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

End Class
