Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.GraphicsInterface

''' <summary>
''' Every setting is held in a Shared field, so a value set through any instance is seen by all
''' instances.
''' </summary>
Public Class RegenOverrule
    Inherits DrawableOverrule

    ''' <summary>
    ''' All Boolean settings start False, so nothing is processed or drawn until they are enabled.
    ''' </summary>
    Private Shared PrcArc As Boolean = False
    Public Property PrcArcObj() As Boolean
        Get
            Return PrcArc
        End Get
        Set(ByVal Value As Boolean)
            PrcArc = Value
        End Set
    End Property

    Private Shared PrcLin As Boolean = False
    Public Property PrcLinObj() As Boolean
        Get
            Return PrcLin
        End Get
        Set(ByVal Value As Boolean)
            PrcLin = Value
        End Set
    End Property

    Private Shared PrcFac As Boolean = False
    Public Property PrcFacObj() As Boolean
        Get
            Return PrcFac
        End Get
        Set(ByVal Value As Boolean)
            PrcFac = Value
        End Set
    End Property

    Private Shared PrcFea As Boolean = False
    Public Property PrcFeaObj() As Boolean
        Get
            Return PrcFea
        End Get
        Set(ByVal Value As Boolean)
            PrcFea = Value
        End Set
    End Property

    Private Shared PrcPln As Boolean = False
    Public Property PrcPlnObj() As Boolean
        Get
            Return PrcPln
        End Get
        Set(ByVal Value As Boolean)
            PrcPln = Value
        End Set
    End Property

    Private Shared PrcPl3 As Boolean = False
    Public Property PrcPl3Obj() As Boolean
        Get
            Return PrcPl3
        End Get
        Set(ByVal Value As Boolean)
            PrcPl3 = Value
        End Set
    End Property

    Private Shared SegCol As Boolean = False
    Public Property DrwSegCol() As Boolean
        Get
            Return SegCol
        End Get
        Set(ByVal Value As Boolean)
            SegCol = Value
        End Set
    End Property

    Private Shared SegLbl As Boolean = False
    Public Property DrwSegLbl() As Boolean
        Get
            Return SegLbl
        End Get
        Set(ByVal Value As Boolean)
            SegLbl = Value
        End Set
    End Property

    Private Shared SegArr As Boolean = False
    Public Property DrwSegArr() As Boolean
        Get
            Return SegArr
        End Get
        Set(ByVal Value As Boolean)
            SegArr = Value
        End Set
    End Property

    Private Shared SegGrd As Boolean = False
    Public Property DrwSegGrd() As Boolean
        Get
            Return SegGrd
        End Get
        Set(ByVal Value As Boolean)
            SegGrd = Value
        End Set
    End Property

    Private Shared SegDis As Boolean = False
    Public Property DrwSegDis() As Boolean
        Get
            Return SegDis
        End Get
        Set(ByVal Value As Boolean)
            SegDis = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the flags, this starts as Nothing, so readers must allow for an unset dictionary. Its
    ''' colours are System.Drawing colours, not Teigha colours.
    ''' </summary>
    Private Shared SlpDic As Dictionary(Of Double, System.Drawing.Color)
    Public Property DrwSlpDic() As Dictionary(Of Double, System.Drawing.Color)
        Get
            Return SlpDic
        End Get
        Set(ByVal Value As Dictionary(Of Double, System.Drawing.Color))
            SlpDic = Value
        End Set
    End Property

    Private Shared VtxLbl As Boolean = False
    Public Property DrwVtxLbl() As Boolean
        Get
            Return VtxLbl
        End Get
        Set(ByVal Value As Boolean)
            VtxLbl = Value
        End Set
    End Property
    Private Shared VtxTic As Boolean = False
    Public Property DrwVtxTic() As Boolean
        Get
            Return VtxTic
        End Get
        Set(ByVal Value As Boolean)
            VtxTic = Value
        End Set
    End Property
    Private Shared VtxSta As Boolean = False
    Public Property DrwVtxSta() As Boolean
        Get
            Return VtxSta
        End Get
        Set(ByVal Value As Boolean)
            VtxSta = Value
        End Set
    End Property
    Private Shared VtxElv As Boolean = False
    Public Property DrwVtxElv() As Boolean
        Get
            Return VtxElv
        End Get
        Set(ByVal Value As Boolean)
            VtxElv = Value
        End Set
    End Property


End Class
