Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

''' <summary>
''' Both commands tag their table with DSMW_UPDATE XData. The string after the app name ("LL1" or
''' "ST1") tells the two legends apart, so one of each is found per drawing.
''' </summary>
Public Module GenLegends

  Public Sub LtypeLegend()

    SetCommandHelp(ActEdt, "")

    Dim strKey As String = "GenLtpLeg"

    ' Check if table already exists

    Dim TabObj As ObjectId = ObjectId.Null

    ' Build selection filter

    Dim FilLst As New List(Of TypedValue)

    FilLst.Add(New TypedValue(DxfCode.Start, "ACAD_TABLE"))

    ' Only tables carrying DSMW_UPDATE XData pass the filter. The legend type is checked
    ' afterwards in the loop.
    FilLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))

    Dim FilTab As New SelectionFilter(FilLst.ToArray)

    ' Select all tagged tables

    Dim SS As Bricscad.EditorInput.PromptSelectionResult = ActEdt.SelectAll(FilTab)

    ' SelectAll returns an error status when nothing matches, which is treated the same as having
    ' no existing table.
    If SS.Status = PromptStatus.OK Then

      ' The transaction only exists so GetObject can open the objects for reading. It is never
      ' committed.
      Using ActDbs.TransactionManager.StartTransaction

        ' Step through each returned object

        For Each RecObj As ObjectId In SS.Value.GetObjectIds

          ' Get the XData back

          Dim aryXType() As Short = Nothing

          Dim aryXData() As Object = Nothing

          ' Is it our Table

          If XdataGet(RecObj.GetObject(OpenMode.ForRead), "DSMW_UPDATE", aryXType, aryXData) AndAlso aryXData(1) = "LL1" Then

            ' The first matching table wins. Further tables with the same tag are ignored.
            TabObj = RecObj

            Exit For

          End If

        Next

      End Using

    End If

    ' Create a new table if none exists

    If TabObj.IsNull Then

      Dim Ltp_SCA As Single = 0.0!

      Dim Ltp_HEI As Single = 0.0!

      Dim Ltp_WID As Single = CSng(Application.GetSystemVariable("LTSCALE"))

      ' Set Default Sizes

      If Application.GetSystemVariable("MSLTSCALE") = 0 Then

        ' With MSLTSCALE off, LTSCALE 400 gives scale 0.5 and height 40. With it on, LTSCALE 20
        ' gives scale 1.0 and height 2.
        Ltp_SCA = CSng(Ltp_WID / 800.0)

        Ltp_HEI = 40

      Else

        Ltp_SCA = CSng(Ltp_WID / 20.0)

        Ltp_HEI = 2

      End If

      Dim Ltp_PFX As String = RegGetValue("MapWorks", strKey, "PreStr", "ZLT-")

      ' The example width defaults to the text height derived above when no value has been stored
      ' yet.
      Dim Ltp_LEN As Single = RegGetValue("MapWorks", strKey, "ExaWid", Ltp_HEI)

      Dim Ltp_DES As String = RegGetValue("MapWorks", strKey, "ColDes", "Yes")

      Dim blnSld As Boolean = False

      ' Each keyword changes one setting and repeats the prompt. Any other result ends
      ' the loop.
      While blnSld = False

        ' Display the Current Settings

        EchoString(ActEdt, $"DS> Prefix:{Ltp_PFX}, Width:{Ltp_LEN.ToString("0.0")}, Scale:{Ltp_SCA.ToString("0.0000")}, Description:{Ltp_DES}", True)

        ' Request the insertion point of the table

        Dim KEY_ORG As New PromptPointOptions(vbCrLf & "DS> Upper Left Corner:")

        KEY_ORG.Keywords.Add("Prefix")

        KEY_ORG.Keywords.Add("Width")

        KEY_ORG.Keywords.Add("Scale")

        KEY_ORG.Keywords.Add("Desc")

        ' The settings reach the registry only when a corner is picked. Enter ends the command
        ' without a table and without saving. The scale is never stored in the registry; it is
        ' recomputed from LTSCALE on each run and kept only in the table's XData.
        Dim PPR As PromptPointResult = ActEdt.GetPoint(KEY_ORG)

        ' Check Status

        If PPR.Status = PromptStatus.OK Then

          ' Save Registry Default

          RegPutValue("MapWorks", strKey, "PreStr", Ltp_PFX)

          RegPutValue("MapWorks", strKey, "ExaWid", Ltp_LEN)

          RegPutValue("MapWorks", strKey, "ColDes", Ltp_DES)

          Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Get the Model Space Block Table Record

            ModelSpace(ActDbs, OpenMode.ForWrite)

            ' Get the current space

            Dim ModSpc As BlockTableRecord = ActDbs.CurrentSpaceId.GetObject(OpenMode.ForWrite)

            ' Setup Table Columns

            Dim TabCol As TableColumn = Nothing

            Dim TabLst As List(Of TableColumn) = New List(Of TableColumn)

            TabCol.ColNam = "Example"

            TabCol.ColWid = 10

            TabCol.ColAli = CellAlignment.TopCenter

            TabLst.Add(TabCol)

            TabCol.ColNam = "Name"

            TabCol.ColWid = 10

            TabCol.ColAli = CellAlignment.TopLeft

            TabLst.Add(TabCol)

            ' Check if adding description

            If Ltp_DES = "Yes" Then

              TabCol.ColNam = "Description"

              TabCol.ColWid = 30

              TabCol.ColAli = CellAlignment.TopLeft

              TabLst.Add(TabCol)

            End If

            ' Create the table

            Dim LtpTab As Table = New Table

            ' Locate the top left corner

            LtpTab.Position() = PPR.Value

            ' Initialize the table

            SupExtTable.Initialize(LtpTab, "Linetype Table", TabLst)

            ' Add to space

            ModSpc.AppendEntity(LtpTab)

            ACTTRN.AddNewlyCreatedDBObject(LtpTab, True)

            ' Register Application

            RegAppAdd(ActDbs, "DSMW_UPDATE")

            ' Add Xdata

            Dim ResBuf As ResultBuffer = New ResultBuffer

            ' The application name is registered before the XData is set, because XData naming an
            ' unregistered application is rejected. Layout: app name, type tag "LL1" (the value
            ' the search tests at index 1), prefix, example width, scale.
            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))

            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "LL1"))

            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Ltp_PFX))

            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, Ltp_LEN))

            ResBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, Ltp_SCA))

            ' ObjectUpdate fills the table inside this transaction, so the table, its XData and
            ' its contents are committed together.
            LtpTab.XData = ResBuf

            ' Fill the table contents

            AppCommand.ObjectUpdate(LtpTab.ObjectId)

            ' Save the changes

            ACTTRN.Commit()

          End Using

          ' End while loop

          blnSld = True

        ElseIf PPR.Status = PromptStatus.Keyword Then

          Select Case PPR.StringResult

            Case "Prefix"

              ' Request a Prefix String

              Dim KEY_PFX As New PromptStringOptions(vbCrLf & "DS> Prefix String:")

              ' Set the default string

              KEY_PFX.DefaultValue = Ltp_PFX

              Dim STR_PFX As PromptResult = ActEdt.GetString(KEY_PFX)

              If STR_PFX.Status = PromptStatus.OK Then

                Ltp_PFX = STR_PFX.StringResult

              End If

            Case "Width"

              ' Request the width of the example

              Dim DBL_WID As New PromptDoubleOptions(vbCrLf & "DS> Example Width:")

              DBL_WID.DefaultValue = Ltp_LEN

              Dim PDR As PromptDoubleResult = ActEdt.GetDouble(DBL_WID)

              If PDR.Status = PromptStatus.OK Then

                ' The entered double is narrowed to Single to match how the value is held and
                ' written.
                Ltp_LEN = CSng(PDR.Value)

              End If

            Case "Scale"

              Dim DBL_SCA As New PromptDoubleOptions(vbCrLf & "DS> Scale Factor:")

              DBL_SCA.DefaultValue = Ltp_SCA

              Dim DBL_ZAR As PromptDoubleResult = ActEdt.GetDouble(DBL_SCA)

              If DBL_ZAR.Status = PromptStatus.OK Then

                Ltp_SCA = CSng(DBL_ZAR.Value)

              End If

            Case "Desc"

              ' Description Yes/No

              Ltp_DES = IIf(Ltp_DES = "Yes", "No", "Yes")

          End Select

        Else

          ' Enter, Escape or any other result ends the command without creating a table.
          blnSld = True

        End If

      End While

      ' Update Existing Table and display a message

    Else

      ' An existing table is refreshed from the settings held in its own XData. The registry
      ' settings are not read and nothing is prompted.
      EchoString(ActEdt, "DS> Updating Existing Linetype Table ...", False)

      Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

        ' Update the Table

        AppCommand.ObjectUpdate(TabObj)

        ' Save the changes

        ACTTRN.Commit()

      End Using

      ' Display the completion message

      EchoString(ActEdt, "DS> Updating Existing Linetype Table ... Done.", True)

    End If

  End Sub

  ''' <summary>
  ''' Creation options are offered only while no ST1 table exists. Edit and List are always offered,
  ''' and Update only once a table has been found.
  ''' </summary>
  Public Sub SymbolLegend()

    SetCommandHelp(ActEdt, "")

    Dim strKey As String = "GenSymLeg"

    ' Check if table already exists

    Dim TabObj As ObjectId = ObjectId.Null

    ' Build selection filter

    Dim FilLst As New List(Of TypedValue)

    FilLst.Add(New TypedValue(DxfCode.Start, "ACAD_TABLE"))

    FilLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))

    Dim FilTab As New SelectionFilter(FilLst.ToArray)

    ' Select all tagged tables

    Dim SS As Bricscad.EditorInput.PromptSelectionResult = ActEdt.SelectAll(FilTab)

    If SS.Status = PromptStatus.OK Then

      Using ActDbs.TransactionManager.StartTransaction

        ' Step through each returned object

        For Each recObj As ObjectId In SS.Value.GetObjectIds

          ' Get the XData back

          Dim aryXType() As Short = Nothing

          Dim aryXData() As Object = Nothing

          ' Is it our Table

          If XdataGet(recObj.GetObject(OpenMode.ForRead), "DSMW_UPDATE", aryXType, aryXData) AndAlso aryXData(1) = "ST1" Then

            TabObj = recObj

            Exit For

          End If

        Next

      End Using

    End If

    ' Get the Last Settings In the Registry
    Dim Sym_INS As String = RegGetValue("MapWorks", strKey, "IncIns", "Yes")

    Dim Sym_PNT As String = RegGetValue("MapWorks", strKey, "IncPnt", "Yes")

    Dim Sym_CNT As String = RegGetValue("MapWorks", strKey, "ColCnt", "Yes")

    Dim Sym_DES As String = RegGetValue("MapWorks", strKey, "ColDes", "Yes")

    ' The scale defaults to 0 when nothing is stored. It is written to the XData as given.
    Dim Sym_SCA As Single = RegGetValue("MapWorks", strKey, "UseScl", 0.0)

    Dim blnSld As Boolean = False

    ' The loop ends after a table is added or on any non-OK result, including Enter. Edit, List,
    ' Update and the toggles return to the prompt.
    While blnSld = False

      ' Create a prompt for the keywords

      Dim KEY_CHR As New PromptKeywordOptions(vbCrLf & "DS> Option")

      ' Is this a new table

      If TabObj.IsNull Then

        'Display the Current Settings

        EchoString(ActEdt, $"DS> Include Inserts:{Sym_INS}, Points:{Sym_PNT}, Count:{Sym_CNT}, Desc:{Sym_DES}, Scale:{Sym_SCA.ToString("N2")}", True)

        KEY_CHR.Keywords.Add("Add")

        KEY_CHR.Keywords.Add("Count")

        KEY_CHR.Keywords.Add("Desc")

        KEY_CHR.Keywords.Add("Inserts")

        KEY_CHR.Keywords.Add("Points")

        KEY_CHR.Keywords.Add("Scale")

      End If

      ' Add Common Keywords

      KEY_CHR.Keywords.Add("Edit")

      KEY_CHR.Keywords.Add("List")

      ' Add Update Command if Available

      If TabObj.IsValid Then KEY_CHR.Keywords.Add("Update")

      ' Add a return

      KEY_CHR.AllowNone = True

      Dim KEY_RES As PromptResult = ActEdt.GetKeywords(KEY_CHR)

      ' Settings are written before the chosen keyword is applied, so a toggle reaches the
      ' registry only when another option is picked afterwards. Toggling and then pressing Enter
      ' leaves the change unsaved.
      If KEY_RES.Status = PromptStatus.OK And KEY_RES.StringResult.IsValid Then

        ' Save Registry Default

        RegPutValue("MapWorks", strKey, "IncIns", Sym_INS)

        RegPutValue("MapWorks", strKey, "IncPnt", Sym_PNT)

        RegPutValue("MapWorks", strKey, "ColCnt", Sym_CNT)

        RegPutValue("MapWorks", strKey, "ColDes", Sym_DES)

        RegPutValue("MapWorks", strKey, "UseScl", Sym_SCA)

        Select Case KEY_RES.StringResult

          Case "Add"

            ' Request the insertion point of the table
            Dim KEY_ORG As New PromptPointOptions(vbCrLf & "DS> Upper Left Corner:")

            Dim PPR As PromptPointResult = ActEdt.GetPoint(KEY_ORG)

            If PPR.Status = PromptStatus.OK Then

              Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Get the Model Space Block Table Record

                ModelSpace(ActDbs, OpenMode.ForWrite)

                ' Get the current space

                Dim BlkTes As ObjectId = ActDbs.CurrentSpaceId

                Dim ModSpc As BlockTableRecord = BlkTes.GetObject(OpenMode.ForWrite)

                Dim TabCol As TableColumn = Nothing

                Dim TabLst As List(Of TableColumn) = New List(Of TableColumn)

                ' Setup Table Columns

                TabCol.ColNam = "Symbol"

                TabCol.ColWid = 7

                TabCol.ColAli = CellAlignment.TopCenter

                TabLst.Add(TabCol)

                TabCol.ColNam = "Name"

                TabCol.ColWid = 12

                TabCol.ColAli = CellAlignment.TopLeft

                TabLst.Add(TabCol)

                ' Check if adding count

                If Sym_CNT = "Yes" Then

                  TabCol.ColNam = "Count"

                  TabCol.ColWid = 6

                  TabCol.ColAli = CellAlignment.TopRight

                  TabLst.Add(TabCol)

                End If

                ' Check if adding description

                If Sym_DES = "Yes" Then

                  TabCol.ColNam = "Description"

                  TabCol.ColWid = 24

                  TabCol.ColAli = CellAlignment.TopLeft

                  TabLst.Add(TabCol)

                End If

                ' Create the table

                Dim SymTab As Table = New Table

                ' Locate the top left corner

                SymTab.Position() = PPR.Value

                ' Initialize the table

                SupExtTable.Initialize(SymTab, "Symbol Table", TabLst)

                ' Add to space

                ModSpc.AppendEntity(SymTab)

                ACTTRN.AddNewlyCreatedDBObject(SymTab, True)

                ' Save the object Id

                TabObj = SymTab.ObjectId

                ' Register Application

                RegAppAdd(ActDbs, "DSMW_UPDATE")

                ' Add Xdata

                Dim ResBuf As ResultBuffer = New ResultBuffer

                ResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))

                ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "ST1"))

                ' Inserts and points are stored as single upper-case letters (Y or N). Count and
                ' description are not stored here; they only decide which columns exist. An empty
                ' registry value would make Substring fail.
                ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Sym_INS.Substring(0, 1).ToUpper))

                ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Sym_PNT.Substring(0, 1).ToUpper))

                ResBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, Sym_SCA))

                SymTab.XData = ResBuf

                AppCommand.ObjectUpdate(SymTab.ObjectId)

                ' Save the changes

                ACTTRN.Commit()

              End Using

              ' End while loop
              blnSld = True

            End If

          Case "Count"

            ' Toggle the count column on/off
            Sym_CNT = IIf(Sym_CNT = "Yes", "No", "Yes")

          Case "Desc"

            ' Toggle the description column on/off
            Sym_DES = IIf(Sym_DES = "Yes", "No", "Yes")

          Case "Edit"

            ' Request the block name to edit

            Dim STR_BNM As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Block Name:")

            Dim BNM_RES As PromptResult = ActEdt.GetString(STR_BNM)

            If BNM_RES.Status = PromptStatus.OK Then

              ' Set variable to hold name

              Dim strBNM As String = BNM_RES.StringResult

              ' The description is read in one transaction and written in another, so no
              ' transaction is open while the input window is shown.
              Dim strDes As String = ""

              Dim blnFound As Boolean = False

              Dim BlkRec As BlockTableRecord = Nothing

              ' check for block definition

              Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Get the block record if it exist

                BlkRec = ActDbs.BlockRecByName(strBNM, OpenMode.ForRead)

                ' Check if found

                If Not BlkRec Is Nothing Then
                  strDes = BlkRec.Comments
                  blnFound = True
                End If

                ' Save any changes

                ACTTRN.Commit()

              End Using

              ' An unknown block name only echoes a warning. Nothing is changed.
              If blnFound Then

                ' Request a new description

                Dim strNew As String = InputWindow("New Description:", "Block Legend", strDes, Center(WindowsRect(ActEdt)))

                If strNew.IsValid Then

                  Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

                    ActDbs.BlockRecByName(strBNM, OpenMode.ForWrite).Comments = strNew

                    ' Save any changes

                    ACTTRN.Commit()

                  End Using

                End If

              Else

                ' Display a warning

                EchoString(ActEdt, "DS> Block Name [" & strBNM & "] Not Found !!!", True)

              End If

            End If

          Case "Inserts"

            ' Toggle inserts in or ex

            Sym_INS = IIf(Sym_INS = "Yes", "No", "Yes")

          Case "List"

            ' Request a name filter

            Dim STR_FIL As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Name Filter:") With {.DefaultValue = "*"}

            Dim FIL_RES As PromptResult = ActEdt.GetString(STR_FIL)

            If FIL_RES.Status = PromptStatus.OK Then

              Dim strNam As String = FIL_RES.StringResult

              Using BLKDGV As DataGridView = New DataGridView

                BLKDGV.AllowUserToAddRows = False

                BLKDGV.RowHeadersVisible = False

                ' Add the Columns

                BLKDGV.Columns.Add("COL000", "Name")

                BLKDGV.Columns.Add("COL000", "Description")

                BLKDGV.Tag = "Block Description Report"

                Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

                  ' Open the Block Table

                  Dim BLKTAB As BlockTable = ActDbs.BlockTableId.GetObject(OpenMode.ForRead)

                  ' Enumerate the Block Definitions

                  For Each recObj As ObjectId In BLKTAB

                    Dim recBLK As BlockTableRecord = recObj.GetObject(OpenMode.ForRead)

                    ' Like uses VB pattern matching (*, ?, #, [ ]), so the default "*" lists every
                    ' name. Names starting with "*" are the model/paper space and anonymous
                    ' blocks, and are left out.
                    If recBLK.Name Like strNam AndAlso Not recBLK.Name.StartsWith("*") Then

                      BLKDGV.Rows.Add(New Object() {recBLK.Name, recBLK.Comments})

                    End If

                  Next

                  ' Save any changes

                  ACTTRN.Commit()

                End Using

                ' When nothing matches, no grid is shown and no message is given.
                If BLKDGV.RowCount > 0 Then

                  ' Sort by Name

                  Sort(BLKDGV, 0, "A")

                  ' Display Grid

                  PromptOutput(BLKDGV)

                End If

              End Using

            End If

          Case "Points"

            ' Toggle points in or ex

            Sym_PNT = IIf(Sym_PNT = "Yes", "No", "Yes")

          Case "Scale"

            Dim DBL_SCA As New PromptDoubleOptions(vbCrLf & "DS> Scale:")

            DBL_SCA.DefaultValue = Sym_SCA.ToDouble

            ' Enter keeps the current scale.
            DBL_SCA.UseDefaultValue = True

            Dim DBL_SCA_RES As PromptDoubleResult = ActEdt.GetDouble(DBL_SCA)

            If DBL_SCA_RES.Status = PromptStatus.OK Then

              Sym_SCA = CSng(DBL_SCA_RES.Value)

            End If

          ' The refresh uses the settings stored in the table's XData, not the toggles shown
          ' above. The prompt repeats afterwards.
          Case "Update"

            EchoString(ActEdt, "DS> Updating Existing Symbol Table ...", False)

            Using ACTTRN As Transaction = ActDbs.TransactionManager.StartTransaction

              ' Update the Table

              AppCommand.ObjectUpdate(TabObj)

              ' Save the changes

              ACTTRN.Commit()

            End Using

            ' Display the completion message

            EchoString(ActEdt, "DS> Updating Existing Symbol Table ... Done.", True)

        End Select

      Else

        blnSld = True

      End If

    End While
  End Sub

End Module
