' Creates or refreshes two legend tables in the drawing, one for linetypes and one for blocks used
' as symbols. Each command first scans every table entity for DSMW_UPDATE extended data whose
' second value is its marker ("LL1" or "ST1"), and a match switches it to refreshing that table
' through AppCommand.ObjectUpdate instead of building a new one. A new table is placed at a picked
' point, given its columns by Initialize, tagged with DSMW_UPDATE xdata holding the marker and the
' chosen settings, and passed to AppCommand.ObjectUpdate inside the same transaction. Prompt
' settings persist between runs through RegGetValue and RegPutValue under "MapWorks", keyed by a
' per-command name.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports System.Windows.Forms

''' <summary>
''' Holds the two legend commands, which share the same find-or-create pattern but keep separate
''' registry keys and xdata markers.
''' </summary>
Public Module GenLegends
    ''' <summary>
    ''' Refreshes the first tagged linetype legend it finds; if there is none, runs a prompt loop
    ''' that ends by creating one or by the user backing out.
    ''' </summary>
    Public Sub LtypeLegend()
        SetCommandHelp(ActEdt, "")
        Dim lronam As String = "GenLtpLeg"
        Dim acslt As Bricscad.EditorInput.SelectionFilter
        Dim acflt As New List(Of Teigha.DatabaseServices.TypedValue)
        Dim acres As Bricscad.EditorInput.PromptSelectionResult
        Dim acide As Teigha.DatabaseServices.ObjectId = ObjectId.Null
        ' The filter admits only table entities carrying DSMW_UPDATE xdata; when none exist
        ' SelectAll does not return OK, so acide stays Null and the creation branch runs.
        acflt.Add(New TypedValue(DxfCode.Start, "ACAD_TABLE"))
        acflt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        acslt = New Bricscad.EditorInput.SelectionFilter(acflt.ToArray)
        acres = ActEdt.SelectAll(acslt)
        If acres.Status = PromptStatus.OK Then
            Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each acoid As ObjectId In acres.Value.GetObjectIds
                    Dim xdtyp() As Short
                    Dim xdval() As Object
                    Dim xdent As Teigha.DatabaseServices.Entity
                    xdtyp = Nothing : xdval = Nothing
                    xdent = acoid.GetObject(OpenMode.ForRead)
                    If (XdataGet(xdent, "DSMW_UPDATE", xdtyp, xdval)) Then
                        ' Compares the value at index 1 with the marker this module writes as the
                        ' first string after the application name, which tells linetype legends
                        ' apart from symbol legends that share the same application name.
                        If (xdval(1) = "LL1") Then
                            acide = acoid
                            ' Only the first matching table is used, so any further linetype
                            ' legends in the drawing are left untouched.
                            Exit For
                        End If
                    End If
                Next
            End Using
        End If
        If acide.IsNull Then
            Dim zlusca As Single = 0 : Dim zlwpos As Single = 0
            Dim zlltsc As Single = CSng(Bricscad.ApplicationServices.Application.GetSystemVariable("LTSCALE"))
            ' The default scale is not read from the registry but worked out again on every run
            ' from LTSCALE and MSLTSCALE. For example, LTSCALE 400 with MSLTSCALE 0 gives scale
            ' 0.5 and default width 40, while with MSLTSCALE on it gives 400/20 = 20 and width 2.
            If Bricscad.ApplicationServices.Application.GetSystemVariable("MSLTSCALE") = 0 Then zlusca = zlltsc / 800.0# : zlwpos = 40 Else zlusca = zlltsc / 20.0# : zlwpos = 2
            Dim zldstr As String = RegGetValue("MapWorks", lronam, "PreStr", "ZLT-")
            ' The default width applies only when the registry holds no saved value, so the
            ' MSLTSCALE-based width is used on first use only.
            Dim zlwwid As Single = RegGetValue("MapWorks", lronam, "ExaWid", zlwpos)
            Dim zlucde As String = RegGetValue("MapWorks", lronam, "ColDes", "Yes")
            Dim zlupik As PromptPointResult
            Dim zludon As Boolean = False
            ' Each keyword changes a local setting and re-prompts; a picked point creates the
            ' table and ends the loop, and Enter or Esc ends it without creating anything.
            While zludon = False
                EchoString(ActEdt, String.Format("DS> Prefix:{0}, Width:{1}, Scale:{2}, Description:{3}", zldstr, zlwwid.ToString("0.0"), zlusca.ToString("0.0000"), zlucde), True)
                Dim zlupop As New PromptPointOptions(vbCrLf & "DS> Upper Left Corner:")
                zlupop.Keywords.Add("Prefix")
                zlupop.Keywords.Add("Width")
                zlupop.Keywords.Add("Scale")
                zlupop.Keywords.Add("Desc")
                zlupik = ActEdt.GetPoint(zlupop)
                If zlupik.Status = PromptStatus.OK Then
                    ' Settings are written back only after a point is picked, so changes made with
                    ' keywords are lost if the user cancels.
                    RegPutValue("MapWorks", lronam, "PreStr", zldstr)
                    RegPutValue("MapWorks", lronam, "ExaWid", zlwwid)
                    RegPutValue("MapWorks", lronam, "ColDes", zlucde)
                    Using tracn As Transaction = ActDbs.TransactionManager.StartTransaction
                        Dim acsms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                        Dim acctr As BlockTableRecord = ActDbs.CurrentSpaceId.GetObject(OpenMode.ForWrite)
                        Dim zlcol As New TableColumn
                        Dim zllcs As New List(Of TableColumn)
                        ' The Example and Name columns are always present; their widths and ColAli
                        ' codes are handed unchanged to Initialize.
                        zlcol.ColNam = "Example" : zlcol.ColWid = 10 : zlcol.ColAli = 2 : zllcs.Add(zlcol)
                        zlcol.ColNam = "Name" : zlcol.ColWid = 10 : zlcol.ColAli = 1 : zllcs.Add(zlcol)
                        ' In this single-line If every statement after Then is conditional, so the
                        ' Description column is added only when the setting is "Yes".
                        If zlucde = "Yes" Then zlcol.ColNam = "Description" : zlcol.ColWid = 30 : zlcol.ColAli = 1 : zllcs.Add(zlcol)
                        Dim acitb As New Teigha.DatabaseServices.Table
                        acitb.Position = zlupik.Value
                        Initialize(acitb, "Linetype Table", zllcs)
                        acctr.AppendEntity(acitb)
                        tracn.AddNewlyCreatedDBObject(acitb, True)
                        ' The application name is registered before XData is assigned, because
                        ' xdata can only be attached under a registered application name.
                        RegAppAdd(ActDbs, "DSMW_UPDATE")
                        ' The layout is application name, marker, prefix, width and scale, and the
                        ' marker at index 1 is what the lookup at the top of this method checks.
                        Dim zlrbf As New ResultBuffer
                        zlrbf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                        zlrbf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "LL1"))
                        zlrbf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, zldstr))
                        zlrbf.Add(New TypedValue(DxfCode.ExtendedDataReal, zlwwid))
                        zlrbf.Add(New TypedValue(DxfCode.ExtendedDataReal, zlusca))
                        acitb.XData = zlrbf
                        ' Called after the table is added to the transaction, so it already has an
                        ' ObjectId, and before Commit, so the table is committed in whatever state
                        ' this call leaves it.
                        AppCommand.ObjectUpdate(acitb.ObjectId)
                        tracn.Commit()
                    End Using
                    zludon = True
                ElseIf zlupik.Status = PromptStatus.Keyword Then
                    ' Prefix, Width and Scale keep their current value when their prompt is
                    ' cancelled, and Desc flips between "Yes" and "No" with no prompt at all.
                    Select Case zlupik.StringResult
                        Case "Prefix"
                            Dim zlpsop As New PromptStringOptions(vbCrLf & "DS> Prefix String:")
                            zlpsop.DefaultValue = zldstr
                            Dim zlpsre As PromptResult = ActEdt.GetString(zlpsop)
                            If zlpsre.Status = PromptStatus.OK Then zldstr = zlpsre.StringResult
                        Case "Width"
                            Dim zlpdop As New PromptDoubleOptions(vbCrLf & "DS> Example Width:")
                            zlpdop.DefaultValue = CDbl(zlwwid)
                            Dim zlusik As PromptDoubleResult = ActEdt.GetDouble(zlpdop)
                            If zlusik.Status = PromptStatus.OK Then zlwwid = zlusik.Value
                        Case "Scale"
                            Dim zlpdop As New PromptDoubleOptions(vbCrLf & "DS> Scale Factor:")
                            zlpdop.DefaultValue = CDbl(zlusca)
                            Dim zlusik As PromptDoubleResult = ActEdt.GetDouble(zlpdop)
                            If zlusik.Status = PromptStatus.OK Then zlusca = zlusik.Value
                        Case "Desc"
                            zlucde = IIf(zlucde = "Yes", "No", "Yes")
                    End Select
                ElseIf zlupik.Status = PromptStatus.None OrElse zlupik.Status = PromptStatus.Cancel Then
                    zludon = True
                End If
            End While
        Else
            ' The existing table is refreshed without prompting, and the registry settings are not
            ' read on this path.
            EchoString(ActEdt, "DS> Updating Existing Linetype Table ...", False)
            Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                AppCommand.ObjectUpdate(acide)
                actrn.Commit()
            End Using
            EchoString(ActEdt, "DS> Updating Existing Linetype Table ... Done.", True)
        End If
    End Sub
    ''' <summary>
    ''' Offers a keyword menu for building, refreshing and documenting a symbol legend, plus editing
    ''' and listing block descriptions, and repeats until a table is added or the user presses Enter
    ''' or cancels.
    ''' </summary>
    Public Sub SymbolLegend()
        SetCommandHelp(ActEdt, "")
        Dim sbnfil As String = "GenSymLeg"
        Dim acslt As Bricscad.EditorInput.SelectionFilter
        Dim acflt As New List(Of Teigha.DatabaseServices.TypedValue)
        Dim acres As Bricscad.EditorInput.PromptSelectionResult
        Dim acide As Teigha.DatabaseServices.ObjectId = ObjectId.Null
        acflt.Add(New TypedValue(DxfCode.Start, "ACAD_TABLE"))
        acflt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        acslt = New Bricscad.EditorInput.SelectionFilter(acflt.ToArray)
        acres = ActEdt.SelectAll(acslt)
        If acres.Status = PromptStatus.OK Then
            Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each acoid As ObjectId In acres.Value.GetObjectIds
                    Dim xdtyp() As Short
                    Dim xdval() As Object
                    Dim xdent As Teigha.DatabaseServices.Entity
                    xdtyp = Nothing : xdval = Nothing
                    xdent = acoid.GetObject(OpenMode.ForRead)
                    If (XdataGet(xdent, "DSMW_UPDATE", xdtyp, xdval)) Then
                        If (xdval(1) = "ST1") Then
                            acide = acoid
                            Exit For
                        End If
                    End If
                Next
            End Using
        End If
        ' All settings are "Yes"/"No" strings except the scale, whose stored default is 0.
        Dim sbnins As String = RegGetValue("MapWorks", sbnfil, "IncIns", "Yes")
        Dim sbnoss As String = RegGetValue("MapWorks", sbnfil, "IncPnt", "Yes")
        Dim sbnacc As String = RegGetValue("MapWorks", sbnfil, "ColCnt", "Yes")
        Dim sbsdsc As String = RegGetValue("MapWorks", sbnfil, "ColDes", "Yes")
        Dim sbsusc As Single = RegGetValue("MapWorks", sbnfil, "UseScl", 0.0#)
        Dim sbsdon As Boolean = False
        While sbsdon = False
            Dim acpko As New PromptKeywordOptions(vbCrLf & "DS> Option")
            ' Creation options are offered only when no tagged symbol table exists; Edit and List
            ' are always offered, and Update only when a table was found.
            If acide.IsNull Then
                EchoString(ActEdt, String.Format("DS> Include Inserts:{0}, Points:{1}, Count:{2}, Desc:{3}, Scale:{4}", sbnins, sbnoss, sbnacc, sbsdsc, sbsusc.ToString("N2")), True)
                acpko.Keywords.Add("Add")
                acpko.Keywords.Add("Count")
                acpko.Keywords.Add("Desc")
                acpko.Keywords.Add("Inserts")
                acpko.Keywords.Add("Points")
                acpko.Keywords.Add("Scale")
            End If
            acpko.Keywords.Add("Edit")
            acpko.Keywords.Add("List")
            If (acide.IsValid) Then acpko.Keywords.Add("Update")
            ' AllowNone lets a bare Enter return None, which falls through to the Else branch and
            ' ends the loop.
            acpko.AllowNone = True
            Dim acpkr As PromptResult = ActEdt.GetKeywords(acpko)
            ' Settings are saved before the chosen keyword is acted on, so a toggle is stored only
            ' when another valid keyword follows it. For example, choosing Count and then pressing
            ' Enter leaves the old Count value in the registry.
            If acpkr.Status = PromptStatus.OK And IsValid(acpkr.StringResult) Then
                RegPutValue("MapWorks", sbnfil, "IncIns", sbnins)
                RegPutValue("MapWorks", sbnfil, "IncPnt", sbnoss)
                RegPutValue("MapWorks", sbnfil, "ColCnt", sbnacc)
                RegPutValue("MapWorks", sbnfil, "ColDes", sbsdsc)
                RegPutValue("MapWorks", sbnfil, "UseScl", sbsusc)
                Select Case acpkr.StringResult
                    Case "Add"
                        Dim acppo As New PromptPointOptions(vbCrLf & "DS> Upper Left Corner:")
                        Dim acppr As PromptPointResult = ActEdt.GetPoint(acppo)
                        ' A cancelled corner pick leaves sbsdon False, so the menu comes back.
                        If acppr.Status = PromptStatus.OK Then
                            Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim acsms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                                Dim acsbs As BlockTableRecord = ActDbs.CurrentSpaceId.GetObject(OpenMode.ForWrite)
                                Dim acsbc As New TableColumn
                                Dim acllc As New List(Of TableColumn)
                                acsbc.ColNam = "Symbol" : acsbc.ColWid = 7 : acsbc.ColAli = 2 : acllc.Add(acsbc)
                                acsbc.ColNam = "Name" : acsbc.ColWid = 12 : acsbc.ColAli = 1 : acllc.Add(acsbc)
                                ' Count and Description only add columns; unlike the Inserts and
                                ' Points settings, they are not written to the table's xdata.
                                If sbnacc = "Yes" Then acsbc.ColNam = "Count" : acsbc.ColWid = 6 : acsbc.ColAli = 3 : acllc.Add(acsbc)
                                If sbsdsc = "Yes" Then acsbc.ColNam = "Description" : acsbc.ColWid = 24 : acsbc.ColAli = 1 : acllc.Add(acsbc)
                                Dim acbtb As New Teigha.DatabaseServices.Table
                                With acbtb
                                    .Position = acppr.Value
                                    Initialize(acbtb, "Symbol Table", acllc)
                                    acsbs.AppendEntity(acbtb)
                                    actrn.AddNewlyCreatedDBObject(acbtb, True)
                                    acide = acbtb.ObjectId
                                End With
                                RegAppAdd(ActDbs, "DSMW_UPDATE")
                                Dim zlrbf As New ResultBuffer
                                zlrbf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
                                zlrbf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "ST1"))
                                ' Only the first letter of each setting is stored, upper-cased, so
                                ' "Yes" becomes "Y" and "No" becomes "N".
                                zlrbf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, sbnins.Substring(0, 1).ToUpper))
                                zlrbf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, sbnoss.Substring(0, 1).ToUpper))
                                zlrbf.Add(New TypedValue(DxfCode.ExtendedDataReal, sbsusc))
                                acbtb.XData = zlrbf
                                AppCommand.ObjectUpdate(acbtb.ObjectId)
                                actrn.Commit()
                            End Using
                            ' The loop ends only after a table has actually been added.
                            sbsdon = True
                        End If
                    Case "Count"
                        sbnacc = IIf(sbnacc = "Yes", "No", "Yes")
                    Case "Desc"
                        sbsdsc = IIf(sbsdsc = "Yes", "No", "Yes")
                    Case "Edit"
                        Dim acpso As New PromptStringOptions(vbCrLf & "DS> Block Name:")
                        Dim acpsr As PromptResult = ActEdt.GetString(acpso)
                        If acpsr.Status = PromptStatus.OK Then
                            Dim sbsnam As String = acpsr.StringResult
                            Dim sbsdes As String = ""
                            Dim sbsfnd As Boolean = False
                            ' A read-only lookup fetches the current comments and records whether
                            ' the block exists before the user is asked for new text.
                            Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim acsbl As BlockTableRecord = BlockRecByName(ActDbs, sbsnam, OpenMode.ForRead)
                                If Not acsbl Is Nothing Then sbsdes = acsbl.Comments : sbsfnd = True
                                actrn.Commit()
                            End Using
                            If sbsfnd Then
                                ' The input window opens with the block's current description
                                ' already filled in, and the new text is written only when IsValid
                                ' accepts it.
                                Dim sbsint As String = InputWindow("New Description:", "Block Legend", sbsdes, Center(WindowsRect(ActEdt)))
                                If IsValid(sbsint) Then
                                    Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                        ' The block is opened again for write in a separate
                                        ' transaction, because the earlier transaction has already
                                        ' been committed.
                                        Dim acsbl As BlockTableRecord = BlockRecByName(ActDbs, sbsnam, OpenMode.ForWrite)
                                        acsbl.Comments = sbsint
                                        actrn.Commit()
                                    End Using
                                End If
                            Else
                                EchoString(ActEdt, "DS> Block Name [" & sbsnam & "] Not Found !!!", True)
                            End If
                        End If
                    Case "Inserts"
                        sbnins = IIf(sbnins = "Yes", "No", "Yes")
                    Case "List"
                        Dim acpso As New PromptStringOptions(vbCrLf & "DS> Name Filter:")
                        acpso.DefaultValue = "*"
                        Dim acpsr As PromptResult = ActEdt.GetString(acpso)
                        If acpsr.Status = PromptStatus.OK Then
                            Dim sbnwld As String = acpsr.StringResult
                            Using sbsdgv As New DataGridView
                                With sbsdgv
                                    .AllowUserToAddRows = False
                                    .RowHeadersVisible = False
                                    .Columns.Add("COL000", "Name")
                                    .Columns.Add("COL000", "Description")
                                    .Tag = "Block Description Report"
                                    Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                        Dim baktb As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)
                                        For Each bakid As ObjectId In baktb
                                            Dim bakbr As BlockTableRecord = bakid.GetObject(OpenMode.ForRead)
                                            ' The VB Like operator treats the filter as a wildcard
                                            ' pattern, and names starting with "*" are skipped,
                                            ' which leaves out the drawing's internal anonymous
                                            ' and layout blocks.
                                            If bakbr.Name Like sbnwld AndAlso Not bakbr.Name.StartsWith("*") Then .Rows.Add(New Object() {bakbr.Name, bakbr.Comments})
                                        Next
                                        actrn.Commit()
                                    End Using
                                    ' The report is sorted on the name column and shown only when
                                    ' at least one block matched.
                                    If .RowCount > 0 Then
                                        Sort(sbsdgv, 0, "A")
                                        PromptOutput(sbsdgv)
                                    End If
                                End With
                            End Using
                        End If
                    Case "Points"
                        sbnoss = IIf(sbnoss = "Yes", "No", "Yes")
                    Case "Scale"
                        Dim acpdo As New PromptDoubleOptions(vbCrLf & "DS> Scale:")
                        ' UseDefaultValue lets a bare Enter keep the current scale.
                        acpdo.DefaultValue = ToDouble(sbsusc)
                        acpdo.UseDefaultValue = True
                        Dim acpdr As PromptDoubleResult = ActEdt.GetDouble(acpdo)
                        If acpdr.Status = PromptStatus.OK Then
                            sbsusc = acpdr.Value
                        End If
                    ' Refreshes the found table and then returns to the menu instead of ending the
                    ' loop.
                    Case "Update"
                        EchoString(ActEdt, "DS> Updating Existing Symbol Table ...", False)
                        Using actrn As Transaction = ActDbs.TransactionManager.StartTransaction
                            AppCommand.ObjectUpdate(acide)
                            actrn.Commit()
                        End Using
                        EchoString(ActEdt, "DS> Updating Existing Symbol Table ... Done.", True)
                End Select
            Else
                ' Reached on Enter, on cancel, or when IsValid rejects the keyword text.
                sbsdon = True
            End If
        End While
    End Sub
End Module
