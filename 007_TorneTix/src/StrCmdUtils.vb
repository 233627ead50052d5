Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Commands that act on the block references standing for network structures.
''' </summary>
Public Module StrCmdUtils

#Region "Rename"
    ''' <summary>
    ''' Needs at least two selected structures. With fewer, only the message is echoed.
    ''' </summary>
    Public Sub Rename()
        '' Set help
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")
        '' Allow the user to select a structure
        Dim strOid As List(Of ObjectId) = ComPipes.SelectStructures(SupExtEditor.ActEdt())
        '' Check that the structure was selected
        If strOid.Count > 1 Then
            '' Acknowledge Prompt for Selection Structure
            SupExtEditor.ActEdt().WriteMessage(ControlChars.Lf & "DS> Total of [" & strOid.Count.ToString & "] structures selected.")
            '' Ask the user the method for renumbering
            Dim prmRes As PromptResult, prmOpt As New PromptKeywordOptions(ControlChars.CrLf & "DS> Rename Method: ")
            prmOpt.Keywords.Add("Picked") : prmOpt.Keywords.Add("Station")
            ' The default method is the last choice saved under PipStrRen/UseMth. Station is used
            ' until a choice has been saved.
            prmOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", "PipStrRen", "UseMth", "Station")
            '' Prompt the user for the option
            prmRes = SupExtEditor.ActEdt.GetKeywords(prmOpt)
            ' Only an OK result opens the transaction. A cancelled prompt ends the command.
            If prmRes.Status = PromptStatus.OK Then
                '' Open a transaction to add the pipes
                Using actTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    '----------------------------------------
                    '' Commit the transaction
                    actTrn.Commit()
                    '----------------------------------------
                End Using
            End If
        Else
            '' Provide information to the user as to how this command works
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Insufficient number of structures selected !!!", True)
        End If
    End Sub
#End Region

End Module
