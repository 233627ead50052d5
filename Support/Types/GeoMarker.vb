Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Position markers: inserts of the block POSITIONMARKER at a place, with its text in the
''' attribute TEXT and its notes in the attribute NOTES.
''' </summary>
''' <remarks>Work in the caller's transaction; the block is defined on first use.</remarks>
Public Module GeoMarker

    Private Const BlkNam As String = "POSITIONMARKER"

    ''' <summary>What a marker holds: its place, its text and its notes.</summary>
    Public Structure MarkerData
        Public InsPnt As Point3d
        Public TxtStr As String
        Public NotStr As String
    End Structure

#Region "Helpers"

    ''' <summary>
    ''' The marker block, defined when the drawing lacks it: a ring with a cross of unit size, the
    ''' visible TEXT attribute to its upper right and the hidden NOTES attribute.
    ''' </summary>
    Private Function MarkerBlock(ByVal WrkDbs As Database) As BlockTableRecord
        Dim BlkDef As BlockTableRecord = SupExtDatabase.BlockRecByName(WrkDbs, BlkNam, OpenMode.ForWrite)
        If BlkDef IsNot Nothing Then Return BlkDef
        BlkDef = WrkDbs.TransactionManager.GetObject(SupExtDatabase.BlockAdd(WrkDbs, BlkNam), OpenMode.ForWrite)
        Dim ActTrn As Transaction = WrkDbs.TransactionManager.TopTransaction
        Dim NewEnt As New List(Of Entity) From {
            New Circle(Point3d.Origin, Vector3d.ZAxis, 0.5),
            New Line(New Point3d(-0.75, 0, 0), New Point3d(0.75, 0, 0)),
            New Line(New Point3d(0, -0.75, 0), New Point3d(0, 0.75, 0)),
            New AttributeDefinition(New Point3d(0.75, 0.75, 0), "", "TEXT", "Marker text", WrkDbs.Textstyle) With {.Height = 1.0},
            New AttributeDefinition(New Point3d(0.75, -1.75, 0), "", "NOTES", "Marker notes", WrkDbs.Textstyle) With {.Height = 1.0, .Invisible = True}}
        For Each CurEnt As Entity In NewEnt
            CurEnt.SetDatabaseDefaults(WrkDbs)
            BlkDef.AppendEntity(CurEnt)
            ActTrn.AddNewlyCreatedDBObject(CurEnt, True)
        Next
        Return BlkDef
    End Function

#End Region

#Region "Markers"

    ''' <summary>Inserts a marker in the current space, scaled to the drawing's text size; its id.</summary>
    Public Function Add(ByVal MrkDat As MarkerData) As ObjectId
        Dim WrkDbs As Database = SupExtDatabase.ActDbs
        Dim BlkDef As BlockTableRecord = MarkerBlock(WrkDbs)
        Dim CurSpc As BlockTableRecord = WrkDbs.TransactionManager.GetObject(WrkDbs.CurrentSpaceId, OpenMode.ForWrite)
        Dim AtrDic As New Dictionary(Of String, String) From {{"TEXT", If(MrkDat.TxtStr, "")}, {"NOTES", If(MrkDat.NotStr, "")}}
        Dim NewRef As BlockReference = SupExtBlockRec.AddInsert(CurSpc, BlkDef, MrkDat.InsPnt, WrkDbs.Textsize, 0.0, AtrDic)
        Return NewRef.ObjectId
    End Function

    ''' <summary>The place, text and notes of a marker (empty texts when it has no such attributes).</summary>
    Public Function GetData(ByVal MrkOid As ObjectId) As MarkerData
        Dim RetDat As New MarkerData With {.TxtStr = "", .NotStr = ""}
        Dim MrkRef As BlockReference = TryCast(MrkOid.GetObject(OpenMode.ForRead), BlockReference)
        If MrkRef Is Nothing Then Return RetDat
        RetDat.InsPnt = MrkRef.Position
        Dim AtrDic As Dictionary(Of String, String) = SupExtBlockRef.GetAttributes(MrkRef)
        If AtrDic.ContainsKey("TEXT") Then RetDat.TxtStr = AtrDic("TEXT")
        If AtrDic.ContainsKey("NOTES") Then RetDat.NotStr = AtrDic("NOTES")
        Return RetDat
    End Function

#End Region

End Module
