' Imports point features from a shapefile into the drawing's survey points. ShpSel takes the
' chosen .shp and requires a matching .dbf beside it, then fills the field combo boxes and the
' extended-data grid from that file's fields. Accept reads each record's geometry and attribute
' dictionary and maps the selected fields onto a SurveyPoint. It then posts the whole list to the
' chosen group inside one transaction. Load must run first, because it seeds the placeholder texts
' that Accept compares against and the group list.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Public Class PntShapeRead

    ''' <summary>
    ''' Set by ShpSel to the shapefile path with its extension changed to .dbf, and empty until a
    ''' file has been picked.
    ''' </summary>
    Private DbfFil As String = ""
    ''' <summary>
    ''' Key that ShoHlp passes to ActEdt.ShowHelp.
    ''' </summary>
    Private ObjKey As String = "PntShpRed"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        Dim Msg As String = ""
        Dim SrvPnts As New List(Of SurveyPoint)

        'Open Shape File
        Using ESR As New ShapeFile
            ESR.Open(ShpFil.Text)

            'Read Points
            If ESR.Type = ShapeSupport.ShapeType.Point Then
                EchoString(ActEdt, "DS> Collecting Shape Points ... ", False)
                ' The same zero-based index fetches both the geometry and the attribute row of one
                ' record.
                For Lup As Integer = 0 To ESR.Count - 1
                    'Init Vars
                    Dim Tmp As New SurveyPoint

                    'Collect Data
                    Tmp.Location = ESR.ReadPoint(Lup)
                    ' Keyed by .dbf field name, and every name offered in the combos and grid
                    ' comes from that file. Dictionary.Item throws KeyNotFoundException if a
                    ' selected name is absent.
                    Dim Dat As Dictionary(Of String, String) = ESR.ReadData(Lup)

                    'Collect Field Data
                    If PntFld.Text <> "<Auto>" Then Tmp.Point = Dat.Item(PntFld.Text)
                    ' A combo left on its placeholder leaves that property unassigned. Any other
                    ' selection is a field name whose text value is assigned.
                    If NorFld.Text <> "<ShapeNorth>" Then Tmp.Northing = Dat.Item(NorFld.Text)
                    If EasFld.Text <> "<ShapeEast>" Then Tmp.Easting = Dat.Item(EasFld.Text)
                    If ElvFld.Text <> "<ShapeElev>" Then Tmp.Elevation = Dat.Item(ElvFld.Text)

                    'Collect Description
                    If DesFld.Text.IsValid Then Tmp.RawDescription = Dat.Item(DesFld.Text)

                    'Collect Extended
                    Dim Ext As New Dictionary(Of String, String)
                    ' Grid columns are 0 = include checkbox, 1 = source field, 2 = key to store
                    ' under. For example, a checked row ("ZONE", "Zone") adds Ext("Zone") =
                    ' Dat("ZONE"). Two checked rows with the same key make Ext.Add throw
                    ' ArgumentException.
                    For Pdx As Integer = 0 To ExtGrd.RowCount - 1
                        If ExtGrd.Item(0, Pdx).Value = True Then
                            Ext.Add(ExtGrd.Item(2, Pdx).Value, Dat.Item(ExtGrd.Item(1, Pdx).Value))
                        End If
                    Next
                    ' Extended is set only when at least one row was checked.
                    If Ext.Count > 0 Then Tmp.Extended = Ext

                    'Add Shape Point
                    SrvPnts.Add(Tmp)
                Next
                EchoString(ActEdt, "DS> Collecting Shape Points ... Done.", True)
            Else
                ' A non-point file also leaves SrvPnts empty, so the later branch sets the same
                ' message again.
                Msg = "Shape File Does Not Contain Points !!!"
            End If
        End Using

        'Post To Database
        If SrvPnts.Count > 0 Then
            EchoString(ActEdt, "DS> Posting Collected Points ... ", False)
            ' Points.Add runs inside this transaction and persists only through Commit. An
            ' exception before Commit disposes the transaction without committing.
            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction


                'Post Points
                Points.Add(SrvPnts, False, GrpLst.Text)

                'Clean Up
                Trans.Commit()
            End Using
            EchoString(ActEdt, "DS> Posting Collected Points ... Done.", True)
        Else
            Msg = "Shape File Does Not Contain Points !!!"
        End If

        'Finished Successfully
        If Msg.IsValid Then
            ' The form stays open whenever a message was set, so the user can pick another file.
            ' It closes only on a clean run.
            MsgBox(Msg, vbExclamation, Text)
        Else
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' These placeholder strings must match the literals tested in Accept and re-added in ShpSel.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Set Gui Theme
        If ActEdt.DarkTheme Then SetDark(Me)

        'Update Gui Labels
        If Not Debugger.IsAttached Then Text = "MapWorks " & Text

        'Set Field Text
        PntFld.Text = "<Auto>"
        NorFld.Text = "<ShapeNorth>"
        EasFld.Text = "<ShapeEast>"
        ElvFld.Text = "<ShapeElev>"

        'Open Transaction
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

            'Retieve Point Groups
            Dim PntGrps As List(Of String) = Points.GroupNames
            ' AddRange runs only when at least one group name exists.
            If PntGrps.Count > 0 Then GrpLst.Items.AddRange(PntGrps.ToArray)

            'Closing Transaction
        End Using
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ActEdt.ShowHelp(ObjKey)
    End Sub

    Private Sub ShpSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShpSel.Click
        'Collect Shape File
        Using BrowseFile As New OpenFileDialog
            With BrowseFile
                'Update Browser Properties
                .Filter = "ESRI Files (*.shp)|*.shp"
                .Title = "Select Shape File"

                'Open File
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    'Collect Group Tag
                    Dim Nam As String
                    ' Becomes the default group name in upper case, for example "trees.shp" gives
                    ' "TREES".
                    Nam = IO.Path.GetFileNameWithoutExtension(.FileName)

                    'Collect File Name
                    ShpFil.Text = .FileName

                    'Collect Data File
                    DbfFil = IO.Path.ChangeExtension(ShpFil.Text, ".dbf")

                    'Update Field Data
                    If IO.File.Exists(DbfFil) Then
                        'Read Fields
                        Dim Dfs As List(Of SupExtDataTable.DataField) = SupExtDataTable.DbfFields(DbfFil)
                        ' The lists are rebuilt on every pick so fields from an earlier file do
                        ' not linger, with each placeholder re-added as the first item. DesFld has
                        ' no placeholder and is simply emptied.
                        PntFld.Items.Clear() : PntFld.Items.Add("<Auto>")
                        NorFld.Items.Clear() : NorFld.Items.Add("<ShapeNorth>")
                        EasFld.Items.Clear() : EasFld.Items.Add("<ShapeEast>")
                        ElvFld.Items.Clear() : ElvFld.Items.Add("<ShapeElev>")
                        DesFld.Items.Clear()
                        ExtGrd.Rows.Clear()
                        PntFld.Text = "<Auto>"
                        NorFld.Text = "<ShapeNorth>"
                        EasFld.Text = "<ShapeEast>"
                        ElvFld.Text = "<ShapeElev>"
                        DesFld.Text = ""
                        For Each Pnt As SupExtDataTable.DataField In Dfs
                            PntFld.Items.Add(Pnt.FldNam)
                            NorFld.Items.Add(Pnt.FldNam)
                            EasFld.Items.Add(Pnt.FldNam)
                            ElvFld.Items.Add(Pnt.FldNam)
                            DesFld.Items.Add(Pnt.FldNam)
                            ' Every field starts checked and mapped to a key equal to its own
                            ' name.
                            ExtGrd.Rows.Add(True, Pnt.FldNam, Pnt.FldNam)
                        Next

                        'Set Current Item
                        ExtGrd.CurrentCell = Nothing

                        'Set Group Name
                        GrpLst.Text = Nam.ToUpper
                        ' Accept is enabled only once the matching .dbf exists. It is disabled
                        ' again when the .dbf is missing.
                        Accept.Enabled = True
                    Else
                        MsgBox("Corresponding Data File Missing !!!", vbExclamation, Text)
                        Accept.Enabled = False
                    End If
                End If

                'Closing Browse File
            End With
        End Using
    End Sub
End Class
