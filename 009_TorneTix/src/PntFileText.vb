Imports System.IO

''' <summary>
''' Dialog that loads a point text file, previews the parsed points in ResGrd and saves them as a
''' coordinate file.
''' </summary>
Public Class PntFileText

#Region "Private Globals"

    ''' <summary>
    ''' This key names both the registry section for the settings and the help topic opened by
    ''' ShoHlp.
    ''' </summary>
    Private ObjKey As String = "PntFilTxt"                  'Registry section for stored values for this dialog

#End Region

#Region "GUI Event Handlers"

    ''' <summary>
    ''' Loads PriFil into RawTxt and picks a delimiter option from the file contents.
    ''' </summary>
    Private Sub Open_Click(sender As Object, e As EventArgs) Handles Open.Click

        'Verify user has entered something
        If SupExtStrings.IsValid(PriFil.Text) Then

            'Verify the file exists
            If System.IO.File.Exists(PriFil.Text) Then

                'Show wait cursor
                Me.Cursor = Cursors.WaitCursor
                ' Lets the wait cursor show before the read blocks the message loop.
                SupGenSystem.DoEvents()

                'Read the text file and load it into the text box
                'The default AutoCAD editing window has a hard limit of 256k -
                '(Like that's the right choice...), so we won't try to load
                'the whole file to RawTxt.Text in one go.

                'Use a stream reader to read in each line.
                Dim delimiter As Integer = 0
                Dim Content As String = ""

                'A default StreamReader encoding of UTF-8
                'is unable to parse Chinese characters
                'so explicitly set the encoding to default
                Using SR As New StreamReader(PriFil.Text, System.Text.Encoding.Default)
                    ' ReadLine drops the line endings, so CR, LF or CRLF endings all come out as
                    ' CrLf in Content.
                    While SR.Peek() >= 0
                        Dim Line As String = SR.ReadLine()

                        ' Once a delimiter is guessed it is kept, so the first line holding a
                        ' comma, tab or the Other text decides. Within one line, comma wins over
                        ' tab, and tab over Other.
                        If delimiter = 0 Then
                            'Attempt to guess what the best delimiter is from
                            'looking at each line.
                            If (InStr(Line, ",") <> 0) Then
                                delimiter = 1
                            ElseIf (InStr(Line, vbTab) <> 0) Then
                                delimiter = 2
                            ElseIf (SupExtStrings.IsValid(FldOth.Text) And (InStr(Line, FldOth.Text) <> 0)) Then
                                delimiter = 3
                            End If
                        End If

                        'Save the line read for later use, and add a carriage return
                        'and linefeed to the existing Content only if it already
                        'has one line.
                        Content += Line
                        ' Content is tested after the line is appended, so a CrLf follows every
                        ' line once any text has been read, and leading empty lines add nothing.
                        ' Process splits on vbCrLf, so this must stay the line separator.
                        Content &= IIf(Content.Length > 0, vbCrLf, "")
                    End While

                    'Close the StreamReader and release resources
                    SR.Close()
                End Using

                'Now load all the values into the text box.
                RawTxt.SuspendLayout()
                ' The text is set in one assignment, so the box redraws once for the whole file.
                RawTxt.Text = Content
                RawTxt.ResumeLayout()

                'Update delimiter option buttons
                Select Case delimiter
                    ' When no line held any candidate delimiter, the file is treated as fixed
                    ' columns.
                    Case 0 'Unknown???, default to space
                        TypSpc.Checked = True
                    Case 1 'Comma
                        TypCom.Checked = True
                    Case 2 'Tab
                        TypTab.Checked = True
                    Case 3 'Other
                        TypOth.Checked = True
                End Select

                'Gray/ungray gizmos
                DoGray()

                'Restore cursor
                Me.Cursor = Cursors.Default
                SupGenSystem.DoEvents()
            Else
                MsgBox("Cannot Find File Specified", vbExclamation, Text)
            End If
        Else
            MsgBox("No File Specified", vbExclamation, Text)
        End If

    End Sub

    ''' <summary>
    ''' This runs on every close, including Escape. Only field numbers, begin and width columns and
    ''' header lines are stored. The delimiter is guessed again on each load.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        'Save user settings in registry 
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntFld", PntFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NorFld", NorFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "EasFld", EasFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvFld", ElvFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DesFld", DesFld.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntBeg", PntBeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "PntWid", PntWid.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NorBeg", NorBeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "NorWid", NorWid.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "EasBeg", EasBeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "EasWid", EasWid.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvBeg", ElvBeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "ElvWid", ElvWid.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DesBeg", DesBeg.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "DesWid", DesWid.Text)
        SupExtRegistry.RegPutValue("MapWorks", ObjKey, "HdrIgn", HdrIgn.Text)

    End Sub

    ''' <summary>
    ''' This only sees keys while KeyPreview is True, which MainForm_Load sets.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'Check for user pressing "Escape"
        If e.KeyCode = Keys.Escape Then

            'Cancel/exit
            Me.Close()

        End If

    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim SetLst As List(Of String)

        'Control colors
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        'Display product name in title for use by Technical Support
        If Not Diagnostics.Debugger.IsAttached Then
            ' The product name is added only outside the debugger.
            Me.Text = "MapWorks " & Me.Text
        End If

        'Initialize header lines to ignore
        SetLst = New List(Of String)(New String() {"0", "1", "2", "3", "4", "5"})
        ' These are preset choices. The box is editable, so other text can be typed.
        HdrIgn.Items.AddRange(SetLst.ToArray)

        'Initialize parameters from last time form was run (or defaults)
        PntFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntFld", "1")
        NorFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NorFld", "2")
        EasFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "EasFld", "3")
        ElvFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvFld", "4")
        DesFld.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DesFld", "5")
        ' The default fixed layout is point 1-8, northing 9-18, easting 20-29, elevation 30-39 and
        ' description 40-69.
        PntBeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntBeg", "1")
        PntWid.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "PntWid", "8")
        NorBeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NorBeg", "9")
        NorWid.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "NorWid", "10")
        EasBeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "EasBeg", "20")
        EasWid.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "EasWid", "10")
        ElvBeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvBeg", "30")
        ElvWid.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "ElvWid", "10")
        DesBeg.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DesBeg", "40")
        DesWid.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "DesWid", "30")
        HdrIgn.Text = SupExtRegistry.RegGetValue("MapWorks", ObjKey, "HdrIgn", "0")

        'Set the KeyPreview property to True so that the Form object receives keystrokes first, before the 
        'controls on the form get them
        Me.KeyPreview = True

        'Gray/ungray controls if necessary
        DoGray()

    End Sub

    Private Sub PriSel_Click(sender As Object, e As EventArgs) Handles PriSel.Click

        'Prompt for input file
        Dim Dlg As New OpenFileDialog

        'Setup dialog
        Dlg.Filter = "All Supported Formats|*.csv;*prn;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Printer Files (*.prn)|*.prn|Ascii Text Files (*.txt)|*.txt"
        Dlg.Title = "Select Input File"

        If Dlg.ShowDialog = DialogResult.OK Then PriFil.Text = Dlg.FileName    'Get it from the user

    End Sub

    ''' <summary>
    ''' Parses RawTxt into ResGrd, either by fixed columns (Space) or by delimiter. Earlier results
    ''' are always cleared first.
    ''' </summary>
    Private Sub Process_Click(sender As Object, e As EventArgs) Handles Process.Click

        Dim Delim As String
        Dim Count As Integer
        Dim Pnt As String
        Dim Nor As String
        Dim Eas As String
        Dim Elv As String
        Dim Des As String

        'Verify user has entered something
        If SupExtStrings.IsValid(RawTxt.Text) Then

            'Delete any existing results
            ResGrd.Rows.Clear()

            'Show wait cursor
            Me.Cursor = Cursors.WaitCursor
            SupGenSystem.DoEvents()

            'Establish which delimiter to use
            Delim = ""
            ' Delim stays empty in Space mode, where it is not used.
            If TypCom.Checked Then
                Delim = ","
            ElseIf TypTab.Checked Then
                Delim = vbTab
            ElseIf TypOth.Checked Then
                Delim = FldOth.Text
            End If

            ' Count numbers every non-empty line. Headers are counted
            ' too, so with two header lines the first data line is point 3 when no point column is
            ' given.
            Count = 0
            For Each Ln As String In Split(RawTxt.Text, vbCrLf)
                If SupExtStrings.IsValid(Ln) Then

                    'Count valid lines only
                    Count += 1

                    'Check header to ignore
                    If Count > CInt(HdrIgn.Text) Then

                        'How do we parse
                        If TypSpc.Checked Then

                            '---treat as space delimited
                            Pnt = If(SupExtStrings.IsValid(PntBeg.Text), Trim$(Mid$(Ln, CInt(PntBeg.Text), CInt(PntWid.Text))), Format(Count, "0"))
                            ' Mid$ is 1-based. With the defaults, Beg 9 and Wid 10 take columns 9
                            ' through 18. A line shorter than the range gives a shorter or empty
                            ' string.
                            Nor = Trim$(Mid$(Ln, CInt(NorBeg.Text), CInt(NorWid.Text)))
                            Eas = Trim$(Mid$(Ln, CInt(EasBeg.Text), CInt(EasWid.Text)))
                            Elv = If(SupExtStrings.IsValid(ElvBeg.Text), Trim$(Mid$(Ln, CInt(ElvBeg.Text), CInt(ElvWid.Text))), "0.00")
                            ' With no description column, the description is left blank.
                            Des = If(SupExtStrings.IsValid(DesBeg.Text), Trim$(Mid$(Ln, CInt(DesBeg.Text), CInt(DesWid.Text))), "")        'Default blank for text file conversions

                        Else

                            '---treat as character delimited
                            Dim lstFld() As String = Ln.Split(Delim)

                            '---setup the fields values for preview
                            Pnt = If(SupExtStrings.IsValid(PntFld.Text), Trim$(lstFld(CDbl(PntFld.Text) - 1)), Format(Count, "0"))
                            Nor = Trim$(lstFld(CInt(NorFld.Text) - 1))
                            Eas = Trim$(lstFld(CInt(EasFld.Text) - 1))
                            ' A blank elevation field number gives "0.00", so Save still finds a
                            ' number to convert.
                            Elv = If(SupExtStrings.IsValid(ElvFld.Text), Trim$(lstFld(CInt(ElvFld.Text) - 1)), "0.00")        'Default 0.0 for elevations that are blank
                            Des = ""
                            ' The description is read only when the line has at least as many fields
                            ' as the field number DesFld holds.
                            If SupExtStrings.IsValid(DesFld.Text) AndAlso lstFld.Length >= CInt(DesFld.Text) Then Des = Trim$(lstFld(CDbl(DesFld.Text) - 1))

                        End If

                        'Add to the results grid
                        ResGrd.Rows.Add(New Object() {Pnt, Nor, Eas, Elv, Des})

                    End If
                End If
            Next

            'Restore cursor
            Me.Cursor = Cursors.Default
            SupGenSystem.DoEvents()
        Else
            MsgBox("Nothing to Process", vbExclamation, Text)
        End If

    End Sub

    ''' <summary>
    ''' Builds SurveyPoint objects from the grid rows in order and writes them with
    ''' PointSupport.PntFileWrite.
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As EventArgs) Handles Save.Click

        'Check if we have any results
        If ResGrd.Rows.Count > 0 Then

            'Prompt for output file
            Dim Dlg As New SaveFileDialog
            Dim PntLst As List(Of SurveyPoint)

            'Setup dialog
            Dlg.Filter = SupExtStrings.ExtFilters(PointSupport.PntExportFilters)
            Dlg.Title = "Save Coordinate File"

            If Dlg.ShowDialog = DialogResult.OK Then

                'Show wait cursor
                Me.Cursor = Cursors.WaitCursor

                'Setup the progress bar
                Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", ResGrd.Rows.Count)

                'Build point list
                PntLst = New List(Of SurveyPoint)
                ' The bar is bumped once per row, matching the count passed to ProgressInit.
                For Lin As Integer = 0 To ResGrd.Rows.Count - 1

                    'Add it to the collection
                    Dim NewPnt As New SurveyPoint

                    'Assign the frequently used values
                    NewPnt.Point = CStr(ResGrd.Item(0, Lin).Value)
                    ' Grid cells hold the trimmed text from Process. CDbl parses it with the
                    ' current culture.
                    NewPnt.Northing = CDbl(ResGrd.Item(1, Lin).Value)
                    NewPnt.Easting = CDbl(ResGrd.Item(2, Lin).Value)
                    NewPnt.Elevation = CDbl(ResGrd.Item(3, Lin).Value)
                    NewPnt.RawDescription = CStr(ResGrd.Item(4, Lin).Value)
                    ' The full description starts as a copy of the raw one.
                    NewPnt.FullDescription = NewPnt.RawDescription

                    'Add to the collection
                    PntLst.Add(NewPnt)

                    'Increment the progress bar
                    Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                Next

                'Restore cursor
                Me.Cursor = Cursors.Default

                'Get rid of the progress bar
                Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)


                'Create the file
                If PointSupport.PntFileWrite(Dlg.FileName, PntLst) = False Then MsgBox("Error Creating File:" & vbCrLf & Dlg.FileName, vbExclamation, Text)

            End If
        Else
            MsgBox("Nothing in Grid to Save", vbExclamation, Text)
        End If

    End Sub

    ''' <summary>
    ''' Enter and Leave both redraw, so the bar shows the range of the field being edited and picks
    ''' up the new values on leaving it.
    ''' </summary>
    Private Sub DesEvent(sender As Object, e As EventArgs) Handles DesBeg.Enter, DesWid.Enter, DesBeg.Leave, DesWid.Leave
        RangeShow("Des")
    End Sub

    Private Sub EasEvent(sender As Object, e As EventArgs) Handles EasBeg.Enter, EasWid.Enter, EasBeg.Leave, EasWid.Leave
        RangeShow("Eas")
    End Sub

    Private Sub ElvEvent(sender As Object, e As EventArgs) Handles ElvBeg.Enter, ElvWid.Enter, ElvBeg.Leave, ElvWid.Leave
        RangeShow("Elv")
    End Sub

    Private Sub NorEvent(sender As Object, e As EventArgs) Handles NorBeg.Enter, NorWid.Enter, NorBeg.Leave, NorWid.Leave
        RangeShow("Nor")
    End Sub

    Private Sub PntEvent(sender As Object, e As EventArgs) Handles PntBeg.Enter, PntWid.Enter, PntBeg.Leave, PntWid.Leave
        RangeShow("Pnt")
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TypEvent(sender As Object, e As EventArgs) Handles TypSpc.Click, TypCom.Click, TypTab.Click, TypOth.Click
        DoGray()
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Space mode uses begin and width columns and the rulers. Every other mode uses field numbers.
    ''' </summary>
    Private Sub DoGray()

        ' Gray out all the controls based on the delimiter.

        If (TypSpc.Checked) Then
            ' Space is selected

            RulTop.Enabled = True
            RulBot.Enabled = True
            RulBar.Enabled = True

            PntFld.Enabled = False
            NorFld.Enabled = False
            EasFld.Enabled = False
            ElvFld.Enabled = False
            DesFld.Enabled = False

            PntBeg.Enabled = True
            PntWid.Enabled = True
            NorBeg.Enabled = True
            NorWid.Enabled = True
            EasBeg.Enabled = True
            EasWid.Enabled = True
            ElvBeg.Enabled = True
            ElvWid.Enabled = True
            DesBeg.Enabled = True
            DesWid.Enabled = True

        Else

            RulTop.Enabled = False
            RulBot.Enabled = False
            RulBar.Enabled = False

            PntFld.Enabled = True
            NorFld.Enabled = True
            EasFld.Enabled = True
            ElvFld.Enabled = True
            DesFld.Enabled = True

            PntBeg.Enabled = False
            PntWid.Enabled = False
            NorBeg.Enabled = False
            NorWid.Enabled = False
            EasBeg.Enabled = False
            EasWid.Enabled = False
            ElvBeg.Enabled = False
            ElvWid.Enabled = False
            DesBeg.Enabled = False
            DesWid.Enabled = False
        End If

        ' The other delimiter box is enabled only if checked

        If TypOth.Checked Then
            ' The Other text is only used as a delimiter when Other is checked.
            FldOth.Enabled = True
        Else
            FldOth.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Draws the column range of one field on RulBar as repeated letters: P, N, E, Z or D.
    ''' </summary>
    Private Sub RangeShow(ByVal UseFld As String)

        Dim ThisBeg As Integer
        Dim ThisWid As Integer
        Dim UseStr As String
        Dim UseChr As String

        '---create the string
        UseStr = ""
        UseChr = ""

        Select Case UseFld
            Case "Pnt"
                ThisBeg = SupExtStrings.ToInteger(PntBeg.Text)
                ThisWid = SupExtStrings.ToInteger(PntWid.Text)
                UseChr = "P"

            Case "Nor"
                ThisBeg = SupExtStrings.ToInteger(NorBeg.Text)
                ThisWid = SupExtStrings.ToInteger(NorWid.Text)
                UseChr = "N"

            Case "Eas"
                ThisBeg = SupExtStrings.ToInteger(EasBeg.Text)
                ThisWid = SupExtStrings.ToInteger(EasWid.Text)
                UseChr = "E"

            Case "Elv"
                ThisBeg = SupExtStrings.ToInteger(ElvBeg.Text)
                ThisWid = SupExtStrings.ToInteger(ElvWid.Text)
                UseChr = "Z"

            Case "Des"
                ThisBeg = SupExtStrings.ToInteger(DesBeg.Text)
                ThisWid = SupExtStrings.ToInteger(DesWid.Text)
                UseChr = "D"

        End Select

        If TypSpc.Checked Then
            If ThisBeg > 0 And ThisWid > 0 Then
                ' The bar lines up under RulBot, whose first character is column 1. For example,
                ' Beg 9 and Wid 10 give 8 spaces then 10 "N"s. A begin or width of zero or less
                ' leaves the bar as it was.
                UseStr = StrDup(ThisBeg - 1, " ") & StrDup(ThisWid, UseChr)
                RulBar.Text = UseStr
            End If
        Else
            ' Column positions have no meaning for delimited text, so the bar is cleared.
            RulBar.Text = ""
        End If

    End Sub

#End Region

End Class
