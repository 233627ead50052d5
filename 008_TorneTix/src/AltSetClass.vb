' Holds drawing and labeling options as plain get/set properties whose Category, Description and
' DisplayName attributes let a property grid or other component-model consumer group and caption
' them. Nothing here validates or links the values, so code that reads an instance must handle
' every combination.
Imports System.ComponentModel
''' <summary>
''' With no access modifier this class is Friend, so it is visible only inside its own assembly. It
''' has no constructor, so every field starts at its type default.
''' </summary>
Class AltSetClass
    ''' <summary>
    ''' Until a setter runs, the Boolean fields are False, the numeric fields are 0 and the String
    ''' field is Nothing, not an empty string.
    ''' </summary>
    Private _CrdLft As Boolean
    Private _CrdRgt As Boolean
    Private _CrdTop As Boolean
    Private _CrdBot As Boolean
    ''' <summary>
    ''' Backs CrdRot despite the different spelling; rename both together.
    ''' </summary>
    Private _CorRot As Boolean
    Private _DrwCol As Integer
    Private _DrwTic As Boolean
    Private _LayNam As String
    Private _LayLok As Boolean
    Private _TicSiz As Double
    Private _TxtSiz As Double
    ''' <summary>
    ''' The four side flags are independent, so anywhere from none to all four sides can be set.
    ''' </summary>
    <Category("Settings"), Description("Label Coordinates on Left Side."), DisplayName("Coordinates Left")> Public Property CrdLft As Boolean
        Get
            Return _CrdLft
        End Get
        Set(ByVal value As Boolean)
            _CrdLft = value
        End Set
    End Property
    <Category("Settings"), Description("Label Coordinates on Right Side."), DisplayName("Coordinates Right")> Public Property CrdRgt As Boolean
        Get
            Return _CrdRgt
        End Get
        Set(ByVal value As Boolean)
            _CrdRgt = value
        End Set
    End Property
    <Category("Settings"), Description("Label Coordinates on Top Side."), DisplayName("Coordinates Top")> Public Property CrdTop As Boolean
        Get
            Return _CrdTop
        End Get
        Set(ByVal value As Boolean)
            _CrdTop = value
        End Set
    End Property
    <Category("Settings"), Description("Label Coordinates on Bottom Side."), DisplayName("Coordinates Bottom")> Public Property CrdBot As Boolean
        Get
            Return _CrdBot
        End Get
        Set(ByVal value As Boolean)
            _CrdBot = value
        End Set
    End Property
    <Category("Settings"), Description("Rotate Labels on Top/Bottom."), DisplayName("Coordinates Rotate")> Public Property CrdRot As Boolean
        Get
            Return _CorRot
        End Get
        Set(ByVal value As Boolean)
            _CorRot = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted with no range check; a fresh instance holds 0, which the description
    ''' maps to ByBlock.
    ''' </summary>
    <Category("Settings"), Description("Draw Color Number (0=ByBlock, 256=ByLayer)."), DisplayName("Draw Geometry Color")> Public Property DrwCol As Integer
        Get
            Return _DrwCol
        End Get
        Set(ByVal value As Integer)
            _DrwCol = value
        End Set
    End Property
    <Category("Settings"), Description("Draw Tic Marks (Instead of Lines)."), DisplayName("Draw Tic Marks")> Public Property DrwTic As Boolean
        Get
            Return _DrwTic
        End Get
        Set(ByVal value As Boolean)
            _DrwTic = value
        End Set
    End Property
    ''' <summary>
    ''' Any Double, including zero or a negative value, is stored as given.
    ''' </summary>
    <Category("Settings"), Description("Tic Leg Size."), DisplayName("Draw Tic Size")> Public Property TicSiz As Double
        Get
            Return _TicSiz
        End Get
        Set(ByVal value As Double)
            _TicSiz = value
        End Set
    End Property
    <Category("Settings"), Description("Label Text Size."), DisplayName("Label Text Size")> Public Property TxtSiz As Double
        Get
            Return _TxtSiz
        End Get
        Set(ByVal value As Double)
            _TxtSiz = value
        End Set
    End Property
    ''' <summary>
    ''' The name is stored as given, with no check that such a layer exists.
    ''' </summary>
    <Category("Settings"), Description("Layer for Geometry."), DisplayName("Draw Layer Name")> Public Property LayNam As String
        Get
            Return _LayNam
        End Get
        Set(ByVal value As String)
            _LayNam = value
        End Set
    End Property
    ''' <summary>
    ''' The flag is only stored here; nothing in this class applies the lock.
    ''' </summary>
    <Category("Settings"), Description("Lock Layer to Protect."), DisplayName("Draw Layer Lock")> Public Property LayLok As Boolean
        Get
            Return _LayLok
        End Get
        Set(ByVal value As Boolean)
            _LayLok = value
        End Set
    End Property

End Class
