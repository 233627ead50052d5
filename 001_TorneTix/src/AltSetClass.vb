' Holds drawing options for coordinate labels, tic marks and layer use. Each property's Category,
' DisplayName and Description attributes from System.ComponentModel give property browsers a
' group, a caption and help text.
Imports System.ComponentModel

Friend Class AltSetClass
    ''' <summary>
    ''' Backing field for CrdRot, the only property with an explicit backing field; the others are
    ''' auto-implemented.
    ''' </summary>
    Private _CorRot As Boolean

    ''' <summary>
    ''' Empty constructor, so every option starts at its type default: Booleans False, sizes and
    ''' DrwCol 0, LayNam Nothing.
    ''' </summary>
    Sub New()
    End Sub

    <Category("Settings"), DisplayName("Coordinates Left"), Description("Label Coordinates on Left Side.")>
    Public Property CrdLft As Boolean

    <Category("Settings"), DisplayName("Coordinates Right"), Description("Label Coordinates on Right Side.")>
    Public Property CrdRgt As Boolean

    <Category("Settings"), DisplayName("Coordinates Top"), Description("Label Coordinates on Top Side.")>
    Public Property CrdTop As Boolean

    <Category("Settings"), DisplayName("Coordinates Bottom"), Description("Label Coordinates on Bottom Side.")>
    Public Property CrdBot As Boolean

    <Category("Settings"), DisplayName("Coordinates Rotate"), Description("Rotate Labels on Top/Bottom.")>
    Public Property CrdRot As Boolean
        Get
            Return _CorRot
        End Get
        Set(value As Boolean)
            _CorRot = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks the range, so values outside the described codes are kept as given.
    ''' </summary>
    <Category("Settings"), DisplayName("Draw Geometry Color"), Description("Draw Color Number (0=ByBlock, 256=ByLayer).")>
    Public Property DrwCol As Integer

    <Category("Settings"), DisplayName("Draw Tic Marks"), Description("Draw Tic Marks (Instead of Lines).")>
    Public Property DrwTic As Boolean

    <Category("Settings"), DisplayName("Draw Tic Size"), Description("Tic Leg Size.")>
    Public Property TicSiz As Double

    <Category("Settings"), DisplayName("Label Text Size"), Description("Label Text Size.")>
    Public Property TxtSiz As Double

    ''' <summary>
    ''' No default name is set, so it stays Nothing until assigned.
    ''' </summary>
    <Category("Settings"), DisplayName("Draw Layer Name"), Description("Layer for Geometry.")>
    Public Property LayNam As String

    <Category("Settings"), DisplayName("Draw Layer Lock"), Description("Lock Layer to Protect.")>
    Public Property LayLok As Boolean

End Class
