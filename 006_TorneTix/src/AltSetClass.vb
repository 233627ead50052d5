' Holds one set of drawing and labelling options as plain read/write properties, each backed by a
' private field that its getter and setter pass through unchanged. Every property carries
' Description, Category and DisplayName attributes from System.ComponentModel, which property-grid
' style editors read to show a friendly caption, a help line and a "Settings" group. The class
' only stores values and does no validation or drawing itself.
Imports System.ComponentModel

''' <summary>
''' Friend limits use to this assembly; with no constructor, every field starts at its type default:
''' False, 0, 0.0 or Nothing.
''' </summary>
Friend Class AltSetClass
    Private _CrdLft As Boolean
    Private _CrdRgt As Boolean
    Private _CrdTop As Boolean
    Private _CrdBot As Boolean
    Private _CorRot As Boolean
    ''' <summary>
    ''' Left unset, this is 0, which the DrwCol description maps to ByBlock rather than ByLayer
    ''' (256).
    ''' </summary>
    Private _DrwCol As Integer
    Private _DrwTic As Boolean
    ''' <summary>
    ''' Starts as Nothing, so reading LayNam before any assignment returns Nothing.
    ''' </summary>
    Private _LayNam As String
    Private _LayLok As Boolean
    Private _TicSiz As Double
    Private _TxtSiz As Double

    <Description("Label Coordinates on Left Side."), Category("Settings"), DisplayName("Coordinates Left")>
    Public Property CrdLft() As Boolean
        Get
            Return Me._CrdLft
        End Get
        Set(Value As Boolean)
            Me._CrdLft = Value
        End Set
    End Property

    <Description("Label Coordinates on Right Side."), Category("Settings"), DisplayName("Coordinates Right")>
    Public Property CrdRgt() As Boolean
        Get
            Return Me._CrdRgt
        End Get
        Set(Value As Boolean)
            Me._CrdRgt = Value
        End Set
    End Property

    <Description("Label Coordinates on Top Side."), Category("Settings"), DisplayName("Coordinates Top")>
    Public Property CrdTop() As Boolean
        Get
            Return Me._CrdTop
        End Get
        Set(Value As Boolean)
            Me._CrdTop = Value
        End Set
    End Property

    <Description("Label Coordinates on Bottom Side."), Category("Settings"), DisplayName("Coordinates Bottom")>
    Public Property CrdBot() As Boolean
        Get
            Return Me._CrdBot
        End Get
        Set(Value As Boolean)
            Me._CrdBot = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept in _CorRot, so a search for a field named after CrdRot finds nothing.
    ''' </summary>
    <Description("Rotate Labels on Top/Bottom."), Category("Settings"), DisplayName("Coordinates Rotate")>
    Public Property CrdRot() As Boolean
        Get
            Return Me._CorRot
        End Get
        Set(Value As Boolean)
            Me._CorRot = Value
        End Set
    End Property

    ''' <summary>
    ''' Any integer is stored as given; the 0 and 256 meanings appear only in the attribute text.
    ''' </summary>
    <Description("Draw Color Number (0=ByBlock, 256=ByLayer)."), Category("Settings"), DisplayName("Draw Geometry Color")>
    Public Property DrwCol() As Integer
        Get
            Return Me._DrwCol
        End Get
        Set(Value As Integer)
            Me._DrwCol = Value
        End Set
    End Property

    <Description("Draw Tic Marks (Instead of Lines)."), Category("Settings"), DisplayName("Draw Tic Marks")>
    Public Property DrwTic() As Boolean
        Get
            Return Me._DrwTic
        End Get
        Set(Value As Boolean)
            Me._DrwTic = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Double, including zero or negative sizes, since the setter does no range check.
    ''' </summary>
    <Description("Tic Leg Size."), Category("Settings"), DisplayName("Draw Tic Size")>
    Public Property TicSiz() As Double
        Get
            Return Me._TicSiz
        End Get
        Set(Value As Double)
            Me._TicSiz = Value
        End Set
    End Property

    <Description("Label Text Size."), Category("Settings"), DisplayName("Label Text Size")>
    Public Property TxtSiz() As Double
        Get
            Return Me._TxtSiz
        End Get
        Set(Value As Double)
            Me._TxtSiz = Value
        End Set
    End Property

    <Description("Layer for Geometry."), Category("Settings"), DisplayName("Draw Layer Name")>
    Public Property LayNam() As String
        Get
            Return Me._LayNam
        End Get
        Set(Value As String)
            Me._LayNam = Value
        End Set
    End Property

    ''' <summary>
    ''' Only records the choice as a flag; this class does not touch any layer.
    ''' </summary>
    <Description("Lock Layer to Protect."), Category("Settings"), DisplayName("Draw Layer Lock")>
    Public Property LayLok() As Boolean
        Get
            Return Me._LayLok
        End Get
        Set(Value As Boolean)
            Me._LayLok = Value
        End Set
    End Property
End Class
