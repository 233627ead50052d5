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
