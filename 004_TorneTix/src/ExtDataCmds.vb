' Runs one interactive command that works on extended data stored under the application name
' DSMW_XDATA, compiling against either the AutoCAD or the BricsCAD API through the conditional
' imports. A keyword prompt picks one of three branches. Copy reads the source entity's data into
' a dictionary and writes it to each selected target. Delete strips the data from each selected
' entity. Property reads the data on each filtered entity, turns recognised keys into real entity
' properties, and can then drop those keys. Each prompt answer is saved through RegPutValue and
' becomes the default the next time the command runs.
#If ACAD Then
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
#Else
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports Teigha.Runtime
#End If

Public Module ExtDataCmds

   Public Sub Commands()

      Call SetCommandHelp(ActEdt, "")

      ' One registry section holds all three remembered answers, stored as PriOpt, TrnVal and
      ' DelPrp.
      Dim RegSect As String = "ExtDatCmd"

      '-------------------------------------------------------

      Dim PrpOpt As New PromptKeywordOptions(vbCrLf & "DS> Option: ")
      PrpOpt.Keywords.Add("Copy")
      PrpOpt.Keywords.Add("Delete")
      PrpOpt.Keywords.Add("Property")

      PrpOpt.AllowNone = True
      ' Copy is the fallback default when no earlier answer has been stored.
      PrpOpt.Keywords.Default = RegGetValue("MapWorks", RegSect, "PriOpt", "Copy")

      Dim PrpRes As PromptResult = ActEdt.GetKeywords(PrpOpt)
      ' Pressing Enter is accepted as well as a typed keyword, and either way the result is saved.
      ' Cancelling or any other status ends the command before anything changes.
      If PrpRes.Status = PromptStatus.OK Or PrpRes.Status = PromptStatus.None Then
         RegPutValue("MapWorks", RegSect, "PriOpt", PrpRes.StringResult)
      Else
         Exit Sub
      End If

      Select Case PrpRes.StringResult
         Case "Copy"
            Dim SrcOpt As New PromptEntityOptions(vbLf & "DS> Source Object: ")
            SrcOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
            Dim SrcRes As PromptEntityResult = ActEdt.GetEntity(SrcOpt)
            If SrcRes.Status = PromptStatus.OK Then

               '-------------------------------------------- Selection Filter

               Dim TypVal As New List(Of TypedValue)
               Dim TrgFlt As SelectionFilter
               Dim TrgSel As PromptSelectionResult

               '---------------------------------------------- Target Select

               EchoString(ActEdt, "DS> Select Target Objects ...", True)

               ' TypVal is empty here, so the filter does not restrict the selection and any
               ' entity can be picked as a target.
               TrgFlt = New SelectionFilter(TypVal.ToArray)
               TrgSel = ActEdt.GetSelection(TrgFlt)
               If TrgSel.Status = PromptStatus.OK Then
                  Dim TrnOpt As New PromptKeywordOptions(vbCrLf & "DS> Transfer Values: ")
                  TrnOpt.Keywords.Add("Yes")
                  TrnOpt.Keywords.Add("No")
                  TrnOpt.AllowNone = True
                  TrnOpt.Keywords.Default = RegGetValue("MapWorks", RegSect, "TrnVal", "Yes")
                  Dim TrnRes As PromptResult = ActEdt.GetKeywords(TrnOpt)
                  If TrnRes.Status = PromptStatus.OK Or TrnRes.Status = PromptStatus.None Then
                     RegPutValue("MapWorks", RegSect, "TrnVal", TrnRes.StringResult)
                  Else
                     Exit Sub
                  End If

                  '---------------------------------------------------- Transaction

                  Using DrwTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                     Dim DctXdt As Dictionary(Of String, String)
                     Dim EciEnt As Entity

                     ' GetObject opens the entity inside the transaction started just above, so
                     ' the entity is valid only until that transaction ends.
                     EciEnt = SrcRes.ObjectId.GetObject(OpenMode.ForRead)

                     DctXdt = SupExtEntity.GetExtended(EciEnt, "DSMW_XDATA")

                     ' The dictionary is passed through ClearValues only when No is chosen. Yes
                     ' writes the source's values to the targets unchanged.
                     If TrnRes.StringResult = "No" Then ClearValues(DctXdt)

                     Dim TrgEny As Entity
                     Dim TrgEid As ObjectId

                     ' The same dictionary instance is written to every target. If the source is
                     ' also selected, it is rewritten with its own data.
                     For Each TrgEid In TrgSel.Value.GetObjectIds
                        TrgEny = TrgEid.GetObject(OpenMode.ForWrite)

                        SupExtEntity.SetExtended(TrgEny, DctXdt, "DSMW_XDATA")

                     Next

                     ' Without Commit, disposing the transaction at End Using rolls back every
                     ' write made in the loop.
                     DrwTrn.Commit()

                  End Using
               End If
            End If
         Case "Delete"

            '-------------------------------------------- Selection Filter

            Dim TypVal As New List(Of TypedValue)
            Dim TrgFlt As SelectionFilter
            Dim TrgSel As PromptSelectionResult

            '------------------------------------------------ Target Select

            EchoString(ActEdt, "DS> Select Objects to Clear ...", True)

            ' The empty filter lets any entity be selected, including entities that carry no
            ' DSMW_XDATA.
            TrgFlt = New SelectionFilter(TypVal.ToArray)
            TrgSel = ActEdt.GetSelection(TrgFlt)
            If TrgSel.Status = PromptStatus.OK Then

               '---------------------------------------------------- Transaction

               Using DrwTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                  Dim TrgEny As Entity
                  Dim TrgEid As ObjectId

                  For Each TrgEid In TrgSel.Value.GetObjectIds
                     TrgEny = TrgEid.GetObject(OpenMode.ForWrite)

                     XdataDelete(TrgEny, "DSMW_XDATA")

                  Next

                  DrwTrn.Commit()

               End Using
            End If
         Case "Property"

            '-------------------------------------------- Selection Filter

            Dim TypVal As New List(Of TypedValue)
            Dim TrgFlt As SelectionFilter
            Dim TrgSel As PromptSelectionResult

            '------------------------------------------------ Target Select

            EchoString(ActEdt, "DS> Select Objects to Evaluate ...", True)

            ' Group code 1001 is the xdata application name, so only entities that have data
            ' registered under DSMW_XDATA can be selected.
            TypVal.Add(New TypedValue(1001, "DSMW_XDATA"))

            TrgFlt = New SelectionFilter(TypVal.ToArray)
            TrgSel = ActEdt.GetSelection(TrgFlt)
            If TrgSel.Status = PromptStatus.OK Then
               Dim DelOpt As New PromptKeywordOptions(vbCrLf & "DS> Delete Found Rows: ")
               DelOpt.Keywords.Add("Yes")
               DelOpt.Keywords.Add("No")
               DelOpt.AllowNone = True
               DelOpt.Keywords.Default = RegGetValue("MapWorks", RegSect, "DelPrp", "No")
               Dim DelRes As PromptResult = ActEdt.GetKeywords(DelOpt)
               If DelRes.Status = PromptStatus.OK Or DelRes.Status = PromptStatus.None Then
                  RegPutValue("MapWorks", RegSect, "DelPrp", DelRes.StringResult)
                  '---------------------------------------------------- Transaction

                  Using DrwTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                     Dim TrgEny As Entity
                     Dim TrgEid As ObjectId

                     Dim NewLyr As ObjectId
                     Dim NewTyp As ObjectId
                     Dim FndNam As String
                     Dim FndArr As List(Of String)
                     Dim DctXdt As Dictionary(Of String, String)

                     For Each TrgEid In TrgSel.Value.GetObjectIds

                        ' A new list for each entity ensures that only the keys applied to this
                        ' entity are removed from its own data.
                        FndArr = New List(Of String)

                        TrgEny = TrgEid.GetObject(OpenMode.ForWrite)

                        DctXdt = SupExtEntity.GetExtended(TrgEny, "DSMW_XDATA")

                        For Each SrcPar As KeyValuePair(Of String, String) In DctXdt

                           ' Keys are matched in upper case, so a key such as "Layer" or "layer"
                           ' still hits its case. The key's original spelling is what FndArr
                           ' records, so Remove uses the exact stored key.
                           FndNam = SrcPar.Key.ToUpper

                           Select Case FndNam

                              Case "COLOR"

                                 TrgEny.ColorIndex = ToInteger(SrcPar.Value)
                                 FndArr.Add(SrcPar.Key)

                              Case "ELEV", "ELEVATION"

                                 ' ELEV and ELEVATION are synonyms, and both route to
                                 ' SetElevation.
                                 SupExtEntity.SetElevation(TrgEny, ToDouble(SrcPar.Value))
                                 FndArr.Add(SrcPar.Key)

                              Case "LAYER"

                                 ' LayerAdd returns the id of the named layer, which is then
                                 ' assigned to the entity.
                                 NewLyr = LayerAdd(ActDbs, SrcPar.Value, -1)
                                 TrgEny.LayerId = NewLyr
                                 FndArr.Add(SrcPar.Key)

                              Case "LINETYPE"

                                 NewTyp = LtypeAdd(ActDbs, SrcPar.Value)
                                 TrgEny.LinetypeId = NewTyp
                                 FndArr.Add(SrcPar.Key)

                              Case "LINEWT", "LINEWEIGHT"

                                 ' The integer is assigned as a lineweight value in hundredths of
                                 ' a millimetre, so a stored value of "25" sets a 0.25 mm
                                 ' lineweight.
                                 TrgEny.LineWeight = ToInteger(SrcPar.Value)
                                 FndArr.Add(SrcPar.Key)

                           End Select

                        Next

                        ' Applied keys are removed only after the loop ends. Calling Remove while
                        ' the For Each is still walking the dictionary would throw.
                        If DelRes.StringResult = "Yes" Then

                           For Each FndNam In FndArr
                              DctXdt.Remove(FndNam)
                           Next

                           ' The data is written back only when deletion was chosen, and it then
                           ' holds just the keys that matched no case.
                           SupExtEntity.SetExtended(TrgEny, DctXdt, "DSMW_XDATA")

                        End If

                     Next

                     ' Property, colour and layer changes, along with any rewritten data, persist
                     ' only once this commit succeeds.
                     DrwTrn.Commit()

                  End Using
               End If
            End If
      End Select

   End Sub

End Module
