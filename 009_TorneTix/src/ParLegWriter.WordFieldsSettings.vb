' Sends the rich text editor's contents to Word, turns numeric strings into English words, and
' runs the settings page of the legal description writer. The settings live in two places: the
' LegSet object shown in PrpGrd, and the VarDic dictionary, which also holds one HTML template per
' TplNam key. PrpFieldsGet copies LegSet into VarDic before saving or exporting. PrpFieldsSet
' copies VarDic back into LegSet after the import, undo and reset loads. Each reload sets TplTyp
' to -1 and then to 0, so the selection handler refills the keyword list and the editor.
Imports System
Imports System.Math
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Partial Public Class ParLegWriter
    Inherits Form

    ''' <summary>
    ''' KeyWds lists keyword entries as "[Token]  description" strings, and KeyIns pastes the chosen
    ''' token into SetRtb.
    ''' </summary>
    Public WithEvents KeyWds As ComboBox
    Public WithEvents KeyIns As Button

#Region "MS Word"

    ''' <summary>
    ''' Attaches to a running Word instance, or starts one, then pastes RtfBox's full contents into
    ''' Word through the clipboard, replacing whatever the clipboard held.
    ''' </summary>
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click

        Cursor = Cursors.WaitCursor

        Try

            Dim AppWrd As Object
            Try
                ' GetActiveObject throws when no Word instance is registered. A new instance has
                ' no open document, so the catch makes it visible and adds a blank one before
                ' anything is pasted. The calls are late-bound through Object.
                AppWrd = Marshal.GetActiveObject("Word.Application")
            Catch GetErr As Exception
                AppWrd = Activator.CreateInstance (Type.GetTypeFromProgID("Word.Application"))
                AppWrd.Application.Visible = True
                AppWrd.Documents.Add
            End Try

            DoEvents()

            If AppWrd IsNot Nothing Then
                ' IsInit is raised only around SelectAll; it is the same flag SetRtb_Validated
                ' checks before skipping its work.
                IsInit = True
                RtfBox.SelectAll()
                IsInit = False
                RtfBox.Copy
                ' Direction 1 is Word's collapse-to-start, so the paste is inserted at the caret
                ' instead of replacing selected text in Word.
                AppWrd.Selection.Collapse(Direction := 1)
                AppWrd.Selection.Paste
            End If

        Catch Ex As Exception
            ' Any failure, including Word not being installed, is written to the active editor
            ' through EchoString instead of being rethrown, so the cursor reset below still runs.
            EchoString(ActEdt(), Ex.ToString, True)
        End Try

        Cursor = Cursors.Default

    End Sub

#End Region

#Region "FLD_WRT - FIELD WRITER STRING FUNCTIONS"

