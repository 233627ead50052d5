' A dialog that sets the active drawing's coordinate system and applies related drawing settings.
' The imports switch between AutoCAD and BricsCAD namespaces, with AcAp as a shared alias so the
' same code builds against either host. On load, the form reads saved checkbox options from the
' registry and the drawing's current system code, then runs the validation handler to fill the
' number, description and units fields. Validation turns a numeric entry into an alias and
' replaces the name with the code returned by SystemDetails. Accept stores that code, then zooms,
' draws extents, sets units and saves the name as the options direct.
#If ACAD Then
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AcAp = Autodesk.AutoCAD.ApplicationServices.Core.Application
#Else
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports AcAp = Bricscad.ApplicationServices.Application
#End If

Public Class PrjDwgSysSet

    ''' <summary>
    ''' Used both as the registry section for this form's checkbox states and as the help topic key
    ''' passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "PrjDwgSys"

    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click

        'Genearlized Variables
        Dim LftTop, RgtBot As Point3d
        ' Color index passed to DrawVector for the temporary outline; it is set to 1 just before
        ' drawing.
        Dim MarClr As Integer

        'Check Input
        If Not SysNam.Text.IsValid Then
            ' An empty name is rejected here, before any transaction is opened.
            MsgBox(Prompt:="No System Designated", Buttons:=vbOKOnly + vbExclamation, Title:=Me.Text)
            Exit Sub
        End If
        
        'Start Transaction
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction()

            'Open Model Space
            Using DwgMod As BlockTableRecord = ActDbs.ModelSpace(OpenMode.ForWrite)

                'Check Code
                If DwgCodeSet(SysNam.Text) Then

                    'Get Information
                    Dim DwgSys As Project.PrjDatRec = SystemDetails(SysNam.Text)

                    'Check for Information
                    If DwgSys.ValRes Then

                        'Zoom the window to the system extents
                        If ZomExt.Checked Then
                            EchoString(ActEdt, "DS> " & "Zoom Window (" & Format(DwgSys.CrdMin.X, "0.0000") & "," & Format(DwgSys.CrdMin.Y, "0.0000") & ") (" & Format(DwgSys.CrdMax.X, "0.0000") & "," & Format(DwgSys.CrdMax.Y, "0.0000") & ")", True)
                            ' The corners come from the system record's min and max coordinates,
                            ' the same ones echoed to the command line above with four decimals.
                            ZoomWindow(ActEdt, DwgSys.CrdMin, DwgSys.CrdMax, 0.05F)
                        End If

                        'Set GeoMarkerVisibility
                        AcAp.SetSystemVariable("GEOMARKERVISIBILITY", IIf(GeoMrk.Checked, 1, 0))

                        'Draw the lines if set
                        If ZomExt.Checked Then

                            'Set Color
                            MarClr = 1

                            'Draw Lower Left
                            LftTop = New Point3d(DwgSys.CrdMin.X, DwgSys.CrdMax.Y, 0)
                            ' The other two corners are built by mixing the extents: with min
                            ' (0,0) and max (10,5), LftTop is (0,5) and RgtBot is (10,0). These
                            ' vectors are drawn only when ZomExt is checked, not DrwExt.
                            RgtBot = New Point3d(DwgSys.CrdMax.X, DwgSys.CrdMin.Y, 0)
                            ' The four vectors go min, left top, max, right bottom and back to
                            ' min, which closes the rectangle.
                            ActEdt.DrawVector(DwgSys.CrdMin, LftTop, MarClr, True)
                            ActEdt.DrawVector(LftTop, DwgSys.CrdMax, MarClr, True)
                            ActEdt.DrawVector(DwgSys.CrdMax, RgtBot, MarClr, True)
                            ActEdt.DrawVector(RgtBot, DwgSys.CrdMin, MarClr, True)
                            ' Refreshes the display so the vectors appear while the command is
                            ' still running.
                            AcAp.UpdateScreen()

                        End If

                        'Draw the extents rectangle if set
                        If DrwExt.Checked Then

                            'Create Polyline
                            Using PrjExt As Polyline = New Polyline
                                ' Takes the current layer, color and other defaults from the
                                ' active database before any vertices are added.
                                PrjExt.SetDatabaseDefaults()

                                'Draw Polyline
                                PrjExt.AddVertexAt(0, New Point2d(DwgSys.CrdMin.X, DwgSys.CrdMin.Y), 0, 0, 0)
                                ' Zero bulge and widths give straight, thin segments. With min
                                ' (0,0) and max (10,5) the vertices are (0,0), (0,5), (10,5),
                                ' (10,0).
                                PrjExt.AddVertexAt(1, New Point2d(DwgSys.CrdMin.X, DwgSys.CrdMax.Y), 0, 0, 0)
                                PrjExt.AddVertexAt(2, New Point2d(DwgSys.CrdMax.X, DwgSys.CrdMax.Y), 0, 0, 0)
                                PrjExt.AddVertexAt(3, New Point2d(DwgSys.CrdMax.X, DwgSys.CrdMin.Y), 0, 0, 0)
                                ' Closed adds the fourth edge from the last vertex back to vertex
                                ' 0.
                                PrjExt.Closed = True
                                ' The polyline is appended to model space and registered with the
                                ' transaction. It persists only if the Commit at the end runs.
                                DwgMod.AppendEntity(PrjExt)
                                Trans.AddNewlyCreatedDBObject(PrjExt, True)
                            End Using

                        End If

                        'Report the current system
                        EchoString(ActEdt, "DS> " & "Coordinate System [" & SysNam.Text & "] Set Current.", True)

                        'Set USERS5 to mark drawing as processed and updated
                        AcAp.SetSystemVariable("USERS5", Now.ToString("yyyy-MM-ddHH:mm:ss") & CStr(Rnd() * 100))

                        'Set Units
                        If SetUni.Checked Then
                            ' SysUni.Tag was set during validation to the record's unit value for
                            ' projected systems and to 0 otherwise.
                            AcAp.SetSystemVariable("INSUNITS", SysUni.Tag)
                            ' Angles are shown as decimal degrees, lengths as decimal, both with
                            ' four places. ANGDIR 1 measures angles clockwise, and ANGBASE 90
                            ' degrees in radians puts zero at north.
                            AcAp.SetSystemVariable("AUNITS", 0)
                            AcAp.SetSystemVariable("AUPREC", 4)
                            AcAp.SetSystemVariable("LUNITS", 2)
                            AcAp.SetSystemVariable("LUPREC", 4)
                            AcAp.SetSystemVariable("ANGDIR", 1)
                            AcAp.SetSystemVariable("ANGBASE", Deg2Rad(90.0))
                            AcAp.SetSystemVariable("SNAPANG", 0.0)
                        End If

                        'Store Project Datum
                        RegPutValue("MapWorks", "PrjGenSet", "LstSrc", SysNam.Text)

                        'Close Dialog
                        Me.Close()

                    Else
                        ' Exit Sub skips Commit, so the transaction is disposed without being
                        ' committed.
                        MsgBox(Prompt:="Invalid System Specified", Buttons:=vbOKOnly + vbExclamation)
                        Exit Sub
                    End If
                Else
                    ' In this branch execution continues to Commit, and the dialog stays open.
                    MsgBox(Prompt:="Unable to save system", Buttons:=vbOKOnly + vbExclamation, Title:=Me.Text)
                End If
            End Using

            'Complete the Transaction Object
            Trans.Commit()

        End Using

    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click
        ' Closing raises FormClosing, which saves the checkbox states.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close, whether from Accept, Cancel or the window itself, so the checkbox
    ''' states are always written back.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        'Store Values
        RegPutValue("MapWorks", Me.ObjKey, "DrwExt", Me.DrwExt.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "GeoMrk", Me.GeoMrk.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "SetUni", Me.SetUni.Checked)
        RegPutValue("MapWorks", Me.ObjKey, "ZomExt", Me.ZomExt.Checked)

    End Sub

    ''' <summary>
    ''' The drawing's current code is read inside its own transaction. The validation handler is
    ''' then called directly so the other fields match the name.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        'Set colors if dark theme
        If DarkTheme(ActEdt) Then SetDark(Me)

        'Set form title
        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        'Retrieve Values
        Me.DrwExt.Checked = RegGetValue("MapWorks", Me.ObjKey, "DrwExt", False)
        Me.GeoMrk.Checked = RegGetValue("MapWorks", Me.ObjKey, "GeoMrk", False)
        ' SetUni defaults to checked, and the other options default to unchecked.
        Me.SetUni.Checked = RegGetValue("MapWorks", Me.ObjKey, "SetUni", True)
        Me.ZomExt.Checked = RegGetValue("MapWorks", Me.ObjKey, "ZomExt", False)

        'Start Transaction
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction()

            'Get Current System
            Me.SysNam.Text = DwgCodeGet()

            'Complete the Transaction Object
            Trans.Commit()

        End Using

        'Validate System to fill controls
        SysNam_Validated(Nothing, Nothing)

        'Do not allow change name if active apps from bundle
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then Me.SysNam.ReadOnly = True

    End Sub

    ''' <summary>
    ''' The current name is passed to SelectSystem. An empty or invalid result leaves the field and
    ''' the other controls unchanged.
    ''' </summary>
    Private Sub SrcSel_Click(sender As System.Object, e As System.EventArgs) Handles SysSel.Click

        'Declarations
        Dim DwgNew As String

        'Get New System
        DwgNew = SelectSystem(Me.SysNam.Text)

        'Check for valid response
        If DwgNew.IsValid Then

            'Set System Name
            Me.SysNam.Text = DwgNew

            'Validate System to fill controls
            SysNam_Validated(Nothing, Nothing)

        End If

    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        ' The help topic is the same key used for the registry section.
        ActEdt.ShowHelp(Me.ObjKey)
    End Sub

    ''' <summary>
    ''' Load and the select button also call this handler directly with Nothing for both arguments,
    ''' so it must not use sender or e.
    ''' </summary>
    Private Sub SysNam_Validated(sender As System.Object, e As System.EventArgs) Handles SysNam.Validated

        'Declarations
        Dim DatBlk As Project.PrjDatRec

        'Check for input
        If Me.SysNam.Text.IsValid Then

            'Check for numeric
            If IsNumeric(Me.SysNam.Text) Then Me.SysNam.Text = FindAliasFromEpsg(CInt(Me.SysNam.Text))

            'Overwrite Input with Details Code
            DatBlk = SystemDetails(Me.SysNam.Text)

            'Check for information
            If DatBlk.ValRes Then

                'Populate controls
                Me.SysNam.Text = DatBlk.AutCod
                ' The name is replaced with the record's own code, so entering an EPSG number or
                ' an alias ends up showing the code.
                Me.SysNum.Text = DatBlk.EpsCod
                Me.SysDes.Text = DatBlk.DesStr

                'Check for projected
                If DatBlk.SysTyp = "P" Then

                    'Check Units
                    Select Case DatBlk.UniVal
                        ' These unit values match the INSUNITS codes, so the tag can go straight
                        ' to INSUNITS. Other values clear the units text.
                        Case 2
                            ' The tag keeps UniVal even when the text is cleared. For example,
                            ' UniVal 2 shows FOOT, sets the tag to 2 and appends " Foot" to the
                            ' description.
                            Me.SysUni.Text = "FOOT"
                        Case 6
                            Me.SysUni.Text = "METER"
                        Case Else
                            Me.SysUni.Text = ""
                    End Select

                    'Set Tag
                    Me.SysUni.Tag = DatBlk.UniVal

                Else

                    'Clear Tag
                    Me.SysUni.Tag = 0

                End If

                'Add case
                If SysUni.Text.IsValid Then Me.SysDes.Text &= " " & Me.SysUni.Text.ToCase(CaseMethod.Title)

                'Check Case
                If DatBlk.SysRef.IsValid Then Me.SysDes.Text &= " / " & DatBlk.SysRef

            End If

        Else

            'Name entry required
            Me.SysNum.Text = ""
            ' The fields are cleared when the name is empty, but SysUni.Tag keeps its last value.
            Me.SysUni.Text = ""
            Me.SysDes.Text = ""

        End If

    End Sub

End Class
