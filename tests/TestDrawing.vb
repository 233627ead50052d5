Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>What the test classes share: the stand-in drawing and jobs run with their prompts answered.</summary>
Friend Module TestDrawing

    Friend Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Runs a job with the prompts answered by the lines; returns what it printed.
    Friend Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As String
        Dim OutTxt As New StringWriter()
        Dim OldOut = Console.Out
        Console.SetIn(New StringReader(String.Join(vbLf, LinArr) & vbLf))
        Console.SetOut(OutTxt)
        Try
            JobAct()
        Finally
            Console.SetOut(OldOut)
        End Try
        Return OutTxt.ToString()
    End Function

    ' Runs the job answering Mono's file dialog of that title with the file (a second after it
    ' shows, once its folder is read), or the "Select Surface" list with the surface FilPth.
    Friend Sub Answering(ByVal DlgTtl As String, ByVal FilPth As String, ByVal JobAct As Action)
        Dim Kids As Func(Of Windows.Forms.Control, IEnumerable(Of Windows.Forms.Control)) = Nothing
        Kids = Function(c) c.Controls.Cast(Of Windows.Forms.Control).SelectMany(Function(k) {k}.Concat(Kids(k)))
        Dim SeeCnt As Integer = 0
        Using AnsTmr As New Windows.Forms.Timer With {.Interval = 250}
            AddHandler AnsTmr.Tick, Sub(s, e)
                                        For Each OpnFrm In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.Text = DlgTtl AndAlso f.Visible).ToArray()
                                            If DlgTtl = "Select Surface" Then
                                                For Each SurItm As Windows.Forms.ListViewItem In Kids(OpnFrm).OfType(Of Windows.Forms.ListView).First.Items
                                                    SurItm.Selected = SurItm.Text = FilPth
                                                Next
                                                OpnFrm.DialogResult = Windows.Forms.DialogResult.OK
                                            Else
                                                SeeCnt += 1
                                                If SeeCnt < 4 Then Continue For
                                                SeeCnt = 0
                                                Kids(OpnFrm).OfType(Of Windows.Forms.ComboBox).First(Function(c) c.GetType() Is GetType(Windows.Forms.ComboBox) AndAlso c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown).Text = FilPth
                                                Kids(OpnFrm).OfType(Of Windows.Forms.Button).First(Function(b) {"Open", "Save"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                            End If
                                        Next
                                    End Sub
            AnsTmr.Start()
            JobAct()
        End Using
    End Sub

    ' Adds an entity to model space; returns its handle.
    Friend Function AddEnt(ByVal NewEnt As Entity) As String
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim MdlSpc As BlockTableRecord = TorneTix.SupExtDatabase.ModelSpace(Db, OpenMode.ForWrite)
            MdlSpc.AppendEntity(NewEnt)
            Trn.AddNewlyCreatedDBObject(NewEnt, True)
            Trn.Commit()
        End Using
        Return NewEnt.Handle.ToString()
    End Function

    ' A closed polyline through the plan points, not yet in the drawing.
    Friend Function ClosedPln(ByVal ParamArray VtxArr() As Point2d) As Polyline
        ClosedPln = New Polyline With {.Closed = True}
        For Each VtxPnt In VtxArr
            ClosedPln.AddVertexAt(ClosedPln.NumberOfVertices, VtxPnt, 0, 0, 0)
        Next
    End Function

    ' Runs the action; returns the live entities of one type it added to the drawing.
    Friend Function Added(Of T As Entity)(ByVal JobAct As Action) As List(Of T)
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        JobAct()
        Return Db.StubObjects().OfType(Of T).Where(Function(e) Not OldIds.Contains(e.ObjectId) AndAlso Not e.IsErased).ToList()
    End Function

    ' Runs a job with the prompts answered by the lines; returns the live entities of one type it added.
    Friend Function NewEnts(Of T As Entity)(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As List(Of T)
        Dim OldIds As New HashSet(Of ObjectId)(Db.StubObjects().Select(Function(o) o.ObjectId))
        RunJob(JobAct, LinArr)
        Return Db.StubObjects().Where(Function(o) Not OldIds.Contains(o.ObjectId)).OfType(Of T)().Where(Function(e) Not e.IsErased).ToList()
    End Function

    ' Writes a plain LAS file of points {x, y, z, class}, all coloured 10,20,30 with intensity 5; returns its path.
    Friend Function WriteLas(ByVal LasPth As String, ParamArray PntArr()() As Double) As String
        Dim LasWrt As New LASzip.Net.laszip()
        With LasWrt.header
            .number_of_point_records = PntArr.Length
            .min_x = PntArr.Min(Function(p) p(0)) : .max_x = PntArr.Max(Function(p) p(0))
            .min_y = PntArr.Min(Function(p) p(1)) : .max_y = PntArr.Max(Function(p) p(1))
            .min_z = PntArr.Min(Function(p) p(2)) : .max_z = PntArr.Max(Function(p) p(2))
        End With
        LasWrt.open_writer(LasPth, False)
        For Each LasPnt In PntArr
            LasWrt.set_coordinates({LasPnt(0), LasPnt(1), LasPnt(2)})
            LasWrt.point.classification = CByte(LasPnt(3))
            LasWrt.point.intensity = 5
            LasWrt.point.rgb = New UShort() {10, 20, 30, 0}
            LasWrt.write_point()
        Next
        LasWrt.close_writer()
        Return LasPth
    End Function

    ' Posts survey points (name, easting, northing, elevation, description) into the group.
    Friend Function AddPnts(ByVal GrpNam As String, ByVal ParamArray PntArr As Object()()) As List(Of ObjectId)
        Dim PntLst As New List(Of TorneTix.SurveyPoint)
        For Each PntVal In PntArr
            PntLst.Add(New TorneTix.SurveyPoint With {.Point = PntVal(0), .Easting = PntVal(1), .Northing = PntVal(2), .Elevation = PntVal(3), .RawDescription = PntVal(4)})
        Next
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            AddPnts = TorneTix.Points.Add(PntLst, True, GrpNam)
            Trn.Commit()
        End Using
    End Function

    ' A run of structures at the easts (y = north), joined by pipes of size 0.6 and wall 0.1 whose
    ' inverts fall InvFal from each structure, from 96; returns the structures' handles, then the pipes'.
    Friend Function AddNetwork(ByVal NorVal As Double, ByVal InvFal As Double, ByVal ParamArray EasArr() As Double) As List(Of String)
        Dim StrRef As New List(Of BlockReference), PipMln As New List(Of Mline)
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            For Each StrX In EasArr
                StrRef.Add(TorneTix.ComPipes.AddStructure2D(New TorneTix.NetStructure With {.StrNam = "MH" & (StrRef.Count + 7), .RimLoc = New Point2d(StrX, NorVal), .StrDia = 1.2, .TypNam = "Cylinder", .RimElv = 100, .SmpElv = 90}))
            Next
            For PipIdx = 0 To EasArr.Length - 2
                PipMln.Add(TorneTix.ComPipes.AddPipe2D(New TorneTix.NetPipe With {.PipNam = "P" & PipIdx, .PipSiz = 0.6, .PipThk = 0.1, .TypNam = "Cylinder",
                    .BegPnt = New Point2d(EasArr(PipIdx), NorVal), .EndPnt = New Point2d(EasArr(PipIdx + 1), NorVal), .BegInv = 96 - PipIdx * InvFal, .EndInv = 96 - (PipIdx + 1) * InvFal, .BegOid = StrRef(PipIdx).ObjectId, .EndOid = StrRef(PipIdx + 1).ObjectId}))
            Next
            Trn.Commit()
        End Using
        Return StrRef.Select(Function(r) r.Handle.ToString()).Concat(PipMln.Select(Function(m) m.Handle.ToString())).ToList()
    End Function

    ' A grid's column of cell texts (placeholder row left out).
    Friend Function GrdCol(ByVal WrkGrd As Windows.Forms.DataGridView, ByVal ColIdx As Object) As String()
        Return WrkGrd.Rows.Cast(Of Windows.Forms.DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(ColIdx).Value)).ToArray
    End Function

End Module
