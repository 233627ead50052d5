Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dialog that spreads points lying on top of each other (chained within the coincidence
''' distance, in plan) evenly around a circle of the spread distance about their average position,
''' in point order clockwise from north, so that each can be read and picked. Elevations stay.
''' </summary>
Public Class PntEditSpread

    Private ObjKey As String = "PntEdtSpr"

#Region "Sub and Functions"
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Dim SprVal As Double = ToDouble(SprDis.Text)
        If SprVal <= 0 Then
            MsgBox("Spread Distance Must Be Above Zero", vbExclamation, Text) : Exit Sub
        End If
        ' The tolerance passes through Math.Abs, so a negative entry acts as its positive value;
        ' an empty result from Clusters means there is nothing to spread.
        Dim CluLst As List(Of List(Of SurveyPoint)) = PntEditClusters.Clusters(PntFileExport.GroupPoints(GrpLst.Text, ""), Math.Abs(ToDouble(TolVal.Text)))
        If CluLst.Count = 0 Then
            MsgBox("No Coincident Points Found", vbInformation, Text) : Exit Sub
        End If
        ' All clusters are moved in this one transaction, so the moves are written together at the
        ' single Commit below.
        Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each Clu As List(Of SurveyPoint) In CluLst
                ' The centre is the plain average of the cluster's plan positions; for points at
                ' northings 100.00 and 100.02 it is 100.01.
                Dim CenNor As Double = Clu.Average(Function(p) p.Northing)
                Dim CenEas As Double = Clu.Average(Function(p) p.Easting)
                For Idx As Integer = 0 To Clu.Count - 1
                    ' The azimuth steps by a full turn over the cluster's count; four points get
                    ' 0, 90, 180 and 270 degrees.
                    Dim AziRad As Double = 2 * Math.PI * Idx / Clu.Count
                    ' Sine goes to easting and cosine to northing, so azimuth 0 lands due north of
                    ' the centre and later indexes turn clockwise; Z is taken from the point's own
                    ' elevation.
                    Clu(Idx).Location = New Point3d(CenEas + SprVal * Math.Sin(AziRad), CenNor + SprVal * Math.Cos(AziRad), Clu(Idx).Elevation)
                    ' Each moved point is written back through Points.Update while the transaction
                    ' is still open.
                    Points.Update(Clu(Idx))
                Next
            Next
            Trans.Commit()
        End Using
        EchoString(ActEdt, "DS> (" & CluLst.Sum(Function(c) c.Count) & ") Points Spread in (" & CluLst.Count & ") Clusters.", True)
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' These saved values are the ones MainForm_Load reads back as defaults the next time the
    ''' dialog opens.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("MapWorks", ObjKey, "GrpNam", GrpLst.Text)
        RegPutValue("MapWorks", ObjKey, "TolVal", TolVal.Text)
        RegPutValue("MapWorks", ObjKey, "SprDis", SprDis.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then ShoHlp.PerformClick()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text
        PntFileExport.GroupFill(GrpLst, RegGetValue("MapWorks", ObjKey, "GrpNam", "_All Points"))
        TolVal.Text = RegGetValue("MapWorks", ObjKey, "TolVal", "0.01")
        SprDis.Text = RegGetValue("MapWorks", ObjKey, "SprDis", "1.0")
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub
#End Region

End Class
