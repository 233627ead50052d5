' Stand-in for the BricsCAD host: members added for the projection, profile and section dialogs
' (Dlg009c): a fence selection's object with its crossing points; a drawing's fingerprint, preview
' and summary properties.
Imports Teigha.Geometry

Namespace Bricscad.EditorInput

    ''' <summary>One crossing of a fence with a selected object.</summary>
    Public Class PickPointDescriptor
        Public ReadOnly Property PointOnLine As Point3d
        Public Sub New(pnt As Point3d)
            PointOnLine = pnt
        End Sub
    End Class

    ''' <summary>An object picked by a fence, with the points where the fence crosses it.</summary>
    Public Class FenceSelectedObject
        Inherits SelectedObject
        Private ReadOnly m_Pts As List(Of Point3d)
        Public Sub New(id As Teigha.DatabaseServices.ObjectId, pts As IEnumerable(Of Point3d))
            MyBase.New(id)
            m_Pts = pts.ToList()
        End Sub
        Public Function GetIntersectionPoints() As PickPointDescriptor()
            Return m_Pts.Select(Function(p) New PickPointDescriptor(p)).ToArray()
        End Function
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public Class Database
        Private ReadOnly m_FngGid As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Private m_SumInf As New DatabaseSummaryInfo
        ''' <summary>The drawing's identity, in braces; made once with the database.</summary>
        Public ReadOnly Property FingerprintGuid As String
            Get
                Return m_FngGid
            End Get
        End Property
        ''' <summary>The saved preview image; the stand-in saves none, so Nothing.</summary>
        Public ReadOnly Property ThumbnailBitmap As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>The drawing properties (title, author, custom properties).</summary>
        Public Property SummaryInfo As DatabaseSummaryInfo
            Get
                Return m_SumInf
            End Get
            Set(value As DatabaseSummaryInfo)
                m_SumInf = value
            End Set
        End Property
    End Class

    ''' <summary>A drawing's summary properties.</summary>
    Public Class DatabaseSummaryInfo
        Public Property Title As String = ""
        Public Property Subject As String = ""
        Public Property Author As String = ""
        Public Property Keywords As String = ""
        Public Property Comments As String = ""
        Public Property LastSavedBy As String = ""
        Public Property RevisionNumber As String = ""
        Public Property HyperlinkBase As String = ""
        Public ReadOnly Property CustomProperties As New System.Collections.Hashtable
    End Class

    ''' <summary>Editable copy of a drawing's summary properties.</summary>
    Public Class DatabaseSummaryInfoBuilder
        Public Property Title As String
        Public Property Subject As String
        Public Property Author As String
        Public Property Keywords As String
        Public Property Comments As String
        Public Property LastSavedBy As String
        Public Property RevisionNumber As String
        Public Property HyperlinkBase As String
        Public ReadOnly Property CustomPropertyTable As System.Collections.IDictionary
        Public Sub New(info As DatabaseSummaryInfo)
            Title = info.Title : Subject = info.Subject : Author = info.Author : Keywords = info.Keywords
            Comments = info.Comments : LastSavedBy = info.LastSavedBy : RevisionNumber = info.RevisionNumber
            HyperlinkBase = info.HyperlinkBase
            CustomPropertyTable = New System.Collections.Hashtable(info.CustomProperties)
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public Class Int32Collection
        ''' <summary>A collection holding the given values in order.</summary>
        Public Sub New(values As Integer())
            MyBase.New(New List(Of Integer)(values))
        End Sub
    End Class

End Namespace
