' Stand-in for the BricsCAD host's runtime classes (RXObject, RXClass), the drawable base, the
' overrule registry, the graphics interface (world drawing and its geometry, traits, text style,
' material maps) and the colours. Written from the plug-in's calls.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports System.Globalization

Namespace Teigha.Runtime
    Partial Public Class DisposableWrapper
        Implements IDisposable
        Public Property AutoDelete As Boolean = True
        ''' <summary>
        ''' Always IntPtr.Zero, because no native object stands behind this wrapper; in the host it
        ''' points at the wrapped unmanaged object.
        ''' </summary>
        Public ReadOnly Property UnmanagedObject As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property
        Public ReadOnly Property IsDisposed As Boolean
        ''' <summary>
        ''' Does nothing and leaves IsDisposed False, whereas the host's Dispose releases the native
        ''' object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class RXObject
        Inherits DisposableWrapper
        Public Shared Function GetClass(type As Type) As RXClass
            Return RXClass.GetClass(type)
        End Function
        Public Function GetRXClass() As RXClass
            Return RXClass.GetClass(Me.GetType())
        End Function
    End Class

    ''' <summary>One class of the stand-in's object model, named as the host names it.</summary>
    Partial Public Class RXClass
        Inherits RXObject
        Private Shared ReadOnly m_Cls As New Dictionary(Of Type, RXClass)
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Friend ReadOnly Property ClsType As Type
        Private Sub New(type As Type)
            ClsType = type
            ' Prefixing the .NET type name gives AcDbPolyline3d and AcDbSolid3d, where the host's
            ' classes are named AcDb3dPolyline and AcDb3dSolid.
            Name = "AcDb" & type.Name.Replace("DBPoint", "Point").Replace("DBText", "Text")
            DxfName = StubDxf(type)
        End Sub
        Friend Shared Function StubDxf(type As Type) As String
            Select Case type.Name
                Case "DBPoint" : Return "POINT"
                Case "DBText" : Return "TEXT"
                Case "Polyline" : Return "LWPOLYLINE"
                Case "Polyline3d" : Return "POLYLINE"
                Case "Face" : Return "3DFACE"
                Case "BlockReference" : Return "INSERT"
                Case "AttributeReference" : Return "ATTRIB"
                Case "AttributeDefinition" : Return "ATTDEF"
                Case "PolylineVertex3d" : Return "VERTEX"
                Case "Solid3d" : Return "3DSOLID"
                Case "RasterImage" : Return "IMAGE"
                Case "MLeader" : Return "MULTILEADER"
                Case "Table" : Return "ACAD_TABLE"
                ' An unlisted type gets its uppercased .NET name, which can differ from the host's
                ' DXF name, as with Polyline2d, which the host names POLYLINE.
                Case Else : Return type.Name.ToUpperInvariant()
            End Select
        End Function
        Public Shared Function GetClass(type As Type) As RXClass
            SyncLock m_Cls
                Dim Cls As RXClass = Nothing
                If Not m_Cls.TryGetValue(type, Cls) Then
                    Cls = New RXClass(type)
                    m_Cls(type) = Cls
                End If
                Return Cls
            End SyncLock
        End Function
        Public Function IsDerivedFrom(other As RXClass) As Boolean
            Return other.ClsType.IsAssignableFrom(ClsType)
        End Function
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The overrules registered per class, and the global switch.</summary>
    Partial Public Class Overrule
        Inherits RXObject
        Friend Shared ReadOnly Registered As New List(Of KeyValuePair(Of RXClass, Overrule))
        Public Shared Property Overruling As Boolean
        Public Shared Sub AddOverrule(targetClass As RXClass, overrule As Overrule, addAtHead As Boolean)
            If addAtHead Then
                Registered.Insert(0, New KeyValuePair(Of RXClass, Overrule)(targetClass, overrule))
            Else
                Registered.Add(New KeyValuePair(Of RXClass, Overrule)(targetClass, overrule))
            End If
        End Sub
        Public Shared Sub RemoveOverrule(targetClass As RXClass, overrule As Overrule)
            Registered.RemoveAll(Function(k) k.Key Is targetClass AndAlso k.Value Is overrule)
        End Sub
        Public Shared Function HasOverrule(overruledSubject As RXObject, overrule As RXClass) As Boolean
            ' Ignores overruledSubject and gives True when an overrule of that class is registered
            ' for any target, whereas the host asks about the given object.
            Return Registered.Any(Function(k) k.Value.GetRXClass() Is overrule)
        End Function
        ''' <summary>The stand-in's view of the registry, for the host program and tests.</summary>
        Public Shared Function StubRegistered() As IList(Of KeyValuePair(Of RXClass, Overrule))
            Return Registered.AsReadOnly()
        End Function
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    Partial Public Class Drawable
        Inherits Teigha.Runtime.RXObject
        Public Overridable ReadOnly Property Id As ObjectId
            Get
                ' ObjectId.Null unless a subclass overrides it, whereas in the host a
                ' database-resident entity gives its own id.
                Return ObjectId.Null
            End Get
        End Property
    End Class

    Partial Public Class DrawableOverrule
        Inherits Teigha.Runtime.Overrule
        Public Overridable Function WorldDraw(drawable As Drawable, wd As WorldDraw) As Boolean
            ' Draws nothing and returns True, whereas the host's base call lets the drawable draw
            ' itself, so calling MyBase here draws no entity.
            Return True
        End Function
        ''' <summary>
        ''' Empty, whereas the host's base call lets the drawable draw its viewport graphics.
        ''' </summary>
        Public Overridable Sub ViewportDraw(drawable As Drawable, vd As ViewportDraw)
        End Sub
        Public Overridable Function SetAttributes(drawable As Drawable, traits As DrawableTraits) As Integer
            ' Returns 0 without asking the drawable for its attributes, which the host's base call
            ' does.
            Return 0
        End Function
    End Class

    Partial Public Class WorldDraw
        Public ReadOnly Property SubEntityTraits As New SubEntityTraits
        Public ReadOnly Property Geometry As New WorldGeometry
        Public Sub New()
            Geometry.Traits = SubEntityTraits
        End Sub
    End Class
    Partial Public Class ViewportDraw
    End Class
    Partial Public Class DrawableTraits
    End Class

    Partial Public Structure FontDescriptor
        Public ReadOnly Property TypeFace As String
        Public ReadOnly Property Bold As Boolean
        Public ReadOnly Property Italic As Boolean
        Public ReadOnly Property CharacterSet As Integer
        Public ReadOnly Property PitchAndFamily As Integer
        Public Sub New(typeFace As String, bold As Boolean, italic As Boolean, characterSet As Integer, pitchAndFamily As Integer)
            Me.TypeFace = typeFace
            Me.Bold = bold
            Me.Italic = italic
            Me.CharacterSet = characterSet
            Me.PitchAndFamily = pitchAndFamily
        End Sub
    End Structure

    Partial Public Class TextStyle
        Public Property TextSize As Double = 1.0
    End Class

    ''' <summary>Traits of what a jig draws next (only the colour is kept).</summary>
    Partial Public Class SubEntityTraits
        Public Property Color As Short
        Public Property TrueColor As Teigha.Colors.EntityColor
    End Class
    ''' <summary>What a jig or an overrule draws: each line is kept in StubDrawn.</summary>
    Partial Public Class WorldGeometry
        Public Function WorldLine(startPoint As Point3d, endPoint As Point3d) As Boolean
            StubNote("line", startPoint, endPoint)
            Return True
        End Function
        Friend Traits As SubEntityTraits
        ''' <summary>What was drawn, one item each ("line x,y,z - x,y,z", "arc ...", "text "..." at x,y,z"), with its true colour.</summary>
        Public ReadOnly StubDrawn As New List(Of String)
        Friend Sub StubNote(item As String, ParamArray pts As Point3d())
            Dim PntStr = String.Join(" - ", pts.Select(Function(p) String.Format(CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", p.X, p.Y, p.Z)))
            Dim ClrStr = If(Traits Is Nothing OrElse Traits.TrueColor Is Nothing, "", String.Format(" colour {0},{1},{2}", Traits.TrueColor.Red, Traits.TrueColor.Green, Traits.TrueColor.Blue))
            StubDrawn.Add(item & " " & PntStr & ClrStr)
        End Sub
        ''' <summary>
        ''' Records only the message and position, ignoring normal, direction, raw and textStyle,
        ''' which the host uses to orient and size the text.
        ''' </summary>
        Public Function Text(position As Point3d, normal As Vector3d, direction As Vector3d, message As String, raw As Boolean, textStyle As TextStyle) As Boolean
            StubNote("text """ & message & """ at", position)
            Return True
        End Function
        Public Function CircularArc(start As Point3d, point As Point3d, endingPoint As Point3d, arcType As ArcType) As Boolean
            ' arcType is ignored, so a sector or chord is recorded as a plain arc.
            StubNote("arc", start, point, endingPoint)
            Return True
        End Function
    End Class

    Public Enum Projection
        kPlanar = 0
        kBox = 1
        kCylinder = 2
        kSphere = 3
    End Enum
    Public Enum Tiling
        kInheritTiling = 0
        kTile = 1
        kCrop = 2
        kClamp = 3
        kMirror = 4
    End Enum
    Public Enum AutoTransform
        kInheritAutoTransform = 0
        kNone = 1
        kObject = 2
        kModel = 4
    End Enum
    Public Enum Source
        kScene = 0
        kFile = 1
        kProcedural = 2
    End Enum
    Public Enum Method
        kInherit = 0
        kOverride = 1
    End Enum
    ''' <summary>How a material map is laid on an object.</summary>
    Public Class Mapper
        Public ReadOnly Property Projection As Projection
        Public ReadOnly Property UTiling As Tiling
        Public ReadOnly Property VTiling As Tiling
        Public ReadOnly Property AutoTransform As AutoTransform
        Public ReadOnly Property Transform As Matrix3d
        Public Sub New(projection As Projection, uTiling As Tiling, vTiling As Tiling, autoTransform As AutoTransform, transform As Matrix3d)
            Me.Projection = projection : Me.UTiling = uTiling : Me.VTiling = vTiling
            Me.AutoTransform = autoTransform : Me.Transform = transform
        End Sub
    End Class
    Public Class MaterialTexture
    End Class
    ''' <summary>An image map of a material: its source file, blend factor and mapper.</summary>
    Public Class MaterialMap
        Public ReadOnly Property Source As Source
        Public ReadOnly Property SourceFileName As String
        Public ReadOnly Property Texture As MaterialTexture
        Public ReadOnly Property BlendFactor As Double
        Public ReadOnly Property Mapper As Mapper
        Public Sub New(source As Source, fileName As String, texture As MaterialTexture, blendFactor As Double, mapper As Mapper)
            Me.Source = source : SourceFileName = fileName : Me.Texture = texture
            Me.BlendFactor = blendFactor : Me.Mapper = mapper
        End Sub
    End Class
    Public Class MaterialColor
        Public ReadOnly Property Method As Method
        Public ReadOnly Property Factor As Double
        Public ReadOnly Property Color As Teigha.Colors.EntityColor
        Public Sub New(method As Method, factor As Double, color As Teigha.Colors.EntityColor)
            Me.Method = method : Me.Factor = factor : Me.Color = color
        End Sub
    End Class
    Public Class MaterialDiffuseComponent
        Public ReadOnly Property Color As MaterialColor
        Public ReadOnly Property Map As MaterialMap
        Public Sub New(color As MaterialColor, map As MaterialMap)
            Me.Color = color : Me.Map = map
        End Sub
    End Class

    Public Enum ArcType
        ArcSimple = 0
        ArcSector = 1
        ArcChord = 2
    End Enum
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class OsnapOverrule
        Inherits Teigha.Runtime.Overrule
    End Class

    Partial Public Structure SubentityId
        Public ReadOnly Property Type As SubentityType
        Public ReadOnly Property IndexPtr As IntPtr
        Public Sub New(type As SubentityType, index As IntPtr)
            Me.Type = type
            IndexPtr = index
        End Sub
    End Structure
    Public Enum SubentityType
        Null = 0
        Face = 1
        Edge = 2
        Vertex = 3
    End Enum

    ''' <summary>The ids from the outermost picked entity inward.</summary>
    Partial Public Structure FullSubentityPath
        Private ReadOnly m_Ids As ObjectId()
        Public ReadOnly Property SubentId As SubentityId
        Public Sub New(objectIds As ObjectId(), subentId As SubentityId)
            m_Ids = objectIds
            Me.SubentId = subentId
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return If(m_Ids, New ObjectId() {})
        End Function
    End Structure
