' An object-snap overrule that overrides nothing, keeping inherited snapping.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Public Class SnapOverrule
    Inherits OsnapOverrule

End Class
