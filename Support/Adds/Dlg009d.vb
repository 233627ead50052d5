Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

#Region "Dlg009d: surface dialogs"

Partial Public Module SupExtBlockRec

    ''' <summary>
    ''' Adds a 3D face from its four corners (all edges visible)
    ''' </summary>
    <Extension()>
    Public Function AddFace(ByVal BlkRec As BlockTableRecord, ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d, ByVal PntFou As Point3d) As Face
        Dim NewFac As New Face(PntOne, PntTwo, PntThr, PntFou, True, True, True, True)
        AddEnt(BlkRec, NewFac)
        Return NewFac
    End Function

    ''' <summary>
    ''' Tags of the block's attribute definitions, in drawing order (constant ones too)
    ''' </summary>
    <Extension()>
    Public Function TagList(ByVal BlkRec As BlockTableRecord) As List(Of String)
        Dim TagLst As New List(Of String)
        If BlkRec Is Nothing Then Return TagLst
        For Each EntOid As ObjectId In BlkRec
            Dim AtrDef As AttributeDefinition = TryCast(EntOid.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AtrDef IsNot Nothing AndAlso Not TagLst.Contains(AtrDef.Tag) Then TagLst.Add(AtrDef.Tag)
        Next
        Return TagLst
    End Function

End Module

Partial Public Module SupExtDatabase

    ''' <summary>
    ''' Adds a linetype named by its text: a dash, the text (in the named style), a gap, repeated.
    ''' An existing linetype of that name is kept.
    ''' </summary>
    <Extension()>
    Public Function LtypeAddText(ByVal ActDbs As Database, ByVal LtpTxt As String, ByVal StyNam As String) As ObjectId
        Using DocTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim LtpTbl As LinetypeTableRecord = Nothing
            Dim TypTbl As LinetypeTable = DocTrn.GetObject(ActDbs.LinetypeTableId, OpenMode.ForRead)
            If TypTbl.Has(LtpTxt) Then Return TypTbl(LtpTxt)
            Dim StyTbl As TextStyleTable = DocTrn.GetObject(ActDbs.TextStyleTableId, OpenMode.ForRead)
            Dim StyOid As ObjectId = If(StyTbl.Has(StyNam), StyTbl(StyNam), ActDbs.Textstyle)
            ' Text height 0.1 and about 0.08 per character; the gap leaves room for the text.
            Dim TxtLen As Double = LtpTxt.Length * 0.08 + 0.1
            LtpTbl = New LinetypeTableRecord With {.Name = LtpTxt, .AsciiDescription = "____ " & LtpTxt & " ____", .NumDashes = 2}
            LtpTbl.SetDashLengthAt(0, 0.5)
            LtpTbl.SetDashLengthAt(1, -TxtLen)
            LtpTbl.SetShapeStyleAt(1, StyOid)
            LtpTbl.SetShapeScaleAt(1, 0.1)
            LtpTbl.SetShapeOffsetAt(1, New Vector2d(-TxtLen + 0.05, -0.05))
            LtpTbl.SetTextAt(1, LtpTxt)
            LtpTbl.PatternLength = 0.5 + TxtLen
            TypTbl.UpgradeOpen()
            Dim NewOid As ObjectId = TypTbl.Add(LtpTbl)
            DocTrn.AddNewlyCreatedDBObject(LtpTbl, True)
            DocTrn.Commit()
            Return NewOid
        End Using
    End Function

End Module

Partial Public Module SupExtEntity

    ''' <summary>
    ''' The entity's colour as a system colour (by layer and by block give their index colours)
    ''' </summary>
    <Extension()>
    Public Function TrueColor(ByVal WrkEnt As Entity) As System.Drawing.Color
        Return WrkEnt.Color.ColorValue
    End Function

End Module

Partial Public Module SupExtColorAcd

    ''' <summary>
    ''' The colour index nearest to a system colour
    ''' </summary>
    Public Function ClosestACI(ByVal SysCol As System.Drawing.Color) As Short
        Return System2Color(SysCol).ColorIndex
    End Function

End Module

Partial Public Module SupExtControls

    ''' <summary>
    ''' Replaces a list control's items by the strings, keeping the current text when it is still listed
    ''' </summary>
    <Extension()>
    Public Sub SetToList(ByVal LstCtl As ComboBox, ByVal StrLst As IEnumerable(Of String))
        Dim CurTxt As String = LstCtl.Text
        LstCtl.Items.Clear()
        For Each StrVal As String In StrLst
            LstCtl.Items.Add(StrVal)
        Next
        If LstCtl.Items.Contains(CurTxt) Then LstCtl.Text = CurTxt
    End Sub

End Module

#End Region

''' <summary>
''' Decimal places by kind of number, for SupGenFormat.FormatStr (FormatCode: conversion factors)
''' </summary>
Public Enum FormatTypes As Integer
    FormatCode = 10
End Enum
