Imports Teigha.DatabaseServices

''' <summary>One column of a legend table: its heading, width (in text heights) and cell alignment.</summary>
''' <remarks>A structure, so one variable can be filled and added to a list again and again.</remarks>
Public Structure TableColumn
    Public ColNam As String
    Public ColWid As Double
    Public ColAli As CellAlignment
End Structure
