Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    Private Structure PntDesRec 'the record structure
        Dim LocNor As Double
        Dim LocEas As Double
        Dim DesStr As String
    End Structure

    ''' <summary>
    ''' Fills the keyword drop-down. Each entry starts with the bracketed keyword, padded to a fixed
    ''' column, and is followed by a readable description.
    ''' </summary>
    Private Sub TemplateCrvCom()
        '''''''''''''''''''''''''''''''''''''
        '  These are the common strings to be used for calls in the LEGAL DESCRIPTION processing. 
        '''''''''''''''''''''''''''''''''''''''''
        'Alignment Strings
        KeyWds.Items.Add("[AliName]      Alignment Name")
        KeyWds.Items.Add("[AliSide]      Alignment Side (Left/Right)")
        KeyWds.Items.Add("[AliStation]   Alignment Formatted Station")
        KeyWds.Items.Add("[AliOffset]    Alignment Offset Distance")

        'Arc Strings
        KeyWds.Items.Add("[ArcLength]    Arc Length")
        ' The F and M entries are the same value scaled by the international foot of 0.3048 m. For
        ' example, 100 × (1/0.3048) ≈ 328.08 and 100 / (1/0.3048) = 30.48.
        KeyWds.Items.Add("[ArcLengthF]   ArcLength * (1/0.3048)")
        KeyWds.Items.Add("[ArcLengthM]   ArcLength / (1/0.3048)")
        KeyWds.Items.Add("[ArcLengthW]   Arc Length (Words)")

        'Bearing Strings
        KeyWds.Items.Add("[BrgCenBeg]    Bearing Radius Point to Begin")
        KeyWds.Items.Add("[BrgBegCen]    Bearing Begin to Radius Point")
        KeyWds.Items.Add("[BrgCenEnd]    Bearing Radius Point to End")
        KeyWds.Items.Add("[BrgBegInt]    Bearing Begin to Intersection (PC>PI)")
        KeyWds.Items.Add("[BrgIntEnd]    Bearing Intersection to End (PI>PC)")

        'General Strings
        KeyWds.Items.Add("[CallNum]      Sequential Call Number")
        KeyWds.Items.Add("[CardMaj]      Cardinal Direction (4)")
        KeyWds.Items.Add("[CardMin]      Cardinal Direction (8) ")

        'Various computed elements
        KeyWds.Items.Add("[CenNorth]     Center Point Northing")
        KeyWds.Items.Add("[CenEast]      Center Point Easting")

        'Chord Strings
        KeyWds.Items.Add("[ChordBrg]     Chord Bearing")
        KeyWds.Items.Add("[ChordDis]     Chord Distance")
        KeyWds.Items.Add("[ChordDisF]    ChordDis * (1/0.3048)")
        KeyWds.Items.Add("[ChordDisM]    ChordDis / (1/0.3048)")
        KeyWds.Items.Add("[ChordNor]     Chord North Azimuth")
        KeyWds.Items.Add("[ChordSou]     Chord South Azimuth")

        'Curve Strings
        KeyWds.Items.Add("[ConcDir]      Concave Direction")
        KeyWds.Items.Add("[ConcCardMaj]  Concave Cardinal (4)")
        KeyWds.Items.Add("[ConcCardMin]  Concave Cardinal (8)")
        KeyWds.Items.Add("[External]     External Distance")
        KeyWds.Items.Add("[IntAngle]     Interior Angle")
        KeyWds.Items.Add("[IntNorth]     Intersection Point Northing")
        KeyWds.Items.Add("[IntEast]      Intersection Point Easting")
        KeyWds.Items.Add("[MidOrd]       Middle Ordinate")

        'Various computed elements
        KeyWds.Items.Add("[NorBegCen]    North Azimuth Begin to Radius Point")
        KeyWds.Items.Add("[NorCenEnd]    North Azimuth Radius Point to End")

        'Parcel Strings
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")

        'Point Strings
        KeyWds.Items.Add("[PntNorth]     Point North Coordinate")
        KeyWds.Items.Add("[PntEast]      Point East Coordinate")
        KeyWds.Items.Add("[PntDesc]      Point Description")

        'Radius Strings
        KeyWds.Items.Add("[Radius]       Arc Radius")
        KeyWds.Items.Add("[RadiusF]      Radius * (1/0.3048)")
        KeyWds.Items.Add("[RadiusM]      Radius / (1/0.3048)")
        KeyWds.Items.Add("[RadiusW]      Arc Radius (Words)")

        ' Non-tangent stuff
        KeyWds.Items.Add("[RevNon]       Reverse / Nothing")

        'Various computed elements
        KeyWds.Items.Add("[SouBegCen]    South Azimuth Begin to Radius Point")
        KeyWds.Items.Add("[SouCenEnd]    South Azimuth Radius Point to End")

        'Tangent Strings
        KeyWds.Items.Add("[Tangent]      Tangent Length")
        KeyWds.Items.Add("[TurningLR]    Turning Left/Right")
    End Sub

    ''' <summary>
    ''' Keywords for the end of the chain: closure figures, process date and time, and the drawing
    ''' and parcel names.
    ''' </summary>
    Private Sub TemplateEndCom()
        ' end-of-chain common (closure) strings
        KeyWds.Items.Add("[CloNor]       Closure North Difference")
        KeyWds.Items.Add("[CloEas]       Closure East Difference")
        KeyWds.Items.Add("[CloAzi]       Closing Azimuth")
        KeyWds.Items.Add("[CloDis]       Closure Error Distance")
        KeyWds.Items.Add("[CloTot]       Closure Total Distance")
        KeyWds.Items.Add("[CloRat]       Closure Ratio")

        ' Finish up common part
        KeyWds.Items.Add("[Date]         Process Date Short Format")
        KeyWds.Items.Add("[DateLong]     Process Date Long Format")
        KeyWds.Items.Add("[DwgName]      Active Drawing Name")
        KeyWds.Items.Add("[DwgPath]      Active Drawing Path")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
        KeyWds.Items.Add("[Time]         Process Time Short Format")
        KeyWds.Items.Add("[TimeLong]     Process Time Long Format")
    End Sub

    ' Export/Import of Legal Settings Variables Dictionary
    Public Sub VariablesExport(ByVal FilNam As String)
        ' Export Dictionary of Legal Settings Variables to Specified Text File
        Using SWRFil As New StreamWriter(FilNam, False, Encoding.UTF8) ' make a file
            ' Writes two lines per setting: the key wrapped in asterisks, then the value's
            ' ToString text. VariablesImport depends on this pairing, so a value holding a line
            ' break would shift every later pair. Both sides use UTF-8, which keeps the degree
            ' sign intact.
            For Each KVP In VarDic
                SWRFil.WriteLine("*" & KVP.Key & "*")
                SWRFil.WriteLine(VarDic(KVP.Key))
            Next
            SWRFil.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Rebuilds VarDic from the registry. The defaults from VariablesInit fix both the set of keys
    ''' and each value's type, so a registry entry with no default is never loaded. Each default is
    ''' passed along with its key.
    ''' </summary>
    Private Sub VariablesGet()
        ' Fill the Variables Dictionary based on values in the registry, excluding Legal Setting Properties
        VarDic.Clear()
        VariablesInit()
        ' The defaults are copied out because VarDic is cleared and refilled in the loop. A For
        ' Each over VarDic while adding to it would throw.
        Dim TmpDic As New Dictionary(Of String, Object)
        For Each KVP In VarDic ' Fill temporary dictionary with "default" values for each keyword
            TmpDic.Add(KVP.Key, KVP.Value)
        Next
        VarDic.Clear() ' clear the main dictionary prior to loading from registry
        For Each KVP In TmpDic ' Match keywords in temporary dictionary, replace with values from the registry
            ' The Case labels below expect the short type name, such as Int32 for System.Int32.
            Dim TypStr As String = SplitLast(TmpDic(KVP.Key).GetType.ToString, "")
            Dim TmpStr As String = CStr(RegGetValue("MapWorks", "LegWrtCfg", KVP.Key, TmpDic(KVP.Key)))

            ' make template upgrade updates here when necessary... typically change keywords in verb.template dictionary to mask property names
            ' If this is fixing template strings that hold properties remove it the next time the template changes. Use ValPosNeg in the property
            TmpStr = TmpStr.Replace("[Azimuth]", "[NorAzi]") ' fix for upgrade from earlier version to new symbol use.
            TmpStr = TmpStr.Replace("[ChordAzi]", "[ChordNor]") ' fix for existing templates when new symbols were used.

            ' The two renames above run on every value, numeric ones included. They must match the
            ' same pair in VariablesImport.
            Select Case TypStr
                Case "Boolean"
                    VarDic.Add(KVP.Key, ToBoolean(TmpStr.Trim))
                Case "Double"
                    VarDic.Add(KVP.Key, ToDouble(TmpStr.Trim))
                Case "Int32"
                    VarDic.Add(KVP.Key, ToInteger(TmpStr.Trim))
                Case "String"
                    ' Turning CR LF into a space keeps each string on one line, which the line
                    ' pairing of VariablesExport and VariablesImport depends on.
                    VarDic.Add(KVP.Key, TmpStr.Replace(vbCrLf, " ")) ' kill textbox carriage returns
                Case Else
                    VarDic.Add(KVP.Key, TmpStr) ' should not get here
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Loads settings from a file written by VariablesExport. VariablesGet runs first, so keys
    ''' missing from the file keep their registry or default values, and every key already has a
    ''' typed value to parse against.
    ''' </summary>
    Private Sub VariablesImport(ByVal FilNam As String)
        ' Import Dictionary of Legal Settings Variables to Specified Text File
        VariablesGet()
        Dim TmpStr As String = System.IO.File.ReadAllText(FilNam, Encoding.UTF8)
        ' Only CR LF separates lines. A file with bare LF line ends becomes a single item and
        ' nothing is imported. A ¦ inside a value would split it as well.
        Dim TmpLst As New List(Of String)(TmpStr.Replace(vbCrLf, "¦").Split("¦"c))
        Dim TmpNum = TmpLst.Count()
        ' The CR LF after the last value leaves an empty final item, so n settings give 2n+1
        ' items. For example, 2 settings give 5 items: indexes 0, 2 and 4 are visited, and the
        ' guard skips 4.
        For IdxNum = 0 To TmpNum Step 2
            If IdxNum + 1 < TmpLst.Count Then
                ' Every asterisk is removed, not only the wrapping pair, so a key cannot contain
                ' one.
                Dim KeyStr As String = TmpLst(IdxNum + 0).Trim.Replace("*", "") ' Trim the carriage returns and asterisks
                Dim ValStr As String = TmpLst(IdxNum + 1)
                ValStr = ValStr.Replace("[Azimuth]", "[NorAzi]") ' fix for upgrade from earlier version to new symbol use.
                ValStr = ValStr.Replace("[ChordAzi]", "[ChordNor]") ' fix for existing templates when new symbols were used.
                ' Keys that VariablesInit did not create are ignored.
                If VarDic.ContainsKey(KeyStr) = True Then
                    Dim TypStr As String = SplitLast(VarDic(KeyStr).GetType.ToString, "")
                    Select Case TypStr
                        Case "Boolean"
                            VarDic(KeyStr) = ToBoolean(ValStr.Trim)
                        Case "Double"
                            VarDic(KeyStr) = ToDouble(ValStr.Trim)
                        Case "Int32"
                            VarDic(KeyStr) = ToInteger(ValStr.Trim)
                        Case "String"
                            ' String values are not trimmed, so leading and trailing spaces
                            ' survive. Any lone CR or LF left after the split is removed here.
                            ValStr = ReplaceAll(ValStr, vbCr, "")
                            ValStr = ReplaceAll(ValStr, vbLf, "")
                            VarDic(KeyStr) = ValStr
                        Case Else
                            VarDic(KeyStr) = ValStr
                    End Select
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Defines every setting and its default. The literal's type becomes the setting's type when
    ''' loading. Here 5.0 makes DesRad a Double and 0 makes DesCas an Int32, so writing 5 instead of
    ''' 5.0 would switch its parsing to ToInteger.
    ''' </summary>
    Private Sub VariablesInit()
        ' Initialize the Variables Dictionary
        VarDic.Clear() 'Clear the dictionary
        ' Templates mix <b> and <i> tags with the bracketed keywords from the drop-down list.
        VarDic.Add("RefBeg", "<b>COMMENCING</b> at a <i>[PntDesc]</i> having coordinates of <b>N:[PntNorth]</b>, <b>E:[PntEast]</b>;")
        VarDic.Add("RefEnd", "which is the <b>POINT OF BEGINNING</b>.")
        VarDic.Add("BndBeg", "Beginning at a <i>[PntDesc]</i> having coordinates of <b>N:[PntNorth]</b>, <b>E:[PntEast]</b>;")
        VarDic.Add("BndEnd", "containing <b>[AreaSF]</b> square feet or <b>[AreaAC]</b> acres.")

        VarDic.Add("CrvTan", "thence in a [CardMin] direction with a tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvCom", "thence in a [CardMin] direction with a compound tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvRev", "thence in a [CardMin] direction with a reverse tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvNon", "thence in a [CardMin] direction with a [RevNon] non-tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")

        VarDic.Add("LinSeg", "thence with a bearing of <b>[Bearing]</b> a distance of <b>[Distance]</b> feet to a <i>[PntDesc]</i>;")

        VarDic.Add("Header", "<b>Legal Description</b>")
        VarDic.Add("Footer", "This description was generated on [Date] at [Time], based on geometry in the drawing file [DwgPath][DwgName].")

        ' Variables for processing bearings
        VarDic.Add("BrgNor", "N ")
        VarDic.Add("BrgSou", "S ")
        VarDic.Add("BrgEas", " E")
        VarDic.Add("BrgWes", " W")
        VarDic.Add("BrgDeg", "°")
        VarDic.Add("BrgMin", "'")
        ' Chr(34) is the double quote, used as the seconds mark.
        VarDic.Add("BrgSec", Chr(34))

        ' Variables for DescasCls () - description option selections
        VarDic.Add("DesCas", 0)
        VarDic.Add("DesRad", 5.0)
        VarDic.Add("DesSrc", 0)

        ' Variables for RawOptCls() - raw file option selections
        VarDic.Add("PrcAng", 0)
        VarDic.Add("PrcDis", 2)
        VarDic.Add("PrcCrd", 2)
        VarDic.Add("PrcAr1", 2)
        VarDic.Add("PrcAr2", 3)

        VarDic.Add("UseCom", False)
        VarDic.Add("HunWds", False)

        VarDic.Add("LinBrk", 0)
        VarDic.Add("WrdBrg", False)
        VarDic.Add("WrdDis", False)
        VarDic.Add("WrdCrd", False)
        VarDic.Add("WrdAr1", False)
        VarDic.Add("WrdAr2", False)

        VarDic.Add("RawOpt", 0)

        ' Variables for cardinal direction override - this is a test flyer and may move to Raw Options section
        VarDic.Add("CrdNor", "northerly")
        VarDic.Add("CrdNoe", "northeasterly")
        VarDic.Add("CrdEas", "easterly")
        VarDic.Add("CrdSoe", "southeasterly")
        VarDic.Add("CrdSou", "southerly")
        VarDic.Add("CrdSow", "southwesterly")
        VarDic.Add("CrdWes", "westerly")
        VarDic.Add("CrdNow", "northwesterly")
        VarDic.Add("CrdOvr", False)

        ' Variables for Ending String()[For thence code, Calls 01 - 05 and "END"]
        VarDic.Add("EndStr", "the point of beginning.")

        ' Variables for Passthru String()[For thence code, void]
        VarDic.Add("PasStr", "(passing through a {PntDesc} at {Distance})")

        ' Variables for processing point of intersection as tangent/nontangent
        VarDic.Add("PoiChk", False) ' Variable for checking point of intersection (PI) for tangency
        ' The matching property describes this tolerance in seconds of angle.
        VarDic.Add("TanTol", 2.5) ' Variable for checking point of intersection (PI) tolerance for tangency (0 to 5)

    End Sub
    Public Sub VariablesPut()
        For Each KVP In VarDic
            ' Writes to the same registry section and keys that VariablesGet reads, one value per
            ' setting.
            RegPutValue("MapWorks", "LegWrtCfg", KVP.Key, VarDic(KVP.Key))
        Next
    End Sub

