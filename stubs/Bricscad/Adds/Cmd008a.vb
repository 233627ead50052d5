' Stand-in for the BricsCAD host: members added for the plug-in's command modules (Cmd008a):
' the entity jig (CircleJig), removing ids from a group (Parcels), 2D extents and the text style of the graphics interface (Support.ExtentsBox),
' the wipeout of symbol blocks (SupExtBlockRec.AddStrings), entity hyperlinks (PntCmdUtils.HyperLink),
' multiline styles and 3D solids of pipe networks (ComPipes).
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Partial Public Structure Extents2d
        Private m_Min As Point2d
        Private m_Max As Point2d
        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            m_Min = New Point2d(Math.Min(minX, maxX), Math.Min(minY, maxY))
            m_Max = New Point2d(Math.Max(minX, maxX), Math.Max(minY, maxY))
        End Sub
        Public ReadOnly Property MinPoint As Point2d
            Get
                Return m_Min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return m_Max
            End Get
        End Property
    End Structure
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class Group
        ''' <summary>Takes each of the ids out of the group (Parcels.ObjectRemove).</summary>
        Public Sub Remove(ids As ObjectIdCollection)
            For Each Oid As ObjectId In ids
                Remove(Oid)
            Next
        End Sub
    End Class
End Namespace

Namespace Teigha.GraphicsInterface
    Partial Public Class TextStyle
        Public Property TextSize As Double = 1.0
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Partial Public Class JigPromptDistanceOptions
        Public Property Message As String = ""
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>The jig's prompts: each acquisition is one editor prompt (one line of input).</summary>
    Partial Public Class JigPrompts
        Private ReadOnly m_Edt As Editor
        Friend Sub New(edt As Editor)
            m_Edt = edt
        End Sub
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim Opt As New PromptDistanceOptions(options.Message)
            Opt.UseBasePoint = options.UseBasePoint
            Opt.BasePoint = options.BasePoint
            Opt.UserInputControls = options.UserInputControls
            Return m_Edt.GetDistance(Opt)
        End Function
    End Class

    Partial Public MustInherit Class EntityJig
        Private ReadOnly m_Ent As Entity
        Protected Sub New(entity As Entity)
            m_Ent = entity
        End Sub
        Protected ReadOnly Property Entity As Entity
            Get
                Return m_Ent
            End Get
        End Property
        Protected MustOverride Function Update() As Boolean
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
    End Class
End Namespace

Namespace Teigha.DatabaseServices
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

Namespace Teigha.DatabaseServices
    ''' <summary>A hyperlink on an entity: the target (Name), its text and a place in the target.</summary>
    Partial Public Class HyperLink
        Implements IDisposable
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The hyperlinks of one entity, kept with the entity.</summary>
    Partial Public Class HyperLinkCollection
        Inherits System.Collections.ObjectModel.Collection(Of HyperLink)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Entity
        Private m_Hyp As HyperLinkCollection
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                If m_Hyp Is Nothing Then m_Hyp = New HyperLinkCollection()
                Return m_Hyp
            End Get
        End Property
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Partial Public Class Database
        ''' <summary>The dictionary of multiline styles (made on first use in the named objects dictionary).</summary>
        Public ReadOnly Property MLStyleDictionaryId As ObjectId
            Get
                Dim NodDic As DBDictionary = NamedObjectsDictionaryId.m_Obj
                If NodDic.Contains("ACAD_MLINESTYLE") Then Return NodDic.GetAt("ACAD_MLINESTYLE")
                Return NodDic.SetAt("ACAD_MLINESTYLE", New DBDictionary())
            End Get
        End Property
    End Class

    ''' <summary>One line of a multiline style: its offset from the middle, colour and linetype.</summary>
    Partial Public Class MlineStyleElement
        Public Property Offset As Double
        Public Property Color As Teigha.Colors.Color
        Public Property LinetypeId As ObjectId
        Public Sub New(offset As Double, color As Teigha.Colors.Color, linetypeId As ObjectId)
            Me.Offset = offset
            Me.Color = color
            Me.LinetypeId = linetypeId
        End Sub
    End Class

    Partial Public Class MlineStyleElementCollection
        Inherits System.Collections.ObjectModel.Collection(Of MlineStyleElement)
        ''' <summary>Adds an element; the lines stay sorted by offset, highest first.</summary>
        Public Overloads Function Add(element As MlineStyleElement, checkIfReferenced As Boolean) As Integer
            Dim Idx = 0
            While Idx < Count AndAlso Item(Idx).Offset >= element.Offset
                Idx += 1
            End While
            Insert(Idx, element)
            Return Idx
        End Function
    End Class

    ''' <summary>A multiline style: its lines and how the ends are capped.</summary>
    Partial Public Class MlineStyle
        Inherits DBObject
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property StartAngle As Double = Math.PI / 2
        Public Property EndAngle As Double = Math.PI / 2
        Public Property StartInnerArcs As Boolean
        Public Property EndInnerArcs As Boolean
        Public Property StartSquareCap As Boolean
        Public Property EndSquareCap As Boolean
        Public Property StartRoundCap As Boolean
        Public Property EndRoundCap As Boolean
        Public Property Filled As Boolean
        Public ReadOnly Property Elements As New MlineStyleElementCollection()
        Public Sub New()
        End Sub
    End Class

    ''' <summary>A 3D solid, kept as the corner and ring points of its shape (for extents and transforms).</summary>
    Partial Public Class Solid3d
        Inherits Entity
        Private m_Pts As New List(Of Point3d)
        Public Sub New()
        End Sub
        ''' <summary>Sweeps the region's loops along its normal (Z) by the height; taper narrows the top.</summary>
        Public Sub Extrude(region As Region, height As Double, taperAngle As Double)
            Dim BasPts = region.Loops.SelectMany(Function(l) Enumerable.Range(0, l.NumberOfVertices).Select(Function(i) l.GetPoint3dAt(i))).ToList()
            If BasPts.Count = 0 Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            Dim CenPnt = New Point3d(BasPts.Average(Function(p) p.X), BasPts.Average(Function(p) p.Y), BasPts.Average(Function(p) p.Z))
            Dim TopOfs = height * Math.Tan(taperAngle)
            m_Pts = New List(Of Point3d)(BasPts)
            For Each Pnt In BasPts
                Dim RadVec = Pnt - CenPnt
                Dim TopVec = If(RadVec.Length > 0, RadVec * Math.Max(0, (RadVec.Length - TopOfs) / RadVec.Length), RadVec)
                m_Pts.Add(CenPnt + TopVec + New Vector3d(0, 0, height))
            Next
        End Sub
        ''' <summary>A frustum on the Z axis, centred on the origin: base radii x and y, top radius in x.</summary>
        Public Sub CreateFrustum(height As Double, xRadius As Double, yRadius As Double, topXRadius As Double)
            Dim TopY = If(xRadius <> 0, yRadius * topXRadius / xRadius, topXRadius)
            m_Pts = New List(Of Point3d)
            For Idx = 0 To 35
                Dim Ang = Idx * Math.PI / 18
                m_Pts.Add(New Point3d(xRadius * Math.Cos(Ang), yRadius * Math.Sin(Ang), -height / 2))
                m_Pts.Add(New Point3d(topXRadius * Math.Cos(Ang), TopY * Math.Sin(Ang), height / 2))
            Next
        End Sub
        Protected Overrides Function StubPoints() As IEnumerable(Of Point3d)
            Return m_Pts
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            m_Pts = m_Pts.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
        Public Overrides Function ToString() As String
            If m_Pts.Count = 0 Then Return "solid (empty)"
            Dim Ext = GeometricExtents
            Return "solid " & StubFmt(Ext.MinPoint) & " - " & StubFmt(Ext.MaxPoint)
        End Function
    End Class
End Namespace
