Imports Clipper2Lib

Namespace ClipEngine

''' <summary>
''' Integer point of the clip engine. Callers scale drawing units (by 10000) before they build these.
''' </summary>
Public Structure IntPoint

    Public X As Long
    Public Y As Long

    Public Sub New(ByVal X As Long, ByVal Y As Long)
        Me.X = X
        Me.Y = Y
    End Sub

End Structure

''' <summary>
''' Polygon clip engine on integer paths: paths are collected by AddPath and combined by Execute. The
''' work is handed to Clipper2 (Clipper64); subject and clip paths share one fill rule.
''' </summary>
Public Class Clipper

#Region "Fields"

    Private CliEng As New Clipper64

#End Region

#Region "Constructor"

    ' InitOpt bits: 1 reverses the solution orientation, 4 keeps collinear vertices.
    Public Sub New(Optional ByVal InitOpt As Integer = 0)
        CliEng.ReverseSolution = (InitOpt And 1) <> 0
        CliEng.PreserveCollinear = (InitOpt And 4) <> 0
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds one subject or clip path; False when it has too few points to count (closed needs 3).
    ''' </summary>
    Public Function AddPath(ByVal PntLst As List(Of IntPoint), ByVal PolTyp As PolyType, ByVal PthClo As Boolean) As Boolean
        If PntLst Is Nothing OrElse PntLst.Count < If(PthClo, 3, 2) Then Return False
        Dim PthLst As New Path64(PntLst.Count)
        For Each IntPnt As IntPoint In PntLst
            PthLst.Add(New Point64(IntPnt.X, IntPnt.Y))
        Next
        Dim PthSet As New Paths64 From {PthLst}
        If PolTyp = PolyType.ptClip Then
            CliEng.AddClip(PthSet)
        ElseIf PthClo Then
            CliEng.AddSubject(PthSet)
        Else
            CliEng.AddOpenSubject(PthSet)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the operation and fills Solution with the closed result paths (outer rings and holes).
    ''' </summary>
    Public Function Execute(ByVal CliTyp As ClipType, ByVal Solution As List(Of List(Of IntPoint)), ByVal FilTyp As PolyFillType) As Boolean
        Dim OpnSet As New Paths64
        Dim CloSet As New Paths64
        Dim ResVal As Boolean = CliEng.Execute(ToClipType(CliTyp), ToFillRule(FilTyp), CloSet, OpnSet)
        Solution.Clear()
        If Not ResVal Then Return False
        For Each PthLst As Path64 In CloSet
            Dim PntLst As New List(Of IntPoint)(PthLst.Count)
            For Each PthPnt As Point64 In PthLst
                PntLst.Add(New IntPoint(PthPnt.X, PthPnt.Y))
            Next
            Solution.Add(PntLst)
        Next
        Return True
    End Function

#End Region

#Region "Private"

    Private Shared Function ToClipType(ByVal CliTyp As ClipType) As Clipper2Lib.ClipType
        Select Case CliTyp
            Case ClipType.ctIntersection : Return Clipper2Lib.ClipType.Intersection
            Case ClipType.ctUnion : Return Clipper2Lib.ClipType.Union
            Case ClipType.ctDifference : Return Clipper2Lib.ClipType.Difference
            Case Else : Return Clipper2Lib.ClipType.Xor
        End Select
    End Function

    Private Shared Function ToFillRule(ByVal FilTyp As PolyFillType) As FillRule
        Select Case FilTyp
            Case PolyFillType.pftEvenOdd : Return FillRule.EvenOdd
            Case PolyFillType.pftNonZero : Return FillRule.NonZero
            Case PolyFillType.pftPositive : Return FillRule.Positive
            Case Else : Return FillRule.Negative
        End Select
    End Function

#End Region

End Class

End Namespace
