Imports System.Windows.Forms
Imports Xunit
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Dialogs whose designer loads an image list (ImgLst/BtnImg.ImageStream) from the form's resources.</summary>
Public Class ImageListTests

    ' The licence box is answered by a timer in its own message loop: the code typed, then OK.
    <Fact>
    Public Sub AppAbout_LicenceCodeStoredButNoModuleTicked()
        ' Replacing the four dashes with zeros gives 24 characters (20 letters plus 4 zeros), so
        ' the Substring keeps the whole code, and the registry check below compares against
        ' exactly this value.
        Dim LicCod As String = "ABCD-EFGH-IJKL-MNOP-QRST".Replace("-", "0")
        LicCod = LicCod.Substring(0, 24)
        ' The dialog and the timer are disposed together when the Using ends. The 200 ms interval
        ' lets the timer fire while ModLic's modal input box runs its own message loop.
        Using Dlg As New TorneTix.AppAbout, AnsTmr As New Timer With {.Interval = 200}
            Dlg.Show()
            ' Every modal form other than the about dialog is treated as the input box. Its first
            ' text box gets the code and its accept button closes it, which lets ModLic's click
            ' return.
            AddHandler AnsTmr.Tick, Sub()
                                        ' ToList takes a snapshot first, because closing a form
                                        ' inside the loop would otherwise change OpenForms while
                                        ' it is being enumerated.
                                        For Each InpFrm In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Dlg AndAlso f.Modal).ToList()
                                            InpFrm.Controls.OfType(Of TextBox).First().Text = LicCod
                                            InpFrm.AcceptButton.PerformClick()
                                        Next
                                    End Sub
            ' The timer has to start before the click, because PerformClick does not return until
            ' the modal box is closed.
            AnsTmr.Start()
            Dlg.ModLic.PerformClick()
            ' Stopped as soon as the box is answered, so no tick touches any form opened later in
            ' this test.
            AnsTmr.Stop()
            ' The code is read back from the current user's registry key, which proves ModLic
            ' stored it. If the key is absent, OpenSubKey returns Nothing and the GetValue call
            ' throws.
            Assert.Equal(LicCod, Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneTix\License").GetValue("Code"))
            ' The module list has seven entries, and storing the code leaves every one of them
            ' unticked.
            Assert.Equal(7, Dlg.ModLst.Items.Count)
            Assert.Equal(0, Dlg.ModLst.CheckedItems.Count)
            Dlg.Accept.PerformClick()
        End Using
    End Sub

    ''' <summary>
    ''' Group ILTTRF holds A (27000, 0, 10) and B (27010, 5, 20), and T (27100, 100, 15) is the
    ''' target. The shift is T minus A, which is (100, 100, 5), so B has to end at (27110, 105, 25).
    ''' </summary>
    <Fact>
    Public Sub PntEditTransform_TranslateMovesGroupByReferenceToTarget()
        AddPnts("ILTTRF", New Object() {"ILTTRA", 27000.0, 0.0, 10.0, "A"}, New Object() {"ILTTRB", 27010.0, 5.0, 20.0, "B"})
        ' The target is added with an empty group name, so the group being moved holds only A and
        ' B. This matches the two result rows expected below.
        AddPnts("", New Object() {"ILTTRT", 27100.0, 100.0, 15.0, "T"})
        Using Dlg As New TorneTix.PntEditTransform
            Dlg.Show()
            ' AdjElv is ticked, which makes the elevation check of 25 (20 + 5) part of what the
            ' test expects.
            Dlg.GrpLst.Text = "ILTTRF" : Dlg.TrnOpt.Checked = True : Dlg.AdjElv.Checked = True
            Dlg.TrnRef.Text = "ILTTRA" : Dlg.TrnTar.Text = "ILTTRT"
            ' TrnPrc fills ResGrd with one row per group point. The stored points are read back
            ' only after Accept has been clicked.
            Dlg.TrnPrc.PerformClick()
            Assert.Equal(2, Dlg.ResGrd.RowCount)
            Dlg.Accept.PerformClick()
        End Using
        ' Single fails if the point name is missing or appears more than once.
        Dim MovPnt = TorneTix.Points.GetAll().Single(Function(p) p.Point = "ILTTRB")
        ' The precision argument of 6 compares to six decimal places, which absorbs floating-point
        ' error from the transform.
        Assert.Equal(27110.0, MovPnt.Easting, 6)
        Assert.Equal(105.0, MovPnt.Northing, 6)
        Assert.Equal(25.0, MovPnt.Elevation, 6)
    End Sub

    ' A geographic point on the zone's central meridian, on the equator; a latitude that is not a number is passed over.
    <Fact>
    Public Sub PrjCoordEntry_LatLongOnCentralMeridianGivesFalseEasting()
        Using Dlg As New TorneTix.PrjCoordEntry
            Dlg.Show()
            ' Entry3 sets the entry method for LL84. Here EntOne takes the latitude and EntTwo
            ' takes the longitude.
            Dlg.SrcTxt.Text = "LL84" : Dlg.Entry3.PerformClick()
            Dlg.TarTxt.Text = "UTM84-33N"
            ' Longitude 15 is the central meridian of UTM zone 33 and latitude 0 is the equator.
            ' The expected northing is therefore 0 and the easting is the 500000 false easting.
            Dlg.EntOne.Text = "0" : Dlg.EntTwo.Text = "15"
            Dlg.PrcEnt.PerformClick()
            ' The newest result is the last grid row. Cells 4 and 5 hold its projected northing
            ' and easting, formatted to four decimals.
            Dim ResRow = Dlg.ResGrd.Rows(Dlg.ResGrd.Rows.Count - 1)
            Assert.Equal("0.0000", ResRow.Cells(4).Value)
            Assert.Equal("500000.0000", ResRow.Cells(5).Value)
            ' A box that is not a number adds no row.
            Dlg.EntOne.Text = "abc"
            Dlg.PrcEnt.PerformClick()
            ' The last row index is unchanged, so the non-numeric latitude was skipped without
            ' adding a row.
            Assert.Equal(ResRow.Index, Dlg.ResGrd.Rows.Count - 1)
            Dlg.Cancel.PerformClick()
        End Using
    End Sub

    ' Method 6 (longitude, latitude in DMS): a picked point fills the boxes longitude first.
    <Fact>
    Public Sub PrjCoordEntry_PickedPointWithLongLatDmsMethodIsProjected()
        Using Dlg As New TorneTix.PrjCoordEntry
            Dlg.Show()
            ' Entry6 selects longitude-then-latitude DMS entry, so the order of the picked x and y
            ' matters.
            Dlg.SrcTxt.Text = "LL84" : Dlg.Entry6.PerformClick()
            Dlg.TarTxt.Text = "UTM84-33N"
            ' The boxes are emptied so that only the picked point can supply the values.
            Dlg.EntOne.Text = "" : Dlg.EntTwo.Text = ""
            Dim RowCnt As Integer = Dlg.ResGrd.Rows.Count
            ' The pick is fed through standard input as x,y, where x is longitude 15.5 and y is
            ' latitude 0.25.
            Console.SetIn(New IO.StringReader("15.5,0.25" & vbLf))
            Dlg.PikPnt.PerformClick()
            Assert.Equal(RowCnt + 1, Dlg.ResGrd.Rows.Count)
            ' Cells 1 and 2 hold latitude and then longitude. Read as DDD.MMSS, 15.5 would become
            ' 15°50', which is about 15.8333.
            With Dlg.ResGrd.Rows(Dlg.ResGrd.Rows.Count - 1)
                ' The picked decimal degrees stay as picked (not read as DDD.MMSS).
                Assert.Equal({"0.2500", "15.5000"}, {.Cells(1).Value, .Cells(2).Value})
            End With
            Dlg.Cancel.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub DrwMapGrid_PickedWindowGivesOneGridBlockLabelledByEasting()
        Dim NewRef As List(Of BlockReference) = Nothing
        Using Dlg As New TorneTix.DrwMapGrid
            Dlg.Show()
            ' Two picks give the window: lower-left (21000,0) and upper-right (21200,100).
            Console.SetIn(New IO.StringReader("21000,0" & vbLf & "21200,100" & vbLf))
            Dlg.CrdPik.PerformClick()
            ' HghEas echoes the upper corner's easting to two decimals.
            Assert.Equal("21200.00", Dlg.HghEas.Text)
            ' An interval of 100 across easting 21000–21200 gives labels at 21000, 21100 and
            ' 21200. Zero decimals and the " E" suffix produce text such as "21000 E".
            Dlg.HorInt.Text = "100" : Dlg.VerInt.Text = "50" : Dlg.NumDec.Text = "0" : Dlg.HorPre.Text = "" : Dlg.HorSuf.Text = " E"
            Dlg.IntLin.Checked = True : Dlg.LabBot.Checked = True
            ' Only the bottom labels stay on, so every MText in the block is one of the three
            ' easting labels.
            For Each ChkBox In {Dlg.LabTop, Dlg.LabLft, Dlg.LabRgt, Dlg.TicTop, Dlg.TicBot, Dlg.TicLft, Dlg.TicRgt}
                ChkBox.Checked = False
            Next
            ' NewRef receives only the block references that Accept creates.
            NewRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick())
        End Using
        ' The grid is expected as exactly one block reference, inserted at the window's lower-left
        ' corner.
        Dim GrdRef = NewRef.Single()
        Assert.Equal(21000.0, GrdRef.Position.X, 6) : Assert.Equal(0.0, GrdRef.Position.Y, 6)
        ' A transaction is needed to open the block definition and its entities for reading.
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = GrdRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            Dim EntLst = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).ToList()
            ' Sorting makes the comparison independent of the order in which the entities are
            ' stored in the block.
            Assert.Equal({"21000 E", "21100 E", "21200 E"}, EntLst.OfType(Of MText).Select(Function(m) m.Contents).OrderBy(Function(s) s))
            ' The line count fixes the number of lines IntLin draws for a 200 by 100 window at
            ' intervals of 100 and 50.
            Assert.Equal(6, EntLst.OfType(Of Line).Count)
        End Using
        ' Tics mode with the top tic option off: the border has its left, bottom and right sides only.
        Using Dlg As New TorneTix.DrwMapGrid
            Dlg.Show()
            ' This time the corners are typed into the boxes instead of picked.
            Dlg.LowEas.Text = "21000" : Dlg.LowNor.Text = "0" : Dlg.HghEas.Text = "21200" : Dlg.HghNor.Text = "100"
            ' TicSiz 10 matters to the check below, which keeps only lines longer than 10 so that
            ' the tic marks drop out.
            Dlg.HorInt.Text = "100" : Dlg.VerInt.Text = "50" : Dlg.TicSiz.Text = "10" : Dlg.IntTic.Checked = True
            Dlg.TicBot.Checked = True : Dlg.TicLft.Checked = True : Dlg.TicRgt.Checked = True : Dlg.TicTop.Checked = False
            GrdRef = Added(Of BlockReference)(Sub() Dlg.Accept.PerformClick()).Single()
        End Using
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkRec As BlockTableRecord = GrdRef.BlockTableRecord.GetObject(OpenMode.ForRead)
            ' Lines of length 10 or less are excluded, which leaves the border sides.
            Dim BrdLin = BlkRec.Cast(Of ObjectId).Select(Function(i) i.GetObject(OpenMode.ForRead)).OfType(Of Line).Where(Function(l) l.Length > 10)
            ' Midpoints are in block units: left side (0,50), bottom (100,0), right side (200,50).
            ' A top side would add (100,100).
            Assert.Equal({"0,50", "100,0", "200,50"}, BrdLin.Select(Function(l) ((l.StartPoint.X + l.EndPoint.X) / 2) & "," & ((l.StartPoint.Y + l.EndPoint.Y) / 2)).OrderBy(Function(t) t))
        End Using
    End Sub

    ' PrjGpsTrk's palette, built as the command builds it; guidance shows direction and distance to the target.
    ' (The GPS receiver itself is not reachable here: Mono's serial port refuses pseudo-terminals.)
    <Fact>
    Public Sub PrjGpsTrack_GuidanceShowsDistanceToTarget()
        ' A fresh GUID keeps this palette set distinct from any other created during the run.
        TorneTix.AppCommand.GpsTrk = New Bricscad.Windows.PaletteSet("PrjGpsTrk", Guid.NewGuid())
        Dim GpsPan As New TorneTix.PrjGpsTrack
        TorneTix.AppCommand.GpsTrk.Add("PrjGpsTrk", GpsPan)
        TorneTix.AppCommand.GpsTrk.Visible = True
        ' From (100,100) to (130,140) the offsets are 30 east and 40 north, so the distance is 50.
        ' The azimuth from north is atan(30/40), about 36.87°, which is where the "36" comes from.
        GpsPan.DirDistUpdate(New Point3d(100, 100, 0), New Point3d(130, 140, 0), Point3d.Origin, False)
        Assert.Equal("50.0", GpsPan.Controls.Find("DisLab", True).Single().Text)
        Assert.Contains("36", GpsPan.Controls.Find("DirLab", True).Single().Text)
        TorneTix.AppCommand.GpsTrk.Visible = False
    End Sub

End Class
