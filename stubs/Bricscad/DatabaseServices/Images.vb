' Stand-in for the BricsCAD host's Teigha.DatabaseServices raster images: the image definition
' (a file and its pixel size), the placed image and the wipeout. Written from the plug-in's calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>An image file: its path and its size in pixels.</summary>
    Partial Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String = ""
        Public Property ActiveFileName As String = ""
        Public Property Size As Vector2d
        Public Property ResolutionMMPerPixel As Vector2d = New Vector2d(1, 1)
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return Size.X > 0 AndAlso Size.Y > 0
            End Get
        End Property
        ''' <summary>Reads the pixel size from the file.</summary>
        Public Sub Load()
            Dim FilNam = If(ActiveFileName <> "", ActiveFileName, SourceFileName)
            If Not IO.File.Exists(FilNam) Then Throw New IO.FileNotFoundException("Image file not found.", FilNam)
            Dim OldSiz = Size
            Using Img = System.Drawing.Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(FilNam)))
                Size = New Vector2d(Img.Width, Img.Height)
            End Using
            ' The images keep their vectors per pixel: another pixel size resizes them about their corner.
            If OldSiz.X <= 0 OrElse OldSiz.Y <= 0 OrElse Database Is Nothing Then Return
            For Each ImgRef In Database.StubObjects().OfType(Of RasterImage)().Where(Function(r) r.ImageDefId = ObjectId)
                ImgRef.Orientation = New CoordinateSystem3d(ImgRef.Orientation.Origin, ImgRef.Orientation.Xaxis * (Size.X / OldSiz.X), ImgRef.Orientation.Yaxis * (Size.Y / OldSiz.Y))
            Next
        End Sub
        ' The drawing's image dictionary, references to a definition and the file type (ImgCmdUtils).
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

    <Flags>
    Public Enum ImageDisplayOptions
        Show = 1
        ShowUnAligned = 2
        Clip = 4
        Transparent = 8
    End Enum

    ''' <summary>A placed image: lower left corner, the width (U) and height (V) vectors.</summary>
    Partial Public Class RasterImage
        Inherits Entity
        Public Property ImageDefId As ObjectId
        Public Property Orientation As CoordinateSystem3d = New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
        Public Property ShowImage As Boolean = True
        Public ReadOnly Property Width As Double
            Get
                Return Orientation.Xaxis.Length
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return Orientation.Yaxis.Length
            End Get
        End Property
        ''' <summary>The angle of the U vector; setting it turns the image about its corner.</summary>
        Public Property Rotation As Double
            Get
                Return Math.Atan2(Orientation.Xaxis.Y, Orientation.Xaxis.X)
            End Get
            Set(value As Double)
                Dim Org = Orientation.Origin
                Dim Mat = Matrix3d.Rotation(value - Rotation, Vector3d.ZAxis, Org)
                Orientation = New CoordinateSystem3d(Org, Orientation.Xaxis.TransformBy(Mat), Orientation.Yaxis.TransformBy(Mat))
            End Set
        End Property
        Public Function GetVertices() As Point3dCollection
            Dim Org = Orientation.Origin, U = Orientation.Xaxis, V = Orientation.Yaxis
            Dim PntCol As New Point3dCollection()
            For Each Pnt In {Org, Org + U, Org + U + V, Org + V, Org}
                PntCol.Add(Pnt)
            Next
            Return PntCol
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Dim Org = Orientation.Origin, U = Orientation.Xaxis, V = Orientation.Yaxis
            Return {Org, Org + U, Org + U + V, Org + V}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Orientation = New CoordinateSystem3d(Orientation.Origin.TransformBy(transform), Orientation.Xaxis.TransformBy(transform), Orientation.Yaxis.TransformBy(transform))
        End Sub
        Public Overrides Function ToString() As String
            Return "image " & String.Join(" ", StubPoints().Select(Function(p) StubFmt(p)))
        End Function
        Public Property DisplayOptions As ImageDisplayOptions = ImageDisplayOptions.Show
        Public Property ImageTransparency As Boolean
        ' The reference's name and its pixel-to-drawing transform (ImgCmdUtils).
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

    ''' <summary>A wipeout: a closed frame of points in a plane that hides what lies behind it.</summary>
    Partial Public Class Wipeout
        Inherits RasterImage
        Private m_Frm As New List(Of Point3d)
        Public Sub New()
        End Sub
        ''' <summary>Sets the frame from points in the plane of the normal (closed by repeating the first).</summary>
        Public Sub SetFrom(points As Point2dCollection, normal As Vector3d)
            m_Frm = New List(Of Point3d)
            For Each Pnt As Point2d In points
                m_Frm.Add(New Point3d(Pnt.X, Pnt.Y, 0))
            Next
        End Sub
        Public Function GetFrame() As Point3dCollection
            Dim PntCol As New Point3dCollection()
            For Each Pnt In m_Frm
                PntCol.Add(Pnt)
            Next
            Return PntCol
        End Function
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Frm
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Frm = m_Frm.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            Return "wipeout " & m_Frm.Count & " points"
        End Function
    End Class

End Namespace
