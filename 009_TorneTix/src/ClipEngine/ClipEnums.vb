' Declares integer-backed choices for the polygon clipping code: the boolean operation, the fill
' rule, subject or clip role, and path join and end styles, each with explicit values.
Namespace ClipEngine

Public Enum ClipType As Integer
    ctIntersection = 0
    ctUnion = 1
    ctDifference = 2
    ctXor = 3
End Enum

''' <summary>
''' Direction and EdgeSide are Friend, so only this assembly sees them.
''' </summary>
Friend Enum Direction As Integer
    dRightToLeft = 0
    dLeftToRight = 1
End Enum

Friend Enum EdgeSide As Integer
    esLeft = 0
    esRight = 1
End Enum

Public Enum EndType As Integer
    etClosedPolygon = 0
    etClosedLine = 1
    etOpenButt = 2
    etOpenSquare = 3
    etOpenRound = 4
End Enum

Public Enum JoinType As Integer
    jtSquare = 0
    jtRound = 1
    jtMiter = 2
End Enum

Public Enum PolyFillType As Integer
    pftEvenOdd = 0
    pftNonZero = 1
    pftPositive = 2
    pftNegative = 3
End Enum

Public Enum PolyType As Integer
    ptSubject = 0
    ptClip = 1
End Enum

End Namespace
