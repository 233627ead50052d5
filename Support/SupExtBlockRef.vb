Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Block References (attributes, dynamic properties)
''' </summary>
Public Module SupExtBlockRef

#Region "Attributes"

    ''' <summary>
    ''' Attribute texts by tag
    ''' </summary>
    Public Function GetAttributes(ByVal BlkRef As BlockReference) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each AtrOid As ObjectId In BlkRef.AttributeCollection
            Dim AtrRef As AttributeReference = AtrOid.GetObject(OpenMode.ForRead)
            RetDic(AtrRef.Tag) = AtrRef.TextString
        Next
        Return RetDic
    End Function

    ''' <summary>
    ''' Sets the texts of the attributes whose tags are keys of the dictionary; False when one
    ''' cannot be changed (e.g. its layer is locked)
    ''' </summary>
    Public Function SetAttributes(ByVal BlkRef As BlockReference, ByVal AtrDic As Dictionary(Of String, String)) As Boolean
        Dim KeyDic As New Dictionary(Of String, String)(AtrDic, StringComparer.OrdinalIgnoreCase)
        Try
            For Each AtrOid As ObjectId In BlkRef.AttributeCollection
                Dim AtrRef As AttributeReference = AtrOid.GetObject(OpenMode.ForRead)
                If KeyDic.ContainsKey(AtrRef.Tag) Then
                    AtrRef.UpgradeOpen()
                    AtrRef.TextString = KeyDic(AtrRef.Tag)
                End If
            Next
        Catch Ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Keeps the attributes readable: one that would read upside down (pointing between 90 and
    ''' 270 degrees) is turned half round about its middle
    ''' </summary>
    Public Sub AttrOrient(ByVal BlkRef As BlockReference)
        For Each AtrOid As ObjectId In BlkRef.AttributeCollection
            Dim AtrRef As AttributeReference = AtrOid.GetObject(OpenMode.ForRead)
            Dim AtrAng As Double = AtrRef.Rotation Mod (2 * Math.PI)
            If AtrAng < 0 Then AtrAng += 2 * Math.PI
            If AtrAng > Math.PI / 2 + 0.000000001 AndAlso AtrAng <= 3 * Math.PI / 2 + 0.000000001 Then
                Dim AtrExt As Extents3d = AtrRef.GeometricExtents
                Dim MidPnt As New Point3d((AtrExt.MinPoint.X + AtrExt.MaxPoint.X) / 2, (AtrExt.MinPoint.Y + AtrExt.MaxPoint.Y) / 2, (AtrExt.MinPoint.Z + AtrExt.MaxPoint.Z) / 2)
                AtrRef.UpgradeOpen()
                AtrRef.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, MidPnt))
            End If
        Next
    End Sub

#End Region

#Region "Dynamic Properties"

    ''' <summary>
    ''' Dynamic block properties by name, values as text (empty for a plain block)
    ''' </summary>
    Public Function GetProperties(ByVal BlkRef As BlockReference) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each DynPrp As DynamicBlockReferenceProperty In BlkRef.DynamicBlockReferencePropertyCollection
            RetDic(DynPrp.PropertyName) = If(DynPrp.Value Is Nothing, "", CStr(DynPrp.Value))
        Next
        Return RetDic
    End Function

    ''' <summary>
    ''' Sets the dynamic block properties named in the dictionary (read-only and missing ones are
    ''' left alone); a text value is turned into the property's own type
    ''' </summary>
    Public Sub SetProperties(ByVal BlkRef As BlockReference, ByVal PrpDic As Dictionary(Of String, String))
        Dim KeyDic As New Dictionary(Of String, String)(PrpDic, StringComparer.OrdinalIgnoreCase)
        For Each DynPrp As DynamicBlockReferenceProperty In BlkRef.DynamicBlockReferencePropertyCollection
            If DynPrp.ReadOnly OrElse Not KeyDic.ContainsKey(DynPrp.PropertyName) Then Continue For
            Dim NewStr As String = KeyDic(DynPrp.PropertyName)
            If TypeOf DynPrp.Value Is Double Then
                DynPrp.Value = CDbl(NewStr)
            ElseIf TypeOf DynPrp.Value Is Short Then
                DynPrp.Value = CShort(NewStr)
            ElseIf TypeOf DynPrp.Value Is Integer Then
                DynPrp.Value = CInt(NewStr)
            Else
                DynPrp.Value = NewStr
            End If
        Next
    End Sub

#End Region

End Module
