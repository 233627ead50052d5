Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' One survey point: its name (number), coordinates, descriptions, the block that shows it in the
''' drawing and its extended data.
''' </summary>
Public Class SurveyPoint

#Region "Fields"
    Public Property Point As String = ""
    Public Property Northing As Double
    Public Property Easting As Double
    Public Property Elevation As Double
    Public Property RawDescription As String = ""
    Public Property Layer As String = ""
    Public Property ObjectId As ObjectId = ObjectId.Null
    Public Property Extended As Dictionary(Of String, String)
    Public Property IsValid As Boolean = True
    Public Property Tag As Object
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>A new point at a place; Points.Add gives it the next free number.</summary>
    Public Sub New(ByVal PntLoc As Point3d)
        Point = "<Auto>"
        Location = PntLoc
    End Sub
#End Region

#Region "Derived"
    Private _FulDes As String = Nothing

    ''' <summary>The description as expanded; the raw description until one is set.</summary>
    Public Property FullDescription As String
        Get
            Return If(_FulDes, RawDescription)
        End Get
        Set(value As String)
            _FulDes = value
        End Set
    End Property

    ''' <summary>Easting, northing and elevation as one point.</summary>
    Public Property Location As Point3d
        Get
            Return New Point3d(Easting, Northing, Elevation)
        End Get
        Set(value As Point3d)
            Easting = value.X
            Northing = value.Y
            Elevation = value.Z
        End Set
    End Property
#End Region

    Public Overrides Function ToString() As String
        Return Point & "," & Northing.ToString() & "," & Easting.ToString() & "," & Elevation.ToString() & "," & RawDescription
    End Function

End Class
