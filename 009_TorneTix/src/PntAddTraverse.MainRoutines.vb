' Computes coordinates for the traverse rows held in the WrkGrd grid, lists the traverse stations
' used for a closure check, and plots the measured lines into the drawing. CoordCalc walks the
' rows in order: start-point rows seed known coordinates, and each traverse or side-shot row is
' located from its occupied point, a direction and a slope distance. It writes the result both
' into the grid's Raw columns and into the shared TrvPts list. CloLup_Click looks up stations in
' TrvPts, and PltBeg_Click reads the Raw columns, so both give useful results only after CoordCalc
' has run. PltBeg_Click merges the grid into the drawing's point store before drawing each
' occupied-to-stored point line.
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.LayerManager
Imports System.Windows.Forms

Partial Public Class PntAddTraverse
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With PltTl1, decides whether traverse ("TR") rows are drawn by PltBeg_Click and on which
    ''' layer; PltSsl and PltSl1 do the same for side-shot ("SS") rows.
    ''' </summary>
    Public WithEvents PltTrl As System.Windows.Forms.CheckBox
    Public WithEvents PltTl1 As System.Windows.Forms.ComboBox
    Public WithEvents PltSsl As System.Windows.Forms.CheckBox
    Public WithEvents PltSl1 As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' A stored point equal to this text is left out of the closure station list built by
    ''' CloLup_Click.
    ''' </summary>
    Public WithEvents EndFor As System.Windows.Forms.TextBox
    Public WithEvents CmpNum As System.Windows.Forms.TextBox
    Public WithEvents EndNum As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Scale factor for horizontal distances; CoordCalc parses it into Tag and multiplies every
    ''' horizontal distance by it, but not the vertical difference.
    ''' </summary>
    Public WithEvents DisScl As System.Windows.Forms.TextBox

