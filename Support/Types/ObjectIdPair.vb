Imports Teigha.DatabaseServices

''' <summary>Two object ids that belong together, e.g. a block and the line drawn to it.</summary>
Public Structure ObjectIdPair
    Public Item1 As ObjectId
    Public Item2 As ObjectId
End Structure