#Region "FLD_NUM - NUMBER TO TEXT CONVERSION"
    ''' <summary>
    ''' Built lazily by BuildArray: indexes 0 to 19 hold the words for those numbers, and 20 to 27
    ''' hold the tens from Twenty to Ninety.
    ''' </summary>
    Private NumberText As String()
    ''' <summary>
    ''' ChkDol picks the output style: "and" puts "and" after hundreds, "check" ends with "and
    ''' NN/100", "dollar" spells out dollars and cents, and anything else reads the fraction digit
    ''' by digit after "Point". Bad input returns an "Error - ..." string instead of throwing. Up to
    ''' 18 integer digits are accepted.
    ''' </summary>
    Private Function NumberAsText(NumberIn As Object, Optional ChkDol As String = "") As String
        Dim ModDex As Integer
        Dim WriDex As Integer
        Dim Thousan As Long
        Dim FetInt As String
        Dim CurDex As Long
        Dim MinInt As String = ""
        Dim FetDec As String = ""
        Dim UseAnd As Boolean
        Dim UseDol As Boolean
        Dim ChkNum As Boolean
        Dim TriNum As Long
        Dim FetStr As String = ""
        Dim CurStr As String = ""
        UseAnd = ( ChkDol.ToLower = "and" )
        UseDol = ( ChkDol.ToLower = "dollar" )
        ' ChkNum is true in dollar mode too, so dollar amounts get the same rounding to cents as
        ' checks.
        ChkNum = ( ( ChkDol.ToLower = "check" ) Or ( ChkDol.ToLower = "dollar" ) )
        If NumberText Is Nothing Then BuildArray()
        NumberIn = Trim(NumberIn)
        If Not IsNumeric(NumberIn) Then
            NumberAsText = "Error - Number improperly formed"
            Exit Function
        End If
        ' WriDex is the decimal point's position. With no point it is set one past the end, so the
        ' comma scan still starts at the last integer character.
        WriDex = InStr(NumberIn, ".")
        If WriDex > 0 Then
            FetDec = Mid(NumberIn, WriDex + 1)
            FetInt = Strings.Left(NumberIn, WriDex - 1)
        Else
            WriDex = Len(NumberIn) + 1
            FetInt = NumberIn
        End If
        ' Rejects doubled commas, a comma next to the point, and any comma in the fraction. Each
        ' InStr result is nonzero when found, which makes the Or true.
        If InStr(NumberIn, ",,") Or InStr(NumberIn, ",.") Or InStr(NumberIn, ".,") Or InStr(FetDec, ",") Then
            NumberAsText = "Error - Improper use of commas"
            Exit Function
        End If
        If InStr(NumberIn, ",") Then
            TriNum = 0
            FetInt = ""
            ' Scans the integer part from right to left, stripping commas. Each comma must have a
            ' multiple of three digits to its right. For "12,34", WriDex is 6, the comma is at 3
            ' and TriNum is 1, so 6-3-1 = 2 fails the check.
            For ModDex = WriDex - 1 To 1 Step -1
                If Mid(NumberIn, ModDex, 1) Like "[,]" Then
                    TriNum = TriNum + 1
                    If (WriDex - ModDex - TriNum) Mod 3 Then
                        NumberAsText = "Error - Improper use of commas"
                        Exit Function
                    End If
                Else
                    FetInt = Mid(NumberIn, ModDex, 1) & FetInt
                End If
            Next
        End If
        ' A leading sign becomes a "Minus " or "Plus " prefix that is added only at the very end.
        If Strings.Left(FetInt, 1) Like "[+-]" Then
            MinInt = IIf(Strings.Left(FetInt, 1) = "-", "Minus ", "Plus ")
            FetInt = Mid(FetInt, 2)
        End If
        If ChkNum Then
            ' Rounds the fraction to two digits, so ".456" becomes "46". A fraction of .995 or
            ' more formats as "1.00", which leaves "00" and carries one into the integer string by
            ' hand: "129" becomes "130" and "999" becomes "1000". An empty integer becomes "1", so
            ' ".999" in check mode reads "One and 00/100".
            Dim Rounder As Decimal = Val("." & FetDec)
            FetDec = Mid(Format(Rounder, "0.00"), 3, 2)
            If Rounder >= 0.995 Then
                If FetInt = StrDup(Len(FetInt), "9") Then
                    FetInt = "1" & StrDup(Len(FetInt), "0")
                Else
                    For ModDex = Len(FetInt) To 1 Step -1
                        If Mid(FetInt, ModDex, 1) = "9" Then
                            Mid(FetInt, ModDex, 1) = "0"
                        Else
                            Mid(FetInt, ModDex, 1) = Val(Mid(FetInt, ModDex, 1)) + 1
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        ' The last nine digits stay in FetInt and any higher digits go to CurStr. For example,
        ' "1234567890123" splits into "1234" and "567890123". More than nine digits in CurStr is
        ' rejected.
        If Len(FetInt) > 9 Then
            CurStr = Strings.Left(FetInt, Len(FetInt) - 9)
            FetInt = Strings.Right(FetInt, 9)
        End If
        If Len(CurStr) > 9 Then
            NumberAsText = "Error - Number too large"
            Exit Function
        End If
        ' Both parts must be all digits, with CurStr allowed to be empty. This rejects forms
        ' IsNumeric accepts, such as exponent notation.
        If Not FetInt Like StrDup(Len(FetInt), "#") Or Not (CurStr Like StrDup(Len(CurStr), "#") Or Not Len(CurStr) > 0) Then
            NumberAsText = "Error - Number improperly formed"
            Exit Function
        End If
        Thousan = 0
        ' CurStr is named in groups of three as Quadrillion, Trillion and Billion. For example,
        ' "1234" gives "One Trillion Two Hundred Thirty Four Billion ".
        If CurStr.Length > 0 Then Thousan = CurStr
        If Thousan > 999999 Then
            CurDex = Thousan \ 1000000
            FetStr = HundredsTensUnits(CurDex) & "Quadrillion "
            Thousan = Thousan - CurDex * 1000000
        End If
        If Thousan > 999 Then
            CurDex = Thousan \ 1000
            FetStr = FetStr & HundredsTensUnits(CurDex) & "Trillion "
            Thousan = Thousan - CurDex * 1000
        End If
        If Thousan > 0 Then
            FetStr = FetStr & HundredsTensUnits(Thousan) & "Billion "
        End If
        If FetInt.Length > 0 Then Thousan = FetInt Else Thousan = 0
        ' "Zero" is written only when both the low nine digits and the high part are zero.
        If Thousan = 0 And CurStr = "" Then
            FetStr = "Zero "
        End If
        If Thousan > 999999 Then
            CurDex = Thousan \ 1000000
            FetStr = FetStr & HundredsTensUnits(CurDex) & "Million "
            Thousan = Thousan - CurDex * 1000000
        End If
        If Thousan > 999 Then
            CurDex = Thousan \ 1000
            FetStr = FetStr & HundredsTensUnits(CurDex) & "Thousand "
            Thousan = Thousan - CurDex * 1000
        End If
        If Thousan > 0 Then
            ' "and" is dropped for a plain number under 100, so 42 in "and" mode reads "Forty Two"
            ' instead of "and Forty Two".
            If FetInt < 100 And CurStr = "" Then UseAnd = False
            FetStr = FetStr & HundredsTensUnits(Thousan, UseAnd)
        End If
        If UseDol Then
            ' The two cent digits are converted as a number: "05" gives "Five " and "00" gives "",
            ' which leaves out the cents clause. For example, 1.01 reads "One Dollar and One
            ' Cent".
            Dim ChkDec As String = HundredsTensUnits(FetDec)
            If FetStr = "One " Then
                FetStr = FetStr & "Dollar"
            Else
                FetStr = FetStr & "Dollars"
            End If
            If Len(ChkDec) > 0 Then
                FetStr = FetStr & " and " & ChkDec
                If ChkDec = "One " Then
                    FetStr = FetStr & "Cent"
                Else
                    FetStr = FetStr & "Cents"
                End If
            End If
        ElseIf ChkNum Then
            ' FetDec is already two digits after rounding, so 1234.5 reads "One Thousand Two
            ' Hundred Thirty Four and 50/100".
            FetStr = FetStr & "and " & Strings.Left(FetDec & "00", 2)
            FetStr = FetStr & "/100"
        Else
            If Len(FetDec) > 0 Then
                FetStr = FetStr & "Point"
                For ModDex = 1 To Len(FetDec)
                    ' Each fraction character indexes NumberText as a digit, so "3.14" reads
                    ' "Three Point One Four".
                    FetStr = FetStr & " " & NumberText(Mid(FetDec, ModDex, 1))
                Next
            End If
        End If
        ' Results without a fraction keep the trailing space added after each word.
        NumberAsText = MinInt & FetStr
    End Function

    Private Sub BuildArray()
        ReDim NumberText(27)
        NumberText(0) = "Zero"
        NumberText(1) = "One"
        NumberText(2) = "Two"
        NumberText(3) = "Three"
        NumberText(4) = "Four"
        NumberText(5) = "Five"
        NumberText(6) = "Six"
        NumberText(7) = "Seven"
        NumberText(8) = "Eight"
        NumberText(9) = "Nine"
        NumberText(10) = "Ten"
        NumberText(11) = "Eleven"
        NumberText(12) = "Twelve"
        NumberText(13) = "Thirteen"
        NumberText(14) = "Fourteen"
        NumberText(15) = "Fifteen"
        NumberText(16) = "Sixteen"
        NumberText(17) = "Seventeen"
        NumberText(18) = "Eighteen"
        NumberText(19) = "Nineteen"
        NumberText(20) = "Twenty"
        NumberText(21) = "Thirty"
        NumberText(22) = "Forty"
        NumberText(23) = "Fifty"
        NumberText(24) = "Sixty"
        NumberText(25) = "Seventy"
        NumberText(26) = "Eighty"
        NumberText(27) = "Ninety"
    End Sub

    ''' <summary>
    ''' Converts 0 to 999 into words, each followed by a space, and returns "" for 0. Tens above
    ''' twenty use NumberText(tens + 18), since Twenty sits at 20. With UseAnd, 345 gives "Three
    ''' Hundred and Forty Five ", and a remainder with no hundreds gets "and " on its own, so 1005
    ''' reads "One Thousand and Five ".
    ''' </summary>
    Private Function HundredsTensUnits(TestValue As Integer, Optional UseAnd As Boolean = False) As String
        Dim TestIndex As Integer
        HundredsTensUnits = ""
        If TestValue > 99 Then
            TestIndex = TestValue \ 100
            HundredsTensUnits = NumberText(TestIndex) & " Hundred "
            TestValue = TestValue - TestIndex * 100
        End If
        If UseAnd And TestValue > 0 Then
            HundredsTensUnits = HundredsTensUnits & "and "
        End If
        If TestValue > 20 Then
            TestIndex = TestValue \ 10
            HundredsTensUnits = HundredsTensUnits & NumberText(TestIndex + 18) & " "
            TestValue = TestValue - TestIndex * 10
        End If
        If TestValue > 0 Then
            HundredsTensUnits = HundredsTensUnits & NumberText(TestValue) & " "
        End If
    End Function
