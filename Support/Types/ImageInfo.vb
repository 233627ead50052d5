''' <summary>
''' Where and how a photo was taken, from its EXIF tags: GPS latitude and longitude in decimal
''' degrees (south and west negative), altitude (below sea level negative), camera orientation.
''' </summary>
Public Class ImageInfo
    Public LatVal As Double
    Public LngVal As Double
    Public AltVal As Double
    ''' <summary>EXIF orientation: 1 upright, 3 turned 180, 6 turned 90 clockwise, 8 turned 90 counter clockwise; 0 when untagged.</summary>
    Public CamOri As Integer
End Class
