' Dialog for choosing a coordinate system for the active drawing and applying it. Load restores
' four option checkboxes from the registry and the drawing's stored code, then calls
' SysNam_Validated to fill in the number, description and unit; picking or typing a system reruns
' that validation. Accept stores the code through DwgCodeSet and, inside one transaction, can zoom
' to and outline the system extents, draw an extents polyline, and set unit and angle system
' variables. Closing the form by any route saves the checkbox states for the next Load.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class PrjDwgSysSet
    ''' <summary>
    ''' Registry section for this form's options, and the topic key passed to ShowHelp.
    ''' </summary>
    Dim ObjKey As String = "PrjDwgSys"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click

        If SysNam.Text.IsValid Then

            Using Trn As Transaction = TorneTix.ActDbs.TransactionManager.StartTransaction
                ' Model space is opened for write before anything else so that the optional
                ' extents polyline can be appended inside the same transaction.
                Using ObjMsp As BlockTableRecord = TorneTix.ModelSpace(TorneTix.ActDbs, OpenMode.ForWrite)

                    If DwgCodeSet(SysNam.Text) Then

                        Dim PrjDat As PrjDatRec = SystemDetails(SysNam.Text)

                        ' DwgCodeSet has already run when this check fails, so the transaction is
                        ' left without a commit.
                        If PrjDat.ValRes Then
                            If ZomExt.Checked Then
                                EchoString(ActEdt, "DS> Zoom Window (" & Format(PrjDat.CrdMin.X, "0.0000") & "," & Format(PrjDat.CrdMin.Y, "0.0000") & ") (" & Format(PrjDat.CrdMax.X, "0.0000") & "," & Format(PrjDat.CrdMax.Y, "0.0000") & ")", True)
                                ZoomWindow(ActEdt, PrjDat.CrdMin, PrjDat.CrdMax, 0.05F)
                            End If

                            ' Marker visibility follows its checkbox on every successful accept,
                            ' whether or not a zoom was requested.
                            Application.SetSystemVariable("GEOMARKERVISIBILITY", IIf(GeoMrk.Checked, 1, 0))

                            If ZomExt.Checked Then
                                ' Colour 1 in the AutoCAD colour index is red. The four vectors
                                ' trace the extents from min to top-left to max to bottom-right
                                ' and back. They are drawn on screen only and never added to the
                                ' database.
                                Dim NumCol As Integer = 1
                                Dim CrdTL As Point3d = New Point3d(PrjDat.CrdMin.X, PrjDat.CrdMax.Y, 0)
                                Dim CrdBR As Point3d = New Point3d(PrjDat.CrdMax.X, PrjDat.CrdMin.Y, 0)

                                ActEdt.DrawVector(PrjDat.CrdMin, CrdTL, NumCol, True)
                                ActEdt.DrawVector(CrdTL, PrjDat.CrdMax, NumCol, True)
                                ActEdt.DrawVector(PrjDat.CrdMax, CrdBR, NumCol, True)
                                ActEdt.DrawVector(CrdBR, PrjDat.CrdMin, NumCol, True)
                                Application.UpdateScreen()
                            End If

                            If DrwExt.Checked Then ' Draw Rectangle Set 
                                ' Corners run bottom-left, top-left, top-right, bottom-right, and
                                ' Closed adds the edge back to the start. The entity becomes
                                ' permanent only when Trn.Commit runs below.
                                Using LwPly = New Polyline()
                                    LwPly.SetDatabaseDefaults()
                                    LwPly.AddVertexAt(0, New Point2d(PrjDat.CrdMin.X, PrjDat.CrdMin.Y), 0, 0, 0)
                                    LwPly.AddVertexAt(1, New Point2d(PrjDat.CrdMin.X, PrjDat.CrdMax.Y), 0, 0, 0)
                                    LwPly.AddVertexAt(2, New Point2d(PrjDat.CrdMax.X, PrjDat.CrdMax.Y), 0, 0, 0)
                                    LwPly.AddVertexAt(3, New Point2d(PrjDat.CrdMax.X, PrjDat.CrdMin.Y), 0, 0, 0)
                                    LwPly.Closed = True
                                    ObjMsp.AppendEntity(LwPly)
                                    Trn.AddNewlyCreatedDBObject(LwPly, True)
                                End Using
                            End If
                            EchoString(ActEdt, "DS> " & "Coordinate System [" & SysNam.Text & "] Set Current.", True)
                            ' Stores a timestamp followed by Rnd()*100, a number from 0 up to but
                            ' not including 100, so the value changes on each accept.
                            Bricscad.ApplicationServices.Application.SetSystemVariable("USERS5", Now.ToString("yyyy-MM-ddHH:mm:ss") & Rnd() * 100)

                            ' The unit code comes from SysUni.Tag, which SysNam_Validated set.
                            ' Angles become decimal degrees (AUNITS 0) and lengths decimal (LUNITS
                            ' 2), both with 4 places.
                            If SetUni.Checked Then
                                Application.SetSystemVariable("INSUNITS", SysUni.Tag)
                                Application.SetSystemVariable("AUNITS", 0)
                                Application.SetSystemVariable("AUPREC", 4)
                                Application.SetSystemVariable("LUNITS", 2)
                                Application.SetSystemVariable("LUPREC", 4)
                                Application.SetSystemVariable("ANGDIR", 1)
                                ' ANGDIR 1 makes angles clockwise and ANGBASE 90° points angle
                                ' zero up the Y axis. Angles therefore read as bearings: 90 points
                                ' along +X.
                                Application.SetSystemVariable("ANGBASE", Deg2Rad(90))
                                Application.SetSystemVariable("SNAPANG", 0.0)
                            End If

                            ' Saved as the last source under PrjGenSet, not under this form's
                            ' ObjKey section.
                            RegPutValue("MapWorks", "PrjGenSet", "LstSrc", SysNam.Text)
                            Me.Close()
                        Else
                            MsgBox("Invalid System Specified", vbExclamation)
                            Exit Sub
                        End If
                    Else
                        ' On this path execution still reaches Trn.Commit below.
                        MsgBox("Unable to save system", vbExclamation, Me.Text)
                    End If
                End Using
                Trn.Commit()
            End Using
        Else
            MsgBox("No System Designated", vbExclamation, Me.Text)
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Runs for both Accept and Cancel, since both end in Me.Close.
        RegPutValue("MapWorks", ObjKey, "DrwExt", DrwExt.Checked)
        RegPutValue("MapWorks", ObjKey, "GeoMrk", GeoMrk.Checked)
        RegPutValue("MapWorks", ObjKey, "SetUni", SetUni.Checked)
        RegPutValue("MapWorks", ObjKey, "ZomExt", ZomExt.Checked)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' Defaults apply when no stored value exists: SetUni starts checked and the other three
        ' start unchecked.
        DrwExt.Checked = RegGetValue("MapWorks", ObjKey, "DrwExt", False)
        GeoMrk.Checked = RegGetValue("MapWorks", ObjKey, "GeoMrk", False)
        SetUni.Checked = RegGetValue("MapWorks", ObjKey, "SetUni", True)
        ZomExt.Checked = RegGetValue("MapWorks", ObjKey, "ZomExt", False)

        Using Trn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The current system code is read from the drawing, and the read-only transaction is
            ' committed straight away.
            SysNam.Text = DwgCodeGet()
            Trn.Commit()
        End Using
        ' Called directly with Nothing arguments to expand the stored code into number,
        ' description and unit, as if the user had just left the field.
        SysNam_Validated(Nothing, Nothing)

        ' The name can only be changed through the SysSel picker when the assembly runs from a
        ' path containing ".bundle".
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then SysNam.ReadOnly = True
    End Sub

    Private Sub SrcSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SysSel.Click
        ' The picker is seeded with the current name. Only a valid result replaces it and triggers
        ' revalidation.
        Dim ReqSys As String = SelectSystem(SysNam.Text)
        If ReqSys.IsValid Then SysNam.Text = ReqSys : SysNam_Validated(Nothing, Nothing)
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub SysNam_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles SysNam.Validated
        If SysNam.Text.IsValid Then
            ' Purely numeric input is treated as an EPSG code and converted to its alias before
            ' the lookup.
            If IsNumeric(SysNam.Text) Then SysNam.Text = FindAliasFromEpsg(SysNam.Text)
            Dim ValRes As PrjDatRec = SystemDetails(SysNam.Text)

            ' If the lookup fails, every field keeps its previous text.
            If ValRes.ValRes Then
                SysNam.Text = ValRes.AutCod : SysNum.Text = ValRes.EpsCod : SysDes.Text = ValRes.DesStr
                If ValRes.SysTyp = "P" Then
                    Select Case ValRes.UniVal
                        Case 2
                            SysUni.Text = "FOOT"
                        Case 6
                            SysUni.Text = "METER"
                        Case Else
                            SysUni.Text = ""
                    End Select
                    ' INSUNITS codes: 2 shows FOOT, 6 shows METER; any other code clears SysUni
                    ' text but still stores the code.
                    SysUni.Tag = ValRes.UniVal
                Else
                    ' Systems other than type "P" store unit code 0, which Accept writes to
                    ' INSUNITS when SetUni is checked.
                    SysUni.Tag = 0
                End If
                ' For example, UniVal 6 sets SysUni to "METER", and the description gains "
                ' Meter". A non-empty SysRef then appends " / " followed by that reference.
                If SysUni.Text.IsValid Then SysDes.Text &= " " & SysUni.Text.ToCase(SupExtStrings.CaseMethod.Title)
                If ValRes.SysRef.IsValid Then SysDes.Text &= " / " & ValRes.SysRef
            End If
        Else
            ' An empty or invalid name clears the three derived fields but leaves SysUni.Tag
            ' unchanged.
            SysNum.Text = "" : SysUni.Text = "" : SysDes.Text = ""
        End If
    End Sub
End Class
