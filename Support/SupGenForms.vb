Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' Small helpers for dialogs: centre of a screen rectangle, progress bars, combo box lists,
''' file dialog filters and the property grid's splitter.
''' </summary>
Public Module SupGenForms

#Region " Placement "
    ''' <summary>
    ''' Centre point of a rectangle, e.g. of the CAD window (WindowsRect), where an input box is
    ''' centred.
    ''' </summary>
    <Extension>
    Public Function Center(WinRec As Rectangle) As Point
        Return New Point(WinRec.Left + WinRec.Width \ 2, WinRec.Top + WinRec.Height \ 2)
    End Function
#End Region

#Region " Controls "
    ''' <summary>
    ''' Sets a progress bar's value, held within its minimum and maximum, and repaints it at once
    ''' (the bar is usually stepped from a loop on the UI thread).
    ''' </summary>
    <Extension>
    Public Sub SetValue(PrgBar As ProgressBar, PrgVal As Integer)
        PrgBar.Value = Math.Max(PrgBar.Minimum, Math.Min(PrgBar.Maximum, PrgVal))
        PrgBar.Refresh()
    End Sub

    ''' <summary>True when the combo box list holds ItmStr (case ignored).</summary>
    Public Function Includes(CmbBox As ComboBox, ItmStr As String) As Boolean
        Return CmbBox.FindStringExact(ItmStr) >= 0
    End Function

    ''' <summary>Adds ItmStr to the combo box list unless it is already there (case ignored).</summary>
    <Extension>
    Public Sub CheckAdd(CmbBox As ComboBox, ItmStr As String)
        If CmbBox.FindStringExact(ItmStr) < 0 Then CmbBox.Items.Add(ItmStr)
    End Sub

    ''' <summary>
    ''' The filter pair ("description|pattern") that is chosen in a file dialog (its FilterIndex);
    ''' empty when the dialog has no filter.
    ''' </summary>
    Public Function FilterString(FilDlg As FileDialog) As String
        If String.IsNullOrEmpty(FilDlg.Filter) Then Return ""
        Dim FltPrt As String() = FilDlg.Filter.Split("|"c)
        Dim PaiCnt As Integer = FltPrt.Length \ 2
        If PaiCnt = 0 Then Return ""
        ' FilterIndex counts from 1; out of range falls back to the first pair.
        Dim PaiIdx As Integer = FilDlg.FilterIndex - 1
        If PaiIdx < 0 OrElse PaiIdx >= PaiCnt Then PaiIdx = 0
        Return FltPrt(PaiIdx * 2) & "|" & FltPrt(PaiIdx * 2 + 1)
    End Function

    ''' <summary>
    ''' Moves the splitter between a property grid's name and value columns to SplPos pixels from
    ''' its left side.
    ''' </summary>
    Public Sub MoveSplitter(PrpGrd As PropertyGrid, SplPos As Integer)
        Dim AllIns As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        ' .NET Framework: the grid view moves its own splitter.
        Dim GrdFld As FieldInfo = GetType(PropertyGrid).GetField("gridView", AllIns)
        If GrdFld IsNot Nothing Then
            Dim GrdVew As Object = GrdFld.GetValue(PrpGrd)
            Dim MovMth As MethodInfo = GrdVew.GetType.GetMethod("MoveSplitterTo", AllIns)
            MovMth.Invoke(GrdVew, New Object() {SplPos})
            Exit Sub
        End If
        ' Mono: the grid view places its splitter as a share of its width.
        GrdFld = GetType(PropertyGrid).GetField("property_grid_view", AllIns)
        If GrdFld IsNot Nothing Then
            Dim GrdVew As Control = CType(GrdFld.GetValue(PrpGrd), Control)
            Dim PctPrp As PropertyInfo = GrdVew.GetType.GetProperty("SplitterPercent", AllIns)
            Dim VewWid As Integer = If(GrdVew.Width > 0, GrdVew.Width, PrpGrd.Width)
            If VewWid > 0 Then PctPrp.SetValue(GrdVew, Math.Max(0.0, Math.Min(1.0, SplPos / VewWid)), Nothing)
            GrdVew.Invalidate()
        End If
    End Sub
#End Region

End Module
