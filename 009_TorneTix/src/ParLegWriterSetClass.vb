' Holds the legal-description writer's settings as plain get/set properties. Their Category,
' DisplayName and Description attributes let a WinForms PropertyGrid bound to an instance group
' them into sections such as Bearings, Cardinals, Units and Tangency, with readable labels. Each
' property only reads or writes its backing field; nothing here validates, converts or stores
' values. Three StringConverter subclasses are attached through TypeConverter attributes to
' CasStr, DesSrc and RawStr, which turns those string properties into closed drop-down lists. The
' property names match keys in the form's settings dictionary (BrgNor, PrcDis, TanTol and so on),
' which holds the defaults and the registry-backed values.
Imports System.ComponentModel

''' <summary>
''' No constructor or field initializer sets anything, so every property starts at its type's
''' default (Nothing, False or 0) until a caller assigns it. The dictionary defaults such as "N " or
''' 2.5 are not applied by this class.
''' </summary>
Friend Class LegSetClass
#Region "Shared Module Variables"
    ''' <summary>
    ''' Each backing field is touched only by its own property, so these fields and the properties
    ''' are the whole state of an instance.
    ''' </summary>
    Private _BrgNor As String
    Private _BrgSou As String
    Private _BrgEas As String
    Private _BrgWes As String
    ''' <summary>
    ''' Shown under the Bearings category even though the words it switches to are the Cardinals
    ''' properties below.
    ''' </summary>
    Private _CrdOvr As Boolean
    ''' <summary>
    ''' The setter accepts any Integer, including the default zero and negative values.
    ''' </summary>
    Private _LinBrk As Integer
    Private _CrdNor As String
    Private _CrdNoe As String
    Private _CrdEas As String
    Private _CrdSoe As String
    Private _CrdSou As String
    Private _CrdSow As String
    Private _CrdWes As String
    Private _CrdNow As String
    Private _BrgDeg As String
    Private _BrgMin As String
    Private _BrgSec As String
    ''' <summary>
    ''' Set through the grid, this can only be one of the DesCasCls strings because that list is
    ''' exclusive. Code can still assign any string directly.
    ''' </summary>
    Private _CasStr As String
    ''' <summary>
    ''' This is a Single, while the dictionary default 5.0 is a Double, so copying that default here
    ''' is a narrowing conversion.
    ''' </summary>
    Private _DesRad As Single
    Private _DesSrc As String
    Private _EndStr As String
    Private _PasStr As String
    Private _RawStr As String
    Private _PoiChk As Boolean
    ''' <summary>
    ''' Measured in seconds of arc, per the property description. The dictionary default is 2.5, and
    ''' its comment gives a 0 to 5 range, but this setter does not clamp the value.
    ''' </summary>
    Private _TanTol As Double
    ''' <summary>
    ''' The Prc fields are decimal-place counts. The dictionary defaults are 0 for angles, 2 for
    ''' distances, coordinates and primary areas, and 3 for secondary areas.
    ''' </summary>
    Private _PrcAng As Integer
    Private _PrcDis As Integer
    Private _PrcCrd As Integer
    Private _PrcAr1 As Integer
    Private _PrcAr2 As Integer
    ''' <summary>
    ''' Each Wrd flag pairs with the Prc field for the same kind of quantity (bearing/angle,
    ''' distance, coordinate, primary area, secondary area), and both sit in the Units category.
    ''' </summary>
    Private _WrdBrg As Boolean
    Private _WrdDis As Boolean
    Private _WrdCrd As Boolean
    Private _WrdAr1 As Boolean
    Private _WrdAr2 As Boolean
    Private _UseCom As Boolean
    Private _HunWds As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' The dictionary defaults carry their own spacing: "N " has a trailing space and " E" a
    ''' leading one. A value typed here therefore replaces the separator as well as the letter.
    ''' </summary>
    <Category("Bearings"), DisplayName("North"), Description("Text string to use for the north indicator.")> _
    Public Property BrgNor() As String
        Get
            Return _BrgNor
        End Get
        Set(ByVal value As String)
            _BrgNor = value
        End Set
    End Property

    <Category("Bearings"), DisplayName("South"), Description("Text string to use for the south indicator.")> _
    Public Property BrgSou() As String
        Get
            Return _BrgSou
        End Get
        Set(ByVal value As String)
            _BrgSou = value
        End Set
    End Property

    <Category("Bearings"), DisplayName("East"), Description("Text string to use for the east indicator.")> _
    Public Property BrgEas() As String
        Get
            Return _BrgEas
        End Get
        Set(ByVal value As String)
            _BrgEas = value
        End Set
    End Property

    <Category("Bearings"), DisplayName("West"), Description("Text string to use for the west indicator.")> _
    Public Property BrgWes() As String
        Get
            Return _BrgWes
        End Get
        Set(ByVal value As String)
            _BrgWes = value
        End Set
    End Property

    ''' <summary>
    ''' Switches primary quadrants to the words held in the Cardinals group below.
    ''' </summary>
    <Category("Bearings"), DisplayName("Override"), Description("Override primary quadrants with words.")> _
    Public Property CrdOvr() As Boolean
        Get
            Return _CrdOvr
        End Get
        Set(ByVal value As Boolean)
            _CrdOvr = value
        End Set
    End Property

    ''' <summary>
    ''' Read per output call, per the description, so 0 adds no extra breaks.
    ''' </summary>
    <Category("Breaks"), DisplayName("Line Breaks"), Description("The number of line breaks after each output call.")> _
    Public Property LinBrk() As Integer
        Get
            Return _LinBrk
        End Get
        Set(ByVal value As Integer)
            _LinBrk = value
        End Set
    End Property

    ''' <summary>
    ''' The eight Cardinals properties go clockwise from north. In the dictionary they default to
    ''' "northerly", "northeasterly" and so on.
    ''' </summary>
    <Category("Cardinals"), DisplayName("North"), Description("Text string to use for cardinal north.")> _
    Public Property CrdNor() As String
        Get
            Return _CrdNor
        End Get
        Set(value As String)
            _CrdNor = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("NorthEast"), Description("Text string to use for cardinal north east.")> _
    Public Property CrdNoe() As String
        Get
            Return _CrdNoe
        End Get
        Set(value As String)
            _CrdNoe = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("East"), Description("Text string to use for cardinal east.")> _
    Public Property CrdEas() As String
        Get
            Return _CrdEas
        End Get
        Set(value As String)
            _CrdEas = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("SouthEast"), Description("Text string to use for cardinal south east.")> _
    Public Property CrdSoe() As String
        Get
            Return _CrdSoe
        End Get
        Set(value As String)
            _CrdSoe = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("South"), Description("Text string to use for cardinal south.")> _
    Public Property CrdSou() As String
        Get
            Return _CrdSou
        End Get
        Set(value As String)
            _CrdSou = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("SouthWest"), Description("Text string to use for cardinal south west.")> _
    Public Property CrdSow() As String
        Get
            Return _CrdSow
        End Get
        Set(value As String)
            _CrdSow = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("West"), Description("Text string to use for cardinal west.")> _
    Public Property CrdWes() As String
        Get
            Return _CrdWes
        End Get
        Set(value As String)
            _CrdWes = value
        End Set
    End Property

    <Category("Cardinals"), DisplayName("NorthWest"), Description("Text string to use for cardinal north west.")> _
    Public Property CrdNow() As String
        Get
            Return _CrdNow
        End Get
        Set(value As String)
            _CrdNow = value
        End Set
    End Property

    ''' <summary>
    ''' Dictionary defaults for the three Characters properties are the degree sign, an apostrophe
    ''' and Chr(34), a double quote.
    ''' </summary>
    <Category("Characters"), DisplayName("Degree"), Description("The word or character for degrees.")> _
    Public Property BrgDeg() As String
        Get
            Return _BrgDeg
        End Get
        Set(ByVal value As String)
            _BrgDeg = value
        End Set
    End Property

    <Category("Characters"), DisplayName("Minutes"), Description("The word or character for minutes.")> _
    Public Property BrgMin() As String
        Get
            Return _BrgMin
        End Get
        Set(ByVal value As String)
            _BrgMin = value
        End Set
    End Property

    <Category("Characters"), DisplayName("Seconds"), Description("The word or character for seconds.")> _
    Public Property BrgSec() As String
        Get
            Return _BrgSec
        End Get
        Set(ByVal value As String)
            _BrgSec = value
        End Set
    End Property

    ''' <summary>
    ''' The TypeConverter attribute makes the grid show DesCasCls's five choices as a drop-down
    ''' instead of a free text box.
    ''' </summary>
    <TypeConverter(GetType(DesCasCls)), DisplayName("Case"), Category("Description"), Description("Apply case change to entire description text.")> _
    Public Property CasStr() As String
        Get
            Return _CasStr
        End Get
        Set(value As String)
            _CasStr = value
        End Set
    End Property

    ''' <summary>
    ''' Search distance around each boundary end point used to find a description. The dictionary
    ''' default is 5.0.
    ''' </summary>
    <Category("Description"), DisplayName("Find Radius"), Description("The radius to search for descriptions at boundary end points.")> _
    Public Property DesRad() As Single
        Get
            Return _DesRad
        End Get
        Set(value As Single)
            _DesRad = value
        End Set
    End Property

    ''' <summary>
    ''' Restricted by DesSrcCls to "Full" or "Raw".
    ''' </summary>
    <TypeConverter(GetType(DesSrcCls)), DisplayName("Source"), Category("Description"), Description("Description source field (raw/full).")> _
    Public Property DesSrc() As String
        Get
            Return _DesSrc
        End Get
        Set(value As String)
            _DesSrc = value
        End Set
    End Property

    ''' <summary>
    ''' Dictionary default is "the point of beginning.". The dictionary comment ties it to the
    ''' closing "END" call.
    ''' </summary>
    <Category("Other Strings"), DisplayName("Ending String"), Description("The final string appended to the description.")> _
    Public Property EndStr() As String
        Get
            Return _EndStr
        End Get
        Set(value As String)
            _EndStr = value
        End Set
    End Property

    ''' <summary>
    ''' The dictionary default for this template writes its placeholders in braces, {PntDesc} and
    ''' {Distance}, unlike the square-bracket keywords used by the other templates.
    ''' </summary>
    <Category("Other Strings"), DisplayName("Passthru String"), Description("String template for  [].")> _
    Public Property PasStr() As String
        Get
            Return _PasStr
        End Get
        Set(value As String)
            _PasStr = value
        End Set
    End Property

    ''' <summary>
    ''' Restricted by RawOptCls to its three output choices. The dictionary keeps the matching
    ''' RawOpt setting as an integer, default 0.
    ''' </summary>
    <TypeConverter(GetType(RawOptCls)), DisplayName("Output"), Category("Raw File"), Description("Output option as a raw data file.")> _
    Public Property RawStr() As String
        Get
            Return _RawStr
        End Get
        Set(value As String)
            _RawStr = value
        End Set
    End Property

    ''' <summary>
    ''' Works with TanTol: tangency at the point of intersection is judged against a straight
    ''' 180-degree angle, and TanTol gives the allowed deviation. Defaults to False in the
    ''' dictionary.
    ''' </summary>
    <Category("Tangency"), DisplayName("Point of Intersecton"), Description("Check for 180.0 degree angle to PI to determine tangency.")> _
    Public Property PoiChk() As Boolean
        Get
            Return _PoiChk
        End Get
        Set(ByVal value As Boolean)
            _PoiChk = value
        End Set
    End Property

    ''' <summary>
    ''' A Double in seconds. For example, 2.5 allows 180° ± 2.5" to count as tangent when PoiChk is
    ''' on.
    ''' </summary>
    <Category("Tangency"), DisplayName("Tolerance Angle"), Description("The tolerance angle (in seconds) for tangent determination.")> _
    Public Property TanTol() As Double
        Get
            Return _TanTol
        End Get
        Set(ByVal value As Double)
            _TanTol = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal places for angular output. The dictionary default 0 means whole seconds if the angle
    ''' is shown down to seconds.
    ''' </summary>
    <Category("Units"), DisplayName("Angular Values"), Description("The decimal precision for angular values.")> _
    Public Property PrcAng() As Integer
        Get
            Return _PrcAng
        End Get
        Set(ByVal value As Integer)
            _PrcAng = value
        End Set
    End Property

    <Category("Units"), DisplayName("Angular Words"), Description("Use words for angular values.")> _
    Public Property WrdBrg() As Boolean
        Get
            Return _WrdBrg
        End Get
        Set(ByVal value As Boolean)
            _WrdBrg = value
        End Set
    End Property

    <Category("Units"), DisplayName("Distance Values"), Description("The decimal precision for distance values.")> _
    Public Property PrcDis() As Integer
        Get
            Return _PrcDis
        End Get
        Set(ByVal value As Integer)
            _PrcDis = value
        End Set
    End Property

    <Category("Units"), DisplayName("Distance Words"), Description("Use words for distance values.")> _
    Public Property WrdDis() As Boolean
        Get
            Return _WrdDis
        End Get
        Set(ByVal value As Boolean)
            _WrdDis = value
        End Set
    End Property

    <Category("Units"), DisplayName("Coordinate Values"), Description("The decimal precision for coordinate values.")> _
    Public Property PrcCrd() As Integer
        Get
            Return _PrcCrd
        End Get
        Set(ByVal value As Integer)
            _PrcCrd = value
        End Set
    End Property

    <Category("Units"), DisplayName("Coordinate Words"), Description("Use words for coordinate values.")> _
    Public Property WrdCrd() As Boolean
        Get
            Return _WrdCrd
        End Get
        Set(ByVal value As Boolean)
            _WrdCrd = value
        End Set
    End Property

    <Category("Units"), DisplayName("Primary Areas"), Description("The decimal precision for primary area values.")> _
    Public Property PrcAr1() As Integer
        Get
            Return _PrcAr1
        End Get
        Set(ByVal value As Integer)
            _PrcAr1 = value
        End Set
    End Property

    <Category("Units"), DisplayName("Primary Words"), Description("Use words for primary area values.")> _
    Public Property WrdAr1() As Boolean
        Get
            Return _WrdAr1
        End Get
        Set(ByVal value As Boolean)
            _WrdAr1 = value
        End Set
    End Property

    <Category("Units"), DisplayName("Secondary Areas"), Description("The decimal precision for secondary area values.")> _
    Public Property PrcAr2() As Integer
        Get
            Return _PrcAr2
        End Get
        Set(ByVal value As Integer)
            _PrcAr2 = value
        End Set
    End Property

    <Category("Units"), DisplayName("Secondary Words"), Description("Use words for secondary area values.")> _
    Public Property WrdAr2() As Boolean
        Get
            Return _WrdAr2
        End Get
        Set(ByVal value As Boolean)
            _WrdAr2 = value
        End Set
    End Property

    ''' <summary>
    ''' Default False in the dictionary. When set, the description says thousands are grouped with
    ''' commas, for example 12345.6 becomes 12,345.6.
    ''' </summary>
    <Category("Units"), DisplayName("Use Commas"), Description("Use commas for numbers over one thousand.")> _
    Public Property UseCom() As Boolean
        Get
            Return _UseCom
        End Get
        Set(ByVal value As Boolean)
            _UseCom = value
        End Set
    End Property

    ''' <summary>
    ''' Default False. Applies when decimal parts are written in words, per the description.
    ''' </summary>
    <Category("Units"), DisplayName("Hundreds Words"), Description("Express decimal values as 'hundreths'.")> _
    Public Property HunWds() As Boolean
        Get
            Return _HunWds
        End Get
        Set(ByVal value As Boolean)
            _HunWds = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Converter for the CasStr drop-down. GetStandardValuesSupported returning True makes the grid
''' offer a list, and GetStandardValuesExclusive returning True stops free-typed entries, so only
''' these strings can be picked.
''' </summary>
Friend Class DesCasCls
    Inherits StringConverter
    ''' <summary>
    ''' The array order is the only link between these strings and the dictionary's integer DesCas
    ''' setting (default 0). Reordering the entries changes the meaning for any code that converts
    ''' between them by position.
    ''' </summary>
    Private _DesCasArr As String() = New String() {"No Change", "Upper Case", "Lower Case",
                                       "Sentence Case", "Title Case"}
    ''' <summary>
    ''' Each call wraps the same instance array in a new StandardValuesCollection. The context
    ''' argument is ignored, so every grid row gets the same list.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) _
As TypeConverter.StandardValuesCollection
        Return New TypeConverter.StandardValuesCollection(_DesCasArr)
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returning True makes the grid's edit box read-only, so the value can only come from the
    ''' list.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Same converter pattern as DesCasCls, applied to the DesSrc property.
''' </summary>
Friend Class DesSrcCls
    Inherits StringConverter
    ''' <summary>
    ''' Two choices only. The dictionary's DesSrc integer defaults to 0.
    ''' </summary>
    Private _DesSrcArr As String() = New String() {"Full", "Raw"}

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) _
As TypeConverter.StandardValuesCollection
        Return New TypeConverter.StandardValuesCollection(_DesSrcArr)
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Same pattern as DesCasCls. The position is the RawOpt value: 0 none, 1 clipboard, 2 .RW5 file.
''' </summary>
Friend Class RawOptCls
    Inherits StringConverter
    Private _RawOptArr As String() = New String() {"None", "Clipboard", "RW5 File"}

    ''' <summary>
    ''' As in the other converters, the list does not depend on context and is rebuilt around the
    ''' same array on each call.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) _
As TypeConverter.StandardValuesCollection
        Return New TypeConverter.StandardValuesCollection(_RawOptArr)
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As _
ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
