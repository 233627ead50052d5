' Stand-in for the BricsCAD host's Teigha.DatabaseServices table entity: rows and columns of cells
' holding values or blocks. Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Partial Public Class Column
        Public Property Name As String = ""
        Public Property Width As Double = 10.0
    End Class

    Partial Public Class Row
        ''' <summary>The row's cell style: "_TITLE", "_HEADER" or "_DATA".</summary>
        Public Property Style As String = "_DATA"
        Public Property Height As Double = 5.0
    End Class

    Partial Public Class Cell
        Public Property Value As Object
        Public Property TextString As String
            Get
                Return If(Value Is Nothing, "", Value.ToString())
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property
        Public Property TextHeight As Double = 2.5
        Public Property Alignment As CellAlignment = CellAlignment.MiddleCenter
        ''' <summary>The block shown in the cell, Null for none.</summary>
        Public Property BlockTableRecordId As ObjectId
        Public Property BlockScale As Double = 1.0
        Friend Function MemberwiseCloneCell() As Object
            Return MemberwiseClone()
        End Function
        Public Property Style As String = ""
        ' A grid sent to the drawing (SupExtDataGrid.SendToTable) carries its cell colours into the
        ' table cells.
        ''' <summary>The cell's fill; Nothing means no fill.</summary>
        Public Property BackgroundColor As Teigha.Colors.Color
    End Class

    Public Enum CellAlignment
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Partial Public Class TableColumns
        Inherits System.Collections.ObjectModel.Collection(Of Column)
    End Class
    Partial Public Class TableRows
        Inherits System.Collections.ObjectModel.Collection(Of Row)
    End Class

    ''' <summary>The table's cells by row and column.</summary>
    Partial Public Class TableCells
        Private ReadOnly m_Tbl As Table
        Friend Sub New(tbl As Table)
            m_Tbl = tbl
        End Sub
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return m_Tbl.CellList(row)(column)
            End Get
        End Property
    End Class

    ''' <summary>A table: rows and columns of cells, its top left corner at Position.</summary>
    Partial Public Class Table
        Inherits Entity
        Public Property Position As Point3d
        Public Property Direction As Vector3d = Vector3d.XAxis
        Public ReadOnly Property Columns As New TableColumns()
        Public ReadOnly Property Rows As New TableRows()
        Friend CellList As New List(Of List(Of Cell))
        Public ReadOnly Property Cells As TableCells
            Get
                Return New TableCells(Me)
            End Get
        End Property
        Public Sub SetSize(rows As Integer, columns As Integer)
            While Me.Columns.Count < columns
                Me.Columns.Add(New Column())
            End While
            While Me.Columns.Count > columns
                Me.Columns.RemoveAt(Me.Columns.Count - 1)
            End While
            For Each RowCel In CellList
                While RowCel.Count < columns
                    RowCel.Add(New Cell())
                End While
                While RowCel.Count > columns
                    RowCel.RemoveAt(RowCel.Count - 1)
                End While
            Next
            While Me.Rows.Count < rows
                InsertRows(Me.Rows.Count, 5.0, 1)
            End While
            If Me.Rows.Count > rows Then DeleteRows(rows, Me.Rows.Count - rows)
        End Sub
        ''' <summary>Inserts rows before the given row; they take the style of the row above.</summary>
        Public Sub InsertRows(row As Integer, height As Double, rows As Integer)
            For i = 0 To rows - 1
                Dim NewRow As New Row() With {.Height = height}
                If row > 0 AndAlso row - 1 < Me.Rows.Count Then NewRow.Style = Me.Rows(row - 1).Style
                Me.Rows.Insert(row, NewRow)
                CellList.Insert(row, Enumerable.Range(0, Columns.Count).Select(Function(c) New Cell()).ToList())
            Next
        End Sub
        Public Sub DeleteRows(row As Integer, rows As Integer)
            For i = 1 To rows
                Me.Rows.RemoveAt(row)
                CellList.RemoveAt(row)
            Next
        End Sub
        ''' <summary>
        ''' Empty here, so nothing is recomputed, unlike BricsCAD, where this call updates the
        ''' table's layout after its cells, rows or columns change.
        ''' </summary>
        Public Sub GenerateLayout()
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim Wid = Columns.Sum(Function(c) c.Width), Hgt = Rows.Sum(Function(r) r.Height)
            Return {Position, Position + New Vector3d(Wid, -Hgt, 0)}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Only Position is moved; Direction, column widths and row heights are left as they
            ' are, unlike the host's table, which also turns and scales with a rotating or scaling
            ' matrix.
            Position = Position.TransformBy(transform)
        End Sub
        Protected Overrides Sub CloneParts()
            CellList = CellList.Select(Function(r) r.Select(Function(c) DirectCast(c.MemberwiseCloneCell(), Cell)).ToList()).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "table " & Rows.Count & "x" & Columns.Count & " at " & StubFmt(Position)
        End Function
    End Class

End Namespace
