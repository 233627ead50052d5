Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Closes a surface down to a base elevation as one polyface mesh body: the surface triangles on
''' top, the same triangles at the base below, and a wall on every border edge; its volume above
''' the base is reported.
''' </summary>
Public Class SurMakeSolid

    ''' <summary>
    ''' Used as the registry subkey for the settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "SurMakSol"
    Dim IsInit As Boolean = True

#Region "Buttons"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If SupExtStrings.IsValid(SurNam.Text) = False Then
            MsgBox("No Surface Selected", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If IsNumeric(BasElv.Text) = False Then
            MsgBox("Invalid Base Elevation", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        Dim SolVol As Double = 0.0
        Dim SolOid As ObjectId = MakeSolid(SupExtStrings.ToDouble(BasElv.Text), SolVol)
        If SolOid.IsNull Then
            MsgBox("Surface Too Large for One Mesh (32767 Vertices)", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Solid Volume: " & SolVol.ToString("0.000"), True)
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

#End Region

#Region "Solid"

    ''' <summary>
    ''' Vertices 1..N are the surface points, N+1..2N the same points at the base. The volume is
    ''' the sum of each triangle's plan area times its mean height above the base (negative below).
    ''' </summary>
    Friend Function MakeSolid(ByVal BasVal As Double, ByRef SolVol As Double) As ObjectId

        Dim RetVal As ObjectId = ObjectId.Null
        Dim TinHed As New TinSupport.OldHeader
        Dim TinPts() As Point3d = Nothing
        Dim TinTri() As TinSupport.TinTriangle = Nothing
        Dim TinEdg() As TinSupport.TinEdge = Nothing
        Dim BdrPts() As Point3d = Nothing

        SolVol = 0.0

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

            Surfaces.GetTinData(SurNam.Text, TinHed, TinPts, TinTri, TinEdg, BdrPts)

            Dim PntCnt As Integer = 0
            If TinPts IsNot Nothing Then PntCnt = TinPts.Length
            ' Polyface vertex numbers are Short, so the body holds at most 32767 vertices.
            If PntCnt = 0 OrElse 2 * PntCnt > Short.MaxValue Then Return RetVal

            Dim MdlSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim FacMsh As New PolyFaceMesh
            FacMsh.SetDatabaseDefaults()
            FacMsh.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, DrwLay.Text, -1)
            ' The mesh is appended before its vertices and faces, as SurPlotAll does.
            MdlSpc.AppendEntity(FacMsh)
            ActTrn.AddNewlyCreatedDBObject(FacMsh, True)

            For Each TopPnt As Point3d In TinPts
                Dim NewVer As New PolyFaceMeshVertex(TopPnt)
                FacMsh.AppendVertex(NewVer)
                ActTrn.AddNewlyCreatedDBObject(NewVer, True)
            Next
            For Each TopPnt As Point3d In TinPts
                Dim NewVer As New PolyFaceMeshVertex(New Point3d(TopPnt.X, TopPnt.Y, BasVal))
                FacMsh.AppendVertex(NewVer)
                ActTrn.AddNewlyCreatedDBObject(NewVer, True)
            Next

            ' Top and bottom faces; the bottom runs the other way round so it faces down.
            For Each TinFac As TinSupport.TinTriangle In TinTri
                Dim IdxUno As Short = CShort(TinFac.Id1 + 1)
                Dim IdxDos As Short = CShort(TinFac.Id2 + 1)
                Dim IdxTre As Short = CShort(TinFac.Id3 + 1)
                AddFace(ActTrn, FacMsh, IdxUno, IdxDos, IdxTre, 0)
                AddFace(ActTrn, FacMsh, CShort(IdxTre + PntCnt), CShort(IdxDos + PntCnt), CShort(IdxUno + PntCnt), 0)
                Dim PntUno As Point3d = TinPts(TinFac.Id1)
                Dim PntDos As Point3d = TinPts(TinFac.Id2)
                Dim PntTre As Point3d = TinPts(TinFac.Id3)
                Dim PlnAre As Double = Math.Abs((PntDos.X - PntUno.X) * (PntTre.Y - PntUno.Y) - (PntTre.X - PntUno.X) * (PntDos.Y - PntUno.Y)) / 2.0
                SolVol += PlnAre * ((PntUno.Z + PntDos.Z + PntTre.Z) / 3.0 - BasVal)
            Next

            ' A wall on each edge that only one triangle uses (the border).
            If TinEdg IsNot Nothing Then
                For Each TinSid As TinSupport.TinEdge In TinEdg
                    If TinSid.Int = False Then
                        Dim IdxUno As Short = CShort(TinSid.Id1 + 1)
                        Dim IdxDos As Short = CShort(TinSid.Id2 + 1)
                        AddFace(ActTrn, FacMsh, IdxUno, IdxDos, CShort(IdxDos + PntCnt), CShort(IdxUno + PntCnt))
                    End If
                Next
            End If

            RetVal = FacMsh.ObjectId
            ActTrn.Commit()

        End Using

        Return RetVal

    End Function

    Private Sub AddFace(ByVal ActTrn As Transaction, ByVal FacMsh As PolyFaceMesh, ByVal IdxUno As Short, ByVal IdxDos As Short, ByVal IdxTre As Short, ByVal IdxCua As Short)
        Dim NewFac As New FaceRecord(IdxUno, IdxDos, IdxTre, IdxCua)
        FacMsh.AppendFaceRecord(NewFac)
        ActTrn.AddNewlyCreatedDBObject(NewFac, True)
    End Sub

    Private Sub SurNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SurNam.SelectedIndexChanged

        If IsInit Then Exit Sub

        ' The base defaults to the surface's lowest elevation.
        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim StaDic As Dictionary(Of String, String) = Surfaces.GetStatDict(SurNam.Text, False)
            If StaDic.ContainsKey("MinElevation") Then BasElv.Text = StaDic("MinElevation")
            ActTrn.Commit()
        End Using

    End Sub

#End Region

#Region "Form"

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DrwLay", DrwLay.Text)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        DrwLay.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DrwLay", "SURSOLID")

        Using ActTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            DrwLay.Items.AddRange(SupExtDatabase.LayerList(SupExtDatabase.ActDbs, False).ToArray)
            SurNam.Items.AddRange(SupExtDictionary.KeyArray(Surfaces.GetNameDict))
            ActTrn.Commit()
        End Using

        IsInit = False
        If SurNam.Items.Count > 0 Then SurNam.SelectedIndex = 0

    End Sub

#End Region

End Class
