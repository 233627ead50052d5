Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices

''' <summary>
''' Useful Supplemental Extensions For Attribute References
''' </summary>
Public Module SupExtAttributeRef

    ''' <summary>
    ''' The attribute definition (same tag) in the block of the attribute's block reference
    ''' </summary>
    ''' <returns>Nothing when the block has no such definition</returns>
    Public Function Definition(ByVal AttRef As AttributeReference) As AttributeDefinition
        If AttRef.OwnerId.IsNull Then Return Nothing
        Dim BlkRef As BlockReference = TryCast(AttRef.OwnerId.GetObject(OpenMode.ForRead), BlockReference)
        If BlkRef Is Nothing OrElse BlkRef.BlockTableRecord.IsNull Then Return Nothing
        Dim BlkRec As BlockTableRecord = BlkRef.BlockTableRecord.GetObject(OpenMode.ForRead)
        For Each EntOid As ObjectId In BlkRec
            Dim AttDef As AttributeDefinition = TryCast(EntOid.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AttDef IsNot Nothing AndAlso AttDef.Tag.Equals(AttRef.Tag, StringComparison.OrdinalIgnoreCase) Then Return AttDef
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the attribute the field of its definition, pointed at the block reference (the
    ''' object id in the code, or its ?BlockRefId placeholder, becomes the reference's), and
    ''' evaluates it
    ''' </summary>
    <Extension()>
    Public Sub FieldUpdate(ByVal AttRef As AttributeReference, ByVal BlkOid As ObjectId)
        Dim AttDef As AttributeDefinition = Definition(AttRef)
        If AttDef Is Nothing OrElse Not AttDef.HasFields Then Exit Sub
        Dim DefFld As Field = AttDef.GetField("TEXT").GetObject(OpenMode.ForRead)
        Dim OidNum As String = BlkOid.Handle.Value.ToString()
        Dim FldCod As String = System.Text.RegularExpressions.Regex.Replace(DefFld.GetFieldCode(), "%<\\_ObjId\s+\d+>%", "%<\_ObjId " & OidNum & ">%")
        FldCod = FldCod.Replace("?BlockRefId", "%<\_ObjId " & OidNum & ">%")
        AttRef.SetField("TEXT", New Field(FldCod))
        SupExtText.FieldUpdate(AttRef)
    End Sub

End Module
