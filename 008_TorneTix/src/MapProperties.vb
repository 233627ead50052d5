' Holds the drawing-tool settings as one object whose properties are shown and edited in a Windows
' Forms PropertyGrid. MapSetClass keeps each setting in a private field and exposes it through a
' plain get/set property. The attributes on each property supply the grid's group, caption and
' help text, and folder paths also get a folder browsing editor. The point symbol property is
' bound to PntSymCls, which fills its drop-down with the drawing file names found in the folder
' given by MapDefault.GenPntFol when the grid asks for the list. No property validates or converts
' its value, so whatever the grid or calling code assigns is stored and returned unchanged.
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
''' <summary>
''' The class has no constructor or field initializers, so every setting starts at its type default
''' until something assigns it: Nothing for strings, False for Booleans and 0 for numbers. Code that
''' loads saved settings must set each property before the object is shown in a grid or read by
''' other code.
''' </summary>
Public Class MapSetClass
    ''' <summary>
    ''' Each field shares its abbreviation with the property ending in Value that wraps it. The
    ''' field's leading letters match that property's Category group, which is how a field is paired
    ''' with its row in the grid.
    ''' </summary>
    Private VarAliStaFmt As String
    Private VarAliLeaFmt As String
    Private VarDisGlyTog As Boolean
    Private VarDisFldOff As Boolean
    Private VarDisPlnLtp As Boolean
    Private VarGenBrgSpc As String
    Private VarGenDatFol As String
    Private VarGenDynUpd As Boolean
    Private VarGenPntFol As String
    Private VarGenSymFol As String
    ''' <summary>
    ''' This holds only the choice. Nothing in this class converts between azimuths and bearings.
    ''' </summary>
    Private VarGenUseAzi As Boolean
    Private VarGenWebFol As String
    Private VarGeoBorBlk As String
    Private VarGeoBorLay As String
    ''' <summary>
    ''' Declared as Single so that a fractional scale can be kept. The grid's standard number
    ''' converter parses typed text into this type and refuses text it cannot convert.
    ''' </summary>
    Private VarGeoBorScl As Single
    Private VarGeoBorTag As String
    Private VarGeoCstFil As String
    Private VarHtmBakCol As String
    Private VarHtmBdrCol As String
    Private VarHtmForCol As String
    Private VarHtmFntNam As String
    Private VarHtmFntSiz As String
    Private VarLblAreTpl As String
    Private VarLblLeaCrd As String
    Private VarLblCrvTop As String
    Private VarLblCrvBot As String
    ''' <summary>
    ''' Several settings that read as lengths, factors or sizes are held as String: the curve and
    ''' linear minimums, the curve spacing and the html font size. The grid therefore accepts any
    ''' text for them, and each consumer must parse the text itself.
    ''' </summary>
    Private VarLblCrvMin As String
    Private VarLblCrvSpc As String
    Private VarLblLinBlk As String
    Private VarLblLinVis As String
    Private VarLblLinTop As String
    Private VarLblLinBot As String
    Private VarLblLinMin As String
    Private VarLblLeaCrv As String
    Private VarLblLeaLin As String
    Private VarLblSlpTpl As String
    Private VarLblSclFac As String
    Private VarLblSizUpd As Boolean
    Private VarLblTxtOri As Boolean
    Private VarParIncExt As Boolean
    Private VarPntAttNam As String
    Private VarPntAttDes As String
    Private VarPntAttElv As String
    Private VarPntSymNam As String
    ''' <summary>
    ''' An Integer count of decimal places. Nothing here bounds it, so a negative or very large
    ''' number is stored exactly as entered.
    ''' </summary>
    Private VarPntDecTol As Integer
    Private VarPntPmtDes As Boolean
    Private VarPntPmtElv As Boolean
    Private VarPntSizUpd As Boolean
    Private VarPntTxtFmt As String
    Private VarSurColMaj As Integer
    Private VarSurColMin As Integer
    Private VarSurDrwCon As Boolean
    Private VarSurDrwInt As Single
    Private VarSurDrwMax As Integer
    Private VarSurDrwBnd As Boolean
    Private VarSurDrwTin As Boolean
    Private VarSurSptFmt As String
    ''' <summary>
    ''' Every property in this class is a direct pass-through to its field. Category puts the row
    ''' under a heading in a PropertyGrid, DisplayName replaces the property name as the row
    ''' caption, and Description is the help text shown when the row is selected.
    ''' </summary>
    <Category("Alignment"), DisplayName("Station Format"), Description("Format string for alignment (and other) station values.")> Public Property AliStaFmtValue() As String
        Get
            Return VarAliStaFmt
        End Get
        Set(ByVal Value As String)
            VarAliStaFmt = Value
        End Set
    End Property
    <Category("Alignment"), DisplayName("Sta/Ofs Format"), Description("Format string for leader based labels.")> Public Property AliLeaFmtValue() As String
        Get
            Return VarAliLeaFmt
        End Get
        Set(ByVal Value As String)
            VarAliLeaFmt = Value
        End Set
    End Property
    ''' <summary>
    ''' Boolean settings appear in the grid as a True/False drop-down through the standard Boolean
    ''' converter. No other code runs when one of them changes.
    ''' </summary>
    <Category("Display"), DisplayName("Field Display"), Description("Turn off FIELDDISPLAY when generating fields.")> Public Property DisFldOffValue() As Boolean
        Get
            Return VarDisFldOff
        End Get
        Set(ByVal Value As Boolean)
            VarDisFldOff = Value
        End Set
    End Property
    <Category("Display"), DisplayName("Glyth Display"), Description("Controls visibility of temporary graphic markers.")> Public Property DisGlyTogValue() As Boolean
        Get
            Return VarDisGlyTog
        End Get
        Set(ByVal Value As Boolean)
            VarDisGlyTog = Value
        End Set
    End Property
    <Category("Display"), DisplayName("Polyline3d Ltype"), Description("Overrule built-in generation allowing 3dPolylines to display linetypes.")> Public Property DisPlnLtpValue() As Boolean
        Get
            Return VarDisPlnLtp
        End Get
        Set(ByVal Value As Boolean)
            VarDisPlnLtp = Value
        End Set
    End Property
    ''' <summary>
    ''' No default is assigned here, so the single space named in the description exists only if
    ''' loading code sets it. Otherwise the field starts as Nothing, and any text entered, including
    ''' an empty one, is kept as is.
    ''' </summary>
    <Category("General"), DisplayName("Bearing Spacer"), Description("Character(s) to use a spacer between bearing letters and numbers (default is single space).")> Public Property GenBrgSpcValue() As String
        Get
            Return VarGenBrgSpc
        End Get
        Set(ByVal Value As String)
            VarGenBrgSpc = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this only records the flag. Any updating of linked objects is left to code that
    ''' reads the value.
    ''' </summary>
    <Category("General"), DisplayName("Dynamic Update"), Description("Automatically update linked objects on change.")> Public Property GenDynUpdValue() As Boolean
        Get
            Return VarGenDynUpd
        End Get
        Set(ByVal Value As Boolean)
            VarGenDynUpd = Value
        End Set
    End Property
    ''' <summary>
    ''' The Editor attribute adds a browse button to the grid row, which opens a folder selection
    ''' dialog. The chosen path is stored as a plain string, and this class does not check that the
    ''' folder exists.
    ''' </summary>
    <Category("General"), Description("Data folder containing default blocks in various categories."), DisplayName("Data Folder"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> Public Property GenDatFolValue() As String
        Get
            Return VarGenDatFol
        End Get
        Set(ByVal Value As String)
            VarGenDatFol = Value
        End Set
    End Property
    ''' <summary>
    ''' This path is edited here, but PntSymCls builds its symbol list from MapDefault.GenPntFol
    ''' rather than from this property. A folder picked in this row therefore appears in that
    ''' drop-down only once MapDefault.GenPntFol holds the same path.
    ''' </summary>
    <Category("General"), Description("Folder containing variations on survey point blocks."), DisplayName("Point Folder"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> Public Property GenPntFolValue() As String
        Get
            Return VarGenPntFol
        End Get
        Set(ByVal Value As String)
            VarGenPntFol = Value
        End Set
    End Property
    <Category("General"), DisplayName("Symbol Folder"), Description("Default (root) folder for drawing symbols."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> Public Property GenSymFolValue() As String
        Get
            Return VarGenSymFol
        End Get
        Set(ByVal Value As String)
            VarGenSymFol = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the other folder rows, the value can also be typed directly. A typed path bypasses the
    ''' dialog and is stored without any check.
    ''' </summary>
    <Category("General"), DisplayName("Web Folder"), Description("Default folder for downloaded content such as slippy tile images."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> Public Property GenWebFolValue() As String
        Get
            Return VarGenWebFol
        End Get
        Set(ByVal Value As String)
            VarGenWebFol = Value
        End Set
    End Property
    <Category("General"), DisplayName("Use Azimuths"), Description("Use azimuths instead of bearings in entry and reports.")> Public Property GenUseAziValue() As Boolean
        Get
            Return VarGenUseAzi
        End Get
        Set(ByVal Value As Boolean)
            VarGenUseAzi = Value
        End Set
    End Property
    <Category("Geotech"), DisplayName("Borehole Block"), Description("Default block name for boreholes.")> Public Property GeoBorBlkValue() As String
        Get
            Return VarGeoBorBlk
        End Get
        Set(ByVal Value As String)
            VarGeoBorBlk = Value
        End Set
    End Property
    <Category("Geotech"), DisplayName("Borehole Layer"), Description("Default layer for new borehole inserts.")> Public Property GeoBorLayValue() As String
        Get
            Return VarGeoBorLay
        End Get
        Set(ByVal Value As String)
            VarGeoBorLay = Value
        End Set
    End Property
    <Category("Geotech"), DisplayName("Borehole Scale"), Description("Default scale for new borehole inserts.")> Public Property GeoBorSclValue() As Single
        Get
            Return VarGeoBorScl
        End Get
        Set(ByVal Value As Single)
            VarGeoBorScl = Value
        End Set
    End Property
    <Category("Geotech"), DisplayName("Borehole TagName"), Description("Block tag name for borehole identifier.")> Public Property GeoBorTagValue() As String
        Get
            Return VarGeoBorTag
        End Get
        Set(ByVal Value As String)
            VarGeoBorTag = Value
        End Set
    End Property
    <Category("Geotech"), DisplayName("Strata File Name"), Description("Default strata definition path + file.")> Public Property GeoCstFilValue() As String
        Get
            Return VarGeoCstFil
        End Get
        Set(ByVal Value As String)
            VarGeoCstFil = Value
        End Set
    End Property
    ''' <summary>
    ''' The html colors, font name and font size are free text with no format check. Whatever string
    ''' is entered reaches the report code unchanged.
    ''' </summary>
    <Category("HtmlParms"), DisplayName("Background Color"), Description("Background color for all html based reports.")> Public Property HtmBakColValue() As String
        Get
            Return VarHtmBakCol
        End Get
        Set(ByVal Value As String)
            VarHtmBakCol = Value
        End Set
    End Property
    <Category("HtmlParms"), DisplayName("Border Color"), Description("Border color for all html based report tables.")> Public Property HtmBdrColValue() As String
        Get
            Return VarHtmBdrCol
        End Get
        Set(ByVal Value As String)
            VarHtmBdrCol = Value
        End Set
    End Property
    <Category("HtmlParms"), DisplayName("Foreground Color"), Description("Border color for all html based report text.")> Public Property HtmForColValue() As String
        Get
            Return VarHtmForCol
        End Get
        Set(ByVal Value As String)
            VarHtmForCol = Value
        End Set
    End Property
    <Category("HtmlParms"), DisplayName("Font Name"), Description("Font name for all html based report text.")> Public Property HtmFntNamValue() As String
        Get
            Return VarHtmFntNam
        End Get
        Set(ByVal Value As String)
            VarHtmFntNam = Value
        End Set
    End Property
    <Category("HtmlParms"), DisplayName("Font Name"), Description("Font name for all html based report text.")> Public Property HtmFntSizValue() As String
        Get
            Return VarHtmFntSiz
        End Get
        Set(ByVal Value As String)
            VarHtmFntSiz = Value
        End Set
    End Property
    ''' <summary>
    ''' Templates are stored raw. The \P marker is left inside the string for the code that renders
    ''' the label to interpret.
    ''' </summary>
    <Category("Labels"), DisplayName("Area Template"), Description("Template for area labels, use \P for new line.")> Public Property LblAreTplValue() As String
        Get
            Return VarLblAreTpl
        End Get
        Set(ByVal Value As String)
            VarLblAreTpl = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Curve Top Line"), Description("Template for top line of curve label.")> Public Property LblCrvTopValue() As String
        Get
            Return VarLblCrvTop
        End Get
        Set(ByVal Value As String)
            VarLblCrvTop = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Curve Bottom Line"), Description("Template for bottom line of curve label.")> Public Property LblCrvBotValue() As String
        Get
            Return VarLblCrvBot
        End Get
        Set(ByVal Value As String)
            VarLblCrvBot = Value
        End Set
    End Property
    ''' <summary>
    ''' Held as String although it stands for a length. Text that does not parse as a number is
    ''' still stored and reaches the labelling code as entered.
    ''' </summary>
    <Category("Labels"), DisplayName("Curve Minimum"), Description("Curved segments less than this length are labeled with tags instead of labels.")> Public Property LblCrvMinValue() As String
        Get
            Return VarLblCrvMin
        End Get
        Set(ByVal Value As String)
            VarLblCrvMin = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Curve Spacing"), Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text).")> Public Property LblCrvSpcValue() As String
        Get
            Return VarLblCrvSpc
        End Get
        Set(ByVal Value As String)
            VarLblCrvSpc = Value
        End Set
    End Property
    ''' <summary>
    ''' The block name is not checked against the data folder here. The placement rule given in the
    ''' description is left to the code that inserts the block.
    ''' </summary>
    <Category("Labels"), DisplayName("Linear Block"), Description("Block definition to use for linear labels (must reside in the data folder).")> Public Property LblLinBlkValue() As String
        Get
            Return VarLblLinBlk
        End Get
        Set(ByVal Value As String)
            VarLblLinBlk = Value
        End Set
    End Property
    ''' <summary>
    ''' The visibility name is stored as free text. Matching it to a state of the dynamic block
    ''' happens outside this class.
    ''' </summary>
    <Category("Labels"), DisplayName("Linear Visibility"), Description("Default block visibility parameter (dynamic block must be used).")> Public Property LblLinVisValue() As String
        Get
            Return VarLblLinVis
        End Get
        Set(ByVal Value As String)
            VarLblLinVis = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Linear Top Line"), Description("Template for top line of linear label (like direction/distance).")> Public Property LblLinTopValue() As String
        Get
            Return VarLblLinTop
        End Get
        Set(ByVal Value As String)
            VarLblLinTop = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Linear Bottom Line"), Description("Template for bottom line of linear label (like direction/distance).")> Public Property LblLinBotValue() As String
        Get
            Return VarLblLinBot
        End Get
        Set(ByVal Value As String)
            VarLblLinBot = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Linear Minimum"), Description("Straight segments less than this length are labeled with tags instead of labels.")> Public Property LblLinMinValue() As String
        Get
            Return VarLblLinMin
        End Get
        Set(ByVal Value As String)
            VarLblLinMin = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Leader Coord"), Description("Template for coordinate leader labels, use \P for new line.")> Public Property LblLeaCrdValue() As String
        Get
            Return VarLblLeaCrd
        End Get
        Set(ByVal Value As String)
            VarLblLeaCrd = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Leader Curve"), Description("Template for leader labels on curve segments, use \P for new line.")> Public Property LblLeaCrvValue() As String
        Get
            Return VarLblLeaCrv
        End Get
        Set(ByVal Value As String)
            VarLblLeaCrv = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Leader Linear"), Description("Template for leader labels on linear segments, use \P for new line.")> Public Property LblLeaLinValue() As String
        Get
            Return VarLblLeaLin
        End Get
        Set(ByVal Value As String)
            VarLblLeaLin = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Slope Template"), Description("Default template for slope labels.")> Public Property LblSlpTplValue() As String
        Get
            Return VarLblSlpTpl
        End Get
        Set(ByVal Value As String)
            VarLblSlpTpl = Value
        End Set
    End Property
    ''' <summary>
    ''' Shares its caption with PntSizUpdValue, but the two sit under different Category groups, so
    ''' the grid shows them as separate rows.
    ''' </summary>
    <Category("Labels"), DisplayName("TextSize Update"), Description("Resize existing labels when the TextSize variable changes.")> Public Property LblSizUpdValue() As Boolean
        Get
            Return VarLblSizUpd
        End Get
        Set(ByVal Value As Boolean)
            VarLblSizUpd = Value
        End Set
    End Property
    <Category("Labels"), DisplayName("Text Orientation"), Description("Orient labels to text readability (toward east) to avoid upside down labels.")> Public Property LblTxtOriValue() As Boolean
        Get
            Return VarLblTxtOri
        End Get
        Set(ByVal Value As Boolean)
            VarLblTxtOri = Value
        End Set
    End Property
    <Category("Parcels"), DisplayName("Include Extended"), Description("Included extended parcel information in reports.")> Public Property ParIncExtValue() As Boolean
        Get
            Return VarParIncExt
        End Get
        Set(ByVal Value As Boolean)
            VarParIncExt = Value
        End Set
    End Property
    ''' <summary>
    ''' A comma separated list kept as one string. Splitting it into tags, trimming spaces and
    ''' skipping empty entries are left to whoever reads it.
    ''' </summary>
    <Category("Points"), DisplayName("Attribute Name Tags"), Description("Attribute tags qualifying as point names (separate with commas).")> Public Property PntAttNamValue() As String
        Get
            Return VarPntAttNam
        End Get
        Set(ByVal Value As String)
            VarPntAttNam = Value
        End Set
    End Property
    <Category("Points"), DisplayName("Attribute Desc Tags"), Description("Attribute tags qualifying as point descriptions (separate with commas).")> Public Property PntAttDesValue() As String
        Get
            Return VarPntAttDes
        End Get
        Set(ByVal Value As String)
            VarPntAttDes = Value
        End Set
    End Property
    <Category("Points"), DisplayName("Attribute Elev Tags"), Description("Attribute tags qualifying as point elevations (separate with commas).")> Public Property PntAttElvValue() As String
        Get
            Return VarPntAttElv
        End Get
        Set(ByVal Value As String)
            VarPntAttElv = Value
        End Set
    End Property
    <Category("Points"), DisplayName("Decimal Tolerance"), Description("The number of decimal place rounding for point coordinates to be considered equal.")> Public Property PntDecTolValue() As Integer
        Get
            Return VarPntDecTol
        End Get
        Set(ByVal Value As Integer)
            VarPntDecTol = value
        End Set
    End Property
    ''' <summary>
    ''' This flag and the elevation prompt flag are independent Booleans. Either one, both or
    ''' neither can be on.
    ''' </summary>
    <Category("Points"), DisplayName("Description Prompts"), Description("Prompt for descriptions when creating points (command line tools).")> Public Property PntPmtDesValue() As Boolean
        Get
            Return VarPntPmtDes
        End Get
        Set(ByVal Value As Boolean)
            VarPntPmtDes = Value
        End Set
    End Property
    <Category("Points"), DisplayName("Elevation Prompts"), Description("Prompt for elevations when creating points (command line tools).")> Public Property PntPmtElvValue() As Boolean
        Get
            Return VarPntPmtElv
        End Get
        Set(ByVal Value As Boolean)
            VarPntPmtElv = Value
        End Set
    End Property
    ''' <summary>
    ''' The TypeConverter attribute makes the grid ask PntSymCls for this row's drop-down. That
    ''' converter marks its list exclusive, so the grid offers only names found on disk. Code can
    ''' still assign any string directly, including a name with no matching file.
    ''' </summary>
    <Category("Points"), DisplayName("Point Symbol"), Description("Select the default point block for future placement."), TypeConverter(GetType(PntSymCls))> Public Property PntSymNamValue() As String
        Get
            Return VarPntSymNam
        End Get
        Set(ByVal Value As String)
            VarPntSymNam = Value
        End Set
    End Property
    <Category("Points"), DisplayName("TextSize Update"), Description("Resize existing points when the TextSize variable changes.")> Public Property PntSizUpdValue() As Boolean
        Get
            Return VarPntSizUpd
        End Get
        Set(ByVal Value As Boolean)
            VarPntSizUpd = Value
        End Set
    End Property
    <Category("Points"), DisplayName("Text File Format"), Description("Default format for point file operations such as read.")> Public Property PntTxtFmtValue() As String
        Get
            Return VarPntTxtFmt
        End Get
        Set(ByVal Value As String)
            VarPntTxtFmt = Value
        End Set
    End Property
    ''' <summary>
    ''' Color numbers are plain integers with no check against the range stated in the description.
    ''' An out-of-range or zero entry is kept.
    ''' </summary>
    <Category("Surface"), DisplayName("Contour Color (Major)"), Description("Default color number (1-254) for major contours or major contour layers created.")> Public Property SurColMajValue() As Integer
        Get
            Return VarSurColMaj
        End Get
        Set(ByVal Value As Integer)
            VarSurColMaj = Value
        End Set
    End Property
    <Category("Surface"), DisplayName("Contour Color (Minor)"), Description("Default color number (1-254) for minor contours or minor contour layers created.")> Public Property SurColMinValue() As Integer
        Get
            Return VarSurColMin
        End Get
        Set(ByVal Value As Integer)
            VarSurColMin = Value
        End Set
    End Property
    <Category("Surface"), DisplayName("Draw Bounding Corners"), Description("When generating surfaces (stored in drawing), generate bounding corner geometry.")> Public Property SurDrwBndValue() As Boolean
        Get
            Return VarSurDrwBnd
        End Get
        Set(ByVal Value As Boolean)
            VarSurDrwBnd = Value
        End Set
    End Property
    <Category("Surface"), DisplayName("Draw TIN Geometry"), Description("When generating surfaces (stored in drawing), generate tin triangles geometry.")> Public Property SurDrwTinValue() As Boolean
        Get
            Return VarSurDrwTin
        End Get
        Set(ByVal Value As Boolean)
            VarSurDrwTin = Value
        End Set
    End Property
    ''' <summary>
    ''' No limit is enforced in either direction. Zero or a negative count is stored as given.
    ''' </summary>
    <Category("Surface"), DisplayName("Draw SubDMesh Maximum"), Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh.")> Public Property SurDrwMaxValue() As Integer
        Get
            Return VarSurDrwMax
        End Get
        Set(ByVal Value As Integer)
            VarSurDrwMax = Value
        End Set
    End Property
    <Category("Surface"), DisplayName("Draw TIN Contours"), Description("When generating surfaces (stored in drawing), generate contour geometry.")> Public Property SurDrwConValue() As Boolean
        Get
            Return VarSurDrwCon
        End Get
        Set(ByVal Value As Boolean)
            VarSurDrwCon = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared as Single so that fractional minor intervals can be entered. This class does not
    ''' derive or store the major interval.
    ''' </summary>
    <Category("Surface"), DisplayName("Draw Contour Interval"), Description("When generating contours, the minor interval to use (major = 5x).")> Public Property SurDrwIntValue() As Single
        Get
            Return VarSurDrwInt
        End Get
        Set(ByVal Value As Single)
            VarSurDrwInt = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored exactly as typed. The escaping rule concerns the format text itself, and nothing here
    ''' adds or removes the backslash.
    ''' </summary>
    <Category("Surface"), DisplayName("Spot Elevation Format"), Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place.")> Public Property SurSptFmtValue() As String
        Get
            Return VarSurSptFmt
        End Get
        Set(ByVal Value As String)
            VarSurSptFmt = Value
        End Set
    End Property
End Class
''' <summary>
''' A StringConverter subclass that the grid creates through the TypeConverter attribute on
''' PntSymNamValue. The grid calls its three overrides to decide whether to show a drop-down, what
''' it contains and whether free typing is allowed.
''' </summary>
Public Class PntSymCls
    Inherits StringConverter
    ''' <summary>
    ''' The list is rebuilt from disk on every call and nothing is cached. Files added to or removed
    ''' from the folder show up the next time the grid requests the values.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        ' When the folder is missing, or the path is Nothing (for which Directory.Exists returns
        ' False), an empty array is used, so the drop-down is empty instead of an exception being
        ' thrown. GetFiles with a pattern searches only the top folder, not its subfolders.
        Dim Symbols As String() = If(Directory.Exists(MapDefault.GenPntFol), Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {})
        ' The array is rewritten in place, so no second collection is allocated. An empty array
        ' skips the loop because the upper bound is -1.
        For Counter As Integer = 0 To Symbols.Length - 1
            ' Each full path is reduced to its bare file name. For example, a file named Cross.dwg
            ' in that folder becomes Cross, which is the form stored in PntSymNamValue. The names
            ' keep the order GetFiles returned, and this code does not sort them.
            Symbols(Counter) = Path.GetFileNameWithoutExtension(Symbols(Counter))
        Next
        Return New TypeConverter.StandardValuesCollection(Symbols)
    End Function
    Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' Returning True tells the grid to show a drop-down button on the symbol row.
        Return True
    End Function
    Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' Returning True makes the list exclusive: the grid lets the user pick only from the
        ' offered names and not type a new one. With an empty or missing folder, no value can be
        ' chosen from the grid.
        Return True
    End Function
End Class
