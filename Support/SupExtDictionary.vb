Imports System.Runtime.CompilerServices

''' <summary>Helpers for dictionaries of names: key lists, values, safe gets and sets.</summary>
Public Module SupExtDictionary

#Region "Keys and Values"

    ''' <summary>The keys, as an array (for list and combo boxes).</summary>
    <Extension>
    Public Function KeyArray(Of V)(WrkDic As Dictionary(Of String, V)) As String()
        Return WrkDic.Keys.ToArray()
    End Function

    ''' <summary>The keys, as a list.</summary>
    <Extension>
    Public Function KeyList(Of V)(WrkDic As Dictionary(Of String, V)) As List(Of String)
        Return WrkDic.Keys.ToList()
    End Function

    ''' <summary>The values, as a list.</summary>
    <Extension>
    Public Function ToList(Of K, V)(WrkDic As Dictionary(Of K, V)) As List(Of V)
        Return WrkDic.Values.ToList()
    End Function

    ''' <summary>Sets every value to "" (the keys stay).</summary>
    <Extension>
    Public Sub ClearValues(WrkDic As Dictionary(Of String, String))
        For Each KeyStr In WrkDic.Keys.ToList()
            WrkDic(KeyStr) = ""
        Next
    End Sub

    ''' <summary>The value of a key, or DftVal when the key is missing.</summary>
    <Extension>
    Public Function TryGetValue(WrkDic As Dictionary(Of String, String), KeyStr As String, DftVal As String) As String
        Dim ValStr As String = Nothing
        If WrkDic IsNot Nothing AndAlso KeyStr IsNot Nothing AndAlso WrkDic.TryGetValue(KeyStr, ValStr) Then Return ValStr
        Return DftVal
    End Function

    ''' <summary>Sets the value of a key, adding the key when missing.</summary>
    <Extension>
    Public Sub TrySetValue(WrkDic As Dictionary(Of String, String), KeyStr As String, ValStr As String)
        WrkDic(KeyStr) = ValStr
    End Sub

#End Region

#Region "Conversion"
    ''' <summary>A sorted dictionary as a plain dictionary (same keys, values and key comparison).</summary>
    <Extension>
    Public Function ToDictionary(Of TKey, TValue)(ByVal SrtDic As SortedDictionary(Of TKey, TValue)) As Dictionary(Of TKey, TValue)
        Dim KeyCmp As IEqualityComparer(Of TKey) = TryCast(SrtDic.Comparer, IEqualityComparer(Of TKey))
        Dim RetDic As New Dictionary(Of TKey, TValue)(If(KeyCmp, EqualityComparer(Of TKey).Default))
        For Each KeyVal As KeyValuePair(Of TKey, TValue) In SrtDic
            RetDic.Add(KeyVal.Key, KeyVal.Value)
        Next
        Return RetDic
    End Function
#End Region

End Module