#End Region

    Private Sub KeyIns_Click(sender As Object, e As EventArgs) Handles KeyIns.Click
        ' The token taken from between the brackets is rewrapped and pasted through the clipboard,
        ' replacing its contents. The paste lands at the caret that SetRtb_GotFocus restores.
        Dim InsKey As String = Extract(KeyWds.Text, "[", "]")
        My.Computer.Clipboard.SetText("[" & InsKey & "]")
        SetRtb.Focus()
        SetRtb.Paste()
    End Sub

    ''' <summary>
    ''' Copies every LegSet property into VarDic under a fixed key. The three list-backed settings
    ''' are stored as their index in CasLst, DesLst or RawLst, and a value not in its list is stored
    ''' as -1.
    ''' </summary>
    Private Sub PrpFieldsGet()
        VarDic("BrgNor") = LegSet.BrgNor
        VarDic("BrgSou") = LegSet.BrgSou
        VarDic("BrgEas") = LegSet.BrgEas
        VarDic("BrgWes") = LegSet.BrgWes
        VarDic("BrgDeg") = LegSet.BrgDeg
        VarDic("BrgMin") = LegSet.BrgMin
        VarDic("BrgSec") = LegSet.BrgSec
        VarDic("PrcAng") = LegSet.PrcAng
        VarDic("PrcDis") = LegSet.PrcDis
        VarDic("PrcCrd") = LegSet.PrcCrd
        VarDic("PrcAr1") = LegSet.PrcAr1
        VarDic("PrcAr2") = LegSet.PrcAr2
        VarDic("UseCom") = LegSet.UseCom
        VarDic("HunWds") = LegSet.HunWds
        VarDic("WrdBrg") = LegSet.WrdBrg
        VarDic("WrdDis") = LegSet.WrdDis
        VarDic("WrdCrd") = LegSet.WrdCrd
        VarDic("WrdAr1") = LegSet.WrdAr1
        VarDic("WrdAr2") = LegSet.WrdAr2
        VarDic("CrdNor") = LegSet.CrdNor
        VarDic("CrdNoe") = LegSet.CrdNoe
        VarDic("CrdEas") = LegSet.CrdEas
        VarDic("CrdSoe") = LegSet.CrdSoe
        VarDic("CrdSou") = LegSet.CrdSou
        VarDic("CrdSow") = LegSet.CrdSow
        VarDic("CrdWes") = LegSet.CrdWes
        VarDic("CrdNow") = LegSet.CrdNow
        VarDic("CrdOvr") = LegSet.CrdOvr
        VarDic("DesCas") = CasLst.IndexOf(LegSet.CasStr)
        VarDic("DesRad") = LegSet.DesRad
        VarDic("DesSrc") = DesLst.IndexOf(LegSet.DesSrc)
        VarDic("LinBrk") = LegSet.LinBrk
        VarDic("RawOpt") = RawLst.IndexOf(LegSet.RawStr)
        VarDic("EndStr") = LegSet.EndStr
        VarDic("PasStr") = LegSet.PasStr
        VarDic("PoiChk") = LegSet.PoiChk
        VarDic("TanTol") = LegSet.TanTol
    End Sub

    ''' <summary>
    ''' Reverses PrpFieldsGet. The stored indexes are looked up in the option lists, so each must
    ''' fall within its list. Layout is suspended during the batch, and the grid is refreshed
    ''' afterwards to show the new values.
    ''' </summary>
    Private Sub PrpFieldsSet()
        PrpGrd.SuspendLayout
        LegSet.BrgNor = VarDic("BrgNor")
        LegSet.BrgSou = VarDic("BrgSou")
        LegSet.BrgEas = VarDic("BrgEas")
        LegSet.BrgWes = VarDic("BrgWes")
        LegSet.BrgDeg = VarDic("BrgDeg")
        LegSet.BrgMin = VarDic("BrgMin")
        LegSet.BrgSec = VarDic("BrgSec")
        LegSet.PrcAng = VarDic("PrcAng")
        LegSet.PrcDis = VarDic("PrcDis")
        LegSet.PrcCrd = VarDic("PrcCrd")
        LegSet.PrcAr1 = VarDic("PrcAr1")
        LegSet.PrcAr2 = VarDic("PrcAr2")
        LegSet.UseCom = VarDic("UseCom")
        LegSet.HunWds = VarDic("HunWds")
        LegSet.WrdBrg = VarDic("WrdBrg")
        LegSet.WrdDis = VarDic("WrdDis")
        LegSet.WrdCrd = VarDic("WrdCrd")
        LegSet.WrdAr1 = VarDic("WrdAr1")
        LegSet.WrdAr2 = VarDic("WrdAr2")
        LegSet.CrdNor = VarDic("CrdNor")
        LegSet.CrdNoe = VarDic("CrdNoe")
        LegSet.CrdEas = VarDic("CrdEas")
        LegSet.CrdSoe = VarDic("CrdSoe")
        LegSet.CrdSou = VarDic("CrdSou")
        LegSet.CrdSow = VarDic("CrdSow")
        LegSet.CrdWes = VarDic("CrdWes")
        LegSet.CrdNow = VarDic("CrdNow")
        LegSet.CrdOvr = VarDic("CrdOvr")
        LegSet.CasStr = CasLst.Item(VarDic("DesCas"))
        LegSet.DesRad = VarDic("DesRad")
        LegSet.DesSrc = DesLst.Item(VarDic("DesSrc"))
        LegSet.LinBrk = VarDic("LinBrk")
        LegSet.RawStr = RawLst.Item(VarDic("RawOpt"))
        LegSet.EndStr = VarDic("EndStr")
        LegSet.PasStr = VarDic("PasStr")
        LegSet.PoiChk = VarDic("PoiChk")
        LegSet.TanTol = VarDic("TanTol")
        PrpGrd.ResumeLayout
        PrpGrd.Refresh
    End Sub

    ''' <summary>
    ''' Each grid edit writes the changed property's value straight into VarDic as a string, keyed
    ''' by the property name.
    ''' </summary>
    Private Sub PrpGrd_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PrpGrd.PropertyValueChanged
        Dim PrpChg As GridItem = e.ChangedItem
        Dim PrpVar As String = CObj(PrpChg).PropertyName
        Dim PrpVal As String = CObj(PrpChg).PropertyValue
        VarDic(PrpVar) = PrpVal
    End Sub

