' Lists the drawing's block references whose names contain a plus sign with a digit on each side,
' and lets the user step through them. CollectInfo fills two dictionaries, one from name to
' ObjectId and one from ObjectId to measured data, then loads the names into SecLst. Selecting a
' name looks its data up through both dictionaries, zooms to that reference and shows its
' description and ranges. The list is rebuilt on load, on each document activation and on the
' refresh button. IsInit stays True until load finishes, so selection changes raised while loading
' are ignored.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class SecViewSelect

  ''' <summary>
  ''' Holds the values for one reference: the definition's Comments, the Y and X ranges of its Line
  ''' entities, and the reference's geometric extents in the drawing.
  ''' </summary>
  Private Structure SectViewData
    Public DesStr As String
    Public ElvMin As Double, ElvMax As Double
    Public GeoMin As Point3d, GeoMax As Point3d
    Public OfsLft As Double, OfsRgt As Double
  End Structure

  Private IsInit As Boolean = True
  ''' <summary>
  ''' Keyed by block name, so several references of one block collapse to the last one found, while
  ''' DatDic keeps an entry for each reference.
  ''' </summary>
  Private NamDic As New Dictionary(Of String, ObjectId)
  Private DatDic As New Dictionary(Of ObjectId, SectViewData)
  Private ObjKey As String = "SelVueSel"

  Private Sub MainForm_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleDestroyed
    ' A recreated handle leaves the form alive, so the document events are detached only when the
    ' form is really destroyed.
    If Not RecreatingHandle Then
      RemoveHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
      RemoveHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
      RemoveHandler Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
    End If
  End Sub

  Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    If DarkTheme(ActEdt) Then SetDark(Me)
    AddHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
    AddHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
    AddHandler Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
    ' Runs the handlers by hand so the document already open is set up and listed as if the events
    ' had fired.
    DocCreated(Nothing, Nothing)
    DocActivated(Nothing, Nothing)
    IsInit = False
  End Sub

  Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
  End Sub

  Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
    ShowHelp(ActEdt, ObjKey)
  End Sub

  Private Sub LstUpd_Click(sender As Object, e As EventArgs) Handles LstUpd.Click
    CollectInfo()
  End Sub

  Private Sub BakFst_Click(sender As Object, e As EventArgs) Handles BakFst.Click
    SecLst.SelectedIndex = 0
  End Sub

  Private Sub BakOne_Click(sender As Object, e As EventArgs) Handles BakOne.Click
    ' The selection handler disables this button at the first item, which keeps the index in
    ' range.
    SecLst.SelectedIndex -= 1
  End Sub

  Private Sub ForOne_Click(sender As Object, e As EventArgs) Handles ForOne.Click
    SecLst.SelectedIndex += 1
  End Sub

  Private Sub ForLst_Click(sender As Object, e As EventArgs) Handles ForLst.Click
    SecLst.SelectedIndex = SecLst.Items.Count - 1
  End Sub

  Private Sub SecLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SecLst.SelectedIndexChanged
    If Not IsInit Then
      Dim val As SectViewData = DatDic(NamDic(SecLst.Text))
      ' Zooms to the reference's extents in the drawing, passing 0.15 on to ZoomWindow.
      ZoomWindow(ActEdt, val.GeoMin, val.GeoMax, 0.15F)
      BakOne.Enabled = Not SecLst.SelectedIndex = 0
      BakFst.Enabled = BakOne.Enabled
      ForOne.Enabled = Not SecLst.SelectedIndex = SecLst.Items.Count - 1
      ForLst.Enabled = ForOne.Enabled
      DesTxt.Text = val.DesStr
      ElvMin.Text = val.ElvMin.ToString("0.00")
      ElvMax.Text = val.ElvMax.ToString("0.00")
      OfsMin.Text = val.OfsLft.ToString("0.00")
      OfsMax.Text = val.OfsRgt.ToString("0.00")
    End If
  End Sub

  Private Sub CollectInfo()
    NamDic.Clear() : DatDic.Clear()
    Dim tvl As New List(Of TypedValue)
    ' DXF group 0 filters on entity type and group 2 on block name, and the wildcard keeps names
    ' that contain a plus sign.
    tvl.Add(New TypedValue(0, "INSERT")) : tvl.Add(New TypedValue(2, "*+*"))
    Dim psr As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(tvl.ToArray))
    If psr.Status = PromptStatus.OK Then
      Dim ids As New List(Of ObjectId)(psr.Value.GetObjectIds)
      Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
        For Each id As ObjectId In ids
          Dim br As BlockReference = id.GetObject(OpenMode.ForRead)
          Dim btr As BlockTableRecord = br.BlockTableRecord.GetObject(OpenMode.ForRead)
          Dim idx As Integer = br.Name.IndexOf("+")
          ' The plus sign needs at least two characters before it and one after. For example,
          ' "S10+5" gives idx 3, so stl is "0" and ofs is "5", both numeric, and the reference is
          ' kept, while "1+2" gives idx 1 and is skipped.
          If idx > 1 AndAlso idx < br.Name.Length - 1 Then
            Dim stl As String = br.Name.Substring(idx - 1, 1)
            Dim ofs As String = br.Name.Substring(idx + 1, 1)
            If IsNumeric(stl) And IsNumeric(ofs) Then
              Dim psgExt As New Extents3d
              ' Only Line entities in the block definition count toward the elevation and offset
              ' ranges, measured in block coordinates.
              For Each oId As ObjectId In btr
                Dim ent As Entity = oId.GetObject(OpenMode.ForRead)
                If TypeOf ent Is Line Then
                  Dim pgl As Line = ent
                  psgExt.AddPoint(pgl.StartPoint)
                  psgExt.AddPoint(pgl.EndPoint)
                End If
              Next
              NamDic(br.Name) = id
              Dim val As New SectViewData
              val.DesStr = btr.Comments
              val.ElvMin = psgExt.MinPoint.Y
              val.ElvMax = psgExt.MaxPoint.Y
              val.GeoMin = br.GeometricExtents.MinPoint
              val.GeoMax = br.GeometricExtents.MaxPoint
              val.OfsLft = psgExt.MinPoint.X
              val.OfsRgt = psgExt.MaxPoint.X
              DatDic.Add(id, val)
            End If
          End If
        Next
        ' Nothing is modified, so committing only ends the read transaction.
        tr.Commit()
      End Using
    End If
    ' Names appear in the order the dictionary enumerates them.
    SecLst.Items.Clear()
    For Each pr As KeyValuePair(Of String, ObjectId) In NamDic
      SecLst.Items.Add(pr.Key)
    Next
  End Sub

  Private Sub DocActivated(sender As Object, e As DocumentCollectionEventArgs)
    CollectInfo()
  End Sub

  Private Sub DocCreated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
    ' Uses the active document, so it also works with the Nothing arguments passed from load.
    AddHandler Application.DocumentManager.MdiActiveDocument.CommandEnded, AddressOf DocCommandEnded
    Me.Enabled = True
  End Sub

  ''' <summary>
  ''' Has no body, so the end of a command triggers no refresh.
  ''' </summary>
  Private Sub DocCommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs)
  End Sub

  Private Sub DocToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
  End Sub

End Class
