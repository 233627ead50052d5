''' <summary>The drawing unit codes (INSUNITS) that the map imports scale by.</summary>
Public Enum GetInsUnits As Integer
    InMeters = 6
    InYards = 10
    InUSFeet = 21
End Enum
