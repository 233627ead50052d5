''' <summary>
''' Where a drawn label sits on its point (DrawLabel takes it as the text's attachment number):
''' rows top, middle, bottom; columns left, centre, right.
''' </summary>
Public Enum DrawLabelJustification
    TopLeft = 1
    TopCentre = 2
    TopRight = 3
    MiddleLeft = 4
    MiddleCentre = 5
    MiddleRight = 6
    BottomLeft = 7
    BottomCentre = 8
    BottomRight = 9
End Enum
