' Stores a set of drawing and labelling options as plain read/write properties with no logic
' between them. Each property carries System.ComponentModel attributes that group it under
' "Settings" and give it a display name and description for a property editor. All but one are
' auto-implemented; the rotate option is backed by an explicit private field.
Option Strict Off
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' Friend limits use of these settings to code in the same assembly.
''' </summary>
Friend Class AltSetClass
    '
    '   ########################################################
    '   UTM Grid Defaults
    '   ########################################################
    '
    Private _CorRot As Boolean
    '
    Public Sub New()
        ' No property has an initializer, so a new instance starts with every flag False, every
        ' number 0 and LayNam Nothing.
        MyBase.New()
    End Sub
    '
    <Category("Settings"), Description("Label Coordinates on Left Side."), DisplayName("Coordinates Left")> Public Property CrdLft() As Boolean
    '
    <Category("Settings"), Description("Label Coordinates on Right Side."), DisplayName("Coordinates Right")> Public Property CrdRgt() As Boolean
    '
    <Category("Settings"), Description("Label Coordinates on Top Side."), DisplayName("Coordinates Top")> Public Property CrdTop() As Boolean
    '
    <Category("Settings"), Description("Label Coordinates on Bottom Side."), DisplayName("Coordinates Bottom")> Public Property CrdBot() As Boolean
    '
    <Category("Settings"), Description("Rotate Labels on Top/Bottom."), DisplayName("Coordinates Rotate")> Public Property CrdRot() As Boolean
        Get
            ' Getter returns the explicit field _CorRot, so it behaves the same as the
            ' auto-implemented properties around it.
            Return _CorRot
        End Get
        Set(value As Boolean)
            ' Any value is stored as given, with no validation or change notification.
            _CorRot = value
        End Set
    End Property
    '
    <Category("Settings"), Description("Draw Color Number (0=ByBlock, 256=ByLayer)."), DisplayName("Draw Geometry Color")> Public Property DrwCol() As Integer
    '
    <Category("Settings"), Description("Draw Tic Marks (Instead of Lines)."), DisplayName("Draw Tic Marks")> Public Property DrwTic() As Boolean
    '
    <Category("Settings"), Description("Tic Leg Size."), DisplayName("Draw Tic Size")> Public Property TicSiz() As Double
    '
    <Category("Settings"), Description("Label Text Size."), DisplayName("Label Text Size")> Public Property TxtSiz() As Double
    '
    <Category("Settings"), Description("Layer for Geometry."), DisplayName("Draw Layer Name")> Public Property LayNam() As String
    '
    <Category("Settings"), Description("Lock Layer to Protect."), DisplayName("Draw Layer Lock")> Public Property LayLok() As Boolean
    '
End Class
