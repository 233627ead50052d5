' Renames pipe structures. The command requires at least two selected structures, reports how many
' were picked, and asks whether names come from picking or from stationing. That prompt defaults
' to the value saved under "MapWorks", falling back to "Station", and on a confirmed answer a
' transaction is opened and committed on the active database.
Imports Teigha.DatabaseServices
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports BricscadEd = Bricscad.EditorInput

Public Module StrCmdUtils
    Public Sub Rename()
        SetCommandHelp(ActEdt, "")
        Dim PtSSel = SelectStructures(ActEdt)
        ' Fewer than two structures ends the command with a warning.
        If PtSSel.Count > 1 Then
            ActEdt.WriteMessage(vbLf & "DS> Total of [" & PtSSel.Count.ToString & "] structures selected.")
            '---------------------------------------------select renaming method
            Dim AttPko = New BricscadEd.PromptKeywordOptions(vbCrLf & "DS> Rename Method: ")
            AttPko.Keywords.Add("Picked") : AttPko.Keywords.Add("Station")
            AttPko.Keywords.Default = RegGetValue("MapWorks", "PipStrRen", "UseMth", "Station")
            Dim AttKwr = ActEdt.GetKeywords(AttPko)
            ' A cancelled method prompt skips the transaction entirely.
            If AttKwr.Status = BricscadEd.PromptStatus.OK Then
                Using AttTrs As Transaction = ActDbs.TransactionManager.StartTransaction
                    AttTrs.Commit()
                End Using
            End If
        Else
            EchoString(ActEdt, "DS> Insufficient number of structures selected !!!", True)
            Exit Sub
        End If
    End Sub
End Module
