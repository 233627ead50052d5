' Holds a map's header text, creation time, Teigha entity list, target layer and bounding box,
' with the box kept as six separate min/max fields. Extents builds a new Extents3d from those
' fields each time it is read.
Option Strict Off
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.DatabaseServices

Partial Public Class MapFile


  Private _CreNam As String = ""
  Private _DesStr As String = ""
  ''' <summary>
  ''' Defaults to the local time when the instance is constructed.
  ''' </summary>
  Private _DatTim As Date = Now()

  Private _EntLst As New List(Of Entity)
  ''' <summary>
  ''' Reads the active database's current layer at construction, so that database must be reachable
  ''' when an instance is created.
  ''' </summary>
  Private _CurLay As ObjectId = SupExtDatabase.ActDbs.Clayer

  Private _ExtDat As Boolean = False
  Private _ValMap As Boolean = False
  Private _HdrOnl As Boolean = False
  Private _HorUni As Integer = 0

  ''' <summary>
  ''' Minimums start at Double.MaxValue and maximums at Double.MinValue, so until they change
  ''' Extents reports an inverted box.
  ''' </summary>
  Private _MinEas As Double = Double.MaxValue
  Private _MinNor As Double = Double.MaxValue
  Private _MinElv As Double = Double.MaxValue

  Private _MaxEas As Double = Double.MinValue
  Private _MaxNor As Double = Double.MinValue
  Private _MaxElv As Double = Double.MinValue

  Public Property Creator As String
    Get
      Return _CreNam
    End Get
    Set(value As String)
      _CreNam = value
    End Set
  End Property

  Public Property DateTime As Date
    Get
      Return _DatTim
    End Get
    Set(value As Date)
      _DatTim = value
    End Set
  End Property

  Public Property Description As String
    Get
      Return _DesStr
    End Get
    Set(value As String)
      _DesStr = value
    End Set
  End Property

  Public Property Entities As List(Of Entity)
    Get
      ' Returns the live list, so changes made by callers affect this map.
      Return _EntLst
    End Get
    Set(value As List(Of Entity))
      _EntLst = value
    End Set
  End Property

  Public Property Extended As Boolean
    Get
      Return _ExtDat
    End Get
    Set(value As Boolean)
      _ExtDat = value
    End Set
  End Property

  Public ReadOnly Property Extents As Extents3d
    Get
      Dim MinPnt As New Point3d(_MinEas, _MinNor, _MinElv)
      Dim MaxPnt As New Point3d(_MaxEas, _MaxNor, _MaxElv)
      Return New Extents3d(MinPnt, MaxPnt)
    End Get
  End Property

  Public Property LayerId As ObjectId
    Get
      Return _CurLay
    End Get
    Set(value As ObjectId)
      _CurLay = value
    End Set
  End Property

  Public ReadOnly Property IsValid As Boolean
    Get
      Return _ValMap
    End Get
  End Property

End Class
