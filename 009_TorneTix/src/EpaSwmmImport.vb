Imports DS = Teigha.DatabaseServices
Imports G3 = Teigha.GraphicsInterface
Imports GE = Teigha.Geometry
Imports PE = Teigha.PlottingServices
Imports RT = Teigha.Runtime

Imports BG = System.ComponentModel.BackgroundWorker
Imports IO = System.IO
Imports SR = System.Reflection
Imports SW = System.Windows
Imports SY = System

''' <summary>
''' Imports a model file into tables and name-keyed point lists, then draws them on their own
''' layers.
''' </summary>
Public Class EpaSwmmImport

   ''' <summary>
   ''' One table per section in the type list, named without brackets.
   ''' </summary>
   Private DatSet As New Data.DataSet
   ''' <summary>
   ''' Conduit name to its from and to node names.
   ''' </summary>
   Private ConDic As New Dictionary(Of String, SupExtStrings.StringPair)
   Private CrdDic As New Dictionary(Of String, GE.Point3d)
   ''' <summary>
   ''' Subcatchment name to the node named in its third column.
   ''' </summary>
   Private DasDic As New Dictionary(Of String, String)
   Private SymDic As New Dictionary(Of String, GE.Point3d)
   ''' <summary>
   ''' Subcatchment name to outline points, in file order.
   ''' </summary>
   Private GonDic As New Dictionary(Of String, List(Of GE.Point3d))
   ''' <summary>
   ''' Conduit name to bend points, in file order.
   ''' </summary>
   Private VtxDic As New Dictionary(Of String, List(Of GE.Point3d))
   ''' <summary>
   ''' Used as the registry key and as the help topic.
   ''' </summary>
   Private ObjKey As String = "EpaSwmImp"

   ''' <summary>
   ''' Draws outlines and labels, node markers, conduits and symbols in one transaction. Nothing is
   ''' kept if an exception is raised before the commit.
   ''' </summary>
   Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

      ' Reference the database and start a transaction...

      Using Tr As DS.Transaction = ActDbs.TransactionManager.StartTransaction

         ' Get the model space block...

         Dim MsId As DS.BlockTableRecord = ModelSpace(ActDbs, DS.OpenMode.ForWrite)

         ' Add and/or get linetype and layer id references...

         Dim DasLty As DS.ObjectId = LtypeAdd(ActDbs, "DASHED")

         ' Generate any subcatchment polygons as lightweight polylines and any associated labels...

         If GonDic.Count > 0 Then

            ' Convert the text height...

            Dim TxtHgt As Double = ToDouble(CatSiz.Text)

            ' Add and/or get the polygon layer...

            Dim PgnLay As DS.ObjectId = LayerAdd(ActDbs, "Polygons", 7)

            ' Extract coordinates from the polygons...

            For Each Gon As KeyValuePair(Of String, List(Of GE.Point3d)) In GonDic

               Dim LwPgn As DS.Polyline = AddLwPolyline(MsId, Gon.Value, Nothing)

               LwPgn.LayerId = PgnLay
               ' Closing the outline replaces the repeated first vertex that was dropped during
               ' reading.
               LwPgn.Closed = True

               ' Establish the label text template...

               Dim LabTxt As String = LabTpl.Text
               Dim DasPnt As GE.Point3d = New GE.Point3d

               LabTxt = LabTxt.Replace("<Name>", Gon.Key)

               If DatSet.Tables.Contains("SUBCATCHMENTS") Then

                  ' Open the subcatchment table...

                  Dim DatTbl As Data.DataTable = DatSet.Tables("SUBCATCHMENTS")

                  ' Identify row for this polygon name...

                  Dim DatRow As Data.DataRow() = DatTbl.Select("Name = '" & Gon.Key.Replace("'", "''") & "'")

                  ' Fields are filled and the drain link drawn only when exactly one row matches.
                  ' A missing or repeated name leaves the template's field placeholders as typed.
                  If DatRow.Length = 1 Then

                     ' Iterate the columns to identify fields...

                     For Each DatCol As Data.DataColumn In DatTbl.Columns

                        ' Replace field value...

                        Dim FldNam As String = DatCol.ColumnName

                        ' The name was substituted earlier from the polygon key. This column is
                        ' used only to look up the drain node.
                        If Not FldNam.Equals("Name") Then

                           If Not IsDBNull(DatRow(0).Item(FldNam)) Then

                              Dim FldStr As String = CStr(DatRow(0).Item(FldNam))

                              LabTxt = LabTxt.Replace("<" & FldNam & ">", FldStr)

                           End If

                        Else

                           ' Check for a valid drain for this subcatchment...

                           Dim DasNam As String = CStr(DatRow(0).Item(0))

                           ' The link is drawn only when the drain node is listed and also has
                           ' coordinates.
                           If DasDic.ContainsKey(DasNam) AndAlso CrdDic.ContainsKey(DasDic(DasNam)) Then

                              DasPnt = CrdDic(DasDic(DasNam))

                           End If

                        End If

                     Next

                  End If

               End If

               ' Compute the polygon centroid...

               Dim PgcPnt As GE.Point3d = Centroid(Gon.Value, SupExtPoint3d.CentroidMethod.AlwaysInside)

               ' If there is a valid drain node point add a connector...

               If SupExtPoint3d.IsValid(DasPnt) Then

                  Dim DasPts As New List(Of GE.Point3d)(2)

                  DasPts.Add(PgcPnt)
                  DasPts.Add(DasPnt)

                  Dim DasPln As DS.Polyline = AddLwPolyline(MsId, DasPts, Nothing)

                  DasPln.LayerId = PgnLay
                  DasPln.LinetypeId = DasLty

                  Dim SymPln As New DS.Polyline

                  SymPln.SetDatabaseDefaults()

                  ' Two vertices with bulge 1 on a closed polyline form two half circles, drawn as
                  ' a ring. With a height of 50 the centre line is 10 across, the width is 5, and
                  ' the ring measures 15 outside and 5 inside.
                  SymPln.AddVertexAt(0, New GE.Point2d(PgcPnt.X - TxtHgt * 0.1, PgcPnt.Y), 1, TxtHgt * 0.1, TxtHgt * 0.1)
                  SymPln.AddVertexAt(1, New GE.Point2d(PgcPnt.X + TxtHgt * 0.1, PgcPnt.Y), 1, TxtHgt * 0.1, TxtHgt * 0.1)

                  SymPln.Closed = True
                  SymPln.LayerId = PgnLay

                  MsId.AppendEntity(SymPln)
                  Tr.AddNewlyCreatedDBObject(SymPln, True)

               End If

               ' Add the label...

               Dim MtxId As DS.ObjectId = AddMtext(MsId, PgcPnt, 0, AliLst.SelectedIndex + 1, LabTxt)

               CType(MtxId.GetObject(DS.OpenMode.ForWrite), DS.MText).TextHeight = TxtHgt

            Next

         End If

         ' Generate the coordinate layer...

         If CrdDic.Count > 0 Then

            Dim CrdLay As DS.ObjectId = LayerAdd(ActDbs, "EPA-SWMM-COORDINATES", 8)

            For Each CrdPnt As KeyValuePair(Of String, GE.Point3d) In CrdDic

               ' Generate the coordinate marker...

               Dim CrdMrk As DS.ObjectId = GeoMarker.Add(New GeoMarker.MarkerData With {
                                                         .InsPnt = CrdPnt.Value,
                                                         .TxtStr = CrdPnt.Key,
                                                         .NotStr = ""})

               ' Assign the layer id...

               CType(CrdMrk.GetObject(DS.OpenMode.ForWrite), DS.Entity).LayerId = CrdLay

            Next

         End If

         ' Generate the conduit layer...

         If ConDic.Count > 0 AndAlso CrdDic.Count > 0 Then

            ' Convert the text height...

            Dim TxtHgt As Double = ToDouble(ConSiz.Text)

            ' Add and/or get the conduit layer...

            Dim ConLay As DS.ObjectId = LayerAdd(ActDbs, "EPA-SWMM-CONDUITS", 8)

            ' Compute a height text reference from the current style...

            Dim RefId As DS.ObjectId = ActDbs.Textstyle
            Dim RefTsr As DS.TextStyleTableRecord = RefId.GetObject(DS.OpenMode.ForRead)

            ' Generate the conduits...

            For Each Con As KeyValuePair(Of String, SupExtStrings.StringPair) In ConDic

               ' Generate the conduit...

               Dim ConIds As New List(Of DS.ObjectId)
               ' Every conduit end node must appear among the coordinates, since both ends are
               ' looked up by key.
               Dim ConPts As New List(Of GE.Point3d)

               ' Set the start point...

               ConPts.Add(CrdDic(Con.Value.Item1))

               ' Check for any vertices...

               If VtxDic.ContainsKey(Con.Key) Then

                  ' Bends are added in file order between the two end nodes.
                  For Each VtxPnt As GE.Point3d In VtxDic(Con.Key)
                     ConPts.Add(VtxPnt)
                  Next

               End If

               ' Set the end point...

               ConPts.Add(CrdDic(Con.Value.Item2))

               ' Add the conduit and assign a layer...

               Dim ConPln As DS.Polyline = AddLwPolyline(MsId, ConPts, Nothing)

               ConPln.LayerId = ConLay
               ConIds.Add(ConPln.ObjectId)

               ' Set the conduit name...

               Dim ConSta As GE.Point3d = HalfWayTo(ConPln.StartPoint, ConPln.EndPoint)
               ' Position and angle come from the straight line between the end points, not from
               ' any bend.
               Dim ConAng As Double = AngleMath(ConPln.StartPoint, ConPln.EndPoint)

               ' Turns the tag half a turn when the pipe runs right to left, so the text never
               ' reads upside down. For example, an angle of 135 degrees becomes 315 degrees.
               If ConAng > Math.PI / 2 AndAlso ConAng <= Math.PI * 1.5 Then ConAng += Math.PI

               Dim ConNam As DS.ObjectId = AddMtext(MsId, ConSta, ConAng, DS.AttachmentPoint.MiddleCenter, Con.Key)
               Dim ConMtx As DS.MText = ConNam.GetObject(DS.OpenMode.ForWrite)

               ConMtx.TextHeight = TxtHgt
               ConMtx.BackgroundFill = True
               ' The background mask hides the pipe under the tag. The 1.1 factor leaves a small
               ' margin around the text.
               ConMtx.BackgroundScaleFactor = 1.1
               ConMtx.UseBackgroundColor = True

               ConMtx.LayerId = ConLay
               ' Name tags follow the annotative setting of the current text style.
               ConMtx.Annotative = RefTsr.Annotative

               ConIds.Add(ConMtx.ObjectId)

               ' Add it to a group...

               AddObjectIds(GroupAddAnon(""), ConIds.ToArray)

            Next

         End If

         ' Generate any symbols...

         If SymDic.Count > 0 Then

            Dim SymLay As DS.ObjectId = LayerAdd(ActDbs, "EPA-SWMM-SYMBOLS", 8)

            For Each SymPnt As KeyValuePair(Of String, GE.Point3d) In SymDic

               ' Generate the symbol marker...

               Dim SymMrk As DS.ObjectId = GeoMarker.Add(New GeoMarker.MarkerData With {
                                                         .InsPnt = SymPnt.Value,
                                                         .TxtStr = SymPnt.Key,
                                                         .NotStr = ""})

               ' Assign the layer id...

               CType(SymMrk.GetObject(DS.OpenMode.ForWrite), DS.Entity).LayerId = SymLay

            Next

         End If

         ' Commit the transaction...

         Tr.Commit()

      End Using

      ' Close the dialog...

      Close()

   End Sub

   Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

      Close()

   End Sub

   Private Sub FilSel_Click(sender As Object, e As EventArgs) Handles FilSel.Click

      ' Set up a file open dialog...

      Using OpnDlg As New OpenFileDialog

         ' Set the file name and path...

         OpnDlg.Filter = "EPA SWMM Input File (*.inp)|*.inp"
         OpnDlg.Title = "Select Input File"

         ' If a good file name was selected, proceed with assignment...

         If OpnDlg.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' Reset stuff...

            ConDic.Clear()
            CrdDic.Clear()
            DasDic.Clear()
            SymDic.Clear()
            GonDic.Clear()
            VtxDic.Clear()

            ' Grid, lists and tables are emptied so a second file replaces the first rather than
            ' merging with it.
            CatGrd.Rows.Clear()
            FldLst.Items.Clear()
            TblLst.Items.Clear()
            CatGrd.Columns.Clear()
            DatSet.Tables.Clear()

            ' Read the file, build the tables and commit the stream reader...

            Dim Dsp As Date = Now()

            Cursor = Windows.Forms.Cursors.WaitCursor

            EchoString(ActEdt, "DS> Doing Reading SWMM Input File ... ", False)

            ' Lets the command line show the message before the read starts.
            DoEvents()

            Using FilStr As New IO.FileStream(OpnDlg.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
               Using StrRdr As New System.IO.StreamReader(FilStr)

                  ' Iterate the file to extract the data blocks...

                  Dim CrdPnt As New GE.Point3d
                  Dim TypKey As String = ""
                  Dim RecStr As String = ""

                  ' Only these sections become tables. Coordinates, polygons, symbols and vertices
                  ' go into the dictionaries instead.
                  Dim TypLst As New List(Of String)({"[CONDUITS]", "[JUNCTIONS]", "[SUBCATCHMENTS]"})

                  While StrRdr.Peek >= 0

                     ' Read the next line and convert any tab separators to spaces...

                     RecStr = StrRdr.ReadLine.Trim.Replace(ControlChars.Tab, " ")

                     ' Check if this is an empty line...

                     If IsInvalid(RecStr) Then

                        ' A blank line ends the current section. Lines after it, until the next
                        ' header, match no section and are ignored.
                        TypKey = ""

                        Continue While

                     End If

                     ' Check for a type header, i.e. [TYPE]

                     If RecStr.StartsWith("[") And RecStr.EndsWith("]") Then

                        ' Set the current type...

                        TypKey = RecStr.ToUpper

                        ' Check it and extract the data...

                        If TypLst.Contains(TypKey) Then

                           ' Read the field list to set up the table fields...

                           Dim HdrLst As New List(Of String)

                           ' Reads header lines until the dashed separator line that starts with
                           ' ";;-". That separator is the last entry in the list. Its dash runs
                           ' give the column widths, so every table section must have one.
                           Do Until RecStr.StartsWith(";;-")

                              RecStr = StrRdr.ReadLine.Trim.Replace(ControlChars.Tab, " ")

                              HdrLst.Add(RecStr.Replace(";;", ""))

                           Loop

                           ' Set up the data columns...

                           Dim DshLst As New List(Of String)(HdrLst(HdrLst.Count - 1).Split(CChar(" ")))
                           Dim TblNam As String = TypKey.Replace("[", "").Replace("]", "")
                           Dim TblDat As Data.DataTable = DatSet.Tables.Add(TblNam)

                           ' Remove the field name header line from the list...

                           HdrLst.RemoveAt(HdrLst.Count - 1)

                           Dim NamSta As Integer = 0
                           Dim NamEnd As Integer = 0

                           For Each DshRun As String In DshLst

                              Dim ColNam As String = ""

                              ' Get the column width...

                              NamEnd = NamSta + DshRun.Length

                              ' Identify the columns...

                              For Each FldRec As String In HdrLst

                                 ' Each slice is the dash-run length plus one, so it takes in the
                                 ' following space. For runs "------ ----", the first column reads
                                 ' characters 0 to 6 and the next starts at 7. Pieces from stacked
                                 ' header lines are joined, so "From" over "Node" gives
                                 ' "FromNode".
                                 If NamEnd < FldRec.Length Then
                                    ColNam &= FldRec.Substring(NamSta, NamEnd - NamSta + 1).Trim
                                 Else
                                    ColNam &= FldRec.Substring(NamSta).Trim
                                 End If

                              Next

                              ' Strip any embedded spaces...

                              ColNam = StripSpaces(ColNam)

                              ' Assign datatype based on column name...

                              Select Case ColNam.ToUpper
                                 ' Only these names hold text. Every other column is typed Double,
                                 ' so its values must be numeric text.
                                 Case "NAME", "FROMNODE", "INLETNODE", "OUTLET", "OUTLETNODE", "TONODE", "RAINGAGE"
                                    TblDat.Columns.Add(ColNam, GetType(System.String))
                                 Case Else
                                    TblDat.Columns.Add(ColNam, GetType(System.Double))
                              End Select

                              ' Add field to the selection combo box if it is a subcatchment field...

                              If TypKey = "[SUBCATCHMENTS]" Then FldLst.Items.Add(ColNam)

                              ' Increment to the start of the next column...

                              NamSta = NamEnd + 1

                           Next

                           ' Read and add the data until the next blank record...

                           Do
                              RecStr = If(StrRdr.ReadLine, "").Trim.Replace(ControlChars.Tab, " ")
                              ' Lines starting with ";" are comments and are skipped.
                              If SupExtStrings.IsValid(RecStr) AndAlso Not RecStr.StartsWith(";") Then

                                 ' Extract the data and substitute a blank string for white spaces and double values for blank double fields...

                                 Dim DatLst As List(Of String) = Trimmed(New List(Of String)(StripDouble(RecStr).Split(CChar(" "))))
                                 Dim TblRow As Data.DataRow = TblDat.Rows.Add()

                                 ' Values fill the columns from the left. A short line leaves the
                                 ' trailing columns as DBNull, and the label step then leaves
                                 ' those placeholders unreplaced.
                                 For DatNdx As Integer = 0 To DatLst.Count - 1
                                    TblRow(DatNdx) = DatLst(DatNdx)
                                 Next

                                 ' Save the conduit node reference if inside the conduit section...

                                 If TypKey = "[CONDUITS]" Then

                                    Dim ConNod As SupExtStrings.StringPair = New SupExtStrings.StringPair

                                    If TblDat.Columns.Contains("FromNode") Then
                                       ConNod.Item1 = CStr(TblRow("FromNode"))
                                    ElseIf TblDat.Columns.Contains("InletNode") Then
                                       ConNod.Item1 = CStr(TblRow("InletNode"))
                                    End If

                                    If TblDat.Columns.Contains("ToNode") Then
                                       ConNod.Item2 = CStr(TblRow("ToNode"))
                                    ElseIf TblDat.Columns.Contains("OutletNode") Then
                                       ConNod.Item2 = CStr(TblRow("OutletNode"))
                                    End If

                                    ' Conduit names must be unique within the section, because Add
                                    ' does not accept a repeated key.
                                    ConDic.Add(DatLst(0), ConNod)

                                    ' Save the subcatchment drainage node reference if inside the subcatchment section...

                                 ElseIf TypKey = "[SUBCATCHMENTS]" Then

                                    ' The third column is taken as the node this subcatchment
                                    ' drains to. The dashed link is drawn to that node's
                                    ' coordinates.
                                    DasDic.Add(CStr(TblRow(0)), CStr(TblRow(2)))

                                 End If

                              End If

                           Loop Until IsInvalid(RecStr)

                           ' Store the type key and table...

                           TblLst.Items.Add(TblNam)

                        End If

                        ' Table sections have already consumed their lines up to the closing blank
                        ' line. Other headers only set TypKey, so the following lines are parsed
                        ' by the branches below.
                        Continue While

                        ' Read the coordinates...

                     ElseIf Not RecStr.StartsWith(";") Then

                        If TypKey = "[COORDINATES]" Then

                           Dim DatLst As List(Of String) = Trimmed(New List(Of String)(StripDouble(RecStr).Split(CChar(" "))))

                           CrdPnt = New GE.Point3d(ToDouble(DatLst(1)), ToDouble(DatLst(2)), 0)

                           ' The first coordinate given for a name is kept, and later repeats are
                           ' ignored.
                           If Not CrdDic.ContainsKey(DatLst(0)) Then CrdDic.Add(DatLst(0), CrdPnt)

                           ' Read the polygon vertices...

                        ElseIf TypKey = "[POLYGONS]" Then

                           Dim DatLst As List(Of String) = Trimmed(New List(Of String)(StripDouble(RecStr).Split(CChar(" "))))

                           CrdPnt = New GE.Point3d(ToDouble(DatLst(1)), ToDouble(DatLst(2)), 0)

                           If Not GonDic.ContainsKey(DatLst(0)) Then GonDic.Add(DatLst(0), New List(Of GE.Point3d))
                           ' A point already in the list is dropped, so a repeated first vertex
                           ' adds no zero-length closing edge. Any other revisited vertex is
                           ' dropped as well.
                           If Not GonDic(DatLst(0)).Contains(CrdPnt) Then GonDic(DatLst(0)).Add(CrdPnt)

                           ' Read the symbols...

                        ElseIf TypKey = "[SYMBOLS]" Then

                           Dim DatLst As List(Of String) = Trimmed(New List(Of String)(StripDouble(RecStr).Split(CChar(" "))))

                           CrdPnt = New GE.Point3d(ToDouble(DatLst(1)), ToDouble(DatLst(2)), 0)

                           ' As with coordinates, the first symbol position for a name wins.
                           If Not SymDic.ContainsKey(DatLst(0)) Then SymDic.Add(DatLst(0), CrdPnt)

                           ' Read the verticies...

                        ElseIf TypKey = "[VERTICES]" Then

                           Dim DatLst As List(Of String) = Trimmed(New List(Of String)(StripDouble(RecStr).Split(CChar(" "))))

                           CrdPnt = New GE.Point3d(ToDouble(DatLst(1)), ToDouble(DatLst(2)), 0)

                           If Not VtxDic.ContainsKey(DatLst(0)) Then VtxDic.Add(DatLst(0), New List(Of GE.Point3d))
                           ' Bends equal to one already stored for the same conduit are dropped,
                           ' in the same way as polygon points.
                           If Not VtxDic(DatLst(0)).Contains(CrdPnt) Then VtxDic(DatLst(0)).Add(CrdPnt)

                        End If

                     End If

                  End While

                  StrRdr.Close()

               End Using

               FilStr.Close()

            End Using

            EchoString(ActEdt, "DS> Reading SWMM Input File ... " & Now.Subtract(Dsp).TotalSeconds.ToString("0.0000 Seconds"), True)

            DoEvents()

            ' Report the filename...

            FilNam.Text = OpnDlg.FileName

            ' Select the subcatchments table...

            TblLst.Text = "SUBCATCHMENTS"

            ' Reset the cursor...

            Cursor = Windows.Forms.Cursors.Default

            ' Enable the accept button...

            Accept.Enabled = True

         End If

      End Using

   End Sub

   Private Sub FldIns_Click(sender As Object, e As EventArgs) Handles FldIns.Click

      ' Copy the selected field to the clipboard with be bracing...

      Dim CopStr As String = "<" & FldLst.Text & ">"

      ' The token goes in wrapped in square brackets. The label step replaces only the
      ' angle-bracketed part, so "[<Area>]" ends up as "[12.5]". This also replaces whatever the
      ' user had on the clipboard.
      My.Computer.Clipboard.SetText("[" & CopStr & "]")

      ' Paste the field name into the text area at the current cursor position...

      LabTpl.Focus()
      ' Inserts at the caret and replaces any selected text.
      LabTpl.Paste()

   End Sub

   Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

      ' Save the form state...

      RegPutValue("MapWorks", ObjKey, "AliOpt", AliLst.SelectedIndex)
      ' Saved as typed. A value that is not a number is read back unchanged next time.
      RegPutValue("MapWorks", ObjKey, "CatSiz", CatSiz.Text)
      RegPutValue("MapWorks", ObjKey, "ConSiz", ConSiz.Text)
      RegPutValue("MapWorks", ObjKey, "LabTpl", LabTpl.Text)

   End Sub

   Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

      ' Check for dark theme and substitute form background color if true...

      If DarkTheme(ActEdt) Then SetDark(Me)

      ' Recover the form state...

      LabTpl.Text = RegGetValue("MapWorks", ObjKey, "LabTpl", "<Name>" & vbCrLf & "<Area>")
      ' The default index 4 is MiddleCenter in the list. Adding 1 gives attachment point 5, and
      ' the list order follows the attachment point values 1 to 9.
      AliLst.SelectedIndex = RegGetValue("MapWorks", ObjKey, "AliOpt", 4)
      CatSiz.Text = RegGetValue("MapWorks", ObjKey, "CatSiz", "50.0")
      ConSiz.Text = RegGetValue("MapWorks", ObjKey, "ConSiz", "20.0")

   End Sub

   Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

      ShowHelp(ActEdt, ObjKey)

   End Sub

   Private Sub TblLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblLst.SelectedIndexChanged

      ' The list entries and the table names both come from the section names, so this lookup
      ' always matches a loaded table.
      FillFromData(CatGrd, DatSet.Tables(TblLst.Text))
      CatGrd.AutoResizeColumns()
      CatGrd.AllowUserToAddRows = False

      TblLbl.Text = ToCase(TblLst.Text, SupExtStrings.CaseMethod.Sentence) & ":"

   End Sub

#Region "Tool Bar Handler"

   Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click

      SendToBrowser(CatGrd)

   End Sub

   Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click

      SendToClipboard(CatGrd)

   End Sub

   Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click

      SendToExcel(CatGrd, False)

   End Sub

   Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click

      SendToFile(CatGrd)

   End Sub

   Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click

      SendToTable(CatGrd)

   End Sub

   Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click

      SendToWord(CatGrd, False)

   End Sub

#End Region

End Class
