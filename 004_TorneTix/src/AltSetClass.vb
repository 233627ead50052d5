Option Explicit On 
''' <summary>
''' Holds the drawing options as a plain property bag. Every property only reads or writes its
''' private field, with no validation, change notification or side effect, so any range checks must
''' happen where the values are used. The System.ComponentModel attributes only affect how a
''' property-grid style editor labels, describes and groups each entry, all under the single
''' Settings category.
''' </summary>
Friend Class AltSetClass
    ''' <summary>
    ''' No field has an initializer, so a new instance starts with every flag False, both sizes at
    ''' 0.0, the color at 0 and the layer name as Nothing.
    ''' </summary>
    Private _CrdLft As Boolean 'left side of survey coordinates 
    Private _CrdRgt As Boolean 'right side of survey coordinates 
    Private _CrdTop As Boolean 'top side of survey coordinates 
    Private _CrdBot As Boolean 'bottom side of survey coordinates 
    Private _CorRot As Boolean 'coordinate text rotation 
    Private _DrwCol As Integer 'color number for drawn geometry 
    Private _DrwTic As Boolean 'draw tic marks 
    Private _LayNam As String 'laer to draw entities on 
    Private _LayLok As Boolean ' lock the draw layer 
    Private _TicSiz As Double ' tic mark leg size (actually half leg size) 
    Private _TxtSiz As Double ' text size 

    ''' <summary>
    ''' The four side flags are independent of each other, so any combination can be stored,
    ''' including all four False or all four True.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Coordinates Left"), _
    System.ComponentModel.Description("Label Coordinates on Left Side.")> _
    Public Property CrdLft() As Boolean
        Get
            Return _CrdLft
        End Get
        Set(ByVal value As Boolean)
            _CrdLft = value
        End Set
    End Property

    <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Coordinates Right"), _
    System.ComponentModel.Description("Label Coordinates on Right Side.")> _
    Public Property CrdRgt() As Boolean
        Get
            Return _CrdRgt
        End Get
        Set(ByVal value As Boolean)
            _CrdRgt = value
        End Set
    End Property

    <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Coordinates Top"), _
    System.ComponentModel.Description("Label Coordinates on Top Side.")> _
    Public Property CrdTop() As Boolean
        Get
            Return _CrdTop
        End Get
        Set(ByVal value As Boolean)
            _CrdTop = value
        End Set
    End Property

    <System.ComponentModel.Category("Settings"), _
     System.ComponentModel.DisplayName("Coordinates Bottom"), _
         System.ComponentModel.Description("Label Coordinates on Bottom Side.")> _
    Public Property CrdBot() As Boolean
        Get
            Return _CrdBot
        End Get
        Set(ByVal value As Boolean)
            _CrdBot = value
        End Set
    End Property

    ''' <summary>
    ''' The public name CrdRot differs from its backing field _CorRot, so searching for the field
    ''' name will not find this property.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Coordinates Rotate"), _
    System.ComponentModel.Description("Rotate Labels on Top/Bottom.")> _
    Public Property CrdRot() As Boolean
        Get
            Return _CorRot
        End Get
        Set(ByVal value As Boolean)
            _CorRot = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including negative numbers and values above 256. Without an
    ''' assignment the value stays 0, which the description names ByBlock.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
     System.ComponentModel.DisplayName("Draw Geometry Color"), _
         System.ComponentModel.Description("Draw Color Number (0=ByBlock, 256=ByLayer).")> _
    Public Property DrwCol() As Integer
        Get
            Return _DrwCol
        End Get
        Set(ByVal value As Integer)
            _DrwCol = value
        End Set
    End Property

    <System.ComponentModel.Category("Settings"), _
           System.ComponentModel.DisplayName("Draw Tic Marks"), _
               System.ComponentModel.Description("Draw Tic Marks (Instead of Lines).")> _
    Public Property DrwTic() As Boolean
        Get
            Return _DrwTic
        End Get
        Set(ByVal value As Boolean)
            _DrwTic = value
        End Set
    End Property

    ''' <summary>
    ''' Zero and negative values are stored unchanged. The default stays 0.0 until a value is
    ''' assigned.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
           System.ComponentModel.DisplayName("Draw Tic Size"), _
               System.ComponentModel.Description("Tic Leg Size.")> _
            Public Property TicSiz() As Double
        Get
            Return _TicSiz
        End Get
        Set(ByVal value As Double)
            _TicSiz = value
        End Set
    End Property

    ''' <summary>
    ''' Like TicSiz, this keeps 0.0 until assigned and takes any Double, including zero or negative
    ''' values, without a check.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
           System.ComponentModel.DisplayName("Label Text Size"), _
               System.ComponentModel.Description("Label Text Size.")> _
        Public Property TxtSiz() As Double
        Get
            Return _TxtSiz
        End Get
        Set(ByVal value As Double)
            _TxtSiz = value
        End Set
    End Property


    ''' <summary>
    ''' Returns Nothing until a value is assigned. An empty string or any other name is stored
    ''' exactly as given, so callers must handle both Nothing and empty values themselves.
    ''' </summary>
    <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Draw Layer Name"), _
    System.ComponentModel.Description("Layer for Geometry.")> _
 Public Property LayNam() As String
        Get
            Return _LayNam
        End Get
        Set(ByVal value As String)
            _LayNam = value
        End Set
    End Property

        ''' <summary>
        ''' Only stores the flag; nothing in this class locks or unlocks a layer.
        ''' </summary>
        <System.ComponentModel.Category("Settings"), _
    System.ComponentModel.DisplayName("Draw Layer Lock"), _
    System.ComponentModel.Description("Lock Layer to Protect.")> _
        Public Property LayLok() As Boolean
            Get
                Return _LayLok
            End Get
            Set(ByVal value As Boolean)
                _LayLok = value
            End Set
        End Property

    End Class