#End Region

#Region "LGWRT - LEGAL DESCRIPTION WRITER"

#Region "PRP_GRD - PROPERTY GRID"

    ''' <summary>
    ''' TplNam is the VarDic key of the template in SetRtb, and CurPos is the caret position saved
    ''' when SetRtb loses focus.
    ''' </summary>
    Private TplNam As String
    Private CurPos As Integer

#End Region

#Region "DES_OPT - DESCRIPTION OPTIONS"

    ''' <summary>
    ''' Rebuilds the keyword list for the selected template type and sets TplNam. It then loads that
    ''' template's HTML into SetRtb and clears Modified, so SetRtb_Validated does not write back an
    ''' untouched template. Index -1 matches no case and keeps the previous TplNam. The buttons set
    ''' -1 first so that setting 0 afterwards always raises this event.
    ''' </summary>
    Private Sub TplTyp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TplTyp.SelectedIndexChanged

        KeyWds.Items.Clear()
        KeyWds.Enabled = False
        KeyIns.Enabled = False
        KeyWds.SelectedIndex = - 1

        Dim CurSel As Integer = TplTyp.SelectedIndex

        Select Case CurSel

            Case 0
                TemplateBegCom()
                TplNam = "RefBeg"

            Case 1
                TplNam = "RefEnd"

            Case 2
                TemplateBegCom()
                TemplateBndCom()
                TplNam = "BndBeg"

            Case 3
                TemplateBndCom()
                TplNam = "BndEnd"

            Case 4
                KeyWds.Items.Add("[NorAzi]      North Azimuth")
                KeyWds.Items.Add("[SouAzi]      South Azimuth")
                KeyWds.Items.Add("[AliName]     Alignment Name")
                KeyWds.Items.Add("[AliSide]     Alignment Side (Left/Right)")
                KeyWds.Items.Add("[AliStation]  Alignment Formatted Station")
                KeyWds.Items.Add("[AliOffset]   Alignment Offset Distance")
                KeyWds.Items.Add("[Bearing]     Bearing")
                KeyWds.Items.Add("[CallNum]     Sequential Call Number")
                KeyWds.Items.Add("[CardMaj]     Cardinal Direction (4)")
                KeyWds.Items.Add("[CardMin]     Cardinal Direction (8) ")
                KeyWds.Items.Add("[Distance]    Distance")
                KeyWds.Items.Add("[DistanceF]   Distance * (1/0.3048)")
                KeyWds.Items.Add("[DistanceM]   Distance / (1/0.3048)")
                KeyWds.Items.Add("[DistanceW]   Distance Words")
                KeyWds.Items.Add("[ParName]     Parcel Name")
                KeyWds.Items.Add("[ParDesc]     Parcel Description")
                KeyWds.Items.Add("[PassPnts]    Passthru Points Found")
                KeyWds.Items.Add("[PntNorth]    Point North Coordinate")
                KeyWds.Items.Add("[PntEast]     Point East Coordinate")
                KeyWds.Items.Add("[PntDesc]     Point Description")
                TplNam = "LinSeg"

            Case 5
                TemplateCrvCom()
                TplNam = "CrvTan"

            Case 6
                TemplateCrvCom()
                TplNam = "CrvCom"

            Case 7
                TemplateCrvCom()
                TplNam = "CrvRev"

            Case 8
                TemplateCrvCom()
                TplNam = "CrvNon"

            Case 9
                TemplateEndCom()
                TplNam = "Header"

            Case 10
                TemplateEndCom()
                TplNam = "Footer"

        End Select

        ' The combo and insert button are enabled, with the first entry preselected, only when the
        ' chosen case added keywords. RefEnd adds none here.
        If KeyWds.Items.Count > 0 Then
            KeyWds.Enabled = True
            KeyIns.Enabled = True
            KeyWds.SelectedIndex = 0
        End If

        SetHtml(SetRtb, VarDic(TplNam))
        SetRtb.Modified = False

    End Sub

    ''' <summary>
    ''' Keywords shared by the beginning templates. BndBeg adds both this set and TemplateBndCom, so
    ''' ParName and ParDesc appear twice in its list.
    ''' </summary>
    Private Sub TemplateBegCom()
        KeyWds.Items.Add("[AliName]      Alignment Name")
        KeyWds.Items.Add("[AliSide]      Alignment Side (Left/Right)")
        KeyWds.Items.Add("[AliStation]   Alignment Formatted Station")
        KeyWds.Items.Add("[AliOffset]    Alignment Offset Distance")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
        KeyWds.Items.Add("[PntNorth]     Point North Coordinate")
        KeyWds.Items.Add("[PntEast]      Point East Coordinate")
        KeyWds.Items.Add("[PntDesc]      Point Description")
    End Sub

    Private Sub TemplateBndCom()
        KeyWds.Items.Add("[AreaSF]       Area in Square Feet")
        KeyWds.Items.Add("[AreaAC]       Area in Acres")
        KeyWds.Items.Add("[AreaSM]       Area in Square Meters")
        KeyWds.Items.Add("[AreaHE]       Area in Hectares")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
    End Sub

