Imports sysd = System.Diagnostics
Imports systdrw = System.Drawing
Imports systm = System.Math
Imports systr = System.Runtime
Imports tt3d = Teigha.Geometry.Point3d
Imports tt2d = Teigha.Geometry.Point2d
Namespace TinFastIds
Public Class Vertex
    Friend idv As Integer
    Friend xcd, ycd As Double
    Friend hash As Integer
    Friend type As VertexType

    ''' <summary>
    ''' Only X and Y are kept and Z is dropped. ID stays 0 until it is assigned.
    ''' </summary>
    Public Sub New(ByVal PntLoc As tt3d)
        xcd = PntLoc.X
        ycd = PntLoc.Y
        type = VertexType.InputVertex
    End Sub
    Public Property ID() As Integer
        Get
            Return Me.idv
        End Get
        Set(ByVal value As Integer)
            Me.idv = value
        End Set
    End Property
    Public Property X() As Double
        Get
            Return xcd
        End Get
        Set(ByVal value As Double)
            xcd = value
        End Set
    End Property

    Public Property Y() As Double
        Get
            Return ycd
        End Get
        Set(ByVal value As Double)
            ycd = value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 returns X and index 1 returns Y. Any other index throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal i As Integer) As Double
        Get
            Dim myValue As Double
            If i = 0 Then

                myValue = Me.X
            ElseIf i = 1 Then
                myValue = Me.Y
            Else
                Throw New ArgumentOutOfRangeException("Index must be 0 or 1.")
            End If

            Return myValue
        End Get
    End Property

End Class

Public Class TriangleFast : Implements ITriangle
    'A triangle contains a reference to each of its three vertices and
    'to its three neighbors.

    Friend hash As Integer
    Friend idv As Integer
    Friend neighbors() As Otri
    Friend vertices() As Vertex
    Friend infected As Boolean

    ''' <summary>
    ''' ReDim with an upper bound of 2 gives three slots, indices 0 to 2, one per corner.
    ''' </summary>
    Public Sub New()
        ReDim vertices(2)
        ReDim neighbors(2)
    End Sub

    Public Property ID() As Integer Implements ITriangle.ID
        Get
            Return idv
        End Get
        Set(ByVal value As Integer)
            idv = value
        End Set
    End Property
    ''' <summary>
    ''' Returns -1 while the corner vertex is unset, so callers can tell an empty corner from a
    ''' vertex whose ID is still 0.
    ''' </summary>
    Public ReadOnly Property P0() As Integer Implements ITriangle.P0
        Get
            If Not Me.vertices(0) Is Nothing Then

                Return Me.vertices(0).ID
            End If
            Return -1
        End Get
    End Property
    Public ReadOnly Property P1() As Integer Implements ITriangle.P1
        Get
            If Not Me.vertices(1) Is Nothing Then

                Return Me.vertices(1).ID
            End If
            Return -1
        End Get
    End Property
    Public ReadOnly Property P2() As Integer Implements ITriangle.P2
        Get
            If Not Me.vertices(2) Is Nothing Then

                Return Me.vertices(2).ID
            End If
            Return -1
        End Get
    End Property
