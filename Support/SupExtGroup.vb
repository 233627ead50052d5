Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices

''' <summary>Groups of the active drawing: add, find, list, and their entities.</summary>
Public Module SupExtGroup

#Region "Groups"

    ' The group dictionary of the active drawing.
    Private Function GroupDictionary(OpnMod As OpenMode) As DBDictionary
        Dim ActDbs As Database = SupExtDatabase.ActDbs
        Return ActDbs.TransactionManager.GetObject(ActDbs.GroupDictionaryId, OpnMod)
    End Function

    ''' <summary>A group by name, open for write, or Nothing when there is none.</summary>
    Public Function GroupByName(GrpNam As String) As Group
        Dim GrpDic As DBDictionary = GroupDictionary(OpenMode.ForRead)
        If String.IsNullOrEmpty(GrpNam) OrElse Not GrpDic.Contains(GrpNam) Then Return Nothing
        Return SupExtDatabase.ActDbs.TransactionManager.GetObject(GrpDic.GetAt(GrpNam), OpenMode.ForWrite)
    End Function

    ''' <summary>A group by name, made (selectable, with a description) when missing; open for write.</summary>
    Public Function GroupAdd(GrpNam As String, GrpDes As String) As Group
        Dim OldGrp As Group = GroupByName(GrpNam)
        If OldGrp IsNot Nothing Then Return OldGrp
        Dim NewGrp As New Group(GrpDes, True)
        GroupDictionary(OpenMode.ForWrite).SetAt(GrpNam, NewGrp)
        Dim TopTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.TopTransaction
        If TopTrn IsNot Nothing Then TopTrn.AddNewlyCreatedDBObject(NewGrp, True)
        Return NewGrp
    End Function

    ''' <summary>A new unnamed group (named *A1, *A2, ...), open for write.</summary>
    Public Function GroupAddAnon(GrpDes As String) As Group
        Dim GrpDic As DBDictionary = GroupDictionary(OpenMode.ForRead)
        Dim AnoIdx As Integer = 1
        While GrpDic.Contains("*A" & AnoIdx.ToString())
            AnoIdx += 1
        End While
        Return GroupAdd("*A" & AnoIdx.ToString(), GrpDes)
    End Function

    ''' <summary>The names of the groups of the active drawing.</summary>
    Public ReadOnly Property GroupList As List(Of String)
        Get
            Dim GrpLst As New List(Of String)
            For Each GrpEnt As DictionaryEntry In GroupDictionary(OpenMode.ForRead)
                GrpLst.Add(GrpEnt.Key)
            Next
            Return GrpLst
        End Get
    End Property

    ''' <summary>The groups that hold an entity.</summary>
    Public Function GroupOwnerIds(EntOid As ObjectId) As List(Of ObjectId)
        Dim OwnLst As New List(Of ObjectId)
        For Each GrpEnt As DictionaryEntry In GroupDictionary(OpenMode.ForRead)
            Dim CurGrp As Group = SupExtDatabase.ActDbs.TransactionManager.GetObject(GrpEnt.Value, OpenMode.ForRead)
            If CurGrp.GetAllEntityIds().Contains(EntOid) Then OwnLst.Add(GrpEnt.Value)
        Next
        Return OwnLst
    End Function

#End Region

#Region "Entities"

    ''' <summary>Adds entities to a group (ones it holds already are skipped).</summary>
    <Extension>
    Public Sub AddObjectIds(CurGrp As Group, OidCol As ObjectIdCollection)
        AddObjectIds(CurGrp, OidCol.Cast(Of ObjectId)().ToArray())
    End Sub

    ''' <summary>Adds entities to a group (ones it holds already are skipped).</summary>
    <Extension>
    Public Sub AddObjectIds(CurGrp As Group, OidAry As ObjectId())
        Dim OldIds As ObjectId() = CurGrp.GetAllEntityIds()
        For Each CurOid In OidAry
            If Not OldIds.Contains(CurOid) Then CurGrp.Append(CurOid)
        Next
    End Sub

    ''' <summary>The entities of a group.</summary>
    <Extension>
    Public Function ObjectIds(CurGrp As Group) As List(Of ObjectId)
        Return CurGrp.GetAllEntityIds().ToList()
    End Function

#End Region

End Module
