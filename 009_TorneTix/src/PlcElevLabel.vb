Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' This form labels LWPOLYLINE entities by giving each one a linetype named after its elevation,
''' with that elevation drawn as embedded text.
''' </summary>
Public Class PlcElevLabel

    '
    'Elevation Labels - Place labels with elevations for polyline objects
    'this form manages the insert elevation label objects action
    '
    Dim IsInit As Boolean = True                         'True if form is initializing
    ''' <summary>
    ''' The list is replaced as a whole by each new selection, never appended to.
    ''' </summary>
    Dim OidLst As New List(Of ObjectId)                  'list to hold object ids
    ''' <summary>
    ''' This is used both as the registry subkey for the saved settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "PlcLabElv"                   'object key for this class


    '
    'From the list of selected objects, create the label for each.
    '
    Private Sub ProcessSelected()

        If IsInit Then Exit Sub
        ' SpcFrm is disabled for the whole run, so a value change raised while processing returns
        ' here instead of rebuilding the linetypes a second time.
        If SpcFrm.Enabled = False Then Exit Sub          'already processing

        If OidLst.Count > 0 Then                         'only when entities are selected

            SpcFrm.Enabled = False
            Try

            Dim LabLst As New List(Of String)            'string list of labels

            SelLab.Text = "(" & OidLst.Count & ") Objects Selected"
            'get the string representation of the precision using the number of decimal places to pad for integers
            Dim Precision As String = IIf(NumDec.Text = "0", "0", "0." & StrDup(NumDec.Text.ToInteger, "0"))

            Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

                'get the label list from the selected entities
                For Each OID As ObjectId In OidLst
                    ' The selection filters only admit LWPOLYLINE, which opens as Polyline, so
                    ' this cast matches.
                    Dim Plin As Polyline = OID.GetObject(OpenMode.ForWrite)
                    ' The formatted elevation is both the linetype name and the text drawn along
                    ' the line. For example, with NumDec "2" the pattern is "0.00" and elevation
                    ' 12.3 gives "12.30".
                    Dim LabVal As String = Plin.Elevation.ToString(Precision)
                    LabLst.CheckAdd(LabVal)

                    'change the linetype to continuous, this is important
                    'when linetypes that already exist are being reloaded!
                    Plin.Linetype = "Continuous"
                    ' With Plinegen set, the pattern runs continuously across vertices, so labels
                    ' do not restart at every vertex.
                    Plin.Plinegen = True
                Next

                'first thing we do is get rid of any loaded linetypes for the labels
                Dim ContId As ObjectId = SymbolUtilityServices.GetLinetypeContinuousId(ActDbs)
                Dim TabId As ObjectId = ActDbs.LinetypeTableId
                Dim LinTab As LinetypeTable = TabId.GetObject(OpenMode.ForWrite, False)
                ' Every linetype whose name matches a new label is removed, so the file load that
                ' follows defines it again with the current settings.
                For Each LinId As ObjectId In LinTab
                    Dim LinRcd As LinetypeTableRecord = Tx.GetObject(LinId, OpenMode.ForWrite, False)
                    ' Erased records stay in the table and are skipped here.
                    If LinRcd.IsErased Then Continue For
                    'if our label exists as a line type
                    If LabLst.Contains(LinRcd.Name) Then
                        'first find any objects with this line type
                        Dim TypVal As New List(Of TypedValue)
                        ' "*" matches any entity type, so only the linetype name below limits the
                        ' selection.
                        TypVal.Add(New TypedValue(DxfCode.Start, "*"))
                        TypVal.Add(New TypedValue(DxfCode.LinetypeName, LinRcd.Name))
                        Dim TypFlt As New SelectionFilter(TypVal.ToArray)
                        'return a selection of objects using this line type over all layers
                        Dim TypSel As PromptSelectionResult = ActEdt.SelectAll(TypFlt)
                        'if we got valid selection
                        If TypSel.Status = PromptStatus.OK Then
                            For Each OID As ObjectId In TypSel.Value.GetObjectIds
                                'set each objects linetype ID to continuous
                                Dim Ent As Entity = OID.GetObject(OpenMode.ForWrite)
                                ' Every entity is moved off the linetype before the record is
                                ' erased.
                                Ent.LinetypeId = ContId
                            Next
                        End If
                        'rename the linetype so we can erase it without crashing BricsCAD
                        LinRcd.Name = DateTimeKey(Nothing)
                        LinRcd.Erase()
                    End If
                Next

                'set temp name for line type file
                Dim TmpPth As String = IO.Path.GetTempPath & "tempfile.lin"
                'write the temporary linetypefile to disk
                Using WrtStm As StreamWriter = New StreamWriter(TmpPth, False, System.Text.Encoding.Default)
                    'write each label to the temp linetype file
                    For Each Lab As String In LabLst
                        Dim LabStr As String = ""
                        LabStr &= "A,"                        'alignment code (must be "A")
                        LabStr &= RunLen.Text                 'segment length (should be twice the length of the text)
                        LabStr &= ","
                        LabStr &= "-" & GapVal.Text           'gap between start of dash to start of text (makes room for offset)
                        LabStr &= ",["
                        LabStr &= """" & Lab & """"            'text of the label
                        LabStr &= ","
                        LabStr &= StyLst.Text                 'text style to use
                        LabStr &= ","
                        LabStr &= "S=" & SclVal.Text          'scale of text
                        LabStr &= ","
                        LabStr &= "R=" & RotVal.Text          'rotation angle of text (degrees)
                        LabStr &= ","
                        ' XofVal and YofVal have a minimum of 0, so the fixed "-" prefix always
                        ' yields a single minus sign.
                        LabStr &= "X=-" & XofVal.Text         'x coordinate offset of text
                        LabStr &= ","
                        LabStr &= "Y=-" & YofVal.Text         'y coordinate offset of text
                        LabStr &= "]"
                        LabStr &= ","
                        ' The trailing gap grows with the label length. For example, "125.50" is 6
                        ' characters, and 6 * 0.080 gives "-0.480". Len counts the decimal point
                        ' and any minus sign as well.
                        LabStr &= "-" & Format(Len(Lab) * WidVal.Text, "0.000")
                        'write name and description
                        WrtStm.WriteLine("*" & Lab & ",-----" & Lab & "-----")
                        'write the line type data into the file
                        WrtStm.WriteLine(LabStr)
                    Next
                    'close the file
                    WrtStm.Close()
                End Using

                'load the line type file into the database
                ActDbs.LoadLineTypeFile("*", TmpPth)
                'delete the temporary linetype file
                File.Delete(TmpPth)

                'associate the polylines with their line types
                For Each OID As ObjectId In OidLst
                    Dim Plin As Polyline = OID.GetObject(OpenMode.ForWrite)
                    ' This must use the same Precision as the first loop, so that the name matches
                    ' a linetype loaded from the temporary file.
                    Dim LabVal As String = Plin.Elevation.ToString(Precision)
                    ' The linetype is assigned by name, so it must already exist from the file
                    ' load above.
                    Plin.Linetype = LabVal
                    'set the scale for the entity
                    Plin.LinetypeScale = ObjScl.Text.ToDouble
                Next
                ' The entity changes and the linetype erasures are kept only if this commit is
                ' reached.
                Tx.Commit()
            End Using

            Finally
            ' This clears the re-entrancy guard checked at the top of the method.
            SpcFrm.Enabled = True
            End Try
        End If

        ' The screen is refreshed even when nothing is selected.
        ActEdt.UpdateScreen()

    End Sub

    '
    'When clicked - Show the help manual for this object
    '
    Private Sub Help_Click(sender As Object, e As EventArgs) Handles Help.Click
        '
        'Jump to the section on Placing Polyline labels given elevations.
        '
        ShowHelp(ActEdt, ObjKey)
    End Sub

    '
    'When clicked - Exit the current command
    '
    Private Sub DoExit_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles DoExit.Click
        'simply close this form
        Close()
    End Sub

    '
    'When changed - apply any changes
    '
    Private Sub GapVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles GapVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When closing
    '
    Private Sub MainForm_FormClosing(ByVal sender As System.Object, _
    ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        '
        'Dump the current command line options into the registry
        '
        RegPutValue("MapWorks", ObjKey, "RunLen", RunLen.Text)
        ' The values are saved as text and read back in MainForm_Load under the same keys.
        RegPutValue("MapWorks", ObjKey, "ObjScl", ObjScl.Text)
        RegPutValue("MapWorks", ObjKey, "GapVal", GapVal.Text)
        RegPutValue("MapWorks", ObjKey, "WidVal", WidVal.Text)
        RegPutValue("MapWorks", ObjKey, "SclVal", SclVal.Text)
        RegPutValue("MapWorks", ObjKey, "RotVal", RotVal.Text)
        RegPutValue("MapWorks", ObjKey, "XofVal", XofVal.Text)
        RegPutValue("MapWorks", ObjKey, "YofVal", YofVal.Text)
        RegPutValue("MapWorks", ObjKey, "StyLst", StyLst.Text)
        RegPutValue("MapWorks", ObjKey, "NumDec", NumDec.Text)

    End Sub

    '
    'Respond to key strokes
    '
    Private Sub MainForm_KeyDown(ByVal sender As System.Object, _
    ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        '
        'Respond to keystrokes: Esc = Close
        '
        If e.KeyCode = Keys.Escape Then
            ' This works while a child control has focus because KeyPreview is enabled at load.
            Me.Close()
        End If
    End Sub

    '
    'When loading
    '
    Private Sub MainForm_Load(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles MyBase.Load

        'theme the form
        If DarkTheme(ActEdt) Then SetDark(Me)

        'check for debugger
        If Not Diagnostics.Debugger.IsAttached Then
            'modify title
            Me.Text = "MapWorks " & Me.Text
        End If

        '
        'Load the previous Dialog box parameters from the registry
        '
        RunLen.Text = RegGetValue("MapWorks", ObjKey, "RunLen", "3.000")
        ' Each of these assignments fires ValueChanged. IsInit keeps ProcessSelected from running.
        ObjScl.Text = RegGetValue("MapWorks", ObjKey, "ObjScl", "1.000")
        GapVal.Text = RegGetValue("MapWorks", ObjKey, "GapVal", "0.135")
        WidVal.Text = RegGetValue("MapWorks", ObjKey, "WidVal", "0.080")
        SclVal.Text = RegGetValue("MapWorks", ObjKey, "SclVal", "0.100")
        RotVal.Text = RegGetValue("MapWorks", ObjKey, "RotVal", "0.000")
        XofVal.Text = RegGetValue("MapWorks", ObjKey, "XofVal", "0.100")
        YofVal.Text = RegGetValue("MapWorks", ObjKey, "YofVal", "0.050")
        NumDec.Text = RegGetValue("MapWorks", ObjKey, "NumDec", "0")

        '
        'Set the Text List on the Text Style Combo Box
        '
        Using tx As Transaction = ActDbs.TransactionManager.StartTransaction
            '
            'create a list of layers
            '
            SelLay.Items.AddRange(LayerList(ActDbs, False).ToArray)
            '
            'create a list of styles
            '
            StyLst.Items.AddRange(KeyArray(StyleDictionary(ActDbs, False)))
            ' The style is restored only after this point, because the combo items have to exist
            ' first.
            tx.Commit()
        End Using
        '
        'Re-load the last used values for style
        '
        'set last used items
        Dim StyleName As String = RegGetValue("MapWorks", ObjKey, "StyLst", "Standard")
        'if styles has the style
        If StyLst.Items.Contains(StyleName) Then
            ' A saved style that no longer exists in the drawing falls back to the first style in
            ' the list.
            StyLst.Text = StyleName
        Else
            'default to first
            StyLst.SelectedIndex = 0
        End If

        'enable key preview
        Me.KeyPreview = True

        ' This must stay last, so that no event raised during loading does any processing.
        IsInit = False

    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub ObjScl_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles ObjScl.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub RotVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles RotVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub RunLen_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles RunLen.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub SclVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles SclVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - select all objects using the new layer
    '
    Private Sub SelLay_SelectedIndexChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles SelLay.SelectedIndexChanged
        '
        'select only objects in the selected layer
        '
        Dim SelVls As New List(Of TypedValue)
        ' LWPOLYLINE on the chosen layer is searched across the whole drawing, without prompting.
        SelVls.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
        SelVls.Add(New TypedValue(DxfCode.LayerName, SelLay.Text))
        Dim SelFlt As New SelectionFilter(SelVls.ToArray)
        ' If nothing is found, the status is not OK and the previous selection is kept.
        Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(SelFlt)
        If SelRes.Status = PromptStatus.OK Then
            ' The new selection replaces the old one, and the labels are rebuilt at once.
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            SelLab.Text = "(" & OidLst.Count & ") Objects Selected"
            ProcessSelected()
        End If
    End Sub

    '
    'When clicked - Select polyline objects to label
    '
    Private Sub SelPol_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles SelPol.Click
        '
        'clear form
        '
        FormHide(ActEdt, Me, False)
        '
        'select valid objects
        '
        Dim SelVls As New List(Of TypedValue)
        SelVls.Add(New TypedValue(DxfCode.Start, "LWPOLYLINE"))
        EchoString(ActEdt, "DS> Select Objects ...", True)
        Dim SelFlt As New SelectionFilter(SelVls.ToArray)
        ' If the prompt is cancelled, the previous selection and its labels are left untouched.
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        If SelRes.Status = PromptStatus.OK Then
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            SelLab.Text = "(" & OidLst.Count & ") Objects Selected"
            ProcessSelected()
        End If
        '
        'show form
        '
        FormShow(ActEdt, Me, False)
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub StyLst_SelectedIndexChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles StyLst.SelectedIndexChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub WidVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles WidVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub XofVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles XofVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub

    '
    'When changed - Apply any changes to the current selection
    '
    Private Sub YofVal_ValueChanged(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles YofVal.ValueChanged
        '
        'update what is on the screen
        '
        ProcessSelected()
    End Sub


End Class
