''' <summary>Two 16-bit integers, e.g. the word indexes of a keyword and of its value.</summary>
Public Structure Int16Pair
    Public Item1 As Short
    Public Item2 As Short
End Structure