End Class
End Namespace
Public Module TinSupport
    ''' <summary>
    ''' A new dictionary is built on every call, so callers may change the result freely. A repeated
    ''' key in the initializer throws when the function is called, not at compile time.
    ''' </summary>
    Private Function TinFiltDict() As Dictionary(Of String, Boolean)
        'this is the master dictionary. It lists all the acceptable surfaces or grids imported or would-be-imported by mapworks
        'the bool value is for whether the type should result in a surface. "False" should be used for everything else
        Return New Dictionary(Of String, Boolean) From {
        {"Autodesk Binary Pnt/Tin (*.tin)", False},
        {"Carlson Binary Tin (*.tin)", False},
        {"ESRI ArcInfo UnGenTin (*.net)", False},
        {"GoCAD Tsurf Format (*.ts)", False},
        {"LandXML Single Surface (*.xml)", False},
         {"MapWorks Surface Tin (*.mst)", True},
         {"Topcon Surface Tin (*.tn3)", False},
        {"Trimble Tin Models (*.ttm)", True},
        {"VTP Intermediate TIN Format (*.itf)", True}
    }

    End Function
    ''' <summary>
    ''' Only entries flagged True are returned, and they are sorted, so their order does not depend
    ''' on the order of the dictionary entries.
    ''' </summary>
    Public Function TinImportHeaders() As List(Of String)
        'used to populate a form that lists all the file types mapworks would like to import as surfaces
        Dim RetLst As New List(Of String)
        For Each Pair As KeyValuePair(Of String, Boolean) In TinFiltDict()
            If Pair.Value = True Then RetLst.Add(Pair.Key)
        Next
        RetLst.Sort()
        Return RetLst
    End Function
    ''' <summary>
    ''' Every entry is returned whatever its flag, sorted by name.
    ''' </summary>
    Public Function TinImportFilters() As List(Of String)
        'these are filter strings, used for file import dialog
        Dim RetLst As New List(Of String)
        For Each Pair As KeyValuePair(Of String, Boolean) In TinFiltDict()
            RetLst.Add(Pair.Key)
        Next
        RetLst.Sort()
        Return RetLst
    End Function
    ''' <summary>
    ''' This list is not sorted, so the order of the Add calls is the order callers receive.
    ''' </summary>
    Public Function TinExportFilters() As List(Of String)
        'file types tin surfaces can be exported to.
        Dim RetLst As New List(Of String)
        RetLst.Add("Comma Separated Values (*.csv)")
        RetLst.Add("Drawing Exchange File (*.dxf)")
        RetLst.Add("ESRI ArcInfo UnGenTin (*.net)")
        RetLst.Add("GoCAD Tsurf Format (*.ts)")
        RetLst.Add("LandXML Single Surface (*.xml)")
        RetLst.Add("MapWorks Surface Tin (*.mst)")
        RetLst.Add("Topcon Surface Tin (*.tn3)")
        'Trimble TTMs are only offered while debugging
        If sysd.Debugger.IsAttached = True Then RetLst.Add("Trimble Tin Models (*.ttm)")
        RetLst.Add("VTP Intermediate TIN Format (*.itf)")
        Return RetLst
    End Function

    ''' <summary>
    ''' Returns 0 for any filter that is not STL. For STL filters the test ignores case and checks
    ''' BINARY before ASCII, so a filter naming both gives 1. For example, "STL Binary (*.stl)"
    ''' gives 1, "STL ASCII (*.stl)" gives 2 and a bare "*.stl" gives 3. A Nothing filter throws on
    ''' ToUpper.
    ''' </summary>
    Public Function TinOutputOption(ByVal FltStr As String) As Integer
        'surface types STL can be exported to. Because STL has the various teigha methods, we offer several options
        TinOutputOption = 0
        If FltStr.ToUpper.Contains("*.STL") = True Then
            If FltStr.ToUpper.Contains("BINARY") = True Then Return 1
            If FltStr.ToUpper.Contains("ASCII") = True Then Return 2
            Return 3
        End If
    End Function
    'This section maps out the native mapworks file formats. 

    'MapWorks tin header format
    Public Structure OldHeader
        <VBFixedString(20)> Dim HdrStr As String
        Dim HdrVer As Short 'Integer*2     !Version of header
        <VBFixedString(80)> Dim DesStr As String 'Character *(DesStrLen) !Title of tin
        Dim PrjCod As Integer 'Integer*4     !Coordinate system identifier
        <VBFixedString(30)> Dim CreNam As String 'Character *(CreTimLen) !Program that wrote tin file
        Dim DatTim As Date 'Date&Timestamp of data
        Dim EasMin As Double 'Real*8        !Easting minimum
        Dim NorMin As Double 'Real*8        !Northing minimum
        Dim EasMax As Double 'Real*8        !Easting maximum
        Dim NorMax As Double 'Real*8        !Northing maximum
        Dim ElvMin As Double 'Real*8        !Elevation Minimum
        Dim ElvMax As Double 'Real*8        !Elevation Maximum
        Dim NumPts As Integer 'Integer*4     !Number of unique points
        Dim NumEdg As Integer 'Integer*4     !Number of edges
        Dim NumTri As Integer 'Integer*4     !Number of triangles
    End Structure
    'MapWorks tin point format
    Public Structure PointD3
        Dim X As Double 'Real*8        !Point Location
        Dim Y As Double 'Real*8        !Point Location
        Dim Z As Double 'Real*8        !Point Location
    End Structure
    'MapWorks tin triangle format
    Public Structure TinTriangle
        Dim Id1 As UInteger 'Integer*4     !Triangle point index
        Dim Id2 As UInteger 'Integer*4     !Triangle point index
        Dim Id3 As UInteger 'Integer*4     !Triangle point index
    End Structure
    'MapWorks tin edge format
    Public Structure TinEdge
        Public Id1 As UInteger 'Integer*4     !Edge point index
        Public Id2 As UInteger 'Integer*4     !Edge point index
        Public Int As Boolean 'Integer*2     !Interior edge flag
    End Structure
    Public Structure OldTriangle
        Public Id1 As Integer
        Public Id2 As Integer
        Public Id3 As Integer
        Public Vis As Boolean
    End Structure
    Public Structure OldEdge
        Public Id1 As Integer
        Public Id2 As Integer
        Public Int As Boolean
    End Structure

End Module
