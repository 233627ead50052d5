' Identifies a shapefile's geometry kind from its header without reading any records. CheckType
' opens the file with shared read-write access, checks that the first integer equals 9994, reads
' the type integer at byte offset 32 and maps it onto ShapeType. A missing file, a different first
' integer or an unlisted type all give Null.
Imports System
Imports System.IO
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Module ShapeSupport
    '===================================================================================
    Public Enum ShapeType
        '''''''''''''''''''''''''
        Null
        Point
        Polyline
        Polygon
        Mpolygon
    End Enum
    '===================================================================================
    Function CheckType(ShpFil As String) As ShapeType
        '-------------------------------------------------------------------------------
        CheckType = ShapeType.Null
        '-------------------------------------------------------------------------------
        If File.Exists(ShpFil) Then
            '---------------------------------------------------------------------------
            'DEBE SER UN ARCHIVO SHAPE
            '---------------------------------------------------------------------------
            Using br As New BinaryReader(File.Open(ShpFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                '-----------------------------------------------------------------------
                Dim BytFilCod As Integer = SupExtBinary.ReadInt32(br, True)
                '-----------------------------------------------------------------------
                If BytFilCod = 9994 Then
                    '-------------------------------------------------------------------
                    br.BaseStream.Seek(32, SeekOrigin.Begin)
                    ' The first integer is read through SupExtBinary.ReadInt32 with its flag set,
                    ' while this one uses BinaryReader's own little-endian ReadInt32, so the two
                    ' header fields are read differently.
                    Dim BytShpTyp As Integer = br.ReadInt32()
                    '-------------------------------------------------------------------
                    Select Case BytShpTyp
                        ' Three type codes map onto each geometry kind; any other value gives
                        ' Null, even when the file code matched.
                        Case 1, 11, 21 : Return ShapeType.Point
                        Case 3, 13, 23 : Return ShapeType.Polyline
                        Case 5, 15, 25 : Return ShapeType.Polygon
                        Case Else : Return ShapeType.Null
                    End Select
                End If
                '-----------------------------------------------------------------------
                br.Close()
            End Using
        End If
    End Function
End Module
