' Stand-in for the BricsCAD host's Teigha.DatabaseServices leaders and multileaders, with their own
' geometry. Written from the plug-in's calls.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    ''' <summary>A leader: its vertices and the MText it points at.</summary>
    Partial Public Class Leader
        Inherits Curve
        Private m_Vtx As New List(Of Point3d)
        Public Property Annotation As ObjectId
        Public Property HasArrowHead As Boolean = True
        Public Sub AppendVertex(point As Point3d)
            m_Vtx.Add(point)
        End Sub
        Public ReadOnly Property NumVertices As Integer
            Get
                Return m_Vtx.Count
            End Get
        End Property
        Public Function VertexAt(index As Integer) As Point3d
            Return m_Vtx(index)
        End Function
        Public Sub SetVertexAt(index As Integer, point As Point3d)
            m_Vtx(index) = point
        End Sub
        Friend Overrides Function Pieces() As List(Of CrvPiece)
            Dim PcsLst As New List(Of CrvPiece)
            If m_Vtx.Count = 0 Then Throw New Teigha.Runtime.Exception(ErrorStatus.InvalidInput)
            If m_Vtx.Count = 1 Then
                PcsLst.Add(CrvPiece.Line(m_Vtx(0), m_Vtx(0), 0, 0))
                Return PcsLst
            End If
            For i = 0 To m_Vtx.Count - 2
                PcsLst.Add(CrvPiece.Line(m_Vtx(i), m_Vtx(i + 1), i, i + 1))
            Next
            Return PcsLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Vtx = m_Vtx.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Vtx = New List(Of Point3d)(m_Vtx)
        End Sub
        Public Overrides Function ToString() As String
            Return "leader " & String.Join(" ", m_Vtx.Select(Function(p) StubFmt(p)))
        End Function
        Public Property Dimscale As Double = 1.0
        ''' <summary>Recomputes the leader against its annotation; the stand-in keeps the vertices as given.</summary>
        Public Sub EvaluateLeader()
        End Sub
    End Class

    Public Enum ContentType
        NoneContent = 0
        BlockContent = 1
        MTextContent = 2
        ToleranceContent = 3
    End Enum

    Public Enum TextAttachmentType
        AttachmentTopOfTop = 0
        AttachmentMiddle = 3
        AttachmentBottomOfBottom = 6
    End Enum
    Public Enum LeaderDirectionType
        UnknownLeader = 0
        LeftLeader = 1
        RightLeader = 2
    End Enum

    ''' <summary>A multileader: leader lines (lists of vertices) and its MText content.</summary>
    Partial Public Class MLeader
        Inherits Entity
        Private m_Lns As New List(Of List(Of Point3d))
        Public Property MText As MText
        Public Property ContentType As ContentType = ContentType.MTextContent
        ''' <summary>Adds a leader line starting at the point; returns its index.</summary>
        Public Function AddLeaderLine(point As Point3d) As Integer
            m_Lns.Add(New List(Of Point3d) From {point})
            Return m_Lns.Count - 1
        End Function
        Public Sub AddLastVertex(leaderLineIndex As Integer, point As Point3d)
            m_Lns(leaderLineIndex).Add(point)
        End Sub
        Public Function GetFirstVertex(leaderLineIndex As Integer) As Point3d
            Return m_Lns(leaderLineIndex)(0)
        End Function
        Public Function GetLastVertex(leaderLineIndex As Integer) As Point3d
            Dim Lin = m_Lns(leaderLineIndex)
            Return Lin(Lin.Count - 1)
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim PntLst = m_Lns.SelectMany(Function(l) l).ToList()
            If MText IsNot Nothing Then PntLst.Add(MText.Location)
            Return PntLst
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Lns = m_Lns.Select(Function(l) l.Select(Function(p) p.TransformBy(transform)).ToList()).ToList()
            If MText IsNot Nothing Then MText.TransformBy(transform)
        End Sub
        Protected Overrides Sub CloneParts()
            m_Lns = m_Lns.Select(Function(l) New List(Of Point3d)(l)).ToList()
            If MText IsNot Nothing Then MText = DirectCast(MText.Clone(), MText)
        End Sub
        Public Overrides Function ToString() As String
            Return "mleader " & String.Join(" ", m_Lns.SelectMany(Function(l) l).Select(Function(p) StubFmt(p))) & If(MText Is Nothing, "", " " & MText.ToString())
        End Function
        ''' <summary>Vertex VertexIndex of leader line LeaderLineIndex.</summary>
        Public Function GetVertex(leaderLineIndex As Integer, vertexIndex As Integer) As Point3d
            Return m_Lns(leaderLineIndex)(vertexIndex)
        End Function
        ' Multileader with block content (ImgCmdUtils.GeoInsert): leaders holding leader lines, a dogleg per
        ' leader, the block shown at the text end.
        Private m_Dog As New List(Of Geometry.Vector3d)
        Private m_TxtAtt As New Dictionary(Of LeaderDirectionType, TextAttachmentType)
        Public Property BlockContentId As ObjectId
        Public Property BlockScale As Geometry.Scale3d = New Geometry.Scale3d(1.0)
        Public Property LandingGap As Double
        ''' <summary>Adds a leader (a cluster of leader lines); returns its index.</summary>
        Public Function AddLeader() As Integer
            m_Dog.Add(Geometry.Vector3d.XAxis)
            Return m_Dog.Count - 1
        End Function
        ''' <summary>Adds an empty leader line to the leader; returns the line's index.</summary>
        Public Function AddLeaderLine(leaderIndex As Integer) As Integer
            If leaderIndex < 0 OrElse leaderIndex >= m_Dog.Count Then Throw New ArgumentOutOfRangeException(NameOf(leaderIndex))
            m_Lns.Add(New List(Of Geometry.Point3d))
            Return m_Lns.Count - 1
        End Function
        ''' <summary>The leader's dogleg (landing) direction.</summary>
        Public Sub SetDogleg(leaderIndex As Integer, vector As Geometry.Vector3d)
            m_Dog(leaderIndex) = vector.GetNormal()
        End Sub
        Public Sub SetTextAttachmentType(textAttachmentType As TextAttachmentType, leaderDirection As LeaderDirectionType)
            m_TxtAtt(leaderDirection) = textAttachmentType
        End Sub
        ''' <summary>Puts a vertex in front of the leader line's first one (the arrow end).</summary>
        Public Sub AddFirstVertex(leaderLineIndex As Integer, point As Geometry.Point3d)
            m_Lns(leaderLineIndex).Insert(0, point)
        End Sub
    End Class

End Namespace
