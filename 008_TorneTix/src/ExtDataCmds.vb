' Provides one interactive command for managing extended data stored under the "DSMW_XDATA"
' application name on drawing entities. The user picks Copy, Delete or Property. That choice, and
' each later Yes/No answer, is saved under "MapWorks" in the registry and offered as the default
' on the next run. Copy writes one source entity's key/value pairs onto selected targets, Delete
' strips the data, and Property applies recognized keys to the entity's own properties. Each
' branch makes its changes inside one transaction, which is committed once after the loop over the
' selection finishes.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.Runtime
Imports VB = Microsoft.VisualBasic

Imports BrxDb  = Teigha.DatabaseServices
Imports BrxGe  = Teigha.Geometry
Imports BrxGi  = Teigha.GraphicsInterface
Imports BrxGs  = Teigha.GraphicsSystem
Imports BrxLy  = Teigha.LayerManager
Imports BrxUi  = Teigha.UserInterface
Imports BrxApp = Bricscad.ApplicationServices.Application
Imports BrxDoc = Bricscad.ApplicationServices.Document
Imports BrxEdt = Bricscad.EditorInput.Editor

Public Module ExtDataCmds

  Public Sub Commands()

    Call SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
    Dim stCme As String = "ExtDatCmd"
    Dim objPmo As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Option: ")
    objPmo.Keywords.Add("Copy")
    objPmo.Keywords.Add("Delete")
    objPmo.Keywords.Add("Property")
    objPmo.AllowNone = True
    ' The default comes from the registry value "PriOpt" and falls back to "Copy" when nothing is
    ' stored yet.
    objPmo.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", stCme, "PriOpt", "Copy")
    Dim objRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(objPmo)
    ' Both OK and Keyword statuses are accepted, and any other status, such as a cancel, ends the
    ' command without changes.
    If objRes.Status = PromptStatus.OK Or objRes.Status = PromptStatus.Keyword Then
      ' The choice is stored before any selection, so it is remembered even if the user cancels a
      ' later prompt.
      Call SupExtRegistry.RegPutValue("MapWorks", stCme, "PriOpt", objRes.StringResult)
      Select Case objRes.StringResult
        Case "Copy"
          'Select Source Object
          Dim objPso As PromptEntityOptions = New PromptEntityOptions(vbLf & "DS> Source Object: ")
          objPso.SetRejectMessage(vbLf & "DS> Selection Error !")
          Dim objRso As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(objPso)
          If objRso.Status = PromptStatus.OK Then
            'Select Target Objects
            Dim objTyp As List(Of BrxDb.TypedValue) = New List(Of BrxDb.TypedValue)
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Target Objects ...", True)
            ' The filter is built from an empty list, so entities of any type may be chosen as
            ' targets.
            Dim objFlt As SelectionFilter = New SelectionFilter(objTyp.ToArray)
            Dim objRsn As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(objFlt)
            If objRsn.Status = PromptStatus.OK Then
              'Select Transfer Values
              Dim objPkl As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Transfer Values: ")
              objPkl.Keywords.Add("Yes")
              objPkl.Keywords.Add("No")
              objPkl.AllowNone = True
              ' The stored answer "TrnVal" defaults to "Yes", which copies the values along with
              ' the keys.
              objPkl.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", stCme, "TrnVal", "Yes")
              Dim objRkl As PromptResult = SupExtEditor.ActEdt.GetKeywords(objPkl)
              If objRkl.Status = PromptStatus.OK Or objRkl.Status = PromptStatus.Keyword Then
                Call SupExtRegistry.RegPutValue("MapWorks", stCme, "TrnVal", objRkl.StringResult)
                Using objTrn As BrxDb.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                  'Get Source Dictionary
                  Dim objFrm As BrxDb.Entity = objRso.ObjectId.GetObject(BrxDb.OpenMode.ForRead)
                  Dim objSrc As Dictionary(Of String, String) = SupExtEntity.GetExtended(objFrm, "DSMW_XDATA")
                  ' Answering No passes the source dictionary through ClearValues first. That one
                  ' dictionary object is then written to every target.
                  If objRkl.StringResult = "No" Then SupExtDictionary.ClearValues(objSrc)
                  For Each objObj As BrxDb.ObjectId In objRsn.Value.GetObjectIds
                    Dim objEnt As BrxDb.Entity = objObj.GetObject(BrxDb.OpenMode.ForWrite)
                    Call SupExtEntity.SetExtended(objEnt, objSrc, "DSMW_XDATA")
                  Next
                  objTrn.Commit()
                End Using
              End If
            End If
          End If
        Case "Delete"
          'Select Objects to Clear
          Dim objTyp As List(Of BrxDb.TypedValue) = New List(Of BrxDb.TypedValue)
          Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Objects to Clear ...", True)
          ' As in Copy, the empty filter places no restriction on the selection.
          Dim objFlt As SelectionFilter = New SelectionFilter(objTyp.ToArray)
          Dim objRsn As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(objFlt)
          If objRsn.Status = PromptStatus.OK Then
            Using objTrn As BrxDb.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
              For Each objObj As BrxDb.ObjectId In objRsn.Value.GetObjectIds
                Dim objEnt As BrxDb.Entity = objObj.GetObject(BrxDb.OpenMode.ForWrite)
                ' Every selected entity has its "DSMW_XDATA" data deleted, whether or not it
                ' carried any.
                Call SupExtEntity.XdataDelete(objEnt, "DSMW_XDATA")
              Next
              objTrn.Commit()
            End Using
          End If
        Case "Property"
          Dim objTyp As List(Of BrxDb.TypedValue) = New List(Of BrxDb.TypedValue)
          Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Objects to Evaluate ...", True)
          ' Group code 1001 names an extended-data application, so only entities carrying
          ' "DSMW_XDATA" data can be selected.
          objTyp.Add(New BrxDb.TypedValue(1001, "DSMW_XDATA"))
          Dim objFlt As SelectionFilter = New SelectionFilter(objTyp.ToArray)
          Dim objRsn As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(objFlt)
          If objRsn.Status = PromptStatus.OK Then
            Dim objPkl As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Delete Found Rows: ")
            objPkl.Keywords.Add("Yes")
            objPkl.Keywords.Add("No")
            objPkl.AllowNone = True
            ' This answer defaults to "No", which leaves the stored rows untouched after they are
            ' applied.
            objPkl.Keywords.Default = SupExtRegistry.RegGetValue("MapWorks", stCme, "DelPrp", "No")
            Dim objRkl As PromptResult = SupExtEditor.ActEdt.GetKeywords(objPkl)
            If objRkl.Status = PromptStatus.OK Or objRkl.Status = PromptStatus.Keyword Then
              Call SupExtRegistry.RegPutValue("MapWorks", stCme, "DelPrp", objRkl.StringResult)
              Using objTrn As BrxDb.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For Each objObj As BrxDb.ObjectId In objRsn.Value.GetObjectIds
                  Dim objLst As List(Of String) = New List(Of String)
                  'Get Source Dictionary
                  Dim objEnt As BrxDb.Entity = objObj.GetObject(BrxDb.OpenMode.ForWrite)
                  Dim objDic As Dictionary(Of String, String) = SupExtEntity.GetExtended(objEnt, "DSMW_XDATA")
                  For Each objRow As KeyValuePair(Of String, String) In objDic
                    Select Case objRow.Key.ToUpper
                      Case "COLOR"
                        ' The value is converted to an integer colour index, so the text "1" sets
                        ' index 1.
                        objEnt.ColorIndex = SupExtStrings.ToInteger(objRow.Value)
                        objLst.Add(objRow.Key)
                      Case "ELEV", "ELEVATION"
                        Call SupExtEntity.SetElevation(objEnt, SupExtStrings.ToDouble(objRow.Value))
                        objLst.Add(objRow.Key)
                      Case "LAYER"
                        ' The layer is taken by name from LayerAdd, and its id is assigned to the
                        ' entity.
                        Dim objLyr As BrxDb.ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, objRow.Value, -1)
                        objEnt.LayerId = objLyr
                        objLst.Add(objRow.Key)
                      Case "LINETYPE"
                        Dim objLty As BrxDb.ObjectId = SupExtDatabase.LtypeAdd(SupExtDatabase.ActDbs, objRow.Value)
                        objEnt.LinetypeId = objLty
                        objLst.Add(objRow.Key)
                      Case "LINEWT", "LINEWEIGHT"
                        ' The integer is converted implicitly to the LineWeight enumeration, so
                        ' "25" maps to LineWeight025.
                        objEnt.LineWeight = SupExtStrings.ToInteger(objRow.Value)
                        objLst.Add(objRow.Key)
                    End Select
                  Next
                  ' With Yes, the applied rows are dropped and the remaining dictionary is written
                  ' back. With No, the data is left unchanged, so running the command again
                  ' applies the same values again.
                  If objRkl.StringResult = "Yes" Then
                    For Each objRow As String In objLst
                      objDic.Remove(objRow)
                    Next
                    Call SupExtEntity.SetExtended(objEnt, objDic, "DSMW_XDATA")
                  End If
                Next
                ' A single commit covers every entity. If an exception leaves the Using block
                ' before this line, none of the changes are kept.
                objTrn.Commit()
              End Using
            End If
          End If
      End Select
    End If

  End Sub

End Module
