' Lists the section view blocks in the active drawing, lets the user step through them, and zooms
' to the one selected while showing its description and ranges. CollectInfo finds each block
' reference whose name has a digit on both sides of its first plus sign. It measures the Line
' entities in that block's definition and stores the results in two dictionaries: the view name
' maps to a reference id, and the id maps to the measured data. The list box is filled from those
' names, and its selection handler reads both dictionaries back. The list is rebuilt when the
' Refresh button is pressed or when a document becomes current.
#If ACAD Then
Imports Autodesk.AutoCAD.DatabaseServices

Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices
#Else
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Core = Bricscad.ApplicationServices
Imports Bricscad.ApplicationServices
#End If


Public Class SecViewSelect

    ''' <summary>
    ''' Elevations are taken from the Y range of the block definition's lines, and offsets from
    ''' their X range. GeoMin and GeoMax hold the extents of the reference in the drawing, which are
    ''' used for zooming.
    ''' </summary>
    Private Structure SectViewData
        Dim DesStr As String
        Dim ElvMin As Double
        Dim ElvMax As Double

        Dim GeoMin As Point3d
        Dim GeoMax As Point3d

        Dim OfsLft As Double
        Dim OfsRgt As Double
    End Structure

    ''' <summary>
    ''' Stays True until MainForm_Load finishes, so the selection handler does not zoom or fill
    ''' fields while the list is first being filled.
    ''' </summary>
    Dim IsInit As Boolean = True

    ''' <summary>
    ''' A name and its id are stored together. The selection handler looks up NamDic with the list
    ''' text and then looks up DatDic with the id it gets back.
    ''' </summary>
    Dim NamDic As New Dictionary(Of String, ObjectId)
    Dim DatDic As New Dictionary(Of ObjectId, SectViewData)

    Dim ObjKey As String = "SelVueSel"

    Private Sub MainForm_HandleDestroyed(sender As Object, e As System.EventArgs) Handles Me.HandleDestroyed

        ' Handlers are removed only when the form is really closing, not when Windows recreates
        ' its handle.
        If Not RecreatingHandle Then
            RemoveHandler Core.Application.DocumentManager.DocumentCreated, AddressOf DocCreated
            RemoveHandler Core.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
            RemoveHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        End If

    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        If DarkTheme(ActEdt) Then SetDark(Me)

        AddHandler Core.Application.DocumentManager.DocumentCreated, _
            New DocumentCollectionEventHandler(AddressOf DocCreated)

        AddHandler Core.Application.DocumentManager.DocumentBecameCurrent, _
            New DocumentCollectionEventHandler(AddressOf DocActivated)

        AddHandler Core.Application.DocumentManager.DocumentToBeDestroyed, _
            New DocumentCollectionEventHandler(AddressOf DocToBeDestroyed)

        ' Called directly so the document that is already open gets the CommandEnded hook and a
        ' filled list without waiting for a document event.
        DocCreated(Nothing, Nothing)
        DocActivated(Nothing, Nothing)

        IsInit = False

    End Sub

    Private Sub MainForm_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

    End Sub

    Private Sub ShoHlp_Click(sender As System.Object, e As System.EventArgs) Handles ShoHlp.Click
        Call ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub LstUpd_Click(sender As System.Object, e As System.EventArgs) Handles LstUpd.Click
        Call CollectInfo()
    End Sub

    Private Sub BakFst_Click(sender As System.Object, e As System.EventArgs) Handles BakFst.Click
        SecLst.SelectedIndex = 0
    End Sub

    Private Sub BakOne_Click(sender As System.Object, e As System.EventArgs) Handles BakOne.Click
        ' Moving past either end is not guarded here; the selection handler disables these buttons
        ' at the first and last items.
        SecLst.SelectedIndex -= 1
    End Sub

    Private Sub ForOne_Click(sender As System.Object, e As System.EventArgs) Handles ForOne.Click
        SecLst.SelectedIndex += 1
    End Sub

    Private Sub ForLst_Click(sender As System.Object, e As System.EventArgs) Handles ForLst.Click
        SecLst.SelectedIndex = SecLst.Items.Count - 1
    End Sub

    Private Sub SecLst_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles SecLst.SelectedIndexChanged

        If Not IsInit Then

            ' Throws if the text is not a key in NamDic, so the list must only hold names that
            ' CollectInfo put there.
            Dim SecDat As SectViewData = DatDic(NamDic(SecLst.Text))
            Call ZoomWindow(ActEdt, SecDat.GeoMin, SecDat.GeoMax, 0.15)

            ' CBool turns any index other than zero into True, so both back buttons are disabled
            ' only on the first item.
            BakOne.Enabled = CBool(SecLst.SelectedIndex)
            BakFst.Enabled = BakOne.Enabled

            ' With five items, index 4 disables both forward buttons.
            ForOne.Enabled = SecLst.SelectedIndex <> SecLst.Items.Count - 1
            ForLst.Enabled = ForOne.Enabled

            DesTxt.Text = SecDat.DesStr

            ElvMin.Text = SecDat.ElvMin.ToString("0.00")
            ElvMax.Text = SecDat.ElvMax.ToString("0.00")

            OfsMin.Text = SecDat.OfsLft.ToString("0.00")
            OfsMax.Text = SecDat.OfsRgt.ToString("0.00")

        End If

    End Sub

    Private Sub CollectInfo()

        ' Both dictionaries are cleared before each rebuild, so views that were removed from the
        ' drawing disappear from the list.
        NamDic.Clear()
        DatDic.Clear()

        Dim fltBlk As SelectionFilter
        Dim fltLst As New List(Of TypedValue)

        ' DXF code 0 limits the selection to block references, and code 2 with the wildcard "*+*"
        ' keeps only block names that contain a plus sign.
        fltLst.Add(New TypedValue(0, "INSERT"))
        fltLst.Add(New TypedValue(2, "*+*"))

        fltBlk = New SelectionFilter(fltLst.ToArray)

        Dim selBlk As PromptSelectionResult = ActEdt.SelectAll(fltBlk)

        If selBlk.Status = PromptStatus.OK Then

            Dim idsBlk As New List(Of ObjectId)(selBlk.Value.GetObjectIds)

            ' The GetObject calls below open objects through this transaction. The work is
            ' read-only, and Commit closes the transaction.
            Dim dbTrx As Transaction = ActDbs.TransactionManager.StartTransaction

            Using dbTrx

                For Each idBlk As ObjectId In idsBlk

                    Dim bRef As BlockReference = CType(idBlk.GetObject(OpenMode.ForRead), BlockReference)
                    Dim bTbr As BlockTableRecord = CType(bRef.BlockTableRecord.GetObject(OpenMode.ForRead), BlockTableRecord)

                    ' Only the first "+" counts, and it must sit at index 2 or later and before the
                    ' last character. For "AB1+2C" the index is 3, the left character is "1" and
                    ' the right is "2".
                    Dim plsMrk As Integer = bRef.Name.IndexOf("+")

                    If plsMrk > 1 AndAlso plsMrk < bRef.Name.Length - 1 Then

                        Dim strLft As String = bRef.Name.Substring(plsMrk - 1, 1)
                        Dim strRgt As String = bRef.Name.Substring(plsMrk + 1, 1)

                        ' A name such as "AB+C2" passes the position test but fails here, because
                        ' "B" is not numeric.
                        If IsNumeric(strLft) And IsNumeric(strRgt) Then

                            Dim LinExt As New Extents3d

                            ' Only Line entities widen the extents. Other entity types in the
                            ' definition do not change the elevation or offset ranges.
                            For Each idEnt As ObjectId In bTbr

                                Dim newEnt As Entity = CType(idEnt.GetObject(OpenMode.ForRead), Entity)

                                If TypeOf (newEnt) Is Line Then

                                    Dim newLin As Line = CType(newEnt, Line)

                                    LinExt.AddPoint(newLin.StartPoint)
                                    LinExt.AddPoint(newLin.EndPoint)

                                End If

                            Next

                            ' A view block inserted more than once is listed once, for its last
                            ' reference.
                            NamDic(bRef.Name) = idBlk

                            ' If a definition's lines run from X -20 to 35 and from Y 100 to 112,
                            ' the offsets are -20 and 35 and the elevations are 100 and 112.
                            Dim svdLcl As New SectViewData With {
                                                    .DesStr = bTbr.Comments,
                                                    .ElvMin = LinExt.MinPoint.Y,
                                                    .ElvMax = LinExt.MaxPoint.Y,
                                                    .GeoMin = bRef.GeometricExtents.MinPoint,
                                                    .GeoMax = bRef.GeometricExtents.MaxPoint,
                                                    .OfsLft = LinExt.MinPoint.X,
                                                    .OfsRgt = LinExt.MaxPoint.X}

                            DatDic.Add(idBlk, svdLcl)

                        End If


                    End If


                Next

                dbTrx.Commit()

            End Using

        End If

        ' Names are added in the order NamDic enumerates them.
        SecLst.Items.Clear()

        For Each strKey As KeyValuePair(Of String, ObjectId) In NamDic
            SecLst.Items.Add(strKey.Key)
        Next

    End Sub

    Private Sub DocActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

        CollectInfo()

    End Sub

    Private Sub DocCreated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

        ' The hook is attached to whichever document is active when this runs. During
        ' MainForm_Load, that is the document that was current when the form opened.
        AddHandler Core.Application.DocumentManager.MdiActiveDocument.CommandEnded, _
              New CommandEventHandler(AddressOf DocCommandEnded)

        ' The form is enabled again so it accepts input.
        Me.Enabled = True

    End Sub

    Private Sub DocCommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs)
    End Sub

    Private Sub DocToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
    End Sub

End Class
