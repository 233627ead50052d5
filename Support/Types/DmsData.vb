''' <summary>An angle as degrees, minutes and seconds texts.</summary>
Public Structure DmsData
    Public Degrees As String
    Public Minutes As String
    Public Seconds As String
End Structure
