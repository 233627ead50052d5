Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>Stream helpers for reading progress.</summary>
Public Module SupExtStream

#Region "Progress"

    ''' <summary>How far the reader is through its file, 0 to 100 (of the bytes taken from the stream).</summary>
    <Extension>
    Public Function Percentage(ByVal StmRdr As StreamReader) As Integer
        If StmRdr Is Nothing OrElse StmRdr.BaseStream Is Nothing OrElse Not StmRdr.BaseStream.CanSeek Then Return 0
        Dim StmLen As Long = StmRdr.BaseStream.Length
        If StmLen <= 0 Then Return 100
        Return CInt(Math.Min(100L, StmRdr.BaseStream.Position * 100L \ StmLen))
    End Function

#End Region

End Module
