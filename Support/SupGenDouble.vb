Imports System.Runtime.CompilerServices

''' <summary>
''' Double helpers: plain arithmetic as functions, rounding to a step or to decimals, tolerance
''' tests, degree/radian turns and list statistics.
''' </summary>
Public Module SupGenDouble

#Region "Types"

    ''' <summary>Two doubles kept together, e.g. an elevation and its volume, or a low and high limit.</summary>
    Public Structure DoublePair
        Public Item1 As Double
        Public Item2 As Double
        Public Sub New(ByVal DblOne As Double, ByVal DblTwo As Double)
            Item1 = DblOne : Item2 = DblTwo
        End Sub
    End Structure

#End Region

#Region "Arithmetic"

    <Extension>
    Public Function Add(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        Return DblOne + DblTwo
    End Function

    <Extension>
    Public Function Subtract(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        Return DblOne - DblTwo
    End Function

    <Extension>
    Public Function MultiplyBy(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        Return DblOne * DblTwo
    End Function

    ''' <summary>DblOne / DblTwo; a zero divisor gives 0 instead of infinity.</summary>
    <Extension>
    Public Function DivideBy(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        If DblTwo = 0.0 Then Return 0.0
        Return DblOne / DblTwo
    End Function

    ''' <summary>The value with its sign turned: 5 gives -5, -5 gives 5.</summary>
    <Extension>
    Public Function Inverted(ByVal DblVal As Double) As Double
        Return -DblVal
    End Function

    ''' <summary>The value made negative whatever its sign: 5 and -5 both give -5.</summary>
    <Extension>
    Public Function Negative(ByVal DblVal As Double) As Double
        Return -Math.Abs(DblVal)
    End Function

    ''' <summary>Difference of two values in percent of their mean: 100 and 102 give 1.98.</summary>
    Public Function Variance(ByVal DblOne As Double, ByVal DblTwo As Double) As Double
        Dim AvgVal As Double = (DblOne + DblTwo) / 2.0
        If AvgVal = 0.0 Then Return 0.0
        Return Math.Abs(DblOne - DblTwo) / Math.Abs(AvgVal) * 100.0
    End Function

    ''' <summary>True when both values have the same sign (zero counts as positive).</summary>
    Public Function SignCompare(ByVal DblOne As Double, ByVal DblTwo As Double) As Boolean
        Return (DblOne < 0.0) = (DblTwo < 0.0)
    End Function

    ' ToInteger(Double) lives in SupExtStrings: a second module member of that name would make
    ' the unqualified ToInteger(...) calls ambiguous.

#End Region

#Region "Rounding and tests"

    ''' <summary>Rounds to NumDec decimals, halves away from zero.</summary>
    <Extension>
    Public Function RoundTo(ByVal DblVal As Double, ByVal NumDec As Integer) As Double
        Return Math.Round(DblVal, Math.Max(0, Math.Min(15, NumDec)), MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Rounds to a multiple of the step: a positive step rounds up, a negative one down.
    ''' RoundBy(101.3, 5) gives 105, RoundBy(101.3, -5) gives 100.</summary>
    <Extension>
    Public Function RoundBy(ByVal DblVal As Double, ByVal StpVal As Double) As Double
        If StpVal = 0.0 Then Return DblVal
        Dim StpAbs As Double = Math.Abs(StpVal)
        Dim StpCnt As Double = DblVal / StpAbs
        ' Values already on a step (within rounding noise) stay where they are.
        If Math.Abs(StpCnt - Math.Round(StpCnt)) < 0.000000001 Then Return Math.Round(StpCnt) * StpAbs
        If StpVal > 0.0 Then Return Math.Ceiling(StpCnt) * StpAbs
        Return Math.Floor(StpCnt) * StpAbs
    End Function

    ''' <summary>True when the two values differ by no more than the tolerance.</summary>
    <Extension>
    Public Function FuzzEqual(ByVal DblOne As Double, ByVal DblTwo As Double, ByVal TolVal As Double) As Boolean
        Return Math.Abs(DblOne - DblTwo) <= Math.Abs(TolVal)
    End Function

    ''' <summary>True when the value lies between the two limits (in either order), limits included.</summary>
    <Extension>
    Public Function Between(ByVal DblVal As Double, ByVal LimOne As Double, ByVal LimTwo As Double) As Boolean
        Return DblVal >= Math.Min(LimOne, LimTwo) AndAlso DblVal <= Math.Max(LimOne, LimTwo)
    End Function

    <Extension>
    Public Function ToDegrees(ByVal RadVal As Double) As Double
        Return RadVal * 180.0 / Math.PI
    End Function

    <Extension>
    Public Function ToRadians(ByVal DegVal As Double) As Double
        Return DegVal * Math.PI / 180.0
    End Function

#End Region

#Region "Lists"

    ''' <summary>Adds the value when the list does not hold it yet.</summary>
    <Extension>
    Public Sub CheckAdd(ByVal DblLst As List(Of Double), ByVal DblVal As Double)
        If DblLst IsNot Nothing AndAlso Not DblLst.Contains(DblVal) Then DblLst.Add(DblVal)
    End Sub

    ''' <summary>Adds the values from BegVal to EndVal (included) in steps of IncVal.</summary>
    Public Sub AddRange(ByVal DblLst As List(Of Double), ByVal BegVal As Double, ByVal EndVal As Double, ByVal IncVal As Double)
        If DblLst Is Nothing OrElse IncVal = 0.0 Then Return
        Dim StpVal As Double = If(EndVal >= BegVal, Math.Abs(IncVal), -Math.Abs(IncVal))
        Dim StpCnt As Integer = CInt(Math.Floor((EndVal - BegVal) / StpVal + 0.000000001))
        ' Counting steps instead of summing keeps 0.05 increments free of drift.
        For StpIdx As Integer = 0 To StpCnt
            DblLst.Add(BegVal + StpIdx * StpVal)
        Next
    End Sub

    ''' <summary>The list value nearest to the target. With UseDif the values are azimuths
    ''' (degrees) and the nearness is their difference either way round the circle, so 359 is
    ''' nearer 1 than 179 is; the value itself is returned (callers look it up in the list).</summary>
    Public Function Closest(ByVal DblLst As List(Of Double), ByVal TrgVal As Double, ByVal UseDif As Boolean) As Double
        If DblLst Is Nothing OrElse DblLst.Count = 0 Then Return TrgVal
        Dim DifVal As Func(Of Double, Double) = Function(CurVal) If(UseDif, 180.0 - Math.Abs(180.0 - Math.Abs(CurVal - TrgVal) Mod 360.0), Math.Abs(CurVal - TrgVal))
        Dim CloVal As Double = DblLst(0)
        For Each CurVal As Double In DblLst
            If DifVal(CurVal) < DifVal(CloVal) Then CloVal = CurVal
        Next
        Return CloVal
    End Function

    Public Function Maximum(ByVal DblLst As List(Of Double)) As Double
        If DblLst Is Nothing OrElse DblLst.Count = 0 Then Return 0.0
        Return DblLst.Max
    End Function

    Public Function Minimum(ByVal DblLst As List(Of Double)) As Double
        If DblLst Is Nothing OrElse DblLst.Count = 0 Then Return 0.0
        Return DblLst.Min
    End Function

    Public Function Total(ByVal DblLst As List(Of Double)) As Double
        If DblLst Is Nothing Then Return 0.0
        Return DblLst.Sum
    End Function

    ''' <summary>The mean of the list; 0 for an empty list.</summary>
    Public Function Average(ByVal DblLst As List(Of Double)) As Double
        If DblLst Is Nothing OrElse DblLst.Count = 0 Then Return 0.0
        Return DblLst.Average
    End Function

    ''' <summary>The mean weighted by the second list (e.g. slopes by their areas).</summary>
    Public Function Average(ByVal DblLst As List(Of Double), ByVal WgtLst As List(Of Double)) As Double
        If DblLst Is Nothing OrElse WgtLst Is Nothing Then Return Average(DblLst)
        Dim SumVal As Double = 0.0, SumWgt As Double = 0.0
        For DblIdx As Integer = 0 To Math.Min(DblLst.Count, WgtLst.Count) - 1
            SumVal += DblLst(DblIdx) * WgtLst(DblIdx)
            SumWgt += WgtLst(DblIdx)
        Next
        If SumWgt = 0.0 Then Return Average(DblLst)
        Return SumVal / SumWgt
    End Function

    ''' <summary>The middle value of the sorted list (mean of the two middle ones for an even count).</summary>
    Public Function Median(ByVal DblLst As List(Of Double)) As Double
        If DblLst Is Nothing OrElse DblLst.Count = 0 Then Return 0.0
        Dim SrtLst As New List(Of Double)(DblLst)
        SrtLst.Sort()
        Dim MidIdx As Integer = SrtLst.Count \ 2
        If SrtLst.Count Mod 2 = 1 Then Return SrtLst(MidIdx)
        Return (SrtLst(MidIdx - 1) + SrtLst(MidIdx)) / 2.0
    End Function

#End Region

#Region "Whole Numbers"

    ''' <summary>Rounds to the nearest whole number, halves away from zero.</summary>
    Public Function ToInteger(ByVal DblVal As Double) As Integer
        Return CInt(Math.Round(DblVal, MidpointRounding.AwayFromZero))
    End Function

#End Region

    ''' <summary>Adds the value when the list does not hold it yet.</summary>
    <Extension>
    Public Sub CheckAdd(ByVal IntLst As List(Of Integer), ByVal IntVal As Integer)
        If Not IntLst.Contains(IntVal) Then IntLst.Add(IntVal)
    End Sub

End Module
