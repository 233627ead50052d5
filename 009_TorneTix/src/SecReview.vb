Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Quick review of an alignment's sections: the stations of a series' sample lines, and for the
''' chosen station the offset and elevation of every section source vertex on that sample line.
''' </summary>
Public Class SecReview

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SecQuiRev"
    ''' <summary>
    ''' Keeps AliLst's change handler idle while Load fills the list. It turns False just before the
    ''' first selection, so that selection does load the series.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' Maps each station of the current series to its sample line's id; StationFill looks up the
    ''' selected station here.
    ''' </summary>
    Dim SmpDic As New Dictionary(Of Double, ObjectId)
    ''' <summary>
    ''' The alignment chosen in AliLst; its HorOid selects the series and filters the section
    ''' sources.
    ''' </summary>
    Dim AliInf As New Alignments.AlignInfo

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies layer, offset and elevation as displayed (two decimals), one tab-separated line per
    ''' row; an empty grid leaves the clipboard unchanged.
    ''' </summary>
    Private Sub CpyClp_Click(sender As Object, e As EventArgs) Handles CpyClp.Click
        Dim ClpStr As New System.Text.StringBuilder
        For RowIdx As Integer = 0 To OfsGrd.RowCount - 1
            ClpStr.AppendLine(CStr(OfsGrd.Item(0, RowIdx).Value) & vbTab & CStr(OfsGrd.Item(1, RowIdx).Value) & vbTab & CStr(OfsGrd.Item(2, RowIdx).Value))
        Next
        If ClpStr.Length > 0 Then Clipboard.SetText(ClpStr.ToString)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Review"

    ''' <summary>
    ''' Offsets run along the sample line from its centre point, negative to the left, e.g. a
    ''' vertex 10 units left of the alignment gives -10.00. Vertices farther than the tolerance
    ''' from the sample line are left out.
    ''' </summary>
    Friend Sub StationFill()

        ' The grid is cleared first, so having no station selected leaves it empty.
        OfsGrd.Rows.Clear()
        If StaLst.SelectedIndex < 0 Then Exit Sub

        ' StaLst holds the Double keys added from SmpDic, so the converted item is the exact key
        ' looked up below.
        Dim StaVal As Double = CDbl(StaLst.SelectedItem)
        Dim OfsTol As Double = SupExtStrings.ToDouble(Me.OfsTol.Text)

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            ' The first and last sample points define the line. When there are more than two
            ' points, the second one is the centre.
            Dim SmpPts As List(Of Point3d) = ComSections.GetSamplePoints(SmpDic(StaVal), False)
            Dim BegPnt As New Point2d(SmpPts(0).X, SmpPts(0).Y)
            Dim EndPnt As New Point2d(SmpPts(SmpPts.Count - 1).X, SmpPts(SmpPts.Count - 1).Y)
            Dim CenDis As Double = 0.0
            ' With points at 0, 25 and 50 along the line, CenDis is 25, so a vertex projecting 40
            ' from the start gets +15. With only two points, CenDis stays 0 and offsets run from
            ' the start.
            If SmpPts.Count > 2 Then CenDis = BegPnt.GetDistanceTo(New Point2d(SmpPts(1).X, SmpPts(1).Y))

            Dim RowLst As New List(Of Object())
            ' The sample line is treated as one straight plan segment from the first point to the
            ' last, so intermediate vertices and Z are ignored.
            Using SmpLin As New LineSegment2d(BegPnt, EndPnt)
                For Each SrcOid As ObjectId In ComSections.GetAllSectionIds(AliInf.HorOid)
                    Dim SrcEnt As Entity = SrcOid.GetObject(OpenMode.ForRead)
                    ' Matching uses this application's xdata: item 2 holds the alignment reference
                    ' and item 3 holds the series name, which is compared ignoring case.
                    Dim RegApp As Array = SrcEnt.GetXDataForApplication("DSMW_SECSRC").AsArray()
                    ' Only the sources of this alignment and series.
                    If RegApp.Length < 4 Then Continue For
                    If SupExtObjectId.ObjMix2Oid(CType(RegApp(2), TypedValue).Value) <> AliInf.HorOid Then Continue For
                    If CStr(CType(RegApp(3), TypedValue).Value).ToUpper <> SerLst.Text.ToUpper Then Continue For
                    ' Each vertex of a matching source is tested on its own, so one source can add
                    ' several rows.
                    For Each SrcPnt As Point3d In SupExtEntity.Points(SrcEnt, 0)
                        Dim QryPnt As New Point2d(SrcPnt.X, SrcPnt.Y)
                        ' Distance is measured in plan to the nearest point on the segment; a
                        ' vertex lying past an end is measured to that end.
                        Using PntCur As PointOnCurve2d = SmpLin.GetClosestPointTo(QryPnt)
                            If QryPnt.GetDistanceTo(PntCur.Point) <= OfsTol Then
                                ' The offset is the along-line distance from the start minus the
                                ' centre distance. The elevation is the vertex's own Z.
                                Dim OfsVal As Double = BegPnt.GetDistanceTo(PntCur.Point) - CenDis
                                RowLst.Add(New Object() {SrcEnt.Layer, OfsVal, SrcPnt.Z})
                            End If
                        End Using
                    Next
                Next
            End Using

            ' Listed left to right.
            RowLst.Sort(Function(RowUno, RowDos) CDbl(RowUno(1)).CompareTo(CDbl(RowDos(1))))
            For Each RowVal As Object() In RowLst
                ' Sorting was done on the numeric offsets, so the two-decimal text shown keeps
                ' that left-to-right order.
                OfsGrd.Rows.Add(New Object() {RowVal(0), CDbl(RowVal(1)).ToString("0.00"), CDbl(RowVal(2)).ToString("0.00")})
            Next

            ActTrn.Commit()

        End Using

        ' The caption shows the station in the alignment's station format and the number of
        ' vertices listed.
        StaFrm.Text = "Station " & StaVal.ToString(MapDefault.AliStaFmt) & " (" & OfsGrd.RowCount.ToString & ")"

    End Sub

    ''' <summary>
    ''' Picking an alignment reloads its series. Selecting the first series then cascades to the
    ''' stations and to StationFill.
    ''' </summary>
    Private Sub AliLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AliLst.SelectedIndexChanged
        If IsInit Then Exit Sub
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            AliInf = Alignments.GetInfo(AliLst.Text)
            SerLst.Items.Clear()
            SerLst.Items.AddRange(ComSections.GetSeriesNames(AliInf.HorOid).ToArray)
            ActTrn.Commit()
        End Using
        If SerLst.Items.Count > 0 Then SerLst.SelectedIndex = 0
    End Sub

    Private Sub OfsTol_Validated(sender As Object, e As EventArgs) Handles OfsTol.Validated
        ' A new tolerance takes effect when the box loses focus and is validated, by refilling the
        ' offsets.
        StationFill()
    End Sub

    Private Sub SerLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SerLst.SelectedIndexChanged
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' Replacing the dictionary also drops the stations of the previous series.
            SmpDic = ComSections.GetSampleIds(AliInf.HorOid, SerLst.Text, False)
            ActTrn.Commit()
        End Using
        StaLst.Items.Clear()
        ' Stations are listed in the dictionary's key order; selecting the first one fills the
        ' offsets.
        For Each StaVal As Double In SmpDic.Keys
            StaLst.Items.Add(StaVal)
        Next
        If StaLst.Items.Count > 0 Then StaLst.SelectedIndex = 0
    End Sub

    Private Sub StaLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles StaLst.SelectedIndexChanged
        StationFill()
    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only the tolerance is remembered between sessions.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "OfsTol", OfsTol.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        ' The tolerance defaults to "0.10" when nothing is saved.
        OfsTol.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "OfsTol", "0.10")

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            AliLst.Items.AddRange(Alignments.GetList.ToArray)
            ActTrn.Commit()
        End Using

        IsInit = False
        ' Selecting the first alignment starts the cascade from alignment to series to station to
        ' offsets. With no alignments, every list stays empty.
        If AliLst.Items.Count > 0 Then AliLst.SelectedIndex = 0

    End Sub

#End Region

End Class
