''' <summary>
''' Useful Supplemental Extensions For System (RGB) Colours
''' </summary>
Public Module SupExtColorSys

    ''' <summary>
    ''' RGB value (red × 65536 + green × 256 + blue) from "r,g,b"; a single number is taken as
    ''' the RGB value itself
    ''' </summary>
    Public Function STR2RGB(ByVal RgbStr As String) As Long
        Dim ValLst As String() = RgbStr.Split(","c).Select(Function(s) s.Trim).ToArray()
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If ValLst.Length >= 3 Then
            Dim RedVal As Long = CLng(Double.Parse(ValLst(0), Inv)) And 255
            Dim GrnVal As Long = CLng(Double.Parse(ValLst(1), Inv)) And 255
            Dim BluVal As Long = CLng(Double.Parse(ValLst(2), Inv)) And 255
            Return RedVal * 65536 + GrnVal * 256 + BluVal
        End If
        Return CLng(Double.Parse(ValLst(0), Inv))
    End Function

End Module
