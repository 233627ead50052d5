' Detects the geometry kind of an existing shapefile from its header without loading any records.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices

Public Module ShapeSupport
    Public Enum ShapeType
        [Null]
        Point
        [Polyline]
        Polygon
        Mpolygon
    End Enum
    ''' <summary>
    ''' Opens the file read-only while letting others keep it open for writing, and checks the
    ''' leading file code 9994. It then reads the shape type at byte 32 and folds the Z and M codes
    ''' into the base kinds. A missing file, another file code or an unknown type gives Null.
    ''' </summary>
    Public Function CheckType(ShpFil As String) As ShapeType
        Dim ShpTyp As ShapeType = ShapeType.Null
        If IO.File.Exists(ShpFil) Then
            Using Fil As New IO.BinaryReader(IO.File.Open(ShpFil, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                If ReadInt32(Fil, True) = 9994 Then
                    Fil.BaseStream.Seek(32, IO.SeekOrigin.Begin)
                    Select Case Fil.ReadInt32
                        Case 1, 11, 21 : Return ShapeType.Point
                        Case 3, 13, 23 : Return ShapeType.Polyline
                        Case 5, 15, 25 : Return ShapeType.Polygon
                        Case Else : Return ShapeType.Null
                    End Select
                End If
                Fil.Close()
            End Using
        End If
        Return ShpTyp
    End Function
End Module
