Imports System.Globalization

''' <summary>Date and time helpers.</summary>
Public Module SupExtDateTime

#Region "Keys"

    Private LstKey As String = ""
    Private ReadOnly KeyLck As New Object

    ''' <summary>A key made of the time to the millisecond, yyyyMMddHHmmssfff, for names of new
    ''' surfaces, groups and blocks. Without a time (Nothing) the current time is used, and a key
    ''' is never handed out twice: a repeat within the same millisecond moves on by one.</summary>
    Public Function DateTimeKey(Optional ByVal DatTim As Date = Nothing) As String
        If DatTim <> Date.MinValue Then Return DatTim.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
        SyncLock KeyLck
            Dim KeyTim As Date = Date.Now
            Dim NewKey As String = KeyTim.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
            Do While String.CompareOrdinal(NewKey, LstKey) <= 0
                KeyTim = KeyTim.AddMilliseconds(1)
                NewKey = KeyTim.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
            Loop
            LstKey = NewKey
            Return NewKey
        End SyncLock
    End Function

#End Region

End Module
