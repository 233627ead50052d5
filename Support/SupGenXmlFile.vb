Imports System.Xml

''' <summary>XML file helpers.</summary>
Public Module SupGenXmlFile

#Region "Attributes"

    ''' <summary>The value of the named attribute, or "" when the node has no such attribute.</summary>
    Public Function TryFetch(ByVal AtrCol As XmlAttributeCollection, ByVal AtrNam As String) As String
        If AtrCol Is Nothing Then Return ""
        Dim AtrNod As XmlNode = AtrCol.GetNamedItem(AtrNam)
        If AtrNod Is Nothing Then Return ""
        Return AtrNod.Value
    End Function

#End Region

End Module