#Region "Main Routines"

    ''' <summary>
    ''' Checks that the begin, end and compare points all exist in TrvPts, collecting one message
    ''' line per missing point into a single warning. When all three are found, CloGrd gets the
    ''' begin point first, then each TR row's stored point in grid order.
    ''' </summary>
    Private Sub CloLup_Click(sender As Object, e As EventArgs) Handles CloLup.Click

        Dim ErrStr As String
        Dim BegPtr As Integer
        Dim CopPtr As Integer
        Dim EndPtr As Integer

        ErrStr = ""

        ' Runs the clear handler first, so an earlier result never stays mixed with this one.
        Call CloClr_Click(Nothing, Nothing)
        BegPtr = PointList.IndexOf(TrvPts, BegNum.Text)
        EndPtr = PointList.IndexOf(TrvPts, EndNum.Text)
        CopPtr = PointList.IndexOf(TrvPts, CmpNum.Text)
        If BegPtr = -1 Then ErrStr = ErrStr & "Beginning Point Not Found!" & Chr(13) & Chr(10)
        If EndPtr = -1 Then ErrStr = ErrStr & "Ending Point Not Found!" & Chr(13) & Chr(10)
        If CopPtr = -1 Then ErrStr = ErrStr & "Compare Point Not Found!" & Chr(13) & Chr(10)
        If ErrStr = "" Then

            CloGrd.Rows.Add(BegNum.Text)

            ' The loop stops one row short of the grid's last row. A station stored by several TR
            ' rows is listed once per row.
            For i = 0 To WrkGrd.RowCount - 2
                Dim ShtCod As String = WrkGrd.Item("ShtCod", i).Value.ToString
                Dim StoPnt As String = WrkGrd.Item("StoPnt", i).Value.ToString
                If ShtCod = "TR" Then
                    ' Excluding the begin point prevents it appearing twice, since it was already
                    ' added as the first row.
                    If StoPnt <> BegNum.Text AndAlso StoPnt <> EndFor.Text Then
                        CloGrd.Rows.Add(StoPnt)
                    End If
                End If
            Next

        Else

            ' A blank line separates the not-found list from the advice to calculate coordinates
            ' first.
            ErrStr = ErrStr & Chr(13) & Chr(10)
            ErrStr = ErrStr & "Confirm Coordinates are Calculated!"

            MsgBox(ErrStr, MsgBoxStyle.Exclamation, FrmCap)

        End If

    End Sub

    ''' <summary>
    ''' Blanks every closure result box (northing, easting, elevation, azimuth, ratio, error,
    ''' distance, angle).
    ''' </summary>
    Private Sub ClosureClear()

        CloNor.Text = ""
        CloEas.Text = ""
        CloElv.Text = ""
        CloAzi.Text = ""
        CloRat.Text = ""
        CloErr.Text = ""
        CloDis.Text = ""
        CloAng.Text = ""

    End Sub

    ''' <summary>
    ''' Works in two passes inside one transaction. The first pass merges grid rows into a copy of
    ''' the point store and saves it. The second draws a 3D polyline from each row's occupied point
    ''' to its stored point. Nothing is written to the drawing unless the closing Commit is reached.
    ''' </summary>
    Private Sub PltBeg_Click(sender As Object, e As EventArgs) Handles PltBeg.Click

        Using RstTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim DrwBtr As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            Dim AllPts As List(Of SurveyPoint) = Points.GetAll
            ' Copying the list lets grid rows overwrite or extend the points without changing
            ' AllPts while the loop runs.
            Dim WrkPts As New List(Of SurveyPoint)(AllPts)

            For i = 0 To WrkGrd.RowCount - 2
                Dim ShtCod As String = WrkGrd.Item("ShtCod", i).Value.ToString
                Dim StoPnt As String = WrkGrd.Item("StoPnt", i).Value.ToString
                Dim ThePtr As Integer = PointList.IndexOf(WrkPts, StoPnt)
                If ThePtr = -1 Then
                    Dim NewPnt As New SurveyPoint
                    NewPnt.Point = WrkGrd.Item("StoPnt", i).Value.ToString
                    NewPnt.Northing = Val(WrkGrd.Item("RawNor", i).Value)
                    NewPnt.Easting = Val(WrkGrd.Item("RawEas", i).Value)
                    NewPnt.Elevation = Val(WrkGrd.Item("RawElv", i).Value)
                    NewPnt.RawDescription = CStr(WrkGrd.Item("PntDes", i).Value)
                    NewPnt.FullDescription = CStr(WrkGrd.Item("PntDes", i).Value)
                    ' The Double converts implicitly to Boolean, so a new point is kept only when
                    ' northing plus easting is nonzero. For example, N=100 and E=-100 sum to 0 and
                    ' the point is skipped.
                    If Math.Abs(NewPnt.Northing + NewPnt.Easting) Then
                        WrkPts.Add(NewPnt)
                    End If
                Else
                    ' The point is read, changed and assigned back because a list indexer returns
                    ' a copy if SurveyPoint is a structure.
                    Dim PrvPnt As SurveyPoint = WrkPts(ThePtr)
                    PrvPnt.Northing = Val(WrkGrd.Item("RawNor", i).Value)
                    PrvPnt.Easting = Val(WrkGrd.Item("RawEas", i).Value)
                    PrvPnt.Elevation = Val(WrkGrd.Item("RawElv", i).Value)
                    PrvPnt.RawDescription = CStr(WrkGrd.Item("PntDes", i).Value)
                    PrvPnt.FullDescription = CStr(WrkGrd.Item("PntDes", i).Value)
                    WrkPts(ThePtr) = PrvPnt
                End If

                ' Max(...,1) avoids division by zero for grids with two rows or fewer. With
                ' RowCount 5 the divisor is 3, so i=3 shows 100.
                PntPro.Value = CInt(100 * (i / CDbl(Math.Max(WrkGrd.RowCount - 2, 1))))

            Next
            ' AllPts is reloaded after saving so that LocationOf in the second pass finds points
            ' that were just added.
            Call Points.Add(WrkPts, True, "")
            AllPts = Points.GetAll

            For i = 0 To WrkGrd.RowCount - 2

                Dim DrwPnt As Boolean = True

                Dim LyrNam As String
                Dim OccTmp As String
                Dim StoTmp As String
                Dim TmpLoc1 As Point3d
                Dim TmpLoc2 As Point3d
                Dim ShtCod As String

                LyrNam = "0"
                ShtCod = WrkGrd.Item("ShtCod", i).Value.ToString
                OccTmp = WrkGrd.Item("OccPnt", i).Value.ToString
                StoTmp = WrkGrd.Item("StoPnt", i).Value.ToString

                ' Rows with other codes keep the default layer "0" and are always drawn.
                Select Case ShtCod
                    Case "TR"
                        If Not PltTrl.Checked Then
                            DrwPnt = False
                        Else
                            LyrNam = PltTl1.Text
                        End If
                    Case "SS"
                        If Not PltSsl.Checked Then
                            DrwPnt = False
                        Else
                            LyrNam = PltSl1.Text
                        End If
                End Select

                If DrwPnt Then
                    ' A line needs both an occupied and a stored point name; rows missing either
                    ' are skipped.
                    If OccTmp.Length > 0 Then
                        If StoTmp.Length > 0 Then
                            TmpLoc1 = PointList.LocationOf(AllPts, OccTmp)
                            TmpLoc2 = PointList.LocationOf(AllPts, StoTmp)
                            Dim CrsCol As New Point3dCollection
                            CrsCol.Add(TmpLoc1)
                            CrsCol.Add(TmpLoc2)
                            ' The entity is appended to model space and registered with the
                            ' transaction before the Using block disposes the managed wrapper.
                            Using TmpPly3D As New Polyline3d(Poly3dType.SimplePoly, CrsCol, False)
                                TmpPly3D.SetDatabaseDefaults()
                                TmpPly3D.LayerId = LayerAdd(ActDbs, LyrNam, -1)
                                DrwBtr.AppendEntity(TmpPly3D)
                                RstTrn.AddNewlyCreatedDBObject(TmpPly3D, True)
                            End Using

                        End If
                    End If
                End If
                LinPro.Value = CInt(100 * (i / CDbl(Math.Max(WrkGrd.RowCount - 2, 1))))
            Next

            RstTrn.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Appends one row to WrkGrd by position, so the argument order must match the grid's column
    ''' order. TG equal to "T" puts True in the first cell.
    ''' </summary>
    Private Sub AddRecord(TG As String,
                          OP As String,
                          PC As String,
                          AT As String,
                          BP As String,
                          HA As String,
                          VA As String,
                          SD As String,
                          HI As String,
                          HR As String,
                          PT As String,
                          NC As String,
                          EC As String,
                          EL As String,
                          DE As String)

        Dim TmpBn As Boolean = CBool(IIf(TG = "T", True, False))

        ' The three empty strings fill the cells between EL and DE, leaving them blank until
        ' coordinates are computed.
        WrkGrd.Rows.Add(TmpBn, OP, PC, AT, BP, HA, VA, SD, HI, HR, PT, NC, EC, EL, "", "", "", DE)

    End Sub

    ''' <summary>
    ''' Flag 0 processes every row and shows progress. Flag n &gt; 0 recomputes only row n-1, with
    ''' no progress display. Rows are handled top-down, so a point computed in one row can serve as
    ''' the occupied or back point of any later row in the same pass.
    ''' </summary>
    Private Sub CoordCalc(Optional Flag As Integer = 0)

        Dim BakLoc As Point3d

        ' CDbl throws on non-numeric scale text before any row is touched.
        DisScl.Tag = CDbl(DisScl.Text)

        ' An empty TrvPts is seeded from the drawing's point store so that existing points can be
        ' occupied or backsighted.
        If TrvPts.Count = 0 Then
            Dim CurPnts As List(Of SurveyPoint) = Points.GetAll
            If CurPnts.Count > 0 Then
                Dim CurArry() As SurveyPoint = CurPnts.ToArray
                TrvPts.AddRange(CurArry)
            End If
        End If

        Dim StrRow As Integer
        Dim EndRow As Integer
        If Flag > 0 Then
            StrRow = Flag - 1
            EndRow = Flag - 1
        Else
            StrRow = 0
            ' Unlike the other loops, this range includes the grid's last row.
            EndRow = WrkGrd.Rows.Count - 1

        End If

        If Flag = 0 Then
            Call ProgressInit(ActEdt, "Processing:", EndRow - StrRow + 1)
        End If

        Dim ShtCod As String                'Short Code {SP,TR,SS,CP,FO}
        Dim AngTyp As String                'Angle Type {DD,DM,DMS,AZ,NE,SE,SW,NW,AL,AR}
        Dim StoPnt As String                'Stored Point
        Dim BakPnt As String                'Back Point
        Dim LstVAg As String                'Back Vertical Angle
        Dim TrgDis As String                'Target Distance {Target-Last}
        Dim LstDis As Double                'Last Distance
        Dim LstAng As Double                'Last Horizontal Angle, then Zenith Angle
        Dim LstNor As Double                'Last Northing
        Dim LstEas As Double                'Last Easting
        Dim TrgNor As Double                'Target Northing
        Dim TrgEas As Double                'Target Easting
        Dim TrgVer As Double                'Target Vertical Distance
        Dim LstAzi As Double                'Last Azimuth
        Dim TrgAzi As Double                'Target Azimuth
        Dim TrgElv As Double                'Target Elevation
        Dim LstElv As Double                'Last Elevation
        Dim LstHgt As Double                'Instrument Height
        Dim RodHgt As Double                'Rod Height
        Dim OccPnt As String
        Dim CurPtr As Integer

        ' Turning auto-sizing off avoids resizing columns on every cell write; Fill is restored
        ' after the loop.
        WrkGrd.SuspendLayout()
        For i = 0 To WrkGrd.ColumnCount - 1
            WrkGrd.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Next
        WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        For Q = StrRow To EndRow

            ' Hidden rows are skipped and do not advance the progress bar, although ProgressInit
            ' counted them.
            If WrkGrd.Rows(Q).Visible Then

                ShtCod = Trim(WrkGrd.Item("ShtCod", Q).Value)

                Select Case ShtCod

                    ' A start-point row updates the matching TrvPts entry with its raw
                    ' coordinates, or adds it if absent. A new point gets an elevation only when
                    ' IsValid accepts the cell.
                    Case "SP"
                        StoPnt = Trim(WrkGrd.Item("StoPnt", Q).Value)
                        CurPtr = PointList.IndexOf(TrvPts, StoPnt)
                        If CurPtr > -1 Then
                            Dim CurPnt As SurveyPoint = TrvPts(CurPtr)
                            CurPnt.Northing = Val(Trim(WrkGrd.Item("RawNor", Q).Value))
                            CurPnt.Easting = Val(Trim(WrkGrd.Item("RawEas", Q).Value))
                            CurPnt.Elevation = Val(Trim(WrkGrd.Item("RawElv", Q).Value))
                            TrvPts(CurPtr) = CurPnt
                        Else
                            Dim NewPnt As New SurveyPoint
                            With NewPnt
                                .Point = Trim(WrkGrd.Item("StoPnt", Q).Value)
                                .Northing = WrkGrd.Item("RawNor", Q).Value
                                .Easting = WrkGrd.Item("RawEas", Q).Value
                                If IsValid(Trim(WrkGrd.Item("RawElv", Q).Value)) Then
                                    .Elevation = WrkGrd.Item("RawElv", Q).Value
                                End If
                                TrvPts.Add(NewPnt)
                            End With
                        End If

                    Case "TR", "SS"

                        ' The computed cells are cleared first, so a row that cannot be solved
                        ' stays blank rather than keeping stale values.
                        WrkGrd.Item("RawNor", Q).Value = ""
                        WrkGrd.Item("RawEas", Q).Value = ""
                        WrkGrd.Item("RawElv", Q).Value = ""

                        OccPnt = Trim(WrkGrd.Item("OccPnt", Q).Value)
                        CurPtr = PointList.IndexOf(TrvPts, OccPnt)
                        If CurPtr > -1 Then

                            Dim PntTkn As Boolean = True

                            LstNor = TrvPts(CurPtr).Northing
                            LstEas = TrvPts(CurPtr).Easting
                            LstElv = TrvPts(CurPtr).Elevation
                            AngTyp = Trim(WrkGrd.Item("AngTyp", Q).Value)

                            Select Case AngTyp
                                Case "AZ"
                                    TrgAzi = Dms2DD(Trim(WrkGrd.Item("HorAng", Q).Value))
                                Case "NE", "SE", "SW", "NW"
                                    TrgAzi = Brg2Az(Strings.Left(AngTyp, 1) & Trim(WrkGrd.Item("HorAng", Q).Value) & Strings.Right(AngTyp, 1))
                                ' Directions relative to the line from the occupied point to the
                                ' back point. Example with a back azimuth of 30: AR 100 gives 130,
                                ' AL 100 gives 30+260=290, DL 20 gives 190 and DR 20 gives 230.
                                Case "AL", "AR", "DL", "DR"
                                    BakPnt = Trim(WrkGrd.Item("BakPnt", Q).Value)
                                    CurPtr = PointList.IndexOf(TrvPts, BakPnt)
                                    If CurPtr = -1 Then
                                        PntTkn = False
                                    Else
                                        ' Point3d takes easting as X and northing as Y.
                                        Dim OccLoc As New Point3d(LstEas, LstNor, 0.0)
                                        BakLoc = TrvPts(CurPtr).Location
                                        LstAzi = Azimuth(OccLoc, BakLoc)
                                        LstAng = Dms2DD(Trim(WrkGrd.Item("HorAng", Q).Value))
                                        Select Case AngTyp
                                            Case "AL"
                                                TrgAzi = LstAzi + (360.0# - LstAng)
                                            Case "AR"
                                                TrgAzi = LstAzi + LstAng
                                            Case "DL"
                                                TrgAzi = LstAzi + 180.0# - LstAng
                                            Case "DR"
                                                TrgAzi = LstAzi + 180.0# + LstAng
                                        End Select
                                    End If
                                Case Else
                                    PntTkn = False
                            End Select

                            ' A value above 360 is reduced once, for example 290+100=390 becomes
                            ' 30.
                            If TrgAzi > 360.0# Then
                                TrgAzi = TrgAzi - 360.0#
                            End If

                            ' Rows whose azimuth cannot be found or whose slope distance is blank
                            ' stay blank.
                            If PntTkn AndAlso Trim(WrkGrd.Item("SlpDis", Q).Value) <> "" Then
                                LstVAg = Trim(WrkGrd.Item("VerAng", Q).Value)
                                ' From here LstAng holds the zenith angle. A blank vertical angle
                                ' means level sight (zenith 90).
                                If LstVAg = "" Then
                                    LstAng = 90.0# '<0>
                                Else
                                    ' A "+" angle is measured up from level and "-" down from
                                    ' level, and both become zenith angles: +5 gives 85 and -5
                                    ' gives 95. An unsigned value is taken as a zenith angle as
                                    ' given.
                                    If Strings.Left(LstVAg, 1) = "+" Then
                                        LstAng = 90.0# - Dms2DD(Strings.Right(LstVAg, Len(LstVAg) - 1))
                                    ElseIf Strings.Left(LstVAg, 1) = "-" Then
                                        LstAng = 90.0# + Dms2DD(Strings.Right(LstVAg, Len(LstVAg) - 1))
                                    Else
                                        LstAng = Dms2DD(LstVAg)
                                    End If
                                End If
                                TrgDis = Trim(WrkGrd.Item("SlpDis", Q).Value)
                                ' Horizontal distance equals slope distance times the sine of the
                                ' zenith angle, times the scale. A slope distance of 100 at zenith
                                ' 85 with scale 1 gives about 99.62.
                                LstDis = Math.Abs(Math.Sin(LstAng * (Math.PI / 180.0#)) * CDbl(TrgDis)) * DisScl.Tag
                                ' In floating point, the cosine of π/2 is about 6e-17 rather than
                                ' zero, so exact 90 is special-cased.
                                If LstAng = 90.0# Then '<0> slope dis times cos(vang) = 0
                                    TrgVer = 0.0#
                                Else
                                    ' Zenith 85 and slope distance 100 give about +8.72. Zenith
                                    ' angles above 90 give a negative rise.
                                    TrgVer = Math.Cos(LstAng * (Math.PI / 180.0#)) * CDbl(TrgDis)
                                End If
                                LstHgt = Val(WrkGrd.Item("InsHgt", Q).Value)
                                RodHgt = Val(WrkGrd.Item("RodHgt", Q).Value)
                                ' Azimuth runs clockwise from north, so north uses the cosine and
                                ' east the sine. Azimuth 90 with distance 50 leaves northing
                                ' unchanged and adds 50 to easting.
                                TrgNor = LstNor + (LstDis * Math.Cos(TrgAzi * (Math.PI / 180.0#)))
                                TrgEas = LstEas + (LstDis * Math.Sin(TrgAzi * (Math.PI / 180.0#)))
                                ' Instrument height is added and rod height subtracted, with their
                                ' signs ignored. For example, 100 + 8.72 + 1.5 - 2.0 = 108.22.
                                TrgElv = LstElv + TrgVer + 1.0# * Math.Abs(LstHgt) - 1.0# * Math.Abs(RodHgt)
                                ' Writing the results into the grid is what PltBeg_Click later
                                ' reads for plotting and saving.
                                WrkGrd.Item("RawNor", Q).Value = TrgNor
                                WrkGrd.Item("RawEas", Q).Value = TrgEas
                                WrkGrd.Item("RawElv", Q).Value = TrgElv
                                ' The stored point is updated in TrvPts, or added to it, so that
                                ' later rows can occupy or backsight it.
                                StoPnt = Trim(WrkGrd.Item("StoPnt", Q).Value)
                                CurPtr = PointList.IndexOf(TrvPts, StoPnt)
                                If CurPtr > -1 Then
                                    Dim CurPnt As SurveyPoint = TrvPts(CurPtr)
                                    CurPnt.Northing = TrgNor
                                    CurPnt.Easting = TrgEas
                                    CurPnt.Elevation = TrgElv
                                    TrvPts(CurPtr) = CurPnt
                                Else
                                    Dim NewPnt As New SurveyPoint
                                    With NewPnt
                                        .Point = StoPnt
                                        .Northing = TrgNor
                                        .Easting = TrgEas
                                        .Elevation = TrgElv
                                        TrvPts.Add(NewPnt)
                                    End With
                                End If
                            End If
                        End If
                End Select
                If Flag = 0 Then
                    Call ProgressBump(ActEdt)
                End If
            End If
        Next Q

        ' Restores Fill sizing once all cell writes are done, so the columns are laid out only
        ' once.
        WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For i = 0 To WrkGrd.ColumnCount - 1
            WrkGrd.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Next
        WrkGrd.ResumeLayout()

        If Flag = 0 Then
            Call ProgressStop(ActEdt)
        End If

    End Sub

#End Region

End Class
