' Reads the polyline records of an ESRI shapefile and draws each part as a lightweight polyline in
' model space, optionally taking its elevation from an attribute field and putting it on a major
' or minor layer by contour interval. ShpSel_Click picks the .shp, requires the .dbf beside it,
' and adds "<field>" entries to the elevation and layer lists. Accept_Click then reads each
' record's point lists and attribute dictionary inside one transaction, reprojecting points when
' the shapefile's coordinate system differs from the drawing's. Load restores the layer toggle and
' interval from the registry and reads the drawing's code into DwgCod; FormClosing saves both
' settings.
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Public Class PlcShapeRead

    ''' <summary>
    ''' Path of the .dbf that sits beside the chosen shapefile, built in ShpSel_Click by swapping
    ''' the extension.
    ''' </summary>
    Private DbfFil As String = ""
    ''' <summary>
    ''' Coordinate system code of the drawing, read at load; while it is not valid, CrdSel stays
    ''' disabled and no points are reprojected.
    ''' </summary>
    Private DwgCod As String = ""
    ''' <summary>
    ''' Registry subkey for the saved settings and the topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "PlcShpRed"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Dim Mssg As String = ""
        ' The interval is the divisor of the major/minor test below, so zero is refused before any
        ' drawing starts.
        If LayTog.Checked AndAlso ConInt.Value = 0 Then
            MessageBox.Show("Contour interval must be a non-zero number.", Me.Text)
            ConInt.Focus()
            Return
        End If
        Using Shape As New ShapeFile
            Shape.Open(ShpFil.Text)

            ' Any other shape type sets Mssg instead, which keeps the form open with a warning.
            If Shape.Type = ShapeSupport.ShapeType.Polyline Then
                Dim NumEnt As Integer = Shape.Count
                Dim LsrCol As New Dictionary(Of String, String)
                ProgressInit(ActEdt(), "Processing", NumEnt)
                EchoString(ActEdt(), "DS> Drawing PolyContours ... ", False)
                ' The chosen "<field>" entry is unbracketed to get the key used in each record's
                ' attribute dictionary.
                Dim EleNam As String = ElvLst.Text.Replace("<", "").Replace(">", "")
                Dim MajLay As String
                Dim MinLay As String

                Using Act As Transaction = ActDbs.TransactionManager.StartTransaction()
                    Dim BtrMdl As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    For Rec As Integer = 0 To NumEnt - 1
                        ' A record can hold several parts, and each part becomes its own polyline;
                        ' a record with no parts draws nothing but still advances the progress
                        ' bar.
                        Dim ShpPts As List(Of List(Of Point3d)) = Shape.ReadPoints(Rec)
                        If ShpPts.Count > 0 Then
                            ' One attribute dictionary is shared by all parts of the record, so
                            ' every part gets the same elevation and layer.
                            LsrCol = Shape.ReadData(Rec)

                            For Each PntLst As List(Of Point3d) In ShpPts
                                ' Points are transformed only when both codes are valid and differ
                                ' ignoring case, so "abc" against "ABC" skips the transform.
                                If IsValid(CrdSys.Text) AndAlso IsValid(DwgCod) AndAlso Not (CrdSys.Text.ToUpper = DwgCod.ToUpper) Then
                                    Using X As New ProjectX(CrdSys.Text, DwgCod)
                                        X.TransformList(PntLst)
                                    End Using
                                End If

                                Dim LwPly As Polyline = AddLwPolyline(BtrMdl, PntLst, Nothing)
                                ' Database defaults are applied first so that the layer and color
                                ' set below override them.
                                LwPly.SetDatabaseDefaults()

                                ' With no elevation field chosen, the polyline keeps the elevation
                                ' it was created with.
                                If ElvLst.SelectedIndex > -1 Then
                                    Dim RecVal As Object = LsrCol(EleNam)
                                    If TypeOf RecVal Is String Then
                                        Dim AltStr As String = RecVal
                                        AltStr = StripAlpha(StripSpaces(AltStr))
                                        LwPly.Elevation = ToDouble(AltStr)
                                    Else
                                        LwPly.Elevation = LsrCol(EleNam)
                                    End If
                                End If

                                If LayTog.Checked Then
                                    ' Elevation is rounded to 3 decimals so values like 1499.9999
                                    ' still count as major. For example, 1500 Mod 100 = 0 goes to
                                    ' the major layer, while 1550 goes to the minor one.
                                    If Math.Round(LwPly.Elevation, 3) Mod Convert.ToDouble(ConInt.Value) = 0 Then
                                        MajLay = MajLst.Text
                                        ' A bracketed entry means a field name, so the layer name
                                        ' comes from this record's value and each record can land
                                        ' on its own layer; any other entry is used as a literal
                                        ' layer name.
                                        If MajLay.StartsWith("<") And MajLay.EndsWith(">") Then
                                            MajLay = LsrCol(MajLay.Replace("<", "").Replace(">", ""))
                                        End If
                                        LwPly.LayerId = LayerAdd(ActDbs, MajLay, -1)
                                    Else
                                        MinLay = MinLst.Text
                                        If MinLay.StartsWith("<") And MinLay.EndsWith(">") Then
                                            MinLay = LsrCol(MinLay.Replace("<", "").Replace(">", ""))
                                        End If
                                        LwPly.LayerId = LayerAdd(ActDbs, MinLay, -1)
                                    End If
                                End If

                                ' Color index 256 is ByLayer, so the polyline shows the color of
                                ' whichever layer it ended on.
                                LwPly.ColorIndex = 256
                            Next
                        End If
                        ' Progress advances once per record, matching the NumEnt count given to
                        ' ProgressInit.
                        ProgressBump(ActEdt())
                    Next
                    ' All records are committed together; if anything throws earlier, the
                    ' transaction is disposed uncommitted and none of the polylines remain.
                    Act.Commit()
                End Using
                EchoString(ActEdt(), "DS> Drawing PolyContours ... Done.", True)

                ProgressStop(ActEdt())
            Else
                Mssg = "Shape File Does Not Contain Polylines !!!"
            End If
        End Using
        ' Mssg is only set for a non-polyline file; on success the form closes.
        If IsValid(Mssg) Then
            MsgBox(Mssg, MsgBoxStyle.Exclamation, Me.Text)
        Else
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub LayTog_CheckedChanged(sender As Object, e As EventArgs) Handles LayTog.CheckedChanged
        MajLab.Enabled = LayTog.Checked
        MajLst.Enabled = LayTog.Checked
        MinLab.Enabled = LayTog.Checked
        MinLst.Enabled = LayTog.Checked
        ConLab.Enabled = LayTog.Checked
        ConInt.Enabled = LayTog.Checked
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' These keys are read back in MainForm_Load with defaults of True and 100.
        RegPutValue("MapWorks", ObjKey, "LayTog", LayTog.Checked)
        RegPutValue("MapWorks", ObjKey, "ConInt", ConInt.Value)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        ' The product prefix is added to the title only outside a debugger.
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        LayTog.Checked = RegGetValue("MapWorks", ObjKey, "LayTog", True)
        ConInt.Value = RegGetValue("MapWorks", ObjKey, "ConInt", 100.0)

        Using Act As Transaction = ActDbs.TransactionManager.StartTransaction()
            ' Drawing layer names fill both layer lists; field entries are added later when a
            ' shapefile is chosen.
            Dim LayLst As List(Of String) = LayerList(ActDbs(), False)

            If LayLst.Count > 0 Then
                MajLst.Items.AddRange(LayLst.ToArray)
                MinLst.Items.AddRange(LayLst.ToArray)
            End If
            DwgCod = Project.DwgCodeGet

            ' Picking a source system only matters when the drawing has a code to transform into.
            CrdSel.Enabled = IsValid(DwgCod)
        End Using

        ' Called directly so the enabled state matches the toggle restored from the registry.
        LayTog_CheckedChanged(Nothing, Nothing)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt(), ObjKey)
    End Sub

    Private Sub ShpSel_Click(sender As Object, e As EventArgs) Handles ShpSel.Click
        Using SldFrm As New OpenFileDialog With {.Filter = "ESRI Files (*.shp)|*.shp", .Title = "Select Shape File"}
            If SldFrm.ShowDialog = DialogResult.OK Then
                Dim ShpFilNam As String = IO.Path.GetFileNameWithoutExtension(SldFrm.FileName)
                ShpFil.Text = SldFrm.FileName
                DbfFil = IO.Path.ChangeExtension(ShpFil.Text, ".dbf")
                If IO.File.Exists(DbfFil) Then
                    Dim FldLst As List(Of DataField) = DbfFields(DbfFil)

                    ' Field entries from a previously chosen file are removed first.
                    ElvLst.Items.Clear()
                    ' Walking backward lets RemoveAt drop bracketed field entries without shifting
                    ' indices not yet visited, so plain layer names stay while old fields go.
                    For Idx As Integer = MajLst.Items.Count - 1 To 0 Step -1
                        Dim Itm As String = MajLst.Items(Idx).ToString
                        If Itm.StartsWith("<") AndAlso Itm.EndsWith(">") Then MajLst.Items.RemoveAt(Idx)
                    Next
                    For Idx As Integer = MinLst.Items.Count - 1 To 0 Step -1
                        Dim Itm As String = MinLst.Items(Idx).ToString
                        If Itm.StartsWith("<") AndAlso Itm.EndsWith(">") Then MinLst.Items.RemoveAt(Idx)
                    Next

                    For Each FldInf As DataField In FldLst
                        ElvLst.Items.Add("<" & FldInf.FldNam & ">")
                        MajLst.Items.Add("<" & FldInf.FldNam & ">")
                        MinLst.Items.Add("<" & FldInf.FldNam & ">")
                    Next
                    ' A single field is selected automatically; with several, the user must choose
                    ' or no elevation is set.
                    If ElvLst.Items.Count = 1 Then ElvLst.SelectedIndex = 0

                    CrdSys.Text = Project.FindProjection(ShpFil.Text)

                    ' Accept is enabled only once the .dbf is found, since Accept_Click reads
                    ' attributes for every record.
                    Accept.Enabled = True
                Else
                    MsgBox("Corresponding Data File Missing !!!",
                           MsgBoxStyle.Exclamation, Me.Text)
                    Accept.Enabled = False
                End If
            End If
        End Using
    End Sub

    Private Sub CrdSel_Click(sender As Object, e As EventArgs) Handles CrdSel.Click
        Dim Sys As String
        ' The current text is offered as the starting choice, and it is replaced only when the
        ' returned system is valid.
        Sys = Project.SelectSystem(CrdSys.Text)
        If IsValid(Sys) Then CrdSys.Text = Sys
    End Sub
End Class
