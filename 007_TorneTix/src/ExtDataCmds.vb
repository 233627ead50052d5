' An AutoCAD command that works on entity extended data stored under the application name
' "DSMW_XDATA". It asks for Copy, Delete or Property and saves each answer in the registry, so the
' same answer is offered as the default next time. Copy reads the key/value set from one source
' entity and writes it onto every selected target. Delete strips that application's xdata from the
' selected entities. Property turns recognised keys into colour, elevation, layer, linetype or
' lineweight settings. Each branch opens all its entities inside one transaction and commits it at
' the end.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Module ExtDataCmds

#Region "Commands"

  Public Sub Commands()

    SetCommandHelp(ActEdt, "")

    Const RegSection$ = "ExtDatCmd"

    'prompt for main option

    Dim pKeyOpt As New PromptKeywordOptions(vbCrLf & "DS> Option: ")
    pKeyOpt.Keywords.Add("Copy")
    pKeyOpt.Keywords.Add("Delete")
    pKeyOpt.Keywords.Add("Property")
    pKeyOpt.AllowNone = True
    ' The default comes from the last stored answer, with "Copy" used when nothing has been stored
    ' yet.
    pKeyOpt.Keywords.Default = RegGetValue("MapWorks", RegSection, "PriOpt", "Copy")

    Dim pKeyRes As PromptResult = ActEdt.GetKeywords(pKeyOpt)
    If pKeyRes.Status = PromptStatus.OK OrElse pKeyRes.Status = PromptStatus.Keyword Then

      ' The answer is stored before the branch runs, so a later cancel still keeps this choice as
      ' the next default.
      RegPutValue("MapWorks", RegSection, "PriOpt", pKeyRes.StringResult)

      Select Case pKeyRes.StringResult

        Case "Copy"

          'select source object

          Dim pEnOptS As New PromptEntityOptions(vbLf & "DS> Source Object: ")
          pEnOptS.SetRejectMessage(vbLf & "DS> Selection Error !")

          Dim pEntRes As PromptEntityResult = ActEdt.GetEntity(pEnOptS)
          If pEntRes.Status <> PromptStatus.OK Then Exit Sub

          'select target objects

          Dim ffTyp As New List(Of TypedValue)
          EchoString(ActEdt, "DS> Select Target Objects ...", True)
          ' An empty filter list puts no limit on entity type, so any object can be a target.
          Dim sfFilt As New SelectionFilter(ffTyp.ToArray)

          Dim pSelRes As PromptSelectionResult = ActEdt.GetSelection(sfFilt)
          If pSelRes.Status <> PromptStatus.OK Then Exit Sub

          'prompt to transfer values

          Dim pKeyTrn As New PromptKeywordOptions(vbCrLf & "DS> Transfer Values: ")
          pKeyTrn.Keywords.Add("Yes")
          pKeyTrn.Keywords.Add("No")
          pKeyTrn.AllowNone = True
          pKeyTrn.Keywords.Default = RegGetValue("MapWorks", RegSection, "TrnVal", "Yes")

          Dim pResTrn As PromptResult = ActEdt.GetKeywords(pKeyTrn)
          If pResTrn.Status <> PromptStatus.OK AndAlso pResTrn.Status <> PromptStatus.Keyword Then Exit Sub

          RegPutValue("MapWorks", RegSection, "TrnVal", pResTrn.StringResult)

          'transfer xdata to target objects

          Using acTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim srceId As ObjectId = pEntRes.ObjectId
            ' The source set is read once and the same dictionary is written to every target.
            Dim srceHsh As Dictionary(Of String, String) = GetExtended(srceId.GetObject(OpenMode.ForRead), "DSMW_XDATA")
            ' On "No" the dictionary goes through ClearValues before any target is written.
            If pResTrn.StringResult = "No" Then ClearValues(srceHsh)
            Dim sArray() As ObjectId = pSelRes.Value.GetObjectIds
            For Each tId As ObjectId In sArray
              Dim tEnt As Entity = tId.GetObject(OpenMode.ForWrite)
              SetExtended(tEnt, srceHsh, "DSMW_XDATA")
            Next
            ' Without this commit, disposing the transaction would roll back every target write.
            acTrn.Commit()
          End Using

        Case "Delete"

          'clear xdata by selected object

          Dim ffTyp As New List(Of TypedValue)
          EchoString(ActEdt, "DS> Select Objects to Clear ...", True)
          ' This filter is empty as well, so any selected entity has the xdata delete applied.
          Dim sFilt As New SelectionFilter(ffTyp.ToArray)

          Dim pSelRes As PromptSelectionResult = ActEdt.GetSelection(sFilt)
          If pSelRes.Status <> PromptStatus.OK Then Exit Sub

          Using acTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim sArray() As ObjectId = pSelRes.Value.GetObjectIds
            For Each sId As ObjectId In sArray
              Dim sEnt As Entity = sId.GetObject(OpenMode.ForWrite)
              XdataDelete(sEnt, "DSMW_XDATA")
            Next
            acTrn.Commit()
          End Using

        Case "Property"

          'set object properties by xdata

          Dim ffTyp As New List(Of TypedValue)
          EchoString(ActEdt, "DS> Select Objects to Evaluate ...", True)
          ' Group code 1001 holds the registered application name, so only entities that carry
          ' DSMW_XDATA can be picked.
          ffTyp.Add(New TypedValue(1001, "DSMW_XDATA"))

          Dim sFilt As New SelectionFilter(ffTyp.ToArray)

          Dim pSelRes As PromptSelectionResult = ActEdt.GetSelection(sFilt)
          If pSelRes.Status <> PromptStatus.OK Then Exit Sub

          'prompt to delete rows

          Dim pKeyDel As New PromptKeywordOptions(vbCrLf & "DS> Delete Found Rows: ")
          pKeyDel.Keywords.Add("Yes")
          pKeyDel.Keywords.Add("No")
          pKeyDel.AllowNone = True
          pKeyDel.Keywords.Default = RegGetValue("MapWorks", RegSection, "DelPrp", "No")

          Dim pResDel As PromptResult = ActEdt.GetKeywords(pKeyDel)
          If pResDel.Status <> PromptStatus.OK AndAlso pResDel.Status <> PromptStatus.Keyword Then Exit Sub

          RegPutValue("MapWorks", RegSection, "DelPrp", pResDel.StringResult)

          Using acTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim sArray() As ObjectId = pSelRes.Value.GetObjectIds
            For Each sId As ObjectId In sArray
              ' Collects the keys of applied rows in their original case, so they can be removed
              ' from the dictionary afterwards.
              Dim ffNam As New List(Of String)
              Dim sEnt As Entity = sId.GetObject(OpenMode.ForWrite)
              Dim xHsh As Dictionary(Of String, String) = GetExtended(sEnt, "DSMW_XDATA")
              For Each xRow In xHsh
                ' Matching is case-insensitive, so "Layer" and "LAYER" both reach the LAYER
                ' branch. Keys that match no case stay in the xdata untouched.
                Dim strKey As String = xRow.Key.ToUpper
                Select Case strKey
                  Case "COLOR"
                    sEnt.ColorIndex = ToInteger(xRow.Value)
                    ffNam.Add(xRow.Key)
                  Case "ELEV", "ELEVATION"
                    SetElevation(sEnt, ToDouble(xRow.Value))
                    ffNam.Add(xRow.Key)
                  Case "LAYER"
                    ' LayerAdd returns a layer id for the named layer, and the entity is then
                    ' moved onto that layer.
                    Dim lyrId As ObjectId = LayerAdd(ActDbs, xRow.Value, -1)
                    sEnt.LayerId = lyrId
                    ffNam.Add(xRow.Key)
                  Case "LINETYPE"
                    Dim ltyId As ObjectId = LtypeAdd(ActDbs, xRow.Value)
                    sEnt.LinetypeId = ltyId
                    ffNam.Add(xRow.Key)
                  Case "LINEWT", "LINEWEIGHT"
                    ' The integer converts to the LineWeight enumeration, where values are
                    ' hundredths of a millimetre; for example "25" gives LineWeight025.
                    sEnt.LineWeight = ToInteger(xRow.Value)
                    ffNam.Add(xRow.Key)
                End Select
              Next
              ' Removal waits until the loop has finished, because removing entries from a
              ' Dictionary during its For Each would throw an InvalidOperationException.
              If pResDel.StringResult = "Yes" Then
                For Each xName As String In ffNam
                  xHsh.Remove(xName)
                Next
                ' Only the reduced set is written back, so rows that matched no property remain on
                ' the entity.
                SetExtended(sEnt, xHsh, "DSMW_XDATA")
              End If
            Next
            acTrn.Commit()
          End Using

      End Select

    End If

  End Sub

#End Region

End Module
