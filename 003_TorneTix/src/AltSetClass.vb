' Holds a set of label and drawing options as plain read/write properties. Each property only
' reads and writes its own private backing field, with no validation, change events or checks
' between properties. The Category, DisplayName and Description attributes put every property
' under Settings and give it a readable caption and help text wherever component-model metadata is
' shown, such as a property grid.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Xml.Serialization
Friend Class AltSetClass
#Region "Properties..."

    ''' <summary>
    ''' The four side flags CrdLft, CrdRgt, CrdTop and CrdBot are independent, so any combination
    ''' can be set, including all False, which is what a new instance holds; nothing here forces at
    ''' least one side on.
    ''' </summary>
    <Category("Settings"),
        DisplayName("Coordinates Left"),
     Description("Label Coordinates on Left Side.")>
    Public Property CrdLft() As Boolean
        Get
            Return _CrdLft
        End Get
        Set(ByVal value As Boolean)
            _CrdLft = value
        End Set
    End Property
    Private _CrdLft As Boolean

    <Category("Settings"),
        DisplayName("Coordinates Right"),
     Description("Label Coordinates on Right Side.")>
    Public Property CrdRgt() As Boolean
        Get
            Return _CrdRgt
        End Get
        Set(ByVal value As Boolean)
            _CrdRgt = value
        End Set
    End Property
    Private _CrdRgt As Boolean

    <Category("Settings"),
        DisplayName("Coordinates Top"),
     Description("Label Coordinates on Top Side.")>
    Public Property CrdTop() As Boolean
        Get
            Return _CrdTop
        End Get
        Set(ByVal value As Boolean)
            _CrdTop = value
        End Set
    End Property
    Private _CrdTop As Boolean

    <Category("Settings"),
        DisplayName("Coordinates Bottom"),
     Description("Label Coordinates on Bottom Side.")>
    Public Property CrdBot() As Boolean
        Get
            Return _CrdBot
        End Get
        Set(ByVal value As Boolean)
            _CrdBot = value
        End Set
    End Property
    Private _CrdBot As Boolean

    <Category("Settings"),
        DisplayName("Coordinates Rotate"),
     Description("Rotate Labels on Top/Bottom.")>
    Public Property CrdRot() As Boolean
        Get
            ' The getter and setter use the field _CorRot rather than a field matching the
            ' property name, so any rename must keep both accessors pointing at the same field.
            Return _CorRot
        End Get
        Set(ByVal value As Boolean)
            _CorRot = value
        End Set
    End Property
    Private _CorRot As Boolean

    ''' <summary>
    ''' The setter does no range check, so any Integer is stored as given; a new instance holds 0,
    ''' the value the description labels ByBlock.
    ''' </summary>
    <Category("Settings"),
    DisplayName("Draw Geometry Color"),
 Description("Draw Color Number (0=ByBlock, 256=ByLayer).")>
    Public Property DrwCol() As Integer
        Get
            Return _DrwCol
        End Get
        Set(ByVal value As Integer)
            _DrwCol = value
        End Set
    End Property
    Private _DrwCol As Integer

    <Category("Settings"),
DisplayName("Draw Tic Marks"),
 Description("Draw Tic Marks (Instead of Lines).")>
    Public Property DrwTic() As Boolean
        Get
            Return _DrwTic
        End Get
        Set(ByVal value As Boolean)
            _DrwTic = value
        End Set
    End Property
    Private _DrwTic As Boolean

    ''' <summary>
    ''' TicSiz and TxtSiz accept any Double, including zero, negative values or NaN, and both stay
    ''' 0.0 until assigned.
    ''' </summary>
    <Category("Settings"),
    DisplayName("Draw Tic Size"),
     Description("Tic Leg Size.")>
    Public Property TicSiz() As Double
        Get
            Return _TicSiz
        End Get
        Set(ByVal value As Double)
            _TicSiz = value
        End Set
    End Property
    Private _TicSiz As Double

    <Category("Settings"),
    DisplayName("Label Text Size"),
     Description("Label Text Size.")>
    Public Property TxtSiz() As Double
        Get
            Return _TxtSiz
        End Get
        Set(ByVal value As Double)
            _TxtSiz = value
        End Set
    End Property
    Private _TxtSiz As Double

    <Category("Settings"),
        DisplayName("Draw Layer Name"),
     Description("Layer for Geometry.")>
    Public Property LayNam() As String
        Get
            Return _LayNam
        End Get
        Set(ByVal value As String)
            _LayNam = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing, so LayNam returns Nothing until a name is assigned.
    ''' </summary>
    Private _LayNam As String

    ''' <summary>
    ''' Only stores the flag; this class does not lock any layer itself.
    ''' </summary>
    <Category("Settings"),
        DisplayName("Draw Layer Lock"),
     Description("Lock Layer to Protect.")>
    Public Property LayLok() As Boolean
        Get
            Return _LayLok
        End Get
        Set(ByVal value As Boolean)
            _LayLok = value
        End Set
    End Property
    Private _LayLok As Boolean

#End Region

End Class
