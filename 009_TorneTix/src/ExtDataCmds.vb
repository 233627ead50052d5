' Runs one interactive command that works on the extended entity data stored under the application
' name "DSMW_XDATA". The user first picks Copy, Delete or Property. Copy reads the name/value
' pairs of one source entity and writes them onto a selection of targets. Delete removes that
' application's data from the selected entities. Property applies recognised keys such as COLOR or
' LAYER to the entity's own properties and can drop those keys from the stored data. Each branch
' does all its writes in one transaction and commits it after the last selected entity. Every
' answer is saved under "MapWorks" in the registry, so it becomes the next run's default.
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

''' <summary>
''' Holds the single command routine; the module keeps no state between runs, and only the registry
''' values carry answers from one run to the next.
''' </summary>
Public Module ExtDataCmds

#Region " ExtDatCmd "

    '====================================================================================================
    '   Perform CAD Tasks on Extended Data
    '       Extended Data is used to store non graphic infomation in drawing objects
    '====================================================================================================
    Public Sub Commands()

        ' Serves as the registry section name, so every remembered answer of this command is
        ' stored and read under the same key.
        Dim sCmd As String      '   Registry Command

        ' Holds the keyword chosen at the first prompt; the Select Case below branches on it, and
        ' only the three added keywords lead to any work.
        Dim stPrp As String


        '-------------------------------------------------------------------------------
        '   Set Command Help
        '-------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")

        '-------------------------------------------------------------------------------
        '   Registry Command
        '-------------------------------------------------------------------------------
        sCmd = "ExtDatCmd"

        '----------------------------------------------------------------------------------------------------
        '       Select Option
        '----------------------------------------------------------------------------------------------------
        Dim opOpt As New PromptKeywordOptions(vbCrLf + "DS> Option: ")
        ' The keyword text added here must match the Case labels below exactly, since the branch
        ' test is a plain string comparison.
        opOpt.Keywords.Add("Copy")
        opOpt.Keywords.Add("Delete")
        opOpt.Keywords.Add("Property")
        ' Lets the user press Enter instead of typing a keyword, so the remembered default can be
        ' taken with one key.
        opOpt.AllowNone = True
        ' Reads the last saved choice as the default, falling back to "Copy" when nothing has been
        ' stored yet.
        opOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", sCmd, "PriOpt", "Copy")
        Dim rsOpt As PromptResult = SupExtEditor.ActEdt.GetKeywords(opOpt)
        ' Any status other than OK or Keyword, such as a cancel, ends the command without saving
        ' the choice.
        If rsOpt.Status = PromptStatus.OK Or rsOpt.Status = PromptStatus.Keyword Then
            ' The choice is saved before any selection, so it is remembered even if a later prompt
            ' in the branch is cancelled.
            SupExtRegistry.RegPutValue("MapWorks", sCmd, "PriOpt", rsOpt.StringResult)
            stPrp = rsOpt.StringResult
        Else
            Exit Sub
        End If

        '----------------------------------------------------------------------------------------------------
        '       Select Entities to take values to Copy
        '----------------------------------------------------------------------------------------------------
        Select Case stPrp
            ' Copy asks for one source, then the targets, then whether values transfer; cancelling
            ' any of these prompts ends before the transaction starts, so nothing is written.
            Case "Copy"

                ' A single pick is used because the values are taken from exactly one entity.
                Dim enOpt As New PromptEntityOptions(vbLf + "DS> Source Object: ")
                enOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
                Dim rsEnt As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(enOpt)
                ' Any other status, such as a cancel or an empty pick, skips the whole Copy branch
                ' without a message.
                If rsEnt.Status = PromptStatus.OK Then

                    '---------------------------------------------------------------------------
                    '       Set Selection Filter for Target Objects
                    '---------------------------------------------------------------------------
                    Dim SelectionObjectTypes As New List(Of TypedValue)()

                    '-------------------------------------------------------------------------------
                    '       Select Objects to copy to
                    '-------------------------------------------------------------------------------
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Target Objects ...", True)
                    ' The type list gets no entries in this branch, so the selection is not
                    ' narrowed to entities that already carry the data.
                    Dim tvsSel As New SelectionFilter(SelectionObjectTypes.ToArray)
                    Dim rsSel As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(tvsSel)
                    If rsSel.Status = PromptStatus.OK Then

                        '---------------------------------------------------------------------------
                        '       Set Options for Transferring Values
                        '---------------------------------------------------------------------------
                        Dim TrnOpt As New PromptKeywordOptions(vbCrLf + "DS> Transfer Values: ")
                        ' Yes keeps the source values as read; No passes them through ClearValues
                        ' first, as handled inside the transaction.
                        TrnOpt.Keywords.Add("Yes")
                        TrnOpt.Keywords.Add("No")
                        TrnOpt.AllowNone = True
                        ' Defaults to the last saved answer, or "Yes" the first time.
                        TrnOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", sCmd, "TrnVal", "Yes")
                        Dim TrnRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(TrnOpt)
                        ' Only an OK or keyword answer goes on to write data; the answer is saved
                        ' before the transaction opens.
                        If TrnRes.Status = PromptStatus.OK Or TrnRes.Status = PromptStatus.Keyword Then

                            '-----------------------------------------------------------------------
                            '       Save Option
                            '-----------------------------------------------------------------------
                            SupExtRegistry.RegPutValue("MapWorks", sCmd, "TrnVal", TrnRes.StringResult)

                            '---------------------------------------------------------------------------
                            '       Extended Values
                            '---------------------------------------------------------------------------
                            Using ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                '-----------------------------------------------------------------------
                                '       Get Values from First Object
                                '-----------------------------------------------------------------------
                                Dim ent1 As ObjectId = rsEnt.ObjectId
                                ' The source is read once, and the same dictionary is then written
                                ' to every target. If the source is also in the target selection,
                                ' it is rewritten with its own values.
                                Dim RowValue As Dictionary(Of String, String) = SupExtEntity.GetExtended(ent1.GetObject(OpenMode.ForRead), "DSMW_XDATA")

                                '-----------------------------------------------------------------------
                                '       Clear Old Values
                                '-----------------------------------------------------------------------
                                If TrnRes.StringResult = "No" Then
                                    ' With "No", the dictionary goes through
                                    ' SupExtDictionary.ClearValues before any write, so targets
                                    ' receive the result of that call and not the values as read.
                                    SupExtDictionary.ClearValues(RowValue)
                                End If

                                '-----------------------------------------------------------------------
                                '       Set Values for Target Objects
                                '-----------------------------------------------------------------------
                                For Each idObj As ObjectId In rsSel.Value.GetObjectIds
                                    ' Each target is opened for write inside the one shared
                                    ' transaction, so all targets are committed together at the
                                    ' end.
                                    Dim rwEnt As Entity = idObj.GetObject(OpenMode.ForWrite)
                                    ' The same dictionary instance is passed for every target, so
                                    ' the write order does not change what each target receives.
                                    SupExtEntity.SetExtended(rwEnt, RowValue, "DSMW_XDATA")
                                Next

                                '-----------------------------------------------------------------------
                                '       End Transaction
                                '-----------------------------------------------------------------------
                                ts.Commit()
                            End Using

                        End If

                    End If

                End If

                '----------------------------------------------------------------------------------------------------
                '       Delete Extended Values on Selected Objects
                '----------------------------------------------------------------------------------------------------
            Case "Delete"

                ' As in Copy, the list stays empty, so any selected entity is processed whether or
                ' not it holds the data.
                Dim SelectionObjectTypes As New List(Of TypedValue)()
                '-------------------------------------------------------------------------------
                '   Select Objects
                '-------------------------------------------------------------------------------
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Objects to Clear ...", True)
                Dim tvsSel As New SelectionFilter(SelectionObjectTypes.ToArray)
                Dim rsSel As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(tvsSel)
                If rsSel.Status = PromptStatus.OK Then
                    Using ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                        ' Each selected entity is opened for write and its "DSMW_XDATA" data
                        ' removed; all removals share one commit.
                        For Each ent As ObjectId In rsSel.Value.GetObjectIds
                            Dim rwEnt As Entity = ent.GetObject(OpenMode.ForWrite)
                            SupExtEntity.XdataDelete(rwEnt, "DSMW_XDATA")
                        Next
                        ' Committing once after the loop applies every removal together.
                        ts.Commit()
                    End Using
                End If

            ' Property turns stored keys into real entity properties, one entity at a time, within
            ' a single transaction.
            Case "Property"
                Dim SelectionObjectTypes As New List(Of TypedValue)()
                '-------------------------------------------------------------------------------
                '   Select Objects
                '-------------------------------------------------------------------------------
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Objects to Evaluate ...", True)
                ' Group code 1001 is the extended data application name, so only entities carrying
                ' "DSMW_XDATA" can be selected here.
                SelectionObjectTypes.Add(New TypedValue(1001, "DSMW_XDATA"))
                Dim tvsSel As New SelectionFilter(SelectionObjectTypes.ToArray)
                Dim rsSel As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(tvsSel)
                If rsSel.Status = PromptStatus.OK Then

                    '-----------------------------------------------------------------------
                    '       Set Options for Deleting Found Records
                    '-----------------------------------------------------------------------
                    Dim DelOpt As New PromptKeywordOptions(vbCrLf + "DS> Delete Found Rows: ")
                    DelOpt.Keywords.Add("Yes")
                    DelOpt.Keywords.Add("No")
                    DelOpt.AllowNone = True
                    ' Defaults to the last saved answer, or "No" the first time, so stored rows
                    ' are kept unless the user chooses otherwise.
                    DelOpt.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", sCmd, "DelPrp", "No")
                    Dim DelRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(DelOpt)
                    ' A cancel here ends the branch before the transaction, so no property is
                    ' changed.
                    If DelRes.Status = PromptStatus.OK Or DelRes.Status = PromptStatus.Keyword Then

                        '-----------------------------------------------------------------------
                        '       Save Option
                        '-----------------------------------------------------------------------

                        SupExtRegistry.RegPutValue("MapWorks", sCmd, "DelPrp", DelRes.StringResult)

                        Using ts As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            For Each ent As ObjectId In rsSel.Value.GetObjectIds

                                ' A fresh list per entity records only the keys that entity
                                ' actually applied.
                                Dim XdatDel As New List(Of String)
                                Dim rwEnt As Entity = ent.GetObject(OpenMode.ForWrite)
                                ' Values are read from the same write-opened entity whose
                                ' properties are changed below.
                                Dim RowValue As Dictionary(Of String, String) = SupExtEntity.GetExtended(rwEnt, "DSMW_XDATA")
                                ' Keys are only collected during this loop and removed afterwards,
                                ' because removing entries from a Dictionary while enumerating it
                                ' raises an exception.
                                For Each Pair As System.Collections.Generic.KeyValuePair(Of String, String) In RowValue

                                    '-----------------------------------------------------------------------
                                    '     Set Values
                                    '        In Entity Property Change the Value
                                    '        In XData Mark the Keys for Deleteing
                                    '-----------------------------------------------------------------------
                                    Select Case Pair.Key.ToUpper
                                        ' Keys are compared in upper case, so "Color" and "color"
                                        ' both match. For example, a value "1" becomes ColorIndex
                                        ' 1. Unrecognised keys change nothing and stay in the
                                        ' stored data.
                                        Case "COLOR"
                                            rwEnt.ColorIndex = SupExtStrings.ToInteger(Pair.Value)
                                            XdatDel.Add(Pair.Key)
                                        ' Both spellings are accepted; the text is converted to a
                                        ' Double and applied through SetElevation.
                                        Case "ELEV", "ELEVATION"
                                            SupExtEntity.SetElevation(rwEnt, SupExtStrings.ToDouble(Pair.Value))
                                            XdatDel.Add(Pair.Key)
                                        Case "LAYER"
                                            ' The layer is obtained by name through LayerAdd, and
                                            ' its returned id is assigned, so the value names the
                                            ' layer to use.
                                            Dim layId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, Pair.Value, -1)
                                            rwEnt.LayerId = layId
                                            XdatDel.Add(Pair.Key)
                                        Case "LINETYPE"
                                            ' The linetype is obtained by name through LtypeAdd in
                                            ' the same way, and its id is assigned.
                                            Dim ltyId As ObjectId = SupExtDatabase.LtypeAdd(SupExtDatabase.ActDbs, Pair.Value)
                                            rwEnt.LinetypeId = ltyId
                                            XdatDel.Add(Pair.Key)
                                        Case "LINEWT", "LINEWEIGHT"
                                            ' The value is converted to an integer and assigned as
                                            ' the line weight; for example, "30" becomes 30.
                                            rwEnt.LineWeight = SupExtStrings.ToInteger(Pair.Value)
                                            XdatDel.Add(Pair.Key)

                                    End Select

                                Next

                                '---------------------------------------------------------------------------
                                '       Delete Found Rows
                                '---------------------------------------------------------------------------
                                If DelRes.StringResult = "Yes" Then

                                    '-----------------------------------------------------------------------
                                    '       Delete All Found Column Value
                                    '-----------------------------------------------------------------------
                                    For Each str As String In XdatDel
                                        ' The removal uses the key as stored, not its upper-case
                                        ' form, so it matches the dictionary entry exactly.
                                        RowValue.Remove(str)
                                    Next
                                    ' The reduced dictionary is written back only for "Yes". With
                                    ' "No", the properties still change but the stored data is
                                    ' left as it was.
                                    SupExtEntity.SetExtended(rwEnt, RowValue, "DSMW_XDATA")

                                End If
                            Next
                            '-----------------------------------------------------------------------
                            '       Commit Transaction
                            '-----------------------------------------------------------------------
                            ts.Commit()
                        End Using
                    End If
                End If

            ' Any other result does nothing.
            Case Else

        End Select

    End Sub

#End Region

End Module
