''' <summary>
''' Integer-backed flag that picks one of two 3D drawing modes, UseThk or UseSol.
''' </summary>
Friend Enum Draw3dMode As Integer
    UseThk = 0
    UseSol = 1
End Enum
