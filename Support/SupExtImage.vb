Imports System.IO

''' <summary>
''' Image helpers.
''' </summary>
Public Module SupExtImage

#Region " Loading "
    ''' <summary>
    ''' Loads an image file into a new Bitmap through a stream, so the file is not held open (it
    ''' can be replaced or deleted while the bitmap is in use). The caller disposes the bitmap.
    ''' </summary>
    Public Function LoadByStream(FilNam As String) As Bitmap
        Using FilStr As New FileStream(FilNam, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using MemStr As New MemoryStream
                FilStr.CopyTo(MemStr)
                MemStr.Position = 0
                ' A Bitmap keeps reading its stream; the copy below owns its pixels, so the
                ' memory stream can close.
                Using StrImg As Image = Image.FromStream(MemStr)
                    Return New Bitmap(StrImg)
                End Using
            End Using
        End Using
    End Function
#End Region

End Module
