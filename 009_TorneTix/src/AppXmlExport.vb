Imports System.IO
Imports System.Xml
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Dialog that exports the drawing's survey points and alignments to a LandXML file, the
''' counterpart of AppXmlImport: points as CgPoints (northing easting elevation), alignments as
''' CoordGeom lines and curves. The choices are saved to the registry on close.
''' </summary>
Public Class AppXmlExport

    ''' <summary>
    ''' Registry key for the saved dialog choices, also used as the help topic key.
    ''' </summary>
    Private ObjKey As String = "DwgXmlExp"

    Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
        ' Both checks exit before XmlWriter.Create runs, so a rejected export creates no file.
        If Not SupExtStrings.IsValid(FilNam.Text) Then
            MsgBox("No Output File Designated", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        If Not (PntTog.Checked Or AliTog.Checked) Then
            MsgBox("Nothing To Export", MsgBoxStyle.Exclamation, Me.Text) : Exit Sub
        End If
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Exporting LandXML File ... ", False)
        Dim PntCnt As Integer = 0, AliCnt As Integer = 0
        ' UTF8Encoding(False) writes no byte order mark; Indent puts each element on its own line.
        Dim XmlSet As New XmlWriterSettings With {.Indent = True, .Encoding = New System.Text.UTF8Encoding(False)}
        ' Points, alignments and polylines are all read inside this transaction; the writer's
        ' Using closes the file before the commit.
        Using _tr As Transaction = SupExtDatabase.ActDbs().TransactionManager.StartTransaction()
            Using XmlOut As XmlWriter = XmlWriter.Create(FilNam.Text, XmlSet)
                Dim LxNs As String = "http://www.landxml.org/schema/LandXML-1.2"
                ' Every element is written with the same LxNs namespace, so the writer declares it
                ' once on the root and the children inherit it.
                XmlOut.WriteStartElement("LandXML", LxNs)
                XmlOut.WriteAttributeString("version", "1.2")
                XmlOut.WriteAttributeString("date", Now.ToString("yyyy-MM-dd"))
                XmlOut.WriteAttributeString("time", Now.ToString("HH:mm:ss"))
                '---units: feet and US survey feet are Imperial, all else Metric meters
                Dim DwgUni As Integer = CInt(SupExtDatabase.ActDbs().Insunits)
                XmlOut.WriteStartElement("Units", LxNs)
                Select Case DwgUni
                    Case 2 : XmlOut.WriteStartElement("Imperial", LxNs) : XmlOut.WriteAttributeString("linearUnit", "foot")
                    Case 21 : XmlOut.WriteStartElement("Imperial", LxNs) : XmlOut.WriteAttributeString("linearUnit", "USSurveyFoot")
                    Case Else : XmlOut.WriteStartElement("Metric", LxNs) : XmlOut.WriteAttributeString("linearUnit", "meter")
                End Select
                ' The first end closes the unit element opened by the chosen case, the second
                ' closes Units.
                XmlOut.WriteEndElement()
                XmlOut.WriteEndElement()
                '---points
                If PntTog.Checked Then
                    Dim PntLst As List(Of SurveyPoint) = Points.GetAll()
                    ' No CgPoints element is written when the drawing has no points, and PntCnt
                    ' counts only points written.
                    If PntLst.Count > 0 Then
                        XmlOut.WriteStartElement("CgPoints", LxNs)
                        XmlOut.WriteAttributeString("name", "All")
                        For Each SvyPnt As SurveyPoint In PntLst
                            XmlOut.WriteStartElement("CgPoint", LxNs)
                            XmlOut.WriteAttributeString("name", SvyPnt.Point)
                            ' The code attribute is left out when the description is empty rather
                            ' than written blank.
                            If SupExtStrings.IsValid(SvyPnt.RawDescription) Then XmlOut.WriteAttributeString("code", SvyPnt.RawDescription)
                            XmlOut.WriteString(XmlNum(SvyPnt.Northing) & " " & XmlNum(SvyPnt.Easting) & " " & XmlNum(SvyPnt.Elevation))
                            XmlOut.WriteEndElement()
                            PntCnt += 1
                        Next
                        XmlOut.WriteEndElement()
                    End If
                End If
                '---alignments
                If AliTog.Checked Then
                    Dim AliNms As List(Of String) = Alignments.GetList
                    If AliNms.Count > 0 Then
                        XmlOut.WriteStartElement("Alignments", LxNs)
                        For Each AliNam As String In AliNms
                            Dim AliInf As Alignments.AlignInfo = Alignments.GetInfo(AliNam)
                            ' An alignment without a valid horizontal object is skipped and not
                            ' counted; the Alignments element is still written if all are skipped.
                            If Not AliInf.HorOid.IsValid Then Continue For
                            WriteAlignment(XmlOut, LxNs, AliInf)
                            AliCnt += 1
                        Next
                        XmlOut.WriteEndElement()
                    End If
                End If
                ' Closes the LandXML root; disposing the writer then flushes everything to the
                ' file.
                XmlOut.WriteEndElement()
            End Using
            _tr.Commit()
        End Using
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Exporting LandXML File ... (" & PntCnt.ToString & ") Points, (" & AliCnt.ToString & ") Alignments", True)
        ' FormClosing here saves the toggles whatever the result, so OK only reports success to
        ' the caller.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' One Alignment element: each polyline edge a Line, or a Curve with its center, radius and
    ''' turning sense (ccw for a positive bulge).
    ''' </summary>
    Private Sub WriteAlignment(XmlOut As XmlWriter, LxNs As String, AliInf As Alignments.AlignInfo)
        ' The horizontal object is read as a Polyline through an implicit cast of the opened
        ' object.
        Dim AliPol As Polyline = AliInf.HorOid.GetObject(OpenMode.ForRead)
        XmlOut.WriteStartElement("Alignment", LxNs)
        XmlOut.WriteAttributeString("name", AliInf.AliNam)
        ' If() turns a missing description into an empty attribute.
        XmlOut.WriteAttributeString("desc", If(AliInf.AliDes, ""))
        XmlOut.WriteAttributeString("staStart", XmlNum(AliInf.BegSta))
        XmlOut.WriteAttributeString("length", XmlNum(AliPol.Length))
        XmlOut.WriteStartElement("CoordGeom", LxNs)
        ' Segment i runs from vertex i to i+1 and uses the bulge stored on vertex i, giving
        ' NumberOfVertices - 1 segments.
        For SegIdx As Integer = 0 To AliPol.NumberOfVertices - 2
            Dim BegPnt As Point3d = AliPol.GetPoint3dAt(SegIdx)
            Dim EndPnt As Point3d = AliPol.GetPoint3dAt(SegIdx + 1)
            Dim SegBlg As Double = AliPol.GetBulgeAt(SegIdx)
            ' A zero bulge is straight; the Line element gets its Start and End after End If.
            If SegBlg = 0 Then
                XmlOut.WriteStartElement("Line", LxNs)
            Else
                ' The center lies on the chord's normal, R cos(half angle) from its middle: to
                ' the left for a counterclockwise arc.
                Dim ChdLen As Double = SupGenMath.Distance(BegPnt, EndPnt)
                ' The bulge is the tangent of a quarter of the included angle, so bulge 1 gives π,
                ' a half circle.
                Dim ArcAng As Double = 4.0 * Math.Atan(Math.Abs(SegBlg))
                ' Example: chord 10 with bulge 0.4142 (angle 90 degrees) gives radius 10 / (2 sin
                ' 45°) = 7.0711.
                Dim ArcRad As Double = ChdLen / (2.0 * Math.Sin(ArcAng / 2.0))
                Dim SegAzi As Double = SupGenMath.Azimuth(BegPnt, EndPnt)
                Dim MidPnt As Point3d = SupGenMath.PntPolar(BegPnt, SegAzi, ChdLen / 2.0)
                ' Math.Sign moves the center to the other side for a negative bulge; in the
                ' example it lies 7.0711 cos 45° = 5 from the chord middle, and for a half circle
                ' it is the middle itself.
                Dim CenPnt As Point3d = SupGenMath.PntPolar(MidPnt, SegAzi - 90.0, Math.Sign(SegBlg) * ArcRad * Math.Cos(ArcAng / 2.0))
                XmlOut.WriteStartElement("Curve", LxNs)
                XmlOut.WriteAttributeString("rot", IIf(SegBlg > 0, "ccw", "cw"))
                XmlOut.WriteAttributeString("radius", XmlNum(ArcRad))
                ' Arc length is radius times the angle in radians: 7.0711 × 1.5708 = 11.107.
                XmlOut.WriteAttributeString("length", XmlNum(ArcRad * ArcAng))
                ' Coordinates go northing then easting, Y before X, the same order as the
                ' CgPoints.
                XmlOut.WriteElementString("Start", LxNs, XmlNum(BegPnt.Y) & " " & XmlNum(BegPnt.X))
                XmlOut.WriteElementString("Center", LxNs, XmlNum(CenPnt.Y) & " " & XmlNum(CenPnt.X))
                XmlOut.WriteElementString("End", LxNs, XmlNum(EndPnt.Y) & " " & XmlNum(EndPnt.X))
                XmlOut.WriteEndElement()
                ' The Curve element is complete, so Continue skips the Start and End written for
                ' Line.
                Continue For
            End If
            XmlOut.WriteElementString("Start", LxNs, XmlNum(BegPnt.Y) & " " & XmlNum(BegPnt.X))
            XmlOut.WriteElementString("End", LxNs, XmlNum(EndPnt.Y) & " " & XmlNum(EndPnt.X))
            XmlOut.WriteEndElement()
        Next
        ' Closes CoordGeom, then the Alignment itself.
        XmlOut.WriteEndElement()
        XmlOut.WriteEndElement()
    End Sub

    Private Shared Function XmlNum(NumVal As Double) As String
        ' At least one and at most seven decimals, always with a period: 12 gives "12.0" and
        ' 1.23456789 gives "1.2345679".
        Return NumVal.ToString("0.0######", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub FilSel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilSel.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = "LandXml Files (*.xml)|*.xml"
            sfd.Title = "Specify Output File"
            ' A cancelled dialog leaves the current file name.
            If sfd.ShowDialog() = DialogResult.OK Then FilNam.Text = sfd.FileName
        End Using
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' The toggles are saved on every close, cancelled or not.
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntTog", Me.PntTog.Checked)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "AliTog", Me.AliTog.Checked)
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt()) Then SupExtControls.SetDark(Me)
        ' Both toggles default to on when nothing has been stored.
        Me.PntTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntTog", True)
        Me.AliTog.Checked = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "AliTog", True)
        ' A saved drawing gives the default file name: drawing.dwg gives drawing.xml.
        If SupExtEditor.Titled(SupExtEditor.ActEdt()) Then
            Me.FilNam.Text = Path.ChangeExtension(SupExtEditor.FullName(SupExtEditor.ActEdt()), ".xml")
        End If
        ' KeyPreview lets the form catch Escape whatever control has focus.
        Me.KeyPreview = True
        ' With Accept focused, pressing Enter starts the export straight away.
        Accept.Focus()
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt(), ObjKey)
    End Sub

End Class
