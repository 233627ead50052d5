' Stand-in for the BricsCAD host: members added for the point and polyline dialogs (Dlg009b):
' the working database, the continuous linetype id, loading a linetype file, the ellipse entity,
' and the 2D polyline built from a point list.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>The database that commands work in (the active drawing's unless one is set).</summary>
    Partial Public Class HostApplicationServices
        Private Shared m_WrkDbs As Database
        Public Shared Property WorkingDatabase As Database
            Get
                If m_WrkDbs IsNot Nothing Then Return m_WrkDbs
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            End Get
            Set(value As Database)
                m_WrkDbs = value
            End Set
        End Property
    End Class

    Partial Public Class SymbolUtilityServices
        ''' <summary>The id of the "Continuous" linetype record of the database.</summary>
        Public Shared Function GetLinetypeContinuousId(database As Database) As ObjectId
            Dim LtpTbl As LinetypeTable = database.LinetypeTableId.m_Obj
            Return LtpTbl("Continuous")
        End Function
    End Class

    Partial Public Class Database
        ''' <summary>
        ''' Defines the linetypes of a .lin file whose names match the pattern ("*" for all):
        ''' "*NAME,description" lines, each followed by its "A,dash,dash,..." line, where a text
        ''' element ["text",style,S=scale,R=angle,X=x,Y=y] belongs to the dash before it. A name
        ''' already defined raises DuplicateRecordName.
        ''' </summary>
        Public Sub LoadLineTypeFile(ltName As String, fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Linetype file not found.", fileName)
            Dim LtpTbl As LinetypeTable = LinetypeTableId.m_Obj
            Dim StyTbl As TextStyleTable = TextStyleTableId.m_Obj
            Dim LinArr() As String = IO.File.ReadAllLines(fileName)
            For LinIdx As Integer = 0 To LinArr.Length - 2
                Dim HdrStr As String = LinArr(LinIdx).Trim
                If Not HdrStr.StartsWith("*") Then Continue For
                Dim SepIdx As Integer = HdrStr.IndexOf(","c)
                Dim LtpNam As String = If(SepIdx < 0, HdrStr.Substring(1), HdrStr.Substring(1, SepIdx - 1)).Trim
                If Not LtpNam.ToUpperInvariant Like ltName.ToUpperInvariant Then Continue For
                If LtpTbl.Has(LtpNam) Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.DuplicateRecordName)
                Dim LtpRec As New LinetypeTableRecord With {.Name = LtpNam, .AsciiDescription = If(SepIdx < 0, "", HdrStr.Substring(SepIdx + 1))}
                Dim DshCnt As Integer = 0
                Dim PatLen As Double = 0.0
                For Each ElmStr As String In LinElements(LinArr(LinIdx + 1).Trim)
                    If ElmStr.StartsWith("[") Then
                        Dim TxtArr() As String = ElmStr.Trim("["c, "]"c).Split(","c)
                        Dim DshIdx As Integer = Math.Max(DshCnt - 1, 0)
                        LtpRec.SetTextAt(DshIdx, TxtArr(0).Trim.Trim(""""c))
                        If TxtArr.Length > 1 AndAlso StyTbl.Has(TxtArr(1).Trim) Then LtpRec.SetShapeStyleAt(DshIdx, StyTbl(TxtArr(1).Trim))
                        Dim OffX As Double = 0.0, OffY As Double = 0.0
                        For Each ArgStr As String In TxtArr.Skip(2)
                            Dim ArgVal As Double = Val(ArgStr.Substring(ArgStr.IndexOf("="c) + 1))
                            Select Case ArgStr.Trim.ToUpperInvariant.Substring(0, 1)
                                Case "S" : LtpRec.SetShapeScaleAt(DshIdx, ArgVal)
                                Case "X" : OffX = ArgVal
                                Case "Y" : OffY = ArgVal
                            End Select
                        Next
                        LtpRec.SetShapeOffsetAt(DshIdx, New Vector2d(OffX, OffY))
                    ElseIf ElmStr <> "A" Then
                        Dim DshLen As Double = Val(ElmStr)
                        LtpRec.SetDashLengthAt(DshCnt, DshLen)
                        PatLen += Math.Abs(DshLen)
                        DshCnt += 1
                    End If
                Next
                LtpRec.NumDashes = DshCnt
                LtpRec.PatternLength = PatLen
                LtpTbl.Add(LtpRec)
            Next
        End Sub

        ''' <summary>The comma-separated elements of a pattern line, a bracketed element kept whole.</summary>
        Private Shared Function LinElements(patLine As String) As List(Of String)
            Dim ElmLst As New List(Of String)
            Dim CurStr As String = ""
            Dim InBrk As Boolean = False
            For Each ChrVal As Char In patLine
                If ChrVal = "["c Then InBrk = True
                If ChrVal = "]"c Then InBrk = False
                If ChrVal = ","c AndAlso Not InBrk Then
                    ElmLst.Add(CurStr.Trim) : CurStr = ""
                Else
                    CurStr &= ChrVal
                End If
            Next
            If CurStr.Trim <> "" Then ElmLst.Add(CurStr.Trim)
            Return ElmLst
        End Function
    End Class

    ''' <summary>An ellipse: center, major axis (half the major diameter as a vector) and ratio.</summary>
    Partial Public Class Ellipse
        Inherits Curve
        Public Property Center As Point3d
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property MajorAxis As Vector3d = Vector3d.XAxis
        Public Property RadiusRatio As Double = 1.0
        Public Property StartAngle As Double
        Public Property EndAngle As Double = 2 * Math.PI
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Normal = unitNormal : Me.MajorAxis = majorAxis : Me.RadiusRatio = radiusRatio
            Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        Private Function PointAt(angVal As Double) As Point3d
            Dim MinAxs As Vector3d = Normal.CrossProduct(MajorAxis) * RadiusRatio
            Return Center + MajorAxis * Math.Cos(angVal) + MinAxs * Math.Sin(angVal)
        End Function
        ''' <summary>The ellipse as 64 chords per full turn.</summary>
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim SwpAng As Double = EndAngle - StartAngle
            If SwpAng <= 0 Then SwpAng += 2 * Math.PI
            Dim SegCnt As Integer = Math.Max(1, CInt(Math.Ceiling(SwpAng / (2 * Math.PI) * 64)))
            Dim PcsLst As New List(Of CrvPiece)
            For SegIdx As Integer = 0 To SegCnt - 1
                Dim AngOne As Double = StartAngle + SwpAng * SegIdx / SegCnt
                Dim AngTwo As Double = StartAngle + SwpAng * (SegIdx + 1) / SegCnt
                PcsLst.Add(CrvPiece.Line(PointAt(AngOne), PointAt(AngTwo), AngOne, AngTwo))
            Next
            Return PcsLst
        End Function
        Public Overrides Property Closed As Boolean
            Get
                Return EndAngle - StartAngle >= 2 * Math.PI - 0.000000001
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Center = Center.TransformBy(transform)
            MajorAxis = MajorAxis.TransformBy(transform)
            Normal = Normal.TransformBy(transform).GetNormal()
        End Sub
    End Class

    Public Enum Poly2dType
        SimplePoly = 0
        FitCurvePoly = 1
        QuadSplinePoly = 2
        CubicSplinePoly = 3
    End Enum

    Partial Public Class Polyline2d
        Public Property PolyType As Poly2dType = Poly2dType.SimplePoly
        Public Property Elevation As Double
        ''' <summary>A 2D polyline through the points (at the elevation), with the bulges if given.</summary>
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            PolyType = type
            Me.Elevation = elevation
            Me.Closed = closed
            Dim VtxIdx As Integer = 0
            For Each VtxPnt As Point3d In vertices
                Dim BlgVal As Double = If(bulges IsNot Nothing AndAlso VtxIdx < bulges.Count, bulges(VtxIdx), 0.0)
                AppendVertex(New Vertex2d(New Point3d(VtxPnt.X, VtxPnt.Y, elevation), BlgVal, startWidth, endWidth, 0))
                VtxIdx += 1
            Next
        End Sub
    End Class

    Partial Public Structure Extents3d
        ''' <summary>Both corners equal within the global tolerance.</summary>
        Public Function IsEqualTo(other As Extents3d) As Boolean
            Return MinPoint.IsEqualTo(other.MinPoint) AndAlso MaxPoint.IsEqualTo(other.MaxPoint)
        End Function
    End Structure

End Namespace