#End Region

#Region "TPL_DIC - TEMPLATE AND DICTIONARY MGT"

    ''' <summary>
    ''' Option lists whose indexes, not their strings, are what VarDic keeps for CasStr, DesSrc and
    ''' RawStr.
    ''' </summary>
    Private CasLst As List(Of String)
    Private RawLst As List(Of String)
    Private DesLst As List(Of String)

#End Region

#Region "SET_BTN - SETTINGS BUTTONS"

    ''' <summary>
    ''' Cancelling the dialog changes nothing. After a file is chosen, the order matters: deselect,
    ''' load the file into VarDic, clear the editor, push the values into LegSet, then reselect the
    ''' first template so it reloads from the new dictionary. The initial folder is set only when no
    ''' debugger is attached.
    ''' </summary>
    Private Sub SetImp_Click(sender As Object, e As EventArgs) Handles SetImp.Click
        Using OpnFil As New OpenFileDialog
            OpnFil.Filter = "AlreMex Legal Description Settings (*.dld)|*.dld"
            If Not Debugger.IsAttached Then OpnFil.InitialDirectory = GenDatFol
            OpnFil.RestoreDirectory = True
            Dim DlgRes As DialogResult = OpnFil.ShowDialog()
            If DlgRes = DialogResult.OK Then
                TplTyp.SelectedIndex = -1
                VariablesImport(OpnFil.FileName)
                SetRtb.Clear()
                SetRtb.Modified = False
                PrpFieldsSet()
                TplTyp.SelectedIndex = 0
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same reload order as import, with the values taken from VariablesGet instead of a file.
    ''' </summary>
    Private Sub SetUnd_Click(sender As Object, e As EventArgs) Handles SetUnd.Click
        TplTyp.SelectedIndex = -1
        VariablesGet()
        PrpFieldsSet()
        SetRtb.Clear()
        SetRtb.Modified = False
        TplTyp.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Same reload order, with the values taken from VariablesInit.
    ''' </summary>
    Private Sub SetRes_Click(sender As Object, e As EventArgs) Handles SetRes.Click
        TplTyp.SelectedIndex = -1
        VariablesInit()
        PrpFieldsSet()
        SetRtb.Clear()
        SetRtb.Modified = False
        TplTyp.SelectedIndex = 0
        DoEvents()
    End Sub

    ''' <summary>
    ''' The template selection is cleared during the dialog and restored afterwards, which reloads
    ''' the editor from VarDic. PrpFieldsGet runs first so the grid's current values go into the
    ''' exported file.
    ''' </summary>
    Private Sub SetExp_Click(sender As Object, e As EventArgs) Handles SetExp.Click
        Dim PrvSel As Integer = TplTyp.SelectedIndex
        TplTyp.SelectedIndex = -1
        Using SavFil As New SaveFileDialog
            SavFil.Filter = "AlreMex Legal Description Settings (*.dld)|*.dld"
            If Not Debugger.IsAttached Then SavFil.InitialDirectory = GenDatFol
            SavFil.RestoreDirectory = True
            Dim DlgRes As DialogResult = SavFil.ShowDialog()
            If DlgRes = DialogResult.OK Then
                PrpFieldsGet()
                VariablesExport(SavFil.FileName)
            End If
        End Using
        TplTyp.SelectedIndex = PrvSel
    End Sub

    ''' <summary>
    ''' Copies the grid settings into VarDic before VariablesPut, so the saved values include the
    ''' latest grid edits.
    ''' </summary>
    Private Sub SetSav_Click(sender As Object, e As EventArgs) Handles SetSav.Click
        PrpFieldsGet()
        VariablesPut()
    End Sub

#End Region

#Region "SET_RTB - SETTINGS RICH TEXT BOX"

    ''' <summary>
    ''' The caret is restored on focus so that KeyIns pastes where the user last left it, not at the
    ''' start of the box.
    ''' </summary>
    Private Sub SetRtb_GotFocus(sender As Object, e As EventArgs) Handles SetRtb.GotFocus
        SetRtb.SelectionStart = CurPos
    End Sub

    Private Sub SetRtb_LostFocus(sender As Object, e As EventArgs) Handles SetRtb.LostFocus
        CurPos = SetRtb.SelectionStart
    End Sub

    ''' <summary>
    ''' Writes the editor's HTML back to the current template key only when it was edited, and skips
    ''' this while IsInit is set. Clearing Modified afterwards stops repeated validations from
    ''' writing the same text again.
    ''' </summary>
    Private Sub SetRtb_Validated(sender As Object, e As EventArgs) Handles SetRtb.Validated
        If IsInit Then Exit Sub
        If Not SetRtb.Modified Then Exit Sub
        VarDic(TplNam) = GetHtml(SetRtb)
        SetRtb.Modified = False
    End Sub

#End Region

#End Region


End Class
