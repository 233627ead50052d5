' Stand-in for the BricsCAD host: members added for the plug-in's dialogs (Dlg009a):
' the drawing's pick-first selection change event (ExtDataEdit palette); ObjectId order (FigSubdivide);
' multileader block content, image definition/reference members, drawing extents and save (ImgCmdUtils).
Namespace Bricscad.ApplicationServices
    Partial Public Class Document
        ''' <summary>Raised when the drawing's pick-first (implied) selection changes.</summary>
        Public Event ImpliedSelectionChanged As EventHandler
        Friend Sub OnImpliedSelectionChanged()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Structure ObjectId
        ' Ids order as their handles, so a later object has the greater id.
        Public Shared Operator >(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) > 0
        End Operator
        Public Shared Operator <(a As ObjectId, b As ObjectId) As Boolean
            Return a.CompareTo(b) < 0
        End Operator
    End Structure
End Namespace

' Hatch: a pattern over closed loops of vertices (ExtDataDraw, GeoBoreColumns).
Namespace Teigha.DatabaseServices
    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum
    Partial Public Class Hatch
        Inherits Entity
        Private m_Loops As New List(Of List(Of Geometry.Point3d))
        Public Property PatternName As String = ""
        Public Property PatternType As HatchPatternType
        Public Property PatternScale As Double = 1.0
        Public Property PatternAngle As Double
        Public Property Associative As Boolean
        Public Property Elevation As Double
        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            PatternType = patType
            PatternName = patName
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return m_Loops.Count
            End Get
        End Property
        ''' <summary>Adds a loop of straight-sided vertices (bulges other than zero are not kept).</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Geometry.Point2dCollection, bulges As Geometry.DoubleCollection)
            m_Loops.Add(vertices.Cast(Of Geometry.Point2d).Select(Function(p) New Geometry.Point3d(p.X, p.Y, Elevation)).ToList())
        End Sub
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub
        ''' <summary>The outer loop's area less the others' (plan view).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim TotAre As Double = 0
                For i = 0 To m_Loops.Count - 1
                    Dim LopAre As Double = 0
                    Dim Lop = m_Loops(i)
                    For j = 0 To Lop.Count - 1
                        Dim a = Lop(j), b = Lop((j + 1) Mod Lop.Count)
                        LopAre += a.X * b.Y - b.X * a.Y
                    Next
                    TotAre += If(i = 0, 1, -1) * Math.Abs(LopAre) / 2
                Next
                Return TotAre
            End Get
        End Property
        Protected Overrides Function StubPoints() As IEnumerable(Of Geometry.Point3d)
            Return m_Loops.SelectMany(Function(l) l).ToArray()
        End Function
        Public Overrides Sub TransformBy(transform As Geometry.Matrix3d)
            m_Loops = m_Loops.Select(Function(l) l.Select(Function(p) p.TransformBy(transform)).ToList()).ToList()
        End Sub
        Protected Overrides Sub CloneParts()
            m_Loops = m_Loops.Select(Function(l) New List(Of Geometry.Point3d)(l)).ToList()
        End Sub
    End Class
End Namespace

' Annotative flag (EpaSwmmImport); solid history flag (GeoBoreCylinders); double crosshatch (GeoBoreColumns).
Namespace Teigha.DatabaseServices
    Partial Public Class DBObject
        Public Property Annotative As Boolean
    End Class
    Partial Public Class Solid3d
        Public Property RecordHistory As Boolean
    End Class
    Partial Public Class Hatch
        Public Property PatternDouble As Boolean
    End Class
End Namespace

' Multileader with block content (ImgCmdUtils.GeoInsert): leaders holding leader lines, a dogleg per
' leader, the block shown at the text end.
Namespace Teigha.DatabaseServices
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

    Partial Public Class MLeader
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

' Image definitions and references (ImgCmdUtils): the drawing's image dictionary, references to a
' definition, the file type, the reference's name and its pixel-to-drawing transform.
Namespace Teigha.DatabaseServices
    Partial Public Class RasterImageDef
        ''' <summary>The image dictionary ("ACAD_IMAGE_DICT") of the named objects dictionary; Null when the drawing has none.</summary>
        Public Shared Function GetImageDictionary(database As Database) As ObjectId
            Dim NodDic As DBDictionary = database.NamedObjectsDictionaryId.m_Obj
            If NodDic.Contains("ACAD_IMAGE_DICT") Then Return NodDic.GetAt("ACAD_IMAGE_DICT")
            Return ObjectId.Null
        End Function
        ''' <summary>How many image references (not erased) show this definition; locked tells whether any is on a locked layer.</summary>
        Public Function GetEntityCount(ByRef locked As Boolean) As Integer
            locked = False
            If Database Is Nothing Then Return 0
            Dim RefCnt As Integer = 0
            For Each Obj In Database.StubObjects()
                Dim ImgRef = TryCast(Obj, RasterImage)
                If ImgRef Is Nothing OrElse ImgRef.IsErased OrElse ImgRef.ImageDefId <> ObjectId Then Continue For
                RefCnt += 1
                Dim LayRec = TryCast(ImgRef.LayerId.m_Obj, LayerTableRecord)
                If LayRec IsNot Nothing AndAlso LayRec.IsLocked Then locked = True
            Next
            Return RefCnt
        End Function
        ''' <summary>The file's type from its extension: BMP, JPG, TIF, PNG, GIF ...</summary>
        Public ReadOnly Property FileType As String
            Get
                Dim FilExt = IO.Path.GetExtension(SourceFileName).TrimStart("."c).ToUpperInvariant()
                Select Case FilExt
                    Case "JPEG" : Return "JPG"
                    Case "TIFF" : Return "TIF"
                    Case Else : Return FilExt
                End Select
            End Get
        End Property
    End Class

    Partial Public Class RasterImage
        ''' <summary>The name of the definition shown: its key in the image dictionary, else its file name.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim DefObj = TryCast(ImageDefId.m_Obj, RasterImageDef)
                If DefObj Is Nothing Then Return ""
                If DefObj.Database IsNot Nothing Then
                    Dim DicOid = RasterImageDef.GetImageDictionary(DefObj.Database)
                    If Not DicOid.IsNull Then
                        For Each DicEnt As System.Collections.DictionaryEntry In DirectCast(DicOid.m_Obj, DBDictionary)
                            If CType(DicEnt.Value, ObjectId) = ImageDefId Then Return CStr(DicEnt.Key)
                        Next
                    End If
                End If
                Return IO.Path.GetFileNameWithoutExtension(DefObj.SourceFileName)
            End Get
        End Property
        ''' <summary>Takes pixel (column, row) to the drawing; (0,0) is the centre of the upper left pixel and
        ''' rows run down (a world file's six values are the X axis, Y axis and origin of this transform).</summary>
        Public ReadOnly Property PixelToModelTransform As Geometry.Matrix3d
            Get
                Dim DefObj = TryCast(ImageDefId.m_Obj, RasterImageDef)
                Dim PxlWid As Double = If(DefObj Is Nothing OrElse DefObj.Size.X <= 0, 1, DefObj.Size.X)
                Dim PxlHgt As Double = If(DefObj Is Nothing OrElse DefObj.Size.Y <= 0, 1, DefObj.Size.Y)
                Dim ColVec = Orientation.Xaxis / PxlWid
                Dim RowVec = -(Orientation.Yaxis / PxlHgt)
                Dim OrgPnt = Orientation.Origin + Orientation.Yaxis + ColVec * 0.5 + RowVec * 0.5
                Dim NrmVec = ColVec.CrossProduct(RowVec)
                Return New Geometry.Matrix3d(New Double() {ColVec.X, RowVec.X, NrmVec.X, OrgPnt.X,
                                                          ColVec.Y, RowVec.Y, NrmVec.Y, OrgPnt.Y,
                                                          ColVec.Z, RowVec.Z, NrmVec.Z, OrgPnt.Z,
                                                          0, 0, 0, 1})
            End Get
        End Property
    End Class
End Namespace

' Drawing extents and save (ImgCmdUtils.WorldCommand "Drawings").
Namespace Teigha.DatabaseServices
    Public Enum DwgVersion
        Current = 0
    End Enum

    Partial Public Class Database
        ''' <summary>A drawing shown in no window has no view to zoom: its extents are brought up to its model space.</summary>
        Public Sub ZoomExtents()
            UpdateExt(True)
        End Sub
        ''' <summary>No DWG writer exists here: the file gets the stand-in's own drawing form (DwgFile.vb),
        ''' which ReadDwgFile reads back, and the drawing takes the file's name. The saved extents take
        ''' in model space, as the host keeps them while the drawing grows.</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            UpdateExt(True)
            StubWriteFile(fileName)
            Me.Filename = fileName
        End Sub
    End Class
End Namespace