End Namespace

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByBlock = 193
        ByLayer = 192
        ByColor = 194
        ByAci = 195
        ByPen = 196
        Foreground = 197
        LayerOff = 198
        LayerFrozen = 199
        None = 200
    End Enum

    ''' <summary>An AutoCAD colour index (1-255, 0 by block, 256 by layer) or a true colour.</summary>
    Partial Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte
        Private Sub New(mth As ColorMethod, idx As Short, r As Byte, g As Byte, b As Byte)
            ColorMethod = mth
            ColorIndex = idx
            Red = r : Green = g : Blue = b
        End Sub
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            If colorMethod = ColorMethod.ByLayer Then colorIndex = 256
            If colorMethod = ColorMethod.ByBlock Then colorIndex = 0
            If colorIndex = 256 Then colorMethod = ColorMethod.ByLayer
            If colorIndex = 0 Then colorMethod = ColorMethod.ByBlock
            Dim Rgb = AciRgb(colorIndex)
            Return New Color(colorMethod, colorIndex, Rgb.R, Rgb.G, Rgb.B)
        End Function
        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, NearestAci(red, green, blue), red, green, blue)
        End Function
        Public Shared Function FromColor(value As System.Drawing.Color) As Color
            Return FromRgb(value.R, value.G, value.B)
        End Function
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(Red, Green, Blue)
            End Get
        End Property
        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return ColorMethod = ColorMethod.ByLayer
            End Get
        End Property
        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return ColorMethod = ColorMethod.ByBlock
            End Get
        End Property
        Public ReadOnly Property IsByAci As Boolean
            Get
                Return ColorMethod = ColorMethod.ByAci
            End Get
        End Property
        Public ReadOnly Property ColorNameForDisplay As String
            Get
                Select Case ColorMethod
                    Case ColorMethod.ByLayer : Return "ByLayer"
                    Case ColorMethod.ByBlock : Return "ByBlock"
                    Case ColorMethod.ByColor : Return Red & "," & Green & "," & Blue
                    Case Else : Return ColorIndex.ToString()
                End Select
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return ColorNameForDisplay
        End Function
        ''' <summary>The standard colours 1-9 exactly; the rest of the 255 from their hue rings.</summary>
        Friend Shared Function AciRgb(idx As Integer) As System.Drawing.Color
            Dim Std As Integer() = {&H0, &HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}
            If idx >= 0 AndAlso idx <= 9 Then Return System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(Std(idx)))
            ' Indices 10-255 are computed here (250-255 as even grey steps, the rest from hue
            ' rings), so their RGB and NearestAci's pick may differ from the host's fixed palette.
            If idx >= 250 AndAlso idx <= 255 Then
                Dim Gry = CInt(51 + (idx - 250) * 40.8)
                Return System.Drawing.Color.FromArgb(Gry, Gry, Gry)
            End If
            If idx > 255 Then Return System.Drawing.Color.White
            Dim Hue = ((idx - 10) \ 10) * 15.0
            Dim Sub10 = (idx - 10) Mod 10
            Dim Val = {1.0, 1.0, 0.65, 0.65, 0.5, 0.5, 0.3, 0.3, 0.15, 0.15}(Sub10)
            Dim Sat = If(Sub10 Mod 2 = 0, 1.0, 0.5)
            Dim Hi = CInt(Math.Floor(Hue / 60)) Mod 6
            Dim F = Hue / 60 - Math.Floor(Hue / 60)
            Dim P = Val * (1 - Sat), Q = Val * (1 - F * Sat), T = Val * (1 - (1 - F) * Sat)
            Dim Rgb = {({Val, T, P}), ({Q, Val, P}), ({P, Val, T}), ({P, Q, Val}), ({T, P, Val}), ({Val, P, Q})}(Hi)
            Return System.Drawing.Color.FromArgb(CInt(Rgb(0) * 255), CInt(Rgb(1) * 255), CInt(Rgb(2) * 255))
        End Function
        Friend Shared Function NearestAci(r As Byte, g As Byte, b As Byte) As Short
            Dim Bst As Short = 7, BstDst = Double.MaxValue
            For i As Short = 1 To 255
                Dim C = AciRgb(i)
                Dim D = (CInt(C.R) - r) ^ 2 + (CInt(C.G) - g) ^ 2 + (CInt(C.B) - b) ^ 2
                If D < BstDst Then
                    BstDst = D
                    Bst = i
                End If
            Next
            Return Bst
        End Function
    End Class

    Partial Public Class EntityColor
        ''' <summary>
        ''' EntityColor is a class here, so TrueColor can be Nothing and StubNote checks for that,
        ''' whereas the host's EntityColor is a structure.
        ''' </summary>
        Public ReadOnly Property ColorIndex As Short
        Public Sub New(colorIndex As Short)
            Me.ColorIndex = colorIndex
        End Sub
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte
        ''' <summary>A true colour.</summary>
        Public Sub New(red As Byte, green As Byte, blue As Byte)
            Me.Red = red : Me.Green = green : Me.Blue = blue
        End Sub
    End Class
End Namespace
