''' <summary>
''' Output options of TinSurface.SaveFile. The file format follows the file extension (.xml,
''' .csv, .dxf, ...); XML is the plain option, 0, that adds nothing to it.
''' </summary>
Public Enum TinModes As Integer
    XML = 0
End Enum