#Region "Formatting Events"
    Private Sub TplBld_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplBld.Click
        ' for bold select
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim OldFont As Font = SetRtb.SelectionFont
            Dim NewStyle As FontStyle
            If SetRtb.SelectionFont.Bold Then ' Check if selection is Bold
                NewStyle = FontStyle.Regular
            Else
                NewStyle = FontStyle.Bold
            End If
            ' The new font carries a single style, so making text bold drops any italic or
            ' underline it had. The italic and underline handlers behave the same way.
            SetRtb.SelectionFont = New Font(OldFont.FontFamily, OldFont.Size, NewStyle)
        End If
    End Sub

    Private Sub TplCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplCpy.Click
        SetRtb.Copy()
    End Sub

    Private Sub TplCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplCut.Click
        SetRtb.Cut()
    End Sub

    Private Sub TplIta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplIta.Click
        ' for italic select
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim OldFont As Font = SetRtb.SelectionFont
            Dim NewStyle As FontStyle
            If SetRtb.SelectionFont.Italic Then ' Check if selection is Italic
                NewStyle = FontStyle.Regular
            Else
                NewStyle = FontStyle.Italic
            End If
            SetRtb.SelectionFont = New Font(OldFont.FontFamily, OldFont.Size, NewStyle)
        End If
    End Sub

    Private Sub TplPst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplPst.Click
        SetRtb.Paste()
    End Sub

    Private Sub TplRdo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplRdo.Click
        SetRtb.Redo()
    End Sub

    Private Sub TplUnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplUnd.Click
        ' for underline select
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim OldFont As Font = SetRtb.SelectionFont
            Dim NewStyle As FontStyle
            If SetRtb.SelectionFont.Underline Then ' Check if selection is Underline
                NewStyle = FontStyle.Regular
            Else
                NewStyle = FontStyle.Underline
            End If
            SetRtb.SelectionFont = New Font(OldFont.FontFamily, OldFont.Size, NewStyle)
        End If
    End Sub

    Private Sub TplUdo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TplUdo.Click
        SetRtb.Undo()
    End Sub
#End Region

End Class
