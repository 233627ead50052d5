Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>What the test classes share: the stand-in drawing, jobs run with their prompts answered, the point symbol.</summary>
Friend Module TestDrawing

    Friend Function Db() As Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ' Runs a job with the prompts answered by the lines; returns what it printed.
    Friend Function RunJob(ByVal JobAct As Action, ByVal ParamArray LinArr() As String) As String
        Dim OutTxt As New StringWriter()
        Dim OldOut = Console.Out
        Console.SetIn(New StringReader(String.Join(vbLf, LinArr) & vbLf))
        Console.SetOut(OutTxt)
        Try
            JobAct()
        Finally
            Console.SetOut(OldOut)
        End Try
        Return OutTxt.ToString()
    End Function

    ' The drawing's point symbol (SurveyPoint with point, description and elevation attributes),
    ' which Points.Add otherwise loads from the points folder; defined once, as a user's drawing holds it.
    Friend Sub DefinePointBlock()
        Using Trn As Transaction = Db.TransactionManager.StartTransaction()
            Dim BlkTbl As BlockTable = Db.BlockTableId.GetObject(OpenMode.ForRead)
            If Not BlkTbl.Has(TorneTix.MapDefault.PntSymNam) Then
                Dim BlkRec As BlockTableRecord = TorneTix.SupExtDatabase.BlockAdd(Db, TorneTix.MapDefault.PntSymNam).GetObject(OpenMode.ForWrite)
                For Each AtrTag In {"POINT", "DESCRIPTION", "ELEVATION"}
                    Dim AtrDef As New AttributeDefinition(Point3d.Origin, "", AtrTag, AtrTag, ObjectId.Null)
                    BlkRec.AppendEntity(AtrDef)
                    Trn.AddNewlyCreatedDBObject(AtrDef, True)
                Next
            End If
            Trn.Commit()
        End Using
    End Sub

End Module
